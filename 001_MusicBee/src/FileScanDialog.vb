''' <summary>
''' Hosts a scan form as a dialog and guards closing it. When the user closes the dialog while the
''' scan form's aimy flag is set and AppEnvironment.adis is not, it asks whether to abort, and it
''' cancels the close unless Yes is chosen. Every move stores the value of amne() under
''' "Scan.Bounds". Showing the dialog refreshes the scan form's selection, and IsScanRunning reports
''' the same aimy flag that the close guard checks.
''' </summary>
Friend NotInheritable Class FileScanDialog
   Inherits FormBase

   Private ReadOnly _scanForm As ScanForm
   Private ReadOnly _focusFilter As WebBrowserFocusFilter

   Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
      If e.CloseReason = CloseReason.UserClosing AndAlso Not AppEnvironment.adis AndAlso _scanForm.aimy Then
         If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing Then
            If MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation, Localiser.GetText("Scan.msg.Fasbs-dywt", "Files are still being scanned - do you want to abort the process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
               e.Cancel = True
            End If
         End If
      End If
   End Sub

   Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
      DialogStateStore.SetState(Of Rectangle)("Scan.Bounds", amne())
   End Sub

   Protected Overrides Sub OnShown(ByVal e As EventArgs)
      _scanForm.RefreshSelection()
   End Sub

   Public Function IsScanRunning() As Boolean
      Return _scanForm.aimy
   End Function

   Private Sub CloseWithResult(ByVal result As DialogResult)
      Me.DialogResult = result
      Close()
   End Sub
End Class
