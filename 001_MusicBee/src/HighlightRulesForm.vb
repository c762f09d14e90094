' Dialog that edits an ordered list of highlight rules, one row of controls per rule. Each control
' keeps its row's index in Tag, and the handlers use it to find the RuleRow and write changes into
' the row's SidebarItem. The first criteria edit creates that item; rows without one keep their
' values only in their controls. LayoutRows must run after any insert, removal or reorder so
' positions, tags, order numbers and tab order match the list again. On save, rules that have at
' least one criterion are sorted into all, active and exclusive sets and stored in the primary or
' secondary ResourceHub arrays, depending on _isPrimary.
Partial Friend NotInheritable Class HighlightRulesForm
    ''' <summary>
    ''' Chooses which ResourceHub arrays the save step writes, and whether the maximum-highlights
    ''' box is read.
    ''' </summary>
    Private ReadOnly _isPrimary As Boolean
    ''' <summary>
    ''' Vertical pitch of one row; row i is placed at i times this value.
    ''' </summary>
    Private ReadOnly _rowHeight As Integer
    Private ReadOnly _headerHeight As Integer
    ''' <summary>
    ''' List order is the display order and the rule order that gets saved; each row's controls
    ''' carry its index here in Tag.
    ''' </summary>
    Private ReadOnly _rows As List(Of RuleRow)

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        ' There is always a first row here, because deleting the only row blanks it rather than
        ' removing it.
        _rows(0)._nameBox.FocusControl()
    End Sub

    Private Sub LayoutRows()
        Dim index As Integer
        Dim top As Integer
        Dim tabIndex As Integer
        ' The scroll position is saved and reset to zero so each TopEdge is set with the content
        ' at its origin; it is restored after the loop.
        Dim scrollPosition As Integer = _scrollHost.VerticalScrollPosition
        _scrollHost.VerticalScrollPosition = 0
        For index = 0 To _rows.Count - 1
            top = index * _rowHeight
            ' Each row takes five tab slots: name +0, criteria +1, add +3, delete +4; e.g. row 3
            ' with a 30-pixel row height sits at top 90 with tab indexes 15, 16, 18 and 19.
            tabIndex = index * 5
            Dim row As RuleRow = _rows(index)
            ' Check boxes are pushed down by the scaled 2-pixel amount plus one so they sit inside
            ' the row.
            row._activeCheck.TopEdge = top + DisplayScale.ScaleTable(2) + 1
            row._activeCheck.Tag = index
            DirectCast(row._orderBox, ScrollHost).TopEdge = top
            row._orderBox.Tag = index
            ' Order numbers shown are one-based and are rewritten on every layout, so they always
            ' match list positions.
            row._orderBox.Text = (index + 1).ToString()
            DirectCast(row._nameBox, ScrollHost).TopEdge = top
            row._nameBox.TabIndex = tabIndex
            row._nameBox.Tag = index
            row._criteriaButton.TopEdge = top
            row._criteriaButton.TabOrder = tabIndex + 1
            row._criteriaButton._hostedControl.Tag = index
            row._iconPicker.TopEdge = top
            row._iconPicker.Tag = index
            row._colorLabel.Top = top
            row._colorLabel.Tag = index
            row._exclusiveCheck.TopEdge = top + DisplayScale.ScaleTable(2) + 1
            row._exclusiveCheck.Tag = index
            row._addButton.TopEdge = top
            row._addButton.TabOrder = tabIndex + 3
            row._addButton.Tag = index
            row._deleteButton.TopEdge = top
            row._deleteButton.TabOrder = tabIndex + 4
            row._deleteButton.Tag = index
        Next
        ' Scroll extent grows or shrinks with the row count.
        _scrollHost.VerticalScrollHeight = _rows.Count * _rowHeight
        _scrollHost.VerticalScrollPosition = scrollPosition
    End Sub

    Private Sub ActiveCheck_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim check As CheckBoxControl2 = DirectCast(sender, CheckBoxControl2)
        Dim index As Integer = CInt(check.Tag)
        Dim row As RuleRow = _rows(index)
        If row._item IsNot Nothing Then
            PersistenceHelper.__n43e262f596e540e96b8832f5(True)
            ' The item stores the inverse of the check box, so a checked box saves the item as
            ' active.
            row._item.abeo = Not check.Checked
        End If
    End Sub

    Private Sub OrderBox_TextChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        ' Only a text change flagged by IsChanged causes a move, so rewriting the number in
        ' LayoutRows does not.
        If e.IsChanged() Then
            Dim box As TextBoxControl = DirectCast(sender, TextBoxControl)
            Dim index As Integer = CInt(box.Tag)
            Dim newIndex As Integer
            If Integer.TryParse(box.Text, newIndex) Then
                ' The typed one-based position becomes an index clamped to the list; e.g. with 5
                ' rows, typing 9 gives 8, clamped to 4 (last), and typing 0 gives -1, clamped to
                ' 0. Text that is not a number is ignored.
                newIndex -= 1
                If newIndex < 0 Then
                    newIndex = 0
                ElseIf newIndex >= _rows.Count Then
                    newIndex = _rows.Count - 1
                End If
                Dim row As RuleRow = _rows(index)
                ' Removing first and then inserting at the clamped index moves the row; LayoutRows
                ' then renumbers every row's tags and order box.
                _rows.RemoveAt(index)
                _rows.Insert(newIndex, row)
                LayoutRows()
                row._orderBox.FocusControl()
                PersistenceHelper.__n43e262f596e540e96b8832f5(True)
            End If
        End If
    End Sub

    Private Sub NameBox_TextChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        Dim box As TextBoxControl = DirectCast(sender, TextBoxControl)
        Dim index As Integer = CInt(box.Tag)
        Dim row As RuleRow = _rows(index)
        If row._item IsNot Nothing Then
            ' The trimmed name is written on every text event; the persistence call below only
            ' follows a change flagged by IsChanged.
            row._item.abej = box.Text.Trim()
        End If
        If e.IsChanged() Then
            PersistenceHelper.__n43e262f596e540e96b8832f5(True)
        End If
    End Sub

    Private Sub CriteriaButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        EditCriteria(CInt(DirectCast(sender, HoverButton).Tag))
    End Sub

    Private Sub IconPicker_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim picker As ImageBox = DirectCast(sender, ImageBox)
        Dim index As Integer = CInt(picker.Tag)
        Dim row As RuleRow = _rows(index)
        ' With no saved icon the file picker opens at once; otherwise a menu offers to change or
        ' remove the icon, with the row index kept in the menu's Tag.
        If row._item Is Nothing OrElse String.IsNullOrEmpty(row._item.abel) Then
            SelectIcon(picker)
            Return
        End If
        _iconMenu.Tag = index
        _iconMenu.Show(Control.MousePosition)
    End Sub

    Private Sub ChangeIconMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = CInt(_iconMenu.Tag)
        Dim row As RuleRow = _rows(index)
        SelectIcon(row._iconPicker)
    End Sub

    Private Sub RemoveIconMenu_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = CInt(_iconMenu.Tag)
        Dim row As RuleRow = _rows(index)
        If row._item IsNot Nothing Then
            ' Clears both the picker and the item; if the row has no item yet, nothing is changed.
            row._iconPicker.Text = ""
            row._iconPicker.CurrentImage = Nothing
            row._item.abel = ""
            row._item.ReleaseImage()
            PersistenceHelper.__n43e262f596e540e96b8832f5(True)
        End If
    End Sub

    Private Sub SelectIcon(ByVal picker As ImageBox)
        Dim iconsFolder As FolderPath = CacheFolders.EnsureIconsFolder()
        ' An empty result from EnsureIconsFolder means there is nowhere to pick icons from, so the
        ' user sees an error.
        If iconsFolder.IsEmpty() Then
            MessageDialog.ShowError(Localiser.GetText("CB.msg.Noicfnd", "No icons found - create an Icons folder where MusicBee is installed"))
            Return
        End If
        Dim index As Integer = CInt(picker.Tag)
        Dim row As RuleRow = _rows(index)
        Using dialog As New OpenFileDialog()
            dialog.Title = Localiser.GetText("HM.msg.HighIcon", "Highlight Icon")
            dialog.Filter = "Icon Images (*.png,*.ico)|*.png;*.ico"
            dialog.DefaultExt = ".png"
            dialog.FileName = picker.Text
            Dim iconFile As FilePath2
            ' Opens the dialog again in the icons folder until the chosen file is inside it or the
            ' user cancels.
            Do
                dialog.InitialDirectory = CStr(iconsFolder)
                If dialog.ShowDialog(Owner) <> DialogResult.OK Then
                    Return
                End If
                iconFile = New FilePath2(dialog.FileName)
                ' Leaves the loop only when the file's directory equals the icons folder; any
                ' other folder gets an error and another try.
                If Not (iconFile.GetDirectory() <> iconsFolder) Then
                    Exit Do
                End If
                MessageDialog.ShowError(Localiser.GetText("CB.msg.OiciMBf", "Only icons in the MusicBee icon folder can be selected"))
            Loop
            picker.Text = iconFile.GetFileName()
            ' Loads the preview with ImageLoader.ezm and stores only the file name, not the full
            ' path, in the picker and the item.
            picker.CurrentImage = ImageLoader.ezm(iconFile)
            If row._item IsNot Nothing Then
                ' The item's cached image is released before its icon name changes.
                row._item.ReleaseImage()
                row._item.abel = iconFile.GetFileName()
            End If
            PersistenceHelper.__n43e262f596e540e96b8832f5(True)
        End Using
    End Sub

    Private Sub IconPicker_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' Draws a border with side TextBoxControl.ajxq - 1, so the right and bottom edges fall
        ' inside the control.
        PersistenceHelper.txt.hac.gzl(e.Graphics, ColorRole.Border, New Rectangle(0, 0, TextBoxControl.ajxq - 1, TextBoxControl.ajxq - 1))
    End Sub

    Private Sub ColorLabel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim colorLabel As Label = DirectCast(sender, Label)
        Dim index As Integer = CInt(colorLabel.Tag)
        Dim row As RuleRow = _rows(index)
        Using dialog As New ColorDialog()
            dialog.Color = colorLabel.BackColor
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                colorLabel.BackColor = dialog.Color
                ' Picking a colour clears the row's icon in both the picker and the item, so a
                ' rule keeps a colour or an icon, not both.
                row._iconPicker.Text = ""
                row._iconPicker.CurrentImage = Nothing
                row._iconPicker.Invalidate()
                If row._item IsNot Nothing Then
                    row._item.abem = dialog.Color
                    row._item.abel = ""
                    row._item.ReleaseImage()
                End If
                PersistenceHelper.__n43e262f596e540e96b8832f5(True)
            End If
        End Using
    End Sub

    Private Sub ExclusiveCheck_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim check As CheckBoxControl2 = DirectCast(sender, CheckBoxControl2)
        Dim index As Integer = CInt(check.Tag)
        Dim row As RuleRow = _rows(index)
        If row._item IsNot Nothing Then
            row._item.aben = check.Checked
        End If
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = CInt(DirectCast(sender, MessageButton).Tag)
        Dim row As RuleRow = _rows(index)
        ' The only row is blanked rather than removed, so the form always keeps at least one row.
        If index = 0 AndAlso _rows.Count = 1 Then
            row._item = Nothing
            row._nameBox.Text = ""
            row._criteriaButton.Text = ""
            row._iconPicker.Text = ""
            row._iconPicker.CurrentImage = Nothing
            row._colorLabel.BackColor = Color.Gray
            row._exclusiveCheck.Checked = False
        Else
            ' Removes the row from the list, then disposes all nine of its controls.
            _rows.RemoveAt(index)
            row._activeCheck.Dispose()
            row._orderBox.Dispose()
            row._nameBox.Dispose()
            row._criteriaButton.Dispose()
            row._iconPicker.Dispose()
            row._colorLabel.Dispose()
            row._exclusiveCheck.Dispose()
            row._deleteButton.Dispose()
            row._addButton.Dispose()
        End If
        ' Re-layout renumbers the remaining rows' tags, so handlers for rows below the deleted one
        ' find the right index.
        LayoutRows()
        PersistenceHelper.__n43e262f596e540e96b8832f5(True)
        Me.Invalidate(True)
    End Sub

    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The new row goes directly below the row whose add button was clicked.
        Dim index As Integer = CInt(DirectCast(sender, MessageButton).Tag) + 1
        InsertRow(index)
        LayoutRows()
        ' Scrolls one row if the new row's top falls at or below the visible bottom; e.g. row
        ' height 30, host height 300, scroll 0 and new index 10 gives 300 >= 300, so the view
        ' scrolls by 30.
        If index * _rowHeight - _scrollHost.VerticalScrollPosition >= _scrollHost.Height Then
            _scrollHost.VerticalScrollPosition += _rowHeight
        End If
        _rows(index)._nameBox.FocusControl()
        PersistenceHelper.__n43e262f596e540e96b8832f5(True)
        Me.Invalidate(True)
    End Sub

    Private Sub EditCriteria(ByVal index As Integer)
        Dim row As RuleRow = _rows(index)
        If row._item Is Nothing Then
            ' The item is created on the first criteria edit, copying the row's active state, name,
            ' colour, exclusive setting and icon. Rows without one are dropped on save.
            row._item = New SidebarItem With {.abeo = Not row._activeCheck.Checked, .abej = row._nameBox.Text, .abem = row._colorLabel.BackColor, .aben = row._exclusiveCheck.Checked, .abel = row._iconPicker.Text}
        End If
        ' The item's own criteria object is given to the dialog; after OK, the button shows its
        ' ToString text.
        Dim criteria As PlaylistCriteria = row._item.abek
        Using dialog As New SearchDialog(Program.DefaultLocation)
            dialog.acni(criteria, Localiser.GetText("HM.msg.HiRuEd", "Highlighting Criteria Editor"), Localiser.SaveButtonText, True, Nothing)
            If dialog.ShowModal(Me) = DialogOutcome.OK Then
                PersistenceHelper.__n43e262f596e540e96b8832f5(True)
                row._criteriaButton.Text = criteria.ToString()
            End If
        End Using
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The dialog only closes with OK when the save step returns True.
        If __n65d06add8a1d88026296d23c() Then
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

    Protected Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        Dim item As SidebarItem
        Dim index As Integer
        Dim allItems As New List(Of SidebarItem)
        Dim activeItems As New List(Of SidebarItem)
        Dim exclusiveItems As New List(Of SidebarItem)
        For index = 0 To _rows.Count - 1
            item = _rows(index)._item
            ' Rows with no item or no criteria rules are left out of every saved list.
            If item IsNot Nothing AndAlso item.abek.Rules.Length > 0 Then
                If String.IsNullOrEmpty(item.abej) Then
                    ' An unnamed rule is named after its one-based position, e.g. the third row
                    ' becomes "Rule#3".
                    item.abej = "Rule#" & CStr(index + 1)
                End If
                allItems.Add(item)
                ' Active means abeo is False; exclusive items are only taken from active ones, so
                ' they are a subset of activeItems.
                If Not item.abeo Then
                    If item.aben Then
                        exclusiveItems.Add(item)
                    End If
                    activeItems.Add(item)
                End If
            End If
        Next
        ' The hub's items are released before the arrays are replaced.
        ResourceHub.ReleaseItems()
        If _isPrimary Then
            ResourceHub._primaryItems = allItems.ToArray()
            ' Set to True when at least one active rule is exclusive.
            ResourceHub._initialized = exclusiveItems.Count > 0
            ResourceHub._secondaryItems = activeItems.ToArray()
            ' Text that does not parse leaves 0, which the clamp below raises to 1; values above 5
            ' are lowered to 5.
            Integer.TryParse(_maxHighlightsBox.Text, ResourceHub._counter)
            If ResourceHub._counter < 1 Then
                ResourceHub._counter = 1
            ElseIf ResourceHub._counter > 5 Then
                ResourceHub._counter = 5
            End If
        Else
            ResourceHub._tertiaryItems = allItems.ToArray()
            ResourceHub._extraItems = activeItems.ToArray()
        End If
        ' Called with False once the rules are stored, after each edit above called it with True.
        PersistenceHelper.__n43e262f596e540e96b8832f5(False)
        Return True
    End Function

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Holds one rule row's controls and its SidebarItem, which stays Nothing until the criteria
    ''' are first edited or after the only row is blanked.
    ''' </summary>
    Private NotInheritable Class RuleRow
        Public _item As SidebarItem
        Public _activeCheck As CheckBoxControl2
        Public _orderBox As TextBoxControl
        Public _nameBox As TextBoxControl
        Public _criteriaButton As AttachedButton
        Public _iconPicker As ImageBox
        Public _colorLabel As Label
        Public _exclusiveCheck As CheckBoxControl2
        Public _addButton As MessageButton
        Public _deleteButton As MessageButton

        Public Sub New(ByVal activeCheck As CheckBoxControl2, ByVal orderBox As TextBoxControl, ByVal nameBox As TextBoxControl, ByVal criteriaButton As AttachedButton, ByVal iconPicker As ImageBox, ByVal colorLabel As Label, ByVal exclusiveCheck As CheckBoxControl2, ByVal addButton As MessageButton, ByVal deleteButton As MessageButton)
            _activeCheck = activeCheck
            _orderBox = orderBox
            _nameBox = nameBox
            _criteriaButton = criteriaButton
            _iconPicker = iconPicker
            _colorLabel = colorLabel
            _exclusiveCheck = exclusiveCheck
            _addButton = addButton
            _deleteButton = deleteButton
        End Sub
    End Class
End Class
