''' <summary>A byte array with a used length</summary>
Friend Structure ByteBuffer

    ''' <summary>
    ''' Data can be longer than Length; only the first Length bytes are content.
    ''' </summary>
    Public Data As Byte()
    Public Length As Int32

    ''' <summary>
    ''' With a Nothing array both fields keep their defaults: Data is Nothing and Length is 0.
    ''' </summary>
    Public Sub New(ByVal bytes As Byte())
        If bytes IsNot Nothing Then
            Data = bytes
            Length = bytes.Length
        End If
    End Sub

    Public Sub New(ByVal stream As IO.MemoryStream)
        ' GetBuffer returns the stream's internal buffer, which can be larger than what was
        ' written, so Length is taken from stream.Length.
        Data = stream.GetBuffer()
        Length = CInt(stream.Length)
    End Sub

    Public Sub New(ByVal bytes As Byte(), ByVal byteCount As Int32)
        Data = bytes
        Length = byteCount
    End Sub

    Public Function IsEmpty() As Boolean
        Return Length = 0
    End Function

    Public Function HasData() As Boolean
        Return Length > 0
    End Function

    ''' <summary>
    ''' Returns Data itself when all of it is used, otherwise a copy trimmed to Length bytes.
    ''' </summary>
    Public Function ToArray() As Byte()
        Dim result As Byte()
        If Data Is Nothing Then
            result = Nothing
        ElseIf Length >= Data.Length Then
            result = Data
        Else
            Dim copy(Length - 1) As Byte
            Array.Copy(Data, copy, Length)
            result = copy
        End If
        Return result
    End Function

End Structure
