<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AutoShutdownDialogPanel
   Inherits Controls.DesignerPanel

   Private actionButton As Controls.Button
   Private closeButton As Controls.Button
   Private autoShutdownElapsed As Controls.TextBox
   Private autoShutdownWhen As Controls.ComboBox
   Private autoShutdownMode As Controls.ComboBox
   Private autoShutdownWhenLabel As Controls.Label
   Private autoShutdownElapsedLabel As Controls.Label
   Private fadeVolumeMinsLabel As Controls.Label
   Private fadeVolume As Controls.TextBox
   Private fadeVolumeEnabled As Controls.CheckBox

   <System.Diagnostics.DebuggerStepThrough()>
   Private Sub InitializeComponent()
      fadeVolumeMinsLabel = New Controls.Label()
      fadeVolume = New Controls.TextBox()
      fadeVolumeEnabled = New Controls.CheckBox()
      autoShutdownElapsedLabel = New Controls.Label()
      autoShutdownElapsed = New Controls.TextBox()
      autoShutdownWhen = New Controls.ComboBox()
      autoShutdownMode = New Controls.ComboBox()
      autoShutdownWhenLabel = New Controls.Label()
      actionButton = New Controls.Button()
      closeButton = New Controls.Button()
      Me.SuspendLayout()
      '
      'fadeVolumeMinsLabel
      '
      fadeVolumeMinsLabel.Bounds = New Rectangle(249, 78, 28, 13)
      fadeVolumeMinsLabel.Name = "fadeVolumeMinsLabel"
      fadeVolumeMinsLabel.Text = "mins"
      '
      'fadeVolume
      '
      DirectCast(fadeVolume, MusicBee.Controls.Panel).Bounds = New Rectangle(212, 76, 31, 19)
      fadeVolume.EditMask = MusicBee.Controls.StandardEditMask.Integer
      fadeVolume.Enabled = False
      fadeVolume.MaxLength = 3
      fadeVolume.Name = "fadeVolume"
      fadeVolume.TabIndex = 5
      fadeVolume.TabStop = False
      '
      'fadeVolumeEnabled
      '
      fadeVolumeEnabled.Bounds = New Rectangle(58, 78, 131, 13)
      fadeVolumeEnabled.Name = "fadeVolumeEnabled"
      fadeVolumeEnabled.TabIndex = 4
      fadeVolumeEnabled.Text = "fade volume starting in"
      '
      'autoShutdownElapsedLabel
      '
      autoShutdownElapsedLabel.Bounds = New Rectangle(369, 44, 28, 13)
      autoShutdownElapsedLabel.Name = "autoShutdownElapsedLabel"
      autoShutdownElapsedLabel.Text = "mins"
      '
      'autoShutdownElapsed
      '
      DirectCast(autoShutdownElapsed, MusicBee.Controls.Panel).Bounds = New Rectangle(332, 42, 31, 19)
      autoShutdownElapsed.EditMask = MusicBee.Controls.StandardEditMask.Integer
      autoShutdownElapsed.MaxLength = 3
      autoShutdownElapsed.Name = "autoShutdownElapsed"
      autoShutdownElapsed.TabIndex = 3
      autoShutdownElapsed.TabStop = False
      autoShutdownElapsed.Visible = False
      '
      'autoShutdownWhen
      '
      autoShutdownWhen.Bounds = New Rectangle(188, 42, 140, 19)
      autoShutdownWhen.DropDownStyle = ComboBoxStyle.DropDownList
      autoShutdownWhen.MaxDropDownItems = 3
      autoShutdownWhen.Name = "autoShutdownWhen"
      autoShutdownWhen.TabIndex = 2
      '
      'autoShutdownMode
      '
      autoShutdownMode.Bounds = New Rectangle(24, 42, 140, 19)
      autoShutdownMode.DropDownStyle = ComboBoxStyle.DropDownList
      autoShutdownMode.MaxDropDownItems = 4
      autoShutdownMode.Name = "autoShutdownMode"
      autoShutdownMode.TabIndex = 1
      '
      'autoShutdownWhenLabel
      '
      autoShutdownWhenLabel.Bounds = New Rectangle(171, 44, 18, 13)
      autoShutdownWhenLabel.Name = "autoShutdownWhenLabel"
      autoShutdownWhenLabel.Text = "@"
      '
      'actionButton
      '
      actionButton.Bounds = New Rectangle(247, 147, 70, 21)
      actionButton.Name = "actionButton"
      actionButton.Text = "Activate"
      '
      'closeButton
      '
      closeButton.Bounds = New Rectangle(327, 147, 70, 21)
      closeButton.DialogResult = DialogResult.Cancel
      closeButton.Name = "closeButton"
      closeButton.Text = "Close"
      '
      'AutoShutdownDialogPanel
      '
      Me.AutoScaleMode = AutoScaleMode.None
      BorderStyle = BorderStyle.FixedSingle
      Me.Controls.Add(fadeVolumeMinsLabel)
      Me.Controls.Add(fadeVolume)
      Me.Controls.Add(fadeVolumeEnabled)
      Me.Controls.Add(autoShutdownElapsedLabel)
      Me.Controls.Add(autoShutdownElapsed)
      Me.Controls.Add(autoShutdownWhen)
      Me.Controls.Add(autoShutdownMode)
      Me.Controls.Add(autoShutdownWhenLabel)
      Me.Controls.Add(actionButton)
      Me.Controls.Add(closeButton)
      Me.Name = "AutoShutdownDialogPanel"
      Me.Size = New Size(428, 186)
      Me.ResumeLayout(False)
      Me.PerformLayout()
   End Sub
End Class
