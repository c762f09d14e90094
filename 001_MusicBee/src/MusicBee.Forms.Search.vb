''' <summary>
''' Applies the sorting and album-grouping options shown in a settings panel to the shared settings,
''' and keeps the panel's controls consistent while they are edited. Execute compares each control
''' with the stored setting, writes the new value, and tracks two outcomes. resetPools is set when
''' sort-as tags or artist-prefix handling change, and regroup is set when the grouping rules
''' change. Only after all settings are saved does it reset the artist and album pools or set
''' AppState.AggregateFunctions.htb, and either outcome sets alyp on the owning form. The event
''' handlers enable dependent controls from the checkboxes and open modal dialogs for sort-as fields
''' and sort sets.
''' </summary>
Friend NotInheritable Class GroupingOptionsPanel

    Private ReadOnly _owner As TagEditorForm
    Private ReadOnly _newForm As Boolean
    Private _shownGroupWarning As Boolean
    Private ReadOnly _sortLabels() As TextLabel
    Private ReadOnly _sortButtons() As AttachedButton
    Private Shared ReadOnly _groupableTags() As MusicBee.Media.TagCode = {MusicBee.Media.TagCode.Artist, MusicBee.Media.TagCode.AlbumArtist, MusicBee.Media.TagCode.Album, MusicBee.Media.TagCode.Composer}

    Public Overrides Sub Execute()
        Dim regroup As Boolean = False
        Dim resetPools As Boolean = False
        ' The checkbox means "use sort-as tags" while the setting stores the opposite, so equal
        ' values here signal a change.
        If Me._chkUseSortAsTags.Checked = Settings.SortMappingSettings.DisableSortAsTags Then
            resetPools = True
            Settings.SortMappingSettings.DisableSortAsTags = Not Me._chkUseSortAsTags.Checked
        End If
        If Me._chkIgnorePrefixes.Checked <> Settings.SortMappingSettings.IgnoreArtistPrefixes Then
            resetPools = True
            Settings.SortMappingSettings.IgnoreArtistPrefixes = Me._chkIgnorePrefixes.Checked
        End If
        ' Captured before the list is replaced, so new prefixes can be detected against the old
        ' ones.
        Dim existingPrefixes As String() = Settings.SortMappingSettings.GetIgnoreArtistPrefixList().ToArray()
        Dim prefixes As List(Of String) = New List(Of String)
        For Each prefix As String In Me._txtIgnorePrefixes.Text.Split(New Char() {","c})
            prefix = prefix.Trim()
            If prefix.Length > 0 Then
                ' Each prefix is stored with a trailing space, so the text " The , A,," gives "The
                ' " and "A "; blank entries from doubled or trailing commas are dropped.
                prefixes.Add(prefix & " ")
                ' Prefix changes matter only while prefix ignoring is on; otherwise the list is
                ' still saved but no reset is requested.
                If Settings.SortMappingSettings.IgnoreArtistPrefixes AndAlso Not TextUtilities.ContainsWithin(existingPrefixes, prefix & " ", Integer.MaxValue) Then
                    resetPools = True
                End If
            End If
        Next
        ' Catches removals, which the loop cannot see: an old list of "The " and "A " with a new
        ' list of only "The " gives counts 1 and 2, so pools are reset.
        If Settings.SortMappingSettings.IgnoreArtistPrefixes AndAlso prefixes.Count <> Settings.SortMappingSettings.GetIgnoreArtistPrefixList().Count Then
            resetPools = True
        End If
        Settings.SortMappingSettings.SetIgnoreArtistPrefixList(prefixes)
        Dim fields As List(Of MusicBee.Media.TagCode) = New List(Of MusicBee.Media.TagCode)
        For index As Integer = 0 To Me._lstPrefixFields.sld() - 1
            If Me._lstPrefixFields.sli(index) Then
                Dim field As MusicBee.Media.TagCode = DirectCast(Me._lstPrefixFields(index), ColumnDefinition).Code
                ' Tags in _groupableTags are never saved as prefix fields; ItemCheck keeps them
                ' checked in the list regardless.
                If Array.IndexOf(_groupableTags, field) = -1 Then
                    If Settings.SortMappingSettings.IgnoreArtistPrefixes AndAlso Not Settings.SortMappingSettings.GetIgnorePrefixFields().Contains(field) Then
                        regroup = True
                    End If
                    fields.Add(field)
                End If
            End If
        Next
        ' Same count comparison as for prefixes, so unchecking a field also triggers a regroup.
        If Settings.SortMappingSettings.IgnoreArtistPrefixes AndAlso fields.Count <> Settings.SortMappingSettings.GetIgnorePrefixFields().Count Then
            regroup = True
        End If
        Settings.SortMappingSettings.SetIgnorePrefixFields(fields)
        ' The pools are reset at most once, after both prefix settings have been saved.
        If resetPools Then
            MediaFile.ResetArtistAndAlbumPools()
            Me._owner.alyp = True
        End If
        If Me._chkDefaultGrouping.aoju <> AlbumGroupingSettings.aima Then
            regroup = True
            AlbumGroupingSettings.aima = Me._chkDefaultGrouping.aoju
        End If
        Dim excludeArtist As Boolean = (Me._cboArtistGrouping.aoie = 0)
        If excludeArtist <> AlbumGroupingSettings.ExcludeArtistFromAlbumGrouping Then
            ' Artist exclusion, the two grouping fields and the grouping tag are saved either way,
            ' but they trigger a regroup only while aima is False.
            If Not AlbumGroupingSettings.aima Then regroup = True
            AlbumGroupingSettings.ExcludeArtistFromAlbumGrouping = excludeArtist
        End If
        Dim groupField1 As MusicBee.Media.TagCode = DirectCast(Me._cboGroupingField1.aoif, ColumnDefinition).Code
        If AlbumGroupingSettings.aimb <> groupField1 Then
            If Not AlbumGroupingSettings.aima Then regroup = True
            AlbumGroupingSettings.aimb = groupField1
        End If
        Dim groupField2 As MusicBee.Media.TagCode = DirectCast(Me._cboGroupingField2.aoif, ColumnDefinition).Code
        If AlbumGroupingSettings.aimc <> groupField2 Then
            If Not AlbumGroupingSettings.aima Then regroup = True
            AlbumGroupingSettings.aimc = groupField2
        End If
        If AlbumGroupingSettings.aimd <> Me._chkGroupingTag.Checked Then
            If Not AlbumGroupingSettings.aima Then regroup = True
            AlbumGroupingSettings.aimd = Me._chkGroupingTag.Checked
        End If
        If AlbumGroupingSettings.aime <> Me._txtGroupingTag.Text Then
            If Not AlbumGroupingSettings.aima Then regroup = True
            AlbumGroupingSettings.aime = Me._txtGroupingTag.Text
        End If
        If regroup Then
            AppState.AggregateFunctions.htb = True
            Me._owner.alyp = True
        End If
    End Sub

    Private Sub ItemCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs)
        ' Any attempt to uncheck a groupable tag is overridden by forcing NewValue back to
        ' Checked, which matches Execute leaving those tags out.
        If Array.IndexOf(_groupableTags, DirectCast(Me._lstPrefixFields(e.Index), ColumnDefinition).Code) <> -1 Then e.NewValue = CheckState.Checked
    End Sub

    Private Sub _chkUseSortAsTags_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me._btnSortAsFields.EnabledFlag = Me._chkUseSortAsTags.Checked
        ' On a new form, turning sort-as tags on opens the field dialog straight away.
        If _newForm AndAlso Me._chkUseSortAsTags.Checked Then Me._btnSortAsFields_Click(Me, e)
    End Sub

    Private Sub _btnSortAsFields_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The dialog opens 30 pixels right of and below the owner's top-left corner.
        Dim sortAsForm As SortAsForm = New SortAsForm(New Point(Me._owner.Left + 30, Me._owner.Top + 30), Nothing, Nothing)
        Try
            ' Only an OK result marks the owner with alyp; the Finally block disposes the dialog
            ' on every path.
            If sortAsForm.ShowModal(Me) = DialogOutcome.OK Then Me._owner.alyp = True
        Finally
            DirectCast(sortAsForm, IDisposable).Dispose()
        End Try
    End Sub

    Private Sub _btnSortSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim button As HoverButton = CType(sender, HoverButton)
        ' Each sort-set button carries its set index in Tag, which selects both the set shown and
        ' the SortTable entry described afterwards.
        Dim i As Integer = DirectCast(button.Tag, Integer)
        ' Opens 250 pixels left of and 50 above the mouse pointer.
        Dim instance As SortSettingsForm = New SortSettingsForm(New Point(Control.MousePosition.X - 250, Control.MousePosition.Y - 50))
        Try
            instance.ShowSortSet(i)
            ' On OK the caption of the button's parent is rewritten with the new description of
            ' that sort set.
            If instance.ShowModal(Me) = DialogOutcome.OK Then button.Parent.Text = SortCriteria.DescribeSortCriteria(DirectCast(SortCriteria.SortTable(i), IList(Of SortColumn)), False)
        Finally
            DirectCast(instance, IDisposable).Dispose()
        End Try
    End Sub

    Private Sub _chkDefaultGrouping_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Custom grouping controls are usable only while default grouping is off, and the tag text
        ' box also needs the grouping-tag checkbox.
        Dim isEnabled As Boolean = (Not Me._chkDefaultGrouping.aoju)
        Me._cboArtistGrouping.EnabledFlag = isEnabled
        Me._cboGroupingField1.EnabledFlag = isEnabled
        Me._cboGroupingField2.EnabledFlag = isEnabled
        Me._chkGroupingTag.EnabledFlag = isEnabled
        Me._txtGroupingTag.EnabledFlag = isEnabled AndAlso Me._chkGroupingTag.Checked
    End Sub

    Private Sub _chkGroupingTag_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Applies the same rule as _chkDefaultGrouping_CheckedChanged when the grouping-tag
        ' checkbox changes.
        Me._txtGroupingTag.EnabledFlag = Me._chkGroupingTag.Checked AndAlso Not Me._chkDefaultGrouping.aoju
    End Sub

    Private Sub _cboGroupingField_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The explanation appears at most once per panel instance, and only on a new form when
        ' either grouping combo's aoie is above 0.
        If _newForm AndAlso (Me._cboGroupingField1.aoie > 0 OrElse Me._cboGroupingField2.aoie > 0) Then
            If Not Me._shownGroupWarning Then
                Me._shownGroupWarning = True
                MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.groupwarn", "This option refines how tracks are grouped together to form an album - normally ""Album Artist"" and ""Album"" name suffice, but you might for example use custom tags to split box set albums."))
            End If
        End If
    End Sub

End Class
