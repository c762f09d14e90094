''' <summary>
''' One track cut from a source file. Start and end positions are held in frames of 588 samples at
''' 44100 Hz, which makes 75 frames per second, and the methods convert between frames and
''' milliseconds.
''' </summary>
Friend NotInheritable Class TrackRange
    Public Folder As FilePath2 = FilePath2.Empty
    Public Source As MediaFile = Nothing
    Public Position As Integer
    Public Title As String
    Public Artist As String
    Public Album As String
    Public ReadOnly Tags As New List(Of TagValue2)
    Public Codec As TrackKind = TrackKind.Audio
    Public StartFrame As Integer
    Public EndFrame As Integer
    Public FrameCount As Integer
    Public Enabled As Boolean = True
    Public TrackIndex As Integer = -1
    Public Modified As Date = Date.MinValue
    Public DiscNumber As UShort = 0
    Public DiscCount As UShort = 0

    Public Function FramesRemaining() As Integer
        Return Me.EndFrame - Me.StartFrame
    End Function

    Public Function GetStartTime() As PlaybackTime
        ' Long arithmetic prevents overflow. For example, StartFrame 75 gives 75 * 588 * 1000 \
        ' 44100 = 1000 ms.
        Return New PlaybackTime(Me.StartFrame * 588L * 1000L \ 44100L)
    End Function

    Public Sub SetStartTime(time As PlaybackTime)
        Dim minutes As Integer = CInt(Fix(time.TotalMinutes()))
        Dim seconds As Integer = CInt(Math.Truncate(time.TotalSeconds()) - minutes * 60)
        Dim milliseconds As Integer = time._milliseconds - minutes * 60000 - seconds * 1000
        ' Minutes, seconds and leftover milliseconds are each converted at 75 frames per second,
        ' and the millisecond part is truncated. For example, 1:02.500 gives 4500 + 150 + 37 =
        ' 4687 frames.
        Me.StartFrame = minutes * 60 * 75 + seconds * 75 + milliseconds * 75 \ 1000
    End Sub

    Public Function GetEndTime() As PlaybackTime
        Return New PlaybackTime(Me.EndFrame * 588L * 1000L \ 44100L)
    End Function

    Public Sub SetEndTime(time As PlaybackTime)
        Dim minutes As Integer = CInt(Fix(time.TotalMinutes()))
        Dim seconds As Integer = CInt(Math.Truncate(time.TotalSeconds()) - minutes * 60)
        Dim milliseconds As Integer = time._milliseconds - minutes * 60000 - seconds * 1000
        ' Uses the same frame conversion as SetStartTime.
        Me.EndFrame = minutes * 60 * 75 + seconds * 75 + milliseconds * 75 \ 1000
    End Sub

    Public Function GetSampleCount() As Integer
        ' For example, 75 frames give 44100 samples.
        Return Me.FrameCount * 588
    End Function
End Class
