' Cancellable counterpart of the reordered arguments, carrying the source and target column
' indices of a move; Cancel starts False, so the move goes ahead unless a handler sets it.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class ColumnsReorderingEventArgs
    Inherits CancelEventArgs

    
    Public Sub New(ByVal oldColumnIndex As Integer, ByVal newColumnIndex As Integer)
      Cancel = False
      Me.OldColumnIndex = oldColumnIndex
      Me.NewColumnIndex = newColumnIndex
    End Sub


    Public ReadOnly OldColumnIndex As Integer
    Public ReadOnly NewColumnIndex As Integer
  End Class
End Namespace
