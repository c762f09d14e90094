' Turns the media list's file data into grid rows. SubItemText supplies the text for each cell,
' and the hit tests decide whether the pointer is over text or artwork. A family of properties
' rebuilds the files the list stands for, either displayed or selected, by expanding collapsed
' consolidated albums and adding back files hidden inside compressed album groups. ApplySorting
' reorders SourceFiles under buildPanelLock by shuffling, by a highlight key or by a comparer,
' while Clear and ApplyFilter empty the backing lists. GetState and SetState carry selection and
' scroll position across such rebuilds, and backingFileList and backingRowList are the shared row
' data that nearly every member reads.
Imports System.Text
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend Class MediaListView
    Inherits Controls.ListView
    Implements IMediaFileGrid

#Region "Inner Class Declarations"
    Protected Partial Class MediaListViewGrid
        Inherits VirtualListViewGrid

#Region "Variables"

#End Region

        ''' <summary>
        ''' Cell text for a row and column. It is blank in the thumbnail layout, for group header
        ''' entries that carry no File, and for non-file rows in backingRowList. Otherwise the
        ''' column's TagCode picks how the file's value is formatted.
        ''' </summary>
        Default Public Overrides ReadOnly Property SubItemText(rowIndex As Integer, colIndex As Integer) As String
            Get
                ' With no row list, backingFileList alone describes the rows, and an entry without
                ' a File under grouping is a group header.
                If backingRowList Is Nothing Then
                    If Settings.ListType = MediaListType.Thumbnail Then
                        Return String.Empty
                    ElseIf Settings.GroupingField <> TagCode.None AndAlso backingFileList(rowIndex).File Is Nothing Then
                        Return String.Empty
                    End If
                ElseIf backingRowList(rowIndex).RowType <> RowType.File Then
                    Return String.Empty
                End If
                ' The column maps to a field through Settings.Fields, while the row index
                ' addresses backingFileList directly, so row indices and file list indices line
                ' up.
                Dim field As TagCode = Settings.Fields(colIndex).Code
                Dim file As MediaFile = backingFileList(rowIndex).File
                Select Case field
                    Case TagCode.StatusAlert
                        ' Without a custom handler, the file's own alert message is shown.
                        If statusAlertFieldHandler Is Nothing Then
                            Return file.AlertMessage
                        End If
                        Return statusAlertFieldHandler.Invoke(file)
                    Case TagCode.Title
                        Dim title As String = file(TagCode.Title)
                        ' An empty title falls back to DerivedTitle only in the Now Playing list.
                        ' Elsewhere the empty string is returned unchanged.
                        If title.Length > 0 OrElse Settings.ContentLocation.Type <> ContentType.NowPlaying Then
                            Return title
                        End If
                        Return file.DerivedTitle
                    Case TagCode.Rank
                        ' A position-based rank is one-based and is taken from the row index for
                        ' auto playlists and from SourceIndex otherwise. For example, SourceIndex
                        ' 4 shows "5.".
                        If Settings.RankUsingPosition Then Return If(isAutoPlaylist, rowIndex, backingFileList(rowIndex).SourceIndex) + 1 & "."
                        Dim rank As Integer
                        ' A rank tag that is not numeric shows blank. Parsing and reformatting
                        ' turns a value such as "007" into "7".
                        If Not Integer.TryParse(file(TagCode.Rank), rank) Then Return String.Empty
                        Return rank.ToString()

                    ' All virtual tag codes share one handler, which receives the file's source
                    ' index along with the field.
                    Case TagCode.Virtual1 To TagCode.Virtual5, TagCode.Virtual6 To TagCode.Virtual9, TagCode.Virtual10 To TagCode.Virtual16, TagCode.Virtual17 To TagCode.Virtual25
                        Return file.VirtualTags(field, backingFileList(rowIndex).SourceIndex)
                    Case TagCode.Playlists
                        ' Until linked playlist names are loaded, a placeholder is returned and
                        ' the parent is flagged that the names were asked for.
                        If Not parent.linkedPlaylistsLoaded Then
                            parent.linkedPlaylistsInvalidate = True
                            Return "..."
                        End If
                        Return Library.Playlists.GetAssociatedPlaylistNames(file, True)
                    Case TagCode.EpisodeDescription
                        ' Line breaks are flattened to two spaces so a multi-line description fits
                        ' on one row.
                        Return file(field).Replace(Environment.NewLine, "  ")
                    Case Else
                        Return file(field)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Tells whether the pointer is over a cell's text. List layouts defer to the base class
        ''' for file rows and treat header and group rows as text everywhere. The thumbnail layout
        ''' measures the field text from an offset past the picture.
        ''' </summary>
        Protected Overrides Function IsMouseOverText(pt As Point) As Boolean
            Dim hit As ListViewHitInfo = GetHitInformation(pt)
            If hit.ItemIndex = -1 Then Return False
            If Settings.ListType <> MediaListType.Thumbnail Then
                If backingRowList IsNot Nothing Then
                    Select Case backingRowList(hit.ItemIndex).RowType
                        Case RowType.None, RowType.File
                            Return MyBase.IsMouseOverText(pt)
                    End Select
                    ' Any other row type, such as a header, counts as text across its whole width.
                    Return True
                End If
                If Settings.GroupingField <> TagCode.None AndAlso backingFileList(hit.ItemIndex).File Is Nothing Then Return True
                Return MyBase.IsMouseOverText(pt)
            End If
            Dim fieldValue As String = backingFileList(hit.ItemIndex).File(GetFieldCode(pt))
            ' Text begins after a picture ItemHeight wide plus a small gap, with extra room on the
            ' playing track once playback has started. With ItemHeight 60 and scaled offsets of 3
            ' and 13, the limit is 63 plus the text width, or 76 plus the text width for the
            ' playing track.
            Dim textOffset As Integer = ItemHeight + Display.DpiScaledPx(3)
            If hit.ItemIndex = currentPlayingTrackIndex AndAlso Player.PlayHasStarted Then
                textOffset += Display.DpiScaledPx(13)
            End If
            Return hit.SubItemMousePosition.X <= textOffset + TextRendering.MeasureText(fieldValue, Fonts.Default).Width
        End Function
        ''' <summary>
        ''' Overload that tests the current mouse position in client coordinates.
        ''' </summary>
        Public Overloads Function IsMouseOverArtwork() As Boolean
            Return IsMouseOverArtwork(PointToClient(MousePosition))
        End Function
        ''' <summary>
        ''' True only in the LargeAlbumAndTracks layout, when the hit is in column 0 on a row inside
        ''' the picture's block of minRowsPerPicture rows starting at PictureTopRowIndex. For
        ''' example, a top row of 10 with 4 rows per picture covers rows 10 to 13.
        ''' </summary>
        Protected Overrides Function IsMouseOverArtwork(pt As Point) As Boolean
            Dim hit As ListViewHitInfo = GetHitInformation(PointToClient(MousePosition))
            Return Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso (hit.ItemIndex <> -1 AndAlso hit.ColumnIndex = 0 AndAlso hit.ItemIndex >= backingRowList(hit.ItemIndex).PictureTopRowIndex AndAlso hit.ItemIndex < backingRowList(hit.ItemIndex).PictureTopRowIndex + minRowsPerPicture)
        End Function
        ''' <summary>
        ''' After the base clear, the backing lists are emptied too, so no row data from the
        ''' previous contents remains.
        ''' </summary>
        Public Overrides Sub Clear(Optional resetTopIndex As Boolean = True)
            MyBase.Clear(resetTopIndex)
            ClearBackingList()
        End Sub
        ''' <summary>
        ''' Resets the row count, backing arrays, selection and hover state together.
        ''' backingFileList becomes an empty array rather than Nothing, so code that reads its
        ''' Length keeps working.
        ''' </summary>
        Private Sub ClearBackingList()
            ItemCount = 0
            backingFileList = New IndexedMediaFile() {}
            backingRowList = Nothing
            ClearSelectedIndices()
            mouseOverHiddenFilesBounds = Rectangle.Empty
            ResetMouseOverText()
        End Sub
        ''' <summary>
        ''' Marks that no picture text is hovered: empty bounds, -1 indices and TagCode.None.
        ''' </summary>
        Private Sub ResetMouseOverText()
            mouseOverPictureTextRect = Rectangle.Empty
            mouseOverPictureTopRowIndex = -1
            mouseOverPictureFieldIndex = -1
            mouseOverPictureFieldCode = TagCode.None
        End Sub
        ''' <summary>
        ''' Counts the files the list stands for, not its rows. A collapsed consolidated album
        ''' counts all of its files, and with compressed albums each group's hidden files are added
        ''' when the next group begins and once more after the loop. For example, two groups each
        ''' showing 3 rows with 2 hidden files give 3+2+3+2 = 10.
        ''' </summary>
        Public ReadOnly Property DisplayedFileCount As Integer
            Get
                Dim prevGroupId As Integer = -1
                Dim i As Integer = 0
                For j As Integer = 0 To backingFileList.Length - 1
                    Dim f As IndexedMediaFile = backingFileList(j)
                    If Not f.IsFileDisplayed Then Continue For 'hidden file
                    If Settings.ConsolidateAlbums Then
                        If consolidatedAlbums(j).IsAlbumNotExpanded Then
                            i += consolidatedAlbums(j).Files.Count
                            Continue For
                        End If
                    ElseIf compressAlbumFiles AndAlso j < backingRowList.Length AndAlso backingRowList(j).GroupId <> prevGroupId Then
                        'we just began a new album group, add count of hidden files from previous group
                        i += GetHiddenFilesCount(prevGroupId)
                        ' Groups are detected by a change of GroupId between consecutive rows, so
                        ' a group's hidden files are added once for each unbroken run of its rows.
                        prevGroupId = backingRowList(j).GroupId
                    End If
                    i += 1
                Next
                If compressAlbumFiles Then 'add count of hidden files from last group
                    i += GetHiddenFilesCount(prevGroupId)
                End If
                Return i
            End Get
        End Property
        ''' <summary>
        ''' Builds the file list in display order, using the same expansion as DisplayedFileCount,
        ''' and records where the selected row lands. If row 0 is a collapsed album of 5 files and
        ''' row 2 is selected, then row 1 takes index 5 and SelectedIndex becomes 6.
        ''' </summary>
        Public ReadOnly Property DisplayedFiles As ItemList(Of MediaFile)
            Get
                Dim files As New ItemList(Of MediaFile)(backingFileList.Length) With {
                    .SelectedIndex = -1
                }
                If backingFileList.Length <= 0 Then Return files
                Dim selFileIndex As Integer = -1
                ' SelectedIndex is read only on the UI thread. When called from another thread,
                ' the result marks no selection.
                If Not InvokeRequired Then selFileIndex = SelectedIndex
                Dim prevGroupId As Integer = -1
                For j As Integer = 0 To backingFileList.Length - 1
                    Dim f As IndexedMediaFile = backingFileList(j)
                    If Not f.IsFileDisplayed Then Continue For 'hidden file
                    If Settings.ConsolidateAlbums Then
                        If consolidatedAlbums(j).IsAlbumNotExpanded Then
                            ' A selected collapsed album marks its first file as the selected
                            ' item.
                            If j = selFileIndex Then files.SelectedIndex = files.Count
                            files.AddRange(consolidatedAlbums(j).Files)
                            Continue For
                        End If
                    ElseIf compressAlbumFiles AndAlso j < backingRowList.Length AndAlso backingRowList(j).GroupId <> prevGroupId Then
                        'we just began a new album group, need to add hidden files from previous group
                        AddHiddenFiles(files, prevGroupId)
                        prevGroupId = backingRowList(j).GroupId
                    End If
                    If j = selFileIndex Then files.SelectedIndex = files.Count
                    files.Add(f.File)
                Next
                If compressAlbumFiles Then 'need to add hidden files from last group
                    AddHiddenFiles(files, prevGroupId)
                End If
                Return files
            End Get
        End Property
        ''' <summary>
        ''' The first entry of SelectedFiles, or Nothing when nothing is selected.
        ''' </summary>
        Public ReadOnly Property SelectedFile As MediaFile
            Get
                Dim files As List(Of MediaFile) = SelectedFiles
                If files.Count = 0 Then Return Nothing
                Return files.Item(0)
            End Get
        End Property
        ''' <summary>
        ''' Returns the selected files in selection order. Collapsed albums are expanded, and a
        ''' compressed group's hidden files are added only when some of them are selected. When
        ''' every item is selected, the result is DisplayedFiles.
        ''' </summary>
        Public ReadOnly Property SelectedFiles As ItemList(Of MediaFile)
            Get
                If AllItemsSelected Then Return DisplayedFiles
                Dim files As New ItemList(Of MediaFile)
                Dim itemIndex As Integer = -1
                Dim prevGroupId As Integer = -1
                Dim selIndex As Integer = SelectedIndex
                ' With compressed albums but no row list, group IDs cannot be read, so the result
                ' is empty with SelectedIndex -1.
                If Not compressAlbumFiles OrElse backingRowList IsNot Nothing Then
                    For Each j As Integer In SelectedIndices
                        If Settings.ConsolidateAlbums Then
                            If consolidatedAlbums(j).IsAlbumNotExpanded Then
                                If j = selIndex Then itemIndex = files.Count
                                files.AddRange(consolidatedAlbums(j).Files)
                                Continue For
                            End If
                        ElseIf compressAlbumFiles AndAlso backingRowList(j).GroupId <> prevGroupId Then
                            'we just began a new album group, need to add hidden files (if any selected) from previous group
                            If HasSelectedHiddenFiles(prevGroupId) Then AddHiddenFiles(files, prevGroupId)
                            prevGroupId = backingRowList(j).GroupId
                        End If
                        If j = selIndex Then itemIndex = files.Count
                        If backingFileList(j).IsFileDisplayed Then files.Add(backingFileList(j).File)
                    Next
                    If compressAlbumFiles AndAlso HasSelectedHiddenFiles(prevGroupId) Then
                        'need to add hidden files (if any selected) from last group
                        AddHiddenFiles(files, prevGroupId)
                    End If
                End If
                files.SelectedIndex = itemIndex
                Return files
            End Get
        End Property
        ''' <summary>
        ''' Selecting all also marks every hidden file as selected, so compressed groups contribute
        ''' their hidden files to SelectedFiles.
        ''' </summary>
        Public Overrides Sub SelectAll([set] As Boolean)
            MyBase.SelectAll([set])
            If [set] AndAlso hiddenFileIndices IsNot Nothing Then hiddenSelectedIndices.AddRange(hiddenFileIndices)
        End Sub
        ''' <summary>
        ''' Virtual cue sheet entries are split into separate files by FileHelper, which calls back
        ''' to reload the panel when a split happens.
        ''' </summary>
        Public Function GetSelectedFilesForEditing() As ItemList(Of MediaFile)
            Return FileHelper.GetSplitFiles(SelectedFiles, AddressOf SplitVirtualFile)
        End Function
        ''' <summary>
        ''' A selected virtual (cue sheet) file was split into files of its own for editing, so
        ''' the list is loaded again to show them in its place.
        ''' </summary>
        Private Sub SplitVirtualFile(ByVal fileUrl As Url)
            parent.ReloadPanel()
        End Sub
        ''' <summary>
        ''' Returns the selection when it reaches minimumSelectedFiles, otherwise every displayed
        ''' file. With consolidated albums the selected files are counted after expansion, and
        ''' otherwise the selected rows are counted. For example, with a minimum of 2 and one
        ''' selected collapsed album of 8 tracks, consolidated mode returns those 8 files.
        ''' </summary>
        Private ReadOnly Property SelectedOrDisplayedFiles(minimumSelectedFiles As Integer) As ItemList(Of MediaFile)
            Get
                If Settings.ConsolidateAlbums Then
                    Dim files As ItemList(Of MediaFile) = SelectedFiles
                    If files.Count >= minimumSelectedFiles Then
                        Return files
                    Else
                        Return DisplayedFiles
                    End If
                Else
                    If SelectedIndices.Count >= minimumSelectedFiles Then
                        Return SelectedFiles
                    Else
                        Return DisplayedFiles
                    End If
                End If
            End Get
        End Property
        ''' <summary>
        ''' Captures the view. The top row is stored only when fixTopIndex is set; otherwise -1 is
        ''' stored with the top row as a fraction of the list, so TopIndex 250 of 1000 gives 0.25.
        ''' Indices are left out when all items are selected, while the selected files are always
        ''' stored.
        ''' </summary>
        Public Function GetState(Optional fixTopIndex As Boolean = False) As PanelState
            Return New PanelState(If(fixTopIndex, TopIndex, -1), If(backingFileList.Length = 0, 0, CDbl(TopIndex) / backingFileList.Length), AllItemsSelected, If(AllItemsSelected, Nothing, SelectedIndices.ToArray()), SelectedFiles.ToArray())
        End Function
        ''' <summary>
        ''' Restores the selection. If everything was selected, every displayed row is selected;
        ''' with no stored files, the stored indices are used; otherwise rows are matched by
        ''' UniqueIdentifier, falling back to the indices when nothing matches. Indices that are out
        ''' of range or belong to hidden rows are skipped, and an exception is logged while whatever
        ''' selection was gathered is still applied.
        ''' </summary>
        Public Sub SetState(state As PanelState)
            Dim selIndices As New List(Of Integer)
            Try
                If state.AllSelected Then 'when all items were selected
                    For i As Integer = 0 To backingFileList.Length - 1
                        If backingFileList(i).IsFileDisplayed Then selIndices.Add(i)
                    Next
                Else
                    If state.SelectedFiles Is Nothing Then
                        For Each i As Integer In state.SelectedIndices
                            If i >= backingFileList.Length OrElse Not backingFileList(i).IsFileDisplayed Then Continue For
                            selIndices.Add(i)
                        Next
                    ElseIf state.SelectedFiles.Length > 0 Then
                        ' A set of IDs keeps the matching to one pass over the rows.
                        Dim selFiles As New HashSet(Of Long)
                        For i As Integer = 0 To state.SelectedFiles.Length - 1
                            selFiles.Add(state.SelectedFiles(i).UniqueIdentifier)
                        Next
                        For i As Integer = 0 To backingFileList.Length - 1
                            If backingFileList(i).IsFileDisplayed AndAlso selFiles.Contains(backingFileList(i).File.UniqueIdentifier) Then
                                selIndices.Add(i)
                            End If
                        Next
                        If selIndices.Count = 0 AndAlso state.SelectedIndices IsNot Nothing Then
                            For Each i As Integer In state.SelectedIndices
                                If i >= backingFileList.Length OrElse Not backingFileList(i).IsFileDisplayed Then Continue For
                                selIndices.Add(i)
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                ErrorHandler.LogError(ex)
            End Try
            ClearSelectedIndices()
            SelectedIndices.AddRange(selIndices)
            ' Scrolling follows this priority: an explicit GotoIndex, then the selected row, then
            ' the saved TopIndex, then the saved fraction times ItemCount. For example, 0.25 of
            ' 800 items gives TopIndex 200.
            If state.GotoIndex <> -1 Then
                EnsureVisible(state.GotoIndex, 1)
            ElseIf state.GotoSelectedIndex Then
                EnsureVisible(SelectedIndex, 1)
            ElseIf state.TopIndex <> -1 Then
                TopIndex = state.TopIndex
            Else
                TopIndex = CInt(state.TopIndexAsPercentage * ItemCount)
            End If
        End Sub
        ''' <summary>
        ''' Replaces the source under the build lock, and drops expandedAlbums and the cached
        ''' indexed files because they were built from the old source.
        ''' </summary>
        Public Sub SetSourceFiles(sourceFiles As MediaFile(), Optional sourceFilesFiltered As Boolean = False)
            SyncLock buildPanelLock
                expandedAlbums.Clear()
                sourceIndexedFiles = Nothing
                Me.SourceFiles = sourceFiles
                Me.sourceFilesFiltered = sourceFilesFiltered
            End SyncLock
        End Sub

        ''' <summary>
        ''' Sorts SourceFiles in place under the build lock. The grouping field comes from the list
        ''' type, and playlists sorted by rank ascending, shuffled smart playlists, Now Playing and
        ''' the play queue switch to natural order with no grouping field. A Random override
        ''' shuffles, a sort on Highlight alone uses string keys, and every other case uses a
        ''' comparer.
        ''' </summary>
        Public Sub ApplySorting()
            SyncLock buildPanelLock
                'clear backing list while continuing to hold the lock to prevent access to list while it is partially filled
                applySortVersion += 1
                ClearBackingList()
                YearSortField = TagCode.None
                Dim sortOverride As DefinedSortOrder = Settings.SortOverride
                Dim sortFields As List(Of FieldSortOrder) = parent.SortFields
                Dim groupingMode As ListGrouping = ListGrouping.None
                Dim groupField As TagCode
                Select Case Settings.ListType
                    Case MediaListType.SmallAlbumAndTracks
                        groupField = TagCode.None
                    Case MediaListType.LargeAlbumAndTracks
                        groupingMode = ListGrouping.Album
                        If Settings.ContentIsPlaylist AndAlso Not Settings.AlbumAndTracksLayout.ShowHeaderPlaylists Then
                            groupField = TagCode.None
                        Else
                            ' Album layouts group by the first layout field, or by header field
                            ' (0, 1) when that field is None.
                            groupField = If(Settings.AlbumAndTracksLayout.Field(0) = TagCode.None, Settings.AlbumAndTracksLayout.HeaderField(0, 1), Settings.AlbumAndTracksLayout.Field(0))
                        End If
                    Case Else
                        groupField = Settings.GroupingField
                End Select
                If Settings.ContentIsPlaylist Then
                    ' When IsRankSortedAscending is true, the sort fields are dropped, and a
                    ' playlist that is not a smart playlist then keeps natural order.
                    Dim clearSortOrder As Boolean = IsRankSortedAscending
                    If clearSortOrder Then sortFields.Clear()
                    If sortFields.Count = 0 AndAlso (sortOverride = DefinedSortOrder.None OrElse sortOverride = DefinedSortOrder.Rank) Then
                        If TypeOf Settings.ContentSourceFolder Is SmartPlaylist Then
                            If CType(Settings.ContentSourceFolder, SmartPlaylist).IsShuffled Then
                                groupField = TagCode.None
                                groupingMode = ListGrouping.NaturalOrder
                            End If
                        ElseIf clearSortOrder OrElse Settings.ContentLocation.Type = ContentType.NowPlaying Then
                            groupField = TagCode.None
                            groupingMode = ListGrouping.NaturalOrder
                        End If
                    End If
                ElseIf Settings.ContentLocation.Type = ContentType.PlayQueue Then
                    groupField = TagCode.None
                    groupingMode = ListGrouping.NaturalOrder
                End If
                ' Builds sourceIndexedFiles only once, pairing each file with its original
                ' position so that SourceIndex survives sorting. A Nothing source gives an empty
                ' array, and SetSourceFiles resets the cache.
                Dim initFileArray As MethodInvoker = Sub()
                                                         If sourceIndexedFiles IsNot Nothing Then Return
                                                         If SourceFiles Is Nothing Then
                                                             sourceIndexedFiles = New IndexedMediaFile() {}
                                                             Return
                                                         End If
                                                         ReDim sourceIndexedFiles(SourceFiles.Length - 1)
                                                         For i As Integer = 0 To SourceFiles.Length - 1
                                                             sourceIndexedFiles(i) = New IndexedMediaFile(i, SourceFiles(i))
                                                         Next
                                                     End Sub
                If sortOverride = DefinedSortOrder.Random Then
                    Dim gen As New Random
                    'this sort ignores sort options, just shuffle the files
                    initFileArray.Invoke()
                    If MusicBee.Settings.PlayerSettings.List.ShuffleBy <> ShuffleByMode.Album Then
                        Dim sortedList As New List(Of IndexedMediaFile)(sourceIndexedFiles)
                        Dim i As Integer = 0
                        ' Each pass picks uniformly among the r files still left and places it in
                        ' the next slot. With 3 files, the first pick is from 3, the next from 2
                        ' and the last from 1.
                        For r As Integer = sortedList.Count To 1 Step -1
                            Dim j As Integer = gen.Next(r)
                            sourceIndexedFiles(i) = sortedList(j)
                            i += 1
                            sortedList.RemoveAt(j)
                        Next
                    Else 'ShuffleByMode.Album
                        ' Sorting by album first makes each album's tracks contiguous, so the loop
                        ' below can cut them into runs of equal AlbumUniqueId.
                        Array.Sort(sourceIndexedFiles, New AlbumIndexedFileComparer)
                        Dim albumList As New List(Of IndexedMediaFile())
                        Dim i As Integer = 0
                        While i < sourceIndexedFiles.Length
                            Dim albumId As Long = sourceIndexedFiles(i).File.AlbumUniqueId
                            Dim albumEnd As Integer = i + 1
                            While albumEnd < sourceIndexedFiles.Length AndAlso sourceIndexedFiles(albumEnd).File.AlbumUniqueId = albumId
                                albumEnd += 1
                            End While
                            ' The run covers indices i up to albumEnd - 1. For example, i = 4 and
                            ' albumEnd = 7 copy 3 files.
                            Dim arr(albumEnd - i - 1) As IndexedMediaFile
                            Array.Copy(sourceIndexedFiles, i, arr, 0, arr.Length)
                            albumList.Add(arr)
                            i = albumEnd
                        End While
                        Dim nextSlot As Integer = 0
                        ' Albums are drawn in random order and each is written out whole, so the
                        ' track order inside an album is kept.
                        For r As Integer = albumList.Count To 1 Step -1
                            Dim j As Integer = gen.Next(r)
                            Dim arr As IndexedMediaFile() = albumList(j)
                            For k As Integer = 0 To arr.Length - 1
                                sourceIndexedFiles(nextSlot) = arr(k)
                                nextSlot += 1
                            Next
                            albumList.RemoveAt(j)
                        Next
                    End If
                    ' The shuffled order is copied back to SourceFiles, and returning here skips
                    ' every other sort.
                    For i As Integer = 0 To sourceIndexedFiles.Length - 1
                        SourceFiles(i) = sourceIndexedFiles(i).File
                    Next
                    Return
                End If
                Select Case True
                    ' A sort on Highlight alone, outside playlists, builds a key from a flag, the
                    ' album, the album ID and the disc and track number. Files that match an
                    ' active rule get a space and the rest get "X", and because a space sorts
                    ' before "X" in ordinal order, highlighted files come first, grouped by album
                    ' and then by track.
                    Case sortFields.Count = 1 AndAlso sortFields(0).Field = TagCode.Highlight AndAlso Not Settings.ContentIsPlaylist
                        Dim fileStrings(SourceFiles.Length - 1) As String
                        Dim fileString As New StringBuilder(256)
                        For i As Integer = 0 To SourceFiles.Length - 1
                            Dim mf As MediaFile = SourceFiles(i)
                            Dim highlight As String = "X"
                            For j As Integer = 0 To HighlightingRulesManager.ActiveFileRules.Length - 1
                                If HighlightingRulesManager.ActiveFileRules(j).Filter.Compare(mf) Then
                                    highlight = " "
                                    Exit For
                                End If
                            Next
                            fileString.Length = 0 'StringBuilder.Clear() not supported in .net2/3.5
                            fileString.Append(highlight)
                            fileString.Append(mf(TagCode.Album))
                            fileString.Append(mf.AlbumUniqueId.ToString())
                            fileString.Append(mf(TagCode.DiscAndTrackNo))
                            fileStrings(i) = fileString.ToString()
                        Next
                        ' Sorting the keys reorders SourceFiles alongside them.
                        Array.Sort(fileStrings, SourceFiles, StringComparer.Ordinal)
                        ' A descending sort reverses the whole array, so album and track order are
                        ' reversed as well.
                        If sortFields(0).SortOrder = SortOrder.Descending Then
                            Array.Reverse(SourceFiles)
                        End If
                    Case Else
                        ' Playlists and the play queue sort indexed files so that each file keeps
                        ' its original source position.
                        If Settings.ContentIsPlaylist OrElse Settings.ContentLocation.Type = ContentType.PlayQueue Then
                            Dim sortedFileComparer As New IndexedMediaFileComparer
                            If sortedFileComparer.SetSortParameters(SourceFiles, groupingMode, groupField, sortOverride, sortFields) AndAlso sourceIndexedFiles Is Nothing Then
                                'optimization - don't sort if we're not sorting by any field for performance and to preserve
                                'original sort order (playlist sort order is defined by this "lack of sort" sort order)
                                Return
                            End If
                            YearSortField = sortedFileComparer.YearSortField
                            initFileArray.Invoke()
                            ' Parallel.Sort uses the comparer set up above, and the result is
                            ' copied back into SourceFiles.
                            Parallel.Sort(sourceIndexedFiles, sortedFileComparer)
                            For i As Integer = 0 To sourceIndexedFiles.Length - 1
                                SourceFiles(i) = sourceIndexedFiles(i).File
                            Next
                        Else
                            Dim sortedFileComparer As New ListViewMediaFileComparer
                            ' Here a True result means the files are sorted. In the playlist
                            ' branch, True with no indexed array ends the method without sorting.
                            If sortedFileComparer.SetSortParameters(SourceFiles, groupingMode, groupField, sortOverride, sortFields, Settings.ContentLocation.Type = ContentType.TrackSearch) Then
                                YearSortField = sortedFileComparer.YearSortField
                                Parallel.Sort(SourceFiles, sortedFileComparer)
                            End If
                        End If
                End Select
            End SyncLock
        End Sub
        ''' <summary>
        ''' Bumps buildPanelVersion and empties the backing lists without taking buildPanelLock.
        ''' </summary>
        Public Sub ApplyFilter()
            buildPanelVersion += 1
            ClearBackingList()
        End Sub
        ''' <summary>
        ''' Swaps in the replacement for every displayed row whose file has the same
        ''' UniqueIdentifier and repaints only those rows. The array is read once into a local, so
        ''' the loop works on a single array even if the field is reassigned.
        ''' </summary>
        Public Sub UpdateFile(sourceFile As MediaFile, replacementFile As MediaFile)
            Dim fileRows As IndexedMediaFile() = backingFileList
            Dim uid As Long = sourceFile.UniqueIdentifier
            For i As Integer = fileRows.Length - 1 To 0 Step -1
                If fileRows(i).IsFileDisplayed AndAlso fileRows(i).File.UniqueIdentifier = uid Then
                    fileRows(i).File = replacementFile
                    Invalidate(ItemBounds(i))
                End If
            Next
        End Sub
        ''' <summary>
        ''' Appends the file to both SourceFiles and backingFileList, with its new source index,
        ''' then tells the parent that one item was added and repaints the new row.
        ''' </summary>
        Public Sub AddFile(file As MediaFile)
            buildPanelVersion += 1
            If SourceFiles Is Nothing Then
                ReDim SourceFiles(0)
                ReDim backingFileList(0)
            Else
                Array.Resize(SourceFiles, SourceFiles.Length + 1)
                Array.Resize(backingFileList, backingFileList.Length + 1)
            End If
            SourceFiles(SourceFiles.Length - 1) = file
            backingFileList(backingFileList.Length - 1) = New IndexedMediaFile(SourceFiles.Length - 1, file)
            parent.AddItems(1)
            Invalidate(ItemBounds(SourceFiles.Length - 1))
        End Sub
    End Class

#End Region
End Class
