<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrackAutoTaggerPanel
Inherits Controls.DesignerPanel

    Private actionButton As Controls.Button
    Private closeButton As Controls.Button
    Private message As Controls.Label
    Private fileList As Controls.ListView
    Private autoMinimise As Controls.CheckBox

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Me.isClosing = True
        Me.Abort()

        If errorInfo IsNot Nothing Then errorInfo.Dispose()
        If toolTip IsNot Nothing Then toolTip.Dispose()
        If Me.cachedAlbumPictures IsNot Nothing Then
            For Each albumPicture As AlbumPictureInformation In Me.cachedAlbumPictures.Values
                albumPicture.Dispose()
            Next
        End If

        MyBase.Dispose(disposing)
    End Sub

    <Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.actionButton = New Controls.Button
        Me.autoMinimise = New Controls.CheckBox
        Me.fileList = New Controls.ListView
        Me.message = New Controls.Label
        Me.closeButton = New Controls.Button
        Me.SuspendLayout()
        '
        'actionButton
        '
        Me.actionButton.Location = New System.Drawing.Point(342, 202)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Padding = New System.Windows.Forms.Padding(0)
        Me.actionButton.Size = New System.Drawing.Size(85, 21)
        Me.actionButton.Text = "Proceed"
        Me.actionButton.Visible = False
        '
        'autoMinimise
        '
        Me.autoMinimise.Location = New System.Drawing.Point(10, 206)
        Me.autoMinimise.Name = "autoMinimise"
        Me.autoMinimise.Size = New System.Drawing.Size(274, 17)
        Me.autoMinimise.TabIndex = 10
        Me.autoMinimise.Text = "minimise to status bar when file auto-tag starts"
        '
        'fileList
        '
        Me.fileList.AllowColumnReorder = False
        Me.fileList.AllowColumnSorting = False
        Me.fileList.CheckBoxes = True
        Me.fileList.Location = New System.Drawing.Point(10, 44)
        Me.fileList.Name = "fileList"
        Me.fileList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fileList.Size = New System.Drawing.Size(512, 146)
        Me.fileList.TabIndex = 1
        Me.fileList.Visible = False
        '
        'message
        '
        Me.message.AutoSize = False
        Me.message.Location = New System.Drawing.Point(10, 10)
        Me.message.Name = "message"
        Me.message.Size = New System.Drawing.Size(512, 27)
        Me.message.TextTrimStyle = TextTrimStyle.WordBreak
        '
        'closeButton
        '
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Location = New System.Drawing.Point(437, 202)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(85, 21)
        Me.closeButton.Text = "Close"
        '
        'TrackAutoTaggerPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.autoMinimise)
        Me.Controls.Add(Me.fileList)
        Me.Controls.Add(Me.message)
        Me.Controls.Add(Me.closeButton)
        Me.Name = "TrackAutoTaggerPanel"
        Me.Size = New System.Drawing.Size(534, 234)
        Me.TabIndex = 0
        Me.ResumeLayout(False)

    End Sub

End Class
