Imports MusicBee.Controls

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class SystemConfigurationPanel12
	Inherits SettingsPanel

	' NOTE: The following procedure is required by the Windows Form Designer
	' It can be modified using the Windows Form Designer.  
	' Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.cdRpHeader = New MusicBee.Controls.Label()
        Me.cdRipLine = New MusicBee.Controls.Line()
		Me.SuspendLayout()
		'
		'cdRpHeader
		'
        Me.cdRpHeader.Bounds = New System.Drawing.Rectangle(24, 6, 65, 13)
		Me.cdRpHeader.Name = "cdRpHeader"
		Me.cdRpHeader.Text = "  cd ripping  "
		'
        'cdRipLine
		'
        Me.cdRipLine.Bounds = New System.Drawing.Rectangle(11, 15, 470, 1)
        Me.cdRipLine.Name = "cdRipLine"
		'
		'SystemConfigurationPanel12
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.cdRpHeader)
        Me.Controls.Add(Me.cdRipLine)
        Me.Name = "SystemConfigurationPanel12"
		Me.Size = New System.Drawing.Size(485, 570)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
    Private cdRpHeader As MusicBee.Controls.Label
    Private cdRipLine As MusicBee.Controls.Line
End Class
