' Hosts a volume levelling control in a dialog and passes tracks straight to it through AddTracks.
' It asks for confirmation before closing while analysis runs. As the window moves or resizes, it
' saves the window's restore bounds under the "Vol.Bounds" key. volLevelling_CloseForm sets the
' dialog result and closes, so that close also passes through the OnFormClosing check.
Partial Friend NotInheritable Class BoundsAwareDialog

    Private ReadOnly persistentSizeAndLocation As Boolean
    Private ReadOnly focusFilter As WebBrowserFocusFilter

#Region " Form Closing "
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Closing is cancelled only when analysis is running, Windows is not shutting down and the
        ' user answers anything but Yes. A shutdown never prompts.
        If Me.volLevelling._isRunning AndAlso (e.CloseReason <> CloseReason.WindowsShutDown) AndAlso _
            MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation, Localiser.GetText("Vol.msg.Fasba-dywt", "Files are still being analysed - do you want to abort the process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
            e.Cancel = True
        End If
    End Sub

    Public Sub AddTracks(ByVal files As System.Collections.Generic.List(Of MediaFile), ByVal mode As AnalysisMode)
        Me.volLevelling.AddTracks(files, mode)
    End Sub


    Private Sub volLevelling_CloseForm(ByVal newResult As System.Windows.Forms.DialogResult)
        Me.DialogResult = newResult
        Me.Close()
    End Sub
#End Region

#Region " Window Position "

    Protected Overrides Sub OnLocationChanged(ByVal e As System.EventArgs)
        ' Minimized positions are never saved, so restoring the dialog does not reuse a minimized
        ' placement.
        If Me.IsHandleCreated AndAlso Not Me.WindowState = FormWindowState.Minimized Then _
            DialogStateStore.SetState("Vol.Bounds", GetRestoreBounds())
    End Sub

    Protected Overrides Sub OnBoundsChanged(ByVal oldRelBounds As System.Drawing.Rectangle, ByVal oldRestoreBounds As System.Drawing.Rectangle)
        ' When persistentSizeAndLocation is False, bound changes neither resize the child control
        ' nor save state here.
        If Me.persistentSizeAndLocation Then
            Me.volLevelling.Bounds = Me.RelClientRect()
            DialogStateStore.SetState("Vol.Bounds", GetRestoreBounds())
            Me.Invalidate()
        End If
    End Sub

#End Region

End Class
