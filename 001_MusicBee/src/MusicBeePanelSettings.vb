' Builds the settings page for window layout and panel elements: it loads stored GUI and panel
' options into its controls, lets the user edit them, and writes them back in UpdateConfiguration.
' The constructor sorts every control into a group by name prefix, keyed by class id.
' PerformElementLayout then stacks those groups under per-panel headers, in the order the layout
' configuration lists them, and rebuilds the control collection from the result. The bounds of
' each group are recorded afterwards, so VerticalScrollPosition and OnPaint can scroll to and mark
' one element when the page is opened for it. Handlers set IsDirty, raise RestartNeeded through
' SetRestartButton and attach notes through the shared ErrorProvider, while the library explorer
' grouping callbacks edit PanelConfiguration directly.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings

Partial Friend NotInheritable Class MusicBeePanelSettings
    Inherits SettingsPanel

    ''' <summary>
    ''' Raised only through SetRestartButton, from the default font, narrow scroll bar and menu dock
    ''' handlers when their change cannot apply until restart.
    ''' </summary>
    Public Event RestartNeeded()

    ''' <summary>
    ''' Translated unit suffix that UpdateConfiguration strips from the wave bar and spectrum size
    ''' text before parsing them as heights.
    ''' </summary>
    Private Shared ReadOnly pxText As String = Localisation.GetTranslation("NPL.ctl.7BB12552", "px")

    ''' <summary>
    ''' Hosting panel. Its form anchors dialog positions, and its AutoScrollHeight is refreshed
    ''' after the panels are rearranged because PerformElementLayout changes this page's height.
    ''' </summary>
    Private ReadOnly parentPanel As Panel
    ''' <summary>
    ''' Created in code rather than by the designer, so it has to be added back to Controls after
    ''' each Controls.Clear in PerformElementLayout.
    ''' </summary>
    Private ReadOnly arrangePanelsButton As New Button
    ''' <summary>
    ''' Class id of the element the page was opened for, or 0 or less for none. A positive value
    ''' hides the arrange button, makes layout read pending elements first, and drives the scroll
    ''' position and the marker drawn in OnPaint.
    ''' </summary>
    Private ReadOnly gotoControlClassId As Integer
    ''' <summary>
    ''' Maps a class id to the controls whose names carry that id's prefix, in Controls order;
    ''' section headers use ids 1000 to 1008. PerformElementLayout expects index 0 to be the lowest
    ''' control of a group and the last index the highest.
    ''' </summary>
    Private ReadOnly elementLookup As New Dictionary(Of Int32, List(Of Control))
    ''' <summary>
    ''' One rectangle per class id, taken once in the constructor right after the first layout;
    ''' VerticalScrollPosition and OnPaint read it.
    ''' </summary>
    Private ReadOnly elementBoundsLookup As New Dictionary(Of Int32, Rectangle)
    ''' <summary>
    ''' Used for notes beside controls rather than for validation: restart messages and the
    ''' header-bar advice.
    ''' </summary>
    Private ReadOnly errorProvider As New ErrorProvider
    ''' <summary>
    ''' Shared text attached beside a control whenever a change there takes effect only after
    ''' restart.
    ''' </summary>
    Private ReadOnly restartMessage As String = Localisation.GetTranslation("Sys.msg.Rartte", "Requires a restart to take effect")

    ''' <summary>
    ''' parent is the scroll host; gotoControlClassId defaults to 0, which opens the page without a
    ''' target element.
    ''' </summary>
    Public Sub New(ByVal parent As Panel, Optional ByVal gotoControlClassId As Integer = 0)
        Me.parentPanel = parent
        Me.gotoControlClassId = gotoControlClassId

        ' Layout stays suspended across designer setup, text assignment and manual positioning
        ' until ResumeLayout further down.
        Me.SuspendLayout()

        InitializeComponent()

        Me.arrangePanelsButton.Text = Localisation.GetTranslation("Sys.mdg.ArranPan", "Arrange Panels")
        ' Reads the parameter, which holds the value just stored in the field: the button appears
        ' only when no target element was given.
        Me.arrangePanelsButton.Visible = gotoControlClassId <= 0
        Me.headerGeneral.Text = Localisation.GetTranslation("Sys.ctl.E05DC16", "  general  ")
        Me.headerLeftMain.Text = "  " & Localisation.GetTranslation("MBL.msg.lefmapa", "left main panel") & "  "
        Me.headerMainPanel.Text = Localisation.GetTranslation("Sys.ctl.C53635C7", "  main panel  ")
        Me.headerRightMain.Text = "  " & Localisation.GetTranslation("MBL.msg.righmapa", "right main panel") & "  "
        Me.defaultFontOverride.Text = Localisation.GetTranslation("Sys.ctl.E4687E1B", "custom font:")
        Me.navigatorShowPodcasts.Text = Localisation.GetTranslation("Sys.ctl.94C7ECB1", "podcasts")
        Me.navigatorShowAudioBooks.Text = Localisation.GetTranslation("Sys.ctl.EEB27990", "audiobooks")
        Me.navigatorShowVideo.Text = Localisation.GetTranslation("Sys.ctl.758400CD", "video")
        Me.navigatorShowRadio.Text = Localisation.GetTranslation("Sys.ctl.75D0A34D", "radio stations")
        Me.navigatorShowBookmarks.Text = Localisation.GetTranslation("Sys.ctl.5E12D253", "bookmarks")
        Me.navigatorShowInbox.Text = Localisation.GetTranslation("Sys.ctl.7698466E", "inbox")
        Me.navigatorShowHistory.Text = Localisation.GetTranslation("Sys.ctl.369D83BE", "play history")
        Me.navigatorShowPlaylists.Text = Localisation.GetTranslation("Sys.ctl.630AB6C9", "playlists")
        Me.navigatorShowServices.Text = Localisation.GetTranslation("Sys.ctl.869298AC", "services")
        Me.navigatorShowComputer.Text = Localisation.GetTranslation("Sys.ctl.EF8F4E9B", "computer")
        Me.mainPlayerShowVisualisation.Text = Localisation.GetTranslation("Sys.ctl.FF0803C", "show spectrum visualisation")
        Me.mainPlayerShowRatings.Text = Localisation.GetTranslation("Sys.ctl.BFD2DA1B", "show track rating")
        Me.mainPlayerShowLoveButton.Text = Localisation.GetTranslation("Sys.ctl.565D229", "show last.fm ""Love"" track button")
        Me.mainPlayerWaveBar.Text = Localisation.GetTranslation("CPL.ctl.58C591B2", "wave bar")
        Me.mainPlayerProgressBarAbove.Text = Localisation.GetTranslation("CPL.ctl.471AD116", "progress bar above play controls")
        Me.mainPlayerProgressBarMiddle.Text = Localisation.GetTranslation("MBL.msg.progmidd", "CPL.ctl.21E58D04", "progress bar in middle")
        Me.mainPlayerProgressBarBelow.Text = Localisation.GetTranslation("CPL.ctl.4799DA5A", "progress bar on bottom")
        Me.mainPlayerEnlargeProgressBar.Text = Localisation.GetTranslation("Sys.ctl.FE3F9D96", "enlarge progress bar height")
        Me.headerTopPanel.Text = "  " & Localisation.GetTranslation("MBL.msg.toppanel", "top panel") & "  "
        Me.headerBottomPanel.Text = "  " & Localisation.GetTranslation("MBL.msg.botpanel", "bottom panel") & "  "

        ' Elements with nothing to configure show this text in their input panel instead of
        ' options.
        Dim noSett As String = Localisation.GetTranslation("Main.menu.NoSett", "No Settings")

        Me.albumArtwork.Text = noSett
        Me.albumArtwork.Colors = CurrentTheme.Colors.InputPanel
        Me.artistPicture.Text = noSett
        Me.artistPicture.Colors = CurrentTheme.Colors.InputPanel
        Me.artistBio.Text = noSett
        Me.artistBio.Colors = CurrentTheme.Colors.InputPanel
        Me.volume.Text = noSett
        Me.volume.Colors = CurrentTheme.Colors.InputPanel
        Me.visualiser.Text = noSett
        Me.visualiser.Colors = CurrentTheme.Colors.InputPanel
        Me.nowPlayingBar.Text = noSett
        Me.nowPlayingBar.Colors = CurrentTheme.Colors.InputPanel
        Me.playlists.Text = noSett
        Me.playlists.Colors = CurrentTheme.Colors.InputPanel
        Me.playlistsLabel.Text = Localisation.GetTranslation("MBL.msg.playdirect", "playlist directory") & ":"
        Me.folderBrowser.Text = noSett
        Me.folderBrowser.Colors = CurrentTheme.Colors.InputPanel
        Me.folderBrowserLabel.Text = Localisation.GetTranslation("MBL.msg.folderbr", "folder browser") & ":"

        ' The customise buttons share the small font and one translated caption, copied from
        ' commandButtonsEdit.
        Me.arrangePanelsButton.Font = Fonts.Small
        Me.commandButtonsEdit.Font = Fonts.Small
        Me.commandButtonsEdit.Text = Localisation.GetTranslation("Sys.msg.CustLayout", "Customise Layout")
        Me.filesCustomiseView.Font = Fonts.Small
        Me.filesCustomiseView.Text = Me.commandButtonsEdit.Text
        Me.trackInfoCustomise.Font = Fonts.Small
        Me.trackInfoCustomise.Text = Me.commandButtonsEdit.Text
        Me.playingTracksCustomiseButton.Text = Me.commandButtonsEdit.Text
        Me.playingTracksCustomiseButton.Font = Fonts.Small

        Localisation.SetTranslatedValues("Sys", Me.Controls)
        Me.ScaleToFont()

        ' Icons never blink; they sit right of the font box but left of the two check boxes.
        Me.errorProvider.BlinkStyle = ErrorBlinkStyle.NeverBlink
        Me.errorProvider.ContainerControl = Me
        Me.errorProvider.SetIconAlignment(Me.defaultFontBox, ErrorIconAlignment.MiddleRight)
        Me.errorProvider.SetIconAlignment(Me.defaultScrollBarsNarrow, ErrorIconAlignment.MiddleLeft)
        Me.errorProvider.SetIconAlignment(Me.panelHeaderHideBar, ErrorIconAlignment.MiddleLeft)
        ' The override box reflects whether a default font is stored at all; Nothing means no
        ' custom font is in use.
        Me.defaultFontOverride.Checked = GuiSettings.DefaultFont IsNot Nothing
        ' Font picks from this box are reported through defaultFont_Selected, with MessageBoxFont
        ' passed as its base font.
        Me.defaultFontBox.Configure(New MethodInvoker(AddressOf defaultFont_Selected), Drawing.SystemFonts.MessageBoxFont, False)
        Me.defaultFontBox.Font = Settings.GuiSettings.DefaultFont
        AddHandler defaultScrollBarsNarrow.Click, AddressOf defaultScrollBarsNarrow_Click
        AddHandler panelHeaderHideBar.Click, AddressOf defaultHideTopHeaderBar_Click
        ' Item order is the index mapping used by InitialiseSettings and UpdateConfiguration: 0
        ' button, 1 inline in the caption bar, 2 below it.
        mainMenuDock.AddItems(New String() {Localisation.GetTranslation("MBL.menu.ShAsBut", "Show As Button"), _
                                            Localisation.GetTranslation("MBL.menu.ShInCap", "Show In Caption Bar"), _
                                            Localisation.GetTranslation("MBL.menu.ShBeCap", "Show below Caption Bar")})
        ' Index 0 docks tabs in the caption bar and 1 below it; tabsBarDock_SelectedIndexChanged
        ' and UpdateConfiguration rely on this order.
        tabsBarDock.AddItems(New String() {Localisation.GetTranslation("MBL.menu.ShInCap", "Show In Caption Bar"), _
                                           Localisation.GetTranslation("MBL.menu.ShBeCap", "Show below Caption Bar")})
        Me.tabsBarFontOverride.Text = Me.defaultFontOverride.Text

        ' Places the highlight font box so it overlaps the default box's bottom edge by one pixel,
        ' with its label 2 scaled pixels lower; tabsBarStyle is placed the same way under
        ' tabsBarDock.
        Me.tabsBarFontHighlight.Top = Me.tabsBarFontDefault.Bottom - 1
        Me.tabsBarFontActiveLabel.Top = Me.tabsBarFontHighlight.Top + Display.DpiScaledPx(2)
        Me.tabsBarFontDefault.Configure(New MethodInvoker(AddressOf tabsBarFont_Selected), Fonts.Default, False)
        Me.tabsBarFontHighlight.Configure(New MethodInvoker(AddressOf tabsBarFont_Selected), Fonts.Bold, False)

        Me.tabsBarStyle.Top = Me.tabsBarDock.Bottom - 1
        Me.tabsBarStyleLabel.Top = Me.tabsBarStyle.Top + Display.DpiScaledPx(2)
        ' Index 0 is the centered style and 1 the boxed one, matching TabStyleCentered in both
        ' directions.
        Me.tabsBarStyle.AddItems(New String() {Localisation.GetTranslation("Sys.msg.CenTabUT", "Centered/ UPPER TEXT"), _
                                           Localisation.GetTranslation("Sys.msg.BoxTabMT", "Boxed/ Mixed Text")})

        ' On high DPI displays these three controls are pushed down by 7 and 4 scaled pixels.
        If Display.IsHighDpi Then
            Me.commandButtonsLabel.Top += Display.DpiScaledPx(7)
            Me.commandButtonsEdit.Top += Display.DpiScaledPx(7)
            Me.panelHeaderHideBar.Top += Display.DpiScaledPx(4)
        End If

        Me.navigatorShowTabs.Text = Localisation.GetTranslation("Sys.ctl.763B1FDA", "show navigation tabs:")
        ' Index 0 is horizontal and 1 vertical, matching the AzJumpBar.Orientation mapping.
        Me.azJumpBarOrientation.AddItems(New String() {Localisation.GetTranslation("Main.menu.THorizont", "Horizontal"), _
                                                    Localisation.GetTranslation("Main.menu.TVertical", "Vertical")})
        ' Keeps the group-by button the same height as the grouping combo beside it.
        Me.libraryExplorerGroupByButton.Height = Me.libraryExplorerGrouping.Height

        ' Index 0 small, 1 medium, 2 large, 3 none. InitialiseSettings maps any other size to 0,
        ' and UpdateConfiguration maps any other index to small.
        Me.thumbBrowserCategory.AddItems(New String() {Localisation.GetTranslation("Main.menu.SmaPics", "Small Thumbnails"), _
                                                       Localisation.GetTranslation("Main.menu.MedPics", "Medium Thumbnails"), _
                                                       Localisation.GetTranslation("Main.menu.LargPics", "Large Thumbnails"), _
                                                       Localisation.GetTranslation("Main.menu.DoNoDi", "Dont Show Thumbnails")})
        Me.thumbBrowserHideInPlaylists.Text = Localisation.GetTranslation("Sys.ctl.BB7339F", "hide for playlists")
        Me.columnBrowserNotPlaylists.Text = Me.thumbBrowserHideInPlaylists.Text
        Me.columnBrowserShowTrackCount.Text = Me.libraryExplorerShowCount.Text
        ' Index 0 horizontal, 1 side by side, 2 stacked; neither mapping has a fallback for other
        ' values.
        Me.columnBrowserDock.AddItems(New String() {Localisation.GetTranslation("Main.menu.THorizont", "Horizontal"), _
                                                    Localisation.GetTranslation("Main.menu.TBVerticalS", "Vertical (Side-By-Side)"), _
                                                    Localisation.GetTranslation("Main.menu.TBVertical", "Vertical (Stacked)")})

        ' Right-aligns the grouping combo with the jump bar combo and fills the space left of its
        ' label. For example, a 200 px orientation combo and an 80 px label give 200 - 80 - 5 =
        ' 115 px at 96 dpi, placed so both right edges match.
        Me.libraryExplorerGrouping.Width = Me.azJumpBarOrientation.Width - Me.libraryExplorerGroupingLabel.Width - Display.DpiScaledPx(5)
        Me.libraryExplorerGrouping.Left = Me.azJumpBarOrientation.Right - Me.libraryExplorerGrouping.Width
        Me.playingTracksView.Width = Me.azJumpBarOrientation.Width - Me.playingTracksViewLabel.Width - Display.DpiScaledPx(5)
        Me.playingTracksView.Left = Me.azJumpBarOrientation.Right - Me.playingTracksView.Width
        ' 0 track details, 1 album and tracks, 2 track with thumbnail. The customise button is
        ' aligned with this combo and is enabled only for 1 and 2.
        Me.playingTracksView.AddItems(New String() {Localisation.GetTranslation("Main.menu.TrDe", "Track Details"), _
                                                    Localisation.GetTranslation("Main.menu.AlanTr", "Album and Tracks"), _
                                                    Localisation.GetTranslation("Main.menu.TrWithThu", "Track with Thumbnail")})
        Me.playingTracksCustomiseButton.Left = Me.playingTracksView.Left

        Me.lyricsCustomFontEnabled.Text = Me.defaultFontOverride.Text
        Me.lyricsCustomColour.Text = Localisation.GetTranslation("NPL.ctl.34F9AB00", "use custom colour for highlighted text")
        ' Lyrics font picks are reported through lyricsCustomFont_Selected, which turns the
        ' override box on.
        Me.lyricsCustomFont.Configure(New MethodInvoker(AddressOf lyricsCustomFont_Selected), Fonts.Default, False)

        Me.sideBarPlayerShowProgressBar.Text = Localisation.GetTranslation("NPL.ctl.62D94C8A", "show progress bar")
        Me.sideBarPlayerShowControls.Text = Localisation.GetTranslation("NPL.ctl.890F4120", "show all player controls")

        Me.waveBarSizeLabel.Text = Me.spectrumSizeLabel.Text
        ' The selected index is cast straight to SpectrumVisualiserType in both directions, so the
        ' item order must follow that enum's values.
        Me.spectrumType.AddItems(New String() {Localisation.GetTranslation("Main.menu.VisStand", "Low to High Frequencies"), _
                                               Localisation.GetTranslation("Main.menu.VisCenter", "Centered Frequency Range")})

        Me.mainPlayerFontOverride.Text = Me.defaultFontOverride.Text

        Me.statusBarShowFlipButtons.Text = Localisation.GetTranslation("MBL.menu.ShoButt", "Show Buttons (Open/ Close Sidebar Panels)")
        ' When the language allows lower case, this caption is lowered.
        If Localisation.AllowLowerCase Then
            Me.statusBarShowFlipButtons.Text = Me.statusBarShowFlipButtons.Text.ToLower
        End If

        ' Attached before InitialiseSettings, unlike the change handlers at the end of the
        ' constructor, so it is already in place when the initial view selection is set.
        AddHandler playingTracksView.SelectedIndexChanged, AddressOf playingTracksView_SelectedIndexChanged

        ' Values are loaded before the click and selection handlers at the end of the constructor
        ' are attached, so setting them does not run those handlers.
        InitialiseSettings()

        ' The general and header-bar titles get the same bold highlight that PerformElementLayout
        ' gives the per-panel headers.
        Me.headerGeneral.Font = Fonts.Bold
        Me.headerGeneral.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.headerHeaderBar.Font = Fonts.Bold
        Me.headerHeaderBar.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        Me.ResumeLayout()

        ' Sorts every control into a group by name prefix. Only the prefix is tested, so a
        ' companion control such as headerGeneralLine joins its header. The first matching prefix
        ' wins, so a new prefix that begins with an existing one must be tested before it.
        For Each c As Control In Me.Controls
            Dim levelClassId As Int32

            If c.Name.StartsWith("header", StringComparison.Ordinal) Then
                If c.Name.StartsWith("headerGeneral", StringComparison.Ordinal) Then
                    levelClassId = 1000
                ElseIf c.Name.StartsWith("headerHeaderBar", StringComparison.Ordinal) Then
                    levelClassId = 1001
                ElseIf c.Name.StartsWith("headerLeftSidebar", StringComparison.Ordinal) Then
                    levelClassId = 1002
                ElseIf c.Name.StartsWith("headerLeftMain", StringComparison.Ordinal) Then
                    levelClassId = 1003
                ElseIf c.Name.StartsWith("headerMainPanel", StringComparison.Ordinal) Then
                    levelClassId = 1004
                ElseIf c.Name.StartsWith("headerRightMain", StringComparison.Ordinal) Then
                    levelClassId = 1005
                ElseIf c.Name.StartsWith("headerRightSidebar", StringComparison.Ordinal) Then
                    levelClassId = 1006
                ElseIf c.Name.StartsWith("headerTopPanel", StringComparison.Ordinal) Then
                    levelClassId = 1007
                ElseIf c.Name.StartsWith("headerBottomPanel", StringComparison.Ordinal) Then
                    levelClassId = 1008
                End If
            ElseIf c.Name.StartsWith("default", StringComparison.Ordinal) Then
                ' The "default" and "panelHeader" controls both map to ControlClassId.Control and
                ' therefore form one group.
                levelClassId = ControlClassId.Control
            ElseIf c.Name.StartsWith("mainMenu", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.Menu
            ElseIf c.Name.StartsWith("tabsBar", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.NavigationHeaderBar
            ElseIf c.Name.StartsWith("commandButtons", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.CommandButtons
            ElseIf c.Name.StartsWith("panelHeader", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.Control
            ElseIf c.Name.StartsWith("mainPlayer", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.PlayerMain
            ElseIf c.Name.StartsWith("azJumpBar", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.AzJumpBar
            ElseIf c.Name.StartsWith("navigator", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.Navigator
            ElseIf c.Name.StartsWith("columnBrowser", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.ColumnBrowser
            ElseIf c.Name.StartsWith("files", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.MainContent
            ElseIf c.Name.StartsWith("thumbBrowser", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.ThumbnailBrowser
            ElseIf c.Name.StartsWith("libraryExplorer", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.LibraryExplorer
            ElseIf c.Name.StartsWith("nowPlayingBar", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.NowPlayingBar
            ElseIf c.Name.StartsWith("playingTracks", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.PlayingTracks
            ElseIf c.Name.StartsWith("trackInfo", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.TrackInformation
            ElseIf c.Name.StartsWith("lyrics", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.Lyrics
            ElseIf c.Name.StartsWith("playlists", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.PlaylistManager
            ElseIf c.Name.StartsWith("folderBrowser", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.FolderBrowser
            ElseIf c.Name.StartsWith("spectrum", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.SpectrumVisualiser
            ElseIf c.Name.StartsWith("volume", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.VolumeVisualiser
            ElseIf c.Name.StartsWith("visualiser", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.GraphicVisualiser
            ElseIf c.Name.StartsWith("waveBar", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.WaveBar
            ElseIf c.Name.StartsWith("albumArtwork", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.AlbumCoverPicture
            ElseIf c.Name.StartsWith("artistPicture", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.ArtistPicture
            ElseIf c.Name.StartsWith("artistBio", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.ArtistBiography
            ElseIf c.Name.StartsWith("sideBarPlayer", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.PlayerSideBar
            ElseIf c.Name.StartsWith("statusBar", StringComparison.Ordinal) Then
                levelClassId = ControlClassId.StatusBar
            ElseIf c.Name.Length = 0 Then
                Continue For
            End If

            Dim elements As List(Of Control)

            ' The first control seen for an id creates its list and later ones append, so list
            ' order follows Controls order.
            If Not Me.elementLookup.TryGetValue(levelClassId, elements) Then
                elements = New List(Of Control)
                Me.elementLookup.Add(levelClassId, elements)
            End If

            Dim cmb = TryCast(c, ComboBox)

            If cmb IsNot Nothing Then
                ' Every combo box on the page needs focus before the mouse wheel changes it.
                cmb.MouseWheelMustBeFocused = True
            End If

            elements.Add(c)
        Next

        ' Must run before the bounds loop below, which reads the positions this layout sets.
        PerformElementLayout()

        ' Each group's rectangle starts at the top-left of its last (highest) control, spans the
        ' full page width and ends at the bottom of its first control. For example, a last control
        ' at (30, 400) and a first control whose Bottom is 460 give (30, 400, Width, 60). Groups
        ' left out of the layout still get a rectangle from their unchanged positions.
        For Each s In Me.elementLookup
            Dim list = s.Value
            Dim rect As New Point(list(list.Count - 1).Left, list(list.Count - 1).Top)

            Me.elementBoundsLookup.Add(s.Key, New Rectangle(rect.X, rect.Y, Me.Width, list(0).Bottom - rect.Y))
        Next

        ' Sized to its text plus 20 scaled pixels and pinned to the right edge, 30 scaled pixels
        ' from the top.
        Dim arrangePanelsButtonWidth = TextRendering.MeasureText(Me.arrangePanelsButton.Text, Fonts.Small).Width + Display.DpiScaledPx(20)
        Me.arrangePanelsButton.Bounds = New Rectangle(Me.Width - arrangePanelsButtonWidth, Display.DpiScaledPx(30), arrangePanelsButtonWidth, Button.DefaultSmallHeight)
        Me.Controls.Add(Me.arrangePanelsButton)
        Me.arrangePanelsButton.Initialise()

        ' Attached last so that loading values above never runs them.
        AddHandler arrangePanelsButton.Click, AddressOf arrangePanelsButton_Click
        AddHandler defaultFontOverride.Click, AddressOf defaultFontCustom_Click
        AddHandler mainMenuDock.SelectedIndexChanged, AddressOf mainMenuDock_SelectedIndexChanged
        AddHandler tabsBarFontOverride.Click, AddressOf tabsBarFontOverride_Click
        AddHandler commandButtonsEdit.Click, AddressOf commandButtonsEdit_Click
        AddHandler tabsBarDock.SelectedIndexChanged, AddressOf tabsBarDock_SelectedIndexChanged
        AddHandler libraryExplorerGroupByButton.Click, AddressOf libraryExplorerGroupByButton_Click
        AddHandler filesCustomiseView.Click, AddressOf filesCustomiseView_Click
        AddHandler playingTracksCustomiseButton.Click, AddressOf playingTracksCustomiseButton_Click
        AddHandler trackInfoCustomise.Click, AddressOf trackInfoCustomise_Click
        AddHandler lyricsCustomColour.Click, AddressOf lyricsCustomColor_Click
        AddHandler lyricsCustomFontEnabled.Click, AddressOf lyricsCustomFontEnabled_Click
        AddHandler mainPlayerFontOverride.Click, AddressOf mainPlayerFontOverride_Click
    End Sub

    ''' <summary>
    ''' Copies stored settings into the controls. It is called from the constructor and again after
    ''' the layout editor closes with OK, so every step must tolerate being repeated.
    ''' </summary>
    Private Sub InitialiseSettings()
        Me.defaultScrollBarsNarrow.Checked = GuiSettings.NarrowScrollBars
        Me.defaultArtistPicturesCrop.Checked = GuiSettings.DrawCircularArtistPicture
        Me.panelHeaderHideBar.Checked = PanelConfiguration.MainForm.HideHeaderBar

        ' Button maps to 0 and Inline to 1; any other dock value selects 2.
        Select Case PanelConfiguration.MainForm.MenuBarDock
            Case MenuDock.Button
                Me.mainMenuDock.SelectedIndex = 0
            Case MenuDock.Inline
                Me.mainMenuDock.SelectedIndex = 1
            Case Else
                Me.mainMenuDock.SelectedIndex = 2
        End Select

        ' Reads the effective caption-bar state rather than the stored tab orientation that
        ' UpdateConfiguration writes.
        Me.tabsBarDock.SelectedIndex = If(PanelConfiguration.MainForm.EffectiveTabsInCaptionBar, 0, 1)
        ' The override is on when a default tab font is stored; the highlight font is loaded
        ' alongside it without its own check.
        Me.tabsBarFontOverride.Checked = PanelConfiguration.MainForm.Tabs.TextFontDefault IsNot Nothing
        Me.tabsBarFontDefault.Font = PanelConfiguration.MainForm.Tabs.TextFontDefault
        Me.tabsBarFontHighlight.Font = PanelConfiguration.MainForm.Tabs.TextFontHighlight
        Me.tabsBarStyle.SelectedIndex = If(PanelConfiguration.MainForm.Tabs.TabStyleCentered, 0, 1)

        Me.navigatorShowAudioBooks.Checked = PanelConfiguration.Navigator.ShowAudioBooks
        Me.navigatorShowVideo.Checked = PanelConfiguration.Navigator.ShowVideo
        Me.navigatorShowPodcasts.Checked = PanelConfiguration.Navigator.ShowPodcasts
        Me.navigatorShowRadio.Checked = PanelConfiguration.Navigator.ShowRadio
        Me.navigatorShowBookmarks.Checked = PanelConfiguration.Navigator.ShowBookmarks
        Me.navigatorShowInbox.Checked = PanelConfiguration.Navigator.ShowInbox
        Me.navigatorShowHistory.Checked = PanelConfiguration.Navigator.ShowHistory
        Me.navigatorShowNowPlaying.Checked = PanelConfiguration.Navigator.ShowNowPlaying
        Me.navigatorShowMusicExplorer.Checked = PanelConfiguration.Navigator.ShowMusicExplorer
        Me.navigatorShowPlaylists.Checked = PanelConfiguration.Navigator.ShowPlaylistsTab
        Me.navigatorShowAutoDj.Checked = PanelConfiguration.Navigator.ShowAutoDj
        Me.navigatorShowPlaylistManager.Checked = PanelConfiguration.Navigator.ShowPlaylistManager
        Me.navigatorShowServices.Checked = PanelConfiguration.Navigator.ShowServicesTab
        Me.navigatorShowComputer.Checked = PanelConfiguration.Navigator.ShowComputerTab

        ' Only Horizontal maps to 0; every other orientation selects 1.
        Me.azJumpBarOrientation.SelectedIndex = If(PanelConfiguration.AzJumpBar.Orientation = Windows.Forms.Orientation.Horizontal, 0, 1)
        ' Rebuilds the grouping combo so its items and selection follow the current
        ' AvailableGroupings and PrimaryGrouping.
        SetLibraryExplorerGroupings()
        Me.libraryExplorerShowCount.Checked = PanelConfiguration.LibraryExplorer.ShowCount

        ' Unknown sizes select 0, the small thumbnail item.
        Select Case PanelConfiguration.ThumbBrowser.PictureSize
            Case PictureSize.None
                Me.thumbBrowserCategory.SelectedIndex = 3
            Case PictureSize.Medium
                Me.thumbBrowserCategory.SelectedIndex = 1
            Case PictureSize.Large
                Me.thumbBrowserCategory.SelectedIndex = 2
            Case Else
                Me.thumbBrowserCategory.SelectedIndex = 0
        End Select

        Me.thumbBrowserHideInPlaylists.Checked = PanelConfiguration.ThumbBrowser.HideInPlaylists

        ' No Case Else: an orientation outside these three leaves the current selection as it was.
        Select Case PanelConfiguration.ColumnBrowser.Orientation
            Case ColumnBrowserOrientation.Horizontal
                Me.columnBrowserDock.SelectedIndex = 0
            Case ColumnBrowserOrientation.VerticalSideBySide
                Me.columnBrowserDock.SelectedIndex = 1
            Case ColumnBrowserOrientation.VerticalStacked
                Me.columnBrowserDock.SelectedIndex = 2
        End Select

        Me.columnBrowserShowTrackCount.Checked = PanelConfiguration.ColumnBrowser.ShowCount
        Me.columnBrowserNotPlaylists.Checked = PanelConfiguration.ColumnBrowser.HideInPlaylists

        ' Any list type other than the two listed selects track details.
        Select Case PanelConfiguration.PlayingTracks.ListType
            Case MediaListType.SmallAlbumAndTracks
                Me.playingTracksView.SelectedIndex = 1
            Case MediaListType.Thumbnail
                Me.playingTracksView.SelectedIndex = 2
            Case Else
                Me.playingTracksView.SelectedIndex = 0
        End Select

        Me.lyricsCustomFontEnabled.Checked = PanelConfiguration.LyricsPanel.DefaultFont IsNot Nothing
        Me.lyricsCustomFont.Font = PanelConfiguration.LyricsPanel.DefaultFont
        ' Alpha 0, as in Color.Empty, means no custom colour, and the check box caption then takes
        ' the theme's input foreground instead.
        Me.lyricsCustomColour.Checked = PanelConfiguration.LyricsPanel.CustomColor.A > 0
        Me.lyricsCustomColour.Colors.Default.ForeColor = If(PanelConfiguration.LyricsPanel.CustomColor.A = 0, CurrentTheme.Colors.InputPanel.Default.ForeColor, PanelConfiguration.LyricsPanel.CustomColor)

        ' The enum value is used directly as the index, matching the item order added in the
        ' constructor.
        Me.spectrumType.SelectedIndex = CInt(PanelConfiguration.SpectrumVisualiserPanel.SpectrumType)
        ' Heights appear as bare numbers; UpdateConfiguration accepts them with or without the px
        ' suffix.
        Me.spectrumSize.Text = PanelConfiguration.SpectrumVisualiserPanel.PanelHeight.ToString
        Me.waveBarSize.Text = PanelConfiguration.WaveBarPanel.PanelHeight.ToString

        Me.sideBarPlayerShowText.Checked = PanelConfiguration.SideBarPlayer.ShowTrackText
        Me.sideBarPlayerShowDuration.Checked = PanelConfiguration.SideBarPlayer.ShowPlayDuration
        ' The stored flag is inverted: the box shows the bar when HideProgressBar is false.
        Me.sideBarPlayerShowProgressBar.Checked = Not PanelConfiguration.SideBarPlayer.HideProgressBar
        Me.sideBarPlayerShowControls.Checked = PanelConfiguration.SideBarPlayer.ShowAllControls

        Me.mainPlayerFontOverride.Checked = PanelConfiguration.MainPlayer.TrackTextFont IsNot Nothing

        ' Configured here rather than in the constructor, so every reload also reapplies the
        ' callback and the BigBold base font.
        Me.mainPlayerFont.Configure(New MethodInvoker(AddressOf mainPlayerFont_Selected), Fonts.BigBold, False)
        Me.mainPlayerFont.Font = PanelConfiguration.MainPlayer.TrackTextFont

        Me.mainPlayerShowVisualisation.Checked = PanelConfiguration.MainPlayer.ShowVisualiser
        Me.mainPlayerShowAlbumCover.Checked = PanelConfiguration.MainPlayer.ShowAlbumCover
        Me.mainPlayerShowLoveButton.Checked = PanelConfiguration.MainPlayer.ShowLoveRating
        Me.mainPlayerShowRatings.Checked = PanelConfiguration.MainPlayer.ShowRating

        ' At most one progress option is checked. If ProgressType matches none of the four, all
        ' stay unchecked and UpdateConfiguration later saves SlimMiddle.
        Me.mainPlayerProgressBarAbove.Checked = PanelConfiguration.MainPlayer.ProgressType = ProgressBarType.SlimAbove
        Me.mainPlayerProgressBarMiddle.Checked = PanelConfiguration.MainPlayer.ProgressType = ProgressBarType.SlimMiddle
        Me.mainPlayerProgressBarBelow.Checked = PanelConfiguration.MainPlayer.ProgressType = ProgressBarType.SlimBelow
        Me.mainPlayerWaveBar.Checked = PanelConfiguration.MainPlayer.ProgressType = ProgressBarType.WaveBar

        ' With a fixed player panel height, the box is disabled and keeps whatever state it had
        ' instead of loading the stored value.
        If CurrentTheme.PlayerFixedPanelHeight > 0 Then
            Me.mainPlayerEnlargeProgressBar.Enabled = False
        Else
            Me.mainPlayerEnlargeProgressBar.Checked = PanelConfiguration.MainPlayer.EnlargeProgressBar
        End If

        Me.statusBarShowFlipButtons.Checked = PanelConfiguration.StatusBar.ShowPanelFlipButtons
        Me.statusBarShowStats.Checked = PanelConfiguration.StatusBar.ShowSummaryStatistics

        ' Removing before adding keeps one subscription per option however many times this method
        ' runs. Without it, each reload would add another handler and repeat the message on every
        ' click.
        RemoveHandler mainPlayerWaveBar.Click, AddressOf mainPlayerProgressBar_Click
        RemoveHandler mainPlayerProgressBarAbove.Click, AddressOf mainPlayerProgressBar_Click
        RemoveHandler mainPlayerProgressBarMiddle.Click, AddressOf mainPlayerProgressBar_Click
        RemoveHandler mainPlayerProgressBarBelow.Click, AddressOf mainPlayerProgressBar_Click
        AddHandler mainPlayerWaveBar.Click, AddressOf mainPlayerProgressBar_Click
        AddHandler mainPlayerProgressBarAbove.Click, AddressOf mainPlayerProgressBar_Click
        AddHandler mainPlayerProgressBarMiddle.Click, AddressOf mainPlayerProgressBar_Click
        AddHandler mainPlayerProgressBarBelow.Click, AddressOf mainPlayerProgressBar_Click
    End Sub

    ''' <summary>
    ''' Writes every control back to GuiSettings and PanelConfiguration; the index mappings here
    ''' must stay the inverse of those in InitialiseSettings.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration()
        ' An unchecked override clears the stored font so no custom font applies.
        If Not Me.defaultFontOverride.Checked Then
            Settings.GuiSettings.DefaultFont = Nothing
        Else
            Settings.GuiSettings.DefaultFont = Me.defaultFontBox.Font
        End If
        PanelConfiguration.MainForm.HideHeaderBar = Me.panelHeaderHideBar.Checked
        Settings.GuiSettings.NarrowScrollBars = Me.defaultScrollBarsNarrow.Checked
        Settings.GuiSettings.DrawCircularArtistPicture = Me.defaultArtistPicturesCrop.Checked
        Select Case Me.mainMenuDock.SelectedIndex
            Case 0
                PanelConfiguration.MainForm.MenuBarDock = MenuDock.Button
            Case 1
                PanelConfiguration.MainForm.MenuBarDock = MenuDock.Inline
            Case Else
                PanelConfiguration.MainForm.MenuBarDock = MenuDock.Below
        End Select
        PanelConfiguration.MainForm.Tabs.Orientation = If(Me.tabsBarDock.SelectedIndex = 0, TabOrientation.HorizontalCaptionBar, TabOrientation.HorizontalInline)
        ' Caption-bar tabs cannot coexist with an inline menu, so that pair is saved with the menu
        ' as a button; a menu below the caption bar is kept. The change handlers only warn about
        ' this.
        If PanelConfiguration.MainForm.Tabs.Orientation = TabOrientation.HorizontalCaptionBar AndAlso PanelConfiguration.MainForm.MenuBarDock = MenuDock.Inline Then
            PanelConfiguration.MainForm.MenuBarDock = MenuDock.Button
        End If
        ' Both tab fonts are cleared or saved together, from one override box.
        If Not Me.tabsBarFontOverride.Checked Then
            PanelConfiguration.MainForm.Tabs.TextFontDefault = Nothing
            PanelConfiguration.MainForm.Tabs.TextFontHighlight = Nothing
        Else
            PanelConfiguration.MainForm.Tabs.TextFontDefault = Me.tabsBarFontDefault.Font
            PanelConfiguration.MainForm.Tabs.TextFontHighlight = Me.tabsBarFontHighlight.Font
        End If
        PanelConfiguration.MainForm.Tabs.TabStyleCentered = Me.tabsBarStyle.SelectedIndex = 0

        PanelConfiguration.Navigator.ShowAudioBooks = Me.navigatorShowAudioBooks.Checked
        PanelConfiguration.Navigator.ShowVideo = Me.navigatorShowVideo.Checked
        PanelConfiguration.Navigator.ShowPodcasts = Me.navigatorShowPodcasts.Checked
        PanelConfiguration.Navigator.ShowRadio = Me.navigatorShowRadio.Checked
        PanelConfiguration.Navigator.ShowBookmarks = Me.navigatorShowBookmarks.Checked
        PanelConfiguration.Navigator.ShowInbox = Me.navigatorShowInbox.Checked
        PanelConfiguration.Navigator.ShowHistory = Me.navigatorShowHistory.Checked
        PanelConfiguration.Navigator.ShowNowPlaying = Me.navigatorShowNowPlaying.Checked
        PanelConfiguration.Navigator.ShowMusicExplorer = Me.navigatorShowMusicExplorer.Checked
        PanelConfiguration.Navigator.ShowPlaylistsTab = Me.navigatorShowPlaylists.Checked
        PanelConfiguration.Navigator.ShowAutoDj = Me.navigatorShowAutoDj.Checked
        PanelConfiguration.Navigator.ShowPlaylistManager = Me.navigatorShowPlaylistManager.Checked
        PanelConfiguration.Navigator.ShowServicesTab = Me.navigatorShowServices.Checked
        PanelConfiguration.Navigator.ShowComputerTab = Me.navigatorShowComputer.Checked

        PanelConfiguration.AzJumpBar.Orientation = If(Me.azJumpBarOrientation.SelectedIndex = 0, Windows.Forms.Orientation.Horizontal, Windows.Forms.Orientation.Vertical)
        ' Item 0 is the Folders entry and maps to FilePath. Other items are offset by one into
        ' AvailableGroupings, so item 2 saves AvailableGroupings(1).
        If Me.libraryExplorerGrouping.SelectedIndex = 0 Then
            PanelConfiguration.LibraryExplorer.PrimaryGrouping = TagCode.FilePath
        Else
            PanelConfiguration.LibraryExplorer.PrimaryGrouping = PanelConfiguration.LibraryExplorer.AvailableGroupings(Me.libraryExplorerGrouping.SelectedIndex - 1)
        End If
        PanelConfiguration.LibraryExplorer.ShowCount = Me.libraryExplorerShowCount.Checked
        Select Case Me.thumbBrowserCategory.SelectedIndex
            Case 1
                PanelConfiguration.ThumbBrowser.PictureSize = PictureSize.Medium
            Case 2
                PanelConfiguration.ThumbBrowser.PictureSize = PictureSize.Large
            Case 3
                PanelConfiguration.ThumbBrowser.PictureSize = PictureSize.None
            Case Else
                PanelConfiguration.ThumbBrowser.PictureSize = PictureSize.Small
        End Select
        PanelConfiguration.ThumbBrowser.HideInPlaylists = Me.thumbBrowserHideInPlaylists.Checked
        ' An index outside 0 to 2 leaves the stored orientation unchanged.
        Select Case Me.columnBrowserDock.SelectedIndex
            Case 0
                PanelConfiguration.ColumnBrowser.Orientation = ColumnBrowserOrientation.Horizontal
            Case 1
                PanelConfiguration.ColumnBrowser.Orientation = ColumnBrowserOrientation.VerticalSideBySide
            Case 2
                PanelConfiguration.ColumnBrowser.Orientation = ColumnBrowserOrientation.VerticalStacked
        End Select
        PanelConfiguration.ColumnBrowser.ShowCount = Me.columnBrowserShowTrackCount.Checked
        PanelConfiguration.ColumnBrowser.HideInPlaylists = Me.columnBrowserNotPlaylists.Checked

        Select Case Me.playingTracksView.SelectedIndex
            Case 1
                PanelConfiguration.PlayingTracks.ListType = MediaListType.SmallAlbumAndTracks
            Case 2
                PanelConfiguration.PlayingTracks.ListType = MediaListType.Thumbnail
            Case Else
                PanelConfiguration.PlayingTracks.ListType = MediaListType.TrackDetail
        End Select

        ' The bold lyrics font is derived from the chosen default font and is cleared along with
        ' it.
        If Not Me.lyricsCustomFontEnabled.Checked Then
            PanelConfiguration.LyricsPanel.DefaultFont = Nothing
            PanelConfiguration.LyricsPanel.BoldFont = Nothing
        Else
            PanelConfiguration.LyricsPanel.DefaultFont = Me.lyricsCustomFont.Font
            PanelConfiguration.LyricsPanel.BoldFont = New Drawing.Font(PanelConfiguration.LyricsPanel.DefaultFont, FontStyle.Bold)
        End If
        If Not Me.lyricsCustomColour.Checked Then
            PanelConfiguration.LyricsPanel.CustomColor = System.Drawing.Color.Empty
        Else
            PanelConfiguration.LyricsPanel.CustomColor = Me.lyricsCustomColour.Colors.Default.ForeColor
        End If

        ' Each height is saved only if the text, with the px suffix removed, parses as an unsigned
        ' 16-bit number below the DPI-scaled 300 px limit. For example, "120px" becomes 120 and is
        ' saved when the limit exceeds it, while "abc", "-5" or a value at the limit keeps the old
        ' height.
        Dim newHeight As UInt16
        If UInt16.TryParse(Me.waveBarSize.Text.Replace(pxText, ""), newHeight) AndAlso newHeight < Display.GetDpiScaledHeight(300) Then
            PanelConfiguration.WaveBarPanel.PanelHeight = newHeight
        End If
        PanelConfiguration.SpectrumVisualiserPanel.SpectrumType = CType(Me.spectrumType.SelectedIndex, SpectrumVisualiserType)
        ' newHeight is reused here; TryParse overwrites it, so the wave bar value does not carry
        ' into the spectrum check.
        If UInt16.TryParse(Me.spectrumSize.Text.Replace(pxText, ""), newHeight) AndAlso newHeight < Display.GetDpiScaledHeight(300) Then
            PanelConfiguration.SpectrumVisualiserPanel.PanelHeight = newHeight
        End If

        PanelConfiguration.SideBarPlayer.ShowTrackText = Me.sideBarPlayerShowText.Checked
        PanelConfiguration.SideBarPlayer.ShowPlayDuration = Me.sideBarPlayerShowDuration.Checked
        PanelConfiguration.SideBarPlayer.HideProgressBar = Not Me.sideBarPlayerShowProgressBar.Checked
        PanelConfiguration.SideBarPlayer.ShowAllControls = Me.sideBarPlayerShowControls.Checked

        If Not Me.mainPlayerFontOverride.Checked Then
            PanelConfiguration.MainPlayer.TrackTextFont = Nothing
        Else
            PanelConfiguration.MainPlayer.TrackTextFont = Me.mainPlayerFont.Font
        End If

        PanelConfiguration.MainPlayer.ShowVisualiser = Me.mainPlayerShowVisualisation.Checked
        PanelConfiguration.MainPlayer.ShowAlbumCover = Me.mainPlayerShowAlbumCover.Checked
        PanelConfiguration.MainPlayer.ShowLoveRating = Me.mainPlayerShowLoveButton.Checked
        PanelConfiguration.MainPlayer.ShowRating = Me.mainPlayerShowRatings.Checked

        ' The checked options are tested in the order above, wave bar, below; when none of these
        ' is checked, the middle bar is saved.
        Select Case True
            Case Me.mainPlayerProgressBarAbove.Checked
                PanelConfiguration.MainPlayer.ProgressType = ProgressBarType.SlimAbove
            Case Me.mainPlayerWaveBar.Checked
                PanelConfiguration.MainPlayer.ProgressType = ProgressBarType.WaveBar
            Case Me.mainPlayerProgressBarBelow.Checked
                PanelConfiguration.MainPlayer.ProgressType = ProgressBarType.SlimBelow
            Case Else
                PanelConfiguration.MainPlayer.ProgressType = ProgressBarType.SlimMiddle
        End Select

        ' Saved even when the box was disabled for a fixed-height theme.
        PanelConfiguration.MainPlayer.EnlargeProgressBar = Me.mainPlayerEnlargeProgressBar.Checked
        PanelConfiguration.StatusBar.ShowPanelFlipButtons = Me.statusBarShowFlipButtons.Checked
        PanelConfiguration.StatusBar.ShowSummaryStatistics = Me.statusBarShowStats.Checked
    End Sub

    ''' <summary>
    ''' Top edge of the target element's group, for the host to scroll to. Returns 0 when no target
    ''' was given or no group exists for that id.
    ''' </summary>
    Public ReadOnly Property VerticalScrollPosition As Integer
        Get
            If Me.gotoControlClassId <= 0 Then
                Return 0
            End If

            Dim rect As Rectangle

            If Not Me.elementBoundsLookup.TryGetValue(Me.gotoControlClassId, rect) Then
                Return 0
            End If

            Return rect.Top
        End Get
    End Property

    ''' <summary>
    ''' Stacks control groups into one column: first the fixed general and header-bar controls, then
    ''' each application panel's header followed by the groups for its elements in configured order.
    ''' Positions are shifted relative to where controls currently are, so a second run after the
    ''' layout editor still lines up. The controls collection is then replaced by exactly the
    ''' controls placed here.
    ''' </summary>
    Private Sub PerformElementLayout()
        ' panelId, bottomText, layoutControls and tabIndexCount are shared with processPanel
        ' through the closure. panelId must be set before each Invoke, and bottomText carries the
        ' running bottom edge from one panel to the next.
        Dim panelId As ApplicationPanelId
        Dim bottomText As Int32
        Dim layoutControls As New List(Of Control)
        ' Tab indices for element controls start at 101 and keep rising across every panel.
        Dim tabIndexCount As Int32 = 100

        ' Lays out the panel named by the current panelId, appending its header and element groups
        ' to layoutControls and advancing bottomText.
        Dim processPanel As MethodInvoker =
            Sub()
                ' With a target element and pending changes for this panel, the pending
                ' arrangement is shown; otherwise the saved one is used.
                Dim elements = If(Me.gotoControlClassId > 0 AndAlso
                              Settings.LayoutConfiguration.PendingElements(CInt(panelId)) IsNot Nothing,
                              Settings.LayoutConfiguration.PendingElements(CInt(panelId)),
                              Settings.LayoutConfiguration.Elements(CInt(panelId)))
                Dim panelHeader As Int32

                ' A panel with no elements adds nothing, not even its header, though its pending
                ' entry is still cleared.
                If elements.Length <= 0 Then
                    Settings.LayoutConfiguration.PendingElements(CInt(panelId)) = Nothing

                    Return
                End If

                ' 8 scaled pixels separate consecutive panels.
                bottomText += Display.DpiScaledPx(8)

                ' Maps each panel to the header id assigned by the constructor's name loop.
                Select Case panelId
                    Case ApplicationPanelId.TopPanel
                        panelHeader = 1007
                    Case ApplicationPanelId.BottomPanel
                        panelHeader = 1008
                    Case ApplicationPanelId.LeftSidebar
                        panelHeader = 1002
                    Case ApplicationPanelId.LeftMainPanel
                        panelHeader = 1003
                    Case ApplicationPanelId.MainPanel
                        panelHeader = 1004
                    Case ApplicationPanelId.RightMainPanel
                        panelHeader = 1005
                    Case ApplicationPanelId.RightSidebar
                        panelHeader = 1006
                End Select

                ' In the header group, index 0 must be the title label and index 1 its line, which
                ' is placed 10 scaled pixels lower.
                Dim panelElements = Me.elementLookup(panelHeader)

                Dim lbl = DirectCast(panelElements(0), Label)

                lbl.Font = Fonts.Bold
                lbl.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
                lbl.Top = bottomText
                panelElements(1).Top = bottomText + Display.DpiScaledPx(10)
                layoutControls.AddRange(panelElements)

                ' Elements start 2 scaled pixels below the header title.
                bottomText = panelElements(0).Bottom + Display.DpiScaledPx(2)

                For i = 0 To elements.Length - 1
                    Dim list As List(Of Control)

                    ' 6 scaled pixels precede every element, even one whose class id has no
                    ' controls and is skipped.
                    bottomText += Display.DpiScaledPx(6)

                    If Me.elementLookup.TryGetValue(CInt(elements(i).ClassId), list) Then
                        ' For a skin that neither uses the standard player layout nor offers its
                        ' own wave bar, the four progress bar options are hidden and the enlarge
                        ' box moves up into the wave bar's slot.
                        If elements(i).ClassId = ControlClassId.PlayerMain AndAlso
                                Not CurrentTheme.IsStandardPlayerLayout AndAlso Not CurrentTheme.IsCustomSkinWaveBarAvailable Then
                            Me.mainPlayerEnlargeProgressBar.Top = Me.mainPlayerWaveBar.Top

                            Me.mainPlayerWaveBar.Visible = False
                            Me.mainPlayerProgressBarAbove.Visible = False
                            Me.mainPlayerProgressBarMiddle.Visible = False
                            Me.mainPlayerProgressBarBelow.Visible = False
                        End If

                        ' Offset that brings the group's highest control, the last in the list, to
                        ' the running bottom edge. For example, a group whose top control sits at
                        ' 900 with bottomText 340 moves every control up by 560.
                        Dim panelHeightAdjustment = list(list.Count - 1).Top - bottomText

                        ' Walking backwards gives the highest control the lowest tab index.
                        For k = list.Count - 1 To 0 Step -1
                            list(k).Top -= panelHeightAdjustment

                            tabIndexCount += 1
                            list(k).TabIndex = tabIndexCount
                        Next

                        layoutControls.AddRange(list)
                        ' The first control is the group's lowest, so its bottom becomes the next
                        ' starting point.
                        bottomText = list(0).Bottom
                    End If
                Next

                ' Pending elements are consumed once shown, so later layouts use the saved
                ' arrangement.
                Settings.LayoutConfiguration.PendingElements(CInt(panelId)) = Nothing
            End Sub

        ' These controls keep their designer and constructor positions and are never moved here;
        ' only their inclusion in the rebuilt collection matters.
        layoutControls.AddRange(New Control() {Me.headerGeneral, Me.headerGeneralLine, Me.defaultFontBox, Me.defaultFontOverride, Me.defaultFontPrompt,
                                               Me.defaultScrollBarsNarrow, Me.defaultScrollBarsLabel, Me.defaultArtistPicturesCrop, Me.defaultArtistPicturesLabel,
                                               Me.headerHeaderBar, Me.headerHeaderBarLine, Me.mainMenuDock, Me.mainMenuDockLabel,
                                               Me.tabsBarStyle, Me.tabsBarStyleLabel, Me.tabsBarFontHighlight, Me.tabsBarFontActiveLabel,
                                               Me.tabsBarFontDefault, Me.tabsBarFontInactiveLabel, Me.tabsBarFontOverride, Me.tabsBarDock, Me.tabsBarDockLabel,
                                               Me.commandButtonsEdit, Me.commandButtonsLabel, Me.panelHeaderHideBar})
        ' Panels start 2 scaled pixels above the bottom of the last fixed control, before the 8 px
        ' panel gap is added.
        bottomText = Me.panelHeaderHideBar.Bottom - Display.DpiScaledPx(2)

        ' Panels are stacked in this fixed order: top, left sidebar, left main, main, right main,
        ' right sidebar, bottom.
        panelId = ApplicationPanelId.TopPanel
        processPanel.Invoke()

        panelId = ApplicationPanelId.LeftSidebar
        processPanel.Invoke()

        panelId = ApplicationPanelId.LeftMainPanel
        processPanel.Invoke()

        panelId = ApplicationPanelId.MainPanel
        processPanel.Invoke()

        panelId = ApplicationPanelId.RightMainPanel
        processPanel.Invoke()

        panelId = ApplicationPanelId.RightSidebar
        processPanel.Invoke()

        panelId = ApplicationPanelId.BottomPanel
        processPanel.Invoke()

        ' Anything not collected above, such as groups for elements absent from every panel,
        ' leaves the page. The arrange button is added back first.
        Me.Controls.Clear()
        Me.Controls.Add(Me.arrangePanelsButton)
        Me.Controls.AddRange(layoutControls.ToArray)

        ' Page height follows the last placed control plus 10 scaled pixels of margin; the arrange
        ' handler copies it to the parent's scroll height.
        Me.Height = bottomText + Display.DpiScaledPx(10)
    End Sub

    ''' <summary>
    ''' Draws a bar beside the target element's group when the page was opened for one.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        Dim dropBounds As Rectangle

        If Me.gotoControlClassId > 0 AndAlso Me.elementBoundsLookup.TryGetValue(Me.gotoControlClassId, dropBounds) Then
            Dim colorDropIndicator As Drawing.Color

            ' An empty theme colour falls back to a midpoint between an input-panel theme shade
            ' and red.
            If Not CurrentTheme.Colors.Controls.PanelArrangementDropAreaIndicator.IsEmpty Then
                colorDropIndicator = CurrentTheme.Colors.Controls.PanelArrangementDropAreaIndicator
            Else
                colorDropIndicator = ColorElement.GetMidColor(CurrentTheme.Colors.InputPanel.Default.Item(0.5), Drawing.Color.Red, 0.5)
            End If

            Using brush As New SolidBrush(colorDropIndicator)
                ' The bar is 5 scaled pixels wide, 24 scaled pixels left of the group's left edge,
                ' and as tall as the group.
                e.Graphics.FillRectangle(brush, New Rectangle(dropBounds.X - Display.DpiScaledPx(24), dropBounds.Y, Display.DpiScaledPx(5), dropBounds.Height))
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Only raises RestartNeeded; the host decides what to show.
    ''' </summary>
    Private Sub SetRestartButton()
        RaiseEvent RestartNeeded()
    End Sub

    ''' <summary>
    ''' Rebuilds the grouping combo as Folders followed by the display title of each available
    ''' grouping, and selects the primary grouping's position plus one. For example, groupings
    ''' Artist, Album with primary Album select 2, and a primary not in the list, such as FilePath,
    ''' selects 0, the Folders item.
    ''' </summary>
    Private Sub SetLibraryExplorerGroupings()
        Me.libraryExplorerGrouping.Clear()

        Dim index As Int32 = 0

        Me.libraryExplorerGrouping.AddItem(Localisation.GetTranslation("Main.msg.Folders", "Folders"))

        ' Sized to the grouping count and filled in the same pass that searches for the primary
        ' grouping; a repeated entry selects its last position.
        Dim list(PanelConfiguration.LibraryExplorer.AvailableGroupings.Count - 1) As String

        For i = 0 To PanelConfiguration.LibraryExplorer.AvailableGroupings.Count - 1
            If PanelConfiguration.LibraryExplorer.AvailableGroupings(i) = PanelConfiguration.LibraryExplorer.PrimaryGrouping Then
                index = i + 1
            End If

            list(i) = Fields.GetDisplayTitle(PanelConfiguration.LibraryExplorer.AvailableGroupings(i))
        Next

        Me.libraryExplorerGrouping.AddItems(list)
        Me.libraryExplorerGrouping.SelectedIndex = index
    End Sub

    ''' <summary>
    ''' Opens the panel layout editor. Only on OK are the settings reloaded, the element groups
    ''' restacked and the parent's scroll height updated to the new page height; reloading replaces
    ''' control values with the stored ones.
    ''' </summary>
    Private Sub arrangePanelsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If MusicBeeMain.OpenPanelLayoutEditor(Me.FindForm) <> Windows.Forms.DialogResult.OK Then
            Return
        End If

        Me.InitialiseSettings()
        Me.PerformElementLayout()
        Me.Controls.Add(Me.arrangePanelsButton)
        Me.parentPanel.AutoScrollHeight = Me.Height
    End Sub

    ''' <summary>
    ''' Turning the override on hands over to the font box's SetFont, and a chosen font comes back
    ''' through defaultFont_Selected. Turning it off clears the font at once and flags a restart.
    ''' </summary>
    Private Sub defaultFontCustom_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.defaultFontOverride.Checked Then
            Me.defaultFontBox.SetFont()
        Else
            Me.IsDirty = True
            Me.defaultFontBox.Font = Nothing
            Me.SetRestartButton()

            Me.errorProvider.SetError(Me.defaultFontBox, Me.restartMessage)
        End If
    End Sub

    ''' <summary>
    ''' Callback given to defaultFontBox.Configure: a picked font marks the page dirty, flags a
    ''' restart and makes sure the override box is on.
    ''' </summary>
    Private Sub defaultFont_Selected()
        Me.IsDirty = True

        Me.errorProvider.SetError(Me.defaultFontBox, Me.restartMessage)
        Me.SetRestartButton()
        Me.defaultFontOverride.Checked = True
    End Sub

    ''' <summary>
    ''' Choosing inline while tabs are in the caption bar only warns, and UpdateConfiguration later
    ''' saves the menu as a button. Otherwise, with native window borders, any change needs a
    ''' restart.
    ''' </summary>
    Private Sub mainMenuDock_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.IsDirty = True

        If Me.tabsBarDock.SelectedIndex = 0 AndAlso Me.mainMenuDock.SelectedIndex = 1 Then
            ConfirmationDialog.ShowError(Localisation.GetTranslation("Sys.msg.Wtaditcbtm", "When tabs are docked in the caption bar, the menu can only be displayed as a button"))

        ElseIf Settings.GuiSettings.UseNativeWindowBorders Then
            Me.SetRestartButton()

            Me.errorProvider.SetError(Me.mainMenuDock, Me.restartMessage)
        End If
    End Sub

    ''' <summary>
    ''' Uses the error provider as an advisory: checking the box shows the note and unchecking
    ''' removes it.
    ''' </summary>
    Private Sub defaultHideTopHeaderBar_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.panelHeaderHideBar.Checked Then
            Me.errorProvider.SetError(Me.panelHeaderHideBar, Nothing)
        Else
            Me.errorProvider.SetError(Me.panelHeaderHideBar,
                                      Localisation.GetTranslation("Sys.msg.Tssbulbfd", "This setting should only be used when your layout has been finalised and when enabled will make changing panel configuration more difficult.") &
                                      Environment.NewLine & Environment.NewLine &
                                      Localisation.GetTranslation("Sys.msg.Tssbulbfd2", "You can use a hotkey for ""View: Toggle Show Header Bar"" to show and hide the header."))
        End If
    End Sub

    ''' <summary>
    ''' Narrow bars cannot combine with native themed scroll bars, so the box is reset and nothing
    ''' is marked dirty. Otherwise the change is marked and flagged for restart.
    ''' </summary>
    Private Sub defaultScrollBarsNarrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        If CurrentTheme.Settings.UseNativeScrollBars Then
            ConfirmationDialog.ShowError(Localisation.GetTranslation("Sys.msg.Nscansfwt", "Narrow scrollbars are not supported for windows themed scrollbars"))

            Me.defaultScrollBarsNarrow.Checked = False
        Else
            Me.IsDirty = True
            Me.errorProvider.SetError(Me.defaultScrollBarsNarrow, restartMessage)

            Me.SetRestartButton()
        End If
    End Sub

    ''' <summary>
    ''' Caption-bar tabs need skinned borders, so with effective native borders the selection is
    ''' forced back to 1. The second check only warns that the menu must be a button; it does not
    ''' change mainMenuDock.
    ''' </summary>
    Private Sub tabsBarDock_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Settings.GuiSettings.EffectiveUseNativeWindowBorders AndAlso Me.tabsBarDock.SelectedIndex = 0 Then
            Me.tabsBarDock.SelectedIndex = 1

            ConfirmationDialog.ShowError(Localisation.GetTranslation("Sys.msg.Tcbdicbwbs", "Tabs cannot be docked in the caption bar when window borders are not skinned"))
        ElseIf Me.tabsBarDock.SelectedIndex = 0 AndAlso Me.mainMenuDock.SelectedIndex <> 0 Then
            ConfirmationDialog.ShowError(Localisation.GetTranslation("Sys.msg.Wtaditcbtm", "When tabs are docked in the caption bar, the menu can only be displayed as a button"))
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the default font: on hands over to SetFont, and off clears both tab fonts.
    ''' </summary>
    Private Sub tabsBarFontOverride_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.tabsBarFontOverride.Checked Then
            Me.tabsBarFontDefault.SetFont()
        Else
            Me.IsDirty = True
            Me.tabsBarFontDefault.Font = Nothing
            Me.tabsBarFontHighlight.Font = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Callback shared by both tab font boxes; a pick from either turns the override on.
    ''' </summary>
    Private Sub tabsBarFont_Selected()
        Me.IsDirty = True
        Me.tabsBarFontOverride.Checked = True
    End Sub

    ''' <summary>
    ''' Opens the command buttons editor modally, offset 20 and 30 scaled pixels from the settings
    ''' form's corner.
    ''' </summary>
    Private Sub commandButtonsEdit_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim topLeft = Me.parentPanel.FindForm.Location

        Using ccEditor As New MusicBeeMain.CommandButtonsEditor(New Point(topLeft.X + Display.DpiScaledPx(20), topLeft.Y + Display.DpiScaledPx(30)))
            ccEditor.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' The selector opens at four fifths of the page width and 10 pixels down, in screen
    ''' coordinates. It edits AvailableGroupings live through the three callbacks below, each of
    ''' which returns the updated list.
    ''' </summary>
    Private Sub libraryExplorerGroupByButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        FieldSelector.SelectFields(Me.parentPanel.FindForm, Me.PointToScreen(New Point(Me.Width * 4 \ 5, 10)),
                                   Localisation.GetTranslation("Main.menu.SetCateg", "Set Categories"),
                                   Fields.GetValues(FieldOperations.FilterBrowse, True), FieldHelper.CommonBrowseFields, PanelConfiguration.LibraryExplorer.AvailableGroupings.ToArray,
                                   New FieldSelectorAddDelegate(AddressOf SetCategoriesFieldAdd),
                                   New FieldSelectorRemoveDelegate(AddressOf SetCategoriesFieldRemove),
                                   New FieldSelectorMoveDelegate(AddressOf SetCategoriesFieldMove),
                                   Nothing)
    End Sub

    ''' <summary>
    ''' Add, remove and move all go through SetCategoriesField; a move is a remove followed by an
    ''' add.
    ''' </summary>
    Private Function SetCategoriesFieldAdd(ByVal field As TagCode, ByVal toIndex As Int32) As TagCode()
        Return SetCategoriesField(field, toIndex, True, False)
    End Function

    Private Function SetCategoriesFieldRemove(ByVal field As TagCode) As TagCode()
        Return SetCategoriesField(field, -1, False, True)
    End Function

    Private Function SetCategoriesFieldMove(ByVal field As TagCode, ByVal toIndex As Int32) As TagCode()
        Return SetCategoriesField(field, toIndex, True, True)
    End Function

    ''' <summary>
    ''' Applies one selector edit to AvailableGroupings and its sort table, keeps a valid primary
    ''' grouping, refreshes the combo and returns the new list. For example, to move A in A, B, C
    ''' with toIndex 3, index 2 is used: removing A leaves B, C, and inserting at 2 gives B, C, A.
    ''' </summary>
    Private Function SetCategoriesField(ByVal field As TagCode, ByVal toIndex As Int32, ByVal add As Boolean, ByVal remove As Boolean) As TagCode()
        Me.IsDirty = True

        ' Selector positions are one higher than list positions; -1 is kept and means append.
        If toIndex <> -1 Then
            toIndex -= 1
        End If

        Dim currentGroupingField = PanelConfiguration.LibraryExplorer.PrimaryGrouping
        ' An added or moved field takes the sort order stored for the current primary grouping,
        ' read before any removal.
        Dim currentGroupingSort = DefinedSortOrder.ArtistAlbum

        PanelConfiguration.LibraryExplorer.Sorting.TryGetValue(currentGroupingField, currentGroupingSort)

        ' Removing the primary grouping sets it to None, so it is reassigned further down.
        If remove Then
            Dim fromIndex = PanelConfiguration.LibraryExplorer.AvailableGroupings.IndexOf(field)

            If fromIndex <> -1 Then
                If field = currentGroupingField Then
                    PanelConfiguration.LibraryExplorer.PrimaryGrouping = TagCode.None
                End If

                PanelConfiguration.LibraryExplorer.AvailableGroupings.RemoveAt(fromIndex)
                PanelConfiguration.LibraryExplorer.Sorting.Remove(field)
            End If
        End If

        ' Adding a field that is already present changes nothing.
        If add AndAlso Not PanelConfiguration.LibraryExplorer.AvailableGroupings.Contains(field) Then
            ' -1 appends at the end.
            If toIndex = -1 Then
                toIndex = PanelConfiguration.LibraryExplorer.AvailableGroupings.Count
            End If

            PanelConfiguration.LibraryExplorer.AvailableGroupings.Insert(toIndex, field)
            PanelConfiguration.LibraryExplorer.Sorting(field) = currentGroupingSort
        End If

        ' An emptied list is refilled with Album, and the primary is set to AlbumArtist.
        If PanelConfiguration.LibraryExplorer.AvailableGroupings.Count = 0 Then
            PanelConfiguration.LibraryExplorer.AvailableGroupings.Add(TagCode.Album)
            PanelConfiguration.LibraryExplorer.PrimaryGrouping = TagCode.AlbumArtist
        End If

        ' A cleared primary falls back to the first grouping in the list.
        If PanelConfiguration.LibraryExplorer.PrimaryGrouping = TagCode.None Then
            PanelConfiguration.LibraryExplorer.PrimaryGrouping = PanelConfiguration.LibraryExplorer.AvailableGroupings.Item(0)
        End If

        SetLibraryExplorerGroupings()

        Return PanelConfiguration.LibraryExplorer.AvailableGroupings.ToArray()
    End Function

    ''' <summary>
    ''' Maps the active view's layout to the list type passed to the layout editor: track 2, album
    ''' and tracks 1, anything else 0.
    ''' </summary>
    Private Sub filesCustomiseView_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim topLeft = Me.parentPanel.FindForm.Location
        Dim listType As Int32

        Select Case MusicBeeMain.GetActiveView.Layout
            Case ContentLayout.Track
                listType = 2
            Case ContentLayout.AlbumAndTracks
                listType = 1
            Case Else
                listType = 0
        End Select

        Using customiseView As New PanelLayoutEditor(New Point(topLeft.X + Display.GetFontScaledWidth(200), topLeft.Y + Display.DpiScaledPx(30)), listType, Nothing, False)
            customiseView.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Customising applies only to the album-and-tracks and thumbnail views.
    ''' </summary>
    Private Sub playingTracksView_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.playingTracksCustomiseButton.Enabled = Me.playingTracksView.SelectedIndex > 0
    End Sub

    ''' <summary>
    ''' Opens the layout editor for the selected playing-tracks view. Its ApplyChanges handler saves
    ''' the list type at once and reloads the playing tracks panel, so the change takes effect
    ''' before UpdateConfiguration runs.
    ''' </summary>
    Private Sub playingTracksCustomiseButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim viewLayout As ContentLayout

        ' Index 2 opens the NowPlaying layout, while the list type saved for it is Thumbnail.
        Select Case Me.playingTracksView.SelectedIndex
            Case 1
                viewLayout = ContentLayout.AlbumAndTracks
            Case 2
                viewLayout = ContentLayout.NowPlaying
            Case Else
                viewLayout = ContentLayout.TrackDetail
        End Select

        Using customiseView As New PanelLayoutEditor(MusicBeeApplication.DefaultWindowLocation, -1, New ContentView(viewLayout), True)

            AddHandler customiseView.ApplyChanges,
                Sub(sender2 As Object, e2 As EventArgs)
                    Select Case Me.playingTracksView.SelectedIndex
                        Case 1
                            PanelConfiguration.PlayingTracks.ListType = MediaListType.SmallAlbumAndTracks
                        Case 2
                            PanelConfiguration.PlayingTracks.ListType = MediaListType.Thumbnail
                        Case Else
                            PanelConfiguration.PlayingTracks.ListType = MediaListType.TrackDetail
                    End Select

                    MusicBeeMain.ReloadPlayingTracksPanel(False)
                End Sub
            customiseView.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Opens the track information editor at the same offset that filesCustomiseView_Click uses.
    ''' </summary>
    Private Sub trackInfoCustomise_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim topLeft = Me.parentPanel.FindForm.Location

        Using trackInfoEditor As New TrackInformationSettingsEditor(New Point(topLeft.X + Display.GetFontScaledWidth(200), topLeft.Y + Display.DpiScaledPx(30)), False)
            trackInfoEditor.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Unchecking resets the caption colours to the theme's input colours. Checking opens a colour
    ''' dialog seeded with the lyrics body colour; cancelling unchecks the box again, while OK
    ''' stores the colour in the check box's foreground, where UpdateConfiguration reads it.
    ''' </summary>
    Private Sub lyricsCustomColor_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.IsDirty = True

        If Not Me.lyricsCustomColour.Checked Then
            Me.lyricsCustomColour.Colors = CurrentTheme.Colors.InputPanel
        Else
            Using colorPicker As New ColorDialog
                colorPicker.Color = CurrentTheme.Colors.LyricsPanel.Body.Default.ForeColor

                If colorPicker.ShowDialog(Me) <> DialogResult.OK Then
                    Me.lyricsCustomColour.Checked = False
                Else
                    Me.lyricsCustomColour.Colors.Default.ForeColor = colorPicker.Color
                End If
            End Using
        End If

        ' Repaints so the caption shows the new colour.
        Me.lyricsCustomColour.UpdateColors()
        Me.lyricsCustomColour.Invalidate()
    End Sub

    ''' <summary>
    ''' On hands over to SetFont, and off clears the font; a chosen font returns through
    ''' lyricsCustomFont_Selected.
    ''' </summary>
    Private Sub lyricsCustomFontEnabled_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.lyricsCustomFontEnabled.Checked Then
            Me.lyricsCustomFont.SetFont()
        Else
            Me.IsDirty = True
            Me.lyricsCustomFont.Font = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Callback given to lyricsCustomFont.Configure; any pick turns the override on.
    ''' </summary>
    Private Sub lyricsCustomFont_Selected()
        Me.IsDirty = True

        Me.lyricsCustomFontEnabled.Checked = True
    End Sub

    ''' <summary>
    ''' Same pattern for the main player track text font; a pick returns through
    ''' mainPlayerFont_Selected.
    ''' </summary>
    Private Sub mainPlayerFontOverride_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.mainPlayerFontOverride.Checked Then
            Me.mainPlayerFont.SetFont()
        Else
            Me.IsDirty = True
            Me.mainPlayerFont.Font = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Callback given to mainPlayerFont.Configure in InitialiseSettings.
    ''' </summary>
    Private Sub mainPlayerFont_Selected()
        Me.IsDirty = True

        Me.mainPlayerFontOverride.Checked = True
    End Sub

    ''' <summary>
    ''' Only warns, without reverting the selection. No message is shown for standard player
    ''' layouts, or for the wave bar option when the skin offers its own wave bar.
    ''' </summary>
    Private Sub mainPlayerProgressBar_Click(ByVal sender As Object, ByVal e As EventArgs)
        If CurrentTheme.IsStandardPlayerLayout OrElse (sender Is Me.mainPlayerWaveBar AndAlso CurrentTheme.IsCustomSkinWaveBarAvailable) Then
            Exit Sub
        End If

        ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.Tpbcbcftcs", "The progress bar cannot be changed for the current skin"))
    End Sub
End Class
