' Collects conversion options for a list of media files, saves them back into the shared
' CodecLookup settings, and runs the conversion on background threads. LoadTracks fills the
' controls from CodecLookup and validates the tracks. ConvertButton_Click writes the settings
' back, builds one ConversionItem per checked track with its output path, and locks the UI; the
' updateChecker scan callback then starts BackgroundRunner with RunConversion, which spreads
' ConvertItem across a TaskQueue. Worker threads share replacedFiles and failedPaths under a lock,
' bump completedCount with Interlocked, and write statusMessages by row index. ConversionCompleted
' deletes the replaced originals and either closes the dialog or re-enables the controls.
' TagSpecification renders a set of tag entries as "Label=value, value | Label=value" text.
Imports System.ComponentModel
Imports MusicBee.Media

Partial Friend NotInheritable Class ConvertDialog
	Inherits ThemedUserControl

	''' <summary>
	''' Set True once a run is about to start; CancelButton_Click uses it to reset taskbar progress,
	''' and ResetConvertState and ConversionCompleted clear it.
	''' </summary>
	Public _isConverting As Boolean

	Private ReadOnly listForm As ListForm

	''' <summary>
	''' The codec entry picked in codecComboBox: its FilePath is appended to every output name as
	''' the extension, and its Tags fill settingsComboBox.
	''' </summary>
	Private selectedCodec As TrackInfo

	''' <summary>
	''' Row source for fileList; every per-row array and dictionary in this class is indexed by
	''' position in this list.
	''' </summary>
	Private tracks As IList(Of MediaFile)

	''' <summary>
	''' Parallel to tracks and sized by LoadTracks; must be reallocated whenever tracks is replaced,
	''' or row indices overrun it.
	''' </summary>
	Private checkedItems() As Boolean

	Private statusMessages() As String

	''' <summary>
	''' Rows that cannot be converted; any index here reports unchecked and is forced back to
	''' unchecked, whatever checkedItems holds.
	''' </summary>
	Private ReadOnly itemErrors As Dictionary(Of Integer, ItemStatus) = New Dictionary(Of Integer, ItemStatus)

	Private taskId As Integer = 0

	''' <summary>
	''' Captured once at construction so RestoreDestination can put it back after the run has set
	''' the value to None.
	''' </summary>
	Private ReadOnly originalDestination As DestinationKind = AppState.ServiceHub.wh.hwi

	''' <summary>
	''' Progress is completedCount * 100 \ totalCount, so with 8 items and 3 done the taskbar shows
	''' 300 \ 8 = 37.
	''' </summary>
	Private totalCount As Integer

	Private completedCount As Integer

	''' <summary>
	''' Position of the stored codec (CodecLookup.rdm) in codecComboBox, found in LoadTracks; stays
	''' 0 if that codec is not listed.
	''' </summary>
	Private rememberedCodecIndex As Integer = 0

	Private ReadOnly updateChecker As New FileUpdateChecker

	Private ReadOnly checkColumn As New GridControlBase.ListColumn

	Private ReadOnly nameColumn As New GridControlBase.ListColumn

	Private ReadOnly statusColumn As New GridControlBase.ListColumn

	''' <summary>
	''' Source path to original library entry, filled only when replacing sources;
	''' ConversionCompleted deletes each entry after the run.
	''' </summary>
	Private ReadOnly replacedFiles As New Dictionary(Of FilePath2, MediaFile)(PathComparer2.Instance)

	''' <summary>
	''' Source paths whose conversion threw; a later success for the same path, such as another
	''' track of a cue-backed file, is then not added to replacedFiles, so the original survives.
	''' </summary>
	Private ReadOnly failedPaths As New HashSet(Of FilePath2)(PathComparer2.Instance)

	''' <summary>
	''' Serialises tagging, renaming and library moves of converted files across encoding threads;
	''' the encode itself runs outside this lock.
	''' </summary>
	Private ReadOnly syncRoot As New Object

	''' <summary>
	''' Needs the host ListForm, whose Accept and Cancel buttons it takes over; LoadTracks must
	''' still be called before the list can draw.
	''' </summary>
	Public Sub New(ByVal form As ListForm)
		Me.listForm = form
		Me.InitializeComponent()
		Me.checkColumn.rcl = ""
		Me.checkColumn.rct(CheckBoxControl2.TextInset)
		Me.nameColumn.rco = "nameColumn"
		Me.nameColumn.rcl = "name"
		Me.nameColumn.rcp = 327
		Me.statusColumn.rco = "messageColumn"
		Me.statusColumn.rcl = "status"
		Me.statusColumn.rcp = 130
		Me.fileList.qnn = New GridControlBase.ListColumn() {
			Me.checkColumn,
			Me.nameColumn,
			Me.statusColumn
		}
		' The grid pulls cell text and check state by row index through these callbacks instead of
		' holding its own rows.
		Me.fileList.SetCallbacks(New RangeLabelHandler(AddressOf Me.GetCellText), New IndexPredicate(AddressOf Me.IsItemChecked), New IndexedBoolHandler(AddressOf Me.SetItemChecked))
		Me.namingTemplateBox.anhy = CommandKind.FileNaming
		Localiser.ApplyTranslations("Cvt", Me.Controls)
		Me.ResizeAndTheme()
		' The ReplayGain panel is as wide as its widest control plus a scaled 20 margin, and is
		' placed so its right edge lines up with the file list.
		Dim requiredWidth As Integer = Me.replayGainCheckBox.ItemWidth + DisplayScale.ScaleTable(20)
		If Me.trackGainOption.ItemWidth + DisplayScale.ScaleTable(20) > requiredWidth Then
			requiredWidth = Me.trackGainOption.ItemWidth + DisplayScale.ScaleTable(20)
		End If
		If Me.albumGainOption.ItemWidth + DisplayScale.ScaleTable(20) > requiredWidth Then
			requiredWidth = Me.albumGainOption.ItemWidth + DisplayScale.ScaleTable(20)
		End If
		Me.replayGainPanel.LeftEdge = Me.fileList.RightEdge - requiredWidth
		Me.modePanel.ItemWidth = FormBase.amoe(New TooltipControl() {Me.modeLabel, Me.defaultModeOption, Me.altModeOption}) + DisplayScale.ScaleTable(10)
		Me.outputPanel.LeftEdge = Me.modePanel.RightEdge + DisplayScale.ScaleTable(40)
		Me.replaceWarningLabel.LeftEdge = Me.replaceSourceOption.RightEdge - 2
		Me.convertButton.ApplyButtonType(ArrangeMode.RightMarginTop)
		Me.cancelButton.ApplyButtonType(ArrangeMode.RightMarginBottom)
		' Enter and Escape on the host form map to Convert and Cancel.
		form.CancelButton = Me.cancelButton
		form.AcceptButton = Me.convertButton
		Me.fileList.qpx(New ItemCheckEventHandler(AddressOf Me.FileList_ItemCheck))
		Me.codecComboBox.skk(New EventHandler(AddressOf Me.Codec_SelectedIndexChanged))
		Me.replayGainCheckBox.AddCheckedChanged(New EventHandler(AddressOf Me.ReplayGain_CheckedChanged))
		AddHandler Me.destinationTextBox.Validating, AddressOf Me.Destination_Validating
		Me.destinationTextBox.akaf(New EventHandler(AddressOf Me.Browse_Click))
		Me.useTemplateCheckBox.AddCheckedChanged(New EventHandler(AddressOf Me.UseTemplate_CheckedChanged))
		Me.customFolderOption.agsh(New EventHandler(AddressOf Me.CustomFolder_CheckedChanged))
		Me.replaceSourceOption.agsh(New EventHandler(AddressOf Me.ReplaceSource_CheckedChanged))
		AddHandler Me.cancelButton.Click, AddressOf Me.CancelButton_Click
		AddHandler Me.convertButton.Click, AddressOf Me.ConvertButton_Click
	End Sub

	''' <summary>
	''' Only puts the original value back if it is still None, so another value set during the run
	''' is kept; also resumes the folder watcher paused before the run.
	''' </summary>
	Private Sub RestoreDestination()
		If AppState.ServiceHub.wh.hwi = DestinationKind.None Then
			AppState.ServiceHub.wh.hwi = Me.originalDestination
		End If
		ShellFolders.FolderWatcher.ResumeWatching()
	End Sub

	Public Sub SelectRememberedAlbum()
		Me.codecComboBox.aoie = Me.rememberedCodecIndex
	End Sub

	''' <summary>
	''' Fills every control from the stored CodecLookup settings, then validates the tracks, which
	''' ticks every playable row.
	''' </summary>
	Public Sub LoadTracks(ByVal files As List(Of MediaFile))
		Me.tracks = files
		Me.checkedItems = New Boolean(files.Count - 1) {}
		Me.statusMessages = New String(files.Count - 1) {}
		Me.fileList.qus(files.Count)
		Me.errorProvider.SetIconAlignment(Me.destinationTextBox, ErrorIconAlignment.MiddleLeft)
		Me.errorProvider.SetIconPadding(Me.convertButton, 5)
		Me.errorProvider.SetIconAlignment(Me.convertButton, ErrorIconAlignment.MiddleLeft)
		' With no stored folder, the default is a "Converted Files" folder under AppState.hrf.
		If CodecLookup.rdi.IsEmpty() Then
			Me.destinationTextBox.Text = CStr(FolderPath.acpw(AppState.hrf, "Converted Files"))
		Else
			Me.destinationTextBox.Text = CStr(CodecLookup.rdi)
		End If
		' Exactly one output option ends up selected, and rdf takes priority: rdf False with rdh
		' True picks the source folder, both False picks the custom folder.
		Me.replaceSourceOption.aoju = CodecLookup.rdf
		Me.sourceFolderOption.aoju = CodecLookup.rdh AndAlso Not CodecLookup.rdf
		Me.customFolderOption.aoju = Not CodecLookup.rdh AndAlso Not CodecLookup.rdf
		Me.minimiseCheckBox.Checked = Settings.AutoMinimiseForm
		Me.destinationTextBox.aokr = Me.destinationTextBox.Text.Length
		' Template and inbox start unticked whenever rdf is set, matching what
		' ReplaceSource_CheckedChanged enforces.
		Me.useTemplateCheckBox.Checked = CodecLookup.rdj AndAlso Not CodecLookup.rdf
		Me.namingTemplateBox.Text = CodecLookup.rdk.ToString()
		Me.addToInboxCheckBox.Checked = CodecLookup.rdg AndAlso Not CodecLookup.rdf
		If CodecLookup.rds Then
			Me.altModeOption.aoju = True
		Else
			Me.defaultModeOption.aoju = True
		End If
		If Not CodecLookup.rdr Then
			Me.linkArtworkOption.aoju = True
		Else
			Me.embedArtworkOption.aoju = True
		End If
		Me.codecComboBox.slq()
		' Only codecs passing IsWaveCompatible, plus the stored codec, are listed; sld() - 1 right
		' after adding is the new entry's position.
		For Each codecInfo As TrackInfo In TagReader.gdv
			If codecInfo.IsWaveCompatible() OrElse codecInfo.Codec = CodecLookup.rdm Then
				Me.codecComboBox.slt(codecInfo)
				If codecInfo.Codec = CodecLookup.rdm Then
					Me.selectedCodec = codecInfo
					Me.rememberedCodecIndex = Me.codecComboBox.sld() - 1
				End If
			End If
		Next
		Me.codecComboBox.slr()
		Me.resampleCheckBox.Checked = (CodecLookup.rdo <> 0)
		' Resampling can be enabled only if some track runs above 44100 Hz, for example a 48000 Hz
		' file; otherwise the checkbox keeps its prior enabled state.
		For Each file As MediaFile In files
			If file.GetSampleRate() > 44100 Then
				Me.resampleCheckBox.SetEnabled(True)
				Exit For
			End If
		Next
		Me.replayGainCheckBox.Checked = CodecLookup.rdp
		If CodecLookup.rdq = SourceKind.Track Then
			Me.trackGainOption.aoju = True
		Else
			Me.albumGainOption.aoju = True
		End If
		Me.updateTagsCheckBox.Checked = CodecLookup.rdt
		Me.ValidateTracks()
		Me.listForm.ActiveControl = Me.codecComboBox
	End Sub

	''' <summary>
	''' Rebuilds itemErrors and clears status text; every playable row is ticked again, so any
	''' untick the user made is lost on each call.
	''' </summary>
	Private Sub ValidateTracks()
		Me.itemErrors.Clear()
		For index As Integer = 0 To Me.tracks.Count - 1
			Dim track As MediaFile = Me.tracks.Item(index)
			Me.statusMessages(index) = Nothing
			If track.IsMissing() Then
				Me.checkedItems(index) = False
				Me.itemErrors.Add(index, ItemStatus.NotLocated)
			ElseIf Not track.IsPlayable() Then
				Me.checkedItems(index) = False
				Me.itemErrors.Add(index, ItemStatus.NotOnComputer)
			Else
				Me.checkedItems(index) = True
			End If
		Next
		' An empty string removes the error icon from the convert button; any unusable track shows
		' the not-found message.
		Me.errorProvider.SetError(Me.convertButton, If(Me.itemErrors.Count = 0, "", Localiser.GetText("Main.msg.Fnfael", "File(s) not found at expected location")))
	End Sub

	''' <summary>
	''' Column 0 is the checkbox and gets no text; an error status in column 2 takes precedence over
	''' progress messages.
	''' </summary>
	Private Function GetCellText(ByVal index As Integer, ByVal column As Integer) As String
		Dim track As MediaFile = Me.tracks.Item(index)
		Select Case column
			Case 1
				' The disc/track prefix appears only when present, so a DiscAndTrackNo of "3"
				' gives "3. " followed by the artist and title.
				Return If(track.GetTagValue(TagCode.DiscAndTrackNo).Length = 0, "", track.GetTagValue(TagCode.DiscAndTrackNo) & ". ") & track.GetTagValue(TagCode.ArtistAndTitle)
			Case 2
				Dim status As ItemStatus
				If Me.itemErrors.TryGetValue(index, status) Then
					Select Case status
						Case ItemStatus.NotLocated
							Return Localiser.GetText("Vol.msg.nolo", "not located")
						Case ItemStatus.NotOnComputer
							Return Localiser.GetText("Vol.msg.noonco", "not on computer")
					End Select
				ElseIf Me.statusMessages(index) IsNot Nothing Then
					Return Me.statusMessages(index)
				End If
		End Select
		Return ""
	End Function

	Private Function IsItemChecked(ByVal index As Integer) As Boolean
		Dim result As Boolean
		Dim status As ItemStatus
		If Me.itemErrors.TryGetValue(index, status) Then
			result = False
		Else
			result = Me.checkedItems(index)
		End If
		Return result
	End Function

	''' <summary>
	''' Writes without checking itemErrors; IsItemChecked still reports False for error rows, so
	''' they stay out of the conversion.
	''' </summary>
	Private Sub SetItemChecked(ByVal index As Integer, ByVal value As Boolean)
		Me.checkedItems(index) = value
	End Sub

	Private Sub FileList_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
		If Me.itemErrors.ContainsKey(e.Index) Then
			e.NewValue = CheckState.Unchecked
		Else
			Me.checkedItems(e.Index) = (e.NewValue <> CheckState.Unchecked)
		End If
	End Sub

	''' <summary>
	''' Replacing sources unticks and disables inbox and template; switching back re-enables them
	''' but leaves them unticked.
	''' </summary>
	Private Sub ReplaceSource_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
		If Me.replaceSourceOption.aoju Then
			Me.replaceWarningLabel.Font = Fonts.BoldFont
			Me.addToInboxCheckBox.Checked = False
			Me.addToInboxCheckBox.EnabledFlag = False
			Me.useTemplateCheckBox.Checked = False
			Me.useTemplateCheckBox.EnabledFlag = False
		Else
			Me.replaceWarningLabel.Font = Fonts.BaseFont
			Me.addToInboxCheckBox.EnabledFlag = True
			Me.useTemplateCheckBox.EnabledFlag = True
		End If
		Me.replaceWarningLabel.Invalidate()
	End Sub

	''' <summary>
	''' The destination is validated only when the custom folder is chosen; otherwise its error is
	''' cleared and the convert button is re-enabled.
	''' </summary>
	Private Sub CustomFolder_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
		If Not Me.customFolderOption.aoju Then
			Me.errorProvider.SetError(Me.destinationTextBox, "")
			Me.convertButton.EnabledFlag = True
		Else
			Me.ValidateDestinationFolder()
		End If
		Me.destinationTextBox.EnabledFlag = Me.customFolderOption.aoju
		Me.destinationTextBox.ajxr.EnabledFlag = Me.customFolderOption.aoju
	End Sub

	''' <summary>
	''' Refills settingsComboBox from the new codec's Tags and preselects the entry whose rdb equals
	''' CodecLookup.rdn, or the first entry if none matches.
	''' </summary>
	Private Sub Codec_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
		Me.selectedCodec = DirectCast(Me.codecComboBox.aoif, TrackInfo)
		Me.convertButton.EnabledFlag = True
		Dim selectedIndex As Integer = 0
		Me.settingsComboBox.slq()
		Me.settingsComboBox.sls()
		For Each setting As AlbumTrack In Me.selectedCodec.Tags
			Me.settingsComboBox.slt(setting)
			If setting.rdb = CodecLookup.rdn Then
				selectedIndex = Me.settingsComboBox.sld() - 1
			End If
		Next
		Me.settingsComboBox.aoie = selectedIndex
		Me.settingsComboBox.slr()
		' Revalidating re-ticks every playable row, discarding earlier unticks.
		Me.ValidateTracks()
		Me.fileList.qvh()
	End Sub

	Private Sub ReplayGain_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
		Me.albumGainOption.EnabledFlag = Me.replayGainCheckBox.Checked
		Me.trackGainOption.EnabledFlag = Me.replayGainCheckBox.Checked
	End Sub

	Private Sub Destination_Validating(ByVal sender As Object, ByVal e As CancelEventArgs)
		Me.ValidateDestinationFolder()
	End Sub

	''' <summary>
	''' Only sets or clears the error icon; conversion is not blocked by a missing folder.
	''' </summary>
	Private Sub ValidateDestinationFolder()
		If Not DeviceRegistry.PathExists(New FolderPath(Me.destinationTextBox.Text)) Then
			Me.errorProvider.SetError(Me.destinationTextBox, String.Format(Localiser.GetText("Cvt.msg.Fdne", "Folder '{0}' does not exist"), Me.destinationTextBox.Text))
		Else
			Me.errorProvider.SetError(Me.destinationTextBox, "")
		End If
	End Sub

	Private Sub Browse_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim browser As New SpecialFolderBrowser()
		Try
			browser.SelectedFolder = CType(Me.destinationTextBox.Text, FolderPath)
			browser.Description = Localiser.GetText("Cvt.msg.Stdftwctcf", "Select the destination folder that will contain the converted files:")
			If Not browser.ShowDialog(Me) = DialogResult.Cancel Then
				Me.destinationTextBox.Text = CStr(browser.SelectedFolder)
				Me.ValidateTracks()
				Me.fileList.Refresh()
			End If
		Finally
			' Dispose runs in Finally so the browser is released even if setting the folder or
			' showing it throws.
			DirectCast(browser, IDisposable).Dispose()
		End Try
	End Sub

	Private Sub UseTemplate_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
		CType(Me.namingTemplateBox, TextBoxControl).EnabledFlag = Me.useTemplateCheckBox.Checked
		Me.namingTemplateBox.ajxr.EnabledFlag = Me.useTemplateCheckBox.Checked
	End Sub

	Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs)
		If Me._isConverting Then
			TaskbarIntegration.ScheduleProgressReset(False, True)
		End If
		Me.RaiseDialogResult(DialogResult.Cancel)
	End Sub

	''' <summary>
	''' Every option is written back to CodecLookup before any check, so the settings persist even
	''' if the click returns early on a name clash.
	''' </summary>
	Private Sub ConvertButton_Click(ByVal sender As Object, ByVal e As EventArgs)
		CodecLookup.rdf = Me.replaceSourceOption.aoju
		CodecLookup.rdg = Me.addToInboxCheckBox.Checked
		CodecLookup.rdh = Me.sourceFolderOption.aoju
		CodecLookup.rdi = CType(Me.destinationTextBox.Text, FolderPath)
		CodecLookup.rdm = DirectCast(Me.codecComboBox.aoif, TrackInfo).Codec
		CodecLookup.rdn = DirectCast(Me.settingsComboBox.aoif, AlbumTrack).rdb
		CodecLookup.rdp = Me.replayGainCheckBox.Checked
		If Me.trackGainOption.aoju Then
			CodecLookup.rdq = SourceKind.Track
		Else
			CodecLookup.rdq = SourceKind.Album
		End If
		' rdo is updated only when resampling was available, so a list with no high-rate files
		' keeps the stored choice.
		If Me.resampleCheckBox.GetEnabled() Then
			CodecLookup.rdo = If(Not Me.resampleCheckBox.Checked, 0, 44100)
		End If
		CodecLookup.rds = Me.altModeOption.aoju
		CodecLookup.rdr = Me.embedArtworkOption.aoju
		CodecLookup.rdt = Me.updateTagsCheckBox.Checked
		Dim destinationFolder As FolderPath = New FolderPath(Me.destinationTextBox.Text)
		Dim pattern As PathPattern = New PathPattern() With {
			.ApplyPattern = False
		}
		pattern.SetPath(CType(Me.namingTemplateBox, TextBoxControl).Text, False)
		CodecLookup.rdj = Me.useTemplateCheckBox.Checked
		CodecLookup.rdk = pattern
		Settings.AutoMinimiseForm = Me.minimiseCheckBox.Checked
		' One TrackSelection is shared by every item of this run.
		Dim selection As New TrackSelection()
		Dim conversionItems As List(Of ConversionItem) = New List(Of ConversionItem)()
		For index As Integer = 0 To Me.tracks.Count - 1
			If Me.checkedItems(index) Then
				Dim track As MediaFile = Me.tracks.Item(index)
				Dim item As New ConversionItem() With {
					._encodeSettings = selection
				}
				' Replace mode writes beside the source; a cue-backed track gets "_TrackNN", so
				' track 7 of album.flac becomes "album_Track07" plus the codec extension, and an
				' unparsable track number gives "_Track00".
				If Me.replaceSourceOption.aoju Then
					Dim fileName As String = track.Path.GetNameWithoutExtension()
					If track.IsCueBacked() Then
						Dim trackNumber As Integer
						Integer.TryParse(track.GetTagValue(TagCode.TrackNo), trackNumber)
						fileName &= "_Track" & trackNumber.ToString("00")
					End If
					item._outputPath = TempFiles.ShortenPath(track.Path.GetDirectory(), fileName & Me.selectedCodec.FilePath)
				Else
					Dim outputName As String
					If Me.useTemplateCheckBox.Checked Then
						' The template's own extension is cut at the last dot, because the codec
						' extension is appended below.
						outputName = CStr(pattern.BuildFilePath(track, Nothing))
						outputName = outputName.Substring(0, outputName.LastIndexOf("."c))
					Else
						If track.IsCueBacked() Then
							Dim trackNumber As Integer
							Integer.TryParse(track.GetTagValue(TagCode.TrackNo), trackNumber)
							outputName = track.Path.GetNameWithoutExtension() & "_Track" & trackNumber.ToString("00")
						Else
							outputName = track.Path.GetNameWithoutExtension()
						End If
					End If
					' CodecLookup.rdh, just stored from sourceFolderOption, picks the source
					' folder over the destination folder.
					item._outputPath = TempFiles.ShortenPath(If(CodecLookup.rdh, track.Path.GetDirectory(), destinationFolder), outputName & Me.selectedCodec.FilePath)
					If Me.selectedCodec.IsModified Then
						' Inserts ".lossy" before the extension, so "song.ext" becomes
						' "song.lossy.ext".
						item._outputPath = TempFiles.ShortenPath(item._outputPath.GetDirectory(), item._outputPath.GetNameWithoutExtension() & ".lossy" & item._outputPath.GetExtension())
					End If
					' One clash abandons the whole click: items built so far are dropped and the
					' controls stay enabled.
					If item._outputPath = track.Path Then
						MessageDialog.ShowError(Localiser.GetText("Cvt.msg.Omcfhsfas", "One or more converted files will have the same filename as the source file. You need to change your output filename settings."))
						Return
					End If
				End If
				item._copyTags = Me.replayGainCheckBox.Checked
				If item._copyTags Then
					If Me.trackGainOption.aoju Then
						item._tagScope = SourceKind.Track
					Else
						item._tagScope = SourceKind.Album
					End If
				End If
				item._album = DirectCast(Me.settingsComboBox.aoif, AlbumTrack)
				' _sampleRate stays at its default unless resampling is both available and ticked.
				If Me.resampleCheckBox.GetEnabled() AndAlso Me.resampleCheckBox.Checked Then
					item._sampleRate = 44100
				End If
				If Me.updateTagsCheckBox.Checked Then
					item._outputMode = OutputMode.UpdateTags
				Else
					item._outputMode = OutputMode.Overwrite
				End If
				item._embedArt = Me.embedArtworkOption.aoju
				item._index = index
				item._track = track
				conversionItems.Add(item)
			End If
		Next
		' Nothing checked means no run starts and the dialog stays open.
		If conversionItems.Count = 0 Then
			StatusReporter.ikj(Localiser.GetText("Cvt.msg.Nofico", "No files converted"))
			Return
		End If
		Me.Cursor = Cursors.WaitCursor
		Me._isConverting = True
		Me.addToInboxCheckBox.EnabledFlag = False
		Me.destinationTextBox.EnabledFlag = False
		Me.destinationTextBox.ajxr.EnabledFlag = False
		Me.useTemplateCheckBox.EnabledFlag = False
		CType(Me.namingTemplateBox, TextBoxControl).EnabledFlag = False
		Me.namingTemplateBox.ajxr.EnabledFlag = False
		Me.codecComboBox.EnabledFlag = False
		Me.settingsComboBox.EnabledFlag = False
		Me.outputPanel.EnabledFlag = False
		Me.replayGainCheckBox.EnabledFlag = False
		Me.replayGainPanel.EnabledFlag = False
		Me.updateTagsCheckBox.EnabledFlag = False
		Me.minimiseCheckBox.EnabledFlag = False
		Me.convertButton.SetEnabled(False)
		Me.convertButton.EnabledFlag = False
		Me.listForm.aokw = True
		CType(Me.cancelButton, TooltipControl).Cursor = Cursors.Default
		Me.cancelButton.Text = Localiser.agbs
		' The conversion starts only from this callback; a failed scan resets the state and closes
		' the dialog as cancelled.
		Me.updateChecker.StartScan(Me.tracks, Me.checkedItems, CodecLookup.rdf, New BoolObjectHandler(
			Sub(success As Boolean, state As Object)
				If Not success Then
					Me.ResetConvertState()
					StatusReporter.ioq()
					Me.RaiseDialogResult(DialogResult.Cancel)
					Return
				End If
				If Me.minimiseCheckBox.Checked Then
					Me.listForm.Visible = False
					Program.GetActiveForm().Activate()
				End If
				' The value is set to None for runs touching the Inbox; RestoreDestination brings
				' it back when the run ends.
				If Me.originalDestination = DestinationKind.Inbox OrElse CodecLookup.rdg Then
					AppState.ServiceHub.wh.hwi = DestinationKind.None
				End If
				Me.totalCount = conversionItems.Count
				Me.completedCount = 0
				ShellFolders.FolderWatcher.PauseWatching()
				TaskbarIntegration.SetProgressValue(0)
				' RunConversion receives conversionItems on a background thread, and
				' ConversionCompleted receives its overall result.
				Me.taskId = BackgroundRunner.ajwh(New FilterHandler(AddressOf Me.RunConversion), conversionItems, New BoolChangedHandler(AddressOf Me.ConversionCompleted), Nothing, Nothing, False, Me.listForm, Nothing)
			End Sub), Integer.MaxValue, Nothing)
	End Sub

	''' <summary>
	''' Restores only the flag, cursor and cancel text; ConversionCompleted re-enables the other
	''' controls.
	''' </summary>
	Private Sub ResetConvertState()
		Me._isConverting = False
		Me.Cursor = Cursors.Default
		Me.cancelButton.Text = Localiser.agbr
	End Sub

	''' <summary>
	''' Called from worker threads: the scroll is marshalled to the UI thread and only happens while
	''' visible; the text is stored by index before the row is redrawn.
	''' </summary>
	Private Sub SetItemStatus(ByVal index As Integer, ByVal status As String, ByVal scrollToItem As Boolean)
		If scrollToItem AndAlso Me.Visible Then
			Program.InvokeOnUi(New MethodInvoker(Sub() Me.fileList.qvc(index)))
		End If
		Me.statusMessages(index) = status
		Me.fileList.qvi(index)
	End Sub

	''' <summary>
	''' Runs ConvertItem for every item on a TaskQueue sized by the encoding thread setting; the run
	''' succeeds only if no item failed, and an abort stops every worker and returns False.
	''' </summary>
	Private Function RunConversion(ByVal state As Object) As Boolean
		Dim items As List(Of ConversionItem) = CType(state, List(Of ConversionItem))
		Dim queue As TaskQueue = New TaskQueue(AppSettings2.EncodingThreadCount, AppSettings2.EncodingPriority, False)
		Try
			queue.EnqueueTasks(New FilterHandler(AddressOf Me.ConvertItem), items, -1, Nothing, Nothing, Nothing)
			queue.WaitForWorkers()
			Return queue.FailureCount = 0
		Catch ex As Threading.ThreadAbortException
			queue.AbortAll()
		End Try
		Return False
	End Function

	Private Function ConvertItem(ByVal state As Object) As Boolean
		Dim item As ConversionItem = CType(state, ConversionItem)
		Dim track As MediaFile = item._track
		Try
			' An existing output is handled without encoding unless the mode is Overwrite:
			' UpdateTags copies tags onto it, Skip leaves it alone.
			If item._outputMode <> OutputMode.Overwrite AndAlso FileServices.FileServices.FileService.ypv(item._outputPath) Then
				Select Case item._outputMode
					Case OutputMode.UpdateTags
						StatusReporter.ikk(String.Format("Updating '{0}'", track.GetTagValue(TagCode.ArtistAndTitle)))
						Me.SetItemStatus(item._index, "Updating...", True)
						' The source's tags are copied onto the existing file while its Encoder
						' tag is kept; a cue-backed target loses its cue sheet and playback range
						' and takes the source's duration.
						Dim existingFile As MediaFile = TrackLibrary.GetTrack(item._outputPath)
						Dim tagRecord As TagChangeRecord = New TagChangeRecord(existingFile, DirectCast(Nothing, TrackSelection))
						Dim originalDuration As Duration = track.GetDurationValue()
						Dim encoder As String = existingFile.GetTagValue(TagCode.Encoder)
						track.__n9c99d82d6f764ad1bf2982d5(existingFile, True)
						existingFile.SetTagValue(TagCode.Encoder, encoder)
						If existingFile.IsCueBacked() Then
							existingFile.SetTagValue(TagCode.FileCueSheet, "")
							existingFile.Duration = originalDuration
							existingFile.SetTagValue(TagCode.PlaybackStartTime, "")
							existingFile.SetTagValue(TagCode.PlaybackEndTime, "")
						End If
						TrackLibrary.WriteTagsNow(tagRecord)
						Me.SetItemStatus(item._index, "Tags Updated", False)
					Case OutputMode.Skip
						StatusReporter.ikk(String.Format("Skipping '{0}'", track.GetTagValue(TagCode.ArtistAndTitle)))
						Me.SetItemStatus(item._index, "Skipped", True)
				End Select
				Return True
			End If
			StatusReporter.ikk(String.Format(Localiser.GetText("Cvt.msg.Co{", "Converting '{0}'"), track.GetTagValue(TagCode.ArtistAndTitle)))
			Me.SetItemStatus(item._index, Localiser.GetText("Cvt.msg.Reading...", "Reading..."), True)
			Dim artworkList As List(Of PictureInfo) = track.GetArtworkList()
			Me.SetItemStatus(item._index, Localiser.GetText("Cvt.msg.Encoding...", "Encoding..."), True)
			' A zero bit depth is re-read from a freshly opened file when gfv allows it.
			If track.GetBitDepth() = 0 AndAlso TagReader.gfv(track) Then
				track.SetBitDepth(New MediaFile(track.Path).GetBitDepth())
			End If
			' Encoding runs outside syncRoot so several items can encode in parallel.
			Dim converted As MediaFile = TagReader.ggw(item._encodeSettings, track, item._album, item._sampleRate, item._copyTags, item._tagScope, False, CodecLookup.rds)
			SyncLock Me.syncRoot
				If Not CodecLookup.rdf Then
					converted.aedy = DateTime.MinValue
				End If
				' The converted file is a standalone track, so cue-sheet and playback-range tags
				' carried from the source are removed.
				converted.ClearTag(TagCode.FileCueSheet)
				converted.SetTagValue(TagCode.PlaybackStartTime, "")
				converted.SetTagValue(TagCode.PlaybackEndTime, "")
				' With no artwork on the track, the first image from ArtworkService2 is added so
				' the output still gets one.
				If artworkList.Count = 0 Then
					Dim artwork As PictureInfo = ArtworkService2.GetArtworkImage(track, False)
					If artwork IsNot Nothing Then
						artworkList.Add(artwork)
						converted.Artwork.alxz(artwork.Descriptor)
					End If
				End If
				' Embedded art gets an empty path; a linked image under the source folder is moved
				' to the same relative place under the output folder, so Album\Scans\front.jpg
				' maps to output\Scans\front.jpg; other links are kept.
				For index As Integer = 0 To artworkList.Count - 1
					Dim link As ArtworkLink = artworkList.Item(index).Descriptor
					If item._embedArt Then
						link.EmbedMode = ArtworkSource2.EmbedInFile
						link.SetPath(FilePath2.Empty)
						converted.Artwork.alyc(index, link)
						artworkList.Item(index).Descriptor = link
					ElseIf (link.EmbedMode And ArtworkSource2.LinkToSource) = ArtworkSource2.LinkToSource AndAlso track.Path.GetDirectory().IsUnderPathString(link.GetPath()) Then
						Dim outputFolder As FolderPath = item._outputPath.GetDirectory()
						link.SetPath(TempFiles.ResolveFile(outputFolder, CStr(link.GetPath().GetRelativeTo(track.Path.GetDirectory()))))
						converted.Artwork.alyc(index, link)
						artworkList.Item(index).Descriptor = link
					End If
				Next
				converted.SetTagValue(TagCode.Lyrics, LyricsService.GetLyricsText(track))
				If item._copyTags Then
					' When ReplayGain is requested, the FileReplayGain tag is blanked.
					converted.SetTagValue(TagCode.FileReplayGain, "")
				End If
				' Any existing output file is deleted first so the rename onto the output path can
				' take that name.
				If FileServices.FileServices.FileService.ypv(item._outputPath) Then
					FileServices.FileServices.FileService.yqf(item._outputPath, False)
				End If
				Dim selection As TrackSelection = New TrackSelection()
				converted = TrackLibrary.RenameTrack(selection, converted, item._outputPath, MediaKind.Detached, New FilePath2())
				TrackLibrary.WriteTagsNow(New TagChangeRecord(converted, artworkList, selection))
				converted.ClearLyrics()
				' Replacing a library item keeps its category; otherwise the Inbox option moves it
				' to the Inbox, and failing both the file is detached from the library.
				If CodecLookup.rdf AndAlso track.IsLibraryItem() Then
					TrackLibrary.MoveTrack(converted, track.Category, New FilePath2())
				ElseIf CodecLookup.rdg Then
					TrackLibrary.MoveTrack(converted, MediaKind.Inbox, New FilePath2())
				Else
					TrackLibrary.DisconnectTrack(converted.Path)
				End If
				' Originals are queued for deletion only when the path changed; hzd gets the old
				' and new paths for non-cue files only.
				If CodecLookup.rdf AndAlso Not track.Path = converted.Path Then
					SyncLock Me.replacedFiles
						If Not track.IsCueBacked() Then
							AppState.AppHost.hzd(New KeyValuePair(Of FilePath2, FilePath2)() {
								New KeyValuePair(Of FilePath2, FilePath2)(track.Path, converted.Path)
							})
						End If
						If Not Me.failedPaths.Contains(track.Path) Then
							Me.replacedFiles(track.Path) = track
						End If
					End SyncLock
				End If
			End SyncLock
			' Interlocked keeps the count exact when several workers finish together.
			Dim doneCount As Integer = Threading.Interlocked.Increment(Me.completedCount)
			TaskbarIntegration.SetProgressValue(doneCount * 100 \ Me.totalCount)
			Me.SetItemStatus(item._index, Localiser.GetText("Cvt.msg.Done", "Done"), False)
			Return True
		Catch ex As Threading.ThreadAbortException
		Catch ex As Exception
			' A failure marks the source path and withdraws it from replacedFiles, so the original
			' is never deleted.
			SyncLock Me.replacedFiles
				Me.failedPaths.Add(track.Path)
				Me.replacedFiles.Remove(track.Path)
			End SyncLock
			Dim message As String = ex.Message
			' A missing file shows "not located" and is not logged; AutoShutdownException is also
			' kept out of the log.
			If TypeOf ex Is IO.FileNotFoundException Then
				message = Localiser.GetText("Org.msg.nolo", "not located")
			ElseIf Not TypeOf ex Is AutoShutdownException Then
				ErrorLog.WriteExceptionToLog(ex)
			End If
			Me.SetItemStatus(item._index, String.Format(Localiser.GetText("Cvt.msg.Fa-0", "Failed - {0}"), message), False)
			Return False
		End Try
		Return False
	End Function

	''' <summary>
	''' Deletes the queued originals even when the run failed, since only successful items are in
	''' replacedFiles; then closes with OK on success, or re-enables the controls by the same rules
	''' as the option handlers.
	''' </summary>
	Private Sub ConversionCompleted(ByVal state As Object, ByVal success As Boolean)
		Me._isConverting = False
		For Each replaced As MediaFile In Me.replacedFiles.Values
			TrackLibrary.DeleteTrack(replaced)
		Next
		Me.RestoreDestination()
		If CodecLookup.rdf Then
			StatusReporter.ioi(New ViewKey())
		ElseIf CodecLookup.rdg Then
			StatusReporter.ioi(New ViewKey(PlaylistKind.Inbox))
		End If
		TaskbarIntegration.ScheduleProgressReset(success, True)
		If success Then
			StatusReporter.ikj(Localiser.GetText("Cvt.msg.Ficoco", "File conversion completed"))
			Me.RaiseDialogResult(DialogResult.OK)
		ElseIf Not Me.listForm.Disposing Then
			Me.ResetConvertState()
			Me.codecComboBox.EnabledFlag = True
			Me.settingsComboBox.EnabledFlag = True
			Me.outputPanel.EnabledFlag = True
			Me.replayGainCheckBox.EnabledFlag = True
			Me.replayGainPanel.EnabledFlag = True
			Me.updateTagsCheckBox.EnabledFlag = True
			Me.minimiseCheckBox.EnabledFlag = True
			Me.addToInboxCheckBox.EnabledFlag = Not Me.replaceSourceOption.aoju
			Me.useTemplateCheckBox.EnabledFlag = Not Me.replaceSourceOption.aoju
			CType(Me.namingTemplateBox, TextBoxControl).EnabledFlag = Me.useTemplateCheckBox.Checked
			Me.namingTemplateBox.ajxr.EnabledFlag = Me.useTemplateCheckBox.Checked
			Me.destinationTextBox.EnabledFlag = Me.customFolderOption.aoju
			Me.destinationTextBox.ajxr.EnabledFlag = Me.customFolderOption.aoju
			Me.convertButton.SetEnabled(True)
			Me.convertButton.EnabledFlag = True
			Me.listForm.aokw = False
			Me.listForm.Visible = True
			Me.listForm.WindowState = FormWindowState.Normal
			Me.fileList.qvc(0)
		End If
	End Sub

	''' <summary>
	''' One track's job, built on the UI thread in ConvertButton_Click and read by a worker in
	''' ConvertItem.
	''' </summary>
	Private NotInheritable Class ConversionItem
		Public _encodeSettings As TrackSelection

		Public _track As MediaFile

		Public _index As Integer

		Public _outputPath As FilePath2

		Public _album As AlbumTrack

		Public _sampleRate As Integer

		Public _reserved As Boolean

		Public _outputMode As OutputMode

		Public _copyTags As Boolean

		Public _tagScope As SourceKind

		Public _embedArt As Boolean

	End Class
End Class

''' <summary>
''' Holds an optional source track and a fixed array of tag entries, and renders them as readable
''' text.
''' </summary>
Friend NotInheritable Class TagSpecification
	Public ReadOnly _sourceTrack As MediaFile

	Public ReadOnly _tags() As TagEntry

	''' <summary>
	''' Shared by every instance and reset at the start of each ToString call.
	''' </summary>
	Private Shared ReadOnly builder As New Text.StringBuilder(256)

	''' <summary>
	''' Entries are sorted only when there is no source track; otherwise the caller's order is kept.
	''' </summary>
	Public Sub New(ByVal sourceTrack As MediaFile, ByVal tags As List(Of TagEntry))
		Me._sourceTrack = sourceTrack
		If sourceTrack Is Nothing Then
			tags.Sort(New TagOrderComparer())
		End If
		Me._tags = tags.ToArray()
	End Sub

	''' <summary>
	''' Equal neighbouring tags share one label: Artist a, Artist b, Genre x gives "Artist=a, b |
	''' Genre=x", using TagCache labels; an unsorted repeat later on gets its label again.
	''' </summary>
	Public Overrides Function ToString() As String
		TagSpecification.builder.Length = 0
		Dim lastTag As TagCode = TagCode.None
		For index As Integer = 0 To Me._tags.Length - 1
			Dim tag As TagCode = Me._tags(index).alzx
			If TagSpecification.builder.Length > 0 Then
				TagSpecification.builder.Append(If(tag = lastTag, ", ", " | "))
			End If
			If tag <> lastTag Then
				lastTag = tag
				Dim target As Text.StringBuilder = TagSpecification.builder
				Dim labelTag As TagCode
				Select Case tag
					' Split and people variants are labelled with their base tag's name.
					Case TagCode.GenreSplits
						labelTag = TagCode.Genre
					Case TagCode.ComposerPeople
						labelTag = TagCode.Composer
					Case TagCode.ArtistPeople
						labelTag = TagCode.Artist
					Case Else
						labelTag = tag
				End Select
				target.Append(TagCache.GetTagInfo(labelTag))
				TagSpecification.builder.Append("="c)
			End If
			TagSpecification.builder.Append(Me._tags(index).alzy)
		Next
		Return TagSpecification.builder.ToString()
	End Function

	''' <summary>
	''' Orders by the tag's numeric code, then by value ignoring case, so entries for the same tag
	''' end up next to each other for ToString.
	''' </summary>
	Private NotInheritable Class TagOrderComparer
		Inherits Comparer(Of TagEntry)

		Public Overrides Function Compare(ByVal x As TagEntry, ByVal y As TagEntry) As Integer
			Dim result As Integer
			If x.alzx <> y.alzx Then
				result = CInt(x.alzx) - CInt(y.alzx)
			Else
				result = String.Compare(x.alzy, y.alzy, StringComparison.OrdinalIgnoreCase)
			End If
			Return result
		End Function

	End Class
End Class
