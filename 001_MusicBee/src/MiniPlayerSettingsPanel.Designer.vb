Imports MusicBee.Controls

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial NotInheritable Class MiniPlayerSettingsPanel
    Inherits SettingsPanel

    Private modernShowAlbumArtwork As CheckBox
    Private modernShowSpectrum As CheckBox
    Private showTrackRating As CheckBox
    Private modernFieldsLabel As Label
    Private modernCustomFont As CheckBox
    Private modernContrastLabel As Label
    Private showLastFmLove As CheckBox
    Private narrowLayout As RadioButton
    Private wideLayout As RadioButton
    Private applyButton As Button
    Private closeButton As Button
    Private actionButton As Button

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.modernShowAlbumArtwork = New CheckBox()
        Me.modernShowSpectrum = New CheckBox()
        Me.showTrackRating = New CheckBox()
        Me.modernFieldsLabel = New Label()
        Me.modernCustomFont = New CheckBox()
        Me.modernContrastLabel = New Label()
        Me.showLastFmLove = New CheckBox()
        Me.narrowLayout = New RadioButton()
        Me.wideLayout = New RadioButton()
        Me.applyButton = New Button()
        Me.closeButton = New Button()
        Me.actionButton = New Button()
        Me.SuspendLayout()
        Me.modernShowAlbumArtwork.Bounds = New Rectangle(29, 50, 119, 13)
        Me.modernShowAlbumArtwork.Checked = True
        Me.modernShowAlbumArtwork.CheckState = System.Windows.Forms.CheckState.Checked
        Me.modernShowAlbumArtwork.Enabled = False
        Me.modernShowAlbumArtwork.Name = "modernShowAlbumArtwork"
        Me.modernShowAlbumArtwork.TabIndex = 0
        Me.modernShowAlbumArtwork.TabStop = False
        Me.modernShowAlbumArtwork.Text = "show album artwork"
        Me.modernShowSpectrum.Bounds = New Rectangle(29, 67, 156, 13)
        Me.modernShowSpectrum.Name = "modernShowSpectrum"
        Me.modernShowSpectrum.TabIndex = 4
        Me.modernShowSpectrum.Text = "show spectrum visualisation"
        Me.showTrackRating.Bounds = New Rectangle(11, 174, 24, 17)
        Me.showTrackRating.Name = "showTrackRating"
        Me.showTrackRating.TabIndex = 1001
        Me.modernFieldsLabel.Bounds = New Rectangle(30, 86, 69, 13)
        Me.modernFieldsLabel.Name = "modernFieldsLabel"
        Me.modernFieldsLabel.Text = "display fields:"
        Me.modernCustomFont.Bounds = New Rectangle(204, 86, 24, 17)
        Me.modernCustomFont.Name = "modernCustomFont"
        Me.modernCustomFont.TabIndex = 5
        Me.modernContrastLabel.Bounds = New Rectangle(332, 86, 5, 15)
        Me.modernContrastLabel.Name = "modernContrastLabel"
        Me.showLastFmLove.Bounds = New Rectangle(11, 191, 24, 17)
        Me.showLastFmLove.Name = "showLastFmLove"
        Me.showLastFmLove.TabIndex = 1002
        Me.narrowLayout.Bounds = New Rectangle(11, 13, 88, 13)
        Me.narrowLayout.Name = "narrowLayout"
        Me.narrowLayout.TabIndex = 1
        Me.narrowLayout.Text = "narrow layout"
        Me.wideLayout.Bounds = New Rectangle(11, 31, 78, 13)
        Me.wideLayout.Name = "wideLayout"
        Me.wideLayout.TabIndex = 2
        Me.wideLayout.Text = "wide layout"
        Me.applyButton.Bounds = New Rectangle(226, 247, 75, 21)
        Me.applyButton.Name = "applyButton"
        Me.applyButton.Text = "Apply"
        Me.closeButton.Bounds = New Rectangle(394, 247, 75, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Close"
        Me.actionButton.Bounds = New Rectangle(310, 247, 75, 21)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Save"
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.applyButton)
        Me.Controls.Add(Me.wideLayout)
        Me.Controls.Add(Me.narrowLayout)
        Me.Controls.Add(Me.modernShowAlbumArtwork)
        Me.Controls.Add(Me.modernShowSpectrum)
        Me.Controls.Add(Me.showTrackRating)
        Me.Controls.Add(Me.modernFieldsLabel)
        Me.Controls.Add(Me.modernCustomFont)
        Me.Controls.Add(Me.modernContrastLabel)
        Me.Controls.Add(Me.showLastFmLove)
        Me.Name = "MiniPlayerSettingsPanel"
        Me.Size = New Size(485, 280)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
