Imports System.IO
Imports Xunit
Imports MusicBee
Imports MusicBee.Settings

' UserConfiguration saves each settings section with XmlStreamWriter into one file and loads the
' sections back through the ApplicationSettings reader.
Public Class SettingsTests
    Implements IDisposable

    Private ReadOnly settingsFile As String = Path.Combine(Path.GetTempPath(), "mbsettings" & Guid.NewGuid().ToString("N") & ".ini")

    Public Sub Dispose() Implements IDisposable.Dispose
        If File.Exists(settingsFile) Then File.Delete(settingsFile)
    End Sub

    Private Sub SaveSection(save As Action(Of XmlStreamWriter))
        Using writer As New XmlStreamWriter(New Url(settingsFile))
            writer.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            writer.WriteLine("<ApplicationSettings>")
            save(writer)
            writer.WriteLine("</ApplicationSettings>")
        End Using
    End Sub

    <Fact>
    Public Sub HotkeysSavedAndLoadedAgainKeepTheirBindings()
        ' A load with no file installs the default media keys.
        GuiSettings.Hotkeys.Load(New ApplicationSettings("", False, Nothing))
        KeyboardHandler.AddKeyCommandPair(Keys.Control Or Keys.P, True, ApplicationCommand.GeneralToggleShuffle)
        GuiSettings.Hotkeys.Buttons.Add(New CommandLabelPair(ApplicationCommand.GeneralToggleShuffle, "Shuffle"))
        GuiSettings.Hotkeys.MouseX1Button = ApplicationCommand.PlaybackNextTrack
        SaveSection(AddressOf GuiSettings.Hotkeys.Save)

        KeyboardHandler.Clear()
        GuiSettings.Hotkeys.MouseX1Button = ApplicationCommand.None
        GuiSettings.Hotkeys.Load(New ApplicationSettings(settingsFile, False, Nothing))

        Assert.Equal(Keys.Control Or Keys.P, KeyboardHandler.GetKey(ApplicationCommand.GeneralToggleShuffle))
        Assert.True(KeyboardHandler.GetKeyAndCommand(ApplicationCommand.GeneralToggleShuffle).IsGlobal)
        Assert.Equal(Keys.MediaPlayPause, KeyboardHandler.GetKey(ApplicationCommand.PlaybackPlayPause))
        Assert.Equal(ApplicationCommand.PlaybackNextTrack, GuiSettings.Hotkeys.MouseX1Button)
        Assert.Contains(GuiSettings.Hotkeys.Buttons, Function(b) b.Command = ApplicationCommand.GeneralToggleShuffle AndAlso b.Text = "Shuffle")
    End Sub

    <Fact>
    Public Sub SwitchPlayerWhenPlaybackStartsIsKeptAsSaved()
        ' Preferences > Now Playing: "switch player when playback starts" off, or to the mini player.
        PlayerTests.StartPlayer()
        For Each choice As ApplicationWindowType In {ApplicationWindowType.None, ApplicationWindowType.MiniPlayer}
            PlayerSettings.AutoSwitchPlayerTo = choice
            SaveSection(AddressOf PlayerSettings.Save)
            PlayerSettings.Load(New ApplicationSettings(settingsFile, False, Nothing))
            Assert.Equal(choice, PlayerSettings.AutoSwitchPlayerTo)
        Next
    End Sub

    <Fact>
    Public Sub FirstStartGivesCustomAndVirtualTagsTheirTitlesAndSavesThem()
        ' A first start loads the settings from no file; Main then hands each name to Fields.
        TaggingSettings.MetaData.Load(New ApplicationSettings("", False, Nothing))
        For i As Integer = 0 To 24
            If i < 16 Then Media.Fields.SetCustomFieldDisplayTitle(i, TaggingSettings.MetaData.CustomTagName(i))
            Media.Fields.SetVirtualFieldDisplayTitle(i, TaggingSettings.MetaData.VirtualTagId(i))
        Next
        Assert.Equal(Media.Fields.GetDisplayTitle(Media.TagCode.Custom16), TaggingSettings.MetaData.CustomTagName(15))

        ' The names are saved, so the next start reads them from the file.
        SaveSection(AddressOf TaggingSettings.MetaData.Save)
        Dim saved As String = File.ReadAllText(settingsFile)
        Assert.Contains("<TagCustom1Name>" & Media.Fields.GetDisplayTitle(Media.TagCode.Custom1) & "</TagCustom1Name>", saved)
        Assert.Contains("<TagVirtual25Id>" & Media.Fields.GetDisplayTitle(Media.TagCode.Virtual25) & "</TagVirtual25Id>", saved)
    End Sub

    <Fact>
    Public Sub AnEmptySortMappingSavedIsNotBuiltAgainAtTheNextStart()
        ' A first start; with no sort-as tags the mappings are saved as empty elements, not left out.
        GuiSettings.Sort.Load(New ApplicationSettings("", False, Nothing))
        Media.MediaFileComparer.SetArtistSortMapping({})
        Media.MediaFileComparer.SetAlbumSortMapping({})
        SaveSection(AddressOf GuiSettings.Sort.Save)
        GuiSettings.Sort.Load(New ApplicationSettings(settingsFile, False, Nothing))
        Assert.False(EnvironmentSettings.InitialiseCustomSortMapping)
    End Sub

    ''' <summary>
    ''' The shipped first-start settings show the navigator's Inbox, Audiobooks, Video, Podcasts,
    ''' Radio and Computer nodes.
    ''' </summary>
    <Fact>
    Public Sub TheShippedSettingsShowTheNavigatorsLibraryNodes()
        Dim shipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AppData", "MusicBee3Settings.ini")
        Dim navigator As Type = GetType(PanelConfiguration.Navigator)
        Dim names As String() = {"ShowInbox", "ShowAudioBooks", "ShowVideo", "ShowPodcasts", "ShowRadio", "ShowComputerTab"}
        Dim before As Object() = names.Select(Function(name) navigator.GetField(name).GetValue(Nothing)).ToArray()
        Try
            PanelConfiguration.Navigator.Load(New ApplicationSettings(shipped, False, Nothing))
            Assert.All(names, Sub(name) Assert.True(CBool(navigator.GetField(name).GetValue(Nothing)), name))
        Finally
            For i As Integer = 0 To names.Length - 1
                navigator.GetField(names(i)).SetValue(Nothing, before(i))
            Next
        End Try
    End Sub

    ''' <summary>
    ''' A skin's elements are matched by their ids as the .NET Framework hashes them: a skin of two
    ''' elements sets the panel body and the player background.
    ''' </summary>
    <Fact>
    Public Sub ASkinsElementsSetTheirColours()
        File.WriteAllText(settingsFile, "<skin><element id=""Panel.Body.Default"" bg=""30,40,110"" fg=""250,240,120"" /><element id=""Player.Background"" bg=""140,30,30"" /></skin>")
        Dim body As ColorElement = CurrentTheme.Colors.Panel.Body.Default
        Dim playerBackground As ColorElement = CurrentTheme.Colors.Player.Background
        Try
            Dim loader As New CurrentTheme.OptionsClosure(Nothing)
            loader.Load(New Url(settingsFile))
            Assert.Equal(Color.FromArgb(30, 40, 110), CurrentTheme.Colors.Panel.Body.Default.BackColor)
            Assert.Equal(Color.FromArgb(250, 240, 120), CurrentTheme.Colors.Panel.Body.Default.ForeColor)
            Assert.Equal(Color.FromArgb(140, 30, 30), CurrentTheme.Colors.Player.Background.BackColor)
        Finally
            CurrentTheme.Colors.Panel.Body.Default = body
            CurrentTheme.Colors.Player.Background = playerBackground
        End Try
    End Sub

    ''' <summary>
    ''' A skin image entry that holds no picture is logged and skipped: the image in use (here the
    ''' header's panel layout button, which the theme recolours next) can still be drawn.
    ''' </summary>
    <Fact>
    Public Sub ASkinImageThatCannotBeReadKeepsTheImageInUse()
        Dim skinFile As String = Path.ChangeExtension(settingsFile, ".xmlc")
        ' A binary skin: its header, one element (the panel layout image, id 1110147132) whose
        ' text is no picture, and the end marker.
        Using writer As New BinaryWriter(File.Create(skinFile))
            writer.Write(0)
            writer.Write(CByte(1)) : writer.Write(1110147132) : writer.Write(CByte(6)) : writer.Write("AAAA") : writer.Write(CByte(0))
            writer.Write(CByte(0))
        End Using
        Dim width As Integer = ImageGallery.PanelLayout(0).Width
        Try
            Dim loader As New CurrentTheme.OptionsClosure(Nothing)
            loader.Load(New Url(skinFile))
            Assert.Equal(width, ImageGallery.PanelLayout(0).Width)
        Finally
            File.Delete(skinFile)
        End Try
    End Sub

    <Fact>
    Public Sub PlayerElementsBuiltAgainForAnotherHeightKeepTheStandardLayout()
        ' The main window builds the player elements, then the compact player builds them for its own height.
        CurrentTheme.SetPlayerPanelElements(0, 16)
        CurrentTheme.SetPlayerPanelElements(20, 16)
        Assert.True(CurrentTheme.IsStandardPlayerLayout)
        Assert.Equal(CurrentTheme.PlayerPanelHeight + 20, CurrentTheme.ControlElements(0).Images(SkinElementState.Default).Height)
    End Sub

    <Fact>
    Public Sub ShippedSettingsGiveTheNowPlayingPopupItsTrackLines()
        ' The shipped (portable) settings file is not a first start: the popup's lines are read from it.
        Dim firstStart As Boolean = UserConfiguration.IsFirstInitialisation
        UserConfiguration.IsFirstInitialisation = False
        Try
            PanelConfiguration.PopupNotification.Load(New ApplicationSettings(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AppData", "MusicBee3Settings.ini"), False, Nothing))
            Assert.Equal({Media.TagCode.FileDuration, Media.TagCode.Title, Media.TagCode.Artist, Media.TagCode.AlbumAndYear}, PanelConfiguration.PopupNotification.Lines.Take(4).ToArray())
        Finally
            UserConfiguration.IsFirstInitialisation = firstStart
        End Try
    End Sub

    <Fact>
    Public Sub ShippedSettingsGiveTheTrayIconsClicksTheActionPreferencesShows()
        ' Preferences shows Show Main Window for both clicks; read as GuiSettings.Load reads them, an unset action is None.
        Dim shipped As New ApplicationSettings(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AppData", "MusicBee3Settings.ini"), False, Nothing)
        Assert.Equal(ApplicationCommand.GeneralShowMainPanel, DirectCast(shipped.GetEnum("SystemTraySingleClickAction", GetType(ApplicationCommand)), ApplicationCommand))
        Assert.Equal(ApplicationCommand.GeneralShowMainPanel, DirectCast(shipped.GetEnum("SystemTrayDoubleClickAction", GetType(ApplicationCommand)), ApplicationCommand))
    End Sub

    <Fact>
    Public Sub LibraryExplorerKeepsEachGroupingsSortAsSaved()
        ' Each grouping of the library explorer is sorted its own way, and keeps it at the next start.
        Dim groupings As List(Of Media.TagCode) = PanelConfiguration.LibraryExplorer.AvailableGroupings
        Dim primary As Media.TagCode = PanelConfiguration.LibraryExplorer.PrimaryGrouping
        Dim sorts As New Dictionary(Of Media.TagCode, Media.DefinedSortOrder)(PanelConfiguration.LibraryExplorer.Sorting)
        Try
            PanelConfiguration.LibraryExplorer.PrimaryGrouping = Media.TagCode.AlbumArtist
            PanelConfiguration.LibraryExplorer.AvailableGroupings = New List(Of Media.TagCode) From {Media.TagCode.AlbumArtist, Media.TagCode.Genre, Media.TagCode.Mood}
            PanelConfiguration.LibraryExplorer.Sorting.Clear()
            PanelConfiguration.LibraryExplorer.Sorting(Media.TagCode.AlbumArtist) = Media.DefinedSortOrder.ArtistAlbum
            PanelConfiguration.LibraryExplorer.Sorting(Media.TagCode.Genre) = Media.DefinedSortOrder.GenreArtistAlbum
            PanelConfiguration.LibraryExplorer.Sorting(Media.TagCode.Mood) = Media.DefinedSortOrder.YearAlbum
            SaveSection(AddressOf PanelConfiguration.LibraryExplorer.Save)
            PanelConfiguration.LibraryExplorer.Sorting.Clear()
            PanelConfiguration.LibraryExplorer.Load(New ApplicationSettings(settingsFile, False, Nothing))
            Assert.Equal(Media.DefinedSortOrder.ArtistAlbum, PanelConfiguration.LibraryExplorer.Sorting(Media.TagCode.AlbumArtist))
            Assert.Equal(Media.DefinedSortOrder.GenreArtistAlbum, PanelConfiguration.LibraryExplorer.Sorting(Media.TagCode.Genre))
            Assert.Equal(Media.DefinedSortOrder.YearAlbum, PanelConfiguration.LibraryExplorer.Sorting(Media.TagCode.Mood))
        Finally
            PanelConfiguration.LibraryExplorer.AvailableGroupings = groupings
            PanelConfiguration.LibraryExplorer.PrimaryGrouping = primary
            PanelConfiguration.LibraryExplorer.Sorting.Clear()
            For Each pair In sorts
                PanelConfiguration.LibraryExplorer.Sorting(pair.Key) = pair.Value
            Next
        End Try
    End Sub

    <Fact>
    Public Sub TheInboxIsSortedNewestFirstOnAFirstStart()
        ' With no stored Inbox columns, the Inbox lists the files added last first.
        LayoutConfiguration.Load(New ApplicationSettings("", False, Nothing))
        Dim inbox As ContentViewConfiguration = LayoutConfiguration.ContentView(CInt(ContentType.Inbox), 0)
        Assert.Equal(Media.TagCode.FileDateAdded, inbox.Fields(inbox.SortColumns(0).ColumnIndex).Code)
        Assert.Equal(SortOrder.Descending, inbox.SortColumns(0).SortOrder)
    End Sub

End Class
