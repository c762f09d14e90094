''' <summary>
''' Lets the user bind keys to application commands and plugin menu entries, and choose what the
''' mouse X1 and X2 buttons do. The constructor builds a list of actions sorted by caption.
''' ApplyFilter fills the grid from that list through actionsVisible, which maps each visible row to
''' an index in hotkeyActions. SelectionChanged loads the selected action's binding into
''' textBoxKeys, whose Tag holds the pending Keys value. Key presses, whether from the text box or
''' from the KeyBindings callback, pass through HandleHotkeyControlKeyDown, which checks them and
''' shows conflicts; the Assign and Delete handlers then change KeyBindings and refresh the grid.
''' The constructor reads the mouse button choices into the combo boxes, and Execute writes them
''' back.
''' </summary>
Friend NotInheritable Class HotkeySettingsPanel

	''' <summary>
	''' Set when a key is captured or the Global box is clicked, and cleared by ResetError. While
	''' the text box holds text, this flag decides whether Assign is enabled.
	''' </summary>
	Private enableButtonHotkeysReset As Boolean = False
	Private ReadOnly hotkeysAvailableActionCol As New GridControlBase.ListColumn()
	Private ReadOnly hotkeysAvailableKeyCol As New GridControlBase.ListColumn()
	Private ReadOnly hotkeysAvailableGlobalCol As New GridControlBase.ListColumn()

	''' <summary>
	''' Hold the form's Cancel and Accept buttons while textBoxKeys has focus, so they can be put
	''' back afterwards.
	''' </summary>
	Private oldParentFormCancelButton As IButtonControl
	Private oldParentFormAcceptButton As IButtonControl

	Public Sub New()
		InitializeComponent()

		' Each grid column gets a name, header text and width. The column order in the qnn array
		' must match the three strings per row that ApplyFilter builds.
		Me.hotkeysAvailableActionCol.rco = "hotkeysAvailableActionCol"
		Me.hotkeysAvailableActionCol.rcl = "Action"
		Me.hotkeysAvailableActionCol.rcp = 247
		Me.hotkeysAvailableKeyCol.rco = "hotkeysAvailableKeyCol"
		Me.hotkeysAvailableKeyCol.rcl = "Hotkey"
		Me.hotkeysAvailableKeyCol.rcp = 89
		Me.hotkeysAvailableGlobalCol.rco = "hotkeysAvailableGlobalCol"
		Me.hotkeysAvailableGlobalCol.rcl = "Global"
		Me.hotkeysAvailableGlobalCol.rcp = 55
		Me.listKeys.qnn = New GridControlBase.ListColumn() {Me.hotkeysAvailableActionCol, Me.hotkeysAvailableKeyCol, Me.hotkeysAvailableGlobalCol}

		Localiser.ApplyTranslations("Sys", Me.Controls)

		Me.labelHotkeysAvailable.Text = Localiser.GetText("NPA.msg.search:", "search:")
		Me.ResizeAndTheme()

		' --- overriding the theme ---
		Me.labelHotkeysHeader._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
		Me.labelHotkeysHeader.Font = Fonts.BoldFont
		DirectCast(Me.buttonHotkeysAssign, TooltipControl).Font = Fonts.SmallFont
		DirectCast(Me.buttonHotkeysDelete, TooltipControl).Font = Fonts.SmallFont

		Me.component1.SetIconAlignment(Me.textBoxKeys, ErrorIconAlignment.MiddleLeft)

		' The search box starts 2 scaled units to the right of its label and stretches to the
		' list's right edge.
		DirectCast(Me.searchBoxHotkeysAvailable, ScrollHost).LeftEdge = Me.labelHotkeysAvailable.RightEdge + DisplayScale.ScaleTable(2)
		DirectCast(Me.searchBoxHotkeysAvailable, ScrollHost).ItemWidth = Me.listKeys.RightEdge - DirectCast(Me.searchBoxHotkeysAvailable, ScrollHost).LeftEdge

		Me.textBoxKeys.akae(False)

		' The value passed to qvd shrinks with display scale and large fonts. At ScaleFactor 1.5
		' with a base font of 11 pt or more it is 19 - CInt(1.5) - 1 = 19 - 2 - 1 = 16; at 1.0
		' with a smaller font it stays 19.
		Me.listKeys.qvd(19 - CInt((DisplayScale.ScaleFactor - 1.0F) * 3.0F) - (If(Fonts.BaseFont.SizeInPoints >= 11, 1, 0)))

		' Moves the assignment controls as a block so their label sits 15 units below the list's
		' bottom. For example, a list bottom of 300 and a label top of 310 give yDelta 5, and all
		' six controls move down 5, keeping their relative layout.
		Dim yDelta As Integer = Me.listKeys.BottomEdge + 15 - Me.labelHotkeysAssign.TopEdge

		Me.labelHotkeysAssign.TopEdge += yDelta
		Me.labelHotkeysKey.TopEdge += yDelta
		DirectCast(Me.textBoxKeys, ScrollHost).TopEdge += yDelta
		Me.checkBoxHotkeysGlobal.TopEdge += yDelta
		Me.buttonHotkeysAssign.TopEdge += yDelta
		Me.buttonHotkeysDelete.TopEdge += yDelta

		Me.searchBoxHotkeysAvailable.ajyk(New TextBoxControl.CellEditHandler(AddressOf HandleSearchBoxHotkeysAvailableFilterChanged))

		' Clicking or typing in the list moves focus to textBoxKeys, so the next key press is
		' captured as a hotkey.
		Me.listKeys.qrh(New MouseEventHandler(Sub(sender As Object, e As MouseEventArgs)
												  Me.textBoxKeys.FocusControl()
											  End Sub))
		Me.listKeys.qqr(New KeyEventHandler(AddressOf HandleListKeysKeyDown))
		Me.listKeys.qpp(New GridControlBase.DeviceListCallback(AddressOf SelectionChanged))

		AddHandler Me.textBoxKeys.Enter, AddressOf HandleHotkeyControlEnter
		' Undoes HandleHotkeyControlEnter: restores the saved form buttons and sets the two
		' KeyBindings flags back.
		Me.textBoxKeys.ajym(New TextBoxControl.clc(Sub(sender As Object, e As EventArgs)
													   Dim parentForm As Form = Me.FindForm()
													   parentForm.CancelButton = Me.oldParentFormCancelButton
													   parentForm.AcceptButton = Me.oldParentFormAcceptButton
													   KeyBindings.afxs = False
													   KeyBindings.afxq = True
												   End Sub))
		AddHandler Me.textBoxKeys.MouseClick, Sub(sender As Object, e As MouseEventArgs)
												  Me.textBoxKeys.ajzt(0, 0)
											  End Sub
		AddHandler Me.textBoxKeys.KeyDown, AddressOf HandleHotkeyControlKeyDown
		AddHandler Me.textBoxKeys.KeyUp, AddressOf HandleHotkeyControlKeyUp
		AddHandler Me.checkBoxHotkeysGlobal.Click, AddressOf HandleCheckBoxHotkeysGlobalClick
		AddHandler Me.buttonHotkeysAssign.Click, AddressOf HandleButtonHotkeysAssignClick
		' Deleting asks for confirmation first. On Yes it removes the selected action's binding
		' and blanks the Hotkey and Global cells (columns 1 and 2) of the row returned by qtu,
		' without refiltering the grid.
		AddHandler Me.buttonHotkeysDelete.Click, Sub(sender As Object, e As EventArgs)
													 If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Sys.msg.Dtsh", "Delete the selected hotkey?"), MessageBoxButtons.YesNo, DialogResult.Yes) = DialogResult.Yes Then
														 Dim binding As KeyBinding = KeyBindings.afyz(Me.GetSelectedHotkeyCommand())
														 If binding IsNot Nothing Then KeyBindings.afzf(binding.two)
														 Me.listKeys.qtu().qyb(1).qxv("")
														 Me.listKeys.qtu().qyb(2).qxv("")
														 Me.textBoxKeys.Text = ""
														 Me.textBoxKeys.Tag = Keys.None
														 Me.checkBoxHotkeysGlobal.Checked = False
														 Me.ResetError()
														 Me.listKeys.qvh()
													 End If
												 End Sub

		'hookup to feedback events
		KeyBindings.afyj(New KeyBindings.cbg(AddressOf sendHotkeyPressed))

		' Actions are keyed by caption, so the list comes out sorted and the first entry with a
		' given caption wins. Enum commands are added before plugin menu entries, so they take
		' precedence; null captions are skipped.
		Dim availableActions As New SortedList(Of String, CommandItem)()
		For Each appCommand As ApplicationCommand In DirectCast(System.Enum.GetValues(GetType(ApplicationCommand)), ApplicationCommand())
			Dim caption As String = CommandItem.GetLabel(appCommand)
			If caption IsNot Nothing AndAlso Not availableActions.ContainsKey(caption) Then
				availableActions.Add(caption, New CommandItem(appCommand, caption))
			End If
		Next
		For Each menuHandler As KeyValuePair(Of String, EventHandler) In PluginManager._menuClickHandlers
			If menuHandler.Key IsNot Nothing AndAlso Not availableActions.ContainsKey(menuHandler.Key) Then
				' Plugin entries have no enum value, so each gets one from its case-insensitive
				' hash, forced to zero or below. A hash of 12345 becomes -12345, and -7 stays -7.
				Dim hash As Integer = StringComparer.OrdinalIgnoreCase.GetHashCode(menuHandler.Key)
				availableActions.Add(menuHandler.Key, New CommandItem(CType(If(hash < 0, hash, -hash), ApplicationCommand), menuHandler.Key))
			End If
		Next

		' Both arrays are sized to the full action count. actionsVisible never needs more slots,
		' because a filter can only hide rows.
		hotkeyActions = New CommandItem(availableActions.Count - 1) {}
		availableActions.Values.CopyTo(hotkeyActions, 0)
		actionsVisible = New Integer(hotkeyActions.Length - 1) {}
		' Fills the grid scrolled to the top, with row 0 selected.
		ApplyFilter(0, 0)

		' Combo indices 0, 1 and 2 mean default, the playback command and navigation. Execute maps
		' them back in the same order, and any other stored command is shown as index 1.
		Me.comboBoxPreviousTrack.slu(New String() {Localiser.DefaultText, Localiser.GetText("Sys.msg.PlPrTr", "Playback: Previous Track"), Localiser.GetText("Sys.msg.GoBack", "General: Navigate Back")})
		Select Case Settings.HotKeySettings.MouseX1Command
			Case ApplicationCommand.None
				Me.comboBoxPreviousTrack.aoie = 0
			Case ApplicationCommand.GeneralGoBack
				Me.comboBoxPreviousTrack.aoie = 2
			Case Else
				Me.comboBoxPreviousTrack.aoie = 1
		End Select

		Me.comboBoxNextTrack.slu(New String() {Localiser.DefaultText, Localiser.GetText("Sys.msg.PPNT", "Playback: Play Next Track"), Localiser.GetText("Sys.msg.GoForward", "General: Navigate Forward")})
		Select Case Settings.HotKeySettings.MouseX2Command
			Case ApplicationCommand.None
				Me.comboBoxNextTrack.aoie = 0
			Case ApplicationCommand.GeneralGoForward
				Me.comboBoxNextTrack.aoie = 2
			Case Else
				Me.comboBoxNextTrack.aoie = 1
		End Select
	End Sub

#Region "Properties"
	Public Overrides Sub Execute()
		' Writes the combo choices back to settings. Any index other than 0 or 2, including -1,
		' stores the playback command.
		Select Case Me.comboBoxPreviousTrack.aoie
			Case 0
				Settings.HotKeySettings.MouseX1Command = ApplicationCommand.None
			Case 2
				Settings.HotKeySettings.MouseX1Command = ApplicationCommand.GeneralGoBack
			Case Else
				Settings.HotKeySettings.MouseX1Command = ApplicationCommand.PlaybackPreviousTrack
		End Select

		Select Case Me.comboBoxNextTrack.aoie
			Case 0
				Settings.HotKeySettings.MouseX2Command = ApplicationCommand.None
			Case 2
				Settings.HotKeySettings.MouseX2Command = ApplicationCommand.GeneralGoForward
			Case Else
				Settings.HotKeySettings.MouseX2Command = ApplicationCommand.PlaybackNextTrack
		End Select
	End Sub
#End Region

#Region "Available Hotkeys"
	''' <summary>
	''' Every selectable action, sorted by caption and fixed after the constructor.
	''' </summary>
	Private ReadOnly hotkeyActions As CommandItem()
	''' <summary>
	''' actionsVisible(row) is the hotkeyActions index shown in that grid row. Only the first
	''' entries, up to the filtered count, are current; later ones keep values from earlier filters.
	''' </summary>
	Private ReadOnly actionsVisible As Integer()

	''' <summary>
	''' Rebuilds all grid rows from KeyBindings, so it also refreshes the hotkey and Global text
	''' after a change. topItemIndex and selectedIndex are applied once the rows are set.
	''' </summary>
	Private Sub ApplyFilter(ByVal topItemIndex As Integer, ByVal selectedIndex As Integer)
		'filters the application commands by the search input field
		Dim filter As String = Me.searchBoxHotkeysAvailable.Text : TextUtilities.FoldInPlace(filter)

		Dim filteredActions As List(Of LabelSet) = New List(Of LabelSet)()
		Me.listKeys.__nfaa4735e26e9f2f6504cc52d()

		For actionIndex As Integer = 0 To hotkeyActions.Length - 1
			Dim hotkeyAction As CommandItem = hotkeyActions(actionIndex)
			If filter.Length <> 0 AndAlso TextUtilities.IndexOfFolded(hotkeyAction.DisplayText, filter, 0) = -1 Then Continue For

			' Written before the row is added, so index filteredActions.Count is the row number
			' this action will take.
			actionsVisible(filteredActions.Count) = actionIndex

			Dim binding As KeyBinding = KeyBindings.afyz(hotkeyAction.Command)
			Dim hotKeyText As String
			Dim globalText As String

			If binding Is Nothing Then
				hotKeyText = ""
				globalText = ""
			Else
				hotKeyText = binding.KeyText()
				If binding.IsGlobal Then
					globalText = Localiser.GetText("Sys.msg.Yes", "Yes")
				Else
					globalText = ""
				End If
			End If

			filteredActions.Add(New LabelSet(New String() {hotkeyAction.DisplayText, hotKeyText, globalText}))
		Next
		Me.listKeys.qus(filteredActions.ToArray())
		Me.listKeys.aoha = topItemIndex
		Me.listKeys.aohb = selectedIndex
		Me.listKeys.qvh()
	End Sub

	Private Sub HandleSearchBoxHotkeysAvailableFilterChanged(ByVal sender As Object, ByVal e As EventArgs)
		' A new search scrolls to the top and leaves no row selected, since old row numbers no
		' longer point to the same actions.
		ApplyFilter(0, -1)
	End Sub

	Private Sub HandleListKeysKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
		Me.textBoxKeys.FocusControl()
	End Sub

	Private Sub HandleListKeysMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
		Me.textBoxKeys.FocusControl()
	End Sub

	Private Sub SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
		' -1 means no row is selected, and the editor fields are left unchanged.
		If Me.listKeys.aohb = -1 Then Return

		'show the hotkey of the selected action
		Dim appCommand As ApplicationCommand = Me.GetSelectedHotkeyCommand()

		Dim command As CommandItem = hotkeyActions(actionsVisible(Me.listKeys.aohb))
		Me.labelHotkeysAssign.Text = command.DisplayText

		Dim binding As KeyBinding = KeyBindings.afyz(appCommand)
		If binding Is Nothing Then
			Me.textBoxKeys.Text = ""
			Me.textBoxKeys.Tag = Nothing
			Me.checkBoxHotkeysGlobal.Checked = False
		Else
			Me.textBoxKeys.Text = binding.KeyText()
			' Tag carries the bound Keys value, or Nothing when the action is unbound; the Assign
			' handler and the Global check both read it.
			Me.textBoxKeys.Tag = binding.two

			Me.checkBoxHotkeysGlobal.Checked = binding.IsGlobal
		End If
		' Clears any conflict message and enableButtonHotkeysReset, so Assign stays disabled until
		' a new key is pressed or Global is clicked.
		Me.ResetError()
	End Sub
#End Region

#Region "Assign Hotkey"
	Private Sub HandleHotkeyControlEnter(ByVal sender As Object, ByVal e As EventArgs)
		' Clearing the form's Accept and Cancel buttons lets Enter and Escape be captured as
		' hotkeys instead of clicking those buttons. The originals are saved so the handler passed
		' to ajym can restore them.
		Dim parentForm As Form = Me.FindForm()
		Me.oldParentFormCancelButton = parentForm.CancelButton
		Me.oldParentFormAcceptButton = parentForm.AcceptButton
		parentForm.CancelButton = Nothing
		parentForm.AcceptButton = Nothing

		KeyBindings.afxs = True
		KeyBindings.afxq = False
	End Sub

	Private Sub HandleHotkeyControlLeave(ByVal sender As Object, ByVal e As EventArgs)
		Dim parentForm As Form = Me.FindForm()
		parentForm.CancelButton = Me.oldParentFormCancelButton
		parentForm.AcceptButton = Me.oldParentFormAcceptButton

		KeyBindings.afxs = False
		KeyBindings.afxq = True
	End Sub

	Private Sub HandleTextBoxKeysMouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
		Me.textBoxKeys.ajzt(0, 0)
	End Sub

	''' <summary>
	''' Callback registered with KeyBindings.afyj. It feeds keys reported there into the same checks
	''' as a key press in the text box; KeyEventArgs splits pressedKeys, so its modifiers return
	''' through e.Control, e.Alt and e.Shift.
	''' </summary>
	Private Sub sendHotkeyPressed(ByVal pressedKeys As Keys)
		HandleHotkeyControlKeyDown(Me, New KeyEventArgs(pressedKeys))
	End Sub

	Private Sub HandleHotkeyControlKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
		' KeyCode drops the modifier bits; they are OR'd back in below so the stored value carries
		' the whole combination. For example, Ctrl+Shift+P gives Keys.P Or Keys.Control Or
		' Keys.Shift.
		Dim hotkey As Keys = e.KeyCode

		' When yfc is true for a Windows key that is not the key code itself, the flag &H80000 is
		' added to the combination.
		If FileServices.yfc(Keys.LWin) AndAlso (hotkey And Keys.LWin) <> Keys.LWin _
					OrElse FileServices.yfc(Keys.RWin) AndAlso (hotkey And Keys.RWin) <> Keys.RWin Then

			hotkey = hotkey Or CType(&H80000, Keys)
		End If
		If e.Control Then hotkey = hotkey Or Keys.Control
		If e.Alt Then hotkey = hotkey Or Keys.Alt
		If e.Shift Then hotkey = hotkey Or Keys.Shift

		' Keys listed in afxr are refused: the box is emptied and the error icon shows the key
		' name. Because the text is empty, UpdateAddRemoveButtonVisibility disables both buttons
		' even though enableButtonHotkeysReset is set below.
		If Array.IndexOf(KeyBindings.afxr, hotkey) <> -1 Then
			'hotkey is reserved and cannot be assigned
			Me.textBoxKeys.Text = ""
			Me.textBoxKeys.Tag = Keys.None
			Me.component1.SetError(Me.textBoxKeys, String.Format(Localiser.GetText("Sys.msg.iarkacbu", "'{0}' is a reserved key and cannot be used"), KeyBinding.KeyText(hotkey)))
		Else
			Me.textBoxKeys.Tag = hotkey
			Me.textBoxKeys.Text = KeyBinding.KeyText(hotkey)

			Dim hotkeyForCurrentAction As KeyBinding = KeyBindings.afyz(Me.GetSelectedHotkeyCommand())
			' Pressing the selected action's own key again is not a conflict. Otherwise afyy names
			' the action currently using the key, with None meaning the key is free.
			If hotkeyForCurrentAction IsNot Nothing AndAlso hotkey = hotkeyForCurrentAction.two Then
				'the current hotkey is already assigned to the current action, so everything is fine
				Me.component1.SetError(Me.textBoxKeys, "")
			Else
				Dim appCmd As ApplicationCommand = KeyBindings.afyy(hotkey)
				If appCmd = ApplicationCommand.None Then
					Me.component1.SetError(Me.textBoxKeys, "")
				Else
					Me.component1.SetError(Me.textBoxKeys, String.Format(Localiser.GetText("Sys.msg.Tkicuf", "This key is currently used for '{0}'"), CommandItem.GetLabel(appCmd)))
				End If
			End If
		End If

		' Marking the event handled and suppressed stops the text box from inserting the
		' character, so only the hotkey text set above remains.
		e.Handled = True
		e.SuppressKeyPress = True

		Me.enableButtonHotkeysReset = True
		Me.UpdateAddRemoveButtonVisibility()
	End Sub

	Private Sub HandleHotkeyControlKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
		' A lone modifier label is cleared, so releasing Ctrl, Alt, Shift or the Windows key
		' without a main key leaves the box empty and both buttons disabled.
		If Me.textBoxKeys.Text = "Ctrl" OrElse Me.textBoxKeys.Text = "Alt" OrElse Me.textBoxKeys.Text = "Shift" OrElse Me.textBoxKeys.Text = "WinKey" Then Me.textBoxKeys.Text = ""
		Me.UpdateAddRemoveButtonVisibility()
	End Sub

	Private Sub HandleCheckBoxHotkeysGlobalClick(ByVal sender As Object, ByVal e As EventArgs)
		' Without a Tag there is nothing to make global, so checking the box is undone with a
		' prompt; unchecking is allowed.
		If Me.textBoxKeys.Tag Is Nothing Then
			'no hotkey set. prompt user to define hotkey first...
			If Me.checkBoxHotkeysGlobal.Checked Then
				Me.checkBoxHotkeysGlobal.Checked = False
				MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.Yntsaaf", "You need to select an action first."))
				Return
			End If
		Else
			Me.enableButtonHotkeysReset = True
			Me.UpdateAddRemoveButtonVisibility()
		End If
	End Sub

	Private Function GetSelectedHotkeyCommand() As ApplicationCommand
		' Translates the selected grid row through actionsVisible into its command. No selection
		' gives ApplicationCommand.None.
		If Me.listKeys.aohb = -1 Then Return ApplicationCommand.None
		Return hotkeyActions(actionsVisible(Me.listKeys.aohb)).Command
	End Function

	''' <summary>
	''' Assigns the captured key to the selected action. If the key differs from the action's
	''' current one and afyy reports another action using it, the user must confirm; answering No
	''' leaves everything unchanged.
	''' </summary>
	Private Sub HandleButtonHotkeysAssignClick(ByVal sender As Object, ByVal e As EventArgs)
		Dim hotkey As Keys = DirectCast(Me.textBoxKeys.Tag, Keys)
		Dim appCommand As ApplicationCommand = Me.GetSelectedHotkeyCommand()

		'check if requested hotkey is already used for another action
		Dim hotkeyForCurrentAction As KeyBinding = KeyBindings.afyz(appCommand)
		If hotkeyForCurrentAction Is Nothing OrElse hotkey <> hotkeyForCurrentAction.two Then
			Dim useApplicationCommand As ApplicationCommand = KeyBindings.afyy(hotkey)
			If useApplicationCommand <> ApplicationCommand.None Then
				If MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation, String.Format(Localiser.GetText("Sys.msg.iuf-dywt", "{0} is used for '{1}' - do you want to reassign it to '{2}'?"), Me.textBoxKeys.Text, CommandItem.GetLabel(useApplicationCommand), Me.labelHotkeysAssign.Text), MessageBoxButtons.YesNo, DialogResult.Yes) = DialogResult.No Then Exit Sub
			End If
		End If
		' afzf is called with a key both times: first with the action's current key, then with the
		' new key, clearing whichever action held it. Only then does afze bind the new key here
		' with the Global flag.
		If hotkeyForCurrentAction IsNot Nothing Then KeyBindings.afzf(hotkeyForCurrentAction.two)

		'remove potential old hotkey
		KeyBindings.afzf(hotkey)

		'save new one
		KeyBindings.afze(hotkey, Me.checkBoxHotkeysGlobal.Checked, appCommand)

		' Refilters with the current scroll position and selection, so the grid shows the new key
		' and Global text without moving.
		Me.ApplyFilter(Me.listKeys.aoha, Me.listKeys.aohb)
	End Sub

	''' <summary>
	''' Performs the same steps as the Delete button's lambda in the constructor.
	''' </summary>
	Private Sub HandleButtonHotkeysRemoveClick(ByVal sender As Object, ByVal e As EventArgs)
		If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Sys.msg.Dtsh", "Delete the selected hotkey?"), MessageBoxButtons.YesNo, DialogResult.Yes) = DialogResult.Yes Then
			Dim binding As KeyBinding = KeyBindings.afyz(Me.GetSelectedHotkeyCommand())
			If binding IsNot Nothing Then KeyBindings.afzf(binding.two)
			Me.listKeys.qtu().qyb(1).qxv("")
			Me.listKeys.qtu().qyb(2).qxv("")
			Me.textBoxKeys.Text = ""
			Me.textBoxKeys.Tag = Keys.None
			Me.checkBoxHotkeysGlobal.Checked = False
			Me.ResetError()
			Me.listKeys.qvh()
		End If
	End Sub

	Private Sub ResetError()
		Me.enableButtonHotkeysReset = False
		Me.component1.SetError(Me.textBoxKeys, "")
		Me.UpdateAddRemoveButtonVisibility()
	End Sub

	''' <summary>
	''' Both buttons need text in the box. Delete is then always enabled, and Assign only after a
	''' new key or a Global click has set enableButtonHotkeysReset.
	''' </summary>
	Private Sub UpdateAddRemoveButtonVisibility()
		If Me.textBoxKeys.Text.Length = 0 Then
			Me.buttonHotkeysAssign.EnabledFlag = False
			Me.buttonHotkeysDelete.EnabledFlag = False
		Else
			Me.buttonHotkeysAssign.EnabledFlag = Me.enableButtonHotkeysReset
			Me.buttonHotkeysDelete.EnabledFlag = True
		End If
	End Sub
#End Region

End Class
