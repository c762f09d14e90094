<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class VolumeAnalysisPanel
  Inherits Controls.DesignerPanel

  Private components As System.ComponentModel.IContainer
  Private actionButton As Controls.Button
  Private closeButton As Controls.Button
  Private fileList As Controls.VirtualListView
  Private calculateAdjustments As Controls.Label
  Private seperatorLine As Controls.Line
  Private autoMinimise As Controls.CheckBox
  Private calcAlbumBasis As Controls.CheckBox
  Private calcTrackBasis As Controls.CheckBox
  Private adjustValues As System.Windows.Forms.TrackBar
  Private adjustValuesLabel As Controls.Label
  Private plus5dBLabel As Controls.Label
  Private zerodBLabel As Controls.Label
  Private minus5dBLabel As Controls.Label
  Private clippingAlert As Controls.CheckBox
  Private errorProvider As System.Windows.Forms.ErrorProvider
  Private selectAllCheck As Controls.CheckBox
  Private clippingMessage As Controls.Label

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      Abort()
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Me.clippingMessage = New MusicBee.Controls.Label()
    Me.selectAllCheck = New MusicBee.Controls.CheckBox()
    Me.clippingAlert = New MusicBee.Controls.CheckBox()
    Me.plus5dBLabel = New MusicBee.Controls.Label()
    Me.zerodBLabel = New MusicBee.Controls.Label()
    Me.minus5dBLabel = New MusicBee.Controls.Label()
    Me.adjustValuesLabel = New MusicBee.Controls.Label()
    Me.adjustValues = New System.Windows.Forms.TrackBar()
    Me.calcAlbumBasis = New MusicBee.Controls.CheckBox()
    Me.calcTrackBasis = New MusicBee.Controls.CheckBox()
    Me.seperatorLine = New MusicBee.Controls.Line()
    Me.autoMinimise = New MusicBee.Controls.CheckBox()
    Me.calculateAdjustments = New MusicBee.Controls.Label()
    Me.closeButton = New MusicBee.Controls.Button()
    Me.actionButton = New MusicBee.Controls.Button()
    Me.fileList = New MusicBee.Controls.VirtualListView()
    Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
    CType(Me.adjustValues,System.ComponentModel.ISupportInitialize).BeginInit
    CType(Me.errorProvider,System.ComponentModel.ISupportInitialize).BeginInit
    Me.SuspendLayout
    '
    'clippingMessage
    '
    Me.clippingMessage.Bounds = New System.Drawing.Rectangle(9, 197, 404, 13)
    Me.clippingMessage.Name = "clippingMessage"
    Me.clippingMessage.Text = "The values in the status column show the dB adjustment required to prevent clippi"& _ 
    "ng"
    Me.clippingMessage.Visible = false
    '
    'selectAllCheck
    '
    Me.selectAllCheck.AutoSize = false
    Me.selectAllCheck.Bounds = New System.Drawing.Rectangle(14, 16, 13, 15)
    Me.selectAllCheck.Name = "selectAllCheck"
    Me.selectAllCheck.ShowFocusCues = false
    Me.selectAllCheck.TabIndex = 17
    Me.selectAllCheck.TabStop = false
    '
    'clippingAlert
    '
    Me.clippingAlert.Bounds = New System.Drawing.Rectangle(9, 270, 299, 13)
    Me.clippingAlert.Name = "clippingAlert"
    Me.clippingAlert.TabIndex = 11
    Me.clippingAlert.Text = "alert when the replaygain adjustment would cause clipping"
    '
    'plus5dBLabel
    '
    Me.plus5dBLabel.Bounds = New System.Drawing.Rectangle(551, 270, 32, 13)
    Me.plus5dBLabel.Name = "plus5dBLabel"
    Me.plus5dBLabel.Text = "+6dB"
    '
    'zerodBLabel
    '
    Me.zerodBLabel.Bounds = New System.Drawing.Rectangle(503, 270, 26, 13)
    Me.zerodBLabel.Name = "zerodBLabel"
    Me.zerodBLabel.Text = "0dB"
    '
    'minus5dBLabel
    '
    Me.minus5dBLabel.Bounds = New System.Drawing.Rectangle(419, 270, 29, 13)
    Me.minus5dBLabel.Name = "minus5dBLabel"
    Me.minus5dBLabel.Text = "-9dB"
    '
    'adjustValuesLabel
    '
    Me.adjustValuesLabel.Bounds = New System.Drawing.Rectangle(398, 221, 175, 13)
    Me.adjustValuesLabel.Name = "adjustValuesLabel"
    Me.adjustValuesLabel.Text = "adjust calculated replaygain values:"
    '
    'adjustValues
    '
    Me.adjustValues.LargeChange = 10
    Me.adjustValues.Location = New System.Drawing.Point(418, 238)
    Me.adjustValues.Maximum = 60
    Me.adjustValues.Minimum = -90
    Me.adjustValues.Name = "adjustValues"
    Me.adjustValues.Size = New System.Drawing.Size(160, 45)
    Me.adjustValues.SmallChange = 5
    Me.adjustValues.TabIndex = 0
    Me.adjustValues.TabStop = false
    Me.adjustValues.TickFrequency = 10
    '
    'calcAlbumBasis
    '
    Me.calcAlbumBasis.Bounds = New System.Drawing.Rectangle(138, 241, 95, 13)
    Me.calcAlbumBasis.Name = "calcAlbumBasis"
    Me.calcAlbumBasis.TabIndex = 3
    Me.calcAlbumBasis.Text = "on album basis"
    '
    'calcTrackBasis
    '
    Me.calcTrackBasis.Bounds = New System.Drawing.Rectangle(28, 241, 91, 13)
    Me.calcTrackBasis.Checked = true
    Me.calcTrackBasis.CheckState = System.Windows.Forms.CheckState.Checked
    Me.calcTrackBasis.Name = "calcTrackBasis"
    Me.calcTrackBasis.TabIndex = 2
    Me.calcTrackBasis.Text = "on track basis"
    '
    'seperatorLine
    '
    Me.seperatorLine.Bounds = New System.Drawing.Rectangle(5, 308, 589, 1)
    Me.seperatorLine.Name = "seperatorLine"
    '
    'autoMinimise
    '
    Me.autoMinimise.Bounds = New System.Drawing.Rectangle(9, 323, 259, 13)
    Me.autoMinimise.Name = "autoMinimise"
    Me.autoMinimise.TabIndex = 9
    Me.autoMinimise.Text = "minimise to status bar when volume analysis starts"
    '
    'calculateAdjustments
    '
    Me.calculateAdjustments.Bounds = New System.Drawing.Rectangle(9, 221, 236, 13)
    Me.calculateAdjustments.Name = "calculateAdjustments"
    Me.calculateAdjustments.Text = "analyse leveling values and write replaygain tags"
    '
    'closeButton
    '
    Me.closeButton.Bounds = New System.Drawing.Rectangle(520, 319, 70, 21)
    Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.closeButton.Name = "closeButton"
    Me.closeButton.Text = "Close"
    '
    'actionButton
    '
    Me.actionButton.Bounds = New System.Drawing.Rectangle(438, 319, 70, 21)
    Me.actionButton.Name = "actionButton"
    Me.actionButton.Text = "Proceed"
    '
    'fileList
    '
    Me.fileList.AllowColumnReorder = false
    Me.fileList.Bounds = New System.Drawing.Rectangle(9, 12, 582, 162)
    Me.fileList.CheckBoxes = true
    Me.fileList.Name = "fileList"
    Me.fileList.SelectionMode = System.Windows.Forms.SelectionMode.None
    Me.fileList.ShowBorders = true
    Me.fileList.TabIndex = 0
    Me.fileList.TabStop = false
    '
    'errorProvider
    '
    Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
    Me.errorProvider.ContainerControl = Me
    '
    'VolumeAnalysisPanel
    '
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
    Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.Controls.Add(Me.clippingMessage)
    Me.Controls.Add(Me.selectAllCheck)
    Me.Controls.Add(Me.clippingAlert)
    Me.Controls.Add(Me.plus5dBLabel)
    Me.Controls.Add(Me.zerodBLabel)
    Me.Controls.Add(Me.minus5dBLabel)
    Me.Controls.Add(Me.adjustValuesLabel)
    Me.Controls.Add(Me.adjustValues)
    Me.Controls.Add(Me.calcAlbumBasis)
    Me.Controls.Add(Me.calcTrackBasis)
    Me.Controls.Add(Me.seperatorLine)
    Me.Controls.Add(Me.autoMinimise)
    Me.Controls.Add(Me.calculateAdjustments)
    Me.Controls.Add(Me.closeButton)
    Me.Controls.Add(Me.actionButton)
    Me.Controls.Add(Me.fileList)
    Me.Name = "VolumeAnalysisPanel"
    Me.Size = New System.Drawing.Size(603, 352)
    CType(Me.adjustValues,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.errorProvider,System.ComponentModel.ISupportInitialize).EndInit
    Me.ResumeLayout(false)
    Me.PerformLayout

End Sub
End Class
