Namespace Controls
	Partial Class ConfirmationDialog
		Inherits Form

		Protected ReadOnly mainPanel As New Panel
		Private ReadOnly promptPicture As New PictureBox
		Private ReadOnly userPrompt As New Label
		Protected ReadOnly optionsPanel As New Panel
		Protected ReadOnly option0 As New RadioButton
		Protected ReadOnly option1 As New RadioButton
		Protected ReadOnly option2 As New RadioButton
		Private ReadOnly yesButton As New Button
		Private ReadOnly noButton As New Button
		Private ReadOnly abortButton As New Button
		Protected ReadOnly dontAskAgainCheck As New CheckBox

	End Class
End Namespace
