' Saves the tag editor's edits back to tracks, and handles the panel's close prompt, control
' wiring, value tooltips, painting and the organiser menu. In SaveTags, a single file is written
' from the edited currentlyTaggingFile itself. For several files, each selected track is cloned
' and given only the fields whose checkboxes are ticked, and the results are batched into
' TagChangeRecord writes. Both paths share _selectedTracks, _changedTags, the originalValues
' artwork list and a SaveState whose RefreshTracks runs on a background task after the writes are
' queued. RequestClose and ShowContextMenu call SaveTags and then CommitChanges. WireControls
' hooks checkboxes to ClearTagOnClick and ShowValuesTooltip, and hooks text fields to
' TrackFocusedControl, whose stored control ClickFocusedControl later focuses.
Imports System.Threading
Imports MusicBee.Media

Partial Friend NotInheritable Class TagEditorPanel2
    Inherits ThemedUserControl

    ''' <summary>
    ''' Returns False without touching the UI when EditSession refuses a save; otherwise returns
    ''' whether the chosen write path reached its saved = True step. numberTracks locks every panel
    ''' section and enforces a minimum busy time, and close runs CommitChanges even when the save
    ''' threw.
    ''' </summary>
    Public Function SaveTags(ByVal numberTracks As Boolean, ByVal close As Boolean) As Boolean
        If Not EditSession.CanSave() Then
            Return False
        Else
            Dim saved As Boolean = False
            ' Still Nothing when the Try block replaces it, so the SaveState constructor always
            ' receives Nothing here.
            Dim formChangesKeeper As SaveState = Nothing
            Dim mainGroupName As String = Nothing
            ' Each section is disabled first, and Update forces an immediate repaint, so the
            ' locked state is visible before the blocking save work starts on the UI thread.
            If numberTracks Then
                SetHeaderEnabled(False)
                SetFieldsEnabled(False)
                SetFieldsEnabled2(False)
                SetSortControlsEnabled(False)
                SetPictureControlsEnabled(False)
                SetLyricsEnabled(False)
                SetSettingsEnabled(False)
                Me.Update()
            End If
            Me.Cursor = Cursors.WaitCursor
            Dim sourceFile As MediaFile = currentlyTaggingFile
            Dim originalValues As List(Of PictureInfo)
            ' WaitOne(0) tests the handle without blocking. In SameTab mode, or while the handle
            ' is unsignalled, artwork counts as unchanged: the flag is cleared and originalValues
            ' stays Nothing, which skips the reorder block and the artwork copy in the multi-file
            ' loop.
            If currentTagProcessing = PanelPlacement.SameTab OrElse Not saveChangesThread.WaitOne(0) Then
                _artworkChanged = False
                If _selectedTracks.Count = 1 OrElse _isAlbumFile Then
                    sourceFile.Artwork = _firstTrack.Artwork.Copy()
                End If
                originalValues = Nothing
            Else
                ' A separate list, so the removals and inserts below keep _loadedNodes intact
                ' while staying aligned index-for-index with sourceFile.Artwork.
                originalValues = New List(Of PictureInfo)(_loadedNodes)
                RefreshArtworkStore()
            End If
            ' Tick count used at the end to measure elapsed time; there are 10,000 ticks per
            ' millisecond.
            Dim startTime As Long = Now.Ticks
            ' Unticked start/end widgets blank these tags on the source; in the multi-file loop,
            ' ticked ones write a per-track position instead.
            If Not ratingTimeWidget.Checked Then
                sourceFile.SetTagValue(TagCode.PlaybackStartTime, "")
            End If
            If Not ratingDurationWidget.Checked Then
                sourceFile.SetTagValue(TagCode.PlaybackEndTime, "")
            End If
            Program.GetActiveForm().Cursor = Cursors.WaitCursor
            Try
                formChangesKeeper = New SaveState(formChangesKeeper)
                ' Each device rename has its own empty Catch, so one failing path neither stops
                ' the other paths nor aborts the save.
                For Each devicePath As FilePath2 In _devicePaths
                    Try
                        DeviceRegistry.RenameEntry(sourceFile, devicePath)
                    Catch
                    End Try
                Next
                ' In single-file mode only the source's identity is restored; with several files,
                ' every selected track restores its own.
                If _identityChanged Then
                    If Not _multipleFiles Then
                        sourceFile.GetFileIdentity().Restore(sourceFile)
                    Else
                        For Each track As MediaFile In _selectedTracks
                            track.GetFileIdentity().Restore(track)
                        Next
                    End If
                End If
                For Each track As MediaFile In _selectedTracks
                    ArtworkService2.ResetTrackArtwork(track)
                Next
                ' Moves the chosen picture to the front of both lists. Example: [A,B,C] with C
                ' selected at index 2 gives [A,B] after the removal, then [C,A,B]. When the index
                ' is not below the source's picture count, nothing is removed and the picture is
                ' only inserted at the front.
                If originalValues IsNot Nothing Then
                    If _selectedPicture IsNot Nothing AndAlso _selectedPictureIndex <> 0 Then
                        If _selectedPictureIndex < sourceFile.Artwork.GetCount() Then
                            originalValues.RemoveAt(_selectedPictureIndex)
                            sourceFile.Artwork.RemovePicture(_selectedPictureIndex)
                        End If
                        originalValues.Insert(0, _selectedPicture)
                        sourceFile.Artwork.InsertPicture(0, _selectedPicture.Descriptor)
                    End If
                    ' Walks backwards so each RemoveAt leaves the indices still to be visited
                    ' unchanged. Entries of kind None are dropped from both lists at the same
                    ' index, which depends on the two lists staying aligned.
                    For i As Integer = (originalValues.Count - 1) To 0 Step -1
                        If originalValues(i).Descriptor.Kind = PictureKind.None Then
                            originalValues.RemoveAt(i)
                            sourceFile.Artwork.RemovePicture(i)
                        End If
                    Next
                End If
                ' Read before the single-file branch rewrites the linked tag, so both branches
                ' write the same source value.
                If TagReader.MediaCatalog.CustomTags.LinkedTag <> TagCode.None Then
                    mainGroupName = sourceFile.GetTagValue(TagReader.MediaCatalog.CustomTags.LinkedTag)
                End If
                ' Starts False and becomes True only when sort-key tags change; RefreshTracks
                ' reads it later on a thread-pool task.
                formChangesKeeper._refreshLibrary = False
                formChangesKeeper._tracks = _selectedTracks
                Dim addStep As System.Action = AddressOf formChangesKeeper.RefreshTracks
                ' One localised "Edit" selection is shared by every TagChangeRecord created in
                ' this call.
                Dim toDo As New TrackSelection(Localiser.GetText("Main.menu.Edit.2", "Edit"))
                If Not _multipleFiles Then
                    ' An ordinal, case-sensitive comparison detects a renamed path. If the
                    ' extension differs ignoring case, the first track's extension is put back.
                    ' Example: "a.mp3" edited to "b.flac" becomes "b.mp3", while "b.MP3" keeps its
                    ' casing. The library entry is then renamed.
                    If String.Compare(CStr(sourceFile.Path), CStr(_firstTrack.Path), StringComparison.Ordinal) <> 0 Then
                        If String.Compare(sourceFile.Path.GetExtension(), _firstTrack.Path.GetExtension(), StringComparison.OrdinalIgnoreCase) <> 0 Then
                            sourceFile.Path.SetExtension(_firstTrack.Path.GetExtension())
                        End If
                        TrackLibrary.RenameTrack(_firstTrack, sourceFile.Path, MediaKind.None)
                    End If
                    StatusReporter.ShowStatus(Localiser.GetText("Tag.msg.Safi", "Saving file..."))
                    ApplyRatingLoveBan(sourceFile)
                    ' In the single-file path, _lyricsMode serves as the file-type test for
                    ' writing credits; the multi-file loop checks each track's own file type
                    ' instead.
                    If _writeCredits AndAlso _lyricsMode = FileType.Mp3 Then
                        sourceFile.SetTagValue(TagCode.MusicianCredits, TagReader.MediaCatalog.FormatValue(TagReader.MediaCatalog.ParseNames(sourceFile.GetTagValue(TagCode.ArtistPeople))))
                    End If
                    If TagReader.MediaCatalog.CustomTags.LinkedTag <> TagCode.None Then
                        ' Mp3 targets get the FormatValue form of the group name; every other type
                        ' gets the raw string.
                        sourceFile.SetTagValue(TagReader.MediaCatalog.CustomTags.LinkedTag, If(_lyricsMode <> FileType.Mp3, mainGroupName, TagReader.MediaCatalog.FormatValue(mainGroupName)))
                    End If
                    ' The cache is cleared first so the coordinator receives the edited lyrics
                    ' rather than a cached copy.
                    If _lyricsChanged Then
                        sourceFile.ClearLyricsCache()
                        LyricsService.LyricsCoordinator.UpdateLocalLyrics(sourceFile, sourceFile.GetTagValue(TagCode.Lyrics))
                    End If
                    ' For a PlaylistEntry, the custom slot at EpisodeDateIndex is moved into
                    ' EpisodeDate and then cleared, so the value ends up stored in one place only.
                    If TagReader.MediaCatalog.CustomTags.EpisodeDateIndex <> -1 AndAlso TypeOf _firstTrack Is PlaylistEntry Then
                        sourceFile.SetTagValue(TagCode.EpisodeDate, sourceFile.GetTagValueByIndex(TagReader.MediaCatalog.CustomTags.EpisodeDateIndex))
                        sourceFile.ClearTag(TagReader.MediaCatalog.CustomTags.GetTagCode(TagReader.MediaCatalog.CustomTags.EpisodeDateIndex))
                    End If
                    ' A sort tag edited in this session adds its base tag only when that base tag
                    ' has a value; AlbumArtist is tested by string length instead of HasTagValue.
                    ' Any entry triggers a library refresh, a sort-key update and an artist-pool
                    ' reset, and the album pool is reset only when Album is among them.
                    Dim relatedTags As New List(Of TagCode)
                    If _changedTags.Contains(TagCode.SortAlbum) AndAlso sourceFile.HasTagValue(TagCode.Album) Then
                        relatedTags.Add(TagCode.Album)
                    End If
                    If _changedTags.Contains(TagCode.SortArtist) AndAlso sourceFile.HasTagValue(TagCode.Artist) Then
                        relatedTags.Add(TagCode.Artist)
                    End If
                    If _changedTags.Contains(TagCode.SortAlbumArtist) AndAlso sourceFile.GetTagValue(TagCode.AlbumArtist).Length > 0 Then
                        relatedTags.Add(TagCode.AlbumArtist)
                    End If
                    If _changedTags.Contains(TagCode.SortComposer) AndAlso sourceFile.HasTagValue(TagCode.Composer) Then
                        relatedTags.Add(TagCode.Composer)
                    End If
                    ArtworkService2.ArtworkFileCache.RefreshThumbnails(sourceFile, False)
                    ' The record carries originalValues, which is Nothing when the artwork branch
                    ' above treated artwork as unchanged.
                    TrackLibrary.QueueTagWrite(New TagChangeRecord(sourceFile, originalValues, toDo))
                    If relatedTags.Count > 0 Then
                        formChangesKeeper._refreshLibrary = True
                        TrackComparer.UpdateSortKeys(sourceFile, True, relatedTags.ToArray())
                        MediaFile.ResetArtistPool()
                        If relatedTags.Contains(TagCode.Album) Then
                            MediaFile.ResetAlbumPool()
                        End If
                    End If
                    saved = True
                    SetDirty(False)
                    _movementChanged = False
                    ' Plugins receive the old path with RatingChanging and the possibly renamed
                    ' path with RatingChanged.
                    If sourceFile.GetRating() <> _originalRating Then
                        PluginManager.DispatchCommand(FileEvent.RatingChanging, CStr(_firstTrack.Path), False)
                        PluginManager.DispatchCommand(FileEvent.RatingChanged, CStr(sourceFile.Path), True)
                    End If
                    ' Started only after the write is queued and the dirty flag is cleared.
                    Task.Factory.StartNew(addStep)
                Else
                    StatusReporter.ShowStatus(Localiser.GetText("Tag.msg.Safi.2", "Saving files..."))
                    Program.GetActiveForm().Update()
                    Dim currentlyTaggingSource As IList(Of MediaFile)
                    ' An album file writes through the source alone; otherwise duplicates are
                    ' removed first. seekPosition1 also indexes playbackStartPositions, so that
                    ' list must follow this order.
                    If _isAlbumFile Then
                        currentlyTaggingSource = New List(Of MediaFile) From {sourceFile}
                    ElseIf Not DragDropUtil.HasDuplicates(_selectedTracks) Then
                        currentlyTaggingSource = _selectedTracks
                    Else
                        currentlyTaggingSource = DragDropUtil.RemoveDuplicates(_selectedTracks)
                    End If
                    Dim gatheredControls As New List(Of Control)
                    ' Outside SameTab, the gathered controls are the six header fields, the main
                    ' page, GetAllControls and the sorting page. ClearTagOnClick gathers its
                    ' controls differently.
                    If currentTagProcessing = PanelPlacement.SameTab Then
                        gatheredControls.AddRange(GetControlsArray())
                    Else
                        gatheredControls.AddRange(New Control() {_titleField, _artistField, _albumField, _albumArtistField, _composerField, _genreField})
                        gatheredControls.AddRange(_mainPage.GetControlArray())
                        gatheredControls.AddRange(GetAllControls())
                        gatheredControls.AddRange(_sortingPage.GetControlArray())
                    End If
                    Dim hasAlbumChanged As Boolean = False
                    Dim saves As New List(Of TagChangeRecord)
                    For seekPosition1 As Integer = 0 To currentlyTaggingSource.Count - 1
                        ' All edits go to the result of Clone() and reach the library only through
                        ' the queued record.
                        Dim track As MediaFile = currentlyTaggingSource(seekPosition1).Clone()
                        Dim batch As New TagChangeRecord(track, toDo)
                        Dim trackAmended As Boolean = False

                        ' With a mixed source, the cue sheet is copied to every track and each
                        ' track counts as amended.
                        If _hasMixedSource Then
                            trackAmended = True
                            track.SetTagValue(TagCode.FileCueSheet, sourceFile.GetTagValue(TagCode.FileCueSheet))
                        End If

                        For Each ctrl As Control In gatheredControls
                            ' Only ticked checkboxes that carry a Tag take part, and the Tag is
                            ' cast straight to a TagCode.
                            If TypeOf ctrl Is CheckBoxControl2 AndAlso ctrl.Tag IsNot Nothing AndAlso CType(ctrl, CheckBoxControl2).Checked Then
                                Dim code As TagCode = CType(ctrl.Tag, TagCode)
                                ' For an album file, TrackNo and Rating are never copied, so each
                                ' track keeps its own number and rating.
                                If Not _isAlbumFile OrElse (code <> TagCode.TrackNo AndAlso code <> TagCode.Rating) Then
                                    ' FileDateAdded is carried by the DateAdded property, and its
                                    ' tag text is blanked. People and rating tags copy the raw
                                    ' stored value; all other tags copy the displayed value.
                                    If code = TagCode.FileDateAdded Then
                                        track.DateAdded = sourceFile.DateAdded
                                        track.SetTagValue(TagCode.FileDateAdded, "")
                                    ElseIf Not TagReader.MediaCatalog.CustomTags.IsPeopleTag(code) AndAlso Not TagReader.MediaCatalog.CustomTags.IsRatingTag(code) Then
                                        track.SetTagValue(code, sourceFile.GetTagValue(code))
                                    Else
                                        track.SetTagValue(code, sourceFile.GetRawTag(code))
                                    End If
                                    ' Copies the companion data of some tags. Case TagCode.None
                                    ' comes before the linked-tag case, so when no linked tag is
                                    ' configured (None), the first case matches and nothing is
                                    ' written.
                                    Select Case code
                                        Case TagCode.Artist
                                            track.SetTagValue(TagCode.ArtistPeople, sourceFile.GetTagValue(TagCode.ArtistPeople))
                                            If _writeCredits AndAlso TagReader.GetFileType(track.Path) = FileType.Mp3 Then
                                                track.SetTagValue(TagCode.MusicianCredits, TagReader.MediaCatalog.FormatValue(TagReader.MediaCatalog.ParseNames(sourceFile.GetTagValue(TagCode.ArtistPeople))))
                                            End If
                                        Case TagCode.Composer
                                            track.SetTagValue(TagCode.ComposerPeople, sourceFile.GetTagValue(TagCode.ComposerPeople))
                                        Case TagCode.Genre
                                            track.SetTagValue(TagCode.GenreSplits, sourceFile.GetTagValue(TagCode.GenreSplits))
                                        Case TagCode.Rating
                                            track.SetRating(sourceFile.GetRating())
                                        Case TagCode.FileDateAdded
                                            track.DateAdded = sourceFile.DateAdded
                                        Case TagCode.None
                                        Case TagReader.MediaCatalog.CustomTags.LinkedTag
                                            track.SetTagValue(code, If(TagReader.GetFileType(track.Path) <> FileType.Mp3, mainGroupName, TagReader.MediaCatalog.FormatValue(mainGroupName)))
                                    End Select
                                    ' Checkbox-driven codes are recorded only while the first
                                    ' track is processed, with a Contains check, so later tracks
                                    ' reuse that list.
                                    If seekPosition1 = 0 AndAlso Not _changedTags.Contains(code) Then _changedTags.Add(code)
                                End If
                                ' Set outside the album-file condition, so a ticked TrackNo or
                                ' Rating box still marks an album track as amended even though
                                ' nothing was copied.
                                trackAmended = True
                            End If
                        Next

                        ' Only tracks whose movement state differs from the edited state are
                        ' changed and marked.
                        If _movementChanged AndAlso _isMovement <> track.IsMovement() Then
                            trackAmended = True
                            track.SetMovement(_isMovement)
                            _changedTags.Add(TagCode.Movement)
                        End If

                        If _lyricistCheck.Checked Then
                            trackAmended = True
                            track.SetTagValue(TagCode.Lyricist, sourceFile.GetTagValue(TagCode.Lyricist))
                            _changedTags.Add(TagCode.Lyricist)
                        End If
                        ' Ticked lyrics replace the plain text with the box contents, blank the
                        ' synchronised lyrics and clear the cache, so stale lyrics are not shown.
                        If _lyricsCheck.Checked Then
                            trackAmended = True

                            track.SetLyricsN(False)
                            track.SetTagValue(TagCode.Lyrics, _lyricsBox.Text)
                            track.SetTagValue(TagCode.SynchronisedLyrics, "")
                            track.ClearLyricsCache()

                            _changedTags.Add(TagCode.Lyrics)
                        End If
                        If _autoLyricsChanged Then
                            trackAmended = True

                            track.SetLyricsN(_noAutoLyricsCheck.Checked)

                        End If
                        ' _artworkChanged is True only in the branch that filled originalValues,
                        ' so the list can be enumerated here. Every track receives the same
                        ' picture set, in the order produced by the reorder step.
                        If _artworkChanged Then
                            trackAmended = True

                            track.Artwork.ClearPictures()
                            For Each picture As PictureInfo In originalValues
                                track.Artwork.AddPicture(picture.Descriptor)
                            Next
                            If _artworkTagChanged Then
                                _changedTags.Add(TagCode.Artwork)
                            End If
                        End If
                        If _volumeCheck.Checked Then
                            trackAmended = True

                            track.SetTagValue(TagCode.RelativeVolumeAdjustment, sourceFile.GetTagValue(TagCode.RelativeVolumeAdjustment))
                            _changedTags.Add(TagCode.RelativeVolumeAdjustment)

                        End If
                        If _equaliserCheck.Checked Then
                            trackAmended = True

                            track.SetTagValue(TagCode.EqualiserName, sourceFile.GetTagValue(TagCode.EqualiserName))

                        End If
                        ' In multi-file mode, ApplyRatingLoveBan reads the selector with option
                        ' numbers shifted by one.
                        If _loveBanCheck.Checked Then
                            trackAmended = True

                            ApplyRatingLoveBan(track)

                        End If
                        If _crossfadeCheck.Checked Then
                            trackAmended = True

                            track.SetTagValue(TagCode.DisableCrossfade, sourceFile.GetTagValue(TagCode.DisableCrossfade))

                        End If
                        If _sequenceCheck.Checked Then
                            trackAmended = True

                            track.SetTagValue(TagCode.KeepTracksInSequence, sourceFile.GetTagValue(TagCode.KeepTracksInSequence))

                        End If
                        If _compilationCheck.Checked Then
                            trackAmended = True

                            track.SetTagValue(TagCode.CompilationFlag, sourceFile.GetTagValue(TagCode.CompilationFlag))
                            _changedTags.Add(TagCode.CompilationFlag)

                        End If
                        If _resumeCheck.Checked Then
                            trackAmended = True

                            track.SetTagValue(TagCode.RememberPlaybackPosition, sourceFile.GetTagValue(TagCode.RememberPlaybackPosition))

                        End If
                        ' With no stored positions the tags are blanked; otherwise element 0 of
                        ' this track's pair is the start time and element 1 (below) is the end
                        ' time.
                        If ratingTimeWidget.Checked Then
                            trackAmended = True

                            If playbackStartPositions.Count = 0 Then
                                track.SetTagValue(TagCode.PlaybackStartTime, "")
                            Else
                                track.SetTagValue(TagCode.PlaybackStartTime, playbackStartPositions(seekPosition1)(0).Position.ToString())
                            End If

                        End If
                        If ratingDurationWidget.Checked Then
                            trackAmended = True
                            If playbackStartPositions.Count = 0 Then
                                track.SetTagValue(TagCode.PlaybackEndTime, "")
                            Else
                                track.SetTagValue(TagCode.PlaybackEndTime, playbackStartPositions(seekPosition1)(1).Position.ToString())
                            End If

                        End If

                        ' Per-track sort groups: a ticked sort label counts only when the clone
                        ' has the base value. An Album group sets hasAlbumChanged, which leads to
                        ' the album-pool reset after the loop.
                        Dim batchGroups As New List(Of TagCode)

                        If _albumSortLabel.Checked AndAlso track.HasTagValue(TagCode.Album) Then
                            batchGroups.Add(TagCode.Album)
                        End If

                        If _artistSortLabel.Checked AndAlso track.HasTagValue(TagCode.Artist) Then
                            batchGroups.Add(TagCode.Artist)
                        End If

                        If _albumArtistSortLabel.Checked AndAlso track.GetTagValue(TagCode.AlbumArtist).Length > 0 Then
                            batchGroups.Add(TagCode.AlbumArtist)
                        End If

                        If _composerSortLabel.Checked AndAlso track.HasTagValue(TagCode.Composer) Then
                            batchGroups.Add(TagCode.Composer)
                        End If

                        If batchGroups.Count > 0 Then

                            formChangesKeeper._refreshLibrary = True
                            If batchGroups.Contains(TagCode.Album) Then hasAlbumChanged = True

                            TrackComparer.UpdateSortKeys(track, True, batchGroups.ToArray())

                        End If
                        ' Only amended tracks produce a record. The array copies _changedTags as
                        ' it stands at this point, so tracks later in the loop can carry codes
                        ' added meanwhile. An empty list gives Dim tagArray(-1), which is a
                        ' zero-length array.
                        If trackAmended Then

                            ArtworkService2.ArtworkFileCache.RefreshThumbnails(track, False)

                            Dim tagArray(_changedTags.Count - 1) As TagCode
                            _changedTags.CopyTo(tagArray, 0)
                            batch._changedTags = tagArray
                            ' Artwork is sent only when it changed, so other tracks keep their
                            ' pictures.
                            batch._fields = If(Not _artworkChanged, Nothing, originalValues)
                            saves.Add(batch)

                        End If
                    Next

                    ' When no track was amended, nothing is queued and the status reports zero
                    ' files updated.
                    If saves.Count > 0 Then
                        TrackLibrary.QueueTagWrites(saves)
                    Else
                        StatusReporter.ShowStatus(TextUtilities.FilesUpdatedMessage(0, 0))
                    End If
                    saved = True
                    SetDirty(False)
                    _movementChanged = False
                    ' The album file's cue sheet is refreshed only after the writes have been
                    ' queued.
                    If _isAlbumFile Then
                        UpdateCueSheet(sourceFile)
                    End If
                    If formChangesKeeper._refreshLibrary Then
                        MediaFile.ResetArtistPool()
                        If hasAlbumChanged Then
                            MediaFile.ResetAlbumPool()
                        End If
                    End If
                    Task.Factory.StartNew(addStep)
                End If
                ' In both paths, the saved values feed the vocabulary and each auto-complete
                ' store, and the boxes then take the updated suggestion lists. Artist credits are
                ' added only when that store already has a suggestion list.
                TagVocabulary.MergeTrackValues(sourceFile)
                _storedTitle.AddSuggestion(sourceFile.GetTagValue(TagCode.Title))
                _storedWork.AddSuggestion(sourceFile.GetTagValue(TagCode.Work))
                If _storedArtist.Suggestions IsNot Nothing Then
                    For Each credit As TaggedString In sourceFile.GetArtistCredits(TagCode.Artist)
                        _storedArtist.AddSuggestion(credit.Value)
                    Next
                    _artistBox.Suggestions = _storedArtist.Suggestions
                End If
                _storedAlbumArtist.AddSuggestions(sourceFile.GetTagValue(TagCode.AlbumArtist))
                _albumArtistBox.Suggestions = _storedAlbumArtist.Suggestions
                _storedAlbum.AddSuggestion(sourceFile.GetTagValue(TagCode.Album))
                _albumBox.Suggestions = _storedAlbum.Suggestions
                _composerLabel.AddSuggestions(sourceFile.GetTagValue(TagCode.Composer))
                _composerBox.Suggestions = _composerLabel.Suggestions
                _storedConductor.AddSuggestion(sourceFile.GetTagValue(TagCode.Conductor))
                For Each conductor As String In sourceFile.GetTagValues(TagCode.Conductors)
                    _conductorBox.AddSuggestion(conductor)
                Next
                _storedPublisher.AddSuggestion(sourceFile.GetTagValue(TagCode.Publisher))
                _storedGrouping.AddSuggestions(sourceFile.GetTagValue(TagCode.Grouping))
                _storedOriginalArtist.AddSuggestion(sourceFile.GetTagValue(TagCode.OriginalArtist))
                _storedOriginalAlbum.AddSuggestion(sourceFile.GetTagValue(TagCode.OriginalAlbum))
                _storedLyricist.AddSuggestions(sourceFile.GetTagValue(TagCode.Lyricist))
                ' Twenty indexed fields; the same index selects the tag value and the matching
                ' control in _genreFields, whose control type decides which add method is called.
                For number As Integer = 0 To 19
                    For Each genre As String In TextUtilities.SplitList(sourceFile.GetTagValueByIndex(number))
                        If TypeOf _genreFields(number) Is TextBoxControl Then
                            CType(_genreFields(number), TextBoxControl).AddSuggestions(genre)
                        Else
                            CType(_genreFields(number), ComboBoxControl).AddSuggestion(genre)
                        End If
                    Next
                Next
                ' Copied to a local first, so the null check and the call use the same delegate.
                Dim RunAfterSave As LyricsCallback = _saving
                If RunAfterSave IsNot Nothing Then RunAfterSave.Invoke("")
                If numberTracks Then
                    ' Ticks divided by 10,000 give milliseconds. Example: 40 ms elapsed gives a
                    ' 110 ms sleep, and 200 ms gives none, so the locked state stays visible for
                    ' at least 150 ms.
                    Dim delay As Integer = CInt((Now.Ticks - startTime) \ 10000)
                    If delay < 150 Then Thread.Sleep(150 - delay)
                End If
            Catch ex As Exception
                ' saved keeps whatever value it had when the error occurred; the error is logged
                ' and shown, the Finally block restores both cursors, and close still commits.
                ErrorLog.WriteExceptionToLog(ex)
                MessageDialog.ShowError(String.Format(Localiser.GetText("Tag.msg.Utsdttfe", "Unable to save due to the following error:{0}"), Environment.NewLine & ex.Message))
            Finally
                Me.Cursor = Cursors.Default
                Program.GetActiveForm().Cursor = Cursors.Default
            End Try
            If close Then CommitChanges()
            Return saved
        End If
    End Function

    ''' <summary>
    ''' With a cue sheet, the sheet is saved and each selected track is copied into the cue entry at
    ''' its track number minus one. Example: track 3 maps to index 2; track 0 gives -1 and is
    ''' skipped, as are indices past the end and entries that already are the same object. Without a
    ''' cue sheet, the cached one is cleared.
    ''' </summary>
    Private Sub UpdateCueSheet(ByVal trackFile As MediaFile)
        If trackFile.HasTagValue(TagCode.FileCueSheet) Then
            CueSheetCache.SaveCueSheet(trackFile, Nothing)
            Dim index As Integer
            Dim cueTracks As List(Of MediaFile) = CueSheetCache.GetCueTrackList(trackFile)
            For Each track As MediaFile In _selectedTracks
                index = track.GetTrackNumber() - 1
                If index >= 0 AndAlso index < cueTracks.Count AndAlso cueTracks(index) IsNot track Then
                    cueTracks(index).CopyFrom(track)
                End If
            Next
        Else
            CueSheetCache.ClearCueSheet(trackFile)
        End If
    End Sub

    ''' <summary>
    ''' The previous value comes from the library's track at the same path, and only "L" carries
    ''' over. In single mode, a ticked box maps option 0 to "B" and option 1 to the skip flag; in
    ''' multi mode, option 1 gives "B" and option 2 gives the skip flag. A change removes the path
    ''' from the now-playing queue by indices for "B" and by order otherwise.
    ''' </summary>
    Private Sub ApplyRatingLoveBan(ByVal trackFile As MediaFile)
        Dim previous As String = TrackLibrary.GetTrack(trackFile.Path).GetTagValue(TagCode.RatingLoveBan)
        ' Any value other than "L" resets to "", so a previous "B" is cleared unless the selector
        ' sets it again.
        Dim loveBan As String = If(previous = "L", "L", "")
        If Not _multipleFiles Then
            If Not _loveBanCheck.Checked Then
                trackFile.SetTagValue(TagCode.SkipWhenShuffling, "")
            Else
                If _loveBanSelector.SelectedOption = 0 Then
                    loveBan = "B"
                End If
                trackFile.SetTagValue(TagCode.SkipWhenShuffling, If(_loveBanSelector.SelectedOption = 1, "1", ""))
            End If
        Else
            If _loveBanSelector.SelectedOption = 1 Then
                loveBan = "B"
            End If
            trackFile.SetTagValue(TagCode.SkipWhenShuffling, If(_loveBanSelector.SelectedOption = 2, "1", ""))
        End If
        trackFile.SetTagValue(TagCode.RatingLoveBan, loveBan)
        If loveBan <> previous Then
            If loveBan = "B" Then
                NowPlayingQueue.RemoveIndices(New FilePath2() {trackFile.Path})
            Else
                NowPlayingQueue.RemoveOrdered(New FilePath2() {trackFile.Path})
            End If
            If PluginSettings.LastFmSettings.SyncLovedTracks Then
                ' Submitted unless the new value is "B" with no previous "L"; it also needs artist
                ' and title, and a failure only shows a message, so the save continues.
                If loveBan <> "B" OrElse previous = "L" Then
                    If trackFile.HasTagValue(TagCode.Artist) AndAlso trackFile.HasTagValue(TagCode.Title) Then
                        Try
                            ArtSearchService.LastFm.SubmitLoveStatus(trackFile)
                        Catch
                            MessageDialog.ShowError(Localiser.GetText("Tag.msg.Utslastfm", "Unable to save love/ban status to last.fm"))
                        End Try
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' In SameTab mode, a control is wired only when _wiredControls.Add returns True, which
    ''' prevents repeated wiring on later calls; in other modes every call wires the controls again.
    ''' </summary>
    Private Sub WireControls(ByVal controls As Control.ControlCollection)
        For Each ctrl As Control In controls
            If currentTagProcessing <> PanelPlacement.SameTab OrElse _wiredControls.Add(ctrl) Then
                If TypeOf ctrl Is CheckBoxControl2 Then
                    If TypeOf ctrl.Tag Is TagCode Then
                        AddHandler ctrl.Click, AddressOf ClearTagOnClick
                        Dim tooltipField As TooltipControl = CType(ctrl, TooltipControl)
                        ' A checkbox with a TagCode tag gets a 500 hover delay and a click handler
                        ' that lists the differing values.
                        tooltipField._hoverDelay = CType(500, Duration)
                        tooltipField.AddClickHandler(New MouseEventHandler(AddressOf ShowValuesTooltip))
                    End If
                ElseIf TypeOf ctrl Is TextBoxControl OrElse TypeOf ctrl Is ComboBoxControl Then
                    AddHandler ctrl.Enter, AddressOf TrackFocusedControl
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Acts only when the box reads as checked. It clears the first text or combo field with the
    ''' same TagCode, and only when that field IsHot. It returns at the first match whether or not
    ''' anything was cleared.
    ''' </summary>
    Private Sub ClearTagOnClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim checkBox As CheckBoxControl2 = CType(sender, CheckBoxControl2)
        If checkBox.Checked Then
            Dim code As TagCode = CType(checkBox.Tag, TagCode)
            Dim gatheredControls As New List(Of Control)
            If currentTagProcessing = PanelPlacement.SameTab Then
                gatheredControls.AddRange(GetControlsArray())
            Else
                ' Outside SameTab, the main, details and sorting pages are searched.
                For Each page As FocusTabPage In New FocusTabPage() {_mainPage, _detailsPage, _sortingPage}
                    gatheredControls.AddRange(page.GetControlArray())
                Next
            End If
            For Each ctrl As Control In gatheredControls
                If TypeOf ctrl Is TextBoxControl OrElse TypeOf ctrl Is ComboBoxControl Then
                    If TypeOf ctrl.Tag Is TagCode AndAlso CType(ctrl.Tag, TagCode) = code Then
                        Dim field As TooltipControl = CType(ctrl, TooltipControl)
                        If field.IsHot Then
                            field.Text = ""
                            UpdateFieldValue(code, "")
                        End If
                        Return
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub TrackFocusedControl(ByVal sender As Object, ByVal e As EventArgs)
        ' Remembers the last text or combo field that received focus, for ClickFocusedControl.
        _primaryControl = CType(sender, Control)
    End Sub

    Public Sub ClickFocusedControl()
        ' Does nothing when no field has been focused yet, or when the stored control is not a
        ' TooltipControl.
        Dim field As TooltipControl = TryCast(_primaryControl, TooltipControl)
        If field IsNot Nothing Then
            field.FocusControl()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The selector icon is drawn only in full-size SameTab layout while the anchor is
        ' attached, at the anchor's right edge and one pixel below its computed top.
        If currentTagProcessing = PanelPlacement.SameTab AndAlso Not _isCompact AndAlso _selectorAnchor.Parent IsNot Nothing Then
            e.Graphics.DrawImage(IconResources.SelectorIcon, New Point(_selectorAnchor.RightEdge, _selectorAnchor.GetImageTop(IconResources.SelectorIcon.Height) + 1))
        End If
        If _scrollPanel.Parent IsNot Nothing Then
            ' The focused border is drawn one pixel outside the scroll host's content bounds.
            BarImageRenderer.SkinColors.Panel.Border.Focused.Draw(e.Graphics, Rectangle.Inflate(CType(_scrollPanel, ScrollHost).ContentBounds, 1, 1))
        End If
    End Sub

    ''' <summary>
    ''' Shows a tooltip only when the selected tracks hold more than one distinct value, compared
    ''' ignoring case. Values are sorted and listed at most six per tooltip; the seventh line
    ''' becomes "...". Empty values use the localised empty text, and longer values are cut to 128
    ''' characters.
    ''' </summary>
    Private Sub ShowValuesTooltip(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim tooltipText As String
        Dim i As Integer
        Dim values As HashSet(Of String)
        If _selectedTracks IsNot Nothing Then
            Dim sortedValues As String()
            Dim value As String
            Dim field As TooltipControl = CType(sender, TooltipControl)
            Dim code As TagCode = CType(field.Tag, TagCode)
            values = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each track As MediaFile In _selectedTracks
                values.Add(track.GetTagValue(code))
            Next
            If values.Count > 1 Then
                sortedValues = New String(values.Count - 1) {}
                values.CopyTo(sortedValues)
                Array.Sort(sortedValues, StringComparer.OrdinalIgnoreCase)
                tooltipText = ""
                For i = 0 To sortedValues.Length - 1
                    If i > 0 Then
                        tooltipText &= Environment.NewLine
                        ' Reached on the seventh value: the newline is already added, so "..."
                        ' takes the line and the loop stops.
                        If i = 6 Then
                            tooltipText &= "..."
                            Exit For
                        End If
                    End If
                    value = sortedValues(i)
                    tooltipText &= If(value.Length = 0, Localiser.EmptyValueText, If(value.Length <= 128, value, value.Substring(0, 128)))
                Next
                field.ShowTooltip(tooltipText, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Without a prompt, only an open inspector is closed. With a prompt, unsaved changes are
    ''' offered Yes (save with the busy display, then commit), No (discard and commit) or Cancel
    ''' (stop). After a save or a discard, the existing inspector is shown or a new one is built for
    ''' the current selection.
    ''' </summary>
    Public Sub RequestClose(ByVal prompt As Boolean)
        If Not prompt Then
            If _changeNotifier IsNot Nothing Then
                _changeNotifier.Close()
                Return
            End If
        Else
            Dim isSaved As Boolean = True

            If HasChanges() Then
                Select Case MessageDialog.ShowMessageBox(GetDisplayTitle(), MessageBoxIcon.Question, Localiser.GetText("Tag.msg.Oomvhba-dy", "One or more values have been amended - do you want to save the changes?"), MessageBoxButtons.YesNoCancel, DialogResult.Yes)
                    Case DialogResult.Yes
                        Me.Update()
                        CloseChildPanels()
                        ' isSaved takes SaveTags' result, so a failed save skips opening the
                        ' inspector, although CommitChanges still runs.
                        isSaved = SaveTags(True, False)
                        CommitChanges()
                    Case DialogResult.No
                        SetDirty(False)
                        CommitChanges()
                    Case Else
                        isSaved = False
                End Select
            End If

            If isSaved Then
                Try
                    If _changeNotifier IsNot Nothing Then
                        _changeNotifier.ShowForm()
                    ElseIf currentlyTaggingFile IsNot Nothing Then
                        _changeNotifier = New InspectorForm()
                        ' One track, or the album file, is added directly; if AddTracks refuses
                        ' the selection, the new form is disposed and nothing is shown.
                        If _selectedTracks.Count = 1 OrElse _isAlbumFile Then
                            _changeNotifier.AddTrack(currentlyTaggingFile)
                        ElseIf Not _changeNotifier.AddTracks(_selectedTracks) Then
                            _changeNotifier.Dispose()
                            _changeNotifier = Nothing
                            Exit Sub
                        End If
                        AddHandler _changeNotifier.FormClosed,
                            Sub(closedSender As Object, closedArgs As FormClosedEventArgs)
                                ' Results are applied only on OK while the panel is active. An
                                ' album file first syncs and saves its cue data; then the tracks
                                ' are refreshed, reloaded into the panel and merged into the
                                ' vocabulary. The reference is cleared in every case, so the next
                                ' call builds a new form.
                                If _changeNotifier.Result = DialogOutcome.OK AndAlso IsActive() Then
                                    If _isAlbumFile Then
                                        UpdateCueSheet(currentlyTaggingFile)
                                        TrackLibrary.SaveMetadata(currentlyTaggingFile)
                                        If Not currentlyTaggingFile.HasTagValue(TagCode.FileCueSheet) Then
                                            CueSheetCache.RemoveCachedCue(currentlyTaggingFile)
                                        Else
                                            Dim cue As CueSheet = CueSheetCache.GetOrLoadCue(currentlyTaggingFile)
                                            If cue IsNot Nothing Then
                                                cue.ApplyToMediaItems(currentlyTaggingFile)
                                            End If
                                        End If
                                    End If
                                    Program.UpdateTracks(_selectedTracks, TagCode.None, False)
                                    ShowFiles(_selectedTracks, False, True)
                                    TagVocabulary.MergeTrackValues(currentlyTaggingFile)
                                End If
                                _changeNotifier = Nothing
                            End Sub
                        _changeNotifier.ShowForm(Me)
                    End If
                Catch
                End Try
            End If
        End If
    End Sub

    Public Sub ShowContextMenu()
        ' The selection is copied before any save, so the organiser receives the tracks as they
        ' were when the menu opened.
        Dim tracks2 As New List(Of MediaFile)(_selectedTracks)
        Dim organiser As New OrganiserForm(New Point(Integer.MinValue, Integer.MinValue), MenuStyle.Popup)

        Try
            If HasChanges() Then
                ' Unsaved edits are saved without the minimum busy delay. If the save fails, the
                ' Return exits early; Finally still disposes the organiser, but ShowFiles is
                ' skipped.
                If Not SaveTags(False, False) Then Return
                CommitChanges()
            End If
            organiser.LoadTracks(tracks2, False)
            organiser.ShowModal(Me)
        Finally
            CType(organiser, IDisposable).Dispose()
        End Try
        ' Runs only after the organiser closes, so the panel reloads the tracks with any changes
        ' the organiser made.
        ShowFiles(_selectedTracks, True, False)
    End Sub

End Class
