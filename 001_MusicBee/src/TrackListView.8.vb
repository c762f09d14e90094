' Turns mouse input on the nested album/track grid into tag edits, filter commands, selection
' changes, group expand/collapse and playback. ProcessMouseAction is the central dispatcher: it
' resolves the hit row and tag, then checks tick cells, middle-click filters, grid-view cells,
' list rating cells and finally the behaviour of the current context style. In the grid album view
' an item is a flat index row * ColumnsPerRow + column, which ItemBounds, GetIndexAtPoint,
' GetTrackByIndex and SelectRangeWithKeys all decode with \ and Mod. CellIndex maps a cell to a
' position in Tracks, or to -1 for an empty cell. Selection and SelectedGroups are shared state:
' ClearSelection empties both, and whole-album selections add an expandable album's group to
' SelectedGroups after ApplySelectionModifiers has run.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Class TrackListView
  Inherits GridControlBase
  Implements IGridSource

#Region "Child Classes"
  Protected Partial Class AlbumTrackGrid
    Inherits GridControlBase.ListItemBase

#Region "Variables"

    ''' <summary>
    ''' Tag used as the filter when a folder title box row is middle-clicked in the grid album view.
    ''' </summary>
    Protected FolderTag As MusicBee.Media.TagCode
    ''' <summary>
    ''' GetAlbumItem searches this many rows, plus two more, past a given row for the first row of
    ''' tracks.
    ''' </summary>
    Protected AlbumHeaderRows As Integer

    ''' <summary>
    ''' Group row indices of expandable albums that were selected as a whole; ClearSelection empties
    ''' this together with Selection.
    ''' </summary>
    Protected ReadOnly SelectedGroups As List(Of Integer)
    ''' <summary>
    ''' One entry per row in the TrackDetail style, holding a group's tracks and expanded state;
    ''' child rows of an expanded group get empty placeholder entries.
    ''' </summary>
    Protected ReadOnly DetailGroups As List(Of AlbumGroup)

    ''' <summary>
    ''' Gates expand toggling through ClickBounds, and whether a whole-album selection records its
    ''' group in SelectedGroups.
    ''' </summary>
    Protected ExpandEnabled As Boolean
    ''' <summary>
    ''' Horizontal origin of the grid cells; every cell and text rectangle calculation starts from
    ''' here.
    ''' </summary>
    Protected LeftMargin As Integer

    ''' <summary>
    ''' Menu shown on right-click by OnMouseClick; when it is Nothing, RefreshRenderer is called
    ''' first and the menu is shown only if it is set afterwards.
    ''' </summary>
    Protected Shadows ContextMenu As PlacedContextMenu

#End Region

#Region "Protected Overridden"
    ''' <summary>
    ''' Returns True when the click was consumed. The order of the checks matters, because each
    ''' branch returns early: tick cells first, then middle-click filters on list columns, grid-view
    ''' cells, rating and love/ban cells in list views, and finally the per-style handling in the
    ''' Select Case.
    ''' </summary>
    Protected Overrides Function ProcessMouseAction(e As System.Windows.Forms.MouseEventArgs) As Boolean
      Dim row As Integer
      Dim handled As Boolean
      Dim count As Integer
      Dim clickedTag As MusicBee.Media.TagCode
      Dim hit As GridRowInfo = Me.GetHitTestInfo(e.Location)
      row = hit.Row
      clickedTag = Me.GetTagCodeAtPoint(e.Location)
      ' A click below the last row or outside the grid is never handled.
      If row = -1 Then
        handled = False
        Return handled
      End If
      ' The tick cell flips the ticked-off flag, syncs the cue fields and repaints only that cell.
      ' Non-left buttons on it return unhandled at once.
      If clickedTag = MusicBee.Media.TagCode.FileTickedFlag AndAlso Me.Items(row).IsValid() Then
        If e.Button <> MouseButtons.Left Then
          handled = False
          Return handled
        End If
        Dim tickedFile As MediaFile = Me.Items(row).Track
        tickedFile.SetTickedOff(Not tickedFile.IsTickedOff())
        TrackLibrary.SyncCueFields(tickedFile)
        Me.Invalidate(Me.GetCellBounds(row, hit.Column))
        handled = True
        Return handled
      End If
      ' Middle-click on a tag column of a track row filters by that column's tag. Columns below
      ' the header row count are excluded.
      If e.Button = MouseButtons.Middle AndAlso Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks AndAlso hit.Column >= Me.Owner.ComputeHeaderRowCount() AndAlso Me.Items(row).IsValid() Then
        Me.ApplyFilter(Me.Items(row).Track, clickedTag)
        handled = True
        Return handled
      End If
      If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
        Dim gridRow As AlbumRow = Me.Rows(row)
        If e.Button = MouseButtons.Left OrElse e.Button = MouseButtons.Right Then
          Dim albumBounds As Rectangle = Me.GetAlbumBounds(row)
          ' In the grid view, a click on the album area or on a folder/album title box selects
          ' every track of that album.
          If albumBounds.Contains(e.Location) OrElse gridRow.Kind = RowKind.FolderTitleBox OrElse gridRow.Kind = RowKind.AlbumTitleBox Then
            Me.SelectAlbumTracks(gridRow)
            handled = True
            Return handled
          End If
          If hit.Column <> -1 AndAlso e.Button = MouseButtons.Left Then
            ' Flat cell index; for example, with ColumnsPerRow = 4, row 2 and column 1 give 9.
            Dim cellItemIndex As Integer = row * Me.ColumnsPerRow + hit.Column
            If Me.HoverEnabled AndAlso e.Button = MouseButtons.Left Then
              Dim ratingBounds As Rectangle = Me.GetRatingBounds(cellItemIndex)
              If ratingBounds.Contains(e.Location) Then
                Dim loveFile As MediaFile = Me.GetTrackByIndex(cellItemIndex)
                If loveFile IsNot Nothing Then
                  ' Ban is toggled when the track is already banned ("B"), or when it has no
                  ' love/ban value and Shift is held; otherwise love is toggled. AndAlso binds
                  ' tighter than OrElse here.
                  Program.CommandRouter.ExecuteCommand(If(loveFile.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan) = "B" OrElse Not loveFile.HasTagValue(MusicBee.Media.TagCode.RatingLoveBan) AndAlso Control.ModifierKeys = Keys.Shift, MusicBee.ApplicationCommand.RatingSelectedFilesToggleBan, MusicBee.ApplicationCommand.RatingSelectedFilesToggleLove), Nothing, New MediaFile() {loveFile})
                  handled = True
                  Return handled
                End If
              End If
            End If
            ' A rating can only be edited on a cell that is already selected; the star area is
            ' inflated by 3 scaled units on each side.
            If Me.CanDropOnTrack AndAlso Me.Selection.Contains(cellItemIndex) Then
              Dim ratingArea As Rectangle = Rectangle.Inflate(Me.GetRatingRect(cellItemIndex), DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(3))
              If ratingArea.Contains(e.Location) Then
                Dim ratedFile As MediaFile = Me.GetTrackByIndex(cellItemIndex)
                If ratedFile IsNot Nothing Then
                  ' Mouse-move processing runs before AnimationProgress is read below;
                  ' right-clicks get only this and are still reported as handled.
                  Me.OnMouseMove(e)
                  If e.Button = MouseButtons.Left Then
                    ' A negative progress clears the rating (-1); otherwise progress is scaled by
                    ' 20, so a progress of 2.5 stores 50.
                    TrackLibrary.SetRating(ratedFile, If(Me.AnimationProgress < 0, -1, CInt(Me.AnimationProgress * 20)))
                    Program.UpdateTracks(New MediaFile() {ratedFile}, MusicBee.Media.TagCode.Rating, False)
                  End If
                  handled = True
                  Return handled
                End If
              End If
            End If
          End If
        ElseIf e.Button = MouseButtons.Middle Then
          If gridRow.Kind = RowKind.FolderTitleBox Then
            Me.ApplyFilter(Me.GetAlbumItem(row), Me.FolderTag)
            handled = True
            Return handled
          ElseIf gridRow.Kind = RowKind.AlbumTitleBox Then
            ' The title box's tracks start on the next row, so its first cell index is (row + 1) *
            ' ColumnsPerRow.
            Dim titleFile As MediaFile = Me.GetTrackByIndex((row + 1) * Me.ColumnsPerRow)
            If titleFile IsNot Nothing Then
              ' Lays out up to four title tags the way they are drawn: empty values or unset slots
              ' (tag 0) take no space, shown values are separated by 3 scaled units, and each hit
              ' box is as wide as the measured text plus 1 unit. A click inside a box filters by
              ' that box's tag.
              Dim textStart As Integer = Me.LeftMargin + AlbumTrackGrid.BorderWidth + DisplayScale.ScaleTable(2)
              Dim shownCount As Integer = 0
              For tagIndex As Integer = 0 To 3
                Dim titleTag As MusicBee.Media.TagCode = Me.Context.Theme.TitleTags(tagIndex)
                If titleTag <> CType(0, MusicBee.Media.TagCode) Then
                  Dim tagText As String = titleFile.GetTagValue(titleTag)
                  If tagText.Length > 0 Then
                    If shownCount > 0 Then
                      textStart += DisplayScale.ScaleTable(3)
                    End If
                    shownCount += 1
                    Dim textOrigin As Integer = textStart
                    Dim textSize As Size = TextRenderHelper.MeasureText(tagText, Fonts.SmallerFont)
                    Dim textEnd As Integer = textOrigin + (textSize.Width + DisplayScale.ScaleTable(1))
                    Dim tagBounds As Rectangle = Me.GetRowBounds(row)
                    tagBounds.X = textStart
                    tagBounds.Width = textEnd - textStart
                    tagBounds.Height = DisplayScale.LargeLineHeight + DisplayScale.ScaleTable(3)
                    If tagBounds.Contains(e.Location) Then
                      Me.ApplyFilter(titleFile, titleTag)
                      handled = True
                      Return handled
                    End If
                    textStart = textEnd
                  End If
                End If
              Next
            End If
          Else
            ' Any other grid row filters on Title, using the text shown in the clicked cell.
            Dim cellItemIndex As Integer = row * Me.ColumnsPerRow + hit.Column
            If Me.IsValidIndex(cellItemIndex) Then
              Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.GeneralSetFilter, New Object() {MusicBee.Media.TagCode.Title, Me.GetCellText(row, hit.Column)}, Nothing)
              handled = True
              Return handled
            End If
          End If
        End If
      ElseIf Me.Items(row).IsValid() Then
        Dim rowFile As MediaFile = Me.Items(row).Track
        ' List views, rating-type column: acts only on selected rows. Rating itself goes through
        ' TrackLibrary.SetRating; other rating-type tags are written as text with a change record,
        ' which is skipped for cue-backed files, and an empty string clears the value.
        If TagCache.GetDataType(clickedTag) = MusicBee.DataType.Rating Then
          If Me.Selection.Contains(row) Then
            Me.OnMouseMove(e)
            If e.Button = MouseButtons.Left Then
              If clickedTag = MusicBee.Media.TagCode.Rating Then
                TrackLibrary.SetRating(rowFile, If(Me.AnimationProgress < 0, -1, CInt(Me.AnimationProgress * 20)))
              ElseIf Not rowFile.IsCueBacked() Then
                Dim changeRecord As New TagChangeRecord(rowFile, New TrackSelection(TagCache.GetTagName(clickedTag)))
                rowFile.SetTagValue(clickedTag, If(Me.AnimationProgress < 0, "", CInt(Me.AnimationProgress * 20).ToString()))
                changeRecord._changedTags = New MusicBee.Media.TagCode() {clickedTag}
                TrackLibrary.QueueTagWrite(changeRecord)
              End If
              Program.UpdateTracks(New MediaFile() {rowFile}, clickedTag, False)
            End If
          End If
        ElseIf clickedTag = MusicBee.Media.TagCode.RatingLoveBan AndAlso e.Button = MouseButtons.Left AndAlso Me.Selection.Contains(row) Then
          Dim loveCommand As MusicBee.ApplicationCommand
          If rowFile.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan) = "B" OrElse Not rowFile.HasTagValue(MusicBee.Media.TagCode.RatingLoveBan) AndAlso Control.ModifierKeys = Keys.Shift Then
            loveCommand = MusicBee.ApplicationCommand.RatingSelectedFilesToggleBan
          Else
            loveCommand = MusicBee.ApplicationCommand.RatingSelectedFilesToggleLove
          End If
          Program.CommandRouter.ExecuteCommand(loveCommand, Nothing, New MediaFile() {rowFile})
        End If
      End If
      ' Second stage, reached only when no branch above returned; handling depends on the context
      ' style, not on ViewMode.
      Select Case Me.Context.Style
        Case ThumbnailMode.SmallAlbumAndTracks, ThumbnailMode.LargeAlbumAndTracks
          Dim albumRow As AlbumRow = Me.Rows(row)
          ' Expand toggle: an AlbumTracksEnd row belongs to the group above it, so the row before
          ' it supplies the group index.
          If Me.ExpandEnabled AndAlso Me.ClickBounds.Contains(e.Location) Then
            If albumRow.Kind = RowKind.AlbumTracksEnd Then
              albumRow = Me.Rows(row - 1)
            End If
            Me.ToggleExpand(albumRow.RowIndex)
            handled = True
            Return handled
          End If
          ' Large album view, column 0: the artwork rectangle is moved down by the artwork row's
          ' distance from the top of the view, (selected index - scroll Y) * RowHeight, before the
          ' hit test.
          If hit.Column = 0 AndAlso Me.ViewMode = ThumbnailMode.LargeAlbumAndTracks AndAlso albumRow.Kind <> RowKind.AlbumTracksEnd AndAlso albumRow.Kind <> RowKind.AlbumArtBox AndAlso albumRow.GetSelectedIndex() <> -1 Then
            Dim artworkBounds As Rectangle = Me.GetArtworkBounds(albumRow.GetSelectedIndex())
            artworkBounds.Y += (albumRow.GetSelectedIndex() - Me.ScrollOffset.Y) * Me.RowHeight
            If artworkBounds.Contains(e.Location) Then
              If e.Button = MouseButtons.Left OrElse e.Button = MouseButtons.Right Then
                Me.SelectAlbumTracks(albumRow)
                handled = True
                Return handled
              End If
            End If
          End If
          ' Group heading with no active hover tag: a middle-click filters by the first header tag
          ' using the group's first track, and any other button selects the group.
          If albumRow.HasPlayableKind() AndAlso Me.ActiveTag = CType(0, MusicBee.Media.TagCode) Then
            If e.Button = MouseButtons.Middle Then
              clickedTag = Me.Context.Theme.HeaderTags(0)
              If clickedTag <> CType(0, MusicBee.Media.TagCode) Then
                ' Steps from the heading to the first track row: two rows from an end row and one
                ' otherwise, one more past an album header box, and in the grid view on to the
                ' next FolderTracks row.
                If Me.Rows(row).Kind = RowKind.AlbumTracksEnd Then
                  row += 2
                Else
                  row += 1
                End If
                If Me.Rows(row).Kind = RowKind.AlbumHeaderBox Then
                  row += 1
                End If
                Dim filterFile As MediaFile
                If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                  Do While Me.Rows(row).Kind <> RowKind.FolderTracks
                    row += 1
                  Loop
                  filterFile = Me.Tracks(Me.CellIndex(row, 0))
                Else
                  filterFile = Me.Items(row).Track
                End If
                Me.ApplyFilter(filterFile, clickedTag)
              End If
            Else
              ' Skips the heading rows, then collects rows until the next heading. A heading that
              ' is not an album header lets AlbumHeaderBox rows pass, so it spans several albums.
              ' An album header stops at any heading and also when the group index changes.
              Dim isAlbumHeader As Boolean = albumRow.Kind = RowKind.AlbumHeaderBox
              Dim groupRowIndex As Integer = albumRow.GetRowIndex()
              Do While Me.Rows(row).HasPlayableKind()
                row += 1
              Loop
              Dim selectedIndices As New List(Of Integer)
              Dim expandedGroups As New List(Of Integer)
              Dim lastGroup As Integer = -1
              Do While row < Me.Rows.Length
                Dim currentRow As AlbumRow = Me.Rows(row)
                If currentRow.HasPlayableKind() AndAlso (isAlbumHeader OrElse currentRow.Kind <> RowKind.AlbumHeaderBox) OrElse isAlbumHeader AndAlso currentRow.GetRowIndex() <> groupRowIndex Then
                  Exit Do
                End If
                If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                  If currentRow.Kind = RowKind.FolderTracks Then
                    For column As Integer = 0 To Me.ColumnCount - 1
                      If Me.CellIndex(row, column) <> -1 Then
                        selectedIndices.Add(row * Me.ColumnsPerRow + column)
                      End If
                    Next
                  End If
                ElseIf Me.Items(row).IsValid() Then
                  ' Whenever the group index changes, the group just finished is recorded if
                  ' expansion is on and it has children; the final group is checked after the
                  ' loop.
                  If currentRow.RowIndex <> lastGroup Then
                    If Me.ExpandEnabled AndAlso Me.GetChildCount(lastGroup) > 0 Then
                      expandedGroups.Add(lastGroup)
                    End If
                    lastGroup = currentRow.RowIndex
                  End If
                  selectedIndices.Add(row)
                End If
                row += 1
              Loop
              If Me.ExpandEnabled AndAlso Me.GetChildCount(lastGroup) > 0 Then
                expandedGroups.Add(lastGroup)
              End If
              ' The selection modifiers must run before the groups are added and before the owner
              ' raises the selection-changed event.
              Me.ApplySelectionModifiers(selectedIndices)
              Me.SelectedGroups.AddRange(expandedGroups)
              Me.Owner.RaiseSelectionChanged(New ActionEventArgs())
            End If
            handled = True
            Return handled
          End If
          ' With an active hover tag, the click area is HoverBounds inflated by 3 scaled units
          ' horizontally and 1 vertically; buttons other than left and middle leave the Select
          ' unhandled.
          If Me.ActiveTag <> CType(0, MusicBee.Media.TagCode) Then
            Dim hoverArea As Rectangle = Rectangle.Inflate(Me.HoverBounds, DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(1))
            If hoverArea.Contains(e.Location) Then
              If e.Button <> MouseButtons.Left AndAlso e.Button <> MouseButtons.Middle Then
                Exit Select
              End If
              ' Left-click on a rating-type hover tag selects the album, reads a rating from the
              ' click position relative to the hover origin (shifted 1 unit left) and scales it by
              ' 20. It writes that value into Clone() results queued as one "Set Rating" batch,
              ' then refreshes the original files.
              If e.Button = MouseButtons.Left AndAlso TagCache.GetDataType(Me.ActiveTag) = MusicBee.DataType.Rating Then
                Me.SelectAlbumTracks(Me.Rows(row))
                Dim selectedFiles As List(Of MediaFile) = Me.GetSelectedTracks()
                If selectedFiles.Count > 0 Then
                  Dim ratingOrigin As Point = Me.HoverBounds.Location
                  ratingOrigin.X -= DisplayScale.ScaleTable(1)
                  Dim newRating As Integer = CInt(RatingControl.GetRatingAtPoint(ratingOrigin, e.Location, selectedFiles(0).HasTagValue(Me.ActiveTag)) * 20)
                  Dim changes(selectedFiles.Count - 1) As TagChangeRecord
                  Dim ratingSelection As New TrackSelection("Set Rating")
                  For fileIndex As Integer = 0 To selectedFiles.Count - 1
                    Dim fileCopy As MediaFile = selectedFiles(fileIndex).Clone()
                    changes(fileIndex) = New TagChangeRecord(fileCopy, ratingSelection)
                    fileCopy.SetTagValue(Me.ActiveTag, If(newRating < 0, "", newRating.ToString()))
                  Next
                  TrackLibrary.QueueTagWrites(changes)
                  Program.UpdateTracks(selectedFiles, Me.ActiveTag, False)
                End If
              Else
                ' Any other click on the hover area filters by the active tag, using the row's
                ' selected item.
                Me.ApplyFilter(Me.Items(albumRow.GetSelectedIndex()).Track, Me.ActiveTag)
              End If
              handled = True
              Return handled
            End If
          End If
          ' The small and grid album views stop here; what follows applies to the large album
          ' view.
          If Me.ViewMode = ThumbnailMode.SmallAlbumAndTracks OrElse Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
            handled = False
            Return handled
          End If
          ' A click in column 1 with auto-collapse on clears the selection, except on a collapsed
          ' album in compact mode when a collapse threshold is set.
          If hit.Column = 1 AndAlso Me.Context.Theme.AutoCollapse Then
            If Me.Context.Theme.CollapseThreshold > 0 AndAlso Me.CompactMode AndAlso albumRow.IsCollapsed() Then
              handled = False
              Return handled
            End If
            Me.ClearSelection()
            Me.Invalidate()
            Me.OnSelectionChanged()
            handled = True
            Return handled
          End If
        Case ThumbnailMode.Thumbnail
          handled = False
          Return handled
        ' TrackDetail: a click within the leftmost BaseUnit pixels of a row, when a primary tag
        ' groups the rows, toggles that row's group. Entries without tracks are ignored.
        Case ThumbnailMode.TrackDetail
          If Me.Context.PrimaryTag <> CType(0, MusicBee.Media.TagCode) AndAlso e.X < DisplayScale.BaseUnit Then
            Dim group As AlbumGroup = Me.DetailGroups(row)
            If group.Tracks Is Nothing Then
              Exit Select
            End If
            ' The entry is replaced by one with the opposite expanded state; count is the number
            ' of child rows besides the group's first track, and a single-track group changes
            ' nothing else.
            Me.DetailGroups(row) = New AlbumGroup(group.Tracks, Not group.Expanded)
            count = group.Tracks.Count - 1
            If count <> 0 Then
              ' Collapse: removes the child entries and shifts the later items up by count,
              ' renumbering them. Items with Index -1 keep -1. For example, with row 3 and count
              ' 2, item 6 becomes item 4.
              If group.Expanded Then
                Me.DetailGroups.RemoveRange(row + 1, count)
                For itemIndex As Integer = row + 1 + count To Me.Items.Length - 1
                  Dim movedItem As TrackRow = Me.Items(itemIndex)
                  Me.Items(itemIndex - count) = New TrackRow(If(movedItem.Index = -1, -1, itemIndex - count), movedItem.Track)
                Next
                Array.Resize(Me.Items, Me.Items.Length - count)
                Me.RemoveRows(count)
                Me.UpdateFocusIndex(PlaybackService.GetCurrentFile())
                Me.Owner.UpdateStatusBar()
                Me.Invalidate()
              Else
                ' Expand: inserts count placeholder groups and grows Items. It shifts the later
                ' items down, starting from the end so nothing is overwritten, then fills the gap
                ' with tracks 1..count of the group.
                Dim placeholders As New List(Of AlbumGroup)
                For placeholderIndex As Integer = 1 To count
                  placeholders.Add(New AlbumGroup())
                Next
                Me.DetailGroups.InsertRange(row + 1, placeholders)
                Array.Resize(Me.Items, Me.Items.Length + count)
                For itemIndex As Integer = Me.Items.Length - 1 To row + 1 + count Step -1
                  Dim movedItem As TrackRow = Me.Items(itemIndex - count)
                  Me.Items(itemIndex) = New TrackRow(If(movedItem.Index = -1, -1, itemIndex), movedItem.Track)
                Next
                For childIndex As Integer = 1 To count
                  Me.Items(row + childIndex) = New TrackRow(row + childIndex, group.Tracks(childIndex))
                Next
                Me.InsertRows(count)
                Dim visibleRows As Integer = Me.GetVisibleRowCount()
                ' Scrolls so the focused row stays visible after the insert. For example, focus
                ' 20, top 10, count 5 and 12 visible rows give 15 >= 12, so the top row becomes 20
                ' + 5 + 1 - 12 = 14.
                If Me.GetFocusIndex() - Me.GetTopIndex() + count >= visibleRows Then
                  Me.SetTopIndex(Me.GetFocusIndex() + count + 1 - visibleRows)
                End If
                Me.UpdateFocusIndex(PlaybackService.GetCurrentFile())
                Me.Owner.UpdateStatusBar()
                Me.Invalidate()
              End If
            End If
            handled = True
            Return handled
          End If
          If Me.Context.SecondaryTag = CType(0, MusicBee.Media.TagCode) Then
            handled = False
            Return handled
          End If
          ' Only rows whose item is not a valid index, meaning secondary-tag headings, are handled
          ' below; track rows fall through unhandled.
          If Me.IsValidIndex(row) Then
            handled = False
            Return handled
          End If
          ' Middle-click filters by the secondary tag of the first track under the heading; other
          ' buttons select the contiguous run of valid items that follows it.
          If e.Button = MouseButtons.Middle Then
            Me.ApplyFilter(Me.Items(row + 1).Track, Me.Context.SecondaryTag)
          Else
            Dim groupIndices As New List(Of Integer)
            row += 1
            Do While row < Me.Items.Length
              If Not Me.Items(row).IsValid() Then
                Exit Do
              End If
              groupIndices.Add(row)
              row += 1
            Loop
            Me.ApplySelectionModifiers(groupIndices)
            Me.Owner.RaiseSelectionChanged(New ActionEventArgs())
          End If
          handled = True
          Return handled
      End Select
      handled = False
      Return handled
    End Function

#End Region

#Region "Protected"

    ''' <summary>
    ''' Does nothing for Nothing; otherwise sends a filter command built from the tag and the file's
    ''' display value for it.
    ''' </summary>
    Private Sub ApplyFilter(file As MediaFile, filterTag As MusicBee.Media.TagCode)
      If file Is Nothing Then
        Return
      End If
      Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.GeneralSetFilter, New Object() {filterTag, file.GetDisplayValue(filterTag)}, Nothing)
    End Sub

    Protected Overrides Sub OnMouseClick(e As System.Windows.Forms.MouseEventArgs)
      MyBase.OnMouseClick(e)
      If e.Button = MouseButtons.Right Then
        If Me.ContextMenu Is Nothing Then
          Me.RefreshRenderer()
        End If
        If Me.ContextMenu IsNot Nothing Then
          Me.ContextMenu.Show(Me, e.Location)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Alt+double-click queues the selection to play next. In the now-playing list without groups,
    ''' playback jumps to the focused position; otherwise the selection is played, possibly widened
    ''' first.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(e As System.Windows.Forms.MouseEventArgs)
      MyBase.OnMouseDoubleClick(e)
      Dim queueNext As Boolean = (Control.ModifierKeys And Keys.Alt) = Keys.Alt
      StatusReporter.SetStatus("")
      Dim selectedFiles As IndexedList(Of MediaFile) = Me.GetSelectedTracks()
      If selectedFiles.Count = 0 OrElse Not DragDropUtil.CanPlay(selectedFiles(0), True) Then
        Return
      End If
      If Me.Context.SourceInfo.Kind = PlaylistKind.NowPlaying AndAlso Not Me.HasGroups Then
        Me.CommitFocusSelection()
        Dim playIndex As Integer
        If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
          ' Decodes the flat focus index back into a grid cell, so that CellIndex gives the
          ' position in the playing list.
          Dim focusRow As Integer = Me.GetFocusIndex() \ Me.ColumnsPerRow
          Dim focusColumn As Integer = Me.GetFocusIndex() Mod Me.ColumnsPerRow
          playIndex = Me.CellIndex(focusRow, focusColumn)
        Else
          playIndex = Me.Items(Me.GetFocusIndex()).Index
        End If
        NowPlayingQueue.PlayAtIndex(playIndex, Me.Context.Checkable)
      ElseIf queueNext Then
        NowPlayingQueue.QueueNextTracks(selectedFiles, False)
      Else
        ' The expansion rule depends on whether playback is currently running.
        Dim action As QueueAction = If(PlaybackService.State = PlayState.Playing, AppSettings.NowPlayingSettings.WhenPlayingAction, AppSettings.NowPlayingSettings.WhenStoppedAction)
        Dim hit As GridRowInfo = Me.GetHitTestInfo(e.Location)
        ' The selection is replaced by all visible tracks (smart playlists) or by ResolveTracks
        ' unless three things hold at once: the double-click was on album art, the action is
        ' Default, and CoversPlayDefaultsOff is set. In that case the plain selection is played.
        If (Me.ViewMode <> ThumbnailMode.LargeAlbumAndTracks OrElse hit.Column <> 0 OrElse hit.Row = -1 OrElse Me.Rows(hit.Row).GetSelectedIndex() = -1) AndAlso (Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks OrElse Not Me.GetAlbumBounds(hit.Row).Contains(e.Location)) OrElse action <> QueueAction.Default OrElse Not AppSettings.NowPlayingSettings.CoversPlayDefaultsOff Then
          If TypeOf AppState.AppHost.GetPlaylist(Me.Context.SourceInfo.Key) Is SmartPlaylist Then
            selectedFiles = Me.GetVisibleTracks()
          Else
            selectedFiles = Me.ResolveTracks(action, selectedFiles)
          End If
        End If
        NowPlayingQueue.PlayTracks(selectedFiles, Me.Context.SourceInfo)
      End If
    End Sub

    ''' <summary>
    ''' Grid view: for example, with ColumnsPerRow = 4, index 9 is row 2 and column 1, so X =
    ''' LeftMargin + CellWidth + BorderWidth. The width leaves a gap of BorderWidth minus 5 scaled
    ''' units.
    ''' </summary>
    Protected Overrides ReadOnly Property ItemBounds(index As Integer) As Rectangle
      Get
        If Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
          Return MyBase.ItemBounds(index)
        End If
        Dim bounds As Rectangle = MyBase.ItemBounds(index \ Me.ColumnsPerRow)
        bounds.X = Me.LeftMargin + Me.CellWidth * (index Mod Me.ColumnsPerRow) + AlbumTrackGrid.BorderWidth
        bounds.Width = Me.CellWidth - (AlbumTrackGrid.BorderWidth - DisplayScale.ScaleTable(5))
        Return bounds
      End Get
    End Property

    ''' <summary>
    ''' Applies the grid decoding with no view-mode check. The text starts after the border, padding
    ''' and count column, ends ColumnGap2 before the cell edge, and is narrowed further for a rated
    ''' track so it does not overlap the stars.
    ''' </summary>
    Protected Overrides ReadOnly Property GetItemTextBounds(index As Integer) As Rectangle
      Get
        Dim bounds As Rectangle = MyBase.ItemBounds(index \ Me.ColumnsPerRow)
        Dim textOffset As Integer = AlbumTrackGrid.BorderWidth + Me.ExtraPadding + AlbumTrackGrid.CountWidth
        bounds.X = Me.LeftMargin + Me.CellWidth * (index Mod Me.ColumnsPerRow) + textOffset
        bounds.Width = Me.CellWidth - textOffset - AlbumTrackGrid.ColumnGap2
        If Me.RatingColumnWidth > 0 Then
          Dim file As MediaFile = Me.GetTrackByIndex(index)
          If file IsNot Nothing AndAlso file.GetRating() <> -1 Then
            bounds.Width -= Me.RatingColumnWidth + DisplayScale.ScaleTable(10)
          End If
        End If
        Return bounds
      End Get
    End Property

    ''' <summary>
    ''' Grid view: row = top index + Y \ RowHeight; for example, top 5, RowHeight 20 and Y 45 give
    ''' row 7. Each column's hit box excludes BorderWidth, so points in the gaps between cells
    ''' return -1.
    ''' </summary>
    Public Overrides Function GetIndexAtPoint(location As System.Drawing.Point) As Integer
      If Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
        Return MyBase.GetIndexAtPoint(location)
      End If
      Dim row As Integer = Me.GetTopIndex() + location.Y \ Me.RowHeight
      If row < 0 OrElse row >= Me.RowCount Then
        Return -1
      Else
        Dim cellX As Integer = Me.LeftMargin + AlbumTrackGrid.BorderWidth
        For column As Integer = 0 To Me.ColumnCount - 1
          Dim cellBounds As Rectangle = Me.GetRowBounds(row)
          cellBounds.X = cellX
          cellBounds.Width = Me.CellWidth - AlbumTrackGrid.BorderWidth
          If cellBounds.Contains(location) Then
            Return row * Me.ColumnsPerRow + column
          End If
          cellX += Me.CellWidth
        Next
        Return -1
      End If
    End Function

    ''' <summary>
    ''' In the grid view, a point that hits no cell maps to index 0.
    ''' </summary>
    Public Overrides Function GetNearestIndex(location As System.Drawing.Point) As Integer
      If Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
        Return MyBase.GetNearestIndex(location)
      Else
        Dim index As Integer = Me.GetIndexAtPoint(location)
        If index < 0 Then
          Return 0
        Else
          Return index
        End If
      End If
    End Function

    ''' <summary>
    ''' The row's selected index addresses Items in list views but a grid row in the grid view.
    ''' </summary>
    Private Function GetTrackForRow(albumRow As AlbumRow) As MediaFile
      If Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
        Return Me.Items(albumRow.GetSelectedIndex()).Track
      Else
        Return Me.GetAlbumItem(albumRow.GetSelectedIndex())
      End If
    End Function

    ''' <summary>
    ''' Returns the first track, in column 0, of the first FolderTracks row within AlbumHeaderRows +
    ''' 2 rows from rowIndex, or Nothing when there are no rows or no such row.
    ''' </summary>
    Private Function GetAlbumItem(rowIndex As Integer) As MediaFile
      If Me.HasRows Then
        For offset As Integer = 0 To Me.AlbumHeaderRows + 1
          If Me.Rows(rowIndex + offset).Kind = RowKind.FolderTracks Then
            Return Me.Tracks(Me.CellIndex(rowIndex + offset, 0))
          End If
        Next
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for a negative index, a row or column outside CellIndex, or an empty cell
    ''' (-1) or out-of-range track position.
    ''' </summary>
    Private Function GetTrackByIndex(index As Integer) As MediaFile
      If index >= 0 Then
        Dim row As Integer = index \ Me.ColumnsPerRow
        Dim column As Integer = index Mod Me.ColumnsPerRow
        If row <= Me.CellIndex.GetUpperBound(0) AndAlso column < Me.ColumnCount Then
          Dim trackIndex As Integer = Me.CellIndex(row, column)
          If trackIndex >= 0 AndAlso trackIndex < Me.Tracks.Length Then
            Return Me.Tracks(trackIndex)
          End If
        End If
      End If
      Return Nothing
    End Function

    Protected Overrides Sub ClearSelection()
      Me.Selection.Clear()
      Me.SelectedGroups.Clear()
    End Sub

    ''' <summary>
    ''' Grid view: the range is filled column by column within each group, top to bottom and then
    ''' the next column, moving to the next group after the last column. The two endpoints are
    ''' ordered by group, then by column, then by row.
    ''' </summary>
    Protected Overrides Function SelectRangeWithKeys(fromIndex As Integer, toIndex As Integer, modifiers As Keys) As Boolean
      If Me.ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
        Return MyBase.SelectRangeWithKeys(fromIndex, toIndex, modifiers)
      End If
      Dim changed As Boolean = False
      Dim fromGroup As Integer = Me.CountDataRowsBefore(fromIndex)
      Dim fromColumn As Integer = fromIndex Mod Me.ColumnsPerRow
      Dim fromRow As Integer = fromIndex \ Me.ColumnsPerRow
      Dim toGroup As Integer = Me.CountDataRowsBefore(toIndex)
      Dim toColumn As Integer = toIndex Mod Me.ColumnsPerRow
      Dim toRow As Integer = toIndex \ Me.ColumnsPerRow
      Dim column As Integer
      Dim lastColumn As Integer
      Dim row As Integer
      Dim lastRow As Integer
      If fromGroup < toGroup Then
        column = fromColumn
        lastColumn = toColumn
        row = fromRow
        lastRow = toRow
      ElseIf fromGroup > toGroup Then
        column = toColumn
        lastColumn = fromColumn
        row = toRow
        lastRow = fromRow
      ElseIf fromColumn < toColumn Then
        column = fromColumn
        lastColumn = toColumn
        row = fromRow
        lastRow = toRow
      ElseIf fromColumn > toColumn Then
        column = toColumn
        lastColumn = fromColumn
        row = toRow
        lastRow = fromRow
      Else
        column = fromColumn
        lastColumn = toColumn
        If fromRow <= toRow Then
          row = fromRow
          lastRow = toRow
        Else
          row = toRow
          lastRow = fromRow
        End If
      End If
      ' The end row and end column are clamped to the cell table so that CellIndex lookups stay in
      ' range.
      Dim rowLimit As Integer = Me.CellIndex.GetUpperBound(0) + 1
      If lastRow >= rowLimit Then
        lastRow = rowLimit - 1
      End If
      If lastColumn >= Me.ColumnCount Then
        lastColumn = Me.ColumnCount - 1
      End If
      Dim rangeIndices As New List(Of Integer)
      ' Adds every non-empty cell it visits, stopping once it reaches the end row and column or
      ' runs off the table.
      Do
        If Me.CellIndex(row, column) <> -1 Then
          rangeIndices.Add(row * Me.ColumnsPerRow + column)
        End If
        If row >= lastRow AndAlso column >= lastColumn Then
          Exit Do
        End If
        row += 1
        ' At the end of a column run (a non-track row or an empty cell), it climbs back to the
        ' run's top row and moves one column right. After the last column, it resets to column 0
        ' and skips the rest of the run and any heading rows to the next group's first track row.
        If row >= rowLimit OrElse Me.Rows(row).Kind <> RowKind.FolderTracks OrElse Me.CellIndex(row, column) = -1 Then
          If column < Me.ColumnCount - 1 Then
            Do
              row -= 1
            Loop While Me.Rows(row).Kind = RowKind.FolderTracks AndAlso Me.CellIndex(row, column) <> -1
            row += 1
            column += 1
          Else
            column = 0
            Do While row < rowLimit AndAlso Me.Rows(row).Kind = RowKind.FolderTracks AndAlso Me.CellIndex(row, 0) <> -1
              row += 1
            Loop
            Do While row < rowLimit AndAlso (Me.Rows(row).Kind <> RowKind.FolderTracks OrElse Me.CellIndex(row, 0) = -1)
              row += 1
            Loop
          End If
        End If
      Loop While row < rowLimit
      ' Without Ctrl, selected items outside the new range are removed and repainted; with Ctrl
      ' the existing selection is kept and only extended.
      If (modifiers And Keys.Control) = Keys.None Then
        Dim keepIndices As New HashSet(Of Integer)(17)
        For Each rangeIndex As Integer In rangeIndices
          keepIndices.Add(rangeIndex)
        Next
        Dim removeIndices As New List(Of Integer)
        For Each selectedIndex As Integer In Me.Selection
          If Not keepIndices.Contains(selectedIndex) Then
            changed = True
            removeIndices.Add(selectedIndex)
          End If
        Next
        For Each removeIndex As Integer In removeIndices
          Me.Selection.Remove(removeIndex)
          Me.InvalidateItem(removeIndex)
        Next
      End If
      For Each addIndex As Integer In rangeIndices
        If Not Me.Selection.Contains(addIndex) AndAlso Me.IsValidIndex(addIndex) Then
          Me.Selection.Add(addIndex)
          Me.InvalidateItem(addIndex)
          changed = True
        End If
      Next
      ' True when any item was added or removed.
      Return changed
    End Function

    ''' <summary>
    ''' Counts the non-track rows up to and including the index's row, minus one, which gives a
    ''' zero-based group number. For example, rows Header, Tracks, Tracks, Header, Tracks with an
    ''' index in row 4 give 2 - 1 = 1. An index past the last row gives -1.
    ''' </summary>
    Private Function CountDataRowsBefore(index As Integer) As Integer
      Dim row As Integer = index \ Me.ColumnsPerRow
      If row >= Me.Rows.Length Then
        Return -1
      Else
        Dim headerCount As Integer = 0
        For rowIndex As Integer = 0 To row
          If Me.Rows(rowIndex).Kind <> RowKind.FolderTracks Then
            headerCount += 1
          End If
        Next
        Return headerCount - 1
      End If
    End Function

    ''' <summary>
    ''' Collects the album's items from its selected row until the group index changes or the rows
    ''' run out, and marks the group when expansion is on and the group has children.
    ''' </summary>
    Protected Sub SelectAlbumTracks(albumRow As AlbumRow)
      Dim row As Integer = albumRow.GetSelectedIndex()
      Dim albumIndices As List(Of Integer) = New List(Of Integer)
      Dim expandedGroup As Integer = -1
      Do While row < Me.Rows.Length
        If Me.Rows(row).RowIndex <> albumRow.RowIndex Then
          If Me.ExpandEnabled AndAlso Me.GetChildCount(albumRow.RowIndex) > 0 Then
            expandedGroup = albumRow.RowIndex
          End If
          Exit Do
        End If
        If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
          If Me.Rows(row).Kind = RowKind.FolderTracks Then
            For column As Integer = 0 To Me.ColumnCount - 1
              If Me.CellIndex(row, column) <> -1 Then
                albumIndices.Add(row * Me.ColumnsPerRow + column)
              End If
            Next
          End If
        ElseIf Me.Items(row).IsValid() Then
          albumIndices.Add(row)
        End If
        row += 1
      Loop
      If row = Me.Rows.Length AndAlso Me.ExpandEnabled AndAlso Me.GetChildCount(albumRow.RowIndex) > 0 Then
        expandedGroup = albumRow.RowIndex
      End If
      ' A right-click leaves the selection untouched when every item of the album is already
      ' selected.
      If Control.MouseButtons = MouseButtons.Right Then
        Dim allSelected As Boolean = True
        For Each albumIndex As Integer In albumIndices
          If Not Me.Selection.Contains(albumIndex) Then
            allSelected = False
            Exit For
          End If
        Next
        If allSelected Then
          Return
        End If
      End If
      Me.ApplySelectionModifiers(albumIndices)
      If expandedGroup <> -1 Then
        Me.SelectedGroups.Add(expandedGroup)
      End If
      Me.Owner.RaiseSelectionChanged(New ActionEventArgs())
    End Sub

#End Region

  End Class
#End Region
End Class
