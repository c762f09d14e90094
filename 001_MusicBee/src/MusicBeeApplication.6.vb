' Shared command handlers behind menu items, hotkeys and player events: they change skins,
' rescans, bookmarks, the clipboard, playlists, ratings, podcast episode flags, downloads,
' lock-down mode and device sync. Most handlers read or write Settings, do their work through
' managers such as PlayManager, FileManager, SubscriptionManager and DownloadManager, and then
' raise a MusicBeeMain notification so the views refresh. Skin and border changes call IsCloseOk
' first, because they save a setting and then restart the application. When a StaticPlaylist is
' passed in, the playlist handlers work on the Now Playing list and rebuild it through
' SetNowPlayingList, which keeps the current track selected. Bookmark state lives in
' BookmarksManager and is kept in step by SetBookmark and the play start and stop event handlers.
Imports System.Text
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend Class MusicBeeApplication

    Partial Public Class Commands

        ''' <summary>
        ''' Returns False as soon as either tag editor save reports Cancel, so the caller must abort
        ''' its close or restart. The dialog-window editor is checked before the main window's
        ''' editor, and the main one is never asked if the first cancels. Both calls receive the
        ''' negation of allowUserPrompt.
        ''' </summary>
        Public Shared Function IsCloseOk(allowUserPrompt As Boolean) As Boolean
            If DialogWindows.SaveTagEditorFileIfDirty(Not allowUserPrompt) = DialogResult.Cancel Then Return False
            If MusicBeeMain.SaveTagEditorFileIfDirty(Not allowUserPrompt) = DialogResult.Cancel Then Return False

            Return True
        End Function

        Private Shared Sub ToggleSkinBorders()
            ' With tabs in the caption bar or separate command buttons, only skinned borders are
            ' allowed. The error is shown only when borders are currently skinned, because that is
            ' the case where this toggle would turn native borders on.
            If Settings.PanelConfiguration.MainForm.EffectiveTabsInCaptionBar _
                OrElse Settings.PanelConfiguration.MainForm.CommandButtonsDock = CommandButtonsDock.Separate Then
                If Not Settings.GuiSettings.EffectiveUseNativeWindowBorders Then
                    ConfirmationDialog.ShowError(
                        Localisation.GetTranslation("Main.msg.Wbmbswtoc", "Window borders must be skinned when tabs or command buttons are docked in the caption bar"))
                    Return
                End If
            End If

            ' The new border setting is applied only by the restart, so pending tag edits must be
            ' saved or discarded first. A cancel leaves the setting unchanged.
            If Not IsCloseOk(allowUserPrompt:=True) Then Return
            Settings.GuiSettings.UseNativeWindowBorders = Not Settings.GuiSettings.EffectiveUseNativeWindowBorders
            Shutdown.RestartApplication()
        End Sub

        Private Shared Sub SelectSkin(skinName As String)
            If Not IsCloseOk(allowUserPrompt:=True) Then Return
            Try
                ' The skin name is stored before the restart so that the restarted application
                ' loads it. Any exception from either step is logged and then shown with its full
                ' details under the skin name.
                Settings.GuiSettings.SkinFilename = skinName
                Shutdown.RestartApplication()
            Catch ex As Exception
                ErrorHandler.LogError(ex)
                ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Main.msg.Utls", "Unable to load skin: {0}"), skinName) _
                    & Environment.NewLine _
                    & Environment.NewLine _
                    & ex.ToString)
            End Try
        End Sub

        Public Shared Sub RescanAllFiles()
            ' The prompt defaults to No, so a plain Enter does not start a library-wide rescan.
            If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question,
                                              Localisation.GetTranslation("Main.msg.CReafintml", "CONFIRMATION: Rescan all files in the music library?"),
                                              MessageBoxButtons.YesNo,
                                              DialogResult.No) = DialogResult.Yes Then
                ' An empty folder with no file list asks for a full rescan. Completion is routed
                ' to RescanSelectedFilesCompleted, the same handler the selective rescans use.
                FileHelper.RescanFiles(FolderLocation.Empty,
                                       Nothing,
                                       True,
                                       AddressOf RescanSelectedFilesCompleted)
            End If
        End Sub

        Private Shared Sub RescanSelectedFiles(Optional sourceFolder As FolderLocation = Nothing)
            ' A given folder is rescanned as a whole. Without one, the current selection is used,
            ' and nothing happens when GetFiles returns Nothing.
            If Not sourceFolder.IsEmpty Then
                FileHelper.RescanFiles(sourceFolder,
                                       Nothing,
                                       False,
                                       AddressOf RescanSelectedFilesCompleted)
            Else
                Dim files As List(Of MediaFile) = GetFiles(FileSelectMode.SelectedFiles)
                If files IsNot Nothing Then
                    FileHelper.RescanFiles(FolderLocation.Empty,
                                           files,
                                           True,
                                           AddressOf RescanSelectedFilesCompleted)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs when the rescan task ends. If the task's result is Boolean True, all content is
        ''' invalidated, so every view reloads. Otherwise only the files passed in as the task's
        ''' parameters are reported as updated. The status text is set in either case.
        ''' </summary>
        Private Shared Sub RescanSelectedFilesCompleted(sender As TaskManager.TaskThread, normalCompletion As Boolean)
            Dim files As List(Of MediaFile) = DirectCast(sender.Parameters, List(Of MediaFile))
            If TypeOf sender.Results Is Boolean AndAlso DirectCast(sender.Results, Boolean) Then
                MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation)
            Else
                OnNotifyFilesUpdated(files, TagCode.None, False)
            End If
            MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Main.msg.FiScHaCom", "File rescan has completed")
        End Sub

        Private Shared Sub SetBookmark(file As MediaFile, playPosition As TimePoint)

            ' A Nothing file means "close any open bookmark at time zero", which is how the play
            ' start and stop handlers end a bookmark.
            If file Is Nothing Then
                'existing bookmark
                If BookmarksManager.IsBookmarkStarted Then
                    'end the bookmark
                    MusicBeeMain.StatusActivityText = ""
                    BookmarksManager.EndBookmark(TimePoint.Zero)
                End If
            Else
                'new bookmark
                'if this is actually a bookmark of a bookmarked track, base the time on the bookmarked start-time
                Dim playbackStartTime As Integer
                ' A track that was itself created from a bookmark carries its start offset in
                ' PlaybackStartTime. For example, a tag of 30000 and a position of 5000 ms give a
                ' stored position of 35000 ms in the source file.
                If Integer.TryParse(file.GetTagValue(TagCode.PlaybackStartTime), playbackStartTime) Then
                    playPosition.MilliSeconds += playbackStartTime
                End If

                ' The command toggles: a second call while a bookmark is open ends it at the
                ' current position, and a first call starts one.
                If BookmarksManager.IsBookmarkStarted Then
                    'if there is already a bookmark
                    MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Main.msg.BookmEnd", "Bookmark completed")
                    BookmarksManager.EndBookmark(playPosition)
                Else
                    'no existing bookmark
                    If file IsNot Nothing Then
                        MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Main.msg.BookmStart", "Bookmark started...")
                        'start a bookmark
                        BookmarksManager.StartBookmark(file, playPosition)
                    End If
                End If

                ' The bookmarks view is refreshed after both starting and ending a bookmark from a
                ' file.
                MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation(ContentType.Bookmarks))
            End If
        End Sub

        Private Shared Sub SendToClipboard(files As IList(Of MediaFile))
            ' Lines are joined with newlines, and a separator is added only once some text exists.
            ' If the clipboard line format has no rules, nothing is appended and the clipboard is
            ' simply cleared.
            Dim sb = New StringBuilder(4096)

            For Each file In files
                If sb.Length > 0 Then
                    sb.Append(Environment.NewLine)
                End If

                If Settings.EnvironmentConfiguration.ClipboardTrackInfoLine.Rules.Length > 0 Then
                    sb.Append(Settings.EnvironmentConfiguration.ClipboardTrackInfoLine.GetFormatedValue(file))
                End If
            Next

            ' Clipboard.SetText rejects an empty string, so an empty result clears the clipboard
            ' instead.
            If sb.Length = 0 Then
                Clipboard.Clear()
                Return
            End If

            ' If setting the text throws (for example, when another process holds the clipboard),
            ' the clipboard is cleared so that no stale text remains.
            Try
                Clipboard.SetText(sb.ToString())
            Catch
                Clipboard.Clear()
            End Try
        End Sub

        Private Shared Sub ClearPlaylist(playlist As PlaylistInfo)
            ' For the Now Playing list, an empty list with index -1 leaves no current track. A
            ' saved playlist is overwritten with no files, and its removal is then announced so
            ' the views drop the rows.
            If TypeOf playlist Is StaticPlaylist Then
                PlayManager.SetPlaylist(New MediaFile() {}, -1, New ContentLocation)
            ElseIf playlist IsNot Nothing Then
                playlist.Save(Nothing)
                MusicBeeMain.OnNotifyFilesRemoved(playlist.ContentLocation, Nothing, True)
            End If
        End Sub

        Private Shared Sub ClearNowPlayingList()
            PlayManager.ClearPlaylist()
        End Sub

        Private Shared Sub ClearNowPlayingBeforeSelected()
            ' Only the first returned index is used: everything before it is removed, so the
            ' selection becomes the head of the list. For example, a first index of 3 removes
            ' entries 0 to 2.
            Dim selectedIndexes = DirectCast(ActiveWindow, MusicBeeParentWindow).GetSelectedIndices(SelectedIndexType.SourceFileIndex)
            If selectedIndexes.Length > 0 Then
                Dim files = New List(Of MediaFile)(PlayManager.NowPlayingList)
                files.RemoveRange(index:=0, count:=selectedIndexes(0))
                SetNowPlayingList(files)
            End If
        End Sub

        Private Shared Sub ShufflePlaylist(playlist As PlaylistInfo, shuffle As Boolean)
            ' Playlists other than Now Playing are shuffled by the main window's display. For Now
            ' Playing, a False shuffle does nothing.
            If Not TypeOf playlist Is StaticPlaylist Then
                MusicBeeMain.ShuffleFiles(shuffle)
            Else
                If shuffle Then
                    ' Builds a random, track-level shuffle of the Now Playing list just to read
                    ' back the shuffled order. The playing track stays current at its new place.
                    Dim shuffledList = New PlayingListManager(PlayManager.NowPlayingList, True, ShuffleMode.Random, 0.0, ShuffleByMode.Track, RepeatMode.None)
                    ' SetNowPlayingList looks up the playing track by its identifier in the
                    ' shuffled order, so playback carries on from that track's new position.
                    Dim files = shuffledList.GetAllFiles
                    SetNowPlayingList(files)
                End If
            End If
        End Sub

        Private Shared Sub UpdatePlaylistOrder(playlist As PlaylistInfo)
            If playlist Is Nothing Then Return
            ' The order currently shown on screen is what gets saved or applied.
            Dim files = MusicBeeMain.GetFiles(FileSelectMode.DisplayedFiles)
            If Not TypeOf playlist Is StaticPlaylist Then
                playlist.Save(files)
                MusicBeeMain.OnNotifyContentInvalidated(playlist.ContentLocation)
            Else
                ' Same lookup as in SetNowPlayingList: the playing track's new index in the
                ' displayed order, or -1 if it is absent or nothing is playing.
                Dim currentMedia = Player.CurrentMedia
                Dim trackIndex = -1
                If currentMedia IsNot Nothing Then
                    Dim trackId = currentMedia.UniqueIdentifier
                    For n = 0 To files.Count - 1
                        If files(n).UniqueIdentifier = trackId Then
                            trackIndex = n
                            Exit For
                        End If
                    Next
                End If

                PlayManager.SetPlaylist(files, trackIndex, New ContentLocation)
            End If
        End Sub

        Private Shared Sub RemoveDeadFilesFromPlaylist(playlist As PlaylistInfo)
            Try
                If TypeOf playlist Is StaticPlaylist Then
                    ' A throwaway StaticPlaylist is filled from Now Playing just to use its
                    ' dead-link removal. The list is replaced only when something was actually
                    ' removed.
                    playlist = New StaticPlaylist()
                    playlist.AddFiles(PlayManager.NowPlayingList)
                    If playlist.RemoveDeadLinks > 0 Then
                        SetNowPlayingList(playlist.GetFiles(SortOrder.None))
                    End If
                ElseIf playlist IsNot Nothing Then
                    Dim removedCount = playlist.RemoveDeadLinks
                    ' Only saved playlists report a status message, and it reports the count even
                    ' when that count is zero.
                    If removedCount > 0 Then MusicBeeMain.OnNotifyFilesRemoved(playlist.ContentLocation, Nothing, True)

                    MusicBeeMain.StatusActivityText = String.Format(Localisation.GetTranslation("Main.msg.{0filesrem", "{0} removed"), StringHelper.GetCountPrompt(ItemType.File, removedCount))
                End If
            Catch ex As Exception
                ErrorHandler.ReportError(ex, Nothing)
            End Try
        End Sub

        Private Shared Sub RemoveDuplicateFilesFromPlaylist(playlist As PlaylistInfo)
            If playlist Is Nothing Then Return
            Try
                Dim removedCount As Integer
                If TypeOf playlist Is StaticPlaylist Then
                    ' This uses the same copy-and-filter approach as dead-link removal. Here the
                    ' status count is shown for both Now Playing and saved playlists.
                    playlist = New StaticPlaylist()
                    playlist.AddFiles(PlayManager.NowPlayingList)
                    removedCount = playlist.RemoveDuplicates
                    If removedCount > 0 Then SetNowPlayingList(playlist.GetFiles(SortOrder.None))
                Else
                    removedCount = playlist.RemoveDuplicates
                    If removedCount > 0 Then MusicBeeMain.OnNotifyFilesRemoved(playlist.ContentLocation, Nothing, True)
                End If
                MusicBeeMain.StatusActivityText = String.Format(Localisation.GetTranslation("Main.msg.{0filesrem", "{0} removed"), StringHelper.GetCountPrompt(ItemType.DuplicateFile, removedCount))
            Catch ex As Exception
                ErrorHandler.ReportError(ex, Nothing)
            End Try
        End Sub

        Private Shared Sub CropSelectedFiles(files As List(Of MediaFile), origin As ContentLocation)
            ' Now Playing is cropped at once, without a prompt. Smart and radio playlists, and any
            ' other origin, are left untouched.
            If origin.Type = ContentType.NowPlaying Then
                SetNowPlayingList(files)
            ElseIf origin.Type = ContentType.Playlist AndAlso Not (File.IsSmartPlaylist(origin.Url) OrElse File.IsRadioPlaylist(origin.Url)) Then
                Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(origin.Url)
                If playlist IsNot Nothing Then
                    If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question,
                                                    Localisation.GetTranslation("Main.msg.CCtpttsf", "CONFIRMATION: Crop the playlist to the selected files?"),
                                                    MessageBoxButtons.YesNo,
                                                    DialogResult.No) = DialogResult.Yes Then
                        ' Saving with the given files overwrites the playlist, so only the
                        ' selection remains. The removal notification then refreshes its view.
                        playlist.Save(files)
                        MusicBeeMain.OnNotifyFilesRemoved(playlist.ContentLocation, Nothing, True)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Keeps the playing track current in the new list. Its index is found by comparing
        ''' UniqueIdentifier; for example, if the playing track is now the fourth entry, the index
        ''' is 3. With no match, or nothing playing, -1 is passed.
        ''' </summary>
        Private Shared Sub SetNowPlayingList(files As List(Of MediaFile))
            Dim trackIndex = -1
            Dim currentMedia = Player.CurrentMedia
            If currentMedia IsNot Nothing Then
                Dim trackId = currentMedia.UniqueIdentifier
                For n = 0 To files.Count - 1
                    If files(n).UniqueIdentifier = trackId Then
                        trackIndex = n
                        Exit For
                    End If
                Next
            End If
            PlayManager.SetPlaylist(files, trackIndex, New ContentLocation)
        End Sub

        Private Shared Sub Player_PlayStarted(file As MediaFile)
            ' Starting any track closes an open bookmark at time zero through SetBookmark's
            ' Nothing path.
            If BookmarksManager.IsBookmarkStarted Then
                SetBookmark(Nothing, TimePoint.Zero)
            End If
        End Sub

        Private Shared Sub PlayManager_PlayStopped(file As MediaFile, stopPosition As TimePoint, playFailed As Boolean)
            If BookmarksManager.IsBookmarkStarted Then
                SetBookmark(Nothing, TimePoint.Zero)
            End If

            ' The text is compared with the same translation that Player_StopAfterCurrentChanged
            ' sets, so only that message (or a bookmark status) is cleared when playback stops.
            If BookmarksManager.IsBookmarkStarted OrElse MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Main.msg.PlaSTAC", "Playback will stop after the current track ends") Then
                MusicBeeMain.StatusActivityText = ""
            End If
        End Sub

        Private Shared Sub Player_StopAfterCurrentChanged()
            MusicBeeMain.StatusActivityText = If(Player.StopAfterCurrent,
                Localisation.GetTranslation("Main.msg.PlaSTAC", "Playback will stop after the current track ends"), "")
        End Sub

        Private Shared Sub CdManager_CdMediaStatusChange(e As CdMediaStatusChangeEventArgs)
            ' Only insertion is handled: when auto-rip is enabled, the ripper opens for the drive
            ' that raised the event.
            Select Case e.EventType
                Case CdMediaStatusChangeType.CdInserted
                    If Settings.RipSettings.AutoRipOnInsert Then DialogWindows.OpenCdRipper(e.Drive)
            End Select
        End Sub

        Private Shared Sub CdArtDisplay_RatingChanged(file As MediaFile, rating As Integer)
            ' The single file is wrapped in an array so that the shared file-update notification
            ' refreshes its rating field.
            OnNotifyFilesUpdated({file}, TagCode.Rating, False)
        End Sub

        Private Shared Sub ToggleDsp()
            ' Turning DSP off disables every effect. Turning it on restores the last active set,
            ' and if none was recorded, the equaliser window opens so the user can choose one.
            If Settings.PlayerSettings.Dsp.DspEnabled Then
                Player.UpdateAllDsp(False)
                Player.OnEqualiserEnabledChanged()
            Else
                If Settings.PlayerSettings.Dsp.DspLastActive.Count = 0 Then
                    'no last active - open the DSP window allowing the user to enabled one
                    DialogWindows.ToggleEqualiserWindow()
                Else
                    Player.UpdateAllDsp(True)
                    Player.OnEqualiserEnabledChanged()
                End If
            End If
        End Sub

        Private Shared Sub CloseCustomView()
            If PluginManager.PluginApplicationPanel IsNot Nothing Then
                ' The panel's Tag holds the owning Plugin. It is closed with StopNoUnload, so the
                ' plugin stays loaded.
                DirectCast(PluginManager.PluginApplicationPanel.Tag, Plugin).Close(PluginCloseReason.StopNoUnload)
            End If
        End Sub

        Public Shared Sub ToggleLockDownMode()
            If Not Settings.EnvironmentSettings.ApplicationLocked Then
                'trying to lock
                If ActiveWindow.OwnedForms.Length > 0 Then
                    ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.Yhdwo-pctf", "You have dialog windows open - please close them first."))
                    Return
                End If

                'Try to get a password to lock with if one didn't already exist
                'If user cancels here then don't lock after all
                Using settingsDlg = New LockSettingsDialog()
                    If settingsDlg.ShowDialog(ActiveWindow) <> DialogResult.OK Then Return
                End Using
            ElseIf Not String.IsNullOrEmpty(Settings.EnvironmentConfiguration.ApplicationLock.Password) Then
                'trying to unlock - if a password was used when previously locking
                Using settingsDlg = New LockSettingsDialog()
                    settingsDlg.UnlockOnly = True
                    If settingsDlg.ShowDialog(ActiveWindow) <> DialogResult.OK Then Return
                End Using
            End If

            ' The flag is flipped only after the checks above pass, and the main menu is hidden in
            ' both directions.
            Settings.EnvironmentSettings.ApplicationLocked = Not Settings.EnvironmentSettings.ApplicationLocked
            MusicBeeMain.SetMainMenuVisibility(False, Nothing)

            ' Only lock modes at or above ApplicationOnly also lock the main window and block
            ' Alt+Tab. The same test undoes both on unlock.
            If Settings.EnvironmentConfiguration.ApplicationLock.LockMode >= ApplicationLockMode.ApplicationOnly Then
                If Settings.EnvironmentSettings.ApplicationLocked Then
                    MainWindow.SetLockDown(True)
                    KeyboardHandler.DisableAltTab = True
                Else
                    MainWindow.SetLockDown(False)
                    KeyboardHandler.DisableAltTab = False
                End If
            End If
        End Sub

        Private Shared Sub SetFileRating(files As IList(Of MediaFile), parameter As Object, rating As Integer)
            ' The parameter is the rated field from a rating menu, or Nothing from a hotkey. Any
            ' value other than RatingAlbum is treated as the track rating.
            Dim ratingField = If(CType(parameter, TagCode) = TagCode.RatingAlbum, TagCode.RatingAlbum, TagCode.Rating)
            ' Track ratings go through FileManager.SaveRating one file at a time.
            If ratingField = TagCode.Rating Then
                For n = 0 To files.Count() - 1
                    FileManager.SaveRating(files(n), rating)
                Next

            Else
                ' Album ratings are written straight into the tag while the file is locked. All
                ' files share one undo batch and are saved in a single SaveFiles call.
                Dim saveInfo As FileSaveInformation() = New FileSaveInformation(files.Count() - 1) {}
                Dim batchId = TagUndoManager.GetNextBatchId(Fields.GetDisplayTitle(ratingField))
                For n = 0 To files.Count() - 1
                    Dim file = files(n)
                    Dim info = New FileSaveInformation(file, batchId, True)
                    SyncLock file
                        file(ratingField) = rating.ToString
                    End SyncLock
                    info.UpdatedFields = {ratingField}
                    info.ShowFilesUpdatedCount = True
                    saveInfo(n) = info
                Next

                FileManager.SaveFiles(saveInfo, True)
            End If

            ' Listeners are told which field changed, so views refresh either the track or the
            ' album rating.
            OnNotifyFilesUpdated(files, ratingField, False)
        End Sub

        ''' <summary>
        ''' Steps the rating by increment * 20 on a 0 to 100 scale where -1 means unrated. All files
        ''' share one undo batch and are saved together.
        ''' </summary>
        Private Shared Sub SetFileRating(files As IList(Of MediaFile), increment As Single)
            Dim saveInfo As FileSaveInformation() = New FileSaveInformation(files.Count() - 1) {}
            Dim batchId = TagUndoManager.GetNextBatchId(Fields.GetDisplayTitle(TagCode.Rating))
            For n = 0 To files.Count() - 1
                Dim file = files(n)
                Dim info = New FileSaveInformation(file, batchId, True)
                SyncLock file
                    ' An unrated file always jumps to 50, whatever the increment. For a rated
                    ' file, 90 plus an increment of 1 gives 110, which is clamped to 100; 10 with
                    ' an increment of -1 gives -10, which becomes -1 (unrated).
                    If file.Rating = -1 Then
                        file.Rating = 50
                    Else
                        file.Rating += CInt(increment * 20)
                        If file.Rating < 0 Then
                            file.Rating = -1
                        ElseIf file.Rating > 100 Then
                            file.Rating = 100
                        End If
                    End If
                End SyncLock

                info.UpdatedFields = {TagCode.Rating}
                ' The updated-files count is shown only when ratings are stored in the files'
                ' metadata.
                info.ShowFilesUpdatedCount = Settings.TaggingSettings.MetaData.StoreRatings
                saveInfo(n) = info
            Next

            FileManager.SaveFiles(saveInfo, True)
            OnNotifyFilesUpdated(files, TagCode.Rating, False)
        End Sub

        Public Shared Sub ToggleLoveBan(files As IList(Of MediaFile), love As Boolean)
            ' A single radio station row cannot be loved or banned. Everything else is handed to a
            ' background task, and this method returns without waiting for it.
            If files.Count = 1 AndAlso files(0).IsRadioStation Then
                ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Opmtcblntr", "Only playing music tracks can be loved, not the radio station itself - click the love icon on the player control panel"))
                Return
            End If
            Task.Factory.StartNew(Sub() Commands.SetLoveBanStatus(files, love))
        End Sub

        Public Shared Sub SetDontDeleteEpisode(files As List(Of MediaFile), dontDelete As Boolean)
            Dim updated As Boolean = False
            ' Each element must be a PodcastEpisode, since the loop variable casts every item.
            ' Only downloaded episodes that have a Guid and a different flag value are changed.
            For Each file As PodcastEpisode In files
                If file.Guid IsNot Nothing AndAlso file.IsDownloaded AndAlso file.DoNotDelete <> dontDelete Then
                    file.DoNotDelete = dontDelete
                    updated = True
                    SubscriptionManager.UpdateEpisode(file)
                    FileManager.UpdateCache(file)
                End If
            Next

            ' Subscriptions are saved once, after the loop, and only if at least one episode
            ' changed.
            If updated Then
                SubscriptionManager.Save()
            End If
        End Sub

        Public Shared Sub ToggleEpisodeListened(files As List(Of MediaFile), listened As Boolean)
            Dim updated As Boolean = False
            For Each file As MediaFile In files
                If TypeOf file Is PodcastEpisode Then
                    Dim episode As PodcastEpisode = DirectCast(file, PodcastEpisode)
                    ' Non-episodes and episodes already in the requested state are skipped.
                    If episode.Guid IsNot Nothing AndAlso episode.IsDownloaded AndAlso episode.HasBeenPlayed <> listened Then
                        episode.HasBeenPlayed = listened
                        If listened Then
                            ' Marking an episode listened adds one play. Marking it unlistened
                            ' leaves the play count as it is.
                            episode.PlayCount += 1US
                        End If
                        updated = True
                        SubscriptionManager.UpdateEpisode(episode)
                        FileManager.UpdateCache(episode)
                    End If
                End If
            Next

            If updated Then
                SubscriptionManager.Save()
                ' The podcasts panel is reloaded only when something changed, after the
                ' subscriptions are saved.
                MusicBeeMain.ReloadPodcastsPanel(Nothing)
            End If
        End Sub

        Private Shared Sub LocateInWindowsExplorer(url As Url, selectedFiles As List(Of MediaFile))
            ' With no URL, the first selected file is located. With neither, nothing happens.
            If url.IsEmpty Then
                If selectedFiles Is Nothing OrElse selectedFiles.Count = 0 Then
                    Return
                Else
                    url = selectedFiles(0).Url
                End If
            End If

            ' Web URLs have no local folder to show. For local paths, a shell item ID list is
            ' built from the path, Explorer opens the folder with that item selected, and the list
            ' is freed afterwards.
            If url.Scheme <> UrlScheme.Web Then
                Dim pidl = ILCreateFromPath(CStr(url))
                SHOpenFolderAndSelectItems(pidl, 0, Nothing, 0)
                ILFree(pidl)
            End If
        End Sub

        Private Shared Sub DownloadSelectedFiles(files As List(Of MediaFile), origin As ContentLocation)
            ' While any selected file is downloading, the command acts as a cancel: each file with
            ' a numeric temp job id whose job has not completed is dequeued, and no new downloads
            ' start.
            If DownloadManager.IsAnyFilesDownloading(files) Then
                For Each file In files
                    Dim jobId As Integer
                    If Int32.TryParse(file(TagCode.FileTempId), jobId) AndAlso DownloadManager.GetJobStatus(jobId) <> DownloadState.Completed Then
                        DownloadManager.RemoveQueuedJob(jobId)
                    End If
                Next
                Return
            Else
                For Each file In files
                    ' One SoundCloud file without a download URL aborts the whole request.
                    If file.Alert = MediaFileAlert.SoundCloudIndicator AndAlso file(TagCode.FileDownloadUrl).Length = 0 Then
                        'file hasn't been processed yet
                        Return
                    End If
                Next
            End If

            Dim targetType As DownloadTargetContentType
            ' The origin view decides where downloads go. Other views fall back to the
            ' DownloadSaveTo setting.
            Select Case origin.Type
                Case ContentType.Music
                    targetType = DownloadTargetContentType.Library
                Case ContentType.Podcast
                    targetType = DownloadTargetContentType.Podcasts
                Case ContentType.Inbox
                    targetType = DownloadTargetContentType.Inbox
                Case Else
                    Select Case (Settings.EnvironmentConfiguration.Internet.DownloadSaveTo)
                        Case DownloadSaveTo.Library
                            targetType = DownloadTargetContentType.Library
                        Case DownloadSaveTo.Inbox
                            targetType = DownloadTargetContentType.Inbox
                        Case DownloadSaveTo.LastFolder
                            targetType = DownloadTargetContentType.Folder
                        Case Else
                            targetType = DownloadTargetContentType.Inbox
                            'change invalid setting value to inbox
                            Settings.EnvironmentConfiguration.Internet.DownloadSaveTo = DownloadSaveTo.Inbox
                    End Select
            End Select

            ' Podcasts get an empty folder because episodes are downloaded through
            ' SubscriptionManager, not FileHelper. Library downloads use the primary music root
            ' only when the library is kept organised.
            Dim moveTo As FolderLocation
            Select Case targetType
                Case DownloadTargetContentType.Library
                    If Library.KeepOrganised Then
                        moveTo = Library.PrimaryRootFolder(MediaCategory.Music)
                    Else
                        moveTo = Settings.EnvironmentConfiguration.Internet.DownloadsMusicEffectiveFolderPath
                    End If
                Case DownloadTargetContentType.Podcasts
                    moveTo = FolderLocation.Empty
                Case DownloadTargetContentType.Inbox
                    moveTo = Settings.EnvironmentConfiguration.Internet.DownloadsMusicEffectiveFolderPath
                Case DownloadTargetContentType.Folder
                    moveTo = Settings.EnvironmentConfiguration.Internet.LastDownloadMoveToDirectory
            End Select

            Dim selectedFiles = New List(Of MediaFile)
            Dim selectedSubscriptions = False
            For Each file In files
                ' Only web URLs are downloadable, and local files are skipped.
                If file.Url.Scheme <> UrlScheme.Web Then Continue For

                If TypeOf file Is PodcastEpisode Then
                    Dim ep As PodcastEpisode = DirectCast(file, PodcastEpisode)
                    ' A row with no Guid stands for a whole subscription: all of its episodes that
                    ' are neither downloaded nor in progress are queued.
                    If ep.Guid Is Nothing Then
                        'this is a subscription title row - add all the episodes
                        selectedSubscriptions = True
                        Dim subscription As Subscription = SubscriptionManager.GetSubscription(ep.SubscriptionId)

                        For Each episode In subscription.Episodes
                            If episode.IsDownloaded OrElse episode.IsDownloadInProgress Then
                                'skip - already downloading/downloaded
                            Else
                                selectedFiles.Add(episode)
                            End If
                        Next
                        Continue For
                    End If
                    If ep.IsDownloaded Then
                        'skip - already downloading/downloaded
                    Else
                        selectedFiles.Add(ep)
                    End If
                Else
                    selectedFiles.Add(file)
                End If
            Next

            Dim message = If(selectedSubscriptions,
                             Localisation.GetTranslation("Main.msg.RCdapepi", "CONFIRMATION: download all episodes for the selected subscription?"),
                             Localisation.GetTranslation("Main.msg.RCdatsfil", "CONFIRMATION: download all the selected files?"))

            ' Only selections of more than three files are confirmed, using the subscription
            ' wording when a subscription row was selected.
            If selectedFiles.Count > 3 Then
                If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question,
                    message,
                    MessageBoxButtons.OKCancel, DialogResult.Cancel) <> DialogResult.Yes Then Return
            End If

            ' Episodes download through their subscription, and all other files go through
            ' FileHelper with the target type and folder chosen above.
            For Each file In selectedFiles
                If TypeOf file Is PodcastEpisode Then
                    Dim episode As PodcastEpisode = DirectCast(file, PodcastEpisode)
                    SubscriptionManager.DownloadEpisode(SubscriptionManager.GetSubscription(episode.SubscriptionId), episode)
                Else
                    FileHelper.DownloadFile(file, targetType, moveTo)
                End If
            Next
        End Sub

        Public Shared Sub Synchronise(device As Storage, Optional selectedPlaylistOnly As Boolean = False)
            ' Sync starts only when the device is ready. Otherwise the user is asked to insert it
            ' and try again.
            If Not device.IsReady Then
                ConfirmationDialog.ShowInformation(String.Format(Localisation.GetTranslation("Main.msg.Dinr-piat", "Device {0} is not ready - please insert and try again"), device.DeviceName))
                Return
            End If

            MusicBeeMain.SynchroniseToDevice(device, selectedPlaylistOnly)
        End Sub
    End Class
End Class
