' Runs the auto-tag dialog. It shows the tracks in a grid with check boxes, saves the chosen
' options, and then runs a background pass. The pass fills in tags, artwork or lyrics from web
' lookups or from a filename template, writes each changed track back and reports a status for
' each row. StartButton_Click first verifies the files, then starts RunAutoTag, or BuildPreview
' for a template preview. Their Finished callbacks restore the controls and either close the
' dialog or keep it open. _tracks, _checked and the grid rows share one row index. _changedTags is
' rebuilt for each track and decides whether that track is written; it is locked because a lyrics
' lookup can add to it from a second thread. Artwork results are cached per album key, so the
' tracks of one album cause a single search.
Imports System.Net
Imports System.Threading
Imports System.Xml
Imports MusicBee.Media

Partial Friend NotInheritable Class AutoTagDialog

    ''' <summary>
    ''' True from a Start click until the preview or auto-tag callback finishes. CancelButton_Click
    ''' reads it so that it resets taskbar progress only when a run was under way.
    ''' </summary>
    Public _isRunning As Boolean
    ''' <summary>
    ''' Rows of the grid in order. _checked, _previewResults and the status cells use the same
    ''' position. In single-track mode RunAutoTag replaces the entry with the edited clone.
    ''' </summary>
    Public _tracks As List(Of MediaFile)
    ''' <summary>
    ''' Artwork query of the latest lookup in RunAutoTag. It is reset to Nothing before each track
    ''' and on cancel, and on a cache hit it is restored from the cached entry.
    ''' </summary>
    Public LastQuery As QueryContext
    ''' <summary>
    ''' Count of tracks that ended with at least one changed tag. CancelButton_Click sets it to -1,
    ''' a value the counting in RunAutoTag never produces.
    ''' </summary>
    Public _updatedCount As Integer = 0
    Private ReadOnly _hostDialog As ProcessingDialog
    ''' <summary>
    ''' Chooses the path taken through RunAutoTag. SetTrack turns FromFilenameEdit into
    ''' FromFilename, so the rest of the code only tests for FromFilename.
    ''' </summary>
    Private _mode As AutoTagMode
    Private _isDisposed As Boolean = False
    ''' <summary>
    ''' Per-run switches. The constructor turns tags, artwork and lyrics on, LoadOptions overwrites
    ''' them from settings, and in Track mode StartButton_Click derives artwork and lyrics again
    ''' from the chosen update fields.
    ''' </summary>
    Private ReadOnly _options As New AutoTagOptions()
    ''' <summary>
    ''' Set by SetTrack. In Track mode it starts the run without a click. It sends status text to
    ''' statusLabel instead of the grid, skips saving dialog options, and relaxes the missing-only
    ''' and release-type rules.
    ''' </summary>
    Private _singleTrackMode As Boolean
    Private _taskId As Integer = 0
    ''' <summary>
    ''' One flag per row, kept in step with the grid by TrackList_ItemCheck. RunAutoTag and
    ''' BuildPreview skip rows whose flag is False.
    ''' </summary>
    Private _checked As Boolean()
    Private _previewResults As String()
    ''' <summary>
    ''' Tag codes changed on the current track. It is cleared before each track and whenever a track
    ''' fails, and a non-empty list is what makes RunAutoTag keep or write the clone.
    ''' </summary>
    Private ReadOnly _changedTags As New List(Of TagCode)()
    ''' <summary>
    ''' Outcome flags for the current track, all reset before each web lookup. RunAutoTag turns them
    ''' into a status prefix or the no-match text.
    ''' </summary>
    Private _webServiceFailed As Boolean
    Private _albumNotFound As Boolean
    Private _genreNotFound As Boolean
    Private _tagsNotFound As Boolean
    Private _artworkNotFound As Boolean
    Private _lyricsNotFound As Boolean
    ''' <summary>
    ''' Set by any failure on a track. When True, AutoTagFinished reports completion with errors and
    ''' keeps the dialog open instead of closing with OK.
    ''' </summary>
    Private _hadErrors As Boolean = False
    ''' <summary>
    ''' Artwork results keyed by GetAlbumKey, failed lookups included (stored with no picture).
    ''' Later tracks of the same album reuse the result instead of searching again. Entries are only
    ''' added for tracks that have an album.
    ''' </summary>
    Private ReadOnly _lookupCache As New Dictionary(Of Long, CachedLookup)()
    ''' <summary>
    ''' Tracks written during a multi-track run. They are handed to Program.UpdateTracks in one call
    ''' when the run ends.
    ''' </summary>
    Private ReadOnly _updatedTracks As New List(Of MediaFile)()
    ''' <summary>
    ''' Number of ticked rows, counted at the start of RunAutoTag. Together with _processedCount it
    ''' sets the taskbar progress percentage.
    ''' </summary>
    Private _totalToProcess As Integer
    Private _processedCount As Integer
    ''' <summary>
    ''' Checks the tracks before any work starts. Its callback carries out the rest of
    ''' StartButton_Click.
    ''' </summary>
    Private ReadOnly _fileChecker As New FileUpdateChecker()
    Private ReadOnly _checkColumn As New GridControlBase.ListColumn()
    Private ReadOnly _nameColumn As New GridControlBase.ListColumn()
    Private ReadOnly _statusColumn As New GridControlBase.ListColumn()
    ''' <summary>
    ''' Shared by the one-time message box and the error-provider text beside the identification
    ''' check box.
    ''' </summary>
    Private ReadOnly _identifyWarning As String = Localiser.GetText("tTag.msg.IatfidssiN", "Identifying a track from its digital sound signature is NOT 100% accurate. It is recommended only to use this option on tracks where the artist and track title are unknown")

    ''' <summary>
    ''' Builds the three grid columns in a fixed order. Status is column 2, and every GetCell(2)
    ''' call and the header rename in FromFilename mode rely on that position. Options start with
    ''' tags, artwork and lyrics turned on.
    ''' </summary>
    Public Sub New(ByVal hostDialog As ProcessingDialog, ByVal mode As AutoTagMode)
        _hostDialog = hostDialog
        _mode = mode
        InitializeComponent()

        _checkColumn.HeaderText = ""
        _checkColumn.SetFixedWidth(CheckBoxControl2.TextInset)
        _nameColumn.ColumnName = "fileNameColumn"
        _nameColumn.HeaderText = "name"
        _nameColumn.Width = 335
        _statusColumn.ColumnName = "fileStatusColumn"
        _statusColumn.HeaderText = "status"
        _statusColumn.Width = 135
        trackList.Columns = New GridControlBase.ListColumn() {_checkColumn, _nameColumn, _statusColumn}

        Localiser.ApplyTranslations("tTag", Me.Controls)

        ResizeAndTheme()
        startButton.ApplyButtonType(ArrangeMode.Proceed)
        cancelButton.ApplyButtonType(ArrangeMode.Cancel)
        _options.FetchTags = True
        _options.FetchArtwork = True
        _options.FetchLyricsOption = True

        ' Check changes go through TrackList_ItemCheck, so _checked follows the grid and Lyrics
        ' mode can refuse a check.
        trackList.AddItemCheckHandler(New ItemCheckEventHandler(AddressOf TrackList_ItemCheck))
        AddHandler startButton.Click, AddressOf StartButton_Click
        AddHandler cancelButton.Click, AddressOf CancelButton_Click
    End Sub

    ''' <summary>
    ''' Copies the saved auto-tag choices into _options, replacing the defaults set by the
    ''' constructor.
    ''' </summary>
    Public Sub LoadOptions()
        _options.IdentifyTrack = TagSettings.AutoTagSettings.IdentifyTrack
        _options.FetchTags = TagSettings.AutoTagSettings.RetrieveTags
        _options.FetchArtwork = TagSettings.AutoTagSettings.RetrieveArtwork
        _options.FetchLyricsOption = TagSettings.AutoTagSettings.RetrieveLyrics
    End Sub

    ''' <summary>
    ''' Sets the host's accept and cancel buttons. In Track mode with a single track it starts a run
    ''' at once. In Artwork mode with folder-thumbnail storage it closes the dialog with Cancel when
    ''' one folder would need to hold the pictures of two albums.
    ''' </summary>
    Public Sub CheckAlbumFolders()
        _hostDialog.CancelButton = cancelButton
        _hostDialog.AcceptButton = startButton
        ' Single-track Track mode skips the Start click: the wait cursor is shown, the cancel
        ' button becomes Stop and RunAutoTag starts straight away.
        If _singleTrackMode AndAlso _mode = AutoTagMode.Track Then
            Me.Cursor = Cursors.WaitCursor
            cancelButton.Cursor = Cursors.Default
            cancelButton.Text = Localiser.StopText
            _taskId = BackgroundRunner.StartTask(New FilterHandler(AddressOf RunAutoTag), Nothing, New BoolChangedHandler(AddressOf AutoTagFinished), Nothing, Nothing, False, _hostDialog, Nothing)
            Return
        End If
        ' The folder check only applies when pictures are stored as a folder thumbnail, because
        ' then all tracks in one folder share one picture.
        If _mode = AutoTagMode.Artwork AndAlso (TagSettings.ArtworkSettings.PictureLocations And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
            Me.Update()
            Dim hasMultipleAlbums As Boolean = False
            Dim index As Integer
            Dim track As MediaFile
            ' Maps each folder to the first album seen in it, with paths compared through
            ' PathComparer and album names compared ignoring case. Example: 'Blue' and 'blue' in
            ' one folder count as one album, while 'Blue' and 'Red' set hasMultipleAlbums.
            Dim folderAlbums As New Dictionary(Of FolderPath, String)(PathComparer.Instance)
            Dim libraryTrack As MediaFile
            For index = 0 To _tracks.Count - 1
                track = _tracks(index)
                Dim folderAlbum As String = Nothing
                If Not folderAlbums.TryGetValue(track.Path.GetDirectory(), folderAlbum) Then
                    folderAlbums.Add(track.Path.GetDirectory(), track.GetTagValue(TagCode.Album))
                ElseIf String.Compare(track.GetTagValue(TagCode.Album), folderAlbum, StringComparison.OrdinalIgnoreCase) <> 0 Then
                    hasMultipleAlbums = True
                    Exit For
                End If
            Next
            ' A second pass over the whole library, limited to folders the selection touches,
            ' catches an unselected track of another album in the same folder. It is skipped when
            ' the selection alone already showed a clash.
            If Not hasMultipleAlbums Then
                For Each libraryTrack In AppState.GetAllTracks(False)
                    Dim albumInFolder As String = Nothing
                    If folderAlbums.TryGetValue(libraryTrack.Path.GetDirectory(), albumInFolder) AndAlso String.Compare(libraryTrack.GetTagValue(TagCode.Album), albumInFolder, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        hasMultipleAlbums = True
                        Exit For
                    End If
                Next
            End If
            If hasMultipleAlbums Then
                MessageDialog.ShowInformation(Localiser.GetText("tTag.msg.Yhmaitsf-w", "You have multiple albums in the same folder - when using folder.jpg for storing artwork, each album needs to be in its own folder. Alternatively see View/ Preferences/ Tagging to change the artwork storage method."))
                RaiseDialogResult(DialogResult.Cancel)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Track mode builds its one-row list directly, with the row ticked; other modes go through
    ''' SetTracks. In either case single-track mode is set and auto-minimise is disabled.
    ''' </summary>
    Public Sub SetTrack(ByVal track As MediaFile)
        If _mode = AutoTagMode.Track Then
            _tracks = New List(Of MediaFile)(New MediaFile() {track})
            _checked = New Boolean() {True}
        Else
            If _mode = AutoTagMode.FromFilenameEdit Then
                _mode = AutoTagMode.FromFilename
            End If
            SetTracks(New List(Of MediaFile)(New MediaFile() {track}), True)
        End If
        _singleTrackMode = True
        autoMinimiseCheckBox.SetEnabled(False)
    End Sub

    ''' <summary>
    ''' Entry point for several tracks; it passes False for the single-track flag of the overload.
    ''' </summary>
    Public Sub SetTracks(ByVal tracks As List(Of MediaFile))
        SetTracks(tracks, False)
    End Sub

    ''' <summary>
    ''' Shows the chosen update fields as a comma-separated list on tagFieldsButton and its tooltip.
    ''' An empty setting is first filled with twelve common fields.
    ''' </summary>
    Private Sub ShowUpdateFields()
        If SettingsStore.AutoTagSettings.UpdateFields.Count = 0 Then
            SettingsStore.AutoTagSettings.UpdateFields.AddRange(New TagCode() {TagCode.Artist, TagCode.Title, TagCode.Album, TagCode.Year, TagCode.Genre, TagCode.AlbumArtist, TagCode.Publisher, TagCode.Composer, TagCode.TrackNo, TagCode.TrackCount, TagCode.DiscNo, TagCode.DiscCount})
        End If

        ' Each name is prefixed with ', ' and the first two characters are cut off afterwards.
        ' Example: Artist and Title give ', Artist, Title', shown as 'Artist, Title'. HasLyrics is
        ' shown as 'Lyrics' instead of its tag name.
        Dim fieldsText As String = ""
        For Each field As TagCode In SettingsStore.AutoTagSettings.UpdateFields
            If field = TagCode.HasLyrics Then
                fieldsText &= ", Lyrics"
            Else
                fieldsText = fieldsText & ", " & TagCache.GetTagName(field)
            End If
        Next

        If fieldsText.Length = 0 Then
            DirectCast(tagFieldsButton, TextLabel).Text = ""
        Else
            DirectCast(tagFieldsButton, TextLabel).Text = fieldsText.Substring(2)
        End If
        tagFieldsButton.TooltipText = DirectCast(tagFieldsButton, TextLabel).Text
        ' The multiple-genre option is disabled and unticked unless Genre is an update field. When
        ' it is enabled, it starts ticked if the saved count is above 1.
        If Not SettingsStore.AutoTagSettings.UpdateFields.Contains(TagCode.Genre) Then
            multiGenreCheckBox.EnabledFlag = False
            multiGenreCheckBox.Checked = False
            Return
        End If
        multiGenreCheckBox.EnabledFlag = True
        multiGenreCheckBox.Checked = TagSettings.AutoTagSettings.MultiGenreCount > 1
    End Sub

    ''' <summary>
    ''' Identification needs the signature tool in the application folder; without it the box is
    ''' unticked and an explanation shown. The warning box appears only the first time the box is
    ''' ticked in each dialog instance, because a Static local in an instance method is kept per
    ''' instance. The error-provider text follows the ticked state on every change.
    ''' </summary>
    Private Sub IdentifyTrackCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Static warningShown As Boolean
        If Not FileServices.FileServices.FileService.FileExists(TempFiles.ResolveFile(CType(AppEnvironment.ApplicationFolder, FolderPath), "fpcalc.exe")) Then
            identifyTrackCheckBox.Checked = False
            MessageDialog.ShowInformation(Localiser.GetText("tTag.msg.fpcalc", "fpcalc.exe not located. The file can be downloaded from the MusicBee forum Plugins topic"))
        ElseIf identifyTrackCheckBox.Checked AndAlso Not warningShown Then
            warningShown = True
            MessageDialog.ShowInformation(_identifyWarning)
        End If
        inputErrorProvider.SetError(identifyTrackCheckBox, If(Not identifyTrackCheckBox.Checked, "", _identifyWarning))
    End Sub

    ''' <summary>
    ''' In Lyrics mode, a row whose status holds any text other than 'already has lyrics' cannot be
    ''' ticked; rows with an empty status can be. Every other change is copied into _checked by row
    ''' index.
    ''' </summary>
    Private Sub TrackList_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        Dim status As String = trackList.GetRow(e.Index).GetCell(2).GetText()
        If _mode = AutoTagMode.Lyrics AndAlso status.Length > 0 AndAlso status <> Localiser.GetText("tTag.msg.alhaly", "already has lyrics") Then
            e.NewValue = CheckState.Unchecked
            Return
        End If
        _checked(e.Index) = e.NewValue <> CheckState.Unchecked
    End Sub

    ''' <summary>
    ''' Edits the update-field list in place through the selection form, then refreshes the label
    ''' and the multiple-genre option from that list.
    ''' </summary>
    Private Sub TagFieldsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using selectionForm As New TagSelectionForm(New Point(_hostDialog.Left + 10, _hostDialog.Top + 30))
            selectionForm.SetSelectedTags(SettingsStore.AutoTagSettings.UpdateFields, True)
            selectionForm.ShowDialog(Me)
        End Using
        ShowUpdateFields()
    End Sub

    Private Sub MinPictureSizeCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        minPictureSizeTextBox.EnabledFlag = minPictureSizeCheckBox.Checked
    End Sub

    ''' <summary>
    ''' The four release-type boxes can only be edited while the restriction is ticked.
    ''' StartButton_Click saves their values either way.
    ''' </summary>
    Private Sub ReleaseTypeRestrictCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim enabled As Boolean = releaseTypeRestrictCheckBox.Checked
        releaseTypeAlbumCheckBox.EnabledFlag = enabled
        releaseTypeLiveCheckBox.EnabledFlag = enabled
        releaseTypeRemixCheckBox.EnabledFlag = enabled
        releaseTypeCompilationCheckBox.EnabledFlag = enabled
    End Sub

    ''' <summary>
    ''' The count box is read-only unless multiple genres are wanted; StartButton_Click ignores its
    ''' text when the option is unticked.
    ''' </summary>
    Private Sub MultiGenreCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        multiGenreCountTextBox.IsReadOnly = Not multiGenreCheckBox.Checked
    End Sub

    ''' <summary>
    ''' One button serves three roles, chosen by its current caption: Proceed or Apply Changes start
    ''' RunAutoTag, and Preview starts BuildPreview. Before either, the tracks go through the file
    ''' checker, and nothing runs until its callback reports success. A failed check clears the
    ''' status and closes the dialog with Cancel.
    ''' </summary>
    Private Sub StartButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        _isRunning = True
        Me.Cursor = Cursors.WaitCursor
        trackList.Cursor = Cursors.WaitCursor
        cancelButton.Text = Localiser.StopText
        DirectCast(cancelButton, TooltipControl).Cursor = Cursors.Default
        _fileChecker.StartScan(_tracks, Nothing, CodecLookup.VerifyFiles, New BoolObjectHandler(
            Sub(filesOk As Boolean, state As Object)
                If Not filesOk Then
                    StatusReporter.ClearStatus()
                    _isRunning = False
                    RaiseDialogResult(DialogResult.Cancel)
                    Return
                End If
                ' The captions compared here are localised, so the captions set by PreviewFinished
                ' and CancelButton_Click are what switch this handler between preview and apply.
                Dim buttonText As String = startButton.Text
                If buttonText = Localiser.GetText("Main.btn.Proceed", "Proceed") OrElse buttonText = Localiser.GetText("tTag.btn.ApCh", "Apply Changes") Then
                    autoMinimiseCheckBox.EnabledFlag = False
                    startButton.EnabledFlag = False
                    ' Single-track runs save no dialog options except the filename template, which
                    ' ApplyFilenameTemplate reads from settings.
                    If _singleTrackMode Then
                        If _mode = AutoTagMode.FromFilename Then
                            TagSettings.AutoTagSettings.FilenameTemplate.SetPattern(DirectCast(templateBox, TextBoxControl).Text)
                        End If
                    Else
                        Select Case _mode
                            Case AutoTagMode.Track
                                ' Identification overwrites tags that already have values, so
                                ' missing-only is switched off and the user must confirm. Any
                                ' answer other than Yes returns here without starting a run.
                                If identifyTrackCheckBox.Checked AndAlso missingOnlyCheckBox.Checked Then
                                    missingOnlyCheckBox.Checked = False
                                    If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("tTag.msg.Btiethv", "Because track identification is ticked, any tags that have a value will be overwritten. Track identification is not 100% accurate so some files may be mistagged. Click OK to proceed."), MessageBoxButtons.OKCancel, DialogResult.No) <> DialogResult.Yes Then
                                        Return
                                    End If
                                End If
                                _options.IdentifyTrack = identifyTrackCheckBox.Checked
                                SettingsStore.AutoTagSettings.MissingOnly = missingOnlyCheckBox.Checked
                                ' In Track mode, artwork and lyrics are fetched only when their
                                ' codes are in the update-field list, whatever LoadOptions set.
                                _options.FetchArtwork = SettingsStore.AutoTagSettings.UpdateFields.Contains(TagCode.Artwork)
                                _options.FetchLyricsOption = SettingsStore.AutoTagSettings.UpdateFields.Contains(TagCode.HasLyrics)
                                SettingsStore.AutoTagSettings.ReleaseTypeRestrict = releaseTypeRestrictCheckBox.Checked
                                SettingsStore.AutoTagSettings.ReleaseTypeAlbum = releaseTypeAlbumCheckBox.Checked
                                SettingsStore.AutoTagSettings.ReleaseTypeLive = releaseTypeLiveCheckBox.Checked
                                SettingsStore.AutoTagSettings.ReleaseTypeRemix = releaseTypeRemixCheckBox.Checked
                                SettingsStore.AutoTagSettings.ReleaseTypeCompilation = releaseTypeCompilationCheckBox.Checked
                                ' TryParse writes straight into the saved count. An unticked box,
                                ' text that does not parse, or a value of 1 or less all leave 1,
                                ' which UpdateTag treats as a single genre. Example: '3' keeps 3,
                                ' while 'abc' or '0' give 1.
                                If Not multiGenreCheckBox.Checked OrElse Not Integer.TryParse(multiGenreCountTextBox.Text, TagSettings.AutoTagSettings.MultiGenreCount) OrElse TagSettings.AutoTagSettings.MultiGenreCount <= 1 Then
                                    TagSettings.AutoTagSettings.MultiGenreCount = 1
                                End If
                            Case AutoTagMode.Lyrics
                                ' The manual-search box may be absent; the saved choice then stays
                                ' as it was.
                                If manualLyricsSearchCheckBox IsNot Nothing Then
                                    SettingsStore.AutoTagSettings.AllowManualLyricsSearch = manualLyricsSearchCheckBox.Checked
                                End If
                            Case AutoTagMode.Artwork
                                ' The minimum picture size follows the same pattern: 0 when the
                                ' box is unticked or the text does not parse, otherwise the typed
                                ' number.
                                If Not minPictureSizeCheckBox.Checked OrElse Not Integer.TryParse(minPictureSizeTextBox.Text, TagSettings.ArtworkSettings.MinPictureSize) Then
                                    TagSettings.ArtworkSettings.MinPictureSize = 0
                                End If
                            Case AutoTagMode.FromFilename
                                trackList.Columns(2).HeaderText = Localiser.GetText("tTag.msg.Status", "Status")
                                TagSettings.AutoTagSettings.FilenameTemplate.SetPattern(DirectCast(templateBox, TextBoxControl).Text)
                        End Select
                        Settings.AutoMinimiseForm = autoMinimiseCheckBox.Checked
                        ' Multi-track runs mark the host as busy and can hide it behind the active
                        ' form. AutoTagFinished makes it visible again when the run aborts or ends
                        ' with errors.
                        _hostDialog.IsProcessing = True
                        If autoMinimiseCheckBox.Checked Then
                            _hostDialog.Visible = False
                            Program.GetActiveForm().Activate()
                        End If
                    End If
                    ' Single and multi-track runs both start here; AutoTagFinished is called when
                    ' RunAutoTag returns.
                    _taskId = BackgroundRunner.StartTask(New FilterHandler(AddressOf RunAutoTag), Nothing, New BoolChangedHandler(AddressOf AutoTagFinished), Nothing, Nothing, False, _hostDialog, Nothing)
                    Return
                End If
                ' The template is saved and its editor locked, so the preview and a later Apply
                ' use the same pattern; Start Over unlocks it again.
                If buttonText = Localiser.GetText("tTag.btn.Preview", "Preview") Then
                    TagSettings.AutoTagSettings.FilenameTemplate.SetPattern(DirectCast(templateBox, TextBoxControl).Text)
                    DirectCast(templateBox, TextBoxControl).EnabledFlag = False
                    templateBox.LinkedButton.EnabledFlag = False
                    _taskId = BackgroundRunner.StartTask(New FilterHandler(AddressOf BuildPreview), Nothing, New BoolChangedHandler(AddressOf PreviewFinished), Nothing, Nothing, False, _hostDialog, Nothing)
                End If
            End Sub), Integer.MaxValue, Nothing)
    End Sub

    ''' <summary>
    ''' Dry run of the filename template on a clone of each ticked row, so no track changes. For
    ''' each tag the template reports, the new value is listed only if it differs ordinally from the
    ''' current one, giving strings such as 'title=Song; artist=Band'. Unticked rows get '-' and
    ''' rows with no differences get 'no changes'. Returns False if an exception ends the loop.
    ''' </summary>
    Private Function BuildPreview(ByVal state As Object) As Boolean
        Dim index As Integer
        Dim tagIndex As Integer
        Dim tag As TagCode
        Dim newValue As String
        Try
            _previewResults = New String(_tracks.Count - 1) {}
            Dim previewTrack As MediaFile
            For index = 0 To _tracks.Count - 1
                If Not _checked(index) Then
                    _previewResults(index) = "-"
                Else
                    ' _changedTags collects the template's output for each track, so it must be
                    ' cleared before each clone.
                    _changedTags.Clear()
                    previewTrack = _tracks(index).Clone()
                    ApplyFilenameTemplate(previewTrack)
                    For tagIndex = 0 To _changedTags.Count - 1
                        tag = _changedTags(tagIndex)
                        newValue = previewTrack.GetTagValue(tag)
                        If String.Compare(_tracks(index).GetTagValue(tag), newValue, StringComparison.Ordinal) <> 0 Then
                            If _previewResults(index) Is Nothing Then
                                _previewResults(index) = TagCache.GetTagName(tag).ToLower() & "=" & newValue
                            Else
                                _previewResults(index) &= "; " & TagCache.GetTagName(tag).ToLower() & "=" & newValue
                            End If
                        End If
                    Next
                    If _previewResults(index) Is Nothing Then
                        _previewResults(index) = Localiser.GetText("tTag.msg.noch", "no changes")
                    End If
                End If
            Next
            Return True
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Copies each preview string into the status column. It then relabels the buttons, so the next
    ''' Start click applies the template and Cancel becomes Start Over.
    ''' </summary>
    Private Sub PreviewFinished(ByVal sender As Object, ByVal success As Boolean)
        _isRunning = False
        trackList.BeginUpdate()
        For index As Integer = 0 To _tracks.Count - 1
            trackList.GetRow(index).GetCell(2).SetText(_previewResults(index))
        Next
        trackList.EndUpdate()
        Me.Cursor = Cursors.Default
        trackList.Cursor = Cursors.Default
        cancelButton.Text = Localiser.GetText("tTag.btn.StOv", "Start Over")
        startButton.Text = Localiser.GetText("tTag.btn.ApCh", "Apply Changes")
    End Sub

    ''' <summary>
    ''' Background body of an auto-tag run. For each ticked row it works on a clone and may first
    ''' identify the track from its sound signature. Depending on _mode it then searches the web for
    ''' recording, release, artwork and lyrics data, applies the filename template, or fetches only
    ''' artwork or only lyrics. Changes go through UpdateTag into _changedTags. Returns True when
    ''' the loop completes, and False when an exception escapes or the thread is aborted.
    ''' </summary>
    Private Function RunAutoTag(ByVal state As Object) As Boolean
        Dim searchResult As ArtSearchService.AlbumSearchResult
        Dim track As MediaFile
        Dim index As Integer
        Dim releaseInfo As TrackEntry2
        Dim picture As PictureInfo
        Dim albumMatches As List(Of ArtSearchService.AlbumSearchResult)
        Dim notFoundText As String
        Dim bestMatch As ArtSearchService.AlbumSearchResult
        Dim lyricsThread As Thread
        Dim foundPicture As PictureInfo
        Dim trackMatches As List(Of ArtSearchService.AlbumSearchResult)
        Dim releaseTypes As List(Of String)
        Dim trackIndex As Integer
        Dim albumIndex As Integer
        Dim checkIndex As Integer
        Dim webError As String
        Dim resultPrefix As String
        Dim currentPicture As PictureInfo
        Dim artworkList As List(Of PictureInfo)
        Dim matchFailed As Boolean
        Dim releaseTypeFilter As String()
        Dim artist As String
        Dim title As String
        Dim statusText As String
        Dim changedNames As String
        Dim selection As TrackSelection
        Dim missingTags As Boolean
        Dim analysingText As String
        Dim errorText As String
        Dim searchingText As String
        Dim albumKey As Long
        Dim resultText As String
        Dim writeToFile As Boolean
        Dim changeRecord As TagChangeRecord
        Dim album As String
        Dim cached As CachedLookup = Nothing
        Try
            TaskbarIntegration.SetProgressValue(0)
            _updatedCount = 0
            _totalToProcess = 0
            _processedCount = 0
            ' Only ticked rows count toward the total, so the progress divisor is at least 1
            ' whenever a ticked row reaches the progress update.
            For checkIndex = 0 To _checked.Length - 1
                If _checked(checkIndex) Then
                    _totalToProcess += 1
                End If
            Next
            _hadErrors = False
            ' One selection object is shared by every change record written in this run.
            selection = New TrackSelection(Localiser.GetText("Main.menu.AubyTr", "Auto-Tag by Track"))
            For index = 0 To _tracks.Count - 1
                track = _tracks(index)
                picture = Nothing
                If _checked(index) Then
                    ' Artwork mode leaves tracks that already have a picture alone but still
                    ' counts them as processed.
                    If _mode = AutoTagMode.Artwork AndAlso track.Artwork.Count > 0 Then
                        _processedCount += 1
                    Else
                        matchFailed = False
                        LastQuery = Nothing
                        ' Working on a clone leaves the row's track untouched until the changes
                        ' are either discarded or written.
                        track = track.Clone()
                        _changedTags.Clear()
                        Try
                            If _mode = AutoTagMode.Artwork Then
                                ' An artwork search needs an album artist plus an album or a
                                ' title; otherwise the row gets an error status and is skipped.
                                If track.GetTagValue(TagCode.AlbumArtist).Length = 0 OrElse (Not track.HasAlbum() AndAlso Not track.HasTagValue(TagCode.Title)) Then
                                    _hadErrors = True
                                    Program.InvokeOnUi(New StatusCallback(AddressOf SetStatus), New Object() {index, Localiser.GetText("tTag.msg.AaAoTar", "Artist and Album or Title are required")})
                                    Continue For
                                End If
                                searchResult = New ArtSearchService.AlbumSearchResult()
                            ElseIf _mode <> AutoTagMode.FromFilename Then
                                ' Signature identification runs when artist or title is missing,
                                ' or when identification is ticked in Track mode. A failed
                                ' identification stops the track only if those tags were missing;
                                ' otherwise the existing artist and title are searched.
                                missingTags = Not track.HasTagValue(TagCode.Artist) OrElse Not track.HasTagValue(TagCode.Title)
                                If missingTags OrElse (_mode = AutoTagMode.Track AndAlso _options.IdentifyTrack) Then
                                    BackgroundRunner.ReportStatus(String.Format(Localiser.GetText("tTag.msg.Adssf", "Analysing digital sound signature for '{0}'"), track.Path))
                                    If _singleTrackMode Then
                                        analysingText = Localiser.GetText("tTag.msg.Pwatdsott", "Please wait, analysing the digital signature of this track...")
                                    Else
                                        analysingText = Localiser.GetText("tTag.msg.Ansi", "Analysing signature...")
                                    End If
                                    Program.InvokeOnUi(New StatusCallback(AddressOf SetStatus), New Object() {index, analysingText})
                                    searchResult = ArtSearchService.SignatureLookup.Identify(track)
                                    If searchResult.Status <> "OK" AndAlso missingTags Then
                                        _hadErrors = True
                                        Program.InvokeOnUi(New StatusCallback(AddressOf SetStatus), New Object() {index, Localiser.GetText("tTag.msg.Utittfidss", "Unable to identify the track from it's digital sound signature")})
                                        Continue For
                                    End If
                                Else
                                    searchResult = New ArtSearchService.AlbumSearchResult()
                                End If
                            End If
                        Catch ex As ThreadAbortException
                        Catch ex As Exception
                            ' An identification exception does not skip the track. The failure is
                            ' shown, then an empty result lets the web search continue with the
                            ' current tags.
                            ErrorLog.WriteExceptionToLog(ex)
                            _hadErrors = True
                            searchResult = New ArtSearchService.AlbumSearchResult()
                            If _singleTrackMode Then
                                errorText = String.Format(Localiser.GetText("tTag.msg.Utidssbotf", "Unable to identify digital sound signature because of the following error:{0}"), Environment.NewLine & ex.Message)
                            Else
                                errorText = String.Format(Localiser.GetText("tTag.msg.FUtitwe", "Failed: Unable to identify track with error '{0}'"), ex.Message)
                            End If
                            Program.InvokeOnUi(New StatusCallback(AddressOf SetFailedStatus), New Object() {index, errorText})
                        End Try
                        If _mode <> AutoTagMode.FromFilename Then
                            BackgroundRunner.ReportStatus(String.Format(Localiser.GetText("tTag.msg.Sewe{", "Searching web '{0}'"), track.GetTagValue(TagCode.ArtistAndTitle)))
                            If _singleTrackMode Then
                                searchingText = Localiser.GetText("tTag.msg.Pwswfttd", "Please wait, searching web for track tag data...")
                            Else
                                searchingText = Localiser.GetText("tTag.msg.Searching...", "Searching...")
                            End If
                            Program.InvokeOnUi(New StatusCallback(AddressOf SetStatus), New Object() {index, searchingText})
                        End If
                        ' The outcome flags and the prefix are reset for each track, so one
                        ' track's failures never appear in another track's status.
                        webError = Nothing
                        _webServiceFailed = False
                        _albumNotFound = False
                        _tagsNotFound = False
                        _genreNotFound = False
                        _artworkNotFound = False
                        _lyricsNotFound = False
                        resultPrefix = ""
                        Try
                            Select Case _mode
                                Case AutoTagMode.Track
                                    ' A successful identification replaces artist and title first,
                                    ' so the search below uses the identified names.
                                    If String.Compare(searchResult.Status, "OK", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        If searchResult.Tags(TagCode.Artist).Length > 0 Then
                                            UpdateTag(track, TagCode.Artist, searchResult.Tags(TagCode.Artist))
                                        End If
                                        If searchResult.Tags(TagCode.Title).Length > 0 Then
                                            UpdateTag(track, TagCode.Title, searchResult.Tags(TagCode.Title))
                                        End If
                                    End If
                                    ' Release types narrow the search only in multi-track runs
                                    ' with the restriction on and at least one type ticked;
                                    ' otherwise no filter is passed.
                                    If Not SettingsStore.AutoTagSettings.ReleaseTypeRestrict OrElse _singleTrackMode Then
                                        releaseTypeFilter = Nothing
                                    Else
                                        releaseTypes = New List(Of String)()
                                        If SettingsStore.AutoTagSettings.ReleaseTypeAlbum Then
                                            releaseTypes.Add("Album")
                                        End If
                                        If SettingsStore.AutoTagSettings.ReleaseTypeLive Then
                                            releaseTypes.Add("Live")
                                        End If
                                        If SettingsStore.AutoTagSettings.ReleaseTypeRemix Then
                                            releaseTypes.Add("Remix")
                                        End If
                                        If SettingsStore.AutoTagSettings.ReleaseTypeCompilation Then
                                            releaseTypes.Add("Compilation")
                                        End If
                                        If releaseTypes.Count = 0 Then
                                            releaseTypeFilter = Nothing
                                        Else
                                            releaseTypeFilter = releaseTypes.ToArray()
                                        End If
                                    End If
                                    album = track.GetTagValue(TagCode.Album)
                                    artist = track.GetPrimaryArtistKey()
                                    title = track.GetTagValue(TagCode.Title)
                                    ' SearchRecordings returns two lists: index 0 holds album
                                    ' matches and index 1 holds track matches. Both are filtered
                                    ' from the end, so RemoveAt never shifts items not yet
                                    ' visited. Only results whose artist and title pass
                                    ' TextUtilities.EqualsIgnoringArticles against the track are
                                    ' kept.
                                    Dim searchResults As List(Of ArtSearchService.AlbumSearchResult)() = ArtSearchService.MetadataLookup.SearchRecordings(artist, title, album, releaseTypeFilter)
                                    albumMatches = searchResults(0)
                                    trackMatches = searchResults(1)
                                    For trackIndex = trackMatches.Count - 1 To 0 Step -1
                                        If Not TextUtilities.EqualsIgnoringArticles(trackMatches(trackIndex).Tags(TagCode.Artist), artist) OrElse Not TextUtilities.EqualsIgnoringArticles(trackMatches(trackIndex).Tags(TagCode.Title), title) Then
                                            trackMatches.RemoveAt(trackIndex)
                                        End If
                                    Next
                                    For albumIndex = albumMatches.Count - 1 To 0 Step -1
                                        If Not TextUtilities.EqualsIgnoringArticles(albumMatches(albumIndex).Tags(TagCode.Artist), artist) OrElse Not TextUtilities.EqualsIgnoringArticles(albumMatches(albumIndex).Tags(TagCode.Title), title) Then
                                            albumMatches.RemoveAt(albumIndex)
                                        End If
                                    Next
                                    ' No usable track match. A single-track run leaves the loop at
                                    ' once, so nothing is kept; a multi-track run clears the
                                    ' changes and marks the row as failed.
                                    If trackMatches.Count = 0 Then
                                        If _singleTrackMode Then
                                            Exit For
                                        End If
                                        matchFailed = True
                                        _changedTags.Clear()
                                        Program.InvokeOnUi(New StatusCallback(AddressOf SetFailedStatus), New Object() {index, String.Format(Localiser.GetText("tTag.msg.FNmfaom", "Failed: No match for artist '{0}' on musicbrainz.org"), track.GetTagValue(TagCode.Artist))})
                                    Else
                                        ' Without an album match, the track matches stand in. The
                                        ' track fails instead if missing-only would keep an
                                        ' existing album, or if Album is not an update field. The
                                        ' fallback list is sorted by TrackOrderComparer and the
                                        ' album of its first entry is applied.
                                        If albumMatches.Count = 0 Then
                                            If (SettingsStore.AutoTagSettings.MissingOnly AndAlso track.HasAlbum() AndAlso Not _singleTrackMode) OrElse Not SettingsStore.AutoTagSettings.UpdateFields.Contains(TagCode.Album) Then
                                                If _singleTrackMode Then
                                                    Exit For
                                                End If
                                                matchFailed = True
                                                _changedTags.Clear()
                                                Program.InvokeOnUi(New StatusCallback(AddressOf SetFailedStatus), New Object() {index, String.Format(Localiser.GetText("tTag.msg.FUtmnot", "Failed: Unable to match name of track"))})
                                                Exit Select
                                            End If
                                            albumMatches = trackMatches
                                            ' The comparer is told whether the track's album
                                            ' artist differs from its artist. When it does, the
                                            ' comparer drops its penalties for other artists and
                                            ' for Various Artists.
                                            albumMatches.Sort(New TrackOrderComparer(String.Compare(track.GetTagValue(TagCode.AlbumArtist), track.GetTagValue(TagCode.Artist), StringComparison.OrdinalIgnoreCase) <> 0, track.GetTagValue(TagCode.Artist)))
                                            UpdateTag(track, TagCode.Album, albumMatches(0).Tags(TagCode.Album))
                                        End If
                                        ' The first remaining match provides artist, album artist
                                        ' and title, and is then passed on to the release-details
                                        ' lookup.
                                        bestMatch = albumMatches(0)
                                        UpdateTag(track, TagCode.Artist, bestMatch.Tags(TagCode.Artist))
                                        ' An album artist equal to the artist is stored as an
                                        ' empty value, so only a differing album artist is written
                                        ' to the tagged field.
                                        If String.Compare(bestMatch.Tags(TagCode.AlbumArtist), bestMatch.Tags(TagCode.Artist), StringComparison.OrdinalIgnoreCase) = 0 Then
                                            UpdateTag(track, TagCode.AlbumArtistTagged, "")
                                        Else
                                            UpdateTag(track, TagCode.AlbumArtistTagged, bestMatch.Tags(TagCode.AlbumArtist))
                                        End If
                                        UpdateTag(track, TagCode.Title, bestMatch.Tags(TagCode.Title))
                                        BackgroundRunner.ReportStatus(String.Format(Localiser.GetText("tTag.msg.Sewe{", "Searching web '{0}'"), track.GetTagValue(TagCode.ArtistAndTitle)))
                                        lyricsThread = Nothing
                                        Try
                                            ' Lyrics are fetched on a background thread while the
                                            ' release and artwork lookups run. Multi-track
                                            ' missing-only runs skip tracks that already have any
                                            ' lyrics. The Finally block below waits for the
                                            ' thread.
                                            If _options.FetchLyricsOption AndAlso Not track.HasLyricsN() Then
                                                If _singleTrackMode OrElse Not SettingsStore.AutoTagSettings.MissingOnly OrElse (SettingsStore.AutoTagSettings.MissingOnly AndAlso Not track.HasAnyLyrics()) Then
                                                    lyricsThread = New Thread(New ParameterizedThreadStart(AddressOf FetchLyricsForTrack)) With {.IsBackground = True}
                                                    lyricsThread.Start(track)
                                                End If
                                            End If
                                            If _options.FetchTags OrElse _options.FetchArtwork Then
                                                albumKey = track.GetAlbumKey()
                                                If _options.FetchTags Then
                                                    releaseInfo = ArtSearchService.MetadataLookup.GetReleaseDetails(bestMatch)
                                                    UpdateTag(track, TagCode.Album, releaseInfo.Title)
                                                    If releaseInfo.Composer.Length > 0 Then
                                                        UpdateTag(track, TagCode.Composer, releaseInfo.Composer)
                                                    End If
                                                    UpdateTag(track, TagCode.Year, releaseInfo.Album)
                                                    UpdateTag(track, TagCode.Publisher, releaseInfo.Genre)
                                                    UpdateTag(track, TagCode.Genre, releaseInfo.Comment)
                                                    UpdateTag(track, TagCode.GenreSplits, releaseInfo.Notes)
                                                    UpdateTag(track, TagCode.TrackNo, bestMatch.Tags(TagCode.TrackNo))
                                                    UpdateTag(track, TagCode.TrackCount, If(releaseInfo.Entries.Count <> 0, releaseInfo.Entries.Count.ToString(), ""))
                                                    UpdateTag(track, TagCode.DiscNo, If(releaseInfo.TrackNumber = 0, "", releaseInfo.TrackNumber.ToString()))
                                                    UpdateTag(track, TagCode.DiscCount, If(releaseInfo.DiscNumber = 0, "", releaseInfo.DiscNumber.ToString()))
                                                End If
                                                ' Artwork is searched when the track has an album
                                                ' artist and an album, and one of these holds: the
                                                ' run is single-track, the track has no artwork, or
                                                ' (outside missing-only) the album artist or album
                                                ' has just changed.
                                                If _options.FetchArtwork AndAlso track.GetTagValue(TagCode.AlbumArtist).Length > 0 AndAlso track.HasAlbum() Then
                                                    If _singleTrackMode OrElse track.Artwork.Count = 0 OrElse (Not SettingsStore.AutoTagSettings.MissingOnly AndAlso (HasChangedTag(TagCode.AlbumArtistTagged) OrElse HasChangedTag(TagCode.Album))) Then
                                                        ' A cached album reuses its stored picture or its
                                                        ' stored failure, so each album is searched only
                                                        ' once per run.
                                                        If _lookupCache.TryGetValue(albumKey, cached) Then
                                                            picture = cached.RestoreResult()
                                                            If picture IsNot Nothing Then
                                                                AddChangedTag(TagCode.Artwork)
                                                            Else
                                                                _artworkNotFound = True
                                                            End If
                                                            LastQuery = cached.Query
                                                        Else
                                                            Try
                                                                LastQuery = ArtSearchService.ArtworkSearchApi.FindArtwork(track.GetCoreTagEntries())
                                                                If LastQuery Is Nothing OrElse LastQuery.Source.IsEmpty() Then
                                                                    foundPicture = Nothing
                                                                    _artworkNotFound = True
                                                                Else
                                                                    ' The found picture is added to the clone quietly.
                                                                    ' It counts as a change only when it differs from
                                                                    ' the first existing picture, and then it takes over
                                                                    ' that picture's embed mode and path.
                                                                    foundPicture = New PictureInfo(PictureType.FrontCover, LastQuery.Source)
                                                                    ArtworkService.TryAddArtworkQuietly(track, foundPicture)
                                                                    If LastQuery IsNot Nothing AndAlso Not _singleTrackMode Then
                                                                        LastQuery.Source = Nothing
                                                                    End If
                                                                    currentPicture = track.GetFirstArtwork()
                                                                    If currentPicture Is Nothing OrElse Not PictureInfo.AreEqual(currentPicture.Data, foundPicture.Data) Then
                                                                        If currentPicture IsNot Nothing Then
                                                                            foundPicture.Descriptor.EmbedMode = currentPicture.Descriptor.EmbedMode
                                                                            foundPicture.Descriptor.SetPath(currentPicture.Descriptor.GetPath())
                                                                        End If
                                                                        picture = foundPicture
                                                                        AddChangedTag(TagCode.Artwork)
                                                                    End If
                                                                End If
                                                                ' Results are cached only for tracks with an album,
                                                                ' and a lookup that found nothing is cached with no
                                                                ' picture.
                                                                If track.HasAlbum() Then
                                                                    _lookupCache.Add(albumKey, New CachedLookup(foundPicture, LastQuery))
                                                                End If
                                                            Catch ex As Exception
                                                                _artworkNotFound = True
                                                            End Try
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Catch ex As ThreadAbortException
                                        Catch ex As WebException
                                            ' Web and XML failures in the release or artwork step
                                            ' are recorded but do not fail the track. Changes made
                                            ' before the failure can still be written, with the
                                            ' error as a status prefix.
                                            _webServiceFailed = True
                                            webError = ex.Status.ToString()
                                        Catch ex As XmlException
                                            _webServiceFailed = True
                                            webError = Nothing
                                        Finally
                                            ' If the lyrics thread is still running after up to
                                            ' five seconds, lyrics are marked as not found and the
                                            ' thread is aborted.
                                            If lyricsThread IsNot Nothing AndAlso lyricsThread.IsAlive Then
                                                If matchFailed Then
                                                    lyricsThread.Abort()
                                                ElseIf Not lyricsThread.Join(5000) Then
                                                    _lyricsNotFound = True
                                                    lyricsThread.Abort()
                                                End If
                                            End If
                                        End Try
                                        ' Multi-track runs build a prefix for the status alert:
                                        ' either the web error or the list of missing parts.
                                        ' Example: with genre and artwork missing, notFoundText is
                                        ' ', Genre, Album Picture', and Substring(1) leaves '
                                        ' Genre, Album Picture tags were not found. '.
                                        If Not _singleTrackMode Then
                                            If _webServiceFailed Then
                                                If webError Is Nothing Then
                                                    resultPrefix = "Web-service returned invalid data. "
                                                Else
                                                    resultPrefix = "Web-service failed with error:" & webError & ". "
                                                End If
                                            ElseIf _albumNotFound OrElse _genreNotFound OrElse _artworkNotFound OrElse _lyricsNotFound Then
                                                notFoundText = ""
                                                If _genreNotFound Then
                                                    notFoundText &= ", Genre"
                                                End If
                                                If _lyricsNotFound Then
                                                    notFoundText &= ", Lyrics"
                                                End If
                                                If _albumNotFound Then
                                                    notFoundText &= ", Album"
                                                End If
                                                If _artworkNotFound Then
                                                    notFoundText &= ", Album Picture"
                                                End If
                                                resultPrefix = notFoundText.Substring(1) & " tags were not found. "
                                            End If
                                            If _changedTags.Count > 0 Then
                                                resultText = Localiser.GetText("tTag.msg.Updated", "Updated")
                                            Else
                                                resultText = Localiser.GetText("tTag.msg.Noch", "No changes")
                                            End If
                                            Program.InvokeOnUi(New StatusCallback(AddressOf SetStatus), New Object() {index, resultText})
                                        End If
                                    End If
                                ' The template writes straight into the clone and records the tags
                                ' it set.
                                Case AutoTagMode.FromFilename
                                    ApplyFilenameTemplate(track)
                                Case Else
                                    ' Artwork and Lyrics modes each run one lookup. The status is
                                    ' Updated when something changed, the no-match text when a
                                    ' lookup came back empty, and No changes otherwise.
                                    Select Case _mode
                                        Case AutoTagMode.Artwork
                                            picture = FindAlbumArtwork(track)
                                        Case AutoTagMode.Lyrics
                                            FetchLyrics(track)
                                    End Select
                                    If _changedTags.Count > 0 Then
                                        statusText = Localiser.GetText("tTag.msg.Updated", "Updated")
                                    ElseIf _lyricsNotFound OrElse _artworkNotFound OrElse _genreNotFound OrElse _tagsNotFound Then
                                        statusText = Localiser.NoMatchText
                                    Else
                                        statusText = Localiser.GetText("tTag.msg.Noch", "No changes")
                                    End If
                                    Program.InvokeOnUi(New StatusCallback(AddressOf SetStatus), New Object() {index, statusText})
                            End Select
                        Catch ex As ThreadAbortException
                        Catch ex As WebException
                            ' Any exception in the lookup step discards the track's changes, so
                            ' nothing half-done is written, and ReportFailure marks the row as
                            ' failed.
                            _changedTags.Clear()
                            ReportFailure(index, ex, String.Format(Localiser.GetText("tTag.msg.Wfwe-pta", "Web-service failed with error: {0} - please try again."), ex.Status.ToString()))
                        Catch ex As XmlException
                            _changedTags.Clear()
                            ReportFailure(index, ex, Localiser.GetText("tTag.msg.Wrid-pta", "Web-service returned invalid data - please try again."))
                        Catch ex As Exception
                            _changedTags.Clear()
                            ErrorLog.WriteExceptionToLog(ex)
                            ReportFailure(index, ex, Nothing)
                        End Try
                        ' Single-track runs only put the edited clone in place of the row and
                        ' write nothing here; multi-track runs write at once.
                        If _changedTags.Count > 0 Then
                            If _singleTrackMode Then
                                _tracks(index) = track
                            Else
                                Try
                                    ' writeToFile stays True unless every change lives outside the
                                    ' audio file. That covers: Artwork mode with a non-embedded
                                    ' first picture, Lyrics mode with lyrics stored outside the
                                    ' file, and a Track run whose only change is a non-embedded
                                    ' picture or lyrics stored outside the file. In those cases
                                    ' the record is marked as already applied before WriteTagsNow.
                                    writeToFile = True
                                    If _mode = AutoTagMode.Artwork AndAlso track.Artwork.Count > 0 AndAlso Not track.Artwork(0).IsEmbeddedInFile() Then
                                        writeToFile = False
                                    ElseIf Not ((_mode <> AutoTagMode.Lyrics OrElse TagSettings.LyricsSettings.Location = TagStorage.EmbedInFile) AndAlso (_mode <> AutoTagMode.Track OrElse _changedTags.Count <> 1 OrElse ((_changedTags(0) <> TagCode.Artwork OrElse picture Is Nothing OrElse picture.Descriptor.IsEmbeddedInFile()) AndAlso (_changedTags(0) <> TagCode.HasLyrics OrElse TagSettings.LyricsSettings.Location = TagStorage.EmbedInFile)))) Then
                                        writeToFile = False
                                    End If
                                    ' A new picture is made primary and placed first in the
                                    ' artwork list given to the record, replacing any existing
                                    ' first entry.
                                    If picture Is Nothing Then
                                        changeRecord = New TagChangeRecord(track, selection)
                                    Else
                                        track.Artwork.SetPrimary(picture.Descriptor)
                                        artworkList = track.GetArtworkList()
                                        If artworkList.Count = 0 Then
                                            artworkList.Add(picture)
                                        Else
                                            artworkList(0) = picture
                                        End If
                                        changeRecord = New TagChangeRecord(track, artworkList, selection)
                                    End If
                                    If Not writeToFile Then
                                        changeRecord._wasApplied = True
                                    End If
                                    TrackLibrary.WriteTagsNow(changeRecord)
                                    ' Outside Artwork mode, the status alert is the prefix
                                    ' followed by the display names of the changed tags;
                                    ' Substring(1) drops the leading comma.
                                    If _mode = AutoTagMode.Artwork Then
                                        track.SetTagValue(TagCode.StatusAlert, Localiser.GetText("tTag.msg.Taphbu", "The album picture has been updated."))
                                    Else
                                        changedNames = ""
                                        For Each changedTag As TagCode In _changedTags
                                            changedNames = changedNames & ", " & TagCache.GetTagInfo(changedTag).DisplayName
                                        Next
                                        track.SetTagValue(TagCode.StatusAlert, resultPrefix & Localiser.GetText("tTag.msg.Tfthbu", "The following tags have been updated: ") & changedNames.Substring(1))
                                    End If
                                    _updatedTracks.Add(track)
                                Catch ex As Exception
                                    ' A write failure is shown on the row, and the track is not
                                    ' added to _updatedTracks.
                                    Program.InvokeOnUi(New StatusCallback(AddressOf SetFailedStatus), New Object() {index, "Failed: " & ex.Message})
                                End Try
                            End If
                            _updatedCount += 1
                        End If
                        _processedCount += 1
                        ' Example: with 3 ticked rows, after the first one the progress is 1 * 100
                        ' \ 3 = 33, and after the last it is 100.
                        TaskbarIntegration.SetProgressValue(_processedCount * 100 \ _totalToProcess)
                    End If
                End If
            Next
            Return True
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Marks the run as having errors and shows the message on the row. With no message given, the
    ''' exception text is used: a longer sentence for the single-track label, or 'Error: ' plus the
    ''' text for a grid row.
    ''' </summary>
    Private Sub ReportFailure(ByVal index As Integer, ByVal ex As Exception, ByVal message As String)
        _hadErrors = True
        If message Is Nothing Then
            If _singleTrackMode Then
                message = Localiser.GetText("tTag.msg.Afwae", "Auto-tag failed with an exception:") & Environment.NewLine & ex.Message
            Else
                message = "Error: " & ex.Message
            End If
        End If
        Program.InvokeOnUi(New StatusCallback(AddressOf SetFailedStatus), New Object() {index, message})
    End Sub

    ''' <summary>
    ''' Completion callback. Written tracks are passed to Program.UpdateTracks even if the dialog
    ''' has been disposed; the rest touches controls and is skipped in that case. A clean run shows
    ''' a summary and closes with OK. An aborted run, or one with errors, shows the reason, restores
    ''' cursors and the Cancel caption, clears the busy flag and makes the host visible again.
    ''' </summary>
    Private Sub AutoTagFinished(ByVal sender As Object, ByVal success As Boolean)
        If _updatedTracks.Count > 0 Then
            Program.UpdateTracks(_updatedTracks, TagCode.None, False)
        End If
        If Not _isDisposed Then
            _isRunning = False
            TaskbarIntegration.ScheduleProgressReset(success, True)
            Try
                If success AndAlso Not _hadErrors Then
                    Dim message As String
                    If _updatedCount = 0 Then
                        ' In Lyrics mode, with one track, nothing updated and manual search
                        ' allowed, a web search for the quoted artist and title plus 'lyrics' is
                        ' opened in the browser. Both values are escaped with
                        ' Uri.EscapeDataString.
                        If _mode = AutoTagMode.Lyrics AndAlso _tracks.Count = 1 AndAlso SettingsStore.AutoTagSettings.AllowManualLyricsSearch Then
                            Browser.OpenUrl(CType("http://www.google.com/search?q=%22" & Uri.EscapeDataString(_tracks(0).GetTagValue(TagCode.Artist)) & "%22+%22" & Uri.EscapeDataString(_tracks(0).GetTagValue(TagCode.Title)) & "%22+lyrics", FilePath2), False)
                        End If
                        message = Localiser.GetText("tTag.msg.Acwnu", "Auto-tag completed with no updates")
                    ElseIf _singleTrackMode Then
                        message = Localiser.GetText("tTag.msg.Ausuco", "Auto-tag successfully completed")
                    Else
                        message = String.Format(Localiser.GetText("tTag.msg.Acwu", "Auto-tag completed with {0} updated"), TextUtilities.FormatCount(CountKind.Tracks, _updatedCount))
                    End If
                    BackgroundRunner.ShowFinalStatus(message)
                    _updatedCount = _changedTags.Count
                    RaiseDialogResult(DialogResult.OK)
                ElseIf Not _hostDialog.Disposing Then
                    Dim failureText As String
                    If Not success Then
                        failureText = Localiser.GetText("tTag.msg.Auab", "Auto-tag aborted")
                    Else
                        failureText = Localiser.GetText("tTag.msg.Acwe", "Auto-tag completed with errors")
                    End If
                    BackgroundRunner.ShowFinalStatus(failureText)
                    Me.Cursor = Cursors.Default
                    trackList.Cursor = Cursors.Default
                    cancelButton.Text = Localiser.CancelText
                    _hostDialog.IsProcessing = False
                    _hostDialog.Visible = True
                    MessageDialog.ShowInformation(failureText)
                End If
            Catch ex As Exception
                ' Errors raised while updating the controls are reported through
                ' ErrorLog.ShowStartupError instead of escaping the callback.
                ErrorLog.ShowStartupError(ex, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Artwork-mode lookup, tried in this order: the cached result for the album key, a picture
    ''' GetArtworkImage already finds for the track, then a web search if the track has an album
    ''' artist. Each picture found is recorded as an Artwork change, and a miss sets
    ''' _artworkNotFound. Results are cached for tracks with an album, failed searches included, so
    ''' the next track of that album does not search again.
    ''' </summary>
    Private Function FindAlbumArtwork(ByVal track As MediaFile) As PictureInfo
        ArtworkService2.ResetTrackArtwork(track)
        Dim picture As PictureInfo = Nothing
        Dim query As QueryContext
        Dim foundPicture As PictureInfo
        Dim albumKey As Long = track.GetAlbumKey()
        Dim existingPicture As PictureInfo
        Dim cached As CachedLookup = Nothing
        If _lookupCache.TryGetValue(albumKey, cached) Then
            picture = cached.RestoreResult()
            If picture Is Nothing Then
                _artworkNotFound = True
            Else
                _changedTags.Add(TagCode.Artwork)
            End If
        Else
            existingPicture = ArtworkService2.GetArtworkImage(track, True)
            If existingPicture IsNot Nothing Then
                If track.HasAlbum() Then
                    _lookupCache.Add(albumKey, New CachedLookup(existingPicture, Nothing))
                End If
                picture = existingPicture
                _changedTags.Add(TagCode.Artwork)
            ElseIf track.GetTagValue(TagCode.AlbumArtist).Length = 0 Then
                _artworkNotFound = True
            Else
                foundPicture = Nothing
                query = Nothing
                Try
                    query = ArtSearchService.ArtworkSearchApi.FindArtwork(track.GetCoreTagEntries())
                    If query Is Nothing OrElse query.Source.IsEmpty() Then
                        _artworkNotFound = True
                    Else
                        foundPicture = New PictureInfo(PictureType.FrontCover, query.Source)
                        ArtworkService.TryAddArtworkQuietly(track, foundPicture)
                        picture = foundPicture
                        _changedTags.Add(TagCode.Artwork)
                    End If
                Catch ex As Exception
                    _artworkNotFound = True
                End Try
                If track.HasAlbum() Then
                    _lookupCache.Add(albumKey, New CachedLookup(foundPicture, query))
                End If
            End If
        End If
        Return picture
    End Function

    ''' <summary>
    ''' Lyrics mode needs both artist and title; without them the track counts as not found and no
    ''' search is made.
    ''' </summary>
    Private Sub FetchLyrics(ByVal track As MediaFile)
        If Not track.HasTagValue(TagCode.Artist) OrElse Not track.HasTagValue(TagCode.Title) Then
            _lyricsNotFound = True
            Return
        End If
        FetchLyricsForTrack(track)
    End Sub

    ''' <summary>
    ''' Takes the track as Object so it can also serve as a ParameterizedThreadStart. Stored lyrics
    ''' are used when LoadStoredLyrics returns some; otherwise the online provider is asked.
    ''' Synchronised text goes to the synchronised tag only for MP3 files; plain text, and any other
    ''' file type, goes to the lyrics tag. Folder-file storage saves the lyrics beside the track
    ''' instead. Any exception only marks lyrics as not found.
    ''' </summary>
    Private Sub FetchLyricsForTrack(ByVal state As Object)
        Try
            Dim track As MediaFile = DirectCast(state, MediaFile)
            Dim lyrics As LyricsDocument = If(LyricsService.LoadStoredLyrics(track, True), ArtSearchService.OnlineLyricsProvider.FetchLyrics(track))
            If lyrics IsNot Nothing Then
                Dim isSynchronised As Boolean = LrcParser.IsLrc(lyrics.GetRawText())
                ' Locked because in Track mode this runs on its own thread while RunAutoTag uses
                ' the same list through UpdateTag, HasChangedTag and AddChangedTag.
                SyncLock _changedTags
                    Select Case TagSettings.LyricsSettings.Location
                        Case TagStorage.EmbedInFile
                            _changedTags.Add(TagCode.HasLyrics)
                            If Not isSynchronised OrElse TagReader.GetFileType(track.Path) <> FileType.Mp3 Then
                                track.SetTagValue(TagCode.Lyrics, lyrics.GetRawText())
                            Else
                                track.SetTagValue(TagCode.SynchronisedLyrics, lyrics.GetRawText())
                            End If
                        Case TagStorage.FolderFile
                            _changedTags.Add(TagCode.HasLyrics)
                            LyricsService.SaveAutoLyrics(track, lyrics.GetRawText())
                    End Select
                    ' The lyric flags are set for any storage choice, but HasLyrics is recorded as
                    ' a change only for the two choices above.
                    track.SetLyricsFlags(Not isSynchronised, isSynchronised)
                End SyncLock
            End If
        Catch ex As Exception
            _lyricsNotFound = True
        End Try
    End Sub

    ''' <summary>
    ''' The template edits the track itself; the tag codes it returns are recorded as changes.
    ''' </summary>
    Private Sub ApplyFilenameTemplate(ByVal track As MediaFile)
        _changedTags.AddRange(TagSettings.AutoTagSettings.FilenameTemplate.ApplyTo(track))
    End Sub

    ''' <summary>
    ''' Locked read of _changedTags, used where the lyrics thread may be adding to it.
    ''' </summary>
    Private Function HasChangedTag(ByVal tag As TagCode) As Boolean
        SyncLock _changedTags
            Return _changedTags.Contains(tag)
        End SyncLock
    End Function

    ''' <summary>
    ''' Locked add to _changedTags, the counterpart of HasChangedTag.
    ''' </summary>
    Private Sub AddChangedTag(ByVal tag As TagCode)
        SyncLock _changedTags
            _changedTags.Add(tag)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies a value only if its field is an update field and the value differs ordinally from
    ''' the current one. With missing-only set, only an empty tag receives a non-empty value. A
    ''' Nothing value is ignored. AlbumArtistTagged and GenreSplits are looked up in the field list
    ''' as AlbumArtist and Genre, but read and written under their own codes.
    ''' </summary>
    Private Sub UpdateTag(ByVal track As MediaFile, ByVal tag As TagCode, ByVal value As String)
        If value IsNot Nothing Then
            Dim fieldTag As TagCode
            Select Case tag
                Case TagCode.AlbumArtistTagged
                    fieldTag = TagCode.AlbumArtist
                Case TagCode.GenreSplits
                    fieldTag = TagCode.Genre
                    ' GenreSplits holds genres separated by the null character. With a limit of 1
                    ' or only one genre, the value becomes empty; above the limit, the list is cut
                    ' short. Example: 'Rock', 'Pop', 'Jazz' with a limit of 2 keeps 'Rock' and
                    ' 'Pop'.
                    Dim genres As String() = value.Split(New Char(0) {})
                    If TagSettings.AutoTagSettings.MultiGenreCount <= 1 OrElse genres.Length <= 1 Then
                        value = ""
                    ElseIf genres.Length > TagSettings.AutoTagSettings.MultiGenreCount Then
                        Array.Resize(genres, TagSettings.AutoTagSettings.MultiGenreCount)
                        value = TextUtilities.JoinWithChar(genres, ChrW(0))
                    End If
                Case Else
                    fieldTag = tag
            End Select
            SyncLock _changedTags
                If SettingsStore.AutoTagSettings.UpdateFields.Contains(fieldTag) AndAlso String.Compare(track.GetTagValue(tag), value, StringComparison.Ordinal) <> 0 Then
                    If Not SettingsStore.AutoTagSettings.MissingOnly OrElse (track.GetTagValue(tag).Length = 0 AndAlso value.Length > 0) Then
                        _changedTags.Add(tag)
                        track.SetTagValue(tag, value)
                    End If
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Single-track runs and index -1 write to statusLabel. Otherwise the text goes to column 2 of
    ''' the row, or is appended when it starts with '&amp;', whose first character is then dropped.
    ''' The row is then redrawn and scrolled into view. Any exception is swallowed, so a status
    ''' update never fails the background run.
    ''' </summary>
    Private Sub SetStatus(ByVal index As Integer, ByVal text As String)
        Try
            If _singleTrackMode OrElse index = -1 Then
                statusLabel.Text = text
            Else
                If text(0) <> "&"c Then
                    trackList.GetRow(index).GetCell(2).SetText(text)
                Else
                    Dim cell As GridControlBase.CellEditor = trackList.GetRow(index).GetCell(2)
                    cell.SetText(cell.GetText() & text.Substring(1))
                End If
                trackList.InvalidateRow(index)
                trackList.EnsureRowVisible(index)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Besides the text, a failed grid row is unticked. In single-track mode the Stop caption
    ''' returns to Cancel and the wait cursor is cleared.
    ''' </summary>
    Private Sub SetFailedStatus(ByVal index As Integer, ByVal text As String)
        If _singleTrackMode OrElse index = -1 Then
            cancelButton.Text = Localiser.CancelText
            Me.Cursor = Cursors.Default
        Else
            trackList.SetRowChecked(index, False)
        End If
        SetStatus(index, text)
    End Sub

    ''' <summary>
    ''' After a preview the button reads Start Over, and a click only unlocks the template and
    ''' restores the Preview and Cancel captions. Otherwise it resets taskbar progress if a run is
    ''' going, clears LastQuery, sets _updatedCount to -1 and closes with Cancel.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If cancelButton.Text = Localiser.GetText("tTag.btn.StOv", "Start Over") Then
            DirectCast(templateBox, TextBoxControl).EnabledFlag = True
            templateBox.LinkedButton.EnabledFlag = True
            startButton.Text = Localiser.GetText("tTag.btn.Preview", "Preview")
            cancelButton.Text = Localiser.CancelText
            Return
        End If
        If _isRunning Then
            TaskbarIntegration.ScheduleProgressReset(False, True)
        End If
        LastQuery = Nothing
        _updatedCount = -1
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Switches for what RunAutoTag looks up: signature identification, release tags, artwork and
    ''' lyrics.
    ''' </summary>
    Private NotInheritable Class AutoTagOptions
        Public IdentifyTrack As Boolean
        Public FetchTags As Boolean
        Public FetchArtwork As Boolean
        Public FetchLyricsOption As Boolean
    End Class

    ''' <summary>
    ''' Cached picture bytes are kept in a temp file. The in-memory clone has its data removed once
    ''' the save succeeds, and DeleteTempFile is called for every entry on Dispose.
    ''' </summary>
    Private NotInheritable Class CachedLookup
        ''' <summary>
        ''' Artwork query stored with the result; RunAutoTag copies it back into LastQuery on a
        ''' cache hit.
        ''' </summary>
        Public Query As QueryContext
        Private ReadOnly _picture As PictureInfo
        Private _tempFile As FilePath2 = FilePath2.Empty

        ''' <summary>
        ''' Only a picture that has data is cloned and saved. A Nothing or empty picture leaves
        ''' _picture unset, and RestoreResult then returns Nothing, so a failed lookup is cached as
        ''' a failure.
        ''' </summary>
        Public Sub New(ByVal picture As PictureInfo, ByVal lookupQuery As QueryContext)
            Query = lookupQuery
            If picture IsNot Nothing AndAlso picture.Data.HasData() Then
                _picture = picture.Clone()
                _tempFile = TempFiles.CreateTempFile(".tmp")
                Try
                    ImageLoader.SaveToFile(_picture.Data, _tempFile)
                    _picture.Data = Nothing
                Catch ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Each call returns a fresh clone with the data reloaded. If the save failed, the clone keeps
        ''' the data held in memory. If the load failed, the clone comes back without data.
        ''' </summary>
        Public Function RestoreResult() As PictureInfo
            Dim result As PictureInfo
            If _picture Is Nothing Then
                result = Nothing
            Else
                Dim restored As PictureInfo = _picture.Clone()
                If Not restored.Data.HasData() AndAlso Not _tempFile.IsEmpty() Then
                    Try
                        restored.Data = ImageLoader.LoadFromFile(_tempFile)
                    Catch ex As Exception
                    End Try
                End If
                result = restored
            End If
            Return result
        End Function

        ''' <summary>
        ''' An empty path means no picture was saved, so there is nothing to delete.
        ''' </summary>
        Public Sub DeleteTempFile()
            If Not _tempFile.IsEmpty() Then
                FileServices.FileServices.FileService.DeleteFile(_tempFile, True)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Orders fallback track matches so the preferred release sorts first. Each result gets a rank:
    ''' 9999 for Various Artists, 9998 with no usable year, otherwise the year, plus 1000 when the
    ''' artist differs from the track's. The Various Artists and other-artist rules are off when the
    ''' track's album artist differs from its artist. The lower rank sorts first, and ties are
    ''' broken by album name ignoring case.
    ''' </summary>
    Private NotInheritable Class TrackOrderComparer
        Implements IComparer(Of ArtSearchService.AlbumSearchResult)

        Private ReadOnly _artist As String
        Private ReadOnly _albumArtistDiffers As Boolean

        Public Sub New(ByVal albumArtistDiffers As Boolean, ByVal artist As String)
            _artist = artist
            _albumArtistDiffers = albumArtistDiffers
        End Sub

        Public Function Compare(ByVal x As ArtSearchService.AlbumSearchResult, ByVal y As ArtSearchService.AlbumSearchResult) As Integer Implements IComparer(Of ArtSearchService.AlbumSearchResult).Compare
            Dim result As Integer
            Dim xRank As Integer
            ' Example with the album artist equal to the artist 'Band': a 1994 release by 'Band'
            ' ranks 1994, a 1990 release by another artist ranks 2990, an undated one 9998 and a
            ' Various Artists one 9999, and the sort gives them in that order.
            If Not _albumArtistDiffers AndAlso String.Compare(x.Tags(TagCode.Artist), "Various Artists", StringComparison.OrdinalIgnoreCase) = 0 Then
                xRank = 9999
            ElseIf x.Tags(TagCode.Year).Length = 0 OrElse Not Integer.TryParse(x.Tags(TagCode.YearOnly), xRank) Then
                xRank = 9998
            ElseIf Not _albumArtistDiffers AndAlso String.Compare(x.Tags(TagCode.Artist), _artist, StringComparison.OrdinalIgnoreCase) <> 0 Then
                xRank += 1000
            End If
            Dim yRank As Integer
            If Not _albumArtistDiffers AndAlso String.Compare(y.Tags(TagCode.Artist), "Various Artists", StringComparison.OrdinalIgnoreCase) = 0 Then
                yRank = 9999
            ElseIf y.Tags(TagCode.Year).Length = 0 OrElse Not Integer.TryParse(y.Tags(TagCode.YearOnly), yRank) Then
                yRank = 9998
            ElseIf Not _albumArtistDiffers AndAlso String.Compare(y.Tags(TagCode.Artist), _artist, StringComparison.OrdinalIgnoreCase) <> 0 Then
                yRank += 1000
            End If
            If xRank <> yRank Then
                result = xRank - yRank
            Else
                result = String.Compare(x.Tags(TagCode.Album), y.Tags(TagCode.Album), StringComparison.OrdinalIgnoreCase)
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Signature of SetStatus and SetFailedStatus, used to pass a row index and text through
    ''' Program.InvokeOnUi from the background run.
    ''' </summary>
    Private Delegate Sub StatusCallback(ByVal index As Integer, ByVal text As String)
End Class
