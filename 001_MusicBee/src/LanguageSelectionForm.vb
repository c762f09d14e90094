' A small dialog that asks for the interface language. It builds its panel, label, list and Next
' button in code and scales them to the label's measured width and the font height. It fills the
' list from Localiser.GetAvailableLanguages and preselects an entry by culture. Clicking Next, or
' pressing Enter through AcceptButton, stores the list text in SelectedLanguage and closes the
' dialog with OK.
Partial Friend NotInheritable Class LanguageSelectionForm

    Public Sub New()
        Me.background = New System.Windows.Forms.Panel()
        Me.lblSelectLang = New System.Windows.Forms.Label()
        Me.cboLang = New System.Windows.Forms.ComboBox()
        Me.btnOk = New System.Windows.Forms.Button()

        ' Automatic scaling is off, so the only scaling is the explicit Scale call below.
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.None

        Me.background.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.background.Controls.AddRange(New Control() {Me.btnOk, Me.cboLang, Me.lblSelectLang})
        Me.background.Bounds = New Rectangle(2, 2, 430, 191)

        Me.lblSelectLang.AutoSize = True
        Me.lblSelectLang.Location = New System.Drawing.Point(15, 54)
        Me.lblSelectLang.Text = "select your preferred language:"

        Me.cboLang.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLang.FormattingEnabled = True
        Me.cboLang.Bounds = New Rectangle(195, 50, 207, 21)
        Me.cboLang.TabIndex = 1

        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.Bounds = New Rectangle(318, 138, 85, 23)
        Me.btnOk.TabStop = False
        Me.btnOk.Text = "Next"
        Me.btnOk.UseVisualStyleBackColor = True

        Me.AcceptButton = Me.btnOk

        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(434, 195)
        Me.Controls.Add(Me.background)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "MusicBee"
        Me.ShowIcon = False
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(15, Byte), Integer), CType(CType(15, Byte), Integer), CType(CType(15, Byte), Integer))

        ' The X factor is label width over 153 and the Y factor is font height over 13. Both are 1
        ' when the font is 13 high and the label measures 153 pixels. A 16-high font gives Y = 16
        ' / 13 ≈ 1.23.
        Me.Scale(New SizeF(TextRenderer.MeasureText(Me.lblSelectLang.Text, Me.Font).Width / 153.0F, Me.FontHeight / 13.0F))
        ' Scale changes both the client size and the panel bounds, so the panel is refit to keep
        ' equal margins. Before scaling this gives 434 - 2 * 2 by 195 - 2 * 2, the 430 by 191 set
        ' above.
        Me.background.Size = New Size(Me.ClientSize.Width - Me.background.Left * 2, Me.ClientSize.Height - Me.background.Top * 2)

        Me.cboLang.BeginUpdate()
        Me.cboLang.Items.AddRange(Localiser.GetAvailableLanguages())
        ' German cultures preselect Deutsch; every other culture preselects English.
        Select Case Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
            Case "de"
                Me.cboLang.Text = "Deutsch"
            Case Else
                Me.cboLang.Text = "English"
        End Select
        Me.cboLang.EndUpdate()

        AddHandler btnOk.Click, AddressOf cboLang_Click
    End Sub

    ''' <summary>
    ''' Stays Nothing if the form closes without Next being clicked.
    ''' </summary>
    Public SelectedLanguage As String

    Private Sub cboLang_Click(sender As Object, e As EventArgs)
        Me.SelectedLanguage = Me.cboLang.Text
    End Sub
End Class
