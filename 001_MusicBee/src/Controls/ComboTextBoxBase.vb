' Decides whether a key is input: it tries the base key test, then tests a shifted or unmodified
' key as a character.
Namespace Controls
	Friend NotInheritable Class ComboTextBoxBase
		Inherits ComboBox

		Public Function IsTextBoxInputKey(ByVal key As Keys) As Boolean
			If MyBase.IsInputKey(key) Then Return True
			If (key And Keys.Shift) = Keys.Shift Then
				Return MyBase.IsInputChar(ChrW(CInt(key) And &HFFFF))
			End If
			If CInt(key) >= &H10000 Then Return False
			Return MyBase.IsInputChar(ChrW(CInt(key)))
		End Function

	End Class
End Namespace
