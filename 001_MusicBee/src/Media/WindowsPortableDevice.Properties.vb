Imports PortableDeviceApiLib
Imports System.Runtime.InteropServices

Namespace Media
  Partial Friend Class WindowsPortableDevice
    Inherits Storage

    ''' <summary>
    ''' Standard variant type codes: 7 marks a date stored as an OLE Automation double, and 31 marks
    ''' a wide string.
    ''' </summary>
    Private Const VT_DATE As UShort = 7
    Private Const VT_LPWSTR As UShort = 31

    ''' <summary>
    ''' One property value read from the device: its variant type and value.
    ''' </summary>
    Private NotInheritable Class PropertyVariant
      ''' <summary>
      ''' The raw value as the device gave it. Each getter below checks the type of the stored
      ''' object and returns a default when it doesn't match.
      ''' </summary>
      Private ReadOnly value As tag_inner_PROPVARIANT

      Public Sub New(ByVal value As tag_inner_PROPVARIANT)
        Me.value = value
      End Sub

      Public ReadOnly Property VariantType As VarEnum
        Get
          Return CType(value.vt, VarEnum)
        End Get
      End Property

      Public ReadOnly Property StringValue As String
        Get
          ' Nothing when the value holds no string.
          Return TryCast(value.value, String)
        End Get
      End Property

      Public ReadOnly Property GuidValue As Guid
        Get
          ' Guid.Empty when the value holds no Guid, as with the empty variant that
          ' GetPropertyVariant makes on failure.
          If TypeOf value.value Is Guid Then Return DirectCast(value.value, Guid)
          Return Guid.Empty
        End Get
      End Property

      Public ReadOnly Property DateValue As Date
        Get
          ' A Double is read as an OLE Automation date, the form that SetPropertyDateTime writes.
          ' Date.MinValue stands for no date.
          If TypeOf value.value Is Double Then Return Date.FromOADate(DirectCast(value.value, Double))
          If TypeOf value.value Is Date Then Return DirectCast(value.value, Date)
          Return Date.MinValue
        End Get
      End Property
    End Class

    ''' <summary>
    ''' Sorts the (object id, name) pairs of a folder listing by name, ignoring case.
    ''' </summary>
    Private NotInheritable Class FolderComparer
      Implements IComparer(Of KeyValuePair(Of String, String))

      Public Function Compare(ByVal x As KeyValuePair(Of String, String), ByVal y As KeyValuePair(Of String, String)) As Integer Implements IComparer(Of KeyValuePair(Of String, String)).Compare
        ' Compares the names in Value, not the object ids in Key, ordinally and ignoring case.
        Return String.Compare(x.Value, y.Value, StringComparison.OrdinalIgnoreCase)
      End Function
    End Class

    ''' <summary>
    ''' Receives the device's events: when the device is removed, the list of devices is
    ''' refreshed.
    ''' </summary>
    Friend NotInheritable Class DeviceEventCallback
      Implements IPortableDeviceEventCallback

      Public Sub OnEvent(ByVal pEventParameters As IPortableDeviceValues) Implements IPortableDeviceEventCallback.OnEvent
        Dim eventId As Guid
        ' Parameters without a readable event id are ignored.
        Try
          pEventParameters.GetGuidValue(PortableDeviceKeys.WPD_EVENT_PARAMETER_EVENT_ID, eventId)
        Catch ex As COMException
          Return
        End Try
        ' Only device removal is handled, by refreshing the storages. Every other event does
        ' nothing.
        If eventId = PortableDeviceGuids.WPD_EVENT_DEVICE_REMOVED Then StorageManager.Refresh(True)
      End Sub
    End Class

#Region "Property helpers"

    Private Shared Function GetPropertyVariant(ByVal values As IPortableDeviceValues, ByVal key As _tagpropertykey) As PropertyVariant
      Dim value As tag_inner_PROPVARIANT
      Try
        ' A property the device lacks throws COMException. The empty variant used instead makes
        ' the getters return their defaults.
        values.GetValue(key, value)
      Catch ex As COMException
        value = New tag_inner_PROPVARIANT
      End Try
      Return New PropertyVariant(value)
    End Function

    Private Shared Function GetPropertyVariant(ByVal collection As IPortableDevicePropVariantCollection, ByVal index As UInteger) As PropertyVariant
      Dim value As tag_inner_PROPVARIANT
      ' There is no catch here, so a COMException from GetAt reaches the caller.
      collection.GetAt(index, value)
      Return New PropertyVariant(value)
    End Function

    ''' <summary>
    ''' A string value to add to a collection of object ids.
    ''' </summary>
    Private Shared Function GetPropertyVariantString(ByVal value As String) As tag_inner_PROPVARIANT
      ' Typed as a wide string, so that the collection holds an object id.
      Return New tag_inner_PROPVARIANT With {.vt = VT_LPWSTR, .value = value}
    End Function

    ''' <summary>
    ''' The string value of a property, or Nothing when the device gave none.
    ''' </summary>
    Private Shared Function GetPropertyString(ByVal values As IPortableDeviceValues, ByVal key As _tagpropertykey) As String
      Dim value As String = Nothing
      Try
        ' A missing property returns Nothing instead of throwing.
        values.GetStringValue(key, value)
      Catch ex As COMException
        Return Nothing
      End Try
      Return value
    End Function

    Private Shared Function GetPropertyString(ByVal collection As IPortableDevicePropVariantCollection, ByVal index As UInteger) As String
      Return GetPropertyVariant(collection, index).StringValue
    End Function

    Private Shared Function GetPropertyInteger(ByVal values As IPortableDeviceValues, ByVal key As _tagpropertykey) As Integer
      Dim value As UInteger
      Try
        values.GetUnsignedIntegerValue(key, value)
      Catch ex As COMException
        Return 0
      End Try
      ' A missing property gives 0, which can't be told apart from a stored 0. Values above
      ' Integer.MaxValue make CInt throw OverflowException.
      Return CInt(value)
    End Function

    Private Shared Function GetPropertyLong(ByVal values As IPortableDeviceValues, ByVal key As _tagpropertykey) As Long
      Dim value As ULong
      Try
        values.GetUnsignedLargeIntegerValue(key, value)
      Catch ex As COMException
        Return 0
      End Try
      ' A missing property gives 0. Values above Long.MaxValue make CLng throw OverflowException.
      Return CLng(value)
    End Function

    Private Shared Function GetPropertySingle(ByVal values As IPortableDeviceValues, ByVal key As _tagpropertykey) As Single
      Dim value As Single
      Try
        values.GetFloatValue(key, value)
      Catch ex As COMException
        Return 0
      End Try
      ' A missing property gives 0.
      Return value
    End Function

    Private Shared Function GetPropertyDateTime(ByVal values As IPortableDeviceValues, ByVal key As _tagpropertykey) As Date
      ' Date.MinValue when the property is missing or is not a date.
      Return GetPropertyVariant(values, key).DateValue
    End Function

    Private Shared Sub SetPropertyDateTime(ByVal values As IPortableDeviceValues, ByVal key As _tagpropertykey, ByVal value As Date)
      ' Written as VT_DATE holding the OLE Automation double, which is the form that DateValue
      ' reads back.
      Dim dateVariant As New tag_inner_PROPVARIANT With {.vt = VT_DATE, .value = value.ToOADate()}
      values.SetValue(key, dateVariant)
    End Sub

#End Region

    ''' <summary>
    ''' Playlists synchronised to the device are native playlist objects (.pla).
    ''' </summary>
    Private Function GetSyncToPlaylistExtension() As String
      Return ".pla"
    End Function

    ''' <summary>
    ''' The picture as the device stores album art: a JPEG at the sync artwork size, with its
    ''' format id and its dimensions.
    ''' </summary>
    Private Sub GetAlbumPictureData(ByVal albumPicture As Picture, ByRef data As BufferedData, ByRef format As Guid, ByRef size As Size)
      ' GetImageData re-encodes the picture as a JPEG at the sync artwork size, and the EXIF
      ' format id goes with that JPEG.
      data = ImagingHelper.GetImageData(albumPicture.Data, Imaging.ImageFormat.Jpeg, SyncSettings.ArtworkSize)
      format = PortableDeviceGuids.WPD_OBJECT_FORMAT_EXIF
      ' The size stays empty when no data came back.
      size = Size.Empty
      If data.HasValue Then
        ' The size is read from the re-encoded data, not from the source picture, so it matches
        ' what goes to the device.
        Using imageStream As New IO.MemoryStream(data.Value, 0, data.Length), image As Image = Image.FromStream(imageStream)
          size = image.Size
        End Using
      End If
    End Sub

    ''' <summary>
    ''' Creates an album object in the folder that references the given files, and returns its
    ''' object id.
    ''' </summary>
    Private Function CreateAlbum(ByVal folderObjectId As String, ByVal albumName As String, ByVal objectName As String, ByVal files As IPortableDevicePropVariantCollection) As String
      ' The album is an object with properties only: its parent folder, display name, file name,
      ' album content type and format, and the references to its files.
      Dim albumProperties As IPortableDeviceValues = New PortableDeviceTypesLib.PortableDeviceValuesClass
      albumProperties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_PARENT_ID, folderObjectId)
      albumProperties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_NAME, albumName)
      albumProperties.SetStringValue(PortableDeviceKeys.WPD_OBJECT_ORIGINAL_FILE_NAME, objectName)
      albumProperties.SetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, PortableDeviceGuids.WPD_CONTENT_TYPE_AUDIO_ALBUM)
      albumProperties.SetGuidValue(PortableDeviceKeys.WPD_OBJECT_FORMAT, PortableDeviceGuids.WPD_OBJECT_FORMAT_ABSTRACT_AUDIO_ALBUM)
      albumProperties.SetIPortableDevicePropVariantCollectionValue(PortableDeviceKeys.WPD_OBJECT_REFERENCES, files)
      Dim albumObjectId As String = Nothing
      ' The new object id comes back through the ByRef argument.
      deviceContent.CreateObjectWithPropertiesOnly(albumProperties, albumObjectId)
      Return albumObjectId
    End Function

    ''' <summary>
    ''' After files were moved out of folders, removes the artwork left behind: in each folder
    ''' that held a folder.jpg or organised artwork for the moved files and has no audio left,
    ''' the image and album objects are deleted, and so are albums that referenced only moved
    ''' files.
    ''' </summary>
    Private Sub CleanupRemainingArtwork(ByVal folderJpgFolders As HashSet(Of String), ByVal organisedArtworkFolders As HashSet(Of String), ByVal movedFileObjectIds As HashSet(Of String), ByVal moveResults As IPortableDevicePropVariantCollection)
      ' The union is ordinal, so a folder that is in both sets is scanned once.
      Dim folderIds As New HashSet(Of String)(folderJpgFolders, StringComparer.Ordinal)
      folderIds.UnionWith(organisedArtworkFolders)
      For Each folderObjectId As String In folderIds
        Dim artworkObjectIds As New List(Of String)
        Dim hasAudio As Boolean = False
        Dim enumerator As IEnumPortableDeviceObjectIDs
        ' Lists the folder's direct children, one id at a time.
        deviceContent.EnumObjects(0, folderObjectId, Nothing, enumerator)
        Dim objectsRead As UInteger
        Do
          Dim objectId As String = Nothing
          enumerator.Next(1, objectId, objectsRead)
          ' Zero objects read means the folder has no more children.
          If objectsRead = 0 Then Exit Do
          Dim values As IPortableDeviceValues
          ' Each child's content type and references are read with one GetValues call.
          deviceContentProperties.GetValues(objectId, contentAlbumPropertyKeys, values)
          Dim contentType As Guid
          values.GetGuidValue(PortableDeviceKeys.WPD_OBJECT_CONTENT_TYPE, contentType)
          If contentType = PortableDeviceGuids.WPD_CONTENT_TYPE_AUDIO Then
            hasAudio = True
          ElseIf contentType = PortableDeviceGuids.WPD_CONTENT_TYPE_IMAGE Then
            artworkObjectIds.Add(objectId)
          ElseIf contentType = PortableDeviceGuids.WPD_CONTENT_TYPE_AUDIO_ALBUM Then
            Dim references As IPortableDevicePropVariantCollection = Nothing
            ' An album without a references value throws COMException, which is taken as having no
            ' references.
            Try
              values.GetIPortableDevicePropVariantCollectionValue(PortableDeviceKeys.WPD_OBJECT_REFERENCES, references)
            Catch ex As COMException
            End Try
            Dim referenceCount As UInteger = 0
            If references IsNot Nothing Then references.GetCount(referenceCount)
            ' An album with no references counts as referencing only moved files, so it is
            ' deleted.
            Dim onlyMovedFiles As Boolean = True
            For i As Integer = 0 To CInt(referenceCount) - 1
              If Not movedFileObjectIds.Contains(GetPropertyString(references, CUInt(i))) Then onlyMovedFiles = False : Exit For
            Next
            ' Example: an album of two files with one moved is kept in the list and deleted only
            ' if the folder has no audio left. An album whose two files were both moved is deleted
            ' at once.
            If onlyMovedFiles Then DeleteObject(objectId) Else artworkObjectIds.Add(objectId)
          End If
        Loop
        ' Any audio left in the folder keeps all of its images and remaining albums.
        If Not hasAudio Then
          For Each objectId As String In artworkObjectIds
            DeleteObject(objectId)
          Next
        End If
      Next
    End Sub

  End Class
End Namespace
