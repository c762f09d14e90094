Partial Class CdRipSettingsDialog
	Private ReadOnly mainPanel As New MusicBee.Controls.Panel
	Private ReadOnly ripSettingsPanel As New CdRipSettingsPanel
	Private ReadOnly closeButton As New MusicBee.Controls.Button
	Private ReadOnly actionButton As New MusicBee.Controls.Button
End Class
