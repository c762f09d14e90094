' Lets the user reorder a list of CheckedItem entries and toggle their checks, then writes the
' result back into the array given to LoadItems. LoadItems must run first: it fills ItemList,
' keeps the same array object in Items, and sets IsReady only once filling is done. Up and Down
' swap the selected row and its check state with a neighbour, and every accepted check change or
' move marks the presenter dirty. On OK, __n65d06add8a1d88026296d23c calls SaveItemOrder, clears
' the dirty flag on success and closes the dialog with OK.
Partial Friend Class ItemOrderDialog
    Inherits DialogFormBase

    Protected IsReady As Boolean
    Protected Items() As CheckedItem

    Public Sub LoadItems(ByVal [title] As String, ByVal text As String, ByVal pictureFiles() As CheckedItem)
        ' Cleared while filling so that the SetItemChecked calls below are ignored by
        ' DoListPicturesCheck and do not mark the presenter dirty.
        IsReady = False
        Me.Text = [title]
        Me.NameBox.Text = text
        Me.Items = pictureFiles
        For i As Integer = 0 To pictureFiles.Length - 1
            Me.ItemList.AddItem(pictureFiles(i))
            Me.ItemList.SetItemChecked(i, pictureFiles(i).Checked)
        Next
        Me.ItemList.SelectedIndex = 0
        IsReady = True
    End Sub

    Private Sub DoListPicturesCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        ' Outside of loading, a check change is kept only when the mouse is within 20 pixels of the list's left edge.
        ' A click elsewhere on a row restores the old value, so selecting a row never toggles it.
        If Not IsReady Then
            Return
        End If
        If Me.ItemList.PointToClient(MousePosition).X > 20 Then
            e.NewValue = e.CurrentValue
        Else
            Me.ValidateItemCheck(e)
            _presenter.SetDirty(True)
        End If
    End Sub

    ''' <summary>
    ''' Hook for subclasses to inspect or adjust a user's check change, for example by setting
    ''' e.NewValue; the base accepts every change.
    ''' </summary>
    Protected Overridable Sub ValidateItemCheck(ByVal e As ItemCheckEventArgs)
    End Sub

    Private Sub DoListPicturesSelect(ByVal sender As Object, ByVal e As EventArgs)
        ' Disables Up on the first row and Down on the last; with a single item, index 0 matches
        ' first, and DoDownClick's own bound check then stops any move.
        If Me.ItemList.SelectedIndex = 0 Then
            Me.UpButton.Enabled = False
            Me.DownButton.Enabled = True
        ElseIf Me.ItemList.SelectedIndex = (Me.ItemList.GetItemCount() - 1) Then
            Me.UpButton.Enabled = True
            Me.DownButton.Enabled = False
        Else
            Me.UpButton.Enabled = True
            Me.DownButton.Enabled = True
        End If
    End Sub

    Private Sub DoUpClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim selectedIndex As Integer = Me.ItemList.SelectedIndex
        If selectedIndex > 0 Then
            _presenter.SetDirty(True)
            ' Swaps the row and its check state with the one above, e.g. index 2 with index 1,
            ' then moves the selection along so repeated clicks keep moving the same item.
            Dim value As Object = Me.ItemList.GetItem(selectedIndex - 1)
            Dim subvalue As Boolean = Me.ItemList.GetItemChecked(selectedIndex - 1)
            Me.ItemList.SetItem(selectedIndex - 1, Me.ItemList.GetItem(selectedIndex))
            Me.ItemList.SetItemChecked(selectedIndex - 1, Me.ItemList.GetItemChecked(selectedIndex))
            Me.ItemList.SetItem(selectedIndex, value)
            Me.ItemList.SetItemChecked(selectedIndex, subvalue)
            Me.ItemList.SelectedIndex = selectedIndex - 1
        End If
    End Sub

    Private Sub DoDownClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim selectedIndex As Integer = Me.ItemList.SelectedIndex
        If (selectedIndex + 1) < Me.ItemList.GetItemCount() Then
            _presenter.SetDirty(True)
            Dim value As Object = Me.ItemList.GetItem(selectedIndex + 1)
            Dim subvalue As Boolean = Me.ItemList.GetItemChecked(selectedIndex + 1)
            ' Same swap as DoUpClick but with the row below; the guard above stops at the last
            ' index.
            Me.ItemList.SetItem(selectedIndex + 1, Me.ItemList.GetItem(selectedIndex))
            Me.ItemList.SetItemChecked(selectedIndex + 1, Me.ItemList.GetItemChecked(selectedIndex))
            Me.ItemList.SetItem(selectedIndex, value)
            Me.ItemList.SetItemChecked(selectedIndex, subvalue)
            Me.ItemList.SelectedIndex = selectedIndex + 1
        End If
    End Sub

    Private Sub DoOkClick(ByVal sender As Object, ByVal e As EventArgs)
        If Me.__n65d06add8a1d88026296d23c() Then
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

    Protected Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        ' The dirty flag is cleared only after a successful save, so when SaveItemOrder returns
        ' False the changes stay marked and the dialog stays open.
        If Me.SaveItemOrder(False) Then
            _presenter.SetDirty(False)
            Return True
        End If
        Return False
    End Function

    Protected Overridable Function SaveItemOrder(ByVal first As Boolean) As Boolean
        ' Rebuilds each Items slot from the list's current order and check states; Items is the
        ' array passed to LoadItems, so the caller sees the new order.
        For i As Integer = 0 To Me.Items.Length - 1
            Me.Items(i) = New CheckedItem(Me.ItemList.GetItemChecked(i), CType(Me.ItemList.GetItem(i), CheckedItem).Value)
        Next
        Return True
    End Function

    Private Sub DoCancelClick(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
