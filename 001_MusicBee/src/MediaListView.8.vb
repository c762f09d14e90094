' Works out, for the media list grid, what a drag over the rows may do and carries out the drop.
' OnQueryDragOver picks the drop effect and whether rows are underlined; OnDragDrop then passes
' the dropped files either to RetagFilesToAlbum, when they land on an album's artwork, or to
' OnExternalFilesDropped. In album-and-tracks layouts, GetAlbumAndTracksDropIndex turns an
' underlined row into a position in the source list. The rest tracks the playing row, scrolls to
' files, hit-tests fields and shows or hides an album's hidden files; the hidden-file lists,
' expandedAlbums and hiddenSelectedIndices must stay sorted and in step with the row indices.
#Region "Imports"
Option Strict On
Option Explicit On
Option Infer Off
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings
#End Region

Friend Partial Class MediaListView : Inherits Controls.ListView : Implements IMediaFileGrid

#Region "Sub-Classes"

    Protected Partial Class MediaListViewGrid
        Inherits Controls.ListView.VirtualListViewGrid

#Region "Sub-Classes"

        ''' <summary>
        ''' Orders indexed files by album unique id, then by disc and track number. For example, ids
        ''' 5 and 7 give -1 whatever the track numbers are, and two files with id 5 fall through to
        ''' CompareDiscAndTrackNo.
        ''' </summary>
        Private NotInheritable Class AlbumIndexedFileComparer : Inherits Comparer(Of IndexedMediaFile)

            Public Overrides Function Compare(ByVal item1 As IndexedMediaFile, ByVal item2 As IndexedMediaFile) As Integer
                If item1.File.AlbumUniqueId > item2.File.AlbumUniqueId Then Return 1
                If item1.File.AlbumUniqueId < item2.File.AlbumUniqueId Then Return -1
                Return MediaFileComparer.CompareDiscAndTrackNo(item1.File, item2.File)
            End Function

        End Class

#End Region

#Region "Drag / Drop"

        ''' <summary>
        ''' Called again and again while a drag moves over the grid. Each call resets the effect to
        ''' None and clears the in-panel flag, and then rebuilds both from the content type, the
        ''' layout and the drag source. The source panel is stored in querySourcePanel so that
        ''' OnDragDrop sees the same source the drag over saw.
        ''' </summary>
        Protected Overrides Sub OnQueryDragOver(ByVal e As ListViewQueryDragOverEventArgs)
            Win32.CustomDragDrop.ActiveDropTarget = Settings.ContentLocation
            e.Effect = DragDropEffects.None
            e.Underline = False
            inPanelDragDrop = False
            querySourcePanel = MusicBeeApplication.DragSourcePanel
            ' A locked application accepts drops only in Now Playing.
            If EnvironmentSettings.ApplicationLocked AndAlso Settings.ContentLocation.Type <> ContentType.NowPlaying Then Return
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then

                Dim urls As List(Of Url) = DataHelper.ParseUrlsFromDataObject(e.Data, False)
                Dim hitInfo As ListViewHitInfo = GetHitInformation(PointToClient(New Point(e.[X], e.[Y])))
                Dim folderInfo As FolderInfo = Settings.ContentSourceFolder
                Dim isRetagArtworkDrag As Boolean = False
                ' A hit on column 0 of a row that belongs to an album picture, in the large album
                ' layout, counts as a drop onto that album's artwork.
                If Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso hitInfo.ColumnIndex = 0 AndAlso hitInfo.ItemIndex <> -1 AndAlso backingRowList(hitInfo.ItemIndex).PictureTopRowIndex <> -1 Then
                    isRetagArtworkDrag = True
                    ' Non-picture files dropped on artwork get Move, and the drop target becomes a
                    ' computer-file target carrying the album's top-row file's Album value.
                    ' Picture files get Link when Alt is held (KeyState bit 32) and Copy
                    ' otherwise.
                    If GuiSettings.ReTagFilesOnDrop Then
                        If Not Media.FileHelper.IsAnyPictureFiles(urls) Then
                            e.Effect = DragDropEffects.Move
                            Win32.CustomDragDrop.ActiveDropTarget.Type = ContentType.ComputerFile
                            Dim rowInfo As RowInformation = backingRowList(hitInfo.ItemIndex)
                            Dim firstInfo As RowInformation = backingRowList(rowInfo.PictureTopRowIndex)
                            Dim firstFile As MediaFile = backingFileList(rowInfo.PictureTopRowIndex).File
                            Win32.CustomDragDrop.ActiveDropTarget.Url = CType(firstFile(TagCode.Album), Url)
                        ElseIf (e.KeyState And 32) = 32 Then
                            'picture files dropped and alt key pressed, drop underlined image
                            e.Effect = DragDropEffects.Link
                        Else
                            'picture files dropped, drop underlined image
                            e.Effect = DragDropEffects.Copy
                        End If
                    End If
                ElseIf MusicBeeApplication.DragSourcePanel IsNot Me Then

                    ' The play queue, read-only or removable playlists, smart playlist folders and
                    ' radio playlists refuse external drops. Tree panel drags onto Computer Files
                    ' are refused as well.
                    If Settings.ContentLocation.Type = ContentType.PlayQueue Then
                        e.Effect = DragDropEffects.None
                    ElseIf ((TypeOf folderInfo Is PlaylistInfo AndAlso (folderInfo.Storage.IsRemoveableDevice OrElse Not folderInfo.Storage.IsWriteable)) OrElse (TypeOf folderInfo Is SmartPlaylist AndAlso DirectCast(folderInfo, SmartPlaylist).IsFolder) OrElse TypeOf folderInfo Is RadioPlaylist) AndAlso Settings.ContentLocation.Type <> ContentType.NowPlaying Then
                        e.Effect = DragDropEffects.None
                    ElseIf Settings.ContentLocation.Type = ContentType.ComputerFiles AndAlso TypeOf MusicBeeApplication.DragSourcePanel Is TreePanel Then
                        e.Effect = DragDropEffects.None
                    Else
                        If Media.FileHelper.IsAnyMediaFilesReferenced(urls) Then
                            ' The underline (an insert position) is offered only for Now Playing
                            ' or a writable playlist in a flat list: no large album layout, no
                            ' grouping, no consolidated albums, and in-panel drag not disabled by
                            ' the owner.
                            inPanelDragDrop = ((Settings.ContentLocation.Type = ContentType.NowPlaying OrElse (Settings.ContentLocation.Type = ContentType.Playlist AndAlso folderInfo IsNot Nothing AndAlso folderInfo.IsWriteable)) AndAlso Settings.ListType <> MediaListType.LargeAlbumAndTracks AndAlso Settings.GroupingField = TagCode.None AndAlso Not Settings.ConsolidateAlbums AndAlso Not parent.DisableInPanelDrag)
                            ' A playlist sorted on anything other than Rank can't take an insert
                            ' position, so it gets Link with no underline.
                            If Settings.ContentIsPlaylist AndAlso parent.SortColumns.Length > 0 AndAlso parent.GetFieldCode(parent.SortColumns(0).ColumnIndex) <> TagCode.Rank Then
                                inPanelDragDrop = False
                                e.Effect = DragDropEffects.Link
                            ElseIf Settings.ContentIsPlaylist Then
                                ' While upcoming tracks are shown with a current track, a drop in
                                ' the top 6 scaled pixels of row 0 is refused, so nothing is
                                ' placed above the first row.
                                If Settings.NowPlayingShowUpcoming AndAlso Player.CurrentMedia IsNot Nothing AndAlso hitInfo.ItemIndex = 0 AndAlso hitInfo.SubItemMousePosition.Y < Display.DpiScaledPx(6) Then
                                    inPanelDragDrop = False
                                    e.Effect = DragDropEffects.None
                                Else
                                    e.Effect = DragDropEffects.Link
                                End If
                            ElseIf folderInfo IsNot Nothing AndAlso Not folderInfo.Storage.IsFileMoveSupported Then
                                e.Effect = DragDropEffects.Copy
                            ElseIf Settings.ExternalFileDragDropEffect = (DragDropEffects.Move Or DragDropEffects.Copy) Then
                                If (e.KeyState And 8) = 8 Then
                                    e.Effect = DragDropEffects.Copy
                                Else
                                    e.Effect = DragDropEffects.Move
                                End If
                            ElseIf Settings.ContentLocation.Type = ContentType.Podcast Then
                                ' Podcast content accepts a drop only onto a row, not onto empty
                                ' space.
                                If hitInfo.ItemIndex = -1 Then
                                    e.Effect = DragDropEffects.None
                                Else
                                    e.Effect = DragDropEffects.Move
                                End If
                            Else
                                e.Effect = Settings.ExternalFileDragDropEffect
                            End If
                        ElseIf Settings.ContentLocation.Type = ContentType.NowPlaying AndAlso (Media.FileHelper.IsAnyPlaylists(urls) OrElse Media.FileHelper.IsAnyCuesheets(urls)) Then
                            e.Effect = DragDropEffects.Link

                            'enable in-panel drag for Now Playing drops of playlists, but not for album/track group layouts
                            inPanelDragDrop = (Settings.ListType <> MediaListType.LargeAlbumAndTracks AndAlso Settings.GroupingField = TagCode.None AndAlso Not Settings.ConsolidateAlbums)
                        End If
                    End If
                Else
                    ' Rows dragged within this same panel.
                    Select Case Settings.ContentLocation.Type
                        Case ContentType.Podcast
                            ' Within podcasts a row can be moved onto a row that isn't a podcast
                            ' episode, or onto an episode whose Guid is Nothing.
                            If hitInfo.ItemIndex <> -1 AndAlso (Not TypeOf backingFileList(hitInfo.ItemIndex).File Is PodcastEpisode OrElse DirectCast(backingFileList(hitInfo.ItemIndex).File, PodcastEpisode).Guid Is Nothing) Then e.Effect = DragDropEffects.Move

                        Case ContentType.NowPlaying, ContentType.PlayQueue
                            If Settings.NowPlayingShowUpcoming AndAlso Player.CurrentMedia IsNot Nothing AndAlso hitInfo.ItemIndex = 0 AndAlso hitInfo.SubItemMousePosition.Y < Display.DpiScaledPx(6) Then
                                inPanelDragDrop = False
                                e.Effect = DragDropEffects.None
                            Else
                                inPanelDragDrop = True
                                e.Effect = DragDropEffects.Move
                            End If

                        Case ContentType.Playlist
                            ' Rows can be reordered in a playlist only if it is writable, shown
                            ' flat, unsorted or sorted by Rank, and unfiltered. Unfiltered means
                            ' every source file has a row (ItemCount = SourceFiles.Length).
                            If folderInfo IsNot Nothing AndAlso folderInfo.IsWriteable AndAlso Settings.ListType <> MediaListType.LargeAlbumAndTracks AndAlso Settings.GroupingField = TagCode.None AndAlso Not Settings.ConsolidateAlbums AndAlso (parent.SortColumns.Length = 0 OrElse parent.GetFieldCode(parent.SortColumns(0).ColumnIndex) = TagCode.Rank) AndAlso ItemCount = SourceFiles.Length Then
                                inPanelDragDrop = True
                                e.Effect = DragDropEffects.Move
                            End If
                    End Select

                    Win32.CustomDragDrop.ActiveDropTargetIndex = LastUnderlinedRow + 2

                    ' Album-and-tracks layouts replace the drop target index with the source
                    ' position found from the underlined row, plus one.
                    If Settings.ListType = MediaListType.SmallAlbumAndTracks OrElse Settings.ListType = MediaListType.LargeAlbumAndTracks Then
                        Win32.CustomDragDrop.ActiveDropTargetIndex = GetAlbumAndTracksDropIndex(LastUnderlinedRow) + 1
                    End If
                End If

                ' For Library, Inbox and Computer Files, a drag holding even one URL that is
                ' already in the library refuses the whole drop.
                If Not isRetagArtworkDrag Then
                    Select Case Settings.ContentLocation.Type
                        Case ContentType.Library, ContentType.Inbox, ContentType.ComputerFiles
                            'disable dragging of files that are already in music library
                            Dim mediaCategory As MediaCategory = Settings.ContentLocation.MediaCategory
                            For Each url As Url In DataHelper.ParseUrlsFromDataObject(e.Data, True)
                                If Media.Library.IsInLibrary(mediaCategory, url) Then
                                    e.Effect = DragDropEffects.None
                                    Exit For
                                End If
                            Next
                    End Select
                End If
            End If

            ' The underline is shown only when the drop would insert at a row position.
            e.Underline = inPanelDragDrop
        End Sub

        ''' <summary>
        ''' Returns the x offset at which the insertion underline starts, so that it doesn't run
        ''' across artwork. Plain lists start at 0.
        ''' </summary>
        Protected Overrides Function GetUnderlineRowX(rowIndex As Integer) As Integer
            If Not Settings.ArtworkOrientedListType Then Return 0

            If Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                ' In the small album layout, rows showing a file, sub-headers and negative indices
                ' start at 0. Other rows start after the artwork width plus 4 scaled pixels.
                Return If(rowIndex < 0 OrElse backingFileList(rowIndex).IsFileDisplayed OrElse backingRowList(rowIndex).RowType = RowType.SubHeader, 0, artworkColumnsSize.Width + Display.DpiScaledPx(4))
            End If

            ' In the large album layout, the line starts after column 0, or after columns 0 and 1
            ' when the text sits to the right of the artwork.
            If Not Settings.AlbumAndTracksLayout.TextOnRight Then Return parent.Columns(0).Width
            Return parent.Columns(0).Width + parent.Columns(1).Width
        End Function

        ''' <summary>
        ''' Maps an underlined row to an insert position in the source list. Integer.MinValue (no
        ''' underline) or a row past the end maps to the end. Otherwise it looks at the row below
        ''' the underline, walks up to the nearest row that shows a file and returns that file's
        ''' SourceIndex + 1. Example: underline on row 4, where row 4 is a header and row 3 holds
        ''' source index 9. Then dropIndex becomes 5, steps back to 4, and the result is 10.
        ''' </summary>
        Private Function GetAlbumAndTracksDropIndex(dropIndex As Integer) As Integer
            If dropIndex = Integer.MinValue Then
                dropIndex = backingRowList.Length
            ElseIf dropIndex < backingRowList.Length Then
                dropIndex += 1
            Else
                dropIndex = backingRowList.Length
            End If
            Dim newIndex As Integer

            ' With no rows, or an underline above row 0 (index -1 becomes 0), the insert goes at
            ' the start.
            If dropIndex = 0 Then
                newIndex = 0
            Else
                Dim offset As Integer = -1
                Do Until backingFileList(dropIndex - 1).IsFileDisplayed
                    ' The walk stops at row 0, whose SourceIndex + 1 is used even when that row
                    ' shows no file.
                    If dropIndex = 1 Then Exit Do
                    dropIndex += offset
                Loop
                newIndex = backingFileList(dropIndex - 1).SourceIndex + 1
            End If
            Return newIndex
        End Function

        Public Overridable Function ShowDragToLeftSidebarPopup() As Boolean
            ' True once the mouse has moved more than 16 scaled pixels left of where the drag
            ' began, and no side-panel popup is open yet.
            Return PointToClient(MousePosition).X < dragStartMousePos.X - Display.DpiScaledPx(16) AndAlso Not MusicBeeMain.IsSidePanelPopupOpen()
        End Function

        Protected Overrides Sub OnDragDrop(e As DragEventArgs)
            Dim lastUnderline As Integer = LastUnderlinedRow
            ' Handles the drop when a row is underlined, or when the drag was not an in-panel one.
            If lastUnderline <> Integer.MinValue OrElse Not inPanelDragDrop Then
                If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                    Dim hitInfo As ListViewHitInfo = GetHitInformation(PointToClient(New Point(e.[X], e.[Y])))
                    ' buildPanelVersion is captured now. If the panel is rebuilt before the files
                    ' arrive, OnExternalFilesDropped sees a different version and ignores the
                    ' stale underline.
                    Dim dragUpdateVersion As Integer = buildPanelVersion
                    ' The source as the drag over saw it: Mono's DoDragDrop returns when it has sent the
                    ' drop, so DragSourcePanel is mostly cleared before the drop arrives here.
                    Dim dragSourcePanel As Control = querySourcePanel
                    ' The content location, underline and artwork test are fixed at drop time and
                    ' used by the continuation handler that ProcessFilesFromDataObject calls with
                    ' the resolved files.
                    Dim contentLocation As ContentLocation = Settings.ContentLocation
                    Dim isRetagArtworkDrag As Boolean = (Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso hitInfo.ColumnIndex = 0 AndAlso hitInfo.ItemIndex <> -1 AndAlso Not Equals(backingRowList(hitInfo.ItemIndex).PictureTopRowIndex, -1))
                    Dim continuationHandler As New FileContinuatonHandler(
                    Sub(files)
                        If isRetagArtworkDrag Then
                            RetagFilesToAlbum(files.ToArray, hitInfo.ItemIndex)
                        Else
                            OnExternalFilesDropped(e, files, lastUnderline, dragUpdateVersion, dragSourcePanel, contentLocation)
                        End If
                    End Sub)
                    Media.FileHelper.ProcessFilesFromDataObject(e.Data, False, continuationHandler)
                End If
            End If

            ' The base drop handling and the custom drag-drop target run whether or not files were
            ' handled above.
            MyBase.OnDragDrop(e)

            Win32.CustomDragDrop.OnDragDrop(e.Data, New Point(e.[X], e.[Y]), e.Effect)
        End Sub

        ''' <summary>
        ''' Files dropped on an album's artwork join that album: each takes the album and album
        ''' artist of the file on the album's top row and is saved.
        ''' </summary>
        Private Sub RetagFilesToAlbum(ByVal files As MediaFile(), ByVal rowIndex As Integer)
            ' The album's values come from the file on the picture's top row. With no such file,
            ' or no dropped files, nothing is changed.
            Dim albumFile As MediaFile = backingFileList(backingRowList(rowIndex).PictureTopRowIndex).File
            If albumFile Is Nothing OrElse files.Length = 0 Then Return
            ' Every file in this drop shares one undo batch id taken under "Edit".
            Dim batchId As Integer = TagUndoManager.GetNextBatchId("Edit")
            Dim savedFiles As New List(Of MediaFile)(files.Length)
            For Each droppedFile As MediaFile In files
                ' Each dropped file is cloned, and the clone is the one that is changed and saved.
                ' The save information is built from the clone before its Album and AlbumArtist
                ' are overwritten.
                Dim file As MediaFile = droppedFile.Clone
                Dim fileSaveInfo As New FileSaveInformation(file, batchId)
                file(TagCode.Album) = albumFile(TagCode.Album)
                file(TagCode.AlbumArtist) = albumFile(TagCode.AlbumArtist)
                FileManager.SaveFile(fileSaveInfo, True)
                savedFiles.Add(file)
            Next
            ' One notification covers all saved files, with Album as the changed field.
            MusicBeeApplication.OnNotifyFilesUpdated(savedFiles, TagCode.Album, False)
        End Sub

        ''' <summary>
        ''' Files dropped from outside the panel, or rows dragged within it (these move). Now
        ''' Playing and a writable playlist take them in at the underlined row (at the end when
        ''' there is no underline, or when the rows were rebuilt since the drag began); other
        ''' content passes them to the list's owner (OnGridFileDragDrop), which adds them to the
        ''' library, a folder or a playlist.
        ''' </summary>
        Private Sub OnExternalFilesDropped(ByVal e As DragEventArgs, ByVal files As List(Of MediaFile), ByVal lastUnderline As Integer, ByVal dragUpdateVersion As Integer, ByVal dragSourcePanel As Control, ByVal contentLocation As ContentLocation)
            If files.Count = 0 Then Return
            Dim playlist As PlaylistInfo = TryCast(Settings.ContentSourceFolder, PlaylistInfo)
            Dim isNowPlaying As Boolean = (contentLocation.Type = ContentType.NowPlaying OrElse contentLocation.Type = ContentType.PlayQueue)
            ' Anything other than Now Playing, the play queue or a writable playlist goes to the
            ' owner and is not inserted here.
            If Not isNowPlaying AndAlso Not (contentLocation.Type = ContentType.Playlist AndAlso playlist IsNot Nothing AndAlso playlist.IsWriteable) Then
                parent.OnGridFileDragDrop(New MediaFileDragDropEventArgs(e, contentLocation, files))
                Return
            End If

            ' Now Playing works on a new list built from the playing list; a playlist works on its
            ' files in stored order (SortOrder.None), so that insert positions match source
            ' indices.
            Dim listFiles As List(Of MediaFile) = If(isNowPlaying, New List(Of MediaFile)(PlayManager.NowPlayingList), playlist.GetFiles(SortOrder.None))
            Dim insertIndex As Integer = listFiles.Count
            ' The end of the list stays the insert point unless a row is underlined and the rows
            ' haven't been rebuilt since the drag began.
            If lastUnderline <> Integer.MinValue AndAlso dragUpdateVersion = buildPanelVersion Then
                If Settings.ListType = MediaListType.SmallAlbumAndTracks OrElse Settings.ListType = MediaListType.LargeAlbumAndTracks Then
                    insertIndex = GetAlbumAndTracksDropIndex(lastUnderline)
                ElseIf lastUnderline < 0 Then
                    insertIndex = 0
                ElseIf lastUnderline < backingFileList.Length Then
                    insertIndex = backingFileList(lastUnderline).SourceIndex + 1
                End If
                ' Out-of-range results, for example from a row past the file list, fall back to
                ' the end.
                If insertIndex < 0 OrElse insertIndex > listFiles.Count Then insertIndex = listFiles.Count
            End If
            If dragSourcePanel Is Me Then
                ' Rows dragged within the panel move: the selected rows' files go to the drop point.
                listFiles = PlaylistHelper.MoveFiles(listFiles, SelectedIndices.ToArray().Select(Function(j As Integer) backingFileList(j).SourceIndex).ToArray(), insertIndex, -1)
            Else
                listFiles.InsertRange(insertIndex, files)
            End If

            If isNowPlaying Then
                ' The playing track keeps playing at its new position.
                Dim trackIndex As Integer = -1
                If Player.CurrentMedia IsNot Nothing Then
                    ' The current track is found again by UniqueIdentifier, because inserting or
                    ' moving rows changes its index. -1 means there is no current track, or it is
                    ' no longer in the list.
                    For n As Integer = 0 To listFiles.Count - 1
                        If listFiles(n).UniqueIdentifier = Player.CurrentMedia.UniqueIdentifier Then trackIndex = n : Exit For
                    Next
                End If
                PlayManager.SetPlaylist(listFiles, trackIndex, New ContentLocation)
            Else
                ' The playlist is saved and its content invalidated, so that the rows are rebuilt
                ' from the saved order.
                playlist.Save(listFiles)
                MusicBeeMain.OnNotifyContentInvalidated(contentLocation)
            End If
        End Sub

        Public Function GetHitField() As FieldHitInfo
            ' Hit-tests the field under the current mouse position.
            Return GetHitField(PointToClient(Control.MousePosition))
        End Function

        Private Function GetHitField(pt As Point) As FieldHitInfo
            Dim hitInfo As ListViewHitInfo = GetHitInformation(pt)
            ' Returns Nothing for a point off any row or column.
            If hitInfo.ItemIndex = -1 OrElse hitInfo.ColumnIndex = -1 Then Return Nothing
            ' Thumbnail rows have three left and three right field slots. Their bounds are
            ' relative to the item, so each slot is shifted by the header height plus the item's
            ' top before it is tested. A point in no slot returns Nothing.
            If Settings.ListType = MediaListType.Thumbnail Then
                Dim file As MediaFile = backingFileList(hitInfo.ItemIndex).File
                If file IsNot Nothing Then
                    Dim yAdjust As Integer = parent.EffectiveHeaderHeight + ItemBounds(hitInfo.ItemIndex).Top
                    For i As Integer = 0 To 2
                        Dim bounds As Rectangle = leftThumbFieldBounds(i)
                        bounds.Y += yAdjust
                        If bounds.Contains(pt) Then
                            Dim code As TagCode = Settings.ThumbListFieldsLeft(i)
                            Return New FieldHitInfo(code, file(code), bounds)
                        End If
                        bounds = rightThumbFieldBounds(i)
                        bounds.Y += yAdjust
                        If bounds.Contains(pt) Then
                            Dim code As TagCode = Settings.ThumbListFieldsRight(i)
                            Return New FieldHitInfo(code, file(code), bounds)
                        End If
                    Next
                End If
                Return Nothing
            End If
            ' Other list types report the column's field code, with the cell text and bounds as
            ' drawn.
            Return New FieldHitInfo(parent.GetFieldCode(hitInfo.ColumnIndex), hitInfo.SubItem.Text, hitInfo.SubItem.Bounds)
        End Function

        Protected Function GetFieldCode(columnIndex As Integer) As TagCode
            Return parent.GetFieldCode(columnIndex)
        End Function

        Protected Function GetFieldCode(ByVal pt As Point) As TagCode
            Dim hit As FieldHitInfo = GetHitField(pt)
            ' TagCode.None when nothing is hit.
            Return If(hit IsNot Nothing, hit.Field, TagCode.None)
        End Function

        Protected Function GetFieldBounds(ByVal pt As Point) As Rectangle
            Dim hit As FieldHitInfo = GetHitField(pt)
            Return If(hit IsNot Nothing, hit.Bounds, Rectangle.Empty)
        End Function

        ''' <summary>
        ''' Picks the field shown at an artwork text slot. Slot 0 shows the album field, or header
        ''' field (0, 1) when no album field is set. The small album layout always uses it.
        ''' </summary>
        Private Function GetPictureFieldCode(index As Integer) As TagCode
            Select Case index
                Case 0
                    Dim album As TagCode = Settings.AlbumAndTracksLayout.Field(0)
                    If album = TagCode.None Then album = Settings.AlbumAndTracksLayout.HeaderField(0, 1)
                    If Settings.ListType = MediaListType.SmallAlbumAndTracks Then Return album
                    ' In the large layout, slot 0 shows nothing when an artwork header is allowed
                    ' and enabled for this kind of content (playlist or non-playlist). Slots 1 to
                    ' 6 use the layout's fields, and any other index returns None.
                    If Settings.AllowArtworkHeader AndAlso ((Not Settings.ContentIsPlaylist AndAlso Settings.AlbumAndTracksLayout.ShowHeaderDefault) OrElse (Settings.ContentIsPlaylist AndAlso Settings.AlbumAndTracksLayout.ShowHeaderPlaylists)) Then Return TagCode.None
                    Return album
                Case 1 To 6
                    Return Settings.AlbumAndTracksLayout.Field(index)
                Case Else
                    Return TagCode.None
            End Select
        End Function

        Private Function GetPictureFieldFont(index As Integer) As Font
            Return Settings.AlbumAndTracksLayout.Font(index)
        End Function

        Private ReadOnly Property IsConsolidatedAlbum(itemIndex As Integer) As Boolean
            Get
                ' Only meaningful when albums are consolidated. consolidatedAlbums is indexed by
                ' row.
                Return Settings.ConsolidateAlbums AndAlso consolidatedAlbums(itemIndex).IsAlbumNotExpanded
            End Get
        End Property

        Private Function HasSelectedHiddenFiles(index As Integer) As Boolean
            ' hiddenSelectedIndices must stay sorted for this binary search. ToggleShowHiddenFiles
            ' inserts into it in sorted order.
            Return (hiddenSelectedIndices.BinarySearch(index) >= 0)
        End Function

        ''' <summary>
        ''' Finds the clickable "Collapse" or "N more files" text for a row, together with its
        ''' right-aligned rectangle. It returns False when the row has no such link.
        ''' </summary>
        Private Function TryGetHiddenFilesLinkInformation(rowIndex As Integer, ByRef rect As Rectangle, ByRef text As String) As Boolean
            If backingRowList Is Nothing Then Return False
            ' A Header1 row after row 2 starts a new group. If the group just above it is
            ' expanded, this row carries that group's Collapse link.
            If rowIndex > 2 AndAlso backingRowList(rowIndex).RowType = RowType.Header1 Then
                Dim groupId As Integer = backingRowList(rowIndex - 1).GroupTopRowIndex
                If Not expandedAlbums.Contains(groupId) Then GoTo NoLink
                text = Localisation.GetTranslation("Main.msg.Collapse", "Collapse")
                Dim textWidth As Integer = TextRenderer.MeasureText(text, Fonts.Small).Width
                Dim ctlWidth As Integer
                ' The text is right-aligned to the client width under AutoFit. Otherwise it is
                ' right-aligned to the smaller of the total column width and the client width.
                ' Example: columns 300 and 400 with a client width of 600 give 600, and a 50 px
                ' text then starts at 546 less the scaled 4 px.
                If parent.AutoFit Then
                    'with autofit enabled, shorten to visible width
                    ctlWidth = parent.ClientSize.Width
                Else 'for horizontal scrolling, use the full width of the columns
                    Dim total As Integer
                    For i As Integer = 0 To parent.Columns.Length - 1
                        total += parent.Columns(i).Width
                    Next
                    ctlWidth = (If(total > parent.ClientSize.Width, parent.ClientSize.Width, total))
                End If
                rect = New Rectangle(ctlWidth - textWidth - Display.DpiScaledPx(4), ItemBounds(rowIndex).Top + 1, textWidth, Display.SmallFontHeight)
                Return True
            Else
                Dim groupId As Integer = backingRowList(rowIndex).GroupTopRowIndex
                ' The "more files" link goes on the last of a group's minimum picture rows
                ' (minRowsPerPicture - 1 rows below the group's top), and only when some of the
                ' group's files are hidden.
                If groupId <> -1 AndAlso rowIndex - groupId = minRowsPerPicture - 1 Then
                    Dim hiddenFilesCount As Integer = GetHiddenFilesCount(groupId)
                    If hiddenFilesCount > 0 Then 'calc right align position
                        text = StringHelper.GetCountPrompt(ItemType.MoreFile, hiddenFilesCount)
                        Dim textWidth As Integer = TextRenderer.MeasureText(text, Fonts.Small).Width
                        Dim ctlWidth As Integer
                        If parent.AutoFit Then
                            'with autofit enabled, shorten to visible width
                            ctlWidth = parent.ClientSize.Width
                        Else 'for horizontal scrolling, use the full width of the columns
                            Dim total As Integer
                            For i As Integer = 0 To parent.Columns.Length - 1
                                total += parent.Columns(i).Width
                            Next
                            ctlWidth = (If(total > parent.ClientSize.Width, parent.ClientSize.Width, total))
                        End If
                        rect = New Rectangle(ctlWidth - textWidth - Display.DpiScaledPx(4), ItemBounds(rowIndex).Top + Display.DpiScaledPx(1), textWidth, Display.SmallFontHeight)
                        Return True
                    End If
                End If
            End If
NoLink:
            Return False
        End Function

        Private Sub AddHiddenFiles(itemList As ItemList(Of MediaFile), groupId As Integer)
            ' hiddenFileIndices is a sorted array of group ids that runs in parallel with
            ' hiddenFiles. The search finds a group's hidden files, and a negative result means
            ' the group has none.
            Dim index As Integer = Array.BinarySearch(hiddenFileIndices, groupId)
            If index >= 0 Then itemList.AddRange(hiddenFiles(index))
        End Sub

        Protected Function GetHiddenFiles(groupId As Integer) As MediaFile()
            ' An expanded group reports no hidden files, because its files are all shown as rows.
            If expandedAlbums.Contains(groupId) Then Return New MediaFile() {}
            Dim index As Integer = Array.BinarySearch(hiddenFileIndices, groupId)
            Return If(index < 0, New MediaFile() {}, hiddenFiles(index))
        End Function

        Protected Function GetHiddenFilesCount(groupId As Integer) As Integer
            If expandedAlbums.Contains(groupId) Then Return 0
            Dim index As Integer = Array.BinarySearch(hiddenFileIndices, groupId)
            Return If(index < 0, 0, hiddenFiles(index).Length)
        End Function

        Protected Sub ToggleShowHiddenFiles(groupId As Integer)
            ' A count of 0 means the group is expanded (or has nothing hidden), so the call
            ' collapses it. Otherwise it expands the group.
            Dim count As Integer = GetHiddenFilesCount(groupId)
            If count = 0 Then 'collapsing 
                For i As Integer = 0 To compressedAlbums.Length - 1
                    If compressedAlbums(i).GroupId = groupId Then
                        expandedAlbums.Remove(groupId)
                        count = compressedAlbums(i).HiddenFileCount
                        ' Group ids are row indices. Collapsing removes this group's hidden rows,
                        ' so every expanded group id at or above it moves up by that many rows.
                        ' Example: hiding 3 rows turns 20 into 17.
                        For j As Integer = expandedAlbums.Count - 1 To 0 Step -1
                            If expandedAlbums(j) >= groupId Then expandedAlbums(j) -= count
                        Next
                        Exit For
                    End If
                Next
            Else
                If Not hiddenSelectedIndices.Contains(groupId) Then
                    Dim totalSelected As Integer
                    For Each index As Integer In SelectedIndices
                        If backingRowList(index).GroupId = groupId Then totalSelected += 1
                    Next
                    ' If the selection already covers the group's visible rows, the group is
                    ' recorded as having its hidden files selected. The complement of a negative
                    ' BinarySearch result is the sorted insert position.
                    If totalSelected >= minRowsPerPicture - 1 Then hiddenSelectedIndices.Insert(Not hiddenSelectedIndices.BinarySearch(groupId), groupId)
                End If
                For i As Integer = expandedAlbums.Count - 1 To 0 Step -1
                    ' Expanding adds count rows, so every expanded id at or above the group moves
                    ' down. Example: 3 hidden rows turn 20 into 23. The rows are then rebuilt from
                    ' the new state.
                    If expandedAlbums(i) >= groupId Then expandedAlbums(i) += count
                Next
                expandedAlbums.Add(groupId)
            End If
            RebuildPanel(GetState(True))
        End Sub

        Private Sub InvalidateStatusAlert(rowIndex As Integer)
            ' Repaints only the given row, and only while the grid is visible.
            If Visible Then parent.InvalidateGridItem(rowIndex)
        End Sub

        ''' <summary>
        ''' True when no sort override other than Rank applies, and the list is either unsorted or
        ''' sorted first by a Rank column in an order other than Descending. Column indices beyond
        ''' Settings.Fields count as not Rank.
        ''' </summary>
        Public ReadOnly Property IsRankSortedAscending As Boolean
            Get
                Dim sortColumns As ColumnSortOrder() = parent.SortColumns
                Return ((Settings.SortOverride = DefinedSortOrder.Rank OrElse Settings.SortOverride = DefinedSortOrder.None) AndAlso (sortColumns.Length = 0 OrElse (sortColumns(0).ColumnIndex < Settings.Fields.Length AndAlso Settings.Fields(sortColumns(0).ColumnIndex).Code = TagCode.Rank AndAlso sortColumns(0).SortOrder <> SortOrder.Descending)))
            End Get
        End Property

        ''' <summary>
        ''' The same test as IsRankSortedAscending without the direction check.
        ''' </summary>
        Private ReadOnly Property IsRankSorted As Boolean
            Get
                Dim sortColumns As ColumnSortOrder() = parent.SortColumns
                Return ((Settings.SortOverride = DefinedSortOrder.Rank OrElse Settings.SortOverride = DefinedSortOrder.None) AndAlso (sortColumns.Length = 0 OrElse (sortColumns(0).ColumnIndex < Settings.Fields.Length AndAlso Settings.Fields(sortColumns(0).ColumnIndex).Code = TagCode.Rank)))
            End Get
        End Property

        ''' <summary>
        ''' Finds the row of the playing file. Bookmarks look rows up by bookmark id, and most
        ''' content looks them up by file id.
        ''' </summary>
        Private Sub SetPlayingListIndex(ByVal file As MediaFile)
            If file Is Nothing Then
                currentPlayingTrackIndex = -1
            ElseIf Settings.ContentLocation.Type = ContentType.Bookmarks Then
                currentPlayingTrackIndex = GetListIndexByBookmarkId(file)
            ElseIf Settings.ContentLocation.Type = ContentType.NowPlaying AndAlso Not sourceFilesFiltered AndAlso IsRankSortedAscending Then
                If Settings.NowPlayingShowUpcoming Then
                    If ItemCount = 0 Then
                        currentPlayingTrackIndex = -1
                    ElseIf Settings.ListType <> MediaListType.SmallAlbumAndTracks Then
                        currentPlayingTrackIndex = 0
                    Else
                        currentPlayingTrackIndex = 0
                        Do While currentPlayingTrackIndex < ItemCount AndAlso backingRowList(currentPlayingTrackIndex).IsHeader
                            currentPlayingTrackIndex += 1
                        Loop
                    End If
                Else
                    currentPlayingTrackIndex = GetListIndexBySourceIndex(PlayManager.CurrentIndex)
                End If
            Else
                currentPlayingTrackIndex = GetListIndexByFileId(file)
            End If
        End Sub

        Private Sub PlayManager_PlayStateChanged(oldState As PlayState, newState As PlayState)
            ' A play-state change repaints the playing row, so its status icon updates.
            If currentPlayingTrackIndex <> -1 Then InvalidateStatusAlert(currentPlayingTrackIndex)
        End Sub

        Private Sub PlayManager_PlayStarted(file As MediaFile)
            SetPlayingListIndex(file)

            ' Scrolls to the new track in Now Playing, or in the main window when highlighting of
            ' the playing track is enabled there.
            If Settings.ContentLocation.Type = ContentType.NowPlaying OrElse (PanelConfiguration.MainPanel.HighlightPlayingTrack AndAlso parentIsMainWindow) Then
                If currentPlayingTrackIndex <> -1 Then GotoPlayingTrack()
            End If
            If Visible Then
                Invalidate()
            End If
        End Sub

        Private Sub PlayManager_PlayStopped(file As MediaFile, stopPosition As TimePoint, playFailed As Boolean)
            ' Only a failed play clears the playing row. A normal stop keeps it.
            If playFailed Then
                currentPlayingTrackIndex = -1
                Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Selects the file's row and scrolls it into view. Returns False when the file has no row.
        ''' </summary>
        Public Function GotoFile(file As MediaFile) As Boolean
            Dim folderIndex As Integer = GetListIndexByFileId(file)
            If folderIndex = -1 Then Return False
            SelectedIndex = folderIndex
            Dim topAdjust As Integer
            If Settings.ListType <> MediaListType.LargeAlbumAndTracks Then
                ' With grouping, the target row is one above the file, so the group header shows
                ' too.
                topAdjust = If(Settings.GroupingField = TagCode.None, folderIndex, folderIndex - 1)
            Else
                ' In the large album layout, the target moves back to the album's header, by at
                ' most ItemsPerPageTruncated - 3 rows.
                Dim minimumRows As Integer = ItemsPerPageTruncated - 3
                While minimumRows > 0 AndAlso folderIndex > 0
                    If backingRowList(folderIndex).RowType = RowType.Header1 OrElse backingRowList(folderIndex).RowType = RowType.SubHeader Then Exit While
                    folderIndex -= 1
                    minimumRows -= 1
                End While
                topAdjust = folderIndex
            End If
            ' The list scrolls only when the target is above the top row, or at or below two
            ' thirds of the page. Example: with 30 rows per page and TopIndex 100, row 125 scrolls
            ' and row 110 doesn't.
            If topAdjust < TopIndex Then
                TopIndex = topAdjust
            ElseIf topAdjust >= TopIndex + (ItemsPerPageTruncated * 2) \ 3 Then
                TopIndex = topAdjust
            End If
            Focus()
            Return True
        End Function

        Public Sub GotoPlayingTrack()
            Dim highlightPlayingTrack As Boolean
            If Settings.ContentLocation.Type = ContentType.NowPlaying Then
                highlightPlayingTrack = PanelConfiguration.PlayingTracks.HighlightPlayingTrack
            ElseIf MusicBeeApplication.DialogWindows.IsTagEditorOpen OrElse MusicBeeMain.IsTagEditorVisible Then 'don't deselect tracks when tag editor is open
                Return
            Else
                highlightPlayingTrack = PanelConfiguration.MainPanel.HighlightPlayingTrack
            End If
            If currentPlayingTrackIndex <> -1 Then
                If highlightPlayingTrack Then
                    ' Now Playing with upcoming tracks clears any other selection before selecting
                    ' the playing row.
                    If Settings.ContentLocation.Type = ContentType.NowPlaying AndAlso Settings.NowPlayingShowUpcoming Then SelectedIndices.Clear()
                    SelectedIndex = currentPlayingTrackIndex
                End If
                Dim visibleRows As Integer
                If Not Settings.ArtworkOrientedListType OrElse backingRowList Is Nothing Then
                    visibleRows = 1
                Else
                    ' In artwork layouts, it counts the rows from the group's header down to the
                    ' playing row, plus the picture's minimum rows. This keeps the album block in
                    ' view, capped at three rows less than a page.
                    Dim folderIndex As Integer = currentPlayingTrackIndex
                    visibleRows = minRowsPerPicture - 1
                    Do While folderIndex > 0
                        If backingRowList(folderIndex).RowType = RowType.Header1 OrElse backingRowList(folderIndex).RowType = RowType.SubHeader Then Exit Do
                        folderIndex -= 1
                        visibleRows += 1
                    Loop
                    If visibleRows >= ItemsPerPageTruncated - 2 Then visibleRows = ItemsPerPageTruncated - 3
                End If
                ' Scrolls when the row is off screen, and always in Now Playing while the grid
                ' doesn't have focus.
                If Not IsVisible(currentPlayingTrackIndex) OrElse (Settings.ContentLocation.Type = ContentType.NowPlaying AndAlso Not Focused) Then EnsureVisible(currentPlayingTrackIndex, visibleRows)
            End If
        End Sub
#End Region

#Region "Screen Drawing"

        ''' <summary>
        ''' Adds to the selection every row whose file has this URL, repainting each newly selected
        ''' row. Rows already selected, and rows without a file, are skipped.
        ''' </summary>
        Private Sub SelectRowsByUrl(fileUrl As Url)
            For i As Integer = 0 To backingFileList.Length - 1
                Dim file As MediaFile = backingFileList(i).File
                If file Is Nothing OrElse file.Url <> fileUrl OrElse SelectedIndices(i) Then Continue For
                SelectedIndices.Add(i)
                Invalidate(ItemBounds(i))
            Next
        End Sub

        ''' <summary>
        ''' Pairs each source file with its position, once. After that the array is reused until it
        ''' is set to Nothing, and no SourceFiles gives an empty array.
        ''' </summary>
        Private Sub EnsureSourceIndexedFiles()
            If sourceIndexedFiles IsNot Nothing Then Exit Sub
            If SourceFiles Is Nothing Then
                sourceIndexedFiles = New IndexedMediaFile() {}
            Else
                ReDim sourceIndexedFiles(SourceFiles.Length - 1)
                For i As Integer = 0 To SourceFiles.Length - 1
                    sourceIndexedFiles(i) = New IndexedMediaFile(i, SourceFiles(i))
                Next
            End If
        End Sub

        Private Sub DrawSnappedTrackRating(g As Graphics)
            ' The highlight background is shrunk by one pixel at the top and bottom before the
            ' snapped rating's stars are drawn over it.
            DrawBackground(g, Rectangle.Inflate(snappedTrackRatingBounds, 0, -1), ControlElementState.Highlight, Settings.ListType <> MediaListType.Thumbnail)
            ratingsHandler.DrawStars(g, -1, snappedTrackRating, True)
        End Sub

#End Region

    End Class

#End Region

End Class
