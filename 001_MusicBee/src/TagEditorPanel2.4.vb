' Implements the online lookup, field-update and file-properties parts of a tag editor panel.
' Lookup dialogs fetch artwork or tags, and ApplyLookupResults merges the first returned file into
' the editor fields. An edit typed into a field goes through ApplyTagValue: it marks the panel
' dirty, records the changed tag code, pushes the value to the matching label/box pairs through a
' TagValueApplier callback, and then raises FieldValueChanged. InitialisePropertyControls builds
' the property controls into a pending array, and AttachPropertyControls moves them onto the
' properties tab once. ShowProperties fills the controls from the current file and running totals,
' and ClearProperties blanks them and resets the cached bit depth.
Imports MusicBee.Media

Partial Friend NotInheritable Class TagEditorPanel2
  Inherits ThemedUserControl

#Region "Private Sub"

  Public Sub ShowLookupTagDialog()
    ' Repaints the panel first so it is drawn up to date behind the modal dialog that follows.
    Me.Update()

    ' With several tracks selected, the artwork form receives a new list holding the selected
    ' tracks, and an OK result commits the panel's changes directly.
    If Me._isMultiSelect Then
      Using artworkDialog As New ArtworkForm
        artworkDialog.SetArtworks(New List(Of MediaFile)(Me._selectedTracks))

        If artworkDialog.ShowDialog(Me) = DialogResult.OK Then
          Me.CommitChanges()
        End If
      End Using
    Else
      ' In a content pane the dialog opens 400 px left of and 200 px above the mouse pointer. When
      ' floating, it opens offset from the parent form's corner. Any other placement leaves the
      ' point at its default of 0,0.
      Dim dialogPosition As Point
      Select Case Me._placement
        Case PanelPlacement.ContentPane
          dialogPosition = New Point(System.Windows.Forms.Form.MousePosition.X - 400, System.Windows.Forms.Form.MousePosition.Y - 200)
        Case PanelPlacement.Floating
          dialogPosition = New Point(Me.ParentForm.Location.X + 120, Me.ParentForm.Location.Y + 60)
      End Select

      Using lookupDialog As New ProcessingDialog(dialogPosition, AutoTagMode.Artwork)
        lookupDialog.StopProcessing()
        ' The lookup runs against a copy of the current file, so the edited file changes only
        ' through ApplyLookupResults.
        Dim importFile As New MediaFile
        Me._currentFile.CopyTo(importFile)
        lookupDialog.AddFile(importFile)

        If lookupDialog.ShowDialog(Me) = DialogResult.OK Then
          ' The dialog's options are passed as the query, which makes ApplyLookupResults take its
          ' artwork branch.
          Me.ApplyLookupResults(lookupDialog.GetFiles(), lookupDialog.GetOptions(), lookupDialog.GetProgress())
        End If
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Unlike the artwork lookup, this adds the current file itself rather than a copy. It passes
  ''' Nothing as the query, so ApplyLookupResults updates only text fields and lyrics.
  ''' </summary>
  Public Sub ShowLookup3rdpartyTagDialog()
    Me.Update()

    Dim dialogPosition As Point
    Select Case Me._placement
      Case PanelPlacement.ContentPane
        dialogPosition = New Point(System.Windows.Forms.Form.MousePosition.X - 400, System.Windows.Forms.Form.MousePosition.Y - 200)
      Case PanelPlacement.Floating
        dialogPosition = New Point(Me.ParentForm.Location.X + 120, Me.ParentForm.Location.Y + 60)
    End Select

    Using lookupDialog As New ProcessingDialog(dialogPosition, AutoTagMode.Tags)
      lookupDialog.AddFile(Me._currentFile)

      If lookupDialog.ShowDialog(Me) = DialogResult.OK Then
        Me.ApplyLookupResults(lookupDialog.GetFiles(), Nothing, lookupDialog.GetProgress())
      End If
    End Using
  End Sub

  ''' <summary>
  ''' A count of -1 leaves everything untouched. A count of 0 only shows a message. Any other count
  ''' applies the first file in the list to the panel, so results for further files are ignored.
  ''' </summary>
  Private Sub ApplyLookupResults(ByVal files As List(Of MediaFile), ByVal query As QueryContext, ByVal updatedCount As Integer)
    If updatedCount <> -1 Then
      If updatedCount = 0 Then
        BackgroundRunner.ShowMessage(Localiser.GetText("Tag.msg.Ntwu", "No tags were updated."))
      Else
        Dim tag As MediaFile = files(0)

        Me.LoadLyrics()

        If query IsNot Nothing Then

          Me.RunLoad()

          ' A front-cover picture is built from the query source and compared with the picture
          ' currently shown. Nothing changes when the two are equal.
          Dim importPicture As New PictureInfo(PictureType.FrontCover, query.Source)
          If Not PictureInfo.AreEqual(importPicture, Me._currentPicture) Then

            Me.SetDirty(True)

            Dim previousPicture As PictureInfo = Me._currentPicture

            Me._artworkHeader.IsModified = True

            ' Slot 0 of the loaded pictures is the one the lookup result replaces; an empty list
            ' is grown to hold it.
            If Me._loadedNodes.Count = 0 Then
              Me._loadedNodes.Add(importPicture)
            Else
              Me._loadedNodes(0) = importPicture
            End If

            ' When applying the picture fails, the previous picture goes back into slot 0, or the
            ' list is emptied if there was none. When the current file has become Nothing in the
            ' meantime, the method returns without restoring or refreshing anything.
            If Not Me.TryApplyPicture(Me._artworkPanel, importPicture, FilePath2.Empty, query, True) Then
              'cancel - undo all changes
              If Me._currentFile Is Nothing Then Exit Sub
              If previousPicture Is Nothing Then
                Me._loadedNodes.Clear()
              Else
                Me._loadedNodes(0) = previousPicture
              End If
              Me._currentPicture = previousPicture
            Else
              If Me._currentFile Is Nothing Then Exit Sub
              ' On success the new picture becomes current, the picture index returns to 0, and
              ' the image box named "picture" shows a snapshot of it.
              Me._currentPicture = Me._loadedNodes(0)
              Me._pictureIndex = 0
              DirectCast(Me._artworkPanel.Controls("picture"), ImageBox).SetImageSnapshot(Me._currentPicture)
            End If

            ' Runs after both the success path and the restore path, as long as the current file
            ' still exists.
            Me.RefreshArtworkStore()

          End If

        End If

        'update standard tags
        Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._mainArtistBox, TagCode.Artist, tag.GetTagValue(TagCode.Artist)))
        ' Or, unlike OrElse, evaluates both sides, so UpdateFieldValue always runs even when
        ' changes are already pending. The dirty flag therefore accumulates: once one field
        ' changes, each later SetDirty call keeps it True.
        Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._storedTitle, TagCode.Title, tag.GetTagValue(TagCode.Title)))
        Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._storedAlbum, TagCode.Album, tag.GetTagValue(TagCode.Album)))
        Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._albumArtistMainBox, TagCode.AlbumArtistTagged, tag.GetTagValue(TagCode.AlbumArtistTagged)))
        Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._yearBox, TagCode.Year, tag.GetTagValue(TagCode.Year)))
        ' A result without split genres supplies its single Genre value. Otherwise all Genres
        ' values are joined with semicolons into the one genre box.
        If Not tag.HasTagValue(TagCode.GenreSplits) Then
          Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._genreBox, TagCode.Genre, tag.GetTagValue(TagCode.Genre)))
        Else
          Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._genreBox, TagCode.Genre, TextUtilities.JoinSemicolon(tag.GetTagValues(TagCode.Genres))))
        End If
        Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._composerLabel, TagCode.Composer, tag.GetTagValue(TagCode.Composer)))
        Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._publisherBox, TagCode.Publisher, tag.GetTagValue(TagCode.Publisher)))
        Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._trackNoBox, TagCode.TrackNo, tag.GetTagValue(TagCode.TrackNo)))
        Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._trackCountBox, TagCode.TrackCount, tag.GetTagValue(TagCode.TrackCount)))
        Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._discNoBox, TagCode.DiscNo, tag.GetTagValue(TagCode.DiscNo)))
        Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._discCountBox, TagCode.DiscCount, tag.GetTagValue(TagCode.DiscCount)))
        ' Lyrics are applied only when the auto-tag setting allows it and the result actually
        ' holds lyrics; their newlines are normalised first.
        If TagSettings.AutoTagSettings.IncludeLyrics AndAlso tag.HasTagValue(TagCode.Lyrics) Then
          Me.SetDirty(Me.HasChanges() Or Me.UpdateFieldValue(Me._lyricsBox, TagCode.Lyrics, TextUtilities.NormalizeNewlines(tag.GetTagValue(TagCode.Lyrics))))
        End If
      End If
    End If
  End Sub

#End Region

#Region "Tab Control - Properties"

  Protected Overrides Sub OnResized()
    ' Placement is reapplied before field visibility is recomputed, and the pending-layout flag is
    ' cleared in between.
    Me.ApplyPlacement(Me._placement)
    Me._layoutPending = False
    Me.UpdateFieldVisibility()
  End Sub

  ''' <summary>
  ''' Lays out one row of track number, track count, disc number and disc count. It retries with
  ''' narrower boxes and tighter gaps until the last box fits within the given width.
  ''' </summary>
  Private Sub LayoutTrackAndDiscFields(ByVal width As Integer)

    Dim buttonWidth As Integer = DisplayScale.ScaleHorizontal(30)
    Dim buttonSpacing As Integer = DisplayScale.ScaleTable(16)
    Dim labelSpace As Integer

    ' With a track-count caption the count boxes overlap their label by 2 scaled units; without
    ' one they overlap it by 10.
    If Me._trackCountLabel.Text.Length > 0 Then
      labelSpace = DisplayScale.ScaleTable(2)
    Else
      labelSpace = DisplayScale.ScaleTable(10)
    End If

    ' Each failed pass narrows the boxes by 3 scaled px and halves the gap. If the scaled values
    ' equal their raw ones, the gap goes 16, 8, 4, 2, 1, and the loop stops at 1. That gives at
    ' most five passes and a narrowest box of 18 px. The track number box is resized through
    ' ItemWidth; the others get their size from buttonWidth in LayoutBounds.
    Do While True

      Me._trackCountLabel.Position = New Point(Me._trackNoBox.RightEdge + DisplayScale.ScaleTable(3), Me._trackNoLabel.TopEdge)
      Me._trackCountBox.LayoutBounds = New Rectangle(Me._trackCountLabel.RightEdge - labelSpace, Me._trackNoBox.TopEdge, buttonWidth, TextBoxControl.DefaultHeight)

      Me._discNoLabel.Position = New Point(Me._trackCountBox.RightEdge + buttonSpacing, Me._trackNoLabel.TopEdge)
      Me._discNoBox.LayoutBounds = New Rectangle(Me._discNoLabel.RightEdge, Me._trackNoBox.TopEdge, buttonWidth, TextBoxControl.DefaultHeight)

      Me._discCountLabel.Position = New Point(Me._discNoBox.RightEdge + DisplayScale.ScaleTable(3), Me._trackNoLabel.TopEdge)
      Me._discCountBox.LayoutBounds = New Rectangle(Me._discCountLabel.RightEdge - labelSpace, Me._trackNoBox.TopEdge, buttonWidth, TextBoxControl.DefaultHeight)

      If Me._discCountBox.RightEdge <= width OrElse buttonSpacing < 2 Then Exit Do

      buttonWidth -= DisplayScale.ScaleHorizontal(3)
      Me._trackNoBox.ItemWidth = buttonWidth
      buttonSpacing = buttonSpacing \ 2

    Loop

  End Sub

  Private Sub RefreshSelectedTab(ByVal index As Integer)

    ' Switching to the tags tab resets its scroll position, and switching to the "more" tab copies
    ' default values.
    If Me._tabControl.SelectedTab Is Me._tagsTab Then
      Me.ResetScrollPosition()
    ElseIf Me._tabControl.SelectedTab Is Me._moreTab Then
      Me.CopyDefaultValues()
    End If

  End Sub

  Private Function GetFieldCaption(ByVal tp As TagCode) As String
    ' For example, a display name of "Artist" becomes "artist:" when the localiser uses lower
    ' case, and "Artist:" otherwise.
    Dim label As String = TagCache.GetTagInfo(tp).DisplayName

    If Localiser.UsesLowerCase Then label = label.ToLower

    Return "" & label & ":"
  End Function

  Private Sub ShowFieldValue(ByVal control As TooltipControl, ByVal code As TagCode)
    ' Tags in the explicit set are flagged hot instead of having their text overwritten from the
    ' current file.
    If Me._explicitTags.Contains(code) Then
      control.IsHot = True
    Else
      control.Text = Me._currentFile.GetTagValue(code)
    End If

    Dim textBox As TextBoxControl = TryCast(control, TextBoxControl)
    If textBox IsNot Nothing Then
      ' Disc number, title, track number and movement number keep whatever suggestions they
      ' already have. Other text boxes lose their suggestions for a single file, or get the values
      ' collected across all selected tracks.
      Select Case code
        Case TagCode.DiscNo, TagCode.Title, TagCode.TrackNo, TagCode.MovementNo
        Case Else
          If Not Me._isMultiSelect Then
            textBox.SetSuggestions(Nothing)
          Else
            textBox.SetSuggestions(DragDropUtil.CollectValues(Me._selectedTracks, code))
          End If
      End Select
    End If
  End Sub

  ''' <summary>
  ''' Overload for callers that supply the text themselves. Here every text box gets suggestion
  ''' handling, without the exclusions the other overload makes.
  ''' </summary>
  Private Sub ShowFieldValue(ByVal control As TooltipControl, ByVal code As TagCode, ByVal displayText As String)
    If Me._explicitTags.Contains(code) Then
      control.IsHot = True
    Else
      control.Text = displayText
    End If

    Dim textBox As TextBoxControl = TryCast(control, TextBoxControl)
    If textBox IsNot Nothing Then

      If Not Me._isMultiSelect Then
        textBox.SetSuggestions(Nothing)
      Else
        textBox.SetSuggestions(DragDropUtil.CollectValues(Me._selectedTracks, code))
      End If
    End If
  End Sub

  ''' <summary>
  ''' Edits are applied only while a current file exists; otherwise no dirty flag is set and no
  ''' event is raised. Only trailing whitespace is trimmed, so leading spaces are kept.
  ''' </summary>
  Private Sub ApplyTagValue(ByVal code As TagCode, ByVal value As String)
    Dim applier As New TagValueApplier
    applier._owner = Me
    applier._tagCode = code
    applier._value = value

    If Not Me._currentFile Is Nothing Then
      applier._value = applier._value.TrimEnd()

      Me.SetDirty(True)

      Me._changedTags.Add(applier._tagCode)

      ' Records which control holds focus, so the applier and the date-added case can tell whether
      ' an edit came from a given label.
      applier._sourceControl = FileServices.GetActiveControl()

      ' Each call hands one label/box pair to the applier. Title, artist, album artist, album and
      ' composer update two pairs, which keeps their main and secondary fields in step.
      Dim updateMetadataControl As New ControlHandler(AddressOf applier.ApplyValue)

      Select Case applier._tagCode
        Case TagCode.Title
          updateMetadataControl(Me._titleLabel, Me._storedTitle)

          updateMetadataControl(Me._trackTitleLabel, Me._titleBox)

        Case TagCode.SortTitle
          updateMetadataControl(Me._titleSortLabel, Me._titleSortBox)

        Case TagCode.Work
          updateMetadataControl(Me._workLabel, Me._workBox)

        Case TagCode.MovementNo
          updateMetadataControl(Me._movementNoLabel, Me._movementNoBox)

        Case TagCode.MovementCount
          updateMetadataControl(Me._movementCountLabel, Me._movementCountBox)

        Case TagCode.MovementName
          updateMetadataControl(Me._movementNameLabel, Me._movementNameBox)

        Case TagCode.Artist
          updateMetadataControl(Me._mainArtistLabel, Me._mainArtistBox)

          updateMetadataControl(Me._artistLabel, Me._artistBox)

        Case TagCode.SortArtist
          updateMetadataControl(Me._artistSortLabel, Me._artistSortBox)

        Case TagCode.AlbumArtistTagged
          updateMetadataControl(Me._albumEditor, Me._albumArtistMainBox)

          updateMetadataControl(Me._albumArtistLabel, Me._albumArtistBox)

        Case TagCode.SortAlbumArtist
          updateMetadataControl(Me._albumArtistSortLabel, Me._albumArtistSortBox)

        Case TagCode.Album
          Me._errorProvider.SetError(Me._storedAlbum, "")

          updateMetadataControl(Me._mainAlbumLabel, Me._storedAlbum)

          updateMetadataControl(Me._albumLabel, Me._albumBox)

        Case TagCode.SortAlbum
          updateMetadataControl(Me._albumSortLabel, Me._albumSortBox)

        Case TagCode.VideoSeason
          updateMetadataControl(Me._seasonLabel, Me._seasonBox)

        Case TagCode.VideoEpisode
          updateMetadataControl(Me._episodeLabel, Me._episodeBox)

        Case TagCode.Year
          ' Year validation only sets or clears the error icon; the value is applied by the call
          ' at the end of this case either way. Empty clears the error and fewer than 4 characters
          ' is an error. Exactly 4 characters must parse as an integer, so "1999" passes and
          ' "19x9" fails. Anything longer must parse as a date.
          If applier._value.Length = 0 Then
            'Empty value is ok
            Me._errorProvider.SetError(Me._yearBox, "")
          ElseIf applier._value.Length < 4 Then
            'report if string is neither 4-digits nor a valid date
            Me._errorProvider.SetError(Me._yearBox, Localiser.GetText("Tag.help.Tvinv-fao", "The value is not valid - format as 'yyyy' or a valid date"))
          ElseIf applier._value.Length = 4 Then
            Dim yearValue As Integer
            If Integer.TryParse(applier._value, yearValue) Then
              Me._errorProvider.SetError(Me._yearBox, "")
            Else
              Me._errorProvider.SetError(Me._yearBox, Localiser.GetText("Tag.help.Tvinv-fao", "The value is not valid - format as 'yyyy' or a valid date"))
            End If
          Else
            Dim dateValue As Date
            If Date.TryParse(applier._value, dateValue) Then
              Me._errorProvider.SetError(Me._yearBox, "")
            Else
              Me._errorProvider.SetError(Me._yearBox, Localiser.GetText("Tag.help.Tvinv-fao", "The value is not valid - format as 'yyyy' or a valid date"))
            End If
          End If
          updateMetadataControl(Me._yearLabel, Me._yearBox)

        Case TagCode.TrackNo
          updateMetadataControl(Me._trackNoLabel, Me._trackNoBox)

        Case TagCode.TrackCount
          updateMetadataControl(Me._trackCountLabel, Me._trackCountBox)

        Case TagCode.DiscNo
          updateMetadataControl(Me._discNoLabel, Me._discNoBox)

        Case TagCode.DiscCount
          updateMetadataControl(Me._discCountLabel, Me._discCountBox)

        Case TagCode.Publisher
          updateMetadataControl(Me._publisherLabel, Me._publisherBox)

        Case TagCode.Genre
          updateMetadataControl(Me._genreLabel, Me._genreBox)
          ' When the text splits into several values, the first goes into Genre and all of them go
          ' into GenreSplits, joined with a NUL character. For example, a split into "Rock" and
          ' "Pop" stores Genre "Rock" and GenreSplits "Rock", NUL, "Pop". A single value clears
          ' GenreSplits.
          Dim separatedValues As String() = TextUtilities.SplitList(Me._genreBox.Text)
          If separatedValues.Length <= 1 Then
            Me._currentFile.SetTagValue(TagCode.Genre, Me._genreBox.Text)
            Me._currentFile.SetTagValue(TagCode.GenreSplits, "")
          Else
            Me._currentFile.SetTagValue(TagCode.Genre, separatedValues(0))
            Me._currentFile.SetTagValue(TagCode.GenreSplits, TextUtilities.JoinWithChar(separatedValues, ChrW(0)))
          End If
          Me._errorProvider.SetError(Me._genreBox, "")

        Case TagCode.Grouping
          updateMetadataControl(Me._groupingLabel, Me._groupingBox)

        Case TagCode.Comment
          updateMetadataControl(Me._commentLabel, Me._commentBox)

        Case TagCode.Composer
          updateMetadataControl(Me._composerMainLabel, Me._composerLabel)

          updateMetadataControl(Me._composerSecondLabel, Me._composerBox)

          ' A typed composer replaces any stored composer-people data; the button is marked edited
          ' to show this.
          If Me._currentFile.HasTagValue(TagCode.ComposerPeople) Then
            Me._currentFile.ClearTag(TagCode.ComposerPeople)
            Me._composerLabel.Button.State = ArtworkRenderer.Edited
          End If

        Case TagCode.SortComposer
          updateMetadataControl(Me._composerSortLabel, Me._composerSortBox)

        Case TagCode.Conductor
          updateMetadataControl(Me._conductorLabel, Me._conductorBox)

        Case TagCode.OriginalArtist
          updateMetadataControl(Me._originalArtistLabel, Me._originalArtistBox)

        Case TagCode.OriginalAlbum
          updateMetadataControl(Me._originalAlbumLabel, Me._originalAlbumBox)

        Case TagCode.OriginalYear
          updateMetadataControl(Me._originalYearLabel, Me._originalYearBox)

        Case TagCode.Quality
          updateMetadataControl(Me._qualityLabel, Me._qualityBox)

        Case TagCode.Tempo
          updateMetadataControl(Me._tempoLabel, Me._tempoBox)

        Case TagCode.BeatsPerMin
          updateMetadataControl(Me._bpmLabel, Me._bpmBox)

        Case TagCode.Mood
          updateMetadataControl(Me._moodLabel, Me._moodBox)

        Case TagCode.Occasion
          updateMetadataControl(Me._occasionLabel, Me._occasionBox)

        Case TagCode.Keywords
          updateMetadataControl(Me._keywordsLabel, Me._keywordsBox)

        Case TagCode.Language
          updateMetadataControl(Me._languageLabel, Me._languageBox)

        Case TagCode.Custom1 To TagCode.Custom5, TagCode.Custom6 To TagCode.Custom9, TagCode.Custom10 To TagCode.Custom16, TagCode.Custom17 To TagCode.Custom20
          ' Custom tags map to a row through their catalog index and GetDisplayIndex, and that row
          ' selects the parallel left-label and right-box arrays.
          Dim customIndex As Integer = TagReader.MediaCatalog.CustomTags.GetIndex(applier._tagCode)
          Dim level As Integer = Me.GetDisplayIndex(customIndex)
          updateMetadataControl(Me._leftLabels(level), Me._rightBoxes(level))

          ' The catalog's checkbox tag also drives the rating header. For one file its modified
          ' flag ends up True only when the box reads "1". For several files the love selector
          ' moves to state 0 for "1" and to state 1 otherwise.
          If customIndex = TagReader.MediaCatalog.CustomTags.CheckboxIndex Then
            Me._ratingHeader.IsModified = True
            If Not Me._isMultiSelect Then
              Me._ratingHeader.IsModified = (Me._rightBoxes(level).Text = "1")
            Else
              Me._loveSelector.StateIndex = If(Me._rightBoxes(level).Text = "1", 0, 1)
            End If
          End If

        Case TagCode.Lyricist
          updateMetadataControl(Me._lyricistLabel, Me._lyricistBox)

        Case TagCode.Lyrics, TagCode.SynchronisedLyrics
          ' Lyrics skip the label/box applier and write straight to the lyrics box and the file.
          Me._lyricsBox.State = ArtworkRenderer.Edited
          Me._lyricsBox.Text = applier._value
          Me._currentFile.SetTagValue(applier._tagCode, applier._value)

        Case TagCode.EqualiserName
          Me._equaliserBox.State = ArtworkRenderer.Edited
          Me._equaliserHeader.IsModified = True
          Me._currentFile.SetTagValue(TagCode.EqualiserName, applier._value)

        Case TagCode.PlaybackStartTime
          Me._startTimeBox.State = ArtworkRenderer.Edited
          Dim tsStart As PlaybackTime
          ' A start time that fails to parse, is negative, or is at or after the track duration
          ' falls back to 0 and clears the stored tag. A valid time is stored as milliseconds. For
          ' example, 300000 ms against a 200000 ms track displays as zero and leaves the tag
          ' empty.
          If Not PlaybackTime.TryParse(applier._value, tsStart) OrElse tsStart < CType(0, PlaybackTime) OrElse tsStart >= Me._currentFile.Duration.Milliseconds Then
            tsStart = CType(0, PlaybackTime)
            Me._currentFile.SetTagValue(TagCode.PlaybackStartTime, "")
          Else
            Me._currentFile.SetTagValue(TagCode.PlaybackStartTime, tsStart._milliseconds.ToString)
          End If
          Me._startTimeBox.Text = tsStart.FormatWithStyle(TimeFormat.Precise)

        Case TagCode.PlaybackEndTime
          Me._endTimeBox.State = ArtworkRenderer.Edited
          Dim tsEnd As PlaybackTime
          ' Uses the same range check as the start time, but the fallback displays the full track
          ' duration instead of zero, again with the stored tag cleared.
          If Not PlaybackTime.TryParse(applier._value, tsEnd) OrElse tsEnd < CType(0, PlaybackTime) OrElse tsEnd >= Me._currentFile.Duration.Milliseconds Then
            tsEnd = CType(Me._currentFile.Duration.Milliseconds, PlaybackTime)
            Me._currentFile.SetTagValue(TagCode.PlaybackEndTime, "")
          Else
            Me._currentFile.SetTagValue(TagCode.PlaybackEndTime, tsEnd._milliseconds.ToString)
          End If
          Me._endTimeBox.Text = tsEnd.FormatWithStyle(TimeFormat.Precise)

        Case TagCode.FileDateAdded
          ' The label is flagged modified only when the edit did not come from the label itself.
          If Me._dateAddedLabel IsNot applier._sourceControl Then
            Me._dateAddedLabel.IsModified = True
          End If
          Me._dateAddedBox.State = ArtworkRenderer.Edited
          ' Empty text stores Date.MinValue, which ShowProperties displays as blank. Unparsable
          ' text leaves the date unchanged. A parsed date is stored in UTC and shown in local
          ' time.
          If applier._value.Length = 0 Then
            Me._currentFile.DateAdded = Date.MinValue
          Else
            Dim dateAdded As Date
            If Date.TryParse(applier._value, dateAdded) Then
              Me._currentFile.DateAdded = dateAdded.ToUniversalTime
            End If
          End If

        Case TagCode.FilePlayCount
          Me._playCountBox.State = ArtworkRenderer.Edited
          Dim playCount As UShort
          ' UShort accepts only 0 to 65535, so input such as "70000" or "-1" leaves the count
          ' unchanged even though the box is marked edited.
          If UShort.TryParse(applier._value, playCount) Then
            Me._currentFile.PlayCount = playCount
          End If

        Case TagCode.FileSkipCount
          Me._skipCountBox.State = ArtworkRenderer.Edited
          Dim skipCount As UShort
          If UShort.TryParse(applier._value, skipCount) Then
            Me._currentFile.SkipCount = skipCount
          End If

        Case TagCode.Origin
          updateMetadataControl(Me._originLabel, Me._originBox)

      End Select

      ' Raised once for each edit after the file and controls have been updated, whichever case
      ' ran.
      RaiseEvent FieldValueChanged(Me, EventArgs.Empty)
    End If
  End Sub

  Private Sub InitialisePropertyControls()
    ' In same-tab placement the property controls join the sort control list. Otherwise the
    ' separate properties tab gets its bounds, tab order and caption.
    If Me._placement = PanelPlacement.SameTab Then
      Me._sortControlList.AddRange(New TooltipControl() {Me._dateAddedLabel, Me._dateAddedBox, Me._encoderLabel, Me._encoderValue, Me._originLabel, Me._originBox})
    Else
      Me._propertiesTab.Bounds = New Rectangle(4, 23, 562, Me.Height - DisplayScale.LineHeight - 12)
      Me._propertiesTab.TabIndex = 1
      Me._propertiesTab.Text = Localiser.GetText("Tag.ctl.Properties", "Properties")
    End If

    Me._typeLabel.Text = Localiser.GetText("Tag.ctl.type:", "type:")
    Me._typeValue.EnabledFlag = False
    Me._tagVersionValue.EnabledFlag = False
    Me._sizeLabel.Text = Localiser.GetText("Tag.ctl.size:", "size:")
    Me._sizeValue.EnabledFlag = False
    Me._durationLabel.Text = Localiser.GetText("Tag.ctl.duration:", "duration:")
    Me._durationValue.EnabledFlag = False

    ' Tag codes stored in the controls' Tag properties identify the field for handlers shared
    ' across controls.
    Me._dateAddedLabel.Tag = TagCode.FileDateAdded
    Me._dateAddedLabel.Text = Localiser.GetText("Tag.ctl.daadded", "date added:")
    Me._dateAddedBox.TabIndex = 2
    Me._dateAddedBox.Tag = TagCode.FileDateAdded
    Me._dateModifiedLabel.Text = Localiser.GetText("Tag.ctl.damo", "date modified:")
    Me._dateModifiedValue.EnabledFlag = False
    Me._lastPlayedLabel.Text = Localiser.GetText("Tag.ctl.lapl", "last played:")
    Me._lastPlayedValue.EnabledFlag = False
    Me._playCountLabel.Text = Localiser.GetText("Tag.ctl.plco", "play count:")
    Me._playCountBox.InputMode = TextInputMode.Numeric
    Me._playCountBox.TabIndex = 3
    Me._skipCountLabel.Text = Localiser.GetText("Tag.ctl.skco", "skipped count:")
    Me._skipCountBox.InputMode = TextInputMode.Numeric
    Me._skipCountBox.TabIndex = 4

    Me._encoderLabel.Tag = TagCode.Encoder
    Me._encoderLabel.Text = Localiser.GetText("Tag.ctl.enwi", "encoded with:")
    Me._encoderValue.Tag = TagCode.Encoder
    Me._encoderValue.EnabledFlag = False
    Me._encoderValue.TabOrder = 1
    Me._channelsLabel.Text = Localiser.GetText("Tag.ctl.channels:", "channels:")
    Me._channelsValue.EnabledFlag = False
    Me._bitrateLabel.Text = Localiser.GetText("Tag.ctl.bitrate:", "bitrate:")
    Me._bitrateValue.EnabledFlag = False
    Me._sampleRateLabel.Text = Localiser.GetText("Tag.ctl.sara", "sample rate:")
    Me._sampleRateValue.EnabledFlag = False
    Me._volumeLevelingLabel.Text = Localiser.GetText("Tag.ctl.vole", "volume leveling:") & "     "
    Me._volumeLevelingValue.EnabledFlag = False

    Me._originBox.TabIndex = 10
    Me._originLabel.Tag = TagCode.Origin
    Me._originLabel.Text = Localiser.GetText("Tag.ctl.orwe", "origin:")
    Me._originBox.Tag = TagCode.Origin
    Me._locationLabel.Tag = TagCode.FileUrl
    Me._locationLabel.Text = Localiser.GetText("Tag.ctl.location:", "location:")
    Me._locationBox.DropDownMenu = Me._locationMenu
    Me._locationBox.TabIndex = 11
    Me._locationBox.SetButtonHandler(New EventHandler(AddressOf Me.BrowseForFilePath))

    If Not BarImageRenderer.SkinColors.SeparatorColor.IsEmpty Then
      Me._separatorLine._themeSet.Colors.Background = BarImageRenderer.SkinColors.SeparatorColor
    End If

    ' Collects the property controls in a pending array; they reach the form only when
    ' AttachPropertyControls runs.
    Me._propertyControls = New TooltipControl() _
      {Me._encoderValue, Me._encoderLabel, Me._originBox, Me._originLabel, Me._skipCountBox, Me._skipCountLabel, Me._volumeLevelingValue, Me._volumeLevelingLabel, _
      Me._locationBox, Me._locationLabel, Me._playCountBox, Me._playCountLabel, Me._lastPlayedValue, Me._lastPlayedLabel, Me._typeValue, Me._typeLabel, _
      Me._sizeValue, Me._sizeLabel, Me._dateAddedBox, Me._dateAddedLabel, Me._dateModifiedValue, Me._dateModifiedLabel, Me._channelsValue, Me._channelsLabel, _
      Me._bitrateValue, Me._bitrateLabel, Me._sampleRateValue, Me._sampleRateLabel, Me._separatorLine, Me._durationValue, Me._durationLabel, Me._tagVersionValue, Me._tagVersionLabel}
    Me._dateAddedBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(AddressOf Me.OnDateAddedValidated))
    ' Each editable box applies its value only when validation reports a real change, so leaving
    ' an unchanged box does not dirty the panel.
    Me._playCountBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(Sub(sender As Object, captured As TrackChangedEventArgs)
                                                                                     If captured.IsChanged(ValidationFlag.Changed) Then
                                                                                       Me.ApplyTagValue(TagCode.FilePlayCount, Me._playCountBox.Text)
                                                                                     End If
                                                                                   End Sub))
    Me._skipCountBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(Sub(sender As Object, captured As TrackChangedEventArgs)
                                                                                     If captured.IsChanged(ValidationFlag.Changed) Then
                                                                                       Me.ApplyTagValue(TagCode.FileSkipCount, Me._skipCountBox.Text)
                                                                                     End If
                                                                                   End Sub))
    Me._originBox.AddValidatedHandler(New TextBoxControl.ValueValidatedHandler(Sub(sender As Object, captured As TrackChangedEventArgs)
                                                                                  If captured.IsChanged(ValidationFlag.Changed) Then
                                                                                    Me.ApplyTagValue(TagCode.Origin, Me._originBox.Text)
                                                                                  End If
                                                                                End Sub))
    ' The location box uses standard Validating rather than the value-validated callback, and its
    ' error icon sits at the top left.
    AddHandler Me._locationBox.Validating, AddressOf Me.ValidateFilePath

    Me._errorProvider.SetIconAlignment(Me._locationBox, ErrorIconAlignment.TopLeft)

  End Sub

  Private Sub AttachPropertyControls()
    ' Runs at most once: nulling the array makes later calls do nothing. The moved controls are
    ' then marked in the suppressed tree and wired up.
    If Me._propertyControls IsNot Nothing Then
      Me._propertiesTab.Controls.AddRange(Me._propertyControls)
      Me._propertyControls = Nothing

      TooltipControl.MarkSuppressedTree(Me._propertiesTab)

      Me.WireControls(Me._propertiesTab.Controls)
    End If
  End Sub

  Private Sub DisposePropertyControls()
    ' Disposes only controls that were never attached; once attached, the array is Nothing and the
    ' tab's control collection holds them.
    If Me._propertyControls IsNot Nothing Then
      For Each propertyControl As TooltipControl In Me._propertyControls
        propertyControl.Dispose()
      Next
    End If
  End Sub

  Private Sub ClearProperties()
    Me._errorProvider.SetError(Me._locationBox, "")
    ' Resetting the bit depth to 0 makes the next ShowBitDepth read it from the file again.
    Me._bitDepth = 0

    Me._typeValue.Text = ""
    Me._sizeValue.Text = ""
    Me._tagVersionValue.Text = ""
    Me._durationValue.Text = ""
    Me._dateModifiedValue.Text = ""
    Me._lastPlayedValue.Text = ""

    Me._playCountBox.Text = ""
    Me._skipCountBox.Text = ""
    Me._locationBox.Text = ""
    Me._originBox.Text = ""

    Me._bitrateValue.Text = ""
    Me._channelsValue.Text = ""
    Me._sampleRateValue.Text = ""
    Me._encoderValue.Text = ""
    Me._volumeLevelingValue.Text = ""

    Me.SetPropertyEditing(Me._editEnabled)
    ' Edited flags are reset only when a separate properties tab exists.
    If Not Me._placement = PanelPlacement.SameTab Then Me.ResetEditedFlags(Me._propertiesTab.Controls)
  End Sub

  Private Sub ShowProperties()
    Me._typeValue.Text = Me._currentFile.GetTagValue(TagCode.FileKind)

    ' Streams, and remote files that cannot be reached, get placeholder text instead of values
    ' read from the file.
    If Me._currentFile.IsStream() OrElse (Me._currentFile.Path.GetPathKind() = FileKind2.Remote AndAlso Not Me._currentFile.IsAccessible()) Then
      Me._tagVersionValue.Text = Localiser.NotAvailableText
      Me._sizeValue.Text = Localiser.UnknownText

      Me._dateModifiedValue.Text = Localiser.NotAvailableText
      Me._lastPlayedValue.Text = Localiser.NotAvailableText

      Me._encoderValue.Text = Localiser.UnknownText
      Me._bitrateValue.Text = Localiser.UnknownText
      Me._channelsValue.Text = Localiser.UnknownText
      Me._sampleRateValue.Text = Localiser.UnknownText
      Me._volumeLevelingValue.Text = Localiser.UnknownText

    Else
      If TagReader.IsCdTrack(Me._currentFile) Then
        Me._tagVersionValue.Text = ""
      Else
        Me._tagVersionValue.Text = Me._currentFile.GetTagValue(TagCode.FileTagVersion)
        ' In a content pane the type field also carries the tag version, for example "kind/
        ' version", unless the version reads as not available.
        If Me._placement = PanelPlacement.ContentPane AndAlso Me._tagVersionValue.Text <> Localiser.NotAvailableText Then
          Me._typeValue.Text &= "/ " & Me._tagVersionValue.Text
        End If
      End If

      ' Bit depth is read only while the separate properties tab is showing. Otherwise it waits
      ' until ShowBitDepth is called later.
      If Not Me._placement = PanelPlacement.SameTab AndAlso Me._tabControl.SelectedTab Is Me._propertiesTab Then
        Me.ShowBitDepth()
      End If

      If Me._hideFileType Then
        Me._typeValue.Text = ""
      End If

      Me._sizeValue.Text = TextUtilities.FormatFileSize(Me._totalFileSize)
      Me._dateModifiedValue.Text = Me._currentFile.GetTagValue(TagCode.FileDateModified)
      Me._lastPlayedValue.Text = Me._currentFile.GetTagValue(TagCode.FileLastPlayed)
      If Me._lastPlayedValue.Text.Length = 0 Then
        Me._lastPlayedValue.Text = Localiser.UnknownText
      End If

      ' With several tracks and a zero bitrate the field is left blank rather than showing a zero
      ' rate.
      If Me._isMultiSelect AndAlso Me._currentFile.Bitrate.Kbps = 0 Then
        Me._bitrateValue.Text = ""
      Else
        ' Appends a VBR quality such as " (V2)" to the bitrate text, unless the setting replaces
        ' bitrate with quality or the quality is negative.
        Me._bitrateValue.Text = Me._currentFile.GetTagValue(TagCode.FileBitrate) & If(TagSettings.TagWriteSettings.ReplaceBitRateWithQuality OrElse Me._currentFile.GetVbrQuality() < 0, "", " (V" & Me._currentFile.GetVbrQuality().ToString() & ")")
      End If

      If Me._isMultiSelect AndAlso Me._currentFile.GetChannelCount() = 0 Then
        Me._channelsValue.Text = ""
      Else
        Me._channelsValue.Text = Me._currentFile.GetTagValue(TagCode.FileChannels)
      End If

      If Me._isMultiSelect AndAlso Me._currentFile.GetSampleRate() = 0 Then
        Me._sampleRateValue.Text = ""
      Else
        Me._sampleRateValue.Text = Me._currentFile.GetTagValue(TagCode.FileSampleRate)
      End If

      Me._encoderValue.Text = Me._currentFile.GetTagValue(TagCode.Encoder)

      ' Volume levelling is shown only when DeviceRegistry.IsDirectory accepts the path. Otherwise
      ' it reads as unknown.
      If Not DeviceRegistry.IsDirectory(Me._currentFile.Path) Then
        Me._volumeLevelingValue.Text = Localiser.UnknownText
      Else
        Dim trackGain As Decibels = Me._currentFile.GetReplayGain(SourceKind.Track)
        Dim albumGain As Decibels = Me._currentFile.GetReplayGain(SourceKind.Album)

        ' With neither gain set it shows "Not calculated" or blank, depending on a setting. With
        ' one gain set it shows "track: x" or "album: y", and with both it shows "track: x; album:
        ' y".
        If trackGain.IsUnset() AndAlso albumGain.IsUnset() Then
          Me._volumeLevelingValue.Text = If(Me._hideUncalculatedGain, "", Localiser.GetText("tag.msg.Noca", "Not calculated"))
        Else
          If Not trackGain.IsUnset() Then Me._volumeLevelingValue.Text = Localiser.GetText("tag.msg.track:", "track:") & " " & trackGain.ToString()
          If Not albumGain.IsUnset() Then
            If Not trackGain.IsUnset() Then Me._volumeLevelingValue.Text &= "; "
            Me._volumeLevelingValue.Text &= Localiser.GetText("tag.msg.album:", "album:") & " " & albumGain.ToString()
          End If
        End If
      End If

    End If

    ' The fields from here on are filled for streams and unreachable files too.
    Me._durationValue.Text = Duration.Format(Me._totalDuration, TimeFormat.Standard)

    ' Date.MinValue means no date added and shows as blank; any other value is converted to local
    ' time and formatted.
    Me._dateAddedBox.Text = If(Date.Compare(Me._currentFile.DateAdded, Date.MinValue) = 0, "", Me._currentFile.DateAdded.ToLocalTime().ToString(AppEnvironment.DateTimeFormat))
    ' Plays and skips come from the running totals rather than the current file, and the boxes are
    ' read-only when several tracks are selected.
    Me._playCountBox.Text = Me._accumulatedPlays.ToString()
    Me._playCountBox.IsReadOnly = Me._isMultiSelect
    Me._skipCountBox.Text = Me._accumulatedSkips.ToString()
    Me._skipCountBox.IsReadOnly = Me._isMultiSelect

    Me._originBox.Text = Me._currentFile.GetTagValue(TagCode.Origin)

    Me._locationBox.Text = Me._currentFile.Path.ToString()
    Me._locationBox.TooltipText = Nothing

    ' With several tracks the location is locked and reads as not available, unless the selection
    ' is an album file. Files in an organised music library are also locked, with a tooltip
    ' explaining why.
    If Me._isMultiSelect Then
      If Not Me._isAlbumFile Then
        Me._locationBox.Text = Localiser.NotAvailableText
      End If
      Me._locationBox.IsReadOnly = True
      Me._locationBox.Button.EnabledFlag = False

    ElseIf AppState.IsInLibrary(MediaKind.Music, Me._currentFile.Path) AndAlso AppState.OrganiseLibrary Then
      Me._locationBox.IsReadOnly = True
      Me._locationBox.Button.EnabledFlag = False
      Me._locationBox.TooltipText = Localiser.GetText("Tag.help.Tfiiaolail", "This file is in an organised library and its location cannot be changed here")
    Else
      ' Otherwise the location is read-only for unwritable formats or portable devices. The browse
      ' button is enabled only when the box is editable and the folder is not virtual.
      Me._locationBox.IsReadOnly = Not Me._firstFormat.IsWritable OrElse Me._firstFormat.DeviceType = DeviceKind.Portable
      Me._locationBox.Button.EnabledFlag = Not Me._locationBox.IsReadOnly AndAlso Not (Me._firstFormat.FolderType = FolderKind.Virtual)
    End If

  End Sub

  Private Sub ShowBitDepth()
    ' CD tracks only get a not-available tag version when it is blank; no bit depth is read for
    ' them.
    If TagReader.IsCdTrack(Me._currentFile) Then
      If Me._tagVersionValue.Text.Length = 0 Then
        Me._tagVersionValue.Text = Localiser.NotAvailableText
      End If

    ElseIf Me._bitDepth = 0 AndAlso Not Me._currentFile.Path.IsEmpty() Then
      ' The bit depth is read only for a single file or an album file, and is cached until
      ' ClearProperties resets it. A result of 0 is not cached, so the read is retried. Only
      ' depths other than 16 are shown, for example "kind, 24 bit".
      If Not Me._isMultiSelect OrElse Me._isAlbumFile Then
        Me._bitDepth = Me._currentFile.GetBitDepth()
        If Me._bitDepth > 0 AndAlso Me._bitDepth <> 16 Then
          Me._typeValue.Text = Me._currentFile.GetTagValue(TagCode.FileKind) & ", " & String.Format(Localiser.GetText("Main.msg.bit", "{0} bit"), Me._bitDepth)
        End If
      End If
    End If

  End Sub

  Private Sub SetPropertyEditing(ByVal enabled As Boolean)
    ' Only these five property boxes can be edited; all the others are display-only.
    Me._dateAddedBox.SetEnabledState(enabled)
    Me._playCountBox.SetEnabledState(enabled)
    Me._skipCountBox.SetEnabledState(enabled)
    Me._locationBox.SetEnabledState(enabled)
    Me._originBox.SetEnabledState(enabled)
  End Sub

  Private Sub OnDateAddedValidated(ByVal sender As Object, ByVal captured As TrackChangedEventArgs)
    ' Applies the date added only when validation reports that the text changed.
    If captured.IsChanged(ValidationFlag.Changed) Then
      Me.ApplyTagValue(TagCode.FileDateAdded, Me._dateAddedBox.Text)
    End If
  End Sub

  Private Sub OnPlayCountValidated(ByVal sender As Object, ByVal captured As TrackChangedEventArgs)
    ' Applies the play count only when validation reports that the text changed.
    If captured.IsChanged(ValidationFlag.Changed) Then
      Me.ApplyTagValue(TagCode.FilePlayCount, Me._playCountBox.Text)
    End If
  End Sub

#End Region

End Class
