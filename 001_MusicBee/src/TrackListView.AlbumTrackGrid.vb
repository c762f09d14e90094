' Lays out, labels and queries a track grid that has two layouts. In GridAlbumAndTracks mode a
' cell position is encoded as row * ColumnsPerRow + column and resolved through CellIndex into an
' index into Tracks. In every other mode each entry of Items carries one track or a group, with
' Groups and Rows adding grouping details. LayoutColumns sizes the columns from the longest cell
' texts that GetCellText returns. The list functions walk whichever layout is active and return
' tracks in display order, with Marker set at the focused item. SaveViewState and RestoreViewState
' carry the selection and scroll position across reloads, and SetTracks and ResetState replace or
' clear the data the other members read.
Imports MusicBee.Media

Partial Friend Class TrackListView
    Inherits GridControlBase
    Implements IGridSource

    Partial Protected Class AlbumTrackGrid
        Inherits GridControlBase.ListItemBase

        ''' <summary>
        ''' Cleared on every SetTracks call, so entries never carry over from one track array to the
        ''' next.
        ''' </summary>
        Protected ReadOnly ModifiedIndices As List(Of Integer)
        ''' <summary>
        ''' Copied into CollapsedIndices each time OnCollapsedChanged reports a collapse, if it is
        ''' set.
        ''' </summary>
        Protected SavedCollapsedIndices As Integer()
        Protected ReadOnly CollapsedIndices As List(Of Integer)
        ''' <summary>
        ''' When set in Details grouping, the count and list functions add child tracks each time
        ''' Rows(i).RowIndex changes from one row to the next, and once more after the last row.
        ''' </summary>
        Protected ShowChildTracks As Boolean
        ''' <summary>
        ''' Chooses the expanded-mode rank number: the row position when set, otherwise
        ''' Items(i).Index.
        ''' </summary>
        Protected RankByPosition As Boolean

        ''' <summary>
        ''' Works in three passes. The first pass collects the longest cell strings for each column.
        ''' The second measures those strings and clamps each result to column limits, giving a
        ''' preferred width. The third scales the preferred widths to fit the client width. Each
        ''' result is written back into column.MinWidth, so that field holds the laid-out width when
        ''' the method returns.
        ''' </summary>
        Public Sub LayoutColumns(ByVal columns() As ColumnDefinition)
            Me.Context.Columns = columns
            Dim availableWidth As Integer = DirectCast(Me, ScrollHost).ClientSize().Width
            Dim maxLengths(columns.Length - 1) As Integer
            Dim longestValues(columns.Length - 1) As HashSet(Of String)
            For i As Integer = 0 To columns.Length - 1
                maxLengths(i) = 0
                longestValues(i) = New HashSet(Of String)(StringComparer.Ordinal)
            Next i
            Dim groupCount As Integer = 0
            ' Only valid rows are scanned, and groupCount counts them, which later sizes the Rank
            ' column.
            For i As Integer = 0 To Me.Items.Length - 1
                If Me.Items(i).IsValid() Then
                    groupCount += 1
                    ' Starts at 1, so column 0 never gets text candidates and its width comes only
                    ' from its Position or from a special case below.
                    For headerId As Integer = 1 To columns.Length - 1
                        Select Case columns(headerId).Code
                            ' These codes are drawn rather than written as text, so their widths
                            ' are set by fixed rules in the next pass.
                            Case TagCode.StatusAlert, TagCode.Highlight, TagCode.Artwork, 75, 76, TagCode.Rank, TagCode.RatingAlbum
                                Continue For
                        End Select
                        Dim value As String = Me.GetCellText(i, headerId)
                        ' Character count stands in for width because measuring every cell is
                        ' costly. Up to ten strings that tie on length are kept, so the measuring
                        ' pass can pick the widest of them. Example: lengths 5, 8 and 8 leave both
                        ' 8-character strings in the set.
                        If value.Length > maxLengths(headerId) Then
                            maxLengths(headerId) = value.Length
                            longestValues(headerId).Clear()
                            longestValues(headerId).Add(value)
                        ElseIf value.Length = maxLengths(headerId) AndAlso longestValues(headerId).Count < 10 Then
                            longestValues(headerId).Add(value)
                        End If
                    Next headerId
                End If
            Next i
            ' minWidths starts at column.Position and maxWidths starts at 0. maxWidths becomes the
            ' preferred width.
            Dim minWidths(columns.Length - 1) As Integer
            Dim maxWidths(columns.Length - 1) As Integer
            Using g As Graphics = Me.CreateGraphics()
                ' Reference widths for a four-digit year and a two-digit number are measured once
                ' with padding and reused by the numeric columns below.
                Dim minYearW As Integer = TextRenderer.MeasureText(g, "2000", Me.Font, Size.Empty, TextFormatFlags.LeftAndRightPadding).Width
                Dim minNumW As Integer = TextRenderer.MeasureText(g, "99", Me.Font, Size.Empty, TextFormatFlags.LeftAndRightPadding).Width
                For i As Integer = 0 To columns.Length - 1
                    Dim column As ColumnDefinition = columns(i)
                    minWidths(i) = column.Position
                    Select Case column.Code
                        Case TagCode.Artwork
                            ' Artwork width depends on the view mode, and each branch ends with
                            ' Continue For so no text clamping applies.
                            If Me.ViewMode = ThumbnailMode.LargeAlbumAndTracks Then
                                maxWidths(i) = Me.RowHeight * 8 + DisplayScale.ScaleTable(18)
                            ElseIf Me.ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
                                ' Zero minimum and maximum widths keep this column out of the
                                ' first scaling loop. In the second loop it stays at 0 unless it
                                ' is the last flexible column, which takes whatever width is left
                                ' over.
                                maxWidths(i) = 0
                                minWidths(i) = 0
                            Else
                                Dim artworkWidth As Integer
                                ' Radio sources use a larger scaled inset than other sources,
                                ' whose artwork width is one pixel less than the row height.
                                If Not Me.Context.SourceInfo.Kind = PlaylistKind.Radio Then
                                    artworkWidth = Me.RowHeight - 1
                                Else
                                    artworkWidth = Me.RowHeight - DisplayScale.ScaleTable(4)
                                End If
                                maxWidths(i) = artworkWidth
                                minWidths(i) = maxWidths(i)
                            End If
                            Continue For
                        ' Rating and alert columns keep their configured MinWidth as the preferred
                        ' width.
                        Case TagCode.StatusAlert, TagCode.Rating, TagCode.RatingLoveBan, TagCode.RatingAlbum
                            maxWidths(i) = column.MinWidth
                            Continue For
                        Case TagCode.Highlight
                            maxWidths(i) = DisplayScale.ScaleTable(4) * ResourceHub._counter + ResourceHub._counter
                            Continue For
                    End Select
                    ' Only the candidates from the first pass are measured, and the widest one
                    ' becomes the preferred width.
                    For Each value As String In longestValues(i)
                        Dim valueWidth As Integer = TextRenderHelper.MeasureText(g, value, Me.Font, Size.Empty, TextFlags.SingleLine, TextTrimming.None).Width
                        If valueWidth > maxWidths(i) Then maxWidths(i) = valueWidth
                    Next
                    If column.Code = TagCode.Genre Then maxWidths(i) += DisplayScale.BaseUnit
                    Select Case column.Code
                        Case TagCode.Rank
                            ' The rank column must fit the largest possible number. Example: 120
                            ' valid rows means "120." is measured, plus a scaled 2.
                            If column.MaxWidth > 0 Then minWidths(i) = TextRenderer.MeasureText(g, CStr(groupCount) & ".", Me.Font, Size.Empty, TextFormatFlags.NoPadding).Width + DisplayScale.ScaleTable(2)
                        Case TagCode.DiscNo, TagCode.DiscCount, TagCode.TrackNo, TagCode.TrackCount
                            minWidths(i) = minNumW
                        Case TagCode.FilePlayCount, TagCode.FileSkipCount
                            ' Play and skip counts get 1.7 times the two-digit width, leaving room
                            ' for three or more digits.
                            minWidths(i) = CInt(minNumW * 1.7)
                        Case TagCode.DiscAndTrackNo
                            minWidths(i) = TextRenderer.MeasureText(g, "9-99", Me.Font, Size.Empty, TextFormatFlags.LeftAndRightPadding).Width
                        Case TagCode.YearOnly, TagCode.Year
                            minWidths(i) = minYearW
                    End Select
                    ' Only one branch applies, and the minimum check wins over the rest. Example
                    ' with MinWidth 60 and MaxWidth 200: a measured 120 exceeds 90 and becomes 90;
                    ' a measured 20 is below 30 and becomes 30; a measured 250 becomes 200.
                    If maxWidths(i) < minWidths(i) Then
                        maxWidths(i) = minWidths(i)
                    ElseIf maxWidths(i) > column.MaxWidth Then
                        maxWidths(i) = column.MaxWidth
                    ElseIf maxWidths(i) > column.MinWidth * 1.5 Then
                        maxWidths(i) = CInt(column.MinWidth * 1.5)
                    ElseIf maxWidths(i) < column.MinWidth \ 2 Then
                        maxWidths(i) = column.MinWidth \ 2
                    End If
                Next i
            End Using
            ' distribute available space
            Dim totalWidth As Integer = 0
            ' Set when any counted column has a positive minimum. This decides whether the first
            ' scaling loop runs.
            Dim hasMinimumRequiredWidth As Boolean = False
            For j As Integer = 0 To columns.Length - 1
                Dim column As ColumnDefinition = columns(j)
                ' Columns whose MinWidth is Integer.MinValue are left out of the total and set to
                ' 0 in the last loop.
                If Not column.MinWidth = Integer.MinValue Then
                    column.MinWidth = maxWidths(j)
                    totalWidth += column.MinWidth
                    If minWidths(j) > 0 Then hasMinimumRequiredWidth = True
                End If
            Next j
            If totalWidth > 0 Then
                ' Widths are always stretched to fill spare space. They are only shrunk to fit
                ' when AutoFitColumns is on.
                If (Settings.AutoFitColumns AndAlso totalWidth <> availableWidth) OrElse totalWidth < availableWidth Then
                    If hasMinimumRequiredWidth Then
                        ' Example: available 800 and total 1000 give a factor of 0.8, so a
                        ' preferred width of 150 scales to 120.
                        Dim factor As Double = CDbl(availableWidth) / totalWidth
                        For j As Integer = 0 To columns.Length - 1
                            Dim column As ColumnDefinition = columns(j)
                            ' Each scaled column is removed from both totalWidth and
                            ' availableWidth. The second loop then shares only the leftover width
                            ' among columns with no minimum.
                            If minWidths(j) > 0 AndAlso Not column.MinWidth = Integer.MinValue Then
                                totalWidth -= column.MinWidth
                                Dim newWidth As Double = column.MinWidth * factor
                                If newWidth < minWidths(j) Then
                                    column.MinWidth = minWidths(j)
                                ElseIf newWidth > column.MaxWidth Then
                                    column.MinWidth = column.MaxWidth
                                ElseIf column.Code <> TagCode.Artwork OrElse newWidth < column.MinWidth Then
                                    column.MinWidth = CInt(newWidth)
                                End If
                                availableWidth -= column.MinWidth
                            End If
                        Next j
                    End If
                    ' The factor is recomputed for each column, so rounding error falls on later
                    ' columns. Example: 300 left over for two flexible columns of 100 and 50
                    ' (total 150) gives the first 200. The second then takes the remaining 100.
                    For j As Integer = 0 To columns.Length - 1
                        Dim column As ColumnDefinition = columns(j)
                        If column.MinWidth = Integer.MinValue Then
                            column.MinWidth = 0
                        ElseIf minWidths(j) = 0 Then
                            Dim factor As Double = CDbl(availableWidth) / totalWidth
                            totalWidth -= column.MinWidth
                            ' When this is the last counted column, it takes all remaining width
                            ' and absorbs rounding.
                            If totalWidth = 0 Then
                                column.MinWidth = availableWidth
                            Else
                                column.MinWidth = CInt(column.MinWidth * factor)
                            End If
                            availableWidth -= column.MinWidth
                        End If
                    Next j
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns display text for one cell. In grid mode, index and column together select a grid
        ''' cell. In other modes, index is a row in Items and column indexes Context.Columns.
        ''' Header, thumbnail and non-detail rows give an empty string.
        ''' </summary>
        Public Overrides Function GetCellText(ByVal index As Integer, ByVal column As Integer) As String
            If index < 0 Then
                Return ""
            End If
            If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                ' Grid cells show only the theme's LabelTag. An empty cell returns an empty
                ' string.
                Dim cellTrack As MediaFile = Me.GetTrackByIndex(index * Me.ColumnsPerRow + column)
                If cellTrack Is Nothing Then
                    Return ""
                End If
                Return cellTrack.GetTagValue(Me.Context.Theme.LabelTag)
            End If
            ' Text is blank when Rows is Nothing and the view is a thumbnail or the row is a group
            ' header with no track. It is also blank when Rows exists and this row is not
            ' AlbumDetails.
            If (Me.Rows Is Nothing AndAlso (Me.ViewMode = ThumbnailMode.Thumbnail OrElse (Me.Context.SecondaryTag <> HeaderMode.Artwork AndAlso Me.Items(index).Track Is Nothing))) OrElse (Me.Rows IsNot Nothing AndAlso Me.Rows(index).Kind <> RowKind.AlbumDetails) Then
                Return ""
            End If
            Dim key As TagCode = Me.Context.Columns(column).Code
            Dim track As MediaFile = Me.Items(index).Track
            Select Case key
                Case TagCode.StatusAlert
                    ' LayoutMode, when set, supplies the alert text in place of the track's own
                    ' status message.
                    If Me.LayoutMode Is Nothing Then
                        Return track.GetStatusMessage()
                    Else
                        Return Me.LayoutMode(track)
                    End If
                Case TagCode.Rank
                    ' Expanded views show a 1-based position with a dot, for example index 4 gives
                    ' "5.". Otherwise the stored Rank tag is parsed, so "07" shows as "7" and text
                    ' that does not parse shows blank.
                    If Me.Context.Expanded Then
                        Return CStr(If(Me.RankByPosition, index, Me.Items(index).Index) + 1) & "."
                    End If
                    Dim ranking As Integer
                    If Not Integer.TryParse(track.GetTagValue(TagCode.Rank), ranking) Then
                        Return ""
                    End If
                    Return ranking.ToString()
                ' This fixed set of tag codes is formatted through the track indexer in display
                ' mode rather than returned as raw tag values.
                Case 109, 110, 111, 112, 113, 122, 123, 124, 125, 135, 136, 137, 138, 139, 140, 141, 149, 150, 151, 152, 153, 154, 155, 156, 157, 185, 186, 187, 188, 189, 190, 191, 194, 195, 196, 197, 198, 199, 200, 201, 202, 203, 204, 205, 206, 207, 208, 209, 210, 211
                    Return track(key, FormatMode.Display)
                Case TagCode.Playlists
                    ' Until playlist names are loaded, the cell shows "..." and sets
                    ' _awaitingHandle on the owner.
                    If Not Me.Owner._playlistsLoaded Then
                        Me.Owner._awaitingHandle = True
                        Return "..."
                    End If
                    Return AppState.AppHost.GetPlaylistNames(track, True)
                Case TagCode.EpisodeDescription
                    ' Line breaks become two spaces so the text fits on one row, and the result is
                    ' cut to 1024 characters.
                    Dim description As String = track.GetTagValue(key).Replace(Environment.NewLine, "  ")
                    If description.Length > 1024 Then
                        description = description.Substring(0, 1024)
                    End If
                    Return description
                Case TagCode.FileSize
                    Dim sizeText As String = track.GetTagValue(TagCode.FileSize)
                    ' A value that contains a space is treated as already formatted. A plain byte
                    ' count is formatted for display, and anything that does not parse is shown
                    ' unchanged.
                    If sizeText.IndexOf(" "c) <> -1 Then
                        Return sizeText
                    End If
                    Dim size As Long
                    If Not Long.TryParse(sizeText, size) Then
                        Return sizeText
                    End If
                    Return TextUtilities.FormatFileSize(size)
                Case TagCode.RelativeVolumeAdjustment
                    Dim volume As Integer
                    If Not Integer.TryParse(track.GetTagValue(TagCode.RelativeVolumeAdjustment), volume) Then
                        Return ""
                    End If
                    ' Example: a stored 128 gives 128 * 100 / 255 = 50.2, which CInt rounds to 50,
                    ' so the cell shows "50%".
                    Return CStr(CInt(volume * 100 / 255)) & "%"
                Case Else
                    Return track.GetTagValue(key)
            End Select
        End Function

        ''' <summary>
        ''' Decides whether a point counts as being on text, using different rules for each view
        ''' mode. Points outside any row return False.
        ''' </summary>
        Protected Overrides Function IsPointOnText(ByVal ptItem As Point) As Boolean
            Dim hit As GridRowInfo = Me.GetHitTestInfo(ptItem)
            If hit.Index = -1 Then
                Return False
            End If
            If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                Select Case Me.Rows(hit.Index).Kind
                    Case RowKind.AlbumHeader, RowKind.AlbumDetails
                        ' In the grid, header and detail rows count only where a valid cell lies
                        ' under the point. All other row kinds count everywhere.
                        Return Me.IsValidIndex(Me.GetIndexAtPoint(ptItem))
                    Case Else
                        Return True
                End Select
            End If
            If Me.ViewMode = ThumbnailMode.Thumbnail Then
                Dim value As String = Me.Items(hit.Index).Track.GetTagValue(Me.GetTagCodeAtPoint(ptItem))
                ' Thumbnail text starts after the square artwork plus a scaled gap. It starts a
                ' scaled 13 further right on the playing row while playback runs. The hit must
                ' fall left of the measured end of the tag text.
                Dim textLeft As Integer = Me.RowHeight + DisplayScale.ScaleTable(3)
                If hit.Index = Me.PlayingIndex AndAlso PlaybackService.IsPlaying() Then
                    textLeft = textLeft + DisplayScale.ScaleTable(13)
                End If
                Return hit.Location.X <= textLeft + TextRenderHelper.MeasureText(value, Fonts.BaseFont).Width
            End If
            If Me.Rows IsNot Nothing Then
                Select Case Me.Rows(hit.Index).Kind
                    Case RowKind.AlbumHeader, RowKind.AlbumDetails
                        Return MyBase.IsPointOnText(ptItem)
                    Case Else
                        Return True
                End Select
            End If
            ' Group header rows, which have no track, count as text across their whole width.
            If Me.Context.SecondaryTag <> HeaderMode.Artwork AndAlso Me.Items(hit.Index).Track Is Nothing Then
                Return True
            End If
            Return MyBase.IsPointOnText(ptItem)
        End Function

        Public Function IsMouseOverItem() As Boolean
            ' Converts the screen mouse position to client coordinates before hit-testing.
            Return Me.HitTestItem(Me.PointToClient(MousePosition))
        End Function

        ''' <summary>
        ''' Only the large-album and grid-album modes report item hits. Every other mode returns
        ''' False.
        ''' </summary>
        Protected Overrides Function HitTestItem(ByVal ptItem As Point) As Boolean
            Dim hit As GridRowInfo = Me.GetHitTestInfo(ptItem)
            Dim index As Integer = hit.Index
            If index = -1 Then
                Return False
            End If
            Select Case Me.ViewMode
                Case ThumbnailMode.LargeAlbumAndTracks
                    ' A hit needs column 0 and a row that falls within AlbumMinRows rows of the
                    ' row returned by GetSelectedIndex.
                    Return hit.Column = 0 AndAlso index >= Me.Rows(index).GetSelectedIndex() AndAlso index < Me.Rows(index).GetSelectedIndex() + Me.AlbumMinRows
                Case ThumbnailMode.GridAlbumAndTracks
                    Dim row As AlbumRow = Me.Rows(index)
                    ' Grid hits cover the album's bounds, plus any artwork or artwork spacer row.
                    Return Me.GetAlbumBounds(index).Contains(ptItem) OrElse row.Kind = RowKind.Artwork OrElse row.Kind = RowKind.ArtworkSpacer
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Runs the base reset first, then clears this grid's own data and hover state.
        ''' </summary>
        Public Overrides Sub OnResetRequested(Optional ByVal redraw As Boolean = True)
            MyBase.OnResetRequested(redraw)
            Me.ResetState()
        End Sub

        Private Sub ResetState()
            Me.IsLoaded = False
            Me.ItemCount = 0
            ' Empty arrays rather than Nothing let loops over Items and CellIndex run zero times.
            ' Rows is set to Nothing, which sends later queries down the Items-only path.
            Me.Items = New TrackRow(-1) {}
            Me.Rows = Nothing
            Me.CellIndex = New Integer(-1, -1) {}
            Me.ClearSelection()
            Me.ClickBounds = Rectangle.Empty
            Me.ResetHotItem()
        End Sub

        ''' <summary>
        ''' Clears the hover rectangle, the hot cell and column, and the active tag together, so no
        ''' stale hover survives.
        ''' </summary>
        Private Sub ResetHotItem()
            Me.HoverBounds = Rectangle.Empty
            Me.HotCellIndex = -1
            Me.HotColumnIndex = -1
            Me.ActiveTag = TagCode.None
        End Sub

        ''' <summary>
        ''' Uses the same row walk as GetVisibleTracks but only counts, and returns 0 until the grid
        ''' is loaded.
        ''' </summary>
        Public Function CountVisibleItems() As Integer
            Dim count As Integer = 0
            If Not Me.IsLoaded Then
                Return 0
            End If
            If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                If Me.CellIndex IsNot Nothing Then
                    ' In grid mode, every filled cell in an AlbumDetails row counts as one.
                    For i As Integer = 0 To Me.Rows.Length - 1
                        If Me.Rows(i).Kind = RowKind.AlbumDetails Then
                            For j As Integer = 0 To Me.ColumnCount - 1
                                If Me.CellIndex(i, j) <> -1 Then
                                    count += 1
                                End If
                            Next j
                        End If
                    Next i
                End If
                Return count
            End If
            Dim groupId As Integer = -1
            For i As Integer = 0 To Me.Items.Length - 1
                Dim row As TrackRow = Me.Items(i)
                If row.IsValid() Then
                    If Me.Context.PrimaryTag <> GroupMode.Details Then
                        ' Under a non-Details grouping, a group that holds several ungrouped
                        ' tracks counts all of its tracks instead of one row.
                        If Me.Groups(i).HasMultipleUngrouped() Then
                            count += Me.Groups(i).Tracks.Count
                            Continue For
                        End If
                    ElseIf Me.ShowChildTracks AndAlso i < Me.Rows.Length AndAlso Me.Rows(i).RowIndex <> groupId Then
                        count += Me.GetChildCount(groupId)
                        groupId = Me.Rows(i).RowIndex
                    End If
                    count += 1
                End If
            Next i
            If Me.ShowChildTracks Then
                count += Me.GetChildCount(groupId)
            End If
            Return count
        End Function

        ''' <summary>
        ''' Returns tracks in display order. Marker is set to the list position of the focused item,
        ''' or -1 when no item has focus.
        ''' </summary>
        Public Function GetVisibleTracks() As IndexedList(Of MediaFile)
            If Not Me.IsLoaded Then
                Return New IndexedList(Of MediaFile)()
            End If
            Dim focusedIndex As Integer = -1
            ' Focus is read only on the UI thread. Calls from other threads leave focusedIndex at
            ' -1.
            If Not Me.InvokeRequired AndAlso Me.Focused Then
                focusedIndex = Me.GetFocusedIndex()
            End If
            If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                ' With no focus and no filter, the whole Tracks array is returned in its own order
                ' and Marker is not set.
                If focusedIndex < 0 AndAlso Me.LastFilter Is Nothing Then
                    Dim allTracks As New IndexedList(Of MediaFile)()
                    allTracks.AddRange(Me.Tracks)
                    Return allTracks
                End If
                ' The arrays are sized for every track, then trimmed to the number of filled
                ' cells.
                Dim trackCount As Integer = Me.Tracks.Length
                Dim trackIds(trackCount - 1) As Integer
                Dim positions(trackCount - 1) As Integer
                Dim n As Integer = 0
                For i As Integer = 0 To Me.Rows.Length - 1
                    If Me.Rows(i).Kind = RowKind.AlbumDetails Then
                        For j As Integer = 0 To Me.ColumnCount - 1
                            If Me.CellIndex(i, j) <> -1 Then
                                trackIds(n) = Me.CellIndex(i, j)
                                positions(n) = i * Me.ColumnsPerRow + j
                                n += 1
                            End If
                        Next j
                    End If
                Next i
                If n < trackIds.Length Then
                    Array.Resize(trackIds, n)
                    Array.Resize(positions, n)
                End If
                ' Sorting by track id while carrying positions puts the list in Tracks order.
                ' Example: positions 0, 1 and 5 holding ids 7, 2 and 4 sort to ids 2, 4 and 7 with
                ' positions 1, 5 and 0.
                Array.Sort(trackIds, positions)
                Dim gridTracks As New IndexedList(Of MediaFile)(trackIds.Length)
                For k As Integer = 0 To trackIds.Length - 1
                    ' Marker is matched by grid position, so it follows the focused cell through
                    ' the sort.
                    If positions(k) = focusedIndex Then
                        gridTracks.Marker = gridTracks.Count
                    End If
                    gridTracks.Add(Me.Tracks(trackIds(k)))
                Next k
                Return gridTracks
            End If
            Dim result As New IndexedList(Of MediaFile)(Me.Items.Length)
            result.Marker = -1
            Dim groupId As Integer = -1
            For i As Integer = 0 To Me.Items.Length - 1
                Dim row As TrackRow = Me.Items(i)
                If row.IsValid() Then
                    If Me.Context.PrimaryTag <> GroupMode.Details Then
                        Dim albumGroup As AlbumGroup = Me.Groups(i)
                        ' Multi-track groups add all their tracks. Marker points at the first of
                        ' them when the group row has focus.
                        If albumGroup.HasMultipleUngrouped() Then
                            If i = focusedIndex Then
                                result.Marker = result.Count
                            End If
                            result.AddRange(Me.Groups(i).Tracks)
                            Continue For
                        End If
                    ElseIf Me.ShowChildTracks AndAlso i < Me.Rows.Length AndAlso Me.Rows(i).RowIndex <> groupId Then
                        Me.AddChildTracks(result, groupId)
                        groupId = Me.Rows(i).RowIndex
                    End If
                    If i = focusedIndex Then
                        result.Marker = result.Count
                    End If
                    result.Add(row.Track)
                End If
            Next i
            If Me.ShowChildTracks Then
                Me.AddChildTracks(result, groupId)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Returns the first track of the current selection, or Nothing when nothing is selected.
        ''' </summary>
        Public Function GetFirstTrack() As MediaFile
            Dim selected As List(Of MediaFile) = Me.GetSelectedTracks()
            If selected.Count <> 0 Then
                Return selected(0)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns visible tracks when everything is selected. Otherwise it returns the selected
        ''' tracks in display order, or in track order for grid mode, with Marker at the focused
        ''' item.
        ''' </summary>
        Public Function GetSelectedTracks() As IndexedList(Of MediaFile)
            If Me.AllSelected Then
                Return Me.GetVisibleTracks()
            End If
            Dim list As New IndexedList(Of MediaFile)()
            If Not Me.IsLoaded Then
                Return list
            End If
            If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                ' Grid selections come back ordered by track id through GetSortedIndices. Empty
                ' positions are skipped.
                Dim indices() As Integer = Me.GetSortedIndices()
                For i As Integer = 0 To indices.Length - 1
                    Dim track As MediaFile = Me.GetTrackByIndex(indices(i))
                    If track IsNot Nothing Then
                        list.Add(track)
                    End If
                Next i
            Else
                Dim marker As Integer = -1
                Dim groupId As Integer = -1
                Dim focusedIndex As Integer = Me.GetFocusedIndex()
                ' When child tracks are shown but Rows is Nothing, nothing is added and the result
                ' is an empty list with Marker -1.
                If Not Me.ShowChildTracks OrElse Me.Rows IsNot Nothing Then
                    For Each i As Integer In Me.Selection
                        If Me.Context.PrimaryTag <> GroupMode.Details Then
                            Dim albumGroup As AlbumGroup = Me.Groups(i)
                            If albumGroup.HasMultipleUngrouped() Then
                                If i = focusedIndex Then
                                    marker = list.Count
                                End If
                                list.AddRange(Me.Groups(i).Tracks)
                                Continue For
                            End If
                        ElseIf Me.ShowChildTracks AndAlso i < Me.Rows.Length AndAlso Me.Rows(i).RowIndex <> groupId Then
                            ' Unlike GetVisibleTracks, child tracks are added here only for groups
                            ' whose album is expanded.
                            If Me.IsAlbumExpanded(groupId) Then
                                Me.AddChildTracks(list, groupId)
                            End If
                            groupId = Me.Rows(i).RowIndex
                        End If
                        If i = focusedIndex Then
                            marker = list.Count
                        End If
                        ' Marker is set before this validity check, so it may point at the next
                        ' track that gets added.
                        If Me.Items(i).IsValid() Then
                            list.Add(Me.Items(i).Track)
                        End If
                    Next
                    If Me.ShowChildTracks AndAlso Me.IsAlbumExpanded(groupId) Then
                        Me.AddChildTracks(list, groupId)
                    End If
                End If
                list.Marker = marker
            End If
            Return list
        End Function

        ''' <summary>
        ''' Bounds-checked access to Tracks. Out-of-range indices return Nothing.
        ''' </summary>
        Public Function GetTrackAt(ByVal index As Integer) As MediaFile
            If index < 0 OrElse index >= Me.Tracks.Length Then
                Return Nothing
            End If
            Return Me.Tracks(index)
        End Function

        ''' <summary>
        ''' Decodes each selected position into a row and column, keeps those that point at a filled
        ''' cell, and returns the positions sorted by the track id each cell holds. Example: with
        ''' ColumnsPerRow 4, position 9 is row 2, column 1.
        ''' </summary>
        Private Function GetSortedIndices() As Integer()
            Dim selectedCount As Integer = Me.Selection.GetCount()
            Dim trackIds(selectedCount - 1) As Integer
            Dim positions(selectedCount - 1) As Integer
            Dim n As Integer = 0
            For Each i As Integer In Me.Selection
                Dim header As Integer = i \ Me.ColumnsPerRow
                Dim col As Integer = i Mod Me.ColumnsPerRow
                If header < Me.Rows.Length AndAlso col < Me.ColumnCount AndAlso Me.CellIndex(header, col) <> -1 Then
                    positions(n) = i
                    trackIds(n) = Me.CellIndex(header, col)
                    n += 1
                End If
            Next
            If n < trackIds.Length Then
                Array.Resize(trackIds, n)
                Array.Resize(positions, n)
            End If
            Array.Sort(trackIds, positions)
            Return positions
        End Function

        Public Overrides Sub OnCollapsedChanged(ByVal collapsed As Boolean)
            MyBase.OnCollapsedChanged(collapsed)
            ' Saved indices are appended to the current ones without removing duplicates, and only
            ' when collapsing.
            If collapsed AndAlso Me.SavedCollapsedIndices IsNot Nothing Then
                Me.CollapsedIndices.AddRange(Me.SavedCollapsedIndices)
            End If
        End Sub

        ''' <summary>
        ''' Builds a handler that selects every row or grid cell whose track has the given path and
        ''' repaints it. The handler and the current selected tracks are passed to
        ''' DragDropUtil.ResolveTracks, whose result is returned.
        ''' </summary>
        Public Function SelectMatchingTracks() As IndexedList(Of MediaFile)
            Dim handler As New ControlHandler2(
                Sub(filePath As FilePath2)
                    If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                        For i As Integer = 0 To Me.Rows.Length - 1
                            If Me.Rows(i).Kind = RowKind.AlbumDetails Then
                                For j As Integer = 0 To Me.ColumnCount - 1
                                    ' Is compares references, so only the same FilePath2 instance
                                    ' matches, not an equal path held in another object.
                                    If Me.CellIndex(i, j) <> -1 AndAlso Me.Tracks(Me.CellIndex(i, j)).Path Is filePath Then
                                        Dim index As Integer = i * Me.ColumnsPerRow + j
                                        If Not Me.Selection.ContainsIndex(index) Then
                                            Me.Selection.AddIndex(index)
                                            Me.Invalidate(Me.GetItemBounds(index))
                                        End If
                                    End If
                                Next j
                            End If
                        Next i
                        Return
                    End If
                    For i As Integer = 0 To Me.Items.Length - 1
                        Dim track As MediaFile = Me.Items(i).Track
                        If track IsNot Nothing AndAlso track.Path Is filePath AndAlso Not Me.Selection.ContainsIndex(i) Then
                            Me.Selection.AddIndex(i)
                            Me.Invalidate(Me.GetItemBounds(i))
                        End If
                    Next i
                End Sub)
            Return DragDropUtil.ResolveTracks(Me.GetSelectedTracks(), handler)
        End Function

        ''' <summary>
        ''' Returns the selection when it is large enough, and otherwise the visible tracks.
        ''' Non-Details groupings compare the resolved track count; Details compares the count of
        ''' selected indices. Example: minCount 2 with one selected group of five tracks returns
        ''' those five tracks.
        ''' </summary>
        Private Function GetTracksAtLeast(ByVal minCount As Integer) As IndexedList(Of MediaFile)
            If Me.Context.PrimaryTag <> GroupMode.Details Then
                Dim selected As IndexedList(Of MediaFile) = Me.GetSelectedTracks()
                If selected.Count >= minCount Then
                    Return selected
                End If
            ElseIf Me.Selection.GetCount() >= minCount Then
                Return Me.GetSelectedTracks()
            End If
            Return Me.GetVisibleTracks()
        End Function

        ''' <summary>
        ''' Captures the top index, the scroll fraction, the all-selected flag, the selected indices
        ''' and the selected tracks. An unloaded grid gives an empty state with -1.
        ''' </summary>
        Public Function SaveViewState(ByVal includePosition As Boolean) As PlayNode
            ' The full memory barrier makes sure the loaded flag and the arrays read below are
            ' current.
            System.Threading.Thread.MemoryBarrier()
            If Not Me.IsLoaded Then
                Return New PlayNode(-1, 0, False, Nothing, New MediaFile(-1) {})
            End If
            Dim rowCount As Integer
            If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                rowCount = If(Me.Rows Is Nothing, 0, Me.Rows.Length)
            Else
                rowCount = Me.Items.Length
            End If
            ' Example: top index 50 in 200 rows stores 0.25. Indices are stored as Nothing when
            ' everything is selected.
            Return New PlayNode(If(Not includePosition, -1, Me.GetTopIndex()), If(rowCount = 0, 0, CDbl(Me.GetTopIndex()) / rowCount), Me.AllSelected, If(Me.AllSelected, Nothing, Me.Selection.ToIndexArray()), Me.GetSelectedTracks().ToArray())
        End Function

        ''' <summary>
        ''' Rebuilds the selection, then the scroll position, from a saved state. An exception at
        ''' any step stops the restore there without propagating.
        ''' </summary>
        Public Overridable Sub RestoreViewState(ByVal info As PlayNode)
            Dim indices As New List(Of Integer)()
            Try
                ' The selection is rebuilt from the first matching source: the IsLocked flag
                ' selects every valid item; with no saved tracks, the saved indices that are still
                ' valid are used; otherwise tracks are matched by sort key.
                If info.IsLocked Then
                    If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                        For i As Integer = 0 To Me.Rows.Length - 1
                            If Me.Rows(i).Kind = RowKind.AlbumDetails Then
                                For j As Integer = 0 To Me.ColumnCount - 1
                                    If Me.CellIndex(i, j) <> -1 Then indices.Add(i * Me.ColumnsPerRow + j)
                                Next j
                            End If
                        Next i
                    Else
                        For i As Integer = 0 To Me.Items.Length - 1
                            If Me.Items(i).IsValid() Then indices.Add(i)
                        Next i
                    End If
                ElseIf info.Items Is Nothing Then
                    For n As Integer = 0 To info.Indices.Length - 1
                        Dim i As Integer = info.Indices(n)
                        If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                            If Me.IsValidIndex(i) Then
                                indices.Add(i)
                            End If
                        ElseIf i < Me.Items.Length AndAlso Me.Items(i).IsValid() Then
                            indices.Add(i)
                        End If
                    Next n
                ElseIf info.Items.Length > 0 Then
                    ' The set of sort keys lets each row be tested in constant time. Duplicate
                    ' keys collapse into one entry.
                    Dim keys As New HashSet(Of Long)(info.Items.Length)
                    For n As Integer = 0 To info.Items.Length - 1
                        keys.Add(info.Items(n).GetSortKey())
                    Next n
                    If Me.ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                        For i As Integer = 0 To Me.Rows.Length - 1
                            If Me.Rows(i).Kind = RowKind.AlbumDetails Then
                                For j As Integer = 0 To Me.ColumnCount - 1
                                    Dim trackId As Integer = Me.CellIndex(i, j)
                                    ' Track ids are checked against Tracks.Length, since the saved
                                    ' state may not match the current arrays.
                                    If trackId <> -1 AndAlso trackId < Me.Tracks.Length AndAlso keys.Contains(Me.Tracks(trackId).GetSortKey()) Then
                                        indices.Add(i * Me.ColumnsPerRow + j)
                                    End If
                                Next j
                            End If
                        Next i
                    Else
                        For i As Integer = 0 To Me.Items.Length - 1
                            If Me.Items(i).IsValid() AndAlso keys.Contains(Me.Items(i).Track.GetSortKey()) Then indices.Add(i)
                        Next i
                    End If
                End If
                ' The old selection is cleared only after all candidates are gathered, so the
                ' lookups above read the previous layout unchanged.
                Me.ClearSelection()
                If indices.Count > 0 Then
                    Me.Selection.AddIndices(indices)
                ElseIf info.Indices IsNot Nothing AndAlso info.Indices.Length > 0 Then
                    Me.AnchorIndex = info.Indices(0)
                    Dim nextIndex As Integer = Me.FindNextIndex(0, True)
                    If nextIndex <> -1 Then Me.Selection.AddIndex(nextIndex)
                    info.IsSkipped = True
                End If
                ' Scroll priority: explicit Position, then the focused item when queued, then the
                ' saved top index, then the fraction times ItemCount, then the first saved track,
                ' and finally the top. Example: a fraction of 0.25 with 400 items scrolls to 100.
                If info.Position <> -1 Then
                    Me.ScrollToIndex(info.Position, 1)
                ElseIf info.IsQueued Then
                    Me.ScrollToIndex(Me.GetFocusedIndex(), 1)
                ElseIf info.Id <> -1 Then
                    Me.SetTopIndex(info.Id)
                ElseIf info.Weight >= 0.0 Then
                    Me.SetTopIndex(CInt(info.Weight * Me.ItemCount))
                ElseIf info.Items IsNot Nothing AndAlso info.Items.Length > 0 Then
                    Me.SelectTrackRow(info.Items(0))
                Else
                    Me.SetTopIndex(0)
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the track array under _syncLock and clears data derived from the old array. An
        ''' empty or Nothing array also resets HeaderCount and LastFilter. IsLoaded is not changed
        ''' here.
        ''' </summary>
        Public Sub SetTracks(ByVal newTracks As MediaFile(), ByVal grouped As Boolean)
            SyncLock Me._syncLock
                Me.ModifiedIndices.Clear()
                Me.HeaderColumns = Nothing
                Me.Tracks = newTracks
                Me.HasGroups = grouped
                If newTracks Is Nothing OrElse newTracks.Length = 0 Then
                    Me.HeaderCount = 0
                    Me.LastFilter = Nothing
                End If
            End SyncLock
        End Sub
    End Class
End Class
