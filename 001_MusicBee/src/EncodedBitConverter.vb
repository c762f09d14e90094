''' <summary>
''' Converts between strings and their byte forms in tag data, with a BitConverterEncoding choosing
''' single-byte, UTF-16 with a byte-order mark, UTF-16 big-endian or UTF-8. The public readers
''' funnel into one private GetString. It stops at the encoding's null terminator unless nulls are
''' allowed, and it can report where the string and its terminator end. A separate overload reads
''' within a fixed byte budget. The writers pick or take an encoding and can append the matching
''' terminator, so their output reads back through GetString with the same encoding.
''' </summary>
Friend Class EncodedBitConverter
    ''' <summary>
    ''' Every Iso read and write uses this shared, replaceable encoder, which is the system default
    ''' code page until it is changed.
    ''' </summary>
    Public Shared IsoEncoder As System.Text.Encoding = System.Text.Encoding.Default

    Public Shared Function GetString(bytes() As Byte, offset As Integer, textEncoding As BitConverterEncoding) As String
        Dim i As Integer
        Return GetString(bytes, offset, textEncoding, False, i)
    End Function

    Public Shared Function GetString(bytes() As Byte, offset As Integer, textEncoding As BitConverterEncoding, allowNullChar As Boolean) As String
        Dim i As Integer
        Return GetString(bytes, offset, textEncoding, allowNullChar, i)
    End Function

    Public Shared Function GetString(bytes() As Byte, offset As Integer, textEncoding As BitConverterEncoding, ByRef endingOffset As Integer) As String
        Return GetString(bytes, offset, textEncoding, False, endingOffset)
    End Function

    ''' <summary>
    ''' endingOffset is the index just past the string and its terminator, so the next field can be
    ''' read from there. With allowNullChar the text runs to the end of the array, and the Iso,
    ''' Utf16 and Utf8 paths leave endingOffset unchanged. An offset at or past the end gives an
    ''' empty string with endingOffset equal to the array length.
    ''' </summary>
    Private Shared Function GetString(bytes() As Byte, offset As Integer, textEncoding As BitConverterEncoding, allowNullChar As Boolean, ByRef endingOffset As Integer) As String
        Dim len As Integer
        If offset >= bytes.Length Then
            endingOffset = bytes.Length
            Return ""
        End If
        ' For Iso text, zero bytes at fixed positions 1 and 2 plus a 1 at position 4 cause the
        ' given offset to be ignored, and the data from index 5 is read as UTF-16 instead.
        If textEncoding = BitConverterEncoding.Iso AndAlso bytes.Length > 4 AndAlso bytes(1) = 0 AndAlso bytes(2) = 0 AndAlso bytes(4) = 1 Then
            'this is some ID3v2 mistake
            offset = 5
            textEncoding = BitConverterEncoding.Utf16
        End If
        Select Case textEncoding
            Case BitConverterEncoding.Iso
                If allowNullChar Then
                    len = bytes.Length - offset
                Else
                    ' The search for a zero byte starts at offset, and when none is found the text
                    ' runs to the end of the array. Example: bytes 41 42 00 43 read from offset 0
                    ' give "AB" with endingOffset 3.
                    len = Array.IndexOf(bytes, CByte(0), offset, bytes.Length - offset) - offset
                    If len < 0 Then len = bytes.Length - offset
                    endingOffset = offset + len + 1
                End If
                Return IsoEncoder.GetString(bytes, offset, len)
            Case BitConverterEncoding.Utf16
                ' Fewer than two remaining bytes, or a leading zero pair, give an empty string
                ' that still consumes a two-byte terminator.
                If offset + 1 >= bytes.Length OrElse bytes(offset) = 0 AndAlso bytes(offset + 1) = 0 Then
                    endingOffset = offset + 2
                    Return ""
                End If
                Dim encoding As System.Text.Encoding
                Dim i = offset
                ' FE FF selects big-endian and FF FE selects little-endian, and either mark is
                ' skipped. Without a mark, the text is read as little-endian starting at offset.
                If bytes(i) = &HFE AndAlso bytes(i + 1) = &HFF Then
                    i += 2
                    encoding = System.Text.Encoding.BigEndianUnicode
                ElseIf bytes(i) = &HFF AndAlso bytes(i + 1) = &HFE Then
                    i += 2
                    encoding = System.Text.Encoding.Unicode
                Else
                    encoding = System.Text.Encoding.Unicode
                End If
                If allowNullChar Then
                    Dim s = ""
                    ' Each zero pair ends one piece. Pieces are decoded separately because each
                    ' may carry its own byte-order mark, and they are joined with a null
                    ' character.
                    For j = i To bytes.Length - 2 Step 2
                        If bytes(j) = 0 AndAlso bytes(j + 1) = 0 Then
                            If s.Length > 0 Then s &= ChrW(0)
                            len = j - i
                            If len Mod 2 <> 0 Then len -= 1
                            s &= encoding.GetString(bytes, i, len)
                            i = j + 2
                            ' When fewer than two bytes follow a terminator, the pieces collected
                            ' so far are returned without a trailing null.
                            If i + 1 >= bytes.Length Then Return s
                            If bytes(i) = &HFE AndAlso bytes(i + 1) = &HFF Then
                                i += 2
                                encoding = System.Text.Encoding.BigEndianUnicode
                            ElseIf bytes(i) = &HFF AndAlso bytes(i + 1) = &HFE Then
                                i += 2
                                encoding = System.Text.Encoding.Unicode
                            Else
                                encoding = System.Text.Encoding.Unicode
                            End If
                        End If
                    Next
                    ' Bytes after the last terminator form a final piece, and an odd trailing byte
                    ' is dropped so only whole UTF-16 units are decoded.
                    If i + 1 < bytes.Length Then
                        If s.Length > 0 Then s &= ChrW(0)
                        len = bytes.Length - i
                        If len Mod 2 <> 0 Then len -= 1
                        s &= encoding.GetString(bytes, i, len)
                    End If
                    Return s
                Else
                    len = bytes.Length - i
                    ' The scan steps by two from i, so only aligned code units count as a
                    ' terminator. Example: FF FE 41 00 00 00 gives i = 2 and a terminator at 4,
                    ' hence len 2, the string "A" and endingOffset 6.
                    For j = i To bytes.Length - 2 Step 2
                        If bytes(j) = 0 AndAlso bytes(j + 1) = 0 Then
                            len = j - i
                            Exit For
                        End If
                    Next
                    ' Without a terminator, len can be odd, and the last lone byte is then left
                    ' out.
                    If len Mod 2 <> 0 Then len -= 1
                    endingOffset = i + len + 2
                    Return encoding.GetString(bytes, i, len)
                End If
            Case BitConverterEncoding.Utf16be
                ' Big-endian text gets no byte-order mark handling, and the scan starts right at
                ' offset.
                len = bytes.Length - offset
                If Not allowNullChar Then
                    For i = offset To bytes.Length - 2 Step 2
                        If bytes(i) = 0 AndAlso bytes(i + 1) = 0 Then
                            len = i - offset
                            Exit For
                        End If
                    Next
                End If
                If len Mod 2 <> 0 Then len -= 1
                endingOffset = offset + len + 2
                Return System.Text.Encoding.BigEndianUnicode.GetString(bytes, offset, len)
            Case BitConverterEncoding.Utf8
                If allowNullChar Then
                    len = bytes.Length - offset
                Else
                    len = Array.IndexOf(bytes, CByte(0), offset, bytes.Length - offset) - offset
                    If len < 0 Then len = bytes.Length - offset
                    endingOffset = offset + len + 1
                End If
                Return System.Text.Encoding.UTF8.GetString(bytes, offset, len)
        End Select
        ' Reached only when the encoding value matches none of the cases, in which case one byte
        ' is consumed.
        endingOffset = offset + 1
        Return ""
    End Function

    ''' <summary>
    ''' Reads at most maxLength bytes from offset, for fixed-width fields, and reports no ending
    ''' offset. The Utf16 case always treats the first two bytes as a byte-order mark: it skips them
    ''' and chooses big-endian only when the first byte is FE.
    ''' </summary>
    Public Shared Function GetString(bytes() As Byte, offset As Integer, maxLength As Integer, textEncoding As BitConverterEncoding) As String
        Dim len As Integer
        If offset >= bytes.Length Then Return ""
        Select Case textEncoding
            Case BitConverterEncoding.Iso
                ' Example: maxLength 4 over 41 42 00 00 gives "AB", and with no zero inside the
                ' budget all four bytes are decoded.
                len = Array.IndexOf(bytes, CByte(0), offset, maxLength) - offset
                If len < 0 Then len = maxLength
                Return IsoEncoder.GetString(bytes, offset, len)
            Case BitConverterEncoding.Utf16
                ' len counts the text bytes after the two-byte mark, which is why the
                ' no-terminator case is maxLength - 2.
                len = maxLength - 2
                For i = offset + 2 To offset + maxLength - 2 Step 2
                    If bytes(i) = 0 AndAlso bytes(i + 1) = 0 Then
                        len = i - offset - 2
                        Exit For
                    End If
                Next
                If bytes(offset) = &HFE Then Return System.Text.Encoding.BigEndianUnicode.GetString(bytes, offset + 2, len)
                Return System.Text.Encoding.Unicode.GetString(bytes, offset + 2, len)
            Case BitConverterEncoding.Utf16be
                len = maxLength
                For i = offset To offset + maxLength - 2 Step 2
                    If bytes(i) = 0 AndAlso bytes(i + 1) = 0 Then
                        len = i - offset
                        Exit For
                    End If
                Next
                Return System.Text.Encoding.BigEndianUnicode.GetString(bytes, offset, len)
            Case BitConverterEncoding.Utf8
                len = Array.IndexOf(bytes, CByte(0), offset, maxLength) - offset
                If len < 0 Then len = maxLength
                Return System.Text.Encoding.UTF8.GetString(bytes, offset, len)
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Only strings whose characters are all at most 7F get Iso, so "cafe" gives Iso and "café"
    ''' gives Utf16.
    ''' </summary>
    Public Shared Function GetEncoding(value As String) As BitConverterEncoding
        For i = 0 To value.Length - 1
            If AscW(value(i)) > &H7F Then Return BitConverterEncoding.Utf16
        Next
        Return BitConverterEncoding.Iso
    End Function

    ''' <summary>
    ''' Chooses the encoding the same way GetEncoding does. Utf16 output starts with FF FE from
    ''' Encoding.Unicode's preamble, so readers can tell the byte order.
    ''' </summary>
    Public Shared Function ToBytes(value As String) As Byte()
        Dim encoding As BitConverterEncoding = BitConverterEncoding.Iso
        For i = 0 To value.Length - 1
            If AscW(value(i)) > &H7F Then
                encoding = BitConverterEncoding.Utf16
                Exit For
            End If
        Next
        Select Case encoding
            Case BitConverterEncoding.Iso
                Return IsoEncoder.GetBytes(value)
            Case BitConverterEncoding.Utf16
                Dim preamble() As Byte = System.Text.Encoding.Unicode.GetPreamble
                Dim contentBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(value)
                Dim bytes(preamble.Length + contentBytes.Length - 1) As Byte
                Array.Copy(preamble, 0, bytes, 0, preamble.Length)
                Array.Copy(contentBytes, 0, bytes, preamble.Length, contentBytes.Length)
                Return bytes
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the Utf16 case adds a byte-order mark; Utf16be and Utf8 bytes have none, and an unknown
    ''' encoding gives Nothing.
    ''' </summary>
    Public Shared Function ToBytes(value As String, textEncoding As BitConverterEncoding) As Byte()
        Select Case textEncoding
            Case BitConverterEncoding.Iso
                Return IsoEncoder.GetBytes(value)
            Case BitConverterEncoding.Utf16
                Dim preamble() As Byte = System.Text.Encoding.Unicode.GetPreamble
                Dim contentBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(value)
                Dim bytes(preamble.Length + contentBytes.Length - 1) As Byte
                Array.Copy(preamble, 0, bytes, 0, preamble.Length)
                Array.Copy(contentBytes, 0, bytes, preamble.Length, contentBytes.Length)
                Return bytes
            Case BitConverterEncoding.Utf16be
                Return System.Text.Encoding.BigEndianUnicode.GetBytes(value)
            Case BitConverterEncoding.Utf8
                Return System.Text.Encoding.UTF8.GetBytes(value)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The terminator has the width GetString scans for: one zero byte for Iso and two for Utf16.
    ''' </summary>
    Public Shared Function ToBytes(value As String, appendNull As Boolean) As Byte()
        If Not appendNull Then Return ToBytes(value)
        Dim encoding As BitConverterEncoding = BitConverterEncoding.Iso
        For i = 0 To value.Length - 1
            If AscW(value(i)) > &H7F Then
                encoding = BitConverterEncoding.Utf16
                Exit For
            End If
        Next
        Select Case encoding
            Case BitConverterEncoding.Iso
                Dim bytes() As Byte = IsoEncoder.GetBytes(value)
                Array.Resize(bytes, bytes.Length + 1)
                Return bytes
            Case BitConverterEncoding.Utf16
                Dim preamble() As Byte = System.Text.Encoding.Unicode.GetPreamble
                Dim contentBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(value)
                ' The upper bound is the content length plus one, so the array is two bytes longer
                ' than the mark and the text, and those two zero bytes are the terminator.
                ' Example: "é" gives FF FE E9 00 00 00.
                Dim bytes(preamble.Length + contentBytes.Length + 1) As Byte
                Array.Copy(preamble, 0, bytes, 0, preamble.Length)
                Array.Copy(contentBytes, 0, bytes, preamble.Length, contentBytes.Length)
                Return bytes
        End Select
        Return Nothing
    End Function

    Public Shared Function ToBytes(value As String, textEncoding As BitConverterEncoding, appendNull As Boolean) As Byte()
        If Not appendNull Then Return ToBytes(value, textEncoding)
        Select Case textEncoding
            Case BitConverterEncoding.Iso
                Dim bytes() As Byte = IsoEncoder.GetBytes(value)
                Array.Resize(bytes, bytes.Length + 1)
                Return bytes
            Case BitConverterEncoding.Utf16
                Dim preamble() As Byte = System.Text.Encoding.Unicode.GetPreamble
                Dim contentBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(value)
                Dim bytes(preamble.Length + contentBytes.Length + 1) As Byte
                Array.Copy(preamble, 0, bytes, 0, preamble.Length)
                Array.Copy(contentBytes, 0, bytes, preamble.Length, contentBytes.Length)
                Return bytes
            Case BitConverterEncoding.Utf16be
                Dim bytes() As Byte = System.Text.Encoding.BigEndianUnicode.GetBytes(value)
                ' Resize pads with zero bytes, so the two extra bytes form the big-endian
                ' terminator, while the Iso and Utf8 cases add one.
                Array.Resize(bytes, bytes.Length + 2)
                Return bytes
            Case BitConverterEncoding.Utf8
                Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(value)
                Array.Resize(bytes, bytes.Length + 1)
                Return bytes
            Case Else
                Return Nothing
        End Select
    End Function
End Class
