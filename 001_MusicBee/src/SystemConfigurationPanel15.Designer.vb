Imports MusicBee.Controls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class SystemConfigurationPanel15
  Private devicesActivateButton As Button
  Private devicesCreateButton As Button
  Private devicesDeleteButton As Button
  Private devicesConfigureButton As Button
  Private devicesAvailablePrompt As Label
  Private devicesAvailable As ListBox
  Private devicesHeader As Label
  Private devicesMtpDetect As CheckBox
  Private tagSortingLine As Line
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.devicesActivateButton = New Button()
    Me.devicesCreateButton = New Button()
    Me.devicesDeleteButton = New Button()
    Me.devicesConfigureButton = New Button()
    Me.devicesAvailablePrompt = New Label()
    Me.devicesAvailable = New ListBox()
    Me.devicesHeader = New Label()
    Me.devicesMtpDetect = New CheckBox()
    Me.tagSortingLine = New Line()
    Me.SuspendLayout()
    '
    'devicesActivateButton
    '
    Me.devicesActivateButton.Bounds = New System.Drawing.Rectangle(397, 134, 75, 20)
    Me.devicesActivateButton.Name = "devicesActivateButton"
    Me.devicesActivateButton.Text = "Activate"
    Me.devicesActivateButton.Visible = False
    '
    'devicesCreateButton
    '
    Me.devicesCreateButton.Bounds = New System.Drawing.Rectangle(362, 25, 110, 20)
    Me.devicesCreateButton.Name = "devicesCreateButton"
    Me.devicesCreateButton.Text = "Add Virtual Device"
    '
    'devicesDeleteButton
    '
    Me.devicesDeleteButton.Bounds = New System.Drawing.Rectangle(397, 108, 75, 20)
    Me.devicesDeleteButton.Name = "devicesDeleteButton"
    Me.devicesDeleteButton.Text = "Delete"
    '
    'devicesConfigureButton
    '
    Me.devicesConfigureButton.Bounds = New System.Drawing.Rectangle(397, 81, 75, 20)
    Me.devicesConfigureButton.Name = "devicesConfigureButton"
    Me.devicesConfigureButton.Text = "Configure"
    '
    'devicesAvailablePrompt
    '
    Me.devicesAvailablePrompt.Bounds = New System.Drawing.Rectangle(11, 61, 82, 13)
    Me.devicesAvailablePrompt.Name = "devicesAvailablePrompt"
    Me.devicesAvailablePrompt.Text = "known devices:"
    '
    'devicesAvailable
    '
    Me.devicesAvailable.Bounds = New System.Drawing.Rectangle(11, 81, 377, 478)
    Me.devicesAvailable.ItemHeight = 18
    Me.devicesAvailable.Name = "devicesAvailable"
    Me.devicesAvailable.ShowBorders = True
    Me.devicesAvailable.ShowHeader = False
    Me.devicesAvailable.TabIndex = 7
    Me.devicesAvailable.TabStop = False
    '
    'devicesHeader
    '
    Me.devicesHeader.Bounds = New System.Drawing.Rectangle(24, 6, 56, 13)
    Me.devicesHeader.Name = "devicesHeader"
    Me.devicesHeader.Text = "  devices  "
    '
    'devicesMtpDetect
    '
    Me.devicesMtpDetect.Bounds = New System.Drawing.Rectangle(11, 26, 121, 13)
    Me.devicesMtpDetect.Name = "devicesMtpDetect"
    Me.devicesMtpDetect.TabIndex = 9
    Me.devicesMtpDetect.Text = "detect MTP devices"
    '
    'tagSortingLine
    '
    Me.tagSortingLine.Bounds = New System.Drawing.Rectangle(11, 15, 470, 1)
    Me.tagSortingLine.Name = "tagSortingLine"
    '
    'SystemConfigurationPanel15
    '
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
    Me.Controls.Add(Me.devicesActivateButton)
    Me.Controls.Add(Me.devicesCreateButton)
    Me.Controls.Add(Me.devicesDeleteButton)
    Me.Controls.Add(Me.devicesConfigureButton)
    Me.Controls.Add(Me.devicesAvailablePrompt)
    Me.Controls.Add(Me.devicesAvailable)
    Me.Controls.Add(Me.devicesHeader)
    Me.Controls.Add(Me.devicesMtpDetect)
    Me.Controls.Add(Me.tagSortingLine)
    Me.Name = "SystemConfigurationPanel15"
    Me.Size = New System.Drawing.Size(485, 570)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
End Class
