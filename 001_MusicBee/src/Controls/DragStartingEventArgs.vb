' Lets a handler supply the object to drag for the item and column where a drag begins, and the
' allowed effects, which default to Move.
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class DragStartingEventArgs
    Inherits EventArgs


    Public Sub New(ByVal itemIndex As Integer, ByVal columnIndex As Integer)
      Me.ItemIndex = itemIndex
      Me.ColumnIndex = columnIndex
    End Sub


    Public ReadOnly ItemIndex As Integer

    Public ReadOnly ColumnIndex As Integer

    Public DragObject As Object

    Public Effects As DragDropEffects = DragDropEffects.Move
  End Class
End Namespace
