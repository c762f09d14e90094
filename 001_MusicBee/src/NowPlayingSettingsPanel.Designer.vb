Imports MusicBee.Controls

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class NowPlayingSettingsPanel
    Inherits DesignerPanel

#Region "Windows Form Designer generated code"

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.closeButton = New Controls.Button()
        Me.showArtistBio = New Controls.RadioButton()
        Me.nowPlayingThumbAndDetail = New Controls.RadioButton()
        Me.nowPlayingAlbumAndTracks = New Controls.RadioButton()
        Me.lyricsCustomColour = New Controls.CheckBox()
        Me.showLyrics = New Controls.RadioButton()
        Me.lyricsFont = New Controls.FontSelectorBox()
        Me.actionButton = New Controls.Button()
        Me.nowPlayingTrackDetails = New Controls.RadioButton()
        Me.fromFlickr = New Controls.CheckBox()
        Me.backgroundFeatureLabel = New Controls.Label()
        Me.artistPicturesFromWeb = New Controls.CheckBox()
        Me.overrideLyricsFont = New Controls.CheckBox()
        Me.overlayRightSidebar = New Controls.CheckBox()
        Me.nowPlayingLayoutLabel = New Controls.Label()
        Me.showNowPlayingList = New Controls.RadioButton()
        Me.showVisualiser = New Controls.CheckBox()
        Me.applyButton = New Controls.Button()
        Me.showLeftPanel = New Controls.CheckBox()
        Me.showRightPanel = New Controls.CheckBox()
        Me.showRightSidebar = New Controls.Label()
        Me.showLyricsLeft = New Controls.RadioButton()
        Me.showArtistBioLeft = New Controls.RadioButton()
        Me.showArtistBioRight = New Controls.RadioButton()
        Me.showLyricsRight = New Controls.RadioButton()
        Me.showTrackInfo = New Controls.CheckBox()
        Me.currentTabOveridesLabel = New Controls.Label()
        Me.playingTracksLayoutButton = New Controls.Button()
        Me.showSidebarPlayer = New Controls.CheckBox()
        Me.SuspendLayout()
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(731, 465, 75, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Close"
        '
        'showArtistBio
        '
        Me.showArtistBio.Bounds = New System.Drawing.Rectangle(398, 147, 96, 13)
        Me.showArtistBio.GroupId = 5
        Me.showArtistBio.Name = "showArtistBio"
        Me.showArtistBio.TabIndex = 60
        Me.showArtistBio.Text = "artist biography"
        '
        'nowPlayingThumbAndDetail
        '
        Me.nowPlayingThumbAndDetail.Bounds = New System.Drawing.Rectangle(466, 108, 119, 13)
        Me.nowPlayingThumbAndDetail.GroupId = 6
        Me.nowPlayingThumbAndDetail.Name = "nowPlayingThumbAndDetail"
        Me.nowPlayingThumbAndDetail.TabIndex = 54
        Me.nowPlayingThumbAndDetail.Text = "track with thumbnail"
        '
        'nowPlayingAlbumAndTracks
        '
        Me.nowPlayingAlbumAndTracks.Bounds = New System.Drawing.Rectangle(466, 127, 106, 13)
        Me.nowPlayingAlbumAndTracks.GroupId = 6
        Me.nowPlayingAlbumAndTracks.Name = "nowPlayingAlbumAndTracks"
        Me.nowPlayingAlbumAndTracks.TabIndex = 55
        Me.nowPlayingAlbumAndTracks.Text = "album and tracks"
        '
        'lyricsCustomColour
        '
        Me.lyricsCustomColour.Bounds = New System.Drawing.Rectangle(418, 183, 194, 13)
        Me.lyricsCustomColour.Name = "lyricsCustomColour"
        Me.lyricsCustomColour.TabIndex = 62
        Me.lyricsCustomColour.Text = "use custom color for highlighted text"
        '
        'showLyrics
        '
        Me.showLyrics.Bounds = New System.Drawing.Rectangle(398, 166, 48, 13)
        Me.showLyrics.GroupId = 5
        Me.showLyrics.Name = "showLyrics"
        Me.showLyrics.TabIndex = 61
        Me.showLyrics.Text = "lyrics"
        '
        'lyricsFont
        '
        Me.lyricsFont.Bounds = New System.Drawing.Rectangle(536, 201, 210, 19)
        Me.lyricsFont.Name = "lyricsFont"
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(646, 465, 75, 21)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Save"
        '
        'nowPlayingTrackDetails
        '
        Me.nowPlayingTrackDetails.Bounds = New System.Drawing.Rectangle(466, 89, 82, 13)
        Me.nowPlayingTrackDetails.GroupId = 6
        Me.nowPlayingTrackDetails.Name = "nowPlayingTrackDetails"
        Me.nowPlayingTrackDetails.TabIndex = 53
        Me.nowPlayingTrackDetails.Text = "track details"
        '
        'fromFlickr
        '
        Me.fromFlickr.Bounds = New System.Drawing.Rectangle(213, 82, 70, 13)
        Me.fromFlickr.Name = "fromFlickr"
        Me.fromFlickr.TabIndex = 11
        Me.fromFlickr.Text = "flickr.com"
        '
        'backgroundFeatureLabel
        '
        Me.backgroundFeatureLabel.Bounds = New System.Drawing.Rectangle(17, 63, 61, 13)
        Me.backgroundFeatureLabel.Name = "backgroundFeatureLabel"
        Me.backgroundFeatureLabel.Text = "main panel:"
        '
        'artistPicturesFromWeb
        '
        Me.artistPicturesFromWeb.Bounds = New System.Drawing.Rectangle(34, 82, 169, 13)
        Me.artistPicturesFromWeb.Name = "artistPicturesFromWeb"
        Me.artistPicturesFromWeb.TabIndex = 10
        Me.artistPicturesFromWeb.Text = "retrieve web pictures - include:"
        '
        'overrideLyricsFont
        '
        Me.overrideLyricsFont.Bounds = New System.Drawing.Rectangle(418, 202, 103, 13)
        Me.overrideLyricsFont.Name = "overrideLyricsFont"
        Me.overrideLyricsFont.TabIndex = 63
        Me.overrideLyricsFont.Text = "use custom font:"
        '
        'overlayRightSidebar
        '
        Me.overlayRightSidebar.Bounds = New System.Drawing.Rectangle(398, 33, 257, 13)
        Me.overlayRightSidebar.Name = "overlayRightSidebar"
        Me.overlayRightSidebar.TabIndex = 50
        Me.overlayRightSidebar.Text = "overlay right sidebar onto the background feature"
        '
        'nowPlayingLayoutLabel
        '
        Me.nowPlayingLayoutLabel.Bounds = New System.Drawing.Rectangle(418, 89, 32, 13)
        Me.nowPlayingLayoutLabel.Name = "nowPlayingLayoutLabel"
        Me.nowPlayingLayoutLabel.Text = "view:"
        '
        'showNowPlayingList
        '
        Me.showNowPlayingList.Bounds = New System.Drawing.Rectangle(398, 70, 90, 13)
        Me.showNowPlayingList.GroupId = 5
        Me.showNowPlayingList.Name = "showNowPlayingList"
        Me.showNowPlayingList.TabIndex = 52
        Me.showNowPlayingList.Text = "playing tracks"
        '
        'showVisualiser
        '
        Me.showVisualiser.Bounds = New System.Drawing.Rectangle(34, 101, 96, 13)
        Me.showVisualiser.Name = "showVisualiser"
        Me.showVisualiser.TabIndex = 12
        Me.showVisualiser.Text = "show visualiser"
        '
        'applyButton
        '
        Me.applyButton.Bounds = New System.Drawing.Rectangle(561, 465, 75, 21)
        Me.applyButton.Name = "applyButton"
        Me.applyButton.Text = "Apply"
        '
        'showLeftPanel
        '
        Me.showLeftPanel.Bounds = New System.Drawing.Rectangle(17, 13, 96, 13)
        Me.showLeftPanel.Name = "showLeftPanel"
        Me.showLeftPanel.TabIndex = 1
        Me.showLeftPanel.Text = "left main panel:"
        '
        'showRightPanel
        '
        Me.showRightPanel.Bounds = New System.Drawing.Rectangle(17, 134, 102, 13)
        Me.showRightPanel.Name = "showRightPanel"
        Me.showRightPanel.TabIndex = 20
        Me.showRightPanel.Text = "right main panel:"
        '
        'showRightSidebar
        '
        Me.showRightSidebar.Bounds = New System.Drawing.Rectangle(376, 13, 67, 13)
        Me.showRightSidebar.Name = "showRightSidebar"
        Me.showRightSidebar.Text = "right sidebar:"
        '
        'showLyricsLeft
        '
        Me.showLyricsLeft.Bounds = New System.Drawing.Rectangle(33, 32, 48, 13)
        Me.showLyricsLeft.Enabled = False
        Me.showLyricsLeft.GroupId = 2
        Me.showLyricsLeft.Name = "showLyricsLeft"
        Me.showLyricsLeft.TabIndex = 2
        Me.showLyricsLeft.Text = "lyrics"
        '
        'showArtistBioLeft
        '
        Me.showArtistBioLeft.Bounds = New System.Drawing.Rectangle(90, 32, 96, 13)
        Me.showArtistBioLeft.Enabled = False
        Me.showArtistBioLeft.GroupId = 2
        Me.showArtistBioLeft.Name = "showArtistBioLeft"
        Me.showArtistBioLeft.TabIndex = 3
        Me.showArtistBioLeft.Text = "artist biography"
        '
        'showArtistBioRight
        '
        Me.showArtistBioRight.Bounds = New System.Drawing.Rectangle(90, 153, 96, 13)
        Me.showArtistBioRight.Enabled = False
        Me.showArtistBioRight.GroupId = 3
        Me.showArtistBioRight.Name = "showArtistBioRight"
        Me.showArtistBioRight.TabIndex = 22
        Me.showArtistBioRight.Text = "artist biography"
        '
        'showLyricsRight
        '
        Me.showLyricsRight.Bounds = New System.Drawing.Rectangle(33, 153, 48, 13)
        Me.showLyricsRight.Enabled = False
        Me.showLyricsRight.GroupId = 3
        Me.showLyricsRight.Name = "showLyricsRight"
        Me.showLyricsRight.TabIndex = 21
        Me.showLyricsRight.Text = "lyrics"
        '
        'showTrackInfo
        '
        Me.showTrackInfo.Bounds = New System.Drawing.Rectangle(398, 226, 160, 13)
        Me.showTrackInfo.Name = "showTrackInfo"
        Me.showTrackInfo.TabIndex = 100
        Me.showTrackInfo.Text = "show track information panel"
        '
        'currentTabOveridesLabel
        '
        Me.currentTabOveridesLabel.Bounds = New System.Drawing.Rectangle(17, 225, 189, 13)
        Me.currentTabOveridesLabel.Name = "currentTabOveridesLabel"
        Me.currentTabOveridesLabel.Text = "Overrides for the current MusicBee tab"
        '
        'playingTracksLayoutButton
        '
        Me.playingTracksLayoutButton.Bounds = New System.Drawing.Rectangle(627, 89, 110, 19)
        Me.playingTracksLayoutButton.Name = "playingTracksLayoutButton"
        Me.playingTracksLayoutButton.Text = "Customise Layout"
        '
        'showSidebarPlayer
        '
        Me.showSidebarPlayer.Bounds = New System.Drawing.Rectangle(398, 51, 121, 13)
        Me.showSidebarPlayer.Name = "showSidebarPlayer"
        Me.showSidebarPlayer.TabIndex = 51
        Me.showSidebarPlayer.Text = "show player controls"
        '
        'NowPlayingSettingsPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.showSidebarPlayer)
        Me.Controls.Add(Me.playingTracksLayoutButton)
        Me.Controls.Add(Me.currentTabOveridesLabel)
        Me.Controls.Add(Me.showVisualiser)
        Me.Controls.Add(Me.showTrackInfo)
        Me.Controls.Add(Me.showArtistBioRight)
        Me.Controls.Add(Me.showLyricsRight)
        Me.Controls.Add(Me.showArtistBioLeft)
        Me.Controls.Add(Me.showLyricsLeft)
        Me.Controls.Add(Me.showRightSidebar)
        Me.Controls.Add(Me.showRightPanel)
        Me.Controls.Add(Me.showLeftPanel)
        Me.Controls.Add(Me.applyButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.showArtistBio)
        Me.Controls.Add(Me.nowPlayingThumbAndDetail)
        Me.Controls.Add(Me.nowPlayingAlbumAndTracks)
        Me.Controls.Add(Me.lyricsCustomColour)
        Me.Controls.Add(Me.showLyrics)
        Me.Controls.Add(Me.lyricsFont)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.nowPlayingTrackDetails)
        Me.Controls.Add(Me.fromFlickr)
        Me.Controls.Add(Me.backgroundFeatureLabel)
        Me.Controls.Add(Me.artistPicturesFromWeb)
        Me.Controls.Add(Me.overrideLyricsFont)
        Me.Controls.Add(Me.overlayRightSidebar)
        Me.Controls.Add(Me.nowPlayingLayoutLabel)
        Me.Controls.Add(Me.showNowPlayingList)
        Me.Name = "NowPlayingSettingsPanel"
        Me.Size = New System.Drawing.Size(830, 501)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private closeButton As Button
    Private showArtistBio As RadioButton
    Private nowPlayingThumbAndDetail As RadioButton
    Private nowPlayingAlbumAndTracks As RadioButton
    Private lyricsCustomColour As CheckBox
    Private showLyrics As RadioButton
    Private lyricsFont As FontSelectorBox
    Private actionButton As Button
    Private nowPlayingTrackDetails As RadioButton
    Private fromFlickr As CheckBox
    Private backgroundFeatureLabel As Label
    Private artistPicturesFromWeb As CheckBox
    Private overrideLyricsFont As CheckBox
    Private overlayRightSidebar As CheckBox
    Private nowPlayingLayoutLabel As Label
    Private showNowPlayingList As RadioButton
    Private showVisualiser As CheckBox
    Private applyButton As Button
    Private showLeftPanel As CheckBox
    Private showRightPanel As CheckBox
    Private showRightSidebar As Label
    Private showLyricsLeft As RadioButton
    Private showArtistBioLeft As RadioButton
    Private showArtistBioRight As RadioButton
    Private showLyricsRight As RadioButton
    Private showTrackInfo As CheckBox
    Private currentTabOveridesLabel As Label
    Private playingTracksLayoutButton As Button
    Private showSidebarPlayer As CheckBox
#End Region

End Class
