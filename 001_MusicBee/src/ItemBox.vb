''' <summary>
''' A pattern that keeps the criteria it came from, takes the given tag values as Nodes and sets
''' ApplyPattern as passed.
''' </summary>
Friend NotInheritable Class ItemBox
    Inherits PathPattern

    Public ReadOnly Source As PlaylistCriteria

    Public Sub New(source As PlaylistCriteria, values As TagValue(), apply As Boolean)
        Me.Source = source
        Me.Nodes = values
        Me.ApplyPattern = apply
    End Sub
End Class
