''' <summary>
''' Welcome window that hosts a centred LibraryImportForm and takes its DialogResult from the
''' panel's result. On any close except a Windows shutdown, the panel is asked to confirm stopping a
''' scan and may cancel the close.
''' </summary>
Friend NotInheritable Class WelcomeForm
    Inherits FormBase
    Private ReadOnly _importPanel As LibraryImportForm
    Public Sub New()
        Me._importPanel = New LibraryImportForm(Me)
        Me.Text = Localiser.GetText("Welc.frm.34585157", "Welcome")
        Me._importPanel.Location = Me.GetCenteredLocation(Me._importPanel.Size)
        Me.Controls.Add(Me._importPanel)
        FormBase.PositionForm(Me, Program.DefaultLocation)
        Me._importPanel.AddResultHandler(New ThemedUserControl.DialogResultHandler(AddressOf Me.OnImportResult))
    End Sub

#Region "Functions"
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If e.CloseReason <> CloseReason.WindowsShutDown Then
            Me._importPanel.ConfirmStopScan(e)
            ' Only a user close that goes ahead reactivates the owner window.
            If Not e.Cancel AndAlso Me.Owner IsNot Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then
                Me.Owner.Activate()
            End If
        End If
    End Sub

    Private Sub OnImportResult(result As DialogResult)
        Me.DialogResult = result
    End Sub
#End Region
End Class
