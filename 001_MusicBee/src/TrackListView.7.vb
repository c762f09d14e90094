' Lays out the album-and-tracks grid inside the track list and handles the pointer over it.
' ComputeRowHeight and ComputeColumnCount use the view mode, theme, header column widths and fonts
' to work out two things: how many item-height rows an album block needs, and how many track
' columns fit. RefreshLayout and RebuildColumns compare those results with the stored layout and
' choose between a plain repaint and a full rebuild. BuildExportText totals the selected or listed
' tracks into a summary string. OnMouseMove records the tag, rating area or collapse label under
' the pointer in shared fields; OnHover reads them to choose tooltips, and OnMouseLeave clears
' them.
Imports MusicBee.Media

Partial Friend Class TrackListView

    Inherits GridControlBase
    Implements IGridSource

    Partial Protected Class AlbumTrackGrid

        Inherits GridControlBase.ListItemBase

#Region "View specific members and consts"

        ''' <summary>
        ''' Indexes of the groups shown collapsed. BuildExportText walks this array in step with
        ''' CollapsedGroupTracks, so that array needs an entry for every index here.
        ''' </summary>
        Protected CollapsedGroupIndexes() As Integer
        ''' <summary>
        ''' Tracks of each collapsed group, in the same order as CollapsedGroupIndexes; the
        ''' whole-list total adds every one of them.
        ''' </summary>
        Protected CollapsedGroupTracks()() As MediaFile
        ''' <summary>
        ''' Group values of the selected collapsed groups; each one is expanded through
        ''' GetChildTracks when a multi-selection is totalled.
        ''' </summary>
        Protected ReadOnly CollapsedGroupSelection As System.Collections.Generic.List(Of Integer)
        ''' <summary>
        ''' Gates every use of the collapsed-group fields above, and the collapse-label hover
        ''' handling in OnMouseMove.
        ''' </summary>
        Protected ShowCollapsedGroups As Boolean
        ''' <summary>
        ''' Width of the album column. RefreshLayout compares it with header column 0 to skip work,
        ''' ComputeColumnCount subtracts it before fitting track columns, and the hit tests use it
        ''' as an offset.
        ''' </summary>
        Protected AlbumColumnWidth As Integer
        ''' <summary>
        ''' Rating editor that OnMouseMove moves onto the rating area under the pointer.
        ''' </summary>
        Protected ReadOnly RatingEditor As RatingControl
#End Region

#Region "View specific methods"

        ''' <summary>
        ''' Returns the height of one album block in units of ItemHeight, keeping any fraction.
        ''' RefreshLayout truncates the value to compare it with AlbumMinRows and uses the fraction
        ''' to decide on a rebuild.
        ''' </summary>
        Private Function ComputeRowHeight() As Double
            Select Case ViewMode
                Case ThumbnailMode.SmallAlbumAndTracks, ThumbnailMode.LargeAlbumAndTracks
                    ' The stacked-tag estimate serves the small layout, and the large layout when
                    ' the info column holds the tags. The large layout without that column falls
                    ' to the second loop, which also counts the album column width.
                    If ViewMode = ThumbnailMode.SmallAlbumAndTracks OrElse Context.Theme.ShowInfoColumn Then
                        ' w starts with a fixed scaled margin and then adds the height of each of
                        ' the seven header tag slots, 0 to 6; a slot with a zero tag code adds
                        ' nothing.
                        Dim w As Integer = DisplayScale.ScaleTable(If(ViewMode = ThumbnailMode.SmallAlbumAndTracks, 6, 3))
                        For i As Integer = 0 To 6
                            Dim tc As TagCode = GetHeaderTagCode(i)
                            If TagCache.GetDataType(tc) = DataType.Rating Then
                                ' A rating line takes one standard text line plus one scaled
                                ' pixel, whatever its font.
                                w += DisplayScale.LineHeight + DisplayScale.ScaleTable(1)
                            ElseIf tc Then
                                Dim fnt As Font = GetColumnFont(i)
                                Dim tw As Integer
                                If fnt Is Nothing Then
                                    ' A slot without its own font is sized as one standard text
                                    ' line.
                                    tw = DisplayScale.LineHeight
                                Else
                                    tw = DisplayScale.GetFontHeight(fnt)
                                End If
                                tw += DisplayScale.ScaleTable(1)
                                If ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
                                    w += tw
                                Else
                                    ' In the large layout each text line takes at least a full
                                    ' item height, and a taller font adds only its excess over a
                                    ' standard line. For example, a font 4 pixels taller than
                                    ' LineHeight gives ItemHeight plus 4.
                                    w += If(tw <= ItemHeight, ItemHeight, tw + ItemHeight - DisplayScale.LineHeight)
                                End If
                            End If
                        Next
                        If ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
                            ' Worked case with ItemHeight 20 and w 44: 2.2 is raised to the 2.5
                            ' floor and then rounded up to 3 rows, so this layout never returns
                            ' fewer than 3.
                            Dim cols As Double = w / ItemHeight
                            If cols < 2.5 Then
                                cols = 2.5
                            End If
                            cols = Math.Ceiling(cols)
                            Dim lefty As Integer = CInt(cols) * ItemHeight - DisplayScale.ScaleTable(4)
                            ' Continuing the case with ScaleTable(4) as 4 and an item width of
                            ' 400: lefty is 56, and 56 / 400 is 0.14, below 0.2, so the block
                            ' grows to 4 rows.
                            If cols <= 3 AndAlso lefty / DirectCast(Me, ScrollHost).ItemWidth < 0.2 Then
                                cols = 4
                            End If
                            Return cols
                        Else
                            ' Adding ItemHeight minus one before the division pushes the value
                            ' towards the next whole row while still keeping a fraction.
                            Dim cols As Double = (w + ItemHeight - 1) / ItemHeight
                            Dim tp As Integer = If(CompactMode, 0, DisplayScale.ScaleTable(2))
                            ' colsbig is the height the album column needs, derived from header
                            ' column 0's width with scaled margins, so a wide album column makes
                            ' the block taller than its tags alone would.
                            Dim colsbig As Double = (tp + Owner.HeaderColumns(0).Width - DisplayScale.ScaleTable(18) + ItemHeight - DisplayScale.ScaleTable(If(CompactMode, 8, 2)) + DisplayScale.ScaleTable(2)) / ItemHeight
                            ' The block is as tall as the larger of the tag stack and the album
                            ' column's need.
                            Return If(cols > colsbig, cols, colsbig)
                        End If
                    Else
                        ' Without the info column the tags stack below the album column, so the
                        ' return sums the column width (treated as a height) and the tag heights.
                        Dim fn As Integer = 0
                        Dim wx As Integer = 0
                        Do
                            Dim tc As TagCode = GetHeaderTagCode(fn)
                            If tc Then
                                If TagCache.GetDataType(tc) = DataType.Rating Then
                                    ' A rating line here takes a full item height.
                                    wx += ItemHeight
                                Else
                                    ' Text slots without their own font fall back to the base
                                    ' font.
                                    wx += DisplayScale.GetFontHeight(If(GetColumnFont(fn), Fonts.BaseFont))
                                End If
                            End If
                            fn += 1
                        Loop Until fn > 6
                        ' Example with compact mode off, ItemHeight 20, every ScaleTable(n) as n,
                        ' column 0 at 118 pixels and wx at 40: (2 + 100 + 6 + 40 + 18 + 2) / 20
                        ' gives 8.4 rows.
                        Return ((If(CompactMode, 0, DisplayScale.ScaleTable(2)) + (Owner.HeaderColumns(0).Width - DisplayScale.ScaleTable(18))) + DisplayScale.ScaleTable(6) + wx + ItemHeight * 0.9 + DisplayScale.ScaleTable(2)) / ItemHeight
                    End If
                ' Other view modes use a fixed height: 2 rows for a radio source, 1 for tiny or
                ' small now-playing pictures, otherwise 3.
                Case Else
                    Return If(Context.SourceInfo.Kind = PlaylistKind.Radio, 2, If(SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Tiny OrElse SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Small, 1, 3))
            End Select
        End Function

        ''' <summary>
        ''' Block height depends only on the album column, and on the info column when it is shown,
        ''' in the large layout; other column drags are ignored.
        ''' </summary>
        Public Sub HandleColumnWidthChanged(ByVal e As ColumnWidthChangedEventArgs)
            ' handle gui column drag change
            If ViewMode = ThumbnailMode.LargeAlbumAndTracks AndAlso (e.ColumnIndex = 0 OrElse (e.ColumnIndex = 1 AndAlso Context.Theme.ShowInfoColumn)) Then
                RefreshLayout()
            End If
        End Sub

        Public Sub RefreshLayout()
            ' n is the width of the album column plus the info column when it is shown.
            Dim n As Integer = Owner.HeaderColumns(0).Width
            If Context.Theme.ShowInfoColumn Then n += Owner.HeaderColumns(1).Width
            ' With the info column shown, no work is needed while the album column still matches
            ' AlbumColumnWidth and the two columns exactly fill the client width.
            If Context.Theme.ShowInfoColumn AndAlso Owner.HeaderColumns(0).Width = AlbumColumnWidth AndAlso n = ClientSize.Width Then Return
            ' Item sizes are applied even while the owner is loading or the list is empty; the row
            ' checks below run only once loading has finished and there are tracks.
            ApplyItemSize()
            If Owner._isLoading = False AndAlso Tracks.Length > 0 Then
                Dim eff As Double = ComputeRowHeight()
                Dim val As Integer = CInt(Math.Truncate(eff))
                ' A change in the whole number of rows per album needs a full rebuild, and
                ' RebuildAndCommit gets no saved state.
                If val <> AlbumMinRows Then RebuildAndCommit(Nothing) : Return
                ' In the non-compact layout without the info column, a rebuild also happens when
                ' the fraction crosses 0.9 in either direction against the stored FractionalRows.
                ' For example, eff 3.95 against a stored 3.4 compares .95 with .4 and rebuilds,
                ' while 3.5 against 3.4 only repaints.
                If CompactMode = False AndAlso Context.Theme.ShowInfoColumn = False AndAlso
                    ((eff - val <= 0.9 AndAlso FractionalRows - AlbumMinRows > 0.9) OrElse (eff - val > 0.9 AndAlso FractionalRows - AlbumMinRows <= 0.9)) Then _
                    RebuildAndCommit(Nothing) : Return
                ' The same whole row count on the same side of the 0.9 threshold needs only a
                ' repaint.
                Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' cb forces a rebuild even when nothing measurable has changed.
        ''' </summary>
        Public Sub RebuildColumns(ByVal cb As Boolean)
            ' The client size is captured before ComputeColumnCount, which applies item sizes, so
            ' a size change caused by that call is still detected.
            Dim dim1 As Size = ClientSize
            Dim newCount As Integer = ComputeColumnCount()
            If newCount = ColumnCount AndAlso ClientSize = dim1 AndAlso Not cb Then
                ' An unchanged layout only repaints. The exception is a cell index table built for
                ' a different column count, which falls through to a rebuild without saved state.
                If CellIndex Is Nothing OrElse ColumnCount = CellIndex.GetLength(1) Then Invalidate() : Return
            End If
            Dim state As PlayNode = Nothing
            ' View state is saved and passed to RebuildAndCommit only when the column count
            ' changes; otherwise Nothing is passed.
            If newCount <> ColumnCount Then state = SaveViewState(False)
            ColumnCount = newCount
            ' The owner's GridColumnCount is kept equal to ColumnCount here and in
            ' SyncColumnCount.
            Owner.GridColumnCount = ColumnCount
            RebuildAndCommit(state)
        End Sub

        ''' <summary>
        ''' Updates ColumnCount and the owner's copy without rebuilding or repainting.
        ''' </summary>
        Private Sub SyncColumnCount()
            ColumnCount = ComputeColumnCount()
            Owner.GridColumnCount = ColumnCount
        End Sub

        ''' <summary>
        ''' Returns how many track columns fit. As side effects it sets CellWidth,
        ''' RatingColumnWidth, ExtraPadding and ScrollOffset, which the hit tests and tooltips read.
        ''' </summary>
        Private Function ComputeColumnCount() As Integer
            Dim ld, rc As Integer
            ApplyItemSize()
            ' The space for track columns is the item width less the vertical scroll bar, a scaled
            ' margin and the album column.
            Dim availWidth As Integer = DirectCast(Me, ScrollHost).ItemWidth - Settings.SkinSettings.ScaledVerticalScrollBarWidth() - DisplayScale.ScaleTable(4) - AlbumColumnWidth
            Dim fixedWidth As Integer = BorderWidth + DisplayScale.ScaleTable(32)
            ' The rating column takes space only when CanDropOnTrack is set.
            RatingColumnWidth = If(CanDropOnTrack = False, 0, RatingControl.StarSize.Width + DisplayScale.ScaleTable(10))
            ' A theme limit of one column gives a single cell as wide as the available space,
            ' capped at a scaled 9999 plus the fixed width.
            If Context.Theme.MaxColumns = 1 Then
                ld = 1
                Dim p As Integer = availWidth - fixedWidth
                Dim maxWidth As Integer = DisplayScale.ScaleHorizontal(9999)
                If p < maxWidth Then
                    CellWidth = availWidth
                Else
                    CellWidth = maxWidth + fixedWidth
                End If
            Else
                Dim gap As Integer = DisplayScale.ScaleTable(20)
                Dim ls As Integer = 250
                ' Each cell starts at a scaled 250 plus the gap and the fixed width. ld is how
                ' many such cells fit, clamped between 1 and the theme's MaxColumns.
                CellWidth = DisplayScale.ScaleHorizontal(ls) + gap + fixedWidth
                ld = availWidth \ CellWidth
                If ld = 0 Then
                    ld = 1
                ElseIf ld > Context.Theme.MaxColumns Then
                    ld = Context.Theme.MaxColumns
                End If
                ' The base width then grows in steps of 5, up to 610, for as long as ld cells
                ' still fit, so the cells widen to fill the row. With no scaling, availWidth 1000
                ' and a fixed width of 40, cells start at 310 for 3 columns, reach 330 at 270, and
                ' stop at 275, where 1000 \ 335 gives 2.
                Do
                    ls += 5
                    rc = DisplayScale.ScaleHorizontal(ls) + gap + fixedWidth
                    If availWidth \ rc < ld Then Exit Do
                    CellWidth = rc
                Loop While ls < 610
            End If
            ' ExtraPadding depends on HoverEnabled and, when ForceRepaint is on, also on
            ' ResourceHub._counter.
            If ForceRepaint = False Then
                ExtraPadding = DisplayScale.ScaleTable(If(HoverEnabled = False, 12, 20))
            Else
                ExtraPadding = If(HoverEnabled = False, 0, DisplayScale.ScaleTable(14)) + DisplayScale.ScaleTable(If(ResourceHub._counter = 1, 16, 20))
            End If
            ' ScrollOffset is the width left for a track's title after padding, count, rating and
            ' gaps are taken out; OnHover compares the measured title against it.
            ScrollOffset = CellWidth - BorderWidth - ExtraPadding - CountWidth - DisplayScale.ScaleTable(2) - RatingColumnWidth - ColumnGap2 - DisplayScale.ScaleTable(10)
            Return ld
        End Function

        ''' <summary>
        ''' Returns the count, total size and both duration formats for the selection. When at most
        ''' one item is selected, or cb is set, it covers the whole list instead.
        ''' </summary>
        Public Function BuildExportText(ByVal cb As Boolean) As String
            ' An empty list, a list that is not ready, a radio source and any failure all yield an
            ' empty string.
            If Tracks.Length = 0 OrElse IsListReady = False Then Return ""
            If Context.SourceInfo.Kind = PlaylistKind.Radio Then Return ""
            Try
                Dim st As ExportTotals = Nothing
                st = New ExportTotals(st)
                st.Count = 0
                st.TotalDuration = 0
                st.TotalSize = 0
                ' Every track to be totalled goes through this delegate into st.
                Dim ss As New TrackAction(AddressOf st.Accumulate)
                Dim kind As CountKind = CountKind.Tracks
                ' With more than one item selected, only the selected entries are totalled, unless
                ' cb asks for the whole list.
                If Selection.SelectedCount > 1 AndAlso cb = False Then
                    For Each i As Integer In Selection.GetSelectedIndices(False)
                        ' In the grid layout, selection indexes are cell indexes, resolved through
                        ' GetTrackByIndex.
                        If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                            If IsValidIndex(i) Then ss(GetTrackByIndex(i))
                            Continue For
                        End If
                        ' When a primary tag groups the list, a selected group holding more than
                        ' one ungrouped track adds all of its tracks; any other entry adds its
                        ' single track.
                        If Context.PrimaryTag Then
                            Dim group As AlbumGroup = AlbumGroups(i)
                            If group.HasMultipleUngrouped() Then
                                For Each tix As MediaFile In AlbumGroups(i).Tracks
                                    ss(tix)
                                Next
                                Continue For
                            End If
                        End If
                        If Items(i).IsValid() Then ss(Items(i).Track)
                    Next
                    ' Each collapsed group listed in CollapsedGroupSelection adds all of its child
                    ' tracks.
                    If ShowCollapsedGroups Then
                        For Each groupvalue As Integer In CollapsedGroupSelection
                            For Each ti As MediaFile In GetChildTracks(groupvalue)
                                ss(ti)
                            Next
                        Next
                    End If
                Else
                    ' Only rows of kind Tracks hold cells, and a CellIndex of -1 marks a cell with
                    ' no track.
                    If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                        If Rows IsNot Nothing Then
                            For i As Integer = 0 To Rows.Length - 1
                                If Rows(i).Kind = RowKind.Tracks Then
                                    For j As Integer = 0 To ColumnCount - 1
                                        If CellIndex(i, j) <> -1 Then ss(Tracks(CellIndex(i, j)))
                                    Next
                                End If
                            Next
                        End If
                    Else
                        ' With grouping, the count shows groups. After the loop, st.Count is
                        ' overwritten with the number of groups that have a track array, and the
                        ' count label kind becomes Playlist.
                        If Context.PrimaryTag Then
                            kind = CountKind.Playlist
                            Dim cnt As Integer = 0
                            For i As Integer = 0 To AlbumGroups.Count - 1
                                If AlbumGroups(i).Tracks IsNot Nothing Then
                                    cnt += 1
                                    For Each ni As MediaFile In AlbumGroups(i).Tracks
                                        ss(ni)
                                    Next
                                End If
                            Next
                            st.Count = cnt
                        Else
                            For i As Integer = 0 To Items.Length - 1
                                If Items(i).IsValid Then ss(Items(i).Track)
                            Next
                            ' Every collapsed group's tracks are added to the whole-list total as
                            ' well.
                            If ShowCollapsedGroups Then
                                For i As Integer = 0 To CollapsedGroupIndexes.Length - 1
                                    For Each ti As MediaFile In CollapsedGroupTracks(i)
                                        ss(ti)
                                    Next
                                Next
                            End If
                        End If
                    End If
                End If
                ' ExportHeader is prefixed only for a multi-selection summary. The size follows
                ' the count with the localised separator, and the short and long durations follow,
                ' each after a null character.
                Return (If(Selection.SelectedCount <= 1 OrElse cb, "", ExportHeader)) +
                       TextUtilities.FormatCount(kind, st.Count) + Localiser.Separator + TextUtilities.FormatFileSize(st.TotalSize) + Localiser.Separator + vbNullChar +
                       Duration.Format(st.TotalDuration, TimeFormat.Short) + vbNullChar + Duration.Format(st.TotalDuration, TimeFormat.Long)
            Catch
                ' Any failure while totalling yields an empty summary rather than an exception.
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Shows a tooltip only for text that would be cut off, or for a status message; any
        ''' exception is swallowed.
        ''' </summary>
        Protected Overrides Sub OnHover(ByVal e As MouseEventArgs)
            If IsListReady = False Then Return
            Try
                Dim hit As GridRowInfo = GetHitTestInfo(e.Location)
                If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                    ' In the grid layout only rows of kind Tracks are tested, and each cell's
                    ' linear index is the row times ColumnsPerRow plus the column.
                    If hit.RowIndex <> -1 AndAlso Rows(hit.RowIndex).Kind = RowKind.Tracks Then
                        For j As Integer = 0 To ColumnCount - 1
                            Dim cellIdx As Integer = hit.RowIndex * DirectCast(Me, GridControlBase.GridLayoutInfo).ColumnsPerRow + j
                            If CellIndex(hit.RowIndex, j) <> -1 Then
                                Dim r As Rectangle = GetCellBounds(cellIdx)
                                If r.Contains(e.Location) = False Then Continue For
                                ' ex is where the status area starts, after the album column, the
                                ' border, a margin and the count column. The next 20 scaled pixels
                                ' show the status message when GetPlaybackStatus is set or the
                                ' track is an inbox duplicate.
                                Dim ex As Integer = AlbumColumnWidth + BorderWidth + DisplayScale.ScaleTable(6) + CountWidth
                                Dim ti As MediaFile = GetTrackByIndex(cellIdx)
                                If ti IsNot Nothing Then
                                    If ti.GetPlaybackStatus() OrElse (ti.IsInbox AndAlso ti.IsDuplicate) Then
                                        If hit.LocalPoint.X >= ex AndAlso hit.LocalPoint.X < ex + DisplayScale.ScaleTable(20) Then
                                            Me.ShowTooltip(ti.GetStatusMessage(), Nothing)
                                            Continue For
                                        End If
                                    End If
                                    Dim tl As String = ti.GetTagValue(Context.Theme.GridTitleTag)
                                    ' When the title tag is Title, the artist is appended in
                                    ' brackets if it is present and differs from the album artist,
                                    ' ignoring case.
                                    If Context.Theme.GridTitleTag = TagCode.Title AndAlso
                                        String.Compare(ti.GetTagValue(TagCode.Artist), ti.GetTagValue(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) <> 0 AndAlso
                                        ti.HasTagValue(TagCode.Artist) Then
                                        tl += "     [" + ti.GetTagValue(TagCode.Artist) + "]"
                                    End If
                                    Dim tsz As Size = TextRenderHelper.MeasureText(tl, Fonts.BaseFont)
                                    ' The tooltip appears only when the text is wider than
                                    ' ScrollOffset, as set by ComputeColumnCount.
                                    If tsz.Width - TextRenderHelper.MeasureTextPadding > ScrollOffset Then _
                                       Me.ShowTooltip(tl, Nothing)
                                End If
                            End If
                        Next
                    End If
                Else
                    ' In the album layouts, HotCellIndex, HotColumnIndex and ActiveTag describe
                    ' the hovered tag found by OnMouseMove. Its text is measured against the album
                    ' column, or against the info column when that is shown.
                    If HotCellIndex <> -1 AndAlso ActiveTag Then
                        Dim ti As MediaFile = Items(HotCellIndex).Track
                        If ti IsNot Nothing Then
                            Dim t As String = ti.GetTagValue(ActiveTag)
                            Dim fnt As Font = GetColumnFont(HotColumnIndex)
                            Dim w As Integer
                            If Context.Theme.ShowInfoColumn = False Then
                                w = AlbumColumnWidth - DisplayScale.ScaleTable(8)
                            Else
                                w = Owner.HeaderColumns(1).Width - DisplayScale.BaseUnit - DisplayScale.ScaleTable(9)
                            End If
                            Dim tsz As Size = TextRenderHelper.MeasureText(t, If(fnt, Fonts.BaseFont))
                            If tsz.Width - TextRenderHelper.MeasureTextPadding > w Then _
                                    Me.ShowTooltip(t, Nothing)
                        End If
                    ElseIf hit.Cell IsNot Nothing AndAlso
                        Items(hit.RowIndex).IsValid Then
                        ' In thumbnail mode, w is the text width beside the thumbnail. It is
                        ' narrowed by 13 scaled pixels when the row is the playing one during
                        ' playback or has a playback status.
                        If ViewMode = ThumbnailMode.Thumbnail OrElse Context.Columns.Length > 0 Then
                            Dim t As String
                            If ViewMode = ThumbnailMode.Thumbnail Then
                                Dim ti As MediaFile = Items(hit.RowIndex).Track
                                Dim ta As Size = DirectCast(Me, ScrollHost).ClientSize()
                                Dim w As Integer = ta.Width - ItemHeight - DisplayScale.ScaleTable(7)
                                Dim hr As Boolean = ((hit.RowIndex = PlayingIndex AndAlso PlaybackService.IsPlaying()) OrElse ti.GetPlaybackStatus())
                                If hr Then w -= DisplayScale.ScaleTable(13)
                                Dim ve As Boolean = False, yo As Integer = ItemHeight
                                ' Over that status area near the top of the row, the tooltip shows
                                ' LayoutMode's text for the track when LayoutMode is set,
                                ' otherwise the track's status message.
                                If hr AndAlso e.X > yo AndAlso e.X < yo + DisplayScale.ScaleTable(18) AndAlso hit.LocalPoint.Y < DisplayScale.LineHeight + DisplayScale.ScaleTable(10) Then _
                                    ve = True : t = If(LayoutMode Is Nothing, ti.GetStatusMessage(), LayoutMode(ti))
                                If ve = False Then
                                    ' Otherwise the first three column tags, skipping ratings, are
                                    ' joined one per line, and the tooltip appears only if any one
                                    ' of them is wider than w.
                                    t = "" : Dim hf As Boolean = False : Dim j As Integer = 0
                                    Do
                                        Dim tc As TagCode = Context.ColumnTags(j)
                                        If tc AndAlso TagCache.GetDataType(tc) <> DataType.Rating Then
                                            Dim colFont As Font = Context.ColumnFonts(j)
                                            If t.Length > 0 Then t += Environment.NewLine
                                            t += ti.GetTagValue(tc)
                                            Dim tsz As Size = TextRenderHelper.MeasureText(ti.GetTagValue(tc), If(colFont, Fonts.BaseFont))
                                            If tsz.Width > w Then hf = True
                                        End If
                                        j += 1
                                    Loop Until j > 2
                                    If hf Then ve = True
                                End If
                                If ve = True Then Me.ShowTooltip(t, Nothing)
                            Else
                                ' In column layouts the cell text is shown when it does not fit. A
                                ' genre cell with several genres instead lists each one on its own
                                ' line, and a status alert cell always shows its text.
                                t = hit.Cell.GetText()
                                Dim fieldTag As TagCode = Context.Columns(hit.ColumnIndex).FieldTag
                                If fieldTag = TagCode.Genre Then
                                    Dim genres() As String = Items(hit.RowIndex).Track.GetTagValues(TagCode.Genre)
                                    If genres.Length > 1 Then
                                        t = ""
                                        For i As Integer = 0 To genres.Length - 1
                                            t += genres(i) + Environment.NewLine
                                        Next
                                        Me.ShowTooltip(t, Nothing)
                                        Exit Sub
                                    End If
                                End If
                                If fieldTag <> TagCode.StatusAlert Then
                                    Dim tsz As Size = TextRenderHelper.MeasureText(t, Font)
                                    ' The measured width includes the text padding before it is
                                    ' compared with the cell width.
                                    If tsz.Width + TextRenderHelper.MeasureTextPadding <= hit.Cell.GetBounds().Width Then Exit Sub
                                End If
                                Me.ShowTooltip(t, Nothing)
                            End If
                        End If
                    End If
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' The pointer arguments are stored in mouseState and hover, so that
        ''' hover.RenderToGraphics, invoked through si, can use the bounds and IsFirstRow set below.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            Dim mouseState As New MouseEventState(Nothing)
            mouseState.Owner = Me
            mouseState.MouseArgs = e
            Try
                MyBase.OnMouseMove(mouseState.MouseArgs)
                If IsListReady Then
                    Dim hover As New HoverState(Nothing)
                    hover.Host = mouseState
                    Dim hit As GridRowInfo = GetHitTestInfo(hover.Host.MouseArgs.Location)
                    Dim gi As Integer = hit.RowIndex
                    ' eto and etod start true when a rating area or love/ban area is highlighted.
                    ' Each is cleared when the pointer is still over such an area, and any flag
                    ' still true at the end removes the old highlight.
                    Dim eto As Boolean = Not ArtworkBounds.IsEmpty, etod As Boolean = Not LoveBanRect.IsEmpty
                    Dim si As New MethodInvoker(AddressOf hover.RenderToGraphics)
                    If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                        If gi <> -1 Then
                            Dim cellIdx As Integer = gi * DirectCast(Me, GridControlBase.GridLayoutInfo).ColumnsPerRow + hit.ColumnIndex
                            If HoverEnabled Then
                                ' In the grid layout, the hovered cell's rating bounds become
                                ' LoveBanRect, and the old rectangle is repainted if it moved.
                                Dim ept As Rectangle = GetRatingBounds(cellIdx)
                                If ept.Contains(hover.Host.MouseArgs.Location) Then
                                    If ept <> LoveBanRect AndAlso LoveBanRect.IsEmpty = False Then Invalidate(LoveBanRect)
                                    LoveBanRect = ept : Invalidate(LoveBanRect) : etod = False
                                End If
                            End If
                            ' For a selected cell of the focused control, with CanDropOnTrack set,
                            ' the rating editor goes onto the cell's rating rectangle when the
                            ' pointer is within 3 scaled pixels of it. IsFirstRow records whether
                            ' the track's rating is 0 or more.
                            If CanDropOnTrack AndAlso Selection.IsSelected(cellIdx) AndAlso Focused Then
                                Dim ess As Rectangle = GetRatingRect(cellIdx)
                                Dim eso As Rectangle = Rectangle.Inflate(ess, DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(3))
                                If eso.Contains(hover.Host.MouseArgs.Location) Then
                                    If ess <> ArtworkBounds AndAlso ArtworkBounds.IsEmpty = False Then Invalidate(ArtworkBounds)
                                    ArtworkBounds = ess : RatingEditor.SetLocation(ess.Location) : hover.Bounds = ArtworkBounds
                                    hover.IsFirstRow = GetTrackByIndex(cellIdx).GetRating() >= 0
                                    si() : eto = False
                                End If
                            End If
                        End If
                    Else
                        ' The loop below follows the same stacking as ComputeRowHeight. Starting
                        ' at the hovered item's top, each header tag slot advances yo by its
                        ' height, and the first rating or text rectangle under the pointer sets
                        ' tc, gi_b, mka and, for text, txt.
                        If ViewMode = ThumbnailMode.LargeAlbumAndTracks OrElse ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
                            Dim mka As Rectangle = Rectangle.Empty
                            Dim gi_a As Integer = -1, gi_b As Integer = -1
                            Dim tc As TagCode = TagCode.None : Dim txt As String = Nothing
                            Dim textFont As Font = Nothing
                            Dim ali As ContentAlignment
                            If gi <> -1 AndAlso Rows IsNot Nothing Then
                                ' gi_a is the item index from the hovered row's GetSelectedIndex;
                                ' -1 leaves nothing hot.
                                gi_a = Rows(gi).GetSelectedIndex()
                                If gi_a <> -1 Then
                                    Dim ti As MediaFile = Items(gi_a).Track
                                    Dim r As Rectangle = GetRowBounds(gi_a) : Dim yo As Integer = r.Top
                                    If ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
                                        yo += DisplayScale.ScaleTable(2)
                                    Else
                                        If CompactMode = False Then yo += DisplayScale.ScaleTable(2)
                                        ' In the large layout without the info column, the tags
                                        ' start below the item's artwork bounds plus a margin.
                                        If Context.Theme.ShowInfoColumn = False Then _
                                            yo += GetArtworkBounds(gi_a).Height + DisplayScale.ScaleTable(6)
                                    End If
                                    ' Tags are hit-tested only over the column that holds them:
                                    ' always in the small layout, column 0 without the info
                                    ' column, and column 1 with it.
                                    If ViewMode = ThumbnailMode.SmallAlbumAndTracks OrElse
                                        (hit.ColumnIndex = 0 AndAlso Context.Theme.ShowInfoColumn = False) OrElse
                                        (hit.ColumnIndex = 1 AndAlso Context.Theme.ShowInfoColumn) Then
                                        Dim fn As Integer = 0
                                        Do
                                            Dim fieldTag As TagCode = GetHeaderTagCode(fn)
                                            If fieldTag Then
                                                If TagCache.GetDataType(fieldTag) = DataType.Rating Then
                                                    Dim rct As Rectangle
                                                    If ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
                                                        rct.Location = New Point(AlbumColumnWidth + DisplayScale.ScaleTable(7), yo)
                                                    Else
                                                        If Context.Theme.ShowInfoColumn Then
                                                            rct.Location = New Point(AlbumColumnWidth + DisplayScale.ScaleTable(3), yo)
                                                        Else
                                                            ' Without the info column the stars are centred
                                                            ' across the album column.
                                                            rct.Location = New Point(DisplayScale.ScaleTable(4) + (AlbumColumnWidth - DisplayScale.ScaleTable(8) - RatingControl.StarSize.Width) \ 2, yo)
                                                        End If
                                                    End If
                                                    rct.Size = New Size(RatingControl.StarSize.Width, RatingControl.StarSize.Height + DisplayScale.ScaleTable(2))
                                                    ' The rating hit area is the star rectangle widened
                                                    ' by 3 scaled pixels on each side and by 1
                                                    ' vertically.
                                                    Dim er As Rectangle = Rectangle.Inflate(rct, DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(1))
                                                    If er.Contains(hover.Host.MouseArgs.Location) Then _
                                                            tc = fieldTag : gi_b = fn : mka = rct : Exit Do
                                                    yo += ItemHeight
                                                Else
                                                    Dim txt2 As String = ti.GetTagValue(fieldTag)
                                                    ' Empty text slots take no height, except Album and
                                                    ' AlbumArtist, which keep their line even when
                                                    ' empty.
                                                    If txt2.Length > 0 OrElse fieldTag = TagCode.Album OrElse fieldTag = TagCode.AlbumArtist Then
                                                        textFont = GetColumnFont(fn) : If textFont Is Nothing Then textFont = CType(Me, TooltipControl).Font
                                                        Dim s As Integer = DisplayScale.GetFontHeight(textFont) : Dim ht As Integer
                                                        If Context.Theme.ShowInfoColumn = False Then
                                                            ht = s + DisplayScale.ScaleTable(1)
                                                        Else
                                                            ht = If(s <= ItemHeight, ItemHeight, s + ItemHeight - DisplayScale.LineHeight)
                                                        End If
                                                        ' Text is hit-tested only outside the small layout;
                                                        ' the small layout still advances yo.
                                                        If txt2.Length > 0 AndAlso ViewMode <> ThumbnailMode.SmallAlbumAndTracks Then
                                                            Dim er As Rectangle
                                                            If ViewMode = ThumbnailMode.SmallAlbumAndTracks OrElse Context.Theme.ShowInfoColumn = False Then
                                                                ali = ContentAlignment.MiddleCenter
                                                                er = New Rectangle(DisplayScale.ScaleTable(4), yo, AlbumColumnWidth - DisplayScale.ScaleTable(8), s)
                                                            Else
                                                                ali = ContentAlignment.MiddleLeft
                                                                er = New Rectangle(AlbumColumnWidth + DisplayScale.ScaleTable(3), yo, Owner.HeaderColumns(1).Width - DisplayScale.BaseUnit - DisplayScale.ScaleTable(9), ht)
                                                            End If
                                                            If er.Contains(hover.Host.MouseArgs.Location) Then
                                                                ' When the text is narrower than its slot, the hit
                                                                ' area shrinks to the text width, centred when there
                                                                ' is no info column, so only the text itself counts.
                                                                Dim wx As Integer = TextRenderHelper.MeasureText(txt2, textFont).Width - TextRenderHelper.MeasureTextPadding
                                                                If wx < er.Width Then
                                                                    If Context.Theme.ShowInfoColumn = False Then er.X += (er.Width - wx) \ 2
                                                                    er.Width = wx
                                                                End If
                                                                If er.Contains(hover.Host.MouseArgs.Location) Then _
                                                                    txt = txt2 : tc = fieldTag : gi_b = fn : mka = er : Exit Do
                                                            End If
                                                        End If
                                                        yo += ht
                                                    End If
                                                End If
                                            End If
                                            fn += 1
                                        Loop Until fn > 6
                                    End If
                                End If
                            End If
                            ' Entering a collapse label highlights it through ClickBounds and
                            ' shows a hand cursor; leaving it clears the highlight and restores
                            ' the default cursor.
                            If ShowCollapsedGroups Then
                                Dim mls As Rectangle : Dim msg As String = Nothing
                                If TryGetCollapseLabel(gi, mls, msg) AndAlso mls.Contains(hover.Host.MouseArgs.Location) Then
                                    If mls <> ClickBounds Then
                                        If ClickBounds.IsEmpty = False Then Invalidate(ClickBounds)
                                        If CType(Me, TooltipControl).Cursor Is Cursors.Default Then CType(Me, TooltipControl).Cursor = Cursors.Hand
                                        ClickBounds = mls : Invalidate(ClickBounds)
                                    End If
                                Else
                                    If ClickBounds.IsEmpty = False Then
                                        If CType(Me, TooltipControl).Cursor Is Cursors.Hand Then CType(Me, TooltipControl).Cursor = Cursors.Default
                                        Invalidate(ClickBounds) : ClickBounds = Rectangle.Empty
                                    End If
                                End If
                            End If
                            ' When the hot tag changes, the old hover rectangle is repainted and a
                            ' text tag gets a hand cursor. A tag in the base font is also drawn at
                            ' once in the underline font over the background. The cursor is only
                            ' switched between Default and Hand, so any other cursor stays.
                            If gi_a <> HotCellIndex OrElse gi_b <> HotColumnIndex Then
                                If HoverBounds.IsEmpty = False Then Invalidate(HoverBounds)
                                ActiveTag = tc : HotCellIndex = gi_a : HotColumnIndex = gi_b : HoverBounds = mka
                                If mka.IsEmpty = False AndAlso TagCache.GetDataType(tc) <> DataType.Rating Then
                                    If textFont Is Fonts.BaseFont Then
                                        Using g As Graphics = CreateGraphics()
                                            If Me.HasBackgroundImage() Then _
                                                _origin.DrawBackground(g, mka, New Point(_originPoint.X + mka.X, _originPoint.Y + mka.Y))
                                            TextRenderHelper.DrawText(g, txt, Fonts.UnderlineFont, Theme.Normal.ForeColor, If(Me.HasBackgroundImage(), Color.Empty, Theme.Normal.BackColor), mka,
                                                ali, TextFlags.None, TextTrimming.EndEllipsis)
                                        End Using
                                    End If
                                    If CType(Me, TooltipControl).Cursor Is Cursors.Default Then CType(Me, TooltipControl).Cursor = Cursors.Hand
                                Else
                                    If CType(Me, TooltipControl).Cursor Is Cursors.Hand Then CType(Me, TooltipControl).Cursor = Cursors.Default
                                End If
                            End If
                        End If
                        ' For a selected, valid row in a focused control, the tag under the
                        ' pointer decides between placing the rating editor and showing the
                        ' love/ban hint.
                        If gi <> -1 AndAlso Selection.IsSelected(gi) AndAlso
                            IsValidIndex(gi) AndAlso Focused Then
                            Dim ratingTag As TagCode = GetTagCodeAtPoint(hover.Host.MouseArgs.Location)
                            Dim ti As MediaFile = Items(gi).Track
                            If TagCache.GetDataType(ratingTag) = DataType.Rating Then
                                ' Rating tags other than the main Rating are skipped for
                                ' cue-backed tracks.
                                If ratingTag = TagCode.Rating OrElse ti.IsCueBacked = False Then
                                    Dim ess As Rectangle = ArtworkBounds
                                    ArtworkBounds = GetHitBoundsAt(hover.Host.MouseArgs.Location)
                                    If ArtworkBounds <> ess AndAlso ess.IsEmpty = False Then Invalidate(ess)
                                    Dim hitBounds As Rectangle = GetHitBoundsAt(hover.Host.MouseArgs.Location)
                                    ' The editor sits a few scaled pixels inside the hit bounds:
                                    ' thumbnail mode uses its own offsets, and other modes add
                                    ' ArtworkTop.
                                    RatingEditor.SetLeft(hitBounds.X + DisplayScale.ScaleTable(If(ViewMode = ThumbnailMode.Thumbnail, 3, 4)))
                                    If ViewMode <> ThumbnailMode.Thumbnail Then
                                        RatingEditor.SetTop(hitBounds.Y + 1 + ArtworkTop)
                                    Else
                                        RatingEditor.SetTop(hitBounds.Y + DisplayScale.ScaleTable(3))
                                    End If
                                    Dim rat As Double
                                    If ratingTag = TagCode.Rating Then
                                        rat = ti.GetRating()
                                    Else
                                        ' A custom rating tag that does not parse as a number
                                        ' counts as -1, which leaves IsFirstRow false.
                                        If Double.TryParse(ti.GetTagValue(ratingTag), rat) = False Then rat = -1
                                    End If
                                    hover.IsFirstRow = (rat >= 0) : hover.Bounds = Rectangle.Inflate(ArtworkBounds, 0, -1) : si()
                                    eto = False
                                End If
                            Else
                                ' An unset love/ban tag gets a highlight one pixel shorter at the
                                ' top, plus a status hint about Shift-click banning.
                                If ratingTag = TagCode.RatingLoveBan AndAlso ti.HasTagValue(TagCode.RatingLoveBan) = False Then
                                    If hit.Cell.GetBounds() <> LoveBanRect AndAlso LoveBanRect.IsEmpty = False Then Invalidate(LoveBanRect)
                                    LoveBanRect = GetHitBoundsAt(hover.Host.MouseArgs.Location) : LoveBanRect.Y += 1 : LoveBanRect.Height -= 1 : Invalidate(LoveBanRect)
                                    StatusReporter.SetHint(Localiser.GetText("Main.msg.HtSHdtBst", "Hold the SHIFT key down and click to Ban the selected track"))
                                    etod = False
                                End If
                            End If
                        End If
                    End If
                    ' Highlights not refreshed during this move are repainted away and cleared;
                    ' clearing the love/ban highlight also clears the status hint.
                    If eto Then Invalidate(ArtworkBounds) : ArtworkBounds = Rectangle.Empty
                    If etod Then Invalidate(LoveBanRect) : LoveBanRect = Rectangle.Empty : StatusReporter.SetHint("")
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Clears every pointer highlight and the hand cursor, and calls ResetHotItem when a hot
        ''' tag rectangle was set.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            MyBase.OnMouseLeave(e)
            If Cursor Is Cursors.Hand Then Cursor = Cursors.Default
            If ClickBounds.IsEmpty = False Then Invalidate(ClickBounds) : ClickBounds = Rectangle.Empty
            If HoverBounds.IsEmpty = False Then Invalidate(HoverBounds) : ResetHotItem()
            If ArtworkBounds.IsEmpty = False Then Invalidate(ArtworkBounds) : ArtworkBounds = Rectangle.Empty
            If LoveBanRect.IsEmpty = False Then Invalidate(LoveBanRect) : LoveBanRect = Rectangle.Empty
        End Sub

#End Region

    End Class

End Class
