' Pulls tokens out of a JSON string one property at a time, in the style of an XmlReader: ReadNext
' moves to the next property name and reports it as an Element, or reports a closing brace as an
' EndElement. After ReadNext the caller takes the value with ReadAssignment or ReadArray; if it
' doesn't, the next ReadNext skips or enters that value itself. A depth counter and a stack of
' names track nesting, so Name goes back to the enclosing property when an object closes.
' ReadChild starts a second reader over the same string at the current position, and that child
' writes its end position back into the parent when its object or array closes, so the parent
' resumes just after it.
Imports System.Globalization
Imports System.Xml

Friend NotInheritable Class JsonReader
    Implements IDisposable

    Public NodeType As XmlNodeType
    Public Name As String
    Private ReadOnly _json As String
    Private ReadOnly _parent As JsonReader
    Private ReadOnly _isChild As Boolean
    ''' <summary>
    ''' Set only for child readers: '}' when the child began at '{', otherwise ']'.
    ''' </summary>
    Private ReadOnly _closingChar As Char
    ''' <summary>
    ''' _depth always equals _nameStack.Count: each opening brace pushes the current Name and each
    ''' closing brace pops it.
    ''' </summary>
    Private _depth As Integer = 0
    Private ReadOnly _nameStack As New List(Of String)
    Private _position As Integer = 0

    Public Sub New(ByVal json As String)
        _json = json
        _parent = Nothing
        _isChild = False
    End Sub

    ''' <summary>
    ''' Expects position to be on the ':' before a nested value and steps over that one character.
    ''' An opening '{' is left in place, so the child's first ReadNext counts it as depth 1. An
    ''' opening '[' adds no depth.
    ''' </summary>
    Private Sub New(ByVal parent As JsonReader, ByVal json As String, ByVal position As Integer)
        _json = json
        _position = position
        _parent = parent
        _isChild = True
        SkipWhitespace()
        _position += 1
        SkipWhitespace()
        _closingChar = If(json(_position) = "{"c, "}"c, "]"c)
        Name = parent.Name
    End Sub

    ''' <summary>
    ''' Nothing is held, so there is nothing to release.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>
    ''' Returns False at the end of input, or in a child reader once its own closing character is
    ''' reached at depth 0.
    ''' </summary>
    Public Function ReadNext() As Boolean
        SkipWhitespace()
        If _position >= _json.Length Then
            Return False
        End If

        ' A ':' here means the caller left the previous property's value unread, so it is skipped
        ' or entered before the next name is sought.
        If _json(_position) = ":"c Then
            _position += 1
            SkipWhitespace()
            If _position >= _json.Length Then
                Return False
            End If
            Select Case _json(_position)
                Case "["c
                    _position += 1
                    SkipWhitespace()
                    ' An array of objects is entered like an object: the first '{' is consumed and
                    ' pushes a level. An array of scalars is stepped over element by element.
                    If _json(_position) = "{"c Then
                        _position += 1
                        _depth += 1
                        _nameStack.Add(Name)
                    ElseIf _json(_position) <> "]"c Then
                        Do
                            ReadValue()
                            SkipWhitespace()
                            If _position >= _json.Length OrElse (_json(_position) <> ","c AndAlso _json(_position) <> "]"c) OrElse _json(_position) = "]"c Then
                                Exit Do
                            End If
                            _position += 1
                        Loop
                    End If
                ' A string value is skipped. A backslash skips the character after it, so an
                ' escaped quote does not end the string.
                Case """"c
                    _position += 1
                    Do While _position < _json.Length
                        If _json(_position) = "\"c Then
                            _position += 1
                        ElseIf _json(_position) = """"c Then
                            Exit Do
                        End If
                        _position += 1
                    Loop
                    _position += 1
                ' The current Name is pushed and becomes the name restored when this object
                ' closes.
                Case "{"c
                    _position += 1
                    _depth += 1
                    _nameStack.Add(Name)
            End Select
        End If

        ' Scans to the quote that opens the next name. Numbers, commas, '[' and other characters
        ' fall through the Select and are simply stepped over.
        Do While _position < _json.Length
            Dim current As Char = _json(_position)
            If current = """"c Then
                Exit Do
            End If
            _position += 1
            Select Case current
                Case "{"c
                    _depth += 1
                    _nameStack.Add(Name)
                Case "}"c
                    NodeType = XmlNodeType.EndElement
                    _depth -= 1
                    ' For {"a":{"b":1}}, entering the inner object pushes "a" at index 1. Its '}'
                    ' drops depth to 1 and restores Name to "a" before the EndElement is reported.
                    Name = _nameStack(_depth)
                    _nameStack.RemoveAt(_depth)
                    ' A child stops at the brace that closes its starting object, copies its
                    ' position to the parent and returns False. A '}' inside a child array does
                    ' not match ']' and is reported as a normal EndElement.
                    If _isChild AndAlso current = _closingChar AndAlso _depth = 0 Then
                        _parent._position = _position
                        Return False
                    End If
                    Return True
                ' A lone ']' produces no node and scanning goes on. Only when a '}' follows
                ' directly is the enclosing object closed and reported in the same call.
                Case "]"c
                    NodeType = XmlNodeType.EndElement
                    If _isChild AndAlso current = _closingChar AndAlso _depth = 0 Then
                        _parent._position = _position
                        Return False
                    End If
                    SkipWhitespace()
                    If _position < _json.Length AndAlso _json(_position) = "}"c Then
                        NodeType = XmlNodeType.EndElement
                        _depth -= 1
                        Name = _nameStack(_depth)
                        _nameStack.RemoveAt(_depth)
                        _position += 1
                        If _isChild AndAlso _closingChar = "}"c AndAlso _depth = 0 Then
                            _parent._position = _position
                            Return False
                        End If
                        Return True
                    End If
                Case "n"c
                    ' A child whose value is null ends at once and moves the parent past the four
                    ' letters.
                    If _isChild AndAlso _depth = 0 AndAlso _position < _json.Length - 3 AndAlso _json(_position) = "u"c AndAlso _json(_position + 1) = "l"c AndAlso _json(_position + 2) = "l"c Then
                        _parent._position = _position + 3
                        Return False
                    End If
            End Select
        Loop

        ' Steps over the opening quote and takes everything up to the next quote as the name.
        ' Names are not unescaped.
        _position += 1
        If _position >= _json.Length Then
            Return False
        End If
        Dim start As Integer = _position
        Do While _position < _json.Length AndAlso _json(_position) <> """"
            _position += 1
        Loop
        If _position >= _json.Length Then
            Return False
        End If
        Name = _json.Substring(start, _position - start)
        _position += 1
        NodeType = XmlNodeType.Element
        Return True
    End Function

    ''' <summary>
    ''' The child starts at the current position, which should be the ':' after a name just returned
    ''' by ReadNext. Read the child until it returns False, then continue with this reader.
    ''' </summary>
    Public Function ReadChild() As JsonReader
        Return New JsonReader(Me, _json, _position)
    End Function

    ''' <summary>
    ''' Returns an empty string when no ':' follows. Otherwise it returns the value as ReadValue
    ''' decodes it.
    ''' </summary>
    Public Function ReadAssignment() As String
        SkipWhitespace()
        Dim value As String
        If _position < _json.Length AndAlso _json(_position) = ":"c Then
            _position += 1
            value = ReadValue()
        Else
            value = ""
        End If
        Return value
    End Function

    ''' <summary>
    ''' Handles three forms: a nested container is not read, a string is unescaped, and anything
    ''' else is returned as raw text.
    ''' </summary>
    Private Function ReadValue() As String
        SkipWhitespace()
        If _position >= _json.Length Then
            Return ""
        End If

        Dim hexCode As Integer
        Select Case _json(_position)
            ' A nested object or array given as a plain value moves the position to the end of
            ' input, so later ReadNext calls return False.
            Case "["c, "{"c
                _position = _json.Length
                Return ""
            Case """"c
                _position += 1
                Dim start As Integer = _position
                Do While _position < _json.Length
                    If _json(_position) = "\"c Then
                        _position += 1
                    ElseIf _json(_position) = """" Then
                        Exit Do
                    End If
                    _position += 1
                Loop
                _position += 1
                ' The position is already past the closing quote, so the length subtracts one to
                ' leave the quote out.
                Dim value As String = _json.Substring(start, _position - start - 1)
                Dim index As Integer = 0
                ' Decodes escapes in place, and after each replacement index moves past the
                ' inserted character so it is not read again. For the characters a, backslash,
                ' backslash, n, the pair becomes one backslash and the result is a, backslash, n
                ' rather than a line feed.
                Do
                    index = value.IndexOf("\"c, index)
                    If index = -1 OrElse index = value.Length - 1 Then
                        Exit Do
                    End If
                    If value(index + 1) = "u"c Then
                        If index > value.Length - 6 Then
                            Exit Do
                        End If
                        If Integer.TryParse(value.Substring(index + 2, 4), NumberStyles.AllowHexSpecifier, Nothing, hexCode) Then
                            value = value.Substring(0, index) & CStr(ChrW(hexCode)) & value.Substring(index + 6)
                        End If
                    ElseIf value(index + 1) = "r"c Then
                        value = value.Substring(0, index) & vbCr & value.Substring(index + 2)
                    ElseIf value(index + 1) = "n"c Then
                        value = value.Substring(0, index) & vbLf & value.Substring(index + 2)
                    ElseIf value(index + 1) = "t"c Then
                        value = value.Substring(0, index) & vbTab & value.Substring(index + 2)
                    ElseIf value(index + 1) = "b"c Then
                        value = value.Substring(0, index) & vbBack & value.Substring(index + 2)
                    ElseIf value(index + 1) = "f"c Then
                        value = value.Substring(0, index) & vbFormFeed & value.Substring(index + 2)
                    Else
                        value = value.Substring(0, index) & CStr(value(index + 1)) & value.Substring(index + 2)
                    End If
                    index += 1
                Loop While index < value.Length - 1
                Return value
            Case Else
                Dim start As Integer = _position
                Do While _position < _json.Length
                    Select Case _json(_position)
                        ' A closing bracket or comma ends a bare value but is not consumed. A tab
                        ' or space is consumed.
                        Case "]"c, "}"c, ","c
                            Return _json.Substring(start, _position - start)
                        Case ControlChars.Tab, " "c
                            _position += 1
                            Return _json.Substring(start, _position - start - 1)
                    End Select
                    _position += 1
                Loop
                Return _json.Substring(start, _position - start)
        End Select
    End Function

    ''' <summary>
    ''' Expects to be before a property's ':' and steps over that one character. It then reads a
    ''' bracketed list of scalars, or a single string as a one-item list; any other value gives an
    ''' empty list. A value is added only if a comma or ']' follows it, and the position is left on
    ''' the ']'.
    ''' </summary>
    Public Function ReadArray() As List(Of String)
        Dim values As New List(Of String)
        SkipWhitespace()
        _position += 1
        SkipWhitespace()
        If _position < _json.Length Then
            If _json(_position) = "["c Then
                _position += 1
                If _json(_position) <> "]"c Then
                    Do
                        Dim value As String = ReadValue()
                        SkipWhitespace()
                        If _position >= _json.Length OrElse (_json(_position) <> ","c AndAlso _json(_position) <> "]"c) Then
                            Exit Do
                        End If
                        values.Add(value)
                        If _json(_position) = "]"c Then
                            Exit Do
                        End If
                        _position += 1
                    Loop
                End If
            ElseIf _json(_position) = """"c Then
                values.Add(ReadValue())
            End If
        End If
        Return values
    End Function

    Private Sub SkipWhitespace()
        Do While _position < _json.Length AndAlso Char.IsWhiteSpace(_json(_position))
            _position += 1
        Loop
    End Sub

End Class
