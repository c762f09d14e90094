' Edits the replacement characters used for characters that can't appear in filenames and saves
' them to Settings.EnvironmentConfiguration. The constructor builds twelve rows in a three-column
' grid. Rows 0–9 pair a fixed invalid character with a one-character replacement box. Rows 10–11
' let both the character and its replacement be typed. controlIndices records where each
' replacement box sits in mainPanel.Controls, and ExecuteSave reads the values back through those
' indices. Each standard replacement is validated as focus leaves its box.
Imports System.ComponentModel
Imports MusicBee.Controls

Friend NotInheritable Class CharMappingEditor
	Inherits Form

	Public Sub New(startLocation As Point)
		MyBase.New()
		Me.SuspendLayout()
		Me.mainPanel.SuspendLayout()

		Me.Text = Localisation.GetTranslation("Char.msg.FiChMa", "Filename Char Mapping")

		Me.mainPanel.Size = New Size(328, 276)
		Me.mainPanel.ShowBorders = True
		Me.with3Label.Location = New Point(272, 58)
		Me.with3Label.Text = Localisation.GetTranslation("Char.msg.with:", "with:")
		Me.replace3Label.Location = New Point(227, 58)
		Me.replace3Label.Text = Localisation.GetTranslation("Char.msg.replace:", "replace:")
		Me.with2Label.Location = New Point(166, 58)
		Me.with2Label.Text = Localisation.GetTranslation("Char.msg.with:", "with:")
		Me.replace2Label.Location = New Point(121, 58)
		Me.replace2Label.Text = Localisation.GetTranslation("Char.msg.replace:", "replace:")
		Me.infoMessage.AutoSize = False
		Me.infoMessage.Bounds = New Rectangle(14, 22, 294, 29)
		Me.infoMessage.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		Me.infoMessage.Text = Localisation.GetTranslation("Char.msg.Etrctbuwfn", "Enter the replacement character to be used when files named with tags have the following characters:")
		Me.infoMessage.TextTrimStyle = TextTrimStyle.WordBreak
		Me.with1Label.Location = New Point(59, 58)
		Me.with1Label.Text = Localisation.GetTranslation("Char.msg.with:", "with:")
		Me.replace1Label.Location = New Point(14, 58)
		Me.replace1Label.Text = Localisation.GetTranslation("Char.msg.replace:", "replace:")
		Me.actionButton.Bounds = New Rectangle(157, 236, 70, 21)
		Me.actionButton.Text = Localisation.SaveValue
		Me.closeButton.DialogResult = DialogResult.Cancel
		Me.closeButton.Bounds = New Rectangle(237, 236, 70, 21)
		Me.closeButton.Text = Localisation.CloseValue

		Me.mainPanel.Controls.AddRange(New Control() {Me.with3Label, Me.replace3Label, Me.with2Label, Me.replace2Label, Me.infoMessage, Me.with1Label, Me.replace1Label, Me.actionButton, Me.closeButton})
		' Each row pair's label and box sit at x = 14 and 59 plus 106 per column. For example, i =
		' 4 falls in column 1, giving x = 120 and 165. rowTop moves down 21 after each third
		' entry, so rows 9, 10 and 11 share the fourth line.
		Dim rowTop As Integer = Me.replace1Label.Bottom + 1
		For i As Integer = 0 To 9
			' standard chars
			Dim replaceLabel As New TextBoxLabel()
			replaceLabel.Bounds = New Rectangle(14 + 106 * (i Mod 3), rowTop, 35, 19)
			If i = 9 Then
				replaceLabel.Text = Localisation.GetTranslation("Char.msg.space", "space")
			Else
				replaceLabel.Text = CStr(Me.invalidChars(i))
			End If
			Dim replaceWith As New TextBox()
			replaceWith.Bounds = New Rectangle(59 + 106 * (i Mod 3), rowTop, 35, 19)
			replaceWith.MaxLength = 1
			replaceWith.TabIndex = i
			' A stored NullChar means no replacement and is shown as an empty box. ExecuteSave
			' writes an empty box back as NullChar.
			replaceWith.Text = If(Settings.EnvironmentConfiguration.InvalidCharMapping(i) = ControlChars.NullChar, "", CStr(Settings.EnvironmentConfiguration.InvalidCharMapping(i)))
			AddHandler replaceWith.Validating, New CancelEventHandler(AddressOf Me.replacement_Validating)
			' Nine fixed controls are already in the panel, so for i = 0 this is 10. The label is
			' then added at index 9 and the replacement box at index 10. Each later pair adds two
			' more.
			Me.controlIndices(i) = Me.mainPanel.Controls.Count + 1
			Me.mainPanel.Controls.AddRange(New Control() {replaceLabel, replaceWith})
			If i Mod 3 = 2 Then
				rowTop += 21
			End If
		Next
		For i As Integer = 10 To 11
			' custom chars
			Dim custom As KeyValuePair(Of Char, String) = If(i - 10 < Settings.EnvironmentConfiguration.CustomInvalidCharMapping.Length, Settings.EnvironmentConfiguration.CustomInvalidCharMapping(i - 10), Nothing)
			Dim replaceLabel As New TextBox()
			replaceLabel.Bounds = New Rectangle(14 + 106 * (i Mod 3), rowTop, 35, 19)
			replaceLabel.MaxLength = 1
			replaceLabel.TabIndex = i
			replaceLabel.Text = CStr(custom.Key)
			Dim replaceWith As New TextBox()
			replaceWith.Bounds = New Rectangle(59 + 106 * (i Mod 3), rowTop, 35, 19)
			replaceWith.TabIndex = i
			replaceWith.Text = custom.Value
			' For custom rows, the typed character's box is at controlIndices(i) - 1, which
			' ExecuteSave relies on.
			Me.controlIndices(i) = Me.mainPanel.Controls.Count + 1
			Me.mainPanel.Controls.AddRange(New Control() {replaceLabel, replaceWith})
			If i Mod 3 = 2 Then
				rowTop += 21
			End If
		Next

		' Scaling happens before the client size is set, so the form fits the scaled panel.
		Me.mainPanel.ScaleToFont()
		Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)
		Me.Controls.Add(Me.mainPanel)
		Me.mainPanel.ResumeLayout(False)

		Form.SetBoundedLocation(Me, startLocation, True)
		Me.ResumeLayout(False)

		AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
		AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click

		' Enter saves through actionButton, and Escape closes through closeButton.
		Me.AcceptButton = Me.actionButton
		Me.CancelButton = Me.closeButton
		Me.DialogResult = DialogResult.Cancel
	End Sub

	Private Sub replacement_Validating(sender As Object, e As CancelEventArgs)
		Dim field As TextBox = DirectCast(sender, TextBox)
		' An empty replacement or one starting with a space is accepted. Any other character from
		' invalidChars cancels validation, so focus stays in the box until the user changes it.
		If field.Text.Length > 0 AndAlso field.Text(0) <> " "c AndAlso Array.IndexOf(Me.invalidChars, field.Text(0)) <> -1 Then
			e.Cancel = True
			ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Char.msg.Ycuiaf", "You cannot use '{0}' in a filename."), field.Text))
		End If
	End Sub
	Private Function ExecuteSave() As Boolean

		' standard chars
		For i As Integer = 0 To 9
			Dim replacement As String = Me.mainPanel.Controls(Me.controlIndices(i)).Text
			' Only the first character of a replacement is stored, since the box limits entry to
			' one character.
			If replacement.Length = 0 Then
				Settings.EnvironmentConfiguration.InvalidCharMapping(i) = ControlChars.NullChar
			Else
				Settings.EnvironmentConfiguration.InvalidCharMapping(i) = replacement(0)
			End If
		Next

		' custom chars
		Dim chars As New List(Of KeyValuePair(Of Char, String))()
		For i As Integer = 10 To 11
			Dim replaced As String = Me.mainPanel.Controls(Me.controlIndices(i) - 1).Text
			Dim replacement As String = Me.mainPanel.Controls(Me.controlIndices(i)).Text
			' Custom rows with no character typed are dropped. The saved array can therefore hold
			' zero, one or two entries, and a custom replacement may be empty.
			If replaced.Length > 0 Then
				chars.Add(New KeyValuePair(Of Char, String)(replaced(0), replacement))
			End If
		Next
		Settings.EnvironmentConfiguration.CustomInvalidCharMapping = chars.ToArray()

		Return True
	End Function

	Private Sub actionButton_Click(sender As Object, e As EventArgs)
		' The dialog closes with OK only when the save reports success.
		If Me.ExecuteSave() Then
			Me.DialogResult = DialogResult.OK
			Me.Close()
		End If
	End Sub

	Private Sub closeButton_Click(sender As Object, e As EventArgs)
		Me.DialogResult = DialogResult.Cancel
		Me.Close()
	End Sub

	Private ReadOnly mainPanel As New Panel()
	Private ReadOnly replace1Label As New Label()
	Private ReadOnly with1Label As New Label()
	Private ReadOnly with2Label As New Label()
	Private ReadOnly replace2Label As New Label()
	Private ReadOnly replace3Label As New Label()
	Private ReadOnly with3Label As New Label()
	Private ReadOnly infoMessage As New Label()
	Private ReadOnly actionButton As New Button()
	Private ReadOnly closeButton As New Button()
	Private isLoadCompleted As Boolean = False
	''' <summary>
	''' Holds one index per row (0–11): the position of that row's replacement box within
	''' mainPanel.Controls.
	''' </summary>
	Private controlIndices(11) As Integer
	''' <summary>
	''' The order matches InvalidCharMapping indices 0–9. The last entry, space, is shown with a
	''' translated "space" label instead of the character.
	''' </summary>
	Private ReadOnly invalidChars() As Char = {""""c, "<"c, ">"c, "|"c, ":"c, "*"c, "?"c, "\"c, "/"c, " "c}
End Class
