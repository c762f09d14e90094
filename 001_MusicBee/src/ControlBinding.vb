''' <summary>
''' Holds a control with the host context and display area it was built for; only Caption can be
''' replaced after construction.
''' </summary>
Friend NotInheritable Class ControlBinding

   Public ReadOnly BoundControl As Control
   Public ReadOnly Context As PluginHost2
   Public ReadOnly Layout As DisplayArea
   Public Caption As ScrollHost

   Public Sub New(ByVal boundControl As Control, ByVal context As PluginHost2, ByVal layout As DisplayArea)
      Me.BoundControl = boundControl
      Me.Context = context
      Me.Layout = layout
   End Sub
End Class
