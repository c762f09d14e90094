<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SystemConfigurationPanel14
    Inherits Controls.SettingsPanel

    Private encodingThreadPriority As Controls.ComboBox
    Private encodingThreadPriorityLabel As Controls.Label
    Private encodeThreadCount As Controls.TextBox
    Private encodingThreadsLabel As Controls.Label
    Private converterWarningUrl As Controls.Label
    Private converterWarning2 As Controls.Label
    Private converterWarning1 As Controls.Label
    Private convertersHeader As Controls.Label
    Private convertersLine As Controls.Line
    Private convertersPanel As Controls.Panel

    Private errorProvider As System.Windows.Forms.ErrorProvider
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.encodingThreadPriority = New MusicBee.Controls.ComboBox()
        Me.encodingThreadPriorityLabel = New MusicBee.Controls.Label()
        Me.encodeThreadCount = New MusicBee.Controls.TextBox()
        Me.encodingThreadsLabel = New MusicBee.Controls.Label()
        Me.converterWarningUrl = New MusicBee.Controls.Label()
        Me.converterWarning2 = New MusicBee.Controls.Label()
        Me.converterWarning1 = New MusicBee.Controls.Label()
        Me.convertersHeader = New MusicBee.Controls.Label()
        Me.convertersLine = New MusicBee.Controls.Line()
        Me.convertersPanel = New MusicBee.Controls.Panel()
        Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'encodingThreadPriority
        '
        Me.encodingThreadPriority.Bounds = New System.Drawing.Rectangle(304, 28, 144, 19)
        Me.encodingThreadPriority.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.encodingThreadPriority.Name = "encodingThreadPriority"
        Me.encodingThreadPriority.TabIndex = 2
        '
        'encodingThreadPriorityLabel
        '
        Me.encodingThreadPriorityLabel.Bounds = New System.Drawing.Rectangle(222, 30, 73, 13)
        Me.encodingThreadPriorityLabel.Name = "encodingThreadPriorityLabel"
        Me.encodingThreadPriorityLabel.Text = "thread priority:"
        '
        'encodeThreadCount
        '
        Me.encodeThreadCount.Bounds = New System.Drawing.Rectangle(172, 28, 30, 19)
        Me.encodeThreadCount.EditMask = MusicBee.Controls.StandardEditMask.Integer
        Me.encodeThreadCount.MaxLength = 1
        Me.encodeThreadCount.Name = "encodeThreadCount"
        Me.encodeThreadCount.TabIndex = 1
        '
        'encodingThreadsLabel
        '
        Me.encodingThreadsLabel.Bounds = New System.Drawing.Rectangle(30, 30, 138, 13)
        Me.encodingThreadsLabel.Name = "encodingThreadsLabel"
        Me.encodingThreadsLabel.Text = "maximum encoding threads:"
        '
        'converterWarningUrl
        '
        Me.converterWarningUrl.Bounds = New System.Drawing.Rectangle(250, 69, 168, 13)
        Me.converterWarningUrl.Name = "converterWarningUrl"
        Me.converterWarningUrl.Text = "http://player-help.example/help.html"
        '
        'converterWarning2
        '
        Me.converterWarning2.Bounds = New System.Drawing.Rectangle(30, 69, 221, 13)
        Me.converterWarning2.Name = "converterWarning2"
        Me.converterWarning2.Text = "You can download one for personal use - see"
        '
        'converterWarning1
        '
        Me.converterWarning1.Bounds = New System.Drawing.Rectangle(30, 54, 409, 13)
        Me.converterWarning1.Name = "converterWarning1"
        Me.converterWarning1.Text = "Due to licensing restrictions, no AAC encoder can be bundled with MusicBee."
        '
        'convertersHeader
        '
        Me.convertersHeader.Bounds = New System.Drawing.Rectangle(24, 6, 63, 13)
        Me.convertersHeader.Name = "convertersHeader"
        Me.convertersHeader.Text = "  encoding  "
        '
        'convertersLine
        '
        Me.convertersLine.Bounds = New System.Drawing.Rectangle(11, 15, 470, 1)
        Me.convertersLine.Name = "convertersLine"
        '
        'convertersPanel
        '
        Me.convertersPanel.Bounds = New System.Drawing.Rectangle(11, 92, 470, 472)
        Me.convertersPanel.Name = "convertersPanel"
        Me.convertersPanel.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.convertersPanel.TabIndex = 10
        Me.convertersPanel.TabStop = False
        '
        'errorProvider
        '
        Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.errorProvider.ContainerControl = Me
        '
        'SystemConfigurationPanel14
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.encodingThreadPriority)
        Me.Controls.Add(Me.encodingThreadPriorityLabel)
        Me.Controls.Add(Me.encodeThreadCount)
        Me.Controls.Add(Me.encodingThreadsLabel)
        Me.Controls.Add(Me.converterWarningUrl)
        Me.Controls.Add(Me.converterWarning2)
        Me.Controls.Add(Me.converterWarning1)
        Me.Controls.Add(Me.convertersHeader)
        Me.Controls.Add(Me.convertersLine)
        Me.Controls.Add(Me.convertersPanel)
        Me.Name = "SystemConfigurationPanel14"
        Me.Size = New System.Drawing.Size(485, 570)
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
