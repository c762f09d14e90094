''' <summary>
''' Event data for a drag that moves an item from StartIndex to EndIndex, with a settable payload
''' and a drop effect that defaults to Move.
''' </summary>
Friend NotInheritable Class DragOperationArgs
    Inherits EventArgs

    Public ReadOnly StartIndex As Integer
    Public ReadOnly EndIndex As Integer
    Public Data As Object
    Public Effect As DragDropEffects = DragDropEffects.Move

    Public Sub New(ByVal fromIndex As Integer, ByVal toIndex As Integer)
        StartIndex = fromIndex
        EndIndex = toIndex
    End Sub

End Class
