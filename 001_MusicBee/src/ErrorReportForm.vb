' Shows an exception in a modal dialog whose text box holds a header line followed by the full
' exception text. The dialog can be closed with the Close button or the space or O key, and its
' text can be copied to the clipboard. When it closes, the owner window is activated again.
Partial Friend NotInheritable Class ErrorReportForm
    Inherits FormBase

    ''' <summary>
    ''' Brings the owner back to the foreground as the dialog closes, so focus returns to the window
    ''' that opened it.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If Owner IsNot Nothing Then
            Owner.Activate()
        End If
    End Sub

    Public Shared Sub ShowError(ByVal ownerWindow As IWin32Window, ByVal ex As Exception)
        Using reportForm As New ErrorReportForm()
            ' The header is the product version, then "P " in portable mode or "D " otherwise, the
            ' Windows major.minor version, and the local time as "d MMM yyyy H:mm". A blank line
            ' and ex.ToString(), with its stack trace, follow.
            reportForm.TextBoxError.Text = "MusicBee v" & Application.ProductVersion & If(AppEnvironment.IsPortable, "P ", "D ") & " (Win" & CStr(Environment.OSVersion.Version.Major) & "." & CStr(Environment.OSVersion.Version.Minor) & "), " & DateTime.Now.ToString("d MMM yyyy H:mm") & ":" & Environment.NewLine & Environment.NewLine & ex.ToString()
            reportForm.Activate()
            reportForm.ShowDialog(ownerWindow)
        End Using
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        ' Char.ToLower lets both "o" and "O" close the form, as the space key does.
        If e.KeyChar = " "c OrElse Char.ToLower(e.KeyChar) = "o"c Then
            Close()
        End If
    End Sub

    Private Sub LabelForum_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        Browser.Open(CType("https://support.example/forum", FilePath2), False)
    End Sub

    Private Sub ButtonCopy_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        Try
            ' Clipboard.SetText can throw when the clipboard is unavailable, so a failure becomes
            ' a localised message instead of an exception.
            Clipboard.SetText(TextBoxError.Text)
        Catch ex As Exception
            MessageDialog.ShowError(Localiser.GetText("Main.msg.Utctetttc", "Unable to copy the error text to the clipboard"))
        End Try
    End Sub

    Private Sub ButtonClose_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        Me.Close()
    End Sub
End Class
