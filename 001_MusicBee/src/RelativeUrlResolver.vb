''' <summary>
''' Converts between absolute paths and forms stored relative to a base folder. PartialUrlResolver
''' only drops and restores the drive: in portable mode, a path on the base folder's drive is stored
''' from its first backslash. Its GetAbsolutePath puts the drive back and can remap the result from
''' one folder to another through two RelativeUrlResolver instances. RelativeUrlResolver stores
''' paths relative to its base folder and resolves UNC, drive-relative, URI-style, rooted and plain
''' relative forms.
''' </summary>
Friend Class PartialUrlResolver
    Private relativeTo As String
    Private relativeToDriveRoot As String
    Private remap As Boolean = False
    Private urlFromResolver As RelativeUrlResolver
    Private urlToResolver As RelativeUrlResolver

    Public Sub New(ByVal relativeTo As String)
        Me.relativeTo = relativeTo
        If relativeTo IsNot Nothing Then
            ' The drive root is the text before the first backslash, for example E: for
            ' E:\MusicBee\AppData.
            Dim i As Integer = relativeTo.IndexOf("\"c)
            If i <> -1 Then relativeToDriveRoot = relativeTo.Substring(0, i)
        End If
    End Sub
    Public Sub EnableRemap(ByVal fromFolder As FolderLocation, ByVal toFolder As FolderLocation)
        remap = True
        urlFromResolver = New RelativeUrlResolver(fromFolder)
        urlToResolver = New RelativeUrlResolver(toFolder)
    End Sub
    Public Function GetAbsolutePath(ByVal location As String) As String
        If String.IsNullOrEmpty(location) Then Return Nothing
        ' A single leading backslash marks a drive-relative path, so \Music\a.mp3 becomes
        ' E:\Music\a.mp3; \\ paths are left alone.
        If location.Chars(0) = "\"c AndAlso Not location.StartsWith("\\", StringComparison.Ordinal) Then location = relativeToDriveRoot + location
        Dim remappedUrl As Url
        ' The path is made relative to the old folder and resolved against the new one; if that
        ' fails, the unmapped path is kept.
        If remap AndAlso urlToResolver.TryGetAbsolutePath(urlFromResolver.GetRelativePath(location), remappedUrl) Then
            location = remappedUrl
        End If
        Return location
    End Function
    Public Function GetRelativePath(ByVal path As String) As String
        If String.IsNullOrEmpty(path) Then Return Nothing
        ' Only the drive is cut, so E:\Music\a.mp3 is stored as \Music\a.mp3.
        If Not Settings.EnvironmentSettings.PortableMode OrElse Not path.StartsWith(relativeToDriveRoot, StringComparison.OrdinalIgnoreCase) Then Return path
        Return path.Substring(relativeToDriveRoot.Length)
    End Function
End Class
Friend Class RelativeUrlResolver
    Private relativeTo As String
    Private relativeToDriveRoot As String
    Private baseUri As Uri
    ''' <summary>
    ''' Reused buffer for both native path calls; each result is copied out with ToString before
    ''' returning.
    ''' </summary>
    Private workingString As New System.Text.StringBuilder(260)
    Public Sub New(ByVal relativeTo As String, Optional ByVal driveRoot As String = Nothing)
        Me.relativeTo = relativeTo
        If relativeTo IsNot Nothing Then
            Uri.TryCreate(Win32.NativeIO.ToSystemPath(relativeTo), UriKind.Absolute, baseUri)
            If driveRoot IsNot Nothing Then
                ' A trailing backslash is trimmed so that prefixing a path that starts with a
                ' backslash does not double it: E:\ becomes E:.
                If Not driveRoot.EndsWith("\") Then
                    relativeToDriveRoot = driveRoot
                Else
                    relativeToDriveRoot = driveRoot.Substring(0, driveRoot.Length - 1)
                End If
            Else
                Dim i As Integer = relativeTo.IndexOf("\"c)
                If i <> -1 Then relativeToDriveRoot = relativeTo.Substring(0, i)
            End If
        End If
    End Sub
    Public Function GetAbsolutePath(ByVal location As String) As String
        If String.IsNullOrEmpty(location) OrElse location.Length > 2083 Then Return Nothing
        If location.Chars(0) = "\"c Then
            If location.StartsWith("\\", StringComparison.Ordinal) Then Return location
            'drive root
            Return relativeToDriveRoot + location
        ElseIf location.IndexOf("/"c) <> -1 Then
            'Uri relative path
            Dim result As Url
            ' Paths containing / are resolved as URI references against the base folder's URI; a
            ' parse failure gives Nothing.
            If Not Url.TryParse(location, baseUri, result) Then Return Nothing
            Return result.Location
        ElseIf FolderLocation.IsPathRooted(location) Then
            'complete path
            Return location
        Else
            'file relative path
            If Not Win32.PathCombine(workingString, relativeTo, location) Then Return Nothing
            Return workingString.ToString
        End If
    End Function
    Public Function TryGetAbsolutePath(ByVal location As String, ByRef absolutePath As String) As Boolean
        absolutePath = GetAbsolutePath(location)
        Return Not String.IsNullOrEmpty(absolutePath)
    End Function
    Public Function GetRelativePath(ByVal path As String) As String
        If String.IsNullOrEmpty(path) Then Return Nothing
        If Not Settings.EnvironmentSettings.PortableMode OrElse Not path.StartsWith(relativeToDriveRoot, StringComparison.OrdinalIgnoreCase) Then Return path
        ' Computed from relativeTo treated as a folder; if the call fails, the absolute path is
        ' kept.
        If Not Win32.PathRelativePathTo(workingString, relativeTo, 16, path, 0) Then Return path '16: FILE_ATTRIBUTE_DIRECTORY
        Return workingString.ToString()
    End Function

End Class
