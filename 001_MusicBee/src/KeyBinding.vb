' Holds one key-to-command binding and turns a Keys value into display text such as
' "Ctrl+Shift+5", with localised names for modifiers and special keys.
Option Strict On
Option Explicit On

Friend Class KeyBinding
    Public Key As Keys
    Public Command As MusicBee.ApplicationCommand
    Public IsGlobal As Boolean

    Public Shared Function KeyText(ByVal val As Keys) As String

        Dim ret As String
        ' The &H80000 bit is shown as the WinKey prefix. Modifiers always appear in the order
        ' WinKey, Ctrl, Alt, Shift.
        If (val And CType(&H80000, Keys)) <> CType(&H80000, Keys) Then ret = "" Else ret = Localiser.GetText("Main.key.WinKey", "WinKey") & "+"
        If (val And Keys.Control) = Keys.Control Then ret &= Localiser.GetText("Main.key.Ctrl", "Ctrl") & "+"
        If (val And Keys.Alt) = Keys.Alt Then ret &= Localiser.GetText("Main.key.Alt", "Alt") & "+"
        If (val And Keys.Shift) = Keys.Shift Then ret &= Localiser.GetText("Main.key.Shift", "Shift") & "+"
        ' A lone Ctrl, Alt or Shift key adds no key name after the modifiers.
        If val <> Keys.ControlKey AndAlso val <> Keys.Menu AndAlso val <> Keys.ShiftKey Then

            Dim keyCode As Keys = val And Keys.KeyCode

            Select Case keyCode
                Case Keys.Enter : ret &= Localiser.GetText("Main.key.Enter", "Enter") & "+"
                ' D0 to D9 have codes 48 to 57, so D7 minus 48 prints "7".
                Case Keys.D0 To Keys.D9 : ret &= CStr(keyCode - 48) & "+"
                Case Keys.Add : ret &= Localiser.GetText("Main.key.NumPlus", "NumPlus") & "+"
                Case Keys.Subtract : ret &= Localiser.GetText("Main.key.NumMinus", "NumMinus") & "+"
                Case Keys.Divide : ret &= Localiser.GetText("Main.key.NumDivide", "NumDivide") & "+"
                Case Keys.Multiply : ret &= Localiser.GetText("Main.key.NumMult", "NumMult") & "+"
                Case Keys.OemSemicolon To Keys.OemClear : ret &= FileServices.yex(CInt(keyCode)) & "+"
                Case Keys.LWin, Keys.RWin : ret &= Localiser.GetText("Main.key.WinKey", "WinKey") & "+"
                Case Keys.ShiftKey, Keys.ControlKey, Keys.Menu
                Case Else
                    ret &= Localiser.GetText("Main.key." & keyCode.ToString, keyCode.ToString) & "+"
            End Select
        End If

        ' Every part ends with "+", so the last one is trimmed. Ctrl with D5 gives "Ctrl+5", and
        ' no parts leaves an empty string.
        If ret.Length > 0 Then ret = ret.Substring(0, ret.Length - 1)
        Return ret

    End Function


    Public Function KeyText() As String
        Return KeyText(Me.Key)
    End Function

End Class
