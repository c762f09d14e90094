Partial Class EqualiserSettingsDialog
    Inherits MusicBee.Controls.Form

    Private ReadOnly mainPanel As New EqualiserSettingsPanel(Me)

End Class
