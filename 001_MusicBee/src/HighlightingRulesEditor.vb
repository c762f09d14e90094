' Provides a dialog for editing the ordered list of highlighting rules, either the file-level set
' or the album-level set depending on the flag passed to the constructor. Each rule is shown as
' one row of controls held in highlightingControls, and a row's position in that list matches both
' its vertical slot and the integer stored in each of its controls' Tag. Handlers find their row
' through the Tag, so every insert, delete or reorder must renumber Tags and move Tops together. A
' row has no HighlightingRule until one is loaded from HighlightingRulesManager or created when
' the criteria editor opens, and the per-control handlers write into that rule only when it
' exists. Saving replaces the manager's arrays with the rules that have at least one condition, in
' row order, while cancelling closes without assigning anything to the manager.
Imports MusicBee.Controls
Imports MusicBee.Media

Friend NotInheritable Class HighlightingRulesEditor
    Inherits Form

    ''' <summary>
    ''' Chooses between file rules and album rules for loading and saving, and whether the "+ text?"
    ''' column is shown.
    ''' </summary>
    Private ReadOnly fileLevelRules As Boolean
    ''' <summary>
    ''' Vertical pitch of one rule row: a text box height plus one pixel of gap, used for every row
    ''' placement and every resize of the form.
    ''' </summary>
    Private ReadOnly rowHeight As Integer = TextBox.DefaultHeight + 1
    Private ReadOnly mainPanel As New Panel
    Private ReadOnly musicLibraryFiltersInfo As New Label
    Private ReadOnly activeLabel As New Label
    Private ReadOnly rankLabel As New Label
    Private ReadOnly nameLabel As New Label
    Private ReadOnly descriptionLabel As New Label
    Private ReadOnly iconLabel As New Label
    Private ReadOnly colorLabel As New Label
    Private ReadOnly includeTextLabel As New Label
    Private ReadOnly actionButton As New Button
    Private ReadOnly closeButton As New Button
    ''' <summary>
    ''' Display order of the rule rows; index i here is row i on screen and the Tag value of that
    ''' row's controls.
    ''' </summary>
    Private ReadOnly highlightingControls As New List(Of HighlightingControlsRow)
    ''' <summary>
    ''' Groups the controls of one on-screen row with the rule they edit, so the row can be moved,
    ''' renumbered or torn down as a unit.
    ''' </summary>
    Private Class HighlightingControlsRow
        ''' <summary>
        ''' Nothing for a row that was added blank and has not yet been opened in the criteria
        ''' editor.
        ''' </summary>
        Public HighlightRule As HighlightingRule
        Public Active As CheckBox
        Public Rank As TextBox
        Public Name As TextBox
        Public RulesDescription As TextBoxLabel
        Public Icon As PictureBox
        Public Color As System.Windows.Forms.Label
        Public IncludeText As CheckBox
        Public DeleteButton As Button
        Public AddButton As Button
        Public Sub New(activeControl As CheckBox, rankControl As TextBox, nameControl As TextBox, rulesDescriptionControl As TextBoxLabel, iconControl As PictureBox, colorControl As System.Windows.Forms.Label, includeTextControl As CheckBox, deleteButtonControl As Button, addButtonControl As Button)
            Me.Active = activeControl
            Me.Rank = rankControl
            Me.Name = nameControl
            Me.RulesDescription = rulesDescriptionControl
            Me.Icon = iconControl
            Me.Color = colorControl
            Me.IncludeText = includeTextControl
            Me.DeleteButton = deleteButtonControl
            Me.AddButton = addButtonControl
        End Sub
    End Class

    ''' <summary>
    ''' Edit/Remove menu shown when clicking a row that already has an icon; its Tag carries the row
    ''' index between icon_Click and the menu handlers.
    ''' </summary>
    Private ReadOnly iconContextMenu As New CustomContextMenuStrip
    Public Sub New(location As Point, fileLevelRules As Boolean)
        Me.fileLevelRules = fileLevelRules
        ' Layout is suspended while the header controls and all loaded rows are added, and resumed
        ' once at the end.
        Me.SuspendLayout()
        mainPanel.SuspendLayout()

        Text = Localisation.GetTranslation("HM.msg.LiFiMa", "Highlighting Rules Editor")
        mainPanel.Size = New Size(638, 207)
        mainPanel.ShowBorders = True
        iconContextMenu.Items.Add(New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Edit.2", "Edit"), AddressOf iconContextMenu_EditPicture))
        iconContextMenu.Items.Add(New CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Remove", "Remove"), AddressOf iconContextMenu_RemovePicture))

        musicLibraryFiltersInfo.AutoSize = False
        musicLibraryFiltersInfo.Bounds = New Rectangle(12, 20, 554, 45)
        musicLibraryFiltersInfo.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        musicLibraryFiltersInfo.TextTrimStyle = TextTrimStyle.WordBreak
        If fileLevelRules Then
            musicLibraryFiltersInfo.Text = Localisation.GetTranslation("HM.msg.EoomfAfcba", "Enter one or more rules and an associated color. For each track in your library the color of the first matching rule is used and can be displayed in the main panel using field ""Highlight"". Tick ""text?"" to also color text values.")
        Else
            musicLibraryFiltersInfo.Text = Localisation.GetTranslation("HM.msg.EAAmfAfcba", "Enter one or more rules and an associated color or icon. For each album in your library the color of the first matching rule is used.")
        End If

        activeLabel.Location = New Point(15, 80)
        activeLabel.Text = Localisation.GetTranslation("HM.msg.active", "active")
        rankLabel.Location = New Point(55, 80)
        rankLabel.Text = Localisation.GetTranslation(TagCode.Album_SortOrder, "#")
        nameLabel.Location = New Point(80, 80)
        nameLabel.Text = Localisation.GetTranslation("EQ.col.C260ECF3", "name")
        descriptionLabel.Location = New Point(210, 80)
        descriptionLabel.Text = Localisation.GetTranslation("HM.msg.highrul", "rule")
        iconLabel.Location = New Point(460, 80)
        iconLabel.Text = Localisation.GetTranslation("HM.msg.icon", "icon/ or")
        colorLabel.Location = New Point(505, 80)
        colorLabel.Text = Localisation.GetTranslation("HM.msg.color", "color")
        includeTextLabel.Text = Localisation.GetTranslation("HM.msg.text", "+ text?")
        ' The text-colouring option only applies to file rules, so its header is hidden for album
        ' rules, as is each row's checkbox.
        includeTextLabel.Visible = fileLevelRules

        actionButton.Bounds = New Rectangle(472, 171, 70, 21)
        actionButton.Text = Localisation.SaveValue
        closeButton.DialogResult = DialogResult.Cancel
        closeButton.Bounds = New Rectangle(552, 171, 70, 21)
        closeButton.Text = Localisation.CancelValue
        ' Enter triggers Save and Escape triggers Cancel.
        AcceptButton = actionButton
        CancelButton = closeButton

        HelpButton = True

        ' Keeps the icon header from running into the colour header when a translated caption is
        ' long, leaving a 5 pixel gap.
        If iconLabel.Right > colorLabel.Left Then
            iconLabel.Left = colorLabel.Left - iconLabel.Width - 5
        End If
        includeTextLabel.Location = New Point(colorLabel.Right, colorLabel.Top)
        mainPanel.Controls.AddRange(New System.Windows.Forms.Control() {includeTextLabel, colorLabel, iconLabel, descriptionLabel, nameLabel, rankLabel, activeLabel, musicLibraryFiltersInfo, closeButton, actionButton})
        ' Positions above are in unscaled pixels; ScaleToFont adjusts them, so the following check
        ' works on the scaled layout.
        mainPanel.ScaleToFont()

        ' After scaling, the icon column must start no earlier than the end of the description
        ' box, which is created 245 font-scaled pixels wide from descriptionLabel.Left.
        If iconLabel.Left <= (descriptionLabel.Left + Display.GetFontScaledWidth(245)) Then
            iconLabel.Left = descriptionLabel.Left + Display.GetFontScaledWidth(245)
        End If
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Controls.Add(mainPanel)

        ' Each existing rule gets a row built first and then filled. The row object keeps a copy
        ' of the manager's rule, so edits reach the manager only through Save.
        For Each item In If(fileLevelRules, HighlightingRulesManager.FileRules, HighlightingRulesManager.AlbumRules)
            ' Called with the current count, so each loaded rule is appended as the last row
            ' before its controls are filled.
            CreateNewHighlightingRule(highlightingControls.Count)
            With highlightingControls(highlightingControls.Count - 1)
                ' The rule is rebuilt from the item's fields with its filter cloned, so criteria
                ' edits in this dialog act on the copy.
                .HighlightRule = New HighlightingRule(item.Name, item.Filter.Clone, item.IconFilename, item.Color, item.IncludeText, item.Disabled)
                .Active.Checked = Not item.Disabled
                .Name.Text = item.Name.ToString
                .RulesDescription.Text = item.Filter.ToString
                .Icon.Text = item.IconFilename
                .Icon.Image = If(item.Icon Is Nothing, Nothing, item.Icon.ToBitmap)
                .Color.BackColor = item.Color
                .IncludeText.Checked = item.IncludeText
            End With
        Next
        ' When there are no saved rules one blank row is shown, so the user always has a row with
        ' a "+" and a rules button.
        If highlightingControls.Count = 0 Then
            CreateNewHighlightingRule(0)
        End If

        SetBoundedLocation(Me, location, True)

        mainPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        ' Defaults to Cancel so closing from the title bar reports a cancel; only
        ' actionButton_Click sets OK.
        DialogResult = DialogResult.Cancel

        ' Handlers are attached only after the rows are built and the layout resumed.
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
    End Sub

    ''' <summary>
    ''' Builds one row of controls at the given index and inserts it into highlightingControls
    ''' there, then grows the form and panel by one row. It does not move rows already at or below
    ''' that index; addFilterButton_Click shifts those first.
    ''' </summary>
    Private Sub CreateNewHighlightingRule(index As Integer)
        ' Row top is derived from the header; for example with rankLabel.Bottom at 95 and a
        ' rowHeight of 22, index 2 starts at 95 + 2 + 44 = 141.
        Dim rowTop As Integer = rankLabel.Bottom + 2 + (rowHeight * index)

        Dim activeControl As New CheckBox
        activeControl.Location = New Point(activeLabel.Left + 2, rowTop + 2)
        activeControl.LabelMargin = 0
        activeControl.ShowFocusCues = False
        activeControl.TabStop = False
        ' Each control stores the row index in Tag so the shared handlers can look up the row in
        ' highlightingControls.
        activeControl.Tag = index
        ' New rows start active, matching the default when EditHighlightingRule copies this box
        ' into a new rule.
        activeControl.Checked = True
        activeControl.Initialise()
        AddHandler activeControl.Click, AddressOf active_Click

        Dim rankControl As New TextBox
        rankControl.Bounds = New Rectangle(rankLabel.Left, rowTop, Display.GetFontScaledWidth(22), TextBox.DefaultHeight)
        ' The integer mask limits typing, but rank_Leave still parses the text and clamps the
        ' result.
        rankControl.EditMask = StandardEditMask.Integer
        rankControl.TabStop = False
        ' Rank text is 1-based while Tag and the list index are 0-based.
        rankControl.Text = (index + 1).ToString
        rankControl.Tag = index
        rankControl.Initialise()
        AddHandler rankControl.Leave, AddressOf rank_Leave

        Dim nameControl As New TextBox
        nameControl.Bounds = New Rectangle(nameLabel.Left, rowTop, Display.GetFontScaledWidth(128), TextBox.DefaultHeight)
        nameControl.TabIndex = index
        nameControl.Tag = index
        nameControl.Initialise()
        AddHandler nameControl.Leave, AddressOf name_Leave

        Dim rulesDescriptionControl As New TextBoxLabel
        rulesDescriptionControl.Bounds = New Rectangle(descriptionLabel.Left, rowTop, Display.GetFontScaledWidth(245), TextBox.DefaultHeight)
        ' The rule text is not typed here; the selector button opens the criteria editor, and only
        ' the button carries the row Tag.
        rulesDescriptionControl.EnableSelectorButton(AddressOf rulesEditorButton_Click)
        rulesDescriptionControl.Selector.Tag = index
        rulesDescriptionControl.Initialise()

        Dim iconControl As New PictureBox
        iconControl.ShowBorders = True
        iconControl.SizeMode = PictureBoxSizeMode.CenterImage
        ' The icon box is inset 10 DPI-scaled pixels from the icon header and is square, one text
        ' box height on each side.
        iconControl.Bounds = New Rectangle(iconLabel.Left + Display.DpiScaledPx(10), rowTop, TextBox.DefaultHeight, TextBox.DefaultHeight)
        iconControl.Tag = index
        iconControl.Cursor = Cursors.Hand
        iconControl.Initialise()
        AddHandler iconControl.Click, AddressOf icon_Click

        Dim colorControl As New System.Windows.Forms.Label
        colorControl.AutoSize = False
        colorControl.Bounds = New Rectangle(colorLabel.Left + 4, rowTop, TextBox.DefaultHeight, TextBox.DefaultHeight)
        ' Gray is the neutral colour for a row with no chosen colour; deleting the last row resets
        ' to it as well.
        colorControl.BackColor = Color.Gray
        colorControl.Tag = index
        colorControl.Cursor = Cursors.Hand
        AddHandler colorControl.Paint, AddressOf filterColor_Paint
        AddHandler colorControl.Click, AddressOf filterColor_Click

        Dim includeTextControl As New CheckBox
        includeTextControl.Location = New Point(includeTextLabel.Left + 15, rowTop + 2)
        includeTextControl.LabelMargin = 0
        includeTextControl.ShowFocusCues = False
        includeTextControl.Tag = index
        includeTextControl.TabStop = False
        includeTextControl.Visible = fileLevelRules
        includeTextControl.Initialise()
        AddHandler includeTextControl.Click, AddressOf includeText_Click

        Dim deleteButton As New Button
        ' The "-" and "+" buttons are placed after the text checkbox even when it is hidden for
        ' album rules.
        deleteButton.Bounds = New Rectangle(includeTextControl.Right + 20, rowTop, 15, TextBox.DefaultHeight)
        deleteButton.Font = Fonts.Small
        deleteButton.Text = "-"
        deleteButton.Tag = index
        AddHandler deleteButton.Click, AddressOf deleteFilterButton_Click

        Dim addButton As New Button
        addButton.Bounds = New Rectangle(deleteButton.Right + 3, rowTop, 15, TextBox.DefaultHeight)
        addButton.Font = Fonts.Small
        addButton.Text = "+"
        addButton.Tag = index
        AddHandler addButton.Click, AddressOf addFilterButton_Click

        mainPanel.Controls.AddRange(New System.Windows.Forms.Control() {activeControl, rankControl, nameControl, rulesDescriptionControl, iconControl, colorControl, includeTextControl, deleteButton, addButton})
        addButton.Initialise()
        deleteButton.Initialise()

        ' Insert rather than Add, so the list order stays equal to the on-screen order when a row
        ' is added in the middle.
        highlightingControls.Insert(index, New HighlightingControlsRow(activeControl, rankControl, nameControl, rulesDescriptionControl, iconControl, colorControl, includeTextControl, deleteButton, addButton))
        ' The nested With blocks each act on their own object: the form and the panel grow by one
        ' row, and both bottom buttons move down one row.
        Height += rowHeight
        With mainPanel
            .Height += rowHeight
            With actionButton
                .Top += rowHeight
                With closeButton
                    .Top += rowHeight
                End With
            End With
        End With
    End Sub

    ''' <summary>
    ''' Writes the active state into the rule only if the row has one; otherwise the checkbox value
    ''' is picked up later by EditHighlightingRule.
    ''' </summary>
    Private Sub active_Click(sender As Object, e As EventArgs)
        Dim activeCheckBox = DirectCast(sender, CheckBox)
        Dim index = CInt(activeCheckBox.Tag)
        With highlightingControls(index)
            If .HighlightRule IsNot Nothing Then
                .HighlightRule.Disabled = Not activeCheckBox.Checked
            End If
        End With
    End Sub

    ''' <summary>
    ''' Moves a row to the position typed in its rank box when the box loses focus after an edit. A
    ''' non-number restores the row's current rank; otherwise the 1-based value becomes 0-based and
    ''' is clamped into the list. For example, with 4 rows, typing 9 on the first row gives 8,
    ''' clamped to 3, so the row moves to the bottom.
    ''' </summary>
    Private Sub rank_Leave(sender As Object, e As TextChangedEventArgs)
        If e.IsModified Then
            Dim rankTextBox = DirectCast(sender, TextBox)
            Dim index = CInt(rankTextBox.Tag)
            Dim newRank As Integer
            If Not Integer.TryParse(rankTextBox.Text, newRank) Then
                ' Puts back the row's own rank, which is its index plus one.
                rankTextBox.Text = (index + 1).ToString
                Exit Sub
            End If
            newRank -= 1
            If newRank < 0 Then
                newRank = 0
            ElseIf newRank >= highlightingControls.Count Then
                newRank = highlightingControls.Count - 1
            End If
            Dim item = highlightingControls(index)
            ' Remove and re-insert shifts every row between the old and new positions by one, so
            ' all rows are re-laid out below instead of just the two ends.
            highlightingControls.RemoveAt(index)
            highlightingControls.Insert(newRank, item)
            ' Recomputes Top, Tag and rank text for every row from its new list position, using
            ' the same formula as CreateNewHighlightingRule.
            For row = 0 To highlightingControls.Count - 1
                Dim rowTop As Integer = rankLabel.Bottom + 2 + (rowHeight * row)
                With highlightingControls(row)
                    .Active.Top = rowTop + 2
                    .Active.Tag = row
                    .Rank.Top = rowTop
                    .Rank.Text = (row + 1).ToString
                    .Rank.Tag = row
                    .Name.Top = rowTop
                    .Name.Tag = row
                    .RulesDescription.Top = rowTop
                    .RulesDescription.Selector.Tag = row
                    .Icon.Top = rowTop
                    .Icon.Tag = row
                    .Color.Top = rowTop
                    .Color.Tag = row
                    .IncludeText.Top = rowTop + 2
                    .IncludeText.Tag = row
                    .DeleteButton.Top = rowTop
                    .DeleteButton.Tag = row
                    .AddButton.Top = rowTop
                    .AddButton.Tag = row
                End With
            Next
            ' Focus returns to the moved row's rank box at its new position.
            item.Rank.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The trimmed name is stored only when the row has a rule; a row without one keeps the name
    ''' only in its text box until EditHighlightingRule copies it untrimmed.
    ''' </summary>
    Private Sub name_Leave(sender As Object, e As TextChangedEventArgs)
        Dim nameTextBox = DirectCast(sender, TextBox)
        Dim index = CInt(nameTextBox.Tag)
        With highlightingControls(index)
            If .HighlightRule IsNot Nothing Then
                .HighlightRule.Name = nameTextBox.Text.Trim
            End If
        End With
    End Sub

    Private Sub rulesEditorButton_Click(sender As Object, e As EventArgs)
        Dim index = CInt(DirectCast(sender, SelectorButton).Tag)
        EditHighlightingRule(index)
    End Sub

    ''' <summary>
    ''' A row without a rule or without an icon goes straight to the file picker; a row whose rule
    ''' has an icon gets the Edit/Remove menu instead.
    ''' </summary>
    Private Sub icon_Click(sender As Object, e As EventArgs)
        Dim iconControl = DirectCast(sender, PictureBox)
        Dim index = CInt(iconControl.Tag)
        With highlightingControls(index)
            If .HighlightRule Is Nothing OrElse String.IsNullOrEmpty(.HighlightRule.IconFilename) Then
                SelectIcon(iconControl)
            Else
                ' The menu is shared by all rows, so the clicked row index is parked in its Tag
                ' for the menu handlers.
                iconContextMenu.Tag = index
                iconContextMenu.Show(System.Windows.Forms.Control.MousePosition)
            End If
        End With
    End Sub

    Private Sub iconContextMenu_EditPicture(sender As Object, e As EventArgs)
        Dim index = CInt(iconContextMenu.Tag)
        With highlightingControls(index)
            SelectIcon(.Icon)
        End With
    End Sub

    ''' <summary>
    ''' Clears both the displayed icon and the rule's icon filename; with no rule there is nothing
    ''' to clear.
    ''' </summary>
    Private Sub iconContextMenu_RemovePicture(sender As Object, e As EventArgs)
        Dim index = CInt(iconContextMenu.Tag)
        With highlightingControls(index)
            If .HighlightRule IsNot Nothing Then
                .Icon.Text = ""
                .Icon.Image = Nothing
                .HighlightRule.IconFilename = ""
                .HighlightRule.Dispose()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Lets the user pick a .png from the Icons folder under the startup path and stores only its
    ''' file name on the control and rule. The folder must exist, and files from other folders are
    ''' rejected until the user picks a valid one or cancels.
    ''' </summary>
    Private Sub SelectIcon(iconControl As PictureBox)
        Dim index = CInt(iconControl.Tag)
        With highlightingControls(index)
            Dim iconFolder As FolderLocation = FolderLocation.BuildPath(Settings.EnvironmentSettings.StartupPath, "Icons")
            If Not Win32.NativeIO.Directory.Exists(iconFolder) Then
                ConfirmationDialog.ShowError(Localisation.GetTranslation("CB.msg.Noicfnd", "No icons found - create an Icons folder where MusicBee is installed"))
                Exit Sub
            End If

            ' The dialog is created once and reused across retries, so a rejected pick loops back
            ' to the same dialog.
            Using fd As New OpenFileDialog
                Dim iconUrl As Url
                fd.Title = Localisation.GetTranslation("HM.msg.HighIcon", "Highlight Icon")
                fd.Filter = "Icon Images (*.png)|*.png"
                fd.DefaultExt = ".png"
                ' Preselects the row's current icon name, which is a bare file name relative to
                ' the Icons folder.
                fd.FileName = iconControl.Text
                Do
                    ' The initial directory is reset on every pass, so after a rejected pick the
                    ' dialog reopens in the Icons folder.
                    fd.InitialDirectory = CStr(FolderLocation.BuildPath(Settings.EnvironmentSettings.StartupPath, "Icons"))
                    If fd.ShowDialog(Owner) <> DialogResult.OK Then Exit Sub
                    iconUrl = New Url(fd.FileName)
                    ' Accepted only when the chosen file sits directly in the Icons folder, which
                    ' is what lets the rule keep just the file name.
                    If iconUrl.FolderPath = iconFolder Then Exit Do
                    ConfirmationDialog.ShowError(Localisation.GetTranslation("CB.msg.OiciMBf", "Only icons in the MusicBee icon folder can be selected"))
                Loop

                ' The control keeps the file name so the next SelectIcon can preselect it and
                ' EditHighlightingRule can copy it into a new rule.
                iconControl.Text = iconUrl.Filename
                iconControl.Image = ImagingHelper.CreateBitmapFromFile(iconUrl)
                If .HighlightRule IsNot Nothing Then
                    ' The rule is disposed alongside the change of its icon filename.
                    .HighlightRule.Dispose()
                    .HighlightRule.IconFilename = iconUrl.Filename
                End If
            End Using
        End With
    End Sub

    ''' <summary>
    ''' Draws a one-pixel frame in the panel's foreground colour; the size is one less than the box
    ''' so the right and bottom edges stay inside the label.
    ''' </summary>
    Private Sub filterColor_Paint(sender As Object, e As PaintEventArgs)
        mainPanel.Colors.Default.DrawRectangle(e.Graphics, ColorComponent.Foreground, New Rectangle(0, 0, TextBox.DefaultHeight - 1, TextBox.DefaultHeight - 1))
    End Sub

    ''' <summary>
    ''' A chosen colour replaces any icon on the row, so the row shows either an icon or a colour as
    ''' the "icon/ or color" headers read. Cancelling the colour dialog changes nothing.
    ''' </summary>
    Private Sub filterColor_Click(sender As Object, e As EventArgs)
        Dim colorControl = DirectCast(sender, System.Windows.Forms.Label)
        Dim index = CInt(colorControl.Tag)
        With highlightingControls(index)
            Using cd As New ColorDialog
                cd.Color = colorControl.BackColor
                If cd.ShowDialog(Me) = DialogResult.OK Then
                    colorControl.BackColor = cd.Color
                    .Icon.Text = ""
                    .Icon.Image = Nothing
                    ' The cleared picture box is repainted at once so the old icon disappears.
                    .Icon.Invalidate()
                    If .HighlightRule IsNot Nothing Then
                        .HighlightRule.Color = cd.Color
                        .HighlightRule.IconFilename = ""
                        .HighlightRule.Dispose()
                    End If
                End If
            End Using
        End With
    End Sub

    Private Sub includeText_Click(sender As Object, e As EventArgs)
        Dim includeTextCheckBox = DirectCast(sender, CheckBox)
        Dim index = CInt(includeTextCheckBox.Tag)
        With highlightingControls(index)
            If .HighlightRule IsNot Nothing Then
                .HighlightRule.IncludeText = includeTextCheckBox.Checked
            End If
        End With
    End Sub

    ''' <summary>
    ''' Removes a row, except when it is the only row: that one is blanked and its rule dropped, so
    ''' the dialog always keeps one row with a "+" button. Otherwise the row's controls are taken
    ''' off the panel, detached and disposed, every later row moves up one slot with its Tag and
    ''' rank text reduced by one, and the form shrinks by one row. For example, deleting row 1 of 3
    ''' moves the former row 2 into slot 1 with rank "2".
    ''' </summary>
    Private Sub deleteFilterButton_Click(sender As Object, e As EventArgs)
        Dim index = CInt(DirectCast(sender, Button).Tag)
        Dim item = highlightingControls(index)
        If index = 0 AndAlso highlightingControls.Count = 1 Then
            ' With no rule the row is skipped on save, so clearing it here removes the rule from
            ' the saved set.
            item.HighlightRule = Nothing
            item.Name.Text = ""
            item.RulesDescription.Text = ""
            item.Icon.Text = ""
            item.Icon.Image = Nothing
            item.Color.BackColor = Color.Gray
            item.IncludeText.Checked = False
        Else
            ' The row leaves the list first, so the loop below starts at the same index and now
            ' reaches the row that was below it.
            highlightingControls.RemoveAt(index)

            RemoveHandler item.Active.Click, AddressOf active_Click
            mainPanel.Controls.Remove(item.Active)
            RemoveHandler item.Rank.Leave, AddressOf rank_Leave
            mainPanel.Controls.Remove(item.Rank)
            RemoveHandler item.Name.Leave, AddressOf name_Leave
            mainPanel.Controls.Remove(item.Name)
            RemoveHandler item.RulesDescription.Selector.Click, AddressOf rulesEditorButton_Click
            mainPanel.Controls.Remove(item.RulesDescription)
            mainPanel.Controls.Remove(item.Icon)
            RemoveHandler item.Color.Click, AddressOf filterColor_Click
            RemoveHandler item.Color.Paint, AddressOf filterColor_Paint
            mainPanel.Controls.Remove(item.Color)
            RemoveHandler item.IncludeText.Click, AddressOf includeText_Click
            mainPanel.Controls.Remove(item.IncludeText)
            mainPanel.Controls.Remove(item.DeleteButton)
            mainPanel.Controls.Remove(item.AddButton)

            item.Active.Dispose()
            item.Rank.Dispose()
            item.Name.Dispose()
            item.RulesDescription.Dispose()
            item.Icon.Dispose()
            item.Color.Dispose()
            item.IncludeText.Dispose()
            RemoveHandler item.AddButton.Click, AddressOf addFilterButton_Click
            item.AddButton.Dispose()
            RemoveHandler item.DeleteButton.Click, AddressOf deleteFilterButton_Click
            item.DeleteButton.Dispose()

            While index < highlightingControls.Count
                item = highlightingControls(index)

                item.Active.Top -= rowHeight
                item.Active.Tag = index
                item.Rank.Top -= rowHeight
                item.Rank.Text = (index + 1).ToString
                item.Rank.Tag = index
                item.Name.Top -= rowHeight
                item.Name.Tag = index
                item.RulesDescription.Top -= rowHeight
                item.RulesDescription.Selector.Tag = index
                item.Icon.Top -= rowHeight
                item.Icon.Tag = index
                item.Color.Top -= rowHeight
                item.Color.Tag = index
                item.IncludeText.Top -= rowHeight
                item.IncludeText.Tag = index
                item.AddButton.Top -= rowHeight
                item.AddButton.Tag = index
                item.DeleteButton.Top -= rowHeight
                item.DeleteButton.Tag = index
                index += 1
            End While
            ' Reverses the growth done in CreateNewHighlightingRule: form and panel shrink and
            ' both bottom buttons move up one row.
            Height -= rowHeight
            With mainPanel
                .Height -= rowHeight
                With actionButton
                    .Top -= rowHeight
                    With closeButton
                        .Top -= rowHeight
                    End With
                End With
            End With
        End If
        Invalidate(True)
    End Sub

    ''' <summary>
    ''' Inserts a blank row directly below the clicked row. Rows from the bottom up to the insert
    ''' point first move down one slot with Tag and rank text increased by one, then
    ''' CreateNewHighlightingRule fills the freed slot. For example, clicking "+" on row 0 of 3
    ''' moves rows 2 and 1 to slots 3 and 2, and the new row appears at slot 1 with rank "2".
    ''' </summary>
    Private Sub addFilterButton_Click(sender As Object, e As EventArgs)
        Dim index = CInt(DirectCast(sender, Button).Tag) + 1

        For row = highlightingControls.Count - 1 To index Step -1
            With highlightingControls(row)
                .Active.Top += rowHeight
                .Active.Tag = row + 1
                .Rank.Top += rowHeight
                .Rank.Text = (row + 2).ToString
                .Rank.Tag = row + 1
                .Name.Top += rowHeight
                .Name.Tag = row + 1
                .RulesDescription.Top += rowHeight
                .RulesDescription.Selector.Tag = row + 1
                .Icon.Top += rowHeight
                .Icon.Tag = row + 1
                .Color.Top += rowHeight
                .Color.Tag = row + 1
                .IncludeText.Top += rowHeight
                .IncludeText.Tag = row + 1
                .DeleteButton.Top += rowHeight
                .DeleteButton.Tag = row + 1
                .AddButton.Top += rowHeight
                .AddButton.Tag = row + 1
            End With
        Next
        CreateNewHighlightingRule(index)
        ' Focus goes to the new row's name box so the user can type straight away.
        highlightingControls(index).Name.Focus()
        Invalidate(True)
    End Sub

    ''' <summary>
    ''' Creates the rule on first use and copies the row's current active, name, color, icon and
    ''' text values into it. The criteria editor works on the rule's own Query, and the description is refreshed
    ''' only when the user saves in that editor.
    ''' </summary>
    Private Sub EditHighlightingRule(index As Integer)
        With highlightingControls(index)
            ' A rule is created only on first use; for a row that already has one, the per-control
            ' handlers have kept it in step.
            If .HighlightRule Is Nothing Then
                .HighlightRule = New HighlightingRule
                .HighlightRule.Disabled = Not .Active.Checked
                .HighlightRule.Name = .Name.Text
                .HighlightRule.Color = .Color.BackColor
                .HighlightRule.IconFilename = .Icon.Text
                .HighlightRule.IncludeText = .IncludeText.Checked
            End If
            ' The editor is handed the rule's own Query, which is why the description can be read
            ' back from the same object after OK.
            Dim filter As Query = .HighlightRule.Filter
            Using criteriaEditor As New SmartPlaylistEditor(MusicBeeApplication.DefaultWindowLocation)
                criteriaEditor.Load(filter, Localisation.GetTranslation("HM.msg.HiRuEd", "Highlighting Criteria Editor"), Localisation.SaveValue, True, Nothing)
                If criteriaEditor.ShowDialog(Me) = DialogResult.OK Then
                    ' On cancel the description is left alone, but a rule created above stays on
                    ' the row; with no conditions it is dropped at save.
                    .RulesDescription.Text = filter.ToString
                End If
            End Using
        End With
    End Sub

    ''' <summary>
    ''' Builds three lists in row order: every rule with at least one condition, the active ones,
    ''' and the active ones with text colouring. Rows with no rule or no conditions are left out.
    ''' The manager is disposed and then given the new arrays for the chosen level.
    ''' </summary>
    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.OK
        Dim filterCollection As New List(Of HighlightingRule)
        Dim activeFilterCollection As New List(Of HighlightingRule)
        Dim activeFilterCollectionWithText As New List(Of HighlightingRule)
        For i As Integer = 0 To highlightingControls.Count - 1
            Dim item = highlightingControls(i).HighlightRule
            If item IsNot Nothing AndAlso item.Filter.Conditions.Length > 0 Then
                If String.IsNullOrEmpty(item.Name) Then
                    ' An unnamed rule is named after its 1-based row, counting rows that are
                    ' skipped; for example an unnamed rule on the third row becomes "Rule#3".
                    item.Name = "Rule#" & CStr(i + 1)
                End If
                filterCollection.Add(item)
                ' Disabled rules are still saved so they reappear in the editor, but they are left
                ' out of the active arrays.
                If Not item.Disabled Then
                    If item.IncludeText Then
                        activeFilterCollectionWithText.Add(item)
                    End If
                    activeFilterCollection.Add(item)
                End If
            End If
        Next
        HighlightingRulesManager.Dispose()
        If fileLevelRules Then
            HighlightingRulesManager.FileRules = filterCollection.ToArray
            ' Records whether any active file rule also colours text, so that can be checked
            ' without scanning the rules.
            HighlightingRulesManager.AnyTextFileRules = activeFilterCollectionWithText.Count > 0
            HighlightingRulesManager.ActiveFileRules = activeFilterCollection.ToArray
        Else
            ' Album rules have no text-colouring flag to save, so the with-text list is not used
            ' here.
            HighlightingRulesManager.AlbumRules = filterCollection.ToArray
            HighlightingRulesManager.ActiveAlbumRules = activeFilterCollection.ToArray
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Closes with Cancel, leaving the manager's rules as they were before the dialog opened.
    ''' </summary>
    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
