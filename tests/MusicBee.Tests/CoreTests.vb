Imports System.Text
Imports Xunit
Imports Win32 = MusicBee.Win32

' The player's state is shared (settings, library, the playing list): test classes run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Lists sort file names, titles and playlists through Win32.StrCmpLogicalW, and playlists store
' their files as paths relative to the playlist (Win32.PathRelativePathTo, Win32.PathCombine).
Public Class CoreTests

    <Theory>
    <InlineData("Track 2", "Track 10", -1)>
    <InlineData("track 10", "Track 10", 0)>
    <InlineData("abc", "ABD", -1)>
    <InlineData("1 Intro", "Intro", -1)>
    <InlineData("Track", "Track 1", -1)>
    <InlineData("Disc 1 Track 12", "Disc 1 Track 9", 1)>
    <InlineData("007", "7", -1)>
    <InlineData("99999999999999999999", "100000000000000000000", -1)>
    Public Sub NaturalSortComparesNumbersByValueAndTextIgnoringCase(x As String, y As String, expected As Integer)
        Assert.Equal(expected, Win32.StrCmpLogicalW(x, y))
        Assert.Equal(-expected, Win32.StrCmpLogicalW(y, x))
    End Sub

    <Theory>
    <InlineData("C:\Music\Playlists\", 16, "C:\Music\Playlists\a.mp3", ".\a.mp3")>
    <InlineData("C:\Music\Playlists\", 16, "C:\Music\Album\a.mp3", "..\Album\a.mp3")>
    <InlineData("C:\Music\Playlists\list.m3u", 0, "C:\Music\Album\a.mp3", "..\Album\a.mp3")>
    <InlineData("c:\music\", 16, "C:\Music\A\B\a.mp3", ".\A\B\a.mp3")>
    <InlineData("\home\user\Playlists\", 16, "\home\user\Music\a.mp3", "..\Music\a.mp3")>
    Public Sub RelativePathLeadsFromTheFolderToTheFile(fromPath As String, fromAttributes As Integer, toPath As String, expected As String)
        Dim result As New StringBuilder(260)
        Assert.True(Win32.PathRelativePathTo(result, fromPath, fromAttributes, toPath, 0))
        Assert.Equal(expected, result.ToString())
    End Sub

    <Fact>
    Public Sub RelativePathFailsBetweenDrives()
        Dim result As New StringBuilder(260)
        Assert.False(Win32.PathRelativePathTo(result, "C:\Music\", 16, "D:\Music\a.mp3", 0))
        Assert.False(Win32.PathRelativePathTo(result, "C:\Music\", 16, "Music\a.mp3", 0))
    End Sub

    <Theory>
    <InlineData("C:\Music\Playlists\", "..\Album\a.mp3", "C:\Music\Album\a.mp3")>
    <InlineData("C:\Music\Playlists", ".\a.mp3", "C:\Music\Playlists\a.mp3")>
    <InlineData("C:\Music\", "..\..\..\a.mp3", "C:\a.mp3")>
    <InlineData("C:\Music\", "D:\Other\a.mp3", "D:\Other\a.mp3")>
    <InlineData("C:\Music\", "\Other\a.mp3", "C:\Other\a.mp3")>
    <InlineData("\\server\share\Music\", "..\a.mp3", "\\server\share\a.mp3")>
    <InlineData("\home\user\Playlists\", "..\Music\a.mp3", "\home\user\Music\a.mp3")>
    Public Sub CombinedPathResolvesRelativeParts(folder As String, fileName As String, expected As String)
        Dim result As New StringBuilder(260)
        Assert.True(Win32.PathCombine(result, folder, fileName))
        Assert.Equal(expected, result.ToString())
    End Sub

    ''' <summary>Downloaded lyrics ending in a cut-off \u escape are decoded, the escape kept as it is.</summary>
    <Fact>
    Public Sub TextEndingInACutOffUnicodeEscapeIsDecoded()
        Assert.Equal("Tide & " & ChrW(&HE9) & " \u12", MusicBee.StringHelper.DecodeHtmlEntities("Tide &amp; \u00e9 \u12"))
    End Sub

    ''' <summary>
    ''' A job queued to wait for the jobs before it (a task's first job) runs once, after them,
    ''' also when a thread that comes free first takes it from the queue while one of them runs.
    ''' </summary>
    <Fact>
    Public Sub AJobQueuedLastInItsGroupRunsOnceAfterTheGroup()
        Dim queue As New MusicBee.ThreadQueue(2, Threading.ThreadPriority.Normal)
        Dim releaseFirst As New Threading.ManualResetEvent(False)
        Dim releaseSecond As New Threading.ManualResetEvent(False)
        Dim runs As New List(Of String)
        queue.Enqueue(Sub(p As Object)
                          releaseFirst.WaitOne()
                          SyncLock runs : runs.Add("first") : End SyncLock
                      End Sub, Nothing, 1)
        queue.Enqueue(Sub(p As Object)
                          releaseSecond.WaitOne()
                          SyncLock runs : runs.Add("second") : End SyncLock
                      End Sub, Nothing, 2)
        queue.Enqueue(Sub(p As Object)
                          SyncLock runs : runs.Add("last") : End SyncLock
                      End Sub, Nothing, 3, True)
        releaseSecond.Set()
        Threading.Thread.Sleep(300)
        releaseFirst.Set()
        queue.Join()
        Assert.Equal({"second", "first", "last"}, runs)
    End Sub

    ''' <summary>
    ''' A duration in whole seconds too long for its milliseconds (as a feed's itunes:duration
    ''' may give) is refused and leaves the duration as it was.
    ''' </summary>
    <Fact>
    Public Sub ADurationOfTooManyWholeSecondsIsRefused()
        Dim result As New MusicBee.Duration(5000)
        Assert.False(MusicBee.Duration.TryParse("3000000", result))
        Assert.Equal(5000, result.MilliSeconds)
    End Sub

    <Fact>
    Public Sub EightCharacterHtmlEntitiesAreDecoded()
        ' Lyrics from the web are decoded: "&Agrave;" and "&middot;" are in the table.
        Assert.Equal(ChrW(&HC0) & " " & ChrW(&HB7), StringHelper.DecodeHtmlEntities("&Agrave; &middot;"))
    End Sub
End Class
