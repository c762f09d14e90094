Imports MusicBee.Controls

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class SystemConfigurationPanel3
    Inherits SettingsPanel

    Private layoutTaskbarPlayerHeader As Label
    Private layoutTaskbarPlayerLine As Line
    Private layoutPlayerShowButttonsLabel As Label
    Private layoutPlayerShowPlayerControlButtons As CheckBox
    Private layoutPlayerShowStopButton As CheckBox
    Private layoutPlayerShowArtworkOnly As CheckBox
    Private layoutPlayerShowRatingButtons As CheckBox
    Private layoutPlayerShowLastFmLoveButton As CheckBox
    Private layoutPlayerShowVolumeButtons As CheckBox
    Private layoutPlayerShowShuffleButton As CheckBox
    Private layoutPlayerShowMuteButton As CheckBox
    Private layoutMiniPlayerHeader As Label
    Private layoutMiniPlayerLine As Line
    Private layoutPlayerShowPreview As CheckBox

'Control Designer
'----------------
<System.Diagnostics.DebuggerStepThrough()>
Private Sub InitializeComponent()
        Me.layoutTaskbarPlayerHeader = New MusicBee.Controls.Label()
        Me.layoutTaskbarPlayerLine = New MusicBee.Controls.Line()
        Me.layoutPlayerShowButttonsLabel = New MusicBee.Controls.Label()
        Me.layoutPlayerShowPlayerControlButtons = New MusicBee.Controls.CheckBox()
        Me.layoutPlayerShowStopButton = New MusicBee.Controls.CheckBox()
        Me.layoutPlayerShowArtworkOnly = New MusicBee.Controls.CheckBox()
        Me.layoutPlayerShowRatingButtons = New MusicBee.Controls.CheckBox()
        Me.layoutPlayerShowLastFmLoveButton = New MusicBee.Controls.CheckBox()
        Me.layoutPlayerShowVolumeButtons = New MusicBee.Controls.CheckBox()
        Me.layoutPlayerShowShuffleButton = New MusicBee.Controls.CheckBox()
        Me.layoutPlayerShowMuteButton = New MusicBee.Controls.CheckBox()
        Me.layoutMiniPlayerHeader = New MusicBee.Controls.Label()
        Me.layoutMiniPlayerLine = New MusicBee.Controls.Line()
        Me.layoutPlayerShowPreview = New MusicBee.Controls.CheckBox()
        Me.SuspendLayout()
        '
        'layoutTaskbarPlayerHeader
        '
        Me.layoutTaskbarPlayerHeader.Bounds = New System.Drawing.Rectangle(24, 247, 85, 13)
        Me.layoutTaskbarPlayerHeader.Name = "layoutTaskbarPlayerHeader"
        Me.layoutTaskbarPlayerHeader.Text = "  taskbar player  "
        '
        'layoutTaskbarPlayerLine
        '
        Me.layoutTaskbarPlayerLine.Bounds = New System.Drawing.Rectangle(11, 256, 475, 1)
        Me.layoutTaskbarPlayerLine.Name = "layoutTaskbarPlayerLine"
        '
        'layoutPlayerShowButttonsLabel
        '
        Me.layoutPlayerShowButttonsLabel.Bounds = New System.Drawing.Rectangle(31, 292, 148, 13)
        Me.layoutPlayerShowButttonsLabel.Name = "layoutPlayerShowButttonsLabel"
        Me.layoutPlayerShowButttonsLabel.Text = "show buttons (max 7 buttons):"
        '
        'layoutPlayerShowPlayerControlButtons
        '
        Me.layoutPlayerShowPlayerControlButtons.Bounds = New System.Drawing.Rectangle(31, 313, 103, 13)
        Me.layoutPlayerShowPlayerControlButtons.Checked = True
        Me.layoutPlayerShowPlayerControlButtons.CheckState = System.Windows.Forms.CheckState.Checked
        Me.layoutPlayerShowPlayerControlButtons.Enabled = False
        Me.layoutPlayerShowPlayerControlButtons.Name = "layoutPlayerShowPlayerControlButtons"
        Me.layoutPlayerShowPlayerControlButtons.TabIndex = 0
        Me.layoutPlayerShowPlayerControlButtons.TabStop = False
        Me.layoutPlayerShowPlayerControlButtons.Text = "player control (3)"
        '
        'layoutPlayerShowStopButton
        '
        Me.layoutPlayerShowStopButton.Bounds = New System.Drawing.Rectangle(31, 330, 60, 13)
        Me.layoutPlayerShowStopButton.Name = "layoutPlayerShowStopButton"
        Me.layoutPlayerShowStopButton.TabIndex = 300
        Me.layoutPlayerShowStopButton.Text = "stop (1)"
        '
        'layoutPlayerShowArtworkOnly
        '
        Me.layoutPlayerShowArtworkOnly.Bounds = New System.Drawing.Rectangle(31, 371, 191, 13)
        Me.layoutPlayerShowArtworkOnly.Name = "layoutPlayerShowArtworkOnly"
        Me.layoutPlayerShowArtworkOnly.TabIndex = 310
        Me.layoutPlayerShowArtworkOnly.Text = "show artwork only (no track details)"
        '
        'layoutPlayerShowRatingButtons
        '
        Me.layoutPlayerShowRatingButtons.Bounds = New System.Drawing.Rectangle(171, 330, 115, 13)
        Me.layoutPlayerShowRatingButtons.Name = "layoutPlayerShowRatingButtons"
        Me.layoutPlayerShowRatingButtons.TabIndex = 303
        Me.layoutPlayerShowRatingButtons.Text = "rating up/ down (2)"
        '
        'layoutPlayerShowLastFmLoveButton
        '
        Me.layoutPlayerShowLastFmLoveButton.Bounds = New System.Drawing.Rectangle(171, 313, 93, 13)
        Me.layoutPlayerShowLastFmLoveButton.Name = "layoutPlayerShowLastFmLoveButton"
        Me.layoutPlayerShowLastFmLoveButton.TabIndex = 302
        Me.layoutPlayerShowLastFmLoveButton.Text = "last.fm love (1)"
        '
        'layoutPlayerShowVolumeButtons
        '
        Me.layoutPlayerShowVolumeButtons.Bounds = New System.Drawing.Rectangle(318, 330, 123, 13)
        Me.layoutPlayerShowVolumeButtons.Name = "layoutPlayerShowVolumeButtons"
        Me.layoutPlayerShowVolumeButtons.TabIndex = 305
        Me.layoutPlayerShowVolumeButtons.Text = "volume up/ down (2)"
        '
        'layoutPlayerShowShuffleButton
        '
        Me.layoutPlayerShowShuffleButton.Bounds = New System.Drawing.Rectangle(31, 347, 103, 13)
        Me.layoutPlayerShowShuffleButton.Name = "layoutPlayerShowShuffleButton"
        Me.layoutPlayerShowShuffleButton.TabIndex = 301
        Me.layoutPlayerShowShuffleButton.Text = "toggle shuffle (1)"
        '
        'layoutPlayerShowMuteButton
        '
        Me.layoutPlayerShowMuteButton.Bounds = New System.Drawing.Rectangle(318, 313, 100, 13)
        Me.layoutPlayerShowMuteButton.Name = "layoutPlayerShowMuteButton"
        Me.layoutPlayerShowMuteButton.TabIndex = 304
        Me.layoutPlayerShowMuteButton.Text = "volume mute (1)"
        '
        'layoutMiniPlayerHeader
        '
        Me.layoutMiniPlayerHeader.Bounds = New System.Drawing.Rectangle(24, 6, 68, 13)
        Me.layoutMiniPlayerHeader.Name = "layoutMiniPlayerHeader"
        Me.layoutMiniPlayerHeader.Text = "  mini player  "
        '
        'layoutMiniPlayerLine
        '
        Me.layoutMiniPlayerLine.Bounds = New System.Drawing.Rectangle(11, 15, 475, 1)
        Me.layoutMiniPlayerLine.Name = "layoutMiniPlayerLine"
        '
        'layoutPlayerShowPreview
        '
        Me.layoutPlayerShowPreview.Bounds = New System.Drawing.Rectangle(31, 270, 285, 13)
        Me.layoutPlayerShowPreview.Name = "layoutPlayerShowPreview"
        Me.layoutPlayerShowPreview.TabIndex = 299
        Me.layoutPlayerShowPreview.Text = "show playing track details in the taskbar popup window"
        '
        'SystemConfigurationPanel3
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.layoutPlayerShowPreview)
        Me.Controls.Add(Me.layoutTaskbarPlayerHeader)
        Me.Controls.Add(Me.layoutTaskbarPlayerLine)
        Me.Controls.Add(Me.layoutPlayerShowButttonsLabel)
        Me.Controls.Add(Me.layoutPlayerShowPlayerControlButtons)
        Me.Controls.Add(Me.layoutPlayerShowStopButton)
        Me.Controls.Add(Me.layoutPlayerShowArtworkOnly)
        Me.Controls.Add(Me.layoutPlayerShowRatingButtons)
        Me.Controls.Add(Me.layoutPlayerShowLastFmLoveButton)
        Me.Controls.Add(Me.layoutPlayerShowVolumeButtons)
        Me.Controls.Add(Me.layoutPlayerShowShuffleButton)
        Me.Controls.Add(Me.layoutPlayerShowMuteButton)
        Me.Controls.Add(Me.layoutMiniPlayerHeader)
        Me.Controls.Add(Me.layoutMiniPlayerLine)
        Me.Name = "SystemConfigurationPanel3"
        Me.Size = New System.Drawing.Size(485, 598)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
