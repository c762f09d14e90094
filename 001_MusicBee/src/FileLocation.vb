' Builds file paths for the application: it joins folders and names, shortens path segments to 255
' characters, cleans up filenames, finds codec and startup files, and reduces lists of media files
' to their root folders. Temp files go in the system temp folder. They are named MusicBee_NNNNNN
' or name~NNNNNN from one shared counter, and the first MusicBee_ name issued deletes any
' MusicBee_ files already there. CleanUpFileUrls records temp files for later deletion. It is also
' the lock that makes choosing, opening and recording a temp name one step. The two root-folder
' methods split each path into cumulative folder prefixes below its drive or share root and
' compare them level by level.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading

Friend Class FileLocation
    'Absolute path resolvers based on PortableAppDataPath folder
    Public Shared ReadOnly PortableUrlResolver As New PartialUrlResolver(Settings.EnvironmentSettings.PortableAppDataPath)

    ' ***************************************************************************************************
    '                                           Temp Files
    ' ***************************************************************************************************
    Public Shared ReadOnly CleanUpFileUrls As New List(Of Url)
    
    ''' <summary>
    ''' Adds to the cleanup list under the same lock the temp-file methods take, so temp files made
    ''' elsewhere can be registered too.
    ''' </summary>
    Public Shared Sub RecordTempUrl(ByVal url As Url)
        SyncLock CleanUpFileUrls
            CleanUpFileUrls.Add(url)
        End SyncLock
    End Sub


    ''' <summary>
    ''' Shared sequence for temp names, incremented with Interlocked so concurrent callers get
    ''' distinct numbers. While it is still zero, GetNextTempFile purges old files, so the purge
    ''' happens only before any id has been issued by either naming method.
    ''' </summary>
    Private Shared uniqueFileId As Integer = 0

    ''' <summary>
    ''' Used as a quick pre-check in GetLocalFilename and as the whole test in IsValidFilename.
    ''' </summary>
    Private Shared ReadOnly invalidFilenameChars() As Char = Path.GetInvalidFileNameChars
    Private Shared ReadOnly tempPath As FolderLocation = New FolderLocation(Path.GetTempPath)

    ''' <summary>
    ''' An empty folder leaves the name untouched, so a bare filename or an already complete path
    ''' passes straight through.
    ''' </summary>
    Public Shared Function BuildUrl(ByVal folderPath As FolderLocation, ByVal filePath As String) As Url
        If folderPath.IsEmpty Then Return New Url(filePath)
        Return New Url(Win32.NativeIO.Path.Combine(folderPath, filePath))
    End Function
    Public Shared Function BuildUrl(ByVal folderPath As FolderLocation, ByVal folderName As String, ByVal filePath As String) As Url
        ' The subfolder is appended first; if the combined folder is still empty, the file name
        ' alone becomes the url.
        folderPath = FolderLocation.BuildPath(folderPath, folderName)
        If String.IsNullOrEmpty(folderPath.Location) Then Return New Url(filePath)
        Return New Url(Win32.NativeIO.Path.Combine(folderPath, filePath))
    End Function

    ''' <summary>
    ''' Overload that discards the truncation flag.
    ''' </summary>
    Public Shared Function GetNtfsCompliantUrl(ByVal folderPath As FolderLocation, ByVal filename As String) As Url
        Dim url As Url = BuildUrl(folderPath, filename) : Dim isTruncated As Boolean = False
        Return GetNtfsCompliantUrl(url, isTruncated)
    End Function
    ''' <summary>
    ''' Walks the segments from the last backslash back toward the start and cuts any segment longer
    ''' than 255 characters, setting isTruncated. Working from the end keeps the indices of the
    ''' earlier, unvisited part valid after a later segment shrinks. Only the last segment keeps its
    ''' extension. For example, a 300-character filename with a 4-character extension keeps its
    ''' first 251 and final 4 characters, 255 in all, while folder segments keep their first 255.
    ''' The part before the first backslash is never checked.
    ''' </summary>
    Public Shared Function GetNtfsCompliantUrl(ByVal url As Url, ByRef isTruncated As Boolean) As Url
        isTruncated = False

        Dim extensionLength As Integer = url.FilenameExtension.Length 'Only first iteration allows for existing extension that would push this over the limit

        'iterate the backslashes starting from the end (most common case should be the first iteration unless an extended ext is used)
        Dim currentEndIndex As Integer = url.Location.Length - 1

        While True
            Dim currentSlash As Integer = url.Location.LastIndexOf("\"c, currentEndIndex)
            If currentSlash <= 0 Then Exit While

            'reset index to slash
            If currentEndIndex - currentSlash > 255 Then
                'Punt when we hit the file path limit
                isTruncated = True
                ' Keeps everything up to the slash, the first 255-extensionLength characters of the
                ' segment, then everything from the last extensionLength characters of the segment
                ' onward.
                url.Location = url.Location.Substring(0, currentSlash + 1) + url.Location.Substring(currentSlash + 1, 255 - extensionLength) + url.Location.Substring(currentEndIndex - extensionLength + 1)
            End If
            extensionLength = 0 'extension already prevented exceeding limit, just avoid repeating extensionLength on the second cycle

            ' Moves to just before this slash, so the next LastIndexOf finds the start of the
            ' preceding segment.
            currentEndIndex = currentSlash - 1
        End While
        Return url
    End Function

    <MethodImpl(MethodImplOptions.NoInlining) _
    > Public Shared Function GetTempUrl(Optional ByVal filenameExtension As String = ".tmp") As Url
        ' Naming and recording happen under one lock, so the url is already registered for cleanup
        ' when returned; no file is created.
        SyncLock CleanUpFileUrls
            GetTempUrl = GetNextTempFile(filenameExtension)
            CleanUpFileUrls.Add(GetTempUrl)
        End SyncLock
    End Function
    <MethodImpl(MethodImplOptions.NoInlining) _
    > Public Shared Function CreateTempUrl(Optional ByVal filenameExtension As String = ".tmp") As Url
        ' Opens and at once closes an exclusive write stream, leaving an empty file on disk;
        ' GetTempStream writes the url into the function's return variable through its ByRef
        ' argument.
        Using GetTempStream(filenameExtension, IO.FileAccess.Write, IO.FileShare.None, 4096, CreateTempUrl)
        End Using
    End Function
    <MethodImpl(MethodImplOptions.NoInlining) _
    > Public Shared Function GetTempStream(ByVal filenameExtension As String, ByVal access As IO.FileAccess, ByVal share As IO.FileShare, ByVal bufferSize As Integer, ByRef tempUrl As Url) As IO.FileStream
        SyncLock CleanUpFileUrls
            tempUrl = GetNextTempFile(filenameExtension)
            ' The Finally records the url whether or not opening succeeds.
            Try
                Return Win32.NativeIO.File.OpenWriteStream(tempUrl, FileMode.Create, access, share, bufferSize, False)
            Finally
                CleanUpFileUrls.Add(tempUrl)
            End Try
        End SyncLock
    End Function
    ''' <summary>
    ''' Names the temp file after the target so it is recognisable, with a counter suffix to keep it
    ''' unique. It is opened exclusively with a 64 KB buffer; unlike GetTempStream, this takes no
    ''' lock and does not add the url to CleanUpFileUrls.
    ''' </summary>
    Public Shared Function GetNamedTempStream(ByVal url As Url, ByVal access As IO.FileAccess, ByRef tempUrl As Url) As IO.FileStream
        Dim filenameWithoutExt As String = url.FilenameWithoutExtension
        ' Leaves room for the suffix: 242 characters plus ~ and six digits is 249, plus .flac is
        ' 254, within the 255 limit checked by GetNtfsCompliantUrl.
        If filenameWithoutExt.Length > 242 Then filenameWithoutExt = filenameWithoutExt.Substring(0, 242)

        'it would be neat to use the URL filename directly, but since we expect the target location to get overwritten
        'we build a unique filename based on the expected filename
        tempUrl = BuildUrl(tempPath, filenameWithoutExt & String.Format("~{0:000000}", Interlocked.Increment(uniqueFileId)) & url.FilenameExtension)
        Return Win32.NativeIO.File.OpenWriteStream(tempUrl, IO.FileMode.Create, access, IO.FileShare.None, 65536, False)
    End Function
    <MethodImpl(MethodImplOptions.NoInlining) _
  > Private Shared Function GetNextTempFile(ByVal filenameExtension As String) As Url
        ' Deletes every MusicBee_ file directly in the temp folder, the same pattern this method
        ' uses for its names.
        If uniqueFileId = 0 Then
            'purge temporary files of previous run
            For Each fileUrl In Win32.NativeIO.Directory.GetUrls(tempPath, "MusicBee_*.*", Win32.DirectorySearchOption.TopDirectoryOnly, True)
                Win32.NativeIO.File.Delete(fileUrl, True)
            Next
        End If
        ' With the default extension and a counter of zero this gives MusicBee_000001.tmp;
        ' GetNamedTempStream shares the counter, so numbers can skip.
        Return BuildUrl(tempPath, String.Format("MusicBee_{0:000000}", Interlocked.Increment(uniqueFileId)) & filenameExtension)
    End Function
    ''' <summary>
    ''' Temp-folder matches ignore case, while the application data check uses the default
    ''' culture-sensitive comparison; an empty url is never temporary.
    ''' </summary>
    Public Shared Function IsTempUrl(ByVal url As Url) As Boolean
        If url.IsEmpty Then Return False
        Return url.Location.StartsWith(tempPath, StringComparison.OrdinalIgnoreCase) OrElse _
               url.Location.StartsWith(Settings.EnvironmentSettings.ApplicationDataPath)
    End Function


    ' ***************************************************************************************************
    '                                           Core App Files
    ' ***************************************************************************************************
    Public Shared Function FindFile(ByVal filename As String) As Url
        ' Rooted names are only checked for existence. Relative names are tried in the Codec
        ' subfolder of the startup folder first, then in the startup folder itself; Url.Empty
        ' means not found.
        If String.IsNullOrEmpty(filename) Then Return Url.Empty
        If FolderLocation.IsPathRooted(filename) Then
            If Win32.NativeIO.File.Exists(filename) Then
                Return New Url(filename)
            Else
                Return Url.Empty
            End If
        End If

        If Win32.NativeIO.File.Exists(BuildUrl(Settings.EnvironmentSettings.StartupPath, "Codec", filename)) Then
            Return BuildUrl(Settings.EnvironmentSettings.StartupPath, "Codec", filename)
        ElseIf Win32.NativeIO.File.Exists(BuildUrl(Settings.EnvironmentSettings.StartupPath, filename)) Then
            Return BuildUrl(Settings.EnvironmentSettings.StartupPath, filename)
        Else
            Return Url.Empty
        End If
    End Function

    Public Shared Function GetLocalFilename(ByVal filename As String) As String
        Return GetLocalFilename(filename, False)
    End Function
    Public Shared Function GetLocalFilename(ByVal filename As String, ByVal forceReplaceInvalidCharWithSpace As Boolean) As String
        ' Fast path: an empty name, or one with no invalid character that does not start with a
        ' space or dot, is returned unchanged.
        If filename.Length = 0 OrElse (filename.IndexOfAny(invalidFilenameChars) = -1 AndAlso filename.Chars(0) <> " "c AndAlso filename.Chars(0) <> "."c) Then Return filename

        'replace invalid path and filename characters
        Dim sb As New Text.StringBuilder(filename)
        ' Walks backwards so that removing a character never shifts positions still to be visited.
        ' With the force flag, every reserved or control character is mapped as a space would be,
        ' which is mapping entry 9.
        For i As Integer = sb.Length - 1 To 0 Step -1
            Select Case sb.Chars(i)
                Case "\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c
                        If forceReplaceInvalidCharWithSpace Then sb.Chars(i) = GetMappedInvalidChar(" "c) Else sb.Chars(i) = GetMappedInvalidChar(sb.Chars(i))
                        ' A mapping result of Chr(0) means the character is dropped rather than
                        ' replaced.
                        If sb.Chars(i) = Chr(0) Then sb.Remove(i, 1)
                Case Else
                    ' Control characters and the space itself land here, so ordinary spaces also
                    ' pass through the mapping in both modes.
                    If sb.Chars(i) <= " "c Then
                        If forceReplaceInvalidCharWithSpace Then sb.Chars(i) = GetMappedInvalidChar(" "c) Else sb.Chars(i) = GetMappedInvalidChar(sb.Chars(i))
                        If sb.Chars(i) = Chr(0) Then sb.Remove(i, 1)
                    End If
            End Select
        Next

        ' Leading spaces and dots that survive mapping are stripped; a name made only of them
        ' becomes an empty string.
        Dim startIndex As Integer = 0
        While startIndex < sb.Length AndAlso (sb.Chars(startIndex) = " "c OrElse sb.Chars(startIndex) = "."c)
            startIndex += 1
        End While

        Return sb.ToString(startIndex, sb.Length - startIndex)
    End Function

    ''' <summary>
    ''' Returns one FilterListValue per run of consecutive files that share at least their first
    ''' folder below the root. Each value holds the run's deepest common folder and its file count.
    ''' It relies on the list being sorted so that files of one tree are adjacent; otherwise the
    ''' same folder can appear in several entries.
    ''' </summary>
    Public Shared Function GetRootFoldersFromSortedFiles(ByVal sortedFiles As List(Of Media.MediaFile)) As List(Of FilterListValue)
        Dim rootFolders As New List(Of FilterListValue)
        Dim prevParts(7) As String
        Dim prevLen As Integer = 0
        Dim pathParts(7) As String
        Dim depth As Integer
        Dim matchesHierarchy As Integer = 0

        For Each file In sortedFiles 'uses fact that sortedFiles is sorted
            Dim filepath As String = file.Url.ToString
            ' For a drive path, index 2 is the backslash after the drive letter. For a UNC path it
            ' is the backslash after the server name, and a server with no following backslash is
            ' skipped.
            Dim ix As Integer = If(filepath.StartsWith("\"), filepath.IndexOf("\"c, 2), 2)
            If ix = -1 Then Continue For

            depth = 0
            ' Collects up to eight cumulative prefixes: C:\Music\A\1.mp3 gives C:\Music\ at index
            ' 0 and C:\Music\A\ at index 1. A file directly in the root gets depth 0.
            Do
                ix = filepath.IndexOf("\"c, ix + 1)
                If ix = -1 Then Exit Do
                pathParts(depth) = filepath.Substring(0, ix + 1)
                depth += 1
            Loop While depth < 8

            ' Searches from the deepest level both paths have down to 0. Since each part is a
            ' prefix of the next, the first equal level is the deepest shared folder.
            Dim maxCommonDepth As Integer = If(prevLen < depth, prevLen, depth)
            Dim matchLevel As Integer = maxCommonDepth
            Do
                matchLevel -= 1
            Loop While matchLevel >= 0 AndAlso String.Compare(prevParts(matchLevel), pathParts(matchLevel), StringComparison.OrdinalIgnoreCase) <> 0

            ' With no shared folder, the previous run is emitted with its deepest common folder
            ' and count, and this file's full prefixes start a new run. A depth-0 file leaves
            ' prevLen at 0, so it is counted in no run.
            If matchLevel = -1 Then
                'hierarchy does not match
                If prevLen > 0 Then rootFolders.Add(New FilterListValue(prevParts(prevLen - 1), matchesHierarchy)) 'end of one folderSet
                matchesHierarchy = 1 'start of new folderSet 
                Array.Copy(pathParts, prevParts, depth)
                prevLen = depth
            Else
                ' Same tree, so count the file and shrink the common prefix to the shared levels.
                ' For example, after C:\M\A\1 and C:\M\A\2 the run is C:\M\A\ with count 2.
                ' C:\M\B\3 then matches at level 0, making it C:\M\ with count 3, and a following
                ' D:\X\4 emits (C:\M\, 3).
                matchesHierarchy += 1
                matchLevel += 1
                Array.Copy(pathParts, prevParts, matchLevel)
                prevLen = matchLevel
            End If
        Next

        If prevLen > 0 Then rootFolders.Add(New FilterListValue(prevParts(prevLen - 1), matchesHierarchy)) 'end of last folderSet

        Return rootFolders
    End Function
    Public Shared Function GetRootFolders(ByVal sourceFiles As List(Of Media.MediaFile), Optional ByVal category As Media.MediaCategory = Media.MediaCategory.None) As List(Of FolderLocation)
        'optimally find root folders
        '- group per root
        '- group by depth:
        '  - while all files have the same folder at given depth, followup on same depth
        '  - if only one folder, add it and proceed to lower depth of same group
        '  - if multiple folder names, proceed to lower depth of each group
        '  - stop at max depth 7
        '  - add them during routine to a result list
        '  - do not add parent folders twice
        Dim groupedSets As New Dictionary(Of String, HashSet(Of String)())(StringComparer.OrdinalIgnoreCase) 'arrays of HashSet indexed by level, one set of those for each root
        For Each file In sourceFiles
            Dim filepath As String = file.Url.ToString
            Dim offset As Integer = If(filepath.StartsWith("\"), filepath.IndexOf("\"c, 2), 2)
            If offset = -1 Then Continue For

            ' The group key is the drive or share root plus a category digit (video 0, audiobook
            ' 1, otherwise 2), so videos and music on C:\ are resolved separately.
            Dim rootKey As String = filepath.Substring(0, offset + 1) & If(file.Category = Media.MediaCategory.Video, "0", If(file.Category = Media.MediaCategory.AudioBook, "1", "2"))
            Dim folderLevelArray() As HashSet(Of String) = Nothing
            If Not groupedSets.TryGetValue(rootKey, folderLevelArray) Then
                ' Seven sets, one per folder depth below the root; deeper folders are not
                ' recorded.
                ReDim folderLevelArray(6)
                For j As Integer = 0 To 6
                    folderLevelArray(j) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) 'filesystems are case insensitive
                Next
                groupedSets.Add(rootKey, folderLevelArray)
            End If

            ' The replacement path ends in *.* with no trailing backslash, so for such files only
            ' the organisation folder and its ancestors are recorded, not the file's own
            ' subfolders.
            If Media.Library.KeepOrganised AndAlso category <> Media.MediaCategory.None Then
                Dim organisationFolder As FolderLocation = Media.Library.Organisation(file, category)
                If Not organisationFolder.IsEmpty AndAlso organisationFolder.IsParentOf(file.Url) Then
                    'files in organisation folder are already grouped in one root
                    filepath = BuildUrl(organisationFolder, "*.*")
                End If
            End If

            For i As Integer = 0 To 6
                offset = filepath.IndexOf("\"c, offset + 1)
                If offset = -1 Then Exit For
                folderLevelArray(i).Add(filepath.Substring(0, offset + 1))
            Next i
        Next file

        'Now we have a set of folders per level per section. Get a distinct list of folders that represents all files.
        Dim rootFolders As New List(Of FolderLocation)
        For Each folderLevelArray In groupedSets.Values
            For level As Integer = 0 To 6
                ' Descends while the next level holds exactly one folder, and at level 0 also
                ' requires a single top folder. It stops at the first level whose next level is
                ' empty or has several folders, or at level 6, and adds every folder of that
                ' level. For example, C:\M\A\1 and C:\M\B\2 stop at level 0 and add C:\M\.
                If level <> 6 AndAlso folderLevelArray(level + 1).Count = 1 AndAlso (level <> 0 OrElse folderLevelArray(0).Count = 1) Then
                    Continue For
                End If
                For Each f As FolderLocation In folderLevelArray(level)
                    Dim parentFound As Boolean = False
                    ' A folder already covered by a listed ancestor is skipped; a folder that is
                    ' an ancestor of a listed one replaces the first such entry instead of being
                    ' added.
                    For i As Integer = 0 To rootFolders.Count - 1
                        If rootFolders(i).IsParentOf(f) Then
                            parentFound = True
                            Exit For
                        ElseIf f.IsParentOf(rootFolders(i)) Then
                            parentFound = True
                            rootFolders(i) = f
                            Exit For
                        End If
                    Next i
                    If parentFound Then Continue For
                    rootFolders.Add(f)
                Next
                ' Only the chosen level of each group contributes folders.
                Exit For
            Next level
        Next folderLevelArray

        Return rootFolders
    End Function
    ''' <summary>
    ''' Builds the path to folder.jpg in the file's own folder.
    ''' </summary>
    Public Shared Function GetFolderThumbUrl(ByVal file As Media.MediaFile) As Url
        Return BuildUrl(file.Url.FolderPath, "folder.jpg")
    End Function
    ''' <summary>
    ''' Checks only against the platform's invalid filename characters; leading spaces or dots are
    ''' not rejected here.
    ''' </summary>
    Public Shared Function IsValidFilename(ByVal filename As String) As Boolean
        Return filename.LastIndexOfAny(invalidFilenameChars) = -1
    End Function

    ''' <summary>
    ''' Maps each of the nine reserved characters to a fixed index of InvalidCharMapping; any other
    ''' character, including space and control characters, uses entry 9.
    ''' </summary>
    Public Shared Function GetMappedInvalidChar(ByVal sourceChar As Char) As Char
        Select Case sourceChar
            Case """"c : Return Settings.EnvironmentConfiguration.InvalidCharMapping(0)
            Case "<"c : Return Settings.EnvironmentConfiguration.InvalidCharMapping(1)
            Case ">"c : Return Settings.EnvironmentConfiguration.InvalidCharMapping(2)
            Case "|"c : Return Settings.EnvironmentConfiguration.InvalidCharMapping(3)
            Case ":"c : Return Settings.EnvironmentConfiguration.InvalidCharMapping(4)
            Case "*"c : Return Settings.EnvironmentConfiguration.InvalidCharMapping(5)
            Case "?"c : Return Settings.EnvironmentConfiguration.InvalidCharMapping(6)
            Case "\"c : Return Settings.EnvironmentConfiguration.InvalidCharMapping(7)
            Case "/"c : Return Settings.EnvironmentConfiguration.InvalidCharMapping(8)
            Case Else : Return Settings.EnvironmentConfiguration.InvalidCharMapping(9)
        End Select
    End Function
End Class
