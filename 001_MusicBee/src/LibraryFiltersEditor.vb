' Edits the library filters as a scrolling list of rows, each pairing a name box, a read-only
' rules summary with a button that opens the smart playlist editor, and a delete button. The
' constructor loads one row per stored filter from LibraryFilterManager, then adds a blank row.
' Rows are kept in filterControls, and a row's list position sets both its vertical offset and the
' index held in its Selector and DeleteButton tags, so every insert or removal must re-index. Save
' writes back only named rows that have rules, and renames matching smart playlist sources.
Imports MusicBee.Media

Friend NotInheritable Class LibraryFiltersEditor
    Inherits Controls.Form

    ''' <summary>
    ''' Vertical pitch of one filter row: a text box height plus one pixel of gap. Row i sits at i *
    ''' rowHeight in the filters panel's scrolled content.
    ''' </summary>
    Private ReadOnly rowHeight As Integer = MusicBee.Controls.TextBox.DefaultHeight + 1
    ''' <summary>
    ''' Number of rows visible before the filters panel scrolls. It is also the count up to which
    ''' the Add New button follows the last row.
    ''' </summary>
    Private Const maxRows As Integer = 5
    Private ReadOnly mainPanel As New Controls.Panel
    Private ReadOnly filtersPanel As New Controls.Panel
    Private ReadOnly musicLibraryFiltersInfo As New Controls.Label
    Private ReadOnly nameLabel As New Controls.Label
    Private ReadOnly descriptionLabel As New Controls.Label
    Private ReadOnly addNewFilterButton As New Controls.Button
    Private ReadOnly actionButton As New Controls.Button
    Private ReadOnly closeButton As New Controls.Button
    ''' <summary>
    ''' One entry per row, in display order; the index into this list is what each row's tags carry.
    ''' </summary>
    Private ReadOnly filterControls As New List(Of FilterControlsRow)

    ''' <summary>
    ''' Controls of one row plus its filter. Filter stays Nothing until the row is first opened in
    ''' the editor.
    ''' </summary>
    Private Class FilterControlsRow
        Public Filter As SmartPlaylist
        Public Name As Controls.TextBox
        Public RulesDescription As Controls.TextBoxLabel
        Public DeleteButton As Controls.Button

        Public Sub New(ByVal nameTextBox As Controls.TextBox, ByVal rulesDescriptionLabel As Controls.TextBoxLabel, ByVal deleteRowButton As Controls.Button)
            Me.Name = nameTextBox
            Me.RulesDescription = rulesDescriptionLabel
            Me.DeleteButton = deleteRowButton
        End Sub
    End Class

    Public Sub New(ByVal location As Point)
        SuspendLayout()
        MyBase.Text = Localisation.GetTranslation("LFM.msg.LiFiMa", "Library Filter Manager")
        mainPanel.SuspendLayout()
        mainPanel.Size = New Size(608, 247)
        mainPanel.ShowBorders = True
        filtersPanel.SuspendLayout()
        filtersPanel.ScrollBars = ScrollBars.Vertical
        musicLibraryFiltersInfo.AutoSize = False
        musicLibraryFiltersInfo.Bounds = New Rectangle(12, 20, 574, 28)
        musicLibraryFiltersInfo.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        musicLibraryFiltersInfo.TextTrimStyle = TextTrimStyle.WordBreak
        musicLibraryFiltersInfo.Text = Localisation.GetTranslation("LFM.msg.EoomfAfcba", "Enter one or more filters. A filter can be applied by right-clicking on the Music Library navigation node in the main window and selecting a filter.")
        nameLabel.Location = New Point(15, 60)
        nameLabel.Text = Localisation.GetTranslation("LFM.msg.fina", "filter name:")
        descriptionLabel.Location = New Point(161, 60)
        descriptionLabel.Text = Localisation.GetTranslation("LFM.msg.firu", "filter rules:")
        addNewFilterButton.Font = Fonts.Small
        addNewFilterButton.Text = Localisation.GetTranslation("LFM.btn.AdNe", "Add New")
        addNewFilterButton.Size = New Size((TextRenderer.MeasureText(addNewFilterButton.Text, Fonts.Small)).Width + 12, 19)
        actionButton.Bounds = New Rectangle(435, 216, 70, 21)
        actionButton.Text = Localisation.SaveValue
        closeButton.DialogResult = Windows.Forms.DialogResult.Cancel
        closeButton.Bounds = New Rectangle(515, 216, 70, 21)
        closeButton.Text = Localisation.CancelValue
        Me.AcceptButton = actionButton
        Me.CancelButton = closeButton
        mainPanel.Controls.AddRange(New Control() {addNewFilterButton, _
            descriptionLabel, nameLabel, musicLibraryFiltersInfo, closeButton, actionButton})
        ' Scales the fixed layout before any rows exist. Rows take their widths from
        ' GetFontScaledWidth instead.
        mainPanel.ScaleToFont()
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Me.Controls.Add(mainPanel)
        ' Each stored filter gets a row filled from it. A trailing empty row is then appended so a
        ' new filter can be typed straight away.
        For Each filter As SmartPlaylist In LibraryFilterManager.GetFilters()
            CreateNewFilter()
            Dim row As FilterControlsRow = filterControls(filterControls.Count - 1)
            row.Name.Text = filter.Name
            row.Filter = filter
            SetRulesDescription(row)
        Next
        CreateNewFilter()
        ' Numbers the delete buttons 0 to n-1; Selector tags were already set as each row was
        ' created.
        ResetFilterIndices()
        ' The panel starts two pixels under the column captions, the same offset CreateNewFilter
        ' uses when placing Add New, and is tall enough for exactly maxRows rows.
        filtersPanel.Bounds = New Rectangle(0, nameLabel.Bottom + 2, mainPanel.Width - 3, maxRows * rowHeight)
        mainPanel.Controls.Add(filtersPanel)
        filtersPanel.Initialise()
        RefitFiltersPanelScrollBar()
        filtersPanel.ResumeLayout(False)
        mainPanel.ResumeLayout(False)
        SetBoundedLocation(Me, location, True)
        ResumeLayout(False)
        ' Cancel is the default, so closing the window without Save reports Cancel.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        AddHandler addNewFilterButton.Click, AddressOf Me.addNewFilterButton_Click
        AddHandler actionButton.Click, AddressOf Me.actionButton_Click
        AddHandler closeButton.Click, AddressOf Me.closeButton_Click
    End Sub

    ''' <summary>
    ''' Builds the summary from the query text followed by the view in brackets. A custom view name
    ''' wins; otherwise the Artwork, Album and Tracks or Track Details layout is named, and any
    ''' other layout adds nothing. Example: query text Q with the Artwork layout becomes "Q
    ''' [Artwork]". row.Filter must already be set.
    ''' </summary>
    Private Sub SetRulesDescription(ByVal row As FilterControlsRow)
        Dim filter As SmartPlaylist = row.Filter
        row.RulesDescription.Text = filter.Query.ToString
        If Not String.IsNullOrEmpty(filter.View.CustomViewName) Then
            row.RulesDescription.Text &= "  [" & filter.View.CustomViewName & "]"
        Else
            Select Case filter.View.Layout
                Case ContentLayout.Artwork
                    row.RulesDescription.Text &= "  [" & Localisation.GetTranslation("Main.menu.Artwork", "Artwork") & "]"
                Case ContentLayout.AlbumAndTracks
                    row.RulesDescription.Text &= "  [" & Localisation.GetTranslation("Main.menu.AlanTr", "Album and Tracks") & "]"
                Case ContentLayout.TrackDetail
                    row.RulesDescription.Text &= "  [" & Localisation.GetTranslation("Main.menu.TrDe", "Track Details") & "]"
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Appends one row at the bottom. Its Y is rowHeight * count minus the current scroll, so with
    ''' 3 rows and scroll 0 it lands at 3 * rowHeight. The row's index is the count before the add,
    ''' which is stored in the Selector tag, and tab indices step by 4 per row.
    ''' </summary>
    Private Sub CreateNewFilter()
        Dim rowLocation As New Point(nameLabel.Left, rowHeight * filterControls.Count - filtersPanel.VerticalScrollPosition)
        Dim index As Integer = filterControls.Count * 4
        Dim nameBox As New Controls.TextBox
        nameBox.Bounds = New Rectangle(rowLocation.X, rowLocation.Y, Display.GetFontScaledWidth(140), MusicBee.Controls.TextBox.DefaultHeight)
        nameBox.EditMask = MusicBee.Controls.StandardEditMask.FileName
        nameBox.TabIndex = index + 1
        nameBox.Initialise()
        Dim rulesDescription As New Controls.TextBoxLabel
        rulesDescription.Bounds = New Rectangle(descriptionLabel.Left, rowLocation.Y, Display.GetFontScaledWidth(406), MusicBee.Controls.TextBox.DefaultHeight)
        rulesDescription.EnableSelectorButton(New EventHandler(AddressOf filterEditorButton_Click))
        rulesDescription.Selector.Tag = filterControls.Count
        rulesDescription.Initialise()
        Dim deleteButton As New Controls.Button
        deleteButton.Bounds = New Rectangle(rulesDescription.Right + 5, rowLocation.Y, 15, MusicBee.Controls.TextBox.DefaultHeight)
        deleteButton.Font = Fonts.Small
        deleteButton.Text = "-"
        AddHandler deleteButton.Click, AddressOf Me.deleteFilterButton_Click
        filtersPanel.Controls.AddRange(New Control() {nameBox, rulesDescription, deleteButton})
        deleteButton.Initialise()
        filterControls.Add(New FilterControlsRow(nameBox, rulesDescription, deleteButton))
        ' Once the new count is between 1 and maxRows, Add New moves to just under the new row,
        ' measured from the panel top (nameLabel.Bottom + 2). Past maxRows it stays under the
        ' fifth row and the panel scrolls instead.
        If filterControls.Count <= maxRows Then
            addNewFilterButton.Location = New Point(rowLocation.X, nameLabel.Bottom + 2 + rowLocation.Y + MusicBee.Controls.TextBox.DefaultHeight + 6)
            ' Only the first two rows grow the form, the main panel and the Save/Cancel buttons,
            ' by one rowHeight each. Deleting shrinks them by the same steps.
            If filterControls.Count <= 2 Then
                Height += rowHeight
                mainPanel.Height += rowHeight
                actionButton.Top += rowHeight
                closeButton.Top += rowHeight
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rewrites each delete button's tag to its current list position. This must run after any add
    ''' or removal, since the delete handler removes by that tag.
    ''' </summary>
    Private Sub ResetFilterIndices()
        For index As Integer = 0 To filterControls.Count - 1
            filterControls(index).DeleteButton.Tag = index
        Next
    End Sub

    Private Sub RefitFiltersPanelScrollBar()
        ' Scroll range is one rowHeight per row.
        filtersPanel.AutoScrollHeight = filterControls.Count * rowHeight
    End Sub

    ''' <summary>
    ''' With no rows, adds one and opens its editor at once. If the last row has no rules yet, that
    ''' row is reused and its editor opens instead of adding another blank row. Otherwise a new
    ''' blank row is added, the panel scrolls toward the bottom and the new name box takes focus.
    ''' </summary>
    Private Sub addNewFilterButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If filterControls.Count = 0 Then
            CreateNewFilter()
            ResetFilterIndices()
            RefitFiltersPanelScrollBar()
            Invalidate(True)
            EditFilter(0)
        Else
            If filterControls(filterControls.Count - 1).RulesDescription.Text.Length = 0 Then
                EditFilter(filterControls.Count - 1)
                filtersPanel.VerticalScrollPosition = filterControls.Count * rowHeight
            Else
                CreateNewFilter()
                ResetFilterIndices()
                RefitFiltersPanelScrollBar()
                filtersPanel.VerticalScrollPosition = filterControls.Count * rowHeight
                Invalidate(True)
                filterControls(filterControls.Count - 1).Name.Focus()
            End If
        End If
    End Sub

    Private Sub filterEditorButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The selector tag holds the row's list index, set at creation and refreshed on deletion.
        EditFilter(DirectCast(DirectCast(sender, Controls.SelectorButton).Tag, Integer))
    End Sub

    ''' <summary>
    ''' Removes the row whose index is in the button's tag and disposes its three controls. Every
    ''' later row then moves up one rowHeight and gets its new index.
    ''' </summary>
    Private Sub deleteFilterButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        filtersPanel.SuspendLayout()
        Dim index As Integer = DirectCast(sender, Controls.Button).Tag
        Dim removedRow As FilterControlsRow = filterControls(index)
        filterControls.RemoveAt(index)
        removedRow.Name.Dispose()
        removedRow.RulesDescription.Dispose()
        removedRow.DeleteButton.Dispose()
        While index < filterControls.Count
            Dim row As FilterControlsRow = filterControls(index)
            row.Name.Top -= rowHeight
            row.RulesDescription.Top -= rowHeight
            row.RulesDescription.Selector.Tag = index
            row.DeleteButton.Top -= rowHeight
            index += 1
        End While
        ResetFilterIndices()
        ' Mirrors CreateNewFilter: Add New rises only while fewer than maxRows rows remain, and
        ' the form shrinks when the count drops to 1 or 0. Example: going from 6 to 5 rows leaves
        ' Add New in place, since it did not move when the sixth row was added.
        If filterControls.Count < maxRows Then
            addNewFilterButton.Top -= rowHeight
            If filterControls.Count < 2 Then
                Height -= rowHeight
                mainPanel.Height -= rowHeight
                actionButton.Top -= rowHeight
                closeButton.Top -= rowHeight
            End If
        End If
        If filterControls.Count <= maxRows Then
            RefitFiltersPanelScrollBar()
        End If
        ' If the view now reaches past the last row, it is scrolled back so the last row sits at
        ' the bottom, or to the top when all rows fit. Example: 7 rows viewed from row 2, then one
        ' deleted: 2 + 5 >= 6, so the scroll becomes 1 * rowHeight.
        If filtersPanel.VerticalScrollPosition + maxRows * rowHeight >= filterControls.Count * rowHeight Then
            filtersPanel.VerticalScrollPosition = Math.Max(0, (filterControls.Count - maxRows) * rowHeight)
        End If
        filtersPanel.ResumeLayout()
        Invalidate(True)
    End Sub

    ''' <summary>
    ''' Opens the smart playlist editor for one row. A row without a filter gets a new one holding a
    ''' single empty AnyText condition that matches any. It keeps that filter even if the editor is
    ''' cancelled, but its summary then stays empty, so Save skips it. On OK the summary is rebuilt
    ''' from row.Filter.
    ''' </summary>
    Private Sub EditFilter(ByVal index As Integer)
        Dim row As FilterControlsRow = filterControls(index)
        Dim filterQuery As Query
        If row.Filter Is Nothing Then
            row.Filter = New SmartPlaylist(Url.Empty)
            filterQuery = New Query(New QueryCondition(TagCode.AnyText, ""))
            filterQuery.CombineMethod = QueryCombineMethod.Any
            row.Filter.Query = filterQuery
        Else
            filterQuery = row.Filter.Query
        End If
        Using editor As New SmartPlaylistEditor(MusicBeeApplication.DefaultWindowLocation)
            ' The title adds " - name" only when the row has a name.
            editor.Load(filterQuery, Localisation.GetTranslation("LFM.msg.FiEd", "Filter Editor") & If(row.Name.Text.Length = 0, "", " - " & row.Name.Text), Localisation.SaveValue, True, Nothing)
            editor.ShowViewButton(row.Filter)
            If editor.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                row.Name.Focus()
                SetRulesDescription(row)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Walks the rows in display order. Every row with a filter takes its end-trimmed name, but
    ''' only rows with both a name and a rules summary are collected. Rows never opened in the
    ''' editor have no filter and are left out of the list passed to SaveFilters.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Dim existingFilters As New List(Of SmartPlaylist)
        Dim rowIndex As Integer
        For rowIndex = 0 To filterControls.Count - 1
            Dim row As FilterControlsRow = filterControls(rowIndex)
            If row.Filter IsNot Nothing Then
                Dim newName As String = filterControls(rowIndex).Name.Text.TrimEnd()
                Dim currentName As String = row.Filter.Name
                ' The comparison ignores case, so "Rock" to "rock" counts as unchanged and leaves
                ' playlist sources alone, while the filter still takes the new casing.
                Dim nameChanged As Boolean = String.Compare(newName, currentName, StringComparison.OrdinalIgnoreCase) <> 0
                row.Filter.Name = newName
                If newName.Length > 0 AndAlso row.RulesDescription.Text.Length > 0 Then
                    existingFilters.Add(row.Filter)
                    If nameChanged Then
                        ' A renamed filter is followed into every smart playlist whose FileSource
                        ' matches the old name's source code. Each match is re-pointed to the new
                        ' name and saved at once, before SaveFilters runs.
                        For Each playlist As PlaylistInfo In Library.Playlists.GetPlaylists()
                            Dim sp As SmartPlaylist = TryCast(playlist, SmartPlaylist)
                            If sp IsNot Nothing AndAlso sp.FileSource = LibraryFilterManager.GetFilterSourceCode(currentName) Then
                                sp.FileSource = LibraryFilterManager.GetFilterSourceCode(newName)
                                sp.Save()
                            End If
                        Next
                    End If
                End If
            End If
        Next
        LibraryFilterManager.SaveFilters(existingFilters)
        Me.Close()
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Closes without calling SaveFilters.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
