Imports System.IO

Namespace Media

  ''' <summary>
  ''' The base of every storage device (a drive, a portable device, an iPod, a CD, a web or plug-in
  ''' storage): what the device is, what it supports, its cache of file details, and the file,
  ''' folder and playlist operations each device carries out its own way.
  ''' </summary>
  Friend MustInherit Class Storage
    Implements IDisposable

    ''' <summary>
    ''' Every handler gets the device that raised it. The file and playlist events raised during a
    ''' synchronisation also get the callerParameters that Synchronise was called with, passed
    ''' through unchanged, so a listener can tie each report to its run.
    ''' </summary>
    Public Delegate Sub StorageEventHandler(ByVal sender As Storage, ByVal callerParameters As Object)
    Public Delegate Sub FileEventHandler(ByVal sender As Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile)
    Public Delegate Sub FileFailedEventHandler(ByVal sender As Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile, ByVal ex As Exception)
    Public Delegate Sub FileUpdateSourceEventHandler(ByVal sender As Storage, ByVal callerParameters As Object, ByVal url As Url, ByVal file As MediaFile, ByVal deviceFile As MediaFile, ByVal incrementalPlayCount As Integer)
    Public Delegate Sub FileRenameEventHandler(ByVal sender As Storage, ByVal callerParameters As Object, ByVal fromUrl As Url, ByVal file As MediaFile, ByVal toUrl As Url)
    Public Delegate Sub FileRenameFailedEventHandler(ByVal sender As Storage, ByVal callerParameters As Object, ByVal fromUrl As Url, ByVal file As MediaFile, ByVal toUrl As Url, ByVal ex As Exception)
    ''' <summary>
    ''' The listener answers in the QueryProceedEventArgs it is given, by setting Action and then
    ''' Proceed. PromptFileDeletion waits on Proceed.
    ''' </summary>
    Public Delegate Sub QueryFileDeletionEventHandler(ByVal sender As Storage, ByVal callerParameters As Object, ByVal e As QueryProceedEventArgs)
    Public Delegate Sub FileNoUpdateEventHandler(ByVal sender As Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile, ByVal reason As FileNoUpdateReason)
    Public Delegate Sub PlaylistEventHandler(ByVal sender As Storage, ByVal callerParameters As Object, ByVal playlist As PlaylistInfo)
    Public Delegate Sub PlaylistFailedEventHandler(ByVal sender As Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal playlist As PlaylistInfo, ByVal ex As Exception)
    Public Delegate Sub PlaylistCompletedEventHandler(ByVal sender As Storage, ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal playlist As PlaylistInfo)
    ''' <summary>
    ''' count and total are whatever the subclass passes to OnScanning and OnScanned. This class
    ''' raises neither event itself.
    ''' </summary>
    Public Delegate Sub ScanningEventHandler(ByVal sender As Storage, ByVal path As FolderLocation, ByVal count As Integer)
    Public Delegate Sub ScannedEventHandler(ByVal sender As Storage, ByVal files As List(Of MediaFile), ByVal total As Integer)

    ''' <summary>
    ''' FreeSpaceChanged is raised by the base Refresh and by EndSynchronisation after a run that
    ''' was not an estimate.
    ''' </summary>
    Public Event FreeSpaceChanged As StorageEventHandler
    Public Event SynchronisationStarting As StorageEventHandler
    Public Event SynchronisationProgressChanged As StorageEventHandler
    Public Event SynchronisationScanComplete As StorageEventHandler
    Public Event FileEncodeStarted As FileEventHandler
    Public Event FileEncodeFailed As FileFailedEventHandler
    Public Event FileGainFailed As FileFailedEventHandler
    Public Event FileEncodeCompleted As FileEventHandler
    Public Event FileCopyStarted As FileEventHandler
    Public Event FileCopyFailed As FileFailedEventHandler
    Public Event FileCopyCompleted As FileEventHandler
    Public Event FileUpdateSourceCompleted As FileUpdateSourceEventHandler
    Public Event FileRenameStarted As FileRenameEventHandler
    Public Event FileRenameFailed As FileRenameFailedEventHandler
    Public Event FileRenameCompleted As FileRenameEventHandler
    Public Event QueryFileDeletion As QueryFileDeletionEventHandler
    Public Event FileDeleteStarted As FileEventHandler
    Public Event FileDeleteFailed As FileFailedEventHandler
    Public Event FileDeleteCompleted As FileEventHandler
    Public Event FileNoUpdate As FileNoUpdateEventHandler
    ''' <summary>
    ''' The playlist events come after every file has been deleted or copied, once for each playlist
    ''' in the run.
    ''' </summary>
    Public Event PlaylistSynchroniseStarted As PlaylistEventHandler
    Public Event PlaylistSynchroniseFailed As PlaylistFailedEventHandler
    Public Event PlaylistSynchroniseCompleted As PlaylistCompletedEventHandler
    Public Event Scanning As ScanningEventHandler
    Public Event Scanned As ScannedEventHandler

#Region " Properties "

    ''' <summary>
    ''' Id is the key of the shared small-icon cache. A device whose Id is Nothing gets a new icon
    ''' built on every GetSmallIcon call.
    ''' </summary>
    Public Id As String
    Public DeviceName As String
    ''' <summary>
    ''' RootFolderPath stands in wherever a SyncTo folder is empty or there are no SyncSettings. It
    ''' is also the DevicePath key and the folder of the cache file.
    ''' </summary>
    Public RootFolderPath As FolderLocation
    ''' <summary>
    ''' NamedDeviceLabel uses NamedDevicePath only when it is not empty and differs from a
    ''' FolderLocation made of DeviceName.
    ''' </summary>
    Public NamedDevicePath As FolderLocation
    ''' <summary>The key of the device in StorageManager's map by path, matched against a path's root folder.</summary>
    Public ReadOnly Property DevicePath As FolderLocation
      Get
        Return RootFolderPath
      End Get
    End Property
    Public PortableDeviceId As String
    Public StorageType As StorageType
    Public PortableDeviceType As PortableDeviceType
    Public SyncSettings As SynchronisationSettings
    Public Manufacturer As String
    Public Model As String
    Public SerialNumber As String
    Public FirmwareVersion As String
    Public PowerLevel As Integer
    Public IsRemoveableDevice As Boolean
    Public IsRemoveableMedia As Boolean
    Public IsMassStorageDevice As Boolean
    Public IsVirtualDrive As Boolean
    Public IsWriteable As Boolean
    Public IsFoldersSupported As Boolean
    Public IsPodcastsSupported As Boolean
    Public IsAudioBooksSupported As Boolean
    Public IsVideoSupported As Boolean
    Public IsFileMoveSupported As Boolean
    Public IsFileSeekSupported As Boolean
    Public IsFileTagsAndArtworkInDatabase As Boolean
    Public IsNativePlaylistSupported As Boolean
    ''' <summary>
    ''' Of the capability flags, only IsArtworkSupported starts True; all the others start False
    ''' until a subclass sets them.
    ''' </summary>
    Public IsArtworkSupported As Boolean = True
    Public IsHighLatency As Boolean
    Public HasStorageFolders As Boolean
    Public ShowCategoryNodes As Boolean
    ''' <summary>
    ''' The read size is the buffer of OpenReadStream and of the source in ExecuteFileCopy. The
    ''' write size is the buffer of the write streams and the block size of both copy methods.
    ''' </summary>
    Public RecommendedReadBufferSize As Integer = 4096
    Public RecommendedWriteBufferSize As Integer = 65536
    Public ReadOnly SupportedAudioFormats As New List(Of FileCodec)
    Public ReadOnly SupportedImageFormats As New List(Of String)
    Public ReadOnly SupportedImageSizes As New List(Of Size)
    Public ReadOnly StoragePaths As New List(Of FolderLocation)
    ''' <summary>
    ''' An empty SyncToMusicFolderPath sends copied files to the root folder and makes the deletion
    ''' scan cover the root folder. The other SyncTo folders are not used by the base
    ''' synchronisation.
    ''' </summary>
    Public SyncToMusicFolderPath As FolderLocation
    Public SyncToAudioBookFolderPath As FolderLocation
    Public SyncToVideoFolderPath As FolderLocation
    Public SyncToPodcastFolderPath As FolderLocation
    ''' <summary>
    ''' The progress counters are reset by BeginSynchronisation and go up by one for each deletion
    ''' or copy, whether it fails or not. In the base class the weighted values always equal the
    ''' plain ones.
    ''' </summary>
    Public SyncProgressFileCount As Integer
    Public SyncProgressFileTotal As Integer
    Public SyncProgressWeightedCount As Integer
    Public SyncProgressWeightedTotal As Integer

    ''' <summary>
    ''' totalStorage is returned as it stands by the base TotalStorageCapacity, whatever folder is
    ''' asked for.
    ''' </summary>
    Protected totalStorage As ULong
    ''' <summary>
    ''' cache stays Nothing until LoadedCache is first read or set. UpdateLinks tests this field
    ''' directly, so it never loads the cache just to update it.
    ''' </summary>
    Protected cache As FileManager.DeviceCache
    ''' <summary>
    ''' synchronisationError holds the last exception of the current run only. The Synchronise
    ''' result is True only when it is still Nothing at the end.
    ''' </summary>
    Protected synchronisationError As Exception
    ''' <summary>
    ''' The caller's parameters of the synchronisation under way, for the callbacks that get only
    ''' a file (and the deletion prompt).
    ''' </summary>
    Protected syncCallerParameters As Object

    ''' <summary>
    ''' The icon cache is shared by all devices and keyed by device id, ignoring case. It is guarded
    ''' by locking the dictionary itself.
    ''' </summary>
    Private Shared ReadOnly smallDeviceIcons As New Dictionary(Of String, Bitmap)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The device's cache of file details, read from the device the first time it is needed.
    ''' </summary>
    Public Property LoadedCache As FileManager.DeviceCache
      Get
        ' The first read builds the cache from this device; every later read returns the same
        ' object until the setter replaces it.
        If cache Is Nothing Then cache = New FileManager.DeviceCache(Me)
        Return cache
      End Get
      Set(value As FileManager.DeviceCache)
        cache = value
      End Set
    End Property

    Public Overridable ReadOnly Property IsReady As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overridable ReadOnly Property SyncToPlaylistFolderPath As FolderLocation
      Get
        ' Without synchronisation settings, playlists go to the device's root folder.
        Return If(SyncSettings Is Nothing, RootFolderPath, SyncSettings.PlaylistsRootFolderPath)
      End Get
    End Property

    ''' <summary>
    ''' The folder where the device keeps its cache file.
    ''' </summary>
    Public Overridable ReadOnly Property MusicCacheUrl As Url
      Get
        ' The cache file has a fixed name and sits directly in the root folder.
        Return FileLocation.BuildUrl(RootFolderPath, "MusicBeeDeviceCache.dat")
      End Get
    End Property

    ''' <summary>
    ''' The base property ignores storageFolder and returns totalStorage.
    ''' </summary>
    Public Overridable ReadOnly Property TotalStorageCapacity(Optional ByVal storageFolder As FolderLocation = Nothing) As ULong
      Get
        Return totalStorage
      End Get
    End Property

    ''' <summary>
    ''' The device's name with its path where that tells two devices apart.
    ''' </summary>
    Public ReadOnly Property NamedDeviceLabel(Optional ByVal includePath As Boolean = False) As String
      Get
        ' For DeviceName "Player" and NamedDevicePath "E:\", includePath gives "Player (E:\)".
        ' Without includePath, with an empty path, or with a path equal to the name, the result is
        ' just "Player".
        If Not includePath OrElse NamedDevicePath.IsEmpty OrElse NamedDevicePath = New FolderLocation(DeviceName) Then Return DeviceName
        Return DeviceName & " (" & NamedDevicePath.Location & ")"
      End Get
    End Property

    Public Overrides Function ToString() As String
      ' ToString uses the default includePath of False, so it is always DeviceName alone.
      Return NamedDeviceLabel
    End Function

    Public Function GetTotalStorageCapacity() As ULong
      ' GetTotalStorageCapacity calls the property with no argument, so storageFolder is Nothing.
      Return TotalStorageCapacity()
    End Function

    Public ReadOnly Property FreeSpace As ULong
      Get
        ' FreeSpace asks the device on every read and keeps nothing. It passes no folder.
        Return GetStorageFreeSpace()
      End Get
    End Property

    ''' <summary>
    ''' Whether the device is connected now (it is among the active devices).
    ''' </summary>
    Public ReadOnly Property IsActive As Boolean
      Get
        ' The check locks the ActiveDevices collection, so it doesn't run in the middle of a
        ' change made under the same lock.
        SyncLock StorageManager.ActiveDevices
          Return StorageManager.ActiveDevices.Contains(Me)
        End SyncLock
      End Get
    End Property

    ''' <summary>
    ''' Whether the device converts files as they are copied (a plug-in device may); others get
    ''' converted copies.
    ''' </summary>
    Public Overridable ReadOnly Property IsOnTheFlyEncodingEnabled As Boolean
      Get
        ' The base answer is False.
        Return False
      End Get
    End Property

#End Region

#Region " Device control "

    Public MustOverride Sub Dispose() Implements IDisposable.Dispose
    Public MustOverride Sub Close()
    Public MustOverride Function Eject() As Boolean
    Protected MustOverride Function GetSmallDeviceIcon() As Bitmap
    Public MustOverride Function GetStorageFreeSpace(Optional ByVal storageFolder As FolderLocation = Nothing) As ULong

    Public Overridable Sub Refresh()
      ' The base Refresh only reports a change of free space. Overrides can reread the device
      ' before or instead of this.
      RaiseEvent FreeSpaceChanged(Me, Nothing)
    End Sub

    Public Overridable Function GetLargeDeviceIcon() As Bitmap
      ' Unless overridden, the large icon is a fresh small icon from the device, not the one held
      ' in the shared icon cache.
      Return GetSmallDeviceIcon()
    End Function

    ''' <summary>
    ''' The device's small icon, kept per device id until RefreshSmallDeviceIcon drops it.
    ''' </summary>
    Public Function GetSmallIcon() As Bitmap
      Dim icon As Bitmap = Nothing
      SyncLock smallDeviceIcons
        ' On a cache hit the icon is returned while the lock is still held. SyncLock releases it
        ' on the way out.
        If Id IsNot Nothing AndAlso smallDeviceIcons.TryGetValue(Id, icon) Then Return icon
      End SyncLock
      ' The icon is built outside the lock, so a slow device doesn't hold up the other devices.
      ' Two callers that miss at the same moment both build an icon, and the last one stored
      ' stays.
      icon = GetSmallDeviceIcon()
      SyncLock smallDeviceIcons
        If Id IsNot Nothing Then smallDeviceIcons(Id) = icon
      End SyncLock
      Return icon
    End Function

    Public Shared Sub RefreshSmallDeviceIcon(ByVal deviceId As String)
      SyncLock smallDeviceIcons
        ' Dropping the entry makes the next GetSmallIcon for that id build the icon again. An id
        ' that is not present changes nothing.
        smallDeviceIcons.Remove(deviceId)
      End SyncLock
    End Sub

    ''' <summary>
    ''' Keeps the device's root folder in its synchronisation settings.
    ''' </summary>
    Public Overridable Sub SaveSynchronisationParameters()
      ' Only the root folder is written back; the other settings are left as they are.
      If SyncSettings IsNot Nothing Then SyncSettings.RootStoragePath = RootFolderPath
    End Sub

#End Region

#Region " Folders and playlists "

    Public MustOverride Function FolderExists(ByVal path As FolderLocation) As Boolean
    Public MustOverride Function GetFolders(ByVal path As FolderLocation) As List(Of FolderLocation)
    Public MustOverride Function GetFolderFiles(ByVal category As MediaCategory, ByVal path As FolderLocation, ByVal includeSubFolders As Boolean) As List(Of MediaFile)
    Public MustOverride Function GetPlaylists(ByVal path As FolderLocation) As List(Of PlaylistInfo)
    Public MustOverride Function GetPlaylistFiles(ByVal url As Url) As List(Of MediaFile)

    ''' <summary>
    ''' The base version builds a full MediaFile for every file, with category None, and keeps only
    ''' their Urls in the order GetFolderFiles gives them.
    ''' </summary>
    Protected Overridable Function GetFolderFileUrls(ByVal path As FolderLocation, ByVal includeSubFolders As Boolean) As List(Of Url)
      Dim urls As New List(Of Url)
      For Each file As MediaFile In GetFolderFiles(MediaCategory.None, path, includeSubFolders)
        urls.Add(file.Url)
      Next
      Return urls
    End Function

    ''' <summary>
    ''' Each folder and playlist change below throws NotSupportedException naming the device, unless
    ''' the device overrides it.
    ''' </summary>
    Public Overridable Sub CreateFolder(ByVal path As FolderLocation)
      Throw New NotSupportedException(NamedDeviceLabel & ": folders cannot be created")
    End Sub

    Public Overridable Function MoveFolder(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation) As List(Of KeyValuePair(Of Url, Url))
      Throw New NotSupportedException(NamedDeviceLabel & ": folders cannot be moved")
    End Function

    Public Overridable Sub CopyFolder(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation)
      Throw New NotSupportedException(NamedDeviceLabel & ": folders cannot be copied")
    End Sub

    Public Overridable Function DeleteFolder(ByVal path As FolderLocation) As Boolean
      Throw New NotSupportedException(NamedDeviceLabel & ": folders cannot be deleted")
    End Function

    Public Overridable Function CreatePlaylist(ByVal path As FolderLocation, ByVal name As String) As PlaylistInfo
      Throw New NotSupportedException(NamedDeviceLabel & ": playlists cannot be created")
    End Function

    Public Overridable Sub UpdatePlaylist(ByVal playlist As PlaylistInfo, ByVal files As IList(Of MediaFile))
      Throw New NotSupportedException(NamedDeviceLabel & ": playlists cannot be changed")
    End Sub

    Public Overridable Sub MovePlaylist(ByVal playlist As PlaylistInfo, ByVal toUrl As Url)
      Throw New NotSupportedException(NamedDeviceLabel & ": playlists cannot be moved")
    End Sub

    Public Overridable Sub DeletePlaylist(ByVal playlist As PlaylistInfo)
      Throw New NotSupportedException(NamedDeviceLabel & ": playlists cannot be deleted")
    End Sub

#End Region

#Region " Files "

    Public MustOverride Function FileExists(ByVal path As FolderLocation, ByVal file As MediaFile) As Boolean
    Public MustOverride Function FileExists(ByVal url As Url) As Boolean
    Public MustOverride Function IsFileWriteProtected(ByVal url As Url) As Boolean
    Public MustOverride Function GetFileInfo(ByVal url As Url) As FileInfo
    Public MustOverride Function GetFileModificationDate(ByVal url As Url) As Date
    Public MustOverride Function GetFile(ByVal url As Url) As MediaFile
    Protected MustOverride Function GetMatchingFile(ByVal file As MediaFile) As MediaFile
    Public MustOverride Function GetFileArtwork(ByVal url As Url) As List(Of Picture)
    Public MustOverride Function GetFileArtworkReferences(ByVal pictureUrl As Url) As List(Of Url)
    Public MustOverride Function GetPicture(ByVal url As Url) As BufferedData
    Public Overridable Sub DeleteFile(ByVal file As MediaFile, ByVal permanentErase As Boolean, Optional ByVal cleanupReferences As Boolean = True)
      Throw New NotSupportedException(NamedDeviceLabel & ": files cannot be deleted")
    End Sub

    Public Overridable Sub DeleteFile(ByVal url As Url, ByVal permanentErase As Boolean)
      ' Deleting by Url first gets the MediaFile through GetFile and then calls the overridable
      ' delete, with cleanupReferences left at True.
      DeleteFile(GetFile(url), permanentErase)
    End Sub

    ''' <summary>
    ''' The first exception ends the loop. Files deleted before it stay deleted, and the rest are
    ''' not tried.
    ''' </summary>
    Public Sub DeleteFiles(ByVal files As IList(Of MediaFile), ByVal permanentErase As Boolean)
      For Each file As MediaFile In files
        DeleteFile(file, permanentErase)
      Next
    End Sub

    ''' <summary>
    ''' Follows moved files in the device's cache of file details, where one is loaded.
    ''' </summary>
    Public Sub UpdateLinks(ByVal fromTo As List(Of KeyValuePair(Of Url, Url)))
      ' With no cache loaded there is nothing to keep in step.
      If cache Is Nothing Then Return
      For Each move As KeyValuePair(Of Url, Url) In fromTo
        Dim file As MediaFile = Nothing
        ' Moves of files the cache doesn't hold are skipped.
        If Not cache.TryGetValue(move.Key, file) Then Continue For
        ' The entry is removed under the old Url before the Url changes, then stored again under
        ' the new one, because the cache is looked up by Url.
        cache.RemoveFromCache(move.Key)
        file.Url = move.Value
        cache.UpdateCache(file)
      Next
    End Sub

    Public Overridable Sub SetFileInfo(ByVal url As Url, ByVal fileInfo As FileInfo)
      Throw New NotSupportedException(NamedDeviceLabel & ": file details cannot be set")
    End Sub

    Public Overridable Sub CreateFile(ByVal url As Url)
      Throw New NotSupportedException(NamedDeviceLabel & ": files cannot be created")
    End Sub

    Public Overridable Sub MoveFile(ByVal file As MediaFile, ByVal toUrl As Url)
      Throw New NotSupportedException(NamedDeviceLabel & ": files cannot be moved")
    End Sub

    ''' <summary>
    ''' Copies a file from the device to the computer.
    ''' </summary>
    Public Sub CopyFile(ByVal fromUrl As Url, ByVal toUrl As Url)
      ' The source is read through the overridable OpenReadStream, so each device reads its own
      ' way. The target is always a local file, and FileMode.Create overwrites any file already
      ' there.
      Using source As Stream = OpenReadStream(fromUrl, FileOptions.SequentialScan)
        Using target As New FileStream(toUrl.Location, FileMode.Create, FileAccess.Write, FileShare.None, RecommendedWriteBufferSize)
          source.CopyTo(target, RecommendedWriteBufferSize)
        End Using
      End Using
    End Sub

    Public Overridable Function CopyFile(ByVal file As MediaFile, ByVal toUrl As Url, ByVal preservePlayCounters As Boolean, Optional ByVal pictures As List(Of Picture) = Nothing) As MediaFile
      Throw New NotSupportedException(NamedDeviceLabel & ": files cannot be copied")
    End Function

    Public Overridable Sub SaveFile(ByVal file As MediaFile, ByVal pictures As List(Of Picture))
      Throw New NotSupportedException(NamedDeviceLabel & ": tags cannot be saved")
    End Sub

    Public Overridable Sub SaveRating(ByVal file As MediaFile)
      ' A rating is saved as a full tag save with no pictures; linked artwork is saved as a tag
      ' save with its pictures.
      SaveFile(file, Nothing)
    End Sub

    Public Overridable Sub SaveLinkedArtwork(ByVal file As MediaFile, ByVal pictures As List(Of Picture))
      SaveFile(file, pictures)
    End Sub

    Public Overridable Sub UpdateCachedAttributes(ByVal file As MediaFile)
      ' UpdateCachedAttributes goes through UpdateCache, so the first call loads the device's
      ' cache.
      UpdateCache(file)
    End Sub

    Public Overridable Sub DeleteFilePicture(ByVal file As MediaFile, ByVal pictureUrl As Url, ByVal permanentErase As Boolean)
      Throw New NotSupportedException(NamedDeviceLabel & ": pictures cannot be deleted")
    End Sub

    Public Overridable Function OpenReadStream(ByVal url As Url, ByVal options As FileOptions) As Stream
      ' Readers share only reading with others, the read-write stream does the same, and write
      ' streams share nothing.
      Return New FileStream(url.Location, FileMode.Open, FileAccess.Read, FileShare.Read, RecommendedReadBufferSize, options)
    End Function

    Public Overridable Function OpenReadWriteStream(ByVal url As Url) As Stream
      Return New FileStream(url.Location, FileMode.Open, FileAccess.ReadWrite, FileShare.Read, RecommendedWriteBufferSize)
    End Function

    Public Overridable Function OpenWriteStream(ByVal file As MediaFile, ByVal mode As FileMode, ByVal bufferSize As Integer) As Stream
      ' A file is written at its own Url.
      Return OpenWriteStream(file.Url, mode, bufferSize)
    End Function

    Public Overridable Function OpenWriteStream(ByVal url As Url, ByVal mode As FileMode, ByVal bufferSize As Integer) As Stream
      Return New FileStream(url.Location, mode, FileAccess.Write, FileShare.None, bufferSize)
    End Function

    Public Overridable Function GetStream(ByVal url As Url) As Stream
      ' Unless overridden, GetStream is a sequential read stream.
      Return OpenReadStream(url, FileOptions.SequentialScan)
    End Function

    ''' <summary>
    ''' Copies a file on the computer in blocks of the device's write buffer size.
    ''' </summary>
    Protected Sub ExecuteFileCopy(ByVal sourceUrl As Url, ByVal destinationUrl As Url)
      ' The source is always a local FileStream. The target comes from the overridable
      ' OpenWriteStream, so the device decides how it is written; FileMode.Create replaces an
      ' existing target.
      Using source As Stream = New FileStream(sourceUrl.Location, FileMode.Open, FileAccess.Read, FileShare.Read, RecommendedReadBufferSize, FileOptions.SequentialScan)
        Using target As Stream = OpenWriteStream(destinationUrl, FileMode.Create, RecommendedWriteBufferSize)
          source.CopyTo(target, RecommendedWriteBufferSize)
        End Using
      End Using
    End Sub

#End Region

#Region " Cache "

    Public Overridable Function IsCached(ByVal url As Url) As Boolean
      ' The cache methods go through LoadedCache, so the first of them to be called reads the
      ' device's cache.
      Return LoadedCache.IsCached(url)
    End Function

    Public Overridable Sub UpdateCache(ByVal file As MediaFile)
      LoadedCache.UpdateCache(file)
    End Sub

    Public Overridable Sub RemoveFromCache(ByVal file As MediaFile)
      LoadedCache.RemoveFromCache(file.Url)
    End Sub

#End Region

#Region " Scanning and synchronisation "

    ''' <summary>
    ''' The On methods let subclasses raise this class's events, which only the declaring class can
    ''' raise directly.
    ''' </summary>
    Protected Sub OnScanning(ByVal path As FolderLocation, ByVal count As Integer)
      RaiseEvent Scanning(Me, path, count)
    End Sub

    Protected Sub OnScanned(ByVal files As List(Of MediaFile), ByVal total As Integer)
      RaiseEvent Scanned(Me, files, total)
    End Sub

    Public Sub OnSynchronisationScanComplete(Optional ByVal callerParameters As Object = Nothing)
      RaiseEvent SynchronisationScanComplete(Me, callerParameters)
    End Sub

    Protected Sub OnSynchronisationStarting(ByVal callerParameters As Object)
      RaiseEvent SynchronisationStarting(Me, callerParameters)
    End Sub

    Protected Sub OnSynchronisationProgressChanged(ByVal callerParameters As Object)
      RaiseEvent SynchronisationProgressChanged(Me, callerParameters)
    End Sub

    Protected Sub OnFileCopyStarted(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile)
      RaiseEvent FileCopyStarted(Me, callerParameters, sourceUrl, file)
    End Sub

    Protected Sub OnFileCopyFailed(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile, ByVal ex As Exception)
      RaiseEvent FileCopyFailed(Me, callerParameters, sourceUrl, file, ex)
    End Sub

    Protected Sub OnFileCopyCompleted(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile)
      RaiseEvent FileCopyCompleted(Me, callerParameters, sourceUrl, file)
    End Sub

    Protected Sub OnFileEncodeStarted(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile)
      RaiseEvent FileEncodeStarted(Me, callerParameters, sourceUrl, file)
    End Sub

    Protected Sub OnFileEncodeFailed(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile, ByVal ex As Exception)
      RaiseEvent FileEncodeFailed(Me, callerParameters, sourceUrl, file, ex)
    End Sub

    Protected Sub OnFileGainFailed(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile, ByVal ex As Exception)
      RaiseEvent FileGainFailed(Me, callerParameters, sourceUrl, file, ex)
    End Sub

    Protected Sub OnFileEncodeCompleted(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile)
      RaiseEvent FileEncodeCompleted(Me, callerParameters, sourceUrl, file)
    End Sub

    Protected Sub OnFileUpdateSourceCompleted(ByVal callerParameters As Object, ByVal url As Url, ByVal file As MediaFile, ByVal deviceFile As MediaFile, ByVal incrementalPlayCount As Integer)
      RaiseEvent FileUpdateSourceCompleted(Me, callerParameters, url, file, deviceFile, incrementalPlayCount)
    End Sub

    Protected Sub OnFileRenameStarted(ByVal callerParameters As Object, ByVal fromUrl As Url, ByVal file As MediaFile, ByVal toUrl As Url)
      RaiseEvent FileRenameStarted(Me, callerParameters, fromUrl, file, toUrl)
    End Sub

    Protected Sub OnFileRenameFailed(ByVal callerParameters As Object, ByVal fromUrl As Url, ByVal file As MediaFile, ByVal toUrl As Url, ByVal ex As Exception)
      RaiseEvent FileRenameFailed(Me, callerParameters, fromUrl, file, toUrl, ex)
    End Sub

    Protected Sub OnFileRenameCompleted(ByVal callerParameters As Object, ByVal fromUrl As Url, ByVal file As MediaFile, ByVal toUrl As Url)
      RaiseEvent FileRenameCompleted(Me, callerParameters, fromUrl, file, toUrl)
    End Sub

    Protected Sub OnQueryFileDeletion(ByVal callerParameters As Object, ByVal e As QueryProceedEventArgs)
      RaiseEvent QueryFileDeletion(Me, callerParameters, e)
    End Sub

    ''' <summary>
    ''' The event carries syncCallerParameters, set by Synchronise before it asks. WaitOne has no
    ''' timeout, so the calling thread blocks until the listener sets Proceed. Only an Action of Yes
    ''' gives True.
    ''' </summary>
    Public Function PromptFileDeletion(ByVal deleteTargetList As List(Of MediaFile)) As Boolean
      ' The listener answers through the event arguments, possibly from another thread.
      Dim query As New QueryProceedEventArgs(deleteTargetList)
      OnQueryFileDeletion(syncCallerParameters, query)
      query.Proceed.WaitOne()
      Return query.Action = DialogResult.Yes
    End Function

    Protected Sub OnFileDeleteStarted(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile)
      RaiseEvent FileDeleteStarted(Me, callerParameters, sourceUrl, file)
    End Sub

    Protected Sub OnFileDeleteFailed(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile, ByVal ex As Exception)
      RaiseEvent FileDeleteFailed(Me, callerParameters, sourceUrl, file, ex)
    End Sub

    Protected Sub OnFileDeleteCompleted(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile)
      RaiseEvent FileDeleteCompleted(Me, callerParameters, sourceUrl, file)
    End Sub

    Protected Sub OnFileNoUpdate(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal file As MediaFile, ByVal reason As FileNoUpdateReason)
      RaiseEvent FileNoUpdate(Me, callerParameters, sourceUrl, file, reason)
    End Sub

    Protected Sub OnPlaylistSynchroniseStarted(ByVal callerParameters As Object, ByVal playlist As PlaylistInfo)
      RaiseEvent PlaylistSynchroniseStarted(Me, callerParameters, playlist)
    End Sub

    Protected Sub OnPlaylistSynchroniseFailed(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal playlist As PlaylistInfo, ByVal ex As Exception)
      RaiseEvent PlaylistSynchroniseFailed(Me, callerParameters, sourceUrl, playlist, ex)
    End Sub

    Protected Sub OnPlaylistSynchroniseCompleted(ByVal callerParameters As Object, ByVal sourceUrl As Url, ByVal playlist As PlaylistInfo)
      RaiseEvent PlaylistSynchroniseCompleted(Me, callerParameters, sourceUrl, playlist)
    End Sub

    Public Overridable Sub BeginSynchronisation(ByVal estimateOnly As Boolean)
      ' Clearing the error and the counters makes each run report only its own failures and
      ' progress. estimateOnly is not used by the base version.
      synchronisationError = Nothing
      SyncProgressFileCount = 0
      SyncProgressFileTotal = 0
      SyncProgressWeightedCount = 0
      SyncProgressWeightedTotal = 0
    End Sub

    Public Overridable Sub EndSynchronisation(ByVal estimateOnly As Boolean)
      ' Free space is reported only after a real run, because an estimate changes nothing on the
      ' device.
      If Not estimateOnly Then RaiseEvent FreeSpaceChanged(Me, Nothing)
    End Sub

    Public Overridable Function GetSynchronisationError() As Exception
      Return synchronisationError
    End Function

    ''' <summary>
    ''' Synchronises the device as its settings say: the library's music files when the music
    ''' library is one of its sources, and the playlists chosen (all of them when so set).
    ''' </summary>
    Public Overridable Function Synchronise(ByVal callerParameters As Object) As Boolean
      ' The lookup is keyed by Url, ignoring case. A file met twice is kept once, first copy wins.
      ' Library music is included only when FileSource has the MusicLibrary bit.
      Dim lookup As New Dictionary(Of Url, MediaFile)(UrlComparer.OrdinalIgnoreCase)
      If SyncSettings IsNot Nothing AndAlso (SyncSettings.FileSource And FileSources.MusicLibrary) = FileSources.MusicLibrary Then
        For Each file As MediaFile In FileManager.GetLibraryFiles(MediaCategory.Music, False)
          If Not lookup.ContainsKey(file.Url) Then lookup.Add(file.Url, file)
        Next
      End If
      Dim playlists As New List(Of PlaylistInfo)
      For Each playlist As PlaylistInfo In Library.Playlists.GetPlaylists()
        ' With no SyncSettings no playlist is chosen. Otherwise each playlist is taken when all
        ' are to be synchronised or when its location is listed among the source playlists.
        If SyncSettings IsNot Nothing AndAlso (SyncSettings.PlaylistsSyncAll OrElse SyncSettings.SourcePlaylists.Contains(New FolderLocation(playlist.Url))) Then playlists.Add(playlist)
      Next
      ' This is a full synchronisation (partialSync False), so unmatched device files may be
      ' deleted.
      Return CBool(Synchronise(False, False, lookup, playlists, callerParameters))
    End Function

    Public Overridable Function Synchronise(ByVal files As IList(Of MediaFile), ByVal callerParameters As Object) As Boolean
      Dim lookup As New Dictionary(Of Url, MediaFile)(UrlComparer.OrdinalIgnoreCase)
      For Each file As MediaFile In files
        If Not lookup.ContainsKey(file.Url) Then lookup.Add(file.Url, file)
      Next
      ' Synchronising a given list is partial: nothing on the device is deleted and no playlist is
      ' written.
      Return CBool(Synchronise(False, True, lookup, New List(Of PlaylistInfo), callerParameters))
    End Function

    Public Overridable Function Synchronise(ByVal playlist As PlaylistInfo, ByVal callerParameters As Object) As Boolean
      ' A single playlist starts with an empty lookup. The protected Synchronise fills it with the
      ' playlist's own files, so only those are copied.
      Return CBool(Synchronise(False, True, New Dictionary(Of Url, MediaFile)(UrlComparer.OrdinalIgnoreCase), New List(Of PlaylistInfo) From {playlist}, callerParameters))
    End Function

    ''' <summary>
    ''' Where a file goes on the device: the music folder of the device, under the file's name.
    ''' </summary>
    Protected Overridable Function GetTargetUrl(ByVal file As MediaFile) As Url
      ' Only the file name is kept. C:\A\x.mp3 and C:\B\x.mp3 both map to x.mp3 in the music
      ' folder, or in the root folder when that is empty.
      Dim folder As FolderLocation = If(SyncToMusicFolderPath.IsEmpty, RootFolderPath, SyncToMusicFolderPath)
      Return FileLocation.BuildUrl(folder, file.Url.Filename)
    End Function

    ''' <summary>
    ''' Copies the files (and those of the playlists) that the device lacks, reporting each copy
    ''' through the file events, then writes the playlists in the device's playlist folder. A full
    ''' synchronisation set to delete unmatched files first deletes the device's music files that
    ''' no synchronised file maps to (asking first when set to), reporting each through the delete
    ''' events; a refused deletion ends it there, before anything is copied or written. When
    ''' estimateOnly, only counts what would be copied or deleted. The result is True when nothing
    ''' failed or was refused.
    ''' </summary>
    Protected Overridable Function Synchronise(ByVal estimateOnly As Boolean, ByVal partialSync As Boolean, ByVal sourceFileLookup As Dictionary(Of Url, MediaFile), ByVal sourcePlaylists As List(Of PlaylistInfo), ByVal callerParameters As Object) As Object
      BeginSynchronisation(estimateOnly)
      OnSynchronisationStarting(callerParameters)
      ' Each playlist's files are read once, in playlist order, and kept so that the device
      ' playlist is later written in the same order.
      Dim playlistFiles As New Dictionary(Of PlaylistInfo, List(Of MediaFile))
      For Each playlist As PlaylistInfo In sourcePlaylists
        Dim files As List(Of MediaFile) = playlist.GetFiles(SortOrder.None)
        playlistFiles(playlist) = files
        For Each file As MediaFile In files
          ' Playlist members are added to the lookup so they are copied with the other files. A
          ' Url already present keeps its first MediaFile.
          If Not sourceFileLookup.ContainsKey(file.Url) Then sourceFileLookup.Add(file.Url, file)
        Next
      Next
      Dim toCopy As New List(Of KeyValuePair(Of MediaFile, Url))
      Dim deviceFiles As New Dictionary(Of Url, MediaFile)(UrlComparer.OrdinalIgnoreCase)
      For Each file As MediaFile In sourceFileLookup.Values
        Dim targetUrl As Url = GetTargetUrl(file)
        ' Only the target's existence is tested. A file already there is reported as not updated
        ' and is never copied again, even if its tags or contents differ.
        If FileExists(targetUrl) Then
          OnFileNoUpdate(callerParameters, file.Url, file, FileNoUpdateReason.SourceFileIsOnDevice)
        Else
          toCopy.Add(New KeyValuePair(Of MediaFile, Url)(file, targetUrl))
        End If
      Next
      Dim toDelete As New List(Of MediaFile)
      ' Deletion happens only on a full run with DeleteUnmatchedTargetFiles set. The music folder
      ' is scanned with its subfolders.
      If Not partialSync AndAlso SyncSettings IsNot Nothing AndAlso SyncSettings.DeleteUnmatchedTargetFiles Then
        ' A device file is kept when its Url is the target Url of any source file, ignoring case.
        ' Source x.mp3 keeps Music\x.mp3, while Music\Old\y.mp3 matches nothing and is marked for
        ' deletion.
        Dim targetUrls As New HashSet(Of Url)(sourceFileLookup.Values.Select(AddressOf GetTargetUrl), UrlComparer.OrdinalIgnoreCase)
        toDelete = GetFolderFiles(MediaCategory.Music, If(SyncToMusicFolderPath.IsEmpty, RootFolderPath, SyncToMusicFolderPath), True).FindAll(Function(file) Not targetUrls.Contains(file.Url))
      End If
      ' Each deletion and each copy counts as one step. 3 copies and 2 deletions give a total of
      ' 5.
      SyncProgressFileTotal = toCopy.Count + toDelete.Count
      SyncProgressWeightedTotal = SyncProgressFileTotal
      OnSynchronisationScanComplete(callerParameters)
      ' An estimate stops after reporting the totals. Nothing is deleted, copied or written, and
      ' the result is True.
      If estimateOnly Then
        EndSynchronisation(True)
        Return True
      End If
      ' This is stored before the prompt so that PromptFileDeletion hands the listener this run's
      ' parameters.
      syncCallerParameters = callerParameters
      ' The totals are reported before any step, so a synchronisation with nothing to do reports 0 of 0.
      OnSynchronisationProgressChanged(callerParameters)
      ' SyncSettings is not Nothing here, because toDelete can only be non-empty when it was set.
      ' The prompt is asked only when ConfirmDeletion is set.
      If toDelete.Count > 0 AndAlso (Not SyncSettings.ConfirmDeletion OrElse PromptFileDeletion(toDelete)) Then
        For Each file As MediaFile In toDelete
          OnFileDeleteStarted(callerParameters, file.Url, file)
          Try
            ' Deletion goes through the Url overload, which gets the file with GetFile, and always
            ' erases permanently.
            DeleteFile(file.Url, True)
            OnFileDeleteCompleted(callerParameters, file.Url, file)
          Catch ex As Exception
            ' A failed deletion is recorded and the loop goes on to the next file. Progress still
            ' counts the step.
            synchronisationError = ex
            OnFileDeleteFailed(callerParameters, file.Url, file, ex)
          End Try
          SyncProgressFileCount += 1
          SyncProgressWeightedCount += 1
          OnSynchronisationProgressChanged(callerParameters)
        Next
      ElseIf toDelete.Count > 0 Then
        ' A refused deletion ends the run before any copy or playlist. Free space is still
        ' reported, and the result is False.
        EndSynchronisation(False)
        Return False
      End If
      For Each copy As KeyValuePair(Of MediaFile, Url) In toCopy
        OnFileCopyStarted(callerParameters, copy.Key.Url, copy.Key)
        Try
          ' deviceFiles maps each source Url to the file CopyFile returns, with play counters
          ' kept, for the playlists below. A failed copy leaves no entry.
          deviceFiles(copy.Key.Url) = CopyFile(copy.Key, copy.Value, True)
          OnFileCopyCompleted(callerParameters, copy.Key.Url, deviceFiles(copy.Key.Url))
        Catch ex As Exception
          synchronisationError = ex
          OnFileCopyFailed(callerParameters, copy.Key.Url, copy.Key, ex)
        End Try
        SyncProgressFileCount += 1
        SyncProgressWeightedCount += 1
        OnSynchronisationProgressChanged(callerParameters)
      Next
      For Each entry As KeyValuePair(Of PlaylistInfo, List(Of MediaFile)) In playlistFiles
        OnPlaylistSynchroniseStarted(callerParameters, entry.Key)
        Try
          Dim onDevice As New List(Of MediaFile)
          For Each file As MediaFile In entry.Value
            Dim deviceFile As MediaFile = Nothing
            ' A member is found among this run's copies first, otherwise at its target Url on the
            ' device. Members in neither place are left out of the device playlist.
            If deviceFiles.TryGetValue(file.Url, deviceFile) Then
              onDevice.Add(deviceFile)
            ElseIf FileExists(GetTargetUrl(file)) Then
              onDevice.Add(GetFile(GetTargetUrl(file)))
            End If
          Next
          ' Save writes the file, or hands it to the storage where the device keeps its own playlists.
          CreatePlaylist(If(SyncToPlaylistFolderPath.IsEmpty, RootFolderPath, SyncToPlaylistFolderPath), entry.Key.Name).Save(onDevice)
          ' Completion is reported against the source playlist's Url, not the playlist written on
          ' the device.
          OnPlaylistSynchroniseCompleted(callerParameters, entry.Key.Url, entry.Key)
        Catch ex As Exception
          synchronisationError = ex
          OnPlaylistSynchroniseFailed(callerParameters, entry.Key.Url, entry.Key, ex)
        End Try
      Next
      ' Free space is reported. The result is True only if no deletion, copy or playlist recorded
      ' an exception.
      EndSynchronisation(False)
      Return synchronisationError Is Nothing
    End Function

#End Region

  End Class

End Namespace
