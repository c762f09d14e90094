' Edits to individual tags are routed into the in-memory working file here, and the Properties
' (summary) tab is built, filled and validated. Editable summary fields call UpdateField from
' their Leave handlers, but only for user-originated changes. UpdateField marks the panel dirty,
' records the tag key and dispatches on that key to refresh the matching label/field pair or write
' the file directly, then raises TagChanged. Summary controls are created by InitialiseSummaryTab
' and held in an array until ActivateSummaryTab attaches them once. LoadSummaryTab and
' LoadSummaryTabInfo fill them from workingFile, and ResetSummaryTab clears them along with the
' cached bit depth. The file location can change either through urlField_Validating or through the
' folder browser, and both keep workingFile.Url in step with the text box.
Imports System.ComponentModel
Imports MusicBee.Audio
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Media.File.Tagging

Partial Friend NotInheritable Class TagEditorPanel
    Inherits DesignerPanel

    ''' <summary>
    ''' Does nothing when no file is loaded. Otherwise IsDirty is set and the key is added to
    ''' fieldsChanged before the dispatch, so both happen even when the branch below rejects the
    ''' value (for example an unparsable play count). TagChanged is raised once at the end for every
    ''' key, including keys with no case.
    ''' </summary>
    Private Sub UpdateField(key As TagCode, value As String)
        If workingFile IsNot Nothing Then
            ' Only trailing whitespace is dropped, so "Rock  " becomes "Rock" while leading spaces
            ' survive into every branch below.
            value = value.TrimEnd()
            IsDirty = True
            fieldsChanged.Add(key)

            ' Focus is read once, before any delegate call, so every label/field pair updated for
            ' this key receives the same focused control.
            Dim focusedControl As Control = Win32.GetFocusedControl()
            ' The lambda closes over focusedControl, value and key, so each case only names its
            ' label/field pair. Title, Artist, AlbumArtistTagged, Album and Composer each update a
            ' second "Original" pair with the same value.
            Dim updateFieldDelegate As New UpdateFieldDelegate(Sub(label As Control, field As Win32Control)
                                                                   Delegate_UpdateField(label, field, focusedControl,
                                                                                        value, key)
                                                               End Sub)

            Select Case key
                Case TagCode.Title
                    updateFieldDelegate(titleLabel, titleField)
                    updateFieldDelegate(titleOriginalLabel, titleOriginalField)
                Case TagCode.SortTitle
                    updateFieldDelegate(titleSortAsLabel, titleSortAsField)
                Case TagCode.Work
                    updateFieldDelegate(workLabel, workField)
                Case TagCode.MovementNo
                    updateFieldDelegate(movementNoLabel, movementNoField)
                Case TagCode.MovementCount
                    updateFieldDelegate(movementCountLabel, movementCountField)
                Case TagCode.MovementName
                    updateFieldDelegate(movementNameLabel, movementNameField)
                Case TagCode.Artist
                    updateFieldDelegate(artistLabel, artistField)
                    updateFieldDelegate(artistOriginalLabel, artistOriginalField)
                Case TagCode.SortArtist
                    updateFieldDelegate(artistSortAsLabel, artistSortAsField)
                Case TagCode.AlbumArtistTagged
                    updateFieldDelegate(albumArtistLabel, albumArtistField)
                    updateFieldDelegate(albumArtistOriginalLabel, albumArtistOriginalField)
                Case TagCode.SortAlbumArtist
                    updateFieldDelegate(albumArtistSortAsLabel, albumArtistSortAsField)
                Case TagCode.Album
                    ' Any earlier album error is cleared before the pairs are refreshed.
                    errorProvider.SetError(albumField, "")
                    updateFieldDelegate(albumLabel, albumField)
                    updateFieldDelegate(albumOriginalLabel, albumOriginalField)
                Case TagCode.SortAlbum
                    updateFieldDelegate(albumSortAsLabel, albumSortAsField)
                Case TagCode.VideoSeason
                    updateFieldDelegate(seasonLabel, seasonField)
                Case TagCode.VideoEpisode
                    updateFieldDelegate(episodeLabel, episodeField)
                ' Year rules: empty clears the error; fewer than four characters is an error
                ' ("99"); exactly four must parse as an Integer ("1999" passes, "19x9" fails);
                ' anything longer must parse as a Date ("1999-05-01"). The error icon is only
                ' advisory, because the pair is updated below whatever the outcome.
                Case TagCode.Year
                    Dim numValue As Integer
                    Dim datevalue As Date
                    If value.Length = 0 Then
                        errorProvider.SetError(yearField, "")
                    ElseIf value.Length < 4 Then
                        errorProvider.SetError(yearField, Localisation.GetTranslation("Tag.help.Tvinv-fao", "The value is not valid - format as 'yyyy' or a valid date"))
                    ElseIf value.Length = 4 Then
                        If Integer.TryParse(value, numValue) Then
                            errorProvider.SetError(yearField, "")
                        Else
                            errorProvider.SetError(yearField, Localisation.GetTranslation("Tag.help.Tvinv-fao", "The value is not valid - format as 'yyyy' or a valid date"))
                        End If
                    ElseIf Date.TryParse(value, datevalue) Then
                        errorProvider.SetError(yearField, "")
                    Else
                        errorProvider.SetError(yearField, Localisation.GetTranslation("Tag.help.Tvinv-fao", "The value is not valid - format as 'yyyy' or a valid date"))
                    End If
                    ' Runs after validation in every case, so an invalid year still reaches the
                    ' field.
                    updateFieldDelegate(yearLabel, yearField)
                Case TagCode.TrackNo
                    updateFieldDelegate(trackNoLabel, trackNoField)
                Case TagCode.TrackCount
                    updateFieldDelegate(trackCountLabel, trackCountField)
                Case TagCode.DiscNo
                    updateFieldDelegate(discNoLabel, discNoField)
                Case TagCode.DiscCount
                    updateFieldDelegate(discCountLabel, discCountField)
                Case TagCode.Publisher
                    updateFieldDelegate(publisherLabel, publisherField)
                Case TagCode.Genre
                    updateFieldDelegate(genreLabel, genreField)
                    ' The split reads genreField.Text after the delegate call rather than value.
                    ' With two or more parts, Genre gets the first and GenreSplits gets all parts
                    ' joined by ChrW(0). For example, parts {"Rock","Pop"} give Genre "Rock". With
                    ' zero or one part, Genre takes the whole text and GenreSplits is emptied.
                    Dim genres As String() = StringHelper.GetSplitValues(genreField.Text)
                    If genres.Length <= 1 Then
                        workingFile(TagCode.Genre) = genreField.Text
                        workingFile(TagCode.GenreSplits) = ""
                    Else
                        workingFile(TagCode.Genre) = genres(0)
                        workingFile(TagCode.GenreSplits) = StringHelper.GetCombinedValue(genres, ChrW(0))
                    End If

                    errorProvider.SetError(genreField, "")
                Case TagCode.Grouping
                    updateFieldDelegate(groupingLabel, groupingField)
                Case TagCode.Comment
                    updateFieldDelegate(commentLabel, commentField)

                Case TagCode.Composer
                    updateFieldDelegate(composerLabel, composerField)
                    updateFieldDelegate(composerOriginalLabel, composerOriginalField)
                    ' Editing the composer text discards any separate ComposerPeople tag. The
                    ' selector is flagged modified only when such a tag was actually present.
                    If workingFile.TagHasValue(TagCode.ComposerPeople) Then
                        workingFile.RemoveTag(TagCode.ComposerPeople)
                        composerField.Selector.State = ControlElementState.Modified
                    End If

                Case TagCode.SortComposer
                    updateFieldDelegate(composerSortAsLabel, composerSortAsField)
                Case TagCode.Conductor
                    updateFieldDelegate(conductorLabel, conductorField)

                Case TagCode.OriginalArtist
                    updateFieldDelegate(originalArtistLabel, originalArtistField)
                Case TagCode.OriginalAlbum
                    updateFieldDelegate(originalAlbumLabel, originalAlbumField)
                Case TagCode.OriginalYear
                    updateFieldDelegate(originalYearLabel, originalYearField)

                Case TagCode.Quality
                    updateFieldDelegate(qualityLabel, qualityField)
                Case TagCode.Tempo
                    updateFieldDelegate(tempoLabel, tempoField)
                Case TagCode.BeatsPerMin
                    updateFieldDelegate(beatsPerMinLabel, beatsPerMinField)
                Case TagCode.Mood
                    updateFieldDelegate(moodLabel, moodField)
                Case TagCode.Occasion
                    updateFieldDelegate(occasionLabel, occasionField)
                Case TagCode.Keywords
                    updateFieldDelegate(tagListLabel, tagListField)
                Case TagCode.Language
                    updateFieldDelegate(languageLabel, languageField)

                ' The three ranges are mapped to one index into customLabels/customFields by
                ' CustomTags.GetTagIndex.
                Case TagCode.Custom1 To TagCode.Custom5, TagCode.Custom6 To TagCode.Custom9, TagCode.Custom10 To TagCode.Custom16
                    Dim index As Integer = CustomTags.GetTagIndex(key)

                    updateFieldDelegate(customLabels(index), customFields(index))
                    ' For the compilation-flag slot, the checkbox is first set to checked. A
                    ' single file then shows checked only when the text is exactly "1". Multi-file
                    ' selection instead picks option 0 for "1" and option 1 for anything else,
                    ' leaving the checkbox checked.
                    If index = CustomTags.CompilationFlagIndex Then
                        compilationCheck.Checked = True
                        If Not isMultiFile Then
                            compilationCheck.Checked = (customFields(index).Text = "1")
                        Else
                            compilationOptions.SelectedIndex = If(customFields(index).Text = "1", 0, 1)
                        End If
                    End If

                Case TagCode.Lyricist
                    updateFieldDelegate(lyricistLabel, lyricistField)
                ' Lyrics bypass the label/field delegate: the text is shown as given and written
                ' to the working file under the same key, whether plain or synchronised.
                Case TagCode.Lyrics, TagCode.SynchronisedLyrics
                    lyricsField.State = ControlElementState.Modified
                    lyricsField.Text = value
                    workingFile(key) = value
                Case TagCode.EqualiserName
                    equaliserNameField.State = ControlElementState.Modified
                    ' The label is checked as well as the field being flagged modified, whatever
                    ' the new name is.
                    equaliserNameLabel.Checked = True
                    workingFile(TagCode.EqualiserName) = value
                Case TagCode.PlaybackStartTime
                    playbackStartTimeField.State = ControlElementState.Modified
                    Dim startPos As TimePoint
                    ' Accepted only when the text parses and lies from zero up to, but not
                    ' including, the file duration in milliseconds. The tag stores whole
                    ' milliseconds as a string, and the box is rewritten in the fractional display
                    ' format.
                    If TimePoint.TryParse(value, startPos) AndAlso
                       (startPos >= 0) AndAlso (startPos < workingFile.Duration.MilliSeconds) Then
                        playbackStartTimeField.Text = startPos.ToString(TimeFormatFlags.ShowFraction)
                        workingFile(TagCode.PlaybackStartTime) = startPos.MilliSeconds.ToString
                    Else
                        ' A rejected or empty start time resets the display to "0:00" and clears
                        ' the tag rather than keeping the old value.
                        playbackStartTimeField.Text = "0:00"
                        workingFile(TagCode.PlaybackStartTime) = ""
                    End If
                Case TagCode.PlaybackEndTime
                    playbackEndTimeField.State = ControlElementState.Modified
                    Dim endPos As TimePoint
                    If TimePoint.TryParse(value, endPos) AndAlso
                       (endPos >= 0) AndAlso (endPos < workingFile.Duration.MilliSeconds) Then
                        playbackEndTimeField.Text = endPos.ToString(TimeFormatFlags.ShowFraction)
                        workingFile(TagCode.PlaybackEndTime) = endPos.MilliSeconds.ToString
                    Else
                        ' A rejected end time falls back to showing the full duration while the
                        ' tag itself is emptied.
                        playbackEndTimeField.Text = workingFile.Duration.ToString(TimeFormatFlags.ShowFraction)
                        workingFile(TagCode.PlaybackEndTime) = ""
                    End If

                Case TagCode.Encoder
                    updateFieldDelegate(encoderLabel, encoderField)
                Case TagCode.FileDateAdded
                    fileDateAdded.State = ControlElementState.Modified
                    ' Empty text clears the date. Parsable text is stored converted to UTC, and
                    ' LoadSummaryTab converts it back to local time for display. Unparsable text
                    ' leaves the previous date untouched even though the field is already flagged
                    ' modified.
                    If value.Length = 0 Then
                        workingFile.DateAdded = Nothing
                    Else
                        Dim dateAdded As DateTime
                        If DateTime.TryParse(value, dateAdded) Then
                            workingFile.DateAdded = dateAdded.ToUniversalTime
                        End If
                    End If
                Case TagCode.FilePlayCount
                    playCount.State = ControlElementState.Modified
                    Dim parsedCount As UShort
                    ' UShort limits counts to 0–65535, so "70000" or "-1" fails to parse and the
                    ' previous count stays.
                    If UShort.TryParse(value, parsedCount) Then
                        workingFile.PlayCount = parsedCount
                    End If
                Case TagCode.FileSkipCount
                    skippedCount.State = ControlElementState.Modified
                    Dim parsedCount As UShort
                    If UShort.TryParse(value, parsedCount) Then
                        workingFile.SkipCount = parsedCount
                    End If
                Case TagCode.Origin
                    updateFieldDelegate(originWebsiteLabel, originWebsiteField)
            End Select

            RaiseEvent TagChanged(Me, EventArgs.Empty)
        End If
    End Sub


#Region "Summary tab"
    ''' <summary>
    ''' Sets captions, tab order and read-only state, and builds summaryTabControls. The controls
    ''' are not yet placed on the tab; ActivateSummaryTab does that later.
    ''' </summary>
    Private Sub InitialiseSummaryTab()
        ' The tab height follows the panel height less one default font height and 12 pixels.
        summaryTab.Bounds = New Drawing.Rectangle(4, 23, 562, Height - Display.DefaultFontHeight - 12)
        summaryTab.TabIndex = 1
        summaryTab.Text = Localisation.GetTranslation("Tag.ctl.Properties", "Properties")

        fileTypeLabel.Text = Localisation.GetTranslation("Tag.ctl.type:", "type:")
        fileType.Enabled = False
        fileTagVersion.Enabled = False
        fileSizeLabel.Text = Localisation.GetTranslation("Tag.ctl.size:", "size:")
        fileSize.Enabled = False
        fileDurationLabel.Text = Localisation.GetTranslation("Tag.ctl.duration:", "duration:")
        fileDuration.Enabled = False
        fileDateAddedLabel.Text = Localisation.GetTranslation("Tag.ctl.daadded", "date added:")
        fileDateAdded.TabIndex = 2
        fileDateModifiedLabel.Text = Localisation.GetTranslation("Tag.ctl.damo", "date modified:")
        fileDateModified.Enabled = False
        lastPlayedLabel.Text = Localisation.GetTranslation("Tag.ctl.lapl", "last played:")
        lastPlayed.Enabled = False
        playCountLabel.Text = Localisation.GetTranslation("Tag.ctl.plco", "play count:")
        ' Integer edit masks on the two counters restrict typing, and UpdateField still rejects
        ' values outside the UShort range.
        playCount.EditMask = StandardEditMask.Integer
        playCount.TabIndex = 3
        skippedCountLabel.Text = Localisation.GetTranslation("Tag.ctl.skco", "skipped count:")
        skippedCount.EditMask = StandardEditMask.Integer
        skippedCount.TabIndex = 4
        encoderLabel.Tag = TagCode.Encoder
        encoderLabel.Text = Localisation.GetTranslation("Tag.ctl.enwi", "encoded with:")
        encoderField.TabIndex = 1
        fileChannelsLabel.Text = Localisation.GetTranslation("Tag.ctl.channels:", "channels:")
        fileChannels.Enabled = False
        fileBitrateLabel.Text = Localisation.GetTranslation("Tag.ctl.bitrate:", "bitrate:")
        fileBitrate.Enabled = False
        fileSampleRateLabel.Text = Localisation.GetTranslation("Tag.ctl.sara", "sample rate:")
        fileSampleRate.Enabled = False
        fileLevelingCalculatedLabel.Text = Localisation.GetTranslation("Tag.ctl.vole", "volume leveling:") & "     "
        fileLevelingCalculated.Enabled = False

        originWebsiteField.TabIndex = 10
        originWebsiteLabel.Tag = TagCode.Origin
        originWebsiteLabel.Text = Localisation.GetTranslation("Tag.ctl.orwe", "origin:")
        urlLabel.Tag = TagCode.FileUrl
        urlLabel.Text = Localisation.GetTranslation("Tag.ctl.location:", "location:")
        urlField.Padding = New Padding(Display.DpiScaledPx(2), Display.DpiScaledPx(2),
                                       Display.DpiScaledPx(22), Display.DpiScaledPx(2))
        urlField.TabIndex = 11
        ' The selector button on the location box opens the folder browser in
        ' changeFolderButton_Click.
        urlField.EnableSelectorButton(AddressOf changeFolderButton_Click)

        ' The theme colour is applied to the separator only when one is set; otherwise the
        ' separator keeps its default colour.
        If Not Settings.CurrentTheme.Colors.TagEditorFaintLine.IsEmpty Then _
           seperatorLine.Colors.Default.BackColor = Settings.CurrentTheme.Colors.TagEditorFaintLine
        ' This array is the only reference to these controls until activation. Controls on the tab
        ' but not listed here are not attached or disposed by this code.
        summaryTabControls = New Win32Control() {encoderField, encoderLabel, originWebsiteField, originWebsiteLabel,
                                                     skippedCount,
                                                     skippedCountLabel,
                                                     fileLevelingCalculated, fileLevelingCalculatedLabel, urlField,
                                                     urlLabel, playCount, playCountLabel, lastPlayed,
                                                     lastPlayedLabel,
                                                     fileType, fileTypeLabel,
                                                     fileSize, fileSizeLabel, fileDateAdded, fileDateAddedLabel,
                                                     fileDateModified,
                                                     fileDateModifiedLabel, fileChannels,
                                                     fileChannelsLabel, fileBitrate, fileBitrateLabel,
                                                     fileSampleRate, fileSampleRateLabel, seperatorLine,
                                                     fileDuration,
                                                     fileDurationLabel, fileTagVersion, fileTagVersionLabel}

        ' Editable fields commit on Leave through UpdateField, whose key decides how the text is
        ' parsed.
        AddHandler encoderField.Leave, AddressOf encoderField_Leave
        AddHandler fileDateAdded.Leave, AddressOf fileDateAdded_Leave
        AddHandler playCount.Leave, AddressOf playCount_Leave
        AddHandler skippedCount.Leave, AddressOf skippedCount_Leave
        AddHandler originWebsiteField.Leave, AddressOf originWebsiteField_Leave
        ' The location uses Validating rather than Leave so a bad path can cancel the focus change
        ' and show an error.
        AddHandler urlField.Validating, AddressOf urlField_Validating
        errorProvider.SetIconAlignment(urlField, ErrorIconAlignment.TopLeft)
    End Sub

    ''' <summary>
    ''' Attaches the controls on first use only. Clearing the array makes later calls do nothing, so
    ''' Initialise and AddFieldHandler run once for the tab.
    ''' </summary>
    Private Sub ActivateSummaryTab()
        If summaryTabControls IsNot Nothing Then
            summaryTab.Controls.AddRange(summaryTabControls)
            summaryTabControls = Nothing
            Win32Control.Initialise(summaryTab)
            AddFieldHandler(summaryTab)
        End If
    End Sub

    ''' <summary>
    ''' Disposes the controls only if the tab was never activated. After activation the array is
    ''' Nothing and nothing is disposed here.
    ''' </summary>
    Private Sub DisposeSummaryTab()
        If summaryTabControls IsNot Nothing Then
            For Each ctrl As Win32Control In summaryTabControls
                ctrl.Dispose()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Clearing bitsPerSample forces LoadSummaryTabInfo to probe the next file again. The
    ''' date-added box is not cleared here; LoadSummaryTab overwrites it.
    ''' </summary>
    Private Sub ResetSummaryTab()
        errorProvider.SetError(urlField, "")
        bitsPerSample = 0
        fileType.Text = ""
        fileSize.Text = ""
        fileTagVersion.Text = ""
        fileDuration.Text = ""
        fileDateModified.Text = ""
        lastPlayed.Text = ""
        playCount.Text = ""
        skippedCount.Text = ""
        urlField.Text = ""
        originWebsiteField.Text = ""
        fileBitrate.Text = ""
        fileChannels.Text = ""
        fileSampleRate.Text = ""
        encoderField.Text = ""
        fileLevelingCalculated.Text = ""
        SetSummaryTabEnabled(isEnabled)
    End Sub

    ''' <summary>
    ''' Streams and web items that cannot be played get placeholder texts instead of file
    ''' properties. The duration, date added, counters, origin and location set after the If are
    ''' filled for every file. The closing block then decides whether the location may be edited.
    ''' </summary>
    Private Sub LoadSummaryTab()
        fileType.Text = workingFile(TagCode.FileKind)
        If workingFile.IsContinuousStream OrElse (workingFile.Url.Scheme = UrlScheme.Web AndAlso Not workingFile.IsPlayable) Then
            fileTagVersion.Text = Localisation.NaValue
            fileSize.Text = Localisation.UnknownValue
            fileDateModified.Text = Localisation.NaValue
            lastPlayed.Text = Localisation.NaValue
            encoderField.Text = Localisation.UnknownValue
            fileBitrate.Text = Localisation.UnknownValue
            fileChannels.Text = Localisation.UnknownValue
            fileSampleRate.Text = Localisation.UnknownValue
            fileLevelingCalculated.Text = Localisation.UnknownValue
        Else
            If Not File.IsVideoFile(workingFile, True) Then
                fileTagVersion.Text = workingFile(TagCode.FileTagVersion)
                ' When docked in the content pane, the tag version is appended to the type, so
                ' type "X" with version "Y" shows "X/ Y". LoadSummaryTabInfo may later replace
                ' this text with the kind and bit depth.
                If dock = WindowDock.ContentPane AndAlso fileTagVersion.Text <> Localisation.NaValue Then _
                   fileType.Text &= "/ " & fileTagVersion.Text
            Else
                fileTagVersion.Text = ""
            End If
            ' The bit-depth probe runs only while the summary tab is the selected tab.
            If mainTabs.SelectedTab Is summaryTab Then LoadSummaryTabInfo()

            fileSize.Text = workingFile(TagCode.FileSize)
            fileDateModified.Text = workingFile(TagCode.FileDateModified)
            lastPlayed.Text = workingFile(TagCode.FileLastPlayed)
            If lastPlayed.Text.Length = 0 Then lastPlayed.Text = Localisation.UnknownValue
            ' The encoding-quality suffix is added unless the setting suppresses it or the quality
            ' is negative. For example, bitrate "245 kbps" with quality 2 shows "245 kbps (V2)".
            fileBitrate.Text = workingFile(TagCode.FileBitrate) & If(Settings.TaggingSettings.MetaData.ReplaceBitRateWithEncodingQuality OrElse
                                                                     workingFile.EncodingQuality < 0, "",
                                                                     " (V" &
                                                                     workingFile.EncodingQuality.ToString() & ")")
            fileChannels.Text = workingFile(TagCode.FileChannels)
            fileSampleRate.Text = workingFile(TagCode.FileSampleRate)
            encoderField.Text = workingFile(TagCode.Encoder)

            ' Replay-gain values are read only when the file exists in storage; otherwise the
            ' leveling text is unknown.
            If Not StorageManager.FileExists(workingFile.Url) Then
                fileLevelingCalculated.Text = Localisation.UnknownValue
            Else
                Dim trackInfo As GainInformation = workingFile.GetReplayGainValues(GainType.Track)
                Dim albumInfo As GainInformation = workingFile.GetReplayGainValues(GainType.Album)
                ' Both values give "track: a; album: b". Only one gives that part alone, without
                ' the separator.
                If trackInfo.IsEmpty AndAlso albumInfo.IsEmpty Then
                    fileLevelingCalculated.Text = Localisation.GetTranslation("tag.msg.Noca", "Not calculated")
                Else
                    If Not trackInfo.IsEmpty Then
                        fileLevelingCalculated.Text = Localisation.GetTranslation("tag.msg.track:", "track:") & " " &
                                                      trackInfo.ToString()
                    End If
                    If Not albumInfo.IsEmpty Then
                        If Not trackInfo.IsEmpty Then _
                           fileLevelingCalculated.Text &= "; "
                        fileLevelingCalculated.Text &= Localisation.GetTranslation("tag.msg.album:", "album:") & " " &
                                                       albumInfo.ToString()
                    End If
                End If
            End If
        End If

        fileDuration.Text = workingFile(TagCode.FileDuration)
        ' An unset date shows as empty text. Otherwise the stored UTC value is shown in local time
        ' using the configured format.
        fileDateAdded.Text = If(workingFile.DateAdded = Nothing, "",
                                workingFile.DateAdded.ToLocalTime.ToString(Settings.EnvironmentSettings.DateTimeFormat))
        playCount.Text = workingFile.PlayCount.ToString
        skippedCount.Text = workingFile.SkipCount.ToString
        originWebsiteField.Text = workingFile(TagCode.Origin)
        urlField.Text = workingFile.Url.ToString
        ' The tooltip is cleared first so an organised-library message from a previous file does
        ' not linger.
        urlField.ToolTipText = Nothing
        ' Location editing is blocked for multi-file selections and for music kept organised by
        ' the library. Otherwise it is allowed only on writeable storage that is not an iPod. The
        ' folder button further requires that the storage is not a portable device.
        If isMultiFile Then
            urlField.ReadOnly = True
            urlField.Selector.Enabled = False
        ElseIf Library.IsInLibrary(MediaCategory.Music, workingFile.Url) AndAlso Library.KeepOrganised Then
            urlField.ReadOnly = True
            urlField.Selector.Enabled = False
            urlField.ToolTipText =
                Localisation.GetTranslation("Tag.help.Tfiiaolail",
                                            "This file is in an organised library and its location cannot be changed here")
        Else
            If sourceFileStorage.IsWriteable AndAlso
               (sourceFileStorage.PortableDeviceType <> PortableDeviceType.Ipod) Then
                urlField.ReadOnly = False
            Else
                urlField.ReadOnly = True
            End If
            urlField.Selector.Enabled = Not urlField.ReadOnly AndAlso
                                        (sourceFileStorage.StorageType <> StorageType.PortableDevice)
        End If
    End Sub

    ''' <summary>
    ''' For video files, an empty tag version becomes N/A. For other files, the format is probed
    ''' only while bitsPerSample is 0. A failed parse leaves it 0, so the next call probes again. A
    ''' result of 16 is cached without changing the text. Any other depth, such as 24, makes the
    ''' type read "kind, 24 bit".
    ''' </summary>
    Private Sub LoadSummaryTabInfo()
        If File.IsVideoFile(workingFile, True) Then
            If fileTagVersion.Text.Length = 0 Then fileTagVersion.Text = Localisation.NaValue
        ElseIf bitsPerSample = 0 AndAlso Not workingFile.Url.IsEmpty AndAlso
               Integer.TryParse(Player.GetFileInformation(workingFile.Url)(TagCode.FileFormat), bitsPerSample) AndAlso
               (bitsPerSample <> 16) Then
            fileType.Text =
                workingFile(TagCode.FileKind) & "," & " " & String.Format(Localisation.GetTranslation("Main.msg.bit", "{0} bit"), bitsPerSample)
        End If
    End Sub

    ''' <summary>
    ''' Only the six editable controls are touched. The read-only ones were disabled permanently in
    ''' InitialiseSummaryTab.
    ''' </summary>
    Private Sub SetSummaryTabEnabled(enabled As Boolean)
        encoderField.ResetState(enabled)
        fileDateAdded.ResetState(enabled)
        playCount.ResetState(enabled)
        skippedCount.ResetState(enabled)
        urlField.ResetState(enabled)
        originWebsiteField.ResetState(enabled)
    End Sub

    Private Sub encoderField_Leave(sender As Object, e As TextChangedEventArgs)
        ' Only changes reported as user-originated are committed, so text filled in by
        ' LoadSummaryTab does not mark the panel dirty. The same rule applies to the four handlers
        ' below.
        If e(TextChangeSource.User) Then UpdateField(TagCode.Encoder, encoderField.Text)
    End Sub

    Private Sub fileDateAdded_Leave(sender As Object, e As TextChangedEventArgs)
        If e(TextChangeSource.User) Then UpdateField(TagCode.FileDateAdded, fileDateAdded.Text)
    End Sub

    Private Sub playCount_Leave(sender As Object, e As TextChangedEventArgs)
        If e(TextChangeSource.User) Then UpdateField(TagCode.FilePlayCount, playCount.Text)
    End Sub

    Private Sub skippedCount_Leave(sender As Object, e As TextChangedEventArgs)
        If e(TextChangeSource.User) Then UpdateField(TagCode.FileSkipCount, skippedCount.Text)
    End Sub

    Private Sub originWebsiteField_Leave(sender As Object, e As TextChangedEventArgs)
        If e(TextChangeSource.User) Then UpdateField(TagCode.Origin, originWebsiteField.Text)
    End Sub

    ''' <summary>
    ''' Skipped for read-only boxes. The checks run in order, and the first failure cancels
    ''' validation, shows its error and restores the text to the last accepted workingFile.Url. The
    ''' original location is accepted first, so renaming back to it succeeds even though that file
    ''' exists. The folder-exists test applies only when the folder part differs from the current
    ''' one.
    ''' </summary>
    Private Sub urlField_Validating(sender As Object, e As CancelEventArgs)
        If workingFile Is Nothing OrElse urlField.ReadOnly Then Exit Sub

        Dim newUrl As New Url(urlField.Text)
        If newUrl = originalFile.Url Then
            ' Reverting to the original location resets the URL and error but does not set
            ' IsDirty.
            workingFile.Url = newUrl
            errorProvider.SetError(urlField, "")
        ElseIf Not newUrl.IsWellFormed Then
            e.Cancel = True
            errorProvider.SetError(urlField,
                                   String.Format(Localisation.GetTranslation("Tag.msg.invp", "'{0}' is not valid path"),
                                                 urlField.Text))
            urlField.Text = workingFile.Url
        ElseIf StorageManager.FileExists(newUrl) Then
            e.Cancel = True
            errorProvider.SetError(urlField,
                                   String.Format(Localisation.GetTranslation("Tag.msg.Fae",
                                                                             "File '{0}' already exists"),
                                                 urlField.Text))
            urlField.Text = workingFile.Url
        ElseIf Not File.IsSupportedMediaFile(newUrl) Then
            e.Cancel = True
            errorProvider.SetError(urlField, Localisation.GetTranslation("Tag.msg.Tfednraraf",
                                                                         "The file extension does not represent a recognised audio format"))
            urlField.Text = workingFile.Url
        ElseIf (newUrl.FolderPath <> workingFile.Url.FolderPath) AndAlso
               Not StorageManager.FolderExists(newUrl.FolderPath) Then
            e.Cancel = True
            errorProvider.SetError(urlField,
                                   String.Format(Localisation.GetTranslation("Tag.msg.Fdne",
                                                                             "Folder '{0}' does not exist"),
                                                 newUrl.FolderPath))
            urlField.Text = workingFile.Url
        ElseIf Not StorageManager.GetStorage(newUrl).IsWriteable Then
            e.Cancel = True
            errorProvider.SetError(urlField,
                                   String.Format(Localisation.GetTranslation("Tag.msg.Dcbwt",
                                                                             "Drive {0} cannot be written to"),
                                                 newUrl.RootFolderPath))
            urlField.Text = workingFile.Url
        ElseIf StorageManager.GetStorage(newUrl).PortableDeviceId <> sourceFileStorage.PortableDeviceId Then
            e.Cancel = True
            errorProvider.SetError(urlField, Localisation.GetTranslation("Tag.msg.Tfcbrtad",
                                                                         "The file cannot be renamed to another device"))
            urlField.Text = workingFile.Url
        Else
            errorProvider.SetError(urlField, "")
            ' Dirty state and the modified flag change only when the text really differs from the
            ' current URL, so re-validating an unchanged box has no effect.
            If workingFile.Url <> urlField.Text Then
                IsDirty = True
                urlField.State = ControlElementState.Modified
                workingFile.Url = New Url(urlField.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the file name and lets only the folder change. The dialog reopens, starting from the
    ''' current folder, after each rejection. A rejection is an existing file at a different
    ''' location or a folder on another portable device. Cancelling leaves everything unchanged.
    ''' </summary>
    Private Sub changeFolderButton_Click(sender As Object, e As EventArgs)
        Dim initialFolderPath As String = workingFile.Url.FolderPath
        Using b As New FolderBrowser()
            Dim newUrl As Url
            Do
                b.SelectedPath = initialFolderPath
                If b.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

                newUrl = FileLocation.BuildUrl(New FolderLocation(b.SelectedPath), workingFile.Url.Filename)
                ' Choosing the current folder gives the same URL, so the existence check is
                ' skipped for it.
                If newUrl <> workingFile.Url AndAlso StorageManager.FileExists(newUrl) Then
                    ConfirmationDialog.ShowError(
                        String.Format(Localisation.GetTranslation("Tag.msg.Fae", "File '{0}' already exists"),
                                      newUrl))
                ElseIf StorageManager.GetStorage(newUrl).PortableDeviceId = sourceFileStorage.PortableDeviceId Then
                    Exit Do
                Else
                    ConfirmationDialog.ShowError(
                        Localisation.GetTranslation("Tag.msg.Tfcbrtad",
                                                    "The file cannot be renamed to another device"))
                End If
            Loop
            ' On acceptance the URL is applied directly, without the writeability or format checks
            ' of urlField_Validating, and the panel is marked dirty even when the folder is
            ' unchanged.
            urlField.Text = newUrl
            workingFile.Url = newUrl
            IsDirty = True
            errorProvider.SetError(urlField, "")
            urlField.State = ControlElementState.Modified
            urlField.Focus()
        End Using
    End Sub

#End Region
End Class
