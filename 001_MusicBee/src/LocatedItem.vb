''' <summary>
''' Pairs a read-only owner kind and label with a FilePath2 that, unlike them, can be reassigned.
''' </summary>
Friend Structure LocatedItem

    Public ReadOnly Owner As ArtworkSourceKind
    Public ReadOnly Label As String
    Public Path As FilePath2

    Public Sub New(kind As ArtworkSourceKind, text As String, location As FilePath2)
        Owner = kind
        Label = text
        Path = location
    End Sub

End Structure
