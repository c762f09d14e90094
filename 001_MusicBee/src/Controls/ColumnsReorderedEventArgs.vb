' Reports a column move from OldColumnIndex to NewColumnIndex, both fixed at construction; unlike
' the reordering arguments, it offers no way to cancel.
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class ColumnsReorderedEventArgs
    Inherits EventArgs

    
    Public Sub New(ByVal oldColumnIndex As Integer, ByVal newColumnIndex As Integer)
      Me.OldColumnIndex = oldColumnIndex
      Me.NewColumnIndex = newColumnIndex
    End Sub


    Public ReadOnly OldColumnIndex As Integer
    Public ReadOnly NewColumnIndex As Integer
  End Class
End Namespace
