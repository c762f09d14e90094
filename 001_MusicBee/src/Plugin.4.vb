' Forwards storage, synchronisation, notification and panel calls from the host to a loaded
' plug-in, mostly by invoking reflected methods held in managed* fields on managedPlugin. Most
' storage calls first check that the plug-in is enabled and is a storage plug-in, and return
' Nothing or do nothing otherwise. Player, download and host events become plug-in notifications
' through OnNotify: it appends them to notificationQueue under notificationLock and signals
' notificationsPending. ProcessEventNotifications, a looping worker, drains that queue, but only
' after a PluginStartup notification has been queued. MB_SendNotification handles callbacks coming
' from the plug-in, including storage-ready and eject, which OnStorageReady turns into storage
' devices or media servers.
Imports MusicBee.Plugin
Imports MusicBee.Media
Imports MusicBee.Settings
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Friend Class Plugin

#Region "Storage Device Events"
	''' <summary>
	''' Passes the URL to the plug-in as a string and casts its reply to an array of byte-keyed
	''' string pairs; the cast fails if the plug-in returns any other type.
	''' </summary>
	Public Function StorageGetFile(ByVal fileUrl As Url) As KeyValuePair(Of Byte, String)()
		If Enabled AndAlso Type = PluginType.Storage Then
			Return CType(managedStorageGetFile.Invoke(managedPlugin, New Object() {fileUrl.ToString}), KeyValuePair(Of Byte, String)())
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Wraps the byte array returned by the plug-in in a new BufferedData; when the plug-in is not
	''' an enabled storage plug-in, Nothing is returned instead.
	''' </summary>
	Public Function StorageGetFileArtwork(ByVal fileUrl As Url) As BufferedData
		If Enabled AndAlso Type = PluginType.Storage Then
			Return New BufferedData(CType(managedStorageGetFileArtwork.Invoke(managedPlugin, New Object() {fileUrl.ToString}), Byte()))
		Else
			Return Nothing
		End If
	End Function

	Public Sub StorageDeleteFolder(ByVal path As FolderLocation)
		If Enabled AndAlso Type = PluginType.Storage Then
			managedStorageDeleteFolder.Invoke(managedPlugin, New Object() {path.ToString})
		End If
	End Sub

	Public Sub StorageDeleteFile(ByVal fileUrl As Url)
		If Enabled AndAlso Type = PluginType.Storage Then
			managedStorageDeleteFile.Invoke(managedPlugin, New Object() {fileUrl.ToString})
		End If
	End Sub

	Public Sub StorageDeletePlaylist(ByVal fileUrl As Url)
		If Enabled AndAlso Type = PluginType.Storage Then
			' The plug-in method takes a second argument, which this call always sets to False.
			managedStorageDeletePlaylist.Invoke(managedPlugin, New Object() {fileUrl.ToString, False})
		End If
	End Sub

	Public Function StorageGetPlaylists(ByVal path As FolderLocation) As KeyValuePair(Of String, String)()
		If Enabled AndAlso Type = PluginType.Storage Then
			' The plug-in method is invoked with no arguments and its result is cast to an array
			' of string pairs.
			Return CType(managedStorageGetPlaylists.Invoke(managedPlugin, Nothing), KeyValuePair(Of String, String)())
		Else
			Return Nothing
		End If
	End Function

	Public Function StorageGetPlaylistFiles(ByVal fileUrl As Url) As KeyValuePair(Of Byte, String)()()
		If Enabled AndAlso Type = PluginType.Storage Then
			' Returns a jagged array: each inner array is one set of byte-keyed string pairs from
			' the plug-in.
			Return CType(managedStorageGetPlaylistFiles.Invoke(managedPlugin, New Object() {fileUrl.ToString}), KeyValuePair(Of Byte, String)()())
		Else
			Return Nothing
		End If
	End Function

	Public Function StorageGetStream(ByVal fileUrl As String) As System.IO.Stream
		If Enabled AndAlso Type = PluginType.Storage Then
			Return CType(managedStorageGetStream.Invoke(managedPlugin, New Object() {fileUrl.ToString}), System.IO.Stream)
		Else
			Return Nothing
		End If
	End Function

	Public Function StorageGetSpaceUsed() As Int64()
		' Depends only on whether the plug-in exposes the space-used method, not on the plug-in
		' type.
		If Enabled AndAlso managedDeviceSpaceUsed IsNot Nothing Then
			Return CType(managedDeviceSpaceUsed.Invoke(managedPlugin, Nothing), Int64())
		Else
			Return Nothing
		End If
	End Function

	Public Sub SaveSynchronisationParameters(ByVal paths As String(), ByVal parameters As Object())
		' Unlike the other storage calls, this one does not check Enabled, only the plug-in type
		' and whether the method exists.
		If Type = PluginType.Storage AndAlso managedDeviceSetSynchronisationParameters IsNot Nothing Then
			managedDeviceSetSynchronisationParameters.Invoke(managedPlugin, New Object() {paths, parameters})
		End If
	End Sub

	''' <summary>
	''' Runs a device synchronisation through the plug-in and returns a boxed result of varying
	''' type: False when declined or not applicable, an empty List(Of SynchronisationAction) for an
	''' estimate, or the plug-in's Boolean result. The four progress delegates are stored in fields
	''' first, so they are in place before the plug-in starts work.
	''' </summary>
	Public Function StorageSynchronise(ByVal device As Storage, ByVal estimateOnly As Boolean, ByVal deleteUnmatchedTargetFiles As Boolean, ByVal confirmDeletion As Boolean, _
	 ByVal sync2WayRating As Boolean, ByVal sync2WayPlayCount As Boolean, ByVal sync2WayPlaylists As Boolean, ByVal syncFiles As KeyValuePair(Of Integer, String())(), _
	 ByVal startFileSynchronisation As StartFileSynchronisationDelegate, ByVal endFileSynchronisation As EndFileSynchronisationDelegate, ByVal promptDelete As PromptFileDeleteDelegate, _
	 ByVal startFileDelete As StartFileSynchronisationDelegate, ByVal endFileDelete As EndFileSynchronisationDelegate, ByVal callerParameters As Object) As Object
		If Enabled AndAlso Type = PluginType.Storage Then
			Me.startFileDelete = startFileDelete
			Me.endFileDelete = endFileDelete
			Me.startFileSynchronisation = startFileSynchronisation
			Me.endFileSynchronisation = endFileSynchronisation

			Dim settings As SynchronisationSettings = SynchronisationSettings.None
			' The confirm-removal flag is only added when unmatched target files are to be
			' removed; confirmDeletion alone has no effect on the flags.
			If deleteUnmatchedTargetFiles Then
				settings = settings Or SynchronisationSettings.SyncRemoveMissingFiles
				If confirmDeletion Then settings = settings Or SynchronisationSettings.SyncConfirmRemoveFiles
			End If
			If sync2WayRating Then settings = settings Or SynchronisationSettings.SyncRating2Way
			If sync2WayPlayCount Then settings = settings Or SynchronisationSettings.SyncPlayCount2Way
			If sync2WayPlaylists Then settings = settings Or SynchronisationSettings.SyncPlaylists2Way

			Try
				Dim filesDeleted As New List(Of KeyValuePair(Of Integer, String()))
				Dim filesDeleteList As New List(Of String)
				Dim filesPlaylistList As New List(Of String)
				' The prepare step is optional. When present, the plug-in fills the three lists,
				' which give the progress totals and the files offered for deletion.
				If managedDevicePrepareSynchronise IsNot Nothing Then
					managedDevicePrepareSynchronise.Invoke(managedPlugin, New Object() {CInt(settings), syncFiles, filesDeleted, filesDeleteList, filesPlaylistList})
					device.SyncProgressFileTotal = filesDeleteList.Count + filesDeleted.Count + filesPlaylistList.Count
					' Entries in filesDeleted count eight times in the weighted total. For
					' example, 3 files to delete, 2 filesDeleted entries and 1 playlist give a
					' file total of 6 and a weighted total of 3 + 16 + 1 = 20.
					device.SyncProgressWeightedTotal = filesDeleteList.Count + filesDeleted.Count * 8 + filesPlaylistList.Count
					device.OnSynchronisationScanComplete()

					' Estimates still run the prepare step and report scan completion, but never
					' prompt.
					If estimateOnly = False AndAlso filesDeleteList.Count > 0 Then
						If confirmDeletion Then
							Dim filesDeleteConfirm As New List(Of MediaFile)
							For n As Integer = 0 To filesDeleteList.Count - 1
								Dim file As New MediaFile
								Dim fileUrl As String = filesDeleteList(n)
								' Builds a display title from the path: "C:\Music\a.b.mp3" becomes
								' "a.b.mp3" and then "a.b". A name without a dot is used
								' unchanged.
								fileUrl = fileUrl.Substring(fileUrl.LastIndexOf("\"c) + 1)
								file(TagCode.Title) = If(fileUrl.LastIndexOf("."c) < 0, fileUrl, fileUrl.Substring(0, fileUrl.LastIndexOf("."c)))
								filesDeleteConfirm.Add(file)
							Next
							' If the user declines the deletions, the whole synchronisation
							' returns False before the plug-in's synchronise method is called.
							If promptDelete(filesDeleteConfirm) = False Then Return False
						End If
					End If
				End If
				If estimateOnly Then Return New List(Of SynchronisationAction)
				Return CBool(managedDeviceSynchronise.Invoke(managedPlugin, New Object() {CInt(settings), syncFiles}))
			Catch ex As ThreadAbortException
				managedDeviceSynchroniseAbort.Invoke(managedPlugin, Nothing)
			End Try
		End If
		Return False
	End Function


	Public Function StorageSynchroniseAbort() As Boolean
		' Reports only whether the plug-in exposes an abort method; it does not check Enabled or
		' the plug-in type.
		If managedDeviceSynchroniseAbort Is Nothing Then
			Return False
		Else
			managedDeviceSynchroniseAbort.Invoke(managedPlugin, Nothing)
			Return True
		End If
	End Function
	Public Function GetError() As Exception
		If Enabled AndAlso Type = PluginType.Storage Then
			Return CType(managedGetError.Invoke(managedPlugin, Nothing), Exception)
		Else
			Return Nothing
		End If
	End Function

	Public ReadOnly Property Initialised() As Boolean
		Get
			' The plug-in counts as initialised exactly when no error has been recorded in
			' [Error].
			Return [Error] Is Nothing
		End Get
	End Property
#End Region

	''' <summary>
	''' Reads the PE headers to decide whether the file is a managed assembly. Offset 60 holds
	''' e_lfanew, the PE header offset. Adding 24 skips the 4-byte signature and the 20-byte COFF
	''' header to reach the optional-header magic.
	''' </summary>
	Private Function IsDotNetAssembly(ByVal fileUrl As Url) As Boolean
		Using s As FileStream = Win32.NativeIO.File.OpenReadStream(fileUrl, FileShare.Read, FileOptions.None, False)
			Using b As New BinaryReader(s)
				s.Position = 60
				Dim e_lfanew As UInt32 = b.ReadUInt32()
				' A header offset that leaves no room for the signature and COFF header means the
				' file is not a valid image, so an exception is thrown rather than returning
				' False.
				If e_lfanew >= s.Length - 24 Then Throw New InvalidProgramException()
				s.Position = e_lfanew + 24
				Dim size As Integer
				Select Case b.ReadUInt16()
					' 0x10B is PE32, whose data directories start 0x60 into the optional header;
					' 0x20B is PE32+, where they start at 0x70. Any other magic is treated as not
					' managed.
					Case &H10B
						size = &H60
					Case &H20B
						size = &H70
					Case Else
						Return False
				End Select
				' Each data directory is 8 bytes, so 14 * 8 reaches directory 14, the CLI header;
				' a non-zero RVA there marks a .NET assembly.
				s.Position = e_lfanew + 24 + size + 14 * 8
				Return b.ReadUInt32() <> 0
			End Using
		End Using
	End Function

	''' <summary>
	''' Handles callbacks raised by the plug-in. Only the Case Else branch raises the Callback
	''' event, so enable, disable, fullscreen, play-counter and rendering-device notifications are
	''' handled here without being passed on.
	''' </summary>
	Private Sub MB_SendNotification(ByVal notification As CallbackType)
		Dim message As String = Nothing
		Try
			Select Case notification
				Case CallbackType.SuspendPlayCounters, CallbackType.ResumePlayCounters
					PlayManager.SuspendPlayCounters = (notification = CallbackType.SuspendPlayCounters)
				Case CallbackType.EnablePlugin
					Enabled = True
					InitialiseSettings()
				Case CallbackType.DisablePlugin
					Enabled = False
					RemoveSettings()
				Case CallbackType.FullscreenOn
					' Entering fullscreen saves the lock mode and locks the application; leaving
					' it restores the saved lock mode.
					savedLockMode = EnvironmentSettings.ApplicationLocked
					EnvironmentSettings.ApplicationLocked = True
					MusicBeeMain.SetPanelFullscreen(True, AddressOf closeButton_Click)
				Case CallbackType.FullscreenOff
					EnvironmentSettings.ApplicationLocked = savedLockMode
					MusicBeeMain.SetPanelFullscreen(False, AddressOf closeButton_Click)
				Case CallbackType.RenderingDevicesChanged
					' Nothing happens unless a UPnP output device is configured. A
					' case-insensitive name match activates that device and takes readiness from
					' the plug-in's answer; if there is no match, the output is marked not ready.
					If PlayerSettings.Output.UpnpDeviceName IsNot Nothing Then
						Dim renderers As String() = GetRenderingDevices()
						For n As Integer = 0 To renderers.Length - 1
							If String.Compare(renderers(n), PlayerSettings.Output.UpnpDeviceName, StringComparison.OrdinalIgnoreCase) = 0 Then
								Player.OutputUpnpDeviceReady = PluginManager.UpnpOutputPlugin.SetActiveRenderingDevice(PlayerSettings.Output.UpnpDeviceName)
								Exit Sub
							End If
						Next
						Player.OutputUpnpDeviceReady = False
					End If
				Case Else
					If Type = PluginType.Storage Then
						' For storage plug-ins, readyProcessed stays True unless the matching
						' device is already registered and ready. That prevents a second storage
						' object being created for a device that is already up.
						If notification = CallbackType.SettingsUpdated OrElse notification = CallbackType.StorageReady OrElse notification = CallbackType.StorageEject Then
							Dim readyProcessed As Boolean = True
							If VirtualDevice IsNot Nothing Then
								Dim deviceId As String = VirtualDevice.DeviceName
								' Eject sends the safe-remove command and exits at once, so no
								' Callback event is raised for it.
								If notification = CallbackType.StorageEject Then
									InvokeCommand(ApplicationCommand.DeviceSafelyRemove, deviceId)
									Exit Sub
								ElseIf notification = CallbackType.StorageReady Then
									' The plug-in fills an unmanaged buffer sized to
									' DeviceProperties, which is then copied into the existing
									' VirtualDevice object; the buffer is freed right after the
									' copy.
									Dim pVirtualDevice As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(DeviceProperties)))
									managedDevicePropertiesProc.Invoke(managedPlugin, New Object() {pVirtualDevice})
									Marshal.PtrToStructure(pVirtualDevice, VirtualDevice)
									Marshal.FreeHGlobal(pVirtualDevice)
								End If
								For n As Integer = 0 To StorageManager.ActiveDevices.Count - 1
									Dim device As Storage = StorageManager.ActiveDevices(n)
									If device.Id = deviceId Then
										If device.IsReady Then
											readyProcessed = False
										Else
											' A matching device that is registered but not ready
											' is removed, so OnStorageReady can add a fresh one.
											StorageManager.RemoveActiveDevice(deviceId)
										End If
										Exit For
									End If
								Next
							Else
								' A media server's Id is the device name followed by ":\"; a
								' DeviceName of "X" gives "X:\".
								Dim serverId As String = DeviceName + ":\"
								For n As Integer = StorageManager.MediaServers.Count - 1 To 0 Step -1
									Dim device As Storage = StorageManager.MediaServers(n)
									If device.Id = serverId Then
										If device.IsReady Then
											readyProcessed = False
										Else
											StorageManager.MediaServers.RemoveAt(n)
										End If
										Exit For
									End If
								Next
							End If
							If readyProcessed Then OnStorageReady()
						End If
					End If
					Select Case notification
						' For failure notifications from managed plug-ins, the plug-in's last
						' error message is sent with the event. Unmanaged plug-ins, or a missing
						' error, give Nothing.
						Case CallbackType.StorageFailed, CallbackType.FilesRetrievedFail
							If isDotNetDll Then
								Dim ex As Exception = CType(managedGetError.Invoke(managedPlugin, Nothing), Exception)
								message = If(ex Is Nothing, Nothing, ex.Message)
							End If
					End Select
					RaiseEvent Callback(notification, message)
			End Select
		Catch ex As Exception
			ErrorHandler.LogError(ex)
		End Try
	End Sub

	''' <summary>
	''' Registers the plug-in's new storage. Removable devices become active devices; anything else
	''' becomes a media server, and files already known to belong to it are marked opened again. The
	''' current track, cached files and the now-playing list are all checked, by storage type and an
	''' ordinal DeviceName prefix on the storage Id.
	''' </summary>
	Private Sub OnStorageReady()
		Dim newStorage As New PluginStorage(Me)
		If newStorage.IsRemoveableDevice Then
			StorageManager.AddActiveDevice(newStorage, True)
		Else
			StorageManager.AddMediaServer(newStorage)
			Try
				Dim initialisePlayingTracks As Boolean = False
				Dim previousFile As MediaFile = Player.CurrentMedia
				If previousFile IsNot Nothing Then
					Dim previousStorage As Storage = previousFile.Storage
					If previousStorage.StorageType = StorageType.PluginStorage Then
						If previousStorage.Id.StartsWith(DeviceName, StringComparison.Ordinal) Then
							initialisePlayingTracks = True
							previousFile.SetStatus(MediaFileStatus.Opened)
							Try
								Dim file As MediaFile = newStorage.GetFile(previousFile.Url)
								' Artwork from the newly fetched copy replaces the current track's
								' artwork only when it has at least one image; errors from the
								' fetch are ignored.
								If file IsNot Nothing AndAlso file.Artwork.Count > 0 Then previousFile.Artwork = file.Artwork
							Catch : End Try
						End If
					End If
				End If
				FileManager.ProcessCachedFiles(AddressOf ProcessServerRequest)
				For Each currentFile As MediaFile In PlayManager.NowPlayingList
					Dim currentStorage As Storage = currentFile.Storage
					If currentStorage.StorageType = StorageType.PluginStorage AndAlso currentStorage.Id.StartsWith(DeviceName, StringComparison.Ordinal) Then
						initialisePlayingTracks = True
						currentFile.SetStatus(MediaFileStatus.Opened)
					End If
				Next
				' Panels are repainted on the UI thread, and only when at least one file was
				' marked opened.
				If initialisePlayingTracks Then MusicBeeApplication.Invoke(New MethodInvoker(Sub() MusicBeeMain.InvalidateMediaFilePanels(False)))
			Catch : End Try
		End If
	End Sub

	Private Sub MediaPlayManager_PlayPending(ByVal streamHandle As Integer)
		Try
			' Exceptions from the plug-in while it sets up a stream are ignored, so playback goes
			' on.
			managedInitialiseStreamProc.Invoke(managedPlugin, New Object() {streamHandle})
		Catch : End Try
	End Sub

	Private Sub MediaPlayManager_TrackChanging(ByVal file As MediaFile, ByVal buffering As Boolean)
		' pendingFile is set before the notification is queued, for both TrackChanging and
		' TrackChanged.
		pendingFile = file
		OnNotify(PluginNotifyType.TrackChanging, file.Url.ToString)
	End Sub

	Private Sub MediaPlayManager_TrackChanged(ByVal file As MediaFile)
		pendingFile = file
		' TrackChanged respects DisablePlayNotification, while TrackChanging is always queued.
		If PluginManager.DisablePlayNotification = False Then OnNotify(PluginNotifyType.TrackChanged, file.Url.ToString)
	End Sub

	Private Sub MediaPlayManager_PlayStateChanged(ByVal oldState As PlayState, ByVal newState As PlayState)
		' UPnP plug-ins never get play-state notifications. The URL is Nothing when nothing is
		' loaded.
		If PluginManager.DisablePlayNotification = False AndAlso Type <> PluginType.Upnp Then
			Dim file As MediaFile = Player.CurrentMedia
			OnNotify(PluginNotifyType.PlayStateChanged, If(file Is Nothing, Nothing, file.Url.ToString))
		End If
	End Sub

	Private Sub MediaPlayManager_AutoDjStarting()
		OnNotify(PluginNotifyType.AutoDjStarted, Nothing)
	End Sub

	Private Sub MediaPlayManager_AutoDjStopped(ByVal reason As AutoDjStopReason)
		OnNotify(PluginNotifyType.AutoDjStopped, Nothing)
	End Sub

	Private Sub MediaPlayManager_VolumeMuteChanged()
		OnNotify(PluginNotifyType.VolumeMuteChanged, Nothing)
	End Sub

	Private Sub MediaPlayManager_VolumeLevelChanged()
		OnNotify(PluginNotifyType.VolumeLevelChanged, Nothing)
	End Sub

	Private Sub MediaPlayManager_PlaylistChanged(ByVal incremental As Boolean)
		' Both notifications are queued in this order, so the plug-in sees the general list change
		' first.
		OnNotify(PluginNotifyType.NowPlayingListChanged, Nothing)
		OnNotify(PluginNotifyType.PlayingTracksChanged, Nothing)
	End Sub

	Private Sub MediaPlayManager_PlaylistQueueChanged(ByVal trackAddRemove As Boolean)
		OnNotify(PluginNotifyType.NowPlayingListChanged, Nothing)
		OnNotify(PluginNotifyType.PlayingTracksQueueChanged, Nothing)
	End Sub

	Private Sub MediaPlayManager_PlaylistStopped(ByVal aborted As Boolean)
		OnNotify(PluginNotifyType.NowPlayingListEnded, Nothing)
	End Sub

	Private Sub MediaPlayManager_RepeatModeChanged()
		OnNotify(PluginNotifyType.PlayerRepeatChanged, Nothing)
	End Sub

	Private Sub MediaPlayManager_ShuffleEnabledChanged()
		OnNotify(PluginNotifyType.PlayerShuffleChanged, Nothing)
	End Sub

	Private Sub MediaPlayManager_ScrobbleStatusChanged()
		OnNotify(PluginNotifyType.PlayerScrobbleChanged, Nothing)
	End Sub

	Private Sub DownloadManager_DownloadStatusChanged(ByVal job As DownloadJob)
		' Notifies only completed downloads this plug-in asked for. Removing the URL first ensures
		' a job is reported once.
		If job.DownloadStatus = DownloadState.Completed AndAlso downloadingUrls.Contains(job.SourceUrl) Then
			downloadingUrls.Remove(job.SourceUrl)
			OnNotify(PluginNotifyType.DownloadCompleted, job.SourceUrl.ToString)
		End If
	End Sub

	''' <summary>
	''' With asynchronous set, the notification is filtered and queued. Otherwise the plug-in is
	''' called at once on the caller's thread, skipping the queue, the filters and the Enabled
	''' check.
	''' </summary>
	Public Sub Notify(ByVal notifyType As PluginNotifyType, ByVal notifyUrl As String, Optional ByVal asynchronous As Boolean = True)
		Try
			If asynchronous Then
				' ShutdownStarted is never queued. MusicBeeStarted and ApplicationWindowChanged
				' always pass; everything else needs receiveTagNotifications, except artwork and
				' lyrics readiness, which also pass with receivePlayerNotifications. For example,
				' with only player notifications enabled, NowPlayingLyricsReady is queued but
				' TagsChanged is dropped.
				If notifyType <> PluginNotifyType.ShutdownStarted AndAlso (receiveTagNotifications OrElse _
				 notifyType = PluginNotifyType.MusicBeeStarted OrElse _
				 notifyType = PluginNotifyType.ApplicationWindowChanged OrElse _
				 (receivePlayerNotifications AndAlso (notifyType = PluginNotifyType.NowPlayingArtworkReady OrElse notifyType = PluginNotifyType.NowPlayingLyricsReady))) Then
					OnNotify(notifyType, notifyUrl)
				End If
			ElseIf isDotNetDll Then
				managedNotifyProc.Invoke(managedPlugin, New Object() {notifyUrl, CInt(notifyType)})
			Else
				unmanagedNotifyProc.Invoke(notifyUrl, notifyType)
			End If
		Catch ex As Exception
			ErrorHandler.LogError(ex)
		End Try
	End Sub

	Private Sub OnNotify(ByVal notifyType As PluginNotifyType, ByVal notifyUrl As String)
		' Queues only while the plug-in is enabled and the application has not reached
		' ShutdownReady. Otherwise the startup completion handler is cleared, so it will not be
		' run.
		If Enabled AndAlso MusicBeeApplication.State < ApplicationState.ShutdownReady Then
			SyncLock notificationLock
				' PluginStartup goes to the head of the queue and sets isStartupNotified, so it is
				' delivered before anything queued earlier.
				If notifyType = PluginNotifyType.PluginStartup Then
					isStartupNotified = True
					notificationQueue.Insert(0, New EventNotification(PluginNotifyType.PluginStartup, Nothing))
				ElseIf notifyType = PluginNotifyType.TagsChanging OrElse notifyType = PluginNotifyType.TagsChanged Then
					' Tag-change notifications for temporary URLs are dropped.
					If FileLocation.IsTempUrl(notifyUrl) Then Exit Sub
					notificationQueue.Add(New EventNotification(notifyType, notifyUrl))
				Else
					notificationQueue.Add(New EventNotification(notifyType, notifyUrl))
				End If
			End SyncLock
			' The worker is signalled after the lock is released, so it can take the lock straight
			' away.
			notificationsPending.Set()
		Else
			startupCompletionHandler = Nothing
		End If
	End Sub

	''' <summary>
	''' Runs forever as the notification worker. Each wake-up drains the queue in batches until it
	''' is empty. An exception that escapes sends it back to waiting.
	''' </summary>
	Private Sub ProcessEventNotifications()
		Do While True
			Try
				notificationsPending.WaitOne()

				Do While True
					Dim events As List(Of EventNotification)
					SyncLock notificationLock
						' Until startup has been queued, the inner loop keeps retaking the lock
						' and does not deliver anything.
						If Not isStartupNotified Then Continue Do
						' The batch is copied and the queue cleared under the lock, so plug-in
						' calls run without blocking producers in OnNotify.
						events = New List(Of EventNotification)(notificationQueue)
						notificationQueue.Clear()
					End SyncLock
					If events.Count = 0 Then Exit Do

					For n As Integer = 0 To events.Count - 1
						Dim e As EventNotification = events(n)
						Try
							If isDotNetDll Then
								managedNotifyProc.Invoke(managedPlugin, New Object() {e.Url, CInt(e.Type)})
							Else
								unmanagedNotifyProc.Invoke(e.Url, e.Type)
							End If
						Catch ex As Exception
							ErrorHandler.LogError(ex)
						End Try
						' After PluginStartup is delivered, the completion handler is run once and
						' cleared; its exceptions are ignored.
						If e.Type = PluginNotifyType.PluginStartup Then
							Try
								startupCompletionHandler.Invoke(Me)
							Catch ex As Exception
							End Try
							startupCompletionHandler = Nothing
						End If
					Next
				Loop
			Catch : End Try
		Loop
	End Sub

	''' <summary>
	''' Asks the plug-in for a minimum panel height and stores a height for this plug-in's Id, under
	''' a lock on the shared dictionary. Zero stores minus the DPI-scaled 200, and a negative reply
	''' stores minus Short.MaxValue minus that amount; both only apply when there is no entry or the
	''' entry is positive. If the scaled value were 200, these store -200 and -32967. A positive
	''' reply always replaces the entry.
	''' </summary>
	Public Sub OnDockablePanelCreated(ByVal panel As PluginDrawingPanel)
		If managedOnDockablePanelCreatedProc IsNot Nothing Then
			Try
				Dim minPanelHeight As Integer = CInt(managedOnDockablePanelCreatedProc.Invoke(managedPlugin, New Object() {panel}))
				SyncLock EnvironmentConfiguration.PluginPanelHeight
					Dim currentHeight As Integer
					EnvironmentConfiguration.PluginPanelHeight.TryGetValue(Id, currentHeight)
					Select Case minPanelHeight
						Case 0
							If EnvironmentConfiguration.PluginPanelHeight.ContainsKey(Id) = False OrElse currentHeight > 0 Then
								EnvironmentConfiguration.PluginPanelHeight(Id) = -Display.GetDpiScaledHeight(200)
							End If
						Case Is < 0
							If EnvironmentConfiguration.PluginPanelHeight.ContainsKey(Id) = False OrElse currentHeight > 0 Then
								EnvironmentConfiguration.PluginPanelHeight(Id) = -Short.MaxValue - Display.GetDpiScaledHeight(200)
							End If
						Case Else
							EnvironmentConfiguration.PluginPanelHeight(Id) = minPanelHeight
					End Select
				End SyncLock
				panel.Invalidate()
			Catch : End Try
		End If
	End Sub

	Public Function GetDockablePanelHeaderMenuItems() As List(Of Windows.Forms.ToolStripItem)
		If managedGetHeaderMenuItemsProc Is Nothing Then
			Return Nothing
		Else
			Return CType(managedGetHeaderMenuItemsProc.Invoke(managedPlugin, Nothing), List(Of Windows.Forms.ToolStripItem))
		End If
	End Function

	''' <summary>
	''' Runs the command on the UI thread and returns False if the invoke throws. Unlike the
	''' overload below, this one does not wait for DisplayReady.
	''' </summary>
	Private Function InvokeCommand(ByVal command As ApplicationCommand) As Boolean
		Try
			MusicBeeApplication.Invoke(New Plugin.ExecuteInvokeCommandDelegate(AddressOf ExecuteInvokeCommand), command, Nothing)
			Return True
		Catch
			Return False
		End Try
	End Function

	Private Function InvokeCommand(ByVal command As ApplicationCommand, ByVal parameter As Object) As Boolean
		Try
			' Blocks until the display is ready before sending the command to the UI thread.
			MusicBeeApplication.DisplayReady.WaitOne()
			MusicBeeApplication.Invoke(New Plugin.ExecuteInvokeCommandDelegate(AddressOf ExecuteInvokeCommand), command, parameter)
			Return True
		Catch
			Return False
		End Try
	End Function

	Private Sub ExecuteInvokeCommand(ByVal command As ApplicationCommand, ByVal parameter As Object)
		MusicBeeApplication.Commands.Invoke(command, parameter, Nothing)
	End Sub

	Private Sub MB_ReleaseString_Unmanaged(ByVal stringPointer As IntPtr)
		' Strings handed to unmanaged plug-ins are freed here; the managed version does nothing.
		Marshal.FreeHGlobal(stringPointer)
	End Sub

	Private Sub MB_ReleaseString_Managed(ByVal stringPointer As IntPtr)
	End Sub

	Private Sub MB_Trace(ByVal traceMessage As String)
		ErrorHandler.LogMessage(traceMessage)
	End Sub

	Private Function MB_GetWindowHandle() As IntPtr
		' Runs ExecuteGetWindowHandle on the UI thread, then returns the windowHandle field.
		MusicBeeApplication.Invoke(New MethodInvoker(AddressOf ExecuteGetWindowHandle))
		Return windowHandle
	End Function

	Private Function MB_GetVisualiserInformation(ByRef visualiserNames As String(), ByRef defaultVisualiserName As String, ByRef defaultState As VisualiserMode, ByRef currentState As VisualiserMode) As Boolean
		Try
			' The visualiser list is fetched once on the UI thread and cached. The names array
			' matches its count, and the default name stays Nothing if no Id matches
			' case-insensitively.
			If visualiserPlugins Is Nothing Then MusicBeeApplication.Invoke(New MethodInvoker(Sub() visualiserPlugins = MusicBeeMain.GetVisualiserPlugins()))
			ReDim visualiserNames(visualiserPlugins.Count - 1)
			defaultVisualiserName = Nothing
			For n As Integer = 0 To visualiserPlugins.Count - 1
				visualiserNames(n) = visualiserPlugins(n).Name
				If String.Compare(visualiserPlugins(n).Id, PanelConfiguration.VisualiserPanel.VisualiserId, StringComparison.OrdinalIgnoreCase) = 0 Then defaultVisualiserName = visualiserPlugins(n).Name
			Next
			defaultState = PanelConfiguration.VisualiserPanel.StartupMode
			currentState = MusicBeeMain.VisualiserState
			Return True
		Catch
			Return False
		End Try
	End Function

	''' <summary>
	''' Marks the cached files held on this plug-in's server as opened again, once its storage is
	''' ready (see OnStorageReady).
	''' </summary>
	Private Sub ProcessServerRequest(ByVal files As IEnumerable(Of MediaFile))
		' Matches files with the same storage-type and ordinal DeviceName prefix test that
		' OnStorageReady uses.
		For Each file As MediaFile In files
			Dim fileStorage As Storage = file.Storage
			If fileStorage.StorageType = StorageType.PluginStorage AndAlso fileStorage.Id.StartsWith(DeviceName, StringComparison.Ordinal) Then
				file.SetStatus(MediaFileStatus.Opened)
			End If
		Next
	End Sub

End Class
