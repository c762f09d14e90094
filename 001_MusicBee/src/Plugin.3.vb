' Wraps one loaded plugin and routes MusicBee's calls to it. A .NET plugin is reached through the
' managed entry points, each invoked with managedPlugin as the target. A native DLL is reached
' through the unmanaged delegates, and isDotNetDll picks the path. The lifecycle methods are
' Startup, Configure, SaveSettings, Close, Unload and Uninstall. They register or remove provider
' hosts and DSP entries in the shared Settings and unhook player events. The feature methods
' (video, rendering device, metadata, browse, DSP, storage) mostly check Enabled and sometimes
' Type first, and return False, Nothing or an empty value when the check fails or the entry point
' is absent.
Imports System.IO
Imports System.Runtime.InteropServices
Imports MusicBee.Controls
Imports MusicBee.Interfaces
Imports MusicBee.Media

Partial Friend Class Plugin


#Region "Properties"
    ''' <summary>
    ''' Calls whichever save entry point matches the DLL kind. The early Return keeps a .NET plugin
    ''' from also reaching the native delegate. A failure is only logged, so the caller carries on
    ''' as if the save succeeded.
    ''' </summary>
    Public Sub SaveSettings()
        Try
            If isDotNetDll Then
                If managedSaveSettingsProc IsNot Nothing Then
                    managedSaveSettingsProc.Invoke(managedPlugin, Nothing)
                End If
                Return
            End If
            If unmanagedSaveSettingsProc IsNot Nothing Then
                unmanagedSaveSettingsProc.Invoke()
            End If
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Passes the reason to a .NET plugin as an Integer. The Return inside the Try leaves the
    ''' method, so for a .NET plugin the picture and tree-node cleanup below runs only when the
    ''' managed call throws. Exceptions from the plugin are swallowed so that this cleanup can still
    ''' run.
    ''' </summary>
    Public Sub Close(reason As PluginCloseReason)
        Try
            If isDotNetDll Then
                If managedCloseProc IsNot Nothing Then
                    managedCloseProc.Invoke(managedPlugin, New Object() {CInt(reason)})
                    ' Once MusicBee itself is closing, the managed close entry point is dropped,
                    ' so any later Close call skips the plugin.
                    If reason = PluginCloseReason.MusicBeeClosing Then
                        managedCloseProc = Nothing
                    End If
                End If
                Return
            End If
            If unmanagedCloseProc IsNot Nothing Then
                unmanagedCloseProc.Invoke(reason)
            End If
        Catch
        End Try
        ' A cached artist picture is left only when the URL is non-empty; otherwise the file is
        ' deleted.
        If Not cachedArtistPictureUrl.IsEmpty Then
            StorageManager.DeleteFile(cachedArtistPictureUrl, True, True)
        End If
        ' The navigation tree node is removed only when the user disables the plugin, not on other
        ' close reasons.
        If (reason = PluginCloseReason.UserDisabled) AndAlso (treeNode IsNot Nothing) Then
            MusicBeeMain.RemovePluginTreeNode(treeNode)
        End If
    End Sub
    ''' <summary>
    ''' Sends PluginStartup first, then registers providers or DSP entries by Type, then sends
    ''' MusicBeeStarted. Plugins therefore see the two notifications on either side of registration.
    ''' </summary>
    Public Sub Startup(startupCompletionHandler As PluginStartupCompletedDelegate)
        ' A plugin whose file name ends in mb_ProcessBar.dll (compared case-insensitively)
        ' downgrades a taskbar setting of Always to WhenNotPlaying. Other settings are left
        ' untouched.
        If Url.Location.EndsWith("\mb_ProcessBar.dll", StringComparison.OrdinalIgnoreCase) AndAlso (Settings.EnvironmentSettings.TaskBarEnabled = TaskbarProgressSupport.Always) Then
            Settings.EnvironmentSettings.TaskBarEnabled = TaskbarProgressSupport.WhenNotPlaying
        End If
        Me.startupCompletionHandler = startupCompletionHandler
        OnNotify(PluginNotifyType.PluginStartup, Nothing)
        Select Case Type
            ' Each provider name is kept in ProviderNames and registered as a host with
            ' MetadataProvider. These are the same names that InitialiseSettings and
            ' RemoveSettings later look up.
            Case PluginType.ArtworkRetrieval, PluginType.LyricsRetrieval, PluginType.TagOrArtworkRetrieval, PluginType.TagRetrieval
                ProviderNames = New System.Collections.Generic.List(Of String)()
                Dim providers As String() = GetProviders()
                For i As Integer = 0 To providers.Length - 1
                    Dim provider As String = providers(i)
                    ProviderNames.Add(provider)
                    MetadataProvider.AddHost(provider)
                Next
            Case PluginType.DSP
                ' Blocks this thread until the display-ready signal is set, before asking the
                ' plugin for its DSP ids.
                MusicBeeApplication.DisplayReady.WaitOne()
                Dim dspPluginIds As String() = DirectCast(managedGetDspPluginsProc.Invoke(managedPlugin, Nothing), String())
                For i As Integer = 0 To dspPluginIds.Length - 1
                    Dim dspPluginId As String = dspPluginIds(i)
                    DspManager.AddPlugin(dspPluginId, Me)
                    Dim found As Boolean = False
                    ' Searches the saved DSP state backwards for the id, ignoring case. An id that
                    ' is already known keeps its stored entry. A new id is appended once with
                    ' False, so repeated startups do not add duplicates.
                    For j As Integer = Settings.PlayerSettings.Dsp.DspState.Count - 1 To 0 Step -1
                        If String.Compare(Settings.PlayerSettings.Dsp.DspState(j).Id, dspPluginId, StringComparison.OrdinalIgnoreCase) = 0 Then
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then
                        Settings.PlayerSettings.Dsp.DspState.Add(New DspState(dspPluginId, False))
                    End If
                Next
        End Select
        OnNotify(PluginNotifyType.MusicBeeStarted, Nothing)
    End Sub
    ''' <summary>
    ''' Detaches every handler this plugin added, stops its notification thread and frees the native
    ''' library. Enabled is set to False in the Finally, even when a step throws.
    ''' </summary>
    Public Sub Unload()
        Try
            If receivePlayerNotifications Then
                ' The flag is cleared before the handlers are removed, so a second Unload skips
                ' this block.
                receivePlayerNotifications = False
                If managedInitialiseStreamProc IsNot Nothing Then
                    ' The PlayPending handler is removed only when the plugin has a
                    ' stream-initialise entry point.
                    RemoveHandler Player.PlayPending, AddressOf MediaPlayManager_PlayPending
                End If
                ' StreamMetadataChanging maps to the TrackChanging handler, while both PlayStarted
                ' and StreamMetadataChanged map to TrackChanged. Each needs its own RemoveHandler.
                RemoveHandler PlayManager.StreamMetadataChanging, AddressOf MediaPlayManager_TrackChanging
                RemoveHandler PlayManager.PlayStarted, AddressOf MediaPlayManager_TrackChanged
                RemoveHandler PlayManager.StreamMetadataChanged, AddressOf MediaPlayManager_TrackChanged
                RemoveHandler PlayManager.PlayStateChanged, AddressOf MediaPlayManager_PlayStateChanged
                RemoveHandler PlayManager.AutoDj.Starting, AddressOf MediaPlayManager_AutoDjStarting
                RemoveHandler PlayManager.AutoDj.Stopped, AddressOf MediaPlayManager_AutoDjStopped
                RemoveHandler Player.VolumeMuteChanged, AddressOf MediaPlayManager_VolumeMuteChanged
                RemoveHandler Player.VolumeLevelChanged, AddressOf MediaPlayManager_VolumeLevelChanged
                RemoveHandler PlayManager.PlaylistChanged, AddressOf MediaPlayManager_PlaylistChanged
                RemoveHandler PlayManager.PlaylistQueueChanged, AddressOf MediaPlayManager_PlaylistQueueChanged
                RemoveHandler PlayManager.PlaylistStopped, AddressOf MediaPlayManager_PlaylistStopped
                RemoveHandler PlayManager.RepeatModeChanged, AddressOf MediaPlayManager_RepeatModeChanged
                RemoveHandler PlayManager.ShuffleEnabledChanged, AddressOf MediaPlayManager_ShuffleEnabledChanged
                RemoveHandler PlayManager.ScrobbleStatusChanged, AddressOf MediaPlayManager_ScrobbleStatusChanged
            End If
            If receiveDownloadNotifications Then
                RemoveHandler DownloadManager.DownloadStatusChanged, AddressOf DownloadManager_DownloadStatusChanged
            End If
            ' The thread is aborted before notificationsPending is disposed, so the wait handle is
            ' not disposed while the thread is still using it.
            If notificationThread.IsAlive Then
                notificationThread.Abort()
            End If
            notificationsPending.Dispose()
            ' The handle is zeroed after FreeLibrary so a repeated Unload does not free the same
            ' module twice.
            If unmanagedDllHandle <> IntPtr.Zero Then
                Win32.FreeLibrary(unmanagedDllHandle)
                unmanagedDllHandle = IntPtr.Zero
            End If
        Catch
        Finally
            MyClass.Enabled = False
        End Try
    End Sub
    ''' <summary>
    ''' Disables the plugin first so the Enabled-guarded methods stop forwarding. It then lets the
    ''' plugin run its own uninstall, unloads it and deletes its DLL. A plugin's own uninstall error
    ''' is reported but does not stop the unload or the deletion.
    ''' </summary>
    Public Sub Uninstall()
        Try
            MyClass.Enabled = False
            If isDotNetDll Then
                If managedUninstallProc IsNot Nothing Then
                    Try
                        managedUninstallProc.Invoke(managedPlugin, Nothing)
                    Catch ex As Exception
                        ErrorHandler.ReportError(ex, Nothing)
                    End Try
                End If
            ElseIf unmanagedUninstallProc IsNot Nothing Then
                Try
                    unmanagedUninstallProc.Invoke()
                Catch ex As Exception
                    ErrorHandler.ReportError(ex, Nothing)
                End Try
            End If
            Me.Unload()
            Try
                ' If the DLL cannot be deleted now, its path is queued in UninstallOnRestart for
                ' deletion on the next start.
                StorageManager.DeleteFile(Url, True)
            Catch
                PluginManager.UninstallOnRestart.Add(CStr(Url))
            End Try
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the plugin's configuration and decides whether to show the default information dialog
    ''' instead. That dialog is shown when the plugin has no configure entry point. It is also shown
    ''' when the plugin reports it handled nothing (False, or 0 for a native DLL) and it declares no
    ''' settings panel height.
    ''' </summary>
    Public Sub Configure(panelHandle As IntPtr)
        Try
            Dim defaultNoSettingsMessage As Boolean
            If isDotNetDll Then
                If managedConfigureProc Is Nothing Then
                    defaultNoSettingsMessage = True
                Else
                    defaultNoSettingsMessage = Not DirectCast(managedConfigureProc.Invoke(managedPlugin, New Object() {panelHandle}), Boolean) AndAlso (MyClass.SettingsPanelHeight = 0)
                    ' After a .NET plugin's configuration, the continuous-streaming values are
                    ' re-read, because the user may have changed the device format.
                    If managedGetRenderingDeviceSettingsFunc IsNot Nothing Then
                        ApplyRenderingDeviceSettings()
                    End If
                End If
            ElseIf unmanagedConfigureProc Is Nothing Then
                defaultNoSettingsMessage = True
            Else
                defaultNoSettingsMessage = (unmanagedConfigureProc.Invoke(panelHandle) = 0) AndAlso (MyClass.SettingsPanelHeight = 0)
            End If
            If defaultNoSettingsMessage Then
                ' The text is the name, the version in brackets if present, a line break, the
                ' author and a line break if present, then the description. For example, Name
                ' "Foo", Version "1.0", Author "Bob" and Description "Does X" give "Foo  (1.0)",
                ' "Bob", "Does X" on three lines. With no version or author the result is "Foo"
                ' then "Does X".
                ConfirmationDialog.ShowInformation(MyClass.Name & (If(String.IsNullOrEmpty(MyClass.Version), "", "  (" & MyClass.Version & ")") & Environment.NewLine) & (If(String.IsNullOrEmpty(MyClass.Author), "", MyClass.Author & Environment.NewLine)) & MyClass.Description)
            End If
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Removes each provider's host from the tagging provider lists that match Type.
    ''' TagOrArtworkRetrieval is removed from both the artwork and tag lists, mirroring
    ''' InitialiseSettings.
    ''' </summary>
    Public Sub RemoveSettings()
        Select Case Type
            Case PluginType.ArtworkRetrieval, PluginType.LyricsRetrieval, PluginType.TagOrArtworkRetrieval, PluginType.TagRetrieval
                Dim providers As String() = GetProviders()
                For i As Integer = 0 To providers.Length - 1
                    Dim host As WebHost = MetadataProvider.GetHostFromName(providers(i))
                    Select Case Type
                        Case PluginType.LyricsRetrieval
                            Settings.TaggingSettings.Lyrics.Providers.Remove(host)
                        Case PluginType.TagRetrieval
                            Settings.TaggingSettings.MetaData.TagProviders.Remove(host)
                        Case PluginType.ArtworkRetrieval
                            Settings.TaggingSettings.Artwork.Providers.Remove(host)
                        Case PluginType.TagOrArtworkRetrieval
                            Settings.TaggingSettings.Artwork.Providers.Remove(host)
                            Settings.TaggingSettings.MetaData.TagProviders.Remove(host)
                    End Select
                Next
        End Select
    End Sub
    ''' <summary>
    ''' Adds each provider's host to the matching provider lists unless it is already there. Calling
    ''' this more than once does not create duplicate entries.
    ''' </summary>
    Public Sub InitialiseSettings()
        Select Case Type
            Case PluginType.ArtworkRetrieval, PluginType.LyricsRetrieval, PluginType.TagOrArtworkRetrieval, PluginType.TagRetrieval
                Dim providers As String() = GetProviders()
                For i As Integer = 0 To providers.Length - 1
                    Dim host As WebHost = MetadataProvider.GetHostFromName(providers(i))
                    Select Case Type
                        Case PluginType.LyricsRetrieval
                            If Not Settings.TaggingSettings.Lyrics.Providers.Contains(host) Then
                                Settings.TaggingSettings.Lyrics.Providers.Add(host)
                            End If
                        Case PluginType.TagRetrieval
                            If Not Settings.TaggingSettings.MetaData.TagProviders.Contains(host) Then
                                Settings.TaggingSettings.MetaData.TagProviders.Add(host)
                            End If
                        Case PluginType.ArtworkRetrieval
                            If Not Settings.TaggingSettings.Artwork.Providers.Contains(host) Then
                                Settings.TaggingSettings.Artwork.Providers.Add(host)
                            End If
                        Case PluginType.TagOrArtworkRetrieval
                            If Not Settings.TaggingSettings.MetaData.TagProviders.Contains(host) Then
                                Settings.TaggingSettings.MetaData.TagProviders.Add(host)
                            End If
                            If Not Settings.TaggingSettings.Artwork.Providers.Contains(host) Then
                                Settings.TaggingSettings.Artwork.Providers.Add(host)
                            End If
                    End Select
                Next
        End Select
    End Sub
    ''' <summary>
    ''' Returns the control built by a .NET panel plugin, or Nothing when the plugin offers no panel
    ''' entry point.
    ''' </summary>
    Public Function CreatePanel(initialBounds As Rectangle, parameters As String) As System.Windows.Forms.Control
        If managedCreatePanelProc IsNot Nothing Then
            Return DirectCast(managedCreatePanelProc.Invoke(managedPlugin, New Object() {initialBounds, parameters}), System.Windows.Forms.Control)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Forwards the view name and integer state only when the plugin has a view entry point;
    ''' otherwise it does nothing.
    ''' </summary>
    Public Sub ShowView(viewName As String, state As Integer)
        If managedSetViewProc IsNot Nothing Then managedSetViewProc.Invoke(managedPlugin, New Object() {viewName, state})
    End Sub
    ''' <summary>
    ''' Errors raised while the plugin closes its panel are swallowed, so closing a panel never
    ''' throws to the caller.
    ''' </summary>
    Public Sub ClosePanel()
        If managedClosePanelProc IsNot Nothing Then
            Try
                managedClosePanelProc.Invoke(managedPlugin, Nothing)
            Catch
            End Try
        End If
    End Sub
#End Region


#Region "Visualisation"
    ''' <summary>
    ''' The icon comes from the plugin's tree node, so a plugin without a node has no icon.
    ''' </summary>
    Public ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            If treeNode IsNot Nothing Then
                Return treeNode.Icon
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Returns False when the plugin is disabled or has no video entry point. Otherwise it passes
    ''' the file's URL as a one-element string array and returns the plugin's Boolean result.
    ''' </summary>
    Public Function PlayVideo(file As MediaFile) As Boolean
        If ((managedVideoPlayerProc Is Nothing) OrElse Not Me.Enabled) Then
            Return False
        End If
        Return DirectCast(managedVideoPlayerProc.Invoke(managedPlugin, New Object() {New String() {file.Url.ToString()}}), Boolean)
    End Function
#End Region


#Region "Audio Renderer"
    ''' <summary>
    ''' New String(-1) {} is a zero-length array, so callers get an empty list, not Nothing, when
    ''' the plugin is disabled or offers no devices.
    ''' </summary>
    Public Function GetRenderingDevices() As String()
        If (Me.Enabled AndAlso (managedGetRenderingDevicesFunc IsNot Nothing)) Then
            Return DirectCast(managedGetRenderingDevicesFunc.Invoke(managedPlugin, Nothing), String())
        End If
        Return New String(-1) {}
    End Function
    ''' <summary>
    ''' Only when the plugin accepts the device are the continuous-streaming values refreshed from
    ''' it.
    ''' </summary>
    Public Function SetActiveRenderingDevice(ByVal name As String) As Boolean
        If Me.Enabled AndAlso DirectCast(managedSetActiveRenderingDeviceFunc.Invoke(managedPlugin, New Object() {name}), Boolean) Then
            ApplyRenderingDeviceSettings()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Reads four integers from the plugin. Index 0 is the continuous-streaming flag (any non-zero
    ''' value means True), then sample rate, channel count and bit depth. For example, {1, 44100, 2,
    ''' 16} turns streaming on at 44100 Hz, 2 channels and 16 bits.
    ''' </summary>
    Public Sub ApplyRenderingDeviceSettings()
        Dim deviceSettings() As Integer = DirectCast(managedGetRenderingDeviceSettingsFunc.Invoke(managedPlugin, Nothing), Integer())
        ContinuousStreaming = (deviceSettings(0) <> 0)
        ContinuousStreamingSampleRate = deviceSettings(1)
        ContinuousStreamingChannelCount = deviceSettings(2)
        ContinuousStreamingBitDepth = deviceSettings(3)
    End Sub
    ''' <summary>
    ''' Hands the URL as text, together with the stream handle, to the plugin and returns its
    ''' Boolean result. A disabled plugin gives False.
    ''' </summary>
    Public Function PlayToRenderingDevice(url As Url, streamHandle As Integer) As Boolean
        If Me.Enabled Then
            Return DirectCast(managedPlayToRenderingDeviceFunc.Invoke(managedPlugin, New Object() {url.ToString(), streamHandle}), Boolean)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Passes the next URL as text so the plugin can queue it after the current track. A disabled
    ''' plugin gives False.
    ''' </summary>
    Public Function QueueNextToRenderingDevice(url As Url) As Boolean
        If Me.Enabled Then
            Return DirectCast(managedQueueNextToRenderingDeviceFunc.Invoke(managedPlugin, New Object() {url.ToString()}), Boolean)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Wraps the plugin's integer position in a TimePoint. A disabled plugin reports
    ''' TimePoint.Zero.
    ''' </summary>
    Public Function RenderingDeviceGetPlayPosition() As TimePoint
        If Me.Enabled Then
            Return New TimePoint(DirectCast(managedDeviceGetPlayPositionFunc.Invoke(managedPlugin, Nothing), Integer))
        End If
        Return TimePoint.Zero
    End Function
    ''' <summary>
    ''' The position in milliseconds is forwarded only while the plugin is enabled.
    ''' </summary>
    Public Sub RenderingDeviceSetPlayPosition(ms As Integer)
        If Me.Enabled Then
            managedDeviceSetPlayPositionFunc.Invoke(managedPlugin, New Object() {ms})
        End If
    End Sub
#End Region


#Region "Metadata"
    ''' <summary>
    ''' Returns the provider names of a retrieval plugin. The result is Nothing when the plugin is
    ''' disabled, is not a retrieval type, has no entry point, or throws.
    ''' </summary>
    Public Function GetProviders() As String()
        If Me.Enabled Then
            If (((Type = PluginType.LyricsRetrieval) OrElse (Type = PluginType.ArtworkRetrieval)) OrElse (Type = PluginType.TagRetrieval)) OrElse (Type = PluginType.TagOrArtworkRetrieval) Then
                Try
                    If isDotNetDll Then
                        If (managedGetProvidersFunc IsNot Nothing) Then
                            Return DirectCast(managedGetProvidersFunc.Invoke(managedPlugin, Nothing), String())
                        End If
                    ElseIf (unmanagedGetProvidersFunc IsNot Nothing) Then
                        ' The native DLL returns a pointer to an array of pointers to UTF-16
                        ' strings, ended by a zero entry. The loop steps by IntPtr.Size, reading
                        ' offsets 0, 8, 16 on 64-bit, until it meets that zero. A null array
                        ' pointer yields an empty array.
                        Dim stringPointers As IntPtr = unmanagedGetProvidersFunc.Invoke()
                        Dim strings As New System.Collections.Generic.List(Of String)
                        Dim offset As Integer = 0

                        While (stringPointers <> IntPtr.Zero) AndAlso (Marshal.ReadIntPtr(stringPointers, offset) <> IntPtr.Zero)
                            strings.Add(Marshal.PtrToStringUni(Marshal.ReadIntPtr(stringPointers, offset)))
                            offset += IntPtr.Size
                        End While
                        Return strings.ToArray()
                    End If
                Catch
                End Try
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Passes an empty first argument, then artist, title, album, True and provider. The title
    ''' comes before the album, unlike this method's parameter order. A native result is read as a
    ''' UTF-16 string, and any failure returns Nothing.
    ''' </summary>
    Public Function GetLyrics(ByVal artistName As String, ByVal albumName As String, ByVal trackTitle As String, ByVal provider As String) As String
        If (Me.Enabled AndAlso (Type = PluginType.LyricsRetrieval)) Then
            Try
                If isDotNetDll Then
                    If (managedAutoTagLyricsProc IsNot Nothing) Then
                        Return DirectCast(managedAutoTagLyricsProc.Invoke(managedPlugin, New Object() {"", artistName, trackTitle, albumName, True, provider}), String)
                    End If
                ElseIf (unmanagedAutoTagLyricsProc IsNot Nothing) Then
                    Return Marshal.PtrToStringUni(unmanagedAutoTagLyricsProc.Invoke("", artistName, trackTitle, albumName, True, provider))
                End If
            Catch
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Turns each release returned by the plugin into a RequestResponse. Each inner array holds
    ''' (tag code byte, value) pairs. FileTempId becomes the response Id and every other code goes
    ''' into Tags. Each response gets the provider's host and the status "Loaded".
    ''' </summary>
    Public Function QueryReleases(ByVal searchArtist As String, ByVal searchAlbum As String, ByVal searchTitle As String, ByVal searchDiscNo As Integer, ByVal searchTrackCount As Integer, ByVal provider As String) As System.Collections.Generic.List(Of Media.WebServices.RequestResponse)
        If (managedQueryReleasesProc IsNot Nothing) Then
            Dim responsesTagPairs As Generic.KeyValuePair(Of Byte, String)()() = DirectCast(managedQueryReleasesProc.Invoke(managedPlugin, New Object() {searchArtist, searchAlbum, searchTitle, searchDiscNo, searchTrackCount, provider}), Generic.KeyValuePair(Of Byte, String)()())
            If (responsesTagPairs IsNot Nothing) Then
                Dim responses As New System.Collections.Generic.List(Of MusicBee.Media.WebServices.RequestResponse)
                For index As Integer = 0 To (responsesTagPairs.Length - 1)
                    Dim tagPairs As System.Collections.Generic.KeyValuePair(Of Byte, String)() = responsesTagPairs(index)
                    Dim response As New Media.WebServices.RequestResponse
                    response.Host = Media.MetadataProvider.GetHostFromName(provider)
                    For tagIndex As Integer = 0 To (tagPairs.Length - 1)
                        Dim tagCode As Media.TagCode = DirectCast(tagPairs(tagIndex).Key, Media.TagCode)
                        If (tagCode = Media.TagCode.FileTempId) Then
                            response.Id = tagPairs(tagIndex).Value
                        Else
                            response.Tags(tagCode) = tagPairs(tagIndex).Value
                        End If
                    Next tagIndex
                    response.Status = "Loaded"
                    responses.Add(response)
                Next index
                Return responses
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds album details from (tag code byte, value) pairs. Per-track values arrive as single
    ''' strings separated by null characters, then get split into parallel arrays indexed by track.
    ''' </summary>
    Public Function GetReleaseInformation(ByVal id As String, ByVal provider As String) As AlbumInformation
        If (managedGetReleasesInformationProc IsNot Nothing) Then
            Dim tagPairs As Generic.KeyValuePair(Of Byte, String)() = DirectCast(managedGetReleasesInformationProc.Invoke(managedPlugin, New Object() {id, provider}), Generic.KeyValuePair(Of Byte, String)())
            Dim album As New AlbumInformation
            Dim genresSplitArray() As String = Nothing
            Dim artistsSplitArray() As String = Nothing
            Dim titlesSplitArray() As String = Nothing
            Dim durationsSplitArray() As String = Nothing
            For index As Integer = 0 To (tagPairs.Length - 1)
                Dim tagPair As Generic.KeyValuePair(Of Byte, String) = tagPairs(index)
                Select Case tagPair.Key
                    Case Media.TagCode.AlbumArtist
                        album.Artist = tagPair.Value
                    Case Media.TagCode.Album
                        album.Name = tagPair.Value
                    Case Media.TagCode.Year
                        album.Year = tagPair.Value
                    Case Media.TagCode.Publisher
                        album.Publisher = tagPair.Value
                    Case Media.TagCode.Genre
                        album.Genre = tagPair.Value
                    Case Media.TagCode.GenreSplits
                        album.GenreSplits = tagPair.Value
                    Case Media.TagCode.TrackNo
                        ' The TrackNo value is split into genresSplitArray, which the loop below
                        ' reads as each track's "track" or "disc-track" text.
                        genresSplitArray = tagPair.Value.Split(ControlChars.NullChar)
                    Case Media.TagCode.DiscNo
                        Integer.TryParse(tagPair.Value, album.DiscNo)
                    Case Media.TagCode.DiscCount
                        Integer.TryParse(tagPair.Value, album.TotalDiscs)
                    Case Media.TagCode.Artist
                        artistsSplitArray = tagPair.Value.Split(ControlChars.NullChar)
                    Case Media.TagCode.Title
                        titlesSplitArray = tagPair.Value.Split(ControlChars.NullChar)
                    Case Media.TagCode.FileDuration
                        durationsSplitArray = tagPair.Value.Split(ControlChars.NullChar)
                End Select
            Next index
            ' The number of tracks follows the title list. Artist and duration entries are read at
            ' the same index.
            For index As Integer = 0 To (titlesSplitArray.Length - 1)
                Dim track As New AlbumTrack
                track.Title = titlesSplitArray(index).Trim
                ' An empty artist entry falls back to the album artist.
                If String.IsNullOrEmpty(artistsSplitArray(index)) Then
                    track.DisplayArtist = album.Artist
                Else
                    track.DisplayArtist = artistsSplitArray(index).Trim
                End If
                Duration.TryParse(durationsSplitArray(index), track.Duration)
                ' Without a TrackNo tag, tracks are numbered by position, starting at 1.
                If (genresSplitArray Is Nothing) Then
                    track.TrackNo = (index + 1)
                    track(Media.TagCode.TrackNo) = track.TrackNo.ToString
                Else
                    ' "3" sets only the track number. "2-5" sets disc "2" and track "5", and
                    ' raises TotalDiscs to 2 if it was lower.
                    Dim trackParts() As String = genresSplitArray(index).Split("-"c)
                    If (trackParts.Length = 1) Then
                        track(Media.TagCode.TrackNo) = trackParts(0)
                        Integer.TryParse(trackParts(0), track.TrackNo)
                    Else
                        track(Media.TagCode.DiscNo) = trackParts(0)
                        If Integer.TryParse(trackParts(0), track.DiscNo) AndAlso (track.DiscNo > album.TotalDiscs) Then
                            album.TotalDiscs = track.DiscNo
                        End If
                        track(Media.TagCode.TrackNo) = trackParts(1)
                        Integer.TryParse(trackParts(1), track.TrackNo)
                    End If
                End If
                album.Tracks.Add(track)
            Next index
            Return album
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Wraps the artwork location text returned by the plugin in a Url. The result is Nothing when
    ''' the plugin is disabled, not an artwork plugin, or throws.
    ''' </summary>
    Public Function GetArtwork(ByVal artistName As String, ByVal albumName As String, ByVal provider As String) As Url
        If (Me.Enabled AndAlso (Type = PluginType.ArtworkRetrieval)) Then
            Try
                If isDotNetDll Then
                    If (managedAutoTagArtworkProc IsNot Nothing) Then
                        Return New Url(DirectCast(managedAutoTagArtworkProc.Invoke(managedPlugin, New Object() {"", artistName, albumName, provider}), String))
                    End If
                ElseIf (unmanagedAutoTagArtworkProc IsNot Nothing) Then
                    Return New Url(Marshal.PtrToStringUni(unmanagedAutoTagArtworkProc.Invoke("", artistName, albumName, provider)))
                End If
            Catch
            End Try
        End If
        Return Nothing
    End Function
#End Region


#Region "Browse Panel"
    ''' <summary>
    ''' True means only that the call to the plugin did not throw; the plugin returns no result
    ''' here. A disabled plugin or an exception gives False.
    ''' </summary>
    Public Function NavigateTo(url As Url) As Boolean
        If Me.Enabled Then
            Try
                managedNavigateTo.Invoke(managedPlugin, New Object() {url.ToString()})
                Return True
            Catch
            End Try
        End If
        Return False
    End Function
#End Region


#Region "DSP"
    ''' <summary>
    ''' The DSP name, description and DLL getters forward the id without checking Enabled.
    ''' </summary>
    Public Function GetDspPluginName(ByVal pluginId As String) As String
        Return DirectCast(managedGetDspPluginNameProc.Invoke(managedPlugin, New Object() {pluginId}), String)
    End Function
    Public Function GetDspPluginDescription(pluginId As String) As String
        Return DirectCast(managedGetDspPluginDescriptionProc.Invoke(managedPlugin, New Object() {pluginId}), String)
    End Function
    Public Function GetDspPluginDll(pluginId As String) As String
        Return DirectCast(managedGetDspPluginDllProc.Invoke(managedPlugin, New Object() {pluginId}), String)
    End Function
    ''' <summary>
    ''' Starting a DSP needs the plugin to be enabled; a disabled plugin returns False without being
    ''' called.
    ''' </summary>
    Public Function StartDspPlugin(ByVal pluginId As String) As Boolean
        If Me.Enabled Then
            Return DirectCast(managedStartDspPluginProc.Invoke(managedPlugin, New Object() {pluginId}), Boolean)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Stop has no Enabled check, so it still reaches the plugin after the plugin is disabled.
    ''' </summary>
    Public Function StopDspPlugin(ByVal pluginId As String) As Boolean
        Return DirectCast(managedStopDspPluginProc.Invoke(managedPlugin, New Object() {pluginId}), Boolean)
    End Function
    Public Function ConfigureDspPlugin(ByVal pluginId As String) As Boolean
        If Me.Enabled Then
            Return DirectCast(managedConfigureDspPluginProc.Invoke(managedPlugin, New Object() {pluginId}), Boolean)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Attaches the DSP to the stream at the given rank. A disabled plugin returns False.
    ''' </summary>
    Public Function AssignDspToStream(ByVal pluginId As String, ByVal streamHandle As Integer, ByVal rank As Integer) As Boolean
        If Me.Enabled Then
            Return DirectCast(managedAssignDspToStreamProc.Invoke(managedPlugin, New Object() {pluginId, streamHandle, rank}), Boolean)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Like Stop, removal from a stream is forwarded even when the plugin is disabled.
    ''' </summary>
    Public Function RemoveDspFromStream(ByVal pluginId As String, ByVal streamHandle As Integer) As Boolean
        Return DirectCast(managedRemoveDspFromStreamProc.Invoke(managedPlugin, New Object() {pluginId, streamHandle}), Boolean)
    End Function
#End Region


#Region "Storage"

    ''' <summary>
    ''' All storage calls here require an enabled plugin whose Type is Storage.
    ''' </summary>
    Public Sub StorageRefresh()
        If Me.Enabled AndAlso (MyClass.Type = PluginType.Storage) Then
            managedStorageRefresh.Invoke(managedPlugin, Nothing)
        End If
    End Sub
    Public ReadOnly Property StorageIsReady() As Boolean
        Get
            If Me.Enabled AndAlso (MyClass.Type = PluginType.Storage) Then
                Return DirectCast(managedStorageIsReady.Invoke(managedPlugin, Nothing), Boolean)
            End If
            Return False
        End Get
    End Property
    Public Function StorageGetIcon() As System.Drawing.Bitmap
        If Me.Enabled AndAlso (MyClass.Type = PluginType.Storage) Then
            Return DirectCast(managedStorageGetIcon.Invoke(managedPlugin, Nothing), System.Drawing.Bitmap)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Eject is gated on a virtual device and an eject entry point rather than on Type.
    ''' </summary>
    Public Function StorageEject() As Boolean
        If Me.Enabled AndAlso (MyClass.VirtualDevice IsNot Nothing) AndAlso (managedDeviceEject IsNot Nothing) Then
            Return DirectCast(managedDeviceEject.Invoke(managedPlugin, Nothing), Boolean)
        End If
        Return False
    End Function
    ''' <summary>
    ''' The folder location is passed as text and the plugin's Boolean answer is returned.
    ''' </summary>
    Public Function StorageFolderExists(path As FolderLocation) As Boolean
        If Me.Enabled AndAlso (MyClass.Type = PluginType.Storage) Then
            Return DirectCast(managedStorageFolderExists.Invoke(managedPlugin, New Object() {path.ToString()}), Boolean)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the plugin's subfolder names, or Nothing when the storage checks fail.
    ''' </summary>
    Public Function StorageGetFolders(path As FolderLocation) As String()
        If Me.Enabled AndAlso (MyClass.Type = PluginType.Storage) Then
            Return DirectCast(managedStorageGetFolders.Invoke(managedPlugin, New Object() {path.ToString()}), [String]())
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Prefers the extended entry point, which receives the category as an Integer plus the
    ''' subfolder flag. Without it, only the path is passed, so the category and includeSubFolders
    ''' are ignored. Each inner array describes one file as (tag code byte, value) pairs.
    ''' </summary>
    Public Function StorageGetFiles(category As Media.MediaCategory, path As FolderLocation, _
        includeSubFolders As Boolean) As System.Collections.Generic.KeyValuePair(Of System.Byte, System.String)()()
        If Me.Enabled AndAlso (MyClass.Type = PluginType.Storage) Then
            If managedStorageGetFilesEx Is Nothing Then
                Return DirectCast(managedStorageGetFiles.Invoke(managedPlugin, New Object() {path.ToString()}), System.Collections.Generic.KeyValuePair(Of System.Byte, System.String)()())
            End If
            Return DirectCast(managedStorageGetFilesEx.Invoke(managedPlugin, New Object() {CInt(category), path.ToString(), includeSubFolders}), System.Collections.Generic.KeyValuePair(Of System.Byte, System.String)()())
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The URL is passed as text; the answer is False when the plugin is disabled or not a storage
    ''' plugin.
    ''' </summary>
    Public Function StorageFileExists(url As Url) As Boolean
        If Me.Enabled AndAlso (MyClass.Type = PluginType.Storage) Then
            Return DirectCast(managedStorageFileExists.Invoke(managedPlugin, New Object() {url.ToString()}), Boolean)
        End If
        Return False
    End Function

#End Region


End Class
