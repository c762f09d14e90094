Namespace Media

  ''' <summary>
  ''' An album as a web lookup or a CD's text gives it: its tags and its tracks.
  ''' </summary>
  Friend Class AlbumInformation
    Public Name As String = ""
    Public Artist As String = ""
    Public Genre As String = ""
    Public GenreSplits As String
    Public Composer As String = ""
    Public Year As String = ""
    Public ReleaseDate As String = ""
    Public Publisher As String = ""
    Public Country As String = ""
    Public Format As String = ""
    Public DiscNo As Integer
    Public TotalDiscs As Integer
    Public IsEmpty As Boolean = True
    Public ReadOnly Tracks As New List(Of AlbumTrack)

    ''' <summary>
    ''' The number of tracks that are audio (a CD can hold data tracks too).
    ''' </summary>
    Public ReadOnly Property AudioTrackCount As Integer
      Get
        Dim count As Integer = 0
        For Each track As AlbumTrack In Tracks
          If track.IsAudioTrack Then count += 1
        Next
        Return count
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return If(Artist.Length = 0, Name, Artist & " - " & Name)
    End Function
  End Class

  ''' <summary>
  ''' One track of an album from a web lookup or a CD: its number, title, artists, length, the
  ''' other tags it carries, and the checksum a CD rip is verified with.
  ''' </summary>
  Friend Class AlbumTrack
    Public TrackNo As Integer
    Public DiscNo As Integer
    Public TotalDiscs As Integer
    Public Title As String = ""
    Public DisplayArtist As String = ""
    Public Artists As String()
    Public Composers As String()
    Public Duration As Duration
    Public IsAudioTrack As Boolean = True
    Public Crc As UInteger
    Public MatchingSubmissionsCount As Integer
    Public AccurateRipStatus As AccurateRipMatchStatus
    Private tags As New Dictionary(Of TagCode, String)

    ''' <summary>
    ''' The track's other tags; an absent tag reads as an empty string.
    ''' </summary>
    Default Public Property Item(ByVal code As TagCode) As String
      Get
        Dim value As String = Nothing
        Return If(tags.TryGetValue(code, value), value, "")
      End Get
      Set(value As String)
        tags(code) = value
      End Set
    End Property

    Public Function Clone() As AlbumTrack
      Dim copy As AlbumTrack = CType(MemberwiseClone(), AlbumTrack)
      copy.tags = New Dictionary(Of TagCode, String)(tags)
      Return copy
    End Function

    Public Overrides Function ToString() As String
      Return TrackNo.ToString() & ". " & Title
    End Function
  End Class

End Namespace
