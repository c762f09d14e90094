' Handles keyboard, type-ahead and mouse-hover input for a grid of album pictures and for an
' optional expanded panel of track cells. Key presses move a shared active index. The index is
' stepped either through the expanded panel's cells or through the row-major headerFiles grid,
' then passed to SelectPicture or SelectTrack. Mouse moves first hide the click-to-play button and
' restart a one-shot hover timer, whose tick places the button over the picture under the cursor.
' Several hover fields hold -1 or an empty rectangle when unused, and OnMouseLeave returns them to
' that state so the next move repaints from scratch.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Win32

Partial Friend NotInheritable Class MusicBeeMain
    Inherits Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter

        Partial Private Class PicturesDisplayPanel
            Inherits Controls.Panel
            Implements ISelectablePanel

            Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
                ' Keys go to the expanded panel only when it is active and has a selection;
                ' otherwise they move through the picture grid. Each branch edits a local index
                ' and applies it once, after the Select Case.
                If expandedPanel.Active AndAlso expandedPanel.SelectedIndices.Count > 0 Then
                    Dim index As Integer = expandedPanel.LastActiveIndex
                    Select Case e.KeyCode
                        Case Keys.Enter
                            PlaySelectedFilesNow()
                        Case Keys.Escape
                            SelectPicture(SelectedItemIndex, False, SelectionType.One, False)
                        Case Keys.Delete
                            RemoveSelectedFiles(Settings.ContentLocation, SelectedFiles, e.Shift)
                        ' Walks backwards past cells that have no file. If it runs past cell 0, it
                        ' turns around and walks forwards. For example, with the active index at 2
                        ' and cells 0 and 1 empty, it steps 1, 0, -1, then forwards 0, 1, 2, so
                        ' the index ends unchanged and nothing is reselected.
                        Case Keys.Up
                            If index < 0 Then index = 0
                            Dim direction As Integer = -1
                            Do
                                index += direction
                                If index < 0 Then
                                    If direction = 1 Then
                                        Exit Select
                                    Else
                                        direction = 1
                                        index += 1
                                    End If
                                End If
                            Loop While expandedPanel.Cells(index).File Is Nothing
                        ' Stops at the first following cell with a file. The loop condition keeps
                        ' the index from going beyond the last cell.
                        Case Keys.Down
                            Dim direction As Integer = 1
                            Do While index < expandedPanel.Cells.Length - 1
                                index += direction
                                If expandedPanel.Cells(index).File IsNot Nothing Then Exit Do
                            Loop
                        ' Moves to the nearest earlier cell whose top edge is at the same Y, which
                        ' means the same visual row. If there is none, the index stays put.
                        Case Keys.Left
                            If index < 0 Then Exit Select
                            Dim y As Integer = expandedPanel.Cells(index).Bounds.Y
                            For i As Integer = index - 1 To 0 Step -1
                                If expandedPanel.Cells(i).Bounds.Y = y Then index = i : Exit For
                            Next
                        Case Keys.Right
                            If index < 0 Then Exit Select
                            Dim y As Integer = expandedPanel.Cells(index).Bounds.Y
                            For i As Integer = index + 1 To expandedPanel.Cells.Length - 1
                                If expandedPanel.Cells(i).Bounds.Y = y Then index = i : Exit For
                            Next
                        Case Keys.Apps
                            OnAppsKeyDown()
                    End Select
                    ' Only a changed index reselects. Holding Shift extends a range rather than
                    ' replacing the selection.
                    If index <> expandedPanel.LastActiveIndex Then expandedPanel.SelectTrack(index, If(e.Shift, SelectionType.Range, SelectionType.One), True)
                Else
                    ' Here headerFiles is treated as rows of columnCount entries, so vertical
                    ' moves step by columnCount. Entries with no File are never landed on.
                    Dim index As Integer = lastActiveIndex
                    Select Case e.KeyCode
                        Case Keys.Enter
                            ' Pressing Enter with nothing selected acts on the first picture.
                            If SelectedItemIndex = -1 Then SelectedItemIndex = 0
                            If expandedPanel.Active Then
                                PlaySelectedFilesNow()
                            ElseIf expandedPanel.Allowed Then
                                SelectPicture(SelectedItemIndex, True, SelectionType.One, False)
                                ' Clearing LastActiveIndex to -1 before GotoNextFile(1) makes the
                                ' step start with no current cell in the opened panel.
                                expandedPanel.LastActiveIndex = -1
                                expandedPanel.GotoNextFile(1)
                            Else
                                ShowOrPlaySelectedAlbum(GetAlbumFiles(lastActiveIndex, True), False)
                            End If
                            ' Only Enter marks the key as handled.
                            e.Handled = True
                        Case Keys.Escape
                            If expandedPanel.Active Then SelectPicture(SelectedItemIndex, False, SelectionType.One, False)
                        Case Keys.Delete
                            RemoveSelectedFiles(Settings.ContentLocation, SelectedFiles, e.Shift)
                        Case Keys.Up
                            If index >= columnCount AndAlso headerFiles(index - columnCount).File IsNot Nothing Then index -= columnCount
                        Case Keys.Down
                            If expandedPanel.Active Then
                                expandedPanel.LastActiveIndex = -1
                                expandedPanel.GotoNextFile(1)
                            Else
                                If index + columnCount < headerFileCount AndAlso headerFiles(index + columnCount).File IsNot Nothing Then index += columnCount
                            End If
                        Case Keys.Left
                            If index > 0 AndAlso headerFiles(index - 1).File IsNot Nothing Then index -= 1
                        Case Keys.Right
                            If index + 1 < headerFileCount AndAlso headerFiles(index + 1).File IsNot Nothing Then index += 1
                        Case Keys.PageUp
                            ' lastPage is the number of items in the fully visible rows. With
                            ' Height 601, RowHeight 200 and columnCount 4, it is (600 \ 200) * 4 =
                            ' 12. It shrinks by whole rows until it no longer exceeds the index,
                            ' so the column is kept. For example, index 9 gives 12, then 8, and
                            ' the move lands on 1.
                            Dim lastPage As Integer = ((Height - 1) \ RowHeight) * columnCount
                            Do While index < lastPage AndAlso lastPage >= 0
                                lastPage -= columnCount
                            Loop
                            If index - lastPage >= 0 AndAlso headerFiles(index - lastPage).File IsNot Nothing Then index -= lastPage
                        Case Keys.PageDown
                            ' Shrinks the jump by whole rows until it stays inside the list. For
                            ' example, with index 3, 10 items and lastPage 12, it tries 12, then
                            ' 8, then 4, and lands on 7.
                            Dim lastPage As Integer = ((Height - 1) \ RowHeight) * columnCount
                            Do While index + lastPage >= headerFileCount AndAlso lastPage >= 0
                                lastPage -= columnCount
                            Loop
                            If index + lastPage < headerFileCount AndAlso headerFiles(index + lastPage).File IsNot Nothing Then index += lastPage
                        Case Keys.Home
                            index = 0
                        Case Keys.End
                            ' Steps back past trailing entries that have no File, so End lands on
                            ' the last real picture.
                            index = headerFileCount - 1
                            Do While index > 0 AndAlso headerFiles(index).File Is Nothing
                                index -= 1
                            Loop
                        Case Keys.Apps
                            OnAppsKeyDown()
                    End Select
                    ' The IsDisposed check skips reselecting once the control has been disposed.
                    If index <> lastActiveIndex AndAlso Not IsDisposed Then
                        SelectPicture(index, False, If(e.Shift, SelectionType.Range, SelectionType.One), False)
                        ' The anchor is kept while Shift is held, so repeated Shift+arrow presses
                        ' extend a range from the same starting point.
                        If Not e.Shift Then anchorIndex = index
                    End If
                End If
            End Sub

            Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
                ' Control characters such as Backspace and Enter are ignored. The timestamp is
                ' only refreshed by printable keys.
                If Not Char.IsControl(e.KeyChar) Then
                    ' Keys typed within 1500 ms of the previous one extend the search text, and a
                    ' longer pause starts a new search. For example, "b" then "e" 400 ms later
                    ' searches for "be".
                    If (Date.UtcNow.Ticks - textSearchLastKeyPressTime) \ TimeSpan.TicksPerMillisecond > 1500 Then
                        textSearchValue = e.KeyChar
                    Else
                        textSearchValue &= e.KeyChar
                    End If
                    Find(textSearchValue, True, DataType.String)
                    e.Handled = True
                    textSearchLastKeyPressTime = Date.UtcNow.Ticks
                End If
            End Sub

            ''' <summary>
            ''' Places the click-to-play overlay in the bottom-right corner of the picture under the
            ''' mouse and works out whether that album is the playing one. With resetOnly set, the
            ''' old button area is repainted and cleared, but no new position is stored.
            ''' </summary>
            Private Sub SetAlbumPlayButtonState(Optional ByVal resetOnly As Boolean = False)
                If Not panelReady OrElse Not MusicBee.Settings.PlayerSettings.ShowClickToPlayButton Then Return
                Dim wasAlbumPlayButtonCurrent As Boolean = albumPlayButtonIsCurrent
                Dim mouseLocation As Point = PointToClient(MousePosition)
                ' No picture is treated as hovered while the main window owns any forms.
                Dim index As Integer = If(MusicBeeMain.mainWindow.OwnedForms.Length > 0, -1, GetFileIndex(mouseLocation, AlbumSection.Picture))
                Dim cornerInset As Integer
                Dim newBounds As Rectangle = Rectangle.Empty
                If index = -1 Then
                    ' When no picture is under the mouse, the calculation is handed to the
                    ' expanded panel, if it is active.
                    If expandedPanel.Active Then expandedPanel.SetAlbumPlayButtonState(mouseLocation, newBounds, albumPlayButtonIsCurrent)
                Else
                    Dim pictureBounds As Rectangle = GetPictureBounds(index)
                    ' The corner inset is larger for circle-cropped pictures so the button stays
                    ' inside the visible circle.
                    cornerInset = If(Not cropToCircle, Display.DpiScaledPx(6), Display.DpiScaledPx(10))
                    newBounds = New Rectangle(pictureBounds.Right - albumPlayButton.Width - cornerInset, pictureBounds.Bottom - albumPlayButton.Height - cornerInset, albumPlayButton.Width, albumPlayButton.Height)
                End If
                ' Both the old and new rectangles are invalidated, so the button is erased from
                ' its old place and drawn in its new one.
                If newBounds <> albumPlayButtonBounds Then
                    If Not albumPlayButtonBounds.IsEmpty Then Invalidate(albumPlayButtonBounds)
                    If resetOnly Then
                        albumPlayButtonBounds = Rectangle.Empty
                    Else
                        albumPlayButtonBounds = newBounds
                        If Not albumPlayButtonBounds.IsEmpty Then Invalidate(albumPlayButtonBounds)
                    End If
                End If
                If Media.Player.CurrentMedia IsNot Nothing AndAlso index <> -1 AndAlso Not resetOnly Then
                    ' With album grouping, a header stands for one album, so a single
                    ' AlbumUniqueId comparison is enough. Other groupings cover a range of source
                    ' files, which is scanned.
                    If pictureGroupBy = PictureFileGrouping.Album Then
                        albumPlayButtonIsCurrent = (headerFiles(index).File.AlbumUniqueId = Media.Player.CurrentMedia.AlbumUniqueId)
                    Else
                        albumPlayButtonIsCurrent = False
                        ' The range spans Count files starting at SourceIndex. For example,
                        ' SourceIndex 10 and Count 3 checks entries 10, 11 and 12.
                        For i As Integer = headerFiles(index).SourceIndex To headerFiles(index).SourceIndex + headerFiles(index).Count - 1
                            If sourceFiles(i).AlbumUniqueId = Media.Player.CurrentMedia.AlbumUniqueId Then
                                albumPlayButtonIsCurrent = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                ' Repaints the button if only its playing state changed, even though its position
                ' did not.
                If albumPlayButtonIsCurrent <> wasAlbumPlayButtonCurrent AndAlso Not albumPlayButtonBounds.IsEmpty Then Invalidate(albumPlayButtonBounds)
            End Sub

            Private Sub playButtonHoverTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
                ' Stopping the timer on its first tick makes it one-shot, and OnMouseMove restarts
                ' it.
                playButtonHoverTimer.Stop()
                SetAlbumPlayButtonState(False)
            End Sub

            Protected Overrides Sub OnMouseHover(ByVal e As MouseEventArgs)
                ' The tooltip is cleared first, so it only appears while a truncated field is
                ' under the mouse.
                ToolTipText = Nothing
                If Not Settings.Layout.MergeFields Then
                    Dim fileIndex As Integer = GetFileIndex(e.Location, AlbumSection.TextNotRating)
                    If fileIndex <> -1 Then
                        Dim fieldIndex As Integer = GetFieldIndexAtPoint(e.Location)
                        If fieldIndex <> -1 Then
                            Dim tc As TagCode = GetFieldAtPoint(e.Location)
                            If tc <> TagCode.None Then
                                Dim fieldText As String = headerFiles(fileIndex).File(tc)
                                Dim textSize As Size
                                Using gx As Graphics = CreateGraphics()
                                    textSize = TextRendering.MeasureText(fieldText, lineFont(fieldIndex))
                                End Using
                                ' The full field text is shown only when its measured width is
                                ' greater than the picture width, which is the width the text is
                                ' drawn into.
                                If textSize.Width > pictureSizePx Then ToolTipText = fieldText
                            End If
                        End If
                    End If
                End If
                MyBase.OnMouseHover(e)
            End Sub

            Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
                MyBase.OnMouseMove(e)
                If Not panelReady Then Return
                ' While no scroll loop is running, each move hides the play button. The hover
                ' timer restarts only when the mouse has moved more than twice the system hover
                ' size from where it last started. Small jitters therefore do not postpone the
                ' button's reappearance.
                If Not scrollLoopAlive Then
                    SetAlbumPlayButtonState(True)
                    If Math.Abs(e.X - albumPlayButtonHoverPosition.X) > (SystemInformation.MouseHoverSize.Width * 2) OrElse Math.Abs(e.Y - albumPlayButtonHoverPosition.Y) > (SystemInformation.MouseHoverSize.Height * 2) Then
                        playButtonHoverTimer.Stop()
                        albumPlayButtonHoverPosition = e.Location
                        playButtonHoverTimer.Start()
                    End If
                End If
                SetShowStopButton()
                If Focused AndAlso Not snappedAlbumRatingBounds.IsEmpty Then
                    Try
                        Dim files As List(Of MediaFile) = SelectedFiles
                        If files.Count > 0 Then
                            ' The stored rating bounds are in scrolled content coordinates.
                            ' Subtracting VerticalScrollPosition converts them to client
                            ' coordinates.
                            Dim ratingBounds As New Rectangle(snappedAlbumRatingBounds.X, snappedAlbumRatingBounds.Y - VerticalScrollPosition, snappedAlbumRatingBounds.Width, snappedAlbumRatingBounds.Height)
                            ' The star strip is centred in the rating area unless the picture text
                            ' is left-aligned.
                            Dim x As Integer = If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureTextAlign = ContentAlignment.MiddleLeft, 0, (snappedAlbumRatingBounds.Width - StarRating.FixedSize.Width) \ 2)
                            Dim ratingLocation As New Point(snappedAlbumRatingBounds.X + x, ratingBounds.Y)
                            Dim starRatingRenderer As New BitmapGraphicHandler(AddressOf RenderStarRating)
                            ' Inside the rating area, the star strip is redrawn straight onto the
                            ' control to preview the rating at the cursor. The flag records that
                            ' the drawing must be undone.
                            If ratingBounds.Contains(e.Location) Then
                                snappedAlbumRating = StarRating.GetRatingAtPoint(ratingLocation, e.Location, files(0)(albumRatingField).Length > 0)
                                displayRating = -1
                                starRatingBuffer.SetImage(starRatingRenderer)
                                Using gx As Graphics = CreateGraphics()
                                    starRatingBuffer.Render(gx, ratingLocation)
                                End Using
                                snappedAlbumRatingInvalidated = True
                            ElseIf snappedAlbumRatingInvalidated Then
                                ' On leaving the area, the preview is replaced by the stored
                                ' rating scaled down by 20, so 80 displays as 4, and the snapped
                                ' value is cleared to -1.
                                displayRating = snappedAlbumRating / 20
                                snappedAlbumRating = -1
                                starRatingBuffer.SetImage(starRatingRenderer)
                                Using gx As Graphics = CreateGraphics()
                                    starRatingBuffer.Render(gx, ratingLocation)
                                End Using
                                snappedAlbumRatingInvalidated = False
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
                If expandedPanel.Active AndAlso expandedPanel.Area.Contains(e.Location) Then expandedPanel.OnMouseMove(e)
                ' The hovered item's text is underlined only when the expanded panel is not
                ' allowed and the text is not overlaid on the picture. The previous item is
                ' redrawn plain, and only when the hovered item changes.
                If Not expandedPanel.Allowed AndAlso Not Settings.Layout.OverlayTextOnPicture Then
                    Dim fileIndex As Integer = GetFileIndex(e.Location, AlbumSection.TextNotRating)
                    If fileIndex <> lastUnderlinePictureIndex Then
                        Using gx As Graphics = CreateGraphics()
                            Dim loc As Point
                            If lastUnderlinePictureIndex >= 0 AndAlso lastUnderlinePictureIndex < headerFileCount Then
                                loc = GetPictureLocation(lastUnderlinePictureIndex)
                                DrawAlbumText(gx, headerFiles(lastUnderlinePictureIndex), loc, False)
                            End If
                            If fileIndex >= 0 AndAlso fileIndex < headerFileCount Then
                                loc = GetPictureLocation(fileIndex)
                                DrawAlbumText(gx, headerFiles(fileIndex), loc, True)
                            End If
                            lastUnderlinePictureIndex = fileIndex
                        End Using
                    End If
                End If
                ' A hand cursor is shown over any picture or its text, but not where the active
                ' expanded panel covers it. The cursor is only reassigned when the hovered index
                ' changes.
                If Settings.LinkArtistText Then
                    Dim fileIndex As Integer = GetFileIndex(e.Location, AlbumSection.PictureAndText)
                    If expandedPanel.Active AndAlso expandedPanel.Area.Contains(e.Location) Then fileIndex = -1
                    If fileIndex <> lastMouseOverArtistIndex Then
                        lastMouseOverArtistIndex = fileIndex
                        Cursor = If(fileIndex = -1, Cursors.Default, Cursors.Hand)
                    End If
                End If
            End Sub

            Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
                MyBase.OnMouseLeave(e)
                If expandedPanel.Active Then expandedPanel.OnMouseLeave()
                ' Each hover state is repainted and reset to -1 or empty, so the next mouse entry
                ' starts with no stale underline, button, rating preview or hand cursor.
                If invalidatePictureIndex <> -1 Then
                    Invalidate(GetPictureBounds(invalidatePictureIndex))
                    invalidatePictureIndex = -1
                End If
                If lastUnderlinePictureIndex <> -1 Then
                    ' The bounds check skips redrawing an item that no longer exists after the
                    ' list has shrunk, but the index is still reset.
                    If lastUnderlinePictureIndex < headerFileCount Then
                        Using gx As Graphics = CreateGraphics()
                            DrawAlbumText(gx, headerFiles(lastUnderlinePictureIndex), GetPictureLocation(lastUnderlinePictureIndex), False)
                        End Using
                    End If
                    lastUnderlinePictureIndex = -1
                End If
                If Not albumPlayButtonBounds.IsEmpty Then
                    Invalidate(albumPlayButtonBounds)
                    albumPlayButtonBounds = Rectangle.Empty
                End If
                If snappedAlbumRatingInvalidated Then
                    Invalidate(New Rectangle(snappedAlbumRatingBounds.X, snappedAlbumRatingBounds.Y - VerticalScrollPosition, snappedAlbumRatingBounds.Width, snappedAlbumRatingBounds.Height))
                    snappedAlbumRatingInvalidated = False
                End If
                If lastMouseOverArtistIndex <> -1 Then
                    Cursor = Cursors.Default
                    lastMouseOverArtistIndex = -1
                End If
            End Sub

        End Class

    End Class
End Class
