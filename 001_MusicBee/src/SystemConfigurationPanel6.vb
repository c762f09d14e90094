' Lets the user edit the now-playing list, highlight, notification, title-bar and scroller text,
' shuffle and play-count settings, and writes them back to Settings. The constructor translates
' and scales the controls, lays them out, attaches the change handlers and then loads every
' control from Settings. UpdateConfiguration reads the controls back using the same index and
' radio mappings the constructor used, so the two must change together. Between those two steps,
' the handlers set IsDirty and enable or disable dependent controls. The two highlight colour
' fields hold the pending colours until UpdateConfiguration runs.
Imports MusicBee.Controls
Imports MusicBee.Media

Friend NotInheritable Class SystemConfigurationPanel6
    Inherits SettingsPanel

    Private ReadOnly parent As SystemConfigurationDialog
    ''' <summary>
    ''' Snapshot of the scroller template text as last loaded or saved, so UpdateConfiguration fires
    ''' the player-settings notification only when the text has changed.
    ''' </summary>
    Private scrollPlayerAsText As String
    Private isNowPlayingFirstInitialised As Boolean = False
    ''' <summary>
    ''' Pending highlight colours for the now-playing panel and the main panel; an ARGB value of 0
    ''' means no custom colour is chosen.
    ''' </summary>
    Private highlightColorNP, highlightColorMain As Color
    ''' <summary>
    ''' One parser shared by the scroller and title-bar templates; UpdateConfiguration parses each
    ''' template into it before building a NamingConvention from its Rules.
    ''' </summary>
    Private ReadOnly namingTemplate As New Media.FileNamingConvention

    Public Sub New(parent As SystemConfigurationDialog)
        Me.parent = parent
        Me.InitializeComponent()


        ' Translation and font scaling run before the layout code below, because that code
        ' measures the final label widths and right edges.
        Localisation.SetTranslatedValues("Sys", Me.Controls)
        Me.ScaleToFont()

        Me.nowPlayingHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.nowPlayingQueueNextMessage.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.shuffleHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.playbackHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.nowPlayingHeader.Font = Fonts.Bold
        Me.playbackHeader.Font = Fonts.Bold
        Me.shuffleHeader.Font = Fonts.Bold
        ' Both template boxes accept every tag field.
        Me.infoScrollPlayerAs.Initialise(NamingTemplateFlags.AllTags)
        Me.infoTitleBarFormat.Initialise(NamingTemplateFlags.AllTags)

        ' fix things where they don't line up
        Me.nowPlayingQueueNextMessage.Font = Fonts.Small
        ' Moves both action combo boxes right of the wider of the two prompt labels, so a long
        ' translated label does not overlap them; both boxes share one Left so they stay aligned.
        Dim labelWidth As Integer = Form.GetWidth({Me.nowPlayingActionStoppedLabel, Me.nowPlayingActionStartedLabel})
        If Me.nowPlayingActionStoppedLabel.Left + labelWidth > Me.nowPlayingActionStopped.Left Then
            Me.nowPlayingActionStopped.Left = Me.nowPlayingActionStoppedLabel.Left + labelWidth
            Me.nowPlayingActionStarted.Left = Me.nowPlayingActionStopped.Left
        End If

        ' Handlers are attached before the saved values are loaded below, so loading a value that
        ' differs from the designer state runs its handler, which sets IsDirty and updates the
        ' Enabled state of dependent controls.
        AddHandler Me.popupEnabled.CheckedChanged, New EventHandler(AddressOf Me.popupEnabled_CheckedChanged)
        AddHandler Me.popupDuration.TextChanged, New TextBox.TextChangedEventHandler(AddressOf Me.popupDuration_TextChanged)
        AddHandler Me.popupOnlyWhenInactive.CheckedChanged, New EventHandler(AddressOf Me.popupOnlyWhenInactive_CheckedChanged)
        AddHandler Me.popupLayoutButton.Click, New EventHandler(AddressOf Me.popupLayoutButton_Click)
        AddHandler Me.infoShowInTitleBar.CheckedChanged, New EventHandler(AddressOf Me.infoShowInTitleBar_CheckedChanged)
        AddHandler Me.infoTitleBarFormat.TextChanged, New TextBox.TextChangedEventHandler(AddressOf Me.infoTitleBarFormat_TextChanged)
        AddHandler Me.nowPlayingHighlight.CheckedChanged, New EventHandler(AddressOf Me.nowPlayingHighlight_CheckedChanged)
        AddHandler Me.nowPlayingMainHighlight.CheckedChanged, New EventHandler(AddressOf Me.nowPlayingHighlightMainPanel_CheckedChanged)
        AddHandler Me.nowPlayingHighlightSelect.Click, New EventHandler(AddressOf Me.nowPlayingHighlightColour_Click)
        AddHandler Me.nowPlayingHighlightColour.Click, New EventHandler(AddressOf Me.nowPlayingHighlightColour_Click)
        AddHandler Me.nowPlayingMainHighlightSelect.Click, New EventHandler(AddressOf Me.nowPlayingMainHighlightColour_Click)
        AddHandler Me.nowPlayingMainHighlightColour.Click, New EventHandler(AddressOf Me.nowPlayingMainHighlightColour_Click)
        AddHandler Me.nowPlayingActionStarted.SelectedIndexChanged, New EventHandler(AddressOf Me.nowPlayingActionStarted_SelectedIndexChanged)
        AddHandler Me.nowPlayingClearListPlayAll.CheckedChanged, New EventHandler(AddressOf Me.nowPlayingClearListPlayAll_CheckedChanged)
        AddHandler Me.nowPlayingSwitchEnabled.CheckedChanged, New EventHandler(AddressOf Me.nowPlayingSwitchEnable_CheckedChanged)
        AddHandler Me.nowPlayingClearList.Click, New EventHandler(AddressOf Me.nowPlayingClearList_Click)
        AddHandler Me.nowPlayingRemovePlayed.CheckedChanged, New EventHandler(AddressOf Me.nowPlayingRemovePlayed_CheckedChanged)
        AddHandler Me.shuffleSameArtistPrefered.CheckedChanged, New EventHandler(AddressOf Me.shuffleSameArtistPrefered_CheckedChanged)
        AddHandler Me.shuffleGroupByAlbum.CheckedChanged, New EventHandler(AddressOf Me.shuffleGroupByAlbum_CheckedChanged)
        AddHandler Me.playCountPlayedPercent.Leave, New TextBox.LeaveEventHandler(AddressOf Me.playCountPlayed_Leave)

        Me.nowPlayingActionStopped.BeginUpdate()
        Me.nowPlayingActionStopped.Clear()
        ' The item order here fixes the index mapping used below and in UpdateConfiguration: 0 is
        ' Play Now, 1 is Queue Next and 2 is Queue Last.
        Me.nowPlayingActionStopped.AddItems({Localisation.GetTranslation("Sys.msg.PlNo", "Play Now"), Localisation.GetTranslation("Sys.msg.QuNe", "Queue Next"), Localisation.GetTranslation("Sys.msg.QuLa", "Queue Last")})
        Me.nowPlayingActionStopped.EndUpdate()
        Me.nowPlayingActionStarted.BeginUpdate()
        Me.nowPlayingActionStarted.Clear()
        Me.nowPlayingActionStarted.AddItems({Localisation.GetTranslation("Sys.msg.PlNo", "Play Now"), Localisation.GetTranslation("Sys.msg.QuNe", "Queue Next"), Localisation.GetTranslation("Sys.msg.QuLa", "Queue Last")})
        Me.nowPlayingActionStarted.EndUpdate()

        ' Shifts the duration and inactive-only controls left so the inactive-only checkbox ends
        ' at least 6 pixels before the layout button. For example, a Right of 300 and a button
        ' Left of 296 give delta 10, and all three controls move 10 pixels left.
        Dim delta As Integer = Me.popupOnlyWhenInactive.Right + 6 - Me.popupLayoutButton.Left
        If delta > 0 Then
            Me.popupDurationLabel.Left -= delta
            Me.popupDuration.Left -= delta
            Me.popupOnlyWhenInactive.Left -= delta
        End If

        Me.popupLayoutButton.Font = Fonts.Small

        Form.FitToPrompts({Me.infoShowInTitleBar, Me.infoScrollPlayer}, {Me.infoTitleBarFormat, Me.infoScrollPlayerAs})

        ' Any action other than QueueNext or QueueLast shows as index 0 (Play Now), which matches
        ' the Case Else that UpdateConfiguration uses when saving.
        Select Case Settings.PlayerSettings.List.WhenStoppedAction
            Case PlayAction.QueueNext
                Me.nowPlayingActionStopped.SelectedIndex = 1
            Case PlayAction.QueueLast
                Me.nowPlayingActionStopped.SelectedIndex = 2
            Case Else
                Me.nowPlayingActionStopped.SelectedIndex = 0
        End Select
        Select Case Settings.PlayerSettings.List.WhenStartedAction
            Case PlayAction.QueueNext
                Me.nowPlayingActionStarted.SelectedIndex = 1
            Case PlayAction.QueueLast
                Me.nowPlayingActionStarted.SelectedIndex = 2
            Case Else
                Me.nowPlayingActionStarted.SelectedIndex = 0
        End Select
        Me.nowPlayingPlayAlbumOnly.Checked = Settings.PlayerSettings.List.PlayClickedAlbumCoverOnly
        ' Exactly one reset radio is checked; any value not listed selects "clear list and play
        ' all", which is also the fallback when saving.
        Select Case Settings.PlayerSettings.List.ListResetAction
            Case ListResetAction.ClearListAndPlaySelected
                Me.nowPlayingClearListPlaySelected.Checked = True
            Case ListResetAction.ClearListAndPlayAlbum
                Me.nowPlayingClearListPlayAlbum.Checked = True
            Case ListResetAction.QueueSelectedNextPlayNow
                Me.nowPlayingQueueSelected.Checked = True
            Case Else
                Me.nowPlayingClearListPlayAll.Checked = True
        End Select
        Me.nowPlayingRemovePlayedCount.Left = Me.nowPlayingRemovePlayed.Right
        Me.nowPlayingRemovePlayedLabel.Left = Me.nowPlayingRemovePlayedCount.Right + 5
        ' RetainTrackCount is stored one higher than the number shown, and 0 means the option is
        ' off. For example, a stored 6 shows "5" with the box checked, while a stored 0 leaves the
        ' box unchecked and shows a default of "5".
        Me.nowPlayingRemovePlayed.Checked = Settings.PlayerSettings.List.RetainTrackCount > 0
        Me.nowPlayingRemovePlayedCount.Text = If(Settings.PlayerSettings.List.RetainTrackCount <= 0, "5", (Settings.PlayerSettings.List.RetainTrackCount - 1).ToString())
        Me.nowPlayingClearList.Checked = Settings.PlayerSettings.List.ClearListOnRestart
        ' Index 1 is chosen only for MiniPlayer; None and CompactPlayer both show index 0, and
        ' None also leaves the enabling checkbox unchecked.
        Me.nowPlayingSwitchEnabled.Checked = Settings.PlayerSettings.AutoSwitchPlayerTo <> ApplicationWindowType.None
        Me.nowPlayingSwitchTo.Left = Me.nowPlayingSwitchEnabled.Right + 15
        Me.nowPlayingSwitchTo.AddItems({Localisation.GetTranslation("Main.menu.CoPl", "Compact Player"), Localisation.GetTranslation("Main.menu.MiPl", "Mini Player")})
        Me.nowPlayingSwitchTo.SelectedIndex = If(Settings.PlayerSettings.AutoSwitchPlayerTo <> ApplicationWindowType.MiniPlayer, 0, 1)

        Me.nowPlayingFollowCursor.Checked = Settings.PlayerSettings.PlaybackFollowsCursor
        Me.highlightColorNP = Settings.PanelConfiguration.PlayingTracks.PlayingTrackHighlightColor
        ' Highlighting counts as on if either the flag is set or a custom colour is stored. The
        ' "select" radio stands for no custom colour (ARGB 0), and the colour radio stands for a
        ' stored colour.
        Me.nowPlayingHighlight.Checked = Settings.PanelConfiguration.PlayingTracks.HighlightPlayingTrack OrElse Me.highlightColorNP.ToArgb <> 0
        Me.nowPlayingHighlightOptions.Left = Me.nowPlayingHighlight.Right + 2
        Me.nowPlayingHighlightColour.Left = Me.nowPlayingHighlightSelect.Right + 2
        Me.nowPlayingHighlightSelect.Checked = Me.highlightColorNP.ToArgb = 0
        Me.nowPlayingHighlightColour.Checked = Me.highlightColorNP.ToArgb <> 0

        Me.highlightColorMain = Settings.PanelConfiguration.MainPanel.PlayingTrackHighlightColor
        Me.nowPlayingMainHighlight.Checked = Settings.PanelConfiguration.MainPanel.HighlightPlayingTrack OrElse Me.highlightColorMain.ToArgb <> 0
        Me.nowPlayingMainHighlightOptions.Left = Me.nowPlayingHighlight.Right + 2
        Me.nowPlayingMainHighlightColour.Left = Me.nowPlayingMainHighlightSelect.Right + 2
        Me.nowPlayingMainHighlightSelect.Checked = Me.highlightColorMain.ToArgb = 0
        Me.nowPlayingMainHighlightColour.Checked = Me.highlightColorMain.ToArgb <> 0

        ' Paints the two colour radios now that both pending colours are loaded.
        Me.SetHighlightFieldColors()

        Me.popupEnabled.Checked = Settings.PlayerSettings.Notification.PopupEnabled
        ' The duration is shown in seconds with one decimal place; UpdateConfiguration turns the
        ' text back into milliseconds.
        Me.popupDuration.Text = Settings.PlayerSettings.Notification.PopupDuration.Seconds.ToString("0.0")
        Me.popupOnlyWhenInactive.Checked = Settings.PlayerSettings.Notification.PopupWhenInactiveOnly

        Me.infoScrollPlayer.Checked = Settings.PanelConfiguration.MainPlayer.TextScroll
        ' Must produce the same text as defaultPattern in UpdateConfiguration, or an untouched
        ' default would be saved as a custom template.
        Dim defaultPattern As String = "<" + Fields.GetDisplayTitle(TagCode.Artist) + "> - <" + Fields.GetDisplayTitle(TagCode.Title) + ">"
        ' An empty rule list means the default Artist - Title pattern is in use, so the box shows
        ' that pattern built from the current display titles.
        If Settings.PanelConfiguration.MainPlayer.TextFormat.Rules.Length = 0 Then
            Me.infoScrollPlayerAs.Text = defaultPattern
        Else
            Me.infoScrollPlayerAs.Text = Settings.PanelConfiguration.MainPlayer.TextFormat.ToString
        End If
        ' Records the loaded scroller text so a later save can tell whether the user changed it.
        Me.scrollPlayerAsText = Me.infoScrollPlayerAs.Text
        Me.infoShowInTitleBar.Checked = Settings.GuiSettings.CustomTitleBarEnabled
        If Settings.GuiSettings.CustomTitleBarFormat.Rules.Length = 0 Then
            Me.infoTitleBarFormat.Text = defaultPattern
        Else
            Me.infoTitleBarFormat.Text = Settings.GuiSettings.CustomTitleBarFormat.ToString
        End If

        Me.shuffleRandom.Checked = Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.Random
        Me.shuffleSameArtistPrefered.Checked = Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.SameArtist OrElse Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.DifferentArtist
        Me.shuffleSameArtistWeight.Left = Me.shuffleSameArtistPrefered.Right
        Me.shuffleSameArtistPreferedLabel2.Left = Me.shuffleSameArtistWeight.Right + 6
        ' Maps the stored bias onto the slider so that biases of -1, 0 and 1 become 0, 0.5 and 1;
        ' UpdateConfiguration applies the reverse with Value * 2 - 1.
        Me.shuffleSameArtistWeight.Value = (Settings.PlayerSettings.List.ShuffleSameArtistBias + 1) / 2
        Me.shuffleHigherRatingPrefered.Checked = Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.HigherRating
        Me.shuffleRecentlyAddedPrefered.Checked = Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.RecentAdded

        ' If the album-tracks checkbox runs past the panel's right edge, it and the group-by-album
        ' checkbox move left by the overflow. For example, a Width of 500 and a Right of 520 give
        ' delta -20.
        If Me.shuffleAlbumTracks.Right > Me.Width Then
            delta = Me.Width - Me.shuffleAlbumTracks.Right
            Me.shuffleAlbumTracks.Left += delta
            Me.shuffleGroupByAlbum.Left += delta
        End If
        Me.shuffleGroupByAlbum.Checked = Settings.PlayerSettings.List.ShuffleBy = ShuffleByMode.Album
        Me.shuffleAlbumTracks.Checked = Settings.PlayerSettings.List.ShuffleInAlbum

        ' Both play-count rows start after the wider of the two leading labels, and the percent
        ' boxes then start after the wider of the two middle labels, so the columns of both rows
        ' line up.
        Dim maxLabelRight As Integer = Me.playCountSkipP1Label.Right
        If Me.playCountPlayP1Label.Right > maxLabelRight Then
            maxLabelRight = Me.playCountPlayP1Label.Right
        End If
        Me.playCountSkippedLabel.Left = maxLabelRight
        Me.playCountPlayedLabel.Left = maxLabelRight
        maxLabelRight = Me.playCountSkippedLabel.Right
        If Me.playCountPlayedLabel.Right > maxLabelRight Then
            maxLabelRight = Me.playCountPlayedLabel.Right
        End If
        Me.playCountSkippedPercent.Left = maxLabelRight + 2
        Me.playCountSkippedLabel2.Left = Me.playCountSkippedPercent.Right + 5
        Me.playCountSkippedSecs.Left = Me.playCountSkippedLabel2.Right + 2
        Me.playCountSkippedLabel3.Left = Me.playCountSkippedSecs.Right + 5
        Me.playCountPlayedPercent.Left = maxLabelRight + 2
        Me.playCountPlayedLabel2.Left = Me.playCountPlayedPercent.Right + 5
        Me.playCountPlayedSecs.Left = Me.playCountPlayedLabel2.Right + 2
        Me.playCountPlayedLabel3.Left = Me.playCountPlayedSecs.Right + 5

        Me.playCountSkippedPercent.Text = Settings.PlayerSettings.PlayCountRules.SkipPercent.ToString
        Me.playCountSkippedSecs.Text = Settings.PlayerSettings.PlayCountRules.SkipSecs.ToString
        Me.playCountPlayedPercent.Text = Settings.PlayerSettings.PlayCountRules.PlayPercent.ToString
        Me.playCountPlayedSecs.Text = Settings.PlayerSettings.PlayCountRules.PlaySecs.ToString

    End Sub

    ''' <summary>
    ''' Copies every control back into Settings, pushes the shuffle values straight to PlayManager,
    ''' prunes the now-playing list when its retain count changes, and notifies the player when the
    ''' scroller settings change.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration()
        Select Case Me.nowPlayingActionStopped.SelectedIndex
            Case 1
                Settings.PlayerSettings.List.WhenStoppedAction = PlayAction.QueueNext
            Case 2
                Settings.PlayerSettings.List.WhenStoppedAction = PlayAction.QueueLast
            Case Else
                Settings.PlayerSettings.List.WhenStoppedAction = PlayAction.PlayNow
        End Select
        Select Case Me.nowPlayingActionStarted.SelectedIndex
            Case 1
                Settings.PlayerSettings.List.WhenStartedAction = PlayAction.QueueNext
            Case 2
                Settings.PlayerSettings.List.WhenStartedAction = PlayAction.QueueLast
            Case Else
                Settings.PlayerSettings.List.WhenStartedAction = PlayAction.PlayNow
        End Select
        ' Select Case True takes the first checked radio; if none is checked, the list reset
        ' action falls back to ClearListAndPlayAll.
        Select Case True
            Case Me.nowPlayingClearListPlaySelected.Checked : Settings.PlayerSettings.List.ListResetAction = ListResetAction.ClearListAndPlaySelected
            Case Me.nowPlayingClearListPlayAlbum.Checked : Settings.PlayerSettings.List.ListResetAction = ListResetAction.ClearListAndPlayAlbum
            Case Me.nowPlayingQueueSelected.Checked : Settings.PlayerSettings.List.ListResetAction = ListResetAction.QueueSelectedNextPlayNow
            Case Else : Settings.PlayerSettings.List.ListResetAction = ListResetAction.ClearListAndPlayAll
        End Select
        Settings.PlayerSettings.List.PlayClickedAlbumCoverOnly = Me.nowPlayingPlayAlbumOnly.Checked
        Dim previousRetainCount As Integer = Settings.PlayerSettings.List.RetainTrackCount
        ' TryParse writes directly into RetainTrackCount. If the box is unchecked or the text is
        ' not an integer, the value becomes 0 (off). Otherwise the shown number plus one is
        ' stored; for example, "5" is stored as 6.
        If Not Me.nowPlayingRemovePlayed.Checked OrElse Not Integer.TryParse(Me.nowPlayingRemovePlayedCount.Text, Settings.PlayerSettings.List.RetainTrackCount) Then
            Settings.PlayerSettings.List.RetainTrackCount = 0
        Else
            Settings.PlayerSettings.List.RetainTrackCount += 1
            ' The list is pruned only when the stored count actually changed, so saving without
            ' editing the option leaves the list untouched.
            If Settings.PlayerSettings.List.RetainTrackCount <> previousRetainCount Then
                PlayManager.PruneNowPlayingList()
            End If
        End If
        Settings.PlayerSettings.List.ClearListOnRestart = Me.nowPlayingClearList.Checked
        Settings.PlayerSettings.AutoSwitchPlayerTo = If(Not Me.nowPlayingSwitchEnabled.Checked, ApplicationWindowType.None, If(Me.nowPlayingSwitchTo.SelectedIndex = 0, ApplicationWindowType.CompactPlayer, ApplicationWindowType.MiniPlayer))

        Settings.PlayerSettings.PlaybackFollowsCursor = Me.nowPlayingFollowCursor.Checked
        ' When a custom colour is set, the flag is stored False and the colour alone carries the
        ' highlight. The flag is stored True only when highlighting is on with no colour. The
        ' constructor reads the same pair back as "on" in both cases.
        If Not Me.nowPlayingHighlight.Checked Then
            Settings.PanelConfiguration.PlayingTracks.PlayingTrackHighlightColor = Color.FromArgb(0)
            Settings.PanelConfiguration.PlayingTracks.HighlightPlayingTrack = False
        Else
            Settings.PanelConfiguration.PlayingTracks.PlayingTrackHighlightColor = Me.highlightColorNP
            Settings.PanelConfiguration.PlayingTracks.HighlightPlayingTrack = Me.highlightColorNP.ToArgb = 0
        End If
        If Not Me.nowPlayingMainHighlight.Checked Then
            Settings.PanelConfiguration.MainPanel.PlayingTrackHighlightColor = Color.FromArgb(0)
            Settings.PanelConfiguration.MainPanel.HighlightPlayingTrack = False
        Else
            Settings.PanelConfiguration.MainPanel.PlayingTrackHighlightColor = Me.highlightColorMain
            Settings.PanelConfiguration.MainPanel.HighlightPlayingTrack = Me.highlightColorMain.ToArgb = 0
        End If

        Settings.PlayerSettings.Notification.PopupEnabled = Me.popupEnabled.Checked
        Dim seconds As Double
        ' Text that does not parse as a number (in the current culture) falls back to 4 seconds.
        ' For example, "2.5" gives New Duration(2500).
        If Not Double.TryParse(Me.popupDuration.Text, seconds) Then
            seconds = 4
        End If
        Settings.PlayerSettings.Notification.PopupDuration = New Duration(CInt((seconds * 1000)))
        Settings.PlayerSettings.Notification.PopupWhenInactiveOnly = Me.popupOnlyWhenInactive.Checked

        ' Compares against the stored value before overwriting it, so a toggle of the scroll
        ' option is detected.
        Dim fireNotify As Boolean = (Me.infoScrollPlayer.Checked <> Settings.PanelConfiguration.MainPlayer.TextScroll)
        Settings.PanelConfiguration.MainPlayer.TextScroll = Me.infoScrollPlayer.Checked
        ' Must produce the same text as defaultPattern in the constructor. A case-insensitive
        ' match stores an empty NamingConvention, so the default follows any later change to the
        ' field display titles.
        Dim defaultPattern As String = "<" + Fields.GetDisplayTitle(TagCode.Artist) + "> - <" + Fields.GetDisplayTitle(TagCode.Title) + ">"
        If String.Compare(Me.infoScrollPlayerAs.Text, defaultPattern, StringComparison.OrdinalIgnoreCase) = 0 Then
            Settings.PanelConfiguration.MainPlayer.TextFormat = New NamingConvention
        Else
            Me.namingTemplate.Parse(Me.infoScrollPlayerAs.Text)
            Settings.PanelConfiguration.MainPlayer.TextFormat = New NamingConvention(Me.namingTemplate.Rules)
        End If
        ' Notifies the player only when scrolling was toggled or the template text differs from
        ' the last snapshot, and then advances the snapshot so the next save compares against the
        ' new text.
        If fireNotify OrElse Me.infoScrollPlayerAs.Text <> Me.scrollPlayerAsText Then
            Me.scrollPlayerAsText = Me.infoScrollPlayerAs.Text
            MusicBeeMain.OnNotifyPlayerSettingsChanged()
        End If

        Settings.GuiSettings.CustomTitleBarEnabled = Me.infoShowInTitleBar.Checked
        ' Same default test as for the scroller: a case-insensitive match with the Artist - Title
        ' pattern stores an empty format rather than parsed rules.
        If String.Compare(Me.infoTitleBarFormat.Text, defaultPattern, StringComparison.OrdinalIgnoreCase) = 0 Then
            Settings.GuiSettings.CustomTitleBarFormat = New NamingConvention
        Else
            Me.namingTemplate.Parse(Me.infoTitleBarFormat.Text)
            Settings.GuiSettings.CustomTitleBarFormat = New NamingConvention(Me.namingTemplate.Rules)
        End If

        Select Case True
            Case Me.shuffleSameArtistPrefered.Checked
                ' The bias slider splits the same-artist option into two modes: a value below 0.5
                ' (a negative bias) saves DifferentArtist, and any other value saves SameArtist.
                If Me.shuffleSameArtistWeight.Value < 0.5 Then
                    Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.DifferentArtist
                Else
                    Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.SameArtist
                End If
            Case Me.shuffleHigherRatingPrefered.Checked : Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.HigherRating
            Case Me.shuffleRecentlyAddedPrefered.Checked : Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.RecentAdded
            Case Else : Settings.PlayerSettings.List.ShuffleMode = ShuffleMode.Random
        End Select
        ' The bias is saved whichever shuffle mode is chosen, so the slider position is kept even
        ' when another mode is selected.
        Settings.PlayerSettings.List.ShuffleSameArtistBias = Me.shuffleSameArtistWeight.Value * 2 - 1
        Settings.PlayerSettings.List.ShuffleBy = If(Me.shuffleGroupByAlbum.Checked, ShuffleByMode.Album, ShuffleByMode.Track)
        Settings.PlayerSettings.List.ShuffleInAlbum = Me.shuffleAlbumTracks.Checked
        ' The shuffle settings go to PlayManager at once, so the current playback uses them
        ' without a restart.
        PlayManager.ShuffleMode = Settings.PlayerSettings.List.ShuffleMode
        PlayManager.SameArtistBias = Settings.PlayerSettings.List.ShuffleSameArtistBias
        PlayManager.ShuffleBy = Settings.PlayerSettings.List.ShuffleBy
        PlayManager.ShuffleInAlbum = Settings.PlayerSettings.List.ShuffleInAlbum

        ' Each TryParse writes its result straight into the rule; by the language's TryParse
        ' contract, text that is not an integer leaves that rule at 0.
        Integer.TryParse(Me.playCountSkippedPercent.Text, Settings.PlayerSettings.PlayCountRules.SkipPercent)
        Integer.TryParse(Me.playCountSkippedSecs.Text, Settings.PlayerSettings.PlayCountRules.SkipSecs)
        Integer.TryParse(Me.playCountPlayedPercent.Text, Settings.PlayerSettings.PlayCountRules.PlayPercent)
        Integer.TryParse(Me.playCountPlayedSecs.Text, Settings.PlayerSettings.PlayCountRules.PlaySecs)

    End Sub

    ''' <summary>
    ''' Turning highlighting off also resets the radio to "select" and clears the pending colour, so
    ''' re-enabling it starts with no custom colour.
    ''' </summary>
    Private Sub nowPlayingHighlight_CheckedChanged(sender As Object, e As EventArgs)
        Me.IsDirty = True
        Me.nowPlayingHighlightOptions.Enabled = Me.nowPlayingHighlight.Checked
        If Not Me.nowPlayingHighlight.Checked Then
            Me.nowPlayingHighlightSelect.Checked = True
            Me.highlightColorNP = Color.FromArgb(0)
            Me.SetHighlightFieldColors()
        End If
    End Sub

    ''' <summary>
    ''' Same reset as the now-playing highlight, applied to the main panel's radio and colour.
    ''' </summary>
    Private Sub nowPlayingHighlightMainPanel_CheckedChanged(sender As Object, e As EventArgs)
        Me.IsDirty = True
        Me.nowPlayingMainHighlightOptions.Enabled = Me.nowPlayingMainHighlight.Checked
        If Not Me.nowPlayingMainHighlight.Checked Then
            Me.nowPlayingMainHighlightSelect.Checked = True
            Me.highlightColorMain = Color.FromArgb(0)
            Me.SetHighlightFieldColors()
        End If
    End Sub

    ''' <summary>
    ''' Serves clicks on both radios. If the colour radio is not checked, the select radio was
    ''' chosen and the colour is cleared. Otherwise a colour dialog opens starting from the pending
    ''' colour.
    ''' </summary>
    Private Sub nowPlayingHighlightColour_Click(sender As Object, e As EventArgs)
        If Not Me.nowPlayingHighlightColour.Checked Then
            Me.IsDirty = True
            Me.highlightColorNP = Color.FromArgb(0)
        Else
            Using f As New System.Windows.Forms.ColorDialog
                f.Color = Me.highlightColorNP
                ' On cancel, the radio falls back to "select" only if no colour was stored before,
                ' so cancelling never leaves the colour radio checked with no colour.
                If f.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then
                    Me.nowPlayingHighlightSelect.Checked = (Me.highlightColorNP.ToArgb = 0)
                Else
                    Me.IsDirty = True
                    Me.highlightColorNP = f.Color
                End If
            End Using
        End If
        Me.SetHighlightFieldColors()
    End Sub

    ''' <summary>
    ''' Same flow as the now-playing colour click, working on the main panel's radios and
    ''' highlightColorMain.
    ''' </summary>
    Private Sub nowPlayingMainHighlightColour_Click(sender As Object, e As EventArgs)
        If Not Me.nowPlayingMainHighlightColour.Checked Then
            Me.IsDirty = True
            Me.highlightColorMain = Color.FromArgb(0)
        Else
            Using f As New System.Windows.Forms.ColorDialog
                f.Color = Me.highlightColorMain
                If f.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then
                    Me.nowPlayingMainHighlightSelect.Checked = (Me.highlightColorMain.ToArgb = 0)
                Else
                    Me.IsDirty = True
                    Me.highlightColorMain = f.Color
                End If
            End Using
        End If
        Me.SetHighlightFieldColors()
    End Sub

    ''' <summary>
    ''' With no custom colour (ARGB 0), a radio uses the theme's input-panel colours; otherwise its
    ''' foreground shows the chosen colour. Both radios are invalidated so the change is repainted
    ''' at once.
    ''' </summary>
    Private Sub SetHighlightFieldColors()
        If Me.highlightColorNP.ToArgb = 0 Then
            Me.nowPlayingHighlightColour.Colors = Settings.CurrentTheme.Colors.InputPanel
        Else
            Me.nowPlayingHighlightColour.Colors.Default.ForeColor = Me.highlightColorNP
        End If
        If Me.highlightColorMain.ToArgb = 0 Then
            Me.nowPlayingMainHighlightColour.Colors = Settings.CurrentTheme.Colors.InputPanel
        Else
            Me.nowPlayingMainHighlightColour.Colors.Default.ForeColor = Me.highlightColorMain
        End If
        Me.nowPlayingHighlightColour.Invalidate()
        Me.nowPlayingMainHighlightColour.Invalidate()
    End Sub

    ''' <summary>
    ''' The window choice applies only while auto-switching is enabled.
    ''' </summary>
    Private Sub nowPlayingSwitchEnable_CheckedChanged(sender As Object, e As EventArgs)
        Me.IsDirty = True
        Me.nowPlayingSwitchTo.Enabled = Me.nowPlayingSwitchEnabled.Checked
    End Sub

    ''' <summary>
    ''' The clear-list option has no dependent controls, so a click only marks the panel dirty.
    ''' </summary>
    Private Sub nowPlayingClearList_Click(sender As Object, e As EventArgs)
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' The queue-next note is shown only while index 1 (Queue Next) is selected.
    ''' </summary>
    Private Sub nowPlayingActionStarted_SelectedIndexChanged(sender As Object, e As EventArgs)
        Me.IsDirty = True
        Me.nowPlayingQueueNextMessage.Visible = (Me.nowPlayingActionStarted.SelectedIndex = 1)
    End Sub

    ''' <summary>
    ''' "Play album only" applies only to the clear-list-and-play-all reset action, so it is enabled
    ''' only while that radio is checked.
    ''' </summary>
    Private Sub nowPlayingClearListPlayAll_CheckedChanged(sender As Object, e As EventArgs)
        Me.IsDirty = True
        Me.nowPlayingPlayAlbumOnly.Enabled = Me.nowPlayingClearListPlayAll.Checked
    End Sub

    ''' <summary>
    ''' The retain-count box is editable only while removal of played tracks is on.
    ''' </summary>
    Private Sub nowPlayingRemovePlayed_CheckedChanged(sender As Object, e As EventArgs)
        Me.IsDirty = True
        Me.nowPlayingRemovePlayedCount.Enabled = Me.nowPlayingRemovePlayed.Checked
    End Sub

    ''' <summary>
    ''' Duration and inactive-only apply only when popups are enabled.
    ''' </summary>
    Private Sub popupEnabled_CheckedChanged(sender As Object, e As EventArgs)
        Me.IsDirty = True
        Me.popupOnlyWhenInactive.Enabled = Me.popupEnabled.Checked
        Me.popupDuration.Enabled = Me.popupEnabled.Checked
    End Sub

    Private Sub popupDuration_TextChanged(sender As Object, e As TextChangedEventArgs)
        Me.IsDirty = True
    End Sub

    Private Sub popupOnlyWhenInactive_CheckedChanged(sender As Object, e As EventArgs)
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' Opens the notification layout dialog near the panel's top-left corner. It does not set
    ''' IsDirty, so changes made there are not saved by UpdateConfiguration.
    ''' </summary>
    Private Sub popupLayoutButton_Click(sender As Object, e As EventArgs)
        Using dlg As New NowPlayingNotificationSettings(New Point(Me.Left + 10, Me.Top + 30))
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' The format box and its tag selector are enabled together, only while the custom title bar is
    ''' on.
    ''' </summary>
    Private Sub infoShowInTitleBar_CheckedChanged(sender As Object, e As EventArgs)
        Me.IsDirty = True
        Me.infoTitleBarFormat.Enabled = Me.infoShowInTitleBar.Checked
        Me.infoTitleBarFormat.Selector.Enabled = Me.infoShowInTitleBar.Checked
    End Sub

    Private Sub infoTitleBarFormat_TextChanged(sender As Object, e As TextChangedEventArgs)
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' The bias slider is editable only while the same-artist preference is selected.
    ''' </summary>
    Private Sub shuffleSameArtistPrefered_CheckedChanged(sender As Object, e As EventArgs)
        Me.IsDirty = True
        Me.shuffleSameArtistWeight.Enabled = Me.shuffleSameArtistPrefered.Checked
    End Sub

    ''' <summary>
    ''' Shuffling tracks within albums applies only when shuffling by album.
    ''' </summary>
    Private Sub shuffleGroupByAlbum_CheckedChanged(sender As Object, e As EventArgs)
        Me.IsDirty = True
        Me.shuffleAlbumTracks.Enabled = Me.shuffleGroupByAlbum.Checked
    End Sub

    ''' <summary>
    ''' Runs when the played-percent box loses focus. It acts only if the text was modified, and
    ''' then shows the information that last.fm scrobbling uses its own play-count rules.
    ''' </summary>
    Private Sub playCountPlayed_Leave(sender As Object, e As TextChangedEventArgs)
        If e.IsModified Then
            Me.IsDirty = True
            ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.Wlsetpcw", "When last.fm scrobbling is enabled, the play count will be incremented following last.fm rules ie. 50% or > 4 minutes play time"))
        End If
    End Sub

End Class
