''' <summary>
''' Attribute with one integer Rank, set by its constructor, allowed once per target.
''' </summary>
<AttributeUsage(AttributeTargets.All, Inherited:=True, AllowMultiple:=False)>
Friend NotInheritable Class RankAttribute
    Inherits Attribute

    Public Rank As Integer

    Public Sub New(ByVal value As Integer)
        Rank = value
    End Sub
End Class
