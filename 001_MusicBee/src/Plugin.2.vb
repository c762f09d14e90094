Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading


Partial Friend Class Plugin

#Region "Initiate.."
    ''' <summary>
    ''' Loads the plugin DLL at dllPath into this object, in a fixed order: the file check, the
    ''' managed-or-native test, filling the callback table, calling the plugin's Initialise, reading
    ''' the information it returns, the version check, binding optional entry points, type-specific
    ''' checks, the shared Name, Description and Author checks, starting the notification thread,
    ''' requiring ReceiveNotification, and hooking events. A failing step sets Error and leaves at
    ''' once, so no later step runs and isInitialised is not set.
    ''' </summary>
    Sub New(ByVal dllPath As Url)
        ' Url is used again further down in the existence check, in the managed load after
        ' conversion by Win32.NativeIO.ToSystemPath, and in the native load through
        ' Win32.LoadWin32Library.
        Url = dllPath
        ' Name starts as Url.Filename so that Id can be derived from it on the next line. Both
        ' branches later overwrite Name with the name the plugin reports, but Id is not
        ' recomputed. Id therefore stays tied to this starting value, and a change to the reported
        ' name leaves Id unchanged.
        Name = Url.Filename
        ' The hash ignores case, so file names that differ only in case get the same Id. The
        ' result is zero or negative, which keeps it apart from the positive ids used for menu
        ' items.
        Id = -Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode(Name)) 'make sure to use an id that isn't overlapping with a hwnd (ids coming from GetMenuItems are +ve numbers)
        ' An Exit Sub inside this Try leaves without running the Catch. So the Error assigned just
        ' before each Exit Sub is the one that remains.
        Try
            ' The existence check comes before any load attempt. A missing path is therefore
            ' reported as FileNotFoundException, with the path in its message, instead of as
            ' whatever exception LoadFrom or the native loader would raise.
            If Not Win32.NativeIO.File.Exists(Url) Then
                ' Load failures are stored in Error rather than thrown. isInitialised stays False,
                ' so callers must check Error after construction.
                [Error] = New System.IO.FileNotFoundException("Plugin: '" & Url & "' does not exist")
            Else
                ' This test decides which interface struct is filled and how the library is
                ' loaded: by reflection for managed code, by LoadLibrary and exports for native
                ' code.
                isDotNetDll = IsDotNetAssembly(Url)
                ' The two branches fill separate structures and separate procedure fields. The
                ' managed branch fills managedInterface and stores MethodInfo slots found by
                ' reflection. The native branch fills unmanagedInterface and stores delegates
                ' built from exports. After End If, both paths share the DeviceName fallback, the
                ' Name, Description and Author checks and the event hookup, and those steps test
                ' isDotNetDll again where the two kinds differ.
                If isDotNetDll Then
                    'initialise from managed interface
                    managedInterface.InterfaceVersion = 40
                    ' InterfaceVersion and ApiRevision are the values compared against the
                    ' plugin's MinInterfaceVersion and MinApiRevision below. The native branch
                    ' sets and checks its own copy of the same two numbers.
                    managedInterface.ApiRevision = 53
                    ' A slot whose handler ends in _Managed gets a handler ending in _Unmanaged in
                    ' the native table below. Handlers without that suffix, such as MB_Trace, go
                    ' into both tables unchanged. Because managedInterface is a member and not a
                    ' local, the delegates stored in it stay referenced for as long as this object
                    ' is.
                    managedInterface.MB_ReleaseString = AddressOf MB_ReleaseString_Managed
                    managedInterface.MB_Trace = AddressOf MB_Trace
                    managedInterface.MB_GetWindowHandle = AddressOf MB_GetWindowHandle
                    managedInterface.MB_RefreshPanels = AddressOf MB_RefreshPanels
                    managedInterface.MB_SendNotification = AddressOf MB_SendNotification
                    managedInterface.MB_AddMenuItem = AddressOf MB_AddMenuItem
                    ' Apart from MB_CreateBackgroundTask and MB_SetBackgroundTaskMessage, the
                    ' native table below leaves every MB_ slot from here to MB_UninstallPlugin
                    ' unset. That includes tree nodes, commands, panels, localisation,
                    ' visualisers, plugin views and downloads.
                    managedInterface.MB_AddTreeNode = AddressOf MB_AddTreeNode
                    managedInterface.MB_RegisterCommand = AddressOf MB_RegisterCommand
                    managedInterface.MB_CreateBackgroundTask = AddressOf MB_CreateBackgroundTask
                    managedInterface.MB_CreateParameterisedBackgroundTask = AddressOf MB_CreateParameterisedBackgroundTask
                    managedInterface.MB_SetBackgroundTaskMessage = AddressOf MB_SetBackgroundTaskMessage
                    managedInterface.MB_GetPanelBounds = AddressOf MB_GetPanelBounds
                    managedInterface.MB_SetPanelScrollableArea = AddressOf MB_SetPanelScrollableArea
                    managedInterface.MB_AddPanel = AddressOf MB_AddPanel
                    managedInterface.MB_RemovePanel = AddressOf MB_RemovePanel
                    managedInterface.MB_GetLocalisation = AddressOf MB_GetLocalisationManaged
                    managedInterface.MB_ShowNowPlayingAssistant = AddressOf MB_ShowNowPlayingAssistant
                    managedInterface.MB_InvokeCommand = AddressOf MB_InvokeCommand
                    managedInterface.MB_OpenFilterInTab = AddressOf MB_OpenFilterInTab
                    managedInterface.MB_SetWindowSize = AddressOf MB_SetWindowSize
                    managedInterface.MB_DownloadFile = AddressOf MB_DownloadFile
                    managedInterface.MB_GetVisualiserInformation = AddressOf MB_GetVisualiserInformation
                    managedInterface.MB_ShowVisualiser = AddressOf MB_ShowVisualiser
                    managedInterface.MB_GetPluginViewInformation = AddressOf MB_GetPluginViewInformation
                    managedInterface.MB_ShowPluginView = AddressOf MB_ShowPluginView
                    managedInterface.MB_UninstallPlugin = AddressOf MB_UninstallPlugin
                    ' Among the Setting_ slots, the native table sets GetFieldName,
                    ' GetPersistentStoragePath and GetSkin with _Unmanaged handlers, and shares
                    ' GetSkinElementColor and IsWindowBordersSkinned. Default font, data type,
                    ' user id, web proxy, GetValue and the convert command line are assigned here
                    ' alone.
                    managedInterface.Setting_GetFieldName = AddressOf MB_Setting_GetFieldName_Managed
                    managedInterface.Setting_GetPersistentStoragePath = AddressOf Setting_GetPersistentStoragePath_Managed
                    managedInterface.Setting_GetSkin = AddressOf Setting_GetSkin_Managed
                    managedInterface.Setting_GetSkinElementColor = AddressOf Setting_GetSkinElementColor
                    managedInterface.Setting_IsWindowBordersSkinned = AddressOf Setting_IsWindowBordersSkinned
                    managedInterface.Setting_GetDefaultFont = AddressOf Setting_GetDefaultFont
                    managedInterface.Setting_GetDataType = AddressOf Setting_GetDataType
                    managedInterface.Setting_GetLastFmUserId = AddressOf Setting_GetLastFmId_Managed
                    managedInterface.Setting_GetWebProxy = AddressOf Setting_GetWebProxy_Managed
                    managedInterface.Setting_GetValue = AddressOf Setting_GetValue
                    managedInterface.Setting_GetFileConvertCommandLine = AddressOf Setting_GetFileConvertCommandLine
                    ' File property and file tag requests share one handler. The same pairing is
                    ' used for the now playing, now playing list, pending and native interfaces.
                    managedInterface.Library_GetFileProperty = AddressOf Library_GetFileTag_Managed
                    managedInterface.Library_GetFileTag = AddressOf Library_GetFileTag_Managed
                    ' Library_GetFileTags and the three device persistent id slots have no native
                    ' counterpart. The native table covers single tag and property reads,
                    ' SetFileTag, CommitTagsToFile, lyrics, artwork and the three basic query
                    ' slots.
                    managedInterface.Library_GetFileTags = AddressOf Library_GetFileTags_Managed
                    managedInterface.Library_SetFileTag = AddressOf Library_SetFileTag
                    managedInterface.Library_GetDevicePersistentId = AddressOf Library_GetDevicePersistentId_Managed
                    managedInterface.Library_SetDevicePersistentId = AddressOf Library_SetDevicePersistentId_Managed
                    managedInterface.Library_FindDevicePersistentId = AddressOf Library_FindDevicePersistentId_Managed
                    managedInterface.Library_CommitTagsToFile = AddressOf Library_CommitTagsToFile
                    managedInterface.Library_AddFileToLibrary = AddressOf Library_AddFileToLibrary
                    managedInterface.Library_GetSyncDelta = AddressOf Library_GetSyncDelta
                    managedInterface.Library_GetLyrics = AddressOf Library_GetLyrics_Managed
                    managedInterface.Library_GetArtwork = AddressOf Library_GetArtwork_Managed
                    managedInterface.Library_GetArtworkEx = AddressOf Library_GetArtworkEx_Managed
                    managedInterface.Library_SetArtworkEx = AddressOf Library_SetArtworkEx_Managed
                    managedInterface.Library_GetArtworkUrl = AddressOf Library_GetArtworkUrl_Managed
                    managedInterface.Library_GetArtistPicture = AddressOf Library_GetArtistPicture_Managed
                    managedInterface.Library_GetArtistPictureUrls = AddressOf Library_GetArtistPictureUrls_Managed
                    managedInterface.Library_GetArtistPictureThumb = AddressOf Library_GetArtistPictureThumb_Managed
                    ' Library_QueryFiles is bound to the same handler in both tables. The
                    ' next-file and all-files getters carry the _Managed suffix and are paired
                    ' with _Unmanaged versions below. QueryFilesEx, QuerySimilarArtists and the
                    ' lookup-table pair appear in this table alone.
                    managedInterface.Library_QueryFiles = AddressOf Library_QueryFiles
                    managedInterface.Library_QueryGetNextFile = AddressOf Library_QueryGetNextFile_Managed
                    managedInterface.Library_QueryGetAllFiles = AddressOf Library_QueryGetAllFiles_Managed
                    managedInterface.Library_QueryFilesEx = AddressOf Library_QueryFilesEx_Managed
                    managedInterface.Library_QuerySimilarArtists = AddressOf Library_QuerySimilarArtists_Managed
                    managedInterface.Library_QueryLookupTable = AddressOf Library_QueryLookupTable
                    managedInterface.Library_QueryGetLookupTableValue = AddressOf Library_QueryGetLookupTableValue_Managed
                    managedInterface.Player_GetPosition = AddressOf Player_GetPosition
                    managedInterface.Player_SetPosition = AddressOf Player_SetPosition
                    managedInterface.Player_GetPlayState = AddressOf Player_GetPlayState
                    ' The native table sets the position, play state, play/pause, stop,
                    ' stop-after-current, previous and next track, auto DJ start and end, volume,
                    ' mute, shuffle, repeat, equaliser, DSP and scrobble slots. GetButtonEnabled,
                    ' the album skips, QueueRandomTracks, the display getters, ShowEqualiser,
                    ' GetAutoDjEnabled, GetStopAfterCurrentEnabled, crossfade, replay gain,
                    ' OpenStreamHandle, UpdatePlayStatistics and the output-device pair are
                    ' assigned here alone.
                    managedInterface.Player_GetButtonEnabled = AddressOf Player_GetButtonEnabled
                    managedInterface.Player_PlayPause = AddressOf Player_PlayPause
                    managedInterface.Player_Stop = AddressOf Player_Stop
                    managedInterface.Player_StopAfterCurrent = AddressOf Player_StopAfterCurrent
                    managedInterface.Player_PlayPreviousTrack = AddressOf Player_PlayPreviousTrack
                    managedInterface.Player_PlayNextTrack = AddressOf Player_PlayNextTrack
                    managedInterface.Player_PlayPreviousAlbum = AddressOf Player_PlayPreviousAlbum
                    managedInterface.Player_PlayNextAlbum = AddressOf Player_PlayNextAlbum
                    managedInterface.Player_QueueRandomTracks = AddressOf Player_QueueRandomTracks
                    managedInterface.Player_StartAutoDj = AddressOf Player_StartAutoDj
                    managedInterface.Player_EndAutoDj = AddressOf Player_EndAutoDj
                    managedInterface.Player_GetVolume = AddressOf Player_GetVolume
                    managedInterface.Player_SetVolume = AddressOf Player_SetVolume
                    managedInterface.Player_GetMute = AddressOf Player_GetMute
                    managedInterface.Player_SetMute = AddressOf Player_SetMute
                    managedInterface.Player_GetShuffle = AddressOf Player_GetShuffle
                    managedInterface.Player_SetShuffle = AddressOf Player_SetShuffle
                    managedInterface.Player_GetRepeat = AddressOf Player_GetRepeat
                    managedInterface.Player_SetRepeat = AddressOf Player_SetRepeat
                    managedInterface.Player_GetEqualiserEnabled = AddressOf Player_GetEqualiserEnabled
                    managedInterface.Player_SetEqualiserEnabled = AddressOf Player_SetEqualiserEnabled
                    managedInterface.Player_GetDspEnabled = AddressOf Player_GetDspEnabled
                    managedInterface.Player_SetDspEnabled = AddressOf Player_SetDspEnabled
                    managedInterface.Player_GetScrobbleEnabled = AddressOf Player_GetScrobbleEnabled
                    managedInterface.Player_SetScrobbleEnabled = AddressOf Player_SetScrobbleEnabled
                    managedInterface.Player_GetShowTimeRemaining = AddressOf Player_GetShowTimeRemaining
                    managedInterface.Player_GetShowRatingTrack = AddressOf Player_GetShowRatingTrack
                    managedInterface.Player_GetShowRatingLove = AddressOf Player_GetShowRatingLove
                    managedInterface.Player_ShowEqualiser = AddressOf Player_ShowEqualiser
                    managedInterface.Player_GetAutoDjEnabled = AddressOf Player_GetAutoDjEnabled
                    managedInterface.Player_GetStopAfterCurrentEnabled = AddressOf Player_GetStopAfterCurrentEnabled
                    managedInterface.Player_GetCrossfade = AddressOf Player_GetCrossfade
                    managedInterface.Player_SetCrossfade = AddressOf Player_SetCrossfade
                    managedInterface.Player_GetReplayGainMode = AddressOf Player_GetReplayGainMode
                    managedInterface.Player_SetReplayGainMode = AddressOf Player_SetReplayGainMode
                    managedInterface.Player_OpenStreamHandle = AddressOf Player_OpenStreamHandle
                    managedInterface.Player_UpdatePlayStatistics = AddressOf Player_UpdatePlayStatistics
                    managedInterface.Player_GetOutputDevices = AddressOf Player_GetOutputDevices
                    managedInterface.Player_SetOutputDevice = AddressOf Player_SetOutputDevice
                    ' The NowPlaying slots follow the same _Managed and _Unmanaged split. The
                    ' native table covers the file URL, duration, tag and property reads, lyrics
                    ' and artwork. The downloaded lyrics and artwork, artist picture, soundtrack,
                    ' spectrum and sound graph slots are filled for managed plugins alone.
                    managedInterface.NowPlaying_GetFileUrl = AddressOf NowPlaying_GetFileUrl_Managed
                    managedInterface.NowPlaying_GetDuration = AddressOf NowPlaying_GetDuration
                    managedInterface.NowPlaying_GetFileProperty = AddressOf NowPlaying_GetFileTag_Managed
                    managedInterface.NowPlaying_GetFileTag = AddressOf NowPlaying_GetFileTag_Managed
                    managedInterface.NowPlaying_GetFileTags = AddressOf NowPlaying_GetFileTags_Managed
                    managedInterface.NowPlaying_GetLyrics = AddressOf NowPlaying_GetLyrics_Managed
                    managedInterface.NowPlaying_GetDownloadedLyrics = AddressOf NowPlaying_GetDownloadedLyrics_Managed
                    managedInterface.NowPlaying_GetArtwork = AddressOf NowPlaying_GetArtwork_Managed
                    managedInterface.NowPlaying_GetArtworkUrl = AddressOf NowPlaying_GetArtworkUrl_Managed
                    managedInterface.NowPlaying_GetDownloadedArtwork = AddressOf NowPlaying_GetDownloadedArtwork_Managed
                    managedInterface.NowPlaying_GetDownloadedArtworkUrl = AddressOf NowPlaying_GetDownloadedArtworkUrl_Managed
                    managedInterface.NowPlaying_GetArtistPicture = AddressOf NowPlaying_GetArtistPicture_Managed
                    managedInterface.NowPlaying_GetArtistPictureUrls = AddressOf NowPlaying_GetArtistPictureUrls_Managed
                    managedInterface.NowPlaying_IsSoundtrack = AddressOf NowPlaying_IsSoundtrack
                    managedInterface.NowPlaying_GetSoundtrackPictureUrls = AddressOf NowPlaying_GetSoundtrackPictureUrls_Managed
                    managedInterface.NowPlaying_GetArtistPictureThumb = AddressOf NowPlaying_GetArtistPictureThumb_Managed
                    ' These three slots point at handlers spelled NowPlaying_GetSprectrumData,
                    ' NowPlaying_GetGetSoundGraph and NowPlaying_GetGetSoundGraphEx. A search by
                    ' slot name will therefore not find the handler.
                    managedInterface.NowPlaying_GetSpectrumData = AddressOf NowPlaying_GetSprectrumData
                    managedInterface.NowPlaying_GetSoundGraph = AddressOf NowPlaying_GetGetSoundGraph
                    managedInterface.NowPlaying_GetSoundGraphEx = AddressOf NowPlaying_GetGetSoundGraphEx
                    ' Of the now playing list slots, the native table sets Clear, QueryFiles with
                    ' its two getters, PlayNow, QueueNext, QueueLast and PlayLibraryShuffled. The
                    ' index lookups, per-file reads, Ex query, prior and following tests,
                    ' multi-file queue calls, RemoveAt and MoveFiles are set in this table alone.
                    managedInterface.NowPlayingList_Clear = AddressOf NowPlayingList_Clear
                    managedInterface.NowPlayingList_GetCurrentIndex = AddressOf NowPlayingList_GetCurrentIndex
                    managedInterface.NowPlayingList_GetNextIndex = AddressOf NowPlayingList_GetNextIndex
                    managedInterface.NowPlayingList_GetFileUrl = AddressOf NowPlayingList_GetFileUrl_Managed
                    managedInterface.NowPlayingList_GetFileProperty = AddressOf NowPlayingList_GetFileTag_Managed
                    managedInterface.NowPlayingList_GetFileTag = AddressOf NowPlayingList_GetFileTag_Managed
                    managedInterface.NowPlayingList_GetFileTags = AddressOf NowPlayingList_GetFileTags_Managed
                    managedInterface.NowPlayingList_QueryFiles = AddressOf NowPlayingList_QueryFiles
                    managedInterface.NowPlayingList_QueryGetNextFile = AddressOf NowPlayingList_QueryGetNextFile_Managed
                    managedInterface.NowPlayingList_QueryGetAllFiles = AddressOf NowPlayingList_QueryGetAllFiles_Managed
                    managedInterface.NowPlayingList_QueryFilesEx = AddressOf NowPlayingList_QueryFilesEx_Managed
                    managedInterface.NowPlayingList_IsAnyPriorTracks = AddressOf NowPlayingList_IsAnyPriorTracks
                    managedInterface.NowPlayingList_IsAnyFollowingTracks = AddressOf NowPlayingList_IsAnyFollowingTracks
                    managedInterface.NowPlayingList_PlayNow = AddressOf NowPlayingList_PlayNow
                    managedInterface.NowPlayingList_QueueNext = AddressOf NowPlayingList_QueueNext
                    managedInterface.NowPlayingList_QueueFilesNext = AddressOf NowPlayingList_QueueFilesNext_Managed
                    managedInterface.NowPlayingList_QueueLast = AddressOf NowPlayingList_QueueLast
                    managedInterface.NowPlayingList_QueueFilesLast = AddressOf NowPlayingList_QueueFilesLast_Managed
                    managedInterface.NowPlayingList_PlayLibraryShuffled = AddressOf NowPlayingList_PlayLibraryShuffled
                    managedInterface.NowPlayingList_RemoveAt = AddressOf NowPlayingList_RemoveAt
                    managedInterface.NowPlayingList_MoveFiles = AddressOf NowPlayingList_MoveFiles
                    ' The native table sets only the playlist enumeration, Playlist_GetType and
                    ' the three file query slots. Naming, membership, the Ex query, create,
                    ' delete, set, add, remove, move and play are left to managed plugins. Unlike
                    ' Library_QueryFilesEx, Playlist_QueryFilesEx is bound to a handler without
                    ' the _Managed suffix.
                    managedInterface.Playlist_QueryPlaylists = AddressOf Playlist_QueryPlaylists
                    managedInterface.Playlist_QueryGetNextPlaylist = AddressOf Playlist_QueryGetNextPlaylist_Managed
                    managedInterface.Playlist_GetName = AddressOf Playlist_GetName_Managed
                    managedInterface.Playlist_GetType = AddressOf Playlist_GetType
                    managedInterface.Playlist_IsInList = AddressOf Playlist_IsInList
                    managedInterface.Playlist_QueryFiles = AddressOf Playlist_QueryFiles
                    managedInterface.Playlist_QueryGetNextFile = AddressOf Playlist_QueryGetNextFile_Managed
                    managedInterface.Playlist_QueryGetAllFiles = AddressOf Playlist_QueryGetAllFiles_Managed
                    managedInterface.Playlist_QueryFilesEx = AddressOf Playlist_QueryFilesEx
                    managedInterface.Playlist_CreatePlaylist = AddressOf Playlist_CreatePlaylist_Managed
                    managedInterface.Playlist_DeletePlaylist = AddressOf Playlist_DeletePlaylist_Managed
                    managedInterface.Playlist_SetFiles = AddressOf Playlist_SetFiles_Managed
                    managedInterface.Playlist_AddFiles = AddressOf Playlist_AddFiles_Managed
                    managedInterface.Playlist_RemoveAt = AddressOf Playlist_RemoveAt
                    managedInterface.Playlist_MoveFiles = AddressOf Playlist_MoveFiles
                    managedInterface.Playlist_PlayNow = AddressOf Playlist_PlayNow
                    ' None of the Pending, Podcasts or Sync slots from here to the end of this
                    ' table has an entry in the native table.
                    managedInterface.Pending_GetFileUrl = AddressOf Pending_GetFileUrl
                    managedInterface.Pending_GetFileProperty = AddressOf Pending_GetFileTag
                    managedInterface.Pending_GetFileTag = AddressOf Pending_GetFileTag
                    managedInterface.Podcasts_QuerySubscriptions = AddressOf Podcasts_QuerySubscriptions_Managed
                    managedInterface.Podcasts_GetSubscription = AddressOf Podcasts_GetSubscription_Managed
                    managedInterface.Podcasts_GetSubscriptionArtwork = AddressOf Podcasts_GetSubscriptionArtwork_Managed
                    managedInterface.Podcasts_GetSubscriptionEpisodes = AddressOf Podcasts_GetSubscriptionEpisodes_Managed
                    managedInterface.Podcasts_GetSubscriptionEpisode = AddressOf Podcasts_GetSubscriptionEpisode_Managed
                    managedInterface.Sync_FileStart = AddressOf Sync_FileStart
                    managedInterface.Sync_FileEnd = AddressOf Sync_FileEnd
                    managedInterface.Sync_FileDeleteStart = AddressOf Sync_FileDeleteStart
                    managedInterface.Sync_FileDeleteEnd = AddressOf Sync_FileDeleteEnd

                    'initialise plugin
                    Dim pluginAssembly As [Assembly] = [Assembly].LoadFrom(Win32.NativeIO.ToSystemPath(Url))
                    ' The class must be named ObvaTo.Plugin, matched ignoring case.
                    ' CreateInstance returns Nothing when no such type exists, and that is
                    ' recorded as the load error.
                    managedPlugin = pluginAssembly.CreateInstance("ObvaTo.Plugin", True)
                    If managedPlugin Is Nothing Then
                        ' EntryPointNotFoundException is reused for every missing required entry,
                        ' and its message holds the missing name. Here the name is
                        ' "ObvaTo.Plugin". Below it is Initialise, GetProviders, RetrieveLyrics,
                        ' RetrieveArtwork or ReceiveNotification, so the message is what tells the
                        ' cases apart.
                        [Error] = New System.EntryPointNotFoundException("ObvaTo.Plugin")
                        ' Leaving here skips the method scan. No slot, registration or event
                        ' handler below is set for this plugin.
                        Exit Sub
                    End If

                    'invoke plugin methods
                    Dim initialiseMethod As MethodInfo = Nothing
                    ' Every type in the assembly whose simple name is "Plugin" is searched, in any
                    ' namespace and ignoring case, not only the type created above. When several
                    ' methods share a name, each later match replaces the earlier one.
                    Dim allClasses As System.Type() = pluginAssembly.GetTypes
                    Dim searchClass As System.Type
                    ' Types are visited in the order GetTypes returns them, and Initialise is
                    ' invoked the moment it is matched. The plugin's own code therefore runs in
                    ' the middle of the scan: slots matched before it are already set while it
                    ' runs, and later ones are not. GetTypes throws ReflectionTypeLoadException
                    ' when a type in the assembly cannot be loaded, and that exception ends up in
                    ' Error.
                    For Each searchClass In allClasses
                        If String.Compare(searchClass.Name, "Plugin", StringComparison.OrdinalIgnoreCase) = 0 Then
                            ' GetMethods without binding flags returns public instance and static
                            ' methods, inherited ones included. A non-public method with a
                            ' matching name is not found and counts as absent.
                            Dim allMethods As MethodInfo() = searchClass.GetMethods
                            Dim searchMethod As MethodInfo
                            For Each searchMethod In allMethods
                                ' The If/ElseIf chain tests Initialise first and then the other
                                ' names in a fixed order, so each method lands in at most one
                                ' slot. Most names are matched ignoring case.
                                ' OnDockablePanelCreated, GetMenuItems and the device group from
                                ' GetDeviceProperties to Eject use Ordinal, so those must match
                                ' case exactly.
                                If String.Compare(searchMethod.Name, "Initialise", StringComparison.OrdinalIgnoreCase) = 0 Then
                                    ' initialiseMethod is set here and nowhere else, so the check
                                    ' after the scan reports a plugin with no Initialise. An
                                    ' Initialise that is found but throws is reported through its
                                    ' own exception by the outer Catch instead.
                                    initialiseMethod = searchMethod
                                    ' Initialise takes a raw pointer, so the interface struct is
                                    ' copied into unmanaged memory. That memory is freed in the
                                    ' Finally below as soon as Initialise returns, so the plugin
                                    ' must copy the struct during the call and must not keep the
                                    ' pointer.
                                    Dim unmanagedInterface As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(managedInterface))
                                    Marshal.StructureToPtr(managedInterface, unmanagedInterface, True)
                                    ' The inner Try has no Catch. An exception from Invoke or from
                                    ' a field read passes through this Finally, which frees the
                                    ' block, and then reaches the outer Catch.
                                    Try
                                        ' Any exception thrown inside the plugin reaches the outer
                                        ' Catch wrapped in a TargetInvocationException and ends up
                                        ' in Error.
                                        Dim pluginInformationInstance = initialiseMethod.Invoke(managedPlugin, New Object() {unmanagedInterface})
                                        ' If Initialise returns Nothing, calling GetType raises
                                        ' NullReferenceException, which becomes Error. GetField
                                        ' without binding flags finds public fields only, so every
                                        ' value read below must be a public field on the returned
                                        ' object, not a property.
                                        Dim selector As System.Type = pluginInformationInstance.GetType

                                        ' The returned object is read purely by field name. If a
                                        ' field is missing, GetField returns Nothing, the call
                                        ' throws, and the outer Catch records that exception as
                                        ' the load error.
                                        Name = CType(selector.GetField("Name").GetValue(pluginInformationInstance), String)
                                        Description = CType(selector.GetField("Description").GetValue(pluginInformationInstance), String)
                                        Author = CType(selector.GetField("Author").GetValue(pluginInformationInstance), String)
                                        ' TargetApplication is stored as the device name. An empty
                                        ' value is replaced by Name further down.
                                        DeviceName = CType(selector.GetField("TargetApplication").GetValue(pluginInformationInstance), String)
                                        ' Type decides what the checks after the scan require. A
                                        ' Storage plugin that has GetDeviceProperties gets a
                                        ' VirtualDevice. ArtworkRetrieval and LyricsRetrieval
                                        ' plugins must have GetProviders and their own Retrieve
                                        ' method.
                                        Type = CType(selector.GetField("Type").GetValue(pluginInformationInstance), PluginType)
                                        ' Each version field must convert to Short.
                                        Dim versionMajor As Int16 = CType(selector.GetField("VersionMajor").GetValue(pluginInformationInstance), Short)
                                        Dim versionMinor As Int16 = CType(selector.GetField("VersionMinor").GetValue(pluginInformationInstance), Short)
                                        Dim revision As Int16 = CType(selector.GetField("Revision").GetValue(pluginInformationInstance), Short)
                                        ' Major 1, minor 2 and revision 15 give "1.2.15".
                                        Version = versionMajor & "." & versionMinor & "." & revision
                                        ' Name, Description, Author, DeviceName, Type and Version
                                        ' are already stored when the version check below rejects
                                        ' the plugin. A rejected plugin therefore still carries
                                        ' its reported details alongside the error.
                                        Dim minInterfaceVersion As Int16 = CType(selector.GetField("MinInterfaceVersion").GetValue(pluginInformationInstance), Short)
                                        Dim minApiRevision As Int16 = CType(selector.GetField("MinApiRevision").GetValue(pluginInformationInstance), Short)

                                        ' A plugin is rejected when it needs a newer interface or
                                        ' API than the numbers set above. For example,
                                        ' MinApiRevision 54 against ApiRevision 53 gives
                                        ' NotSupportedException.
                                        If minInterfaceVersion > managedInterface.InterfaceVersion OrElse minApiRevision > managedInterface.ApiRevision Then
                                            ' NotSupportedException is created without a message,
                                            ' so Error does not say which minimum failed or what
                                            ' numbers were involved. The native check below
                                            ' behaves the same way.
                                            [Error] = New System.NotSupportedException
                                            ' Leaving here, still inside the scan, skips the
                                            ' remaining methods and types. Slots and shared
                                            ' registrations made earlier in the scan remain set.
                                            Exit Sub
                                        End If

                                        ' CType from Object performs a runtime numeric conversion.
                                        ' A field holding an enum or another integral value is
                                        ' accepted as long as it converts to Integer; otherwise
                                        ' the exception becomes Error.
                                        Dim receiveNotifications As Integer = CType(selector.GetField("ReceiveNotifications").GetValue(pluginInformationInstance), Integer)
                                        ' This is the height the plugin asks for its configuration
                                        ' panel.
                                        SettingsPanelHeight = CType(selector.GetField("ConfigurationPanelHeight").GetValue(pluginInformationInstance), Integer)

                                        ' The notification mask is decoded bit by bit: 1 is player
                                        ' events, 2 is the data stream, 4 is tag events, 8 is
                                        ' downloads. For example, a mask of 5 turns on player and
                                        ' tag notifications only.
                                        receivePlayerNotifications = ((receiveNotifications And 1) = 1)
                                        receiveTagNotifications = ((receiveNotifications And 4) = 4)
                                        receiveDataStream = ((receiveNotifications And 2) = 2)
                                        receiveDownloadNotifications = ((receiveNotifications And 8) = 8)
                                    Finally
                                        ' This also runs when the version check exits early, so
                                        ' the block is freed on every path out of Initialise.
                                        Marshal.FreeHGlobal(unmanagedInterface)
                                    End Try
                                Else
                                    ' From here on, each branch stores the MethodInfo it matched,
                                    ' and nothing in this method invokes those slots. A few
                                    ' branches also write to shared state at match time:
                                    ' OnDockablePanelCreated, PlayVideo, Navigate, methods with
                                    ' the CustomFunc_ prefix, and GetRenderingDevices.
                                    If String.Compare(searchMethod.Name, "SaveSettings", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedSaveSettingsProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "Close", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedCloseProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "Configure", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedConfigureProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "CreatePanel", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedCreatePanelProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "ClosePanel", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedClosePanelProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "Uninstall", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedUninstallProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "ReceiveNotification", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedNotifyProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "OnDockablePanelCreated", StringComparison.Ordinal) = 0 Then
                                        ' IsDockablePanel is set just because the method exists.
                                        ' The method itself goes into
                                        ' managedOnDockablePanelCreatedProc after the header is
                                        ' written.
                                        IsDockablePanel = True
                                        ' The header collection is keyed by Id, so two plugins
                                        ' whose file names differ only in case write to the same
                                        ' key. The lock is taken on the collection object itself.
                                        SyncLock Settings.EnvironmentConfiguration.PluginPanelHeader
                                            ' The header gets whatever DeviceName holds at this
                                            ' point in the scan. If Initialise has not been
                                            ' matched yet, it is still unset, and the Name
                                            ' fallback further down does not update this entry.
                                            Settings.EnvironmentConfiguration.PluginPanelHeader(Id) = DeviceName
                                        End SyncLock
                                        managedOnDockablePanelCreatedProc = searchMethod

                                    ElseIf String.Compare(searchMethod.Name, "GetMenuItems", StringComparison.Ordinal) = 0 Then
                                        managedGetHeaderMenuItemsProc = searchMethod

                                        '-- input plugin specific functionality ----
                                        '  controlled by Player
                                    ElseIf String.Compare(searchMethod.Name, "InitialiseStream", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedInitialiseStreamProc = searchMethod
                                        ' Input plugins hook the player's pending-play event only
                                        ' after every check further down has passed.

                                        '-- dsp plugin specific functionality ----
                                    ElseIf String.Compare(searchMethod.Name, "GetDspPlugins", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        ' No check after the scan looks at the DSP slots, so a
                                        ' plugin may expose any subset of them without a load
                                        ' error.
                                        managedGetDspPluginsProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "GetDspPluginName", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedGetDspPluginNameProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "GetDspPluginDescription", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedGetDspPluginDescriptionProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "GetDspPluginDll", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedGetDspPluginDllProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "StartDspPlugin", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedStartDspPluginProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "StopDspPlugin", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedStopDspPluginProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "ConfigureDspPlugin", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedConfigureDspPluginProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "AssignDspToStream", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedAssignDspToStreamProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "RemoveDspFromStream", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedRemoveDspFromStreamProc = searchMethod

                                        '-- video player specific functionality ----
                                    ElseIf String.Compare(searchMethod.Name, "PlayVideo", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        ' This registration happens during the scan, before the
                                        ' Name, Description, Author and ReceiveNotification
                                        ' checks. It is therefore already in place if one of those
                                        ' later sets Error. The Navigate, GetRenderingDevices and
                                        ' CustomFunc_ registrations are made at the same point in
                                        ' the same way.
                                        managedVideoPlayerProc = searchMethod
                                        ' One plugin is held as the video player at a time, so the
                                        ' last plugin loaded that exposes PlayVideo takes this
                                        ' slot.
                                        PluginManager.VideoPlayerPlugin = Me
                                        '-- view specific functionality ----
                                    ElseIf String.Compare(searchMethod.Name, "GetViewInformation", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        ' The view slots are stored with no pairing check, so a
                                        ' plugin can expose GetViewInformation without ShowView or
                                        ' the reverse.
                                        managedGetViewsProc = searchMethod
                                    ElseIf String.Compare(searchMethod.Name, "ShowView", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedSetViewProc = searchMethod
                                        '-- tree-view specific functionality ----
                                    ElseIf String.Compare(searchMethod.Name, "Navigate", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        managedNavigateTo = searchMethod
                                        ' As with the video player, the last plugin loaded that
                                        ' exposes Navigate takes this slot.
                                        PluginManager.WebBrowserPlugin = Me
                                    Else
                                        ' "CustomFunc_" is 11 characters, so Substring(11) removes
                                        ' exactly the prefix. For example, a method named
                                        ' CustomFunc_Reverse registers under "Reverse". The prefix
                                        ' test ignores case, but the remaining name keeps the
                                        ' method's own casing.
                                        If searchMethod.Name.StartsWith("CustomFunc_", StringComparison.OrdinalIgnoreCase) Then
                                            'register any custom function handler (with access to plugin object)
                                            Dim funcName As String = searchMethod.Name.Substring(11)
                                            ' The shared CustomFunctions collection is written
                                            ' under a lock on itself. The entry pairs the method
                                            ' with managedPlugin, the ObvaTo.Plugin instance
                                            ' created above, even when the method was found on
                                            ' another type named Plugin.
                                            SyncLock PluginManager.CustomFunctions
                                                PluginManager.CustomFunctions(funcName) = New PluginCustomFunctionInfo(funcName, managedPlugin, searchMethod, -1)
                                            End SyncLock
                                        ElseIf String.Compare(searchMethod.Name, "GetRenderingDevices", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            'register upnp output plugin
                                            managedGetRenderingDevicesFunc = searchMethod
                                            ' The last plugin loaded that exposes
                                            ' GetRenderingDevices becomes the UPnP output.
                                            PluginManager.UpnpOutputPlugin = Me
                                        ElseIf String.Compare(searchMethod.Name, "SetActiveRenderingDevice", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            ' The rendering-device slots other than
                                            ' GetRenderingDevices register nothing. Only
                                            ' GetRenderingDevices makes this plugin the UPnP
                                            ' output, and no check after the scan looks at any of
                                            ' these slots.
                                            managedSetActiveRenderingDeviceFunc = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetRenderingSettings", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedGetRenderingDeviceSettingsFunc = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "PlayToDevice", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedPlayToRenderingDeviceFunc = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "QueueNext", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedQueueNextToRenderingDeviceFunc = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetPlayPosition", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedDeviceGetPlayPositionFunc = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "SetPlayPosition", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedDeviceSetPlayPositionFunc = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetProviders", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            ' GetProviders is required after the scan for
                                            ' ArtworkRetrieval and LyricsRetrieval plugins. For
                                            ' other types it is stored if present and not checked.
                                            managedGetProvidersFunc = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "RetrieveLyrics", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            ' RetrieveLyrics and RetrieveArtwork fill the two
                                            ' slots that the Select Case after the scan checks.
                                            ' QueryReleases and GetReleaseInformation are stored
                                            ' without any check.
                                            managedAutoTagLyricsProc = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "QueryReleases", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedQueryReleasesProc = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetReleaseInformation", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedGetReleasesInformationProc = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "RetrieveArtwork", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedAutoTagArtworkProc = searchMethod

                                        ElseIf String.Compare(searchMethod.Name, "GetDeviceProperties", StringComparison.Ordinal) = 0 Then
                                            'storage device specific functionality, kept after the scan for a storage plugin
                                            managedDevicePropertiesProc = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetDriveSpaceUsed", StringComparison.Ordinal) = 0 Then
                                            managedDeviceSpaceUsed = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "SetSynchronisationParameters", StringComparison.Ordinal) = 0 Then
                                            managedDeviceSetSynchronisationParameters = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "PrepareSynchronise", StringComparison.Ordinal) = 0 Then
                                            managedDevicePrepareSynchronise = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "Synchronise", StringComparison.Ordinal) = 0 Then
                                            managedDeviceSynchronise = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "SynchroniseAbort", StringComparison.Ordinal) = 0 Then
                                            managedDeviceSynchroniseAbort = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "Eject", StringComparison.Ordinal) = 0 Then
                                            managedDeviceEject = searchMethod

                                            'storage specific functionality
                                        ElseIf String.Compare(searchMethod.Name, "SetNotificationCallback", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            ' The storage slots are matched ignoring case, and
                                            ' none is required after the scan. GetFile, GetFiles
                                            ' and GetFilesEx are compared as whole names, so each
                                            ' lands in its own slot and none shadows another.
                                            managedSetNotificationCallback = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "Refresh", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageRefresh = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "IsReady", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageIsReady = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetIcon", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageGetIcon = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "FolderExists", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageFolderExists = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetFolders", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageGetFolders = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetFiles", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageGetFiles = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetFilesEx", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageGetFilesEx = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "FileExists", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageFileExists = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetFile", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageGetFile = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetFileArtwork", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageGetFileArtwork = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "DeleteFolder", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageDeleteFolder = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "DeleteFile", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageDeleteFile = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "DeletePlaylist", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageDeletePlaylist = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetPlaylists", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageGetPlaylists = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetPlaylistFiles", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageGetPlaylistFiles = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetStream", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            managedStorageGetStream = searchMethod
                                        ElseIf String.Compare(searchMethod.Name, "GetError", StringComparison.OrdinalIgnoreCase) = 0 Then
                                            ' GetError is the last name tried. Any other public
                                            ' method, inherited ones such as ToString included,
                                            ' matches nothing and is ignored.
                                            managedGetError = searchMethod
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' Initialise is the only entry point every managed plugin must export.
                    If initialiseMethod Is Nothing Then
                        [Error] = New System.EntryPointNotFoundException("Initialise")
                        Exit Sub
                    End If
                    ' VirtualDevice is created only for a Storage plugin that exposes
                    ' GetDeviceProperties; any other combination gets none. The test runs after
                    ' the scan, so its result does not depend on whether Initialise, which sets
                    ' Type, was matched before or after GetDeviceProperties.
                    If Type = PluginType.Storage AndAlso managedDevicePropertiesProc IsNot Nothing Then VirtualDevice = New DeviceProperties
                    ' Artwork and lyrics retrieval plugins must also export GetProviders plus the
                    ' matching Retrieve method, or loading stops with the missing name in Error.
                    If Type = PluginType.ArtworkRetrieval OrElse Type = PluginType.LyricsRetrieval Then
                        ' The GetProviders check comes before the per-type Retrieve check, so a
                        ' retrieval plugin missing both reports GetProviders.
                        If managedGetProvidersFunc Is Nothing Then
                            [Error] = New System.EntryPointNotFoundException("GetProviders")
                            Exit Sub
                        End If
                    End If
                    Select Case Type
                        Case PluginType.LyricsRetrieval
                            ' By this point a lyrics plugin has already passed the GetProviders
                            ' check, so only RetrieveLyrics is tested. Types other than the two
                            ' retrieval types fall through this Select Case with nothing required.
                            If managedAutoTagLyricsProc Is Nothing Then
                                [Error] = New System.EntryPointNotFoundException("RetrieveLyrics")
                                Exit Sub
                            End If
                        Case PluginType.ArtworkRetrieval
                            If managedAutoTagArtworkProc Is Nothing Then
                                [Error] = New System.EntryPointNotFoundException("RetrieveArtwork")
                                Exit Sub
                            End If
                    End Select

                Else
                    'initialise from unmanaged interface
                    unmanagedInterface.InterfaceVersion = 40
                    ' The native branch sets the two version numbers on its own structure, so
                    ' changing one branch's numbers leaves the other's as they were. Slots not
                    ' assigned below hold Nothing in the structure handed to the native plugin.
                    unmanagedInterface.ApiRevision = 53
                    unmanagedInterface.MB_ReleaseString = AddressOf MB_ReleaseString_Unmanaged
                    unmanagedInterface.MB_Trace = AddressOf MB_Trace
                    unmanagedInterface.MB_GetWindowHandle = AddressOf MB_GetWindowHandle
                    unmanagedInterface.MB_RefreshPanels = AddressOf MB_RefreshPanels
                    unmanagedInterface.MB_SendNotification = AddressOf MB_SendNotification
                    unmanagedInterface.MB_AddMenuItem = AddressOf MB_AddMenuItem
                    unmanagedInterface.MB_CreateBackgroundTask = AddressOf MB_CreateBackgroundTask
                    unmanagedInterface.MB_SetBackgroundTaskMessage = AddressOf MB_SetBackgroundTaskMessage
                    unmanagedInterface.Setting_GetFieldName = AddressOf MB_Setting_GetFieldName_Unmanaged
                    unmanagedInterface.Setting_GetPersistentStoragePath = AddressOf Setting_GetPersistentStoragePath_Unmanaged
                    unmanagedInterface.Setting_GetSkin = AddressOf Setting_GetSkin_Unmanaged
                    unmanagedInterface.Setting_GetSkinElementColor = AddressOf Setting_GetSkinElementColor
                    unmanagedInterface.Setting_IsWindowBordersSkinned = AddressOf Setting_IsWindowBordersSkinned
                    unmanagedInterface.Library_GetFileProperty = AddressOf Library_GetFileTag_Unmanaged
                    unmanagedInterface.Library_GetFileTag = AddressOf Library_GetFileTag_Unmanaged
                    unmanagedInterface.Library_SetFileTag = AddressOf Library_SetFileTag
                    unmanagedInterface.Library_CommitTagsToFile = AddressOf Library_CommitTagsToFile
                    unmanagedInterface.Library_GetLyrics = AddressOf Library_GetLyrics_Unmanaged
                    unmanagedInterface.Library_GetArtwork = AddressOf Library_GetArtwork_Unmanaged
                    unmanagedInterface.Library_QueryFiles = AddressOf Library_QueryFiles
                    unmanagedInterface.Library_QueryGetNextFile = AddressOf Library_QueryGetNextFile_Unmanaged
                    unmanagedInterface.Library_QueryGetAllFiles = AddressOf Library_QueryGetAllFiles_Unmanaged
                    unmanagedInterface.Player_GetPosition = AddressOf Player_GetPosition
                    unmanagedInterface.Player_SetPosition = AddressOf Player_SetPosition
                    unmanagedInterface.Player_GetPlayState = AddressOf Player_GetPlayState
                    unmanagedInterface.Player_PlayPause = AddressOf Player_PlayPause
                    unmanagedInterface.Player_Stop = AddressOf Player_Stop
                    unmanagedInterface.Player_StopAfterCurrent = AddressOf Player_StopAfterCurrent
                    unmanagedInterface.Player_PlayPreviousTrack = AddressOf Player_PlayPreviousTrack
                    unmanagedInterface.Player_PlayNextTrack = AddressOf Player_PlayNextTrack
                    unmanagedInterface.Player_StartAutoDj = AddressOf Player_StartAutoDj
                    unmanagedInterface.Player_EndAutoDj = AddressOf Player_EndAutoDj
                    unmanagedInterface.Player_GetVolume = AddressOf Player_GetVolume
                    unmanagedInterface.Player_SetVolume = AddressOf Player_SetVolume
                    unmanagedInterface.Player_GetMute = AddressOf Player_GetMute
                    unmanagedInterface.Player_SetMute = AddressOf Player_SetMute
                    unmanagedInterface.Player_GetShuffle = AddressOf Player_GetShuffle
                    unmanagedInterface.Player_SetShuffle = AddressOf Player_SetShuffle
                    unmanagedInterface.Player_GetRepeat = AddressOf Player_GetRepeat
                    unmanagedInterface.Player_SetRepeat = AddressOf Player_SetRepeat
                    unmanagedInterface.Player_GetEqualiserEnabled = AddressOf Player_GetEqualiserEnabled
                    unmanagedInterface.Player_SetEqualiserEnabled = AddressOf Player_SetEqualiserEnabled
                    unmanagedInterface.Player_GetDspEnabled = AddressOf Player_GetDspEnabled
                    unmanagedInterface.Player_SetDspEnabled = AddressOf Player_SetDspEnabled
                    unmanagedInterface.Player_GetScrobbleEnabled = AddressOf Player_GetScrobbleEnabled
                    unmanagedInterface.Player_SetScrobbleEnabled = AddressOf Player_SetScrobbleEnabled
                    unmanagedInterface.NowPlaying_GetFileUrl = AddressOf NowPlaying_GetFileUrl_Unmanaged
                    unmanagedInterface.NowPlaying_GetDuration = AddressOf NowPlaying_GetDuration
                    unmanagedInterface.NowPlaying_GetFileProperty = AddressOf NowPlaying_GetFileTag_Unmanaged
                    unmanagedInterface.NowPlaying_GetFileTag = AddressOf NowPlaying_GetFileTag_Unmanaged
                    unmanagedInterface.NowPlaying_GetLyrics = AddressOf NowPlaying_GetLyrics_Unmanaged
                    unmanagedInterface.NowPlaying_GetArtwork = AddressOf NowPlaying_GetArtwork_Unmanaged
                    unmanagedInterface.NowPlayingList_Clear = AddressOf NowPlayingList_Clear
                    unmanagedInterface.NowPlayingList_QueryFiles = AddressOf NowPlayingList_QueryFiles
                    unmanagedInterface.NowPlayingList_QueryGetNextFile = AddressOf NowPlayingList_QueryGetNextFile_Unmanaged
                    unmanagedInterface.NowPlayingList_QueryGetAllFiles = AddressOf NowPlayingList_QueryGetAllFiles_Unmanaged
                    unmanagedInterface.NowPlayingList_PlayNow = AddressOf NowPlayingList_PlayNow
                    unmanagedInterface.NowPlayingList_QueueNext = AddressOf NowPlayingList_QueueNext
                    unmanagedInterface.NowPlayingList_QueueLast = AddressOf NowPlayingList_QueueLast
                    unmanagedInterface.NowPlayingList_PlayLibraryShuffled = AddressOf NowPlayingList_PlayLibraryShuffled
                    unmanagedInterface.Playlist_QueryPlaylists = AddressOf Playlist_QueryPlaylists
                    unmanagedInterface.Playlist_QueryGetNextPlaylist = AddressOf Playlist_QueryGetNextPlaylist_Unmanaged
                    unmanagedInterface.Playlist_GetType = AddressOf Playlist_GetType
                    unmanagedInterface.Playlist_QueryFiles = AddressOf Playlist_QueryFiles
                    unmanagedInterface.Playlist_QueryGetNextFile = AddressOf Playlist_QueryGetNextFile_Unmanaged
                    unmanagedInterface.Playlist_QueryGetAllFiles = AddressOf Playlist_QueryGetAllFiles_Unmanaged

                    'pinvoke plugin
                    unmanagedDllHandle = Win32.LoadWin32Library(Url)
                    ' A zero handle means the library could not be loaded, whether the file is
                    ' missing a dependency or is not a valid DLL for this process.
                    If unmanagedDllHandle = IntPtr.Zero Then
                        ' DllNotFoundException is created without a message, so Error does not
                        ' name the path. The path is still available from Url.
                        [Error] = New System.DllNotFoundException()
                        Exit Sub
                    End If
                    ' GetProcAddress matches export names exactly, case included. A native plugin
                    ' must therefore export Initialise, ReceiveNotification and any optional or
                    ' retrieval entries with exactly these spellings, unlike the managed scan,
                    ' which mostly ignores case.
                    Dim initialiseFuncPtr As IntPtr = Win32.GetProcAddress(unmanagedDllHandle, "Initialise")
                    If initialiseFuncPtr = IntPtr.Zero Then
                        [Error] = New System.EntryPointNotFoundException("Initialise")
                        Exit Sub
                    End If

                    'invoke plugin methods
                    Dim unmanagedInitialise As InitialiseDelegate = _
                        Marshal.GetDelegateForFunctionPointer(initialiseFuncPtr, GetType(InitialiseDelegate))
                    ' Unlike the managed branch, this block is kept in a field and not freed here,
                    ' so the pointer given to the native Initialise stays valid after the call.
                    unmanagedInterfacePtr = Marshal.AllocHGlobal(Marshal.SizeOf(unmanagedInterface))
                    Marshal.StructureToPtr(unmanagedInterface, unmanagedInterfacePtr, True)
                    ' The native Initialise receives the pointer to the copied interface and
                    ' returns a pointer to the plugin's information. PtrToStructure copies that
                    ' into a managed PluginInfo value. Its string fields are still pointers into
                    ' plugin memory and are read on the following lines.
                    Dim pluginInformation As PluginInfo = _
                        Marshal.PtrToStructure(unmanagedInitialise(unmanagedInterfacePtr), GetType(PluginInfo))
                    Type = pluginInformation.Type
                    ' Strings are read as UTF-16. A null pointer yields Nothing, which the Name,
                    ' Description and Author checks below reject.
                    Name = Marshal.PtrToStringUni(pluginInformation.Name)
                    ' PtrToStringUni reads each string up to its first null character. Nothing
                    ' here frees the plugin's string memory; only the copies are stored.
                    Description = Marshal.PtrToStringUni(pluginInformation.Description)
                    ' The version text is built the same way as in the managed branch, for example
                    ' "1.2.15".
                    Version = pluginInformation.VersionMajor & "." & pluginInformation.VersionMinor & "." & pluginInformation.Revision
                    Author = Marshal.PtrToStringUni(pluginInformation.Author)
                    DeviceName = Marshal.PtrToStringUni(pluginInformation.TargetApplication)
                    ' This is the same comparison as in the managed branch, but it reads the
                    ' PluginInfo fields directly instead of using reflection. The resulting
                    ' exception again carries no detail.
                    If pluginInformation.MinInterfaceVersion > unmanagedInterface.InterfaceVersion OrElse _
                        pluginInformation.MinApiRevision > unmanagedInterface.ApiRevision Then
                        [Error] = New System.NotSupportedException
                        Exit Sub
                    End If
                    ' This reads as flag = (mask And flag), so each value is True only when its
                    ' bit is set. Only three flags are read here, so receiveDownloadNotifications
                    ' stays False for native plugins.
                    receivePlayerNotifications = ReceiveNotificationFlags.PlayerEvents = (pluginInformation.ReceiveNotifications And ReceiveNotificationFlags.PlayerEvents)
                    receiveTagNotifications = ReceiveNotificationFlags.TagEvents = (pluginInformation.ReceiveNotifications And ReceiveNotificationFlags.TagEvents)
                    receiveDataStream = ReceiveNotificationFlags.DataStreamEvents = (pluginInformation.ReceiveNotifications And ReceiveNotificationFlags.DataStreamEvents)
                    ' SettingsPanelHeight is taken directly from the structure field, so no
                    ' runtime conversion can fail here as it can in the managed branch.
                    SettingsPanelHeight = pluginInformation.ConfigurationPanelHeight

                    ' SaveSettings, Close, Configure and Uninstall are optional exports. When one
                    ' is absent, its delegate stays Nothing.
                    Dim saveSettingsFuncPtr As IntPtr = Win32.GetProcAddress(unmanagedDllHandle, "SaveSettings")
                    If saveSettingsFuncPtr <> IntPtr.Zero Then
                        unmanagedSaveSettingsProc = Marshal.GetDelegateForFunctionPointer(saveSettingsFuncPtr, GetType(SaveSettingsDelegate))
                    End If
                    Dim closeFuncPtr As IntPtr = Win32.GetProcAddress(unmanagedDllHandle, "Close")
                    If closeFuncPtr <> IntPtr.Zero Then
                        unmanagedCloseProc = Marshal.GetDelegateForFunctionPointer(closeFuncPtr, GetType(CloseDelegate))
                    End If
                    Dim configureFuncPtr As IntPtr = Win32.GetProcAddress(unmanagedDllHandle, "Configure")
                    If configureFuncPtr <> IntPtr.Zero Then
                        unmanagedConfigureProc = Marshal.GetDelegateForFunctionPointer(configureFuncPtr, GetType(ConfigureDelegate))
                    End If
                    Dim uninstallFuncPtr As IntPtr = Win32.GetProcAddress(unmanagedDllHandle, "Uninstall")
                    If uninstallFuncPtr <> IntPtr.Zero Then
                        unmanagedUninstallProc = Marshal.GetDelegateForFunctionPointer(uninstallFuncPtr, GetType(UninstallDelegate))
                    End If
                    ' Native retrieval plugins must export GetProviders and the matching Retrieve
                    ' function, just as managed ones must.
                    If (Type = PluginType.ArtworkRetrieval OrElse Type = PluginType.LyricsRetrieval) Then
                        Dim getProvidersFuncPtr As IntPtr = Win32.GetProcAddress(unmanagedDllHandle, "GetProviders")
                        If getProvidersFuncPtr = IntPtr.Zero Then
                            [Error] = New System.EntryPointNotFoundException("GetProviders")
                            Exit Sub
                        Else
                            ' GetDelegateForFunctionPointer wraps each export in the declared
                            ' delegate type. Each export's real signature and calling convention
                            ' must match that delegate declaration for calls through it to marshal
                            ' correctly.
                            unmanagedGetProvidersFunc = Marshal.GetDelegateForFunctionPointer(getProvidersFuncPtr, GetType(GetProvidersUnmanagedDelegate))
                        End If
                    End If
                    Select Case Type
                        Case PluginType.LyricsRetrieval
                            Dim autoTagLyricsFuncPtr As IntPtr = Win32.GetProcAddress(unmanagedDllHandle, "RetrieveLyrics")
                            If autoTagLyricsFuncPtr = IntPtr.Zero Then
                                [Error] = New System.EntryPointNotFoundException("RetrieveLyrics")
                                Exit Sub
                            Else
                                unmanagedAutoTagLyricsProc = Marshal.GetDelegateForFunctionPointer(autoTagLyricsFuncPtr, GetType(RetrieveLyricsUnmanagedDelegate))
                            End If
                        Case PluginType.ArtworkRetrieval
                            Dim autoTagArtworkFuncPtr As IntPtr = Win32.GetProcAddress(unmanagedDllHandle, "RetrieveArtwork")
                            If autoTagArtworkFuncPtr = IntPtr.Zero Then
                                [Error] = New System.EntryPointNotFoundException("RetrieveArtwork")
                                Exit Sub
                            Else
                                unmanagedAutoTagArtworkProc = Marshal.GetDelegateForFunctionPointer(autoTagArtworkFuncPtr, GetType(RetrieveArtworkUnmanagedDelegate))
                            End If
                    End Select
                End If
                ' When no target application is given, the plugin's own name is used as the device
                ' name.
                If String.IsNullOrEmpty(DeviceName) Then
                    DeviceName = Name
                End If

                ' Name, Description and Author are all required. NullReferenceException is used
                ' only to mark which check failed.
                If String.IsNullOrEmpty(Name) Then
                    [Error] = New System.NullReferenceException
                    Exit Sub
                End If
                If String.IsNullOrEmpty(Description) Then
                    [Error] = New System.NullReferenceException
                    Exit Sub
                End If
                If String.IsNullOrEmpty(Author) Then
                    [Error] = New System.NullReferenceException
                    Exit Sub
                End If

                'start event notification thread
                notificationThread.IsBackground = True
                ' A background thread does not keep the process running once the foreground
                ' threads end. Lowest priority lets other threads run ahead of it.
                notificationThread.Priority = ThreadPriority.Lowest 'background
                ' The thread is started before the ReceiveNotification check below, so it is
                ' already running if that check sets Error.
                notificationThread.Start()

                'connect notifcations
                If isDotNetDll Then
                    ' ReceiveNotification is required of every plugin, managed or native.
                    If managedNotifyProc Is Nothing Then
                        ' managedNotifyProc was filled during the scan, so managed plugins need no
                        ' further lookup here. The native branch looks up its export only at this
                        ' point.
                        [Error] = New System.EntryPointNotFoundException("ReceiveNotification")
                        Exit Sub
                    End If
                Else
                    ' The native ReceiveNotification export is looked up only after the
                    ' information checks. A native plugin that lacks it still has Initialise, the
                    ' optional exports and any retrieval delegates bound when Error is set.
                    Dim receiveNotificationFuncPtr As IntPtr = Win32.GetProcAddress(unmanagedDllHandle, "ReceiveNotification")
                    If receiveNotificationFuncPtr = IntPtr.Zero Then
                        [Error] = New System.EntryPointNotFoundException("ReceiveNotification")
                        Exit Sub
                    Else
                        unmanagedNotifyProc = Marshal.GetDelegateForFunctionPointer(receiveNotificationFuncPtr, GetType(ReceiveNotificationUnmanagedDelegate))
                    End If
                End If
                ' Only the player flag attaches handlers here. Tag and data-stream flags are
                ' stored but add no handlers in this method.
                If receivePlayerNotifications Then
                    ' Each AddHandler stores a delegate to this object's method in the event, so
                    ' this Plugin stays reachable for as long as the event sources are.
                    ' PlayStarted and StreamMetadataChanged share MediaPlayManager_TrackChanged,
                    ' while StreamMetadataChanging goes to MediaPlayManager_TrackChanging.
                    AddHandler MusicBee.Media.PlayManager.StreamMetadataChanging, AddressOf MediaPlayManager_TrackChanging
                    AddHandler MusicBee.Media.PlayManager.PlayStarted, AddressOf MediaPlayManager_TrackChanged
                    AddHandler MusicBee.Media.PlayManager.StreamMetadataChanged, AddressOf MediaPlayManager_TrackChanged
                    AddHandler MusicBee.Media.PlayManager.PlayStateChanged, AddressOf MediaPlayManager_PlayStateChanged
                    AddHandler MusicBee.Media.PlayManager.AutoDj.Starting, AddressOf MediaPlayManager_AutoDjStarting
                    AddHandler MusicBee.Media.PlayManager.AutoDj.Stopped, AddressOf MediaPlayManager_AutoDjStopped
                    ' Volume and mute events come from Media.Player rather than PlayManager, but
                    ' they are gated by the same player flag.
                    AddHandler MusicBee.Media.Player.VolumeMuteChanged, AddressOf MediaPlayManager_VolumeMuteChanged
                    AddHandler MusicBee.Media.Player.VolumeLevelChanged, AddressOf MediaPlayManager_VolumeLevelChanged
                    AddHandler MusicBee.Media.PlayManager.PlaylistChanged, AddressOf MediaPlayManager_PlaylistChanged
                    AddHandler MusicBee.Media.PlayManager.PlaylistQueueChanged, AddressOf MediaPlayManager_PlaylistQueueChanged
                    AddHandler MusicBee.Media.PlayManager.PlaylistStopped, AddressOf MediaPlayManager_PlaylistStopped
                    AddHandler MusicBee.Media.PlayManager.RepeatModeChanged, AddressOf MediaPlayManager_RepeatModeChanged
                    AddHandler MusicBee.Media.PlayManager.ShuffleEnabledChanged, AddressOf MediaPlayManager_ShuffleEnabledChanged
                    AddHandler MusicBee.Media.PlayManager.ScrobbleStatusChanged, AddressOf MediaPlayManager_ScrobbleStatusChanged
                End If
                ' This is only ever True for managed plugins, because only the managed branch
                ' reads bit 8.
                If receiveDownloadNotifications Then
                    AddHandler MusicBee.Media.DownloadManager.DownloadStatusChanged, AddressOf DownloadManager_DownloadStatusChanged
                End If

                ' The stream hook depends only on whether InitialiseStream was matched, not on the
                ' declared Type. It is attached to Media.Player rather than PlayManager.
                If managedInitialiseStreamProc IsNot Nothing Then
                    AddHandler Media.Player.PlayPending, AddressOf MediaPlayManager_PlayPending
                End If

                ' This is reached only when every check above passed without setting Error.
                isInitialised = True
            End If
        Catch ex As Exception
            ' Any exception raised during loading, including one from the plugin's own code,
            ' becomes the load error instead of escaping the constructor.
            [Error] = ex
        End Try
    End Sub
#End Region

End Class
