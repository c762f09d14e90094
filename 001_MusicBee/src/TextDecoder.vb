' Converts between byte buffers and strings for the encodings named by BitConverterEncoding: Iso
' through DefaultEncoding, UTF-16 with an optional byte order mark, big-endian UTF-16, and UTF-8.
' The ReadString overloads all go to one private method that reads terminated text from an offset
' and reports through endIndex where the next field begins. ReadFixedString instead reads within a
' field of given length. The GetBytes methods do the reverse, picking UTF-16 when any character is
' above 127 unless an encoding is given. The terminator variants append a zero byte or a zero
' pair.
Imports System.Text

Friend NotInheritable Class TextDecoder
    ''' <summary>
    ''' Shared and writable, so changing it affects every Iso read and write made through this
    ''' class.
    ''' </summary>
    Public Shared DefaultEncoding As Encoding = Encoding.Default
    Public Sub New()
    End Sub
    Public Shared Function ReadString(ByVal data() As Byte, ByVal offset As Integer, ByVal textEncoding As BitConverterEncoding) As String
        Dim endIndex As Integer
        ' These overloads discard the end index; only the ByRef overload gives it to the caller.
        Return ReadString(data, offset, textEncoding, False, endIndex)
    End Function
    Public Shared Function ReadString(ByVal data() As Byte, ByVal offset As Integer, ByVal textEncoding As BitConverterEncoding, ByVal ignoreTerminator As Boolean) As String
        Dim endIndex As Integer
        Return ReadString(data, offset, textEncoding, ignoreTerminator, endIndex)
    End Function
    Public Shared Function ReadString(ByVal data() As Byte, ByVal offset As Integer, ByVal textEncoding As BitConverterEncoding, ByRef endIndex As Integer) As String
        Return ReadString(data, offset, textEncoding, False, endIndex)
    End Function
    Private Shared Function ReadString(ByVal data() As Byte, ByVal offset As Integer, ByVal textEncoding As BitConverterEncoding, ByVal ignoreTerminator As Boolean, ByRef endIndex As Integer) As String
        ' An offset at or past the end gives empty text and sets endIndex to the data length.
        If offset >= data.Length Then
            endIndex = data.Length
            Return ""
        End If
        ' Iso data whose bytes 1 and 2 are zero and whose byte 4 is 1 is read as UTF-16 from byte
        ' 5, whatever offset was passed in.
        If textEncoding = BitConverterEncoding.Iso AndAlso data.Length > 4 AndAlso data(1) = 0 AndAlso data(2) = 0 AndAlso data(4) = 1 Then
            offset = 5
            textEncoding = BitConverterEncoding.UTF16
        End If
        Select Case textEncoding
            Case BitConverterEncoding.Iso
                Dim textByteCount As Integer
                ' With ignoreTerminator everything from offset to the end is decoded, and endIndex
                ' is not written.
                If ignoreTerminator Then
                    textByteCount = data.Length - offset
                Else
                    ' Text ends at the first zero byte, or at the end of data. For "AB" followed
                    ' by 0 at offset 0: textByteCount 2, endIndex 3. Without a zero, endIndex lands one
                    ' past data.Length.
                    textByteCount = Array.IndexOf(Of Byte)(data, 0, offset, data.Length - offset) - offset
                    If textByteCount < 0 Then textByteCount = data.Length - offset
                    endIndex = offset + textByteCount + 1
                End If
                Return TextDecoder.DefaultEncoding.GetString(data, offset, textByteCount)
            Case BitConverterEncoding.UTF16
                Dim encodingToUse As Encoding, textByteCount As Integer
                ' Fewer than two bytes left, or an immediate zero pair, gives empty text with
                ' endIndex just past a two-byte terminator.
                If offset + 1 >= data.Length OrElse (data(offset) = 0 AndAlso data(offset + 1) = 0) Then endIndex = offset + 2 : Return ""
                encodingToUse = System.Text.Encoding.Unicode
                Dim textStart As Integer = offset
                ' A leading FE FF switches to big-endian and FF FE keeps little-endian; either
                ' mark is skipped, and with no mark little-endian is assumed.
                If data(textStart) = &HFE AndAlso data(textStart + 1) = &HFF Then
                    textStart = textStart + 2
                    encodingToUse = System.Text.Encoding.BigEndianUnicode
                ElseIf data(textStart) = &HFF AndAlso data(textStart + 1) = &HFE Then
                    textStart = textStart + 2
                End If
                ' Decodes every piece between zero pairs, each with its own byte order mark, and
                ' joins the pieces with a null character; FF FE 41 00 00 00 FF FE 42 00 gives "A",
                ' a null, then "B".
                If ignoreTerminator Then
                    Dim joined As String = ""
                    Dim index As Integer
                    For index = textStart To data.Length - 2 Step 2
                        If data(index) = 0 AndAlso data(index + 1) = 0 Then
                            If joined.Length > 0 Then joined &= vbNullChar
                            textByteCount = index - textStart
                            ' Odd byte counts are rounded down to whole UTF-16 code units.
                            If textByteCount Mod 2 <> 0 Then textByteCount -= 1
                            joined &= encodingToUse.GetString(data, textStart, textByteCount)
                            textStart = index + 2
                            ' The terminator ends the buffer, so nothing follows and the joined
                            ' text is returned.
                            If textStart + 1 >= data.Length Then
                                Return joined
                            Else
                                If data(textStart) = &HFE AndAlso data(textStart + 1) = &HFF Then
                                    textStart += 2
                                    encodingToUse = System.Text.Encoding.BigEndianUnicode
                                ElseIf data(textStart) = &HFF AndAlso data(textStart + 1) = &HFE Then
                                    textStart += 2
                                    encodingToUse = System.Text.Encoding.Unicode
                                Else
                                    ' With no new mark, little-endian is assumed again even if the
                                    ' previous piece was big-endian.
                                    encodingToUse = System.Text.Encoding.Unicode
                                End If
                            End If
                        End If
                    Next index
                    ' Trailing text without a final zero pair is appended as one more piece after
                    ' a separator.
                    If textStart + 1 < data.Length Then
                        If joined.Length > 0 Then joined &= vbNullChar
                        textByteCount = data.Length - textStart
                        If textByteCount Mod 2 <> 0 Then
                            textByteCount -= 1
                        End If
                        joined &= encodingToUse.GetString(data, textStart, textByteCount)
                    End If
                    Return joined
                Else
                    ' Without a zero pair the text runs to the end of the buffer; with one, only
                    ' the bytes before it are decoded.
                    textByteCount = data.Length - textStart
                    Dim index As Integer
                    For index = textStart To data.Length - 2 Step 2
                        If data(index) = 0 AndAlso data(index + 1) = 0 Then
                            textByteCount = index - textStart
                            Exit For
                        End If
                    Next index
                    If textByteCount Mod 2 <> 0 Then
                        textByteCount -= 1
                    End If
                    ' endIndex skips the two terminator bytes: mark at 0, 41 00 at 2 and the zero
                    ' pair at 4 give endIndex 6.
                    endIndex = textStart + textByteCount + 2
                    Return encodingToUse.GetString(data, textStart, textByteCount)
                End If
            ' No byte order mark is looked for here; text runs from offset to the first zero pair
            ' on an even step from offset.
            Case BitConverterEncoding.Utf16be
                Dim index As Integer
                Dim textByteCount As Integer = data.Length - offset
                If Not ignoreTerminator Then
                    For index = offset To data.Length - 2 Step 2
                        If data(index) = 0 AndAlso data(index + 1) = 0 Then
                            textByteCount = index - offset
                            Exit For
                        End If
                    Next index
                End If
                If textByteCount Mod 2 <> 0 Then textByteCount -= 1
                endIndex = offset + textByteCount + 2
                Return System.Text.Encoding.BigEndianUnicode.GetString(data, offset, textByteCount)
            Case BitConverterEncoding.UTF8
                Dim textByteCount As Integer
                If ignoreTerminator Then
                    textByteCount = data.Length - offset
                Else
                    ' A single zero byte ends the text, as with Iso; UTF-8 produces a zero byte
                    ' only for the null character itself.
                    textByteCount = Array.IndexOf(Of Byte)(data, 0, offset, data.Length - offset) - offset
                    If textByteCount < 0 Then textByteCount = data.Length - offset
                    endIndex = offset + textByteCount + 1
                End If
                Return System.Text.Encoding.UTF8.GetString(data, offset, textByteCount)
            Case Else
                ' Any other encoding consumes one byte and returns empty text.
                endIndex = offset + 1
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' endIndexOfData acts as the field length in bytes counted from offset, and no end index is
    ''' reported back.
    ''' </summary>
    Public Shared Function ReadFixedString(ByVal data() As Byte, ByVal offset As Integer, ByVal endIndexOfData As Integer, ByVal textEncoding As BitConverterEncoding) As String
        Dim i As Integer
        If offset >= data.Length Then Return ""
        Select Case textEncoding
            Case BitConverterEncoding.Iso
                ' A zero byte inside the field ends the text; otherwise the whole field length is
                ' decoded.
                Dim index As Integer = Array.IndexOf(Of Byte)(data, 0, offset, endIndexOfData) - offset
                If index < 0 Then index = endIndexOfData
                Return TextDecoder.DefaultEncoding.GetString(data, offset, index)
            Case BitConverterEncoding.UTF16
                ' The field is read as a two-byte mark followed by text, so at most length minus 2
                ' bytes are decoded; in a 10-byte field with a zero pair at offset+6, 4 bytes are
                ' decoded.
                Dim textByteCount As Integer = endIndexOfData - 2
                For i = offset + 2 To offset + endIndexOfData - 2 Step 2
                    If data(i) = 0 AndAlso data(i + 1) = 0 Then textByteCount = i - offset - 2 : Exit For
                Next i
                ' Only the first mark byte is checked: FE means big-endian, and any other value
                ' means little-endian.
                If data(offset) = &HFE Then
                    Return System.Text.Encoding.BigEndianUnicode.GetString(data, offset + 2, textByteCount)
                Else
                    Return System.Text.Encoding.Unicode.GetString(data, offset + 2, textByteCount)
                End If
            Case BitConverterEncoding.Utf16be
                Dim textByteCount As Integer = endIndexOfData
                For i = offset To offset + endIndexOfData - 2 Step 2
                    If data(i) = 0 AndAlso data(i + 1) = 0 Then textByteCount = i - offset : Exit For
                Next i
                Return System.Text.Encoding.BigEndianUnicode.GetString(data, offset, textByteCount)
            Case BitConverterEncoding.UTF8
                Dim index As Integer = Array.IndexOf(Of Byte)(data, 0, offset, endIndexOfData) - offset
                If index < 0 Then index = endIndexOfData
                Return System.Text.Encoding.UTF8.GetString(data, offset, index)
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Any character above 127 needs UTF-16; empty or pure ASCII text stays Iso.
    ''' </summary>
    Public Shared Function GetRequiredEncoding(text As String) As BitConverterEncoding
        For i As Integer = 0 To text.Length - 1
            If text(i) > Chr(127) Then Return BitConverterEncoding.UTF16
        Next i
        Return BitConverterEncoding.Iso
    End Function
    Public Shared Function GetBytes(text As String) As Byte()
        Dim textEncoding As BitConverterEncoding = BitConverterEncoding.Iso
        For index As Integer = 0 To text.Length - 1
            If text(index) > Chr(127) Then
                textEncoding = BitConverterEncoding.UTF16
                Exit For
            End If
        Next
        If textEncoding = BitConverterEncoding.UTF16 Then
            ' The output is the little-endian mark followed by the UTF-16 bytes, which ReadString
            ' recognises when reading UTF-16.
            Dim encodingPreamble As Byte() = System.Text.Encoding.Unicode.GetPreamble
            Dim encodedText As Byte() = System.Text.Encoding.Unicode.GetBytes(text)
            Dim newArray(encodingPreamble.Length + encodedText.Length - 1) As Byte
            Array.Copy(encodingPreamble, 0, newArray, 0, encodingPreamble.Length)
            Array.Copy(encodedText, 0, newArray, encodingPreamble.Length, encodedText.Length)
            Return newArray
        End If
        ' Text with no character above 127 is encoded with DefaultEncoding and no mark.
        Return TextDecoder.DefaultEncoding.GetBytes(text)
    End Function
    Public Shared Function GetBytes(text As String, textEncoding As BitConverterEncoding) As Byte()
        Select Case textEncoding
            Case BitConverterEncoding.Iso
                Return TextDecoder.DefaultEncoding.GetBytes(text)
            Case BitConverterEncoding.UTF16
                Dim encodingPreamble As Byte() = System.Text.Encoding.Unicode.GetPreamble
                Dim encodedText As Byte() = System.Text.Encoding.Unicode.GetBytes(text)
                Dim newArray(encodingPreamble.Length + encodedText.Length - 1) As Byte
                Array.Copy(encodingPreamble, 0, newArray, 0, encodingPreamble.Length)
                Array.Copy(encodedText, 0, newArray, encodingPreamble.Length, encodedText.Length)
                Return newArray
            Case BitConverterEncoding.Utf16be
                ' Big-endian output has no mark, which matches the Utf16be reader that expects
                ' none.
                Return System.Text.Encoding.BigEndianUnicode.GetBytes(text)
            Case BitConverterEncoding.UTF8
                Return System.Text.Encoding.UTF8.GetBytes(text)
            Case Else
                ' An unknown encoding gives Nothing rather than an empty array.
                Return Nothing
        End Select
    End Function
    Public Shared Function GetBytesWithTerminator(text As String, terminate As Boolean) As Byte()
        If terminate Then
            Dim i As Integer
            Dim textEncoding As BitConverterEncoding = BitConverterEncoding.Iso
            For i = 0 To text.Length - 1
                If text(i) > Chr(127) Then
                    textEncoding = BitConverterEncoding.UTF16
                    Exit For
                End If
            Next
            If textEncoding = BitConverterEncoding.UTF16 Then
                Dim encodingPreamble As Byte() = System.Text.Encoding.Unicode.GetPreamble
                Dim encodedText As Byte() = System.Text.Encoding.Unicode.GetBytes(text)
                ' The array is two bytes larger than the mark plus the text, and those two extra
                ' bytes stay zero as the terminator.
                Dim newArray(encodingPreamble.Length + encodedText.Length + 2 - 1) As Byte
                Array.Copy(encodingPreamble, 0, newArray, 0, encodingPreamble.Length)
                Array.Copy(encodedText, 0, newArray, encodingPreamble.Length, encodedText.Length)
                Return newArray
            Else
                Dim newArray As Byte() = TextDecoder.DefaultEncoding.GetBytes(text)
                ' ReDim Preserve with the old length as the new upper bound adds exactly one zero
                ' byte, so "AB" becomes 3 bytes ending in 0.
                ReDim Preserve newArray(newArray.Length)
                Return newArray
            End If
        Else
            ' Without a terminator the result is the same as GetBytes, including its own choice of
            ' encoding.
            Return GetBytes(text)
        End If
    End Function
    Public Shared Function GetBytesWithTerminator(text As String, textEncoding As BitConverterEncoding, terminate As Boolean) As Byte()
        If terminate Then
            Select Case textEncoding
                Case BitConverterEncoding.Iso
                    Dim newArray As Byte() = TextDecoder.DefaultEncoding.GetBytes(text)
                    ReDim Preserve newArray(newArray.Length)
                    Return newArray
                Case BitConverterEncoding.UTF16
                    Dim encodingPreamble As Byte() = System.Text.Encoding.Unicode.GetPreamble
                    Dim encodedText As Byte() = System.Text.Encoding.Unicode.GetBytes(text)
                    Dim newArray(encodingPreamble.Length + encodedText.Length + 2 - 1) As Byte
                    Array.Copy(encodingPreamble, 0, newArray, 0, encodingPreamble.Length)
                    Array.Copy(encodedText, 0, newArray, encodingPreamble.Length, encodedText.Length)
                    Return newArray
                Case BitConverterEncoding.Utf16be
                    Dim newArray As Byte() = System.Text.Encoding.BigEndianUnicode.GetBytes(text)
                    ' An upper bound of Length + 1 adds two zero bytes, the UTF-16 terminator.
                    ReDim Preserve newArray(newArray.Length + 1)
                    Return newArray
                Case BitConverterEncoding.UTF8
                    Dim newArray As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
                    ' UTF-8 gets a single zero byte, which matches the zero-byte search in
                    ' ReadString.
                    ReDim Preserve newArray(newArray.Length)
                    Return newArray
                Case Else
                    Return Nothing
            End Select
        Else
            Return GetBytes(text, textEncoding)
        End If
    End Function
End Class
