' Backs a tag editor panel: it builds and wires the field controls, fills them from the track
' being edited, checks edits to the file path, moves the movement-related rows in and out of the
' layout, and applies artwork from drops or internet searches. InitializeFields has to run first,
' because it stores each control's TagCode in its Tag, fills _shiftControls and attaches the
' handlers the other methods depend on. LoadTagValues reads _editTrack into the controls, and the
' handlers write user changes back to _editTrack and call SetDirty. The methods share _editTrack,
' _firstTrack, _firstFormat, _showMovement and _currentArtwork. _searchVersion and
' _searchStartVersion link a search's start to its completion.
Imports System.ComponentModel
Imports MusicBee.Media

Partial Friend NotInheritable Class TagEditorPanel2
    Inherits ThemedUserControl

    ''' <summary>
    ''' Writes the skip-count text back only when the change event carries the Edited flag, so other
    ''' kinds of change notification leave the stored value untouched.
    ''' </summary>
    Private Sub OnFileSkipCountChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.Edited) Then
            Me.SetFieldValue(TagCode.FileSkipCount, Me._skipCountBox.Text)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same pattern as the skip-count handler: the origin text is stored only for changes
    ''' flagged as Edited.
    ''' </summary>
    Private Sub OnOriginChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.Edited) Then
            Me.SetFieldValue(TagCode.Origin, Me._originBox.Text)
        End If
    End Sub

    ''' <summary>
    ''' Checks the path box when it validates, and only while a track is being edited and the box is
    ''' not locked. Each rejection sets e.Cancel, shows an error icon and puts the track's current
    ''' path back into the box. The checks run in order: match with the first track's path, path
    ''' validity, existing item, supported extension, folder existence, writable drive and same
    ''' device. The first failing check decides which message the user sees.
    ''' </summary>
    Private Sub ValidateFilePath(ByVal sender As Object, ByVal e As CancelEventArgs)
        If Me._editTrack IsNot Nothing AndAlso Not Me._pathBox.IsLocked Then
            Dim newPath As FilePath2 = New FilePath2(Me._pathBox.Text)
            ' A path equal to the first track's path is accepted before any later check runs, so
            ' none of those checks can refuse it; any earlier error icon is cleared.
            If newPath = Me._firstTrack.Path Then
                Me._editTrack.Path = newPath
                Me._errorProvider.SetError(Me._pathBox, "")
                Return
            End If
            If Not newPath.IsValid() Then
                e.Cancel = True
                Me._errorProvider.SetError(Me._pathBox, String.Format(Localiser.GetText("Tag.msg.invp", "'{0}' is not valid path"), Me._pathBox.Text))
                Me._pathBox.Text = CStr(Me._editTrack.Path)
                Return
            End If
            ' When DeviceRegistry.IsDirectory reports true for the new path, the edit is refused
            ' with the "already exists" message.
            If DeviceRegistry.IsDirectory(newPath) Then
                e.Cancel = True
                Me._errorProvider.SetError(Me._pathBox, String.Format(Localiser.GetText("Tag.msg.Fae", "File '{0}' already exists"), Me._pathBox.Text))
                Me._pathBox.Text = CStr(Me._editTrack.Path)
                Return
            End If
            ' The extension must be one TagReader accepts as audio; an unsupported extension is
            ' refused even if the path is otherwise valid.
            If Not TagReader.IsSupportedFile(newPath) Then
                e.Cancel = True
                Me._errorProvider.SetError(Me._pathBox, Localiser.GetText("Tag.msg.Tfednraraf", "The file extension does not represent a recognised audio format"))
                Me._pathBox.Text = CStr(Me._editTrack.Path)
                Return
            End If
            ' The folder is looked up only when it differs from the current one. Renaming
            ' C:\Music\a.mp3 to C:\Music\b.mp3 skips the lookup, but moving it to D:\New\b.mp3
            ' needs D:\New to exist.
            If newPath.GetDirectory() <> Me._editTrack.Path.GetDirectory() AndAlso Not DeviceRegistry.PathExists(newPath.GetDirectory()) Then
                e.Cancel = True
                Me._errorProvider.SetError(Me._pathBox, String.Format(Localiser.GetText("Tag.msg.Fdne", "Folder '{0}' does not exist"), newPath.GetDirectory()))
                Me._pathBox.Text = CStr(Me._editTrack.Path)
                Return
            End If
            ' The device entry for the new path must report CanWrite; the message shows the
            ' normalized path.
            If Not DeviceRegistry.GetItemForPath(newPath).CanWrite Then
                e.Cancel = True
                Me._errorProvider.SetError(Me._pathBox, String.Format(Localiser.GetText("Tag.msg.Dcbwt", "Drive {0} cannot be written to"), newPath.GetNormalized()))
                Me._pathBox.Text = CStr(Me._editTrack.Path)
                Return
            End If
            ' The new path must resolve to the same DeviceId as _firstFormat, so a rename can
            ' never move the file to another device. BrowseForFilePath applies the same rule.
            If DeviceRegistry.GetItemForPath(newPath).DeviceId <> Me._firstFormat.DeviceId Then
                e.Cancel = True
                Me._errorProvider.SetError(Me._pathBox, Localiser.GetText("Tag.msg.Tfcbrtad", "The file cannot be renamed to another device"))
                Me._pathBox.Text = CStr(Me._editTrack.Path)
                Return
            End If
            ' Every check has passed at this point, so any earlier error icon is removed.
            Me._errorProvider.SetError(Me._pathBox, "")
            ' Only a path that really changed marks the panel dirty and flags the box as modified;
            ' re-entering the current path leaves the dirty state as it was.
            If Me._editTrack.Path <> Me._pathBox.Text Then
                Me.SetDirty(True)
                Me._pathBox.State = ArtworkRenderer.Modified
                Me._editTrack.Path = New FilePath2(Me._pathBox.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a new folder for the file while keeping its file name. The dialog repeats
    ''' until the user cancels, which returns with nothing changed, or until the chosen folder
    ''' passes both the existence check and the same-device check.
    ''' </summary>
    Private Sub BrowseForFilePath(ByVal sender As Object, ByVal e As EventArgs)
        Dim folder As String = CStr(Me._editTrack.Path.GetDirectory())
        Using browser As SpecialFolderBrowser = New SpecialFolderBrowser()
            Dim newPath As FilePath2
            Do
                ' The variable folder is never reassigned, so after a rejected choice the dialog
                ' reopens at the track's original folder.
                browser.SelectedFolder = CType(folder, FolderPath)
                If browser.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
                ' Joins the chosen folder with the track's current file name, so only the folder
                ' part of the path can change.
                newPath = TempFiles.ResolveFile(New FolderPath(CStr(browser.SelectedFolder)), Me._editTrack.Path.GetFileName())
                ' The existence check is skipped when the resolved path equals the current path,
                ' so picking the original folder again falls through to the device check.
                If newPath <> Me._editTrack.Path AndAlso DeviceRegistry.IsDirectory(newPath) Then
                    MessageDialog.ShowError(String.Format(Localiser.GetText("Tag.msg.Fae", "File '{0}' already exists"), newPath))
                Else
                    ' Leaving the loop needs a DeviceId match with _firstFormat; any other device
                    ' shows an error and reopens the dialog.
                    If DeviceRegistry.GetItemForPath(newPath).DeviceId = Me._firstFormat.DeviceId Then
                        Exit Do
                    End If
                    MessageDialog.ShowError(Localiser.GetText("Tag.msg.Tfcbrtad", "The file cannot be renamed to another device"))
                End If
            Loop
            ' Applies the accepted path the same way a successful ValidateFilePath does: box text,
            ' track path, dirty flag, cleared error and modified state. Focus then returns to the
            ' path box.
            Me._pathBox.Text = CStr(newPath)
            Me._editTrack.Path = newPath
            Me.SetDirty(True)
            Me._errorProvider.SetError(Me._pathBox, "")
            Me._pathBox.State = ArtworkRenderer.Modified
            Me._pathBox.FocusControl()
        End Using
    End Sub

    ''' <summary>
    ''' Sets up every field control once. Each label and box gets its caption, its TagCode in Tag,
    ''' its input options and its tab order. The layout lists depend on _placement, and the event
    ''' handlers are attached at the end.
    ''' </summary>
    Private Sub InitializeFields()
        ' In the SameTab placement the controls go into _sortControlList and no shift list is
        ' built; ShiftControlPositions then uses _movementOffsets instead.
        If _placement = PanelPlacement.SameTab Then
            Me._sortControlList.AddRange(New TooltipControl() {Me._trackRatingLabel, Me._trackRating, Me._albumRatingLabel, Me._albumRating, Me._titleLabel, Me._storedTitle, Me._workLabel, Me._workBox, Me._movementLabel, Me._movementNoBox, Me._movementCountLabel, Me._movementCountBox, Me._movementNameLabel, Me._movementNameBox, Me._artistLabel, Me._artistEdit, Me._albumLabel, Me._storedAlbum, Me._albumEditor, Me._albumArtistEdit, Me._seasonLabel, Me._seasonBox, Me._episodeLabel, Me._episodeBox, Me._genreLabel, Me._genreEdit, Me._discCountLabel, Me._discCountBox, Me._discLabel, Me._discNoBox, Me._trackCountLabel, Me._trackCountBox, Me._trackLabel, Me._trackNoBox, Me._yearLabel, Me._yearBox, Me._composerCaption, Me._composerLabel, Me._conductorLabel, Me._conductorBox, Me._commentLabel, Me._commentBox, Me._groupingLabel, Me._groupingBox, Me._publisherLabel, Me._publisherBox})
        Else
            If _placement = PanelPlacement.ContentPane Then
                ' These are the controls that ShiftControlPositions moves down or up when the
                ' movement rows appear or disappear. The ContentPane list has no genre, composer,
                ' conductor, comment or grouping controls, while the other placement's list
                ' includes them.
                Me._shiftControls = New TooltipControl() {Me._artistLabel, Me._artistEdit, Me._artistPeopleLabel, Me._albumLabel, Me._storedAlbum, Me._albumEditor, Me._albumArtistEdit, Me._seasonLabel, Me._seasonBox, Me._episodeLabel, Me._episodeBox, Me._discCountLabel, Me._discCountBox, Me._discLabel, Me._discNoBox, Me._trackCountLabel, Me._trackCountBox, Me._trackLabel, Me._trackNoBox, Me._yearLabel, Me._yearBox, Me._publisherLabel, Me._publisherBox}
            Else
                Me._shiftControls = New TooltipControl() {Me._artistLabel, Me._artistEdit, Me._artistPeopleLabel, Me._albumLabel, Me._storedAlbum, Me._albumEditor, Me._albumArtistEdit, Me._seasonLabel, Me._seasonBox, Me._episodeLabel, Me._episodeBox, Me._genreLabel, Me._genreEdit, Me._discCountLabel, Me._discCountBox, Me._discLabel, Me._discNoBox, Me._trackCountLabel, Me._trackCountBox, Me._trackLabel, Me._trackNoBox, Me._yearLabel, Me._yearBox, Me._composerCaption, Me._composerLabel, Me._conductorLabel, Me._conductorBox, Me._commentBox, Me._commentLabel, Me._groupingLabel, Me._groupingBox, Me._publisherLabel, Me._publisherBox}
            End If
            ' The group's height grows with row spacing: with _rowSpacing of 20 it is 311 + 140 =
            ' 451.
            Me._tagsGroup.Bounds = New Rectangle(4, 23, 562, 311 + (Me._rowSpacing * 7))
            Me._tagsGroup.Text = Localiser.GetText("Tag.ctl.Tags   ", "Tags   ")
        End If
        Me._artworkLabel.Text = Localiser.GetText("Tag.ctl.artwork:", "artwork:")
        Me._artworkLabel.SetEnabled(False)
        Me._artworkImage.AllowDrop = True
        Me._artworkImage.OpenDialogOnDoubleClick = True
        Me._artworkImage.DisplayMode = PictureBoxSizeMode.Zoom
        Me._artworkImage.TabStop = False
        Me.UpdateArtworkText()
        ' The TagCode in Tag ties each control to its field. ShiftControlPositions reads it to
        ' find row offsets in the SameTab layout.
        Me._trackRatingLabel.Tag = TagCode.Rating
        Me._trackRatingLabel.Text = Localiser.GetText("Tag.ctl.trra", "track rating:")
        Me._trackRating.Tag = TagCode.Rating
        ' A rating of -1 marks "no rating". ClearFields resets both ratings to it, and
        ' LoadTagValues uses it when the album rating can't be parsed.
        Me._trackRating.Rating = -1
        Me._trackRating.AllowClear = True
        Me._albumRatingLabel.Tag = TagCode.RatingAlbum
        Me._albumRatingLabel.Text = Localiser.GetText("Tag.ctl.alra", "album rating:")
        Me._albumRating.Tag = TagCode.RatingAlbum
        Me._albumRating.Rating = -1
        Me._albumRating.AllowClear = True
        Me._videoKindLabel.Tag = TagCode.VideoKind
        Me._videoKindLabel.Text = Localiser.GetText("Tag.ctl.kind:", "kind:")
        Me._videoKindBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' LoadTagValues selects an entry by casting GetVideoKind to Integer, so the order of these
        ' items must match that value's numbering.
        Me._videoKindBox.SetItems(TagVocabulary.GetTagValues()(TagCode.VideoKind))
        Me._videoKindBox.TabIndex = 19
        Me._titleLabel.Text = Localiser.GetText("Tag.ctl.trti", "track title:")
        Me._titleLabel.Tag = TagCode.Title
        Me._titleLabel.IsClickable = True
        Me._storedTitle.Tag = TagCode.Title
        Me._storedTitle.AutoCompleteValues = AppState.GetAutoCompleteValues(TagCode.Title)
        Me._storedTitle.SuggestMode = AutoCompleteMode.Suggest
        Me._storedTitle.TabIndex = 20
        Me._workLabel.Text = Localiser.GetText("Tag.ctl.work", "work:")
        Me._workLabel.Tag = TagCode.Work
        Me._workBox.SuggestMode = AutoCompleteMode.Suggest
        Me._workBox.Tag = TagCode.Work
        Me._workBox.TabIndex = 21
        Me._movementLabel.Text = Localiser.GetText("Tag.ctl.movement", "movement:")
        Me._movementLabel.Tag = TagCode.MovementNo
        ' The movement number and movement count are each limited to three characters; only the
        ' count box is also set to numeric input.
        Me._movementNoBox.MaxChars = 3
        Me._movementNoBox.Tag = TagCode.MovementNo
        Me._movementNoBox.TabIndex = 22
        ' _separatorText goes between the number and count boxes for movement, track and disc, so
        ' each pair reads as a value, separator and total.
        Me._movementCountLabel.Text = _separatorText
        Me._movementCountLabel.Tag = TagCode.MovementCount
        Me._movementCountBox.Style = InputStyle.Numeric
        Me._movementCountBox.Tag = TagCode.MovementCount
        Me._movementCountBox.MaxChars = 3
        Me._movementCountBox.TabIndex = 23
        Me._movementNameLabel.Text = Localiser.GetText("RSE.msg.name:", "name:")
        Me._movementNameLabel.Tag = TagCode.MovementName
        Me._movementNameBox.Tag = TagCode.MovementName
        Me._movementNameBox.TabIndex = 24
        Me._artistLabel.Tag = TagCode.Artist
        Me._artistLabel.Text = Localiser.GetText("Tag.ctl.artist:", "artist:")
        ' Artist, publisher, composer, genre and grouping are the boxes with SplitValues on, so
        ' each can hold several values.
        Me._artistEdit.SplitValues = True
        Me._artistEdit.ShowDropDown = True
        Me._artistEdit.SuggestMode = AutoCompleteMode.Suggest
        Me._artistEdit.TextPadding = _textPadding
        Me._artistEdit.Tag = TagCode.Artist
        Me._artistEdit.TabIndex = 30
        ' LoadTagValues sets this label to "+" when the track has ArtistPeople values, and to a
        ' blank otherwise; the small font keeps it as a marker.
        Me._artistPeopleLabel.Font = Fonts.TinyFont
        Me._albumEditor.Tag = TagCode.AlbumArtistTagged
        Me._albumEditor.Text = Localiser.GetText("Tag.ctl.alar", "album artist:")
        Me._albumArtistEdit.ShowDropDown = True
        Me._albumArtistEdit.SuggestMode = AutoCompleteMode.Suggest
        Me._albumArtistEdit.Tag = TagCode.AlbumArtistTagged
        Me._albumArtistEdit.TabIndex = 80
        Me._albumLabel.Text = Localiser.GetText("Tag.ctl.album:", "album:")
        Me._albumLabel.Tag = TagCode.Album
        Me._storedAlbum.ShowDropDown = True
        Me._storedAlbum.SuggestMode = AutoCompleteMode.Suggest
        Me._storedAlbum.Tag = TagCode.Album
        Me._storedAlbum.TabIndex = 90
        Me._seasonLabel.Tag = TagCode.VideoSeason
        Me._seasonLabel.Text = Localiser.GetText("Tag.ctl.season:", "season/ episode:")
        Me._seasonBox.Tag = TagCode.VideoSeason
        Me._seasonBox.TabIndex = 90
        Me._episodeLabel.Tag = TagCode.VideoEpisode
        Me._episodeLabel.Text = "/"
        Me._episodeBox.Tag = TagCode.VideoEpisode
        Me._episodeBox.TabIndex = 91
        Me._yearLabel.Tag = TagCode.Year
        Me._yearLabel.Text = Localiser.GetText("Tag.ctl.year:", "year:")
        Me._yearBox.Tag = TagCode.Year
        Me._yearBox.TabIndex = 100
        Me._trackLabel.Tag = TagCode.TrackNo
        Me._trackLabel.Text = Localiser.GetText("Tag.ctl.track:", "track:")
        Me._trackNoBox.Tag = TagCode.TrackNo
        Me._trackNoBox.TabIndex = 110
        Me._trackCountLabel.Tag = TagCode.TrackCount
        Me._trackCountLabel.Text = _separatorText
        Me._trackCountBox.Tag = TagCode.TrackCount
        Me._trackCountBox.TabIndex = 120
        Me._discLabel.Tag = TagCode.DiscNo
        Me._discLabel.Text = Localiser.GetText("Tag.ctl.disc:", "disc:")
        Me._discNoBox.Tag = TagCode.DiscNo
        Me._discNoBox.TabIndex = 130
        Me._discCountLabel.Tag = TagCode.DiscCount
        Me._discCountLabel.Text = _separatorText
        Me._discCountBox.Tag = TagCode.DiscCount
        Me._discCountBox.TabIndex = 140
        Me._publisherLabel.Tag = TagCode.Publisher
        Me._publisherLabel.Text = Localiser.GetText("Tag.ctl.publisher:", "publisher:")
        Me._publisherBox.SplitValues = True
        Me._publisherBox.SuggestMode = AutoCompleteMode.Suggest
        Me._publisherBox.Tag = TagCode.Publisher
        Me._publisherBox.TabIndex = 150
        Me._composerCaption.Tag = TagCode.Composer
        Me._composerCaption.Text = Localiser.GetText("Tag.ctl.composer:", "composer:")
        Me._composerLabel.SplitValues = True
        Me._composerLabel.SuggestMode = AutoCompleteMode.Suggest
        Me._composerLabel.TextPadding = _textPadding
        Me._composerLabel.Tag = TagCode.Composer
        Me._composerLabel.TabIndex = 160
        Me._conductorLabel.Tag = TagCode.Conductor
        Me._conductorLabel.Text = Localiser.GetText("Tag.ctl.conductor:", "conductor:")
        Me._conductorBox.SuggestMode = AutoCompleteMode.Suggest
        Me._conductorBox.TextPadding = _textPadding
        Me._conductorBox.Tag = TagCode.Conductor
        Me._conductorBox.TabIndex = 162
        Me._genreLabel.Tag = TagCode.Genre
        Me._genreLabel.Text = Localiser.GetText("Tag.ctl.genre:", "genre:")
        ' Genre suggestions come from the fixed TagVocabulary values, while the title box takes
        ' its suggestions from AppState.
        Me._genreEdit.AutoCompleteValues = TagVocabulary.GetTagValues()(TagCode.Genre)
        Me._genreEdit.SplitValues = True
        Me._genreEdit.SuggestMode = AutoCompleteMode.Suggest
        Me._genreEdit.TextPadding = _textPadding
        Me._genreEdit.Tag = TagCode.Genre
        Me._genreEdit.TabIndex = 170
        Me._commentLabel.Tag = TagCode.Comment
        Me._commentLabel.Text = Localiser.GetText("Tag.ctl.comments:", "comments:")
        Me._commentBox.AcceptsTab = False
        ' The comment box is multiline with a vertical scroll bar, and Tab leaves the box instead
        ' of being typed. OnPanelPaint draws a border around its text area.
        Me._commentBox.TextPadding = New Padding(0, 2, 0, 2)
        Me._commentBox.ScrollBarsMode = ScrollBars.Vertical
        Me._commentBox.Multiline = True
        Me._commentBox.Tag = TagCode.Comment
        Me._commentBox.TabIndex = 190
        Me._groupingLabel.Tag = TagCode.Grouping
        Me._groupingLabel.Text = Localiser.GetText("Tag.ctl.grouping:", "grouping:")
        Me._groupingBox.SplitValues = True
        Me._groupingBox.SuggestMode = AutoCompleteMode.Suggest
        Me._groupingBox.Tag = TagCode.Grouping
        Me._groupingBox.TabIndex = 200
        Me._cueSheetButton.Text = Localiser.GetText("Tag.btn.EdCu", "Edit Cuesheet")
        Me._cueSheetButton.SetEnabled(False)
        ' The error icon is placed at the top left of the boxes that can show validation errors.
        Me._errorProvider.SetIconAlignment(Me._artistEdit, ErrorIconAlignment.TopLeft)
        Me._errorProvider.SetIconAlignment(Me._storedTitle, ErrorIconAlignment.TopLeft)
        Me._errorProvider.SetIconAlignment(Me._storedAlbum, ErrorIconAlignment.TopLeft)
        Me._errorProvider.SetIconAlignment(Me._albumArtistEdit, ErrorIconAlignment.TopLeft)
        Me._errorProvider.SetIconAlignment(Me._genreEdit, ErrorIconAlignment.TopLeft)
        Me._errorProvider.SetIconAlignment(Me._composerLabel, ErrorIconAlignment.TopLeft)
        Me._errorProvider.SetIconAlignment(Me._publisherBox, ErrorIconAlignment.TopLeft)
        Me._errorProvider.SetIconAlignment(Me._yearBox, ErrorIconAlignment.TopLeft)
        Me._errorProvider.SetIconAlignment(Me._trackNoBox, ErrorIconAlignment.TopLeft)
        Me._errorProvider.SetIconAlignment(Me._trackCountBox, ErrorIconAlignment.TopLeft)
        Me._errorProvider.SetIconAlignment(Me._discNoBox, ErrorIconAlignment.TopLeft)
        Me._errorProvider.SetIconAlignment(Me._discCountBox, ErrorIconAlignment.TopLeft)
        Me._artworkImage.ContextMenuStrip = Me._artworkMenu
        ' Outside SameTab the controls are placed inside _tagsGroup and wired through
        ' WireControls. The panel's paint and mouse-down handlers are attached here, so
        ' OnPanelPaint only runs for these placements.
        If _placement <> PanelPlacement.SameTab Then
            Me._tagsGroup.Controls.AddRange(New TooltipControl() {Me._artworkImage, Me._artworkLabel, Me._groupingBox, Me._groupingLabel, Me._commentBox, Me._commentLabel, Me._genreEdit, Me._genreLabel, Me._conductorBox, Me._conductorLabel, Me._composerLabel, Me._composerCaption, Me._publisherBox, Me._publisherLabel, Me._discCountBox, Me._discCountLabel, Me._discNoBox, Me._discLabel, Me._trackCountBox, Me._trackCountLabel, Me._trackNoBox, Me._trackLabel, Me._yearBox, Me._yearLabel, Me._episodeBox, Me._episodeLabel, Me._seasonBox, Me._seasonLabel, Me._storedAlbum, Me._albumLabel, Me._albumArtistEdit, Me._albumEditor, Me._artistEdit, Me._artistPeopleLabel, Me._artistLabel, Me._movementNameBox, Me._movementCountBox, Me._movementNoBox, Me._movementNameLabel, Me._movementCountLabel, Me._movementLabel, Me._workBox, Me._workLabel, Me._storedTitle, Me._titleLabel, Me._videoKindBox, Me._videoKindLabel, Me._trackRating, Me._albumRating, Me._albumRatingLabel, Me._trackRatingLabel, Me._cueSheetButton})
            Me._cueSheetButton.Font = Fonts.SmallFont
            Me.WireControls(Me._tagsGroup.Controls)
            AddHandler Me._tagsGroup.Paint, New PaintEventHandler(AddressOf Me.OnPanelPaint)
            AddHandler Me._tagsGroup.MouseDown, New MouseEventHandler(AddressOf Me.OnPanelMouseDown)
        End If
        ' The handlers from here on are attached in every placement.
        AddHandler Me._artworkLabel.Click, New EventHandler(AddressOf Me.OnArtworkLabelClick)
        Me._artworkImage.AddImageDropHandler(New ImageBox.ImageDropHandler(AddressOf Me.OnArtworkDrop))
        ' Double-clicking the artwork image calls GetArtistAndTitle.
        Me._artworkImage.AddImageDoubleClickHandler(New ImageBox.ImageDoubleClickHandler(AddressOf Me.GetArtistAndTitle))
        Me._trackRating.AddRatingChangedHandler(New EventHandler(AddressOf Me.OnRatingSliderChanged))
        Me._albumRating.AddRatingChangedHandler(New EventHandler(AddressOf Me.OnAlbumRatingChanged))
        Me._videoKindBox.AddSelectionChangedHandler(New EventHandler(AddressOf Me.OnMediaTypeChanged))
        AddHandler Me._titleLabel.MouseDown, New MouseEventHandler(AddressOf Me.OnTitleMouseDown)
        AddHandler Me._storedTitle.KeyPress, New KeyPressEventHandler(AddressOf Me.OnTitleKeyPress)
        Me._storedTitle.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnTitleValidated))
        AddHandler Me._workBox.Enter, New EventHandler(AddressOf Me.OnWorkEnter)
        Me._workBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnWorkValidated))
        Me._movementNoBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnMovementNoValidated))
        Me._movementCountBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnMovementCountValidated))
        Me._movementNameBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnMovementNameValidated))
        AddHandler Me._artistEdit.Enter, New EventHandler(AddressOf Me.OnArtistEnter)
        AddHandler Me._artistEdit.KeyPress, New KeyPressEventHandler(AddressOf Me.OnArtistKeyPress)
        Me._artistEdit.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnArtistValidated))
        Me._artistEdit.AddButtonClickHandler(New EventHandler(AddressOf Me.OnArtistButtonClick))
        AddHandler Me._albumArtistEdit.Enter, New EventHandler(AddressOf Me.OnAlbumArtistEnter)
        Me._albumArtistEdit.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnAlbumArtistValidated))
        AddHandler Me._composerLabel.Enter, New EventHandler(AddressOf Me.OnComposerEnter)
        Me._composerLabel.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnComposerValidated))
        Me._composerLabel.AddButtonClickHandler(New EventHandler(AddressOf Me.OnComposerButtonClick))
        AddHandler Me._conductorBox.Enter, New EventHandler(AddressOf Me.OnConductorEnter)
        Me._conductorBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnConductorValidated))
        AddHandler Me._storedAlbum.Enter, New EventHandler(AddressOf Me.OnAlbumEnter)
        Me._storedAlbum.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnAlbumValidated))
        Me._seasonBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnVideoSeasonValidated))
        Me._episodeBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnVideoEpisodeValidated))
        AddHandler Me._publisherBox.Enter, New EventHandler(AddressOf Me.OnPublisherEnter)
        Me._publisherBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnPublisherValidated))
        Me._yearBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnYearValidated))
        ' A click on the track label goes to OnTrackNoEnter, while the track box's key presses and
        ' validation have their own handlers.
        AddHandler Me._trackLabel.Click, New EventHandler(AddressOf Me.OnTrackNoEnter)
        AddHandler Me._trackNoBox.KeyPress, New KeyPressEventHandler(AddressOf Me.OnTrackNoKeyPress)
        Me._trackNoBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnTrackNoValidated))
        Me._trackCountBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnTrackCountValidated))
        Me._discNoBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnDiscNoValidated))
        Me._discCountBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnDiscCountValidated))
        Me._genreEdit.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnGenreValidated))
        Me._genreEdit.AddButtonClickHandler(New EventHandler(AddressOf Me.OnGenreButtonClick))
        Me._commentBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnCommentValidated))
        AddHandler Me._groupingBox.Enter, New EventHandler(AddressOf Me.OnGroupingEnter)
        Me._groupingBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnGroupingValidated))
        Me._groupingBox.AddButtonClickHandler(New EventHandler(AddressOf Me.OnGroupingButtonClick))
        AddHandler Me._cueSheetButton.Click, New EventHandler(AddressOf Me.OnCueSheetButtonClick)
    End Sub

    ''' <summary>
    ''' Shows the multi-item hint centred when _showArtworkHint is set, and the single hint at the
    ''' top left otherwise.
    ''' </summary>
    Private Sub UpdateArtworkText()
        If Me._showArtworkHint Then
            Me._artworkImage.Text = Me._artworkMultiHint
            Me._artworkImage.PlaceholderAlignment = ContentAlignment.MiddleCenter
        Else
            Me._artworkImage.Text = Me._artworkHint
            Me._artworkImage.PlaceholderAlignment = ContentAlignment.TopLeft
        End If
    End Sub

    ''' <summary>
    ''' Returns the panel to an empty, unedited state. It clears the dirty flag and error icons,
    ''' blanks every text field, sets both ratings to -1 and leaves no video kind selected. It also
    ''' reapplies the stored enabled state.
    ''' </summary>
    Private Sub ClearFields()
        Me.SetDirty(False)
        Me._errorProvider.SetError(Me._albumRating, "")
        Me._errorProvider.SetError(Me._artistEdit, "")
        Me._errorProvider.SetError(Me._storedTitle, "")
        Me._errorProvider.SetError(Me._storedAlbum, "")
        Me._errorProvider.SetError(Me._albumArtistEdit, "")
        Me._errorProvider.SetError(Me._composerLabel, "")
        Me._errorProvider.SetError(Me._genreEdit, "")
        Me._errorProvider.SetError(Me._yearBox, "")
        Me._errorProvider.SetError(Me._publisherBox, "")
        Me._errorProvider.SetError(Me._trackNoBox, "")
        Me._errorProvider.SetError(Me._trackCountBox, "")
        Me._errorProvider.SetError(Me._discNoBox, "")
        Me._errorProvider.SetError(Me._discCountBox, "")
        Me._artworkImage.TooltipText = Nothing
        Me._trackRating.Rating = -1.0#
        Me._albumRating.Rating = -1.0#
        Me._videoKindBox.SelectedIndex = -1
        Me._storedTitle.Text = ""
        ' Clears the record of a movement toggle made by ToggleTrackFlag, so it does not carry
        ' over to the next track.
        Me._movementChanged = False
        Me._workBox.Text = ""
        Me._movementNoBox.Text = ""
        Me._movementCountBox.Text = ""
        Me._movementNameBox.Text = ""
        Me._artistEdit.Text = ""
        Me._composerLabel.Text = ""
        Me._conductorBox.Text = ""
        Me._storedAlbum.Text = ""
        Me._publisherBox.Text = ""
        Me._albumArtistEdit.Text = ""
        Me._seasonBox.Text = ""
        Me._episodeBox.Text = ""
        Me._trackNoBox.Text = ""
        Me._trackCountBox.Text = ""
        Me._discNoBox.Text = ""
        Me._discCountBox.Text = ""
        Me._yearBox.Text = ""
        Me._genreEdit.Text = ""
        Me._commentBox.Text = ""
        Me._groupingBox.Text = ""
        ' The enabled state comes from _fieldsEnabled and not from a parameter, so clearing never
        ' turns on fields that were disabled.
        Me.SetFieldsEnabled(Me._fieldsEnabled)
        If Me._placement <> PanelPlacement.SameTab Then
            ' Edited flags are reset only where WireControls was applied, so blanking the boxes
            ' does not count as a user edit.
            Me.ResetEditedFlags(Me._tagsGroup.Controls)
        End If
    End Sub

    ''' <summary>
    ''' Copies five values from the plain boxes (title, album, album artist, artist and the composer
    ''' source box) into their matching edit controls.
    ''' </summary>
    Private Sub CopyDefaultValues()
        Me._storedTitle.Text = Me._titleBox.Text
        Me._storedAlbum.Text = Me._albumBox.Text
        Me._albumArtistEdit.Text = Me._albumArtistBox.Text
        Me._artistEdit.Text = Me._artistBox.Text
        Me._composerLabel.Text = Me._composerBox.Text
    End Sub

    ''' <summary>
    ''' Applies one enabled state to every editable control, including the side buttons of the
    ''' artist, composer and genre boxes. Labels are not changed.
    ''' </summary>
    Private Sub SetFieldsEnabled(ByVal enabled As Boolean)
        Me._artworkImage.SetEnabledState(enabled)
        Me._trackRating.SetEnabledState(enabled)
        Me._albumRating.SetEnabledState(enabled)
        Me._videoKindBox.SetEnabledState(enabled)
        Me._storedTitle.SetEnabledState(enabled)
        Me._workBox.SetEnabledState(enabled)
        Me._movementNoBox.SetEnabledState(enabled)
        Me._movementCountBox.SetEnabledState(enabled)
        Me._movementNameBox.SetEnabledState(enabled)
        Me._artistEdit.SetEnabledState(enabled)
        Me._artistEdit.Button.SetEnabledState(enabled)
        Me._artistEdit.Button.SetEnabledState(enabled)
        Me._composerLabel.SetEnabledState(enabled)
        Me._composerLabel.Button.SetEnabledState(enabled)
        Me._composerLabel.Button.SetEnabledState(enabled)
        Me._conductorBox.SetEnabledState(enabled)
        Me._storedAlbum.SetEnabledState(enabled)
        Me._seasonBox.SetEnabledState(enabled)
        Me._episodeBox.SetEnabledState(enabled)
        Me._publisherBox.SetEnabledState(enabled)
        Me._albumArtistEdit.SetEnabledState(enabled)
        Me._trackNoBox.SetEnabledState(enabled)
        Me._trackCountBox.SetEnabledState(enabled)
        Me._discNoBox.SetEnabledState(enabled)
        Me._discCountBox.SetEnabledState(enabled)
        Me._yearBox.SetEnabledState(enabled)
        Me._genreEdit.SetEnabledState(enabled)
        Me._genreEdit.Button.SetEnabledState(enabled)
        Me._genreEdit.Button.SetEnabledState(enabled)
        Me._commentBox.SetEnabledState(enabled)
        Me._groupingBox.SetEnabledState(enabled)
    End Sub

    ''' <summary>
    ''' Fills the controls from _editTrack. The artwork menu's folder and the cue sheet come from
    ''' _firstTrack. UpdateFieldVisibility runs before the fields load so the movement rows are
    ''' already in place. Edited flags are reset last so the loaded values don't count as changes.
    ''' </summary>
    Private Sub LoadTagValues()
        Me._artworkMenu.SetFolder(Me._firstTrack.Path.GetDirectory())
        Dim albumRating As Integer
        ' The cue sheet button is enabled only for an album file whose cue sheet loads and is
        ' embedded or external.
        If Not Me._isAlbumFile Then
            Me._cueSheetButton.SetEnabled(False)
        Else
            Dim cue As CueSheet = CueSheetCache.GetOrLoadCue(Me._firstTrack)
            Me._cueSheetButton.SetEnabled((cue IsNot Nothing) AndAlso ((cue.SheetMode = CueMode.Embedded) OrElse (cue.SheetMode = CueMode.External)))
        End If
        ' The stored rating is divided by 20 for the rating control: a value of 70 becomes 3.5,
        ' and 100 becomes 5.
        Me._trackRating.Rating = (Me._editTrack.GetRating() / 20.0#)
        Me._trackRating.Invalidate()
        ' An album rating that is empty or not a whole number becomes -1. A valid value is passed
        ' through RoundRating.
        If Not Integer.TryParse(Me._editTrack.GetTagValue(TagCode.RatingAlbum), albumRating) Then
            albumRating = -1
        End If
        Me._albumRating.Rating = RatingControl.RoundRating(albumRating)
        Me._albumRating.Invalidate()
        Me._videoKindBox.SelectedIndex = CInt(Me._editTrack.GetVideoKind())
        Me.UpdateFieldVisibility()
        Me.LoadField(Me._storedTitle, TagCode.Title)
        Me.LoadField(Me._workBox, TagCode.Work)
        Me.LoadField(Me._movementNoBox, TagCode.MovementNo)
        Me.LoadField(Me._movementCountBox, TagCode.MovementCount)
        Me.LoadField(Me._movementNameBox, TagCode.MovementName)
        Me.LoadField(Me._artistEdit, TagCode.Artist)
        ' "+" shows that ArtistPeople values exist; otherwise a single space keeps the label in
        ' place without a mark.
        Me._artistPeopleLabel.Text = If(Me._editTrack.HasTagValue(TagCode.ArtistPeople), "+", " ")
        Me.LoadField(Me._storedAlbum, TagCode.Album)
        Me.LoadField(Me._seasonBox, TagCode.VideoSeason)
        Me.LoadField(Me._episodeBox, TagCode.VideoEpisode)
        Me.LoadField(Me._composerLabel, TagCode.Composer)
        Me.LoadField(Me._conductorBox, TagCode.Conductor)
        Me.LoadField(Me._publisherBox, TagCode.Publisher)
        Me.LoadField(Me._albumArtistEdit, TagCode.AlbumArtistTagged)
        ' All genre values are joined with semicolons so several genres show in one box. This is
        ' the only field loaded with an explicit text.
        Me.LoadField(Me._genreEdit, TagCode.Genre, TextUtilities.JoinSemicolon(Me._editTrack.GetTagValues(TagCode.Genre)))
        Me.LoadField(Me._yearBox, TagCode.Year)
        Me.LoadField(Me._trackNoBox, TagCode.TrackNo)
        Me.LoadField(Me._trackCountBox, TagCode.TrackCount)
        Me.LoadField(Me._discNoBox, TagCode.DiscNo)
        Me.LoadField(Me._discCountBox, TagCode.DiscCount)
        ' A device or read-only source shows the "no picture" placeholder instead of the usual
        ' artwork hint.
        If ((Me._firstFormat.Kind = FolderKind.Device) OrElse Me._firstFormat.IsReadOnly) Then
            Me._artworkImage.Text = Localiser.GetText("Tag.ctl.nopi", "no picture")
        Else
            Me.UpdateArtworkText()
        End If
        ' Shows whatever _currentArtwork holds and updates the tooltip to match.
        Me.SetArtwork(Me._currentArtwork)
        Me.LoadField(Me._commentBox, TagCode.Comment)
        Me.LoadField(Me._groupingBox, TagCode.Grouping)
        If Me._placement <> PanelPlacement.SameTab Then
            Me.ResetEditedFlags(Me._tagsGroup.Controls)
        End If
    End Sub

    ''' <summary>
    ''' Decides whether the movement rows are shown and sets the title caption.
    ''' ShiftControlPositions moves controls by a relative amount, so it is called only when
    ''' _showMovement actually changes; a second call without a change would move them again.
    ''' </summary>
    Private Sub UpdateFieldVisibility()
        If Not Me._editTrack Is Nothing Then
            ' A video file first turns movement display off. The title caption is left as it is
            ' for video files.
            If TagReader.IsVideoFile(Me._editTrack) Then
                If Me._showMovement Then
                    Me._showMovement = False
                    Me.ShiftControlPositions()
                End If
            ElseIf Me._isAlbumFile Then
                Me._titleLabel.Text = Localiser.GetText("Tag.ctl.fiti", "file title:")
            Else
                Me._titleLabel.Text = Localiser.GetText("Tag.ctl.trti", "track title:")
            End If
            ' This runs after the video branch as well, so a video track marked as a movement
            ' turns the rows back on, which means a second shift.
            If (Me._editTrack.IsMovement() <> Me._showMovement) Then
                Me._showMovement = Me._editTrack.IsMovement()
                Me.ShiftControlPositions()
            End If
        End If
        Me._workLabel.SetEnabled(Me._showMovement)
        Me._workBox.SetEnabled(Me._showMovement)
        Me._movementLabel.SetEnabled(Me._showMovement)
        Me._movementNoBox.SetEnabled(Me._showMovement)
        Me._movementCountLabel.SetEnabled(Me._showMovement)
        Me._movementCountBox.SetEnabled(Me._showMovement)
        Me._movementNameLabel.SetEnabled(Me._showMovement)
        Me._movementNameBox.SetEnabled(Me._showMovement)
        ' The shown movement boxes are brought forward in the z-order.
        If (Me._showMovement) Then
            CType(Me._workBox, ScrollHost).BringForward()
            CType(Me._movementNameBox, ScrollHost).BringForward()
            CType(Me._movementCountBox, ScrollHost).BringForward()
            CType(Me._movementNoBox, ScrollHost).BringForward()
        End If
    End Sub

    ''' <summary>
    ''' Moves controls down when the movement rows are shown and up when they are hidden, always by
    ''' the same signed amount. It assumes each call follows a real change in _showMovement.
    ''' </summary>
    Private Sub ShiftControlPositions()
        Dim item As TooltipControl
        If Me._placement = PanelPlacement.SameTab Then
            ' In SameTab, nothing moves unless _movementOffsets has entries.
            If (Me._movementOffsets.Count > 0) Then
                ' The step is one line height plus two gaps plus one box height. For example,
                ' LineHeight 15, ScaleTable(2) of 2 and DefaultHeight 20 give 39.
                Dim shift As Integer = (DisplayScale.LineHeight + (DisplayScale.ScaleTable(2) + (TextBoxControl.DefaultHeight + DisplayScale.ScaleTable(2))))
                If Not Me._showMovement Then
                    shift = -shift
                End If
                For Each component As Control In Me.Controls
                    item = TryCast(component, TooltipControl)
                    Dim rows As Integer
                    ' Controls without a Tag, or whose TagCode has no entry, stay where they are.
                    ' A control mapped to 2 rows moves twice the step.
                    If ((item IsNot Nothing) AndAlso (item.Tag IsNot Nothing) AndAlso (Me._movementOffsets.TryGetValue(CType(item.Tag, TagCode), rows))) Then
                        item.TopEdge = (item.TopEdge + (shift * rows))
                    End If
                Next
                ' The people marker is placed again relative to the artist label, which may itself
                ' have moved.
                Me._artistPeopleLabel.Position = New Point(Me._artistLabel.RightEdge - DisplayScale.ScaleTable(5), Me._artistLabel.TopEdge - DisplayScale.ScaleTable(2))
                Me.Invalidate()
                Return
            End If
        Else
            ' Two rows of box height plus spacing, where the spacing is 2 in ContentPane and 3
            ' otherwise. With DefaultHeight 20 the shift is 44 or 46.
            Dim shift As Integer = ((TextBoxControl.DefaultHeight + If((Me._placement = PanelPlacement.ContentPane), 2, 3)) * 2)
            If Not Me._showMovement Then
                shift = -shift
            End If
            For Each item In Me._shiftControls
                item.TopEdge = (item.TopEdge + shift)
            Next
            Me._tagsGroup.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Draws the selector icon just right of the title label, centred on it vertically, unless
    ''' _suppressSelector is set. It then draws a border around the comment box's text area, grown
    ''' by one pixel on each side.
    ''' </summary>
    Private Sub OnPanelPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
        If Not Me._suppressSelector Then
            e.Graphics.DrawImage(IconResources.SelectorIcon, New Point(Me._titleLabel.RightEdge, Me._titleLabel.GetCenteredTop(IconResources.SelectorIcon.Height)))
        End If
        BarImageRenderer.SkinColors.Editor.Input.Border.Draw(e.Graphics, Rectangle.Inflate(CType(Me._commentBox, ScrollHost).TextBounds, 1, 1))
    End Sub

    ''' <summary>
    ''' Flips the edited track's movement flag, relays out the fields and records the change in
    ''' _movementChanged. The panel is marked dirty even when no track is loaded, and focus always
    ''' returns to the title box.
    ''' </summary>
    Private Sub ToggleTrackFlag()
        Me.SetDirty(True)
        If (Me._editTrack IsNot Nothing) Then
            Me._editTrack.SetMovement(Not Me._editTrack.IsMovement())
            Me.UpdateFieldVisibility()
            Me._movementChanged = True
        End If
        Me._storedTitle.FocusControl()
    End Sub

    ''' <summary>
    ''' Prepares an internet artwork search. It repaints first, gives the search a new list of the
    ''' selected tracks and the track's core tag entries, and records the current version. The image
    ''' box that started the search shows a wait cursor and a searching message.
    ''' </summary>
    Private Sub OnSearchStarted(ByVal sender As Object, ByVal e As TagEditEventArgs)
        Me.Update()
        e.Tags = New List(Of MediaFile)(Me._selectedTracks)
        e.Fields = Me._editTrack.GetCoreTagEntries()
        ' OnSearchCompleted compares this saved version with _searchVersion, so results that
        ' arrive after the version has moved on are dropped.
        Me._searchStartVersion = Me._searchVersion
        With CType(e.Context, ImageBox)
            .Cursor = Cursors.WaitCursor
            .Text = Localiser.GetText("Tag.ctl.sein", "searching internet...")
        End With
    End Sub

    ''' <summary>
    ''' Handles the end of a search. It always restores the image box's cursor and hint while the
    ''' panel exists, but applies the picture only if the version has not changed and a result came
    ''' back. Any exception is passed to ErrorLog.ShowStartupError.
    ''' </summary>
    Private Sub OnSearchCompleted(ByVal sender As Object, ByVal e As ItemEventArgs)
        Try
            If Not Me.IsDisposed Then
                With CType(e.Value, ImageBox)
                    .Cursor = Cursors.Default
                    .Text = Me._artworkHint
                    If (Me._searchStartVersion = Me._searchVersion) Then
                        If (e.Source IsNot Nothing) Then
                            Dim target As Control
                            Dim picture As PictureInfo
                            ' For the main image or the panel's "picture" control, when the track
                            ' already has artwork, the first picture keeps its descriptor and only
                            ' its data is replaced.
                            If (.Equals(Me._artworkImage) OrElse .Equals(Me._artworkPanel.Controls("picture"))) AndAlso (Me._editTrack.Artwork.PictureCount() > 0) Then
                                picture = New PictureInfo() With {.Descriptor = Me._editTrack.Artwork.Item(0), .Data = e.Source.ImageData}
                                target = Me._artworkPanel
                            Else
                                ' Otherwise the result is added as a new front cover. The target
                                ' is the artwork panel for the main image, or the image box's
                                ' parent for any other box.
                                picture = New PictureInfo(PictureType.FrontCover, e.Source.ImageData)
                                ArtworkService.TryAddArtworkQuietly(Me._editTrack, picture)
                                If (.Equals(Me._artworkImage)) Then
                                    target = Me._artworkPanel
                                Else
                                    target = .Parent
                                End If
                            End If
                            ' TryApplyPicture gets an empty source path because the image came
                            ' from a search, not a file.
                            If Me.TryApplyPicture(target, picture, FilePath2.Empty, e.Source, False) Then
                                ' Only the main image and the panel picture make the panel dirty
                                ' and replace _currentArtwork. When the panel picture was the
                                ' target, the main image's snapshot is updated too so both show
                                ' the same picture.
                                If (.Equals(Me._artworkImage) OrElse .Equals(Me._artworkPanel.Controls("picture"))) Then
                                    Me.SetDirty(True)
                                    Me._currentArtwork = picture
                                    Me.ShowPicture(Me._currentArtwork)
                                    If Not .Equals(Me._artworkImage) Then
                                        Me._artworkImage.SetImageSnapshot(picture)
                                    End If
                                Else
                                    .SetImageSnapshot(picture)
                                End If
                                ' The tooltip describes the applied picture, using the first
                                ' track's details.
                                .TooltipText = ArtworkService2.BuildArtworkDescription(Me._firstTrack, picture.Descriptor, picture.Data, Nothing)
                            End If
                        End If
                    End If
                End With
            End If
        Catch ex As Exception
            ErrorLog.ShowStartupError(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Turns picture editing on or off to match the label's checked state, but only when
    ''' _canEditPicture allows it.
    ''' </summary>
    Private Sub OnArtworkLabelClick(ByVal sender As Object, ByVal e As EventArgs)
        If (Me._canEditPicture) Then
            Me.SetPictureEditing(Me._artworkLabel.Checked)
        End If
    End Sub

    ''' <summary>
    ''' Updates the image and its tooltip together. Passing Nothing clears both.
    ''' </summary>
    Private Sub SetArtwork(ByVal picture As PictureInfo)
        Me._artworkImage.SetImageSnapshot(picture)
        Me.UpdateArtworkDisplay(picture)
    End Sub

    ''' <summary>
    ''' A missing picture, or one with empty data, clears the tooltip instead of building a
    ''' description.
    ''' </summary>
    Private Sub UpdateArtworkDisplay(ByVal picture As PictureInfo)
        If ((picture Is Nothing) OrElse (picture.Data.IsEmpty())) Then
            Me._artworkImage.TooltipText = Nothing
        Else
            Me._artworkImage.TooltipText = ArtworkService2.BuildArtworkDescription(Me._firstTrack, picture.Descriptor, picture.Data, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Handles a picture dropped on the artwork. When dropping is not allowed, the artwork is
    ''' cleared and the drop is not cancelled. Otherwise the picture reuses the first existing
    ''' descriptor, or is a front cover when the track has none. If TryApplyPicture fails, the drop
    ''' is cancelled.
    ''' </summary>
    Private Sub OnArtworkDrop(ByVal sender As Object, ByVal e As ArtworkDropEventArgs)
        If Not Me._canDropArtwork Then
            Me.SetArtwork(Nothing)
        Else
            Dim picture As PictureInfo
            If (Me._editTrack.Artwork.PictureCount() = 0) Then
                picture = New PictureInfo(PictureType.FrontCover, e.Image.ImageData)
            Else
                picture = New PictureInfo(Me._editTrack.Artwork.Item(0), e.Image.ImageData)
            End If
            If Not Me.TryApplyPicture(Me._artworkPanel, picture, e.SourcePath, e.Image, False) Then
                e.Cancel = True
            Else
                ' Copies the picture's data back into the drop arguments, so the drop source holds
                ' the same bytes as the applied picture.
                e.Image.ImageData = picture.Data
                Me._artworkLabel.Checked = True
                Me.SetDirty(True)
                ' When artwork already exists, only its data is replaced, so _currentArtwork keeps
                ' its own descriptor.
                If Me._currentArtwork Is Nothing Then
                    Me._currentArtwork = picture
                Else
                    Me._currentArtwork.Data = picture.Data
                End If
                Me.ShowPicture(Me._currentArtwork)
            End If
        End If
    End Sub

End Class
