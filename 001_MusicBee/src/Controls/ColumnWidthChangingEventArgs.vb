' Cancellable notice for a column width change; NewWidth is writable, so a handler can either
' cancel the change or substitute its own width.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class ColumnWidthChangingEventArgs
    Inherits CancelEventArgs

    
    Public Sub New(ByVal columnIndex As Integer, ByVal width As Integer)
      Cancel = False
      Me.ColumnIndex = columnIndex
      Me.NewWidth = width
    End Sub


    Public ReadOnly ColumnIndex As Integer
    Public NewWidth As Integer
  End Class
End Namespace
