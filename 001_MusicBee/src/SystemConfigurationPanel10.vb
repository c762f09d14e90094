' Settings panel for library sorting and album grouping. The constructor copies the current
' Settings values into the controls, builds eight custom sort rows at runtime and wires the change
' handlers. isLoadCompleted becomes true only at the end of the constructor, so handlers that
' check it ignore changes made while the panel is being filled. UpdateConfiguration compares each
' control with the stored setting and writes back what differs. Sort changes reset comparable
' values, grouping changes reset the library stats counters, and either kind sets the parent
' dialog's IsFilesReloadNeeded flag; the name-mapping dialogs set the same flag when closed with
' OK.
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend NotInheritable Class SystemConfigurationPanel10
    Inherits SettingsPanel

#Region "Private Variables"

    ''' <summary>
    ''' Owning dialog, used as the sink for the IsFilesReloadNeeded flag whenever a change here
    ''' needs library files to be reloaded.
    ''' </summary>
    Dim ReadOnly parentDialog As SystemConfigurationDialog
    ''' <summary>
    ''' Stays false while the constructor assigns initial values, so customSortLabel_CheckedChanged
    ''' does not open a dialog and albumTrackGroupBy_SelectedIndexChanged neither marks the panel
    ''' dirty nor warns.
    ''' </summary>
    Dim isLoadCompleted As Boolean = False

    ''' <summary>
    ''' Starts true when either extra grouping field is already set, so the grouping explanation is
    ''' only shown to users who had not used these fields before, and at most once per panel
    ''' instance.
    ''' </summary>
    Dim groupingWarningDisplayed As Boolean = (Settings.AlbumGroupingOptions.Field1 <> TagCode.None) OrElse (Settings.AlbumGroupingOptions.Field2 <> TagCode.None)

    ''' <summary>
    ''' Size 7 gives indices 0 to 7, one label and one field per custom sort set; the index is also
    ''' stored in each selector's Tag.
    ''' </summary>
    Dim tagSortingCustomLabels(7) As Controls.Label
    Dim tagSortingCustomFields(7) As TextBoxLabel

#End Region

    Sub New(parent As SystemConfigurationDialog)
        Me.parentDialog = parent
        InitializeComponent()
        Localisation.SetTranslatedValues("Sys", Controls)
        ScaleToFont()

        ' Pushes down every control whose top edge is below 100. For example, if DpiScaledPx(2)
        ' gives 3 the offset is 8*3*2-16 = 32, and if it gives 2 the offset is 16. This runs
        ' before the custom sort rows exist, so those rows are not shifted directly. They are
        ' placed from tagSortingInfo, which has already moved.
        If Display.DpiScale > 1 Then
            Dim verticalOffset As Integer = 8 * Display.DpiScaledPx(2) * 2 - 16
            For i = 0 To Me.Controls.Count - 1
                If Me.Controls(i).Top > 100 Then
                    Dim inpControl As Win32Control = CType(Me.Controls(i), Win32Control)
                    inpControl.Top += verticalOffset
                End If
            Next
        End If

        tagGroupingHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        tagSortingHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        tagSortingHeader.Font = Fonts.Bold

        ' Wired after InitializeComponent, but the assignments further down still raise these
        ' events. The group-by handler returns early until loading is complete; the two
        ' CheckedChanged handlers do not check the flag.
        AddHandler tagSortingAlbumTrackEnableCompilations.CheckedChanged, AddressOf albumTrackEnableCompilations_CheckedChanged
        AddHandler albumTrackGroupByFolder.CheckedChanged, AddressOf albumTrackGroupByFolder_CheckedChanged
        AddHandler albumTrackGroupBy1.SelectedIndexChanged, AddressOf albumTrackGroupBy_SelectedIndexChanged
        AddHandler albumTrackGroupBy2.SelectedIndexChanged, AddressOf albumTrackGroupBy_SelectedIndexChanged

        Dim tagSortingCustomLabelLocation As New Point(tagSortingInfo.Left, tagSortingInfo.Bottom + 5)

        ' Row i sits at base Y + i*(DefaultHeight+2), with the label 2 px lower so its text lines
        ' up with the field. For example, if DefaultHeight were 20, row 3 would start 66 px below
        ' the base.
        For i = 0 To tagSortingCustomFields.Length - 1
            Dim tagSortingCustomLabel As New Controls.Label
            tagSortingCustomLabel.Location = New Point(tagSortingCustomLabelLocation.X, tagSortingCustomLabelLocation.Y + 2 + (i * (MusicBee.Controls.TextBox.DefaultHeight + 2)))
            tagSortingCustomLabel.Text = (i + 1) & ":"
            tagSortingCustomLabel.Initialise()
            tagSortingCustomLabels(i) = tagSortingCustomLabel
            Dim tagSortingCustomField As New TextBoxLabel
            tagSortingCustomField.Bounds = New Rectangle(45, tagSortingCustomLabelLocation.Y + (i * (MusicBee.Controls.TextBox.DefaultHeight + 2)), Display.GetFontScaledWidth(370), MusicBee.Controls.TextBox.DefaultHeight)
            tagSortingCustomField.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
            tagSortingCustomField.TextTrimStyle = TextTrimStyle.EndEllipsis
            tagSortingCustomField.EnableSelectorButton(AddressOf tagSortingCustomFields_Click)
            ' Lets tagSortingCustomFields_Click tell which CustomSortSet entry the clicked button
            ' belongs to.
            tagSortingCustomField.Selector.Tag = i
            tagSortingCustomField.Text = DefinedSorting.ToString(DefinedSorting.CustomSortSet(i), False)
            tagSortingCustomField.Initialise()
            tagSortingCustomFields(i) = tagSortingCustomField
        Next
        ' Rows are added only after the loop, and FitToPrompts further down resizes them once
        ' their texts are set.
        Me.Controls.AddRange(tagSortingCustomFields)
        Me.Controls.AddRange(tagSortingCustomLabels)

        tagsIgnoreNamePrefixes.Checked = Settings.GuiSettings.Sort.IgnoreNamePrefixes
        tagsIgnoreNamePrefixValues.Left = tagsIgnoreNamePrefixes.Right + Display.DpiScaledPx(3)
        tagsIgnoreArtistPrefixesLabel.Left = tagsIgnoreNamePrefixValues.Right + Display.DpiScaledPx(9)
        tagsIgnoreArtistPrefixesLabel.Colors = Settings.CurrentTheme.Colors.InputPanel
        tagsIgnoreNamePrefixValues.Text = ""
        tagsIgnoreNamePrefixes.ToolTipText = Localisation.GetTranslation("Sys.help.itlopwsbAA", "ignore the list of prefixes when sorting by Artist, Album or Track Title - enter as a comma separated list (A, The, etc)")

        ' Stored prefixes carry a trailing space, added in UpdateConfiguration, which is trimmed
        ' here for display; for example "A " and "The " become "A, The".
        For Each ignore As String In Settings.GuiSettings.Sort.IgnoreNamePrefixList
            If tagsIgnoreNamePrefixValues.Text.Length = 0 Then
                tagsIgnoreNamePrefixValues.Text &= ignore.Trim
            Else
                tagsIgnoreNamePrefixValues.Text &= ", " & ignore.Trim
            End If
        Next

        AddHandler customSortLabel.CheckedChanged, AddressOf customSortLabel_CheckedChanged
        customSortLabel.Colors.Default = Settings.CurrentTheme.Colors.InputPanel.Default

        customArtistSortingButton.Font = Fonts.Small
        customAlbumSortingButton.Font = Fonts.Small
        tagSortingInfo.Text = Localisation.GetTranslation("PLE.ctl.F85A3D66", "defined sorting - allows you to specify how the displayed tracks in the main panel are sorted when selected from the 'Sort By' context menu")
        Form.FitToPrompts(tagSortingCustomLabels, tagSortingCustomFields)

        ' The checkbox is the inverse of DisableSortAsTags. Setting it raises
        ' customSortLabel_CheckedChanged, which enables the two buttons but opens no dialog
        ' because loading is not yet complete.
        customSortLabel.Checked = Not Settings.GuiSettings.Sort.DisableSortAsTags

        tagGroupingHeader.Font = Fonts.Bold
        albumTrackGroupByFolder.Checked = Settings.AlbumGroupingOptions.GroupByFolder
        albumTrackGroupByFields.Checked = Not Settings.AlbumGroupingOptions.GroupByFolder
        albumTrackGroupBy0.AddItems("", Fields.GetDisplayTitle(TagCode.AlbumArtist))
        ' Index 0 is the blank entry and means the album artist is excluded from grouping; index 1
        ' includes it.
        albumTrackGroupBy0.SelectedIndex = If(Settings.AlbumGroupingOptions.ExcludeArtist, 0, 1)
        tagSortingAlbumTrackGroupByAlbum.Text = Localisation.GetTranslation("PLE.ctl.A8AAAD2E", "Album Name")
        ' Album-derived fields are kept out of both extra grouping lists.
        Dim excludeFields As TagCode() = {TagCode.AlbumDuration, TagCode.AlbumComplete, TagCode.AlbumPlayed, TagCode.Album, TagCode.AlbumAndYear, TagCode.AlbumTrackCount}
        FieldHelper.PopulateFieldBox(albumTrackGroupBy1, Settings.AlbumGroupingOptions.Field1, False, Nothing, excludeFields)
        FieldHelper.PopulateFieldBox(albumTrackGroupBy2, Settings.AlbumGroupingOptions.Field2, False, Nothing, excludeFields)
        tagSortingAlbumTrackEnableCompilations.Text = Localisation.GetTranslation("PLE.ctl.184E8E06", "detect iTunes compilations and treat as Album Artist:")
        tagSortingAlbumTrackEnableCompilations.Checked = Settings.AlbumGroupingOptions.GroupByCompilation
        albumTrackCompilationName.Text = Settings.AlbumGroupingOptions.CompilationValue

        AddHandler customArtistSortingButton.Click, AddressOf customArtistSortingButton_Click
        AddHandler customAlbumSortingButton.Click, AddressOf customAlbumSortingButton_Click

        isLoadCompleted = True
    End Sub

    Public Overrides Sub UpdateConfiguration()
        ' generateFileTags tracks album grouping changes and resetComparableValues tracks sort
        ' changes; each leads to its own reset and both request a files reload.
        Dim generateFileTags As Boolean = False
        Dim resetComparableValues As Boolean = False

        'apply changes
        If customSortLabel.Checked = Settings.GuiSettings.Sort.DisableSortAsTags Then
            ' The condition is an equality test because of the inversion: equal values mean the
            ' checkbox and the stored setting disagree.
            resetComparableValues = True
            Settings.GuiSettings.Sort.DisableSortAsTags = Not customSortLabel.Checked
        End If

        If tagsIgnoreNamePrefixes.Checked <> Settings.GuiSettings.Sort.IgnoreNamePrefixes Then
            resetComparableValues = True
            Settings.GuiSettings.Sort.IgnoreNamePrefixes = tagsIgnoreNamePrefixes.Checked
        End If

        ' Snapshot taken before the stored list is replaced, so new entries can be detected.
        Dim previousIgnoreNamePrefixValues() As String = Settings.GuiSettings.Sort.IgnoreNamePrefixList.ToArray
        Dim updatedIgnoreNamePrefixList As New List(Of String)
        ' Empty pieces are dropped and a trailing space is appended, so "The, A ,," is stored as
        ' "The " and "A ". A new prefix forces a reset only while prefix ignoring is enabled.
        For Each ignore As String In tagsIgnoreNamePrefixValues.Text.Split(","c)
            ignore = ignore.Trim
            If ignore.Length > 0 Then
                updatedIgnoreNamePrefixList.Add(ignore & " ")

                If tagsIgnoreNamePrefixes.Checked AndAlso Not StringHelper.IsInList(previousIgnoreNamePrefixValues, ignore & " ", Integer.MaxValue) Then
                    resetComparableValues = True
                End If
            End If
        Next

        ' The per-entry check above cannot see removed prefixes, so a change in count catches
        ' deletions.
        If tagsIgnoreNamePrefixes.Checked AndAlso updatedIgnoreNamePrefixList.Count <> Settings.GuiSettings.Sort.IgnoreNamePrefixList.Count Then
            resetComparableValues = True
        End If

        ' The list is saved even when prefix ignoring is off, so the values are kept for later.
        Settings.GuiSettings.Sort.IgnoreNamePrefixList = updatedIgnoreNamePrefixList

        If resetComparableValues Then
            MediaFile.ResetComparableValues()
            parentDialog.IsFilesReloadNeeded = True
        End If

        ' Switching between folder and field grouping always regenerates. The checks below test
        ' GroupByFolder after it has been updated, so a field change made while grouping by folder
        ' is stored but triggers nothing.
        If albumTrackGroupByFolder.Checked <> Settings.AlbumGroupingOptions.GroupByFolder Then
            generateFileTags = True
            Settings.AlbumGroupingOptions.GroupByFolder = albumTrackGroupByFolder.Checked
        End If
        Dim excludeArtist As Boolean = (albumTrackGroupBy0.SelectedIndex = 0)
        If excludeArtist <> Settings.AlbumGroupingOptions.ExcludeArtist Then
            If Not Settings.AlbumGroupingOptions.GroupByFolder Then generateFileTags = True
            Settings.AlbumGroupingOptions.ExcludeArtist = excludeArtist
        End If
        ' Casts the selected item to Field, so each grouping box must have a selection at this
        ' point.
        Dim field1 As TagCode = CType(albumTrackGroupBy1.SelectedItem, Field).Code
        If Settings.AlbumGroupingOptions.Field1 <> field1 Then
            If Not Settings.AlbumGroupingOptions.GroupByFolder Then generateFileTags = True
            Settings.AlbumGroupingOptions.Field1 = field1
        End If
        Dim field2 As TagCode = CType(albumTrackGroupBy2.SelectedItem, Field).Code
        If Settings.AlbumGroupingOptions.Field2 <> field2 Then
            If Not Settings.AlbumGroupingOptions.GroupByFolder Then generateFileTags = True
            Settings.AlbumGroupingOptions.Field2 = field2
        End If
        If Settings.AlbumGroupingOptions.GroupByCompilation <> tagSortingAlbumTrackEnableCompilations.Checked Then
            If Not Settings.AlbumGroupingOptions.GroupByFolder Then generateFileTags = True
            Settings.AlbumGroupingOptions.GroupByCompilation = tagSortingAlbumTrackEnableCompilations.Checked
        End If
        If Settings.AlbumGroupingOptions.CompilationValue <> albumTrackCompilationName.Text Then
            If Not Settings.AlbumGroupingOptions.GroupByFolder Then generateFileTags = True
            Settings.AlbumGroupingOptions.CompilationValue = albumTrackCompilationName.Text
        End If
        If generateFileTags Then
            Media.Library.Stats.ResetCounters()
            parentDialog.IsFilesReloadNeeded = True
        End If
    End Sub

    ''' <summary>
    ''' Once loading is done, ticking the box immediately opens the artist mapping dialog, in
    ''' addition to enabling both mapping buttons.
    ''' </summary>
    Private Sub customSortLabel_CheckedChanged(sender As Object, e As EventArgs)
        customArtistSortingButton.Enabled = customSortLabel.Checked
        customAlbumSortingButton.Enabled = customSortLabel.Checked

        If isLoadCompleted AndAlso customSortLabel.Checked Then customArtistSortingButton_Click(Me, e)
    End Sub

    Private Sub customArtistSortingButton_Click(sender As Object, e As EventArgs)
        Dim parentLocation As Point = ParentForm.Location
        ' Opens the dialog 30 px right of and below the settings form's top-left corner; OK marks
        ' a files reload, while Cancel changes nothing here.
        Using mappingDialog As New NameSortMappingDialog(New Point(parentLocation.X + 30, parentLocation.Y + 30), TagCode.Artist, Nothing, Nothing)
            If mappingDialog.ShowDialog(Me) = DialogResult.OK Then parentDialog.IsFilesReloadNeeded = True
        End Using
    End Sub

    Private Sub customAlbumSortingButton_Click(sender As Object, e As EventArgs)
        Dim parentLocation As Point = ParentForm.Location
        Using mappingDialog As New NameSortMappingDialog(New Point(parentLocation.X + 30, parentLocation.Y + 30), TagCode.Album, Nothing, Nothing)
            If mappingDialog.ShowDialog(Me) = DialogResult.OK Then parentDialog.IsFilesReloadNeeded = True
        End Using
    End Sub

    ''' <summary>
    ''' The sender is the row's selector button. Its Tag gives the sort set index, and on OK the row
    ''' text is reread from DefinedSorting.CustomSortSet for that index. Neither IsDirty nor the
    ''' reload flag is set here.
    ''' </summary>
    Private Sub tagSortingCustomFields_Click(sender As Object, e As EventArgs)
        Dim selector As SelectorButton = DirectCast(sender, SelectorButton)
        Dim index As Integer = DirectCast(selector.Tag, Integer)
        ' Places the dialog 250 px left of and 50 px above the mouse pointer.
        Using orderingDialog As New SortOrderingDialog(New Point(Control.MousePosition.X - 250, Control.MousePosition.Y - 50))
            orderingDialog.Load(index)
            If orderingDialog.ShowDialog(Me) = DialogResult.OK Then
                selector.Parent.Text = DefinedSorting.ToString(DefinedSorting.CustomSortSet(index), False)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The grouping fields and compilation option apply only to field grouping; the compilation
    ''' name also needs compilations enabled, which matches the rule in
    ''' albumTrackEnableCompilations_CheckedChanged.
    ''' </summary>
    Private Sub albumTrackGroupByFolder_CheckedChanged(sender As Object, e As EventArgs)
        IsDirty = True
        Dim fieldsEnabled As Boolean = Not albumTrackGroupByFolder.Checked
        albumTrackGroupBy0.Enabled = fieldsEnabled
        albumTrackGroupBy1.Enabled = fieldsEnabled
        albumTrackGroupBy2.Enabled = fieldsEnabled
        tagSortingAlbumTrackEnableCompilations.Enabled = fieldsEnabled
        albumTrackCompilationName.Enabled = fieldsEnabled AndAlso tagSortingAlbumTrackEnableCompilations.Checked
    End Sub

    Private Sub albumTrackEnableCompilations_CheckedChanged(sender As Object, e As EventArgs)
        IsDirty = True
        albumTrackCompilationName.Enabled = tagSortingAlbumTrackEnableCompilations.Checked AndAlso Not albumTrackGroupByFolder.Checked
    End Sub

    ''' <summary>
    ''' Choosing anything other than the first entry in either extra field shows the explanation,
    ''' but only once, because groupingWarningDisplayed is set before the message is shown.
    ''' </summary>
    Private Sub albumTrackGroupBy_SelectedIndexChanged(sender As Object, e As EventArgs)
        If Not isLoadCompleted Then Return
        IsDirty = True
        If albumTrackGroupBy1.SelectedIndex > 0 OrElse albumTrackGroupBy2.SelectedIndex > 0 Then
            If Not groupingWarningDisplayed Then
                groupingWarningDisplayed = True
                ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.groupwarn", "This option refines how tracks are grouped together to form an album - normally ""Album Artist"" and ""Album"" name suffice, but you might for example use custom tags to split box set albums."))
            End If
        End If
    End Sub
End Class
