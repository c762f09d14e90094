' Hosts the now-playing notification settings panel in its own titled form, sized to the panel and
' placed near the given point. When the panel signals it is closing, the form takes the panel's
' result as its DialogResult and closes.
Imports MusicBee.Controls

Friend NotInheritable Class NowPlayingNotificationSettings
    Inherits MusicBee.Controls.Form

    Private ReadOnly mainPanel As New NowPlayingNotificationSettingsPanel(Me)

    Public Sub New(ByVal location As Point)
        Text = Localisation.GetTranslation("NPP.frm.89994ADC", "Customise Now Playing Notification")
        ' SetClientSize returns the point at which the panel sits once the client area has been
        ' fitted to the panel's size.
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Controls.Add(mainPanel)
        SetBoundedLocation(Me, location, True)
        AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
    End Sub

    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
        Me.DialogResult = result
        Me.Close()
    End Sub

End Class
