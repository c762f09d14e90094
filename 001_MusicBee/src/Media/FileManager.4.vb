' Keeps the media file manager's caches in step with the disk. The library refresh scans the
' monitored folders first. It passes the cached file list to the lyrics cache, which rebuilds
' itself on a low-priority background thread. It then walks every cached file to update its
' status, rescan it or drop it, and imports new files found on disk. The lyrics cache is a binary
' file of URL and lyrics string pairs that ends with an empty string. The web history loads from
' disk on first use, treats each entry's DateModified as a last-used time, and is trimmed to
' recent entries when flushed.
Imports System.IO
Imports System.Threading

Namespace Media
Partial Friend Class FileManager

#Region "Nested Types"

#Region "Private Classes"

    Partial Private NotInheritable Class LibraryCacheManager
        Inherits FileManager.FileCacheManager

#Region "Nested Types"

#Region "Private Classes"

        ''' <summary>
        ''' Lyrics cache file layout, as read and written here: an Int32 version value of 1, then
        ''' pairs of strings (file URL, lyrics text), ending with an empty URL string. The shared
        ''' flags coordinate Refresh, LoadCache and SaveCache: cacheLoading stops a load or save
        ''' while a read or rebuild is running, and CacheLoaded stops repeated loads.
        ''' </summary>
        Private Class Lyrics

#Region "Private Fields"

            ''' <summary>
            ''' True while Refresh's background thread or LoadCache is reading the cache. SaveCache
            ''' and LoadCache both return early while it is set.
            ''' </summary>
            Private Shared cacheLoading As Boolean = False

            ''' <summary>
            ''' Byte length the cache file is preallocated to with SetLength before writing. It
            ''' starts at 4096000 and is replaced by the length of the existing cache file whenever
            ''' that file is read, so a rewrite reserves as much space as the last file had. Readers
            ''' stop at the empty-URL terminator, so preallocated bytes after it are never read.
            ''' </summary>
            Private Shared cacheSize As Long = 4096000

#End Region

#Region "Public Fields"

            ''' <summary>
            ''' Set once lyrics have been loaded into SearchableLyrics, or once LoadCache has
            ''' finished even after a failure, so the load is not attempted again.
            ''' </summary>
            Public Shared CacheLoaded As Boolean
            Public Shared CacheUrl As Url
            ''' <summary>
            ''' Cleared by SaveCache only after the file has been written without an exception.
            ''' </summary>
            Public Shared IsDirty As Boolean

#End Region

#Region "Public Methods"

            Public Shared Sub Refresh(ByVal cachedFiles As MediaFile())
                ' Set before the thread starts, so a SaveCache or LoadCache call made straight
                ' after this already sees a load in progress; the thread's Finally clears it.
                cacheLoading = True
                Dim lyricsThread As New Thread(Sub()
                                                   Try
                                                       Dim files = cachedFiles
                                                       ' With no cache file every non-video file is queued
                                                       ' for parsing; with one, only files the cache has no
                                                       ' entry for are queued.
                                                       Dim cacheExists = Win32.NativeIO.File.Exists(CacheUrl)

                                                       Dim filesToParseLyricsFrom As New List(Of Url)
                                                       If Not cacheExists Then
                                                           For Each cachedFile In files
                                                               If Not File.IsVideoFile(cachedFile.Url) Then
                                                                   filesToParseLyricsFrom.Add(cachedFile.Url)
                                                               End If
                                                           Next
                                                       Else
                                                           ' URLs already present in the cache, compared
                                                           ' case-insensitively, used below to skip files whose
                                                           ' lyrics are already stored.
                                                           Dim fileLyrics As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
                                                           Using cacheStream = Win32.NativeIO.File.OpenReadStream(CacheUrl, FileShare.Read, FileOptions.SequentialScan, False)
                                                               Using cacheReader = New BinaryReader(cacheStream)
                                                                   FileManager.LibraryCacheManager.Lyrics.cacheSize = cacheStream.Length
                                                                   ' Entries are read only when the version value is 1;
                                                                   ' any other value leaves the set empty, so every
                                                                   ' file with lyrics is queued. Reaching the end of
                                                                   ' the stream without a terminator throws, and the
                                                                   ' outer Catch then ends the whole refresh.
                                                                   If (cacheReader.ReadInt32 = 1) Then
                                                                       While True
                                                                           Dim url = New Url(cacheReader.ReadString())
                                                                           If url.IsEmpty Then
                                                                               Exit While
                                                                           End If
                                                                           fileLyrics.Add(url)

                                                                           Dim lyricsInfo As MediaFile = Nothing
                                                                           ' Lyrics are kept in memory only when the setting
                                                                           ' asks for them at startup; otherwise the string is
                                                                           ' still read so the reader moves on to the next URL.
                                                                           If LoadLyricsOnStartup AndAlso FileManager.TryGetFile(url, lyricsInfo) Then
                                                                               lyricsInfo.SearchableLyrics = cacheReader.ReadString()
                                                                           Else
                                                                               cacheReader.ReadString()
                                                                           End If
                                                                       End While
                                                                   End If
                                                               End Using
                                                           End Using

                                                           For Each cachedFile In files
                                                               ' A file is queued only if its tags report lyrics,
                                                               ' it is not a podcast or a video, and the cache has
                                                               ' no entry for it. Example: of three files with
                                                               ' lyrics, where one is already cached and one is a
                                                               ' podcast, only the third is parsed.
                                                               If cachedFile.HasAnyLyrics AndAlso cachedFile.Category <> MediaCategory.Podcast AndAlso Not File.IsVideoFile(cachedFile.Url) AndAlso Not fileLyrics.Contains(cachedFile.Url) Then
                                                                   filesToParseLyricsFrom.Add(cachedFile.Url)
                                                               End If
                                                           Next
                                                       End If

                                                       Dim lyricsCacheFileUrl As Url = FileManager.LibraryCacheManager.Lyrics.CacheUrl
                                                       ' The new cache is written to a file of the same
                                                       ' name with a .lyricstmp extension and is swapped in
                                                       ' only at the end. A failure part way through
                                                       ' therefore leaves the existing cache file as it
                                                       ' was.
                                                       lyricsCacheFileUrl.FilenameExtension = ".lyricstmp"
                                                       If filesToParseLyricsFrom.Count = 0 Then
                                                           ' no lyrics to add - remove any leftover temporary cache file.
                                                           Win32.NativeIO.File.Delete(lyricsCacheFileUrl, True)
                                                       Else
                                                           Using cacheStream = Win32.NativeIO.File.OpenWriteStream(lyricsCacheFileUrl, FileMode.Create, FileAccess.Write, FileShare.None, 65536, False)
                                                               Using cacheWriter = New BinaryWriter(cacheStream)
                                                                   cacheStream.SetLength(FileManager.LibraryCacheManager.Lyrics.cacheSize)
                                                                   cacheWriter.Write(1)
                                                                   ' Existing entries are copied first. Any URL that
                                                                   ' FileManager.IsCached no longer reports is dropped,
                                                                   ' so files removed from the cache also leave the
                                                                   ' lyrics cache.
                                                                   If (cacheExists) Then
                                                                       Using oldCacheStream = Win32.NativeIO.File.OpenReadStream(FileManager.LibraryCacheManager.Lyrics.CacheUrl, FileShare.Read, FileOptions.SequentialScan, False)
                                                                           Using oldCacheReader = New BinaryReader(oldCacheStream)
                                                                               ' Skips the version value without checking it.
                                                                               oldCacheReader.ReadInt32()

                                                                               While True
                                                                                   Dim url = New Url(oldCacheReader.ReadString())
                                                                                   If url.IsEmpty Then
                                                                                       Exit While
                                                                                   End If

                                                                                   ' The lyrics string is read before the IsCached
                                                                                   ' check so the reader is positioned on the next URL
                                                                                   ' either way.
                                                                                   Dim lyrics = oldCacheReader.ReadString()
                                                                                   If FileManager.IsCached(url) Then
                                                                                       cacheWriter.Write(url.ToString)
                                                                                       cacheWriter.Write(lyrics)
                                                                                   End If
                                                                               End While
                                                                           End Using
                                                                       End Using
                                                                   End If

                                                                   For Each fileUrl In filesToParseLyricsFrom
                                                                       Dim libraryFile As MediaFile = Nothing
                                                                       ' Only files the manager still knows and that sit on
                                                                       ' mass storage are parsed; other queued URLs are
                                                                       ' skipped.
                                                                       If FileManager.TryGetFile(fileUrl, libraryFile) AndAlso libraryFile.Storage.StorageType = StorageType.MassStorage Then
                                                                           Dim lyricsString As String = Nothing
                                                                           Dim hasUnsync = False
                                                                           Dim hasSync = False
                                                                           ' Synchronised lyrics are read first, then
                                                                           ' unsynchronised lyrics. If both exist, the
                                                                           ' unsynchronised text is the one cached.
                                                                           ' Unsynchronised text that is itself in synchronised
                                                                           ' format counts as synchronised. Example: a file
                                                                           ' with a synchronised tag and a plain unsynchronised
                                                                           ' tag ends with hasSync True, hasUnsync True, and
                                                                           ' the plain text cached.
                                                                           Dim lyricsInfo = LyricsManager.GetSynchronisedLyrics(libraryFile, Nothing)
                                                                           If lyricsInfo IsNot Nothing Then
                                                                               hasSync = True
                                                                               lyricsString = lyricsInfo.Text
                                                                           End If
                                                                           lyricsInfo = LyricsManager.GetUnsynchronisedLyrics(libraryFile, Nothing)
                                                                           If lyricsInfo IsNot Nothing Then
                                                                               If MusicBee.Media.Lyrics.IsSynchronisedLyrics(lyricsInfo.Text) Then
                                                                                   hasSync = True
                                                                               Else
                                                                                   hasUnsync = True
                                                                               End If
                                                                               lyricsString = lyricsInfo.Text
                                                                           End If
                                                                           ' Called even when neither kind of lyrics was found,
                                                                           ' passing False for both.
                                                                           libraryFile.SetHasLyrics(hasUnsync, hasSync)
                                                                           If lyricsString IsNot Nothing AndAlso libraryFile.Category <> MediaCategory.Podcast Then
                                                                               cacheWriter.Write(CStr(fileUrl))
                                                                               cacheWriter.Write(lyricsString)
                                                                           End If
                                                                           If LoadLyricsOnStartup Then
                                                                               libraryFile.SearchableLyrics = lyricsString
                                                                           End If
                                                                       End If
                                                                   Next

                                                                   ' Empty string is the end marker that both readers
                                                                   ' stop on.
                                                                   cacheWriter.Write("")
                                                               End Using
                                                           End Using
                                                           ' Swaps the temporary file in over the live cache
                                                           ' file.
                                                           MassStorage.ReplaceFile(lyricsCacheFileUrl, CacheUrl, True)
                                                       End If
                                                   Catch
                                                   Finally
                                                       ' CacheLoaded is set here only when lyrics were
                                                       ' loaded at startup; otherwise LoadCache can still
                                                       ' run later to fill SearchableLyrics.
                                                       If LoadLyricsOnStartup Then
                                                           CacheLoaded = True
                                                       End If
                                                       cacheLoading = False
                                                   End Try
                                               End Sub)
                ' Runs as a background thread at the lowest priority, so it does not keep the
                ' process alive and other threads are scheduled ahead of it.
                lyricsThread.IsBackground = True
                lyricsThread.Priority = ThreadPriority.Lowest
                lyricsThread.Start()
            End Sub

            ''' <summary>
            ''' Reads the lyrics cache into each known file's SearchableLyrics. It returns at once
            ''' if lyrics are already loaded or a read is running. Entries with empty lyrics, or
            ''' with URLs the manager no longer knows, are skipped. Any failure, such as a missing
            ''' cache file, is swallowed, and CacheLoaded is still set in Finally so the attempt is
            ''' not repeated.
            ''' </summary>
            Public Shared Sub LoadCache()
                If CacheLoaded OrElse cacheLoading Then
                    Return
                End If

                Try
                    cacheLoading = True
                    Using cacheStream = Win32.NativeIO.File.OpenReadStream(CacheUrl, FileShare.Read, FileOptions.SequentialScan, False)
                        Using cacheReader = New BinaryReader(cacheStream)
                            FileManager.LibraryCacheManager.Lyrics.cacheSize = cacheStream.Length
                            If (cacheReader.ReadInt32 = 1) Then
                                While True
                                    Dim url = New Url(cacheReader.ReadString())
                                    If url.IsEmpty Then
                                        Exit While
                                    End If
                                    Dim lyrics = cacheReader.ReadString()
                                    If Not String.IsNullOrEmpty(lyrics) Then
                                        Dim libraryFile As MediaFile = Nothing
                                        If FileManager.TryGetFile(url, libraryFile) Then
                                            libraryFile.SearchableLyrics = lyrics
                                        End If
                                    End If
                                End While
                            End If
                        End Using
                    End Using
                Catch
                Finally
                    CacheLoaded = True
                    cacheLoading = False
                End Try
            End Sub

            ''' <summary>
            ''' Rewrites the lyrics cache from the current cached files. It does nothing unless at
            ''' least one file has its lyrics cached in its tags, and nothing while a read is in
            ''' progress. Failures are swallowed.
            ''' </summary>
            Public Shared Sub SaveCache()
                Try
                    Dim cachedFiles = cacheManager.GetCachedFiles()

                    Dim hasLyrics = False
                    For Each cachedFile In cachedFiles
                        If cachedFile.IsLyricsCached Then
                            hasLyrics = True
                            Exit For
                        End If
                    Next
                    If Not hasLyrics OrElse cacheLoading Then
                        Return
                    End If

                    ' need to preserve lyrics information for cached files shared with existing cache that have not been loaded.
                    FileManager.LibraryCacheManager.Lyrics.LoadCache()

                    ' The write sits in the Finally of an empty Try. An exception while writing
                    ' still reaches the outer Catch and is swallowed, which leaves IsDirty set.
                    Try
                    Finally
                        Using cacheStream = Win32.NativeIO.File.OpenWriteStream(CacheUrl, FileMode.Create, FileAccess.Write, FileShare.None, 65536, False)
                            Using cacheWriter = New BinaryWriter(cacheStream)
                                cacheStream.SetLength(FileManager.LibraryCacheManager.Lyrics.cacheSize)
                                cacheWriter.Write(1)
                                For Each cachedFile In cachedFiles
                                    ' don't cache lyrics for podcasts - parsing them from the stream and writing to the cache slows down initial playback.
                                    If cachedFile.Category <> MediaCategory.Podcast Then
                                        ' A file with lyrics in its tags writes its Lyrics tag, or
                                        ' its SynchronisedLyrics tag when Lyrics is empty. Any
                                        ' other file writes whatever SearchableLyrics holds,
                                        ' including text just loaded by LoadCache, and that
                                        ' in-memory copy is then cleared.
                                        If cachedFile.IsLyricsCached Then
                                            If cachedFile(TagCode.Lyrics).Length > 0 Then
                                                cacheWriter.Write(cachedFile.Url.ToString)
                                                cacheWriter.Write(cachedFile(TagCode.Lyrics))
                                            ElseIf cachedFile(TagCode.SynchronisedLyrics).Length > 0 Then
                                                cacheWriter.Write(cachedFile.Url.ToString)
                                                cacheWriter.Write(cachedFile(TagCode.SynchronisedLyrics))
                                            End If
                                        ElseIf cachedFile.SearchableLyrics.Length > 0 Then
                                            cacheWriter.Write(cachedFile.Url.ToString)
                                            cacheWriter.Write(cachedFile.SearchableLyrics)
                                            cachedFile.SearchableLyrics = ""
                                        End If
                                    End If
                                Next
                                cacheWriter.Write("")
                            End Using
                        End Using
                        IsDirty = False
                    End Try
                Catch
                End Try
            End Sub

#End Region

        End Class

#End Region

#End Region

#Region "Public Fields"

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Removes the file from the cache under cacheLock. Library statistics are marked dirty
        ''' only when the removed file was in the music library, and nothing is marked when the URL
        ''' was not cached.
        ''' </summary>
        Public Sub Remove(file As MediaFile)
            SyncLock cacheLock
                If Cache.Remove(file.Url) Then
                    SetDirty(True)
                    If file.IsInMusicLibrary Then
                        Library.Stats.IsDirty = True
                    End If
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Same as the MediaFile overload, but with no file to inspect, the library statistics are
        ''' marked dirty after every successful removal.
        ''' </summary>
        Public Sub Remove(url As Url)
            SyncLock cacheLock
                If Cache.Remove(url) Then
                    SetDirty(True)
                    Library.Stats.IsDirty = True
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Exports static copies of playlists. Radio playlists are skipped. Smart playlists export
        ''' whenever SaveStaticCopy is set, even when excludeStaticPlaylists is True. Other
        ''' playlists export only if SaveStaticCopy is set and the flag is False. A failing playlist
        ''' is logged and the loop moves on.
        ''' </summary>
        Public Sub ExportPlaylists(Optional ByVal excludeStaticPlaylists As Boolean = False)
            For Each playlist In Library.Playlists.GetPlaylists()
                Try
                    If TypeOf (playlist) Is RadioPlaylist Then
                        Continue For
                    ElseIf TypeOf (playlist) Is SmartPlaylist Then
                        If playlist.SaveStaticCopy Then
                            playlist.Export()
                        End If
                    ElseIf playlist.SaveStaticCopy AndAlso Not excludeStaticPlaylists Then
                        playlist.Export()
                    End If
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Reconciles the cache with the disk and returns whether anything changed. It enumerates
        ''' the monitored folders, then walks each cached file to set its status, rescan it or drop
        ''' it, and finally imports files on disk that no library holds. duplicatesCount and
        ''' updatedFileCount are added to, not reset, while addedFileCount is assigned. missingFiles
        ''' collects library files not found, minus any imported again in this run.
        ''' </summary>
        Public Function Refresh(ByRef addedFileCount As Integer, ByRef updatedFileCount As Integer, ByRef duplicatesCount As Integer, missingFiles As List(Of MediaFile)) As Boolean
            ' Library versions below 9 get a backup before anything is changed.
            If Library.VersionNumber < 9 Then
                cacheManager.SaveLibraryBackup()
            End If
            ' The cache counts as expired when it was last updated before the configured expiry
            ' time; expiry rescans every existing file and forces status checks.
            Dim cacheExpired As Boolean = (CacheLastUpdatedTime < MusicBee.Settings.EnvironmentSettings.CacheExpiryDateTime)
            ' Status checks also cover files outside monitored folders when status checking is on
            ' and no library refresh has completed, when the cache has expired, or when a rescan
            ' was requested.
            Dim forceUpdate As Boolean = (Library.Settings.FolderMonitor.CheckFileStatus AndAlso Not Library.LibraryRefreshCompleted) OrElse cacheExpired OrElse Library.ForceStatusRescan
            Dim monitoredFolders As FolderLocation() = FolderManager.Monitoring.MonitoredFolderPaths
            Dim importableFiles As New Dictionary(Of Url, DirectoryFileInfo)(UrlComparer.OrdinalIgnoreCase)
            Dim unimportableFiles As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
            Dim importableCueSheets As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
            ' Each monitored folder is enumerated recursively. The exclusion folders nested inside
            ' it are collected first, so each file is checked only against those. A folder that
            ' fails to enumerate is logged and the other folders still run.
            For i As Integer = 0 To monitoredFolders.Length - 1
                Try
                    Dim excludedFolders As New List(Of FolderLocation)
                    For Each excludedFolder In Library.Settings.FolderMonitor.MonitoredExcludeFolders
                        If monitoredFolders(i).IsParentOf(excludedFolder) Then
                            excludedFolders.Add(excludedFolder)
                        End If
                    Next
                    Dim excFolders As FolderLocation() = excludedFolders.ToArray
                    For Each folderFile In Win32.NativeIO.Directory.EnumerateFiles(monitoredFolders(i), Nothing, Win32.DirectorySearchOption.AllDirectories, True, True)
                        Dim fileUrl = folderFile.Url
                        Dim isExcluded As Boolean = False
                        For Each excludedFolder In excFolders
                            If excludedFolder.IsParentOf(fileUrl) Then
                                isExcluded = True
                                Exit For
                            End If
                        Next
                        If isExcluded Then
                            Continue For
                        End If
                        ' Audio files are importable. Video files are importable only when videos
                        ' are included; otherwise they are remembered as unimportable so their
                        ' cached entries are not reported missing. Cue sheets are kept for tagging
                        ' the added files later.
                        If File.IsAudioFile(fileUrl) Then
                            importableFiles(fileUrl) = folderFile
                        ElseIf File.IsVideoFile(fileUrl) Then
                            If Not Library.Settings.FolderMonitor.IncludeVideoFiles Then
                                unimportableFiles.Add(fileUrl)
                            Else
                                importableFiles(fileUrl) = folderFile
                            End If
                        ElseIf String.Compare(fileUrl.FilenameExtension, ".cue", StringComparison.OrdinalIgnoreCase) = 0 Then
                            importableCueSheets.Add(fileUrl)
                        End If
                    Next
                Catch ex As Exception
                    ErrorHandler.LogMessage(monitoredFolders(i) & ":" & ex.Message)
                End Try
            Next

            Dim cachedFiles As MediaFile() = GetCachedFiles()

            ' refresh the lyrics cache in the background.
            LibraryCacheManager.Lyrics.Refresh(cachedFiles)

            Dim isDirty = False
            Dim isLibraryDirty = False
            ' Drive readiness is looked up once here and passed to IsDriveReady for each file.
            Dim drivesReady = StorageManager.GetDrivesWithState(False)
            ' Folders outside the monitored folders that have already been listed, and the audio
            ' and video files found in them, so each such folder is enumerated at most once per
            ' refresh. Example: 200 cached tracks in one external album folder cost a single
            ' directory listing.
            Dim audioFiles = New HashSet(Of FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)
            Dim audioFileInfo = New Dictionary(Of Url, DirectoryFileInfo)(UrlComparer.OrdinalIgnoreCase)

            For i As Integer = 0 To cachedFiles.Length - 1
                Dim cachedFile = cachedFiles(i)
                If cachedFile.IsDuplicate Then
                    duplicatesCount += 1
                End If

                Dim url As Url = cachedFile.Url
                Try
                    Dim inMonitoredFolder As Boolean = False
                    Dim fileExists As Boolean = False
                    Dim fileInfo As DirectoryFileInfo = Nothing

                    For j As Integer = 0 To monitoredFolders.Length - 1
                        ' A file counts as monitored when its location starts with a monitored
                        ' folder's location. If the scan found it, it exists. If it is neither
                        ' found nor an excluded video, it is missing. An excluded video was seen
                        ' on disk, so it is taken as existing.
                        If url.Location.StartsWith(monitoredFolders(j).Location, StringComparison.OrdinalIgnoreCase) Then
                            inMonitoredFolder = True
                            fileExists = importableFiles.TryGetValue(url, fileInfo)
                            If fileExists OrElse Not unimportableFiles.Contains(url) Then
                                Exit For
                            Else
                                ' a video file.
                                fileExists = True
                                Exit For
                            End If
                        End If
                    Next

                    ' Monitored files and podcasts are always checked against the disk;
                    ' forceUpdate widens this to every cached file.
                    Dim mustRescan As Boolean = (forceUpdate OrElse inMonitoredFolder OrElse cachedFile.IsPodcast)
                    Dim podcastNotPlayed As Boolean = False
                    ' Disk checks apply only to local drive paths (second character ':') or UNC
                    ' paths starting with \\, and only for files that must be rescanned, belong to
                    ' a library or were last not accessible.
                    If (mustRescan OrElse cachedFile.IsInAnyLibrary OrElse cachedFile.Status = MediaFileStatus.NotAccessible) AndAlso (url.Location(1) = ":"c OrElse url.Location.StartsWith("\\", StringComparison.Ordinal)) Then
                        ' A drive that is not ready marks the file NotAccessible rather than
                        ' NotFound, so files on an unavailable drive are not reported missing.
                        If Not StorageManager.IsDriveReady(url, drivesReady) Then
                            ' drive not available.
                            If cachedFile.Status <> MediaFileStatus.NotAccessible Then
                                isDirty = True
                                cachedFile.SetStatus(MediaFileStatus.NotAccessible)
                            End If
                        ElseIf Not mustRescan Then
                            ' file has been found again - reset file status if necessary.
                            If cachedFile.Status = MediaFileStatus.NotAccessible Then
                                ' A file that was not accessible, whose drive is ready again and
                                ' which needs no rescan, goes back to Opened without any disk
                                ' lookup.
                                isDirty = True
                                cachedFile.SetStatus(MediaFileStatus.Opened)
                            End If
                        Else
                            ' use cached file directory lookups to speed up refresh.
                            If Not inMonitoredFolder Then
                                ' HashSet.Add returns False for a folder that has already been
                                ' listed, which skips the enumeration.
                                If audioFiles.Add(url.FolderPath) Then
                                    For Each filePath In Win32.NativeIO.Directory.EnumerateFiles(url.FolderPath, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, False, True)
                                        If File.IsAudioFile(filePath.Url) OrElse File.IsVideoFile(filePath.Url) Then
                                            audioFileInfo(filePath.Url) = filePath
                                        End If
                                    Next
                                End If
                                fileExists = audioFileInfo.TryGetValue(url, fileInfo)
                            End If
                            If Not fileExists Then
                                ' A podcast that is not on disk is dropped from the cache below.
                                ' Other files are marked NotFound only if not already so marked,
                                ' and only library files are added to missingFiles.
                                If cachedFile.IsPodcast Then
                                    podcastNotPlayed = True
                                ElseIf cachedFile.Status <> MediaFileStatus.NotFound Then
                                    isDirty = True
                                    If cachedFile.IsInAnyLibrary Then
                                        missingFiles.Add(cachedFile)
                                    End If
                                    cachedFile.SetStatus(MediaFileStatus.NotFound)
                                End If
                            Else
                                ' file has been found again - reset file status if necessary.
                                If cachedFile.IsMissing Then
                                    isDirty = True
                                    cachedFile.SetStatus(MediaFileStatus.Opened)
                                End If

                                ' check if file needs to be rescanned for tag changes.
                                If (cacheExpired OrElse (fileInfo IsNot Nothing AndAlso fileInfo.DateModified > cachedFile.DateModified)) AndAlso Not File.IsVideoFile(url) Then
                                    ' rescan file
                                    isDirty = True
                                    ' A rescan is triggered by cache expiry or by a newer
                                    ' modification time on disk, and never for video. Example: a
                                    ' cached DateModified of 10:00 against 10:05 on disk triggers
                                    ' a rescan; equal times do not.
                                    If cachedFile.IsInAnyLibrary Then
                                        isLibraryDirty = True
                                    End If
                                    ' Continue For skips the removal step below. The Finally still
                                    ' runs on that jump, and also when RescanFile throws; the
                                    ' exception then goes to the outer Catch and the update is not
                                    ' counted.
                                    Try
                                        RescanFile(cachedFile)
                                        updatedFileCount += 1
                                        Continue For
                                    Finally
                                        ' this will prevent double scanning of .cue files if two file paths are recorded under the one .cue file (due to disc merging)
                                        cachedFile.DateModified = fileInfo.DateModified
                                    End Try
                                End If
                            End If
                        End If
                    ElseIf cachedFile.IsPodcast Then
                        ' A podcast whose URL is neither a local nor a UNC path is dropped unless
                        ' the subscription manager knows it as an episode.
                        If Not SubscriptionManager.IsEpisode(url) Then
                            podcastNotPlayed = True
                        End If
                    ElseIf url.Scheme = UrlScheme.Web Then
                        ' Web links outside every library are dropped. Every web link is set to
                        ' Opened without being checked.
                        If Not cachedFile.IsInAnyLibrary Then
                            podcastNotPlayed = True
                        End If
                        cachedFile.Status = MediaFileStatus.Opened
                    End If

                    ' Removal happens under cacheLock, as in Remove, but SetDirty is passed False
                    ' here.
                    If podcastNotPlayed Then
                        SyncLock cacheLock
                            Cache.Remove(url)
                            SetDirty(False)
                        End SyncLock
                    End If
                Catch ex As Exception
                    ErrorHandler.LogMessage(url & ":refresh:" & ex.Message)
                End Try
            Next

            Dim addedFiles As New List(Of MediaFile)
            For Each importableFile In importableFiles.Values
                Dim url As Url = importableFile.Url
                Dim importedFile As MediaFile = GetFile(url)
                ' Files already in a library are skipped. A cached entry that belongs to no
                ' library is synchronised and reused rather than replaced.
                If Not importedFile Is Nothing AndAlso importedFile.IsInAnyLibrary Then
                    Continue For
                End If
                ' The small-file filter compares whole kilobytes (integer division by 1024) with
                ' the setting, and .asx files are exempt. Example: with a limit of 100, a
                ' 50,000-byte file (48 KB) is skipped, and so is a 102,400-byte file (exactly
                ' 100).
                If Library.Settings.FolderMonitor.IgnoreSmallFiles AndAlso importableFile.Length \ 1024 <= Library.Settings.FolderMonitor.IgnoreSmallFileSize AndAlso Not url.Location.EndsWith(".asx", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                If importedFile Is Nothing Then
                    importedFile = New MediaFile(url)
                Else
                    Synchronise(importedFile, True)
                End If

                ' DateModified is taken from the directory listing, so the next refresh sees no
                ' change until the file is written again. DateAdded uses UTC, and Category is
                ' reset to None.
                importedFile.FileSizeInBytes = importableFile.Length
                importedFile.DateAdded = DateTime.UtcNow
                importedFile.DateModified = importableFile.DateModified
                importedFile.Category = MediaCategory.None
                addedFiles.Add(importedFile)
            Next

            addedFileCount = addedFiles.Count
            If addedFileCount > 0 Then
                ' tag the files dynamically added from .cue sheets.
                RefreshExternalCueSheets(importableCueSheets, addedFiles)

                ' Adding any file marks both the cache and the library statistics dirty.
                isLibraryDirty = True
                isDirty = True
                FolderManager.Monitoring.AddNewFiles(addedFiles, False)
                ' Files reported missing that reappear among the added files under the same URL
                ' are removed from the list. Example: missing A and B, with A added again, leaves
                ' only B.
                If missingFiles.Count > 0 Then
                    Dim moved As New Dictionary(Of Url, MediaFile)(UrlComparer.OrdinalIgnoreCase)
                    For Each missingFile In missingFiles
                        moved(missingFile.Url) = missingFile
                    Next

                    For Each addedFile In addedFiles
                        moved.Remove(addedFile.Url)
                    Next
                    missingFiles.Clear()
                    missingFiles.AddRange(moved.Values)
                End If
            End If

            ' Library statistics are marked only when the cache itself changed and a library file
            ' was involved.
            If isDirty Then
                SetDirty(True)
                If isLibraryDirty Then
                    Library.Stats.IsDirty = True
                End If
            End If

            Return isDirty
        End Function

        ''' <summary>
        ''' Forwards to the lyrics cache loader, which returns at once if it has already run or is
        ''' running.
        ''' </summary>
        Public Sub LoadLyricsCache()
            LibraryCacheManager.Lyrics.LoadCache()
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Cache of media files for web links, held in its own FileCacheManager and stored as
    ''' WebCache.mbl under the resource cache root. It loads from disk on the first lookup or
    ''' update. Each entry's DateModified serves as its last-used time, and Flush trims the cache to
    ''' recent entries.
    ''' </summary>
    Public Class WebHistory

#Region "Nested Types"

#Region "Private Classes"

        ''' <summary>
        ''' Orders files newest first by DateModified: when value1 is later than value2, the
        ''' difference is negative and the result is -1. Example: value1 at 12:00 and value2 at
        ''' 11:00 gives -1, so value1 sorts ahead.
        ''' </summary>
        Private NotInheritable Class FileDateTimeComparer
            Inherits Comparer(Of MediaFile)

#Region "Public Methods"

            Public Overrides Function Compare(value1 As MediaFile, value2 As MediaFile) As Integer
                Dim compareValue As Integer
                Dim ticks As Long = (value2.DateModified.Ticks - value1.DateModified.Ticks)
                If ticks < 0 Then
                    compareValue = -1
                ElseIf ticks > 0 Then
                    compareValue = 1
                Else
                    compareValue = 0
                End If
                Return compareValue
            End Function

#End Region

        End Class

#End Region

#End Region

#Region "Private Fields"

        Private Shared cacheManager As New FileCacheManager(761)
        ''' <summary>
        ''' Time of the last completed playlist scan in Refresh. Flush keeps entries used less than
        ''' a day before it. While it is MinValue every difference is negative, so every entry is
        ''' kept.
        ''' </summary>
        Private Shared cacheLastRefreshed As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Empty until Initialise builds the path; IsCached, TryGetValue and UpdateCache treat the
        ''' empty value as "file not read yet".
        ''' </summary>
        Private Shared webCacheUrl As Url = Url.Empty

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Builds the path, then reads the existing file into the cache. Failures are swallowed.
        ''' Once the path has been built the file is not read again, even after a failed read; if
        ''' building the path fails, it stays empty and the next lookup tries again.
        ''' </summary>
        Private Shared Sub Initialise()
            Try
                webCacheUrl = FileLocation.BuildUrl(ResourceCacheManager.CacheRootFolder, "WebCache.mbl")
                If Win32.NativeIO.File.Exists(webCacheUrl) Then
                    Using cacheStream = Win32.NativeIO.File.OpenReadStream(webCacheUrl, FileShare.Read, FileOptions.SequentialScan, False)
                        cacheManager.ReadCache(cacheStream)
                    End Using
                End If
            Catch

            End Try
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Refreshes the web history from static playlists. Cached web links used in them have
        ''' DateModified set to now, which keeps them through the next Flush. Links not yet cached
        ''' are fetched and added. Smart and radio playlists are skipped, and a playlist whose links
        ''' fail to read is passed over silently.
        ''' </summary>
        Public Shared Sub Refresh()
            Dim cache As Dictionary(Of Url, MediaFile) = cacheManager.Cache
            Dim webReference As New List(Of Url)
            Try
                For Each playlist In Library.Playlists.GetPlaylists()
                    If TypeOf (playlist) Is SmartPlaylist OrElse TypeOf (playlist) Is RadioPlaylist Then
                        Continue For
                    End If
                    Try
                        For Each link In playlist.GetLinks()
                            If link.Scheme = UrlScheme.Web Then
                                Dim fileMI As MediaFile = Nothing
                                If cache.TryGetValue(link, fileMI) Then
                                    fileMI.DateModified = DateTime.UtcNow
                                Else
                                    webReference.Add(link)
                                End If
                            End If
                        Next
                    Catch

                    End Try
                Next
                ' Recorded only when the playlist walk finished without an outer error.
                cacheLastRefreshed = DateTime.UtcNow
            Catch

            End Try
            ' add the web links that are not cached yet.
            For Each url In webReference
                Try
                    ' The codec comes from the MIME type the server reports for the link; any
                    ' failure skips that link.
                    UpdateCache(FileManager.GetFile(url, File.GetCodecFromMimeType(MusicBee.Net.HttpSession.RequestMimeType(url, 2500))))
                Catch

                End Try
            Next
        End Sub

        ''' <summary>
        ''' Entries marked NotAccessible count as not cached.
        ''' </summary>
        Public Shared Function IsCached(url As Url) As Boolean
            If webCacheUrl.IsEmpty Then
                Initialise()
            End If
            Dim fileInfo As MediaFile = Nothing
            If cacheManager.Cache.TryGetValue(url, fileInfo) Then
                Return (fileInfo.Status <> MediaFileStatus.NotAccessible)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns a hit only for an accessible entry, and marks the returned file Opened. On a
        ''' miss the file argument is left unchanged.
        ''' </summary>
        Public Shared Function TryGetValue(url As Url, ByRef file As MediaFile) As Boolean
            If webCacheUrl.IsEmpty Then
                Initialise()
            End If
            Dim fileInfo As MediaFile = Nothing
            If cacheManager.Cache.TryGetValue(url, fileInfo) Then
                If fileInfo.Status = MediaFileStatus.NotAccessible Then
                    Return False
                End If
                file = fileInfo
                file.Status = MediaFileStatus.Opened
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Stamping DateModified with the current time makes the entry the newest in Flush's
        ''' ordering; any existing entry for the same URL is replaced.
        ''' </summary>
        Public Shared Sub UpdateCache(file As MediaFile)
            If webCacheUrl.IsEmpty Then
                Initialise()
            End If
            file.DateModified = DateTime.UtcNow
            cacheManager.Cache(file.Url) = file
            cacheManager.SetDirty(False)
        End Sub

        ''' <summary>
        ''' Does nothing unless the cache is dirty. Entries are sorted newest first and the cache is
        ''' rebuilt from them, keeping the first 511 plus any others used less than a day before
        ''' cacheLastRefreshed.
        ''' </summary>
        Public Shared Sub Flush()
            If Not cacheManager.IsDirty Then
                Return
            End If

            Dim cache As Dictionary(Of Url, MediaFile) = cacheManager.Cache
            Dim cachedFiles As New List(Of MediaFile)(cache.Values)
            cachedFiles.Sort(New FileDateTimeComparer())
            cache.Clear()
            Dim i As Integer = 0
            For Each cachedFile In cachedFiles
                i += 1
                ' cache the most recently used items and any others used within the last day.
                If i < 512 OrElse ((cacheLastRefreshed.Ticks - cachedFile.DateModified.Ticks) \ 864000000000L < 1) Then
                    cache.Add(cachedFile.Url, cachedFile)
                End If
            Next
            ' A new file is preallocated to 512000 bytes; an existing file is opened without
            ' truncation and rewritten in place.
            If Not Win32.NativeIO.File.Exists(webCacheUrl) Then
                Using cacheStream = Win32.NativeIO.File.OpenWriteStream(webCacheUrl, FileMode.Create, FileAccess.Write, FileShare.None, 65536, False)
                    cacheStream.SetLength(512000)
                    cacheManager.RewriteCache(cacheStream)
                End Using
            Else
                Using cacheStream = Win32.NativeIO.File.OpenWriteStream(webCacheUrl, FileMode.Open, FileAccess.Write, FileShare.None, 65536, False)
                    cacheManager.RewriteCache(cacheStream)
                End Using
            End If
        End Sub

#End Region

    End Class

    Partial Public Class DeviceCache

#Region "Private Fields"

        ''' <summary>
        ''' Instance fields, so each DeviceCache holds its own cache file location and manager,
        ''' unlike WebHistory's shared fields.
        ''' </summary>
        Private cacheFileUrl As Url
        Private cacheManager As DeviceCacheManager

#End Region

    End Class

#End Region

#End Region

End Class
End Namespace
