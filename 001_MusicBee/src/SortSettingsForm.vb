' Dialog that edits one numbered entry of SortCriteria.SortTable as eight rows, each pairing a tag
' combo with an ascending/descending combo. ShowSortSet must run first: it records the set index
' and fills every row from that set's columns. OK rebuilds the set from the rows that have a tag
' chosen and writes a whole new array back. Cancel only sets the dialog result.
Imports MusicBee.Media

Partial Friend NotInheritable Class SortSettingsForm
    Inherits DialogFormBase

    Private _sortSet As Integer
    Private ReadOnly _titleLabel As TextLabel
    Private ReadOnly _orderLabel As TextLabel
    Private ReadOnly _rowLabels As TextLabel()
    Private ReadOnly _tagCombos As ComboBoxControl()
    Private ReadOnly _orderCombos As ComboBoxControl()
    Private ReadOnly _okButton As MessageButton
    Private ReadOnly _cancelButton As MessageButton

    Public Sub ShowSortSet(ByVal sortSet As Integer)
        ' The title numbers sets from 1, so set 0 shows as "Sorting Set 1".
        Me.Text = String.Format(Localiser.GetText("Sort.msg.header", "Sorting Set {0}"), sortSet + 1)
        Me._sortSet = sortSet
        Dim columns As SortColumn() = SortCriteria.SortTable(sortSet)
        Dim tags As New List(Of TagCode)(SortCriteria.GetTagCodes(columns))
        Dim orders As New List(Of SortOrder)(SortCriteria.GetOrders(columns))
        Dim i As Integer = 0
        ' Always fills exactly eight rows, indices 0 to 7, so both combo arrays need at least
        ' eight entries.
        Do
            GroupingTags.FillTagOptions(Me._tagCombos(i), tags, i)
            Me.FillOrderOptions(Me._orderCombos(i), orders, i)
            i += 1
        Loop While (i <= 7)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        Me._tagCombos(0).FocusControl()
    End Sub

    Private Sub FillOrderOptions(ByVal cbo As ComboBoxControl, ByVal sortOrders As List(Of SortOrder), ByVal index As Integer)
        cbo.slq()
        cbo.slu(New String() {Localiser.GetText("Sort.msg.Asc", "Ascending"), Localiser.GetText("Sort.msg.Desc", "Descending")})
        ' Ascending maps to index 0 and Descending to 1. Rows past the set's length get -1,
        ' meaning nothing is selected; a set with 3 columns leaves rows 3 to 7 blank.
        If index >= sortOrders.Count Then
            cbo.aoie = -1
        Else
            cbo.aoie = If((sortOrders.Item(index) = SortOrder.Descending), 1, 0)
        End If
        cbo.slr()
    End Sub

    Private Sub OnCancelClick(ByVal sender As Object, ByVal e As EventArgs)
        MyBase.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub OnOkClick(ByVal sender As Object, ByVal e As EventArgs)
        If Me.__n65d06add8a1d88026296d23c() Then
            MyBase.DialogResult = DialogResult.OK
        End If
    End Sub

    Protected Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        Dim list As New List(Of SortColumn)
        Dim i As Integer = 0
        Do
            ' A tag index of 0 or -1 adds no column, and gaps close up: choosing only rows 0 and 2
            ' gives a two-column set. Any order index other than 1 becomes Ascending.
            If Me._tagCombos(i).aoie > 0 Then
                list.Add(New SortColumn(CType(Me._tagCombos(i).aoif, ColumnDefinition).Code, If((Me._orderCombos(i).aoie = 1), SortOrder.Descending, SortOrder.Ascending)))
            End If
            i += 1
        Loop While (i <= 7)
        ' The new array replaces the stored set as a whole.
        SortCriteria.SortTable(Me._sortSet) = list.ToArray()
        Me._presenter.SetDirty(False)
        ' Always returns True, so OK always closes the dialog with DialogResult.OK.
        Return True
    End Function
End Class
