' Takes one application command and routes it to the player, the play manager, settings, dialogs,
' the main window or the active window, optionally acting on files the caller passes in. Each call
' first runs a shared prelude: it may blank the status text, asks IsCloseOk for every command
' except the two layout ones, and clears the clipboard for anything but paste. It then picks a
' target window and, where a command needs files, takes the caller's list or asks that window
' through TryGetFiles. That call also fills the focused grid and content location, which later
' branches read. Commands that no branch handles are sent back to the window's own InvokeCommand,
' and negative ids go to plugin handlers.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports MusicBee.Media
Imports MusicBee.Controls
Imports MusicBee.Settings

Partial Friend Class MusicBeeApplication

   Partial Public Class Commands


      ''' <summary>
      ''' Runs one command end to end. parameters is cast per command (Double, MediaFile,
      ''' PlaylistInfo, String, Boolean, ContentType, FolderLocation or Url) and is Nothing when the
      ''' command needs none. files, when given, replaces the window's selection for the commands
      ''' that read selectedFiles.
      ''' </summary>
      Public Shared Sub Invoke(ByVal commandId As ApplicationCommand, ByVal Optional parameters As Object = Nothing, ByVal Optional files As IList(Of MediaFile) = Nothing)

         ' Before any command runs, the status activity text is blanked unless the main player is
         ' displayed and its effective progress bar type is the wave bar; in that one layout the
         ' text is left as it is.
         If Settings.LayoutConfiguration.MainPlayerDock = WindowDock.NotDisplayed OrElse Settings.PanelConfiguration.MainPlayer.EffectiveProgressBarType <> ProgressBarType.WaveBar Then
            MusicBeeMain.StatusActivityText = ""
         End If

         Select Case commandId
            ' The two layout commands get no close check and keep the clipboard. Every other
            ' command is dropped silently when IsCloseOk(False) refuses.
            Case ApplicationCommand.SetMainPanelLayout, ApplicationCommand.GeneralSetLayoutSection

         Case Else
            If Not MusicBeeApplication.Commands.IsCloseOk(False) Then Return

            Select Case commandId
               ' The paste commands keep the clipboard so they can still read what an earlier copy
               ' or cut left there. Any other command clears it first.
               Case ApplicationCommand.EditPaste, ApplicationCommand.EditPasteSpecial, ApplicationCommand.EditPasteTags
               Case Else
                  ClipboardManager.Clear()
            End Select
         End Select


         ' The target window is the focused now playing assistant when there is one, otherwise the
         ' active window. Every TryGetFiles, GetSelectedIndices and InvokeCommand call below goes
         ' to this window.
         Dim dialog As MusicBeeParentWindow = DialogWindows.NowPlayingAssistantFocusedWindow
         If dialog Is Nothing Then dialog = ActiveWindow

         ' focusedGrid and location are filled only as out values of TryGetFiles. When the caller
         ' supplies files, TryGetFiles is skipped, so these keep their initial values.
         Dim focusedGrid As IMediaFileGrid = Nothing
         Dim location As ContentLocation
         Dim selectedFiles As ItemList(Of MediaFile)
         ' Caller files are copied into an ItemList. With these set, every "selectedFiles IsNot
         ' Nothing OrElse TryGetFiles" test short-circuits and the window's selection is never
         ' read.
         If files Is Nothing Then selectedFiles = Nothing Else selectedFiles = New ItemList(Of MediaFile)(files, -1)

         Select Case commandId

            '
            '  PLAYBACK
            '
            Case ApplicationCommand.PlaybackPlayNow
               ' Files from a library or playlist view start playing from there. A selection taken
               ' from the now playing list itself is instead played in place, by index. The
               ' assistant gives its source indices directly, and any other window gives its
               ' selection as source file indices.
               If selectedFiles IsNot Nothing OrElse dialog.TryGetFiles(FileSelectMode.SelectedFilesPlayNow, focusedGrid, location, selectedFiles) Then
                  If location.Type <> ContentType.NowPlaying Then
                     PlayManager.PlayFilesNow(selectedFiles, location)
                  ElseIf TypeOf dialog Is NowPlayingAssistant Then
                     PlayManager.PlayAt(DirectCast(dialog, NowPlayingAssistant).GetSelectedSourceIndices, False)
                  Else
                     PlayManager.PlayAt(dialog.GetSelectedIndices(SelectedIndexType.SourceFileIndex), False)
                  End If
               End If
            Case ApplicationCommand.MultiMediaPrevious, ApplicationCommand.PlaybackPreviousTrack : PlayManager.PlayPreviousTrack()
            Case ApplicationCommand.PlaybackPreviousAlbum : PlayManager.PlayPreviousAlbum()
            Case ApplicationCommand.MultiMediaPlayPause, ApplicationCommand.PlaybackPlayPause : PlayManager.PlayPause(False)
            Case ApplicationCommand.MultiMediaStop, ApplicationCommand.PlaybackStop
               PlayManager.Stop(-1)
            Case ApplicationCommand.PlaybackStopAfterCurrent
               ' Flips the flag each time, so a second press cancels the stop after the current
               ' track.
               Player.StopAfterCurrent = Not Player.StopAfterCurrent
            Case ApplicationCommand.MultiMediaNext, ApplicationCommand.PlaybackNextTrack : PlayManager.PlayNextTrack()
            Case ApplicationCommand.PlaybackNextAlbum : PlayManager.PlayNextAlbum()
            Case ApplicationCommand.PlaybackStartAutoDj
               ' One command both starts and stops Auto DJ: it stops when Auto DJ is already
               ' activated or merely enabled in settings. Otherwise it enables the setting and
               ' activates it, with parameters as an optional MediaFile; DirectCast of Nothing
               ' gives Nothing.
               If PlayManager.AutoDj.Activated OrElse Settings.PlayerSettings.AutoDj.Enabled Then
                  PlayManager.AutoDj.Stop(True)
               Else
                  Settings.PlayerSettings.AutoDj.Enabled = True
                  PlayManager.AutoDj.Activate(DirectCast(parameters, MediaFile))
               End If
            Case ApplicationCommand.PlaybackJumpToRandom : PlayManager.PlayNextRandom()
            ' Small skips move by 5000, medium skips by 20000 and large skips by 60000 Duration
            ' units.
            Case ApplicationCommand.PlaybackSkipBack : Player.SkipBack(CType(5000, Duration))
            Case ApplicationCommand.PlaybackSkipForward : Player.SkipForward(CType(5000, Duration))
            Case ApplicationCommand.PlaybackMediumSkipBack : Player.SkipBack(CType(20000, Duration))
            Case ApplicationCommand.PlaybackMediumSkipForward : Player.SkipForward(CType(20000, Duration))
            Case ApplicationCommand.PlaybackLargeSkipBack : Player.SkipBack(CType(60000, Duration))
            Case ApplicationCommand.PlaybackLargeSkipForward : Player.SkipForward(CType(60000, Duration))
            ' The tempo moves in steps of 10% within the tempo control's range of -50% to +100%;
            ' the preset keeps one tempo to come back to.
            Case ApplicationCommand.PlaybackTempoIncrease : Player.ResetTempo(Math.Min(100, Player.Tempo + 10))
            Case ApplicationCommand.PlaybackTempoDecrease : Player.ResetTempo(Math.Max(-50, Player.Tempo - 10))
            Case ApplicationCommand.PlaybackTempoReset : Player.ResetTempo(0)
            ' Stores the current tempo as the preset that PlaybackTempoUsePreset goes back to
            ' later.
            Case ApplicationCommand.PlaybackTempoAssignPreset : Settings.PlayerSettings.Dsp.TempoPreset = Player.Tempo
            Case ApplicationCommand.PlaybackTempoUsePreset : Player.ResetTempo(Settings.PlayerSettings.Dsp.TempoPreset)

            '
            '  GENERAL
            '
            Case ApplicationCommand.GeneralToggleEqualiser : Player.UpdateEqualiser(Not Settings.PlayerSettings.Dsp.EqualiserEnabled)
            Case ApplicationCommand.GeneralToggleDsp : ToggleDsp()
            Case ApplicationCommand.GeneralToggleRepeatMode
               ' Only two repeat states are reached from here: None becomes All, and any other
               ' mode, All included, becomes None.
               If PlayManager.RepeatMode = RepeatMode.None Then PlayManager.RepeatMode = RepeatMode.All Else PlayManager.RepeatMode = RepeatMode.None
            Case ApplicationCommand.GeneralToggleShuffle
               ' ToggleShuffle receives True when any parameter is passed or when the navigator
               ' does not show Auto DJ, and False otherwise.
               PlayManager.ToggleShuffle(parameters IsNot Nothing OrElse Not Settings.PanelConfiguration.Navigator.ShowAutoDj)
            Case ApplicationCommand.GeneralToggleScrobbling
               PlayManager.Scrobbling.ToggleScrobbleStatus(True)

            ' Each press moves one step through a four-state cycle: off (All, disabled) → All
            ' enabled → Track → Album → off again. For example, from Track the code sets enabled
            ' and Album, and the next press from Album disables it and sets All. UpdateReplayGain
            ' then applies the new state.
            Case ApplicationCommand.PlaybackToggleReplayGain
               Select Case Settings.PlayerSettings.Dsp.ReplayGainType
                  Case GainType.All
                     If Not Settings.PlayerSettings.Dsp.ReplayGainEnabled Then Settings.PlayerSettings.Dsp.ReplayGainEnabled = True Else Settings.PlayerSettings.Dsp.ReplayGainType = GainType.Track
                  Case GainType.Track : Settings.PlayerSettings.Dsp.ReplayGainEnabled = True : Settings.PlayerSettings.Dsp.ReplayGainType = GainType.Album
                  Case GainType.Album : Settings.PlayerSettings.Dsp.ReplayGainEnabled = False : Settings.PlayerSettings.Dsp.ReplayGainType = GainType.All
               End Select
               Player.UpdateReplayGain()
            ' The three direct ReplayGain commands set a mode and turn ReplayGain on whatever its
            ' previous state. Each one calls UpdateReplayGain so the player picks up the change.
            Case ApplicationCommand.PlaybackReplayGainSmart
               Settings.PlayerSettings.Dsp.ReplayGainEnabled = True
               Settings.PlayerSettings.Dsp.ReplayGainType = GainType.All
               Player.UpdateReplayGain()
            Case ApplicationCommand.PlaybackReplayGainTrack
               Settings.PlayerSettings.Dsp.ReplayGainEnabled = True
               Settings.PlayerSettings.Dsp.ReplayGainType = GainType.Track
               Player.UpdateReplayGain()
            Case ApplicationCommand.PlaybackReplayGainAlbum
               Settings.PlayerSettings.Dsp.ReplayGainEnabled = True
               Settings.PlayerSettings.Dsp.ReplayGainType = GainType.Album
               Player.UpdateReplayGain()

            ' Flips mute only. The volume level itself is not changed here.
            Case ApplicationCommand.PlaybackVolumeMute : Player.VolumeMute = Not Player.VolumeMute
            Case ApplicationCommand.PlaybackVolumeDown
               ' Volume moves in steps of 0.02 within 0 to 1, which is 50 steps across the full
               ' range. The edges are clamped: 0.015 goes down to 0, and 0.99 goes up to 1. A step
               ' while muted unmutes first, so it moves from the level kept through the mute.
               If Player.VolumeMute Then Player.VolumeMute = False
               If Player.Volume < 0.02 Then Player.Volume = 0 Else Player.Volume -= 0.02
            Case ApplicationCommand.PlaybackVolumeUp
               If Player.VolumeMute Then Player.VolumeMute = False
               If Player.Volume > 0.98 Then Player.Volume = 1 Else Player.Volume += 0.02
            ' parameters must hold a boxed Double. DirectCast throws for a boxed Single or
            ' Integer. A level chosen while muted unmutes, as the volume sliders do.
            Case ApplicationCommand.PlaybackVolumeGoto : Player.Volume = DirectCast(parameters, Double) : If Player.VolumeMute Then Player.VolumeMute = False

            ' Tag editing asks for the selection in the editing mode and passes the grid and
            ' location to the editor along with the files.
            Case ApplicationCommand.EditProperties : If selectedFiles IsNot Nothing OrElse dialog.TryGetFiles(FileSelectMode.SelectedFilesEditing, focusedGrid, location, selectedFiles) Then DialogWindows.EditTags(focusedGrid, selectedFiles, location)
            Case ApplicationCommand.EditSave : DialogWindows.EditSave(False)
            Case ApplicationCommand.EditSaveGotoNext : DialogWindows.EditSave(True)
            ' Select all is left entirely to the window, which knows its own list.
            Case ApplicationCommand.EditSelectAll : dialog.InvokeCommand(commandId, parameters, Nothing)

            ' Ratings go from 0 to 50 in steps of 10 by command offset. For example,
            ' RatingNowPlaying3 minus RatingNowPlaying0 is 3, giving 30. None passes -1, and
            ' parameters goes through unchanged.
            Case ApplicationCommand.RatingNowPlaying0 To ApplicationCommand.RatingNowPlaying5 : If Player.CurrentMedia IsNot Nothing Then SetFileRating({Player.CurrentMedia}, parameters, CInt(commandId - ApplicationCommand.RatingNowPlaying0) * 10)
            Case ApplicationCommand.RatingNowPlayingNone : If Player.CurrentMedia IsNot Nothing Then SetFileRating({Player.CurrentMedia}, parameters, -1)
            ' The tick commands use the other SetFileRating overload with a signed half-step of
            ' 0.5 in place of an absolute value.
            Case ApplicationCommand.RatingNowPlayingTickDown : If Player.CurrentMedia IsNot Nothing Then SetFileRating({Player.CurrentMedia}, -0.5F)
            Case ApplicationCommand.RatingNowPlayingTickUp : If Player.CurrentMedia IsNot Nothing Then SetFileRating({Player.CurrentMedia}, 0.5F)
            ' ToggleLoveBan takes True for love and False for ban. Both now playing commands do
            ' nothing when no track is loaded.
            Case ApplicationCommand.RatingNowPlayingToggleLove : If Player.CurrentMedia IsNot Nothing Then ToggleLoveBan({Player.CurrentMedia}, True)
            Case ApplicationCommand.RatingNowPlayingToggleBan : If Player.CurrentMedia IsNot Nothing Then ToggleLoveBan({Player.CurrentMedia}, False)

            '
            '  SEND TO
            '
            Case ApplicationCommand.SendToClipboardNowPlaying : If Player.CurrentMedia IsNot Nothing Then SendToClipboard({Player.CurrentMedia})
            Case ApplicationCommand.SendPlayingToActivePlaylist : If Player.CurrentMedia IsNot Nothing Then MusicBeeMain.SendSelectedFilesToActivePlaylist({Player.CurrentMedia})

            Case ApplicationCommand.LibraryCreatePodcastSubscription : DialogWindows.EditPodcastSubscription(Nothing)
            Case ApplicationCommand.WebSearchPodcasts : DialogWindows.ShowPodcastDirectory()
            Case ApplicationCommand.LibraryCreateRadioLink : DialogWindows.EditRadioStation(Nothing)
            Case ApplicationCommand.EditUndo : TagUndoManager.UndoLastChanges()
            ' The jump list opens on the ContentType given in parameters, or on ContentType.None
            ' when none is given.
            Case ApplicationCommand.ViewJumpList : DialogWindows.OpenNowPlayingAssistant(If(parameters Is Nothing, ContentType.None, DirectCast(parameters, ContentType)), Nothing)


            Case ApplicationCommand.ViewEqualiser : DialogWindows.ToggleEqualiserWindow()
            Case ApplicationCommand.ViewLyricsFloating : DialogWindows.ToggleOpenFloatingLyrics()
            ' Any custom view is closed before lock-down, mini player and micro player are
            ' toggled.
            Case ApplicationCommand.ViewToggleLockDown : CloseCustomView() : ToggleLockDownMode()
            Case ApplicationCommand.ViewApplicationActivate
               ' Activation goes to the first of these that applies: the mini player if open, then
               ' the compact player, then the main window if it is not minimised. Otherwise the
               ' main window is restored.
               If MiniPlayer IsNot Nothing Then MiniPlayer.Activate() Else If CompactPlayer IsNot Nothing Then CompactPlayer.Activate() Else If MainWindow.WindowState <> FormWindowState.Minimized Then MainWindow.Activate() Else RestoreMainWindow()
            Case ApplicationCommand.ViewPauseArtworkRotation : Player.SuspendWhileNotPlaying = Not Player.SuspendWhileNotPlaying
            Case ApplicationCommand.PlaybackPlayAllShuffled : PlayManager.PlayLibraryFilesNow(MusicBeeMain.GetActiveLibraryFilter)
            Case ApplicationCommand.GeneralActivateAutoShutdown : DialogWindows.OpenAutoShutdownConfiguration()
            Case ApplicationCommand.ViewToggleMiniPlayer : CloseCustomView() : MusicBeeApplication.ShowMiniPlayer(MiniPlayer Is Nothing)
            Case ApplicationCommand.ViewToggleMicroPlayer : CloseCustomView() : MusicBeeApplication.ShowCompactPlayer(CompactPlayer Is Nothing)

            ' A plain new playlist takes the library's configured playlist format, while auto and
            ' radio playlists pass their own format.
            Case ApplicationCommand.FileNewPlaylist : MusicBeeMain.CreateNewPlaylist(Library.Playlists.Format, Nothing, Nothing, True)
            Case ApplicationCommand.FileNewPlaylistInTab : MusicBeeMain.CreateNewPlaylistInTab()
            Case ApplicationCommand.FileNewAutoPlaylist : MusicBeeMain.CreateNewPlaylist(PlaylistFormat.Smart, Nothing, Nothing, True)
            Case ApplicationCommand.FileNewRadioPlaylist : MusicBeeMain.CreateNewPlaylist(PlaylistFormat.Radio, Nothing, Nothing, True)
            Case ApplicationCommand.EditPlaylist : MusicBeeMain.EditSelectedPlaylist()
            ' Saves the file list in parameters, which must be a List(Of MediaFile), as a new
            ' playlist.
            Case ApplicationCommand.PlaylistSave : MusicBeeMain.CreateNewPlaylist(Library.Playlists.Format, Nothing, DirectCast(parameters, List(Of MediaFile)), True)
            Case ApplicationCommand.FileNewPlaylistFolder : MusicBeeMain.CreateNewPlaylistFolder()
            Case ApplicationCommand.FileNewMusicFolder : MusicBeeMain.CreateNewMusicFolder()

            ' The bookmark records the current media at its audible position.
            Case ApplicationCommand.NowPlayingBookmark : SetBookmark(Player.CurrentMedia, Player.AudiblePosition)
            ' The playlist commands act on the playlist in parameters (the List menu's), or else
            ' (from a key) on the playlist shown in the current tab.
            Case ApplicationCommand.PlaylistClear : ClearPlaylist(If(DirectCast(parameters, PlaylistInfo), MusicBeeMain.CurrentTabPlaylist))
            Case ApplicationCommand.NowPlayingListClear : ClearNowPlayingList()
            Case ApplicationCommand.NowPlayingListClearBefore : ClearNowPlayingBeforeSelected()
            ' Saves the current now playing list as a new playlist in the library's playlist
            ' format.
            Case ApplicationCommand.NowPlayingListSave : MusicBeeMain.CreateNewPlaylist(Library.Playlists.Format, Nothing, PlayManager.NowPlayingList, True)
            Case ApplicationCommand.PlaylistShuffle : ShufflePlaylist(If(DirectCast(parameters, PlaylistInfo), MusicBeeMain.CurrentTabPlaylist), True)
            Case ApplicationCommand.PlaylistRestoreOrder : ShufflePlaylist(If(DirectCast(parameters, PlaylistInfo), MusicBeeMain.CurrentTabPlaylist), False)
            Case ApplicationCommand.PlaylistUpdateOrder : UpdatePlaylistOrder(If(DirectCast(parameters, PlaylistInfo), MusicBeeMain.CurrentTabPlaylist))
            Case ApplicationCommand.ToolsRemoveDeadLinks : RemoveDeadFilesFromPlaylist(If(DirectCast(parameters, PlaylistInfo), MusicBeeMain.CurrentTabPlaylist))
            Case ApplicationCommand.ToolsRemoveDuplicates : RemoveDuplicateFilesFromPlaylist(If(DirectCast(parameters, PlaylistInfo), MusicBeeMain.CurrentTabPlaylist))

            Case ApplicationCommand.DeviceSynchronise, ApplicationCommand.DeviceCopyPlaylist
               ' parameters holds the device id string, or else (from a key) the device the current
               ' tab shows is meant; without one nothing is done. The flag selects playlist copy
               ' rather than a full synchronise.
               Dim deviceId As String = If(CStr(parameters), MusicBeeMain.CurrentTabContentLocation.DeviceId)
               If deviceId IsNot Nothing Then Synchronise(StorageManager.GetStorageByDeviceId(deviceId), commandId = ApplicationCommand.DeviceCopyPlaylist)

            Case ApplicationCommand.ToolsSyncLastFmLovedTracks : Commands.LastFmSync.SyncLastFmLovedTracks()
            ' Without parameters, the play count sync runs with True. Otherwise the boxed Boolean
            ' in parameters decides the argument.
            Case ApplicationCommand.ToolsSyncPlayCountLastFm : Commands.LastFmSync.SyncPlayCountLastFm(parameters Is Nothing OrElse DirectCast(parameters, Boolean))

            Case ApplicationCommand.GeneralLocateInCurrentNowPlayingTrack : MusicBeeMain.LocateNowPlayingAtSource()
            Case ApplicationCommand.GeneralLocateInLibraryNowPlayingTrack : MusicBeeMain.LocateNowPlayingInLibrary()
            Case ApplicationCommand.GeneralLocateInComputerNowPlayingTrack : MusicBeeMain.LocateInComputerNode(Player.CurrentMedia)
            Case ApplicationCommand.GeneralGotoNowPlayingTrack : MusicBeeMain.GotoPlayingTrack()

            ' The now playing track goes to external tool index 0, the same index that
            ' SendToExternalTool1 maps to below.
            Case ApplicationCommand.SendToExternalServiceNowPlaying : InvokeExternalTool(0, New MediaFile() {Player.CurrentMedia})

            Case ApplicationCommand.FileScanNewMedia : DialogWindows.OpenFileScanner()
            Case ApplicationCommand.ToolsRipCd : DialogWindows.OpenCdRipper(Nothing)
            Case ApplicationCommand.ToolsBurnCd : DialogWindows.OpenCdBurner()

            Case ApplicationCommand.EditPreferences : DialogWindows.OpenPreferencesDialog()
            Case ApplicationCommand.EditHighlightingRules : DialogWindows.OpenHighlightingRulesEditor()
            Case ApplicationCommand.EditConfigureCustomTags : DialogWindows.OpenCustomTagEditor()

            Case ApplicationCommand.FileOpenWindowsExplorer
               ' With a Url in parameters, that location is opened together with whatever caller
               ' files came in. Otherwise the window's selection is opened with Url.Empty.
               If parameters IsNot Nothing Then
                  LocateInWindowsExplorer(DirectCast(parameters, Url), selectedFiles)
               ElseIf dialog.TryGetFiles(FileSelectMode.SelectedFiles, focusedGrid, location, selectedFiles) Then
                  LocateInWindowsExplorer(Url.Empty, selectedFiles)
               End If

            Case ApplicationCommand.GeneralLocateSelectedTrack
               ' The track to locate comes from the first source that yields one: a MediaFile in
               ' parameters, then the first file the window reports selected, then the playing
               ' track. If none yields a track, nothing happens.
               If parameters IsNot Nothing Then
                  MusicBeeMain.LocateFileInLibrary(DirectCast(parameters, MediaFile))
               ElseIf dialog.TryGetFiles(FileSelectMode.SelectedFiles, focusedGrid, location, selectedFiles) Then
                  MusicBeeMain.LocateFileInLibrary(selectedFiles(0))
               ElseIf Player.CurrentMedia IsNot Nothing Then
                  MusicBeeMain.LocateFileInLibrary(Player.CurrentMedia)
               End If

            Case ApplicationCommand.FileOpenUrl : DialogWindows.OpenMusicFileSelector()
            ' The library filtered by the artists that Last.fm gives as similar to the artist (the
            ' Find menu's, else the selected track's), as the Find menu's other entries filter it.
            Case ApplicationCommand.GeneralFindSimilarArtist
               If parameters IsNot Nothing OrElse selectedFiles IsNot Nothing OrElse dialog.TryGetFiles(FileSelectMode.SelectedFiles, focusedGrid, location, selectedFiles) Then
                  ' The artist name is the parameters string, or else the Artist tag of the first
                  ' file. The similarity threshold is the one Auto DJ uses.
                  Dim similarArtists As New List(Of String)(ArtistManager.Recommendations.GetSimilarArtists(If(CStr(parameters), selectedFiles(0)(TagCode.Artist)), Settings.PlayerSettings.AutoDj.MinimumSimilarityRating))
                  ' The similar artists become an IsIn condition on the artists-with-role tag.
                  ' SearchEntireLibrary is set so the filter is not confined to the current view.
                  dialog.InvokeCommand(ApplicationCommand.GeneralSetFilter, New Query(New QueryCondition(TagCode.ArtistsWithArtistRole, QueryComparisonType.IsIn, similarArtists)) With {.SearchEntireLibrary = True}, Nothing)
               End If

            Case ApplicationCommand.ViewIncreaseLyricsFont : SetLyricsEnlargedFont(True)
            Case ApplicationCommand.ViewDecreaseLyricsFont : SetLyricsEnlargedFont(False)
            Case ApplicationCommand.GeneralReloadHard

               ' A hard reload runs only after the library refresh has completed. It aborts any
               ' running status check before starting a new one, which calls
               ' StartupStatusCheckCompleted when it finishes.
               If Library.LibraryRefreshCompleted Then
                  Library.AbortStatusCheck()
                  Library.InitiateStatusCheck(New MethodInvoker(AddressOf MusicBeeMain.StartupStatusCheckCompleted), False)
               End If
            Case ApplicationCommand.GeneralLocateInComputerSelectedTrack
               ' The file to show in the computer node is the MediaFile in parameters, or else the
               ' first file in the window's selection. With neither, nothing happens.
               If parameters IsNot Nothing Then
                  MusicBeeMain.LocateInComputerNode(DirectCast(parameters, MediaFile))
               ElseIf dialog.TryGetFiles(FileSelectMode.SelectedFiles, focusedGrid, location, selectedFiles) Then
                  MusicBeeMain.LocateInComputerNode(selectedFiles(0))
               End If
            Case ApplicationCommand.GeneralGoBack : MusicBeeMain.GoBack(True)
            Case ApplicationCommand.GeneralGoForward : MusicBeeMain.GoForward()
            Case ApplicationCommand.ViewNowPlayingNotification : If Player.CurrentMedia IsNot Nothing Then PlayManager.Notification.ShowPopup(Player.CurrentMedia, True)
            Case ApplicationCommand.GeneralShowTrackInfo : PlayManager.Notification.ShowNotificationTrayPopup()
            Case ApplicationCommand.ViewSkinsToggleBorder : ToggleSkinBorders()
            Case ApplicationCommand.ViewSkinsSelect : SelectSkin(CStr(parameters))

            Case ApplicationCommand.ViewApplicationMinimise
               ' Works as a toggle on the active window: minimised restores the main window, and
               ' any other state minimises it.
               If ActiveWindow.WindowState = FormWindowState.Minimized Then RestoreMainWindow() Else ActiveWindow.WindowState = FormWindowState.Minimized
            Case ApplicationCommand.GeneralShowMainPanel
               ' The compact player is closed before the main window is restored.
               If CompactPlayer IsNot Nothing Then CompactPlayer.Close()
               RestoreMainWindow()
            Case ApplicationCommand.GeneralExitApplication : MusicBeeApplication.Shutdown.InitiateApplicationShutdown()
            ' Restart makes a second close check with True, on top of the IsCloseOk(False) check
            ' that ran at entry.
            Case ApplicationCommand.GeneralRestart : If MusicBeeApplication.Commands.IsCloseOk(True) Then MusicBeeApplication.Shutdown.RestartApplication()
            Case ApplicationCommand.EditClickedColumn
               ' When the focused control sits inside a media list view, that list edits the field
               ' of the clicked column. Any other control is passed to EditClickedControl.
               Dim control = Win32.GetFocusedControl
               Dim listView As Control = Nothing
               If MediaListView.TryGetParentControl(control, listView) Then
                  DirectCast(listView, MediaListView).EditClickedFileField()
               Else
                  MusicBeeMain.EditClickedControl(control)
               End If

            ' Every command in this group needs at least one file and gets its files the same way
            ' before running its own branch below.
            Case ApplicationCommand.PlaybackPlayNext, ApplicationCommand.PlaybackPlayLast, ApplicationCommand.ToolsAutoOrganise, ApplicationCommand.ToolsLocateMissingFiles, ApplicationCommand.ToolsConvertFormat, ApplicationCommand.ToolsManageDuplicates, ApplicationCommand.ToolsFindArtwork, ApplicationCommand.ToolsAnalyseVolume, ApplicationCommand.ToolsUndoLevelVolume, ApplicationCommand.SendToAutoDj, ApplicationCommand.SendToLibrary, ApplicationCommand.SendToAudioBooks, ApplicationCommand.SendToVideo, ApplicationCommand.SendToInbox, ApplicationCommand.SendToNewPlaylist, ApplicationCommand.PlaylistExport, ApplicationCommand.SendToPlaylistAdd, ApplicationCommand.SendToFolderMove, ApplicationCommand.SendToFolderCopy, ApplicationCommand.SendToReplaceFileSelectSource, ApplicationCommand.SendToReplaceFileSelectTarget, ApplicationCommand.SendToExternalTool1 To ApplicationCommand.SendToExternalTool8, ApplicationCommand.SendToClipboard, ApplicationCommand.DeviceCopySelectedFiles, ApplicationCommand.SendToActiveDevice, ApplicationCommand.SendToActivePlaylist

               ' External tools take only the selected files. The other commands in this group ask
               ' the window with the SelectedOrDisplayedFiles mode. The result of TryGetFiles is
               ' not checked here, because the count test below covers a failed or empty fetch.
               If selectedFiles Is Nothing Then
                  Dim mode As FileSelectMode
                  Select Case commandId
                     Case ApplicationCommand.SendToExternalTool1 To ApplicationCommand.SendToExternalTool8 : mode = FileSelectMode.SelectedFiles
                     Case Else : mode = FileSelectMode.SelectedOrDisplayedFiles
                  End Select
                  dialog.TryGetFiles(mode, focusedGrid, location, selectedFiles)
               End If

               ' With no files at all, a zero-count error is shown and the command ends.
               If selectedFiles Is Nothing OrElse selectedFiles.Count = 0 Then
                  ConfirmationDialog.ShowError(StringHelper.GetCountPrompt(ItemType.SelectedFile, 0))
                  Return
               End If

               Select Case commandId

                  '
                  '  PLAYBACK
                  '
                  Case ApplicationCommand.PlaybackPlayNext
                     ' Files from outside the now playing list are queued as next. From inside it,
                     ' indices are queued instead. A grid showing upcoming tracks passes list
                     ' indices when shuffle is on and source indices when it is off, and
                     ' QueueAddUpomingTracks takes them.
                     If location.Type <> ContentType.NowPlaying Then
                        PlayManager.PlayFilesNext(selectedFiles)
                     ElseIf TypeOf dialog Is NowPlayingAssistant Then
                        PlayManager.QueueAdd(DirectCast(dialog, NowPlayingAssistant).GetSelectedSourceIndices)
                     Else
                        Dim tracksPanel = TryCast(focusedGrid, PlayingTracksPanel)
                        If tracksPanel Is Nothing OrElse Not tracksPanel.Settings.NowPlayingShowUpcoming Then
                           PlayManager.QueueAdd(focusedGrid.GetSelectedIndices(SelectedIndexType.SourceFileIndex))
                        Else
                           PlayManager.QueueAddUpomingTracks(focusedGrid.GetSelectedIndices(If(PlayManager.ShuffleEnabled, SelectedIndexType.ListIndex, SelectedIndexType.SourceFileIndex)))
                        End If
                     End If

                  Case ApplicationCommand.PlaybackPlayLast : PlayManager.PlayFilesLast(selectedFiles)

                  Case ApplicationCommand.ToolsAutoOrganise
                     ' The library status check is aborted before the organiser opens.
                     Library.AbortStatusCheck()
                     DialogWindows.OpenFileOrganiser(selectedFiles, False)
                  Case ApplicationCommand.ToolsLocateMissingFiles
                     ' A single selected file widens the search to all files displayed in the
                     ' current tab. Two or more selected files are searched as they are.
                     FileLocateAssistant.LocateMissingFiles(MusicBeeMain.CurrentTabContentLocation, If(selectedFiles.Count = 1, MusicBeeMain.GetFiles(FileSelectMode.DisplayedFiles), selectedFiles))
                  Case ApplicationCommand.ToolsConvertFormat : DialogWindows.OpenFileConverter(selectedFiles)
                  Case ApplicationCommand.ToolsManageDuplicates
                     ' Here too a single selected file is replaced, through the window's
                     ' TryGetFiles, by all the files it displays.
                     If selectedFiles.Count = 1 Then dialog.TryGetFiles(FileSelectMode.DisplayedFiles, focusedGrid, location, selectedFiles)
                     DialogWindows.OpenDuplicatesManager(selectedFiles)
                  Case ApplicationCommand.ToolsFindArtwork : DialogWindows.OpenArtworkDownloader(selectedFiles)
                  Case ApplicationCommand.ToolsAnalyseVolume : DialogWindows.OpenVolumeAnalysis(selectedFiles, VolumeAdjustmentMode.None)
                  Case ApplicationCommand.ToolsUndoLevelVolume : DialogWindows.OpenVolumeAnalysis(selectedFiles, VolumeAdjustmentMode.Undo)

                  '
                  '  SEND TO
                  '
                  Case ApplicationCommand.SendToLibrary : MusicBeeMain.SendFilesTo(New ContentLocation(ContentType.Music), FileHelper.GetConsolidatedFiles(selectedFiles), Library.KeepOrganised AndAlso Library.Settings.CopySourceFiles)
                  Case ApplicationCommand.SendToAudioBooks : MusicBeeMain.SendFilesTo(New ContentLocation(ContentType.AudioBooks), FileHelper.GetConsolidatedFiles(selectedFiles), False)
                  Case ApplicationCommand.SendToVideo : MusicBeeMain.SendFilesTo(New ContentLocation(ContentType.Video), FileHelper.GetConsolidatedFiles(selectedFiles), False)
                  Case ApplicationCommand.SendToInbox : MusicBeeMain.SendFilesTo(New ContentLocation(ContentType.Inbox), FileHelper.GetConsolidatedFiles(selectedFiles), False)

                  ' A new playlist gets no name, while export passes the parameters string as the
                  ' name and sets the export flag.
                  Case ApplicationCommand.SendToNewPlaylist : MusicBeeMain.SendSelectedFilesToNewPlaylist(Nothing, selectedFiles, False)
                  Case ApplicationCommand.PlaylistExport : MusicBeeMain.SendSelectedFilesToNewPlaylist(CStr(parameters), selectedFiles, True)
                  ' parameters must be a PlaylistInfo, and its content location is the target the
                  ' files are added to.
                  Case ApplicationCommand.SendToPlaylistAdd : MusicBeeMain.SendFilesToPlaylist(DirectCast(parameters, PlaylistInfo).ContentLocation, selectedFiles, Nothing)

                  Case ApplicationCommand.SendToFolderMove : MusicBeeMain.SendFilesToFolder(selectedFiles, False)
                  Case ApplicationCommand.SendToFolderCopy : MusicBeeMain.SendFilesToFolder(selectedFiles, True)
                  Case ApplicationCommand.SendToReplaceFileSelectSource : MusicBeeMain.ReplaceInFolder(selectedFiles, False)
                  Case ApplicationCommand.SendToReplaceFileSelectTarget : MusicBeeMain.ReplaceInFolder(selectedFiles, True)

                  ' Tool indices are zero-based from the first tool. For example,
                  ' SendToExternalTool3 gives index 2.
                  Case ApplicationCommand.SendToExternalTool1 To ApplicationCommand.SendToExternalTool8 : InvokeExternalTool(CInt(commandId - ApplicationCommand.SendToExternalTool1), selectedFiles)
                  Case ApplicationCommand.SendToAutoDj : PlayManager.AutoDj.Start(selectedFiles)
                  Case ApplicationCommand.SendToClipboard : SendToClipboard(selectedFiles)
                  Case ApplicationCommand.SendToActivePlaylist : MusicBeeMain.SendSelectedFilesToActivePlaylist(selectedFiles)
                  Case ApplicationCommand.SendToActiveDevice : MusicBeeMain.SendSelectedFilesToActiveDevice(selectedFiles)

                  Case ApplicationCommand.DeviceCopySelectedFiles
                     ' The device id comes only from parameters here, with no fallback to the
                     ' current tab.
                     MusicBeeMain.SynchroniseFilesToDevice(StorageManager.GetStorageByDeviceId(CStr(parameters)), selectedFiles)

               End Select

            ' Reached by commands no earlier case named, including plugin ids and file commands
            ' that need a strict selection.
            Case Else

               Select Case commandId

                  ' Without caller files, the window plays its own panel shuffled. With caller
                  ' files, those files are played shuffled directly.
                  Case ApplicationCommand.PlaybackPlayAllInPanelShuffled : If selectedFiles Is Nothing Then dialog.InvokeCommand(commandId, parameters, Nothing) Else PlayManager.PlayFilesShuffled(selectedFiles, Nothing, Nothing, False)

                  Case ApplicationCommand.ViewLayoutArtwork, ApplicationCommand.ViewLayoutArtists, ApplicationCommand.ViewLayoutAlbumAndTracks, ApplicationCommand.ViewLayoutTrackDetails, ApplicationCommand.ViewNowPlayingTrackFinder, ApplicationCommand.ViewResetTrackBrowser, ApplicationCommand.ViewResetThumbBrowser, ApplicationCommand.ViewToggleShowHeaderBar, ApplicationCommand.ViewToggleLeftPanel, ApplicationCommand.ViewToggleRightPanel, ApplicationCommand.ViewToggleLeftMainPanel, ApplicationCommand.ViewToggleRightMainPanel, ApplicationCommand.ViewToggleAzBar, ApplicationCommand.ViewLayoutJukebox, ApplicationCommand.ViewToggleShowUpcomingTracks, ApplicationCommand.ViewToggleNowPlayingBar, ApplicationCommand.ViewToggleVisualiser, ApplicationCommand.ViewVisualiserToggleFullScreen, ApplicationCommand.FileNewTab, ApplicationCommand.FileCloseTab, ApplicationCommand.ViewFilesToEdit, ApplicationCommand.FileCreateLibrary, ApplicationCommand.EditCustomSearch, ApplicationCommand.GeneralReload, ApplicationCommand.DeviceSafelyRemove, ApplicationCommand.GeneralSetFilter, ApplicationCommand.GeneralResetFilters, ApplicationCommand.GeneralGotoSearch, ApplicationCommand.GeneralToggleSearchScope, ApplicationCommand.SetMainPanelLayout
                     ' These view, tab, filter and search commands belong to the window and
                     ' receive no files.
                     dialog.InvokeCommand(commandId, parameters, Nothing)

                  Case Else

                     ' Negative command ids belong to plugins. The handler is called with the
                     ' target window as sender, and the command ends here whether or not a handler
                     ' was found, before any file check.
                     If commandId < 0 Then

                        'call plugin function
                        Dim handler = PluginManager.GetCommandHandler(CInt(commandId))
                        If handler IsNot Nothing Then handler.Invoke(dialog, EventArgs.Empty)
                        Return
                     End If

                     ' The remaining commands need an explicit selection, with no fallback to
                     ' displayed files. Without one, the zero-count error is shown.
                     If selectedFiles Is Nothing AndAlso Not dialog.TryGetFiles(FileSelectMode.SelectedFiles, focusedGrid, location, selectedFiles) Then
                        ConfirmationDialog.ShowError(StringHelper.GetCountPrompt(ItemType.SelectedFile, 0))
                        Return
                     End If

                     Select Case commandId

                        ' The album of the (first) selected track, in album order.
                        Case ApplicationCommand.PlaybackPlayAlbumNow : PlayManager.PlayFilesNow(FileManager.GetAlbumFiles(selectedFiles(0)), location)

                        '
                        '  RATINGS
                        '
                        Case ApplicationCommand.PlaybackToggleSkip
                           ' Each selected index is toggled on its own: an index absent from the
                           ' skip list (GetSkipIndexOf gives -1) is added, and one present is
                           ' removed. A mixed selection therefore flips each track rather than
                           ' setting them all alike.
                           Dim indices = focusedGrid.GetSelectedIndices(SelectedIndexType.SourceFileIndex)
                           For Each index In indices
                              If PlayManager.GetSkipIndexOf(index) = -1 Then
                                 PlayManager.SkipAdd(New Integer() {index})
                              Else
                                 PlayManager.SkipRemove(New Integer() {index})
                              End If
                           Next
                        ' Same rating scale as for the playing track: None gives -1, and
                        ' RatingSelectedFiles0 to 5 give 0 to 50.
                        Case ApplicationCommand.RatingSelectedFilesNone : SetFileRating(selectedFiles, parameters, -1)
                        Case ApplicationCommand.RatingSelectedFiles0 To ApplicationCommand.RatingSelectedFiles5 : SetFileRating(selectedFiles, parameters, CInt(commandId - ApplicationCommand.RatingSelectedFiles0) * 10)
                        Case ApplicationCommand.RatingSelectedFilesTickDown : SetFileRating(selectedFiles, -0.5F)
                        Case ApplicationCommand.RatingSelectedFilesTickUp : SetFileRating(selectedFiles, 0.5F)
                        Case ApplicationCommand.RatingSelectedFilesToggleLove : ToggleLoveBan(selectedFiles, True)
                        Case ApplicationCommand.RatingSelectedFilesToggleBan : ToggleLoveBan(selectedFiles, False)

                        '
                        '  EDIT & TAGGING
                        '
                        Case ApplicationCommand.EditOpenTagInspector : DialogWindows.OpenTagInspector(selectedFiles)
                        Case ApplicationCommand.EditCropSelectedFiles : CropSelectedFiles(selectedFiles, location)

                        ' The rescan is driven by the FolderLocation in parameters, or
                        ' FolderLocation.Empty. The selected files are not passed to it.
                        Case ApplicationCommand.ToolsRescan : RescanSelectedFiles(If(parameters Is Nothing, FolderLocation.Empty, DirectCast(parameters, FolderLocation)))
                        Case ApplicationCommand.SendToOrganisedFolder : DialogWindows.OpenFileOrganiser(selectedFiles, False)
                        Case ApplicationCommand.SendToOrganisedFolderCopy : DialogWindows.OpenFileOrganiser(selectedFiles, True)
                        ' The external audio editor is opened only when exactly one file is
                        ' selected. Any other count does nothing.
                        Case ApplicationCommand.SendToExternalAudioEditor : If selectedFiles.Count = 1 Then InvokeExternalEditor(selectedFiles(0))
                        Case ApplicationCommand.ToolsTagSearchAndReplace : DialogWindows.OpenTagSearchAndReplace(selectedFiles)
                        Case ApplicationCommand.ToolsAutoNumber : DialogWindows.OpenAutoNumberManager(selectedFiles)

                        Case ApplicationCommand.ToolsAutoTagAlbum : DialogWindows.OpenAutoTagger(selectedFiles, AutoTagMode.Album)
                        ' Auto-tagging all tags and only missing tags both open the tagger in
                        ' UpdateTags mode.
                        Case ApplicationCommand.ToolsAutoTagAll, ApplicationCommand.ToolsAutoTagMissingTags : DialogWindows.OpenAutoTagger(selectedFiles, AutoTagMode.UpdateTags)
                        Case ApplicationCommand.ToolsAutoTagInfer : DialogWindows.OpenAutoTagger(selectedFiles, AutoTagMode.InferTags)
                        Case ApplicationCommand.ToolsAutoTagMissingPictures : DialogWindows.OpenAutoTagger(selectedFiles, AutoTagMode.MissingPictures)
                        Case ApplicationCommand.ToolsAutoTagMissingLyrics : DialogWindows.OpenAutoTagger(selectedFiles, AutoTagMode.MissingLyrics)
                        Case ApplicationCommand.ToolsAutoTagUsingTagCloud : DialogWindows.OpenAutoTagger(selectedFiles, AutoTagMode.TagCloudReplacement)
                        Case ApplicationCommand.ToolsTagCapitalise : CapitaliseTags(selectedFiles)

                        ' The two flags choose which counter to reset: play count for the first
                        ' command, skip count for the second.
                        Case ApplicationCommand.ToolsTagResetPlayCount : ResetFilePlayCounters(selectedFiles, True, False)
                        Case ApplicationCommand.ToolsTagResetSkipCount : ResetFilePlayCounters(selectedFiles, False, True)

                        Case ApplicationCommand.EditRemoveTags : OpenTagRemover(selectedFiles)

                        Case ApplicationCommand.ViewShowFullSizeArtwork : DialogWindows.ShowSelectedArtwork(selectedFiles)
                        Case ApplicationCommand.WebDownloadNow : DownloadSelectedFiles(selectedFiles, location)
                        ' The first selected file's Wikipedia page, or (+1 to +10) the custom web link
                        ' of that number, in the browser.
                        Case ApplicationCommand.WebOpenLink0SelectedFile To ApplicationCommand.WebOpenLink0SelectedFile + EnvironmentConfiguration.Internet.CustomWebLinkCount + 1
                           ' Offset 0 opens Wikipedia. Offset n from 1 upward maps to Custom1 - 1
                           ' + n, so offset 1 gives Custom1 and offset 3 gives Custom3. The link
                           ' is built from the first selected file.
                           OpenWebLinkMenuItems.OpenWebLink(selectedFiles(0), If(commandId = ApplicationCommand.WebOpenLink0SelectedFile, WebHost.Wikipedia, CType(WebHost.Custom1 - 1 + (commandId - ApplicationCommand.WebOpenLink0SelectedFile), WebHost)))
                        ' Any other file command is handed to the window together with the
                        ' selected files.
                        Case Else : dialog.InvokeCommand(commandId, parameters, selectedFiles)

                     End Select

                     Return
               End Select
               Return

         End Select


      End Sub


   End Class


End Class
