''' <summary>
''' Bundles a byte buffer with an optional artwork source kind, a list of kinds and a free Extra
''' slot.
''' </summary>
Friend NotInheritable Class QueryContext
    Public Item As ArtworkSourceKind
    Public Source As ByteBuffer
    Public Items As List(Of ArtworkSourceKind)
    Public Extra As Object

    Public Sub New(ByVal buffer As ByteBuffer)
        Me.Source = buffer
    End Sub

    Public Sub New(ByVal kind As ArtworkSourceKind, ByVal buffer As ByteBuffer, ByVal kindList As List(Of ArtworkSourceKind))
        Me.Item = kind
        Me.Source = buffer
        Me.Items = kindList
    End Sub
End Class

''' <summary>
''' Orders feed entries by qgw, using ordinal comparison that ignores case.
''' </summary>
Friend NotInheritable Class NameComparer
    Inherits Comparer(Of FeedEntry)

    Public Overrides Function Compare(ByVal x As FeedEntry, ByVal y As FeedEntry) As Integer
        Return String.Compare(x.qgw, y.qgw, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
