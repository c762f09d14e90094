' Handles part of the tag editor's editing flow. Changed values are written into the working file,
' and controls are marked through the error provider when a value changes or when a sort-as value
' disagrees with the known sort mapping. SetSortFieldAlert uses the panel's own artist sort
' mapping when it has one, and otherwise falls back to MediaFileComparer. The playback-option
' handler acts only after isLoadComplete is set.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings

Partial Friend NotInheritable Class TagEditorPanel
	Inherits DesignerPanel

	''' <summary>
	''' A sort field in this set always gets the third inconsistency message, whatever the mapping
	''' says.
	''' </summary>
	Private ReadOnly fieldsChanged As HashSet(Of TagCode)
	Private ReadOnly sortInconsistencyMessage1, sortInconsistencyMessage2, sortInconsistencyMessage3 As String

	Private ReadOnly rememberPlaybackPos As CheckBox
	Private ReadOnly rememberPlaybackPosOptions As ComboBox

	Private Sub rememberPlaybackPosOptions_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
		If Me.isLoadComplete Then
			Me.IsDirty = True

			If Me.isMultiFile Then
				Me.rememberPlaybackPos.Checked = True
				' Index 1 stores an empty value, and any other index stores "1".
				Me.workingFile(TagCode.RememberPlaybackPosition) = If(Me.rememberPlaybackPosOptions.SelectedIndex = 1, "", "1")

			End If
		End If

	End Sub

	Private Sub SetSortFieldAlert(ByVal originalTextControl As TextBox, ByVal field As TagCode, ByVal sortAsTextControl As TextBox, ByVal sortField As TagCode)
		' With sort-as tags disabled, any alert is cleared and no mapping lookup happens.
		If GuiSettings.Sort.DisableSortAsTags Then
			Me.errorProvider.SetError(sortAsTextControl, "")
			Return
		End If

		' if sort field is changed alert user

		Dim sortValue As String
		If Me.artistSortMapping IsNot Nothing Then
			If field = TagCode.Composer Then
				' For composers, the "composer:"-prefixed key is tried first, then the plain name;
				' if neither is found, sortValue is empty.
				If Not Me.artistSortMapping.TryGetValue(String.Concat("composer:", originalTextControl.Text), sortValue) AndAlso Not Me.artistSortMapping.TryGetValue(originalTextControl.Text, sortValue) Then sortValue = ""
			Else
				If Not Me.artistSortMapping.TryGetValue(originalTextControl.Text, sortValue) Then sortValue = ""
			End If
		Else
			If field = TagCode.Composer Then
				If Not MediaFileComparer.TryGetComposerSortMapping(originalTextControl.Text, sortValue) Then sortValue = ""
			Else
				If Not MediaFileComparer.TryGetArtistSortMapping(originalTextControl.Text, sortValue) Then sortValue = ""
			End If
		End If

		If Me.fieldsChanged.Contains(sortField) Then
			Me.errorProvider.SetError(sortAsTextControl, sortInconsistencyMessage3)
		ElseIf Me.workingFile.TagHasValue(sortField) AndAlso (sortValue.Length <> 0 OrElse String.Compare(Me.workingFile(sortField), Me.workingFile(field), StringComparison.OrdinalIgnoreCase) <> 0) AndAlso String.Compare(Me.workingFile(sortField), sortValue, StringComparison.OrdinalIgnoreCase) <> 0 AndAlso originalTextControl.Text.Length <> 0 Then
			Me.errorProvider.SetError(sortAsTextControl, Me.sortInconsistencyMessage1 & (If(sortValue.Length <> 0, sortValue, Localisation.GetTranslation("aSort.msg.null", "<no sort value>"))) & Me.sortInconsistencyMessage2)
		Else
			Me.errorProvider.SetError(sortAsTextControl, "")
		End If

	End Sub

	Private Function AssignValueWithWarning(ByVal control As Win32Control, ByVal field As TagCode, ByVal value As String) As Boolean
		Dim oldValueDisplay As String = control.Text
		' An ordinal match means nothing changed, so the alert is cleared and False tells the
		' caller nothing was written.
		If String.CompareOrdinal(value, oldValueDisplay) = 0 Then
			Me.errorProvider.SetError(control, "")
			Return False
		End If

		' special case for marking mlyrics as synchronised
		If field = TagCode.Lyrics AndAlso Not Me.isMultiFile AndAlso File.GetTagFormatFromUrl(Me.originalFile.Url) = FileTagFormats.Id3 AndAlso Lyrics.IsSynchronisedLyrics(value) Then
			field = TagCode.SynchronisedLyrics
		End If

		Me.UpdateField(field, value)

		If oldValueDisplay.Length = 0 Then
			Me.errorProvider.SetError(control, "")
		Else
			' Ampersands are doubled in the old value shown in the message.
			Me.errorProvider.SetError(control, "Changed from '" & oldValueDisplay.Replace("&", "&&") & "'")
		End If

		Return True
	End Function

	Private Function AssignValue(ByVal control As Win32Control, ByVal text As String) As Boolean
		' Only the control's text and state are updated here; the working file is left untouched.
		If control.Text = text Then Return False

		control.Text = text
		control.State = ControlElementState.Modified
		Return True

	End Function

	#Region "Delegates"
	Private Delegate Sub UpdateFieldDelegate(ByVal labelControl As CheckBox, ByVal valueControl As Win32Control)
	Private Delegate Sub SetSortFieldAlertDelegate(ByVal originalTextControl As TextBox, ByVal field As TagCode, ByVal sortAsTextControl As TextBox, ByVal sortField As TagCode)
	Private Delegate Sub UpdateSortFieldDelegate(ByVal originalTextControl As TextBox, ByVal field As TagCode, ByVal sortAsTextControl As TextBox, ByVal sortField As TagCode)
	#End Region

End Class
