''' <summary>
''' Adds an AutoShutdownDialog to this form, titles and places it through the FormBase helpers, and
''' copies whatever result the dialog reports through its result handler into this form's
''' DialogResult, which ends ShowDialog when the form is shown modally.
''' </summary>
Friend NotInheritable Class AutoShutdownForm
    Inherits FormBase

#Region "Designer Variables"

    Private ReadOnly _shutdownDialog As AutoShutdownDialog

#End Region

#Region "Constructor"

    Public Sub New()
        Me._shutdownDialog = New AutoShutdownDialog(Me)
        Me.Text = Localiser.GetText("AutoSD.frm.EF864DCA", "Auto-Shutdown Settings")
        Me._shutdownDialog.Location = Me.ammi(Me._shutdownDialog.Size)
        Me.Controls.Add(CType(Me._shutdownDialog, Control))
        FormBase.amod(Me, Program.DefaultLocation)
        Me._shutdownDialog.AddResultHandler(New ThemedUserControl.DialogResultHandler(AddressOf Me.OnDialogResult))
    End Sub

#End Region

#Region "Private Methods"

    Private Sub OnDialogResult(ByVal result As DialogResult)
        Me.DialogResult = result
    End Sub

#End Region
End Class
