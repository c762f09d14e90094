Partial Friend NotInheritable Class LibraryBackupPanel
    Inherits Controls.DesignerPanel

    Private actionButton As Controls.Button
    Private closeButton As Controls.Button
    Private copyFromLabel As Controls.Label
    Private copyToLabel As Controls.Label
    Private autoMinimise As Controls.CheckBox
    Private message As Controls.Label
    Private headerLabel As Controls.Label

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.headerLabel = New MusicBee.Controls.Label()
        Me.message = New MusicBee.Controls.Label()
        Me.autoMinimise = New MusicBee.Controls.CheckBox()
        Me.copyToLabel = New MusicBee.Controls.Label()
        Me.copyFromLabel = New MusicBee.Controls.Label()
        Me.actionButton = New MusicBee.Controls.Button()
        Me.closeButton = New MusicBee.Controls.Button()
        Me.SuspendLayout()
        '
        'headerLabel
        '
        Me.headerLabel.AutoSize = False
        Me.headerLabel.Location = New System.Drawing.Point(12, 14)
        Me.headerLabel.Name = "headerLabel"
        Me.headerLabel.Size = New System.Drawing.Size(505, 32)
        Me.headerLabel.Text = "Copies all files from each source folder to a backup folder, deleting any files fr" & _
"om the backup folder that are no longer in the source folder"
        Me.headerLabel.TextTrimStyle = TextTrimStyle.WordBreak
        '
        'message
        '
        Me.message.AutoSize = False
        Me.message.Location = New System.Drawing.Point(11, 179)
        Me.message.Name = "message"
        Me.message.Size = New System.Drawing.Size(505, 13)
        Me.message.TextTrimStyle = TextTrimStyle.EndEllipsis
        '
        'autoMinimise
        '
        Me.autoMinimise.Location = New System.Drawing.Point(11, 213)
        Me.autoMinimise.Name = "autoMinimise"
        Me.autoMinimise.Size = New System.Drawing.Size(267, 17)
        Me.autoMinimise.TabIndex = 10000
        Me.autoMinimise.Text = "minimise to status bar when file backup starts"
        '
        'copyToLabel
        '
        Me.copyToLabel.Location = New System.Drawing.Point(275, 53)
        Me.copyToLabel.Name = "copyToLabel"
        Me.copyToLabel.Size = New System.Drawing.Size(83, 17)
        Me.copyToLabel.Text = "backup folder:"
        '
        'copyFromLabel
        '
        Me.copyFromLabel.Location = New System.Drawing.Point(27, 53)
        Me.copyFromLabel.Name = "copyFromLabel"
        Me.copyFromLabel.Size = New System.Drawing.Size(79, 17)
        Me.copyFromLabel.Text = "source folder:"
        '
        'actionButton
        '
        Me.actionButton.Location = New System.Drawing.Point(368, 209)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Padding = New System.Windows.Forms.Padding(0)
        Me.actionButton.Size = New System.Drawing.Size(70, 21)
        Me.actionButton.Text = "Execute"
        '
        'closeButton
        '
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Location = New System.Drawing.Point(448, 209)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(70, 21)
        Me.closeButton.Text = "Close"
        '
        'LibraryBackupPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.headerLabel)
        Me.Controls.Add(Me.message)
        Me.Controls.Add(Me.autoMinimise)
        Me.Controls.Add(Me.copyToLabel)
        Me.Controls.Add(Me.copyFromLabel)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Name = "LibraryBackupPanel"
        Me.Size = New System.Drawing.Size(534, 243)
        Me.TabIndex = 1
        Me.ResumeLayout(False)

    End Sub


End Class
