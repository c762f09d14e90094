<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SystemConfigurationPanel8
    Inherits MusicBee.Controls.SettingsPanel

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.artworkSoundtrackPictureLocation = New MusicBee.Controls.TextBox()
        Me.artworkSoundtrackPicturesLabel = New MusicBee.Controls.Label()
        Me.artworkAlbumLabel = New MusicBee.Controls.Label()
        Me.artworkArtistPictureLocation = New MusicBee.Controls.TextBox()
        Me.artworkArtistLabel = New MusicBee.Controls.Label()
        Me.artworkPriorityButton = New MusicBee.Controls.Button()
        Me.artworkPriorityLabel = New MusicBee.Controls.Label()
        Me.artworkPriority = New MusicBee.Controls.ListBox()
        Me.artworkNamingTemplate = New MusicBee.Controls.TemplateBuilderTextBox()
        Me.artworkOrganisedLink = New MusicBee.Controls.Label()
        Me.artworkHeader = New MusicBee.Controls.Label()
        Me.artworkEmbeded = New MusicBee.Controls.CheckBox()
        Me.artworkCopyToFolder = New MusicBee.Controls.CheckBox()
        Me.customFieldsHeader = New MusicBee.Controls.Label()
        Me.customFieldsLine = New MusicBee.Controls.Line()
        Me.tagsDefineButton = New MusicBee.Controls.Button()
        Me.lyricsExternal = New MusicBee.Controls.RadioButton()
        Me.lyricsEmbeded = New MusicBee.Controls.RadioButton()
        Me.lyricsHeader = New MusicBee.Controls.Label()
        Me.lyricsLine = New MusicBee.Controls.Line()
        Me.artworkLine = New MusicBee.Controls.Line()
        Me.tagCustomTagLabel = New MusicBee.Controls.Label()
        Me.tagCustomNameLabel = New MusicBee.Controls.Label()
        Me.tagsSaveMp3Tags = New MusicBee.Controls.ComboBox()
        Me.tagsCalcAlbumRatingExZero = New MusicBee.Controls.CheckBox()
        Me.tagsCalcAlbumRating = New MusicBee.Controls.CheckBox()
        Me.tagsWavUtf8 = New MusicBee.Controls.CheckBox()
        Me.tagsDisableHalfRatings = New MusicBee.Controls.CheckBox()
        Me.tagsStoreRating = New MusicBee.Controls.CheckBox()
        Me.tagsSaveId3V1Tags = New MusicBee.Controls.CheckBox()
        Me.tagStorageHeader = New MusicBee.Controls.Label()
        Me.tagsPreserveTimestamp = New MusicBee.Controls.CheckBox()
        Me.tagStorageLine = New MusicBee.Controls.Line()
        Me.tagsSaveMp3Label = New MusicBee.Controls.Label()
        Me.artworkOrganisedLink2 = New MusicBee.Controls.CheckBox()
        Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'artworkSoundtrackPictureLocation
        '
        Me.artworkSoundtrackPictureLocation.Bounds = New System.Drawing.Rectangle(266, 460, 205, 19)
        Me.artworkSoundtrackPictureLocation.Name = "artworkSoundtrackPictureLocation"
        Me.artworkSoundtrackPictureLocation.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.artworkSoundtrackPictureLocation.TabIndex = 352
        '
        'artworkSoundtrackPicturesLabel
        '
        Me.artworkSoundtrackPicturesLabel.Bounds = New System.Drawing.Rectangle(266, 442, 143, 13)
        Me.artworkSoundtrackPicturesLabel.Name = "artworkSoundtrackPicturesLabel"
        Me.artworkSoundtrackPicturesLabel.Text = "soundtrack pictures location:"
        '
        'artworkAlbumLabel
        '
        Me.artworkAlbumLabel.Bounds = New System.Drawing.Rectangle(31, 319, 167, 13)
        Me.artworkAlbumLabel.Name = "artworkAlbumLabel"
        Me.artworkAlbumLabel.Text = "downloaded album cover storage:"
        '
        'artworkArtistPictureLocation
        '
        Me.artworkArtistPictureLocation.Bounds = New System.Drawing.Rectangle(48, 460, 205, 19)
        Me.artworkArtistPictureLocation.Name = "artworkArtistPictureLocation"
        Me.artworkArtistPictureLocation.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.artworkArtistPictureLocation.TabIndex = 351
        '
        'artworkArtistLabel
        '
        Me.artworkArtistLabel.Bounds = New System.Drawing.Rectangle(32, 442, 112, 13)
        Me.artworkArtistLabel.Name = "artworkArtistLabel"
        Me.artworkArtistLabel.Text = "artist pictures location:"
        '
        'artworkPriorityButton
        '
        Me.artworkPriorityButton.Bounds = New System.Drawing.Rectangle(373, 413, 100, 19)
        Me.artworkPriorityButton.Name = "artworkPriorityButton"
        Me.artworkPriorityButton.Text = "Edit List..."
        '
        'artworkPriorityLabel
        '
        Me.artworkPriorityLabel.Bounds = New System.Drawing.Rectangle(265, 319, 160, 13)
        Me.artworkPriorityLabel.Name = "artworkPriorityLabel"
        Me.artworkPriorityLabel.Text = "set which pictures are displayed:"
        '
        'artworkPriority
        '
        Me.artworkPriority.Bounds = New System.Drawing.Rectangle(265, 337, 208, 70)
        Me.artworkPriority.Name = "artworkPriority"
        Me.artworkPriority.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.artworkPriority.ShowBorders = True
        Me.artworkPriority.ShowHeader = False
        Me.artworkPriority.TabIndex = 0
        Me.artworkPriority.TabStop = False
        '
        'artworkNamingTemplate
        '
        Me.artworkNamingTemplate.Bounds = New System.Drawing.Rectangle(48, 406, 205, 19)
        Me.artworkNamingTemplate.Name = "artworkNamingTemplate"
        Me.artworkNamingTemplate.Padding = New System.Windows.Forms.Padding(2, 2, 20, 2)
        Me.artworkNamingTemplate.TabIndex = 349
        '
        'artworkOrganisedLink
        '
        Me.artworkOrganisedLink.AutoSize = False
        Me.artworkOrganisedLink.Bounds = New System.Drawing.Rectangle(48, 375, 180, 30)
        Me.artworkOrganisedLink.Name = "artworkOrganisedLink"
        Me.artworkOrganisedLink.Text = "copy to the same folder as the music file and name as:"
        Me.artworkOrganisedLink.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.artworkOrganisedLink.TextTrimStyle = TextTrimStyle.WordBreak
        '
        'artworkHeader
        '
        Me.artworkHeader.Bounds = New System.Drawing.Rectangle(24, 297, 92, 13)
        Me.artworkHeader.Name = "artworkHeader"
        Me.artworkHeader.Text = "  artwork storage  "
        '
        'artworkEmbeded
        '
        Me.artworkEmbeded.Bounds = New System.Drawing.Rectangle(31, 337, 167, 13)
        Me.artworkEmbeded.Name = "artworkEmbeded"
        Me.artworkEmbeded.TabIndex = 345
        Me.artworkEmbeded.Text = "embed picture in the music file"
        '
        'artworkCopyToFolder
        '
        Me.artworkCopyToFolder.Bounds = New System.Drawing.Rectangle(31, 356, 141, 13)
        Me.artworkCopyToFolder.Name = "artworkCopyToFolder"
        Me.artworkCopyToFolder.TabIndex = 346
        Me.artworkCopyToFolder.Text = "copy picture to folder.jpg"
        '
        'customFieldsHeader
        '
        Me.customFieldsHeader.Bounds = New System.Drawing.Rectangle(24, 150, 76, 13)
        Me.customFieldsHeader.Name = "customFieldsHeader"
        Me.customFieldsHeader.Text = "  custom tags  "
        '
        'customFieldsLine
        '
        Me.customFieldsLine.Bounds = New System.Drawing.Rectangle(11, 159, 470, 1)
        Me.customFieldsLine.Name = "customFieldsLine"
        '
        'tagsDefineButton
        '
        Me.tagsDefineButton.Bounds = New System.Drawing.Rectangle(370, 272, 100, 19)
        Me.tagsDefineButton.Name = "tagsDefineButton"
        Me.tagsDefineButton.Text = "Define New Tags..."
        '
        'lyricsExternal
        '
        Me.lyricsExternal.Bounds = New System.Drawing.Rectangle(198, 517, 231, 13)
        Me.lyricsExternal.Name = "lyricsExternal"
        Me.lyricsExternal.TabIndex = 401
        Me.lyricsExternal.Text = "save as an external file <music filename>.txt"
        '
        'lyricsEmbeded
        '
        Me.lyricsEmbeded.Bounds = New System.Drawing.Rectangle(31, 517, 158, 13)
        Me.lyricsEmbeded.Name = "lyricsEmbeded"
        Me.lyricsEmbeded.TabIndex = 400
        Me.lyricsEmbeded.Text = "embed lyrics in the music file"
        '
        'lyricsHeader
        '
        Me.lyricsHeader.Bounds = New System.Drawing.Rectangle(24, 495, 80, 13)
        Me.lyricsHeader.Name = "lyricsHeader"
        Me.lyricsHeader.Text = "  lyrics storage  "
        '
        'lyricsLine
        '
        Me.lyricsLine.Bounds = New System.Drawing.Rectangle(11, 504, 470, 1)
        Me.lyricsLine.Name = "lyricsLine"
        '
        'artworkLine
        '
        Me.artworkLine.Bounds = New System.Drawing.Rectangle(11, 306, 470, 1)
        Me.artworkLine.Name = "artworkLine"
        '
        'tagCustomTagLabel
        '
        Me.tagCustomTagLabel.Bounds = New System.Drawing.Rectangle(262, 168, 120, 13)
        Me.tagCustomTagLabel.Name = "tagCustomTagLabel"
        Me.tagCustomTagLabel.Text = "save to music file as tag"
        '
        'tagCustomNameLabel
        '
        Me.tagCustomNameLabel.Bounds = New System.Drawing.Rectangle(119, 168, 68, 13)
        Me.tagCustomNameLabel.Name = "tagCustomNameLabel"
        Me.tagCustomNameLabel.Text = "display name"
        '
        'tagsSaveMp3Tags
        '
        Me.tagsSaveMp3Tags.Bounds = New System.Drawing.Rectangle(130, 28, 112, 19)
        Me.tagsSaveMp3Tags.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.tagsSaveMp3Tags.Name = "tagsSaveMp3Tags"
        Me.tagsSaveMp3Tags.TabIndex = 2
        '
        'tagsCalcAlbumRatingExZero
        '
        Me.tagsCalcAlbumRatingExZero.Bounds = New System.Drawing.Rectangle(189, 86, 144, 13)
        Me.tagsCalcAlbumRatingExZero.Name = "tagsCalcAlbumRatingExZero"
        Me.tagsCalcAlbumRatingExZero.TabIndex = 7
        Me.tagsCalcAlbumRatingExZero.Text = "exclude zero rated tracks"
        '
        'tagsCalcAlbumRating
        '
        Me.tagsCalcAlbumRating.Bounds = New System.Drawing.Rectangle(31, 86, 152, 13)
        Me.tagsCalcAlbumRating.Name = "tagsCalcAlbumRating"
        Me.tagsCalcAlbumRating.TabIndex = 6
        Me.tagsCalcAlbumRating.Text = "auto-calculate album rating"
        '
        'tagsWavUtf8
        '
        Me.tagsWavUtf8.Bounds = New System.Drawing.Rectangle(32, 50, 146, 13)
        Me.tagsWavUtf8.Name = "tagsWavUtf8"
        Me.tagsWavUtf8.TabIndex = 4
        Me.tagsWavUtf8.Text = "use UTF-8 for WAVE files"
        '
        'tagsDisableHalfRatings
        '
        Me.tagsDisableHalfRatings.Bounds = New System.Drawing.Rectangle(31, 104, 112, 13)
        Me.tagsDisableHalfRatings.Name = "tagsDisableHalfRatings"
        Me.tagsDisableHalfRatings.TabIndex = 8
        Me.tagsDisableHalfRatings.Text = "disable half ratings"
        '
        'tagsStoreRating
        '
        Me.tagsStoreRating.Bounds = New System.Drawing.Rectangle(32, 68, 157, 13)
        Me.tagsStoreRating.Name = "tagsStoreRating"
        Me.tagsStoreRating.TabIndex = 5
        Me.tagsStoreRating.Text = "store ratings in the music file"
        '
        'tagsSaveId3V1Tags
        '
        Me.tagsSaveId3V1Tags.Bounds = New System.Drawing.Rectangle(249, 30, 125, 13)
        Me.tagsSaveId3V1Tags.Name = "tagsSaveId3V1Tags"
        Me.tagsSaveId3V1Tags.TabIndex = 3
        Me.tagsSaveId3V1Tags.Text = "also save ID3v1 tags"
        '
        'tagStorageHeader
        '
        Me.tagStorageHeader.Bounds = New System.Drawing.Rectangle(24, 6, 72, 13)
        Me.tagStorageHeader.Name = "tagStorageHeader"
        Me.tagStorageHeader.Text = "  tag storage  "
        '
        'tagsPreserveTimestamp
        '
        Me.tagsPreserveTimestamp.Bounds = New System.Drawing.Rectangle(31, 122, 267, 13)
        Me.tagsPreserveTimestamp.Name = "tagsPreserveTimestamp"
        Me.tagsPreserveTimestamp.TabIndex = 9
        Me.tagsPreserveTimestamp.Text = "don't update file modification time when saving tags"
        '
        'tagStorageLine
        '
        Me.tagStorageLine.Bounds = New System.Drawing.Rectangle(11, 15, 470, 1)
        Me.tagStorageLine.Name = "tagStorageLine"
        '
        'tagsSaveMp3Label
        '
        Me.tagsSaveMp3Label.Bounds = New System.Drawing.Rectangle(32, 30, 95, 13)
        Me.tagsSaveMp3Label.Name = "tagsSaveMp3Label"
        Me.tagsSaveMp3Label.Text = "save MP3 tags as:"
        '
        'artworkOrganisedLink2
        '
        Me.artworkOrganisedLink2.Bounds = New System.Drawing.Rectangle(31, 375, 24, 17)
        Me.artworkOrganisedLink2.Name = "artworkOrganisedLink2"
        Me.artworkOrganisedLink2.ShowFocusCues = False
        Me.artworkOrganisedLink2.TabIndex = 348
        '
        'errorProvider
        '
        Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.errorProvider.ContainerControl = Me
        '
        'SystemConfigurationPanel8
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.artworkSoundtrackPictureLocation)
        Me.Controls.Add(Me.artworkSoundtrackPicturesLabel)
        Me.Controls.Add(Me.artworkAlbumLabel)
        Me.Controls.Add(Me.artworkArtistPictureLocation)
        Me.Controls.Add(Me.artworkArtistLabel)
        Me.Controls.Add(Me.artworkPriorityButton)
        Me.Controls.Add(Me.artworkPriorityLabel)
        Me.Controls.Add(Me.artworkPriority)
        Me.Controls.Add(Me.artworkNamingTemplate)
        Me.Controls.Add(Me.artworkOrganisedLink)
        Me.Controls.Add(Me.artworkHeader)
        Me.Controls.Add(Me.artworkEmbeded)
        Me.Controls.Add(Me.artworkCopyToFolder)
        Me.Controls.Add(Me.customFieldsHeader)
        Me.Controls.Add(Me.customFieldsLine)
        Me.Controls.Add(Me.tagsDefineButton)
        Me.Controls.Add(Me.lyricsExternal)
        Me.Controls.Add(Me.lyricsEmbeded)
        Me.Controls.Add(Me.lyricsHeader)
        Me.Controls.Add(Me.lyricsLine)
        Me.Controls.Add(Me.artworkLine)
        Me.Controls.Add(Me.tagCustomTagLabel)
        Me.Controls.Add(Me.tagCustomNameLabel)
        Me.Controls.Add(Me.tagsSaveMp3Tags)
        Me.Controls.Add(Me.tagsCalcAlbumRatingExZero)
        Me.Controls.Add(Me.tagsCalcAlbumRating)
        Me.Controls.Add(Me.tagsWavUtf8)
        Me.Controls.Add(Me.tagsDisableHalfRatings)
        Me.Controls.Add(Me.tagsStoreRating)
        Me.Controls.Add(Me.tagsSaveId3V1Tags)
        Me.Controls.Add(Me.tagStorageHeader)
        Me.Controls.Add(Me.tagsPreserveTimestamp)
        Me.Controls.Add(Me.tagStorageLine)
        Me.Controls.Add(Me.tagsSaveMp3Label)
        Me.Controls.Add(Me.artworkOrganisedLink2)
        Me.Name = "SystemConfigurationPanel8"
        Me.Size = New System.Drawing.Size(485, 570)
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private artworkSoundtrackPictureLocation As MusicBee.Controls.TextBox
    Private artworkSoundtrackPicturesLabel As MusicBee.Controls.Label
    Private artworkAlbumLabel As MusicBee.Controls.Label
    Private artworkArtistPictureLocation As MusicBee.Controls.TextBox
    Private artworkArtistLabel As MusicBee.Controls.Label
    Private artworkPriorityButton As MusicBee.Controls.Button
    Private artworkPriorityLabel As MusicBee.Controls.Label
    Private artworkPriority As MusicBee.Controls.ListBox
    Private artworkNamingTemplate As MusicBee.Controls.TemplateBuilderTextBox
    Private artworkOrganisedLink As MusicBee.Controls.Label
    Private artworkHeader As MusicBee.Controls.Label
    Private artworkEmbeded As MusicBee.Controls.CheckBox
    Private artworkCopyToFolder As MusicBee.Controls.CheckBox
    Private customFieldsHeader As MusicBee.Controls.Label
    Private customFieldsLine As MusicBee.Controls.Line
    Private tagsDefineButton As MusicBee.Controls.Button
    Private lyricsExternal As MusicBee.Controls.RadioButton
    Private lyricsEmbeded As MusicBee.Controls.RadioButton
    Private lyricsHeader As MusicBee.Controls.Label
    Private lyricsLine As MusicBee.Controls.Line
    Private artworkLine As MusicBee.Controls.Line
    Private tagCustomTagLabel As MusicBee.Controls.Label
    Private tagCustomNameLabel As MusicBee.Controls.Label
    Private tagsSaveMp3Tags As MusicBee.Controls.ComboBox
    Private tagsCalcAlbumRatingExZero As MusicBee.Controls.CheckBox
    Private tagsCalcAlbumRating As MusicBee.Controls.CheckBox
    Private tagsWavUtf8 As MusicBee.Controls.CheckBox
    Private tagsDisableHalfRatings As MusicBee.Controls.CheckBox
    Private tagsStoreRating As MusicBee.Controls.CheckBox
    Private tagsSaveId3V1Tags As MusicBee.Controls.CheckBox
    Private tagStorageHeader As MusicBee.Controls.Label
    Private tagsPreserveTimestamp As MusicBee.Controls.CheckBox
    Private tagStorageLine As MusicBee.Controls.Line
    Private tagsSaveMp3Label As MusicBee.Controls.Label
    Private artworkOrganisedLink2 As MusicBee.Controls.CheckBox
    Private errorProvider As System.Windows.Forms.ErrorProvider
    Private components As System.ComponentModel.IContainer
End Class
