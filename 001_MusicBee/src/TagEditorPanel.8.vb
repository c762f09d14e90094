' Shows and edits the lyrics and playback-settings tags of one track or of several tracks at once,
' through the lyrics and settings tabs of the tag editor panel. Load methods copy values from
' workingFile into the controls. Event handlers write user changes back, either through
' UpdateField or by assigning workingFile directly, and most of them set IsDirty. The flag
' isMultiFile picks the mode: single-file mode uses plain checkboxes, while multi-file mode shows
' Yes/No lists and uses a checked label or checkbox to mark a value as changed.
' InitialiseSettingsTab keeps the settings controls in settingsTabControls until
' ActivateSettingsTab adds them to the tab. The lyrics search runs on a background thread and
' hands its result back to the UI thread through MusicBeeApplication.Invoke.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D
Imports System.Media
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Thread
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Media.BuiltInFields
Imports MusicBee.Media.Components
Imports MusicBee.Media.Players
Imports MusicBee.Media.TagEditor
Imports MusicBee.Media.TagEditor.TrackSorter
Imports MusicBee.Media.WebServices



Partial Friend NotInheritable Class TagEditorPanel
    Inherits DesignerPanel

#Region "Lyrics Tab"

    '   ************************************************************************************************************
    '   Management
    '   ************************************************************************************************************

    Private Sub LoadLyricsTab()
        ' The body runs only while lyricsPanelLoaded is false and sets it at the end, so later
        ' calls do nothing until that flag is cleared again.
        If Not lyricsPanelLoaded Then
            ' Only the single-file branch sets this URL, and the synchronised/unsynchronised
            ' toggles below depend on it.
            Dim lyricsFileUrl As Url = Url.Empty,
                    unsynchronisedLyrics As String = "",
                    synchronisedLyrics As String = ""

            ' With no working file, the lyricist is cleared, the no-lyrics box is unchecked, and
            ' both lyrics strings stay empty, so the field ends up blank.
            If workingFile Is Nothing Then
                lyricistField.Text = ""
                markNoLyrics.Checked = False
            Else
                lyricistField.Text = workingFile(TagCode.Lyricist)

                ' Nothing acts as a "no file seen yet" marker, separate from "", which means the
                ' files disagree or have no lyrics. For example, "Abc" and "abc" keep "Abc",
                ' because the compare ignores case, while "Abc" and "Xyz" give "".
                If isMultiFile Then
                    unsynchronisedLyrics = Nothing

                    For Each sourceFile As MediaFile In originalFiles
                        ' Any one source file that allows searching clears the flag on the working
                        ' file. The box below therefore ends up checked only if the working file
                        ' already had the flag set and every source file has it set too.
                        If Not sourceFile.IsLyricsSearchDisabled Then _
                                workingFile.IsLyricsSearchDisabled = False

                        ' A file without lyrics counts as "", so one file with lyrics and one
                        ' without gives a mismatch and an empty field.
                        Dim lyricsInfo As LyricsInformation = LyricsManager.GetUnsynchronisedLyrics(sourceFile, Nothing),
                                lyrics As String = If(lyricsInfo Is Nothing, "", lyricsInfo.Text)

                        If unsynchronisedLyrics Is Nothing Then
                            unsynchronisedLyrics = lyrics
                        ElseIf String.Compare(lyrics, unsynchronisedLyrics, StringComparison.OrdinalIgnoreCase) <> 0 Then
                            unsynchronisedLyrics = ""
                            ' The loop keeps going after a mismatch only while the no-lyrics
                            ' flag is still set, because any later file that allows searching
                            ' must still clear it above.
                            If Not workingFile.IsLyricsSearchDisabled Then Exit For
                        End If
                    Next

                    ' With no original files the sentinel would survive, and the Length check
                    ' below needs a string.
                    If unsynchronisedLyrics Is Nothing Then unsynchronisedLyrics = ""
                Else
                    Try
                        ' The Url is set before the load call, so even if LoadLyricsFromFile
                        ' throws, the format check below still uses this file's real Url.
                        lyricsFileUrl = originalFile.Url

                        LoadLyricsFromFile()

                        ' These reads come after LoadLyricsFromFile, so if it throws, both
                        ' strings stay empty. The tab is still marked loaded below.
                        unsynchronisedLyrics = workingFile(TagCode.Lyrics)
                        synchronisedLyrics = workingFile(TagCode.SynchronisedLyrics)
                    Catch ex As Exception
                        ' The error is shown instead of rethrown, so the tab still finishes
                        ' loading with whatever lyrics strings were already set.
                        ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Tag.msg.Utll", "Unable to load lyrics:{0}"), Environment.NewLine & ex.Message))
                    End Try
                End If

                ' The box shows the flag as the multi-file loop left it, or as the single file
                ' holds it.
                markNoLyrics.Checked = workingFile.IsLyricsSearchDisabled
            End If

            ' Every load starts on the unsynchronised view, whatever was chosen last time.
            showUnsynchronisedLyrics.Checked = True
            showSynchronisedLyrics.Checked = False

            ' Only an ID3 tag format shows the two toggles. For any other format both are hidden,
            ' and the field shows only the unsynchronised text.
            If File.GetTagFormatFromUrl(lyricsFileUrl) = FileTagFormats.Id3 Then
                showSynchronisedLyrics.Visible = True
                showUnsynchronisedLyrics.Visible = True

                ' The view switches to synchronised only when there is no unsynchronised text but
                ' there is synchronised text. For example, "" and "x" check the synchronised
                ' toggle and put "x" in the field.
                If unsynchronisedLyrics.Length = 0 AndAlso synchronisedLyrics.Length > 0 Then
                    showUnsynchronisedLyrics.Checked = False
                    showSynchronisedLyrics.Checked = True

                    unsynchronisedLyrics = synchronisedLyrics
                End If
            Else
                showUnsynchronisedLyrics.Visible = False
                showSynchronisedLyrics.Visible = False
            End If

            ' The text is shown after ReplaceLfWithNewLine has processed it, and the toggle
            ' handlers below do the same when they switch views.
            lyricsField.Text = StringHelper.ReplaceLfWithNewLine(unsynchronisedLyrics)

            lyricsPanelLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' This covers only the lyricist field, the lyrics field and the no-lyrics box. The toggles and
    ''' the search button are not changed here.
    ''' </summary>
    Private Sub SetLyricsTabEnabled(ByVal enabled As Boolean)
        lyricistField.ResetState(enabled)
        lyricsField.ResetState(enabled)
        markNoLyrics.ResetState(enabled)
    End Sub

    '   ************************************************************************************************************
    '   Event Handlers
    '   ************************************************************************************************************

    '       Fields
    '       ~~~~~~
    Private Sub lyricistField_Leave(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' Only edits the user made write the tag, so text set by LoadLyricsTab never reaches
        ' UpdateField.
        If e(TextChangeSource.User) _
                Then UpdateField(TagCode.Lyricist, lyricistField.Text)
    End Sub

    Private Sub showUnsynchronisedLyrics_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The text is read from workingFile again instead of cached, so switching back shows what
        ' lyricsField_Leave last wrote.
        lyricsField.Text = StringHelper.ReplaceLfWithNewLine(workingFile(TagCode.Lyrics))
    End Sub

    Private Sub showSynchronisedLyrics_Click(ByVal sender As Object, ByVal e As EventArgs)
        lyricsField.Text = StringHelper.ReplaceLfWithNewLine(workingFile(TagCode.SynchronisedLyrics))
    End Sub

    Private Sub lyricsLabel_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The flag is remembered so that unchecking the no-lyrics box in multi-file mode does not
        ' uncheck a lyrics label the user chose to check.
        lyricsClicked = True
    End Sub

    Private Sub lyricsField_Enter(ByVal sender As Object, ByVal e As EventArgs)
        ' The target tag is captured on entry, so the matching Leave writes to the tag that was
        ' shown when editing began. Multi-file mode always writes the unsynchronised tag.
        setSynchronisedLyrics = showSynchronisedLyrics.Checked AndAlso Not isMultiFile
    End Sub

    Private Sub lyricsField_Leave(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' Changes made by code are skipped, because only the User source writes a tag here.
        If e(TextChangeSource.User) Then
            If Not setSynchronisedLyrics Then
                UpdateField(TagCode.Lyrics, lyricsField.Text)
            Else
                UpdateField(TagCode.SynchronisedLyrics, lyricsField.Text)
                ' Writing synchronised text also sets lyricsFromFileLoaded.
                lyricsFromFileLoaded = True
            End If

            ' Any non-empty lyrics clear the no-lyrics flag. Emptying the field leaves the flag as
            ' it was.
            If lyricsField.Text.Length > 0 Then
                markNoLyrics.Checked = False
                workingFile.IsLyricsSearchDisabled = False
            End If

            ' The label is checked after every user edit, including one that empties the field.
            lyricsLabel.Checked = True
        End If
    End Sub

    Private Sub markNoLyrics_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' IsDirty is set before the check below, so even a click that is rejected marks the panel
        ' dirty.
        IsDirty = True

        ' A single track that already has lyrics can't be marked as having none, so the box is
        ' forced back to unchecked and the flag is left alone.
        If lyricsField.Text.Length > 0 AndAlso Not isMultiFile Then
            markNoLyrics.Checked = False
            Return
        End If

        markNoLyricsClicked = True

        ' In multi-file mode, checking the box clears the lyrics and checks the label so the empty
        ' text is applied. Unchecking it unchecks the label only if the user never clicked the
        ' lyrics label.
        If isMultiFile Then
            If markNoLyrics.Checked Then
                lyricsField.Text = ""
                lyricsLabel.Checked = True
            ElseIf Not lyricsClicked Then
                lyricsLabel.Checked = False
            End If
        End If

        ' The flag is set only after the checks above, so it follows the box's final state.
        workingFile.IsLyricsSearchDisabled = markNoLyrics.Checked
    End Sub

    Private Sub lyricsSearchButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The button stays disabled until the invoked callback below turns it back on, which
        ' happens on both the no-result and the result paths.
        lyricsSearchButton.Cursor = Cursors.WaitCursor
        lyricsSearchButton.Enabled = False

        Dim start As New ThreadStart(
                Sub()
                    Try
                        Dim lyricsResult As LyricsInformation = Nothing

                        ' Any exception from the query is treated the same as no result.
                        Try
                            lyricsResult = LyricsQuery.GetLyrics(workingFile, Nothing)
                        Catch
                        End Try

                        ' Every control change happens inside Invoke, because this code runs on
                        ' the retrieval thread.
                        MusicBeeApplication.Invoke(
                                Sub()
                                    lyricsSearchButton.Cursor = Cursors.Default
                                    lyricsSearchButton.Enabled = True

                                    ' With no result, the label is unchecked only if the field is
                                    ' empty, so existing text stays marked as changed.
                                    If lyricsResult Is Nothing Then
                                        If lyricsField.Text.Length = 0 Then lyricsLabel.Checked = False

                                        Return
                                    End If

                                    If lyricsResult.Text.Length > 0 Then
                                        ' While the user is editing unsynchronised text, the
                                        ' result replaces the selection and the field's own Leave
                                        ' writes it later. Otherwise the text is set and the Leave
                                        ' handler is called directly, with a User source, so the
                                        ' tag is written now.
                                        If lyricsField.Focused AndAlso Not setSynchronisedLyrics Then
                                            lyricsField.SelectAll()
                                            lyricsField.SelectedText = lyricsResult.Text
                                        Else
                                            lyricsField.Text = lyricsResult.Text
                                            lyricsField_Leave(Me, New TextChangedEventArgs(TextChangeSource.User, "", lyricsField.Text))
                                        End If

                                        ' Select focuses the field, and Select(0, 0) then puts the
                                        ' caret at the start of the text.
                                        lyricsField.Select()
                                        lyricsField.Select(0, 0)
                                    End If
                                End Sub)
                    Catch
                    End Try
                End Sub)

        ' The reference is kept in lyricsRetrievalThread, and IsBackground means this thread does
        ' not keep the process alive at exit.
        lyricsRetrievalThread = New Thread(start)
        lyricsRetrievalThread.IsBackground = True
        lyricsRetrievalThread.Start()
    End Sub

#End Region

#Region "Settings Tab"

    '   ************************************************************************************************************
    '   Management
    '   ************************************************************************************************************

    Private Sub InitialiseSettingsTab()
        ' The tab height is the panel height less one default font height and 12 pixels.
        settingsTab.Bounds = New Rectangle(4, 23, 562, Height - Display.DefaultFontHeight - 12)
        settingsTab.TabIndex = 5
        settingsTab.Text = Localisation.GetTranslation("Tag.ctl.Settings", "Settings")

        '           Labels
        '           ~~~~~~
        relativeVolumeAdjustmentLabel.Text = Localisation.GetTranslation("Tag.ctl.voad", "volume adjustment:")

        '           Fields
        '           ~~~~~~
        relativeVolumeAdjustmentField.LargeChange = 200
        ' The -1000..1000 range matches the scaling in LoadSettingsTab and relativeVolumeAdjustmentField_Scroll. Ticks every 200 mark 20%
        ' steps.
        relativeVolumeAdjustmentField.Maximum = 1000
        relativeVolumeAdjustmentField.Minimum = -1000
        ' On the -1000..1000 scale, SmallChange 2 moves by 0.2% and LargeChange 200 by 20%.
        relativeVolumeAdjustmentField.SmallChange = 2
        relativeVolumeAdjustmentField.TabStop = False
        relativeVolumeAdjustmentField.TickFrequency = 200

        ' These fixed labels match the two ends and the middle of the slider, -1000, 0 and 1000.
        minRelativeVolumeLabel.Text = "-100%"
        noRelativeVolumeLabel.Text = Localisation.GetTranslation("Tag.ctl.none", "none")
        maxRelativeVolumeLabel.Text = "100%"

        equaliserNameLabel.Text = Localisation.GetTranslation("Tag.ctl.eqpr", "equaliser preset:")
        equaliserNameField.DropDownStyle = ComboBoxStyle.DropDownList
        equaliserNameField.MaxDropDownItems = 16
        equaliserNameField.TabIndex = 2

        excludePlaybackLabel.TabIndex = 3
        excludePlaybackLabel.Text = Localisation.GetTranslation("Tag.ctl.exfrplay", "exclude from playback")
        excludePlaybackField.DropDownStyle = ComboBoxStyle.DropDownList
        excludePlaybackField.TabIndex = 4

        disableCrossfadeCheck.TabIndex = 5
        disableCrossfadeCheck.Text = Localisation.GetTranslation("Tag.ctl.donocr", "do not crossfade")
        disableCrossfadeOptions.DropDownStyle = ComboBoxStyle.DropDownList
        disableCrossfadeOptions.AddItems(Localisation.GetTranslation("Main.btn.Yes", "Yes"), Localisation.GetTranslation("Main.btn.No", "No"))

        playInSequenceCheck.TabIndex = 6
        playInSequenceCheck.Text = Localisation.GetTranslation("Tag.ctl.alplalinseq", "keep tracks in sequence when shuffling")
        playInSequenceOptions.DropDownStyle = ComboBoxStyle.DropDownList
        playInSequenceOptions.AddItems(Localisation.GetTranslation("Main.btn.Yes", "Yes"), Localisation.GetTranslation("Main.btn.No", "No"))

        compilationCheck.Text = Localisation.GetTranslation("Tag.ctl.compalbum", "iTunes compilation")
        compilationCheck.TabIndex = 7
        compilationOptions.DropDownStyle = ComboBoxStyle.DropDownList
        compilationOptions.AddItems(Localisation.GetTranslation("Main.btn.Yes", "Yes"), Localisation.GetTranslation("Main.btn.No", "No"))

        rememberPlaybackPos.TabIndex = 8
        rememberPlaybackPos.Text = Localisation.GetTranslation("Tag.ctl.replpo", "remember playback position")
        rememberPlaybackPosOptions.DropDownStyle = ComboBoxStyle.DropDownList
        rememberPlaybackPosOptions.AddItems(Localisation.GetTranslation("Main.btn.Yes", "Yes"), Localisation.GetTranslation("Main.btn.No", "No"))

        playbackStartTimeLabel.TabStop = False
        playbackStartTimeLabel.Text = Localisation.GetTranslation("Tag.ctl.stti", "start time:")
        playbackStartTimeField.TabIndex = 9
        playbackStartTimeField.Text = "0:00"
        startSilenceButton.Text = Localisation.GetTranslation("Tag.btn.SkSi", "Skip Silence")

        playbackEndTimeField.TabIndex = 10
        playbackEndTimeLabel.TabStop = False
        playbackEndTimeLabel.Text = Localisation.GetTranslation("Tag.ctl.enti", "end time:")
        endSilenceButton.Text = Localisation.GetTranslation("Tag.btn.SkSi", "Skip Silence")

        '           Collections
        '           ~~~~~~~~~~~
        equaliserNameField.BeginUpdate()
        ' The list is rebuilt on each call. "None" always sits at index 0, which LoadSettingsTab
        ' uses when a preset name matches no item, and the "Manual" preset is left out.
        equaliserNameField.Clear()
        equaliserNameField.AddItem(Localisation.GetTranslation("Tag.msg.None", "None"))

        For Each equaliserName As String In EqualiserManager.GetEqualiserNames()
            If equaliserName <> "Manual" Then equaliserNameField.AddItem(equaliserName)
        Next

        equaliserNameField.EndUpdate()

        ' The controls are not added to settingsTab here. ActivateSettingsTab adds them the first
        ' time the tab is used, and DisposeSettingsTab disposes them if that never happens.
        settingsTabControls =
                {
                    rememberPlaybackPosOptions, rememberPlaybackPos,
                    playInSequenceOptions, playInSequenceCheck, compilationOptions, compilationCheck,
                    disableCrossfadeOptions, disableCrossfadeCheck,
                    minRelativeVolumeLabel, noRelativeVolumeLabel, maxRelativeVolumeLabel, relativeVolumeAdjustmentLabel,
                    endSilenceButton, relativeVolumeAdjustmentField, startSilenceButton,
                    playbackEndTimeField, playbackEndTimeLabel, playbackStartTimeField, playbackStartTimeLabel, equaliserNameField,
                    equaliserNameLabel, excludePlaybackField, excludePlaybackLabel
                }

        '           Initial layout
        '           ~~~~~~~~~~~~~~
        startSilenceButton.Font = Fonts.Small
        endSilenceButton.Font = Fonts.Small

        '           Event handlers
        '           ~~~~~~~~~~~~~~

        '               Fields
        '               ~~~~~~
        AddHandler relativeVolumeAdjustmentField.MouseDown, AddressOf relativeVolumeAdjustmentField_MouseDown
        AddHandler relativeVolumeAdjustmentField.MouseUp, AddressOf relativeVolumeAdjustmentField_MouseUp
        AddHandler relativeVolumeAdjustmentField.Scroll, AddressOf relativeVolumeAdjustmentField_Scroll
        AddHandler equaliserNameField.SelectedIndexChanged, AddressOf equaliserNameField_SelectedIndexChanged

        AddHandler excludePlaybackLabel.CheckedChanged, AddressOf excludePlaybackLabel_CheckedChanged
        AddHandler excludePlaybackField.SelectedIndexChanged, AddressOf excludePlaybackField_SelectedIndexChanged

        AddHandler disableCrossfadeCheck.Click, AddressOf disableCrossfadeField_Click
        AddHandler disableCrossfadeOptions.SelectedIndexChanged, AddressOf disableCrossfadeOptions_SelectedIndexChanged

        AddHandler playInSequenceCheck.Click, AddressOf playInSequenceCheck_Click
        AddHandler playInSequenceOptions.SelectedIndexChanged, AddressOf playInSequenceOptions_SelectedIndexChanged

        AddHandler compilationCheck.Click, AddressOf compilationCheck_Click
        AddHandler compilationOptions.SelectedIndexChanged, AddressOf compilationOptions_SelectedIndexChanged

        AddHandler playbackStartTimeLabel.Click, AddressOf playbackStartTimeLabel_Click
        AddHandler playbackStartTimeField.TextChanged, AddressOf playbackStartTimeField_TextChanged
        AddHandler playbackStartTimeField.Leave, AddressOf playbackStartTimeField_Leave
        AddHandler playbackEndTimeLabel.Click, AddressOf playbackEndTimeLabel_Click
        AddHandler playbackEndTimeField.TextChanged, AddressOf playbackEndTimeField_TextChanged
        AddHandler playbackEndTimeField.Leave, AddressOf playbackEndTimeField_Leave

        AddHandler startSilenceButton.Click, AddressOf startSilenceButton_Click
        AddHandler endSilenceButton.Click, AddressOf endSilenceButton_Click
        AddHandler rememberPlaybackPos.Click, AddressOf rememberPlaybackPos_Click
        AddHandler rememberPlaybackPosOptions.SelectedIndexChanged, AddressOf rememberPlaybackPosOptions_SelectedIndexChanged
    End Sub

    Private Sub ActivateSettingsTab()
        ' Setting the array to Nothing makes the add happen only once, and it stops
        ' DisposeSettingsTab from disposing controls that settingsTab now holds.
        If settingsTabControls IsNot Nothing Then
            settingsTab.Controls.AddRange(settingsTabControls)
            settingsTabControls = Nothing
            Win32Control.Initialise(settingsTab)
        End If
    End Sub

    Private Sub DisposeSettingsTab()
        ' The tooltip is always disposed here. The controls are disposed only if they were never
        ' added to the tab.
        volumeToolTip.Dispose()

        If settingsTabControls IsNot Nothing _
                Then For Each settingsControl As Control In settingsTabControls : settingsControl.Dispose() : Next
    End Sub

    Private Sub ResetSettingsTab()
        ' Clearing isSilenceLoaded below makes the next silence button click measure the newly
        ' loaded file instead of reusing the cached range.
        relativeVolumeAdjustmentField.Value = 0
        equaliserNameField.SelectedIndex = -1
        disableCrossfadeCheck.Checked = False
        playInSequenceCheck.Checked = False
        compilationCheck.Checked = False
        excludePlaybackLabel.Checked = False
        excludePlaybackField.SelectedIndex = -1
        rememberPlaybackPos.Checked = False
        playbackStartTimeField.Text = ""
        playbackStartTimeLabel.Checked = False
        playbackEndTimeField.Text = ""
        playbackEndTimeLabel.Checked = False
        isSilenceLoaded = False

        ' The enabled state is applied again after the reset, using the panel's current isEnabled
        ' value.
        SetSettingsTabEnabled(isEnabled)
    End Sub

    Private Sub LoadSettingsTab()
        Dim relativeVolumeAdjustment As Integer

        ' The tag stores a value on a ±255 scale, and the slider uses ±1000. For example, "51"
        ' becomes 51/255*1000 = 200, which shows as 20%. "300" gives about 1176, which is clamped
        ' to 1000. A value that isn't a number gives 0.
        If Not Integer.TryParse(workingFile(TagCode.RelativeVolumeAdjustment), relativeVolumeAdjustment) Then
            relativeVolumeAdjustment = 0
        Else
            relativeVolumeAdjustment = CInt(relativeVolumeAdjustment / 255 * 1000)

            If relativeVolumeAdjustment < -1000 Then
                relativeVolumeAdjustment = -1000
            ElseIf relativeVolumeAdjustment > 1000 Then
                relativeVolumeAdjustment = 1000
            End If
        End If

        relativeVolumeAdjustmentField.Value = relativeVolumeAdjustment
        equaliserNameField.Text = workingFile(TagCode.EqualiserName)
        ' If the stored name selects no item, for example an empty tag or a preset that has been
        ' removed, the list falls back to "None".
        If equaliserNameField.SelectedIndex = -1 Then equaliserNameField.SelectedIndex = 0

        If isMultiFile Then
            ' In multi-file mode, the labels show checkboxes that start unchecked and act as
            ' changed-flags once the user edits a value.
            relativeVolumeAdjustmentLabel.CheckVisible = True
            relativeVolumeAdjustmentLabel.Checked = False
            equaliserNameLabel.CheckVisible = True
            equaliserNameLabel.Checked = False
            excludePlaybackLabel.Checked = False

            excludePlaybackField.Enabled = True

            excludePlaybackField.Clear()
            ' The multi-file list starts with "No", so index 1 means full ban and 2 means only
            ' when shuffling. The single-file list below has no "No", so its indexes are one
            ' lower.
            excludePlaybackField.AddItems(Localisation.GetTranslation("Main.btn.No", "No"), Localisation.GetTranslation("Tag.msg.Yesfb", "Full ban"), Localisation.GetTranslation("Tag.msg.Yessws", "Only when shuffling"))

            ' A ban rating ("B") wins over skip-when-shuffling, so a file with both shows "Full
            ' ban".
            If workingFile(TagCode.RatingLoveBan) = "B" _
                    Then excludePlaybackField.SelectedIndex = 1 _
                    Else If workingFile(TagCode.SkipWhenShuffling).Length > 0 _
                    Then excludePlaybackField.SelectedIndex = 2 _
                    Else excludePlaybackField.SelectedIndex = 0

            disableCrossfadeCheck.Checked = False
            ' AddItems put "Yes" at index 0 and "No" at index 1, so a non-empty tag selects Yes.
            disableCrossfadeOptions.SelectedIndex = If(workingFile(TagCode.DisableCrossfade).Length > 0, 0, 1)
            disableCrossfadeOptions.Visible = True

            ' Multi-file mode puts the play-in-sequence row below the remember-position row,
            ' and single-file mode puts it above. Swapping only when out of order keeps
            ' repeated loads from flipping the rows back.
            If playInSequenceCheck.Top < rememberPlaybackPos.Top Then
                Dim swapTop As Integer

                swapTop = playInSequenceCheck.Top
                playInSequenceCheck.Top = rememberPlaybackPos.Top
                rememberPlaybackPos.Top = swapTop

                swapTop = playInSequenceOptions.Top
                playInSequenceOptions.Top = rememberPlaybackPosOptions.Top
                rememberPlaybackPosOptions.Top = swapTop
            End If

            playInSequenceCheck.Checked = False
            playInSequenceOptions.SelectedIndex = If(workingFile(TagCode.KeepTracksInSequence).Length > 0, 0, 1)
            playInSequenceOptions.Visible = True

            compilationCheck.Checked = False
            compilationOptions.SelectedIndex = If(workingFile(TagCode.CompilationFlag).Length > 0, 0, 1)
            compilationOptions.Visible = True

            rememberPlaybackPos.Checked = False
            rememberPlaybackPosOptions.SelectedIndex = If(
                    workingFile(TagCode.RememberPlaybackPosition).Length > 0, 0, 1
                )
            rememberPlaybackPosOptions.Visible = True

            ' Start and end times and silence detection belong to one track only, so these
            ' controls are hidden when several files are edited.
            playbackStartTimeLabel.Visible = False
            playbackStartTimeField.Visible = False
            startSilenceButton.Visible = False
            playbackEndTimeLabel.Visible = False
            playbackEndTimeField.Visible = False
            endSilenceButton.Visible = False
            excludePlaybackField.Left = disableCrossfadeOptions.Left

            ' In a floating window, the equaliser list is right-aligned with the exclude list, but
            ' never closer than 6 pixels to its own label.
            If dock = WindowDock.Floating Then
                equaliserNameField.Left = excludePlaybackField.Right - equaliserNameField.Width

                If equaliserNameField.Left < equaliserNameLabel.Right + 6 _
                        Then equaliserNameField.Left = equaliserNameLabel.Right + 6
            End If
        Else
            relativeVolumeAdjustmentLabel.CheckVisible = False
            equaliserNameLabel.CheckVisible = False
            ' The two-item list stays disabled until the exclude label is checked.
            excludePlaybackField.Enabled = False
            ' A single track shows exclusion as a checked label with a two-item choice that is
            ' enabled only while the label is checked (excludePlaybackLabel_CheckedChanged).
            excludePlaybackLabel.Checked = workingFile(TagCode.RatingLoveBan) = "B" OrElse workingFile(TagCode.SkipWhenShuffling).Length > 0
            excludePlaybackField.Clear()
            excludePlaybackField.AddItems(Localisation.GetTranslation("Tag.msg.Yesfb", "Full ban"), Localisation.GetTranslation("Tag.msg.Yessws", "Only when shuffling"))

            ' If neither tag is set, no index is assigned here, so the freshly cleared list keeps
            ' whatever selection Clear left.
            If workingFile(TagCode.RatingLoveBan) = "B" _
                    Then excludePlaybackField.SelectedIndex = 0 _
                    Else If workingFile(TagCode.SkipWhenShuffling).Length > 0 _
                    Then excludePlaybackField.SelectedIndex = 1

            disableCrossfadeCheck.Checked = workingFile(TagCode.DisableCrossfade).Length > 0
            disableCrossfadeOptions.Visible = False

            If playInSequenceCheck.Top > rememberPlaybackPos.Top Then
                Dim swapTop As Integer

                swapTop = playInSequenceCheck.Top
                playInSequenceCheck.Top = rememberPlaybackPos.Top
                rememberPlaybackPos.Top = swapTop

                swapTop = playInSequenceOptions.Top
                playInSequenceOptions.Top = rememberPlaybackPosOptions.Top
                rememberPlaybackPosOptions.Top = swapTop
            End If

            playInSequenceCheck.Checked = workingFile(TagCode.KeepTracksInSequence).Length > 0
            playInSequenceOptions.Visible = False

            compilationCheck.Checked = workingFile(TagCode.CompilationFlag).Length > 0
            compilationOptions.Visible = False

            rememberPlaybackPos.Checked = workingFile(TagCode.RememberPlaybackPosition).Length > 0
            rememberPlaybackPosOptions.Visible = False

            playbackStartTimeLabel.Visible = True
            playbackStartTimeField.Visible = True
            startSilenceButton.Visible = True
            playbackEndTimeLabel.Visible = True
            playbackEndTimeField.Visible = True
            endSilenceButton.Visible = True

            Dim startTimePoint As TimePoint,
                    endTimePoint As TimePoint

            ' If the start time is missing or not a number, the field shows 0:00 and its label is
            ' unchecked. If the end time is missing or not a number, the field shows the track's
            ' duration. Setting the text fires the TextChanged handlers, which check the labels,
            ' so these fallback branches must uncheck them afterwards.
            If Not Integer.TryParse(workingFile.GetTagValue(TagCode.PlaybackStartTime), startTimePoint) Then
                playbackStartTimeField.Text = "0:00"
                playbackStartTimeLabel.Checked = False
            Else
                playbackStartTimeField.Text = startTimePoint.ToString(TimeFormatFlags.ShowFraction)
            End If

            If Not Integer.TryParse(workingFile.GetTagValue(TagCode.PlaybackEndTime), endTimePoint) Then
                playbackEndTimeField.Text = workingFile.Duration.ToString(TimeFormatFlags.ShowFraction)
                playbackEndTimeLabel.Checked = False
            Else
                playbackEndTimeField.Text = endTimePoint.ToString(TimeFormatFlags.ShowFraction)
            End If

            ' In single-file mode, the equaliser list sits 6 pixels right of its label. When
            ' floating, the exclude list is right-aligned with it; otherwise the exclude list sits
            ' 6 pixels right of its own label.
            If dock = WindowDock.Floating Then
                equaliserNameField.Left = equaliserNameLabel.Right + 6
                excludePlaybackField.Left = equaliserNameField.Right - excludePlaybackField.Width
            Else
                excludePlaybackField.Left = excludePlaybackLabel.Right + 6
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the equaliser list and the two time fields are reset. The slider, checkboxes and Yes/No
    ''' lists are left as they are.
    ''' </summary>
    Private Sub SetSettingsTabEnabled(ByVal enabled As Boolean)
        equaliserNameField.ResetState(enabled)
        playbackStartTimeField.ResetState(enabled)
        playbackEndTimeField.ResetState(enabled)
    End Sub

    Private Sub ShowVolumeToolTip()
        Dim mousePoint As Point = settingsTab.PointToClient(MousePosition)

        ' The slider value is shown as a percentage, for example 200 → 0.2 → "20%", drawn 8 pixels
        ' right of and 22 pixels below the cursor in tab coordinates.
        volumeToolTip.Show((relativeVolumeAdjustmentField.Value / 1000).ToString("0%"), settingsTab,
                New Point(mousePoint.X + 8, mousePoint.Y + 22))
    End Sub

    '   ************************************************************************************************************
    '   Event handlers
    '   ************************************************************************************************************

    '       Fields
    '       ~~~~~~
    Private Sub relativeVolumeAdjustmentField_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ShowVolumeToolTip()
    End Sub

    Private Sub relativeVolumeAdjustmentField_Scroll(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True

        ' A value of 0 clears the tag. Otherwise 255*Value is divided by 1000 using integer
        ' division, for example 200 → 51000 \ 1000 = 51, which loads back as 200. A value of 3
        ' gives 765 \ 1000 = 0, which is stored as "0" rather than cleared.
        If relativeVolumeAdjustmentField.Value = 0 _
                Then workingFile(TagCode.RelativeVolumeAdjustment) = "" _
                Else workingFile(TagCode.RelativeVolumeAdjustment) = CStr(255 * relativeVolumeAdjustmentField.Value \ 1000)

        relativeVolumeAdjustmentLabel.Checked = True
        ShowVolumeToolTip()
    End Sub

    Private Sub relativeVolumeAdjustmentField_MouseUp(ByVal sender As Object, ByVal e As EventArgs)
        volumeToolTip.Hide(settingsTab)
    End Sub

    Private Sub equaliserNameField_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' This skips the selection made during loading in LoadSettingsTab, so only user changes write the
        ' tag.
        If isLoadComplete _
                Then UpdateField(TagCode.EqualiserName, equaliserNameField.Text)
    End Sub

    Private Sub excludePlaybackLabel_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Multi-file mode always keeps the list enabled. In single-file mode the list follows the
        ' label.
        excludePlaybackField.Enabled = isMultiFile OrElse excludePlaybackLabel.Checked

        If excludePlaybackField.Enabled Then
            ' Enabling the list selects its first entry if nothing is selected. Disabling it
            ' clears the selection, which is how a single track shows exclusion turned off.
            If excludePlaybackField.SelectedIndex = -1 Then excludePlaybackField.SelectedIndex = 0
        Else
            excludePlaybackField.SelectedIndex = -1
        End If
    End Sub

    Private Sub excludePlaybackField_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Selections made during loading are skipped. After loading, a multi-file change also
        ' checks the label as the changed-flag.
        If isLoadComplete Then
            IsDirty = True
            If isMultiFile Then excludePlaybackLabel.Checked = True
        End If
    End Sub

    Private Sub disableCrossfadeField_Click(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True

        ' A single track writes on the checkbox. Multi-file mode writes only from the Yes/No
        ' list (disableCrossfadeOptions_SelectedIndexChanged), which also checks the box as a changed flag.
        If Not isMultiFile Then
            If disableCrossfadeCheck.Checked _
                    Then workingFile(TagCode.DisableCrossfade) = "1" _
                    Else workingFile(TagCode.DisableCrossfade) = ""
        End If
    End Sub

    Private Sub disableCrossfadeOptions_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If isLoadComplete Then
            IsDirty = True

            If isMultiFile Then
                disableCrossfadeCheck.Checked = True
                ' Index 1 is "No", which clears the tag, and any other index stores "1".
                workingFile(TagCode.DisableCrossfade) = If(disableCrossfadeOptions.SelectedIndex = 1, "", "1")
            End If
        End If
    End Sub

    Private Sub playInSequenceCheck_Click(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True

        If Not isMultiFile Then
            If playInSequenceCheck.Checked _
                    Then workingFile(TagCode.KeepTracksInSequence) = "1" _
                    Else workingFile(TagCode.KeepTracksInSequence) = ""
        End If
    End Sub

    Private Sub playInSequenceOptions_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If isLoadComplete Then
            IsDirty = True

            If isMultiFile Then
                playInSequenceCheck.Checked = True
                ' Multi-file mode stores "x" followed by the track number, for example "x7",
                ' where single-file mode stores "1". LoadSettingsTab only tests for a
                ' non-empty value.
                workingFile(TagCode.KeepTracksInSequence) = If(
                        playInSequenceOptions.SelectedIndex = 1, "", "x" & originalFile(TagCode.TrackNo)
                    )
            End If
        End If
    End Sub

    Private Sub compilationCheck_Click(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True

        ' When a custom compilation tag is configured (the index is not -1), it is written through
        ' UpdateField in both modes. The built-in flag is written here only for a single track.
        If File.Tagging.CustomTags.CompilationFlagIndex <> -1 Then _
                UpdateField(File.Tagging.CustomTags.GetTagCode(File.Tagging.CustomTags.CompilationFlagIndex), If(compilationCheck.Checked, "1", ""))
        If Not isMultiFile Then workingFile(TagCode.CompilationFlag) = If(compilationCheck.Checked, "1", "")
    End Sub

    Private Sub compilationOptions_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If isLoadComplete Then
            IsDirty = True

            If File.Tagging.CustomTags.CompilationFlagIndex <> -1 Then _
                    UpdateField(File.Tagging.CustomTags.GetTagCode(File.Tagging.CustomTags.CompilationFlagIndex), If(compilationOptions.SelectedIndex = 1, "", "1"))
            If isMultiFile Then
                compilationCheck.Checked = True
                ' Index 1 is "No", which clears the flag, and index 0 stores "1".
                workingFile(TagCode.CompilationFlag) = If(compilationOptions.SelectedIndex = 1, "", "1")
            End If
        End If
    End Sub

    Private Sub playbackStartTimeLabel_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Clicking the label writes the field's current text as the start time, without waiting
        ' for the field to lose focus.
        UpdateField(TagCode.PlaybackStartTime, playbackStartTimeField.Text)
    End Sub

    Private Sub playbackEndTimeLabel_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' As with the start time, clicking the label writes the end time at once.
        UpdateField(TagCode.PlaybackEndTime, playbackEndTimeField.Text)
    End Sub

    Private Sub playbackStartTimeField_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' Any text change, including one made by code during loading, checks the label.
        ' LoadSettingsTab unchecks it afterwards for the defaults it fills in.
        playbackStartTimeLabel.Checked = True
    End Sub

    Private Sub playbackStartTimeField_Leave(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If e(TextChangeSource.User) _
                Then UpdateField(TagCode.PlaybackStartTime, playbackStartTimeField.Text)
    End Sub

    Private Sub playbackEndTimeField_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        playbackEndTimeLabel.Checked = True
    End Sub

    Private Sub playbackEndTimeField_Leave(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If e(TextChangeSource.User) _
                Then UpdateField(TagCode.PlaybackEndTime, playbackEndTimeField.Text)
    End Sub

    Private Sub startSilenceButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' One silence range per file is measured and cached in silence, and both buttons share it.
        ' If GetSilenceRange throws, the Finally block still restores the cursor, and
        ' isSilenceLoaded stays false so the next click tries again.
        If Not isSilenceLoaded Then
            Cursor = Cursors.WaitCursor

            Try
                silence = Player.GetSilenceRange(originalFile, True)
                isSilenceLoaded = True
            Finally
                Cursor = Cursors.Default
            End Try
        End If

        ' The first element of the range is where the audio starts after leading silence, and
        ' the second (used by endSilenceButton_Click) is where it ends.
        UpdateField(TagCode.PlaybackStartTime, silence(0).ToString(TimeFormatFlags.ShowFraction))
    End Sub

    Private Sub endSilenceButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' This shares the cache with startSilenceButton_Click, so whichever button is clicked
        ' first does the measuring.
        If Not isSilenceLoaded Then
            Cursor = Cursors.WaitCursor

            Try
                silence = Player.GetSilenceRange(originalFile, True)
                isSilenceLoaded = True
            Finally
                Cursor = Cursors.Default
            End Try
        End If

        ' The second element of the cached range is the point where the audio ends before trailing
        ' silence.
        UpdateField(TagCode.PlaybackEndTime, silence(1).ToString(TimeFormatFlags.ShowFraction))
    End Sub

    Private Sub rememberPlaybackPos_Click(ByVal sender As Object, ByVal e As EventArgs)
        IsDirty = True

        If Not isMultiFile Then
            ' This stores "0" rather than "1". LoadSettingsTab treats any non-empty value as
            ' on.
            workingFile(TagCode.RememberPlaybackPosition) = If(rememberPlaybackPos.Checked, "0", "")
        End If
    End Sub

#End Region

End Class
