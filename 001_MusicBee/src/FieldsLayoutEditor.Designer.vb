Partial Friend NotInheritable Class FieldsLayoutEditor

    Private ReadOnly mainPanel As New MusicBee.Controls.Panel()
    Private ReadOnly fieldsPanel As New MusicBee.Controls.Panel()
    Private ReadOnly alignmentLabel As New MusicBee.Controls.Label()
    Private ReadOnly newTextLabel As New MusicBee.Controls.Label()
    Private ReadOnly origTextLabel As New MusicBee.Controls.Label()
    Private ReadOnly typeLabel As New MusicBee.Controls.Label()
    Private ReadOnly formatingHeader As New MusicBee.Controls.Label()
    Private ReadOnly separatorLine As New MusicBee.Controls.Line()
    Private ReadOnly tagsTrackNoFormat As New MusicBee.Controls.TextBox()
    Private ReadOnly tagsDiscAndTrackNoSeparator As New MusicBee.Controls.TextBox()
    Private ReadOnly tagsDiscNoFormat As New MusicBee.Controls.TextBox()
    Private ReadOnly tagsDiscAndTrackNoFormatLabel As New MusicBee.Controls.Label()
    Private ReadOnly mergeEncodingQuality As New MusicBee.Controls.CheckBox()

    Private ReadOnly actionButton As New MusicBee.Controls.Button()
    Private ReadOnly closeButton As New MusicBee.Controls.Button()

End Class
