' Scroll event arguments that also carry which kind of source produced the scroll, fixed at
' construction.
Imports System.Windows.Forms

Namespace Controls
  Friend Class PanelScrollEventArgs
    Inherits ScrollEventArgs

    Public ReadOnly Source As ScrollSourceType

    Public Sub New(ByVal type As ScrollEventType, ByVal oldValue As Int32, ByVal newValue As Integer, ByVal scroll As ScrollOrientation, ByVal source As ScrollSourceType)
      MyBase.New(type, oldValue, newValue, scroll)
      Me.Source = source
    End Sub

  End Class
End Namespace
