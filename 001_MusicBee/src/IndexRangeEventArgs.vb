''' <summary>
''' Event arguments carrying a from index and a to index, both fixed when constructed.
''' </summary>
Friend NotInheritable Class IndexRangeEventArgs
    Inherits EventArgs

    Public ReadOnly FromIndex As Integer
    Public ReadOnly ToIndex As Integer

    Public Sub New(ByVal fromValue As Integer, ByVal toValue As Integer)
        FromIndex = fromValue
        ToIndex = toValue
    End Sub

End Class
