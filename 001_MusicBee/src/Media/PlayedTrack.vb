Namespace Media

  ''' <summary>
  ''' One play of a track as last.fm lists it: when (Uts, Unix time in seconds) and what.
  ''' </summary>
  Friend NotInheritable Class PlayedTrack
    Public Uts As Long
    Public Artist As String
    Public Title As String
    Public Album As String

    ''' <summary>
    ''' The time of the play, in UTC like the library's play dates.
    ''' </summary>
    Public ReadOnly Property PlayedDate As Date
      Get
        Return DateTimeOffset.FromUnixTimeSeconds(Uts).UtcDateTime
      End Get
    End Property
  End Class

End Namespace
