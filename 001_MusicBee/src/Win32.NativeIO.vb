Imports System.IO

Partial Friend Module Win32

    ''' <summary>
    ''' How far a folder search goes: the folder only, the folder and its immediate subfolders, or
    ''' the whole tree.
    ''' </summary>
    Public Enum DirectorySearchOption
        ''' <summary>
        ''' The numbers are not in order of depth. Enumerate maps AllDirectories to no limit,
        ''' ImmediateDirectory to depth 1, and any other value, including TopDirectoryOnly, to depth
        ''' 0.
        ''' </summary>
        TopDirectoryOnly = 0
        AllDirectories = 1
        ImmediateDirectory = 2
    End Enum

    ''' <summary>
    ''' File calls on the program's own Url and FolderLocation types. The program writes paths with
    ''' "\"; where the system uses "/", paths are turned to the system's form on the way in and back
    ''' on the way out. A trailing suppressErrors argument makes a call give False, Nothing or an
    ''' empty result instead of throwing.
    ''' </summary>
    Public NotInheritable Class NativeIO

        ''' <summary>
        ''' The class has only shared members and nested classes, so it is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Where the separator is "\" the path is returned as it is. Elsewhere every "\" becomes
        ''' the system separator, so "\music\a.mp3" gives "/music/a.mp3". Nothing passes through as
        ''' Nothing.
        ''' </summary>
        Friend Shared Function ToSystemPath(location As String) As String
            If location Is Nothing OrElse IO.Path.DirectorySeparatorChar = "\"c Then Return location
            Return location.Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Function

        ''' <summary>
        ''' This is the inverse of ToSystemPath, so "/music/a.mp3" comes back as "\music\a.mp3" and
        ''' the two calls round-trip.
        ''' </summary>
        Friend Shared Function FromSystemPath(location As String) As String
            If location Is Nothing OrElse IO.Path.DirectorySeparatorChar = "\"c Then Return location
            Return location.Replace(IO.Path.DirectorySeparatorChar, "\"c)
        End Function

        Public NotInheritable Class File

            Private Sub New()
            End Sub

            Public Shared Function Exists(url As Url) As Boolean
                ' IO.File.Exists answers False instead of throwing for an unreadable or invalid
                ' path.
                Return IO.File.Exists(ToSystemPath(url.Location))
            End Function

            ''' <summary>
            ''' FileMode.Open makes a missing file throw, or give Nothing with suppressErrors. The
            ''' caller owns and disposes the returned stream.
            ''' </summary>
            Public Shared Function OpenReadStream(url As Url, share As FileShare, options As FileOptions, suppressErrors As Boolean) As FileStream
                Try
                    Return New FileStream(ToSystemPath(url.Location), FileMode.Open, FileAccess.Read, share, 4096, options)
                Catch When suppressErrors
                    Return Nothing
                End Try
            End Function

            ''' <summary>
            ''' Unlike Copy and Move, this makes no folder, so a missing folder fails the open. The
            ''' mode decides whether an existing file is kept, truncated or refused.
            ''' </summary>
            Public Shared Function OpenWriteStream(url As Url, mode As FileMode, access As FileAccess, share As FileShare, bufferSize As Integer, suppressErrors As Boolean) As FileStream
                Try
                    Return New FileStream(ToSystemPath(url.Location), mode, access, share, bufferSize)
                Catch When suppressErrors
                    Return Nothing
                End Try
            End Function

            ''' <summary>The file's bytes, or Nothing when there is no such file.</summary>
            Public Shared Function ReadAllBytes(url As Url) As Byte()
                ' Existence is checked and the bytes are read in two separate calls, so a file
                ' removed between them still throws.
                If Not Exists(url) Then Return Nothing
                Return IO.File.ReadAllBytes(ToSystemPath(url.Location))
            End Function

            Public Shared Function Create(url As Url, suppressErrors As Boolean) As Boolean
                Try
                    ' IO.File.Create opens the file with FileMode.Create, which truncates an
                    ' existing file to zero length. Disposing at once leaves an empty, closed
                    ' file.
                    IO.File.Create(ToSystemPath(url.Location)).Dispose()
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function

            Public Shared Function Delete(url As Url, suppressErrors As Boolean) As Boolean
                Try
                    ' IO.File.Delete does not throw for a missing file, so deleting one returns
                    ' True.
                    IO.File.Delete(ToSystemPath(url.Location))
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function

            ''' <summary>Copies a file; the target's folder is made where it is missing.</summary>
            Public Shared Function Copy(fromUrl As Url, toUrl As Url, overwrite As Boolean, suppressErrors As Boolean) As Boolean
                Try
                    ' CreateDirectory does nothing for a folder that already exists. A folder made
                    ' here stays even if the copy then fails.
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ToSystemPath(toUrl.Location)))
                    ' With overwrite False, an existing target throws, or gives False with
                    ' suppressErrors.
                    IO.File.Copy(ToSystemPath(fromUrl.Location), ToSystemPath(toUrl.Location), overwrite)
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function

            ''' <summary>Moves a file; the target's folder is made where it is missing.</summary>
            Public Shared Function Move(fromUrl As Url, toUrl As Url, suppressErrors As Boolean) As Boolean
                Try
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ToSystemPath(toUrl.Location)))
                    ' IO.File.Move throws when the target already exists. Replace is the call that
                    ' removes it first.
                    IO.File.Move(ToSystemPath(fromUrl.Location), ToSystemPath(toUrl.Location))
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' Puts fromUrl in the place of toUrl, which need not exist.
            ''' </summary>
            Public Shared Function Replace(fromUrl As Url, toUrl As Url, suppressErrors As Boolean) As Boolean
                Try
                    Dim toPath As String = ToSystemPath(toUrl.Location)
                    ' Between the delete and the move, toPath does not exist, and if the move then
                    ' fails the old file is already gone. The target's folder is not made here.
                    If IO.File.Exists(toPath) Then IO.File.Delete(toPath)
                    IO.File.Move(ToSystemPath(fromUrl.Location), toPath)
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function

            Public Shared Function GetAttributes(url As Url, suppressErrors As Boolean) As FileAttributes
                Try
                    Return IO.File.GetAttributes(ToSystemPath(url.Location))
                Catch When suppressErrors
                    ' A value of -1 sets every bit, so a test such as (attributes And Hidden) =
                    ' Hidden comes out True. Callers must compare with -1 before testing flags.
                    Return CType(-1, FileAttributes)
                End Try
            End Function

            Public Shared Function SetAttributes(url As Url, attributes As FileAttributes, suppressErrors As Boolean) As Boolean
                Try
                    IO.File.SetAttributes(ToSystemPath(url.Location), attributes)
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function

            Public Shared Function GetLastWriteTimeUtc(url As Url) As DateTime
                ' There is no suppressErrors here. For a missing file the framework returns a
                ' fixed default time instead of throwing.
                Return IO.File.GetLastWriteTimeUtc(ToSystemPath(url.Location))
            End Function

            Public Shared Function GetCreationTimeUtc(url As Url) As DateTime
                Return IO.File.GetCreationTimeUtc(ToSystemPath(url.Location))
            End Function

            Public Shared Function SetLastWriteTimeUtc(url As Url, time As DateTime, suppressErrors As Boolean) As Boolean
                Try
                    IO.File.SetLastWriteTimeUtc(ToSystemPath(url.Location), time)
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function
        End Class

        Public NotInheritable Class Directory

            Private Sub New()
            End Sub

            Public Shared Function Exists(path As FolderLocation) As Boolean
                ' A Nothing or empty location answers False without touching the disk.
                Return Not String.IsNullOrEmpty(path.Location) AndAlso IO.Directory.Exists(ToSystemPath(path.Location))
            End Function

            Public Shared Function Create(path As FolderLocation, suppressErrors As Boolean) As Boolean
                Try
                    ' CreateDirectory makes every missing parent too, and it succeeds for a folder
                    ' that already exists.
                    IO.Directory.CreateDirectory(ToSystemPath(path.Location))
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function

            Public Shared Function Delete(path As FolderLocation, recursive As Boolean, suppressErrors As Boolean) As Boolean
                Try
                    ' With recursive False, a folder that still holds entries throws.
                    IO.Directory.Delete(ToSystemPath(path.Location), recursive)
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function

            Public Shared Function Move(fromPath As FolderLocation, toPath As FolderLocation, suppressErrors As Boolean) As Boolean
                Try
                    ' Trailing separators are trimmed from both ends of the move. For example,
                    ' "\music\old\" becomes "/music/old/" on a "/" system and then "/music/old".
                    IO.Directory.Move(ToSystemPath(fromPath.Location).TrimEnd(IO.Path.DirectorySeparatorChar), ToSystemPath(toPath.Location).TrimEnd(IO.Path.DirectorySeparatorChar))
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' Copies a folder with all its files and subfolders; existing files are overwritten.
            ''' </summary>
            Public Shared Function Copy(fromPath As FolderLocation, toPath As FolderLocation, suppressErrors As Boolean) As Boolean
                Try
                    ' Trimming lets source.Length cut off exactly the relative part. With source
                    ' "/a/b" and target "/c", the file "/a/b/x/y.mp3" gives "/x/y.mp3" and is
                    ' copied to "/c/x/y.mp3".
                    Dim source As String = ToSystemPath(fromPath.Location).TrimEnd(IO.Path.DirectorySeparatorChar)
                    Dim target As String = ToSystemPath(toPath.Location).TrimEnd(IO.Path.DirectorySeparatorChar)
                    IO.Directory.CreateDirectory(target)
                    ' Folders are made before any file, so empty subfolders are copied and every
                    ' file's folder already exists. Both listings are complete before copying
                    ' starts.
                    For Each folder As String In IO.Directory.GetDirectories(source, "*", SearchOption.AllDirectories)
                        IO.Directory.CreateDirectory(target & folder.Substring(source.Length))
                    Next
                    For Each file As String In IO.Directory.GetFiles(source, "*", SearchOption.AllDirectories)
                        IO.File.Copy(file, target & file.Substring(source.Length), True)
                    Next
                    Return True
                Catch When suppressErrors
                    Return False
                End Try
            End Function

            Public Shared Function IsEmpty(path As FolderLocation, suppressErrors As Boolean) As Boolean
                Try
                    ' EnumerateFileSystemEntries is lazy, so Any stops at the first entry. A
                    ' missing or unreadable folder gives False, meaning "not empty", with
                    ' suppressErrors.
                    Return Not IO.Directory.EnumerateFileSystemEntries(ToSystemPath(path.Location)).Any()
                Catch When suppressErrors
                    Return False
                End Try
            End Function

            Public Shared Function EnumerateUrls(path As FolderLocation, searchPattern As String, searchOption As DirectorySearchOption, suppressErrors As Boolean) As IEnumerable(Of Url)
                ' The result is lazy. Without suppressErrors, a folder that can't be read throws
                ' while the caller iterates, not when this call returns.
                Return From entry In Enumerate(path, searchPattern, searchOption, False, True, False, suppressErrors) Select New Url(FromSystemPath(entry.FullName))
            End Function

            Public Shared Function GetUrls(path As FolderLocation, searchPattern As String, searchOption As DirectorySearchOption, suppressErrors As Boolean) As List(Of Url)
                ' Copying into a list runs the whole walk at once, so errors appear here.
                Return New List(Of Url)(EnumerateUrls(path, searchPattern, searchOption, suppressErrors))
            End Function

            ''' <summary>
            ''' The files of a folder; with skipHidden, hidden files and hidden folders are left out.
            ''' </summary>
            Public Shared Function EnumerateFiles(path As FolderLocation, searchPattern As String, searchOption As DirectorySearchOption, skipHidden As Boolean, suppressErrors As Boolean) As IEnumerable(Of DirectoryFileInfo)
                ' Only files are yielded. With skipHidden, a hidden folder is neither listed nor
                ' walked into.
                Return From entry In Enumerate(path, searchPattern, searchOption, skipHidden, True, False, suppressErrors) Select ToFileInfo(entry)
            End Function

            Public Shared Function GetFiles(path As FolderLocation, searchPattern As String, searchOption As DirectorySearchOption, suppressErrors As Boolean) As List(Of DirectoryFileInfo)
                ' Hidden files and folders are included.
                Return New List(Of DirectoryFileInfo)(EnumerateFiles(path, searchPattern, searchOption, False, suppressErrors))
            End Function

            Public Shared Function EnumerateDirectories(path As FolderLocation, searchPattern As String, searchOption As DirectorySearchOption, suppressErrors As Boolean) As IEnumerable(Of DirectoryFileInfo)
                ' Folders are yielded at every depth the search option allows.
                Return From entry In Enumerate(path, searchPattern, searchOption, False, False, True, suppressErrors) Select ToFileInfo(entry)
            End Function

            Public Shared Function GetDirectoryNames(path As FolderLocation, searchPattern As String, searchOption As DirectorySearchOption, suppressErrors As Boolean) As List(Of FolderLocation)
                ' No "\" is appended here, unlike the folder Urls ToFileInfo builds.
                Return New List(Of FolderLocation)(From entry In Enumerate(path, searchPattern, searchOption, False, False, True, suppressErrors) Select New FolderLocation(FromSystemPath(entry.FullName)))
            End Function

            Public Shared Function EnumerateFileSystemInfos(path As FolderLocation, searchPattern As String, searchOption As DirectorySearchOption, suppressErrors As Boolean) As IEnumerable(Of DirectoryFileInfo)
                ' Files and folders are yielded together, in walk order.
                Return From entry In Enumerate(path, searchPattern, searchOption, False, True, True, suppressErrors) Select ToFileInfo(entry)
            End Function

            Private Shared Function ToFileInfo(entry As FileSystemInfo) As DirectoryFileInfo
                ' Folders have no length and get 0.
                Dim length As Long = If(TypeOf entry Is IO.FileInfo, DirectCast(entry, IO.FileInfo).Length, 0L)
                Dim location As String = FromSystemPath(entry.FullName)
                ' A folder's Url ends in "\" so it can be told from a file's, so "\music\rock"
                ' becomes "\music\rock\". A location already ending in "\" is left alone.
                If TypeOf entry Is DirectoryInfo AndAlso Not location.EndsWith("\") Then location &= "\"
                Return New DirectoryFileInfo(New Url(location), entry.CreationTimeUtc, entry.LastWriteTimeUtc, length, entry.Attributes)
            End Function

            ''' <summary>
            ''' Walks a folder lazily, folder by folder. A folder that can't be read ends the walk with
            ''' its exception, or with suppressErrors is passed over.
            ''' </summary>
            Private Shared Iterator Function Enumerate(path As FolderLocation, searchPattern As String, searchOption As DirectorySearchOption, skipHidden As Boolean, includeFiles As Boolean, includeFolders As Boolean, suppressErrors As Boolean) As IEnumerable(Of FileSystemInfo)
                ' A Nothing or empty pattern matches every entry.
                If String.IsNullOrEmpty(searchPattern) Then searchPattern = "*"
                ' The queue holds each folder with its depth below the start. This gives
                ' breadth-first order: all of one folder's entries come before any subfolder's,
                ' and shallower folders come before deeper ones.
                Dim pending As New Queue(Of KeyValuePair(Of DirectoryInfo, Integer))
                pending.Enqueue(New KeyValuePair(Of DirectoryInfo, Integer)(New DirectoryInfo(ToSystemPath(path.Location)), 0))
                ' With ImmediateDirectory, maxDepth is 1. The start folder (depth 0) queues its
                ' subfolders at depth 1, and those queue nothing because 1 < 1 is False.
                Dim maxDepth As Integer = If(searchOption = DirectorySearchOption.AllDirectories, Integer.MaxValue, If(searchOption = DirectorySearchOption.ImmediateDirectory, 1, 0))
                Do While pending.Count > 0
                    Dim current As KeyValuePair(Of DirectoryInfo, Integer) = pending.Dequeue()
                    Dim entries As FileSystemInfo()
                    Dim subFolders As DirectoryInfo()
                    Try
                        ' The pattern filters only what is yielded. GetDirectories lists every
                        ' subfolder, so "*.mp3" still walks into folders whose names don't match.
                        entries = current.Key.GetFileSystemInfos(searchPattern)
                        ' Both listings share one Try, so a folder whose listing fails yields
                        ' nothing at all. Without suppressErrors the exception leaves the iterator
                        ' and ends the caller's For Each.
                        subFolders = If(current.Value < maxDepth, current.Key.GetDirectories(), New DirectoryInfo() {})
                    Catch When suppressErrors
                        Continue Do
                    End Try
                    For Each entry As FileSystemInfo In entries
                        ' A hidden entry is skipped before the include checks, so a hidden folder
                        ' is not yielded either.
                        If skipHidden AndAlso (entry.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden Then Continue For
                        If TypeOf entry Is DirectoryInfo Then
                            If includeFolders Then Yield entry
                        ElseIf includeFiles Then
                            Yield entry
                        End If
                    Next
                    For Each folder As DirectoryInfo In subFolders
                        ' Skipping a hidden subfolder here also leaves out everything beneath it.
                        If skipHidden AndAlso (folder.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden Then Continue For
                        ' A linked folder is not walked into: a link to a folder above it (as in /proc) never ends.
                        If (folder.Attributes And FileAttributes.ReparsePoint) = FileAttributes.ReparsePoint Then Continue For
                        pending.Enqueue(New KeyValuePair(Of DirectoryInfo, Integer)(folder, current.Value + 1))
                    Next
                Loop
            End Function
        End Class

        Public NotInheritable Class Path

            Private Sub New()
            End Sub

            ''' <summary>
            ''' Both parts are turned to system form and the result back. A rooted path2 makes
            ''' IO.Path.Combine return path2 alone.
            ''' </summary>
            Public Shared Function Combine(path1 As String, path2 As String) As String
                Return FromSystemPath(IO.Path.Combine(ToSystemPath(path1), ToSystemPath(path2)))
            End Function

            Public Shared Function GetExtension(path As String) As String
                ' The extension includes its dot and holds no separator, so the result needs no
                ' conversion back.
                Return IO.Path.GetExtension(ToSystemPath(path))
            End Function

            ''' <summary>
            ''' Where the system has no drives ("/" roots every path), a path's root is the mount it
            ''' lies on, as the storage of each drive has it.
            ''' </summary>
            Public Shared Function GetPathRoot(path As String) As String
                ' A web address has the root the web storage is registered under (StorageManager).
                If path IsNot Nothing AndAlso path.IndexOf("://", StringComparison.Ordinal) <> -1 Then Return "http://"
                ' On a drive system, "C:\music\a.mp3" gives "C:\". On a "/" system every absolute
                ' path gives "/", which the next line replaces.
                Dim root As String = IO.Path.GetPathRoot(ToSystemPath(path))
                If root = "/" Then root = New DriveInfo(ToSystemPath(path)).RootDirectory.FullName.TrimEnd("/"c) & "/"
                Return FromSystemPath(root)
            End Function

            Public Shared Function IsPathRooted(path As String) As Boolean
                Return IO.Path.IsPathRooted(ToSystemPath(path))
            End Function
        End Class

        Public NotInheritable Class Drive

            Private Sub New()
            End Sub

            Private Shared Function GetDrive(path As String) As DriveInfo
                ' A path with no root gives DriveInfo an empty name and makes it throw. IsReady
                ' and GetVolumeName turn that into False or Nothing, while the space functions let
                ' it through.
                Return New DriveInfo(IO.Path.GetPathRoot(ToSystemPath(path)))
            End Function

            ''' <summary>
            ''' True when the root of the path can be reached.
            ''' </summary>
            Public Shared Function IsAccessible(path As String) As Boolean
                ' Only the root folder is checked, so a path under a reachable drive counts as
                ' accessible even if the path itself is missing.
                If String.IsNullOrEmpty(path) Then Return False
                Dim root As String = IO.Path.GetPathRoot(ToSystemPath(path))
                Return Not String.IsNullOrEmpty(root) AndAlso IO.Directory.Exists(root)
            End Function

            Public Shared Function IsReady(path As String) As Boolean
                Try
                    ' Both DriveInfo's constructor and IsReady can throw for an unknown or
                    ' unusable root. Those cases count as not ready.
                    Return GetDrive(path).IsReady
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is IOException
                    Return False
                End Try
            End Function

            Public Shared Function GetVolumeName(path As String) As String
                Try
                    ' Reading VolumeLabel can also be refused with UnauthorizedAccessException,
                    ' which gives Nothing as well.
                    Return GetDrive(path).VolumeLabel
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    Return Nothing
                End Try
            End Function

            Public Shared Function GetStorageFreeSpace(path As String) As Long
                ' AvailableFreeSpace is the space open to the current user, which can be less than
                ' the drive's total free space.
                Return GetDrive(path).AvailableFreeSpace
            End Function

            Public Shared Function GetStorageTotalSpace(path As String) As Long
                Return GetDrive(path).TotalSize
            End Function
        End Class
    End Class

    ''' <summary>
    ''' The shell's icon for a folder, small or large.
    ''' </summary>
    Public Function GetFolderIcon(folder As FolderLocation, smallIcon As Boolean) As Bitmap
        ' SHGFI_ICON (&H100) Or SHGFI_SMALLICON (1) / SHGFI_LARGEICON (0)
        Dim info As New SHFILEINFO
        ' A zero result or a zero icon handle means the shell gave no icon, so Nothing is returned
        ' and no handle needs freeing.
        If SHGetFileInfo(folder.Location, 0, info, Runtime.InteropServices.Marshal.SizeOf(info), &H100 Or If(smallIcon, 1, 0)) = IntPtr.Zero OrElse info.hIcon = IntPtr.Zero Then Return Nothing
        Try
            ' Icon.FromHandle does not take ownership of the handle, so ToBitmap copies the
            ' picture before the Finally destroys the handle.
            Using icon As Icon = Icon.FromHandle(info.hIcon)
                Return icon.ToBitmap()
            End Using
        Finally
            DestroyIcon(info.hIcon)
        End Try
    End Function

    ''' <summary>
    ''' The shell's icon for a folder, drawn at the given size.
    ''' </summary>
    Public Function GetFolderIcon(folder As FolderLocation, size As Size, smallIcon As Boolean) As Bitmap
        Dim icon As Bitmap = GetFolderIcon(folder, smallIcon)
        ' Nothing, or an icon already of the asked size, is returned as it is without another
        ' copy.
        If icon Is Nothing OrElse icon.Size = size Then Return icon
        ' Disposing the unscaled icon after New Bitmap has scaled a copy leaves the caller owning
        ' only the scaled bitmap.
        Using icon
            Return New Bitmap(icon, size)
        End Using
    End Function

    ''' <summary>
    ''' The icon of an .ico or program file at the first size it holds, else at the fallback size.
    ''' </summary>
    Public Function GetIconFromUrl(iconUrl As Url, size As Size, fallbackSize As Size) As Bitmap
        ' The asked size is tried first and then the fallback. When the two are equal, the same
        ' extraction simply runs twice.
        For Each iconSize As Size In {size, fallbackSize}
            Dim iconHandles(0) As IntPtr
            Dim ids(0) As Integer
            ' One icon at index 0 is asked for. A positive count with a non-zero handle means it
            ' was extracted.
            If PrivateExtractIcons(iconUrl.Location, 0, iconSize.Width, iconSize.Height, iconHandles, ids, 1, 0) > 0 AndAlso iconHandles(0) <> IntPtr.Zero Then
                Try
                    Using icon As Icon = Icon.FromHandle(iconHandles(0))
                        Return icon.ToBitmap()
                    End Using
                Finally
                    ' This runs after ToBitmap has made its copy, whether or not the conversion
                    ' succeeded.
                    DestroyIcon(iconHandles(0))
                End Try
            End If
        Next
        ' Neither size gave an icon.
        Return Nothing
    End Function

    Partial Public NotInheritable Class SynchronisedBitmap

        ''' <summary>
        ''' The picture of an image file, or Nothing when the file can't be read as one.
        ''' </summary>
        Public Shared Function CreateFromUrl(url As Url) As SynchronisedBitmap
            ' An empty Url or a missing file gives Nothing without reading anything.
            If url.IsEmpty OrElse Not NativeIO.File.Exists(url) Then Return Nothing
            Try
                ' With suppressErrors True, data that is not a picture gives Nothing. Read errors
                ' of type IOException are caught below, while other exceptions, such as a refused
                ' access, reach the caller.
                Return CreateFromImage(New BufferedData(NativeIO.File.ReadAllBytes(url)), True)
            Catch ex As IO.IOException
                Return Nothing
            End Try
        End Function

        Public Sub Save(url As Url, format As Imaging.ImageFormat)
            ' The lock is held through encoding and writing, so no other thread paints or draws
            ' the bitmap mid-save.
            SyncLock syncRoot
                ' FileMode.Create replaces an existing file. With suppressErrors False, a failed
                ' open throws here, and the file's folder must already exist.
                Using stream As IO.FileStream = NativeIO.File.OpenWriteStream(url, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536, False)
                    bitmap.Save(stream, format)
                End Using
            End SyncLock
        End Sub

    End Class

End Module
