<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FileOrganiserPanel
    Inherits Controls.DesignerPanel

    Protected Overrides Sub Dispose(disposing As Boolean)
        Me.Abort()
        Me.components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.closeButton = New MusicBee.Controls.Button()
        Me.actionButton = New MusicBee.Controls.Button()
        Me.fileList = New MusicBee.Controls.VirtualListView()
        Me.excludeMissingTags = New MusicBee.Controls.CheckBox()
        Me.duplicatesWarningLabel = New MusicBee.Controls.Label()
        Me.moveAllFiles = New MusicBee.Controls.CheckBox()
        Me.replaceExisting = New MusicBee.Controls.CheckBox()
        Me.addRuleButton = New MusicBee.Controls.Button()
        Me.namingTemplateEnabled = New MusicBee.Controls.CheckBox()
        Me.toPathEnabled = New MusicBee.Controls.CheckBox()
        Me.fromPathLabel = New MusicBee.Controls.Label()
        Me.moveLabel = New MusicBee.Controls.Label()
        Me.charMappingButton = New MusicBee.Controls.Button()
        Me.presets = New MusicBee.Controls.ComboBox()
        Me.presetHeader = New MusicBee.Controls.Label()
        Me.addToLibrary = New MusicBee.Controls.CheckBox()
        Me.autoMinimise = New MusicBee.Controls.CheckBox()
        Me.libraryWarningLabel = New MusicBee.Controls.Label()
        Me.folderErrorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        CType(Me.folderErrorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(723, 329, 70, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Close"
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(643, 329, 70, 21)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Proceed"
        '
        'fileList
        '
        Me.fileList.AllowColumnReorder = False
        Me.fileList.AllowColumnSorting = False
        Me.fileList.Bounds = New System.Drawing.Rectangle(10, 91, 781, 125)
        Me.fileList.CheckBoxes = True
        Me.fileList.Name = "fileList"
        Me.fileList.ReadOnly = False
        Me.fileList.ShowBorders = True
        Me.fileList.TabIndex = 0
        Me.fileList.TabStop = False
        '
        'excludeMissingTags
        '
        Me.excludeMissingTags.Bounds = New System.Drawing.Rectangle(10, 239, 247, 13)
        Me.excludeMissingTags.Name = "excludeMissingTags"
        Me.excludeMissingTags.TabIndex = 101
        Me.excludeMissingTags.Text = "do not reorganise files with missing naming tags"
        '
        'duplicatesWarningLabel
        '
        Me.duplicatesWarningLabel.AutoSize = False
        Me.duplicatesWarningLabel.Bounds = New System.Drawing.Rectangle(370, 239, 420, 33)
        Me.duplicatesWarningLabel.Name = "duplicatesWarningLabel"
        Me.duplicatesWarningLabel.Text = "duplicate filenames exist - please edit and change those filenames"
        Me.duplicatesWarningLabel.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.duplicatesWarningLabel.TextTrimStyle = TextTrimStyle.WordBreak
        Me.duplicatesWarningLabel.Visible = False
        '
        'moveAllFiles
        '
        Me.moveAllFiles.Bounds = New System.Drawing.Rectangle(10, 275, 194, 13)
        Me.moveAllFiles.Name = "moveAllFiles"
        Me.moveAllFiles.TabIndex = 103
        Me.moveAllFiles.Text = "also move remaining non-media files"
        '
        'replaceExisting
        '
        Me.replaceExisting.Bounds = New System.Drawing.Rectangle(398, 96, 179, 13)
        Me.replaceExisting.Name = "replaceExisting"
        Me.replaceExisting.TabIndex = 104
        Me.replaceExisting.Text = "allow existing files to be replaced"
        '
        'addRuleButton
        '
        Me.addRuleButton.Bounds = New System.Drawing.Rectangle(10, 55, 118, 17)
        Me.addRuleButton.Name = "addRuleButton"
        Me.addRuleButton.Text = "Add Drive Mapping"
        '
        'namingTemplateEnabled
        '
        Me.namingTemplateEnabled.Bounds = New System.Drawing.Rectangle(499, 37, 105, 13)
        Me.namingTemplateEnabled.Name = "namingTemplateEnabled"
        Me.namingTemplateEnabled.ShowFocusCues = False
        Me.namingTemplateEnabled.TabIndex = 0
        Me.namingTemplateEnabled.TabStop = False
        Me.namingTemplateEnabled.Text = "naming template:"
        '
        'toPathEnabled
        '
        Me.toPathEnabled.Bounds = New System.Drawing.Rectangle(224, 37, 66, 13)
        Me.toPathEnabled.Name = "toPathEnabled"
        Me.toPathEnabled.ShowFocusCues = False
        Me.toPathEnabled.TabIndex = 0
        Me.toPathEnabled.TabStop = False
        Me.toPathEnabled.Text = "to folder:"
        '
        'fromPathLabel
        '
        Me.fromPathLabel.Bounds = New System.Drawing.Rectangle(132, 37, 48, 13)
        Me.fromPathLabel.Name = "fromPathLabel"
        Me.fromPathLabel.Text = "on drive:"
        '
        'moveLabel
        '
        Me.moveLabel.Bounds = New System.Drawing.Rectangle(28, 37, 36, 13)
        Me.moveLabel.Name = "moveLabel"
        Me.moveLabel.Text = "move:"
        '
        'charMappingButton
        '
        Me.charMappingButton.Bounds = New System.Drawing.Rectangle(656, 8, 135, 19)
        Me.charMappingButton.Name = "charMappingButton"
        Me.charMappingButton.Text = "Filename Char Mapping..."
        '
        'presets
        '
        Me.presets.Bounds = New System.Drawing.Rectangle(60, 8, 452, 19)
        Me.presets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.presets.MaxDropDownItems = 16
        Me.presets.Name = "presets"
        Me.presets.TabIndex = 0
        Me.presets.TabStop = False
        '
        'presetHeader
        '
        Me.presetHeader.Bounds = New System.Drawing.Rectangle(10, 11, 44, 13)
        Me.presetHeader.Name = "presetHeader"
        Me.presetHeader.Text = "presets:"
        '
        'addToLibrary
        '
        Me.addToLibrary.Bounds = New System.Drawing.Rectangle(10, 257, 85, 13)
        Me.addToLibrary.Name = "addToLibrary"
        Me.addToLibrary.TabIndex = 102
        Me.addToLibrary.Text = "add to library"
        '
        'autoMinimise
        '
        Me.autoMinimise.Bounds = New System.Drawing.Rectangle(10, 332, 267, 13)
        Me.autoMinimise.Name = "autoMinimise"
        Me.autoMinimise.TabIndex = 120
        Me.autoMinimise.Text = "minimise to status bar when file reorganisation starts"
        '
        'libraryWarningLabel
        '
        Me.libraryWarningLabel.Bounds = New System.Drawing.Rectangle(10, 9, 405, 13)
        Me.libraryWarningLabel.Name = "libraryWarningLabel"
        Me.libraryWarningLabel.Text = "Define the rules for organising files in your library - files not in your library" & _
    " are excluded"
        Me.libraryWarningLabel.Visible = False
        '
        'folderErrorProvider
        '
        Me.folderErrorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.folderErrorProvider.ContainerControl = Me
        '
        'FileOrganiserPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.replaceExisting)
        Me.Controls.Add(Me.addRuleButton)
        Me.Controls.Add(Me.namingTemplateEnabled)
        Me.Controls.Add(Me.toPathEnabled)
        Me.Controls.Add(Me.fromPathLabel)
        Me.Controls.Add(Me.moveLabel)
        Me.Controls.Add(Me.fileList)
        Me.Controls.Add(Me.charMappingButton)
        Me.Controls.Add(Me.presets)
        Me.Controls.Add(Me.presetHeader)
        Me.Controls.Add(Me.duplicatesWarningLabel)
        Me.Controls.Add(Me.addToLibrary)
        Me.Controls.Add(Me.autoMinimise)
        Me.Controls.Add(Me.moveAllFiles)
        Me.Controls.Add(Me.excludeMissingTags)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.libraryWarningLabel)
        Me.Name = "FileOrganiserPanel"
        Me.Size = New System.Drawing.Size(804, 358)
        CType(Me.folderErrorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private actionButton As Controls.Button
    Private closeButton As Controls.Button
    Private moveAllFiles As Controls.CheckBox
    Private duplicatesWarningLabel As Controls.Label
    Private excludeMissingTags As Controls.CheckBox
    Private fileList As Controls.VirtualListView
    Private autoMinimise As Controls.CheckBox
    Private addToLibrary As Controls.CheckBox
    Private charMappingButton As Controls.Button
    Private replaceExisting As Controls.CheckBox
    Private presetHeader As Controls.Label
    Private presets As Controls.ComboBox
    Private namingTemplateEnabled As Controls.CheckBox
    Private toPathEnabled As Controls.CheckBox
    Private fromPathLabel As Controls.Label
    Private moveLabel As Controls.Label
    Private addRuleButton As Controls.Button
    Private libraryWarningLabel As Controls.Label
    Private folderErrorProvider As System.Windows.Forms.ErrorProvider
End Class
