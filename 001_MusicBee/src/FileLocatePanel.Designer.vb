Imports MusicBee.Controls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class FileLocatePanel
    Inherits DesignerPanel
    Private closeButton As Controls.Button

    Private fileList As VirtualListView
    Private infoMessage As Label

    Private actionButton As Button
    Private searchingDiscMessage As Label
    Private startStopSearchButton As Controls.Button

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If scannerThread IsNot Nothing AndAlso scannerThread.IsAlive() Then
            scannerThread.Abort()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.infoMessage = New Controls.Label
        Me.closeButton = New Controls.Button
        Me.fileList = New Controls.VirtualListView
        Me.actionButton = New Controls.Button
        Me.searchingDiscMessage = New Controls.Label
        Me.startStopSearchButton = New Controls.Button
        Me.SuspendLayout()
        '
        'infoMessage
        '
        Me.infoMessage.Bounds = New System.Drawing.Rectangle(9, 12, 10, 13)
        Me.infoMessage.Name = "infoMessage"
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(834, 355, 75, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Close"
        '
        'fileList
        '
        Me.fileList.AllowColumnReorder = False
        Me.fileList.Bounds = New System.Drawing.Rectangle(9, 38, 900, 300)
        Me.fileList.CheckBoxes = True
        Me.fileList.Name = "fileList"
        Me.fileList.ShowBorders = True
        Me.fileList.TabIndex = 0
        Me.fileList.TabStop = False
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(730, 355, 95, 21)
        Me.actionButton.Enabled = False
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Apply Changes"
        '
        'searchingDiscMessage
        '
        Me.searchingDiscMessage.Bounds = New System.Drawing.Rectangle(9, 359, 10, 13)
        Me.searchingDiscMessage.Name = "searchingDiscMessage"
        '
        'startStopSearchButton
        '
        Me.startStopSearchButton.Bounds = New System.Drawing.Rectangle(799, 9, 110, 21)
        Me.startStopSearchButton.Name = "startStopSearchButton"
        '
        'FileLocatePanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.startStopSearchButton)
        Me.Controls.Add(Me.searchingDiscMessage)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.infoMessage)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.fileList)
        Me.Name = "FileLocatePanel"
        Me.Size = New System.Drawing.Size(920, 388)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
