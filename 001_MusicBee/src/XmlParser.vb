' Reads an XML file into a flat list of name/value fields, and escapes or unescapes text for the
' writer and the stream reader. Load walks the raw UTF-8 bytes and builds each field name as a
' dot-joined path of the element names below the root, so a value nested as Player then Volume is
' keyed "Player.Volume". Leaf text goes through GetValue, which turns tabs and line breaks into
' spaces and calls UnescapeValue only when an ampersand is present. EscapeValue is the inverse,
' used when text is written.
Imports System.Text

Friend Class XmlParser
    Private Const lt As Byte = 60
    Private Const gt As Byte = 62
    Private Const amp As Byte = 38
    Private Const slash As Byte = 47
    Private Const tab As Byte = 9
    Private Const cr As Byte = 13
    Private Const lf As Byte = 10
    Private Const space As Byte = 32

    ''' <summary>
    ''' Reads the whole file into one buffer and hands it to the byte overload. The file is opened
    ''' for sequential reading, and other readers may still open it.
    ''' </summary>
    Public Shared Function Load(url As String) As List(Of XmlField)
        Dim data As Byte()
        Using stream As IO.FileStream = Win32.NativeIO.File.OpenReadStream(url, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
            ' CInt throws OverflowException for a file longer than Int32.MaxValue bytes.
            ReDim data(CInt(stream.Length) - 1)
            stream.Read(data, 0, data.Length)
        End Using
        Return Load(data)
    End Function

    Public Shared Function Load(data As Byte()) As List(Of XmlField)
        ' A UTF-8 byte-order mark is removed by shifting the data down three bytes, so the tag
        ' searches below start on real content.
        If data(0) = &HEF AndAlso data(1) = &HBB AndAlso data(2) = &HBF Then
            Array.Copy(data, 3, data, 0, data.Length - 3)
            Array.Resize(data, data.Length - 3)
        End If
        Dim fields As New List(Of XmlField)
        ' The search starts at byte 1, so a '<' at byte 0 is not counted. When the data opens with
        ' a declaration at byte 0, the first '<' found is the root's and the second is its first
        ' child, where parsing begins.
        Dim pos As Integer = Array.IndexOf(data, lt, 1)
        pos = Array.IndexOf(data, lt, pos + 1)
        ' depth counts the open elements including the root, so 1 means directly inside the root.
        ' elementMarker holds the dot-joined names of the open elements below the root.
        Dim depth As Integer = 1
        Dim elementMarker As String = Nothing, start As Integer
        ' For "<?xml?><Root><A><B>5</B><C /></A></Root>" the loop adds ("A", Nothing), ("A.B",
        ' "5") and ("A.C", ""), then stops at the root's closing tag when depth returns to 0.
        Do
            ' Running out of '<' before the root closes means the data ended early, and this is
            ' reported as InvalidDataException.
            If pos = -1 Then Throw New IO.InvalidDataException()
            pos += 1
            ' A closing tag drops the last name from the path. At depth 1 the path is left alone,
            ' because the next top-level element replaces it whole.
            If data(pos) = slash Then
                depth -= 1
                If depth = 0 Then
                    Exit Do
                ElseIf depth > 1 Then
                    elementMarker = elementMarker.Substring(0, elementMarker.LastIndexOf("."c))
                End If
                pos = Array.IndexOf(data, lt, pos + 1)
            Else
                ' start is the '>' of this tag. A '/' just before it marks a self-closing element:
                ' its key is everything after '<' up to the slash, with trailing spaces removed,
                ' and its value is an empty string.
                start = Array.IndexOf(data, gt, pos)
                If data(start - 1) = slash Then
                    start -= 1
                    While data(start - 1) = space
                        start -= 1
                    End While
                    Dim key As String
                    If depth = 1 Then
                        key = Encoding.UTF8.GetString(data, pos, start - pos)
                    Else
                        key = elementMarker & "." & Encoding.UTF8.GetString(data, pos, start - pos)
                    End If
                    fields.Add(New XmlField(key, ""))
                    pos = Array.IndexOf(data, lt, start + 1)
                Else
                    ' An opening tag extends the path and then looks at the next '<'. If that
                    ' begins a closing tag, the element is a leaf and the bytes in between are its
                    ' value; otherwise it holds children and is recorded with a Nothing value.
                    If depth = 1 Then
                        elementMarker = Encoding.UTF8.GetString(data, pos, start - pos)
                    Else
                        elementMarker &= "." & Encoding.UTF8.GetString(data, pos, start - pos)
                    End If
                    depth += 1
                    pos = start + 1
                    start = Array.IndexOf(data, lt, pos)
                    If data(start + 1) = slash Then
                        fields.Add(New XmlField(elementMarker, GetValue(data, pos, start)))
                    ElseIf depth > 1 Then
                        fields.Add(New XmlField(elementMarker, Nothing))
                    End If
                    ' pos is left on the '<' just found, so the next pass examines that tag.
                    pos = start
                End If
            End If
        Loop
        Return fields
    End Function

    ''' <summary>
    ''' Converts the bytes from startIndex to endIndex-1 into a string. Tabs, CRs and LFs are
    ''' overwritten with spaces in the caller's array itself, so a multi-line value comes back on
    ''' one line. Unescaping runs only if an '&amp;' was seen during the same pass.
    ''' </summary>
    Private Shared Function GetValue(data As Byte(), startIndex As Integer, endIndex As Integer) As String
        Dim hasEscapees As Boolean = False
        For i As Integer = startIndex To endIndex - 1
            Select Case data(i)
                Case tab, cr, lf
                    data(i) = space
                Case amp
                    hasEscapees = True
            End Select
        Next
        Dim value As String = Encoding.UTF8.GetString(data, startIndex, endIndex - startIndex)
        If hasEscapees Then value = UnescapeValue(value)
        Return value
    End Function

    ''' <summary>
    ''' Replaces the five XML special characters with entities. '&amp;' is handled first so that the
    ''' ampersands of the entities added afterwards are not escaped again: "a&lt;b" becomes
    ''' "a&amp;lt;b", not "a&amp;amp;lt;b". Strings containing none of them are returned unchanged.
    ''' </summary>
    Public Shared Function EscapeValue(value As String) As String
        If value.IndexOfAny(New Char() {"<"c, "&"c, ">"c, "'"c, """"c}) <> -1 Then
            If value.IndexOf("&"c) <> -1 Then value = value.Replace("&", "&amp;")
            If value.IndexOf("<"c) <> -1 Then value = value.Replace("<", "&lt;")
            If value.IndexOf(">"c) <> -1 Then value = value.Replace(">", "&gt;")
            If value.IndexOf("'"c) <> -1 Then value = value.Replace("'", "&apos;")
            If value.IndexOf(""""c) <> -1 Then value = value.Replace("""", "&quot;")
        End If
        Return value
    End Function

    Public Shared Function UnescapeValue(value As String) As String
        ' Decodes entities left to right. Each '&' is paired with the next ';', and the text
        ' between, compared without regard to case, is replaced when it is a named entity or a
        ' numeric reference. An unknown or unparsable entity is kept and the search moves past its
        ' '&'. An '&' with no later ';' ends decoding and leaves the rest as it is.
        Dim pos As Integer = value.IndexOf("&"c)
        Do While pos <> -1
            Dim endPos As Integer = value.IndexOf(";"c, pos + 1)
            If endPos = -1 Then Exit Do
            Dim subStr As String = value.Substring(pos, endPos - pos + 1)
            If String.Compare(subStr, "&amp;", StringComparison.OrdinalIgnoreCase) = 0 Then
                value = value.Substring(0, pos) & "&" & value.Substring(endPos + 1)
                ' The search resumes after the inserted character, so "&amp;lt;" becomes "&lt;"
                ' and not "<".
                pos = value.IndexOf("&"c, pos + 1)
            ElseIf String.Compare(subStr, "&lt;", StringComparison.OrdinalIgnoreCase) = 0 Then
                value = value.Substring(0, pos) & "<" & value.Substring(endPos + 1)
                pos = value.IndexOf("&"c, pos + 1)
            ElseIf String.Compare(subStr, "&gt;", StringComparison.OrdinalIgnoreCase) = 0 Then
                value = value.Substring(0, pos) & ">" & value.Substring(endPos + 1)
                pos = value.IndexOf("&"c, pos + 1)
            ElseIf String.Compare(subStr, "&quot;", StringComparison.OrdinalIgnoreCase) = 0 Then
                value = value.Substring(0, pos) & """" & value.Substring(endPos + 1)
                pos = value.IndexOf("&"c, pos + 1)
            ElseIf String.Compare(subStr, "&apos;", StringComparison.OrdinalIgnoreCase) = 0 Then
                value = value.Substring(0, pos) & "'" & value.Substring(endPos + 1)
                pos = value.IndexOf("&"c, pos + 1)
            ElseIf subStr.Length > 3 AndAlso subStr.Chars(1) = "#"c Then
                Dim charCode As Integer
                If subStr.Chars(2) = "x"c Then
                    If Integer.TryParse(subStr.Substring(3, subStr.Length - 4), Globalization.NumberStyles.HexNumber, Nothing, charCode) Then
                        value = value.Substring(0, pos) & ChrW(charCode) & value.Substring(endPos + 1)
                    End If
                ElseIf Integer.TryParse(subStr.Substring(2, subStr.Length - 3), charCode) Then
                    value = value.Substring(0, pos) & ChrW(charCode) & value.Substring(endPos + 1)
                End If
                pos = value.IndexOf("&"c, pos + 1)
            Else
                pos = value.IndexOf("&"c, pos + 1)
            End If
        Loop
        Return value
    End Function

End Class
