''' <summary>
''' TextBox that adds word deletion on Ctrl+Delete and Ctrl+Backspace by replaying keystrokes
''' through SendKeys, and runs registered paste handlers when message &amp;H302 arrives. IsInputKey
''' diverts Ctrl+Backspace to ProcessDialogKey, and IsTypeableKey lets callers ask whether a key
''' would type a character.
''' </summary>
Friend NotInheritable Class SmartTextBox
    Inherits TextBox

    Public Delegate Sub PasteHandler()

    Private _pasteHandler As PasteHandler

    Public Sub New()
        Font = Fonts.Default
    End Sub

    Public Sub AddPasteHandler(ByVal handler As PasteHandler)
        ' Handlers chain as a multicast delegate; Remove drops the last matching registration.
        _pasteHandler = CType([Delegate].Combine(_pasteHandler, handler), PasteHandler)
    End Sub

    Public Sub RemovePasteHandler(ByVal handler As PasteHandler)
        _pasteHandler = CType([Delegate].Remove(_pasteHandler, handler), PasteHandler)
    End Sub

    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        Dim result As Boolean
        If keyData = (Keys.Control Or Keys.Delete) Then
            ' Ctrl+Shift+Right selects to the next word boundary and Backspace deletes it; at the
            ' end with no selection nothing is sent, yet the key is still consumed.
            If SelectionLength > 0 OrElse SelectionStart < TextLength Then
                SendKeys.SendWait("^+{RIGHT}{BACKSPACE}")
            End If
            result = True
        ElseIf keyData = (Keys.Control Or Keys.Back) Then
            SendKeys.SendWait("^+{LEFT}{BACKSPACE}")
            result = True
        ElseIf keyData = Keys.Space Then
            ' False passes Space on to the box as ordinary input instead of handling it as a
            ' dialog key.
            result = False
        Else
            result = MyBase.ProcessDialogKey(keyData)
        End If
        Return result
    End Function

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        ' Excluding Ctrl+Backspace routes it to ProcessDialogKey instead of the box's own input
        ' handling.
        Return keyData <> (Keys.Back Or Keys.Control) AndAlso MyBase.IsInputKey(keyData)
    End Function

    Public Function IsTypeableKey(ByVal keyData As Keys) As Boolean
        If MyBase.IsInputKey(keyData) Then
            Return True
        Else
            If (keyData And Keys.Shift) = Keys.Shift Then
                Return MyBase.IsInputChar(ChrW(CInt(keyData And Keys.KeyCode)))
            End If
            ' A value at or above &H10000 carries a modifier bit, so it isn't typeable; e.g.
            ' Shift+A checks "A", Ctrl+A returns False.
            If CInt(keyData) >= &H10000 Then
                Return False
            End If
            Return MyBase.IsInputChar(ChrW(CInt(keyData)))
        End If
    End Function

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case &H302
                ' The local copy is checked and invoked, so the delegate can't change between the
                ' two; handlers run before the base processes the message.
                Dim handler = _pasteHandler
                If handler IsNot Nothing Then
                    handler.Invoke()
                End If
        End Select
        MyBase.WndProc(m)
    End Sub

End Class
