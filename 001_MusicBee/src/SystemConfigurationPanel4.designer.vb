Imports MusicBee.Controls

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class SystemConfigurationPanel4
	Inherits SettingsPanel

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler KeyboardHandler.KeyDown, AddressOf Me.keyboardHandler_KeyDown
        Me.components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

	' NOTE: The following procedure is required by the Windows Form Designer
	' It can be modified using the Windows Form Designer.  
	' Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Me.hotKeysText = New MusicBee.Controls.TextBoxLabel
		Me.hotkeysMouseX1 = New MusicBee.Controls.ComboBox
		Me.hotkeysMouseX1Label = New MusicBee.Controls.TextBoxLabel
		Me.hotkeysMouseX2Label = New MusicBee.Controls.TextBoxLabel
		Me.hotkeysMouseX2 = New MusicBee.Controls.ComboBox
		Me.hotkeysSeparatorLine2 = New MusicBee.Controls.Line
		Me.hotkeysMouseLabel = New MusicBee.Controls.Label
		Me.hotkeysIsGlobal = New MusicBee.Controls.CheckBox
		Me.hotkeysKey = New MusicBee.Controls.TextBox
		Me.hotkeysAvailable = New MusicBee.Controls.ListView
		Me.hotkeysAvailableLabel = New MusicBee.Controls.Label
		Me.hotkeysDeleteButton = New MusicBee.Controls.Button
		Me.hotkeysApplyButton = New MusicBee.Controls.Button
		Me.hotkeysLabel = New MusicBee.Controls.Label
		Me.hotkeysHeader = New MusicBee.Controls.Label
		Me.hotkeysLine = New MusicBee.Controls.Line
		Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
		CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'hotKeysText
		'
		Me.hotKeysText.Bounds = New System.Drawing.Rectangle(31, 421, 438, 19)
		Me.hotKeysText.Enabled = False
		Me.hotKeysText.Name = "hotKeysText"
		'
		'hotkeysMouseX1
		'
		Me.hotkeysMouseX1.Bounds = New System.Drawing.Rectangle(157, 519, 220, 19)
		Me.hotkeysMouseX1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.hotkeysMouseX1.Name = "hotkeysMouseX1"
		Me.hotkeysMouseX1.TabIndex = 21
		'
		'hotkeysMouseX1Label
		'
		Me.hotkeysMouseX1Label.Bounds = New System.Drawing.Rectangle(31, 519, 120, 19)
		Me.hotkeysMouseX1Label.Enabled = False
		Me.hotkeysMouseX1Label.Name = "hotkeysMouseX1Label"
		Me.hotkeysMouseX1Label.Text = "X-Button 1"
		'
		'hotkeysMouseX2Label
		'
		Me.hotkeysMouseX2Label.Bounds = New System.Drawing.Rectangle(31, 540, 120, 19)
		Me.hotkeysMouseX2Label.Enabled = False
		Me.hotkeysMouseX2Label.Name = "hotkeysMouseX2Label"
		Me.hotkeysMouseX2Label.Text = "X-Button 2"
		'
		'hotkeysMouseX2
		'
		Me.hotkeysMouseX2.Bounds = New System.Drawing.Rectangle(157, 540, 220, 19)
		Me.hotkeysMouseX2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.hotkeysMouseX2.Name = "hotkeysMouseX2"
		Me.hotkeysMouseX2.TabIndex = 23
		'
		'hotkeysSeparatorLine2
		'
		Me.hotkeysSeparatorLine2.Bounds = New System.Drawing.Rectangle(31, 497, 438, 1)
		Me.hotkeysSeparatorLine2.Name = "hotkeysSeparatorLine2"
		'
		'hotkeysMouseLabel
		'
		Me.hotkeysMouseLabel.Bounds = New System.Drawing.Rectangle(31, 500, 140, 13)
		Me.hotkeysMouseLabel.Name = "hotkeysMouseLabel"
		Me.hotkeysMouseLabel.Text = "actions for 5 button mouses:"
		'
		'hotkeysIsGlobal
		'
		Me.hotkeysIsGlobal.Bounds = New System.Drawing.Rectangle(219, 446, 53, 13)
		Me.hotkeysIsGlobal.Name = "hotkeysIsGlobal"
		Me.hotkeysIsGlobal.TabIndex = 3
		Me.hotkeysIsGlobal.Text = "global"
		'
		'hotkeysKey
		'
		Me.hotkeysKey.Bounds = New System.Drawing.Rectangle(95, 444, 109, 19)
		Me.hotkeysKey.Name = "hotkeysKey"
		Me.hotkeysKey.TabIndex = 0
		Me.hotkeysKey.TabStop = False
		'
		'hotkeysAvailable
		'
		Me.hotkeysAvailable.AllowColumnReorder = False
		Me.hotkeysAvailable.AllowColumnSorting = False
		Me.hotkeysAvailable.Bounds = New System.Drawing.Rectangle(31, 47, 438, 345)
		Me.hotkeysAvailable.Name = "hotkeysAvailable"
		Me.hotkeysAvailable.ShowBorders = True
		Me.hotkeysAvailable.TabIndex = 0
		Me.hotkeysAvailable.TabStop = False
		'
		'hotkeysAvailableLabel
		'
		Me.hotkeysAvailableLabel.Bounds = New System.Drawing.Rectangle(31, 27, 195, 13)
		Me.hotkeysAvailableLabel.Name = "hotkeysAvailableLabel"
		Me.hotkeysAvailableLabel.Text = "actions available for hotkey assignment:"
		'
		'hotkeysDeleteButton
		'
		Me.hotkeysDeleteButton.Bounds = New System.Drawing.Rectangle(409, 444, 60, 19)
		Me.hotkeysDeleteButton.Name = "hotkeysDeleteButton"
		Me.hotkeysDeleteButton.Text = "Delete"
		'
		'hotkeysApplyButton
		'
		Me.hotkeysApplyButton.Bounds = New System.Drawing.Rectangle(340, 444, 60, 19)
		Me.hotkeysApplyButton.Name = "hotkeysApplyButton"
		Me.hotkeysApplyButton.Text = "Assign"
		'
		'hotkeysLabel
		'
		Me.hotkeysLabel.Bounds = New System.Drawing.Rectangle(31, 446, 42, 13)
		Me.hotkeysLabel.Name = "hotkeysLabel"
		Me.hotkeysLabel.Text = "hotkey:"
		'
		'hotkeysHeader
		'
		Me.hotkeysHeader.Bounds = New System.Drawing.Rectangle(24, 6, 56, 13)
		Me.hotkeysHeader.Name = "hotkeysHeader"
		Me.hotkeysHeader.Text = "  hotkeys  "
		'
		'hotkeysLine
		'
		Me.hotkeysLine.Bounds = New System.Drawing.Rectangle(11, 15, 470, 1)
		Me.hotkeysLine.Name = "hotkeysLine"
		'
		'errorProvider
		'
		Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
		Me.errorProvider.ContainerControl = Me
		'
		'SystemConfigurationPanel4
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		Me.Controls.Add(Me.hotKeysText)
		Me.Controls.Add(Me.hotkeysMouseX1)
		Me.Controls.Add(Me.hotkeysMouseX1Label)
		Me.Controls.Add(Me.hotkeysMouseX2Label)
		Me.Controls.Add(Me.hotkeysMouseX2)
		Me.Controls.Add(Me.hotkeysSeparatorLine2)
		Me.Controls.Add(Me.hotkeysMouseLabel)
		Me.Controls.Add(Me.hotkeysIsGlobal)
		Me.Controls.Add(Me.hotkeysKey)
		Me.Controls.Add(Me.hotkeysAvailable)
		Me.Controls.Add(Me.hotkeysAvailableLabel)
		Me.Controls.Add(Me.hotkeysDeleteButton)
		Me.Controls.Add(Me.hotkeysApplyButton)
		Me.Controls.Add(Me.hotkeysLabel)
		Me.Controls.Add(Me.hotkeysHeader)
		Me.Controls.Add(Me.hotkeysLine)
		Me.Name = "SystemConfigurationPanel4"
		Me.Size = New System.Drawing.Size(485, 570)
		CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Private components As System.ComponentModel.IContainer
	Private hotKeysText As MusicBee.Controls.TextBoxLabel
	Private hotkeysMouseX1 As MusicBee.Controls.ComboBox
	Private hotkeysMouseX1Label As MusicBee.Controls.TextBoxLabel
	Private hotkeysMouseX2Label As MusicBee.Controls.TextBoxLabel
	Private hotkeysMouseX2 As MusicBee.Controls.ComboBox
	Private hotkeysSeparatorLine2 As MusicBee.Controls.Line
	Private hotkeysMouseLabel As MusicBee.Controls.Label
	Private hotkeysIsGlobal As MusicBee.Controls.CheckBox
	Private hotkeysKey As MusicBee.Controls.TextBox
	Private hotkeysAvailable As MusicBee.Controls.ListView
	Private hotkeysAvailableLabel As MusicBee.Controls.Label
	Private hotkeysDeleteButton As MusicBee.Controls.Button
	Private hotkeysApplyButton As MusicBee.Controls.Button
	Private hotkeysLabel As MusicBee.Controls.Label
	Private hotkeysHeader As MusicBee.Controls.Label
	Private hotkeysLine As MusicBee.Controls.Line
	Private errorProvider As System.Windows.Forms.ErrorProvider
End Class
