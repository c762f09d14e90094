' Playback options page that copies settings into its controls when constructed and copies them
' back in Execute. The constructor themes and measures the labels, wires the enable-state and
' colour handlers, fills the combos, and then loads each setting. Execute reverses every one of
' those mappings, saves both format templates, and pushes the shuffle settings into
' NowPlayingQueue. The two colour fields carry pending colours between the colour radios, the
' swatch refresh and Execute, with ARGB 0 meaning no custom colour.
Partial Class PlaybackOptionsPanel
   ''' <summary>
   ''' The player text as it was last loaded or saved. Execute compares against it to decide whether
   ''' StatusReporter.iol must run.
   ''' </summary>
   Private _originalPlayerTextFormat As String
   ''' <summary>
   ''' A value of ARGB 0 means the default colour is selected. Any other value is the custom colour
   ''' shown on the custom radio.
   ''' </summary>
   Private _nowPlayingColour As Color
   Private _pictureColour As Color
   ''' <summary>
   ''' A single parser is shared by both format boxes. Each save parses into it and copies its Nodes
   ''' immediately.
   ''' </summary>
   Private ReadOnly _pathPattern As New PathPattern()

   Public Sub New()
      InitializeComponent()
      Localiser.ApplyTranslations("Sys", Me.Controls)
      ResizeAndTheme()
      _headerLabel1._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
      _queueNextNoteLabel._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
      _headerLabel2._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
      _headerLabel3._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
      _headerLabel1.Font = Fonts.BoldFont
      _headerLabel3.Font = Fonts.BoldFont
      _headerLabel2.Font = Fonts.BoldFont
      _trackLimitLabel._themeSet.hac.gyt = BarImageRenderer.SkinColors.xtk.hac.gyt
      _skipPrefixLabel._themeSet.hac.gyt = BarImageRenderer.SkinColors.xtk.hac.gyt
      _skipPercentLabel._themeSet.hac.gyt = BarImageRenderer.SkinColors.xtk.hac.gyt
      _skipSecsLabel._themeSet.hac.gyt = BarImageRenderer.SkinColors.xtk.hac.gyt
      _playPrefixLabel._themeSet.hac.gyt = BarImageRenderer.SkinColors.xtk.hac.gyt
      _playPercentLabel._themeSet.hac.gyt = BarImageRenderer.SkinColors.xtk.hac.gyt
      _playSecsLabel._themeSet.hac.gyt = BarImageRenderer.SkinColors.xtk.hac.gyt
      _playerTextFormatBox.SetCommandKind(CommandKind.NamingTemplate)
      _titleBarFormatBox.SetCommandKind(CommandKind.NamingTemplate)
      _queueNextNoteLabel.Font = Fonts.SmallFont
      Dim offset As Integer
      ' If the text start plus labelWidth (from FormBase.amoe) passes the stopped combo, both
      ' combos move right to one shared edge. For example, a label at 10 with width 120 and a
      ' combo at 100 moves both combos to 130.
      Dim labelWidth As Integer = FormBase.amoe(New TooltipControl() {_whenStoppedLabel, _whenPlayingLabel})
      If _whenStoppedLabel.LeftEdge + labelWidth > _whenStoppedActionCombo.LeftEdge Then
         _whenStoppedActionCombo.LeftEdge = _whenStoppedLabel.LeftEdge + labelWidth
         _whenPlayingActionCombo.LeftEdge = _whenStoppedActionCombo.LeftEdge
      End If
      HookChangeHandlers()
      _popupEnabledCheck.AddCheckedChanged(New EventHandler(AddressOf OnPopupEnabledChanged))
      AddHandler _popupSettingsButton.Click, AddressOf OnPopupSettingsClick
      _titleBarCheck.AddCheckedChanged(New EventHandler(AddressOf OnTitleBarCheckChanged))
      _nowPlayingColourCheck.AddCheckedChanged(New EventHandler(AddressOf OnNowPlayingColourCheckChanged))
      ' Unchecking selects the default radio and resets the pending colour to ARGB 0, so Execute
      ' saves no custom colour.
      _pictureColourCheck.AddCheckedChanged(New EventHandler(Sub(sender As Object, e As EventArgs)
                                                                _pictureColourPanel.EnabledFlag = _pictureColourCheck.Checked
                                                                If Not _pictureColourCheck.Checked Then
                                                                   _pictureDefaultColourRadio.aoju = True
                                                                   _pictureColour = Color.FromArgb(0)
                                                                   UpdateColourSwatches()
                                                                End If
                                                             End Sub))
      AddHandler _nowPlayingDefaultColourRadio.Click, AddressOf OnNowPlayingColourClick
      AddHandler _nowPlayingCustomColourRadio.Click, AddressOf OnNowPlayingColourClick
      AddHandler _pictureDefaultColourRadio.Click, AddressOf OnPictureColourClick
      AddHandler _pictureCustomColourRadio.Click, AddressOf OnPictureColourClick
      ' Changing the when-playing combo enables the note label only for Queue Next.
      _whenPlayingActionCombo.skk(New EventHandler(AddressOf OnWhenPlayingActionChanged))
      _playAllRadio.agsh(New EventHandler(AddressOf OnPlayAllCheckedChanged))
      _minimiseToPlayerCheck.AddCheckedChanged(New EventHandler(Sub(sender As Object, e As EventArgs)
                                                                   _minimiseTargetCombo.EnabledFlag = _minimiseToPlayerCheck.Checked
                                                                End Sub))
      _trackLimitCheck.AddCheckedChanged(New EventHandler(AddressOf OnTrackLimitCheckChanged))
      _artistRadio.agsh(New EventHandler(AddressOf OnArtistRadioCheckedChanged))
      _albumScopeCheck.AddCheckedChanged(New EventHandler(Sub(sender As Object, e As EventArgs)
                                                             _shuffleInAlbumCheck.EnabledFlag = _albumScopeCheck.Checked
                                                          End Sub))
      _playPercentText.ajym(New TextBoxControl.clc(AddressOf OnPlayPercentChanged))
      ' Both combos list Play Now, Queue Next and Queue Last in that order. Indexes 0, 1 and 2 are
      ' matched to QueueAction values in this constructor and in Execute.
      _whenStoppedActionCombo.slq()
      _whenStoppedActionCombo.sls()
      _whenStoppedActionCombo.slu(New String() {Localiser.GetText("Sys.msg.PlNo", "Play Now"), Localiser.GetText("Sys.msg.QuNe", "Queue Next"), Localiser.GetText("Sys.msg.QuLa", "Queue Last")})
      _whenStoppedActionCombo.slr()
      _whenPlayingActionCombo.slq()
      _whenPlayingActionCombo.sls()
      _whenPlayingActionCombo.slu(New String() {Localiser.GetText("Sys.msg.PlNo", "Play Now"), Localiser.GetText("Sys.msg.QuNe", "Queue Next"), Localiser.GetText("Sys.msg.QuLa", "Queue Last")})
      _whenPlayingActionCombo.slr()
      CType(_popupSettingsButton, TooltipControl).Font = Fonts.SmallFont
      FormBase.amof(New TooltipControl() {_titleBarCheck, _textScrollCheck}, New TooltipControl() {_titleBarFormatBox, _playerTextFormatBox})
      Dim defaultFormat As String
      ' Any action other than QueueNext or QueueLast shows as index 0, Play Now.
      Dim whenStopped As QueueAction = AppSettings.NowPlayingSettings.WhenStoppedAction
      Select Case whenStopped
         Case QueueAction.QueueNext
            _whenStoppedActionCombo.aoie = 1
         Case QueueAction.QueueLast
            _whenStoppedActionCombo.aoie = 2
         Case Else
            _whenStoppedActionCombo.aoie = 0
      End Select
      Select Case AppSettings.NowPlayingSettings.aedd
         Case QueueAction.QueueNext
            _whenPlayingActionCombo.aoie = 1
         Case QueueAction.QueueLast
            _whenPlayingActionCombo.aoie = 2
         Case Else
            _whenPlayingActionCombo.aoie = 0
      End Select
      _coversPlayDefaultsOffCheck.Checked = AppSettings.NowPlayingSettings.CoversPlayDefaultsOff
      ' Any other stored PlayAction falls back to the play-all radio.
      Select Case AppSettings.NowPlayingSettings.aede
         Case PlayAction.ClearListAndPlaySelected
            _playSelectedRadio.aoju = True
         Case PlayAction.ClearListAndPlayAlbum
            _playAlbumRadio.aoju = True
         Case PlayAction.QueueSelectedNextPlayNow
            _queueSelectedNextRadio.aoju = True
         Case Else
            _playAllRadio.aoju = True
      End Select
      ' The box sits flush against the check, and its caption sits 5 pixels after the box.
      CType(_trackLimitText, ScrollHost).LeftEdge = _trackLimitCheck.RightEdge
      _trackLimitLabel.LeftEdge = CType(_trackLimitText, ScrollHost).RightEdge + 5
      ' The stored limit is one more than the number shown, and 0 or less means the limit is off.
      ' A stored 6 shows as a checked box containing 5. A stored 0 shows unchecked with the
      ' placeholder 5.
      _trackLimitCheck.Checked = AppSettings.NowPlayingSettings.aedg > 0
      _trackLimitText.Text = If(AppSettings.NowPlayingSettings.aedg <= 0, "5", (AppSettings.NowPlayingSettings.aedg - 1).ToString())
      _clearListCheck.Checked = AppSettings.NowPlayingSettings.ClearList
      ' The check is on for any nonzero SwitchCompact. The same value then picks the combo index,
      ' and any value other than MiniPlayer or TheatreMode selects Compact Player.
      _minimiseToPlayerCheck.Checked = CInt(AppSettings.SwitchCompact) <> 0
      _minimiseTargetCombo.LeftEdge = _minimiseToPlayerCheck.RightEdge + 15
      _minimiseTargetCombo.slu(New String() {Localiser.GetText("Main.menu.CoPl", "Compact Player"), Localiser.GetText("Main.menu.MiPl", "Mini Player"), Localiser.GetText("TMP.msg.ThMode", "Theater Mode")})
      Select Case AppSettings.SwitchCompact
         Case TrayMinimiseTarget.MiniPlayer
            _minimiseTargetCombo.aoie = 1
         Case TrayMinimiseTarget.TheatreMode
            _minimiseTargetCombo.aoie = 2
         Case Else
            _minimiseTargetCombo.aoie = 0
      End Select
      _followCursorCheck.Checked = AppSettings.NowPlayingFollowCursor
      _rememberLastTrackCheck.Checked = AppSettings.RememberLastPlayedTrack
      ' The check is on when the akot flag is set or a custom colour exists. The default radio is
      ' chosen exactly when the stored colour is ARGB 0.
      _nowPlayingColour = SettingsHub.NowPlayingFormSettings.akou
      _nowPlayingColourCheck.Checked = SettingsHub.NowPlayingFormSettings.akot OrElse _nowPlayingColour.ToArgb() <> 0
      _nowPlayingColourPanel.LeftEdge = _nowPlayingColourCheck.RightEdge + 2
      _nowPlayingCustomColourRadio.LeftEdge = _nowPlayingDefaultColourRadio.RightEdge + 2
      _nowPlayingDefaultColourRadio.aoju = _nowPlayingColour.ToArgb() = 0
      _nowPlayingCustomColourRadio.aoju = _nowPlayingColour.ToArgb() <> 0
      _pictureColour = SettingsHub.NowPlayingPictureSettings.HighlightColour
      _pictureColourCheck.Checked = SettingsHub.NowPlayingPictureSettings.Follow OrElse _pictureColour.ToArgb() <> 0
      ' This panel is aligned from the now-playing check's right edge, so both colour panels line
      ' up.
      _pictureColourPanel.LeftEdge = _nowPlayingColourCheck.RightEdge + 2
      _pictureCustomColourRadio.LeftEdge = _pictureDefaultColourRadio.RightEdge + 2
      _pictureDefaultColourRadio.aoju = _pictureColour.ToArgb() = 0
      _pictureCustomColourRadio.aoju = _pictureColour.ToArgb() <> 0
      UpdateColourSwatches()
      _popupEnabledCheck.Checked = AppSettings.PlayerPopupSettings.PopupEnabled
      _textScrollCheck.Checked = SettingsHub.PlayerControlSettings.TextScroll
      ' Builds the default format "<artist> - <title>" from the current tag names. An empty stored
      ' template displays this default.
      defaultFormat = "<" & TagCache.GetTagName(MusicBee.Media.TagCode.Artist) & "> - <" & TagCache.GetTagName(MusicBee.Media.TagCode.Title) & ">"
      If SettingsHub.PlayerControlSettings.TextFormat.Nodes.Length = 0 Then
         CType(_playerTextFormatBox, TextBoxControl).Text = defaultFormat
      Else
         CType(_playerTextFormatBox, TextBoxControl).Text = SettingsHub.PlayerControlSettings.TextFormat.ToString()
      End If
      ' Only the player text is remembered as a baseline. The title bar text is not tracked for
      ' change notification.
      _originalPlayerTextFormat = CType(_playerTextFormatBox, TextBoxControl).Text
      _titleBarCheck.Checked = Settings.NowPlayingTitleBarEnabled
      If Settings.NowPlayingTitleFormat.Nodes.Length = 0 Then
         CType(_titleBarFormatBox, TextBoxControl).Text = defaultFormat
      Else
         CType(_titleBarFormatBox, TextBoxControl).Text = Settings.NowPlayingTitleFormat.ToString()
      End If
      _randomRadio.aoju = AppSettings.NowPlayingSettings.aect = PlaybackOrder.Random
      ' One radio covers both SameArtist and DifferentArtist; the bias slider chooses between them
      ' when saving.
      _artistRadio.aoju = AppSettings.NowPlayingSettings.aect = PlaybackOrder.SameArtist OrElse AppSettings.NowPlayingSettings.aect = PlaybackOrder.DifferentArtist
      _artistBiasSlider.LeftEdge = _artistRadio.RightEdge
      _artistBiasLabel.LeftEdge = _artistBiasSlider.RightEdge + 6
      ' Maps a bias in the range -1 to 1 onto a slider in the range 0 to 1, the inverse of
      ' Execute. For example, bias 0.2 becomes 0.6.
      _artistBiasSlider.Value = (AppSettings.NowPlayingSettings.ShuffleSameArtistBias + 1.0) / 2.0
      _higherRatingRadio.aoju = AppSettings.NowPlayingSettings.aect = PlaybackOrder.HigherRating
      _recentlyAddedRadio.aoju = AppSettings.NowPlayingSettings.aect = PlaybackOrder.RecentAdded
      Dim overflow As Integer
      ' Pulls both album checks left when the right one overflows the panel. A right edge of 520
      ' in a 500-wide panel gives an overflow of -20, so both checks move 20 pixels left.
      If _shuffleInAlbumCheck.RightEdge > Me.Width Then
         overflow = Me.Width - _shuffleInAlbumCheck.RightEdge
         _shuffleInAlbumCheck.LeftEdge += overflow
         _albumScopeCheck.LeftEdge += overflow
      End If
      _albumScopeCheck.Checked = AppSettings.NowPlayingSettings.aecs = TagGroup.Album
      _shuffleInAlbumCheck.Checked = AppSettings.NowPlayingSettings.ShuffleInAlbum
      ' The prefix labels start after the wider of the two caption labels, and the boxes start
      ' after the wider prefix. This keeps the skip row and the play row in matching columns.
      offset = _skipCaptionLabel.RightEdge
      If _playCaptionLabel.RightEdge > offset Then
         offset = _playCaptionLabel.RightEdge
      End If
      _skipPrefixLabel.LeftEdge = offset
      _playPrefixLabel.LeftEdge = offset
      offset = _skipPrefixLabel.RightEdge
      If _playPrefixLabel.RightEdge > offset Then
         offset = _playPrefixLabel.RightEdge
      End If
      CType(_skipPercentText, ScrollHost).LeftEdge = offset + 2
      _skipPercentLabel.LeftEdge = CType(_skipPercentText, ScrollHost).RightEdge + 5
      CType(_skipSecsText, ScrollHost).LeftEdge = _skipPercentLabel.RightEdge + 2
      _skipSecsLabel.LeftEdge = CType(_skipSecsText, ScrollHost).RightEdge + 5
      CType(_playPercentText, ScrollHost).LeftEdge = offset + 2
      _playPercentLabel.LeftEdge = CType(_playPercentText, ScrollHost).RightEdge + 5
      CType(_playSecsText, ScrollHost).LeftEdge = _playPercentLabel.RightEdge + 2
      _playSecsLabel.LeftEdge = CType(_playSecsText, ScrollHost).RightEdge + 5
      ' Play-count thresholds are shown unchanged; Execute parses them back.
      _skipPercentText.Text = AppSettings.PlayCountSettings.SkipPercent.ToString()
      _skipSecsText.Text = AppSettings.PlayCountSettings.SkipSecs.ToString()
      _playPercentText.Text = AppSettings.PlayCountSettings.adze.ToString()
      _playSecsText.Text = AppSettings.PlayCountSettings.PlaySecs.ToString()
   End Sub

   ''' <summary>
   ''' Writes every control back to settings, using the same index and radio mappings the
   ''' constructor used to load them.
   ''' </summary>
   Public Overrides Sub Execute()
      Dim defaultFormat As String
      Dim whenStoppedIndex As Integer = _whenStoppedActionCombo.aoie
      Select Case whenStoppedIndex
         Case 1
            AppSettings.NowPlayingSettings.WhenStoppedAction = QueueAction.QueueNext
         Case 2
            AppSettings.NowPlayingSettings.WhenStoppedAction = QueueAction.QueueLast
         Case Else
            AppSettings.NowPlayingSettings.WhenStoppedAction = QueueAction.PlayNow
      End Select
      Dim whenPlayingIndex As Integer = _whenPlayingActionCombo.aoie
      Select Case whenPlayingIndex
         Case 1
            AppSettings.NowPlayingSettings.aedd = QueueAction.QueueNext
         Case 2
            AppSettings.NowPlayingSettings.aedd = QueueAction.QueueLast
         Case Else
            AppSettings.NowPlayingSettings.aedd = QueueAction.PlayNow
      End Select
      ' The first checked radio wins; with none of the three checked, play-all is saved.
      Select Case True
         Case _playSelectedRadio.aoju
            AppSettings.NowPlayingSettings.aede = PlayAction.ClearListAndPlaySelected
         Case _playAlbumRadio.aoju
            AppSettings.NowPlayingSettings.aede = PlayAction.ClearListAndPlayAlbum
         Case _queueSelectedNextRadio.aoju
            AppSettings.NowPlayingSettings.aede = PlayAction.QueueSelectedNextPlayNow
         Case Else
            AppSettings.NowPlayingSettings.aede = PlayAction.ClearListAndPlayAll
      End Select
      AppSettings.NowPlayingSettings.CoversPlayDefaultsOff = _coversPlayDefaultsOffCheck.Checked
      Dim previousLimit As Integer = AppSettings.NowPlayingSettings.aedg
      ' TryParse writes straight into the setting and leaves 0 when the text does not parse. An
      ' unchecked box or unreadable text therefore turns the limit off.
      If Not _trackLimitCheck.Checked OrElse Not Integer.TryParse(_trackLimitText.Text, AppSettings.NowPlayingSettings.aedg) Then
         AppSettings.NowPlayingSettings.aedg = 0
      Else
         ' Adds back the one subtracted for display, so typing 5 stores 6. The queue is notified
         ' only when the new stored value differs from the old one.
         AppSettings.NowPlayingSettings.aedg += 1
         If AppSettings.NowPlayingSettings.aedg <> previousLimit Then
            NowPlayingQueue.NotifyIfChanged()
         End If
      End If
      AppSettings.NowPlayingSettings.ClearList = _clearListCheck.Checked
      ' With the check off, the combo is ignored and Taskbar is saved.
      If Not _minimiseToPlayerCheck.Checked Then
         AppSettings.SwitchCompact = TrayMinimiseTarget.Taskbar
      Else
         Select Case _minimiseTargetCombo.aoie
            Case 1
               AppSettings.SwitchCompact = TrayMinimiseTarget.MiniPlayer
            Case 2
               AppSettings.SwitchCompact = TrayMinimiseTarget.TheatreMode
            Case Else
               AppSettings.SwitchCompact = TrayMinimiseTarget.CompactPlayer
         End Select
      End If
      AppSettings.NowPlayingFollowCursor = _followCursorCheck.Checked
      AppSettings.RememberLastPlayedTrack = _rememberLastTrackCheck.Checked
      ' When checked with the default colour, the colour is saved as 0 and the flag as True. The
      ' constructor reads either the flag or a nonzero colour as checked, so that state survives a
      ' round trip.
      If Not _nowPlayingColourCheck.Checked Then
         SettingsHub.NowPlayingFormSettings.akou = Color.FromArgb(0)
         SettingsHub.NowPlayingFormSettings.akot = False
      Else
         SettingsHub.NowPlayingFormSettings.akou = _nowPlayingColour
         SettingsHub.NowPlayingFormSettings.akot = _nowPlayingColour.ToArgb() = 0
      End If
      If Not _pictureColourCheck.Checked Then
         SettingsHub.NowPlayingPictureSettings.HighlightColour = Color.FromArgb(0)
         SettingsHub.NowPlayingPictureSettings.Follow = False
      Else
         SettingsHub.NowPlayingPictureSettings.HighlightColour = _pictureColour
         SettingsHub.NowPlayingPictureSettings.Follow = _pictureColour.ToArgb() = 0
      End If
      AppSettings.PlayerPopupSettings.PopupEnabled = _popupEnabledCheck.Checked
      ' The change must be captured before TextScroll is overwritten on the next line.
      Dim scrollChanged As Boolean = Not (_textScrollCheck.Checked = SettingsHub.PlayerControlSettings.TextScroll)
      SettingsHub.PlayerControlSettings.TextScroll = _textScrollCheck.Checked
      defaultFormat = "<" & TagCache.GetTagName(MusicBee.Media.TagCode.Artist) & "> - <" & TagCache.GetTagName(MusicBee.Media.TagCode.Title) & ">"
      ' Text matching the default, ignoring case, is saved as an empty template. The page then
      ' rebuilds the default from the current tag names the next time it loads.
      If String.Compare(_playerTextFormatBox.Text, defaultFormat, StringComparison.OrdinalIgnoreCase) = 0 Then
         SettingsHub.PlayerControlSettings.TextFormat = New NamingTemplate()
      Else
         _pathPattern.Parse(_playerTextFormatBox.Text)
         SettingsHub.PlayerControlSettings.TextFormat = New NamingTemplate(_pathPattern.Nodes)
      End If
      ' StatusReporter.iol runs only when scrolling was toggled or the player text changed. Moving
      ' the baseline first stops a second Execute from repeating the call.
      If scrollChanged OrElse _playerTextFormatBox.Text <> _originalPlayerTextFormat Then
         _originalPlayerTextFormat = _playerTextFormatBox.Text
         StatusReporter.iol()
      End If
      Settings.NowPlayingTitleBarEnabled = _titleBarCheck.Checked
      If String.Compare(_titleBarFormatBox.Text, defaultFormat, StringComparison.OrdinalIgnoreCase) = 0 Then
         Settings.NowPlayingTitleFormat = New NamingTemplate()
      Else
         _pathPattern.Parse(_titleBarFormatBox.Text)
         Settings.NowPlayingTitleFormat = New NamingTemplate(_pathPattern.Nodes)
      End If
      Select Case True
         Case _artistRadio.aoju
            ' A slider below the midpoint saves DifferentArtist; 0.5 and above saves SameArtist.
            ' For example, 0.3 gives DifferentArtist.
            If _artistBiasSlider.Value < 0.5 Then
               AppSettings.NowPlayingSettings.aect = PlaybackOrder.DifferentArtist
            Else
               AppSettings.NowPlayingSettings.aect = PlaybackOrder.SameArtist
            End If
         Case _higherRatingRadio.aoju
            AppSettings.NowPlayingSettings.aect = PlaybackOrder.HigherRating
         Case _recentlyAddedRadio.aoju
            AppSettings.NowPlayingSettings.aect = PlaybackOrder.RecentAdded
         Case Else
            AppSettings.NowPlayingSettings.aect = PlaybackOrder.Random
      End Select
      ' Maps the slider back into the range -1 to 1. For example, 0.75 gives a bias of 0.5.
      AppSettings.NowPlayingSettings.ShuffleSameArtistBias = _artistBiasSlider.Value * 2.0 - 1.0
      AppSettings.NowPlayingSettings.aecs = If(_albumScopeCheck.Checked, TagGroup.Album, TagGroup.None)
      AppSettings.NowPlayingSettings.ShuffleInAlbum = _shuffleInAlbumCheck.Checked
      ' Pushes the saved shuffle settings into the live queue. SetCrossfadeProgress receives the
      ' negated bias.
      NowPlayingQueue.SetShuffleMode(AppSettings.NowPlayingSettings.aect)
      NowPlayingQueue.SetCrossfadeProgress(-AppSettings.NowPlayingSettings.ShuffleSameArtistBias)
      NowPlayingQueue.SetRandomScope(AppSettings.NowPlayingSettings.aecs)
      NowPlayingQueue.SetRandomFlag(AppSettings.NowPlayingSettings.ShuffleInAlbum)
      ' A failed parse writes 0 into the setting instead of keeping the old value.
      Integer.TryParse(_skipPercentText.Text, AppSettings.PlayCountSettings.SkipPercent)
      Integer.TryParse(_skipSecsText.Text, AppSettings.PlayCountSettings.SkipSecs)
      Integer.TryParse(_playPercentText.Text, AppSettings.PlayCountSettings.adze)
      Integer.TryParse(_playSecsText.Text, AppSettings.PlayCountSettings.PlaySecs)
   End Sub

   Private Sub OnNowPlayingColourCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
      _nowPlayingColourPanel.EnabledFlag = _nowPlayingColourCheck.Checked
      If Not _nowPlayingColourCheck.Checked Then
         _nowPlayingDefaultColourRadio.aoju = True
         _nowPlayingColour = Color.FromArgb(0)
         UpdateColourSwatches()
      End If
   End Sub

   Private Sub OnPictureColourCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
      _pictureColourPanel.EnabledFlag = _pictureColourCheck.Checked
      If Not _pictureColourCheck.Checked Then
         _pictureDefaultColourRadio.aoju = True
         _pictureColour = Color.FromArgb(0)
         UpdateColourSwatches()
      End If
   End Sub

   ''' <summary>
   ''' Selecting the default radio clears the custom colour. Selecting the custom radio opens a
   ''' colour dialog seeded with the current colour. Cancelling returns to the default radio only if
   ''' no custom colour existed before. Confirming stores the chosen colour and marks the page
   ''' dirty.
   ''' </summary>
   Private Sub OnNowPlayingColourClick(ByVal sender As Object, ByVal e As EventArgs)
      If Not _nowPlayingCustomColourRadio.aoju Then
         SetDirty(True)
         _nowPlayingColour = Color.FromArgb(0)
      Else
         Using dialog As New ColorDialog()
            dialog.Color = _nowPlayingColour
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
               _nowPlayingDefaultColourRadio.aoju = _nowPlayingColour.ToArgb() = 0
            Else
               SetDirty(True)
               _nowPlayingColour = dialog.Color
            End If
         End Using
      End If
      UpdateColourSwatches()
   End Sub

   ''' <summary>
   ''' Same flow as the now-playing colour radios, applied to the picture highlight colour.
   ''' </summary>
   Private Sub OnPictureColourClick(ByVal sender As Object, ByVal e As EventArgs)
      If Not _pictureCustomColourRadio.aoju Then
         SetDirty(True)
         _pictureColour = Color.FromArgb(0)
      Else
         Using dialog As New ColorDialog()
            dialog.Color = _pictureColour
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
               _pictureDefaultColourRadio.aoju = _pictureColour.ToArgb() = 0
            Else
               SetDirty(True)
               _pictureColour = dialog.Color
            End If
         End Using
      End If
      UpdateColourSwatches()
   End Sub

   ''' <summary>
   ''' A swatch with no custom colour is given the SkinColors.xtk theme set; otherwise its hac.gyt
   ''' is set to the chosen colour. Both swatches are repainted either way.
   ''' </summary>
   Private Sub UpdateColourSwatches()
      If _nowPlayingColour.ToArgb() = 0 Then
         _nowPlayingCustomColourRadio._themeSet = BarImageRenderer.SkinColors.xtk
      Else
         _nowPlayingCustomColourRadio._themeSet.hac.gyt = _nowPlayingColour
      End If
      If _pictureColour.ToArgb() = 0 Then
         _pictureCustomColourRadio._themeSet = BarImageRenderer.SkinColors.xtk
      Else
         _pictureCustomColourRadio._themeSet.hac.gyt = _pictureColour
      End If
      _nowPlayingCustomColourRadio.Invalidate()
      _pictureCustomColourRadio.Invalidate()
   End Sub

   Private Sub OnMinimiseCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
      _minimiseTargetCombo.EnabledFlag = _minimiseToPlayerCheck.Checked
   End Sub

   Private Sub OnWhenPlayingActionChanged(ByVal sender As Object, ByVal e As EventArgs)
      _queueNextNoteLabel.SetEnabled(_whenPlayingActionCombo.aoie = 1)
   End Sub

   Private Sub OnPlayAllCheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
      _coversPlayDefaultsOffCheck.EnabledFlag = _playAllRadio.aoju
   End Sub

   Private Sub OnTrackLimitCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
      _trackLimitText.EnabledFlag = _trackLimitCheck.Checked
   End Sub

   Private Sub OnPopupEnabledChanged(ByVal sender As Object, ByVal e As EventArgs)
      _popupSettingsButton.EnabledFlag = _popupEnabledCheck.Checked
   End Sub

   ''' <summary>
   ''' The notification dialog opens 10 pixels right of and 30 pixels below the parent form's
   ''' corner. It is disposed even if ShowModal throws.
   ''' </summary>
   Private Sub OnPopupSettingsClick(ByVal sender As Object, ByVal e As EventArgs)
      Dim parentLocation As Point = Me.ParentForm.Location
      Dim dialog As New NowPlayingNotificationDialog(New Point(parentLocation.X + 10, parentLocation.Y + 30))
      Try
         dialog.ShowModal(Me)
      Finally
         dialog.Dispose()
      End Try
   End Sub

   ''' <summary>
   ''' Every toggle marks the page dirty. The format box and its ajxr companion follow the check.
   ''' </summary>
   Private Sub OnTitleBarCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
      SetDirty(True)
      CType(_titleBarFormatBox, TextBoxControl).EnabledFlag = _titleBarCheck.Checked
      _titleBarFormatBox.ajxr.EnabledFlag = _titleBarCheck.Checked
   End Sub

   Private Sub OnArtistRadioCheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
      _artistBiasSlider.EnabledFlag = _artistRadio.aoju
   End Sub

   Private Sub OnAlbumScopeCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
      _shuffleInAlbumCheck.EnabledFlag = _albumScopeCheck.Checked
   End Sub

   Private Sub OnPlayPercentChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
      ' Unchanged input does nothing. A real change marks the page dirty and tells the user that
      ' the last.fm rules govern play counts while scrobbling is on.
      If e.IsChanged() Then
         SetDirty(True)
         MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.Wlsetpcw", "When last.fm scrobbling is enabled, the play count will be incremented following last.fm rules ie. 50% or > 4 minutes play time"))
      End If
   End Sub
End Class
