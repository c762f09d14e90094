''' <summary>
''' The program's taskbar button: the progress of a long activity (a scan, a save, a conversion),
''' the jump list and the preview thumbnail. Windows' taskbar interfaces are not to be had on this
''' platform, so Enabled stays False and the state is only kept: the activity progress and whether
''' the preview shows the playing track.
''' </summary>
Friend NotInheritable Class TaskBar
  Public Shared ReadOnly Enabled As Boolean = False
  Private Shared activityProgress As Integer = -1
  Private Shared customPreviewThumbnail As Boolean
  Private Shared initialised As Boolean

  Private Sub New()
  End Sub

  ''' <summary>
  ''' -1 while no activity runs, else the percentage done.
  ''' </summary>
  Public Shared ReadOnly Property Progress As Integer
    Get
      Return activityProgress
    End Get
  End Property

  Public Shared Sub Initialise()
    initialised = True
  End Sub

  Public Shared Sub DispatchMessage(ByRef m As Message)
    If Not initialised Then Initialise()
  End Sub

  Public Shared Sub SetActivityProgress(ByVal percent As Integer)
    activityProgress = Math.Max(0, Math.Min(100, percent))
  End Sub

  ''' <summary>
  ''' Ends the activity; an abnormal end would flash the button where there is one.
  ''' </summary>
  Public Shared Sub SetActivityCompleted(ByVal normalCompletion As Boolean, ByVal reset As Boolean)
    activityProgress = If(reset, -1, 100)
  End Sub

  Public Shared Sub RefreshJumpList()
    If Not Enabled Then Return
  End Sub

  Public Shared Sub SetCustomPreviewThumbnail(ByVal showPlayingTrack As Boolean)
    customPreviewThumbnail = showPlayingTrack
  End Sub

  Public Shared Sub ResetArtworkSetting()
    customPreviewThumbnail = False
  End Sub
End Class
