' Names a single row by index, as used by the list view's item-checked-changed handler.
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class ItemEventArgs
        Inherits EventArgs

        Public Sub New(ByVal itemIndex As Integer)
            Me.ItemIndex = itemIndex
        End Sub


        Public ReadOnly ItemIndex As Integer
    End Class
End Namespace
