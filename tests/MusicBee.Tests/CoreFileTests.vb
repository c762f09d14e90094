Imports System.IO
Imports Xunit
Imports MusicBee
Imports NativeIO = MusicBee.Win32.NativeIO
Imports DirectorySearchOption = MusicBee.Win32.DirectorySearchOption

' The library, the settings and the caches read and write their files through Win32.NativeIO,
' with the program's own Url and FolderLocation paths.
Public Class CoreFileTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh instance, so every test works in its own uniquely named temp folder
    ''' built from a new GUID.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "mbcore" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Builds the tree root/a.mp3, root/notes.txt, root/Sub/b.mp3 and root/Sub/Deep/c.mp3; file
    ''' contents of 1, 2 and 3 characters make each file's length tell it apart.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(root, "Sub", "Deep"))
        File.WriteAllText(Path.Combine(root, "a.mp3"), "a")
        File.WriteAllText(Path.Combine(root, "notes.txt"), "n")
        File.WriteAllText(Path.Combine(root, "Sub", "b.mp3"), "bb")
        File.WriteAllText(Path.Combine(root, "Sub", "Deep", "c.mp3"), "ccc")
    End Sub

    ''' <summary>
    ''' Removes the whole tree recursively after each test, including any copies a test made inside
    ''' it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Turns each Url back into a system path and keeps its file name, sorted so results compare
    ''' regardless of enumeration order.
    ''' </summary>
    Private Function Names(urls As IEnumerable(Of Url)) As String()
        Return urls.Select(Function(u) Path.GetFileName(NativeIO.ToSystemPath(u.Location))).OrderBy(Function(n) n).ToArray()
    End Function

    ''' <summary>
    ''' The option goes in as an Integer and is cast back with CType; the pattern always drops
    ''' notes.txt, so each deeper option adds one more level: top gives a.mp3, immediate adds Sub's
    ''' b.mp3, all adds Deep's c.mp3.
    ''' </summary>
    <Theory>
    <InlineData(CInt(DirectorySearchOption.TopDirectoryOnly), "a.mp3")>
    <InlineData(CInt(DirectorySearchOption.ImmediateDirectory), "a.mp3 b.mp3")>
    <InlineData(CInt(DirectorySearchOption.AllDirectories), "a.mp3 b.mp3 c.mp3")>
    Public Sub FolderSearchGoesAsDeepAsItsOptionSays(searchOption As Integer, expected As String)
        Assert.Equal(expected.Split(" "c), Names(NativeIO.Directory.EnumerateUrls(New FolderLocation(root), "*.mp3", CType(searchOption, DirectorySearchOption), False)))
    End Sub

    <Fact>
    Public Sub FoundFilesAreInTheProgramsPathForm()
        ' Single throws unless the top folder holds exactly one match, which the constructor makes
        ' a.mp3.
        Dim found As Url = NativeIO.Directory.GetUrls(New FolderLocation(root), "*.mp3", DirectorySearchOption.TopDirectoryOnly, False).Single()
        Assert.DoesNotContain("/", found.Location)
        ' The found file's folder must match root once root is converted with FromSystemPath.
        Assert.Equal(New FolderLocation(NativeIO.FromSystemPath(root)).Location, found.FolderPath.Location)
        Assert.True(NativeIO.File.Exists(found))
    End Sub

    <Fact>
    Public Sub AFolderEqualsItsPathWrittenWithoutTheLastSeparatorInEitherOrder()
        Dim written As New Url(NativeIO.FromSystemPath(Path.Combine(root, "Sub")))
        Dim folder As New FolderLocation(written.Location)
        ' Equality is checked with each operand on either side of the operator.
        Assert.True(written = folder)
        Assert.True(folder = written)
    End Sub

    ''' <summary>
    ''' A final argument of True suppresses failures, which come back as Nothing, False or an empty
    ''' result.
    ''' </summary>
    <Fact>
    Public Sub SuppressedErrorsGiveNothingOrFalse()
        Dim missing As New Url(Path.Combine(root, "missing.mp3"))
        Assert.Null(NativeIO.File.OpenReadStream(missing, FileShare.Read, FileOptions.SequentialScan, True))
        Assert.False(NativeIO.File.Copy(missing, New Url(Path.Combine(root, "copy.mp3")), False, True))
        Assert.False(NativeIO.File.Move(missing, New Url(Path.Combine(root, "moved.mp3")), True))
        Assert.Empty(NativeIO.Directory.GetUrls(New FolderLocation(Path.Combine(root, "none")), Nothing, DirectorySearchOption.AllDirectories, True))
    End Sub

    <Fact>
    Public Sub UnsuppressedErrorsThrow()
        Dim missing As New Url(Path.Combine(root, "missing.mp3"))
        Assert.Throws(Of FileNotFoundException)(Function() NativeIO.File.OpenReadStream(missing, FileShare.Read, FileOptions.SequentialScan, False))
        ' notes.txt already exists and the overwrite argument is False, so the copy fails.
        Assert.Throws(Of IOException)(Function() NativeIO.File.Copy(New Url(Path.Combine(root, "a.mp3")), New Url(Path.Combine(root, "notes.txt")), False, False))
        Assert.Throws(Of DirectoryNotFoundException)(Function() NativeIO.Directory.GetUrls(New FolderLocation(Path.Combine(root, "none")), Nothing, DirectorySearchOption.AllDirectories, False))
    End Sub

    <Fact>
    Public Sub FileInformationOfAMissingFileSaysSo()
        Assert.False(NativeIO.File.GetFileInformation(New Url(Path.Combine(root, "missing.mp3"))).Exists)
        Dim info As Media.FileInfo = NativeIO.File.GetFileInformation(New Url(Path.Combine(root, "Sub", "b.mp3")))
        Assert.True(info.Exists)
        ' b.mp3 was written as "bb", hence a length of 2.
        Assert.Equal(2L, info.Length)
    End Sub

    <Fact>
    Public Sub FolderCopyTakesTheWholeTree()
        Dim target As String = Path.Combine(root, "Copy")
        ' Copying Sub must also bring along its Deep subfolder and that folder's file.
        Assert.True(NativeIO.Directory.Copy(New FolderLocation(Path.Combine(root, "Sub")), New FolderLocation(target), False))
        Assert.Equal("ccc", File.ReadAllText(Path.Combine(target, "Deep", "c.mp3")))
    End Sub
End Class
