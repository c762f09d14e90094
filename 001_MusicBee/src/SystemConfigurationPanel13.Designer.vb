<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SystemConfigurationPanel13
    Inherits Controls.SettingsPanel

    Private toolsEditorMessageLabel As Controls.Label
    Private toolsEditorLocation As Controls.TextBox
    Private toolsEditorLocationLabel As Controls.Label
    Private toolsWaitLabel2 As Controls.Label
    Private toolsWaitLabel As Controls.Label
    Private toolsMessageLabel As Controls.Label
    Private toolsParametersLabel As Controls.Label
    Private toolsLocationLabel As Controls.Label
    Private toolsNameLabel As Controls.Label
    Private toolsHeader As Controls.Label
    Private toolsLine As Controls.Line

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        toolsEditorMessageLabel = New Controls.Label()
        toolsEditorLocation = New Controls.TextBox()
        toolsEditorLocationLabel = New Controls.Label()
        toolsWaitLabel2 = New Controls.Label()
        toolsWaitLabel = New Controls.Label()
        toolsMessageLabel = New Controls.Label()
        toolsParametersLabel = New Controls.Label()
        toolsLocationLabel = New Controls.Label()
        toolsNameLabel = New Controls.Label()
        toolsHeader = New Controls.Label()
        toolsLine = New Controls.Line()
        SuspendLayout()
        ' 
        ' toolsEditorMessageLabel
        ' 
        toolsEditorMessageLabel.AutoSize = False
        toolsEditorMessageLabel.Bounds = New Rectangle(31, 291, 415, 13)
        toolsEditorMessageLabel.Name = "toolsEditorMessageLabel"
        toolsEditorMessageLabel.Text = "configuration for an external audio editor invoked from the Send To menu:"
        ' 
        ' toolsEditorLocation
        ' 
        toolsEditorLocation.Bounds = New Rectangle(130, 311, 320, 19)
        toolsEditorLocation.EditMask = MusicBee.Controls.StandardEditMask.FilePath
        toolsEditorLocation.Name = "toolsEditorLocation"
        toolsEditorLocation.Padding = New Padding(2, 2, 22, 2)
        toolsEditorLocation.TabIndex = 100
        ' 
        ' toolsEditorLocationLabel
        ' 
        toolsEditorLocationLabel.Bounds = New Rectangle(31, 313, 85, 13)
        toolsEditorLocationLabel.Name = "toolsEditorLocationLabel"
        toolsEditorLocationLabel.Text = "application path:"
        ' 
        ' toolsWaitLabel2
        ' 
        toolsWaitLabel2.Bounds = New Rectangle(31, 246, 256, 13)
        toolsWaitLabel2.Name = "toolsWaitLabel2"
        toolsWaitLabel2.Text = "* wait for the application to exit before next file is sent"
        ' 
        ' toolsWaitLabel
        ' 
        toolsWaitLabel.Bounds = New Rectangle(454, 56, 30, 13)
        toolsWaitLabel.Name = "toolsWaitLabel"
        toolsWaitLabel.Text = "wait*"
        ' 
        ' toolsMessageLabel
        ' 
        toolsMessageLabel.AutoSize = False
        toolsMessageLabel.Bounds = New Rectangle(31, 30, 415, 13)
        toolsMessageLabel.Name = "toolsMessageLabel"
        toolsMessageLabel.Text = "configuration for an external application that can be invoked from the Send To me" & "nu:"
        ' 
        ' toolsParametersLabel
        ' 
        toolsParametersLabel.Bounds = New Rectangle(335, 56, 62, 13)
        toolsParametersLabel.Name = "toolsParametersLabel"
        toolsParametersLabel.Text = "parameters:"
        ' 
        ' toolsLocationLabel
        ' 
        toolsLocationLabel.Bounds = New Rectangle(123, 56, 85, 13)
        toolsLocationLabel.Name = "toolsLocationLabel"
        toolsLocationLabel.Text = "application path:"
        ' 
        ' toolsNameLabel
        ' 
        toolsNameLabel.Bounds = New Rectangle(31, 56, 36, 13)
        toolsNameLabel.Name = "toolsNameLabel"
        toolsNameLabel.Text = "name:"
        ' 
        ' toolsHeader
        ' 
        toolsHeader.Bounds = New Rectangle(24, 6, 110, 13)
        toolsHeader.Name = "toolsHeader"
        toolsHeader.Text = "  external application  "
        ' 
        ' toolsLine
        ' 
        toolsLine.Bounds = New Rectangle(11, 15, 470, 1)
        toolsLine.Name = "toolsLine"
        ' 
        ' SystemConfigurationPanel13
        ' 
        AutoScaleMode = AutoScaleMode.None
        Controls.Add(toolsEditorMessageLabel)
        Controls.Add(toolsEditorLocation)
        Controls.Add(toolsEditorLocationLabel)
        Controls.Add(toolsWaitLabel2)
        Controls.Add(toolsWaitLabel)
        Controls.Add(toolsMessageLabel)
        Controls.Add(toolsParametersLabel)
        Controls.Add(toolsLocationLabel)
        Controls.Add(toolsNameLabel)
        Controls.Add(toolsHeader)
        Controls.Add(toolsLine)
        Name = "SystemConfigurationPanel13"
        Size = New Size(485, 570)
        ResumeLayout(False)
        PerformLayout()

    End Sub

End Class
