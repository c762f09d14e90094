' Shows an exception's details in a modal dialog with a read-only text box, a report prompt and a
' link label. The constructor is private, so ShowException is the only way in: it builds the
' detail text from the product version, the OS major and minor version, the current time and the
' exception's full text, then shows the dialog over the given owner. Closing copies the detail
' text to the clipboard, ignoring any failure, and reactivates the owner. The Copy Error button
' does the same copy on demand but reports a failure to the user. Space, O, Enter and Escape all
' close it.
Partial Friend NotInheritable Class ErrorDialog

    Private Sub New()

        SuspendLayout()

        Text = Localisation.GetTranslation("Main.msg.MuEr", "MusicBee Error")

        mainPanel.SuspendLayout()
        mainPanel.Size = New Size(404, 187)
        mainPanel.ShowBorders = True

        sendButton.Bounds = New Rectangle(122, 154, 70, 21)
        sendButton.Text = Localisation.GetTranslation("Main.btn.CoEr", "Copy Error")

        closeButton.DialogResult = DialogResult.Cancel
        closeButton.Bounds = New Rectangle(210, 154, 70, 21)
        closeButton.Text = Localisation.GetTranslation("Main.btn.OK", "OK")

        prompt.Location = New Point(7, 24)
        prompt.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        prompt.Text = Localisation.GetTranslation("Main.msg.Aueo-prt", "An unexpected error occured - please report to ")
        urlLabel.Cursor = Cursors.Hand
        urlLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        urlLabel.Font = Fonts.Underline
        urlLabel.Text = "http://support.example/forum"

        errorDetail.Bounds = New Rectangle(7, 45, 388, 87)
        errorDetail.MultiLine = True
        errorDetail.ReadOnly = True
        errorDetail.ScrollBars = ScrollBars.Vertical
        errorDetail.TabStop = False
        errorDetail.Initialise()

        mainPanel.Controls.AddRange(New Control() {urlLabel, sendButton, closeButton, prompt, errorDetail})
        Controls.Add(mainPanel)

        mainPanel.ScaleToFont()

        ' Placed after ScaleToFont so the link starts at the prompt's scaled right edge and on the
        ' same top line, whatever the font size.
        urlLabel.Location = New Point(prompt.Right, prompt.Top)
        mainPanel.Location = SetClientSize(mainPanel.Size)
        mainPanel.ResumeLayout(False)

        ResumeLayout(False)

        ' Every way of closing ends as Cancel: the close button carries that result and is both
        ' Accept and Cancel button, so Enter and Escape land on it too.
        DialogResult = DialogResult.Cancel
        AcceptButton = closeButton
        CancelButton = closeButton
        StartPosition = FormStartPosition.CenterParent

        AddHandler urlLabel.Click, New EventHandler(AddressOf Me.url_Click)
        AddHandler sendButton.Click, New EventHandler(AddressOf Me.sendButton_Click)
        AddHandler closeButton.Click, New EventHandler(AddressOf Me.closeButton_Click)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        Try
            ' Runs on every close, so the report text reaches the clipboard even if Copy Error was
            ' never pressed; a clipboard failure is swallowed here.
            Clipboard.SetText(errorDetail.Text)
        Catch
        End Try
        If Owner IsNot Nothing Then Owner.Activate()
    End Sub

    Public Shared Sub ShowException(ByVal owner As IWin32Window, ByVal ex As Exception)
        Using ed As New ErrorDialog
            ' The OS part uses only major and minor numbers, so a version 10.0 system reads
            ' "(Win10.0)"; the time uses day, short month name, four-digit year and 24-hour clock.
            ed.errorDetail.Text = "MusicBee v" & Application.ProductVersion & " (Win" & Environment.OSVersion.Version.Major & "." & Environment.OSVersion.Version.Minor & "), " & DateTime.Now.ToString("d MMM yyyy H:mm") & ":" & Environment.NewLine & Environment.NewLine & ex.ToString()
            ed.Activate()
            ed.ShowDialog(owner)
        End Using
    End Sub

#Region "Control events"

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        If e.KeyChar = " "c OrElse Char.ToLower(e.KeyChar) = "o"c Then Close()
    End Sub

    Private Sub url_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            MusicBee.Net.WebClient.OpenLink("https://support.example/forum", False)
        Catch
        End Try
    End Sub

    Private Sub sendButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Clipboard.SetText(errorDetail.Text)
        Catch
            MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Utctetttc", "Unable to copy the error text to the clipboard"))
        End Try
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Close()
    End Sub

#End Region

End Class
