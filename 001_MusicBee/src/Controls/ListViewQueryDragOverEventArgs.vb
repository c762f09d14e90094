' Extends a drag-over event with the list's hit-test result for the pointer position. Data, key
' state, coordinates and both effect values are copied from the original event, and Cancel and
' Underline are public fields that handlers can set.
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class ListViewQueryDragOverEventArgs
    Inherits DragEventArgs


    Public Sub New(ByVal e As DragEventArgs, ByVal hitInfo As ListViewHitInfo)
      MyBase.New(e.Data, e.KeyState, e.X, e.Y, e.AllowedEffect, e.Effect)
      Me.HitInformation = hitInfo
          Underline = underline
    End Sub


        Public ReadOnly HitInformation As ListViewHitInfo

    Public Cancel As Boolean = False

        Public Underline As Boolean
    End Class
End Namespace
