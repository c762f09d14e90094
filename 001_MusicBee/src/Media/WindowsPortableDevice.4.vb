' Implements the playlist and file-lookup side of a Windows Portable Device storage, working
' through the WPD content and property COM interfaces instead of a file system. Paths are turned
' into object IDs by enumerating a folder's children and matching their original file names; the
' shared caches map folder and playlist URLs to device object IDs. Playlists are read and written
' either as text files (M3U, M3U8, WPL, and ASX for reading) streamed to the device, or as native
' device playlist objects that hold references to other objects. File metadata comes from the
' device property bag and is merged into an already loaded file when there is one.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Runtime.InteropServices

Namespace Media
Partial Friend Class WindowsPortableDevice
    Inherits Storage

#Region "Constants"
#End Region

#Region "Member variables"

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Deletes a folder only when every child object has the album, image or unspecified content
    ''' type. The children are first collected, and deletion starts only once the enumerator reports
    ''' no more objects. Any other content type ends the scan and returns False with nothing
    ''' deleted. An unknown path also returns False.
    ''' </summary>
    Public NotOverridable Overrides Function DeleteFolder(ByVal path As FolderLocation) As Boolean
        Dim folderObjectId As String = GetFolderObjectId(path)
        If folderObjectId Is Nothing Then Return False

        ' Options 0 and a Nothing filter make EnumObjects list every direct child of the folder.
        Dim fileObjectIdsEnumerator As PortableDeviceApiLib.IEnumPortableDeviceObjectIDs
        deviceContent.EnumObjects(0, folderObjectId, Nothing, fileObjectIdsEnumerator)

        Dim fileObjectIds As New List(Of String)
        Dim fileObjectId As String : Dim returnedCount As UInt32
        Do
            fileObjectIdsEnumerator.Next(1, fileObjectId, returnedCount)
            If returnedCount = 0 Then
                ' Children are deleted before the folder itself; afterwards both cache entries for
                ' the folder are dropped so later lookups enumerate the device again.
                For Each file As String In fileObjectIds
                    DeleteObject(file)
                Next
                DeleteObject(folderObjectId)
                folderObjectIdCache.Remove(folderObjectId)
                folderLocationCache.Remove(path)
                Return True
            End If

            Dim fileObjectIdPropertyValues As PortableDeviceApiLib.IPortableDeviceValues
            Me.deviceContentProperties.GetValues(fileObjectId, contentFilePropertyKeys, fileObjectIdPropertyValues)

            Dim fileObjectContent As Guid
            fileObjectIdPropertyValues.GetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, fileObjectContent)
            If fileObjectContent <> PortableDeviceGuids.WPD_CONTENT_TYPE_AUDIO_ALBUM _
                    AndAlso fileObjectContent <> PortableDeviceGuids.WPD_CONTENT_TYPE_IMAGE _
                    AndAlso fileObjectContent <> PortableDeviceGuids.WPD_CONTENT_TYPE_UNSPECIFIED Then Exit Do

            fileObjectIds.Add(fileObjectId)
        Loop

        Return False
    End Function

    ''' <summary>
    ''' Deletes one device object. WPD Delete takes a collection of IDs, so a one-item PROPVARIANT
    ''' collection is built around the ID. The results collection it returns is a COM object and is
    ''' released here.
    ''' </summary>
    Private Sub DeleteObject(ByVal objectId As String)
        Dim objectIdsPropVariantCollection As PortableDeviceApiLib.IPortableDevicePropVariantCollection = CType(New PortableDeviceTypesLib.PortableDevicePropVariantCollectionClass, PortableDeviceApiLib.IPortableDevicePropVariantCollection)
        objectIdsPropVariantCollection.Add(GetPropertyVariantString(objectId))
        Dim results As PortableDeviceApiLib.IPortableDevicePropVariantCollection
        deviceContent.Delete(0, objectIdsPropVariantCollection, results)
        Marshal.ReleaseComObject(results)
    End Sub

    ''' <summary>
    ''' A non-empty playlistFolderOverride replaces the base class folder; otherwise the base value
    ''' is used.
    ''' </summary>
    Public NotOverridable Overrides ReadOnly Property SyncToPlaylistFolderPath() As FolderLocation
        Get
            Return If(Me.playlistFolderOverride.IsEmpty, MyBase.SyncToPlaylistFolderPath, Me.playlistFolderOverride)
        End Get
    End Property

    ''' <summary>
    ''' Lists playlists in a folder by enumerating its children. A child counts when its content
    ''' type is playlist, or when it is unspecified and its file name ends in .m3u, compared without
    ''' case. Each hit is also recorded in playlistLocationCache so GetPlaylistFiles can find its
    ''' object ID later. An empty list is returned when playlists are not supported or the folder is
    ''' unknown.
    ''' </summary>
    Public NotOverridable Overrides Function GetPlaylists(ByVal path As FolderLocation) As List(Of PlaylistInfo)
        If Not isPlaylistsSupported Then Return New List(Of PlaylistInfo)
        Dim folderObjectId As String = GetFolderObjectId(path)
        If folderObjectId Is Nothing Then Return New List(Of PlaylistInfo)

        ' Keyed by URL without case, so a duplicate name is added once and the result comes back
        ' sorted by URL.
        Dim playlists As New SortedList(Of Url, PlaylistInfo)(UrlComparer.OrdinalIgnoreCase)
        Try
            ' The FolderLocation for the object ID is read from folderObjectIdCache so each
            ' playlist's URL can be built from its original file name.
            Dim folderLocation As FolderLocation = folderObjectIdCache(folderObjectId)

            Dim fileObjectIdsEnumerator As PortableDeviceApiLib.IEnumPortableDeviceObjectIDs
            deviceContent.EnumObjects(0, folderObjectId, Nothing, fileObjectIdsEnumerator)

            Dim fileObjectId As String : Dim returnedCount As UInt32
            Do
                Try
                    returnedCount = 0
                    fileObjectIdsEnumerator.Next(1, fileObjectId, returnedCount)
                    If returnedCount = 0 Then Exit Do

                    Dim fileObjectIdPropertyValues As PortableDeviceApiLib.IPortableDeviceValues
                    Me.deviceContentProperties.GetValues(fileObjectId, contentPlaylistPropertyKeys, fileObjectIdPropertyValues)

                    Dim fileObjectContent As Guid
                    fileObjectIdPropertyValues.GetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, fileObjectContent)
                    Dim file As Url = BuildUrl(folderLocation, GetPropertyString(fileObjectIdPropertyValues, PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME))

                    If fileObjectContent = PortableDeviceGuids.WPD_CONTENT_TYPE_PLAYLIST _
                            OrElse (fileObjectContent = PortableDeviceGuids.WPD_CONTENT_TYPE_UNSPECIFIED _
                                AndAlso String.Compare(file.FilenameExtension, ".m3u", StringComparison.OrdinalIgnoreCase) = 0) Then
                        If Not playlistLocationCache.ContainsKey(file) Then playlistLocationCache.Add(file, fileObjectId)
                        If Not playlists.ContainsKey(file) Then playlists.Add(file, New PlaylistInfo(New ContentLocation(ContentType.Playlist, file, Id), PlaylistFormat.NativeDevice))
                    End If
                Catch ex As Runtime.InteropServices.COMException
                    ' A COM error on one object skips that object. Only the device-busy code and
                    ' an error of Next itself (nothing fetched) are passed up.
                    If ex.ErrorCode = deviceBusyErrorCode OrElse returnedCount = 0 Then Throw
                End Try
            Loop
        Catch ex As Runtime.InteropServices.COMException
            ' Any other COM error ends the scan quietly, and the playlists found up to that point
            ' are returned.
            If ex.ErrorCode = deviceBusyErrorCode Then Throw
        End Try

        Return New List(Of PlaylistInfo)(playlists.Values)
    End Function

    ''' <summary>
    ''' Reads the entries of a playlist. Text formats, chosen by file extension, are parsed from a
    ''' stream opened on the device, with paths resolved against the playlist's folder. Anything
    ''' else is a native device playlist: its object ID must already be in playlistLocationCache,
    ''' and its WPD_OBJECT_REFERENCES list is turned back into files one object ID at a time.
    ''' </summary>
    Public NotOverridable Overrides Function GetPlaylistFiles(ByVal url As Url) As List(Of MediaFile)
        Dim files As New List(Of MediaFile)

        Dim fileExtension As String = url.FilenameExtension
        If String.Compare(fileExtension, ".m3u", StringComparison.OrdinalIgnoreCase) = 0 OrElse
                String.Compare(fileExtension, ".m3u8", StringComparison.OrdinalIgnoreCase) = 0 OrElse
                String.Compare(fileExtension, ".asx", StringComparison.OrdinalIgnoreCase) = 0 OrElse
                String.Compare(fileExtension, ".wpl", StringComparison.OrdinalIgnoreCase) = 0 Then
            Using fileStream As Stream = OpenReadStream(url, FileOptions.SequentialScan)
                Return (New StaticPlaylist(fileStream, url.FolderPath)).GetFiles(System.Windows.Forms.SortOrder.None)
            End Using
        Else
            Dim playlistFileObjectId As String = playlistLocationCache(url)
            Dim playlistFilePropertyValues As PortableDeviceApiLib.IPortableDeviceValues
            Me.deviceContentProperties.GetValues(playlistFileObjectId, contentPlaylistPropertyKeys, playlistFilePropertyValues)
            Dim fileObjectIds As PortableDeviceApiLib.IPortableDevicePropVariantCollection
            playlistFilePropertyValues.GetIPortableDevicePropVariantCollectionValue(PortableDeviceKeys.WPD_OBJECT_REFERENCES, fileObjectIds)
            Dim fileObjectIdsCount As UInt32
            fileObjectIds.GetCount(fileObjectIdsCount)

            For i As Integer = 0 To CInt(fileObjectIdsCount) - 1
                Dim objectId As String = GetPropertyVariant(fileObjectIds, i).StringValue
                ' References that are not strings, or whose objects yield no file, are skipped
                ' rather than failing the whole playlist.
                If Not objectId Is Nothing Then
                    Dim file As MediaFile = GetFileFromObjectId(objectId)
                    If Not file Is Nothing Then files.Add(file)
                End If
            Next

            Return files
        End If
    End Function

    ''' <summary>
    ''' Builds the playlist description only; nothing is written to the device until UpdatePlaylist.
    ''' For example, name "Road" with an extension of ".m3u" gives "Road.m3u" inside path.
    ''' </summary>
    Public NotOverridable Overrides Function CreatePlaylist(ByVal path As FolderLocation, ByVal name As String) As PlaylistInfo
        Return New PlaylistInfo(BuildUrl(path, name & GetSyncToPlaylistExtension), PlaylistFormat.NativeDevice, False)
    End Function

    ''' <summary>
    ''' Writes a playlist to the device. A missing folder is created first. Otherwise any object
    ''' already holding the playlist's file name is deleted and its cache entry dropped. Errors in
    ''' that removal step are ignored. Then the configured format picks between streaming a text
    ''' playlist and creating a native playlist object.
    ''' </summary>
    Public NotOverridable Overrides Sub UpdatePlaylist(ByVal playlist As PlaylistInfo, ByVal files As IList(Of MediaFile))
        Dim folderObjectId As String = GetFolderObjectId(playlist.FolderPath)
        If folderObjectId Is Nothing Then
            folderObjectId = CreateFolderObject(playlist.FolderPath)
        Else
            Try
                playlistLocationCache.Remove(playlist.Url)
                Dim fileObjectId As String = GetFileObjectId(folderObjectId, playlist.Url.Filename) 'could potentially be a playlist
                If fileObjectId IsNot Nothing Then
                    DeleteObject(fileObjectId)
                    ' After a delete, polls up to 10 times at 100 ms, about one second in all,
                    ' until the old file is no longer listed, so the new object does not meet the
                    ' old name.
                    For i As Integer = 1 To 10
                        Threading.Thread.Sleep(100)
                        If Not FileExists(playlist.Url) Then Exit For
                    Next
                End If
            Catch : End Try
        End If

        Select Case SyncSettings.PlaylistFormat
            Case PlaylistFormat.M3u, PlaylistFormat.M3u8, PlaylistFormat.Wpl
                Using playlistData As New MemoryStream
                    If SyncSettings.PlaylistFormat = PlaylistFormat.Wpl Then ''wpl hack
                        ' The WPL document is built in memory first, because OpenWriteStream is
                        ' given the exact byte count before any data is written.
                        Using wplWriter As New XmlTextWriter(playlistData, Encoding.UTF8)
                            playlist.WriteWplPlaylist(wplWriter, files)
                            ' Flush before reading playlistData.Length, so the length used as the write
                            ' size counts all of the XML.
                            wplWriter.Flush()
                            Using wplFileStream As Stream = OpenWriteStream(playlist.Url, FileMode.Create, CInt(playlistData.Length))
                                ' GetBuffer can be longer than the data written, so only Length
                                ' bytes are sent.
                                wplFileStream.Write(playlistData.GetBuffer, 0, CInt(playlistData.Length))
                            End Using
                        End Using
                    Else
                        Dim relativePathResult As New StringBuilder(260)
                        For Each file As MediaFile In files
                            ' Strips the storage root but keeps its last character. For example,
                            ' if RootStoragePath.Location were "D:\Music\" (9 characters),
                            ' "D:\Music\Artist\a.mp3" becomes Substring(8), "\Artist\a.mp3".
                            Dim relativePath As String = file.Url.Location.Substring(SyncSettings.RootStoragePath.Location.Length - 1)
                            If SyncSettings.PlaylistRelativePath Then
                                ' Both paths are given the same dummy "A:\" prefix so
                                ' PathRelativePathTo sees two rooted paths on one drive. Attribute
                                ' 16 marks the source as a directory and 0 marks the target as a
                                ' file. If the call fails, the root-relative path from above is
                                ' kept.
                                If Win32.PathRelativePathTo(relativePathResult, "A:\" & playlist.Url.FolderPath(RootFolderPath), 16, "A:\" & file.Url(RootFolderPath), 0) Then
                                    relativePath = relativePathResult.ToString
                                End If
                            End If
                            ' Each entry is one UTF-8 line; GetBytes adds no byte order mark.
                            Dim b() As Byte = Encoding.UTF8.GetBytes(relativePath & Environment.NewLine)
                            playlistData.Write(b, 0, b.Length)
                        Next
                        Using m3uFileStream As Stream = OpenWriteStream(playlist.Url, FileMode.Create, CInt(playlistData.Length))
                            m3uFileStream.Write(playlistData.GetBuffer, 0, CInt(playlistData.Length))
                        End Using
                    End If
                End Using
                ' Pauses for 750 ms after the text playlist is written before the method returns.
                Threading.Thread.Sleep(750)
            Case Else
                ' Native playlist: a property-only object is created under the folder, with the
                ' playlist content type and format, and its entries are stored as object
                ' references.
                Dim playlistFilePropertyValues As PortableDeviceApiLib.IPortableDeviceValues = CType(New PortableDeviceTypesLib.PortableDeviceValuesClass, PortableDeviceApiLib.IPortableDeviceValues)
                playlistFilePropertyValues.SetStringValue(PortableDeviceKeys.WPD_OBJECT_PARENT_ID, folderObjectId)
                playlistFilePropertyValues.SetStringValue(PortableDeviceKeys.WPD_OBJECT_NAME, playlist.Url.FilenameWithoutExtension)
                playlistFilePropertyValues.SetStringValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, playlist.Url.Filename)
                playlistFilePropertyValues.SetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, PortableDeviceGuids.WPD_CONTENT_TYPE_PLAYLIST)
                playlistFilePropertyValues.SetGuidValue(PortableDeviceKeys.WPD_OBJECT_FORMAT, PortableDeviceGuids.WPD_OBJECT_FORMAT_PLAPLAYLIST)

                Dim fileObjectIds As PortableDeviceApiLib.IPortableDevicePropVariantCollection = CType(New PortableDeviceTypesLib.PortableDevicePropVariantCollectionClass, PortableDeviceApiLib.IPortableDevicePropVariantCollection)
                For Each file As MediaFile In files
                    Dim fileObjectId As String = GetFileObjectId(file.Url)
                    ' Files that cannot be resolved to a device object ID are left out of the
                    ' references.
                    If fileObjectId IsNot Nothing Then fileObjectIds.Add(GetPropertyVariantString(fileObjectId))
                Next
                playlistFilePropertyValues.SetIPortableDevicePropVariantCollectionValue(PortableDeviceKeys.WPD_OBJECT_REFERENCES, fileObjectIds)

                Dim playlistFileName As String
                deviceContent.CreateObjectWithPropertiesOnly(playlistFilePropertyValues, playlistFileName)
                ' Records the new object's ID under the playlist URL so GetPlaylistFiles and
                ' MovePlaylist can find it without enumerating.
                playlistLocationCache.Add(playlist.Url, playlistFileName)
        End Select
    End Sub

    ''' <summary>
    ''' Renames a playlist object by setting its name and original file name properties, so source
    ''' and destination must be in the same device folder. A different folder raises
    ''' NotSupportedException. Missing folders or a missing source object raise the matching
    ''' not-found exceptions.
    ''' </summary>
    Public NotOverridable Overrides Sub MovePlaylist(ByVal playlist As PlaylistInfo, ByVal toUrl As Url)
        Dim sourceFolderObjectId As String = GetFolderObjectId(playlist.Url.FolderPath)
        If sourceFolderObjectId Is Nothing Then Throw New DirectoryNotFoundException(playlist.Url.FolderPath)
        Dim fileObjectId As String = GetFileObjectId(sourceFolderObjectId, playlist.Url.Filename) 'could potentially be a playlist
        If fileObjectId Is Nothing Then Throw New FileNotFoundException(playlist.Url)
        Dim destinationFolderObjectId As String = GetFolderObjectId(toUrl.FolderPath)
        If destinationFolderObjectId Is Nothing Then Throw New DirectoryNotFoundException(toUrl.FolderPath)
        If sourceFolderObjectId <> destinationFolderObjectId Then Throw New NotSupportedException(playlist.Url)

        ' Any object already at the destination name is looked up before the rename, while the old
        ' name still identifies the source.
        Dim existingFileObjectId As String = GetFileObjectId(toUrl)

        Dim playlistFilePropertyValues As PortableDeviceApiLib.IPortableDeviceValues = CType(New PortableDeviceTypesLib.PortableDeviceValuesClass, PortableDeviceApiLib.IPortableDeviceValues)
        playlistFilePropertyValues.SetStringValue(PortableDeviceKeys.WPD_OBJECT_NAME, toUrl.FilenameWithoutExtension)
        playlistFilePropertyValues.SetStringValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, toUrl.Filename)

        Dim results As PortableDeviceApiLib.IPortableDeviceValues
        deviceContentProperties.SetValues(fileObjectId, playlistFilePropertyValues, results)

        Dim hr As Integer
        ' SetValues reports per-property results. A non-zero HRESULT for the file name means the
        ' rename failed, and it becomes the IOException's HResult.
        results.GetErrorValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, hr)
        If hr <> 0 Then Throw New IOException(String.Format("Error renaming file: {0} to: {1}", playlist.Url.ToString(), toUrl.ToString()), hr)

        ' Only after a successful rename is the object that held the destination name removed,
        ' unless it is the renamed object itself. Failures there are ignored.
        If existingFileObjectId IsNot Nothing AndAlso existingFileObjectId <> fileObjectId Then
            Try
                DeleteObject(existingFileObjectId)
            Catch : End Try
        End If
        Marshal.ReleaseComObject(results)

        ' The cache entry is removed under the old URL. playlist.Url is read again after Name
        ' changes, so the object ID is stored under the URL as it then stands.
        playlistLocationCache.Remove(playlist.Url)
        playlist.Name = toUrl.FilenameWithoutExtension
        If Not playlistLocationCache.ContainsKey(playlist.Url) Then playlistLocationCache.Add(playlist.Url, fileObjectId)
    End Sub

    ''' <summary>
    ''' The cache entry goes first so no stale object ID remains once the file is deleted.
    ''' </summary>
    Public NotOverridable Overrides Sub DeletePlaylist(ByVal playlist As PlaylistInfo)
        playlistLocationCache.Remove(playlist.Url)
        DeleteFile(playlist.Url, True)
    End Sub

    ''' <summary>
    ''' Checks by file name only: the file's name is placed in the given folder and tested there.
    ''' </summary>
    Public NotOverridable Overrides Function FileExists(ByVal path As FolderLocation, ByVal file As MediaFile) As Boolean
        Return FileExists(BuildUrl(path, file.Url.Filename))
    End Function

    ''' <summary>
    ''' True when an object in the URL's folder has an original file name equal to the URL's file
    ''' name, compared without case. An unknown folder, the end of the enumeration or any exception
    ''' gives False.
    ''' </summary>
    Public NotOverridable Overrides Function FileExists(ByVal url As Url) As Boolean
        Try
            Dim folderObjectId As String = GetFolderObjectId(url.FolderPath)
            If folderObjectId Is Nothing Then Return False

            Dim filename As String = url.Filename
            Dim fileObjectIdsEnumerator As PortableDeviceApiLib.IEnumPortableDeviceObjectIDs
            deviceContent.EnumObjects(0, folderObjectId, Nothing, fileObjectIdsEnumerator)
            Dim fileObjectId As String : Dim returnedCount As UInt32
            Do
                fileObjectIdsEnumerator.Next(1, fileObjectId, returnedCount)
                If returnedCount = 0 Then Return False

                Dim fileObjectIdPropertyValues As PortableDeviceApiLib.IPortableDeviceValues
                Me.deviceContentProperties.GetValues(fileObjectId, contentFilenamePropertyKeys, fileObjectIdPropertyValues)

                Dim existingFilename As String
                fileObjectIdPropertyValues.GetStringValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, existingFilename)
                If String.Compare(existingFilename, filename, StringComparison.OrdinalIgnoreCase) = 0 Then Exit Do
            Loop

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Device objects are always reported as writable.
    ''' </summary>
    Public NotOverridable Overrides Function IsFileWriteProtected(ByVal url As Url) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Matching a file by content is not available on this storage; every call throws.
    ''' </summary>
    Protected Overrides Function GetMatchingFile(ByVal file As MediaFile) As MediaFile
        Throw New NotSupportedException(file.Url)
    End Function

    ''' <summary>
    ''' Returns the file at a URL with the device's current properties. When the file is already in
    ''' LoadedCache, that instance is updated from the device values and returned; otherwise the
    ''' device values stand alone. A missing folder, object or property bag throws rather than
    ''' returning Nothing.
    ''' </summary>
    Public NotOverridable Overrides Function GetFile(ByVal url As Url) As MediaFile
        Dim file As MediaFile = Nothing
        If Not LoadedCache.TryGetValue(url, file) Then file = Nothing

        Dim folderObjectId As String = GetFolderObjectId(url.FolderPath)
        If folderObjectId Is Nothing Then Throw New DirectoryNotFoundException(url.FolderPath)
        Dim fileObjectId As String = GetFileObjectId(folderObjectId, url.Filename)
        If fileObjectId Is Nothing Then Throw New FileNotFoundException(url)
        Dim deviceFileProperties As MediaFile = GetFileFromPropertiesBag(fileObjectId)
        If deviceFileProperties Is Nothing Then Throw New FileNotFoundException(url)

        If file Is Nothing Then
            file = deviceFileProperties
        Else
            SynchroniseToDeviceFileProperties(file, deviceFileProperties)
        End If
        Return file
    End Function

#End Region

#Region "Private methods"
    ''' <summary>
    ''' Same merge as GetFile, but starting from an object ID, as found in playlist references. The
    ''' URL for the cache lookup comes from the device properties. Returns Nothing when the object
    ''' has no parent ID.
    ''' </summary>
    Private Function GetFileFromObjectId(ByVal objectId As String) As MediaFile
        Dim deviceFileProperties As MediaFile = GetFileFromPropertiesBag(objectId)
        If deviceFileProperties Is Nothing Then Return Nothing
        Dim file As MediaFile = Nothing
        If Not LoadedCache.TryGetValue(deviceFileProperties.Url, file) Then
            file = deviceFileProperties
        Else
            SynchroniseToDeviceFileProperties(file, deviceFileProperties)
        End If
        Return file
    End Function

    ''' <summary>
    ''' Resolves a full URL in two steps: the folder path to its object ID, then a name search in
    ''' that folder. Returns Nothing when either step fails.
    ''' </summary>
    Private Function GetFileObjectId(ByVal url As Url) As String
        Dim folderObjectId As String = GetFolderObjectId(url.FolderPath)
        If folderObjectId Is Nothing Then Return Nothing

        Return GetFileObjectId(folderObjectId, url.Filename)
    End Function

    ''' <summary>
    ''' Linear search of a folder's direct children for an original file name equal to filename,
    ''' compared without case. The device-busy error always propagates. An error fetching the next
    ''' object is rethrown by the inner handler and then absorbed by the outer one. Errors on single
    ''' objects skip them. Every case other than a match returns Nothing.
    ''' </summary>
    Private Function GetFileObjectId(ByVal folderObjectId As String, ByVal filename As String) As String
        Try
            Dim fileObjectIdsEnumerator As PortableDeviceApiLib.IEnumPortableDeviceObjectIDs
            deviceContent.EnumObjects(0, folderObjectId, Nothing, fileObjectIdsEnumerator)
            Dim fileObjectId As String : Dim returnedCount As UInt32
            Do
                Try
                    returnedCount = 0
                    fileObjectIdsEnumerator.Next(1, fileObjectId, returnedCount)
                    If returnedCount = 0 Then Exit Do
                    Dim fileObjectIdPropertyValues As PortableDeviceApiLib.IPortableDeviceValues
                    Me.deviceContentProperties.GetValues(fileObjectId, contentFilenamePropertyKeys, fileObjectIdPropertyValues)
                    Dim objectContent As Guid
                    fileObjectIdPropertyValues.GetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, objectContent)
                    Dim existingFilename As String
                    fileObjectIdPropertyValues.GetStringValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, existingFilename)
                    If String.Compare(existingFilename, filename, StringComparison.OrdinalIgnoreCase) = 0 Then Return fileObjectId
                Catch ex As COMException
                    If ex.ErrorCode = deviceBusyErrorCode OrElse returnedCount = 0 Then Throw
                End Try
            Loop
        Catch ex As COMException
            If ex.ErrorCode = deviceBusyErrorCode Then Throw
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the file property set for one object and builds its URL from the parent folder's path
    ''' plus the original file name. An object with no parent ID yields Nothing.
    ''' </summary>
    Private Function GetFileFromPropertiesBag(ByVal objectId As String) As MediaFile
        Dim propertyValues As PortableDeviceApiLib.IPortableDeviceValues
        Me.deviceContentProperties.GetValues(objectId, contentFilePropertyKeys, propertyValues)

        Dim folderId As String = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_OBJECT_PARENT_ID)
        If folderId Is Nothing Then Return Nothing
        Return GetFileFromPropertiesBag(BuildUrl(GetFolderPath(folderId), GetPropertyString(propertyValues, PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME)), propertyValues)
    End Function

    ''' <summary>
    ''' Maps WPD property values onto a new MediaFile. Properties absent from the bag come back from
    ''' the GetProperty helpers as whatever defaults they return. Optional tags are read only when
    ''' supportedFileProperties lists them.
    ''' </summary>
    Private Function GetFileFromPropertiesBag(ByVal url As Url, ByVal propertyValues As PortableDeviceApiLib.IPortableDeviceValues) As MediaFile
        Dim file As New MediaFile
        file.Url = url
        ' Device timestamps are treated as local time and converted to UTC, as is the last-played
        ' time below.
        file.DateModified = TimeZone.CurrentTimeZone.ToUniversalTime(GetPropertyDateTime(propertyValues, PortableDeviceKeys.WPD_OBJECT_DATE_MODIFIED))

        file.FileSizeInBytes = GetPropertyLong(propertyValues, PortableDeviceKeys.WPD_OBJECT_SIZE)
        file.SampleRate = GetPropertyInteger(propertyValues, PortableDeviceKeys.WPD_MEDIA_SAMPLE_RATE)

        Dim bitrateMode As Integer = GetPropertyInteger(propertyValues, PortableDeviceKeys.WPD_MEDIA_BITRATE_TYPE)
        ' Bitrate type 2 is the WPD variable-bitrate value; every other value is stored as
        ' constant bitrate. The device gives bits per second, so 320000 becomes 320 after integer
        ' division by 1000.
        If bitrateMode = 2 Then
            file.Bitrate = New Bitrate(BitrateType.Vbr, CShort(GetPropertyInteger(propertyValues, PortableDeviceKeys.WPD_AUDIO_BITRATE) \ 1000))
        Else
            file.Bitrate = New Bitrate(BitrateType.Cbr, CShort(GetPropertyInteger(propertyValues, PortableDeviceKeys.WPD_AUDIO_BITRATE) \ 1000))
        End If
        file.ChannelCount = CInt(GetPropertySingle(propertyValues, PortableDeviceKeys.WPD_AUDIO_CHANNEL_COUNT))
        file.Duration = CInt(GetPropertyLong(propertyValues, PortableDeviceKeys.WPD_MEDIA_DURATION))

        file(TagCode.Title) = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_OBJECT_NAME)
        file(TagCode.Artist) = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_MEDIA_ARTIST)
        file(TagCode.AlbumArtist) = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_MEDIA_ALBUM_ARTIST)

        file(TagCode.Album) = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_MUSIC_ALBUM)

        Dim track As String = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_MUSIC_TRACK)
        ' A track number of "0" is treated as no track number.
        If track = "0" Then file(TagCode.TrackNo) = "" Else file(TagCode.TrackNo) = track

        Dim dateTaken As DateTime = GetPropertyDateTime(propertyValues, PortableDeviceKeys.WPD_MEDIA_RELEASE_DATE)
        ' Nothing here is the default DateTime, meaning no release date. A date on the first day
        ' of its year is shown as the year alone, so 1 January 2005 becomes "2005". Other dates
        ' use the configured date format.
        If dateTaken = Nothing Then file(TagCode.Year) = "" Else If dateTaken.DayOfYear = 1 Then file(TagCode.Year) = dateTaken.Year.ToString Else file(TagCode.Year) = dateTaken.Date.ToString(Settings.EnvironmentSettings.DateFormat)

        file(TagCode.Genre) = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_MEDIA_GENRE)

        If supportedFileProperties.Contains(TagCode.Composer) Then
            file(TagCode.Composer) = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_MEDIA_COMPOSER)
        End If
        If supportedFileProperties.Contains(TagCode.Grouping) Then
            file(TagCode.Grouping) = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_MEDIA_DESCRIPTION)
        End If
        If supportedFileProperties.Contains(TagCode.Comment) Then
            file(TagCode.Comment) = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_MEDIA_SUB_DESCRIPTION)
        End If
        If supportedFileProperties.Contains(TagCode.Mood) Then
            file(TagCode.Mood) = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_MUSIC_MOOD)
        End If
        If supportedFileProperties.Contains(TagCode.Lyrics) Then
            file(TagCode.Lyrics) = GetPropertyString(propertyValues, PortableDeviceKeys.WPD_MUSIC_LYRICS)
        End If

        Dim rating As Integer = 0
        If supportedFileProperties.Contains(TagCode.Rating) Then
            ' Uses the effective rating first and falls back to the star rating scaled by 20. For
            ' example, 3 stars gives 60.
            rating = GetPropertyInteger(propertyValues, PortableDeviceKeys.WPD_MEDIA_USER_EFFECTIVE_RATING)
            If rating = 0 Then rating = GetPropertyInteger(propertyValues, PortableDeviceKeys.WPD_MEDIA_STAR_RATING) * 20
        End If

        If rating = 0 Then
            rating = -1
        Else
            ' Folds the 1 to 100 value into five-star steps. For example, 60 falls in 50 to 74 and
            ' gives 60, and 99 gives 100. Values above 100 give -1.
            Select Case rating
                Case 1 To 24 : file.Rating = 20
                Case 25 To 49 : file.Rating = 40
                Case 50 To 74 : file.Rating = 60
                Case 75 To 98 : file.Rating = 80
                Case 99 To 100 : file.Rating = 100
                Case Else : file.Rating = -1
            End Select
        End If

        Dim playCount As Integer = GetPropertyInteger(propertyValues, PortableDeviceKeys.WPD_MEDIA_USE_COUNT)
        ' Counts outside 0 to 65535 do not fit the unsigned 16-bit field and are stored as 0; skip
        ' count below follows the same rule.
        If playCount < 0 OrElse playCount > 65535 Then
            file.PlayCount = 0
        Else
            file.PlayCount = CUShort(playCount)
        End If
        file.DateLastPlayed = TimeZone.CurrentTimeZone.ToUniversalTime(GetPropertyDateTime(propertyValues, PortableDeviceKeys.WPD_MEDIA_LAST_ACCESSED_TIME))
        Dim skipCount As Integer = GetPropertyInteger(propertyValues, PortableDeviceKeys.WPD_MEDIA_SKIP_COUNT)
        If skipCount < 0 OrElse skipCount > 65535 Then
            file.SkipCount = 0
        Else
            file.SkipCount = CUShort(skipCount)
        End If

        ' Artwork is tied to the file's URL and is not read from the property bag here.
        file.Artwork = New ArtworkCollection(url)

        Return file
    End Function

    ''' <summary>
    ''' Merges device values into a cached file. ByRef is needed because a podcast file is replaced
    ''' by a new PodcastEpisode copy, and the caller must receive that new instance. A play count of
    ''' 0 marks the episode unplayed, and its Guid is set to its URL.
    ''' </summary>
    Private Sub SynchroniseToDeviceFileProperties(ByRef file As MediaFile, ByVal deviceFileProperties As MediaFile)
        If deviceFileProperties IsNot Nothing Then file.Synchronise(deviceFileProperties, False, False, False)
        If file.IsPodcast Then
            Dim episode As New PodcastEpisode
            file.CopyTo(episode)
            If file.PlayCount = 0 Then episode.HasBeenPlayed = False
            episode.Guid = episode.Url
            file = episode
        End If
    End Sub

#End Region

End Class
End Namespace
