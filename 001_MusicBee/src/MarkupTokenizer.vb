' A forward-only pull scanner over a markup stream that returns one LookupRecord per ReadNextNode
' call. Node kinds are element, end element, declaration, comment/CDATA, or Invalid. The
' constructor fills a 64 KiB buffer and parks _position on the first '<'. Each call scans from
' there to the next '<', then parses the bytes in between. FillBuffer slides the unfinished token
' to the front before reading more, so offsets from _tokenStart stay valid. Exceptions never
' escape a call; they come back as Invalid nodes.
Imports System.IO
Imports System.Text

Friend NotInheritable Class MarkupTokenizer
    Private ReadOnly _stream As Stream
    ''' <summary>
    ''' Holds 65536 bytes, indices 0 to 65535; valid data ends at _length.
    ''' </summary>
    Private ReadOnly _buffer(65535) As Byte
    Private _position As Integer
    Private _length As Integer = 0
    ''' <summary>
    ''' Allocated only after a UTF-16 byte-order mark is detected; it receives raw bytes before
    ''' conversion.
    ''' </summary>
    Private _convertBuffer As Byte() = Nothing
    ''' <summary>
    ''' Offset of the '&lt;' that opens the token being scanned; FillBuffer keeps every byte from
    ''' here on.
    ''' </summary>
    Private _tokenStart As Integer = 0
    Private _endOfStream As Boolean = False
    Private _encoding As Encoding = Nothing

    Public Sub New(ByVal stream As Stream)
        Me._stream = stream
        Me.FillBuffer()
        ' Nothing has been consumed yet, so _tokenStart is 0 and no bytes are shifted. A first
        ' chunk with no '<' marks the stream as ended.
        Me._position = Array.IndexOf(Of Byte)(Me._buffer, CByte(AscW("<"c)))
        Me._endOfStream = (Me._position = -1)
    End Sub

    Private Sub FillBuffer()
        If Not Me._endOfStream Then
            ' Example: with _length 65536 and _tokenStart 65000, the 536 token bytes move to
            ' 0..535 and up to 65000 new bytes follow them.
            Dim remaining As Integer = Me._length - Me._tokenStart
            If Me._tokenStart > 0 Then
                Array.Copy(Me._buffer, Me._tokenStart, Me._buffer, 0, remaining)
                Me._tokenStart = 0
            End If
            ' Places _position on the first new byte, which is the same logical byte the caller
            ' was about to read when it reached _length.
            Me._position = remaining
            Me._length = Me._position + Me._stream.Read(Me._buffer, Me._position, 65536 - Me._position)
            ' The encoding is chosen once, from the first two bytes: FF FE selects UTF-16
            ' little-endian, FE FF selects big-endian, and anything else is treated as UTF-8.
            If Me._encoding Is Nothing Then
                If Me._buffer(0) = 255 AndAlso Me._buffer(1) = 254 Then
                    Me._encoding = Encoding.Unicode
                    Me._convertBuffer = New Byte(131071) {}
                Else
                    If Me._buffer(0) = 254 AndAlso Me._buffer(1) = 255 Then
                        Me._encoding = Encoding.BigEndianUnicode
                        Me._convertBuffer = New Byte(131071) {}
                    Else
                        Me._encoding = Encoding.UTF8
                    End If
                End If
            End If
            If Me._encoding IsNot Encoding.UTF8 Then
                ' Reads two thirds of the free space, rounded down to whole pairs, because a
                ' 2-byte UTF-16 unit grows to at most 3 UTF-8 bytes. For example, at _position 0
                ' it reads 43690 bytes, which convert to at most 65535. The converted bytes are
                ' written over the buffer from _position.
                Dim count As Integer = Me._stream.Read(Me._convertBuffer, 0, ((65536 - Me._position) \ 3) * 2)
                Dim bytes As Byte() = Encoding.Convert(Me._encoding, Encoding.UTF8, Me._convertBuffer, 0, count)
                Array.Copy(bytes, 0, Me._buffer, Me._position, bytes.Length)
                Me._length = Me._position + bytes.Length
            End If
            ' The stream counts as ended as soon as a refill adds no bytes.
            Me._endOfStream = (Me._length = Me._position)
        End If
    End Sub

    Public Function IsEndOfStream() As Boolean
        Return Me._endOfStream
    End Function

    Public Function ReadNextNode() As LookupRecord
        Dim current As Byte
        Dim start As Integer
        Dim finish As Integer
        Dim node As LookupRecord
        Dim kind As ItemKind
        Dim pair As StringPair
        Try
            ' _position sits on the '<' left by the previous call or by the constructor.
            Me._tokenStart = Me._position
            While True
                Me._position += 1
                If Me._position = Me._length Then
                    Me.FillBuffer()
                    If Me._endOfStream Then
                        Exit While
                    End If
                End If
                ' Byte 60 is '<'. Peeking one byte past it forces a refill if the '<' is the last
                ' buffered byte. That guarantees the byte after it can be read below to detect a
                ' following end tag. Stepping back leaves _position on the '<' for the next call.
                If Me._buffer(Me._position) = 60 Then
                    Me._position += 1
                    If Me._position = Me._length Then
                        Me.FillBuffer()
                    End If
                    Me._position -= 1
                    Exit While
                End If
                ' Comment and CDATA openings are detected by testing bytes 1, 2 and the current
                ' offset once the scan is 3 or 8 bytes past '<'. Each is skipped through its
                ' closing "-->" or "]]>" and on to the next '<', and is reported as a Comment node
                ' with no name.
                Select Case Me._position - Me._tokenStart
                    Case 3
                        If Me._buffer(Me._tokenStart + 1) = 33 AndAlso Me._buffer(Me._tokenStart + 2) = 45 AndAlso Me._buffer(Me._position) = 45 Then
                            Do
                                Me._position += 1
                                If Me._position = Me._length Then
                                    Me.FillBuffer()
                                    If Me._endOfStream Then
                                        Continue While
                                    End If
                                End If
                            Loop While (Me._buffer(Me._position) <> 62 OrElse Me._buffer(Me._position - 1) <> 45 OrElse Me._buffer(Me._position - 2) <> 45)
                            Do
                                Me._position += 1
                                If Me._position = Me._length Then
                                    Me.FillBuffer()
                                    If Me._endOfStream Then
                                        Exit Do
                                    End If
                                End If
                            Loop While (Me._buffer(Me._position) <> 60)
                            Return New LookupRecord(ItemKind.Comment)
                        End If
                        Continue While
                    Case 8
                        If Me._buffer(Me._tokenStart + 1) = 33 AndAlso Me._buffer(Me._tokenStart + 2) = 91 AndAlso Me._buffer(Me._position) = 91 Then
                            Do
                                Me._position += 1
                                If Me._position = Me._length Then
                                    Me.FillBuffer()
                                    If Me._endOfStream Then
                                        Continue While
                                    End If
                                End If
                            Loop While (Me._buffer(Me._position) <> 62 OrElse Me._buffer(Me._position - 1) <> 93 OrElse Me._buffer(Me._position - 2) <> 93)
                            Do
                                Me._position += 1
                                If Me._position = Me._length Then
                                    Me.FillBuffer()
                                    If Me._endOfStream Then
                                        Exit Do
                                    End If
                                End If
                            Loop While (Me._buffer(Me._position) <> 60)
                            Return New LookupRecord(ItemKind.Comment)
                        End If
                        Continue While
                    Case Else
                        Continue While
                End Select
            End While
            ' Every byte from _tokenStart to the next '<' is now in the buffer, so the parsing
            ' below indexes it without refilling.
            start = Me._tokenStart + 1
            ' A '<' with nothing after it in the buffer yields an Invalid node.
            If start >= Me._length Then
                Return New LookupRecord(ItemKind.Invalid)
            End If
            ' Byte 63 ('?') marks a declaration, which is returned without a name or attributes.
            If Me._buffer(start) = 63 Then
                Return New LookupRecord(ItemKind.Declaration)
            End If
            ' Byte 47 ('/') marks an end tag, whose name starts one byte later.
            If Me._buffer(start) = 47 Then
                kind = ItemKind.EndElement
                start += 1
            Else
                kind = ItemKind.Element
            End If
            finish = start
            ' The name ends at whitespace, '/' or '>'; for example "<track id=..." gives "track".
            Do
                If finish >= Me._length Then
                    Return New LookupRecord(ItemKind.Invalid)
                End If
                finish += 1
                current = Me._buffer(finish)
            Loop While (current <> 32 AndAlso current <> 9 AndAlso current <> 13 AndAlso current <> 10 AndAlso current <> 47 AndAlso current <> 62)
            node = New LookupRecord(Encoding.UTF8.GetString(Me._buffer, start, finish - start), kind)
            start = finish
            ' Each pass skips whitespace and then either finishes the node or reads one attribute.
            While True
                current = Me._buffer(start)
                While current = 32 OrElse current = 9 OrElse current = 13 OrElse current = 10
                    start += 1
                    current = Me._buffer(start)
                End While
                ' A '/' ends the node with the attributes gathered so far, as in "<a x='1'/>".
                If current = 47 Then
                    Return node
                End If
                If current = 62 Then
                    ' Only an element whose next '<' opens an end tag gets text. The bytes between
                    ' '>' and that '<' are unescaped into aier, so "<title>Song</title>" yields
                    ' text "Song". The loop then runs on to the '<' after the end tag, so the next
                    ' call does not return that end tag.
                    If node.aieq = ItemKind.Element AndAlso Me._buffer(Me._position + 1) = 47 Then
                        node.aier = XmlScanner.UnescapeXml(Encoding.UTF8.GetString(Me._buffer, start + 1, Me._position - start - 1))
                        Do
                            Me._position += 1
                            If Me._position = Me._length Then
                                Me.FillBuffer()
                                If Me._endOfStream Then
                                    Exit Do
                                End If
                            End If
                        Loop While (Me._buffer(Me._position) <> 60)
                    End If
                    Return node
                End If
                ' The attribute name runs until whitespace, '=', '/' or '>'.
                pair = New StringPair()
                finish = start
                Do
                    finish += 1
                    current = Me._buffer(finish)
                Loop While (current <> 32 AndAlso current <> 9 AndAlso current <> 13 AndAlso current <> 10 AndAlso current <> 61 AndAlso current <> 47 AndAlso current <> 62)
                pair.First = Encoding.UTF8.GetString(Me._buffer, start, finish - start)
                ' Byte 61 ('=') must directly follow the name. A space before it, or an attribute
                ' with no value, throws InvalidDataException, and the Catch turns that into an
                ' Invalid node.
                If current = 61 Then
                    start = finish + 1
                    current = Me._buffer(start)
                    While current = 32 OrElse current = 9 OrElse current = 13 OrElse current = 10
                        start += 1
                        current = Me._buffer(start)
                    End While
                    ' The first byte after '=' and any whitespace is taken as the quote, and the
                    ' value runs up to the next identical byte, so id="7" gives "7". If no closing
                    ' byte is found, IndexOf returns -1, the negative length throws, and the node
                    ' is reported as Invalid.
                    finish = Array.IndexOf(Of Byte)(Me._buffer, current, start + 1)
                    pair.Second = XmlScanner.UnescapeXml(Encoding.UTF8.GetString(Me._buffer, start + 1, finish - start - 1))
                    start = finish + 1
                Else
                    Throw New InvalidDataException()
                End If
                node.aiep.Add(pair)
            End While
        Catch ex As Exception
            ' Any exception, including indexing past the buffer, yields an Invalid node whose aier
            ' holds the exception message.
            Return New LookupRecord With { _
                .aieq = ItemKind.Invalid, _
                .aier = ex.Message _
            }
        End Try
    End Function
End Class
