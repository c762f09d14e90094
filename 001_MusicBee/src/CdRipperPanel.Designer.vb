<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CdRipperPanel
    Inherits Controls.DesignerPanel

    Private fileList As Controls.ListView
    Private actionButton As Controls.Button
    Private closeButton As Controls.Button
    Private ripFromLabel As Controls.Label
    Private driveSelector As Controls.ComboBox
    Private messageLabel As Controls.Label
    Private albumCover As Controls.PictureBox
    Private album As Controls.TextBox
    Private albumNameLabel As Controls.Label
    Private albumArtist As Controls.TextBox
    Private albumArtistLabel As Controls.Label
    Private year As Controls.TextBox
    Private yearLabel As Controls.Label
    Private totalDiscs As Controls.TextBox
    Private discOfLabel As Controls.Label
    Private discNo As Controls.TextBox
    Private discNoLabel As Controls.Label
    Private editBox As Controls.TextBox
    Private genre As Controls.TextBox
    Private genreLabel As Controls.Label
    Private ejectCd As Controls.CheckBox
    Private settingsButton As Controls.Button
    Private singleFilePerTrack As Controls.RadioButton
    Private singleFileForAlbum As Controls.RadioButton
    Private ripAsLabel As Controls.Label
    Private actionMessage As Controls.Label
    Private composer As Controls.TextBox
    Private composerLabel As Controls.Label
    Private autoMinimise As Controls.CheckBox
    Private seperatorLine As Controls.Line
    Private playSound As Controls.CheckBox
    Private onCompletionLabel As Controls.Label
    Private encodeFailedButton As Controls.Button
    Private hdcdCheck As Controls.CheckBox
    Private selectAllCheck As Controls.CheckBox

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Abort()
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.actionButton = New MusicBee.Controls.Button
        Me.closeButton = New MusicBee.Controls.Button
        Me.selectAllCheck = New MusicBee.Controls.CheckBox
        Me.hdcdCheck = New MusicBee.Controls.CheckBox
        Me.playSound = New MusicBee.Controls.CheckBox
        Me.onCompletionLabel = New MusicBee.Controls.Label
        Me.actionMessage = New MusicBee.Controls.Label
        Me.ejectCd = New MusicBee.Controls.CheckBox
        Me.encodeFailedButton = New MusicBee.Controls.Button
        Me.autoMinimise = New MusicBee.Controls.CheckBox
        Me.seperatorLine = New MusicBee.Controls.Line
        Me.composer = New MusicBee.Controls.TextBox
        Me.composerLabel = New MusicBee.Controls.Label
        Me.ripAsLabel = New MusicBee.Controls.Label
        Me.singleFileForAlbum = New MusicBee.Controls.RadioButton
        Me.singleFilePerTrack = New MusicBee.Controls.RadioButton
        Me.settingsButton = New MusicBee.Controls.Button
        Me.genre = New MusicBee.Controls.TextBox
        Me.genreLabel = New MusicBee.Controls.Label
        Me.editBox = New MusicBee.Controls.TextBox
        Me.year = New MusicBee.Controls.TextBox
        Me.yearLabel = New MusicBee.Controls.Label
        Me.totalDiscs = New MusicBee.Controls.TextBox
        Me.discOfLabel = New MusicBee.Controls.Label
        Me.discNo = New MusicBee.Controls.TextBox
        Me.discNoLabel = New MusicBee.Controls.Label
        Me.album = New MusicBee.Controls.TextBox
        Me.albumNameLabel = New MusicBee.Controls.Label
        Me.albumArtist = New MusicBee.Controls.TextBox
        Me.albumArtistLabel = New MusicBee.Controls.Label
        Me.albumCover = New MusicBee.Controls.PictureBox
        Me.messageLabel = New MusicBee.Controls.Label
        Me.driveSelector = New MusicBee.Controls.ComboBox
        Me.ripFromLabel = New MusicBee.Controls.Label
        Me.fileList = New MusicBee.Controls.ListView
        Me.SuspendLayout()
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(388, 472, 70, 21)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Start Rip"
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(470, 472, 70, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Close"
        '
        'selectAllCheck
        '
        Me.selectAllCheck.AutoSize = False
        Me.selectAllCheck.Bounds = New System.Drawing.Rectangle(15, 221, 13, 15)
        Me.selectAllCheck.Name = "selectAllCheck"
        Me.selectAllCheck.ShowFocusCues = False
        Me.selectAllCheck.TabIndex = 0
        Me.selectAllCheck.TabStop = False
        '
        'hdcdCheck
        '
        Me.hdcdCheck.Bounds = New System.Drawing.Rectangle(280, 181, 244, 13)
        Me.hdcdCheck.Name = "hdcdCheck"
        Me.hdcdCheck.TabIndex = 10
        Me.hdcdCheck.Text = "this CD is HDCD encoded - rip as 24-bit output"
        '
        'playSound
        '
        Me.playSound.Bounds = New System.Drawing.Rectangle(175, 428, 76, 13)
        Me.playSound.Name = "playSound"
        Me.playSound.TabIndex = 21
        Me.playSound.Text = "play sound"
        '
        'onCompletionLabel
        '
        Me.onCompletionLabel.Bounds = New System.Drawing.Rectangle(11, 428, 76, 13)
        Me.onCompletionLabel.Name = "onCompletionLabel"
        Me.onCompletionLabel.Text = "on completion:"
        '
        'actionMessage
        '
        Me.actionMessage.AutoSize = False
        Me.actionMessage.Bounds = New System.Drawing.Rectangle(311, 428, 225, 15)
        Me.actionMessage.Name = "actionMessage"
        Me.actionMessage.Text = "attempting to recover errors..."
        Me.actionMessage.Visible = False
        '
        'ejectCd
        '
        Me.ejectCd.Bounds = New System.Drawing.Rectangle(94, 428, 66, 13)
        Me.ejectCd.Name = "ejectCd"
        Me.ejectCd.TabIndex = 20
        Me.ejectCd.Text = "eject CD"
        '
        'encodeFailedButton
        '
        Me.encodeFailedButton.Bounds = New System.Drawing.Rectangle(282, 472, 95, 21)
        Me.encodeFailedButton.Name = "encodeFailedButton"
        Me.encodeFailedButton.Text = "Encode Selected"
        Me.encodeFailedButton.Visible = False
        '
        'autoMinimise
        '
        Me.autoMinimise.Bounds = New System.Drawing.Rectangle(11, 476, 196, 13)
        Me.autoMinimise.Name = "autoMinimise"
        Me.autoMinimise.TabIndex = 30
        Me.autoMinimise.Text = "minimise to status bar when rip starts"
        '
        'seperatorLine
        '
        Me.seperatorLine.Bounds = New System.Drawing.Rectangle(6, 457, 538, 1)
        Me.seperatorLine.Name = "seperatorLine"
        '
        'composer
        '
        Me.composer.Bounds = New System.Drawing.Rectangle(280, 87, 260, 19)
        Me.composer.MaxLength = 255
        Me.composer.Name = "composer"
        Me.composer.TabIndex = 3
        '
        'composerLabel
        '
        Me.composerLabel.Bounds = New System.Drawing.Rectangle(208, 89, 56, 13)
        Me.composerLabel.Name = "composerLabel"
        Me.composerLabel.Text = "composer:"
        '
        'ripAsLabel
        '
        Me.ripAsLabel.Bounds = New System.Drawing.Rectangle(208, 160, 67, 13)
        Me.ripAsLabel.Name = "ripAsLabel"
        Me.ripAsLabel.Text = "rip tracks as:"
        '
        'singleFileForAlbum
        '
        Me.singleFileForAlbum.Bounds = New System.Drawing.Rectangle(369, 160, 147, 13)
        Me.singleFileForAlbum.Name = "singleFileForAlbum"
        Me.singleFileForAlbum.TabIndex = 9
        Me.singleFileForAlbum.Text = "file per disc with cuesheet"
        '
        'singleFilePerTrack
        '
        Me.singleFilePerTrack.Bounds = New System.Drawing.Rectangle(279, 160, 83, 13)
        Me.singleFilePerTrack.Name = "singleFilePerTrack"
        Me.singleFilePerTrack.TabIndex = 8
        Me.singleFilePerTrack.Text = "file per track"
        '
        'settingsButton
        '
        Me.settingsButton.Bounds = New System.Drawing.Rectangle(470, 11, 70, 19)
        Me.settingsButton.Name = "settingsButton"
        Me.settingsButton.Text = "Settings"
        '
        'genre
        '
        Me.genre.Bounds = New System.Drawing.Rectangle(280, 109, 260, 19)
        Me.genre.MaxLength = 255
        Me.genre.Name = "genre"
        Me.genre.TabIndex = 4
        '
        'genreLabel
        '
        Me.genreLabel.Bounds = New System.Drawing.Rectangle(208, 111, 37, 13)
        Me.genreLabel.Name = "genreLabel"
        Me.genreLabel.Text = "genre:"
        '
        'editBox
        '
        Me.editBox.Bounds = New System.Drawing.Rectangle(34, 244, 239, 19)
        Me.editBox.Name = "editBox"
        Me.editBox.TabIndex = 0
        Me.editBox.TabStop = False
        Me.editBox.Visible = False
        '
        'year
        '
        Me.year.Bounds = New System.Drawing.Rectangle(480, 131, 60, 19)
        Me.year.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.year.MaxLength = 4
        Me.year.Name = "year"
        Me.year.TabIndex = 7
        '
        'yearLabel
        '
        Me.yearLabel.Bounds = New System.Drawing.Rectangle(446, 134, 30, 13)
        Me.yearLabel.Name = "yearLabel"
        Me.yearLabel.Text = "year:"
        '
        'totalDiscs
        '
        Me.totalDiscs.Bounds = New System.Drawing.Rectangle(339, 131, 38, 19)
        Me.totalDiscs.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.totalDiscs.MaxLength = 3
        Me.totalDiscs.Name = "totalDiscs"
        Me.totalDiscs.TabIndex = 6
        '
        'discOfLabel
        '
        Me.discOfLabel.Bounds = New System.Drawing.Rectangle(323, 134, 16, 13)
        Me.discOfLabel.Name = "discOfLabel"
        Me.discOfLabel.Text = "of"
        '
        'discNo
        '
        Me.discNo.Bounds = New System.Drawing.Rectangle(280, 131, 38, 19)
        Me.discNo.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.discNo.MaxLength = 3
        Me.discNo.Name = "discNo"
        Me.discNo.TabIndex = 5
        '
        'discNoLabel
        '
        Me.discNoLabel.Bounds = New System.Drawing.Rectangle(208, 134, 67, 13)
        Me.discNoLabel.Name = "discNoLabel"
        Me.discNoLabel.Text = "disc number:"
        '
        'album
        '
        Me.album.Bounds = New System.Drawing.Rectangle(280, 65, 260, 19)
        Me.album.MaxLength = 255
        Me.album.Name = "album"
        Me.album.TabIndex = 2
        '
        'albumNameLabel
        '
        Me.albumNameLabel.Bounds = New System.Drawing.Rectangle(208, 67, 38, 13)
        Me.albumNameLabel.Name = "albumNameLabel"
        Me.albumNameLabel.Text = "album:"
        '
        'albumArtist
        '
        Me.albumArtist.Bounds = New System.Drawing.Rectangle(280, 43, 260, 19)
        Me.albumArtist.MaxLength = 255
        Me.albumArtist.Name = "albumArtist"
        Me.albumArtist.TabIndex = 1
        '
        'albumArtistLabel
        '
        Me.albumArtistLabel.Bounds = New System.Drawing.Rectangle(208, 45, 63, 13)
        Me.albumArtistLabel.Name = "albumArtistLabel"
        Me.albumArtistLabel.Text = "album artist:"
        '
        'albumCover
        '
        Me.albumCover.Bounds = New System.Drawing.Rectangle(11, 43, 140, 140)
        Me.albumCover.Name = "albumCover"
        Me.albumCover.TabIndex = 0
        Me.albumCover.TabStop = False
        '
        'messageLabel
        '
        Me.messageLabel.Bounds = New System.Drawing.Rectangle(18, 243, 5, 15)
        Me.messageLabel.Name = "messageLabel"
        '
        'driveSelector
        '
        Me.driveSelector.Bounds = New System.Drawing.Rectangle(56, 11, 264, 19)
        Me.driveSelector.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.driveSelector.Name = "driveSelector"
        Me.driveSelector.TabIndex = 0
        Me.driveSelector.TabStop = False
        '
        'ripFromLabel
        '
        Me.ripFromLabel.Bounds = New System.Drawing.Rectangle(11, 13, 42, 13)
        Me.ripFromLabel.Name = "ripFromLabel"
        Me.ripFromLabel.Text = "source:"
        '
        'fileList
        '
        Me.fileList.AllowColumnReorder = False
        Me.fileList.AllowColumnSorting = False
        Me.fileList.Bounds = New System.Drawing.Rectangle(11, 217, 529, 194)
        Me.fileList.CheckBoxes = True
        Me.fileList.Name = "fileList"
        Me.fileList.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.fileList.ShowBorders = True
        Me.fileList.TabIndex = 0
        Me.fileList.TabStop = False
        '
        'CdRipperPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.selectAllCheck)
        Me.Controls.Add(Me.hdcdCheck)
        Me.Controls.Add(Me.playSound)
        Me.Controls.Add(Me.onCompletionLabel)
        Me.Controls.Add(Me.actionMessage)
        Me.Controls.Add(Me.ejectCd)
        Me.Controls.Add(Me.encodeFailedButton)
        Me.Controls.Add(Me.autoMinimise)
        Me.Controls.Add(Me.seperatorLine)
        Me.Controls.Add(Me.composer)
        Me.Controls.Add(Me.composerLabel)
        Me.Controls.Add(Me.ripAsLabel)
        Me.Controls.Add(Me.singleFileForAlbum)
        Me.Controls.Add(Me.singleFilePerTrack)
        Me.Controls.Add(Me.settingsButton)
        Me.Controls.Add(Me.genre)
        Me.Controls.Add(Me.genreLabel)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.editBox)
        Me.Controls.Add(Me.year)
        Me.Controls.Add(Me.yearLabel)
        Me.Controls.Add(Me.totalDiscs)
        Me.Controls.Add(Me.discOfLabel)
        Me.Controls.Add(Me.discNo)
        Me.Controls.Add(Me.discNoLabel)
        Me.Controls.Add(Me.album)
        Me.Controls.Add(Me.albumNameLabel)
        Me.Controls.Add(Me.albumArtist)
        Me.Controls.Add(Me.albumArtistLabel)
        Me.Controls.Add(Me.albumCover)
        Me.Controls.Add(Me.messageLabel)
        Me.Controls.Add(Me.driveSelector)
        Me.Controls.Add(Me.ripFromLabel)
        Me.Controls.Add(Me.fileList)
        Me.Name = "CdRipperPanel"
        Me.Size = New System.Drawing.Size(554, 504)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
