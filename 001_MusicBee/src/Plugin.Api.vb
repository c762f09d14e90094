''' <summary>
''' The application programming interface that a plug-in receives in Initialise: the structure of
''' delegates that New Plugin(dllPath) fills and passes through a pointer (Marshal.StructureToPtr),
''' the delegate type of each slot, and the types the plug-in answers with.
''' </summary>
Partial Friend Class Plugin

    ''' <summary>
    ''' The structure handed to a managed plug-in. Structures are sequential, so the order of the
    ''' fields is the binary layout the plug-in reads: two shorts, then one function pointer per slot.
    ''' A slot can only be added at the end.
    ''' </summary>
    Friend Structure ManagedApiInterface
        ''' <summary>
        ''' The plug-in reads these two 16-bit fields before any slot. Together they take 4 bytes.
        ''' The first function pointer then starts at offset 8 in a 64-bit process, because
        ''' alignment pads it to the pointer size, or at offset 4 in a 32-bit one.
        ''' </summary>
        Public InterfaceVersion As Short
        Public ApiRevision As Short
        ''' <summary>
        ''' Counting this slot as 1, slot n lies at offset 8·n in a 64-bit process and 4·n in a
        ''' 32-bit one, so MB_Trace sits at 16 or 8. Removing or reordering any slot moves every
        ''' slot after it, and a plug-in built against the earlier order would then call the wrong
        ''' function.
        ''' </summary>
        Public MB_ReleaseString As MB_ReleaseStringDelegate
        ''' <summary>
        ''' Each field holds a managed delegate, and StructureToPtr writes a callable function
        ''' pointer for it. Such a pointer stays valid only while its delegate remains reachable
        ''' from managed code, so the delegates must outlive the plug-in's use of the pointers.
        ''' </summary>
        Public MB_Trace As MB_TraceDelegate
        Public Setting_GetPersistentStoragePath As Setting_GetPersistentStoragePathDelegate
        Public Setting_GetSkin As Setting_GetSkinDelegate
        Public Setting_GetSkinElementColor As Setting_GetSkinElementColorDelegate
        Public Setting_IsWindowBordersSkinned As Setting_IsWindowBordersSkinnedDelegate
        ''' <summary>
        ''' Property and tag getters share one shape: a file url and an Integer field code go in,
        ''' and text comes out. The meaning of the code is set by whatever fills the slot.
        ''' </summary>
        Public Library_GetFileProperty As Library_GetFilePropertyDelegate
        Public Library_GetFileTag As Library_GetFileTagDelegate
        Public Library_SetFileTag As Library_SetFileTagDelegate
        Public Library_CommitTagsToFile As Library_CommitTagsToFileDelegate
        Public Library_GetLyrics As Library_GetLyricsDelegate
        Public Library_GetArtwork As Library_GetArtworkDelegate
        ''' <summary>
        ''' Library_QueryFiles returns only a success flag. The files are then read one per call
        ''' through Library_QueryGetNextFile, whose delegate has no parameters and so can only
        ''' continue from the state this call leaves. The NowPlayingList_ and Playlist_ query pairs
        ''' follow the same two-step order.
        ''' </summary>
        Public Library_QueryFiles As Library_QueryFilesDelegate
        Public Library_QueryGetNextFile As Library_QueryGetNextFileDelegate
        ''' <summary>
        ''' The Player_ get and set slots exchange only numbers, Booleans and enums, never text or
        ''' objects. That is why the native structure reuses their delegate types unchanged.
        ''' </summary>
        Public Player_GetPosition As Player_GetPositionDelegate
        Public Player_SetPosition As Player_SetPositionDelegate
        Public Player_GetPlayState As Player_GetPlayStateDelegate
        Public Player_PlayPause As Player_PlayPauseDelegate
        Public Player_Stop As Player_StopDelegate
        Public Player_StopAfterCurrent As Player_StopAfterCurrentDelegate
        Public Player_PlayPreviousTrack As Player_PlayPreviousTrackDelegate
        Public Player_PlayNextTrack As Player_PlayNextTrackDelegate
        Public Player_StartAutoDj As Player_StartAutoDjDelegate
        Public Player_EndAutoDj As Player_EndAutoDjDelegate
        Public Player_GetVolume As Player_GetVolumeDelegate
        Public Player_SetVolume As Player_SetVolumeDelegate
        Public Player_GetMute As Player_GetMuteDelegate
        Public Player_SetMute As Player_SetMuteDelegate
        Public Player_GetShuffle As Player_GetShuffleDelegate
        Public Player_SetShuffle As Player_SetShuffleDelegate
        Public Player_GetRepeat As Player_GetRepeatDelegate
        Public Player_SetRepeat As Player_SetRepeatDelegate
        Public Player_GetEqualiserEnabled As Player_GetEqualiserEnabledDelegate
        Public Player_SetEqualiserEnabled As Player_SetEqualiserEnabledDelegate
        Public Player_GetDspEnabled As Player_GetDspEnabledDelegate
        Public Player_SetDspEnabled As Player_SetDspEnabledDelegate
        Public Player_GetScrobbleEnabled As Player_GetScrobbleEnabledDelegate
        Public Player_SetScrobbleEnabled As Player_SetScrobbleEnabledDelegate
        ''' <summary>
        ''' The NowPlaying_ getters take no file url, so the file they read is chosen on the
        ''' application's side. NowPlayingList_GetFileUrl, GetFileProperty and GetFileTag take an
        ''' index into the list instead.
        ''' </summary>
        Public NowPlaying_GetFileUrl As NowPlaying_GetFileUrlDelegate
        Public NowPlaying_GetDuration As NowPlaying_GetDurationDelegate
        Public NowPlaying_GetFileProperty As NowPlaying_GetFilePropertyDelegate
        Public NowPlaying_GetFileTag As NowPlaying_GetFileTagDelegate
        Public NowPlaying_GetLyrics As NowPlaying_GetLyricsDelegate
        Public NowPlaying_GetArtwork As NowPlaying_GetArtworkDelegate
        Public NowPlayingList_Clear As NowPlayingList_ClearDelegate
        Public NowPlayingList_QueryFiles As NowPlayingList_QueryFilesDelegate
        Public NowPlayingList_QueryGetNextFile As NowPlayingList_QueryGetNextFileDelegate
        ''' <summary>
        ''' NowPlayingList_PlayNow, QueueNext and QueueLast each take a single file url. Their array
        ''' counterparts, QueueFilesNext and QueueFilesLast, come much later in the structure.
        ''' </summary>
        Public NowPlayingList_PlayNow As NowPlayingList_PlayNowDelegate
        Public NowPlayingList_QueueNext As NowPlayingList_QueueNextDelegate
        Public NowPlayingList_QueueLast As NowPlayingList_QueueLastDelegate
        Public NowPlayingList_PlayLibraryShuffled As NowPlayingList_PlayLibraryShuffledDelegate
        ''' <summary>
        ''' Playlist_QueryPlaylists starts the same kind of two-step enumeration, which
        ''' Playlist_QueryGetNextPlaylist then advances one playlist per call.
        ''' </summary>
        Public Playlist_QueryPlaylists As Playlist_QueryPlaylistsDelegate
        Public Playlist_QueryGetNextPlaylist As Playlist_QueryGetNextPlaylistDelegate
        Public Playlist_GetType As Playlist_GetTypeDelegate
        Public Playlist_QueryFiles As Playlist_QueryFilesDelegate
        Public Playlist_QueryGetNextFile As Playlist_QueryGetNextFileDelegate
        Public MB_GetWindowHandle As MB_GetWindowHandleDelegate
        Public MB_RefreshPanels As MB_RefreshPanelsDelegate
        Public MB_SendNotification As MB_SendNotificationDelegate
        Public MB_AddMenuItem As MB_AddMenuItemDelegate
        Public Setting_GetFieldName As Setting_GetFieldNameDelegate
        ''' <summary>
        ''' Library_QueryGetAllFiles, like the NowPlayingList_ and Playlist_ variants after it,
        ''' returns one String after a query instead of one file per call. How the files are joined
        ''' in that String is set by the code behind the slot.
        ''' </summary>
        Public Library_QueryGetAllFiles As Library_QueryGetAllFilesDelegate
        Public NowPlayingList_QueryGetAllFiles As NowPlayingList_QueryGetAllFilesDelegate
        Public Playlist_QueryGetAllFiles As Playlist_QueryGetAllFilesDelegate
        ''' <summary>
        ''' MB_CreateBackgroundTask takes a ThreadStart and an owning Form.
        ''' MB_CreateParameterisedBackgroundTask, further down, adds a ParameterizedThreadStart and
        ''' the argument object passed to it.
        ''' </summary>
        Public MB_CreateBackgroundTask As MB_CreateBackgroundTaskDelegate
        Public MB_SetBackgroundTaskMessage As MB_SetBackgroundTaskMessageDelegate
        ''' <summary>
        ''' This is the first slot past the 66 shared with UnmanagedApiInterface. Everything from
        ''' here to the end exists only in the managed structure.
        ''' </summary>
        Public MB_RegisterCommand As MB_RegisterCommandDelegate
        Public Setting_GetDefaultFont As Setting_GetDefaultFontDelegate
        Public Player_GetShowTimeRemaining As Player_GetShowTimeRemainingDelegate
        Public NowPlayingList_GetCurrentIndex As NowPlayingList_GetCurrentIndexDelegate
        Public NowPlayingList_GetFileUrl As NowPlayingList_GetFileUrlDelegate
        Public NowPlayingList_GetFileProperty As NowPlayingList_GetFilePropertyDelegate
        Public NowPlayingList_GetFileTag As NowPlayingList_GetFileTagDelegate
        ''' <summary>
        ''' NowPlaying_GetSpectrumData and NowPlaying_GetSoundGraph take an array supplied by the
        ''' plug-in rather than returning one, so the plug-in picks its size. Values written into it
        ''' are visible to the plug-in because both sides hold the same array object.
        ''' </summary>
        Public NowPlaying_GetSpectrumData As NowPlaying_GetSpectrumDataDelegate
        Public NowPlaying_GetSoundGraph As NowPlaying_GetSoundGraphDelegate
        ''' <summary>
        ''' MB_GetPanelBounds, MB_AddPanel and MB_RemovePanel exchange Control objects and a
        ''' PluginPanelDock value. MB_AddPanel answers with a Control of its own.
        ''' </summary>
        Public MB_GetPanelBounds As MB_GetPanelBoundsDelegate
        Public MB_AddPanel As MB_AddPanelDelegate
        Public MB_RemovePanel As MB_RemovePanelDelegate
        Public MB_GetLocalisation As MB_GetLocalisationDelegate
        Public NowPlayingList_IsAnyPriorTracks As NowPlayingList_IsAnyPriorTracksDelegate
        Public NowPlayingList_IsAnyFollowingTracks As NowPlayingList_IsAnyFollowingTracksDelegate
        Public Player_ShowEqualiser As Player_ShowEqualiserDelegate
        Public Player_GetAutoDjEnabled As Player_GetAutoDjEnabledDelegate
        Public Player_GetStopAfterCurrentEnabled As Player_GetStopAfterCurrentEnabledDelegate
        Public Player_GetCrossfade As Player_GetCrossfadeDelegate
        Public Player_SetCrossfade As Player_SetCrossfadeDelegate
        Public Player_GetReplayGainMode As Player_GetReplayGainModeDelegate
        Public Player_SetReplayGainMode As Player_SetReplayGainModeDelegate
        ''' <summary>
        ''' Player_QueueRandomTracks takes a count and answers with an Integer rather than a
        ''' Boolean.
        ''' </summary>
        Public Player_QueueRandomTracks As Player_QueueRandomTracksDelegate
        Public Setting_GetDataType As Setting_GetDataTypeDelegate
        Public NowPlayingList_GetNextIndex As NowPlayingList_GetNextIndexDelegate
        Public NowPlaying_GetArtistPicture As NowPlaying_GetArtistPictureDelegate
        Public NowPlaying_GetDownloadedArtwork As NowPlaying_GetDownloadedArtworkDelegate
        Public MB_ShowNowPlayingAssistant As MB_ShowNowPlayingAssistantDelegate
        Public NowPlaying_GetDownloadedLyrics As NowPlaying_GetDownloadedLyricsDelegate
        Public Player_GetShowRatingTrack As Player_GetShowRatingTrackDelegate
        Public Player_GetShowRatingLove As Player_GetShowRatingLoveDelegate
        ''' <summary>
        ''' This is the parameterised form of MB_CreateBackgroundTask. The parameters object travels
        ''' separately from the ParameterizedThreadStart.
        ''' </summary>
        Public MB_CreateParameterisedBackgroundTask As MB_CreateParameterisedBackgroundTaskDelegate
        Public Setting_GetLastFmUserId As Setting_GetLastFmUserIdDelegate
        Public Playlist_GetName As Playlist_GetNameDelegate
        Public Playlist_CreatePlaylist As Playlist_CreatePlaylistDelegate
        Public Playlist_SetFiles As Playlist_SetFilesDelegate
        Public Library_QuerySimilarArtists As Library_QuerySimilarArtistsDelegate
        Public Library_QueryLookupTable As Library_QueryLookupTableDelegate
        Public Library_QueryGetLookupTableValue As Library_QueryGetLookupTableValueDelegate
        Public NowPlayingList_QueueFilesNext As NowPlayingList_QueueFilesNextDelegate
        Public NowPlayingList_QueueFilesLast As NowPlayingList_QueueFilesLastDelegate
        Public Setting_GetWebProxy As Setting_GetWebProxyDelegate
        Public NowPlayingList_RemoveAt As NowPlayingList_RemoveAtDelegate
        Public Playlist_RemoveAt As Playlist_RemoveAtDelegate
        Public MB_SetPanelScrollableArea As MB_SetPanelScrollableAreaDelegate
        Public MB_InvokeCommand As MB_InvokeCommandDelegate
        Public MB_OpenFilterInTab As MB_OpenFilterInTabDelegate
        Public MB_SetWindowSize As MB_SetWindowSizeDelegate
        Public Library_GetArtistPicture As Library_GetArtistPictureDelegate
        ''' <summary>
        ''' The Pending_ slots have the same shapes as the NowPlaying_ url, property and tag
        ''' getters: no url, and an Integer field code for property and tag.
        ''' </summary>
        Public Pending_GetFileUrl As Pending_GetFileUrlDelegate
        Public Pending_GetFileProperty As Pending_GetFilePropertyDelegate
        Public Pending_GetFileTag As Pending_GetFileTagDelegate
        Public Player_GetButtonEnabled As Player_GetButtonEnabledDelegate
        ''' <summary>
        ''' NowPlayingList_MoveFiles, and Playlist_MoveFiles further down, take several source
        ''' indices and one target index.
        ''' </summary>
        Public NowPlayingList_MoveFiles As NowPlayingList_MoveFilesDelegate
        Public Library_GetArtworkUrl As Library_GetArtworkUrlDelegate
        Public Library_GetArtistPictureThumb As Library_GetArtistPictureThumbDelegate
        Public NowPlaying_GetArtworkUrl As NowPlaying_GetArtworkUrlDelegate
        Public NowPlaying_GetDownloadedArtworkUrl As NowPlaying_GetDownloadedArtworkUrlDelegate
        Public NowPlaying_GetArtistPictureThumb As NowPlaying_GetArtistPictureThumbDelegate
        Public Playlist_IsInList As Playlist_IsInListDelegate
        Public Library_GetArtistPictureUrls As Library_GetArtistPictureUrlsDelegate
        Public NowPlaying_GetArtistPictureUrls As NowPlaying_GetArtistPictureUrlsDelegate
        Public Playlist_AddFiles As Playlist_AddFilesDelegate
        ''' <summary>
        ''' Sync_FileStart answers with text for a file name, and Sync_FileEnd reports the outcome
        ''' for a name with a success flag and an error message.
        ''' </summary>
        Public Sync_FileStart As Sync_FileStartDelegate
        Public Sync_FileEnd As Sync_FileEndDelegate
        ''' <summary>
        ''' The *Ex query slots hand back every match at once through a ByRef String array. This
        ''' replaces the sequence of a query call followed by repeated GetNext calls.
        ''' </summary>
        Public Library_QueryFilesEx As Library_QueryFilesExDelegate
        Public NowPlayingList_QueryFilesEx As NowPlayingList_QueryFilesExDelegate
        Public Playlist_QueryFilesEx As Playlist_QueryFilesExDelegate
        Public Playlist_MoveFiles As Playlist_MoveFilesDelegate
        Public Playlist_PlayNow As Playlist_PlayNowDelegate
        Public NowPlaying_IsSoundtrack As NowPlaying_IsSoundtrackDelegate
        Public NowPlaying_GetSoundtrackPictureUrls As NowPlaying_GetSoundtrackPictureUrlsDelegate
        ''' <summary>
        ''' Library_GetDevicePersistentId and Library_SetDevicePersistentId both take a url plus an
        ''' Integer idType. The setter adds the value and answers with a Boolean.
        ''' </summary>
        Public Library_GetDevicePersistentId As Library_GetDevicePersistentIdDelegate
        Public Library_SetDevicePersistentId As Library_SetDevicePersistentIdDelegate
        Public Library_FindDevicePersistentId As Library_FindDevicePersistentIdDelegate
        ''' <summary>
        ''' Setting_GetValue returns its value through a ByRef Object, so the type is known only at
        ''' run time and the plug-in must test or cast it.
        ''' </summary>
        Public Setting_GetValue As Setting_GetValueDelegate
        Public Library_AddFileToLibrary As Library_AddFileToLibraryDelegate
        Public Playlist_DeletePlaylist As Playlist_DeletePlaylistDelegate
        ''' <summary>
        ''' Library_GetSyncDelta takes the urls the plug-in already holds, a Date and an Integer of
        ''' categories. It fills three ByRef arrays, for added, updated and deleted files, in one
        ''' call.
        ''' </summary>
        Public Library_GetSyncDelta As Library_GetSyncDeltaDelegate
        Public Library_GetFileTags As Library_GetFileTagsDelegate
        Public NowPlaying_GetFileTags As NowPlaying_GetFileTagsDelegate
        Public NowPlayingList_GetFileTags As NowPlayingList_GetFileTagsDelegate
        Public MB_AddTreeNode As MB_AddTreeNodeDelegate
        Public MB_DownloadFile As MB_DownloadFileDelegate
        Public Setting_GetFileConvertCommandLine As Setting_GetFileConvertCommandLineDelegate
        Public Player_OpenStreamHandle As Player_OpenStreamHandleDelegate
        Public Player_UpdatePlayStatistics As Player_UpdatePlayStatisticsDelegate
        Public Library_GetArtworkEx As Library_GetArtworkExDelegate
        Public Library_SetArtworkEx As Library_SetArtworkExDelegate
        Public MB_GetVisualiserInformation As MB_GetVisualiserInformationDelegate
        Public MB_ShowVisualiser As MB_ShowVisualiserDelegate
        Public MB_GetPluginViewInformation As MB_GetPluginViewInformationDelegate
        Public MB_ShowPluginView As MB_ShowPluginViewDelegate
        Public Player_GetOutputDevices As Player_GetOutputDevicesDelegate
        Public Player_SetOutputDevice As Player_SetOutputDeviceDelegate
        Public MB_UninstallPlugin As MB_UninstallPluginDelegate
        Public Player_PlayPreviousAlbum As Player_PlayPreviousAlbumDelegate
        Public Player_PlayNextAlbum As Player_PlayNextAlbumDelegate
        Public Podcasts_QuerySubscriptions As Podcasts_QuerySubscriptionsDelegate
        Public Podcasts_GetSubscription As Podcasts_GetSubscriptionDelegate
        Public Podcasts_GetSubscriptionArtwork As Podcasts_GetSubscriptionArtworkDelegate
        Public Podcasts_GetSubscriptionEpisodes As Podcasts_GetSubscriptionEpisodesDelegate
        Public Podcasts_GetSubscriptionEpisode As Podcasts_GetSubscriptionEpisodeDelegate
        Public NowPlaying_GetSoundGraphEx As NowPlaying_GetSoundGraphExDelegate
        ''' <summary>
        ''' Sync_FileDeleteStart and Sync_FileDeleteEnd have the same signatures as Sync_FileStart
        ''' and Sync_FileEnd.
        ''' </summary>
        Public Sync_FileDeleteStart As Sync_FileDeleteStartDelegate
        Public Sync_FileDeleteEnd As Sync_FileDeleteEndDelegate
    End Structure

    ''' <summary>
    ''' The structure handed to a native plug-in: the same header and the first 66 slots in the same
    ''' order, with text passed as UTF-16 pointers.
    ''' </summary>
    Friend Structure UnmanagedApiInterface
        ''' <summary>
        ''' This uses the same 4-byte header as ManagedApiInterface, so both structures start their
        ''' slots at the same offset. Slot n of one lines up with slot n of the other for all 66
        ''' slots here.
        ''' </summary>
        Public InterfaceVersion As Short
        Public ApiRevision As Short
        ''' <summary>
        ''' MB_ReleaseString keeps the managed delegate type because it takes an IntPtr, the same
        ''' type that this structure's text getters return. No string conversion is involved.
        ''' </summary>
        Public MB_ReleaseString As MB_ReleaseStringDelegate
        ''' <summary>
        ''' A separate *UnmanagedDelegate type is used wherever a slot passes or returns text. Slots
        ''' that carry only numbers, Booleans or enums reuse the managed delegate type.
        ''' </summary>
        Public MB_Trace As MB_TraceUnmanagedDelegate
        ''' <summary>
        ''' Text results are returned as IntPtr instead of String, so the marshaller makes no copy
        ''' of the returned text and frees nothing. The pointer comes straight from the code behind
        ''' the slot.
        ''' </summary>
        Public Setting_GetPersistentStoragePath As Setting_GetPersistentStoragePathUnmanagedDelegate
        Public Setting_GetSkin As Setting_GetSkinUnmanagedDelegate
        Public Setting_GetSkinElementColor As Setting_GetSkinElementColorDelegate
        Public Setting_IsWindowBordersSkinned As Setting_IsWindowBordersSkinnedDelegate
        Public Library_GetFileProperty As Library_GetFilePropertyUnmanagedDelegate
        Public Library_GetFileTag As Library_GetFileTagUnmanagedDelegate
        Public Library_SetFileTag As Library_SetFileTagUnmanagedDelegate
        Public Library_CommitTagsToFile As Library_CommitTagsToFileUnmanagedDelegate
        Public Library_GetLyrics As Library_GetLyricsUnmanagedDelegate
        Public Library_GetArtwork As Library_GetArtworkUnmanagedDelegate
        Public Library_QueryFiles As Library_QueryFilesUnmanagedDelegate
        Public Library_QueryGetNextFile As Library_QueryGetNextFileUnmanagedDelegate
        ''' <summary>
        ''' Every slot from Player_GetPosition to Player_SetScrobbleEnabled reuses the managed
        ''' delegate type, since none of them carries text.
        ''' </summary>
        Public Player_GetPosition As Player_GetPositionDelegate
        Public Player_SetPosition As Player_SetPositionDelegate
        Public Player_GetPlayState As Player_GetPlayStateDelegate
        Public Player_PlayPause As Player_PlayPauseDelegate
        Public Player_Stop As Player_StopDelegate
        Public Player_StopAfterCurrent As Player_StopAfterCurrentDelegate
        Public Player_PlayPreviousTrack As Player_PlayPreviousTrackDelegate
        Public Player_PlayNextTrack As Player_PlayNextTrackDelegate
        Public Player_StartAutoDj As Player_StartAutoDjDelegate
        Public Player_EndAutoDj As Player_EndAutoDjDelegate
        Public Player_GetVolume As Player_GetVolumeDelegate
        Public Player_SetVolume As Player_SetVolumeDelegate
        Public Player_GetMute As Player_GetMuteDelegate
        Public Player_SetMute As Player_SetMuteDelegate
        Public Player_GetShuffle As Player_GetShuffleDelegate
        Public Player_SetShuffle As Player_SetShuffleDelegate
        Public Player_GetRepeat As Player_GetRepeatDelegate
        Public Player_SetRepeat As Player_SetRepeatDelegate
        Public Player_GetEqualiserEnabled As Player_GetEqualiserEnabledDelegate
        Public Player_SetEqualiserEnabled As Player_SetEqualiserEnabledDelegate
        Public Player_GetDspEnabled As Player_GetDspEnabledDelegate
        Public Player_SetDspEnabled As Player_SetDspEnabledDelegate
        Public Player_GetScrobbleEnabled As Player_GetScrobbleEnabledDelegate
        Public Player_SetScrobbleEnabled As Player_SetScrobbleEnabledDelegate
        Public NowPlaying_GetFileUrl As NowPlaying_GetFileUrlUnmanagedDelegate
        Public NowPlaying_GetDuration As NowPlaying_GetDurationDelegate
        Public NowPlaying_GetFileProperty As NowPlaying_GetFilePropertyUnmanagedDelegate
        Public NowPlaying_GetFileTag As NowPlaying_GetFileTagUnmanagedDelegate
        Public NowPlaying_GetLyrics As NowPlaying_GetLyricsUnmanagedDelegate
        Public NowPlaying_GetArtwork As NowPlaying_GetArtworkUnmanagedDelegate
        Public NowPlayingList_Clear As NowPlayingList_ClearDelegate
        Public NowPlayingList_QueryFiles As NowPlayingList_QueryFilesUnmanagedDelegate
        Public NowPlayingList_QueryGetNextFile As NowPlayingList_QueryGetNextFileUnmanagedDelegate
        Public NowPlayingList_PlayNow As NowPlayingList_PlayNowUnmanagedDelegate
        Public NowPlayingList_QueueNext As NowPlayingList_QueueNextUnmanagedDelegate
        Public NowPlayingList_QueueLast As NowPlayingList_QueueLastUnmanagedDelegate
        Public NowPlayingList_PlayLibraryShuffled As NowPlayingList_PlayLibraryShuffledDelegate
        Public Playlist_QueryPlaylists As Playlist_QueryPlaylistsDelegate
        Public Playlist_QueryGetNextPlaylist As Playlist_QueryGetNextPlaylistUnmanagedDelegate
        ''' <summary>
        ''' Playlist_GetType takes UTF-16 text but returns the PlaylistFormat enum, which crosses
        ''' the boundary as its underlying integer.
        ''' </summary>
        Public Playlist_GetType As Playlist_GetTypeUnmanagedDelegate
        Public Playlist_QueryFiles As Playlist_QueryFilesUnmanagedDelegate
        Public Playlist_QueryGetNextFile As Playlist_QueryGetNextFileUnmanagedDelegate
        Public MB_GetWindowHandle As MB_GetWindowHandleDelegate
        Public MB_RefreshPanels As MB_RefreshPanelsDelegate
        Public MB_SendNotification As MB_SendNotificationDelegate
        Public MB_AddMenuItem As MB_AddMenuItemUnmanagedDelegate
        Public Setting_GetFieldName As Setting_GetFieldNameUnmanagedDelegate
        Public Library_QueryGetAllFiles As Library_QueryGetAllFilesUnmanagedDelegate
        Public NowPlayingList_QueryGetAllFiles As NowPlayingList_QueryGetAllFilesUnmanagedDelegate
        Public Playlist_QueryGetAllFiles As Playlist_QueryGetAllFilesUnmanagedDelegate
        Public MB_CreateBackgroundTask As MB_CreateBackgroundTaskDelegate
        ''' <summary>
        ''' This is the last of the 66 slots. It matches the position of MB_SetBackgroundTaskMessage
        ''' in ManagedApiInterface, the slot just before MB_RegisterCommand.
        ''' </summary>
        Public MB_SetBackgroundTaskMessage As MB_SetBackgroundTaskMessageUnmanagedDelegate
    End Structure

#Region "Api Delegates"
    ''' <summary>
    ''' These delegates are declared at Plugin level so both structures can name them. Without
    ''' MarshalAs, their String parameters and results use the default marshalling, unlike the
    ''' LPWStr-marked native variants further down.
    ''' </summary>
    Public Delegate Sub MB_ReleaseStringDelegate(p1 As IntPtr)
    Public Delegate Sub MB_TraceDelegate(p1 As String)
    Public Delegate Function Setting_GetPersistentStoragePathDelegate() As String
    Public Delegate Function Setting_GetSkinDelegate() As String
    ''' <summary>
    ''' ControlElementState and ColorComponent cross the boundary as their underlying integers, and
    ''' the colour comes back as one Integer.
    ''' </summary>
    Public Delegate Function Setting_GetSkinElementColorDelegate(element As Integer, state As ControlElementState, component As ColorComponent) As Integer
    Public Delegate Function Setting_IsWindowBordersSkinnedDelegate() As Boolean
    Public Delegate Function Library_GetFilePropertyDelegate(fileUrl As String, [field] As Integer) As String
    Public Delegate Function Library_GetFileTagDelegate(fileUrl As String, [field] As Integer) As String
    Public Delegate Function Library_SetFileTagDelegate(url As String, field As Integer, value As String) As Boolean
    Public Delegate Function Library_CommitTagsToFileDelegate(url As String) As Boolean
    Public Delegate Function Library_GetLyricsDelegate(url As String, type As Integer) As String
    Public Delegate Function Library_GetArtworkDelegate(url As String, index As Integer) As String
    Public Delegate Function Library_QueryFilesDelegate(query As String) As Boolean
    Public Delegate Function Library_QueryGetNextFileDelegate() As String
    Public Delegate Function Player_GetPositionDelegate() As Integer
    Public Delegate Function Player_SetPositionDelegate(position As Integer) As Boolean
    ''' <summary>
    ''' Enum results such as PlayState and RepeatMode cross the boundary as their underlying integer
    ''' values. Their numbering is therefore part of the interface, just like the slot order.
    ''' </summary>
    Public Delegate Function Player_GetPlayStateDelegate() As PlayState
    Public Delegate Function Player_PlayPauseDelegate() As Boolean
    Public Delegate Function Player_StopDelegate() As Boolean
    Public Delegate Function Player_StopAfterCurrentDelegate() As Boolean
    Public Delegate Function Player_PlayPreviousTrackDelegate() As Boolean
    Public Delegate Function Player_PlayNextTrackDelegate() As Boolean
    Public Delegate Function Player_StartAutoDjDelegate() As Boolean
    Public Delegate Function Player_EndAutoDjDelegate() As Boolean
    Public Delegate Function Player_GetVolumeDelegate() As Single
    Public Delegate Function Player_SetVolumeDelegate(volume As Single) As Boolean
    Public Delegate Function Player_GetMuteDelegate() As Boolean
    Public Delegate Function Player_SetMuteDelegate(mute As Boolean) As Boolean
    Public Delegate Function Player_GetShuffleDelegate() As Boolean
    Public Delegate Function Player_SetShuffleDelegate(shuffle As Boolean) As Boolean
    Public Delegate Function Player_GetRepeatDelegate() As RepeatMode
    Public Delegate Function Player_SetRepeatDelegate(mode As RepeatMode) As Boolean
    Public Delegate Function Player_GetEqualiserEnabledDelegate() As Boolean
    Public Delegate Function Player_SetEqualiserEnabledDelegate(enable As Boolean) As Boolean
    Public Delegate Function Player_GetDspEnabledDelegate() As Boolean
    Public Delegate Function Player_SetDspEnabledDelegate(enable As Boolean) As Boolean
    Public Delegate Function Player_GetScrobbleEnabledDelegate() As Boolean
    Public Delegate Function Player_SetScrobbleEnabledDelegate(enabled As Boolean) As Boolean
    Public Delegate Function NowPlaying_GetFileUrlDelegate() As String
    Public Delegate Function NowPlaying_GetDurationDelegate() As Integer
    Public Delegate Function NowPlaying_GetFilePropertyDelegate([field] As Integer) As String
    Public Delegate Function NowPlaying_GetFileTagDelegate([field] As Integer) As String
    Public Delegate Function NowPlaying_GetLyricsDelegate() As String
    Public Delegate Function NowPlaying_GetArtworkDelegate() As String
    Public Delegate Function NowPlayingList_ClearDelegate() As Boolean
    Public Delegate Function NowPlayingList_QueryFilesDelegate(query As String) As Boolean
    Public Delegate Function NowPlayingList_QueryGetNextFileDelegate() As String
    Public Delegate Function NowPlayingList_PlayNowDelegate(fileUrl As String) As Boolean
    Public Delegate Function NowPlayingList_QueueNextDelegate(fileUrl As String) As Boolean
    Public Delegate Function NowPlayingList_QueueLastDelegate(fileUrl As String) As Boolean
    Public Delegate Function NowPlayingList_PlayLibraryShuffledDelegate() As Boolean
    Public Delegate Function Playlist_QueryPlaylistsDelegate() As Boolean
    Public Delegate Function Playlist_QueryGetNextPlaylistDelegate() As String
    Public Delegate Function Playlist_GetTypeDelegate(playlistUrl As String) As PlaylistFormat
    Public Delegate Function Playlist_QueryFilesDelegate(playlistUrl As String) As Boolean
    Public Delegate Function Playlist_QueryGetNextFileDelegate() As String
    Public Delegate Function MB_GetWindowHandleDelegate() As IntPtr
    Public Delegate Sub MB_RefreshPanelsDelegate()
    ''' <summary>
    ''' The plug-in passes a CallbackType value. Since the enum crosses as its integer, the numbers
    ''' fixed in CallbackType below are what compiled plug-ins send.
    ''' </summary>
    Public Delegate Sub MB_SendNotificationDelegate(notification As CallbackType)
    ''' <summary>
    ''' The result is the created ToolStripItem, a managed object the plug-in can keep. The
    ''' EventHandler is supplied by the plug-in.
    ''' </summary>
    Public Delegate Function MB_AddMenuItemDelegate(menuPath As String, command As String, handler As EventHandler) As ToolStripItem
    Public Delegate Function Setting_GetFieldNameDelegate(type As Integer) As String
    Public Delegate Function Library_QueryGetAllFilesDelegate() As String
    Public Delegate Function NowPlayingList_QueryGetAllFilesDelegate() As String
    Public Delegate Function Playlist_QueryGetAllFilesDelegate() As String
    Public Delegate Sub MB_CreateBackgroundTaskDelegate(taskCallback As System.Threading.ThreadStart, owner As Form)
    Public Delegate Sub MB_SetBackgroundTaskMessageDelegate(message As String)
    Public Delegate Sub MB_RegisterCommandDelegate(command As String, handler As EventHandler)
    Public Delegate Function Setting_GetDefaultFontDelegate() As Font
    Public Delegate Function Player_GetShowTimeRemainingDelegate() As Boolean
    Public Delegate Function NowPlayingList_GetCurrentIndexDelegate() As Integer
    Public Delegate Function NowPlayingList_GetFileUrlDelegate(index As Integer) As String
    Public Delegate Function NowPlayingList_GetFilePropertyDelegate(index As Integer, [field] As Integer) As String
    Public Delegate Function NowPlayingList_GetFileTagDelegate(index As Integer, [field] As Integer) As String
    Public Delegate Function NowPlaying_GetSpectrumDataDelegate(fftData() As Single) As Integer
    Public Delegate Function NowPlaying_GetSoundGraphDelegate(graph() As Single) As Boolean
    Public Delegate Function MB_GetPanelBoundsDelegate(dock As PluginPanelDock) As Rectangle
    Public Delegate Function MB_AddPanelDelegate(pluginPanel As Control, dock As PluginPanelDock) As Control
    Public Delegate Sub MB_RemovePanelDelegate(pluginPanel As Control)
    Public Delegate Function MB_GetLocalisationDelegate(textId As String, defaultText As String) As String
    Public Delegate Function NowPlayingList_IsAnyPriorTracksDelegate() As Boolean
    Public Delegate Function NowPlayingList_IsAnyFollowingTracksDelegate() As Boolean
    Public Delegate Function Player_ShowEqualiserDelegate() As Boolean
    Public Delegate Function Player_GetAutoDjEnabledDelegate() As Boolean
    Public Delegate Function Player_GetStopAfterCurrentEnabledDelegate() As Boolean
    Public Delegate Function Player_GetCrossfadeDelegate() As Boolean
    Public Delegate Function Player_SetCrossfadeDelegate(crossfade As Boolean) As Boolean
    Public Delegate Function Player_GetReplayGainModeDelegate() As ReplayGainMode
    Public Delegate Function Player_SetReplayGainModeDelegate(mode As ReplayGainMode) As Boolean
    Public Delegate Function Player_QueueRandomTracksDelegate(count As Integer) As Integer
    Public Delegate Function Setting_GetDataTypeDelegate([field] As Integer) As PluginDataType
    Public Delegate Function NowPlayingList_GetNextIndexDelegate(offset As Integer) As Integer
    Public Delegate Function NowPlaying_GetArtistPictureDelegate(fadingPercent As Integer) As String
    Public Delegate Function NowPlaying_GetDownloadedArtworkDelegate() As String
    Public Delegate Function MB_ShowNowPlayingAssistantDelegate() As Boolean
    Public Delegate Function NowPlaying_GetDownloadedLyricsDelegate() As String
    Public Delegate Function Player_GetShowRatingTrackDelegate() As Boolean
    Public Delegate Function Player_GetShowRatingLoveDelegate() As Boolean
    Public Delegate Sub MB_CreateParameterisedBackgroundTaskDelegate(taskCallback As System.Threading.ParameterizedThreadStart, parameters As Object, owner As Form)
    Public Delegate Function Setting_GetLastFmUserIdDelegate() As String
    Public Delegate Function Playlist_GetNameDelegate(playlistUrl As String) As String
    Public Delegate Function Playlist_CreatePlaylistDelegate(folderName As String, playlistName As String, filenames() As String) As String
    Public Delegate Function Playlist_SetFilesDelegate(playlistUrl As String, filenames() As String) As Boolean
    Public Delegate Function Library_QuerySimilarArtistsDelegate(artistName As String, minimumArtistSimilarityRating As Double) As String
    Public Delegate Function Library_QueryLookupTableDelegate(keyTags As String, valueTags As String, query As String) As Boolean
    Public Delegate Function Library_QueryGetLookupTableValueDelegate(key As String) As String
    Public Delegate Function NowPlayingList_QueueFilesNextDelegate(urls() As String) As Boolean
    Public Delegate Function NowPlayingList_QueueFilesLastDelegate(urls() As String) As Boolean
    Public Delegate Function Setting_GetWebProxyDelegate() As String
    Public Delegate Function NowPlayingList_RemoveAtDelegate(index As Integer) As Boolean
    Public Delegate Function Playlist_RemoveAtDelegate(playlistUrl As String, index As Integer) As Boolean
    Public Delegate Function MB_SetPanelScrollableAreaDelegate(pluginPanel As Control, scrollArea As Size, alwaysShowScrollBar As Boolean) As Boolean
    ''' <summary>
    ''' MB_InvokeCommand takes the command as a plain Integer and a parameter of any type.
    ''' ExecuteInvokeCommandDelegate takes the same pair with the command typed as
    ''' ApplicationCommand.
    ''' </summary>
    Public Delegate Function MB_InvokeCommandDelegate(command As Integer, parameter As Object) As Boolean
    ''' <summary>
    ''' This takes two field, comparison and value triples, passed as six separate parameters rather
    ''' than as an array.
    ''' </summary>
    Public Delegate Function MB_OpenFilterInTabDelegate(field1 As Integer, comparison1 As Integer, value1 As String, field2 As Integer, comparison2 As Integer, value2 As String) As Boolean
    Public Delegate Function MB_SetWindowSizeDelegate(width As Integer, height As Integer) As Boolean
    Public Delegate Function Library_GetArtistPictureDelegate(artistName As String, fadingPercent As Integer, fadingColor As Integer) As String
    Public Delegate Function Pending_GetFileUrlDelegate() As String
    Public Delegate Function Pending_GetFilePropertyDelegate([field] As Integer) As String
    Public Delegate Function Pending_GetFileTagDelegate([field] As Integer) As String
    Public Delegate Function Player_GetButtonEnabledDelegate(button As Integer) As Boolean
    Public Delegate Function NowPlayingList_MoveFilesDelegate(fromIndices() As Integer, toIndex As Integer) As Boolean
    Public Delegate Function Library_GetArtworkUrlDelegate(url As String, index As Integer) As String
    Public Delegate Function Library_GetArtistPictureThumbDelegate(artistName As String) As String
    Public Delegate Function NowPlaying_GetArtworkUrlDelegate() As String
    Public Delegate Function NowPlaying_GetDownloadedArtworkUrlDelegate() As String
    Public Delegate Function NowPlaying_GetArtistPictureThumbDelegate() As String
    Public Delegate Function Playlist_IsInListDelegate(playlistUrl As String, fileUrl As String) As Boolean
    ''' <summary>
    ''' A ByRef array lets the callee create and assign a new array, so the plug-in need not size it
    ''' beforehand and reads it after the call. The Boolean result is reported separately from the
    ''' array.
    ''' </summary>
    Public Delegate Function Library_GetArtistPictureUrlsDelegate(artistName As String, localOnly As Boolean, ByRef pictureUrls As String()) As Boolean
    Public Delegate Function NowPlaying_GetArtistPictureUrlsDelegate(localOnly As Boolean, ByRef urls() As String) As Boolean
    Public Delegate Function Playlist_AddFilesDelegate(playlistUrl As String, filenames() As String) As Boolean
    Public Delegate Function Sync_FileStartDelegate(filename As String) As String
    Public Delegate Sub Sync_FileEndDelegate(filename As String, success As Boolean, errorMessage As String)
    ''' <summary>
    ''' ByRef files As String() here and ByRef files() As String on the next line declare the same
    ''' type; the two spellings make no difference to callers.
    ''' </summary>
    Public Delegate Function Library_QueryFilesExDelegate(query As String, ByRef files As String()) As Boolean
    Public Delegate Function NowPlayingList_QueryFilesExDelegate(query As String, ByRef files() As String) As Boolean
    Public Delegate Function Playlist_QueryFilesExDelegate(playlistUrl As String, ByRef files As String()) As Boolean
    Public Delegate Function Playlist_MoveFilesDelegate(playlistUrl As String, fromIndices() As Integer, toIndex As Integer) As Boolean
    Public Delegate Function Playlist_PlayNowDelegate(playlistUrl As String) As Boolean
    Public Delegate Function NowPlaying_IsSoundtrackDelegate() As Boolean
    Public Delegate Function NowPlaying_GetSoundtrackPictureUrlsDelegate(localOnly As Boolean, ByRef urls() As String) As Boolean
    Public Delegate Function Library_GetDevicePersistentIdDelegate(url As String, idType As Integer) As String
    Public Delegate Function Library_SetDevicePersistentIdDelegate(url As String, idType As Integer, idValue As String) As Boolean
    ''' <summary>
    ''' Library_FindDevicePersistentId takes the ids as an input array and answers through a
    ''' separate ByRef array of values.
    ''' </summary>
    Public Delegate Function Library_FindDevicePersistentIdDelegate(idType As Integer, ids As String(), ByRef values As String()) As Boolean
    Public Delegate Function Setting_GetValueDelegate(settingId As Integer, ByRef value As Object) As Boolean
    Public Delegate Function Library_AddFileToLibraryDelegate(url As String, category As Integer) As String
    Public Delegate Function Playlist_DeletePlaylistDelegate(playlistUrl As String) As Boolean
    Public Delegate Function Library_GetSyncDeltaDelegate(cachedFiles As String(), updatedSince As Date, categories As Integer, ByRef addedFiles As String(), ByRef updatedFiles As String(), ByRef deletedFiles As String()) As Boolean
    Public Delegate Function Library_GetFileTagsDelegate(fileUrl As String, fields() As Integer, ByRef results As String()) As Boolean
    Public Delegate Function NowPlaying_GetFileTagsDelegate(fields() As Integer, ByRef results() As String) As Boolean
    Public Delegate Function NowPlayingList_GetFileTagsDelegate(index As Integer, fields() As Integer, ByRef results() As String) As Boolean
    Public Delegate Function MB_AddTreeNodeDelegate(treePath As String, nodeName As String, icon As Bitmap, openHandler As EventHandler, closeHandler As EventHandler) As Boolean
    Public Delegate Function MB_DownloadFileDelegate(fileUrl As String, target As Integer, targetFolder As String, cancelDownload As Boolean) As Boolean
    Public Delegate Function Setting_GetFileConvertCommandLineDelegate(codec As Integer, encodeQuality As Integer) As String
    Public Delegate Function Player_OpenStreamHandleDelegate(fileUrl As String, useMusicBeeSettings As Boolean, enableDsp As Boolean, gainType As ReplayGainMode) As Integer
    Public Delegate Function Player_UpdatePlayStatisticsDelegate(fileUrl As String, updateType As Integer, disableScrobble As Boolean) As Boolean
    ''' <summary>
    ''' Library_GetArtworkEx returns three results from one call through ByRef parameters: a
    ''' PictureLocations value, a url String and a Byte array.
    ''' </summary>
    Public Delegate Function Library_GetArtworkExDelegate(url As String, index As Integer, retrievePictureData As Boolean, ByRef pictureLocations As PictureLocations, ByRef pictureUrl As String, ByRef imageData As Byte()) As Boolean
    Public Delegate Function Library_SetArtworkExDelegate(url As String, index As Integer, imageData As Byte()) As Boolean
    ''' <summary>
    ''' MB_GetVisualiserInformation answers with four ByRef outputs. The VisualiserMode values among
    ''' them cross as integers.
    ''' </summary>
    Public Delegate Function MB_GetVisualiserInformationDelegate(ByRef visualiserNames As String(), ByRef defaultVisualiserName As String, ByRef defaultState As VisualiserMode, ByRef currentState As VisualiserMode) As Boolean
    Public Delegate Function MB_ShowVisualiserDelegate(visualiserName As String, state As VisualiserMode) As Boolean
    Public Delegate Function MB_GetPluginViewInformationDelegate(pluginFileName As String, ByRef viewNames() As String, ByRef defaultViewName As String, ByRef defaultState As Integer, ByRef currentState As Integer) As Boolean
    Public Delegate Function MB_ShowPluginViewDelegate(pluginFileName As String, viewName As String, state As Integer) As Boolean
    ''' <summary>
    ''' The device names and the active name both come back ByRef, and Player_SetOutputDevice takes
    ''' a device name rather than an index.
    ''' </summary>
    Public Delegate Function Player_GetOutputDevicesDelegate(ByRef deviceNames As String(), ByRef activeDeviceName As String) As Boolean
    Public Delegate Function Player_SetOutputDeviceDelegate(deviceName As String) As Boolean
    Public Delegate Function MB_UninstallPluginDelegate(pluginFileName As String, password As String) As Boolean
    Public Delegate Function Player_PlayPreviousAlbumDelegate() As Boolean
    Public Delegate Function Player_PlayNextAlbumDelegate() As Boolean
    Public Delegate Function Podcasts_QuerySubscriptionsDelegate(query As String, ByRef ids As String()) As Boolean
    Public Delegate Function Podcasts_GetSubscriptionDelegate(id As String, ByRef subscriptionData As String()) As Boolean
    Public Delegate Function Podcasts_GetSubscriptionArtworkDelegate(id As String, index As Integer, ByRef imageData As Byte()) As Boolean
    Public Delegate Function Podcasts_GetSubscriptionEpisodesDelegate(id As String, ByRef urls As String()) As Boolean
    Public Delegate Function Podcasts_GetSubscriptionEpisodeDelegate(id As String, index As Integer, ByRef episodeData As String()) As Boolean
    ''' <summary>
    ''' This works like NowPlaying_GetSoundGraphDelegate, with a second caller-supplied array.
    ''' </summary>
    Public Delegate Function NowPlaying_GetSoundGraphExDelegate(graph() As Single, peak() As Single) As Boolean
    Public Delegate Function Sync_FileDeleteStartDelegate(filename As String) As String
    Public Delegate Sub Sync_FileDeleteEndDelegate(filename As String, success As Boolean, errorMessage As String)
#End Region

#Region "Native Api Delegates"
    ''' <summary>
    ''' MarshalAs LPWStr makes a native caller pass a null-terminated UTF-16 pointer, which the
    ''' marshaller turns into a String before the managed method runs. Without it, the default ANSI
    ''' string marshalling for delegates would apply.
    ''' </summary>
    Public Delegate Sub MB_TraceUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> p1 As String)
    ''' <summary>
    ''' With no parameters and an IntPtr result, the native caller receives the pointer exactly as
    ''' the managed method returns it. Nothing is converted or copied on the way out.
    ''' </summary>
    Public Delegate Function Setting_GetPersistentStoragePathUnmanagedDelegate() As IntPtr
    Public Delegate Function Setting_GetSkinUnmanagedDelegate() As IntPtr
    Public Delegate Function Library_GetFilePropertyUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> fileUrl As String, [field] As Integer) As IntPtr
    Public Delegate Function Library_GetFileTagUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> fileUrl As String, [field] As Integer) As IntPtr
    ''' <summary>
    ''' The Boolean result, like Boolean parameters and results elsewhere, marshals by default as a
    ''' 4-byte Win32 BOOL: zero for False and nonzero for True.
    ''' </summary>
    Public Delegate Function Library_SetFileTagUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> url As String, field As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> value As String) As Boolean
    Public Delegate Function Library_CommitTagsToFileUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> url As String) As Boolean
    Public Delegate Function Library_GetLyricsUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> url As String, type As Integer) As IntPtr
    Public Delegate Function Library_GetArtworkUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> url As String, index As Integer) As IntPtr
    Public Delegate Function Library_QueryFilesUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> query As String) As Boolean
    Public Delegate Function Library_QueryGetNextFileUnmanagedDelegate() As IntPtr
    Public Delegate Function NowPlaying_GetFileUrlUnmanagedDelegate() As IntPtr
    Public Delegate Function NowPlaying_GetFilePropertyUnmanagedDelegate([field] As Integer) As IntPtr
    Public Delegate Function NowPlaying_GetFileTagUnmanagedDelegate([field] As Integer) As IntPtr
    Public Delegate Function NowPlaying_GetLyricsUnmanagedDelegate() As IntPtr
    Public Delegate Function NowPlaying_GetArtworkUnmanagedDelegate() As IntPtr
    Public Delegate Function NowPlayingList_QueryFilesUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> query As String) As Boolean
    Public Delegate Function NowPlayingList_QueryGetNextFileUnmanagedDelegate() As IntPtr
    Public Delegate Function NowPlayingList_PlayNowUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> fileUrl As String) As Boolean
    Public Delegate Function NowPlayingList_QueueNextUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> fileUrl As String) As Boolean
    Public Delegate Function NowPlayingList_QueueLastUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> fileUrl As String) As Boolean
    Public Delegate Function Playlist_QueryGetNextPlaylistUnmanagedDelegate() As IntPtr
    Public Delegate Function Playlist_GetTypeUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> playlistUrl As String) As PlaylistFormat
    Public Delegate Function Playlist_QueryFilesUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> playlistUrl As String) As Boolean
    Public Delegate Function Playlist_QueryGetNextFileUnmanagedDelegate() As IntPtr
    Public Delegate Function MB_AddMenuItemUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> menuPath As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> command As String, handler As EventHandler) As ToolStripItem
    Public Delegate Function Setting_GetFieldNameUnmanagedDelegate(type As Integer) As IntPtr
    Public Delegate Function Library_QueryGetAllFilesUnmanagedDelegate() As IntPtr
    Public Delegate Function NowPlayingList_QueryGetAllFilesUnmanagedDelegate() As IntPtr
    Public Delegate Function Playlist_QueryGetAllFilesUnmanagedDelegate() As IntPtr
    ''' <summary>
    ''' This has the same shape as MB_TraceUnmanagedDelegate: one UTF-16 text parameter and no
    ''' result.
    ''' </summary>
    Public Delegate Sub MB_SetBackgroundTaskMessageUnmanagedDelegate(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> message As String)
#End Region

    ''' <summary>
    ''' What a native plug-in's Initialise returns a pointer to. The text fields are UTF-16 pointers
    ''' owned by the plug-in.
    ''' </summary>
    Friend Structure PluginInfo
        ''' <summary>
        ''' This is read from memory written by the plug-in, so the order and sizes here must match
        ''' the plug-in's declaration. Short fields take 2 bytes, IntPtr fields the process's
        ''' pointer size, and ReceiveNotificationFlags 4 bytes as an Integer-based enum.
        ''' </summary>
        Public PluginInfoVersion As Short
        Public [Type] As PluginType
        ''' <summary>
        ''' Name, Description, Author and TargetApplication are addresses, not Strings. Their text
        ''' has to be read through each pointer, and a zero pointer holds no text.
        ''' </summary>
        Public Name As IntPtr
        Public Description As IntPtr
        Public Author As IntPtr
        Public TargetApplication As IntPtr
        Public VersionMajor As Short
        Public VersionMinor As Short
        Public Revision As Short
        ''' <summary>
        ''' MinInterfaceVersion and MinApiRevision have the same 16-bit width as the
        ''' InterfaceVersion and ApiRevision header of both API structures.
        ''' </summary>
        Public MinInterfaceVersion As Short
        Public MinApiRevision As Short
        ''' <summary>
        ''' Flags are combined with Or. Because StartupOnly is zero, a plug-in that asks for no
        ''' events sends 0.
        ''' </summary>
        Public ReceiveNotifications As ReceiveNotificationFlags
        Public ConfigurationPanelHeight As Integer
    End Structure

    ''' <summary>
    ''' Cdecl tells the runtime how to call the native Initialise function pointer. Without it, the
    ''' platform default would be used, which is StdCall on 32-bit Windows. On 32-bit a mismatch
    ''' leaves the stack unbalanced after each call.
    ''' </summary>
    <System.Runtime.InteropServices.UnmanagedFunctionPointer(System.Runtime.InteropServices.CallingConvention.Cdecl)>
    Friend Delegate Function InitialiseDelegate(apiInterfacePtr As IntPtr) As IntPtr
    ''' <summary>
    ''' This delegate has no marshalling attribute and is not a slot of either API structure.
    ''' </summary>
    Friend Delegate Sub ExecuteInvokeCommandDelegate(command As ApplicationCommand, parameter As Object)
    ''' <summary>
    ''' This takes no count, unlike Player_QueueRandomTracksDelegate, and is not a slot of either
    ''' API structure.
    ''' </summary>
    Friend Delegate Function QueueRandomTracksDelegate() As Integer

    ''' <summary>
    ''' The synchronisation options handed to a storage plug-in's PrepareSynchronise and
    ''' Synchronise, one bit each (within Plugin, this name is these flags, not the device's
    ''' settings class).
    ''' </summary>
    <Flags()>
    Friend Enum SynchronisationSettings
        ''' <summary>
        ''' None means no option. Every other member is its own power of two, so options combine
        ''' with Or and are tested with And. For example, SyncRemoveMissingFiles Or
        ''' SyncPlaylists2Way is 17, and 17 And SyncRating2Way is 0.
        ''' </summary>
        None = 0
        SyncRemoveMissingFiles = 1
        SyncRating2Way = 2
        SyncPlayCount2Way = 4
        SyncConfirmRemoveFiles = 8
        SyncPlaylists2Way = 16
    End Enum

End Class

''' <summary>
''' The notifications a plug-in sends to the player through MB_SendNotification. Values from
''' StorageFinishedSearching on are passed on to the listeners of its storage.
''' </summary>
Friend Enum CallbackType
    ''' <summary>
    ''' The numbers are fixed because plug-ins send them as integers through MB_SendNotification.
    ''' There is no 0 member, so a default CallbackType value matches no notification.
    ''' </summary>
    SettingsUpdated = 1
    StorageReady = 2
    StorageEject = 3
    SuspendPlayCounters = 4
    ResumePlayCounters = 5
    EnablePlugin = 6
    DisablePlugin = 7
    RenderingDevicesChanged = 8
    FullscreenOn = 9
    FullscreenOff = 10
    StorageFinishedSearching = 11
    StorageFailed = 12
    FilesRetrievedFail = 13
End Enum

''' <summary>
''' The notifications a plug-in asks for in PluginInfo.ReceiveNotifications.
''' </summary>
<Flags()>
Friend Enum ReceiveNotificationFlags
    ''' <summary>
    ''' StartupOnly is zero, the absence of every other bit, so (flags And StartupOnly) is always 0.
    ''' It can only be tested by comparing the whole value with 0.
    ''' </summary>
    StartupOnly = 0
    ''' <summary>
    ''' PlayerEvents Or TagEvents gives 5, and a plug-in asking for all four kinds of event sends
    ''' 15.
    ''' </summary>
    PlayerEvents = 1
    DataStreamEvents = 2
    TagEvents = 4
    DownloadEvents = 8
End Enum

''' <summary>
''' The audio formats a synchronised device plug-in accepts, one bit each.
''' </summary>
<Flags()>
Friend Enum SynchronisationSupportedFormats
    ''' <summary>
    ''' There is one bit per format, so a device's accepted formats combine into one value: Mp3 Or
    ''' Aac Or Flac is 67.
    ''' </summary>
    None = 0
    Mp3 = 1
    Aac = 2
    Wma = 4
    MusePack = 8
    Ogg = 16
    Opus = 32
    Flac = 64
    Alac = 128
    ''' <summary>
    ''' Tak at 256 is the ninth bit, beyond the range of a Byte. The enum has the default Integer
    ''' underlying type, so it still fits.
    ''' </summary>
    Tak = 256
End Enum
