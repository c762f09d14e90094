<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NowPlayingNotificationSettingsPanel
    Inherits Controls.DesignerPanel

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Me.smallFont.Dispose()
        Me.mediumFont.Dispose()
        Me.largeFont.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private actionButton As Controls.Button
    Private closeButton As Controls.Button
    Private line1Label As Controls.Label
    Private line2Label As Controls.Label
    Private line3Label As Controls.Label
    Private tagsHeaderLabel As Controls.Label
    Private displayLine2 As Controls.ComboBox
    Private displayLine3 As Controls.ComboBox
    Private displayLine1 As Controls.ComboBox
    Private font1 As Controls.FontSelectorBox
    Private font3 As Controls.FontSelectorBox
    Private font2 As Controls.FontSelectorBox
    Private fontOverride As Controls.CheckBox
    Private headerFont As Controls.FontSelectorBox
    Private headerLabel As Controls.Label
    Private header As Controls.TextBoxLabel
    Private popupWidth As Controls.TextBox
    Private popupSizeLabel3 As Controls.Label
    Private popupHeight As Controls.TextBox
    Private popupSizeLabel2 As Controls.Label
    Private popupSizeCheck As Controls.CheckBox
    Private font4 As Controls.FontSelectorBox
    Private line4Label As Controls.Label
    Private displayLine4 As Controls.ComboBox
    Private propertiesFont As Controls.FontSelectorBox
    Private showFileProperties As Controls.CheckBox
    Private showLastFmLove As Controls.CheckBox
    Private showTrackRating As Controls.CheckBox
    Private popupOpacity As Controls.Tracker
    Private popupOpaqueLabel As Controls.Label
    Private popupTransparentLabel As Controls.Label
    Private showTrackPosition As Controls.CheckBox

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.showTrackPosition = New MusicBee.Controls.CheckBox
        Me.popupOpacity = New MusicBee.Controls.Tracker
        Me.popupOpaqueLabel = New MusicBee.Controls.Label
        Me.popupTransparentLabel = New MusicBee.Controls.Label
        Me.propertiesFont = New MusicBee.Controls.FontSelectorBox
        Me.fontOverride = New MusicBee.Controls.CheckBox
        Me.displayLine4 = New MusicBee.Controls.ComboBox
        Me.displayLine3 = New MusicBee.Controls.ComboBox
        Me.displayLine2 = New MusicBee.Controls.ComboBox
        Me.displayLine1 = New MusicBee.Controls.ComboBox
        Me.header = New MusicBee.Controls.TextBoxLabel
        Me.showLastFmLove = New MusicBee.Controls.CheckBox
        Me.popupSizeLabel3 = New MusicBee.Controls.Label
        Me.popupHeight = New MusicBee.Controls.TextBox
        Me.popupSizeLabel2 = New MusicBee.Controls.Label
        Me.popupWidth = New MusicBee.Controls.TextBox
        Me.showTrackRating = New MusicBee.Controls.CheckBox
        Me.showFileProperties = New MusicBee.Controls.CheckBox
        Me.font4 = New MusicBee.Controls.FontSelectorBox
        Me.line4Label = New MusicBee.Controls.Label
        Me.popupSizeCheck = New MusicBee.Controls.CheckBox
        Me.headerFont = New MusicBee.Controls.FontSelectorBox
        Me.headerLabel = New MusicBee.Controls.Label
        Me.font3 = New MusicBee.Controls.FontSelectorBox
        Me.font2 = New MusicBee.Controls.FontSelectorBox
        Me.font1 = New MusicBee.Controls.FontSelectorBox
        Me.actionButton = New MusicBee.Controls.Button
        Me.closeButton = New MusicBee.Controls.Button
        Me.tagsHeaderLabel = New MusicBee.Controls.Label
        Me.line3Label = New MusicBee.Controls.Label
        Me.line2Label = New MusicBee.Controls.Label
        Me.line1Label = New MusicBee.Controls.Label
        Me.SuspendLayout()
        '
        'showTrackPosition
        '
        Me.showTrackPosition.Bounds = New System.Drawing.Rectangle(90, 99, 116, 13)
        Me.showTrackPosition.Name = "showTrackPosition"
        Me.showTrackPosition.TabIndex = 5
        Me.showTrackPosition.Text = "show track position"
        '
        'popupOpacity
        '
        Me.popupOpacity.Bounds = New System.Drawing.Rectangle(30, 279, 369, 13)
        Me.popupOpacity.ButtonSize = New System.Drawing.Size(9, 13)
        Me.popupOpacity.Name = "popupOpacity"
        Me.popupOpacity.TabIndex = 0
        Me.popupOpacity.TabStop = False
        '
        'popupOpaqueLabel
        '
        Me.popupOpaqueLabel.Bounds = New System.Drawing.Rectangle(352, 263, 43, 13)
        Me.popupOpaqueLabel.Name = "popupOpaqueLabel"
        Me.popupOpaqueLabel.Text = "opaque"
        Me.popupOpaqueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'popupTransparentLabel
        '
        Me.popupTransparentLabel.Bounds = New System.Drawing.Rectangle(30, 263, 60, 13)
        Me.popupTransparentLabel.Name = "popupTransparentLabel"
        Me.popupTransparentLabel.Text = "transparent"
        '
        'propertiesFont
        '
        Me.propertiesFont.Bounds = New System.Drawing.Rectangle(244, 226, 155, 19)
        Me.propertiesFont.Enabled = False
        Me.propertiesFont.Name = "propertiesFont"
        '
        'fontOverride
        '
        Me.fontOverride.Bounds = New System.Drawing.Rectangle(244, 55, 100, 13)
        Me.fontOverride.Name = "fontOverride"
        Me.fontOverride.TabIndex = 4
        Me.fontOverride.Text = "set custom font:"
        '
        'displayLine4
        '
        Me.displayLine4.Bounds = New System.Drawing.Rectangle(90, 184, 140, 19)
        Me.displayLine4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.displayLine4.MaxDropDownItems = 24
        Me.displayLine4.Name = "displayLine4"
        Me.displayLine4.TabIndex = 13
        '
        'displayLine3
        '
        Me.displayLine3.Bounds = New System.Drawing.Rectangle(90, 163, 140, 19)
        Me.displayLine3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.displayLine3.MaxDropDownItems = 24
        Me.displayLine3.Name = "displayLine3"
        Me.displayLine3.TabIndex = 12
        '
        'displayLine2
        '
        Me.displayLine2.Bounds = New System.Drawing.Rectangle(90, 142, 140, 19)
        Me.displayLine2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.displayLine2.MaxDropDownItems = 24
        Me.displayLine2.Name = "displayLine2"
        Me.displayLine2.TabIndex = 11
        '
        'displayLine1
        '
        Me.displayLine1.Bounds = New System.Drawing.Rectangle(90, 121, 140, 19)
        Me.displayLine1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.displayLine1.MaxDropDownItems = 24
        Me.displayLine1.Name = "displayLine1"
        Me.displayLine1.TabIndex = 10
        '
        'header
        '
        Me.header.Bounds = New System.Drawing.Rectangle(90, 76, 140, 19)
        Me.header.Enabled = False
        Me.header.Name = "header"
        '
        'showLastFmLove
        '
        Me.showLastFmLove.Bounds = New System.Drawing.Rectangle(145, 207, 130, 13)
        Me.showLastFmLove.Name = "showLastFmLove"
        Me.showLastFmLove.TabIndex = 15
        Me.showLastFmLove.Text = "and last.fm love status"
        '
        'popupSizeLabel3
        '
        Me.popupSizeLabel3.Bounds = New System.Drawing.Rectangle(297, 27, 18, 13)
        Me.popupSizeLabel3.Name = "popupSizeLabel3"
        Me.popupSizeLabel3.Text = "px"
        '
        'popupHeight
        '
        Me.popupHeight.Bounds = New System.Drawing.Rectangle(253, 26, 36, 19)
        Me.popupHeight.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.popupHeight.Enabled = False
        Me.popupHeight.Name = "popupHeight"
        Me.popupHeight.TabIndex = 3
        '
        'popupSizeLabel2
        '
        Me.popupSizeLabel2.Bounds = New System.Drawing.Rectangle(244, 27, 12, 13)
        Me.popupSizeLabel2.Name = "popupSizeLabel2"
        Me.popupSizeLabel2.Text = "x"
        '
        'popupWidth
        '
        Me.popupWidth.Bounds = New System.Drawing.Rectangle(204, 26, 36, 19)
        Me.popupWidth.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.popupWidth.Enabled = False
        Me.popupWidth.Name = "popupWidth"
        Me.popupWidth.TabIndex = 2
        '
        'showTrackRating
        '
        Me.showTrackRating.Bounds = New System.Drawing.Rectangle(30, 207, 106, 13)
        Me.showTrackRating.Name = "showTrackRating"
        Me.showTrackRating.TabIndex = 14
        Me.showTrackRating.Text = "show track rating"
        '
        'showFileProperties
        '
        Me.showFileProperties.Bounds = New System.Drawing.Rectangle(30, 228, 115, 13)
        Me.showFileProperties.Name = "showFileProperties"
        Me.showFileProperties.TabIndex = 16
        Me.showFileProperties.Text = "show file properties"
        '
        'font4
        '
        Me.font4.Bounds = New System.Drawing.Rectangle(244, 184, 155, 19)
        Me.font4.Enabled = False
        Me.font4.Name = "font4"
        '
        'line4Label
        '
        Me.line4Label.Bounds = New System.Drawing.Rectangle(30, 186, 35, 13)
        Me.line4Label.Name = "line4Label"
        Me.line4Label.Text = "line 4:"
        '
        'popupSizeCheck
        '
        Me.popupSizeCheck.Bounds = New System.Drawing.Rectangle(30, 27, 159, 13)
        Me.popupSizeCheck.Name = "popupSizeCheck"
        Me.popupSizeCheck.TabIndex = 1
        Me.popupSizeCheck.Text = "override popup window size:"
        '
        'headerFont
        '
        Me.headerFont.Bounds = New System.Drawing.Rectangle(244, 76, 155, 19)
        Me.headerFont.Enabled = False
        Me.headerFont.Name = "headerFont"
        '
        'headerLabel
        '
        Me.headerLabel.Bounds = New System.Drawing.Rectangle(30, 78, 43, 13)
        Me.headerLabel.Name = "headerLabel"
        Me.headerLabel.Text = "header:"
        '
        'font3
        '
        Me.font3.Bounds = New System.Drawing.Rectangle(244, 163, 155, 19)
        Me.font3.Enabled = False
        Me.font3.Name = "font3"
        '
        'font2
        '
        Me.font2.Bounds = New System.Drawing.Rectangle(244, 142, 155, 19)
        Me.font2.Enabled = False
        Me.font2.Name = "font2"
        '
        'font1
        '
        Me.font1.Bounds = New System.Drawing.Rectangle(244, 121, 155, 19)
        Me.font1.Enabled = False
        Me.font1.Name = "font1"
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(249, 323, 70, 21)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Save"
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(329, 323, 70, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Close"
        '
        'tagsHeaderLabel
        '
        Me.tagsHeaderLabel.Bounds = New System.Drawing.Rectangle(30, 55, 77, 13)
        Me.tagsHeaderLabel.Name = "tagsHeaderLabel"
        Me.tagsHeaderLabel.Text = "displayed tags:"
        '
        'line3Label
        '
        Me.line3Label.Bounds = New System.Drawing.Rectangle(30, 165, 35, 13)
        Me.line3Label.Name = "line3Label"
        Me.line3Label.Text = "line 3:"
        '
        'line2Label
        '
        Me.line2Label.Bounds = New System.Drawing.Rectangle(30, 144, 35, 13)
        Me.line2Label.Name = "line2Label"
        Me.line2Label.Text = "line 2:"
        '
        'line1Label
        '
        Me.line1Label.Bounds = New System.Drawing.Rectangle(30, 123, 35, 13)
        Me.line1Label.Name = "line1Label"
        Me.line1Label.Text = "line 1:"
        '
        'NowPlayingNotificationSettingsPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.showTrackPosition)
        Me.Controls.Add(Me.popupOpacity)
        Me.Controls.Add(Me.popupOpaqueLabel)
        Me.Controls.Add(Me.popupTransparentLabel)
        Me.Controls.Add(Me.propertiesFont)
        Me.Controls.Add(Me.fontOverride)
        Me.Controls.Add(Me.displayLine4)
        Me.Controls.Add(Me.displayLine3)
        Me.Controls.Add(Me.displayLine2)
        Me.Controls.Add(Me.displayLine1)
        Me.Controls.Add(Me.header)
        Me.Controls.Add(Me.showLastFmLove)
        Me.Controls.Add(Me.popupSizeLabel3)
        Me.Controls.Add(Me.popupHeight)
        Me.Controls.Add(Me.popupSizeLabel2)
        Me.Controls.Add(Me.popupWidth)
        Me.Controls.Add(Me.showTrackRating)
        Me.Controls.Add(Me.showFileProperties)
        Me.Controls.Add(Me.font4)
        Me.Controls.Add(Me.line4Label)
        Me.Controls.Add(Me.popupSizeCheck)
        Me.Controls.Add(Me.headerFont)
        Me.Controls.Add(Me.headerLabel)
        Me.Controls.Add(Me.font3)
        Me.Controls.Add(Me.font2)
        Me.Controls.Add(Me.font1)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.tagsHeaderLabel)
        Me.Controls.Add(Me.line3Label)
        Me.Controls.Add(Me.line2Label)
        Me.Controls.Add(Me.line1Label)
        Me.Name = "NowPlayingNotificationSettingsPanel"
        Me.Size = New System.Drawing.Size(434, 359)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
