''' <summary>
''' Pairs one tag field code with the string value held for it.
''' </summary>
Friend Structure TagEntry
    Public Field As MusicBee.Media.TagCode
    Public Value As String

    Public Sub New(ByVal Field As MusicBee.Media.TagCode, ByVal Value As String)
        Me.Field = Field
        Me.Value = Value
    End Sub
End Structure
