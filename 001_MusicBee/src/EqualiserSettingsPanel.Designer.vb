<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class EqualiserSettingsPanel

    Private preAmp As System.Windows.Forms.TrackBar
    Private equaliserActivator As MusicBee.Controls.CheckBox
    Private dbZero As MusicBee.Controls.Label
    Private dbM15 As MusicBee.Controls.Label
    Private dbP15 As MusicBee.Controls.Label
    Private seperatorLine As MusicBee.Controls.Line
    Private balanceL As MusicBee.Controls.Label
    Private balance As System.Windows.Forms.TrackBar
    Private balanceLabel As MusicBee.Controls.Label
    Private balanceR As MusicBee.Controls.Label
    Private middleLine As MusicBee.Controls.Line
    Private equaliserName As MusicBee.Controls.ComboBox
    Private saveButton As MusicBee.Controls.Button
    Private resetButton As MusicBee.Controls.Button
    Private dspList As MusicBee.Controls.ListView
    Private navigatorToolBar As MusicBee.Controls.CustomToolStrip
    Private moveUpButton As System.Windows.Forms.ToolStripButton
    Private moveDownButton As System.Windows.Forms.ToolStripButton
    Private importWinampButton As MusicBee.Controls.Button
    Private dspPluginsHeader As MusicBee.Controls.Label
    Private configureDspLabel As MusicBee.Controls.Label
    Private bandCount15 As MusicBee.Controls.RadioButton
    Private bandCount10 As MusicBee.Controls.RadioButton

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.bandCount15 = New MusicBee.Controls.RadioButton
        Me.bandCount10 = New MusicBee.Controls.RadioButton
        Me.dspList = New MusicBee.Controls.ListView
        Me.configureDspLabel = New MusicBee.Controls.Label
        Me.dspPluginsHeader = New MusicBee.Controls.Label
        Me.importWinampButton = New MusicBee.Controls.Button
        Me.navigatorToolBar = New MusicBee.Controls.CustomToolStrip
        Me.moveUpButton = New System.Windows.Forms.ToolStripButton
        Me.moveDownButton = New System.Windows.Forms.ToolStripButton
        Me.seperatorLine = New MusicBee.Controls.Line
        Me.balanceR = New MusicBee.Controls.Label
        Me.resetButton = New MusicBee.Controls.Button
        Me.saveButton = New MusicBee.Controls.Button
        Me.equaliserName = New MusicBee.Controls.ComboBox
        Me.middleLine = New MusicBee.Controls.Line
        Me.balanceL = New MusicBee.Controls.Label
        Me.dbZero = New MusicBee.Controls.Label
        Me.dbM15 = New MusicBee.Controls.Label
        Me.dbP15 = New MusicBee.Controls.Label
        Me.equaliserActivator = New MusicBee.Controls.CheckBox
        Me.preAmp = New System.Windows.Forms.TrackBar
        Me.balanceLabel = New MusicBee.Controls.Label
        Me.balance = New System.Windows.Forms.TrackBar
        Me.navigatorToolBar.SuspendLayout()
        CType(Me.preAmp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.balance, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'bandCount15
        '
        Me.bandCount15.Bounds = New System.Drawing.Rectangle(204, 38, 64, 13)
        Me.bandCount15.Name = "bandCount15"
        Me.bandCount15.TabIndex = 2
        Me.bandCount15.Text = "15-band"
        '
        'bandCount10
        '
        Me.bandCount10.Bounds = New System.Drawing.Rectangle(130, 38, 64, 13)
        Me.bandCount10.Checked = True
        Me.bandCount10.Name = "bandCount10"
        Me.bandCount10.TabIndex = 1
        Me.bandCount10.Text = "10-band"
        '
        'dspList
        '
        Me.dspList.AllowColumnReorder = False
        Me.dspList.AllowColumnSorting = False
        Me.dspList.Bounds = New System.Drawing.Rectangle(13, 326, 420, 102)
        Me.dspList.CheckBoxes = True
        Me.dspList.Name = "dspList"
        Me.dspList.ShowBorders = True
        Me.dspList.TabIndex = 0
        Me.dspList.TabStop = False
        '
        'configureDspLabel
        '
        Me.configureDspLabel.Bounds = New System.Drawing.Rectangle(15, 304, 157, 13)
        Me.configureDspLabel.Name = "configureDspLabel"
        Me.configureDspLabel.Text = "double click to configure a DSP"
        '
        'dspPluginsHeader
        '
        Me.dspPluginsHeader.Bounds = New System.Drawing.Rectangle(22, 278, 72, 13)
        Me.dspPluginsHeader.Name = "dspPluginsHeader"
        Me.dspPluginsHeader.Text = "  DSP Plugins"
        '
        'importWinampButton
        '
        Me.importWinampButton.Bounds = New System.Drawing.Rectangle(333, 302, 100, 19)
        Me.importWinampButton.Name = "importWinampButton"
        Me.importWinampButton.Text = "Import Winamp"
        '
        'navigatorToolBar
        '
        Me.navigatorToolBar.Dock = System.Windows.Forms.DockStyle.None
        Me.navigatorToolBar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.navigatorToolBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.moveUpButton, Me.moveDownButton})
        Me.navigatorToolBar.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.navigatorToolBar.Location = New System.Drawing.Point(278, 300)
        Me.navigatorToolBar.Name = "navigatorTooBar"
        Me.navigatorToolBar.Padding = New System.Windows.Forms.Padding(0)
        Me.navigatorToolBar.ShowBorders = False
        Me.navigatorToolBar.Size = New System.Drawing.Size(51, 25)
        Me.navigatorToolBar.TabIndex = 0
        '
        'moveUpButton
        '
        Me.moveUpButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.moveUpButton.Enabled = False
        Me.moveUpButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.moveUpButton.Margin = New System.Windows.Forms.Padding(1)
        Me.moveUpButton.Name = "upButton"
        Me.moveUpButton.Size = New System.Drawing.Size(23, 22)
        '
        'moveDownButton
        '
        Me.moveDownButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.moveDownButton.Enabled = False
        Me.moveDownButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.moveDownButton.Margin = New System.Windows.Forms.Padding(1)
        Me.moveDownButton.Name = "downButton"
        Me.moveDownButton.Size = New System.Drawing.Size(23, 22)
        '
        'seperatorLine
        '
        Me.seperatorLine.Bounds = New System.Drawing.Rectangle(11, 287, 424, 1)
        Me.seperatorLine.Name = "seperatorLine"
        '
        'balanceR
        '
        Me.balanceR.Bounds = New System.Drawing.Rectangle(125, 249, 15, 13)
        Me.balanceR.Name = "balanceR"
        Me.balanceR.Text = "R"
        '
        'resetButton
        '
        Me.resetButton.Bounds = New System.Drawing.Rectangle(333, 244, 100, 19)
        Me.resetButton.Name = "resetButton"
        Me.resetButton.Text = "Reset"
        '
        'saveButton
        '
        Me.saveButton.Bounds = New System.Drawing.Rectangle(333, 13, 100, 21)
        Me.saveButton.Name = "saveButton"
        Me.saveButton.Text = "Save Preset"

        '
        'equaliserName
        '
        Me.equaliserName.Bounds = New System.Drawing.Rectangle(132, 13, 190, 19)
        Me.equaliserName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.equaliserName.MaxDropDownItems = 16
        Me.equaliserName.Name = "equaliserName"
        Me.equaliserName.TabIndex = 1
        '
        'middleLine
        '
        Me.middleLine.Bounds = New System.Drawing.Rectangle(77, 237, 1, 6)
        Me.middleLine.Name = "middleLine"
        '
        'balanceL
        '
        Me.balanceL.Bounds = New System.Drawing.Rectangle(22, 249, 13, 13)
        Me.balanceL.Name = "balanceL"
        Me.balanceL.Text = "L"
        '
        'dbZero
        '
        Me.dbZero.AutoSize = False
        Me.dbZero.Bounds = New System.Drawing.Rectangle(69, 123, 33, 13)
        Me.dbZero.Name = "dbZero"
        Me.dbZero.Text = "0 dB"
        Me.dbZero.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'dbM15
        '
        Me.dbM15.AutoSize = False
        Me.dbM15.Bounds = New System.Drawing.Rectangle(69, 183, 42, 13)
        Me.dbM15.Name = "dbM15"
        Me.dbM15.Text = "-15 dB"
        Me.dbM15.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'dbP15
        '
        Me.dbP15.AutoSize = False
        Me.dbP15.Bounds = New System.Drawing.Rectangle(69, 64, 42, 13)
        Me.dbP15.Name = "dbP15"
        Me.dbP15.Text = "+15 dB"
        Me.dbP15.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'equaliserActivator
        '
        Me.equaliserActivator.Bounds = New System.Drawing.Rectangle(13, 15, 105, 13)
        Me.equaliserActivator.Name = "equaliserActivator"
        Me.equaliserActivator.ShowFocusCues = False
        Me.equaliserActivator.TabIndex = 0
        Me.equaliserActivator.TabStop = False
        Me.equaliserActivator.Text = "enable equaliser:"

        '
        'preAmp
        '
        Me.preAmp.LargeChange = 30
        Me.preAmp.Location = New System.Drawing.Point(30, 60)
        Me.preAmp.Maximum = 150
        Me.preAmp.Minimum = -150
        Me.preAmp.Name = "preAmp"
        Me.preAmp.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.preAmp.Size = New System.Drawing.Size(45, 139)
        Me.preAmp.TabIndex = 0
        Me.preAmp.TabStop = False
        Me.preAmp.TickFrequency = 30
        '
        'balanceLabel
        '
        Me.balanceLabel.Bounds = New System.Drawing.Rectangle(21, 219, 45, 13)
        Me.balanceLabel.Name = "balanceLabel"
        Me.balanceLabel.Text = "balance"
        '
        'balance
        '
        Me.balance.LargeChange = 20
        Me.balance.Location = New System.Drawing.Point(26, 234)
        Me.balance.Maximum = 100
        Me.balance.Minimum = -100
        Me.balance.Name = "balance"
        Me.balance.Size = New System.Drawing.Size(102, 45)
        Me.balance.TabIndex = 0
        Me.balance.TabStop = False
        Me.balance.Tag = "0"
        Me.balance.TickFrequency = 20
        Me.balance.TickStyle = System.Windows.Forms.TickStyle.TopLeft
        '
        'EqualiserSettingsPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.bandCount15)
        Me.Controls.Add(Me.bandCount10)
        Me.Controls.Add(Me.dspList)
        Me.Controls.Add(Me.configureDspLabel)
        Me.Controls.Add(Me.dspPluginsHeader)
        Me.Controls.Add(Me.importWinampButton)
        Me.Controls.Add(Me.navigatorToolBar)
        Me.Controls.Add(Me.seperatorLine)
        Me.Controls.Add(Me.balanceR)
        Me.Controls.Add(Me.resetButton)
        Me.Controls.Add(Me.saveButton)
        Me.Controls.Add(Me.equaliserName)
        Me.Controls.Add(Me.middleLine)
        Me.Controls.Add(Me.dbZero)
        Me.Controls.Add(Me.dbM15)
        Me.Controls.Add(Me.dbP15)
        Me.Controls.Add(Me.equaliserActivator)
        Me.Controls.Add(Me.preAmp)
        Me.Controls.Add(Me.balanceLabel)
        Me.Controls.Add(Me.balance)
        Me.Controls.Add(Me.balanceL)
        Me.Name = "EqualiserSettingsPanel"
        Me.Size = New System.Drawing.Size(450, 452)
        Me.navigatorToolBar.ResumeLayout(False)
        Me.navigatorToolBar.PerformLayout()
        CType(Me.preAmp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.balance, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
