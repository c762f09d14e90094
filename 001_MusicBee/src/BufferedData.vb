''' <summary>
''' Pairs a byte array with a count of the bytes that are valid, so a buffer that is larger than its
''' data can be passed around without copying. A default instance, and one built from Nothing or an
''' empty array, has Length 0.
''' </summary>
Friend Structure BufferedData
    Public Value() As Byte
    Public Length As Integer

    Public Sub New(ByVal value As Byte())
        If value IsNot Nothing Then
            Me.Value = value
            Me.Length = value.Length
        End If
    End Sub

    Public Sub New(ByVal stream As IO.MemoryStream)
        ' GetBuffer shares the stream's backing array, which can be longer than the stream, so
        ' Length is kept separately.
        Value = stream.GetBuffer
        Length = CInt(stream.Length)
    End Sub

    Public Sub New(ByVal value As Byte(), ByVal length As Integer)
        Me.Value = value
        Me.Length = length
    End Sub

    Public ReadOnly Property IsNothing As Boolean
        Get
            Return (Length = 0)
        End Get
    End Property

    Public ReadOnly Property HasValue As Boolean
        Get
            Return (Length > 0)
        End Get
    End Property

    Public Function ToArray() As Byte()
        If Value Is Nothing Then Return Nothing
        ' Returns Value itself, not a copy, when Length covers the whole array.
        If Length >= Value.Length Then Return Value
        Dim byteArray(Length - 1) As Byte
        Array.Copy(Value, byteArray, Length)
        Return byteArray
    End Function
End Structure
