Imports System.Reflection
Imports System.Threading
Imports MusicBee.Media
Imports Xunit

' The plug-in host: New Plugin(dllPath) loads the plug-in of 002_ObvaTo (built by the solution as
' mb_TheaterModePlugin.dll and copied beside the tests), hands it the API structure and reads its
' answer; started, the plug-in calls back through that structure.
' The plug-in builds its menu items on the player's notification thread, and libgdiplus measures
' text safely on one thread at a time, so these tests run apart from the other test classes.
<CollectionDefinition("Plug-in host", DisableParallelization:=True)>
Public Class PluginHostCollection
End Class

''' <summary>
''' Loads the built plug-in and calls into it through the same structure of delegates the host
''' handed it. Most tests change process-wide state such as GuiThreadId, settings paths or player
''' modes, and put it back in their Finally blocks. This keeps the tests from depending on their
''' order within the collection.
''' </summary>
<Collection("Plug-in host")>
Public Class PluginTests
    ''' <summary>
    ''' Resolved against the tests' base directory. It is Friend so that PluginWindowTests can load
    ''' the same plug-in.
    ''' </summary>
    Friend Shared ReadOnly pluginPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mb_TheaterModePlugin.dll")

    <Fact>
    Public Sub LoadsThePluginAndReadsWhatItAnswers()
        ' Building a Plugin loads the DLL and initialises it. Unload sits in Finally so that a
        ' failed assertion still releases the plug-in before the next test.
        Dim plugin As New MusicBee.Plugin(pluginPath)
        Try
            ' Error stays Nothing only when loading and initialising succeeded. The name and
            ' description read below come from that answer.
            Assert.Null(plugin.Error)
            ' The plug-in builds its name and description with MB_GetLocalisation, one of the
            ' delegates of the structure it was handed.
            Assert.Equal("Theater Mode", plugin.Name)
            Assert.Equal("Display a customisable theater mode view", plugin.Description)
            ' The type is the one the plug-in reported in its answer, not one the host guesses.
            Assert.Equal(MusicBee.PluginType.General, plugin.Type)
        Finally
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub MissingFileIsALoadError()
        ' The path names no file, yet the constructor does not throw. The failure is kept in
        ' Error, which the next line inspects.
        Dim plugin As New MusicBee.Plugin(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mb_NoSuchPlugin.dll"))
        Assert.IsType(Of IO.FileNotFoundException)(plugin.Error)
        ' A failed load leaves Initialised False, so the host never treats the plug-in as ready.
        Assert.False(plugin.Initialised)
    End Sub

    <Fact>
    Public Sub StartedPluginAddsItsMenuItemAndCommands()
        Dim plugin As New MusicBee.Plugin(pluginPath)
        Try
            ' Enabled is set before Startup, as StartPlugin in PluginWindowTests does too.
            plugin.Enabled = True
            Using started As New ManualResetEvent(False)
                ' Startup takes a callback that it invokes with the plug-in once started. Setting
                ' the event from there lets this thread wait for it.
                plugin.Startup(Sub(p) started.Set())
                ' WaitOne returns False after 20000 ms, which fails the assertion instead of
                ' hanging the run.
                Assert.True(started.WaitOne(20000))
            End Using
            ' PluginStartup reached the plug-in, which answered with MB_AddMenuItem and
            ' MB_RegisterCommand: the main window's View > Layout menu and the hotkey list get them.
            Dim layoutMenu As New MusicBee.Controls.CustomToolStripMenuItem("Layout")
            ' The path is slash-separated menu names ending in a slash. Items the plug-in
            ' registered under that path are built as children of the given Layout item.
            Dim items As System.Windows.Forms.ToolStripItem() = MusicBee.PluginManager.GetMenuItems("mnuView/submnuLayout/", layoutMenu)
            Assert.Contains(items, Function(item) item.Text = "Start Theater Mode")
            ' RegisteredCommands is keyed by the command text the plug-in passed to
            ' MB_RegisterCommand.
            Assert.Contains(MusicBee.PluginManager.RegisteredCommands, Function(command) command.Key = "View: Theater Mode - Show List")
        Finally
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub InitialiseLoadsThePluginsOfThePluginsFolder()
        ' The folder is StartupPath\Plugins, where Initialise looks for plug-ins. CreateDirectory
        ' does nothing if it already exists.
        Dim pluginsFolder As String = IO.Path.Combine(MusicBee.Settings.EnvironmentSettings.StartupPath, "Plugins")
        IO.Directory.CreateDirectory(pluginsFolder)
        ' Overwrite is True, so a copy left by an earlier run or test does not make File.Copy
        ' throw.
        IO.File.Copy(pluginPath, IO.Path.Combine(pluginsFolder, "mb_TheaterModePlugin.dll"), True)
        ' An empty PluginState list means no saved state from another test decides whether the
        ' plug-in starts enabled.
        MusicBee.Settings.EnvironmentConfiguration.PluginState = New List(Of MusicBee.PluginState)
        ' A main window made by another test has loaded plug-ins already: this waits for its own load.
        MusicBee.PluginManager.ActivePlugins = New MusicBee.Plugin() {}
        MusicBee.PluginManager.Initialise()
        ' Loading runs on the thread pool.
        Dim deadline As Date = Date.UtcNow.AddSeconds(20)
        ' Initialise returns before loading ends. This polls every 50 ms for up to 20 s, and the
        ' loop ends either way: a timeout shows up as a failed assertion below.
        While MusicBee.PluginManager.ActivePlugins.Length = 0 AndAlso Date.UtcNow < deadline
            Thread.Sleep(50)
        End While
        Try
            ' With no saved state the loaded plug-in came up enabled. The next line checks that a
            ' matching enabled state entry was recorded.
            Assert.Contains(MusicBee.PluginManager.ActivePlugins, Function(plugin) plugin.Name = "Theater Mode" AndAlso plugin.Enabled)
            Assert.Contains(MusicBee.Settings.EnvironmentConfiguration.PluginState, Function(state) state.Title = "Theater Mode" AndAlso state.Enabled)
        Finally
            ' Every active plug-in is unloaded, including any other DLL found in the folder.
            For Each plugin As MusicBee.Plugin In MusicBee.PluginManager.ActivePlugins
                plugin.Unload()
            Next
        End Try
    End Sub

    ' ---- The calls a plug-in makes, through the structure the host handed it ----

    <Fact>
    Public Sub SetPositionSeeksInThePlayingFile()
        ' The WAV written by PlayerTests.WriteWav is read into the MediaFile that PlayFiles
        ' receives.
        Dim file As MediaFile = Player.GetFileInformation(PlayerTests.WriteWav("pluginseek", 3000))
        PlayerTests.StartPlayer()
        Dim plugin As New MusicBee.Plugin(pluginPath)
        ' The GUI thread id is saved, then set to this thread so the host takes the test thread as
        ' its GUI thread. The saved id is put back in Finally.
        Dim guiThreadId As Integer = MusicBee.MusicBeeApplication.GuiThreadId
        MusicBee.MusicBeeApplication.GuiThreadId = Thread.CurrentThread.ManagedThreadId
        Try
            PlayManager.PlayFiles(New MediaFile() {file}, New MusicBee.ContentLocation(MusicBee.ContentType.Music))
            ' The 500 ms pause lets playback begin before the seek is asked for.
            Thread.Sleep(500)
            Assert.True(Api(plugin).Player_SetPosition(2000))
            ' Worked example: the seek to 2000 ms plus about 300 ms of playing gives roughly 2300.
            ' The range's upper bound of 2700 leaves another 400 ms of slack for timing.
            Thread.Sleep(300)
            Assert.InRange(Player.Position.MilliSeconds, 2000, 2700)
            ' The seek must leave the player playing, not paused or stopped.
            Assert.Equal(PlayState.Playing, Player.PlayState)
        Finally
            ' Stopping in Finally keeps the file from playing into later tests.
            PlayManager.Stop(0)
            MusicBee.MusicBeeApplication.GuiThreadId = guiThreadId
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub ShuffleRepeatAndScrobbleChangesAreQueuedForThePlugin()
        Dim plugin As New MusicBee.Plugin(pluginPath)
        ' Shuffle and repeat are saved so Finally can give them back.
        Dim shuffle As Boolean = PlayManager.ShuffleEnabled
        Dim repeat As RepeatMode = PlayManager.RepeatMode
        Try
            ' Enabled but not started, the plug-in keeps what it is notified of in its queue.
            plugin.Enabled = True
            PlayManager.ShuffleEnabled = Not shuffle
            ' Worked example: All becomes None, while None or One becomes All. The repeat mode
            ' therefore always changes, which a notification needs.
            PlayManager.RepeatMode = If(repeat = RepeatMode.All, RepeatMode.None, RepeatMode.All)
            ' This call is made again in Finally, which toggles the scrobble status back.
            PlayManager.Scrobbling.ToggleScrobbleStatus(False)
            ' notificationQueue is a private field of Plugin, read by reflection. If the name
            ' changes, GetField returns Nothing and this line throws.
            Dim queue As IList = DirectCast(GetType(MusicBee.Plugin).GetField("notificationQueue", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(plugin), IList)
            ' The queued entries are of a non-public type, so their public Type field is also read
            ' by reflection and converted to PluginNotifyType.
            Dim types As List(Of MusicBee.PluginNotifyType) = queue.Cast(Of Object)().Select(Function(n) CType(n.GetType().GetField("Type").GetValue(n), MusicBee.PluginNotifyType)).ToList()
            ' Contains is used rather than an exact list, because other changes may have queued
            ' entries too and order does not matter here.
            Assert.Contains(MusicBee.PluginNotifyType.PlayerShuffleChanged, types)
            Assert.Contains(MusicBee.PluginNotifyType.PlayerRepeatChanged, types)
            Assert.Contains(MusicBee.PluginNotifyType.PlayerScrobbleChanged, types)
        Finally
            PlayManager.ShuffleEnabled = shuffle
            PlayManager.RepeatMode = repeat
            PlayManager.Scrobbling.ToggleScrobbleStatus(False)
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub SetRepeatSetsRepeatOne()
        Dim plugin As New MusicBee.Plugin(pluginPath)
        ' The repeat mode and GUI thread id are saved so Finally can restore both.
        Dim repeat As RepeatMode = PlayManager.RepeatMode
        Dim guiThreadId As Integer = MusicBee.MusicBeeApplication.GuiThreadId
        MusicBee.MusicBeeApplication.GuiThreadId = Thread.CurrentThread.ManagedThreadId
        Try
            ' Starting from None makes setting One an actual change the assertions can see.
            PlayManager.RepeatMode = RepeatMode.None
            ' Player_SetRepeat answers True on success; the next line checks the mode really moved
            ' to One.
            Assert.True(Api(plugin).Player_SetRepeat(RepeatMode.One))
            Assert.Equal(RepeatMode.One, PlayManager.RepeatMode)
        Finally
            PlayManager.RepeatMode = repeat
            MusicBee.MusicBeeApplication.GuiThreadId = guiThreadId
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub IsInListOfAPlaylistThatIsNotThereIsFalse()
        ' A library is opened in a temporary folder so Playlist_IsInList has one to consult.
        Library.OpenLibrary(New FolderLocation(IO.Path.Combine(IO.Path.GetTempPath(), "PluginTests_library")))
        Dim plugin As New MusicBee.Plugin(pluginPath)
        Try
            ' Both paths name files that are never created. An absent playlist yields False rather
            ' than an exception.
            Assert.False(Api(plugin).Playlist_IsInList(IO.Path.Combine(IO.Path.GetTempPath(), "NoSuchPlaylist.mbp"), IO.Path.Combine(IO.Path.GetTempPath(), "song.wav")))
        Finally
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub TraceIsWrittenToTheErrorLog()
        Dim plugin As New MusicBee.Plugin(pluginPath)
        ' The current log location is kept. A fresh empty file from GetTempFileName receives the
        ' trace instead, and Finally deletes it and restores the location.
        Dim errorLog As MusicBee.Url = MusicBee.ErrorHandler.ErrorLogUrl
        MusicBee.ErrorHandler.ErrorLogUrl = New MusicBee.Url(IO.Path.GetTempFileName())
        Try
            Api(plugin).MB_Trace("theatre view opened")
            ' The file is read straight after the call, so the trace must already be written when
            ' MB_Trace returns.
            Assert.Contains("theatre view opened", IO.File.ReadAllText(MusicBee.ErrorHandler.ErrorLogUrl.Location))
        Finally
            IO.File.Delete(MusicBee.ErrorHandler.ErrorLogUrl.Location)
            MusicBee.ErrorHandler.ErrorLogUrl = errorLog
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub LeavingFullscreenGivesBackTheLockModeItHadBefore()
        Dim plugin As New MusicBee.Plugin(pluginPath)
        Dim locked As Boolean = MusicBee.Settings.EnvironmentSettings.ApplicationLocked
        ' The lock mode starts False so the check can tell whether leaving fullscreen gave that
        ' value back.
        MusicBee.Settings.EnvironmentSettings.ApplicationLocked = False
        Try
            ' Both notifications go through the plug-in's structure, in the order a real
            ' fullscreen session would send them.
            Api(plugin).MB_SendNotification(MusicBee.CallbackType.FullscreenOn)
            Api(plugin).MB_SendNotification(MusicBee.CallbackType.FullscreenOff)
            Assert.False(MusicBee.Settings.EnvironmentSettings.ApplicationLocked)
        Finally
            ' The lock mode the settings held before the test is restored.
            MusicBee.Settings.EnvironmentSettings.ApplicationLocked = locked
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub DownloadOfAWebFileIsQueuedAndAnUnknownCommandRefused()
        Dim plugin As New MusicBee.Plugin(pluginPath)
        Dim applicationData As MusicBee.FolderLocation = MusicBee.Settings.EnvironmentSettings.ApplicationDataPath
        ' The "N" format gives 32 hex digits with no hyphens, so each run gets its own data
        ' folder.
        Dim dataFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "mbdownload" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dataFolder)
        ' ApplicationDataPath is redirected to the new folder; Finally restores it and then
        ' deletes the folder.
        MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = New MusicBee.FolderLocation(dataFolder)
        ' The test checks only that a job for this URL is known to the download manager, not that
        ' anything arrives.
        Const fileUrl As String = "http://localhost:9/plugin.mp3"
        Try
            ' Target 3: into the folder given.
            Assert.True(Api(plugin).MB_DownloadFile(fileUrl, 3, dataFolder, False))
            ' Any status other than Unknown shows a job for the URL was queued.
            Assert.NotEqual(DownloadState.Unknown, DownloadManager.GetJobStatus(New MusicBee.Url(fileUrl)))
            ' The host refuses command number 99 with False instead of throwing.
            Assert.False(Api(plugin).MB_InvokeCommand(99, Nothing))
        Finally
            ' The same download call, with True as its last argument, is made before the data
            ' folder is deleted below.
            Api(plugin).MB_DownloadFile(fileUrl, 3, dataFolder, True)
            MusicBee.Settings.EnvironmentSettings.ApplicationDataPath = applicationData
            ' The delete is recursive, taking anything the download manager left in the folder.
            IO.Directory.Delete(dataFolder, True)
            plugin.Unload()
        End Try
    End Sub

    ''' <summary>A file a plug-in adds by its system path is the library's entry in the player's own path form.</summary>
    <Fact>
    Public Sub AFileAddedByItsSystemPathTakesThePlayersPathForm()
        DialogsTests.LoadSupportedFiles()
        ' Library_AddFileToLibrary needs an open library; the temporary one from
        ' IsInListOfAPlaylistThatIsNotThereIsFalse is reused.
        Library.OpenLibrary(New FolderLocation(IO.Path.Combine(IO.Path.GetTempPath(), "PluginTests_library")))
        Dim wav As String = PlayerTests.WriteWav("pluginadd", 500)
        Dim plugin As New MusicBee.Plugin(pluginPath)
        Try
            ' The expected value is the system path passed through NativeIO.FromSystemPath, which
            ' is the form the host stores.
            Assert.Equal(MusicBee.Win32.NativeIO.FromSystemPath(wav), Api(plugin).Library_AddFileToLibrary(wav, 0))
        Finally
            plugin.Unload()
        End Try
    End Sub

    ''' <summary>The structure of calls the host handed the plug-in in Initialise.</summary>
    Friend Shared Function Api(plugin As MusicBee.Plugin) As MusicBee.Plugin.ManagedApiInterface
        ' managedInterface is private, so it is read by reflection. Calling its delegates acts as
        ' the plug-in would. A renamed field makes GetField return Nothing and this line throw.
        Return DirectCast(GetType(MusicBee.Plugin).GetField("managedInterface", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(plugin), MusicBee.Plugin.ManagedApiInterface)
    End Function
End Class

''' <summary>
''' The main window as the start makes it with the shipped settings (not shown, its handle on the
''' tests' thread), made once for the tests that place what plug-ins add in it: the skin's player
''' background is fitted to the player only once in a process.
''' </summary>
Public Class MainWindowFixture
    Implements IDisposable

    ''' <summary>
    ''' Built once and shared by every test in PluginWindowTests through IClassFixture. Those tests
    ''' therefore see one another's changes to the window.
    ''' </summary>
    Friend ReadOnly Window As MusicBee.MusicBeeMain

    Public Sub New()
        ' The private static LoadSettingsFile is invoked with the settings file copied into
        ' AppData beside the tests. Fonts and display metrics are then set up before the window is
        ' built.
        GetType(MusicBee.Settings.UserConfiguration).GetMethod("LoadSettingsFile", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {New MusicBee.Url(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AppData", "MusicBee3Settings.ini")), Nothing})
        MusicBee.Fonts.Initialise()
        MusicBee.Display.InitialiseMetrics()
        Window = New MusicBee.MusicBeeMain()
        ' Reading Handle makes the window create its native handle now, on this thread, rather
        ' than on first use.
        Dim handle As IntPtr = Window.Handle
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' After the window is disposed, the public and private references to it are cleared, so
        ' later code cannot reach a disposed window.
        Window.Dispose()
        MusicBee.MusicBeeApplication.MainWindow = Nothing
        GetType(MusicBee.MusicBeeMain).GetField("mainWindow", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        ' The window's and its panels' handlers of the player's shared events go with them (the
        ' program's window lives as long as the program).
        For Each type As Type In GetType(MusicBee.MusicBeeMain).Assembly.GetTypes().Where(Function(t) Not t.ContainsGenericParameters)
            ' Only non-public static fields of a delegate type are taken; these hold the handlers
            ' of shared events.
            For Each field As FieldInfo In type.GetFields(BindingFlags.NonPublic Or BindingFlags.Static).Where(Function(f) GetType([Delegate]).IsAssignableFrom(f.FieldType))
                Dim handlers As [Delegate] = DirectCast(field.GetValue(Nothing), [Delegate])
                ' A field holding Nothing has no handlers to remove.
                If handlers Is Nothing Then Continue For
                ' Handlers are removed only when their target is a Control that is already
                ' disposed. Handlers of live objects stay.
                For Each handler As [Delegate] In handlers.GetInvocationList().Where(Function(h) TypeOf h.Target Is Control AndAlso DirectCast(h.Target, Control).IsDisposed)
                    ' Delegate.Remove returns a new combined delegate, or Nothing once the last
                    ' handler is gone.
                    handlers = [Delegate].Remove(handlers, handler)
                Next
                ' The pruned list is written back, possibly Nothing.
                field.SetValue(Nothing, handlers)
            Next
        Next
    End Sub
End Class

''' <summary>
''' Shares the collection with PluginTests, so these tests never run in parallel with it.
''' </summary>
<Collection("Plug-in host")>
Public Class PluginWindowTests
    Implements IClassFixture(Of MainWindowFixture)

    Private ReadOnly window As MusicBee.MusicBeeMain

    Public Sub New(fixture As MainWindowFixture)
        ' xUnit passes in the one fixture built for this class.
        window = fixture.Window
    End Sub

    <Fact>
    Public Sub SetWindowSizeSizesTheMainWindowAndZeroZeroRestoresIt()
        Dim plugin As New MusicBee.Plugin(PluginTests.pluginPath)
        Try
            ' The window's size is kept before the change to compare against after the reset.
            Dim size As Size = window.Size
            Assert.True(PluginTests.Api(plugin).MB_SetWindowSize(700, 500))
            Assert.Equal(New Size(700, 500), window.Size)
            ' Worked example: 700×500 is applied, and then 0×0 gives back the size the window had
            ' before.
            PluginTests.Api(plugin).MB_SetWindowSize(0, 0)
            Assert.Equal(size, window.Size)
        Finally
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub ShowPluginViewOpensTheTheatreViewBelowTheMenuBar()
        Dim plugin As MusicBee.Plugin = StartPlugin()
        ' The active list is swapped for just this plug-in so MB_ShowPluginView finds it by file
        ' name. Finally restores the list.
        Dim activePlugins As MusicBee.Plugin() = MusicBee.PluginManager.ActivePlugins
        MusicBee.PluginManager.ActivePlugins = {plugin}
        Try
            ' The third argument 0 opens the view; -1 below closes it.
            Assert.True(PluginTests.Api(plugin).MB_ShowPluginView("mb_TheaterModePlugin.dll", Nothing, 0))
            Assert.NotNull(MusicBee.PluginManager.PluginApplicationPanel)
            ' Single throws unless exactly one MenuStrip is a direct child of the window.
            Dim menuBar As Control = window.Controls.OfType(Of MusicBee.Controls.MenuStrip)().Single()
            ' Worked example: a menu bar ending at y=24 in an 800×600 client area gives bounds (0,
            ' 24, 800, 576). That is full width, from the menu bar's bottom edge to the bottom of
            ' the window.
            Assert.Equal(Rectangle.FromLTRB(0, menuBar.Bottom, window.ClientSize.Width, window.ClientSize.Height), MusicBee.PluginManager.PluginApplicationPanel.Bounds)
            ' -1 closes it again.
            PluginTests.Api(plugin).MB_ShowPluginView("mb_TheaterModePlugin.dll", Nothing, -1)
            Assert.Null(MusicBee.PluginManager.PluginApplicationPanel)
        Finally
            MusicBee.PluginManager.ActivePlugins = activePlugins
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub TreeNodeStaysWhenTheNavigatorIsLoadedAgain()
        Dim plugin As New MusicBee.Plugin(PluginTests.pluginPath)
        Dim opened As Integer
        ' DisplayReady is Reset in Finally, so tests that follow see it unset whatever it was
        ' before.
        MusicBee.MusicBeeApplication.DisplayReady.Set()
        Try
            ' The callback counts how often the plug-in's node is opened.
            Assert.True(PluginTests.Api(plugin).MB_AddTreeNode(Nothing, "Plug-in View", New Bitmap(16, 16), Sub() opened += 1, Nothing))
            ' A new playlist loads the navigator again.
            MusicBee.MusicBeeMain.UpdateNavigatorPlaylists()
            Dim navigator As MusicBee.Controls.TreePanel = DirectCast(WindowField("navigator"), MusicBee.Controls.TreePanel)
            ' Find with True selects the node. Opening the plug-in's node once raises its callback
            ' once.
            Assert.True(navigator.Find("Plug-in View", True))
            Assert.Equal(1, opened)
            Assert.True(navigator.Find("Music", True))
            ' The count stays at 1 after another node is selected, so leaving the plug-in's node
            ' does not call its handler again.
            Assert.Equal(1, opened)
        Finally
            ' Close is called with UserDisabled before Unload, as disabling the plug-in would
            ' close it.
            plugin.Close(MusicBee.PluginCloseReason.UserDisabled)
            plugin.Unload()
            MusicBee.MusicBeeApplication.DisplayReady.Reset()
        End Try
    End Sub

    ''' <summary>A new playlist loads the navigator again: the Playlists node the user opened stays open.</summary>
    <Fact>
    Public Sub OpenPlaylistsNodeStaysOpenWhenTheNavigatorIsLoadedAgain()
        Dim navigator As MusicBee.Controls.TreePanel = DirectCast(WindowField("navigator"), MusicBee.Controls.TreePanel)
        Dim root As MusicBee.Controls.Tree.TreeNode = navigator.Tree.Root
        ' Root nodes are reached by index. Single throws unless exactly one top-level node is
        ' titled Playlists.
        Enumerable.Range(0, root.NodesCount).Select(Function(i) root.Nodes(i)).Single(Function(node) node.Text = "Playlists").Expanded = True
        MusicBee.MusicBeeMain.UpdateNavigatorPlaylists()
        ' GetExpandedNodes lists each open node as a path of node texts; a top-level node has a
        ' one-element path.
        Assert.Contains(navigator.Tree.GetExpandedNodes(), Function(path) path.SequenceEqual({"Playlists"}))
    End Sub

    ''' <summary>A playlist a plug-in makes from a system path holds the library's entry, in the player's path form.</summary>
    <Fact>
    Public Sub PlaylistMadeFromASystemPathTakesThePlayersPathForm()
        DialogsTests.LoadSupportedFiles()
        Library.OpenLibrary(New FolderLocation(IO.Path.Combine(IO.Path.GetTempPath(), "PluginTests_library")))
        Dim wav As String = PlayerTests.WriteWav("pluginplaylist", 500)
        Dim plugin As New MusicBee.Plugin(PluginTests.pluginPath)
        Try
            Dim files As String() = Nothing
            ' Playlist_CreatePlaylist returns the new playlist's path, which is passed straight to
            ' QueryFilesEx. That call fills files with the playlist's entries.
            Assert.True(PluginTests.Api(plugin).Playlist_QueryFilesEx(PluginTests.Api(plugin).Playlist_CreatePlaylist("", "PluginTests", {wav}), files))
            ' One entry is expected, in the host's path form.
            Assert.Equal({MusicBee.Win32.NativeIO.FromSystemPath(wav)}, files)
        Finally
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub MenuItemUnderToolsIsInTheToolsMenu()
        Dim plugin As New MusicBee.Plugin(PluginTests.pluginPath)
        Try
            ' The path gives the menu name and then the item text, with no shortcut and no
            ' handler.
            PluginTests.Api(plugin).MB_AddMenuItem("mnuTools/Plug-in Tool", Nothing, Nothing)
            ' The fifth item of the private main menu is taken as the Tools menu, so this depends
            ' on the menu's order.
            Dim toolsMenu As ToolStripMenuItem = DirectCast(DirectCast(WindowField("mainMenu"), MusicBee.Controls.MenuStrip).Items(4), ToolStripMenuItem)
            ' As the menu opens.
            GetType(MusicBee.MusicBeeMain).GetMethod("mainMenu_DropDownOpening", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(window, {toolsMenu, EventArgs.Empty})
            Assert.Contains(toolsMenu.DropDownItems.Cast(Of ToolStripItem)(), Function(item) item.Text = "Plug-in Tool")
        Finally
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub NowPlayingViewWithTheTheatreBackgroundShowsThePluginsPanelOnceItStarts()
        Dim layout As MusicBee.Settings.NowPlayingPanelLayout = MusicBee.Settings.PanelConfiguration.NowPlayingPanel.Layout
        ' The Now Playing layout is switched to the theatre feature and skin. Finally puts the
        ' feature back to ArtistPicture.
        layout.Feature = MusicBee.NowPlayingFeatureType.TheatreMode
        layout.TheatreMode = "Rdio Style"
        MusicBee.Settings.PanelConfiguration.Navigator.ShowNowPlaying = True
        ' Rebuilding the navigator adds the Now Playing node that ShowNowPlaying turned on.
        MusicBee.MusicBeeMain.UpdateNavigatorPlaylists()
        Dim pluginsFolder As String = IO.Path.Combine(MusicBee.Settings.EnvironmentSettings.StartupPath, "Plugins")
        ' The active plug-ins are kept so Finally can restore the list after unloading what
        ' Initialise loaded.
        Dim activePlugins As MusicBee.Plugin() = MusicBee.PluginManager.ActivePlugins
        Try
            ' The view is shown at the start, before the plug-ins are loaded.
            Assert.True(DirectCast(WindowField("navigator"), MusicBee.Controls.TreePanel).Find("Now Playing", True))
            IO.Directory.CreateDirectory(pluginsFolder)
            IO.File.Copy(PluginTests.pluginPath, IO.Path.Combine(pluginsFolder, "mb_TheaterModePlugin.dll"), True)
            MusicBee.Settings.EnvironmentConfiguration.PluginState = New List(Of MusicBee.PluginState)
            ' Initialise loads in the background.
            MusicBee.PluginManager.Initialise()
            Dim deadline As Date = Date.UtcNow.AddSeconds(20)
            ' The loop pumps window messages every 20 ms for up to 20 s. It looks for a control
            ' whose type is named TheatrePanel anywhere in the window.
            While FindControl(window, "TheatrePanel") Is Nothing AndAlso Date.UtcNow < deadline
                Application.DoEvents()
                Thread.Sleep(20)
            End While
            Assert.NotNull(FindControl(window, "TheatrePanel"))
        Finally
            ' nowPlayingTheatre is a private static field; its renderer is disposed and the field
            ' cleared so later tests start without it.
            Dim theatre As FieldInfo = GetType(MusicBee.MusicBeeMain).GetField("nowPlayingTheatre", BindingFlags.NonPublic Or BindingFlags.Static)
            DirectCast(theatre.GetValue(Nothing), MusicBee.NowPlayingPluginRenderer).Dispose()
            theatre.SetValue(Nothing, Nothing)
            For Each plugin As MusicBee.Plugin In MusicBee.PluginManager.ActivePlugins
                plugin.Unload()
            Next
            MusicBee.PluginManager.ActivePlugins = activePlugins
            layout.Feature = MusicBee.NowPlayingFeatureType.ArtistPicture
            MusicBee.Settings.PanelConfiguration.Navigator.ShowNowPlaying = False
        End Try
    End Sub

    <Fact>
    Public Sub OpenFilterInTabFiltersTheTabByThePluginsQuery()
        Dim plugin As New MusicBee.Plugin(PluginTests.pluginPath)
        ' currentTab is private and static. Its value is read as Object, and CustomSearchFilter is
        ' reached through late binding.
        Dim currentTab As FieldInfo = GetType(MusicBee.MusicBeeMain).GetField("currentTab", BindingFlags.NonPublic Or BindingFlags.Static)
        Try
            ' The field code goes in as an integer, followed by the value to match; the other
            ' arguments are 0, 0 and Nothing.
            Assert.True(PluginTests.Api(plugin).MB_OpenFilterInTab(CInt(TagCode.Artist), 0, "Nora Field", 0, 0, Nothing))
            Dim filter As Query = currentTab.GetValue(Nothing).CustomSearchFilter
            ' The first condition of the tab's filter carries the field and, in CompareTo1, the
            ' value the plug-in passed.
            Assert.Equal(TagCode.Artist, filter.Conditions(0).Field)
            Assert.Equal("Nora Field", filter.Conditions(0).CompareTo1)
        Finally
            ' The filter is cleared so the shared tab shows everything again for later tests.
            currentTab.GetValue(Nothing).CustomSearchFilter = Nothing
            plugin.Unload()
        End Try
    End Sub

    ''' <summary>Tags saved anew reach the thumbnail browser too, which lists the new value.</summary>
    <Fact>
    Public Sub ThumbnailBrowserListsTheValuesOfUpdatedFiles()
        ' thumbBrowser is a private static field of the main window type.
        Dim thumbBrowser As MusicBee.ThumbBrowserPanel = DirectCast(GetType(MusicBee.MusicBeeMain).GetField("thumbBrowser", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), MusicBee.ThumbBrowserPanel)
        ' The display field and GUI thread id are saved and restored in Finally.
        Dim displayField As TagCode = thumbBrowser.Settings.DisplayField
        Dim guiThreadId As Integer = MusicBee.MusicBeeApplication.GuiThreadId
        MusicBee.MusicBeeApplication.GuiThreadId = Thread.CurrentThread.ManagedThreadId
        ' The MediaFile exists only in memory; it carries just the artist tag.
        Dim track As New MediaFile()
        track(TagCode.Artist) = "Tomas Reyes"
        Try
            ' As a tab that lists artists loads it.
            thumbBrowser.Settings.DisplayField = TagCode.Artist
            ' UpdateConfiguration applies the new display field before files are loaded.
            thumbBrowser.UpdateConfiguration()
            Dim loaded As Boolean
            ' LoadFiles finishes asynchronously and then calls back. The loop pumps messages, with
            ' no sleep, until that happens or 10 s pass.
            thumbBrowser.LoadFiles(New List(Of MediaFile) From {track}, Sub() loaded = True)
            Dim deadline As Date = Date.UtcNow.AddSeconds(10)
            While Not loaded AndAlso Date.UtcNow < deadline
                Application.DoEvents()
            End While
            ' The same MediaFile object is changed and then announced as updated. TagCode.None
            ' names no single field.
            track(TagCode.Artist) = "Tomas Reyes Trio"
            MusicBee.MusicBeeApplication.OnNotifyFilesUpdated({track}, TagCode.None)
            deadline = Date.UtcNow.AddSeconds(10)
            Do
                Application.DoEvents()
                ' While the reload builds its rows on a worker, the browser has none to pick from.
                Try
                    ' The selection is retried on each pass. It succeeds only once the reloaded
                    ' rows include the new value.
                    thumbBrowser.SetSelectedValue("Tomas Reyes Trio", False)
                Catch ex As NullReferenceException
                End Try
            Loop While thumbBrowser.SelectedValue Is Nothing AndAlso Date.UtcNow < deadline
            ' The comparison ignores case, so only the text of the value must match.
            Assert.Equal("Tomas Reyes Trio", thumbBrowser.SelectedValue, ignoreCase:=True)
        Finally
            ' The selection is cleared before the display field and configuration are restored.
            thumbBrowser.SetSelectedValue(Nothing, False)
            thumbBrowser.Settings.DisplayField = displayField
            thumbBrowser.UpdateConfiguration()
            MusicBee.MusicBeeApplication.GuiThreadId = guiThreadId
        End Try
    End Sub

    ''' <summary>
    ''' The compact player's menu item Customise Panel opens its layout editor (answered here as a
    ''' user would: the theater skin background, Save); the player then shows the plug-in's panel.
    ''' </summary>
    <Fact>
    Public Sub CompactPlayerShowsTheTheatreBackgroundSavedInItsLayoutEditor()
        ' The layout, window bounds and skin are saved. Feature starts as ArtistPicture so that
        ' only the editor's Save can switch it to theatre.
        Dim layout As MusicBee.Settings.NowPlayingPanelLayout = MusicBee.Settings.PanelConfiguration.CompactPlayer.Layout
        Dim bounds As Rectangle = MusicBee.Settings.PanelConfiguration.CompactPlayer.Bounds
        Dim skin As String = layout.TheatreMode
        Dim pluginsFolder As String = IO.Path.Combine(MusicBee.Settings.EnvironmentSettings.StartupPath, "Plugins")
        Dim activePlugins As MusicBee.Plugin() = MusicBee.PluginManager.ActivePlugins
        layout.Feature = MusicBee.NowPlayingFeatureType.ArtistPicture
        ' The plug-in with its embedded view in the Plugins folder, where the player lists the views.
        IO.Directory.CreateDirectory(IO.Path.Combine(pluginsFolder, "TheaterMode.Embeded"))
        IO.File.Copy(PluginTests.pluginPath, IO.Path.Combine(pluginsFolder, "mb_TheaterModePlugin.dll"), True)
        ' Each file of the embedded view beside the tests is copied into the folder, overwriting
        ' earlier copies.
        For Each file As String In IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TheaterMode.Embeded"))
            IO.File.Copy(file, IO.Path.Combine(pluginsFolder, "TheaterMode.Embeded", IO.Path.GetFileName(file)), True)
        Next
        MusicBee.Settings.EnvironmentConfiguration.PluginState = New List(Of MusicBee.PluginState)
        ' Initialise loads in the background; the loop below waits for the plug-in by file name.
        MusicBee.PluginManager.Initialise()
        ' The compact player is registered on MusicBeeApplication before it is shown.
        MusicBee.MusicBeeApplication.CompactPlayer = New MusicBee.MusicBeeMain.CompactPlayer()
        Dim compact As MusicBee.MusicBeeMain.CompactPlayer = MusicBee.MusicBeeApplication.CompactPlayer
        ' A Windows Forms timer ticks on this thread's message loop. It can answer the editor
        ' while the click below is still running, and the assertions right after the click rely on
        ' that.
        Using user As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler user.Tick, Sub()
                                      ' ToArray copies the open forms first, because Save may
                                      ' close the editor while the loop is still going.
                                      For Each editor As MusicBee.CompactPlayerSettingsEditor In Application.OpenForms.OfType(Of MusicBee.CompactPlayerSettingsEditor)().ToArray()
                                          ' Find searches nested controls, and Single throws
                                          ' unless exactly one control has that name.
                                          DirectCast(editor.Controls.Find("backgroundTheatreSkin", True).Single(), MusicBee.Controls.RadioButton).Checked = True
                                          DirectCast(editor.Controls.Find("actionButton", True).Single(), MusicBee.Controls.Button).PerformClick()
                                      Next
                                  End Sub
            Try
                Dim deadline As Date = Date.UtcNow.AddSeconds(20)
                While MusicBee.PluginManager.GetPlugin("mb_TheaterModePlugin.dll") Is Nothing AndAlso Date.UtcNow < deadline
                    Application.DoEvents()
                    Thread.Sleep(20)
                End While
                ' The player is shown before the timer starts, so no tick runs before there is a
                ' window.
                compact.Show()
                user.Start()
                ' The private playerControls and its contextMenu are reached by reflection. The
                ' menu's last item is clicked.
                Dim controls As Object = compact.GetType().GetField("playerControls", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(compact)
                Dim menu As ContextMenuStrip = DirectCast(controls.GetType().GetField("contextMenu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(controls), ContextMenuStrip)
                menu.Items(menu.Items.Count - 1).PerformClick()
                ' The layout now holds the theatre feature and the skin name the editor saved.
                Assert.Equal(MusicBee.NowPlayingFeatureType.TheatreMode, layout.Feature)
                Assert.Equal("Rdio Style", layout.TheatreMode)
                ' The plug-in's panel is looked for inside the compact player, not the main
                ' window.
                Assert.NotNull(FindControl(compact, "TheatrePanel"))
            Finally
                ' The timer stops first so no tick answers a form during cleanup.
                user.Stop()
                layout.Feature = MusicBee.NowPlayingFeatureType.ArtistPicture
                layout.TheatreMode = skin
                compact.Close()
                MusicBee.MusicBeeApplication.CompactPlayer = Nothing
                MusicBee.Settings.PanelConfiguration.CompactPlayer.Bounds = bounds
                ' Every active plug-in is unloaded before the saved list is put back.
                For Each plugin As MusicBee.Plugin In MusicBee.PluginManager.ActivePlugins
                    plugin.Unload()
                Next
                MusicBee.PluginManager.ActivePlugins = activePlugins
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The Now Playing layout editor's Save with "left sidebar: hide" for the tab: the panels made
    ''' again leave the sidebar hidden, so the panel beside it starts at the window's edge.
    ''' </summary>
    <Fact>
    Public Sub LeftSidebarHiddenForTheTabStaysHiddenWhenThePanelsAreMadeAgain()
        ' panels is a private static array indexed by ApplicationPanelId.
        Dim panels As Panel() = DirectCast(GetType(MusicBee.MusicBeeMain).GetField("panels", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Panel())
        Try
            ' The sidebar is hidden for the tab, and the panels are made again with False.
            MusicBee.MusicBeeMain.CurrentPanelState(MusicBee.ApplicationPanelId.LeftSidebar) = MusicBee.PanelDisplayState.Hide
            MusicBee.MusicBeeMain.OnPanelConfigurationChanged(False)
            ' Left 0 means the left main panel starts at the window's edge, with no sidebar space
            ' kept.
            Assert.Equal(0, panels(CInt(MusicBee.ApplicationPanelId.LeftMainPanel)).Left)
        Finally
            ' The sidebar is shown again, and the panels are rebuilt so later tests see the usual
            ' layout.
            MusicBee.MusicBeeMain.CurrentPanelState(MusicBee.ApplicationPanelId.LeftSidebar) = MusicBee.PanelDisplayState.Show
            MusicBee.MusicBeeMain.OnPanelConfigurationChanged(False)
        End Try
    End Sub

    ''' <summary>The plug-in started as the loader starts it; it makes its menu on the window's thread meanwhile.</summary>
    Private Shared Function StartPlugin() As MusicBee.Plugin
        Dim plugin As New MusicBee.Plugin(PluginTests.pluginPath)
        plugin.Enabled = True
        ' WaitOne(20) returns True once the callback has run. Between waits, DoEvents runs the
        ' window's queued work.
        Using started As New ManualResetEvent(False)
            plugin.Startup(Sub(p) started.Set())
            ' After 20 s the loop ends, and the plug-in is returned whether it started or not.
            Dim deadline As Date = Date.UtcNow.AddSeconds(20)
            While Not started.WaitOne(20) AndAlso Date.UtcNow < deadline
                Application.DoEvents()
            End While
        End Using
        Return plugin
    End Function

    Private Function WindowField(name As String) As Object
        ' Reads a private instance field of the fixture's window by name. An unknown name makes
        ' GetField return Nothing and this line throw.
        Return GetType(MusicBee.MusicBeeMain).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window)
    End Function

    ''' <summary>
    ''' The mini player's Panel Layout > Customise Panel... editor, Save with the wide layout (answered
    ''' as a user would): the window is made again once the editor has closed.
    ''' </summary>
    <Fact>
    Public Sub MiniPlayerLayoutEditorSaveToTheWideLayoutRestartsItAfterTheEditorCloses()
        Dim wide As Boolean = MusicBee.Settings.PanelConfiguration.MiniPlayer.WideLayoutFloating
        ' The mini player starts in the narrow layout so choosing wide is a change that makes it
        ' restart.
        MusicBee.Settings.PanelConfiguration.MiniPlayer.WideLayoutFloating = False
        Dim mini As New MusicBee.MiniPlayer()
        MusicBee.MusicBeeApplication.MiniPlayer = mini
        ' The nullable Boolean stays Nothing if Restart is never raised. The assertion then fails
        ' too, since it expects False.
        Dim editorOpenAtRestart As Boolean? = Nothing
        ' Restart records whether any editor window was still visible at that moment.
        AddHandler mini.Restart, Sub() editorOpenAtRestart = Application.OpenForms.OfType(Of MusicBee.MiniPlayerSettingsEditor)().Any(Function(f) f.Visible)
        Using user As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler user.Tick, Sub()
                                      For Each editor As MusicBee.MiniPlayerSettingsEditor In Application.OpenForms.OfType(Of MusicBee.MiniPlayerSettingsEditor)().ToArray()
                                          ' The wide layout option is chosen before Save is
                                          ' clicked.
                                          DirectCast(editor.Controls.Find("wideLayout", True).Single(), MusicBee.Controls.RadioButton).Checked = True
                                          DirectCast(editor.Controls.Find("actionButton", True).Single(), MusicBee.Controls.Button).PerformClick()
                                      Next
                                  End Sub
            Try
                user.Start()
                Dim panel As Object = GetType(MusicBee.MiniPlayer).GetField("mainPanel", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mini)
                ' The private click handler on the private mainPanel is invoked with Nothing as
                ' sender.
                panel.GetType().GetMethod("configureLayoutMenuItem_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, {Nothing, EventArgs.Empty})
                ' False shows the restart came only after the editor had closed.
                Assert.Equal(False, editorOpenAtRestart)
            Finally
                user.Stop()
                mini.Dispose()
                MusicBee.MusicBeeApplication.MiniPlayer = Nothing
                MusicBee.Settings.PanelConfiguration.MiniPlayer.WideLayoutFloating = wide
            End Try
        End Using
    End Sub

    ''' <summary>The mini player's Show Now Playing Track Finder (its hotkey) with nothing in Now Playing: no list opens, and no error.</summary>
    <Fact>
    Public Sub MiniPlayerTrackFinderWithNothingInNowPlayingOpensNoList()
        ' Clearing the playlist leaves Now Playing empty for the command.
        MusicBee.Media.PlayManager.ClearPlaylist()
        Dim mini As New MusicBee.MiniPlayer()
        Try
            mini.InvokeCommand(MusicBee.ApplicationCommand.ViewNowPlayingTrackFinder, Nothing)
            ' tracksPanel stays Nothing, so no list was built.
            Assert.Null(GetType(MusicBee.MiniPlayer).GetField("tracksPanel", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mini))
        Finally
            mini.Dispose()
        End Try
    End Sub

    ''' <summary>The compact player's panel draws the rating its layout editor saves, not the main player's.</summary>
    <Fact>
    Public Sub CompactPlayerDrawsTheRatingOfItsOwnLayout()
        Dim rating As Boolean = MusicBee.Settings.PanelConfiguration.CompactPlayer.PlayerShowTrackRating
        ' The compact setting is made the opposite of the main player's rating setting. The two
        ' then differ, and the check can tell which one the panel follows.
        MusicBee.Settings.PanelConfiguration.CompactPlayer.PlayerShowTrackRating = Not MusicBee.Settings.PanelConfiguration.MainPlayer.ShowRating
        Dim compact As New MusicBee.MusicBeeMain.CompactPlayer()
        Try
            Dim controls As Object = compact.GetType().GetField("playerControls", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(compact)
            ' GetField is asked of VirtualPanel, where controls is declared. A base type's private
            ' field is not found through a derived type's GetField.
            Dim elements As MusicBee.VirtualPanelControl() = DirectCast(GetType(MusicBee.VirtualPanel).GetField("controls", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(controls), MusicBee.VirtualPanelControl())
            Assert.Equal(MusicBee.Settings.PanelConfiguration.CompactPlayer.PlayerShowTrackRating, elements(19).Visible) ' ElementType.TrackRating
        Finally
            compact.Dispose()
            MusicBee.Settings.PanelConfiguration.CompactPlayer.PlayerShowTrackRating = rating
            ' Player settings are announced again after the value is restored.
            MusicBee.MusicBeeMain.OnNotifyPlayerSettingsChanged()
        End Try
    End Sub

    ''' <summary>The compact player's opacity setting is the amount of transparency its editor saves: the slider's middle (0.25) shows the window at 0.75.</summary>
    <Fact>
    Public Sub CompactPlayerShowsItsTransparencySettingAsOpacity()
        Dim transparency As Double = MusicBee.Settings.PanelConfiguration.CompactPlayer.ApplicationOpacity
        MusicBee.Settings.PanelConfiguration.CompactPlayer.ApplicationOpacity = 0.25
        Dim compact As New MusicBee.MusicBeeMain.CompactPlayer()
        Try
            ' The third argument compares to 2 decimal places, which absorbs rounding in Opacity.
            Assert.Equal(0.75, compact.Opacity, 2)
        Finally
            compact.Dispose()
            MusicBee.Settings.PanelConfiguration.CompactPlayer.ApplicationOpacity = transparency
        End Try
    End Sub

    ''' <summary>The mini player's Show Rating in its wide layout: the window takes the height of its panel with the rating row.</summary>
    <Fact>
    Public Sub MiniPlayerWindowTakesTheHeightOfItsLayoutWithRating()
        Dim wide As Boolean = MusicBee.Settings.PanelConfiguration.MiniPlayer.WideLayoutFloating
        Dim dock As DockStyle = MusicBee.Settings.PanelConfiguration.MiniPlayer.Dock
        Dim rating As Boolean = MusicBee.Settings.PanelConfiguration.MiniPlayer.ShowRating
        ' The test starts from a wide, undocked window with the rating hidden, so the handler
        ' turns the rating on.
        MusicBee.Settings.PanelConfiguration.MiniPlayer.WideLayoutFloating = True
        MusicBee.Settings.PanelConfiguration.MiniPlayer.Dock = DockStyle.None
        MusicBee.Settings.PanelConfiguration.MiniPlayer.ShowRating = False
        Dim mini As New MusicBee.MiniPlayer()
        Try
            ' The window is shown before the toggle, so its height is applied to a live form.
            mini.Show()
            Dim panel As Object = GetType(MusicBee.MiniPlayer).GetField("mainPanel", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mini)
            panel.GetType().GetMethod("showRatingsMenuItem_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(panel, {Nothing, EventArgs.Empty})
            ' FixedHeight is a public field of the panel, read by reflection because panel is
            ' typed Object.
            Assert.Equal(CInt(panel.GetType().GetField("FixedHeight").GetValue(panel)), mini.Height)
        Finally
            mini.Dispose()
            MusicBee.Settings.PanelConfiguration.MiniPlayer.WideLayoutFloating = wide
            MusicBee.Settings.PanelConfiguration.MiniPlayer.Dock = dock
            MusicBee.Settings.PanelConfiguration.MiniPlayer.ShowRating = rating
        End Try
    End Sub

    ''' <summary>
    ''' Backup Library run twice with its music row's folders typed as a Linux user types them: the
    ''' second run keeps the first's backup, and the music file is left as it was.
    ''' </summary>
    <Fact>
    Public Sub ARepeatBackupOfTypedFoldersKeepsTheBackupAndTheMusic()
        ' A GUID folder under temp keeps each run's music and backup apart.
        Dim root As String = IO.Path.Combine(IO.Path.GetTempPath(), "backup" & Guid.NewGuid().ToString("N"))
        ' The original bytes are kept to compare both copies against after the two runs.
        Dim song As Byte() = IO.File.ReadAllBytes(DialogsTests.WriteWav(IO.Path.Combine(root, "Music"), "song"))
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Using user As New System.Windows.Forms.Timer With {.Interval = 100}
            ' A failed run's error box is closed as a user would close it.
            AddHandler user.Tick, Sub() Application.OpenForms.OfType(Of MusicBee.Controls.ConfirmationDialog)().ToList().ForEach(Sub(box) box.Close())
            ' The timer runs across both runs and closes any confirmation box on each tick.
            user.Start()
            For run As Integer = 1 To 2
                Using dialog As New MusicBee.LibraryBackupDialog()
                    dialog.Show()
                    Dim panel As MusicBee.LibraryBackupPanel = DirectCast(GetType(MusicBee.LibraryBackupDialog).GetField("mainPanel", flags).GetValue(dialog), MusicBee.LibraryBackupPanel)
                    ' The second run backs up the folders as the dialog shows them again.
                    If run = 1 Then
                        ' Only run 1 types folders, into index 1 of the source and target rows,
                        ' using Path.Combine's separator.
                        DirectCast(GetType(MusicBee.LibraryBackupPanel).GetField("sourceFolders", flags).GetValue(panel), Control())(1).Text = IO.Path.Combine(root, "Music")
                        DirectCast(GetType(MusicBee.LibraryBackupPanel).GetField("targetFolders", flags).GetValue(panel), Control())(1).Text = IO.Path.Combine(root, "Backup")
                    End If
                    ' Clicking the action button starts the backup; the loop pumps messages until
                    ' the panel is no longer active.
                    DirectCast(GetType(MusicBee.LibraryBackupPanel).GetField("actionButton", flags).GetValue(panel), MusicBee.Controls.Button).PerformClick()
                    While panel.IsActive
                        Application.DoEvents()
                    End While
                End Using
            Next
        End Using
        ' The music file must be byte-for-byte unchanged, and the backup must hold the same bytes.
        Assert.Equal(song, IO.File.ReadAllBytes(IO.Path.Combine(root, "Music", "song.wav")))
        Assert.Equal(song, IO.File.ReadAllBytes(IO.Path.Combine(root, "Backup", "song.wav")))
    End Sub

    ''' <summary>
    ''' Depth-first search over child controls, matching the short type name. It returns the first
    ''' match, or Nothing if none is found.
    ''' </summary>
    Private Shared Function FindControl(parent As Control, typeName As String) As Control
        For Each child As Control In parent.Controls
            If child.GetType().Name = typeName Then Return child
            Dim found As Control = FindControl(child, typeName)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function
End Class
