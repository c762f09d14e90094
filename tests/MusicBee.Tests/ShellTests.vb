Imports System.IO
Imports System.Reflection
Imports Xunit
Imports MusicBee.Media
Imports MusicBee.Settings

' The shell runs every command through MusicBeeApplication.Commands.Invoke: the main menu's items
' (ToolStripCommandItem) pass their command and their Tag as its parameters.
Public Class ShellTests

    <Fact>
    Public Sub InvokeVolumeMuteTogglesTheMute()
        Dim before As Boolean = Player.VolumeMute
        Try
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaybackVolumeMute)
            Assert.Equal(Not before, Player.VolumeMute)
        Finally
            Player.VolumeMute = before
        End Try
    End Sub

    <Fact>
    Public Sub CommandItemClickRunsItsCommandWithItsTag()
        Dim before As Double = Player.Volume
        Try
            Using item As New ToolStripCommandItem("30%", ApplicationCommand.PlaybackVolumeGoto, FileAutoSelectMode.None, 0.3)
                item.PerformClick()
            End Using
            Assert.Equal(0.3, Player.Volume, 3)
        Finally
            Player.Volume = before
        End Try
    End Sub

    <Fact>
    Public Sub VolumeGotoWhileMutedUnmutesAtTheChosenLevel()
        Dim before As Double = Player.Volume
        Try
            Player.VolumeMute = True
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaybackVolumeGoto, 0.5)
            Assert.False(Player.VolumeMute)
            Assert.Equal(0.5, Player.Volume, 3)
        Finally
            Player.VolumeMute = False
            Player.Volume = before
        End Try
    End Sub

    <Fact>
    Public Sub CommandItemWithoutCommandRunsNothing()
        Dim before As Boolean = Player.VolumeMute
        Using item As New ToolStripCommandItem("Device", ApplicationCommand.None)
            item.PerformClick()
        End Using
        Assert.Equal(before, Player.VolumeMute)
    End Sub

    Private Shared ReadOnly root As String = Path.Combine(Path.GetTempPath(), "ShellTests")

    ''' <summary>Reads the supported files of the shipped Configuration.xml, as the start does.</summary>
    Private Shared Sub LoadSupportedFiles()
        Using stream As New FileStream(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Configuration.xml"), FileMode.Open, FileAccess.Read)
            Dim reader As New XmlStreamReader(stream)
            Do Until reader.GetNextElement().Id = "SupportedFiles"
            Loop
            Media.File.LoadSupportedCodecs(reader)
        End Using
    End Sub

    ''' <summary>Writes a silent 16-bit mono PCM WAV of 25 ms into folder.</summary>
    Private Shared Function WriteWav(ByVal folder As String, ByVal name As String) As String
        Directory.CreateDirectory(folder)
        Dim filePath As String = Path.Combine(folder, name & ".wav")
        Using writer As New BinaryWriter(IO.File.Create(filePath))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + 400)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            For Each value As Integer In {16, 1 Or (1 << 16), 8000, 16000, 2 Or (16 << 16)}
                writer.Write(value)
            Next
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(400)
            writer.Write(New Byte(399) {})
        End Using
        Return filePath
    End Function

    ''' <summary>
    ''' A click on a taskbar thumbnail button comes to the window as WM_COMMAND with THBN_CLICKED
    ''' and the button's id; TaskBar runs the button's command (with the mute button shown, the
    ''' fourth button mutes).
    ''' </summary>
    <Fact>
    Public Sub ATaskbarThumbnailButtonRunsItsCommand()
        Dim before As Boolean = Player.VolumeMute
        Dim shown As Boolean() = {PanelConfiguration.ThumbPlayer.ShowStopButton, PanelConfiguration.ThumbPlayer.ShowRatingButtons, PanelConfiguration.ThumbPlayer.ShowLastFmLoveButton, PanelConfiguration.ThumbPlayer.ShowMuteButton}
        Try
            PanelConfiguration.ThumbPlayer.ShowStopButton = False
            PanelConfiguration.ThumbPlayer.ShowRatingButtons = False
            PanelConfiguration.ThumbPlayer.ShowLastFmLoveButton = False
            PanelConfiguration.ThumbPlayer.ShowMuteButton = True
            TaskBar.RebuildButtons()
            TaskBar.DispatchMessage(Message.Create(IntPtr.Zero, &H111, New IntPtr((&H1800 << 16) Or 3), IntPtr.Zero))
            Assert.Equal(Not before, Player.VolumeMute)
        Finally
            Player.VolumeMute = before
            PanelConfiguration.ThumbPlayer.ShowStopButton = shown(0)
            PanelConfiguration.ThumbPlayer.ShowRatingButtons = shown(1)
            PanelConfiguration.ThumbPlayer.ShowLastFmLoveButton = shown(2)
            PanelConfiguration.ThumbPlayer.ShowMuteButton = shown(3)
            TaskBar.RebuildButtons()
        End Try
    End Sub

    ''' <summary>A library that is opened is one the library chooser lists afterwards.</summary>
    <Fact>
    Public Sub AnOpenedLibraryIsListedByTheLibraryChooser()
        Dim folder As New FolderLocation(Path.Combine(root, "library"))
        Dim known As New List(Of String)(EnvironmentConfiguration.KnownLibraryPaths)
        Try
            Library.OpenLibrary(folder)
            Assert.Contains(Library.Manager.GetKnownLibraries(), Function(info) info.Location = folder)
        Finally
            EnvironmentConfiguration.KnownLibraryPaths.Clear()
            EnvironmentConfiguration.KnownLibraryPaths.AddRange(known)
        End Try
    End Sub

    ''' <summary>
    ''' Locate in Computer Node shows the computer location of a track: the files of its folder.
    ''' </summary>
    <Fact>
    Public Sub AComputerLocationListsTheFilesOfItsFolder()
        LoadSupportedFiles()
        Dim folder As String = Path.Combine(root, "computer")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Dim located As String = WriteWav(folder, "one")
        WriteWav(folder, "two")
        Dim getContentFiles As MethodInfo = GetType(MusicBeeMain).GetMethod("GetContentFiles", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim files = DirectCast(getContentFiles.Invoke(Nothing, {New ContentLocation(ContentType.ComputerFiles, New Url(Win32.NativeIO.FromSystemPath(located)))}), MediaFile())
        Assert.Equal({"one.wav", "two.wav"}, files.Select(Function(file) file.Url.Filename).OrderBy(Function(name) name))
    End Sub

    ''' <summary>The Music Explorer tab explores the library's music: it lists the library's tracks.</summary>
    <Fact>
    Public Sub TheMusicExplorerListsTheLibrarysMusic()
        LoadSupportedFiles()
        Dim folder As String = Path.Combine(root, "explorer")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        WriteWav(folder, "one")
        Library.OpenLibrary(New FolderLocation(Path.Combine(root, "explorerlibrary")))
        Library.Import.ImportFiles(Library.Import.GetAssessment(New List(Of FolderLocation) From {New FolderLocation(folder)}, False, False, False, Nothing, False, Nothing))
        Dim getContentFiles As MethodInfo = GetType(MusicBeeMain).GetMethod("GetContentFiles", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim files = DirectCast(getContentFiles.Invoke(Nothing, {New ContentLocation(ContentType.MusicExplorer)}), MediaFile())
        Assert.Equal({"one.wav"}, files.Select(Function(file) file.Url.Filename))
    End Sub

    ''' <summary>
    ''' The Music Explorer keeps no view of its own: its list is made from a playlist's view, and a
    ''' change of its columns is kept in that view.
    ''' </summary>
    <Fact>
    Public Sub TheMusicExplorersColumnsAreKeptInThePlaylistView()
        Dim privateShared As BindingFlags = BindingFlags.Static Or BindingFlags.NonPublic
        Fonts.Initialise()
        Dim tab As Object = Activator.CreateInstance(GetType(MusicBeeMain).GetNestedType("MainContentTab", BindingFlags.NonPublic), New InitialTabConfiguration With {.ContentLocation = New ContentLocation(ContentType.MusicExplorer), .View = New ContentView(ContentLayout.Tracks)})
        Dim currentTab As FieldInfo = GetType(MusicBeeMain).GetField("currentTab", privateShared)
        Dim savedTab As Object = currentTab.GetValue(Nothing)
        Dim savedView As ContentViewConfiguration = LayoutConfiguration.ContentView(CInt(ContentType.Playlist), 0)
        Dim playlistView As New ContentViewConfiguration(ContentLayout.Tracks) With {.Fields = FieldHelper.GetFields(TagCode.Artist), .SortColumns = {}}
        LayoutConfiguration.ContentView(CInt(ContentType.Playlist), 0) = playlistView
        currentTab.SetValue(Nothing, tab)
        Dim list = DirectCast(Activator.CreateInstance(GetType(MusicBeeMain).GetNestedType("MainMediaListView", BindingFlags.NonPublic), ControlClassId.MainContent), MediaListView)
        Try
            list.Settings = DirectCast(GetType(MusicBeeMain).GetMethod("CreateListSettings", privateShared).Invoke(Nothing, {tab}), MediaListViewSettings)
            list.Settings.Fields = FieldHelper.GetFields(TagCode.Artist, TagCode.Genre)
            GetType(MediaListView).GetMethod("UpdateDefaultSettings", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(list, Nothing)
            Assert.Same(list.Settings.Fields, playlistView.Fields)
        Finally
            list.Dispose()
            currentTab.SetValue(Nothing, savedTab)
            LayoutConfiguration.ContentView(CInt(ContentType.Playlist), 0) = savedView
        End Try
    End Sub

    ''' <summary>
    ''' MusicBee > Library > Import from iTunes reads the iTunes library file: its new track comes
    ''' into the library with its name and play count, and the track the library has already (in
    ''' the player's own path form) is matched, one entry with its play count updated.
    ''' </summary>
    <Fact>
    Public Sub AnITunesLibraryOfTwoTracksIsImported()
        LoadSupportedFiles()
        Dim folder As String = Path.Combine(root, "itunes")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Dim tracks As String = ""
        For Each track In {New With {.Id = 1, .Name = "Star Light", .File = WriteWav(folder, "star")}, New With {.Id = 2, .Name = "Cloud Nine", .File = WriteWav(folder, "cloud")}}
            tracks &= String.Format("<key>{0}</key><dict><key>Track ID</key><integer>{0}</integer><key>Name</key><string>{1}</string><key>Play Count</key><integer>{0}</integer><key>Location</key><string>{2}</string></dict>", track.Id, track.Name, New Uri(track.File).AbsoluteUri)
        Next
        Dim itunesFile As String = Path.Combine(folder, "iTunes Music Library.xml")
        IO.File.WriteAllText(itunesFile, "<plist version=""1.0""><dict><key>Tracks</key><dict>" & tracks & "</dict></dict></plist>")
        Library.OpenLibrary(New FolderLocation(Path.Combine(folder, "library")))
        FileManager.MoveToLibrary(MediaCategory.Music, FileManager.GetFile(New Url(Win32.NativeIO.FromSystemPath(Path.Combine(folder, "star.wav")))))
        Library.Import.ImportItunesMediaLibrary(New Url(itunesFile), False, True, False)
        Dim files As List(Of MediaFile) = FileManager.GetLibraryFiles(MediaCategory.Music, False)
        Assert.Equal({"cloud.wav", "star.wav"}, files.Select(Function(file) file.Url.Filename).OrderBy(Function(name) name))
        Assert.Equal(2, files.First(Function(file) file(TagCode.Title) = "Cloud Nine").PlayCount)
        Assert.Equal(1, files.First(Function(file) file.Url.Filename = "star.wav").PlayCount)
    End Sub

    ''' <summary>
    ''' View > Visualiser shows the spectrum over the main panel: stopped, it fills the whole area
    ''' it is given with its blocks, from the top-left corner on.
    ''' </summary>
    <Fact>
    Public Sub StoppedSpectrumFillsTheWholeAreaItIsGiven()
        Using parent As New Control With {.ForeColor = Color.Black}, canvas As New Bitmap(120, 100)
            Dim renderer As New SpectrumVisualiserRenderer(parent) With {.BackgroundColors = New ColorElement(Color.Black, Color.White)}
            renderer.Bounds = New Rectangle(0, 0, 120, 100)
            renderer.SetFillBackground()
            Using g As Graphics = Graphics.FromImage(canvas)
                renderer.OnPaint(g)
            End Using
            renderer.Dispose()
            Assert.NotEqual(Color.White.ToArgb(), canvas.GetPixel(3, 0).ToArgb())
        End Using
    End Sub

    ''' <summary>
    ''' Once the main window is up, CD Art Display is linked, and started from where its install
    ''' registered it when "launch on startup" is set (here a script stands in for it; no display
    ''' window answers, so no link is made).
    ''' </summary>
    <Fact>
    Public Sub CdArtDisplayIsLaunchedOnStartupWhenSoSet()
        Dim started As String = IO.Path.Combine(IO.Path.GetTempPath(), "cdart" & Guid.NewGuid().ToString("N"))
        Dim script As String = started & ".sh"
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch " & started & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Dim enabled As Boolean = Settings.ServicesConfiguration.CdArtDisplay.Enabled
        Dim launch As Boolean = Settings.ServicesConfiguration.CdArtDisplay.LaunchOnStartup
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\CD Art Display").SetValue("", script)
        Try
            Settings.ServicesConfiguration.CdArtDisplay.Enabled = True
            Settings.ServicesConfiguration.CdArtDisplay.LaunchOnStartup = True
            Assert.False(CdArtDisplay.Initialise(True))
            For i As Integer = 1 To 50
                If IO.File.Exists(started) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.True(IO.File.Exists(started))
        Finally
            Settings.ServicesConfiguration.CdArtDisplay.Enabled = enabled
            Settings.ServicesConfiguration.CdArtDisplay.LaunchOnStartup = launch
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\CD Art Display")
            IO.File.Delete(script)
            If IO.File.Exists(started) Then IO.File.Delete(started)
        End Try
    End Sub

    ''' <summary>
    ''' A command run from a key that fails is handed to the application's thread exception
    ''' handler, as a menu item's is, instead of leaving the message loop (here Minimise fails: there
    ''' is no window).
    ''' </summary>
    <Fact>
    Public Sub FailingKeyCommandIsReportedAsAMenuItemsIs()
        Dim bound As ApplicationCommand = KeyboardHandler.GetCommand(Keys.MediaStop)
        Dim reported As Exception = Nothing
        Dim handler As Threading.ThreadExceptionEventHandler = Sub(sender, e) reported = e.Exception
        KeyboardHandler.RemoveKeyCommandPair(Keys.MediaStop)
        KeyboardHandler.AddKeyCommandPair(Keys.MediaStop, True, ApplicationCommand.ViewApplicationMinimise)
        AddHandler Application.ThreadException, handler
        Try
            ' WM_APPCOMMAND's APPCOMMAND_MEDIA_STOP (13) in the high word.
            Assert.True(KeyboardHandler.ProcessAppCommandKey(New IntPtr(13 << 16)))
            Assert.IsType(Of NullReferenceException)(reported)
        Finally
            RemoveHandler Application.ThreadException, handler
            KeyboardHandler.RemoveKeyCommandPair(Keys.MediaStop)
            If bound <> ApplicationCommand.None Then KeyboardHandler.AddKeyCommandPair(Keys.MediaStop, True, bound)
        End Try
    End Sub

    ''' <summary>
    ''' The compact player shows the main player's strip in a window of its own size: where the
    ''' strip is too narrow for the track text beside the rating (the rating reaches over the text's
    ''' start), the text gets no room rather than being drawn over the stars.
    ''' </summary>
    <Fact>
    Public Sub NarrowPlayerStripKeepsTheTrackTextOffTheRating()
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Fonts.Initialise()
        Dim showRating As Boolean = PanelConfiguration.MainPlayer.ShowRating
        PanelConfiguration.MainPlayer.ShowRating = True
        Using host As New Control With {.ClientSize = New Size(560, 80)}
            Dim panel = DirectCast(Activator.CreateInstance(GetType(MusicBeeMain).GetNestedType("MainPlayerControlsPanel", BindingFlags.NonPublic), host), PlayerControlsPanelBase)
            Try
                panel.SetBounds(host.ClientRectangle)
                panel.Initialise()
                Dim controls = DirectCast(GetType(VirtualPanel).GetField("controls", flags).GetValue(panel), VirtualPanelControl())
                Dim elementType As Type = GetType(PlayerControlsPanelBase).GetNestedType("ElementType", BindingFlags.NonPublic)
                Dim rating As VirtualPanelControl = controls(CInt([Enum].Parse(elementType, "TrackRating")))
                Assert.True(rating.Visible)
                Assert.Equal(0, Rectangle.Intersect(controls(CInt([Enum].Parse(elementType, "PlayingTrackText"))).Bounds, rating.Bounds).Width)
            Finally
                panel.Dispose()
                PanelConfiguration.MainPlayer.ShowRating = showRating
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Delete in the Skins menu with an item that is no skin highlighted (Add Skin...) leaves the
    ''' menu as it is.
    ''' </summary>
    <Fact>
    Public Sub DeleteOnASkinsMenuItemThatIsNoSkinLeavesTheMenu()
        Using menu As New SkinsMenuItem("Skins")
            Dim count As Integer = menu.DropDownItems.Count
            Dim addSkin As ToolStripItem = menu.DropDownItems(count - 2)
            addSkin.Select()
            Assert.True(addSkin.Selected)
            GetType(SkinsMenuItem).GetMethod("OnClearRecentSkins", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(menu, {menu.DropDown, New KeyEventArgs(Keys.Delete)})
            Assert.Equal(count, menu.DropDownItems.Count)
        End Using
    End Sub

    ''' <summary>
    ''' With a podcast episode among the selected files, Send To offers no library category, whatever
    ''' files follow it.
    ''' </summary>
    <Fact>
    Public Sub SendToOffersNoCategoryWhenAPodcastIsSelectedFirst()
        Dim episode As New MediaFile(New Url(Path.Combine(root, "episode.mp3"))) With {.Category = MediaCategory.Podcast}
        Dim book As New MediaFile(New Url(Path.Combine(root, "book.mp3"))) With {.Category = MediaCategory.AudioBook}
        Using menu As New SendToMenuItem()
            menu.SetSendToItems({episode, book})
            Dim library = DirectCast(GetType(SendToMenuItem).GetField("sendToLibraryMenuItem", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(menu), ToolStripItem)
            Assert.False(library.Enabled)
        End Using
    End Sub

End Class
