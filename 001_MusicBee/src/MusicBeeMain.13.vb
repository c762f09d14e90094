' Handles mouse, wheel, timer and key input for the expanded album panel. Clicks become filter
' commands, album and track rating saves, love or ban toggles, track selection, album playback,
' album switching and scrolling in the artist panel, artwork thumbnail paging, and in-place title
' editing. OnMouseDown does most of the hit testing against stored rectangles, offset by Area.Y or
' passed through GetAdjustedBounds. It then updates SelectedIndices and calls back into parent to
' redraw or notify. Timers link events: artistPanelCloseDelay lets a double click cancel an album
' close, mouseClickTimer delays the title editor, and the repeat timer keeps scrolling while the
' button is held.
Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow
    Implements IHeaderPanel
    Implements IMessageFilter

#Region "Child Classes"
    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMainMediaFilePanel
        Implements IMediaFileGrid
        Implements ISelectablePanel
        Implements IMessageFilter

        Partial Private Class PicturesDisplayPanel
            Inherits MusicBee.Controls.Panel
            Implements ISelectablePanel

            Partial Private Class ExpandedAlbumPanel
                ''' <summary>
                ''' Hit tests run in a fixed order: the artist name, then album header clicks and
                ''' rating, then header or track rows, then artist panel pictures, and last the
                ''' close and album artist areas. Only the middle-click filter commands return
                ''' early. Every other path falls through to record the mouse-down time on the
                ''' parent.
                ''' </summary>
                Public Sub OnMouseDown(ByVal e As MouseEventArgs)
                    Dim rect As Rectangle

                    ' The artist name rectangle is stored relative to the panel, so it is shifted
                    ' down by Area.Y. It is inflated 4 px on each side for an easier target. A
                    ' middle click filters on the parent's group-by tag, using the first file's
                    ' value.
                    If ArtistPanelShown AndAlso e.Button = MouseButtons.Middle Then
                        rect = artistNameRect
                        rect.Y += Area.Y
                        If Rectangle.Inflate(rect, 4, 4).Contains(e.Location) Then
                            Dim groupBy = parent.GetGroupByTagCode(False)
                            MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {groupBy, Files(0).FilterValue(groupBy)}, Nothing)
                            Return
                        End If
                    End If
                    ' Album header and track interactions apply only while an album is on show:
                    ' either there is no artist panel, or an album has been chosen in it.
                    If Not ArtistPanelShown OrElse artistPanelShowAlbum Then

                        If e.Button = MouseButtons.Middle Then
                            rect = GetAdjustedBounds(albumNameRect)
                            If Rectangle.Inflate(rect, 4, 4).Contains(e.Location) Then
                                'select album name
                                MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {TagCode.Album, Files(0)(TagCode.Album)}, Nothing)
                                Return
                            End If
                            rect = GetAdjustedBounds(albumArtistRect)
                            If Rectangle.Inflate(rect, 4, 4).Contains(e.Location) Then
                                'select album artist
                                MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {TagCode.AlbumArtist, Files(0)(TagCode.AlbumArtist)}, Nothing)
                                Return
                            End If
                        End If

                        ' An album rating is set only by a left click, with track ratings shown
                        ' and album ratings not auto-calculated. The Files.Length check guards the
                        ' Files(0) lookup.
                        rect = GetAdjustedBounds(albumRatingRect)
                        If MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackRating AndAlso e.Button = MouseButtons.Left Then
                            If Rectangle.Inflate(rect, 3, 0).Contains(e.Location) AndAlso Not MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings AndAlso Files.Length > 0 Then
                                ' A negative star value means the rating was cleared, giving -1.
                                ' Any other value is scaled by 20, so 3.5 stars is stored as 70.
                                ' The third argument is whether the first file already has an
                                ' album rating.
                                Dim albumRating = StarRating.GetRatingAtPoint(rect.Location, e.Location, Files(0)(TagCode.RatingAlbum).Length > 0)
                                Dim rating = If(albumRating < 0, -1, CInt(albumRating * 20))

                                ' The VB upper bound Files.Length - 1 gives one slot per file. All
                                ' clones share one batch id, so the whole album change is undone
                                ' as one step.
                                Dim saveFiles = New FileSaveInformation(Files.Length - 1) {}
                                Dim batchId = TagUndoManager.GetNextBatchId("Update album rating")
                                For i = 0 To Files.Length - 1
                                    Dim clone = Files(i).Clone()
                                    Dim saveInfo = New FileSaveInformation(clone, batchId, True)
                                    ' Each clone is wrapped in its FileSaveInformation before its
                                    ' value is set. An empty string clears the album rating
                                    ' instead of storing -1.
                                    clone(TagCode.RatingAlbum) = If(rating < 0, "", rating.ToString())
                                    saveFiles(i) = saveInfo
                                Next
                                FileManager.SaveFiles(saveFiles, True)
                                MusicBeeApplication.OnNotifyFilesUpdated(Files, TagCode.RatingAlbum, False)
                            End If
                        End If

                        ' A click on a header toggles every track under it, up to the next header.
                        ' If any of those tracks was unselected, all become selected; otherwise
                        ' the selection is left empty. Example: header 2 covers tracks 3 to 5 and
                        ' only 3 and 4 are selected, so the selection becomes 3, 4 and 5; a second
                        ' click clears it.
                        Dim headerIndex = GetHeaderIndexAtPoint(e.Location)
                        If headerIndex <> -1 Then
                            Dim indices = New List(Of Integer)()
                            Dim hasUnselectedTrack = False
                            For i = headerIndex + 1 To Cells.Length - 1
                                If Cells(i).Header IsNot Nothing Then Exit For
                                If Not SelectedIndices.Contains(i) Then
                                    hasUnselectedTrack = True
                                End If
                                indices.Add(i)
                            Next
                            SelectedIndices.Clear()
                            If hasUnselectedTrack Then SelectedIndices.AddRange(indices)
                            RedrawTracks()
                            parent.OnSelectedIndexChanged(False)
                        Else
                            Dim selectIndex = GetTrackIndexAtPoint(e.Location)

                            ' The love and rating icons respond only on a track that is already
                            ' selected. Their hit boxes are measured leftward from a point 113
                            ' scaled pixels in from the cell's right edge.
                            If selectIndex <> -1 AndAlso SelectedIndices.Contains(selectIndex) Then
                                rect = GetAdjustedBounds(Cells(selectIndex).Bounds)
                                rect.X = rect.Right - Display.DpiScaledPx(113)
                                ' The love box is one icon width plus 2 px left of that point, and
                                ' 3 px narrower than the icon.
                                If MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackLove Then
                                    rect.X -= Display.IconSize + Display.DpiScaledPx(2)
                                    rect.Width = Display.IconSize - Display.DpiScaledPx(3)
                                    If rect.Contains(e.Location) AndAlso e.Button = MouseButtons.Left Then
                                        Dim trackFile = Cells(selectIndex).File
                                        ' Ban is toggled when the track is already banned, or when
                                        ' it is unmarked and Shift is held. Otherwise Love is
                                        ' toggled. Both commands act on the selected files, not
                                        ' only on this cell.
                                        If trackFile(TagCode.RatingLoveBan) = "B" OrElse (trackFile(TagCode.RatingLoveBan).Length = 0 AndAlso ModifierKeys = Keys.Shift) Then
                                            MusicBeeApplication.Commands.Invoke(ApplicationCommand.RatingSelectedFilesToggleBan, Nothing, Nothing)
                                        Else
                                            MusicBeeApplication.Commands.Invoke(ApplicationCommand.RatingSelectedFilesToggleLove, Nothing, Nothing)
                                        End If
                                    End If
                                    ' Both branches shift x so that the rating box below is placed
                                    ' relative to whichever icons are shown.
                                    rect.X -= Display.DpiScaledPx(3)
                                Else
                                    rect.X += Display.DpiScaledPx(2)
                                End If

                                If MusicBee.Settings.PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackRating Then
                                    ' The rating box sits 10 px plus the star width plus 3 px
                                    ' further left. It has 3 px of padding on each side.
                                    rect.X -= Display.DpiScaledPx(10) + StarRating.FixedSize.Width + Display.DpiScaledPx(3)
                                    rect.Width = StarRating.FixedSize.Width + Display.DpiScaledPx(3) * 2
                                    If rect.Contains(e.Location) AndAlso e.Button = MouseButtons.Left Then
                                        rect.X += Display.DpiScaledPx(2)
                                        ' The origin is moved to where the stars are drawn,
                                        ' centred in the default font height plus 4 px. Example:
                                        ' font 16 and stars 12 give (16 - 12 + 4 - 1) \ 2 = 3 px
                                        ' down, using integer division.
                                        rect.Y += (Display.DefaultFontHeight - StarRating.FixedSize.Height + Display.DpiScaledPx(4) - 1) \ 2

                                        Dim trackFile = Cells(selectIndex).File
                                        Dim trackRating = StarRating.GetRatingAtPoint(rect.Location, e.Location, trackFile.Rating >= 0)
                                        ' Uses the same 20-per-star scale as the album rating,
                                        ' with -1 meaning cleared. The row is redrawn before
                                        ' listeners are notified.
                                        FileManager.SaveRating(trackFile, If(trackRating < 0, -1, CInt(trackRating * 20)))
                                        RedrawTracks()
                                        MusicBeeApplication.OnNotifyFilesUpdated(New MediaFile() {trackFile}, TagCode.Rating, False)
                                    End If
                                End If
                            End If

                            ' The count is taken before SelectTrack runs. The title editor below
                            ' then checks that exactly one track was selected before this click.
                            Dim selectionCount = SelectedIndices.Count
                            Dim selectType As SelectionType
                            ' Only an exact modifier match counts. Shift+Control falls through to
                            ' single selection.
                            Select Case ModifierKeys
                                Case Keys.Shift
                                    selectType = SelectionType.MultiSelectInclusive
                                Case Keys.Control
                                    selectType = SelectionType.MultiSelectToggle
                                Case Else
                                    selectType = SelectionType.One
                            End Select
                            ' A plain click on an already selected track leaves a multi-selection
                            ' in place here. OnMouseClick later narrows it to that track.
                            If selectIndex <> -1 AndAlso Not (SelectedIndices.Contains(selectIndex) AndAlso ModifierKeys = Nothing) Then
                                SelectTrack(selectIndex, selectType, False)
                            End If

                            rect = GetAdjustedBounds(albumPlayRect)
                            If e.Button = MouseButtons.Left AndAlso rect.Contains(e.Location) Then
                                ArtistPanelClickedAlbumIndex = ArtistPanelSelectedIndex
                                parent.PlaySelectedAlbum(True)
                            End If

                            ' Only a second click on the same track can reach the editor. Clicks
                            ' with modifiers never update lastClickedTrackIndex.
                            If selectIndex <> lastClickedTrackIndex Then
                                If ModifierKeys = Nothing Then lastClickedTrackIndex = selectIndex
                            Else
                                If Not MusicBee.Settings.EnvironmentSettings.ApplicationLocked AndAlso Not MusicBee.Settings.GuiSettings.DisableInPlaceEditing AndAlso e.Button = MouseButtons.Left Then
                                    ' The elapsed milliseconds since lastFocusedTicks must exceed
                                    ' the system double-click time. With a 500 ms setting, a click
                                    ' 300 ms later does not start the editor.
                                    If (DateTime.UtcNow.Ticks - lastFocusedTicks) \ TimeSpan.TicksPerMillisecond > SystemInformation.DoubleClickTime Then
                                        If selectIndex <> -1 Then
                                            ' The editor opens after a delay rather than at once.
                                            ' OnMouseDoubleClick and OnDragStarting stop
                                            ' mouseClickTimer, so a double click or a drag never
                                            ' opens it.
                                            If GetAdjustedBounds(Cells(selectIndex).TextBounds).Contains(e.Location) AndAlso ModifierKeys = Nothing AndAlso selectionCount = 1 AndAlso Not Files(0).IsVirtualFile Then
                                                mouseClickTimer.Start()
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If ArtistPanelShown Then
                        Dim selectIndex = GetAlbumPictureAtPoint(e.Location)
                        ' Clicking a different album picture clears the track selection and
                        ' remembers which picture was clicked.
                        If ArtistPanelAlbumsArea.Contains(e.Location) Then
                            If selectIndex <> ArtistPanelClickedAlbumIndex Then
                                SelectedIndices.Clear()
                                ArtistPanelClickedAlbumIndex = selectIndex
                            End If

                            ' A right click stores the album's selected files and the active index
                            ' on the parent, for its context actions. selectIndex is then reset to
                            ' -1, so the album-switch branch below is skipped.
                            If e.Button = MouseButtons.Right AndAlso selectIndex <> -1 Then
                                Dim sortedFiles = GetAlbumSortedFiles(parent.SelectedPanelFiles)
                                Dim albumFiles As List(Of MediaFile)
                                Dim selectedFiles As List(Of MediaFile)
                                GetAlbumSelectedFiles(selectIndex, sortedFiles, albumFiles, selectedFiles)
                                parent.rightClickedIndex = parent.lastActiveIndex
                                parent.rightClickedFiles = selectedFiles.ToArray()
                                selectIndex = -1
                            End If
                        ElseIf ArtistPanelShown Then
                            ' A click outside the album row resets the clicked index when it lands
                            ' above the artist header height. Otherwise the clicked index is
                            ' restored to the album on show.
                            If e.Y < Area.Y + artistPanelHeight Then
                                ArtistPanelClickedAlbumIndex = -1
                            Else
                                ArtistPanelClickedAlbumIndex = ArtistPanelSelectedIndex
                            End If
                        End If

                        If selectIndex <> -1 Then
                            ' A left click on the album already shown starts a 350 ms close delay.
                            ' If a double click follows, OnMouseDoubleClick sets isDoubleClick and
                            ' stops the timer, so the album stays open. The timer is created once
                            ' and reused.
                            If selectIndex = ArtistPanelSelectedIndex Then
                                If e.Button = MouseButtons.Left Then
                                    If artistPanelCloseDelay Is Nothing OrElse Not artistPanelCloseDelay.Enabled Then
                                        If artistPanelCloseDelay Is Nothing Then
                                            artistPanelCloseDelay = New Timer()
                                            artistPanelCloseDelay.Interval = 350
                                            AddHandler artistPanelCloseDelay.Tick, AddressOf artistPanelCloseDelay_Tick
                                        End If
                                        isDoubleClick = False
                                        artistPanelCloseDelay.Start()
                                    End If
                                End If
                                parent.SetExpandedPanelArea(LoadSelectedFiles(True, True, False), False)
                            Else
                                ' The newly chosen album gets a highlight frame drawn straight
                                ' onto the parent surface, ahead of the slower reload.
                                artistPanelShowAlbum = True
                                ArtistPanelSelectedIndex = selectIndex

                                Using g = parent.CreateGraphics()
                                    Using p = New Pen(parent.Colors.Highlight.BackColor, Display.DpiScaledPx(3))
                                        ' The frame's x is the left margin plus the visible slot
                                        ' times (picture size + spacing), less 2. Example: margin
                                        ' 10, index 5, offset 3, size 100 and spacing 8 give 10 +
                                        ' 2 × 108 - 2 = 224.
                                        g.DrawRectangle(p, artistPanelLeftMargin + (selectIndex - artistPanelScrollOffset) * (artistPanelPictureSize + artistPanelColumnSpacing) - 2, Area.Y + artistPanelTopMargin - 2, artistPanelPictureSize + 3, artistPanelPictureSize + 3)
                                    End Using
                                End Using

                                ' Artwork is reset before LoadSelectedFiles so the new album's
                                ' files supply fresh images. The selection is cleared and the
                                ' parent notified afterwards.
                                ResetFileArtwork()
                                parent.SetExpandedPanelArea(LoadSelectedFiles(True, True, False), True)
                                SelectedIndices.Clear()
                                parent.OnSelectedIndexChanged(True)
                            End If
                        End If
                    End If

                    ' These checks run for any button, after all the handling above. The close
                    ' area takes priority over the album artist link.
                    rect = closeRect
                    rect.Y += Area.Y
                    If rect.Contains(e.Location) Then
                        parent.CloseSelectedPicture()
                    Else
                        rect = albumArtistRect
                        rect.Y += Area.Y
                        If rect.Contains(e.Location) Then
                            OpenArtistPage(albumArtist)
                        End If
                    End If

                    parent.lastMouseDownTicks = DateTime.UtcNow.Ticks
                End Sub

                ''' <summary>
                ''' Acts only on an unmodified left click while an album is on show. A click on a
                ''' selected track narrows the selection to that track. Otherwise the artwork
                ''' thumbnail strip is hit tested, and updateArtwork reloads the files and repaints
                ''' the whole panel.
                ''' </summary>
                Public Sub OnMouseClick(ByVal e As MouseEventArgs)
                    If e.Button = MouseButtons.Left AndAlso ModifierKeys = Nothing AndAlso (Not ArtistPanelShown OrElse artistPanelShowAlbum) Then
                        Dim selectIndex = GetTrackIndexAtPoint(e.Location)
                        If SelectedIndices.Contains(selectIndex) Then
                            SelectTrack(selectIndex, SelectionType.One, False)
                        ElseIf fileArtworkThumbBounds IsNot Nothing Then
                            Dim updateArtwork = New MethodInvoker(
                                Sub()
                                    LoadSelectedFiles(True, False, True)
                                    Using g = parent.CreateGraphics()
                                        DrawPanel(g, Nothing)
                                    End Using
                                End Sub)
                            For i = 0 To fileArtworkThumbBounds.Length - 1
                                ' Thumbnail i maps to the absolute index fileArtworkStartIndex +
                                ' i; with a start of 4, the third thumbnail is index 6. Clicking
                                ' the current thumbnail does nothing.
                                If fileArtworkThumbBounds(i).Contains(e.Location) AndAlso fileArtworkStartIndex + i <> fileArtworkSelectedIndex Then
                                    fileArtworkSelectedIndex = fileArtworkStartIndex + i
                                    updateArtwork()
                                    Return
                                End If
                            Next
                            ' The arrows page the strip by one thumbnail and then repaint.
                            If fileArtworkArrowLeft.Contains(e.Location) Then
                                fileArtworkStartIndex -= 1
                                updateArtwork()
                            ElseIf fileArtworkArrowRight.Contains(e.Location) Then
                                fileArtworkStartIndex += 1
                                updateArtwork()
                            End If
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' The scroll button rectangles are stored panel-relative and shifted by Area.Y. A
                ''' click scrolls left (-1) or right (+1) with mouse repeat enabled.
                ''' </summary>
                Public Sub MouseClickArtistPanelScrollButtons(ByVal pt As Point)
                    Dim rect = artistPanelScrollLeftRect
                    rect.Y += Area.Y
                    If rect.Contains(pt) Then
                        ProcessPanelHorizonalScroll(-1, True)
                    Else
                        rect = artistPanelScrollRightRect
                        rect.Y += Area.Y
                        If rect.Contains(pt) Then
                            ProcessPanelHorizonalScroll(1, True)
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' Each step is one less than the whole number of visible pictures, so one picture
                ''' stays in view. Example: 5.7 visible truncates to 5, giving a step of 4. Left
                ''' scrolling clamps at 0. Right scrolling needs offset + 5 &lt;= album count, so
                ''' offset 4 with 12 albums becomes 8.
                ''' </summary>
                Private Sub ProcessPanelHorizonalScroll(ByVal direction As Integer, ByVal allowMouseRepeat As Boolean)
                    Dim itemsPerTrack = CInt(Math.Truncate(artistPanelMaxPictures))
                    If direction < 0 Then 'left
                        If artistPanelScrollOffset > 0 Then
                            artistPanelScrollOffset -= itemsPerTrack - 1
                            If artistPanelScrollOffset < 0 Then artistPanelScrollOffset = 0
                            LoadSelectedFiles(False, False, False)
                            parent.Invalidate(Area)
                            If allowMouseRepeat Then StartMouseRepeat()
                        End If
                    Else
                        If artistPanelScrollOffset + itemsPerTrack <= artistPanelHeaderFiles.Count Then
                            artistPanelScrollOffset += itemsPerTrack - 1
                            LoadSelectedFiles(False, False, False)
                            parent.Invalidate(Area)
                            If allowMouseRepeat Then StartMouseRepeat()
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' Releasing the button ends any scroll repeat.
                ''' </summary>
                Public Sub OnMouseUp()
                    If artistPanelMouseRepeatTimer IsNot Nothing Then
                        artistPanelMouseRepeatTimer.Stop()
                    End If
                End Sub

                ''' <summary>
                ''' Clears all hover state: repaints the hovered row, unhighlights the scroll
                ''' buttons, stops the hover timer, and hides a tooltip marked as shown by its Tag.
                ''' It also restores the default cursor if the hand cursor is showing.
                ''' </summary>
                Public Sub OnMouseLeave()
                    If mouseOverTrackIndex <> -1 Then
                        parent.Invalidate(GetAdjustedBounds(Cells(mouseOverTrackIndex).Bounds))
                        mouseOverTrackIndex = -1
                    End If
                    If artistPanelScrollButtonHighlightIndex <> -1 Then
                        artistPanelScrollButtonHighlightIndex = -1
                        Using g = parent.CreateGraphics()
                            DrawArtistPanelScrollButtons(g, True, Area.Y)
                        End Using
                    End If
                    mouseHoverTimer.Stop()
                    If hoverToolTip.Tag IsNot Nothing Then
                        hoverToolTip.Tag = Nothing
                        hoverToolTip.Hide(parent)
                    End If
                    If parent.Cursor Is Cursors.Hand Then parent.Cursor = Cursors.Default
                End Sub

                ''' <summary>
                ''' Cancels both the pending album close and the pending title edit. Returns whether
                ''' the double click landed on the album picture, leaving the caller to act on it.
                ''' </summary>
                Public Function OnMouseDoubleClick(ByVal e As MouseEventArgs) As Boolean
                    StatusActivityText = ""
                    If artistPanelCloseDelay IsNot Nothing Then
                        isDoubleClick = True
                        artistPanelCloseDelay.Stop()
                    End If
                    mouseClickTimer.Stop()

                    Return GetAdjustedBounds(albumPictureBounds).Contains(e.Location)
                End Function

                Public Sub OnDragStarting()
                    mouseClickTimer.Stop()
                End Sub

                ''' <summary>
                ''' Fires once because the timer is stopped first. It closes the album only if no
                ''' double click arrived during the delay.
                ''' </summary>
                Private Sub artistPanelCloseDelay_Tick(ByVal sender As Object, ByVal e As EventArgs)
                    artistPanelCloseDelay.Stop()
                    If Not isDoubleClick Then
                        CloseAlbumPicture()
                    End If
                End Sub

                ''' <summary>
                ''' Clears both album indices and the album flag, then reloads and resizes the
                ''' panel.
                ''' </summary>
                Private Sub CloseAlbumPicture()
                    ArtistPanelSelectedIndex = -1
                    ArtistPanelClickedAlbumIndex = -1
                    artistPanelShowAlbum = False
                    parent.SetExpandedPanelArea(LoadSelectedFiles(True, True, False), True)
                    parent.OnSelectedIndexChanged(True)
                End Sub

                ''' <summary>
                ''' The wheel scrolls the artist panel only when there are at least as many albums
                ''' as visible slots and the pointer is near the scroll buttons. That zone spans
                ''' both buttons, inflated 24 px across and 16 px up and down, with 18 px trimmed
                ''' off the right. The delta is negated, so wheel up (positive) scrolls left. True
                ''' means the wheel was consumed.
                ''' </summary>
                Public Function MouseWheel(ByVal e As MouseEventArgs) As Boolean
                    If ArtistPanelShown Then
                        Dim itemsPerTrack = CInt(Math.Truncate(artistPanelMaxPictures))
                        If artistPanelHeaderFiles.Count >= itemsPerTrack Then
                            Dim buttonsRect = artistPanelScrollLeftRect
                            buttonsRect.Y += Area.Y
                            buttonsRect.Width = artistPanelScrollRightRect.Right - buttonsRect.X
                            buttonsRect.Inflate(Display.DpiScaledPx(24), Display.DpiScaledPx(16))
                            buttonsRect.Width -= Display.DpiScaledPx(18)
                            If buttonsRect.Contains(e.Location) Then
                                ProcessPanelHorizonalScroll(-e.Delta, False)
                                Return True
                            End If
                        End If
                    End If
                    Return False
                End Function

                Public Sub OnMouseScroll()
                    ' Scrolling while the title editor is open commits the edit.
                    If userInputControl IsNot Nothing AndAlso userInputControl.Visible Then
                        EndEdit(True)
                    End If
                End Sub

                ''' <summary>
                ''' The first repeat waits 250 ms, and the tick handler then drops the interval to
                ''' 50 ms. Restarting always resets it to 250 ms.
                ''' </summary>
                Private Sub StartMouseRepeat()
                    If artistPanelMouseRepeatTimer Is Nothing Then
                        artistPanelMouseRepeatTimer = New System.Windows.Forms.Timer
                        AddHandler artistPanelMouseRepeatTimer.Tick, AddressOf artistPanelMouseRepeatTimer_Tick
                    Else
                        artistPanelMouseRepeatTimer.Stop()
                    End If
                    artistPanelMouseRepeatTimer.Interval = 250
                    artistPanelMouseRepeatTimer.Start()
                End Sub

                Private Sub artistPanelMouseRepeatTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
                    artistPanelMouseRepeatTimer.Interval = 50
                    ' Repeats only while the left button is still down and a scroll button is
                    ' highlighted, redoing the hit test at the current pointer position.
                    If ArtistPanelShown AndAlso Control.MouseButtons = MouseButtons.Left AndAlso artistPanelScrollButtonHighlightIndex <> -1 Then
                        MouseClickArtistPanelScrollButtons(parent.PointToClient(Control.MousePosition))
                    End If
                End Sub

                ''' <summary>
                ''' Opens the delayed in-place title editor. It bails out unless exactly one track
                ''' is selected, a track was last clicked, and ShowClassicialTags is not set.
                ''' </summary>
                Private Sub mouseClickTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
                    mouseClickTimer.Stop()
                    If lastClickedTrackIndex = -1 OrElse SelectedIndices.Count <> 1 Then Exit Sub

                    Dim trackFile = Cells(lastClickedTrackIndex).File
                    If trackFile.ShowClassicialTags Then Exit Sub

                    ' The text box is created once and reused. It is added to the parent each time
                    ' because EndEdit removes it.
                    If userInputControl Is Nothing Then
                        userInputControl = New MusicBee.Controls.TextBox
                        userInputControl.Padding = New Padding(Display.DpiScaledPx(6), Display.DpiScaledPx(1), Display.DpiScaledPx(4), Display.DpiScaledPx(2))
                        userInputControl.Font = Fonts.Big
                        AddHandler userInputControl.KeyDown, AddressOf userInputControl_KeyDown
                        AddHandler userInputControl.Leave, AddressOf userInputControl_Leave
                    Else
                        userInputControl.Visible = True
                    End If
                    parent.Controls.Add(userInputControl)
                    userInputControl.Text = trackFile(TagCode.Title)
                    ' The cell is kept in Tag so EndEdit can find the file being edited.
                    userInputControl.Tag = Cells(lastClickedTrackIndex)

                    ' The editor covers the text bounds widened 4 px to the left and raised 2 px.
                    ' Its height is the big font height plus 4 px.
                    Dim boundsSrc = GetAdjustedBounds(Cells(lastClickedTrackIndex).TextBounds)
                    boundsSrc.X -= Display.DpiScaledPx(4)
                    boundsSrc.Width += Display.DpiScaledPx(4)
                    boundsSrc.Y -= Display.DpiScaledPx(2)
                    boundsSrc.Height = Display.BigFontHeight + Display.DpiScaledPx(4)
                    userInputControl.Bounds = boundsSrc
                    userInputControl.Initialise()

                    userInputControl.BringToFront()
                    userInputControl.Focus()
                End Sub

                Private Sub mouseHoverTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
                    mouseHoverTimer.Stop()

                    ' The tooltip appears only if the pointer has not moved since hovering began
                    ' and no tooltip is already showing.
                    If Control.MousePosition <> mouseHoverLastPos OrElse hoverToolTip.Tag IsNot Nothing Then Exit Sub

                    ' Tag = True marks the tooltip as shown until OnMouseLeave clears it. It
                    ' appears 50 px left of the pointer and one line below it, for 5 seconds. Any
                    ' exception from the lookup or the display is ignored.
                    Try
                        Dim pt = parent.PointToClient(Control.MousePosition)
                        hoverToolTip.Tag = True
                        hoverToolTip.Show(Cells(mouseHoverLastTrackIndex).File(TagCode.Title), parent, pt.X - 50, pt.Y + Display.DefaultFontHeight + 6, 5000)
                    Catch
                    End Try
                End Sub

                Private Sub userInputControl_Leave(ByVal sender As Object, ByVal e As EventArgs)
                    ' Losing focus commits the edit, unless it was already ended.
                    If userInputControl.Visible Then EndEdit(True)
                End Sub

                Private Sub userInputControl_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
                    ' Return or Tab commits the edit, while Escape and Ctrl+Z discard it. Each key
                    ' is swallowed and focus returns to the parent.
                    If e.KeyCode = Keys.Return OrElse e.KeyCode = Keys.Tab Then
                        e.Handled = True
                        e.SuppressKeyPress = True
                        EndEdit(True)
                        parent.Focus()
                    ElseIf e.KeyCode = Keys.Escape Then
                        e.Handled = True
                        e.SuppressKeyPress = True
                        EndEdit(False)
                        parent.Focus()
                    ElseIf e.KeyCode = Keys.Z AndAlso e.Control Then
                        e.Handled = True
                        e.SuppressKeyPress = True
                        EndEdit(False)
                        parent.Focus()
                    End If
                End Sub

                ''' <summary>
                ''' The editor is hidden and detached before saving, so the Visible check in the
                ''' Leave handler stops a second commit.
                ''' </summary>
                Private Sub EndEdit(ByVal saveData As Boolean)
                    userInputControl.Visible = False
                    parent.Controls.Remove(userInputControl)
                    If saveData Then
                        Dim trackFile = CType(userInputControl.Tag, ExpandedPanelCell).File
                        Dim newText = userInputControl.Text.Trim()

                        ' A trimmed text equal to the current title saves nothing. Otherwise a
                        ' clone is wrapped with an "Edit" undo batch, given the new title, saved,
                        ' and announced.
                        If newText <> trackFile(TagCode.Title) Then
                            trackFile = trackFile.Clone()
                            Dim saveInfo = New FileSaveInformation(trackFile, TagUndoManager.GetNextBatchId("Edit"), True)
                            trackFile(TagCode.Title) = newText
                            FileManager.SaveFile(saveInfo, True)
                            MusicBeeApplication.OnNotifyFilesUpdated(New MediaFile() {trackFile}, TagCode.Title, False)
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' Steps from LastActiveIndex in the given direction, skipping cells without a
                ''' file, such as headers. At either end it clamps and reverses direction. Example:
                ''' cells 0 (header) to 3, at index 3 with +1: index 4 clamps to 3 and reverses, 3
                ''' has a file, so the method returns False.
                ''' </summary>
                Public Function GotoNextFile(ByVal direction As Integer) As Boolean
                    Dim index = LastActiveIndex
                    Do
                        index += direction
                        If index < 0 Then
                            index = 0
                            direction = -direction
                        ElseIf index >= Cells.Length Then
                            index = Cells.Length - 1
                            direction = -direction
                        End If
                    Loop While Cells(index).File Is Nothing

                    If index <> LastActiveIndex Then
                        SelectTrack(index, SelectionType.One, True)
                        Return True
                    Else
                        Return False
                    End If
                End Function

                Public Sub GotoItem(ByVal file As MediaFile, ByVal focus As Boolean)
                    ' The For Each below reuses the file parameter as its loop variable, so the
                    ' target is copied first.
                    Dim targetFile = file
                    Dim sortedFiles = GetAlbumSortedFiles(parent.SelectedPanelFiles)
                    ' Starting lastAlbumId at Long.MaxValue makes the first file begin album 1.
                    ' Files without an album all count under id 0.
                    Dim lastAlbumId As Long = Long.MaxValue, albumCount = 0
                    For Each file In sortedFiles
                        Dim albumId = If(file.AlbumHasValue, file.AlbumUniqueId, 0)
                        ' Only a change from the previous file's id starts a new album, so the
                        ' sorted order defines album positions.
                        If albumId <> lastAlbumId Then
                            albumCount += 1
                            lastAlbumId = albumId
                        End If
                        If file.FileId = targetFile.FileId Then
                            Dim index = albumCount - 1
                            ' Scrolls just enough to bring the album into view. Example: with 4
                            ' visible and offset 0, index 6 sets the offset to 3, showing albums 3
                            ' to 6. If the file is not found, nothing changes.
                            If index < artistPanelScrollOffset Then
                                artistPanelScrollOffset = index
                            ElseIf index >= artistPanelScrollOffset + Math.Truncate(artistPanelMaxPictures) Then
                                artistPanelScrollOffset = index - CInt(Math.Truncate(artistPanelMaxPictures)) + 1
                            End If
                            ArtistPanelSelectedIndex = index
                            artistPanelShowAlbum = True
                            parent.SetExpandedPanelArea(LoadSelectedFiles(True, True, False), True)
                            parent.OnSelectedIndexChanged(True)
                            Return
                        End If
                    Next
                End Sub

                ''' <summary>
                ''' Passing False clears the selection. Passing True selects every cell that has a
                ''' file, skipping headers.
                ''' </summary>
                Public Sub SelectAll(ByVal [set] As Boolean)
                    SelectedIndices.Clear()
                    If [set] Then
                        For i = 0 To Cells.Length - 1
                            If Cells(i).File IsNot Nothing Then SelectedIndices.Add(i)
                        Next
                    End If
                    RedrawTracks()
                End Sub

            End Class
        End Class
    End Class
#End Region

End Class
