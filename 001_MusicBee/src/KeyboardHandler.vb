''' <summary>
''' The key bindings of the application commands (hotkeys) and the keyboard state the windows
''' follow. Keys reach it through a message filter on the application's message loop and through
''' WM_APPCOMMAND (media keys); a bound key runs its command (KeyboardHandler.2.vb).
''' </summary>
Friend NotInheritable Partial Class KeyboardHandler

    Public Delegate Sub KeyDownHandler(key As Keys)
    Public Delegate Sub ModifierKeyChangedHandler(keyDown As Boolean)

    ''' <summary>
    ''' Every key pressed, modifiers included, so the hotkey preferences can capture keys the
    ''' focused control does not see.
    ''' </summary>
    Public Shared Event KeyDown As KeyDownHandler
    Public Shared Event ShiftKeyChanged As ModifierKeyChangedHandler
    Public Shared Event CtrlKeyChanged As ModifierKeyChangedHandler

    ''' <summary>
    ''' While False, bound keys run no command.
    ''' </summary>
    Public Shared Enabled As Boolean = True
    ''' <summary>
    ''' While True, media keys are passed to KeyDown instead of running their command.
    ''' </summary>
    Public Shared ForceMediaKeys As Boolean
    Public Shared DisableAltTab As Boolean
    ''' <summary>
    ''' Keys the windows use themselves, which cannot be bound.
    ''' </summary>
    Public Shared ReadOnly ReservedKeys As Keys() = {Keys.Tab, Keys.Tab Or Keys.Shift, Keys.Return, Keys.Escape, Keys.F4 Or Keys.Alt}

    Private Shared ReadOnly keyCommands As New List(Of KeyCommandPair)
    Private Shared ReadOnly filter As New KeyMessageFilter
    Private Shared shiftKeyDown As Boolean
    Private Shared ctrlKeyDown As Boolean

    Shared Sub New()
        Application.AddMessageFilter(filter)
    End Sub

    ''' <summary>
    ''' Runs the command; handled is left False where no command can run.
    ''' </summary>
    Partial Private Shared Sub InvokeCommand(command As ApplicationCommand, ByRef handled As Boolean)
    End Sub

    Public Shared Sub Clear()
        SyncLock keyCommands
            keyCommands.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The bindings of a new configuration: the media keys, which work from any window.
    ''' </summary>
    Public Shared Sub InitialiseDefaultHandling()
        Clear()
        AddKeyCommandPair(Keys.MediaPlayPause, True, ApplicationCommand.PlaybackPlayPause)
        AddKeyCommandPair(Keys.MediaStop, True, ApplicationCommand.PlaybackStop)
        AddKeyCommandPair(Keys.MediaNextTrack, True, ApplicationCommand.PlaybackNextTrack)
        AddKeyCommandPair(Keys.MediaPreviousTrack, True, ApplicationCommand.PlaybackPreviousTrack)
        AddKeyCommandPair(Keys.VolumeMute, True, ApplicationCommand.PlaybackVolumeMute)
        AddKeyCommandPair(Keys.VolumeUp, True, ApplicationCommand.PlaybackVolumeUp)
        AddKeyCommandPair(Keys.VolumeDown, True, ApplicationCommand.PlaybackVolumeDown)
    End Sub

    Public Shared Sub AddKeyCommandPair(key As Keys, isGlobal As Boolean, command As ApplicationCommand)
        SyncLock keyCommands
            keyCommands.Add(New KeyCommandPair With {.Key = key, .IsGlobal = isGlobal, .Command = command})
        End SyncLock
    End Sub

    Public Shared Sub RemoveKeyCommandPair(key As Keys)
        SyncLock keyCommands
            keyCommands.RemoveAll(Function(pair) pair.Key = key)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The binding of a command, or Nothing when it has no key.
    ''' </summary>
    Public Shared Function GetKeyAndCommand(command As ApplicationCommand) As KeyCommandPair
        SyncLock keyCommands
            Return keyCommands.Find(Function(pair) pair.Command = command)
        End SyncLock
    End Function

    Public Shared Function GetKey(command As ApplicationCommand) As Keys
        Dim pair As KeyCommandPair = GetKeyAndCommand(command)
        Return If(pair Is Nothing, Keys.None, pair.Key)
    End Function

    Public Shared Function GetCommand(key As Keys) As ApplicationCommand
        SyncLock keyCommands
            Dim pair As KeyCommandPair = keyCommands.Find(Function(p) p.Key = key)
            Return If(pair Is Nothing, ApplicationCommand.None, pair.Command)
        End SyncLock
    End Function

    ''' <summary>
    ''' The bindings that have both a key and a command, in the order they were added.
    ''' </summary>
    Public Shared Function GetActiveKeyAndCommands() As List(Of KeyCommandPair)
        SyncLock keyCommands
            Return keyCommands.FindAll(Function(pair) pair.Key <> Keys.None AndAlso pair.Command <> ApplicationCommand.None)
        End SyncLock
    End Function

    ''' <summary>
    ''' A WM_APPCOMMAND message: the command code is in the high word of lParam, without its
    ''' device bits. Returns True when the key ran a command or went to KeyDown.
    ''' </summary>
    Public Shared Function ProcessAppCommandKey(lParam As IntPtr) As Boolean
        Dim key As Keys
        Select Case CInt((lParam.ToInt64() >> 16) And &HFFF)
            Case 8 : key = Keys.VolumeMute
            Case 9 : key = Keys.VolumeDown
            Case 10 : key = Keys.VolumeUp
            Case 11 : key = Keys.MediaNextTrack
            Case 12 : key = Keys.MediaPreviousTrack
            Case 13 : key = Keys.MediaStop
            Case 14, 46, 47 : key = Keys.MediaPlayPause
            Case Else : Return False
        End Select
        If ForceMediaKeys Then
            RaiseEvent KeyDown(key)
            Return True
        End If
        Return RunCommand(key)
    End Function

    Private Shared Function RunCommand(key As Keys) As Boolean
        If Not Enabled Then Return False
        Dim command As ApplicationCommand = GetCommand(key)
        If command = ApplicationCommand.None Then Return False
        Dim handled As Boolean = False
        InvokeCommand(command, handled)
        Return handled
    End Function

    Public Shared Sub Dispose()
        Application.RemoveMessageFilter(filter)
    End Sub

    Private Shared Sub SetModifierState(key As Keys, isDown As Boolean)
        If key = Keys.ShiftKey AndAlso isDown <> shiftKeyDown Then
            shiftKeyDown = isDown
            RaiseEvent ShiftKeyChanged(isDown)
        ElseIf key = Keys.ControlKey AndAlso isDown <> ctrlKeyDown Then
            ctrlKeyDown = isDown
            RaiseEvent CtrlKeyChanged(isDown)
        End If
    End Sub

    ''' <summary>
    ''' Sees the key messages of every window of the application before they are dispatched.
    ''' </summary>
    Private NotInheritable Class KeyMessageFilter
        Implements IMessageFilter

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Const WM_KEYDOWN As Integer = &H100, WM_KEYUP As Integer = &H101
            Const WM_SYSKEYDOWN As Integer = &H104, WM_SYSKEYUP As Integer = &H105
            Const WM_APPCOMMAND As Integer = &H319
            Select Case m.Msg
                Case WM_APPCOMMAND
                    Return ProcessAppCommandKey(m.LParam)
                Case WM_KEYUP, WM_SYSKEYUP
                    SetModifierState(CType(m.WParam.ToInt32() And &HFFFF, Keys), False)
                Case WM_KEYDOWN, WM_SYSKEYDOWN
                    Dim keyCode As Keys = CType(m.WParam.ToInt32() And &HFFFF, Keys)
                    SetModifierState(keyCode, True)
                    If keyCode = Keys.ShiftKey OrElse keyCode = Keys.ControlKey OrElse keyCode = Keys.Menu Then Return False
                    Dim key As Keys = keyCode Or Control.ModifierKeys
                    If DisableAltTab AndAlso key = (Keys.Tab Or Keys.Alt) Then Return True
                    RaiseEvent KeyDown(key)
                    ' Plain typing in a text box stays with the text box.
                    If (key And (Keys.Control Or Keys.Alt)) = Keys.None AndAlso TypeOf Control.FromHandle(m.HWnd) Is TextBoxBase Then Return False
                    Return RunCommand(key)
            End Select
            Return False
        End Function
    End Class

End Class
