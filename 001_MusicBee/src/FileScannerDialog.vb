' Hosts a FileScannerPanel in a form and ties its lifetime to the panel. The constructor restores
' the last saved location, and each later move writes the bounds back to the dialog state
' settings. The panel's CompleteInitialisation is held back until the form is first shown. A user
' close while the panel is active first asks whether to abort. The panel ends the dialog by
' raising PanelClosing, which passes its result on as the form's DialogResult.
#Region "Imports"
Imports System.ComponentModel
Imports MusicBee.Controls
#End Region

Friend NotInheritable Class FileScannerDialog
    Inherits Controls.Form

#Region "Fields"
    Private ReadOnly mainPanel As FileScannerPanel
    Private ReadOnly mouseHandler As MouseMessageFilter
#End Region

#Region "Initialisation"
    Public Sub New()
        MyBase.New()

        mainPanel = New FileScannerPanel(Me)
        mouseHandler = New MouseMessageFilter(Me)

        Text = Localisation.GetTranslation("Main.menu.ReAdFi", "Scan Folders for New Files")

        ' SetClientSize sizes the client area to fit the panel and returns the point where the
        ' panel is placed.
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Me.Controls.Add(mainPanel)

        ' The bounds come from OnLocationChanged, and only their location is reused. An empty
        ' rectangle means nothing was saved yet, so the default window location is used.
        Dim savedBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Scan.Bounds")
        If Not savedBounds.IsEmpty Then
            SetBoundedLocation(Me, savedBounds.Location, True)
        Else
            SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)
        End If

        AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
    End Sub
#End Region

#Region "Methods"
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Only closes started by the user are checked. If the application is locked or no scan is
        ' running, the form closes without a prompt.
        If e.CloseReason = CloseReason.UserClosing Then
            If Not Settings.EnvironmentSettings.ApplicationLocked AndAlso mainPanel.IsActive Then
                If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing Then
                    ' No is the default button. Any answer other than Yes cancels the close, so
                    ' the scan keeps running.
                    If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, Localisation.GetTranslation("Scan.msg.Fasbs-dywt", "Files are still being scanned - do you want to abort the process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                        e.Cancel = True
                    End If
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' This runs on every move, so the next dialog opens where this one was left.
        Settings.DialogStateSettings.SetValue("Scan.Bounds", Me.Bounds)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        mainPanel.CompleteInitialisation()
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property IsActive As Boolean
        Get
            Return mainPanel.IsActive
        End Get
    End Property
#End Region

#Region "Event Handlers"
    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
        ' The panel's result becomes the dialog's result. The state argument is ignored.
        DialogResult = result
        Close()
    End Sub
#End Region
End Class
