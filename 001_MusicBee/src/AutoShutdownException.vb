''' <summary>
''' Exception that passes only a message string to its base.
''' </summary>
Friend NotInheritable Class AutoShutdownException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
