' Event handlers for a tag editor panel, plus the code that builds and fills a second page of
' extra tag fields. The fields are: original artist and album, original year, quality, tempo, bpm,
' mood, occasion, keywords, language, and 20 custom tag slots. Edits flow from each control's
' Validated or selection-changed handler into ApplyTagValue for the shared _currentFile, usually
' only when the change comes from the user or the panel is loaded. ApplyTabLayout must run first:
' it creates the controls and parks them in _extraControls and _scrollerControls. ShowContentPane
' later moves them onto the page, and DisposeControls frees them only while they are still parked.
' ClearFields2 and LoadFieldValues reset or fill the same controls, with custom slots mapped to
' screen positions through GetDisplayIndex.
Imports MusicBee.Media

Partial Friend NotInheritable Class TagEditorPanel2
    Inherits ThemedUserControl

#Region "Controls"

    ''' <summary>
    ''' Casts sender to ImageBox, so it must only be wired to one. It returns two things through
    ''' ByRef: a snapshot of that image and the current file's combined artist-and-title tag value.
    ''' </summary>
    Private Sub GetArtistAndTitle(ByVal sender As Object, ByRef picture As PictureInfo, ByRef text As String)
        picture = CType(sender, ImageBox).CreateSnapshot()
        text = _currentFile.GetTagValue(TagCode.ArtistAndTitle)
    End Sub

    ''' <summary>
    ''' Marks the panel dirty and ticks the rating check box so the field shows as edited. It then
    ''' stores the slider value scaled by 20, so a slider at 3.5 writes 70. The write is skipped
    ''' when no file is loaded.
    ''' </summary>
    Private Sub OnRatingSliderChanged(ByVal sender As Object, ByVal e As EventArgs)
        SetDirty(True)
        _ratingSlider.State = ArtworkRenderer.Edited
        _ratingCheck.Checked = True
        If _currentFile IsNot Nothing Then
            _currentFile.SetRating(CInt(_ratingSlider.Value * 20))
        End If
    End Sub

    ''' <summary>
    ''' Only acts when album ratings are entered by hand; with auto-calculation on, slider moves are
    ''' ignored here.
    ''' </summary>
    Private Sub OnAlbumRatingChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not TagSettings.TagWriteSettings.AutoCalcAlbumRatings Then
            SetDirty(True)
            ' Rule to check that all files that comprise the album are being edited before an album rating can be applied
            Dim fileCount As Integer
            ' A file with no album counts as a one-file album, so editing it alone always passes
            ' the check below.
            If Not _currentFile.HasAlbum() Then
                fileCount = 1
            Else
                ' Counts the library files whose album key matches the current file's, using a
                ' single-tag query built from the current album key.
                fileCount = AppState.QueryFiles(New PlaylistCriteria(New TagCondition(CType(108, TagCode), _currentFile.GetAlbumKey().ToString())), False).Count
            End If
            ' For example, an album of 12 files with 10 selected shows the error, while 12
            ' selected clears it. The rating is written either way.
            If fileCount <= _selectedTracks.Count Then
                _errorProvider.SetError(_albumRatingSlider, "")
            Else
                _errorProvider.SetError(_albumRatingSlider, Localiser.GetText("Tag.msg.Nafitaabe-", "Not all files in the album are being edited - you need to apply the album rating to all the individual files in the album."))
            End If
            _albumRatingSlider.State = ArtworkRenderer.Edited
            _albumRatingCheck.Checked = True
            ' A zero or positive slider value is stored times 20 (4 becomes "80"). A negative
            ' value clears the album rating tag.
            If Not _albumRatingSlider.Value < 0 Then
                _currentFile.SetTagValue(TagCode.RatingAlbum, CInt(_albumRatingSlider.Value * 20).ToString())
            Else
                _currentFile.SetTagValue(TagCode.RatingAlbum, "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only for files that can carry a video kind. The write is guarded by _isLoaded so that
    ''' setting the box while loading neither dirties the panel nor rewrites the file. The
    ''' relabelling below still runs during loading.
    ''' </summary>
    Private Sub OnMediaTypeChanged(ByVal sender As Object, ByVal e As EventArgs)
        If TagReader.SupportsVideoKind(_currentFile) Then
            If _isLoaded Then
                SetDirty(True)
                _mediaTypeCheck.Checked = True
                _currentFile.SetVideoKind(_mediaTypeBox.SelectedItemIndex)
            End If
            ' The music kind shows album fields and disables season and episode. Any other kind
            ' turns the album label into a series label, disables album and album artist, and
            ' enables season and episode.
            If _currentFile.GetVideoKind() = RatingMode.Music Then
                _titleLabel.Text = Localiser.GetText("Tag.ctl.trti", "track title:")
                _albumLabel.Text = Localiser.GetText("Tag.ctl.album:", "album:")
                _albumEditor.SetEnabled(True)
                _albumArtistEditor.SetEnabled(True)
                _seasonLabel.SetEnabled(False)
                _seasonBox.SetEnabled(False)
                _episodeLabel.SetEnabled(False)
                _episodeBox.SetEnabled(False)
            Else
                _titleLabel.Text = Localiser.GetText("Tag.ctl.vtitle:", "video title:")
                _albumLabel.Text = Localiser.GetText("Tag.ctl.series:", "series name:")
                _albumEditor.SetEnabled(False)
                _albumArtistEditor.SetEnabled(False)
                _seasonLabel.SetEnabled(True)
                _seasonBox.SetEnabled(True)
                _episodeLabel.SetEnabled(True)
                _episodeBox.SetEnabled(True)
            End If
        End If
    End Sub

    Private Sub OnTitleMouseDown(ByVal sender As Object, ByVal e As EventArgs)
        ' When the label shows a check box, clicks inside its width belong to the box. For
        ' example, with BoxWidth 16, a click at X=10 does not toggle the flag but X=30 does.
        If Not _titleLabel.ShowCheckBox OrElse DirectCast(e, MouseEventArgs).X > CheckBoxControl2.BoxWidth Then
            ToggleTrackFlag()
        End If
    End Sub

    Private Sub OnTitleKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        ' Album files hold several virtual tracks, so typing a title warns that it applies to all
        ' of them. OnTitleValidated clears the warning again.
        If _isAlbumFile AndAlso Not _suppressTitleWarning Then
            _errorProvider.SetError(_storedTitle, Localiser.GetText("Tag.msg.Ttwatavtit", "The title will apply to all virtual tracks in this file - to amend a specific track title, use the Edit Cuesheet button"))
        End If
    End Sub

    Private Sub OnTitleValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        ' The Validated handlers in this file write back only when the change carries the User
        ' flag, so values set while loading are not reapplied as edits.
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.Title, _storedTitle.Text)
        End If
        _errorProvider.SetError(_storedTitle, "")
    End Sub

    Private Sub OnWorkValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.Work, _workBox.Text)
        End If
        _errorProvider.SetError(_workBox, "")
    End Sub

    Private Sub OnWorkEnter(ByVal sender As Object, ByVal e As EventArgs)
        ' Suggestions are fetched once, on first focus, and then kept on the control for later
        ' entries.
        If _workBox.Suggestions Is Nothing Then
            _workBox.Suggestions = AppState.GetTagSuggestions(TagCode.Work)
        End If
    End Sub

    Private Sub OnMovementNoValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.MovementNo, _movementNoBox.Text)
        End If
    End Sub

    Private Sub OnMovementCountValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.MovementCount, _movementCountBox.Text)
        End If
    End Sub

    Private Sub OnMovementNameValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.MovementName, _movementNameBox.Text)
        End If
    End Sub

    Private Sub OnArtistEnter(ByVal sender As Object, ByVal e As EventArgs)
        ' The fetched list is also handed to _artistBox so both controls share one suggestion
        ' array.
        If _artistEditor.Suggestions Is Nothing Then
            _artistEditor.Suggestions = AppState.GetTagSuggestions(TagCode.Artist)
        End If
        _artistBox.Suggestions = _artistEditor.Suggestions
    End Sub

    Private Sub OnArtistKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        If _isAlbumFile Then
            _errorProvider.SetError(_artistEditor, Localiser.GetText("Tag.msg.Tawatavtit", "The artist will apply to all virtual tracks in this file - to amend a specific track artist, use the Edit Cuesheet button"))
        End If
    End Sub

    Private Sub OnArtistValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.Artist, _artistEditor.Text)
            ' "+" shows that the file has an ArtistPeople value; a space keeps the label empty
            ' without removing it.
            _artistPeopleLabel.Text = If(_currentFile IsNot Nothing AndAlso _currentFile.HasTagValue(TagCode.ArtistPeople), "+", " ")
        End If
        ' The error is cleared only when one is set, so a normal leave does not touch the error
        ' provider.
        If _errorProvider.GetError(_artistEditor).Length > 0 Then
            _errorProvider.SetError(_artistEditor, "")
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens up and left of the mouse (80 and 120 pixels) and edits _currentFile
    ''' directly.
    ''' </summary>
    Private Sub OnArtistButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        If _currentFile IsNot Nothing Then
            _artistEditorDialog = New ArtistEditorDialog(New Point(Control.MousePosition.X - 80, Control.MousePosition.Y - 120), _currentFile, TagCode.Artist, _artistEditor.Suggestions)
            Try
                ' Text typed in the box but not yet validated is applied first, so the dialog
                ' opens on the value the user sees.
                If _artistEditor.Text <> _currentFile.GetTagValue(TagCode.Artist) Then
                    ApplyTagValue(TagCode.Artist, _artistEditor.Text)
                End If
                If _artistEditorDialog.ShowDialog(Me) = DialogResult.OK Then
                    SetDirty(True)
                    _artistPeopleEdited = True
                    ' The ArtistPeople value must be read before ApplyTagValue reapplies the
                    ' artist, then written back afterwards.
                    Dim Read As String = _currentFile.GetTagValue(TagCode.ArtistPeople) ' store artist people to restore after tidy up
                    ApplyTagValue(TagCode.Artist, _currentFile.GetTagValue(TagCode.Artist))
                    _currentFile.SetTagValue(TagCode.ArtistPeople, Read)
                    _artistPeopleLabel.Text = If(_currentFile.HasTagValue(TagCode.ArtistPeople), "+", " ")
                End If
            Finally
                ' Disposing in Finally and clearing the field means no dialog reference outlives
                ' the call, even if ShowDialog throws.
                _artistEditorDialog.Dispose()
                _artistEditorDialog = Nothing
            End Try
        End If
    End Sub

    Private Sub OnAlbumArtistEnter(ByVal sender As Object, ByVal e As EventArgs)
        If _albumArtistEditor.Suggestions Is Nothing Then
            _albumArtistEditor.Suggestions = AppState.GetTagSuggestions(TagCode.AlbumArtist)
        End If
        _albumArtistBox.Suggestions = _albumArtistEditor.Suggestions
    End Sub

    Private Sub OnAlbumArtistValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.AlbumArtistTagged, _albumArtistEditor.Text)
        End If
    End Sub

    Private Sub OnAlbumEnter(ByVal sender As Object, ByVal e As EventArgs)
        If _storedAlbum.Suggestions Is Nothing Then
            _storedAlbum.Suggestions = AppState.GetTagSuggestions(TagCode.Album)
        End If
        _albumBox.Suggestions = _storedAlbum.Suggestions
    End Sub

    Private Sub OnAlbumValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.Album, _storedAlbum.Text)
        End If
    End Sub

    Private Sub OnVideoSeasonValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.VideoSeason, _seasonBox.Text)
        End If
    End Sub

    Private Sub OnVideoEpisodeValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.VideoEpisode, _episodeBox.Text)
        End If
    End Sub

    Private Sub OnComposerEnter(ByVal sender As Object, ByVal e As EventArgs)
        If _composerLabel.Suggestions Is Nothing Then
            _composerLabel.Suggestions = AppState.GetTagSuggestions(TagCode.Composer)
        End If
        _composerBox.Suggestions = _composerLabel.Suggestions
    End Sub

    Private Sub OnComposerValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.Composer, _composerLabel.Text)
        End If
    End Sub

    Private Sub OnComposerButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Follows the artist button pattern with ComposerPeople saved and restored around the
        ' reapply. Unlike the artist button, it applies no pending box text first and updates no
        ' indicator label.
        _artistEditorDialog = New ArtistEditorDialog(New Point(Control.MousePosition.X - 80, Control.MousePosition.Y - 120), _currentFile, TagCode.Composer, _composerLabel.Suggestions)
        Try
            If _artistEditorDialog.ShowDialog(Me) = DialogResult.OK Then
                SetDirty(True)
                Dim Read As String = _currentFile.GetTagValue(TagCode.ComposerPeople) ' store composer people to restore after tidy up
                ApplyTagValue(TagCode.Composer, _currentFile.GetTagValue(TagCode.Composer))
                _currentFile.SetTagValue(TagCode.ComposerPeople, Read)
            End If
        Finally
            _artistEditorDialog.Dispose()
            _artistEditorDialog = Nothing
        End Try
    End Sub

    Private Sub OnConductorEnter(ByVal sender As Object, ByVal e As EventArgs)
        If _conductorBox.Suggestions Is Nothing Then
            _conductorBox.Suggestions = AppState.GetTagSuggestions(TagCode.Conductor)
        End If
    End Sub

    Private Sub OnConductorValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.Conductor, _conductorBox.Text)
        End If
    End Sub

    Private Sub OnPublisherEnter(ByVal sender As Object, ByVal e As EventArgs)
        If _publisherBox.Suggestions Is Nothing Then
            _publisherBox.Suggestions = AppState.GetTagSuggestions(TagCode.Publisher)
        End If
    End Sub

    Private Sub OnPublisherValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ' This handler marks the panel dirty itself before applying the publisher value.
            SetDirty(True)
            ApplyTagValue(TagCode.Publisher, _publisherBox.Text)
        End If
    End Sub

    Private Sub OnYearValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.Year, _yearBox.Text)
        End If
    End Sub

    Private Sub OnTrackNoEnter(ByVal sender As Object, ByVal e As EventArgs)
        ' For album files, track numbers come from the cuesheet. Focusing the field while its
        ' check box is ticked shows the notice.
        If _isAlbumFile AndAlso _trackNoLabel.Checked Then
            ShowTrackNumberNotice()
        End If
    End Sub

    Private Sub OnTrackNoKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        ' The first key press on an unticked field ticks it and shows the notice. Later presses
        ' find it ticked and stay silent.
        If _isAlbumFile AndAlso Not _trackNoLabel.Checked Then
            _trackNoLabel.Checked = True
            ShowTrackNumberNotice()
        End If
    End Sub

    Private Sub ShowTrackNumberNotice()
        MessageDialog.ShowInformation(Localiser.GetText("Tag.msg.Tnaditac-u", "Track numbers are defined in the associated cuesheet - use the Edit Cuesheet button to amend."))
    End Sub

    Private Sub OnTrackNoValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.TrackNo, _trackNoBox.Text)
        End If
        ' Any error on the track number box is cleared on every validation, whether or not the
        ' value changed.
        _errorProvider.SetError(_trackNoBox, "")
    End Sub

    Private Sub OnTrackCountValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.TrackCount, _trackCountBox.Text)
        End If
    End Sub

    Private Sub OnDiscNoValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.DiscNo, _discNoBox.Text)
        End If
    End Sub

    Private Sub OnDiscCountValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.DiscCount, _discCountBox.Text)
        End If
    End Sub

    Private Sub OnGenreValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.Genre, _genreBox.Text)
        End If
    End Sub

    Private Sub OnGenreButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ShowTagListDialog(TagCode.Genre, _genreBox.Suggestions)
    End Sub

    ''' <summary>
    ''' Shared list editor used for genre, grouping, original artist and keywords. The dialog
    ''' changes _currentFile in place. After OK, the stored value is read back and pushed through
    ''' ApplyTagValue so the usual apply path runs on it.
    ''' </summary>
    Private Sub ShowTagListDialog(ByVal tagId As TagCode, ByVal items() As String)
        ' open the popup
        _artistEditorDialog = New ArtistEditorDialog(New Point(Control.MousePosition.X - 80, Control.MousePosition.Y - 120), _currentFile, tagId, items)
        Try
            If _artistEditorDialog.ShowDialog(Me) = DialogResult.OK Then
                SetDirty(True)
                ApplyTagValue(tagId, _currentFile.GetTagValue(tagId))
            End If
        Finally
            _artistEditorDialog.Dispose()
            _artistEditorDialog = Nothing
        End Try
    End Sub

    Private Sub OnCommentValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.Comment, _commentBox.Text)
        End If
    End Sub

    Private Sub OnGroupingEnter(ByVal sender As Object, ByVal e As EventArgs)
        If _groupingBox.Suggestions Is Nothing Then
            _groupingBox.Suggestions = AppState.GetTagSuggestions(TagCode.Grouping)
        End If
    End Sub

    Private Sub OnGroupingValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.Grouping, _groupingBox.Text)
        End If
    End Sub

    Private Sub OnGroupingButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ShowTagListDialog(TagCode.Grouping, _groupingBox.Suggestions)
    End Sub

    Private Sub OnCueSheetButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ' The cue sheet editor is loaded from _currentFile and disposed in Finally whatever the
        ' outcome.
        Dim CueEditor As CueSheetForm = New CueSheetForm(New Point(Control.MousePosition.X - 120, Control.MousePosition.Y - 380))
        Try
            CueEditor.LoadCueSheet(_currentFile)
            If CueEditor.ShowModal(Me) = DialogOutcome.OK Then
                UpdateCueSheet(_currentFile)
                ' If the file no longer has a cue sheet tag, the whole view is refreshed.
                ' Otherwise only the selected tracks are updated.
                If Not _currentFile.HasTagValue(TagCode.FileCueSheet) Then
                    StatusReporter.RefreshView(Nothing)
                Else
                    Program.UpdateTracks(_selectedTracks, TagCode.None, False)
                End If
                ' The flag is set on every OK, whichever branch ran above.
                _hasMixedSource = True
            End If
        Finally
            CueEditor.Dispose()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Builds the second page of tag fields and wires their handlers. It fills _extraControls and
    ''' _scrollerControls, which ShowContentPane and DisposeControls consume later. Fixed fields get
    ''' TabIndex 0 to 9, and custom fields start at 20.
    ''' </summary>
    Private Sub ApplyTabLayout()

        If _placement <> PanelPlacement.SameTab Then
            ' The page height follows the panel. For example, Height 500 with LineHeight 20 gives
            ' 500 - 20 - 12 = 468.
            _secondTabPage.Bounds = New Rectangle(4, 23, 562, Me.Height - DisplayScale.LineHeight - 12)
            _secondTabPage.Text = Localiser.GetText("Tag.ctl.Ta(2", "Tags (2)")
        End If

        _originalArtistLabel.Text = Localiser.GetText("Tag.ctl.origartist", "original artist:")
        ' Each label and box carries its TagCode in Tag, which the generic code reading these
        ' controls relies on.
        _originalArtistLabel.Tag = TagCode.OriginalArtist
        _originalArtistBox.AutoCompleteStyle = AutoCompleteMode.Suggest
        _originalArtistBox.Tag = TagCode.OriginalArtist
        _originalArtistBox.TabIndex = 0

        _originalAlbumLabel.Text = Localiser.GetText("Tag.ctl.origalb", "original album:")
        _originalAlbumLabel.Tag = TagCode.OriginalAlbum
        _originalAlbumBox.Tag = TagCode.OriginalAlbum
        _originalAlbumBox.AutoCompleteStyle = AutoCompleteMode.Suggest
        _originalAlbumBox.TabIndex = 1

        _originalYearLabel.Text = Localiser.GetText("Tag.ctl.origyear", "original year:")
        _originalYearLabel.Tag = TagCode.OriginalYear
        _originalYearBox.Tag = TagCode.OriginalYear
        _originalYearBox.TabIndex = 2

        _qualityLabel.Tag = TagCode.Quality
        _qualityLabel.Text = Localiser.GetText("Tag.ctl.quality:", "quality:")
        _qualityBox.DropDownStyle = ComboBoxStyle.DropDown
        _qualityBox.Tag = TagCode.Quality
        _qualityBox.TabIndex = 3

        _tempoLabel.Tag = TagCode.Tempo
        _tempoLabel.Text = Localiser.GetText("Tag.ctl.tempo:", "tempo:")
        _tempoBox.AutoCompleteStyle = AutoCompleteMode.Append
        _tempoBox.DropDownStyle = ComboBoxStyle.DropDown
        _tempoBox.Tag = TagCode.Tempo
        _tempoBox.TabIndex = 4

        _bpmLabel.Tag = TagCode.BeatsPerMin
        _bpmLabel.Text = Localiser.GetText("Tag.ctl.bpm:", "bpm:")
        _bpmBox.Tag = TagCode.BeatsPerMin
        _bpmBox.TabIndex = 5

        _moodLabel.Tag = TagCode.Mood
        _moodLabel.Text = Localiser.GetText("Tag.ctl.mood:", "mood:")
        _moodBox.AllowMultiSelect = True
        _moodBox.ShowCheckBoxes = True
        _moodBox.AutoCompleteStyle = AutoCompleteMode.Append
        _moodBox.MaxDropDownItems = 16 ' 16 items
        _moodBox.Tag = TagCode.Mood
        _moodBox.TabIndex = 6

        _occasionLabel.Tag = TagCode.Occasion
        _occasionLabel.Text = Localiser.GetText("Tag.ctl.occasion:", "occasion:")
        _occasionBox.AllowMultiSelect = True
        _occasionBox.ShowCheckBoxes = True
        _occasionBox.AutoCompleteStyle = AutoCompleteMode.Append
        _occasionBox.MaxDropDownItems = 16 ' 16 items
        _occasionBox.Tag = TagCode.Occasion
        _occasionBox.TabIndex = 7

        _keywordsBox.AutoCompleteStyle = AutoCompleteMode.Suggest
        _keywordsBox.MultiValue = True
        _keywordsLabel.Tag = TagCode.Keywords
        _keywordsLabel.Text = Localiser.GetText("Tag.ctl.keywords:", "keywords:")
        _keywordsBox.SharedSource = _autoCompleteSource
        _keywordsBox.Tag = TagCode.Keywords
        _keywordsBox.TabIndex = 8

        _languageLabel.Text = Localiser.GetText("Tag.ctl.language", "language:")
        _languageLabel.Tag = TagCode.Language
        _languageBox.AutoCompleteStyle = AutoCompleteMode.Suggest
        _languageBox.Tag = TagCode.Language
        _languageBox.TabIndex = 9

        If _placement = PanelPlacement.ContentPane Then
            ' for the contentpane mode, collapse the long list of additional controls into a scrollable panel 
            ' - that way no tab switching/instantiating is needed
            _contentScroller = New ScrollHost() With {
                .IsLocked = False,
                .ScrollBarsMode = ScrollBars.Vertical,
                .FullWidthContent = False,
                .WheelScrollLines = TextBoxControl.RowHeight + 2,
                .TabStop = False,
                .TabIndex = 20
            }
            _secondTabPage.Controls.Add(_contentScroller)
            _contentScroller.MarkSuppressed()
            ' Room for 20 rows of row height plus 2. With RowHeight 20 that is 20 * 22 = 440.
            _contentScroller.VerticalScrollHeight = 20 * (TextBoxControl.RowHeight + 2)
        End If

        ' Additional Tags

        Dim add1Textbox As TooltipControl
        Dim additionalTagCounter As Integer
        Dim additionalTagCodeType As TagCode
        Dim i As Integer
        Dim addColumn1 As New List(Of TooltipControl)
        Dim additionalTagCodeDisplaySequence As Integer
        Dim add1 As CheckBoxControl2
        Dim addColumn2 As New List(Of TooltipControl)

        ' create new controls for tags
        For additionalTagCounter = 0 To 19
            additionalTagCodeDisplaySequence = GetDisplayIndex(additionalTagCounter)
            additionalTagCodeType = TagReader.MediaCatalog.CustomTags.GetTagCode(additionalTagCounter)

            add1 = New CheckBoxControl2(False) With {.Tag = additionalTagCodeType}
            _leftLabels(additionalTagCodeDisplaySequence) = add1
            ' Enum-typed tags and the sub-genre tag get a multi-select combo with check boxes.
            ' Every other custom tag gets a multi-value text box sharing one autocomplete source.
            If TagCache.GetDataType(additionalTagCodeType) = MusicBee.DataType.[Enum] OrElse additionalTagCodeType = AppSettings2.SubGenreTag Then
                Dim acb As New ComboBoxControl
                add1Textbox = acb
                acb.AllowMultiSelect = True
                acb.ShowCheckBoxes = True
                acb.MaxDropDownItems = 16
                AddHandler acb.Enter, AddressOf UpdateSortSuggestions
                acb.AddSelectionChangedHandler(AddressOf OnTagTextChanged)
                acb.AddValidatedHandler(AddressOf SaveTagOnLeave)
                acb.AddScrollRequestHandler(AddressOf ScrollToFocusedRow)
            Else
                Dim ctb As New TextBoxControl
                add1Textbox = ctb
                ctb.AutoCompleteStyle = AutoCompleteMode.Suggest
                ctb.MultiValue = True

                ' shared autocomplete
                ctb.SharedSource = _autoCompleteSource
                AddHandler ctb.Enter, AddressOf EnsureTagText
                ctb.AddScrollRequestHandler(AddressOf ScrollToFocusedRow)
                ctb.AddValidatedHandler(AddressOf SaveTagOnValidate)
                ctb.AddButtonClickHandler(AddressOf EditTagValue)
                ' The inner text box also carries the tag code, for handlers whose sender is that
                ' inner box.
                ctb.InnerTextBox.Tag = additionalTagCodeType
            End If
            ' The tab order follows display order. For example, display position 3 gets TabIndex
            ' 23.
            add1Textbox.TabIndex = 20 + additionalTagCodeDisplaySequence
            add1Textbox.Tag = additionalTagCodeType
            _tagFields(additionalTagCodeDisplaySequence) = add1Textbox

            _errorProvider.SetIconAlignment(add1Textbox, ErrorIconAlignment.MiddleLeft)
            ' Outside ContentPane mode the custom fields join the page list; in ContentPane mode
            ' they go to the scroller list instead.
            If _placement <> PanelPlacement.ContentPane Then
                addColumn1.AddRange(New TooltipControl() {add1Textbox, add1})
            Else
                addColumn2.AddRange(New TooltipControl() {add1Textbox, add1})
            End If

        Next

        _tempoBox.BeginUpdate()
        _tempoBox.AddItems(TagVocabulary.GetTagValues()(TagCode.Tempo))
        _tempoBox.EndUpdate()
        _qualityBox.BeginUpdate()
        ' The blank first entry lets quality be set back to empty from the list.
        _qualityBox.AddItem("")
        _qualityBox.AddItems(TagVocabulary.GetTagValues()(TagCode.Quality))
        _qualityBox.EndUpdate()
        _moodBox.BeginUpdate()
        _moodBox.AddItems(TagVocabulary.GetTagValues()(TagCode.Mood))
        _moodBox.EndUpdate()
        _occasionBox.BeginUpdate()
        _occasionBox.AddItems(TagVocabulary.GetTagValues()(TagCode.Occasion))
        _occasionBox.EndUpdate()

        ' add new controls to array for later dispose
        addColumn1.AddRange(New TooltipControl() _
            {_languageBox, _languageLabel, _keywordsBox, _keywordsLabel, _moodBox, _moodLabel, _occasionBox, _occasionLabel,
             _bpmBox, _bpmLabel, _tempoBox, _tempoLabel, _qualityBox, _qualityLabel, _originalYearBox,
             _originalYearLabel, _originalAlbumBox, _originalAlbumLabel, _originalArtistBox, _originalArtistLabel})
        ' The fixed fields were added to addColumn1 after the custom ones. _extraControls keeps
        ' them all until ShowContentPane adds them.
        _extraControls = addColumn1.ToArray()
        _scrollerControls = addColumn2.ToArray()

        ' fix tab order
        For i = _extraControls.Length - 1 To 0 Step -1
            ' Because the loop runs from the end, _originalArtistLabel, the last array entry, is
            ' added first.
            _sortControlList.Add(_extraControls(i))
        Next

        ' Replaces the localised label texts set above with the GetTagLabel result for each tag.
        RefreshLabels()

        AddHandler _originalArtistBox.Enter, Sub(sender2 As Object, e2 As EventArgs)
                                                 If _originalArtistBox.Suggestions Is Nothing Then
                                                     _originalArtistBox.Suggestions = AppState.GetTagSuggestions(TagCode.OriginalArtist)
                                                 End If
                                             End Sub
        _originalArtistBox.AddValidatedHandler(AddressOf OnOriginalArtistValidated)
        _originalArtistBox.AddButtonClickHandler(AddressOf OnOriginalArtistButtonClick)

        AddHandler _originalAlbumBox.Enter, AddressOf OnOriginalAlbumEnter
        _originalAlbumBox.AddValidatedHandler(AddressOf OnOriginalAlbumValidated)

        _originalYearBox.AddValidatedHandler(AddressOf OnOriginalYearValidated)

        _qualityBox.AddSelectionChangedHandler(AddressOf OnQualityChanged)
        _qualityBox.AddValidatedHandler(Sub(sender2 As Object, e2 As TrackChangedEventArgs)
                                            ' The quality, tempo, mood and occasion Validated
                                            ' handlers call IsChanged with no flag. The text
                                            ' fields check for ValidationFlag.User instead.
                                            If e2.IsChanged() Then
                                                ApplyTagValue(TagCode.Quality, _qualityBox.Text)
                                            End If
                                        End Sub)

        _tempoBox.AddSelectionChangedHandler(AddressOf OnTempoChanged)
        _tempoBox.AddValidatedHandler(AddressOf OnTempoValidated)

        _bpmBox.AddValidatedHandler(AddressOf OnBeatsPerMinValidated)

        _moodBox.AddSelectionChangedHandler(AddressOf OnMoodChanged)
        _moodBox.AddValidatedHandler(AddressOf OnMoodValidated)

        _occasionBox.AddSelectionChangedHandler(AddressOf OnOccasionChanged)
        _occasionBox.AddValidatedHandler(Sub(sender2 As Object, e2 As TrackChangedEventArgs)
                                             If e2.IsChanged() Then
                                                 ApplyTagValue(TagCode.Occasion, _occasionBox.Text)
                                             End If
                                         End Sub)

        AddHandler _keywordsBox.Enter, AddressOf OnKeywordsEnter
        _keywordsBox.AddValidatedHandler(AddressOf OnKeywordsValidated)
        _keywordsBox.AddButtonClickHandler(Sub(sender2 As Object, e2 As EventArgs)
                                               ShowTagListDialog(TagCode.Keywords, _keywordsBox.Suggestions)
                                           End Sub)

        AddHandler _languageBox.Enter, AddressOf OnLanguageEnter
        _languageBox.AddValidatedHandler(AddressOf SaveLanguage)

    End Sub

    Private Sub ShowContentPane()
        ' Runs its body at most once, because it sets _extraControls to Nothing. It does nothing
        ' when the fields share the first tab.
        If _extraControls IsNot Nothing AndAlso _placement <> PanelPlacement.SameTab Then
            _secondTabPage.Controls.AddRange(_extraControls)
            _extraControls = Nothing
            ' An empty scroller list outside ContentPane mode is left as is, so _contentScroller,
            ' which may be Nothing, is not touched.
            If _scrollerControls.Length > 0 Then
                _contentScroller.Controls.AddRange(_scrollerControls)
                _scrollerControls = Nothing
            End If

            TooltipControl.MarkSuppressedTree(_secondTabPage)
            WireControls(_secondTabPage.Controls)
        End If
    End Sub

    ''' <summary>
    ''' Only disposes controls that were built but never shown. After ShowContentPane has run,
    ''' _extraControls is Nothing and nothing happens here.
    ''' </summary>
    Private Sub DisposeControls()
        If _extraControls IsNot Nothing Then
            For Each ctrl As TooltipControl In _extraControls
                ctrl.Dispose()
            Next
            For Each ctrl As TooltipControl In _scrollerControls
                ctrl.Dispose()
            Next
        End If
    End Sub

    Private Sub RefreshLabels()
        _originalArtistLabel.Text = GetTagLabel(TagCode.OriginalArtist)
        _originalAlbumLabel.Text = GetTagLabel(TagCode.OriginalAlbum)
        _originalYearLabel.Text = GetTagLabel(TagCode.OriginalYear)
        _qualityLabel.Text = GetTagLabel(TagCode.Quality)
        _bpmLabel.Text = GetTagLabel(TagCode.BeatsPerMin)
        _tempoLabel.Text = GetTagLabel(TagCode.Tempo)
        _moodLabel.Text = GetTagLabel(TagCode.Mood)
        _occasionLabel.Text = GetTagLabel(TagCode.Occasion)
        _keywordsLabel.Text = GetTagLabel(TagCode.Keywords)
        _languageLabel.Text = GetTagLabel(TagCode.Language)

        Dim index As Integer
        Dim tagDisplaySequence As Integer

        ' Label text comes from the slot's tag code, but the label is chosen by display position,
        ' matching ApplyTabLayout.
        For index = 0 To 19
            tagDisplaySequence = GetDisplayIndex(index)
            _leftLabels(tagDisplaySequence).Text = GetTagLabel(TagReader.MediaCatalog.CustomTags.GetTagCode(index))
        Next

    End Sub

    ''' <summary>
    ''' Blanks every field and clears errors on the custom fields. It then reapplies the current
    ''' enabled state and clears the edited markers on all page controls.
    ''' </summary>
    Private Sub ClearFields2()
        _originalArtistBox.Text = ""
        _originalAlbumBox.Text = ""
        _originalYearBox.Text = ""
        _qualityBox.Text = ""
        _tempoBox.Text = ""
        _bpmBox.Text = ""
        _occasionBox.Text = ""
        _moodBox.Text = ""
        _keywordsBox.Text = ""
        _languageBox.Text = ""

        ResetScrollPosition()

        ' clear additional non-standard tag fields and error messages
        Dim index As Integer
        For index = 0 To 19
            _tagFields(index).Text = ""
            _errorProvider.SetError(_tagFields(index), "")
        Next

        SetFieldsEnabled2(_fieldsEnabled)
        ResetEditedFlags(GetAllControls())
    End Sub

    ''' <summary>
    ''' Fills the page from _currentFile. Values are read by slot and written to the control at that
    ''' slot's display position.
    ''' </summary>
    Private Sub LoadFieldValues()
        LoadFieldValue(_originalArtistBox, TagCode.OriginalArtist)
        LoadFieldValue(_originalAlbumBox, TagCode.OriginalAlbum)
        LoadFieldValue(_originalYearBox, TagCode.OriginalYear)
        LoadFieldValue(_qualityBox, TagCode.Quality)
        LoadFieldValue(_tempoBox, TagCode.Tempo)
        LoadFieldValue(_bpmBox, TagCode.BeatsPerMin)
        LoadFieldValue(_occasionBox, TagCode.Occasion)
        LoadFieldValue(_moodBox, TagCode.Mood)
        LoadFieldValue(_keywordsBox, TagCode.Keywords)
        LoadFieldValue(_languageBox, TagCode.Language)

        ResetScrollPosition()

        Dim index As Integer
        Dim value As String
        Dim tagId As TagCode
        Dim comboBox As ComboBoxControl
        Dim field As TooltipControl
        Dim checkedValues As HashSet(Of String)
        Dim displayIndex As Integer
        For index = 0 To 19
            displayIndex = GetDisplayIndex(index)
            value = _currentFile.GetRawTagValueByIndex(index)
            ' The legacy slot's raw value is converted, and the converted value is written back to
            ' the file. Loading can therefore change _currentFile itself.
            If index = TagReader.MediaCatalog.CustomTags.LegacyIndex Then
                value = TagReader.MediaCatalog.ConvertLegacyValue(value)
                _currentFile.SetTagValue(TagReader.MediaCatalog.CustomTags.LegacyTag, value)
            End If
            field = _tagFields(displayIndex)
            tagId = TagReader.MediaCatalog.CustomTags.GetTagCode(index)
            If TagCache.GetDataType(tagId) = MusicBee.DataType.[Enum] Then
                comboBox = TryCast(field, ComboBoxControl)
                If comboBox IsNot Nothing Then
                    ' With one track the combo gets no checked-value set. With several, it gets
                    ' the case-insensitive union of each track's split values; for example, {Rock,
                    ' Pop} and {pop} give {Rock, Pop}.
                    If Not _hasMultipleTracks Then
                        comboBox.SetCheckedValues(Nothing)
                    Else
                        checkedValues = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        For Each track As MediaFile In _selectedTracks
                            If track.HasTagValue(tagId) Then
                                checkedValues.UnionWith(TextUtilities.SplitList(track.GetTagValue(tagId)))
                            End If
                        Next
                        comboBox.SetCheckedValues(checkedValues)
                    End If
                End If
            End If
            LoadFieldValue(field, tagId, value)
        Next

        ' reset flags used to track updates (for lost focus detection)
        For Each ctrl As Control In GetAllControls()
            If TypeOf ctrl Is CheckBoxControl2 AndAlso ctrl.Tag IsNot Nothing AndAlso CType(ctrl, CheckBoxControl2).Checked Then
                CType(ctrl, CheckBoxControl2).Checked = False
            End If
        Next

    End Sub

    Private Sub ResetScrollPosition()

        If _placement = PanelPlacement.ContentPane AndAlso _contentScroller IsNot Nothing Then
            _contentScroller.VerticalScrollPosition = 0
        End If

    End Sub

    ''' <summary>
    ''' CustomOrders holds a 1-based position, with 0 meaning no custom order. For example, slot 4
    ''' with order 0 stays at 4, and slot 4 with order 7 maps to 6.
    ''' </summary>
    Private Function GetDisplayIndex(ByVal displayOrder As Integer) As Integer
        Dim order As Integer = TagSettings.TagWriteSettings.CustomOrders(displayOrder)
        Return If(order = 0, displayOrder, order - 1)
    End Function

    Private Function GetAllControls() As List(Of Control)
        Dim controlsToSet As New List(Of Control)
        ' In SameTab mode the second page is skipped, so only scroller children, if a scroller
        ' exists, are returned.
        If _placement <> PanelPlacement.SameTab Then
            controlsToSet.AddRange(_secondTabPage.GetChildControls())
        End If
        If _contentScroller IsNot Nothing Then
            controlsToSet.AddRange(_contentScroller.GetChildControls())
        End If
        Return controlsToSet
    End Function

    ''' <summary>
    ''' The append argument is passed straight through as the enabled state of every field on the
    ''' page, custom fields included.
    ''' </summary>
    Private Sub SetFieldsEnabled2(ByVal append As Boolean)

        _originalArtistBox.SetEnabledState(append)
        _originalAlbumBox.SetEnabledState(append)
        _originalYearBox.SetEnabledState(append)
        _qualityBox.SetEnabledState(append)
        _bpmBox.SetEnabledState(append)
        _tempoBox.SetEnabledState(append)
        _occasionBox.SetEnabledState(append)
        _moodBox.SetEnabledState(append)
        _keywordsBox.SetEnabledState(append)
        _languageBox.SetEnabledState(append)

        Dim index As Integer
        For index = 0 To 19
            _tagFields(index).SetEnabledState(append)
        Next

    End Sub

    Private Sub OnOriginalArtistValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.OriginalArtist, _originalArtistBox.Text)
        End If
    End Sub

    Private Sub OnOriginalArtistButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ShowTagListDialog(TagCode.OriginalArtist, _originalArtistBox.Suggestions)
    End Sub

    Private Sub OnOriginalAlbumEnter(ByVal sender As Object, ByVal e As EventArgs)
        If _originalAlbumBox.Suggestions Is Nothing Then
            _originalAlbumBox.Suggestions = AppState.GetTagSuggestions(TagCode.OriginalAlbum)
        End If
    End Sub

    Private Sub OnOriginalAlbumValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.OriginalAlbum, _originalAlbumBox.Text)
        End If
    End Sub

    Private Sub OnOriginalYearValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.OriginalYear, _originalYearBox.Text)
        End If
    End Sub

    Private Sub OnQualityChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Selection changes are applied only once loading has finished, so filling the list does
        ' not write back. OnTempoValidated covers typed text when the box is left.
        If _isLoaded Then
            ApplyTagValue(TagCode.Quality, _qualityBox.Text)
        End If
    End Sub

    Private Sub OnTempoChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _isLoaded Then
            ApplyTagValue(TagCode.Tempo, _tempoBox.Text)
        End If
    End Sub

    Private Sub OnTempoValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        ' Applies typed or selected tempo text on leave whenever any change is reported, not only
        ' user-flagged ones.
        If e.IsChanged() Then
            ApplyTagValue(TagCode.Tempo, _tempoBox.Text)
        End If
    End Sub

    Private Sub OnBeatsPerMinValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.BeatsPerMin, _bpmBox.Text)
        End If
    End Sub

    Private Sub OnMoodChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _isLoaded Then
            ApplyTagValue(TagCode.Mood, _moodBox.Text)
        End If
    End Sub

    Private Sub OnMoodValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        ' The mood combo is applied both on selection change (when loaded) and on leave, so
        ' checked items and typed text both reach the tag.
        If e.IsChanged() Then
            ApplyTagValue(TagCode.Mood, _moodBox.Text)
        End If
    End Sub

    Private Sub OnOccasionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _isLoaded Then
            ApplyTagValue(TagCode.Occasion, _occasionBox.Text)
        End If
    End Sub

    Private Sub OnKeywordsEnter(ByVal sender As Object, ByVal e As EventArgs)
        If _keywordsBox.Suggestions Is Nothing Then
            _keywordsBox.Suggestions = AppState.GetTagSuggestions(TagCode.Keywords)
        End If
    End Sub

    Private Sub OnKeywordsValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        ' The keyword text is applied only for user-flagged changes, like the other text fields.
        If e.IsChanged(ValidationFlag.User) Then
            ApplyTagValue(TagCode.Keywords, _keywordsBox.Text)
        End If
    End Sub

    Private Sub OnLanguageEnter(ByVal sender As Object, ByVal e As EventArgs)
        ' Language suggestions are fetched on first focus and kept for later entries.
        If _languageBox.Suggestions Is Nothing Then
            _languageBox.Suggestions = AppState.GetTagSuggestions(TagCode.Language)
        End If
    End Sub

End Class
