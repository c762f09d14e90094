' Rebuilds and publishes the row layout of a track list that shows plain track details,
' thumbnails, or albums with their tracks beside cover art. RebuildLayout filters the source
' tracks into FixedColumns, then, for the current display style, inserts separator, header, disc,
' recording, blank and spacer rows. It builds parallel arrays of TrackRow items and AlbumRow
' descriptors, plus a row-by-column index into Tracks for the grid album style. CommitLayout
' copies those arrays into Items, Rows and CellIndex, sets the row count and restores view state,
' and RebuildAndCommit runs the two in that order under _syncLock. SelectTracks, edit activation
' and the scroll handlers then work against the committed arrays.
Partial Friend Class TrackListView
    Inherits GridControlBase

    Partial Protected Class AlbumTrackGrid
        Inherits GridControlBase.ListItemBase

        ''' <summary>
        ''' Filter from the last rebuild that was given a real count; a later call with filterCount
        ''' -1 reuses it.
        ''' </summary>
        Protected LastFilter As BitArray
        ''' <summary>
        ''' Holds the filterCount paired with LastFilter, not a header total; it is reused the same
        ''' way and becomes the owner's RankInsertIndex.
        ''' </summary>
        Protected HeaderCount As Integer
        Protected Rows() As AlbumRow
        ''' <summary>
        ''' Working row list built by RebuildLayout and committed to Items; in the grid album style
        ''' it ends up empty, because CellIndex indexes Tracks directly.
        ''' </summary>
        Protected FixedColumns() As TrackRow
        ''' <summary>
        ''' AlbumRow descriptors committed to Rows: parallel to FixedColumns in the list album
        ''' styles, one per visual row in the grid style, and Nothing in the detail and thumbnail
        ''' styles.
        ''' </summary>
        Protected Cells() As AlbumRow
        ''' <summary>
        ''' Grid style only: rows by columns of indexes into Tracks, with -1 for an empty cell or a
        ''' row holding no tracks; committed to CellIndex.
        ''' </summary>
        Protected FixedWidths(,) As Integer
        ''' <summary>
        ''' Grid style only: summed duration per album key; an album key seen again in a later run
        ''' adds to the same total.
        ''' </summary>
        Protected AlbumTotals As Dictionary(Of Long, Duration)
        Protected ColumnCount As Integer
        Protected ShowAlbumHeaders As Boolean
        Protected ShowRatings As Boolean
        Protected HeaderInfoTag As MusicBee.Media.TagCode
        Protected ShowSpacer As Boolean
        Protected HeaderRowCount As Integer
        Protected AlternateRows As BitArray
        ''' <summary>
        ''' One CollapseSpan per album whose tracks run past the cover height while
        ''' CollapseLongAlbums is on, giving the album's header position and the count of those
        ''' tracks.
        ''' </summary>
        Protected Cells2() As CollapseSpan
        ''' <summary>
        ''' Header positions of albums the user has expanded; their tracks stay in the rows even
        ''' when long albums collapse.
        ''' </summary>
        Protected ReadOnly ExpandedHeaders As List(Of Integer)
        ''' <summary>
        ''' Parallel to OverflowTracks: OverflowHeaders(k) is the header position of the album whose
        ''' hidden tracks are OverflowTracks(k).
        ''' </summary>
        Protected OverflowHeaders() As Integer
        Protected OverflowTracks()() As MediaFile
        Protected CompactMode As Boolean
        Protected CollapseLongAlbums As Boolean
        ''' <summary>
        ''' Whole rows covered by album art, the truncated value of FractionalRows; for example 4.95
        ''' gives 4.
        ''' </summary>
        Protected AlbumMinRows As Integer
        Protected FractionalRows As Double
        Protected LayoutVersion As Integer
        Protected ClickBounds As Rectangle
        Protected ForceRepaint As Boolean

        ''' <summary>
        ''' filterCount -1 means "reuse LastFilter and HeaderCount"; any other value replaces them.
        ''' When a filter is used, FixedColumns is sized from filterCount, so it must equal the
        ''' number of set bits among the tracks scanned. Must run before CommitLayout, which reads
        ''' the arrays built here.
        ''' </summary>
        Public Sub RebuildLayout(filter As BitArray, filterCount As Integer)
            SyncLock _syncLock
                LayoutVersion += 1
                ' Tracks is read before ResetState and held for the whole rebuild.
                Dim allTracks = Tracks

                ResetState()

                If filterCount <> -1 Then
                    LastFilter = filter
                    HeaderCount = filterCount
                Else
                    filter = LastFilter
                    filterCount = HeaderCount
                End If

                ' With no filter, every track is kept. Outside the grid style an existing
                ' HeaderColumns array is reused as is; otherwise each track gets a TrackRow
                ' holding its position in Tracks.
                If filter Is Nothing Then
                    If HeaderColumns IsNot Nothing AndAlso ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
                        FixedColumns = HeaderColumns
                    Else
                        ReDim FixedColumns(allTracks.Length - 1)
                        For j As Integer = 0 To allTracks.Length - 1
                            FixedColumns(j) = New TrackRow(j, allTracks(j))
                        Next
                    End If
                Else
                    ReDim FixedColumns(filterCount - 1)
                    Dim x As Integer = 0
                    ' Reusing HeaderColumns entries keeps their own Index values. New TrackRows
                    ' take j, the track's position in Tracks, so filtered rows still point back to
                    ' their source position.
                    If HeaderColumns IsNot Nothing AndAlso ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
                        For j As Integer = 0 To HeaderColumns.Length - 1
                            If filter(j) Then
                                FixedColumns(x) = HeaderColumns(j)
                                x += 1
                            End If
                        Next
                    Else
                        For j As Integer = 0 To allTracks.Length - 1
                            If filter(j) Then
                                FixedColumns(x) = New TrackRow(j, allTracks(j))
                                x += 1
                            End If
                        Next
                    End If
                End If

                LayoutVersion = InitialVersion
                Cells2 = Nothing
                OverflowHeaders = Nothing
                OverflowTracks = Nothing

                ' Groups, stripe flags and cached aggregates all describe the previous layout, so
                ' they are dropped before any style rebuilds them.
                AlbumGroups.Clear()
                AlternateRows = Nothing
                AppState.AggregateFunctions.ResetCache()

                Select Case Context.Style
                    Case ThumbnailMode.TrackDetail

                        ' Inserts a separator TrackRow(-1, Nothing) wherever the secondary tag
                        ' value changes, compared case-insensitively in the current culture. lastV
                        ' starts as Nothing, and String.Compare ranks Nothing below every string,
                        ' including an empty one, so the first track is always preceded by a
                        ' separator.
                        If Context.SecondaryTag <> 0 Then

                            Dim l As New List(Of TrackRow)(FixedColumns.Length * 5 \ 4)
                            Dim lastV As String = Nothing
                            For j As Integer = 0 To FixedColumns.Length - 1
                                Dim row = FixedColumns(j)
                                Dim v = row.Track.GetTagValue(Context.SecondaryTag)
                                If String.Compare(v, lastV, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                                    lastV = v
                                    l.Add(New TrackRow(-1, Nothing))
                                End If
                                l.Add(row)
                            Next
                            ' Stripes restart after every separator. For the rows separator, A, B,
                            ' C the flags are False, False, True, False, so the first track of
                            ' each section is never striped.
                            AlternateRows = New BitArray(l.Count)
                            Dim z As Boolean = False
                            For j As Integer = 0 To l.Count - 1
                                If l(j).Track Is Nothing Then
                                    z = False
                                    AlternateRows(j) = False
                                Else
                                    AlternateRows(j) = z
                                    z = Not z
                                End If
                            Next
                            FixedColumns = l.ToArray
                        End If

                        ' Keeps only the first row of each primary-tag group and records every
                        ' track of the group in a matching AlbumGroup. Separators pass through
                        ' with an empty AlbumGroup, so AlbumGroups stays index-aligned with the
                        ' kept rows, and they reset the last values so a new group always starts
                        ' after them. Example: A1, A2, B1 grouped by album keep A1 and B1, with
                        ' groups {A1, A2} and {B1}.
                        If Context.PrimaryTag <> 0 Then

                            Dim l As New List(Of TrackRow)(FixedColumns.Length)
                            AlbumGroups.Clear()
                            Dim lastV As String = Nothing
                            Dim lastVA As Long = Long.MaxValue
                            Dim siList As List(Of MediaFile) = Nothing
                            For j As Integer = 0 To FixedColumns.Length - 1
                                Dim row = FixedColumns(j)
                                If row.Index = -1 Then
                                    l.Add(row)
                                    AlbumGroups.Add(New AlbumGroup)
                                    lastV = Nothing
                                    lastVA = Long.MaxValue
                                Else
                                    Dim newGrp As Boolean
                                    ' Album grouping compares album keys rather than text. A track
                                    ' with no album always starts its own group, even when its key
                                    ' equals the previous one.
                                    If Context.PrimaryTag = MusicBee.Media.TagCode.Album Then
                                        Dim thisVA = row.Track.GetAlbumKey()
                                        newGrp = thisVA <> lastVA OrElse Not row.Track.HasAlbum()
                                        lastVA = thisVA
                                    Else
                                        Dim v = row.Track.GetTagValue(Context.PrimaryTag)
                                        newGrp = String.Compare(v, lastV, StringComparison.OrdinalIgnoreCase) <> 0
                                        lastV = v
                                    End If
                                    If newGrp Then
                                        l.Add(row)
                                        siList = New List(Of MediaFile)
                                        AlbumGroups.Add(New AlbumGroup(siList))
                                    End If
                                    siList.Add(row.Track)
                                End If
                            Next
                            FixedColumns = l.ToArray
                        End If

                        ' These styles draw straight from FixedColumns, so the album descriptors
                        ' and totals from an earlier layout are cleared.
                        Cells = Nothing
                        AlbumTotals = Nothing
                    Case ThumbnailMode.Thumbnail

                        Cells = Nothing
                        AlbumTotals = Nothing

                    Case ThumbnailMode.SmallAlbumAndTracks, ThumbnailMode.LargeAlbumAndTracks

                        Dim first As Boolean = True
                        Dim currAg As Long = Long.MaxValue
                        Dim currGroup As String = Nothing
                        Dim currGroup2 As String = Nothing
                        Dim currRec As String = Nothing
                        Dim currDisc As String = Nothing
                        Dim trackCount As Integer = 0
                        Dim currAlbum As MediaFile = Nothing
                        Dim currHeader As Integer = -1
                        Dim gp As String = Nothing
                        Dim gp2 As String = Nothing
                        Dim firstT As Boolean

                        Dim grpCode = Context.Theme.GroupTagCodes(0)
                        Dim grpCode2 = Context.Theme.GroupTagCodes(1)
                        Dim recCode = Context.Theme.RecordingTag
                        ' Recording rows are inserted only by the list album styles, and never
                        ' while long albums collapse.
                        Dim hasRec = recCode <> 0 AndAlso Not CollapseLongAlbums
                        Dim addSpacer As Boolean = True
                        Dim currOdd As Boolean

                        Dim l As New List(Of AlbumRow)(FixedColumns.Length * 3 \ 2)

                        If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                            Dim totals As New Dictionary(Of Long, Duration)(1597)
                            ' Rows needed to show the viewport, rounded up; for example, a height
                            ' of 500 with CoverRowHeight 120 gives (500 + 119) \ 120 = 5.
                            Dim maxCover = (ClientSize.Height + CoverRowHeight - 1) \ CoverRowHeight
                            ' Kept in step with l: Nothing for a row without track cells,
                            ' otherwise one track index per column.
                            Dim rowMap As New List(Of Integer())
                            Dim rowContents As New List(Of Integer)(16)
                            Dim i As Integer = 0
                            ' With album headers hidden, a leading blank row takes the place of
                            ' the first header.
                            If FixedColumns.Length > 0 AndAlso Not ShowAlbumHeaders Then
                                l.Add(New AlbumRow(RowKind.Blank, -1)) : rowMap.Add(Nothing)
                            End If
                            ' Each pass lays out one album; i is advanced only inside the
                            ' cell-filling loop below, by the album's track count.
                            Do While i < FixedColumns.Length
                                Dim a = FixedColumns(i).Track
                                ' Minimum height of the album in rows: tracks with no album fill
                                ' the whole viewport height, others leave room for HeaderRowCount
                                ' header rows.
                                Dim covers = If(Not a.HasAlbum(), maxCover, maxCover - HeaderRowCount)
                                gp = a.GetTagValue(grpCode)
                                ' firstT is True when the album's group values match the current
                                ' group, meaning the album continues that group and gets blank
                                ' spacing instead of a new header.
                                firstT = String.Compare(gp, currGroup, StringComparison.OrdinalIgnoreCase) = 0
                                If grpCode2 <> 0 Then
                                    gp2 = a.GetTagValue(grpCode2)
                                    firstT = firstT AndAlso String.Compare(gp2, currGroup2, StringComparison.OrdinalIgnoreCase) = 0
                                End If
                                If Not firstT Then
                                    If currGroup IsNot Nothing Then l.Add(New AlbumRow(RowKind.Blank, currHeader)) : rowMap.Add(Nothing)
                                    currGroup = gp
                                    currGroup2 = gp2
                                    If ShowAlbumHeaders Then
                                        l.Add(New AlbumRow(RowKind.Header, -1)) : rowMap.Add(Nothing)
                                        l.Add(New AlbumRow(RowKind.SubHeader, -1)) : rowMap.Add(Nothing)
                                    End If
                                Else
                                    l.Add(New AlbumRow(RowKind.Blank, -1)) : rowMap.Add(Nothing)
                                    If ShowAlbumHeaders Then
                                        l.Add(New AlbumRow(RowKind.Blank, -1)) : rowMap.Add(Nothing)
                                    End If
                                End If
                                currAg = a.GetAlbumKey()
                                Dim info As String = a.GetTagValue(HeaderInfoTag)
                                Dim ac = a.GetDurationValue()
                                currDisc = a.GetTagValue(MusicBee.Media.TagCode.DiscNo)
                                currRec = a.GetTagValue(recCode)
                                Dim j = i + 1
                                rowContents.Clear()
                                ' rowContents lists the album's layout in order: a positive entry
                                ' is the number of tracks in a run, and a negative entry is a
                                ' marker turned into a single row by the MarkerKind switch below.
                                If currRec.Length > 0 Then rowContents.Add(-2)
                                trackCount = 1
                                ' Scans forward from the album's second track. A recording or disc
                                ' change closes the current run and appends markers, and the album
                                ' key change (or the list end) closes the last run and adds the
                                ' album's duration to totals.
                                Do
                                    ' At the list end a keeps the last track, and the j = Length
                                    ' test short-circuits before it is compared.
                                    If j < FixedColumns.Length Then a = FixedColumns(j).Track
                                    If j = FixedColumns.Length OrElse a.GetAlbumKey() <> currAg Then
                                        rowContents.Add(trackCount)
                                        Dim total As Duration = Nothing
                                        If Not totals.TryGetValue(currAg, total) Then
                                            totals.Add(currAg, ac)
                                            Exit Do
                                        End If
                                        totals(currAg) = CType(total.Milliseconds + ac.Milliseconds, Duration)
                                        Exit Do
                                    End If
                                    If recCode <> 0 Then
                                        Dim newRec As String = a.GetTagValue(recCode)
                                        If String.Compare(newRec, currRec, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                            rowContents.Add(trackCount)
                                            If Context.Theme.SpaceBeforeRecordings AndAlso Not String.IsNullOrEmpty(newRec) Then rowContents.Add(-1)
                                            rowContents.Add(-2)
                                            trackCount = 0
                                            currDisc = a.GetTagValue(MusicBee.Media.TagCode.DiscNo)
                                            currRec = newRec
                                        End If
                                    End If
                                    ' A disc change closes the run and adds a disc marker unless
                                    ' the theme ignores discs. The check runs after the recording
                                    ' check, so a track changing both gets both markers.
                                    If String.Compare(a.GetTagValue(MusicBee.Media.TagCode.DiscNo), currDisc, StringComparison.OrdinalIgnoreCase) <> 0 AndAlso Not Context.Theme.IgnoreDiscs Then
                                        rowContents.Add(trackCount)
                                        rowContents.Add(-3)
                                        trackCount = 0
                                        currDisc = a.GetTagValue(MusicBee.Media.TagCode.DiscNo)
                                    End If
                                    ' info ends as the album's last track value, which decides
                                    ' below whether a review row is added.
                                    info = a.GetTagValue(HeaderInfoTag)
                                    ac.Milliseconds += a.GetDurationValue().Milliseconds
                                    trackCount += 1
                                    j += 1
                                Loop
                                ' Position of the album's first content row; every following row
                                ' of this album stores it as its header.
                                currHeader = l.Count
                                If ShowRatings AndAlso info.Length > 0 Then
                                    l.Add(New AlbumRow(RowKind.Review, currHeader)) : rowMap.Add(Nothing)
                                End If
                                If ShowSpacer Then l.Add(New AlbumRow(RowKind.Spacer, currHeader)) : rowMap.Add(Nothing)
                                Dim y2 As Integer = 0
                                For Each ke In rowContents
                                    If ke < 0 Then
                                        Select Case CType(ke, MarkerKind)
                                            Case MarkerKind.HEADER
                                                l.Add(New AlbumRow(RowKind.Blank, currHeader)) : rowMap.Add(Nothing)
                                            Case MarkerKind.DISC
                                                l.Add(New AlbumRow(RowKind.Disc, currHeader)) : rowMap.Add(Nothing)
                                            Case MarkerKind.REC
                                                l.Add(New AlbumRow(RowKind.Recording, currHeader))
                                                ' A recording row maps only column 0, to the track
                                                ' that starts the recording.
                                                Dim recMap(ColumnCount - 1) As Integer
                                                recMap(0) = FixedColumns(i).Index
                                                rowMap.Add(recMap)
                                        End Select
                                        y2 += 1
                                        Continue For
                                    End If
                                    trackCount = ke
                                    ' Rows for a run: the track count divided by ColumnCount,
                                    ' rounded up, but at least 2 rows for two tracks and 3 for
                                    ' three or more. Example: 5 tracks in 4 columns give 2, raised
                                    ' to 3.
                                    Dim rowCount = (trackCount - 1) \ ColumnCount + 1
                                    If trackCount > 1 AndAlso rowCount < 3 Then
                                        If trackCount = 2 Then
                                            rowCount = 2
                                        Else
                                            rowCount = 3
                                        End If
                                    End If
                                    y2 += rowCount
                                    Dim cellMap(rowCount - 1, ColumnCount - 1) As Integer
                                    Dim c = 0
                                    Dim r = 0
                                    ' Fills column by column: the first index moves down the rows
                                    ' and wraps into the next column. With 5 tracks in 3 rows,
                                    ' column 0 holds tracks 1 to 3 and column 1 holds tracks 4 and
                                    ' 5.
                                    For k = 1 To trackCount
                                        ' The stored value is Index + 1, so the array's default 0
                                        ' means an empty cell; subtracting 1 below turns it into
                                        ' -1.
                                        cellMap(c, r) = FixedColumns(i).Index + 1
                                        i += 1
                                        c += 1
                                        If c = rowCount Then
                                            c = 0
                                            r += 1
                                        End If
                                    Next
                                    For k = 0 To rowCount - 1
                                        Dim ce = New AlbumRow(RowKind.Track, currHeader)
                                        ' Even rows within each run are marked, so striping
                                        ' restarts with every run.
                                        ce.SetMarked((k And 1) = 0)
                                        l.Add(ce)
                                        Dim map(ColumnCount - 1) As Integer
                                        For f = 0 To ColumnCount - 1
                                            Dim val = cellMap(k, f) - 1
                                            map(f) = val
                                        Next
                                        rowMap.Add(map)
                                    Next
                                Next
                                ' y2 counts only marker and track rows, not review or spacer rows,
                                ' and blank rows are added until the album reaches its minimum
                                ' height.
                                Do While y2 < covers
                                    y2 += 1
                                    l.Add(New AlbumRow(RowKind.Blank, currHeader)) : rowMap.Add(Nothing)
                                Loop
                            Loop
                            ' Flattens rowMap into the rectangular index that CommitLayout exposes
                            ' as CellIndex, with -1 filling every row that has no track cells.
                            Dim rowMap3(rowMap.Count - 1, ColumnCount - 1) As Integer
                            For j2 = 0 To rowMap.Count - 1
                                For i2 = 0 To ColumnCount - 1
                                    rowMap3(j2, i2) = If(rowMap(j2) Is Nothing, -1, rowMap(j2)(i2))
                                Next
                            Next
                            FixedWidths = rowMap3
                            FixedColumns = {}
                            Cells = l.ToArray
                            AlbumTotals = totals
                        Else
                            ' pl and l grow together, one TrackRow per AlbumRow, so a row's
                            ' position is the same in FixedColumns and Cells; any insert or
                            ' removal must touch both.
                            Dim pl As New List(Of TrackRow)(FixedColumns.Length * 3 \ 2)
                            Dim q As New List(Of CollapseSpan)
                            Dim y As New List(Of Integer)
                            Dim s As New List(Of MediaFile())
                            Dim rl As Integer = 0
                            Dim xa As New List(Of MediaFile)
                            ' wraplast suppresses some blank separators between albums; it applies
                            ' only outside the small album style and only when the theme asks for
                            ' no trailing spacer.
                            Dim wraplast As Boolean = ViewMode <> ThumbnailMode.SmallAlbumAndTracks AndAlso Context.Theme.NoTrailingSpacer
                            FractionalRows = ComputeRowHeight()
                            AlbumMinRows = CInt(Fix(FractionalRows))
                            Dim coverX = AlbumMinRows
                            ' Albums with fewer rows than this minimum are shown collapsed rather
                            ' than padded to the cover height.
                            Dim record = Context.Theme.MinAlbumTracks
                            For i = 0 To FixedColumns.Length - 1
                                Dim di = FixedColumns(i)
                                Dim disableHeader = False
                                Dim thisAg = di.Track.GetAlbumKey()
                                If thisAg <> currAg Then
                                    ' The small album style gives each album AlbumMinRows header
                                    ' rows, all pointing to the position of the first one.
                                    If ViewMode = ThumbnailMode.SmallAlbumAndTracks Then
                                        currHeader = pl.Count
                                        currAlbum = di.Track
                                        For j = AlbumMinRows To 1 Step -1
                                            pl.Add(New TrackRow(-1, currAlbum))
                                            l.Add(New AlbumRow(RowKind.Header, currHeader))
                                        Next
                                    Else
                                        gp = di.Track.GetTagValue(grpCode)
                                        firstT = String.Compare(gp, currGroup, StringComparison.OrdinalIgnoreCase) = 0
                                        If grpCode2 <> 0 Then
                                            gp2 = di.Track.GetTagValue(grpCode2)
                                            firstT = firstT AndAlso String.Compare(gp2, currGroup2, StringComparison.OrdinalIgnoreCase) = 0
                                        End If
                                        ' Closes the previous album's collapse data: rl counted
                                        ' its tracks from row AlbumMinRows - 1 on, and xa holds
                                        ' the tracks that were left out of the rows.
                                        If CollapseLongAlbums AndAlso rl > 0 Then
                                            q.Add(New CollapseSpan(currHeader, rl))
                                            rl = 0
                                            If xa.Count > 0 Then
                                                y.Add(currHeader)
                                                s.Add(xa.ToArray)
                                                xa.Clear()
                                            End If
                                        End If
                                        ' trackCount still holds the previous album's row count
                                        ' here. With a minimum of 3 and a two-track album before,
                                        ' withinBounds is False.
                                        Dim withinBounds As Boolean = trackCount >= record
                                        If first Then
                                            currOdd = False
                                            first = False
                                            coverX = 0
                                        ElseIf coverX < AlbumMinRows AndAlso withinBounds Then
                                            currOdd = False
                                            Do While coverX < AlbumMinRows
                                                pl.Add(New TrackRow(-1, Nothing))
                                                l.Add(New AlbumRow(RowKind.Blank, currHeader))
                                                coverX += 1
                                            Loop
                                        Else
                                            If withinBounds Then
                                                currOdd = True
                                            Else
                                                currOdd = False
                                                ' r is the first row of the short previous album. In
                                                ' compact mode a blank row just before it is dropped
                                                ' when the album above shares its group values, or
                                                ' is a row with no track. The album's rows are then
                                                ' flagged as collapsed.
                                                Dim r = l.Count - trackCount
                                                If r > 0 AndAlso CompactMode AndAlso l(r - 1).Kind = RowKind.Blank Then
                                                    r -= 1
                                                    Dim prev = pl(l(r - 1).GetRowIndex()).Track
                                                    If prev Is Nothing OrElse (String.Compare(prev.GetTagValue(grpCode), currAlbum.GetTagValue(grpCode), StringComparison.OrdinalIgnoreCase) = 0 AndAlso (grpCode2 = 0 OrElse String.Compare(prev.GetTagValue(grpCode2), currAlbum.GetTagValue(grpCode2), StringComparison.OrdinalIgnoreCase) = 0)) Then
                                                        pl.RemoveAt(r)
                                                        l.RemoveAt(r)
                                                    End If
                                                End If
                                                For j = r To l.Count - 1
                                                    Dim lVal = l(j)
                                                    lVal.SetCollapsed(True)
                                                    l(j) = lVal
                                                Next
                                                If Not CompactMode Then pl.Add(New TrackRow(-1, Nothing)) : l.Add(New AlbumRow(RowKind.Blank, -1))
                                            End If
                                            ' Visual Basic evaluates And before Or, so this reads
                                            ' (withinBounds And Not wraplast) Or ((firstT Or
                                            ' withinBounds) And (CompactMode Or (coverX >=
                                            ' AlbumMinRows And record = 0))). The separator it
                                            ' adds is collapsed when the previous album was short.
                                            If withinBounds AndAlso Not wraplast OrElse (firstT OrElse withinBounds) AndAlso (CompactMode OrElse coverX >= AlbumMinRows AndAlso record = 0) Then
                                                pl.Add(New TrackRow(-1, Nothing))
                                                Dim newheader = New AlbumRow(RowKind.Blank, currHeader)
                                                newheader.SetCollapsed(Not withinBounds)
                                                l.Add(newheader)
                                            End If
                                        End If
                                        currAlbum = di.Track
                                        If firstT Then
                                            If withinBounds Then
                                                ' A fraction above 0.9 means the art nearly fills
                                                ' one more row, so an extra locked blank row keeps
                                                ' the next album clear of it.
                                                If CompactMode OrElse Not wraplast AndAlso pl.Count > 0 AndAlso FractionalRows - AlbumMinRows > 0.9 Then
                                                    If Not currOdd Then
                                                        pl.Add(New TrackRow(-1, Nothing))
                                                        Dim q2 = New AlbumRow(RowKind.Blank, -1)
                                                        q2.SetLocked(True)
                                                        l.Add(q2)
                                                    End If
                                                End If
                                            End If
                                            currHeader = pl.Count
                                        Else
                                            ' A new group in compact mode gets a header and a
                                            ' sub-header. When currOdd, the blank just added is
                                            ' turned into the header. Either way currHeader points
                                            ' just past the sub-header, at the album's first
                                            ' content row.
                                            If CompactMode Then
                                                If currOdd Then
                                                    currHeader = pl.Count + 1
                                                    l(l.Count - 1) = New AlbumRow(RowKind.Header, -1)
                                                Else
                                                    pl.Add(New TrackRow(-1, Nothing))
                                                    l.Add(New AlbumRow(RowKind.Header, -1))
                                                    currHeader = pl.Count + 1
                                                End If
                                                pl.Add(New TrackRow(-1, Nothing))
                                                l.Add(New AlbumRow(RowKind.SubHeader, -1))
                                            Else
                                                If Not wraplast AndAlso pl.Count > 0 AndAlso FractionalRows - AlbumMinRows > 0.9 Then
                                                    pl.Add(New TrackRow(-1, Nothing))
                                                    l.Add(New AlbumRow(RowKind.Blank, -1))
                                                End If
                                                currHeader = pl.Count
                                            End If
                                            currGroup = gp
                                            currGroup2 = gp2
                                        End If
                                    End If
                                    ' Per-album counters restart; currRec is Nothing, so an album
                                    ' whose first recording value is empty gets no recording row.
                                    coverX = 0
                                    trackCount = 0
                                    currRec = Nothing
                                    currAg = thisAg
                                    currDisc = di.Track.GetTagValue(MusicBee.Media.TagCode.DiscNo)
                                    addSpacer = True
                                ElseIf String.Compare(di.Track.GetTagValue(MusicBee.Media.TagCode.DiscNo), currDisc, StringComparison.OrdinalIgnoreCase) <> 0 AndAlso Not CollapseLongAlbums AndAlso Not Context.Theme.IgnoreDiscs Then
                                    disableHeader = True
                                    currDisc = di.Track.GetTagValue(MusicBee.Media.TagCode.DiscNo)
                                    pl.Add(New TrackRow(-1, Nothing))
                                    l.Add(New AlbumRow(RowKind.Blank, currHeader))
                                    trackCount += 1
                                    coverX += 1
                                    addSpacer = True
                                End If
                                If hasRec Then
                                    Dim rec As String = di.Track.GetTagValue(recCode)
                                    If rec.Length > 0 OrElse currRec IsNot Nothing Then
                                        If String.Compare(rec, currRec, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                            ' The spacer before a recording is added only after
                                            ' the album's first row and only for a named
                                            ' recording.
                                            If Context.Theme.SpaceBeforeRecordings AndAlso coverX > 0 AndAlso Not disableHeader AndAlso Not String.IsNullOrEmpty(rec) Then pl.Add(New TrackRow(-1, Nothing)) : l.Add(New AlbumRow(RowKind.Blank, currHeader)) : trackCount += 1 : coverX += 1
                                            currRec = rec
                                            ' The recording row carries its first track, so the
                                            ' row has track data even though its index is -1.
                                            pl.Add(New TrackRow(-1, di.Track)) : l.Add(New AlbumRow(RowKind.Recording, currHeader)) : trackCount += 1 : coverX += 1
                                            addSpacer = True
                                        End If
                                    End If
                                End If
                                ' rl counts every track from row AlbumMinRows - 1 onward, hidden
                                ' or not, and becomes the CollapseSpan length.
                                If CollapseLongAlbums AndAlso coverX >= AlbumMinRows - 1 Then rl += 1
                                ' Tracks past the cover height of an album that is not expanded go
                                ' to xa and get no row at all.
                                If CollapseLongAlbums AndAlso coverX >= AlbumMinRows - 1 AndAlso Not ExpandedHeaders.Contains(currHeader) Then
                                    xa.Add(di.Track)
                                Else
                                    pl.Add(di) : trackCount += 1 : coverX += 1
                                    Dim newheader = New AlbumRow(RowKind.Track, currHeader)
                                    newheader.SetMarked(addSpacer)
                                    ' The flag is set only for rows within one row past the cover
                                    ' height, and never in the small album style.
                                    newheader.SetVisible(coverX <= AlbumMinRows + 1 AndAlso ViewMode <> ThumbnailMode.SmallAlbumAndTracks)
                                    l.Add(newheader)
                                    ' addSpacer alternates per track and is reset to True at each
                                    ' album, disc or recording break, so striping restarts there.
                                    addSpacer = Not addSpacer
                                End If
                            Next
                            ' Closing work for the final album, which the loop never reaches
                            ' because it only closes an album when the next one starts; only the
                            ' large album style does this.
                            If ViewMode = ThumbnailMode.LargeAlbumAndTracks Then
                                If CollapseLongAlbums AndAlso rl > 0 Then
                                    q.Add(New CollapseSpan(currHeader, rl))
                                    If xa.Count > 0 Then y.Add(currHeader) : s.Add(xa.ToArray)
                                End If
                                ' A final album below the minimum has its rows rebuilt as
                                ' collapsed Track or Recording rows; otherwise it is padded to the
                                ' cover height and followed by a trailing blank unless the theme
                                ' suppresses it.
                                If trackCount < record Then
                                    Dim cut As Integer = l.Count - trackCount
                                    For j2 = cut To l.Count - 1
                                        Dim lVal = New AlbumRow(If(l(j2).Kind <> RowKind.Recording, RowKind.Track, RowKind.Recording), currHeader)
                                        lVal.SetCollapsed(True)
                                        l(j2) = lVal
                                    Next
                                Else
                                    Do While coverX < AlbumMinRows
                                        coverX += 1
                                        pl.Add(New TrackRow(-1, Nothing)) : l.Add(New AlbumRow(RowKind.Blank, currHeader))
                                    Loop
                                    If Not Context.Theme.NoTrailingSpacer Then pl.Add(New TrackRow(-1, Nothing)) : l.Add(New AlbumRow(RowKind.Blank, currHeader))
                                End If
                            End If
                            FixedColumns = pl.ToArray
                            FixedWidths = Nothing
                            Cells = l.ToArray
                            AlbumTotals = Nothing
                            Cells2 = q.ToArray
                            OverflowTracks = s.ToArray
                            OverflowHeaders = y.ToArray
                        End If

                End Select

                ' Only unfiltered layouts of this grouping are renumbered, because renumbering
                ' writes the display order back into Tracks.
                If TypeOf Context.Grouping Is SmartPlaylist2 AndAlso filter Is Nothing Then
                    RenumberTracks()
                End If

                ' filterCount here is the restored value when -1 was passed, never -1 itself.
                Owner.RankInsertIndex = filterCount
                Owner.NotifyLayoutChanged(filterCount, True)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Writes the tracks back into Tracks in display order, skipping rows with no track, and
        ''' re-points each row's Index at its new slot. In the grid style FixedColumns is empty, so
        ''' nothing changes.
        ''' </summary>
        Private Sub RenumberTracks()
            If FixedColumns Is Nothing Then Exit Sub
            Dim j As Integer = 0
            For i = 0 To FixedColumns.Length - 1
                Dim r = FixedColumns(i).Track
                If r Is Nothing Then Continue For
                Tracks(j) = r
                FixedColumns(i).Index = j
                j += 1
            Next
        End Sub

        ''' <summary>
        ''' View state is captured before the rebuild, while the old layout still exists, so
        ''' CommitLayout can restore selection and scroll position afterwards.
        ''' </summary>
        Public Sub RebuildAndCommit(state As PlayNode)
            If state Is Nothing Then state = SaveViewState(False)
            RebuildLayout(LastFilter, HeaderCount)
            CommitLayout(state)
        End Sub

        ''' <summary>
        ''' Publishes the arrays built by RebuildLayout. A missing state is passed to
        ''' OnResetRequested as True.
        ''' </summary>
        Public Sub CommitLayout(state As PlayNode)
            SyncLock _syncLock
                OnResetRequested(state Is Nothing)
                Items = FixedColumns
                Rows = Cells
                CellIndex = FixedWidths
                ' The grid style counts rows from the first dimension of CellIndex, because its
                ' Items array is empty.
                Owner.SetRowCount(If(ViewMode = ThumbnailMode.GridAlbumAndTracks, CellIndex.GetUpperBound(0) + 1, Items.Length))
                HasLayout = True
                If state IsNot Nothing Then RestoreViewState(state)
                ' A pending insert anchor is selected once and then cleared.
                If _insertAnchor <> -1 Then SelectRow(_insertAnchor, False, True) : _insertAnchor = -1
                UpdateFocusIndex(PlaybackService.GetPlayingTrack())
                If PlaybackService.IsPlaying() Then
                    If Context.SourceInfo.Kind = PlaylistKind.NowPlaying OrElse SettingsHub.NowPlayingPictureSettings.Follow Then
                        ' Follows the playing track only for the Now Playing list or when the
                        ' follow setting is on, and only when there is no saved state or that
                        ' state is not marked as played.
                        If state Is Nothing OrElse Not state.IsPlayed Then ScrollToPlayingTrack()
                    End If
                End If
                Invalidate()
                OnLayoutCommitted()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Editing is allowed for editable columns, and for the playback start and end time columns
        ''' in a bookmarks list.
        ''' </summary>
        Public Sub ActivateSelectedCell()
            If FocusRow = -1 OrElse FocusColumn = -1 Then Exit Sub
            Dim c = Context.Columns(FocusColumn)
            If (c.Category And TagFlags.Editable) <> TagFlags.Editable AndAlso (Context.SourceInfo.Kind <> PlaylistKind.Bookmarks OrElse (c.Code <> MusicBee.Media.TagCode.PlaybackStartTime AndAlso c.Code <> MusicBee.Media.TagCode.PlaybackEndTime)) Then Exit Sub
            ' The in-place editing setting is cleared just for BeginEdit and restored in Finally,
            ' so an exception cannot leave it changed.
            Dim t = Settings.DisableInPlaceEditing
            Try
                Settings.DisableInPlaceEditing = False
                BeginEdit(FocusRow, FocusColumn)
            Finally
                Settings.DisableInPlaceEditing = t
            End Try
        End Sub

        ''' <summary>
        ''' Nothing clears the selection; before the first commit the call does nothing. Tracks are
        ''' matched by InstanceId, and the set avoids a linear search per row.
        ''' </summary>
        Public Sub SelectTracks(files As IList(Of MediaFile), scroll As Boolean)
            If files Is Nothing Then ClearSelection() : Exit Sub
            If Not HasLayout Then Exit Sub
            Dim siSet As New HashSet(Of Integer)(files.Count)
            For Each si As MediaFile In files
                siSet.Add(si.InstanceId)
            Next
            Dim rs As New HashSet(Of Integer)(163)
            ' In the grid style each track row is checked cell by cell, and a match selects the
            ' row's selected index rather than the cell.
            If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                For y = 0 To Rows.Length - 1
                    If Rows(y).Kind <> RowKind.Track Then Continue For
                    For x = 0 To ColumnCount - 1
                        Dim h = CellIndex(y, x)
                        If h = -1 Then Continue For
                        If siSet.Contains(Tracks(h).InstanceId) Then rs.Add(Rows(y).GetSelectedIndex())
                    Next
                Next
            Else
                For i = 0 To Items.Length - 1
                    If Items(i).Track Is Nothing Then Continue For
                    If siSet.Contains(Items(i).Track.InstanceId) Then
                        ' Rows is Nothing in the detail and thumbnail styles, so the item position
                        ' itself is selected there.
                        If Rows Is Nothing Then rs.Add(i) Else rs.Add(Rows(i).GetSelectedIndex())
                    End If
                Next
            End If
            If rs.Count > 0 Then
                Dim l = SelectRows(rs)
                ' Scrolling is skipped for 32 or more selected rows.
                If scroll AndAlso l.Count < 32 Then EnsureVisible(l)
            End If
            Invalidate()
        End Sub

        ''' <summary>
        ''' Hover and click highlights refer to positions that scrolling moves, so they are
        ''' invalidated and cleared first. Vertical scrolling in the large album style marks the
        ''' artwork for reloading.
        ''' </summary>
        Protected Overrides Sub OnCellScroll(e As CellScrollEventArgs)
            If Not HoverBounds.IsEmpty Then
                If Cursor Is Cursors.Hand Then Cursor = Cursors.Default
                Invalidate(HoverBounds)
                ResetHotItem()
            End If
            If Not ClickBounds.IsEmpty Then
                If Cursor Is Cursors.Hand Then Cursor = Cursors.Default
                Invalidate(ClickBounds)
                ClickBounds = Nothing
            End If
            If e.ScrollOrientation = ScrollOrientation.VerticalScroll AndAlso ViewMode = ThumbnailMode.LargeAlbumAndTracks Then NeedsArtworkReload = True
            MyBase.OnCellScroll(e)
        End Sub

        Protected Overrides Sub OnScrollPositionChanged(value As Integer, change As Integer)
            ' The secondary items are walked only when a repaint is forced or the resource hub is
            ' initialized; a forced repaint redraws every item, otherwise only the dirty ones.
            If ForceRepaint OrElse ResourceHub._initialized Then
                For i = 0 To ResourceHub._secondaryItems.Length - 1
                    Dim item As SidebarItem = ResourceHub._secondaryItems(i)
                    If ForceRepaint OrElse item.IsDirty Then
                        item.Host.Redraw(False)
                    End If
                Next
            End If
            MyBase.OnScrollPositionChanged(value, change)
        End Sub

        Protected Overrides Sub OnDeactivate()
            Owner._isReady = False
        End Sub

    End Class
End Class
