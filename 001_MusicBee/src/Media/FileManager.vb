' Acts as a shared front end over the media library. File lookups try the library cache first,
' then web history, then the storage that owns the URL, and library-wide queries go straight to
' one shared cache manager. GetFiles applies a query's conditions, duplicate removal and count,
' time or size limit to a list of files. MoveToLibrary files an item into a category by linking it
' in place, copying it or moving it into the organised folder. It collects the URL renames this
' causes so that CommitRenamedFiles can pass them on to playlists, play history, bookmarks and
' storage links. Synchronise rereads tags from disk, but a copy still waiting in the save queue
' takes priority over the disk.
Imports MusicBee.API

Namespace Media
Partial Friend Class FileManager

#Region "Events"

    ''' <summary>
    ''' Raised from OnFileAddedToLibrary with the category the file ended up in, after the library
    ''' statistics are marked dirty.
    ''' </summary>
    Public Shared Event FileAddedToLibrary As FileAddedToLibraryEventHandler
    Public Shared Event ScanStarted As ScanStartedEventHandler

#End Region

#Region "Fields - Cache"

    Public Shared LoadLyricsOnStartup As Boolean = False
    ''' <summary>
    ''' A single shared cache instance sits behind every library query, update and id lookup in this
    ''' class, and the library-wide accessors below simply delegate to it.
    ''' </summary>
    Private Shared ReadOnly cacheManager As New LibraryCacheManager
    Private Shared ReadOnly cleanUpLock As New Object
    ''' <summary>
    ''' Holds pairs of a substituted file's URL and the URL in its Origin tag, added by
    ''' UpdateSubstitutedFile at most once per file URL.
    ''' </summary>
    Private Shared ReadOnly referencedUrls As New List(Of KeyValuePair(Of Url, Url))

#End Region

#Region "Methods - Cache Control"

    ''' <summary>
    ''' Passes the shutdown reason on to the file save manager; the library cache itself is closed
    ''' separately through FlushCache.
    ''' </summary>
    Public Shared Sub Close(ByVal shutdownReason As CloseReason)
        FileSaveManager.Close(shutdownReason)
    End Sub

#End Region


#Region "Methods - Media Library"

#Region "Methods - Cache Control"

    ''' <summary>
    ''' The cache is opened from a fixed library file name inside the library root folder, and the
    ''' manager's initialisation status is returned unchanged.
    ''' </summary>
    Public Shared Function LoadCache() As LibraryInitialiseStatus
        Return cacheManager.Initialise(FileLocation.BuildUrl(Library.RootFolderPath, "MusicBeeLibrary.mbl"))
    End Function

    Public Shared Sub FlushCache()
        cacheManager.Close()
    End Sub

    Public Shared Sub SaveCacheTo(ByVal path As FolderLocation)
        cacheManager.SaveTo(path)
    End Sub

    Public Shared Sub SetCacheDirty(ByVal flush As Boolean)
        cacheManager.SetDirty(flush)
    End Sub

#End Region


#Region "Methods - File Accessors"

    ''' <summary>
    ''' Each accessor in this region hands the call straight to the shared cache manager, so results
    ''' cover only files held in the library cache, not storage or web history.
    ''' </summary>
    Public Shared Function GetCachedFiles() As MediaFile()
        Return cacheManager.GetCachedFiles()
    End Function

    Public Shared Function GetCachedFiles(ByVal path As FolderLocation) As List(Of MediaFile)
        Return cacheManager.GetCachedFiles(path)
    End Function

    Public Shared Sub ProcessCachedFiles(ByVal handler As ProcessCachedFileHandler)
        cacheManager.ProcessCachedFiles(handler)
    End Sub

    Public Shared Function GetLibraryFileCount() As Integer
        Return cacheManager.GetLibraryFileCount()
    End Function

    Public Shared Function GetLibraryFiles(ByVal splitVirtualFiles As Boolean) As List(Of MediaFile)
        Return cacheManager.GetLibraryFiles(splitVirtualFiles)
    End Function

    Public Shared Function GetLibraryFiles(ByVal query As Query, ByVal splitVirtualFiles As Boolean) As List(Of MediaFile)
        Return cacheManager.GetLibraryFiles(query, splitVirtualFiles)
    End Function

    Public Shared Function GetLibraryFiles(ByVal category As MediaCategory, ByVal splitVirtualFiles As Boolean) As List(Of MediaFile)
        Return cacheManager.GetLibraryFiles(category, splitVirtualFiles)
    End Function

    Public Shared Function GetLibraryFiles(ByVal category As MediaCategory, ByVal query As Query, ByVal splitVirtualFiles As Boolean) As List(Of MediaFile)
        Return cacheManager.GetLibraryFiles(category, query, splitVirtualFiles)
    End Function

    Public Shared Function GetAlbumFiles(ByVal seedFile As MediaFile, Optional ByVal anyCategory As Boolean = False) As List(Of MediaFile)
        Return cacheManager.GetAlbumFiles(seedFile, anyCategory)
    End Function

    Public Shared Function GetRandomArtistFiles(Optional ByVal firstFileOnly As Boolean = False) As List(Of MediaFile)
        Return cacheManager.GetRandomArtistFiles(firstFileOnly)
    End Function

    Public Shared Function GetLibraryOrganisableFiles() As List(Of MediaFile)
        Return cacheManager.GetLibraryOrganisableFiles()
    End Function

#End Region


#Region "Methods - File Access"

    ''' <summary>
    ''' The library cache answers first; only on a miss is web history asked for web URLs, and the
    ''' storage that owns the URL for every other scheme.
    ''' </summary>
    Public Shared Function IsCached(ByVal url As Url) As Boolean
        If cacheManager.IsCached(url) Then Return True

        If url.Scheme = UrlScheme.Web Then
            Return WebHistory.IsCached(url)
        Else
            Return StorageManager.GetStorage(url).IsCached(url)
        End If
    End Function

    ''' <summary>
    ''' Unlike IsCached, this never asks the storage layer, and it checks web history for any
    ''' scheme, not only web URLs.
    ''' </summary>
    Public Shared Function IsCachedLocally(ByVal url As Url) As Boolean
        Return cacheManager.IsCached(url) OrElse WebHistory.IsCached(url)
    End Function

    ''' <summary>
    ''' Uses the same order as IsCached (library cache, then web history), and storage is reached
    ''' whenever neither cache holds the file.
    ''' </summary>
    Public Shared Function GetFile(ByVal url As Url) As MediaFile
        Dim file As MediaFile
        If cacheManager.TryGetFile(url, file) Then Return file

        If WebHistory.TryGetValue(url, file) Then Return file
        
        Return StorageManager.GetFile(url)
    End Function

    ''' <summary>
    ''' When nothing has the URL cached, a new MediaFile is built from the URL and the given codec
    ''' instead of asking storage.
    ''' </summary>
    Public Shared Function GetFile(ByVal url As Url, ByVal format As FileCodec) As MediaFile
        If IsCached(url) Then Return GetFile(url)

        Return New MediaFile(url, format)
    End Function

    ''' <summary>
    ''' Id lookups go to the library cache only.
    ''' </summary>
    Public Shared Function GetFile(ByVal fileId As Integer) As MediaFile
        Return cacheManager.GetFile(fileId)
    End Function

    ''' <summary>
    ''' file is ByRef and both Try calls below write into it, so the incoming instance is saved
    ''' first to be restored or to supply its track number.
    ''' </summary>
    Public Shared Sub RefreshFile(ByRef file As MediaFile)
        Dim cachedFile As MediaFile = file

        ' A copy waiting in the save queue wins over the cache, so edits not yet written to disk
        ' survive the refresh.
        If TryGetPendingUnsavedFile(file.Url, file) Then Return

        ' On a cache miss, file is put back to the original instance, since the failed lookup may
        ' have overwritten it.
        If Not cacheManager.TryGetFile(cachedFile.Url, file) Then
            file = cachedFile
        ElseIf cachedFile.IsVirtualFile AndAlso cachedFile.TrackNo > 0 Then
            file = CueSheetManager.GetFile(file, cachedFile.TrackNo - 1)
        End If
    End Sub

    ''' <summary>
    ''' Unlike GetFile there is no storage fallback: a URL known to neither the library cache nor
    ''' web history returns False.
    ''' </summary>
    Public Shared Function TryGetFile(ByVal url As Url, ByRef file As MediaFile) As Boolean
        Return cacheManager.TryGetFile(url, file) OrElse WebHistory.TryGetValue(url, file)
    End Function

    ''' <summary>
    ''' Virtual tracks get their track number appended after "#", so track 3 of "a.flac" becomes
    ''' "a.flac#3"; GetFileFromEncodedUrl reverses this.
    ''' </summary>
    Public Shared Function GetFileUrl(ByVal file As MediaFile) As Url
        Return If(file.IsVirtualFile, file.Url & "#" & file.TrackNo, file.Url.ToString)
    End Function

    Public Shared Function GetFileFromEncodedUrl(ByVal url As String) As MediaFile
        Dim file As MediaFile
        ' The whole string is tried as a cached URL first, so a cached URL that happens to end in
        ' "#digits" is returned as it is.
        If TryGetFile(url, file) Then Return file

        Dim offset As Integer = url.Length - 1
        ' A single trailing "#" is stepped over, so "a.flac#3#" is read like "a.flac#3".
        If url(offset) = "#"c Then offset -= 1

        Dim lastDigitIndex As Integer = offset
        ' Walks left across the trailing digits: for "a.flac#3" it stops on the "#", and for
        ' "song01" it stops on "g", so that string goes to storage as a plain URL.
        While offset > 0 AndAlso Char.IsDigit(url, offset)
            offset -= 1
        End While

        If url(offset) <> "#"c Then
            Return StorageManager.GetFile(CType(url, Url))
        End If

        Dim i As Integer
        ' Parsing fails when no digits lie between the "#" and the end, as in "x##", or when the
        ' digits overflow Int32; the string is then looked up as an ordinary URL.
        If Not Int32.TryParse(url.Substring(offset + 1, lastDigitIndex - offset), i) Then
            Return GetFile(CType(url, Url))
        End If

        ' For "a.flac#3", the base URL "a.flac" is resolved first and 3 is passed on as the
        ' zero-based track index 2.
        Return CueSheetManager.GetFile(GetFile(CType(url.Substring(0, offset), Url)), i - 1)
    End Function

    ''' <summary>
    ''' A missing query yields an unfiltered copy. Otherwise conditions, duplicate removal and the
    ''' limit are applied in that order, each step working on the previous step's list.
    ''' </summary>
    Public Shared Function GetFiles(ByVal query As Query, ByVal files As IList(Of MediaFile)) As List(Of MediaFile)
        If query Is Nothing Then Return New List(Of MediaFile)(files)

        ' With no conditions every file passes, so the copy is taken directly instead of calling
        ' Compare per file.
        Dim filteredFiles As List(Of MediaFile) = If(query.Conditions.Length = 0,
        New List(Of MediaFile)(files), New List(Of MediaFile))

        If query.Conditions.Length > 0 Then
            For Each file As MediaFile In files
                If query.Compare(file) Then filteredFiles.Add(file)
            Next
        End If

        If query.FilterDuplicates Then
            ' Two files are duplicates when their artist and title match under the settings'
            ' string comparer; files lacking either tag are never treated as duplicates.
            Dim uniqueFiles As New Dictionary(Of String, MediaFile)(Settings.EnvironmentSettings.StringComparerCaseInsensitive)
            Dim noMetadataFiles As New List(Of MediaFile)
            Dim existingFile As MediaFile
            Dim sb As New Text.StringBuilder(256)
            ' Walking backwards, a candidate replaces the kept file only if CompareFileQuality
            ' rates it strictly higher, so on equal quality the file nearer the end of the list
            ' stays.
            For i As Integer = filteredFiles.Count - 1 To 0 Step -1
                Dim candidate As MediaFile = filteredFiles(i)
                If Not candidate.TagHasValue(TagCode.Artist) OrElse _
                    Not candidate.TagHasValue(TagCode.Title) Then
                    noMetadataFiles.Add(candidate)
                    Continue For
                End If

                sb.Length = 0
                sb.Append(candidate(TagCode.Artist))
                ' The null character separator keeps artist "AB" with title "C" apart from artist
                ' "A" with title "BC".
                sb.Append(vbNullChar)
                sb.Append(candidate(TagCode.Title))
                Dim key As String = sb.ToString
                If Not uniqueFiles.TryGetValue(key, existingFile) Then
                    uniqueFiles.Add(key, candidate)
                ElseIf File.CompareFileQuality(candidate, existingFile) > 0 Then
                    uniqueFiles(key) = candidate
                End If
            Next
            ' The result order comes from the dictionary rather than the input, and files lacking
            ' artist or title are appended after the kept ones.
            filteredFiles = New List(Of MediaFile)(uniqueFiles.Values)
            filteredFiles.AddRange(noMetadataFiles)
        End If

        ' Without a limit the filtered list is returned as is; the random and sorted ordering
        ' below only decides which files fit the limit.
        If Not query.LimitEnabled Then Return filteredFiles

        Dim sortedAllFiles As List(Of MediaFile)
        If query.LimitSelectedBy = QueryLimitBy.Random Then
            ' Random selection reuses the playback shuffle engine. It falls back to plain random
            ' when the query sets no shuffle mode and shuffles whole albums when GroupByAlbum is
            ' set.
            Dim limitShuffleMode As ShuffleMode = If(query.Shuffle = ShuffleMode.None, ShuffleMode.Random, query.Shuffle)
            sortedAllFiles = New PlayingListManager(filteredFiles, True, limitShuffleMode, query.ShuffleSameArtistBias, If(query.GroupByAlbum, ShuffleByMode.Album, ShuffleByMode.Track), RepeatMode.None).GetAllFiles
        Else
            sortedAllFiles = New List(Of MediaFile)(filteredFiles.Count)
            ' The files are shuffled before sorting, so which of several files with equal sort
            ' keys fill the limit varies between runs; a LimitSelectedBy value matching no case
            ' keeps the shuffled order.
            Dim rnd As New Random
            ' Each pass moves a random file from the first i + 1 still in filteredFiles into the
            ' result, leaving filteredFiles empty.
            For i As Integer = filteredFiles.Count - 1 To 0 Step -1
                Dim index As Integer = rnd.Next(i + 1)
                sortedAllFiles.Add(filteredFiles(index))
                filteredFiles.RemoveAt(index)
            Next
            Select Case query.LimitSelectedBy
                Case QueryLimitBy.HighestRating
                    sortedAllFiles.Sort(New MediaFileComparer(TagCode.Rating, SortOrder.Descending))
                Case QueryLimitBy.LowestRating
                    sortedAllFiles.Sort(New MediaFileComparer(TagCode.Rating, SortOrder.Ascending))
                Case QueryLimitBy.MostRecentlyAdded
                    sortedAllFiles.Sort(New MediaFileComparer(TagCode.FileDateAdded, SortOrder.Descending))
                Case QueryLimitBy.LeastRecentlyAdded
                    sortedAllFiles.Sort(New MediaFileComparer(TagCode.FileDateAdded, SortOrder.Ascending))
                Case QueryLimitBy.MostRecentlyPlayed
                    sortedAllFiles.Sort(New MediaFileComparer(TagCode.FileLastPlayed, SortOrder.Descending))
                Case QueryLimitBy.LeastRecentlyPlayed
                    sortedAllFiles.Sort(New MediaFileComparer(TagCode.FileLastPlayed, SortOrder.Ascending))
                Case QueryLimitBy.MostOftenPlayed
                    sortedAllFiles.Sort(New MediaFileComparer(TagCode.FilePlayCount, SortOrder.Descending))
                Case QueryLimitBy.LeastOftenPlayed
                    sortedAllFiles.Sort(New MediaFileComparer(TagCode.FilePlayCount, SortOrder.Ascending))
            End Select
        End If

        Dim limitedFiles As New List(Of MediaFile)
        Dim totalAlbumIds As New HashSet(Of Long)
        Dim totalCount As Double = 0
        ' Files are taken in sorted order. For items, albums, minutes and hours, a file that would
        ' overflow is skipped and later smaller files may still fit, while for megabytes and
        ' gigabytes the first overflow ends the loop.
        For i As Integer = 0 To sortedAllFiles.Count - 1
            Dim file As MediaFile = sortedAllFiles(i)
            ' Saved so that a refused file leaves the running total as it was.
            Dim lastCount As Double = totalCount

            Select Case query.LimitType
                Case QueryLimitType.Items
                    totalCount += 1
                Case QueryLimitType.Albums
                    ' The album id is removed from the set again when its file is refused, and the
                    ' count is then restored to lastCount.
                    totalAlbumIds.Add(file.AlbumUniqueId)
                    ' A file from an album already counted leaves the count unchanged and is
                    ' accepted. For example, with LimitCount 2 and albums A, A, B, C, A, every
                    ' file is kept except the one from C.
                    totalCount = totalAlbumIds.Count
                Case QueryLimitType.Minutes
                    ' Totals are fractional: with LimitCount 10 and durations of 4, 5, 3 and 1
                    ' minutes, the total goes 4, 9, 12 (refused, back to 9), then 10, keeping the
                    ' 4, 5 and 1 minute files.
                    totalCount += file.Duration.MilliSeconds / 60000.0
                Case QueryLimitType.Hours
                    totalCount += file.Duration.MilliSeconds / 3600000.0
                Case QueryLimitType.Megabytes
                    totalCount += file.FileSizeAdjusted / 1048576.0
                Case QueryLimitType.Gigabytes
                    totalCount += file.FileSizeAdjusted / 1073741824.0
            End Select

            ' The comparison is strict, so a total landing exactly on LimitCount is still
            ' accepted, and an item limit of 3 keeps exactly 3 files.
            If totalCount > query.LimitCount Then
                Select Case query.LimitType
                    Case QueryLimitType.Megabytes, QueryLimitType.Gigabytes
                        Exit For
                    Case Else
                        If query.LimitType = QueryLimitType.Albums Then totalAlbumIds.Remove(file.AlbumUniqueId)
                        totalCount = lastCount : Continue For
                End Select
            Else
                limitedFiles.Add(file)
            End If
        Next

        Return limitedFiles
    End Function

#End Region

#Region "Methods - Library Cache Update"

    Public Shared Function GetInboxFileCount() As Integer
        Return cacheManager.GetInboxFileCount()
    End Function

    Public Shared Function GetDistinctValues(ByVal key As TagCode, Optional ByVal category As MediaCategory = MediaCategory.None) As String()
        Return cacheManager.GetDistinctValues(key, category)
    End Function

    ''' <summary>
    ''' The counts come back through the ByRef parameters, and the Boolean result is the cache
    ''' manager's own.
    ''' </summary>
    Public Shared Function RefreshLibrary(ByRef addedFileCount As Integer, ByRef updatedFileCount As Integer, ByRef duplicatesCount As Integer, ByVal missingFiles As List(Of MediaFile)) As Boolean
        Return cacheManager.Refresh(addedFileCount, updatedFileCount, duplicatesCount, missingFiles)
    End Function

    Public Shared Sub LoadLyricsCache()
        cacheManager.LoadLyricsCache()
    End Sub

#End Region

#End Region


#Region "Methods - Central Library"

    ''' <summary>
    ''' The public overloads only turn their exclusions into a URL array, an empty one when nothing
    ''' is excluded, for the private check below.
    ''' </summary>
    Public Shared Function IsArtworkReferenced(ByVal pictureUrl As Url) As Boolean
        Return IsArtworkReferenced(pictureUrl, New Url() {})
    End Function

    Public Shared Function IsArtworkReferenced(ByVal pictureUrl As Url, ByVal excludeFiles As List(Of MediaFile)) As Boolean
        Return IsArtworkReferenced(pictureUrl, FileHelper.GetUrls(excludeFiles))
    End Function

    Public Shared Function IsArtworkReferenced(ByVal pictureUrl As Url, ByVal excludeUrl As Url) As Boolean
        Return IsArtworkReferenced(pictureUrl, New Url() {excludeUrl})
    End Function

    Private Shared Function IsArtworkReferenced(ByVal pictureUrl As Url, ByVal excludeUrls() As Url) As Boolean
        ' Empty and temporary picture URLs never count as referenced.
        If pictureUrl.IsEmpty OrElse FileLocation.IsTempUrl(pictureUrl) Then Return False

        Dim pictureStorage As Storage = StorageManager.GetStorage(pictureUrl)
        ' Artwork on removable devices is checked against the device's own reference list rather
        ' than the library cache.
        If pictureStorage.IsRemoveableDevice Then
            ' Devices that hold tags and artwork in their own database report False here, except
            ' Windows Portable Devices, which go on to the reference check.
            If pictureStorage.IsFileTagsAndArtworkInDatabase AndAlso pictureStorage.PortableDeviceType <> PortableDeviceType.WindowsPortableDevice Then Return False

            For Each referenceUrl As Url In pictureStorage.GetFileArtworkReferences(pictureUrl)
                ' One reference outside the exclusions is enough to report the picture as in use.
                If Array.IndexOf(excludeUrls, referenceUrl) = -1 Then Return True
            Next

            Return False
        End If

        Return cacheManager.IsArtworkReferenced(pictureUrl, excludeUrls)
    End Function

#End Region


#Region "Methods - File Ops"

#Region "Fields - Dereferenced Pictures"

    Private Shared ReadOnly dereferencedPictureUrls As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly movedLibraryUrls As New List(Of KeyValuePair(Of Url, Url))

#End Region

    Public Shared Sub ExportPlaylists()
        cacheManager.ExportPlaylists(False)
    End Sub

    ''' <summary>
    ''' Storage that keeps tags in its own database is left alone; otherwise the file is reread only
    ''' when something may have changed.
    ''' </summary>
    Public Shared Sub Synchronise(ByVal file As MediaFile)
        If file.Storage.IsFileTagsAndArtworkInDatabase Then Return

        ' A virtual track is swapped for the file stored under its URL before syncing.
        If file.IsVirtualFile Then file = GetFile(file.Url)

        Dim savedFile As MediaFile
        ' A save still queued for this URL is the newest state, so the file is synced from that
        ' copy and the disk is not read.
        If TryGetPendingUnsavedFile(file.Url, savedFile) Then
            file.Synchronise(savedFile, True, False, False)
            Return
        End If

        Dim fi As FileInfo = file.Storage.GetFileInfo(file.Url)
        If Not fi.Exists Then
            ' Only a ready storage marks the file NotFound, so a disconnected drive does not mark
            ' its files missing.
            If file.Storage.IsReady Then file.Status = MediaFileStatus.NotFound
            Return
        End If

        ' The file is reread when the disk copy is newer than the cached date; virtual tracks from
        ' an external cue sheet are reread whatever the dates say.
        If fi.DateModified > file.DateModified OrElse
            (file.IsVirtualFile AndAlso CueSheetManager.IsExternalCueSheet(file)) Then

            file.Synchronise(New MediaFile(file.Url), True, True, False)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same steps as the overload above but without the existence and date checks, so
    ''' the file is reread unless database-held tags or a queued save apply.
    ''' </summary>
    Public Shared Sub Synchronise(ByVal file As MediaFile, ByVal forceSynch As Boolean)
        If file.Storage.IsFileTagsAndArtworkInDatabase Then Return

        If file.IsVirtualFile Then file = GetFile(file.Url)

        Dim savedFile As MediaFile
        If TryGetPendingUnsavedFile(file.Url, savedFile) Then
            file.Synchronise(savedFile, True, False, False)
            Return
        End If

        file.Synchronise(New MediaFile(file.Url), True, True, False)
    End Sub

    ''' <summary>
    ''' Passes no root folder, so a FileUrl value is taken as the full URL, since VB concatenation
    ''' treats Nothing as an empty string.
    ''' </summary>
    Public Shared Function CreateTaggedFile(ByVal tags() As KeyValuePair(Of Byte, String)) As MediaFile
        Return CreateTaggedFile(Nothing, tags, True)
    End Function

    ''' <summary>
    ''' Builds a file from pairs of tag code and text; values that fail to parse are handled per tag
    ''' below and never raise.
    ''' </summary>
    Public Shared Function CreateTaggedFile(ByVal rootFolderPath As String, ByVal tags() As KeyValuePair(Of Byte, String), ByVal includeArtworkLink As Boolean) As MediaFile
        Dim file As New MediaFile

        For i As Integer = 0 To tags.Length - 1
            Dim item As KeyValuePair(Of Byte, String) = tags(i)
            Select Case item.Key
                Case TagCode.FileUrl
                    file.Url = New Url(rootFolderPath & item.Value)
                Case TagCode.FileDuration
                    Dim ms As Integer
                    ' An unparsable duration or file size is skipped, leaving the default.
                    If Not Int32.TryParse(item.Value, ms) Then Continue For
                    file.Duration = ms
                Case TagCode.FileBitrate
                    file.Bitrate.TryParse(item.Value)
                Case TagCode.FilePlayCount
                    ' TryParse writes zero on failure, so a bad play or skip count becomes 0
                    ' rather than being skipped; a bad last played date likewise becomes
                    ' Date.MinValue.
                    UInt16.TryParse(item.Value, file.PlayCount)
                Case TagCode.FileSkipCount
                    UInt16.TryParse(item.Value, file.SkipCount)
                Case TagCode.FileLastPlayed
                    Date.TryParse(item.Value, file.DateLastPlayed)
                Case TagCode.FileSize
                    Dim length As Long
                    If Not Int64.TryParse(item.Value, length) Then Continue For
                    file.FileSizeInBytes = length
                Case TagCode.PictureStreamLink
                    If String.IsNullOrEmpty(item.Value) Then Continue For
                    ' Without the link, the file still gets an album cover entry, just with no
                    ' source location.
                    If Not includeArtworkLink Then
                        file.Artwork.Add(New PictureInformation(PictureCategory.AlbumCover))
                        Continue For
                    End If
                    file.Artwork.Add(New PictureInformation(PictureCategory.AlbumCover, String.Empty, PictureLocations.LinkToSource, New Url(item.Value), Nothing))
                Case Else
                    ' Any other code is stored as a plain tag through the indexer.
                    file(CType(item.Key, TagCode)) = item.Value
            End Select
        Next

        Return file
    End Function

    Public Shared Sub UpdateSubstitutedFile(ByVal file As MediaFile)
        ' Searches from the end; a file URL already recorded keeps its first Origin pairing.
        For i As Integer = referencedUrls.Count - 1 To 0 Step -1
            If referencedUrls(i).Key = file.Url Then Return
        Next

        referencedUrls.Add(New KeyValuePair(Of Url, Url)(file.Url, New Url(file(TagCode.Origin))))
    End Sub

    Public Shared Sub CommitRenamedFiles(ByVal fromTo As List(Of KeyValuePair(Of Url, Url)))
        ' Works on a copy so the caller's list is unchanged, and pairs whose source is a temporary
        ' URL are dropped before anything is renamed.
        Dim renamesWithoutRollback As New List(Of KeyValuePair(Of Url, Url))(fromTo)
        For i As Integer = renamesWithoutRollback.Count - 1 To 0 Step -1
            If FileLocation.IsTempUrl(renamesWithoutRollback(i).Key) Then
                renamesWithoutRollback.RemoveAt(i) : Continue For
            End If
        Next
        If renamesWithoutRollback.Count > 0 Then
            ' Each consumer is updated in its own Try, so one failure is logged and the others
            ' still get the renames; the storage link update is not guarded and its exceptions
            ' reach the caller.
            Try
                Library.Playlists.RenameFiles(renamesWithoutRollback)
            Catch ex As Exception
                ErrorHandler.LogError(ex)
            End Try
            Try
                PlayHistoryManager.RenameUrls(renamesWithoutRollback)
            Catch ex As Exception
                ErrorHandler.LogError(ex)
            End Try
            Try
                BookmarksManager.RenameUrls(renamesWithoutRollback)
            Catch ex As Exception
                ErrorHandler.LogError(ex)
            End Try
            StorageManager.UpdateLinks(renamesWithoutRollback)
        End If
    End Sub

    Public Shared Function MoveToLibrary(ByVal category As MediaCategory, ByVal file As MediaFile, Optional ByVal copy As Boolean = False, Optional ByVal organisedToUrlOverride As Url = Nothing) As MediaFile
        Dim fromTo As New List(Of KeyValuePair(Of Url, Url))
        ' Renames gathered by the move are committed in Finally, so playlists, history, bookmarks
        ' and storage links learn of any that happened even if a later step throws.
        Try
            Return MoveToLibrary(category, file, fromTo, copy, organisedToUrlOverride)
        Finally
            CommitRenamedFiles(fromTo)
        End Try
    End Function

    ''' <summary>
    ''' Passing fromTo lets a caller collect renames across several calls and commit them once with
    ''' CommitRenamedFiles.
    ''' </summary>
    Public Shared Function MoveToLibrary(ByVal category As MediaCategory, ByVal file As MediaFile, ByVal fromTo As List(Of KeyValuePair(Of Url, Url)), Optional ByVal copy As Boolean = False, Optional ByVal organisedToUrlOverride As Url = Nothing) As MediaFile
        Dim oldUrl As Url = file.Url

        ' The copy path leaves the source in place and always raises the added event, whatever the
        ' file's date added.
        If copy Then
            'copy from the original file
            Dim formatedUrl As Url = If(organisedToUrlOverride.IsEmpty, Library.GetFormatedUrl(file, category, True), organisedToUrlOverride)
            If Library.KeepOrganised AndAlso oldUrl <> formatedUrl Then
                file = CopyFile(file, formatedUrl, MediaCategory.None, Nothing)
            Else
                file = LinkFile(file, category)
            End If

            file.IsDuplicate = False
            OnFileAddedToLibrary(file)

            Return file
        End If

        ' Uncategorised files on a removable device are taken out of the device cache before being
        ' filed.
        If file.Category = MediaCategory.None AndAlso file.Storage.IsRemoveableDevice Then file.Storage.RemoveFromCache(file)

        Select Case category
            Case MediaCategory.Music
                ' Captured before LinkFile or MoveFile fill in a missing date added, so the added
                ' event fires only for files entering the library for the first time.
                Dim zeroDateAdded As Boolean = file.DateAdded = Nothing
                ' Inbox files get a fresh date added on moving to music unless the reset was
                ' disallowed, which the Inbox branch below does for files already in the music
                ' library.
                If file.Category = MediaCategory.Inbox AndAlso file.DateAddedResetAllowed Then file.DateAdded = Date.UtcNow
                Dim episode As PodcastEpisode = TryCast(file, PodcastEpisode)
                If episode IsNot Nothing Then SubscriptionManager.UnlinkFile(file)
                ' The file stays at its URL when organising is off, when no rules exist or no
                ' rename is needed, or when it is missing. It also stays when source files are to
                ' be copied and it lies outside the music folder; LinkFile then copies it if its
                ' organised URL differs.
                If Not Library.KeepOrganised OrElse
                    Not Library.IsOrganisationRulesDefined(oldUrl, MediaCategory.Music) OrElse
                    Not Library.IsRenameNeeded(file, MediaCategory.Music) OrElse
                    Library.KeepOrganised AndAlso Library.Settings.CopySourceFiles AndAlso Not file.IsInMusicLibrary OrElse
                    file.IsMissing Then
                    file = LinkFile(file, MediaCategory.Music)
                ElseIf Library.Settings.AllowReorganiseTagsMissing OrElse Not Library.Organisation.IsAnyMissingTags(file, MediaCategory.Music) Then
                    file = MoveFile(file, Library.PrimaryRootFolder(file, MediaCategory.Music), fromTo, MediaCategory.Music, organisedToUrlOverride)
                Else
                    file = LinkFile(file, MediaCategory.Music)
                    ErrorHandler.LogMessage("not reorganised due to missing tags: " & oldUrl)
                End If
                file.IsDuplicate = False
                If zeroDateAdded Then OnFileAddedToLibrary(file)
            Case MediaCategory.AudioBook
                Dim zeroDateAdded As Boolean = file.DateAdded = Nothing
                Dim episode As PodcastEpisode = TryCast(file, PodcastEpisode)
                If episode IsNot Nothing Then SubscriptionManager.UnlinkFile(file)
                ' Audiobooks are set to be skipped when shuffling and played without crossfade;
                ' videos below likewise get crossfade disabled.
                file(TagCode.SkipWhenShuffling) = "1"
                file(TagCode.DisableCrossfade) = "1"
                file(TagCode.RememberPlaybackPosition) = "0"
                If Not Library.KeepOrganised OrElse
                    Not Library.IsOrganisationRulesDefined(oldUrl, MediaCategory.AudioBook) OrElse
                    Not Library.IsRenameNeeded(file, MediaCategory.AudioBook) Then
                    file = LinkFile(file, MediaCategory.AudioBook)
                ElseIf Library.Settings.AllowReorganiseTagsMissing OrElse Not Library.Organisation.IsAnyMissingTags(file, MediaCategory.AudioBook) Then
                    file = MoveFile(file, Library.PrimaryRootFolder(file, MediaCategory.AudioBook), fromTo, MediaCategory.AudioBook, organisedToUrlOverride)
                Else
                    file = LinkFile(file, MediaCategory.AudioBook)
                    ErrorHandler.LogMessage("not reorganised due to missing tags: " & file.Url)
                End If
                file.IsDuplicate = False
                If zeroDateAdded Then OnFileAddedToLibrary(file)
            Case MediaCategory.Video
                file(TagCode.DisableCrossfade) = "1"
                file(TagCode.RememberPlaybackPosition) = "0"
                If Not Library.KeepOrganised OrElse
                    Not Library.IsOrganisationRulesDefined(oldUrl, MediaCategory.Video) OrElse
                    Not Library.IsRenameNeeded(file, MediaCategory.Video) Then
                    file = LinkFile(file, MediaCategory.Video)
                ElseIf Library.Settings.AllowReorganiseTagsMissing OrElse Not Library.Organisation.IsAnyMissingTags(file, MediaCategory.Video) Then
                    file = MoveFile(file, Library.PrimaryRootFolder(file, MediaCategory.Video), fromTo, MediaCategory.Video, organisedToUrlOverride)
                Else
                    file = LinkFile(file, MediaCategory.Video)
                    ErrorHandler.LogMessage("not reorganised due to missing tags: " & oldUrl)
                End If
                ' Videos raise no added event on this path.
                file.IsDuplicate = False
            Case MediaCategory.Inbox
                Dim zeroDateAdded As Boolean = (file.DateAdded = Nothing)
                ' Setting this stops the date added being reset if the file later moves from the
                ' inbox to music.
                If file.IsInMusicLibrary Then file.DateAddedResetAllowed = False
                Dim episode As PodcastEpisode = TryCast(file, PodcastEpisode)
                If episode IsNot Nothing Then SubscriptionManager.UnlinkFile(file)
                file = LinkFile(file, MediaCategory.Inbox)
                If zeroDateAdded Then OnFileAddedToLibrary(file)
        End Select

        ' Categories without a case come back unchanged apart from the removable-device step
        ' above.
        Return file
    End Function

    ''' <summary>
    ''' Marks statistics for recalculation, raises the event and notifies plugins for music,
    ''' audiobook and inbox files; other categories raise the event only.
    ''' </summary>
    Private Shared Sub OnFileAddedToLibrary(ByVal file As MediaFile)
        Library.Stats.IsDirty = True
        RaiseEvent FileAddedToLibrary(file.Category)
        Select Case file.Category
            Case MediaCategory.Music, MediaCategory.AudioBook
                PluginManager.Notify(file, PluginNotifyType.FiledAddedToLibrary, True)
            Case MediaCategory.Inbox
                PluginManager.Notify(file, PluginNotifyType.FileAddedToInbox, True)
        End Select
    End Sub

    ''' <summary>
    ''' Assigns the category in the cache, first copying the file into the music folder when copying
    ''' of source files applies, and keeps the save queue in step with any URL change.
    ''' </summary>
    Private Shared Function LinkFile(ByVal file As MediaFile, ByVal targetCategory As MediaCategory) As MediaFile
        ' Taken before any copy, so the save queue is searched under the URL the file was queued
        ' with.
        Dim oldUrl As Url = file.Url
        ' Leaving the inbox clears the duplicate flag; within the inbox the flag is kept.
        If file.IsInInbox AndAlso file.IsDuplicate AndAlso targetCategory <> MediaCategory.Inbox Then file.IsDuplicate = False
        If targetCategory = MediaCategory.Music AndAlso Library.KeepOrganised AndAlso Library.Settings.CopySourceFiles AndAlso Not file.IsInMusicLibrary AndAlso Library.GetFormatedUrl(file, MediaCategory.Music, False) <> oldUrl Then
            file = CopyFile(file, Library.GetFormatedUrl(file, MediaCategory.Music, True), MediaCategory.None, Nothing)
        End If

        ' Date added is set once, at the first filing, and later moves keep it.
        If file.DateAdded = Nothing Then file.DateAdded = Date.UtcNow
        file.Category = targetCategory
        ' A pending file becomes Opened once it is filed.
        If file.Status = MediaFileStatus.Pending Then file.Status = MediaFileStatus.Opened
        cacheManager.Update(file)

        'update changes in fileSave queue to use new url in case the file is renamed 
        FileSaveManager.UpdatePendingFileSave(oldUrl, AddressOf file.UpdateFileSync)

        Return file
    End Function

#End Region

End Class
End Namespace
