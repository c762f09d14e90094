Imports TaskbarLib
Imports MusicBee.Media
Imports MusicBee.Settings

''' <summary>
''' The program's taskbar button, through the shell's taskbar list and jump list: the thumbnail
''' toolbar (previous, play/pause and next, and the stop, rating, love, mute, volume and shuffle
''' buttons the settings add, each running its command), the jump list's tasks (each starts the
''' program with a command line: another player view, resume playback, Auto-DJ, the library
''' shuffled), the progress of a long activity (a scan, a save, a conversion) and whether the
''' preview shows the playing track. The buttons are added once the taskbar has made the window's
''' button (WM_TASKBARBUTTONCREATED); a click on one comes back to the window as WM_COMMAND.
''' </summary>
Friend NotInheritable Class TaskBar
  Private Const WM_COMMAND As Integer = &H111
  Private Const THBN_CLICKED As Integer = &H1800
  ''' <summary>The taskbar takes at most seven buttons; all seven are always sent, unused ones hidden.</summary>
  Private Const ButtonSlots As Integer = 7
  Private Shared activityProgress As Integer = -1
  Private Shared customPreviewThumbnail As Boolean
  Private Shared initialised As Boolean
  Private Shared taskbarList As ITaskbarList3
  Private Shared windowHandle As IntPtr
  Private Shared buttonsAdded As Boolean
  Private Shared ReadOnly buttons As New List(Of ThumbnailButton)
  Private Shared progressResetTimer As Threading.Timer

  Private Sub New()
  End Sub

  ''' <summary>The taskbar's buttons, progress and jump list exist from Windows 7 on.</summary>
  Public Shared ReadOnly Property Enabled As Boolean
    Get
      Return EnvironmentSettings.TaskBarEnabled <> TaskbarProgressSupport.None
    End Get
  End Property

  ''' <summary>
  ''' -1 while no activity runs, else the percentage done.
  ''' </summary>
  Public Shared ReadOnly Property Progress As Integer
    Get
      Return activityProgress
    End Get
  End Property

  ''' <summary>
  ''' The taskbar has made the button of the window in front: its thumbnail buttons are added to it
  ''' and the jump list is written.
  ''' </summary>
  Public Shared Sub Initialise()
    Dim window As Form = MusicBeeApplication.ActiveWindow
    If window Is Nothing OrElse Not window.IsHandleCreated Then Return
    If taskbarList Is Nothing Then
      taskbarList = New TaskbarList()
      taskbarList.HrInit()
      AddHandler PlayManager.PlayStateChanged, Sub(oldState, newState) UpdateButtons()
    End If
    initialised = True
    windowHandle = window.Handle
    buttonsAdded = False
    RebuildButtons()
    RefreshJumpList()
  End Sub

  ''' <summary>A click on a thumbnail button (WM_COMMAND, THBN_CLICKED with the button's id) runs its command.</summary>
  Public Shared Sub DispatchMessage(ByRef m As Message)
    If Not initialised Then Initialise()
    If m.Msg = WM_COMMAND AndAlso ((m.WParam.ToInt64() >> 16) And &HFFFF) = THBN_CLICKED Then
      Dim id As Integer = CInt(m.WParam.ToInt64() And &HFFFF)
      If id < buttons.Count Then MusicBeeApplication.Commands.Invoke(buttons(id).Command)
    End If
  End Sub

  ''' <summary>
  ''' The buttons in their order (which gives each its id): previous, play/pause and next, then
  ''' those the settings choose. With every option on there are eleven, of which the first seven
  ''' are shown.
  ''' </summary>
  Public Shared Sub RebuildButtons()
    buttons.Clear()
    buttons.Add(New ThumbnailButton(ApplicationCommand.PlaybackPreviousTrack, Localisation.GetTranslation("Main.help.Previous", "Previous"), ImageGallery.PrevTrackIcon))
    buttons.Add(New ThumbnailButton(ApplicationCommand.PlaybackPlayPause, Localisation.GetTranslation("Main.help.Play", "Play"), ImageGallery.PlayTrackIcon))
    buttons.Add(New ThumbnailButton(ApplicationCommand.PlaybackNextTrack, Localisation.GetTranslation("Main.help.Next", "Next"), ImageGallery.NextTrackIcon))
    If PanelConfiguration.ThumbPlayer.ShowStopButton Then buttons.Add(New ThumbnailButton(ApplicationCommand.PlaybackStop, Localisation.GetTranslation("Main.help.Stop", "Stop"), ImageGallery.StopTrackIcon))
    If PanelConfiguration.ThumbPlayer.ShowRatingButtons Then
      buttons.Add(New ThumbnailButton(ApplicationCommand.RatingNowPlayingTickDown, Localisation.GetTranslation("Main.help.RaMi", "Rating Minus"), ImageGallery.RatingMinusIcon))
      buttons.Add(New ThumbnailButton(ApplicationCommand.RatingNowPlayingTickUp, Localisation.GetTranslation("Main.help.RaPl", "Rating Plus"), ImageGallery.RatingPlusIcon))
    End If
    If PanelConfiguration.ThumbPlayer.ShowLastFmLoveButton Then buttons.Add(New ThumbnailButton(ApplicationCommand.RatingNowPlayingToggleLove, Localisation.GetTranslation("Main.help.LoonLa", "Love on Last.fm"), ImageGallery.LastFmNotLoveIcon))
    If PanelConfiguration.ThumbPlayer.ShowMuteButton Then buttons.Add(New ThumbnailButton(ApplicationCommand.PlaybackVolumeMute, Localisation.GetTranslation("Main.help.MuteVol", "Mute Volume"), ImageGallery.VolumeMuteOnIcon))
    If PanelConfiguration.ThumbPlayer.ShowVolumeButtons Then
      buttons.Add(New ThumbnailButton(ApplicationCommand.PlaybackVolumeDown, Localisation.GetTranslation("Main.help.VoMi", "Volume Minus"), ImageGallery.VolumeMinusIcon))
      buttons.Add(New ThumbnailButton(ApplicationCommand.PlaybackVolumeUp, Localisation.GetTranslation("Main.help.VoPl", "Volume Plus"), ImageGallery.VolumePlusIcon))
    End If
    If PanelConfiguration.ThumbPlayer.ShowShuffleButton Then buttons.Add(New ThumbnailButton(ApplicationCommand.GeneralToggleShuffle, Localisation.GetTranslation("Main.help.Sh(o.2", "Shuffle (off)"), ImageGallery.ShuffleOffIcon))
    UpdateButtons()
  End Sub

  ''' <summary>The buttons follow what plays: play or pause, what can be used with no track, mute and shuffle.</summary>
  Private Shared Sub UpdateButtons()
    If windowHandle = IntPtr.Zero Then Return
    Dim track As MediaFile = Player.CurrentMedia
    Dim data(ButtonSlots - 1) As THUMBBUTTON
    For index As Integer = 0 To ButtonSlots - 1
      data(index) = New THUMBBUTTON With {.iId = CUInt(index), .dwMask = THUMBBUTTONMASK.THB_FLAGS, .dwFlags = THUMBBUTTONFLAGS.THBF_HIDDEN}
      If index >= buttons.Count Then Continue For
      Dim button As ThumbnailButton = buttons(index)
      Select Case button.Command
        Case ApplicationCommand.PlaybackPlayPause
          Dim playing As Boolean = Player.PlayState = PlayState.Playing
          button.Icon = If(playing, ImageGallery.PauseTrackIcon, ImageGallery.PlayTrackIcon)
          button.Tooltip = If(playing, Localisation.GetTranslation("Main.help.Pause", "Pause"), Localisation.GetTranslation("Main.help.Play", "Play"))
        Case ApplicationCommand.PlaybackVolumeMute
          button.Icon = If(Player.VolumeMute, ImageGallery.VolumeMuteOffIcon, ImageGallery.VolumeMuteOnIcon)
          button.Tooltip = If(Player.VolumeMute, Localisation.GetTranslation("Main.help.EnaVol", "Enable Volume"), Localisation.GetTranslation("Main.help.MuteVol", "Mute Volume"))
        Case ApplicationCommand.GeneralToggleShuffle
          button.Icon = If(PlayManager.ShuffleEnabled, ImageGallery.ShuffleOnIcon, ImageGallery.ShuffleOffIcon)
          button.Tooltip = If(PlayManager.ShuffleEnabled, Localisation.GetTranslation("Main.help.Sh(o", "Shuffle (on)"), Localisation.GetTranslation("Main.help.Sh(o.2", "Shuffle (off)"))
        Case ApplicationCommand.RatingNowPlayingToggleLove
          Dim loved As Boolean = track IsNot Nothing AndAlso track(TagCode.RatingLoveBan) = "L"
          button.Icon = If(loved, ImageGallery.LastFmLoveIcon, ImageGallery.LastFmNotLoveIcon)
          button.Tooltip = If(loved, Localisation.GetTranslation("Main.help.Tilol", "Track is loved on last.fm"), Localisation.GetTranslation("Main.help.LoonLa", "Love on Last.fm"))
      End Select
      ' The volume buttons work with no track; the others act on the playing one.
      Dim enabled As Boolean = track IsNot Nothing OrElse button.Command = ApplicationCommand.PlaybackVolumeMute OrElse button.Command = ApplicationCommand.PlaybackVolumeDown OrElse button.Command = ApplicationCommand.PlaybackVolumeUp OrElse button.Command = ApplicationCommand.GeneralToggleShuffle
      data(index).dwMask = THUMBBUTTONMASK.THB_ICON Or THUMBBUTTONMASK.THB_TOOLTIP Or THUMBBUTTONMASK.THB_FLAGS
      data(index).hIcon = If(button.Icon Is Nothing, IntPtr.Zero, button.Icon.Handle)
      data(index).szTip = button.Tooltip
      data(index).dwFlags = If(enabled, THUMBBUTTONFLAGS.THBF_ENABLED, THUMBBUTTONFLAGS.THBF_DISABLED)
    Next
    Try
      ' The buttons can be added to a taskbar button once; after that they are only updated.
      If Not buttonsAdded Then
        taskbarList.ThumbBarAddButtons(windowHandle, ButtonSlots, data)
        buttonsAdded = True
      Else
        taskbarList.ThumbBarUpdateButtons(windowHandle, ButtonSlots, data)
      End If
    Catch ex As Exception
      ErrorHandler.LogError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The jump list's tasks: the two player views not shown now, then resume playback, start
  ''' Auto-DJ and play the library shuffled, each starting the program with its command line.
  ''' </summary>
  Public Shared Sub RefreshJumpList()
    If Not Enabled OrElse Not initialised Then Return
    Dim tasks As New List(Of KeyValuePair(Of String, String))
    If MusicBeeApplication.CompactPlayer IsNot Nothing OrElse MusicBeeApplication.MiniPlayer IsNot Nothing Then tasks.Add(New KeyValuePair(Of String, String)(Localisation.GetTranslation("Main.menu.StMP.2", "Switch to Main Player"), "/OpenMainPlayer"))
    If MusicBeeApplication.MiniPlayer Is Nothing Then tasks.Add(New KeyValuePair(Of String, String)(Localisation.GetTranslation("Main.menu.StMP", "Switch to Mini Player"), "/OpenMiniPlayer"))
    If MusicBeeApplication.CompactPlayer Is Nothing Then tasks.Add(New KeyValuePair(Of String, String)(Localisation.GetTranslation("Main.menu.StCP", "Switch to Compact Player"), "/OpenCompactPlayer"))
    tasks.Add(New KeyValuePair(Of String, String)(Localisation.GetTranslation("Main.menu.RePl", "Resume Playback"), "/PlayResume"))
    tasks.Add(New KeyValuePair(Of String, String)(Localisation.GetTranslation("Main.menu.StAu.2", "Start Auto-DJ"), "/StartAutoDj"))
    tasks.Add(New KeyValuePair(Of String, String)(Localisation.GetTranslation("Main.menu.PlLiSh", "Play Library Shuffled"), "/PlayLibraryShuffled"))
    Try
      Dim destinationList As ICustomDestinationList = New DestinationList()
      Dim removedItems As Object = Nothing
      destinationList.BeginList(0UI, GetType(IObjectArray).GUID, removedItems)
      Dim collection As IObjectCollection = New EnumerableObjectCollection()
      For Each task As KeyValuePair(Of String, String) In tasks
        Dim link As IShellLinkW = New ShellLink()
        link.SetPath(Application.ExecutablePath)
        link.SetArguments(task.Value)
        ' A task's title is the link's title property (PKEY_Title).
        Dim properties = DirectCast(link, TaskbarLib.IPropertyStore)
        properties.SetValue(New TaskbarLib.PROPERTYKEY With {.fmtid = New Guid("F29F85E0-4FF9-1068-AB91-08002B27B3D9"), .pid = 2}, New TaskbarLib.PROPVARIANT With {.vt = 31, .value = task.Key})
        properties.Commit()
        collection.AddObject(link)
      Next
      destinationList.AddUserTasks(collection)
      destinationList.CommitList()
    Catch ex As Exception
      ErrorHandler.LogError(ex)
    End Try
  End Sub

  ''' <summary>The progress of a long activity, shown on the button as the settings allow (always, or while nothing plays).</summary>
  Public Shared Sub SetActivityProgress(ByVal percent As Integer)
    percent = Math.Max(0, Math.Min(100, percent))
    If percent = activityProgress Then Return
    activityProgress = percent
    ShowProgress(TBPFLAG.TBPF_NORMAL)
  End Sub

  ''' <summary>
  ''' Ends the activity: the bar shows full (red when it did not end normally), then goes after half
  ''' a second, or after three seconds with the window's button flashed when flash is set.
  ''' </summary>
  Public Shared Sub SetActivityCompleted(ByVal normalCompletion As Boolean, ByVal flash As Boolean)
    activityProgress = 100
    ShowProgress(If(normalCompletion, TBPFLAG.TBPF_NORMAL, TBPFLAG.TBPF_ERROR))
    If flash AndAlso windowHandle <> IntPtr.Zero Then Win32.FlashTaskBar(windowHandle)
    Dim resetProgress As Threading.TimerCallback = Sub(state)
                                                    activityProgress = -1
                                                    ShowProgress(TBPFLAG.TBPF_NOPROGRESS)
                                                  End Sub
    If progressResetTimer Is Nothing Then progressResetTimer = New Threading.Timer(resetProgress)
    progressResetTimer.Change(If(flash, 3000, 500), Threading.Timeout.Infinite)
  End Sub

  Private Shared Sub ShowProgress(ByVal state As TBPFLAG)
    If taskbarList Is Nothing OrElse windowHandle = IntPtr.Zero Then Return
    If EnvironmentSettings.TaskBarEnabled = TaskbarProgressSupport.WhenNotPlaying AndAlso Player.PlayState = PlayState.Playing Then Return
    Try
      taskbarList.SetProgressState(windowHandle, state)
      If state <> TBPFLAG.TBPF_NOPROGRESS Then taskbarList.SetProgressValue(windowHandle, CULng(activityProgress), 100UL)
    Catch ex As Exception
      ErrorHandler.LogError(ex)
    End Try
  End Sub

  Public Shared Sub SetCustomPreviewThumbnail(ByVal showPlayingTrack As Boolean)
    customPreviewThumbnail = showPlayingTrack
  End Sub

  Public Shared Sub ResetArtworkSetting()
    customPreviewThumbnail = False
  End Sub

  ''' <summary>A thumbnail button: the command it runs, its tooltip and its icon.</summary>
  Private NotInheritable Class ThumbnailButton
    Public ReadOnly Command As ApplicationCommand
    Public Tooltip As String
    Public Icon As Icon

    Public Sub New(ByVal command As ApplicationCommand, ByVal tooltip As String, ByVal icon As Icon)
      Me.Command = command
      Me.Tooltip = tooltip
      Me.Icon = icon
    End Sub
  End Class
End Class
