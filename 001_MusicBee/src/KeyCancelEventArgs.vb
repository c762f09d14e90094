''' <summary>
''' Cancelable event data carrying a key plus a row and column.
''' </summary>
Friend NotInheritable Class KeyCancelEventArgs
    Inherits System.ComponentModel.CancelEventArgs

    Public Key As Keys
    Public Row As Integer
    Public Column As Integer

End Class
