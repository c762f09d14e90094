' Hosts a layout-settings panel in a dialog whose client area is sized to fit it, and closes with
' whatever result the panel reports when it signals closing; ApplyChanges is raised through
' OnApplyChanges.
Imports MusicBee.Controls

Friend NotInheritable Class NowPlayingSettingsEditor
    Inherits Form

#Region "Events"
    Public Event ApplyChanges As EventHandler
#End Region

#Region "Data"
    Private ReadOnly mainPanel As NowPlayingSettingsPanel
#End Region

#Region "Ctor"
    Public Sub New()
        Me.Text = Localisation.GetTranslation("NPL.frm.12A453AC", "Now Playing Layout Configuration")

        Me.mainPanel = New NowPlayingSettingsPanel(Me)
        ' The point returned after sizing the client area to the panel becomes the panel's
        ' location.
        Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)
        Me.Controls.Add(Me.mainPanel)

        Form.SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)
        AddHandler Me.mainPanel.PanelClosing, AddressOf Me.mainPanel_PanelClosing
        ' Defaults to Cancel so closing the window without the panel's closing event reports
        ' Cancel.
        Me.DialogResult = DialogResult.Cancel
    End Sub
#End Region

#Region "Handlers"
    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
        ' The panel's result replaces the Cancel default before closing; the state argument is
        ' ignored.
        Me.DialogResult = result
        Me.Close()
    End Sub

#End Region

#Region "Methods"
    Public Sub OnApplyChanges()
        RaiseEvent ApplyChanges(Me, EventArgs.Empty)
    End Sub

#End Region
End Class
