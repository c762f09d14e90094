''' <summary>
''' Opens the now playing notification settings page in a dialog at a given position, under a
''' localised title.
''' </summary>
Friend NotInheritable Class NowPlayingNotificationDialog
    Inherits DialogFormBase

    Public Sub New(ByVal position As Point)
        MyBase.New(New NowPlayingSettingsPage, Nothing, position, False)
        Text = Localiser.GetText("NPP.frm.89994ADC", "Customise Now Playing Notification")
    End Sub

End Class
