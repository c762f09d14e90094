<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class LibrarySelectorPanel

    Private message As MusicBee.Controls.Label
    Private header As MusicBee.Controls.Label
    Private addLibraryButton As MusicBee.Controls.Button
    Private chooseLibraryButton As MusicBee.Controls.Button
    Private closeButton As MusicBee.Controls.Button
    Private alwaysAsk As MusicBee.Controls.CheckBox
    Private fileList As MusicBee.Controls.ListView
    Private removeButton As MusicBee.Controls.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.removeButton = New MusicBee.Controls.Button
        Me.alwaysAsk = New MusicBee.Controls.CheckBox
        Me.fileList = New MusicBee.Controls.ListView
        Me.addLibraryButton = New MusicBee.Controls.Button
        Me.chooseLibraryButton = New MusicBee.Controls.Button
        Me.closeButton = New MusicBee.Controls.Button
        Me.message = New MusicBee.Controls.Label
        Me.header = New MusicBee.Controls.Label
        Me.SuspendLayout()
        '
        'removeButton
        '
        Me.removeButton.Location = New System.Drawing.Point(377, 120)
        Me.removeButton.Name = "removeButton"
        Me.removeButton.Size = New System.Drawing.Size(90, 21)
        Me.removeButton.Text = "Remove"
        Me.removeButton.Visible = False
        '
        'alwaysAsk
        '
        Me.alwaysAsk.Location = New System.Drawing.Point(16, 205)
        Me.alwaysAsk.Name = "alwaysAsk"
        Me.alwaysAsk.Size = New System.Drawing.Size(313, 15)
        Me.alwaysAsk.TabIndex = 0
        Me.alwaysAsk.TabStop = False
        Me.alwaysAsk.Text = "always prompt for library selection when MusicBee starts up"
        '
        'fileList
        '
        Me.fileList.AllowColumnSorting = False
        Me.fileList.Location = New System.Drawing.Point(16, 74)
        Me.fileList.Name = "fileList"
        Me.fileList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fileList.Size = New System.Drawing.Size(340, 117)
        Me.fileList.TabIndex = 0
        '
        'addLibraryButton
        '
        Me.addLibraryButton.Location = New System.Drawing.Point(377, 97)
        Me.addLibraryButton.Name = "addLibraryButton"
        Me.addLibraryButton.Size = New System.Drawing.Size(90, 21)
        Me.addLibraryButton.Text = "Create New..."
        '
        'chooseLibraryButton
        '
        Me.chooseLibraryButton.Location = New System.Drawing.Point(377, 74)
        Me.chooseLibraryButton.Name = "chooseLibraryButton"
        Me.chooseLibraryButton.Size = New System.Drawing.Size(90, 21)
        Me.chooseLibraryButton.Text = "Select"
        '
        'closeButton
        '
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Location = New System.Drawing.Point(377, 120)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(90, 21)
        Me.closeButton.Text = "Quit"
        '
        'message
        '
        Me.message.AutoSize = False
        Me.message.Location = New System.Drawing.Point(16, 33)
        Me.message.Name = "message"
        Me.message.Size = New System.Drawing.Size(451, 31)
        Me.message.Text = "A library needs to be selected to continue. You can choose an existing library or" & _
            " create a new one."
        Me.message.TextTrimStyle = TextTrimStyle.WordBreak
        '
        'header
        '
        Me.header.Location = New System.Drawing.Point(16, 16)
        Me.header.Name = "header"
        Me.header.Size = New System.Drawing.Size(108, 15)
        Me.header.Text = "Choose Music Library"
        '
        'LibrarySelectorPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.removeButton)
        Me.Controls.Add(Me.alwaysAsk)
        Me.Controls.Add(Me.fileList)
        Me.Controls.Add(Me.addLibraryButton)
        Me.Controls.Add(Me.chooseLibraryButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.message)
        Me.Controls.Add(Me.header)
        Me.Name = "LibrarySelectorPanel"
        Me.Size = New System.Drawing.Size(485, 236)
        Me.TabIndex = 0
        Me.ResumeLayout(False)

    End Sub

End Class
