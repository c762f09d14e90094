' Implements file lookup, artwork reading and writing, and copying and moving for a storage
' backend that reaches a Windows Portable Devices (WPD) device through the deviceContent and
' deviceContentProperties COM interfaces. A file is found by listing the child objects of its
' folder and comparing each object's original file name with the URL's file name. Artwork lives on
' the device in one of three forms: a folder.jpg file, a standalone image object, or an album
' object whose references list the tracks and whose album-art resource holds the picture. CopyFile
' and MoveFile first settle the file's new URL, then call RelinkOrganisedArtwork, which reads that
' URL to locate the device objects, and only then refresh LoadedCache. Streams, resource sets and
' result bags taken from COM calls are released with Marshal.ReleaseComObject once they are used.
Imports MusicBee.Api

Namespace Media
    Partial Friend Class WindowsPortableDevice
        Inherits Storage

        ''' <summary>
        ''' Treats the URL's file name as a device album object id and turns the album's
        ''' WPD_OBJECT_REFERENCES list into track URLs, keeping the device's reference order. A
        ''' reference whose string value is Nothing, or whose object GetFileFromPropertiesBag cannot
        ''' resolve to a MediaFile, is skipped, so an album with three references of which one is
        ''' stale yields two URLs.
        ''' </summary>
        Public NotOverridable Overrides Function GetFileArtworkReferences(pictureUrl As Url) As List(Of Url)
            Dim result As New List(Of Url)
            Dim albumObjectId As String = pictureUrl.Filename
            Dim albumProperties As PortableDeviceApiLib.IPortableDeviceValues
            deviceContentProperties.GetValues(albumObjectId, contentPlaylistPropertyKeys, albumProperties)
            Dim referencesValue As PortableDeviceApiLib.IPortableDevicePropVariantCollection
            Dim refCount As UInteger
            albumProperties.GetIPortableDevicePropVariantCollectionValue(PortableDeviceKeys.WPD_OBJECT_REFERENCES, referencesValue)
            referencesValue.GetCount(refCount)
            ' refCount is unsigned, so it is converted to Integer for the loop bound; with a count
            ' of zero the range 0 To -1 runs no iterations and an empty list comes back.
            For index As Integer = 0 To CInt(refCount) - 1
                Dim objectId As String = GetPropertyVariant(referencesValue, index).StringValue
                If objectId IsNot Nothing Then
                    Dim referencedFile As MediaFile = GetFileFromPropertiesBag(objectId)
                    If referencedFile IsNot Nothing Then
                        result.Add(referencedFile.Url)
                    End If
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Has no device-specific handling and hands the URL straight to File.GetFileArtwork.
        ''' </summary>
        Public NotOverridable Overrides Function GetFileArtwork(url As Url) As List(Of Picture)
            Return File.GetFileArtwork(url)
        End Function

        ''' <summary>
        ''' Two sources are possible: a URL whose file name is folder.jpg is read as a normal file
        ''' through OpenReadStream, and any other file name is taken as an object id whose
        ''' WPD_RESOURCE_ALBUM_ART resource is read. LinkFileToOrganisedArtwork calls this with an
        ''' album object id to compare stored album art against new data.
        ''' </summary>
        Public NotOverridable Overrides Function GetPicture(url As Url) As BufferedData
            ' The upper bound &HFFFF gives a 65536-byte buffer, the same 64 KiB chunk size that
            ' ExecuteWpdFileCopy uses.
            Dim buffer(&HFFFF) As Byte
            Dim resources As PortableDeviceApiLib.IPortableDeviceResources
            ' The resource interface is taken before the Try so that the Finally below can release
            ' it on every path, including the early Return.
            deviceContent.Transfer(resources)
            Try
                Using pictureData As New IO.MemoryStream
                    Dim objectId As String = url.Filename
                    Dim count As Integer
                    If String.Compare(objectId, "folder.jpg", StringComparison.OrdinalIgnoreCase) = 0 Then
                        Using reader As IO.Stream = OpenReadStream(url, IO.FileOptions.SequentialScan)
                            Do
                                count = reader.Read(buffer, 0, buffer.Length)
                                If count = 0 Then Exit Do
                                pictureData.Write(buffer, 0, count)
                            Loop
                        End Using
                    Else
                        Dim resourceStream As PortableDeviceApiLib.IStream
                        resources.GetStream(objectId, PortableDeviceKeys.WPD_RESOURCE_ALBUM_ART, 0, 0, resourceStream)
                        Try
                            Do
                                Dim bytesRead As UInt32
                                ' RemoteRead receives the first array element together with the
                                ' buffer length as its byte count, so each call fills up to 65536
                                ' bytes from the start of the buffer; a zero byte count ends the
                                ' loop.
                                resourceStream.RemoteRead(buffer(0), CUInt(buffer.Length), bytesRead)
                                If bytesRead = 0 Then Exit Do
                                pictureData.Write(buffer, 0, CInt(bytesRead))
                            Loop
                        Finally
                            ' Released whether reading succeeds or throws. If reading throws, the
                            ' catch below swallows the error and the method returns Nothing.
                            Runtime.InteropServices.Marshal.ReleaseComObject(resourceStream)
                        End Try
                    End If
                    ' The result is built from the in-memory stream while it is still inside the
                    ' Using block.
                    Return New BufferedData(pictureData)
                End Using
            Catch
            Finally
                Runtime.InteropServices.Marshal.ReleaseComObject(resources)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Exists stays False when the folder object cannot be resolved or when the folder has no
        ''' child whose original file name matches. The match ignores case, so "Track.MP3" is found
        ''' for a URL ending in "track.mp3".
        ''' </summary>
        Public NotOverridable Overrides Function GetFileInfo(url As Url) As FileInfo
            Dim objectsRead As UInt32
            Dim info As New FileInfo
            info.Exists = False
            Dim folderObjectId As String = GetFolderObjectId(url.FolderPath)
            If folderObjectId IsNot Nothing Then
                Dim filename As String = url.Filename
                Dim objects As PortableDeviceApiLib.IEnumPortableDeviceObjectIDs
                deviceContent.EnumObjects(0, folderObjectId, Nothing, objects)
                Dim objectId As String
                Dim contentType As Guid
                Dim objectFilename As String
                Dim objectProperties As PortableDeviceApiLib.IPortableDeviceValues
                Do
                    ' Objects are fetched one at a time. The loop condition tests the file name
                    ' read on the previous pass, so the loop stops on the first object that
                    ' matches, leaving objectProperties holding that object's values.
                    objects.Next(1, objectId, objectsRead)
                    ' A read count of zero means the folder has run out of children with no match,
                    ' and the method returns the not-found result.
                    If objectsRead = 0 Then Return info
                    deviceContentProperties.GetValues(objectId, contentFilenamePropertyKeys, objectProperties)
                    objectProperties.GetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, contentType)
                    objectProperties.GetStringValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, objectFilename)
                Loop While String.Compare(objectFilename, filename, StringComparison.OrdinalIgnoreCase) <> 0
                info.Exists = True
                info.Length = GetPropertyLong(objectProperties, PortableDeviceKeys.WPD_OBJECT_SIZE)
                ' The device dates are converted from local time to UTC with the machine's current
                ' time zone. LinkFileToOrganisedArtwork writes device dates from Date.Now, which
                ' is local time.
                info.DateCreated = TimeZone.CurrentTimeZone.ToUniversalTime(GetPropertyDateTime(objectProperties, PortableDeviceKeys.WPD_OBJECT_DATE_CREATED))
                info.DateModified = TimeZone.CurrentTimeZone.ToUniversalTime(GetPropertyDateTime(objectProperties, PortableDeviceKeys.WPD_OBJECT_DATE_MODIFIED))
                Return info
            End If
            Return info
        End Function

        ''' <summary>
        ''' Calls the full GetFileInfo lookup, so a missing file yields whatever DateModified a new
        ''' FileInfo starts with.
        ''' </summary>
        Public NotOverridable Overrides Function GetFileModificationDate(url As Url) As Date
            Return GetFileInfo(url).DateModified
        End Function

        ''' <summary>
        ''' A move inside one folder is done by renaming the device object. A move to another folder
        ''' needs IsFileMoveSupported and an existing target folder, and then also reruns artwork
        ''' linking. Both paths end by replacing the old URL's cache entry with the updated file.
        ''' </summary>
        Public NotOverridable Overrides Sub MoveFile(file As MediaFile, toUrl As Url)
            Dim fromUrl As Url = file.Url
            Dim fromFolderObjectId As String = GetFolderObjectId(fromUrl.FolderPath)
            ' A missing source folder short-circuits to Nothing, and both that case and a missing
            ' file end in FileNotFoundException.
            Dim fromFileObjectId As String = If(fromFolderObjectId Is Nothing, Nothing, GetFileObjectId(fromFolderObjectId, fromUrl.Filename))
            If fromFileObjectId Is Nothing Then Throw New IO.FileNotFoundException(fromUrl)
            If toUrl.FolderPath = fromUrl.FolderPath Then
                ' The file move just changes the filename without relocation.
                Dim properties As PortableDeviceApiLib.IPortableDeviceValues = New PortableDeviceTypesLib.PortableDeviceValuesClass
                ' The rename is done by setting only WPD_OBJECT_ORIGINAL_FILE_NAME, the same
                ' property GetFileInfo and GetFileObjectId lookups compare against.
                properties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, toUrl.Filename)
                Dim results As PortableDeviceApiLib.IPortableDeviceValues
                deviceContentProperties.SetValues(fromFileObjectId, properties, results)
                ' The result bag returned by SetValues is released right away. Only the COM call's
                ' own errors surface here.
                Runtime.InteropServices.Marshal.ReleaseComObject(results)
                file.Url = toUrl
            Else
                ' File move is being relocated. Is this supported?
                If Not IsFileMoveSupported Then Throw New NotSupportedException
                Dim toFolderObjectId As String = GetFolderObjectId(toUrl.FolderPath)
                If toFolderObjectId Is Nothing Then Throw New IO.DirectoryNotFoundException(toUrl.FolderPath)
                ' All three sets use ordinal comparison on object ids, so several pictures that
                ' flag the same folder add that folder's id only once.
                Dim folderJpgOldFiles As New HashSet(Of String)(StringComparer.Ordinal)
                Dim folderJpgNewFiles As New HashSet(Of String)(StringComparer.Ordinal)
                Dim refJpgNewFiles As New HashSet(Of String)(StringComparer.Ordinal)
                For Each picInfo In file.Artwork
                    ' Both flags record the source folder's id, not the destination's, so that
                    ' CleanupRemainingArtwork can deal with artwork left behind in the folder the
                    ' file leaves.
                    If (picInfo.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then folderJpgOldFiles.Add(fromFolderObjectId)
                    If (picInfo.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then folderJpgNewFiles.Add(fromFolderObjectId)
                Next
                Dim objectsToMove As PortableDeviceApiLib.IPortableDevicePropVariantCollection = New PortableDeviceTypesLib.PortableDevicePropVariantCollectionClass
                ' The source file's object id is kept because the device object keeps its id
                ' through Move; it is passed to the cleanup as the reference to look for.
                refJpgNewFiles.Add(fromFileObjectId)
                ' Move takes a collection of object ids, so the single file id is wrapped in a
                ' one-element collection.
                objectsToMove.Add(GetPropertyVariantString(fromFileObjectId))
                Dim ignore As PortableDeviceApiLib.IPortableDevicePropVariantCollection
                deviceContent.Move(objectsToMove, toFolderObjectId, ignore)
                ' The URL must be updated before RelinkOrganisedArtwork, which reads file.Url to
                ' find the destination folder and the file's object there.
                file.Url = toUrl
                RelinkOrganisedArtwork(file)
                CleanupRemainingArtwork(folderJpgOldFiles, folderJpgNewFiles, refJpgNewFiles, ignore)
                Runtime.InteropServices.Marshal.ReleaseComObject(ignore)
            End If
            ' The entry under the old URL is removed before the file is stored again under its new
            ' URL, so the cache never holds the file under both paths.
            LoadedCache.RemoveFromCache(fromUrl)
            LoadedCache.UpdateCache(file)
        End Sub

        ''' <summary>
        ''' Lists only the direct children of the folder whose content type is
        ''' WPD_CONTENT_TYPE_AUDIO_ALBUM. Any other objects are passed over, and an empty folder
        ''' gives an empty list.
        ''' </summary>
        Private Function GetAlbumObjects(folderObjectId As String) As List(Of String)
            Dim result As New List(Of String)
            Dim enumerator As PortableDeviceApiLib.IEnumPortableDeviceObjectIDs
            deviceContent.EnumObjects(0, folderObjectId, Nothing, enumerator)
            Dim objectsRead As UInt32
            Do
                Dim objectId As String
                enumerator.Next(1, objectId, objectsRead)
                If objectsRead = 0 Then Exit Do

                Dim values As PortableDeviceApiLib.IPortableDeviceValues
                deviceContentProperties.GetValues(objectId, contentAlbumPropertyKeys, values)
                Dim contentType As Guid
                values.GetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, contentType)
                If contentType = PortableDeviceGuids.WPD_CONTENT_TYPE_AUDIO_ALBUM Then result.Add(objectId)
            Loop While True
            Return result
        End Function

        ''' <summary>
        ''' Only two directions are handled: into a WPD device from any storage, or from a WPD
        ''' device to mass storage. Any other pairing throws InvalidOperationException. The returned
        ''' file is a clone carrying the target URL.
        ''' </summary>
        Public NotOverridable Overrides Function CopyFile(file As MediaFile, toUrl As Url, preservePlayCounters As Boolean, Optional pictures As List(Of Picture) = Nothing) As MediaFile
            Dim newFile As MediaFile = file.CloneAs(toUrl, preservePlayCounters)
            Dim toStorage As Storage = StorageManager.GetStorage(toUrl)
            If toStorage.PortableDeviceType = PortableDeviceType.WindowsPortableDevice Then
                ' Media file is being copied to the device.
                Dim existingObjectId As String = GetFileObjectId(toUrl)
                ' An object already at the target is deleted first so that the copy replaces it.
                ' Delete errors are swallowed and the copy goes ahead regardless.
                If existingObjectId IsNot Nothing Then
                    Try
                        DeleteObject(existingObjectId)
                    Catch
                    End Try
                End If
                Dim fromStorage As Storage = file.Storage
                ' The size is read from the source storage because the new device object cannot be
                ' queried until it has been written.
                newFile.FileSizeInBytes = fromStorage.GetFileInfo(file.Url).Length
                If fromStorage.IsMassStorageDevice Then
                    ' Device(Mass Storage) -> Device(WPD).
                    ExecuteWpdFileCopy(file, newFile)
                Else
                    ' Sources that are not mass storage are first copied by their own storage into
                    ' a local temp file with the same extension, and the device stream is then
                    ' filled from that temp file.
                    Dim sourceTempUrl As Url = FileLocation.GetTempUrl(file.Url.FilenameExtension)
                    Try
                        Dim sourceTempFile As MediaFile = newFile.CloneAs(sourceTempUrl, preservePlayCounters)
                        file.Storage.CopyFile(file, sourceTempUrl, preservePlayCounters)
                        ExecuteWpdFileCopy(sourceTempFile, newFile)
                    Finally
                        ' The temp file is deleted in the Finally, whether the copy succeeds or
                        ' throws.
                        StorageManager.DeleteFile(sourceTempUrl, True, True)
                    End Try
                End If
                ' The wait is 750 ms, and the note below gives the reason.
                Threading.Thread.Sleep(750)

                ' Note: After the file creation process, some WPD implementations can launch an update scan
                ' process of the file; or we are awaiting for the WPD process to be launched. When these
                ' situations happens, attempt to access the file may fail since it is used by other process
                ' in the system. To avoid this situation, wait a little bit before analizing pictures and
                ' loading cache data about the file to avoid this situation.
                If pictures Is Nothing Then pictures = file.GetPictures
                ' Pictures are taken from the source file unless the caller passed them in, and
                ' they are linked against the new device file.
                RelinkOrganisedArtwork(newFile, pictures)
                LoadedCache.UpdateCache(newFile)
                Return newFile
            ElseIf file.Storage.PortableDeviceType = PortableDeviceType.WindowsPortableDevice AndAlso toStorage.IsMassStorageDevice Then
                ' Device(Mass Storage) <- Device(WPD).
                ExecuteWpdFileCopy(file, newFile)
                ' Size and modification date are read back from the target storage after the
                ' stream copy, not copied from the source.
                Dim targetInfo As FileInfo = newFile.Storage.GetFileInfo(toUrl)
                newFile.FileSizeInBytes = targetInfo.Length
                newFile.DateModified = targetInfo.DateModified
                Return newFile
            Else
                Throw New InvalidOperationException
            End If
        End Function

        ''' <summary>
        ''' Streams the source into the destination in 64 KiB chunks. For example, a 150000-byte
        ''' file is read as 65536, 65536 and 18928 bytes, and the fourth read returns 0, which ends
        ''' the loop.
        ''' </summary>
        Private Sub ExecuteWpdFileCopy(fromFile As MediaFile, toFile As MediaFile)
            Using sourceStream As IO.Stream = fromFile.Storage.OpenReadStream(fromFile.Url, IO.FileOptions.SequentialScan)
                Using destinationStream As IO.Stream = toFile.Storage.OpenWriteStream(toFile, IO.FileMode.Create, toFile.Storage.RecommendedWriteBufferSize)
                    Dim sourceStreamLength As Long = sourceStream.Length
                    ' When the destination can seek, it is sized to the source length before
                    ' writing, so its final length is known from the start.
                    If destinationStream.CanSeek Then destinationStream.SetLength(sourceStreamLength)
                    Dim buffer(&HFFFF) As Byte
                    Do
                        ' &H10000 is 65536, exactly the buffer's length.
                        Dim count As Integer = sourceStream.Read(buffer, 0, &H10000)
                        If count = 0 Then Exit Do
                        destinationStream.Write(buffer, 0, count)
                    Loop While True
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The gate checks the file's own Artwork flags, while the work below acts on each
        ''' picture's flags. If linking a picture fails, its flag is cleared so that the picture no
        ''' longer claims a link that does not exist.
        ''' </summary>
        Private Sub RelinkOrganisedArtwork(file As MediaFile, Optional pictures As List(Of Picture) = Nothing)
            ' Only proceed if there is organized, folder.jpg or file reference linked artwork.
            Dim hasWpdArtInFs As Boolean = False
            For Each picInfo In file.Artwork
                If (picInfo.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb OrElse
                    (picInfo.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
                    hasWpdArtInFs = True
                    Exit For
                End If
            Next
            ' A file with no folder.jpg or organised-copy artwork leaves the device untouched.
            If Not hasWpdArtInFs Then Return
            ' Check for other missing external artwork.
            If pictures Is Nothing Then pictures = file.GetPictures
            For Each albumPicture In pictures

                ' Link to organised copy.
                If (albumPicture.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
                    Try
                        ' The object ids are looked up from file.Url, so the caller must already
                        ' have set the URL to the file's final location.
                        Dim fromFolderObjectId As String = GetFolderObjectId(file.Url.FolderPath)
                        If fromFolderObjectId IsNot Nothing Then
                            Dim fromFileObjectId As String = GetFileObjectId(fromFolderObjectId, file.Url.Filename)
                            If fromFileObjectId IsNot Nothing Then
                                ' Linking happens only when both the folder and the file objects
                                ' can be found on the device; otherwise the picture's properties
                                ' are left as they were.
                                albumPicture.Properties.LinkedFileUrl = LinkFileToOrganisedArtwork(fromFolderObjectId, fromFileObjectId, file, albumPicture)
                            End If
                        End If
                    Catch
                        ' On any failure the link is cleared and the LinkToOrganisedCopy bit alone
                        ' is masked off, leaving the other location flags intact.
                        albumPicture.Properties.LinkedFileUrl = Url.Empty
                        albumPicture.Properties.Locations = albumPicture.Properties.Locations And Not PictureLocations.LinkToOrganisedCopy
                    End Try
                End If

                ' Save to folder.jpg file.
                If (albumPicture.Properties.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then
                    Try
                        LinkFileToFolderJpg(file.Url.FolderPath, albumPicture)
                    Catch
                        ' A folder.jpg write that fails clears only the FolderThumb bit for this
                        ' picture.
                        albumPicture.Properties.Locations = albumPicture.Properties.Locations And Not PictureLocations.FolderThumb
                    End Try
                End If

            Next
        End Sub

        ''' <summary>
        ''' Re-encodes the picture as JPEG at SyncSettings.ArtworkSize and overwrites folder.jpg in
        ''' the given folder, because FileMode.Create replaces any existing file.
        ''' </summary>
        Private Sub LinkFileToFolderJpg(folderPath As FolderLocation, albumPicture As Picture)
            Dim jpegImageData As BufferedData = ImagingHelper.GetImageData(albumPicture.Data, Imaging.ImageFormat.Jpeg, SyncSettings.ArtworkSize)
            Try
            Finally
                ' The write buffer size passed in is the encoded image's length, so the whole
                ' image goes out in one Write.
                Using writer As IO.Stream = OpenWriteStream(BuildUrl(folderPath, "folder.jpg"), IO.FileMode.Create, jpegImageData.Length)
                    writer.Write(jpegImageData.Value, 0, jpegImageData.Length)
                End Using
            End Try
            ' When the device upload a file, sometimes a database refresh process is executed in the background
            ' and this process must be awaited before linking the file to avoid errors.
            Threading.Thread.Sleep(500)
        End Sub

        ''' <summary>
        ''' Two modes exist. Without album support the artwork becomes a standalone image named
        ''' after the naming rule, and any existing image with that name is replaced. With album
        ''' support the artwork becomes an .alb album object that holds the picture as its album-art
        ''' resource and lists the track among its references. The returned URL is the root folder
        ''' combined with the album object id.
        ''' </summary>
        Private Function LinkFileToOrganisedArtwork(folderObjectId As String, fileObjectId As String, file As MediaFile, albumPicture As Picture) As Url
            Dim linkedUrl As Url
            ' Build the linked picture name.
            Dim fileNameNoExt As String = SyncSettings.ArtworkNamingRules.GetFormatedValue(file)
            ' A naming rule that already ends in .jpg or .png has those four characters removed,
            ' so "Artist - Album.png" becomes "Artist - Album". An empty result falls back to
            ' "Cover".
            If fileNameNoExt.EndsWith(".jpg", StringComparison.OrdinalIgnoreCase) OrElse
                fileNameNoExt.EndsWith(".png", StringComparison.OrdinalIgnoreCase) Then fileNameNoExt = fileNameNoExt.Substring(0, fileNameNoExt.Length - 4)
            If fileNameNoExt.Length = 0 Then fileNameNoExt = "Cover"
            ' Create the linked image object.
            Dim newObjectCreated As Boolean = False
            Dim newArtworkData As BufferedData
            Dim newArtworkFormat As Guid
            Dim newArtworkSize As Size
            ' Fills the encoded bytes, their WPD format GUID and their pixel size, all used below
            ' for either the image object or the album resource.
            GetAlbumPictureData(albumPicture, newArtworkData, newArtworkFormat, newArtworkSize)
            ' In simple artwork mode shared by organized or unorganized files, delete the old image file if exists.
            ' Otherwise, link the picture object to the album defined by the file.
            If Not isAlbumsSupported Then
                ' Delete the image if exists.
                Dim newObjectName As String = FileLocation.GetLocalFilename(fileNameNoExt & ".jpg")
                Dim oldObjectId As String = Nothing
                Dim results As PortableDeviceApiLib.IEnumPortableDeviceObjectIDs
                ' The folder's children are scanned for an image-type object whose original file
                ' name equals the built .jpg name, and the scan stops at the first match.
                deviceContent.EnumObjects(0, folderObjectId, Nothing, results)
                Dim objectsRead As UInt32
                Dim objectId As String
                Dim objectProperties As PortableDeviceApiLib.IPortableDeviceValues
                Dim objectContentType As Guid
                Do
                    results.Next(1, objectId, objectsRead)
                    If objectsRead = 0 Then Exit Do
                    deviceContentProperties.GetValues(objectId, contentFilenamePropertyKeys, objectProperties)
                    objectProperties.GetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, objectContentType)
                    If objectContentType = PortableDeviceGuids.WPD_CONTENT_TYPE_IMAGE AndAlso
                        GetPropertyString(objectProperties, PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME) = newObjectName Then
                        oldObjectId = objectId
                        Exit Do
                    End If
                Loop
                If oldObjectId IsNot Nothing Then
                    newObjectCreated = True
                    ' The old image is deleted before the new one is created, so the folder never
                    ' holds two images with the same name.
                    DeleteObject(oldObjectId)
                End If
                ' Create an exif .jpg image.
                If newArtworkData.HasValue Then
                    Dim newJpgProperties As PortableDeviceApiLib.IPortableDeviceValues = New PortableDeviceTypesLib.PortableDeviceValuesClass
                    newJpgProperties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_PARENT_ID, folderObjectId)
                    newJpgProperties.SetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, PortableDeviceGuids.WPD_CONTENT_TYPE_IMAGE)
                    newJpgProperties.SetGuidValue(PortableDeviceKeys.WPD_OBJECT_FORMAT, PortableDeviceGuids.WPD_OBJECT_FORMAT_EXIF)
                    newJpgProperties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, newObjectName)
                    SetPropertyDateTime(newJpgProperties, PortableDeviceKeys.WPD_OBJECT_DATE_CREATED, Date.Now)
                    SetPropertyDateTime(newJpgProperties, PortableDeviceKeys.WPD_OBJECT_DATE_MODIFIED, Date.Now)
                    ' The format is set again here from the picture data, after the EXIF value set
                    ' above.
                    newJpgProperties.SetGuidValue(PortableDeviceKeys.WPD_OBJECT_FORMAT, newArtworkFormat)
                    newJpgProperties.SetUnsignedIntegerValue(PortableDeviceKeys.WPD_MEDIA_WIDTH, CUInt(newArtworkSize.Width))
                    newJpgProperties.SetUnsignedIntegerValue(PortableDeviceKeys.WPD_MEDIA_HEIGHT, CUInt(newArtworkSize.Height))
                    newJpgProperties.SetUnsignedLargeIntegerValue(PortableDeviceKeys.WPD_OBJECT_SIZE, CULng(newArtworkData.Length))
                    Dim newBufferStream As PortableDeviceApiLib.IStream
                    Dim ccOptimalTransferSizeBytes As UInt32
                    Dim notUsed As String
                    ' The object is created from its property bag, and the returned stream
                    ' receives the image bytes. The bytes are stored only after Commit.
                    deviceContent.CreateObjectWithPropertiesAndData(newJpgProperties, newBufferStream, ccOptimalTransferSizeBytes, notUsed)
                    Try
                        Dim writePtr As UInt32
                        ' The whole image is written in one RemoteWrite starting at the first byte
                        ' of the buffer.
                        newBufferStream.RemoteWrite(newArtworkData.Value(0), CUInt(newArtworkData.Length), writePtr)
                        newBufferStream.Commit(0)
                        newObjectCreated = True
                    Finally
                        Runtime.InteropServices.Marshal.ReleaseComObject(newBufferStream)
                    End Try
                End If
            Else
                Dim newObjectName As String = FileLocation.GetLocalFilename(fileNameNoExt & ".alb")
                Dim destinationAlbumObjectId As String = Nothing
                Dim sourceAlbums As New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)
                ' Each album in the folder is checked once: its name is compared with the target
                ' .alb name, and its current reference list is saved so that references can be
                ' adjusted after the picture is stored.
                For Each albumObjectId In GetAlbumObjects(folderObjectId)
                    ' Retrieve the destination album object id if exists.
                    Dim albumProperties As PortableDeviceApiLib.IPortableDeviceValues
                    deviceContentProperties.GetValues(albumObjectId, contentAlbumPropertyKeys, albumProperties)
                    If GetPropertyString(albumProperties, PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME) = newObjectName Then
                        destinationAlbumObjectId = albumObjectId
                    End If
                    ' Retrieve the linked files for each album to update the album linkings process later.
                    deviceContentProperties.GetValues(albumObjectId, contentAlbumPropertyKeys, albumProperties)
                    Dim referencesValue As PortableDeviceApiLib.IPortableDevicePropVariantCollection
                    albumProperties.GetIPortableDevicePropVariantCollectionValue(PortableDeviceKeys.WPD_OBJECT_REFERENCES, referencesValue)
                    Dim refCount As UInteger
                    referencesValue.GetCount(refCount)
                    Dim referenceCount As Integer = CInt(refCount)
                    Dim refList As New List(Of String)(referenceCount)
                    For i As Integer = 0 To referenceCount - 1
                        refList.Add(GetPropertyVariant(referencesValue, i).StringValue)
                    Next
                    ' The dictionary is keyed by album object id with ordinal comparison, the same
                    ' comparison used to match the destination album id below.
                    sourceAlbums.Add(albumObjectId, refList)
                Next
                ' If the album does not exists, create it.
                If destinationAlbumObjectId Is Nothing Then
                    Dim albumFileList As PortableDeviceApiLib.IPortableDevicePropVariantCollection = New PortableDeviceTypesLib.PortableDevicePropVariantCollectionClass
                    albumFileList.Add(GetPropertyVariantString(fileObjectId))
                    newObjectCreated = True
                    destinationAlbumObjectId = CreateAlbum(folderObjectId, fileNameNoExt, newObjectName, albumFileList)
                End If
                ' Add the picture to the album object with the .jpg file as resource.
                If newArtworkData.HasValue Then
                    Dim deviceResources As PortableDeviceApiLib.IPortableDeviceResources
                    deviceContent.Transfer(deviceResources)
                    Try
                        ' Get the supported resources for the object.
                        Dim resources As PortableDeviceApiLib.IPortableDeviceKeyCollection = New PortableDeviceTypesLib.PortableDeviceKeyCollectionClass
                        ' The album's supported resource keys are listed to find out whether an
                        ' album-art resource already exists.
                        deviceResources.GetSupportedResources(destinationAlbumObjectId, resources)
                        ' Check if the album art is already configured with the same content.
                        Dim resourceCount As UInt32
                        resources.GetCount(resourceCount)
                        Dim resourceKey As PortableDeviceApiLib._tagpropertykey
                        Dim artExists As Boolean = False
                        For resourceIndex As Long = 0L To CLng(resourceCount) - 1L
                            resources.GetAt(CUInt(resourceIndex), resourceKey)
                            ' A property key matches only when both its format id and its property
                            ' id equal those of WPD_RESOURCE_ALBUM_ART.
                            If resourceKey.fmtid = PortableDeviceKeys.WPD_RESOURCE_ALBUM_ART.fmtid AndAlso
                                resourceKey.pid = PortableDeviceKeys.WPD_RESOURCE_ALBUM_ART.pid Then
                                ' The album id is cast to a URL and read back through GetPicture,
                                ' which takes the URL's file name as the object id. Identical data
                                ' means no new resource is written.
                                artExists = Picture.Equals(newArtworkData, Me.GetPicture(CType(destinationAlbumObjectId, Url)))
                                Exit For
                            End If
                        Next
                        ' If the linked picture is not empty or null, create the new resource.
                        If Not artExists Then
                            ' The picture's link is pointed at the album only when new art is
                            ' written. When the stored art already matches, the link is not
                            ' changed here.
                            Dim newLinkedFile As Url = BuildUrl(Me.RootFolderPath, destinationAlbumObjectId)
                            albumPicture.Properties.LinkedFileUrl = newLinkedFile
                            Dim resourceProperties As PortableDeviceApiLib.IPortableDeviceValues = New PortableDeviceTypesLib.PortableDeviceValuesClass
                            resourceProperties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_ID, destinationAlbumObjectId)
                            resourceProperties.SetKeyValue(PortableDeviceKeys.WPD_RESOURCE_ATTRIBUTE_RESOURCE_KEY, PortableDeviceKeys.WPD_RESOURCE_ALBUM_ART)
                            resourceProperties.SetGuidValue(PortableDeviceKeys.WPD_RESOURCE_ATTRIBUTE_FORMAT, newArtworkFormat)
                            resourceProperties.SetUnsignedIntegerValue(PortableDeviceKeys.WPD_MEDIA_WIDTH, CUInt(newArtworkSize.Width))
                            resourceProperties.SetUnsignedIntegerValue(PortableDeviceKeys.WPD_MEDIA_HEIGHT, CUInt(newArtworkSize.Height))
                            resourceProperties.SetUnsignedLargeIntegerValue(PortableDeviceKeys.WPD_RESOURCE_ATTRIBUTE_TOTAL_SIZE, CULng(newArtworkData.Length))
                            Dim albumBufferStream As PortableDeviceApiLib.IStream
                            Dim ccOptimalTransferSizeBytes As UInt32
                            Dim objectCookie As String = Nothing
                            ' CreateResource returns a stream for the resource data, and the bytes
                            ' are written and committed in the same way as for the standalone
                            ' image.
                            deviceResources.CreateResource(resourceProperties, albumBufferStream, ccOptimalTransferSizeBytes, objectCookie)
                            Try
                                Dim writePtr As UInt32
                                albumBufferStream.RemoteWrite(newArtworkData.Value(0), CUInt(newArtworkData.Length), writePtr)
                                albumBufferStream.Commit(0)
                                newObjectCreated = True
                            Finally
                                Runtime.InteropServices.Marshal.ReleaseComObject(albumBufferStream)
                            End Try
                        End If
                    Finally
                        Runtime.InteropServices.Marshal.ReleaseComObject(deviceResources)
                    End Try
                End If
                ' Update the albums list to contain or not the new track file.
                For Each album In sourceAlbums
                    Dim albumFilesUpdated As PortableDeviceApiLib.IPortableDevicePropVariantCollection = Nothing
                    If album.Key = destinationAlbumObjectId Then
                        ' If the destination album does not contains a reference to the track, add it.
                        If Not album.Value.Contains(fileObjectId) Then
                            albumFilesUpdated = New PortableDeviceTypesLib.PortableDevicePropVariantCollectionClass
                            For Each refObjectId In album.Value
                                albumFilesUpdated.Add(GetPropertyVariantString(refObjectId))
                            Next
                            albumFilesUpdated.Add(GetPropertyVariantString(fileObjectId))
                        End If
                    ElseIf album.Value.Contains(fileObjectId) Then
                        ' If a generic album contains a reference to the track, remove it.
                        albumFilesUpdated = New PortableDeviceTypesLib.PortableDevicePropVariantCollectionClass
                        For i As Integer = 0 To album.Value.Count - 1
                            Dim refObjectId As String = album.Value(i)
                            ' Object ids are compared with the ordinal string operator, so only an
                            ' exact id match is removed.
                            If refObjectId <> fileObjectId Then albumFilesUpdated.Add(GetPropertyVariantString(refObjectId))
                        Next
                        Dim refCount As UInteger
                        albumFilesUpdated.GetCount(refCount)
                        ' If no more files are associated to the album, delete it.
                        If refCount = 0 Then
                            DeleteObject(album.Key)
                            newObjectCreated = True
                            ' A deleted album has nothing left to update, so its pending reference
                            ' list is dropped.
                            albumFilesUpdated = Nothing
                        End If
                    End If
                    ' If the files present in the album has changed, update the album objects.
                    If albumFilesUpdated IsNot Nothing Then
                        Dim newAlbumProperties As PortableDeviceApiLib.IPortableDeviceValues = New PortableDeviceTypesLib.PortableDeviceValuesClass
                        newAlbumProperties.SetIPortableDevicePropVariantCollectionValue(PortableDeviceKeys.WPD_OBJECT_REFERENCES, albumFilesUpdated)
                        Dim notUsed As PortableDeviceApiLib.IPortableDeviceValues
                        ' Only WPD_OBJECT_REFERENCES is sent, so other album properties are left
                        ' as they are.
                        deviceContentProperties.SetValues(album.Key, newAlbumProperties, notUsed)
                        newObjectCreated = True
                        Runtime.InteropServices.Marshal.ReleaseComObject(notUsed)
                    End If
                Next
                ' Wait a little bit so that the device may process the file creation.
                If newObjectCreated Then Threading.Thread.Sleep(500)
                ' This URL points at the album object and can be passed back to GetPicture to read
                ' the album's art.
                linkedUrl = BuildUrl(Me.RootFolderPath, destinationAlbumObjectId)
            End If
            Return linkedUrl
        End Function

    End Class
End Namespace
