''' <summary>
''' Shows a LibrarySelectorAddNewPanel in a form sized to the panel and placed near the given point,
''' and exposes the panel's library configuration. Focus setup is put off until the form is shown.
''' The panel's closing event sets the form's DialogResult, which ends the modal dialog with the
''' panel's chosen result.
''' </summary>
Friend NotInheritable Class LibrarySelectorAddNewDialog
    Inherits Controls.Form

    Private ReadOnly mainPanel As New LibrarySelectorAddNewPanel(Me)

    Public Sub New(ByVal location As Point)
        Text = Localisation.GetTranslation("Lib.frm.6823ED3A", "Add Library")
        AutoValidate = Windows.Forms.AutoValidate.EnableAllowFocusChange

        Controls.Add(mainPanel)
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Controls.Add(mainPanel)
        SetBoundedLocation(Me, location, True)

        AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
    End Sub

    Public ReadOnly Property LibraryConfiguration() As Media.LibraryConfigurationParameters
        Get
            Return mainPanel.LibraryConfiguration
        End Get
    End Property

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        mainPanel.CompleteInitialisation()
    End Sub

    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
        DialogResult = result
    End Sub

End Class
