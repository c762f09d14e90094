' Moves, copies, deletes, unlinks, merges and rescans media files, and keeps the shared cache,
' cross-file references, undo history, cue sheets and organised library folders in step with each
' file's location. A move first works out the real destination, which may be an organised-folder
' path. It then updates referencedUrls, the storage copy and cacheManager under a flush lock, and
' adds the from/to pair to the caller's list and, for organised targets, to movedLibraryUrls.
' CleanUpOrganisedFolders later turns movedLibraryUrls into folder pairs for CleanUpFolders, which
' also deletes picture urls recorded through RecordDereferencedPictureUrl. The cue-sheet methods
' attach external .cue files to cached or pending single-file albums. The save and cache members
' hand work to FileSaveManager and cacheManager, and send files on removable devices outside any
' library to that storage's own cache.
Imports System.Threading
Imports System.Runtime.CompilerServices
Imports System.IO
Imports MusicBee.Settings

Namespace Media

    Partial Friend Class FileManager

#Region "Fields"

#End Region

#Region "File Moves and Copies"

        ''' <summary>
        ''' Single-file move. A virtual file whose target already exists is only repointed, with no
        ''' storage move. Otherwise the rename pairs are collected and committed in Finally, so any
        ''' pair recorded before an exception is still committed.
        ''' </summary>
        Public Shared Function MoveFile(ByVal file As MediaFile, ByVal toUrl As Url) As MediaFile
            If file.IsVirtualFile AndAlso StorageManager.FileExists(toUrl) Then
                file.Url = toUrl
                Return file
            End If
            Dim renamedFiles As New List(Of KeyValuePair(Of Url, Url))
            Try
                Return MoveFile(file, toUrl, renamedFiles)
            Finally
                CommitRenamedFiles(renamedFiles)
            End Try
        End Function

        ''' <summary>
        ''' Core move. Returns the same instance it was given. The url pair is added to fromTo only
        ''' when the resolved destination differs from the current url, and the caller is
        ''' responsible for committing fromTo. With targetCategory File, organised-folder paths are
        ''' never applied. With the default Nothing, the category is inferred from toUrl.
        ''' </summary>
        Public Shared Function MoveFile(ByVal file As MediaFile, ByVal toUrl As Url, ByVal fromTo As List(Of KeyValuePair(Of Url, Url)), Optional ByVal targetCategory As MediaCategory = Nothing, Optional organisedToUrlOverride As Url = Nothing) As MediaFile
            Dim fromUrl As Url = file.Url

            ' An unset status is set to Opened before anything else, so the moved file is treated
            ' as opened from here on.
            If file.Status = Nothing Then
                file.Status = MediaFileStatus.Opened
            End If

            ' A file in the inbox loses its duplicate flag once it is moved.
            If file.IsInInbox AndAlso file.IsDuplicate Then
                file.IsDuplicate = False
            End If

            Dim isMovedToOrganisedFolder As Boolean = False
            If Library.KeepOrganised AndAlso targetCategory <> MediaCategory.File Then
                Dim isPodcastKeptInPlace As Boolean = False
                ' Podcast episodes whose target is None or Podcast keep the caller's toUrl
                ' unchanged and skip organised formatting.
                If TypeOf file Is PodcastEpisode Then
                    Select Case targetCategory
                        Case MediaCategory.None, MediaCategory.Podcast
                            isPodcastKeptInPlace = True
                    End Select
                End If
                If Not isPodcastKeptInPlace Then
                    ' Checked in order: Video, then AudioBook, then Music. An explicit target
                    ' wins. Video and AudioBook are inferred only when no target is given, but
                    ' Music is chosen whenever toUrl lies in the organised music folder. Example:
                    ' target Nothing and toUrl inside the organised video folder gives Video, and
                    ' toUrl becomes the formatted video path unless organisedToUrlOverride is
                    ' non-empty.
                    If targetCategory = MediaCategory.Video OrElse (targetCategory = Nothing AndAlso Library.IsTargetInOrganisedFolder(file, toUrl, MediaCategory.Video)) Then
                        targetCategory = MediaCategory.Video
                        isMovedToOrganisedFolder = True
                        toUrl = If(Not organisedToUrlOverride.IsEmpty, organisedToUrlOverride, Library.GetFormatedUrl(file, toUrl, MediaCategory.Video, True))
                    ElseIf targetCategory = MediaCategory.AudioBook OrElse (targetCategory = Nothing AndAlso Library.IsTargetInOrganisedFolder(file, toUrl, MediaCategory.AudioBook)) Then
                        targetCategory = MediaCategory.AudioBook
                        isMovedToOrganisedFolder = True
                        toUrl = If(Not organisedToUrlOverride.IsEmpty, organisedToUrlOverride, Library.GetFormatedUrl(file, toUrl, MediaCategory.AudioBook, True))
                    ElseIf targetCategory = MediaCategory.Music OrElse Library.IsInOrganisedFolder(toUrl, MediaCategory.Music) Then
                        targetCategory = MediaCategory.Music
                        isMovedToOrganisedFolder = True
                        toUrl = If(Not organisedToUrlOverride.IsEmpty, organisedToUrlOverride, Library.GetFormatedUrl(file, toUrl, MediaCategory.Music, True))
                    End If
                End If
            End If

            ' Resolution can make the destination equal the source, for example when the formatted
            ' path matches the current one. In that case the whole move and all bookkeeping are
            ' skipped.
            If toUrl <> fromUrl Then
                ' Holds cache flushing while the url changes are made. The Finally below releases
                ' it even when the move throws.
                cacheManager.LockFlush(True)
                Try

                    ' Waits for any pending save to the source and stops playback of it, so that
                    ' neither the saver nor the player is using the old path during the move.
                    FileSaveManager.WaitForFileSave(fromUrl)
                    If Player.IsFilePlaying(fromUrl, True) Then Player.StopNow(False)

                    ' Each entry pairs a referring url (Key) with the url it refers to (Value). If
                    ' the moved file is the referrer, only the Key changes. If it is the target,
                    ' the referring file's Origin tag is rewritten and saved in the background
                    ' with auto-organise disabled, so that save cannot trigger another move. After
                    ' that, the Value is updated.
                    For index = referencedUrls.Count - 1 To 0 Step -1
                        If referencedUrls(index).Key = fromUrl Then
                            referencedUrls(index) = New KeyValuePair(Of Url, Url)(toUrl, referencedUrls(index).Value)
                        ElseIf referencedUrls(index).Value = fromUrl Then
                            Dim referringFile As MediaFile = cacheManager.GetFile(referencedUrls(index).Key)
                            If referringFile IsNot Nothing Then
                                referringFile(TagCode.Origin) = CStr(toUrl)
                                FileManager.SaveFile(New FileSaveInformation(referringFile, -1, False) With {
                                    .DisableAutoOrganise = True,
                                    .UpdatedFields = New TagCode() {TagCode.Origin}
                                }, True)
                            End If
                            referencedUrls(index) = New KeyValuePair(Of Url, Url)(referencedUrls(index).Key, toUrl)
                        End If
                    Next index

                    ' The storage layer performs the physical move. The podcast download url is
                    ' then taken from file.Url after that call.
                    StorageManager.MoveFile(file, toUrl)
                    If TypeOf file Is PodcastEpisode Then
                        CType(file, PodcastEpisode).DownloadUrl = file.Url
                    End If

                    ' The category is set only when it differs. DateAdded is stamped with the
                    ' current UTC time only if it was unset. The pair is queued under lock so that
                    ' CleanUpOrganisedFolders can later clean or merge the source folder.
                    If isMovedToOrganisedFolder Then
                        If file.Category <> targetCategory Then
                            file.Category = targetCategory
                            If file.DateAdded = Nothing Then
                                file.DateAdded = DateTime.UtcNow
                            End If
                        End If
                        SyncLock movedLibraryUrls
                            movedLibraryUrls.Add(New KeyValuePair(Of Url, Url)(fromUrl, toUrl))
                        End SyncLock
                    End If

                    ' Re-keys the cache entry from fromUrl while flushing is still locked, so a
                    ' flush never sees a half-updated state.
                    cacheManager.UpdateMovedFile(file, fromUrl)

                Finally
                    cacheManager.LockFlush(False)
                End Try

                ' Runs after the flush lock is released. The thumbnail cache moves the embedded
                ' picture entry to the new url.
                AlbumArtworkManager.ThumbCache.MoveEmbeddedPicture(file, fromUrl)

                ' Every undo batch holds (url, value) items. Items for fromUrl are rewritten to
                ' toUrl so undoing later targets the file's new location.
                SyncLock TagUndoManager.UndoList
                    For undoEntryIndex = 0 To TagUndoManager.UndoList.Count - 1
                        Dim undoEntry As List(Of KeyValuePair(Of Url, Long)) = TagUndoManager.UndoList(undoEntryIndex).Items
                        For fileIndex = 0 To undoEntry.Count - 1
                            If undoEntry(fileIndex).Key = fromUrl Then undoEntry(fileIndex) = New KeyValuePair(Of Url, Long)(toUrl, undoEntry(fileIndex).Value)
                        Next fileIndex
                    Next undoEntryIndex
                End SyncLock

                fromTo.Add(New KeyValuePair(Of Url, Url)(fromUrl, toUrl))
            End If

            ' Virtual files always have their cue sheet updated with the old url, even when the
            ' url did not change.
            If file.IsVirtualFile Then
                CueSheetManager.UpdateCueSheet(file, fromUrl)
            End If

            Return file
        End Function

        ''' <summary>
        ''' Copy counterpart of MoveFile. A virtual file is first replaced by the file at its url.
        ''' Unlike MoveFile, the organised category is always inferred from toUrl. An explicit
        ''' targetCategory only matters when it is File, and GetFormatedUrl is called without toUrl.
        ''' </summary>
        Public Shared Function CopyFile(ByVal file As MediaFile, ByVal toUrl As Url, Optional ByVal targetCategory As MediaCategory = Nothing, Optional organisedToUrlOverride As Url = Nothing) As MediaFile

            If file.IsVirtualFile Then
                file = GetFile(file.Url)
            End If

            Dim isMovedToOrganisedFolder As Boolean = False
            If Library.KeepOrganised AndAlso targetCategory <> MediaCategory.File Then
                If Library.IsTargetInOrganisedFolder(file, toUrl, MediaCategory.Video) Then
                    targetCategory = MediaCategory.Video
                    isMovedToOrganisedFolder = True
                    toUrl = If(Not organisedToUrlOverride.IsEmpty, organisedToUrlOverride, Library.GetFormatedUrl(file, MediaCategory.Video, True))
                ElseIf Library.IsTargetInOrganisedFolder(file, toUrl, MediaCategory.AudioBook) Then
                    targetCategory = MediaCategory.AudioBook
                    isMovedToOrganisedFolder = True
                    toUrl = If(Not organisedToUrlOverride.IsEmpty, organisedToUrlOverride, Library.GetFormatedUrl(file, MediaCategory.AudioBook, True))
                ElseIf Library.IsInOrganisedFolder(toUrl, MediaCategory.Music) Then
                    targetCategory = MediaCategory.Music
                    isMovedToOrganisedFolder = True
                    toUrl = If(Not organisedToUrlOverride.IsEmpty, organisedToUrlOverride, Library.GetFormatedUrl(file, MediaCategory.Music, True))
                End If
            End If

            Dim newFile As MediaFile
            ' When the source is still virtual and the target already exists, the existing target
            ' is loaded instead of copied.
            If file.IsVirtualFile AndAlso StorageManager.FileExists(toUrl) Then
                newFile = FileManager.GetFile(toUrl)
            Else
                newFile = StorageManager.CopyFile(file, toUrl)
            End If

            ' The copy is cached unless it sits on a removable device outside the music library
            ' and inbox and was not organised. Organised copies take the source's DateAdded, or
            ' the current UTC time if that is unset.
            If isMovedToOrganisedFolder OrElse newFile.IsInMusicLibrary OrElse newFile.IsInInbox OrElse Not newFile.Storage.IsRemoveableDevice Then
                If isMovedToOrganisedFolder Then
                    newFile.Category = targetCategory
                    newFile.DateAdded = file.DateAdded
                    If newFile.DateAdded = Nothing Then newFile.DateAdded = DateTime.UtcNow
                End If
                cacheManager.Update(newFile)
            End If

            Return newFile
        End Function

#End Region

#Region "File Delete and Remove Link"

        ''' <summary>
        ''' Deletes from storage, then clears library state. The folder is captured before deletion
        ''' for the cleanup at the end. A delete that throws is ignored if the file no longer
        ''' exists, and rethrown only if it is still there. Podcast episodes return their own Delete
        ''' result. Other files always return True after the cached and passed instances are marked
        ''' NotFound, uncategorised, non-duplicate and removed from the cache.
        ''' </summary>
        Public Shared Function DeleteFile(ByVal file As MediaFile) As Boolean
            Dim fromPath As FolderLocation = file.Url.FolderPath
            If file.IsVirtualFile Then
                CueSheetManager.RemoveCueSheetFromCache(file)
            End If
            Try
                StorageManager.DeleteFile(file, False)
            Catch
                If (StorageManager.FileExists(file.Url)) Then
                    Throw
                End If
            End Try
            Dim result As Boolean
            If TypeOf file Is PodcastEpisode Then
                result = CType(file, PodcastEpisode).Delete()
            Else
                result = True

                Dim cachedFile As MediaFile = cacheManager.GetFile(file.Url)
                If cachedFile IsNot Nothing Then
                    cachedFile.Category = MediaCategory.None
                    cachedFile.IsDuplicate = False
                    cachedFile.Status = MediaFileStatus.NotFound
                    cacheManager.Remove(cachedFile)
                End If

                AlbumArtworkManager.ThumbCache.DeletePicture(file, False)

                file.Category = MediaCategory.None
                file.IsDuplicate = False
                file.Status = MediaFileStatus.NotFound
            End If

            ' Example: deleting the last track from an organised music subfolder lets
            ' StorageManager.CleanUpFolders act on that folder. Folders outside all three
            ' organised roots are left alone.
            If Library.KeepOrganised Then
                If Library.IsInOrganisedFolder(fromPath, MediaCategory.Music) OrElse Library.IsInOrganisedFolder(fromPath, MediaCategory.AudioBook) OrElse Library.IsInOrganisedFolder(fromPath, MediaCategory.Video) Then
                    StorageManager.CleanUpFolders(fromPath)
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Unlinks a file from the library without touching storage. A cached entry for a file
        ''' still in a library and not missing is kept and the cache is marked dirty. Otherwise the
        ''' entry is removed. Library membership is tested before the category is reset below, and
        ''' both the cached and passed instances end with Category None.
        ''' </summary>
        Public Shared Sub RemoveLink(ByVal file As MediaFile)
            If file.IsVirtualFile Then
                CueSheetManager.RemoveCueSheetFromCache(file)
            End If

            Dim cachedFile As MediaFile = cacheManager.GetFile(file.Url)
            If cachedFile IsNot Nothing Then
                If file.IsInAnyLibrary AndAlso Not file.IsMissing Then
                    cacheManager.SetDirty(True)
                Else
                    cacheManager.Remove(cachedFile)
                End If
                AlbumArtworkManager.ThumbCache.DeletePicture(file, False)
                cachedFile.IsDuplicate = False
                cachedFile.Category = MediaCategory.None
            End If

            file.IsDuplicate = False
            file.Category = MediaCategory.None
        End Sub

#End Region

#Region "Dereference during Delete and Remove Link"

        ''' <summary>
        ''' Recorded pictures are deleted at the next CleanUpFolders call, and only if no remaining
        ''' file still references them.
        ''' </summary>
        Public Shared Sub RecordDereferencedPictureUrl(ByVal pictureUrl As Url)
            SyncLock dereferencedPictureUrls
                dereferencedPictureUrls.Add(pictureUrl)
            End SyncLock
        End Sub

#End Region

#Region "Renamed Files"

        ''' <summary>
        ''' Turns individual file moves into folder moves. Example: a\1.mp3→b\1.mp3 and
        ''' a\2.mp3→b\2.mp3 give a→b. Adding a\3.mp3→c\3.mp3 turns a's entry into Empty, meaning its
        ''' files went to several folders, and once Empty it stays Empty. Sources under the
        ''' application data path are ignored. The queue is cleared inside the lock, and the cleanup
        ''' itself runs outside it.
        ''' </summary>
        Public Shared Sub CleanUpOrganisedFolders()
            Dim fromToFolders As Dictionary(Of FolderLocation, FolderLocation)
            SyncLock movedLibraryUrls
                If movedLibraryUrls.Count = 0 Then Return
                fromToFolders = New Dictionary(Of FolderLocation, FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)
                For index = movedLibraryUrls.Count - 1 To 0 Step -1
                    Dim fromFolder As FolderLocation = movedLibraryUrls(index).Key.FolderPath
                    Dim toFolder As FolderLocation
                    If Not fromFolder.IsChildOf(EnvironmentSettings.ApplicationDataPath) Then
                        If Not fromToFolders.TryGetValue(fromFolder, toFolder) Then
                            fromToFolders.Add(fromFolder, movedLibraryUrls(index).Value.FolderPath)
                        ElseIf Not toFolder.IsEmpty AndAlso movedLibraryUrls(index).Value.FolderPath <> toFolder Then
                            fromToFolders(fromFolder) = FolderLocation.Empty
                        End If
                    End If
                Next index
                movedLibraryUrls.Clear()
            End SyncLock
            CleanUpFolders(fromToFolders, Library.Settings.MoveNonMediaFiles)
        End Sub

        ''' <summary>
        ''' Picture deletion runs first: each dereferenced picture is deleted only if it is
        ''' unreferenced, then the list is cleared. Each folder pair is then processed under
        ''' cleanUpLock. StorageManager.CleanUpFolders runs on every source folder whether or not
        ''' non-media files were moved.
        ''' </summary>
        Public Shared Sub CleanUpFolders(fromTo As IEnumerable(Of KeyValuePair(Of FolderLocation, FolderLocation)), moveNonMusicFiles As Boolean)

            SyncLock dereferencedPictureUrls
                For Each pictureUrl In dereferencedPictureUrls
                    'Protect against the case that a picture from an album appearing in three or four location, but only two were added to the link/remove list
                    If Not IsArtworkReferenced(pictureUrl) Then
                        MassStorage.DeleteFile(pictureUrl)
                    End If
                Next
                dereferencedPictureUrls.Clear()
            End SyncLock


            SyncLock cleanUpLock
                For Each oldFolder In fromTo
                    Dim fromPath As FolderLocation = oldFolder.Key
                    Dim toFolder As FolderLocation = oldFolder.Value
                    ' Non-media files are moved only when requested, when the destination is known
                    ' and different, and when the source is on mass storage.
                    If moveNonMusicFiles AndAlso Not toFolder.IsEmpty AndAlso toFolder <> fromPath AndAlso StorageManager.GetStorage(fromPath).IsMassStorageDevice Then
                        Dim hasMusicFiles As Boolean = False
                        Dim nonMusicFilePaths As New List(Of String)
                        ' A root folder is searched at the top level only. Enumeration stops at
                        ' the first audio or video file. The collected list is therefore complete
                        ' only when no media file was found, which is the only case where it is
                        ' used.
                        For Each pathname As Url In Win32.NativeIO.Directory.EnumerateUrls(fromPath, "*.*", If(fromPath.IsRootFolder, Win32.DirectorySearchOption.TopDirectoryOnly, Win32.DirectorySearchOption.AllDirectories), False)
                            If File.IsAudioFile(pathname) OrElse File.IsVideoFile(pathname) Then
                                hasMusicFiles = True
                                Exit For
                            Else
                                nonMusicFilePaths.Add(CStr(pathname))
                            End If
                        Next pathname
                        If Not hasMusicFiles Then
                            'Move the remaining non-music files along with the music files
                            For Each oldFile As Url In nonMusicFilePaths
                                ' Each leftover file keeps its position relative to fromPath,
                                ' rebuilt under toFolder.
                                Win32.NativeIO.File.Move(oldFile, FileLocation.BuildUrl(toFolder, CStr(oldFile(fromPath))), True)
                            Next
                        End If
                    End If
                    StorageManager.CleanUpFolders(fromPath)
                Next oldFolder
            End SyncLock
        End Sub

#End Region

#Region "Cue Sheets"

        ''' <summary>
        ''' Scans only the file's own folder, with the file as the single pending file. Returns
        ''' whether the cue sheet manager has a sheet cached for the file afterwards, which is also
        ''' true if one was cached before.
        ''' </summary>
        Public Shared Function FindAndLinkExternalCueSheet(ByVal file As MediaFile) As Boolean
            RefreshExternalCueSheets(New List(Of FolderLocation) From {file.Url.FolderPath}, New List(Of MediaFile)({file}))
            Return CueSheetManager.IsCached(file)
        End Function

        ''' <summary>
        ''' Collects .cue files from the top level of each non-empty folder. Empty folder entries
        ''' are skipped.
        ''' </summary>
        Public Shared Function RefreshExternalCueSheets(folderPaths As IEnumerable(Of FolderLocation), pendingFiles As List(Of MediaFile)) As Boolean
            Dim cueSheetList As New List(Of Url)
            For Each folder In folderPaths
                If Not folder.IsEmpty Then
                    For Each cueSheetUrl In Win32.NativeIO.Directory.EnumerateUrls(folder, "*.cue", Win32.DirectorySearchOption.TopDirectoryOnly, False)
                        cueSheetList.Add(cueSheetUrl)
                    Next
                End If
            Next
            Return RefreshExternalCueSheets(cueSheetList, pendingFiles)
        End Function

        ''' <summary>
        ''' Applies each external cue sheet that describes a single-file album to its music file.
        ''' Returns True if any sheet was applied. Exceptions are swallowed for each sheet, so one
        ''' unreadable sheet does not stop the rest.
        ''' </summary>
        Private Shared Function RefreshExternalCueSheets(cuesheetUrls As IEnumerable(Of Url), pendingFiles As List(Of MediaFile)) As Boolean
            Dim changeMade As Boolean = False
            'if the cue sheet is not seen to be cached yet, it doesn't mean that it wasn't changed since building the cache
            'consider this a first build if the cache will be built before the current run.
            Dim lastRebuildTime As Long = cacheManager.CacheLastUpdatedTime
            For Each cuesheetUrl In cuesheetUrls
                Try
                    Dim externalCueSheet As CueSheet = CueSheetManager.GetCueSheetExternal(cuesheetUrl)
                    If externalCueSheet IsNot Nothing AndAlso externalCueSheet.IsSingleFileAlbum Then
                        externalCueSheet.SetSourceMusicFileUrl()
                        Dim musicFileUrl As Url = externalCueSheet.SourceMusicFileUrl

                        If cacheManager.IsCached(musicFileUrl) Then
                            Dim musicFile As MediaFile = GetFile(musicFileUrl)
                            ' A cached file that is not yet virtual always gets the sheet. An
                            ' already-virtual file gets it only if the .cue file's modification
                            ' ticks are later than the cache's last update. Example: a sheet
                            ' edited before the last cache update is skipped.
                            If Not musicFile.IsVirtualFile OrElse StorageManager.GetFileModificationDate(cuesheetUrl).Ticks > lastRebuildTime Then
                                'this is a modified cuesheet, replace the cached instance with this one
                                changeMade = True
                                CueSheetManager.AddCueSheetToCache(musicFile, cuesheetUrl)
                            End If
                        ElseIf pendingFiles IsNot Nothing Then
                            'Can't directly add to the cache because the caching proces is already under way. 
                            'Look for a corresponding music file in the pendingFiles list
                            For pendingFileIndex = pendingFiles.Count - 1 To 0 Step -1
                                If pendingFiles(pendingFileIndex).Url = musicFileUrl Then
                                    'A file *was* modified in this run.  The cuesheet can't be applied now, because it will have incorrect timings.
                                    If pendingFiles(pendingFileIndex).IsVirtualFile Then Exit For
                                    changeMade = True
                                    CueSheetManager.AddCueSheetToCache(FileManager.GetFile(musicFileUrl), cuesheetUrl)
                                    pendingFiles(pendingFileIndex)(TagCode.FileCueSheet) = ChrW(2) & externalCueSheet.ToString()
                                    Exit For
                                End If
                            Next pendingFileIndex
                        End If
                    End If
                Catch
                End Try
            Next cuesheetUrl
            Return changeMade
        End Function

#End Region

#Region "Folders"

        ''' <summary>
        ''' StorageManager.MoveFolder returns the (old, new) pair for each moved file. References,
        ''' playlists and then cache urls are updated from that list, with cache changes made under
        ''' the flush lock. The same list is returned to the caller.
        ''' </summary>
        Public Shared Function MoveFolder(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation) As List(Of KeyValuePair(Of Url, Url))
            'It is assumed that if some of the files cannot be successfully moved (such as the file being locked by another process), 
            '   they are left behind and that the function throws an error.  Note that there will always possibly a hidden .MBLibrary file left
            Dim renamedFiles As List(Of KeyValuePair(Of Url, Url)) = StorageManager.MoveFolder(fromPath, toPath)
            MoveFolderReferences(fromPath, toPath)
            Library.Playlists.RenameFiles(renamedFiles)

            cacheManager.LockFlush(True)
            Try
                For Each fileUrl In renamedFiles
                    cacheManager.ReplaceUrl(fileUrl.Key, fileUrl.Value)
                Next
            Finally
                cacheManager.LockFlush(False)
            End Try

            Return renamedFiles
        End Function

        ''' <summary>
        ''' Uses a string prefix test on each location. The Key is rewritten first, so when both
        ''' referrer and target lie under fromPath, the referring file is looked up by its new url.
        ''' In portable mode the Origin tag is changed in memory only. Otherwise it is saved in the
        ''' foreground, unlike the background save in MoveFile.
        ''' </summary>
        Public Shared Sub MoveFolderReferences(fromPath As FolderLocation, toPath As FolderLocation)
            For index = referencedUrls.Count - 1 To 0 Step -1
                If referencedUrls(index).Key.Location.StartsWith(CStr(fromPath)) Then
                    Dim newReferringUrl As Url = FileLocation.BuildUrl(toPath, CStr(referencedUrls(index).Key(fromPath)))
                    referencedUrls(index) = New KeyValuePair(Of Url, Url)(newReferringUrl, referencedUrls(index).Value)
                End If
                If referencedUrls(index).Value.Location.StartsWith(CStr(fromPath)) Then
                    Dim newTargetUrl As Url = FileLocation.BuildUrl(toPath, CStr(referencedUrls(index).Value(fromPath)))
                    Dim referringFile As MediaFile = cacheManager.GetFile(referencedUrls(index).Key)
                    If referringFile IsNot Nothing Then
                        referringFile(TagCode.Origin) = newTargetUrl.ToString
                        If Not EnvironmentSettings.PortableMode Then
                            FileManager.SaveFile(New FileSaveInformation(referringFile, -1, False) With {
                                .DisableAutoOrganise = True,
                                .UpdatedFields = New TagCode() {TagCode.Origin}
                            }, False)
                        End If
                    End If
                    referencedUrls(index) = New KeyValuePair(Of Url, Url)(referencedUrls(index).Key, newTargetUrl)
                End If
            Next index
        End Sub

        ''' <summary>
        ''' Delegates the copy only. No cache, reference or playlist update follows.
        ''' </summary>
        Public Shared Sub CopyFolder(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation)
            StorageManager.CopyFolder(fromPath, toPath)
        End Sub

#End Region

#Region "Merge Files"

        Public Shared Sub MergeFile(ByVal missingFile As MediaFile, ByVal replacementUrl As Url)
            MergeFiles(New MediaFile() {missingFile}, New Url() {replacementUrl})
        End Sub

        ''' <summary>
        ''' replacementUrls is matched to missingFiles by index, and its length must be at least
        ''' missingFiles.Count. The replacement's data is copied onto the existing missing-file
        ''' instance, so holders of that instance see the new file. Play and skip counts from before
        ''' the copy are added to whatever CopyTo left, and the later last-played date and the
        ''' original DateAdded are kept. All url pairs are committed together after the loop.
        ''' </summary>
        Public Shared Sub MergeFiles(missingFiles As IList(Of MediaFile), replacementUrls As IList(Of Url))
            Dim renamedFiles As List(Of KeyValuePair(Of Url, Url)) = New List(Of KeyValuePair(Of Url, Url))

            For fileIndex = 0 To missingFiles.Count - 1

                Dim missingFile As MediaFile = missingFiles(fileIndex)
                Dim replacementUrl As Url = replacementUrls(fileIndex)
                Dim missingFileUrl As Url = missingFile.Url
                renamedFiles.Add(New KeyValuePair(Of Url, Url)(missingFileUrl, replacementUrl))

                Dim newFile As MediaFile = FileManager.GetFile(replacementUrl)
                newFile.FileId = missingFile.FileId
                newFile.Status = MediaFileStatus.Opened
                AlbumArtworkManager.FindAndLinkArtwork(New MediaFile() {newFile}, True, Nothing)
                If missingFile.IsInAnyLibrary AndAlso newFile.Category <> missingFile.Category Then
                    FileManager.LinkFile(newFile, missingFile.Category)
                End If

                ' The clone keeps the pre-copy values, because CopyTo overwrites missingFile on
                ' the next line.
                Dim missingFileClone As MediaFile = missingFile.Clone()
                newFile.CopyTo(missingFile)
                missingFile.PlayCount += missingFileClone.PlayCount
                missingFile.SkipCount += missingFileClone.SkipCount
                If missingFileClone.DateLastPlayed > missingFile.DateLastPlayed Then missingFile.DateLastPlayed = missingFileClone.DateLastPlayed
                missingFile.DateAdded = missingFileClone.DateAdded
                cacheManager.UpdateMovedFile(missingFile, missingFileUrl)
            Next
            CommitRenamedFiles(renamedFiles)
        End Sub

#End Region

#Region "Scan Files"

        ''' <summary>
        ''' Only mass-storage files with status Opened or InvalidFormat are checked on disk. A
        ''' missing one becomes NotFound if its drive is ready, otherwise NotAccessible.
        ''' notFoundFound marks any status or rescan change so the cache and stats are flagged dirty
        ''' once at the end. The return value reports only changes made by RescanFile.
        ''' </summary>
        Public Shared Function RescanFiles(ByVal sourceFolder As FolderLocation, ByVal files As IList(Of MediaFile), ByVal hardScan As Boolean) As Boolean
            Dim fileCount As Integer = files.Count
            Dim fileNumber As Integer = 0
            Dim driveStates As Dictionary(Of String, Boolean) = StorageManager.GetDrivesWithState(False)
            Dim changeMade As Boolean = False
            Dim notFoundFound As Boolean = False

            For Each currentFile In files
                fileNumber += 1

                If currentFile.Storage.StorageType = StorageType.MassStorage Then
                    If currentFile.Status = MediaFileStatus.Opened OrElse currentFile.Status = MediaFileStatus.InvalidFormat Then
                        Try
                            Dim fileInfo As FileInfo = Win32.NativeIO.File.GetFileInformation(currentFile.Url)
                            If Not fileInfo.Exists Then
                                notFoundFound = True
                                currentFile.SetStatus(If(StorageManager.IsDriveReady(currentFile.Url, driveStates), MediaFileStatus.NotFound, MediaFileStatus.NotAccessible))
                            ElseIf Not File.IsVideoFile(currentFile.Url) OrElse (File.IsMp4AudioFile(currentFile.Url) AndAlso currentFile.Category <> MediaCategory.Video) Then
                                If hardScan OrElse currentFile.DateModified < fileInfo.DateModified Then
                                    'Scanning only files not modified in the catalog because  possibly newer changes were made to the file and saved to the catalog and not yet saved to the file
                                    notFoundFound = True
                                    RaiseEvent ScanStarted(currentFile.Url, fileNumber, fileCount)
                                    If RescanFile(currentFile) Then changeMade = True
                                End If
                            End If
                            Continue For
                        Catch
                        End Try
                    ElseIf currentFile.IsMissing AndAlso Win32.NativeIO.File.Exists(currentFile.Url) Then
                        notFoundFound = True
                        currentFile.SetStatus(MediaFileStatus.Opened)
                    End If
                End If
            Next

            If notFoundFound Then
                cacheManager.SetDirty(True)
                Library.Stats.IsDirty = True
            End If

            Return changeMade
        End Function

        ''' <summary>
        ''' Reads a fresh instance from disk and synchronises the catalog file from it. A .wav file
        ''' with no tags is left untouched and returns False.
        ''' </summary>
        Public Shared Function RescanFile(ByVal file As MediaFile) As Boolean
            Dim sourceFile As MediaFile = New MediaFile(file.Url)
            If String.Compare(file.Url.FilenameExtension, ".wav", StringComparison.OrdinalIgnoreCase) <> 0 OrElse sourceFile.GetTagList(False).Count > 0 Then
                Return file.Synchronise(sourceFile, True, True, True)
            End If
            Return False
        End Function

#End Region

#Region "File Save"

        Public Shared Function GetFileArtwork(ByVal url As Url) As List(Of Picture)
            Return FileSaveManager.GetFileArtwork(url)
        End Function

        ''' <summary>
        ''' Wraps the single save in a one-element array for FileSaveManager. It runs in the
        ''' background unless told otherwise.
        ''' </summary>
        Public Shared Sub SaveFile(ByVal saveInfo As FileSaveInformation, Optional ByVal backgroundSave As Boolean = True)
            FileSaveManager.SaveFiles(New FileSaveInformation() {saveInfo}, backgroundSave)
        End Sub

        Public Shared Sub SaveFiles(ByVal saveInfoList As IList(Of FileSaveInformation), Optional ByVal backgroundSave As Boolean = True)
            FileSaveManager.SaveFiles(saveInfoList, backgroundSave)
        End Sub

        ''' <summary>
        ''' Plugins are notified before the change. If an unsaved pending instance exists, the
        ''' caller's ByRef variable is switched to it so the rating lands on the newest state. The
        ''' undo batch is titled with the rating field's display name, and an updated-files count is
        ''' shown only when ratings are stored in files.
        ''' </summary>
        Public Shared Sub SaveRating(ByRef file As MediaFile, ByVal rating As Integer)
            PluginManager.Notify(file, PluginNotifyType.RatingChanging, False)
            TryGetPendingUnsavedFile(file.Url, file)
            Dim saveInfo As New FileSaveInformation(file, -1, False)
            file.Rating = rating
            saveInfo.BatchId = TagUndoManager.GetNextBatchId(Fields.GetDisplayTitle(TagCode.Rating))
            saveInfo.PromptFailure = True
            saveInfo.ShowFilesUpdatedCount = TaggingSettings.MetaData.StoreRatings
            saveInfo.UpdatedFields = New TagCode() {TagCode.Rating}
            FileSaveManager.SaveFiles(New FileSaveInformation() {saveInfo}, True)
        End Sub

        Public Shared Sub WaitForFileSave(ByVal file As MediaFile)
            FileSaveManager.WaitForFileSave(file.Url)
        End Sub

        Public Shared Function TryGetPendingUnsavedFile(ByVal url As Url, ByRef file As MediaFile) As Boolean
            Return FileSaveManager.TryGetPendingUnsavedFile(url, file)
        End Function

        Public Shared Function TryGetPendingUnsavedFilePictures(ByVal file As MediaFile, ByRef pictures As List(Of Picture)) As Boolean
            Return FileSaveManager.TryGetPendingUnsavedFilePictures(file, pictures)
        End Function

        Public Shared ReadOnly Property PendingUnsavedFileCount As Integer
            Get
                Return FileSaveManager.PendingUnsavedFileCount
            End Get
        End Property

#End Region

#Region "Cache"

        ''' <summary>
        ''' Copies the rating, tick, play count, skip count and last-played date to whichever cached
        ''' copy owns the file. A snapshot is taken unless log is False or the file is virtual.
        ''' Removable files outside any library go to their storage's cache and return early.
        ''' Plugin-storage files outside any library are not touched.
        ''' </summary>
        Public Shared Sub UpdateCachedAttributes(ByVal file As MediaFile, Optional ByVal log As Boolean = True)
            If log AndAlso Not file.IsVirtualFile Then
                cacheManager.SaveFileSnapshot(file)
            End If
            Dim fileStorage As Storage = file.Storage
            If fileStorage IsNot Nothing Then
                If Not file.IsInAnyLibrary AndAlso fileStorage.IsRemoveableDevice Then
                    fileStorage.UpdateCachedAttributes(file)
                    Return
                End If
                If file.IsInAnyLibrary OrElse fileStorage.StorageType <> StorageType.PluginStorage Then
                    If file.IsVirtualFile Then
                        Dim sheet As CueSheet = CueSheetManager.GetCueSheet(file)
                        Dim trackNo As Integer
                        ' Track numbers are 1-based. Example: TrackNo "3" on a sheet with two
                        ' tracks fails the range check, so nothing is updated. Non-numeric track
                        ' numbers are skipped the same way.
                        If sheet IsNot Nothing AndAlso Integer.TryParse(file(TagCode.TrackNo), trackNo) AndAlso trackNo > 0 AndAlso trackNo <= sheet.Tracks.Count Then
                            cacheManager.SetDirty(True)
                            Dim track As CueSheetTrack = sheet.Tracks(trackNo - 1)
                            track.IsTicked = file.IsTicked
                            track.Rating = file.Rating
                            track.PlayCount = file.PlayCount
                            track.DateLastPlayed = file.DateLastPlayed
                            track.SkipCount = file.SkipCount
                            Dim trackFile As MediaFile = track.File
                            If trackFile IsNot Nothing Then
                                trackFile.IsTicked = file.IsTicked
                                trackFile.Rating = file.Rating
                                trackFile.PlayCount = file.PlayCount
                                trackFile.DateLastPlayed = file.DateLastPlayed
                                trackFile.SkipCount = file.SkipCount
                            End If
                        End If
                    Else
                        Dim cachedFile As MediaFile = cacheManager.GetFile(file.Url)
                        ' With no cached entry, web-storage files are skipped. Any other file is
                        ' loaded and added to the cache before the fields are copied.
                        If cachedFile Is Nothing Then
                            If fileStorage.StorageType = StorageType.WebStorage Then Return
                            cachedFile = GetFile(file.Url)
                            cacheManager.Update(cachedFile)
                        Else
                            cacheManager.SetDirty(False)
                        End If
                        cachedFile.IsTicked = file.IsTicked
                        cachedFile.Rating = file.Rating
                        cachedFile.PlayCount = file.PlayCount
                        cachedFile.DateLastPlayed = file.DateLastPlayed
                        cachedFile.SkipCount = file.SkipCount
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Bookmarked files are never cached here. Removable files outside any library use their
        ''' storage's cache. CD-storage files are kept out of the main cache.
        ''' </summary>
        Public Shared Sub UpdateCache(ByVal file As MediaFile)
            If Not file.IsBookmarkedFile Then
                Dim fileStorage As Storage = file.Storage
                If Not file.IsInAnyLibrary AndAlso fileStorage.IsRemoveableDevice Then
                    fileStorage.UpdateCache(file)
                ElseIf fileStorage.StorageType <> StorageType.CdStorage Then
                    cacheManager.Update(file)
                End If
            End If
        End Sub

        Public Shared Sub UpdateCache(ByVal episode As PodcastEpisode)
            cacheManager.Update(episode)
        End Sub

        Public Shared Sub ReplaceCachedEpisode(ByVal episode As PodcastEpisode)
            cacheManager.ReplaceEpisode(episode)
        End Sub

        ''' <summary>
        ''' Virtual files are collapsed by url, compared case-insensitively. Example: three cue
        ''' tracks from one album file lead to a single UpdateCache call on the file at that url.
        ''' </summary>
        Public Shared Sub UpdateCache(ByVal files As List(Of MediaFile))
            Dim updatedVirtualUrls As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
            For fileIndex = 0 To files.Count - 1
                Dim currentFile As MediaFile = files(fileIndex)
                If Not currentFile.IsVirtualFile Then
                    UpdateCache(currentFile)
                ElseIf updatedVirtualUrls.Add(currentFile.Url) Then
                    UpdateCache(GetFile(currentFile.Url))
                End If
            Next fileIndex
        End Sub

        ''' <summary>
        ''' Swaps the url under the flush lock and returns cacheManager's result for the
        ''' replacement.
        ''' </summary>
        Public Shared Function ReplaceInCache(ByVal fromUrl As Url, ByVal toUrl As Url) As MediaFile
            cacheManager.LockFlush(True)
            Try
                Return cacheManager.ReplaceUrl(fromUrl, toUrl)
            Finally
                cacheManager.LockFlush(False)
            End Try
        End Function

        ''' <summary>
        ''' Routes removal the same way UpdateCache does: removable-device files outside any library
        ''' go to their storage, all others to the main cache if an entry exists.
        ''' </summary>
        Public Shared Sub RemoveFromCache(ByVal file As MediaFile)
            If Not file.IsInAnyLibrary AndAlso file.Storage.IsRemoveableDevice Then
                file.Storage.RemoveFromCache(file)
            Else
                Dim cachedFile As MediaFile = cacheManager.GetFile(file.Url)
                If cachedFile IsNot Nothing Then
                    cacheManager.Remove(cachedFile)
                End If
            End If
        End Sub

        Public Shared Sub RemoveFromCache(ByVal url As Url)
            Dim cachedFile As MediaFile = cacheManager.GetFile(url)
            If cachedFile IsNot Nothing Then
                cacheManager.Remove(cachedFile)
            End If
        End Sub

#End Region

#Region "FileSaveManager"

        ''' <summary>
        ''' Executes file saves on a background process, but releases scrape amd rename processes if they are waiting
        ''' to allow scrape and rename to wait for saving results of a previous file alteration is available in the correct tag format
        ''' </summary>
        Partial Private Class FileSaveManager

#Region "Constants"

            Private Const saveNowQueue As Integer = 0
            Private Const saveDelayedQueue As Integer = 1

#End Region

#Region "Fields"

            Private Shared fileSaveThread As Thread

            Private Shared currentSaveInfo As FileSaveInformation

#End Region

        End Class

#End Region

    End Class


End Namespace
