''' <summary>Event data for an item</summary>
Friend NotInheritable Class ItemEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Both fields are set once in the constructor and cannot be reassigned afterwards.
    ''' </summary>
    Public ReadOnly Source As QueryContext
    Public ReadOnly Value As Object

    ''' <summary>Constructor</summary>
    Public Sub New(ByVal itemSource As QueryContext, ByVal itemValue As Object)
        Source = itemSource
        Value = itemValue
    End Sub

End Class
