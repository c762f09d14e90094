<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class FileScannerPanel
    Inherits MusicBee.Controls.DesignerPanel

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler MusicBee.Media.Library.AssessingFile, AddressOf LibraryOrganisation_AssessingFile
        RemoveHandler MusicBee.Media.Library.AssessmentFailed, AddressOf LibraryOrganisation_AssessmentFailed
        Me.Abort()
        MyBase.Dispose(disposing)
    End Sub

    Private actionButton As MusicBee.Controls.Button
    Private closeButton As MusicBee.Controls.Button
    Private sourceFoldersLabel As MusicBee.Controls.Label
    Private folderList As MusicBee.Controls.ListView
    Private chooseFolders As MusicBee.Controls.Button
    Private processingMessage As MusicBee.Controls.Label
    Private addToLibrary As MusicBee.Controls.RadioButton
    Private addToInbox As MusicBee.Controls.RadioButton
    Private newFilesMessage As MusicBee.Controls.Label
    Private importPlaylists As MusicBee.Controls.CheckBox
    Private seperatorLine2 As MusicBee.Controls.Line
    Private autoMinimise As MusicBee.Controls.CheckBox
    Private restrictTypes As MusicBee.Controls.CheckBox
    Private restrictTypesButton As MusicBee.Controls.Button
    Private detectDuplicates As MusicBee.Controls.CheckBox
    Private includeVideoFiles As MusicBee.Controls.CheckBox
    Private importAudioFiles As MusicBee.Controls.CheckBox

    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.detectDuplicates = New MusicBee.Controls.CheckBox()
        Me.newFilesMessage = New MusicBee.Controls.Label()
        Me.addToLibrary = New MusicBee.Controls.RadioButton()
        Me.addToInbox = New MusicBee.Controls.RadioButton()
        Me.importAudioFiles = New MusicBee.Controls.CheckBox()
        Me.includeVideoFiles = New MusicBee.Controls.CheckBox()
        Me.restrictTypesButton = New MusicBee.Controls.Button()
        Me.restrictTypes = New MusicBee.Controls.CheckBox()
        Me.autoMinimise = New MusicBee.Controls.CheckBox()
        Me.seperatorLine2 = New MusicBee.Controls.Line()
        Me.importPlaylists = New MusicBee.Controls.CheckBox()
        Me.processingMessage = New MusicBee.Controls.Label()
        Me.chooseFolders = New MusicBee.Controls.Button()
        Me.folderList = New MusicBee.Controls.ListView()
        Me.sourceFoldersLabel = New MusicBee.Controls.Label()
        Me.actionButton = New MusicBee.Controls.Button()
        Me.closeButton = New MusicBee.Controls.Button()
        Me.SuspendLayout()
        '
        'detectDuplicates
        '
        Me.detectDuplicates.Bounds = New System.Drawing.Rectangle(321, 203, 208, 13)
        Me.detectDuplicates.Name = "detectDuplicates"
        Me.detectDuplicates.TabIndex = 20
        Me.detectDuplicates.Text = "mark and send duplicates to the Inbox "
        '
        'newFilesMessage
        '
        Me.newFilesMessage.Bounds = New System.Drawing.Rectangle(321, 152, 138, 13)
        Me.newFilesMessage.Name = "newFilesMessage"
        Me.newFilesMessage.Text = "destination for the new files:"
        '
        'addToLibrary
        '
        Me.addToLibrary.Bounds = New System.Drawing.Rectangle(320, 186, 24, 18)
        Me.addToLibrary.Name = "addToLibrary"
        Me.addToLibrary.TabIndex = 11
        '
        'addToInbox
        '
        Me.addToInbox.Bounds = New System.Drawing.Rectangle(320, 169, 24, 18)
        Me.addToInbox.Name = "addToInbox"
        Me.addToInbox.TabIndex = 10
        '
        'importAudioFiles
        '
        Me.importAudioFiles.Bounds = New System.Drawing.Rectangle(12, 152, 109, 13)
        Me.importAudioFiles.Checked = True
        Me.importAudioFiles.CheckState = System.Windows.Forms.CheckState.Checked
        Me.importAudioFiles.Enabled = False
        Me.importAudioFiles.Name = "importAudioFiles"
        Me.importAudioFiles.TabIndex = 0
        Me.importAudioFiles.TabStop = False
        Me.importAudioFiles.Text = "include audio files"
        '
        'includeVideoFiles
        '
        Me.includeVideoFiles.Bounds = New System.Drawing.Rectangle(12, 203, 109, 13)
        Me.includeVideoFiles.Name = "includeVideoFiles"
        Me.includeVideoFiles.TabIndex = 4
        Me.includeVideoFiles.Text = "include video files"
        '
        'restrictTypesButton
        '
        Me.restrictTypesButton.Bounds = New System.Drawing.Rectangle(180, 169, 43, 17)
        Me.restrictTypesButton.Enabled = False
        Me.restrictTypesButton.Name = "restrictTypesButton"
        Me.restrictTypesButton.Text = "Filter..."
        '
        'restrictTypes
        '
        Me.restrictTypes.Bounds = New System.Drawing.Rectangle(28, 169, 144, 13)
        Me.restrictTypes.Name = "restrictTypes"
        Me.restrictTypes.TabIndex = 2
        Me.restrictTypes.Text = "restrict scanned file types"
        '
        'autoMinimise
        '
        Me.autoMinimise.Bounds = New System.Drawing.Rectangle(12, 258, 208, 13)
        Me.autoMinimise.Name = "autoMinimise"
        Me.autoMinimise.TabIndex = 100
        Me.autoMinimise.Text = "minimise to status bar when scan starts"
        '
        'seperatorLine2
        '
        Me.seperatorLine2.Bounds = New System.Drawing.Rectangle(8, 243, 599, 1)
        Me.seperatorLine2.Name = "seperatorLine2"
        '
        'importPlaylists
        '
        Me.importPlaylists.Bounds = New System.Drawing.Rectangle(12, 186, 98, 13)
        Me.importPlaylists.Name = "importPlaylists"
        Me.importPlaylists.TabIndex = 3
        Me.importPlaylists.Text = "include playlists"
        '
        'processingMessage
        '
        Me.processingMessage.AutoSize = False
        Me.processingMessage.Bounds = New System.Drawing.Rectangle(14, 258, 403, 13)
        Me.processingMessage.Name = "processingMessage"
        Me.processingMessage.Visible = False
        '
        'chooseFolders
        '
        Me.chooseFolders.Bounds = New System.Drawing.Rectangle(523, 12, 80, 17)
        Me.chooseFolders.Name = "chooseFolders"
        Me.chooseFolders.Text = "Choose Folders"
        '
        'folderList
        '
        Me.folderList.Bounds = New System.Drawing.Rectangle(12, 32, 591, 105)
        Me.folderList.CheckBoxes = True
        Me.folderList.Name = "folderList"
        Me.folderList.ShowBorders = True
        Me.folderList.ShowHeader = False
        Me.folderList.TabIndex = 1
        '
        'sourceFoldersLabel
        '
        Me.sourceFoldersLabel.Bounds = New System.Drawing.Rectangle(12, 13, 259, 13)
        Me.sourceFoldersLabel.Name = "sourceFoldersLabel"
        Me.sourceFoldersLabel.Text = "scan for new files and playlists in the following folders:"
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(454, 255, 70, 21)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Proceed"
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(534, 255, 70, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Close"
        '
        'FileScannerPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.detectDuplicates)
        Me.Controls.Add(Me.newFilesMessage)
        Me.Controls.Add(Me.addToLibrary)
        Me.Controls.Add(Me.addToInbox)
        Me.Controls.Add(Me.importAudioFiles)
        Me.Controls.Add(Me.includeVideoFiles)
        Me.Controls.Add(Me.restrictTypesButton)
        Me.Controls.Add(Me.restrictTypes)
        Me.Controls.Add(Me.autoMinimise)
        Me.Controls.Add(Me.seperatorLine2)
        Me.Controls.Add(Me.importPlaylists)
        Me.Controls.Add(Me.processingMessage)
        Me.Controls.Add(Me.chooseFolders)
        Me.Controls.Add(Me.folderList)
        Me.Controls.Add(Me.sourceFoldersLabel)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Location = New System.Drawing.Point(6, 31)
        Me.Name = "FileScannerPanel"
        Me.Size = New System.Drawing.Size(618, 288)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
