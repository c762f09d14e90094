' Exposes an ordinary Windows drive, fixed or removable, as a Storage so the rest of the player
' can list folders, scan media, move, copy and delete files, handle playlists and linked artwork,
' and open streams on it. The constructor reads the drive's type and volume name once, and the
' IsRemoveableDevice flag it sets picks the path almost every later method takes. Removable drives
' keep their MediaFile objects in LoadedCache, while fixed drives read through FileManager or
' return old/new URL pairs for the caller to apply. Close flushes the cache and must run before
' Eject, which Eject itself ensures.
#Region " Imports "

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security

Imports MusicBee.Settings

#End Region

Namespace Media

  Friend Class MassStorage

    Inherits Storage

#Region " Properties "

    ''' <summary>
    ''' Supplies the drive type, root, total size and free space; it is Nothing when the storage was
    ''' built without a drive, and several methods fall back to defaults in that case.
    ''' </summary>
    Protected driveInfo As DriveInfo
    ''' <summary>
    ''' Lazily filled by GetLargeDeviceIcon so the 96x96 icon is extracted at most once per
    ''' instance.
    ''' </summary>
    Protected largeIcon As Bitmap = Nothing

#End Region

#Region " Construction "

    ''' <summary>
    ''' Only sets the device type; it does not run Initialise or create SyncSettings.
    ''' </summary>
    Public Sub New()
      PortableDeviceType = Media.PortableDeviceType.UsbDrive
    End Sub

    Public Sub New(driveInfo As DriveInfo)
      ' Assigned before SetDeviceProperties, which reads driveInfo.RootDirectory through this
      ' field.
      Me.driveInfo = driveInfo
      ' Without a drive there is no device type, but the storage is still treated as removable, so
      ' it uses the device cache paths.
      If driveInfo Is Nothing Then
        PortableDeviceType = Media.PortableDeviceType.None
        IsRemoveableDevice = True
      Else
        SetDeviceProperties(driveInfo.DriveType)
        RootFolderPath = New FolderLocation(Win32.NativeIO.FromSystemPath(driveInfo.RootDirectory.FullName))
        NamedDevicePath = New FolderLocation(DeviceName)
      End If
      ' Initialise copies IsRemoveableDevice into the media and podcast flags, so it has to run
      ' after SetDeviceProperties has set that flag.
      Initialise()
      ' Created last so the settings object receives a storage whose name, Id and capabilities are
      ' already set.
      SyncSettings = New SynchronisationSettings(Me)
    End Sub

    Protected Sub Initialise()
      StorageType = StorageType.MassStorage
      IsMassStorageDevice = True
      IsRemoveableMedia = IsRemoveableDevice
      IsFoldersSupported = True
      ' Podcasts are offered only on removable drives; fixed drives report them as unsupported.
      IsPodcastsSupported = IsRemoveableDevice
      IsAudioBooksSupported = True
      IsVideoSupported = True
      IsFileMoveSupported = True
      IsFileSeekSupported = True
      IsFileTagsAndArtworkInDatabase = False
      IsHighLatency = False
      IsWriteable = True
      RecommendedReadBufferSize = 4096
      ' The 65536 write size matches the buffer that OpenFileWriteStream asks for.
      RecommendedWriteBufferSize = 65536
      SupportedImageFormats.AddRange({"JPEG", "PNG", "GIF", "BMP"})
    End Sub

    ''' <summary>
    ''' Derives the name and Id: a fixed drive uses its root path for both, while a removable drive
    ''' uses its volume label when it has one and otherwise the translated generic name plus the
    ''' drive letter.
    ''' </summary>
    Private Sub SetDeviceProperties(driveType As DriveType)
      Me.IsRemoveableDevice = (driveType = DriveType.Removable)
      ' Only removable drives are marked as USB drives; every other drive type gets the enum's
      ' default value.
      PortableDeviceType = If(Me.IsRemoveableDevice, Media.PortableDeviceType.UsbDrive, Nothing)
      Id = driveInfo.RootDirectory.FullName
      If Not Me.IsRemoveableDevice Then
        DeviceName = Id
      Else
        Dim volumeName As String = Win32.NativeIO.Drive.GetVolumeName(Id)
        If Not String.IsNullOrEmpty(volumeName) Then
          DeviceName = volumeName
          Id = DeviceName
        Else
          DeviceName = Localisation.GetTranslation("Main.msg.ReDi", "Removable Disk")
          ' With no volume label and the untranslated name, root E:\ gives the Id "Removable
          ' DiskE", so two unlabelled drives still get different Ids.
          Id = DeviceName & Id.Chars(0)
        End If
        ' Total size is recorded only for removable drives.
        totalStorage = CULng(driveInfo.TotalSize)
      End If
      ' Only removable drives publish a portable device Id; for a fixed drive it is cleared.
      If (Me.IsRemoveableDevice) Then
        PortableDeviceId = Id
      Else
        PortableDeviceId = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Disposal only closes, which flushes the cache, and suppresses finalization.
    ''' </summary>
    Public NotOverridable Overrides Sub Dispose()
      Close()
      GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " Public Methods - Storage Device Control "

    ''' <summary>
    ''' Flushes the cache and then drops it, so calling Close a second time does nothing.
    ''' </summary>
    Public NotOverridable Overrides Sub Close()
      If cache IsNot Nothing Then
        cache.Flush()
        cache = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Fixed drives cannot be ejected and return False at once; otherwise the cache is flushed
    ''' before the drive is removed.
    ''' </summary>
    Public Overrides Function Eject() As Boolean
      If Not Me.IsRemoveableDevice Then Return False
      Close()
      Return ForceEject(Me.RootFolderPath.Location.Chars(0))
    End Function

    ''' <summary>
    ''' Runs the external RemoveDrive.exe with an argument such as "E:", with no window, and blocks
    ''' until it exits; exit code 0 counts as success.
    ''' </summary>
    Public Shared Function ForceEject(driveLetter As Char) As Boolean
      Using removeDriveProcess As New Process()
        removeDriveProcess.StartInfo.FileName = "RemoveDrive.exe"
        removeDriveProcess.StartInfo.CreateNoWindow = True
        removeDriveProcess.StartInfo.UseShellExecute = False
        removeDriveProcess.StartInfo.Arguments = driveLetter & ":"
        removeDriveProcess.Start()
        removeDriveProcess.WaitForExit()
        Return (removeDriveProcess.ExitCode = 0)
      End Using
    End Function

    Public Overrides ReadOnly Property IsReady() As Boolean
      Get
        Return Win32.NativeIO.Drive.IsReady(CStr(RootFolderPath))
      End Get
    End Property

#End Region

#Region " Public Methods - Folders "

    ''' <summary>
    ''' Falls back to the generic USB image when there is no drive or it has no root directory; if
    ''' icon extraction throws, the result is Nothing.
    ''' </summary>
    Protected NotOverridable Overrides Function GetSmallDeviceIcon() As Bitmap
      If driveInfo Is Nothing OrElse driveInfo.DriveType = System.IO.DriveType.NoRootDirectory Then
        Return ImageGallery.GenericUsbStorage
      Else
        Try
          Return Win32.GetFolderIcon(RootFolderPath, False)
        Catch
          Return Nothing
        End Try
      End If
    End Function

    ''' <summary>
    ''' On a failed or empty 96x96 extraction the generic portable device image is stored instead,
    ''' so later calls never retry the extraction.
    ''' </summary>
    Public Overrides Function GetLargeDeviceIcon() As Bitmap
      If Me.largeIcon Is Nothing Then
        Try
          largeIcon = Win32.GetFolderIcon(RootFolderPath, New Size(96, 96), False)
        Catch
        End Try
        If (largeIcon Is Nothing) Then largeIcon = ImageGallery.GenericPortableDevice
      End If
      Return largeIcon
    End Function

    ''' <summary>
    ''' The folder argument is ignored because free space is taken from the drive as a whole; with
    ''' no drive the result is 0.
    ''' </summary>
    Public Overrides Function GetStorageFreeSpace(Optional storageFolder As FolderLocation = Nothing) As ULong
      If driveInfo Is Nothing Then Return 0UL
      Return CULng(driveInfo.AvailableFreeSpace)
    End Function

    Public NotOverridable Overrides Function FolderExists(path As FolderLocation) As Boolean
      Return Win32.NativeIO.Directory.Exists(path)
    End Function

    ''' <summary>
    ''' An empty path means the top level, which lists just the root folder. Otherwise subfolders
    ''' are filtered and sorted case-insensitively.
    ''' </summary>
    Public NotOverridable Overrides Function GetFolders(path As FolderLocation) As List(Of FolderLocation)
      Dim matchingPaths As New List(Of FolderLocation)
      If path.IsEmpty Then
        matchingPaths.Add(RootFolderPath)
      Else
        Try
          For Each directory As DirectoryFileInfo In Win32.NativeIO.Directory.EnumerateDirectories(path, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, False)
            ' A folder is skipped only when it is both Hidden and System; a folder that is only
            ' Hidden is still listed.
            If (directory.Attributes And (FileAttributes.Hidden Or FileAttributes.System)) = (FileAttributes.Hidden Or FileAttributes.System) Then Continue For
            ' Folders listed in StorageManager.SystemFolders are never offered.
            If Array.IndexOf(StorageManager.SystemFolders, CType(directory.Url, FolderLocation)) <> -1 Then Continue For
            matchingPaths.Add(New FolderLocation(directory.Url.ToString))
          Next
          ' If enumeration throws, the catch below returns whatever was collected so far,
          ' unsorted.
          matchingPaths.Sort(FolderLocationComparer.OrdinalIgnoreCase)
        Catch
        End Try
      End If
      Return matchingPaths
    End Function

    ''' <summary>
    ''' Works in two passes. First it enumerates supported media files and cue sheets separately.
    ''' Then it builds a MediaFile for each one, filters by category, reports progress, and finally
    ''' attaches cue sheets to the audio files they describe.
    ''' </summary>
    Public NotOverridable Overrides Function GetFolderFiles(category As MediaCategory, path As FolderLocation, includeSubFolders As Boolean) As List(Of MediaFile)
      Dim urls As New List(Of Url)
      Dim cueFileUrls As New List(Of Url)
      ' Progress is first reported with -1, an unknown count, and then again once the total is
      ' known.
      OnScanning(path, -1)
      For Each url As Url In Win32.NativeIO.Directory.EnumerateUrls(path, Nothing, If(includeSubFolders, Win32.DirectorySearchOption.AllDirectories, Win32.DirectorySearchOption.TopDirectoryOnly), True)
        If File.IsSupportedMediaFile(url) Then
          urls.Add(url)
        ElseIf String.Compare(url.FilenameExtension, ".cue", StringComparison.OrdinalIgnoreCase) = 0 Then
          cueFileUrls.Add(url)
        End If
      Next
      OnScanning(path, urls.Count)

      ' The sync podcast and audiobook folders are read once, before the loop, and are then used
      ' to keep those files out of Music.
      Dim cachePodcastFolderPath As FolderLocation = SyncToPodcastFolderPath
      Dim cacheAudioBookFolderPath As FolderLocation = SyncToAudioBookFolderPath

      ' Every OnScanned call passes this total of candidate files, including files the category
      ' filter later drops.
      Dim scanned As Integer = urls.Count
      Dim files As New List(Of MediaFile)
      For Each url As Url In urls
        Dim scannedFile As MediaFile
        ' On a removable drive, a file already known to FileManager is reused only when it belongs
        ' to a library. Otherwise it is dropped from that cache and taken from the device's own
        ' cache through GetFile.
        If Me.IsRemoveableDevice Then
          If FileManager.TryGetFile(url, scannedFile) Then
            If Not scannedFile.IsInAnyLibrary Then
              FileManager.RemoveFromCache(url)
              scannedFile = GetFile(url)
            End If
          Else
            scannedFile = GetFile(url)
          End If
        Else
          scannedFile = FileManager.GetFile(url)
        End If
        ' Playlist files never appear in any category.
        If scannedFile.IsPlaylistFile Then Continue For
        Select Case category
          Case MediaCategory.Music
            ' Music excludes podcasts, video, and anything under the sync podcast or audiobook
            ' folders (where the device has them).
            If scannedFile.IsPodcast OrElse File.IsVideoFile(url) _
              OrElse (Not cachePodcastFolderPath.IsEmpty AndAlso scannedFile.Url.Location.StartsWith(cachePodcastFolderPath)) _
              OrElse (Not cacheAudioBookFolderPath.IsEmpty AndAlso scannedFile.Url.Location.StartsWith(cacheAudioBookFolderPath)) Then Continue For
            files.Add(scannedFile)
            OnScanned(files, scanned)
          Case MediaCategory.Podcast
            If Not scannedFile.IsPodcast AndAlso Not TypeOf Me Is MassStorage Then Continue For
            files.Add(scannedFile)
            OnScanned(files, scanned)
          Case MediaCategory.AudioBook
            If scannedFile.IsPodcast OrElse File.IsVideoFile(url) Then Continue For
            files.Add(scannedFile)
            OnScanned(files, scanned)
          Case MediaCategory.Video
            If scannedFile.IsPodcast OrElse Not File.IsVideoFile(url) Then Continue For
            files.Add(scannedFile)
            OnScanned(files, scanned)
          ' With no category every file is returned, and a virtual file is replaced by the split
          ' tracks CueSheetManager makes from it.
          Case MediaCategory.None
            If Not scannedFile.IsVirtualFile Then
              files.Add(scannedFile)
            Else
              files.AddRange(CueSheetManager.GetSplitFiles(scannedFile))
            End If
            OnScanned(files, scanned)
        End Select
      Next
      ' A cue sheet belongs to a media file when both share a folder and base name, ignoring case.
      ' For example, Album.cue and Album.flac in one folder attach Album.cue to Album.flac.
      If (category = MediaCategory.Music OrElse category = MediaCategory.None) AndAlso cueFileUrls.Count > 0 Then
        Dim cueSheetFilenames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each cueFileUrl As Url In cueFileUrls
          cueSheetFilenames.Add(CStr(FileLocation.BuildUrl(cueFileUrl.FolderPath, cueFileUrl.FilenameWithoutExtension)))
        Next
        For Each file As MediaFile In files
          ' Virtual files come from cue sheets already and are not matched again.
          If file.IsVirtualFile Then Continue For
          If cueSheetFilenames.Contains(CStr(FileLocation.BuildUrl(file.Url.FolderPath, file.Url.FilenameWithoutExtension))) Then
            CueSheetManager.AddCueSheetToCache(file, FileLocation.BuildUrl(file.Url.FolderPath, file.Url.FilenameWithoutExtension & ".cue"))
          End If
        Next
      End If
      Return files
    End Function

    ''' <summary>
    ''' Same enumeration as GetFolderFiles but returns only the URLs of supported media files, with
    ''' no cue handling, category filtering or MediaFile creation.
    ''' </summary>
    Protected Overrides Function GetFolderFileUrls(path As FolderLocation, includeSubFolders As Boolean) As List(Of Url)
      Dim urls As New List(Of Url)
      For Each url As Url In Win32.NativeIO.Directory.EnumerateUrls(path, Nothing, If(includeSubFolders, Win32.DirectorySearchOption.AllDirectories, Win32.DirectorySearchOption.TopDirectoryOnly), True)
        If File.IsSupportedMediaFile(url) Then urls.Add(url)
      Next
      Return urls
    End Function

    Public NotOverridable Overrides Sub CreateFolder(path As FolderLocation)
      Win32.NativeIO.Directory.Create(path, False)
    End Sub

    ''' <summary>
    ''' The files are collected before the move, because their old URLs are needed afterwards and
    ''' fromPath no longer exists once moved.
    ''' </summary>
    Public NotOverridable Overrides Function MoveFolder(fromPath As FolderLocation, toPath As FolderLocation) As List(Of KeyValuePair(Of Url, Url))
      Dim movedUrls As New List(Of KeyValuePair(Of Url, Url))
      Dim files As List(Of MediaFile) = GetFolderFiles(MediaCategory.None, fromPath, True)
      ' When the two paths compare equal, the folder is moved to a sibling named with ".tmp"
      ' appended and then back to toPath, rather than in a single move onto itself.
      If toPath <> fromPath Then
        Win32.NativeIO.Directory.Move(fromPath, toPath, False)
      Else
        Dim tempName As New FolderLocation(toPath.ParentPath & toPath.Name & ".tmp")
        Win32.NativeIO.Directory.Move(fromPath, tempName, False)
        Win32.NativeIO.Directory.Move(tempName, toPath, False)
      End If
      For Each file As MediaFile In files
        For Each picture As PictureInformation In file.Artwork
          ' Only the first organised-copy artwork link of each file is rebased, keeping its file
          ' name but placing it under toPath.
          If (picture.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
            picture.LinkedFileUrl = FileLocation.BuildUrl(toPath, picture.LinkedFileUrl.Filename)
            Exit For
          End If
        Next
        Dim oldUrl As Url = file.Url
        ' The new URL is rebuilt under toPath from the file's URL taken relative to fromPath, so
        ' subfolder structure is kept.
        Dim newUrl As Url = FileLocation.BuildUrl(toPath, CStr(file.Url(fromPath)))
        ' A removable drive updates its own cache in place and returns an empty list. A fixed
        ' drive leaves the files untouched and returns old/new URL pairs for the caller to apply.
        If Me.IsRemoveableDevice Then
          file.Url = newUrl
          LoadedCache.RemoveFromCache(oldUrl)
          LoadedCache.UpdateCache(file)
        Else
          movedUrls.Add(New KeyValuePair(Of Url, Url)(oldUrl, newUrl))
        End If
      Next
      Return movedUrls
    End Function

    ''' <summary>
    ''' Copies every file in the tree except Thumbs.db. Supported media files also get a new
    ''' MediaFile cloned from the source's metadata and registered in the cache that matches this
    ''' drive type.
    ''' </summary>
    Public NotOverridable Overrides Sub CopyFolder(fromPath As FolderLocation, toPath As FolderLocation)
      For Each sourceUrl As Url In Win32.NativeIO.Directory.GetUrls(fromPath, "*.*", Win32.DirectorySearchOption.AllDirectories, True)
        If String.Compare(sourceUrl.Filename, "Thumbs.db", StringComparison.OrdinalIgnoreCase) = 0 Then Continue For
        Dim destinationUrl As Url = FileLocation.BuildUrl(toPath, CStr(sourceUrl(fromPath)))
        ExecuteFileCopy(sourceUrl, destinationUrl)
        If Not File.IsSupportedMediaFile(sourceUrl) Then Continue For
        Dim sourceFile As MediaFile = FileManager.GetFile(sourceUrl)
        Dim destinationFile As New MediaFile
        sourceFile.CopyTo(destinationFile, True)
        destinationFile.Url = destinationUrl
        ' The copy's category is cleared, and its size and modified date are read from the new
        ' file rather than copied from the source.
        destinationFile.Category = MediaCategory.None
        Dim destinationFileInfo As FileInfo = GetFileInfo(destinationUrl)
        destinationFile.FileSizeInBytes = destinationFileInfo.Length
        destinationFile.DateModified = destinationFileInfo.DateModified
        If Me.IsRemoveableDevice Then LoadedCache.UpdateCache(destinationFile) Else FileManager.UpdateCache(destinationFile)
      Next
    End Sub

    ''' <summary>
    ''' Deletes a folder only if it holds no subfolders and only leftover artwork files. Any other
    ''' file, a subfolder, an empty or root path, a missing folder or any exception gives False.
    ''' </summary>
    Public NotOverridable Overrides Function DeleteFolder(path As FolderLocation) As Boolean
      If path.IsEmpty OrElse path.IsRootFolder OrElse Not Win32.NativeIO.Directory.Exists(path) Then Return False
      Try
        For Each fileInfo As DirectoryFileInfo In Win32.NativeIO.Directory.EnumerateFileSystemInfos(path, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, False)
          If (fileInfo.Attributes And FileAttributes.Directory) = FileAttributes.Directory Then Return False
          Dim name As String = fileInfo.Url.Filename
          ' Allowed leftovers are AlbumArtSmall.jpg, Thumbs.db and .jpg files whose names start
          ' with "AlbumArt_{". A folder that also holds cover.png is kept.
          If (String.Compare(name, "AlbumArtSmall.jpg", StringComparison.OrdinalIgnoreCase) = 0) _
            OrElse (String.Compare(name, "Thumbs.db", StringComparison.OrdinalIgnoreCase) = 0) _
            OrElse (name.StartsWith("AlbumArt_{", StringComparison.OrdinalIgnoreCase) AndAlso String.Compare(fileInfo.Url.FilenameExtension, ".jpg", StringComparison.OrdinalIgnoreCase) = 0) Then
            ' Read-only leftovers are set to Normal first so the recursive delete can remove them.
            If (fileInfo.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
              Win32.NativeIO.File.SetAttributes(fileInfo.Url, FileAttributes.Normal, False)
            End If
          Else
            Return False
          End If
        Next
        ' The delete is tried at most twice, with a 100 ms pause between attempts.
        Dim attempts As Integer = 0
        Do
          attempts += 1
          If Win32.NativeIO.Directory.Delete(path, True, True) Then Return True
          If attempts = 2 Then Return False
          Threading.Thread.Sleep(100)
        Loop
      Catch
      End Try
      Return False
    End Function

    ''' <summary>
    ''' Keyed by URL with case-insensitive ordering, so the result comes back sorted. A duplicate
    ''' key makes Add throw, and the per-entry catch then skips that entry, as it does any playlist
    ''' that fails to load.
    ''' </summary>
    Public NotOverridable Overrides Function GetPlaylists(path As FolderLocation) As List(Of PlaylistInfo)
      Dim matchingPlaylists As New SortedList(Of Url, PlaylistInfo)(UrlComparer.OrdinalIgnoreCase)
      For Each playlist As Url In Win32.NativeIO.Directory.EnumerateUrls(path, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, False)
        Try
          If Not File.IsPlaylistFile(playlist) Then Continue For
          If File.IsSmartPlaylist(playlist) Then
            matchingPlaylists.Add(playlist, New SmartPlaylist(playlist))
          Else
            ' Removable drives tag ordinary playlists with this device's Id; fixed drives pass
            ' Nothing.
            matchingPlaylists.Add(playlist, New PlaylistInfo(New ContentLocation(ContentType.Playlist, playlist, If(Not Me.IsRemoveableDevice, Nothing, Id))))
          End If
        Catch ex As Exception
        End Try
      Next
      Return New List(Of PlaylistInfo)(matchingPlaylists.Values)
    End Function

    ''' <summary>
    ''' Not supported on this storage; every call throws InvalidOperationException.
    ''' </summary>
    Public NotOverridable Overrides Function GetPlaylistFiles(url As Url) As List(Of MediaFile)
      Throw New InvalidOperationException
    End Function

    ''' <summary>
    ''' Removable drives use the sync settings' playlist format and fixed drives use the library's
    ''' format. The file is created empty, and the extension comes from that format.
    ''' </summary>
    Public NotOverridable Overrides Function CreatePlaylist(path As FolderLocation, name As String) As PlaylistInfo
      Dim playlistFormat As PlaylistFormat = If(Me.IsRemoveableDevice, SyncSettings.PlaylistFormat, Library.Playlists.Format)
      Dim playlistUrl As Url = FileLocation.BuildUrl(path, name & File.GetPlaylistFilenameExtension(playlistFormat))
      CreateFile(playlistUrl)
      Return New PlaylistInfo(New ContentLocation(ContentType.Playlist, playlistUrl, If(Not Me.IsRemoveableDevice, Nothing, Id))) With {.Format = playlistFormat}
    End Function

    Public NotOverridable Overrides Sub UpdatePlaylist(playlist As PlaylistInfo, files As IList(Of MediaFile))
      ' Not supported on this storage; every call throws InvalidOperationException.
      Throw New InvalidOperationException
    End Sub

    Public NotOverridable Overrides Sub MovePlaylist(playlist As PlaylistInfo, toUrl As Url)
      ' URLs that are equal apart from letter case are renamed through a temporary file, so a
      ' case-only rename goes through two moves.
      If String.Compare(CStr(playlist.Url), CStr(toUrl), StringComparison.OrdinalIgnoreCase) = 0 Then
        Dim tempFileUrl As Url = FileLocation.GetTempUrl(".tmp")
        Try
        Finally
          Win32.NativeIO.File.Move(playlist.Url, tempFileUrl, False)
          Win32.NativeIO.File.Move(tempFileUrl, toUrl.Location, False)
        End Try
      Else
        MoveFile(playlist.Url, toUrl)
      End If
      ' After the move the playlist's name is taken from the new file name without its extension.
      playlist.Name = toUrl.FilenameWithoutExtension
      playlist.ContentLocation.Url = toUrl
    End Sub

    Public NotOverridable Overrides Sub DeletePlaylist(playlist As PlaylistInfo)
      ' A missing file is ignored. An existing one takes the non-permanent branch of DeleteFile.
      If Not FileExists(playlist.Url) Then Exit Sub
      DeleteFile(playlist.Url, False)
    End Sub

#End Region

#Region " Public Methods - Files "

    ''' <summary>
    ''' Checks whether a file with this media file's name exists in another folder.
    ''' </summary>
    Public NotOverridable Overrides Function FileExists(path As FolderLocation, file As MediaFile) As Boolean
      Return Win32.NativeIO.File.Exists(FileLocation.BuildUrl(path, file.Url.Filename))
    End Function

    Public NotOverridable Overrides Function FileExists(url As Url) As Boolean
      Return Win32.NativeIO.File.Exists(url)
    End Function

    ''' <summary>
    ''' A file counts as write-protected if it has either the ReadOnly or the System attribute.
    ''' </summary>
    Public NotOverridable Overrides Function IsFileWriteProtected(url As Url) As Boolean
      Dim attributes As FileAttributes = Win32.NativeIO.File.GetAttributes(url, True)
      Return ((attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly) OrElse ((attributes And FileAttributes.System) = FileAttributes.System)
    End Function

    Public NotOverridable Overrides Function GetFileInfo(url As Url) As FileInfo
      Return Win32.NativeIO.File.GetFileInformation(url)
    End Function

    Public NotOverridable Overrides Function GetFileModificationDate(url As Url) As Date
      ' Returns the last write time in UTC.
      Return Win32.NativeIO.File.GetLastWriteTimeUtc(url)
    End Function

    Public NotOverridable Overrides Sub SetFileInfo(url As Url, fileInfo As FileInfo)
      Win32.NativeIO.File.SetFileInformation(url, fileInfo, False)
    End Sub

    ''' <summary>
    ''' Fixed drives build a fresh MediaFile on each call. Removable drives return the LoadedCache
    ''' entry, creating and caching one on a miss, so repeated calls share one object.
    ''' </summary>
    Public NotOverridable Overrides Function GetFile(url As Url) As MediaFile
      Dim file As MediaFile
      If Not Me.IsRemoveableDevice Then
        file = New MediaFile(url)
      Else
        Dim cached As MediaFile = Nothing
        If Not LoadedCache.TryGetValue(url, cached) Then
          cached = New MediaFile(url)
          LoadedCache.UpdateCache(cached)
        End If
        file = cached
      End If
      Return file
    End Function

    Protected Overrides Function GetMatchingFile(file As MediaFile) As MediaFile
      Return Nothing
    End Function

    Public NotOverridable Overrides Function GetFileArtwork(url As Url) As List(Of Picture)
      ' A missing file yields an empty list instead of trying to read artwork.
      Return If(Not Win32.NativeIO.File.Exists(url), New List(Of Picture), File.GetFileArtwork(url))
    End Function

    ''' <summary>
    ''' For folder.jpg, returns the folder's files whose artwork uses the folder thumbnail. For any
    ''' other picture, returns the files the device cache links to it, plus folder files whose
    ''' artwork links to that exact URL.
    ''' </summary>
    Public NotOverridable Overrides Function GetFileArtworkReferences(pictureUrl As Url) As List(Of Url)
      Dim matchingFileUrls As New List(Of Url)
      If (String.Compare(pictureUrl.Filename, "folder.jpg", StringComparison.OrdinalIgnoreCase) = 0) Then
        For Each file As MediaFile In GetFolderFiles(MediaCategory.None, pictureUrl.FolderPath, False)
          For Each picture As PictureInformation In file.Artwork
            If (picture.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then
              matchingFileUrls.Add(file.Url)
              Exit For
            End If
          Next
        Next
      Else
        matchingFileUrls.AddRange(LoadedCache.GetFilesReferencingArtwork(pictureUrl))
        For Each file As MediaFile In GetFolderFiles(MediaCategory.None, pictureUrl.FolderPath, False)
          For Each picture As PictureInformation In file.Artwork
            If picture.LinkedFileUrl = pictureUrl Then
              matchingFileUrls.Add(file.Url)
              Exit For
            End If
          Next
        Next
      End If
      Return matchingFileUrls
    End Function

    Public NotOverridable Overrides Function GetPicture(url As Url) As BufferedData
      Return New BufferedData(Win32.NativeIO.File.ReadAllBytes(url))
    End Function

    Public NotOverridable Overrides Sub CreateFile(url As Url)
      Win32.NativeIO.File.Create(url, False)
    End Sub

    ''' <summary>
    ''' Replaces toUrl with fromUrl through NativeIO, optionally suppressing errors.
    ''' </summary>
    Public Shared Sub ReplaceFile(fromUrl As Url, toUrl As Url, Optional suppressErrors As Boolean = False)
      Win32.NativeIO.File.Replace(fromUrl, toUrl, suppressErrors)
    End Sub

    ''' <summary>
    ''' Moves a media file and keeps its linked artwork and same-named side files with it. A move
    ''' onto a portable device is handed to that storage instead.
    ''' </summary>
    Public NotOverridable Overrides Sub MoveFile(file As MediaFile, toUrl As Url)
      Dim fromUrl As Url = file.Url
      Dim toStorage As Storage = StorageManager.GetStorage(toUrl)
      If toStorage.StorageType = StorageType.PortableDevice Then
        toStorage.MoveFile(file, toUrl)
        Exit Sub
      End If
      Dim updateArtworkLinks As Boolean = False
      ' Linked artwork only needs rework when the folder changes. Pictures are read before the
      ' move, while the file is still at fromUrl.
      If toUrl.FolderPath <> fromUrl.FolderPath Then
        For Each picture As PictureInformation In file.Artwork
          If Not picture.LinkToFile Then Continue For
          updateArtworkLinks = True
          Exit For
        Next
      End If
      Dim existingPictures As List(Of Picture) = Nothing
      If updateArtworkLinks Then existingPictures = file.GetPictures
      MoveFile(fromUrl, toUrl)
      If updateArtworkLinks AndAlso existingPictures.Count > 0 Then
        Dim updatedFile As MediaFile = file.Clone
        updatedFile.Url = toUrl
        ' Artwork entries are matched to the loaded pictures by index, and entries past the end of
        ' that list lose all their locations.
        For pictureIndex As Integer = 0 To updatedFile.Artwork.Count - 1
          Dim updatedPicture As PictureInformation = updatedFile.Artwork(pictureIndex)
          If pictureIndex >= existingPictures.Count Then
            updatedPicture.Locations = PictureLocations.None
          Else
            Dim existingPicture As Picture = existingPictures(pictureIndex)
            If (updatedPicture.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
              updatedPicture.LinkedFileUrl = LinkFileToOrganisedArtwork(updatedFile, existingPicture, False)
            Else
              If (updatedPicture.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then LinkFileToOrganisedArtwork(updatedFile, existingPicture, False)
              ' A source-linked picture inside the old folder is rebased to the same relative
              ' place under the new folder. It is written there only if it has data and the target
              ' is missing, and the old URL is recorded as dereferenced.
              If (updatedPicture.Locations And PictureLocations.LinkToSource) = PictureLocations.LinkToSource AndAlso fromUrl.FolderPath.IsParentOf(updatedPicture.LinkedFileUrl) Then
                Dim updatedPictureUrl As Url = FileLocation.BuildUrl(toUrl.FolderPath, CStr(updatedPicture.LinkedFileUrl(fromUrl.FolderPath)))
                If Not existingPicture.Data.IsNothing AndAlso Not Win32.NativeIO.File.Exists(updatedPictureUrl) Then ImagingHelper.Save(existingPicture.Data, updatedPictureUrl)
                FileManager.RecordDereferencedPictureUrl(updatedPicture.LinkedFileUrl)
                updatedPicture.LinkedFileUrl = updatedPictureUrl
              End If
            End If
          End If
          updatedFile.Artwork.Update(pictureIndex, updatedPicture)
        Next
        ' The old folder thumbnail and organised-copy URLs of the original artwork are recorded as
        ' dereferenced, since the updated links now point elsewhere.
        For Each picture As PictureInformation In file.Artwork
          If (picture.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then FileManager.RecordDereferencedPictureUrl(FileLocation.GetFolderThumbUrl(file))
          If (picture.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then FileManager.RecordDereferencedPictureUrl(picture.LinkedFileUrl)
        Next
        file.Artwork = updatedFile.Artwork
      End If
      file.Url = toUrl
      ' Side files share the base name and are not media. For example, moving Song.mp3 to New.mp3
      ' moves Song.lrc to New.lrc, while Song.live.lrc has a different base name and stays.
      For Each url As Url In Win32.NativeIO.Directory.GetUrls(fromUrl.FolderPath, fromUrl.FilenameWithoutExtension & ".*", Win32.DirectorySearchOption.TopDirectoryOnly, True)
        If String.Compare(url.FilenameWithoutExtension, fromUrl.FilenameWithoutExtension, StringComparison.OrdinalIgnoreCase) <> 0 _
          OrElse Media.File.IsSupportedMediaFile(url) Then Continue For
        Dim suffixUrl As Url = toUrl
        suffixUrl.FilenameExtension = url.FilenameExtension
        Win32.NativeIO.File.Move(url, suffixUrl, True)
      Next
      ' The modified date is reread from the moved file, and only removable drives refresh their
      ' cache entry under the new URL.
      file.DateModified = Win32.NativeIO.File.GetLastWriteTimeUtc(toUrl)
      If Me.IsRemoveableDevice Then
        LoadedCache.RemoveFromCache(fromUrl)
        LoadedCache.UpdateCache(file)
      End If
    End Sub

    Public Overloads Shared Sub MoveFile(fromUrl As Url, toUrl As Url)
      Win32.NativeIO.File.Move(fromUrl, toUrl, False)
    End Sub

    ''' <summary>
    ''' Copies a media file to another mass-storage location and returns the new MediaFile with its
    ''' artwork links updated. A source on another kind of storage does its own copying.
    ''' </summary>
    Public NotOverridable Overrides Function CopyFile(file As MediaFile, toUrl As Url, preservePlayCounters As Boolean, Optional pictures As List(Of Picture) = Nothing) As MediaFile

      ' The destination must itself be mass storage, or the call throws.
      If StorageManager.GetStorage(toUrl).StorageType <> StorageType.MassStorage Then Throw New InvalidOperationException
      Dim copiedFile As MediaFile
      If file.Storage.IsMassStorageDevice Then
        copiedFile = file.CloneAs(toUrl, preservePlayCounters)
        Try
        Finally
          ExecuteFileCopy(file.Url, toUrl)
        End Try
        ' Size and date come from the written copy, not from the source metadata.
        Dim updatedFileInfo As FileInfo = GetFileInfo(toUrl)
        copiedFile.FileSizeInBytes = updatedFileInfo.Length
        copiedFile.DateModified = updatedFileInfo.DateModified
      Else
        copiedFile = file.Storage.CopyFile(file, toUrl, preservePlayCounters, Nothing)
      End If
      Dim existingUrl As Url = file.Url
      ' Pictures are loaded only when the caller passed none and at least one artwork entry links
      ' to a file.
      If pictures Is Nothing Then
        For Each picture As PictureInformation In file.Artwork
          If Not picture.LinkToFile Then Continue For
          pictures = file.GetPictures
          Exit For
        Next
      End If
      Dim updateArtworkLinks As Boolean = False
      If pictures IsNot Nothing Then
        For pictureIndex As Integer = 0 To pictures.Count - 1
          If pictures(pictureIndex).Properties.LinkToFile Then updateArtworkLinks = True : Exit For
        Next
      End If
      If updateArtworkLinks Then
        For pictureIndex As Integer = 0 To copiedFile.Artwork.Count - 1
          Dim updatedPicture As PictureInformation = copiedFile.Artwork(pictureIndex)
          If pictureIndex >= pictures.Count Then
            updatedPicture.Locations = PictureLocations.None
          Else
            Dim existingPicture As Picture = pictures(pictureIndex)
            If (updatedPicture.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
              updatedPicture.LinkedFileUrl = LinkFileToOrganisedArtwork(copiedFile, existingPicture, False)
            Else
              If (updatedPicture.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then LinkFileToOrganisedArtwork(copiedFile, existingPicture, False)
              If (updatedPicture.Locations And PictureLocations.LinkToSource) = PictureLocations.LinkToSource Then
                ' Unlike MoveFile, a source-linked picture is copied only when it sits directly in
                ' the source file's folder, and it keeps just its file name in the destination
                ' folder.
                If updatedPicture.LinkedFileUrl.FolderPath = existingUrl.FolderPath Then
                  Dim updatedPictureUrl As Url = FileLocation.BuildUrl(toUrl.FolderPath, updatedPicture.LinkedFileUrl.Filename)
                  If Not existingPicture.Data.IsNothing AndAlso Not Win32.NativeIO.File.Exists(updatedPictureUrl) Then ImagingHelper.Save(existingPicture.Data, updatedPictureUrl)
                  updatedPicture.LinkedFileUrl = updatedPictureUrl
                End If
              End If
            End If
          End If
          copiedFile.Artwork.Update(pictureIndex, updatedPicture)
        Next
      End If
      ' Only removable drives cache the copy.
      If Me.IsRemoveableDevice Then LoadedCache.UpdateCache(copiedFile)
      Return copiedFile
    End Function

    ''' <summary>
    ''' Linked artwork files are written before the tags, and removable drives then refresh their
    ''' cached entry.
    ''' </summary>
    Public NotOverridable Overrides Sub SaveFile(file As MediaFile, pictures As List(Of Picture))
      SaveLinkedArtwork(file, pictures)
      Media.File.SaveFile(file, pictures)
      If Me.IsRemoveableDevice Then LoadedCache.UpdateCache(file)
    End Sub

    Public NotOverridable Overrides Sub SaveRating(file As MediaFile)
      Media.File.SaveRating(file)
      If Me.IsRemoveableDevice Then LoadedCache.UpdateCache(file)
    End Sub

    ''' <summary>
    ''' Writes the external picture files a file's artwork links to. Organised copies also get their
    ''' new URL stored back on the picture.
    ''' </summary>
    Public Overrides Sub SaveLinkedArtwork(file As MediaFile, pictures As List(Of Picture))
      Try
      Finally
        For Each picture As Picture In pictures
          If (picture.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
            picture.Properties.LinkedFileUrl = LinkFileToOrganisedArtwork(file, picture, True)
          Else
            If (picture.Properties.Locations And PictureLocations.LinkToSource) = PictureLocations.LinkToSource AndAlso picture.Data.HasValue Then
              If picture.Properties.LinkedFileUrl.Scheme = UrlScheme.File Then
                ' A source-linked picture on the local file system is rewritten only when the file
                ' is missing or its bytes differ from the picture's data.
                If Not Win32.NativeIO.File.Exists(picture.Properties.LinkedFileUrl) OrElse Not Media.Picture.Equals(picture.Data, ImagingHelper.GetData(picture.Properties.LinkedFileUrl)) Then
                  ImagingHelper.Save(picture.Data, picture.Properties.LinkedFileUrl)
                End If
              End If
            End If
            If (picture.Properties.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then LinkFileToOrganisedArtwork(file, picture, True)
          End If
        Next
      End Try
    End Sub

    ''' <summary>
    ''' Writes the organised copy and/or folder thumbnail of one picture and returns the organised
    ''' copy's URL, or Url.Empty if the picture has no organised copy.
    ''' </summary>
    Private Function LinkFileToOrganisedArtwork(file As MediaFile, picture As Picture, allowUpdate As Boolean) As Url
      Dim linkedFileUrl As Url = Url.Empty
      If picture Is Nothing Then Return linkedFileUrl
      Dim pictureUrl As Url
      ' The lambda captures pictureUrl as a variable, so each assignment below redirects the next
      ' Invoke to that picture file.
      Dim updateIfNeeded As MethodInvoker = Sub()
                                              If picture.Data.IsNothing Then Exit Sub
                                              If Not Win32.NativeIO.File.Exists(pictureUrl) Then
                                                ImagingHelper.Save(picture.Data, pictureUrl)
                                              ElseIf allowUpdate AndAlso Not Media.Picture.Equals(picture.Data, ImagingHelper.GetData(pictureUrl)) Then
                                                Try
                                                  AlbumArtworkManager.NowPlaying.ResetArtwork(pictureUrl)
                                                  ImagingHelper.Save(picture.Data, pictureUrl)
                                                Catch ex As UnauthorizedAccessException
                                                  Win32.NativeIO.File.SetAttributes(pictureUrl, FileAttributes.Normal, False)
                                                  ImagingHelper.Save(picture.Data, pictureUrl)
                                                End Try
                                              End If
                                            End Sub
      If (picture.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
        ' Files on a removable drive that are in no library follow the sync artwork naming rules;
        ' all other files follow the tagging settings.
        pictureUrl = ArtworkHelper.GetOrganisedPicture(file, picture, If(Me.IsRemoveableDevice AndAlso Not file.IsInAnyLibrary, Me.SyncSettings.ArtworkNamingRules, TaggingSettings.Artwork.NamingRules))
        updateIfNeeded.Invoke()
        linkedFileUrl = pictureUrl
      End If
      ' A picture can have both flags, and then both files are written, but only the organised
      ' copy's URL is returned.
      If (picture.Properties.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then
        pictureUrl = ArtworkHelper.GetFolderThumbPicture(file, picture)
        updateIfNeeded.Invoke()
      End If
      Return linkedFileUrl
    End Function

    ''' <summary>
    ''' Only removable drives keep cached attributes, so on fixed drives this does nothing.
    ''' </summary>
    Public NotOverridable Overrides Sub UpdateCachedAttributes(file As MediaFile)
      If Not Me.IsRemoveableDevice Then Exit Sub
      LoadedCache.UpdateCache(file)
    End Sub

    Public NotOverridable Overrides Sub DeleteFile(file As MediaFile, permanentErase As Boolean, Optional cleanupReferences As Boolean = True)
      ' Removes the file from every playlist in the sync playlist folder (the device's root when
      ' none is set, as Synchronise writes them) before deleting it. This applies only to removable
      ' drives with sync settings.
      If cleanupReferences AndAlso Me.IsRemoveableDevice AndAlso SyncSettings IsNot Nothing Then
        For Each playlist As PlaylistInfo In GetPlaylists(If(Me.SyncToPlaylistFolderPath.IsEmpty, RootFolderPath, Me.SyncToPlaylistFolderPath))
          playlist.RemoveFiles(New MediaFile() {file})
        Next
      End If
      DeleteFile(file.Url, permanentErase)
    End Sub

    Public NotOverridable Overrides Sub DeleteFile(url As Url, permanentErase As Boolean)
      If permanentErase Then
        ' A file the retries could not delete is tried once more, so its error is thrown as the recycle bin's is.
        If Not DeleteFile(url) Then Win32.NativeIO.File.Delete(url, False)
      Else
        DeleteFileToRecycleBin(url)
      End If
      ' Once the file is really gone, its URL is dropped from the shared clean-up list, under its
      ' lock.
      SyncLock FileLocation.CleanUpFileUrls
        If FileLocation.CleanUpFileUrls.Contains(url) AndAlso Not Win32.NativeIO.File.Exists(url) Then
          FileLocation.CleanUpFileUrls.Remove(url)
        End If
      End SyncLock
      ' Removable drives also drop the file from their cache, whichever delete path was taken.
      If Me.IsRemoveableDevice Then LoadedCache.RemoveFromCache(url)
    End Sub

    ''' <summary>
    ''' Tries up to three deletions, 100 ms apart. It returns False early once the file has
    ''' disappeared, even though a failed call left no file behind.
    ''' </summary>
    Public Overloads Shared Function DeleteFile(url As Url) As Boolean
      Dim retryLimit As Integer = 0
      Do
        retryLimit += 1
        If Win32.NativeIO.File.Delete(url, True) Then Return True
        If retryLimit = 3 OrElse Not Win32.NativeIO.File.Exists(url) Then Return False
        Threading.Thread.Sleep(100)
      Loop
    End Function

    ''' <summary>
    ''' A missing picture is ignored. Otherwise the file's now-playing artwork is reset before the
    ''' picture is deleted.
    ''' </summary>
    Public NotOverridable Overrides Sub DeleteFilePicture(file As MediaFile, pictureUrl As Url, permanentErase As Boolean)
      If Not Win32.NativeIO.File.Exists(pictureUrl) Then Exit Sub
      AlbumArtworkManager.NowPlaying.ResetArtwork(file, False)
      If permanentErase Then
        DeleteFile(pictureUrl)
      Else
        DeleteFileToRecycleBin(pictureUrl)
      End If
    End Sub

#End Region

#Region " Public Methods - Streams "

    ''' <summary>
    ''' Readers share the file only with other readers.
    ''' </summary>
    Public NotOverridable Overrides Function OpenReadStream(url As Url, options As FileOptions) As IO.Stream
      Return Win32.NativeIO.File.OpenReadStream(url, IO.FileShare.Read, options, False)
    End Function

    Public NotOverridable Overrides Function OpenReadWriteStream(url As Url) As IO.Stream
      ' Uses FileMode.Open, so the file must already exist, with a 4096-byte buffer.
      Return OpenWriteStream(url, IO.FileMode.Open, IO.FileAccess.ReadWrite, 4096)
    End Function

    Public NotOverridable Overrides Function OpenWriteStream(file As MediaFile, mode As IO.FileMode, bufferSize As Integer) As IO.Stream
      Return OpenWriteStream(file.Url, mode, IO.FileAccess.Write, bufferSize)
    End Function

    Public NotOverridable Overrides Function OpenWriteStream(url As Url, mode As IO.FileMode, bufferSize As Integer) As IO.Stream
      Return OpenWriteStream(url, mode, IO.FileAccess.Write, bufferSize)
    End Function

    ''' <summary>
    ''' Defaults to FileMode.Create with a 64 KB buffer.
    ''' </summary>
    Public Shared Function OpenFileWriteStream(url As Url, Optional mode As IO.FileMode = IO.FileMode.Create) As IO.FileStream
      Return OpenWriteStream(url, mode, IO.FileAccess.Write, 65536)
    End Function

    ''' <summary>
    ''' Opens the file without sharing. A missing folder is created and the open tried once more
    ''' without retry. Other IO errors are retried up to three times, 100 ms apart, before the last
    ''' one is rethrown.
    ''' </summary>
    Private Overloads Shared Function OpenWriteStream(url As Url, mode As IO.FileMode, access As IO.FileAccess, bufferSize As Integer) As IO.FileStream
      Dim retryLimit As Integer = 0
      Do
        retryLimit += 1
        Try
          Return Win32.NativeIO.File.OpenWriteStream(url, mode, access, FileShare.None, bufferSize, False)
        Catch e As DirectoryNotFoundException
          Win32.NativeIO.Directory.Create(url.FolderPath, False)
          Return Win32.NativeIO.File.OpenWriteStream(url, mode, access, FileShare.None, bufferSize, False)
        Catch e As IOException
          If retryLimit = 3 Then Throw
        End Try
        Threading.Thread.Sleep(100)
      Loop
    End Function

#End Region

#Region " Public Methods - File Cache "

    ''' <summary>
    ''' Only removable drives keep a file cache, so fixed drives always report not cached.
    ''' </summary>
    Public NotOverridable Overrides Function IsCached(url As Url) As Boolean
      If (Not Me.IsRemoveableDevice) Then Return False
      Return LoadedCache.IsCached(url)
    End Function

    Public NotOverridable Overrides Sub UpdateCache(file As MediaFile)
      If (Not Me.IsRemoveableDevice) Then Exit Sub
      LoadedCache.UpdateCache(file)
    End Sub

    Public NotOverridable Overrides Sub RemoveFromCache(file As MediaFile)
      If (Not Me.IsRemoveableDevice) Then Exit Sub
      LoadedCache.RemoveFromCache(file.Url)
    End Sub

#End Region

#Region " Private "

#Region " Misc "

    ''' <summary>
    ''' Sends the path to the shell's SHFileOperation with the fixed function and flag values, and
    ''' turns a nonzero result into an IOException carrying the system's error text.
    ''' </summary>
    Private Shared Sub DeleteFileToRecycleBin(url As Url)
      Dim fileOperation As New SHFILEOPTSTRUCT
      fileOperation.wFunc = 3
      ' pFrom is a list of null-terminated paths ending in an extra null. Marshalling adds one
      ' terminator, and the appended NullChar supplies the second.
      fileOperation.pFrom = url & ControlChars.NullChar
      fileOperation.fFlags = 5204
      Dim result As Integer = SHFileOperation(fileOperation)
      If result <> 0 Then Throw New IOException(Win32.GetSystemErrorText(result), result)
    End Sub

#End Region

#Region " Interop "

    ''' <summary>
    ''' Fields are laid out in declared order with 1-byte packing, and strings are marshalled as
    ''' wide-character pointers.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure SHFILEOPTSTRUCT
      Public hWnd As IntPtr
      Public wFunc As Integer
      <MarshalAs(UnmanagedType.LPWStr)> _
      Public pFrom As String
      <MarshalAs(UnmanagedType.LPWStr)> _
      Public pTo As String
      ''' <summary>
      ''' Declared as a 16-bit value to match the flags field of the native structure.
      ''' </summary>
      Public fFlags As UInt16
      Public fAnyOperationsAborted As Boolean
      Public hNameMappings As Integer
      <MarshalAs(UnmanagedType.LPWStr)> _
      Public lpszProgressTitle As String
    End Structure

    ''' <summary>
    ''' Unicode charset so the wide-string fields and the API entry point match; the structure is
    ''' passed by reference.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode), SuppressUnmanagedCodeSecurity()> _
    Private Shared Function SHFileOperation(<[In]()> ByRef lpFileOp As SHFILEOPTSTRUCT) As Integer
    End Function

#End Region

#End Region

  End Class

End Namespace
