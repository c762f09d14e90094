Imports MusicBee.Controls

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial NotInheritable Class PanelLayoutThumbnailPanel
    Inherits SettingsPanel

    Private trackWithThumbnailHeader As Label
    Private playingTracksThumbContainer As PlayingTracksThumbLayoutSettingsPanel

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.trackWithThumbnailHeader = New Label()
        Me.playingTracksThumbContainer = New PlayingTracksThumbLayoutSettingsPanel()
        Me.SuspendLayout()
        Me.trackWithThumbnailHeader.AutoSize = False
        Me.trackWithThumbnailHeader.Bounds = New Rectangle(4, 3, 408, 15)
        Me.trackWithThumbnailHeader.Name = "trackWithThumbnailHeader"
        Me.trackWithThumbnailHeader.Text = "Track with Thumbnail Layout"
        Me.trackWithThumbnailHeader.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.playingTracksThumbContainer.Bounds = New Rectangle(26, 29, 348, 202)
        Me.playingTracksThumbContainer.Name = "playingTracksThumbContainer"
        Me.playingTracksThumbContainer.TabIndex = 0
        Me.playingTracksThumbContainer.TabStop = False
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.playingTracksThumbContainer)
        Me.Controls.Add(Me.trackWithThumbnailHeader)
        Me.Name = "PanelLayoutThumbnailPanel"
        Me.Size = New Size(448, 304)
        Me.ResumeLayout(False)
    End Sub

End Class
