<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class PanelLayoutArtworkPanel
    Inherits MusicBee.Controls.SettingsPanel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Me.albumCoversShowTracksPanel = New MusicBee.Controls.Panel
		Me.expandedPanelConfigButton = New MusicBee.Controls.Button
		Me.albumCoversShowTracksBottom = New MusicBee.Controls.RadioButton
		Me.albumCoversShowTracksRight = New MusicBee.Controls.RadioButton
		Me.albumCoversShowTracksInPlace = New MusicBee.Controls.RadioButton
		Me.albumCoversContrastLabel = New MusicBee.Controls.Label
		Me.albumCoversShowCount = New MusicBee.Controls.CheckBox
		Me.albumCoversFieldsPanel = New MusicBee.Controls.Panel
		Me.albumCoversTextBlock = New MusicBee.Controls.CheckBox
		Me.albumCoversTextBelow = New MusicBee.Controls.RadioButton
		Me.albumCoversOverlayText = New MusicBee.Controls.RadioButton
		Me.albumCoversFitToPanel = New MusicBee.Controls.CheckBox
		Me.albumCoversDoubleClickShowTracks = New MusicBee.Controls.CheckBox
		Me.albumCoversMergeFields = New MusicBee.Controls.CheckBox
		Me.albumCoversShowAlbum = New MusicBee.Controls.RadioButton
		Me.albumCoversShowArtist = New MusicBee.Controls.RadioButton
		Me.albumCoversGroupByArtistLabel = New MusicBee.Controls.Label
		Me.albumCoversFontOverride = New MusicBee.Controls.CheckBox
		Me.albumCoversShowTracks = New MusicBee.Controls.CheckBox
		Me.albumCoversHeader = New MusicBee.Controls.Label
		Me.albumCoversTagsHeaderLabel = New MusicBee.Controls.Label
		Me.albumCoversTextLeft = New MusicBee.Controls.CheckBox
		Me.includeHighlight = New MusicBee.Controls.CheckBox
		Me.highlightRulesButton = New MusicBee.Controls.Button
		Me.showClickToPlayButton = New MusicBee.Controls.CheckBox
		Me.albumCoversShowTracksPanel.SuspendLayout()
		Me.albumCoversFieldsPanel.SuspendLayout()
		Me.SuspendLayout()
		'
		'albumCoversShowTracksPanel
		'
		Me.albumCoversShowTracksPanel.Bounds = New System.Drawing.Rectangle(43, 257, 392, 58)
		Me.albumCoversShowTracksPanel.Controls.Add(Me.expandedPanelConfigButton)
		Me.albumCoversShowTracksPanel.Controls.Add(Me.albumCoversShowTracksBottom)
		Me.albumCoversShowTracksPanel.Controls.Add(Me.albumCoversShowTracksRight)
		Me.albumCoversShowTracksPanel.Controls.Add(Me.albumCoversShowTracksInPlace)
		Me.albumCoversShowTracksPanel.Name = "albumCoversShowTracksPanel"
		Me.albumCoversShowTracksPanel.TabIndex = 33
		Me.albumCoversShowTracksPanel.TabStop = False
		Me.albumCoversShowTracksPanel.Visible = False
		'
		'expandedPanelConfigButton
		'
		Me.expandedPanelConfigButton.Bounds = New System.Drawing.Rectangle(200, 0, 145, 19)
		Me.expandedPanelConfigButton.Name = "expandedPanelConfigButton"
		Me.expandedPanelConfigButton.Text = "Configure Expanded Panel"
		'
		'albumCoversShowTracksBottom
		'
		Me.albumCoversShowTracksBottom.Bounds = New System.Drawing.Rectangle(0, 38, 171, 13)
		Me.albumCoversShowTracksBottom.Name = "albumCoversShowTracksBottom"
		Me.albumCoversShowTracksBottom.TabIndex = 2
		Me.albumCoversShowTracksBottom.Text = "at the bottom of the main panel"
		'
		'albumCoversShowTracksRight
		'
		Me.albumCoversShowTracksRight.Bounds = New System.Drawing.Rectangle(0, 20, 159, 13)
		Me.albumCoversShowTracksRight.Name = "albumCoversShowTracksRight"
		Me.albumCoversShowTracksRight.TabIndex = 1
		Me.albumCoversShowTracksRight.Text = "to the right of the main panel"
		'
		'albumCoversShowTracksInPlace
		'
		Me.albumCoversShowTracksInPlace.Bounds = New System.Drawing.Rectangle(0, 2, 180, 13)
		Me.albumCoversShowTracksInPlace.Name = "albumCoversShowTracksInPlace"
		Me.albumCoversShowTracksInPlace.TabIndex = 0
		Me.albumCoversShowTracksInPlace.Text = "directly under the selected album"
		'
		'albumCoversContrastLabel
		'
		Me.albumCoversContrastLabel.Bounds = New System.Drawing.Rectangle(379, 29, 48, 13)
		Me.albumCoversContrastLabel.Name = "albumCoversContrastLabel"
		Me.albumCoversContrastLabel.Text = "contrast:"
		'
		'albumCoversShowCount
		'
		Me.albumCoversShowCount.Bounds = New System.Drawing.Rectangle(44, 358, 111, 13)
		Me.albumCoversShowCount.Name = "albumCoversShowCount"
		Me.albumCoversShowCount.TabIndex = 52
		Me.albumCoversShowCount.Text = "show album count"
		'
		'albumCoversFieldsPanel
		'
		Me.albumCoversFieldsPanel.Bounds = New System.Drawing.Rectangle(25, 204, 401, 36)
		Me.albumCoversFieldsPanel.Controls.Add(Me.albumCoversTextBlock)
		Me.albumCoversFieldsPanel.Controls.Add(Me.albumCoversTextBelow)
		Me.albumCoversFieldsPanel.Controls.Add(Me.albumCoversOverlayText)
		Me.albumCoversFieldsPanel.Enabled = False
		Me.albumCoversFieldsPanel.Name = "albumCoversFieldsPanel"
		Me.albumCoversFieldsPanel.TabIndex = 31
		Me.albumCoversFieldsPanel.TabStop = False
		'
		'albumCoversTextBlock
		'
		Me.albumCoversTextBlock.Bounds = New System.Drawing.Rectangle(176, 18, 114, 13)
		Me.albumCoversTextBlock.Enabled = False
		Me.albumCoversTextBlock.Name = "albumCoversTextBlock"
		Me.albumCoversTextBlock.TabIndex = 3
		Me.albumCoversTextBlock.Text = "fill text background"
		'
		'albumCoversTextBelow
		'
		Me.albumCoversTextBelow.Bounds = New System.Drawing.Rectangle(0, 18, 153, 13)
		Me.albumCoversTextBelow.Name = "albumCoversTextBelow"
		Me.albumCoversTextBelow.TabIndex = 2
		Me.albumCoversTextBelow.Text = "display fields below artwork"
		'
		'albumCoversOverlayText
		'
		Me.albumCoversOverlayText.Bounds = New System.Drawing.Rectangle(0, 0, 172, 13)
		Me.albumCoversOverlayText.Name = "albumCoversOverlayText"
		Me.albumCoversOverlayText.TabIndex = 1
		Me.albumCoversOverlayText.Text = "overlay fields inside the artwork"
		'
		'albumCoversFitToPanel
		'
		Me.albumCoversFitToPanel.Bounds = New System.Drawing.Rectangle(26, 186, 181, 13)
		Me.albumCoversFitToPanel.Name = "albumCoversFitToPanel"
		Me.albumCoversFitToPanel.TabIndex = 30
		Me.albumCoversFitToPanel.Text = "fit artwork to the size of the panel"
		'
		'albumCoversDoubleClickShowTracks
		'
		Me.albumCoversDoubleClickShowTracks.Bounds = New System.Drawing.Rectangle(43, 258, 274, 13)
		Me.albumCoversDoubleClickShowTracks.Name = "albumCoversDoubleClickShowTracks"
		Me.albumCoversDoubleClickShowTracks.TabIndex = 60
		Me.albumCoversDoubleClickShowTracks.Text = "show tracks when an album picture is double clicked"
		'
		'albumCoversMergeFields
		'
		Me.albumCoversMergeFields.Bounds = New System.Drawing.Rectangle(26, 168, 247, 13)
		Me.albumCoversMergeFields.Name = "albumCoversMergeFields"
		Me.albumCoversMergeFields.TabIndex = 29
		Me.albumCoversMergeFields.Text = "merge fields (so long text wraps to the next line)"
		'
		'albumCoversShowAlbum
		'
		Me.albumCoversShowAlbum.Bounds = New System.Drawing.Rectangle(173, 340, 116, 13)
		Me.albumCoversShowAlbum.Name = "albumCoversShowAlbum"
		Me.albumCoversShowAlbum.TabIndex = 51
		Me.albumCoversShowAlbum.Text = "show album covers"
		'
		'albumCoversShowArtist
		'
		Me.albumCoversShowArtist.Bounds = New System.Drawing.Rectangle(43, 340, 110, 13)
		Me.albumCoversShowArtist.Name = "albumCoversShowArtist"
		Me.albumCoversShowArtist.TabIndex = 50
		Me.albumCoversShowArtist.Text = "show artist picture"
		'
		'albumCoversGroupByArtistLabel
		'
		Me.albumCoversGroupByArtistLabel.Bounds = New System.Drawing.Rectangle(26, 321, 171, 13)
		Me.albumCoversGroupByArtistLabel.Name = "albumCoversGroupByArtistLabel"
		Me.albumCoversGroupByArtistLabel.Text = "when albums are grouped by artist:"
		'
		'albumCoversFontOverride
		'
		Me.albumCoversFontOverride.Bounds = New System.Drawing.Rectangle(208, 29, 100, 13)
		Me.albumCoversFontOverride.Name = "albumCoversFontOverride"
		Me.albumCoversFontOverride.TabIndex = 31
		Me.albumCoversFontOverride.Text = "set custom font:"
		'
		'albumCoversShowTracks
		'
		Me.albumCoversShowTracks.Bounds = New System.Drawing.Rectangle(26, 241, 210, 13)
		Me.albumCoversShowTracks.Name = "albumCoversShowTracks"
		Me.albumCoversShowTracks.TabIndex = 32
		Me.albumCoversShowTracks.Text = "show the tracks for the selected album:"
		'
		'albumCoversHeader
		'
		Me.albumCoversHeader.AutoSize = False
		Me.albumCoversHeader.Bounds = New System.Drawing.Rectangle(4, 3, 408, 15)
		Me.albumCoversHeader.Name = "albumCoversHeader"
		Me.albumCoversHeader.Text = "Artwork Layout"
		Me.albumCoversHeader.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'albumCoversTagsHeaderLabel
		'
		Me.albumCoversTagsHeaderLabel.Bounds = New System.Drawing.Rectangle(26, 29, 81, 13)
		Me.albumCoversTagsHeaderLabel.Name = "albumCoversTagsHeaderLabel"
		Me.albumCoversTagsHeaderLabel.Text = "fields displayed:"
		'
		'albumCoversTextLeft
		'
		Me.albumCoversTextLeft.Bounds = New System.Drawing.Rectangle(26, 150, 84, 13)
		Me.albumCoversTextLeft.Name = "albumCoversTextLeft"
		Me.albumCoversTextLeft.TabIndex = 28
		Me.albumCoversTextLeft.Text = "left-align text"
		'
		'includeHighlight
		'
		Me.includeHighlight.Bounds = New System.Drawing.Rectangle(26, 132, 106, 13)
		Me.includeHighlight.Name = "includeHighlight"
		Me.includeHighlight.TabIndex = 27
		Me.includeHighlight.Text = "show highlighting"
		'
		'highlightRulesButton
		'
		Me.highlightRulesButton.Bounds = New System.Drawing.Rectangle(144, 130, 100, 19)
		Me.highlightRulesButton.Name = "highlightRulesButton"
		Me.highlightRulesButton.Text = "Define Rules..."
		'
		'showClickToPlayButton
		'
		Me.showClickToPlayButton.Bounds = New System.Drawing.Rectangle(26, 385, 293, 13)
		Me.showClickToPlayButton.Name = "showClickToPlayButton"
		Me.showClickToPlayButton.TabIndex = 100
		Me.showClickToPlayButton.Text = "show ""click to play"" button when mouse is over a picture"
		'
		'PanelLayoutArtworkPanel
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		Me.Controls.Add(Me.showClickToPlayButton)
		Me.Controls.Add(Me.highlightRulesButton)
		Me.Controls.Add(Me.includeHighlight)
		Me.Controls.Add(Me.albumCoversTextLeft)
		Me.Controls.Add(Me.albumCoversShowTracksPanel)
		Me.Controls.Add(Me.albumCoversContrastLabel)
		Me.Controls.Add(Me.albumCoversShowCount)
		Me.Controls.Add(Me.albumCoversFieldsPanel)
		Me.Controls.Add(Me.albumCoversFitToPanel)
		Me.Controls.Add(Me.albumCoversMergeFields)
		Me.Controls.Add(Me.albumCoversShowAlbum)
		Me.Controls.Add(Me.albumCoversShowArtist)
		Me.Controls.Add(Me.albumCoversGroupByArtistLabel)
		Me.Controls.Add(Me.albumCoversFontOverride)
		Me.Controls.Add(Me.albumCoversShowTracks)
		Me.Controls.Add(Me.albumCoversHeader)
		Me.Controls.Add(Me.albumCoversTagsHeaderLabel)
		Me.Controls.Add(Me.albumCoversDoubleClickShowTracks)
		Me.Name = "PanelLayoutArtworkPanel"
		Me.Size = New System.Drawing.Size(448, 437)
		Me.albumCoversShowTracksPanel.ResumeLayout(False)
		Me.albumCoversShowTracksPanel.PerformLayout()
		Me.albumCoversFieldsPanel.ResumeLayout(False)
		Me.albumCoversFieldsPanel.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
    Private albumCoversShowTracksPanel As MusicBee.Controls.Panel
    Private albumCoversShowTracksBottom As MusicBee.Controls.RadioButton
    Private albumCoversShowTracksInPlace As MusicBee.Controls.RadioButton
    Private albumCoversContrastLabel As MusicBee.Controls.Label
    Private albumCoversShowCount As MusicBee.Controls.CheckBox
    Private albumCoversFieldsPanel As MusicBee.Controls.Panel
    Private albumCoversTextBlock As MusicBee.Controls.CheckBox
    Private albumCoversTextBelow As MusicBee.Controls.RadioButton
    Private albumCoversOverlayText As MusicBee.Controls.RadioButton
    Private albumCoversFitToPanel As MusicBee.Controls.CheckBox
    Private albumCoversDoubleClickShowTracks As MusicBee.Controls.CheckBox
    Private albumCoversMergeFields As MusicBee.Controls.CheckBox
    Private albumCoversShowAlbum As MusicBee.Controls.RadioButton
    Private albumCoversShowArtist As MusicBee.Controls.RadioButton
    Private albumCoversGroupByArtistLabel As MusicBee.Controls.Label
    Private albumCoversFontOverride As MusicBee.Controls.CheckBox
    Private albumCoversShowTracks As MusicBee.Controls.CheckBox
    Private albumCoversHeader As MusicBee.Controls.Label
    Private albumCoversTagsHeaderLabel As MusicBee.Controls.Label
    Private albumCoversTextLeft As MusicBee.Controls.CheckBox
    Private expandedPanelConfigButton As MusicBee.Controls.Button
    Private includeHighlight As MusicBee.Controls.CheckBox
    Private highlightRulesButton As MusicBee.Controls.Button
    Private albumCoversShowTracksRight As MusicBee.Controls.RadioButton
	Private showClickToPlayButton As MusicBee.Controls.CheckBox
End Class
