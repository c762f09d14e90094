' Reads JSON text forward-only in the style of an XmlReader. Read stops at each property name,
' reported as an Element with Name set, or at a closing brace, reported as an EndElement with Name
' restored to the property that opened that object. After an Element, the caller can take its
' value with ReadString or ReadValueList, open a child parser on it with ReadSubTree, or call Read
' again, which steps over a value still unread. A child parser shares the text and counts its own
' nesting from zero. When it reaches its matching close or a null, it moves the parent's charIndex
' past it so the parent carries on after the subtree.
Imports System.Xml
Imports System.Collections.Generic

Friend Structure XmlField
    Public Id, Value As String
    Public Sub New(ByVal id As String, ByVal value As String)
        Me.Id = id : Me.Value = value
    End Sub
End Structure
Friend Class JsonParser
    Implements IDisposable
    Public NodeType As XmlNodeType 'XmlNodeType.Element or XmlNodeType.EndElement
    Public Name As String
    Private text As String
    ''' <summary>
    ''' Set only on subtree parsers; it receives the resume position when the subtree ends.
    ''' </summary>
    Private parent As JsonParser
    Private isSubTree As Boolean
    ''' <summary>
    ''' The character, } or ], whose appearance at level 0 ends a subtree.
    ''' </summary>
    Private subTreeClosingChar As Char
    Private level As Integer = 0 ' < 0:root level, 0:in sub, 1: in sub-sub, ..
    ''' <summary>
    ''' Stack of property names, pushed when an object opens and popped when it closes, so Name
    ''' returns to the enclosing property at each EndElement.
    ''' </summary>
    Private names As New List(Of String)
    Private charIndex As Integer = 0
    Public Sub New(ByVal text As String)
        Me.text = text
        Me.parent = Nothing
        Me.isSubTree = False
    End Sub
    ''' <summary>
    ''' Expects startIndex just past an Element's name: it skips the colon and whitespace, then
    ''' picks } as terminator for a { value and ] for anything else, which also covers null.
    ''' charIndex stays on the opening character, so the first Read enters the object at level 1.
    ''' </summary>
    Private Sub New(ByVal parent As JsonParser, ByVal text As String, ByVal startIndex As Integer)
        Me.text = text
        Me.charIndex = startIndex
        Me.parent = parent
        Me.isSubTree = True
        SkipWhitespace()
        charIndex += 1
        SkipWhitespace()
        subTreeClosingChar = If(text.Chars(charIndex) = "{"c, "}"c, "]"c)
        Me.Name = parent.Name
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
    Public Function Read() As Boolean
        'based on Xmlreader
        SkipWhitespace()
        If charIndex >= text.Length Then Return False
        ' A colon here means the previous Element's value was not consumed. Objects and arrays of
        ' objects are entered, pushing the name; arrays of scalars are read through to their ];
        ' strings are skipped honouring backslash escapes. Numbers and literals are left to the
        ' scan loop below.
        If text.Chars(charIndex) = ":"c Then
            charIndex += 1
            'start processing Value
            SkipWhitespace()
            If charIndex >= text.Length Then Return False
            Select Case text.Chars(charIndex)
                Case "{"c
                    'start parse "struct", continue with first value name
                    charIndex += 1
                    level += 1
                    names.Add(Name)
                Case "["c
                    'start parse "array", continue with first value 
                    charIndex += 1
                    SkipWhitespace()
                    If text.Chars(charIndex) = "{"c Then
                        'array values are arrays (of structs or value-arrays or strings or values)
                        charIndex += 1
                        level += 1
                        names.Add(Name)
                    ElseIf text.Chars(charIndex) = "]"c Then
                        'array values are null (?)
                    Else
                        'array values are strings or values (add all to list and end on first without ,)
                        Do
                            ReadStringFromCurrent()
                            SkipWhitespace()
                            ' Stops on anything but a comma or ]; when the array ends normally,
                            ' charIndex is left on the ] for the scan loop.
                            If charIndex >= text.Length OrElse (text.Chars(charIndex) <> ","c AndAlso text.Chars(charIndex) <> "]"c) Then Exit Do
                            If text.Chars(charIndex) = "]"c Then Exit Do
                            charIndex += 1
                        Loop
                    End If
                Case """"c
                    'string value: skip to end of string
                    charIndex += 1
                    While charIndex < text.Length AndAlso text.Chars(charIndex) <> """"c
                        If text.Chars(charIndex) = "\"c Then charIndex += 1
                        charIndex += 1
                    End While
                    charIndex += 1
            End Select
        End If

        ' Scans to the opening quote of the next property name, acting on braces and brackets on
        ' the way; commas, numbers and literals are passed over.
        While charIndex < text.Length
            Dim c As Char = text.Chars(charIndex)
            'start of an attribute name, stop iterating
            If c = """"c Then Exit While
            charIndex += 1
            Select Case c
                Case "{"c
                    level += 1
                    names.Add(Name)
                ' The brace that brings a subtree back to level 0 ends it: the parent resumes just
                ' after the brace and Read returns False.
                Case "}"c
                    NodeType = XmlNodeType.EndElement
                    level -= 1
                    Name = names(level)
                    names.RemoveAt(level)
                    If isSubTree AndAlso text.Chars(charIndex - 1) = subTreeClosingChar AndAlso level = 0 Then
                        parent.charIndex = charIndex
                        Return False
                    End If
                    Return True
                ' A ] ends a subtree that began with [. Otherwise it yields a node only when a }
                ' follows, and both are consumed as one EndElement; a lone ] just sets NodeType
                ' and scanning goes on.
                Case "]"c
                    NodeType = XmlNodeType.EndElement
                    If isSubTree AndAlso text.Chars(charIndex - 1) = subTreeClosingChar AndAlso level = 0 Then
                        parent.charIndex = charIndex
                        Return False
                    End If
                    'pop value-array level if end of subarray
                    SkipWhitespace()
                    If charIndex < text.Length AndAlso text.Chars(charIndex) = "}"c Then
                        NodeType = XmlNodeType.EndElement
                        level -= 1
                        Name = names(level)
                        names.RemoveAt(level)
                        charIndex += 1
                        If isSubTree AndAlso subTreeClosingChar = "}"c AndAlso level = 0 Then
                            parent.charIndex = charIndex
                            Return False
                        End If
                        Return True
                    End If
                ' In a subtree whose value is null, the literal ends the subtree at once and the
                ' parent resumes after its four characters.
                Case "n"c
                    If isSubTree AndAlso level = 0 AndAlso charIndex < text.Length - 3 AndAlso text.Chars(charIndex) = "u"c AndAlso text.Chars(charIndex + 1) = "l"c AndAlso text.Chars(charIndex + 2) = "l"c Then
                        parent.charIndex = charIndex + 3
                        Return False
                    End If
            End Select
        End While
        'start of an attribute name
        charIndex += 1
        If charIndex >= text.Length Then Return False
        ' The name runs to the next quote with no escape handling. The closing quote is consumed,
        ' so the next call starts at the colon; an unterminated name ends reading.
        Dim attribStart As Integer = charIndex
        While charIndex < text.Length AndAlso text.Chars(charIndex) <> """"
            charIndex += 1
        End While
        If charIndex >= text.Length Then Return False
        Name = text.Substring(attribStart, charIndex - attribStart)
        charIndex += 1
        NodeType = XmlNodeType.Element
        Return True
    End Function
    ''' <summary>
    ''' Call right after Read returns an Element. The parent moves past the value only when the
    ''' child's Read returns False at its end; until then the parent is still at the colon.
    ''' </summary>
    Public Function ReadSubTree() As JsonParser
        'return subparser over "{..}" or "[..]" parse subtree
        Return New JsonParser(Me, text, charIndex)
    End Function
    ''' <summary>
    ''' Returns an empty string when the parser is not on a colon, for example if the value was
    ''' already consumed.
    ''' </summary>
    Public Function ReadString() As String
        SkipWhitespace()
        If charIndex < text.Length AndAlso text.Chars(charIndex) = ":"c Then
            charIndex += 1
            Return ReadStringFromCurrent()
        End If
        Return ""
    End Function
    ''' <summary>
    ''' An object or array value moves charIndex to the end of the text, so every later Read on this
    ''' parser returns False.
    ''' </summary>
    Private Function ReadStringFromCurrent() As String
        SkipWhitespace()
        If charIndex >= text.Length Then Return ""
        Dim c As Char = text.Chars(charIndex)
        If c = "["c OrElse c = "{"c Then
            'start of array or struct: end processing to escape from subelements
            charIndex = text.Length
            Return ""
        End If
        If c = """"c Then
            charIndex += 1
            Dim stringStart As Integer = charIndex
            While charIndex < text.Length AndAlso text.Chars(charIndex) <> """"
                If text.Chars(charIndex) = "\"c Then charIndex += 1
                charIndex += 1
            End While
            charIndex += 1
            ' Text between the quotes with escapes still raw; an unterminated string runs to the
            ' end of the text.
            Dim result As String = text.Substring(stringStart, charIndex - stringStart - 1)
            'replace special json \u-combinations using a simple/slow algorithm
            Dim ix As Integer = 0
            While True
                ix = result.IndexOf("\"c, ix)
                If ix = -1 OrElse ix = result.Length - 1 Then Exit While
                If result.Chars(ix + 1) = "u"c Then
                    If ix > result.Length - 6 Then Exit While
                    Dim escValue As Integer
                    If Int32.TryParse(result.Substring(ix + 2, 4), Globalization.NumberStyles.AllowHexSpecifier, Nothing, escValue) Then
                        result = result.Substring(0, ix) & ChrW(escValue) & result.Substring(ix + 6)
                    End If
                    ' Invalid hex leaves the six characters as they are; either way ix moves past
                    ' the backslash.
                    ix += 1
                Else
                    Dim escape As Integer = "nrtbf".IndexOf(result.Chars(ix + 1))
                    result = result.Substring(0, ix) & If(escape = -1, result.Chars(ix + 1), (vbLf & vbCr & vbTab & vbBack & vbFormFeed).Chars(escape)) & result.Substring(ix + 2)
                    ' Stepping past the produced character keeps a decoded backslash from starting
                    ' a new escape: \\n becomes a backslash followed by n, not a newline.
                    ix += 1
                End If
                If ix >= result.Length - 1 Then Exit While
            End While
            Return result
        Else
            ' Unquoted literals end at "]", "}" or a comma, which are left unread, or at a space or
            ' tab, which is consumed.
            Dim valueStart As Integer = charIndex
            While charIndex < text.Length
                c = text.Chars(charIndex)
                Select Case c
                    Case "]"c, "}"c, ","c
                        'end of literal value
                        Return text.Substring(valueStart, charIndex - valueStart)
                    Case " "c, ChrW(9)
                        charIndex += 1
                        Return text.Substring(valueStart, charIndex - valueStart - 1)
                End Select
                charIndex += 1
            End While
            Return text.Substring(valueStart, charIndex - valueStart)
        End If
    End Function
    ''' <summary>
    ''' Skips one character unchecked, expecting the colon after a name. An array yields its scalar
    ''' values in order and [] yields an empty list; a single string gives a one-element list, and
    ''' any other value gives an empty list. A value is added only when a comma or ] follows it, and
    ''' the closing ] is left for the next Read.
    ''' </summary>
    Public Function ReadValueList() As List(Of String)
        Dim result As New List(Of String)
        charIndex += 1
        SkipWhitespace()
        If charIndex >= text.Length Then Return result
        If text.Chars(charIndex) = "["c Then
            'start of array: read until end or until something else than "" or ,
            charIndex += 1
            SkipWhitespace()
            If text.Chars(charIndex) = "]"c Then Return result
            Do
                Dim arrayValue As String = ReadStringFromCurrent()
                SkipWhitespace()
                If charIndex >= text.Length OrElse (text.Chars(charIndex) <> ","c AndAlso text.Chars(charIndex) <> "]"c) Then Exit Do
                result.Add(arrayValue)
                If text.Chars(charIndex) = "]"c Then Exit Do
                charIndex += 1
            Loop
        ElseIf text.Chars(charIndex) = """"c Then
            'single string value
            result.Add(ReadStringFromCurrent())
        End If
        Return result
    End Function

    Private Sub SkipWhitespace()
        While charIndex < text.Length AndAlso Char.IsWhiteSpace(text.Chars(charIndex))
            charIndex += 1
        End While
    End Sub
End Class
