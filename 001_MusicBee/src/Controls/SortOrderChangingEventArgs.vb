' Cancellable notice naming the column whose sort order is about to change; setting Cancel keeps
' the current order.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class SortOrderChangingEventArgs
    Inherits CancelEventArgs

    
    Public Sub New(ByVal columnIndex As Integer)
      Me.ColumnIndex = columnIndex
    End Sub


    Public ReadOnly ColumnIndex As Integer
  End Class
End Namespace
