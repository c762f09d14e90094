' Gives access to a Windows Portable Device as storage: it lists attached devices, reports
' capacity and free space, maps folder paths to device object ids and back, scans folders for
' media files and creates or renames folders. Two dictionaries are kept in step,
' folderObjectIdCache (object id to path) and folderLocationCache (path to object id).
' GetFolderObjectId resolves a path by resolving its parent and then enumerating the parent's
' children through GetFoldersByObjectId, which fills both caches. Scanning walks subfolders first,
' then collects files and applies album artwork in a second pass. Close releases the COM objects,
' and Eject and Dispose both go through it.
#Region "Imports"

Imports System.IO
Imports System.Drawing
Imports System.Threading
Imports System.Runtime.InteropServices
Imports MusicBeeIPodSDK
Imports System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptionsAttribute
Imports PortableDeviceApiLib

#End Region

Namespace Media

  Partial Friend Class WindowsPortableDevice
    Inherits Storage

#Region "Members"

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Close flushes the cache and releases the device COM objects, so nothing is left for a
    ''' finalizer to do.
    ''' </summary>
    Public NotOverridable Overrides Sub Dispose()
      Close()
      GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Shared Functions"

    ''' <summary>
    ''' The manager is created on the first call and kept in a shared field; later calls refresh its
    ''' list so newly attached devices show up. The first GetDevices call passes Nothing only to
    ''' learn the count, and the second fills the array. Nothing, not an empty array, is returned
    ''' when there are no devices or when every id reads back empty.
    ''' </summary>
    Public Shared Function GetDeviceIds() As String()
      If deviceManager Is Nothing Then
        deviceManager = New PortableDeviceManager
      Else
        deviceManager.RefreshDeviceList()
      End If

      Dim pnpDeviceIdCount As UInteger
      deviceManager.GetDevices(Nothing, pnpDeviceIdCount)
      If pnpDeviceIdCount = 0 Then
        Return Nothing
      End If

      Dim deviceIds As New List(Of String)
      ' The array is sized from the count, so a count of 3 gives indices 0 to 2. Each element is
      ' read as a pointer to a Unicode string.
      Dim devices(pnpDeviceIdCount - 1) As Integer
      deviceManager.GetDevices(devices, pnpDeviceIdCount)

      For i As Integer = 0 To devices.Length - 1
        Dim deviceId As String = Marshal.PtrToStringUni(New IntPtr(devices(i)))
        If Not String.IsNullOrEmpty(deviceId) Then
          deviceIds.Add(deviceId)
        End If
      Next

      If deviceIds.Count = 0 Then
        Return Nothing
      End If

      Return deviceIds.ToArray()
    End Function

#End Region

#Region "Device Properties"

    ''' <summary>
    ''' The early exit makes repeated calls harmless, so Dispose after Eject does nothing more. The
    ''' cache is flushed before the COM objects are released. Errors while releasing or unadvising
    ''' are swallowed, and Finally clears eventsCookie and deviceInterface whatever happens, so a
    ''' later call stops at the first check.
    ''' </summary>
    Public NotOverridable Overrides Sub Close()
      If deviceInterface Is Nothing Then Exit Sub

      If Cache IsNot Nothing Then
        Cache.Flush()
        Cache = Nothing
      End If

      If deviceInterface Is Nothing Then Exit Sub

      Try
        Marshal.ReleaseComObject(deviceContentProperties)
        deviceContentProperties = Nothing
        Marshal.ReleaseComObject(deviceContent)
        deviceContent = Nothing

        If eventsCookie IsNot Nothing Then
          deviceInterface.Unadvise(eventsCookie)
        End If
      Catch
      Finally
        eventsCookie = Nothing
        deviceInterface = Nothing
      End Try
    End Sub

    ''' <summary>
    ''' Always reports success; the device is closed before it is removed from the active list by
    ''' its Id.
    ''' </summary>
    Public NotOverridable Overrides Function Eject() As Boolean
      Close()
      StorageManager.RemoveActiveDevice(Id)
      Return True
    End Function

    Public NotOverridable Overrides ReadOnly Property IsReady() As Boolean
      Get
        Return HasStorageFolders
      End Get
    End Property

    Public NotOverridable Overrides ReadOnly Property MusicCacheUrl() As Url
      Get
        Return MyBase.MusicCacheUrl
      End Get
    End Property

    ''' <summary>
    ''' Public wrappers over the base notifications. GetFolderFiles passes -1 before scanning a
    ''' folder and the running file count after it.
    ''' </summary>
    Public Sub OnScanning(path As FolderLocation, count As Integer)
      MyBase.OnScanning(path, count)
    End Sub

    Public Sub OnScanned(files As List(Of MediaFile), total As Integer)
      MyBase.OnScanned(files, total)
    End Sub

    ''' <summary>
    ''' A failure to load the icon gives Nothing rather than an exception.
    ''' </summary>
    Protected NotOverridable Overrides Function GetSmallDeviceIcon() As Bitmap
      Try
        Return Win32.GetIconFromUrl(iconUrl, New Size(Display.IconSize, Display.IconSize), New Size(Display.IconSize, Display.IconSize))
      Catch
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' The icon is loaded once and kept in largeIcon. On failure the generic image is stored
    ''' instead, so a failed load is not retried.
    ''' </summary>
    Public NotOverridable Overrides Function GetLargeDeviceIcon() As Bitmap
      If largeIcon Is Nothing Then
        Try
          largeIcon = Win32.GetIconFromUrl(iconUrl, New Size(256, 256), New Size(96, 96))
        Catch
          largeIcon = ImageGallery.GenericPortableDevice
        End Try
      End If
      Return largeIcon
    End Function

    ''' <summary>
    ''' With no folder given, or with at most one storage object, the base total is used. Otherwise
    ''' the folder's object id is looked up and its capacity is read from the device.
    ''' </summary>
    Public Overloads NotOverridable Overrides ReadOnly Property TotalStorageCapacity(Optional storageFolder As FolderLocation = Nothing) As ULong
      Get
        If storageFolder.IsEmpty OrElse storageObjectIds.Count <= 1 Then
          Return MyBase.totalStorage
        Else
          Return GetTotalCapacity(GetFolderObjectId(storageFolder))
        End If
      End Get
    End Property

    ''' <summary>
    ''' Any failure while reading the property leaves the result at 0.
    ''' </summary>
    Private Function GetTotalCapacity(storageId As String) As ULong
      Dim capacity As ULong = 0
      Try
        Dim storageProperties As IPortableDeviceValues
        deviceContentProperties.GetValues(storageId, contentStoragePropertyKeys, storageProperties)
        storageProperties.GetUnsignedLargeIntegerValue(PortableDeviceKeys.WPD_STORAGE_CAPACITY, capacity)
      Catch
      End Try
      Return capacity
    End Function

    ''' <summary>
    ''' With no folder given, free space is summed over every storage object, and objects that fail
    ''' to answer are skipped. For example, two storages with 2 GB and 5 GB free give 7 GB. With a
    ''' folder, only that folder's object is asked. A failure on that object yields 0.
    ''' </summary>
    Public NotOverridable Overrides Function GetStorageFreeSpace(Optional storageFolder As FolderLocation = Nothing) As ULong
      Dim freeSpace As ULong = 0
      If storageFolder.IsEmpty Then
        For Each storageObjectId In storageObjectIds
          Dim storageProperties As IPortableDeviceValues
          Try
            deviceContentProperties.GetValues(storageObjectId, contentStoragePropertyKeys, storageProperties)
            Dim nextSpace As ULong
            storageProperties.GetUnsignedLargeIntegerValue(PortableDeviceKeys.WPD_STORAGE_FREE_SPACE_IN_BYTES, nextSpace)
            freeSpace += nextSpace
          Catch
          End Try
        Next
      Else
        Try
          Dim storageProperties As IPortableDeviceValues
          deviceContentProperties.GetValues(GetFolderObjectId(storageFolder), contentStoragePropertyKeys, storageProperties)
          storageProperties.GetUnsignedLargeIntegerValue(PortableDeviceKeys.WPD_STORAGE_FREE_SPACE_IN_BYTES, freeSpace)
        Catch
        End Try
      End If
      Return freeSpace
    End Function

    ''' <summary>
    ''' Any exception during lookup, including a device-busy error, is reported as False.
    ''' </summary>
    Public NotOverridable Overrides Function FolderExists(path As FolderLocation) As Boolean
      Try
        Return GetFolderObjectId(path) IsNot Nothing
      Catch
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Nothing is returned for the device root itself and for any path outside it. On a cache miss
    ''' the parent is resolved first, then its children are enumerated, which adds them to
    ''' folderLocationCache, and the cache is checked again. Recursion stops at the device root,
    ''' which returns Nothing, so a folder directly below the root resolves only when it is already
    ''' in folderLocationCache.
    ''' </summary>
    Private Function GetFolderObjectId(path As FolderLocation) As String
      If path = NamedDevicePath OrElse Not path.Location.StartsWith(NamedDevicePath) Then Return Nothing

      Dim objectId As String
      If folderLocationCache.TryGetValue(path, objectId) Then
        Return objectId
      End If

      Dim parentPath As FolderLocation = path.ParentPath

      Dim parentFolderId As String = GetFolderObjectId(parentPath)
      If parentFolderId Is Nothing Then Return Nothing

      Call GetFoldersByObjectId(parentFolderId)
      If Not folderLocationCache.TryGetValue(path, objectId) Then Return Nothing

      Return objectId
    End Function

    ''' <summary>
    ''' Enumerates the direct children of one device object. Folders are named from the original
    ''' file name, falling back to the object name. Functional objects that carry a VT_UI4 storage
    ''' type are returned with their object name but are not cached. Nothing or "DEVICE" means the
    ''' device root, whose path is NamedDevicePath; any other parent must already have a path in
    ''' folderObjectIdCache. The result is sorted with FolderComparer.
    ''' </summary>
    Private Function GetFoldersByObjectId(parentFolderId As String) As List(Of KeyValuePair(Of String, String))
      Dim folders As New List(Of KeyValuePair(Of String, String))
      Try

        Dim parentPath As FolderLocation
        If (parentFolderId Is Nothing OrElse String.Compare(parentFolderId, "DEVICE", StringComparison.Ordinal) = 0) Then
          parentFolderId = "DEVICE"
          parentPath = NamedDevicePath
        Else
          parentPath = folderObjectIdCache(parentFolderId)
        End If

        Dim objectEnumerator As IEnumPortableDeviceObjectIDs
        deviceContent.EnumObjects(0, parentFolderId, Nothing, objectEnumerator)

        ' Next fetches one id per call, and fetched is reset on each pass so a failed call can be
        ' told apart from a fetched object. A device-busy error is rethrown so callers can retry.
        ' Any other COM error skips that object, unless nothing was fetched, in which case
        ' enumeration ends.
        Do While (True)
          Dim fetched As UInteger = 0
          Try
            Dim folderId As String
            objectEnumerator.Next(1, folderId, fetched)

            If fetched = 0 Then
              Exit Do
            End If

            Dim folderProperties As IPortableDeviceValues
            deviceContentProperties.GetValues(folderId, contentFolderPropertyKeys, folderProperties)

            Dim contentTypeGuid As Guid
            folderProperties.GetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, contentTypeGuid)
            Select Case contentTypeGuid
              Case PortableDeviceGuids.WPD_CONTENT_TYPE_FOLDER
                Dim folderName As String = GetPropertyString(folderProperties, PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME)
                If folderName Is Nothing OrElse folderName.Length = 0 Then
                  folderName = GetPropertyString(folderProperties, PortableDeviceKeys.WPD_OBJECT_NAME)
                End If

                folders.Add(New KeyValuePair(Of String, String)(folderId, folderName))

                Dim folderPath As FolderLocation = FolderLocation.BuildPath(parentPath, folderName)

                ' The guards let a folder be rediscovered without duplicate-key errors. A folder id
                ' takes the path just enumerated, while a path that is already cached keeps its id.
                folderObjectIdCache(folderId) = folderPath
                If Not folderLocationCache.ContainsKey(folderPath) Then folderLocationCache.Add(folderPath, folderId)

              Case PortableDeviceGuids.WPD_CONTENT_TYPE_FUNCTIONAL_OBJECT
                Dim storageTypeVariant As PropertyVariant = GetPropertyVariant(folderProperties, PortableDeviceKeys.WPD_STORAGE_TYPE)
                If storageTypeVariant.VariantType = VarEnum.VT_UI4 Then
                  Dim storageType As UInteger
                  folderProperties.GetUnsignedIntegerValue(PortableDeviceKeys.WPD_STORAGE_TYPE, storageType)
                  folders.Add(New KeyValuePair(Of String, String)(folderId, GetPropertyString(folderProperties, PortableDeviceKeys.WPD_OBJECT_NAME)))
                End If
            End Select

          Catch deviceEx As COMException
            If deviceEx.ErrorCode = deviceBusyErrorCode Then
              Throw
            ElseIf fetched = 0 Then
              Exit Do
            End If
          End Try
        Loop

      Catch deviceEx As COMException
        ' COM errors other than device-busy while enumeration is being set up return whatever
        ' children were gathered so far.
        If deviceEx.ErrorCode = deviceBusyErrorCode Then
          Throw
        End If
      End Try

      folders.Sort(New FolderComparer())
      Return folders
    End Function

    ''' <summary>
    ''' Served from the cache when possible; otherwise the path is built from the device properties
    ''' and recorded in both caches.
    ''' </summary>
    Private Function GetFolderPath(folderObjectId As String) As FolderLocation
      Dim folderPath As FolderLocation
      If folderObjectIdCache.TryGetValue(folderObjectId, folderPath) Then
        Return folderPath
      End If

      folderPath = GetFolderPath(deviceContentProperties, folderObjectId)
      folderObjectIdCache.Add(folderObjectId, folderPath)
      folderLocationCache.Add(folderPath, folderObjectId)
      Return folderPath
    End Function

    ''' <summary>
    ''' Backslashes and colons are removed from the name so it cannot split the path; a folder named
    ''' "A:B" becomes "AB". The walk climbs parent ids until one is found in folderObjectIdCache,
    ''' recording each ancestor it resolves along the way in both caches.
    ''' </summary>
    Private Function GetFolderPath(deviceContentProperties As IPortableDeviceProperties, folderObjectId As String) As FolderLocation
      Dim folderProperties As IPortableDeviceValues
      deviceContentProperties.GetValues(folderObjectId, contentFolderPropertyKeys, folderProperties)

      Dim folderName As String = GetPropertyString(folderProperties, PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME)
      If String.IsNullOrEmpty(folderName) Then
        folderName = GetPropertyString(folderProperties, PortableDeviceKeys.WPD_OBJECT_NAME)
      End If
      If folderName.IndexOfAny(New Char() {"\", ":"}) <> -1 Then folderName = folderName.Replace("\", "").Replace(":", "")

      Dim parentFolderId As String = GetPropertyString(folderProperties, PortableDeviceKeys.WPD_OBJECT_PARENT_ID)

      Dim parentFolderPath As FolderLocation
      If folderObjectIdCache.TryGetValue(parentFolderId, parentFolderPath) Then
        Return FolderLocation.BuildPath(parentFolderPath, folderName)
      End If

      parentFolderPath = GetFolderPath(deviceContentProperties, parentFolderId)
      folderObjectIdCache.Add(parentFolderId, parentFolderPath)
      folderLocationCache.Add(parentFolderPath, parentFolderId)
      Return FolderLocation.BuildPath(parentFolderPath, folderName)
    End Function

    ''' <summary>
    ''' The empty path or the device root gives one entry per storage object. Any other path gives
    ''' its child objects mapped to paths; these are usually cache hits, because
    ''' GetFoldersByObjectId has just cached them. A path that cannot be resolved gives an empty
    ''' list.
    ''' </summary>
    Public NotOverridable Overrides Function GetFolders(path As FolderLocation) As List(Of FolderLocation)
      Dim folders As New List(Of FolderLocation)

      If path.IsEmpty OrElse path = NamedDevicePath Then
        For Each objectId In storageObjectIds
          folders.Add(GetFolderPath(objectId))
        Next
      Else
        Dim folderObjectId As String = GetFolderObjectId(path)
        If folderObjectId IsNot Nothing Then
          For Each deviceFolder In GetFoldersByObjectId(folderObjectId)
            folders.Add(GetFolderPath(deviceFolder.Key))
          Next
        End If
      End If

      Return folders
    End Function

    ''' <summary>
    ''' The device root itself yields no files. A busy device is retried up to 10 times, 200 ms
    ''' apart, which is about 2 seconds in all, and an empty list is returned if every attempt is
    ''' busy. Any other COM error propagates. Each attempt starts a fresh list, so partial results
    ''' from a failed attempt are dropped.
    ''' </summary>
    Public NotOverridable Overrides Function GetFolderFiles(category As MediaCategory, path As FolderLocation, includeSubFolders As Boolean) As List(Of MediaFile)
      If path <> NamedDevicePath Then
        For i As Integer = 1 To 10
          Try
            Dim files As New List(Of MediaFile)
            OnScanning(path, -1)
            GetFolderFiles(path, category, includeSubFolders, files)
            Return files
          Catch deviceEx As COMException
            If deviceEx.ErrorCode <> deviceBusyErrorCode Then Throw
          End Try
          Thread.Sleep(200)
        Next
      End If
      Return New List(Of MediaFile)
    End Function

    ''' <summary>
    ''' Subfolders are scanned depth first before this folder's own files, so a child's files come
    ''' before its parent's in the list. A folder that cannot be resolved adds nothing.
    ''' </summary>
    Private Overloads Sub GetFolderFiles(path As FolderLocation, category As MediaCategory, includeSubFolders As Boolean, files As List(Of MediaFile))
      If includeSubFolders Then
        For Each folder In GetFolders(path)
          GetFolderFiles(folder, category, True, files)
        Next
      End If

      Dim folderObjectId As String = GetFolderObjectId(path)
      If folderObjectId Is Nothing Then
        Exit Sub
      End If

      Dim audioBookFolderPath As FolderLocation = SyncToAudioBookFolderPath
      Dim newFiles As New List(Of MediaFile)
      ' Stops the same file path, compared without regard to case, from being added twice within
      ' this folder.
      Dim processedFiles As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
      Try

        ' Album objects can be enumerated before the tracks they reference. Accepted files are
        ' therefore indexed here by object id, and album references are collected during the loop
        ' and applied afterwards.
        Dim idFileLookup As New Dictionary(Of String, MediaFile)(StringComparer.Ordinal)
        Dim fileAlbumReferences As New List(Of KeyValuePair(Of String, List(Of String)))
        Dim folderPath As FolderLocation = GetFolderPath(folderObjectId)
        Dim objectEnumerator As IEnumPortableDeviceObjectIDs
        deviceContent.EnumObjects(0, folderObjectId, Nothing, objectEnumerator)

        Do While (True)
          Dim fetched As UInteger = 0
          Try
            Dim contentId As String
            objectEnumerator.Next(1, contentId, fetched)

            If fetched = 0 Then
              Exit Do
            End If

            Dim contentProperties As IPortableDeviceValues
            deviceContentProperties.GetValues(contentId, contentFilePropertyKeys, contentProperties)

            Dim contentTypeGuid As Guid
            contentProperties.GetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, contentTypeGuid)
            ' When the device gives no content type, the file extension of the original name
            ' decides between audio and video.
            If contentTypeGuid = PortableDeviceGuids.WPD_CONTENT_TYPE_UNSPECIFIED Then
              Dim contentUrl As New Url(GetPropertyString(contentProperties, PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME))
              If File.IsAudioFile(contentUrl) Then
                contentTypeGuid = PortableDeviceGuids.WPD_CONTENT_TYPE_AUDIO
              ElseIf File.IsVideoFile(contentUrl) Then
                contentTypeGuid = PortableDeviceGuids.WPD_CONTENT_TYPE_VIDEO
              End If
            End If
            Select Case contentTypeGuid
              Case PortableDeviceGuids.WPD_CONTENT_TYPE_AUDIO, PortableDeviceGuids.WPD_CONTENT_TYPE_VIDEO
                Dim filePath As Url = BuildUrl(folderPath, GetPropertyString(contentProperties, PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME))
                If processedFiles.Contains(filePath) Then Continue Do

                processedFiles.Add(filePath)

                Dim deviceFile As MediaFile
                ' A file already in LoadedCache is updated with the current device properties
                ' instead of being replaced.
                If Not LoadedCache.TryGetValue(filePath, deviceFile) Then
                  deviceFile = GetFileFromPropertiesBag(filePath, contentProperties)
                Else
                  SynchroniseToDeviceFileProperties(deviceFile, GetFileFromPropertiesBag(filePath, contentProperties))
                End If

                ' Music excludes podcasts, videos and anything under the audiobook folder.
                ' AudioBook requires that folder prefix, compared without regard to case. Podcast
                ' and Video take only their own kind, and None takes everything. For example, with
                ' the audiobook folder at Device\Internal\Audiobooks, the file
                ' Device\Internal\Audiobooks\x.mp3 is kept only for AudioBook or None. Rejected
                ' files are neither cached nor indexed.
                Select Case category
                  Case MediaCategory.Music
                    If deviceFile.IsPodcast OrElse File.IsVideoFile(filePath) OrElse filePath.Location.StartsWith(audioBookFolderPath, StringComparison.OrdinalIgnoreCase) Then Continue Do
                    LoadedCache.UpdateCache(deviceFile)
                    newFiles.Add(deviceFile)
                    idFileLookup.Add(contentId, deviceFile)
                  Case MediaCategory.AudioBook
                    If deviceFile.IsPodcast OrElse File.IsVideoFile(filePath) OrElse Not filePath.Location.StartsWith(audioBookFolderPath, StringComparison.OrdinalIgnoreCase) Then Continue Do
                    LoadedCache.UpdateCache(deviceFile)
                    newFiles.Add(deviceFile)
                    idFileLookup.Add(contentId, deviceFile)
                  Case MediaCategory.Podcast
                    If Not deviceFile.IsPodcast Then Continue Do
                    LoadedCache.UpdateCache(deviceFile)
                    newFiles.Add(deviceFile)
                    idFileLookup.Add(contentId, deviceFile)
                  Case MediaCategory.Video
                    If Not File.IsVideoFile(filePath) OrElse deviceFile.IsPodcast Then Continue Do
                    LoadedCache.UpdateCache(deviceFile)
                    newFiles.Add(deviceFile)
                    idFileLookup.Add(contentId, deviceFile)
                  Case MediaCategory.None
                    LoadedCache.UpdateCache(deviceFile)
                    newFiles.Add(deviceFile)
                    idFileLookup.Add(contentId, deviceFile)
                End Select

              ' An album object lists the object ids of its tracks. When the album has an
              ' album-art resource, its own id is recorded as the art source. Otherwise Nothing is
              ' recorded, and the second pass then skips that album.
              Case PortableDeviceGuids.WPD_CONTENT_TYPE_AUDIO_ALBUM
                Dim albumProperties As IPortableDeviceValues
                deviceContentProperties.GetValues(contentId, contentAlbumPropertyKeys, albumProperties)

                Dim albumReferencesCollection As IPortableDevicePropVariantCollection
                albumProperties.GetIPortableDevicePropVariantCollectionValue(PortableDeviceKeys.WPD_OBJECT_REFERENCES, albumReferencesCollection)

                Dim count As UInteger
                albumReferencesCollection.GetCount(count)
                Dim albumReferences As New List(Of String)
                For i As Integer = 0 To count - 1
                  Dim referenceVariant As PropertyVariant = GetPropertyVariant(albumReferencesCollection, i)
                  Dim referenceId As String = referenceVariant.StringValue
                  If referenceId IsNot Nothing Then
                    albumReferences.Add(referenceId)
                  End If
                Next

                Dim resources As IPortableDeviceResources
                ' The resources interface is released in Finally, whether or not the art search
                ' succeeds.
                deviceContent.Transfer(resources)
                Try
                  Dim resourceKeys As IPortableDeviceKeyCollection
                  resources.GetSupportedResources(contentId, resourceKeys)

                  resourceKeys.GetCount(count)
                  Dim found As Boolean = False
                  For i As UInteger = 0 To count - 1
                    Dim key As PortableDeviceApiLib._tagpropertykey
                    resourceKeys.GetAt(i, key)
                    If key.fmtid = PortableDeviceKeys.WPD_RESOURCE_ALBUM_ART.fmtid AndAlso key.pid = PortableDeviceKeys.WPD_RESOURCE_ALBUM_ART.pid Then
                      found = True
                      fileAlbumReferences.Add(New KeyValuePair(Of String, List(Of String))(contentId, albumReferences))
                      Exit For
                    End If
                  Next
                  If Not found Then
                    fileAlbumReferences.Add(New KeyValuePair(Of String, List(Of String))(Nothing, albumReferences))
                  End If
                Finally
                  Marshal.ReleaseComObject(resources)
                End Try
            End Select

          Catch deviceEx As COMException
            If deviceEx.ErrorCode = deviceBusyErrorCode Then
              Throw
            ElseIf fetched = 0 Then
              Exit Do
            End If
          End Try
        Loop

        ' Each referenced track that was accepted from this folder gets a picture linking to the
        ' album object's URL under RootFolderPath. Tracks from other folders are not in
        ' idFileLookup and are left alone. An existing picture flagged LinkToOrganisedCopy has its
        ' link replaced; otherwise the picture is appended. Uninitialised artwork gets a new
        ' collection holding just this picture, and errors while editing artwork are ignored.
        For Each albumReference In fileAlbumReferences
          For Each refId In albumReference.Value
            Dim referencedFile As MediaFile
            If albumReference.Key IsNot Nothing AndAlso idFileLookup.TryGetValue(refId, referencedFile) Then
              Dim newPicture As New PictureInformation(PictureCategory.Normal, "", PictureLocations.LinkToOrganisedCopy, BuildUrl(RootFolderPath, albumReference.Key), Nothing)
              If referencedFile.Artwork.IsInitialised Then
                Dim found As Boolean = False
                Try
                  Dim artwork As ArtworkCollection = referencedFile.Artwork
                  For Each picture In artwork
                    If (picture.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
                      found = True
                      picture.LinkedFileUrl = newPicture.LinkedFileUrl
                      Exit For
                    End If
                  Next
                  If Not found Then
                    artwork.Add(newPicture)
                  End If
                Catch
                End Try
              Else
                Dim newArtwork As New ArtworkCollection
                newArtwork.Add(newPicture)
                referencedFile.Artwork = newArtwork
              End If
              LoadedCache.UpdateCache(referencedFile)
            End If
          Next
        Next

      Catch deviceEx As COMException
        If deviceEx.ErrorCode = deviceBusyErrorCode Then
          Throw
        End If
      End Try


      ' This folder's files are appended only after the whole folder is processed, so a busy error
      ' partway through adds nothing from it.
      files.AddRange(newFiles)
      OnScanning(path, files.Count)
    End Sub

    ''' <summary>
    ''' Avoids a doubled separator: "Device\Music\" and "a.mp3" give "Device\Music\a.mp3", and
    ''' "Device\Music" gets a "\" added before the name.
    ''' </summary>
    Private Shared Function BuildUrl(folderPath As FolderLocation, filename As String) As Url
      If folderPath.Location.EndsWith("\") Then
        Return New Url(folderPath & filename)
      Else
        Return New Url(folderPath & "\" & filename)
      End If
    End Function

    Public NotOverridable Overrides Sub CreateFolder(path As FolderLocation)
      CreateFolderObject(path)
    End Sub

    ''' <summary>
    ''' Missing ancestors are created first, from the top down, through recursion on the parent. An
    ''' empty parent raises DirectoryNotFoundException. The parentPath &lt;&gt; path check stops the
    ''' recursion if ParentPath returns the same path. The new object id is recorded in both caches,
    ''' and any failure is logged with the path and rethrown.
    ''' </summary>
    Private Function CreateFolderObject(path As FolderLocation) As String
      Dim parentPath As FolderLocation = path.ParentPath
      If parentPath.IsEmpty Then
        Throw New DirectoryNotFoundException()
      End If

      Try
        If parentPath <> path AndAlso Not FolderExists(parentPath) Then CreateFolderObject(parentPath)

        'on return then we will be a subfolder of the parent folder
        Dim parentFolderId As String = GetFolderObjectId(parentPath)

        'setup the properties needed to create a new folder
        Dim folderProperties As IPortableDeviceValues = New PortableDeviceTypesLib.PortableDeviceValues()
        folderProperties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_PARENT_ID, parentFolderId)
        folderProperties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, path.Name)
        folderProperties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_NAME, path.Name)
        folderProperties.SetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, PortableDeviceGuids.WPD_CONTENT_TYPE_FOLDER)

        'now create the new folder
        Dim newFolderObjectId As String
        deviceContent.CreateObjectWithPropertiesOnly(folderProperties, newFolderObjectId)

        'set values
        folderObjectIdCache.Add(newFolderObjectId, path)
        folderLocationCache.Add(path, newFolderObjectId)

        Return newFolderObjectId
      Catch
        ErrorHandler.LogMessage("CreateFolder=" & path)
        Throw
      End Try
    End Function

    ''' <summary>
    ''' Only renames within the same parent; a different parent raises NotSupportedException. The
    ''' old cache entries are removed before the rename and the new path is not added, so a later
    ''' lookup re-enumerates the parent. Only the original-file-name result is checked, and a
    ''' nonzero code becomes an IOException. An empty list is returned, so no file URL changes are
    ''' reported.
    ''' </summary>
    Public NotOverridable Overrides Function MoveFolder(fromPath As FolderLocation, toPath As FolderLocation) As List(Of KeyValuePair(Of Url, Url))
      Dim objectId As String = GetFolderObjectId(fromPath)
      If objectId Is Nothing Then
        Throw New DirectoryNotFoundException(fromPath)
      End If

      If fromPath.ParentPath <> toPath.ParentPath Then
        Throw New NotSupportedException()
      End If

      folderObjectIdCache.Remove(objectId)
      folderLocationCache.Remove(fromPath)

      'synchronise properties on device
      Dim folderProperties As IPortableDeviceValues = New PortableDeviceTypesLib.PortableDeviceValues()
      folderProperties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, toPath.Name)
      folderProperties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_NAME, toPath.Name)

      Dim results As IPortableDeviceValues
      deviceContentProperties.SetValues(objectId, folderProperties, results)
      Dim iErrorCode As Integer
      results.GetErrorValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, iErrorCode)
      If (iErrorCode <> 0) Then
        Throw New IOException($"Error renaming folder: {fromPath.ToString()} to: {toPath.ToString()}", iErrorCode)
      End If

      Marshal.ReleaseComObject(results)

      Return New List(Of KeyValuePair(Of Url, Url))
    End Function

    ''' <summary>
    ''' Copying folders is not supported on this device type.
    ''' </summary>
    Public NotOverridable Overrides Sub CopyFolder(fromPath As FolderLocation, toPath As FolderLocation)
      Throw New NotSupportedException()
    End Sub

#End Region

  End Class

End Namespace
