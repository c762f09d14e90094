' Provides a text box with the default font that treats Ctrl+Delete as delete-next-word and lets
' Space through as normal input. Alongside it are event arguments that report whether a text
' change came from a given source.
Namespace Controls

	Friend NotInheritable Class TextBoxBase
		Inherits System.Windows.Forms.TextBox

#Region "Methods"

		Public Sub New()
			Me.Font = Fonts.Default
		End Sub

		Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean

			' Ctrl+Delete selects to the next word boundary and removes it with a backspace; the
			' key is consumed even when the caret is at the end of the text.
			If keyData = (Keys.Delete Or Keys.Control) Then
				If Me.SelectionLength > 0 OrElse Me.SelectionStart < Me.TextLength Then
					SendKeys.SendWait("^+{RIGHT}{BACKSPACE}")
				End If

				Return True
			ElseIf keyData = Keys.Space Then

				' Returning False leaves Space to normal key handling instead of dialog
				' processing.
				Return False

			End If

			Return MyBase.ProcessDialogKey(keyData)

		End Function

		Public Function IsTextBoxInputKey(ByVal key As Keys) As Boolean

			Dim keyValue As Integer = CInt(key)

			' For Shift combinations the modifier bits are masked off: Shift+A is &H10041, which
			' gives 'A'. Other modifier combinations, at &H10000 or above, are not input.
			If Me.IsInputKey(key) Then
				Return True
			ElseIf (key And Keys.Shift) = Keys.Shift Then

				Return Me.IsInputChar(ChrW(keyValue And &HFFFF))
			ElseIf keyValue >= &H10000 Then
				Return False
			Else
				Return MyBase.IsInputChar(ChrW(keyValue))
			End If

		End Function

#End Region

	End Class

	Friend NotInheritable Class TextChangedEventArgs
		Inherits EventArgs

#Region "Fields"

		Public ReadOnly Source As TextChangeSource
		Private ReadOnly modified As Boolean

#End Region

#Region "Methods"

		Public Sub New(ByVal source As TextChangeSource, ByVal textBefore As String, ByVal textAfter As String)

			Me.Source = source
			' A null textBefore never counts as modified; the comparison is ordinal, so a change
			' in case alone counts.
			Me.modified = textBefore IsNot Nothing AndAlso String.Compare(textBefore, textAfter, StringComparison.Ordinal) <> 0

		End Sub

		Public ReadOnly Property IsModified() As Boolean
			Get
				Return Me.modified
			End Get
		End Property

		''' <summary>
		''' As the default property, args(source) is true only for a real change that came from that
		''' source.
		''' </summary>
		Default Public ReadOnly Property IsModifiedBy(ByVal source As TextChangeSource) As Boolean
			Get
				Return Me.modified AndAlso source = Me.Source
			End Get
		End Property

#End Region

	End Class

End Namespace
