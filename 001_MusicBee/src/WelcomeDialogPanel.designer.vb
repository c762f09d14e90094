<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WelcomeDialogPanel
    Inherits Controls.DesignerPanel

    Private chooseFolders As MusicBee.Controls.Button
    Private folderList As MusicBee.Controls.ListView
    Private introLabel As MusicBee.Controls.Label
    Private actionButton As MusicBee.Controls.Button
    Private closeButton As MusicBee.Controls.Button
    Private importWindowsMediaCheck As MusicBee.Controls.CheckBox
    Private importItunesCheck As MusicBee.Controls.CheckBox
    Private scanExistingCheck As MusicBee.Controls.CheckBox
    Private processingMessage As MusicBee.Controls.Label

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler Media.Library.AssessingFile, AddressOf LibraryOrganisation_AssessingFile
        RemoveHandler Media.Library.AssessmentFailed, AddressOf LibraryOrganisation_AssessmentFailed
        MyBase.Dispose(disposing)
    End Sub

    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.importWindowsMediaCheck = New MusicBee.Controls.CheckBox()
        Me.chooseFolders = New MusicBee.Controls.Button()
        Me.processingMessage = New MusicBee.Controls.Label()
        Me.importItunesCheck = New MusicBee.Controls.CheckBox()
        Me.scanExistingCheck = New MusicBee.Controls.CheckBox()
        Me.folderList = New MusicBee.Controls.ListView()
        Me.introLabel = New MusicBee.Controls.Label()
        Me.actionButton = New MusicBee.Controls.Button()
        Me.closeButton = New MusicBee.Controls.Button()
        Me.SuspendLayout()
        '
        'importWindowsMediaCheck
        '
        Me.importWindowsMediaCheck.Location = New System.Drawing.Point(27, 45)
        Me.importWindowsMediaCheck.Name = "importWindowsMediaCheck"
        Me.importWindowsMediaCheck.ShowFocusCues = False
        Me.importWindowsMediaCheck.Size = New System.Drawing.Size(287, 15)
        Me.importWindowsMediaCheck.TabIndex = 1
        Me.importWindowsMediaCheck.Text = "import tracks and artwork from Windows Media Library"
        '
        'chooseFolders
        '
        Me.chooseFolders.Location = New System.Drawing.Point(430, 88)
        Me.chooseFolders.Name = "chooseFolders"
        Me.chooseFolders.Padding = New System.Windows.Forms.Padding(0)
        Me.chooseFolders.Size = New System.Drawing.Size(80, 17)
        Me.chooseFolders.Text = "Choose Folders"
        '
        'processingMessage
        '
        Me.processingMessage.AutoSize = False
        Me.processingMessage.Location = New System.Drawing.Point(0, 237)
        Me.processingMessage.Name = "processingMessage"
        Me.processingMessage.Padding = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.processingMessage.Size = New System.Drawing.Size(538, 21)
        Me.processingMessage.Text = "Please wait, scanning for files..."
        Me.processingMessage.TextTrimStyle = TextTrimStyle.EndEllipsis
        Me.processingMessage.Visible = False
        '
        'importItunesCheck
        '
        Me.importItunesCheck.Location = New System.Drawing.Point(27, 68)
        Me.importItunesCheck.Name = "importItunesCheck"
        Me.importItunesCheck.ShowFocusCues = False
        Me.importItunesCheck.Size = New System.Drawing.Size(208, 15)
        Me.importItunesCheck.TabIndex = 2
        Me.importItunesCheck.Text = "import tracks and artwork from iTunes"
        '
        'scanExistingCheck
        '
        Me.scanExistingCheck.Location = New System.Drawing.Point(27, 91)
        Me.scanExistingCheck.Name = "scanExistingCheck"
        Me.scanExistingCheck.ShowFocusCues = False
        Me.scanExistingCheck.Size = New System.Drawing.Size(351, 15)
        Me.scanExistingCheck.TabIndex = 3
        Me.scanExistingCheck.Text = "scan for existing tracks and artwork located in the following folders:"
        '
        'folderList
        '
        Me.folderList.CheckBoxes = True
        Me.folderList.Location = New System.Drawing.Point(46, 109)
        Me.folderList.Name = "folderList"
        Me.folderList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.folderList.ShowHeader = False
        Me.folderList.Size = New System.Drawing.Size(465, 70)
        Me.folderList.TabIndex = 0
        Me.folderList.TabStop = False
        '
        'introLabel
        '
        Me.introLabel.Location = New System.Drawing.Point(12, 18)
        Me.introLabel.Name = "introLabel"
        Me.introLabel.Size = New System.Drawing.Size(394, 15)
        Me.introLabel.Text = "Welcome to MusicBee - would you like your music files to be added to the library?"
        '
        'actionButton
        '
        Me.actionButton.Location = New System.Drawing.Point(339, 225)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Padding = New System.Windows.Forms.Padding(0)
        Me.actionButton.Size = New System.Drawing.Size(80, 21)
        Me.actionButton.Text = "Scan Now"
        '
        'closeButton
        '
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Location = New System.Drawing.Point(430, 225)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(80, 21)
        Me.closeButton.Text = "Cancel"
        '
        'WelcomeDialogPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.importWindowsMediaCheck)
        Me.Controls.Add(Me.chooseFolders)
        Me.Controls.Add(Me.processingMessage)
        Me.Controls.Add(Me.importItunesCheck)
        Me.Controls.Add(Me.scanExistingCheck)
        Me.Controls.Add(Me.folderList)
        Me.Controls.Add(Me.introLabel)
        Me.Name = "WelcomeDialogPanel"
        Me.Size = New System.Drawing.Size(540, 261)
        Me.TabIndex = 1
        Me.ResumeLayout(False)

    End Sub
End Class
