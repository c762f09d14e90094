<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class SystemConfigurationPanel9
    Inherits Controls.SettingsPanel

    Private tagsHighlightingButton As MusicBee.Controls.Button
    Private tagsHighlightingLabel As MusicBee.Controls.Label
    Private tagsClipboardLine1 As MusicBee.Controls.TemplateBuilderTextBox
    Private tagsClipboardLine1Label As MusicBee.Controls.Label
    Private tagsEnableTagEditing As MusicBee.Controls.CheckBox
    Private tagsCategoriseGenresButton As MusicBee.Controls.Button
    Private tagsGroupGenresLabel As MusicBee.Controls.Label
    Private tagsDiacritcSearch As MusicBee.Controls.CheckBox
    Private tagsHandlingHeader As MusicBee.Controls.Label
    Private tagsHandlingLine As MusicBee.Controls.Line
    Private artworkMaxSize As MusicBee.Controls.TextBox
    Private artworkSizeToLabel As MusicBee.Controls.Label
    Private autoTagGenresArtistOnly As MusicBee.Controls.CheckBox
    Private autoTagReplayGain As MusicBee.Controls.CheckBox
    Private artworkMinSizeLabel As MusicBee.Controls.Label
    Private artworkMinSize As MusicBee.Controls.TextBox
    Private artworkMinSizeCheck As MusicBee.Controls.CheckBox
    Private autoTagGenresLabel As MusicBee.Controls.Label
    Private autoTagGenreCount As MusicBee.Controls.TextBox
    Private autoTagGenresCheck As MusicBee.Controls.CheckBox
    Private autoTagFreeDbServer As MusicBee.Controls.TextBox
    Private autoTagFreeDbLabel As MusicBee.Controls.Label
    Private autoTagMetadataProviders As MusicBee.Controls.TextBoxLabel
    Private autoTagMetadataProviderLabel As MusicBee.Controls.Label
    Private lyricsAutoDownload As MusicBee.Controls.CheckBox
    Private lyricsAutoSave As MusicBee.Controls.CheckBox
    Private artworkAutoDownload As MusicBee.Controls.CheckBox
    Private artworkAutoSave As MusicBee.Controls.CheckBox
    Private autoTagGenreButton As MusicBee.Controls.Button
    Private autoTagLyricsProviders As MusicBee.Controls.TextBoxLabel
    Private autoTagArtworkProviders As MusicBee.Controls.TextBoxLabel
    Private autoTagLyricLabel As MusicBee.Controls.Label
    Private autoTagArtworkProviderLabel As MusicBee.Controls.Label
    Private autoTagHeader As MusicBee.Controls.Label
    Private autoTagLine As MusicBee.Controls.Line
    Private tagsFieldsButton As MusicBee.Controls.Button
    Private tagsFieldsLabel As MusicBee.Controls.Label
    Private tagsEnableDropRetag As MusicBee.Controls.CheckBox


    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tagsHighlightingButton = New MusicBee.Controls.Button()
        Me.tagsHighlightingLabel = New MusicBee.Controls.Label()
        Me.tagsClipboardLine1 = New MusicBee.Controls.TemplateBuilderTextBox()
        Me.tagsClipboardLine1Label = New MusicBee.Controls.Label()
        Me.tagsEnableTagEditing = New MusicBee.Controls.CheckBox()
        Me.tagsCategoriseGenresButton = New MusicBee.Controls.Button()
        Me.tagsGroupGenresLabel = New MusicBee.Controls.Label()
        Me.tagsDiacritcSearch = New MusicBee.Controls.CheckBox()
        Me.tagsHandlingHeader = New MusicBee.Controls.Label()
        Me.tagsHandlingLine = New MusicBee.Controls.Line()
        Me.artworkMaxSize = New MusicBee.Controls.TextBox()
        Me.artworkSizeToLabel = New MusicBee.Controls.Label()
        Me.autoTagGenresArtistOnly = New MusicBee.Controls.CheckBox()
        Me.autoTagReplayGain = New MusicBee.Controls.CheckBox()
        Me.artworkMinSizeLabel = New MusicBee.Controls.Label()
        Me.artworkMinSize = New MusicBee.Controls.TextBox()
        Me.artworkMinSizeCheck = New MusicBee.Controls.CheckBox()
        Me.autoTagGenresLabel = New MusicBee.Controls.Label()
        Me.autoTagGenreCount = New MusicBee.Controls.TextBox()
        Me.autoTagGenresCheck = New MusicBee.Controls.CheckBox()
        Me.autoTagFreeDbServer = New MusicBee.Controls.TextBox()
        Me.autoTagFreeDbLabel = New MusicBee.Controls.Label()
        Me.autoTagMetadataProviders = New MusicBee.Controls.TextBoxLabel()
        Me.autoTagMetadataProviderLabel = New MusicBee.Controls.Label()
        Me.lyricsAutoDownload = New MusicBee.Controls.CheckBox()
        Me.lyricsAutoSave = New MusicBee.Controls.CheckBox()
        Me.artworkAutoDownload = New MusicBee.Controls.CheckBox()
        Me.artworkAutoSave = New MusicBee.Controls.CheckBox()
        Me.autoTagGenreButton = New MusicBee.Controls.Button()
        Me.autoTagLyricsProviders = New MusicBee.Controls.TextBoxLabel()
        Me.autoTagArtworkProviders = New MusicBee.Controls.TextBoxLabel()
        Me.autoTagLyricLabel = New MusicBee.Controls.Label()
        Me.autoTagArtworkProviderLabel = New MusicBee.Controls.Label()
        Me.autoTagHeader = New MusicBee.Controls.Label()
        Me.autoTagLine = New MusicBee.Controls.Line()
        Me.tagsFieldsButton = New MusicBee.Controls.Button()
        Me.tagsFieldsLabel = New MusicBee.Controls.Label()
        Me.tagsEnableDropRetag = New MusicBee.Controls.CheckBox()
        Me.SuspendLayout()
        '
        'tagsHighlightingButton
        '
        Me.tagsHighlightingButton.Bounds = New System.Drawing.Rectangle(118, 131, 115, 19)
        Me.tagsHighlightingButton.Name = "tagsHighlightingButton"
        Me.tagsHighlightingButton.Text = "Define Rules..."
        '
        'tagsHighlightingLabel
        '
        Me.tagsHighlightingLabel.Bounds = New System.Drawing.Rectangle(31, 133, 63, 13)
        Me.tagsHighlightingLabel.Name = "tagsHighlightingLabel"
        Me.tagsHighlightingLabel.Text = "highlighting:"
        '
        'tagsClipboardLine1
        '
        Me.tagsClipboardLine1.Bounds = New System.Drawing.Rectangle(157, 156, 313, 19)
        Me.tagsClipboardLine1.Name = "tagsClipboardLine1"
        Me.tagsClipboardLine1.Padding = New System.Windows.Forms.Padding(2, 2, 20, 2)
        Me.tagsClipboardLine1.TabIndex = 20
        '
        'tagsClipboardLine1Label
        '
        Me.tagsClipboardLine1Label.Bounds = New System.Drawing.Rectangle(31, 158, 5, 15)
        Me.tagsClipboardLine1Label.Name = "tagsClipboardLine1Label"
        '
        'tagsEnableTagEditing
        '
        Me.tagsEnableTagEditing.Bounds = New System.Drawing.Rectangle(31, 30, 238, 13)
        Me.tagsEnableTagEditing.Name = "tagsEnableTagEditing"
        Me.tagsEnableTagEditing.TabIndex = 1
        Me.tagsEnableTagEditing.Text = "enable direct editing of tags in the main panel"
        '
        'tagsCategoriseGenresButton
        '
        Me.tagsCategoriseGenresButton.Bounds = New System.Drawing.Rectangle(118, 111, 115, 19)
        Me.tagsCategoriseGenresButton.Name = "tagsCategoriseGenresButton"
        Me.tagsCategoriseGenresButton.Text = "Categorise..."
        '
        'tagsGroupGenresLabel
        '
        Me.tagsGroupGenresLabel.Bounds = New System.Drawing.Rectangle(31, 113, 72, 13)
        Me.tagsGroupGenresLabel.Name = "tagsGroupGenresLabel"
        Me.tagsGroupGenresLabel.Text = "group genres:"
        '
        'tagsDiacritcSearch
        '
        Me.tagsDiacritcSearch.Bounds = New System.Drawing.Rectangle(31, 68, 289, 13)
        Me.tagsDiacritcSearch.Name = "tagsDiacritcSearch"
        Me.tagsDiacritcSearch.TabIndex = 3
        Me.tagsDiacritcSearch.Text = "ignore diacritic marks when searching (à = a, ô = o, etc.)"
        '
        'tagsHandlingHeader
        '
        Me.tagsHandlingHeader.Bounds = New System.Drawing.Rectangle(24, 6, 77, 13)
        Me.tagsHandlingHeader.Name = "tagsHandlingHeader"
        Me.tagsHandlingHeader.Text = "  tag handling  "
        '
        'tagsHandlingLine
        '
        Me.tagsHandlingLine.Bounds = New System.Drawing.Rectangle(11, 15, 470, 1)
        Me.tagsHandlingLine.Name = "tagsHandlingLine"
        '
        'artworkMaxSize
        '
        Me.artworkMaxSize.Bounds = New System.Drawing.Rectangle(297, 343, 28, 19)
        Me.artworkMaxSize.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.artworkMaxSize.Enabled = False
        Me.artworkMaxSize.MaxLength = 3
        Me.artworkMaxSize.Name = "artworkMaxSize"
        Me.artworkMaxSize.Padding = New System.Windows.Forms.Padding(3, 2, 2, 2)
        Me.artworkMaxSize.TabIndex = 110
        '
        'artworkSizeToLabel
        '
        Me.artworkSizeToLabel.Bounds = New System.Drawing.Rectangle(272, 345, 19, 13)
        Me.artworkSizeToLabel.Name = "artworkSizeToLabel"
        Me.artworkSizeToLabel.Text = "to:"
        '
        'autoTagGenresArtistOnly
        '
        Me.autoTagGenresArtistOnly.Bounds = New System.Drawing.Rectangle(87, 397, 142, 13)
        Me.autoTagGenresArtistOnly.Name = "autoTagGenresArtistOnly"
        Me.autoTagGenresArtistOnly.TabIndex = 120
        Me.autoTagGenresArtistOnly.Text = "retrieve artist genres only"
        '
        'autoTagReplayGain
        '
        Me.autoTagReplayGain.Bounds = New System.Drawing.Rectangle(87, 461, 314, 13)
        Me.autoTagReplayGain.Name = "autoTagReplayGain"
        Me.autoTagReplayGain.TabIndex = 126
        Me.autoTagReplayGain.Text = "calculate and write missing replaygain tags for new music files"
        '
        'artworkMinSizeLabel
        '
        Me.artworkMinSizeLabel.Bounds = New System.Drawing.Rectangle(333, 345, 18, 13)
        Me.artworkMinSizeLabel.Name = "artworkMinSizeLabel"
        Me.artworkMinSizeLabel.Text = "px"
        '
        'artworkMinSize
        '
        Me.artworkMinSize.Bounds = New System.Drawing.Rectangle(239, 343, 28, 19)
        Me.artworkMinSize.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.artworkMinSize.Enabled = False
        Me.artworkMinSize.MaxLength = 3
        Me.artworkMinSize.Name = "artworkMinSize"
        Me.artworkMinSize.Padding = New System.Windows.Forms.Padding(3, 2, 2, 2)
        Me.artworkMinSize.TabIndex = 106
        '
        'artworkMinSizeCheck
        '
        Me.artworkMinSizeCheck.Bounds = New System.Drawing.Rectangle(87, 345, 150, 13)
        Me.artworkMinSizeCheck.Name = "artworkMinSizeCheck"
        Me.artworkMinSizeCheck.TabIndex = 105
        Me.artworkMinSizeCheck.Text = "apply image size filter from:"
        '
        'autoTagGenresLabel
        '
        Me.autoTagGenresLabel.Bounds = New System.Drawing.Rectangle(310, 415, 39, 13)
        Me.autoTagGenresLabel.Name = "autoTagGenresLabel"
        Me.autoTagGenresLabel.Text = "genres"
        '
        'autoTagGenreCount
        '
        Me.autoTagGenreCount.Bounds = New System.Drawing.Rectangle(276, 413, 28, 19)
        Me.autoTagGenreCount.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.autoTagGenreCount.Enabled = False
        Me.autoTagGenreCount.MaxLength = 2
        Me.autoTagGenreCount.Name = "autoTagGenreCount"
        Me.autoTagGenreCount.Padding = New System.Windows.Forms.Padding(3, 2, 2, 2)
        Me.autoTagGenreCount.TabIndex = 122
        '
        'autoTagGenresCheck
        '
        Me.autoTagGenresCheck.Bounds = New System.Drawing.Rectangle(87, 415, 180, 13)
        Me.autoTagGenresCheck.Name = "autoTagGenresCheck"
        Me.autoTagGenresCheck.TabIndex = 121
        Me.autoTagGenresCheck.Text = "retrieve multiple genres limited to:"
        '
        'autoTagFreeDbServer
        '
        Me.autoTagFreeDbServer.Bounds = New System.Drawing.Rectangle(161, 436, 312, 19)
        Me.autoTagFreeDbServer.Name = "autoTagFreeDbServer"
        Me.autoTagFreeDbServer.TabIndex = 125
        '
        'autoTagFreeDbLabel
        '
        Me.autoTagFreeDbLabel.Bounds = New System.Drawing.Rectangle(87, 438, 72, 13)
        Me.autoTagFreeDbLabel.Name = "autoTagFreeDbLabel"
        Me.autoTagFreeDbLabel.Text = "freedb server:"
        '
        'autoTagMetadataProviders
        '
        Me.autoTagMetadataProviders.Bounds = New System.Drawing.Rectangle(87, 375, 386, 19)
        Me.autoTagMetadataProviders.Name = "autoTagMetadataProviders"
        Me.autoTagMetadataProviders.TextTrimStyle = TextTrimStyle.EndEllipsis
        '
        'autoTagMetadataProviderLabel
        '
        Me.autoTagMetadataProviderLabel.Bounds = New System.Drawing.Rectangle(31, 377, 30, 13)
        Me.autoTagMetadataProviderLabel.Name = "autoTagMetadataProviderLabel"
        Me.autoTagMetadataProviderLabel.Text = "tags:"
        '
        'lyricsAutoDownload
        '
        Me.lyricsAutoDownload.Bounds = New System.Drawing.Rectangle(87, 241, 243, 13)
        Me.lyricsAutoDownload.Name = "lyricsAutoDownload"
        Me.lyricsAutoDownload.TabIndex = 101
        Me.lyricsAutoDownload.Text = "auto-retrieve missing lyrics for the playing track"
        '
        'lyricsAutoSave
        '
        Me.lyricsAutoSave.Bounds = New System.Drawing.Rectangle(87, 258, 141, 13)
        Me.lyricsAutoSave.Name = "lyricsAutoSave"
        Me.lyricsAutoSave.TabIndex = 102
        Me.lyricsAutoSave.Text = "and save without prompt"
        '
        'artworkAutoDownload
        '
        Me.artworkAutoDownload.Bounds = New System.Drawing.Rectangle(87, 309, 255, 13)
        Me.artworkAutoDownload.Name = "artworkAutoDownload"
        Me.artworkAutoDownload.TabIndex = 103
        Me.artworkAutoDownload.Text = "auto-retrieve missing artwork for the playing track"
        '
        'artworkAutoSave
        '
        Me.artworkAutoSave.Bounds = New System.Drawing.Rectangle(87, 327, 141, 13)
        Me.artworkAutoSave.Name = "artworkAutoSave"
        Me.artworkAutoSave.TabIndex = 104
        Me.artworkAutoSave.Text = "and save without prompt"
        '
        'autoTagGenreButton
        '
        Me.autoTagGenreButton.Bounds = New System.Drawing.Rectangle(354, 414, 65, 19)
        Me.autoTagGenreButton.Name = "autoTagGenreButton"
        Me.autoTagGenreButton.Text = "Genre Filter"
        '
        'autoTagLyricsProviders
        '
        Me.autoTagLyricsProviders.Bounds = New System.Drawing.Rectangle(87, 218, 386, 19)
        Me.autoTagLyricsProviders.Name = "autoTagLyricsProviders"
        Me.autoTagLyricsProviders.TextTrimStyle = TextTrimStyle.EndEllipsis
        '
        'autoTagArtworkProviders
        '
        Me.autoTagArtworkProviders.Bounds = New System.Drawing.Rectangle(87, 286, 386, 19)
        Me.autoTagArtworkProviders.Name = "autoTagArtworkProviders"
        Me.autoTagArtworkProviders.TextTrimStyle = TextTrimStyle.EndEllipsis
        '
        'autoTagLyricLabel
        '
        Me.autoTagLyricLabel.Bounds = New System.Drawing.Rectangle(31, 220, 33, 13)
        Me.autoTagLyricLabel.Name = "autoTagLyricLabel"
        Me.autoTagLyricLabel.Text = "lyrics:"
        '
        'autoTagArtworkProviderLabel
        '
        Me.autoTagArtworkProviderLabel.Bounds = New System.Drawing.Rectangle(31, 289, 45, 13)
        Me.autoTagArtworkProviderLabel.Name = "autoTagArtworkProviderLabel"
        Me.autoTagArtworkProviderLabel.Text = "artwork:"
        '
        'autoTagHeader
        '
        Me.autoTagHeader.Bounds = New System.Drawing.Rectangle(24, 192, 78, 13)
        Me.autoTagHeader.Name = "autoTagHeader"
        Me.autoTagHeader.Text = "  auto-tagging  "
        '
        'autoTagLine
        '
        Me.autoTagLine.Bounds = New System.Drawing.Rectangle(15, 201, 470, 1)
        Me.autoTagLine.Name = "autoTagLine"
        '
        'tagsFieldsButton
        '
        Me.tagsFieldsButton.Bounds = New System.Drawing.Rectangle(118, 91, 115, 19)
        Me.tagsFieldsButton.Name = "tagsFieldsButton"
        Me.tagsFieldsButton.Text = "Configure Fields..."
        '
        'tagsFieldsLabel
        '
        Me.tagsFieldsLabel.Bounds = New System.Drawing.Rectangle(31, 93, 34, 13)
        Me.tagsFieldsLabel.Name = "tagsFieldsLabel"
        Me.tagsFieldsLabel.Text = "fields:"
        '
        'tagsEnableDropRetag
        '
        Me.tagsEnableDropRetag.Bounds = New System.Drawing.Rectangle(31, 49, 324, 13)
        Me.tagsEnableDropRetag.Name = "tagsEnableDropRetag"
        Me.tagsEnableDropRetag.TabIndex = 2
        Me.tagsEnableDropRetag.Text = "re-tag files when dropped on an album cover or column browser"
        '
        'SystemConfigurationPanel9
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.tagsEnableDropRetag)
        Me.Controls.Add(Me.tagsFieldsButton)
        Me.Controls.Add(Me.tagsFieldsLabel)
        Me.Controls.Add(Me.tagsHighlightingButton)
        Me.Controls.Add(Me.tagsHighlightingLabel)
        Me.Controls.Add(Me.tagsClipboardLine1)
        Me.Controls.Add(Me.tagsClipboardLine1Label)
        Me.Controls.Add(Me.tagsEnableTagEditing)
        Me.Controls.Add(Me.tagsCategoriseGenresButton)
        Me.Controls.Add(Me.tagsGroupGenresLabel)
        Me.Controls.Add(Me.tagsDiacritcSearch)
        Me.Controls.Add(Me.tagsHandlingHeader)
        Me.Controls.Add(Me.tagsHandlingLine)
        Me.Controls.Add(Me.artworkMaxSize)
        Me.Controls.Add(Me.artworkSizeToLabel)
        Me.Controls.Add(Me.autoTagGenresArtistOnly)
        Me.Controls.Add(Me.autoTagReplayGain)
        Me.Controls.Add(Me.artworkMinSizeLabel)
        Me.Controls.Add(Me.artworkMinSize)
        Me.Controls.Add(Me.artworkMinSizeCheck)
        Me.Controls.Add(Me.autoTagGenresLabel)
        Me.Controls.Add(Me.autoTagGenreCount)
        Me.Controls.Add(Me.autoTagGenresCheck)
        Me.Controls.Add(Me.autoTagFreeDbServer)
        Me.Controls.Add(Me.autoTagFreeDbLabel)
        Me.Controls.Add(Me.autoTagMetadataProviders)
        Me.Controls.Add(Me.autoTagMetadataProviderLabel)
        Me.Controls.Add(Me.lyricsAutoDownload)
        Me.Controls.Add(Me.lyricsAutoSave)
        Me.Controls.Add(Me.artworkAutoDownload)
        Me.Controls.Add(Me.artworkAutoSave)
        Me.Controls.Add(Me.autoTagGenreButton)
        Me.Controls.Add(Me.autoTagLyricsProviders)
        Me.Controls.Add(Me.autoTagArtworkProviders)
        Me.Controls.Add(Me.autoTagLyricLabel)
        Me.Controls.Add(Me.autoTagArtworkProviderLabel)
        Me.Controls.Add(Me.autoTagHeader)
        Me.Controls.Add(Me.autoTagLine)
        Me.Name = "SystemConfigurationPanel9"
        Me.Size = New System.Drawing.Size(485, 570)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
