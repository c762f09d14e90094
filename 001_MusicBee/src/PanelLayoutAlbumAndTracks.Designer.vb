<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class PanelLayoutAlbumAndTracks
	Private albumTrackPadSubGrouping As Controls.CheckBox
	Private albumTrackSubHeaderFont As Controls.FontSelectorBox
	Private albumTrackSubHeaderDisplayLine As Controls.ComboBox
	Private albumTrackSubHeaderLabel As Controls.Label
	Private albumTrackContrastLabel As Controls.Label
	Private albumTrackHeaderRightFont As Controls.FontSelectorBox
	Private albumTrackHeaderRightDisplayLine As Controls.ComboBox
	Private albumTrackTagsGroupingRLabel As Controls.Label
	Private albumTrackTagsGroupingLLabel As Controls.Label
	Private albumTrackTagsGroupingRightLabel As Controls.Label
	Private albumTrackHeaderFont As Controls.FontSelectorBox
	Private albumTrackTagsGroupingLabel As Controls.Label
	Private albumTrackCompress2 As Controls.CheckBox
	Private albumTracksShowHeader2 As Controls.CheckBox
	Private albumTracksPlaylistsHeader As Controls.Label
	Private albumTrackDisplayLine0b As Controls.TextBoxLabel
	Private albumTrackTextRight As Controls.RadioButton
	Private albumTrackTextBelow As Controls.RadioButton
	Private albumTrackMinTracks As Controls.TextBox
	Private albumTrackMinTracks2Label As Controls.Label
	Private albumTrackFontOverride As Controls.CheckBox
	Private albumTrackHeader As Controls.Label
	Private albumTrackTagsHeaderLabel As Controls.Label
	Private albumTracksShowHeader As Controls.CheckBox
	Private albumTrackCompress As Controls.CheckBox
	Private albumTrackMinTracksCheck As Controls.CheckBox

	<DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.albumTrackPadSubGrouping = New MusicBee.Controls.CheckBox
		Me.albumTrackSubHeaderFont = New MusicBee.Controls.FontSelectorBox
		Me.albumTrackSubHeaderDisplayLine = New MusicBee.Controls.ComboBox
		Me.albumTrackSubHeaderLabel = New MusicBee.Controls.Label
		Me.albumTrackContrastLabel = New MusicBee.Controls.Label
		Me.albumTrackHeaderRightFont = New MusicBee.Controls.FontSelectorBox
		Me.albumTrackHeaderRightDisplayLine = New MusicBee.Controls.ComboBox
		Me.albumTrackTagsGroupingRLabel = New MusicBee.Controls.Label
		Me.albumTrackTagsGroupingLLabel = New MusicBee.Controls.Label
		Me.albumTrackTagsGroupingRightLabel = New MusicBee.Controls.Label
		Me.albumTrackHeaderFont = New MusicBee.Controls.FontSelectorBox
		Me.albumTrackTagsGroupingLabel = New MusicBee.Controls.Label
		Me.albumTrackCompress2 = New MusicBee.Controls.CheckBox
		Me.albumTracksShowHeader2 = New MusicBee.Controls.CheckBox
		Me.albumTracksPlaylistsHeader = New MusicBee.Controls.Label
		Me.albumTrackDisplayLine0b = New MusicBee.Controls.TextBoxLabel
		Me.albumTrackTextRight = New MusicBee.Controls.RadioButton
		Me.albumTrackTextBelow = New MusicBee.Controls.RadioButton
		Me.albumTrackMinTracks = New MusicBee.Controls.TextBox
		Me.albumTrackMinTracks2Label = New MusicBee.Controls.Label
		Me.albumTrackFontOverride = New MusicBee.Controls.CheckBox
		Me.albumTrackHeader = New MusicBee.Controls.Label
		Me.albumTrackTagsHeaderLabel = New MusicBee.Controls.Label
		Me.albumTracksShowHeader = New MusicBee.Controls.CheckBox
		Me.albumTrackCompress = New MusicBee.Controls.CheckBox
		Me.albumTrackMinTracksCheck = New MusicBee.Controls.CheckBox
		Me.SuspendLayout()
		'
		'albumTrackPadSubGrouping
		'
		Me.albumTrackPadSubGrouping.Bounds = New System.Drawing.Rectangle(48, 144, 143, 13)
		Me.albumTrackPadSubGrouping.Name = "albumTrackPadSubGrouping"
		Me.albumTrackPadSubGrouping.ShowFocusCues = False
		Me.albumTrackPadSubGrouping.TabIndex = 52
		Me.albumTrackPadSubGrouping.Text = "precede with a blank line"
		'
		'albumTrackSubHeaderFont
		'
		Me.albumTrackSubHeaderFont.Bounds = New System.Drawing.Rectangle(213, 122, 160, 19)
		Me.albumTrackSubHeaderFont.Enabled = False
		Me.albumTrackSubHeaderFont.Name = "albumTrackSubHeaderFont"
		'
		'albumTrackSubHeaderDisplayLine
		'
		Me.albumTrackSubHeaderDisplayLine.Bounds = New System.Drawing.Rectangle(48, 122, 160, 19)
		Me.albumTrackSubHeaderDisplayLine.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.albumTrackSubHeaderDisplayLine.MaxDropDownItems = 24
		Me.albumTrackSubHeaderDisplayLine.Name = "albumTrackSubHeaderDisplayLine"
		Me.albumTrackSubHeaderDisplayLine.TabIndex = 51
		'
		'albumTrackSubHeaderLabel
		'
		Me.albumTrackSubHeaderLabel.Bounds = New System.Drawing.Rectangle(26, 104, 107, 13)
		Me.albumTrackSubHeaderLabel.Name = "albumTrackSubHeaderLabel"
		Me.albumTrackSubHeaderLabel.Text = "sub-grouping header:"
		'
		'albumTrackContrastLabel
		'
		Me.albumTrackContrastLabel.Bounds = New System.Drawing.Rectangle(379, 29, 48, 13)
		Me.albumTrackContrastLabel.Name = "albumTrackContrastLabel"
		Me.albumTrackContrastLabel.Text = "contrast:"
		'
		'albumTrackHeaderRightFont
		'
		Me.albumTrackHeaderRightFont.Bounds = New System.Drawing.Rectangle(213, 65, 160, 19)
		Me.albumTrackHeaderRightFont.Enabled = False
		Me.albumTrackHeaderRightFont.Name = "albumTrackHeaderRightFont"
		'
		'albumTrackHeaderRightDisplayLine
		'
		Me.albumTrackHeaderRightDisplayLine.Bounds = New System.Drawing.Rectangle(48, 65, 160, 19)
		Me.albumTrackHeaderRightDisplayLine.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.albumTrackHeaderRightDisplayLine.MaxDropDownItems = 24
		Me.albumTrackHeaderRightDisplayLine.Name = "albumTrackHeaderRightDisplayLine"
		Me.albumTrackHeaderRightDisplayLine.TabIndex = 50
		'
		'albumTrackTagsGroupingRLabel
		'
		Me.albumTrackTagsGroupingRLabel.Bounds = New System.Drawing.Rectangle(32, 67, 18, 13)
		Me.albumTrackTagsGroupingRLabel.Name = "albumTrackTagsGroupingRLabel"
		Me.albumTrackTagsGroupingRLabel.Text = "R:"
		'
		'albumTrackTagsGroupingLLabel
		'
		Me.albumTrackTagsGroupingLLabel.Bounds = New System.Drawing.Rectangle(32, 48, 16, 13)
		Me.albumTrackTagsGroupingLLabel.Name = "albumTrackTagsGroupingLLabel"
		Me.albumTrackTagsGroupingLLabel.Text = "L:"
		'
		'albumTrackTagsGroupingRightLabel
		'
		Me.albumTrackTagsGroupingRightLabel.Bounds = New System.Drawing.Rectangle(48, 86, 209, 13)
		Me.albumTrackTagsGroupingRightLabel.Name = "albumTrackTagsGroupingRightLabel"
		Me.albumTrackTagsGroupingRightLabel.Text = "L = displayed on left, R = displayed on right"
		'
		'albumTrackHeaderFont
		'
		Me.albumTrackHeaderFont.Bounds = New System.Drawing.Rectangle(213, 46, 160, 19)
		Me.albumTrackHeaderFont.Enabled = False
		Me.albumTrackHeaderFont.Name = "albumTrackHeaderFont"
		'
		'albumTrackTagsGroupingLabel
		'
		Me.albumTrackTagsGroupingLabel.Bounds = New System.Drawing.Rectangle(26, 29, 87, 13)
		Me.albumTrackTagsGroupingLabel.Name = "albumTrackTagsGroupingLabel"
		Me.albumTrackTagsGroupingLabel.Text = "grouping header:"
		'
		'albumTrackCompress2
		'
		Me.albumTrackCompress2.Bounds = New System.Drawing.Rectangle(381, 366, 24, 17)
		Me.albumTrackCompress2.Enabled = False
		Me.albumTrackCompress2.Name = "albumTrackCompress2"
		Me.albumTrackCompress2.ShowFocusCues = False
		Me.albumTrackCompress2.TabIndex = 68
		'
		'albumTracksShowHeader2
		'
		Me.albumTracksShowHeader2.Bounds = New System.Drawing.Rectangle(381, 347, 24, 17)
		Me.albumTracksShowHeader2.Enabled = False
		Me.albumTracksShowHeader2.Name = "albumTracksShowHeader2"
		Me.albumTracksShowHeader2.ShowFocusCues = False
		Me.albumTracksShowHeader2.TabIndex = 66
		'
		'albumTracksPlaylistsHeader
		'
		Me.albumTracksPlaylistsHeader.Bounds = New System.Drawing.Rectangle(306, 331, 96, 13)
		Me.albumTracksPlaylistsHeader.Name = "albumTracksPlaylistsHeader"
		Me.albumTracksPlaylistsHeader.Text = "except for playlists:"
		'
		'albumTrackDisplayLine0b
		'
		Me.albumTrackDisplayLine0b.Bounds = New System.Drawing.Rectangle(48, 189, 160, 19)
		Me.albumTrackDisplayLine0b.Name = "albumTrackDisplayLine0b"
		'
		'albumTrackTextRight
		'
		Me.albumTrackTextRight.Bounds = New System.Drawing.Rectangle(232, 169, 95, 13)
		Me.albumTrackTextRight.Name = "albumTrackTextRight"
		Me.albumTrackTextRight.TabIndex = 64
		Me.albumTrackTextRight.Text = "right of artwork"
		'
		'albumTrackTextBelow
		'
		Me.albumTrackTextBelow.Bounds = New System.Drawing.Rectangle(128, 169, 91, 13)
		Me.albumTrackTextBelow.Name = "albumTrackTextBelow"
		Me.albumTrackTextBelow.TabIndex = 63
		Me.albumTrackTextBelow.Text = "below artwork"
		'
		'albumTrackMinTracks
		'
		Me.albumTrackMinTracks.Bounds = New System.Drawing.Rectangle(273, 383, 30, 19)
		Me.albumTrackMinTracks.EditMask = MusicBee.Controls.StandardEditMask.Integer
		Me.albumTrackMinTracks.Name = "albumTrackMinTracks"
		Me.albumTrackMinTracks.Padding = New System.Windows.Forms.Padding(3, 2, 2, 2)
		Me.albumTrackMinTracks.TabIndex = 71
		Me.albumTrackMinTracks.TabStop = False
		'
		'albumTrackMinTracks2Label
		'
		Me.albumTrackMinTracks2Label.Bounds = New System.Drawing.Rectangle(310, 385, 36, 13)
		Me.albumTrackMinTracks2Label.Name = "albumTrackMinTracks2Label"
		Me.albumTrackMinTracks2Label.Text = "tracks"
		'
		'albumTrackFontOverride
		'
		Me.albumTrackFontOverride.Bounds = New System.Drawing.Rectangle(213, 29, 100, 13)
		Me.albumTrackFontOverride.Name = "albumTrackFontOverride"
		Me.albumTrackFontOverride.TabIndex = 49
		Me.albumTrackFontOverride.TabStop = False
		Me.albumTrackFontOverride.Text = "set custom font:"
		'
		'albumTrackHeader
		'
		Me.albumTrackHeader.AutoSize = False
		Me.albumTrackHeader.Bounds = New System.Drawing.Rectangle(4, 3, 408, 15)
		Me.albumTrackHeader.Name = "albumTrackHeader"
		Me.albumTrackHeader.Text = "Album and Tracks Layout"
		Me.albumTrackHeader.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'albumTrackTagsHeaderLabel
		'
		Me.albumTrackTagsHeaderLabel.Bounds = New System.Drawing.Rectangle(26, 169, 81, 13)
		Me.albumTrackTagsHeaderLabel.Name = "albumTrackTagsHeaderLabel"
		Me.albumTrackTagsHeaderLabel.Text = "fields displayed:"
		'
		'albumTracksShowHeader
		'
		Me.albumTracksShowHeader.Bounds = New System.Drawing.Rectangle(26, 347, 151, 13)
		Me.albumTracksShowHeader.Name = "albumTracksShowHeader"
		Me.albumTracksShowHeader.ShowFocusCues = False
		Me.albumTracksShowHeader.TabIndex = 65
		Me.albumTracksShowHeader.Text = "group tracks with a header"
		'
		'albumTrackCompress
		'
		Me.albumTrackCompress.AutoSize = False
		Me.albumTrackCompress.Bounds = New System.Drawing.Rectangle(26, 366, 338, 15)
		Me.albumTrackCompress.Name = "albumTrackCompress"
		Me.albumTrackCompress.ShowFocusCues = False
		Me.albumTrackCompress.TabIndex = 67
		Me.albumTrackCompress.Text = "display first few tracks only (excess tracks can be expanded)"
		Me.albumTrackCompress.TextTrimStyle = TextTrimStyle.EndEllipsis
		'
		'albumTrackMinTracksCheck
		'
		Me.albumTrackMinTracksCheck.Bounds = New System.Drawing.Rectangle(26, 385, 239, 13)
		Me.albumTrackMinTracksCheck.Name = "albumTrackMinTracksCheck"
		Me.albumTrackMinTracksCheck.ShowFocusCues = False
		Me.albumTrackMinTracksCheck.TabIndex = 62
		Me.albumTrackMinTracksCheck.Text = "do not show artwork for albums with less than"
		'
		'PanelLayoutAlbumAndTracks
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		Me.Controls.Add(Me.albumTrackPadSubGrouping)
		Me.Controls.Add(Me.albumTrackSubHeaderFont)
		Me.Controls.Add(Me.albumTrackSubHeaderDisplayLine)
		Me.Controls.Add(Me.albumTrackSubHeaderLabel)
		Me.Controls.Add(Me.albumTrackContrastLabel)
		Me.Controls.Add(Me.albumTrackHeaderRightFont)
		Me.Controls.Add(Me.albumTrackHeaderRightDisplayLine)
		Me.Controls.Add(Me.albumTrackTagsGroupingRLabel)
		Me.Controls.Add(Me.albumTrackTagsGroupingLLabel)
		Me.Controls.Add(Me.albumTrackTagsGroupingRightLabel)
		Me.Controls.Add(Me.albumTrackHeaderFont)
		Me.Controls.Add(Me.albumTrackTagsGroupingLabel)
		Me.Controls.Add(Me.albumTrackCompress2)
		Me.Controls.Add(Me.albumTracksShowHeader2)
		Me.Controls.Add(Me.albumTracksPlaylistsHeader)
		Me.Controls.Add(Me.albumTrackDisplayLine0b)
		Me.Controls.Add(Me.albumTrackTextRight)
		Me.Controls.Add(Me.albumTrackTextBelow)
		Me.Controls.Add(Me.albumTrackMinTracks)
		Me.Controls.Add(Me.albumTrackMinTracks2Label)
		Me.Controls.Add(Me.albumTrackFontOverride)
		Me.Controls.Add(Me.albumTrackHeader)
		Me.Controls.Add(Me.albumTrackTagsHeaderLabel)
		Me.Controls.Add(Me.albumTracksShowHeader)
		Me.Controls.Add(Me.albumTrackCompress)
		Me.Controls.Add(Me.albumTrackMinTracksCheck)
		Me.Name = "PanelLayoutAlbumAndTracks"
		Me.Size = New System.Drawing.Size(448, 437)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
End Class
