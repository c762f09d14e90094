' Stand-in for the Windows Portable Devices interop assembly (PortableDeviceApiLib and
' PortableDeviceTypesLib, generated from Windows' type library). No portable device API exists
' here: the device manager lists no device, and opening one fails. The value and key collections
' hold what is put in them. Only the members the player's device code calls.
Imports System.Runtime.InteropServices

Namespace PortableDeviceApiLib

  ''' <summary>A property key: a property group (fmtid) and a property in it (pid).</summary>
  Public Structure _tagpropertykey
    Public fmtid As Guid
    Public pid As UInteger
  End Structure

  ''' <summary>A property value: its variant type and the value.</summary>
  Public Structure tag_inner_PROPVARIANT
    Public vt As UShort
    Public value As Object
  End Structure

  Public Interface IPortableDeviceKeyCollection
    Sub GetCount(ByRef pcElems As UInteger)
    Sub GetAt(ByVal dwIndex As UInteger, ByRef pKey As _tagpropertykey)
    Sub Add(ByRef key As _tagpropertykey)
  End Interface

  Public Interface IPortableDevicePropVariantCollection
    Sub GetCount(ByRef pcElems As UInteger)
    Sub GetAt(ByVal dwIndex As UInteger, ByRef pValue As tag_inner_PROPVARIANT)
    Sub Add(ByRef pValue As tag_inner_PROPVARIANT)
  End Interface

  Public Interface IPortableDeviceValues
    Sub GetCount(ByRef pcelt As UInteger)
    Sub GetValue(ByRef key As _tagpropertykey, ByRef pValue As tag_inner_PROPVARIANT)
    Sub SetValue(ByRef key As _tagpropertykey, ByRef pValue As tag_inner_PROPVARIANT)
    Sub GetStringValue(ByRef key As _tagpropertykey, ByRef pValue As String)
    Sub SetStringValue(ByRef key As _tagpropertykey, ByVal value As String)
    Sub GetUnsignedIntegerValue(ByRef key As _tagpropertykey, ByRef pValue As UInteger)
    Sub SetUnsignedIntegerValue(ByRef key As _tagpropertykey, ByVal value As UInteger)
    Sub GetSignedIntegerValue(ByRef key As _tagpropertykey, ByRef pValue As Integer)
    Sub GetUnsignedLargeIntegerValue(ByRef key As _tagpropertykey, ByRef pValue As ULong)
    Sub SetUnsignedLargeIntegerValue(ByRef key As _tagpropertykey, ByVal value As ULong)
    Sub SetKeyValue(ByRef key As _tagpropertykey, ByRef value As _tagpropertykey)
    Sub GetErrorValue(ByRef key As _tagpropertykey, ByRef pValue As Integer)
    Sub GetFloatValue(ByRef key As _tagpropertykey, ByRef pValue As Single)
    Sub GetGuidValue(ByRef key As _tagpropertykey, ByRef pValue As Guid)
    Sub SetGuidValue(ByRef key As _tagpropertykey, ByRef value As Guid)
    Sub GetIPortableDevicePropVariantCollectionValue(ByRef key As _tagpropertykey, ByRef ppValue As IPortableDevicePropVariantCollection)
    Sub SetIPortableDevicePropVariantCollectionValue(ByRef key As _tagpropertykey, ByVal pValue As IPortableDevicePropVariantCollection)
  End Interface

  Public Interface IEnumPortableDeviceObjectIDs
    Sub [Next](ByVal cObjects As UInteger, ByRef pObjIDs As String, ByRef pcFetched As UInteger)
  End Interface

  Public Interface IStream
    Sub RemoteRead(ByRef pv As Byte, ByVal cb As UInteger, ByRef pcbRead As UInteger)
    Sub RemoteWrite(ByRef pv As Byte, ByVal cb As UInteger, ByRef pcbWritten As UInteger)
    Sub Commit(ByVal grfCommitFlags As UInteger)
  End Interface

  Public Interface IPortableDeviceResources
    Sub GetSupportedResources(ByVal pszObjectID As String, ByRef ppKeys As IPortableDeviceKeyCollection)
    Sub GetStream(ByVal pszObjectID As String, ByRef key As _tagpropertykey, ByVal dwMode As UInteger, ByRef pdwOptimalBufferSize As UInteger, ByRef ppStream As IStream)
    Sub CreateResource(ByVal pResourceAttributes As IPortableDeviceValues, ByRef ppData As IStream, ByRef pdwOptimalWriteBufferSize As UInteger, ByRef ppszCookie As String)
  End Interface

  Public Interface IPortableDeviceProperties
    Sub GetValues(ByVal pszObjectID As String, ByVal pKeys As IPortableDeviceKeyCollection, ByRef ppValues As IPortableDeviceValues)
    Sub SetValues(ByVal pszObjectID As String, ByVal pValues As IPortableDeviceValues, ByRef ppResults As IPortableDeviceValues)
  End Interface

  Public Interface IPortableDeviceContent
    Sub EnumObjects(ByVal dwFlags As UInteger, ByVal pszParentObjectID As String, ByVal pFilter As IPortableDeviceValues, ByRef ppEnum As IEnumPortableDeviceObjectIDs)
    Sub Properties(ByRef ppProperties As IPortableDeviceProperties)
    Sub Transfer(ByRef ppResources As IPortableDeviceResources)
    Sub CreateObjectWithPropertiesOnly(ByVal pValues As IPortableDeviceValues, ByRef ppszObjectID As String)
    Sub CreateObjectWithPropertiesAndData(ByVal pValues As IPortableDeviceValues, ByRef ppData As IStream, ByRef pdwOptimalWriteBufferSize As UInteger, ByRef ppszCookie As String)
    Sub Delete(ByVal dwOptions As UInteger, ByVal pObjectIDs As IPortableDevicePropVariantCollection, ByRef ppResults As IPortableDevicePropVariantCollection)
    Sub Move(ByVal pObjectIDs As IPortableDevicePropVariantCollection, ByVal pszDestinationFolderObjectID As String, ByRef ppResults As IPortableDevicePropVariantCollection)
  End Interface

  Public Interface IPortableDeviceCapabilities
    Sub GetSupportedCommands(ByRef ppCommands As IPortableDeviceKeyCollection)
    Sub GetFunctionalCategories(ByRef ppCategories As IPortableDevicePropVariantCollection)
    Sub GetFunctionalObjects(ByRef Category As Guid, ByRef ppObjectIDs As IPortableDevicePropVariantCollection)
    Sub GetSupportedContentTypes(ByRef Category As Guid, ByRef ppContentTypes As IPortableDevicePropVariantCollection)
    Sub GetSupportedFormats(ByRef ContentType As Guid, ByRef ppFormats As IPortableDevicePropVariantCollection)
    Sub GetSupportedFormatProperties(ByRef Format As Guid, ByRef ppKeys As IPortableDeviceKeyCollection)
  End Interface

  Public Interface IPortableDeviceEventCallback
    Sub OnEvent(ByVal pEventParameters As IPortableDeviceValues)
  End Interface

  Public Interface IPortableDevice
    Sub Open(ByVal pszPnPDeviceID As String, ByVal pClientInfo As IPortableDeviceValues)
    Sub Content(ByRef ppContent As IPortableDeviceContent)
    Sub Capabilities(ByRef ppCapabilities As IPortableDeviceCapabilities)
    Sub Advise(ByVal dwFlags As UInteger, ByVal pCallback As IPortableDeviceEventCallback, ByVal pParameters As IPortableDeviceValues, ByRef ppszCookie As String)
    Sub Unadvise(ByVal pszCookie As String)
    Sub Close()
  End Interface

  Public Interface IPortableDeviceManager
    Sub GetDevices(ByRef pPnPDeviceIDs As Integer(), ByRef pcPnPDeviceIDs As UInteger)
    Sub RefreshDeviceList()
    Sub GetDeviceFriendlyName(ByVal pszPnPDeviceID As String, ByRef pDeviceFriendlyName As UShort(), ByRef pcchDeviceFriendlyName As UInteger)
    Sub GetDeviceProperty(ByVal pszPnPDeviceID As String, ByVal pszDevicePropertyName As String, ByRef pData As UShort(), ByRef pcbData As UInteger, ByRef pdwType As UInteger)
  End Interface

  ''' <summary>The device manager: there are no portable devices here, so it lists none.</summary>
  Public Class PortableDeviceManager
    Implements IPortableDeviceManager

    Public Sub GetDevices(ByRef pPnPDeviceIDs As Integer(), ByRef pcPnPDeviceIDs As UInteger) Implements IPortableDeviceManager.GetDevices
      ' The count is always 0 and the ID array is left as passed in, so callers find no device,
      ' unlike Windows, which gives the IDs of the connected portable devices.
      pcPnPDeviceIDs = 0
    End Sub

    ''' <summary>
    ''' The empty body does nothing, unlike Windows, which rebuilds the device list from the devices
    ''' then connected; GetDevices still gives none after it.
    ''' </summary>
    Public Sub RefreshDeviceList() Implements IPortableDeviceManager.RefreshDeviceList
    End Sub

    Public Sub GetDeviceFriendlyName(ByVal pszPnPDeviceID As String, ByRef pDeviceFriendlyName As UShort(), ByRef pcchDeviceFriendlyName As UInteger) Implements IPortableDeviceManager.GetDeviceFriendlyName
      Throw New COMException("No such portable device: " & pszPnPDeviceID)
    End Sub

    Public Sub GetDeviceProperty(ByVal pszPnPDeviceID As String, ByVal pszDevicePropertyName As String, ByRef pData As UShort(), ByRef pcbData As UInteger, ByRef pdwType As UInteger) Implements IPortableDeviceManager.GetDeviceProperty
      Throw New COMException("No such portable device: " & pszPnPDeviceID)
    End Sub
  End Class

  ''' <summary>A portable device: none can be opened here.</summary>
  Public Class PortableDevice
    Implements IPortableDevice

    Public Sub Open(ByVal pszPnPDeviceID As String, ByVal pClientInfo As IPortableDeviceValues) Implements IPortableDevice.Open
      ' Every ID fails here, unlike Windows, which opens a connected device by its ID. The device
      ' is never opened, so Content, Capabilities and Advise below always throw.
      Throw New COMException("No such portable device: " & pszPnPDeviceID)
    End Sub

    Public Sub Content(ByRef ppContent As IPortableDeviceContent) Implements IPortableDevice.Content
      Throw New COMException("The portable device is not open.")
    End Sub

    Public Sub Capabilities(ByRef ppCapabilities As IPortableDeviceCapabilities) Implements IPortableDevice.Capabilities
      Throw New COMException("The portable device is not open.")
    End Sub

    Public Sub Advise(ByVal dwFlags As UInteger, ByVal pCallback As IPortableDeviceEventCallback, ByVal pParameters As IPortableDeviceValues, ByRef ppszCookie As String) Implements IPortableDevice.Advise
      Throw New COMException("The portable device is not open.")
    End Sub

    Public Sub Unadvise(ByVal pszCookie As String) Implements IPortableDevice.Unadvise
    End Sub

    Public Sub Close() Implements IPortableDevice.Close
    End Sub
  End Class

End Namespace

Namespace PortableDeviceTypesLib

  ''' <summary>A collection of property keys, in the order they were added.</summary>
  Public Class PortableDeviceKeyCollectionClass
    Implements PortableDeviceApiLib.IPortableDeviceKeyCollection

    Private ReadOnly keys As New List(Of PortableDeviceApiLib._tagpropertykey)

    Public Sub GetCount(ByRef pcElems As UInteger) Implements PortableDeviceApiLib.IPortableDeviceKeyCollection.GetCount
      pcElems = CUInt(keys.Count)
    End Sub

    Public Sub GetAt(ByVal dwIndex As UInteger, ByRef pKey As PortableDeviceApiLib._tagpropertykey) Implements PortableDeviceApiLib.IPortableDeviceKeyCollection.GetAt
      pKey = keys(CInt(dwIndex))
    End Sub

    Public Sub Add(ByRef key As PortableDeviceApiLib._tagpropertykey) Implements PortableDeviceApiLib.IPortableDeviceKeyCollection.Add
      keys.Add(key)
    End Sub
  End Class

  ''' <summary>A collection of property values, in the order they were added.</summary>
  Public Class PortableDevicePropVariantCollectionClass
    Implements PortableDeviceApiLib.IPortableDevicePropVariantCollection

    Private ReadOnly values As New List(Of PortableDeviceApiLib.tag_inner_PROPVARIANT)

    Public Sub GetCount(ByRef pcElems As UInteger) Implements PortableDeviceApiLib.IPortableDevicePropVariantCollection.GetCount
      pcElems = CUInt(values.Count)
    End Sub

    Public Sub GetAt(ByVal dwIndex As UInteger, ByRef pValue As PortableDeviceApiLib.tag_inner_PROPVARIANT) Implements PortableDeviceApiLib.IPortableDevicePropVariantCollection.GetAt
      pValue = values(CInt(dwIndex))
    End Sub

    Public Sub Add(ByRef pValue As PortableDeviceApiLib.tag_inner_PROPVARIANT) Implements PortableDeviceApiLib.IPortableDevicePropVariantCollection.Add
      values.Add(pValue)
    End Sub
  End Class

  ''' <summary>A bag of property values by key.</summary>
  Public Class PortableDeviceValuesClass
    Implements PortableDeviceApiLib.IPortableDeviceValues

    Private Const VT_UI4 As UShort = 19, VT_UI8 As UShort = 21, VT_ERROR As UShort = 10
    Private Const VT_LPWSTR As UShort = 31, VT_CLSID As UShort = 72, VT_UNKNOWN As UShort = 13
    Private ReadOnly values As New Dictionary(Of PortableDeviceApiLib._tagpropertykey, PortableDeviceApiLib.tag_inner_PROPVARIANT)

    Private Sub Store(ByRef key As PortableDeviceApiLib._tagpropertykey, ByVal vt As UShort, ByVal value As Object)
      values(key) = New PortableDeviceApiLib.tag_inner_PROPVARIANT With {.vt = vt, .value = value}
    End Sub

    Private Function Fetch(ByRef key As PortableDeviceApiLib._tagpropertykey) As Object
      Dim v As PortableDeviceApiLib.tag_inner_PROPVARIANT
      If Not values.TryGetValue(key, v) Then Throw New COMException("Element not found.")
      Return v.value
    End Function

    Public Sub GetCount(ByRef pcelt As UInteger) Implements PortableDeviceApiLib.IPortableDeviceValues.GetCount
      pcelt = CUInt(values.Count)
    End Sub

    Public Sub GetValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef pValue As PortableDeviceApiLib.tag_inner_PROPVARIANT) Implements PortableDeviceApiLib.IPortableDeviceValues.GetValue
      If Not values.TryGetValue(key, pValue) Then Throw New COMException("Element not found.")
    End Sub

    Public Sub SetValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef pValue As PortableDeviceApiLib.tag_inner_PROPVARIANT) Implements PortableDeviceApiLib.IPortableDeviceValues.SetValue
      values(key) = pValue
    End Sub

    Public Sub GetStringValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef pValue As String) Implements PortableDeviceApiLib.IPortableDeviceValues.GetStringValue
      pValue = CStr(Fetch(key))
    End Sub

    Public Sub SetStringValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByVal value As String) Implements PortableDeviceApiLib.IPortableDeviceValues.SetStringValue
      Store(key, VT_LPWSTR, value)
    End Sub

    Public Sub GetUnsignedIntegerValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef pValue As UInteger) Implements PortableDeviceApiLib.IPortableDeviceValues.GetUnsignedIntegerValue
      pValue = CUInt(Fetch(key))
    End Sub

    Public Sub SetUnsignedIntegerValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByVal value As UInteger) Implements PortableDeviceApiLib.IPortableDeviceValues.SetUnsignedIntegerValue
      Store(key, VT_UI4, value)
    End Sub

    Public Sub GetSignedIntegerValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef pValue As Integer) Implements PortableDeviceApiLib.IPortableDeviceValues.GetSignedIntegerValue
      pValue = CInt(Fetch(key))
    End Sub

    Public Sub GetUnsignedLargeIntegerValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef pValue As ULong) Implements PortableDeviceApiLib.IPortableDeviceValues.GetUnsignedLargeIntegerValue
      pValue = CULng(Fetch(key))
    End Sub

    Public Sub SetUnsignedLargeIntegerValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByVal value As ULong) Implements PortableDeviceApiLib.IPortableDeviceValues.SetUnsignedLargeIntegerValue
      Store(key, VT_UI8, value)
    End Sub

    Public Sub SetKeyValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef value As PortableDeviceApiLib._tagpropertykey) Implements PortableDeviceApiLib.IPortableDeviceValues.SetKeyValue
      Store(key, VT_UNKNOWN, value)
    End Sub

    ''' <summary>The error code stored for a key (a value bag of results): 0 when none.</summary>
    Public Sub GetErrorValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef pValue As Integer) Implements PortableDeviceApiLib.IPortableDeviceValues.GetErrorValue
      Dim v As PortableDeviceApiLib.tag_inner_PROPVARIANT
      ' A key stored with a variant type other than VT_ERROR also gives 0 here, and a missing key
      ' gives 0 where Windows returns an error for a key it cannot find.
      pValue = If(values.TryGetValue(key, v) AndAlso v.vt = VT_ERROR, CInt(v.value), 0)
    End Sub

    Public Sub GetFloatValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef pValue As Single) Implements PortableDeviceApiLib.IPortableDeviceValues.GetFloatValue
      pValue = CSng(Fetch(key))
    End Sub

    Public Sub GetGuidValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef pValue As Guid) Implements PortableDeviceApiLib.IPortableDeviceValues.GetGuidValue
      pValue = CType(Fetch(key), Guid)
    End Sub

    Public Sub SetGuidValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef value As Guid) Implements PortableDeviceApiLib.IPortableDeviceValues.SetGuidValue
      Store(key, VT_CLSID, value)
    End Sub

    Public Sub GetIPortableDevicePropVariantCollectionValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByRef ppValue As PortableDeviceApiLib.IPortableDevicePropVariantCollection) Implements PortableDeviceApiLib.IPortableDeviceValues.GetIPortableDevicePropVariantCollectionValue
      ppValue = CType(Fetch(key), PortableDeviceApiLib.IPortableDevicePropVariantCollection)
    End Sub

    Public Sub SetIPortableDevicePropVariantCollectionValue(ByRef key As PortableDeviceApiLib._tagpropertykey, ByVal pValue As PortableDeviceApiLib.IPortableDevicePropVariantCollection) Implements PortableDeviceApiLib.IPortableDeviceValues.SetIPortableDevicePropVariantCollectionValue
      Store(key, VT_UNKNOWN, pValue)
    End Sub
  End Class

  ''' <summary>The creatable name of the property bag.</summary>
  Public Class PortableDeviceValues
    Inherits PortableDeviceValuesClass
  End Class

End Namespace
