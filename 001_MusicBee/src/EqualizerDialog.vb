''' <summary>
''' Saves the Rectangle returned by amne under "EQ.Bounds" in DialogStateStore after every move. It
''' closes on Escape and passes other dialog keys to FormBase.
''' </summary>
Friend NotInheritable Class EqualizerDialog
    Inherits FormBase

    Private ReadOnly _equaliser As EqualiserForm
    Private ReadOnly _focusFilter As WebBrowserFocusFilter

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        MyBase.OnLocationChanged(e)
        DialogStateStore.SetState(Of Rectangle)("EQ.Bounds", amne())
    End Sub

    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        If keyData = Keys.Escape Then
            Close()
            Return True
        Else
            Return MyBase.ProcessDialogKey(keyData)
        End If
    End Function

    Private Sub SetResult(ByVal result As DialogResult)
        DialogResult = result
    End Sub
End Class
