<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class PanelLayoutTrackDetailPanel
    Inherits Controls.SettingsPanel

    Private trackDetailHeaderContrastLabel As Controls.Label
    Private trackDetailInfoLabel As Controls.Label
    Private trackDetailHeaderFont As Controls.FontSelectorBox
    Private trackDetailFontOverride As Controls.CheckBox
    Private trackDetailHeader As Controls.Label

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.trackDetailHeaderContrastLabel = New MusicBee.Controls.Label()
        Me.trackDetailInfoLabel = New MusicBee.Controls.Label()
        Me.trackDetailHeaderFont = New MusicBee.Controls.FontSelectorBox()
        Me.trackDetailFontOverride = New MusicBee.Controls.CheckBox()
        Me.trackDetailHeader = New MusicBee.Controls.Label()
        Me.SuspendLayout()
        '
        'trackDetailHeaderContrastLabel
        '
        Me.trackDetailHeaderContrastLabel.Bounds = New System.Drawing.Rectangle(273, 29, 48, 13)
        Me.trackDetailHeaderContrastLabel.Name = "trackDetailHeaderContrastLabel"
        Me.trackDetailHeaderContrastLabel.Text = "contrast:"
        '
        'trackDetailInfoLabel
        '
        Me.trackDetailInfoLabel.AutoSize = False
        Me.trackDetailInfoLabel.Bounds = New System.Drawing.Rectangle(27, 70, 397, 30)
        Me.trackDetailInfoLabel.Name = "trackDetailInfoLabel"
        Me.trackDetailInfoLabel.Text = "grouping is enabled in the main panel (right click on the header bar/ Group By)"
        Me.trackDetailInfoLabel.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.trackDetailInfoLabel.TextTrimStyle = TextTrimStyle.WordBreak
        '
        'trackDetailHeaderFont
        '
        Me.trackDetailHeaderFont.Bounds = New System.Drawing.Rectangle(26, 47, 175, 19)
        Me.trackDetailHeaderFont.Enabled = False
        Me.trackDetailHeaderFont.Name = "trackDetailHeaderFont"
        '
        'trackDetailFontOverride
        '
        Me.trackDetailFontOverride.Bounds = New System.Drawing.Rectangle(26, 29, 180, 13)
        Me.trackDetailFontOverride.Name = "trackDetailFontOverride"
        Me.trackDetailFontOverride.TabIndex = 6
        Me.trackDetailFontOverride.Text = "set grouping header custom font:"
        '
        'trackDetailHeader
        '
        Me.trackDetailHeader.AutoSize = False
        Me.trackDetailHeader.Bounds = New System.Drawing.Rectangle(4, 3, 408, 15)
        Me.trackDetailHeader.Name = "trackDetailHeader"
        Me.trackDetailHeader.Text = "Track Detail Layout"
        Me.trackDetailHeader.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PanelLayoutTrackDetailPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.trackDetailHeaderContrastLabel)
        Me.Controls.Add(Me.trackDetailInfoLabel)
        Me.Controls.Add(Me.trackDetailHeaderFont)
        Me.Controls.Add(Me.trackDetailFontOverride)
        Me.Controls.Add(Me.trackDetailHeader)
        Me.Name = "PanelLayoutTrackDetailPanel"
        Me.Size = New System.Drawing.Size(448, 117)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
