Partial Friend NotInheritable Class RadioPlaylistEditor
    Inherits MusicBee.Controls.Form

    Private ReadOnly mainPanel As New RadioPlaylistEditorPanel(Me)

End Class
