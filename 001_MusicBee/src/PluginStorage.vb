' Adapts a plugin to the Storage base class so the player can browse, read, delete and synchronise
' the plugin's content like any other storage. The constructor checks the plugin's VirtualDevice.
' When it is present, the plugin acts as a device: its name is the root and its capabilities come
' from the device properties. Otherwise it acts as a sequencer that is not writeable and is rooted
' at the name followed by ":\". Most members strip RootFolderPath to get a plugin-relative
' location, forward it to the matching plugin Storage call, and turn the returned tag arrays into
' MediaFile objects. Synchronisation sends one request array to the plugin together with
' delegates. The plugin calls these back for each file, and they update the progress counters and
' raise the copy, delete and encode events using the caller parameters saved when the sync
' started.
Imports System.IO
Imports System.Threading
Imports MusicBee.Media

Friend Class PluginStorage
    Inherits Storage

    ' BASIC STORAGE PROPERTIES

    Public DeviceProperties As Plugin.DeviceProperties
    ''' <summary>
    ''' Set by the constructor and cleared by Close; every plugin call in this class goes through
    ''' it.
    ''' </summary>
    Private plugin As Plugin
    ''' <summary>
    ''' Only filled for device plugins, from DeviceIcon; while it is Nothing, GetLargeDeviceIcon
    ''' falls back to the small icon.
    ''' </summary>
    Private pluginLargeIcon As Bitmap = Nothing

    ' CONSTRUCTOR

    Protected Sub New()
        ' this constructor is just to support the reflection-based storage loading mechanism
    End Sub

    Public Sub New(ByVal plugin As Plugin)
        Me.plugin = plugin
        ' Plugin notifications are relayed through plugin_Callback to the shared Callback event;
        ' Close removes this handler again.
        AddHandler plugin.Callback, AddressOf plugin_Callback

        DeviceProperties = plugin.VirtualDevice
        ' A non-empty VirtualDevice is what makes this a device plugin; the rest of the class
        ' branches on this flag.
        IsRemoveableDevice = (DeviceProperties IsNot Nothing)
        StorageType = StorageType.PluginStorage
        IsMassStorageDevice = False
        IsVirtualDrive = False
        IsRemoveableMedia = False
        IsHighLatency = False
        RecommendedReadBufferSize = 4096
        RecommendedWriteBufferSize = 65536

        If IsRemoveableDevice Then
            ' DEVICE PLUGINS
            DeviceName = DeviceProperties.DeviceName
            ' A device plugin's Id is its bare name, which also becomes RootFolderPath, so device
            ' locations start with the device name.
            Id = DeviceName
            NamedDevicePath = New FolderLocation(DeviceName)
            PortableDeviceId = Id
            PortableDeviceType = PortableDeviceType.Plugin
            IsWriteable = True
            ShowCategoryNodes = DeviceProperties.ShowCategoryNodes
            IsAudioBooksSupported = DeviceProperties.AudiobooksSupported
            IsPodcastsSupported = DeviceProperties.PodcastsSupported
            IsVideoSupported = DeviceProperties.VideoSupported
            SupportedAudioFormats.AddRange(DeviceProperties.SupportedAudioFormats)
            pluginLargeIcon = DeviceProperties.DeviceIcon
            SyncSettings = New SynchronisationSettings(Me)
            ' Without organised folder support, the sync is tracked in the database and artwork is
            ' embedded unless the device syncs external artwork.
            SyncSettings.SyncToDatabase = Not DeviceProperties.OrganisedFoldersSupported
            SyncSettings.ArtworkForceEmbed = Not DeviceProperties.SyncExternalArtwork
            IsFileTagsAndArtworkInDatabase = True
            IsFileMoveSupported = DeviceProperties.OrganisedFoldersSupported
            IsFileSeekSupported = DeviceProperties.OrganisedFoldersSupported
            IsFoldersSupported = DeviceProperties.OrganisedFoldersSupported

            ' device info
            Manufacturer = plugin.VirtualDevice.Manufacturer
            Model = plugin.VirtualDevice.Model
            FirmwareVersion = plugin.VirtualDevice.FirmwareVersion
            PowerLevel = plugin.VirtualDevice.BatteryLevel
            totalStorage = plugin.VirtualDevice.TotalSpace
        Else
            ' SEQUENCER PLUGINS
            DeviceName = plugin.DeviceName
            ' For a sequencer named X, Id and RootFolderPath become "X:\", so "X:\Music\A" maps to
            ' the plugin path "Music\A" in GetLocalPath.
            Id = DeviceName & ":\"
            PortableDeviceId = Nothing
            NamedDevicePath = New FolderLocation(DeviceName & ":")
            ShowCategoryNodes = False
            IsPodcastsSupported = False
            IsAudioBooksSupported = False
            IsFoldersSupported = True
            IsVideoSupported = False
            IsFileMoveSupported = True
            IsFileSeekSupported = True
            IsFileTagsAndArtworkInDatabase = False
            ' Sequencer content cannot be written to from the player.
            IsWriteable = False
        End If

        RootFolderPath = New FolderLocation(Id)
        SupportedImageFormats.AddRange(New String() {"JPEG", "PNG", "GIF", "BMP"})
    End Sub

    Public Overrides Sub Dispose()
        Close()
        ' Close holds all the cleanup, so there is nothing left for a finalizer to do.
        GC.SuppressFinalize(Me)
    End Sub

    Public Overrides Sub Close()
        If plugin IsNot Nothing Then
            ' The handler is detached before the plugin is closed, and plugin is then cleared, so
            ' a second Close or Dispose does nothing.
            RemoveHandler plugin.Callback, AddressOf plugin_Callback
            plugin.Close(PluginCloseReason.MusicBeeClosing)
            plugin = Nothing
        End If
    End Sub

    Private Sub plugin_Callback(ByVal notification As CallbackType, ByVal errorMessage As String)
        ' unlike a normal storage event, the plugin events are not safe when called from a
        ' thread pool thread - they are not protected by a Monitor.TryEnter lock.
        If notification >= CallbackType.StorageFinishedSearching Then
            ' Only notifications from StorageFinishedSearching upward are forwarded, and they are
            ' marshalled onto the UI thread before the shared event is raised.
            MusicBeeApplication.Invoke(Sub() RaiseEvent Callback(Me, notification, errorMessage))
        End If
    End Sub

    Private Function GetLocalPath(ByVal path As FolderLocation) As FolderLocation
        ' Cuts the RootFolderPath prefix by length, so the path must begin with the root; an empty
        ' location maps to the root itself.
        Return If(path.IsEmpty, "", path.Location.Substring(RootFolderPath.Location.Length))
    End Function

    Private Function GetLocalUrl(ByVal url As Url) As Url
        ' Same prefix cut as GetLocalPath, applied to a file url.
        Return url.Location.Substring(RootFolderPath.Location.Length)
    End Function

    ' STORAGE STATUS

    Public Overrides Function Eject() As Boolean
        If plugin.StorageEject() Then
            ' The device is dropped from the active list only when the plugin accepts the eject.
            StorageManager.RemoveActiveDevice(Id)
        End If
        Return True ' plugins can decide to ignore the eject request, so UI treats a request as always succeeding to avoid hanging
    End Function

    Public Overrides Sub Refresh()
        plugin.StorageRefresh()
    End Sub

    Public Overrides ReadOnly Property IsReady As Boolean
        Get
            Return plugin.StorageIsReady
        End Get
    End Property

    Public ReadOnly Property AbortHandler As MethodInvoker
        Get
            ' The delegate is bound to the plugin instance held when the property is read.
            Return AddressOf plugin.StorageSynchroniseAbort
        End Get
    End Property

    ' DEVICE DISCOVERY AND IDENTIFICATION

    Protected NotOverridable Overrides Function GetSmallDeviceIcon() As Bitmap
        Dim bitmap As Bitmap
        Try
            ' Any exception raised by the plugin while it supplies the icon becomes a Nothing
            ' icon.
            bitmap = plugin.StorageGetIcon()
        Catch
            bitmap = Nothing
        End Try
        Return bitmap
    End Function

    Public NotOverridable Overrides Function GetLargeDeviceIcon() As Bitmap
        Return If(Me.pluginLargeIcon, GetSmallDeviceIcon())
    End Function

    ' FOLDER MANAGEMENT

    Public Overrides Function GetStorageFreeSpace(Optional ByVal storageFolder As FolderLocation = Nothing) As ULong
        ' When the plugin returns an array, element 0 is total space and element 1 is free space,
        ' both in bytes.
        Dim deviceInfo As Int64() = plugin.StorageGetSpaceUsed()
        If deviceInfo Is Nothing Then
            ' A sequencer without space figures reports zero free space; a device falls back to
            ' the totals kept in VirtualDevice.
            If Not IsRemoveableDevice Then Return 0UL
            totalStorage = plugin.VirtualDevice.TotalSpace
        Else
            totalStorage = CULng(deviceInfo(0))
            If Not IsRemoveableDevice Then Return CULng(deviceInfo(1))
            ' For devices, the free figure is stored back on VirtualDevice so that the single
            ' return below serves both branches.
            plugin.VirtualDevice.FreeSpace = CULng(deviceInfo(1))
        End If
        Return plugin.VirtualDevice.FreeSpace
    End Function

    Public Overrides Function FolderExists(ByVal path As FolderLocation) As Boolean
        Return plugin.StorageFolderExists(GetLocalPath(path))
    End Function

    Public Overrides Function GetFolders(ByVal path As FolderLocation) As List(Of FolderLocation)
        Dim res As New List(Of FolderLocation)
        Dim folders As String() = plugin.StorageGetFolders(GetLocalPath(path))
        If folders IsNot Nothing Then
            For i As Integer = 0 To folders.Length - 1
                ' The plugin returns relative folder names, which are rebuilt into absolute
                ' locations under the root.
                res.Add(FolderLocation.BuildPath(RootFolderPath, folders(i)))
            Next
        End If
        Return res
    End Function

    Public Overrides Function GetFolderFiles(ByVal category As MediaCategory, ByVal path As FolderLocation, ByVal includeSubFolders As Boolean) As List(Of MediaFile)
        Dim results As KeyValuePair(Of Byte, String)()() = plugin.StorageGetFiles(category, GetLocalPath(path), includeSubFolders)
        If results Is Nothing Then
            ' A Nothing result from the plugin is passed on as Nothing, not as an empty list.
            Return Nothing
        Else
            Dim files As New List(Of MediaFile)
            For i As Integer = 0 To results.Length - 1
                ' Each element is one file's tag code and value pairs, turned into a MediaFile
                ' rooted at RootFolderPath.
                files.Add(FileManager.CreateTaggedFile(RootFolderPath, results(i), False))
            Next
            Return files
        End If
    End Function

    Public Overrides Function GetPlaylists(ByVal path As FolderLocation) As List(Of PlaylistInfo)
        Dim foundItems As New List(Of Media.PlaylistInfo)
        path = GetLocalPath(path)
        ' Device plugins are asked for playlists at any folder, but a sequencer is asked only at
        ' its root, where the local path is empty.
        If IsRemoveableDevice OrElse String.IsNullOrEmpty(path) Then
            Dim assignment As KeyValuePair(Of String, String)() = plugin.StorageGetPlaylists(path)
            If assignment IsNot Nothing Then
                For i As Integer = 0 To assignment.Length - 1
                    Dim item = New PlaylistInfo()
                    item.Name = assignment(i).Value
                    ' The pair's Key is the plugin-relative playlist location, appended to the
                    ' root, and its Value is the display name.
                    item.ContentLocation = New ContentLocation(ContentType.Playlist, RootFolderPath & assignment(i).Key)
                    item.Format = PlaylistFormat.NativeDevice
                    item.FolderType = FolderType.SubFolder
                    foundItems.Add(item)
                Next
            End If
        End If
        Return foundItems
    End Function

    Public Overrides Function GetPlaylistFiles(ByVal url As Url) As List(Of MediaFile)
        Dim results As New List(Of MediaFile)
        Dim files As KeyValuePair(Of Byte, String)()() = plugin.StorageGetPlaylistFiles(GetLocalUrl(url))
        If files IsNot Nothing Then
            For i As Integer = 0 To files.Length - 1
                results.Add(FileManager.CreateTaggedFile(RootFolderPath, files(i), False))
            Next
        End If
        Return results
    End Function

    ' FILE MANAGEMENT

    Public Overrides Function FileExists(ByVal path As FolderLocation, ByVal file As MediaFile) As Boolean
        ' Builds the url from the given folder and the file's own filename before converting it to
        ' a plugin path.
        Return plugin.StorageFileExists(GetLocalUrl(FileLocation.BuildUrl(path, file.Url.Filename)))
    End Function

    Public Overrides Function FileExists(url As Url) As Boolean
        Return plugin.StorageFileExists(GetLocalUrl(url))
    End Function

    Public Overrides Function IsFileWriteProtected(url As Url) As Boolean
        Return False ' some plugins rely on this return value to check is something is a plugin file - don't remove
    End Function

    Public Overrides Function GetFileInfo(ByVal url As Url) As Media.FileInfo
        ' Only Exists is filled in; the other FileInfo members keep their defaults.
        Return New Media.FileInfo With {.Exists = FileExists(url) ' this is all that is needed for native sync
                                 }
    End Function

    Public Overrides Function GetFileModificationDate(url As Url) As Date
        ' No modification date is available from plugins, so the earliest date is reported.
        Return Date.MinValue
    End Function

    Public Overrides Function GetFile(ByVal url As Url) As MediaFile
        Dim assignment As KeyValuePair(Of Byte, String)() = plugin.StorageGetFile(GetLocalUrl(url))
        If assignment Is Nothing Then
            Return Nothing
        End If
        Return FileManager.CreateTaggedFile(RootFolderPath, assignment, False)
    End Function

    Protected Overrides Function GetMatchingFile(file As MediaFile) As MediaFile
        Return Nothing ' ignore - plugins do their own matching
    End Function

    Public Overrides Function GetFileArtwork(url As Url) As List(Of Picture)
        Dim results As New List(Of Picture)
        Dim bufferedData = GetPicture(url)
        If bufferedData.HasValue Then
            ' The plugin supplies at most one picture per file, and it is always labelled as the
            ' front cover.
            results.Add(New Picture(PictureCategory.FrontCover, bufferedData))
        End If
        Return results
    End Function

    Public Overrides Function GetFileArtworkReferences(ByVal pictureUrl As Url) As List(Of Url)
        Return New List(Of Url) ' correct return is an empty array, not nothing
    End Function

    Public Overrides Function GetPicture(url As Url) As BufferedData
        Return plugin.StorageGetFileArtwork(GetLocalUrl(url))
    End Function

    Public Overrides Function GetStream(url As Url) As Stream
        Return plugin.StorageGetStream(GetLocalUrl(url))
    End Function

    Public Overrides Function OpenReadStream(url As Url, options As FileOptions) As Stream
        ' Reads go through GetStream instead, as CopyFile does.
        Return Nothing
    End Function

    ' CACHE MANAGEMENT

    Public Overrides Function IsCached(ByVal url As Url) As Boolean
        Return True ' IsCached is not advisory for plugins. If the plugin thinks it is OK to remove a file from the player it will return true to FileExists, and this should update the file tags/artwork in the library.
    End Function

    Public Overrides Sub UpdateCache(ByVal file As MediaFile)
    End Sub

    Public Overrides Sub RemoveFromCache(ByVal file As MediaFile)
    End Sub

    ' FILE OPERATIONS (copy & delete)

    Public Overrides Function CopyFile(ByVal file As MediaFile, ByVal toUrl As Url, ByVal preservePlayCounters As Boolean, Optional ByVal pictures As List(Of Picture) = Nothing) As MediaFile
        Dim tempFileUrl As Url
        Using sourceStream = GetStream(file.Url)
            ' tempFileUrl receives the location of the temporary file created here with the
            ' target's extension.
            Using destinationStream = FileLocation.GetTempStream(toUrl.FilenameExtension, FileAccess.Write, FileShare.None, 65535, tempFileUrl)
                ' VB array bounds are inclusive, so this buffer holds 65536 bytes.
                Dim buffer As Byte() = New Byte(65535) {}
                Do
                    Dim bytesRead As Integer = sourceStream.Read(buffer, 0, buffer.Length)
                    ' A read of zero bytes marks the end of the plugin stream.
                    If bytesRead = 0 Then Exit Do
                    destinationStream.Write(buffer, 0, bytesRead)
                Loop
            End Using
        End Using
        ' The copy is described by a clone of the source MediaFile that points at the temporary
        ' file; its properties are then refreshed from that file.
        Dim sourceFile = file.CloneAs(tempFileUrl, preservePlayCounters)
        sourceFile.RefreshFileProperties(False, True)
        ' The temporary file's own storage moves it to the destination, and the clone is returned
        ' as the copied file.
        sourceFile.Storage.MoveFile(sourceFile, toUrl)
        Return sourceFile
    End Function

    Public Overrides Function DeleteFolder(ByVal path As FolderLocation) As Boolean
        plugin.StorageDeleteFolder(GetLocalPath(path))
        Return True ' plugins do not support the return of a status when attempting to delete a folder
    End Function

    Public Overrides Sub DeleteFile(ByVal url As Url, ByVal permanentErase As Boolean)
        plugin.StorageDeleteFile(GetLocalUrl(url))
    End Sub

    Public Overrides Sub DeleteFile(ByVal file As MediaFile, ByVal permanentErase As Boolean, Optional ByVal cleanupReferences As Boolean = True)
        ' The permanentErase and cleanupReferences arguments are not used; the call goes to the
        ' url overload, which forwards only the location.
        DeleteFile(file.Url, True)
    End Sub

    Public Overrides Sub DeletePlaylist(ByVal playlist As PlaylistInfo)
        plugin.StorageDeletePlaylist(GetLocalUrl(playlist.Url))
    End Sub

    ' SYNCHRONISATION

    Public Overrides Sub SaveSynchronisationParameters()
        ' The five sync folders are sent in a fixed order: music, audiobook, video, podcast,
        ' playlist.
        plugin.SaveSynchronisationParameters({SyncToMusicFolderPath.ToString, SyncToAudioBookFolderPath.ToString, SyncToVideoFolderPath.ToString, SyncToPodcastFolderPath.ToString, SyncToPlaylistFolderPath.ToString}, Nothing)
    End Sub

    Protected Overloads Function Synchronise(ByVal estimateOnly As Boolean, ByVal partialSync As Boolean, ByVal sourceFileLookup As Dictionary(Of Url, MediaFile), ByVal sourcePlaylists As List(Of PlaylistInfo), ByVal callerParameters As Object) As Object
        ' Saved here because the per-file callbacks invoked by the plugin raise their events with
        ' these parameters.
        syncCallerParameters = callerParameters
        SyncProgressFileCount = 0 ' track number of original files synchronised with the device (regardless of file type)
        SyncProgressWeightedCount = 0 ' determine progress bar completion point, but ignore embedded files being copied (i.e. .lrc sidecar files) for category weighting

        ' One slot per file and per playlist; files fill the first part and playlists follow.
        Dim files(sourceFileLookup.Count + sourcePlaylists.Count - 1) As KeyValuePair(Of Integer, String())
        Dim counter As Integer = 0
        For Each assignment In sourceFileLookup
            Dim file = assignment.Value
            Dim category As PluginSynchronisationCategory
            ' A podcast, audiobook or video is labelled as such only on a device that supports
            ' that kind; in every other case it is sent as music, including a video on a
            ' sequencer.
            If file.Category = MediaCategory.Podcast AndAlso IsRemoveableDevice AndAlso plugin.VirtualDevice.PodcastsSupported Then
                category = PluginSynchronisationCategory.Podcast
            ElseIf file.Category = MediaCategory.AudioBook AndAlso IsRemoveableDevice AndAlso plugin.VirtualDevice.AudiobooksSupported Then
                category = PluginSynchronisationCategory.Audiobook
            ElseIf file.Category = MediaCategory.Video AndAlso IsRemoveableDevice AndAlso plugin.VirtualDevice.VideoSupported Then
                category = PluginSynchronisationCategory.Video
            Else
                category = PluginSynchronisationCategory.Music
            End If

            Dim targetCodec = GetTargetCodec(file)
            ' Only devices with organised folders get a target folder; GetTargetUrl ignores the -1
            ' index.
            Dim targetFolderPath As String = If(IsRemoveableDevice AndAlso plugin.VirtualDevice.OrganisedFoldersSupported, GetTargetUrl(file, -1), Nothing)
            ' Each file entry holds: source url, target extension (the source's own extension
            ' unless the file will be converted), target folder or Nothing, and modification
            ' ticks.
            files(counter) = New KeyValuePair(Of Integer, String())(category, {file.Url.ToString, If(targetCodec = FileCodec.Unknown, file.Url.FilenameExtension, Media.File.GetDefaultFileExtension(targetCodec)), targetFolderPath, file.DateModified.Ticks.ToString})
            counter += 1
        Next
        For i = 0 To sourcePlaylists.Count - 1
            Dim playlistUrl = sourcePlaylists(i).Url
            Dim targetPath = FileLocation.BuildUrl(SyncToPlaylistFolderPath, playlistUrl(Library.Playlists.RootFolderPath))
            ' Playlists are always written to the device as .m3u under the playlist sync folder.
            targetPath.FilenameExtension = ".m3u"
            Dim category As PluginSynchronisationCategory = PluginSynchronisationCategory.Playlist
            ' Playlist entries carry no extension and have the full target path in the third slot.
            files(counter) = New KeyValuePair(Of Integer, String())(category, {playlistUrl.ToString, Nothing, targetPath.ToString})
            counter += 1
        Next

        SaveSynchronisationParameters()
        ' Unmatched target files are deleted only on a full sync with DeleteUnmatchedTargetFiles
        ' set; both public overloads pass partialSync True, so they never request it.
        Return plugin.StorageSynchronise(Me, estimateOnly, Not partialSync AndAlso Me.SyncSettings.DeleteUnmatchedTargetFiles, Me.SyncSettings.ConfirmDeletion, Me.SyncSettings.SyncRating2Way, Me.SyncSettings.SyncPlayCount2Way, Me.SyncSettings.SyncPlaylists2Way, files, AddressOf StartFileSynchronisation, AddressOf EndFileSynchronisation, AddressOf PromptFileDeletion, AddressOf StartFileDelete, AddressOf EndFileDelete, callerParameters)
    End Function

    Public Overrides Function Synchronise(ByVal playlist As PlaylistInfo, ByVal callerParameters As Object) As Boolean
        Return Synchronise(False, True, New Dictionary(Of Url, MediaFile), New List(Of PlaylistInfo)({playlist}), callerParameters)
    End Function

    Public Overrides Function Synchronise(ByVal files As IList(Of MediaFile), ByVal callerParameters As Object) As Boolean
        ' Files with the same url under UrlComparer.OrdinalIgnoreCase are sent once, and the first
        ' one seen is kept.
        Dim media As New Dictionary(Of Url, MediaFile)(UrlComparer.OrdinalIgnoreCase)
        For Each file In files
            If Not media.ContainsKey(file.Url) Then media.Add(file.Url, file)
        Next
        Return Me.Synchronise(False, True, media, New List(Of PlaylistInfo), callerParameters)
    End Function

    ''' <summary>
    ''' The codec a file is converted to for the device, by the synchronisation settings' rule (as the
    ''' transfer manager applies it): Unknown keeps the file's own format.
    ''' </summary>
    Private Function GetTargetCodec(ByVal file As MediaFile) As FileCodec
        ' With no sync codec configured, no file is ever converted.
        If SyncSettings.Codec = FileCodec.Unknown Then Return FileCodec.Unknown
        Dim codec As FileCodec = Media.File.GetCodec(file)
        Dim encodeFile As Boolean
        If SyncSettings.ConvertUnsupportedFormatsOnly Then
            ' For example, with unsupported-only conversion, a file whose codec is in
            ' SupportedAudioFormats keeps its format and returns Unknown.
            encodeFile = Not SupportedAudioFormats.Contains(codec)
        ElseIf SyncSettings.ConvertLosslessFormatsOnly Then
            encodeFile = Media.File.IsLosslessCodec(codec)
        Else
            encodeFile = True
        End If
        Return If(encodeFile, SyncSettings.Codec, FileCodec.Unknown)
    End Function

    ''' <summary>
    ''' The device folder a file goes to: the synchronisation folder of its category.
    ''' </summary>
    Private Function GetTargetUrl(ByVal file As MediaFile, ByVal sourceFileIndex As Integer) As String
        Select Case file.Category
            Case MediaCategory.Podcast : Return SyncToPodcastFolderPath.ToString
            Case MediaCategory.AudioBook : Return SyncToAudioBookFolderPath.ToString
            Case MediaCategory.Video : Return SyncToVideoFolderPath.ToString
            Case Else : Return SyncToMusicFolderPath.ToString
        End Select
    End Function

    ''' <summary>
    ''' The file the plugin copies: the source itself when it keeps its format, else the source
    ''' converted to the target codec in a temporary file, or Nothing when the conversion fails.
    ''' </summary>
    Private Function GetPreparedSynchronisationFile(ByVal sourceFile As MediaFile, ByVal callerParameters As Object) As MediaFile
        Dim targetCodec As FileCodec = GetTargetCodec(sourceFile)
        If targetCodec = FileCodec.Unknown Then Return sourceFile
        Dim targetUrl As Url = FileLocation.GetTempUrl(Media.File.GetDefaultFileExtension(targetCodec))
        ' The encode-started event is raised before encoding, followed by either the completed or
        ' the failed event, never both.
        OnFileEncodeStarted(callerParameters, sourceFile.Url, sourceFile)
        Try
            FileEncoder.Encode(sourceFile, SyncSettings.EncodingProfile, 1.0, targetUrl)
            ' The result MediaFile carries only the temporary url; the plugin copies from that
            ' location.
            Dim targetFile As New MediaFile()
            targetFile.Url = targetUrl
            OnFileEncodeCompleted(callerParameters, sourceFile.Url, targetFile)
            Return targetFile
        Catch ex As Exception
            OnFileEncodeFailed(callerParameters, sourceFile.Url, sourceFile, ex)
            Return Nothing
        End Try
    End Function

    Private Function StartFileDelete(ByVal filename As String) As String
        ' A deletion counts as one file and adds one unit of progress weight.
        Interlocked.Increment(SyncProgressFileCount)
        Interlocked.Increment(SyncProgressWeightedCount)
        Dim file As New MediaFile()
        Dim shortFilename = filename.Substring(filename.LastIndexOf("\"c) + 1)
        ' The title is the file name without folder or extension: "Music\Song.mp3" gives "Song",
        ' and a name with no dot is kept whole.
        file(TagCode.Title) = If(shortFilename.LastIndexOf("."c) < 0, shortFilename, shortFilename.Substring(0, shortFilename.LastIndexOf("."c)))
        OnFileDeleteStarted(syncCallerParameters, CType(filename, Url), file)
        ' Returning Nothing tells the plugin there is no substitute file for a deletion.
        Return Nothing
    End Function

    Private Sub EndFileDelete(ByVal filename As String, ByVal success As Boolean, ByVal errorMessage As String)
        If success Then
            OnFileDeleteCompleted(syncCallerParameters, CType(filename, Url), Nothing)
        Else
            ' The plugin reports failures only as text, so the message is wrapped in a new
            ' Exception.
            OnFileDeleteFailed(syncCallerParameters, CType(filename, Url), Nothing, New Exception(errorMessage))
        End If
    End Sub

    Private Function StartFileSynchronisation(ByVal filename As String) As String
        Interlocked.Increment(SyncProgressFileCount)
        If Media.File.IsPlaylistFile(CType(filename, Url)) Then
            ' A playlist adds one unit of progress weight, while any other file adds eight; three
            ' songs and one playlist give a file count of 4 and a weight of 25.
            Interlocked.Increment(SyncProgressWeightedCount)
            Dim file = New MediaFile()
            file.Category = MediaCategory.Playlist
            file.Url = filename
            Dim shortFilename = filename.Substring(filename.LastIndexOf("\"c) + 1)
            ' A playlist file "…\Mix.m3u" is shown as the localised word for Playlist followed by
            ' 'Mix'.
            file(TagCode.Title) = Localisation.GetTranslation("Main.menu.Playlist", "Playlist") & " '" & shortFilename.Substring(0, shortFilename.LastIndexOf("."c)) & "'"
            OnFileCopyStarted(syncCallerParameters, CType(filename, Url), file)
        Else
            Interlocked.Add(SyncProgressWeightedCount, 8)
            Dim sourceFile = FileManager.GetFile(CType(filename, Url))
            Dim targetFile = GetPreparedSynchronisationFile(sourceFile, syncCallerParameters)
            ' The returned path is the file the plugin should copy: the source itself, a converted
            ' temporary file, or Nothing when conversion failed.
            Return If(targetFile Is Nothing, Nothing, targetFile.Url.ToString)
        End If
        Return Nothing
    End Function

    Private Sub EndFileSynchronisation(ByVal filename As String, ByVal success As Boolean, ByVal errorMessage As String)
        If success Then
            ' No MediaFile is passed with the completion event; only the url identifies the file.
            OnFileCopyCompleted(syncCallerParameters, CType(filename, Url), Nothing)
        Else
            OnFileCopyFailed(syncCallerParameters, CType(filename, Url), Nothing, New Exception(errorMessage))
        End If
    End Sub

    Public Overrides Function GetSynchronisationError() As Exception
        Return plugin.GetError()
    End Function

    ''' <summary>
    ''' The event is shared by all instances, so handlers tell storages apart by the sender
    ''' argument.
    ''' </summary>
    Public Shared Event Callback(sender As PluginStorage, notification As CallbackType, errorMessage As String)

End Class
