''' <summary>
''' Base control whose overridable hooks report it can always execute and do nothing.
''' </summary>
Friend Class ActionHost
    Inherits ThemedUserControl

    Public InvokeDelegate As MethodInvoker

    Public Sub New()

    End Sub

    Public Overridable Function CanExecute() As Boolean

        Return True

    End Function

    Public Overridable Sub Execute()

    End Sub

End Class
