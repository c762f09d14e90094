<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LibrarySelectorAddNewPanel
    Inherits Controls.DesignerPanel

    Private components As System.ComponentModel.IContainer
    Private newLibraryFolder As MusicBee.Controls.TextBox
    Private newLibraryName As MusicBee.Controls.TextBox
    Private newLibraryNameLabel As MusicBee.Controls.Label
    Private actionButton As MusicBee.Controls.Button
    Private closeButton As MusicBee.Controls.Button
    Private existingLibraryUrl As MusicBee.Controls.TextBox
    Private existingLibraryCheck As MusicBee.Controls.RadioButton
    Private errorProvider As System.Windows.Forms.ErrorProvider
    Private monitoredFoldersIgnoreLabel As MusicBee.Controls.Label
    Private monitoredFoldersIgnoreKb As MusicBee.Controls.TextBox
    Private monitoredFoldersIgnoreCheck As MusicBee.Controls.CheckBox
    Private monitoredFoldersSelector As MusicBee.Controls.Button
    Private monitoredFolderList As MusicBee.Controls.ListView
    Private musicFoldersLabel As MusicBee.Controls.Label
    Private newLibraryCheck As MusicBee.Controls.RadioButton

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.musicFoldersLabel = New MusicBee.Controls.Label()
        Me.monitoredFoldersIgnoreLabel = New MusicBee.Controls.Label()
        Me.monitoredFoldersIgnoreKb = New MusicBee.Controls.TextBox()
        Me.monitoredFoldersIgnoreCheck = New MusicBee.Controls.CheckBox()
        Me.monitoredFoldersSelector = New MusicBee.Controls.Button()
        Me.monitoredFolderList = New MusicBee.Controls.ListView()
        Me.existingLibraryUrl = New MusicBee.Controls.TextBox()
        Me.newLibraryCheck = New MusicBee.Controls.RadioButton()
        Me.existingLibraryCheck = New MusicBee.Controls.RadioButton()
        Me.actionButton = New MusicBee.Controls.Button()
        Me.closeButton = New MusicBee.Controls.Button()
        Me.newLibraryNameLabel = New MusicBee.Controls.Label()
        Me.newLibraryName = New MusicBee.Controls.TextBox()
        Me.newLibraryFolder = New MusicBee.Controls.TextBox()
        Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'musicFoldersLabel
        '
        Me.musicFoldersLabel.Bounds = New System.Drawing.Rectangle(31, 111, 203, 13)
        Me.musicFoldersLabel.Name = "musicFoldersLabel"
        Me.musicFoldersLabel.Text = "scan music files from the following folders:"
        '
        'monitoredFoldersIgnoreLabel
        '
        Me.monitoredFoldersIgnoreLabel.Bounds = New System.Drawing.Rectangle(208, 207, 53, 13)
        Me.monitoredFoldersIgnoreLabel.Name = "monitoredFoldersIgnoreLabel"
        Me.monitoredFoldersIgnoreLabel.Text = "KB in size"
        '
        'monitoredFoldersIgnoreKb
        '
        Me.monitoredFoldersIgnoreKb.Bounds = New System.Drawing.Rectangle(163, 205, 39, 19)
        Me.monitoredFoldersIgnoreKb.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.monitoredFoldersIgnoreKb.MaxLength = 4
        Me.monitoredFoldersIgnoreKb.Name = "monitoredFoldersIgnoreKb"
        Me.monitoredFoldersIgnoreKb.TabIndex = 8
        Me.monitoredFoldersIgnoreKb.TabStop = False
        Me.monitoredFoldersIgnoreKb.Text = "20"
        '
        'monitoredFoldersIgnoreCheck
        '
        Me.monitoredFoldersIgnoreCheck.Bounds = New System.Drawing.Rectangle(30, 207, 134, 13)
        Me.monitoredFoldersIgnoreCheck.Checked = True
        Me.monitoredFoldersIgnoreCheck.CheckState = System.Windows.Forms.CheckState.Checked
        Me.monitoredFoldersIgnoreCheck.Name = "monitoredFoldersIgnoreCheck"
        Me.monitoredFoldersIgnoreCheck.TabIndex = 7
        Me.monitoredFoldersIgnoreCheck.Text = "ignore tracks less than "
        '
        'monitoredFoldersSelector
        '
        Me.monitoredFoldersSelector.Bounds = New System.Drawing.Rectangle(373, 109, 90, 17)
        Me.monitoredFoldersSelector.Name = "monitoredFoldersSelector"
        Me.monitoredFoldersSelector.Text = "Choose Folders"
        '
        'monitoredFolderList
        '
        Me.monitoredFolderList.Bounds = New System.Drawing.Rectangle(30, 129, 434, 68)
        Me.monitoredFolderList.CheckBoxes = True
        Me.monitoredFolderList.ItemHeight = 19
        Me.monitoredFolderList.Name = "monitoredFolderList"
        Me.monitoredFolderList.ShowBorders = True
        Me.monitoredFolderList.ShowHeader = False
        Me.monitoredFolderList.TabIndex = 0
        Me.monitoredFolderList.TabStop = False
        '
        'existingLibraryUrl
        '
        Me.existingLibraryUrl.Bounds = New System.Drawing.Rectangle(30, 279, 434, 19)
        Me.existingLibraryUrl.Name = "existingLibraryUrl"
        Me.existingLibraryUrl.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.existingLibraryUrl.TabIndex = 0
        Me.existingLibraryUrl.TabStop = False
        '
        'newLibraryCheck
        '
        Me.newLibraryCheck.Bounds = New System.Drawing.Rectangle(12, 23, 296, 13)
        Me.newLibraryCheck.Checked = True
        Me.newLibraryCheck.Name = "newLibraryCheck"
        Me.newLibraryCheck.TabIndex = 1
        Me.newLibraryCheck.Text = "create a new musicbee library database, located in folder:"
        '
        'existingLibraryCheck
        '
        Me.existingLibraryCheck.Bounds = New System.Drawing.Rectangle(14, 260, 356, 13)
        Me.existingLibraryCheck.Name = "existingLibraryCheck"
        Me.existingLibraryCheck.TabIndex = 100
        Me.existingLibraryCheck.Text = "or choose an existing library that no longer appears in the selection list:"
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(293, 333, 80, 21)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Add Library"
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(383, 333, 80, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Cancel"
        '
        'newLibraryNameLabel
        '
        Me.newLibraryNameLabel.Bounds = New System.Drawing.Rectangle(33, 64, 66, 13)
        Me.newLibraryNameLabel.Name = "newLibraryNameLabel"
        Me.newLibraryNameLabel.Text = "library name:"
        '
        'newLibraryName
        '
        Me.newLibraryName.Bounds = New System.Drawing.Rectangle(30, 81, 434, 19)
        Me.newLibraryName.EditMask = MusicBee.Controls.StandardEditMask.FilePath
        Me.newLibraryName.Name = "newLibraryName"
        Me.newLibraryName.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.newLibraryName.TabIndex = 3
        Me.newLibraryName.TabStop = False
        '
        'newLibraryFolder
        '
        Me.newLibraryFolder.Bounds = New System.Drawing.Rectangle(30, 41, 434, 19)
        Me.newLibraryFolder.Name = "newLibraryFolder"
        Me.newLibraryFolder.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.newLibraryFolder.TabIndex = 2
        Me.newLibraryFolder.TabStop = False
        '
        'errorProvider
        '
        Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.errorProvider.ContainerControl = Me
        '
        'LibrarySelectorAddNewPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.monitoredFoldersIgnoreKb)
        Me.Controls.Add(Me.monitoredFolderList)
        Me.Controls.Add(Me.existingLibraryUrl)
        Me.Controls.Add(Me.newLibraryName)
        Me.Controls.Add(Me.newLibraryFolder)
        Me.Controls.Add(Me.musicFoldersLabel)
        Me.Controls.Add(Me.monitoredFoldersIgnoreLabel)
        Me.Controls.Add(Me.monitoredFoldersIgnoreCheck)
        Me.Controls.Add(Me.monitoredFoldersSelector)
        Me.Controls.Add(Me.newLibraryCheck)
        Me.Controls.Add(Me.existingLibraryCheck)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.newLibraryNameLabel)
        Me.Name = "LibrarySelectorAddNewPanel"
        Me.Size = New System.Drawing.Size(482, 367)
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
