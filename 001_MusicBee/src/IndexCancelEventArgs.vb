' Cancelable event arguments that carry a read-only integer index fixed at construction.
Imports System.ComponentModel

Friend NotInheritable Class IndexCancelEventArgs
    Inherits CancelEventArgs
    Public ReadOnly Index As Integer
    Public Sub New(index As Integer)
        MyBase.New()
        Me.Index = index
    End Sub
End Class
