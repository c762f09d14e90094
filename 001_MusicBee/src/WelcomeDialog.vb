''' <summary>
''' Hosts a WelcomeDialogPanel in a form whose client area is sized to the panel, plus a separate
''' language picker form. The panel reports its outcome through PanelClosing, which becomes the
''' dialog's DialogResult. On any close other than a Windows shutdown, the panel's OnParentClosing
''' gets the FormClosingEventArgs first and may cancel. WelcomeDialogLanguage lays out a label,
''' drop-down and Next button in fixed pixels, scales them to the current font, preselects a
''' language from the current culture, and stores the choice in SelectedLanguage when Next is
''' clicked.
''' </summary>
Friend Class WelcomeDialog
    Inherits MusicBee.Controls.Form

    Private ReadOnly mainPanel As New WelcomeDialogPanel(Me)

    Public Sub New()
        MyBase.New()
        Me.Text = Localisation.GetTranslation("Welc.frm.34585157", "Scan for Files...")

        ' The value SetClientSize returns is used as the panel's location.
        Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)
        Me.Controls.Add(Me.mainPanel)

        MusicBee.Controls.Form.SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)

        AddHandler Me.mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' On a Windows shutdown the panel is not consulted, so it cannot cancel the close.
        If e.CloseReason <> CloseReason.WindowsShutDown Then
            Me.mainPanel.OnParentClosing(e)

            ' The owner is reactivated only for a user close that nobody cancelled.
            If Not e.Cancel AndAlso Me.Owner IsNot Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then
                Me.Owner.Activate()
            End If
        End If
    End Sub

    Private Sub mainPanel_PanelClosing(result As System.Windows.Forms.DialogResult, state As Object)
        ' Setting DialogResult on a modal form closes it with that result.
        Me.DialogResult = result
    End Sub
End Class

Friend NotInheritable Class WelcomeDialogLanguage
    Inherits System.Windows.Forms.Form

    Public SelectedLanguage As String

    Private mainPanel As New Panel
    Private languageLabel As New Label
    Private language As New ComboBox
    Private nextButton As New Button

    Public Sub New()
        MyBase.New()

        Me.mainPanel.SuspendLayout()
        Me.SuspendLayout()

        ' Automatic scaling is off, so the explicit Scale call below is the only scaling applied.
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None

        Me.mainPanel.BorderStyle = BorderStyle.FixedSingle
        Me.mainPanel.Controls.AddRange(New Control() {Me.nextButton, Me.language, Me.languageLabel})
        Me.mainPanel.Bounds = New Rectangle(2, 2, 430, 191)

        Me.languageLabel.AutoSize = True
        Me.languageLabel.Location = New Point(15, 54)
        Me.languageLabel.Text = "select your preferred language:"

        Me.language.DropDownStyle = ComboBoxStyle.DropDownList
        Me.language.FormattingEnabled = True
        Me.language.Bounds = New Rectangle(195, 50, 207, 21)
        Me.language.TabIndex = 1

        Me.nextButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.nextButton.Bounds = New Rectangle(318, 138, 85, 23)
        Me.nextButton.TabStop = False
        Me.nextButton.Text = "Next"
        Me.nextButton.UseVisualStyleBackColor = True

        ' Next takes no tab stop but is still reached by pressing Enter as the accept button.
        Me.AcceptButton = Me.nextButton

        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(434, 195)
        Me.Controls.Add(Me.mainPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "MusicBee"
        Me.Icon = ImageGallery.ApplicationIconLarge
        Me.BackColor = Color.FromArgb(240, 240, 240)
        Me.ForeColor = Color.FromArgb(15, 15, 15)
        ' The layout is built for a font height of 13 and a label width of 153 px. Both factors
        ' are 1 at those sizes; a font height of 26 makes the second factor 2.
        Me.Scale(New System.Drawing.SizeF(System.Windows.Forms.TextRenderer.MeasureText(Me.languageLabel.Text, Me.Font).Width / 153.0F, Me.FontHeight / 13.0F))

        ' Refits mainPanel to the scaled client area, keeping its scaled left and top offset as
        ' the margin on every side.
        Me.mainPanel.Size = New Size(Me.ClientSize.Width - Me.mainPanel.Left * 2, Me.ClientSize.Height - Me.mainPanel.Top * 2)

        Me.mainPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

        Me.language.BeginUpdate()
        Me.language.Items.AddRange(Localisation.GetLanguages())

        ' A German culture preselects "Deutsch"; every other culture preselects "English".
        Select Case Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
            Case "de" : Me.language.Text = "Deutsch"
            Case Else : Me.language.Text = "English"
        End Select

        Me.language.EndUpdate()

        AddHandler Me.nextButton.Click, AddressOf nextButton_Click
    End Sub

    Private Sub nextButton_Click(sender As Object, e As EventArgs)
        ' The button's DialogResult of OK closes a modal dialog after this handler runs.
        Me.SelectedLanguage = Me.language.Text
    End Sub

End Class
