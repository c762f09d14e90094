''' <summary>
''' Holds a view key, source path, index, start time, positions and selection together.
''' </summary>
Friend NotInheritable Class SubscriptionDraft

    Public Options As ViewKey

    Public SourcePath As FilePath2

    Public Index As Integer

    Public StartTime As PlaybackTime

    Public Positions As List(Of Integer)

    Public Selection As List(Of Integer)

End Class
