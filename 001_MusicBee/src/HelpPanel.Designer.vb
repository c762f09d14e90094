Partial Class HelpPanel
    Inherits MusicBee.Controls.Form

    Private ReadOnly titleLabel As MusicBee.Controls.Label
    Private ReadOnly logoImage As MusicBee.Controls.PictureBox
    Private ReadOnly contentHost As MusicBee.Controls.Panel
    Private ReadOnly helpText As MusicBee.Controls.TextBox
    Private ReadOnly sectionLabel1 As MusicBee.Controls.Label
    Private ReadOnly sectionLabel2 As MusicBee.Controls.Label
    Private ReadOnly sectionLabel3 As MusicBee.Controls.Label
    Private ReadOnly detailText As MusicBee.Controls.TextBox
    Private ReadOnly forumButton As MusicBee.Controls.Button
    Private ReadOnly closeButton As MusicBee.Controls.Button

End Class
