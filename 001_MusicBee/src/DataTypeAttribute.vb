''' <summary>
''' Tags any code element, at most once and inheritably, with a MusicBee.DataType value held in
''' DataKind.
''' </summary>
<AttributeUsage(AttributeTargets.All, Inherited:=True, AllowMultiple:=False)>
Friend NotInheritable Class DataTypeAttribute
    Inherits Attribute

    Public DataKind As MusicBee.DataType

    Public Sub New(ByVal kind As MusicBee.DataType)
        DataKind = kind
    End Sub
End Class
