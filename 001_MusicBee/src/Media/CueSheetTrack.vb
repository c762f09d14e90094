Namespace Media
''' <summary>
''' Positions are CD frames, 75 per second, each 588 samples at 44100 Hz.
''' </summary>
Friend Class CueSheetTrack
    Public SourceMusicFileUrl As Url = Url.Empty
    Public File As MediaFile = Nothing
    Public TrackNo As Integer
    Public Artist As String
    Public Title As String
    Public TrackGain As String
    Public Tags As New List(Of TagCodeValuePair)
    Public Type As CueSheetTrackType = CueSheetTrackType.Audio
    ''' <summary>
    ''' Frame containing pre gap of current track. <see cref="PreGapStartTime"/> (<see cref="CueSheet"/> is frame aligned.
    ''' <remarks>If <see cref="PreGapStartingFrame"/> equals <see cref="StartingFrame"/> the length of pre gap is zero.</remarks>
    ''' </summary>
    Public PreGapStartingFrame As Integer
    ''' <summary>
    ''' Track starts in frame. <see cref="StartTime"/> (<see cref="CueSheet"/> is frame aligned.
    ''' </summary>
    Public StartingFrame As Integer

    ''' <summary>
    ''' Length of track in frames.
    ''' </summary>
    Public FrameCount As Integer

    ''' <summary>
    ''' Length of pre gap of track.
    ''' </summary>
    Public ReadOnly Property PreGapFrameCount As Integer
        Get
            Return Me.StartingFrame - Me.PreGapStartingFrame
        End Get
    End Property
    ''' <summary>
    ''' Start of pre gap of track. Equals to start of track if length of pre gap is zero.
    ''' </summary>
    Public Property PreGapStartTime As TimePoint
        Get
            ' frame * 588 * 1000 / 44100 equals frame * 40 / 3 ms; 75 frames give 1000 ms. Long
            ' math avoids overflow, and the division truncates, so frame 1 gives 13 ms.
            Return New TimePoint(Me.PreGapStartingFrame * 588L * 1000L \ 44100L)
        End Get
        Set(value As TimePoint)
            Dim m As Integer = CInt(Math.Truncate(value.Minutes))
            Dim s As Integer = CInt(Math.Truncate(value.Seconds) - (60 * m))
            Dim ms As Integer = value.MilliSeconds - (60000 * m) - (1000 * s)
            ' Truncates to whole frames. For example, 1:02.500 gives 4500 + 150 + 37 = 4687.
            PreGapStartingFrame = 60 * 75 * m + 75 * s + ms * 75 \ 1000
        End Set
    End Property
    Public Property StartTime As TimePoint
        Get
            Return New TimePoint(Me.StartingFrame * 588L * 1000L \ 44100L)
        End Get
        Set(value As TimePoint)
            Dim m As Integer = CInt(Math.Truncate(value.Minutes))
            Dim s As Integer = CInt(Math.Truncate(value.Seconds) - (60 * m))
            Dim ms As Integer = value.MilliSeconds - (60000 * m) - (1000 * s)
            StartingFrame = 60 * 75 * m + 75 * s + ms * 75 \ 1000
        End Set
    End Property
    Public ReadOnly Property SampleCount As Integer
        Get
            ' Fits an Integer only up to 3,652,183 frames, about 13.5 hours.
            Return FrameCount * 588
        End Get
    End Property

    Public IsTicked As Boolean = True
    Public Rating As Integer = -1
    Public DateLastPlayed	As	Date=Nothing
    Public PlayCount As UShort = 0
    Public SkipCount As UShort = 0
End Class
End Namespace
