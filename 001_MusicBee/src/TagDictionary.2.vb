' Maps tag codes to strings so that a missing field reads as an empty string and assigning Nothing
' stores an empty string.
Imports MusicBee.Media

NotInheritable Class TagDictionary
    Inherits Dictionary(Of TagCode, String)

    Default Public Overloads Property Item(ByVal field As TagCode) As String
        Get
            Dim value As String
            If Not TryGetValue(field, value) Then Return ""
            Return value
        End Get
        Set(ByVal value As String)
            MyBase.Item(field) = If(value Is Nothing, "", value)
        End Set
    End Property
End Class
