' Handles mouse, wheel and drag-and-drop input for the album artwork grid that sits inside the
' main window's artwork panel. OnMouseDown is the hub. It records the press point and the header
' or file under it, decides whether the press is fresh or the second press of a double click, and
' then dispatches by button to selection, play-button, rating, filter or context-menu logic. A
' one-shot doubleClickDelayTimer and the isDoubleClick flag tell single clicks from double clicks:
' OnMouseDown starts the timer, OnMouseDoubleClick sets the flag and stops the timer, and the tick
' acts only when no double click arrived. Fields such as clickedMousePosition, clickedFileIndex,
' clickedExpandedAlbumArea and lastMouseDoubleClickTicks are written on press and read later by
' the click, double-click and timer handlers. Ctrl plus the wheel rescales pictures, and the plain
' wheel scrolls by whole steps. Drops are finished on the thread pool and discarded if the panel
' was rebuilt in the meantime.
Imports System.Threading
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements IMessageFilter, MusicBeeParentWindow, IHeaderPanel

    Partial Private Class MediaArtworkPanel
        Inherits Win32Control

        Implements IMainMediaFilePanel, IMessageFilter, IMediaFileGrid, ISelectablePanel

        Partial Private Class PicturesDisplayPanel
            Inherits MusicBee.Controls.Panel

            Implements ISelectablePanel

#Region " Mouse Operations "
            Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
                MyBase.OnMouseDown(e)

                Me.clickedMousePosition = e.Location
                ' A header index of -1 means the press is not on a group header. The file index is
                ' looked up only off headers, so a header press always leaves fileIndex at -1.
                Me.lastClickedHeaderIndex = Me.GetHeaderIndexAt(Me.clickedMousePosition)
                Dim fileIndex As Integer = (If(Me.lastClickedHeaderIndex <> -1, -1, Me.GetFileIndex(Me.clickedMousePosition, PicturesDisplayPanel.AlbumSection.All)))
                ' OnMouseUp resets this timestamp, so it marks a button that is still held down.
                Me.lastMouseDownTicks = DateTime.UtcNow.Ticks
                Dim isFreshClick As Boolean
                ' Ticks are 100 ns units, so dividing by 10000 gives milliseconds. A press counts
                ' as a double click only when it comes within the system double-click time and
                ' inside the double-click rectangle of the previous press. For example, with a 500
                ' ms double-click time and a 4x4 rectangle, a press 300 ms later that is 2 px away
                ' is not fresh; one 600 ms later is fresh.
                If (DateTime.UtcNow.Ticks - Me.lastMouseDoubleClickTicks) \ 10000 <= SystemInformation.DoubleClickTime AndAlso Math.Abs(Me.clickedMousePosition.X - Me.lastMouseDoubleClickPos.X) <= SystemInformation.DoubleClickSize.Width Then
                    isFreshClick = Math.Abs(Me.clickedMousePosition.Y - Me.lastMouseDoubleClickPos.Y) > SystemInformation.DoubleClickSize.Height
                Else
                    isFreshClick = True
                End If
                ' When the expanded panel is allowed, only a fresh press updates clickedFileIndex.
                ' The second press of a double click therefore keeps the target of the first
                ' press, which OnMouseDoubleClick then uses.
                If Not Me.expandedPanel.Allowed OrElse isFreshClick Then
                    Me.clickedFileIndex = fileIndex
                    If Not Me.expandedPanel.Active Then
                        Me.clickedExpandedAlbumArea = False
                        Me.clickedExpandedAlbumIndex = -1
                        Me.expandedPanel.ArtistPanelClickedAlbumIndex = -1
                    Else
                        ' The press is tested against the expanded area here. A press outside it
                        ' drops the expanded panel's track selection and redraws only when
                        ' something was selected.
                        Me.clickedExpandedAlbumArea = Me.expandedPanel.Area.Contains(Me.clickedMousePosition)
                        If Not Me.clickedExpandedAlbumArea Then
                            Me.expandedPanel.ArtistPanelClickedAlbumIndex = -1
                            If Me.expandedPanel.SelectedIndices.Count > 0 Then
                                Me.expandedPanel.SelectedIndices.Clear()
                                Me.expandedPanel.RedrawTracks()
                            End If
                        End If
                    End If
                End If
                If Me.parent.tracksPanel IsNot Nothing Then
                    Me.parent.tracksPanel.SelectedIndex = -1
                End If
                ' Right-click state is reset on every press. The right-button branch fills it
                ' again only when an unselected item is right-clicked.
                Me.Focus()
                Me.rightClickedFiles = Nothing
                Me.rightClickedIndex = -1

                If Me.lastClickedHeaderIndex <> -1 Then
                    Dim clickedHeader As GroupHeaderInfo = Me.headerInfo(Me.lastClickedHeaderIndex)
                    ' Empty group text is measured as the "unknown" text for the current grouping
                    ' field, so the width matches what is painted and the play glyph can be
                    ' located after it.
                    Dim headerTextWidth As Integer = TextRendering.MeasureText(If(clickedHeader.Text.Length = 0, StringHelper.GetUnknownText(Me.albumContentGroupBy), clickedHeader.Text), Fonts.Big5Bold).Width
                    Dim headerBounds As Rectangle = clickedHeader.Bounds
                    ' Header bounds are stored in content coordinates. Subtracting the painted
                    ' scroll offset converts them to client coordinates, and headers at or below
                    ' the expanded panel are pushed down by its height.
                    headerBounds.Y -= Me.paintAutoScrollPosition
                    If headerBounds.Y >= Me.expandedPanel.Area.Y Then
                        headerBounds.Y += Me.expandedPanel.Area.Height
                    End If
                    ' The play glyph is taken as 18 scaled px right after the text, widened by 4
                    ' px on each side for hit testing. At 100% DPI, with text ending at x=200,
                    ' presses at x 196 to 221 hit it.
                    headerBounds.X += headerTextWidth
                    headerBounds.Width = Display.DpiScaledPx(18)
                    Dim onPlayGlyph As Boolean = Rectangle.Inflate(headerBounds, Display.DpiScaledPx(4), 0).Contains(Me.clickedMousePosition)
                    ' A group holding a single item, pressed away from its glyph, is handled like
                    ' an ordinary item click.
                    If clickedHeader.StartIndex = clickedHeader.EndIndex AndAlso Not onPlayGlyph Then
                        Me.ExecutePanelMouseClick(Me.clickedMousePosition)
                    Else
                        If Me.expandedPanel.Active Then
                            ' While the expanded panel is open, the current item is selected alone
                            ' again unless the glyph was pressed while that item lies inside the
                            ' group.
                            If Not onPlayGlyph OrElse Me.SelectedItemIndex < clickedHeader.StartIndex OrElse Me.SelectedItemIndex > clickedHeader.EndIndex Then
                                Me.SelectPicture(Me.SelectedItemIndex, False, PicturesDisplayPanel.SelectionType.One, False)
                            End If
                        End If
                        ' anyUnselected is True when any item in the group is unselected. Every real mouse
                        ' press reports a button, so the group is reselected. A press with no
                        ' button on a fully selected group leaves the selection empty.
                        Dim anyUnselected As Boolean = False
                        Dim i As Integer = clickedHeader.StartIndex
                        While i <= clickedHeader.EndIndex
                            If Not Me.selectedIndexLookup.Contains(i) Then
                                anyUnselected = True
                                Exit While
                            End If
                            i += 1
                        End While
                        ' SelectedIndices and selectedIndexLookup are always cleared and filled
                        ' together, so the list order and the fast membership checks stay in step.
                        Me.SelectedIndices.Clear()
                        Me.selectedIndexLookup.Clear()
                        If anyUnselected OrElse e.Button <> MouseButtons.None Then
                            Dim j As Integer = clickedHeader.StartIndex
                            While j <= clickedHeader.EndIndex
                                Me.SelectedIndices.Add(j)
                                Me.selectedIndexLookup.Add(j)
                                j += 1
                            End While
                        End If
                        Me.EnsureVisible(clickedHeader.StartIndex, AnchorStyles.None, 0)
                        ' Pressing the glyph plays the whole group and then empties the selection
                        ' again, so the group is not left highlighted.
                        If onPlayGlyph Then
                            Me.PlaySelectedFilesNow()
                            Me.SelectedIndices.Clear()
                            Me.selectedIndexLookup.Clear()
                        End If
                        MyBase.Invalidate()
                    End If
                    ' Raised for every header press, even when the selection ended up the same.
                    Me.OnSelectedIndexChanged(True)
                End If

                ' Header presses also reach this dispatch. The left branch ignores them, and the
                ' right branch uses them to enable the menu.
                Select Case e.Button
                    Case MouseButtons.Left
                        If Me.lastClickedHeaderIndex = -1 Then
                            ' The rating rectangle is kept in content coordinates and is shifted
                            ' by the scroll position here. The play-button bounds are compared
                            ' with the click point directly.
                            Dim albumRatingBounds As New Rectangle(Me.snappedAlbumRatingBounds.X, Me.snappedAlbumRatingBounds.Y - Me.VerticalScrollPosition, Me.snappedAlbumRatingBounds.Width, Me.snappedAlbumRatingBounds.Height)
                            ' A press on the hover play button first selects the album under it,
                            ' unless it is already the only selection. The button area is
                            ' invalidated and cleared so it repaints for the new state.
                            If Me.albumPlayButtonBounds.Contains(Me.clickedMousePosition) Then
                                Dim playButtonFileIndex As Integer = Me.GetFileIndex(Me.clickedMousePosition, PicturesDisplayPanel.AlbumSection.All)
                                If Me.expandedPanel.Active Then
                                    If Not Me.expandedPanel.Area.Contains(Me.clickedMousePosition) Then
                                        If Me.SelectedIndices.Count > 1 OrElse Not Me.SelectedIndices.Contains(playButtonFileIndex) Then
                                            If Not Me.albumPlayButtonBounds.IsEmpty Then
                                                DirectCast(Me, Control).Invalidate(Me.albumPlayButtonBounds)
                                                Me.albumPlayButtonBounds = Rectangle.Empty
                                            End If
                                            Me.SelectPicture(playButtonFileIndex, True, PicturesDisplayPanel.SelectionType.One, False)
                                        End If
                                    Else
                                        Me.expandedPanel.SelectAlbumAtPoint(Me.clickedMousePosition)
                                    End If
                                ElseIf Me.SelectedIndices.Count > 1 OrElse Not Me.SelectedIndices.Contains(playButtonFileIndex) Then
                                    If Not Me.albumPlayButtonBounds.IsEmpty Then
                                        DirectCast(Me, Control).Invalidate(Me.albumPlayButtonBounds)
                                        Me.albumPlayButtonBounds = Rectangle.Empty
                                    End If
                                    Me.SelectPicture(playButtonFileIndex, True, PicturesDisplayPanel.SelectionType.One, False)
                                End If
                                ' When the button belongs to the album that is currently playing,
                                ' it stops, pauses or resumes playback instead of restarting it.
                                ' Otherwise the selected album starts playing.
                                If Me.albumPlayButtonIsCurrent Then
                                    If Me.showStopButton Then
                                        PlayManager.StopNow(False)
                                    ElseIf MusicBee.Media.Player.PlayState = PlayState.Playing Then
                                        MusicBee.Media.Player.Pause()
                                    ElseIf MusicBee.Media.Player.PlayState = PlayState.Paused Then
                                        MusicBee.Media.Player.[Resume]()
                                    Else
                                        Me.PlaySelectedAlbum(False)
                                    End If
                                Else
                                    Me.PlaySelectedAlbum(False)
                                End If
                            ElseIf Me.expandedPanel.Allowed Then
                                If isFreshClick Then
                                    ' A press inside the expanded area is forwarded to the
                                    ' expanded panel. The artist-panel album it hit is remembered
                                    ' for OnMouseDoubleClick.
                                    If Me.clickedExpandedAlbumArea Then
                                        Me.expandedPanel.OnMouseDown(e)
                                        Me.clickedExpandedAlbumIndex = Me.expandedPanel.ArtistPanelClickedAlbumIndex
                                        Me.SetAlbumPlayButtonState(False)
                                    Else
                                        Me.isDoubleClick = False
                                        ' The click is applied at once for an unselected item, for
                                        ' a press with modifier keys, or when the panel is closed
                                        ' and at most one item is selected. An unmodified press on
                                        ' an item already in the selection is deferred.
                                        ' isDoubleClick set to True marks the press as handled, so
                                        ' the timer tick will not close the expanded panel.
                                        If (Not Me.expandedPanel.Active AndAlso Me.SelectedIndices.Count <= 1 OrElse Not Me.SelectedIndices.Contains(fileIndex)) OrElse Control.ModifierKeys <> Keys.None Then
                                            If Not Me.albumPlayButtonBounds.IsEmpty Then
                                                DirectCast(Me, Control).Invalidate(Me.albumPlayButtonBounds)
                                                Me.albumPlayButtonBounds = Rectangle.Empty
                                            End If
                                            Me.isDoubleClick = True
                                            Me.ExecutePanelMouseClick(Me.clickedMousePosition)
                                        End If
                                        ' The timer is started in both cases. If it fires with
                                        ' isDoubleClick still False, the deferred press closes the
                                        ' expanded picture.
                                        If Not Me.doubleClickDelayTimer.Enabled Then
                                            Me.doubleClickDelayTimer.Start()
                                        End If
                                    End If
                                End If
                                If Me.expandedPanel.Active AndAlso Me.expandedPanel.ArtistPanelShown Then
                                    Me.expandedPanel.MouseClickArtistPanelScrollButtons(Me.clickedMousePosition)
                                End If
                            Else
                                ' With artist linking on, a press on a picture or its text opens
                                ' that item's artist group and returns at once.
                                If Me.Settings.LinkArtistText AndAlso (Not Me.expandedPanel.Active OrElse Not Me.expandedPanel.Area.Contains(Me.clickedMousePosition)) Then
                                    Dim artistFileIndex As Integer = Me.GetFileIndex(Me.clickedMousePosition, PicturesDisplayPanel.AlbumSection.PictureAndText)
                                    If artistFileIndex <> -1 Then
                                        Me.parent.OnArtistLinkClicked(Me.headerFiles(artistFileIndex).GroupId)
                                        Return
                                    End If
                                ElseIf Not Me.selectedIndexLookup.Contains(fileIndex) OrElse (Control.ModifierKeys = Keys.None AndAlso Me.SelectedIndices.Count > 1 OrElse Control.ModifierKeys <> Keys.None AndAlso Not albumRatingBounds.Contains(Me.clickedMousePosition) AndAlso Not Me.albumPlayButtonBounds.Contains(Me.clickedMousePosition)) Then
                                    Me.ExecutePanelMouseClick(Me.clickedMousePosition)
                                End If
                            End If
                            ' Ratings can be set by clicking unless album ratings are
                            ' auto-calculated and the rating field is the album rating itself.
                            If albumRatingBounds.Contains(Me.clickedMousePosition) AndAlso (Not MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings OrElse Me.albumRatingField <> TagCode.RatingAlbum) Then
                                Dim ratingFiles As List(Of MediaFile) = Me.SelectedFiles
                                If ratingFiles.Count > 0 Then
                                    ' Setting isDoubleClick stops a pending timer tick from also
                                    ' acting on this press.
                                    Me.isDoubleClick = True
                                    ' With centred text, the stars are drawn centred in the rating
                                    ' box, so the hit-test origin is moved by half the spare
                                    ' width.
                                    If MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureTextAlign = ContentAlignment.MiddleCenter Then
                                        albumRatingBounds.X += (Me.snappedAlbumRatingBounds.Width - StarRating.FixedSize.Width) \ 2
                                    End If
                                    ' The third argument says whether the first file already holds
                                    ' a rating. The result is multiplied by 20 for storage, so 3.5
                                    ' is stored as "70". A negative result stores an empty value,
                                    ' which clears the rating.
                                    Dim ratingAtPoint As Double = StarRating.GetRatingAtPoint(albumRatingBounds.Location, Me.clickedMousePosition, ratingFiles(0)(Me.albumRatingField).Length > 0)
                                    Me.snappedAlbumRating = If(ratingAtPoint < 0.0, -1, CInt(ratingAtPoint * 20))
                                    Dim saveList As FileSaveInformation() = New FileSaveInformation(ratingFiles.Count - 1) {}
                                    ' Every selected file gets a cloned copy that is changed under
                                    ' one undo batch id. The whole rating change is then undone as
                                    ' one step, saved in a single call, and announced to listeners
                                    ' afterwards.
                                    Dim nextBatchId As Integer = TagUndoManager.GetNextBatchId("Update album rating")
                                    For i As Integer = 0 To ratingFiles.Count - 1
                                        Dim fileCopy As MediaFile = ratingFiles(i).Clone()
                                        Dim saveInfo As New FileSaveInformation(fileCopy, nextBatchId, True)
                                        fileCopy(Me.albumRatingField) = If(Me.snappedAlbumRating < 0, "", Me.snappedAlbumRating.ToString())
                                        saveList(i) = saveInfo
                                    Next
                                    FileManager.SaveFiles(saveList, True)
                                    MusicBeeApplication.OnNotifyFilesUpdated(ratingFiles, Me.albumRatingField, False)
                                End If
                            ElseIf Me.lastActiveIndex <> -1 AndAlso Me.GetFileIndex(Me.clickedMousePosition, PicturesDisplayPanel.AlbumSection.TextNotRating) <> -1 AndAlso Not Me.albumPlayButtonBounds.Contains(Me.clickedMousePosition) AndAlso Not Me.doubleClickDelayTimer.Enabled Then
                                Me.isDoubleClick = False
                                Me.doubleClickDelayTimer.Start()
                            End If
                        End If
                    Case MouseButtons.Middle
                        ' A middle press on a tag field of an item sets the library filter to that
                        ' file's value for the field. Inside the expanded area, the press goes to
                        ' the expanded panel instead.
                        If Not Me.expandedPanel.Active OrElse Not Me.expandedPanel.Area.Contains(Me.clickedMousePosition) Then
                            Dim middleClickFileIndex As Integer = Me.GetFileIndex(Me.clickedMousePosition, PicturesDisplayPanel.AlbumSection.TextAndRating)
                            If middleClickFileIndex <> -1 Then
                                Dim middleClickedFile As MediaFile = Me.headerFiles(middleClickFileIndex).File
                                Dim fieldAtPoint As TagCode = Me.GetFieldAtPoint(Me.clickedMousePosition)
                                If fieldAtPoint <> TagCode.None Then
                                    MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {fieldAtPoint, middleClickedFile.FilterValue(fieldAtPoint)}, Nothing)
                                End If
                            End If
                        ElseIf Me.clickedExpandedAlbumArea Then
                            Me.expandedPanel.OnMouseDown(e)
                        End If
                    Case MouseButtons.Right
                        ' menuEnabled means the menu is shown with its items enabled. onEmptyArtistSpace marks a
                        ' press on empty artist-panel space.
                        Dim menuEnabled As Boolean = False
                        Dim onEmptyArtistSpace As Boolean = False
                        ' The scroll position is captured before any selection change, because
                        ' selecting can scroll the view. The menu position is then corrected
                        ' below.
                        Dim oldScrollPosition As Integer = Me.VerticalScrollPosition
                        If Me.lastClickedHeaderIndex <> -1 Then
                            menuEnabled = True
                        ElseIf Me.clickedExpandedAlbumArea Then
                            Me.expandedPanel.OnMouseDown(e)
                            menuEnabled = True
                            onEmptyArtistSpace = Me.expandedPanel.ArtistPanelShown AndAlso Me.expandedPanel.ArtistPanelClickedAlbumIndex = -1 AndAlso Me.rightClickedFiles Is Nothing
                        ElseIf Me.expandedPanel.Allowed Then
                            If fileIndex = -1 Then
                                ' A right press on empty space shows the external menu, when one
                                ' is set, and leaves the Select so the album menu is skipped.
                                If Me.Settings.ExternalContextMenu IsNot Nothing Then
                                    Me.Settings.ExternalContextMenu.Show(Me, e.Location)
                                    Exit Select
                                End If
                            Else
                                menuEnabled = True
                                ' Right-clicking an unselected item leaves the selection alone and
                                ' keeps that item's files for the menu. Album and file groupings
                                ' take the files as they are; other groupings sort them by album.
                                If Not Me.SelectedIndices.Contains(fileIndex) Then
                                    Me.rightClickedIndex = fileIndex
                                    Select Case Me.pictureGroupBy
                                        Case PictureFileGrouping.Album, PictureFileGrouping.File
                                            Me.rightClickedFiles = Me.GetFiles(fileIndex).ToArray()
                                        Case Else
                                            Me.rightClickedFiles = Me.GetAlbumSortedFiles(Me.GetFiles(fileIndex))
                                    End Select
                                End If
                            End If
                        Else
                            Dim detailsOpenAlbumIndex As Integer = -1
                            ' When the grid is not grouped by album, the album context menu is
                            ' shown directly for the pressed item.
                            If Me.pictureGroupBy <> PictureFileGrouping.Album Then
                                detailsOpenAlbumIndex = fileIndex
                            End If
                            If detailsOpenAlbumIndex <> -1 Then
                                Me.ShowAlbumContextMenu(Me.clickedMousePosition, detailsOpenAlbumIndex)
                            ElseIf Me.GetFileIndex(Me.clickedMousePosition, PicturesDisplayPanel.AlbumSection.PictureAndText) <> -1 Then
                                If fileIndex = -1 Then
                                    Return
                                End If
                                ' The pressed item is selected first unless it is already part of
                                ' the selection.
                                If Me.lastActiveIndex = -1 OrElse Not Me.selectedIndexLookup.Contains(fileIndex) Then
                                    Me.ExecutePanelMouseClick(Me.clickedMousePosition)
                                End If
                                menuEnabled = True
                            End If
                        End If
                        Dim position As Point = New Point()
                        Dim currentFile As MediaFile = Me.SelectedFile
                        ' With the header bar hidden, the menu appears even over empty space, but
                        ' then with all items except the last one disabled.
                        If menuEnabled OrElse MusicBee.Settings.PanelConfiguration.MainForm.HideHeaderBar Then
                            Dim menuFiles As List(Of MediaFile) = Me.SelectedFiles
                            If Me.albumContextMenu Is Nothing Then
                                ' The menu is created once and reused. Each item is enabled again
                                ' every time, because an earlier showing may have disabled them.
                                Me.albumContextMenu = New PicturesDisplayPanel.AlbumMediaContextMenu(Me, Me.Settings.ContentLocation.Type)
                            End If
                            For i As Integer = 0 To Me.albumContextMenu.Items.Count - 1
                                Me.albumContextMenu.Items(i).Enabled = True
                            Next
                            position = Me.clickedMousePosition
                            ' If selecting scrolled the view, the menu follows the item. For
                            ' example, a press at y=300 with the scroll moving from 0 to 120 shows
                            ' the menu at y=180, clamped at 0, and moves the cursor there too.
                            If Me.VerticalScrollPosition <> oldScrollPosition Then
                                position.Y -= Me.VerticalScrollPosition - oldScrollPosition
                                If position.Y < 0 Then
                                    position.Y = 0
                                End If
                                System.Windows.Forms.Cursor.Position = Me.PointToScreen(position)
                            End If
                            If onEmptyArtistSpace OrElse Not menuEnabled Then
                                ' The loop stops one short of the end, so the last menu item
                                ' always stays enabled.
                                For j As Integer = 0 To Me.albumContextMenu.Items.Count - 2
                                    Me.albumContextMenu.Items(j).Enabled = False
                                Next
                            End If
                            Me.albumContextMenu.Show(Me, position)
                        End If
                End Select
                ' Stored after every press, whatever the button, so the next press can be tested
                ' for a double click.
                Me.lastMouseDoubleClickPos = Me.clickedMousePosition
                Me.lastMouseDoubleClickTicks = DateTime.UtcNow.Ticks
            End Sub

            ''' <summary>
            ''' The Apps key fakes a right press. With no selection it lands at (5,5) scaled px.
            ''' Otherwise it lands a third of the way across and halfway down the selected item's
            ''' picture-and-text box, so the right-button path picks that item.
            ''' </summary>
            Protected Overrides Sub OnAppsKeyDown()
                Dim itemIndex As Integer = Me.SelectedItemIndex
                If itemIndex = -1 Then
                    Me.OnMouseDown(New MouseEventArgs(MouseButtons.Right, 0, Display.DpiScaledPx(5), Display.DpiScaledPx(5), 0))
                Else
                    Dim pictureAndTextBounds As Rectangle = Me.GetPictureAndTextBounds(itemIndex)
                    Me.OnMouseDown(New MouseEventArgs(MouseButtons.Right, 0, pictureAndTextBounds.X + pictureAndTextBounds.Width \ 3, pictureAndTextBounds.Y + pictureAndTextBounds.Height \ 2, 0))
                End If
            End Sub

            ''' <summary>
            ''' This completes the press that OnMouseDown deferred. With the panel closed and
            ''' several items selected, an unmodified click on one of them narrows the selection to
            ''' it on release and sets isDoubleClick so the timer does nothing. Every other click
            ''' goes to the expanded panel.
            ''' </summary>
            Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
                MyBase.OnMouseClick(e)
                If Me.expandedPanel.Allowed AndAlso Me.lastClickedHeaderIndex = -1 Then
                    Dim fileIndex As Integer = Me.GetFileIndex(e.Location, PicturesDisplayPanel.AlbumSection.All)
                    If Not Me.expandedPanel.Active AndAlso Me.SelectedIndices.Count > 1 AndAlso Me.SelectedIndices.Contains(fileIndex) Then
                        If Control.ModifierKeys = Keys.None Then
                            Me.isDoubleClick = True
                            Me.ExecutePanelMouseClick(e.Location)
                        End If
                    Else
                        Me.expandedPanel.OnMouseClick(e)
                    End If
                End If
            End Sub

            Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
                MyBase.OnMouseUp(e)
                If Me.expandedPanel.Allowed Then
                    Me.expandedPanel.OnMouseUp()
                End If
                ' Clearing the drag index lets a later timer tick close the expanded picture
                ' again. The tick does nothing while a drag index is set.
                Me.itemDragIndex = -1
                Me.lastMouseDownTicks = Integer.MaxValue
            End Sub

            ''' <summary>
            ''' The timer is one-shot and stops itself. With no double click in between, it closes
            ''' the expanded picture when the panel is allowed; otherwise it opens the context menu
            ''' for the last active album at the original press point.
            ''' </summary>
            Private Sub doubleClickDelayTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
                Me.doubleClickDelayTimer.Stop()
                If Not Me.isDoubleClick Then
                    If Me.expandedPanel.Allowed Then
                        If Me.expandedPanel.Active AndAlso Me.itemDragIndex = -1 Then
                            Me.CloseSelectedPicture()
                        End If
                    ElseIf Me.lastActiveIndex <> -1 Then
                        Me.ShowAlbumContextMenu(Me.clickedMousePosition, Me.lastActiveIndex)
                    End If
                End If
            End Sub

            Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
                MusicBeeMain.StatusActivityText = ""
                Me.isDoubleClick = True
                Me.doubleClickDelayTimer.Stop()
                ' A double click handled by the expanded panel opens the picture viewer. This
                ' happens only if the panel was opened more than the double-click time plus 200 ms
                ' earlier, so the double click that opened the panel does not also open the
                ' viewer.
                If Me.expandedPanel.Active AndAlso Me.expandedPanel.OnMouseDoubleClick(e) AndAlso (DateTime.UtcNow.Ticks - Me.lastExpandedPanelOpenedTicks) \ 10000 > SystemInformation.DoubleClickTime + 200 Then
                    Dim expandedFile As MediaFile = Me.expandedPanel.Files(0)
                    Dim pictureBitmap As Win32.SynchronisedBitmap
                    ' Index 0 is the primary artwork. Other indices come from the file's picture
                    ' list, and an index past its end shows nothing.
                    Select Case Me.expandedPanel.SelectedPictureIndex
                        Case 0
                            pictureBitmap = AlbumArtworkManager.FindPrimaryPicture(expandedFile)
                        Case Else
                            Dim pictures As List(Of Picture) = expandedFile.GetPictures()
                            If Me.expandedPanel.SelectedPictureIndex >= pictures.Count Then
                                pictureBitmap = Nothing
                            Else
                                pictureBitmap = Win32.SynchronisedBitmap.CreateFromImage(pictures(Me.expandedPanel.SelectedPictureIndex).Data, False)
                            End If
                    End Select
                    If pictureBitmap IsNot Nothing Then
                        PictureViewer.ShowPicture(Me, pictureBitmap, expandedFile(TagCode.Album), False)
                    End If
                Else
                    If Me.clickedExpandedAlbumArea Then
                        ' Double-clicking an album in the artist panel shows or plays it, unless
                        ' the play-album or custom double-click setting is on. Otherwise the
                        ' selected tracks are played using the list action for the current play
                        ' state.
                        If Not MusicBee.Settings.PanelConfiguration.ArtworkPanel.DoubleClickPlayAlbum AndAlso Not Me.Settings.CustomDoubleClick AndAlso Me.clickedExpandedAlbumIndex <> -1 AndAlso Me.expandedPanel.ArtistPanelAlbumsArea.Contains(e.Location) Then
                            ShowOrPlaySelectedAlbum(New List(Of MediaFile)(Me.expandedPanel.Files), True)
                            Return
                        End If
                        If Me.expandedPanel.SelectedIndices.Count > 0 OrElse Me.clickedExpandedAlbumIndex <> -1 Then
                            PlayManager.PlayFiles(Me.GetSelectedFilesForPlayback(If(MusicBee.Media.Player.PlayState = PlayState.Playing, MusicBee.Settings.PlayerSettings.List.WhenStartedAction, MusicBee.Settings.PlayerSettings.List.WhenStoppedAction)), Me.Settings.ContentLocation)
                        End If
                    ElseIf Me.clickedFileIndex <> -1 Then
                        If Me.expandedPanel.Allowed Then
                            ' clickedFileIndex still holds the first press, because the second
                            ' press was not fresh. That item is selected before the configured
                            ' double-click action runs.
                            If Me.clickedFileIndex <> Me.SelectedItemIndex Then
                                Me.SelectPicture(Me.clickedFileIndex, True, PicturesDisplayPanel.SelectionType.One, False)
                            End If
                            If Me.Settings.CustomDoubleClick Then
                                If Not Me.Settings.LinkArtistText Then
                                    Me.PlaySelectedAlbum(False)
                                Else
                                    Me.parent.OnArtistLinkClicked(Me.headerFiles(Me.clickedFileIndex).GroupId)
                                End If
                            ElseIf MusicBee.Settings.PanelConfiguration.ArtworkPanel.DoubleClickPlayAlbum Then
                                Me.PlaySelectedAlbum(False)
                            Else
                                ShowOrPlaySelectedAlbum(Me.GetAlbumFiles(Me.clickedFileIndex, True), True)
                            End If
                        Else
                            ' Without the expanded panel, an already selected item keeps the
                            ' selection and only becomes the active index; otherwise the click is
                            ' applied first.
                            If Me.selectedIndexLookup.Contains(Me.clickedFileIndex) Then
                                Me.lastActiveIndex = Me.clickedFileIndex
                            Else
                                Me.ExecutePanelMouseClick(e.Location)
                            End If
                            ShowOrPlaySelectedAlbum(Me.GetAlbumFiles(Me.clickedFileIndex, True), False)
                        End If
                    End If
                End If
            End Sub
#End Region

            Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
                ' Ctrl plus the wheel changes the picture scale in steps of 0.015, clamped to
                ' 0..1, and does nothing once a limit is reached. For example, 0.99 plus 0.015
                ' gives 1.005, which is clamped to 1.0. The size menu slider is synced and the
                ' parent relays out.
                If Control.ModifierKeys = Keys.Control Then
                    If e.Delta > 0 Then
                        If Not MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale = 1.0 Then
                            MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale += 0.015
                            If MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale > 1.0 Then
                                MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale = 1.0
                            End If
                            If Me.parent.pictureSizeMenuItem IsNot Nothing Then
                                Me.parent.pictureSizeMenuItem.Value = MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale
                            End If
                            Me.parent.OnPictureScalerChanged()
                        End If
                    ElseIf Not MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale = 0.0 Then
                        MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale -= 0.015
                        If MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale < 0.0 Then
                            MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale = 0.0
                        End If
                        If Me.parent.pictureSizeMenuItem IsNot Nothing Then
                            Me.parent.pictureSizeMenuItem.Value = MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureScale
                        End If
                        Me.parent.OnPictureScalerChanged()
                    End If
                ElseIf Not Me.expandedPanel.Active OrElse Not Me.expandedPanel.MouseWheel(e) Then
                    ' The hover play button is invalidated and forgotten so it is not drawn at a
                    ' stale position while scrolling.
                    If Not Me.albumPlayButtonBounds.IsEmpty Then
                        DirectCast(Me, Control).Invalidate(Me.albumPlayButtonBounds)
                        Me.albumPlayButtonBounds = Rectangle.Empty
                    End If
                    ' Alt gives a finer step of a sixth of a row. Each wheel event moves one step,
                    ' whatever the size of Delta.
                    Dim scrollStep As Integer = If(Control.ModifierKeys = Keys.Alt, Me.RowHeight \ 6, Me.RowHeight)
                    Dim mouseWheelVerticalScrollPosition As Integer = Me.GetMouseWheelVerticalScrollPosition()
                    Dim newScrollPosition As Integer
                    If e.Delta > 0 Then
                        ' The position snaps to step multiples. From 250 with a 120 px step,
                        ' scrolling up gives (2-1)*120=120 and scrolling down gives (2+1)*120=360.
                        ' Scrolling down is capped so the view never passes the end of the
                        ' content.
                        newScrollPosition = (mouseWheelVerticalScrollPosition \ scrollStep - 1) * scrollStep
                    Else
                        newScrollPosition = (mouseWheelVerticalScrollPosition \ scrollStep + 1) * scrollStep
                        If newScrollPosition + Me.Height > Me.AutoScrollHeight Then
                            newScrollPosition = Me.AutoScrollHeight - Me.Height
                        End If
                    End If
                    ' expandedPanelTop is where the expanded panel's top would land after scrolling. The panel
                    ' height is not a multiple of the row height. Once the panel scrolls above the
                    ' view, the remainder is added so rows below it stay aligned. Example: row
                    ' 120, panel 300, so 300 Mod 120 adds 60.
                    Dim expandedPanelTop As Integer = Me.expandedPanel.Area.Y + mouseWheelVerticalScrollPosition - newScrollPosition
                    If Me.expandedPanel.Active AndAlso expandedPanelTop < 0 Then
                        newScrollPosition += Me.expandedPanel.Area.Height Mod scrollStep
                    End If
                    Me.SetVerticalScrollPosition(newScrollPosition, ScrollSourceType.UserMouseWheel)
                End If
            End Sub

            ''' <summary>
            ''' When mouse wheel scrolling when show click to play on do we need to redraw 
            ''' the align hover button offscreen or so it will appear when scrolling stops
            ''' </summary>
            Protected Overrides Sub OnMouseWheelCompleted()
                If MusicBee.Settings.PlayerSettings.ShowClickToPlayButton Then
                    ' The scroll offset used for painting is synced to the settled position before
                    ' the play button state is recomputed through MusicBeeApplication.Invoke.
                    MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                                     Me.paintAutoScrollPosition = Me.VerticalScrollPosition
                                                                     Me.SetAlbumPlayButtonState(False)
                                                                 End Sub))
                End If
            End Sub

#Region "DragDrop"
            Protected Overrides Sub OnDragStarting(ByVal e As MouseEventArgs)
                ' When the left sidebar is hidden in auto-open mode, the navigator is not in the
                ' left main panel, and no playlist manager is shown, a 100 ms timer watches
                ' whether the drag moves left so the sidebar can pop open as a drop target.
                If MusicBeeMain.currentTab.IsPanelHidden(ApplicationPanelId.LeftSidebar) AndAlso MusicBeeMain.currentTab.PanelsDisplayState(Side.Left) = PanelDisplayState.HideAutoOpen AndAlso MusicBee.Settings.LayoutConfiguration.GetPanel(ControlClassId.Navigator) <> ApplicationPanelId.LeftMainPanel AndAlso MusicBeeMain.currentTab.PlaylistManager Is Nothing AndAlso Me.dragStartTimer Is Nothing Then
                    Me.dragStartMousePos = e.Location
                    Me.dragStartTimer = New System.Windows.Forms.Timer With {
                        .Interval = 100
                    }
                    AddHandler Me.dragStartTimer.Tick, AddressOf Me.dragStartTimer_Tick
                    Me.dragStartTimer.Start()
                End If
                If Me.expandedPanel.Active Then
                    Me.expandedPanel.OnDragStarting()
                End If
                ' Marking this panel as the drag source lets OnDragOver refuse drops back onto the
                ' same panel.
                MusicBeeApplication.DragSourcePanel = Me
                Try
                    Dim filePaths As String() = FileHelper.GetFilePaths(Me.SelectedFiles, True)
                    ' Selections of 1000 or more paths use the standard WinForms FileDrop drag;
                    ' smaller ones use the custom drag-drop.
                    If filePaths.Length >= 1000 Then
                        MyBase.DoDragDrop(New DataObject(DataFormats.FileDrop, filePaths), DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link)
                    Else
                        Win32.CustomDragDrop.DoDragDrop(Me, New Win32.CustomDataObject(filePaths), DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link)
                    End If
                Finally
                    ' DoDragDrop returns only when the drag ends, so the timer, the source marker
                    ' and the sidebar popup are cleaned up here even if the drag throws.
                    If Me.dragStartTimer IsNot Nothing Then
                        Me.dragStartTimer.Dispose()
                        Me.dragStartTimer = Nothing
                    End If
                    MusicBeeApplication.DragSourcePanel = Nothing
                    CloseSidePanelPopup()
                End Try
            End Sub

            Private Sub dragStartTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
                ' The popup opens once the cursor is more than 8 scaled px left of the drag start
                ' and no popup exists yet. The timer is disposed first, so each drag opens at most
                ' one popup.
                If Me.PointToClient(Control.MousePosition).X < Me.dragStartMousePos.X - Display.DpiScaledPx(8) AndAlso MusicBeeMain.sidePanelPopup Is Nothing Then
                    Me.dragStartTimer.Dispose()
                    Me.dragStartTimer = Nothing
                    ShowSidePanelPopup(True, WindowDock.LeftSidebar)
                End If
            End Sub

            Protected Overrides Sub OnGiveFeedback(ByVal e As GiveFeedbackEventArgs)
                MyBase.OnGiveFeedback(e)
                FileHelper.GiveFeedback(Me, e)
            End Sub

            Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
                ' The target location is recorded before forwarding, so the custom drag-drop knows
                ' where the data would go.
                Win32.CustomDragDrop.ActiveDropTarget = Me.Settings.ContentLocation
                MyBase.OnDragEnter(e)
                Win32.CustomDragDrop.OnDragEnter(Me, e.Data, New Point(e.X, e.Y), e.Effect)
            End Sub

            Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
                ' The effect starts as None. Only file drops from another panel that reference
                ' media files get any other effect.
                e.Effect = DragDropEffects.None
                If MusicBee.Settings.EnvironmentSettings.ApplicationLocked Then
                    e.Effect = DragDropEffects.None
                ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) AndAlso MusicBeeApplication.DragSourcePanel IsNot Me AndAlso FileHelper.IsAnyMediaFilesReferenced(DataHelper.ParseUrlsFromDataObject(e.Data, False)) Then
                    ' Smart and radio playlists refuse drops, and playlist files link the files. A
                    ' non-music location whose storage cannot move files copies them.
                    If Me.Settings.ContentLocation.Type = ContentType.Playlist AndAlso (File.IsSmartPlaylist(Me.Settings.ContentLocation.Url) OrElse File.IsRadioPlaylist(Me.Settings.ContentLocation.Url)) Then
                        e.Effect = DragDropEffects.None
                    ElseIf Me.Settings.ContentLocation.Type = ContentType.Playlist AndAlso File.IsPlaylistFile(Me.Settings.ContentLocation.Url) Then
                        e.Effect = DragDropEffects.Link
                    ElseIf Me.Settings.ContentLocation.Type <> ContentType.Music AndAlso Not Me.Settings.ContentLocation.Url.IsEmpty AndAlso Not StorageManager.GetStorage(Me.Settings.ContentLocation.Url).IsFileMoveSupported Then
                        e.Effect = DragDropEffects.Copy
                    ElseIf Me.Settings.ExternalFileDragDropEffect = (DragDropEffects.Copy Or DragDropEffects.Move) Then
                        ' When both copy and move are allowed, KeyState bit 8 is the Ctrl key:
                        ' Ctrl copies and anything else moves.
                        If (e.KeyState And 8) = 8 Then
                            e.Effect = DragDropEffects.Copy
                        Else
                            e.Effect = DragDropEffects.Move
                        End If
                    Else
                        e.Effect = Me.Settings.ExternalFileDragDropEffect
                    End If
                End If
                ' Called for every drag-over, including refused ones, with whatever effect was
                ' chosen.
                FileHelper.OnDragOver(e.Data, New Point(e.X, e.Y), e.Effect)
            End Sub

            Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)
                Win32.CustomDragDrop.ActiveDropTarget = ContentLocation.Empty
                MyBase.OnDragLeave(e)
                Win32.CustomDragDrop.OnDragLeave()
            End Sub

            Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
                If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                    ' The build version and location are captured now, because the actual drop
                    ' runs later on a pool thread.
                    Dim dropPanelVersion = Me.parent.buildPanelVersion
                    Dim dropLocation As ContentLocation = Me.Settings.ContentLocation
                    FileHelper.ProcessFilesFromDataObject(e.Data, False, Sub(processedFiles)
                                                                             If FileHelper.ProcessFilesForDragDrop(processedFiles) IsNot Nothing Then
                                                                                 Dim filePaths As String() = FileHelper.GetFilePaths(processedFiles, True)
                                                                                 ThreadPool.QueueUserWorkItem(Sub()
                                                                                                                  SyncLock syncParentUpdate
                                                                                                                      ' Under the parent update lock, the drop is carried
                                                                                                                      ' out only if the parent is not being disposed and
                                                                                                                      ' the panel has not been rebuilt since the drop;
                                                                                                                      ' otherwise it is discarded.
                                                                                                                      If Not parent.Disposing AndAlso dropPanelVersion = Me.parent.buildPanelVersion Then
                                                                                                                          FileHelper.OnDropFiles(filePaths, dropLocation)
                                                                                                                      End If
                                                                                                                  End SyncLock
                                                                                                              End Sub)
                                                                             End If
                                                                         End Sub)
                End If
                ' The custom drag-drop is notified for every drop, file drop or not.
                Win32.CustomDragDrop.OnDragDrop(e.Data, New Point(e.X, e.Y), e.Effect)
            End Sub
#End Region

        End Class

    End Class

End Class
