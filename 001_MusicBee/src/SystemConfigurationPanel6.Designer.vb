<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SystemConfigurationPanel6
    Inherits Controls.SettingsPanel

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.nowPlayingSwitchTo = New Controls.ComboBox()
        Me.nowPlayingSwitchEnabled = New Controls.CheckBox()
        Me.nowPlayingMainHighlightOptions = New Controls.Panel()
        Me.nowPlayingMainHighlightSelect = New Controls.RadioButton()
        Me.nowPlayingMainHighlightColour = New Controls.RadioButton()
        Me.nowPlayingHighlightOptions = New Controls.Panel()
        Me.nowPlayingHighlightSelect = New Controls.RadioButton()
        Me.nowPlayingHighlightColour = New Controls.RadioButton()
        Me.playCountPlayedLabel3 = New Controls.Label()
        Me.playCountPlayedSecs = New Controls.TextBox()
        Me.playCountPlayedLabel2 = New Controls.Label()
        Me.playCountPlayedPercent = New Controls.TextBox()
        Me.playCountSkippedLabel3 = New Controls.Label()
        Me.playCountSkippedSecs = New Controls.TextBox()
        Me.playCountSkippedLabel2 = New Controls.Label()
        Me.playCountSkippedPercent = New Controls.TextBox()
        Me.popupLayoutButton = New Controls.Button()
        Me.popupOnlyWhenInactive = New Controls.CheckBox()
        Me.popupDurationLabel = New Controls.Label()
        Me.popupDuration = New Controls.TextBox()
        Me.nowPlayingMainHighlight = New Controls.CheckBox()
        Me.playbackHeader = New Controls.Label()
        Me.nowPlayingFollowCursor = New Controls.CheckBox()
        Me.playCountPlayP1Label = New Controls.Label()
        Me.playbackDisplayLine = New Controls.Line()
        Me.playCountPlayedLabel = New Controls.Label()
        Me.shuffleRecentlyAddedPrefered = New Controls.RadioButton()
        Me.shuffleAlbumTracks = New Controls.CheckBox()
        Me.shuffleHeader = New Controls.Label()
        Me.shuffleGroupByAlbum = New Controls.CheckBox()
        Me.shuffleLine = New Controls.Line()
        Me.shuffleRandom = New Controls.RadioButton()
        Me.shuffleSameArtistPreferedLabel2 = New Controls.Label()
        Me.shuffleHigherRatingPrefered = New Controls.RadioButton()
        Me.shuffleSameArtistWeight = New Controls.Tracker()
        Me.shuffleSameArtistPrefered = New Controls.RadioButton()
        Me.playCountSkipP1Label = New Controls.Label()
        Me.playCountSkippedLabel = New Controls.Label()
        Me.nowPlayingHighlight = New Controls.CheckBox()
        Me.nowPlayingRemovePlayedCount = New Controls.TextBox()
        Me.nowPlayingRemovePlayedLabel = New Controls.Label()
        Me.nowPlayingRemovePlayed = New Controls.CheckBox()
        Me.nowPlayingClearList = New Controls.CheckBox()
        Me.nowPlayingQueueNextMessage = New Controls.Label()
        Me.nowPlayingQueueSelected = New Controls.RadioButton()
        Me.nowPlayingClearListPlaySelected = New Controls.RadioButton()
        Me.nowPlayingClearListPlayAll = New Controls.RadioButton()
        Me.nowPlayingPlayNowLabel = New Controls.Label()
        Me.nowPlayingActionLabel = New Controls.Label()
        Me.nowPlayingHeader = New Controls.Label()
        Me.nowPlayingLine = New Controls.Line()
        Me.nowPlayingActionStarted = New Controls.ComboBox()
        Me.nowPlayingActionStopped = New Controls.ComboBox()
        Me.nowPlayingActionStartedLabel = New Controls.Label()
        Me.nowPlayingActionStoppedLabel = New Controls.Label()
        Me.popupEnabled = New Controls.CheckBox()
        Me.infoScrollPlayerAs = New Controls.TemplateBuilderTextBox()
        Me.infoTitleBarFormat = New Controls.TemplateBuilderTextBox()
        Me.infoShowInTitleBar = New Controls.CheckBox()
        Me.infoScrollPlayer = New Controls.CheckBox()
        Me.nowPlayingClearListPlayAlbum = New Controls.RadioButton()
        Me.nowPlayingPlayAlbumOnly = New Controls.CheckBox()
        Me.nowPlayingMainHighlightOptions.SuspendLayout()
        Me.nowPlayingHighlightOptions.SuspendLayout()
        Me.SuspendLayout()
        Me.nowPlayingSwitchTo.Bounds = New System.Drawing.Rectangle(234, 366, 125, 19)
        Me.nowPlayingSwitchTo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.nowPlayingSwitchTo.Enabled = False
        Me.nowPlayingSwitchTo.Name = "nowPlayingSwitchTo"
        Me.nowPlayingSwitchTo.TabIndex = 202
        Me.nowPlayingSwitchEnabled.Bounds = New System.Drawing.Rectangle(32, 368, 192, 13)
        Me.nowPlayingSwitchEnabled.Name = "nowPlayingSwitchEnabled"
        Me.nowPlayingSwitchEnabled.TabIndex = 201
        Me.nowPlayingSwitchEnabled.Text = "switch player when playback starts:"
        Me.nowPlayingMainHighlightOptions.Bounds = New System.Drawing.Rectangle(299, 427, 193, 20)
        Me.nowPlayingMainHighlightOptions.Controls.Add(Me.nowPlayingMainHighlightSelect)
        Me.nowPlayingMainHighlightOptions.Controls.Add(Me.nowPlayingMainHighlightColour)
        Me.nowPlayingMainHighlightOptions.Enabled = False
        Me.nowPlayingMainHighlightOptions.Name = "nowPlayingMainHighlightOptions"
        Me.nowPlayingMainHighlightOptions.TabIndex = 208
        Me.nowPlayingMainHighlightOptions.TabStop = False
        Me.nowPlayingMainHighlightSelect.Bounds = New System.Drawing.Rectangle(0, 0, 80, 13)
        Me.nowPlayingMainHighlightSelect.GroupId = 4
        Me.nowPlayingMainHighlightSelect.Name = "nowPlayingMainHighlightSelect"
        Me.nowPlayingMainHighlightSelect.TabIndex = 1
        Me.nowPlayingMainHighlightSelect.Text = "select track"
        Me.nowPlayingMainHighlightColour.Bounds = New System.Drawing.Rectangle(80, 0, 68, 13)
        Me.nowPlayingMainHighlightColour.GroupId = 4
        Me.nowPlayingMainHighlightColour.Name = "nowPlayingMainHighlightColour"
        Me.nowPlayingMainHighlightColour.TabIndex = 2
        Me.nowPlayingMainHighlightColour.Text = "color text"
        Me.nowPlayingHighlightOptions.Bounds = New System.Drawing.Rectangle(299, 409, 193, 20)
        Me.nowPlayingHighlightOptions.Controls.Add(Me.nowPlayingHighlightSelect)
        Me.nowPlayingHighlightOptions.Controls.Add(Me.nowPlayingHighlightColour)
        Me.nowPlayingHighlightOptions.Enabled = False
        Me.nowPlayingHighlightOptions.Name = "nowPlayingHighlightOptions"
        Me.nowPlayingHighlightOptions.TabIndex = 206
        Me.nowPlayingHighlightOptions.TabStop = False
        Me.nowPlayingHighlightSelect.Bounds = New System.Drawing.Rectangle(0, 0, 80, 13)
        Me.nowPlayingHighlightSelect.GroupId = 3
        Me.nowPlayingHighlightSelect.Name = "nowPlayingHighlightSelect"
        Me.nowPlayingHighlightSelect.TabIndex = 1
        Me.nowPlayingHighlightSelect.Text = "select track"
        Me.nowPlayingHighlightColour.Bounds = New System.Drawing.Rectangle(80, 0, 68, 13)
        Me.nowPlayingHighlightColour.GroupId = 3
        Me.nowPlayingHighlightColour.Name = "nowPlayingHighlightColour"
        Me.nowPlayingHighlightColour.TabIndex = 2
        Me.nowPlayingHighlightColour.Text = "color text"
        Me.playCountPlayedLabel3.Bounds = New System.Drawing.Rectangle(342, 543, 47, 13)
        Me.playCountPlayedLabel3.Name = "playCountPlayedLabel3"
        Me.playCountPlayedLabel3.Text = "seconds"
        Me.playCountPlayedSecs.Bounds = New System.Drawing.Rectangle(308, 541, 28, 19)
        Me.playCountPlayedSecs.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.playCountPlayedSecs.MaxLength = 4
        Me.playCountPlayedSecs.Name = "playCountPlayedSecs"
        Me.playCountPlayedSecs.TabIndex = 223
        Me.playCountPlayedLabel2.Bounds = New System.Drawing.Rectangle(201, 543, 100, 13)
        Me.playCountPlayedLabel2.Name = "playCountPlayedLabel2"
        Me.playCountPlayedLabel2.Text = "% of track played or"
        Me.playCountPlayedPercent.Bounds = New System.Drawing.Rectangle(171, 541, 25, 19)
        Me.playCountPlayedPercent.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.playCountPlayedPercent.MaxLength = 2
        Me.playCountPlayedPercent.Name = "playCountPlayedPercent"
        Me.playCountPlayedPercent.TabIndex = 222
        Me.playCountSkippedLabel3.Bounds = New System.Drawing.Rectangle(342, 522, 47, 13)
        Me.playCountSkippedLabel3.Name = "playCountSkippedLabel3"
        Me.playCountSkippedLabel3.Text = "seconds"
        Me.playCountSkippedSecs.Bounds = New System.Drawing.Rectangle(308, 520, 28, 19)
        Me.playCountSkippedSecs.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.playCountSkippedSecs.MaxLength = 4
        Me.playCountSkippedSecs.Name = "playCountSkippedSecs"
        Me.playCountSkippedSecs.TabIndex = 221
        Me.playCountSkippedLabel2.Bounds = New System.Drawing.Rectangle(201, 522, 100, 13)
        Me.playCountSkippedLabel2.Name = "playCountSkippedLabel2"
        Me.playCountSkippedLabel2.Text = "% of track played or"
        Me.playCountSkippedPercent.Bounds = New System.Drawing.Rectangle(171, 520, 25, 19)
        Me.playCountSkippedPercent.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.playCountSkippedPercent.MaxLength = 2
        Me.playCountSkippedPercent.Name = "playCountSkippedPercent"
        Me.playCountSkippedPercent.TabIndex = 220
        Me.popupLayoutButton.Bounds = New System.Drawing.Rectangle(405, 451, 64, 19)
        Me.popupLayoutButton.Name = "popupLayoutButton"
        Me.popupLayoutButton.Text = "Customise"
        Me.popupOnlyWhenInactive.Bounds = New System.Drawing.Rectangle(248, 453, 113, 13)
        Me.popupOnlyWhenInactive.Enabled = False
        Me.popupOnlyWhenInactive.Name = "popupOnlyWhenInactive"
        Me.popupOnlyWhenInactive.TabIndex = 212
        Me.popupOnlyWhenInactive.Text = "only when inactive"
        Me.popupDurationLabel.Bounds = New System.Drawing.Rectangle(195, 453, 47, 13)
        Me.popupDurationLabel.Name = "popupDurationLabel"
        Me.popupDurationLabel.Text = "seconds"
        Me.popupDuration.Bounds = New System.Drawing.Rectangle(165, 451, 25, 19)
        Me.popupDuration.EditMask = MusicBee.Controls.StandardEditMask.Double
        Me.popupDuration.Enabled = False
        Me.popupDuration.Name = "popupDuration"
        Me.popupDuration.TabIndex = 211
        Me.nowPlayingMainHighlight.Bounds = New System.Drawing.Rectangle(31, 427, 213, 13)
        Me.nowPlayingMainHighlight.Name = "nowPlayingMainHighlight"
        Me.nowPlayingMainHighlight.TabIndex = 207
        Me.nowPlayingMainHighlight.Text = "highlight playing track in the main panel:"
        Me.playbackHeader.Bounds = New System.Drawing.Rectangle(24, 345, 62, 13)
        Me.playbackHeader.Name = "playbackHeader"
        Me.playbackHeader.Text = "  playback  "
        Me.nowPlayingFollowCursor.Bounds = New System.Drawing.Rectangle(31, 386, 135, 13)
        Me.nowPlayingFollowCursor.Name = "nowPlayingFollowCursor"
        Me.nowPlayingFollowCursor.TabIndex = 203
        Me.nowPlayingFollowCursor.Text = "playback follows cursor"
        Me.playCountPlayP1Label.Bounds = New System.Drawing.Rectangle(31, 543, 74, 13)
        Me.playCountPlayP1Label.Name = "playCountPlayP1Label"
        Me.playCountPlayP1Label.Text = "play count +1:"
        Me.playbackDisplayLine.Bounds = New System.Drawing.Rectangle(11, 354, 470, 1)
        Me.playbackDisplayLine.Name = "playbackDisplayLine"
        Me.playCountPlayedLabel.Bounds = New System.Drawing.Rectangle(111, 543, 54, 13)
        Me.playCountPlayedLabel.Name = "playCountPlayedLabel"
        Me.playCountPlayedLabel.Text = "more than"
        Me.shuffleRecentlyAddedPrefered.Bounds = New System.Drawing.Rectangle(32, 316, 172, 13)
        Me.shuffleRecentlyAddedPrefered.GroupId = 2
        Me.shuffleRecentlyAddedPrefered.Name = "shuffleRecentlyAddedPrefered"
        Me.shuffleRecentlyAddedPrefered.TabIndex = 104
        Me.shuffleRecentlyAddedPrefered.Text = "recently added tracks preferred"
        Me.shuffleAlbumTracks.Bounds = New System.Drawing.Rectangle(322, 282, 119, 13)
        Me.shuffleAlbumTracks.Enabled = False
        Me.shuffleAlbumTracks.Name = "shuffleAlbumTracks"
        Me.shuffleAlbumTracks.TabIndex = 106
        Me.shuffleAlbumTracks.Text = "shuffle album tracks"
        Me.shuffleHeader.Bounds = New System.Drawing.Rectangle(24, 246, 83, 13)
        Me.shuffleHeader.Name = "shuffleHeader"
        Me.shuffleHeader.Text = "  shuffle settings"
        Me.shuffleGroupByAlbum.Bounds = New System.Drawing.Rectangle(304, 265, 98, 13)
        Me.shuffleGroupByAlbum.Name = "shuffleGroupByAlbum"
        Me.shuffleGroupByAlbum.TabIndex = 105
        Me.shuffleGroupByAlbum.Text = "select by album"
        Me.shuffleLine.Bounds = New System.Drawing.Rectangle(11, 255, 470, 1)
        Me.shuffleLine.Name = "shuffleLine"
        Me.shuffleRandom.Bounds = New System.Drawing.Rectangle(32, 265, 60, 13)
        Me.shuffleRandom.GroupId = 2
        Me.shuffleRandom.Name = "shuffleRandom"
        Me.shuffleRandom.TabIndex = 100
        Me.shuffleRandom.Text = "random"
        Me.shuffleSameArtistPreferedLabel2.Bounds = New System.Drawing.Rectangle(186, 282, 62, 13)
        Me.shuffleSameArtistPreferedLabel2.Enabled = False
        Me.shuffleSameArtistPreferedLabel2.Name = "shuffleSameArtistPreferedLabel2"
        Me.shuffleSameArtistPreferedLabel2.Text = "/same artist"
        Me.shuffleHigherRatingPrefered.Bounds = New System.Drawing.Rectangle(32, 299, 158, 13)
        Me.shuffleHigherRatingPrefered.GroupId = 2
        Me.shuffleHigherRatingPrefered.Name = "shuffleHigherRatingPrefered"
        Me.shuffleHigherRatingPrefered.TabIndex = 103
        Me.shuffleHigherRatingPrefered.Text = "higher rated tracks preferred"
        Me.shuffleSameArtistWeight.Bounds = New System.Drawing.Rectangle(107, 285, 70, 11)
        Me.shuffleSameArtistWeight.ButtonSize = New System.Drawing.Size(8, 11)
        Me.shuffleSameArtistWeight.Enabled = False
        Me.shuffleSameArtistWeight.Name = "shuffleSameArtistWeight"
        DirectCast(Me.shuffleSameArtistWeight, System.Windows.Forms.Control).TabIndex = 0
        DirectCast(Me.shuffleSameArtistWeight, System.Windows.Forms.Control).TabStop = False
        Me.shuffleSameArtistPrefered.Bounds = New System.Drawing.Rectangle(32, 282, 68, 13)
        Me.shuffleSameArtistPrefered.GroupId = 2
        Me.shuffleSameArtistPrefered.Name = "shuffleSameArtistPrefered"
        Me.shuffleSameArtistPrefered.TabIndex = 101
        Me.shuffleSameArtistPrefered.Text = "different/"
        Me.playCountSkipP1Label.Bounds = New System.Drawing.Rectangle(31, 522, 74, 13)
        Me.playCountSkipP1Label.Name = "playCountSkipP1Label"
        Me.playCountSkipP1Label.Text = "skip count +1:"
        Me.playCountSkippedLabel.Bounds = New System.Drawing.Rectangle(111, 522, 49, 13)
        Me.playCountSkippedLabel.Name = "playCountSkippedLabel"
        Me.playCountSkippedLabel.Text = "less than"
        Me.nowPlayingHighlight.Bounds = New System.Drawing.Rectangle(31, 409, 256, 13)
        Me.nowPlayingHighlight.Name = "nowPlayingHighlight"
        Me.nowPlayingHighlight.TabIndex = 205
        Me.nowPlayingHighlight.Text = "highlight playing track in the playing tracks panel:"
        Me.nowPlayingRemovePlayedCount.Bounds = New System.Drawing.Rectangle(234, 214, 25, 19)
        Me.nowPlayingRemovePlayedCount.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.nowPlayingRemovePlayedCount.Enabled = False
        Me.nowPlayingRemovePlayedCount.MaxLength = 2
        Me.nowPlayingRemovePlayedCount.Name = "nowPlayingRemovePlayedCount"
        Me.nowPlayingRemovePlayedCount.TabIndex = 18
        Me.nowPlayingRemovePlayedLabel.Bounds = New System.Drawing.Rectangle(265, 216, 36, 13)
        Me.nowPlayingRemovePlayedLabel.Name = "nowPlayingRemovePlayedLabel"
        Me.nowPlayingRemovePlayedLabel.Text = "tracks"
        Me.nowPlayingRemovePlayed.Bounds = New System.Drawing.Rectangle(31, 216, 185, 13)
        Me.nowPlayingRemovePlayed.Name = "nowPlayingRemovePlayed"
        Me.nowPlayingRemovePlayed.TabIndex = 17
        Me.nowPlayingRemovePlayed.Text = "prune played tracks: keep the last"
        Me.nowPlayingClearList.Bounds = New System.Drawing.Rectangle(31, 196, 298, 13)
        Me.nowPlayingClearList.Name = "nowPlayingClearList"
        Me.nowPlayingClearList.TabIndex = 16
        Me.nowPlayingClearList.Text = "clear playing tracks list and current playing track on restart"
        Me.nowPlayingQueueNextMessage.AutoSize = False
        Me.nowPlayingQueueNextMessage.Bounds = New System.Drawing.Rectangle(308, 58, 173, 80)
        Me.nowPlayingQueueNextMessage.Name = "nowPlayingQueueNextMessage"
        Me.nowPlayingQueueNextMessage.Text = "tracks added using Queue Next are always played in sequence - even when Shuffle is enabled (use Queue Last instead)"
        Me.nowPlayingQueueNextMessage.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.nowPlayingQueueNextMessage.TextTrimStyle = TextTrimStyle.WordBreak
        Me.nowPlayingQueueNextMessage.Visible = False
        Me.nowPlayingQueueSelected.Bounds = New System.Drawing.Rectangle(53, 173, 219, 13)
        Me.nowPlayingQueueSelected.GroupId = 1
        Me.nowPlayingQueueSelected.Name = "nowPlayingQueueSelected"
        Me.nowPlayingQueueSelected.TabIndex = 14
        Me.nowPlayingQueueSelected.Text = "queue selected tracks next and play now"
        Me.nowPlayingClearListPlaySelected.Bounds = New System.Drawing.Rectangle(53, 105, 203, 13)
        Me.nowPlayingClearListPlaySelected.GroupId = 1
        Me.nowPlayingClearListPlaySelected.Name = "nowPlayingClearListPlaySelected"
        Me.nowPlayingClearListPlaySelected.TabIndex = 10
        Me.nowPlayingClearListPlaySelected.Text = "clear list and play selected tracks only"
        Me.nowPlayingClearListPlayAll.Bounds = New System.Drawing.Rectangle(53, 139, 151, 13)
        Me.nowPlayingClearListPlayAll.GroupId = 1
        Me.nowPlayingClearListPlayAll.Name = "nowPlayingClearListPlayAll"
        Me.nowPlayingClearListPlayAll.TabIndex = 12
        Me.nowPlayingClearListPlayAll.Text = "clear list and play all tracks"
        Me.nowPlayingPlayNowLabel.Bounds = New System.Drawing.Rectangle(31, 89, 91, 13)
        Me.nowPlayingPlayNowLabel.Name = "nowPlayingPlayNowLabel"
        Me.nowPlayingPlayNowLabel.Text = "'Play Now' action:"
        Me.nowPlayingActionLabel.Bounds = New System.Drawing.Rectangle(31, 26, 223, 13)
        Me.nowPlayingActionLabel.Name = "nowPlayingActionLabel"
        Me.nowPlayingActionLabel.Text = "action when adding tracks using double-click:"
        Me.nowPlayingHeader.Bounds = New System.Drawing.Rectangle(24, 6, 99, 13)
        Me.nowPlayingHeader.Name = "nowPlayingHeader"
        Me.nowPlayingHeader.Text = "  playing tracks list  "
        Me.nowPlayingLine.Bounds = New System.Drawing.Rectangle(11, 15, 470, 1)
        Me.nowPlayingLine.Name = "nowPlayingLine"
        Me.nowPlayingActionStarted.Bounds = New System.Drawing.Rectangle(165, 66, 125, 19)
        Me.nowPlayingActionStarted.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.nowPlayingActionStarted.Name = "nowPlayingActionStarted"
        Me.nowPlayingActionStarted.TabIndex = 4
        Me.nowPlayingActionStopped.Bounds = New System.Drawing.Rectangle(165, 45, 125, 19)
        Me.nowPlayingActionStopped.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.nowPlayingActionStopped.Name = "nowPlayingActionStopped"
        Me.nowPlayingActionStopped.TabIndex = 2
        Me.nowPlayingActionStartedLabel.Bounds = New System.Drawing.Rectangle(31, 68, 122, 13)
        Me.nowPlayingActionStartedLabel.Name = "nowPlayingActionStartedLabel"
        Me.nowPlayingActionStartedLabel.Text = "when tracks are playing:"
        Me.nowPlayingActionStoppedLabel.Bounds = New System.Drawing.Rectangle(31, 47, 112, 13)
        Me.nowPlayingActionStoppedLabel.Name = "nowPlayingActionStoppedLabel"
        Me.nowPlayingActionStoppedLabel.Text = "if playback is stopped:"
        Me.popupEnabled.Bounds = New System.Drawing.Rectangle(31, 453, 101, 13)
        Me.popupEnabled.Name = "popupEnabled"
        Me.popupEnabled.TabIndex = 210
        Me.popupEnabled.Text = "show popup for:"
        Me.infoScrollPlayerAs.Bounds = New System.Drawing.Rectangle(165, 493, 304, 19)
        Me.infoScrollPlayerAs.Name = "infoScrollPlayerAs"
        Me.infoScrollPlayerAs.Padding = New System.Windows.Forms.Padding(2, 2, 20, 2)
        Me.infoScrollPlayerAs.TabIndex = 219
        Me.infoTitleBarFormat.Bounds = New System.Drawing.Rectangle(165, 472, 304, 19)
        Me.infoTitleBarFormat.Enabled = False
        Me.infoTitleBarFormat.Name = "infoTitleBarFormat"
        Me.infoTitleBarFormat.Padding = New System.Windows.Forms.Padding(2, 2, 20, 2)
        Me.infoTitleBarFormat.TabIndex = 215
        Me.infoShowInTitleBar.Bounds = New System.Drawing.Rectangle(31, 474, 119, 13)
        Me.infoShowInTitleBar.Name = "infoShowInTitleBar"
        Me.infoShowInTitleBar.TabIndex = 214
        Me.infoShowInTitleBar.Text = "show in task bar as:"
        Me.infoScrollPlayer.Bounds = New System.Drawing.Rectangle(31, 495, 108, 13)
        Me.infoScrollPlayer.Name = "infoScrollPlayer"
        Me.infoScrollPlayer.TabIndex = 218
        Me.infoScrollPlayer.Text = "scroll in player as:"
        Me.nowPlayingClearListPlayAlbum.Bounds = New System.Drawing.Rectangle(53, 122, 159, 13)
        Me.nowPlayingClearListPlayAlbum.GroupId = 1
        Me.nowPlayingClearListPlayAlbum.Name = "nowPlayingClearListPlayAlbum"
        Me.nowPlayingClearListPlayAlbum.TabIndex = 11
        Me.nowPlayingClearListPlayAlbum.Text = "clear list and play album only"
        Me.nowPlayingPlayAlbumOnly.Bounds = New System.Drawing.Rectangle(71, 156, 272, 13)
        Me.nowPlayingPlayAlbumOnly.Enabled = False
        Me.nowPlayingPlayAlbumOnly.Name = "nowPlayingPlayAlbumOnly"
        Me.nowPlayingPlayAlbumOnly.TabIndex = 13
        Me.nowPlayingPlayAlbumOnly.Text = "except when clicking album covers - play album only"
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.nowPlayingPlayAlbumOnly)
        Me.Controls.Add(Me.nowPlayingClearListPlayAlbum)
        Me.Controls.Add(Me.nowPlayingSwitchTo)
        Me.Controls.Add(Me.nowPlayingSwitchEnabled)
        Me.Controls.Add(Me.nowPlayingMainHighlightOptions)
        Me.Controls.Add(Me.nowPlayingHighlightOptions)
        Me.Controls.Add(Me.playCountPlayedLabel3)
        Me.Controls.Add(Me.playCountPlayedSecs)
        Me.Controls.Add(Me.playCountPlayedLabel2)
        Me.Controls.Add(Me.playCountPlayedPercent)
        Me.Controls.Add(Me.playCountSkippedLabel3)
        Me.Controls.Add(Me.playCountSkippedSecs)
        Me.Controls.Add(Me.playCountSkippedLabel2)
        Me.Controls.Add(Me.playCountSkippedPercent)
        Me.Controls.Add(Me.popupLayoutButton)
        Me.Controls.Add(Me.popupOnlyWhenInactive)
        Me.Controls.Add(Me.popupDurationLabel)
        Me.Controls.Add(Me.popupDuration)
        Me.Controls.Add(Me.nowPlayingMainHighlight)
        Me.Controls.Add(Me.playbackHeader)
        Me.Controls.Add(Me.nowPlayingFollowCursor)
        Me.Controls.Add(Me.playCountPlayP1Label)
        Me.Controls.Add(Me.playbackDisplayLine)
        Me.Controls.Add(Me.playCountPlayedLabel)
        Me.Controls.Add(Me.shuffleRecentlyAddedPrefered)
        Me.Controls.Add(Me.shuffleAlbumTracks)
        Me.Controls.Add(Me.shuffleHeader)
        Me.Controls.Add(Me.shuffleGroupByAlbum)
        Me.Controls.Add(Me.shuffleLine)
        Me.Controls.Add(Me.shuffleRandom)
        Me.Controls.Add(Me.shuffleSameArtistPreferedLabel2)
        Me.Controls.Add(Me.shuffleHigherRatingPrefered)
        Me.Controls.Add(Me.shuffleSameArtistWeight)
        Me.Controls.Add(Me.shuffleSameArtistPrefered)
        Me.Controls.Add(Me.playCountSkipP1Label)
        Me.Controls.Add(Me.playCountSkippedLabel)
        Me.Controls.Add(Me.nowPlayingHighlight)
        Me.Controls.Add(Me.nowPlayingRemovePlayedCount)
        Me.Controls.Add(Me.nowPlayingRemovePlayedLabel)
        Me.Controls.Add(Me.nowPlayingRemovePlayed)
        Me.Controls.Add(Me.nowPlayingClearList)
        Me.Controls.Add(Me.nowPlayingQueueNextMessage)
        Me.Controls.Add(Me.nowPlayingQueueSelected)
        Me.Controls.Add(Me.nowPlayingClearListPlaySelected)
        Me.Controls.Add(Me.nowPlayingClearListPlayAll)
        Me.Controls.Add(Me.nowPlayingPlayNowLabel)
        Me.Controls.Add(Me.nowPlayingActionLabel)
        Me.Controls.Add(Me.nowPlayingHeader)
        Me.Controls.Add(Me.nowPlayingLine)
        Me.Controls.Add(Me.nowPlayingActionStarted)
        Me.Controls.Add(Me.nowPlayingActionStopped)
        Me.Controls.Add(Me.nowPlayingActionStartedLabel)
        Me.Controls.Add(Me.nowPlayingActionStoppedLabel)
        Me.Controls.Add(Me.popupEnabled)
        Me.Controls.Add(Me.infoScrollPlayerAs)
        Me.Controls.Add(Me.infoTitleBarFormat)
        Me.Controls.Add(Me.infoShowInTitleBar)
        Me.Controls.Add(Me.infoScrollPlayer)
        Me.Name = "SystemConfigurationPanel6"
        Me.Size = New System.Drawing.Size(485, 570)
        Me.nowPlayingMainHighlightOptions.ResumeLayout(False)
        Me.nowPlayingMainHighlightOptions.PerformLayout()
        Me.nowPlayingHighlightOptions.ResumeLayout(False)
        Me.nowPlayingHighlightOptions.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private nowPlayingSwitchTo As Controls.ComboBox
    Private nowPlayingSwitchEnabled As Controls.CheckBox
    Private nowPlayingMainHighlightOptions As Controls.Panel
    Private nowPlayingMainHighlightSelect As Controls.RadioButton
    Private nowPlayingMainHighlightColour As Controls.RadioButton
    Private nowPlayingHighlightOptions As Controls.Panel
    Private nowPlayingHighlightSelect As Controls.RadioButton
    Private nowPlayingHighlightColour As Controls.RadioButton
    Private playCountPlayedLabel3 As Controls.Label
    Private playCountPlayedSecs As Controls.TextBox
    Private playCountPlayedLabel2 As Controls.Label
    Private playCountPlayedPercent As Controls.TextBox
    Private playCountSkippedLabel3 As Controls.Label
    Private playCountSkippedSecs As Controls.TextBox
    Private playCountSkippedLabel2 As Controls.Label
    Private playCountSkippedPercent As Controls.TextBox
    Private popupLayoutButton As Controls.Button
    Private popupOnlyWhenInactive As Controls.CheckBox
    Private popupDurationLabel As Controls.Label
    Private popupDuration As Controls.TextBox
    Private nowPlayingMainHighlight As Controls.CheckBox
    Private playbackHeader As Controls.Label
    Private nowPlayingFollowCursor As Controls.CheckBox
    Private playCountPlayP1Label As Controls.Label
    Private playbackDisplayLine As Controls.Line
    Private playCountPlayedLabel As Controls.Label
    Private shuffleRecentlyAddedPrefered As Controls.RadioButton
    Private shuffleAlbumTracks As Controls.CheckBox
    Private shuffleHeader As Controls.Label
    Private shuffleGroupByAlbum As Controls.CheckBox
    Private shuffleLine As Controls.Line
    Private shuffleRandom As Controls.RadioButton
    Private shuffleSameArtistPreferedLabel2 As Controls.Label
    Private shuffleHigherRatingPrefered As Controls.RadioButton
    Private shuffleSameArtistWeight As Controls.Tracker
    Private shuffleSameArtistPrefered As Controls.RadioButton
    Private playCountSkipP1Label As Controls.Label
    Private playCountSkippedLabel As Controls.Label
    Private nowPlayingHighlight As Controls.CheckBox
    Private nowPlayingRemovePlayedCount As Controls.TextBox
    Private nowPlayingRemovePlayedLabel As Controls.Label
    Private nowPlayingRemovePlayed As Controls.CheckBox
    Private nowPlayingClearList As Controls.CheckBox
    Private nowPlayingQueueNextMessage As Controls.Label
    Private nowPlayingQueueSelected As Controls.RadioButton
    Private nowPlayingClearListPlaySelected As Controls.RadioButton
    Private nowPlayingClearListPlayAll As Controls.RadioButton
    Private nowPlayingPlayNowLabel As Controls.Label
    Private nowPlayingActionLabel As Controls.Label
    Private nowPlayingHeader As Controls.Label
    Private nowPlayingLine As Controls.Line
    Private nowPlayingActionStarted As Controls.ComboBox
    Private nowPlayingActionStopped As Controls.ComboBox
    Private nowPlayingActionStartedLabel As Controls.Label
    Private nowPlayingActionStoppedLabel As Controls.Label
    Private popupEnabled As Controls.CheckBox
    Private infoScrollPlayerAs As Controls.TemplateBuilderTextBox
    Private infoTitleBarFormat As Controls.TemplateBuilderTextBox
    Private infoShowInTitleBar As Controls.CheckBox
    Private infoScrollPlayer As Controls.CheckBox
    Private nowPlayingClearListPlayAlbum As Controls.RadioButton
    Private nowPlayingPlayAlbumOnly As Controls.CheckBox
End Class
