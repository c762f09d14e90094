<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class MusicBeePanelSettings
    Inherits MusicBee.Controls.SettingsPanel

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        For Each elements In Me.elementLookup.Values
            For Each c In elements
                If c.Parent Is Nothing Then
                    c.Dispose()
                End If
            Next
        Next

        Me.errorProvider.Dispose()

        MyBase.Dispose(disposing)
    End Sub

    Private mainMenuDockLabel As MusicBee.Controls.Label
    Private mainMenuDock As MusicBee.Controls.ComboBox
    Private tabsBarDock As MusicBee.Controls.ComboBox
    Private tabsBarDockLabel As MusicBee.Controls.Label
    Private commandButtonsLabel As MusicBee.Controls.Label
    Private navigatorLabel As MusicBee.Controls.Label
    Private azJumpBarOrientation As MusicBee.Controls.ComboBox
    Private azJumpBarLabel As MusicBee.Controls.Label
    Private navigatorShowInbox As MusicBee.Controls.CheckBox
    Private navigatorShowRadio As MusicBee.Controls.CheckBox
    Private navigatorShowHistory As MusicBee.Controls.CheckBox
    Private navigatorShowVideo As MusicBee.Controls.CheckBox
    Private navigatorShowAudioBooks As MusicBee.Controls.CheckBox
    Private navigatorShowPodcasts As MusicBee.Controls.CheckBox
    Private navigatorShowBookmarks As MusicBee.Controls.CheckBox
    Private navigatorShowComputer As MusicBee.Controls.CheckBox
    Private navigatorShowServices As MusicBee.Controls.CheckBox
    Private navigatorShowPlaylists As MusicBee.Controls.CheckBox
    Private navigatorShowTabs As MusicBee.Controls.Label
    Private navigatorShowMusic As MusicBee.Controls.CheckBox
    Private columnBrowserDock As MusicBee.Controls.ComboBox
    Private columnBrowserLabel As MusicBee.Controls.Label
    Private commandButtonsEdit As MusicBee.Controls.Button
    Private filesLabel As MusicBee.Controls.Label
    Private filesCustomiseView As MusicBee.Controls.Button
    Private columnBrowserNotPlaylists As MusicBee.Controls.CheckBox
    Private columnBrowserShowTrackCount As MusicBee.Controls.CheckBox
    Private thumbBrowserCategory As MusicBee.Controls.ComboBox
    Private thumbBrowserLabel As MusicBee.Controls.Label
    Private libraryExplorerLabel As MusicBee.Controls.Label
    Private libraryExplorerShowCount As MusicBee.Controls.CheckBox
    Private nowPlayingBarLabel As MusicBee.Controls.Label
    Private playingTracksLabel As MusicBee.Controls.Label
    Private playingTracksView As MusicBee.Controls.ComboBox
    Private trackInfoLabel As MusicBee.Controls.Label
    Private trackInfoCustomise As MusicBee.Controls.Button
    Private defaultFontPrompt As MusicBee.Controls.Label
    Private defaultFontBox As MusicBee.Controls.FontSelectorBox
    Private lyricsLabel As MusicBee.Controls.Label
    Private lyricsCustomFontEnabled As MusicBee.Controls.CheckBox
    Private lyricsCustomFont As MusicBee.Controls.FontSelectorBox
    Private lyricsCustomColour As MusicBee.Controls.CheckBox
    Private spectrumLabel As MusicBee.Controls.Label
    Private spectrumSize As MusicBee.Controls.TextBox
    Private spectrumSizeLabel As MusicBee.Controls.Label
    Private waveBarSize As MusicBee.Controls.TextBox
    Private waveBarSizeLabel As MusicBee.Controls.Label
    Private waveBarLabel As MusicBee.Controls.Label
    Private sideBarPlayerLabel As MusicBee.Controls.Label
    Private headerGeneral As MusicBee.Controls.Label
    Private headerGeneralLine As MusicBee.Controls.Line
    Private headerHeaderBar As MusicBee.Controls.Label
    Private headerHeaderBarLine As MusicBee.Controls.Line
    Private headerLeftSidebar As MusicBee.Controls.Label
    Private headerLeftSidebarLine As MusicBee.Controls.Line
    Private headerLeftMain As MusicBee.Controls.Label
    Private headerLeftMainLine As MusicBee.Controls.Line
    Private headerMainPanel As MusicBee.Controls.Label
    Private headerMainPanelLine As MusicBee.Controls.Line
    Private headerRightSidebar As MusicBee.Controls.Label
    Private headerRightSidebarLine As MusicBee.Controls.Line
    Private defaultFontOverride As MusicBee.Controls.CheckBox
    Private libraryExplorerGrouping As MusicBee.Controls.ComboBox
    Private libraryExplorerGroupingLabel As MusicBee.Controls.Label
    Private libraryExplorerGroupByButton As MusicBee.Controls.Button
    Private albumArtworkLabel As MusicBee.Controls.Label
    Private albumArtwork As MusicBee.Controls.Label
    Private artistPicture As MusicBee.Controls.Label
    Private artistPictureLabel As MusicBee.Controls.Label
    Private artistBio As MusicBee.Controls.Label
    Private artistBioLabel As MusicBee.Controls.Label
    Private playingTracksViewLabel As MusicBee.Controls.Label
    Private headerBottomPanel As MusicBee.Controls.Label
    Private headerBottomPanelLine As MusicBee.Controls.Line
    Private mainPlayerLabel As MusicBee.Controls.Label
    Private mainPlayerBarLabel As MusicBee.Controls.Label
    Private mainPlayerProgressBarMiddle As MusicBee.Controls.RadioButton
    Private mainPlayerWaveBar As MusicBee.Controls.RadioButton
    Private mainPlayerShowVisualisation As MusicBee.Controls.CheckBox
    Private mainPlayerProgressBarBelow As MusicBee.Controls.RadioButton
    Private mainPlayerProgressBarAbove As MusicBee.Controls.RadioButton
    Private mainPlayerFont As MusicBee.Controls.FontSelectorBox
    Private mainPlayerEnlargeProgressBar As MusicBee.Controls.CheckBox
    Private mainPlayerShowRatings As MusicBee.Controls.CheckBox
    Private mainPlayerFontOverride As MusicBee.Controls.CheckBox
    Private mainPlayerShowLoveButton As MusicBee.Controls.CheckBox
    Private headerTopPanel As MusicBee.Controls.Label
    Private headerTopPanelLine As MusicBee.Controls.Line
    Private statusBarLabel As MusicBee.Controls.Label
    Private nowPlayingBar As MusicBee.Controls.Label
    Private sideBarPlayerShowControls As MusicBee.Controls.CheckBox
    Private sideBarPlayerShowText As MusicBee.Controls.CheckBox
    Private navigatorShowMusicExplorer As MusicBee.Controls.CheckBox
    Private navigatorShowNowPlaying As MusicBee.Controls.CheckBox
    Private thumbBrowserHideInPlaylists As MusicBee.Controls.CheckBox
    Private navigatorShowAutoDj As MusicBee.Controls.CheckBox
    Private navigatorShowPlaylistManager As MusicBee.Controls.CheckBox
    Private defaultScrollBarsLabel As MusicBee.Controls.Label
    Private defaultScrollBarsNarrow As MusicBee.Controls.CheckBox
    Private headerRightMain As MusicBee.Controls.Label
    Private headerRightMainLine As MusicBee.Controls.Line
    Private sideBarPlayerShowProgressBar As MusicBee.Controls.CheckBox
    Private playingTracksCustomiseButton As MusicBee.Controls.Button
    Private statusBarShowStats As MusicBee.Controls.CheckBox
    Private sideBarPlayerShowDuration As MusicBee.Controls.CheckBox
    Private panelHeaderHideBar As MusicBee.Controls.CheckBox
    Private tabsBarStyle As MusicBee.Controls.ComboBox
    Private tabsBarStyleLabel As MusicBee.Controls.Label
    Private tabsBarFontDefault As MusicBee.Controls.FontSelectorBox
    Private tabsBarFontOverride As MusicBee.Controls.CheckBox
    Private tabsBarFontHighlight As MusicBee.Controls.FontSelectorBox
    Private tabsBarFontInactiveLabel As MusicBee.Controls.Label
    Private tabsBarFontActiveLabel As MusicBee.Controls.Label
    Private defaultArtistPicturesCrop As MusicBee.Controls.CheckBox
    Private defaultArtistPicturesLabel As MusicBee.Controls.Label
    Private mainPlayerShowAlbumCover As MusicBee.Controls.CheckBox
    Private spectrumType As MusicBee.Controls.ComboBox
    Private volume As MusicBee.Controls.Label
    Private volumeLabel As MusicBee.Controls.Label
    Private visualiser As MusicBee.Controls.Label
    Private visualiserLabel As MusicBee.Controls.Label
    Private playlists As MusicBee.Controls.Label
    Private playlistsLabel As MusicBee.Controls.Label
    Private folderBrowser As MusicBee.Controls.Label
    Private folderBrowserLabel As MusicBee.Controls.Label
    Private statusBarShowFlipButtons As MusicBee.Controls.CheckBox

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.mainMenuDockLabel = New MusicBee.Controls.Label()
        Me.mainMenuDock = New MusicBee.Controls.ComboBox()
        Me.tabsBarDock = New MusicBee.Controls.ComboBox()
        Me.tabsBarDockLabel = New MusicBee.Controls.Label()
        Me.commandButtonsLabel = New MusicBee.Controls.Label()
        Me.commandButtonsEdit = New MusicBee.Controls.Button()
        Me.navigatorLabel = New MusicBee.Controls.Label()
        Me.azJumpBarOrientation = New MusicBee.Controls.ComboBox()
        Me.azJumpBarLabel = New MusicBee.Controls.Label()
        Me.navigatorShowInbox = New MusicBee.Controls.CheckBox()
        Me.navigatorShowRadio = New MusicBee.Controls.CheckBox()
        Me.navigatorShowHistory = New MusicBee.Controls.CheckBox()
        Me.navigatorShowVideo = New MusicBee.Controls.CheckBox()
        Me.navigatorShowAudioBooks = New MusicBee.Controls.CheckBox()
        Me.navigatorShowPodcasts = New MusicBee.Controls.CheckBox()
        Me.navigatorShowBookmarks = New MusicBee.Controls.CheckBox()
        Me.navigatorShowComputer = New MusicBee.Controls.CheckBox()
        Me.navigatorShowServices = New MusicBee.Controls.CheckBox()
        Me.navigatorShowPlaylists = New MusicBee.Controls.CheckBox()
        Me.navigatorShowTabs = New MusicBee.Controls.Label()
        Me.navigatorShowMusic = New MusicBee.Controls.CheckBox()
        Me.columnBrowserDock = New MusicBee.Controls.ComboBox()
        Me.columnBrowserLabel = New MusicBee.Controls.Label()
        Me.filesLabel = New MusicBee.Controls.Label()
        Me.filesCustomiseView = New MusicBee.Controls.Button()
        Me.columnBrowserNotPlaylists = New MusicBee.Controls.CheckBox()
        Me.columnBrowserShowTrackCount = New MusicBee.Controls.CheckBox()
        Me.thumbBrowserCategory = New MusicBee.Controls.ComboBox()
        Me.thumbBrowserLabel = New MusicBee.Controls.Label()
        Me.libraryExplorerLabel = New MusicBee.Controls.Label()
        Me.libraryExplorerShowCount = New MusicBee.Controls.CheckBox()
        Me.nowPlayingBarLabel = New MusicBee.Controls.Label()
        Me.playingTracksLabel = New MusicBee.Controls.Label()
        Me.playingTracksView = New MusicBee.Controls.ComboBox()
        Me.trackInfoLabel = New MusicBee.Controls.Label()
        Me.trackInfoCustomise = New MusicBee.Controls.Button()
        Me.defaultFontPrompt = New MusicBee.Controls.Label()
        Me.defaultFontBox = New MusicBee.Controls.FontSelectorBox()
        Me.lyricsLabel = New MusicBee.Controls.Label()
        Me.lyricsCustomFontEnabled = New MusicBee.Controls.CheckBox()
        Me.lyricsCustomFont = New MusicBee.Controls.FontSelectorBox()
        Me.lyricsCustomColour = New MusicBee.Controls.CheckBox()
        Me.spectrumLabel = New MusicBee.Controls.Label()
        Me.spectrumSize = New MusicBee.Controls.TextBox()
        Me.spectrumSizeLabel = New MusicBee.Controls.Label()
        Me.waveBarSize = New MusicBee.Controls.TextBox()
        Me.waveBarSizeLabel = New MusicBee.Controls.Label()
        Me.waveBarLabel = New MusicBee.Controls.Label()
        Me.sideBarPlayerLabel = New MusicBee.Controls.Label()
        Me.headerGeneral = New MusicBee.Controls.Label()
        Me.headerGeneralLine = New MusicBee.Controls.Line()
        Me.headerHeaderBar = New MusicBee.Controls.Label()
        Me.headerHeaderBarLine = New MusicBee.Controls.Line()
        Me.headerLeftSidebar = New MusicBee.Controls.Label()
        Me.headerLeftSidebarLine = New MusicBee.Controls.Line()
        Me.headerLeftMain = New MusicBee.Controls.Label()
        Me.headerLeftMainLine = New MusicBee.Controls.Line()
        Me.headerMainPanel = New MusicBee.Controls.Label()
        Me.headerMainPanelLine = New MusicBee.Controls.Line()
        Me.headerRightSidebar = New MusicBee.Controls.Label()
        Me.headerRightSidebarLine = New MusicBee.Controls.Line()
        Me.defaultFontOverride = New MusicBee.Controls.CheckBox()
        Me.libraryExplorerGrouping = New MusicBee.Controls.ComboBox()
        Me.libraryExplorerGroupingLabel = New MusicBee.Controls.Label()
        Me.libraryExplorerGroupByButton = New MusicBee.Controls.Button()
        Me.albumArtworkLabel = New MusicBee.Controls.Label()
        Me.albumArtwork = New MusicBee.Controls.Label()
        Me.artistPicture = New MusicBee.Controls.Label()
        Me.artistPictureLabel = New MusicBee.Controls.Label()
        Me.artistBio = New MusicBee.Controls.Label()
        Me.artistBioLabel = New MusicBee.Controls.Label()
        Me.playingTracksViewLabel = New MusicBee.Controls.Label()
        Me.headerBottomPanel = New MusicBee.Controls.Label()
        Me.headerBottomPanelLine = New MusicBee.Controls.Line()
        Me.mainPlayerLabel = New MusicBee.Controls.Label()
        Me.mainPlayerBarLabel = New MusicBee.Controls.Label()
        Me.mainPlayerProgressBarMiddle = New MusicBee.Controls.RadioButton()
        Me.mainPlayerWaveBar = New MusicBee.Controls.RadioButton()
        Me.mainPlayerShowVisualisation = New MusicBee.Controls.CheckBox()
        Me.mainPlayerProgressBarBelow = New MusicBee.Controls.RadioButton()
        Me.mainPlayerProgressBarAbove = New MusicBee.Controls.RadioButton()
        Me.mainPlayerFont = New MusicBee.Controls.FontSelectorBox()
        Me.mainPlayerEnlargeProgressBar = New MusicBee.Controls.CheckBox()
        Me.mainPlayerShowRatings = New MusicBee.Controls.CheckBox()
        Me.mainPlayerFontOverride = New MusicBee.Controls.CheckBox()
        Me.mainPlayerShowLoveButton = New MusicBee.Controls.CheckBox()
        Me.headerTopPanel = New MusicBee.Controls.Label()
        Me.headerTopPanelLine = New MusicBee.Controls.Line()
        Me.statusBarLabel = New MusicBee.Controls.Label()
        Me.nowPlayingBar = New MusicBee.Controls.Label()
        Me.sideBarPlayerShowControls = New MusicBee.Controls.CheckBox()
        Me.sideBarPlayerShowText = New MusicBee.Controls.CheckBox()
        Me.navigatorShowMusicExplorer = New MusicBee.Controls.CheckBox()
        Me.navigatorShowNowPlaying = New MusicBee.Controls.CheckBox()
        Me.thumbBrowserHideInPlaylists = New MusicBee.Controls.CheckBox()
        Me.navigatorShowAutoDj = New MusicBee.Controls.CheckBox()
        Me.navigatorShowPlaylistManager = New MusicBee.Controls.CheckBox()
        Me.defaultScrollBarsLabel = New MusicBee.Controls.Label()
        Me.defaultScrollBarsNarrow = New MusicBee.Controls.CheckBox()
        Me.headerRightMain = New MusicBee.Controls.Label()
        Me.headerRightMainLine = New MusicBee.Controls.Line()
        Me.sideBarPlayerShowProgressBar = New MusicBee.Controls.CheckBox()
        Me.playingTracksCustomiseButton = New MusicBee.Controls.Button()
        Me.statusBarShowStats = New MusicBee.Controls.CheckBox()
        Me.sideBarPlayerShowDuration = New MusicBee.Controls.CheckBox()
        Me.panelHeaderHideBar = New MusicBee.Controls.CheckBox()
        Me.tabsBarStyle = New MusicBee.Controls.ComboBox()
        Me.tabsBarStyleLabel = New MusicBee.Controls.Label()
        Me.tabsBarFontDefault = New MusicBee.Controls.FontSelectorBox()
        Me.tabsBarFontOverride = New MusicBee.Controls.CheckBox()
        Me.tabsBarFontHighlight = New MusicBee.Controls.FontSelectorBox()
        Me.tabsBarFontInactiveLabel = New MusicBee.Controls.Label()
        Me.tabsBarFontActiveLabel = New MusicBee.Controls.Label()
        Me.defaultArtistPicturesCrop = New MusicBee.Controls.CheckBox()
        Me.defaultArtistPicturesLabel = New MusicBee.Controls.Label()
        Me.mainPlayerShowAlbumCover = New MusicBee.Controls.CheckBox()
        Me.spectrumType = New MusicBee.Controls.ComboBox()
        Me.volume = New MusicBee.Controls.Label()
        Me.volumeLabel = New MusicBee.Controls.Label()
        Me.visualiser = New MusicBee.Controls.Label()
        Me.visualiserLabel = New MusicBee.Controls.Label()
        Me.playlists = New MusicBee.Controls.Label()
        Me.playlistsLabel = New MusicBee.Controls.Label()
        Me.folderBrowser = New MusicBee.Controls.Label()
        Me.folderBrowserLabel = New MusicBee.Controls.Label()
        Me.statusBarShowFlipButtons = New MusicBee.Controls.CheckBox()
        Me.SuspendLayout()
        Me.mainMenuDockLabel.Bounds = New System.Drawing.Rectangle(31, 138, 61, 13)
        Me.mainMenuDockLabel.Name = "mainMenuDockLabel"
        Me.mainMenuDockLabel.Text = "main menu:"
        Me.mainMenuDock.Bounds = New System.Drawing.Rectangle(140, 136, 200, 19)
        Me.mainMenuDock.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.mainMenuDock.Name = "mainMenuDock"
        Me.mainMenuDock.TabIndex = 10
        Me.tabsBarDock.Bounds = New System.Drawing.Rectangle(140, 159, 200, 19)
        Me.tabsBarDock.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.tabsBarDock.Name = "tabsBarDock"
        Me.tabsBarDock.TabIndex = 11
        Me.tabsBarDockLabel.Bounds = New System.Drawing.Rectangle(31, 161, 48, 13)
        Me.tabsBarDockLabel.Name = "tabsBarDockLabel"
        Me.tabsBarDockLabel.Text = "tabs bar:"
        Me.commandButtonsLabel.Bounds = New System.Drawing.Rectangle(31, 260, 94, 13)
        Me.commandButtonsLabel.Name = "commandButtonsLabel"
        Me.commandButtonsLabel.Text = "command buttons:"
        Me.commandButtonsEdit.Bounds = New System.Drawing.Rectangle(140, 258, 110, 19)
        Me.commandButtonsEdit.Name = "commandButtonsEdit"
        Me.commandButtonsEdit.Text = "Customise Layout"
        Me.navigatorLabel.Bounds = New System.Drawing.Rectangle(31, 322, 54, 13)
        Me.navigatorLabel.Name = "navigatorLabel"
        Me.navigatorLabel.Text = "navigator:"
        Me.azJumpBarOrientation.Bounds = New System.Drawing.Rectangle(140, 514, 200, 19)
        Me.azJumpBarOrientation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.azJumpBarOrientation.Name = "azJumpBarOrientation"
        Me.azJumpBarOrientation.TabIndex = 10
        Me.azJumpBarLabel.Bounds = New System.Drawing.Rectangle(31, 516, 70, 13)
        Me.azJumpBarLabel.Name = "azJumpBarLabel"
        Me.azJumpBarLabel.Text = "A-Z jump bar:"
        Me.navigatorShowInbox.Bounds = New System.Drawing.Rectangle(285, 371, 50, 13)
        Me.navigatorShowInbox.Name = "navigatorShowInbox"
        Me.navigatorShowInbox.TabIndex = 128
        Me.navigatorShowInbox.Text = "inbox"
        Me.navigatorShowRadio.Bounds = New System.Drawing.Rectangle(285, 339, 87, 13)
        Me.navigatorShowRadio.Name = "navigatorShowRadio"
        Me.navigatorShowRadio.TabIndex = 127
        Me.navigatorShowRadio.Text = "radio stations"
        Me.navigatorShowHistory.Bounds = New System.Drawing.Rectangle(285, 387, 77, 13)
        Me.navigatorShowHistory.Name = "navigatorShowHistory"
        Me.navigatorShowHistory.TabIndex = 129
        Me.navigatorShowHistory.Text = "play history"
        Me.navigatorShowVideo.Bounds = New System.Drawing.Rectangle(158, 387, 51, 13)
        Me.navigatorShowVideo.Name = "navigatorShowVideo"
        Me.navigatorShowVideo.TabIndex = 125
        Me.navigatorShowVideo.Text = "video"
        Me.navigatorShowAudioBooks.Bounds = New System.Drawing.Rectangle(158, 371, 80, 13)
        Me.navigatorShowAudioBooks.Name = "navigatorShowAudioBooks"
        Me.navigatorShowAudioBooks.TabIndex = 126
        Me.navigatorShowAudioBooks.Text = "audiobooks"
        Me.navigatorShowPodcasts.Bounds = New System.Drawing.Rectangle(158, 355, 68, 13)
        Me.navigatorShowPodcasts.Name = "navigatorShowPodcasts"
        Me.navigatorShowPodcasts.TabIndex = 124
        Me.navigatorShowPodcasts.Text = "podcasts"
        Me.navigatorShowBookmarks.Bounds = New System.Drawing.Rectangle(285, 355, 77, 13)
        Me.navigatorShowBookmarks.Name = "navigatorShowBookmarks"
        Me.navigatorShowBookmarks.TabIndex = 123
        Me.navigatorShowBookmarks.Text = "bookmarks"
        Me.navigatorShowComputer.Bounds = New System.Drawing.Rectangle(140, 468, 69, 13)
        Me.navigatorShowComputer.Name = "navigatorShowComputer"
        Me.navigatorShowComputer.TabIndex = 121
        Me.navigatorShowComputer.Text = "computer"
        Me.navigatorShowServices.Bounds = New System.Drawing.Rectangle(140, 451, 64, 13)
        Me.navigatorShowServices.Name = "navigatorShowServices"
        Me.navigatorShowServices.TabIndex = 120
        Me.navigatorShowServices.Text = "services"
        Me.navigatorShowPlaylists.Bounds = New System.Drawing.Rectangle(140, 419, 61, 13)
        Me.navigatorShowPlaylists.Name = "navigatorShowPlaylists"
        Me.navigatorShowPlaylists.TabIndex = 119
        Me.navigatorShowPlaylists.Text = "playlists"
        Me.navigatorShowTabs.Bounds = New System.Drawing.Rectangle(140, 322, 107, 13)
        Me.navigatorShowTabs.Name = "navigatorShowTabs"
        Me.navigatorShowTabs.Text = "show navigation tabs"
        Me.navigatorShowMusic.Bounds = New System.Drawing.Rectangle(158, 339, 52, 13)
        Me.navigatorShowMusic.Checked = True
        Me.navigatorShowMusic.CheckState = System.Windows.Forms.CheckState.Checked
        Me.navigatorShowMusic.Enabled = False
        Me.navigatorShowMusic.Name = "navigatorShowMusic"
        Me.navigatorShowMusic.TabIndex = 130
        Me.navigatorShowMusic.Text = "music"
        Me.columnBrowserDock.Bounds = New System.Drawing.Rectangle(140, 646, 200, 19)
        Me.columnBrowserDock.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.columnBrowserDock.Name = "columnBrowserDock"
        Me.columnBrowserDock.TabIndex = 132
        Me.columnBrowserLabel.Bounds = New System.Drawing.Rectangle(31, 648, 84, 13)
        Me.columnBrowserLabel.Name = "columnBrowserLabel"
        Me.columnBrowserLabel.Text = "column browser:"
        Me.filesLabel.Bounds = New System.Drawing.Rectangle(31, 704, 28, 13)
        Me.filesLabel.Name = "filesLabel"
        Me.filesLabel.Text = "files:"
        Me.filesCustomiseView.Bounds = New System.Drawing.Rectangle(140, 702, 110, 19)
        Me.filesCustomiseView.Name = "filesCustomiseView"
        Me.filesCustomiseView.Text = "Customise Layout"
        Me.columnBrowserNotPlaylists.Bounds = New System.Drawing.Rectangle(140, 668, 99, 13)
        Me.columnBrowserNotPlaylists.Name = "columnBrowserNotPlaylists"
        Me.columnBrowserNotPlaylists.TabIndex = 145
        Me.columnBrowserNotPlaylists.Text = "hide for playlists"
        Me.columnBrowserShowTrackCount.Bounds = New System.Drawing.Rectangle(140, 684, 171, 13)
        Me.columnBrowserShowTrackCount.Name = "columnBrowserShowTrackCount"
        Me.columnBrowserShowTrackCount.TabIndex = 146
        Me.columnBrowserShowTrackCount.Text = "show track count for each item"
        Me.thumbBrowserCategory.Bounds = New System.Drawing.Rectangle(140, 575, 200, 19)
        Me.thumbBrowserCategory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.thumbBrowserCategory.Name = "thumbBrowserCategory"
        Me.thumbBrowserCategory.TabIndex = 155
        Me.thumbBrowserLabel.Bounds = New System.Drawing.Rectangle(31, 577, 95, 13)
        Me.thumbBrowserLabel.Name = "thumbBrowserLabel"
        Me.thumbBrowserLabel.Text = "thumbnail browser:"
        Me.libraryExplorerLabel.Bounds = New System.Drawing.Rectangle(31, 538, 77, 13)
        Me.libraryExplorerLabel.Name = "libraryExplorerLabel"
        Me.libraryExplorerLabel.Text = "library explorer:"
        Me.libraryExplorerShowCount.Bounds = New System.Drawing.Rectangle(140, 558, 171, 13)
        Me.libraryExplorerShowCount.Name = "libraryExplorerShowCount"
        Me.libraryExplorerShowCount.TabIndex = 165
        Me.libraryExplorerShowCount.Text = "show track count for each item"
        Me.nowPlayingBarLabel.Bounds = New System.Drawing.Rectangle(31, 795, 84, 13)
        Me.nowPlayingBarLabel.Name = "nowPlayingBarLabel"
        Me.nowPlayingBarLabel.Text = "now playing bar:"
        Me.playingTracksLabel.Bounds = New System.Drawing.Rectangle(31, 816, 75, 13)
        Me.playingTracksLabel.Name = "playingTracksLabel"
        Me.playingTracksLabel.Text = "playing tracks:"
        Me.playingTracksView.Bounds = New System.Drawing.Rectangle(171, 814, 169, 19)
        Me.playingTracksView.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.playingTracksView.Name = "playingTracksView"
        Me.playingTracksView.TabIndex = 191
        Me.trackInfoLabel.Bounds = New System.Drawing.Rectangle(31, 864, 88, 13)
        Me.trackInfoLabel.Name = "trackInfoLabel"
        Me.trackInfoLabel.Text = "track information:"
        Me.trackInfoCustomise.Bounds = New System.Drawing.Rectangle(140, 862, 110, 19)
        Me.trackInfoCustomise.Name = "trackInfoCustomise"
        Me.trackInfoCustomise.Text = "Customise Layout"
        Me.defaultFontPrompt.Bounds = New System.Drawing.Rectangle(31, 28, 63, 13)
        Me.defaultFontPrompt.Name = "defaultFontPrompt"
        Me.defaultFontPrompt.Text = "default font:"
        Me.defaultFontBox.Bounds = New System.Drawing.Rectangle(140, 44, 200, 19)
        Me.defaultFontBox.Name = "defaultFont"
        Me.lyricsLabel.Bounds = New System.Drawing.Rectangle(31, 885, 33, 13)
        Me.lyricsLabel.Name = "lyricsLabel"
        Me.lyricsLabel.Text = "lyrics:"
        Me.lyricsCustomFontEnabled.Bounds = New System.Drawing.Rectangle(140, 885, 80, 13)
        Me.lyricsCustomFontEnabled.Name = "lyricsCustomFontEnabled"
        Me.lyricsCustomFontEnabled.TabIndex = 197
        Me.lyricsCustomFontEnabled.Text = "custom font"
        Me.lyricsCustomFont.Bounds = New System.Drawing.Rectangle(140, 901, 200, 19)
        Me.lyricsCustomFont.Name = "lyricsCustomFont"
        Me.lyricsCustomColour.Bounds = New System.Drawing.Rectangle(140, 924, 200, 13)
        Me.lyricsCustomColour.Name = "lyricsCustomColour"
        Me.lyricsCustomColour.TabIndex = 214
        Me.lyricsCustomColour.Text = "use custom colour for highlighted text"
        Me.spectrumLabel.Bounds = New System.Drawing.Rectangle(31, 946, 99, 13)
        Me.spectrumLabel.Name = "spectrumLabel"
        Me.spectrumLabel.Text = "spectrum visualiser:"
        Me.spectrumSize.Bounds = New System.Drawing.Rectangle(140, 966, 25, 19)
        Me.spectrumSize.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.spectrumSize.MaxLength = 3
        Me.spectrumSize.Name = "spectrumSize"
        Me.spectrumSize.TabIndex = 218
        Me.spectrumSize.TabStop = False
        Me.spectrumSizeLabel.Bounds = New System.Drawing.Rectangle(170, 968, 50, 13)
        Me.spectrumSizeLabel.Name = "spectrumSizeLabel"
        Me.spectrumSizeLabel.Text = "px height"
        Me.waveBarSize.Bounds = New System.Drawing.Rectangle(140, 988, 25, 19)
        Me.waveBarSize.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.waveBarSize.MaxLength = 3
        Me.waveBarSize.Name = "waveBarSize"
        Me.waveBarSize.TabIndex = 222
        Me.waveBarSize.TabStop = False
        Me.waveBarSizeLabel.Bounds = New System.Drawing.Rectangle(170, 990, 50, 13)
        Me.waveBarSizeLabel.Name = "waveBarSizeLabel"
        Me.waveBarSizeLabel.Text = "px height"
        Me.waveBarLabel.Bounds = New System.Drawing.Rectangle(31, 990, 51, 13)
        Me.waveBarLabel.Name = "waveBarLabel"
        Me.waveBarLabel.Text = "wavebar:"
        Me.sideBarPlayerLabel.Bounds = New System.Drawing.Rectangle(31, 1011, 75, 13)
        Me.sideBarPlayerLabel.Name = "sideBarPlayerLabel"
        Me.sideBarPlayerLabel.Text = "sidebar player:"
        Me.headerGeneral.Bounds = New System.Drawing.Rectangle(24, 6, 54, 13)
        Me.headerGeneral.Name = "headerGeneral"
        Me.headerGeneral.Text = "  general  "
        Me.headerGeneralLine.Bounds = New System.Drawing.Rectangle(11, 15, 457, 1)
        Me.headerGeneralLine.Name = "headerGeneralLine"
        Me.headerHeaderBar.Bounds = New System.Drawing.Rectangle(24, 114, 70, 13)
        Me.headerHeaderBar.Name = "headerHeaderBar"
        Me.headerHeaderBar.Text = "  header bar  "
        Me.headerHeaderBarLine.Bounds = New System.Drawing.Rectangle(11, 123, 457, 1)
        Me.headerHeaderBarLine.Name = "headerHeaderBarLine"
        Me.headerLeftSidebar.Bounds = New System.Drawing.Rectangle(24, 300, 70, 13)
        Me.headerLeftSidebar.Name = "headerLeftSidebar"
        Me.headerLeftSidebar.Text = "  left sidebar  "
        Me.headerLeftSidebarLine.Bounds = New System.Drawing.Rectangle(11, 309, 457, 1)
        Me.headerLeftSidebarLine.Name = "headerLeftSidebarLine"
        Me.headerLeftMain.Bounds = New System.Drawing.Rectangle(24, 490, 87, 13)
        Me.headerLeftMain.Name = "headerLeftMain"
        Me.headerLeftMain.Text = "  left main panel  "
        Me.headerLeftMainLine.Bounds = New System.Drawing.Rectangle(11, 499, 457, 1)
        Me.headerLeftMainLine.Name = "headerLeftMainLine"
        Me.headerMainPanel.Bounds = New System.Drawing.Rectangle(24, 620, 70, 13)
        Me.headerMainPanel.Name = "headerMainPanel"
        Me.headerMainPanel.Text = "  main panel  "
        Me.headerMainPanelLine.Bounds = New System.Drawing.Rectangle(11, 629, 457, 1)
        Me.headerMainPanelLine.Name = "headerMainPanelLine"
        Me.headerRightSidebar.Bounds = New System.Drawing.Rectangle(24, 766, 76, 13)
        Me.headerRightSidebar.Name = "headerRightSidebar"
        Me.headerRightSidebar.Text = "  right sidebar  "
        Me.headerRightSidebarLine.Bounds = New System.Drawing.Rectangle(11, 775, 457, 1)
        Me.headerRightSidebarLine.Name = "headerRightSidebarLine"
        Me.defaultFontOverride.Bounds = New System.Drawing.Rectangle(141, 28, 80, 13)
        Me.defaultFontOverride.Name = "defaultFontOverride"
        Me.defaultFontOverride.TabIndex = 1
        Me.defaultFontOverride.Text = "custom font"
        Me.libraryExplorerGrouping.Bounds = New System.Drawing.Rectangle(197, 536, 143, 19)
        Me.libraryExplorerGrouping.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.libraryExplorerGrouping.Name = "libraryExplorerGrouping"
        Me.libraryExplorerGrouping.TabIndex = 279
        Me.libraryExplorerGroupingLabel.Bounds = New System.Drawing.Rectangle(140, 538, 51, 13)
        Me.libraryExplorerGroupingLabel.Name = "libraryExplorerGroupingLabel"
        Me.libraryExplorerGroupingLabel.Text = "group by:"
        Me.libraryExplorerGroupByButton.Bounds = New System.Drawing.Rectangle(344, 536, 17, 19)
        Me.libraryExplorerGroupByButton.Name = "libraryExplorerGroupByButton"
        Me.libraryExplorerGroupByButton.Padding = New System.Windows.Forms.Padding(1, 0, 0, 2)
        Me.libraryExplorerGroupByButton.Text = "+"
        Me.albumArtworkLabel.Bounds = New System.Drawing.Rectangle(31, 1084, 76, 13)
        Me.albumArtworkLabel.Name = "albumArtworkLabel"
        Me.albumArtworkLabel.Text = "album artwork:"
        Me.albumArtwork.Bounds = New System.Drawing.Rectangle(140, 1084, 62, 13)
        Me.albumArtwork.Name = "albumArtwork"
        Me.albumArtwork.Text = "No Settings"
        Me.artistPicture.Bounds = New System.Drawing.Rectangle(140, 1103, 62, 13)
        Me.artistPicture.Name = "artistPicture"
        Me.artistPicture.Text = "No Settings"
        Me.artistPictureLabel.Bounds = New System.Drawing.Rectangle(31, 1103, 67, 13)
        Me.artistPictureLabel.Name = "artistPictureLabel"
        Me.artistPictureLabel.Text = "artist picture:"
        Me.artistBio.Bounds = New System.Drawing.Rectangle(140, 1122, 62, 13)
        Me.artistBio.Name = "artistBio"
        Me.artistBio.Text = "No Settings"
        Me.artistBioLabel.Bounds = New System.Drawing.Rectangle(31, 1122, 81, 13)
        Me.artistBioLabel.Name = "artistBioLabel"
        Me.artistBioLabel.Text = "artist biography:"
        Me.playingTracksViewLabel.Bounds = New System.Drawing.Rectangle(140, 816, 32, 13)
        Me.playingTracksViewLabel.Name = "playingTracksViewLabel"
        Me.playingTracksViewLabel.Text = "view:"
        Me.headerBottomPanel.Bounds = New System.Drawing.Rectangle(24, 1213, 80, 13)
        Me.headerBottomPanel.Name = "headerBottomPanel"
        Me.headerBottomPanel.Text = "  bottom panel  "
        Me.headerBottomPanelLine.Bounds = New System.Drawing.Rectangle(11, 1222, 457, 1)
        Me.headerBottomPanelLine.Name = "headerBottomPanelLine"
        Me.mainPlayerLabel.Bounds = New System.Drawing.Rectangle(31, 1237, 63, 13)
        Me.mainPlayerLabel.Name = "mainPlayerLabel"
        Me.mainPlayerLabel.Text = "main player:"
        Me.mainPlayerBarLabel.Bounds = New System.Drawing.Rectangle(140, 1343, 68, 13)
        Me.mainPlayerBarLabel.Name = "mainPlayerBarLabel"
        Me.mainPlayerBarLabel.Text = "progress bar:"
        Me.mainPlayerProgressBarMiddle.Bounds = New System.Drawing.Rectangle(154, 1394, 127, 13)
        Me.mainPlayerProgressBarMiddle.GroupId = 1
        Me.mainPlayerProgressBarMiddle.Name = "mainPlayerProgressBarMiddle"
        Me.mainPlayerProgressBarMiddle.TabIndex = 304
        Me.mainPlayerProgressBarMiddle.Text = "progress bar in middle"
        Me.mainPlayerWaveBar.Bounds = New System.Drawing.Rectangle(154, 1360, 69, 13)
        Me.mainPlayerWaveBar.GroupId = 1
        Me.mainPlayerWaveBar.Name = "mainPlayerWaveBar"
        Me.mainPlayerWaveBar.TabIndex = 302
        Me.mainPlayerWaveBar.Text = "wave bar"
        Me.mainPlayerShowVisualisation.Bounds = New System.Drawing.Rectangle(140, 1275, 156, 13)
        Me.mainPlayerShowVisualisation.Name = "mainPlayerShowVisualisation"
        Me.mainPlayerShowVisualisation.TabIndex = 306
        Me.mainPlayerShowVisualisation.Text = "show spectrum visualisation"
        Me.mainPlayerProgressBarBelow.Bounds = New System.Drawing.Rectangle(154, 1411, 133, 13)
        Me.mainPlayerProgressBarBelow.GroupId = 1
        Me.mainPlayerProgressBarBelow.Name = "mainPlayerProgressBarBelow"
        Me.mainPlayerProgressBarBelow.TabIndex = 305
        Me.mainPlayerProgressBarBelow.Text = "progress bar on bottom"
        Me.mainPlayerProgressBarAbove.Bounds = New System.Drawing.Rectangle(154, 1377, 178, 13)
        Me.mainPlayerProgressBarAbove.GroupId = 1
        Me.mainPlayerProgressBarAbove.Name = "mainPlayerProgressBarAbove"
        Me.mainPlayerProgressBarAbove.TabIndex = 303
        Me.mainPlayerProgressBarAbove.Text = "progress bar above play controls"
        Me.mainPlayerFont.Bounds = New System.Drawing.Rectangle(140, 1253, 200, 19)
        Me.mainPlayerFont.Name = "mainPlayerFont"
        Me.mainPlayerEnlargeProgressBar.Bounds = New System.Drawing.Rectangle(155, 1430, 153, 13)
        Me.mainPlayerEnlargeProgressBar.Name = "mainPlayerEnlargeProgressBar"
        Me.mainPlayerEnlargeProgressBar.TabIndex = 309
        Me.mainPlayerEnlargeProgressBar.Text = "enlarge progress bar height"
        Me.mainPlayerShowRatings.Bounds = New System.Drawing.Rectangle(140, 1309, 106, 13)
        Me.mainPlayerShowRatings.Name = "mainPlayerShowRatings"
        Me.mainPlayerShowRatings.TabIndex = 308
        Me.mainPlayerShowRatings.Text = "show track rating"
        Me.mainPlayerFontOverride.Bounds = New System.Drawing.Rectangle(140, 1237, 83, 13)
        Me.mainPlayerFontOverride.Name = "mainPlayerFontOverride"
        Me.mainPlayerFontOverride.TabIndex = 310
        Me.mainPlayerFontOverride.Text = "custom font:"
        Me.mainPlayerShowLoveButton.Bounds = New System.Drawing.Rectangle(140, 1326, 180, 13)
        Me.mainPlayerShowLoveButton.Name = "mainPlayerShowLoveButton"
        Me.mainPlayerShowLoveButton.TabIndex = 309
        Me.mainPlayerShowLoveButton.Text = "show last.fm ""Love"" track button"
        Me.headerTopPanel.Bounds = New System.Drawing.Rectangle(24, 1498, 63, 13)
        Me.headerTopPanel.Name = "headerTopPanel"
        Me.headerTopPanel.Text = "  top panel  "
        Me.headerTopPanelLine.Bounds = New System.Drawing.Rectangle(11, 1507, 457, 1)
        Me.headerTopPanelLine.Name = "headerTopPanelLine"
        Me.statusBarLabel.Bounds = New System.Drawing.Rectangle(31, 1454, 56, 13)
        Me.statusBarLabel.Name = "statusBarLabel"
        Me.statusBarLabel.Text = "status bar:"
        Me.nowPlayingBar.Bounds = New System.Drawing.Rectangle(140, 795, 62, 13)
        Me.nowPlayingBar.Name = "nowPlayingBar"
        Me.nowPlayingBar.Text = "No Settings"
        Me.sideBarPlayerShowControls.Bounds = New System.Drawing.Rectangle(140, 1059, 134, 13)
        Me.sideBarPlayerShowControls.Name = "sideBarPlayerShowControls"
        Me.sideBarPlayerShowControls.TabIndex = 397
        Me.sideBarPlayerShowControls.Text = "show all player controls"
        Me.sideBarPlayerShowText.Bounds = New System.Drawing.Rectangle(140, 1011, 133, 13)
        Me.sideBarPlayerShowText.Name = "sideBarPlayerShowText"
        Me.sideBarPlayerShowText.TabIndex = 429
        Me.sideBarPlayerShowText.Text = "show playing track text"
        Me.navigatorShowMusicExplorer.Bounds = New System.Drawing.Rectangle(285, 403, 92, 13)
        Me.navigatorShowMusicExplorer.Name = "navigatorShowMusicExplorer"
        Me.navigatorShowMusicExplorer.TabIndex = 462
        Me.navigatorShowMusicExplorer.Text = "music explorer"
        Me.navigatorShowNowPlaying.Bounds = New System.Drawing.Rectangle(158, 403, 81, 13)
        Me.navigatorShowNowPlaying.Name = "navigatorShowNowPlaying"
        Me.navigatorShowNowPlaying.TabIndex = 461
        Me.navigatorShowNowPlaying.Text = "now playing"
        Me.thumbBrowserHideInPlaylists.Bounds = New System.Drawing.Rectangle(141, 597, 99, 13)
        Me.thumbBrowserHideInPlaylists.Name = "thumbBrowserHideInPlaylists"
        Me.thumbBrowserHideInPlaylists.TabIndex = 476
        Me.thumbBrowserHideInPlaylists.Text = "hide for playlists"
        Me.navigatorShowAutoDj.Bounds = New System.Drawing.Rectangle(158, 435, 57, 13)
        Me.navigatorShowAutoDj.Name = "navigatorShowAutoDj"
        Me.navigatorShowAutoDj.TabIndex = 494
        Me.navigatorShowAutoDj.Text = "auto-dj"
        Me.navigatorShowPlaylistManager.Bounds = New System.Drawing.Rectangle(285, 435, 96, 13)
        Me.navigatorShowPlaylistManager.Name = "navigatorShowPlaylistManager"
        Me.navigatorShowPlaylistManager.TabIndex = 495
        Me.navigatorShowPlaylistManager.Text = "playlist explorer"
        Me.defaultScrollBarsLabel.Bounds = New System.Drawing.Rectangle(31, 69, 54, 13)
        Me.defaultScrollBarsLabel.Name = "defaultScrollBarsLabel"
        Me.defaultScrollBarsLabel.Text = "scrollbars:"
        Me.defaultScrollBarsNarrow.Bounds = New System.Drawing.Rectangle(140, 69, 104, 13)
        Me.defaultScrollBarsNarrow.Name = "defaultScrollBarsNarrow"
        Me.defaultScrollBarsNarrow.TabIndex = 3
        Me.defaultScrollBarsNarrow.Text = "narrow scrollbars"
        Me.headerRightMain.Bounds = New System.Drawing.Rectangle(24, 734, 93, 13)
        Me.headerRightMain.Name = "headerRightMain"
        Me.headerRightMain.Text = "  right main panel  "
        Me.headerRightMainLine.Bounds = New System.Drawing.Rectangle(11, 743, 457, 1)
        Me.headerRightMainLine.Name = "headerRightMainLine"
        Me.sideBarPlayerShowProgressBar.Bounds = New System.Drawing.Rectangle(140, 1043, 111, 13)
        Me.sideBarPlayerShowProgressBar.Name = "sideBarPlayerShowProgressBar"
        Me.sideBarPlayerShowProgressBar.TabIndex = 557
        Me.sideBarPlayerShowProgressBar.Text = "show progress bar"
        Me.playingTracksCustomiseButton.Bounds = New System.Drawing.Rectangle(171, 835, 110, 19)
        Me.playingTracksCustomiseButton.Name = "playingTracksCustomiseButton"
        Me.playingTracksCustomiseButton.Text = "Customise Layout"
        Me.statusBarShowStats.Bounds = New System.Drawing.Rectangle(140, 1471, 137, 13)
        Me.statusBarShowStats.Name = "statusBarShowStats"
        Me.statusBarShowStats.TabIndex = 590
        Me.statusBarShowStats.Text = "show summary statistics"
        Me.sideBarPlayerShowDuration.Bounds = New System.Drawing.Rectangle(140, 1027, 113, 13)
        Me.sideBarPlayerShowDuration.Name = "sideBarPlayerShowDuration"
        Me.sideBarPlayerShowDuration.TabIndex = 635
        Me.sideBarPlayerShowDuration.Text = "show play duration"
        Me.panelHeaderHideBar.Bounds = New System.Drawing.Rectangle(140, 283, 133, 13)
        Me.panelHeaderHideBar.Name = "panelHeaderHideBar"
        Me.panelHeaderHideBar.TabIndex = 20
        Me.panelHeaderHideBar.Text = "hide panels header bar"
        Me.tabsBarStyle.Bounds = New System.Drawing.Rectangle(140, 177, 200, 19)
        Me.tabsBarStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.tabsBarStyle.Name = "tabsBarStyle"
        Me.tabsBarStyle.TabIndex = 12
        Me.tabsBarStyleLabel.Bounds = New System.Drawing.Rectangle(349, 179, 28, 13)
        Me.tabsBarStyleLabel.Name = "tabsBarStyleLabel"
        Me.tabsBarStyleLabel.Text = "style"
        Me.tabsBarFontDefault.Bounds = New System.Drawing.Rectangle(140, 216, 200, 19)
        Me.tabsBarFontDefault.Name = "tabsBarFontDefault"
        Me.tabsBarFontOverride.Bounds = New System.Drawing.Rectangle(140, 199, 80, 13)
        Me.tabsBarFontOverride.Name = "tabsBarFontOverride"
        Me.tabsBarFontOverride.TabIndex = 13
        Me.tabsBarFontOverride.Text = "custom font"
        Me.tabsBarFontHighlight.Bounds = New System.Drawing.Rectangle(140, 234, 200, 19)
        Me.tabsBarFontHighlight.Name = "tabsBarFontHighlight"
        Me.tabsBarFontInactiveLabel.Bounds = New System.Drawing.Rectangle(349, 218, 62, 13)
        Me.tabsBarFontInactiveLabel.Name = "tabsBarFontInactiveLabel"
        Me.tabsBarFontInactiveLabel.Text = "inactive tab"
        Me.tabsBarFontActiveLabel.Bounds = New System.Drawing.Rectangle(349, 236, 54, 13)
        Me.tabsBarFontActiveLabel.Name = "tabsBarFontActiveLabel"
        Me.tabsBarFontActiveLabel.Text = "active tab"
        Me.defaultArtistPicturesCrop.Bounds = New System.Drawing.Rectangle(140, 87, 95, 13)
        Me.defaultArtistPicturesCrop.Name = "defaultArtistPicturesCrop"
        Me.defaultArtistPicturesCrop.TabIndex = 4
        Me.defaultArtistPicturesCrop.Text = "crop to a circle"
        Me.defaultArtistPicturesLabel.Bounds = New System.Drawing.Rectangle(31, 87, 72, 13)
        Me.defaultArtistPicturesLabel.Name = "defaultArtistPicturesLabel"
        Me.defaultArtistPicturesLabel.Text = "artist pictures:"
        Me.mainPlayerShowAlbumCover.Bounds = New System.Drawing.Rectangle(140, 1292, 111, 13)
        Me.mainPlayerShowAlbumCover.Name = "mainPlayerShowAlbumCover"
        Me.mainPlayerShowAlbumCover.TabIndex = 307
        Me.mainPlayerShowAlbumCover.Text = "show album cover"
        Me.spectrumType.Bounds = New System.Drawing.Rectangle(140, 944, 200, 19)
        Me.spectrumType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.spectrumType.Name = "spectrumType"
        Me.spectrumType.TabIndex = 217
        Me.volume.Bounds = New System.Drawing.Rectangle(140, 1141, 62, 13)
        Me.volume.Name = "volume"
        Me.volume.Text = "No Settings"
        Me.volumeLabel.Bounds = New System.Drawing.Rectangle(31, 1141, 90, 13)
        Me.volumeLabel.Name = "volumeLabel"
        Me.volumeLabel.Text = "volume visualiser:"
        Me.visualiser.Bounds = New System.Drawing.Rectangle(140, 1160, 62, 13)
        Me.visualiser.Name = "visualiser"
        Me.visualiser.Text = "No Settings"
        Me.visualiserLabel.Bounds = New System.Drawing.Rectangle(31, 1160, 91, 13)
        Me.visualiserLabel.Name = "visualiserLabel"
        Me.visualiserLabel.Text = "graphic visualiser:"
        Me.playlists.Bounds = New System.Drawing.Rectangle(140, 1179, 62, 13)
        Me.playlists.Name = "playlists"
        Me.playlists.Text = "No Settings"
        Me.playlistsLabel.Bounds = New System.Drawing.Rectangle(31, 1179, 84, 13)
        Me.playlistsLabel.Name = "playlistsLabel"
        Me.playlistsLabel.Text = "playlist directory:"
        Me.folderBrowser.Bounds = New System.Drawing.Rectangle(140, 1198, 62, 13)
        Me.folderBrowser.Name = "folderBrowser"
        Me.folderBrowser.Text = "No Settings"
        Me.folderBrowserLabel.Bounds = New System.Drawing.Rectangle(31, 1198, 76, 13)
        Me.folderBrowserLabel.Name = "folderBrowserLabel"
        Me.folderBrowserLabel.Text = "folder browser:"
        Me.statusBarShowFlipButtons.Bounds = New System.Drawing.Rectangle(140, 1454, 225, 13)
        Me.statusBarShowFlipButtons.Name = "statusBarShowFlipButtons"
        Me.statusBarShowFlipButtons.TabIndex = 676
        Me.statusBarShowFlipButtons.Text = "show buttons (open/ close sidebar panels)"
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.folderBrowser)
        Me.Controls.Add(Me.folderBrowserLabel)
        Me.Controls.Add(Me.statusBarShowStats)
        Me.Controls.Add(Me.statusBarShowFlipButtons)
        Me.Controls.Add(Me.statusBarLabel)
        Me.Controls.Add(Me.mainPlayerEnlargeProgressBar)
        Me.Controls.Add(Me.mainPlayerProgressBarBelow)
        Me.Controls.Add(Me.mainPlayerProgressBarMiddle)
        Me.Controls.Add(Me.mainPlayerProgressBarAbove)
        Me.Controls.Add(Me.mainPlayerWaveBar)
        Me.Controls.Add(Me.mainPlayerBarLabel)
        Me.Controls.Add(Me.mainPlayerShowLoveButton)
        Me.Controls.Add(Me.mainPlayerShowRatings)
        Me.Controls.Add(Me.mainPlayerShowAlbumCover)
        Me.Controls.Add(Me.mainPlayerShowVisualisation)
        Me.Controls.Add(Me.mainPlayerFont)
        Me.Controls.Add(Me.mainPlayerFontOverride)
        Me.Controls.Add(Me.mainPlayerLabel)
        Me.Controls.Add(Me.headerTopPanel)
        Me.Controls.Add(Me.headerTopPanelLine)
        Me.Controls.Add(Me.headerBottomPanel)
        Me.Controls.Add(Me.headerBottomPanelLine)
        Me.Controls.Add(Me.playlists)
        Me.Controls.Add(Me.playlistsLabel)
        Me.Controls.Add(Me.visualiser)
        Me.Controls.Add(Me.visualiserLabel)
        Me.Controls.Add(Me.volume)
        Me.Controls.Add(Me.volumeLabel)
        Me.Controls.Add(Me.artistBio)
        Me.Controls.Add(Me.artistBioLabel)
        Me.Controls.Add(Me.artistPicture)
        Me.Controls.Add(Me.artistPictureLabel)
        Me.Controls.Add(Me.albumArtwork)
        Me.Controls.Add(Me.albumArtworkLabel)
        Me.Controls.Add(Me.sideBarPlayerShowControls)
        Me.Controls.Add(Me.sideBarPlayerShowProgressBar)
        Me.Controls.Add(Me.sideBarPlayerShowDuration)
        Me.Controls.Add(Me.sideBarPlayerShowText)
        Me.Controls.Add(Me.sideBarPlayerLabel)
        Me.Controls.Add(Me.waveBarSizeLabel)
        Me.Controls.Add(Me.waveBarSize)
        Me.Controls.Add(Me.waveBarLabel)
        Me.Controls.Add(Me.spectrumSizeLabel)
        Me.Controls.Add(Me.spectrumSize)
        Me.Controls.Add(Me.spectrumType)
        Me.Controls.Add(Me.spectrumLabel)
        Me.Controls.Add(Me.lyricsCustomColour)
        Me.Controls.Add(Me.lyricsCustomFont)
        Me.Controls.Add(Me.lyricsCustomFontEnabled)
        Me.Controls.Add(Me.lyricsLabel)
        Me.Controls.Add(Me.trackInfoCustomise)
        Me.Controls.Add(Me.trackInfoLabel)
        Me.Controls.Add(Me.playingTracksCustomiseButton)
        Me.Controls.Add(Me.playingTracksView)
        Me.Controls.Add(Me.playingTracksViewLabel)
        Me.Controls.Add(Me.playingTracksLabel)
        Me.Controls.Add(Me.nowPlayingBar)
        Me.Controls.Add(Me.nowPlayingBarLabel)
        Me.Controls.Add(Me.filesCustomiseView)
        Me.Controls.Add(Me.filesLabel)
        Me.Controls.Add(Me.columnBrowserShowTrackCount)
        Me.Controls.Add(Me.columnBrowserNotPlaylists)
        Me.Controls.Add(Me.columnBrowserDock)
        Me.Controls.Add(Me.columnBrowserLabel)
        Me.Controls.Add(Me.thumbBrowserHideInPlaylists)
        Me.Controls.Add(Me.thumbBrowserCategory)
        Me.Controls.Add(Me.thumbBrowserLabel)
        Me.Controls.Add(Me.libraryExplorerShowCount)
        Me.Controls.Add(Me.libraryExplorerGroupByButton)
        Me.Controls.Add(Me.libraryExplorerGrouping)
        Me.Controls.Add(Me.libraryExplorerGroupingLabel)
        Me.Controls.Add(Me.libraryExplorerLabel)
        Me.Controls.Add(Me.azJumpBarOrientation)
        Me.Controls.Add(Me.azJumpBarLabel)
        Me.Controls.Add(Me.navigatorShowComputer)
        Me.Controls.Add(Me.navigatorShowServices)
        Me.Controls.Add(Me.navigatorShowPlaylistManager)
        Me.Controls.Add(Me.navigatorShowAutoDj)
        Me.Controls.Add(Me.navigatorShowPlaylists)
        Me.Controls.Add(Me.navigatorShowMusicExplorer)
        Me.Controls.Add(Me.navigatorShowNowPlaying)
        Me.Controls.Add(Me.navigatorShowHistory)
        Me.Controls.Add(Me.navigatorShowVideo)
        Me.Controls.Add(Me.navigatorShowInbox)
        Me.Controls.Add(Me.navigatorShowAudioBooks)
        Me.Controls.Add(Me.navigatorShowBookmarks)
        Me.Controls.Add(Me.navigatorShowPodcasts)
        Me.Controls.Add(Me.navigatorShowRadio)
        Me.Controls.Add(Me.navigatorShowMusic)
        Me.Controls.Add(Me.navigatorShowTabs)
        Me.Controls.Add(Me.navigatorLabel)
        Me.Controls.Add(Me.panelHeaderHideBar)
        Me.Controls.Add(Me.commandButtonsEdit)
        Me.Controls.Add(Me.commandButtonsLabel)
        Me.Controls.Add(Me.tabsBarFontActiveLabel)
        Me.Controls.Add(Me.tabsBarFontHighlight)
        Me.Controls.Add(Me.tabsBarFontInactiveLabel)
        Me.Controls.Add(Me.tabsBarFontDefault)
        Me.Controls.Add(Me.tabsBarFontOverride)
        Me.Controls.Add(Me.tabsBarStyleLabel)
        Me.Controls.Add(Me.tabsBarStyle)
        Me.Controls.Add(Me.tabsBarDock)
        Me.Controls.Add(Me.tabsBarDockLabel)
        Me.Controls.Add(Me.mainMenuDock)
        Me.Controls.Add(Me.mainMenuDockLabel)
        Me.Controls.Add(Me.defaultArtistPicturesCrop)
        Me.Controls.Add(Me.defaultArtistPicturesLabel)
        Me.Controls.Add(Me.defaultScrollBarsNarrow)
        Me.Controls.Add(Me.defaultScrollBarsLabel)
        Me.Controls.Add(Me.defaultFontBox)
        Me.Controls.Add(Me.defaultFontOverride)
        Me.Controls.Add(Me.defaultFontPrompt)
        Me.Controls.Add(Me.headerRightSidebar)
        Me.Controls.Add(Me.headerRightSidebarLine)
        Me.Controls.Add(Me.headerRightMain)
        Me.Controls.Add(Me.headerRightMainLine)
        Me.Controls.Add(Me.headerMainPanel)
        Me.Controls.Add(Me.headerMainPanelLine)
        Me.Controls.Add(Me.headerLeftMain)
        Me.Controls.Add(Me.headerLeftMainLine)
        Me.Controls.Add(Me.headerLeftSidebar)
        Me.Controls.Add(Me.headerLeftSidebarLine)
        Me.Controls.Add(Me.headerHeaderBar)
        Me.Controls.Add(Me.headerHeaderBarLine)
        Me.Controls.Add(Me.headerGeneral)
        Me.Controls.Add(Me.headerGeneralLine)
        Me.Name = "MusicBeePanelSettings"
        Me.Size = New System.Drawing.Size(468, 1600)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
