' Provides a themed base user control that paints itself with the preferred skin colours and
' tracks whether any hooked child input has changed, plus a dialog that edits tag field labels,
' alignment and value types. The base control's theme is applied once through ApplyTheme, and
' layout changes reach OnResized only after that. Child value changes flow through
' HookChangeHandlers into SetDirty, which also swaps the owning form's cancel button text. On
' closing, ConfirmValueResult asks the user and calls confirmSaveValues. The dialog overrides that
' call to validate labels and write its settings.
Imports MusicBee.Media
Imports System.ComponentModel

''' <summary>
''' Themed user control that applies the skin colours and tracks value changes of its child controls
''' </summary>
Friend Class ThemedUserControl
	Inherits UserControl

#Region "Properties"
	''' <summary>
	''' Colour set read by ApplyTheme and RefreshTheme; the constructor takes it from the preferred
	''' skin theme, and it can be replaced before theming.
	''' </summary>
	Public Theming As ColorSchemeSet
	''' <summary>
	''' Set by the first ApplyTheme call; it keeps later calls from reapplying and holds OnResized
	''' back until theming has happened.
	''' </summary>
	Protected _isThemeApplied As Boolean
	''' <summary>
	''' Size seen at the last layout pass, so OnLayout can tell a real resize from any other layout.
	''' </summary>
	Protected _lastSize As Size
#End Region

#Region "Constructors and Initialisation"
	Public Sub New()
		Theming = BarImageRenderer.SkinColors.PreferredTheme

		' User painting of the whole control plus container behaviour, so the skin colours and
		' border drawing in WndProc replace the default look.
		MyBase.SetStyle(ControlStyles.ContainerControl Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
		MyBase.TabStop = False
		MyBase.TabIndex = 0
	End Sub

	Public Sub New(ByVal initialSize As Size)
		Me.New()
		MyBase.Size = initialSize
	End Sub
#End Region

#Region "Public Events"
	Public Event Close As CloseRequestHandler
	Public Event DialogComplete As DialogResultHandler

	Public Delegate Sub CloseRequestHandler(ByVal e As CancelEventArgs)
	Public Delegate Sub DialogResultHandler(ByVal result As DialogResult)

	Public Sub AddCloseHandler(ByVal handler As CloseRequestHandler)
		AddHandler Close, handler
	End Sub

	Public Sub RemoveCloseHandler(ByVal handler As CloseRequestHandler)
		RemoveHandler Close, handler
	End Sub

	Public Sub AddResultHandler(ByVal handler As DialogResultHandler)
		AddHandler DialogComplete, handler
	End Sub

	Public Sub RemoveResultHandler(ByVal handler As DialogResultHandler)
		RemoveHandler DialogComplete, handler
	End Sub
#End Region

#Region "Public Methods"
	Public Overridable Sub ApplyTheme()
		If _isThemeApplied Then
			Return
		Else
			_isThemeApplied = True
			MyBase.BackColor = Theming.Normal.Back
			MyBase.ForeColor = Theming.Normal.Fore
			TooltipControl.MarkSuppressedTree(Me)
		End If
	End Sub

	Public Overridable Sub InitialiseLayout()
	End Sub

	Public Sub ResizeAndTheme()
		' The size is scaled for the display before the colours are refreshed, so child scaling in
		' RefreshTheme works against the final size.
		Size = DisplayScale.ScaleExtent(Size)
		RefreshTheme()
	End Sub

	Public Sub RefreshTheme()
		MyBase.BackColor = Theming.Normal.Back
		MyBase.ForeColor = Theming.Normal.Fore
		' Colours are reset on every call, while ApplyTheme's one-time work runs only while the
		' flag is still false.
		ScrollHost.ScaleControls(Controls)

		If Not _isThemeApplied Then
			ApplyTheme()
		End If
	End Sub
#End Region

#Region "Public Properties"
	<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
	Public Overrides Property BackColor() As Color
		Get
			Return MyBase.BackColor
		End Get
		Set(value As Color)
			MyBase.BackColor = value
		End Set
	End Property

	<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
	Public Overrides Property ForeColor() As Color
		Get
			Return MyBase.ForeColor
		End Get
		Set(value As Color)
			MyBase.ForeColor = value
		End Set
	End Property

	<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
	Public Property HasBorder() As Boolean
		Get
			' Only FixedSingle counts as a border; any other style, such as Fixed3D, reads as
			' False.
			Return MyBase.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		End Get
		Set(value As Boolean)
			' Setting True gives FixedSingle and False gives None; IIf returns Object, so the
			' result is cast back to BorderStyle.
			MyBase.BorderStyle = CType(IIf(value, System.Windows.Forms.BorderStyle.FixedSingle, System.Windows.Forms.BorderStyle.None), System.Windows.Forms.BorderStyle)
		End Set
	End Property
#End Region

#Region "Internal Methods/Properties"
	Public Function GetControlsArray() As Control()
		' Sized Count - 1, so an empty collection gives a zero-length array; the array is a
		' snapshot that later additions don't change.
		Dim result(Me.Controls.Count - 1) As Control
		Me.Controls.CopyTo(result, 0)
		Return result
	End Function

	Protected Sub RaiseDialogResult(ByVal result As DialogResult)
		RaiseEvent DialogComplete(result)
	End Sub
#End Region

#Region "Protected Methods"
	Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
		MyBase.OnLayout(levent)
		' _lastSize is updated even before theming. A resize that happens then is recorded and
		' never reported later through OnResized.
		If Size <> _lastSize Then
			If _isThemeApplied Then
				OnResized()
			End If
			_lastSize = Size
		End If
	End Sub

	Protected Overridable Sub OnResized()

	End Sub

	Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
		' Open drop-downs are closed and focus is taken before base handling, so a click on empty
		' space dismisses pop-ups.
		ComboBoxControl.CloseDropDowns()
		Focus()
		MyBase.OnMouseDown(e)
	End Sub

	Private mAllowTooltip As Boolean
	Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
		' Once message &HF has passed through, mAllowTooltip stays True for the life of the
		' control.
		If m.Msg = &HF Then
			mAllowTooltip = True
		End If
		MyBase.WndProc(m)
		' The border is drawn after the base handler for message &H85, so the skin-coloured border
		' is painted over the default one. It only happens when HasBorder is True.
		If m.Msg = &H85 AndAlso HasBorder Then
			FileServices.PaintBorderWithSkinColor(m, Me, Not mAllowTooltip)
		End If
	End Sub
#End Region

#Region "ISettingsHost Members"
	Public Overridable Function HasChanges() As Boolean
		Return mValueChanged
	End Function

	Private mValueChanged As Boolean
	Public Overridable Sub SetDirty(ByVal value As Boolean)
		' Before the handle exists the call is ignored completely, so the flag keeps its old
		' value.
		If Me.IsHandleCreated Then
			mValueChanged = value
			Dim parentForm As Form = Me.FindForm()
			If parentForm IsNot Nothing Then
				Dim cancelButton As MessageButton = TryCast(parentForm.CancelButton, MessageButton)
				If cancelButton IsNot Nothing Then
					If mValueChanged Then
						' The text is switched only when it currently equals the other localised
						' string, so a cancel button with any other text is left alone. For
						' example, the first change turns Close into Cancel, and SetDirty(False)
						' turns it back.
						If cancelButton.Text = Localiser.CloseButtonText Then
							cancelButton.Text = Localiser.CancelButtonText
						End If
					ElseIf cancelButton.Text = Localiser.CancelButtonText Then
						cancelButton.Text = Localiser.CloseButtonText
					End If
				End If
			End If
		End If
	End Sub

	Public Sub HookChangeHandlers()
		HookChangeHandlers(Controls)
	End Sub

	''' <summary>
	''' Within one branch chain only the first matching type is hooked. The method descends only
	''' into ScrollHost containers. Each call adds new handlers, so calling it twice makes every
	''' change call SetDirty twice, which has no extra effect.
	''' </summary>
	Private Sub HookChangeHandlers(ByVal collection As Control.ControlCollection)
		For Each ctl As Control In collection
			If TypeOf ctl Is ComboBoxControl Then
				DirectCast(ctl, ComboBoxControl).AddSelectionChanged(New EventHandler(AddressOf ControlValueChanged))
			ElseIf TypeOf ctl Is TextBoxControl Then
				DirectCast(ctl, TextBoxControl).AddValueChanged(New TextBoxControl.CellEditHandler(AddressOf ControlValueChanged))
			ElseIf TypeOf ctl Is CheckBoxControl2 Then
				DirectCast(ctl, CheckBoxControl2).AddCheckedChanged(New EventHandler(AddressOf ControlValueChanged))
			ElseIf TypeOf ctl Is CheckBoxControl Then
				DirectCast(ctl, CheckBoxControl).AddCheckedChanged(New EventHandler(AddressOf ControlValueChanged))
			ElseIf TypeOf ctl Is ScrollHost Then
				HookChangeHandlers(ctl.Controls)
			End If
		Next
	End Sub

	Private Sub ControlValueChanged(ByVal sender As Object, ByVal e As EventArgs)
		SetDirty(True)
	End Sub

	''' <summary>
	''' With no changes it returns None without prompting. Otherwise the preferred button follows
	''' the caller's intent: Cancel or No makes No the default, and anything else makes Yes the
	''' default. If the user picks Yes but saving is refused, Cancel is returned instead.
	''' </summary>
	Public Overridable Function ConfirmValueResult(ByVal result As DialogResult) As DialogResult
		If Me.HasChanges() Then
			' ask the user to confirm & save the changes
			Dim defaultResult As DialogResult
			Select Case result
				Case Windows.Forms.DialogResult.Cancel, Windows.Forms.DialogResult.No
					defaultResult = Windows.Forms.DialogResult.No
				Case Else
					defaultResult = Windows.Forms.DialogResult.Yes
			End Select

			Dim r As DialogResult = MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("AP.msg.Oomvhba-dy", "One or more values have been amended - do you want to save the changes?"), MessageBoxButtons.YesNoCancel, defaultResult)
			If r = Windows.Forms.DialogResult.Yes Then
				' confirm that we will save the values if possible
				If Me.confirmSaveValues() = False Then
					r = Windows.Forms.DialogResult.Cancel
				End If
			End If
			Return r
		Else
			Return Windows.Forms.DialogResult.None
		End If
	End Function

	''' <summary>
	'''   Confirm saving values if possible
	''' </summary>
	''' <returns>False if user cancel the event</returns>
	Public Overridable Function confirmSaveValues() As Boolean
		' Any Close handler that sets Cancel makes the save fail. With no handlers attached it
		' returns True.
		Dim args As New CancelEventArgs()
		RaiseEvent Close(args)
		Return Not args.Cancel
	End Function
#End Region
End Class

''' <summary>
''' Carries the files being edited, the tag fields and an optional source object from the sender to
''' the handlers. Only Context is fixed after construction.
''' </summary>
Friend NotInheritable Class TagEditEventArgs
	Inherits EventArgs

	Public Tags As List(Of MediaFile)
	Public Fields As TagValue2()
	Public ReadOnly Context As Object

	Public Sub New(ByVal tagFiles As List(Of MediaFile), ByVal tagFields As TagValue2(), ByVal sourceContext As Object)
		Tags = tagFiles
		Fields = tagFields
		Context = sourceContext
	End Sub
End Class

Friend NotInheritable Class TagFieldsDialog
	Inherits DialogFormBase

#Region "Properties"
	''' <summary>
	''' Holds four entries per field in order: the tag box, whose Tag is the TagCode and whose Text
	''' is the default name, then the label box, the alignment combo and the value-type combo.
	''' </summary>
	Private ReadOnly fieldControls As List(Of TooltipControl)
	Private ReadOnly columnDefinitions As List(Of ColumnDefinition)
	Private ReadOnly ctrlContainer As ScrollHost
	Private ReadOnly titleLabel As TextLabel
	Private ReadOnly fieldHeaderLabel As TextLabel
	Private ReadOnly nameHeaderLabel As TextLabel
	Private ReadOnly alignHeaderLabel As TextLabel
	Private ReadOnly typeHeaderLabel As TextLabel
	Private ReadOnly separator As StaticStateControl
	Private ReadOnly trackNoFormatBox As TextBoxControl
	Private ReadOnly separatorBox As TextBoxControl
	Private ReadOnly discNoFormatBox As TextBoxControl
	Private ReadOnly numberingLabel As TextLabel
	Private ReadOnly replaceBitRateCheckBox As CheckBoxControl2
	Private ReadOnly okButton As MessageButton
	Private ReadOnly cancelDialogButton As MessageButton
#End Region

#Region "Internal Methods"
	Protected Overrides Sub OnShown(e As EventArgs)
		' Index 1 is the label box of the first field row, so the dialog opens ready to edit that
		' label.
		fieldControls(1).FocusControl()
	End Sub
#End Region

#Region "Event Handlers"
	Private Sub FieldNameValidating(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
		Dim box As TextBoxControl = DirectCast(sender, TextBoxControl)
		Dim code As TagCode = DirectCast(box.Tag, TagCode)
		' The pending edit is committed first, so the availability check sees the text just typed.
		' A rejected name only shows an error and refocuses the box; the edit is not undone.
		box.CommitEdit()
		If Not TagCache.IsNameAvailable(box.Text, code) Then
			MessageDialog.ShowError(Localiser.GetText("cTag.msg.Ttniakctai", "That tag name is a known tag already implemented in MusicBee - choose another name"))
			box.FocusControl()
		End If
	End Sub

	Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		' DialogResult is set only on a successful save, so a failed validation leaves the dialog
		' open.
		If Me.confirmSaveValues() Then
			DialogResult = System.Windows.Forms.DialogResult.OK
		End If
	End Sub
#End Region

	Protected Overrides Function confirmSaveValues() As Boolean
		Dim labels As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		' Steps through the rows four controls at a time, assuming the container holds the same
		' number of controls as fieldControls. An empty label falls back to the default name, and
		' labels are compared case-insensitively, so "Mood" and "mood" are rejected as duplicates
		' before anything is written.
		For i As Integer = 0 To ctrlContainer.Controls.Count - 1 Step 4
			Dim lbl As String = Me.fieldControls(i + 1).Text
			If lbl.Length = 0 Then
				lbl = Me.fieldControls(i).Text
			End If
			If labels.Contains(lbl) Then
				MessageDialog.ShowError(String.Format(Localiser.GetText("tField.msg.Labmuunu", "'{0}' is assigned to multiple fields - each field must have a unique label"), lbl))
				Return False
			End If
			labels.Add(lbl)
		Next i
		Dim definitions As List(Of ColumnDefinition) = New List(Of ColumnDefinition)()
		For i As Integer = 0 To ctrlContainer.Controls.Count - 1 Step 4
			Dim code As TagCode = CType(Me.fieldControls(i).Tag, TagCode)
			Dim str As String = Me.fieldControls(i + 1).Text
			Dim itemIndex As Integer = DirectCast(Me.fieldControls(i + 2), ComboBoxControl).SelectedIndex
			Dim alignment As System.Windows.Forms.HorizontalAlignment
			' Index 1 gives Center and 2 gives Right; any other index, including -1 when nothing
			' is selected, gives Left.
			Select Case itemIndex
				Case 1
					alignment = HorizontalAlignment.Center
				Case 2
					alignment = HorizontalAlignment.Right
				Case Else
					alignment = HorizontalAlignment.Left
			End Select
			Select Case code
				' This list is exactly the union of the virtual and custom code ranges tested
				' below, so each code here takes one of the two renaming branches.
				Case 46, 47, 48, 49, 50, 96, 97, 98, 99, 128, 129, 130, 131, 132, 133, 134, 213, 214, 215, 216, 109, 110, 111, 112, 113, 122, 123, 124, 125, 135, 136, 137, 138, 139, 140, 141, 149, 150, 151, 152, 153, 154, 155, 156, 157, 185, 186, 187, 188, 189, 190, 191, 194, 195, 196, 197, 198, 199, 200, 201, 202, 203, 204, 205, 206, 207, 208, 209, 210, 211
					Dim kind As MusicBee.DataType
					Select Case DirectCast(Me.fieldControls(i + 3), ComboBoxControl).SelectedIndex
						Case 1
							kind = MusicBee.DataType.Enum
							Exit Select
						Case 2
							kind = MusicBee.DataType.Date
							Exit Select
						Case 3
							kind = MusicBee.DataType.Number
							Exit Select
						Case 4
							kind = MusicBee.DataType.Rating
							Exit Select
						Case 5
							kind = MusicBee.DataType.Url
							Exit Select
						Case Else
							kind = MusicBee.DataType.String
							Exit Select
					End Select
					' Left alignment has the value 0, so a definition is stored only when the
					' alignment or the value type differs from Left and String.
					If CInt(alignment) <> 0 OrElse kind <> MusicBee.DataType.String Then
						definitions.Add(New ColumnDefinition() With { _
							.Code = code,
							.Alignment = alignment,
							.Label = str,
							.ValueKind = kind
						})
					End If
					Dim tagCode2 As TagCode = code
					If tagCode2 >= 109 AndAlso tagCode2 <= 113 OrElse tagCode2 >= 122 AndAlso tagCode2 <= 125 OrElse tagCode2 >= 135 AndAlso tagCode2 <= 141 OrElse tagCode2 >= 149 AndAlso tagCode2 <= 157 OrElse tagCode2 >= 185 AndAlso tagCode2 <= 191 OrElse tagCode2 >= 194 AndAlso tagCode2 <= 211 Then
						' The new label is stored both in the write settings and in the cache
						' under the virtual index derived from the code.
						Dim num As Integer = TagReader.MediaCatalog.TagRegistry.GetVirtualIndex(code)
						TagSettings.TagWriteSettings.SetVirtualTagId(num, str)
						TagCache.RenameField(num, str)
					ElseIf tagCode2 >= 46 AndAlso tagCode2 <= 50 OrElse tagCode2 >= 96 AndAlso tagCode2 <= 99 OrElse tagCode2 >= 128 AndAlso tagCode2 <= 134 OrElse tagCode2 >= 213 AndAlso tagCode2 <= 216 Then
						Dim customIndex As Integer = TagReader.MediaCatalog.CustomTags.GetCustomIndex(code)
						TagSettings.TagWriteSettings.CustomNames(customIndex) = str
						TagCache.RenameTag(customIndex, str)
					End If
				Case Else
					' For the remaining built-in fields an override is kept only when the label
					' differs ordinally from the default name, or the alignment differs from the
					' cache's default. An unchanged row adds nothing.
					If String.Compare(str, Me.fieldControls(i).Text, StringComparison.Ordinal) <> 0 OrElse alignment <> TagCache.GetDefaultAlignment(code) Then
						definitions.Add(New ColumnDefinition() With { _
							.Code = code,
							.Alignment = alignment,
							.Label = str
						})
					End If
			End Select
		Next i
		' The whole override list is replaced, so any field no longer customised drops back to its
		' defaults.
		TagSettings.TagWriteSettings.FieldOverrides = definitions.ToArray()
		TagSettings.TagWriteSettings.ReplaceBitRateWithQuality = Me.replaceBitRateCheckBox.Checked
		TagCache.ApplyCustomTags()
		' Empty formats are replaced with "0" and "00" in the boxes themselves before saving, so
		' the dialog shows the values that were stored.
		If Me.discNoFormatBox.Text.Length = 0 Then
			Me.discNoFormatBox.Text = "0"
		End If
		If Me.trackNoFormatBox.Text.Length = 0 Then
			Me.trackNoFormatBox.Text = "00"
		End If
		TagSettings.TagWriteSettings.DiscNoFormat = Me.discNoFormatBox.Text
		TagSettings.TagWriteSettings.DiscAndTrackSeparator = Me.separatorBox.Text
		TagSettings.TagWriteSettings.TrackNoFormat = Me.trackNoFormatBox.Text
		' The changed flag is cleared after everything is saved, so a later close doesn't prompt
		' again for these changes.
		_presenter.SetDirty(False)
		Return True
	End Function

	Private Sub CancelDialogButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
		' Closes without calling confirmSaveValues, so nothing edited in the dialog is written.
		DialogResult = DialogResult.Cancel
	End Sub
End Class
