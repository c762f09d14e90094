' Turns startup switches and path arguments into player, window, volume and library actions,
' whether they come from this process's own launch or are forwarded from another instance.
' Argument sets that arrive before startup has finished are queued and replayed on the UI thread
' once StartupReady is signalled. File arguments are gathered by a one-shot timer so that several
' launches close together become one path-sorted batch. That batch is then resolved into media
' files, playlists, cue sheets, folders or CD tracks and handed to PlayManager. A window created
' from a registered class receives WM_COPYDATA from other processes and feeds the split arguments
' back into ProcessStartupParameters.
Imports MusicBee.Media
Imports MusicBee.Settings
Imports System.Runtime.InteropServices

Partial Friend Class MusicBeeApplication

#Region "Ctor / Initialise"

	Partial Friend Class Startup

#Region "Process Startup Parameters"

		' This routine must be thread-safe, it may be called by the startup thread, the inter-process messaging window, or the main app
		Public Shared Sub ProcessStartupParameters(Optional args As String() = Nothing)
			' A null args means the call comes from this process's own startup and uses the stored
			' startupArgs; any other caller passes its own set, which may have to wait for
			' startup.
			Dim startupArgs As String() = args
			If startupArgs Is Nothing Then
				startupArgs = Startup.startupArgs
				' A library created in the start's library chooser takes in the folders chosen for it,
				' and the library's view shows them.
				If LibraryScanNewFolders IsNot Nothing Then Library.ScanNewLibraryFolders(LibraryScanNewFolders, Sub(task, normalCompletion) MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation(ContentType.Library)))
			Else
				SyncLock StartupReady
					If Not MusicBeeApplication.StartupInitialised Then
						' Only the first queued set starts the waiting task; later sets are
						' appended and drained by that same task.
						pendingStartupArgs.Add(startupArgs)
						If pendingStartupArgs.Count = 1 Then
							Task.Factory.StartNew(Sub()
													  ' The task blocks until StartupReady, then uses
													  ' Invoke to replay every queued set in arrival order
													  ' on the UI thread, and clears the queue afterwards.
													  StartupReady.WaitOne()
													  Invoke(New MethodInvoker(Sub()
																				   For Each pendingStartupArg As IList(Of String) In pendingStartupArgs
																					   startupArgs = CType(pendingStartupArg, String())
																					   ProcessStartupParameters(startupArgs)
																				   Next
																				   pendingStartupArgs.Clear()
																			   End Sub))
												  End Sub)
						End If
						' The queued arguments are handled later by the task above, so nothing
						' more is done now.
						Return
					End If
				End SyncLock
			End If

			Dim playManagerAction As MethodInvoker
			' Each task takes the command set when it is queued. The SyncLock makes commands
			' waiting on PlayerReady run one at a time.
			Dim playWhenReady As MethodInvoker = New MethodInvoker(Sub()
																	   Dim queuedAction As MethodInvoker = playManagerAction
																	   Task.Factory.StartNew(Sub()
																								 SyncLock PlayerReady
																									 PlayerReady.WaitOne()
																									 queuedAction.Invoke()
																								 End SyncLock
																							 End Sub)
																   End Sub)
			' One action covers every file argument in this call, and the last switch that sets it
			' wins, whatever its position relative to the paths.
			Dim action As PlayAction = PlayAction.PlayNow
			Try
				Dim playlistUrls As New List(Of Url)
				' The inner Try swallows a failure in one argument so the remaining arguments are
				' still processed.
				For i As Integer = 0 To startupArgs.Length - 1
					Dim value As String = startupArgs(i)
					Try
						If String.Compare(value, "/Play", StringComparison.OrdinalIgnoreCase) = 0 Then
							' /Play takes its action from settings, choosing WhenStartedAction
							' while playing and WhenStoppedAction otherwise.
							action = If(Player.PlayState = PlayState.Playing,
										PlayerSettings.List.WhenStartedAction, PlayerSettings.List.WhenStoppedAction)
						ElseIf String.Compare(value, "/QueueNext", StringComparison.OrdinalIgnoreCase) = 0 Then
							action = PlayAction.QueueNext
						ElseIf String.Compare(value, "/QueueLast", StringComparison.OrdinalIgnoreCase) = 0 Then
							action = PlayAction.QueueLast
						ElseIf String.Compare(value, "/PlayResume", StringComparison.OrdinalIgnoreCase) = 0 Then
							playManagerAction = AddressOf PlayManager.Resume
							playWhenReady.Invoke()
							Continue For
						ElseIf String.Compare(value, "/PlayPause", StringComparison.OrdinalIgnoreCase) = 0 Then
							playManagerAction = Sub() PlayManager.PlayPause(False)
							playWhenReady.Invoke()
							Continue For
						ElseIf String.Compare(value, "/Next", StringComparison.OrdinalIgnoreCase) = 0 Then
							playManagerAction = Sub() PlayManager.PlayNextTrack()
							playWhenReady.Invoke()
							Continue For
						ElseIf String.Compare(value, "/Previous", StringComparison.OrdinalIgnoreCase) = 0 Then
							playManagerAction = AddressOf PlayManager.PlayPreviousTrack
							playWhenReady.Invoke()
							Continue For
						ElseIf String.Compare(value, "/Stop", StringComparison.OrdinalIgnoreCase) = 0 Then
							playManagerAction = Sub() PlayManager.Stop(-1)
							playWhenReady.Invoke()
							Continue For
						ElseIf String.Compare(value, "/StartAutoDj", StringComparison.OrdinalIgnoreCase) = 0 Then
							' AutoDj is started on a background task after StorageLoaded is
							' signalled; any exception is ignored.
							Task.Factory.StartNew(Sub()
													  Try
														  StorageLoaded.WaitOne()
														  PlayManager.AutoDj.Start(Nothing, True)
													  Catch ex As Exception
													  End Try
												  End Sub)
							Continue For
						ElseIf String.Compare(value, "/OpenMainPlayer", StringComparison.OrdinalIgnoreCase) = 0 OrElse _
								String.Compare(value, "/OpenMainPlayerLocked", StringComparison.OrdinalIgnoreCase) = 0 Then
							' Both the compact and the mini player are hidden so that the main
							' window is the one left showing.
							ShowCompactPlayer(False)
							ShowMiniPlayer(False)
							If String.Compare(value, "/OpenMainPlayerLocked", StringComparison.OrdinalIgnoreCase) = 0 Then
								EnvironmentSettings.ApplicationLocked = True
								MusicBeeMain.SetMainMenuVisibility(False, Nothing)
							End If
							' The main window is restored and activated only when the startup
							' window was not already Taskbar; if it was, nothing is brought
							' forward.
							If EnvironmentConfiguration.StartupWindow <> ApplicationWindowType.Taskbar Then
								EnvironmentConfiguration.StartupWindow = ApplicationWindowType.Taskbar
								RestoreMainWindow()
								ActiveWindow.Activate()
							End If
							Continue For
						ElseIf String.Compare(value, "/OpenCompactPlayer", StringComparison.OrdinalIgnoreCase) = 0 Then
							ShowCompactPlayer(True)
							' A minimised compact player is set back to Normal before it is
							' activated, so it actually appears.
							If CompactPlayer.WindowState = FormWindowState.Minimized Then CompactPlayer.WindowState = FormWindowState.Normal
							CompactPlayer.Activate()
							Continue For
						ElseIf String.Compare(value, "/OpenMiniPlayer", StringComparison.OrdinalIgnoreCase) = 0 Then
							ShowMiniPlayer(True)
							MiniPlayer.Activate()
							Continue For
						ElseIf String.Compare(value, "/VolumeDown", StringComparison.OrdinalIgnoreCase) = 0 Then
							' A volume below 0.15, even 0, becomes 0.05; anything else drops by
							' 0.1, so 0.5 becomes 0.4.
							If Player.Volume < 0.15 Then Player.Volume = 0.05 Else Player.Volume -= 0.1
							Continue For
						ElseIf String.Compare(value, "/VolumeUp", StringComparison.OrdinalIgnoreCase) = 0 Then
							' A volume above 0.9 becomes 1; otherwise it rises by 0.1, so 0.85
							' becomes 0.95 and the next step gives 1.
							If Player.Volume > 0.9 Then Player.Volume = 1 Else Player.Volume += 0.1
							Continue For
						ElseIf String.Compare(value, "/PlayLibraryShuffled", StringComparison.OrdinalIgnoreCase) = 0 Then
							playManagerAction = Sub() PlayManager.PlayLibraryFilesNow(Nothing)
							playWhenReady.Invoke()
							' This and the following quick-menu switches return at once, so later
							' arguments and any paths already collected are dropped.
							Return
						ElseIf String.Compare(value, "/PlayArtist", StringComparison.OrdinalIgnoreCase) = 0 Then
							NotificationTray.OpenQuickTrackMenu(QuickTrackMenuType.Artist)
							Return
						ElseIf String.Compare(value, "/PlayAlbum", StringComparison.OrdinalIgnoreCase) = 0 Then
							NotificationTray.OpenQuickTrackMenu(QuickTrackMenuType.Album)
							Return
						ElseIf String.Compare(value, "/PlayGenre", StringComparison.OrdinalIgnoreCase) = 0 Then
							NotificationTray.OpenQuickTrackMenu(QuickTrackMenuType.Genre)
							Return
						ElseIf value.Length > 9 AndAlso value.StartsWith("/Library=", StringComparison.OrdinalIgnoreCase) Then
							Dim library As String = value.Substring(9)
							' A leading quote causes the first and last characters to be removed,
							' so /Library="D:\Music" yields D:\Music.
							If library(0) = """"c AndAlso library.Length > 1 Then library = library.Substring(1, library.Length - 2)
							Dim path As New FolderLocation(library)
							' The library is reopened only when the path differs from the current
							' startup library.
							If path <> EnvironmentConfiguration.StartupLibraryPath Then
								EnvironmentConfiguration.StartupLibraryPath = path
								MusicBeeMain.OpenLibrary(EnvironmentConfiguration.StartupLibraryPath)
							End If
							Continue For
						ElseIf value.StartsWith("/") AndAlso Not (IO.File.Exists(value) OrElse IO.Directory.Exists(value)) Then
							' An unknown switch is skipped; on Linux a full path also starts with "/".
							Continue For
						ElseIf value.StartsWith("feed://", StringComparison.Ordinal) Then
							If SubscriptionManager.Subscribe(New Url(value)) Then
								MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation(ContentType.Podcast))
								Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.SubsAdded", "Subscription has been added."))
							End If
							' After a feed URL is handled, the call returns, so any remaining
							' arguments are ignored.
							Return
						Else
							' A stray trailing quote is dropped and a bare drive gets a root
							' slash; for example, D:" becomes D: and then D:\.
							If value.EndsWith("""") Then value = value.Substring(0, value.Length - 1)
							If value.EndsWith(":") Then value &= "\"
							' A path from the system is taken into the program's form; a web address stays as it is.
							playlistUrls.Add(New Url(If(value.Contains("://"), value, Win32.NativeIO.FromSystemPath(value))))
						End If
					Catch
					End Try
				Next

				If playlistUrls.Count > 0 Then
					' A Close action turns off startup resume, so the previous session is not
					' resumed.
					If action = PlayAction.Close Then PlayerSettings.StartupEffectiveResumeMode = PlaybackStartupMode.None
					' play normal file list
					SyncLock delayedStartupUrls
						delayedStartupUrls.AddRange(playlistUrls)
						' With no timer running, this call opens a new batch; with a timer already
						' running, the URLs join the pending batch.
						If delayedStartupTimer Is Nothing Then
							If action = PlayAction.Close Then
								' Close stops playback and activates the window; its timer tick
								' later plays nothing.
								PlayManager.Stop(-1)
								Dim activeForm As Form = MusicBeeApplication.ActiveWindow
								If activeForm IsNot Nothing Then
									activeForm.Activate()
								End If
							End If
							delayedStartupAction = action
							' The timer is one-shot (period -1): a single non-audio URL, such as a
							' folder or playlist, fires at once, while other batches wait 200 ms
							' to collect more launches.
							delayedStartupTimer = New System.Threading.Timer( _
								AddressOf PlayStartupDelayTick, Nothing, If(playlistUrls.Count = 1 AndAlso Not File.IsAudioFile(playlistUrls(0)), 0, 200), -1)
						Else
							' Close is also the marker for an already consumed batch, so new URLs
							' arriving then are queued last rather than dropped; the timer is
							' pushed back another 200 ms.
							If delayedStartupAction = PlayAction.Close Then delayedStartupAction = PlayAction.QueueLast
							delayedStartupTimer.Change(200, -1)
						End If
					End SyncLock
				End If

			Catch ex As Exception
				ErrorHandler.LogError(ex)
			End Try
		End Sub

		''' <summary>
		''' Runs on a timer thread. Under the lock it takes a snapshot of the pending URLs and marks
		''' the batch consumed with Close. Finding Close on entry means nothing arrived since the
		''' last tick, so the timer is disposed. The Finally block re-arms the timer at 250 ms,
		''' which either picks up URLs that arrived during playback or ends the cycle on the next
		''' tick.
		''' </summary>
		Private Shared Sub PlayStartupDelayTick(state As Object)
			Try
				StorageLoaded.WaitOne()
				Dim action As PlayAction
				Dim playlistUrls As Url()
				SyncLock delayedStartupUrls
					action = delayedStartupAction
					If action = PlayAction.Close Then
						delayedStartupTimer.Dispose()
						delayedStartupTimer = Nothing
						Return
					Else
						playlistUrls = delayedStartupUrls.ToArray()
						delayedStartupUrls.Clear()
						delayedStartupAction = PlayAction.Close
					End If
				End SyncLock
				' Play order follows a case-insensitive path sort, not the order in which the
				' arguments arrived.
				Array.Sort(playlistUrls, UrlComparer.OrdinalIgnoreCase)

				Dim mediaFiles As New ItemList(Of MediaFile)
				Dim cdPlaylistUrls As New List(Of Url)

				For Each fileUrl As Url In playlistUrls
					' Each URL is tested in order: CD storage, web address, media file, playlist,
					' cue sheet, then folder. URLs that match none of these are dropped.
					Dim urlStorage As Storage = StorageManager.GetStorage(fileUrl)
					If TypeOf urlStorage Is CdStorage Then
						cdPlaylistUrls.Add(fileUrl)
					ElseIf fileUrl.Scheme = UrlScheme.Web Then
						mediaFiles.Add(FileManager.GetFile(fileUrl))
					ElseIf File.IsSupportedMediaFile(fileUrl) Then
						mediaFiles.AddRange(FileHelper.GetSplitFiles(New MediaFile() {FileManager.GetFile(fileUrl)}))
					ElseIf File.IsPlaylistFile(fileUrl) Then
						If String.Compare(fileUrl.FilenameExtension, ".xautopf", StringComparison.OrdinalIgnoreCase) = 0 Then
							Dim playlist As SmartPlaylist = New SmartPlaylist(fileUrl)
							mediaFiles.AddRange(playlist.GetFiles(SortOrder.None))
						Else
							Dim playlist As PlaylistInfo = New PlaylistInfo(fileUrl)
							mediaFiles.AddRange(FileHelper.GetSplitFiles(playlist.GetFiles(SortOrder.None)))
						End If
					ElseIf String.Compare(fileUrl.FilenameExtension, ".cue", StringComparison.OrdinalIgnoreCase) = 0 Then
						mediaFiles.AddRange(CueSheetManager.GetFiles(fileUrl))
					ElseIf StorageManager.FolderExists(fileUrl) Then
						If TypeOf urlStorage Is CdStorage Then
							cdPlaylistUrls.Add(fileUrl)
						Else
							' Folder contents are read with GetFiles(True) and sorted by file URL
							' before split files are expanded.
							Dim files As List(Of MediaFile) = New FolderInfo(fileUrl).GetFiles(True)
							files.Sort(New MediaFileComparer(TagCode.FileUrl))
							mediaFiles.AddRange(FileHelper.GetSplitFiles(files))
						End If
					End If
				Next

				' An empty result sets the action to None; no files are then played.
				If mediaFiles.Count = 0 AndAlso cdPlaylistUrls.Count = 0 Then action = PlayAction.None

				If mediaFiles.Count > 0 Then
					For Each mf As MediaFile In mediaFiles
						' The file cache is refreshed only for non-virtual files of a supported
						' media type.
						If Not mf.IsVirtualFile AndAlso File.IsSupportedMediaFile(mf.Url) Then FileManager.UpdateCache(mf)
					Next
					' The list waits for PlayerReady, starts from its first item, and is played on
					' the UI thread through Invoke.
					PlayerReady.WaitOne()
					mediaFiles.SelectedIndex = 0
					Invoke(New PlayStartupListNowDelegate(AddressOf PlayStartupListPlayNow), action, mediaFiles)
				End If

				If cdPlaylistUrls.Count > 0 Then ExecuteEnrichAndPlayCdFiles(action, cdPlaylistUrls)

			Catch
			Finally
				Try
					SyncLock delayedStartupUrls
						If delayedStartupUrls.Count = 0 AndAlso delayedStartupTimer IsNot Nothing Then delayedStartupTimer.Change(250, -1)
					End SyncLock
				Catch
				End Try
			End Try
		End Sub

		''' <summary>
		''' Only PlayNow, QueueNext and QueueLast do anything; any other action, such as None or
		''' Close, is ignored.
		''' </summary>
		Private Shared Sub PlayStartupListPlayNow(action As PlayAction, files As IList(Of Media.MediaFile))
			Select Case action
				Case PlayAction.PlayNow
					PlayManager.PlayFilesNow(files, Nothing)
				Case PlayAction.QueueNext
					PlayManager.PlayFilesNext(files)
				Case PlayAction.QueueLast
					PlayManager.PlayFilesLast(files)
			End Select
		End Sub

		Private Shared Sub ExecuteEnrichAndPlayCdFiles(action As PlayAction, cdPlaylistUrls As List(Of Url))
			Dim discStorage As CdStorage = Nothing
			Try
				Dim mediaFileList As List(Of MediaFile) = New List(Of MediaFile)()
				' The registry keeps every track read from a disc, keyed by URL, so later
				' arguments on the same disc are answered without reading it again.
				Dim registry As Dictionary(Of Url, MediaFile) = New Dictionary(Of Url, MediaFile)()
				Dim playFiles As Boolean = True
				Dim cdText As AlbumInformation = Nothing
				For Each cdPlaylistUrl As Url In cdPlaylistUrls
					discStorage = CType(StorageManager.GetStorage(cdPlaylistUrl), CdStorage)
					Dim registeredFile As MediaFile = Nothing
					If registry.TryGetValue(cdPlaylistUrl, registeredFile) Then
						mediaFileList.Add(registeredFile)
					ElseIf Not discStorage.IsMassStorageDevice AndAlso discStorage.IsReady Then
						Dim mediaFiles As List(Of MediaFile) = New List(Of MediaFile)(discStorage.GetFolderFiles(MediaCategory.Audio, discStorage.RootFolderPath, False))
						If discStorage.IsCdTextSupported Then cdText = discStorage.GetCdText()

						For Each cdFile As Media.MediaFile In mediaFiles
							If Not registry.ContainsKey(cdFile.Url) Then registry.Add(cdFile.Url, cdFile)
							' A location of three characters with a colon second, such as E:\,
							' selects every track on the disc; otherwise only the track whose URL
							' matches is taken.
							If (cdPlaylistUrl.Location.Length = 3 AndAlso cdPlaylistUrl.Location.Chars(1) = ":"c) OrElse cdFile.Url = cdPlaylistUrl Then
								mediaFileList.Add(cdFile)
								' The first track found starts playback straight away, before the
								' rest of the arguments are resolved.
								If playFiles Then
									playFiles = False
									Invoke(New PlayStartupListNowDelegate(AddressOf PlayStartupListPlayNow), action, mediaFileList)
								End If
							End If
						Next
					ElseIf discStorage.IsReady Then
						If File.IsAudioFile(cdPlaylistUrl) Then
							mediaFileList.Add(New MediaFile(cdPlaylistUrl))
							If playFiles Then
								playFiles = False
								Invoke(New PlayStartupListNowDelegate(AddressOf PlayStartupListPlayNow), action, mediaFileList)
							End If
						Else
							' For a folder on mass storage only its first file is played now; the
							' rest follow after the loop.
							Dim folder As FolderInfo = New FolderInfo(cdPlaylistUrl)
							mediaFileList.AddRange(folder.GetFiles(SortOrder.None))
							If playFiles AndAlso mediaFileList.Count > 0 Then
								Dim singleTrackList As List(Of MediaFile) = New List(Of MediaFile)()
								singleTrackList.Add(mediaFileList(0))
								playFiles = False
								Invoke(New PlayStartupListNowDelegate(AddressOf PlayStartupListPlayNow), action, singleTrackList)
							End If
						End If
					End If
				Next

				If mediaFileList.Count > 0 Then
					' Every file after the first is queued next, whatever the original action, so
					' it follows the track already started.
					Dim mediaFileListLessOne As List(Of MediaFile) = New List(Of MediaFile)(mediaFileList)
					mediaFileListLessOne.RemoveAt(0)
					If mediaFileListLessOne.Count > 0 Then Invoke(New PlayStartupListNowDelegate(AddressOf PlayStartupListPlayNow), PlayAction.QueueNext, mediaFileListLessOne)

					' discStorage here is the storage of the last URL in the loop. Only a
					' non-mass-storage disc is enriched, after a 250 ms pause, with the CD text
					' read earlier.
					If Not discStorage.IsMassStorageDevice Then
						System.Threading.Thread.Sleep(250)
						CdHelper.EnrichCdFiles(discStorage, cdText, mediaFileList.ToArray(), AddressOf CdEnrichFilesCompleted)
					End If
				End If

			Catch
			End Try
		End Sub

		Private Shared Sub CdEnrichFilesCompleted()
			' Once enrichment completes, the now-playing list is reported as updated so that the
			' new tags show.
			OnNotifyFilesUpdated(PlayManager.NowPlayingList, TagCode.None, False)
		End Sub

#End Region

#Region "Inter-Process Messaging Window"

		''' <summary>A hidden window used to handle messages from other MusicBee processes.</summary>
		<System.Security.SuppressUnmanagedCodeSecurity()> _
		Private Class InterProcessMessagingWindow

			''' <summary>
			''' The sequential Unicode layout matches the native WNDCLASSW structure that
			''' RegisterClassW expects.
			''' </summary>
			<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
			Private Structure WNDCLASS
				Public style As UInteger
				Public lpfnWndProc As WndProcDelegate
				Public cbClsExtra As Integer
				Public cbWndExtra As Integer
				Public hInstance As IntPtr
				Public hIcon As IntPtr
				Public hCursor As IntPtr
				Public hbrBackground As IntPtr
				<MarshalAs(UnmanagedType.LPWStr)> _
				Public lpszMenuName As String
				<MarshalAs(UnmanagedType.LPWStr)> _
				Public lpszClassName As String
			End Structure
			Private Delegate Function WndProcDelegate(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr

			<DllImport("user32.dll", EntryPoint:="RegisterClassW")> _
			Private Shared Function RegisterClassW(<[In]()> ByRef lpWndClass As WNDCLASS) As UShort
			End Function

			<DllImport("user32.dll", EntryPoint:="CreateWindowExW")> _
			Private Shared Function CreateWindowExW(dwExStyle As UInteger, <MarshalAs(UnmanagedType.LPWStr)> lpClassName As String, <MarshalAs(UnmanagedType.LPWStr)> lpWindowName As String, dwStyle As UInteger, x As Integer, y As Integer, nWidth As Integer, nHeight As Integer, hWndParent As IntPtr, hMenu As IntPtr, hInstance As IntPtr, lpParam As IntPtr) As IntPtr
			End Function

			<DllImport("user32.dll", EntryPoint:="DefWindowProcW")> _
			Private Shared Function DefWindowProcW(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
			End Function

			<DllImport("user32.dll", EntryPoint:="DestroyWindow")> _
			Private Shared Function DestroyWindow(hWnd As IntPtr) As Boolean
			End Function

			''' <summary>
			''' Keeping the structure in a field keeps the WndProc delegate referenced for the
			''' object's lifetime, so the garbage collector cannot free it while native code still
			''' calls it.
			''' </summary>
			Private window As New WNDCLASS
			Private ReadOnly hWnd As IntPtr

			Public Sub New(className As String)
				window.lpszClassName = className
				window.lpfnWndProc = AddressOf WndProc
				RegisterClassW(window)
				' The window has no size, no style and no parent; if creation fails hWnd stays
				' zero, which Dispose checks.
				hWnd = CreateWindowExW(0, className, Nothing, 0, 0, 0, 0, 0, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
			End Sub

			Public Sub Dispose()
				If hWnd <> IntPtr.Zero Then
					DestroyWindow(hWnd)
				End If
			End Sub

			Private Function WndProc(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
				Select Case msg
					Case Win32.WM_COPYDATA
						' The payload is read using musicBeeMessageId and split on "|", so
						' "/Play|C:\a.mp3" becomes two arguments; an empty payload is ignored.
						Dim args As String = Win32.GetCopyDataFromPtr(lParam, musicBeeMessageId)
						If Not String.IsNullOrEmpty(args) Then ProcessStartupParameters(args.Split("|"c))
						Return IntPtr.Zero
					Case Win32.WM_USER
						' WM_USER with lParam &H78 and a nonzero wParam reinitialises
						' CdArtDisplay. Any other WM_USER is wrapped in a Message and its Result
						' is returned.
						If lParam.ToInt32() = &H78 AndAlso wParam.ToInt32() <> 0 Then
							CdArtDisplay.Initialise(False)
							Return IntPtr.Zero
						Else
							Dim m As New Message
							m.HWnd = hWnd
							m.Msg = msg
							m.WParam = wParam
							m.LParam = lParam
							CdArtDisplay.ProcessMessage(m)
							Return m.Result
						End If
					Case Else
						' Any other message goes to the default window procedure.
						Return DefWindowProcW(hWnd, msg, wParam, lParam)
				End Select
			End Function

		End Class

#End Region

	End Class

#End Region

End Class
