' Builds, clears, loads and relayouts the first tag tab of the tag editor panel.
' InitialiseTags1Tab runs once to give each control its text, tag code, tab index and autocomplete
' source, then adds the controls to tags1Tab and wires their event handlers. ResetTags1Tab blanks
' every field and error icon, and LoadTags1Tab fills them from workingFile, mostly through
' SetField. SetTrackTitleLabel relies on the classicalShiftControls array built in
' InitialiseTags1Tab and on the showClassicalTags flag. It moves those controls up or down when
' the classical work and movement fields are shown or hidden, so initialisation must come before
' any load.
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend NotInheritable Class TagEditorPanel
    Inherits DesignerPanel

    ' methods
    Private Sub InitialiseTags1Tab()
        ' Picks the controls that slide down when the classical rows appear. In the content pane
        ' layout, genre, composer, conductor, comment and grouping are left out of this array, so
        ' they keep their position when the rows are shown or hidden.
        If Me.dock = WindowDock.ContentPane Then
            Me.classicalShiftControls = New Win32Control() {artistLabel, artistField, multiArtistLabel, albumLabel, albumField, albumArtistLabel, albumArtistField, seasonLabel, seasonField, episodeLabel, episodeField, discCountLabel, discCountField, discNoLabel, discNoField, trackCountLabel, trackCountField, trackNoLabel, trackNoField, yearLabel, yearField, publisherLabel, publisherField}
        Else
            Me.classicalShiftControls = New Win32Control() {artistLabel, artistField, multiArtistLabel, albumLabel, albumField, albumArtistLabel, albumArtistField, seasonLabel, seasonField, episodeLabel, episodeField, genreLabel, genreField, discCountLabel, discCountField, discNoLabel, discNoField, trackCountLabel, trackCountField, trackNoLabel, trackNoField, yearLabel, yearField, composerLabel, composerField, conductorLabel, conductorField, commentField, commentLabel, groupingLabel, groupingField, publisherLabel, publisherField}
        End If
        Me.tags1Tab.SuspendLayout()
        ' The tab height grows by seven times fontDeltaHeight on top of a base of 311. For
        ' example, a fontDeltaHeight of 2 gives a height of 325.
        Me.tags1Tab.Bounds = New Rectangle(4, 23, 562, 311 + Me.fontDeltaHeight * 7)
        Me.tags1Tab.Text = Localisation.GetTranslation("Tag.ctl.Tags   ", "Tags   ")

        With Me.primaryPictureLabel
            .Text = Localisation.GetTranslation("Tag.ctl.artwork:", "artwork:")
            .Visible = False
        End With
        With Me.primaryPicture
            .AllowDrop = True
            .AllowShowFullPicture = True
            .SizeMode = PictureBoxSizeMode.Zoom
            ' TabStop is set through the Windows Forms Control base type, so the base class
            ' property is the one that gets assigned.
            DirectCast(Me.primaryPicture, System.Windows.Forms.Control).TabStop = False
            ' Sets the placeholder text before any file is loaded. It shows the mixed-artwork text
            ' centred or the default message top-left, depending on artworkMixed.
            Me.SetPrimaryPictureMessage()
        End With
        With Me.trackRatingLabel
            .Tag = TagCode.Rating
            .Text = Localisation.GetTranslation("Tag.ctl.trra", "track rating:")
        End With
        With Me.trackRatingField
            ' A value of -1 is the cleared rating state. ResetTags1Tab puts both rating fields
            ' back to it, and LoadTags1Tab replaces it from the file.
            .Value = -1
        End With
        With Me.albumRatingLabel
            .Tag = TagCode.RatingAlbum
        End With
        With Me.albumRatingField
            .Value = -1
        End With
        With Me.kindLabel
            .Tag = TagCode.VideoKind
            .Text = Localisation.GetTranslation("Tag.ctl.kind:", "kind:")
        End With
        With Me.kindField
            .DropDownStyle = ComboBoxStyle.DropDownList
            ' LoadTags1Tab assigns the file's VideoKind directly to SelectedIndex, so the order of
            ' this list has to line up with the VideoKind numbering.
            .AddItems(ReferenceData.List(TagCode.VideoKind))
            .TabIndex = 19
        End With
        With Me.titleLabel
            .Tag = TagCode.Title
            ' Clicks on the title label are hit-tested by tags1Tab_MouseDown over a rectangle
            ' enlarged around the label. That handler toggles the classical layout.
            .DisableClick = True
        End With
        With Me.titleField
            .Tag = TagCode.Title
            .AutoCompleteItems = Library.GetDistinctValues(TagCode.Title)
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .TabIndex = 20
        End With
        With Me.workLabel
            .Text = Localisation.GetTranslation("Tag.ctl.work", "work:")
            .Tag = TagCode.Work
        End With
        With Me.workField
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .Tag = TagCode.Work
            .TabIndex = 21
        End With
        With Me.movementNoLabel
            .Text = Localisation.GetTranslation("Tag.ctl.movement", "movement:")
            .Tag = TagCode.MovementNo
        End With
        With Me.movementNoField
            ' Three characters cap the movement number at 999. The movement count field below uses
            ' the same limit plus an integer edit mask.
            .MaxLength = 3
            .Tag = TagCode.MovementNo
            .TabIndex = 22
        End With
        With Me.movementCountLabel
            .Text = ofText
            .Tag = TagCode.MovementCount
        End With
        With Me.movementCountField
            .EditMask = StandardEditMask.Integer
            .Tag = TagCode.MovementCount
            .MaxLength = 3
            .TabIndex = 23
        End With
        With Me.movementNameLabel
            .Text = Localisation.GetTranslation("RSE.msg.name:", "name:")
            .Tag = TagCode.MovementName
        End With
        With Me.movementNameField
            .Tag = TagCode.MovementName
            .TabIndex = 24
        End With
        With Me.artistLabel
            .Tag = TagCode.Artist
            .Text = Localisation.GetTranslation("Tag.ctl.artist:", "artist:")
        End With
        Dim tagValues() As String
        ' The distinct artist values are fetched once and reused as the seed for the album artist
        ' suggestions below.
        tagValues = Library.GetDistinctValues(TagCode.Artist)
        With Me.artistField
            .AutoCompleteItems = tagValues
            .AutoCompleteMultiValue = True
            .AutoCompleteNames = True
            .AutoCompleteMode = AutoCompleteMode.Suggest
            ' The right padding leaves DPI-scaled room for the selector button that
            ' EnableSelectorButton adds later. Composer, conductor and genre get the same padding
            ' for the same reason.
            .Padding = New Padding(2, 2, Display.DpiScaledPx(22), 2)
            .Tag = TagCode.Artist
            .TabIndex = 30
        End With
        With Me.multiArtistLabel
            .Font = Fonts.Tiny
        End With
        With Me.albumArtistLabel
            .Tag = TagCode.AlbumArtistTagged
            .Text = Localisation.GetTranslation("Tag.ctl.alar", "album artist:")
        End With
        ' The values are copied into a new list so the extra entry is not added to the array that
        ' artistField already uses. Contains is an exact, case-sensitive match, so only an
        ' identical existing entry prevents the add.
        Dim albumArtists As New List(Of String)(tagValues)
        If Not albumArtists.Contains("Various Artists") Then
            albumArtists.Add("Various Artists")
        End If
        Me.albumArtistField.AutoCompleteItems = albumArtists.ToArray()
        With Me.albumArtistField
            .AutoCompleteNames = True
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .Tag = TagCode.AlbumArtistTagged
            .TabIndex = 80
        End With
        With Me.albumLabel
            .Tag = TagCode.Album
            .Text = Localisation.GetTranslation("Tag.ctl.album:", "album:")
        End With
        With Me.albumField
            .AutoCompleteItems = Library.GetDistinctValues(TagCode.Album)
            .AutoCompleteNames = True
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .Tag = TagCode.Album
            .TabIndex = 90
        End With
        With Me.seasonLabel
            .Tag = TagCode.VideoSeason
            .Text = Localisation.GetTranslation("Tag.ctl.season:", "season/ episode:")
            ' Season and episode start hidden, and nothing in this method makes them visible.
            .Visible = False
        End With
        With Me.seasonField
            .Tag = TagCode.VideoSeason
            .TabIndex = 90
            .Visible = False
        End With
        With Me.episodeLabel
            .Tag = TagCode.VideoEpisode
            .Text = "/"
            .Visible = False
        End With
        With Me.episodeField
            .Tag = TagCode.VideoEpisode
            .TabIndex = 91
            .Visible = False
        End With
        With Me.yearLabel
            .Tag = TagCode.Year
            .Text = Localisation.GetTranslation("Tag.ctl.year:", "year:")
        End With
        With Me.yearField
            .Tag = TagCode.Year
            .TabIndex = 100
        End With
        With Me.trackNoLabel
            .Tag = TagCode.TrackNo
            .Text = Localisation.GetTranslation("Tag.ctl.track:", "track:")
        End With
        With Me.trackNoField
            .Tag = TagCode.TrackNo
            .TabIndex = 110
        End With
        With Me.trackCountLabel
            .Tag = TagCode.TrackCount
            .Text = ofText
        End With
        With Me.trackCountField
            .Tag = TagCode.TrackCount
            .TabIndex = 120
        End With
        With Me.discNoLabel
            .Tag = TagCode.DiscNo
            .Text = Localisation.GetTranslation("Tag.ctl.disc:", "disc:")
        End With
        With Me.discNoField
            .Tag = TagCode.DiscNo
            .TabIndex = 130
        End With
        With Me.discCountLabel
            .Tag = TagCode.DiscCount
            .Text = ofText
        End With
        With Me.discCountField
            .Tag = TagCode.DiscCount
            .TabIndex = 140
        End With
        With Me.publisherLabel
            .Tag = TagCode.Publisher
            .Text = Localisation.GetTranslation("Tag.ctl.publisher:", "publisher:")
        End With
        With Me.publisherField
            .AutoCompleteItems = Library.GetDistinctValues(TagCode.Publisher)
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .Tag = TagCode.Publisher
            .TabIndex = 150
        End With
        With Me.composerLabel
            .Tag = TagCode.Composer
            .Text = Localisation.GetTranslation("Tag.ctl.composer:", "composer:")
        End With
        With Me.composerField
            .AutoCompleteMultiValue = True
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .Padding = New Padding(2, 2, Display.DpiScaledPx(22), 2)
            .Tag = TagCode.Composer
            .TabIndex = 160
        End With
        With Me.conductorLabel
            .Tag = TagCode.Conductor
            .Text = Localisation.GetTranslation("Tag.ctl.conductor:", "conductor:")
        End With
        With Me.conductorField
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .Padding = New Padding(2, 2, Display.DpiScaledPx(22), 2)
            .Tag = TagCode.Conductor
            .TabIndex = 162
        End With
        With Me.genreLabel
            .Tag = TagCode.Genre
            .Text = Localisation.GetTranslation("Tag.ctl.genre:", "genre:")
        End With
        With Me.genreField
            ' Genre suggestions come from the fixed reference list rather than from values already
            ' in the library.
            .AutoCompleteItems = ReferenceData.List(TagCode.Genre)
            .AutoCompleteMultiValue = True
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .Padding = New Padding(2, 2, Display.DpiScaledPx(22), 2)
            .Tag = TagCode.Genre
            .TabIndex = 170
        End With
        With Me.commentLabel
            .Tag = TagCode.Comment
            .Text = Localisation.GetTranslation("Tag.ctl.comments:", "comments:")
        End With
        With Me.commentField
            ' The comment box is the only multi-line field here and gets a vertical scroll bar.
            ' Its zero side padding differs from the selector-bearing fields.
            .Padding = New Padding(0, 2, 0, 2)
            .ScrollBars = ScrollBars.Vertical
            .MultiLine = True
            .Tag = TagCode.Comment
            .TabIndex = 190
        End With
        With Me.groupingLabel
            .Tag = TagCode.Grouping
            .Text = Localisation.GetTranslation("Tag.ctl.grouping:", "grouping:")
        End With
        With Me.groupingField
            .AutoCompleteMultiValue = True
            .AutoCompleteMode = AutoCompleteMode.Suggest
            .Tag = TagCode.Grouping
            .TabIndex = 200
        End With
        With Me.editCuesheetButton
            .Text = Localisation.GetTranslation("Tag.btn.EdCu", "Edit Cuesheet")
            .Visible = False
        End With
        ' Error icons sit at the top-left of these twelve fields. ResetTags1Tab clears errors on
        ' the same fields and also on albumRatingField.
        With Me.errorProvider
            .SetIconAlignment(Me.artistField, ErrorIconAlignment.TopLeft)
            .SetIconAlignment(Me.titleField, ErrorIconAlignment.TopLeft)
            .SetIconAlignment(Me.albumField, ErrorIconAlignment.TopLeft)
            .SetIconAlignment(Me.albumArtistField, ErrorIconAlignment.TopLeft)
            .SetIconAlignment(Me.genreField, ErrorIconAlignment.TopLeft)
            .SetIconAlignment(Me.composerField, ErrorIconAlignment.TopLeft)
            .SetIconAlignment(Me.publisherField, ErrorIconAlignment.TopLeft)
            .SetIconAlignment(Me.yearField, ErrorIconAlignment.TopLeft)
            .SetIconAlignment(Me.trackNoField, ErrorIconAlignment.TopLeft)
            .SetIconAlignment(Me.trackCountField, ErrorIconAlignment.TopLeft)
            .SetIconAlignment(Me.discNoField, ErrorIconAlignment.TopLeft)
            .SetIconAlignment(Me.discCountField, ErrorIconAlignment.TopLeft)
        End With
        With Me.primaryPicture
            .ContextMenuStrip = Me.trackPictureContextMenu
        End With
        ' All controls are added in a single AddRange call while layout is suspended.
        Me.tags1Tab.Controls.AddRange(New Win32Control() {Me.primaryPicture, Me.primaryPictureLabel, Me.groupingField, Me.groupingLabel, Me.commentField, Me.commentLabel, Me.genreField, Me.genreLabel, Me.conductorField, Me.conductorLabel, Me.composerField, Me.composerLabel, Me.publisherField, Me.publisherLabel, Me.discCountField, Me.discCountLabel, Me.discNoField, Me.discNoLabel, Me.trackCountField, Me.trackCountLabel, Me.trackNoField, Me.trackNoLabel, Me.yearField, Me.yearLabel, Me.episodeField, Me.episodeLabel, Me.seasonField, Me.seasonLabel, Me.albumField, Me.albumLabel, Me.albumArtistField, Me.albumArtistLabel, Me.artistField, Me.multiArtistLabel, Me.artistLabel, Me.movementNameField, Me.movementCountField, Me.movementNoField, Me.movementNameLabel, Me.movementCountLabel, Me.movementNoLabel, Me.workField, Me.workLabel, Me.titleField, Me.titleLabel, Me.kindField, Me.kindLabel, Me.trackRatingField, Me.albumRatingField, Me.albumRatingLabel, Me.trackRatingLabel, Me.editCuesheetButton})
        Me.editCuesheetButton.Font = Fonts.Small
        ' Passing False resumes layout logic without forcing an immediate layout pass.
        Me.tags1Tab.ResumeLayout(False)

        AddFieldHandler(Me.tags1Tab)
        AddHandler Me.tags1Tab.Paint, New PaintEventHandler(AddressOf Me.tags1Tab_Paint)
        AddHandler Me.tags1Tab.MouseDown, New MouseEventHandler(AddressOf Me.tags1Tab_MouseDown)
        AddHandler Me.primaryPictureLabel.Click, New EventHandler(AddressOf Me.primaryPictureLabel_Click)
        AddHandler Me.primaryPicture.PictureChanging, New PictureBox.PictureChangingEventHandler(AddressOf Me.primaryPicture_PictureChanging)
        AddHandler Me.primaryPicture.OriginalPictureRequested, New PictureBox.OriginalPictureRequestedEventHandler(AddressOf Me.picture_OriginalPictureRequested)
        AddHandler Me.trackRatingField.ValueChanged, New EventHandler(AddressOf Me.trackRatingField_ValueChanged)
        AddHandler Me.albumRatingField.ValueChanged, New EventHandler(AddressOf Me.albumRatingField_ValueChanged)
        AddHandler Me.kindField.SelectedIndexChanged, New EventHandler(AddressOf Me.kindField_SelectedIndexChanged)
        AddHandler Me.titleLabel.MouseDown, New MouseEventHandler(AddressOf Me.titleLabel_MouseDown)
        AddHandler Me.titleField.KeyPress, New KeyPressEventHandler(AddressOf Me.titleField_KeyPress)
        AddHandler Me.titleField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.titleField_Leave)
        AddHandler Me.workField.Enter, New EventHandler(AddressOf Me.workField_Enter)
        AddHandler Me.workField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.workField_Leave)
        AddHandler Me.movementNoField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.movementNoField_Leave)
        AddHandler Me.movementCountField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.movementCountField_Leave)
        AddHandler Me.movementNameField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.movementNameField_Leave)
        AddHandler Me.artistField.KeyPress, New KeyPressEventHandler(AddressOf Me.artistField_KeyPress)
        AddHandler Me.artistField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.artistField_Leave)
        ' Besides adding its button, EnableSelectorButton connects the button's click to the
        ' splitter handler. The same pattern is used for composer, conductor and genre.
        Me.artistField.EnableSelectorButton(New EventHandler(AddressOf Me.artistSplitterButton_Click))
        AddHandler Me.composerField.Enter, New EventHandler(AddressOf Me.composerField_Enter)
        AddHandler Me.composerField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.composerField_Leave)
        Me.composerField.EnableSelectorButton(New EventHandler(AddressOf Me.composerSplitterButton_Click))
        AddHandler Me.conductorField.Enter, New EventHandler(AddressOf Me.conductorField_Enter)
        AddHandler Me.conductorField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.conductorField_Leave)
        Me.conductorField.EnableSelectorButton(New EventHandler(AddressOf Me.conductorSplitterButton_Click))
        AddHandler Me.albumField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.albumField_Leave)
        AddHandler Me.seasonField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.seasonField_Leave)
        AddHandler Me.episodeField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.episodeField_Leave)
        AddHandler Me.publisherField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.publisherField_Leave)
        AddHandler Me.albumArtistField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.albumArtistField_Leave)
        AddHandler Me.yearField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.yearField_Leave)
        AddHandler Me.trackNoLabel.Click, New EventHandler(AddressOf Me.trackNoLabel_Click)
        AddHandler Me.trackNoField.KeyPress, New KeyPressEventHandler(AddressOf Me.trackNoField_KeyPress)
        AddHandler Me.trackNoField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.trackNoField_Leave)
        AddHandler Me.trackCountField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.trackCountField_Leave)
        AddHandler Me.discNoField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.discNoField_Leave)
        AddHandler Me.discCountField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.discCountField_Leave)
        AddHandler Me.genreField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.genreField_Leave)
        Me.genreField.EnableSelectorButton(New EventHandler(AddressOf Me.genreSplitterButton_Click))
        AddHandler Me.commentField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.commentField_Leave)
        AddHandler Me.groupingField.Enter, New EventHandler(AddressOf Me.groupingField_Enter)
        AddHandler Me.groupingField.Leave, New TextBox.LeaveEventHandler(AddressOf Me.groupingField_Leave)
        AddHandler Me.editCuesheetButton.Click, New EventHandler(AddressOf Me.editCuesheetButton_Click)
    End Sub

    ''' <summary>
    ''' Picks the artwork placeholder: the mixed-values text centred when artworkMixed is set,
    ''' otherwise the default message aligned top-left. LoadTags1Tab calls it again unless the
    ''' source storage is a CD or high-latency.
    ''' </summary>
    Private Sub SetPrimaryPictureMessage()
        If Me.artworkMixed Then
            Me.primaryPicture.Text = Me.mixedText
            Me.primaryPicture.TextAlign = ContentAlignment.MiddleCenter
        Else
            Me.primaryPicture.Text = Me.defaultArtworkMessage
            Me.primaryPicture.TextAlign = ContentAlignment.TopLeft
        End If
    End Sub

    ''' <summary>
    ''' Returns the tab to a blank state. It clears the dirty flag first, then removes error icons
    ''' by setting empty messages. It empties the picture, puts ratings back to -1, leaves the kind
    ''' combo with no selection and blanks every text field. Finally it reapplies the current
    ''' enabled state and unchecks any CheckBox child that has a Tag.
    ''' </summary>
    Private Sub ResetTags1Tab()
        Me.IsDirty = False

        Me.errorProvider.SetError(Me.albumRatingField, "")
        Me.errorProvider.SetError(Me.artistField, "")
        Me.errorProvider.SetError(Me.titleField, "")
        Me.errorProvider.SetError(Me.albumField, "")
        Me.errorProvider.SetError(Me.albumArtistField, "")
        Me.errorProvider.SetError(Me.composerField, "")
        Me.errorProvider.SetError(Me.genreField, "")
        Me.errorProvider.SetError(Me.yearField, "")
        Me.errorProvider.SetError(Me.publisherField, "")
        Me.errorProvider.SetError(Me.trackNoField, "")
        Me.errorProvider.SetError(Me.trackCountField, "")
        Me.errorProvider.SetError(Me.discNoField, "")
        Me.errorProvider.SetError(Me.discCountField, "")

        Me.primaryPicture.Clear()
        Me.primaryPicture.ToolTipText = Nothing
        Me.primaryPicture.Clear()
        Me.trackRatingField.Value = -1
        Me.albumRatingField.Value = -1
        Me.kindField.SelectedIndex = -1
        Me.titleField.Text = ""
        Me.workField.Text = ""
        Me.movementNoField.Text = ""
        Me.movementCountField.Text = ""
        Me.movementNameField.Text = ""
        Me.artistField.Text = ""
        Me.composerField.Text = ""
        Me.conductorField.Text = ""
        Me.albumField.Text = ""
        Me.publisherField.Text = ""
        Me.albumArtistField.Text = ""
        Me.seasonField.Text = ""
        Me.episodeField.Text = ""
        Me.trackNoField.Text = ""
        Me.trackCountField.Text = ""
        Me.discNoField.Text = ""
        Me.discCountField.Text = ""
        Me.yearField.Text = ""
        Me.genreField.Text = ""
        Me.commentField.Text = ""
        Me.groupingField.Text = ""
        ' The enabled state is reapplied after the values are cleared, using the panel's isEnabled
        ' flag.
        Me.SetTags1TabEnabled(Me.isEnabled)
        ' Only CheckBox children that have a non-null Tag are unchecked. Untagged check boxes keep
        ' their state.
        For Each child As System.Windows.Forms.Control In Me.tags1Tab.Controls
            Dim checkBox As CheckBox = TryCast(child, CheckBox)
            If ((Not checkBox Is Nothing) AndAlso (Not checkBox.Tag Is Nothing)) Then
                checkBox.Checked = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the text of the matching "original" fields back into just five editors: title, album,
    ''' album artist, artist and composer. All other fields are left unchanged.
    ''' </summary>
    Private Sub ResetTags1TabValues()
        Me.titleField.Text = Me.titleOriginalField.Text
        Me.albumField.Text = Me.albumOriginalField.Text
        Me.albumArtistField.Text = Me.albumArtistOriginalField.Text
        Me.artistField.Text = Me.artistOriginalField.Text
        Me.composerField.Text = Me.composerOriginalField.Text
    End Sub

    ''' <summary>
    ''' Passes the enabled flag to ResetState on every editable control on the tab. It also covers
    ''' the selector buttons of artist, composer, conductor and genre, so those buttons follow their
    ''' text boxes.
    ''' </summary>
    Private Sub SetTags1TabEnabled(ByVal enabled As Boolean)
        Me.primaryPicture.ResetState(enabled)
        Me.trackRatingField.ResetState(enabled)
        Me.albumRatingField.ResetState(enabled)
        Me.kindField.ResetState(enabled)
        Me.titleField.ResetState(enabled)
        Me.workField.ResetState(enabled)
        Me.movementNoField.ResetState(enabled)
        Me.movementCountField.ResetState(enabled)
        Me.movementNameField.ResetState(enabled)
        Me.artistField.ResetState(enabled)
        Me.artistField.Selector.ResetState(enabled)
        Me.artistField.Selector.ResetState(enabled)
        Me.composerField.ResetState(enabled)
        Me.composerField.Selector.ResetState(enabled)
        Me.composerField.Selector.ResetState(enabled)
        Me.conductorField.ResetState(enabled)
        Me.conductorField.Selector.ResetState(enabled)
        Me.albumField.ResetState(enabled)
        Me.seasonField.ResetState(enabled)
        Me.episodeField.ResetState(enabled)
        Me.publisherField.ResetState(enabled)
        Me.albumArtistField.ResetState(enabled)
        Me.trackNoField.ResetState(enabled)
        Me.trackCountField.ResetState(enabled)
        Me.discNoField.ResetState(enabled)
        Me.discCountField.ResetState(enabled)
        Me.yearField.ResetState(enabled)
        Me.genreField.ResetState(enabled)
        Me.genreField.Selector.ResetState(enabled)
        Me.genreField.Selector.ResetState(enabled)
        Me.commentField.ResetState(enabled)
        Me.groupingField.ResetState(enabled)
    End Sub

    ''' <summary>
    ''' Fills the tab from workingFile. It sets the picture menu's default folder from originalFile
    ''' and decides whether the cue sheet button is visible. It then converts both ratings, selects
    ''' the video kind, updates the title label and layout, loads every text field and sets the
    ''' artwork. The last step unchecks any tagged check boxes.
    ''' </summary>
    Private Sub LoadTags1Tab()
        Me.trackPictureContextMenu.DefaultPicturePath = Me.originalFile.Url.FolderPath

        If Not Me.IsSingleVirtualFile Then
            Me.editCuesheetButton.Visible = False
        Else
            Dim cueSheet As CueSheet = CueSheetManager.GetCueSheet(Me.originalFile)
            ' The cue sheet button is shown only for a single virtual file whose cue sheet exists
            ' and is embedded or external. Any other cue sheet type, or none, hides it.
            Me.editCuesheetButton.Visible = ((Not cueSheet Is Nothing) AndAlso ((cueSheet.Type = CueSheetType.Embedded) OrElse (cueSheet.Type = CueSheetType.External)))
        End If

        ' The stored rating is divided by 20 to get the star value. For example, 80 gives 4.0 and
        ' 50 gives 2.5.
        Me.trackRatingField.Value = (CDbl(Me.workingFile.Rating) / 20)
        Me.trackRatingField.Invalidate()
        Dim albumRating As Integer
        ' A missing or non-numeric album rating falls back to -1 before it is scaled for the star
        ' control.
        If Not Integer.TryParse(Me.workingFile(TagCode.RatingAlbum), albumRating) Then
            albumRating = -1
        End If
        Me.albumRatingField.Value = StarRating.GetScaled1To5Rating(albumRating)
        Me.albumRatingField.Invalidate()
        Me.kindField.SelectedIndex = Me.workingFile.VideoKind
        ' Runs before the fields are filled so the title label text and the classical row layout
        ' already match this file.
        Me.SetTrackTitleLabel()
        Me.SetField(Me.titleField, TagCode.Title)
        Me.SetField(Me.workField, TagCode.Work)
        Me.SetField(Me.movementNoField, TagCode.MovementNo)
        Me.SetField(Me.movementCountField, TagCode.MovementCount)
        Me.SetField(Me.movementNameField, TagCode.MovementName)
        Me.SetField(Me.artistField, TagCode.Artist)
        ' The small label shows "+" when the file has a value for ArtistPeople and a single space
        ' otherwise.
        Me.multiArtistLabel.Text = If(Me.workingFile.TagHasValue(TagCode.ArtistPeople), "+", " ")
        Me.SetField(Me.albumField, TagCode.Album)
        Me.SetField(Me.seasonField, TagCode.VideoSeason)
        Me.SetField(Me.episodeField, TagCode.VideoEpisode)
        Me.SetField(Me.composerField, TagCode.Composer)
        Me.SetField(Me.conductorField, TagCode.Conductor)
        Me.SetField(Me.publisherField, TagCode.Publisher)
        Me.SetField(Me.albumArtistField, TagCode.AlbumArtistTagged)
        ' The genre field is loaded from all the values of the Genres tag combined into one
        ' string, not from the single Genre value.
        Me.SetField(Me.genreField, TagCode.Genre, StringHelper.GetCombinedValue(Me.workingFile.GetTagValues(TagCode.Genres), True))
        Me.SetField(Me.yearField, TagCode.Year)
        Me.SetField(Me.trackNoField, TagCode.TrackNo)
        Me.SetField(Me.trackCountField, TagCode.TrackCount)
        Me.SetField(Me.discNoField, TagCode.DiscNo)
        Me.SetField(Me.discCountField, TagCode.DiscCount)
        ' For CD storage or a high-latency source, the placeholder reads "no picture" instead of
        ' the usual artwork message.
        If ((Me.sourceFileStorage.StorageType = StorageType.CdStorage) OrElse Me.sourceFileStorage.IsHighLatency) Then
            Me.primaryPicture.Text = Localisation.GetTranslation("Tag.ctl.nopi", "no picture")
        Else
            Me.SetPrimaryPictureMessage()
        End If
        Me.SetTrackPicture(Me.artworkPrimaryPicture)
        Me.SetField(Me.commentField, TagCode.Comment)
        Me.SetField(Me.groupingField, TagCode.Grouping)
        ' After loading, every CheckBox child with a Tag is cleared, just as ResetTags1Tab does.
        For Each child As System.Windows.Forms.Control In Me.tags1Tab.Controls
            Dim checkBox As CheckBox = TryCast(child, CheckBox)
            If ((((Not checkBox Is Nothing) AndAlso (Not child.Tag Is Nothing)) AndAlso checkBox.Checked)) Then
                checkBox.Checked = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets the title label text and shows or hides the classical work and movement rows. Video
    ''' files always turn the classical rows off and leave the label text untouched. Otherwise the
    ''' label reads "file title:" for a single virtual file and "track title:" for anything else.
    ''' </summary>
    Private Sub SetTrackTitleLabel()
        If (Not Me.workingFile Is Nothing) Then
            Dim showClassical As Boolean = Me.workingFile.ShowClassicialTags
            If File.IsVideoFile(Me.workingFile, True) Then
                showClassical = False
            ElseIf Me.IsSingleVirtualFile Then
                Me.titleLabel.Text = Localisation.GetTranslation("Tag.ctl.fiti", "file title:")
            Else
                Me.titleLabel.Text = Localisation.GetTranslation("Tag.ctl.trti", "track title:")
            End If
            ' The shift is relative to current positions, so it happens only when the wanted state
            ' differs from showClassicalTags. This keeps repeated loads from moving the controls
            ' again and keeps the flag matching their real positions.
            If (showClassical <> Me.showClassicalTags) Then
                Me.showClassicalTags = showClassical
                ' The offset is two rows of the default text box height plus a gap of 2 in the
                ' content pane or 3 elsewhere. For example, with a default height of 20 in the
                ' content pane, (20 + 2) * 2 = 44: the controls move down 44 when the rows appear
                ' and up 44 when they are hidden.
                Dim offset As Integer = ((TextBox.DefaultHeight + If((Me.dock = WindowDock.ContentPane), 2, 3)) * 2)
                If (Not Me.showClassicalTags) Then
                    offset = -offset
                End If
                For Each shiftControl As Win32Control In Me.classicalShiftControls
                    shiftControl.Top += offset
                Next
                Me.tags1Tab.Invalidate()
            End If
        End If
        ' Visibility follows showClassicalTags even when workingFile is Nothing, so the rows keep
        ' whatever state was last set.
        Me.workLabel.Visible = Me.showClassicalTags
        Me.workField.Visible = Me.showClassicalTags
        Me.movementNoLabel.Visible = Me.showClassicalTags
        Me.movementNoField.Visible = Me.showClassicalTags
        Me.movementCountLabel.Visible = Me.showClassicalTags
        Me.movementCountField.Visible = Me.showClassicalTags
        Me.movementNameLabel.Visible = Me.showClassicalTags
        Me.movementNameField.Visible = Me.showClassicalTags
        If Me.showClassicalTags Then
            ' While the rows are shown, these four fields are raised above any overlapping
            ' controls so they stay clickable and visible.
            Me.workField.BringToFront()
            Me.movementNameField.BringToFront()
            Me.movementCountField.BringToFront()
            Me.movementNoField.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Except in the video layout, draws the selector glyph just right of the title label, centred
    ''' vertically on it through MidY. This hints that clicking the label switches the layout.
    ''' </summary>
    Private Sub tags1Tab_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        If Not Me.isVideoLayout Then
            e.Graphics.DrawImage(ImageGallery.LabelSelector, New Point(Me.titleLabel.Right, (Me.titleLabel.MidY(ImageGallery.LabelSelector.Height))))
        End If
    End Sub

    ''' <summary>
    ''' The hit area is the title label's bounds grown by 12 DPI-scaled pixels on each side
    ''' horizontally and 2 vertically. At a scale where DpiScaledPx returns its input, a label at
    ''' (10,10) sized 60x15 accepts clicks anywhere in (-2,8) sized 84x19.
    ''' </summary>
    Private Sub tags1Tab_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If (Rectangle.Inflate(Me.titleLabel.Bounds, Display.DpiScaledPx(12), Display.DpiScaledPx(2)).Contains(e.Location)) Then
            Me.ShowTitleOrWorkMenu()
        End If
    End Sub

    ''' <summary>
    ''' Flips the working file's ShowClassicialTags setting and marks the panel dirty, since the
    ''' flag is part of what gets saved. It then relayouts through SetTrackTitleLabel and returns
    ''' focus to the title field.
    ''' </summary>
    Private Sub ShowTitleOrWorkMenu()
        Me.IsDirty = True
        Me.workingFile.ShowClassicialTags = (Not Me.workingFile.ShowClassicialTags)
        Me.SetTrackTitleLabel()
        Me.titleField.Focus()
    End Sub

    ''' <summary>
    ''' Prepares an internet artwork search from the working file's album artist, album and title.
    ''' It calls Update first so pending edits are painted before the search starts.
    ''' </summary>
    Private Sub artworkContextMenu_SearchBegin(ByVal sender As Object, ByVal e As PictureSearchBeginEventArgs)
        Me.Update()
        e.SourceFiles = New List(Of MediaFile)(Me.originalFiles)
        e.ArtistName = Me.workingFile(TagCode.AlbumArtist)
        e.AlbumName = Me.workingFile(TagCode.Album)
        e.TrackTitle = Me.workingFile(TagCode.Title)
        ' The search is cancelled, with an error shown, when the artist is empty or when both
        ' album and title are empty. For example, artist "A" with album "" and title "T" goes
        ' ahead, while an empty artist always stops it.
        If (((e.ArtistName.Length = 0) OrElse ((e.AlbumName.Length = 0) AndAlso (e.TrackTitle.Length = 0)))) Then
            e.Cancel = True
            ConfirmationDialog.ShowError(Localisation.GetTranslation("Tag.msg.Scbdwtaaao", "Search cannot be done without the artist and album or title"))
        Else
            ' The current editId is recorded in artworkSearchEditId when the search starts.
            Me.artworkSearchEditId = Me.editId
            ' CallerParameters must hold a PictureBox, because DirectCast throws on any other
            ' type. That picture box shows a wait cursor and a searching message while the search
            ' runs.
            Dim caller As PictureBox = DirectCast(e.CallerParameters, PictureBox)
            caller.Cursor = Cursors.WaitCursor
            caller.Text = Localisation.GetTranslation("Tag.ctl.sein", "searching internet...")
        End If
    End Sub

End Class
