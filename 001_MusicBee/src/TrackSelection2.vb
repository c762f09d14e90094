''' <summary>
''' Holds track lists, file-operation errors and seven integer indexes as public fields for callers
''' to fill. BuildTrackIndex maps each track's path to its track using PathComparer2's equality, so
''' a later track with an equal path replaces an earlier one, and Tracks must be set before it is
''' called.
''' </summary>
Friend NotInheritable Class TrackSelection2

    Public Tracks As List(Of MediaFile)
    Public SelectedTracks As List(Of MediaFile)
    Public Entries As List(Of FileOperationError)
    Public IndexOne As Integer
    Public IndexTwo As Integer
    Public IndexThree As Integer
    Public IndexFour As Integer
    Public IndexFive As Integer
    Public IndexSix As Integer
    Public IndexSeven As Integer

    Public Function BuildTrackIndex() As Dictionary(Of FilePath2, MediaFile)
        Dim index As New Dictionary(Of FilePath2, MediaFile)(PathComparer2.Instance)
        For Each track As MediaFile In Tracks
            index(track.Path) = track
        Next
        Return index
    End Function

End Class
