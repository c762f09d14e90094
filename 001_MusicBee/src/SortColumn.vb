' Holds a tag field together with a sort direction as plain mutable fields.
Imports RenriLix.Media

Friend NotInheritable Class SortColumn

    Public SortField As TagCode
    Public SortDirection As SortOrder

    Public Sub New(field As TagCode, direction As SortOrder)
        SortField = field
        SortDirection = direction
    End Sub

End Class
