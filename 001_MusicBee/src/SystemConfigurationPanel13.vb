' Builds a settings panel with eight rows of external-tool fields and one editor-location field,
' all read from EnvironmentConfiguration.ExternalTools. Each row holds a name, a program location,
' a parameter template and a wait-for-exit checkbox. The constructor creates the rows and loads
' the saved values. UpdateConfiguration writes the edits back by the same row index. Browse
' buttons open an executable picker through LocateExeDialog, which marks the panel dirty and may
' fill an empty tool name.
Imports MusicBee.Controls

Partial Friend NotInheritable Class SystemConfigurationPanel13

    Private ReadOnly parent As SystemConfigurationDialog

    ''' <summary>
    ''' Four parallel arrays with indices 0 to 7, where index n is row n; every method finds a row's
    ''' controls by using the same index in each array.
    ''' </summary>
    Private toolsNames(7) As TextBox
    Private toolsLocations(7) As TextBox
    Private toolsParameters(7) As TextBox
    Private toolsWaitExit(7) As CheckBox

    Sub New(parent As SystemConfigurationDialog)

        Me.parent = parent

        InitializeComponent()

        Localisation.SetTranslatedValues("Sys", Controls)

        ScaleToFont()

        toolsHeader.Colors.Default = CurrentTheme.Colors.Controls.MessageHighlight
        toolsHeader.Font = Fonts.Bold

        toolsWaitLabel.Left = Width - toolsWaitLabel.Width + 2

        ' Rows start just below the name header, and each row sits one textbox height plus one
        ' pixel below the previous one.
        Dim y As Integer = toolsNameLabel.Bottom + 1
        For n As Integer = 0 To 7

            Dim nametextBox = New TextBox

            nametextBox.Bounds = New Rectangle(toolsNameLabel.Left, y, toolsLocationLabel.Left _
                - toolsNameLabel.Left - 2, TextBox.DefaultHeight)
            ' Tab indices n*4 to n*4+3 move focus through name, location, parameters and checkbox
            ' in a row before going on to the next row.
            nametextBox.TabIndex = n * 4
            nametextBox.Text = EnvironmentConfiguration.ExternalTools.ToolName(n)
            nametextBox.Initialise()
            toolsNames(n) = nametextBox

            Dim locationTextBox = New TextBox

            locationTextBox.Bounds = New Rectangle(toolsLocationLabel.Left, y, toolsParametersLabel.Left _
                - toolsLocationLabel.Left - 2, TextBox.DefaultHeight)
            ' The 22-pixel right padding keeps the typed text clear of the selector button placed
            ' inside the box.
            locationTextBox.Padding = New Padding(2, 2, 22, 2)
            locationTextBox.TabIndex = 1 + (n * 4)
            locationTextBox.EnableSelectorButton(AddressOf toolsLocationButton_Click)
            locationTextBox.Text = CType(EnvironmentConfiguration.ExternalTools.ToolLocation(n), String)
            locationTextBox.Initialise()
            toolsLocations(n) = locationTextBox

            Dim paramtextBox = New TemplateBuilderTextBox

            paramtextBox.Bounds = New Rectangle(toolsParametersLabel.Left, y,
                Display.GetFontScaledWidth(120), TextBox.DefaultHeight)
            paramtextBox.Padding = New Padding(2, 2, 22, 2)
            paramtextBox.TabIndex = 2 + (n * 4)
            paramtextBox.Initialise(NamingTemplateFlags.AllTags)
            paramtextBox.Text = EnvironmentConfiguration.ExternalTools.ToolParameters(n)
            paramtextBox.Initialise()
            toolsParameters(n) = paramtextBox


            Dim checkBox = New CheckBox

            checkBox.AutoSize = False
            checkBox.LabelMargin = 0
            checkBox.ShowFocusCues = False
            checkBox.Bounds = New Rectangle(paramtextBox.Right + 7, y + Display.DpiScaledPx(2),
                Display.IconSize, Display.IconSize)
            checkBox.TabIndex = 3 + (n * 4)
            checkBox.Checked = EnvironmentConfiguration.ExternalTools.ToolWaitForExit(n)
            checkBox.Initialise()
            toolsWaitExit(n) = checkBox

            y += TextBox.DefaultHeight + 1

        Next

        Controls.AddRange(toolsWaitExit)
        Controls.AddRange(toolsParameters)
        Controls.AddRange(toolsLocations)
        Controls.AddRange(toolsNames)

        ' Places the second wait label 8 scaled pixels below the bottom of the last row.
        toolsWaitLabel2.Top = y + Display.DpiScaledPx(8)

        toolsEditorLocation.Text = CType(EnvironmentConfiguration.ExternalTools.EditorLocation, String)

    End Sub

    Public Overrides Sub UpdateConfiguration()

        For n As Integer = 0 To 7
            ' The location is saved first because the name choice below reads the saved location.
            EnvironmentConfiguration.ExternalTools.ToolLocation(n) = CType(toolsLocations(n).Text.Trim, Url)
            ' A blank name with a set location saves the file name without its extension, so a
            ' blank name with a location ending in "tool.exe" is saved as "tool"; if both are
            ' blank, the empty name is kept.
            If toolsNames(n).Text.Length > 0 OrElse
                EnvironmentConfiguration.ExternalTools.ToolLocation(n).IsEmpty Then
                EnvironmentConfiguration.ExternalTools.ToolName(n) = toolsNames(n).Text
            Else
                EnvironmentConfiguration.ExternalTools.ToolName(n) = EnvironmentConfiguration.ExternalTools.ToolLocation(n).FilenameWithoutExtension
            End If
            EnvironmentConfiguration.ExternalTools.ToolWaitForExit(n) = toolsWaitExit(n).Checked
            EnvironmentConfiguration.ExternalTools.ToolParameters(n) = toolsParameters(n).Text
        Next

        EnvironmentConfiguration.ExternalTools.EditorLocation = CType(toolsEditorLocation.Text.Trim, Url)

    End Sub

    Private Sub toolsLocationButton_Click(sender As Object, e As EventArgs)

        ' The sender is the selector button, and its Parent is the location box; that box is
        ' matched by reference against toolsLocations to find the same row's name box.
        Dim toolLocation = DirectCast(DirectCast(sender, SelectorButton).Parent, TextBox)
        Dim toolName As TextBox
        For n As Integer = 0 To 7
            If toolLocation Is toolsLocations(n) Then
                toolName = toolsNames(n)
                Exit For
            End If
        Next

        ' The name is filled only when the dialog is confirmed and the name box is blank;
        ' vbProperCase capitalises each word, so "tool" becomes "Tool".
        If LocateExeDialog(toolLocation) AndAlso toolName.Text.Length = 0 Then
            Dim locationUrl = New Url(toolLocation.Text)
            toolName.Text = StrConv(locationUrl.FilenameWithoutExtension, vbProperCase)
        End If

    End Sub

    Private Function LocateExeDialog(owner As TextBox) As Boolean

        ' Repaints the panel before the modal dialog opens over it.
        Update()

        Using dialog = New OpenFileDialog

            dialog.Filter = "Programs (*.exe)|*.exe"
            dialog.DefaultExt = ".exe"
            dialog.FilterIndex = 0
            dialog.InitialDirectory = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.ProgramFiles)

            ' On OK, the panel is marked dirty and the full path goes into the owner box; on
            ' cancel, the box is left unchanged and False is returned.
            If dialog.ShowDialog(ParentForm) = DialogResult.OK Then
                IsDirty = True
                owner.Text = dialog.FileName
                Return True
            End If

        End Using

        Return False

    End Function

    Private Sub toolsEditorLocationButton_Click(sender As Object, e As EventArgs)
        ' The result is ignored because the editor has no name box to fill.
        LocateExeDialog(toolsEditorLocation)
    End Sub

End Class
