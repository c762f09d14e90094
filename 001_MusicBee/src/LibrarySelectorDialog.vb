''' <summary>
''' Top-most startup window that hosts a LibrarySelectorPanel. The panel's PanelClosing event sets
''' this form's DialogResult, which ends a modal ShowDialog, and the caller then reads the chosen
''' settings through LibraryConfiguration.
''' </summary>
Friend NotInheritable Class LibrarySelectorDialog
    Inherits Controls.Form

    Public ReadOnly Property LibraryConfiguration() As LibraryConfigurationParameters
        Get
            Return mainPanel.LibraryConfiguration
        End Get
    End Property

    Private ReadOnly mainPanel As New LibrarySelectorPanel(Me)

    Public Sub New()
        Text = "MusicBee"
        TopMost = True
        ShowInTaskbar = True
        StartPosition = FormStartPosition.CenterScreen
        Icon = ImageGallery.ApplicationIconSmall
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Controls.Add(mainPanel)
        AddHandler mainPanel.PanelClosing, AddressOf Me.mainPanel_PanelClosing
    End Sub

    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
        DialogResult = result
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        ' The window is top-most only until first shown, so it appears above other windows without
        ' staying there.
        TopMost = False
        MyBase.OnShown(e)
    End Sub
End Class
