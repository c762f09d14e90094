''' <summary>
''' Carries selection details between controls. Both index fields start at -1 and both flags start
''' at False until set.
''' </summary>
Friend NotInheritable Class SelectionEventArgs
   Inherits EventArgs
   Public Index As Integer = -1
   Public Item As Object
   Public _targetIndex As Integer = -1
   Public Where As GridControlBase.CellEditor
   Public _isHandled As Boolean = False
   Public _sourceControl As TooltipControl
   Public _isChecked As Boolean = False
   Public KeyValue As String
   Public _secondaryText As String
End Class
