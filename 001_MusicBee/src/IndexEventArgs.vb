''' <summary>
''' Event arguments carrying a single read-only integer index, set at construction.
''' </summary>
Friend NotInheritable Class IndexEventArgs
    Inherits EventArgs

    Public ReadOnly Index As Integer

    Public Sub New(ByVal index As Integer)
        Me.Index = index
    End Sub
End Class
