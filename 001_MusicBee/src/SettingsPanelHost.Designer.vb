<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class SettingsPanelHost
    Inherits ActionHost

    Private playingTracksThumbContainer As SettingsPanelHost.ThumbnailContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.playingTracksThumbContainer = New SettingsPanelHost.ThumbnailContainer
        Me.SuspendLayout()
        '
        'playingTracksThumbContainer
        '
        Me.playingTracksThumbContainer.SetDirty(False)
        Me.playingTracksThumbContainer.Location = New System.Drawing.Point(26, 11)
        Me.playingTracksThumbContainer.Name = "playingTracksThumbContainer"
        Me.playingTracksThumbContainer.Size = New System.Drawing.Size(348, 202)
        Me.playingTracksThumbContainer.TabIndex = 0
        Me.playingTracksThumbContainer.TabStop = False
        '
        'PanelLayoutThumbnailPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.playingTracksThumbContainer)
        Me.Name = "PanelLayoutThumbnailPanel"
        Me.Size = New System.Drawing.Size(448, 304)
        Me.ResumeLayout(False)

    End Sub
End Class
