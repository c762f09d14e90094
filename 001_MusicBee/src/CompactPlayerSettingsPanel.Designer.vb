<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class CompactPlayerSettingsPanel
Inherits Controls.DesignerPanel

#Region " Component Designer generated code "

        Private applyButton As Controls.Button
        Private closeButton As Controls.Button
        Private showLastFmLove As Controls.CheckBox
        Private showTrackRating As Controls.CheckBox
        Private showArtistBio As Controls.CheckBox
        Private nowPlayingThumbAndDetail As Controls.RadioButton
        Private nowPlayingAlbumAndTracks As Controls.RadioButton
        Private playerPanelLabel As Controls.Label
        Private lyricsCustomColour As Controls.CheckBox
        Private showLyrics As Controls.CheckBox
        Private lyricsFont As Controls.FontSelectorBox
        Private showVisualiser As Controls.CheckBox
        Private actionButton As Controls.Button
        Private nowPlayingTrackDetails As Controls.RadioButton
        Private albumCoverSizePanel As Controls.Panel
        Private mediumAlbumCover As Controls.RadioButton
        Private viewRightLabel As Controls.Label
        Private showAlbumCover As Controls.CheckBox
        Private playerOptionsPanel As Controls.Panel
        Private progressBarMiddle As Controls.RadioButton
        Private showWaveBar As Controls.RadioButton
        Private fromFlickr As Controls.CheckBox
        Private backgroundArtist As Controls.RadioButton
        Private backgroundFeatureLabel As Controls.Label
        Private artistPicturesFromWeb As Controls.CheckBox
        Private hideWindowsCaptionBar As Controls.CheckBox
        Private overrideLyricsFont As Controls.CheckBox
        Private backgroundAlbumCover As Controls.RadioButton
        Private backgroundColourMix As Controls.RadioButton
        Private backgroundTheatreSkin As Controls.RadioButton
        Private nowPlayingInfoLabel As Controls.Label
        Private theaterSkin As Controls.ComboBox
        Private overlayPanels As Controls.CheckBox
        Private nowPlayingLayoutLabel As Controls.Label
        Private showNowPlayingList As Controls.CheckBox
        Private applicationMinimiseTo As Controls.ComboBox
        Private applicationMinimiseToLabel As Controls.Label
        Private applicationOpacity As Controls.Tracker
        Private applicationOpaqueLabel As Controls.Label
        Private applicationTransparentLabel As Controls.Label
        Private applicationLabel As Controls.Label
        Private largeAlbumCover As Controls.RadioButton
        Private backgroundPlaylist As Controls.RadioButton
        Private smallAlbumCover As Controls.RadioButton
        Private trackInfoButton As Controls.Button

        ' NOTE: The following procedure is required by the Component Designer
        ' It can be modified using the Component Designer.
        ' Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.applyButton = New Controls.Button()
            Me.closeButton = New Controls.Button()
            Me.showLastFmLove = New Controls.CheckBox()
            Me.showTrackRating = New Controls.CheckBox()
            Me.showArtistBio = New Controls.CheckBox()
            Me.nowPlayingThumbAndDetail = New Controls.RadioButton()
            Me.nowPlayingAlbumAndTracks = New Controls.RadioButton()
            Me.playerPanelLabel = New Controls.Label()
            Me.lyricsCustomColour = New Controls.CheckBox()
            Me.showLyrics = New Controls.CheckBox()
            Me.lyricsFont = New Controls.FontSelectorBox()
            Me.showVisualiser = New Controls.CheckBox()
            Me.actionButton = New Controls.Button()
            Me.nowPlayingTrackDetails = New Controls.RadioButton()
            Me.albumCoverSizePanel = New Controls.Panel()
            Me.smallAlbumCover = New Controls.RadioButton()
            Me.mediumAlbumCover = New Controls.RadioButton()
            Me.largeAlbumCover = New Controls.RadioButton()
            Me.viewRightLabel = New Controls.Label()
            Me.showAlbumCover = New Controls.CheckBox()
            Me.playerOptionsPanel = New Controls.Panel()
            Me.progressBarMiddle = New Controls.RadioButton()
            Me.showWaveBar = New Controls.RadioButton()
            Me.fromFlickr = New Controls.CheckBox()
            Me.backgroundArtist = New Controls.RadioButton()
            Me.backgroundFeatureLabel = New Controls.Label()
            Me.artistPicturesFromWeb = New Controls.CheckBox()
            Me.hideWindowsCaptionBar = New Controls.CheckBox()
            Me.overrideLyricsFont = New Controls.CheckBox()
            Me.backgroundAlbumCover = New Controls.RadioButton()
            Me.backgroundColourMix = New Controls.RadioButton()
            Me.backgroundTheatreSkin = New Controls.RadioButton()
            Me.nowPlayingInfoLabel = New Controls.Label()
            Me.theaterSkin = New Controls.ComboBox()
            Me.overlayPanels = New Controls.CheckBox()
            Me.nowPlayingLayoutLabel = New Controls.Label()
            Me.showNowPlayingList = New Controls.CheckBox()
            Me.applicationMinimiseTo = New Controls.ComboBox()
            Me.applicationMinimiseToLabel = New Controls.Label()
            Me.applicationOpacity = New Controls.Tracker()
            Me.applicationOpaqueLabel = New Controls.Label()
            Me.applicationTransparentLabel = New Controls.Label()
            Me.applicationLabel = New Controls.Label()
            Me.backgroundPlaylist = New Controls.RadioButton()
            Me.trackInfoButton = New Controls.Button()
            Me.albumCoverSizePanel.SuspendLayout()
            Me.playerOptionsPanel.SuspendLayout()
            Me.SuspendLayout()
            '
            'applyButton
            '
            Me.applyButton.Bounds = New System.Drawing.Rectangle(286, 561, 75, 21)
            Me.applyButton.Name = "applyButton"
            Me.applyButton.Text = "Apply"
            '
            'closeButton
            '
            Me.closeButton.Bounds = New System.Drawing.Rectangle(456, 561, 75, 21)
            Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.closeButton.Name = "closeButton"
            Me.closeButton.Text = "Close"
            '
            'showLastFmLove
            '
            Me.showLastFmLove.Bounds = New System.Drawing.Rectangle(0, 37, 88, 13)
            Me.showLastFmLove.Name = "showLastFmLove"
            Me.showLastFmLove.TabIndex = 302
            Me.showLastFmLove.Text = "last.fm ""love"""
            '
            'showTrackRating
            '
            Me.showTrackRating.Bounds = New System.Drawing.Rectangle(103, 37, 78, 13)
            Me.showTrackRating.Name = "showTrackRating"
            Me.showTrackRating.TabIndex = 303
            Me.showTrackRating.Text = "track rating"
            '
            'showArtistBio
            '
            Me.showArtistBio.Bounds = New System.Drawing.Rectangle(34, 368, 96, 13)
            Me.showArtistBio.Name = "showArtistBio"
            Me.showArtistBio.TabIndex = 110
            Me.showArtistBio.Text = "artist biography"
            '
            'nowPlayingThumbAndDetail
            '
            Me.nowPlayingThumbAndDetail.Bounds = New System.Drawing.Rectangle(328, 303, 119, 13)
            Me.nowPlayingThumbAndDetail.GroupId = 2
            Me.nowPlayingThumbAndDetail.Name = "nowPlayingThumbAndDetail"
            Me.nowPlayingThumbAndDetail.TabIndex = 103
            Me.nowPlayingThumbAndDetail.Text = "track with thumbnail"
            '
            'nowPlayingAlbumAndTracks
            '
            Me.nowPlayingAlbumAndTracks.Bounds = New System.Drawing.Rectangle(196, 303, 106, 13)
            Me.nowPlayingAlbumAndTracks.GroupId = 2
            Me.nowPlayingAlbumAndTracks.Name = "nowPlayingAlbumAndTracks"
            Me.nowPlayingAlbumAndTracks.TabIndex = 102
            Me.nowPlayingAlbumAndTracks.Text = "album and tracks"
            '
            'playerPanelLabel
            '
            Me.playerPanelLabel.Bounds = New System.Drawing.Rectangle(17, 451, 67, 13)
            Me.playerPanelLabel.Name = "playerPanelLabel"
            Me.playerPanelLabel.Text = "player panel:"
            '
            'lyricsCustomColour
            '
            Me.lyricsCustomColour.Bounds = New System.Drawing.Rectangle(54, 402, 200, 13)
            Me.lyricsCustomColour.Name = "lyricsCustomColour"
            Me.lyricsCustomColour.TabIndex = 121
            Me.lyricsCustomColour.Text = "use custom colour for highlighted text"
            '
            'showLyrics
            '
            Me.showLyrics.Bounds = New System.Drawing.Rectangle(34, 385, 48, 13)
            Me.showLyrics.Name = "showLyrics"
            Me.showLyrics.TabIndex = 120
            Me.showLyrics.Text = "lyrics"
            '
            'lyricsFont
            '
            Me.lyricsFont.Bounds = New System.Drawing.Rectangle(172, 420, 210, 19)
            Me.lyricsFont.Name = "lyricsFont"
            '
            'showVisualiser
            '
            Me.showVisualiser.Bounds = New System.Drawing.Rectangle(34, 526, 96, 13)
            Me.showVisualiser.Name = "showVisualiser"
            Me.showVisualiser.TabIndex = 304
            Me.showVisualiser.Text = "show visualiser"
            '
            'actionButton
            '
            Me.actionButton.Bounds = New System.Drawing.Rectangle(371, 561, 75, 21)
            Me.actionButton.Name = "actionButton"
            Me.actionButton.Text = "Save"
            '
            'nowPlayingTrackDetails
            '
            Me.nowPlayingTrackDetails.Bounds = New System.Drawing.Rectangle(102, 303, 82, 13)
            Me.nowPlayingTrackDetails.GroupId = 2
            Me.nowPlayingTrackDetails.Name = "nowPlayingTrackDetails"
            Me.nowPlayingTrackDetails.TabIndex = 101
            Me.nowPlayingTrackDetails.Text = "track details"
            '
            'albumCoverSizePanel
            '
            Me.albumCoverSizePanel.Bounds = New System.Drawing.Rectangle(392, 119, 142, 51)
            Me.albumCoverSizePanel.Controls.Add(Me.smallAlbumCover)
            Me.albumCoverSizePanel.Controls.Add(Me.mediumAlbumCover)
            Me.albumCoverSizePanel.Controls.Add(Me.largeAlbumCover)
            Me.albumCoverSizePanel.Enabled = False
            Me.albumCoverSizePanel.Name = "albumCoverSizePanel"
            Me.albumCoverSizePanel.TabIndex = 31
            Me.albumCoverSizePanel.TabStop = False
            Me.albumCoverSizePanel.Visible = False
            '
            'smallAlbumCover
            '
            Me.smallAlbumCover.Bounds = New System.Drawing.Rectangle(0, 0, 83, 13)
            Me.smallAlbumCover.GroupId = 2
            Me.smallAlbumCover.Name = "smallAlbumCover"
            Me.smallAlbumCover.TabIndex = 1
            Me.smallAlbumCover.Text = "small picture"
            '
            'mediumAlbumCover
            '
            Me.mediumAlbumCover.Bounds = New System.Drawing.Rectangle(0, 18, 96, 13)
            Me.mediumAlbumCover.GroupId = 2
            Me.mediumAlbumCover.Name = "mediumAlbumCover"
            Me.mediumAlbumCover.TabIndex = 2
            Me.mediumAlbumCover.Text = "medium picture"
            '
            'largeAlbumCover
            '
            Me.largeAlbumCover.Bounds = New System.Drawing.Rectangle(0, 36, 86, 13)
            Me.largeAlbumCover.GroupId = 2
            Me.largeAlbumCover.Name = "largeAlbumCover"
            Me.largeAlbumCover.TabIndex = 3
            Me.largeAlbumCover.Text = "larger picture"
            '
            'viewRightLabel
            '
            Me.viewRightLabel.Bounds = New System.Drawing.Rectangle(17, 240, 59, 13)
            Me.viewRightLabel.Name = "viewRightLabel"
            Me.viewRightLabel.Text = "right panel:"
            '
            'showAlbumCover
            '
            Me.showAlbumCover.Bounds = New System.Drawing.Rectangle(380, 101, 111, 13)
            Me.showAlbumCover.Name = "showAlbumCover"
            Me.showAlbumCover.TabIndex = 30
            Me.showAlbumCover.Text = "show album cover"
            Me.showAlbumCover.Visible = False
            '
            'playerOptionsPanel
            '
            Me.playerOptionsPanel.Bounds = New System.Drawing.Rectangle(34, 471, 368, 75)
            Me.playerOptionsPanel.Controls.Add(Me.progressBarMiddle)
            Me.playerOptionsPanel.Controls.Add(Me.showWaveBar)
            Me.playerOptionsPanel.Controls.Add(Me.showLastFmLove)
            Me.playerOptionsPanel.Controls.Add(Me.showTrackRating)
            Me.playerOptionsPanel.Name = "playerOptionsPanel"
            Me.playerOptionsPanel.TabIndex = 241
            Me.playerOptionsPanel.TabStop = False
            '
            'progressBarMiddle
            '
            Me.progressBarMiddle.Bounds = New System.Drawing.Rectangle(0, 0, 83, 13)
            Me.progressBarMiddle.Name = "progressBarMiddle"
            Me.progressBarMiddle.TabIndex = 300
            Me.progressBarMiddle.Text = "progress bar"
            '
            'showWaveBar
            '
            Me.showWaveBar.Bounds = New System.Drawing.Rectangle(0, 18, 69, 13)
            Me.showWaveBar.Name = "showWaveBar"
            Me.showWaveBar.TabIndex = 301
            Me.showWaveBar.Text = "wave bar"
            '
            'fromFlickr
            '
            Me.fromFlickr.Bounds = New System.Drawing.Rectangle(231, 139, 70, 13)
            Me.fromFlickr.Enabled = False
            Me.fromFlickr.Name = "fromFlickr"
            Me.fromFlickr.TabIndex = 13
            Me.fromFlickr.Text = "flickr.com"
            '
            'backgroundArtist
            '
            Me.backgroundArtist.Bounds = New System.Drawing.Rectangle(34, 121, 82, 13)
            Me.backgroundArtist.GroupId = 1
            Me.backgroundArtist.Name = "backgroundArtist"
            Me.backgroundArtist.TabIndex = 11
            Me.backgroundArtist.Text = "artist picture"
            '
            'backgroundFeatureLabel
            '
            Me.backgroundFeatureLabel.Bounds = New System.Drawing.Rectangle(17, 81, 103, 13)
            Me.backgroundFeatureLabel.Name = "backgroundFeatureLabel"
            Me.backgroundFeatureLabel.Text = "background feature:"
            '
            'artistPicturesFromWeb
            '
            Me.artistPicturesFromWeb.Bounds = New System.Drawing.Rectangle(52, 139, 169, 13)
            Me.artistPicturesFromWeb.Enabled = False
            Me.artistPicturesFromWeb.Name = "artistPicturesFromWeb"
            Me.artistPicturesFromWeb.TabIndex = 12
            Me.artistPicturesFromWeb.Text = "retrieve web pictures - include:"
            '
            'hideWindowsCaptionBar
            '
            Me.hideWindowsCaptionBar.Bounds = New System.Drawing.Rectangle(34, 34, 145, 13)
            Me.hideWindowsCaptionBar.Name = "hideWindowsCaptionBar"
            Me.hideWindowsCaptionBar.TabIndex = 1
            Me.hideWindowsCaptionBar.Text = "hide windows caption bar"
            '
            'overrideLyricsFont
            '
            Me.overrideLyricsFont.Bounds = New System.Drawing.Rectangle(54, 421, 103, 13)
            Me.overrideLyricsFont.Name = "overrideLyricsFont"
            Me.overrideLyricsFont.TabIndex = 122
            Me.overrideLyricsFont.Text = "use custom font:"
            '
            'backgroundAlbumCover
            '
            Me.backgroundAlbumCover.Bounds = New System.Drawing.Rectangle(34, 175, 109, 13)
            Me.backgroundAlbumCover.GroupId = 1
            Me.backgroundAlbumCover.Name = "backgroundAlbumCover"
            Me.backgroundAlbumCover.TabIndex = 15
            Me.backgroundAlbumCover.Text = "large album cover"
            '
            'backgroundColourMix
            '
            Me.backgroundColourMix.Bounds = New System.Drawing.Rectangle(34, 157, 97, 13)
            Me.backgroundColourMix.GroupId = 1
            Me.backgroundColourMix.Name = "backgroundColourMix"
            Me.backgroundColourMix.TabIndex = 14
            Me.backgroundColourMix.Text = "album color mix"
            '
            'backgroundTheatreSkin
            '
            Me.backgroundTheatreSkin.Bounds = New System.Drawing.Rectangle(34, 212, 83, 13)
            Me.backgroundTheatreSkin.GroupId = 1
            Me.backgroundTheatreSkin.Name = "backgroundTheatreSkin"
            Me.backgroundTheatreSkin.TabIndex = 17
            Me.backgroundTheatreSkin.Text = "theater skin:"
            '
            'nowPlayingInfoLabel
            '
            Me.nowPlayingInfoLabel.AutoSize = False
            Me.nowPlayingInfoLabel.Bounds = New System.Drawing.Rectangle(54, 349, 472, 17)
            Me.nowPlayingInfoLabel.Name = "nowPlayingInfoLabel"
            Me.nowPlayingInfoLabel.Text = "right click on the header bar to add fields; or drag the column headers to rearrange or resize the columns"
            Me.nowPlayingInfoLabel.TextAlign = System.Drawing.ContentAlignment.TopLeft
            Me.nowPlayingInfoLabel.TextTrimStyle = TextTrimStyle.WordBreak
            '
            'theaterSkin
            '
            Me.theaterSkin.Bounds = New System.Drawing.Rectangle(134, 210, 230, 19)
            Me.theaterSkin.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.theaterSkin.Enabled = False
            Me.theaterSkin.MaxDropDownItems = 16
            Me.theaterSkin.Name = "theaterSkin"
            Me.theaterSkin.TabIndex = 18
            '
            'overlayPanels
            '
            Me.overlayPanels.Bounds = New System.Drawing.Rectangle(34, 101, 231, 13)
            Me.overlayPanels.Name = "overlayPanels"
            Me.overlayPanels.TabIndex = 10
            Me.overlayPanels.Text = "overlay panels onto the background feature"
            '
            'nowPlayingLayoutLabel
            '
            Me.nowPlayingLayoutLabel.Bounds = New System.Drawing.Rectangle(54, 303, 38, 13)
            Me.nowPlayingLayoutLabel.Name = "nowPlayingLayoutLabel"
            Me.nowPlayingLayoutLabel.Text = "layout:"
            '
            'showNowPlayingList
            '
            Me.showNowPlayingList.Bounds = New System.Drawing.Rectangle(34, 285, 96, 13)
            Me.showNowPlayingList.Name = "showNowPlayingList"
            Me.showNowPlayingList.TabIndex = 100
            Me.showNowPlayingList.Text = "playing tracks list"
            '
            'applicationMinimiseTo
            '
            Me.applicationMinimiseTo.Bounds = New System.Drawing.Rectangle(111, 51, 125, 19)
            Me.applicationMinimiseTo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.applicationMinimiseTo.Name = "applicationMinimiseTo"
            Me.applicationMinimiseTo.TabIndex = 2
            '
            'applicationMinimiseToLabel
            '
            Me.applicationMinimiseToLabel.Bounds = New System.Drawing.Rectangle(34, 53, 61, 13)
            Me.applicationMinimiseToLabel.Name = "applicationMinimiseToLabel"
            Me.applicationMinimiseToLabel.Text = "minimise to:"
            '
            'applicationOpacity
            '
            Me.applicationOpacity.Bounds = New System.Drawing.Rectangle(334, 36, 167, 13)
            Me.applicationOpacity.ButtonSize = New System.Drawing.Size(9, 13)
            Me.applicationOpacity.Name = "applicationOpacity"
            Me.applicationOpacity.TabIndex = 0
            Me.applicationOpacity.TabStop = False
            '
            'applicationOpaqueLabel
            '
            Me.applicationOpaqueLabel.Bounds = New System.Drawing.Rectangle(460, 21, 43, 13)
            Me.applicationOpaqueLabel.Name = "applicationOpaqueLabel"
            Me.applicationOpaqueLabel.Text = "opaque"
            '
            'applicationTransparentLabel
            '
            Me.applicationTransparentLabel.Bounds = New System.Drawing.Rectangle(334, 21, 60, 13)
            Me.applicationTransparentLabel.Name = "applicationTransparentLabel"
            Me.applicationTransparentLabel.Text = "transparent"
            '
            'applicationLabel
            '
            Me.applicationLabel.Bounds = New System.Drawing.Rectangle(14, 15, 100, 13)
            Me.applicationLabel.Name = "applicationLabel"
            Me.applicationLabel.Text = "application window:"
            '
            'backgroundPlaylist
            '
            Me.backgroundPlaylist.Bounds = New System.Drawing.Rectangle(34, 193, 56, 13)
            Me.backgroundPlaylist.GroupId = 1
            Me.backgroundPlaylist.Name = "backgroundPlaylist"
            Me.backgroundPlaylist.TabIndex = 16
            Me.backgroundPlaylist.Text = "playlist"
            '
            'trackInfoButton
            '
            Me.trackInfoButton.Bounds = New System.Drawing.Rectangle(34, 260, 168, 21)
            Me.trackInfoButton.Name = "trackInfoButton"
            Me.trackInfoButton.Text = "Track Information..."
            '
            'CompactPlayerSettingsPanel
            '
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
            Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            Me.Controls.Add(Me.trackInfoButton)
            Me.Controls.Add(Me.backgroundPlaylist)
            Me.Controls.Add(Me.applyButton)
            Me.Controls.Add(Me.closeButton)
            Me.Controls.Add(Me.showArtistBio)
            Me.Controls.Add(Me.nowPlayingThumbAndDetail)
            Me.Controls.Add(Me.nowPlayingAlbumAndTracks)
            Me.Controls.Add(Me.playerPanelLabel)
            Me.Controls.Add(Me.lyricsCustomColour)
            Me.Controls.Add(Me.showLyrics)
            Me.Controls.Add(Me.lyricsFont)
            Me.Controls.Add(Me.showVisualiser)
            Me.Controls.Add(Me.actionButton)
            Me.Controls.Add(Me.nowPlayingTrackDetails)
            Me.Controls.Add(Me.albumCoverSizePanel)
            Me.Controls.Add(Me.viewRightLabel)
            Me.Controls.Add(Me.showAlbumCover)
            Me.Controls.Add(Me.playerOptionsPanel)
            Me.Controls.Add(Me.fromFlickr)
            Me.Controls.Add(Me.backgroundArtist)
            Me.Controls.Add(Me.backgroundFeatureLabel)
            Me.Controls.Add(Me.artistPicturesFromWeb)
            Me.Controls.Add(Me.hideWindowsCaptionBar)
            Me.Controls.Add(Me.overrideLyricsFont)
            Me.Controls.Add(Me.backgroundAlbumCover)
            Me.Controls.Add(Me.backgroundColourMix)
            Me.Controls.Add(Me.backgroundTheatreSkin)
            Me.Controls.Add(Me.nowPlayingInfoLabel)
            Me.Controls.Add(Me.theaterSkin)
            Me.Controls.Add(Me.overlayPanels)
            Me.Controls.Add(Me.nowPlayingLayoutLabel)
            Me.Controls.Add(Me.showNowPlayingList)
            Me.Controls.Add(Me.applicationMinimiseTo)
            Me.Controls.Add(Me.applicationMinimiseToLabel)
            Me.Controls.Add(Me.applicationOpacity)
            Me.Controls.Add(Me.applicationOpaqueLabel)
            Me.Controls.Add(Me.applicationTransparentLabel)
            Me.Controls.Add(Me.applicationLabel)
            Me.Name = "CompactPlayerSettingsPanel"
            Me.Size = New System.Drawing.Size(547, 594)
            Me.albumCoverSizePanel.ResumeLayout(False)
            Me.albumCoverSizePanel.PerformLayout()
            Me.playerOptionsPanel.ResumeLayout(False)
            Me.playerOptionsPanel.PerformLayout()
            Me.ResumeLayout(False)
            Me.PerformLayout()
        End Sub
#End Region
End Class
