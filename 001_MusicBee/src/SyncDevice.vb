' Defines the abstract base for a sync target device. It gathers the library tracks, playlists and
' podcast episodes that the sync settings select, lists what already sits on the device, and
' compares paths and modification times to decide which files to copy, update or delete.
' Subclasses supply storage primitives through the MustOverride members and device-specific
' writing through overridable hooks such as CreateItem, MarkItemRemoved, CreatePlaylist and
' SetPlaylistItems. Control runs from ProcessOperation or ProcessPlaylists into RunOperation, then
' SyncItems, then an encode queue and a single-thread copy queue, then TransferFile and
' CopyToDevice, and finally CreateItem. Worker tasks share the progress counters through
' Interlocked calls. A preview run returns sorted FileTagRequest objects and caches the device
' listing, which the next real run reuses and then clears.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Threading
Imports MusicBee.Media

''' <summary>
''' Equality and hashing both use the root folder string compared without regard to case. Two device
''' objects for the same root therefore collapse to one entry in hash-based collections.
''' </summary>
Friend MustInherit Class SyncDevice
    Implements IEquatable(Of SyncDevice)

    ''' <summary>
    ''' Item and playlist events carry the state object the caller passed into ProcessItems or
    ''' RunOperation, so a listener can relate each notification back to the run that caused it.
    ''' Several of them are raised from code that runs inside TaskQueue tasks rather than directly
    ''' from the caller.
    ''' </summary>
    Public Event ConfirmPrompt As ConfirmPromptHandler
    Public Event ItemUpdated As ItemUpdatedHandler
    Public Event ItemStatus As ItemStatusHandler
    Public Event ItemDeleting As ItemDeletingHandler
    Public Event ItemEncodeFailed As ItemEncodeFailedHandler
    Public Event ItemPrepared As ItemPreparedHandler
    Public Event ItemNotFound As ItemNotFoundHandler
    Public Event ItemCopyFailed As ItemCopyFailedHandler
    Public Event ItemCompleted As ItemCompletedHandler
    Public Event ItemRenamed As ItemRenamedHandler
    Public Event ItemRenameFailed As ItemRenameFailedHandler
    Public Event ItemMoved As ItemMovedHandler
    Public Event ItemStarting As ItemStartingHandler
    Public Event ItemError As ItemErrorHandler
    Public Event ItemProcessed As ItemProcessedHandler
    Public Event ItemReplaced As ItemReplacedHandler
    Public Event PlaylistItem As PlaylistItemHandler
    Public Event PlaylistError As PlaylistErrorHandler
    Public Event PlaylistAdded As PlaylistAddedHandler
    Public Event SyncCompleted As SyncCompletedHandler
    Public Event Finished As FinishedHandler
    Public Event Refreshing As RefreshingHandler
    Public Event SizeChanged As SizeChangedHandler
    Public Event EnumerateStarted As EnumerateStartedHandler
    Public Event Progress As ProgressHandler
    Public Event ListChanged As ListChangedHandler
    Public Event FolderChanged As FolderChangedHandler
    Public Event ProgressCount As ProgressCountHandler

    ''' <summary>
    ''' _deviceId names the per-device stamp file in SyncItems, is looked up in DeviceRegistry by
    ''' IsRegistered, and is the fallback for ToString.
    ''' </summary>
    Public _deviceId As String = Nothing
    ''' <summary>
    ''' _rootPath is the plain root prefix that RebaseRootPath splices in front of the target folder
    ''' and settings folders when the stored prefix no longer matches.
    ''' </summary>
    Public _rootPath As String = Nothing
    Public _friendlyName As String = Nothing
    Public _manufacturer As String = Nothing
    Public _volumeLabel As String = Nothing
    Public _modelName As String = Nothing
    Public _connectionKind As FolderKind
    Public _deviceKind As DeviceKind
    Public _nameFilter As String
    ''' <summary>
    ''' _rootFolder and _targetFolder are the two anchors for every Get*Folder method. Settings
    ''' folders that start with a backslash are resolved against one of them, and plain names
    ''' against the other, depending on the media kind.
    ''' </summary>
    Public _rootFolder As FolderPath = FolderPath.Empty
    Public _targetFolder As FolderPath = FolderPath.Empty
    Public _isActive As Boolean = True
    Public ReadOnly _mountedFolders As New List(Of FolderPath)
    Public ReadOnly _supportedFormats As New List(Of AudioFormat)
    Public ReadOnly _imageSizes As New List(Of Size)
    Public _selectedIndex As Integer = -1
    Public _syncOptions As OrganiserSettings
    Public _isSyncing As Boolean = False
    Public _hasChanges As Boolean
    Public _isBusy As Boolean
    Public _isFirstRun As Boolean = True
    Public _autoRefresh As Boolean
    Public _preserveFolders As Boolean
    Public _ignoreErrors As Boolean
    Public _verifyCopies As Boolean
    Public _allowDuplicates As Boolean
    Public _resumePartial As Boolean
    Public _showProgress As Boolean
    Public _deleteAfterSync As Boolean
    Public _refreshAfterSync As Boolean
    Public _isCancelled As Boolean
    ''' <summary>
    ''' These counters track work and weight for progress reporting. SyncItems gives each file
    ''' request a weight of 10, adds 20 more when it needs encoding, gives each playlist 4, and
    ''' gives each playlist entry 10 when CreateFolders is set. TransferFile, EncodeTask,
    ''' RemoveFiles and SyncPlaylist then add completed weight from worker threads through
    ''' Interlocked.
    ''' </summary>
    Public _queuedWork As Integer
    Public _pendingWork As Integer
    Public _totalWork As Integer
    Public _completedWork As Integer
    Public _totalWeight As Integer
    Public _completedWeight As Integer
    ''' <summary>
    ''' Holds the last write time of the stamp file. When SyncItems finds no stamp it stores
    ''' DateTime.MaxValue, so no source file can count as newer than the last sync on a first run.
    ''' </summary>
    Private _lastSyncTime As DateTime
    ''' <summary>
    ''' Reset to zero at the start of each run. It is incremented by RaiseItemCopyFailed,
    ''' RaiseItemError and playlist failures in SyncPlaylistFiles.
    ''' </summary>
    Protected _errorCount As Integer
    ''' <summary>
    ''' Set by AbortWithError. SyncItems checks it after both queues drain and, when it is set,
    ''' throws WifiSyncAbortException to skip the playlist and cleanup stages.
    ''' </summary>
    Protected _cancelRequested As Boolean
    ''' <summary>
    ''' Serialises the calls to CreateItem that come from concurrent CopyToDevice invocations.
    ''' </summary>
    Private ReadOnly _syncLock As Object = New Object()
    ''' <summary>
    ''' Four slots filled by RunOperation when MirrorFolders is on: 0 for music, 1 for audiobooks, 2
    ''' for video and 3 for the podcast folder. GetMirroredPath reads a slot by the rootIndex that
    ''' GetTargetPath passes for each media kind.
    ''' </summary>
    Private ReadOnly _sourceRoots(3) As List(Of FolderPath)
    ''' <summary>
    ''' The value the default GetFolderSize returns. The random-fill branch of SyncItems uses
    ''' GetFolderSize as its capacity limit.
    ''' </summary>
    Protected _bytesFree As ULong = 0UL
    ''' <summary>
    ''' Created lazily by GetFolderCache and saved in the Finally block of SyncItems. The removal
    ''' paths keep it in step by calling RemoveByPath.
    ''' </summary>
    Protected _folderCache As TrackLibrary.FileTrackStore = Nothing
    ''' <summary>
    ''' A preview run stores its device listing and target folder here. A following real run with
    ''' the same target folder reuses the listing instead of rescanning, and ResetSyncState clears
    ''' both afterwards.
    ''' </summary>
    Private _cachedFolder As FolderPath
    Private _cachedItems As List(Of MediaFile)
    ''' <summary>
    ''' Cleared before each fresh device scan and by ResetSyncState. The initial capacity is 521 and
    ''' paths are compared with PathComparer2.
    ''' </summary>
    Protected ReadOnly _visitedPaths As New HashSet(Of FilePath2)(521, PathComparer2.Instance)

    ''' <summary>
    ''' Storage primitives each concrete device must supply. The base class only calls
    ''' IsFolderUsable, GetItems, GetPlaylists, GetFileStamp, GetExistingItem, CanRemoveFile and
    ''' GetFreeSpace from this group; the rest serve callers and subclasses.
    ''' </summary>
    Public MustOverride Function IsDeviceReady() As Boolean
    Protected MustOverride Function GetIcon() As Bitmap
    Public MustOverride Function GetFreeSpace() As ULong
    Public MustOverride Function IsFolderUsable(folder As FolderPath) As Boolean
    Public MustOverride Function GetSubFolders(folder As FolderPath) As List(Of FolderPath)
    Public MustOverride Function GetItems(folder As FolderPath, kind As MediaKind, options As FileServices.SearchOption) As List(Of MediaFile)
    Public MustOverride Function GetPlaylists(folder As FolderPath) As List(Of PlaylistFile)
    Public MustOverride Function GetChildItems(path As FilePath2) As List(Of MediaFile)
    Public MustOverride Function CanRemoveFile(path As FilePath2) As Boolean
    Public MustOverride Function FileExists(path As FilePath2) As Boolean
    Public MustOverride Function GetFileStamp(path As FilePath2) As FileStamp
    Public MustOverride Function GetLastModified(path As FilePath2) As DateTime
    Public MustOverride Function GetExistingItem(path As FilePath2) As MediaFile
    Public MustOverride Function GetArtwork(path As FilePath2) As List(Of PictureInfo)
    Public MustOverride Function ListFiles(path As FilePath2) As List(Of FilePath2)
    Public MustOverride Function GetFileInfo(path As FilePath2) As ByteBuffer
    Public MustOverride Function OpenStream(path As FilePath2, options As FileOptions) As Stream
    Public MustOverride Function DirectoryExists(path As FilePath2) As Boolean
    Public MustOverride Sub BeginItem(item As MediaFile)
    Public MustOverride Sub EndItem(item As MediaFile)

    ''' <summary>
    ''' Shared across all device instances and keyed by device name without regard to case. GetIcon
    ''' reads and writes it under SyncLock.
    ''' </summary>
    Private Shared ReadOnly _iconCache As New Dictionary(Of String, Bitmap)(StringComparer.OrdinalIgnoreCase)

    Public Overridable Sub OnSyncStarting()
    End Sub

    Public Overridable Function ShouldSkipSync() As Boolean
        Return False
    End Function

    Public Overridable Function GetFolderSize(folder As FolderPath) As ULong
        Return _bytesFree
    End Function

    Public Overridable Function GetDefaultIcon() As Bitmap
        Return IconResources.DefaultDeviceIcon
    End Function

    Public Overridable Sub OnSyncBegin(isPreview As Boolean, useCache As Boolean)
    End Sub

    Public Overridable Sub OnSyncEnd(isPreview As Boolean)
    End Sub

    ''' <summary>
    ''' AndAlso binds tighter than OrElse, so this is true for any IPod kind and for a
    ''' PortableDevice kind only when UseLibraryLocation is set.
    ''' </summary>
    Public Function IsIPodSync() As Boolean
        Return _deviceKind = DeviceKind.IPod OrElse _deviceKind = DeviceKind.PortableDevice AndAlso _syncOptions.UseLibraryLocation
    End Function

    Public Function IsRegistered() As Boolean
        Return DeviceRegistry.FindItemByKey(_deviceId) IsNot Nothing
    End Function

    ''' <summary>
    ''' True when the settings name a conversion format. GetTargetFormat consults it before any
    ''' other conversion rule.
    ''' </summary>
    Public Function HasFormatOverride() As Boolean
        Return _syncOptions.SourceKind <> AudioFormat.Unknown
    End Function

    ''' <summary>
    ''' Builds ", w1, w2, ..." from the widths in _imageSizes and then drops the first two
    ''' characters. For example, widths 100 and 300 give "100, 300". An empty list returns an empty
    ''' string before Substring could run on it.
    ''' </summary>
    Public Function GetImageSizesText() As String
        If _imageSizes.Count = 0 Then
            Return ""
        End If
        Dim text As String = ""
        For Each imageSize As Size In _imageSizes
            text = text & ", " & CStr(imageSize.Width)
        Next
        Return text.Substring(2)
    End Function

    ''' <summary>
    ''' True when this device's connection kind is not Internal and its _nameFilter differs from the
    ''' argument. Callers invoke it on a track's owning device with their own _nameFilter to decide
    ''' whether that track may be synced here.
    ''' </summary>
    Protected Function MatchesFilter(filter As String) As Boolean
        Return _connectionKind <> FolderKind.Internal AndAlso _nameFilter <> filter
    End Function

    ''' <summary>
    ''' A music folder setting that starts with a backslash is rooted at _rootFolder once the
    ''' backslash is dropped. Any other value, including an empty one, is appended to _targetFolder.
    ''' For example, "\Music" gives root plus "Music", while "Music" gives target plus "Music".
    ''' </summary>
    Public Function GetMusicFolder() As FolderPath
        Dim folder As FolderPath = _syncOptions.MusicFolder
        If folder.IsEmpty() OrElse folder.Path(0) <> "\"c Then
            Return FolderPath.Combine(_targetFolder, CStr(folder))
        Else
            Return FolderPath.Combine(_rootFolder, folder.Path.Substring(1))
        End If
    End Function

    ''' <summary>
    ''' Unlike GetMusicFolder, a leading backslash here is resolved against _targetFolder. A path
    ''' that already starts with the root folder text is used as is, and anything else nests inside
    ''' the music folder.
    ''' </summary>
    Public Function GetPodcastFolder() As FolderPath
        Dim folder As FolderPath = _syncOptions.PodcastFolder
        If folder.Path.StartsWith("\") Then
            Return FolderPath.Combine(_targetFolder, folder.Path.Substring(1))
        ElseIf folder.Path.StartsWith(CStr(_rootFolder)) Then
            Return folder
        Else
            Return FolderPath.Combine(GetMusicFolder(), CStr(folder))
        End If
    End Function

    ''' <summary>
    ''' Resolves the audiobook folder with the same three rules as the podcast folder: a leading
    ''' backslash resolves against the target folder, a path under the root is kept, and anything
    ''' else nests inside the music folder.
    ''' </summary>
    Public Function GetAudiobookFolder() As FolderPath
        Dim folder As FolderPath = _syncOptions.AudiobookFolder
        If folder.Path.StartsWith("\") Then
            Return FolderPath.Combine(_targetFolder, folder.Path.Substring(1))
        ElseIf folder.Path.StartsWith(CStr(_rootFolder)) Then
            Return folder
        Else
            Return FolderPath.Combine(GetMusicFolder(), CStr(folder))
        End If
    End Function

    ''' <summary>
    ''' A leading backslash roots the setting at _rootFolder. A non-empty absolute path already
    ''' under the root, compared without case, is kept. Anything else, including an empty setting,
    ''' is appended to _targetFolder.
    ''' </summary>
    Public Function GetVideoFolder() As FolderPath
        Dim folder As FolderPath = _syncOptions.VideoFolder
        If folder.IsEmpty() OrElse folder.Path(0) <> "\"c Then
            If Not folder.IsEmpty() AndAlso folder.Path.StartsWith(CStr(_rootFolder), StringComparison.OrdinalIgnoreCase) Then
                Return folder
            Else
                Return FolderPath.Combine(_targetFolder, CStr(folder))
            End If
        Else
            Return FolderPath.Combine(_rootFolder, folder.Path.Substring(1))
        End If
    End Function

    ''' <summary>
    ''' Uses the same resolution as GetVideoFolder. SyncItems relies on the result both to list
    ''' device playlists and to spare the playlist folder's files from removal when CreateFolders is
    ''' set.
    ''' </summary>
    Public Function GetPlaylistFolder() As FolderPath
        Dim folder As FolderPath = _syncOptions.PlaylistFolder
        If folder.IsEmpty() OrElse folder.Path(0) <> "\"c Then
            If Not folder.IsEmpty() AndAlso folder.Path.StartsWith(CStr(_rootFolder), StringComparison.OrdinalIgnoreCase) Then
                Return folder
            Else
                Return FolderPath.Combine(_targetFolder, CStr(folder))
            End If
        Else
            Return FolderPath.Combine(_rootFolder, folder.Path.Substring(1))
        End If
    End Function

    ''' <summary>
    ''' Folder-kind devices sync relative to their root, and all other kinds sync relative to the
    ''' target folder.
    ''' </summary>
    Public Function GetBaseFolder() As FolderPath
        If _deviceKind <> DeviceKind.Folder Then
            Return _targetFolder
        End If
        Return _rootFolder
    End Function

    ''' <summary>
    ''' Drops the last character of the root folder text. For example, a root of "X:\" yields "X:".
    ''' An empty root gives an empty string.
    ''' </summary>
    Public Function GetRootPath() As String
        If Not _rootFolder.IsEmpty() Then
            Return _rootFolder.Path.Substring(0, _rootFolder.Path.Length - 1)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The name is the root folder text without its last character, or the localised "Removable
    ''' Disk" text in full when no root is set. Kinds other than Folder and IPod that have a target
    ''' folder get " (L:)" appended, where L is the first character of the target folder path. The
    ''' includeDrive argument is not read.
    ''' </summary>
    Public Function GetDisplayName(includeDrive As Boolean) As String
        Dim name As String = CStr(_rootFolder)
        Dim length As Integer
        If String.IsNullOrEmpty(name) Then
            name = Localiser.GetText("Main.msg.ReDi", "Removable Disk")
            length = name.Length
        Else
            length = name.Length - 1
        End If
        If _deviceKind = DeviceKind.Folder OrElse _deviceKind = DeviceKind.IPod OrElse _targetFolder.IsEmpty() Then
            Return name.Substring(0, length)
        Else
            Return name.Substring(0, length) & " (" & CStr(_targetFolder.Path(0)) & ":)"
        End If
    End Function

    ''' <summary>
    ''' Warms the shared icon cache by calling GetIcon and discarding the result.
    ''' </summary>
    Public Shared Sub PreloadIcon(deviceName As String)
        GetIcon(deviceName)
    End Sub

    ''' <summary>
    ''' Returns the cached bitmap for a device name, or builds one under the lock. The device's own
    ''' GetIcon is tried first, then a custom icon, then a removable-drive icon for non-portable
    ''' connections, and finally the small portable-device icon. Before Program.IsStarted is true, a
    ''' cache miss returns Nothing and stores nothing, so a later call can fill the cache.
    ''' </summary>
    Public Shared Function GetIcon(deviceName As String) As Bitmap
        Dim icon As Bitmap = Nothing
        SyncLock _iconCache
            If Not _iconCache.TryGetValue(deviceName, icon) AndAlso Program.IsStarted Then
                Dim device As SyncDevice = DeviceRegistry.GetItemByName(deviceName)
                icon = device.GetIcon()
                If icon Is Nothing Then
                    If IconResources.CustomDeviceIcon IsNot Nothing Then
                        icon = IconResources.CustomDeviceIcon
                    ElseIf device._connectionKind <> FolderKind.Portable AndAlso device._deviceKind <> DeviceKind.PortableDevice Then
                        icon = IconResources.RemovableDriveIcon
                    Else
                        icon = IconResources.GetPortableDeviceIconSmall()
                    End If
                End If
                _iconCache(deviceName) = icon
            End If
        End SyncLock
        Return icon
    End Function

    ''' <summary>
    ''' When UseLibraryLocation is set, callers use this to find the device item that matches a
    ''' library item. A Nothing result makes them target _targetFolder, or an empty path, instead of
    ''' an existing device file.
    ''' </summary>
    Protected Overridable Function ResolveItem(item As MediaFile) As MediaFile
        Return Nothing
    End Function

    Public Overridable Function CanWriteTo(session As TrackSelection, folder As FolderPath) As Boolean
        Return False
    End Function

    Public Overridable Sub OnSyncFinished()
    End Sub

    Public Overridable Function OpenReadStream(path As FilePath2) As Stream
        Return Nothing
    End Function

    Public Overridable Function OpenWriteStream(path As FilePath2, mode As FileMode, length As Integer) As Stream
        Return Nothing
    End Function

    Public Overridable Function OpenItemStream(item As MediaFile, mode As FileMode, length As Integer) As Stream
        Return Nothing
    End Function

    Public Overridable Sub OnFolderCreated(folder As FolderPath)
    End Sub

    Public Overridable Function BuildRenameMap(oldFolder As FolderPath, newFolder As FolderPath) As List(Of KeyValuePair(Of FilePath2, FilePath2))
        Return Nothing
    End Function

    Public Overridable Sub RemoveFolders(folders As IEnumerable(Of FolderPath))
    End Sub

    Public Overridable Function CreatePlaylist(folder As FolderPath, name As String) As PlaylistFile
        Return Nothing
    End Function

    Public Overridable Sub SetPlaylistItems(playlist As PlaylistFile, items As List(Of MediaFile))
    End Sub

    Public Overridable Sub AddPlaylistEntry(playlist As PlaylistFile, path As FilePath2)
    End Sub

    Public Overridable Sub DeletePlaylist(playlist As PlaylistFile)
    End Sub

    Public Overridable Sub WriteSidecarFile(session As TrackSelection, path As FilePath2, data As Byte())
    End Sub

    Public Overridable Sub ReplaceItem(session As TrackSelection, item As MediaFile, path As FilePath2)
    End Sub

    Public Overridable Function CreateItem(session As TrackSelection, item As MediaFile, path As FilePath2, isUpdate As Boolean, artwork As List(Of PictureInfo)) As MediaFile
        Return Nothing
    End Function

    Public Overridable Sub ApplyArtwork(session As TrackSelection, item As MediaFile, artwork As List(Of PictureInfo))
    End Sub

    Public Overridable Sub OnItemDeleted(item As MediaFile)
    End Sub

    Public Overridable Sub UpdateArtwork(session As TrackSelection, item As MediaFile, artwork As List(Of PictureInfo))
    End Sub

    Public Overridable Sub OnItemCopied(item As MediaFile)
    End Sub

    Public Overridable Sub OnItemUpdated(item As MediaFile)
    End Sub

    Public Overridable Sub MarkItemRemoved(item As MediaFile, deleteFile As Boolean)
    End Sub

    Public Overridable Sub MarkItemRemoved(path As FilePath2, deleteFile As Boolean)
    End Sub

    Public Overridable Sub SetItemPath(item As MediaFile, path As FilePath2)
    End Sub

    ''' <summary>
    ''' Marks each item removed and collects the parent folders in a set, so each folder is
    ''' reindexed once at most. Reindexing happens only when reindex is True and uses a fresh
    ''' TrackSelection with no device argument.
    ''' </summary>
    Public Overridable Sub RemoveItems(items As IList(Of MediaFile), deleteFiles As Boolean, reindex As Boolean)
        Dim folders As New HashSet(Of FolderPath)(17, PathComparer.Instance)
        For index As Integer = 0 To items.Count - 1
            MarkItemRemoved(items(index), deleteFiles)
            folders.Add(items(index).Path.GetDirectory())
        Next
        If reindex Then
            DeviceRegistry.IndexPaths(New TrackSelection(), folders, Nothing)
        End If
    End Sub

    Public Overridable Sub SetFileStamp(path As FilePath2, stamp As FileStamp)
    End Sub

    Protected Sub RaiseRefreshing()
        RaiseEvent Refreshing(Me)
    End Sub

    Protected Sub RaiseFolderChanged(folder As FolderPath)
        RaiseEvent FolderChanged(folder)
    End Sub

    ''' <summary>
    ''' Raises ProgressCount with current and total. The path and extra arguments are not forwarded.
    ''' </summary>
    Protected Sub RaiseProgressCount(path As FilePath2, current As Integer, total As Integer, extra As Integer)
        RaiseEvent ProgressCount(current, total)
    End Sub

    Public Sub RenameFile(source As FilePath2, target As FilePath2)
        MoveFileWithAttributes(source, target)
    End Sub

    ''' <summary>
    ''' Moves with overwrite. On UnauthorizedAccessException it retries once after clearing the
    ''' ReadOnly attribute on the target, but only when the target is both read-only and a temp
    ''' file; otherwise the original exception is rethrown unchanged.
    ''' </summary>
    Protected Sub MoveFileWithAttributes(source As FilePath2, target As FilePath2)
        Try
            FileServices.FileServices.FileService.MoveFile(source, target, True, False)
        Catch ex As UnauthorizedAccessException
            Dim attributes As FileAttributes = FileServices.FileServices.FileService.GetAttributes(target, False)
            If (attributes And FileAttributes.ReadOnly) = 0 OrElse Not TempFiles.IsTempFile(target) Then
                Throw
            End If
            FileServices.FileServices.FileService.SetAttributes(target, attributes And Not FileAttributes.ReadOnly, False)
            FileServices.FileServices.FileService.MoveFile(source, target, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Created on first use with this device as owner and then reused for the object's lifetime.
    ''' RebaseRootPath, the removal paths, SyncPlaylist and the save in SyncItems all go through
    ''' this accessor.
    ''' </summary>
    Protected Function GetFolderCache() As TrackLibrary.FileTrackStore
        If _folderCache Is Nothing Then
            _folderCache = New TrackLibrary.FileTrackStore(Me)
        End If
        Return _folderCache
    End Function

    Public Overloads Function Equals(other As SyncDevice) As Boolean Implements IEquatable(Of SyncDevice).Equals
        Return String.Compare(CStr(other._rootFolder), CStr(_rootFolder), StringComparison.OrdinalIgnoreCase) = 0
    End Function

    Public Overridable Function OpenFileStream(path As FilePath2) As Stream
        Return Nothing
    End Function

    ''' <summary>
    ''' True when the folder is locked or the path is not a splittable cue sheet. In that case a
    ''' cue-backed item travels as one whole image file with a .cue sidecar instead of being split
    ''' into per-track files.
    ''' </summary>
    Private Function KeepsCueImage(path As FilePath2) As Boolean
        Return _syncOptions.IsFolderLocked OrElse Not TagReader.IsSplittableCue(path)
    End Function

    ''' <summary>
    ''' Builds the per-path compilation flags that CopyToDevice applies on IPod devices; other kinds
    ''' get Nothing, which disables that step. Music tracks are sorted by Album then AlbumArtist,
    ''' and each run of neighbours with equal values, compared without case, is one album. A
    ''' cue-backed track forms its own group, judged by the tracks of its cue sheet. Each path in a
    ''' group receives the group's single flag.
    ''' </summary>
    Private Function GetCompilationMap() As Dictionary(Of FilePath2, Boolean)
        If _deviceKind <> DeviceKind.IPod Then
            Return Nothing
        End If
        Dim tracks As List(Of MediaFile) = AppState.GetLibraryTracks(MediaKind.Music, False)
        tracks.Sort(New ItemComparer(tracks, New TagCode() {TagCode.Album, TagCode.AlbumArtist}))
        Dim map As New Dictionary(Of FilePath2, Boolean)(tracks.Count, PathComparer2.Instance)
        Dim index As Integer = 0
        Do While index < tracks.Count
            Dim track As MediaFile = tracks(index)
            Dim album As String = track.GetTagValue(TagCode.Album)
            Dim albumArtist As String = track.GetTagValue(TagCode.AlbumArtist)
            Dim startIndex As Integer = index
            Dim isCompilation As Boolean = False
            ' The index advances past the group's first track here, so the inner loop starts
            ' comparing from the next track.
            index += 1
            If track.IsCueBacked() Then
                For Each cueTrack As MediaFile In CueSheetCache.GetCueTrackList(TrackLibrary.GetTrack(track.Path))
                    CheckVariousArtists(cueTrack, isCompilation)
                Next
            Else
                Do While index < tracks.Count
                    track = tracks(index)
                    If String.Compare(track.GetTagValue(TagCode.Album), album, StringComparison.OrdinalIgnoreCase) <> 0 OrElse String.Compare(track.GetTagValue(TagCode.AlbumArtist), albumArtist, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        Exit Do
                    End If
                    CheckVariousArtists(track, isCompilation)
                    index += 1
                Loop
            End If
            ' Writes the shared flag for every path between startIndex and the end of the group.
            For entry As Integer = startIndex To index - 1
                map(tracks(entry).Path) = isCompilation
            Next
        Loop
        Return map
    End Function

    ''' <summary>
    ''' The ByRef flag is only ever set to True and never reset, so one differing track marks the
    ''' whole group as a compilation.
    ''' </summary>
    Private Sub CheckVariousArtists(track As MediaFile, ByRef isCompilation As Boolean)
        If String.Compare(GetArtistTag(track, TagCode.Artist), GetArtistTag(track, TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) <> 0 Then
            isCompilation = True
        End If
    End Sub

    ''' <summary>
    ''' Handles a root prefix that changed. When the target folder no longer starts with _rootPath
    ''' plus a backslash, everything before the target's first backslash is replaced with _rootPath;
    ''' for example "E:\Music\" becomes "F:\Music\" when _rootPath is "F:". With updateSettings set,
    ''' the five settings folders and the folder cache are moved from the old prefix to the new one.
    ''' </summary>
    Public Overridable Sub RebaseRootPath(updateSettings As Boolean)
        Dim target As String = CStr(_targetFolder)
        If Not target.StartsWith(_rootPath & "\", StringComparison.OrdinalIgnoreCase) Then
            Dim separatorIndex As Integer = target.IndexOf("\"c)
            If separatorIndex <> -1 Then
                _targetFolder = New FolderPath(_rootPath & target.Substring(separatorIndex))
                _rootFolder = New FolderPath(_rootPath)
                If updateSettings Then
                    Dim oldRoot As String = target.Substring(0, separatorIndex)
                    RebaseFolder(oldRoot, _syncOptions.MusicFolder)
                    RebaseFolder(oldRoot, _syncOptions.AudiobookFolder)
                    RebaseFolder(oldRoot, _syncOptions.VideoFolder)
                    RebaseFolder(oldRoot, _syncOptions.PodcastFolder)
                    RebaseFolder(oldRoot, _syncOptions.PlaylistFolder)
                    GetFolderCache().RenameFolder(oldRoot, _rootPath)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the folder in place only when it starts with the old prefix followed by a
    ''' backslash, compared without case. Other folders, such as relative ones, are left untouched.
    ''' </summary>
    Private Sub RebaseFolder(oldRoot As String, ByRef folder As FolderPath)
        Dim text As String = folder.ToString()
        If text.StartsWith(oldRoot & "\", StringComparison.OrdinalIgnoreCase) Then
            folder = New FolderPath(_rootPath & text.Substring(oldRoot.Length))
        End If
    End Sub

    Public Overridable Sub OnDisconnected()
    End Sub

    ''' <summary>
    ''' Drops the preview cache and the visited-path set. SyncItems calls this after every
    ''' non-preview run.
    ''' </summary>
    Public Sub ResetSyncState()
        _cachedItems = Nothing
        _cachedFolder = FolderPath.Empty
        _visitedPaths.Clear()
    End Sub

    ''' <summary>
    ''' Syncs an explicit list of items outside the settings-driven flow. Opened items that pass the
    ''' owner filter are queued, and the others raise ItemStatus as already on the device or not
    ''' available. Requests are marked _isQueued, which keeps TransferFile and EncodeTask from
    ''' touching the shared progress weights. The method returns True whether or not anything was
    ''' copied.
    ''' </summary>
    Public Overridable Function ProcessItems(items As IList(Of MediaFile), state As Object) As Boolean
        Dim selected As New List(Of MediaFile)
        For Each item As MediaFile In items
            If item IsNot Nothing AndAlso item.LoadState = LoadState.Opened Then
                If item.GetFileIdentity().MatchesFilter(_nameFilter) Then
                    selected.Add(item)
                ElseIf item.GetFileIdentity() Is Me Then
                    RaiseEvent ItemStatus(Me, state, item.Path, item, ItemStatusKind.AlreadyOnDevice)
                Else
                    RaiseEvent ItemStatus(Me, state, item.Path, item, ItemStatusKind.NotAvailable)
                End If
            End If
        Next
        If selected.Count > 0 Then
            ' Compilation flags are built once per call and shared by every request through the
            ' session.
            Dim session As New TrackSelection() With {.Selected = GetCompilationMap()}
            _errorCount = 0
            _cancelRequested = False
            OnSyncBegin(False, False)
            ' Encoding runs on the configured number of threads at the encoding priority, while
            ' device writes go through one copy thread so that they happen one after another.
            Dim encodeQueue As New TaskQueue(AppSettings2.EncodingThreadCount, AppSettings2.EncodingPriority, False)
            Dim copyQueue As New TaskQueue(1, ThreadPriority.Normal, False)
            Try
                For index As Integer = 0 To selected.Count - 1
                    Dim item As MediaFile = selected(index)
                    Dim target As FilePath2
                    If Not _syncOptions.UseLibraryLocation Then
                        target = GetTargetPath(item)
                    Else
                        Dim existing As MediaFile = ResolveItem(item)
                        ' In library-location mode, the path of the matching device item is the
                        ' target; without a match, the target folder itself is used.
                        target = If(existing Is Nothing, New FilePath2(CStr(_targetFolder)), existing.Path)
                    End If
                    Dim request As New FileTagRequest(session, FileLocation.Copy, item.Path, item, target, Nothing)
                    ' AndAlso binds tighter than OrElse. An item is encoded when it has a target
                    ' format, or when it is a cue-backed track that will be split and is neither a
                    ' podcast nor an audiobook.
                    If GetTargetFormat(item) <> AudioFormat.Unknown OrElse item.IsCueBacked() AndAlso Not KeepsCueImage(item.Path) AndAlso Not item.IsPodcast() AndAlso Not item.IsAudioBook() Then
                        request._isQueued = True
                        request._sourceKind = GetTargetFormat(item)
                        request._location = request._location Or FileLocation.Encode
                        ' The task arguments are request, countWeight, state and the copy queue.
                        ' EncodeTask passes the request on to the copy queue once the temp file is
                        ' ready.
                        encodeQueue.EnqueueTask(New FilterHandler(AddressOf EncodeTask), New Object() {request, True, state, copyQueue}, -1, Nothing, Nothing, Nothing, False, Nothing, Nothing)
                    Else
                        copyQueue.EnqueueTask(New FilterHandler(AddressOf CopyToDevice), New Object() {session, item, target, state}, -1, Nothing, Nothing, Nothing, False, Nothing, Nothing)
                    End If
                Next
                ' The encode queue is awaited first because its tasks still add TransferFile work
                ' to the copy queue. Waiting on the copy queue afterwards therefore covers those
                ' late additions.
                encodeQueue.WaitForWorkers()
                copyQueue.WaitForWorkers()
            Catch ex As Exception
                ' On any failure both queues are aborted before the exception is rethrown.
                ' OnSyncEnd still runs from the Finally block.
                encodeQueue.AbortAll()
                copyQueue.AbortAll()
                Throw
            Finally
                OnSyncEnd(False)
            End Try
        End If
        Return True
    End Function

    Public Overridable Function ProcessPlaylists(playlists As IList(Of PlaylistFile), state As Object) As Boolean
        ' Runs a playlists-only operation for the given playlists with removals forced off, and
        ' converts the result to Boolean.
        Return CBool(RunOperation(SyncMode.PlaylistsOnly, False, playlists, TriState.False, state))
    End Function

    ''' <summary>
    ''' Runs a preview and returns the planned transfers, or Nothing when FillWithRandom is on,
    ''' since random fill picks files only while copying. TryCast also yields Nothing when the run
    ''' returns a Boolean instead of a list.
    ''' </summary>
    Public Function GetPendingTransfers(mode As SyncMode) As List(Of FileTagRequest)
        If _syncOptions.FillWithRandom Then
            Return Nothing
        End If
        Return TryCast(RunOperation(mode, True, Nothing, TriState.UseDefault, Nothing), List(Of FileTagRequest))
    End Function

    Public Function ProcessOperation(mode As SyncMode, state As Object) As Boolean
        Return CBool(RunOperation(mode, False, Nothing, TriState.UseDefault, state))
    End Function

    ''' <summary>
    ''' Collects the sources, then hands them to SyncItemsSimple in Simple mode or to SyncItems
    ''' otherwise. sourceItems maps each path to one MediaFile, and AddSourceItem guards against
    ''' duplicates. When MirrorFolders is set, the music, audiobook and video lists are filled so
    ''' their common root folders can be computed. When playlists are passed in, the library filters
    ''' are skipped and only those playlists feed the run.
    ''' </summary>
    Protected Function RunOperation(mode As SyncMode, isPreview As Boolean, playlists As IList(Of PlaylistFile), showRemovals As TriState, state As Object) As Object
        If Not isPreview Then
            RaiseEvent EnumerateStarted(Me, state)
        End If
        Dim sourceItems As New Dictionary(Of FilePath2, MediaFile)(521, PathComparer2.Instance)
        Dim mirrorFolders As Boolean = _syncOptions.MirrorFolders
        Dim musicItems As New List(Of MediaFile)
        Dim audiobookItems As New List(Of MediaFile)
        Dim videoItems As New List(Of MediaFile)
        Dim syncPlaylists As New List(Of PlaylistFile)
        Dim sourcePlaylists As List(Of PlaylistFile)
        If playlists IsNot Nothing Then
            sourcePlaylists = New List(Of PlaylistFile)(playlists)
        Else
            If (_syncOptions.SourceFilter And LibraryFilter.MusicLibrary) = LibraryFilter.MusicLibrary Then
                Dim filterNames As New List(Of String)
                ' An empty filter-name list becomes a single Nothing entry so the loop still runs
                ' once, using whatever FindFilterByName returns for Nothing.
                If _syncOptions.FilterNames.Count = 0 Then
                    filterNames.Add(Nothing)
                Else
                    filterNames.AddRange(_syncOptions.FilterNames)
                End If
                For Each filterName As String In filterNames
                    For Each track As MediaFile In AppState.GetFilterTracks(AutoPlaylistStore.FindFilterByName(filterName), True)
                        ' AddSourceItem is evaluated last, so a track joins the mirror list only
                        ' when it is newly added to sourceItems.
                        If track.GetFileIdentity().MatchesFilter(_nameFilter) AndAlso track.IsTickedOff() AndAlso AddSourceItem(sourceItems, track) Then
                            If mirrorFolders Then
                                musicItems.Add(track)
                            End If
                        End If
                    Next
                Next
            End If
            If (_syncOptions.SourceFilter And LibraryFilter.AudioBooks) = LibraryFilter.AudioBooks Then
                For Each track As MediaFile In AppState.GetLibraryTracks(MediaKind.AudioBook, False)
                    ' Every library audiobook joins the mirror list before the filter test. Only
                    ' ticked tracks that pass the owner filter become sources.
                    If mirrorFolders Then
                        audiobookItems.Add(track)
                    End If
                    If track.GetFileIdentity().MatchesFilter(_nameFilter) AndAlso track.IsTickedOff() Then
                        AddSourceItem(sourceItems, track)
                    End If
                Next
            End If
            If (_syncOptions.SourceFilter And LibraryFilter.Video) = LibraryFilter.Video Then
                For Each track As MediaFile In AppState.GetLibraryTracks(MediaKind.Video, False)
                    If track.GetFileIdentity().MatchesFilter(_nameFilter) AndAlso track.IsTickedOff() Then
                        If mirrorFolders Then
                            videoItems.Add(track)
                        End If
                        AddSourceItem(sourceItems, track)
                    End If
                Next
            End If
            If (_syncOptions.SourceFilter And LibraryFilter.Folder) = LibraryFilter.Folder Then
                For Each folder As FolderPath In _syncOptions.SourceFolders
                    If DeviceRegistry.PathExists(folder) Then
                        Dim node As New MediaNode2(folder)
                        For Each track As MediaFile In node.GetTracks(FileServices.SearchOption.Recursive)
                            If track.GetFileIdentity().MatchesFilter(_nameFilter) AndAlso track.IsTickedOff() Then
                                If mirrorFolders Then
                                    musicItems.Add(track)
                                End If
                                ' Cue-backed tracks from source folders are expanded into their
                                ' individual cue tracks before being added.
                                If Not track.IsCueBacked() Then
                                    AddSourceItem(sourceItems, track)
                                Else
                                    For Each cueTrack As MediaFile In CueSheetCache.GetCueTrackList(track)
                                        AddSourceItem(sourceItems, cueTrack)
                                    Next
                                End If
                            End If
                        Next
                    End If
                Next
            End If
            If _syncOptions.AllPlaylists Then
                sourcePlaylists = AppState.AppHost.GetAllPlaylists()
            Else
                sourcePlaylists = New List(Of PlaylistFile)
                For Each playlistPath As FilePath2 In _syncOptions.PlaylistPaths
                    Dim found As PlaylistFile = AppState.AppHost.GetPlaylist(playlistPath)
                    If found IsNot Nothing Then
                        sourcePlaylists.Add(found)
                    End If
                Next
            End If
        End If
        For Each playlist As PlaylistFile In sourcePlaylists
            Dim current As PlaylistFile = playlist
            ' Remote playlists are snapshotted into a StreamPlaylist that keeps the original's
            ' name, tracks and location. Runtime state is cleared on smart playlists after their
            ' tracks have been read.
            If current.IsRemote() Then
                Dim streamPlaylist As New StreamPlaylist(current.GetDisplayName())
                streamPlaylist.AppendTracks(current.GetTracks3(TriState.True))
                streamPlaylist.Location = current.Location
                If TypeOf CObj(current) Is SmartPlaylist Then
                    DirectCast(CObj(current), SmartPlaylist).ClearRuntimeState()
                End If
                current = streamPlaylist
            End If
            ' Without CreateFolders, playlist tracks join the main sources and land in the normal
            ' library layout. With CreateFolders, SyncPlaylistFiles later copies them into
            ' per-playlist folders instead.
            If Not _syncOptions.CreateFolders Then
                For Each track As MediaFile In current.GetCachedTracks()
                    If track.GetFileIdentity().MatchesFilter(_nameFilter) Then
                        AddSourceItem(sourceItems, track)
                    End If
                Next
            End If
            If mirrorFolders Then
                musicItems.AddRange(current.GetCachedTracks())
            End If
            syncPlaylists.Add(current)
        Next
        Dim subscriptions As List(Of PodcastFeed)
        If _syncOptions.AllSubscriptions Then
            subscriptions = SubscriptionManager.GetSubscriptionsSnapshot()
        Else
            subscriptions = New List(Of PodcastFeed)
            For Each url As FilePath2 In _syncOptions.SubscriptionUrls
                Dim feed As PodcastFeed = SubscriptionManager.FindByUrl(url)
                If feed IsNot Nothing Then
                    subscriptions.Add(feed)
                End If
            Next
        End If
        For Each feed As PodcastFeed In subscriptions
            For Each episode As PlaylistEntry In feed.Episodes
                ' An episode is synced when IsUnresolved is true and either it is unplayed or
                ' IsDirty is false. Paths already present in sourceItems are not overwritten.
                If episode.IsUnresolved() Then
                    If Not episode.IsPlayed OrElse Not _syncOptions.IsDirty Then
                        If episode.GetFileIdentity().MatchesFilter(_nameFilter) AndAlso Not sourceItems.ContainsKey(episode.Path) Then
                            sourceItems(episode.Path) = episode
                        End If
                    End If
                End If
            Next
        Next
        ' Slot order must match the rootIndex values that GetTargetPath passes: 0 for music, 1 for
        ' audiobooks, 2 for video, 3 for podcasts.
        If mirrorFolders Then
            _sourceRoots(0) = TempFiles.GetRootFolders(musicItems, MediaKind.Music)
            _sourceRoots(1) = TempFiles.GetRootFolders(audiobookItems, MediaKind.AudioBook)
            _sourceRoots(2) = TempFiles.GetRootFolders(videoItems, MediaKind.Video)
            _sourceRoots(3) = New List(Of FolderPath) From {AppState.ServiceHub.LibraryService.PodcastFolder}
        End If
        If mode = SyncMode.Simple Then
            Return SyncItemsSimple(isPreview, sourceItems, state)
        Else
            Return SyncItems(mode, isPreview, showRemovals, sourceItems, syncPlaylists, state)
        End If
    End Function

    ''' <summary>
    ''' Compares the sources with the device listing and builds copy and update requests keyed by
    ''' source path. It also picks device files and playlists to remove, then either runs the
    ''' transfers, returns them sorted for a preview, or fills the device at random. The return
    ''' value is True, False when the user declines removals, or the transfer list in preview mode.
    ''' </summary>
    Protected Overridable Function SyncItems(mode As SyncMode, isPreview As Boolean, showRemovals As TriState, sourceItems As Dictionary(Of FilePath2, MediaFile), playlists As IList(Of PlaylistFile), state As Object) As Object
        ' The stamp file in the data folder, named after the device id, records when this device
        ' last synced.
        Dim stampFile As FilePath2 = TempFiles.ResolveFile(AppEnvironment.DataFolder, TempFiles.SanitizeFileName(_deviceId & ".dat"))
        _lastSyncTime = FileServices.FileServices.FileService.GetLastWriteTime(stampFile)
        ' A stamp time equal to MinValue is treated as no previous sync. MaxValue makes every
        ' "newer than last sync" test fail, and the Finally block then creates the stamp file
        ' instead of touching it.
        If DateTime.Compare(_lastSyncTime, DateTime.MinValue) = 0 Then
            _lastSyncTime = DateTime.MaxValue
        End If
        Dim session As New TrackSelection(ContextKind.Sync)
        ' The cached listing from a preview is reused only on a real run aimed at the same target
        ' folder.
        Dim useCache As Boolean = Not isPreview AndAlso _cachedItems IsNot Nothing AndAlso _targetFolder = _cachedFolder
        _errorCount = 0
        _cancelRequested = False
        OnSyncBegin(isPreview, useCache)
        Try
            Dim deviceItems As List(Of MediaFile)
            If useCache Then
                deviceItems = _cachedItems
            Else
                _visitedPaths.Clear()
                Dim musicNode As New MediaNode2(GetMusicFolder())
                musicNode.SetSettings(Me)
                Dim hasAudiobooks As Boolean = False
                Dim hasVideo As Boolean = False
                ' Scans the sources for audiobooks and video so that their device folders are
                ' listed even when the matching library filter is off.
                For Each item As MediaFile In sourceItems.Values
                    Select Case item.Category
                        Case MediaKind.AudioBook
                            hasAudiobooks = True
                        Case MediaKind.Video
                            hasVideo = True
                    End Select
                Next
                ' NoMetadata is passed so the device scan lists files without reading their tags.
                Dim listOption As FileServices.SearchOption = FileServices.SearchOption.Recursive Or FileServices.SearchOption.NoMetadata
                deviceItems = musicNode.GetTracks(listOption)
                If (_syncOptions.SourceFilter And LibraryFilter.AudioBooks) = LibraryFilter.AudioBooks OrElse hasAudiobooks Then
                    Dim audiobookNode As New MediaNode2(GetAudiobookFolder())
                    audiobookNode.SetSettings(Me)
                    deviceItems.AddRange(audiobookNode.GetTracks(listOption))
                End If
                If (_syncOptions.SourceFilter And LibraryFilter.Video) = LibraryFilter.Video OrElse hasVideo Then
                    Dim videoNode As New MediaNode2(GetVideoFolder())
                    videoNode.SetSettings(Me)
                    deviceItems.AddRange(videoNode.GetTracks(listOption))
                End If
                ' The podcast folder is listed on every fresh scan, with its node marked as a
                ' podcast location.
                Dim podcastNode As New MediaNode2(GetPodcastFolder())
                podcastNode.SetSettings(Me)
                podcastNode.Location.Kind = PlaylistKind.Podcast
                deviceItems.AddRange(podcastNode.GetTracks(listOption))
            End If
            ' A real run discards the cache, while a preview keeps its listing for the next real
            ' run.
            If Not isPreview Then
                _cachedItems = Nothing
                _cachedFolder = FolderPath.Empty
            Else
                _cachedItems = deviceItems
                _cachedFolder = _targetFolder
            End If
            ' deviceMap keeps the first item for each device path. unmatched starts with every
            ' device path and loses each path that a source claims, so whatever is left at the end
            ' is a removal candidate.
            Dim deviceMap As New Dictionary(Of FilePath2, MediaFile)(deviceItems.Count, PathComparer2.Instance)
            Dim unmatched As New HashSet(Of FilePath2)(deviceItems.Count, PathComparer2.Instance)
            For Each deviceItem As MediaFile In deviceItems
                If unmatched.Add(deviceItem.Path) Then
                    deviceMap(deviceItem.Path) = deviceItem
                End If
            Next
            Dim requests As New Dictionary(Of FilePath2, FileTagRequest)(sourceItems.Count, PathComparer2.Instance)
            For Each pair As KeyValuePair(Of FilePath2, MediaFile) In sourceItems
                Dim sourcePath As FilePath2 = pair.Key
                Dim source As MediaFile = pair.Value
                If source.LoadState = LoadState.Opened Then
                    Dim targetPath As FilePath2
                    Dim existing As MediaFile
                    If _syncOptions.UseLibraryLocation Then
                        existing = ResolveItem(source)
                        If existing Is Nothing Then
                            targetPath = FilePath2.Empty
                        Else
                            targetPath = existing.Path
                        End If
                    Else
                        targetPath = GetTargetPath(source)
                    End If
                    ' An empty target occurs only when UseLibraryLocation finds no device item.
                    ' The request then copies into the target folder.
                    If targetPath.IsEmpty() Then
                        requests(sourcePath) = New FileTagRequest(session, FileLocation.Copy, sourcePath, source, CType(_targetFolder, FilePath2), Nothing)
                    ElseIf Not deviceMap.TryGetValue(targetPath, existing) Then
                        requests(sourcePath) = New FileTagRequest(session, FileLocation.Copy, sourcePath, source, targetPath, Nothing)
                    ElseIf unmatched.Remove(targetPath) Then
                        ' The device copy is updated when the source changed after the last sync,
                        ' or when the device file's timestamp is later than 2005 and the source is
                        ' more than 12 hours newer. For example, a source edited 13 hours after
                        ' the device file qualifies, while one edited 11 hours after does not
                        ' unless it is newer than the last sync.
                        If DateTime.Compare(source.DateModified, _lastSyncTime) > 0 OrElse existing.DateModified.Year > 2005 AndAlso DateTime.Compare(source.DateModified, existing.DateModified.AddHours(12.0)) > 0 Then
                            Dim request As FileTagRequest = Nothing
                            If requests.TryGetValue(sourcePath, request) Then
                                request._location = request._location Or FileLocation.Update
                            Else
                                requests(sourcePath) = New FileTagRequest(session, FileLocation.Update, sourcePath, source, targetPath, existing)
                            End If
                        End If
                    End If
                End If
            Next
            ' AndAlso binds tighter than OrElse. Removals happen when the caller forces them with
            ' True, or in Normal mode with UseDefault when the ShowPreview setting is on.
            Dim removeItems As Boolean = showRemovals = TriState.True OrElse mode = SyncMode.Normal AndAlso showRemovals = TriState.UseDefault AndAlso _syncOptions.ShowPreview
            Dim removals As New List(Of MediaFile)
            If removeItems Then
                For Each devicePath As FilePath2 In unmatched
                    ' With CreateFolders, files under the playlist folder belong to
                    ' SyncPlaylistFiles, so they are not treated as orphans here.
                    If _syncOptions.CreateFolders Then
                        Dim playlistFolder As FolderPath = GetPlaylistFolder()
                        If playlistFolder.IsUnderPathString(devicePath) Then
                            Continue For
                        End If
                    End If
                    Dim removal As MediaFile = Nothing
                    If deviceMap.TryGetValue(devicePath, removal) Then
                        removals.Add(removal)
                    End If
                Next
            End If
            ' Device playlists are matched to source playlists by display name, compared without
            ' case. When removals are on, unmatched device playlists become obsolete and are
            ' deleted after the transfers.
            Dim existingPlaylists As New Dictionary(Of String, PlaylistFile)(17, StringComparer.OrdinalIgnoreCase)
            Dim obsoletePlaylists As New List(Of PlaylistFile)
            Dim hasPlaylists As Boolean = playlists IsNot Nothing AndAlso playlists.Count > 0
            If hasPlaylists AndAlso _syncOptions.IsExtended() Then
                Dim devicePlaylists As List(Of PlaylistFile) = GetPlaylists(GetPlaylistFolder())
                Dim keptNames As New HashSet(Of String)(devicePlaylists.Count, StringComparer.OrdinalIgnoreCase)
                For Each devicePlaylist As PlaylistFile In devicePlaylists
                    existingPlaylists(devicePlaylist.GetDisplayName()) = devicePlaylist
                Next
                For Each playlist As PlaylistFile In playlists
                    Dim match As PlaylistFile = Nothing
                    If existingPlaylists.TryGetValue(playlist.GetDisplayName(), match) Then
                        keptNames.Add(playlist.GetDisplayName())
                    End If
                Next
                If removeItems Then
                    For Each devicePlaylist As PlaylistFile In devicePlaylists
                        If Not keptNames.Contains(devicePlaylist.GetDisplayName()) Then
                            obsoletePlaylists.Add(devicePlaylist)
                        End If
                    Next
                End If
            End If
            ' Compilation flags are computed after the planning stage and are read by CopyToDevice
            ' through the session.
            session.Selected = GetCompilationMap()
            Try
                ' The normal branch handles every mode except Normal with FillWithRandom, which
                ' goes to the random-fill branch below.
                If mode <> SyncMode.Normal OrElse Not _syncOptions.FillWithRandom Then
                    Dim queue As New List(Of FileTagRequest)
                    Dim totalCount As Integer = 0
                    Dim totalWeight As Integer = 0
                    For Each request As FileTagRequest In requests.Values
                        totalCount += 1
                        totalWeight += 10
                        ' NeedsEncoding also sets the Encode or SetVolume flag on the request, so
                        ' it prepares the request as well as testing it. For example, five
                        ' requests with two needing encoding give a count of 5 and a weight of 50
                        ' plus 40, which is 90.
                        If NeedsEncoding(request) Then
                            totalWeight += 20
                        End If
                        queue.Add(request)
                    Next
                    requests = Nothing
                    ' With CreateFolders, each playlist entry counts as one unit of work with
                    ' weight 10; a playlist whose path array throws adds nothing. Every kept and
                    ' obsolete playlist then adds one unit of work and weight 4, which matches the
                    ' 2 plus 2 that SyncPlaylist and SyncPlaylistFiles report.
                    If hasPlaylists Then
                        If _syncOptions.CreateFolders Then
                            For Each playlist As PlaylistFile In playlists
                                Try
                                    Dim entryCount As Integer = playlist.GetPathArray().Length
                                    totalCount += entryCount
                                    totalWeight += entryCount * 10
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                        totalCount += playlists.Count + obsoletePlaylists.Count
                        totalWeight += (playlists.Count + obsoletePlaylists.Count) * 4
                    End If
                    _totalWork = totalCount + removals.Count
                    _completedWork = 0
                    _totalWeight = totalWeight
                    _completedWeight = 0
                    Dim transfers As New List(Of FileTagRequest)
                    ' A preview lists the deletions first as Delete requests, then the planned
                    ' copies and updates, and sorts everything before returning.
                    If isPreview Then
                        For Each removal As MediaFile In removals
                            transfers.Add(New FileTagRequest(session, FileLocation.Delete, removal.Path, removal, removal.Path, removal))
                        Next
                        transfers.AddRange(queue)
                    Else
                        RaiseListChanged(state)
                        If removals.Count > 0 Then
                            ' Declining the prompt returns False before any file changes. The
                            ' Finally blocks still update the stamp file, save the folder cache
                            ' and run OnSyncEnd.
                            If _syncOptions.ConfirmDeletes AndAlso Not ConfirmRemoval(state, removals) Then
                                Return False
                            End If
                            ' RemoveFiles reports one unit of weight per removed item, so the
                            ' total grows by the same amount first.
                            _totalWeight += removals.Count
                            RemoveFiles(removals, state)
                        End If
                        If totalWeight > 0 Then
                            Dim encodeQueue As New TaskQueue(AppSettings2.EncodingThreadCount, AppSettings2.EncodingPriority, False)
                            Dim copyQueue As New TaskQueue(1, ThreadPriority.Normal, False)
                            Try
                                For Each request As FileTagRequest In queue
                                    ' Requests needing work go to the encode queue, which forwards
                                    ' them to the copy queue when ready. The rest go straight to
                                    ' the copy queue. The encode queue is awaited first because
                                    ' its tasks still add to the copy queue.
                                    If NeedsEncoding(request) Then
                                        encodeQueue.EnqueueTask(New FilterHandler(AddressOf EncodeTask), New Object() {request, False, state, copyQueue}, -1, Nothing, Nothing, Nothing, False, Nothing, Nothing)
                                    Else
                                        copyQueue.EnqueueTask(New FilterHandler(AddressOf TransferFile), New Object() {request, state}, -1, Nothing, Nothing, Nothing, False, Nothing, Nothing)
                                    End If
                                Next
                                encodeQueue.WaitForWorkers()
                                copyQueue.WaitForWorkers()
                            Catch ex As ThreadAbortException
                                encodeQueue.AbortAll()
                                copyQueue.AbortAll()
                            End Try
                        End If
                    End If
                    ' Set by AbortWithError during transfers. The exception skips playlists and
                    ' cleanup and is swallowed by the Catch at the end of this Try.
                    If _cancelRequested Then
                        Throw New WifiSyncAbortException()
                    End If
                    If hasPlaylists Then
                        For Each playlist As PlaylistFile In playlists
                            ' In an extended preview, each playlist appears as a pseudo item whose
                            ' size is the playlist file's length. IPod targets show "[iPod
                            ' Database]" as the destination; other targets show a file in the
                            ' playlist folder with the configured extension.
                            If isPreview AndAlso _syncOptions.IsExtended() Then
                                Dim playlistItem As New MediaFile() With {.Category = MediaKind.Playlist, .Path = playlist.GetPath()}
                                playlistItem.SetFileSizeValue(FileServices.FileServices.FileService.GetFileStamp(playlist.GetPath()).Length)
                                Dim displayName As String
                                If Not TypeOf Me Is WifiSyncServer Then
                                    displayName = Localiser.GetText("Main.menu.Playlist", "Playlist") & " '" & playlist.GetDisplayName() & "'"
                                Else
                                    displayName = playlist.GetPath().GetNameWithoutExtension() & ".m3u"
                                End If
                                playlistItem.SetTagValue(TagCode.DisplayTitle, displayName)
                                transfers.Add(New FileTagRequest(session, FileLocation.Copy, playlist.GetPath(), playlistItem, If(_deviceKind = DeviceKind.IPod, New FilePath2("[iPod Database]"), TempFiles.ResolveFile(_syncOptions.PlaylistFolder, playlist.GetDisplayName() & GetPlaylistExtension())), playlistItem))
                            End If
                            If Not _syncOptions.CreateFolders Then
                                If Not isPreview Then
                                    Try
                                        ' Thread aborts are swallowed by the empty Catch and then
                                        ' rethrown by the runtime. Other errors are logged and the
                                        ' weight of 2 is still counted so progress can reach the
                                        ' total; RethrowIfAbort propagates the sync abort signal.
                                        SyncPlaylist(playlist, existingPlaylists, state)
                                    Catch ex As ThreadAbortException
                                    Catch ex As Exception
                                        ErrorLog.LogWithTimestamp("Add playlist """ & playlist.GetPath() & """ " & ex.Message)
                                        RethrowIfAbort(ex)
                                        Interlocked.Add(_completedWeight, 2)
                                        RaiseEvent PlaylistError(Me, state, playlist.GetPath(), playlist, ex)
                                    End Try
                                End If
                            Else
                                SyncPlaylistFiles(session, isPreview, playlist, existingPlaylists, state, transfers)
                            End If
                        Next
                    End If
                    ' The sorted preview list is returned here, so a preview never deletes
                    ' playlists or folders.
                    If isPreview Then
                        transfers.Sort(New QueueOrderComparer())
                        Return transfers
                    End If
                    Dim removedFolders As New List(Of FolderPath)
                    ' Obsolete device playlists are deleted. Errors other than the abort signal
                    ' are ignored. With CreateFolders, their per-playlist folders are also
                    ' collected for RemoveFolders.
                    For Each obsolete As PlaylistFile In obsoletePlaylists
                        If _syncOptions.CreateFolders Then
                            removedFolders.Add(FolderPath.Combine(GetPlaylistFolder(), obsolete.GetDisplayName()))
                        End If
                        Try
                            DeletePlaylist(obsolete)
                        Catch ex As Exception
                            RethrowIfAbort(ex)
                        End Try
                    Next
                    If removedFolders.Count > 0 Then
                        RemoveFolders(removedFolders)
                    End If
                Else
                    ' Random fill shuffles every source item using the now-playing shuffle
                    ' settings, then copies from the front of the shuffled list until space runs
                    ' out. _totalWork is set to -1 here instead of a count.
                    Dim shuffled As List(Of MediaFile) = New TrackQueue(New List(Of MediaFile)(sourceItems.Values), True, AppSettings.NowPlayingSettings.ShuffleMode, -AppSettings.NowPlayingSettings.ShuffleSameArtistBias, AppSettings.NowPlayingSettings.ShuffleGenreBias, AppSettings.NowPlayingSettings.ShuffleInAlbum, RepeatMode.None, 0).ToTrackList()
                    _totalWork = -1
                    _completedWork = 0
                    RaiseListChanged(state)
                    If shuffled IsNot Nothing Then
                        RemoveFiles(removals, state)
                        Dim position As Integer = 0
                        Dim lastIndex As Integer = shuffled.Count
                        Dim usedBytes As ULong = 0UL
                        Dim capacity As ULong = GetFolderSize(Nothing)
                        For Each candidate As MediaFile In shuffled
                            Dim request As FileTagRequest = Nothing
                            ' Only shuffled tracks with a planned request are copied. An Update
                            ' request first removes the old device copy.
                            If requests.TryGetValue(candidate.Path, request) Then
                                request._isQueued = True
                                If (request._location And FileLocation.Update) = FileLocation.Update Then
                                    RemoveFile(request._replacement, state)
                                End If
                                ' The size is rounded up to the next multiple of 4096 bytes, and
                                ' an exact multiple gains one extra block. For example, 10000
                                ' bytes becomes 12288 and 8192 bytes also becomes 12288.
                                Dim requiredBytes As ULong = CULng((candidate.GetScaledFileSize() \ 4096L + 1L) * 4096L)
                                ' Free space is reduced by a 4096000-byte reserve before
                                ' comparing.
                                Dim availableBytes As Long = CLng(GetFreeSpace()) - 4096000L
                                ' Makes room by evicting device copies from the tail of the
                                ' shuffled list. A tail entry qualifies only if it has a request
                                ' whose _replacement exists and CanRemoveFile allows its deletion.
                                ' When the tail index meets the current position, Exit For ends
                                ' the whole fill loop, not just this search.
                                Do While requiredBytes > availableBytes
                                    Dim evicted As FileTagRequest = Nothing
                                    Do
                                        lastIndex -= 1
                                        If lastIndex <= position Then
                                            Exit For
                                        End If
                                    Loop While Not requests.TryGetValue(shuffled(lastIndex).Path, evicted) OrElse evicted._replacement Is Nothing OrElse Not CanRemoveFile(evicted._replacement.Path)
                                    availableBytes += evicted._replacement.GetScaledFileSize()
                                    RemoveFile(evicted._replacement, state)
                                    removals.Add(evicted._replacement)
                                Loop
                                If NeedsEncoding(request) Then
                                    PrepareFile(request)
                                End If
                                TransferFile(request, state)
                                ' After TransferFile, _replacement holds the created device item
                                ' when the copy succeeded, so its real size rounded to 4096-byte
                                ' blocks is counted; otherwise the estimate is used. Filling stops
                                ' once used bytes reach the capacity minus the same reserve.
                                If request._replacement Is Nothing Then
                                    usedBytes += requiredBytes
                                Else
                                    usedBytes += CULng((request._replacement.FileSizeCache \ 4096 + 1) * 4096)
                                End If
                                If usedBytes >= capacity - 4096000UL Then
                                    Exit For
                                End If
                            End If
                            position += 1
                        Next
                    End If
                End If
                ' SyncCompleted and Finished are raised, and folders reindexed, only when
                ' something was removed. Each affected folder is indexed once because the folders
                ' are collected in a set.
                If removals.Count > 0 Then
                    RaiseEvent SyncCompleted(Me, state)
                    Try
                        Dim folders As New HashSet(Of FolderPath)(PathComparer.Instance)
                        For Each removal As MediaFile In removals
                            folders.Add(removal.Path.GetDirectory())
                        Next
                        DeviceRegistry.IndexPaths(session, folders, Me)
                    Finally
                        RaiseEvent Finished(Me)
                    End Try
                End If
            Catch ex As WifiSyncAbortException
            Finally
                ' On real runs the WifiSyncServer subclass gets its completed weight forced to
                ' Integer.MaxValue before a final progress event. The stamp file is then created
                ' or touched so the next run compares against this sync's time.
                If Not isPreview Then
                    If TypeOf Me Is WifiSyncServer Then
                        _completedWeight = Integer.MaxValue
                        RaiseProgress(state)
                    End If
                    If DateTime.Compare(_lastSyncTime, DateTime.MaxValue) = 0 Then
                        FileServices.FileServices.FileService.CreateEmptyFile(stampFile, True)
                    Else
                        FileServices.FileServices.FileService.SetLastWriteTime(stampFile, DateTime.UtcNow, True)
                    End If
                End If
                ' The folder cache is saved for previews and real runs alike, including after a
                ' declined removal prompt.
                GetFolderCache().SaveStore()
            End Try
        Finally
            OnSyncEnd(isPreview)
            ' Real runs clear the per-run caches. Non-WifiSyncServer devices report their new free
            ' space from a background task so the caller is not held up by GetFreeSpace.
            If Not isPreview Then
                ResetSyncState()
                If Not TypeOf Me Is WifiSyncServer Then
                    Task.Factory.StartNew(Sub() RaiseEvent SizeChanged(Me, GetFreeSpace()))
                End If
            End If
        End Try
        Return True
    End Function

    Protected Overridable Function SyncItemsSimple(isPreview As Boolean, sourceItems As Dictionary(Of FilePath2, MediaFile), state As Object) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Lets broad Catch blocks swallow ordinary errors while still passing the sync abort signal up
    ''' to SyncItems.
    ''' </summary>
    Private Sub RethrowIfAbort(ex As Exception)
        If TypeOf ex Is WifiSyncAbortException Then
            Throw ex
        End If
    End Sub

    ''' <summary>
    ''' Adds a source and reports whether it was new. A cue track whose image is kept collapses to
    ''' the whole-file library track under the file path. A plain file is keyed by its path. A split
    ''' cue track is keyed by path plus "#" plus its track number, for example "album.flac#3", so
    ''' each track of one image gets its own entry.
    ''' </summary>
    Private Function AddSourceItem(items As Dictionary(Of FilePath2, MediaFile), item As MediaFile) As Boolean
        Dim itemPath As FilePath2 = item.Path
        If item.IsCueBacked() AndAlso KeepsCueImage(itemPath) Then
            If items.ContainsKey(itemPath) Then
                Return False
            End If
            items(itemPath) = TrackLibrary.GetTrack(itemPath)
            Return True
        End If
        If Not item.IsCueBacked() Then
            If items.ContainsKey(itemPath) Then
                Return False
            End If
            items(itemPath) = item
            Return True
        End If
        Dim key As String = itemPath & "#" & item.GetTagValue(TagCode.TrackNo)
        If Not items.ContainsKey(CType(key, FilePath2)) Then
            items(CType(key, FilePath2)) = item
            Return True
        End If
        Return False
    End Function

    Public Sub RaiseListChanged(state As Object)
        RaiseEvent ListChanged(Me, state)
    End Sub

    ''' <summary>
    ''' Flags the run as cancelled so SyncItems stops after the queues drain, then throws the abort
    ''' signal that RethrowIfAbort lets through.
    ''' </summary>
    Protected Sub AbortWithError(ex As Exception)
        _cancelRequested = True
        Throw New WifiSyncAbortException(ex)
    End Sub

    ''' <summary>
    ''' Any playlist type other than M3u, M3u8 and Wpl gets the ".pla" extension.
    ''' </summary>
    Protected Function GetPlaylistExtension() As String
        Select Case _syncOptions.PlaylistType
            Case PlaylistFormat.M3u
                Return ".m3u"
            Case PlaylistFormat.M3u8
                Return ".m3u8"
            Case PlaylistFormat.Wpl
                Return ".wpl"
            Case Else
                Return ".pla"
        End Select
    End Function

    ''' <summary>
    ''' Only Copy and Update requests are examined. Encoding is chosen with the same rule
    ''' ProcessItems uses and records the target format on the request. Otherwise, when replay gain
    ''' is applied and the source is MP3 or AAC with gain values, SetVolume is flagged instead.
    ''' Either way, the flag stays on the request for PrepareFile.
    ''' </summary>
    Private Function NeedsEncoding(request As FileTagRequest) As Boolean
        If (request._location And FileLocation.Copy) = FileLocation.Copy OrElse (request._location And FileLocation.Update) = FileLocation.Update Then
            Dim source As MediaFile = request._original
            Dim sourceFormat As AudioFormat = TagReader.GetAudioFormat(source)
            If GetTargetFormat(source) <> AudioFormat.Unknown OrElse source.IsCueBacked() AndAlso Not KeepsCueImage(source.Path) AndAlso Not source.IsPodcast() AndAlso Not source.IsAudioBook() Then
                request._sourceKind = GetTargetFormat(source)
                request._location = request._location Or FileLocation.Encode
                Return True
            End If
            If _syncOptions.ApplyReplayGain AndAlso source.HasReplayGain() Then
                If sourceFormat = AudioFormat.Mp3 OrElse sourceFormat = AudioFormat.Aac Then
                    request._location = request._location Or FileLocation.SetVolume
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Unpacks the TaskQueue argument array, which holds the request and the state.
    ''' </summary>
    Private Function TransferFile(parameters As Object) As Boolean
        Dim args As Object() = DirectCast(parameters, Object())
        Return TransferFile(DirectCast(args(0), FileTagRequest), args(1))
    End Function

    ''' <summary>
    ''' Reports 2 units of weight before the copy and 8 after, matching the 10 per request counted
    ''' in SyncItems; requests marked _isQueued report nothing. On success, the created device item
    ''' and its path are written back to the request. SyncPlaylistFiles and the random fill read
    ''' them from there.
    ''' </summary>
    Private Function TransferFile(request As FileTagRequest, state As Object) As Boolean
        Dim replacement As MediaFile
        Dim original As MediaFile = request._original
        If Not request._isQueued Then
            Interlocked.Increment(_completedWork)
            Interlocked.Add(_completedWeight, 2)
        End If
        Dim targetPath As FilePath2 = request._targetPath
        replacement = request._replacement
        ' An update copies a clone of the library item that carries over the device copy's play
        ' count, so that count is not lost when the file is replaced.
        If (request._location And FileLocation.Update) = FileLocation.Update Then
            Dim updated As MediaFile = original.Clone()
            If replacement IsNot Nothing Then
                updated.PlayCount = replacement.PlayCount
            End If
            replacement = CopyToDevice(request._tracker, updated, request._tempPath, targetPath, True, state)
        ElseIf (request._location And FileLocation.Copy) = FileLocation.Copy Then
            replacement = CopyToDevice(request._tracker, original, request._tempPath, targetPath, False, state)
        End If
        If replacement IsNot Nothing Then
            request._replacement = replacement
            request._targetPath = replacement.Path
        End If
        If Not request._isQueued Then
            Interlocked.Add(_completedWeight, 8)
        End If
        RaiseProgress(state)
        Return False
    End Function

    ''' <summary>
    ''' Prepares one request on an encode thread and then queues its transfer. If preparation fails
    ''' while the Encode flag is still set, no transfer is queued. A failed replay-gain preparation
    ''' still queues the copy of the source. The 20 units of encoding weight are reported in either
    ''' case; when countWeight is True the total grows by 20 as well, because those callers did not
    ''' count it ahead.
    ''' </summary>
    Private Function EncodeTask(parameters As Object) As Boolean
        Dim args As Object() = DirectCast(parameters, Object())
        Dim request As FileTagRequest = DirectCast(args(0), FileTagRequest)
        Dim state As Object
        Dim item As MediaFile
        Dim itemPath As FilePath2
        Dim countWeight As Boolean = CBool(args(1))
        state = args(2)
        Dim copyQueue As TaskQueue = DirectCast(args(3), TaskQueue)
        item = request._original
        itemPath = item.Path
        Try
            RaiseEvent ItemDeleting(Me, state, itemPath, item)
            PrepareFile(request)
            RaiseEvent ItemPrepared(Me, state, itemPath, item)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.LogWithTimestamp("Encode " & itemPath)
            RaiseEvent ItemEncodeFailed(Me, state, itemPath, item, ex)
            If (request._location And FileLocation.Encode) = FileLocation.Encode Then
                Return False
            End If
        Finally
            If Not request._isQueued Then
                Interlocked.Add(_completedWeight, 20)
                If countWeight Then
                    Interlocked.Add(_totalWeight, 20)
                End If
            End If
        End Try
        copyQueue.EnqueueTask(New FilterHandler(AddressOf TransferFile), New Object() {request, state}, -1, Nothing, Nothing, Nothing, False, Nothing, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Produces the temp file that TransferFile copies. Encoding uses the target format, falling
    ''' back to the source format when encoding was chosen only to split a cue track. The
    ''' two-argument If takes the settings from CreateStorage unless it returns Nothing, and
    ''' otherwise uses the portable preset. The gain path copies the source to a temp file, clears
    ''' SetVolume, sets Copy and applies gain to the temp file. Thread priority returns to Normal in
    ''' the Finally block.
    ''' </summary>
    Private Sub PrepareFile(request As FileTagRequest)
        Dim item As MediaFile = request._original.Clone()
        item.Artwork.Clear()
        Try
            Dim format As AudioFormat
            If (request._location And FileLocation.Encode) = FileLocation.Encode Then
                format = GetTargetFormat(item)
                If format = AudioFormat.Unknown Then
                    format = GetSourceFormat(item)
                End If
                Thread.CurrentThread.Priority = AppSettings2.EncodingPriority
                request._tempPath = TagReader.EncodeFile(Nothing, item, If(_syncOptions.CreateStorage(), TagReader.GetEncoderSettings(format, EncodingPreset.Portable)), 0, _syncOptions.ApplyReplayGain, _syncOptions.ReplayGainMode, False, False).Path
                ' Clearing Encode marks the work as done, which EncodeTask uses to tell a failed
                ' encode from a finished one.
                request._location = request._location And Not FileLocation.Encode
                Return
            End If
            Dim tempPath As FilePath2 = TempFiles.CreateTempFile(item.Path.GetExtension())
            DeviceRegistry.CopyItem(request._tracker, item, tempPath, False)
            Thread.CurrentThread.Priority = AppSettings2.EncodingPriority
            request._tempPath = tempPath
            ' Not binds tighter than And, and And tighter than Or, so this clears SetVolume and
            ' then sets Copy.
            request._location = request._location And Not FileLocation.SetVolume Or FileLocation.Copy
            TagReader.GainCalculatorInstance.ApplyGain(tempPath, _syncOptions.ReplayGainMode)
        Finally
            Thread.CurrentThread.Priority = ThreadPriority.Normal
        End Try
    End Sub

    ''' <summary>
    ''' TaskQueue entry point used by ProcessItems; the arguments are session, item, target and
    ''' state. It passes no encoded path and reduces the result to success or failure.
    ''' </summary>
    Private Function CopyToDevice(parameters As Object) As Boolean
        Dim args As Object() = DirectCast(parameters, Object())
        Return CopyToDevice(DirectCast(args(0), TrackSelection), DirectCast(args(1), MediaFile), FilePath2.Empty, DirectCast(args(2), FilePath2), False, args(3)) IsNot Nothing
    End Function

    ''' <summary>
    ''' Helper for subclasses. Because the target path passed on is empty, CopyToDevice stops after
    ''' adjusting tags and returns the prepared copy without creating a device item. The temp files
    ''' behind that copy stay in place.
    ''' </summary>
    Protected Function EncodeItem(session As TrackSelection, item As MediaFile, state As Object) As MediaFile
        If GetTargetFormat(item) = AudioFormat.Unknown Then
            Return CopyToDevice(session, item, FilePath2.Empty, FilePath2.Empty, False, state)
        Else
            Thread.CurrentThread.Priority = AppSettings2.EncodingPriority
            Try
                Dim encodedPath As FilePath2 = TagReader.EncodeFile(session, item, If(_syncOptions.CreateStorage(), TagReader.GetEncoderSettings(GetTargetFormat(item), EncodingPreset.Portable)), 0, _syncOptions.ApplyReplayGain, _syncOptions.ReplayGainMode, False, False).Path
                Return CopyToDevice(session, item, encodedPath, FilePath2.Empty, False, state)
            Finally
                Thread.CurrentThread.Priority = ThreadPriority.Normal
            End Try
        End If
    End Function

    ''' <summary>
    ''' Works on a clone of the source. The clone gets its tags, lyrics and artwork adjusted, is
    ''' rewritten into a temp file when anything changed, and is then handed to CreateItem. Sidecar
    ''' files follow. The return value is the created device item, the prepared copy when targetPath
    ''' is empty, or Nothing on failure. Temp files are removed in the Finally block when a target
    ''' path is known.
    ''' </summary>
    Private Function CopyToDevice(session As TrackSelection, source As MediaFile, encodedPath As FilePath2, targetPath As FilePath2, isUpdate As Boolean, state As Object) As MediaFile
        Dim filesToDelete As New List(Of FilePath2)
        Dim copy As MediaFile
        Dim artwork As List(Of PictureInfo)
        Dim retag As Boolean = False
        Dim cover As PictureInfo
        Dim sourcePath As FilePath2
        Dim format As AudioFormat
        Dim copiedFile As FilePath2 = FilePath2.Empty
        copy = source.Clone()
        Dim isOriginalFile As Boolean = encodedPath.IsEmpty()
        ' For an encoded file the copy points at the encoder output and its tag info is reset.
        ' When replay gain was not applied during encoding, the source's gain values are restored
        ' onto the copy. The encoded file is also queued for deletion.
        If Not isOriginalFile Then
            copy.Path = encodedPath
            Dim replayGain As ReplayGainList = source.GetReplayGainSet()
            copy.ResetTagInfo(True, False)
            If Not _syncOptions.ApplyReplayGain Then
                copy.SetReplayGainSet(replayGain)
                If source.HasReplayGain() Then
                    copy.SetTagValue(TagCode.FileReplayGain, TagReader.GetReplayGain(source.Path).FormatTags(Nothing))
                End If
            End If
            retag = True
            copiedFile = encodedPath
            filesToDelete.Add(encodedPath)
        End If
        sourcePath = source.Path
        artwork = source.GetArtworkList()
        ' When DeviceRegistry.IsDirectory returns False for the source path, the item is marked
        ' NotFound and both not-found and copy-failed events are raised before returning Nothing.
        If Not DeviceRegistry.IsDirectory(sourcePath) Then
            source.LoadState = LoadState.NotFound
            RaiseItemNotFound(state, sourcePath, source)
            ErrorLog.LogWithTimestamp("Copy " & sourcePath & ": File not found")
            RaiseEvent ItemCopyFailed(Me, state, sourcePath, copy, New FileNotFoundException())
            Return Nothing
        End If
        Dim isMusic As Boolean = source.IsMusic()
        Dim isCue As Boolean = source.IsCueBacked()
        Dim isVideo As Boolean = TagReader.IsVideoFile(sourcePath)
        ' The first artwork entry serves as the cover. Without artwork, a folder image is fetched
        ' when folder thumbnails are enabled and added to both the picture list and the copy's
        ' descriptors.
        If artwork.Count > 0 Then
            cover = artwork(0)
        ElseIf Not ArtworkService2._hasFolderThumb Then
            cover = Nothing
        Else
            cover = ArtworkService2.GetArtworkImage(source, False)
            If cover IsNot Nothing Then
                artwork.Add(cover)
                copy.Artwork.Add(cover.Descriptor)
            End If
        End If
        RaiseItemNotFound(state, sourcePath, source)
        Try
            ' On IPod devices, the compilation flag of music and cue tracks is forced to match the
            ' session's map. A path missing from the map counts as not a compilation, and any
            ' change forces a rewrite.
            If _deviceKind = DeviceKind.IPod Then
                If isMusic OrElse isCue Then
                    If session IsNot Nothing AndAlso session.Selected IsNot Nothing Then
                        Dim isCompilation As Boolean
                        If Not session.Selected.TryGetValue(sourcePath, isCompilation) Then
                            isCompilation = False
                        End If
                        If Not isCompilation Then
                            If copy.GetTagValue(TagCode.CompilationFlag) = "1" Then
                                retag = True
                                copy.SetTagValue(TagCode.CompilationFlag, "0")
                            End If
                        ElseIf copy.GetTagValue(TagCode.CompilationFlag) <> "1" Then
                            retag = True
                            copy.SetTagValue(TagCode.CompilationFlag, "1")
                        End If
                    End If
                End If
            End If
            ' A non-zero ArtistTag copies the chosen tag into Artist and the matching album-artist
            ' value into AlbumArtist, and clears the people lists. Every change sets retag so the
            ' file gets rewritten.
            If _syncOptions.ArtistTag <> 0 Then
                Dim artist As String = copy.GetTagValue(_syncOptions.ArtistTag)
                If String.Compare(artist, copy.GetTagValue(TagCode.Artist), StringComparison.OrdinalIgnoreCase) <> 0 Then
                    retag = True
                    copy.SetTagValue(TagCode.Artist, artist)
                End If
                artist = GetArtistTag(copy, TagCode.AlbumArtist)
                If String.Compare(artist, copy.GetTagValue(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) <> 0 Then
                    retag = True
                    copy.SetTagValue(TagCode.AlbumArtist, artist)
                End If
                If copy.HasTagValue(TagCode.ArtistPeople) Then
                    retag = True
                    copy.SetTagValue(TagCode.ArtistPeople, "")
                End If
                If copy.HasTagValue(TagCode.ComposerPeople) Then
                    retag = True
                    copy.SetTagValue(TagCode.ComposerPeople, "")
                End If
            End If
            ' A non-empty value of the chosen genre tag replaces Genre, and any genre split list
            ' is cleared.
            If _syncOptions.GenreTag <> 0 Then
                Dim genre As String = copy.GetTagValue(_syncOptions.GenreTag)
                If genre.Length > 0 AndAlso String.Compare(genre, copy.GetTagValue(TagCode.Genre), StringComparison.OrdinalIgnoreCase) <> 0 Then
                    retag = True
                    copy.SetTagValue(TagCode.Genre, genre)
                End If
                If copy.HasTagValue(TagCode.GenreSplits) Then
                    retag = True
                    copy.SetTagValue(TagCode.GenreSplits, "")
                End If
            End If
            ' These placeholder tags do not set retag by themselves.
            If _deviceKind = DeviceKind.IPod Then
                If Not copy.HasTagValue(TagCode.Title) Then
                    copy.SetTagValue(TagCode.Title, "Unknown Title")
                End If
                If Not copy.HasTagValue(TagCode.Artist) Then
                    copy.SetTagValue(TagCode.Artist, "Unknown Artist")
                End If
                If Not copy.HasAlbum() Then
                    copy.SetTagValue(TagCode.Album, "Unknown Album")
                End If
            End If
            ' An ID3v2.4 source must be rewritten when the device wants ID3v2.3.
            If _syncOptions.UseId3v23 AndAlso source.TagFormat = TagFormats.Id3V24 Then
                retag = True
            End If
            format = TagReader.GetFormatFromPath(copy.Path)
            If Not isVideo AndAlso _syncOptions.LyricsMode <> 0 Then
                ' Lyrics are loaded when the mode is not Embed, or when the copy lacks plain
                ' lyrics and is either not MP3 or lacks synchronised lyrics. Only Embed mode
                ' forces a rewrite. Synchronised text goes into the synchronised tag only for MP3
                ' files with synced lines.
                If _syncOptions.LyricsMode <> LyricsLocation.Embed OrElse Not copy.HasTagValue(TagCode.Lyrics) AndAlso (format <> AudioFormat.Mp3 OrElse Not copy.HasTagValue(TagCode.SynchronisedLyrics)) Then
                    Dim lyrics As LyricsDocument = LyricsService.LoadLyrics(source)
                    If lyrics IsNot Nothing AndAlso Not String.IsNullOrEmpty(lyrics.GetRawText()) Then
                        If _syncOptions.LyricsMode = LyricsLocation.Embed Then
                            retag = True
                        End If
                        If lyrics.SyncedLines Is Nothing OrElse format <> AudioFormat.Mp3 Then
                            copy.SetTagValue(TagCode.Lyrics, lyrics.GetRawText())
                            copy.ClearTag(TagCode.SynchronisedLyrics)
                        Else
                            copy.ClearTag(TagCode.Lyrics)
                            copy.SetTagValue(TagCode.SynchronisedLyrics, lyrics.GetRawText())
                        End If
                    End If
                End If
            End If
            ' A cue track being split is written as a standalone file, so its cue sheet and start
            ' and end times are blanked.
            If copy.IsCueBacked() AndAlso Not KeepsCueImage(sourcePath) Then
                copy.SetTagValue(TagCode.FileCueSheet, "")
                copy.SetTagValue(TagCode.PlaybackStartTime, "")
                copy.SetTagValue(TagCode.PlaybackEndTime, "")
            End If
            ' Video gets no artwork. An ArtworkMode of 0 strips all pictures and forces a rewrite
            ' when any of them was embedded, so that the embedded copy is removed.
            If isVideo Then
                artwork.Clear()
            ElseIf _syncOptions.ArtworkMode = 0 Then
                For index As Integer = 0 To artwork.Count - 1
                    If artwork(index).Descriptor.IsEmbedded() Then
                        retag = True
                    End If
                Next
                artwork.Clear()
            ElseIf cover IsNot Nothing Then
                cover.Descriptor.SetLinkPath(FilePath2.Empty)
                Dim maxSize As Size = _syncOptions.ArtworkSize
                If _deviceKind = DeviceKind.IPod Then
                    maxSize = Size.Empty
                End If
                ' Linked or thumbnail mode: the cover's source combines the embed flag with the
                ' link or thumbnail flag. The cover is resized only when one of its dimensions
                ' exceeds the maximum. IPod devices have no maximum. Extra non-embedded pictures
                ' are dropped, and embedded ones are kept, resized only when the file is being
                ' rewritten anyway.
                If _syncOptions.UseLibraryLocation OrElse _syncOptions.ArtworkMode = ArtworkSource2.LinkToOrganisedCopy OrElse _syncOptions.ArtworkMode = ArtworkSource2.FolderThumb Then
                    Dim artworkSource As ArtworkSource2
                    If Not isOriginalFile OrElse Not cover.Descriptor.IsEmbedded() Then
                        If Not _syncOptions.EmbedArtwork Then
                            artworkSource = ArtworkSource2.None
                        Else
                            retag = True
                            artworkSource = ArtworkSource2.EmbedInFile
                        End If
                    Else
                        artworkSource = ArtworkSource2.EmbedInFile
                    End If
                    cover.Descriptor.Source = artworkSource Or If(_syncOptions.UseLibraryLocation OrElse _syncOptions.ArtworkMode = ArtworkSource2.LinkToOrganisedCopy, ArtworkSource2.LinkToOrganisedCopy, ArtworkSource2.FolderThumb)
                    If Not maxSize.IsEmpty Then
                        Try
                            Using image As Bitmap = ImageLoader.LoadBitmap(cover.Data)
                                If image.Size.Width > maxSize.Width OrElse image.Size.Height > maxSize.Height Then
                                    cover.Data = ImageLoader.ResizeImage(image, ImageFormat.Jpeg, maxSize)
                                End If
                            End Using
                        Catch ex As Exception
                        End Try
                    End If
                    For index As Integer = artwork.Count - 1 To 1 Step -1
                        Dim picture As PictureInfo = artwork(index)
                        If Not picture.Descriptor.IsEmbedded() Then
                            artwork.RemoveAt(index)
                        Else
                            picture.Descriptor.Source = ArtworkSource2.EmbedInFile
                            picture.Descriptor.SetLinkPath(FilePath2.Empty)
                            If Not maxSize.IsEmpty Then
                                If retag Then
                                    Try
                                        picture.Data = ImageLoader.ResizeImage(picture.Data, ImageFormat.Jpeg, maxSize)
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If
                    Next
                Else
                    ' Embed mode keeps the first picture plus every already-embedded one. A first
                    ' picture that was not embedded forces a rewrite, and with a size limit each
                    ' kept picture is resized.
                    Dim embedded As New List(Of PictureInfo)
                    For index As Integer = 0 To artwork.Count - 1
                        Dim picture As PictureInfo = artwork(index)
                        If index = 0 OrElse picture.Descriptor.IsEmbedded() Then
                            If Not picture.Descriptor.IsEmbedded() Then
                                retag = True
                            End If
                            picture.Descriptor.Source = ArtworkSource2.EmbedInFile
                            picture.Descriptor.SetLinkPath(FilePath2.Empty)
                            If Not maxSize.IsEmpty Then
                                Try
                                    picture.Data = ImageLoader.ResizeImage(picture.Data, ImageFormat.Jpeg, maxSize)
                                    retag = True
                                Catch ex As Exception
                                End Try
                            End If
                            embedded.Add(picture)
                        End If
                    Next
                    artwork = embedded
                End If
                ' A cover with no image type is labelled as the album cover.
                If cover.Descriptor.ImageType = 0 Then
                    cover.Descriptor.ImageType = PictureType.AlbumCover
                End If
            End If
            cover = Nothing
            ' The copy's artwork descriptors are rebuilt from the final picture list so they match
            ' what gets written below.
            copy.Artwork = Nothing
            For index As Integer = 0 To artwork.Count - 1
                copy.Artwork.Add(artwork(index).Descriptor)
            Next
            ' An ASX item is redirected to the file named in its Origin tag, with the target path
            ' and format recomputed. Its tags are then always written to a temp copy.
            Dim isAsx As Boolean = format = AudioFormat.Asx
            If retag OrElse isAsx Then
                ' When the copy still points at the original source file, it is first copied to a
                ' temp file so the source is never modified. Artwork is detached during that copy
                ' and restored afterwards, and the temp file is queued for deletion.
                If copiedFile.IsEmpty() OrElse isAsx Then
                    If isAsx Then
                        copy.Path = CType(copy.GetTagValue(TagCode.Origin), FilePath2)
                        targetPath = GetTargetPath(copy)
                        format = TagReader.GetAudioFormat(copy)
                    End If
                    Dim tempPath As FilePath2 = TempFiles.CreateTempFile(copy.Path.GetExtension())
                    Dim savedArtwork As ArtworkCollection = copy.Artwork
                    copy.Artwork = Nothing
                    DeviceRegistry.CopyItem(session, copy, tempPath, True)
                    copy.Path = tempPath
                    copy.Artwork = savedArtwork
                    filesToDelete.Add(tempPath)
                End If
                If Not _syncOptions.UseId3v23 OrElse format <> AudioFormat.Mp3 Then
                    TagReader.WriteTags(copy, artwork)
                Else
                    TagReader.MediaCatalog.Id3Writer.WriteTags(copy, artwork, True, False, Nothing)
                End If
            End If
            ' Callers such as EncodeItem pass an empty target to get the prepared copy without
            ' creating anything on the device.
            If targetPath.IsEmpty() Then
                Return copy
            End If
            Dim created As MediaFile
            SyncLock _syncLock
                created = CreateItem(session, copy, targetPath, isUpdate, artwork)
            End SyncLock
            ' When MarkPodcastsPlayed is set, a copied podcast episode is marked played, its play
            ' count increases by one, and the change is saved to the subscription and the library.
            If copy.IsPodcast() AndAlso TypeOf copy Is PlaylistEntry AndAlso _syncOptions.MarkPodcastsPlayed Then
                Dim episode As PlaylistEntry = DirectCast(copy, PlaylistEntry)
                episode.IsPlayed = True
                episode.PlayCount += 1US
                SubscriptionManager.ReplaceEpisode(episode)
                TrackLibrary.SaveMetadata(episode)
            End If
            ' From here on targetPath is the path CreateItem actually used. The sidecars below and
            ' the cleanup in the Finally block depend on it.
            targetPath = created.Path
            ' A whole-image cue item gets its cue sheet written beside it as a UTF-8 .cue file,
            ' after dropping a first character below space. Errors other than the abort signal are
            ' ignored.
            If isCue AndAlso KeepsCueImage(sourcePath) Then
                Try
                    Dim cueSheet As String = copy.GetTagValue(TagCode.FileCueSheet)
                    If cueSheet.Length > 0 Then
                        If cueSheet(0) < " "c Then
                            cueSheet = cueSheet.Substring(1)
                        End If
                        Dim cuePath As FilePath2 = targetPath
                        cuePath.SetExtension(".cue")
                        WriteSidecarFile(session, cuePath, Encoding.UTF8.GetBytes(cueSheet))
                    End If
                Catch ex As Exception
                    RethrowIfAbort(ex)
                End Try
            End If
            ' In sidecar mode, synchronised lyrics take priority over plain lyrics and are written
            ' to a .lrc file next to the device item.
            If _syncOptions.LyricsMode = LyricsLocation.SidecarFile Then
                Try
                    Dim lyricsText As String = copy.GetTagValue(TagCode.SynchronisedLyrics)
                    If lyricsText.Length = 0 Then
                        lyricsText = copy.GetTagValue(TagCode.Lyrics)
                    End If
                    If lyricsText.Length > 0 Then
                        Dim lyricsPath As FilePath2 = targetPath
                        lyricsPath.SetExtension(".lrc")
                        WriteSidecarFile(session, lyricsPath, Encoding.UTF8.GetBytes(lyricsText))
                    End If
                Catch ex As Exception
                    RethrowIfAbort(ex)
                End Try
            End If
            copy = Nothing
            RaiseEvent ItemCompleted(Me, state, sourcePath, created)
            Return created
        Catch ex As ThreadAbortException
            ' Outside library-location mode, a partial target is added to the files deleted in the
            ' Finally block.
            If Not _syncOptions.UseLibraryLocation Then
                filesToDelete.Add(targetPath)
            End If
            Return Nothing
        Catch ex As Exception
            ErrorLog.LogWithTimestamp("Copy " & sourcePath & " to " & targetPath)
            RethrowIfAbort(ex)
            If Not _syncOptions.UseLibraryLocation Then
                Try
                    MarkItemRemoved(targetPath, True)
                Catch deleteError As Exception
                End Try
            End If
            RaiseEvent ItemCopyFailed(Me, state, sourcePath, source, ex)
            Return Nothing
        Finally
            If Not targetPath.IsEmpty() Then
                For Each tempFile As FilePath2 In filesToDelete
                    FileServices.FileServices.FileService.DeleteFile(tempFile, True)
                Next
            End If
        End Try
    End Function

    Protected Sub RaiseItemNotFound(state As Object, path As FilePath2, item As MediaFile)
        RaiseEvent ItemNotFound(Me, state, path, item)
    End Sub

    ''' <summary>
    ''' Counts the failure before notifying, so _errorCount includes errors reported by subclasses.
    ''' </summary>
    Protected Sub RaiseItemCopyFailed(state As Object, path As FilePath2, item As MediaFile, ex As Exception)
        _errorCount += 1
        RaiseEvent ItemCopyFailed(Me, state, path, item, ex)
    End Sub

    Protected Sub RaiseItemCompleted(state As Object, path As FilePath2, item As MediaFile)
        RaiseEvent ItemCompleted(Me, state, path, item)
    End Sub

    ''' <summary>
    ''' Blocks the sync thread until a ConfirmPrompt handler signals Completed. Any result other
    ''' than Cancel lets the removals go ahead.
    ''' </summary>
    Protected Overridable Function ConfirmRemoval(state As Object, items As List(Of MediaFile)) As Boolean
        Dim prompt As New PendingPrompt(items)
        RaiseEvent ConfirmPrompt(Me, state, prompt)
        prompt.Completed.WaitOne()
        prompt.Completed.Dispose()
        Return prompt.Result <> DialogResult.Cancel
    End Function

    Protected Sub RaiseItemStarting(state As Object, path As FilePath2, item As MediaFile)
        RaiseEvent ItemStarting(Me, state, path, item)
    End Sub

    Protected Sub RaiseItemError(state As Object, path As FilePath2, item As MediaFile, ex As Exception)
        _errorCount += 1
        RaiseEvent ItemError(Me, state, path, item, ex)
    End Sub

    Protected Sub RaiseItemProcessed(state As Object, path As FilePath2, item As MediaFile)
        RaiseEvent ItemProcessed(Me, state, path, item)
    End Sub

    ''' <summary>
    ''' Folder devices are handled in one batch. Progress is counted up front, a single RemoveItems
    ''' call runs without reindexing, and any exception reports every item in the batch as failed.
    ''' Other device kinds remove items one at a time, with progress reported after each.
    ''' </summary>
    Private Sub RemoveFiles(items As List(Of MediaFile), state As Object)
        If _deviceKind = DeviceKind.Folder Then
            Interlocked.Add(_completedWork, items.Count)
            Interlocked.Add(_completedWeight, items.Count)
            For index As Integer = 0 To items.Count - 1
                Dim item As MediaFile = items(index)
                RaiseItemStarting(state, item.Path, item)
            Next
            Try
                RemoveItems(items, True, False)
                For index As Integer = 0 To items.Count - 1
                    Dim item As MediaFile = items(index)
                    GetFolderCache().RemoveByPath(item.Path)
                    RaiseItemProcessed(state, item.Path, item)
                Next
            Catch ex As ThreadAbortException
            Catch ex As Exception
                For index As Integer = 0 To items.Count - 1
                    Dim item As MediaFile = items(index)
                    ErrorLog.LogWithTimestamp("Delete """ & item.Path & """ " & ex.Message)
                    RaiseItemError(state, item.Path, item, ex)
                Next
            End Try
            RaiseProgress(state)
            Return
        End If
        For Each item As MediaFile In items
            Interlocked.Increment(_completedWork)
            Interlocked.Increment(_completedWeight)
            RemoveFile(item, state)
            RaiseProgress(state)
        Next
    End Sub

    ''' <summary>
    ''' Deletes the device file and removes its folder cache entry. Ordinary errors are logged and
    ''' reported, and the abort signal is rethrown.
    ''' </summary>
    Private Sub RemoveFile(item As MediaFile, state As Object)
        RaiseItemStarting(state, item.Path, item)
        Try
            MarkItemRemoved(item, True)
            GetFolderCache().RemoveByPath(item.Path)
            RaiseItemProcessed(state, item.Path, item)
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.LogWithTimestamp("Delete """ & item.Path & """ " & ex.Message)
            RethrowIfAbort(ex)
            RaiseItemError(state, item.Path, item, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a library playlist onto device items and writes it as a device playlist. Tracks owned
    ''' by this device or failing the owner filter are skipped. Other tracks are resolved through
    ''' the library location or the folder cache, falling back to a bare item carrying only the
    ''' computed target path. The 2 plus 2 units of weight reported match the 4 per playlist counted
    ''' in SyncItems.
    ''' </summary>
    Private Function SyncPlaylist(playlist As PlaylistFile, existingPlaylists As Dictionary(Of String, PlaylistFile), state As Object) As Boolean
        Dim deviceTracks As New List(Of MediaFile)
        Dim tracks As List(Of MediaFile) = playlist.GetTracks3(TriState.UseDefault)
        Dim deviceTrack As MediaFile = Nothing
        For index As Integer = 0 To tracks.Count - 1
            Dim track As MediaFile = tracks(index)
            Dim owner As SyncDevice = track.GetFileIdentity()
            If owner.MatchesFilter(_nameFilter) AndAlso owner IsNot Me Then
                If _syncOptions.UseLibraryLocation Then
                    deviceTrack = ResolveItem(track)
                Else
                    Dim targetPath As FilePath2 = GetTargetPath(track)
                    If Not GetFolderCache().TryGetPath(targetPath, deviceTrack) Then
                        deviceTrack = New MediaFile() With {.Path = targetPath}
                    End If
                End If
                If deviceTrack IsNot Nothing Then
                    deviceTracks.Add(deviceTrack)
                End If
            End If
        Next
        Interlocked.Add(_completedWeight, 2)
        Interlocked.Increment(_completedWork)
        If Not _syncOptions.IsExtended() Then
            Interlocked.Add(_completedWeight, 2)
        Else
            RaiseEvent PlaylistItem(Me, state, playlist)
            Dim devicePlaylist As PlaylistFile = Nothing
            ' An existing device playlist is reused only when its name matches and its format
            ' equals the configured type. Otherwise a new one is created, optionally in a
            ' subfolder mirroring the source's location under the playlists folder.
            If Not existingPlaylists.TryGetValue(playlist.GetDisplayName(), devicePlaylist) OrElse devicePlaylist.Format <> _syncOptions.PlaylistType Then
                Dim folder As FolderPath
                If Not _syncOptions.KeepPlaylistFolders Then
                    folder = GetPlaylistFolder()
                Else
                    folder = FolderPath.Combine(GetPlaylistFolder(), CStr(playlist.GetParentPath().GetRelativeTo(AppState.AppHost.PlaylistsFolder)))
                End If
                devicePlaylist = CreatePlaylist(folder, playlist.GetDisplayName())
            End If
            devicePlaylist.BasePath = playlist.GetPath()
            SetPlaylistItems(devicePlaylist, deviceTracks)
            Interlocked.Add(_completedWeight, 2)
            RaiseEvent PlaylistAdded(Me, state, playlist.GetPath(), devicePlaylist)
        End If
        RaiseProgress(state)
        Return True
    End Function

    ''' <summary>
    ''' Copies a playlist's tracks as numbered files into a folder named after the playlist, then
    ''' writes the playlist over them. Each track gets a name like "001-Artist-Title.mp3". nameIndex
    ''' maps each unnumbered name to its track index, or to -1 when two tracks share a name. In a
    ''' preview, the planned copies are only added to transfers.
    ''' </summary>
    Private Function SyncPlaylistFiles(session As TrackSelection, isPreview As Boolean, playlist As PlaylistFile, existingPlaylists As Dictionary(Of String, PlaylistFile), state As Object, transfers As List(Of FileTagRequest)) As Boolean
        Dim targets As FilePath2()
        Dim changed As Boolean = False
        Dim tracks As List(Of MediaFile) = playlist.GetTracks3(TriState.UseDefault)
        Dim nameIndex As Dictionary(Of String, Integer)
        Dim devicePlaylist As PlaylistFile = Nothing
        Dim folder As FolderPath = FolderPath.Combine(GetPlaylistFolder(), playlist.GetDisplayName())
        targets = New FilePath2(tracks.Count - 1) {}
        nameIndex = New Dictionary(Of String, Integer)(tracks.Count, StringComparer.OrdinalIgnoreCase)
        Dim targetSet As New HashSet(Of FilePath2)(tracks.Count, PathComparer2.Instance)
        For index As Integer = 0 To tracks.Count - 1
            Dim track As MediaFile = tracks(index)
            Dim fileName As String = CStr(GetPlaylistFileName(track))
            If nameIndex.ContainsKey(fileName) Then
                nameIndex(fileName) = -1
            Else
                nameIndex(fileName) = index
            End If
            Dim numberedPath As FilePath2 = GetNumberedPath(folder, fileName, index)
            targetSet.Add(numberedPath)
            If isPreview Then
                transfers.Add(New FileTagRequest(session, FileLocation.Copy, track.Path, track, numberedPath, track))
            End If
            targets(index) = numberedPath
        Next
        If Not isPreview Then
            Dim item As MediaFile
            Dim target As FilePath2
            Dim results As New List(Of FileTagRequest)
            Dim encodeQueue As New TaskQueue(AppSettings2.EncodingThreadCount, AppSettings2.EncodingPriority, False)
            Dim copyQueue As New TaskQueue(1, ThreadPriority.Normal, False)
            Try
                ' The lambda reads the captured item and target variables at the moment it is
                ' invoked, so both must be assigned just before each Invoke call.
                Dim processItem As MethodInvoker = Sub()
                                                       Dim request As New FileTagRequest(session, FileLocation.Copy, item.Path, item, target, Nothing)
                                                       results.Add(request)
                                                       If NeedsEncoding(request) Then
                                                           encodeQueue.EnqueueTask(New FilterHandler(AddressOf EncodeTask), New Object() {request, True, state, copyQueue}, -1, Nothing, Nothing, Nothing, False, Nothing, Nothing)
                                                           Return
                                                       End If
                                                       If request._location <> FileLocation.None Then
                                                           copyQueue.EnqueueTask(New FilterHandler(AddressOf TransferFile), New Object() {request, state}, -1, Nothing, Nothing, Nothing, False, Nothing, Nothing)
                                                       End If
                                                   End Sub
                ' When the folder is not usable, every track is copied and no existing device
                ' playlist is reused.
                If Not IsFolderUsable(folder) Then
                    changed = True
                    For index As Integer = 0 To targets.Length - 1
                        target = targets(index)
                        item = tracks(index)
                        processItem.Invoke()
                    Next
                    devicePlaylist = Nothing
                Else
                    existingPlaylists.TryGetValue(playlist.GetDisplayName(), devicePlaylist)
                    ' A device file outside the planned set loses its first four characters, the
                    ' "001-" prefix, and is matched by name. If it matches a uniquely named track
                    ' and is stored at another path, it is moved to the new numbered path instead
                    ' of being copied again. Other stray files are deleted, ignoring errors.
                    For Each deviceFile As MediaFile In GetItems(folder, MediaKind.None, FileServices.SearchOption.NoMetadata)
                        Dim devicePath As FilePath2 = deviceFile.Path
                        If Not targetSet.Contains(devicePath) Then
                            If devicePath.GetFileName().Length > 4 Then
                                Dim baseName As String = devicePath.GetFileName().Substring(4)
                                Dim trackIndex As Integer
                                If nameIndex.TryGetValue(baseName, trackIndex) AndAlso trackIndex <> -1 Then
                                    Dim existing As MediaFile = GetExistingItem(devicePath)
                                    target = targets(trackIndex)
                                    If existing IsNot Nothing AndAlso existing.Path <> target Then
                                        ReplaceItem(session, existing, target)
                                        Continue For
                                    End If
                                End If
                            End If
                            Try
                                MarkItemRemoved(devicePath, True)
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                    For index As Integer = 0 To targets.Length - 1
                        item = tracks(index)
                        target = targets(index)
                        Dim stamp As FileStamp = GetFileStamp(target)
                        ' A numbered file is recopied when missing, when the source changed after
                        ' the last sync, or when the file's timestamp is later than 2005 and more
                        ' than 12 hours older than the source. Unchanged files become None
                        ' requests that carry the existing device item.
                        If Not stamp.Exists OrElse DateTime.Compare(item.DateModified, _lastSyncTime) > 0 OrElse stamp.Modified.Year > 2005 AndAlso DateTime.Compare(stamp.Modified.AddHours(12.0), item.DateModified) < 0 Then
                            changed = True
                            processItem.Invoke()
                        Else
                            results.Add(New FileTagRequest(session, FileLocation.None, item.Path, item, target, GetExistingItem(target)))
                        End If
                    Next
                End If
                encodeQueue.WaitForWorkers()
                copyQueue.WaitForWorkers()
            Catch ex As ThreadAbortException
                encodeQueue.AbortAll()
                copyQueue.AbortAll()
            End Try
            ' Only requests with a device item end up in the written playlist, so failed copies
            ' are left out.
            Dim deviceTracks As New List(Of MediaFile)
            For Each request As FileTagRequest In results
                If request._replacement IsNot Nothing Then
                    deviceTracks.Add(request._replacement)
                End If
            Next
            changed = True
            If Not _syncOptions.IsExtended() Then
                Interlocked.Add(_completedWeight, 2)
            Else
                RaiseEvent PlaylistItem(Me, state, playlist)
                Try
                    If devicePlaylist Is Nothing Then
                        devicePlaylist = CreatePlaylist(GetPlaylistFolder(), playlist.GetDisplayName())
                    End If
                    SetPlaylistItems(devicePlaylist, deviceTracks)
                    Interlocked.Add(_completedWeight, 2)
                    RaiseEvent PlaylistAdded(Me, state, playlist.GetPath(), devicePlaylist)
                Catch ex As ThreadAbortException
                Catch ex As Exception
                    ErrorLog.LogWithTimestamp("Add Playlist """ & playlist.GetPath() & """ " & ex.Message)
                    RethrowIfAbort(ex)
                    _errorCount += 1
                    Interlocked.Add(_completedWeight, 2)
                    RaiseEvent PlaylistError(Me, state, playlist.GetPath(), playlist, ex)
                End Try
            End If
            RaiseProgress(state)
        End If
        Return changed
    End Function

    ''' <summary>
    ''' Builds the unnumbered file name from the artist-and-title tag with " - " collapsed to "-",
    ''' sanitised, plus the converted or original extension. For example, "Artist - Song" converting
    ''' to MP3 gives "Artist-Song.mp3".
    ''' </summary>
    Private Function GetPlaylistFileName(item As MediaFile) As FilePath2
        Dim extension As String
        Dim format As AudioFormat = GetTargetFormat(item)
        If format = AudioFormat.Unknown Then
            extension = item.Path.GetExtension()
        Else
            extension = TagReader.GetExtension(format)
        End If
        Return CType(TempFiles.SanitizeFileName(item.GetTagValue(TagCode.ArtistAndTitle).Replace(" - ", "-")) & extension, FilePath2)
    End Function

    ''' <summary>
    ''' Prefixes the one-based index, padded to three digits, and a dash. Index 4 gives "005-"
    ''' followed by the name.
    ''' </summary>
    Private Function GetNumberedPath(folder As FolderPath, fileName As String, index As Integer) As FilePath2
        Return TempFiles.ResolveFile(folder, (index + 1).ToString("000") & "-" & fileName)
    End Function

    ''' <summary>
    ''' An .asx item's format comes from the path in its Origin tag rather than from the item
    ''' itself.
    ''' </summary>
    Private Function GetSourceFormat(item As MediaFile) As AudioFormat
        If String.Compare(item.Path.GetExtension(), ".asx", StringComparison.OrdinalIgnoreCase) <> 0 Then
            Return TagReader.GetAudioFormat(item)
        Else
            Return TagReader.GetFormatFromPath(CType(item.GetTagValue(TagCode.Origin), FilePath2))
        End If
    End Function

    ''' <summary>
    ''' Returns the format to convert to, or Unknown for no conversion. Video and settings without
    ''' an override are not converted. With CopyFiles, Player devices convert anything not already
    ''' in the chosen format, and other devices convert formats missing from _supportedFormats. With
    ''' OverwriteExisting, lossless sources and .wma files reporting lossless quality convert.
    ''' Otherwise conversion happens when the format differs, DeleteSource is off, or the bitrate
    ''' exceeds MaxBitrate.
    ''' </summary>
    Public Function GetTargetFormat(item As MediaFile) As AudioFormat
        Dim sourceFormat As AudioFormat = GetSourceFormat(item)
        Dim itemPath As FilePath2 = item.Path
        If HasFormatOverride() AndAlso Not TagReader.IsVideoFile(itemPath) Then
            If _syncOptions.CopyFiles Then
                If _deviceKind = DeviceKind.Player Then
                    If sourceFormat = _syncOptions.SourceKind Then
                        Return AudioFormat.Unknown
                    End If
                    Return _syncOptions.SourceKind
                End If
                If _supportedFormats.Contains(sourceFormat) Then
                    Return AudioFormat.Unknown
                End If
                Return _syncOptions.SourceKind
            End If
            If _syncOptions.OverwriteExisting Then
                If TagReader.IsLossless(sourceFormat) Then
                    Return _syncOptions.SourceKind
                End If
                If String.Compare(itemPath.GetExtension(), ".wma", StringComparison.OrdinalIgnoreCase) <> 0 OrElse PlaybackService.GetTrackInfo(itemPath).GetTagValue(TagCode.FileEncodingQuality) <> "Lossless" Then
                    Return AudioFormat.Unknown
                End If
                Return _syncOptions.SourceKind
            End If
            If sourceFormat <> _syncOptions.SourceKind OrElse Not _syncOptions.DeleteSource OrElse item.Bitrate.Kbps > _syncOptions.MaxBitrate Then
                Return _syncOptions.SourceKind
            End If
        End If
        Return AudioFormat.Unknown
    End Function

    ''' <summary>
    ''' With the SortArtist setting the sort variants are read, and with any other setting the plain
    ''' tags. Any tag other than AlbumArtist is treated as Artist.
    ''' </summary>
    Protected Function GetArtistTag(item As MediaFile, tag As TagCode) As String
        If _syncOptions.ArtistTag <> TagCode.SortArtist Then
            Return item.GetTagValue(If(tag <> TagCode.AlbumArtist, TagCode.Artist, TagCode.AlbumArtist))
        Else
            Return item.GetTagValue(If(tag <> TagCode.AlbumArtist, TagCode.SortArtist, TagCode.SortAlbumArtist))
        End If
    End Function

    ''' <summary>
    ''' Picks the device path by media kind, checking podcast entries first, then audiobooks, video
    ''' and music. The rootIndex passed to GetMirroredPath (3, 1, 2 or 0) selects the matching
    ''' _sourceRoots slot. The extension follows the conversion format, or the source's full
    ''' extension when there is none.
    ''' </summary>
    Protected Function GetTargetPath(item As MediaFile) As FilePath2
        Dim format As AudioFormat = GetTargetFormat(item)
        Dim extension As String
        If format <> AudioFormat.Unknown Then
            extension = TagReader.GetExtension(format)
        Else
            extension = item.Path.GetFullExtension()
        End If
        If TypeOf item Is PlaylistEntry Then
            If _syncOptions.MirrorFolders Then
                Return GetMirroredPath(item, GetPodcastFolder(), extension, 3)
            ElseIf _syncOptions.PodcastPattern Is Nothing Then
                Dim episode As PlaylistEntry = DirectCast(item, PlaylistEntry)
                Dim feed As PodcastFeed = SubscriptionManager.FindByEpisode(episode)
                Return WithExtension(SubscriptionManager.GetEpisodeFilePath(feed, episode, GetPodcastFolder(), True), extension)
            Else
                Return GetTargetPath(item, _syncOptions.PodcastPattern, GetPodcastFolder(), extension)
            End If
        ElseIf item.IsAudioBook() Then
            If _syncOptions.MirrorFolders Then
                Return GetMirroredPath(item, GetAudiobookFolder(), extension, 1)
            Else
                Return GetTargetPath(item, _syncOptions.AudiobookPattern, GetAudiobookFolder(), extension)
            End If
        ElseIf item.IsVideo() OrElse TagReader.IsVideoFile(item.Path) Then
            If _syncOptions.MirrorFolders Then
                Return GetMirroredPath(item, GetVideoFolder(), extension, 2)
            Else
                Return _syncOptions.VideoPattern.BuildFilePath(GetVideoFolder(), item, extension, 0)
            End If
        ElseIf _syncOptions.MirrorFolders Then
            Return GetMirroredPath(item, GetMusicFolder(), extension, 0)
        Else
            Return GetTargetPath(item, _syncOptions.MusicPattern, GetMusicFolder(), extension)
        End If
    End Function

    ''' <summary>
    ''' An empty pattern falls back to a mirrored path with no root list. A whole-image cue item
    ''' keeps its source base name, as does any item whose pattern's last node text ends in a
    ''' backslash or a dot. The result is then limited in length for portable connections.
    ''' </summary>
    Private Function GetTargetPath(item As MediaFile, pattern As PathPattern, folder As FolderPath, extension As String) As FilePath2
        Dim result As FilePath2
        If pattern.Nodes.Length = 0 Then
            result = GetMirroredPath(item, folder, extension, -1)
        Else
            result = pattern.BuildFilePath(folder, item, extension, 0)
            If item.IsCueBacked() AndAlso KeepsCueImage(item.Path) AndAlso Not item.IsPodcast() AndAlso Not item.IsAudioBook() Then
                result.SetFileName(item.Path.GetBaseName() & extension)
            Else
                Dim lastTemplate As String = pattern.Nodes(pattern.Nodes.Length - 1).Text
                If Not String.IsNullOrEmpty(lastTemplate) Then
                    If lastTemplate.EndsWith("\") OrElse lastTemplate.EndsWith(".") Then
                        result.SetFileName(item.Path.GetBaseName() & extension)
                    End If
                End If
            End If
        End If
        Return LimitPathLength(result)
    End Function

    ''' <summary>
    ''' The relative part comes from the first mirror root that contains the item. Otherwise the raw
    ''' path text minus the length of its normalised form is used. A split cue track has its
    ''' extension replaced by " - Track" plus its number, so "Album\disc.flac" track 3 converting to
    ''' MP3 becomes "Album\disc - Track3.mp3".
    ''' </summary>
    Private Function GetMirroredPath(item As MediaFile, folder As FolderPath, extension As String, rootIndex As Integer) As FilePath2
        Dim relativePath As String = Nothing
        If rootIndex <> -1 Then
            Dim roots As List(Of FolderPath) = _sourceRoots(rootIndex)
            If roots IsNot Nothing Then
                For index As Integer = 0 To roots.Count - 1
                    If roots(index).IsUnderPathString(item.Path) Then
                        relativePath = CStr(item.Path.GetRelativeTo(roots(index)))
                        Exit For
                    End If
                Next
            End If
        End If
        If relativePath Is Nothing Then
            relativePath = item.Path.GetRaw().Substring(item.Path.GetNormalized().Length)
        End If
        If item.IsCueBacked() AndAlso Not _syncOptions.IsFolderLocked Then
            relativePath = relativePath.Substring(0, relativePath.LastIndexOf("."c)) & " - Track" & CStr(CInt(item.TrackNo)) & extension
        End If
        Return LimitPathLength(WithExtension(TempFiles.ResolveFile(folder, relativePath), extension))
    End Function

    ''' <summary>
    ''' Sets the extension on the given path and returns it, so it can be used inline within one
    ''' expression.
    ''' </summary>
    Private Function WithExtension(filePath As FilePath2, extension As String) As FilePath2
        filePath.SetExtension(extension)
        Return filePath
    End Function

    ''' <summary>
    ''' For portable connections, trims file names whose UTF-8 form exceeds 254 bytes while keeping
    ''' the extension. It first estimates how many characters to keep, then adds bytes character by
    ''' character until the limit is passed. For example, a 300-character ASCII name ending in
    ''' ".mp3" starts keeping 296 minus 46, which is 250 characters, and the walk stops at index
    ''' 250, giving 250 characters plus ".mp3", 254 bytes in total.
    ''' </summary>
    Public Function LimitPathLength(filePath As FilePath2) As FilePath2
        If _connectionKind = FolderKind.Portable Then
            Dim fileName As String = filePath.GetFileName()
            Dim byteCount As Integer = Encoding.UTF8.GetByteCount(fileName)
            If byteCount > 254 Then
                Dim chars As Char() = fileName.ToCharArray()
                Dim extension As String = filePath.GetExtension()
                Dim nameLength As Integer = fileName.Length - extension.Length
                Dim keepLength As Integer = nameLength - (byteCount - If(fileName.Length >= 254, 254, fileName.Length))
                If keepLength < 1 Then
                    keepLength = 1
                End If
                byteCount = Encoding.UTF8.GetByteCount(chars, 0, keepLength) + extension.Length
                For index As Integer = keepLength To nameLength - 1
                    byteCount += Encoding.UTF8.GetByteCount(chars, index, 1)
                    If byteCount > 254 Then
                        fileName = fileName.Substring(0, index) & extension
                        Exit For
                    End If
                Next
                Return TempFiles.ResolveFile(filePath.GetDirectory(), fileName)
            End If
        End If
        Return filePath
    End Function

    Public Overridable Function GetLastError() As Exception
        Return Nothing
    End Function

    Protected Overridable Sub RaiseProgress(state As Object)
        RaiseEvent Progress(Me, state)
    End Sub

    ''' <summary>
    ''' Writes entries through an 8192-byte reusable buffer in UTF-8. The first entry decides the
    ''' line break: LF if it contains "/", otherwise CRLF. The extended type writes an ASCII
    ''' "#EXTM3U" header once and an EXTINF line before each entry. Paths come from BuildPath
    ''' relative to the target folder and the playlist's own folder.
    ''' </summary>
    Protected Sub WriteM3u(output As Stream, playlistPath As FilePath2, items As List(Of MediaFile))
        Dim buffer As Byte() = New Byte(8191) {}
        Dim lineBreak As String = Nothing
        Dim relativeFolder As FolderPath = playlistPath.GetDirectory().GetRelativeTo(_targetFolder)
        For index As Integer = 0 To items.Count - 1
            Dim item As MediaFile = items(index)
            Dim entry As String = _syncOptions.BuildPath(item.Path, _targetFolder, relativeFolder)
            If index = 0 Then
                lineBreak = If(entry.IndexOf("/"c) <> -1, vbLf, vbCrLf)
            End If
            If _syncOptions.PlaylistType = PlaylistFormat.ExtendedM3u Then
                If index = 0 Then
                    Dim header As Byte() = Encoding.ASCII.GetBytes("#EXTM3U" & lineBreak)
                    output.Write(header, 0, header.Length)
                End If
                Dim info As String = PlaylistFile.FormatExtInf(item) & lineBreak
                Dim infoLength As Integer = Encoding.UTF8.GetBytes(info, 0, info.Length, buffer, 0)
                output.Write(buffer, 0, infoLength)
            End If
            entry &= lineBreak
            Dim entryLength As Integer = Encoding.UTF8.GetBytes(entry, 0, entry.Length, buffer, 0)
            output.Write(buffer, 0, entryLength)
        Next
    End Sub

    ''' <summary>
    ''' Hashes the same case-insensitive root string that Equals compares, using an empty string
    ''' when the root text is Nothing.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(CStr(_rootFolder), ""))
    End Function

    Public Overrides Function ToString() As String
        Return If(_rootPath, _deviceId)
    End Function

    Protected NotInheritable Class FileRecord
        Public FilePath As FilePath2
        Public StatusFlags As SByte
        Public Attempts As UShort
        Public Retries As UShort
        Public Timestamp As DateTime
    End Class

    ''' <summary>
    ''' Orders the preview list. A location value of 4 sorts as 1, and value-1 requests whose source
    ''' is on a network path move to the end. Ties are broken by artist and title, compared without
    ''' case.
    ''' </summary>
    Private NotInheritable Class QueueOrderComparer
        Inherits Comparer(Of FileTagRequest)

        Public Overrides Function Compare(x As FileTagRequest, y As FileTagRequest) As Integer
            Dim xOrder As Integer = CInt(x._location)
            Dim yOrder As Integer = CInt(y._location)
            If xOrder = 4 Then
                xOrder = 1
            ElseIf xOrder = 1 AndAlso TagReader.IsNetworkPath(x._sourcePath) Then
                xOrder = Integer.MaxValue
            End If
            If yOrder = 4 Then
                yOrder = 1
            ElseIf yOrder = 1 AndAlso TagReader.IsNetworkPath(y._sourcePath) Then
                yOrder = Integer.MaxValue
            End If
            If xOrder <> yOrder Then
                Return xOrder - yOrder
            Else
                Return String.Compare(x._original.GetTagValue(TagCode.ArtistAndTitle), y._original.GetTagValue(TagCode.ArtistAndTitle), StringComparison.OrdinalIgnoreCase)
            End If
        End Function
    End Class

    Public Delegate Sub ItemUpdatedHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile)
    Public Delegate Sub ItemStartingHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile)
    Public Delegate Sub ListChangedHandler(device As SyncDevice, state As Object)
    Public Delegate Sub ConfirmPromptHandler(device As SyncDevice, state As Object, prompt As PendingPrompt)
    Public Delegate Sub ItemStatusHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile, status As ItemStatusKind)
    Public Delegate Sub ItemRenameFailedHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile, newPath As FilePath2, ex As Exception)
    Public Delegate Sub ItemErrorHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile, ex As Exception)
    Public Delegate Sub ItemCompletedHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile)
    Public Delegate Sub ItemPreparedHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile)
    Public Delegate Sub ItemProcessedHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile)
    Public Delegate Sub PlaylistErrorHandler(device As SyncDevice, state As Object, path As FilePath2, playlist As PlaylistFile, ex As Exception)
    Public Delegate Sub FolderChangedHandler(folder As FolderPath)
    Public Delegate Sub ProgressHandler(device As SyncDevice, state As Object)
    Public Delegate Sub SizeChangedHandler(device As SyncDevice, freeSpace As ULong)
    Public Delegate Sub ItemRenamedHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile, newPath As FilePath2)
    Public Delegate Sub ItemCopyFailedHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile, ex As Exception)
    Public Delegate Sub RefreshingHandler(device As SyncDevice)
    Public Delegate Sub ItemDeletingHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile)
    Public Delegate Sub ItemEncodeFailedHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile, ex As Exception)
    Public Delegate Sub PlaylistItemHandler(device As SyncDevice, state As Object, playlist As PlaylistFile)
    Public Delegate Sub SyncCompletedHandler(device As SyncDevice, state As Object)
    Public Delegate Sub FinishedHandler(device As SyncDevice)
    Public Delegate Sub PlaylistAddedHandler(device As SyncDevice, state As Object, path As FilePath2, playlist As PlaylistFile)
    Public Delegate Sub ItemNotFoundHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile)
    Public Delegate Sub ItemMovedHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile, newPath As FilePath2)
    Public Delegate Sub ProgressCountHandler(current As Integer, total As Integer)
    Public Delegate Sub ItemReplacedHandler(device As SyncDevice, state As Object, path As FilePath2, item As MediaFile, replacement As MediaFile, index As Integer)
    Public Delegate Sub EnumerateStartedHandler(device As SyncDevice, state As Object)

End Class
