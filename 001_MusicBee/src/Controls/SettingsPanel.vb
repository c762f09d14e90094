' A base for settings pages. ValidateConfiguration accepts by default and UpdateConfiguration does
' nothing by default.
Imports System.Windows.Forms

Namespace Controls
  Friend Class SettingsPanel
    Inherits DesignerPanel

    Public Sub New()
      MyBase.New()
    End Sub

    Public Property IsDirty() As Boolean
      Get
        Return isDirtyValue
      End Get
      Set(ByVal value As Boolean)
        ' Writes are ignored until the window handle exists, so setup before the panel is shown
        ' cannot mark it dirty.
        If Me.IsHandleCreated Then isDirtyValue = value
      End Set
    End Property
    Private isDirtyValue As Boolean = False

    Public RestartHandler As MethodInvoker

    Public Overridable Function ValidateConfiguration() As Boolean
      Return True
    End Function

    Public Overridable Sub UpdateConfiguration()
    End Sub

  End Class
End Namespace
