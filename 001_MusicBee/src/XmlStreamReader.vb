' Pulls XML from a stream one tag at a time through a 65536-byte window that is refilled whenever
' the scan reaches its end. GetNextElement starts at a '<' and scans to the next '<' to bound the
' tag and any text after it. It then parses the tag name, the attributes and, for a leaf element,
' its text into an XmlElement. ReadBuffer keeps everything from sectionStart onward when it
' refills, so the tag being parsed stays contiguous in the buffer. UTF-16 input, detected by its
' byte-order mark, is converted to UTF-8, so parsing works only on UTF-8 bytes, and parse failures
' come back as an Error element.
Imports System.Text

Friend Class XmlStreamReader
    Private Const leftBracketChar As Byte = 60
    Private Const rightBracketChar As Byte = 62
    Private Const leftSquareBracketChar As Byte = 91
    Private Const rightSquareBracketChar As Byte = 93
    Private Const minusChar As Byte = 45
    Private Const slashChar As Byte = 47
    Private Const questionChar As Byte = 63
    Private Const exclaimChar As Byte = 33
    Private Const equalsChar As Byte = 61
    Private Const crChar As Byte = 13
    Private Const lfChar As Byte = 10
    Private Const tabChar As Byte = 9
    Private Const spaceChar As Byte = 32

    Private stream As IO.Stream
    ''' <summary>
    ''' The sliding window over the input. bufferLength is the count of valid bytes and
    ''' bufferPosition the byte being examined.
    ''' </summary>
    Private buffer(65535) As Byte
    Private bufferPosition As Integer
    Private bufferLength As Integer = 0
    Private unicodeData() As Byte = Nothing
    ''' <summary>
    ''' Index of the '&lt;' that starts the element being read; ReadBuffer keeps the bytes from here
    ''' on across a refill.
    ''' </summary>
    Private sectionStart As Integer = 0
    Private eof As Boolean = False
    ''' <summary>
    ''' Chosen once, on the first fill, from the first two bytes. Anything without a UTF-16
    ''' byte-order mark is taken as UTF-8.
    ''' </summary>
    Private sourceEncoding As Encoding = Nothing

    ''' <summary>
    ''' Fills the window and moves to the first '&lt;'. If the first fill has no '&lt;', the reader
    ''' starts at end of stream.
    ''' </summary>
    Public Sub New(stream As IO.Stream)
        Me.stream = stream
        ReadBuffer()
        bufferPosition = Array.IndexOf(buffer, leftBracketChar)
        eof = (bufferPosition = -1)
    End Sub

    ''' <summary>
    ''' Shifts the unread tail down to index 0 and appends new input after it. Every call comes when
    ''' bufferPosition has reached bufferLength, so setting bufferPosition to the kept length leaves
    ''' it on the first new byte, and offsets from sectionStart stay unchanged.
    ''' </summary>
    Private Sub ReadBuffer()
        If eof Then Return
        Dim bufferLengthLeft As Integer = bufferLength - sectionStart
        If sectionStart > 0 Then
            Array.Copy(buffer, sectionStart, buffer, 0, bufferLengthLeft)
            sectionStart = 0
        End If
        bufferPosition = bufferLengthLeft
        bufferLength = bufferPosition + stream.Read(buffer, bufferPosition, 65536 - bufferPosition)
        If sourceEncoding Is Nothing Then
            If buffer(0) = &HFF AndAlso buffer(1) = &HFE Then
                sourceEncoding = Encoding.Unicode
                ReDim unicodeData(131071)
            ElseIf buffer(0) = &HFE AndAlso buffer(1) = &HFF Then
                sourceEncoding = Encoding.BigEndianUnicode
                ReDim unicodeData(131071)
            Else
                sourceEncoding = Encoding.UTF8
            End If
        End If
        If Not sourceEncoding Is Encoding.UTF8 Then
            ' UTF-16 is read in chunks of two thirds of the free space, rounded down to an even
            ' byte count. Each two-byte unit becomes at most three UTF-8 bytes, so the converted
            ' text fits: with 65536 bytes free, 43690 bytes are read, which is at most 65535 bytes
            ' once converted.
            Dim length As Integer = stream.Read(unicodeData, 0, ((65536 - bufferPosition) \ 3) * 2)
            Dim utfData() As Byte = Encoding.Convert(sourceEncoding, Encoding.UTF8, unicodeData, 0, length)
            Array.Copy(utfData, 0, buffer, bufferPosition, utfData.Length)
            bufferLength = bufferPosition + utfData.Length
            ' End of stream is declared when a refill adds no bytes.
            eof = (bufferLength = bufferPosition)
        Else
            eof = (bufferLength = bufferPosition)
        End If
    End Sub

    Public ReadOnly Property EndOfStream As Boolean
        Get
            Return eof
        End Get
    End Property

    ''' <summary>
    ''' Returns the element whose '&lt;' is at bufferPosition and leaves bufferPosition on the next
    ''' '&lt;', ready for the following call. Text after a tag is kept only for a leaf element and
    ''' is otherwise skipped.
    ''' </summary>
    Public Function GetNextElement() As XmlElement
        Try
            sectionStart = bufferPosition
Skip:
            ' While scanning to the next '<', comments and '<![' sections are recognised by fixed
            ' offsets from sectionStart.
            Do
                bufferPosition += 1
                If bufferPosition = bufferLength Then
                    ReadBuffer()
                    If eof Then Exit Do
                End If
                ' The byte after the next '<' is loaded before stopping, because the leaf test
                ' below reads it to see whether a closing tag follows.
                If buffer(bufferPosition) = leftBracketChar Then
                    bufferPosition += 1
                    If bufferPosition = bufferLength Then ReadBuffer()
                    bufferPosition -= 1
                    Exit Do
                End If
                Select Case bufferPosition - sectionStart
                    ' Offset 3 with '!' and '-' before it means "<!--". Everything up to "-->" and
                    ' on to the next '<' is consumed and reported as a Comment.
                    Case 3
                        If buffer(sectionStart + 1) = exclaimChar AndAlso buffer(sectionStart + 2) = minusChar AndAlso buffer(bufferPosition) = minusChar Then
                            Do
                                bufferPosition += 1
                                If bufferPosition = bufferLength Then
                                    ReadBuffer()
                                    If eof Then GoTo Skip
                                End If
                            Loop While buffer(bufferPosition) <> rightBracketChar OrElse buffer(bufferPosition - 1) <> minusChar OrElse buffer(bufferPosition - 2) <> minusChar
                            Do
                                bufferPosition += 1
                                If bufferPosition = bufferLength Then
                                    ReadBuffer()
                                    If eof Then Exit Do
                                End If
                            Loop While buffer(bufferPosition) <> leftBracketChar
                            Return New XmlElement(XmlElementType.Comment)
                        End If
                    ' Offset 8, with '<![' at the start and '[' here, fits "<![CDATA[". The
                    ' section up to "]]>" is skipped and also reported as a Comment, so its text
                    ' is never returned.
                    Case 8
                        If buffer(sectionStart + 1) = exclaimChar AndAlso buffer(sectionStart + 2) = leftSquareBracketChar AndAlso buffer(bufferPosition) = leftSquareBracketChar Then
                            Do
                                bufferPosition += 1
                                If bufferPosition = bufferLength Then
                                    ReadBuffer()
                                    If eof Then GoTo Skip
                                End If
                            Loop While buffer(bufferPosition) <> rightBracketChar OrElse buffer(bufferPosition - 1) <> rightSquareBracketChar OrElse buffer(bufferPosition - 2) <> rightSquareBracketChar
                            Do
                                bufferPosition += 1
                                If bufferPosition = bufferLength Then
                                    ReadBuffer()
                                    If eof Then Exit Do
                                End If
                            Loop While buffer(bufferPosition) <> leftBracketChar
                            Return New XmlElement(XmlElementType.Comment)
                        End If
                End Select
            Loop
            Dim start As Integer = sectionStart + 1
            ' The section ran off the end of the data, so there is no tag to parse.
            If start >= bufferLength Then Return New XmlElement(XmlElementType.Empty)
            ' "<?" tags are reported as ProcessingInstruction, and their contents are not parsed.
            If buffer(start) = questionChar Then
                Return New XmlElement(XmlElementType.ProcessingInstruction)
            End If
            Dim elementType As XmlElementType
            If buffer(start) = slashChar Then
                elementType = XmlElementType.ClosingElement
                start += 1
            Else
                elementType = XmlElementType.Element
            End If
            Dim pos As Integer = start
            Dim c As Byte
            ' The name runs to the first whitespace, '/' or '>'; a name that reaches the end of
            ' the data returns Empty.
            Do
                If pos >= bufferLength Then Return New XmlElement(XmlElementType.Empty)
                pos += 1
                c = buffer(pos)
            Loop While c <> spaceChar AndAlso c <> tabChar AndAlso c <> crChar AndAlso c <> lfChar AndAlso c <> slashChar AndAlso c <> rightBracketChar
            Dim element As New XmlElement(Encoding.UTF8.GetString(buffer, start, pos - start), elementType)
            start = pos
            ' Each pass skips whitespace, then either ends the tag or reads one name=value
            ' attribute.
            Do
                c = buffer(start)
                While c = spaceChar OrElse c = tabChar OrElse c = crChar OrElse c = lfChar
                    start += 1
                    c = buffer(start)
                End While
                ' '/' ends a self-closing tag: the element is returned with no value, and
                ' bufferPosition is already on the next '<'.
                If c = slashChar Then Return element
                If c = rightBracketChar Then
                    ' An Element whose next '<' starts a closing tag is a leaf. The text between
                    ' '>' and that '<' becomes its unescaped Value, and the closing tag is
                    ' consumed by moving on to the '<' after it. So "<A>x</A>" comes back as one
                    ' Element with no ClosingElement, while containers keep Value Nothing and
                    ' their closing tag is returned by a later call.
                    If element.ElementType = XmlElementType.Element AndAlso buffer(bufferPosition + 1) = slashChar Then
                        element.Value = XmlParser.UnescapeValue(Encoding.UTF8.GetString(buffer, start + 1, bufferPosition - start - 1))
                        Do
                            bufferPosition += 1
                            If bufferPosition = bufferLength Then
                                ReadBuffer()
                                If eof Then Exit Do
                            End If
                        Loop While buffer(bufferPosition) <> leftBracketChar
                    End If
                    Return element
                End If
                Dim field As XmlField = Nothing
                pos = start
                Do
                    pos += 1
                    c = buffer(pos)
                Loop While c <> spaceChar AndAlso c <> tabChar AndAlso c <> crChar AndAlso c <> lfChar AndAlso c <> equalsChar AndAlso c <> slashChar AndAlso c <> rightBracketChar
                field.Id = Encoding.UTF8.GetString(buffer, start, pos - start)
                ' Only '=' directly after the name is accepted. Anything else, including a space
                ' before '=', throws and ends up as an Error element.
                If c = equalsChar Then
                    start = pos + 1
                    c = buffer(start)
                    While c = spaceChar OrElse c = tabChar OrElse c = crChar OrElse c = lfChar
                        start += 1
                        c = buffer(start)
                    End While
                    ' The byte at start is the opening quote, single or double, and the value ends
                    ' at the next copy of that same byte.
                    pos = Array.IndexOf(buffer, c, start + 1)
                    field.Value = XmlParser.UnescapeValue(Encoding.UTF8.GetString(buffer, start + 1, pos - start - 1))
                    start = pos + 1
                Else
                    Throw New IO.InvalidDataException()
                End If
                element.Attributes.Add(field)
            Loop
        Catch ex As Exception
            ' Any exception thrown while parsing becomes an Error element carrying the exception
            ' message; its Id and Attributes are Nothing.
            Return New XmlElement With {.ElementType = XmlElementType.Error, .Value = ex.Message}
        End Try
    End Function

End Class

''' <summary>
''' One tag read by XmlStreamReader: its name, its attributes in document order, its kind and, for a
''' leaf element, its text. Only the (id, elementType) constructor creates the Attributes list.
''' Elements built otherwise, such as Comment, ProcessingInstruction, Empty or Error, leave it
''' Nothing.
''' </summary>
Friend Structure XmlElement
    Public Id As String
    Public Attributes As List(Of XmlField)
    Public ElementType As XmlElementType
    Public Value As String

    Public Sub New(id As String, elementType As XmlElementType)
        Me.Id = id
        Me.Attributes = New List(Of XmlField)
        Me.ElementType = elementType
    End Sub

    Public Sub New(elementType As XmlElementType)
        Me.ElementType = elementType
    End Sub

    Default Public ReadOnly Property [Attribute](id As String) As String
        Get
            ' Looks up an attribute by exact, case-sensitive name and returns Nothing if it is
            ' absent. The search runs from the end, so with duplicate names the last one wins. It
            ' needs the Attributes list, so it cannot be used on elements built by the
            ' single-argument constructor.
            For i As Integer = Attributes.Count - 1 To 0 Step -1
                If String.Compare(Attributes(i).Id, id, StringComparison.Ordinal) = 0 Then Return Attributes(i).Value
            Next
            Return Nothing
        End Get
    End Property
End Structure
