' Builds paths for the application's temporary files and derives file and folder names from paths
' and lists of media files. Temp files live in one folder, the system temp path unless
' SetTempFolder applies a configured one, and are named MusicBee_ plus a counter. The first
' CreateTempFile or DeleteStaleFiles call under the shared lock sweeps earlier files that match
' that pattern. The other shared functions keep no state: they resolve and shorten paths, clean
' file names with the configured replacement characters, and group media file paths or find root
' folders for them.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text

Friend NotInheritable Class TempFiles
    Public Shared ReadOnly BaseFolder As PathResolver = New PathResolver(CStr(AppEnvironment.StorageFolder))
    ''' <summary>
    ''' Set by the first sweep. It is read and written only under syncRoot, so the sweep runs once
    ''' before numbering starts.
    ''' </summary>
    Private Shared staleFilesDeleted As Boolean = False
    ''' <summary>
    ''' Counts temp names handed out in this process. It starts at zero on each run, so names from
    ''' an earlier run repeat, which is why the stale files are swept first.
    ''' </summary>
    Private Shared tempFileCounter As Integer = 0
    Private Shared tempFolder As FolderPath = New FolderPath(Path.GetTempPath)
    Private Shared ReadOnly syncRoot As New Object
    Private Shared ReadOnly invalidFileNameChars As Char() = Path.GetInvalidFileNameChars

    Public Shared Function ResolveFile(ByVal folder As FolderPath, ByVal fileName As String) As FilePath2
        Dim result As FilePath2
        ' An empty folder leaves the file name as it is, so the result is a relative path.
        If folder.IsEmpty() Then
            result = New FilePath2(fileName)
        Else
            result = New FilePath2(FileServices.FileServices.PathUtility.Combine(CStr(folder), fileName))
        End If
        Return result
    End Function

    Public Shared Function ResolveFile(ByVal folder As FolderPath, ByVal subFolder As String, ByVal fileName As String) As FilePath2
        ' The subfolder is joined first, so the emptiness test below applies to the combined
        ' folder.
        folder = FolderPath.Combine(folder, subFolder)
        Dim result As FilePath2
        If String.IsNullOrEmpty(folder.Path) Then
            result = New FilePath2(fileName)
        Else
            result = New FilePath2(FileServices.FileServices.PathUtility.Combine(CStr(folder), fileName))
        End If
        Return result
    End Function

    Public Shared Function ShortenPath(ByVal folder As FolderPath, ByVal fileName As String) As FilePath2
        Return ShortenPath(ResolveFile(folder, fileName))
    End Function

    ''' <summary>
    ''' Walks the path from right to left, one component at a time, and cuts any component longer
    ''' than 255 characters down to 255. Only the rightmost component keeps its extension. For
    ''' example, a 300-character file name whose extension has length 4 keeps its first 251
    ''' characters plus the extension. Folder components are cut at 255 characters.
    ''' </summary>
    Public Shared Function ShortenPath(ByVal filePath As FilePath2) As FilePath2
        Dim extensionLength As Integer = filePath.GetExtension().Length
        Dim i As Integer = filePath.GetRaw().Length - 1
        While True
            Dim separatorIndex As Integer = filePath.GetRaw().LastIndexOf("\"c, i)
            ' Stops once no separator is left, or when the only separator left is at index 0.
            If separatorIndex <= 0 Then Exit While
            If i - separatorIndex > 255 Then
                ' i still marks the end of this component in the old string, so the tail taken
                ' from i - extensionLength + 1 is the kept extension followed by the rest of the
                ' path.
                filePath = New FilePath2(filePath.GetRaw().Substring(0, separatorIndex + 1) & filePath.GetRaw().Substring(separatorIndex + 1, 255 - extensionLength) & filePath.GetRaw().Substring(i - extensionLength + 1))
            End If
            ' Only the rightmost component counts as having an extension; the folders above it are
            ' cut plainly.
            extensionLength = 0
            i = separatorIndex - 1
        End While
        Return filePath
    End Function

    Public Shared Sub SetTempFolder()
        If Not AppSettings2.TempFolder.IsEmpty() Then tempFolder = AppSettings2.TempFolder
    End Sub

    Public Shared Sub DeleteStaleFiles()
        SyncLock syncRoot
            ' AndAlso binds tighter than OrElse. The sweep runs if none has run yet, or at
            ' shutdown if this process has handed out temp names.
            If Program.ShutdownState = ConnectionState.Closing AndAlso tempFileCounter > 0 OrElse Not staleFilesDeleted Then
                staleFilesDeleted = True
                For Each staleFile As FilePath2 In FileServices.FileServices.FileSearch.GetFiles(tempFolder, "MusicBee_*.*", FileServices.SearchOption.TopDirectoryOnly)
                    FileServices.FileServices.FileService.Delete(staleFile, True)
                Next staleFile
            End If
        End SyncLock
    End Sub

    Public Shared Function CreateTempFile(ByVal suffix As String) As FilePath2
        Dim value As FilePath2
        SyncLock syncRoot
            ' The same one-time sweep as DeleteStaleFiles. It runs here so that files from an
            ' earlier run are gone before their numbers are used again.
            If Not staleFilesDeleted Then
                staleFilesDeleted = True
                For Each staleFile As FilePath2 In FileServices.FileServices.FileSearch.GetFiles(tempFolder, "MusicBee_*.*", FileServices.SearchOption.TopDirectoryOnly)
                    FileServices.FileServices.FileService.Delete(staleFile, True)
                Next staleFile
            End If
            tempFileCounter += 1
            ' The counter is formatted to six digits and the suffix is appended as given. For
            ' example, the 12th call with ".tmp" gives MusicBee_000012.tmp. Above 999999 the
            ' number simply gets longer. Only the path is returned; no file is created.
            value = ResolveFile(tempFolder, String.Format("MusicBee_{0:000000}", tempFileCounter) & suffix)
        End SyncLock
        Return value
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function CreateEmptyTempFile(ByVal suffix As String) As FilePath2
        Dim filePath As FilePath2 = Nothing
        ' FileMode.Create creates or truncates the file, and disposing the stream at once leaves a
        ' zero-length file at the returned path.
        Using OpenTempFile(suffix, FileAccess.Write, filePath)
        End Using
        Return filePath
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function OpenTempFile(ByVal suffix As String, ByVal access As FileAccess, ByRef filePath As FilePath2) As FileStream
        ' The path comes back through the ByRef argument because the return value is the stream,
        ' which the caller must dispose. Other handles may read the file while it is open.
        filePath = CreateTempFile(suffix)
        Return FileServices.FileServices.FileService.Open(filePath, FileMode.Create, access, FileShare.Read, 65536, False)
    End Function

    Public Shared Function IsTempFile(ByVal filePath As FilePath2) As Boolean
        Return Not filePath.IsEmpty() AndAlso (filePath.GetRaw().StartsWith(CStr(tempFolder), StringComparison.OrdinalIgnoreCase) OrElse filePath.GetRaw().StartsWith(CStr(AppEnvironment.LocalTempFolder)))
    End Function

    ''' <summary>
    ''' A rooted name is used as given. A relative name is looked up in the application folder, or
    ''' in its Codec subfolder when isCodec is set. A path that does not exist yields
    ''' FilePath2.Empty.
    ''' </summary>
    Public Shared Function ResolveCodec(ByVal fileName As String, ByVal isCodec As Boolean) As FilePath2
        Dim result As FilePath2
        If FileServices.FileServices.PathUtility.IsRooted(fileName) Then
            result = CType(fileName, FilePath2)
        ElseIf isCodec Then
            result = ResolveFile(CType(AppEnvironment.ApplicationFolder, FolderPath), "Codec", fileName)
        Else
            result = ResolveFile(CType(AppEnvironment.ApplicationFolder, FolderPath), fileName)
        End If
        If FileServices.FileServices.FileService.Exists(result) Then
            Return result
        End If
        Return FilePath2.Empty
    End Function

    Public Shared Function SanitizeFileName(ByVal fileName As String) As String
        Return SanitizeFileName(fileName, False)
    End Function

    Public Shared Function SanitizeFileName(ByVal fileName As String, ByVal useSpaceReplacement As Boolean) As String
        ' Fast path: an empty name is returned unchanged, and so is one that has no invalid
        ' characters and does not start with a space or a dot. Spaces inside such a name are kept,
        ' whereas the loop below passes every space through the replacement table.
        If fileName.Length = 0 OrElse (fileName.IndexOfAny(invalidFileNameChars) = -1 AndAlso fileName.Chars(0) <> " "c AndAlso fileName.Chars(0) <> "."c) Then Return fileName
        Dim builder As StringBuilder = New StringBuilder(fileName)
        ' Walks backwards so that removing a character does not shift the ones still to be
        ' visited.
        For i As Integer = builder.Length - 1 To 0 Step -1
            Dim c As Char = builder.Chars(i)
            Select Case c
                Case ":"c
                Case "\"c
                Case "/"c
                Case "*"c
                Case "?"c
                Case """"c
                Case "<"c
                Case ">"c
                Case "|"c
                Case Else
                    ' Characters above space are kept. Space and control characters fall through
                    ' with the reserved ones and are replaced.
                    If c > " "c Then Continue For
            End Select
            If useSpaceReplacement Then
                ' With useSpaceReplacement, every replaced character takes the entry for space,
                ' index 9, instead of its own entry.
                builder.Chars(i) = GetReplacementChar(" "c)
            Else
                builder.Chars(i) = GetReplacementChar(c)
            End If
            ' A replacement of ChrW(0) means the character is dropped instead of replaced.
            If builder.Chars(i) = ChrW(0) Then builder.Remove(i, 1)
        Next
        Dim j As Integer = 0
        ' Leading spaces and dots are trimmed after replacement. For example, ".hidden" takes the
        ' slow path only because of its leading dot and comes back as "hidden".
        While j < builder.Length AndAlso (builder.Chars(j) = " "c OrElse builder.Chars(j) = "."c)
            j += 1
        End While
        Return builder.ToString(j, builder.Length - j)
    End Function

    ''' <summary>
    ''' Splits the list into runs of consecutive files that share a folder, and pairs each run's
    ''' deepest common folder with its file count. Each path gives up to eight folder prefixes below
    ''' its drive or server. A file joins the current run if it shares one of them, and the run's
    ''' folder narrows to the shared depth; otherwise the run is emitted and a new one begins. For
    ''' example, C:\Music\A\1, C:\Music\B\2, D:\x\3 give (C:\Music\, 2) and (D:\x\, 1).
    ''' </summary>
    Public Shared Function BuildFolderGroups(ByVal files As List(Of MediaFile)) As List(Of ZeroSeparatedString)
        Dim groups As List(Of ZeroSeparatedString) = New List(Of ZeroSeparatedString)
        Dim previousFolders As String() = New String(7) {}
        Dim previousCount As Integer = 0
        Dim currentFolders As String() = New String(7) {}
        Dim groupSize As Integer = 0
        Dim i As Integer = 0
        Dim count As Integer = files.Count
        While i < count
            Dim filePath As String = files(i).Path.ToString
            ' For a path with a leading backslash, the start is the separator after the server
            ' name; otherwise it is index 2, just after a drive letter. If that separator is
            ' missing, the result is -1 and the file is skipped.
            Dim position As Integer = If(filePath.StartsWith("\"), filePath.IndexOf("\"c, 2), 2)
            If position <> -1 Then
                Dim currentCount As Integer = 0
                Do
                    position = filePath.IndexOf("\"c, position + 1)
                    If position = -1 Then Exit Do
                    currentFolders(currentCount) = filePath.Substring(0, position + 1)
                    currentCount += 1
                Loop While currentCount <= 7
                Dim j As Integer = If(previousCount < currentCount, previousCount, currentCount)
                Do
                    j -= 1
                Loop While j >= 0 AndAlso String.Compare(previousFolders(j), currentFolders(j), StringComparison.OrdinalIgnoreCase) <> 0
                If j = -1 Then
                    If previousCount > 0 Then
                        groups.Add(New ZeroSeparatedString(previousFolders(previousCount - 1), groupSize))
                    End If
                    groupSize = 1
                    Array.Copy(currentFolders, previousFolders, currentCount)
                    previousCount = currentCount
                Else
                    groupSize += 1
                    j += 1
                    ' Only the shared levels are kept, so the next file is compared against the
                    ' run's common folders.
                    Array.Copy(currentFolders, previousFolders, j)
                    previousCount = j
                End If
            End If
            i += 1
        End While
        If previousCount > 0 Then groups.Add(New ZeroSeparatedString(previousFolders(previousCount - 1), groupSize))
        Return groups
    End Function

    ''' <summary>
    ''' Finds the folders that enclose the files, per drive or server. The first pass records, for
    ''' each folder prefix on the files' paths, up to two different child folders. The second pass
    ''' turns prefixes with two children into roots, keeping the shallower of any nested pair. A
    ''' drive with no such branch instead uses its deepest recorded prefix. For example, C:\a\b\f
    ''' and C:\a\c\g branch at C:\a\; a lone C:\a\b\f also gives C:\a\.
    ''' </summary>
    Public Shared Function GetRootFolders(ByVal files As List(Of MediaFile), ByVal kind As MediaKind) As List(Of FolderPath)
        Dim children As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To files.Count - 1
            Dim filePath As String = files(i).Path.ToString
            If AppState.IsOrganiseEnabled AndAlso CByte(kind) <> 0 Then
                Dim rootFolder As FolderPath = AppState.FileOrganiser.GetRootFolder(files(i), kind)
                ' A file under its organiser root becomes root\*\*.*, so all such files share the
                ' one child *, and that root becomes their deepest prefix.
                If rootFolder.IsUnderPathString(CType(filePath, FilePath2)) Then filePath = CStr(ResolveFile(rootFolder, "*", "*.*"))
            End If
            Dim j As Integer = If(filePath.StartsWith("\"), filePath.IndexOf("\"c, 2), 2) + 1
            ' A UNC path with no separator after the server gives -1 + 1 = 0 and is skipped.
            If j = 0 Then
                Continue For
            End If
            Do
                Dim parentFolder As String = filePath.Substring(0, j)
                j = filePath.IndexOf("\"c, j) + 1
                ' No separator is left, so only the file name remains and the file's own folder is
                ' never added as a key.
                If j = 0 Then
                    Exit Do
                End If
                Dim subFolders As List(Of String) = Nothing
                If Not children.TryGetValue(parentFolder, subFolders) Then
                    subFolders = New List(Of String)
                    Dim item As String = filePath.Substring(0, j)
                    subFolders.Add(item)
                    children.Add(parentFolder, subFolders)
                Else
                    If subFolders.Count > 1 Then
                        ' This prefix already branches, so the deeper prefixes of this file add
                        ' nothing.
                        Exit Do
                    End If
                    Dim subFolder As String = filePath.Substring(0, j)
                    If String.Compare(subFolders(0), subFolder, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        subFolders.Add(subFolder)
                        ' A second, different child makes this prefix a branch point, and the walk
                        ' stops here for this file.
                        Exit Do
                    End If
                End If
            Loop
        Next
        Dim branchedDrives As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim deepestByDrive As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim roots As List(Of FolderPath) = New List(Of FolderPath)
        For Each keyValuePair As KeyValuePair(Of String, List(Of String)) In children
            Dim key As String = keyValuePair.Key
            Dim drive As String = key.Substring(0, If(key.StartsWith("\"), key.IndexOf("\"c, 2), 2) + 1)
            If keyValuePair.Value.Count > 1 Then
                Dim handled As Boolean = False
                For k As Integer = 0 To roots.Count - 1
                    If key.StartsWith(CStr(roots(k)), StringComparison.OrdinalIgnoreCase) Then
                        handled = True
                        Exit For
                    End If
                    If roots(k).Path.StartsWith(key, StringComparison.OrdinalIgnoreCase) Then
                        ' An existing root nested under this branch is replaced by the shallower
                        ' branch.
                        roots(k) = CType(key, FolderPath)
                        handled = True
                        Exit For
                    End If
                Next
                If Not handled Then
                    branchedDrives.Add(drive)
                    roots.Add(CType(key, FolderPath))
                End If
            Else
                ' Prefixes that do not branch matter only for drives that have no branch; the
                ' longest such key per drive is the deepest.
                If Not branchedDrives.Contains(drive) Then
                    Dim deepest As String = Nothing
                    If Not deepestByDrive.TryGetValue(drive, deepest) Then
                        deepestByDrive.Add(drive, key)
                    ElseIf key.Length > deepest.Length Then
                        deepestByDrive(drive) = key
                    End If
                End If
            End If
        Next
        For Each keyValuePair2 As KeyValuePair(Of String, String) In deepestByDrive
            ' A drive that got a branch root is left out here, whatever order the dictionary was
            ' enumerated in.
            If Not branchedDrives.Contains(keyValuePair2.Key) Then
                roots.Add(CType(keyValuePair2.Value, FolderPath))
            End If
        Next
        Return roots
    End Function

    Public Shared Function GetFolderImage(ByVal file As MediaFile) As FilePath2
        Return ResolveFile(file.Path.GetDirectory(), "folder.jpg")
    End Function

    Public Shared Function HasValidFileName(ByVal fileName As String) As Boolean
        ' Unlike SanitizeFileName, a leading space or dot does not make a name invalid here.
        Return fileName.LastIndexOfAny(invalidFileNameChars) = -1
    End Function

    ''' <summary>
    ''' Each of the nine reserved characters maps to its own index, 0 to 8, in the replacement
    ''' setting. Any other character, including space and control characters, uses index 9, so the
    ''' setting needs at least ten entries.
    ''' </summary>
    Public Shared Function GetReplacementChar(ByVal c As Char) As Char
        Select Case c
            Case """"c
                Return AppSettings2.InvalidCharReplacements(0)
            Case "<"c
                Return AppSettings2.InvalidCharReplacements(1)
            Case ">"c
                Return AppSettings2.InvalidCharReplacements(2)
            Case "|"c
                Return AppSettings2.InvalidCharReplacements(3)
            Case ":"c
                Return AppSettings2.InvalidCharReplacements(4)
            Case "*"c
                Return AppSettings2.InvalidCharReplacements(5)
            Case "?"c
                Return AppSettings2.InvalidCharReplacements(6)
            Case "\"c
                Return AppSettings2.InvalidCharReplacements(7)
            Case "/"c
                Return AppSettings2.InvalidCharReplacements(8)
        End Select
        Return AppSettings2.InvalidCharReplacements(9)
    End Function
End Class
