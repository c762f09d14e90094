<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class FileConverterPanel
    Inherits MusicBee.Controls.DesignerPanel

    ''' <summary> 
    ''' Required designer variable.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Abort()
        ResumeFolderMonitoring()

        components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

#Region "Component Designer generated code"

    ''' <summary> 
    ''' Required method for Designer support - do not modify 
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.inboxCheck = New MusicBee.Controls.CheckBox
        Me.resample44K = New MusicBee.Controls.CheckBox
        Me.artworkSettingsPanel = New MusicBee.Controls.Panel
        Me.artworkAlwaysEmbded = New MusicBee.Controls.RadioButton
        Me.artworkPreserve = New MusicBee.Controls.RadioButton
        Me.artworkSettingsLabel = New MusicBee.Controls.Label
        Me.ratingsPanel = New MusicBee.Controls.Panel
        Me.ratingsCopy = New MusicBee.Controls.RadioButton
        Me.ratingsReset = New MusicBee.Controls.RadioButton
        Me.ratingsLabel = New MusicBee.Controls.Label
        Me.permanentAdjustPanel = New MusicBee.Controls.Panel
        Me.permanentAdjustAlbum = New MusicBee.Controls.RadioButton
        Me.permanentAdjustVolumeCheck = New MusicBee.Controls.CheckBox
        Me.permanentAdjustIndividual = New MusicBee.Controls.RadioButton
        Me.destination = New MusicBee.Controls.TextBox
        Me.outputToPanel = New MusicBee.Controls.Panel
        Me.outputToNewFolder = New MusicBee.Controls.RadioButton
        Me.deletedWarning = New MusicBee.Controls.Label
        Me.outputToOrigFolder = New MusicBee.Controls.RadioButton
        Me.deleteOriginalCheck = New MusicBee.Controls.RadioButton
        Me.seperatorLine = New MusicBee.Controls.Line
        Me.autoMinimise = New MusicBee.Controls.CheckBox
        Me.useFileNaming = New MusicBee.Controls.CheckBox
        Me.fileNamingTemplate = New MusicBee.Controls.TemplateBuilderTextBox
        Me.convertToFormat = New MusicBee.Controls.ComboBox
        Me.encodingProfileList = New MusicBee.Controls.ComboBox
        Me.encodingProfileLabel = New MusicBee.Controls.Label
        Me.dontOverwriteCheck = New MusicBee.Controls.CheckBox
        Me.fileList = New MusicBee.Controls.VirtualListView
        Me.convertToFormatLabel = New MusicBee.Controls.Label
        Me.actionButton = New MusicBee.Controls.Button
        Me.closeButton = New MusicBee.Controls.Button
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.artworkSettingsPanel.SuspendLayout()
        Me.ratingsPanel.SuspendLayout()
        Me.permanentAdjustPanel.SuspendLayout()
        Me.outputToPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'errorProvider
        '
        Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.errorProvider.ContainerControl = Me
        '
        'inboxCheck
        '
        Me.inboxCheck.Bounds = New System.Drawing.Rectangle(9, 322, 174, 13)
        Me.inboxCheck.Name = "inboxCheck"
        Me.inboxCheck.TabIndex = 14
        Me.inboxCheck.Text = "add converted files to the Inbox"
        '
        'resample44K
        '
        Me.resample44K.Bounds = New System.Drawing.Rectangle(105, 178, 110, 13)
        Me.resample44K.Name = "resample44K"
        Me.resample44K.TabIndex = 4
        Me.resample44K.Text = "resample to 44.1K"
        Me.resample44K.Visible = False
        '
        'artworkSettingsPanel
        '
        Me.artworkSettingsPanel.Bounds = New System.Drawing.Rectangle(171, 372, 274, 53)
        Me.artworkSettingsPanel.Controls.Add(Me.artworkAlwaysEmbded)
        Me.artworkSettingsPanel.Controls.Add(Me.artworkPreserve)
        Me.artworkSettingsPanel.Controls.Add(Me.artworkSettingsLabel)
        Me.artworkSettingsPanel.Name = "artworkSettingsPanel"
        Me.artworkSettingsPanel.TabIndex = 21
        Me.artworkSettingsPanel.TabStop = False
        '
        'artworkAlwaysEmbded
        '
        Me.artworkAlwaysEmbded.Bounds = New System.Drawing.Rectangle(0, 35, 170, 13)
        Me.artworkAlwaysEmbded.Name = "artworkAlwaysEmbded"
        Me.artworkAlwaysEmbded.ShowFocusCues = False
        Me.artworkAlwaysEmbded.TabIndex = 2
        Me.artworkAlwaysEmbded.Text = "always embed in converted file"
        '
        'artworkPreserve
        '
        Me.artworkPreserve.Bounds = New System.Drawing.Rectangle(0, 18, 161, 13)
        Me.artworkPreserve.Name = "artworkPreserve"
        Me.artworkPreserve.ShowFocusCues = False
        Me.artworkPreserve.TabIndex = 1
        Me.artworkPreserve.Text = "copy settings from source file"
        '
        'artworkSettingsLabel
        '
        Me.artworkSettingsLabel.Bounds = New System.Drawing.Rectangle(0, 0, 45, 13)
        Me.artworkSettingsLabel.Name = "artworkSettingsLabel"
        Me.artworkSettingsLabel.Text = "artwork:"
        '
        'ratingsPanel
        '
        Me.ratingsPanel.Bounds = New System.Drawing.Rectangle(9, 372, 132, 53)
        Me.ratingsPanel.Controls.Add(Me.ratingsCopy)
        Me.ratingsPanel.Controls.Add(Me.ratingsReset)
        Me.ratingsPanel.Controls.Add(Me.ratingsLabel)
        Me.ratingsPanel.Name = "ratingsPanel"
        Me.ratingsPanel.TabIndex = 20
        Me.ratingsPanel.TabStop = False
        '
        'ratingsCopy
        '
        Me.ratingsCopy.Bounds = New System.Drawing.Rectangle(0, 35, 122, 13)
        Me.ratingsCopy.Name = "ratingsCopy"
        Me.ratingsCopy.ShowFocusCues = False
        Me.ratingsCopy.TabIndex = 2
        Me.ratingsCopy.Text = "copy from source file"
        '
        'ratingsReset
        '
        Me.ratingsReset.Bounds = New System.Drawing.Rectangle(0, 18, 83, 13)
        Me.ratingsReset.Name = "ratingsReset"
        Me.ratingsReset.ShowFocusCues = False
        Me.ratingsReset.TabIndex = 1
        Me.ratingsReset.Text = "reset to zero"
        '
        'ratingsLabel
        '
        Me.ratingsLabel.Bounds = New System.Drawing.Rectangle(0, 0, 102, 13)
        Me.ratingsLabel.Name = "ratingsLabel"
        Me.ratingsLabel.Text = "play and skip count:"
        '
        'permanentAdjustPanel
        '
        Me.permanentAdjustPanel.Bounds = New System.Drawing.Rectangle(345, 140, 166, 56)
        Me.permanentAdjustPanel.Controls.Add(Me.permanentAdjustAlbum)
        Me.permanentAdjustPanel.Controls.Add(Me.permanentAdjustVolumeCheck)
        Me.permanentAdjustPanel.Controls.Add(Me.permanentAdjustIndividual)
        Me.permanentAdjustPanel.Name = "permanentAdjustPanel"
        Me.permanentAdjustPanel.TabIndex = 3
        Me.permanentAdjustPanel.TabStop = False
        '
        'permanentAdjustAlbum
        '
        Me.permanentAdjustAlbum.Bounds = New System.Drawing.Rectangle(16, 35, 135, 13)
        Me.permanentAdjustAlbum.Enabled = False
        Me.permanentAdjustAlbum.Name = "permanentAdjustAlbum"
        Me.permanentAdjustAlbum.ShowFocusCues = False
        Me.permanentAdjustAlbum.TabIndex = 2
        Me.permanentAdjustAlbum.Text = "albums to same volume"
        '
        'permanentAdjustVolumeCheck
        '
        Me.permanentAdjustVolumeCheck.Bounds = New System.Drawing.Rectangle(0, 0, 153, 13)
        Me.permanentAdjustVolumeCheck.Name = "permanentAdjustVolumeCheck"
        Me.permanentAdjustVolumeCheck.TabIndex = 0
        Me.permanentAdjustVolumeCheck.Text = "permanently adjust volume:"
        '
        'permanentAdjustIndividual
        '
        Me.permanentAdjustIndividual.Bounds = New System.Drawing.Rectangle(16, 18, 131, 13)
        Me.permanentAdjustIndividual.Enabled = False
        Me.permanentAdjustIndividual.Name = "permanentAdjustIndividual"
        Me.permanentAdjustIndividual.ShowFocusCues = False
        Me.permanentAdjustIndividual.TabIndex = 1
        Me.permanentAdjustIndividual.Text = "tracks to same volume"
        '
        'destination
        '
        CType(Me.destination, MusicBee.Controls.Panel).Bounds = New System.Drawing.Rectangle(28, 257, 483, 19)
        Me.destination.Enabled = False
        Me.destination.Name = "destination"
        Me.destination.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.destination.TabIndex = 21
        Me.destination.TabStop = False
        '
        'outputToPanel
        '
        Me.outputToPanel.Bounds = New System.Drawing.Rectangle(9, 203, 501, 51)
        Me.outputToPanel.Controls.Add(Me.outputToNewFolder)
        Me.outputToPanel.Controls.Add(Me.deletedWarning)
        Me.outputToPanel.Controls.Add(Me.outputToOrigFolder)
        Me.outputToPanel.Controls.Add(Me.deleteOriginalCheck)
        Me.outputToPanel.Name = "outputToPanel"
        Me.outputToPanel.TabIndex = 20
        Me.outputToPanel.TabStop = False
        '
        'outputToNewFolder
        '
        Me.outputToNewFolder.Bounds = New System.Drawing.Rectangle(0, 36, 110, 13)
        Me.outputToNewFolder.Name = "outputToNewFolder"
        Me.outputToNewFolder.ShowFocusCues = False
        Me.outputToNewFolder.TabIndex = 12
        Me.outputToNewFolder.Text = "or to a new folder:"
        '
        'deletedWarning
        '
        Me.deletedWarning.Bounds = New System.Drawing.Rectangle(139, 18, 150, 13)
        Me.deletedWarning.Name = "deletedWarning"
        Me.deletedWarning.Text = "- the original file will be deleted"
        '
        'outputToOrigFolder
        '
        Me.outputToOrigFolder.Bounds = New System.Drawing.Rectangle(0, 0, 165, 13)
        Me.outputToOrigFolder.Name = "outputToOrigFolder"
        Me.outputToOrigFolder.ShowFocusCues = False
        Me.outputToOrigFolder.TabIndex = 11
        Me.outputToOrigFolder.Text = "output to the source file folder"
        '
        'deleteOriginalCheck
        '
        Me.deleteOriginalCheck.Bounds = New System.Drawing.Rectangle(0, 18, 129, 13)
        Me.deleteOriginalCheck.Name = "deleteOriginalCheck"
        Me.deleteOriginalCheck.ShowFocusCues = False
        Me.deleteOriginalCheck.TabIndex = 10
        Me.deleteOriginalCheck.Text = "replace the source file"
        '
        'seperatorLine
        '
        Me.seperatorLine.Bounds = New System.Drawing.Rectangle(5, 443, 529, 1)
        Me.seperatorLine.Name = "seperatorLine"
        '
        'autoMinimise
        '
        Me.autoMinimise.Bounds = New System.Drawing.Rectangle(9, 460, 253, 13)
        Me.autoMinimise.Name = "autoMinimise"
        Me.autoMinimise.TabIndex = 7
        Me.autoMinimise.Text = "minimise to status bar when file conversion starts"
        '
        'useFileNaming
        '
        Me.useFileNaming.Bounds = New System.Drawing.Rectangle(28, 281, 180, 13)
        Me.useFileNaming.Name = "useFileNaming"
        Me.useFileNaming.TabIndex = 13
        Me.useFileNaming.Text = "organise sub-folder and filename:"
        '
        'fileNamingTemplate
        '
        CType(Me.fileNamingTemplate, MusicBee.Controls.Panel).Bounds = New System.Drawing.Rectangle(28, 297, 483, 19)
        Me.fileNamingTemplate.EditMask = MusicBee.Controls.StandardEditMask.FileNamingTemplate
        CType(Me.fileNamingTemplate, MusicBee.Controls.TextBox).Enabled = False
        Me.fileNamingTemplate.Name = "fileNamingTemplate"
        Me.fileNamingTemplate.Padding = New System.Windows.Forms.Padding(2, 2, 20, 2)
        Me.fileNamingTemplate.TabIndex = 23
        Me.fileNamingTemplate.TabStop = False
        '
        'convertToFormat
        '
        Me.convertToFormat.Bounds = New System.Drawing.Rectangle(9, 157, 80, 19)
        Me.convertToFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.convertToFormat.MaxDropDownItems = 16
        Me.convertToFormat.Name = "convertToFormat"
        Me.convertToFormat.TabIndex = 1
        '
        'encodingProfileList
        '
        Me.encodingProfileList.Bounds = New System.Drawing.Rectangle(105, 157, 180, 19)
        Me.encodingProfileList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.encodingProfileList.Name = "encodingProfile"
        Me.encodingProfileList.TabIndex = 2
        '
        'encodingProfileLabel
        '
        Me.encodingProfileLabel.Bounds = New System.Drawing.Rectangle(105, 140, 85, 13)
        Me.encodingProfileLabel.Name = "encodingProfileLabel"
        Me.encodingProfileLabel.Text = "encoding profile:"
        '
        'dontOverwriteCheck
        '
        Me.dontOverwriteCheck.Bounds = New System.Drawing.Rectangle(9, 340, 418, 13)
        Me.dontOverwriteCheck.Name = "dontOverwriteCheck"
        Me.dontOverwriteCheck.TabIndex = 15
        Me.dontOverwriteCheck.Text = "when the output file already exists, skip conversion and synchronise tag values o" & _
            "nly"
        Me.toolTip.SetToolTip(Me.dontOverwriteCheck, "when unticked, the file will be overwritten")
        '
        'fileList
        '
        Me.fileList.AllowColumnReorder = False
        Me.fileList.Bounds = New System.Drawing.Rectangle(9, 11, 522, 112)
        Me.fileList.CheckBoxes = True
        Me.fileList.Name = "fileList"
        Me.fileList.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.fileList.ShowBorders = True
        Me.fileList.TabIndex = 0
        Me.fileList.TabStop = False
        '
        'convertToFormatLabel
        '
        Me.convertToFormatLabel.Bounds = New System.Drawing.Rectangle(9, 140, 60, 13)
        Me.convertToFormatLabel.Name = "convertToFormatLabel"
        Me.convertToFormatLabel.Text = "encode as:"
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(378, 457, 70, 21)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Proceed"
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(460, 457, 70, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Close"
        '
        'FileConverterPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.inboxCheck)
        Me.Controls.Add(Me.resample44K)
        Me.Controls.Add(Me.artworkSettingsPanel)
        Me.Controls.Add(Me.ratingsPanel)
        Me.Controls.Add(Me.permanentAdjustPanel)
        Me.Controls.Add(Me.destination)
        Me.Controls.Add(Me.outputToPanel)
        Me.Controls.Add(Me.seperatorLine)
        Me.Controls.Add(Me.autoMinimise)
        Me.Controls.Add(Me.useFileNaming)
        Me.Controls.Add(Me.fileNamingTemplate)
        Me.Controls.Add(Me.convertToFormat)
        Me.Controls.Add(Me.encodingProfileList)
        Me.Controls.Add(Me.encodingProfileLabel)
        Me.Controls.Add(Me.dontOverwriteCheck)
        Me.Controls.Add(Me.fileList)
        Me.Controls.Add(Me.convertToFormatLabel)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Name = "FileConverterPanel"
        Me.Size = New System.Drawing.Size(543, 489)
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.artworkSettingsPanel.ResumeLayout(False)
        Me.artworkSettingsPanel.PerformLayout()
        Me.ratingsPanel.ResumeLayout(False)
        Me.ratingsPanel.PerformLayout()
        Me.permanentAdjustPanel.ResumeLayout(False)
        Me.permanentAdjustPanel.PerformLayout()
        Me.outputToPanel.ResumeLayout(False)
        Me.outputToPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region

    Private actionButton As MusicBee.Controls.Button
    Private closeButton As MusicBee.Controls.Button
    Private destination As MusicBee.Controls.TextBox
    Private convertToFormatLabel As MusicBee.Controls.Label
    Private convertToFormat As MusicBee.Controls.ComboBox
    Private encodingProfileList As MusicBee.Controls.ComboBox
    Private fileList As MusicBee.Controls.VirtualListView
    Private errorProvider As System.Windows.Forms.ErrorProvider
    Private permanentAdjustVolumeCheck As MusicBee.Controls.CheckBox
    Private permanentAdjustPanel As MusicBee.Controls.Panel
    Private permanentAdjustAlbum As MusicBee.Controls.RadioButton
    Private permanentAdjustIndividual As MusicBee.Controls.RadioButton
    Private dontOverwriteCheck As MusicBee.Controls.CheckBox
    Private toolTip As System.Windows.Forms.ToolTip
    Private encodingProfileLabel As MusicBee.Controls.Label
    Private fileNamingTemplate As MusicBee.Controls.TemplateBuilderTextBox
    Private useFileNaming As MusicBee.Controls.CheckBox
    Private artworkSettingsPanel As MusicBee.Controls.Panel
    Private artworkSettingsLabel As MusicBee.Controls.Label
    Private artworkAlwaysEmbded As MusicBee.Controls.RadioButton
    Private artworkPreserve As MusicBee.Controls.RadioButton
    Private autoMinimise As MusicBee.Controls.CheckBox
    Private seperatorLine As MusicBee.Controls.Line
    Private deleteOriginalCheck As MusicBee.Controls.RadioButton
    Private outputToPanel As MusicBee.Controls.Panel
    Private outputToNewFolder As MusicBee.Controls.RadioButton
    Private outputToOrigFolder As MusicBee.Controls.RadioButton
    Private deletedWarning As MusicBee.Controls.Label
    Private ratingsPanel As MusicBee.Controls.Panel
    Private ratingsCopy As MusicBee.Controls.RadioButton
    Private ratingsReset As MusicBee.Controls.RadioButton
    Private ratingsLabel As MusicBee.Controls.Label
    Private resample44K As MusicBee.Controls.CheckBox
    Private inboxCheck As MusicBee.Controls.CheckBox
End Class
