' Cancellable notice that names the row about to be selected; setting Cancel lets a handler refuse
' the selection.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class ListViewBeforeRowSelectEventArgs
    Inherits CancelEventArgs


    Public Sub New(ByVal rowIndex As Integer)
      Me.RowIndex = rowIndex
    End Sub


    Public ReadOnly RowIndex As Integer
  End Class
End Namespace
