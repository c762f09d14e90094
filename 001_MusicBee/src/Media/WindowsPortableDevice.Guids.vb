Namespace Media

  ''' <summary>
  ''' The Windows Portable Devices content type, functional category and object format ids that
  ''' the device code passes to and compares with the device (values of the Windows SDK). Object
  ''' formats are the MTP format code in the first four hex digits of one common id.
  ''' </summary>
  Friend Module PortableDeviceGuids
    ''' <summary>
    ''' The device code compares values read from the device with these ids by equality, so each one
    ''' must match the SDK value exactly.
    ''' </summary>
    Public ReadOnly WPD_CONTENT_TYPE_FUNCTIONAL_OBJECT As New Guid("99ED0160-17FF-4C44-9D98-1D7A6F941921")
    Public ReadOnly WPD_CONTENT_TYPE_FOLDER As New Guid("27E2E392-A111-48E0-AB0C-E17705A05F85")
    Public ReadOnly WPD_CONTENT_TYPE_IMAGE As New Guid("EF2107D5-A52A-4243-A26B-62D4176D7603")
    Public ReadOnly WPD_CONTENT_TYPE_AUDIO As New Guid("4AD2C85E-5E2D-45E5-8864-4F229E3C6CF0")
    Public ReadOnly WPD_CONTENT_TYPE_VIDEO As New Guid("9261B03C-3D78-4519-85E3-02C5E1F50BB9")
    Public ReadOnly WPD_CONTENT_TYPE_PLAYLIST As New Guid("1A33F7E4-AF13-48F5-994E-77369DFE04A3")
    Public ReadOnly WPD_CONTENT_TYPE_AUDIO_ALBUM As New Guid("AA18737E-5009-48FA-AE21-85F24383B4E6")
    Public ReadOnly WPD_CONTENT_TYPE_UNSPECIFIED As New Guid("28D8D31E-249C-454E-AABC-34883168E634")

    Public ReadOnly WPD_FUNCTIONAL_CATEGORY_ALL As New Guid("2D8A6512-A74C-448E-BA8A-F4AC07C49399")
    Public ReadOnly WPD_FUNCTIONAL_CATEGORY_STORAGE As New Guid("23F05BBC-15DE-4C2A-A55B-A9AF5CE412EF")

    ''' <summary>
    ''' DeviceEventCallback.OnEvent compares each event id with this one.
    ''' </summary>
    Public ReadOnly WPD_EVENT_DEVICE_REMOVED As New Guid("E4CBCA1B-6918-48B9-85EE-02BE7C850AF9")

    ''' <summary>
    ''' Each format id is built by ObjectFormat from its MTP format code.
    ''' </summary>
    Public ReadOnly WPD_OBJECT_FORMAT_EXIF As Guid = ObjectFormat(&H3801)
    Public ReadOnly WPD_OBJECT_FORMAT_BMP As Guid = ObjectFormat(&H3804)
    Public ReadOnly WPD_OBJECT_FORMAT_GIF As Guid = ObjectFormat(&H3807)
    Public ReadOnly WPD_OBJECT_FORMAT_JFIF As Guid = ObjectFormat(&H3808)
    Public ReadOnly WPD_OBJECT_FORMAT_PNG As Guid = ObjectFormat(&H380B)
    Public ReadOnly WPD_OBJECT_FORMAT_WAVE As Guid = ObjectFormat(&H3008)
    Public ReadOnly WPD_OBJECT_FORMAT_MP3 As Guid = ObjectFormat(&H3009)
    Public ReadOnly WPD_OBJECT_FORMAT_WMA As Guid = ObjectFormat(&HB901)
    Public ReadOnly WPD_OBJECT_FORMAT_OGG As Guid = ObjectFormat(&HB902)
    Public ReadOnly WPD_OBJECT_FORMAT_AAC As Guid = ObjectFormat(&HB903)
    Public ReadOnly WPD_OBJECT_FORMAT_FLAC As Guid = ObjectFormat(&HB906)
    Public ReadOnly WPD_OBJECT_FORMAT_ABSTRACT_AUDIO_ALBUM As Guid = ObjectFormat(&HBA03)
    Public ReadOnly WPD_OBJECT_FORMAT_PLAPLAYLIST As Guid = ObjectFormat(&HBA05)

    ''' <summary>
    ''' The code goes into the top 16 bits of the first field, and the rest is the same for every
    ''' format, so &amp;H3009 gives &amp;H30090000. Codes from &amp;H8000 up, such as &amp;HB901,
    ''' give a negative Integer, but the Guid keeps its bits, so the id still starts with B9010000.
    ''' </summary>
    Private Function ObjectFormat(ByVal mtpFormatCode As Integer) As Guid
      Return New Guid(mtpFormatCode << 16, &HAE6CS, &H4804S, &H98, &HBA, &HC5, &H7B, &H46, &H96, &H5F, &HE7)
    End Function
  End Module

End Namespace
