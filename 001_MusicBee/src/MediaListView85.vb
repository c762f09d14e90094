' Builds the row lists behind the virtual media grid and puts them on screen. BuildPanel turns the
' source files, with an optional bit filter, into a flat list of IndexedMediaFile entries. For
' album-and-tracks layouts it also builds a parallel list of RowInformation entries, where extra
' entries with SourceIndex -1 serve as headers, spacers and picture padding. ShowPanel then moves
' these build lists into the backing lists that painting reads, so a build must come before each
' show. Both the build and the text filter run under buildPanelLock. The remaining members handle
' editing clicked cells, redrawing artwork, hover state on scroll and highlighting rules before
' each paint.
Imports System.IO
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D

Partial Friend Class MediaListView
    Inherits Controls.ListView
    Implements IMediaFileGrid

    Partial Protected Class MediaListViewGrid
        Inherits Controls.ListView.VirtualListViewGrid

#Region "BuildPanel & ShowPanel"
        ''' <summary>
        ''' Builds the rows from the source files whose tags contain the search text (words as
        ''' StringHelper.ParseSearchText splits them). An empty text lists every source file.
        ''' </summary>
        Sub BuildTextFilteredPanel(ByVal searchText As String)
            Dim words() As String = Nothing, orIndices() As Integer = Nothing
            If Not String.IsNullOrEmpty(searchText) Then StringHelper.ParseSearchText(searchText, words, orIndices)
            ' An empty or unparsable search calls BuildPanel(Nothing, 0). Because 0 is not -1,
            ' this also replaces any stored filter with Nothing, so the full list is shown again.
            If words Is Nothing OrElse words.Length = 0 Then
                BuildPanel(Nothing, 0)
                Exit Sub
            End If
            Dim filter As BitArray
            Dim count As Integer = 0
            ' The lock is held across both the scan and the nested BuildPanel call. This keeps the
            ' bit positions matching the arrays that BuildPanel reads. .NET Monitor locks are
            ' reentrant, so the same thread entering buildPanelLock again inside BuildPanel does
            ' not block.
            SyncLock buildPanelLock
                ' The bits follow the order BuildPanel reads: the sorted indexed files when
                ' they exist, else the source files.
                Dim length As Integer = If(sourceIndexedFiles IsNot Nothing, sourceIndexedFiles.Length, If(SourceFiles Is Nothing, 0, SourceFiles.Length))
                filter = New BitArray(length)
                For i As Integer = 0 To length - 1
                    Dim file As Media.MediaFile = If(sourceIndexedFiles IsNot Nothing, sourceIndexedFiles(i).File, SourceFiles(i))
                    ' count ends as the number of set bits. BuildPanel uses it to size the
                    ' filtered list exactly.
                    If file.TagsContain(words, orIndices) Then
                        filter(i) = True
                        count += 1
                    End If
                Next
                BuildPanel(filter, count)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Fills buildFileList, and for album layouts buildRowList, from SourceFiles or the sorted
        ''' sourceIndexedFiles. It keeps only the entries whose bit is set in included, when
        ''' included is given. The backing lists are left for ShowPanel to swap in.
        ''' </summary>
        Overloads Sub BuildPanel(Optional included As BitArray = Nothing, Optional includedCount As Integer = -1)
            SyncLock buildPanelLock
                buildPanelVersion += 1
                Dim files As Media.MediaFile() = SourceFiles
                ClearBackingList()
                ' The default count of -1 leaves the stored filter untouched, and RebuildPanel
                ' passes that stored filter back in. The parameter named included hides the field
                ' of the same name, so the tests below read the argument rather than the stored
                ' value.
                If includedCount <> -1 Then
                    Me.included = included
                    Me.includedCount = includedCount
                End If
                If included Is Nothing Then
                    If sourceIndexedFiles IsNot Nothing Then
                        buildFileList = sourceIndexedFiles
                    Else
                        ' Without a sorted index, each file is wrapped with its own array position
                        ' as SourceIndex.
                        ReDim buildFileList(files.Length - 1)
                        For i = 0 To files.Length - 1
                            buildFileList(i) = New IndexedMediaFile(i, files(i))
                        Next
                    End If
                Else
                    ' The array is sized from includedCount, so that count must equal the number
                    ' of set bits. The bit array must also cover every position that is scanned.
                    ' For example, bits 1,0,1 with a count of 2 keep entries 0 and 2.
                    ReDim buildFileList(includedCount - 1)
                    Dim j = 0
                    If sourceIndexedFiles IsNot Nothing Then
                        For i = 0 To sourceIndexedFiles.Length - 1
                            If included(i) Then
                                buildFileList(j) = sourceIndexedFiles(i)
                                j += 1
                            End If
                        Next
                    Else
                        For i = 0 To files.Length - 1
                            If included(i) Then
                                buildFileList(j) = New IndexedMediaFile(i, files(i))
                                j += 1
                            End If
                        Next
                    End If
                End If
                buildPanelVersion = applySortVersion
                ' Per-layout data from the previous build is cleared here. Only the layout chosen
                ' below rebuilds the parts it uses.
                compressedAlbums = Nothing
                hiddenFileIndices = Nothing
                hiddenFiles = Nothing
                consolidatedAlbums.Clear()
                backingIsAlternateRow = Nothing
                Media.Library.Stats.SynchroniseCounters()
                Select Case Settings.ListType
                    Case MediaListType.TrackDetail
                        ' Inserts a header entry, with SourceIndex -1 and no file, before each run
                        ' of files whose grouping value differs, ignoring case. last starts as
                        ' Nothing, which compares unequal to any string, even an empty one, so the
                        ' first file always gets a header.
                        If Settings.GroupingField <> Media.TagCode.None Then
                            Dim indexedFiles As New List(Of IndexedMediaFile)(CInt(buildFileList.Length * 1.25))
                            Dim last As String = Nothing
                            Dim [string] As String
                            For i = 0 To buildFileList.Length - 1
                                Dim indexedFile = buildFileList(i)
                                [string] = indexedFile.File.Tags(Settings.GroupingField)
                                If String.Compare([string], last, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                                    last = [string]
                                    indexedFiles.Add(New IndexedMediaFile(-1, Nothing))
                                End If
                                indexedFiles.Add(indexedFile)
                            Next
                            ' Alternate shading restarts after each header. For example, header,
                            ' A, B, C, header, D gives A false, B true, C false, D false.
                            backingIsAlternateRow = New BitArray(indexedFiles.Count)
                            Dim alternate As Boolean = False
                            For i = 0 To indexedFiles.Count - 1
                                If indexedFiles(i).File Is Nothing Then
                                    alternate = False
                                    backingIsAlternateRow(i) = False
                                Else
                                    backingIsAlternateRow(i) = alternate
                                    alternate = Not alternate
                                End If
                            Next
                            buildFileList = indexedFiles.ToArray()
                        End If

                        ' Collapses each run of files with the same AlbumUniqueId into one entry,
                        ' keeping the first file of the run. consolidatedAlbums gets one
                        ' AlbumFiles entry for each kept entry, so its indices line up with the
                        ' new buildFileList.
                        If Settings.ConsolidateAlbums Then
                            Dim indexedFiles As New List(Of IndexedMediaFile)(buildFileList.Length)
                            consolidatedAlbums.Clear()
                            Dim lastUniqueId As Int64 = Int64.MaxValue
                            Dim albumFiles As List(Of Media.MediaFile)
                            For i = 0 To buildFileList.Length - 1
                                Dim indexedFile = buildFileList(i)
                                ' Header entries pass through with an empty AlbumFiles.
                                ' lastUniqueId is reset so that no album merges across a header.
                                If indexedFile.SourceIndex = -1 Then
                                    indexedFiles.Add(indexedFile)
                                    consolidatedAlbums.Add(New AlbumFiles)
                                    lastUniqueId = Int64.MaxValue
                                Else
                                    Dim uniqueId As Int64 = indexedFile.File.AlbumUniqueId
                                    ' A file whose album has no value always starts its own entry,
                                    ' even when its id equals the previous one.
                                    If uniqueId <> lastUniqueId OrElse Not indexedFile.File.AlbumHasValue Then
                                        lastUniqueId = uniqueId
                                        indexedFiles.Add(indexedFile)
                                        albumFiles = New List(Of Media.MediaFile)
                                        consolidatedAlbums.Add(New AlbumFiles(albumFiles))
                                    End If
                                    albumFiles.Add(indexedFile.File)
                                End If
                            Next
                            buildFileList = indexedFiles.ToArray()
                        End If

                        buildRowList = Nothing

                    Case MediaListType.Thumbnail
                        buildRowList = Nothing

                    Case MediaListType.SmallAlbumAndTracks, MediaListType.LargeAlbumAndTracks
                        Dim displayTextOnRight As Boolean = (Settings.ListType <> MediaListType.SmallAlbumAndTracks AndAlso Settings.AlbumAndTracksLayout.TextOnRight)
                        ' The unrounded height is kept so that its fraction can be compared with
                        ' partialLineGap later. The whole part is the number of rows an album
                        ' picture needs.
                        minRowsPerPictureUnrounded = GetMinRowsPerPicture()
                        minRowsPerPicture = CInt(Math.Truncate(minRowsPerPictureUnrounded))
                        ' Album padding by track count only applies when grouping headers are
                        ' shown; otherwise every album counts as long enough.
                        Dim minTracksShowArtwork As Integer = If(showGroupingHeader, Settings.AlbumAndTracksLayout.MinTracksShowArtwork, 0)
                        Dim compressedAlbums As New List(Of CompressedAlbumInformation)
                        Dim hiddenFileIndices As New List(Of Integer)
                        Dim hiddenFiles As New List(Of Media.MediaFile())
                        Dim indexedFiles As New List(Of IndexedMediaFile)(CInt(buildFileList.Length * 1.5))
                        Dim rows As New List(Of RowInformation)(CInt(buildFileList.Length * 1.5))
                        Dim firstTrack As Boolean = True
                        Dim lastAlbumUniqueId As Int64 = Int64.MaxValue
                        Dim lastArtist As String = Nothing
                        Dim lastAlbum As String = Nothing
                        Dim lastHeaderField As String = Nothing
                        Dim lastDiscNumber As Integer = -1
                        Dim hiddenTracks As Integer = 0
                        Dim hiddenTracksInCurrentRun As New List(Of Media.MediaFile)
                        Dim trackNumber As Integer = 0
                        Dim lastAlbumFile As Media.MediaFile = Nothing
                        Dim firstAlbumRowIndex As Integer = -1
                        Dim remainingRows As Integer = minRowsPerPicture
                        Dim indexedFile As IndexedMediaFile
                        Dim uniqueId As Int64
                        Dim groupField As Media.TagCode = Settings.AlbumAndTracksLayout.Field(0)
                        Dim subHeaderField As Media.TagCode = Settings.AlbumAndTracksLayout.HeaderField(0, 1)
                        Dim aggregateSubHeaderField As Media.TagCode = Settings.AlbumAndTracksLayout.HeaderField(1, 0)
                        ' Sub-headers are never added while albums are compressed.
                        Dim addSubHeader As Boolean = (aggregateSubHeaderField <> Media.TagCode.None AndAlso Not compressAlbumFiles)
                        Dim lastAggregateValue As String = Nothing
                        Dim thisTrackFieldValue As String
                        Dim addedDiscHeader As Boolean = False

                        Dim isNewAlbum As Boolean

                        Dim insertAlternateRow As Boolean = True
                        For i = 0 To buildFileList.Length - 1
                            indexedFile = buildFileList(i)
                            addedDiscHeader = False
                            uniqueId = indexedFile.File.AlbumUniqueId
                            ' lastAlbumUniqueId starts at Int64.MaxValue, so the first file starts
                            ' an album.
                            If uniqueId <> lastAlbumUniqueId Then 'this track is the first of a new album
                                ' The small layout puts minRowsPerPicture Header1 rows above each
                                ' album, each carrying the album's first file. For example, a
                                ' value of 3 gives three header rows, all pointing at the first of
                                ' them.
                                If Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                                    firstAlbumRowIndex = indexedFiles.Count
                                    lastAlbumFile = indexedFile.File
                                    For remainingRows = minRowsPerPicture To 1 Step -1
                                        indexedFiles.Add(New IndexedMediaFile(-1, lastAlbumFile))
                                        rows.Add(New RowInformation(RowType.Header1, firstAlbumRowIndex))
                                    Next
                                Else
                                    thisTrackFieldValue = indexedFile.File.Tags(groupField)
                                    ' isNewAlbum is True when the group field, and the sub-header
                                    ' field if one is set, match the previous group's values,
                                    ' ignoring case. In that case the album stays in the current
                                    ' group. False starts a new group, which gets headers below.
                                    isNewAlbum = String.Compare(thisTrackFieldValue, lastArtist, StringComparison.OrdinalIgnoreCase) = 0
                                    If subHeaderField <> Media.TagCode.None Then
                                        lastHeaderField = indexedFile.File.Tags(subHeaderField)
                                        isNewAlbum = isNewAlbum AndAlso String.Compare(lastHeaderField, lastAlbum, StringComparison.OrdinalIgnoreCase) = 0
                                    End If
                                    ' Before the new album starts, the previous album's hidden
                                    ' count is recorded against its top row. Its hidden files are
                                    ' stored only if some were actually left out of the rows.
                                    If compressAlbumFiles AndAlso hiddenTracks > 0 Then
                                        compressedAlbums.Add(New CompressedAlbumInformation(firstAlbumRowIndex, hiddenTracks))
                                        hiddenTracks = 0
                                        If hiddenTracksInCurrentRun.Count > 0 Then
                                            hiddenFileIndices.Add(firstAlbumRowIndex)
                                            hiddenFiles.Add(hiddenTracksInCurrentRun.ToArray())
                                            hiddenTracksInCurrentRun.Clear()
                                        End If
                                    End If
                                    ' trackNumber still holds the row count of the previous album
                                    ' here. It decides whether that album was long enough to
                                    ' reserve full picture rows.
                                    Dim fullRows As Boolean = trackNumber >= minTracksShowArtwork
                                    Dim hasFreeRows As Boolean
                                    If firstTrack Then
                                        hasFreeRows = False
                                        firstTrack = False
                                        remainingRows = 0
                                    ElseIf remainingRows < minRowsPerPicture AndAlso fullRows Then
                                        hasFreeRows = False
                                        'top up rows
                                        Do While remainingRows < minRowsPerPicture
                                            indexedFiles.Add(New IndexedMediaFile(-1, Nothing))
                                            rows.Add(New RowInformation(RowType.None, firstAlbumRowIndex))
                                            remainingRows += 1
                                        Loop
                                    Else
                                        If fullRows Then
                                            hasFreeRows = True
                                        Else
                                            hasFreeRows = False
                                            'exclude picture from last line if partially filled, if at least minimum rows filled in thumbnail
                                            Dim lastLineRowIndex As Integer = rows.Count - trackNumber
                                            If lastLineRowIndex > 0 AndAlso showGroupingHeader AndAlso rows(lastLineRowIndex - 1).RowType = RowType.None Then
                                                lastLineRowIndex -= 1
                                                Dim firstLineFile As Media.MediaFile = indexedFiles(rows(lastLineRowIndex - 1).GroupTopRowIndex).File
                                                If firstLineFile Is Nothing OrElse (String.Compare(firstLineFile.Tags(groupField), lastAlbumFile.Tags(groupField), StringComparison.OrdinalIgnoreCase) = 0 AndAlso (subHeaderField = Media.TagCode.None OrElse String.Compare(firstLineFile.Tags(subHeaderField), lastAlbumFile.Tags(subHeaderField), StringComparison.OrdinalIgnoreCase) = 0)) Then
                                                    indexedFiles.RemoveAt(lastLineRowIndex)
                                                    rows.RemoveAt(lastLineRowIndex)
                                                End If
                                            End If
                                            For j = lastLineRowIndex To rows.Count - 1
                                                Dim rowInfo = rows(j)
                                                rowInfo.ExcludePicture = True
                                                rows(j) = rowInfo
                                            Next
                                        End If

                                        ' Adds a separator row after the previous album. The row
                                        ' is excluded from the picture when that album was short.
                                        If (fullRows AndAlso Not displayTextOnRight) OrElse ((isNewAlbum OrElse fullRows) AndAlso (showGroupingHeader OrElse (remainingRows >= minRowsPerPicture AndAlso minTracksShowArtwork = 0))) Then
                                            indexedFiles.Add(New IndexedMediaFile(-1, Nothing))
                                            Dim rowInfo = New RowInformation(RowType.None, firstAlbumRowIndex)
                                            rowInfo.ExcludePicture = Not fullRows
                                            rows.Add(rowInfo)
                                        End If
                                    End If
                                    lastAlbumFile = indexedFile.File
                                    ' Within the same group, a fractional picture height larger
                                    ' than partialLineGap (or grouping headers) can need an extra
                                    ' row so the previous picture is drawn again. That row is
                                    ' added only if no free row already exists.
                                    If isNewAlbum Then
                                        If fullRows Then
                                            If showGroupingHeader OrElse (Not displayTextOnRight AndAlso indexedFiles.Count > 0 AndAlso minRowsPerPictureUnrounded - minRowsPerPicture > partialLineGap) Then 'draw picture again
                                                If Not hasFreeRows Then
                                                    indexedFiles.Add(New IndexedMediaFile(-1, Nothing))
                                                    Dim rowInfo = New RowInformation(RowType.None, -1)
                                                    rowInfo.RedrawPreviousPicture = True
                                                    rows.Add(rowInfo)
                                                End If
                                            End If
                                        End If
                                        firstAlbumRowIndex = indexedFiles.Count
                                    Else
                                        ' A new group gets a Header1 row and a Header2 row. When a
                                        ' separator row was just added, that row is turned into
                                        ' the Header1. firstAlbumRowIndex is set to Count+1 before
                                        ' Header2 is added, so it ends up pointing at the first
                                        ' track after both headers.
                                        If showGroupingHeader Then
                                            If hasFreeRows Then
                                                firstAlbumRowIndex = indexedFiles.Count + 1
                                                rows(rows.Count - 1) = New RowInformation(RowType.Header1, -1)
                                            Else
                                                indexedFiles.Add(New IndexedMediaFile(-1, Nothing))
                                                rows.Add(New RowInformation(RowType.Header1, -1))
                                                firstAlbumRowIndex = indexedFiles.Count + 1
                                            End If
                                            indexedFiles.Add(New IndexedMediaFile(-1, Nothing))
                                            rows.Add(New RowInformation(RowType.Header2, -1))
                                        Else
                                            If Not displayTextOnRight AndAlso indexedFiles.Count > 0 AndAlso minRowsPerPictureUnrounded - minRowsPerPicture > partialLineGap Then 'draw picture again
                                                indexedFiles.Add(New IndexedMediaFile(-1, Nothing))
                                                rows.Add(New RowInformation(RowType.None, -1))
                                            End If
                                            firstAlbumRowIndex = indexedFiles.Count
                                        End If
                                        lastArtist = thisTrackFieldValue
                                        lastAlbum = lastHeaderField
                                    End If
                                End If

                                ' Per-album counters restart here. Shading starts at True for the
                                ' first track.
                                remainingRows = 0
                                trackNumber = 0
                                lastAggregateValue = Nothing
                                lastAlbumUniqueId = uniqueId
                                lastDiscNumber = indexedFile.File.DiscNo
                                insertAlternateRow = True
                            Else
                                ' A change of disc number inside an album adds a spacer row. It
                                ' counts toward the album's rows like a track does.
                                If indexedFile.File.DiscNo <> lastDiscNumber AndAlso Not compressAlbumFiles Then
                                    'disc header
                                    addedDiscHeader = True
                                    lastDiscNumber = indexedFile.File.DiscNo
                                    indexedFiles.Add(New IndexedMediaFile(-1, Nothing))
                                    rows.Add(New RowInformation(RowType.None, firstAlbumRowIndex))
                                    trackNumber += 1
                                    remainingRows += 1
                                    insertAlternateRow = True
                                End If
                            End If
                            If addSubHeader Then
                                thisTrackFieldValue = indexedFile.File.Tags(aggregateSubHeaderField)
                                ' A blank value at the start of an album adds no heading. A later
                                ' change to blank still gets one, because lastAggregateValue is no
                                ' longer Nothing by then.
                                If thisTrackFieldValue.Length > 0 OrElse lastAggregateValue IsNot Nothing Then 'don't skip blank heading
                                    If String.Compare(thisTrackFieldValue, lastAggregateValue, StringComparison.OrdinalIgnoreCase) <> 0 Then 'new sub-album
                                        ' The padding row is skipped on the album's first row,
                                        ' right after a disc row, or when the new value is blank.
                                        If Settings.AlbumAndTracksLayout.PadSubHeader AndAlso remainingRows > 0 AndAlso Not addedDiscHeader AndAlso Not String.IsNullOrEmpty(thisTrackFieldValue) Then 'pad blank row after sub-album change
                                            indexedFiles.Add(New IndexedMediaFile(-1, Nothing))
                                            rows.Add(New RowInformation(RowType.None, firstAlbumRowIndex))
                                            trackNumber += 1
                                            remainingRows += 1
                                        End If
                                        lastAggregateValue = thisTrackFieldValue
                                        'sub header
                                        indexedFiles.Add(New IndexedMediaFile(-1, indexedFile.File))
                                        rows.Add(New RowInformation(RowType.SubHeader, firstAlbumRowIndex))
                                        trackNumber += 1
                                        remainingRows += 1
                                        insertAlternateRow = True
                                    End If
                                End If
                            End If
                            ' With compression, a track is counted as hidden once
                            ' minRowsPerPicture - 1 rows are already used. For example, a height
                            ' of 4 shows three tracks and counts the rest. Albums in
                            ' expandedAlbums, keyed by their top row, still show those tracks, but
                            ' the count is kept so the album can be collapsed again.
                            If compressAlbumFiles AndAlso remainingRows >= minRowsPerPicture - 1 Then 'hide this row
                                hiddenTracks += 1
                            End If
                            If compressAlbumFiles AndAlso remainingRows >= minRowsPerPicture - 1 AndAlso Not expandedAlbums.Contains(firstAlbumRowIndex) Then 'exclude this row
                                hiddenTracksInCurrentRun.Add(indexedFile.File)
                            Else
                                indexedFiles.Add(indexedFile)
                                trackNumber += 1
                                remainingRows += 1
                                Dim rowInfo = New RowInformation(RowType.File, firstAlbumRowIndex)
                                rowInfo.AlternateRow = insertAlternateRow
                                ' Only the large layout draws the picture beside track rows, and
                                ' only for rows up to one past the picture height. For example, a
                                ' height of 3 covers rows 1 to 4.
                                rowInfo.DrawPicture = (remainingRows <= minRowsPerPicture + 1 AndAlso Settings.ListType <> MediaListType.SmallAlbumAndTracks)
                                rows.Add(rowInfo)
                                insertAlternateRow = Not insertAlternateRow
                            End If
                        Next

                        ' The loop closes each album only when the next one starts, so the last
                        ' album is finished here. This is done for the large layout only.
                        If Settings.ListType = MediaListType.LargeAlbumAndTracks Then
                            If compressAlbumFiles AndAlso hiddenTracks > 0 Then
                                compressedAlbums.Add(New CompressedAlbumInformation(firstAlbumRowIndex, hiddenTracks))
                                If hiddenTracksInCurrentRun.Count > 0 Then
                                    hiddenFileIndices.Add(firstAlbumRowIndex)
                                    hiddenFiles.Add(hiddenTracksInCurrentRun.ToArray())
                                End If
                            End If
                            ' A final album shorter than minTracksShowArtwork has its rows
                            ' rewritten as File or SubHeader rows without the picture. Otherwise
                            ' it is padded to the picture height, with one more spacer unless the
                            ' text is on the right.
                            If trackNumber < minTracksShowArtwork Then
                                For j = rows.Count - trackNumber To rows.Count - 1 'turn off full line rendering on last line
                                    Dim rowInfo = New RowInformation(If(rows(j).RowType = RowType.SubHeader, RowType.SubHeader, RowType.File), firstAlbumRowIndex)
                                    rowInfo.ExcludePicture = True
                                    rows(j) = rowInfo
                                Next
                            Else
                                Do While remainingRows < minRowsPerPicture
                                    remainingRows += 1
                                    indexedFiles.Add(New IndexedMediaFile(-1, Nothing))
                                    rows.Add(New RowInformation(RowType.None, firstAlbumRowIndex))
                                Loop
                                If Not displayTextOnRight Then
                                    indexedFiles.Add(New IndexedMediaFile(-1, Nothing))
                                    rows.Add(New RowInformation(RowType.None, firstAlbumRowIndex))
                                End If
                            End If
                        End If
                        ' The locals replace the fields only after the list is complete. The
                        ' fields were set to Nothing above, so other layouts leave them empty.
                        buildFileList = indexedFiles.ToArray()
                        buildRowList = rows.ToArray()
                        Me.compressedAlbums = compressedAlbums.ToArray()
                        Me.hiddenFiles = hiddenFiles.ToArray()
                        Me.hiddenFileIndices = hiddenFileIndices.ToArray()

                End Select

                ' Not where one row stands for several files (consolidated or compressed albums).
                If TypeOf Settings.ContentSourceFolder Is Media.SmartPlaylist AndAlso included Is Nothing AndAlso Not Settings.ConsolidateAlbums AndAlso Not compressAlbumFiles Then ResetRankingToDisplayOrder()

                ' The count comes from the source files or the filter, not from buildFileList,
                ' because that list also holds header and spacer entries.
                parent.fileCount = If(included Is Nothing, files.Length, includedCount)
                parent.SetRankingColumnWidth(parent.fileCount, True)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Rewrites SourceFiles in the order of the rows just built and renumbers each file row's
        ''' SourceIndex from 0, skipping header and spacer rows (SourceIndex -1 or no file).
        ''' </summary>
        Private Sub ResetRankingToDisplayOrder()
            Dim rank As Integer = 0
            For i = 0 To buildFileList.Length - 1
                Dim file As Media.MediaFile = buildFileList(i).File
                ' Only real file rows take a rank, so rank never goes past the number of displayed
                ' files. When buildFileList is the same array as sourceIndexedFiles, the
                ' renumbering also shows there.
                If buildFileList(i).IsFileDisplayed Then
                    SourceFiles(rank) = file
                    buildFileList(i).SourceIndex = rank
                    rank += 1
                End If
            Next
        End Sub
        Sub RebuildPanel(Optional ByVal state As PanelState = Nothing)
            ' The view state is captured before rebuilding, so it can be put back after the lists
            ' change. The stored filter and count are passed back in, so the current filter
            ' survives the rebuild.
            If state Is Nothing Then
                state = GetState(False)
            End If
            BuildPanel(included, includedCount)
            ShowPanel(state)
        End Sub
        Sub ShowPanel(Optional ByVal state As PanelState = Nothing)
            ' Publishes the last build. The backing lists are replaced at once and the item count
            ' is reset to the new length. The saved state is then applied before backingFilesReady
            ' is set.
            Clear(state Is Nothing)
            backingFileList = buildFileList
            backingRowList = buildRowList
            parent.AddItems(backingFileList.Length)
            If state IsNot Nothing Then SetState(state)
            backingFilesReady = True
            SetPlayingListIndex(Media.Player.CurrentMedia)
            ' Jumps to the playing track only after playback has started. This happens in Now
            ' Playing, or when highlighting of the playing track is on, and only if the caller's
            ' state does not turn the jump off.
            If Media.Player.PlayHasStarted AndAlso (Settings.ContentLocation.Type = ContentType.NowPlaying OrElse Global.MusicBee.Settings.PanelConfiguration.MainPanel.HighlightPlayingTrack) Then
                If state Is Nothing OrElse Not state.DisableGotoPlayingTrack Then
                    GotoPlayingTrack()
                End If
            End If
            MyBase.Invalidate()
            SetFileSummary()

        End Sub
        ''' <summary>
        ''' An empty hook that derived grids override to update their summary after each show.
        ''' </summary>
        Overridable Sub SetFileSummary()
        End Sub
#End Region
#Region "Activate & Open"
        Sub EditClickedFileField()
            ' Both indexes must be set, meaning a cell was clicked. The column index selects the
            ' field from Settings.Fields.
            If lastClickedRowIndex <> -1 AndAlso lastClickedColIndex <> -1 Then
                Dim field As Media.Field = Settings.Fields(lastClickedColIndex)
                ' Editable when the field supports Update. In Bookmarks, the playback start and
                ' end times can also be edited, whatever the field allows.
                If (field.SupportedOperations And Media.FieldOperations.Update) = Media.FieldOperations.Update OrElse (Settings.ContentLocation.Type = ContentType.Bookmarks AndAlso (field.Code = Media.TagCode.PlaybackStartTime OrElse field.Code = Media.TagCode.PlaybackEndTime)) Then
                    EditItem(lastClickedRowIndex, lastClickedColIndex)
                End If
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Evicts the cached artwork of rows showing any of the given files, matched by FileId, and
        ''' repaints. Nothing repaints every visible picture instead.
        ''' </summary>
        Overloads Sub RedrawPictures(ByVal files As IList(Of Media.MediaFile), ByVal synchronous As Boolean)
            Dim fileIds As New HashSet(Of Integer)
            If files Is Nothing Then 'force redraw current screen
                RedrawPictures()
            Else 'get rowIndex of any visible tracks
                Dim visibleRowIndexSet As New HashSet(Of Integer)
                For Each file In files
                    fileIds.Add(file.FileId)
                Next
                For i = 0 To backingFileList.Length - 1
                    If backingFileList(i).File IsNot Nothing AndAlso fileIds.Contains(backingFileList(i).File.FileId) Then
                        ' Without a row list, each row draws its own picture. Album layouts store
                        ' the picture at the row given by PictureTopRowIndex, so that row is
                        ' evicted instead.
                        If backingRowList Is Nothing Then
                            visibleRowIndexSet.Add(i)
                        Else
                            visibleRowIndexSet.Add(backingRowList(i).PictureTopRowIndex)
                        End If
                    End If
                Next
                If visibleRowIndexSet.Count > 0 Then
                    Dim redrawIndexes As List(Of Integer) = RemoveFromPictureCache(visibleRowIndexSet)
                    ' Only small sets of 31 rows or fewer are reloaded at once. Larger sets are
                    ' left to the normal paint.
                    If synchronous AndAlso redrawIndexes.Count < 32 Then
                        ReloadPictureCache(redrawIndexes)
                    End If
                End If
                MyBase.Invalidate()
            End If
        End Sub
#Region "Mouse"
        Protected Overrides Sub OnScroll(ByVal e As Controls.PanelScrollEventArgs)
            ' Scrolling moves content away from the pointer. The hover state for picture text and
            ' the hidden-files link is cleared, its area is repainted, and the hand cursor is
            ' reset.
            If Not mouseOverPictureTextRect.IsEmpty Then
                If Cursor = Cursors.Hand Then Cursor = Cursors.Default
                DirectCast(Me, Control).Invalidate(mouseOverPictureTextRect)
                ResetMouseOverText()
            End If
            If Not mouseOverHiddenFilesBounds.IsEmpty Then
                If Cursor = Cursors.Hand Then Cursor = Cursors.Default
                DirectCast(Me, Control).Invalidate(mouseOverHiddenFilesBounds)
                mouseOverHiddenFilesBounds = Rectangle.Empty
            End If
            ' Horizontal scrolling in the large album layout sets forceScrollInvalidate for the
            ' grid code to act on.
            If e.ScrollOrientation = System.Windows.Forms.ScrollOrientation.HorizontalScroll AndAlso Settings.ListType = MediaListType.LargeAlbumAndTracks Then
                forceScrollInvalidate = True
            End If
            MyBase.OnScroll(e)
        End Sub
#End Region
#Region "Render"

        Protected Overrides Sub OnDrawGridStarting(ByVal rowStartIndex As Integer, ByVal rowEndIndex As Integer)
            ' Before rows are painted, highlighting rules refresh their conditional parameters.
            ' This happens only when the highlight field is shown (then every rule) or when text
            ' rules exist (then only rules with IncludeText).
            If isHighlightFieldDisplayed OrElse HighlightingRulesManager.AnyTextFileRules Then
                For i = 0 To HighlightingRulesManager.ActiveFileRules.Length - 1
                    Dim rule = HighlightingRulesManager.ActiveFileRules(i)
                    If isHighlightFieldDisplayed OrElse rule.IncludeText Then
                        rule.Filter.RefreshConditionalParameters()
                    End If
                Next
            End If
            MyBase.OnDrawGridStarting(rowStartIndex, rowEndIndex)
        End Sub

        Protected Overrides Sub OnDrawGridCompleted()
            ' Clears the parent's synchronousArtworkRetrieval flag after every grid paint, so it
            ' lasts for at most one paint pass.
            parent.synchronousArtworkRetrieval = False
        End Sub

#End Region
    End Class

End Class
