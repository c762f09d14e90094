<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class AlbumAutoTaggerPanel
    Inherits Controls.DesignerPanel

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Abort()
        components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private trackList As Controls.ListView
    Private matches As Controls.ListView
    Private searchForTrackCountLabel As Controls.Label
    Private searchForTrackCount As Controls.TextBox
    Private searchForAlbum As Controls.TextBox
    Private searchForAlbumLabel As Controls.Label
    Private searchForArtistLabel As Controls.Label
    Private searchForArtist As Controls.TextBox
    Private searchButton As Controls.Button
    Private closeButton As Controls.Button
    Private actionButton As Controls.Button
    Private artwork As Controls.PictureBox
    Private fileMoverToolBar As Controls.CustomToolStrip
    Private moveUpButton As System.Windows.Forms.ToolStripButton
    Private moveDownButton As System.Windows.Forms.ToolStripButton
    Private searchForDiscNoLabel As MusicBee.Controls.Label
    Private searchForDiscNo As MusicBee.Controls.TextBox
    Private tracksSearchingLabel As Controls.Label
    Private albumSearchingLabel As Controls.Label
    Private trackMessage As Controls.Label
    Private albumCheck As Controls.CheckBox
    Private artworkCheck As Controls.CheckBox
    Private album As Controls.TextBox
    Private publisher As Controls.TextBox
    Private publisherCheck As Controls.CheckBox
    Private albumArtist As Controls.TextBox
    Private albumArtistCheck As Controls.CheckBox
    Private discCount As Controls.TextBox
    Private discNo As Controls.TextBox
    Private discNoCheck As Controls.CheckBox
    Private year As Controls.TextBox
    Private yearCheck As Controls.CheckBox
    Private genre As Controls.TextBox
    Private genreCheck As Controls.CheckBox
    Private discOfLabel As Controls.Label
    Private message As Controls.Label
    Private composer As Controls.TextBox
    Private composerCheck As Controls.CheckBox
    Private errorProvider As System.Windows.Forms.ErrorProvider
    Private addToLibrary As Controls.CheckBox
    Private artworkLink As Controls.Label
    Private searchForTrackTitleLabel As MusicBee.Controls.Label
    Private searchForTrackTitle As MusicBee.Controls.TextBox
    Private optionsMenuItem As System.Windows.Forms.ToolStripButton
    Private selectAllCheck As Controls.CheckBox

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.selectAllCheck = New MusicBee.Controls.CheckBox()
        Me.searchForTrackTitle = New MusicBee.Controls.TextBox()
        Me.searchButton = New MusicBee.Controls.Button()
        Me.searchForTrackTitleLabel = New MusicBee.Controls.Label()
        Me.artworkLink = New MusicBee.Controls.Label()
        Me.discCount = New MusicBee.Controls.TextBox()
        Me.searchForTrackCount = New MusicBee.Controls.TextBox()
        Me.searchForDiscNo = New MusicBee.Controls.TextBox()
        Me.addToLibrary = New MusicBee.Controls.CheckBox()
        Me.composer = New MusicBee.Controls.TextBox()
        Me.composerCheck = New MusicBee.Controls.CheckBox()
        Me.searchForDiscNoLabel = New MusicBee.Controls.Label()
        Me.searchForTrackCountLabel = New MusicBee.Controls.Label()
        Me.discOfLabel = New MusicBee.Controls.Label()
        Me.discNo = New MusicBee.Controls.TextBox()
        Me.searchForAlbum = New MusicBee.Controls.TextBox()
        Me.searchForAlbumLabel = New MusicBee.Controls.Label()
        Me.actionButton = New MusicBee.Controls.Button()
        Me.searchForArtist = New MusicBee.Controls.TextBox()
        Me.searchForArtistLabel = New MusicBee.Controls.Label()
        Me.discNoCheck = New MusicBee.Controls.CheckBox()
        Me.year = New MusicBee.Controls.TextBox()
        Me.closeButton = New MusicBee.Controls.Button()
        Me.yearCheck = New MusicBee.Controls.CheckBox()
        Me.genre = New MusicBee.Controls.TextBox()
        Me.genreCheck = New MusicBee.Controls.CheckBox()
        Me.publisher = New MusicBee.Controls.TextBox()
        Me.publisherCheck = New MusicBee.Controls.CheckBox()
        Me.albumArtist = New MusicBee.Controls.TextBox()
        Me.albumArtistCheck = New MusicBee.Controls.CheckBox()
        Me.album = New MusicBee.Controls.TextBox()
        Me.albumCheck = New MusicBee.Controls.CheckBox()
        Me.artworkCheck = New MusicBee.Controls.CheckBox()
        Me.tracksSearchingLabel = New MusicBee.Controls.Label()
        Me.artwork = New MusicBee.Controls.PictureBox()
        Me.albumSearchingLabel = New MusicBee.Controls.Label()
        Me.trackMessage = New MusicBee.Controls.Label()
        Me.trackList = New MusicBee.Controls.ListView()
        Me.message = New MusicBee.Controls.Label()
        Me.matches = New MusicBee.Controls.ListView()
        Me.fileMoverToolBar = New MusicBee.Controls.CustomToolStrip()
        Me.optionsMenuItem = New System.Windows.Forms.ToolStripButton()
        Me.moveUpButton = New System.Windows.Forms.ToolStripButton()
        Me.moveDownButton = New System.Windows.Forms.ToolStripButton()
        Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.SuspendLayout()
        Me.fileMoverToolBar.SuspendLayout()
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'selectAllCheck
        '
        Me.selectAllCheck.AutoSize = False
        Me.selectAllCheck.LabelMargin = 0
        Me.selectAllCheck.Location = New System.Drawing.Point(16, 349)
        Me.selectAllCheck.Name = "selectAllCheck"
        Me.selectAllCheck.ShowFocusCues = False
        Me.selectAllCheck.Size = New System.Drawing.Size(13, 15)
        Me.selectAllCheck.TabIndex = 0
        Me.selectAllCheck.TabStop = False
        '
        'searchForTrackTitle
        '
        Me.searchForTrackTitle.Location = New System.Drawing.Point(281, 38)
        Me.searchForTrackTitle.Name = "searchForTrackTitle"
        Me.searchForTrackTitle.Size = New System.Drawing.Size(140, 19)
        Me.searchForTrackTitle.TabIndex = 3
        '
        'searchButton
        '
        Me.searchButton.Location = New System.Drawing.Point(607, 13)
        Me.searchButton.Name = "searchButton"
        Me.searchButton.Padding = New System.Windows.Forms.Padding(0)
        Me.searchButton.Size = New System.Drawing.Size(85, 21)
        Me.searchButton.Text = "Find"
        '
        'searchForTrackTitleLabel
        '
        Me.searchForTrackTitleLabel.Location = New System.Drawing.Point(281, 21)
        Me.searchForTrackTitleLabel.Name = "searchForTrackTitleLabel"
        Me.searchForTrackTitleLabel.Size = New System.Drawing.Size(90, 17)
        Me.searchForTrackTitleLabel.Text = "track on album:"
        '
        'artworkLink
        '
        Me.artworkLink.Cursor = System.Windows.Forms.Cursors.Hand
        Me.artworkLink.Location = New System.Drawing.Point(31, 318)
        Me.artworkLink.Name = "artworkLink"
        Me.artworkLink.Size = New System.Drawing.Size(47, 17)
        Me.artworkLink.Text = "artwork"
        '
        'discCount
        '
        Me.discCount.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.discCount.Location = New System.Drawing.Point(319, 277)
        Me.discCount.MaxLength = 2
        Me.discCount.Name = "discCount"
        Me.discCount.Size = New System.Drawing.Size(34, 19)
        Me.discCount.TabIndex = 15
        '
        'searchForTrackCount
        '
        Me.searchForTrackCount.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.searchForTrackCount.Location = New System.Drawing.Point(486, 38)
        Me.searchForTrackCount.MaxLength = 2
        Me.searchForTrackCount.Name = "searchForTrackCount"
        Me.searchForTrackCount.Size = New System.Drawing.Size(47, 19)
        Me.searchForTrackCount.TabIndex = 5
        '
        'searchForDiscNo
        '
        Me.searchForDiscNo.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.searchForDiscNo.Location = New System.Drawing.Point(430, 38)
        Me.searchForDiscNo.MaxLength = 2
        Me.searchForDiscNo.Name = "searchForDiscNo"
        Me.searchForDiscNo.Size = New System.Drawing.Size(47, 19)
        Me.searchForDiscNo.TabIndex = 4
        '
        'addToLibrary
        '
        Me.addToLibrary.Location = New System.Drawing.Point(607, 221)
        Me.addToLibrary.Name = "addToLibrary"
        Me.addToLibrary.Size = New System.Drawing.Size(96, 17)
        Me.addToLibrary.TabIndex = 0
        Me.addToLibrary.TabStop = False
        Me.addToLibrary.Text = "add to library"
        '
        'composer
        '
        Me.composer.Location = New System.Drawing.Point(263, 211)
        Me.composer.Name = "composer"
        Me.composer.Size = New System.Drawing.Size(250, 19)
        Me.composer.TabIndex = 11
        '
        'composerCheck
        '
        Me.composerCheck.Location = New System.Drawing.Point(177, 213)
        Me.composerCheck.Name = "composerCheck"
        Me.composerCheck.Size = New System.Drawing.Size(82, 17)
        Me.composerCheck.TabIndex = 22
        Me.composerCheck.TabStop = False
        Me.composerCheck.Text = "composer:"
        '
        'searchForDiscNoLabel
        '
        Me.searchForDiscNoLabel.Location = New System.Drawing.Point(431, 21)
        Me.searchForDiscNoLabel.Name = "searchForDiscNoLabel"
        Me.searchForDiscNoLabel.Size = New System.Drawing.Size(38, 17)
        Me.searchForDiscNoLabel.Text = "disc #"
        '
        'searchForTrackCountLabel
        '
        Me.searchForTrackCountLabel.Location = New System.Drawing.Point(487, 21)
        Me.searchForTrackCountLabel.Name = "searchForTrackCountLabel"
        Me.searchForTrackCountLabel.Size = New System.Drawing.Size(82, 17)
        Me.searchForTrackCountLabel.Text = "tracks on disc:"
        '
        'discOfLabel
        '
        Me.discOfLabel.Location = New System.Drawing.Point(303, 279)
        Me.discOfLabel.Name = "discOfLabel"
        Me.discOfLabel.Size = New System.Drawing.Size(18, 17)
        Me.discOfLabel.Text = "of"
        '
        'discNo
        '
        Me.discNo.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.discNo.Location = New System.Drawing.Point(263, 277)
        Me.discNo.MaxLength = 2
        Me.discNo.Name = "discNo"
        Me.discNo.Size = New System.Drawing.Size(34, 19)
        Me.discNo.TabIndex = 14
        '
        'searchForAlbum
        '
        Me.searchForAlbum.Location = New System.Drawing.Point(82, 38)
        Me.searchForAlbum.Name = "searchForAlbum"
        Me.searchForAlbum.Size = New System.Drawing.Size(190, 19)
        Me.searchForAlbum.TabIndex = 2
        '
        'searchForAlbumLabel
        '
        Me.searchForAlbumLabel.Location = New System.Drawing.Point(12, 41)
        Me.searchForAlbumLabel.Name = "searchForAlbumLabel"
        Me.searchForAlbumLabel.Size = New System.Drawing.Size(44, 17)
        Me.searchForAlbumLabel.Text = "album:"
        '
        'actionButton
        '
        Me.actionButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.actionButton.Enabled = False
        Me.actionButton.Location = New System.Drawing.Point(607, 189)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Size = New System.Drawing.Size(85, 21)
        Me.actionButton.Text = "Apply Tags"
        '
        'searchForArtist
        '
        Me.searchForArtist.Location = New System.Drawing.Point(82, 16)
        Me.searchForArtist.Name = "searchForArtist"
        Me.searchForArtist.Size = New System.Drawing.Size(190, 19)
        Me.searchForArtist.TabIndex = 1
        '
        'searchForArtistLabel
        '
        Me.searchForArtistLabel.Location = New System.Drawing.Point(13, 18)
        Me.searchForArtistLabel.Name = "searchForArtistLabel"
        Me.searchForArtistLabel.Size = New System.Drawing.Size(73, 17)
        Me.searchForArtistLabel.Text = "album artist:"
        '
        'discNoCheck
        '
        Me.discNoCheck.Location = New System.Drawing.Point(177, 279)
        Me.discNoCheck.Name = "discNoCheck"
        Me.discNoCheck.Size = New System.Drawing.Size(95, 17)
        Me.discNoCheck.TabIndex = 0
        Me.discNoCheck.TabStop = False
        Me.discNoCheck.Text = "disc number:"
        '
        'year
        '
        Me.year.Location = New System.Drawing.Point(458, 277)
        Me.year.Name = "year"
        Me.year.Size = New System.Drawing.Size(55, 19)
        Me.year.TabIndex = 16
        '
        'closeButton
        '
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Location = New System.Drawing.Point(607, 37)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(85, 21)
        Me.closeButton.Text = "Close"
        '
        'yearCheck
        '
        Me.yearCheck.Location = New System.Drawing.Point(410, 279)
        Me.yearCheck.Name = "yearCheck"
        Me.yearCheck.Size = New System.Drawing.Size(51, 17)
        Me.yearCheck.TabIndex = 0
        Me.yearCheck.TabStop = False
        Me.yearCheck.Text = "year:"
        '
        'genre
        '
        Me.genre.Location = New System.Drawing.Point(263, 299)
        Me.genre.Name = "genre"
        Me.genre.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.genre.Size = New System.Drawing.Size(250, 19)
        Me.genre.TabIndex = 17
        '
        'genreCheck
        '
        Me.genreCheck.Location = New System.Drawing.Point(177, 301)
        Me.genreCheck.Name = "genreCheck"
        Me.genreCheck.Size = New System.Drawing.Size(59, 17)
        Me.genreCheck.TabIndex = 0
        Me.genreCheck.TabStop = False
        Me.genreCheck.Text = "genre:"
        '
        'publisher
        '
        Me.publisher.Location = New System.Drawing.Point(263, 255)
        Me.publisher.Name = "publisher"
        Me.publisher.Size = New System.Drawing.Size(250, 19)
        Me.publisher.TabIndex = 13
        '
        'publisherCheck
        '
        Me.publisherCheck.Location = New System.Drawing.Point(177, 257)
        Me.publisherCheck.Name = "publisherCheck"
        Me.publisherCheck.Size = New System.Drawing.Size(78, 17)
        Me.publisherCheck.TabIndex = 0
        Me.publisherCheck.TabStop = False
        Me.publisherCheck.Text = "publisher:"
        '
        'albumArtist
        '
        Me.albumArtist.Location = New System.Drawing.Point(263, 189)
        Me.albumArtist.Name = "albumArtist"
        Me.albumArtist.Size = New System.Drawing.Size(250, 19)
        Me.albumArtist.TabIndex = 10
        '
        'albumArtistCheck
        '
        Me.albumArtistCheck.Location = New System.Drawing.Point(177, 191)
        Me.albumArtistCheck.Name = "albumArtistCheck"
        Me.albumArtistCheck.Size = New System.Drawing.Size(92, 17)
        Me.albumArtistCheck.TabIndex = 0
        Me.albumArtistCheck.TabStop = False
        Me.albumArtistCheck.Text = "album artist:"
        '
        'album
        '
        Me.album.Location = New System.Drawing.Point(263, 233)
        Me.album.Name = "album"
        Me.album.Size = New System.Drawing.Size(250, 19)
        Me.album.TabIndex = 12
        '
        'albumCheck
        '
        Me.albumCheck.Location = New System.Drawing.Point(177, 235)
        Me.albumCheck.Name = "albumCheck"
        Me.albumCheck.Size = New System.Drawing.Size(63, 17)
        Me.albumCheck.TabIndex = 0
        Me.albumCheck.TabStop = False
        Me.albumCheck.Text = "album:"
        '
        'artworkCheck
        '
        Me.artworkCheck.Location = New System.Drawing.Point(12, 318)
        Me.artworkCheck.Name = "artworkCheck"
        Me.artworkCheck.ShowFocusCues = False
        Me.artworkCheck.Size = New System.Drawing.Size(24, 17)
        Me.artworkCheck.TabIndex = 0
        Me.artworkCheck.TabStop = False
        '
        'tracksSearchingLabel
        '
        Me.tracksSearchingLabel.Location = New System.Drawing.Point(18, 371)
        Me.tracksSearchingLabel.Name = "tracksSearchingLabel"
        Me.tracksSearchingLabel.Size = New System.Drawing.Size(67, 17)
        Me.tracksSearchingLabel.Text = "searching..."
        Me.tracksSearchingLabel.Visible = False
        '
        'artwork
        '
        Me.artwork.Location = New System.Drawing.Point(12, 189)
        Me.artwork.Name = "artwork"
        Me.artwork.Size = New System.Drawing.Size(128, 128)
        Me.artwork.TabIndex = 0
        Me.artwork.TabStop = False
        '
        'albumSearchingLabel
        '
        Me.albumSearchingLabel.Location = New System.Drawing.Point(18, 88)
        Me.albumSearchingLabel.Name = "albumSearchingLabel"
        Me.albumSearchingLabel.Size = New System.Drawing.Size(67, 17)
        Me.albumSearchingLabel.Text = "searching..."
        Me.albumSearchingLabel.Visible = False
        '
        'trackMessage
        '
        Me.trackMessage.AutoSize = False
        Me.trackMessage.Location = New System.Drawing.Point(18, 372)
        Me.trackMessage.Name = "trackMessage"
        Me.trackMessage.Size = New System.Drawing.Size(671, 13)
        Me.trackMessage.TextTrimStyle = TextTrimStyle.EndEllipsis
        Me.trackMessage.Visible = False
        '
        'trackList
        '
        Me.trackList.AllowColumnReorder = False
        Me.trackList.AllowColumnSorting = False
        Me.trackList.AllowDrop = True
        Me.trackList.CheckBoxes = True
        Me.trackList.Location = New System.Drawing.Point(12, 345)
        Me.trackList.Name = "trackList"
        Me.trackList.OwnerDraw = True
        Me.trackList.Size = New System.Drawing.Size(680, 206)
        Me.trackList.TabIndex = 0
        Me.trackList.TabStop = False
        '
        'message
        '
        Me.message.AutoSize = False
        Me.message.Location = New System.Drawing.Point(17, 92)
        Me.message.Name = "message"
        Me.message.Size = New System.Drawing.Size(560, 13)
        Me.message.Visible = False
        '
        'matches
        '
        Me.matches.AllowColumnReorder = False
        Me.matches.Location = New System.Drawing.Point(12, 64)
        Me.matches.Name = "matches"
        Me.matches.Size = New System.Drawing.Size(680, 106)
        Me.matches.TabIndex = 0
        Me.matches.TabStop = False
        '
        'fileMoverToolBar
        '
        Me.fileMoverToolBar.Dock = System.Windows.Forms.DockStyle.None
        Me.fileMoverToolBar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.fileMoverToolBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.optionsMenuItem, Me.moveUpButton, Me.moveDownButton})
        Me.fileMoverToolBar.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.fileMoverToolBar.Location = New System.Drawing.Point(594, 321)
        Me.fileMoverToolBar.Name = "fileMoverToolBar"
        Me.fileMoverToolBar.Padding = New System.Windows.Forms.Padding(0)
        Me.fileMoverToolBar.ShowBorders = False
        Me.fileMoverToolBar.Size = New System.Drawing.Size(140, 25)
        Me.fileMoverToolBar.TabIndex = 0
        '
        'optionsMenuItem
        '
        Me.optionsMenuItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.optionsMenuItem.Margin = New System.Windows.Forms.Padding(1)
        Me.optionsMenuItem.Name = "optionsMenuItem"
        Me.optionsMenuItem.Size = New System.Drawing.Size(53, 22)
        Me.optionsMenuItem.Text = "Settings"
        '
        'moveUpButton
        '
        Me.moveUpButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.moveUpButton.Enabled = False
        Me.moveUpButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.moveUpButton.Margin = New System.Windows.Forms.Padding(1)
        Me.moveUpButton.Name = "moveUpButton"
        Me.moveUpButton.Size = New System.Drawing.Size(23, 22)
        Me.moveUpButton.ToolTipText = "Re-order files - select a file from the list below and click up or down to move " &
    "it"
        '
        'moveDownButton
        '
        Me.moveDownButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.moveDownButton.Enabled = False
        Me.moveDownButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.moveDownButton.Margin = New System.Windows.Forms.Padding(1)
        Me.moveDownButton.Name = "moveDownButton"
        Me.moveDownButton.Size = New System.Drawing.Size(23, 22)
        Me.moveDownButton.ToolTipText = "Re-order files - select a file from the list below and click up or down to move " &
    "it"
        '
        'errorProvider
        '
        Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.errorProvider.ContainerControl = Me
        '
        'AlbumAutoTaggerPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.selectAllCheck)
        Me.Controls.Add(Me.searchForTrackTitle)
        Me.Controls.Add(Me.searchButton)
        Me.Controls.Add(Me.searchForTrackTitleLabel)
        Me.Controls.Add(Me.artworkLink)
        Me.Controls.Add(Me.discCount)
        Me.Controls.Add(Me.searchForTrackCount)
        Me.Controls.Add(Me.searchForDiscNo)
        Me.Controls.Add(Me.addToLibrary)
        Me.Controls.Add(Me.composer)
        Me.Controls.Add(Me.composerCheck)
        Me.Controls.Add(Me.searchForDiscNoLabel)
        Me.Controls.Add(Me.searchForTrackCountLabel)
        Me.Controls.Add(Me.discOfLabel)
        Me.Controls.Add(Me.discNo)
        Me.Controls.Add(Me.searchForAlbum)
        Me.Controls.Add(Me.searchForAlbumLabel)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.searchForArtist)
        Me.Controls.Add(Me.searchForArtistLabel)
        Me.Controls.Add(Me.discNoCheck)
        Me.Controls.Add(Me.year)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.yearCheck)
        Me.Controls.Add(Me.genre)
        Me.Controls.Add(Me.genreCheck)
        Me.Controls.Add(Me.publisher)
        Me.Controls.Add(Me.publisherCheck)
        Me.Controls.Add(Me.albumArtist)
        Me.Controls.Add(Me.albumArtistCheck)
        Me.Controls.Add(Me.album)
        Me.Controls.Add(Me.albumCheck)
        Me.Controls.Add(Me.artworkCheck)
        Me.Controls.Add(Me.tracksSearchingLabel)
        Me.Controls.Add(Me.artwork)
        Me.Controls.Add(Me.albumSearchingLabel)
        Me.Controls.Add(Me.trackMessage)
        Me.Controls.Add(Me.trackList)
        Me.Controls.Add(Me.message)
        Me.Controls.Add(Me.matches)
        Me.Controls.Add(Me.fileMoverToolBar)
        Me.Name = "AlbumAutoTaggerPanel"
        Me.Size = New System.Drawing.Size(706, 559)
        Me.TabIndex = 0
        Me.TabStop = False
        Me.fileMoverToolBar.ResumeLayout(False)
        Me.fileMoverToolBar.PerformLayout()
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
