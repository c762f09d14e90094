''' <summary>
''' Edits one custom sort set as up to five rows, each pairing a field with a direction. The
''' constructor builds the rows. Load must be called with the set's index before the dialog is
''' shown, because it fills the boxes and records which set Save writes back to. Save keeps only
''' rows whose field box has a selection past its first entry, in row order, and replaces the stored
''' set. Close leaves it unchanged.
''' </summary>
Friend NotInheritable Class SortOrderingDialog
    Inherits Controls.Form

    ''' <summary>
    ''' Set by Load; actionButton_Click writes the edited set back to this index.
    ''' </summary>
    Private sortSetIndex As Integer

    Private ReadOnly mainPanel As Controls.Panel
    Private ReadOnly sortByLabel, sortOrderLabel As Controls.Label
    ''' <summary>
    ''' A bound of 4 gives five elements, indexes 0 to 4, one per row.
    ''' </summary>
    Private ReadOnly sortLabelControls(4) As Controls.Label
    Private ReadOnly sortFieldControls(4) As Controls.ComboBox
    Private ReadOnly sortOrderControls(4) As Controls.ComboBox
    Private ReadOnly actionButton, closeButton As Controls.Button


    Public Sub New(location As Point)
        MyBase.New

        Me.mainPanel = New Controls.Panel
        Me.sortByLabel = New Controls.Label
        Me.sortOrderLabel = New Controls.Label

        Me.actionButton = New Controls.Button
        Me.closeButton = New Controls.Button
        Me.SuspendLayout()


        ' sortByLabel
        '
        Me.sortByLabel.Location = New Point(40, 24)
        Me.sortByLabel.Name = "sortByLabel"
        Me.sortByLabel.Text = "sort by:"

        ' sortOrderLabel
        '
        Me.sortOrderLabel.Location = New Point(226, 24)
        Me.sortOrderLabel.Name = "sortOrderLabel"
        Me.sortOrderLabel.Text = "sort order:"

        ' sortLabelControls, sortFieldControls, sortOrderControls
        '
        For i As Integer = 0 To 4
            Dim sortLabel As New Controls.Label
            sortLabel = New Controls.Label
            ' Rows are 21 pixels apart, with labels 3 pixels below the boxes; row 3 (i = 2) has
            ' its label at 90 and its boxes at 87.
            sortLabel.Location = New Point(20, 48 + i * 21)
            sortLabel.Text = CStr(i + 1) & ":"
            Me.sortLabelControls(i) = sortLabel

            Dim sortFieldBox As New Controls.ComboBox
            sortFieldBox.Bounds = New Rectangle(40, 45 + i * 21, 180, 19)
            sortFieldBox.DropDownStyle = ComboBoxStyle.DropDownList
            sortFieldBox.MaxDropDownItems = 24
            ' Field boxes take the odd tab indexes and order boxes the even ones, so Tab goes
            ' field then order across each row: 1, 2, then 3, 4.
            sortFieldBox.TabIndex = 1 + i * 2
            Me.sortFieldControls(i) = sortFieldBox

            Dim sortOrderBox As New Controls.ComboBox
            sortOrderBox.DropDownStyle = ComboBoxStyle.DropDownList
            sortOrderBox.Bounds = New Rectangle(226, 45 + i * 21, 113, 19)
            sortOrderBox.TabIndex = 2 + i * 2
            Me.sortOrderControls(i) = sortOrderBox
        Next

        Me.actionButton.Bounds = New Rectangle(187, 209, 70, 21)
        Me.actionButton.Padding = New Padding(0)

        Me.actionButton.Text = Localisation.SaveValue

        Me.closeButton.DialogResult = DialogResult.Cancel
        Me.closeButton.Bounds = New Rectangle(269, 209, 70, 21)
        Me.closeButton.Text = Localisation.CloseValue

        Me.mainPanel.ShowBorders = True
        Me.mainPanel.Size = New Size(373, 250)
        Me.mainPanel.Controls.AddRange(
        New Control() {sortOrderLabel, sortByLabel, actionButton, closeButton})

        Me.mainPanel.Controls.AddRange(sortLabelControls)
        Me.mainPanel.Controls.AddRange(sortFieldControls)
        Me.mainPanel.Controls.AddRange(sortOrderControls)
        Me.mainPanel.ScaleToFont()
        Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)
        Me.Controls.Add(Me.mainPanel)
        Localisation.SetTranslatedValues("Sort", Me.Controls)

        SetBoundedLocation(Me, location, True)

        Me.AcceptButton = actionButton
        Me.CancelButton = closeButton
        Me.ResumeLayout()

        AddHandler closeButton.Click, AddressOf Me.closeButton_Click
        AddHandler actionButton.Click, AddressOf Me.actionButton_Click
    End Sub

    Public Sub Load(ByVal index As Integer)
        Me.Text = String.Format(Localisation.GetTranslation("Sort.msg.header", "Sorting Set {0}"), index + 1)
        Me.sortSetIndex = index
        ' Fields and directions are split into parallel lists, so element i of each fills row i.
        Dim sortingSet As Media.FieldSortOrder() = Media.DefinedSorting.CustomSortSet(index)
        Dim sortingFields As List(Of Media.TagCode) = New List(Of Media.TagCode)(Media.DefinedSorting.GetFields(sortingSet))
        Dim sortingOrder As List(Of SortOrder) = New List(Of SortOrder)(Media.DefinedSorting.GetSortOrder(sortingSet))

        For i As Integer = 0 To 4
            Media.FieldHelper.PopulateFieldBox(Me.sortFieldControls(i), sortingFields, i)
            Me.PopulateSortOrderBox(Me.sortOrderControls(i), sortingOrder, i)
        Next

    End Sub

    ''' <summary>
    ''' Adds the two directions and selects the stored one for row index. Rows past the end of the
    ''' set get no selection, so a two-field set leaves rows 3 to 5 blank.
    ''' </summary>
    Private Sub PopulateSortOrderBox(ByVal control As Controls.ComboBox, ByVal sortingOrder As List(Of SortOrder), ByVal index As Integer)
        control.BeginUpdate()
        control.AddItems(New String() _
           {
               Localisation.GetTranslation("Sort.msg.Asc", "Ascending"),
               Localisation.GetTranslation("Sort.msg.Desc", "Descending")
           })

        If index >= sortingOrder.Count Then
            control.SelectedIndex = -1
        Else
            ' Descending selects item 1; any other stored order shows as Ascending, item 0.
            control.SelectedIndex = If(sortingOrder(index) = SortOrder.Descending, 1, 0)
        End If
        control.EndUpdate()
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim sortingSet As List(Of Media.FieldSortOrder) = New List(Of Media.FieldSortOrder)()

        For i As Integer = 0 To 4
            ' A field index of 0 (the first entry) or -1 (nothing chosen) drops the row. Blank
            ' rows leave no gap, so filling only rows 1 and 3 saves a two-entry set.
            If Me.sortFieldControls(i).SelectedIndex > 0 Then
                ' Only item 1 means Descending; item 0 or no selection saves as Ascending.
                sortingSet.Add(New Media.FieldSortOrder(DirectCast(Me.sortFieldControls(i).SelectedItem, Media.Field).Code, If(Me.sortOrderControls(i).SelectedIndex = 1, SortOrder.Descending, SortOrder.Ascending)))
            End If
        Next

        ' The whole set is replaced, so with every row blank it becomes an empty array.
        Media.DefinedSorting.CustomSortSet(Me.sortSetIndex) = sortingSet.ToArray()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
End Class
