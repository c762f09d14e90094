' Shows the application's themed message dialog in three forms: a modal prompt that mimics
' MessageBoxButtons, a modal choice among two or three radio options, and a modeless notice
' without buttons. Each modal entry point builds a new dialog from the constructor's layout and
' adjusts sizes and positions for its case. It then calls ShowDialog and maps the result back. The
' buttons field drives the keyboard shortcuts, and optionSelected carries the chosen radio index
' taken from each radio's Tag. A ByRef askAgainValue of False skips the dialog and returns the
' default at once.
Namespace Controls
	Friend Class ConfirmationDialog

		''' <summary>
		''' Icon bitmaps are rendered once at 32×32 and shared by every dialog, matching the
		''' promptPicture bounds set in the constructor.
		''' </summary>
		Shared ReadOnly exclamationImage As Bitmap = ImagingHelper.GetBitmap(SystemIcons.Exclamation, New Size(32, 32))
		Shared ReadOnly handImage As Bitmap = ImagingHelper.GetBitmap(SystemIcons.Hand, New Size(32, 32))
		Shared ReadOnly informationImage As Bitmap = ImagingHelper.GetBitmap(SystemIcons.Information, New Size(32, 32))
		Shared ReadOnly questionImage As Bitmap = ImagingHelper.GetBitmap(SystemIcons.Question, New Size(32, 32))
		''' <summary>
		''' Translated texts are looked up once, when the class is first initialised, and are not
		''' refreshed later.
		''' </summary>
		Public Shared ReadOnly ChooseSameNextTimeMessage As String = Localisation.GetTranslation("Main.msg.ctsntwa", "choose the same next time without asking")
		Shared ReadOnly errorHeaderText As String = Localisation.GetTranslation("Main.msg.Error", "Error")
		Public Shared ReadOnly InformationHeaderText As String = Localisation.GetTranslation("Main.msg.Information", "Information")
		Public Shared ReadOnly ConfirmationHeaderText As String = Localisation.GetTranslation("Main.msg.Confirmation", "Confirmation")
		''' <summary>
		''' Button set on show; ProcessDialogChar reads it to decide which letter keys act as
		''' shortcuts.
		''' </summary>
		Private buttons As MessageBoxButtons
		''' <summary>
		''' Index of the chosen radio option, kept in step with the radios' Tag values by the event
		''' handlers; ShowPrompt treats -1 as a cancelled choice.
		''' </summary>
		Private optionSelected As Integer = -1

		''' <summary>
		''' Builds the base layout, a two-radio choice above Yes and No; the Show methods then
		''' resize, hide or relabel parts of it. Layout is suspended while bounds are set so the
		''' panels don't reflow on each change.
		''' </summary>
		Protected Sub New()
			MyBase.New
			Me.SuspendLayout
			Me.StartPosition = FormStartPosition.CenterParent
			Me.Text = ConfirmationHeaderText
			Me.mainPanel.SuspendLayout
			Me.optionsPanel.SuspendLayout
			Me.mainPanel.ShowBorders = True
			Me.mainPanel.Size = New Size(364, 157)
			Me.mainPanel.Controls.AddRange(New Control() { Me.yesButton, Me.noButton, Me.abortButton, Me.dontAskAgainCheck, Me.promptPicture, Me.optionsPanel, Me.userPrompt })
			Me.abortButton.DialogResult = DialogResult.Cancel
			Me.abortButton.Bounds = New Rectangle(278, 123, 70, 21)
			Me.abortButton.Tag = "2"
			Me.abortButton.Text = Localisation.CancelValue
			Me.abortButton.Visible = False
			Me.dontAskAgainCheck.Location = New Point(8, 126)
			Me.dontAskAgainCheck.TabStop = False
			Me.dontAskAgainCheck.Visible = False
			Me.promptPicture.Bounds = New Rectangle(12, 24, 32, 32)
			Me.promptPicture.ShowBorders = False
			Me.promptPicture.Colors = Settings.CurrentTheme.Colors.InputPanel
			Me.promptPicture.TabStop = False
			Me.promptPicture.Visible = False
			Me.userPrompt.AutoSize = False
			Me.userPrompt.Bounds = New Rectangle(8, 18, 342, 28)
			Me.userPrompt.TextAlign = ContentAlignment.TopLeft
			Me.userPrompt.TextTrimStyle = TextTrimStyle.WordBreak
			Me.optionsPanel.Colors = Settings.CurrentTheme.Colors.InputPanel
			Me.optionsPanel.Colors.Default.BorderColor = Settings.CurrentTheme.Colors.Controls.InputControl.Default.BorderColor
			Me.optionsPanel.ShowBorders = True
			Me.optionsPanel.Controls.AddRange(New Control() { Me.option2, Me.option1, Me.option0 })
			Me.optionsPanel.Bounds = New Rectangle(8, 51, 346, 50)
			Me.optionsPanel.TabIndex = 1
			Me.option0.Location = New Point(9, 8)
			Me.option0.TabIndex = 1
			' Tags hold each option's index as text; the option handlers convert it with CInt into
			' optionSelected.
			Me.option0.Tag = "0"
			Me.option0.Text = Localisation.GetTranslation("Main.msg.DfLo", "Delete from Library only")
			Me.option1.Location = New Point(9, 26)
			Me.option1.TabIndex = 2
			Me.option1.Tag = "1"
			Me.option1.Text = Localisation.GetTranslation("Main.msg.DfLaC", "Delete from Library and Computer")
			Me.option2.Location = New Point(9, 44)
			Me.option2.TabIndex = 3
			Me.option2.Tag = "2"
			' The third option stays hidden unless ExecuteShowPrompt receives exactly three
			' options.
			Me.option2.Visible = False
			Me.yesButton.DialogResult = DialogResult.Yes
			Me.yesButton.Bounds = New Rectangle(110, 123, 70, 21)
			Me.yesButton.Tag = "0"
			Me.yesButton.Text = Localisation.GetTranslation("Main.btn.Yes", "Yes")
			Me.noButton.DialogResult = DialogResult.No
			Me.noButton.Bounds = New Rectangle(194, 123, 70, 21)
			Me.noButton.Tag = "1"
			Me.noButton.Text = Localisation.GetTranslation("Main.btn.No", "No")
			' Esc presses No by default; ShowPrompt reassigns this for YesNoCancel and OK.
			Me.CancelButton = Me.noButton
			Me.Controls.Add(Me.mainPanel)
			Me.mainPanel.ResumeLayout(False)
			Me.optionsPanel.ResumeLayout(False)
			Me.ResumeLayout(False)
			Me.ActiveControl = Me.option0
			' All three radios share one handler pair, which tells them apart by Tag.
			AddHandler Me.option0.CheckedChanged, AddressOf Me.option_CheckedChanged
			AddHandler Me.option1.CheckedChanged, AddressOf Me.option_CheckedChanged
			AddHandler Me.option2.CheckedChanged, AddressOf Me.option_CheckedChanged
			AddHandler Me.option0.MouseDoubleClick, AddressOf Me.option_MouseDoubleClick
			AddHandler Me.option1.MouseDoubleClick, AddressOf Me.option_MouseDoubleClick
			AddHandler Me.option2.MouseDoubleClick, AddressOf Me.option_MouseDoubleClick
			AddHandler Me.yesButton.Click, AddressOf Me.yesButton_Click
			AddHandler Me.noButton.Click, AddressOf Me.noButton_Click
			AddHandler Me.abortButton.Click, AddressOf Me.abortButton_Click
		End Sub

		''' <summary>
		''' Error and information notices use the OK layout with no don't-ask box; passing True as
		''' askAgainValue makes sure the dialog appears.
		''' </summary>
		Public Shared Sub ShowError(ByVal text As String)
			ShowPrompt(MusicBeeApplication.ActiveWindow, errorHeaderText, MessageBoxIcon.Exclamation, text, MessageBoxButtons.OK, DialogResult.OK, Nothing, True)
		End Sub

		Public Shared Sub ShowInformation(ByVal text As String)
			ShowPrompt(MusicBeeApplication.ActiveWindow, InformationHeaderText, MessageBoxIcon.Information, text, MessageBoxButtons.OK, DialogResult.OK, Nothing, True)
		End Sub

		''' <summary>
		''' Opens a modeless notice that shows only the prompt and has no control box. It pumps
		''' messages once so the notice paints before the caller goes on. The returned form has no
		''' way to close itself, so closing and disposing it is left to the caller.
		''' </summary>
		Public Shared Function ShowNoButtonMessage(ByVal prompt As String) As ConfirmationDialog
			Dim dlg As New ConfirmationDialog
			dlg.ControlBox = False
			dlg.Text = InformationHeaderText
			' The prompt moves down into the space the hidden options panel would have taken.
			dlg.userPrompt.Location = New Point(14, 51)
			dlg.userPrompt.Text = prompt
			dlg.yesButton.Visible = False
			dlg.noButton.Visible = False
			dlg.abortButton.Visible = False
			dlg.optionsPanel.Visible = False
			dlg.mainPanel.ScaleToFont
			' SetClientSize fits the form around the scaled panel and returns where the panel
			' should sit.
			dlg.mainPanel.Location = dlg.SetClientSize(dlg.mainPanel.Size)
			dlg.Show(MusicBeeApplication.ActiveWindow)
			Application.DoEvents
			Return dlg
		End Function

		Public Shared Function ShowPrompt(ByVal icon As MessageBoxIcon, ByVal prompt As String, ByVal buttons As MessageBoxButtons, ByVal defaultButton As DialogResult) As DialogResult
			Return ShowPrompt(MusicBeeApplication.ActiveWindow, ConfirmationHeaderText, icon, prompt, buttons, defaultButton, Nothing, True)
		End Function

		''' <summary>
		''' An OK-only button set gets the Information header, any other the Confirmation header.
		''' </summary>
		Public Shared Function ShowPrompt(ByVal icon As MessageBoxIcon, ByVal prompt As String, ByVal buttons As MessageBoxButtons, ByVal defaultButton As DialogResult, ByVal dontAskAgainPrompt As String, ByRef askAgainValue As Boolean) As DialogResult
			Return ShowPrompt(MusicBeeApplication.ActiveWindow, If(buttons = MessageBoxButtons.OK, InformationHeaderText, ConfirmationHeaderText), icon, prompt, buttons, defaultButton, dontAskAgainPrompt, askAgainValue)
		End Function

		Public Shared Function ShowPrompt(ByVal header As String, ByVal icon As MessageBoxIcon, ByVal prompt As String, ByVal buttons As MessageBoxButtons, ByVal defaultButton As DialogResult) As DialogResult
			Return ShowPrompt(MusicBeeApplication.ActiveWindow, header, icon, prompt, buttons, defaultButton, Nothing, True)
		End Function

		''' <summary>
		''' Central button prompt. askAgainValue is False once the user has ticked the don't-ask box
		''' in an earlier call, and then defaultButton is returned with no UI.
		''' </summary>
		Public Shared Function ShowPrompt(ByVal owner As IWin32Window, ByVal header As String, ByVal icon As MessageBoxIcon, ByVal prompt As String, ByVal buttons As MessageBoxButtons, ByVal defaultButton As DialogResult, ByVal dontAskAgainPrompt As String, ByRef askAgainValue As Boolean) As DialogResult
			If Not askAgainValue Then Return defaultButton
			Using dialog As New ConfirmationDialog
				dialog.Text = header
				dialog.userPrompt.Text = prompt
				dialog.buttons = buttons
				' The form and the panels grow by 50 px, and each button shifts right by half that
				' so the row follows the panel's centre.
				dialog.Width += 50
				dialog.mainPanel.Width += 50
				dialog.optionsPanel.Width += 50
				dialog.yesButton.Left += 25
				dialog.noButton.Left += 25
				dialog.abortButton.Left += 25
				If dontAskAgainPrompt IsNot Nothing Then
					dialog.dontAskAgainCheck.Text = dontAskAgainPrompt
					dialog.dontAskAgainCheck.Visible = True
				End If
				Select Case buttons
					Case MessageBoxButtons.OKCancel
						dialog.yesButton.Text = Localisation.GetTranslation("Main.btn.OK", "OK")
						dialog.noButton.Text = Localisation.CancelValue
					Case MessageBoxButtons.RetryCancel
						dialog.yesButton.Text = Localisation.GetTranslation("Main.btn.Retry", "Retry")
						dialog.noButton.Text = Localisation.CancelValue
					Case MessageBoxButtons.YesNoCancel
						' Three buttons need more room, so the 25 px shift is undone before the
						' third button is shown; Esc then presses it.
						dialog.yesButton.Left -= 25
						dialog.noButton.Left -= 25
						dialog.abortButton.Left -= 25
						dialog.abortButton.Visible = True
						dialog.CancelButton = dialog.abortButton
					Case MessageBoxButtons.OK
						dialog.noButton.Visible = False
						dialog.yesButton.Text = Localisation.GetTranslation("Main.btn.OK", "OK")
						' Worked example: 110 + 25 + 42 = 177, so the 70 px button's centre, 212,
						' sits near the middle (207) of the 414 px panel. Enter and Esc both press
						' this single button.
						dialog.yesButton.Left += 42
						dialog.CancelButton = dialog.yesButton
						dialog.AcceptButton = dialog.yesButton
				End Select
				' The default result picks which button gets focus and answers Enter; values such
				' as OK keep the AcceptButton chosen above.
				Select Case defaultButton
					Case DialogResult.Retry, DialogResult.Yes
						dialog.ActiveControl = dialog.yesButton
						dialog.AcceptButton = dialog.yesButton
					Case DialogResult.No
						dialog.ActiveControl = dialog.noButton
						dialog.AcceptButton = dialog.noButton
					Case DialogResult.Cancel
						dialog.ActiveControl = dialog.abortButton
						dialog.AcceptButton = dialog.abortButton
				End Select
				' Button prompts never show the radio options, which is why the buttons later rise
				' 32 px and the prompt grows into the freed area.
				dialog.optionsPanel.Visible = False
				' MessageBoxIcon members share values (Information = Asterisk, Warning =
				' Exclamation, Error = Stop = Hand), so Information shows the information image;
				' Question, None and any other value fall to the question image.
				Select Case icon
					Case MessageBoxIcon.Exclamation
						dialog.promptPicture.Image = exclamationImage
					Case MessageBoxIcon.Hand
						dialog.promptPicture.Image = handImage
					Case MessageBoxIcon.Asterisk
						dialog.promptPicture.Image = informationImage
					Case Else
						dialog.promptPicture.Image = questionImage
				End Select
				dialog.promptPicture.Visible = True
				' The prompt starts at x = 60 to clear the 32 px icon drawn at x = 12.
				dialog.userPrompt.Bounds = New Rectangle(60, 11, 342, 54)
				dialog.userPrompt.TextAlign = ContentAlignment.MiddleLeft
				dialog.yesButton.Top -= 32
				dialog.noButton.Top -= 32
				dialog.abortButton.Top -= 32
				dialog.dontAskAgainCheck.Location = New Point(14, 126)
				' Without the check box, its 30 px strip at the bottom is dropped.
				If dontAskAgainPrompt Is Nothing Then dialog.mainPanel.Height -= 30
				dialog.mainPanel.ScaleToFont
				' On high-DPI displays the button row gets 20 extra scaled pixels after font
				' scaling.
				If Display.IsHighDpi Then
					dialog.yesButton.Top += Display.DpiScaledPx(20)
					dialog.noButton.Top += Display.DpiScaledPx(20)
					dialog.abortButton.Top += Display.DpiScaledPx(20)
					dialog.mainPanel.Height += Display.DpiScaledPx(20)
				End If
				dialog.mainPanel.Location = dialog.SetClientSize(dialog.mainPanel.Size)
				dialog.DialogResult = DialogResult.Cancel
				' optionSelected holds the default's numeric value; only -1 makes the call return
				' Cancel without touching askAgainValue.
				dialog.optionSelected = CInt(defaultButton)
				' With no owner to centre on, the dialog centres on the screen. Its handle is
				' created early so it can be brought to the foreground before ShowDialog.
				If owner Is Nothing Then
					dialog.StartPosition = FormStartPosition.CenterScreen
					dialog.CreateControl
					Win32.SetForegroundWindow(dialog.Handle)
				End If
				dialog.ShowDialog(owner)
				If dialog.optionSelected = -1 Then Return DialogResult.Cancel

				' The ByRef flag becomes False when the box is ticked, so the next call that
				' passes the same variable returns the default without asking.
				askAgainValue = Not dialog.dontAskAgainCheck.Checked
				Return dialog.DialogResult
			End Using
		End Function

		''' <summary>
		''' Option prompts return the chosen index, or -1 when the user doesn't confirm.
		''' </summary>
		Public Shared Function ShowPrompt(ByVal icon As MessageBoxIcon, ByVal prompt As String, ByVal options As IList(Of String), ByVal defaultOption As Integer) As Integer
			Return ShowPrompt(icon, prompt, options, defaultOption, Nothing, True)
		End Function

		Public Shared Function ShowPrompt(ByVal icon As MessageBoxIcon, ByVal prompt As String, ByVal options As IList(Of String), ByVal defaultOption As Integer, ByVal dontAskAgainPrompt As String, ByRef askAgainValue As Boolean) As Integer
			' A remembered choice returns defaultOption at once; the Using block disposes the
			' dialog after ExecuteShowPrompt returns.
			If Not askAgainValue Then Return defaultOption
			Using dialog As New ConfirmationDialog
				Return ExecuteShowPrompt(dialog, icon, prompt, options, defaultOption, dontAskAgainPrompt, askAgainValue)
			End Using
		End Function

		''' <summary>
		''' Derived dialogs pass their own instance to this method. It fills the radio texts,
		''' selects the default, sizes the form and calls AdjustLayout before showing. options needs
		''' at least two entries; exactly three shows the third radio, and entries beyond three are
		''' not shown.
		''' </summary>
		Protected Shared Function ExecuteShowPrompt(ByVal dialog As ConfirmationDialog, ByVal icon As MessageBoxIcon, ByVal prompt As String, ByVal options As IList(Of String), ByVal defaultOption As Integer, ByVal dontAskAgainPrompt As String, ByRef askAgainValue As Boolean) As Integer
			dialog.userPrompt.Text = prompt
			' YesNo turns on the y and n shortcuts in ProcessDialogChar.
			dialog.buttons = MessageBoxButtons.YesNo
			If dontAskAgainPrompt IsNot Nothing Then
				' The buttons move right to fixed spots so the check box has room on the left.
				dialog.yesButton.Left = 204
				dialog.noButton.Left = 284
				dialog.dontAskAgainCheck.Text = dontAskAgainPrompt
				dialog.dontAskAgainCheck.Visible = True
			End If
			dialog.option0.Text = options(0)
			dialog.option1.Text = options(1)
			If options.Count = 3 Then
				' Rows are spaced by the option1–option0 gap plus 4. With the constructor's
				' positions that is (26 − 8) + 4 = 22 px, added to the panel, to the controls
				' below it and to the form.
				Dim dy As Integer = dialog.option1.Top - dialog.option0.Top + 4
				dialog.option2.Text = options(2)
				dialog.option2.Visible = True
				dialog.optionsPanel.Height += dy
				dialog.yesButton.Top += dy
				dialog.noButton.Top += dy
				dialog.dontAskAgainCheck.Top += dy
				dialog.mainPanel.Height += dy
				dialog.Height += dy
			End If
			' Checking a radio raises option_CheckedChanged, which records its Tag; any value
			' other than 1 or 2 checks the first option.
			Select Case defaultOption
				Case 1
					dialog.ActiveControl = dialog.option1
					dialog.option1.Checked = True
				Case 2
					dialog.ActiveControl = dialog.option2
					dialog.option2.Checked = True
				Case Else
					dialog.ActiveControl = dialog.option0
					dialog.option0.Checked = True
			End Select
			dialog.mainPanel.ScaleToFont
			dialog.mainPanel.Location = dialog.SetClientSize(dialog.mainPanel.Size)
			' Runs after the final size is set, so an override sees the real layout.
			dialog.AdjustLayout
			dialog.AcceptButton = dialog.yesButton
			dialog.DialogResult = DialogResult.Cancel
			dialog.optionSelected = defaultOption
			' Only Yes confirms: the Yes button, the y key, Enter through AcceptButton, or a
			' double-click on an option. Anything else returns -1 and leaves askAgainValue
			' unchanged.
			If dialog.ShowDialog(MusicBeeApplication.ActiveWindow) <> DialogResult.Yes Then Return -1

			askAgainValue = Not dialog.dontAskAgainCheck.Checked
			Return dialog.optionSelected
		End Function

		''' <summary>
		''' Empty hook that derived dialogs override to rearrange controls before the dialog is
		''' shown.
		''' </summary>
		Protected Overridable Sub AdjustLayout()
		End Sub

		''' <summary>
		''' Letter shortcuts match the visible buttons and ignore case; other keys and unlisted
		''' button sets go to the base handling.
		''' </summary>
		Protected Overrides Function ProcessDialogChar(ByVal keyChar As Char) As Boolean
			Select Case Me.buttons
				Case MessageBoxButtons.OK
					' o or Space closes an OK notice.
					If Char.ToLower(keyChar) = "o"c OrElse keyChar = " "c Then
						Me.Close
						Return True
					End If
				Case MessageBoxButtons.YesNo, MessageBoxButtons.YesNoCancel
					If Char.ToLower(keyChar) = "y"c Then
						Me.DialogResult = DialogResult.Yes
						Me.Close
						Return True
					End If
					If Char.ToLower(keyChar) = "n"c Then
						Me.DialogResult = DialogResult.No
						Me.Close
						Return True
					End If
					' c cancels only when a Cancel button is shown.
					If Me.buttons = MessageBoxButtons.YesNoCancel AndAlso Char.ToLower(keyChar) = "c"c Then
						Me.DialogResult = DialogResult.Cancel
						Me.Close
						Return True
					End If
			End Select

			Return MyBase.ProcessDialogChar(keyChar)
		End Function

		Private Sub option_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
			Dim optionButton As RadioButton = DirectCast(sender, RadioButton)
			' Unchecking also raises this event, so only the newly checked radio updates the
			' index.
			If optionButton.Checked Then Me.optionSelected = CInt(optionButton.Tag)
		End Sub

		''' <summary>
		''' Double-clicking picks the option and confirms in one step, as if Yes were pressed.
		''' </summary>
		Private Sub option_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
			Dim optionButton As RadioButton = DirectCast(sender, RadioButton)
			Me.optionSelected = CInt(optionButton.Tag)
			Me.DialogResult = DialogResult.Yes
			Me.Close
		End Sub

		Private Sub yesButton_Click(ByVal sender As Object, ByVal e As EventArgs)
			Me.DialogResult = DialogResult.Yes
			Me.Close
		End Sub

		Private Sub noButton_Click(ByVal sender As Object, ByVal e As EventArgs)
			Me.DialogResult = DialogResult.No
			Me.Close
		End Sub

		Private Sub abortButton_Click(ByVal sender As Object, ByVal e As EventArgs)
			Me.DialogResult = DialogResult.Cancel
			Me.Close
		End Sub

	End Class
End Namespace
