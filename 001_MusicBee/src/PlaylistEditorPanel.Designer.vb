Imports MusicBee.Controls

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class PlaylistEditorPanel
	Inherits MusicBee.Controls.DesignerPanel
	
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
<System.Diagnostics.DebuggerStepThrough()> _
Private Sub InitializeComponent()
   Me.actionButton = New MusicBee.Controls.Button()
   Me.closeButton = New MusicBee.Controls.Button()
   Me.saveStaticCopy = New MusicBee.Controls.CheckBox()
   Me.view = New MusicBee.Controls.ComboBox()
   Me.viewLabel = New MusicBee.Controls.Label()
   Me.description = New MusicBee.Controls.TextBox()
   Me.seperatorLine = New MusicBee.Controls.Line()
   Me.displayedFieldsDefault = New MusicBee.Controls.RadioButton()
   Me.displayedFieldsLabel = New MusicBee.Controls.Label()
   Me.descriptionLabel = New MusicBee.Controls.Label()
   Me.displayedFieldsCustom = New MusicBee.Controls.RadioButton()
   Me.SuspendLayout()
   '
   'descriptionLabel
   '
   Me.descriptionLabel.Location = New System.Drawing.Point(269, 36)
   Me.descriptionLabel.Name = "descriptionLabel"
   Me.descriptionLabel.Size = New System.Drawing.Size(5, 15)
   '
   'displayedFieldsCustom
   '
   Me.displayedFieldsCustom.Location = New System.Drawing.Point(13, 54)
   Me.displayedFieldsCustom.Name = "displayedFieldsCustom"
   Me.displayedFieldsCustom.Size = New System.Drawing.Size(203, 17)
   Me.displayedFieldsCustom.TabIndex = 2
   Me.displayedFieldsCustom.Text = "custom fields for this playlist only"
   '
   'displayedFieldsDefault
   '
   Me.displayedFieldsDefault.Location = New System.Drawing.Point(13, 36)
   Me.displayedFieldsDefault.Name = "displayedFieldsDefault"
   Me.displayedFieldsDefault.Size = New System.Drawing.Size(84, 17)
   Me.displayedFieldsDefault.TabIndex = 1
   Me.displayedFieldsDefault.Text = "use default"
   '
   'displayedFieldsLabel
   '
   Me.displayedFieldsLabel.Location = New System.Drawing.Point(13, 18)
   Me.displayedFieldsLabel.Name = "displayedFieldsLabel"
   Me.displayedFieldsLabel.Size = New System.Drawing.Size(91, 17)
   Me.displayedFieldsLabel.Text = "displayed fields:"
   '
   'seperatorLine
   '
   Me.seperatorLine.Location = New System.Drawing.Point(7, 153)
   Me.seperatorLine.Name = "seperatorLine"
   Me.seperatorLine.Size = New System.Drawing.Size(481, 1)
   '
   'description
   '
   Me.description.Location = New System.Drawing.Point(269, 54)
   Me.description.MultiLine = true
   Me.description.Name = "description"
   Me.description.Size = New System.Drawing.Size(214, 40)
   Me.description.TabIndex = 3
   '
   'view
   '
   Me.view.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
   Me.view.Location = New System.Drawing.Point(372, 16)
   Me.view.MaxDropDownItems = 16
   Me.view.Name = "view"
   Me.view.Size = New System.Drawing.Size(111, 19)
   Me.view.TabIndex = 0
   Me.view.TabStop = false
   '
   'viewLabel
   '
   Me.viewLabel.Location = New System.Drawing.Point(269, 18)
   Me.viewLabel.Name = "viewLabel"
   Me.viewLabel.Size = New System.Drawing.Size(5, 15)
   '
   'saveStaticCopy
   '
   Me.saveStaticCopy.Location = New System.Drawing.Point(11, 168)
   Me.saveStaticCopy.Name = "saveStaticCopy"
   Me.saveStaticCopy.Size = New System.Drawing.Size(24, 17)
   Me.saveStaticCopy.TabIndex = 10
   '
   'actionButton
   '
   Me.actionButton.Location = New System.Drawing.Point(333, 165)
   Me.actionButton.Name = "actionButton"
   Me.actionButton.Padding = New System.Windows.Forms.Padding(0)
   Me.actionButton.Size = New System.Drawing.Size(70, 21)
   Me.actionButton.Text = "Save"
   '
   'closeButton
   '
   Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
   Me.closeButton.Location = New System.Drawing.Point(413, 165)
   Me.closeButton.Name = "closeButton"
   Me.closeButton.Size = New System.Drawing.Size(70, 21)
   Me.closeButton.Text = "Close"
   '
   'PlaylistEditorPanel
   '
   Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
   Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
   Me.Controls.Add(Me.descriptionLabel)
   Me.Controls.Add(Me.displayedFieldsCustom)
   Me.Controls.Add(Me.displayedFieldsDefault)
   Me.Controls.Add(Me.displayedFieldsLabel)
   Me.Controls.Add(Me.seperatorLine)
   Me.Controls.Add(Me.description)
   Me.Controls.Add(Me.view)
   Me.Controls.Add(Me.viewLabel)
   Me.Controls.Add(Me.saveStaticCopy)
   Me.Controls.Add(Me.actionButton)
   Me.Controls.Add(Me.closeButton)
   Me.Name = "PlaylistEditorPanel"
   Me.Size = New System.Drawing.Size(497, 198)
   Me.TabIndex = 1
   Me.ResumeLayout(false)

End Sub
   Private actionButton As MusicBee.Controls.Button
   Private closeButton As MusicBee.Controls.Button
   Private saveStaticCopy As MusicBee.Controls.CheckBox
   Private view As MusicBee.Controls.ComboBox
   Private viewLabel As MusicBee.Controls.Label
   Private description As MusicBee.Controls.TextBox
   Private seperatorLine As MusicBee.Controls.Line
   Private displayedFieldsDefault As MusicBee.Controls.RadioButton
   Private displayedFieldsLabel As MusicBee.Controls.Label
   Private descriptionLabel As MusicBee.Controls.Label
   Private displayedFieldsCustom As MusicBee.Controls.RadioButton

End Class
