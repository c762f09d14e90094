' Event handlers for a tag editing panel that edits one shared working file, which stands for one
' file or for several when isMultiFile is set. Text field Leave handlers pass the text to
' UpdateField only when the user changed it, so values the panel fills in itself are never written
' back. The rating, video kind, artwork and splitter handlers write into workingFile directly and
' set IsDirty. Artwork arriving from a drop or a search becomes a Picture that keeps the
' properties of any first existing artwork, and it must pass SetSavePictureInformation before any
' control shows it. The splitter and cuesheet buttons open modal dialogs on workingFile, then sync
' the panel and dispose the dialog in a Finally block.
Partial Friend NotInheritable Class TagEditorPanel
    Inherits MusicBee.Controls.DesignerPanel
    ''' <summary>
    ''' Set to True here by the rating, video kind, artwork, publisher and splitter handlers once
    ''' the working file holds an edit.
    ''' </summary>
    Public IsDirty As Boolean
    ''' <summary>
    ''' When True, typing in the title, artist or track number fields shows a warning that the
    ''' cuesheet defines per-track values.
    ''' </summary>
    Public IsSingleVirtualFile As Boolean
    Private workingFile As MusicBee.Media.MediaFile
    ''' <summary>
    ''' isCueSheetChanged is set only after the cuesheet editor closes with OK, and
    ''' isArtistSplitsChanged only after the artist splitter closes with OK.
    ''' </summary>
    Private isMultiFile, isCueSheetChanged, isArtistSplitsChanged As Boolean
    ''' <summary>
    ''' Compared against the album's library track count to decide on the album rating warning, and
    ''' passed to the files-updated notification after a cuesheet edit.
    ''' </summary>
    Private originalFiles As IList(Of MusicBee.Media.MediaFile)
    Private primaryPicturePanel As Control
    ''' <summary>
    ''' Primary artwork for the working file; a later picture change replaces its Data and keeps its
    ''' properties.
    ''' </summary>
    Private artworkPrimaryPicture As MusicBee.Media.Picture
    ''' <summary>
    ''' Until True, picture changes clear the track picture, and kind changes relabel fields without
    ''' writing to the file or setting IsDirty.
    ''' </summary>
    Private isLoadComplete As Boolean
    ''' <summary>
    ''' A completed artwork search is applied only if artworkSearchEditId still equals editId, so a
    ''' result for an earlier edit is dropped.
    ''' </summary>
    Private editId, artworkSearchEditId As Integer
    ''' <summary>
    ''' Holds a splitter dialog only while one of the splitter buttons is handling its click; it is
    ''' reset to Nothing in each Finally block.
    ''' </summary>
    Private tagSplitter As TagSplitterDialog
    Private ReadOnly errorProvider As ErrorProvider
    Private ReadOnly primaryPictureLabel As MusicBee.Controls.CheckBox
    Private ReadOnly primaryPicture As MusicBee.Controls.PictureBox
    Private ReadOnly kindLabel As MusicBee.Controls.CheckBox
    Private ReadOnly kindField As MusicBee.Controls.ComboBox
    Private ReadOnly titleLabel As MusicBee.Controls.CheckBox
    Private ReadOnly titleField As MusicBee.Controls.TextBox
    Private ReadOnly workField As MusicBee.Controls.TextBox
    Private ReadOnly movementNoField As MusicBee.Controls.TextBox
    Private ReadOnly movementCountField As MusicBee.Controls.TextBox
    Private ReadOnly movementNameField As MusicBee.Controls.TextBox
    Private ReadOnly artistField As MusicBee.Controls.TextBox
    Private ReadOnly multiArtistLabel As MusicBee.Controls.Label
    Private ReadOnly albumLabel As MusicBee.Controls.CheckBox
    Private ReadOnly albumField As MusicBee.Controls.TextBox
    Private ReadOnly albumArtistLabel As MusicBee.Controls.CheckBox
    Private ReadOnly albumArtistField As MusicBee.Controls.TextBox
    Private ReadOnly seasonLabel As MusicBee.Controls.CheckBox
    Private ReadOnly seasonField As MusicBee.Controls.TextBox
    Private ReadOnly episodeLabel As MusicBee.Controls.CheckBox
    Private ReadOnly episodeField As MusicBee.Controls.TextBox
    Private ReadOnly genreField As MusicBee.Controls.TextBox
    Private ReadOnly discCountField As MusicBee.Controls.TextBox
    Private ReadOnly discNoField As MusicBee.Controls.TextBox
    Private ReadOnly trackCountField As MusicBee.Controls.TextBox
    Private ReadOnly trackNoLabel As MusicBee.Controls.CheckBox
    Private ReadOnly trackNoField As MusicBee.Controls.TextBox
    Private ReadOnly yearField As MusicBee.Controls.TextBox
    Private ReadOnly composerField As MusicBee.Controls.TextBox
    Private ReadOnly conductorField As MusicBee.Controls.TextBox
    Private ReadOnly commentField As MusicBee.Controls.TextBox
    Private ReadOnly groupingField As MusicBee.Controls.TextBox
    Private ReadOnly publisherField As MusicBee.Controls.TextBox
    Private ReadOnly trackRatingLabel As MusicBee.Controls.CheckBox
    Private ReadOnly trackRatingField As MusicBee.Controls.StarRatingSelector
    Private ReadOnly albumRatingLabel As MusicBee.Controls.CheckBox
    Private ReadOnly albumRatingField As MusicBee.Controls.StarRatingSelector
    ''' <summary>
    ''' When True, typing a title on a single virtual file shows no cuesheet warning.
    ''' </summary>
    Private showClassicalTags As Boolean
    ''' <summary>
    ''' Text put back on a picture box when its artwork search finishes, whatever the result.
    ''' </summary>
    Private Shared ReadOnly defaultArtworkMessage As String

#Region "Artwork controls"
    ''' <summary>
    ''' The cursor and text are restored first, so the box stops looking busy even when the result
    ''' is then thrown away.
    ''' </summary>
    Private Sub artworkContextMenu_SearchComplete(ByVal sender As Object, ByVal e As MusicBee.Controls.PictureSearchCompleteEventArgs)
        Try
            Dim pictureBox As MusicBee.Controls.PictureBox = e.CallerParameters
            pictureBox.Cursor = Cursors.Default
            pictureBox.Text = defaultArtworkMessage
            ' Drop the result if the panel has moved to another edit since the search started, or
            ' if nothing was found.
            If artworkSearchEditId <> editId OrElse e.Artwork Is Nothing Then Exit Sub
            Dim pictureObject As Control
            Dim picture As Media.Picture
            ' The primary picture may be the main picture box or the child named "picture" inside
            ' the primary picture panel.
            If pictureBox Is primaryPicture OrElse pictureBox Is primaryPicturePanel.Controls("picture") Then
                'track picture
                If workingFile.Artwork.Count > 0 Then
                    picture = New Media.Picture()
                    picture.Properties = workingFile.Artwork(0)
                    picture.Data = e.Artwork.ImageData
                    pictureObject = primaryPicturePanel
                    GoTo gotPicture
                End If
            End If
            ' Otherwise a new picture is made with the MediaLabel category and passed to
            ' SetSaveArtworkToInformation along with the working file.
            picture = New Media.Picture(Media.PictureCategory.MediaLabel, e.Artwork.ImageData)
            Media.ArtworkHelper.SetSaveArtworkToInformation(workingFile, picture)
            If pictureBox Is primaryPicture Then
                pictureObject = primaryPicturePanel
            Else
                ' For a picture box other than the primary one, its parent container is what
                ' SetSavePictureInformation receives.
                pictureObject = pictureBox.Parent
            End If
gotPicture:
            ' A False result stops here, so no control is loaded and IsDirty stays as it was.
            If Not SetSavePictureInformation(pictureObject, picture, Url.Empty, e.Artwork, False) Then Exit Sub
            If pictureBox Is primaryPicture OrElse pictureBox Is primaryPicturePanel.Controls("picture") Then
                IsDirty = True
                artworkPrimaryPicture = picture
                SetArtworkPrimaryPicture(artworkPrimaryPicture)
                ' A result that came through the panel's child box is also shown in
                ' primaryPicture, so both views display the same image.
                If pictureBox IsNot primaryPicture Then primaryPicture.Load(picture)
            Else
                pictureBox.Load(picture)
            End If
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Only for multi-file edits does the checkbox state feed SetArtworkChanged.
    ''' </summary>
    Private Sub primaryPictureLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If isMultiFile Then SetArtworkChanged(primaryPictureLabel.Checked)
    End Sub

    Private Sub SetTrackPicture(ByVal picture As MusicBee.Media.Picture)
        primaryPicture.Load(picture)
        SetTrackPictureToolTip(picture)
    End Sub

    ''' <summary>
    ''' Builds size, MIME type, size in KB, category and comments. For a 500x500 JPEG of 45,000
    ''' bytes the first lines are "500x500  [image/jpeg]" and "43 KB", because 45000 \ 1024 is
    ''' integer division giving 43.
    ''' </summary>
    Private Sub SetTrackPictureToolTip(ByVal picture As MusicBee.Media.Picture)
        If picture Is Nothing OrElse picture.Data.IsNothing Then
            primaryPicture.ToolTipText = Nothing
            Exit Sub
        End If
        Dim tipText As String
        Try
            Dim pixelSize As Size = picture.GetSize()
            tipText = pixelSize.Width & "x" & pixelSize.Height & "  [" & picture.MimeType & "]" & Environment.NewLine & (picture.Data.Length \ 1024).ToString & " KB" & Environment.NewLine
        Catch
            tipText = ""
        End Try
        ' The Unknown category adds nothing, so the tooltip may end with the trailing new line
        ' from the size text.
        If picture.Properties.Category <> MusicBee.Media.PictureCategory.Unknown Then tipText &= MusicBee.Media.Picture.GetPictureCategoryName(picture.Properties.Category)
        If Not String.IsNullOrEmpty(picture.Properties.Comments) Then tipText &= Environment.NewLine & picture.Properties.Comments
        primaryPicture.ToolTipText = tipText
    End Sub

    Private Sub primaryPicture_PictureChanging(ByVal sender As Object, ByVal e As MusicBee.Controls.PictureChangingEventArgs)
        ' Picture changes raised while the panel is still loading only clear the display and are
        ' not cancelled.
        If Not isLoadComplete Then
            SetTrackPicture(Nothing)
            Exit Sub
        End If
        Dim picture As MusicBee.Media.Picture
        ' The new picture gets the first existing artwork's properties, or the MediaLabel category
        ' when the file has no artwork.
        If workingFile.Artwork.Count = 0 Then
            picture = New MusicBee.Media.Picture(MusicBee.Media.PictureCategory.MediaLabel, e.SourceArtwork.ImageData)
        Else
            picture = New MusicBee.Media.Picture(workingFile.Artwork(0), e.SourceArtwork.ImageData)
        End If
        ' Cancelling the event leaves the control showing its previous picture.
        If Not SetSavePictureInformation(primaryPicturePanel, picture, e.SourceUrl, e.SourceArtwork, False) Then
            e.Cancel = True
            Exit Sub
        End If
        ' The event data is replaced with the processed picture data, so the control shows exactly
        ' what will be saved.
        e.SourceArtwork.ImageData = picture.Data
        primaryPictureLabel.Checked = True
        IsDirty = True
        ' Reusing the existing object keeps its properties and only swaps the image bytes.
        If artworkPrimaryPicture Is Nothing Then
            artworkPrimaryPicture = picture
        Else
            artworkPrimaryPicture.Data = picture.Data
        End If
        SetArtworkPrimaryPicture(artworkPrimaryPicture)
    End Sub

    ''' <summary>
    ''' Fills both ByRef outputs: the sending box's current picture and the working file's
    ''' artist-and-title text as the title.
    ''' </summary>
    Private Sub picture_OriginalPictureRequested(ByVal sender As Object, ByRef picture As MusicBee.Media.Picture, ByRef title As String)
        picture = CType(sender, MusicBee.Controls.PictureBox).Picture
        title = workingFile(MusicBee.Media.TagCode.ArtistAndTitle)
    End Sub
#End Region

    Private Sub trackRatingField_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        IsDirty = True
        trackRatingField.State = ControlElementState.Modified
        trackRatingLabel.Checked = True
        ' Star values are stored scaled by 20, so 3.5 stars becomes a rating of 70.
        workingFile.Rating = CInt(trackRatingField.Value * 20)
    End Sub

    Private Sub albumRatingField_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' With automatic album ratings on, a manual change is ignored entirely: IsDirty stays
        ' unchanged and the file is not written.
        If Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings Then Exit Sub
        IsDirty = True
        ' Counts the library files that share the working file's album unique id, or uses 1 when
        ' the file has no album.
        Dim albumTrackCount As Integer = If(workingFile.AlbumHasValue, MusicBee.Media.Library.GetFiles(New MusicBee.Media.Query(New MusicBee.Media.QueryCondition(MusicBee.Media.TagCode.AlbumUniqueId, workingFile.AlbumUniqueId.ToString)), False).Count, 1)
        ' The warning clears when every album track is among the edited files; for example a
        ' 12-track album with 10 files in the edit shows the warning.
        If albumTrackCount <= originalFiles.Count Then
            errorProvider.SetError(albumRatingField, "")
        Else
            errorProvider.SetError(albumRatingField, Localisation.GetTranslation("Tag.msg.Nafitaabe-", "Not all files in the album are being edited - you need to apply the album rating to all the individual files in the album."))
        End If
        albumRatingField.State = ControlElementState.Modified
        albumRatingLabel.Checked = True
        ' A negative value means the rating was cleared and stores an empty tag; otherwise 4 stars
        ' is stored as "80".
        If albumRatingField.Value < 0D Then
            workingFile(MusicBee.Media.TagCode.RatingAlbum) = ""
        Else
            workingFile(MusicBee.Media.TagCode.RatingAlbum) = CInt(albumRatingField.Value * 20).ToString
        End If
    End Sub

    Private Sub kindField_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Audio files leave the labels and layout as they are.
        If Not MusicBee.Media.File.IsVideoFile(workingFile, True) Then Exit Sub
        If isLoadComplete Then
            IsDirty = True
            kindLabel.Checked = True
            ' The combo's SelectedIndex is cast straight to VideoKind, so its items must be in the
            ' same order as the enum values.
            workingFile.VideoKind = CType(kindField.SelectedIndex, MusicBee.Media.VideoKind)
        End If
        ' Music videos show album and album artist, while every other kind shows series, season
        ' and episode in their place.
        If workingFile.VideoKind = Media.VideoKind.MusicVideo Then
            titleLabel.Text = Localisation.GetTranslation("Tag.ctl.trti", "track title:") '"track title:"
            albumLabel.Text = Localisation.GetTranslation("Tag.ctl.album:", "album:") '"album:"
            albumArtistLabel.Visible = True
            albumArtistField.Visible = True
            seasonLabel.Visible = False
            seasonField.Visible = False
            episodeLabel.Visible = False
            episodeField.Visible = False
        Else
            titleLabel.Text = Localisation.GetTranslation("Tag.ctl.vtitle:", "video title:") '"video title:"
            albumLabel.Text = Localisation.GetTranslation("Tag.ctl.series:", "series name:") '"series name:"
            albumArtistLabel.Visible = False
            albumArtistField.Visible = False
            seasonLabel.Visible = True
            seasonField.Visible = True
            episodeLabel.Visible = True
            episodeField.Visible = True
        End If
    End Sub

    Private Sub titleLabel_MouseDown(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The title or work menu opens unless the press lands inside the visible checkbox area,
        ' which is left to toggle the check.
        If Not titleLabel.CheckVisible OrElse CType(e, System.Windows.Forms.MouseEventArgs).X > titleLabel.CheckBoxWidth Then ShowTitleOrWorkMenu()
    End Sub

    Private Sub titleField_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' The warning shows while typing and is cleared when the field loses focus.
        If IsSingleVirtualFile AndAlso Not showClassicalTags Then errorProvider.SetError(titleField, Localisation.GetTranslation("Tag.msg.Ttwatavtit", "The title will apply to all virtual tracks in this file - to amend a specific track title, use the Edit Cuesheet button")) 'The title will apply to all virtual tracks in this file - to amend a specific track title, use the Edit Cuesheet button
    End Sub

    Private Sub titleField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        ' The indexer is True only for a user edit, so values the panel filled in itself are never
        ' written back through UpdateField.
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.Title, titleField.Text)
        ' The error is cleared on every Leave, whether or not anything was written.
        errorProvider.SetError(titleField, "")
    End Sub

    Private Sub workField_Leave(ByVal sender As Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.Work, workField.Text)
        errorProvider.SetError(workField, "")
    End Sub

    Private Sub workField_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Distinct library values are fetched only on first focus and then kept for the life of
        ' the field.
        If workField.AutoCompleteItems IsNot Nothing Then Exit Sub
        workField.AutoCompleteItems = MusicBee.Media.Library.GetDistinctValues(Media.TagCode.Work)
    End Sub

    Private Sub movementNoField_Leave(ByVal sender As Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.MovementNo, movementNoField.Text)
    End Sub

    Private Sub movementCountField_Leave(ByVal sender As Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.MovementCount, movementCountField.Text)
    End Sub

    Private Sub movementNameField_Leave(ByVal sender As Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.MovementName, movementNameField.Text)
    End Sub

    Private Sub artistField_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If IsSingleVirtualFile Then errorProvider.SetError(artistField, Localisation.GetTranslation("Tag.msg.Tawatavtit", "The artist will apply to all virtual tracks in this file - to amend a specific track artist, use the Edit Cuesheet button"))
    End Sub

    Private Sub artistField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then
            UpdateField(Media.TagCode.Artist, artistField.Text)
            ' Shows "+" when the working file has a value for ArtistPeople, and a blank otherwise.
            multiArtistLabel.Text = If(workingFile.TagHasValue(MusicBee.Media.TagCode.ArtistPeople), "+", " ")
        End If
        ' The error is only reset when one is actually set.
        If errorProvider.GetError(artistField).Length > 0 Then errorProvider.SetError(artistField, "")
    End Sub

    Private Sub artistSplitterButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The dialog opens 80 pixels left of and 120 pixels above the mouse pointer.
        tagSplitter = New TagSplitterDialog(New System.Drawing.Point(Windows.Forms.Control.MousePosition.X - 80, Windows.Forms.Control.MousePosition.Y - 120), workingFile, Media.TagCode.Artist, artistField.AutoCompleteItems)
        Try
            ' Text typed but not yet committed is pushed first, so the splitter works on the
            ' artist now in the field.
            If artistField.Text <> workingFile(MusicBee.Media.TagCode.Artist) Then UpdateField(Media.TagCode.Artist, artistField.Text)
            If tagSplitter.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                IsDirty = True
                isArtistSplitsChanged = True
                ' The people value from the dialog is captured before UpdateField and written back
                ' afterwards, so the split chosen in the dialog is the one kept.
                Dim oldArtistPeople As String = workingFile(MusicBee.Media.TagCode.ArtistPeople)
                UpdateField(Media.TagCode.Artist, workingFile(MusicBee.Media.TagCode.Artist))
                workingFile(MusicBee.Media.TagCode.ArtistPeople) = oldArtistPeople
                multiArtistLabel.Text = If(workingFile.TagHasValue(MusicBee.Media.TagCode.ArtistPeople), "+", " ")
            End If
        Finally
            ' The dialog is disposed and the field reset even if showing it or applying its result
            ' throws.
            tagSplitter.Dispose()
            tagSplitter = Nothing
        End Try
    End Sub

    Private Sub albumField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.Album, albumField.Text)
    End Sub

    Private Sub seasonField_Leave(ByVal sender As Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.VideoSeason, seasonField.Text)
    End Sub

    Private Sub episodeField_Leave(ByVal sender As Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.VideoEpisode, episodeField.Text)
    End Sub

    Private Sub composerField_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        If composerField.AutoCompleteItems IsNot Nothing Then Exit Sub
        composerField.AutoCompleteItems = MusicBee.Media.Library.GetDistinctValues(Media.TagCode.Composer)
    End Sub

    Private Sub composerField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.Composer, composerField.Text)
    End Sub

    Private Sub composerSplitterButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        tagSplitter = New TagSplitterDialog(New System.Drawing.Point(Windows.Forms.Control.MousePosition.X - 80, Windows.Forms.Control.MousePosition.Y - 120), workingFile, Media.TagCode.Composer, composerField.AutoCompleteItems)
        Try
            If tagSplitter.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                IsDirty = True
                ' As with artists, the people value from the dialog is saved around UpdateField
                ' and then restored.
                Dim oldComposerPeople As String = workingFile(MusicBee.Media.TagCode.ComposerPeople)
                UpdateField(Media.TagCode.Composer, workingFile(MusicBee.Media.TagCode.Composer))
                workingFile(MusicBee.Media.TagCode.ComposerPeople) = oldComposerPeople
            End If
        Finally
            tagSplitter.Dispose()
            tagSplitter = Nothing
        End Try
    End Sub

    Private Sub conductorField_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        If conductorField.AutoCompleteItems IsNot Nothing Then Exit Sub
        conductorField.AutoCompleteItems = MusicBee.Media.Library.GetDistinctValues(Media.TagCode.Conductor)
    End Sub

    Private Sub conductorField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.Conductor, conductorField.Text)
    End Sub

    Private Sub conductorSplitterButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        tagSplitter = New TagSplitterDialog(New System.Drawing.Point(Windows.Forms.Control.MousePosition.X - 80, Windows.Forms.Control.MousePosition.Y - 120), workingFile, Media.TagCode.Conductor, conductorField.AutoCompleteItems)
        Try
            If tagSplitter.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                IsDirty = True
                ' Re-applies the conductor value from the dialog through UpdateField, so the field
                ' is updated the same way as a typed edit.
                UpdateField(Media.TagCode.Conductor, workingFile(MusicBee.Media.TagCode.Conductor))
            End If
        Finally
            tagSplitter.Dispose()
            tagSplitter = Nothing
        End Try
    End Sub


    Private Sub publisherField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then
            ' IsDirty is set here before UpdateField is called with the new publisher text.
            IsDirty = True
            UpdateField(Media.TagCode.Publisher, publisherField.Text)
        End If
    End Sub

    Private Sub albumArtistField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        ' The album artist field writes the AlbumArtistTagged code.
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.AlbumArtistTagged, albumArtistField.Text)
    End Sub

    Private Sub yearField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.Year, yearField.Text)
    End Sub

    Private Sub trackNoLabel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A click that checks the track number box on a virtual file shows the cuesheet message.
        If IsSingleVirtualFile AndAlso trackNoLabel.Checked Then ShowTrackDetailCannotBeChangedMessage()
    End Sub

    Private Sub trackNoField_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' The message is shown only on the first keypress, because that keypress checks the label
        ' and later ones skip this branch.
        If IsSingleVirtualFile AndAlso Not trackNoLabel.Checked Then
            trackNoLabel.Checked = True
            ShowTrackDetailCannotBeChangedMessage()
        End If
    End Sub

    Private Sub ShowTrackDetailCannotBeChangedMessage()
        Dim msg As String = Localisation.GetTranslation("Tag.msg.Tnaditac-u", "Track numbers are defined in the associated cuesheet - use the Edit Cuesheet button to amend.") 'Track numbers are defined in the associated cuesheet - use the Edit Cuesheet button to amend.
        MusicBee.Controls.ConfirmationDialog.ShowInformation(msg)
    End Sub

    Private Sub trackNoField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.TrackNo, trackNoField.Text)
        errorProvider.SetError(trackNoField, "")
    End Sub

    Private Sub trackCountField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.TrackCount, trackCountField.Text)
    End Sub

    Private Sub discNoField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.DiscNo, discNoField.Text)
    End Sub

    Private Sub discCountField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.DiscCount, discCountField.Text)
    End Sub

    Private Sub genreField_Leave(ByVal sender As System.Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.Genre, genreField.Text)
    End Sub

    Private Sub genreSplitterButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        tagSplitter = New TagSplitterDialog(New System.Drawing.Point(Windows.Forms.Control.MousePosition.X - 80, Windows.Forms.Control.MousePosition.Y - 120), workingFile, Media.TagCode.Genre, genreField.AutoCompleteItems)
        Try
            If tagSplitter.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                IsDirty = True
                UpdateField(Media.TagCode.Genre, workingFile(MusicBee.Media.TagCode.Genre))
            End If
        Finally
            tagSplitter.Dispose()
            tagSplitter = Nothing
        End Try
    End Sub

    Private Sub commentField_Leave(ByVal sender As Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.Comment, commentField.Text)
    End Sub

    Private Sub groupingField_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        If groupingField.AutoCompleteItems IsNot Nothing Then Exit Sub
        groupingField.AutoCompleteItems = MusicBee.Media.Library.GetDistinctValues(Media.TagCode.Grouping)
    End Sub

    Private Sub groupingField_Leave(ByVal sender As Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        If e(MusicBee.Controls.TextChangeSource.User) Then UpdateField(Media.TagCode.Grouping, groupingField.Text)
    End Sub

    Private Sub editCuesheetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The editor opens 120 pixels left of and 380 pixels above the mouse pointer.
        Dim cueForm As CueSheetEditor = New CueSheetEditor(New Point(System.Windows.Forms.Control.MousePosition.X - 120, System.Windows.Forms.Control.MousePosition.Y - 380))
        Try
            cueForm.Load(workingFile)
            If cueForm.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                ' Changes are saved only when the editor closes with OK.
                SaveCueSheet(workingFile)
                ' An empty cuesheet tag after saving invalidates all displayed content; otherwise
                ' only the original files are reported as updated, with TagCode.None.
                If workingFile(Media.TagCode.FileCueSheet).Length = 0 Then
                    MusicBeeMain.OnNotifyContentInvalidated(Nothing)
                Else
                    MusicBeeApplication.OnNotifyFilesUpdated(originalFiles, Media.TagCode.None, False)
                End If
                isCueSheetChanged = True
            End If
        Finally
            ' The guard lets the editor be disposed safely even if Load or ShowDialog threw.
            If cueForm IsNot Nothing Then cueForm.Dispose()
        End Try
    End Sub
End Class
