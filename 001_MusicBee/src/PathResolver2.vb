' Resolves path strings against a reference file given to the constructor, then to the string
' overload of ResolvePath. Leading-backslash paths join the file's folder. Strings containing '/'
' resolve against the file as an absolute Uri. Other strings go to FileServices helpers. Results
' from those helpers are built in one StringBuilder that is reused, so each returned string must
' be taken before the next call.
Imports System.Text

Friend NotInheritable Class PathResolver2
    Private _file As String
    Private ReadOnly _folder As String
    Private ReadOnly _baseUri As Uri
    Private ReadOnly _buffer As New StringBuilder(260)

    Public Sub New()
    End Sub

    Public Sub New(ByVal file As String, Optional ByVal dir As String = Nothing)
        Me._file = file
        If file IsNot Nothing Then
            ' _baseUri stays Nothing when the file is not an absolute URI, and it is never updated
            ' afterwards.
            System.Uri.TryCreate(file, UriKind.Absolute, Me._baseUri)
            If dir IsNot Nothing Then
                ' Trimming a trailing backslash keeps joins to a single separator: dir "D:\Lists\"
                ' with value "\a.mp3" gives "D:\Lists\a.mp3".
                If Not dir.EndsWith("\") Then
                    Me._folder = dir
                Else
                    Me._folder = dir.Substring(0, dir.Length - 1)
                End If
            Else
                ' Without dir, the folder is only the text before the first backslash; for example
                ' "C:\Music\list.m3u" gives "C:".
                Dim num As Integer = file.IndexOf("\"c)
                If num <> -1 Then
                    Me._folder = file.Substring(0, num)
                End If
            End If
        End If
    End Sub

    Public Function ResolvePath(ByVal value As String) As String
        ' Empty strings and strings longer than 2083 characters resolve to Nothing.
        If String.IsNullOrEmpty(value) OrElse value.Length > 2083 Then
            Return Nothing
        End If
        If value.Chars(0) = "\"c Then
            ' A path starting with two backslashes is returned unchanged; any other leading
            ' backslash is appended to _folder.
            If value.StartsWith("\\", StringComparison.Ordinal) Then
                Return value
            End If
            Return Me._folder + value
        Else
            ' Any '/' sends the value through URI resolution against _baseUri; failure gives
            ' Nothing.
            If value.IndexOf("/"c) <> -1 Then
                Dim resolved As FilePath2 = Nothing
                If Not FilePath2.TryResolve(value, Me._baseUri, resolved) Then
                    Return Nothing
                End If
                Return resolved.GetRaw()
            Else
                If FileServices.FileServices.PathUtility.ypa(value) Then
                    Return value
                End If
                If Not FileServices.yek(Me._buffer, Me._file, value) Then
                    Return Nothing
                End If
            End If
        End If
        Return Me._buffer.ToString
    End Function

    Public Function ResolvePath(ByVal file As String, ByVal value As String) As String
        ' Replaces the stored file for this and all later calls, while _folder and _baseUri keep
        ' their constructor values.
        Me._file = file
        Return ResolvePath(value)
    End Function

    Public Function TryResolvePath(ByVal file As String, ByRef value As String) As Boolean
        ' The argument is resolved as a path value against the stored file, and True means a
        ' non-empty result.
        value = ResolvePath(file)
        Return Not String.IsNullOrEmpty(value)
    End Function

    Public Function ExpandShortPath(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return Nothing
        End If
        ' The value comes back unchanged unless AppEnvironment.adim is set, a folder is known and
        ' the value starts with that folder, compared case-insensitively.
        If Not AppEnvironment.adim OrElse Me._folder Is Nothing OrElse Not value.StartsWith(Me._folder, StringComparison.OrdinalIgnoreCase) Then
            Return value
        End If
        ' If the helper fails, the original value is returned rather than Nothing.
        If Not FileServices.yel(Me._buffer, Me._file, 16, value, 0) Then
            Return value
        End If
        Return Me._buffer.ToString
    End Function
End Class
