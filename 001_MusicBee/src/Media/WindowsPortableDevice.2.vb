' Builds a Windows Portable Devices storage object for one device ID by probing the device through
' the WPD device manager and device interface. It reads the friendly name and icon, opens the
' device with client details, and requires both a storage functional category and audio content
' support, otherwise it returns early with deviceInterface set to Nothing. It then records
' supported audio, image and playlist formats, optional tag properties, move support and device
' details. If the only storage object is a drive root, it switches to mass-storage mode and closes
' the WPD session. Otherwise it builds the property key sets used for later enumeration, registers
' for device events, and fills the two-way caches between WPD object IDs and folder locations.
Imports PortableDeviceApiLib
Imports System.Drawing.Imaging
Imports MusicBee.Api
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Media
    Partial Friend Class WindowsPortableDevice
        Inherits Storage

#Region "Variable Declarations"


#End Region

#Region "Construction/Destruction"

        ''' <summary>
        ''' The flags set here are starting values. Later probing can switch IsFileMoveSupported on,
        ''' settle IsNativePlaylistSupported, or switch the device to mass-storage mode, so any new
        ''' flag that depends on the device should be set after these defaults.
        ''' </summary>
        Public Sub New(ByVal deviceId As String)
            Id = deviceId
            Me.PortableDeviceType = PortableDeviceType.WindowsPortableDevice
            PortableDeviceId = deviceId
            Me.StorageType = StorageType.PortableDevice
            IsMassStorageDevice = False
            IsRemoveableDevice = True
            IsRemoveableMedia = True
            IsFoldersSupported = True
            IsPodcastsSupported = True
            IsAudioBooksSupported = True
            IsVideoSupported = True
            IsFileMoveSupported = False
            IsFileSeekSupported = False
            IsWriteable = True
            IsFileTagsAndArtworkInDatabase = True
            IsHighLatency = False
            RecommendedReadBufferSize = 65536
            RecommendedWriteBufferSize = 65536

            'get the device name
            Dim bufferSizeInCharacters As UInt32
            ' The first GetDeviceFriendlyName call passes Nothing and gets back only the required
            ' buffer length in characters. The second call fills a buffer of that size. Any
            ' exception in either call leaves the generic name "Portable Device".
            Try
                deviceInterface = New PortableDevice
                deviceManager.GetDeviceFriendlyName(Id, Nothing, bufferSizeInCharacters)
                Dim nameSizeInChars As Integer = bufferSizeInCharacters
                If (nameSizeInChars = 0) Then
                    DeviceName = ""
                Else
                    ' VB array bounds are upper indexes, so a reported length of 12 declares
                    ' indexes 0 to 11, which is exactly 12 elements.
                    Dim friendlyName(nameSizeInChars - 1) As UInt16
                    deviceManager.GetDeviceFriendlyName(Id, friendlyName, bufferSizeInCharacters)
                    Dim sb As New StringBuilder(nameSizeInChars)
                    ' The buffer holds a zero-terminated UTF-16 string, so copying stops at the
                    ' first zero and anything after it is never appended.
                    For Each c As UInt16 In friendlyName
                        If c = 0 Then Exit For
                        sb.Append(ChrW(c))
                    Next
                    DeviceName = sb.ToString()
                End If
            Catch
                DeviceName = "Portable Device"
            End Try
            ' "DEVICE" is the WPD object ID of the device root. It is entered in both caches so
            ' lookups work from an object ID to a folder location and back.
            NamedDevicePath = New FolderLocation(DeviceName)
            Dim deviceFolderLocation = New FolderLocation(DeviceName)
            folderObjectIdCache.Add("DEVICE", deviceFolderLocation)
            folderLocationCache.Add(deviceFolderLocation, "DEVICE")

            'get the icon url
            Try
                Dim pvt As UInt32
                ' This uses the same size-then-fill pattern as the friendly name, reusing
                ' bufferSizeInCharacters, which this first call overwrites with the length of the
                ' Icons property.
                deviceManager.GetDeviceProperty(Id, "Icons", Nothing, bufferSizeInCharacters, pvt)
                If bufferSizeInCharacters > 0 Then
                    Dim stringSizeInChars As Integer = bufferSizeInCharacters
                    Dim iconPaths(stringSizeInChars - 1) As UInt16
                    deviceManager.GetDeviceProperty(Id, "Icons", iconPaths, bufferSizeInCharacters, pvt)

                    Dim sb As New StringBuilder(stringSizeInChars)
                    For Each c As UInt16 In iconPaths
                        If c = 0 Then Exit For
                        sb.Append(ChrW(c))
                    Next
                    iconUrl = New Url(sb.ToString())
                    ' The path is treated as unusable when it still holds an unexpanded "%"
                    ' variable, points into a library resource such as "x.dll,3", or names no
                    ' existing file. In each of these cases the generic portable-device image is
                    ' used as the large icon. Exceptions are ignored, so the icon fields keep
                    ' whatever values they had.
                    If ((iconUrl.Location.IndexOf("%"c) <> -1) OrElse (iconUrl.Location.IndexOf(".dll,", StringComparison.OrdinalIgnoreCase) <> -1)) OrElse Not Win32.NativeIO.File.Exists(iconUrl) Then
                        largeIcon = ImageGallery.GenericPortableDevice
                    End If
                End If
            Catch
            End Try

            ' The same client-information values identify this program both when opening the
            ' device and when registering for events below.
            Dim pdValues As IPortableDeviceValues = New PortableDeviceTypesLib.PortableDeviceValuesClass()
            pdValues.SetStringValue(PortableDeviceKeys.WPD_CLIENT_NAME, Application.ProductName)
            pdValues.SetUnsignedIntegerValue(PortableDeviceKeys.WPD_CLIENT_MAJOR_VERSION, 1)
            pdValues.SetUnsignedIntegerValue(PortableDeviceKeys.WPD_CLIENT_MINOR_VERSION, 0)
            pdValues.SetUnsignedIntegerValue(PortableDeviceKeys.WPD_CLIENT_REVISION, 0)

            'open the device
            Dim deviceCapabilities As IPortableDeviceCapabilities
            ' A failure to open the device or read its capabilities, or a device without the
            ' storage category, ends construction with deviceInterface set to Nothing.
            Try
                deviceInterface.Open(Id, pdValues)
                deviceInterface.Capabilities(deviceCapabilities)

                'check it has storage capabilities
                Dim hasStorageCapability As Boolean = False
                Dim funcCategories As IPortableDevicePropVariantCollection
                Dim numOfCategories As UInt32
                deviceCapabilities.GetFunctionalCategories(funcCategories)
                funcCategories.GetCount(numOfCategories)
                ' With an Integer counter, a count of zero gives an upper bound of -1, so the loop
                ' simply does not run and needs no guard. The UInt32 loops further down do need
                ' one.
                For i = 0 To CInt(numOfCategories) - 1
                    Dim propVariant = GetPropertyVariant(funcCategories, i)
                    If propVariant.GuidValue = PortableDeviceGuids.WPD_FUNCTIONAL_CATEGORY_STORAGE Then
                        hasStorageCapability = True
                        Exit For
                    End If
                Next
                If Not hasStorageCapability Then
                    deviceInterface = Nothing
                    Return
                End If
            Catch
                deviceInterface = Nothing
                Return
            End Try

            'check that it supports audio
            Dim contentTypes As IPortableDevicePropVariantCollection
            Dim numOfContentTypes As UInt32
            ' These capability calls sit outside any Try block, so an exception here propagates to
            ' whoever is constructing the object. Audio support is mandatory, while playlist and
            ' album support only set the matching flags.
            deviceCapabilities.GetSupportedContentTypes(PortableDeviceGuids.WPD_FUNCTIONAL_CATEGORY_ALL, contentTypes)
            contentTypes.GetCount(numOfContentTypes)
            Dim hasAudioCapability As Boolean = False
            For i = 0 To CInt(numOfContentTypes) - 1
                Dim propVariant = GetPropertyVariant(contentTypes, i)
                If propVariant.GuidValue = PortableDeviceGuids.WPD_CONTENT_TYPE_AUDIO Then
                    hasAudioCapability = True
                ElseIf propVariant.GuidValue = PortableDeviceGuids.WPD_CONTENT_TYPE_PLAYLIST Then
                    isPlaylistsSupported = True
                ElseIf propVariant.GuidValue = PortableDeviceGuids.WPD_CONTENT_TYPE_AUDIO_ALBUM Then
                    isAlbumsSupported = True
                End If
            Next
            If Not hasAudioCapability Then
                deviceInterface = Nothing
                Return
            End If

            'get the device content and properties interfaces
            deviceInterface.Content(deviceContent)
            deviceContent.Properties(deviceContentProperties)

            'get supported audio formats
            Dim pvCollAudio As IPortableDevicePropVariantCollection
            ' Each WPD format GUID maps to one FileCodec, and formats not listed are ignored.
            ' numOfContentTypes is reused as a plain counter for every collection from here on.
            deviceCapabilities.GetSupportedFormats(PortableDeviceGuids.WPD_CONTENT_TYPE_AUDIO, pvCollAudio)
            pvCollAudio.GetCount(numOfContentTypes)
            For i = 0 To CInt(numOfContentTypes) - 1
                Dim format = GetPropertyVariant(pvCollAudio, i).GuidValue
                If format = PortableDeviceGuids.WPD_OBJECT_FORMAT_MP3 Then
                    SupportedAudioFormats.Add(FileCodec.Mp3)
                ElseIf format = PortableDeviceGuids.WPD_OBJECT_FORMAT_WMA Then
                    SupportedAudioFormats.Add(FileCodec.Wma)
                ElseIf format = PortableDeviceGuids.WPD_OBJECT_FORMAT_WAVE Then
                    SupportedAudioFormats.Add(FileCodec.Wave)
                ElseIf format = PortableDeviceGuids.WPD_OBJECT_FORMAT_AAC Then
                    SupportedAudioFormats.Add(FileCodec.Aac)
                ElseIf format = PortableDeviceGuids.WPD_OBJECT_FORMAT_OGG Then
                    SupportedAudioFormats.Add(FileCodec.Ogg)
                ElseIf format = PortableDeviceGuids.WPD_OBJECT_FORMAT_FLAC Then
                    SupportedAudioFormats.Add(FileCodec.Flac)
                End If
            Next
            If Not SupportedAudioFormats.Contains(FileCodec.Aac) Then SupportedAudioFormats.Add(FileCodec.Aac) 'ivaudio apps may lack the PKEY_MediaFile_MimeTypes property

            'get supported image formats
            Dim pvCollImage As IPortableDevicePropVariantCollection
            deviceCapabilities.GetSupportedFormats(PortableDeviceGuids.WPD_CONTENT_TYPE_IMAGE, pvCollImage)
            pvCollImage.GetCount(numOfContentTypes)
            ' imageFormat ends up as whichever of JFIF or EXIF appears last in the device's list,
            ' because PNG, GIF and BMP do not set it. For example, the list [JFIF, PNG, EXIF]
            ' leaves EXIF. That format is the one queried below for reference support.
            Dim imageFormat As Guid = Guid.Empty
            For i = 0 To CInt(numOfContentTypes) - 1
                Dim format = GetPropertyVariant(pvCollImage, i).GuidValue
                If format = PortableDeviceGuids.WPD_OBJECT_FORMAT_JFIF Then
                    imageFormat = format
                    SupportedImageFormats.Add("JPEG")
                ElseIf format = PortableDeviceGuids.WPD_OBJECT_FORMAT_PNG Then
                    SupportedImageFormats.Add("PNG")
                ElseIf format = PortableDeviceGuids.WPD_OBJECT_FORMAT_GIF Then
                    SupportedImageFormats.Add("GIF")
                ElseIf format = PortableDeviceGuids.WPD_OBJECT_FORMAT_BMP Then
                    SupportedImageFormats.Add("BMP")
                ElseIf format = PortableDeviceGuids.WPD_OBJECT_FORMAT_EXIF Then
                    imageFormat = format
                    isExifImageSupported = True
                    SupportedImageFormats.Add("EXIF")
                End If
            Next

            'get supported playlist formats
            Dim pvCollPlaylist As IPortableDevicePropVariantCollection
            deviceCapabilities.GetSupportedFormats(PortableDeviceGuids.WPD_CONTENT_TYPE_PLAYLIST, pvCollPlaylist)
            pvCollPlaylist.GetCount(numOfContentTypes)
            ' The flag is cleared explicitly here, so only a listed PLA playlist format makes
            ' native playlists available. The first match ends the loop.
            IsNativePlaylistSupported = False
            For i = 0 To CInt(numOfContentTypes) - 1
                Dim format = GetPropertyVariant(pvCollPlaylist, i).GuidValue
                If format = PortableDeviceGuids.WPD_OBJECT_FORMAT_PLAPLAYLIST Then
                    IsNativePlaylistSupported = True
                    Exit For
                End If
            Next

            Dim keys As IPortableDeviceKeyCollection
            ' The reference-property check runs only when a JPEG or EXIF format was found.
            ' Otherwise isPictureReferencesSupported keeps its current value.
            If imageFormat <> Guid.Empty Then
                deviceCapabilities.GetSupportedFormatProperties(imageFormat, keys)
                keys.GetCount(numOfContentTypes)
                If numOfContentTypes > 0 Then

                    ' The count is UInt32, so "numOfContentTypes - 1" would overflow when the
                    ' count is 0 and throw under VB's default overflow checks. The "> 0" guard
                    ' around this loop and the three UInt32 loops below it prevents that.
                    For i As UInt32 = 0 To numOfContentTypes - 1
                        Dim key As PortableDeviceApiLib._tagpropertykey
                        keys.GetAt(i, key)
                        If (key.fmtid.Equals(PortableDeviceKeys.WPD_OBJECT_REFERENCES.fmtid) AndAlso key.pid = PortableDeviceKeys.WPD_OBJECT_REFERENCES.pid) Then
                            isPictureReferencesSupported = True
                        End If
                    Next

                End If
            End If
            ' MP3 is the one audio format whose properties decide which optional tags the device
            ' takes. Both the effective-rating key and the star-rating key count as Rating
            ' support, so either one alone enables both rating keys in the file key set.
            deviceCapabilities.GetSupportedFormatProperties(PortableDeviceGuids.WPD_OBJECT_FORMAT_MP3, keys)
            keys.GetCount(numOfContentTypes)
            If numOfContentTypes > 0 Then

                For i As UInt32 = 0 To numOfContentTypes - 1
                    Dim key As PortableDeviceApiLib._tagpropertykey
                    keys.GetAt(i, key)
                    If (key.fmtid.Equals(PortableDeviceKeys.WPD_MEDIA_COMPOSER.fmtid) AndAlso key.pid = PortableDeviceKeys.WPD_MEDIA_COMPOSER.pid) Then
                        supportedFileProperties.Add(TagCode.Composer)
                    ElseIf (key.fmtid.Equals(PortableDeviceKeys.WPD_MUSIC_MOOD.fmtid) AndAlso key.pid = PortableDeviceKeys.WPD_MUSIC_MOOD.pid) Then
                        supportedFileProperties.Add(TagCode.Mood)
                    ElseIf (key.fmtid.Equals(PortableDeviceKeys.WPD_MUSIC_LYRICS.fmtid) AndAlso key.pid = PortableDeviceKeys.WPD_MUSIC_LYRICS.pid) Then
                        supportedFileProperties.Add(TagCode.Lyrics)
                    ElseIf (key.fmtid.Equals(PortableDeviceKeys.WPD_MEDIA_SUB_DESCRIPTION.fmtid) AndAlso key.pid = PortableDeviceKeys.WPD_MEDIA_SUB_DESCRIPTION.pid) Then
                        supportedFileProperties.Add(TagCode.Subtitle)
                    ElseIf (key.fmtid.Equals(PortableDeviceKeys.WPD_MEDIA_DESCRIPTION.fmtid) AndAlso key.pid = PortableDeviceKeys.WPD_MEDIA_DESCRIPTION.pid) Then
                        supportedFileProperties.Add(TagCode.Comment)
                    ElseIf (key.fmtid.Equals(PortableDeviceKeys.WPD_MEDIA_USER_EFFECTIVE_RATING.fmtid) AndAlso key.pid = PortableDeviceKeys.WPD_MEDIA_USER_EFFECTIVE_RATING.pid) Then
                        supportedFileProperties.Add(TagCode.Rating)
                    ElseIf (key.fmtid.Equals(PortableDeviceKeys.WPD_MEDIA_STAR_RATING.fmtid) AndAlso key.pid = PortableDeviceKeys.WPD_MEDIA_STAR_RATING.pid) Then
                        supportedFileProperties.Add(TagCode.Rating)
                    End If
                Next
            End If

            'check if the device supports moving files within the device
            Dim commands As IPortableDeviceKeyCollection
            ' IsFileMoveSupported starts as False in the defaults above, so it becomes True only
            ' when the MOVE_OBJECTS command is listed among the supported commands.
            deviceCapabilities.GetSupportedCommands(commands)
            commands.GetCount(numOfContentTypes)
            If numOfContentTypes > 0 Then

                For i As UInt32 = 0 To numOfContentTypes - 1
                    Dim key As PortableDeviceApiLib._tagpropertykey
                    commands.GetAt(i, key)
                    If (key.fmtid.Equals(PortableDeviceKeys.WPD_COMMAND_OBJECT_MANAGEMENT_MOVE_OBJECTS.fmtid) AndAlso key.pid = PortableDeviceKeys.WPD_COMMAND_OBJECT_MANAGEMENT_MOVE_OBJECTS.pid) Then
                        IsFileMoveSupported = True
                    End If
                Next

            End If

            'get some information about the device itself
            Dim devicePropertyKeys As IPortableDeviceKeyCollection = New PortableDeviceTypesLib.PortableDeviceKeyCollectionClass()
            ' All six device properties are requested in one GetValues call on the root object. A
            ' FileNotFoundException aborts construction the same way as the capability checks, and
            ' other exception types propagate to the caller.
            Try
                devicePropertyKeys.Add(PortableDeviceKeys.WPD_DEVICE_POWER_SOURCE)
                devicePropertyKeys.Add(PortableDeviceKeys.WPD_DEVICE_POWER_LEVEL)
                devicePropertyKeys.Add(PortableDeviceKeys.WPD_DEVICE_MANUFACTURER)
                devicePropertyKeys.Add(PortableDeviceKeys.WPD_DEVICE_MODEL)
                devicePropertyKeys.Add(PortableDeviceKeys.WPD_DEVICE_SERIAL_NUMBER)
                devicePropertyKeys.Add(PortableDeviceKeys.WPD_DEVICE_FIRMWARE_VERSION)
                Dim values As IPortableDeviceValues
                deviceContentProperties.GetValues("DEVICE", devicePropertyKeys, values)
                GetPropertyInteger(values, PortableDeviceKeys.WPD_DEVICE_POWER_SOURCE)
                PowerLevel = GetPropertyInteger(values, PortableDeviceKeys.WPD_DEVICE_POWER_LEVEL)
                Manufacturer = GetPropertyString(values, PortableDeviceKeys.WPD_DEVICE_MANUFACTURER)
                Model = GetPropertyString(values, PortableDeviceKeys.WPD_DEVICE_MODEL)
                SerialNumber = GetPropertyString(values, PortableDeviceKeys.WPD_DEVICE_SERIAL_NUMBER)
                FirmwareVersion = GetPropertyString(values, PortableDeviceKeys.WPD_DEVICE_FIRMWARE_VERSION)
            Catch ex As System.IO.FileNotFoundException
                deviceInterface = Nothing
                Return 'sorry
            End Try

            'get the total capacity and free space
            contentStoragePropertyKeys = New PortableDeviceTypesLib.PortableDeviceKeyCollectionClass()
            ' The capacity and free-space keys are kept in a field. They are built before the
            ' storage loop below, which calls GetTotalCapacity for each storage object.
            contentStoragePropertyKeys.Add(PortableDeviceKeys.WPD_STORAGE_CAPACITY)
            contentStoragePropertyKeys.Add(PortableDeviceKeys.WPD_STORAGE_FREE_SPACE_IN_BYTES)

            'get the storage folders
            Try
                Dim objectIds As IPortableDevicePropVariantCollection
                Dim objectIdsCount As UInt32
                deviceCapabilities.GetFunctionalObjects(PortableDeviceGuids.WPD_FUNCTIONAL_CATEGORY_STORAGE, objectIds)
                objectIds.GetCount(objectIdsCount)
                ' With zero or one storage object, the single object ID, or the device name when
                ' there is none, is tested for drive-root form. For example, "E:\" has length 3, a
                ' letter first and ":\" after it, so it passes, while "E:" or "Phone" do not. A
                ' drive root closes the WPD session and marks the device as mass storage rooted at
                ' that path.
                If objectIdsCount <= 1 Then
                    Dim objectIdDefault As String
                    If objectIdsCount = 0 Then
                        objectIdDefault = DeviceName
                    Else
                        objectIdDefault = GetPropertyString(objectIds, 0)
                    End If
                    If objectIdDefault.Length = 3 AndAlso Char.IsLetter(objectIdDefault.Chars(0)) AndAlso (objectIdDefault.Substring(1, 2) = ":\") Then
                        'device represents a removable drive
                        deviceInterface.Close()
                        deviceInterface = Nothing
                        IsMassStorageDevice = True
                        RootFolderPath = objectIdDefault
                        Return
                    End If
                End If
                ' The capacities of all storage objects are summed into totalStorage, and IDs that
                ' come back as Nothing are skipped. An exception here is only logged, so
                ' construction continues with whatever IDs had been collected before it.
                If objectIdsCount > 0 Then
                    For i As UInt32 = 0 To objectIdsCount - 1
                        Dim objectId As String = GetPropertyString(objectIds, i)
                        If objectId IsNot Nothing Then
                            storageObjectIds.Add(objectId)
                            totalStorage += GetTotalCapacity(objectId)
                        End If
                    Next
                End If
            Catch ex As Exception
                ErrorHandler.LogMessage("WPD:" & ex.Message)
            End Try
            ' The collected storage IDs decide HasStorageFolders, and the path loop further down
            ' iterates over the same IDs.
            HasStorageFolders = storageObjectIds.Count > 0

            'define collections of property keys to be retrieved when enumerating the device
            contentFolderPropertyKeys = New PortableDeviceTypesLib.PortableDeviceKeyCollectionClass()
            contentFolderPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_PARENT_ID)
            contentFolderPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE)
            contentFolderPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_NAME)
            contentFolderPropertyKeys.Add(PortableDeviceKeys.WPD_STORAGE_TYPE)
            contentFolderPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME)

            contentFilePropertyKeys = New PortableDeviceTypesLib.PortableDeviceKeyCollectionClass()
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_PARENT_ID)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_NAME)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_DATE_MODIFIED)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_FORMAT)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_SIZE)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_SAMPLE_RATE)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_BITRATE_TYPE)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_AUDIO_BITRATE)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_AUDIO_CHANNEL_COUNT)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_DURATION)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_TITLE)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_ARTIST)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_ALBUM_ARTIST)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MUSIC_ALBUM)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MUSIC_TRACK)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_RELEASE_DATE)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_GENRE)
            ' Optional tag keys are requested only when the MP3 property probe above reported
            ' them, so devices without a tag are never asked for it.
            If supportedFileProperties.Contains(TagCode.Composer) Then contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_COMPOSER)
            If supportedFileProperties.Contains(TagCode.Comment) Then contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_DESCRIPTION)
            If supportedFileProperties.Contains(TagCode.Subtitle) Then contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_SUB_DESCRIPTION)
            If supportedFileProperties.Contains(TagCode.Mood) Then contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MUSIC_MOOD)
            If supportedFileProperties.Contains(TagCode.Lyrics) Then contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MUSIC_LYRICS)
            ' The colon joins two statements on one single-line If, so both rating keys are added
            ' together, and only when Rating is supported.
            If supportedFileProperties.Contains(TagCode.Rating) Then contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_USER_EFFECTIVE_RATING) : contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_STAR_RATING)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_USE_COUNT)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_LAST_ACCESSED_TIME)
            contentFilePropertyKeys.Add(PortableDeviceKeys.WPD_MEDIA_SKIP_COUNT)

            'property keys to be retrieved when only the filename is required
            contentFilenamePropertyKeys = New PortableDeviceTypesLib.PortableDeviceKeyCollectionClass()
            contentFilenamePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE)
            contentFilenamePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME)
            contentFilenamePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_SIZE)
            contentFilenamePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_DATE_CREATED)
            contentFilenamePropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_DATE_MODIFIED)

            'property keys to be retrieved when enumerating playlists
            contentPlaylistPropertyKeys = New PortableDeviceTypesLib.PortableDeviceKeyCollectionClass()
            contentPlaylistPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE)
            contentPlaylistPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_NAME)
            contentPlaylistPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME)
            contentPlaylistPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_FORMAT)
            contentPlaylistPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_REFERENCES)

            'property keys to be retrieved when enumerating albums
            contentAlbumPropertyKeys = New PortableDeviceTypesLib.PortableDeviceKeyCollectionClass()
            contentAlbumPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE)
            contentAlbumPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME)
            contentAlbumPropertyKeys.Add(PortableDeviceKeys.WPD_OBJECT_REFERENCES)

            'create the device events callback
            eventsCallback = New DeviceEventCallback()
            ' Advise registers the callback with the same client values. eventsCookie receives the
            ' registration cookie, which WPD requires in order to unregister the callback.
            deviceInterface.Advise(0, eventsCallback, pdValues, eventsCookie)

            'get the device paths
            RootFolderPath = FolderLocation.Empty
            Dim firstStorageFolderPath = FolderLocation.Empty
            For i = 0 To storageObjectIds.Count - 1
                Dim objectId = storageObjectIds(i)
                Dim folderPath As FolderLocation
                ' Cached IDs reuse their stored path. New ones get a fresh path, and a name clash
                ' with an existing storage path is resolved by replacing the trailing character
                ' with the object ID and a backslash. For example, "Phone\Card\" with ID "s2"
                ' becomes "Phone\Cards2\". The new path is then added to both caches and to
                ' StoragePaths.
                If Not folderObjectIdCache.TryGetValue(objectId, folderPath) Then
                    folderPath = GetFolderPath(deviceContentProperties, objectId)
                    If StoragePaths.Contains(folderPath) Then folderPath.Location = folderPath.Location.Substring(0, folderPath.Location.Length - 1) & objectId & "\"
                    folderObjectIdCache.Add(objectId, folderPath)
                    folderLocationCache.Add(folderPath, objectId)
                    StoragePaths.Add(folderPath)
                End If
                If i = 0 Then firstStorageFolderPath = folderPath

                ' The first storage that contains a "Music" folder, matched without regard to
                ' case, becomes the root. The first "My Playlists" folder found becomes the
                ' playlist folder, built under that storage's path. Later matches are ignored once
                ' each of these values is set.
                For Each p In GetFoldersByObjectId(objectId) 'deep dive into subfolders to get a few known special folders
                    If RootFolderPath.IsEmpty AndAlso (String.Compare(p.Value, "Music", StringComparison.OrdinalIgnoreCase) = 0) Then
                        RootFolderPath = folderPath
                    ElseIf playlistFolderOverride.IsEmpty AndAlso (String.Compare(p.Value, "My Playlists", StringComparison.OrdinalIgnoreCase) = 0) Then
                        playlistFolderOverride = FolderLocation.BuildPath(folderPath, p.Value)
                    End If

                Next
            Next
            ' The fallback is the first storage's path. When no storage IDs were collected at all,
            ' the root stays empty.
            If RootFolderPath.IsEmpty Then RootFolderPath = firstStorageFolderPath 'unlikely to happen

            'create a sync profile
            SyncSettings = New SynchronisationSettings(Me)

            'disable album art if the device does not support artwork file transfers over wpd
            If Not IsArtworkSupported Then SyncSettings.ArtworkLocation = PictureLocations.None

        End Sub

#End Region


    End Class
End Namespace
