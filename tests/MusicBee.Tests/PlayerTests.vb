Imports System.IO
Imports System.Threading
Imports MusicBee.Media
Imports MusicBee.Settings
Imports Xunit

''' <summary>
''' Playback through the player's own classes: PlayManager plays a now-playing list of two WAV files
''' on Media.Player (with the audio engine stand-in, which plays by the clock).
''' </summary>
<Collection("Player")>
Public Class PlayerTests

    ''' <summary>Writes a 16-bit stereo PCM WAV file of a 440 Hz tone.</summary>
    Friend Shared Function WriteWav(ByVal name As String, ByVal milliSeconds As Integer) As String
        ' The tone is written at 8000 frames per second. At 4 bytes per frame the files stay
        ' small: 3000 ms gives 24000 frames and 96000 data bytes.
        Const rate As Integer = 8000
        ' Each name gets its own file in the temp folder, and File.Create below overwrites a file
        ' left by an earlier run. A name holding a slash, such as "autodj/1", yields
        ' PlayerTests_autodj/1.wav, so that folder must exist before the call.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "PlayerTests_" & name & ".wav")
        ' Integer division truncates the frame count. For example, 1500 ms gives 8000 * 1500 \
        ' 1000 = 12000 frames, and any part of a 1/8000 s frame is dropped.
        Dim frames As Integer = rate * milliSeconds \ 1000
        Using writer As New BinaryWriter(IO.File.Create(path))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            ' RIFF chunk size is the 36 header bytes after this field plus the data bytes. For
            ' 1500 ms that is 36 + 12000 * 4 = 48036.
            writer.Write(36 + frames * 4)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            ' The PCM format block that follows is 16 bytes long.
            writer.Write(16)
            ' Format tag 1 means uncompressed PCM. The next field gives 2 channels.
            writer.Write(CShort(1))
            writer.Write(CShort(2))
            writer.Write(rate)
            ' Byte rate is the rate times the block align: 8000 * 4 = 32000 bytes per second.
            ' Block align 4 (2 channels * 2 bytes) and 16 bits per sample follow.
            writer.Write(rate * 4)
            writer.Write(CShort(4))
            writer.Write(CShort(16))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            ' The data chunk size in bytes must match what the loop writes, which is two Shorts
            ' per frame.
            writer.Write(frames * 4)
            For i As Integer = 0 To frames - 1
                ' An amplitude of 12000 stays inside the Short range of ±32767, so CShort cannot
                ' overflow. The same sample goes to the left and right channels.
                Dim sample As Short = CShort(Math.Sin(2 * Math.PI * 440 * i / rate) * 12000)
                writer.Write(sample)
                writer.Write(sample)
            Next
        End Using
        Return path
    End Function

    ''' <summary>Settings as on a first start (application data in the temp folder), playing through the default output.</summary>
    Friend Shared Sub StartPlayer()
        ' The player is initialised once per process, and later calls return here. As a result,
        ' all tests share one started player and its state.
        If Player.IsInitialised Then Return
        ' The data path points at the temp folder only while settings load and the player starts,
        ' then it is put back. The start therefore reads and writes under the temp folder.
        Dim applicationData As FolderLocation = EnvironmentSettings.ApplicationDataPath
        EnvironmentSettings.ApplicationDataPath = New FolderLocation(IO.Path.GetTempPath())
        ' This loads settings from an empty ApplicationSettings, the same call the first-start
        ' volume test uses to get default values.
        PlayerSettings.Load(New ApplicationSettings("", False, Nothing))
        ' The output is set after Load, so the loaded settings carry DirectSound output into
        ' Initialise.
        PlayerSettings.Output.Api = DeviceOutputApi.DirectSound
        MusicBeeApplication.PlayerReady.Set()
        Player.Initialise(IntPtr.Zero)
        EnvironmentSettings.ApplicationDataPath = applicationData
        ' If the start fails, the calling test fails here rather than at a later, less clear
        ' assertion.
        Assert.True(Player.IsInitialised)
    End Sub

    ''' <summary>
    ''' Seeks 2000 ms into a 3000 ms track, 500 ms after play starts. After a further 300 ms the
    ''' position should be about 2300, and the range 2000 to 2700 allows for timing.
    ''' </summary>
    <Fact>
    Public Sub SeeksWithinThePlayingTrack()
        Dim file As MediaFile = Player.GetFileInformation(WriteWav("seek", 3000))
        StartPlayer()
        PlayManager.ShuffleEnabled = False
        PlayManager.PlayFiles(New MediaFile() {file}, New ContentLocation(ContentType.Music))
        Thread.Sleep(500)
        Assert.Equal(PlayState.Playing, Player.PlayState)
        Player.SetPosition(2000, True, True)
        Thread.Sleep(300)
        Assert.InRange(Player.Position.MilliSeconds, 2000, 2700)
        PlayManager.Stop(0)
        ' The state is checked right after Stop with no wait, so the test expects Stop to change
        ' it before returning.
        Assert.Equal(PlayState.Stopped, Player.PlayState)
    End Sub

    ''' <summary>
    ''' Starts a two-track list, moves to the second track with Next and back with Previous. Each
    ''' Sleep gives the player time to open the track before its URL is compared.
    ''' </summary>
    <Fact>
    Public Sub NextAndPreviousTrackMoveThroughTheList()
        Dim firstFile As MediaFile = Player.GetFileInformation(WriteWav("next1", 3000))
        Dim secondFile As MediaFile = Player.GetFileInformation(WriteWav("next2", 3000))
        StartPlayer()
        PlayManager.ShuffleEnabled = False
        PlayManager.RepeatMode = RepeatMode.None
        PlayManager.PlayFiles(New MediaFile() {firstFile, secondFile}, New ContentLocation(ContentType.Music))
        Thread.Sleep(400)
        ' With repeat and shuffle off, Next can only go to index 1, the second file.
        PlayManager.PlayNextTrack()
        Thread.Sleep(600)
        Assert.Equal(PlayState.Playing, Player.PlayState)
        Assert.Equal(secondFile.Url, Player.CurrentMedia.Url)
        ' This is called 600 ms into the second track. The assertions expect the first track, at
        ' index 0, to be current again.
        PlayManager.PlayPreviousTrack()
        Thread.Sleep(600)
        Assert.Equal(firstFile.Url, Player.CurrentMedia.Url)
        Assert.Equal(0, PlayManager.CurrentIndex)
        PlayManager.Stop(0)
    End Sub

    ''' <summary>Play Now hands the displayed list with the chosen track as its SelectedIndex.</summary>
    <Fact>
    Public Sub PlayNowPlaysTheSelectedTrackOfTheList()
        Dim firstFile As MediaFile = Player.GetFileInformation(WriteWav("now1", 3000))
        Dim secondFile As MediaFile = Player.GetFileInformation(WriteWav("now2", 3000))
        StartPlayer()
        PlayManager.ShuffleEnabled = False
        ' The list is cleared first, so the first Play Now starts from an empty list and the index
        ' sums below hold.
        PlayManager.ClearPlaylist()
        ' ItemList's second argument, 1, selects the second file, so that file plays rather than
        ' the first.
        PlayManager.PlayFilesNow(New ItemList(Of MediaFile)({firstFile, secondFile}, 1), New ContentLocation(ContentType.Music))
        Thread.Sleep(400)
        Assert.Equal(secondFile.Url, Player.CurrentMedia.Url)
        ' The same list is handed over again. The assertion on index 3 expects the two files to be
        ' added after the first two, at indexes 2 and 3, with the selected one (2 + 1 = 3)
        ' playing.
        PlayManager.PlayFilesNow(New ItemList(Of MediaFile)({firstFile, secondFile}, 1), New ContentLocation(ContentType.Music))
        Thread.Sleep(400)
        Assert.Equal(3, PlayManager.CurrentIndex)
        PlayManager.Stop(0)
    End Sub

    <Fact>
    Public Sub StopsAfterTheCurrentTrackWhenAsked()
        ' Long enough that stop after current is set before the player asks for the next track.
        Dim firstFile As MediaFile = Player.GetFileInformation(WriteWav("stopafter1", 4500))
        ' Only the first track's length matters for the timing, because the second track is never
        ' expected to play.
        Dim secondFile As MediaFile = Player.GetFileInformation(WriteWav("stopafter2", 1000))
        StartPlayer()
        PlayManager.ShuffleEnabled = False
        PlayManager.RepeatMode = RepeatMode.None
        PlayManager.PlayFiles(New MediaFile() {firstFile, secondFile}, New ContentLocation(ContentType.Music))
        Thread.Sleep(300)
        ' This is set 300 ms in, well before the 4500 ms track ends.
        Player.StopAfterCurrent = True
        Try
            ' 300 + 5500 = 5800 ms is past the first track's end, so the stop has had time to
            ' happen.
            Thread.Sleep(5500)
            Assert.Equal(PlayState.Stopped, Player.PlayState)
            ' The player is expected to still hold the first file while the list's index is at 1.
            ' The play count shows the first track was counted as played once.
            Assert.Equal(firstFile.Url, Player.CurrentMedia.Url)
            Assert.Equal(1, PlayManager.CurrentIndex)
            Assert.Equal(1, CInt(Player.CurrentMedia.PlayCount))
        Finally
            ' StopAfterCurrent is shared player state and would stop the next test's track, so it
            ' is reset in Finally.
            Player.StopAfterCurrent = False
        End Try
    End Sub

    <Fact>
    Public Sub PlaysAListOfTwoFilesToItsEnd()
        ' The tracks are short (1500 and 1200 ms), so the whole list ends within the waits below.
        Dim firstFile As MediaFile = Player.GetFileInformation(WriteWav("first", 1500))
        Dim secondFile As MediaFile = Player.GetFileInformation(WriteWav("second", 1200))
        ' The duration read from the WAV header must match the 12000 frames written at 8000 per
        ' second.
        Assert.Equal(1500, firstFile.Duration.MilliSeconds)

        ' The list collects the URL of each started track in order. The final assertion expects
        ' exactly the two files, once each, first then second.
        Dim started As New List(Of String)
        Dim secondStarted As New ManualResetEvent(False)
        Dim listStopped As New ManualResetEvent(False)
        Dim onStarted As PlayManager.PlayStartedEventHandler = Sub(file)
                                                                  ' The lock keeps each Add apart from the ToArray at
                                                                  ' the end, in case the event is raised on a thread
                                                                  ' other than the test's.
                                                                  SyncLock started
                                                                      started.Add(CStr(file.Url))
                                                                  End SyncLock
                                                                  If file.Url = secondFile.Url Then secondStarted.Set()
                                                              End Sub
        ' The aborted argument is ignored, so any stop of the list sets the event.
        Dim onStopped As PlayManager.PlaylistStoppedEventHandler = Sub(aborted) listStopped.Set()
        ' These events are raised by PlayManager itself, not by an instance, so the handlers are
        ' removed in Finally. Left attached, they would fire during later tests.
        AddHandler PlayManager.PlayStarted, onStarted
        AddHandler PlayManager.PlaylistStopped, onStopped
        Try
            StartPlayer()
            PlayManager.ShuffleEnabled = False
            PlayManager.RepeatMode = RepeatMode.None

            PlayManager.PlayFiles(New MediaFile() {firstFile, secondFile}, New ContentLocation(ContentType.Music))
            ' This is 700 ms into a 1500 ms track, so the position is checked against 300 to 1500
            ' to allow for start-up delay.
            Thread.Sleep(700)
            Assert.Equal(PlayState.Playing, Player.PlayState)
            Assert.Equal(firstFile.Url, Player.CurrentMedia.Url)
            Assert.Equal(1500, Player.CurrentMedia.Duration.MilliSeconds)
            Assert.InRange(Player.Position.MilliSeconds, 300, 1500)

            ' WaitOne returns False after 5000 ms. That turns a list that never advances into a
            ' failed assertion with this message instead of a hang.
            Assert.True(secondStarted.WaitOne(5000), "the list did not move on to the second file")
            Assert.Equal(1, PlayManager.CurrentIndex)
            ' With repeat off, the list must stop after the second track and raise PlaylistStopped
            ' within 5 s.
            Assert.True(listStopped.WaitOne(5000), "playback did not stop at the end of the list")
            Assert.Equal(PlayState.Stopped, Player.PlayState)
            Assert.Equal(New String() {CStr(firstFile.Url), CStr(secondFile.Url)}, started.ToArray())
        Finally
            RemoveHandler PlayManager.PlayStarted, onStarted
            RemoveHandler PlayManager.PlaylistStopped, onStopped
        End Try
    End Sub

    ''' <summary>Exit keeps the now-playing list in the library folder, where the next start reads it back.</summary>
    <Fact>
    Public Sub ClosingKeepsTheNowPlayingListForTheNextStart()
        ' A fresh, empty library folder means the list read back can only be the one Close writes.
        Dim libraryFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "PlayerTests_library")
        If IO.Directory.Exists(libraryFolder) Then IO.Directory.Delete(libraryFolder, True)
        IO.Directory.CreateDirectory(libraryFolder)
        Dim rootFolder As FolderLocation = Library.RootFolderPath
        ' The library root is redirected for the test and restored in Finally.
        Library.RootFolderPath = New FolderLocation(libraryFolder)
        Try
            Dim files As MediaFile() = {Player.GetFileInformation(WriteWav("kept1", 500)), Player.GetFileInformation(WriteWav("kept2", 500))}
            ' Index 1 marks the second file as current, which the settings check below expects as
            ' the saved track URL.
            PlayManager.SetPlaylist(files, 1, ContentLocation.Empty)
            ' Close writes NowPlaying.mbp into the library root. The file is then read back
            ' through PlaylistInfo, as the next start would read it.
            PlayManager.Close()
            Dim saved As List(Of MediaFile) = New PlaylistInfo(FileLocation.BuildUrl(Library.RootFolderPath, "NowPlaying.mbp"), PlaylistFormat.Mbp).GetFiles()
            ' The lists are compared by URL and in order, so the saved list must keep both files
            ' in their list order.
            Assert.Equal(files.Select(Function(f) CStr(f.Url)), saved.Select(Function(f) CStr(f.Url)))
            Assert.Equal(files(1).Url, PlayerSettings.List.SavedTrackUrl)
        Finally
            Library.RootFolderPath = rootFolder
        End Try
    End Sub

    ''' <summary>
    ''' Builds MediaFile objects with only a URL under /music/. No file is read, so these lists suit
    ''' tests that never play.
    ''' </summary>
    Private Shared Function NewList(ParamArray names As String()) As MediaFile()
        Return names.Select(Function(name) New MediaFile With {.Url = CType("/music/" & name & ".wav", Url)}).ToArray()
    End Function

    ''' <summary>
    ''' Returns the upcoming files, current first, as names without folder or .wav. Assertions can
    ''' then compare short strings such as "a".
    ''' </summary>
    Private Shared Function UpcomingNames() As String()
        Return PlayManager.GetUpcomingFiles().Select(Function(file) file.Url.FilenameWithoutExtension).ToArray()
    End Function

    ''' <summary>
    ''' Two Play Next calls add after the current track in call order, so y follows x. Play Last
    ''' puts z after the rest of the list.
    ''' </summary>
    <Fact>
    Public Sub QueuesNextAndLastAroundTheCurrentTrack()
        PlayManager.ShuffleEnabled = False
        PlayManager.RepeatMode = RepeatMode.None
        PlayManager.SetPlaylist(NewList("a", "b", "c"), 0, ContentLocation.Empty)
        PlayManager.PlayFilesNext(NewList("x"))
        PlayManager.PlayFilesNext(NewList("y"))
        PlayManager.PlayFilesLast(NewList("z"))
        Assert.Equal(New String() {"a", "x", "y", "b", "c", "z"}, UpcomingNames())
        ' GetQueueIndexOf is expected to give 0 for 1 and 1 for 2, matching x and y as the first
        ' and second tracks queued.
        Assert.Equal(0, PlayManager.GetQueueIndexOf(1))
        Assert.Equal(1, PlayManager.GetQueueIndexOf(2))
    End Sub

    ''' <summary>Delete in the main window's Now Playing tab takes the selected tracks off the now playing list.</summary>
    <Fact>
    Public Sub DeleteInTheNowPlayingTabTakesTheTracksOffTheList()
        PlayManager.ShuffleEnabled = False
        PlayManager.RepeatMode = RepeatMode.None
        Dim files As MediaFile() = NewList("a", "b", "c")
        PlayManager.SetPlaylist(files, 0, ContentLocation.Empty)
        ' False asks for removal from the list only. The file b at index 1 drops out, and a and c
        ' stay.
        MusicBeeMain.RemoveSelectedFiles(New ContentLocation(ContentType.NowPlaying), {files(1)}, False)
        Assert.Equal(New String() {"a", "c"}, UpcomingNames())
    End Sub

    ''' <summary>Delete of the playing track in the Now Playing tab moves playback on, as the Now Playing panel's Delete does.</summary>
    <Fact>
    Public Sub DeletingThePlayingTrackInTheNowPlayingTabPlaysTheNextOne()
        ' Both files are 3000 ms, so the first is still playing when it is removed 400 ms in.
        Dim firstFile As MediaFile = Player.GetFileInformation(WriteWav("tabdel1", 3000))
        Dim secondFile As MediaFile = Player.GetFileInformation(WriteWav("tabdel2", 3000))
        StartPlayer()
        PlayManager.ShuffleEnabled = False
        PlayManager.RepeatMode = RepeatMode.None
        PlayManager.PlayFiles(New MediaFile() {firstFile, secondFile}, New ContentLocation(ContentType.Music))
        Thread.Sleep(400)
        ' Removing the playing track is expected to move playback to the second file. The test
        ' waits 600 ms for that file to start.
        MusicBeeMain.RemoveSelectedFiles(New ContentLocation(ContentType.NowPlaying), {firstFile}, False)
        Thread.Sleep(600)
        Assert.Equal(secondFile.Url, Player.CurrentMedia.Url)
        PlayManager.Stop(0)
    End Sub

    ''' <summary>Shift+Delete in Now Playing deletes the file from the library too: a Music tab shown reads its files again.</summary>
    <Fact>
    Public Sub APermanentDeleteInNowPlayingReloadsTheMusicTabShown()
        ' This is a real 100 ms file on disk, built without reading its tags.
        Dim file As New MediaFile(New Url(WriteWav("permdel", 100)))
        PlayManager.SetPlaylist({file}, 0, ContentLocation.Empty)
        ' currentTab is a private shared field of MusicBeeMain. Setting it by reflection stands in
        ' for a Music tab being shown.
        Dim currentTab As Reflection.FieldInfo = GetType(MusicBeeMain).GetField("currentTab", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' MainContentTab is also private and is created here with a Music location. Its
        ' SourceFiles is then filled with the file so the reload can be seen.
        Dim tab As Object = Activator.CreateInstance(GetType(MusicBeeMain).GetNestedType("MainContentTab", Reflection.BindingFlags.NonPublic), New InitialTabConfiguration With {.ContentLocation = New ContentLocation(ContentType.Music)})
        tab.GetType().GetField("SourceFiles").SetValue(tab, New MediaFile() {file})
        currentTab.SetValue(Nothing, tab)
        Try
            ' True asks for a permanent delete. After it, the tab's SourceFiles is expected to no
            ' longer hold the file.
            MusicBeeMain.RemoveSelectedFiles(New ContentLocation(ContentType.NowPlaying), {file}, True)
        Finally
            ' The field is cleared in Finally so later tests do not find this tab as current.
            currentTab.SetValue(Nothing, Nothing)
        End Try
        Assert.DoesNotContain(file, DirectCast(tab.GetType().GetField("SourceFiles").GetValue(tab), MediaFile()))
    End Sub

    ''' <summary>With "confirm permanent file deletion" on, Shift+Delete asks first, and No deletes nothing.</summary>
    <Fact>
    Public Sub APermanentDeleteAsksFirstWhenTheConfirmationIsOn()
        PlayManager.ShuffleEnabled = False
        PlayManager.RepeatMode = RepeatMode.None
        Dim files As MediaFile() = NewList("a", "b", "c")
        PlayManager.SetPlaylist(files, 0, ContentLocation.Empty)
        ' The prompt is turned on here and set back to False in Finally, whatever the outcome.
        Settings.GuiSettings.ConfirmationOptions.PromptPermanentDelete = True
        Dim asked As Boolean = False
        ' A Forms timer ticks on this thread's message loop. The modal prompt runs that loop while
        ' RemoveSelectedFiles waits, so a tick can answer the prompt.
        Using answerer As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler answerer.Tick, Sub()
                                          ' ToArray takes a snapshot, because setting DialogResult
                                          ' closes the dialog and changes OpenForms during the
                                          ' loop.
                                          For Each prompt As Form In Application.OpenForms.OfType(Of MusicBee.Controls.ConfirmationDialog)().ToArray()
                                              asked = True
                                              ' Answering No must leave the list as it was.
                                              prompt.DialogResult = DialogResult.No
                                          Next
                                      End Sub
            answerer.Start()
            Try
                MusicBeeMain.RemoveSelectedFiles(New ContentLocation(ContentType.NowPlaying), {files(1)}, True)
            Finally
                answerer.Stop()
                Settings.GuiSettings.ConfirmationOptions.PromptPermanentDelete = False
            End Try
        End Using
        ' The asked flag shows that a prompt did appear. Without it, an unchanged list could also
        ' mean the delete never ran.
        Assert.True(asked)
        Assert.Equal(New String() {"a", "b", "c"}, UpcomingNames())
    End Sub

    ''' <summary>
    ''' Covers skip marks, repeat and the next index, all on a list that never plays.
    ''' </summary>
    <Fact>
    Public Sub PassesOverSkippedTracksAndStopsAtTheEndUnlessRepeating()
        PlayManager.ShuffleEnabled = False
        PlayManager.RepeatMode = RepeatMode.None
        PlayManager.SetPlaylist(NewList("a", "b", "c"), 1, ContentLocation.Empty)
        ' Index 2 (c) is marked as skipped. With b current at index 1, nothing follows, so the
        ' upcoming list is just b.
        PlayManager.SkipAdd(New Integer() {2})
        Assert.Equal(New String() {"b"}, UpcomingNames())
        Assert.False(PlayManager.IsAnyFollowingSongs)
        ' With repeat all, the list wraps round to a, so there are following songs again even
        ' though c is skipped.
        PlayManager.RepeatMode = RepeatMode.All
        Assert.True(PlayManager.IsAnyFollowingSongs)
        PlayManager.SkipRemove(New Integer() {2})
        ' Once c is no longer skipped, the next index after 1 is 2 again.
        Assert.Equal(2, PlayManager.GetNextIndex(1))
        ' Repeat mode is shared state, so it is put back for the tests that follow.
        PlayManager.RepeatMode = RepeatMode.None
    End Sub

    ''' <summary>
    ''' Shuffle is turned on while c, at index 2, is current.
    ''' </summary>
    <Fact>
    Public Sub ShuffleKeepsTheCurrentTrackAndPlaysEveryOtherOnce()
        PlayManager.RepeatMode = RepeatMode.None
        ' Shuffle is off while the list is set, so index 2 refers to c in the given order.
        PlayManager.ShuffleEnabled = False
        PlayManager.SetPlaylist(NewList("a", "b", "c", "d", "e"), 2, ContentLocation.Empty)
        PlayManager.ShuffleEnabled = True
        Try
            Dim upcoming As String() = UpcomingNames()
            ' The current track must stay first, with the rest following in some order.
            Assert.Equal("c", upcoming(0))
            ' Sorted, the upcoming names must be the same five, so each track appears in the
            ' shuffle exactly once.
            Assert.Equal(New String() {"a", "b", "c", "d", "e"}, upcoming.OrderBy(Function(name) name).ToArray())
        Finally
            PlayManager.ShuffleEnabled = False
        End Try
    End Sub

    ''' <summary>
    ''' The main window's player controls, built as the window builds them, lay out the play button
    ''' from the theme's player elements: a click on it plays the list, and a second one pauses.
    ''' </summary>
    <Fact>
    Public Sub PlayerControlsPlayButtonPlaysAndPauses()
        Dim file As MediaFile = Player.GetFileInformation(WriteWav("controls", 3000))
        StartPlayer()
        PlayManager.ShuffleEnabled = False
        PlayManager.SetPlaylist(New MediaFile() {file}, 0, New ContentLocation(ContentType.Music))
        ' Fonts are set up before the panel lays out its elements.
        Fonts.Initialise()
        ' The host gives the panel a 900 x 64 area, and the button must lie inside it.
        Using host As New Control With {.Size = New Size(900, 64)}
            Dim panelType As Type = GetType(MusicBeeMain).GetNestedType("MainPlayerControlsPanel", Reflection.BindingFlags.NonPublic)
            ' MainPlayerControlsPanel is private, so it is found and created by reflection with
            ' the host as its argument.
            Dim panel = DirectCast(Activator.CreateInstance(panelType, host), PlayerControlsPanelBase)
            panel.SetBounds(host.ClientRectangle)
            ' Initialise lays out the elements, so their bounds are read only after this call.
            panel.Initialise()
            ' The laid-out elements are read from VirtualPanel's private controls array.
            Dim elements = DirectCast(GetType(VirtualPanel).GetField("controls", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(panel), VirtualPanelControl())
            ' Element 2 is the play/pause button.
            Dim button As Rectangle = elements(2).Bounds
            ' A visible, non-empty button inside the host means the layout worked and the click
            ' below lands on it.
            Assert.True(elements(2).Visible AndAlso button.Width > 0 AndAlso host.ClientRectangle.Contains(button))
            ' The click is at the button's centre. For example, bounds (100, 10, 40, 40) give the
            ' point (120, 30).
            Dim click As New MouseEventArgs(MouseButtons.Left, 1, button.X + button.Width \ 2, button.Y + button.Height \ 2, 0)
            ' Calling the down and up handlers directly makes a click without sending window
            ' messages.
            panel.OnMouseDown(click)
            panel.OnMouseUp(click)
            ' The wait gives the track time to open before the state is checked.
            Thread.Sleep(500)
            Assert.Equal(PlayState.Playing, Player.PlayState)
            panel.OnMouseDown(click)
            panel.OnMouseUp(click)
            ' The state is checked with no wait, so the pause is expected to take effect before
            ' the handler returns.
            Assert.Equal(PlayState.Paused, Player.PlayState)
            ' The panel is disposed before the host, and playback is stopped afterwards.
            panel.Dispose()
        End Using
        PlayManager.Stop(0)
    End Sub

    ''' <summary>Runs the window messages of this thread until done is set (or ten seconds pass).</summary>
    Private Shared Sub PumpUntil(ByVal done As ManualResetEvent)
        ' Ten seconds caps the wait. On timeout the loop just ends, and the caller's assertion
        ' reports the failure.
        Dim deadline As Date = Date.UtcNow.AddSeconds(10)
        ' WaitOne(10) checks done every 10 ms. Between checks, DoEvents runs work posted to this
        ' thread's windows, such as the list's swap.
        Do Until done.WaitOne(10) OrElse Date.UtcNow > deadline
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' A list that the window shows (the Now Playing list reloads on each track start) keeps its
    ''' rows while the new list is built: the new one is swapped in on the window's thread.
    ''' </summary>
    <Fact>
    Public Sub AReloadedListKeepsItsRowsUntilTheWindowShowsTheNewOnes()
        Fonts.Initialise()
        Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
            ' Reading Handle creates the list's window handle on this thread. Work posted to the
            ' window needs that handle.
            Dim handle As IntPtr = list.Handle
            Dim shown As New ManualResetEvent(False)
            ' The callback sets shown once the list has shown the new files.
            list.LoadFiles(NewList("a", "b", "c").ToList(), False, False, Nothing, Sub() shown.Set())
            PumpUntil(shown)
            Assert.Equal(3, list.ItemCount)
            ' The event is reset so the next wait stands for the second load only.
            shown.Reset()
            list.LoadFiles(NewList("d").ToList(), False, False, Nothing, Sub() shown.Set())
            ' No messages are pumped during this sleep. The swap posted to this thread cannot run
            ' yet, so the old three rows must still be there.
            Thread.Sleep(300)
            Assert.Equal(3, list.ItemCount)
            ' Pumping lets the swap run, and only then does the count become 1.
            PumpUntil(shown)
            Assert.Equal(1, list.ItemCount)
        End Using
    End Sub

    ''' <summary>A right click on the main window's player controls opens the player menu, with its shuffle modes.</summary>
    <Fact>
    Public Sub PlayerControlsRightClickOpensThePlayerMenuWithTheShuffleModes()
        Fonts.Initialise()
        Using host As New Control With {.Size = New Size(900, 64)}
            Dim panelType As Type = GetType(MusicBeeMain).GetNestedType("MainPlayerControlsPanel", Reflection.BindingFlags.NonPublic)
            Dim panel = DirectCast(Activator.CreateInstance(panelType, host), PlayerControlsPanelBase)
            ' The right click is at the centre of the 900 x 64 host, with no Initialise called
            ' first.
            panel.OnMouseDown(New MouseEventArgs(MouseButtons.Right, 1, 450, 32, 0))
            ' The opened menu is read from the panel's private contextMenu field.
            Dim menu = DirectCast(panelType.GetField("contextMenu", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(panel), PlayerContextMenuStrip)
            Try
                Assert.True(menu.Visible)
                ' Single fails if the item is missing or appears more than once.
                Dim shuffleSettings = menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(item) item.Text = "Shuffle Settings")
                Assert.Contains(shuffleSettings.DropDownItems.OfType(Of ToolStripItem)(), Function(item) item.Text = "Shuffle with Same Artist Bias")
            Finally
                ' The menu is closed so it is not left open for other tests.
                menu.Close()
                panel.Dispose()
            End Try
        End Using
    End Sub

    ''' <summary>Tempo Increase (+10%), five times: the track plays half as fast again.</summary>
    <Fact>
    Public Sub TempoIncreasePlaysTheTrackFaster()
        ' A 6000 ms track is long enough for 400 ms of start-up, the five steps and a 2000 ms
        ' measurement.
        Dim file As MediaFile = Player.GetFileInformation(WriteWav("tempo", 6000))
        StartPlayer()
        ' The default tempo is kept here so the Finally can put it back after the reset.
        Dim defaultTempo As Single = PlayerSettings.Dsp.DefaultTempo
        PlayManager.ShuffleEnabled = False
        PlayManager.PlayFiles(New MediaFile() {file}, New ContentLocation(ContentType.Music))
        Thread.Sleep(400)
        Try
            For i As Integer = 1 To 5
                ' Each call adds 10 %, so after five calls the tempo is 1.5 times normal.
                MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaybackTempoIncrease)
            Next
            Dim start As Integer = Player.Position.MilliSeconds
            Thread.Sleep(2000)
            ' At 1.5 times, 2000 ms of clock time plays about 3000 ms of the track. The range 2700
            ' to 3400 allows for timing.
            Assert.InRange(Player.Position.MilliSeconds - start, 2700, 3400)
        Finally
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaybackTempoReset)
            PlayerSettings.Dsp.DefaultTempo = defaultTempo
            PlayManager.Stop(0)
        End Try
    End Sub

    ''' <summary>Skip Forward 20 seconds (a hotkey command) moves the playing track on by 20 seconds.</summary>
    <Fact>
    Public Sub MediumSkipForwardMovesTwentySecondsOn()
        ' The track is 40000 ms long, so the 20 s skip lands inside the track rather than past its
        ' end.
        Dim file As MediaFile = Player.GetFileInformation(WriteWav("mediumskip", 40000))
        StartPlayer()
        PlayManager.ShuffleEnabled = False
        PlayManager.PlayFiles(New MediaFile() {file}, New ContentLocation(ContentType.Music))
        Thread.Sleep(400)
        Try
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaybackMediumSkipForward)
            ' About 400 ms in, plus 20000, gives about 20400. The position is read with no wait,
            ' so the skip is expected to apply before Invoke returns.
            Assert.InRange(Player.Position.MilliSeconds, 20000, 25000)
        Finally
            PlayManager.Stop(0)
        End Try
    End Sub

    ''' <summary>Play Album Now on a track plays that track's album from its first track, in album order.</summary>
    <Fact>
    Public Sub PlayAlbumNowPlaysTheAlbumOfTheTrackInOrder()
        ' The order is album2, album1, single, so the album's first track is not the one the
        ' command is given.
        Dim tracks As MediaFile() = {"album2", "album1", "single"}.Select(Function(name) Player.GetFileInformation(WriteWav(name, 2000))).ToArray()
        tracks(0)(TagCode.Album) = "Player Tests Album"
        tracks(0)(TagCode.TrackNo) = "2"
        tracks(1)(TagCode.Album) = "Player Tests Album"
        tracks(1)(TagCode.TrackNo) = "1"
        tracks(2)(TagCode.Album) = "Player Tests Single"
        For Each track As MediaFile In tracks
            ' The tags set above are written to the cache, which holds the tracks the command
            ' finds. They are taken out again in Finally.
            FileManager.UpdateCache(track)
        Next
        StartPlayer()
        PlayManager.ShuffleEnabled = False
        ' An empty list with index -1 ensures nothing from other tests is in Now Playing.
        PlayManager.SetPlaylist(New MediaFile() {}, -1, ContentLocation.Empty)
        Try
            ' The command is invoked on tracks(0), which is track 2 of the album.
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaybackPlayAlbumNow, Nothing, New MediaFile() {tracks(0)})
            Thread.Sleep(400)
            ' The expected list is track 1 then track 2, with the single from another album left
            ' out.
            Assert.Equal(New String() {CStr(tracks(1).Url), CStr(tracks(0).Url)}, PlayManager.NowPlayingList.Select(Function(f) CStr(f.Url)).ToArray())
            Assert.Equal(tracks(1).Url, Player.CurrentMedia.Url)
        Finally
            PlayManager.Stop(0)
            For Each track As MediaFile In tracks
                FileManager.RemoveFromCache(track)
            Next
        End Try
    End Sub

    ''' <summary>Auto-DJ (here from a folder) keeps its count of upcoming tracks after each track start.</summary>
    <Fact>
    Public Sub AutoDjKeepsItsCountOfUpcomingTracks()
        ' WriteWav's name "autodj/" & i puts each file in this folder, so the folder is made
        ' first.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "PlayerTests_autodj")
        IO.Directory.CreateDirectory(folder)
        For i As Integer = 1 To 6
            ' Six 1000 ms files give the Auto-DJ more than the one current and three upcoming
            ' tracks it needs.
            WriteWav("autodj/" & i, 1000)
        Next
        ' The supported file types are loaded so the folder's WAV files are picked up.
        DialogsTests.LoadSupportedFiles()
        StartPlayer()
        ' The three Auto-DJ settings are kept here and restored in Finally.
        Dim source As FileSources = PlayerSettings.AutoDj.FileSource
        Dim folders As List(Of FolderLocation) = PlayerSettings.AutoDj.SourceFolders
        Dim upcoming As Integer = PlayerSettings.AutoDj.UpcomingTrackCount
        PlayerSettings.AutoDj.FileSource = FileSources.Folder
        PlayerSettings.AutoDj.SourceFolders = New List(Of FolderLocation) From {New FolderLocation(folder)}
        PlayerSettings.AutoDj.UpcomingTrackCount = 3
        PlayManager.ShuffleEnabled = False
        Try
            PlayManager.AutoDj.Start(Nothing, True)
            Thread.Sleep(500)
            ' The count is the current track plus three upcoming.
            Assert.Equal(1 + 3, PlayManager.GetUpcomingFiles().Count)
            PlayManager.PlayNextTrack()
            Thread.Sleep(500)
            ' After Next, the count is expected to be topped up back to 1 + 3.
            Assert.Equal(1 + 3, PlayManager.GetUpcomingFiles().Count)
        Finally
            PlayManager.AutoDj.Stop(True)
            PlayManager.Stop(0)
            PlayerSettings.AutoDj.FileSource = source
            PlayerSettings.AutoDj.SourceFolders = folders
            PlayerSettings.AutoDj.UpcomingTrackCount = upcoming
        End Try
    End Sub

    ''' <summary>Auto-DJ left on at the last exit, with no list to bring back: the start fills Now Playing and plays nothing.</summary>
    <Fact>
    Public Sub AutoDjLeftOnStartsAgainWithoutPlaying()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "PlayerTests_autodj")
        IO.Directory.CreateDirectory(folder)
        WriteWav("autodj/start", 1000)
        ' The library folder is empty, so there is no saved Now Playing list to bring back.
        Dim libraryFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "PlayerTests_nolist")
        IO.Directory.CreateDirectory(libraryFolder)
        DialogsTests.LoadSupportedFiles()
        StartPlayer()
        Dim rootFolder As FolderLocation = Library.RootFolderPath
        Dim source As FileSources = PlayerSettings.AutoDj.FileSource
        Dim folders As List(Of FolderLocation) = PlayerSettings.AutoDj.SourceFolders
        Library.RootFolderPath = New FolderLocation(libraryFolder)
        PlayerSettings.AutoDj.FileSource = FileSources.Folder
        PlayerSettings.AutoDj.SourceFolders = New List(Of FolderLocation) From {New FolderLocation(folder)}
        ' Auto-DJ is switched on, as if it had been left on at the last exit.
        PlayerSettings.AutoDj.Enabled = True
        PlayManager.Stop(0)
        ' Playback is stopped and the list cleared, so the start begins with nothing playing and
        ' an empty list.
        PlayManager.ClearPlaylist()
        Try
            ' PlayManager's start runs again, now with these settings.
            PlayManager.Initialise(IntPtr.Zero)
            Thread.Sleep(500)
            Assert.True(PlayManager.AutoDj.Activated)
            Assert.NotEmpty(PlayManager.NowPlayingList)
            ' The list is filled yet nothing plays. NotEqual allows Stopped or any other
            ' non-playing state.
            Assert.NotEqual(PlayState.Playing, Player.PlayState)
        Finally
            PlayManager.AutoDj.Stop(True)
            PlayManager.Stop(0)
            Library.RootFolderPath = rootFolder
            PlayerSettings.AutoDj.FileSource = source
            PlayerSettings.AutoDj.SourceFolders = folders
        End Try
    End Sub

    ''' <summary>
    ''' An auto-shutdown that stops playback at the end of the track: the next track doesn't
    ''' start, and the shutdown, done, is no longer active.
    ''' </summary>
    <Fact>
    Public Sub AutoShutdownAtTheEndOfTheTrackStopsThere()
        Dim firstFile As MediaFile = Player.GetFileInformation(WriteWav("shutdown1", 1000))
        Dim secondFile As MediaFile = Player.GetFileInformation(WriteWav("shutdown2", 1000))
        StartPlayer()
        ' The mode and trigger are kept and restored in Finally, where Activated is also set back
        ' to False.
        Dim mode As ShutdownMode = EnvironmentConfiguration.AutoShutdown.ShutdownMode
        Dim trigger As ShutdownTrigger = EnvironmentConfiguration.AutoShutdown.ShutdownTrigger
        PlayManager.ShuffleEnabled = False
        PlayManager.RepeatMode = RepeatMode.None
        EnvironmentConfiguration.AutoShutdown.ShutdownMode = ShutdownMode.StopPlayback
        EnvironmentConfiguration.AutoShutdown.ShutdownTrigger = ShutdownTrigger.EndOfTrack
        Try
            ' The shutdown is activated before play, so the first track's end is the trigger.
            MusicBeeApplication.AutoShutdownHandler.Activate(True)
            PlayManager.PlayFiles(New MediaFile() {firstFile, secondFile}, New ContentLocation(ContentType.Music))
            ' 2200 ms outlasts both 1000 ms tracks, so a Stopped state alone would not tell. The
            ' URL check shows the second track never became current.
            Thread.Sleep(2200)
            Assert.Equal(PlayState.Stopped, Player.PlayState)
            Assert.Equal(firstFile.Url, Player.CurrentMedia.Url)
            ' The shutdown is expected to deactivate itself once it has acted.
            Assert.False(EnvironmentConfiguration.AutoShutdown.Activated)
        Finally
            EnvironmentConfiguration.AutoShutdown.Activated = False
            EnvironmentConfiguration.AutoShutdown.ShutdownMode = mode
            EnvironmentConfiguration.AutoShutdown.ShutdownTrigger = trigger
        End Try
    End Sub

    ''' <summary>A bookmark set while a bookmark plays counts from the start of the track: its start time (raw milliseconds) is added.</summary>
    <Fact>
    Public Sub ABookmarkInABookmarkCountsFromTheTrackStart()
        Dim file As MediaFile = Player.GetFileInformation(WriteWav("bookmark", 1000))
        ' The file's playback start time is set to 30000 ms.
        file(TagCode.PlaybackStartTime) = "30000"
        Dim dataFolder As FolderLocation = EnvironmentSettings.ApplicationDataPath
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "BookmarkTest")
        IO.Directory.CreateDirectory(folder)
        ' Bookmarks are stored under the application data path, so it points to a test folder
        ' while the file is written and read.
        EnvironmentSettings.ApplicationDataPath = New FolderLocation(folder)
        Try
            ' SetBookmark is private and static, so it is found and called by reflection.
            Dim setBookmark = GetType(MusicBeeApplication.Commands).GetMethod("SetBookmark", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
            setBookmark.Invoke(Nothing, {file, New TimePoint(5000)})
            setBookmark.Invoke(Nothing, {file, New TimePoint(8000)})
            ' Reads bookmarks.dat from the test folder, where SetBookmark wrote it.
            Using reader As New BinaryReader(IO.File.OpenRead(IO.Path.Combine(folder, "bookmarks.dat")))
                ' The first Int32 is skipped, and the second is the count of records.
                reader.ReadInt32()
                Dim count As Integer = reader.ReadInt32()
                ' Each record before the last is two strings and two Int32 values. They are read
                ' and dropped to reach the last record.
                For i As Integer = 1 To count - 1
                    reader.ReadString() : reader.ReadString() : reader.ReadInt32() : reader.ReadInt32()
                Next
                reader.ReadString() : reader.ReadString()
                ' The last record's two values are expected to be 5000 + 30000 = 35000 and 8000 +
                ' 30000 = 38000.
                Assert.Equal(35000, reader.ReadInt32())
                Assert.Equal(38000, reader.ReadInt32())
            End Using
        Finally
            EnvironmentSettings.ApplicationDataPath = dataFolder
        End Try
    End Sub

    ''' <summary>A track counted as played shows in the History view's list.</summary>
    <Fact>
    Public Sub ACountedPlayIsLoggedInThePlayHistory()
        Dim file As MediaFile = Player.GetFileInformation(WriteWav("history", 1000))
        ' True asks for the play to be counted. The history is then expected to hold a file with
        ' this URL.
        PlayManager.UpdatePlayCounter(file, True)
        Assert.Contains(PlayHistoryManager.GetFiles(), Function(f) f.Url = file.Url)
    End Sub

    ''' <summary>Open Stream URL takes an http(s) address: the web storage answers that it is there.</summary>
    <Fact>
    Public Sub AWebAddressIsAcceptedAsAFileThatIsThere()
        ' Only the https address is given, with no file on disk behind it.
        Assert.True(StorageManager.FileExists(New Url("https://localhost/stream.mp3")))
    End Sub

    ''' <summary>List > Shuffle from a key (no playlist passed) shuffles the list of the current tab: Now Playing.</summary>
    <Fact>
    Public Sub ShuffleFromAKeyShufflesTheNowPlayingListOfTheCurrentTab()
        ' Ten names make it unlikely that a shuffle leaves the order unchanged: the chance is one
        ' in 10! = 3628800.
        Dim names As String() = Enumerable.Range(1, 10).Select(Function(i) "track" & i).ToArray()
        PlayManager.ShuffleEnabled = False
        PlayManager.SetPlaylist(NewList(names), 0, ContentLocation.Empty)
        Dim currentTab As Reflection.FieldInfo = GetType(MusicBeeMain).GetField("currentTab", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' The current tab is set to a Now Playing tab, so a command with no playlist passed acts
        ' on that list. The tab is reset in Finally.
        currentTab.SetValue(Nothing, Activator.CreateInstance(GetType(MusicBeeMain).GetNestedType("MainContentTab", Reflection.BindingFlags.NonPublic), New InitialTabConfiguration With {.ContentLocation = New ContentLocation(ContentType.NowPlaying)}))
        Try
            ' No playlist argument is passed, as when the command comes from a key.
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaylistShuffle)
        Finally
            currentTab.SetValue(Nothing, Nothing)
        End Try
        Dim shuffled As String() = PlayManager.NowPlayingList.Select(Function(file) file.Url.FilenameWithoutExtension).ToArray()
        ' The order must differ, and when sorted the two lists must match, so nothing is lost or
        ' added.
        Assert.NotEqual(names, shuffled)
        Assert.Equal(names.OrderBy(Function(name) name), shuffled.OrderBy(Function(name) name))
    End Sub

    ''' <summary>List > Clear and Update Order from a key, with no playlist in the current tab, have nothing to act on.</summary>
    <Fact>
    Public Sub PlaylistCommandsFromAKeyWithNoPlaylistShownDoNothing()
        ' Each command passes if no exception is thrown, since no tab is set as current here.
        MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaylistClear)
        MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaylistUpdateOrder)
    End Sub

    ''' <summary>List > Shuffle of the Now Playing list keeps the playing track current, at its new place.</summary>
    <Fact>
    Public Sub ShuffleOfTheNowPlayingListKeepsThePlayingTrackCurrent()
        ' Six tracks of 3000 ms each, so the first is still playing when the list is shuffled.
        Dim files As MediaFile() = Enumerable.Range(1, 6).Select(Function(i) Player.GetFileInformation(WriteWav("shuffled" & i, 3000))).ToArray()
        StartPlayer()
        PlayManager.ShuffleEnabled = False
        PlayManager.PlayFiles(files, New ContentLocation(ContentType.Music))
        Thread.Sleep(400)
        Try
            ' A new, empty StaticPlaylist is passed as the command's argument.
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaylistShuffle, New StaticPlaylist())
            ' After the shuffle, the current index must lie within the list and point at the
            ' playing track's URL.
            Assert.InRange(PlayManager.CurrentIndex, 0, files.Length - 1)
            Assert.Equal(Player.CurrentMedia.Url, PlayManager.NowPlayingList(PlayManager.CurrentIndex).Url)
        Finally
            PlayManager.Stop(0)
        End Try
    End Sub

    ''' <summary>
    ''' Now Playing List: Save from a key saves the Now Playing list, in its order, as a new playlist
    ''' that the current tab then shows.
    ''' </summary>
    <Fact>
    Public Sub SaveFromAKeySavesTheNowPlayingListAsANewPlaylist()
        ' The files are named saved2 then saved1, so an order by name would differ from the list
        ' order that the saved playlist must keep.
        Dim tracks As MediaFile() = {New MediaFile(New Url(WriteWav("saved2", 100))), New MediaFile(New Url(WriteWav("saved1", 100)))}
        PlayManager.SetPlaylist(tracks, 0, ContentLocation.Empty)
        Dim playlistsFolder As FolderLocation = Library.Playlists.RootFolderPath
        Dim folder As String = Path.Combine(Path.GetTempPath(), "PlayerTests_Playlists")
        ' The playlists folder starts empty, so the new playlist is the only one there.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Library.Playlists.RootFolderPath = New FolderLocation(Directory.CreateDirectory(folder).FullName)
        Dim currentTab As Reflection.FieldInfo = GetType(MusicBeeMain).GetField("currentTab", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        currentTab.SetValue(Nothing, Activator.CreateInstance(GetType(MusicBeeMain).GetNestedType("MainContentTab", Reflection.BindingFlags.NonPublic), New InitialTabConfiguration With {.ContentLocation = New ContentLocation(ContentType.NowPlaying)}))
        Try
            ' The command saves the list and is expected to switch the current tab to the new
            ' playlist.
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.NowPlayingListSave)
            Dim shown As Object = currentTab.GetValue(Nothing)
            ' The saved playlist's URL is read from the tab's ContentLocation field.
            Dim saved As New PlaylistInfo(DirectCast(shown.GetType().GetField("ContentLocation").GetValue(shown), ContentLocation).Url)
            ' SortOrder.None reads the files in their stored order, which must be the list's
            ' order.
            Assert.Equal(tracks.Select(Function(file) CStr(file.Url)), saved.GetFiles(SortOrder.None).Select(Function(file) CStr(file.Url)))
        Finally
            currentTab.SetValue(Nothing, Nothing)
            Library.Playlists.RootFolderPath = playlistsFolder
        End Try
    End Sub

    ''' <summary>A first start, with no settings file, starts from the shipped first-start settings: at full volume.</summary>
    <Fact>
    Public Sub VolumeDownWhileMutedUnmutesAndStepsFromTheKeptLevel()
        Dim before As Double = Player.Volume
        Try
            ' The volume of 0.5 is kept while muted.
            Player.Volume = 0.5
            Player.VolumeMute = True
            ' This is one Volume Down step. The assertions expect mute to be off and the volume to
            ' be 0.5 - 0.02 = 0.48, compared to three decimal places.
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaybackVolumeDown, Nothing)
            Assert.False(Player.VolumeMute)
            Assert.Equal(0.48, Player.Volume, 3)
        Finally
            Player.VolumeMute = False
            ' Mute and volume are shared player state, so both are restored in Finally.
            Player.Volume = before
        End Try
    End Sub

    ''' <summary>
    ''' Loading from an empty ApplicationSettings gives the default settings, whose volume must be
    ''' 1.0.
    ''' </summary>
    <Fact>
    Public Sub AFirstStartPlaysAtFullVolume()
        PlayerSettings.Load(New ApplicationSettings("", False, Nothing))
        Assert.Equal(1.0, PlayerSettings.Volume)
    End Sub

    ''' <summary>Skip Silence ticked (its effect enabled as the DSP list does): the track plays through the silence remover.</summary>
    <Fact>
    Public Sub SkipSilencePlaysThroughTheSilenceRemover()
        Dim file As MediaFile = Player.GetFileInformation(WriteWav("skipsilence", 2000))
        StartPlayer()
        ' GetClonedDspChain returns copies. The Skip Silence copy is enabled and handed to the
        ' player with UpdateDsp, and the same is done in reverse in Finally.
        Dim skipSilence As Dsp = DspManager.GetClonedDspChain().Single(Function(dsp) dsp.Category = DspCategory.SkipSilence)
        skipSilence.Enabled = True
        Player.UpdateDsp(skipSilence, False)
        Try
            PlayManager.ShuffleEnabled = False
            PlayManager.PlayFiles(New MediaFile() {file}, New ContentLocation(ContentType.Music))
            Thread.Sleep(400)
            ' The playing stream is read from Player's private shared currentStream, then its
            ' private silenceRemover field, which must be set.
            Dim stream As Object = GetType(Player).GetField("currentStream", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
            Assert.NotNull(stream.GetType().GetField("silenceRemover", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(stream))
        Finally
            skipSilence.Enabled = False
            Player.UpdateDsp(skipSilence, False)
            PlayManager.Stop(0)
        End Try
    End Sub

    ''' <summary>
    ''' Effects turned on, started in the background as the player starts: a Winamp plug-in ahead
    ''' in the list that fails to start (it loads through the main window, and this run has none)
    ''' leaves the effects after it starting: Skip Silence is on.
    ''' </summary>
    <Fact>
    Public Sub AnEffectThatFailsToStartLeavesTheNextEffectsStarting()
        ' The player is started before the helper runs, since the helper works on the player's
        ' effects and settings.
        StartPlayer()
        Assert.True(SkipSilenceStartsAfterAFailingEffect())
    End Sub

    ''' <summary>
    ''' Starts the enabled effects as the player's start does, with a failing Winamp plug-in and
    ''' Skip Silence enabled, and tells whether Skip Silence is on. (The effects' class reads the
    ''' player's settings when it is first used, so it is used only here, after the start.)
    ''' </summary>
    Private Shared Function SkipSilenceStartsAfterAFailingEffect() As Boolean
        ' The result is not used. The call is the first use of the effects' class and happens
        ' before DspChain is read below.
        DspManager.GetClonedDspChain()
        ' The effect is created already enabled, and it stays in the chain only until Finally
        ' removes it.
        Dim failing As New Dsp(Nothing, DspCategory.WinAmp, "Echo", "Echo effect", New Url("C:\Program Files\Winamp\Plugins\dsp_echo.dll"), 0) With {.Enabled = True}
        Dim skipSilence As Dsp = DspManager.DspChain.Single(Function(dsp) dsp.Category = DspCategory.SkipSilence)
        Dim states As List(Of DspState) = PlayerSettings.Dsp.DspState
        ' Both effects are marked as on in the saved states, and the old states are restored in
        ' Finally.
        PlayerSettings.Dsp.DspState = New List(Of DspState) From {New DspState(failing.Id, True), New DspState(skipSilence.Id, True)}
        ' The failing effect is placed first in the chain, so it starts before Skip Silence.
        DspManager.DspChain.Insert(0, failing)
        skipSilence.Enabled = True
        ' The flag is set to False so that a True afterwards can only come from the effects'
        ' start.
        PlayerSettings.Dsp.SilenceRemoverEnabled = False
        ' The event is reset so the wait below sees this start's signal, not an earlier one.
        DspManager.DspChainLoaded.Reset()
        Try
            DspManager.Initialise(IntPtr.Zero)
            ' The result is True only if the chain finished loading within 10 s and Skip Silence
            ' was turned on.
            Return DspManager.DspChainLoaded.WaitOne(10000) AndAlso PlayerSettings.Dsp.SilenceRemoverEnabled
        Finally
            DspManager.DspChain.Remove(failing)
            skipSilence.Enabled = False
            PlayerSettings.Dsp.SilenceRemoverEnabled = False
            PlayerSettings.Dsp.DspState = states
            ' The event is set again so any later wait on the loaded chain does not block.
            DspManager.DspChainLoaded.Set()
        End Try
    End Function

    ''' <summary>Skip count +1: less than 20 % of the track played: Next past that counts no skip, Next before it does.</summary>
    <Fact>
    Public Sub NextCountsASkipOnlyBelowTheSkipRule()
        ' Both tracks are 5000 ms. With the skip rule at 20 %, a Next before the 1000 ms mark
        ' counts a skip.
        Dim files As MediaFile() = {Player.GetFileInformation(WriteWav("skiprule1", 5000)), Player.GetFileInformation(WriteWav("skiprule2", 5000))}
        StartPlayer()
        PlayManager.ShuffleEnabled = False
        PlayManager.RepeatMode = RepeatMode.None
        PlayerSettings.PlayCountRules.SkipPercent = 20
        Try
            PlayManager.PlayFiles(files, New ContentLocation(ContentType.Music))
            ' 1600 ms in is past the 1000 ms mark, so this Next counts no skip.
            Thread.Sleep(1600)
            Dim playedPastTheRule As MediaFile = Player.CurrentMedia
            PlayManager.PlayNextTrack()
            ' The second track plays only about 400 ms, below 1000 ms, so the Next after it counts
            ' one skip.
            Thread.Sleep(400)
            Dim skipped As MediaFile = Player.CurrentMedia
            PlayManager.PlayNextTrack()
            Assert.Equal(0, CInt(playedPastTheRule.SkipCount))
            Assert.Equal(1, CInt(skipped.SkipCount))
        Finally
            ' The skip rule is set back to 0 in Finally.
            PlayerSettings.PlayCountRules.SkipPercent = 0
            PlayManager.Stop(0)
        End Try
    End Sub

    ''' <summary>Customise Now Playing Notification: a popup width set with the height left blank is the popup's width.</summary>
    <Fact>
    Public Sub ThePopupKeepsTheWidthSetWithABlankHeight()
        Dim guiThread As Integer = MusicBeeApplication.GuiThreadId
        ' The test thread is made the GUI thread for the popup, and the old id is put back in
        ' Finally.
        MusicBeeApplication.GuiThreadId = Thread.CurrentThread.ManagedThreadId
        ' The width is 500 and the height is 0, which is the blank height.
        PanelConfiguration.PopupNotification.Bounds = New System.Drawing.Rectangle(0, 0, 500, 0)
        Try
            PlayManager.Notification.ShowPopup(Player.GetFileInformation(WriteWav("popup", 1000)), True)
            ' The popup form is read from Notification's private shared popup field.
            Dim popup = CType(GetType(PlayManager.Notification).GetField("popup", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), System.Windows.Forms.Form)
            Assert.Equal(500, popup.Width)
        Finally
            ' The popup settings are reset so later tests do not get this width.
            PlayManager.Notification.ResetConfiguration()
            PanelConfiguration.PopupNotification.Bounds = System.Drawing.Rectangle.Empty
            MusicBeeApplication.GuiThreadId = guiThread
        End Try
    End Sub

End Class

''' <summary>The player and its settings are shared by the whole process: its tests run on their own.</summary>
<CollectionDefinition("Player", DisableParallelization:=True)>
Public Class PlayerCollection
End Class
