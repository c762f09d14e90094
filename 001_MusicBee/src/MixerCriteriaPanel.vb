' Edits a mixer-style smart playlist. LoadPlaylist copies the playlist's name, layout, artist
' spacing, shuffle flag, rules and global rule into the controls, adding one row per rule. The
' save function writes them back and saves, and OkButton_Click closes only when it returns True.
' The rows list and currentPlaylist.Rules stay parallel, and RenumberRows stores each row's index
' in its controls' Tag, so each handler that adds, inserts, removes or swaps a rule changes both
' lists at the same index. LoadPlaylist sets parentForm and currentPlaylist, which the editing
' handlers rely on.
Partial Friend NotInheritable Class MixerCriteriaPanel

    Private ReadOnly criteriaScrollHost As ScrollHost
    Private currentPlaylist As SmartPlaylist
    ''' <summary>
    ''' One entry per rule, in the same order as currentPlaylist.Rules. Handlers take an index from
    ''' a control's Tag and use it in both lists, so the two must always change together.
    ''' </summary>
    Private ReadOnly rows As List(Of RowControls)
    Private ReadOnly globalRuleButton As AttachedButton
    Private ReadOnly clearGlobalRuleButton As MessageButton
    ''' <summary>
    ''' Vertical pitch of one criteria row. RenumberRows places row i at i * rowHeight, and
    ''' ResizeForRows sizes the scroll host from rowCount * rowHeight.
    ''' </summary>
    Private ReadOnly rowHeight As Integer

    ''' <summary>
    ''' Makes the OK and Cancel buttons the parent form's Enter and Escape buttons, using the
    ''' parentForm reference that LoadPlaylist assigns.
    ''' </summary>
    Public Overrides Sub __ndef1659a33fcc29f747628c3()
        nameTextBox.FocusControl()
        parentForm.AcceptButton = okButton
        parentForm.CancelButton = cancelButton
    End Sub

    Public Sub LoadPlaylist(mix As SmartPlaylist)
        ' The parent is cast to FormBase here, so the panel must already sit on its form; the
        ' later handlers resize and invalidate that form through this field.
        parentForm = CType(Me.Parent, FormBase)
        currentPlaylist = mix
        nameTextBox.Text = DirectCast(mix, PlaylistFile).GetDisplayName()
        ' Combo entries from index 6 onward are matched case-insensitively against the layout's
        ' adib text, which the save function fills from the chosen saved view; indexes 0 to 5 are
        ' the built-in layouts below.
        If mix.GetLayout().adib IsNot Nothing Then
            For index As Integer = 6 To layoutComboBox.sld() - 1
                If String.Compare(layoutComboBox(index).ToString(), mix.GetLayout().adib, StringComparison.OrdinalIgnoreCase) = 0 Then
                    layoutComboBox.aoie = index
                    Exit For
                End If
            Next
        End If
        ' If aoie is -1 here, the built-in layout decides. Artwork maps to 1 when ungrouped and to
        ' 3 when grouped, so an Artwork playlist grouped by album artist reloads as 3, and any
        ' other unlisted layout falls back to 0.
        If layoutComboBox.aoie = -1 Then
            Select Case mix.GetLayout().adia
                Case MusicBee.ContentLayout.Artwork
                    If mix.GetGroupBy() = AlbumSortKey.None Then
                        layoutComboBox.aoie = 1
                    Else
                        layoutComboBox.aoie = 3
                    End If
                Case MusicBee.ContentLayout.AlbumAndTracks
                    layoutComboBox.aoie = 2
                Case MusicBee.ContentLayout.Jukebox
                    layoutComboBox.aoie = 4
                Case MusicBee.ContentLayout.TrackDetail
                    layoutComboBox.aoie = 5
                Case Else
                    layoutComboBox.aoie = 0
            End Select
        End If
        ' The two checkboxes are set as opposites; only shuffleCheckBox is read back when saving.
        artistSpacingTextBox.Text = mix.ArtistSpacing.ToString()
        keepOrderCheckBox.aoju = Not mix.Shuffle
        shuffleCheckBox.aoju = mix.Shuffle
        ' Rows are appended in rule order so row i corresponds to Rules(i).
        For Each rule As SmartPlaylist2 In mix.Rules
            AddCriteriaRow(rows.Count, rule)
        Next
        ' Without a global rule the button text is left as it is.
        If mix.GlobalRule IsNot Nothing Then
            DirectCast(globalRuleButton, TextLabel).Text = mix.GlobalRule.GetDisplayText()
        End If
    End Sub

    ''' <summary>
    ''' Writes the controls into currentPlaylist, saves it, clears the dirty flag and then returns
    ''' the rename check's result. A False result therefore still leaves the other settings saved.
    ''' </summary>
    Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        Dim selectedLayout As MusicBee.ContentLayout
        Dim index As Integer
        Dim limitText As String
        Dim savedView As LayoutSnapshot
        Dim query As PlaylistCriteria
        Dim viewName As String = Nothing
        ' Combo indexes mirror those chosen in LoadPlaylist. Index 1 forces grouping off, while
        ' index 3 keeps any existing grouping and sets AlbumArtist only when none is set, so an
        ' Artwork playlist survives a load and save with its grouping key intact.
        Select Case layoutComboBox.aoie
            Case 0
                selectedLayout = MusicBee.ContentLayout.None
            Case 1
                selectedLayout = MusicBee.ContentLayout.Artwork
                currentPlaylist.SetGroupBy(AlbumSortKey.None)
            Case 2
                selectedLayout = MusicBee.ContentLayout.AlbumAndTracks
            Case 3
                selectedLayout = MusicBee.ContentLayout.Artwork
                If currentPlaylist.GetGroupBy() = AlbumSortKey.None Then
                    currentPlaylist.SetGroupBy(AlbumSortKey.AlbumArtist)
                End If
            Case 4
                selectedLayout = MusicBee.ContentLayout.Jukebox
            Case 5
                selectedLayout = MusicBee.ContentLayout.TrackDetail
            Case Else
                ' Indexes above 5 are saved views loaded by aoif's text; if no view comes back,
                ' the layout becomes None with no view name.
                savedView = SettingsHub.ContentLayoutSettings.SavedViewManager.LoadView(layoutComboBox.aoif.ToString())
                If savedView Is Nothing Then
                    selectedLayout = MusicBee.ContentLayout.None
                Else
                    selectedLayout = savedView.Layout.adia
                    viewName = savedView.Layout.adib
                End If
        End Select
        currentPlaylist.SetLayout(New ContentLayoutKey(selectedLayout, viewName))
        ' On failure Integer.TryParse yields 0, so non-numeric spacing text is stored as 0.
        Integer.TryParse(artistSpacingTextBox.Text, currentPlaylist.ArtistSpacing)
        currentPlaylist.Shuffle = shuffleCheckBox.aoju
        ' Relies on rows and Rules having the same length and order.
        For index = 0 To rows.Count - 1
            query = currentPlaylist.Rules(index).GetQuery()
            limitText = rows(index).LimitTextBox.Text
            ' A trailing % selects a percentage limit: "25%" gives Percent with 25, while "10"
            ' gives Items with 10. Text that does not parse leaves LimitCount at TryParse's 0.
            If Not limitText.EndsWith("%") Then
                query.LimitType = MusicBee.Media.QueryLimitType.Items
            Else
                query.LimitType = MusicBee.Media.QueryLimitType.Percent
                limitText = limitText.Substring(0, limitText.Length - 1)
            End If
            Integer.TryParse(limitText, query.LimitCount)
        Next
        currentPlaylist.Save()
        SetDirty(False)
        Return PlaylistCommands.ValidatePlaylistRename(currentPlaylist, nameTextBox.Text)
    End Function

    ''' <summary>
    ''' Builds a fresh rule with a limit of 1 and lets the search dialog edit it. Only on OK are the
    ''' row and the rule appended at the end together, keeping the lists aligned; Cancel discards
    ''' the rule.
    ''' </summary>
    Private Sub AddCriteria_Click(sender As Object, e As EventArgs)
        Dim newSettings As New ShuffleMixSettings()
        newSettings.SetQuery(New PlaylistCriteria())
        Dim criteria As ShuffleMixSettings = newSettings
        criteria.GetQuery().LimitCount = 1
        Using search As New SearchDialog(New Point(Me.Left + 10, Me.Top + 30))
            search.Show2(criteria, Localiser.GetText("RPL.msg.RaPlCr", "Playlist Mixer Criteria"), Localiser.UpdateButtonText)
            If search.ShowModal(Me) = DialogOutcome.OK Then
                AddCriteriaRow(rows.Count, criteria)
                parentForm.Invalidate(True)
                currentPlaylist.Rules.Add(criteria)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' With up to 10 rows, the scroll host is resized to fit them, and everything below it, plus
    ''' the panel and the form, moves by the same delta. Past 10 rows the host keeps its height and
    ''' only the scrollable extent grows. Example: rowHeight 20 and a host 60 high, reduced to 2
    ''' rows, gives delta 40 - 60 = -20, so the buttons and labels rise by 20 and the panel and form
    ''' shrink by 20.
    ''' </summary>
    Private Sub ResizeForRows(rowCount As Integer)
        If rowCount > 10 Then
            criteriaScrollHost.VerticalScrollHeight = rowCount * rowHeight
            Return
        End If
        Dim delta As Integer = rowCount * rowHeight - criteriaScrollHost.Height
        criteriaScrollHost.VerticalScrollHeight = 0
        criteriaScrollHost.Height = rowCount * rowHeight
        addCriteriaButton.TopEdge += delta
        reorderHintLabel.TopEdge += delta
        ' The reorder hint is enabled only when at least two rows exist to swap.
        reorderHintLabel.SetEnabled(rowCount > 1)
        globalRuleLabel.TopEdge += delta
        globalRuleButton.TopEdge += delta
        clearGlobalRuleButton.TopEdge += delta
        okButton.TopEdge += delta
        cancelButton.TopEdge += delta
        Me.Height += delta
        parentForm.Height += delta
    End Sub

    ''' <summary>
    ''' After a removal, restacks the rows from the top and rewrites every control's Tag, so the
    ''' click and key handlers that read an index from Tag keep addressing the matching rule.
    ''' </summary>
    Private Sub RenumberRows()
        Dim top As Integer = 0
        For index As Integer = 0 To rows.Count - 1
            Dim row As RowControls = rows(index)
            row.CriteriaButton.TopEdge = top
            ' The Tag goes on the criteria button's hosted control rather than on the button
            ' itself.
            row.CriteriaButton._hostedControl.Tag = index
            DirectCast(row.LimitTextBox, ScrollHost).TopEdge = top
            row.LimitTextBox.Tag = index
            row.AddButton.TopEdge = top
            row.AddButton.Tag = index
            row.DeleteButton.TopEdge = top
            row.DeleteButton.Tag = index
            top += rowHeight
        Next
    End Sub

    ''' <summary>
    ''' The rule object itself is handed to the dialog, so on OK only the row's caption needs
    ''' refreshing from it.
    ''' </summary>
    Private Sub EditCriteria_Click(sender As Object, e As EventArgs)
        Dim index As Integer = CInt(DirectCast(sender, HoverButton).Tag)
        Dim criteria As SmartPlaylist2 = currentPlaylist.Rules(index)
        Using search As New SearchDialog(New Point(Me.Parent.Left + 30, Me.Parent.Top + 100))
            search.Show2(criteria, Localiser.GetText("RPL.msg.RaPlCr", "Playlist Mixer Criteria"), Localiser.UpdateButtonText)
            If search.ShowModal(Me) = DialogOutcome.OK Then
                SetDirty(True)
                rows(index).CriteriaButton.Text = criteria.GetDisplayText()
            End If
        End Using
    End Sub

    Private Sub EditGlobalRule_Click(sender As Object, e As EventArgs)
        ' When the playlist has no global rule, an empty one is built. It is assigned to the
        ' playlist only on OK, so cancelling leaves GlobalRule as Nothing.
        Dim existing As ShuffleMixSettings = currentPlaylist.GlobalRule
        If existing Is Nothing Then
            existing = New ShuffleMixSettings()
            existing.SetQuery(New PlaylistCriteria())
        End If
        Dim rule As ShuffleMixSettings = existing
        Using search As New SearchDialog(New Point(Me.Parent.Left + 30, Me.Parent.Top + 100))
            search.acni(rule.GetQuery(), Localiser.GetText("RPL.msg.RaPlCr", "Playlist Mixer Criteria"), Localiser.UpdateButtonText, True, Nothing)
            If search.ShowModal(Me) = DialogOutcome.OK Then
                SetDirty(True)
                currentPlaylist.GlobalRule = rule
                globalRuleButton.Text = rule.GetDisplayText()
            End If
        End Using
    End Sub

    Private Sub ClearGlobalRule_Click(sender As Object, e As EventArgs)
        SetDirty(True)
        globalRuleButton.Text = ""
        currentPlaylist.GlobalRule = Nothing
    End Sub

    ''' <summary>
    ''' Alt+Up and Alt+Down swap this row's rule, criteria text and limit text with its neighbour's,
    ''' and focus follows. The controls stay where they are, so their Tags need no renumbering.
    ''' Alt+Up on row 0 or Alt+Down on the last row leaves offset 0, so the key is not marked
    ''' handled.
    ''' </summary>
    Private Sub LimitTextBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Alt Then
            Dim index As Integer = CInt(DirectCast(sender, TextBoxControl).Tag)
            Dim offset As Integer = 0
            If e.KeyCode = Keys.Up Then
                If index >= 1 Then
                    offset = -1
                End If
            ElseIf e.KeyCode = Keys.Down AndAlso index < rows.Count - 1 Then
                offset = 1
            End If
            If offset <> 0 Then
                e.Handled = True
                Dim other As RowControls
                ' The moved rule and both texts are captured before the current row is overwritten
                ' from the neighbour.
                Dim movedRule As ShuffleMixSettings = currentPlaylist.Rules(index)
                Dim current As RowControls = rows(index)
                Dim criteriaText As String = current.CriteriaButton.Text
                Dim limitText As String = current.LimitTextBox.Text
                other = rows(index + offset)
                currentPlaylist.Rules(index) = currentPlaylist.Rules(index + offset)
                current.CriteriaButton.Text = other.CriteriaButton.Text
                current.LimitTextBox.Text = other.LimitTextBox.Text
                currentPlaylist.Rules(index + offset) = movedRule
                other.CriteriaButton.Text = criteriaText
                other.LimitTextBox.Text = limitText
                other.LimitTextBox.FocusControl()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Tag is the clicked row's index, so the new rule goes directly below it: clicking on row
    ''' 2 inserts at index 3 in both rows and Rules.
    ''' </summary>
    Private Sub InsertCriteria_Click(sender As Object, e As EventArgs)
        SetDirty(True)
        Dim index As Integer = CInt(DirectCast(sender, MessageButton).Tag) + 1
        Dim newSettings As New ShuffleMixSettings()
        newSettings.SetQuery(New PlaylistCriteria())
        Dim criteria As ShuffleMixSettings = newSettings
        criteria.GetQuery().LimitCount = 1
        Using search As New SearchDialog(New Point(Me.Left + 10, Me.Top + 30))
            search.Show2(criteria, Localiser.GetText("RPL.msg.RaPlCr", "Playlist Mixer Criteria"), Localiser.UpdateButtonText)
            If search.ShowModal(Me) = DialogOutcome.OK Then
                AddCriteriaRow(index, criteria)
                currentPlaylist.Rules.Insert(index, criteria)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The scroll position is saved and reset to 0 before rows are removed and restacked, then
    ''' restored after resizing, so the restacked positions are computed from the top.
    ''' </summary>
    Private Sub RemoveCriteria_Click(sender As Object, e As EventArgs)
        SetDirty(True)
        Dim scrollPosition As Integer = criteriaScrollHost.VerticalScrollPosition
        criteriaScrollHost.VerticalScrollPosition = 0
        criteriaScrollHost.SuspendLayout()
        Dim index As Integer = CInt(DirectCast(sender, MessageButton).Tag)
        ' The rule and the row go at the same index, keeping the lists aligned. Each row control
        ' is taken off the panel before it is disposed.
        currentPlaylist.Rules.RemoveAt(index)
        Dim row As RowControls = rows(index)
        Me.Controls.Remove(row.CriteriaButton)
        row.CriteriaButton.Dispose()
        Me.Controls.Remove(row.LimitTextBox)
        row.LimitTextBox.Dispose()
        Me.Controls.Remove(row.DeleteButton)
        row.DeleteButton.Dispose()
        Me.Controls.Remove(row.AddButton)
        row.AddButton.Dispose()
        rows.RemoveAt(index)
        RenumberRows()
        criteriaScrollHost.ResumeLayout()
        ResizeForRows(rows.Count)
        criteriaScrollHost.VerticalScrollPosition = scrollPosition
        parentForm.Invalidate(True)
    End Sub

    ''' <summary>
    ''' A False result from the save function keeps the dialog open with focus in the name box.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As EventArgs)
        If Not __n65d06add8a1d88026296d23c() Then
            nameTextBox.FocusControl()
            Return
        End If
        RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' The four controls of one row. As a structure, rows(index) returns a copy, but every field is
    ''' a control reference, so setting properties through the copy changes the real controls.
    ''' </summary>
    Private Structure RowControls
        Public CriteriaButton As AttachedButton
        Public LimitTextBox As TextBoxControl
        Public AddButton As MessageButton
        Public DeleteButton As MessageButton
    End Structure

End Class
