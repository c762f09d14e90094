''' <summary>
''' Pairs a key combination with an application command and a global flag, and renders key
''' combinations as localized labels such as "Ctrl+S"; KeyCommandEventArgs carries a command
''' alongside the key data of a KeyEventArgs.
''' </summary>
Class KeyCommandPair
    Public Key As Keys
    Public Command As ApplicationCommand
    Public IsGlobal As Boolean

    Public ReadOnly Property KeyLabel As String
        Get
            ' Calls the shared indexed overload with this pair's key.
            Return KeyLabel(Key)
        End Get
    End Property

    Public Shared ReadOnly Property KeyLabel(key As Keys) As String
        Get
            ' Bit &H80000 of the value is shown as a WinKey prefix, and the prefixes follow in the
            ' fixed order WinKey, Ctrl, Alt, Shift.
            Dim keyModifiers As String = If((key And CType(&H80000, Keys)) <> CType(&H80000, Keys), "", Localisation.GetTranslation("Main.key.WinKey", "WinKey") & "+")
            If (key And Keys.Control) = Keys.Control Then keyModifiers += Localisation.GetTranslation("Main.key.Ctrl", "Ctrl") & "+"
            If (key And Keys.Alt) = Keys.Alt Then keyModifiers += Localisation.GetTranslation("Main.key.Alt", "Alt") & "+"
            If (key And Keys.Shift) = Keys.Shift Then keyModifiers += Localisation.GetTranslation("Main.key.Shift", "Shift") & "+"
            ' A bare ControlKey, Menu or ShiftKey value skips the key part entirely, so on its own
            ' it yields an empty label.
            If key <> Keys.ControlKey AndAlso key <> Keys.Menu AndAlso key <> Keys.ShiftKey Then
                Dim keyCode As Keys = key And Keys.KeyCode
                Select Case keyCode
                    Case Keys.Return
                        keyModifiers += Localisation.GetTranslation("Main.key.Enter", "Enter") & "+"
                    Case Keys.D0 To Keys.D9
                        ' D0 to D9 show as the digit itself, so Keys.D5 gives "5".
                        keyModifiers += CInt(keyCode - Keys.D0) & "+"
                    Case Keys.Add
                        keyModifiers += Localisation.GetTranslation("Main.key.NumPlus", "NumPlus") & "+"
                    Case Keys.Subtract
                        keyModifiers += Localisation.GetTranslation("Main.key.NumMinus", "NumMinus") & "+"
                    Case Keys.Divide
                        keyModifiers += Localisation.GetTranslation("Main.key.NumDivide", "NumDivide") & "+"
                    Case Keys.Multiply
                        keyModifiers += Localisation.GetTranslation("Main.key.NumMult", "NumMult") & "+"
                    Case Keys.Oem1 To Keys.OemClear
                        ' OEM punctuation keys show the character returned by
                        ' Win32.GetAsciiCharacter rather than the enum name.
                        Dim ch As Char = Win32.GetAsciiCharacter(keyCode)
                        keyModifiers += ch & "+"
                    Case Keys.LWin, Keys.RWin
                        keyModifiers += Localisation.GetTranslation("Main.key.WinKey", "WinKey") & "+"
                    ' Modifier key codes combined with modifier bits add nothing beyond the
                    ' modifier prefixes.
                    Case Keys.ShiftKey, Keys.ControlKey, Keys.Menu
                    Case Else
                        ' Other keys use their enum name as both translation suffix and fallback,
                        ' so Control Or S gives "Ctrl+S" with the default text.
                        keyModifiers += Localisation.GetTranslation("Main.key." & keyCode.ToString, keyCode.ToString) & "+"
                End Select
            End If

            If keyModifiers.Length = 0 Then Return ""
            ' Every part ends with "+", so the last one is dropped.
            Return keyModifiers.Substring(0, keyModifiers.Length - 1)
        End Get
    End Property
End Class

Class KeyCommandEventArgs
    Inherits KeyEventArgs

    ''' <summary>
    ''' Set by the constructor, next to the key data passed to KeyEventArgs.
    ''' </summary>
    Public Command As ApplicationCommand

    Public Sub New(ByVal keyData As Keys, ByVal command As ApplicationCommand)
        MyBase.New(keyData)
        Me.Command = command
    End Sub
End Class
