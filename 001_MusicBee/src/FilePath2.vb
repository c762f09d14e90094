''' <summary>
''' Wraps a path or URI string and answers questions about it: its kind (local path, URI containing
''' "://", or under two characters), validity, directory, file name, extensions and host, and it can
''' rewrite the directory, name or extension in place. Equality, ordering and hashing all ignore
''' case using ordinal rules. Widening conversions let strings and values mix freely, so a FilePath2
''' compares equal to a string that differs only in case. A default instance holds Nothing, which
''' the helpers that check for it treat like an empty path.
''' </summary>
Friend Structure FilePath2
    Implements IComparable(Of FilePath2), IEquatable(Of FilePath2)

    ''' <summary>
    ''' Mutable: SetDirectory, SetFileName and SetExtension replace it, and because this is a
    ''' structure, changes made on a copy do not reach the original.
    ''' </summary>
    Private _value As String
    Public Shared ReadOnly Empty As FilePath2
    Private Shared ReadOnly _invalidPathChars As Char()
    Private Shared ReadOnly _invalidFileNameChars As Char()

    Shared Sub New()
        Empty = New FilePath2("")
        _invalidFileNameChars = System.IO.Path.GetInvalidFileNameChars()
        Dim chars As New List(Of Char)(System.IO.Path.GetInvalidPathChars())
        ' Adds '*', '?' and '/' to the platform's invalid path characters, so IsValid rejects
        ' wildcards and forward slashes in local paths.
        chars.AddRange(New Char() {"*"c, "?"c, "/"c})
        _invalidPathChars = chars.ToArray()
    End Sub

    Public Sub New(value As String)
        _value = value
    End Sub

    Public Function IsEmpty() As Boolean
        Return String.IsNullOrEmpty(_value)
    End Function

    Public Function IsValid() As Boolean
        Dim result As Boolean
        ' Kind 1 is checked for invalid characters and kind 2 must be a well-formed absolute URI.
        ' Kind 0 (null or under two characters) is never valid.
        Select Case GetPathKind()
            Case CType(1, FileKind2)
                result = _value.IndexOfAny(_invalidPathChars) = -1
            Case CType(2, FileKind2)
                result = Uri.IsWellFormedUriString(_value, UriKind.Absolute)
            Case Else
                result = False
        End Select
        Return result
    End Function

    Public Function GetRaw() As String
        Return _value
    End Function

    Public Function IsRooted() As Boolean
        Return _value IsNot Nothing AndAlso _value.Length >= 2 AndAlso (_value(1) = ":"c OrElse _value(0) = "\"c)
    End Function

    Public Function GetPathKind() As FileKind2
        Dim result As FileKind2
        If _value Is Nothing OrElse _value.Length < 2 Then
            result = CType(0, FileKind2)
        ElseIf _value(1) = ":"c OrElse _value(0) = "\"c Then
            result = CType(1, FileKind2)
        ElseIf _value.IndexOf("://", StringComparison.Ordinal) <> -1 Then
            result = CType(2, FileKind2)
        Else
            result = CType(1, FileKind2)
        End If
        Return result
    End Function

    Public Function GetHost() As String
        Dim result As String
        If IsEmpty() Then
            result = Nothing
        Else
            Dim parsed As Uri = Nothing
            If Not Uri.TryCreate(_value, UriKind.Absolute, parsed) Then
                result = Nothing
            Else
                result = parsed.Host
            End If
        End If
        Return result
    End Function

    Public Function GetNormalized() As String
        Return FileServices.FileServices.PathUtility.ypb(_value)
    End Function

    Public Function GetDirectory() As FolderPath
        Dim result As FolderPath
        If _value Is Nothing Then
            result = FolderPath.Empty
        Else
            ' The trailing backslash is kept: in "C:\Music\a.mp3" the last '\' is at 8, which
            ' yields "C:\Music\". A backslash at 0 or 1, as in "\a.mp3", returns the whole value
            ' as the folder, and no backslash gives FolderPath.Empty.
            Dim index As Integer = _value.LastIndexOf("\"c)
            If index < 2 Then
                If index = -1 Then
                    result = FolderPath.Empty
                Else
                    result = New FolderPath(_value)
                End If
            Else
                result = New FolderPath(_value.Substring(0, index + 1))
            End If
        End If
        Return result
    End Function

    Public Sub SetDirectory(folder As FolderPath)
        ' Only kind 1 paths are rewritten. The folder text is joined to the name with no separator
        ' added, so it needs its own trailing backslash, as GetDirectory's results have. Other
        ' kinds throw, with the folder text as the message.
        If GetPathKind() = CType(1, FileKind2) Then
            _value = folder & _value.Substring(_value.LastIndexOf("\"c) + 1)
            Return
        End If
        Throw New InvalidOperationException(CStr(folder))
    End Sub

    Public Function GetFileName() As String
        If _value IsNot Nothing Then
            ' Both '\' and '/' count as separators. With neither present, LastIndexOfAny gives -1
            ' and the whole value is returned.
            Return _value.Substring(_value.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        End If
        Return ""
    End Function

    Public Sub SetFileName(name As String)
        _value = FileServices.FileServices.PathUtility.ypd(CStr(GetDirectory()), name)
    End Sub

    Public Function GetNameWithoutExtension() As String
        Dim result As String
        If _value Is Nothing Then
            result = ""
        Else
            Dim start As Integer = _value.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1
            Dim dot As Integer = _value.LastIndexOf("."c)
            ' A dot before the last separator belongs to a folder: "C:\x.y\track" has dot 4 and
            ' start 7, so "track" is returned, while "C:\a.b.mp3" gives "a.b".
            If dot < start Then
                result = _value.Substring(start)
            Else
                result = _value.Substring(start, dot - start)
            End If
        End If
        Return result
    End Function

    Public Function GetBaseName() As String
        Dim result As String
        Dim name As String = GetNameWithoutExtension()
        ' A ".lossy" suffix (any case) is stripped only when at least one character precedes it:
        ' "song.lossy" becomes "song", while ".lossy" alone has length 6 and is kept.
        If name.Length < 7 OrElse name(name.Length - 6) <> "."c OrElse String.Compare(name.Substring(name.Length - 6, 6), ".lossy", StringComparison.OrdinalIgnoreCase) <> 0 Then
            result = name
        Else
            result = name.Substring(0, name.Length - 6)
        End If
        Return result
    End Function

    Public Function GetExtension() As String
        Dim result As String
        If _value Is Nothing Then
            result = ""
        Else
            Dim index As Integer = _value.LastIndexOf("."c)
            ' Applies the same folder-dot rule as GetNameWithoutExtension, and the result keeps
            ' its leading dot, e.g. ".mp3".
            result = If(index = -1 OrElse index < _value.LastIndexOfAny(New Char() {"\"c, "/"c}), "", _value.Substring(index))
        End If
        Return result
    End Function

    Public Sub SetExtension(extension As String)
        ' The extension is accepted with or without a leading dot. The tail removed is as long as
        ' the string PathUtility.ypc returns for the current value.
        If extension IsNot Nothing AndAlso extension.StartsWith(".") Then
            _value = _value.Substring(0, _value.Length - FileServices.FileServices.PathUtility.ypc(_value).Length) & extension
            Return
        End If
        _value = _value.Substring(0, _value.Length - FileServices.FileServices.PathUtility.ypc(_value).Length) & "." & extension
    End Sub

    Public Function GetFullExtension() As String
        Dim result As String
        Dim index As Integer = _value.LastIndexOf("."c)
        If index = -1 Then
            result = ""
        ElseIf index < 7 OrElse _value(index - 6) <> "."c OrElse String.Compare(_value.Substring(index - 6, 6), ".lossy", StringComparison.OrdinalIgnoreCase) <> 0 Then
            result = _value.Substring(index)
        Else
            result = _value.Substring(index - 6)
        End If
        Return result
    End Function

    Public Shared Function TryResolve(text As String, baseUri As Uri, ByRef result As FilePath2) As Boolean
        Dim parsed As Uri = Nothing
        If Not Uri.TryCreate(text, UriKind.RelativeOrAbsolute, parsed) Then
            result = Empty
            Return False
        End If
        ' Relative text is combined with baseUri, and a file result is unescaped from LocalPath.
        ' Absolute file URIs use LocalPath directly, and any non-file URI keeps its full absolute
        ' form with escapes decoded.
        If Not parsed.IsAbsoluteUri Then
            If Not Uri.TryCreate(baseUri, parsed, parsed) Then
                result = Empty
                Return False
            End If
            If parsed.IsFile Then
                result = New FilePath2(Uri.UnescapeDataString(parsed.LocalPath))
                Return True
            End If
        End If
        If parsed.IsFile Then
            result = New FilePath2(parsed.LocalPath)
        Else
            result = New FilePath2(Uri.UnescapeDataString(parsed.AbsoluteUri))
        End If
        Return True
    End Function

    Public Shared Function IsValidFileName(name As String) As Boolean
        Return Not String.IsNullOrEmpty(name) AndAlso name.IndexOfAny(_invalidFileNameChars) = -1
    End Function

    Public Function IsValidPath() As Boolean
        Return FileServices.FileServices.PathUtility.ypa(_value)
    End Function

    Public Function GetRelativeTo(folder As FolderPath) As FilePath2
        Dim result As FilePath2
        Dim root As String = CStr(folder)
        ' The prefix match ignores case: with root "C:\Music\", "c:\music\a.mp3" becomes "a.mp3".
        ' A path outside the root is returned unchanged.
        If IsEmpty() Then
            result = Empty
        ElseIf Not _value.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            result = New FilePath2(_value)
        Else
            result = New FilePath2(_value.Substring(root.Length))
        End If
        Return result
    End Function

    ''' <summary>
    ''' For count of zero or less, keeps the last 1 - count segments: for "C:\a\b\c.mp3", 0 gives
    ''' "c.mp3" and -1 gives "b\c.mp3". Running out of backslashes sets position to -2, so the whole
    ''' value is returned.
    ''' </summary>
    Public Function TrimSegments(count As Integer) As FilePath2
        Dim position As Integer = _value.Length - 1
        Do While count <= 0
            Dim index As Integer = _value.LastIndexOf("\"c, position)
            If index = -1 Then
                position = -2
                Exit Do
            End If
            count += 1
            position = index - 1
        Loop
        Return _value.Substring(position + 2, _value.Length - position - 2)
    End Function

    Private Function EqualsPath(other As FilePath2) As Boolean Implements IEquatable(Of FilePath2).Equals
        Return String.Compare(_value, other._value, StringComparison.OrdinalIgnoreCase) = 0
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is FilePath2 Then Return EqualsPath(DirectCast(obj, FilePath2))
        Return TypeOf obj Is String AndAlso Me = DirectCast(obj, String)
    End Function

    ''' <summary>
    ''' Uses the same case-insensitive comparer as Equals, so equal paths get equal hashes. Nothing
    ''' is hashed as an empty string.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(_value, ""))
    End Function

    Public Function ToUri() As Uri
        Dim result As Uri = Nothing
        ' TryCreate's result is returned as is, which is Nothing when the value does not parse as
        ' an absolute URI.
        Uri.TryCreate(_value, UriKind.Absolute, result)
        Return result
    End Function

    Public Overrides Function ToString() As String
        Return If(_value, "")
    End Function

    Public Shared Widening Operator CType(value As String) As FilePath2
        Return New FilePath2(value)
    End Operator

    Public Shared Widening Operator CType(path As FilePath2) As String
        Return path._value
    End Operator

    Public Shared Operator =(left As FilePath2, right As FilePath2) As Boolean
        Return String.Compare(left._value, right._value, StringComparison.OrdinalIgnoreCase) = 0
    End Operator

    Public Shared Operator =(left As String, right As FilePath2) As Boolean
        Return String.Compare(left, right._value, StringComparison.OrdinalIgnoreCase) = 0
    End Operator

    Public Shared Operator =(left As FilePath2, right As String) As Boolean
        Return String.Compare(left._value, right, StringComparison.OrdinalIgnoreCase) = 0
    End Operator

    Public Shared Operator <>(left As FilePath2, right As FilePath2) As Boolean
        Return Not (left = right)
    End Operator

    Public Shared Operator <>(left As String, right As FilePath2) As Boolean
        Return Not (left = right)
    End Operator

    Public Shared Operator <>(left As FilePath2, right As String) As Boolean
        Return Not (left = right)
    End Operator

    Public Shared Operator &(path As FilePath2, text As String) As String
        Return path._value & text
    End Operator

    Public Shared Operator &(text As String, path As FilePath2) As String
        Return text & path._value
    End Operator

    Public Function CompareTo(other As FilePath2) As Integer Implements IComparable(Of FilePath2).CompareTo
        Return String.Compare(_value, other._value, StringComparison.OrdinalIgnoreCase)
    End Function

End Structure
