<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class ArtworkDownloaderPanel
	Inherits Controls.DesignerPanel

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Me.Abort()
        MyBase.Dispose(disposing)
    End Sub

    Private actionButton As Controls.Button
    Private closeButton As Controls.Button
    Private infoLabel As Controls.Label
    Private findAlbumCovers As Controls.RadioButton
    Private findSoundtracksOnly As Controls.CheckBox
    Private findSoundTracks As Controls.RadioButton
    Private findArtistPictures As Controls.RadioButton
    Private findSoundTracksInfo2 As Controls.Label
    Private fileList As Controls.VirtualListView
    Private selectAllCheck As Controls.CheckBox
    Private missingTitlesInfo As Controls.Label
    Private movieEditBox As Controls.TextBox
    Private previewPictures As Controls.CheckBox
    Private findSoundTracksInfo1 As Controls.Label
    Private artworkSelectorPanel As Controls.Panel
    Private highlightLine As Controls.Line
    Private previewInfo As Controls.Label
    Private saveAllButton As Controls.Button
    Private includeComposers As Controls.CheckBox
    Private includeAlbumArtists As Controls.CheckBox
    Private includeArtists As Controls.CheckBox

	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New Global.System.ComponentModel.ComponentResourceManager(GetType(ArtworkDownloaderPanel))
        Me.includeComposers = New MusicBee.Controls.CheckBox()
        Me.includeAlbumArtists = New MusicBee.Controls.CheckBox()
        Me.includeArtists = New MusicBee.Controls.CheckBox()
        Me.saveAllButton = New MusicBee.Controls.Button()
        Me.previewInfo = New MusicBee.Controls.Label()
        Me.artworkSelectorPanel = New MusicBee.Controls.Panel()
        Me.highlightLine = New MusicBee.Controls.Line()
        Me.findSoundTracksInfo2 = New MusicBee.Controls.Label()
        Me.findSoundTracksInfo1 = New MusicBee.Controls.Label()
        Me.missingTitlesInfo = New MusicBee.Controls.Label()
        Me.previewPictures = New MusicBee.Controls.CheckBox()
        Me.movieEditBox = New MusicBee.Controls.TextBox()
        Me.selectAllCheck = New MusicBee.Controls.CheckBox()
        Me.fileList = New MusicBee.Controls.VirtualListView()
        Me.findAlbumCovers = New MusicBee.Controls.RadioButton()
        Me.findSoundtracksOnly = New MusicBee.Controls.CheckBox()
        Me.findSoundTracks = New MusicBee.Controls.RadioButton()
        Me.findArtistPictures = New MusicBee.Controls.RadioButton()
        Me.actionButton = New MusicBee.Controls.Button()
        Me.closeButton = New MusicBee.Controls.Button()
        Me.infoLabel = New MusicBee.Controls.Label()
        Me.artworkSelectorPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'includeComposers
        '
        Me.includeComposers.Bounds = New System.Drawing.Rectangle(331, 61, 76, 13)
        Me.includeComposers.Enabled = False
        Me.includeComposers.Name = "includeComposers"
        Me.includeComposers.TabIndex = 3
        Me.includeComposers.Text = "composers"
        '
        'includeAlbumArtists
        '
        Me.includeAlbumArtists.Bounds = New System.Drawing.Rectangle(231, 61, 83, 13)
        Me.includeAlbumArtists.Enabled = False
        Me.includeAlbumArtists.Name = "includeAlbumArtists"
        Me.includeAlbumArtists.TabIndex = 2
        Me.includeAlbumArtists.Text = "album artists"
        '
        'includeArtists
        '
        Me.includeArtists.Bounds = New System.Drawing.Rectangle(168, 61, 52, 13)
        Me.includeArtists.Enabled = False
        Me.includeArtists.Name = "includeArtists"
        Me.includeArtists.TabIndex = 1
        Me.includeArtists.Text = "artists"
        '
        'saveAllButton
        '
        Me.saveAllButton.Bounds = New System.Drawing.Rectangle(520, 360, 80, 21)
        Me.saveAllButton.Enabled = False
        Me.saveAllButton.Name = "saveAllButton"
        Me.saveAllButton.Text = "Save All"
        Me.saveAllButton.Visible = False
        '
        'previewInfo
        '
        Me.previewInfo.AutoSize = False
        Me.previewInfo.Bounds = New System.Drawing.Rectangle(16, 145, 768, 32)
        Me.previewInfo.Name = "previewInfo"
        Me.previewInfo.Text = resources.GetString("previewInfo.Text")
        Me.previewInfo.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.previewInfo.TextTrimStyle = MusicBee.TextTrimStyle.WordBreak
        Me.previewInfo.Visible = False
        '
        'artworkSelectorPanel
        '
        Me.artworkSelectorPanel.Bounds = New System.Drawing.Rectangle(16, 283, 768, 59)
        Me.artworkSelectorPanel.Controls.Add(Me.highlightLine)
        Me.artworkSelectorPanel.Name = "artworkSelectorPanel"
        Me.artworkSelectorPanel.ShowBorders = True
        Me.artworkSelectorPanel.TabIndex = 0
        Me.artworkSelectorPanel.TabStop = False
        Me.artworkSelectorPanel.Visible = False
        '
        'highlightLine
        '
        Me.highlightLine.Bounds = New System.Drawing.Rectangle(411, 30, 150, 4)
        Me.highlightLine.Name = "highlightLine"
        Me.highlightLine.Visible = False
        '
        'findSoundTracksInfo2
        '
        Me.findSoundTracksInfo2.AutoSize = False
        Me.findSoundTracksInfo2.Bounds = New System.Drawing.Rectangle(507, 99, 277, 42)
        Me.findSoundTracksInfo2.Name = "findSoundTracksInfo2"
        Me.findSoundTracksInfo2.Text = "The album name is used to search for the movie and if no match is found, you will " & _
            "be prompted to enter the movie name"
        Me.findSoundTracksInfo2.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.findSoundTracksInfo2.TextTrimStyle = MusicBee.TextTrimStyle.WordBreak
        '
        'findSoundTracksInfo1
        '
        Me.findSoundTracksInfo1.Bounds = New System.Drawing.Rectangle(499, 98, 11, 13)
        Me.findSoundTracksInfo1.Name = "findSoundTracksInfo1"
        Me.findSoundTracksInfo1.Text = "*"
        Me.findSoundTracksInfo1.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'missingTitlesInfo
        '
        Me.missingTitlesInfo.AutoSize = False
        Me.missingTitlesInfo.Bounds = New System.Drawing.Rectangle(16, 150, 768, 32)
        Me.missingTitlesInfo.Name = "missingTitlesInfo"
        Me.missingTitlesInfo.Text = "No matching movie backdrops were found for the following releases. You can enter " & _
            "the name of each movie and MusicBee will redo the search:"
        Me.missingTitlesInfo.TextTrimStyle = MusicBee.TextTrimStyle.WordBreak
        Me.missingTitlesInfo.Visible = False
        '
        'previewPictures
        '
        Me.previewPictures.Bounds = New System.Drawing.Rectangle(16, 362, 250, 13)
        Me.previewPictures.Name = "previewPictures"
        Me.previewPictures.TabIndex = 10
        Me.previewPictures.Text = "preview and choose each picture before saving"
        '
        'movieEditBox
        '
        Me.movieEditBox.Bounds = New System.Drawing.Rectangle(233, 211, 140, 17)
        Me.movieEditBox.Name = "movieEditBox"
        Me.movieEditBox.Padding = New System.Windows.Forms.Padding(4, 1, 4, 0)
        Me.movieEditBox.TabIndex = 0
        Me.movieEditBox.Visible = False
        '
        'selectAllCheck
        '
        Me.selectAllCheck.AutoSize = False
        Me.selectAllCheck.Bounds = New System.Drawing.Rectangle(20, 160, 13, 15)
        Me.selectAllCheck.Name = "selectAllCheck"
        Me.selectAllCheck.ShowFocusCues = False
        Me.selectAllCheck.TabIndex = 14
        Me.selectAllCheck.TabStop = False
        '
        'fileList
        '
        Me.fileList.AllowColumnReorder = False
        Me.fileList.AllowColumnSorting = False
        Me.fileList.Bounds = New System.Drawing.Rectangle(16, 156, 768, 125)
        Me.fileList.CheckBoxes = True
        Me.fileList.Name = "fileList"
        Me.fileList.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.fileList.ShowBorders = True
        Me.fileList.TabIndex = 0
        Me.fileList.TabStop = False
        '
        'findAlbumCovers
        '
        Me.findAlbumCovers.Bounds = New System.Drawing.Rectangle(16, 80, 88, 13)
        Me.findAlbumCovers.Name = "findAlbumCovers"
        Me.findAlbumCovers.TabIndex = 5
        Me.findAlbumCovers.Text = "album covers"
        '
        'findSoundtracksOnly
        '
        Me.findSoundtracksOnly.Bounds = New System.Drawing.Rectangle(36, 117, 255, 13)
        Me.findSoundtracksOnly.Enabled = False
        Me.findSoundtracksOnly.Name = "findSoundtracksOnly"
        Me.findSoundtracksOnly.TabIndex = 7
        Me.findSoundtracksOnly.Text = "only select files tagged with genre: ""Soundtrack"""
        '
        'findSoundTracks
        '
        Me.findSoundTracks.Bounds = New System.Drawing.Rectangle(16, 99, 189, 13)
        Me.findSoundTracks.Name = "findSoundTracks"
        Me.findSoundTracks.TabIndex = 6
        Me.findSoundTracks.Text = "movie backdrops for soundtracks *"
        '
        'findArtistPictures
        '
        Me.findArtistPictures.Bounds = New System.Drawing.Rectangle(16, 61, 122, 13)
        Me.findArtistPictures.Name = "findArtistPictures"
        Me.findArtistPictures.TabIndex = 0
        Me.findArtistPictures.Text = "artist thumb pictures:"
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(612, 360, 80, 21)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Execute"
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(704, 360, 80, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Cancel"
        '
        'infoLabel
        '
        Me.infoLabel.AutoSize = False
        Me.infoLabel.Bounds = New System.Drawing.Rectangle(16, 14, 768, 47)
        Me.infoLabel.Name = "infoLabel"
        Me.infoLabel.Text = resources.GetString("infoLabel.Text")
        Me.infoLabel.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.infoLabel.TextTrimStyle = MusicBee.TextTrimStyle.WordBreak
        '
        'ArtworkDownloaderPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.includeComposers)
        Me.Controls.Add(Me.includeAlbumArtists)
        Me.Controls.Add(Me.includeArtists)
        Me.Controls.Add(Me.saveAllButton)
        Me.Controls.Add(Me.previewInfo)
        Me.Controls.Add(Me.artworkSelectorPanel)
        Me.Controls.Add(Me.findSoundTracksInfo2)
        Me.Controls.Add(Me.findSoundTracksInfo1)
        Me.Controls.Add(Me.missingTitlesInfo)
        Me.Controls.Add(Me.previewPictures)
        Me.Controls.Add(Me.movieEditBox)
        Me.Controls.Add(Me.selectAllCheck)
        Me.Controls.Add(Me.fileList)
        Me.Controls.Add(Me.findAlbumCovers)
        Me.Controls.Add(Me.findSoundtracksOnly)
        Me.Controls.Add(Me.findSoundTracks)
        Me.Controls.Add(Me.findArtistPictures)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.infoLabel)
        Me.Name = "ArtworkDownloaderPanel"
        Me.Size = New System.Drawing.Size(803, 390)
        Me.artworkSelectorPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
	
End Class
