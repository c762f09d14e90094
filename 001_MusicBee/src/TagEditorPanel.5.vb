' Builds and runs the second tag tab of the editor panel. It has ten fixed fields (original
' artist, album and year, quality, tempo, bpm, mood, occasion, keywords, language) and sixteen
' configurable custom-tag rows. InitialiseTags2Tab creates and configures the controls but only
' stages them in arrays. ActivateTags2Tab later adds them to the tab once, and DisposeTags2Tab
' disposes them only if that never happened. ResetTags2Tab clears the controls and LoadTags2Tab
' fills them from workingFile. User edits flow back through Leave and SelectedIndexChanged
' handlers into UpdateField, keyed by the TagCode stored in each control's Tag.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Media.File.Tagging
Imports System.Threading

Partial Friend NotInheritable Class TagEditorPanel
	Inherits DesignerPanel

	''' <summary>
	''' Enabled state that ResetTags2Tab reapplies to every field after clearing it.
	''' </summary>
	Private isEnabled As Boolean

	''' <summary>
	''' Indexed by custom-tag position 0 to 15, the same as customFields, so row i of both arrays
	''' belongs to the same custom tag.
	''' </summary>
	Private ReadOnly customLabels As CheckBox()

	''' <summary>
	''' Each field's Tag holds its custom TagCode, which the shared Enter, Leave and TabKeyPressed
	''' handlers read to know which tag they serve.
	''' </summary>
	Private ReadOnly customFields As TextBox()
	Private ReadOnly tags2Tab As TabPage

	''' <summary>
	''' Holds the staged controls until ActivateTags2Tab adds them to the tab and sets this to
	''' Nothing. The Nothing check makes activation happen once, and it tells DisposeTags2Tab
	''' whether the controls were ever handed to the tab.
	''' </summary>
	Private tags2TabControls As Win32Control()
	''' <summary>
	''' Custom rows meant for customTagsPanel; an empty array when the panel is not used, because
	''' the custom rows then go into tags2TabControls.
	''' </summary>
	Private tags2TabCustomControls As Win32Control()
	''' <summary>
	''' Created only when docked as ContentPane and Nothing otherwise, so every use first checks the
	''' dock or tests for Nothing.
	''' </summary>
	Private customTagsPanel As Panel

	Private ReadOnly qualityLabel As CheckBox

	Private ReadOnly qualityField As ComboBox

	Private ReadOnly languageField As TextBox

	Private ReadOnly originalAlbumLabel As CheckBox

	Private ReadOnly originalAlbumField As TextBox

	Private ReadOnly originalArtistLabel As CheckBox

	Private ReadOnly originalArtistField As TextBox

	Private ReadOnly originalYearLabel As CheckBox

	Private ReadOnly originalYearField As TextBox

	Private ReadOnly beatsPerMinLabel As CheckBox

	Private ReadOnly beatsPerMinField As TextBox

	Private ReadOnly tempoLabel As CheckBox

	Private ReadOnly tempoField As ComboBox

	Private ReadOnly moodLabel As CheckBox

	Private ReadOnly moodField As ComboBox
	Private ReadOnly occasionField As ComboBox
	Private ReadOnly occasionLabel As CheckBox
	Private ReadOnly tagListLabel As CheckBox

	Private ReadOnly tagListField As TextBox

	Private ReadOnly languageLabel As CheckBox

	Private Sub InitialiseTags2Tab()
		' The tab height subtracts the font height plus 12 from the panel height, which leaves
		' room for the tab header row.
		Me.tags2Tab.Bounds = New Rectangle(4, 23, 562, Me.Height - Display.DefaultFontHeight - 12)
		Me.tags2Tab.Text = Localisation.GetTranslation("Tag.ctl.Ta(2", "Tags (2)")

		Me.originalArtistLabel.Text = Localisation.GetTranslation("Tag.ctl.origartist", "original artist:")
		' Each label and its field carry the same TagCode in Tag. The reset and load loops uncheck
		' only CheckBoxes whose Tag is set, and the handlers map a control back to its tag through
		' Tag.
		Me.originalArtistLabel.Tag = TagCode.OriginalArtist
		Me.originalArtistField.AutoCompleteMode = AutoCompleteMode.Suggest
		Me.originalArtistField.Tag = TagCode.OriginalArtist
		Me.originalArtistField.TabIndex = 0

		Me.originalAlbumLabel.Text = Localisation.GetTranslation("Tag.ctl.origalb", "original album:")
		Me.originalAlbumLabel.Tag = TagCode.OriginalAlbum
		Me.originalAlbumField.Tag = TagCode.OriginalAlbum
		Me.originalAlbumField.AutoCompleteMode = AutoCompleteMode.Suggest
		Me.originalAlbumField.TabIndex = 1

		Me.originalYearLabel.Text = Localisation.GetTranslation("Tag.ctl.origyear", "original year:")
		Me.originalYearLabel.Tag = TagCode.OriginalYear
		Me.originalYearField.Tag = TagCode.OriginalYear
		Me.originalYearField.TabIndex = 2


		Me.qualityLabel.Tag = TagCode.Quality
		Me.qualityLabel.Text = Localisation.GetTranslation("Tag.ctl.quality:", "quality:")
		Me.qualityField.DropDownStyle = ComboBoxStyle.DropDown
		Me.qualityField.Tag = TagCode.Quality
		Me.qualityField.TabIndex = 3

		Me.tempoLabel.Tag = TagCode.Tempo
		Me.tempoLabel.Text = Localisation.GetTranslation("Tag.ctl.tempo:", "tempo:")
		Me.tempoField.AutoCompleteMode = AutoCompleteMode.Append
		Me.tempoField.DropDownStyle = ComboBoxStyle.DropDown
		Me.tempoField.Tag = TagCode.Tempo
		Me.tempoField.TabIndex = 4

		Me.beatsPerMinLabel.Tag = TagCode.BeatsPerMin
		Me.beatsPerMinLabel.Text = Localisation.GetTranslation("Tag.ctl.bpm:", "bpm:")
		Me.beatsPerMinField.Tag = TagCode.BeatsPerMin
		Me.beatsPerMinField.TabIndex = 5

		Me.moodLabel.Tag = TagCode.Mood
		Me.moodLabel.Text = Localisation.GetTranslation("Tag.ctl.mood:", "mood:")
		' Mood and occasion use checkbox drop-downs with multi-value autocomplete, so the user can
		' tick or type several values into one field.
		Me.moodField.CheckBoxes = True
		Me.moodField.AutoCompleteMultiValue = True
		Me.moodField.AutoCompleteMode = AutoCompleteMode.Append
		Me.moodField.MaxDropDownItems = 16
		Me.moodField.Tag = TagCode.Mood
		Me.moodField.TabIndex = 6

		Me.occasionLabel.Tag = TagCode.Occasion
		Me.occasionLabel.Text = Localisation.GetTranslation("Tag.ctl.occasion:", "occasion:")
		Me.occasionField.CheckBoxes = True
		Me.occasionField.AutoCompleteMultiValue = True
		Me.occasionField.AutoCompleteMode = AutoCompleteMode.Append
		Me.occasionField.MaxDropDownItems = 16
		Me.occasionField.Tag = TagCode.Occasion
		Me.occasionField.TabIndex = 7

		Me.tagListLabel.Tag = TagCode.Keywords
		Me.tagListLabel.Text = Localisation.GetTranslation("Tag.ctl.keywords:", "keywords:")

		' The right padding reserves a DPI-scaled 22 px for the selector button enabled near the
		' end of this method, so text does not run under it.
		Me.tagListField.Padding = New Padding(2, 2, Display.DpiScaledPx(22), 2)

		Me.tagListField.Tag = TagCode.Keywords
		Me.tagListField.TabIndex = 8

		Me.languageLabel.Text = Localisation.GetTranslation("Tag.ctl.language", "language:")
		Me.languageLabel.Tag = TagCode.Language

		Me.languageField.AutoCompleteMode = AutoCompleteMode.Suggest
		Me.languageField.Tag = TagCode.Language
		Me.languageField.TabIndex = 9

		' In the ContentPane dock the custom rows scroll inside their own panel. One wheel step is
		' one row (TextBox height + 2), and AutoScrollHeight covers all 16 rows.
		If Me.dock = WindowDock.ContentPane Then
			Me.customTagsPanel = New Panel With {
				.ShowBorders = False,
				.ScrollBars = ScrollBars.Vertical,
				.AutoHideScrollBars = False,
				.ScrollMouseWheelIncrement = TextBox.DefaultHeight + 2,
				.TabStop = False,
				.TabIndex = 20
			}

			Me.tags2Tab.Controls.Add(Me.customTagsPanel)
			Me.customTagsPanel.Initialise()
			Me.customTagsPanel.AutoScrollHeight = 16 * (TextBox.DefaultHeight + 2)
		End If

		Dim tabControls As New List(Of Win32Control)
		Dim customTabControls As New List(Of Win32Control)
		' Builds the 16 custom rows. TabIndex 20 + i places them after the fixed fields, which use
		' 0 to 9.
		For i As Integer = 0 To 15
			Dim customTagCode = CustomTags.GetTagCode(i)

			Dim customLabel = New CheckBox(False) With {
				.Tag = customTagCode
			}

			Me.customLabels(i) = customLabel

			Dim customField = New TextBox With {
				.AutoCompleteMode = AutoCompleteMode.Suggest,
				.AutoCompleteMultiValue = True,
				.Padding = New Padding(2, 2, Display.DpiScaledPx(22), 2),
				.TabIndex = 20 + i,
				.Tag = customTagCode
			}
			Me.errorProvider.SetIconAlignment(customField, ErrorIconAlignment.MiddleLeft)
			AddHandler customField.Enter, AddressOf customField_Enter
			AddHandler customField.TabKeyPressed, AddressOf customField_TabKeyPressed
			AddHandler customField.Leave, AddressOf customField_Leave
			' The selector button opens the tag splitter through customButton_Click. It gets its
			' own copy of the TagCode because that handler receives the button as sender, not the
			' text box.
			customField.EnableSelectorButton(AddressOf customButton_Click)
			customField.Selector.Tag = customTagCode

			Me.customFields(i) = customField

			' Outside the ContentPane dock the custom rows sit directly on the tab with the fixed
			' fields; inside it they are staged for customTagsPanel.
			If Me.dock <> WindowDock.ContentPane Then
				tabControls.AddRange(New Win32Control() {customField, customLabel})
			Else
				customTabControls.AddRange(New Win32Control() {customField, customLabel})
			End If
		Next

		Me.tempoField.BeginUpdate()
		Me.tempoField.AddItems(ReferenceData.List(TagCode.Tempo))
		Me.tempoField.EndUpdate()

		Me.qualityField.BeginUpdate()
		' The empty first item lets the user pick "no quality" from the list.
		Me.qualityField.AddItem("")
		Me.qualityField.AddItems(ReferenceData.List(TagCode.Quality))
		Me.qualityField.EndUpdate()

		Me.moodField.BeginUpdate()
		Me.moodField.AddItems(ReferenceData.List(TagCode.Mood))
		Me.moodField.EndUpdate()


		Me.occasionField.BeginUpdate()
		Me.occasionField.AddItems(ReferenceData.List(TagCode.Occasion))
		Me.occasionField.EndUpdate()

		' The controls are only collected here; nothing appears on the tab until ActivateTags2Tab
		' runs.
		tabControls.AddRange(New Win32Control() {Me.languageField, Me.languageLabel, Me.tagListField, Me.tagListLabel, Me.moodField, Me.moodLabel, Me.occasionField, Me.occasionLabel, Me.beatsPerMinField, Me.beatsPerMinLabel, Me.tempoField, Me.tempoLabel, Me.qualityField, Me.qualityLabel, Me.originalYearField, Me.originalYearLabel, Me.originalAlbumField, Me.originalAlbumLabel, Me.originalArtistField, Me.originalArtistLabel})
		Me.tags2TabControls = tabControls.ToArray()
		Me.tags2TabCustomControls = customTabControls.ToArray()

		' Gives the 16 custom labels their captions now, because the labels were created above
		' without text.
		Me.RefreshTags2ConfigurableItems()

		' Plain text fields commit on Leave only when the user changed the text. The combo boxes
		' also commit on selection change once loading is complete, and on Leave whenever the text
		' is modified.
		AddHandler Me.originalArtistField.Enter, AddressOf Me.originalArtistField_Enter
		AddHandler Me.originalArtistField.Leave, AddressOf Me.originalArtistField_Leave

		AddHandler Me.originalAlbumField.Enter, AddressOf Me.originalAlbumField_Enter
		AddHandler Me.originalAlbumField.Leave, AddressOf Me.originalAlbumField_Leave

		AddHandler Me.originalYearField.Leave, AddressOf Me.originalYearField_Leave

		AddHandler Me.qualityField.SelectedIndexChanged, AddressOf Me.qualityField_SelectedIndexChanged
		AddHandler Me.qualityField.Leave, AddressOf Me.qualityField_Leave

		AddHandler Me.tempoField.SelectedIndexChanged, AddressOf Me.tempoField_SelectedIndexChanged
		AddHandler Me.tempoField.Leave, AddressOf Me.tempoField_Leave
		AddHandler Me.beatsPerMinField.Leave, AddressOf Me.beatsPerMinField_Leave

		AddHandler Me.moodField.SelectedIndexChanged, AddressOf Me.moodField_SelectedIndexChanged
		AddHandler Me.moodField.Leave, AddressOf Me.moodField_Leave

		AddHandler Me.occasionField.SelectedIndexChanged, AddressOf Me.occasionField_SelectedIndexChanged
		AddHandler Me.occasionField.Leave, AddressOf Me.occasionField_Leave

		AddHandler Me.tagListField.Leave, AddressOf Me.tagListField_Leave
		Me.tagListField.EnableSelectorButton(AddressOf Me.getTagsButton_Click)

		AddHandler languageField.Enter, AddressOf languageField_Enter
		AddHandler Me.languageField.Leave, AddressOf Me.languageField_Leave
	End Sub

	''' <summary>
	''' Runs its body only on the first call, because it sets tags2TabControls to Nothing.
	''' </summary>
	Private Sub ActivateTags2Tab()
		If Me.tags2TabControls IsNot Nothing Then
			Me.tags2Tab.Controls.AddRange(Me.tags2TabControls)
			Me.tags2TabControls = Nothing

			' The length check keeps the code from touching customTagsPanel when no custom rows
			' were staged for it, which is the case where the panel was never created.
			If Me.tags2TabCustomControls.Length > 0 Then
				Me.customTagsPanel.Controls.AddRange(Me.tags2TabCustomControls)
				Me.tags2TabCustomControls = Nothing

			End If

			' Initialisation and field handlers are applied to the whole tab only after every
			' staged control has been added.
			Win32Control.Initialise(Me.tags2Tab)
			Me.AddFieldHandler(Me.tags2Tab)
		End If
	End Sub

	''' <summary>
	''' Does nothing after activation, since the arrays are then Nothing. When tags2TabControls is
	''' set, tags2TabCustomControls is also set, because only ActivateTags2Tab clears either of
	''' them.
	''' </summary>
	Private Sub DisposeTags2Tab()
		If Me.tags2TabControls IsNot Nothing Then
			For Each ctl As Win32Control In Me.tags2TabControls
				ctl.Dispose()
			Next

			For Each ctl As Win32Control In Me.tags2TabCustomControls
				ctl.Dispose()
			Next
		End If
	End Sub

	''' <summary>
	''' Each caption is the field's display title plus a colon, lower-cased when the localisation
	''' allows it; a title "Label A" becomes "label a:" in that case.
	''' </summary>
	Private Sub RefreshTags2ConfigurableItems()
		For i As Integer = 0 To 15
			Dim tagDetail As String = Fields.GetValue(CustomTags.GetTagCode(i)).DisplayTitle
			Me.customLabels(i).Text = If(Localisation.AllowLowerCase, tagDetail.ToLower(), tagDetail) & ":"
		Next
	End Sub

	Private Sub ResetTags2Tab()
		Me.originalArtistField.Text = ""
		Me.originalAlbumField.Text = ""
		Me.originalYearField.Text = ""

		Me.qualityField.Text = ""

		Me.tempoField.Text = ""
		Me.beatsPerMinField.Text = ""

		Me.occasionField.Text = ""
		Me.moodField.Text = ""

		Me.tagListField.Text = ""
		Me.languageField.Text = ""

		' Scrolls the custom panel back to the top before clearing so a new file always starts at
		' the first custom row; any validation error left on a custom field is cleared as well.
		Me.ResetCustomTagsScrollPosition()
		For i As Integer = 0 To 15
			Me.customFields(i).Text = ""
			Me.errorProvider.SetError(Me.customFields(i), "")
		Next

		' The enabled state is reapplied after the texts are cleared, using the stored isEnabled
		' value.
		Me.SetTags2TabEnabled(Me.isEnabled)

		' Unchecks every tagged label CheckBox, in both the tab and the custom panel. CheckBoxes
		' without a Tag are left alone.
		For Each collection As Control.ControlCollection In Me.GetTags2ControlCollection()
			For Each ctl As Control In collection
				Dim box As CheckBox = TryCast(ctl, CheckBox)
				If box Is Nothing OrElse box.Tag Is Nothing Then
					Continue For
				End If
				box.Checked = False
			Next
		Next
	End Sub

	''' <summary>
	''' Fills each fixed field from the working file by TagCode. Custom rows are read by index, and
	''' the involved-people row gets special handling.
	''' </summary>
	Private Sub LoadTags2Tab()
		Me.SetField(Me.originalArtistField, TagCode.OriginalArtist)
		Me.SetField(Me.originalAlbumField, TagCode.OriginalAlbum)
		Me.SetField(Me.originalYearField, TagCode.OriginalYear)

		Me.SetField(Me.qualityField, TagCode.Quality)

		Me.SetField(Me.tempoField, TagCode.Tempo)
		Me.SetField(Me.beatsPerMinField, TagCode.BeatsPerMin)

		Me.SetField(Me.occasionField, TagCode.Occasion)
		Me.SetField(Me.moodField, TagCode.Mood)

		Me.SetField(Me.tagListField, TagCode.Keywords)
		Me.SetField(Me.languageField, TagCode.Language)

		Me.ResetCustomTagsScrollPosition()
		For i As Integer = 0 To 15
			Dim value As String = workingFile.CustomTags(i, True)
			' The involved-people value is normalised and written back to workingFile, so the file
			' and the field show the same text.
			If i = CustomTags.InvolvedPeopleIndex Then
				value = GetNormalisedInvolvedPeopleList(value)
				Me.workingFile(CustomTags.InvolvedPeopleField) = value
			End If
			Me.SetField(Me.customFields(i), CustomTags.GetTagCode(i), value)
		Next

		' Loading a file leaves every tagged label CheckBox unchecked, the same as after a reset.
		For Each collection As Control.ControlCollection In Me.GetTags2ControlCollection()
			For Each ctl As Control In collection
				If TypeOf ctl Is CheckBox AndAlso ctl.Tag IsNot Nothing Then
					Dim box As CheckBox = CType(ctl, CheckBox)
					If box.Checked Then
						box.Checked = False
					End If
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Only the ContentPane dock has a scroll panel to reset; in other docks this does nothing.
	''' </summary>
	Private Sub ResetCustomTagsScrollPosition()
		If Me.dock = WindowDock.ContentPane AndAlso Me.customTagsPanel IsNot Nothing Then
			Me.customTagsPanel.VerticalScrollPosition = 0
		End If
	End Sub

	''' <summary>
	''' Returns the tab's own controls and, when the custom panel exists, the panel's controls as
	''' well. In the ContentPane dock the custom labels live there, not on the tab.
	''' </summary>
	Private Function GetTags2ControlCollection() As List(Of Control.ControlCollection)
		Dim collections As New List(Of Control.ControlCollection)

		collections.Add(Me.tags2Tab.Controls)
		If Me.customTagsPanel IsNot Nothing Then
			collections.Add(Me.customTagsPanel.Controls)
		End If

		Return collections
	End Function

	''' <summary>
	''' Applies the same state to all ten fixed fields and all sixteen custom fields.
	''' </summary>
	Private Sub SetTags2TabEnabled(enable As Boolean)
		Me.originalArtistField.ResetState(enable)
		Me.originalAlbumField.ResetState(enable)
		Me.originalYearField.ResetState(enable)

		Me.qualityField.ResetState(enable)
		Me.beatsPerMinField.ResetState(enable)
		Me.tempoField.ResetState(enable)

		Me.occasionField.ResetState(enable)
		Me.moodField.ResetState(enable)
		Me.tagListField.ResetState(enable)

		Me.languageField.ResetState(enable)

		For i As Integer = 0 To 15
			Me.customFields(i).ResetState(enable)
		Next
	End Sub

	''' <summary>
	''' Autocomplete values are fetched from the library on the first entry into the field and then
	''' kept for later entries.
	''' </summary>
	Private Sub originalArtistField_Enter(sender As Object, e As EventArgs)
		If Me.originalArtistField.AutoCompleteItems Is Nothing Then
			Me.originalArtistField.AutoCompleteItems = Library.GetDistinctValues(TagCode.OriginalArtist)
		End If
	End Sub

	''' <summary>
	''' Only user-made changes are written back, so text set by the program while loading does not
	''' mark the file as edited.
	''' </summary>
	Private Sub originalArtistField_Leave(sender As Object, e As TextChangedEventArgs)
		If e(TextChangeSource.User) Then
			Me.UpdateField(TagCode.OriginalArtist, Me.originalArtistField.Text)
		End If
	End Sub

	Private Sub originalAlbumField_Enter(sender As Object, e As EventArgs)
		If Me.originalAlbumField.AutoCompleteItems Is Nothing Then
			Me.originalAlbumField.AutoCompleteItems = Library.GetDistinctValues(TagCode.OriginalAlbum)
		End If
	End Sub

	Private Sub originalAlbumField_Leave(sender As Object, e As TextChangedEventArgs)
		If e(TextChangeSource.User) Then
			Me.UpdateField(TagCode.OriginalAlbum, Me.originalAlbumField.Text)
		End If
	End Sub

	Private Sub originalYearField_Leave(sender As Object, e As TextChangedEventArgs)
		If e(TextChangeSource.User) Then
			Me.UpdateField(TagCode.OriginalYear, Me.originalYearField.Text)
		End If
	End Sub

	''' <summary>
	''' The isLoadComplete guard stops selection changes made while a file is loading from being
	''' written back as edits.
	''' </summary>
	Private Sub qualityField_SelectedIndexChanged(sender As Object, e As EventArgs)
		If Me.isLoadComplete Then
			Me.UpdateField(TagCode.Quality, Me.qualityField.Text)
		End If
	End Sub

	''' <summary>
	''' Leave checks IsModified so that typed text that matches no list item is still committed.
	''' </summary>
	Private Sub qualityField_Leave(sender As Object, e As TextChangedEventArgs)
		If e.IsModified Then
			Me.UpdateField(TagCode.Quality, Me.qualityField.Text)
		End If
	End Sub

	Private Sub tempoField_SelectedIndexChanged(sender As Object, e As EventArgs)
		If Me.isLoadComplete Then
			Me.UpdateField(TagCode.Tempo, Me.tempoField.Text)
		End If
	End Sub

	Private Sub tempoField_Leave(sender As Object, e As TextChangedEventArgs)
		If e.IsModified Then
			Me.UpdateField(TagCode.Tempo, Me.tempoField.Text)
		End If
	End Sub


	Private Sub beatsPerMinField_Leave(sender As Object, e As TextChangedEventArgs)
		If e(TextChangeSource.User) Then
			Me.UpdateField(TagCode.BeatsPerMin, Me.beatsPerMinField.Text)
		End If
	End Sub

	Private Sub moodField_SelectedIndexChanged(sender As Object, e As EventArgs)
		If Me.isLoadComplete Then
			Me.UpdateField(TagCode.Mood, Me.moodField.Text)
		End If
	End Sub

	Private Sub moodField_Leave(sender As Object, e As TextChangedEventArgs)
		If e.IsModified Then
			Me.UpdateField(TagCode.Mood, Me.moodField.Text)
		End If
	End Sub

	Private Sub occasionField_SelectedIndexChanged(sender As Object, e As EventArgs)
		If Me.isLoadComplete Then
			Me.UpdateField(TagCode.Occasion, Me.occasionField.Text)
		End If
	End Sub

	Private Sub occasionField_Leave(sender As Object, e As TextChangedEventArgs)
		If e.IsModified Then
			Me.UpdateField(TagCode.Occasion, Me.occasionField.Text)
		End If
	End Sub

	Private Sub tagListField_Leave(sender As Object, e As TextChangedEventArgs)
		If e(TextChangeSource.User) Then
			Me.UpdateField(TagCode.Keywords, Me.tagListField.Text)
		End If
	End Sub

	''' <summary>
	''' Needs both artist and title in the working file. It asks the web metadata service using
	''' artist, title and album, and keeps only the first list in the result.
	''' </summary>
	Private Sub getTagsButton_Click(sender As Object, e As EventArgs)
		Try
			If Not (Me.workingFile.TagHasValue(TagCode.Artist) AndAlso Me.workingFile.TagHasValue(TagCode.Title)) Then
				ConfirmationDialog.ShowError(Localisation.GetTranslation("Tag.msg.Yntetanatt", "You need to enter the artist name and track title before any tags can be retrieved"))
				Return
			End If

			Me.Cursor = Cursors.WaitCursor

			Dim tagSets As List(Of String)() = WebServices.MetadataQuery.GetTrackTags(Me.workingFile(TagCode.Artist), Me.workingFile(TagCode.Title), Me.workingFile(TagCode.Album), False, True)
			Dim tags As List(Of String) = If(tagSets Is Nothing, Nothing, tagSets(0))

			Me.Cursor = Cursors.Default

			' A Nothing result, a Nothing first list or an empty list all lead to the same "no
			' tags" message.
			If tags Is Nothing OrElse tags.Count = 0 Then
				ConfirmationDialog.ShowInformation(String.Format(Localisation.GetTranslation("Tag.msg.Ntlfa-", "No tags located for artist '{0}' - '{1}'"), Me.workingFile(TagCode.Artist), Me.workingFile(TagCode.Title)))
			Else
				' Marks the panel dirty and the keywords field as modified, because this bypasses
				' the field's Leave handler.
				Me.IsDirty = True
				Me.tagListField.State = ControlElementState.Modified

				Me.tagListField.Text = ""
				' Joins the tags with ", ": the tags rock and indie give "rock, indie". The joined
				' text then goes straight into workingFile.
				For Each tagName As String In tags
					If Me.tagListField.Text.Length = 0 Then
						Me.tagListField.Text = tagName
					Else
						Me.tagListField.Text &= ", " & tagName
					End If
				Next

				Me.workingFile(TagCode.Keywords) = Me.tagListField.Text
			End If
		Catch ex As ThreadAbortException
		Catch ex As Exception
			ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Tag.msg.Utrt", "Unable to retrieve tags"))
		Finally
			Me.Cursor = Cursors.Default
		End Try
	End Sub

	Private Sub languageField_Enter(sender As Object, e As EventArgs)
		If Me.languageField.AutoCompleteItems Is Nothing Then
			Me.languageField.AutoCompleteItems = Library.GetDistinctValues(TagCode.Language)
		End If
	End Sub

	Private Sub languageField_Leave(sender As Object, e As TextChangedEventArgs)
		If e(TextChangeSource.User) Then
			Me.UpdateField(TagCode.Language, Me.languageField.Text)
		End If
	End Sub

	''' <summary>
	''' Number of custom rows shown at once: 12 outside the ContentPane dock and 8 inside it.
	''' </summary>
	Private ReadOnly Property CustomTagsDisplayCount() As Integer
		Get
			Return If(Me.dock <> WindowDock.ContentPane, 12, 8)
		End Get
	End Property

	Private Sub tagsCustomScrollBar_Scroll(sender As Object, e As ScrollEventArgs)
		Me.ScrollCustomTags(e.NewValue)
	End Sub

	''' <summary>
	''' Hides the rows above the offset and below the window, then stacks the visible rows from Top
	''' 14. With offset 3 and 12 rows shown, rows 0 to 2 and row 15 are hidden, and rows 3 to 14 are
	''' placed with row 3 at the top. The offset must stay between 0 and 16 minus the display count,
	''' or the last loop indexes past 15.
	''' </summary>
	Private Sub ScrollCustomTags(scrollOffset As Integer)
		Dim controlHeight As Integer = TextBox.DefaultHeight + 2

		For i As Integer = 0 To scrollOffset - 1
			Me.customLabels(i).Visible = False
			Me.customFields(i).Visible = False
		Next
		For i As Integer = scrollOffset + Me.CustomTagsDisplayCount To 15
			Me.customLabels(i).Visible = False
			Me.customFields(i).Visible = False
		Next
		For i As Integer = scrollOffset To scrollOffset + Me.CustomTagsDisplayCount - 1
			Me.customLabels(i).Top = 14 + (i - scrollOffset) * controlHeight
			Me.customLabels(i).Visible = True
			Me.customFields(i).Top = 14 + (i - scrollOffset) * controlHeight
			Me.customFields(i).Visible = True
		Next
	End Sub

	Private Sub customField_Enter(sender As Object, e As EventArgs)
		Dim field As TextBox = DirectCast(sender, TextBox)
		If field.AutoCompleteItems Is Nothing Then
			field.AutoCompleteItems = Library.GetDistinctValues(DirectCast(field.Tag, TagCode))
		End If
	End Sub

	''' <summary>
	''' Keeps the row that Tab or another tab key moves to inside the visible part of the custom
	''' panel. Tab moves forward and any other key moves back.
	''' </summary>
	Private Sub customField_TabKeyPressed(sender As Object, keyData As Keys)
		If Me.dock <> WindowDock.Floating Then
			Dim nextIndex As Integer = CustomTags.GetTagIndex(DirectCast(DirectCast(sender, TextBox).Tag, TagCode))
			If keyData = Keys.Tab Then
				nextIndex += 1
			Else
				nextIndex -= 1
			End If

			' With a row height of 22 and 8 rows shown at scroll 0, pressing Tab on row 7 gives
			' index 8. Since 8 × 22 = 176 ≥ 0 + 176, the panel scrolls down one row to 22. Moving
			' back above the top scrolls straight to the target row, except past row 0.
			Dim controlHeight As Integer = TextBox.DefaultHeight + 2
			If nextIndex * controlHeight < Me.customTagsPanel.VerticalScrollPosition Then
				If nextIndex >= 0 Then
					Me.customTagsPanel.VerticalScrollPosition = nextIndex * controlHeight
				End If
			ElseIf nextIndex * controlHeight >= Me.customTagsPanel.VerticalScrollPosition + Me.CustomTagsDisplayCount * controlHeight AndAlso nextIndex < 16 Then
				Me.customTagsPanel.VerticalScrollPosition += controlHeight
			End If
		End If
	End Sub

	''' <summary>
	''' Works for all 16 rows: the tag to update comes from the field's Tag.
	''' </summary>
	Private Sub customField_Leave(sender As Object, e As TextChangedEventArgs)
		If e(TextChangeSource.User) Then
			Dim field As TextBox = CType(sender, TextBox)
			Me.UpdateField(DirectCast(field.Tag, TagCode), field.Text)
		End If
	End Sub

	''' <summary>
	''' Opens the splitter dialog near the mouse pointer, with the working file and the library's
	''' distinct values for the clicked tag. After OK, the value is read back from workingFile.
	''' </summary>
	Private Sub customButton_Click(sender As Object, e As EventArgs)
		Dim clickedTagCode As TagCode = DirectCast(DirectCast(sender, SelectorButton).Tag, TagCode)
		Me.tagSplitter = New TagSplitterDialog(New Point(Control.MousePosition.X - 80, Control.MousePosition.Y - 120), Me.workingFile, clickedTagCode, Library.GetDistinctValues(clickedTagCode))
		Try
			If Me.tagSplitter.ShowDialog(Me) <> DialogResult.OK Then
				Return
			End If

			Me.IsDirty = True
			Dim tagValue As String = Me.workingFile(clickedTagCode)
			' For involved people, the stored value has the space after each semicolon removed,
			' while the field shows the text as read.
			If clickedTagCode <> CustomTags.InvolvedPeopleField Then
				Me.UpdateField(clickedTagCode, tagValue)
			Else
				Me.UpdateField(clickedTagCode, tagValue.Replace("; ", ";"))
				Me.customFields(CustomTags.GetTagIndex(clickedTagCode)).Text = tagValue
			End If
		Finally
			Me.tagSplitter.Dispose()
			Me.tagSplitter = Nothing
		End Try
	End Sub
End Class
