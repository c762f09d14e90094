' Mutable state shared across an in-place cell edit; the item and column indices start at -1 to
' mean none, and Cancel, IsChanged and TextAfter start unset.
Namespace Controls
  Friend NotInheritable Class EditEventArgs
    Inherits EventArgs


    Public ItemIndex As Integer = -1
    Public Item As Object
    Public ColumnIndex As Integer = -1
    Public SubItem As ListView.ListViewSubItem
    Public Cancel As Boolean = False
    Public InputControl As Win32Control
    Public IsChanged As Boolean = False
    Public TextAfter As String
  End Class
End Namespace
