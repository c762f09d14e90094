Imports MusicBee.Controls

''' <summary>
''' The view of the tag editor: its tabs and the controls that the other parts of the class set up
''' (InitialiseXxxTab), lay out (SetDockLayout) and fill (LoadXxxTab). The constructor only creates
''' them; CompleteInitialisation sets them up once the panel is placed in its window.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class TagEditorPanel
    Inherits DesignerPanel

    Private ReadOnly mainTabs As TabControl
    Private ReadOnly tags1Tab As TabPage
    Private ReadOnly summaryTab As TabPage
    Private ReadOnly settingsTab As TabPage
    Private ReadOnly artistLabel As CheckBox
    Private ReadOnly composerLabel As CheckBox
    Private ReadOnly conductorLabel As CheckBox
    Private ReadOnly commentLabel As CheckBox
    Private ReadOnly genreLabel As CheckBox
    Private ReadOnly groupingLabel As CheckBox
    Private ReadOnly publisherLabel As CheckBox
    Private ReadOnly yearLabel As CheckBox
    Private ReadOnly discNoLabel As CheckBox
    Private ReadOnly discCountLabel As CheckBox
    Private ReadOnly trackCountLabel As CheckBox
    Private ReadOnly workLabel As CheckBox
    Private ReadOnly movementNoLabel As CheckBox
    Private ReadOnly movementCountLabel As CheckBox
    Private ReadOnly movementNameLabel As CheckBox
    Private ReadOnly encoderLabel As CheckBox
    Private ReadOnly originWebsiteLabel As CheckBox
    Private ReadOnly urlLabel As CheckBox
    Private ReadOnly relativeVolumeAdjustmentLabel As CheckBox
    Private ReadOnly equaliserNameLabel As CheckBox
    Private ReadOnly excludePlaybackLabel As CheckBox
    Private ReadOnly disableCrossfadeCheck As CheckBox
    Private ReadOnly playInSequenceCheck As CheckBox
    Private ReadOnly compilationCheck As CheckBox
    Private ReadOnly playbackStartTimeLabel As CheckBox
    Private ReadOnly playbackEndTimeLabel As CheckBox
    Private ReadOnly fileTypeLabel As Label
    Private ReadOnly fileTagVersionLabel As Label
    Private ReadOnly fileSizeLabel As Label
    Private ReadOnly fileDurationLabel As Label
    Private ReadOnly fileDateAddedLabel As Label
    Private ReadOnly fileDateModifiedLabel As Label
    Private ReadOnly lastPlayedLabel As Label
    Private ReadOnly playCountLabel As Label
    Private ReadOnly skippedCountLabel As Label
    Private ReadOnly fileChannelsLabel As Label
    Private ReadOnly fileBitrateLabel As Label
    Private ReadOnly fileSampleRateLabel As Label
    Private ReadOnly fileLevelingCalculatedLabel As Label
    Private ReadOnly minRelativeVolumeLabel As Label
    Private ReadOnly noRelativeVolumeLabel As Label
    Private ReadOnly maxRelativeVolumeLabel As Label
    Private ReadOnly fileType As TextBox
    Private ReadOnly fileTagVersion As TextBox
    Private ReadOnly fileSize As TextBox
    Private ReadOnly fileDuration As TextBox
    Private ReadOnly fileDateAdded As TextBox
    Private ReadOnly fileDateModified As TextBox
    Private ReadOnly lastPlayed As TextBox
    Private ReadOnly playCount As TextBox
    Private ReadOnly skippedCount As TextBox
    Private ReadOnly encoderField As TextBox
    Private ReadOnly fileChannels As TextBox
    Private ReadOnly fileBitrate As TextBox
    Private ReadOnly fileSampleRate As TextBox
    Private ReadOnly fileLevelingCalculated As TextBox
    Private ReadOnly originWebsiteField As TextBox
    Private ReadOnly urlField As TextBox
    Private ReadOnly playbackStartTimeField As TextBox
    Private ReadOnly playbackEndTimeField As TextBox
    Private ReadOnly equaliserNameField As ComboBox
    Private ReadOnly excludePlaybackField As ComboBox
    Private ReadOnly disableCrossfadeOptions As ComboBox
    Private ReadOnly playInSequenceOptions As ComboBox
    Private ReadOnly compilationOptions As ComboBox
    Private ReadOnly editCuesheetButton As Button
    Private ReadOnly startSilenceButton As Button
    Private ReadOnly endSilenceButton As Button
    Private ReadOnly seperatorLine As Line
    Private ReadOnly relativeVolumeAdjustmentField As System.Windows.Forms.TrackBar
    Private ReadOnly volumeToolTip As ToolTip
    Private ReadOnly trackPictureContextMenu As PictureBoxContextMenu
    ''' <summary>Held until the tab is first shown; Nothing once the tab holds them.</summary>
    Private summaryTabControls As Win32Control()
    Private settingsTabControls As Control()
    Private classicalShiftControls As Win32Control()
    Private ReadOnly ofText As String = Localisation.GetTranslation("Tag.ctl.of", "of")
    Private ReadOnly mixedText As String = Localisation.GetTranslation("Tag.msg.Mixed", "Mixed")
    ''' <summary>How much taller than the 13 px design font a text row is.</summary>
    Private ReadOnly fontDeltaHeight As Integer = Math.Max(0, Display.DefaultFontHeight - 13)
    Private isVideoLayout As Boolean
    Private artworkMixed As Boolean
    Private setSynchronisedLyrics As Boolean
    Private savedLyricsBounds As Rectangle
    Private sourceFileStorage As Storage
    Private bitsPerSample As Integer
    Private silence As TimePoint()
    Private isSilenceLoaded As Boolean

    Public Sub New(dock As WindowDock)
        MyBase.New()
        Me.dock = dock
        Me.SuspendLayout()
        Me.fieldsChanged = New HashSet(Of TagCode)
        Me.differences = New HashSet(Of TagCode)
        Me.workingPictures = New List(Of Picture)
        Me.deletePictureUrls = New List(Of Url)
        Me.freeArtworkTabs = New List(Of DesignerPanel)
        Me.errorProvider = New ErrorProvider() With {.BlinkStyle = ErrorBlinkStyle.NeverBlink}
        Me.alertProvider = New ErrorProvider() With {.BlinkStyle = ErrorBlinkStyle.NeverBlink}
        Me.sortInconsistencyMessage1 = Localisation.GetTranslation("aSort.msg.inc1", "The sort value differs from the sort mapping: ")
        Me.sortInconsistencyMessage2 = Localisation.GetTranslation("aSort.msg.inc2", " is the mapped value")
        Me.sortInconsistencyMessage3 = Localisation.GetTranslation("aSort.msg.inc3", "The sort value was edited")
        Me.customLabels = New CheckBox(15) {}
        Me.customFields = New TextBox(15) {}
        Me.mainTabs = New TabControl()
        Me.tags1Tab = New TabPage()
        Me.summaryTab = New TabPage()
        Me.settingsTab = New TabPage()
        Me.kindLabel = New CheckBox(False)
        Me.titleLabel = New CheckBox(False)
        Me.albumLabel = New CheckBox(False)
        Me.albumArtistLabel = New CheckBox(False)
        Me.seasonLabel = New CheckBox(False)
        Me.episodeLabel = New CheckBox(False)
        Me.trackNoLabel = New CheckBox(False)
        Me.trackRatingLabel = New CheckBox(False)
        Me.albumRatingLabel = New CheckBox(False)
        Me.qualityLabel = New CheckBox(False)
        Me.originalAlbumLabel = New CheckBox(False)
        Me.originalArtistLabel = New CheckBox(False)
        Me.originalYearLabel = New CheckBox(False)
        Me.beatsPerMinLabel = New CheckBox(False)
        Me.tempoLabel = New CheckBox(False)
        Me.moodLabel = New CheckBox(False)
        Me.occasionLabel = New CheckBox(False)
        Me.tagListLabel = New CheckBox(False)
        Me.languageLabel = New CheckBox(False)
        Me.titleOriginalLabel = New CheckBox(False)
        Me.titleSortAsLabel = New CheckBox(False)
        Me.albumOriginalLabel = New CheckBox(False)
        Me.albumSortAsLabel = New CheckBox(False)
        Me.albumArtistOriginalLabel = New CheckBox(False)
        Me.albumArtistSortAsLabel = New CheckBox(False)
        Me.artistOriginalLabel = New CheckBox(False)
        Me.artistSortAsLabel = New CheckBox(False)
        Me.composerOriginalLabel = New CheckBox(False)
        Me.composerSortAsLabel = New CheckBox(False)
        Me.lyricistLabel = New CheckBox(False)
        Me.lyricsLabel = New CheckBox(False)
        Me.primaryPictureLabel = New CheckBox()
        Me.markNoLyrics = New CheckBox()
        Me.rememberPlaybackPos = New CheckBox()
        Me.titleField = New TextBox()
        Me.workField = New TextBox()
        Me.movementNoField = New TextBox()
        Me.movementCountField = New TextBox()
        Me.movementNameField = New TextBox()
        Me.artistField = New TextBox()
        Me.albumField = New TextBox()
        Me.albumArtistField = New TextBox()
        Me.seasonField = New TextBox()
        Me.episodeField = New TextBox()
        Me.genreField = New TextBox()
        Me.discCountField = New TextBox()
        Me.discNoField = New TextBox()
        Me.trackCountField = New TextBox()
        Me.trackNoField = New TextBox()
        Me.yearField = New TextBox()
        Me.composerField = New TextBox()
        Me.conductorField = New TextBox()
        Me.commentField = New TextBox()
        Me.groupingField = New TextBox()
        Me.publisherField = New TextBox()
        Me.languageField = New TextBox()
        Me.originalAlbumField = New TextBox()
        Me.originalArtistField = New TextBox()
        Me.originalYearField = New TextBox()
        Me.beatsPerMinField = New TextBox()
        Me.tagListField = New TextBox()
        Me.titleOriginalField = New TextBox()
        Me.titleSortAsField = New TextBox()
        Me.albumOriginalField = New TextBox()
        Me.albumSortAsField = New TextBox()
        Me.albumArtistOriginalField = New TextBox()
        Me.albumArtistSortAsField = New TextBox()
        Me.artistOriginalField = New TextBox()
        Me.artistSortAsField = New TextBox()
        Me.composerOriginalField = New TextBox()
        Me.composerSortAsField = New TextBox()
        Me.lyricistField = New TextBox()
        Me.lyricsField = New TextBox()
        Me.kindField = New ComboBox()
        Me.qualityField = New ComboBox()
        Me.tempoField = New ComboBox()
        Me.moodField = New ComboBox()
        Me.occasionField = New ComboBox()
        Me.rememberPlaybackPosOptions = New ComboBox()
        Me.multiArtistLabel = New Label()
        Me.individualsInfoLabel = New Label()
        Me.editIndividualsButton = New Button()
        Me.lyricsSearchButton = New Button()
        Me.showUnsynchronisedLyrics = New RadioButton()
        Me.showSynchronisedLyrics = New RadioButton()
        Me.trackRatingField = New StarRatingSelector()
        Me.albumRatingField = New StarRatingSelector()
        Me.primaryPicture = New PictureBox()
        Me.tags2Tab = New TabPage()
        Me.sortingTab = New TabPage()
        Me.artworkTab = New TabPage()
        Me.lyricsTab = New TabPage()
        Me.artistLabel = New CheckBox(False)
        Me.composerLabel = New CheckBox(False)
        Me.conductorLabel = New CheckBox(False)
        Me.commentLabel = New CheckBox(False)
        Me.genreLabel = New CheckBox(False)
        Me.groupingLabel = New CheckBox(False)
        Me.publisherLabel = New CheckBox(False)
        Me.yearLabel = New CheckBox(False)
        Me.discNoLabel = New CheckBox(False)
        Me.discCountLabel = New CheckBox(False)
        Me.trackCountLabel = New CheckBox(False)
        Me.workLabel = New CheckBox(False)
        Me.movementNoLabel = New CheckBox(False)
        Me.movementCountLabel = New CheckBox(False)
        Me.movementNameLabel = New CheckBox(False)
        Me.encoderLabel = New CheckBox(False)
        Me.originWebsiteLabel = New CheckBox(False)
        Me.urlLabel = New CheckBox(False)
        Me.relativeVolumeAdjustmentLabel = New CheckBox(False)
        Me.equaliserNameLabel = New CheckBox(False)
        Me.excludePlaybackLabel = New CheckBox()
        Me.disableCrossfadeCheck = New CheckBox()
        Me.playInSequenceCheck = New CheckBox()
        Me.compilationCheck = New CheckBox()
        Me.playbackStartTimeLabel = New CheckBox()
        Me.playbackEndTimeLabel = New CheckBox()
        Me.fileTypeLabel = New Label()
        Me.fileTagVersionLabel = New Label()
        Me.fileSizeLabel = New Label()
        Me.fileDurationLabel = New Label()
        Me.fileDateAddedLabel = New Label()
        Me.fileDateModifiedLabel = New Label()
        Me.lastPlayedLabel = New Label()
        Me.playCountLabel = New Label()
        Me.skippedCountLabel = New Label()
        Me.fileChannelsLabel = New Label()
        Me.fileBitrateLabel = New Label()
        Me.fileSampleRateLabel = New Label()
        Me.fileLevelingCalculatedLabel = New Label()
        Me.minRelativeVolumeLabel = New Label()
        Me.noRelativeVolumeLabel = New Label()
        Me.maxRelativeVolumeLabel = New Label()
        Me.fileType = New TextBox()
        Me.fileTagVersion = New TextBox()
        Me.fileSize = New TextBox()
        Me.fileDuration = New TextBox()
        Me.fileDateAdded = New TextBox()
        Me.fileDateModified = New TextBox()
        Me.lastPlayed = New TextBox()
        Me.playCount = New TextBox()
        Me.skippedCount = New TextBox()
        Me.encoderField = New TextBox()
        Me.fileChannels = New TextBox()
        Me.fileBitrate = New TextBox()
        Me.fileSampleRate = New TextBox()
        Me.fileLevelingCalculated = New TextBox()
        Me.originWebsiteField = New TextBox()
        Me.urlField = New TextBox()
        Me.playbackStartTimeField = New TextBox()
        Me.playbackEndTimeField = New TextBox()
        Me.equaliserNameField = New ComboBox()
        Me.excludePlaybackField = New ComboBox()
        Me.disableCrossfadeOptions = New ComboBox()
        Me.playInSequenceOptions = New ComboBox()
        Me.compilationOptions = New ComboBox()
        Me.editCuesheetButton = New Button()
        Me.startSilenceButton = New Button()
        Me.endSilenceButton = New Button()
        Me.seperatorLine = New Line()
        Me.relativeVolumeAdjustmentField = New System.Windows.Forms.TrackBar()
        Me.volumeToolTip = New ToolTip()
        Me.artworkPanel = New Panel()
        Me.trackPictureContextMenu = New PictureBoxContextMenu(Me.primaryPicture, AddressOf artworkContextMenu_SearchBegin, AddressOf artworkContextMenu_SearchComplete, Me.primaryPicture)
        ' The tabs in the order they are shown; the selected tab is activated and filled when it
        ' is chosen (mainTabs_SelectedIndexChanged).
        Me.mainTabs.TabPages.AddRange(New System.Windows.Forms.TabPage() {Me.tags1Tab, Me.tags2Tab, Me.sortingTab, Me.artworkTab, Me.lyricsTab, Me.settingsTab, Me.summaryTab})
        Me.mainTabs.TabIndex = 0
        Me.Controls.Add(Me.mainTabs)
        Me.Size = New Size(570, 388)
        Me.ResumeLayout(False)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Me.DisposeSummaryTab()
            Me.DisposeTags2Tab()
            Me.DisposeSortingTab()
            Me.DisposeArtworkTab()
            Me.DisposeLyricsTab()
            Me.DisposeSettingsTab()
            Me.errorProvider.Dispose()
            Me.alertProvider.Dispose()
            Me.trackPictureContextMenu.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
