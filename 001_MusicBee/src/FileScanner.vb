' Turns folders, file lists, playlists and cue sheets into library tracks. Most paths end up in
' ScanFilesCore, which loads or refreshes each track, links images and PDFs found beside it, and
' returns a TrackSelection2. ScanPath and SyncFolders walk the file system first and pass a sorted
' image list, so ScanFilesCore can binary-search images per folder. ScanFiles and ImportFiles pass
' no image list, so ScanFilesCore lists each folder itself. SyncFolders also checks every rooted
' library track against its walk, then handles the tracks it added: podcast detection, duplicate
' flags and moves. ScanFilesCore runs a one-shot timer that reports a stuck file through
' ScanContext.
Imports MusicBee.Media
Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' Contains the logic behind adding to the library, both for single files (one by one)
''' and when scanning full folders.
''' </summary>
Friend NotInheritable Class ScanService

    ''' <summary>
    ''' Searched by ScanFilesCore for a URL that TrackLibrary does not hold, before a new MediaFile
    ''' is opened. It may be Nothing, in which case that search is skipped. Matching is by Path
    ''' equality and the first match wins.
    ''' </summary>
    Public Shared PendingTracks As List(Of MediaFile)

    ''' <summary>
    ''' Has two modes, chosen by the PathsOnly flag. With the flag, it returns TrackLibrary tracks
    ''' for the matching files without loading or linking anything. Without it, it collects files
    ''' and hands them to ScanFilesCore, marking for rescan those whose file time is later than the
    ''' library's DateModified.
    ''' </summary>
    Public Shared Function ScanPath(ByVal folder As FolderPath, ByVal options As FileServices.SearchOption, ByVal callback As ImportProgressCallback) As TrackSelection2
        If (options And FileServices.SearchOption.PathsOnly) = FileServices.SearchOption.PathsOnly Then
            Dim tracks As New List(Of MediaFile)()
            ' Only the DepthMask bits of options reach the search. Each file passing gfa is
            ' fetched with TrackLibrary.GetTrack, with no modification check.
            For Each file As FilePath2 In FileServices.FileServices.FileSearch.yrh(folder, "*.*", options And FileServices.SearchOption.DepthMask, False)
                If Not TagReader.gfa(file) Then
                    Continue For
                End If

                tracks.Add(TrackLibrary.GetTrack(file))
            Next

            Return New TrackSelection2() With { _
                .Tracks = tracks _
            }
        Else
            ' Uses PathComparer2, the same comparer the other path sets here use, so
            ' ScanFilesCore's Contains checks match paths in the same way.
            Dim modifiedFiles As New HashSet(Of FilePath2)(PathComparer2.Instance)
            Dim audioFiles As New List(Of FilePath2)()
            Dim imageFiles As New List(Of FilePath2)()
            Dim existing As MediaFile = Nothing
            ' When options is exactly TopOnly, folder artwork scanning is on and the folder is not
            ' root-like, the walk widens to OneLevel so images in direct subfolders are found. The
            ' test below then keeps only the gfa files that sit directly in folder.
            For Each snapshot As FileSnapshot In FileServices.FileServices.FileSearch.yri(folder, "*.*", If(options = FileServices.SearchOption.TopOnly AndAlso TagSettings.ArtworkSettings.ScanFolders AndAlso Not folder.IsRootLike(), FileServices.SearchOption.OneLevel, options) And FileServices.SearchOption.DepthMask, True)
                Dim file As FilePath2 = snapshot.Location
                If TagReader.gfa(file) Then
                    If options <> FileServices.SearchOption.TopOnly OrElse file.GetDirectory() = folder Then
                        audioFiles.Add(file)
                        ' existing is reused as the TryGetTrack target on every pass. A file
                        ' counts as modified only if it is already in the library and its snapshot
                        ' time is strictly later.
                        If TrackLibrary.TryGetTrack(file, existing) AndAlso snapshot.ModifiedTime > existing.DateModified Then
                            modifiedFiles.Add(file)
                        End If
                    End If
                ElseIf TagReader.gez(file) Then
                    imageFiles.Add(file)
                End If
            Next
            ' ScanFilesCore binary-searches imageFiles with PathComparer2, so the list must be
            ' sorted with that same comparer.
            ParallelSort.SortList(imageFiles, PathComparer2.Instance)
            Return ScanFilesCore(audioFiles, imageFiles, False, ScanReason.None, modifiedFiles, callback)
        End If
    End Function

    ''' <summary>
    ''' Expands a mixed input list into file paths. URLs and gfa files are kept as given, playlists
    ''' and .cue files are replaced by the paths they list, and folders are walked recursively. The
    ''' folder test runs first only for a single input; with several inputs it is the last resort,
    ''' after the other tests fail.
    ''' </summary>
    Public Shared Function ScanFiles(ByVal files As IList(Of FilePath2), ByVal expandCueSheets As Boolean, ByVal callback As ImportProgressCallback) As TrackSelection2
        Dim result As New List(Of FilePath2)(files.Count)
        Dim reason As ScanReason = ScanReason.None
        For Each file As FilePath2 In files
            Dim isFolder As Boolean = False
            ' resolved is used only for the gfa test; result always stores the original file.
            Dim resolved As FilePath2 = DragDropUtil.alnu(file)
            If file.GetPathKind() = FileKind2.Url Then

                result.Add(file)

            ElseIf files.Count = 1 AndAlso FileServices.FileServices.FileSearch.yqw(CType(file, FolderPath)) Then

                ' With one input the folder check comes before the type tests, so an existing
                ' folder is walked whatever its name looks like.
                isFolder = True

            ElseIf TagReader.gfa(resolved) Then

                result.Add(file)

            ElseIf TagReader.gfk(file) Then
                ' is playlist

                Try
                    ' A playlist that fails to load is logged and skipped, and the remaining
                    ' inputs are still processed.
                    Dim playlist As PlaylistFile = PlaylistFile.Create(file)
                    result.AddRange(playlist.GetTrackPaths())
                Catch ex As Exception
                    ErrorLog.LogWithTimestamp("load playlist failed: " & ex.Message & Environment.NewLine & file)
                End Try

            ElseIf String.Compare(file.GetExtension(), ".cue", StringComparison.OrdinalIgnoreCase) = 0 Then

                ' A .cue input contributes the source files from CueSheetCache.ListCueSourceFiles
                ' instead of the sheet itself.
                result.AddRange(CueSheetCache.ListCueSourceFiles(file))

            ElseIf files.Count > 1 Then

                isFolder = FileServices.FileServices.FileSearch.yqw(CType(file, FolderPath))

            End If

            ' The callback gets index -1 and zero counts when a folder walk begins, unlike the
            ' per-file calls made in ScanFilesCore.
            If isFolder Then
                If callback IsNot Nothing Then
                    callback(file, -1, 0, 0)
                End If
                ' The pattern here is Nothing, unlike the "*.*" used by the other searches.
                For Each snapshot As FileSnapshot In FileServices.FileServices.FileSearch.yri(CType(file, FolderPath), Nothing, FileServices.SearchOption.Recursive, True)
                    If TagReader.gfa(snapshot.Location) Then
                        result.Add(snapshot.Location)
                    ElseIf String.Compare(snapshot.Location.GetExtension(), ".cue", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(snapshot.Location.GetExtension(), ".pdf", StringComparison.OrdinalIgnoreCase) = 0 Then
                        ' Any .cue or .pdf inside a walked folder switches the whole call to
                        ' FolderContents. ScanFilesCore then sends files already in the library
                        ' through the folder-linking branch as well, without rescanning them.
                        reason = ScanReason.FolderContents
                    End If
                Next
            End If
        Next
        ' No image list is passed, so ScanFilesCore lists each track folder from disk.
        ' expandCueSheets passes straight through.
        Return ScanFilesCore(result, Nothing, expandCueSheets, reason, Nothing, callback)
    End Function

    ''' <summary>
    ''' Runs the full ScanFiles path on a one-element array, so a folder path is walked and the
    ''' first track found is returned. Returns Nothing when no track was loaded.
    ''' </summary>
    Public Shared Function GetTrackForFile(ByVal file As FilePath2) As MediaFile
        Return CType(ScanFiles(New FilePath2() {file}, False, Nothing).Tracks, IEnumerable(Of MediaFile)).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Walks each root recursively and queues new files for loading. It then checks every rooted
    ''' library track: unreachable drives mark Opened tracks NotAccessible, missing files become
    ''' NotFound (or are deleted when the track lacks HasAudioCategory), tracks whose time differs
    ''' are rescanned, and reappearing missing tracks are reopened. After ScanFilesCore runs, only
    ''' tracks added by this walk go on to podcast, duplicate and move handling.
    ''' </summary>
    Public Shared Function SyncFolders(ByVal folders As FolderPath(), ByVal excludedFolders As List(Of FolderPath), ByVal excludedExtensions As String(), ByVal includeVideo As Boolean, ByVal importPlaylists As Boolean, ByVal checkAllTracks As Boolean, ByVal destination As DestinationKind, ByVal moveOption As Boolean, ByVal checkDuplicates As Boolean, ByVal reason As ScanReason, ByVal callback As ImportProgressCallback) As TrackSelection2
        Dim filesToScan As New List(Of FilePath2)()
        Dim imageFiles As New List(Of FilePath2)()
        Dim playlistFiles As New List(Of FilePath2)()
        Dim changedFiles As New HashSet(Of FilePath2)(PathComparer2.Instance)

        ' An empty array becomes Nothing, which skips the extension filter. Otherwise the caller's
        ' array is sorted in place, case-insensitively, because Array.BinarySearch below needs
        ' that order.
        If excludedExtensions Is Nothing OrElse excludedExtensions.Length = 0 Then
            excludedExtensions = Nothing
        Else
            Array.Sort(excludedExtensions, StringComparer.OrdinalIgnoreCase)
        End If

        ' Maps each seen path to its file time. A library track whose path is absent from this map
        ' is treated as missing, so every walked path a track could match must be recorded here.
        Dim fileTimes As New Dictionary(Of FilePath2, Date)(4049, PathComparer2.Instance)
        ' Holds the directories already listed, so a track folder outside the walk is listed at
        ' most once during the track check.
        Dim scannedFolders As New HashSet(Of FolderPath)(1103, PathComparer.sql)
        Dim movedCount As Integer = 0
        Dim changedCount As Integer = 0
        Dim updatedCount As Integer = 0
        Dim duplicateCount As Integer = 0
        Dim skippedCount As Integer = 0
        Dim playlistCount As Integer = 0
        Dim addedFiles As New List(Of FilePath2)
        Dim missingTracks As New List(Of MediaFile)

        For Each folder As FolderPath In folders
            ' Keeps only the excluded folders that lie inside the current root, so the per-file
            ' exclusion test stays short.
            Dim excluded As New List(Of FolderPath)

            If excludedFolders IsNot Nothing Then

                For Each excludedFolder As FolderPath In excludedFolders

                    If folder.IsUnderPathString(CType(excludedFolder, FilePath2)) Then
                        excluded.Add(excludedFolder)
                    End If

                Next

            End If

            Dim excludedArray As FolderPath() = excluded.ToArray()

            For Each snapshot As FileSnapshot In FileServices.FileServices.FileSearch.yri(folder, "*.*", FileServices.SearchOption.Recursive, True)

                Dim file As FilePath2 = snapshot.Location

                Dim isExcluded As Boolean = False
                For Each excludedFolder As FolderPath In excludedArray
                    ' A file under any kept excluded folder is ignored entirely: it is not queued,
                    ' not timed, and its directory is not recorded.
                    If excludedFolder.IsUnderPathString(file) Then
                        isExcluded = True
                        Exit For
                    End If
                Next

                If isExcluded Then
                    Continue For
                End If

                scannedFolders.Add(file.GetDirectory())
                ' Files passing AppState.hsr are queued only when a reason is given. Their time is
                ' always recorded, so their tracks are not marked NotFound.
                If AppState.hsr(file) Then

                    If reason <> ScanReason.None Then
                        filesToScan.Add(file)
                    End If

                    fileTimes(file) = snapshot.ModifiedTime
                ElseIf TagReader.gfb(file) OrElse (includeVideo AndAlso TagReader.gfi(file)) Then

                    ' When wh.hwl is set, a file is kept only if it ends in .asx or its Size,
                    ' integer-divided by 1024, reaches wh.hwm. For example, a Size of 2047 counts
                    ' as 1. Its time is recorded either way.
                    If Not AppState.ServiceHub.wh.hwl OrElse file.GetRaw().EndsWith(".asx", StringComparison.OrdinalIgnoreCase) OrElse (snapshot.Size \ 1024L >= AppState.ServiceHub.wh.hwm) Then

                        ' Files already in TrackLibrary are not added here; if they changed, the
                        ' later timestamp comparison queues them.
                        If (excludedExtensions Is Nothing OrElse Array.BinarySearch(excludedExtensions, file.GetExtension(), StringComparer.OrdinalIgnoreCase) < 0) AndAlso Not TrackLibrary.IsAvailable(file) Then

                            filesToScan.Add(file)
                            addedFiles.Add(file)

                        End If

                    End If

                    fileTimes(file) = snapshot.ModifiedTime

                ElseIf TagReader.gfk(file) Then

                    ' A playlist is skipped when importPlaylists is off, when it lies under
                    ' AppHost.hxn, when hzh accepts its name, or when gfl or gfm accepts it.
                    If importPlaylists AndAlso Not (AppState.AppHost.hxn.IsUnderPathString(file) OrElse AppState.AppHost.hzh(file.GetNameWithoutExtension()) OrElse TagReader.gfl(file) OrElse TagReader.gfm(file)) Then

                        playlistFiles.Add(file)

                    End If

                ElseIf TagReader.gez(file) Then

                    imageFiles.Add(file)

                End If
            Next

        Next

        ' The track check runs over an array taken once from the library, while tracks in it are
        ' saved or deleted.
        Dim allTracks As MediaFile() = TrackLibrary.GetAllTracks()

        ' Drive readiness is read once here and reused for every IsPathReachable call below.
        Dim driveReadiness As Dictionary(Of String, Boolean) = DeviceRegistry.GetDriveReadiness()

        Dim deletedTracks As New List(Of MediaFile)

        For Each track As MediaFile In allTracks

            Dim file As FilePath2 = track.Path

            If file.GetPathKind() = FileKind2.Url Then

                ' URL podcast tracks whose episode URL SubscriptionManager no longer holds are
                ' disconnected. Other URL tracks are left alone and not saved.
                If track.IsPodcast() AndAlso Not SubscriptionManager.ContainsEpisodeUrl(file) Then
                    TrackLibrary.DisconnectTrack(file)
                End If

            ElseIf file.IsRooted() Then

                Dim trackFolder As FolderPath = file.GetDirectory()
                Dim changed As Boolean = False

                ' On an unreachable drive, only Opened tracks change, to NotAccessible. The
                ' NotFound logic is skipped, so tracks on such a drive are never marked missing by
                ' this pass.
                If Not DeviceRegistry.IsPathReachable(file, driveReadiness) Then

                    If track.LoadState = LoadState.Opened Then
                        changed = True
                        track.SetLoadState(LoadState.NotAccessible)
                    End If

                Else

                    Dim inScannedFolder As Boolean = True

                    ' Without checkAllTracks, only tracks inside a scanned root, and not inside
                    ' one of that root's excluded folders, are compared with fileTimes. A track
                    ' outside them that was NotAccessible is set back to Opened, since its drive
                    ' is reachable again.
                    If Not checkAllTracks Then

                        inScannedFolder = False
                        For Each folder As FolderPath In folders
                            If folder.IsUnderPathString(file) Then
                                inScannedFolder = True
                                If excludedFolders IsNot Nothing Then
                                    For Each excludedFolder As FolderPath In excludedFolders
                                        If folder.IsUnderPathString(CType(excludedFolder, FilePath2)) AndAlso excludedFolder.IsUnderPathString(file) Then
                                            inScannedFolder = False
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' When one root's exclusion hides the file, the loop goes on, so
                                ' another root that contains the file can still claim it.
                                If inScannedFolder Then Exit For
                            End If
                        Next

                        If Not inScannedFolder AndAlso track.LoadState = LoadState.NotAccessible Then
                            changed = True
                            track.SetLoadState(LoadState.Opened)
                        End If

                    ElseIf scannedFolders.Add(trackFolder) Then

                        ' With checkAllTracks, a track folder outside the walk is listed once,
                        ' since Add returns False for folders already seen. The listing records
                        ' file times and collects images. It uses OneLevel when folder artwork
                        ' scanning is on and the folder is not root-like.
                        For Each snapshot As FileSnapshot In FileServices.FileServices.FileSearch.yri(trackFolder, "*.*", If(Not TagSettings.ArtworkSettings.ScanFolders OrElse trackFolder.IsRootLike(), FileServices.SearchOption.TopOnly, FileServices.SearchOption.OneLevel), True)

                            If TagReader.gez(snapshot.Location) Then

                                imageFiles.Add(snapshot.Location)

                            Else

                                fileTimes(snapshot.Location) = snapshot.ModifiedTime

                            End If

                        Next

                    End If

                    If inScannedFolder Then
                        Dim modified As Date = Nothing
                        ' No recorded time means the file was not seen. A track with
                        ' HasAudioCategory is listed as missing, but only when it is not already
                        ' NotFound. Any other track goes to deletedTracks. Both kinds end
                        ' NotFound.
                        If Not fileTimes.TryGetValue(file, modified) Then

                            If track.HasAudioCategory() Then

                                If track.LoadState <> LoadState.NotFound Then
                                    changed = True
                                    missingTracks.Add(track)
                                End If

                            Else
                                deletedTracks.Add(track)
                            End If

                            track.SetLoadState(LoadState.NotFound)

                        ElseIf track.DateModified <> modified Then

                            ' Any time difference, earlier or later, triggers a rescan through
                            ' changedFiles. That save happens inside ScanFilesCore, not in this
                            ' loop.
                            changedCount += 1

                            filesToScan.Add(file)
                            changedFiles.Add(file)

                        ElseIf track.IsMissing() Then

                            ' A file that is present with an unchanged time but flagged missing is
                            ' reopened.
                            changed = True
                            track.SetLoadState(LoadState.Opened)

                        End If
                    End If

                End If

                ' updatedCount counts the state-only saves made here, separately from
                ' changedCount.
                If changed Then
                    TrackLibrary.SaveMetadata(track)
                    updatedCount += 1
                End If

            End If

        Next

        If deletedTracks.Count > 0 Then
            TrackLibrary.DeleteTracks(deletedTracks)
        End If

        ' Images from the walk and from the extra folder listings are sorted once here, for
        ' ScanFilesCore's binary search.
        ParallelSort.SortList(imageFiles, PathComparer2.Instance)

        Dim result As TrackSelection2 = ScanFilesCore(filesToScan, imageFiles, False, reason, changedFiles, callback)

        Dim newTracks As New List(Of MediaFile)

        ' Only tracks whose paths this walk added count as new. Changed files and hsr files
        ' returned by ScanFilesCore are dropped here.
        Dim addedSet As HashSet(Of FilePath2) = New HashSet(Of FilePath2)(addedFiles)

        For Each track As MediaFile In result.Tracks

            If Not addedSet.Contains(track.Path) Then
                Continue For
            End If

            newTracks.Add(track)

        Next

        ' Callers receive counts, entries and SelectedTracks, not the loaded track list.
        result.Tracks = Nothing

        If playlistFiles.Count > 0 Then

            ' Loads the tracks the playlists reference before each playlist goes to AppHost.hzb. A
            ' playlist that fails is logged and does not stop the others.
            ScanFiles(playlistFiles, False, Nothing)

            For Each playlist As FilePath2 In playlistFiles

                Try
                    AppState.AppHost.hzb(PlaylistFile.Create(playlist), Nothing)
                    playlistCount += 1
                Catch ex As Exception
                    ErrorLog.LogWithTimestamp("add playlist failed: " & ex.Message & Environment.NewLine & playlist)
                End Try

            Next

        End If

        If newTracks.Count > 0 Then

            Dim feeds As List(Of PodcastFeed) = SubscriptionManager.GetSubscriptionsSnapshot()

            If feeds.Count > 0 Then

                ' The podcast folders are LibraryService.hvs plus each feed's non-empty FeedKind
                ' folder that is not already under hvs.
                Dim podcastFolders As New List(Of FolderPath) From {AppState.ServiceHub.LibraryService.hvs}

                For Each feed As PodcastFeed In feeds

                    If feed.FeedKind.IsEmpty() OrElse feed.FeedKind.IsUnder(AppState.ServiceHub.LibraryService.hvs) Then
                        Continue For
                    End If

                    podcastFolders.Add(feed.FeedKind)

                Next

                Dim podcastFolderArray As FolderPath() = podcastFolders.ToArray()

                For Each track As MediaFile In newTracks

                    ' Tracks already flagged as duplicates are not checked for podcasts.
                    If track.IsDuplicate() Then
                        Continue For
                    End If

                    Dim isPodcast As Boolean = False

                    ' A track is a podcast if it has the PodcastFlag tag or lies under any podcast
                    ' folder. Each such track adds one to IndexSix and changedCount and is
                    ' registered with SubscriptionManager.
                    If track.HasTagValue(TagCode.PodcastFlag) Then
                        isPodcast = True
                    Else
                        For Each podcastFolder As FolderPath In podcastFolderArray

                            If podcastFolder.IsUnderPathString(track.Path) Then
                                isPodcast = True
                                Exit For
                            End If

                        Next
                    End If

                    If isPodcast Then
                        result.IndexSix += 1
                        changedCount += 1
                        SubscriptionManager.AddOrUpdateEpisode(track, Nothing)
                    End If

                Next

            End If

            If checkDuplicates Then
                ' The flags from AppState.hsp are matched to newTracks by index. A Nothing result
                ' leaves all flags untouched.
                Dim duplicateFlags As Boolean() = AppState.hsp(newTracks.ToArray())
                If duplicateFlags IsNot Nothing Then

                    For i As Integer = 0 To newTracks.Count - 1

                        If duplicateFlags(i) Then

                            duplicateCount += 1
                            newTracks(i).SetDuplicate(True)
                        End If
                    Next
                End If
            End If

            ' A Library destination maps to MediaKind.None, and any other destination to Inbox.
            ' The returned LayoutInfo supplies the moved count (Right), the skipped count (Top)
            ' and entries appended to result.Entries.
            Dim moveResult As LayoutInfo = TrackLibrary.MoveTracks(newTracks, If(destination = DestinationKind.Library, MediaKind.None, MediaKind.Inbox), False, moveOption)
            movedCount = moveResult.Right
            skippedCount = moveResult.Top
            result.Entries.AddRange(moveResult.Items)

        End If

        ' For example, 10 new tracks with 2 skipped by the move give IndexOne 8. With no new
        ' tracks, skippedCount stays 0 and IndexOne is 0.
        result.IndexOne = newTracks.Count - skippedCount
        result.IndexTwo = changedCount
        result.ahul = updatedCount
        result.IndexSeven = movedCount
        result.IndexFour = duplicateCount
        ' SelectedTracks carries the tracks newly marked missing in this run.
        result.SelectedTracks = missingTracks
        result.ahun = playlistCount

        Return result

    End Function

    ''' <summary>
    ''' Loads the given paths directly, without ScanFiles' expansion of folders, playlists or cue
    ''' sheets.
    ''' </summary>
    Public Shared Function ImportFiles(ByVal files As IList(Of FilePath2), ByVal reason As ScanReason, ByVal callback As ImportProgressCallback) As TrackSelection2

        Return ScanFilesCore(files, Nothing, False, reason, Nothing, callback)

    End Function

    ''' <summary>
    ''' Converts the tracks to paths with DragDropUtil.alnr and discards the resulting selection.
    ''' </summary>
    Public Shared Sub ImportFiles(ByVal tracks As IList(Of MediaFile), ByVal reason As ScanReason, ByVal callback As ImportProgressCallback)

        ScanFilesCore(DragDropUtil.alnr(tracks), Nothing, False, reason, Nothing, callback)

    End Sub

    ''' <summary>
    ''' Loads each path into a MediaFile in one of three ways: opening it, taking it from the
    ''' library, or rescanning it, depending on reason and changedFiles. New and forced files also
    ''' get linked to images and PDFs in their folder. That folder work runs once per folder and is
    ''' cached by folder. Changed tracks are saved as they go. Finally flushes the library and loads
    ''' collected cue sheets, and cue-backed tracks are expanded afterwards when requested.
    ''' </summary>
    Private Shared Function ScanFilesCore(ByVal files As IList(Of FilePath2), ByVal imageFiles As List(Of FilePath2), ByVal expandCueSheets As Boolean, ByVal reason As ScanReason, ByVal changedFiles As HashSet(Of FilePath2), ByVal callback As ImportProgressCallback) As TrackSelection2
        ' Holds the current file and action for the timer callback. CurrentAction is set before
        ' each step that may be slow.
        Dim context As New ScanContext(Nothing)
        Dim folderImages As New List(Of FilePath2)()
        Dim artworkByFolder As New Dictionary(Of FolderPath, FilePath2())(1103, PathComparer.sql)
        Dim pdfFiles As New List(Of FilePath2)()
        Dim pdfByFolder As New Dictionary(Of FolderPath, FilePath2())(1103, PathComparer.sql)
        Dim cueSheets As New List(Of CueSheet)()
        Dim checkedFolders As New HashSet(Of FolderPath)(1103, PathComparer.sql)
        Dim errors As New List(Of FileOperationError)
        Dim tracks As New List(Of MediaFile)(files.Count)
        Dim libraryChanged As Boolean = False
        Dim newCount As Integer = 0
        Dim cueIndexes As New List(Of Integer)()
        Dim index As Integer = 0
        ' This constructor leaves the due time infinite, so the timer stays idle until Change arms
        ' it.
        Dim scanTimer As New Threading.Timer(AddressOf context.OnScanTimeout)

        Try
            For Each file As FilePath2 In files

                index += 1
                context.CurrentFile = file
                context.CurrentAction = Nothing
                Dim track As MediaFile = Nothing
                Dim cueChanged As Boolean = False
                Dim changed As Boolean = False

                ' Re-armed for each file as a one-shot 60-second watchdog. A file that takes
                ' longer is logged and reported as a frozen scan, but the scan itself is not
                ' interrupted.
                scanTimer.Change(60000, Timeout.Infinite)
                Try
                    Dim cueIndex As Integer
                    ' cueIndex -1 marks a plain file; any other value is passed with the track of
                    ' resolved to CueSheetCache.GetCueTrackFile.
                    Dim resolved As FilePath2 = DragDropUtil.alnu(file, cueIndex)
                    Dim inLibrary As Boolean = TrackLibrary.IsAvailable(resolved)

                    ' newCount counts only plain files not yet in the library and is reported in
                    ' every callback. For example, if one earlier file was new and the third of
                    ' five is also new, the callback gets (resolved, 3, 5, 2).
                    If cueIndex = -1 AndAlso Not inLibrary Then
                        newCount += 1
                    End If

                    If callback IsNot Nothing Then
                        callback(resolved, index, files.Count, newCount)
                    End If

                    If file.GetPathKind() = FileKind2.Url Then

                        ' A URL is taken from the library, then from PendingTracks, and only
                        ' otherwise opened fresh and marked changed.
                        If Not TrackLibrary.TryGetTrack(file, track) Then
                            If PendingTracks IsNot Nothing Then
                                For i As Integer = 0 To PendingTracks.Count - 1
                                    If PendingTracks(i).Path = file Then
                                        track = PendingTracks(i)
                                        Exit For
                                    End If
                                Next
                            End If
                            If track Is Nothing Then
                                changed = True
                                track = MediaFile.OpenFile(file)
                            End If

                        End If

                    ElseIf file.IsRooted() Then

                        If cueIndex <> -1 Then
                            track = CueSheetCache.GetCueTrackFile(TrackLibrary.GetTrack(resolved), cueIndex)
                        ElseIf inLibrary AndAlso reason <> ScanReason.FullRescan AndAlso reason <> ScanReason.FolderContents Then

                            ' Known files, under reasons other than FullRescan and FolderContents,
                            ' skip folder linking. They are rescanned only when in changedFiles,
                            ' when reason is Rescan, or when reason is CheckModified and
                            ' FileService.ypz gives a time different from DateModified.
                            track = TrackLibrary.GetTrack(file)

                            If (changedFiles IsNot Nothing AndAlso changedFiles.Contains(file)) OrElse (reason = ScanReason.Rescan OrElse (reason = ScanReason.CheckModified AndAlso Date.Compare(FileServices.FileServices.FileService.ypz(file), track.DateModified) <> 0)) Then
                                context.CurrentAction = "rescan file"
                                RefreshTrack(track)
                                changed = True
                            End If

                        Else

                            ' Takes new files, plus known files under FullRescan or
                            ' FolderContents.
                            context.CurrentAction = "load file"
                            track = TrackLibrary.GetTrack(file)

                            If Not inLibrary Then

                                ' A new file still NotLoaded is reported as corrupted, but it is
                                ' still returned and saved.
                                If track.LoadState = LoadState.NotLoaded Then
                                    errors.Add(New FileOperationError(FileOperationKind.Read, resolved, "file is corrupted"))
                                End If
                                changed = True

                            End If

                            Dim folder As FolderPath = file.GetDirectory()
                            ' Add returns True only for the first track in a folder, so listing,
                            ' cue loading and caching run once per folder.
                            If checkedFolders.Add(folder) Then

                                Dim includeSubfolders As Boolean = TagSettings.ArtworkSettings.ScanFolders AndAlso Not folder.IsRootLike()
                                Dim folderFiles As List(Of FilePath2)

                                If imageFiles IsNot Nothing Then

                                    ' The binary search finds the first path at or after the
                                    ' folder path. The loop then reads forward while the paths
                                    ' stay under the folder.
                                    Dim position As Integer = imageFiles.BinarySearch(CType(folder, FilePath2), PathComparer2.Instance)

                                    ' A negative result is the complement of the insertion point;
                                    ' for example, -3 becomes 2.
                                    If position < 0 Then position = -position - 1

                                    folderFiles = New List(Of FilePath2)()

                                    While position < imageFiles.Count

                                        Dim candidate As FilePath2 = imageFiles(position)

                                        Dim candidateFolder As FolderPath = candidate.GetDirectory()
                                        If Not folder.IsUnderPathString(CType(candidateFolder, FilePath2)) Then
                                            Exit While
                                        End If
                                        ' Keeps images directly in the folder, plus those one
                                        ' level down when subfolders are included. Deeper images
                                        ' are skipped but do not end the loop.
                                        If candidateFolder = folder OrElse (includeSubfolders AndAlso candidateFolder.GetParent() = folder) Then
                                            folderFiles.Add(candidate)
                                        End If
                                        position += 1
                                    End While

                                Else

                                    context.CurrentAction = "scan " & folder.ToString()
                                    ' Only this disk listing can yield PDF and .cue paths, because
                                    ' a supplied image list holds only files that passed gez.
                                    folderFiles = FileServices.FileServices.FileSearch.yrf(folder, "*.*", If(Not includeSubfolders, FileServices.SearchOption.TopOnly, FileServices.SearchOption.OneLevel))

                                End If

                                For Each folderFile As FilePath2 In folderFiles

                                    ' Files passing gey become folder images and skip the PDF and
                                    ' cue tests.
                                    If TagReader.gey(folderFile) Then

                                        folderImages.Add(folderFile)
                                        Continue For

                                    End If

                                    Dim extension As String = folderFile.GetExtension()

                                    If String.Compare(extension, ".pdf", StringComparison.OrdinalIgnoreCase) = 0 Then

                                        pdfFiles.Add(folderFile)

                                    ElseIf String.Compare(extension, ".cue", StringComparison.OrdinalIgnoreCase) = 0 AndAlso folderFile.GetDirectory() = folder Then

                                        ' Only .cue files directly in the folder are read, not
                                        ' those found in subfolders.
                                        context.CurrentAction = "load cuesheet: " & folderFile
                                        Dim cueSheet As CueSheet = CueSheetCache.ReadCueFile(folderFile)

                                        If cueSheet Is Nothing OrElse Not cueSheet.IsClean() Then

                                            ErrorLog.LogWithTimestamp("cuesheet not loaded: " & folderFile)

                                        ElseIf cueSheet.HasSharedFile() Then

                                            cueSheet.TryFindAudioFile()

                                            ' A sheet is queued only when its audio file is in
                                            ' this call's files and is not already cue-backed in
                                            ' the library. cueChanged marks the current track for
                                            ' expansion when it is that audio file.
                                            If files.Contains(cueSheet.TrackFile) Then

                                                Dim cueTrack As MediaFile = Nothing

                                                If Not TrackLibrary.TryGetTrack(cueSheet.TrackFile, cueTrack) OrElse Not cueTrack.IsCueBacked() Then

                                                    cueSheets.Add(cueSheet)

                                                    If track.Path = cueSheet.TrackFile Then cueChanged = True

                                                End If

                                            End If

                                        End If

                                    End If

                                Next

                                If TagSettings.ArtworkSettings.CustomFolders IsNot Nothing Then

                                    Dim resolver As New PathResolver2()

                                    For i As Integer = 0 To TagSettings.ArtworkSettings.CustomFolders.Length - 1
                                        ' Each custom setting is resolved relative to the track
                                        ' folder. artworkByFolder doubles as the set of folders
                                        ' already listed, and a setting that resolves to the
                                        ' folder itself is skipped.
                                        Dim customFolder As New FolderPath(resolver.ResolvePath(CStr(folder), CStr(TagSettings.ArtworkSettings.CustomFolders(i))))

                                        If customFolder <> folder AndAlso Not artworkByFolder.ContainsKey(customFolder) Then

                                            context.CurrentAction = "scan " & customFolder.ToString()

                                            Dim customImages As New List(Of FilePath2)()
                                            For Each customFile As FilePath2 In FileServices.FileServices.FileSearch.yrh(customFolder, "*.*", FileServices.SearchOption.TopOnly, False)
                                                If TagReader.gey(customFile) Then customImages.Add(customFile)
                                            Next
                                            artworkByFolder(customFolder) = customImages.ToArray()

                                        End If

                                    Next

                                End If

                                ' The shared buffers are copied into the caches and cleared, so
                                ' the next folder starts empty.
                                pdfByFolder(folder) = pdfFiles.ToArray()
                                pdfFiles.Clear()
                                artworkByFolder(folder) = folderImages.ToArray()
                                folderImages.Clear()

                            End If

                            If inLibrary Then
                                ' Known files reaching this branch are rescanned only for
                                ' FullRescan or a changedFiles hit. FolderContents alone only
                                ' relinks them.
                                If reason = ScanReason.FullRescan OrElse (changedFiles IsNot Nothing AndAlso changedFiles.Contains(file)) Then
                                    context.CurrentAction = "rescan file"
                                    RefreshTrack(track)
                                    changed = True
                                End If

                            End If

                            context.CurrentAction = "link PDFs"
                            ' Linking reads the cached dictionaries, so later tracks in an
                            ' already-checked folder are linked without listing it again.
                            If NonMediaLinkCache.UpdateTrack(track, pdfByFolder) Then
                                changed = True
                            End If

                            context.CurrentAction = "link artwork"
                            If ArtworkService2.LinkArtworkForTrack(track, artworkByFolder, False) Then
                                changed = True
                                ' When the artwork links change, the track's artwork is reset so
                                ' the new links take effect.
                                ArtworkService2.ResetTrackArtwork(track)
                            End If

                        End If

                        If expandCueSheets Then
                            If cueChanged OrElse track.IsCueBacked() Then
                                If cueIndex = -1 Then
                                    ' tracks.Count is the 0-based position this track takes in
                                    ' tracks once it is added below. The position is recorded only for
                                    ' plain files (cueIndex -1) that are, or are about to become,
                                    ' cue-backed.
                                    cueIndexes.Add(tracks.Count)
                                End If
                            End If
                        End If

                    End If

                Catch ex As ThreadAbortException
                    ' ThreadAbortException is raised again at the end of this block, so the loop
                    ' ends and Finally runs with libraryChanged False, which skips the flush.
                    libraryChanged = False

                Catch ex As Exception
                    ' Other errors are logged with the current action, and whatever track was
                    ' obtained is still kept.
                    ErrorLog.LogWithTimestamp("   : " & ex.Message & Environment.NewLine & file.ToString() & ", " & context.CurrentAction)

                End Try

                If track IsNot Nothing Then

                    ' A changed track has its lyrics cleared, its path added to TrackLibrary.vwy
                    ' and its metadata saved. Unchanged tracks are only returned.
                    If changed Then
                        track.ClearLyrics()
                        TrackLibrary.vwy.Add(track.Path)
                        libraryChanged = True
                        TrackLibrary.SaveMetadata(track)
                    End If

                    tracks.Add(track)

                End If

            Next
        Finally
            ' Disposing first stops the watchdog, so the flush and cue loading below run without
            ' it.
            scanTimer.Dispose()

            If libraryChanged Then TrackLibrary.FlushLibrary()
            ' Cue sheets are loaded after the flush, for audio files that are now in the library.
            For Each cueSheet As CueSheet In cueSheets
                Dim cueTrack As MediaFile = Nothing
                If TrackLibrary.TryGetTrack(cueSheet.TrackFile, cueTrack) Then
                    CueSheetCache.LoadCueFromFile(cueTrack, cueSheet.AlbumFile)
                End If
            Next
        End Try

        ' Expands from the last recorded position backwards, so each insertion only shifts items
        ' after positions already handled. For example, with positions 1 and 3, position 3 is
        ' replaced first; expanding position 1 then cannot move it.
        For i As Integer = cueIndexes.Count - 1 To 0 Step -1

            Dim position As Integer = cueIndexes(i)

            Dim [single] As MediaFile = tracks(position)
            tracks.RemoveAt(position)

            tracks.InsertRange(position, CueSheetCache.GetCueTrackList([single]))

        Next

        Return New TrackSelection2() With { _
        .Tracks = tracks, _
        .Entries = errors _
        }
    End Function


    ''' <summary>
    ''' Updates a track from its file and ignores non-rooted paths. When gfg rejects the path, only
    ''' size, time and Opened or NotFound state come from DeviceRegistry.GetProperties. Otherwise a
    ''' fresh MediaFile is loaded with aefd and merged into the track with aehg, except for a .wav
    ''' whose aejn list is empty.
    ''' </summary>
    Public Shared Sub RefreshTrack(ByVal track As MediaFile)

        Dim file As FilePath2 = track.Path
        If file.IsRooted() Then

            Dim stamp As FileStamp

            If Not TagReader.gfg(file) Then
                stamp = DeviceRegistry.GetProperties(file)
                track.SetFileSizeValue(stamp.Length)
                track.DateModified = stamp.Modified
                track.LoadState = If(stamp.amfy, LoadState.Opened, LoadState.NotFound)
            Else
                Dim loaded As New MediaFile With {.Path = file}
                loaded.aefd()
                Dim extension As String = file.GetExtension()
                If String.Compare(extension, ".wav", StringComparison.OrdinalIgnoreCase) <> 0 OrElse loaded.aejn().Count > 0 Then
                    If track.IsMusic() Then
                        ' For music tracks, TrackComparer.aldh runs on the fresh copy before the
                        ' merge.
                        TrackComparer.aldh(loaded, False, Nothing)
                    End If
                    track.aehg(loaded, True)
                End If

            End If

        End If


    End Sub

    ''' <summary>
    ''' A mutable holder for the file and action being processed. The constructor copies both from
    ''' source, or leaves them Nothing when source is Nothing.
    ''' </summary>
    Friend NotInheritable Class ScanContext

        Public CurrentFile As FilePath2
        Public CurrentAction As String

        Public Sub New(ByVal source As ScanContext)
            If source IsNot Nothing Then
                CurrentFile = source.CurrentFile
                CurrentAction = source.CurrentAction
            End If
        End Sub

        ''' <summary>
        ''' Runs on a thread-pool thread from the timer while the scan may still be updating the
        ''' fields, so it reports whichever values were last written.
        ''' </summary>
        Friend Sub OnScanTimeout(ByVal state As Object)
            ErrorLog.LogWithTimestamp("Unable to process file: " & CurrentFile.ToString() & ", " & CurrentAction)
            StatusReporter.ikk("The file scanner has frozen attempting to read a file. Check the error log for details (Help/ Support/ View Error Log)")
        End Sub
    End Class

End Class


''' <summary>
''' Cancellable progress arguments whose position, total and optional message are fixed at
''' construction. Cancel starts False, and Handled is the only other field that can change.
''' </summary>
Friend NotInheritable Class FileScanEventArgs
    Inherits CancelEventArgs

    Public Sub New(ByVal position As Integer, ByVal count As Integer, Optional ByVal text As String = Nothing)
        Cancel = False
        Index = position
        Total = count
        Message = text
    End Sub

    Public ReadOnly Index As Integer

    Public ReadOnly Total As Integer

    Public ReadOnly Message As String

    Public Handled As Boolean = False

End Class
