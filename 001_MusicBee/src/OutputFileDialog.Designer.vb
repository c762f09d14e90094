Partial Friend NotInheritable Class OutputFileDialog
    Inherits FormBase

    Private ReadOnly captionHost As ScrollHost
    Private ReadOnly pathLabel As TextLabel
    Private ReadOnly pathTextBox As TextBoxControl
    Private ReadOnly okButton As MessageButton
    Private ReadOnly closeButton As MessageButton
    Private ReadOnly pathErrorProvider As ErrorProvider
    Private ReadOnly fileDialog As OpenFileDialog

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If pathErrorProvider IsNot Nothing Then
            fileDialog.Dispose()
            pathErrorProvider.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
