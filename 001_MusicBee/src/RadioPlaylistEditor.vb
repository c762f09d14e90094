' Dialog that hosts the playlist mixer panel. It reopens at the position last stored under
' "RPL.Bounds", falling back to the caller's location, and stores its bounds again after every
' move. When the panel raises PanelClosing, its result becomes DialogResult, which closes the form
' when it is shown modally.
Partial Friend NotInheritable Class RadioPlaylistEditor
    Inherits MusicBee.Controls.Form

    Public Sub New(location As Point)
        AutoValidate = Windows.Forms.AutoValidate.EnableAllowFocusChange

        mainPanel.Location = SetClientSize(mainPanel.Size)
        Controls.Add(mainPanel)

        Dim savedBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("RPL.Bounds")
        If Not savedBounds.IsEmpty Then
            MyBase.SetBoundedLocation(Me, savedBounds.Location, True)
        Else
            MyBase.SetBoundedLocation(Me, location, True)
        End If

        AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
    End Sub

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        Settings.DialogStateSettings.SetValue("RPL.Bounds", Bounds)
        MyBase.OnLocationChanged(e)
    End Sub

    Public Sub Load(playlist As Media.RadioPlaylist)
        Text = Localisation.GetTranslation("RPL.frm.7542BFD3", "Playlist Mixer") & " - " & playlist.Name
        mainPanel.Load(playlist)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        ' Wiring the panel's accept and cancel buttons is deferred to Shown; the panel sets them
        ' on this form.
        mainPanel.CompleteInitialisation()
        MyBase.OnShown(e)
    End Sub

    Private Sub mainPanel_PanelClosing(result As DialogResult, state As Object)
        DialogResult = result
    End Sub
End Class
