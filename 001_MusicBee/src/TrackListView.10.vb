' Handles drag and drop, hit testing and album collapse state for the album-and-track grid nested
' in the track list view. While the pointer moves, OnDragOver2 chooses the drop effect and sets
' IsDragging; it calls UpdateInsertPosition, which turns the pointer position into a track insert
' index. On the drop, OnDragDrop reads IsDragging and the current drop index, passes the dropped
' paths to a handler and completes the drop. Each step shares state through
' FileServices.DragDropHelper, whose TargetView, Effect and InsertIndex are written here and read
' on completion. Other helpers map points to tag codes and bounds, look up child tracks per album
' while CollapsedAlbums and ExpandedAlbums change, and hold a pending PlayingIndex that
' CommitFocusSelection applies once.
Imports MusicBee.Media

Partial Friend Class TrackListView
    Inherits GridControlBase

    Protected Partial Class AlbumTrackGrid
        Inherits GridControlBase.ListItemBase

#Region "Member Variables/Properties"

        '*** Private member variables ***
        ''' <summary>
        ''' Keys of collapsed albums; ToggleExpand shifts keys at or after a toggled album.
        ''' </summary>
        Protected ReadOnly CollapsedAlbums As List(Of Integer)
        ''' <summary>
        ''' ChildKeys and ChildTracks are parallel arrays: a position found by Array.BinarySearch in
        ''' ChildKeys indexes ChildTracks, so ChildKeys must stay sorted ascending and both arrays
        ''' must keep the same length.
        ''' </summary>
        Protected ChildKeys() As Integer, ChildTracks()() As MediaFile
        ''' <summary>
        ''' Only ever searched with BinarySearch and inserted at the complement of a failed search,
        ''' so the list stays sorted; adding entries any other way would break IsAlbumExpanded.
        ''' </summary>
        Protected ReadOnly ExpandedAlbums As List(Of Integer)
        ''' <summary>
        ''' Width given to the album hit rectangle in GetAlbumBounds, which decides whether a drop
        ''' counts as an album drop.
        ''' </summary>
        Protected AlbumWidth As Integer

        ''' <summary>
        ''' Hides the base ClientSize within this type; GetColumnExtent and GetAlbumBounds read this
        ''' field, while TryGetCollapseLabel casts to ScrollHost to reach the inherited client size
        ''' instead.
        ''' </summary>
        Protected Shadows ClientSize As Size

        'drag drop:

#End Region

        '********** Drag & Drop **********

#Region "Drag & Drop"

        Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)

            ' Resets the shared target and effect so that a drop elsewhere does not reuse this
            ' grid's values; the drag state is cleared only after the base handler has run.
            FileServices.DragDropHelper.TargetView = ViewKey.Empty
            FileServices.DragDropHelper.Effect = DragDropEffects.None

            MyBase.OnDragLeave(e)

            FileServices.DragDropHelper.ClearDragState()

        End Sub

        Protected Overrides Sub OnQueryContinueDrag(ByVal e As System.Windows.Forms.QueryContinueDragEventArgs)

            MyBase.OnQueryContinueDrag(e)

            ' Sidebar auto-expand during a drag runs only while the owner's _isDirty flag is set.
            If Not Owner._isDirty Then Return

            Select Case e.Action

                Case DragAction.Continue

                    ' Converts the screen pointer position to main window client coordinates,
                    ' which the sidebar edge tests take; the left test also gets an extra argument
                    ' of 10.
                    Dim mouseLoc As Point = Program.MainWindow.PointToClient(System.Windows.Forms.Control.MousePosition)
                    Dim sidebar As BarAlignment = BarAlignment.None

                    If StatusReporter.IsOverLeftSidebarEdge(mouseLoc, 10) Then
                        sidebar = BarAlignment.Left
                    ElseIf StatusReporter.IsOverRightSidebarEdge(mouseLoc) Then
                        sidebar = BarAlignment.Right
                    End If

                    If sidebar <> BarAlignment.None Then

                        ' The timer is created once and its Tick handler is attached only at
                        ' creation, so repeated Continue events do not stack handlers.
                        If RefreshTimer Is Nothing Then

                            RefreshTimer = New System.Windows.Forms.Timer
                            AddHandler RefreshTimer.Tick, AddressOf OnDragScrollTick

                        End If

                        ' Hovering at the left edge waits 300 ms and at the right edge 600 ms
                        ' before OnDragScrollTick checks the position again.
                        RefreshTimer.Interval = If(sidebar = BarAlignment.Left, 300, 600)
                        RefreshTimer.Start()

                    End If

                Case DragAction.Cancel

                    StatusReporter.CancelSidebarExpand()

            End Select

        End Sub

        ' This event handles timer ticking
        '-------------------------------------
        Private Sub OnDragScrollTick(ByVal sender As Object, ByVal e As EventArgs)

            ' Stopping first makes each Start fire only once; the position is then tested again,
            ' so a sidebar expands only if the pointer is still on its edge after the delay, and
            ' the left edge wins when both tests would pass.
            RefreshTimer.Stop()

            ' check whether mouse is still in same position
            Dim mouseLoc As Point = Program.MainWindow.PointToClient(System.Windows.Forms.Control.MousePosition)

            If StatusReporter.IsOverLeftSidebarEdge(mouseLoc, 10) Then
                StatusReporter.ExpandSidebar(True, PanelPlacement.LeftSidebar)
            ElseIf StatusReporter.IsOverRightSidebarEdge(mouseLoc) Then
                StatusReporter.ExpandSidebar(True, PanelPlacement.RightSidebar)
            End If

        End Sub


        ''' <summary>
        ''' Starts each move from effect None and no accepted drop, then follows one of three paths:
        ''' an album drop, a drag from another control (copy or link into this view), or a drag from
        ''' this control (reorder). Any exception ends the method silently, leaving whatever effect
        ''' had been set so far.
        ''' </summary>
        Protected Overrides Sub OnDragOver2(ByVal e As ExtendedDragEventArgs2)

            Dim vi As MediaFile

            ' The shared helper records this grid's source as the current target on every move, so
            ' it always describes the control under the pointer.
            FileServices.DragDropHelper.TargetView = Context.SourceInfo
            FileServices.DragDropHelper.Effect = DragDropEffects.None

            e.Effect = DragDropEffects.None      ' disable default drag drop behaviour of control
            e.DropItem = DropResult.None

            ' Recomputed on every move; OnDragDrop and the insert marker depend on its final
            ' value.
            IsDragging = False
            Try
                ' In restricted mode only the now-playing list accepts drops.
                If Not AppEnvironment.IsRestrictedMode OrElse Context.SourceInfo.Kind = PlaylistKind.NowPlaying Then

                    If e.Data.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop) Then

                        'determine drop point in terms of item index
                        Dim drag As List(Of FilePath2) = DragDropHelper.ReadDroppedPaths(e.Data)
                        Dim dragPointClient As Point = PointToClient(New Point(e.X, e.Y))
                        Dim panelEntry As GridRowInfo = e.DropTarget
                        Dim itemLine As Integer = panelEntry.ItemIndex
                        Dim grouping As MediaNode2 = Context.Grouping
                        Dim isAlbumDrop As Boolean = False
                        Dim startOfSource As Integer = 0

                        ' In the small album layout, startOfSource skips leading invalid items to
                        ' find the first real track line; for example, with items 0 and 1 invalid
                        ' and item 2 valid it becomes 2.
                        If ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
                            While startOfSource < Items.Length AndAlso Not Items(startOfSource).IsValid()
                                startOfSource += 1
                            End While
                        End If

                        ' AndAlso binds tighter than OrElse, so this reads as (large layout, first
                        ' column, a real line and a selected index in that row) or (grid layout
                        ' and pointer inside the album rectangle); OnDragDrop repeats the same
                        ' test as IsActive.
                        If ViewMode = ThumbnailMode.LargeAlbumAndTracks AndAlso panelEntry.SubItemIndex = 0 AndAlso itemLine <> -1 AndAlso Rows(itemLine).GetSelectedIndex() <> -1 OrElse ViewMode = ThumbnailMode.GridAlbumAndTracks AndAlso GetAlbumBounds(itemLine).Contains(dragPointClient) Then

                            isAlbumDrop = True

                            ' Without RetagOnDrop an album drop keeps effect None, but isAlbumDrop
                            ' still skips the drop-into-self check further down.
                            If Settings.RetagOnDrop Then

                                ' Files already in the library give a Move that retags: the target
                                ' kind becomes AlbumRetag and its source becomes the album tag of
                                ' the row's track; external files give Link when bit 32 of
                                ' KeyState is set and Copy otherwise.
                                If Not DragDropUtil.ContainsExternalFiles(drag) Then

                                    Dim vo As MediaFile
                                    e.Effect = DragDropEffects.Move
                                    FileServices.DragDropHelper.TargetView.Kind = PlaylistKind.AlbumRetag
                                    vo = GetTrackForRow(Rows(itemLine))
                                    FileServices.DragDropHelper.TargetView.Source = CType(vo.GetTagValue(TagCode.Album), FilePath2)

                                ElseIf (e.KeyState And 32) = 32 Then
                                    e.Effect = DragDropEffects.Link
                                Else
                                    e.Effect = DragDropEffects.Copy
                                End If

                            End If

                        ElseIf Program.UiThreadControl IsNot Me Then

                            ' OrElse has lower precedence, so the test is: the target is not a
                            ' playlist, or the playlist exists and its grouping is absent or
                            ' removable.
                            If Context.SourceInfo.Kind <> PlaylistKind.Playlist OrElse AppState.AppHost.PlaylistExists(Context.SourceInfo.Source) AndAlso (grouping Is Nothing OrElse grouping.IsRemovable()) Then

                                ' A computer-files view refuses drags that come from a ShareTree
                                ' control.
                                If Context.SourceInfo.Kind <> PlaylistKind.ComputerFiles OrElse Not TypeOf Program.UiThreadControl Is ShareTree Then

                                    ' The insert marker is offered only for an ungrouped,
                                    ' unfiltered now-playing list or playlist that is not
                                    ' refreshing.
                                    IsDragging = Context.IsNowPlayingOrPlaylist() AndAlso Context.SecondaryTag = 0 AndAlso Context.PrimaryTag = 0 AndAlso Not Owner._isRefreshing AndAlso LastFilter Is Nothing

                                    If Context.IsNowPlayingOrPlaylist() Then

                                        If grouping Is Nothing OrElse Not CType(grouping, PlaylistFile).IsMarkedReadOnly() Then

                                            ' When the list is sorted by a column other than rank,
                                            ' or padding selects a mode other than rank, a drop
                                            ' position means nothing, so the marker is dropped and
                                            ' a plain Link is allowed.
                                            If (Owner.SortColumns.Length <> 0 AndAlso Owner.TagAt(Owner.SortColumns(0).Column) <> TagCode.Rank) OrElse (Context.Padding <> 0 AndAlso Context.Padding <> SortMode.Rank) Then
                                                IsDragging = False
                                                e.Effect = DragDropEffects.Link
                                            Else

                                                ' In a checkable view with an active queue, a drop
                                                ' on a line before startOfSource, or on that line
                                                ' above ScaleTable(6), is refused: no marker and
                                                ' effect stays None.
                                                If Context.Checkable AndAlso PlaybackService.GetActiveQueue() IsNot Nothing AndAlso itemLine <> -1 AndAlso (itemLine < startOfSource OrElse (itemLine = startOfSource AndAlso panelEntry.Location.Y < DisplayScale.ScaleTable(6))) Then
                                                    IsDragging = False
                                                Else
                                                    e.Effect = DragDropEffects.Link
                                                End If

                                            End If

                                        End If

                                    ElseIf Context.DropEffect = (DragDropEffects.Copy Or DragDropEffects.Move) Then

                                        ' Library views offering both Copy and Move get the effect
                                        ' from the paths, key state and target folder; the Music
                                        ' kind passes Nothing as the folder.
                                        e.Effect = DragDropUtil.GetFileDropEffect(drag, If(Context.SourceInfo.Kind = PlaylistKind.Music, Nothing, Context.SourceInfo.Source.GetNormalized()), e.KeyState)

                                    ElseIf Context.SourceInfo.Kind = PlaylistKind.Podcast Then

                                        ' Podcast views accept a Move only when the pointer is
                                        ' over an item.
                                        If itemLine <> -1 Then e.Effect = DragDropEffects.Move

                                    Else

                                        e.Effect = Context.DropEffect

                                    End If

                                    ' The insert index is computed only when the marker will be
                                    ' drawn.
                                    If IsDragging Then UpdateInsertPosition(e)

                                End If

                            End If

                            ' If the source offers only Copy, a Link chosen above is turned into
                            ' Copy so the effect stays within what the source allows.
                            If e.AllowedEffect = DragDropEffects.Copy AndAlso e.Effect = DragDropEffects.Link Then

                                e.Effect = DragDropEffects.Copy

                            End If

                        Else

                            ' Dragging inside this control is a reorder, so the insert position is
                            ' always updated before choosing an effect by source kind.
                            UpdateInsertPosition(e)

                            Select Case Context.SourceInfo.Kind

                                Case PlaylistKind.Podcast

                                    ' Move is allowed only over an item that is not a
                                    ' PlaylistEntry with a file path; the empty Then branch leaves
                                    ' effect None.
                                    If itemLine = -1 OrElse TypeOf Items(itemLine).Track Is PlaylistEntry AndAlso CType(Items(itemLine).Track, PlaylistEntry).FilePath IsNot Nothing Then
                                    Else
                                        e.Effect = DragDropEffects.Move
                                    End If

                                Case PlaylistKind.Radio

                                    ' Radio lists reorder only a single dragged path that resolves
                                    ' to a library track marked as radio.
                                    If Context.AllowReorder AndAlso drag.Count = 1 AndAlso TrackLibrary.TryGetTrack(drag(0), vi) AndAlso vi.IsRadio() Then

                                        FileServices.DragDropHelper.Effect = DragDropEffects.Move

                                        IsDragging = True
                                        e.Effect = DragDropEffects.Move

                                    End If

                                Case PlaylistKind.NowPlaying

                                    ' Same refusal rule as for drops from outside: in a checkable
                                    ' view with an active queue, nothing may go above the first
                                    ' real track; otherwise the drag reorders.
                                    If Context.Checkable AndAlso PlaybackService.GetActiveQueue() IsNot Nothing AndAlso itemLine <> -1 AndAlso (itemLine < startOfSource OrElse (itemLine = startOfSource AndAlso panelEntry.Location.Y < DisplayScale.ScaleTable(6))) Then
                                    Else
                                        IsDragging = True
                                        e.Effect = DragDropEffects.Move
                                    End If

                                Case PlaylistKind.Playlist

                                    ' Reordering a playlist needs a non-smart, removable grouping,
                                    ' no filter, no group tags, no sort or a rank sort, padding 0
                                    ' or rank, a grouping not marked read-only, and a source with
                                    ' no key.
                                    If grouping IsNot Nothing AndAlso LastFilter Is Nothing AndAlso Not TypeOf grouping Is SmartPlaylist2 AndAlso grouping.IsRemovable() AndAlso Context.SecondaryTag = 0 AndAlso Context.PrimaryTag = 0 Then ' not an automatic playlist
                                        If Owner.SortColumns.Length = 0 OrElse Owner.TagAt(Owner.SortColumns(0).Column) = TagCode.Rank Then
                                            If (Context.Padding = 0 OrElse Context.Padding = SortMode.Rank) Then
                                                If Not CType(grouping, PlaylistFile).IsMarkedReadOnly() AndAlso Context.SourceInfo.Key Is Nothing Then
                                                    IsDragging = True
                                                    e.Effect = DragDropEffects.Move
                                                End If
                                            End If
                                        End If
                                    End If

                            End Select

                        End If

                        ' Dropping items back onto their own source is refused, except for album
                        ' drops, which retag rather than move.
                        If Not isAlbumDrop AndAlso DragDropUtil.IsDropIntoSelf(Context.SourceInfo, drag) Then
                            e.Effect = DragDropEffects.None
                        End If

                        ' Only a drop that shows an insert marker is accepted as a positioned drop
                        ' item.
                        If IsDragging Then

                            e.DropItem = DropResult.Accept

                        End If

                    End If

                End If

            Catch
            End Try

        End Sub

        ''' <summary>
        ''' Turns e.DropTarget into a track index in FileServices.DragDropHelper.InsertIndex and
        ''' writes the adjusted line and column back into spPntInfo; the grid layout works on flat
        ''' cell indices (row times ColumnCount plus column), the other layouts on Items lines.
        ''' </summary>
        Private Sub UpdateInsertPosition(ByVal e As ExtendedDragEventArgs2)

            Dim spPntInfo As GridRowInfo = e.DropTarget
            Dim l As Integer = spPntInfo.ItemIndex
            Dim loc As Integer

            ' In list layouts invalid items are skipped downward to the next valid line, and any
            ' skip sets DropIsSource.
            If ViewMode <> ThumbnailMode.GridAlbumAndTracks Then

                e.DropIsSource = False

                loc = spPntInfo.SubItemIndex
                ' -1 means the pointer is below the last line, so the position becomes the end of
                ' Items.
                If l = -1 Then

                    l = Items.Length

                Else

                    While l < Items.Length AndAlso Not Items(l).IsValid()

                        l += 1
                        e.DropIsSource = True

                    End While

                End If

                ' Past the end, trailing invalid items are walked back over and the insert goes
                ' after the last track (Tracks.Length).
                If l >= Items.Length Then

                    While l > 0 AndAlso Not Items(l - 1).IsValid()
                        l -= 1
                    End While

                    e.DropIsSource = True
                    FileServices.DragDropHelper.InsertIndex = Tracks.Length

                Else

                    ' On a valid line the insert goes before that item's track index.
                    FileServices.DragDropHelper.InsertIndex = Items(l).Index

                End If

                ' When DropIsSource is set the line is stepped back one so the marker sits on the
                ' line before; otherwise the lower part of a line inserts after it, for example an
                ' item with Index 5 at Y >= ScaleTable(6) gives InsertIndex 6.
                If e.DropIsSource Then

                    l -= 1

                Else

                    If spPntInfo.Location.Y >= DisplayScale.ScaleTable(6) Then
                        FileServices.DragDropHelper.InsertIndex += 1 'move below last item
                    End If

                End If

            Else

                ' The grid layout always sets DropIsSource and starts from column 0.
                e.DropIsSource = True
                loc = 0

                ' A position outside the rows means after the last row.
                If l = -1 OrElse l >= Rows.Length Then

                    l = Rows.Length

                Else

                    Dim findNext As Boolean = False

                    ' find next source line below drop location
                    If spPntInfo.SubItemIndex = -1 Then
                        ' With no column hit, the row's SubItemStart stands in as the column.
                        spPntInfo.SubItemIndex = spPntInfo.SubItemStart
                    End If

                    Select Case Rows(l).Kind

                        ' Link, spacer and footer rows walk back up to the album row they belong
                        ' to.
                        Case RowKind.CollapseLink, RowKind.Spacer, RowKind.AlbumFooter

                            While l > 0 AndAlso Rows(l).Kind <> RowKind.Album
                                l -= 1
                            End While

                        Case RowKind.AlbumHeader, RowKind.AlbumArtwork

                            loc = spPntInfo.SubItemIndex

                        Case RowKind.TrackList

                            If spPntInfo.SubItemIndex = -1 Then

                                findNext = True

                            ElseIf Not IsValidIndex((l + 1) * ColumnCount + spPntInfo.SubItemIndex) Then

                                ' If the row below has no valid cell in the same column, the
                                ' position moves to the next row.
                                l += 1

                            Else

                                loc = spPntInfo.SubItemIndex

                            End If

                        Case RowKind.TrackGrid

                            If spPntInfo.SubItemIndex = -1 Then

                                findNext = True

                            Else

                                ' An empty cell in a track grid row starts a forward search from
                                ' that column.
                                If CellIndex(l, spPntInfo.SubItemIndex) = -1 Then findNext = True
                                loc = spPntInfo.SubItemIndex

                            End If

                        Case Else : findNext = True

                    End Select

                    If findNext Then

                        ' Scans forward until the next row is an album boundary or a track grid
                        ' row with a cell in column loc; running off the end gives Rows.Length.
                        ' Example: at row 3 with row 4 a track list and row 5 a footer, it stops
                        ' at row 4.
                        Do

                            If l >= Rows.Length - 1 Then
                                l = Rows.Length
                                Exit Do
                            End If

                            Select Case Rows(l + 1).Kind

                                Case RowKind.CollapseLink, RowKind.AlbumHeader, RowKind.AlbumArtwork, RowKind.AlbumFooter

                                    Exit Do

                                Case RowKind.TrackGrid

                                    If loc <> -1 AndAlso CellIndex(l + 1, loc) <> -1 Then Exit Do

                            End Select

                            l += 1

                        Loop

                    End If

                End If

                ' Example: ColumnCount 4, row 2, column 1 gives flat index 9; if that cell is
                ' valid the insert index is CellIndex(2, 1) + 1.
                FileServices.DragDropHelper.InsertIndex = FindPreviousRowIndex(l * ColumnCount + loc) + 1

            End If

            spPntInfo.ItemIndex = l
            spPntInfo.SubItemIndex = loc

        End Sub

        ''' <summary>
        ''' Returns a two-element left and right pixel range for the item at index. List layouts use
        ''' the full content width; the small album layout starts track lines past the shadowed
        ''' client width plus ScaleTable(4); the grid layout uses a cell's own bounds with an
        ''' inclusive right edge; other album layouts start after the first column, or the first two
        ''' when the artwork column is shown.
        ''' </summary>
        Protected Overrides Function GetColumnExtent(ByVal index As Integer) As Integer()

            Dim extent() As Integer

            If Not Context.IsAlbumAndTracksLayout() Then

                extent = New Integer() {0, GetContentWidth()}

            ElseIf ViewMode = ThumbnailMode.SmallAlbumAndTracks Then

                If index < 0 OrElse Items(index).IsValid() OrElse Rows(index).Kind = RowKind.AlbumHeader Then
                    extent = New Integer() {0, GetContentWidth()}
                Else
                    extent = New Integer() {ClientSize.Width + DisplayScale.ScaleTable(4), GetContentWidth()}
                End If

            ElseIf ViewMode = ThumbnailMode.GridAlbumAndTracks Then

                ' Flat index to row by integer division, for example index 9 with ColumnCount 4
                ' gives row 2.
                Dim row As Integer = index \ ColumnCount

                If index < 0 OrElse row >= Rows.Length Then
                    extent = New Integer() {0, GetContentWidth()}
                Else

                    Dim kind As RowKind = Rows(row).Kind

                    If kind <> RowKind.AlbumHeader AndAlso kind <> RowKind.AlbumArtwork AndAlso kind <> RowKind.TrackList AndAlso kind <> RowKind.TrackGrid Then
                        extent = New Integer() {0, GetContentWidth()}
                    Else
                        Dim r As Rectangle = GetItemBounds(index)
                        extent = New Integer() {r.X, r.Right - 1}
                    End If

                End If

            ElseIf Not Context.Theme.ShowArtworkColumn Then

                extent = New Integer() {Owner.ColumnHeaders(0).Width, GetContentWidth()}

            Else

                extent = New Integer() {Owner.ColumnHeaders(0).Width + Owner.ColumnHeaders(1).Width, GetContentWidth()}

            End If

            Return extent

        End Function

        ''' <summary>
        ''' Returns the index in Tracks of the last track at or before a flat position, or -1 when
        ''' none. In the grid, a valid cell gives its own track, an empty cell above a valid one
        ''' gives one less than that cell, a position beyond the rows gives the last track, and
        ''' otherwise the first row with a cell in column 0 is found and one less is returned.
        ''' </summary>
        Private Function FindPreviousRowIndex(ByVal index As Integer) As Integer

            Dim result As Integer

            If ViewMode = ThumbnailMode.GridAlbumAndTracks Then

                Dim row As Integer = index \ ColumnCount
                Dim col As Integer = index Mod ColumnCount

                If IsValidIndex(index) Then
                    result = CellIndex(row, col)
                ElseIf IsValidIndex(index + ColumnCount) Then
                    result = CellIndex(row + 1, col) - 1
                ElseIf index <= 0 Then
                    result = -1
                ElseIf index = Integer.MinValue OrElse row >= Rows.Length Then
                    result = Tracks.Length - 1
                Else
                    While CellIndex(row, 0) = -1
                        row += 1
                    End While
                    result = CellIndex(row, 0) - 1
                End If

            Else

                ' List layouts step one past the position, clamped to Items.Length, then walk back
                ' over invalid items. Example: index 3 with Items(3) invalid and Items(2) valid
                ' gives 4, then 3, and the result is Items(2).Index; the walk stops at 1 even if
                ' Items(0) is invalid.
                If index <> Integer.MinValue AndAlso index < Items.Length Then
                    index += 1
                Else
                    index = Items.Length
                End If

                If index = 0 Then
                    result = -1
                Else
                    While Not Items(index - 1).IsValid() AndAlso index <> 1
                        index -= 1
                    End While
                    result = Items(index - 1).Index
                End If

            End If

            Return result

        End Function

        ''' <summary>
        ''' Builds the event state and, for file drops not on a group header, a DragDropState
        ''' holding hit info, drag surface, model and the precomputed album-drop flag;
        ''' ProcessDroppedFiles then calls its HandleDrop with the dropped paths. The base handler
        ''' and CompleteDrop run in every case, so the shared helper always sees the drop finish.
        ''' </summary>
        Protected Overrides Sub OnDragDrop(ByVal e As System.Windows.Forms.DragEventArgs)

            Dim ecx As DragEventState = Nothing
            ecx = New DragEventState(ecx)
            ecx.Owner = Me
            ecx.DragArgs = e
            ecx.DropIndex = CurrentDropIndex
            Dim dpcl As DragDropState = Nothing

            ' Integer.MinValue as the drop index while IsDragging marks a drop on a group header,
            ' which is skipped.
            If ecx.DropIndex <> Integer.MinValue OrElse Not IsDragging Then  ' otherwise, drop point is in group header

                If ecx.DragArgs.Data.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop) Then

                    dpcl = New DragDropState(dpcl)
                    dpcl.Context = ecx

                    Dim dragPoint As Point = PointToClient(New Point(dpcl.Context.DragArgs.X, dpcl.Context.DragArgs.Y))
                    dpcl.ClickedRow = GetHitTestInfo(dragPoint)
                    dpcl.Surface = Program.UiThreadControl
                    dpcl.Model = Context.SourceInfo

                    ' precalc these for use on drag complete
                    dpcl.IsActive = ViewMode = ThumbnailMode.LargeAlbumAndTracks AndAlso dpcl.ClickedRow.SubItemIndex = 0 AndAlso dpcl.ClickedRow.ItemIndex <> -1 AndAlso Rows(dpcl.ClickedRow.ItemIndex).GetSelectedIndex() <> -1 OrElse ViewMode = ThumbnailMode.GridAlbumAndTracks AndAlso GetAlbumBounds(dpcl.ClickedRow.ItemIndex).Contains(dragPoint)

                    DragDropUtil.ProcessDroppedFiles(DragDropHelper.ReadDroppedPaths(dpcl.Context.DragArgs.Data), New TrackListHandler(AddressOf dpcl.HandleDrop))

                End If

            End If

            MyBase.OnDragDrop(ecx.DragArgs)

            FileServices.DragDropHelper.CompleteDrop(ecx.DragArgs.Data, New Point(ecx.DragArgs.X, ecx.DragArgs.Y), ecx.DragArgs.Effect)

        End Sub
#End Region


        '********** Custom subclass implementation **********

#Region "Utility Methods"

        ''' <summary>
        ''' Puts the selected tracks on the clipboard helper as a reorder, then either runs the
        ''' default track action (a now-playing list that is not checkable) or reorders a local
        ''' playlist to the selected indices and refreshes its view.
        ''' </summary>
        Public Sub PlayDroppedTracks()

            If Context.IsNowPlayingOrPlaylist() Then

                Try
                    ClipboardHelper.CopyTracks(ClipboardOperation.Reorder, GetSelectedTracks())

                    If Context.SourceInfo.Kind = PlaylistKind.NowPlaying Then

                        If Not Context.Checkable Then ExecuteTrackAction(Nothing, PlaybackState2.None)

                    Else

                        Dim plist As PlaylistFile = AppState.AppHost.GetPlaylist(Context.SourceInfo.Source)

                        If plist IsNot Nothing AndAlso Not plist.IsRemote() Then  ' if we can locate the playlist
                            plist.ReorderTracks(GetSelectedItemIndices(InsertMode.Selected))
                            StatusReporter.RefreshView(Context.SourceInfo, False)
                        End If
                    End If

                Catch ex As Exception
                    ' exceptions during drag drop operation trashes the app, so must be trapped!
                    ErrorLog.WriteExceptionToLog(ex)

                End Try

            End If

        End Sub

        ''' <summary>
        ''' Takes the copied tracks from ClipboardHelper, filters duplicates for playlists according
        ''' to the confirmation settings, appends them to Tracks and moves them to just before the
        ''' first selected line. The result goes to the now-playing queue or to an added-tracks
        ''' notification.
        ''' </summary>
        Public Sub InsertDroppedTracks()

            If Context.IsNowPlayingOrPlaylist() Then

                Try

                    If Not Context.Checkable Then

                        Dim droppedTracks As List(Of MediaFile) = ClipboardHelper._copiedTracks
                        If Context.SourceInfo.Kind = PlaylistKind.Playlist Then
                            droppedTracks = PlaylistCommands.FilterDuplicateTracks(Me.FindForm(), Tracks, droppedTracks, Settings.Confirmations.WarnOnDuplicates, Settings.Confirmations.AllowDuplicatesInPlaylist)
                        End If

                        ' pi holds the appended positions; for example, 10 tracks plus 2 dropped
                        ' gives Tracks of length 12 and pi {10, 11}, and with no drops pi is empty
                        ' and Tracks keeps its size.
                        Dim pi(droppedTracks.Count - 1) As Integer, insertAt As Integer
                        Dim oi As Integer = Tracks.Length
                        ReDim Preserve Tracks(Tracks.Length + droppedTracks.Count - 1)
                        For i As Integer = 0 To droppedTracks.Count - 1

                            Tracks(oi + i) = droppedTracks(i)
                            pi(i) = oi + i

                        Next

                        Dim selected() As Integer = GetSelectedItemIndices(InsertMode.Selected)
                        ' With the first selection at 4, insertAt is 3 and _insertAnchor 4; with
                        ' no selection insertAt is the last index of the enlarged Tracks.
                        insertAt = (If(selected.Length = 0, Tracks.Length, selected(0))) - 1
                        Dim moved As List(Of MediaFile) = PlaylistCommands.MoveTracksToIndex(Tracks, pi, insertAt, PlayingIndex)
                        _insertAnchor = insertAt + 1

                        If Context.SourceInfo.Kind = PlaylistKind.NowPlaying Then

                            NowPlayingQueue.InsertTracks(moved, pi.Length, insertAt)

                        Else

                            StatusReporter.NotifyTracksAdded(Context.SourceInfo, droppedTracks, moved, Nothing)

                        End If

                    End If
                Catch ex As Exception

                    ErrorLog.WriteExceptionToLog(ex)

                End Try

            End If

        End Sub


        ''' <summary>
        ''' Outside the grid layout the base result is used; in the grid a point counts only inside
        ''' the text bounds of the hit cell, and the column index is returned, or -1.
        ''' </summary>
        Protected Overrides Function GetItemIndexAt(ByVal pt As Point) As Integer

            Dim rowPanel As Integer

            If ViewMode <> ThumbnailMode.GridAlbumAndTracks Then

                rowPanel = MyBase.GetItemIndexAt(pt)

            Else

                Dim pc As GridRowInfo = GetHitTestInfo(pt)
                If pc.SubItemIndex <> -1 AndAlso Not GetItemTextBounds(pc.ItemIndex * ColumnCount + pc.SubItemIndex).Contains(pt) Then

                    rowPanel = -1
                Else
                    rowPanel = pc.SubItemIndex

                End If

            End If

            Return rowPanel

        End Function

        Public Function GetHitInfoAtCursor() As TagLayoutInfo

            ' Converts the screen pointer position to client coordinates before hit testing.
            Return GetHitInfo(PointToClient(System.Windows.Forms.Control.MousePosition))

        End Function

        ''' <summary>
        ''' Returns Nothing off a cell. Thumbnail mode tests the three footer rectangles, then the
        ''' header rectangles, from slot 2 down to 0, each shifted to the row's position; other
        ''' modes report the column's tag, text and bounds.
        ''' </summary>
        Private Function GetHitInfo(ByVal pt As Point) As TagLayoutInfo

            Dim pc As GridRowInfo = GetHitTestInfo(pt)
            Dim dpctg As TagCode

            If pc.ItemIndex = -1 OrElse pc.SubItemIndex = -1 Then

                Return Nothing

            End If

            If ViewMode = ThumbnailMode.Thumbnail Then

                Dim qi As MediaFile = Items(pc.ItemIndex).Track

                If qi IsNot Nothing Then

                    Dim ri As Rectangle
                    ' Vertical shift that moves template rectangles onto this row: the owner's
                    ' vertical offset plus the row's top.
                    Dim ei As Integer = Owner.GetVerticalOffset() + GetRowBounds(pc.ItemIndex).Top


                    For i As Integer = 2 To 0 Step -1

                        ri = FooterBounds(i)
                        ri.Y = ri.Y + ei

                        If ri.Contains(pt) Then

                            dpctg = Context.GroupTags(i)
                            Return New TagLayoutInfo(dpctg, qi.GetTagValue(dpctg), ri)

                        Else

                            ri = HeaderBounds(i)
                            ri.Y = ri.Y + ei

                            If ri.Contains(pt) Then

                                Dim sp As TagCode = Context.ColumnTags(i)

                                If HasIcon(pc.ItemIndex) Then
                                    ' When the item shows an icon, the header hit area starts
                                    ' ScaleTable(13) further right and is that much narrower.
                                    ri.X = ri.X + DisplayScale.ScaleTable(13)
                                    ri.Width = ri.Width - DisplayScale.ScaleTable(13)
                                End If

                                Return New TagLayoutInfo(sp, qi.GetTagValue(sp), ri)

                            End If

                        End If

                    Next

                End If

                Return Nothing

            End If

            Return New TagLayoutInfo(Owner.TagAt(pc.SubItemIndex), pc.SubItem.GetText(), pc.SubItem.GetBounds())

        End Function

        Protected Function GetTagCodeForColumn(ByVal col As Integer) As TagCode
            Return Owner.TagAt(col)
        End Function
        Protected Function GetTagCodeAtPoint(ByVal pt As Point) As TagCode

            ' Falls back to TagCode.None when the point hits no tag.
            Dim al As TagLayoutInfo = GetHitInfo(pt)
            If al IsNot Nothing Then

                Return al.Code

            End If

            Return TagCode.None

        End Function
        Protected Function GetHitBoundsAt(ByVal pt As Point) As Rectangle

            ' Falls back to Rectangle.Empty when the point hits no tag.
            Dim al As TagLayoutInfo = GetHitInfo(pt)
            If al IsNot Nothing Then

                Return al.Bounds

            End If

            Return Rectangle.Empty

        End Function

        Private Function GetHeaderTagCode(ByVal pcb As Integer) As TagCode

            ' Slot 0 uses AltHeaderTags(1) when HeaderTags(0) is 0, is always shown in the small
            ' album layout, and in sortable views can be hidden by the library or playlist
            ' setting; slots 1 to 6 map straight to HeaderTags and anything else gives None.
            Select Case pcb
                Case 0
                    Dim tag As TagCode = Context.Theme.HeaderTags(0)
                    If tag = 0 Then tag = Context.Theme.AltHeaderTags(1)

                    If ViewMode = ThumbnailMode.SmallAlbumAndTracks Then Return tag

                    If Context.Sortable Then
                        If Not Context.IsNowPlayingOrPlaylist() AndAlso Context.Theme.HideLibraryHeader OrElse Context.IsNowPlayingOrPlaylist() AndAlso Context.Theme.HidePlaylistHeader Then
                            Return TagCode.None
                        End If
                    End If

                    Return tag
                Case 1 To 6 : Return Context.Theme.HeaderTags(pcb)
                Case Else : Return TagCode.None

            End Select

        End Function

        Private Function GetAlbumBounds(ByVal fsIndex As Integer) As Rectangle

            ' Out-of-range rows and rows with no selected index give Rectangle.Empty, which
            ' contains no point, so the album-drop test fails for them.
            If fsIndex >= 0 AndAlso fsIndex < Rows.Length Then

                Dim cg As AlbumRow = Rows(fsIndex)
                Dim pcb As Integer = cg.GetSelectedIndex()

                If pcb <> -1 Then

                    ' The selected item's rectangle is widened to AlbumWidth and stretched to the
                    ' full shadowed client height.
                    Dim r As Rectangle = MyBase.GetItemBounds(pcb)
                    r.Width = AlbumWidth
                    r.Height = ClientSize.Height
                    Return r

                End If

            End If

            Return Rectangle.Empty

        End Function

        ' gets the font to be used for items in the given column
        '--------------------------------------
        Private Function GetColumnFont(ByVal subItem As Integer) As System.Drawing.Font
            Return Context.Theme.ColumnFonts(subItem)
        End Function

        Private Function CanCollapse(ByVal fsind As Integer) As Boolean

            ' Collapsing needs a primary group tag and a group with several ungrouped entries.
            If Context.PrimaryTag <> 0 Then
                Return AlbumGroups(fsind).HasMultipleUngrouped()
            End If

            Return False

        End Function

        Private Function IsAlbumExpanded(ByVal fsind As Integer) As Boolean

            ' Relies on ExpandedAlbums being kept sorted.
            Return ExpandedAlbums.BinarySearch(fsind) >= 0

        End Function

        ''' <summary>
        ''' Gives the text and rectangle of a right-aligned label. A collapse-link row (beyond row
        ''' 2) shows the collapse text, but only when the album on the row above is in
        ''' CollapsedAlbums; otherwise the row AlbumMinRows - 1 after its album start shows a count
        ''' of the album's children.
        ''' </summary>
        Private Function TryGetCollapseLabel(ByVal itemLine As Integer, ByRef rect As Rectangle, ByRef stg As String) As Boolean


            If Rows Is Nothing Then Return False

            Dim fs As Integer

            If itemLine > 2 AndAlso Rows(itemLine).Kind = RowKind.CollapseLink Then

                fs = Rows(itemLine - 1).GetRowIndex()

                If Not CollapsedAlbums.Contains(fs) Then Return False

                stg = Localiser.GetText("Main.msg.Collapse", "Collapse")
                Dim sz As Size = TextRenderer.MeasureText(stg, Fonts.SmallFont)
                Dim wid As Integer = sz.Width
                Dim dw As Integer
                ' The right edge is the client width when columns auto-size, else the summed
                ' column widths capped at the client width; for example columns 200 and 300 with
                ' client width 450 give 450, and a 60 pixel label starts at 450 - 60 -
                ' ScaleTable(4).
                If Owner.AutoSizeColumns Then
                    dw = CType(Me, ScrollHost).ClientSize().Width
                Else
                    dw = 0
                    For i As Integer = 0 To Owner.ColumnHeaders.Length - 1
                        dw += Owner.ColumnHeaders(i).Width
                    Next
                    If dw > CType(Me, ScrollHost).ClientSize().Width Then dw = CType(Me, ScrollHost).ClientSize().Width
                End If

                rect = New Rectangle(dw - wid - DisplayScale.ScaleTable(4), GetRowBounds(itemLine).Top + 1, wid, DisplayScale.SmallLineHeight)
                Return True

            End If

            Dim psg As Integer = Rows(itemLine).GetRowIndex()
            ' Example: AlbumMinRows 4 and an album starting at row 10 put the label on row 13.
            If psg = -1 OrElse itemLine - psg <> AlbumMinRows - 1 Then Return False

            Dim hid As Integer = GetChildCount(psg)
            ' No label when the album has no children to report, including when it is in
            ' CollapsedAlbums.
            If hid <= 0 Then Return False

            stg = TextUtilities.FormatCount(CountKind.MoreTracks, hid)

            Dim sz2 As Size = TextRenderer.MeasureText(stg, Fonts.SmallFont)
            Dim wid2 As Integer = sz2.Width
            Dim dw2 As Integer
            If Owner.AutoSizeColumns Then
                dw2 = CType(Me, ScrollHost).ClientSize().Width
            Else
                dw2 = 0
                For i As Integer = 0 To Owner.ColumnHeaders.Length - 1
                    dw2 += Owner.ColumnHeaders(i).Width
                Next
                If dw2 > CType(Me, ScrollHost).ClientSize().Width Then dw2 = CType(Me, ScrollHost).ClientSize().Width
            End If

            rect = New Rectangle(dw2 - wid2 - DisplayScale.ScaleTable(4), GetRowBounds(itemLine).Top + DisplayScale.ScaleTable(1), wid2, DisplayScale.SmallLineHeight)
            Return True

        End Function


        Private Sub AddChildTracks(ByVal list As IndexedList(Of MediaFile), ByVal key As Integer)

            ' Appends the children stored for key, if any.
            Dim i As Integer = Array.BinarySearch(ChildKeys, key)
            If i >= 0 Then list.AddRange(ChildTracks(i))

        End Sub

        Protected Function GetChildTracks(ByVal fs As Integer) As MediaFile()

            ' An album in CollapsedAlbums reports no children; a key missing from ChildKeys gives
            ' an empty array.
            If CollapsedAlbums.Contains(fs) Then
                Return New MediaFile() {}
            Else
                Dim i As Integer = Array.BinarySearch(ChildKeys, fs)
                Return If(i < 0, New MediaFile() {}, ChildTracks(i))
            End If

        End Function

        Protected Function GetChildCount(ByVal fs As Integer) As Integer

            ' Same rule as GetChildTracks, as a count.
            If CollapsedAlbums.Contains(fs) Then
                Return 0
            Else
                Dim i As Integer = Array.BinarySearch(ChildKeys, fs)
                Return If(i < 0, 0, ChildTracks(i).Length)
            End If

        End Function

        '************************************************************
        Protected Sub ToggleExpand(ByVal fs As Integer)

            ' If the album reports no children, its cell in Cells2 is found, the album is removed
            ' from CollapsedAlbums and later keys shift down by the cell's SpanLength; if no cell
            ' matches, nothing changes. Otherwise later keys shift up by the child count and the
            ' album is added, e.g. 3 children, list {5, 12}, toggle 8 gives {5, 15, 8}. Order does
            ' not matter because lookups use Contains. The view is always rebuilt afterwards.
            Dim pnfe As Integer
            Dim ind As Integer = GetChildCount(fs)

            If ind = 0 Then

                For pnfe = 0 To Cells2.Length - 1

                    If Cells2(pnfe).Row = fs Then

                        CollapsedAlbums.Remove(fs)
                        ind = Cells2(pnfe).SpanLength

                        ' move all down that appear after this
                        For i As Integer = CollapsedAlbums.Count - 1 To 0 Step -1

                            If CollapsedAlbums(i) >= fs Then CollapsedAlbums(i) -= ind

                        Next

                        Exit For

                    End If

                Next

            Else

                If Not ExpandedAlbums.Contains(fs) Then

                    Dim fsc As Integer = 0

                    ' Counts selected rows that belong to this album; at least AlbumMinRows - 1 of
                    ' them marks it as expanded.
                    For Each mmg As Integer In SelectedIndices
                        If Rows(mmg).RowIndex = fs Then fsc += 1
                    Next

                    ' Not of a failed BinarySearch result is the insertion point, so the list
                    ' stays sorted.
                    If fsc >= AlbumMinRows - 1 Then ExpandedAlbums.Insert(Not ExpandedAlbums.BinarySearch(fs), fs)

                End If

                ' move all down that appear after this

                For i As Integer = CollapsedAlbums.Count - 1 To 0 Step -1

                    If CollapsedAlbums(i) >= fs Then CollapsedAlbums(i) += ind

                Next
                CollapsedAlbums.Add(fs)

            End If

            RebuildAndCommit(SaveViewState(True))


        End Sub

        '************************************************************
        Private Sub SelectRowAt(ByVal fs As Integer)

            If CanSelect() Then

                ' Turns a flat cell index into a row by integer division, and only when selection
                ' is allowed.
                Owner.SelectRow(fs \ ColumnCount)

            End If

        End Sub


        Public Function IsSortedByRank() As Boolean

            Dim spnc() As ColumnSort = Owner.SortColumns
            ' True when padding is 0 or rank and there are no sort columns, or the first sort
            ' column is in range, tagged Rank and not descending.
            Return (Context.Padding = 0 OrElse Context.Padding = SortMode.Rank) AndAlso (spnc.Length = 0 OrElse spnc(0).Column < Context.Columns.Length AndAlso Context.Columns(spnc(0).Column).Tag = TagCode.Rank AndAlso spnc(0).Order <> SortOrder.Descending)

        End Function


        ''' <summary>
        ''' Works out PlayingIndex for a track. Nothing clears it; bookmarks match by temp id; an
        ''' ungrouped, rank-sorted now-playing list uses 0 (checkable, non-small layouts), the first
        ''' row that lacks a playable kind (small layout), or the queue's current index when set;
        ''' every other case matches the track itself.
        ''' </summary>
        Private Sub UpdateFocusIndex(ByVal md As MediaFile)

            If md Is Nothing Then

                PlayingIndex = -1

            ElseIf Context.SourceInfo.Kind = PlaylistKind.Bookmarks Then

                PlayingIndex = FindIndexByTempId(md)

            ElseIf Context.SourceInfo.Kind = PlaylistKind.NowPlaying AndAlso Not HasGroups AndAlso IsSortedByRank() Then


                If Context.Checkable Then

                    If RowCount = 0 Then
                        PlayingIndex = -1
                    ElseIf ViewMode <> ThumbnailMode.SmallAlbumAndTracks Then
                        PlayingIndex = 0
                    Else

                        PlayingIndex = 0
                        While PlayingIndex < RowCount AndAlso (Rows(PlayingIndex).HasPlayableKind())
                            PlayingIndex += 1
                        End While

                    End If

                Else

                    If NowPlayingQueue.GetCurrentIndex() = -1 Then
                        PlayingIndex = FindMatchingIndex(md)
                    Else
                        PlayingIndex = FindIndexById(NowPlayingQueue.GetCurrentIndex())
                    End If

                End If

            Else
                PlayingIndex = FindMatchingIndex(md)
            End If

        End Sub

        Private Sub CommitFocusSelection()
            ' Applies the pending index once and resets it to -1, so later selection changes do
            ' not select it again.
            If PlayingIndex <> -1 Then
                Owner.SelectRow(PlayingIndex)
                PlayingIndex = -1
            End If
        End Sub
        Private Sub OnSelectionChanged(ByVal fs As MediaFile)

            CommitFocusSelection()

        End Sub
        Private Sub OnFocusedItemChanged(ByVal ntodPrev As PlayState, ByVal ntodNew As PlayState)

            ' PlayingIndex times ColumnCount is divided back by SelectRowAt, so row 3 with
            ' ColumnCount 4 becomes 12 and then row 3 again.
            If PlayingIndex <> -1 Then
                ' Unlike CommitFocusSelection, this keeps PlayingIndex and passes it on converted
                ' to a flat cell index.
                SelectRowAt(PlayingIndex * ColumnCount)
            End If

        End Sub


#End Region

    End Class

End Class
