' Stand-in for the disc burning library (CD/DVD recorders through Windows' burning API): no disc
' recorder can be had here, so GetDiscRecorders lists none and every burn fails. Only the members
' the player's CD burner panel calls.
Namespace MusicBeeBurner

  ''' <summary>A disc recorder (drive).</summary>
  Public Class DiscRecorder
    Public Property DriveLetter As String
    Public Property Name As String

    Public Overrides Function ToString() As String
      Return DriveLetter & " " & Name
    End Function
  End Class

  ''' <summary>A write speed the media allows.</summary>
  Public Class DiscWriteSpeed
    Public Property SectorsPerSecond As Integer

    ''' <summary>As an audio CD speed factor (75 sectors a second is 1x).</summary>
    Public Overrides Function ToString() As String
      Return (SectorsPerSecond \ 75).ToString() & "x"
    End Function
  End Class

  ''' <summary>The media in a recorder.</summary>
  Public Class DiscMediaInfo
    Public Property IsReady As Boolean
    Public Property IsBlank As Boolean
    Public Property IsWriteable As Boolean
    Public Property IsDataDisc As Boolean
    Public Property IsFinalised As Boolean
    Public Property TotalSpace As Long
    Public Property VolumeLabel As String = ""
    Public Property WriteSpeed As DiscWriteSpeed()
  End Class

  ''' <summary>Burns discs: there is no recorder here.</summary>
  Public NotInheritable Class DiscBurner
    Private Sub New()
    End Sub

    Public Delegate Sub ProgressEventHandler(ByVal taskId As String, ByVal subTask As String, ByVal trackNumber As Integer, ByVal percentCompleted As Integer, ByVal elapsedTime As Integer, ByVal remainingTime As Integer)

    ''' <summary>Raised while a disc is erased or burned.</summary>
    Public Shared Event Progress As ProgressEventHandler

    ''' <summary>The recorders of the machine: none here.</summary>
    Public Shared Function GetDiscRecorders() As List(Of DiscRecorder)
      Return New List(Of DiscRecorder)
    End Function

    ''' <summary>The media in the recorder: with no recorder, none is ready.</summary>
    Public Shared Function GetCurrentMedia(ByVal recorder As DiscRecorder) As DiscMediaInfo
      Return New DiscMediaInfo
    End Function

    Public Shared Sub Eject(ByVal recorder As DiscRecorder)
      Throw NoRecorder()
    End Sub

    Public Shared Sub [Erase](ByVal recorder As DiscRecorder)
      Throw NoRecorder()
    End Sub

    Public Shared Sub BurnDataDisc(ByVal recorder As DiscRecorder, ByVal volumeLabel As String, ByVal files As List(Of KeyValuePair(Of String, String)), ByVal speed As DiscWriteSpeed, ByVal closeMedia As Boolean, ByVal ejectMedia As Boolean)
      Throw NoRecorder()
    End Sub

    Public Shared Sub BurnAudioCd(ByVal recorder As DiscRecorder, ByVal files As List(Of String), ByVal speed As DiscWriteSpeed, ByVal gap As Integer, ByVal ejectMedia As Boolean)
      Throw NoRecorder()
    End Sub

    ''' <summary>Stops a burn: none can be running here.</summary>
    Public Shared Sub CancelBurn()
    End Sub

    Private Shared Function NoRecorder() As Exception
      Return New InvalidOperationException("There is no disc recorder.")
    End Function
  End Class

End Namespace
