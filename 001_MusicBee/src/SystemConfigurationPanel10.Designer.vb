<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SystemConfigurationPanel10
    Inherits MusicBee.Controls.SettingsPanel

    Private albumTrackGroupByFields As MusicBee.Controls.RadioButton
    Private albumTrackGroupByFolder As MusicBee.Controls.RadioButton
    Private albumTrackInfoLabel As MusicBee.Controls.Label
    Private tagGroupingHeader As MusicBee.Controls.Label
    Private tagGroupingLine As MusicBee.Controls.Line
    Private albumTrackGroupBy0 As MusicBee.Controls.ComboBox
    Private albumTrackGroupBy2Label As MusicBee.Controls.Label
    Private tagSortingAlbumTrackGroupByAlbum As MusicBee.Controls.TextBoxLabel
    Private albumTrackCompilationName As MusicBee.Controls.TextBox
    Private tagSortingAlbumTrackEnableCompilations As MusicBee.Controls.CheckBox
    Private albumTrackGroupBy4Label As MusicBee.Controls.Label
    Private albumTrackGroupBy3Label As MusicBee.Controls.Label
    Private albumTrackGroupBy1Label As MusicBee.Controls.Label
    Private albumTrackGroupBy2 As MusicBee.Controls.ComboBox
    Private albumTrackGroupBy1 As MusicBee.Controls.ComboBox
    Private tagSortingLine As MusicBee.Controls.Line
    Private tagSortingInfo As MusicBee.Controls.Label
    Private tagSortingHeader As MusicBee.Controls.Label
    Private tagsIgnoreArtistPrefixesLabel As MusicBee.Controls.Label
    Private tagsIgnoreNamePrefixValues As MusicBee.Controls.TextBox
    Private tagsIgnoreNamePrefixes As MusicBee.Controls.CheckBox
    Private customSortLabel As MusicBee.Controls.CheckBox
    Private customArtistSortingButton As MusicBee.Controls.Button
    Private customAlbumSortingButton As MusicBee.Controls.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.albumTrackGroupByFields = New MusicBee.Controls.RadioButton
        Me.albumTrackGroupByFolder = New MusicBee.Controls.RadioButton
        Me.albumTrackInfoLabel = New MusicBee.Controls.Label
        Me.tagGroupingHeader = New MusicBee.Controls.Label
        Me.tagGroupingLine = New MusicBee.Controls.Line
        Me.albumTrackGroupBy0 = New MusicBee.Controls.ComboBox
        Me.albumTrackGroupBy2Label = New MusicBee.Controls.Label
        Me.tagSortingAlbumTrackGroupByAlbum = New MusicBee.Controls.TextBoxLabel
        Me.albumTrackCompilationName = New MusicBee.Controls.TextBox
        Me.tagSortingAlbumTrackEnableCompilations = New MusicBee.Controls.CheckBox
        Me.albumTrackGroupBy4Label = New MusicBee.Controls.Label
        Me.albumTrackGroupBy3Label = New MusicBee.Controls.Label
        Me.albumTrackGroupBy1Label = New MusicBee.Controls.Label
        Me.albumTrackGroupBy2 = New MusicBee.Controls.ComboBox
        Me.albumTrackGroupBy1 = New MusicBee.Controls.ComboBox
        Me.tagSortingInfo = New MusicBee.Controls.Label
        Me.tagSortingHeader = New MusicBee.Controls.Label
        Me.tagSortingLine = New MusicBee.Controls.Line
        Me.tagsIgnoreArtistPrefixesLabel = New MusicBee.Controls.Label
        Me.tagsIgnoreNamePrefixValues = New MusicBee.Controls.TextBox
        Me.tagsIgnoreNamePrefixes = New MusicBee.Controls.CheckBox
        Me.customSortLabel = New MusicBee.Controls.CheckBox
        Me.customArtistSortingButton = New MusicBee.Controls.Button
        Me.customAlbumSortingButton = New MusicBee.Controls.Button
        Me.SuspendLayout()
        '
        'albumTrackGroupByFields
        '
        Me.albumTrackGroupByFields.Bounds = New System.Drawing.Rectangle(31, 389, 192, 13)
        Me.albumTrackGroupByFields.Name = "albumTrackGroupByFields"
        Me.albumTrackGroupByFields.TabIndex = 301
        Me.albumTrackGroupByFields.Text = "the following fields define an album:"
        '
        'albumTrackGroupByFolder
        '
        Me.albumTrackGroupByFolder.Bounds = New System.Drawing.Rectangle(31, 369, 269, 13)
        Me.albumTrackGroupByFolder.Checked = True
        Me.albumTrackGroupByFolder.Name = "albumTrackGroupByFolder"
        Me.albumTrackGroupByFolder.TabIndex = 300
        Me.albumTrackGroupByFolder.Text = "files for each album are organised in their own folder"
        '
        'albumTrackInfoLabel
        '
        Me.albumTrackInfoLabel.Bounds = New System.Drawing.Rectangle(31, 348, 202, 13)
        Me.albumTrackInfoLabel.Name = "albumTrackInfoLabel"
        Me.albumTrackInfoLabel.Text = "specify how files are grouped to an album"
        '
        'tagGroupingHeader
        '
        Me.tagGroupingHeader.Bounds = New System.Drawing.Rectangle(24, 326, 60, 13)
        Me.tagGroupingHeader.Name = "tagGroupingHeader"
        Me.tagGroupingHeader.Text = "  grouping  "
        '
        'tagGroupingLine
        '
        Me.tagGroupingLine.Bounds = New System.Drawing.Rectangle(11, 335, 470, 1)
        Me.tagGroupingLine.Name = "tagGroupingLine"
        '
        'albumTrackGroupBy0
        '
        Me.albumTrackGroupBy0.Bounds = New System.Drawing.Rectangle(72, 412, 130, 19)
        Me.albumTrackGroupBy0.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.albumTrackGroupBy0.Enabled = False
        Me.albumTrackGroupBy0.Name = "albumTrackGroupBy0"
        Me.albumTrackGroupBy0.Padding = New System.Windows.Forms.Padding(3)
        Me.albumTrackGroupBy0.TabIndex = 320
        '
        'albumTrackGroupBy2Label
        '
        Me.albumTrackGroupBy2Label.Bounds = New System.Drawing.Rectangle(52, 435, 16, 13)
        Me.albumTrackGroupBy2Label.Name = "albumTrackGroupBy2Label"
        Me.albumTrackGroupBy2Label.Text = "2:"
        '
        'tagSortingAlbumTrackGroupByAlbum
        '
        Me.tagSortingAlbumTrackGroupByAlbum.Bounds = New System.Drawing.Rectangle(72, 433, 130, 19)
        Me.tagSortingAlbumTrackGroupByAlbum.Enabled = False
        Me.tagSortingAlbumTrackGroupByAlbum.Name = "tagSortingAlbumTrackGroupByAlbum"
        '
        'albumTrackCompilationName
        '
        Me.albumTrackCompilationName.Bounds = New System.Drawing.Rectangle(72, 518, 262, 19)
        Me.albumTrackCompilationName.Enabled = False
        Me.albumTrackCompilationName.Name = "albumTrackCompilationName"
        Me.albumTrackCompilationName.Padding = New System.Windows.Forms.Padding(3)
        Me.albumTrackCompilationName.TabIndex = 324
        '
        'tagSortingAlbumTrackEnableCompilations
        '
        Me.tagSortingAlbumTrackEnableCompilations.Bounds = New System.Drawing.Rectangle(52, 500, 24, 17)
        Me.tagSortingAlbumTrackEnableCompilations.Enabled = False
        Me.tagSortingAlbumTrackEnableCompilations.LabelMargin = 8
        Me.tagSortingAlbumTrackEnableCompilations.Name = "tagSortingAlbumTrackEnableCompilations"
        Me.tagSortingAlbumTrackEnableCompilations.TabIndex = 323
        '
        'albumTrackGroupBy4Label
        '
        Me.albumTrackGroupBy4Label.Bounds = New System.Drawing.Rectangle(52, 477, 16, 13)
        Me.albumTrackGroupBy4Label.Name = "albumTrackGroupBy4Label"
        Me.albumTrackGroupBy4Label.Text = "4:"
        '
        'albumTrackGroupBy3Label
        '
        Me.albumTrackGroupBy3Label.Bounds = New System.Drawing.Rectangle(52, 456, 16, 13)
        Me.albumTrackGroupBy3Label.Name = "albumTrackGroupBy3Label"
        Me.albumTrackGroupBy3Label.Text = "3:"
        '
        'albumTrackGroupBy1Label
        '
        Me.albumTrackGroupBy1Label.Bounds = New System.Drawing.Rectangle(52, 414, 16, 13)
        Me.albumTrackGroupBy1Label.Name = "albumTrackGroupBy1Label"
        Me.albumTrackGroupBy1Label.Text = "1:"
        '
        'albumTrackGroupBy2
        '
        Me.albumTrackGroupBy2.Bounds = New System.Drawing.Rectangle(72, 475, 130, 19)
        Me.albumTrackGroupBy2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.albumTrackGroupBy2.Enabled = False
        Me.albumTrackGroupBy2.MaxDropDownItems = 22
        Me.albumTrackGroupBy2.Name = "albumTrackGroupBy2"
        Me.albumTrackGroupBy2.Padding = New System.Windows.Forms.Padding(3)
        Me.albumTrackGroupBy2.TabIndex = 322
        '
        'albumTrackGroupBy1
        '
        Me.albumTrackGroupBy1.Bounds = New System.Drawing.Rectangle(72, 454, 130, 19)
        Me.albumTrackGroupBy1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.albumTrackGroupBy1.Enabled = False
        Me.albumTrackGroupBy1.MaxDropDownItems = 22
        Me.albumTrackGroupBy1.Name = "albumTrackGroupBy1"
        Me.albumTrackGroupBy1.Padding = New System.Windows.Forms.Padding(3)
        Me.albumTrackGroupBy1.TabIndex = 321
        '
        'tagSortingInfo
        '
        Me.tagSortingInfo.AutoSize = False
        Me.tagSortingInfo.Bounds = New System.Drawing.Rectangle(31, 27, 422, 30)
        Me.tagSortingInfo.Name = "tagSortingInfo"
        Me.tagSortingInfo.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.tagSortingInfo.TextTrimStyle = TextTrimStyle.WordBreak
        '
        'tagSortingHeader
        '
        Me.tagSortingHeader.Bounds = New System.Drawing.Rectangle(24, 6, 50, 13)
        Me.tagSortingHeader.Name = "tagSortingHeader"
        Me.tagSortingHeader.Text = "  sorting  "
        '
        'tagSortingLine
        '
        Me.tagSortingLine.Bounds = New System.Drawing.Rectangle(11, 15, 470, 1)
        Me.tagSortingLine.Name = "tagSortingLine"
        '
        'tagsIgnoreArtistPrefixesLabel
        '
        Me.tagsIgnoreArtistPrefixesLabel.Bounds = New System.Drawing.Rectangle(251, 247, 177, 13)
        Me.tagsIgnoreArtistPrefixesLabel.Name = "tagsIgnoreArtistPrefixesLabel"
        Me.tagsIgnoreArtistPrefixesLabel.Text = "when sorting by Artist, Album or Title"
        '
        'tagsIgnoreNamePrefixValues
        '
        Me.tagsIgnoreNamePrefixValues.Bounds = New System.Drawing.Rectangle(125, 244, 120, 19)
        Me.tagsIgnoreNamePrefixValues.Name = "tagsIgnoreNamePrefixValues"
        Me.tagsIgnoreNamePrefixValues.Padding = New System.Windows.Forms.Padding(3)
        Me.tagsIgnoreNamePrefixValues.TabIndex = 201
        '
        'tagsIgnoreNamePrefixes
        '
        Me.tagsIgnoreNamePrefixes.Bounds = New System.Drawing.Rectangle(31, 247, 91, 13)
        Me.tagsIgnoreNamePrefixes.LabelMargin = 8
        Me.tagsIgnoreNamePrefixes.Name = "tagsIgnoreNamePrefixes"
        Me.tagsIgnoreNamePrefixes.TabIndex = 200
        Me.tagsIgnoreNamePrefixes.Text = "ignore words:"
        '
        'customSortLabel
        '
        Me.customSortLabel.Bounds = New System.Drawing.Rectangle(31, 267, 357, 13)
        Me.customSortLabel.Name = "customSortLabel"
        Me.customSortLabel.TabIndex = 1
        Me.customSortLabel.Text = "enable custom sort values for individual artists, composers and albums:"
        '
        'customArtistSortingButton
        '
        Me.customArtistSortingButton.Bounds = New System.Drawing.Rectangle(49, 286, 108, 19)
        Me.customArtistSortingButton.Enabled = False
        Me.customArtistSortingButton.Name = "customArtistSortingButton"
        Me.customArtistSortingButton.Text = "Artists..."
        '
        'customAlbumSortingButton
        '
        Me.customAlbumSortingButton.Bounds = New System.Drawing.Rectangle(162, 286, 100, 19)
        Me.customAlbumSortingButton.Enabled = False
        Me.customAlbumSortingButton.Name = "customAlbumSortingButton"
        Me.customAlbumSortingButton.Text = "Albums..."
        '
        'SystemConfigurationPanel10
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.customAlbumSortingButton)
        Me.Controls.Add(Me.customArtistSortingButton)
        Me.Controls.Add(Me.customSortLabel)
        Me.Controls.Add(Me.tagsIgnoreArtistPrefixesLabel)
        Me.Controls.Add(Me.tagsIgnoreNamePrefixValues)
        Me.Controls.Add(Me.tagsIgnoreNamePrefixes)
        Me.Controls.Add(Me.albumTrackGroupByFields)
        Me.Controls.Add(Me.albumTrackGroupByFolder)
        Me.Controls.Add(Me.albumTrackInfoLabel)
        Me.Controls.Add(Me.tagGroupingHeader)
        Me.Controls.Add(Me.tagGroupingLine)
        Me.Controls.Add(Me.albumTrackGroupBy0)
        Me.Controls.Add(Me.albumTrackGroupBy2Label)
        Me.Controls.Add(Me.tagSortingAlbumTrackGroupByAlbum)
        Me.Controls.Add(Me.albumTrackCompilationName)
        Me.Controls.Add(Me.tagSortingAlbumTrackEnableCompilations)
        Me.Controls.Add(Me.albumTrackGroupBy4Label)
        Me.Controls.Add(Me.albumTrackGroupBy3Label)
        Me.Controls.Add(Me.albumTrackGroupBy1Label)
        Me.Controls.Add(Me.albumTrackGroupBy2)
        Me.Controls.Add(Me.albumTrackGroupBy1)
        Me.Controls.Add(Me.tagSortingInfo)
        Me.Controls.Add(Me.tagSortingHeader)
        Me.Controls.Add(Me.tagSortingLine)
        Me.Name = "SystemConfigurationPanel10"
        Me.Size = New System.Drawing.Size(485, 570)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
