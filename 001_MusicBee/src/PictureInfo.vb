''' <summary>
''' Pairs image bytes in Data with an ArtworkLink descriptor that records the picture type and embed
''' mode; constructors without a link default to embedding in the file. Format-based helpers ask
''' ImageLoader for the format, map PNG, GIF and BMP explicitly and treat anything else as JPEG.
''' Equality compares only the image bytes, never the descriptor, and counts a Nothing instance as
''' equal to one whose buffer is empty.
''' </summary>
Friend NotInheritable Class PictureInfo
    Implements IEquatable(Of PictureInfo)

    Public Data As ByteBuffer

    Public Descriptor As ArtworkLink

    Private Shared pictureDesc() As String

    Public Sub New()
        Descriptor = New ArtworkLink With {.Holder = PictureType.Unknown, .EmbedMode = ArtworkSource2.EmbedInFile}
    End Sub

    Public Sub New(ByVal type As PictureType)
        Descriptor = New ArtworkLink With {.Holder = type, .EmbedMode = ArtworkSource2.EmbedInFile}
    End Sub

    Public Sub New(ByVal type As PictureType, ByVal pic As ByteBuffer)
        Descriptor = New ArtworkLink With {.Holder = type, .EmbedMode = ArtworkSource2.EmbedInFile}
        Data = pic
    End Sub

    Public Sub New(ByVal file As ArtworkLink, Optional ByVal buffer As ByteBuffer = Nothing)
        Descriptor = New ArtworkLink
        Descriptor = file
        Data = buffer
    End Sub

    Public Function Clone() As PictureInfo
        Return New PictureInfo(Descriptor, Data)
    End Function

    Public Function GetFormat() As ArtworkFormat
        Return ImageLoader.GetFormat(Data)
    End Function

    Public Function GetMimeType() As String
        Select Case GetFormat()
            Case ArtworkFormat.Png
                Return "image/png"
            Case ArtworkFormat.Gif
                Return "image/gif"
            Case ArtworkFormat.Bmp
                Return "image/bmp"
            ' Unrecognised formats fall back to JPEG, matching the ".jpg" default in GetExtension.
            Case Else
                Return "image/jpeg"
        End Select
    End Function

    Public Function GetSize() As Size
        ' Without an argument the size is requested with exact set to True.
        Return ImageLoader.GetImageSize(Data, True)
    End Function

    Public Function GetSize(ByVal exact As Boolean) As Size
        Return ImageLoader.GetImageSize(Data, exact)
    End Function

    Public Function GetExtension() As String
        Return GetExtension(GetFormat())
    End Function

    Public Shared Function GetExtension(ByVal format As ArtworkFormat) As String
        Select Case format
            Case ArtworkFormat.Png
                Return ".png"
            Case ArtworkFormat.Gif
                Return ".gif"
            Case ArtworkFormat.Bmp
                Return ".bmp"
            Case Else
                Return ".jpg"
        End Select
    End Function

    Public Shared Function FromByte(ByVal value As Byte) As PictureType
        ' Plain enum cast, so a byte outside the defined PictureType values still becomes a
        ' PictureType with that numeric value.
        Return CType(value, PictureType)
    End Function

    Public Shared Function GetPictureTypeName(ByVal type As PictureType) As String
        ' Names for types 3 to 20 are built once on the first call into a 21-slot array, each
        ' localised text falling back to the enum's description; slots 0 to 2 stay unfilled.
        If pictureDesc Is Nothing Then
            pictureDesc = New String(20) {}
            For i As Integer = 3 To 20
                pictureDesc(i) = Localiser.GetText("Main.picture." & CStr(i), EnumHelper.GetDescription(CType(CByte(i), PictureType)))
            Next
        End If
        ' Types outside the cached range, e.g. 2 or 21, are rejected before indexing; type 5
        ' returns pictureDesc(5).
        If CByte(type) < 3 OrElse CByte(type) > 20 Then
            Return ""
        End If
        Return pictureDesc(CByte(type))
    End Function

    Public Function ToBitmap() As Bitmap
        Return ImageLoader.LoadBitmap(Data)
    End Function

    Public Shared Function AreEqual(ByVal first As PictureInfo, ByVal second As PictureInfo) As Boolean
        ' A Nothing first matches a Nothing second or one holding zero bytes; otherwise the
        ' instance Equals decides.
        If first Is Nothing Then
            Return second Is Nothing OrElse second.Data.Length = 0
        End If
        Return first.Equals(second)
    End Function

    Public Overloads Function Equals(ByVal other As PictureInfo) As Boolean Implements IEquatable(Of PictureInfo).Equals
        If other Is Nothing Then
            ' Counterpart of the rule above: this instance equals Nothing when its buffer is
            ' empty.
            Return Data.Length = 0
        End If
        Return AreEqual(Data, other.Data)
    End Function

    Public Shared Function AreEqual(ByVal first As ByteBuffer, ByVal second As ByteBuffer) As Boolean
        ' Two buffers with no backing array are equal, and one with and one without are not;
        ' otherwise lengths must match and bytes are compared from the end backwards, stopping at
        ' the first difference.
        If first.Data Is Nothing Then
            Return second.Data Is Nothing
        End If
        If second.Data Is Nothing Then
            Return False
        End If
        If first.Length <> second.Length Then
            Return False
        End If
        For i As Integer = first.Length - 1 To 0 Step -1
            If first.Data(i) <> second.Data(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same rule as the shared AreEqual for PictureInfo, so = and &lt;&gt; agree with it.
    ''' </summary>
    Public Shared Operator =(ByVal first As PictureInfo, ByVal second As PictureInfo) As Boolean
        If first Is Nothing Then
            Return second Is Nothing OrElse second.Data.Length = 0
        End If
        Return first.Equals(second)
    End Operator

    Public Shared Operator <>(ByVal first As PictureInfo, ByVal second As PictureInfo) As Boolean
        Return Not (first = second)
    End Operator

End Class
