Partial Class ErrorDialog
    Inherits MusicBee.Controls.Form

    Private ReadOnly mainPanel As New MusicBee.Controls.Panel
    Private ReadOnly sendButton As New MusicBee.Controls.Button
    Private ReadOnly closeButton As New MusicBee.Controls.Button
    Private ReadOnly prompt As New MusicBee.Controls.Label
    Private ReadOnly errorDetail As New MusicBee.Controls.TextBox
    Private ReadOnly urlLabel As New MusicBee.Controls.Label

End Class
