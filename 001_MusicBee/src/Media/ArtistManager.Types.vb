Namespace Media

    ''' <summary>A tag (an artist or track name) with the weight a web service gave it, e.g. a similarity in percent.</summary>
    Friend NotInheritable Class WeightedTag
        Public Name As String
        Public Weight As Integer

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal weight As Integer)
            Me.Name = name
            Me.Weight = weight
        End Sub
    End Class

    ''' <summary>Orders weighted tags by weight, lowest first.</summary>
    Friend NotInheritable Class WeightedTagComparer
        Implements IComparer(Of WeightedTag)

        Public Function Compare(ByVal x As WeightedTag, ByVal y As WeightedTag) As Integer Implements IComparer(Of WeightedTag).Compare
            Return x.Weight.CompareTo(y.Weight)
        End Function
    End Class

    ''' <summary>Called when an artist biography lookup ends: bioInfo is Nothing when none was found.</summary>
    Friend Delegate Sub ArtistBioNotificationDelegate(ByVal file As MediaFile, ByVal bioInfo As ItemMetadata, ByVal bioDownloadedFromWeb As Boolean)

End Namespace
