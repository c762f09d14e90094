' Lets the user assign keyboard hotkeys to application and plugin commands, and choose what the
' mouse X1/X2 buttons do. The constructor builds a sorted array of command/label pairs from the
' ApplicationCommand values and the plugin commands. PopulateHotkeysAvailable renders one list row
' per array entry, so a list index is also an array index. Selecting a row loads its binding into
' the key editor, and keystrokes there build a candidate key. Apply and Delete then change the
' bindings in KeyboardHandler straight away. Only the mouse-button choices wait for
' UpdateConfiguration to be written to settings.
Imports MusicBee.Controls

Friend NotInheritable Class SystemConfigurationPanel4
	Inherits SettingsPanel

	Private ReadOnly parentDialog As SystemConfigurationDialog
	Public Sub New(parent As SystemConfigurationDialog)
		Me.parentDialog = parent

		InitializeComponent()

		' The three columns are built in code before localisation so their tags and default texts
		' exist when SetTranslatedValues runs over the controls.
		Me.hotkeysAvailableActionCol.Tag = "hotkeysAvailableActionCol"
		Me.hotkeysAvailableActionCol.Text = "Action"
		Me.hotkeysAvailableActionCol.Width = 247

		Me.hotkeysAvailableKeyCol.Tag = "hotkeysAvailableKeyCol"
		Me.hotkeysAvailableKeyCol.Text = "Hotkey"
		Me.hotkeysAvailableKeyCol.Width = 89

		Me.hotkeysAvailableGlobalCol.Tag = "hotkeysAvailableGlobalCol"
		Me.hotkeysAvailableGlobalCol.Text = "Global"
		Me.hotkeysAvailableGlobalCol.Width = 55
		Me.hotkeysAvailable.Columns = New ListView.ColumnHeader() {Me.hotkeysAvailableActionCol, Me.hotkeysAvailableKeyCol, Me.hotkeysAvailableGlobalCol}

        Localisation.SetTranslatedValues("Sys", Me.Controls)

		Me.ScaleToFont()
		Me.hotkeysHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
		Me.hotkeysHeader.Font = Fonts.Bold
		Me.hotkeysApplyButton.Font = Fonts.Small
		Me.hotkeysDeleteButton.Font = Fonts.Small

        Me.errorProvider.SetIconAlignment(Me.hotkeysKey, ErrorIconAlignment.MiddleLeft)

        hotkeysKey.SetNavigationEnabled(False)

        ' The row height shrinks as DPI grows, e.g. DpiScale 1.5 gives 19 - CInt(1.0) = 18, and
        ' DpiScale 1 gives 19.
        Me.hotkeysAvailable.FitHeight(19 - CInt((Display.DpiScale - 1) * 2))

        ' Shifts every control below the list by the same amount so that hotKeysText starts 15
        ' pixels under the list's bottom. The offset is negative when they start further down.
        Dim bottomMargin As Integer = Me.hotkeysAvailable.Bottom + 15 - hotKeysText.Top
        hotKeysText.Top += bottomMargin
        hotkeysLabel.Top += bottomMargin
        hotkeysKey.Top += bottomMargin
        hotkeysIsGlobal.Top += bottomMargin
        hotkeysApplyButton.Top += bottomMargin
        hotkeysDeleteButton.Top += bottomMargin

        AddHandler hotkeysAvailable.MouseClick, AddressOf hotkeysAvailable_MouseClick
        AddHandler hotkeysAvailable.KeyDown, AddressOf hotkeysAvailable_KeyDown
        AddHandler hotkeysAvailable.SelectedIndexChanged, AddressOf hotkeysAvailable_SelectedIndexChanged
        AddHandler hotkeysKey.Enter, AddressOf hotkeysKey_Enter
        AddHandler hotkeysKey.Leave, AddressOf hotkeysKey_Leave
        AddHandler hotkeysKey.MouseClick, AddressOf hotkeysKey_MouseClick
        AddHandler hotkeysKey.KeyDown, AddressOf hotkeysKey_KeyDown
        AddHandler hotkeysKey.KeyUp, AddressOf hotkeysKey_KeyUp
        AddHandler hotkeysIsGlobal.Click, AddressOf hotkeysIsGlobal_Click
        AddHandler hotkeysApplyButton.Click, AddressOf hotkeysApplyButton_Click
        AddHandler hotkeysDeleteButton.Click, AddressOf hotkeysDeleteButton_Click

        ' Keys that reach the shared KeyboardHandler are passed to the same handler as keystrokes
        ' typed into the editor box.
        AddHandler KeyboardHandler.KeyDown, AddressOf keyboardHandler_KeyDown

        ' Labels are the keys, so rows come out in label order. Each label must occur once,
        ' because SortedList.Add throws on a duplicate key. Commands with no label are left out.
        Dim hotkeyCommandPairs As New SortedList(Of String, CommandLabelPair)
        Dim commands As ApplicationCommand() = CType([Enum].GetValues(GetType(ApplicationCommand)), ApplicationCommand())
        Dim i As Integer
        For i = 0 To commands.Length - 1
            Dim command As ApplicationCommand = commands(i)
            Dim label As String = CommandLabelPair.GetCommandLabel(command)
            If label IsNot Nothing Then hotkeyCommandPairs.Add(label, New CommandLabelPair(command, label))
        Next

        ' Plugin commands whose name is Nothing or already listed are skipped. The others get a
        ' command value made from the case-insensitive hash, forced to zero or below: a hash of
        ' 12345 becomes -12345, and -7 stays -7.
        For Each kvp As KeyValuePair(Of String, EventHandler) In PluginManager.RegisteredCommands
            If kvp.Key Is Nothing OrElse hotkeyCommandPairs.ContainsKey(kvp.Key) Then Continue For
            Dim hashCode As Integer = StringComparer.OrdinalIgnoreCase.GetHashCode(kvp.Key)
            hotkeyCommandPairs.Add(kvp.Key, New CommandLabelPair(CType(If(hashCode < 0, hashCode, -hashCode), ApplicationCommand), kvp.Key))
        Next

        ' A VB array bound is the last index, so this makes exactly Count elements.
        Me.hotkeyCommands = New CommandLabelPair(hotkeyCommandPairs.Count - 1) {}

        hotkeyCommandPairs.Values.CopyTo(hotkeyCommands, 0)

        Me.PopulateHotkeysAvailable(0, 0)

        ' Index 0 means None and index 2 means navigate back. Any other stored command shows as
        ' index 1, and UpdateConfiguration writes index 1 back as PreviousTrack.
        Me.hotkeysMouseX1.AddItems(New String() {Localisation.GetTranslation("AP.msg.Default", "Default"), Localisation.GetTranslation("Sys.msg.PlPrTr", "Playback: Previous Track"), Localisation.GetTranslation("Sys.msg.GoBack", "General: Navigate Back")})
        Select Case Settings.GuiSettings.Hotkeys.MouseX1Button
            Case ApplicationCommand.None
                Me.hotkeysMouseX1.SelectedIndex = 0
            Case ApplicationCommand.GeneralGoBack
                Me.hotkeysMouseX1.SelectedIndex = 2
            Case Else
                Me.hotkeysMouseX1.SelectedIndex = 1
        End Select
        Me.hotkeysMouseX2.AddItems(New String() {Localisation.GetTranslation("AP.msg.Default", "Default"), Localisation.GetTranslation("Sys.msg.PPNT", "Playback: Play Next Track"), Localisation.GetTranslation("Sys.msg.GoForward", "General: Navigate Forward")})
        Select Case Settings.GuiSettings.Hotkeys.MouseX2Button
            Case ApplicationCommand.None
                Me.hotkeysMouseX2.SelectedIndex = 0
            Case ApplicationCommand.GeneralGoForward
                Me.hotkeysMouseX2.SelectedIndex = 2
            Case Else
                Me.hotkeysMouseX2.SelectedIndex = 1
        End Select
	End Sub

    ''' <summary>
    ''' Reverses the constructor's mapping. Index 1, or any index other than 0 and 2, saves the
    ''' playback command.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration()
        Select Case Me.hotkeysMouseX1.SelectedIndex
            Case 0
                Settings.GuiSettings.Hotkeys.MouseX1Button = ApplicationCommand.None
            Case 2
                Settings.GuiSettings.Hotkeys.MouseX1Button = ApplicationCommand.GeneralGoBack
            Case Else
                Settings.GuiSettings.Hotkeys.MouseX1Button = ApplicationCommand.PlaybackPreviousTrack
        End Select
        Select Case Me.hotkeysMouseX2.SelectedIndex
            Case 0
                Settings.GuiSettings.Hotkeys.MouseX2Button = ApplicationCommand.None
            Case 2
                Settings.GuiSettings.Hotkeys.MouseX2Button = ApplicationCommand.GeneralGoForward
            Case Else
                Settings.GuiSettings.Hotkeys.MouseX2Button = ApplicationCommand.PlaybackNextTrack
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds every row from the current KeyboardHandler bindings and then restores the scroll
    ''' position and selection passed in. The Global column shows the translated "Yes" only for
    ''' global bindings.
    ''' </summary>
    Private Sub PopulateHotkeysAvailable(ByVal topIndex As Integer, ByVal selectedIndex As Integer)
        Dim rows As List(Of ListViewItemData) = New List(Of ListViewItemData)
        Me.hotkeysAvailable.Clear()
        For Each commandPair As CommandLabelPair In Me.hotkeyCommands
            Dim keyPair As KeyCommandPair = KeyboardHandler.GetKeyAndCommand(commandPair.Command)
            Dim keyLabel As String
            Dim [global] As String

            If keyPair Is Nothing Then
                keyLabel = ""
                [global] = ""
            Else
                keyLabel = keyPair.KeyLabel
                If Not keyPair.IsGlobal Then
                    [global] = ""
                Else
                    [global] = Localisation.GetTranslation("Sys.msg.Yes", "Yes")
                End If
            End If
            rows.Add(New ListViewItemData(New String() {commandPair.Text, keyLabel, [global]}))
        Next
        Me.hotkeysAvailable.AddItems(rows.ToArray())

        Me.hotkeysAvailable.TopIndex = topIndex
        Me.hotkeysAvailable.SelectedIndex = selectedIndex
        Me.hotkeysAvailable.InvalidateGrid()
    End Sub

    Private Sub hotkeysAvailable_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Me.hotkeysKey.Focus()
    End Sub

    Private Sub hotkeysAvailable_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Me.hotkeysKey.Focus()
    End Sub

    Private Sub hotkeysAvailable_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' A cleared selection leaves the editor as it was.
        If Me.hotkeysAvailable.SelectedIndex = -1 Then Return
        Dim command As ApplicationCommand = Me.GetSelectedCommand()
        Dim commandPair As CommandLabelPair = Me.hotkeyCommands(Me.hotkeysAvailable.SelectedIndex)
        Me.hotKeysText.Text = commandPair.Text
        Dim keyPair As KeyCommandPair = KeyboardHandler.GetKeyAndCommand(command)
        If keyPair Is Nothing Then
            Me.hotkeysKey.Text = ""
            ' Tag holds the bound Keys value, or Nothing when the command has no binding.
            ' hotkeysIsGlobal_Click treats Nothing as "nothing to make global".
            Me.hotkeysKey.Tag = Nothing
            Me.hotkeysIsGlobal.Checked = False
        Else
            Me.hotkeysKey.Text = keyPair.KeyLabel
            Me.hotkeysKey.Tag = keyPair.Key
            Me.hotkeysIsGlobal.Checked = keyPair.IsGlobal
        End If
        ' Loading a row is not a change, so Apply stays disabled until a key or the Global box is
        ' changed.
        Me.ResetHotkeyCommandsEnabled()
    End Sub

    ''' <summary>
    ''' While the key box has focus, the form's accept and cancel buttons are detached and kept in
    ''' fields so that Enter and Escape can be captured as hotkeys. KeyboardHandler is also disabled
    ''' so existing hotkeys don't fire. hotkeysKey_Leave puts all of this back, so it relies on
    ''' Enter having run first.
    ''' </summary>
    Private Sub hotkeysKey_Enter(ByVal sender As Object, ByVal e As EventArgs)
        Dim ownerForm As Form = Me.FindForm()
        Me.closeButton = ownerForm.CancelButton
        Me.actionButton = ownerForm.AcceptButton
        ownerForm.CancelButton = Nothing
        ownerForm.AcceptButton = Nothing
        KeyboardHandler.ForceMediaKeys = True
        KeyboardHandler.Enabled = False
    End Sub

    Private Sub hotkeysKey_Leave(ByVal sender As Object, ByVal e As EventArgs)
        Dim ownerForm As Form = Me.FindForm()
        ownerForm.CancelButton = Me.closeButton
        ownerForm.AcceptButton = Me.actionButton
        KeyboardHandler.ForceMediaKeys = False
        KeyboardHandler.Enabled = True
    End Sub

    Private Sub hotkeysKey_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Collapses any text selection to the start of the box.
        Me.hotkeysKey.[Select](0, 0)
    End Sub

    Private Sub keyboardHandler_KeyDown(ByVal key As Keys)
        Me.hotkeysKey_KeyDown(Me, New KeyEventArgs(key))
    End Sub

    Private Sub hotkeysKey_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim key As Keys = e.KeyCode
        ' If a Windows key is held and the pressed key is not that Windows key, flag &H80000 is
        ' added. The Ctrl, Alt and Shift modifier flags are then OR-ed in, so the result
        ' identifies the whole combination.
        If (Win32.IsKeyDown(Keys.LWin) AndAlso (key And Keys.LWin) <> Keys.LWin) OrElse (Win32.IsKeyDown(Keys.RWin) AndAlso (key And Keys.RWin) <> Keys.RWin) Then key = (key Or CType(&H80000, Keys))
        If e.Control Then key = (key Or Keys.Control)
        If e.Alt Then key = (key Or Keys.Alt)
        If e.Shift Then key = (key Or Keys.Shift)
        ' A reserved key clears the text, so SetHotkeyCommandsEnabled disables Apply and Delete.
        ' Tag becomes Keys.None rather than Nothing.
        If KeyboardHandler.ReservedKeys.Contains(key) Then
            Me.hotkeysKey.Text = ""
            Me.hotkeysKey.Tag = Keys.None
            Me.errorProvider.SetError(Me.hotkeysKey, String.Format(Localisation.GetTranslation("Sys.msg.iarkacbu", "'{0}' is a reserved key and cannot be used"), KeyCommandPair.KeyLabel(key)))
        Else
            Me.hotkeysKey.Tag = key
            Me.hotkeysKey.Text = KeyCommandPair.KeyLabel(key)
            Dim keyPair As KeyCommandPair = KeyboardHandler.GetKeyAndCommand(Me.GetSelectedCommand())
            ' A key that is already this command's binding raises no warning. A key bound to
            ' another command only warns here, and Apply asks before taking it over.
            If keyPair IsNot Nothing AndAlso key = keyPair.Key Then
                Me.errorProvider.SetError(Me.hotkeysKey, "")
            Else
                Dim command As ApplicationCommand = KeyboardHandler.GetCommand(key)
                If command = ApplicationCommand.None Then
                    Me.errorProvider.SetError(Me.hotkeysKey, "")
                Else
                    Me.errorProvider.SetError(Me.hotkeysKey, String.Format(Localisation.GetTranslation("Sys.msg.Tkicuf", "This key is currently used for '{0}'"), CommandLabelPair.GetCommandLabel(command)))
                End If
            End If
        End If
        ' Suppressing the key press keeps the key from being typed as a character, so the box
        ' shows only the label.
        e.Handled = True
        e.SuppressKeyPress = True
        Me.isCurrentHotkeyChanged = True
        Me.SetHotkeyCommandsEnabled()
    End Sub

    Private Sub hotkeysKey_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' When only a modifier label is left, the text is cleared, so a modifier alone can never
        ' be applied.
        If Me.hotkeysKey.Text = "Ctrl" OrElse Me.hotkeysKey.Text = "Alt" OrElse Me.hotkeysKey.Text = "Shift" OrElse Me.hotkeysKey.Text = "WinKey" Then Me.hotkeysKey.Text = ""
        Me.SetHotkeyCommandsEnabled()
    End Sub

    Private Sub hotkeysIsGlobal_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Tag is Nothing only after selecting an unbound command with no key pressed since then.
        ' After a delete or a reserved key, Tag is Keys.None and the box can be toggled.
        If Me.hotkeysKey.Tag Is Nothing Then
            If Me.hotkeysIsGlobal.Checked Then
                Me.hotkeysIsGlobal.Checked = False
                MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.Yntsaaf", "You need to select an action first."))
            End If
        Else
            Me.isCurrentHotkeyChanged = True
            Me.SetHotkeyCommandsEnabled()
        End If
    End Sub

    Private Sub ResetHotkeyCommandsEnabled()
        Me.isCurrentHotkeyChanged = False
        Me.errorProvider.SetError(Me.hotkeysKey, "")
        Me.SetHotkeyCommandsEnabled()
    End Sub

    ''' <summary>
    ''' Empty text disables both buttons. Otherwise Delete is enabled, and Apply is enabled only
    ''' when the key or the Global box has changed since the row was loaded.
    ''' </summary>
    Private Sub SetHotkeyCommandsEnabled()
        If Me.hotkeysKey.Text.Length = 0 Then
            Me.hotkeysApplyButton.Enabled = False
            Me.hotkeysDeleteButton.Enabled = False
        Else
            Me.hotkeysApplyButton.Enabled = Me.isCurrentHotkeyChanged
            Me.hotkeysDeleteButton.Enabled = True
        End If
    End Sub

    Private Function GetSelectedCommand() As ApplicationCommand
        If Me.hotkeysAvailable.SelectedIndex = -1 Then Return ApplicationCommand.None
        ' The row index works as an array index because both follow the same sorted order.
        Return hotkeyCommands(Me.hotkeysAvailable.SelectedIndex).Command
    End Function

    Private Sub hotkeysApplyButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim key As Keys = CType(Me.hotkeysKey.Tag, Keys)
        Dim command As ApplicationCommand = Me.GetSelectedCommand()
        Dim keyPair As KeyCommandPair = KeyboardHandler.GetKeyAndCommand(command)
        ' The takeover prompt appears only when the key differs from the command's current
        ' binding. Changing only the Global flag skips it and just re-adds the same key.
        If keyPair Is Nothing OrElse key <> keyPair.Key Then
            Dim assignedCommand As ApplicationCommand = KeyboardHandler.GetCommand(key)
            If assignedCommand <> ApplicationCommand.None AndAlso MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, String.Format(Localisation.GetTranslation("Sys.msg.iuf-dywt", "{0} is used for '{1}' - do you want to reassign it to '{2}'?"), Me.hotkeysKey.Text, CommandLabelPair.GetCommandLabel(assignedCommand), Me.hotKeysText.Text), MessageBoxButtons.YesNo, DialogResult.Yes) = DialogResult.No Then Return
        End If
        ' The command's old binding is removed first, then any binding held by the new key. The
        ' new pair is added last, so the key and the command each end up with one binding.
        If keyPair IsNot Nothing Then KeyboardHandler.RemoveKeyCommandPair(keyPair.Key)
        KeyboardHandler.RemoveKeyCommandPair(key)
        KeyboardHandler.AddKeyCommandPair(key, Me.hotkeysIsGlobal.Checked, command)
        ' The rebuild shows the new key and every row it was taken from, while keeping the user's
        ' scroll position and selection.
        Me.PopulateHotkeysAvailable(Me.hotkeysAvailable.TopIndex, Me.hotkeysAvailable.SelectedIndex)
    End Sub

	Private Sub hotkeysDeleteButton_Click(ByVal sender As Object, ByVal e As EventArgs)
		' Unlike Apply, Delete changes the visible row in place instead of rebuilding the whole
		' list.
		If MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Sys.msg.Dtsh", "Delete the selected hotkey?"), MessageBoxButtons.YesNo, DialogResult.Yes) <> DialogResult.Yes Then Return
        Dim keyPair As KeyCommandPair = KeyboardHandler.GetKeyAndCommand(Me.GetSelectedCommand())
        If keyPair IsNot Nothing Then KeyboardHandler.RemoveKeyCommandPair(keyPair.Key)
		' Blanks the key and global cells of the selected row to match the removed binding.
		Me.hotkeysAvailable.SelectedItem(1).Text = ""
		Me.hotkeysAvailable.SelectedItem(2).Text = ""
		Me.hotkeysKey.Text = ""
		Me.hotkeysKey.Tag = Keys.None
		Me.hotkeysIsGlobal.Checked = False
		Me.ResetHotkeyCommandsEnabled()
		Me.hotkeysAvailable.InvalidateGrid()
	End Sub

	''' <summary>
	''' The form's cancel and accept buttons, kept while the key box has focus and restored when it
	''' loses focus.
	''' </summary>
	Private closeButton As System.Windows.Forms.IButtonControl
	Private actionButton As System.Windows.Forms.IButtonControl
	''' <summary>
	''' Set by a new keystroke or a Global toggle, and cleared when a row is loaded or deleted. It
	''' is what allows Apply.
	''' </summary>
	Private isCurrentHotkeyChanged As Boolean = False
	''' <summary>
	''' Sorted command/label pairs, in the same order as the list rows.
	''' </summary>
	Private hotkeyCommands As CommandLabelPair()
	Private hotkeysAvailableActionCol As ListView.ColumnHeader = New ListView.ColumnHeader()
	Private hotkeysAvailableKeyCol As ListView.ColumnHeader = New ListView.ColumnHeader()
	Private hotkeysAvailableGlobalCol As ListView.ColumnHeader = New ListView.ColumnHeader()
End Class
