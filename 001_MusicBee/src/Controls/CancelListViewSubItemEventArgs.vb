' Carries the row and column of one sub-item for a cancellable query, such as the edit-allowed
' query, together with writable text and a combo-box flag that starts False.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class CancelListViewSubItemEventArgs
    Inherits CancelEventArgs

    
    Public Sub New(ByVal itemIndex As Integer, ByVal columnIndex As Integer, Optional ByVal text As String = Nothing)
      Cancel = False
      Me.ItemIndex = itemIndex
      Me.ColumnIndex = columnIndex
      Me.Text = text
    End Sub


    Public ReadOnly ItemIndex As Integer
    Public ReadOnly ColumnIndex As Integer
    Public Text As String
    Public EditWithComboxBox As Boolean = False
  End Class
End Namespace
