' Holds everything the host keeps about one loaded plugin: its identity and descriptive fields,
' and the handles used to call into it. `isDotNetDll` chooses between two separate sets of entry
' points. Unmanaged entry points are delegates tied to a native library handle. Managed ones are
' reflection `MethodInfo` handles called against the `managedPlugin` instance. Further state
' covers library and playlist enumeration, pending file updates, downloads, and a notification
' queue drained by a dedicated thread. The constructor fills only the identity fields; every other
' field starts at its declared default until other code sets it.
Imports System.Reflection
Imports System.Threading

Partial Class Plugin

#Region "Delegates"
    Public Event Callback As CallbackEventHandler
#End Region

#Region "Public Fields"

    ''' <summary>
    ''' Assigned only in the constructor, from the URL's filename, so its value is always zero or
    ''' negative.
    ''' </summary>
    Public ReadOnly Id As Integer
    ''' <summary>
    ''' Not `ReadOnly`, unlike the other identity fields, so it can be reassigned later; `Id` keeps
    ''' the value computed from the original filename.
    ''' </summary>
    Public Url As Url
    Public ReadOnly [Type] As PluginType
    Public ReadOnly Name As String
    Public ReadOnly Description As String
    Public ReadOnly Version As String
    Public ReadOnly Author As String
    Public ReadOnly DeviceName As String
    Public ReadOnly IsDockablePanel As Boolean
    ''' <summary>
    ''' Starts `False`, so a newly built plugin counts as disabled until something sets this flag.
    ''' </summary>
    Public Enabled As Boolean = False
    Public SettingsPanelHeight As Integer = 0
    Public ProviderNames As List(Of String)
    Public VirtualDevice As DeviceProperties
    ''' <summary>
    ''' Starts as `Nothing`; a non-`Nothing` value records an exception tied to this plugin.
    ''' </summary>
    Public [Error] As Exception = Nothing

    ''' <summary>
    ''' These four fields describe a continuous stream format and are not set by the constructor, so
    ''' they stay `False`/zero until assigned.
    ''' </summary>
    Public ContinuousStreaming As Boolean
    Public ContinuousStreamingSampleRate As Integer
    Public ContinuousStreamingBitDepth As Integer
    Public ContinuousStreamingChannelCount As Integer

#End Region

#Region "Startup Completion Handler"
    Private startupCompletionHandler As PluginStartupCompletedDelegate
#End Region

#Region "Receive Notifications Flags"
    ''' <summary>
    ''' All four notification flags default to `False`, meaning none of these notification kinds is
    ''' requested until one is switched on.
    ''' </summary>
    Private receivePlayerNotifications As Boolean = False
    Private receiveTagNotifications As Boolean = False
    Private receiveDataStream As Boolean = False
    Private receiveDownloadNotifications As Boolean = False
#End Region

#Region "Private Fields"

#Region "Startup Checks"
    ''' <summary>
    ''' Both startup checks start `False`, so a fresh instance is neither initialised nor notified
    ''' of startup.
    ''' </summary>
    Private isInitialised As Boolean = False
    Private isStartupNotified As Boolean = False
#End Region

#Region "Unmanaged"
    ''' <summary>
    ''' Decides which handle set applies: the unmanaged delegates below, or the managed `MethodInfo`
    ''' fields further down.
    ''' </summary>
    Private isDotNetDll As Boolean
    ''' <summary>
    ''' `IntPtr.Zero` is the default and marks that no native library handle is held.
    ''' </summary>
    Private unmanagedDllHandle As IntPtr = IntPtr.Zero
    Private unmanagedInterface As UnmanagedApiInterface = Nothing
    Private unmanagedInterfacePtr As IntPtr
    Private unmanagedCloseProc As CloseDelegate
    Private unmanagedSaveSettingsProc As SaveSettingsDelegate
    Private unmanagedNotifyProc As ReceiveNotificationUnmanagedDelegate
    Private unmanagedConfigureProc As ConfigureDelegate
    Private unmanagedUninstallProc As UninstallDelegate
    Private unmanagedGetProvidersFunc As GetProvidersUnmanagedDelegate
    Private unmanagedAutoTagArtworkProc As RetrieveArtworkUnmanagedDelegate
    Private unmanagedAutoTagLyricsProc As RetrieveLyricsUnmanagedDelegate
#End Region

#Region "Managed"
    ''' <summary>
    ''' Each `MethodInfo` below is a reflection handle, and `MethodInfo.Invoke` on an instance
    ''' method needs a target object, which `managedPlugin` supplies. A field still `Nothing` has no
    ''' method to call.
    ''' </summary>
    Private managedInterface As ManagedApiInterface = Nothing
    Private managedPlugin As Object
    Private managedSaveSettingsProc As MethodInfo
    Private managedCloseProc As MethodInfo
    Private managedNotifyProc As MethodInfo
    Private managedConfigureProc As MethodInfo
    Private managedCreatePanelProc As MethodInfo
    Private managedClosePanelProc As MethodInfo
    Private managedUninstallProc As MethodInfo
    Private managedOnDockablePanelCreatedProc As MethodInfo
    Private managedGetHeaderMenuItemsProc As MethodInfo
    Private managedInitialiseStreamProc As MethodInfo
    Private managedGetDspPluginsProc As MethodInfo
    Private managedGetDspPluginNameProc As MethodInfo
    Private managedGetDspPluginDescriptionProc As MethodInfo
    Private managedGetDspPluginDllProc As MethodInfo
    Private managedStartDspPluginProc As MethodInfo
    Private managedStopDspPluginProc As MethodInfo
    Private managedConfigureDspPluginProc As MethodInfo
    Private managedAssignDspToStreamProc As MethodInfo
    Private managedRemoveDspFromStreamProc As MethodInfo
    Private managedVideoPlayerProc As MethodInfo
    Private managedGetViewsProc As MethodInfo
    Private managedSetViewProc As MethodInfo
    Private managedNavigateTo As MethodInfo
    Private managedGetRenderingDevicesFunc As MethodInfo
    Private managedSetActiveRenderingDeviceFunc As MethodInfo
    Private managedGetRenderingDeviceSettingsFunc As MethodInfo
    Private managedPlayToRenderingDeviceFunc As MethodInfo
    Private managedQueueNextToRenderingDeviceFunc As MethodInfo
    Private managedDeviceGetPlayPositionFunc As MethodInfo
    Private managedDeviceSetPlayPositionFunc As MethodInfo
    Private managedGetProvidersFunc As MethodInfo
    Private managedAutoTagArtworkProc As MethodInfo
    Private managedAutoTagLyricsProc As MethodInfo
    Private managedQueryReleasesProc As MethodInfo
    Private managedGetReleasesInformationProc As MethodInfo
    Private managedDevicePropertiesProc As MethodInfo
    Private managedDeviceSpaceUsed As MethodInfo
    Private managedDeviceSetSynchronisationParameters As MethodInfo
    Private managedDevicePrepareSynchronise As MethodInfo
    Private managedDeviceSynchronise As MethodInfo
    Private managedDeviceSynchroniseAbort As MethodInfo
    Private managedDeviceEject As MethodInfo
    Private managedSetNotificationCallback As MethodInfo
    Private managedStorageRefresh As MethodInfo
    Private managedStorageIsReady As MethodInfo
    Private managedStorageGetIcon As MethodInfo
    Private managedStorageFolderExists As MethodInfo
    Private managedStorageGetFolders As MethodInfo
    Private managedStorageGetFiles As MethodInfo
    Private managedStorageGetFilesEx As MethodInfo
    Private managedStorageFileExists As MethodInfo
    Private managedStorageGetFile As MethodInfo
    Private managedStorageGetFileArtwork As MethodInfo
    Private managedStorageDeleteFolder As MethodInfo
    Private managedStorageDeleteFile As MethodInfo
    Private managedStorageDeletePlaylist As MethodInfo
    Private managedStorageGetPlaylists As MethodInfo
    Private managedStorageGetPlaylistFiles As MethodInfo
    Private managedStorageGetStream As MethodInfo
    Private managedGetError As MethodInfo
#End Region

#Region "File and Directory Synchronisation"
    ''' <summary>
    ''' The delete pair reuses the same start/end delegate types as the synchronisation pair, so
    ''' both follow one signature.
    ''' </summary>
    Private startFileDelete As StartFileSynchronisationDelegate
    Private endFileDelete As EndFileSynchronisationDelegate
    Private startFileSynchronisation As StartFileSynchronisationDelegate
    Private endFileSynchronisation As EndFileSynchronisationDelegate
#End Region

#Region "Library and Playlists"
    'indexing
    Private libraryFiles As List(Of Media.MediaFile)
    ''' <summary>
    ''' Cursor into `libraryFiles`, used for stepping through that list one entry at a time.
    ''' </summary>
    Private libraryFileIndex As Integer
    Private libraryLookupIsSimilar As Boolean = False
    Private libraryLookup As Dictionary(Of String, String)
    Private libraryCount As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Keys use case-insensitive URL comparison. For example, two URLs that differ only in letter
    ''' case name the same pending entry, so a second indexer assignment replaces the first, while
    ''' `Add` would throw.
    ''' </summary>
    Private ReadOnly pendingFileUpdates As New Dictionary(Of Url, Media.MediaFile)(UrlComparer.OrdinalIgnoreCase)
    Private ReadOnly pendingCacheUpdates As New Dictionary(Of Url, Media.MediaFile)(UrlComparer.OrdinalIgnoreCase)
#End Region

#Region "Playing State"
    ''' <summary>
    ''' Starts `Nothing`, meaning no file is pending.
    ''' </summary>
    Private pendingFile As Media.MediaFile = Nothing
    Private forceReload As Boolean = False
    Private ReadOnly changedFiles As New List(Of Media.MediaFile)
    Private nowPlayingFiles As List(Of Media.MediaFile)
    Private nowPlayingFileIndex As Integer
    Private playlists As List(Of Media.PlaylistInfo)
    Private playlistsIndex As Integer
    Private playlistFiles As List(Of Media.MediaFile)
    Private playlistFileIndex As Integer
    Private savedLockMode As Boolean
#End Region

#Region "Locks"
    ''' <summary>
    ''' Monitor object for serialising file-update work.
    ''' </summary>
    Private fileUpdateLock As New Object
#End Region

#Region "Cached Values and Pending Downloads"
    ''' <summary>
    ''' These URL caches start at `Url.Empty` rather than `Nothing`, so they can be compared or read
    ''' before any download has happened.
    ''' </summary>
    Private cachedArtistPictureUrl As Url = Url.Empty
    Private lastDownloadedArtworkUrl As Url = Url.Empty
    Private lastDownloadedLyrics As String = Nothing
    Private downloadingUrls As New List(Of Url)
#End Region

    Private ratingInvalidated As Boolean = False

#Region "Persistent Object Events"
    Private treeNode As Controls.Tree.TreeNode
#End Region

#Region "Notification Queue Fields"
    ''' <summary>
    ''' Built with `ProcessEventNotifications` as its entry point and a maximum stack size of 524288
    ''' bytes. Creating a `Thread` does not run it; `Start` must be called first.
    ''' </summary>
    Private ReadOnly notificationThread As New Thread(AddressOf ProcessEventNotifications, 524288)
    ''' <summary>
    ''' Guards `notificationQueue`, which as a `List` has no locking of its own.
    ''' </summary>
    Private ReadOnly notificationLock As New Object
    Private ReadOnly notificationQueue As New List(Of EventNotification)
    ''' <summary>
    ''' Starts unsignalled. Each `Set` releases one waiting thread and then resets automatically, so
    ''' the waiter is woken once per signal.
    ''' </summary>
    Private ReadOnly notificationsPending As New AutoResetEvent(False)
#End Region

#Region "Visualiser Fields"
    ''' <summary>
    ''' `Shared`, so a single list is seen by every plugin instance.
    ''' </summary>
    Private Shared visualiserPlugins As List(Of VisualPlugin)
#End Region

#Region "Panel Fields"
    Private windowHandle As IntPtr
    Private panelHandlers() As EventHandler
#End Region

#Region "Podcasts and Music Locker"
    Private cachedEpisodes As Dictionary(Of String, Media.PodcastEpisode())
#End Region

#Region "Persistent Ids"
    ''' <summary>
    ''' Shared by all instances and starting at `-1`. Reads and updates go through
    ''' `nextPersistentIdLock` so that concurrent callers do not collide.
    ''' </summary>
    Private Shared nextPersistantId As Integer = -1
    Private Shared ReadOnly nextPersistentIdLock As New Object
#End Region

#End Region

#Region "Constructor"
    ''' <param name="url">The URL from which the plugin was loaded (local or remote).</param>
    ''' <param name="name">The name assigned to the plugin.</param>
    ''' <param name="description">A short description of what the plugin does.</param>
    ''' <param name="settingsPanelHeight">The height, in pixels, of the user control returned from SetupPanel() function.</param>
    Public Sub New(ByVal url As Url, ByVal name As String, ByVal description As String, ByVal settingsPanelHeight As Integer)
        Me.Url = url
        Me.Name = name
        ' Hashes the filename ignoring case, takes the absolute value, then negates it, so the
        ' result is never positive. For example, hash `12345` and hash `-12345` both give
        ' `-12345`, and filenames differing only in case share an Id. If the hash is
        ' `Integer.MinValue`, `Math.Abs` throws `OverflowException` and construction fails.
        Me.Id = -Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode(url.Filename))
        Me.Description = description
        Me.SettingsPanelHeight = settingsPanelHeight
    End Sub
#End Region

End Class
