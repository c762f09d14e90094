' Dictionary of tag values whose indexer returns an empty string for a missing tag. Assigning
' Nothing through the indexer stores an empty string instead.
Imports MusicBee.Media

Friend NotInheritable Class TagDictionary
    Inherits Dictionary(Of TagCode, String)

    Default Public Overloads Property Item(ByVal type As TagCode) As String
        Get
            Dim result As String = Nothing
            If Not Me.TryGetValue(type, result) Then result = ""
            Return result
        End Get
        Set(ByVal value As String)
            MyBase.Item(type) = If(value, "")
        End Set
    End Property

End Class
