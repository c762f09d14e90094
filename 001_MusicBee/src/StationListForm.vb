''' <summary>
''' Shows a list of PathPattern entries in a grid, one row per pattern's Describe text, and lets the
''' user delete the selection or move a single entry up or down. LoadStations keeps the caller's
''' list itself, so each delete or move edits that list in place and then reloads the grid from it
''' with a chosen row selected. Changes mark the control dirty, which enables OK, but only after the
''' first LoadStations. OK and Cancel each raise a dialog result, and LoadStations makes them the
''' parent FormBase's accept and cancel buttons.
''' </summary>
Friend NotInheritable Class StationListForm

    ''' <summary>
    ''' Stays False until the first LoadStations, so SetDirty calls made before then do nothing.
    ''' </summary>
    Private _loaded As Boolean = False
    Private _patterns As List(Of PathPattern)

    Public Sub New()
        InitializeComponent()
        Localiser.ApplyTranslations("tPre", Me.Controls)
        ResizeAndTheme()
        grid.SetMultiSelect(True)
        buttonOK.ApplyButtonType(ArrangeMode.OkButton)
        buttonCancel.ApplyButtonType(ArrangeMode.CancelButton)
        grid.AddKeyDownHandler(New KeyEventHandler(AddressOf grid_KeyDown))
        grid.AddSelectionChangedHandler(New GridControlBase.DeviceListCallback(AddressOf grid_SelectionChanged))
        AddHandler buttonsDelete.Paint, AddressOf buttonsDelete_Paint
        AddHandler buttonsDelete.Click, AddressOf buttonsDelete_Click
        AddHandler moveUpButton.Paint, AddressOf moveUpButton_Paint
        AddHandler moveUpButton.Click, AddressOf moveUpButton_Click
        AddHandler moveDownButton.Paint, AddressOf moveDownButton_Paint
        ' Moves the single selected item down one place. The upper bound excludes the last row,
        ' and the grid reloads with the moved item selected.
        AddHandler moveDownButton.Click, Sub(sender As Object, e As EventArgs)
                                             Dim index As Integer = grid.SelectedIndex
                                             If index >= 0 AndAlso index < grid.GetItemCount() - 1 Then
                                                 SetDirty(True)
                                                 Dim item As PathPattern = _patterns(index)
                                                 _patterns.RemoveAt(index)
                                                 _patterns.Insert(index + 1, item)
                                                 LoadStations(_patterns, index + 1)
                                             End If
                                         End Sub
        AddHandler buttonOK.Click, AddressOf buttonOK_Click
        AddHandler buttonCancel.Click, AddressOf buttonCancel_Click
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from patterns and selects selectedIndex, clamped to the last row. For
    ''' example, deleting the last of three rows passes 2 and selects 1, and an empty list ends with
    ''' no selection. The list reference is stored as given, so the handlers edit the caller's list.
    ''' </summary>
    Public Sub LoadStations(ByVal patterns As List(Of PathPattern), ByVal selectedIndex As Integer)
        _patterns = patterns
        grid.BeginUpdate()
        grid.ClearItems()
        For Each pattern As PathPattern In patterns
            grid.AddItem(pattern.Describe())
        Next
        grid.EndUpdate()
        If selectedIndex >= patterns.Count Then
            grid.SelectedIndex = patterns.Count - 1
        Else
            grid.SelectedIndex = selectedIndex
        End If
        If grid.SelectedIndex <> -1 Then
            grid.EnsureVisible(grid.SelectedIndex)
        End If
        _loaded = True
        Dim parentForm As FormBase = CType(Me.Parent, FormBase)
        ' Once set, Enter and Escape on the parent form act through these buttons.
        parentForm.AcceptButton = CType(buttonOK, IButtonControl)
        parentForm.CancelButton = CType(buttonCancel, IButtonControl)
    End Sub

    Public Overrides Function HasChanges() As Boolean
        Return MyBase.HasChanges()
    End Function

    ''' <summary>
    ''' OK is enabled once there are changes; it is never disabled here, even when value is False.
    ''' </summary>
    Public Overrides Sub SetDirty(ByVal value As Boolean)
        If _loaded Then
            MyBase.SetDirty(value)
            If HasChanges() Then
                buttonOK.EnabledFlag = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the dirty flag and always reports success, so OK always closes with DialogResult.OK.
    ''' </summary>
    Public Overrides Function ApplyChanges() As Boolean
        SetDirty(False)
        Return True
    End Function

    Private Sub grid_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Delete AndAlso grid.SelectedIndex <> -1 Then
            DeleteSelected()
        End If
    End Sub

    Private Sub grid_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateButtons()
    End Sub

    Private Sub UpdateButtons()
        If grid.SelectedIndex = -1 Then
            buttonsDelete.EnabledFlag = False
            moveDownButton.EnabledFlag = False
            moveUpButton.EnabledFlag = False
            Return
        End If
        ' Delete works on any selection, but moving needs exactly one selected row.
        Dim singleSelection As Boolean = grid.GetSelection().Count() = 1
        buttonsDelete.EnabledFlag = True
        moveDownButton.EnabledFlag = singleSelection
        moveUpButton.EnabledFlag = singleSelection
    End Sub

    Private Sub buttonsDelete_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' The "-" glyph is centred horizontally in the button, nudged one pixel right, at a scaled
        ' top offset.
        TextRenderer.DrawText(e.Graphics, "-", Fonts.BoldFont, New Point((buttonsDelete.ItemWidth - TextRenderer.MeasureText("-", Fonts.BoldFont).Width) \ 2 + 1, DisplayScale.ScaleTable(3)), buttonsDelete.GetAccentColor())
    End Sub

    Private Sub buttonsDelete_Click(ByVal sender As Object, ByVal e As EventArgs)
        DeleteSelected()
    End Sub

    Private Sub DeleteSelected()
        ' Sorting makes the indices ascending, and removal then runs from the highest down so
        ' earlier removals do not shift later ones. For example, with rows 1 and 3 selected, row 3
        ' goes first; removing row 1 first would move the old row 3 to index 2. The grid then
        ' selects whatever row now sits at the first deleted index.
        grid.GetSelection().Sort()
        Dim indices As Integer() = grid.GetSelection().GetIndices()
        If indices.Length > 0 Then
            SetDirty(True)
            For index As Integer = indices.Length - 1 To 0 Step -1
                _patterns.RemoveAt(indices(index))
            Next
            LoadStations(_patterns, indices(0))
        End If
        UpdateButtons()
    End Sub

    Private Sub moveUpButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim image As Bitmap
        If Not moveUpButton.EnabledFlag Then
            image = IconResources.SpareBitmapUq
        ElseIf moveUpButton.GetState() <> ButtonState.Hover Then
            image = IconResources.MoveUpIcon
        Else
            image = IconResources.MoveUpHoverIcon
        End If
        ' The left margin is 2 or 1 pixels depending on the display setting, plus the offset that
        ' centres a BaseUnit-wide image.
        e.Graphics.DrawImage(image, New Point(If(BarImageRenderer.DisplayConfig.UseWideMargin, 2, 1) + (moveUpButton.ItemWidth - DisplayScale.BaseUnit) \ 2, DisplayScale.ScaleTable(3)))
    End Sub

    Private Sub moveUpButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = grid.SelectedIndex
        ' The first row cannot move up; the moved item stays selected after the reload.
        If index > 0 Then
            SetDirty(True)
            Dim item As PathPattern = _patterns(index)
            _patterns.RemoveAt(index)
            _patterns.Insert(index - 1, item)
            LoadStations(_patterns, index - 1)
        End If
    End Sub

    Private Sub moveDownButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim image As Bitmap
        If Not moveDownButton.EnabledFlag Then
            image = IconResources.MoveDownDisabledIcon
        ElseIf moveDownButton.GetState() <> ButtonState.Hover Then
            image = IconResources.MoveDownIcon
        Else
            image = IconResources.MoveDownHoverIcon
        End If
        e.Graphics.DrawImage(image, New Point(If(BarImageRenderer.DisplayConfig.UseWideMargin, 2, 1) + (moveDownButton.ItemWidth - DisplayScale.BaseUnit) \ 2, DisplayScale.ScaleTable(3)))
    End Sub

    Private Sub buttonOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        If ApplyChanges() Then
            ' The result is raised only when ApplyChanges returns True, which it always does here.
            RaiseDialogResult(DialogResult.OK)
        End If
    End Sub

    Private Sub buttonCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

End Class
