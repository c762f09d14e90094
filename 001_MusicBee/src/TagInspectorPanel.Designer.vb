<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class TagInspectorPanel
    Inherits Controls.DesignerPanel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private actionButton As Controls.Button
    Private closeButton As Controls.Button
    Private tagGrid As Controls.ListView
    Private addButton As Controls.Button
    Private deleteButton As Controls.Button
    Private editButton As Controls.Button
    Private toolTip As System.Windows.Forms.ToolTip
    Private ratingMessage As Controls.Label
    Private format2 As Controls.RadioButton
    Private format1 As Controls.RadioButton
    Private formatLabel As Controls.Label
    Private format3 As Controls.RadioButton
    Private moveUpButton As Controls.Button
    Private moveDownButton As Controls.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.format3 = New MusicBee.Controls.RadioButton
        Me.format2 = New MusicBee.Controls.RadioButton
        Me.format1 = New MusicBee.Controls.RadioButton
        Me.formatLabel = New MusicBee.Controls.Label
        Me.deleteButton = New MusicBee.Controls.Button
        Me.editButton = New MusicBee.Controls.Button
        Me.addButton = New MusicBee.Controls.Button
        Me.tagGrid = New MusicBee.Controls.ListView
        Me.actionButton = New MusicBee.Controls.Button
        Me.closeButton = New MusicBee.Controls.Button
        Me.ratingMessage = New MusicBee.Controls.Label
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.moveDownButton = New MusicBee.Controls.Button
        Me.moveUpButton = New MusicBee.Controls.Button
        Me.SuspendLayout()
        '
        'format3
        '
        Me.format3.Bounds = New System.Drawing.Rectangle(189, 9, 58, 13)
        Me.format3.Name = "format3"
        Me.format3.TabIndex = 0
        Me.format3.TabStop = False
        Me.format3.Text = "APEv2"
        Me.format3.Visible = False
        '
        'format2
        '
        Me.format2.Bounds = New System.Drawing.Rectangle(124, 9, 54, 13)
        Me.format2.Name = "format2"
        Me.format2.TabIndex = 0
        Me.format2.TabStop = False
        Me.format2.Text = "ID3v2"
        Me.format2.Visible = False
        '
        'format1
        '
        Me.format1.Bounds = New System.Drawing.Rectangle(59, 9, 54, 13)
        Me.format1.Name = "format1"
        Me.format1.TabIndex = 0
        Me.format1.TabStop = False
        Me.format1.Text = "ID3v1"
        '
        'formatLabel
        '
        Me.formatLabel.Bounds = New System.Drawing.Rectangle(10, 9, 39, 13)
        Me.formatLabel.Name = "formatLabel"
        Me.formatLabel.Text = "format:"
        '
        'deleteButton
        '
        Me.deleteButton.Bounds = New System.Drawing.Rectangle(493, 120, 19, 19)
        Me.deleteButton.Enabled = False
        Me.deleteButton.Name = "deleteButton"
        '
        'editButton
        '
        Me.editButton.Bounds = New System.Drawing.Rectangle(493, 79, 19, 19)
        Me.editButton.Enabled = False
        Me.editButton.Name = "editButton"
        '
        'addButton
        '
        Me.addButton.Bounds = New System.Drawing.Rectangle(493, 54, 19, 19)
        Me.addButton.Enabled = False
        Me.addButton.Name = "addButton"
        '
        'tagGrid
        '
        Me.tagGrid.AllowColumnReorder = False
        Me.tagGrid.Bounds = New System.Drawing.Rectangle(10, 32, 475, 210)
        Me.tagGrid.CheckBoxes = True
        Me.tagGrid.Name = "tagGrid"
        Me.tagGrid.OwnerDraw = True
        Me.tagGrid.ReadOnly = False
        Me.tagGrid.ShowBorders = True
        Me.tagGrid.TabIndex = 1
        '
        'actionButton
        '
        Me.actionButton.Bounds = New System.Drawing.Rectangle(361, 290, 70, 21)
        Me.actionButton.Enabled = False
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Text = "Save"
        '
        'closeButton
        '
        Me.closeButton.Bounds = New System.Drawing.Rectangle(441, 290, 70, 21)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Text = "Close"
        '
        'ratingMessage
        '
        Me.ratingMessage.Bounds = New System.Drawing.Rectangle(10, 252, 342, 13)
        Me.ratingMessage.Name = "ratingMessage"
        Me.ratingMessage.Text = "POPM rating values are set for compatibility with WMP & MediaMonkey"
        Me.ratingMessage.Visible = False
        '
        'moveDownButton
        '
        Me.moveDownButton.Bounds = New System.Drawing.Rectangle(493, 186, 19, 19)
        Me.moveDownButton.Enabled = False
        Me.moveDownButton.Name = "moveDownButton"
        '
        'moveUpButton
        '
        Me.moveUpButton.Bounds = New System.Drawing.Rectangle(493, 161, 19, 19)
        Me.moveUpButton.Enabled = False
        Me.moveUpButton.Name = "moveUpButton"
        '
        'TagInspectorPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.moveUpButton)
        Me.Controls.Add(Me.moveDownButton)
        Me.Controls.Add(Me.format3)
        Me.Controls.Add(Me.format2)
        Me.Controls.Add(Me.format1)
        Me.Controls.Add(Me.formatLabel)
        Me.Controls.Add(Me.deleteButton)
        Me.Controls.Add(Me.editButton)
        Me.Controls.Add(Me.addButton)
        Me.Controls.Add(Me.tagGrid)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.ratingMessage)
        Me.Name = "TagInspectorPanel"
        Me.Size = New System.Drawing.Size(524, 328)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
