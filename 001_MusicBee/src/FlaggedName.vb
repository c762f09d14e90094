''' <summary>
''' Pairs a read-only name with a changeable flag set at construction.
''' </summary>
Friend NotInheritable Class FlaggedName
    Public ReadOnly Name As String
    Public IsFlagged As Boolean

    Public Sub New(nameText As String, flagged As Boolean)
        Name = nameText
        IsFlagged = flagged
    End Sub
End Class
