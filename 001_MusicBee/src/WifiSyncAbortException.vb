''' <summary>
''' An exception whose wrapping constructor reuses the inner exception's message; ToString returns
''' that message prefixed with "WifiSyncAbort: ".
''' </summary>
Friend NotInheritable Class WifiSyncAbortException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(ByVal innerException As Exception)
        MyBase.New(innerException.Message, innerException)
    End Sub

    Public Overrides Function ToString() As String
        Return "WifiSyncAbort: " & MyBase.Message
    End Function
End Class
