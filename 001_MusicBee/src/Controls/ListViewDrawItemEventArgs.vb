' Hands an owner-draw handler the Graphics, row index, bounds, element state and colours for one
' row; every field is fixed at construction, so the handler only paints.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class ListViewDrawItemEventArgs
    Inherits EventArgs


    Public Sub New(ByVal g As Graphics, ByVal itemIndex As Integer, ByVal bounds As Rectangle, ByVal state As ControlElementState, ByVal colors As ColorElement)
      Me.Graphics = g
      Me.ItemIndex = itemIndex
      Me.Bounds = bounds
      Me.State = state
      Me.Colors = colors
    End Sub


    Public ReadOnly Graphics As Graphics
    Public ReadOnly ItemIndex As Integer
    Public ReadOnly Bounds As Rectangle
    Public ReadOnly State As ControlElementState
    Public ReadOnly Colors As ColorElement
  End Class
End Namespace
