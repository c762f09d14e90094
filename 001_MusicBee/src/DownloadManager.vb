' Keeps a shared, id-keyed set of pending file downloads, persists it to Downloads.dat and drives
' each one through a background task queue. RestoreDownloads rebuilds the set at startup, relinks
' each item to its library track or podcast episode, and requeues it; QueueDownload adds new work.
' DownloadFile runs on the queue, streams into a partial temp file with HTTP range resume, and
' hands the file to RetrieveDownload, which files it by kind. Save rewrites the data file after
' each state change. The shared IsProcessing flag and the events tell listeners when work starts,
' changes or goes idle.
Imports MusicBee.Media

Friend NotInheritable Class DownloadManager
#Region "Delegates/Events"
	Public Delegate Sub QueueIdleHandler()
	Public Delegate Sub DownloadStateHandler(ByVal item As DownloadItem)
	Public Delegate Sub DownloadAddedHandler(ByVal item As DownloadItem)

	''' <summary>
	''' Events are Shared, so any subscriber sees every item; most are raised from queue threads
	''' rather than the UI thread.
	''' </summary>
	Public Shared Event DownloadAdded As DownloadAddedHandler
	Public Shared Event ProcessingChanged As QueueIdleHandler
	Public Shared Event DownloadStateChanged As DownloadStateHandler

	''' <summary>
	''' Set to True when a download starts or is retried, and back to False when no item is still
	''' downloading or paused; each change is followed by ProcessingChanged. It is read and written
	''' without a lock.
	''' </summary>
	Public Shared IsProcessing As Boolean = False

#End Region ' Delegates/Events

#Region "Fields"
	''' <summary>
	''' Keyed by DownloadItem.Id. Most writers lock it, but GetActiveDownloads and both
	''' GetDownloadState overloads enumerate it without the lock.
	''' </summary>
	Private Shared ReadOnly items As New Dictionary(Of Integer, DownloadItem)()
	''' <summary>
	''' Runs DownloadFile for each item at below-normal thread priority, with the item's Id as the
	''' task key so AbortTask can cancel a single item.
	''' </summary>
	Private Shared ReadOnly downloader As New TaskQueue(AppSettings2.NetworkSettings.GetMaxSimultaneousDownloads(), Threading.ThreadPriority.BelowNormal, False)

#End Region ' Fields

#Region "Load/Save"
	Public Shared Sub RestoreDownloads()
		Try
			' This callback is set process-wide on ServicePointManager, so it governs every HTTPS
			' request made through that stack, not just downloads.
			System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)

			Dim f As FilePath2 = TempFiles.ResolveFile(AppEnvironment.DataFolder, "Downloads.dat")
			If FileServices.FileServices.FileService.FileExists(f) Then
				Using file As IO.FileStream = FileServices.FileServices.FileService.OpenRead(f, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
					Using reader As IO.StreamReader = New IO.StreamReader(file)
						Do Until reader.EndOfStream
							Dim added As Date
							If Not Date.TryParse(reader.ReadLine(), added) Then
								added = Now
							End If

							' After the date comes either "$name" (then "$password" and the
							' "#version" line, which is skipped) or the "#version" line itself,
							' which is discarded here. The remaining fields are read by position
							' in the order Save writes them.
							Dim input As String = reader.ReadLine()
							Dim authName As String = Nothing
							Dim authPassword As String = Nothing
							If input.StartsWith("$") Then
								authName = input.Substring(1)
								input = reader.ReadLine()
								authPassword = input.Substring(1)
								reader.ReadLine()
							End If
							Dim url As FilePath2 = New FilePath2(reader.ReadLine())
							Dim tempFile As FilePath2 = New FilePath2(reader.ReadLine())
							Dim targetPath As FilePath2 = New FilePath2(reader.ReadLine())
							' CType from String parses the numeric text written by Save's CInt of
							' the enum.
							Dim kind As DownloadKind = CType(reader.ReadLine(), DownloadKind)
							Dim target As Destination = CType(reader.ReadLine(), Destination)
							Dim totalBytes As Integer
							Integer.TryParse(reader.ReadLine(), totalBytes)
							Dim line As String = reader.ReadLine()
							Dim stateValue As [Enum] = Nothing
							Dim state As DownloadState
							' An unparseable state line falls back to Download, so the item is
							' treated as unfinished and queued again.
							If Not EnumHelper.TryParseEnum(GetType(DownloadState), line, stateValue) Then
								state = DownloadState.Download
							Else
								state = CType(stateValue, DownloadState)
							End If
							Dim item As DownloadItem = New DownloadItem(added, Nothing, url, tempFile, targetPath, kind, target, state, totalBytes, authName, authPassword)
							If state <> DownloadState.Completed Then
								' Completed items are dropped. Failed items are dropped too, but
								' only when their URL is rooted.
								If state <> DownloadState.Failed OrElse Not url.IsRooted() Then
									' Resume position is taken from the partial file's size on
									' disk, so a download interrupted mid-way continues from the
									' last written byte.
									Dim stamp As FileStamp = FileServices.FileServices.FileService.GetFileStamp(item._retryJob)
									If Not stamp.Exists Then
										item.SetBytesDone(0)
									Else
										item.SetBytesDone(CInt(stamp.Length))
									End If

									items.Add(item.Id, item)
								End If
							End If
						Loop
					End Using
				End Using

				' Orphans are collected first and removed after the loop, because removing from
				' the dictionary while enumerating its Values would throw.
				Dim orphans As List(Of DownloadItem) = New List(Of DownloadItem)()

				For Each item As DownloadItem In items.Values
					Try
						Dim target As Destination = item._target
						If target <> Destination.Library Then
							If target = Destination.Subscription Then
								item._track = Nothing

								For Each feed As PodcastFeed In SubscriptionManager.GetSubscriptionsSnapshot()
									For Each episode As PlaylistEntry In feed.Episodes
										' Episodes are matched on their path equalling the saved
										' download URL; a match gets the item's Id in its
										' FileTempId tag so GetDownloadForTrack can find it later.
										If episode.Path = item._job Then
											episode.SetTagValue(TagCode.FileTempId, item.Id.ToString())
											item._track = episode
											episode.HasDate = True
											episode.IsMissing = False
											item._fallbackJob = SubscriptionManager.GetEpisodeFilePath(feed, episode)
											Exit For
										End If
									Next
								Next

								If item._track Is Nothing Then
									orphans.Add(item)
								End If
							End If
						Else
							If item._track Is Nothing Then
								' For library items the track is looked up by the download URL. A
								' missing track makes the next line throw, and the catch below
								' marks the item Failed instead of dropping it.
								item._track = TrackLibrary.GetTrack(item._job)
							End If

							item._track.SetTagValue(TagCode.FileTempId, item.Id.ToString())
						End If

						' With no network, items stay paused and are not queued. Only items with a
						' linked track that are not completed are enqueued.
						If Not NetworkState.IsNetworkAvailable() Then
							item._isPaused = True
						ElseIf item._track IsNot Nothing AndAlso Not item.IsCompleted() Then
							item.SetStatus(DownloadState.Queued)
							Dim stamp As FileStamp = FileServices.FileServices.FileService.GetFileStamp(item._retryJob)
							If Not stamp.Exists Then
								item.SetBytesDone(0)
							Else
								item.SetBytesDone(CInt(stamp.Length))
							End If

							' Byte count is refreshed again here because SetStatus may have
							' changed it.
							downloader.EnqueueTask(New FilterHandler(AddressOf DownloadFile), item, item.Id, Nothing, Nothing, Nothing, False, Nothing, Nothing)
						End If
					Catch ex As Exception
						ErrorLog.WriteExceptionToLog(ex)
						item.Error = ex
						item.SetStatus(DownloadState.Failed)
					End Try
				Next

				For Each item As DownloadItem In orphans
					items.Remove(item.Id)
				Next
			End If
		Catch ex As Exception
			ErrorLog.WriteExceptionToLog(ex)
		End Try
	End Sub

	Public Shared Sub Shutdown()
		' Aborting first stops writers before the data file is rewritten.
		downloader.AbortAll()
		Save()
	End Sub

	''' <summary>
	''' Rewrites each final path under the old folder to the same relative path under the new one.
	''' For example, original\Show\ep.mp3 becomes new\Show\ep.mp3. Paths outside the old folder are
	''' left untouched.
	''' </summary>
	Public Shared Sub MoveDownloadFolder(ByVal original As FolderPath, ByVal [new] As FolderPath)
		' Running downloads are aborted and are not requeued here.
		downloader.AbortAll()
		SyncLock items
			For Each item As DownloadItem In items.Values
				If original.IsUnderPathString(item._fallbackJob) Then
					item._fallbackJob = TempFiles.ResolveFile([new], CStr(item._fallbackJob.GetRelativeTo(original)))
				End If
			Next
		End SyncLock

		Save()
	End Sub

	''' <summary>
	''' Writes one record per item that is neither completed nor deleted. FileMode.Create truncates,
	''' so the file always mirrors the current set. Line order must stay in step with
	''' RestoreDownloads.
	''' </summary>
	Private Shared Sub Save()
		SyncLock items
			Dim f As FilePath2 = TempFiles.ResolveFile(AppEnvironment.DataFolder, "Downloads.dat")
			Using file As IO.FileStream = FileServices.FileServices.FileService.OpenWrite(f, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 4096, False)
				Using writer As IO.StreamWriter = New IO.StreamWriter(file)
					For Each item As DownloadItem In items.Values
						If Not item.IsCompleted() AndAlso Not item.IsDeleted() Then
							writer.WriteLine(item.CreatedAt.ToString())
							' Credentials are written only when present, each prefixed with "$",
							' which is how RestoreDownloads tells them from the "#version" line.
							If item._address IsNot Nothing Then
								writer.WriteLine("$" & item._address)
								writer.WriteLine("$" & item._name)
							End If

							writer.WriteLine("#" & AppState.SettingsVersion.ToString())
							writer.WriteLine(item._job.ToString())
							writer.WriteLine(item._retryJob.ToString())
							writer.WriteLine(item._fallbackJob.ToString())
							writer.WriteLine(CInt(item._source))
							writer.WriteLine(CInt(item._target))
							writer.WriteLine(item._totalBytes.ToString())
							writer.WriteLine(item.GetStatus().ToString())
						End If
					Next
				End Using
			End Using
		End SyncLock
	End Sub

#End Region ' Load/Save

#Region "Get"
	''' <summary>
	''' Returns a new list holding every item that is neither Completed nor Deleted.
	''' </summary>
	Public Shared Function GetActiveDownloads() As List(Of DownloadItem)
		Dim all As New List(Of DownloadItem)()

		For Each item As DownloadItem In items.Values
			If item.GetStatus() <> DownloadState.Completed AndAlso item.GetStatus() <> DownloadState.Deleted Then
				all.Add(item)
			End If
		Next

		Return all
	End Function

	''' <summary>
	''' With incomplete False, any item that is not completed or deleted counts. With True, only
	''' items in the Download state or flagged paused count; this is the test used to decide whether
	''' IsProcessing can be cleared.
	''' </summary>
	Public Shared Function HasPendingDownloads(ByVal incomplete As Boolean) As Boolean
		SyncLock items
			For Each item As DownloadItem In items.Values
				If item.GetStatus() <> DownloadState.Completed AndAlso item.GetStatus() <> DownloadState.Deleted AndAlso (Not incomplete OrElse item.GetStatus() = DownloadState.Download OrElse item._isPaused) Then
					Return True
				End If
			Next
		End SyncLock

		Return False
	End Function

	''' <summary>
	''' Links a track to its download through the numeric Id stored in the FileTempId tag. A
	''' missing, non-numeric or stale Id yields Nothing.
	''' </summary>
	Public Shared Function GetDownloadForTrack(ByVal track As MediaFile) As DownloadItem
		Dim download As DownloadItem
		Dim id As Integer
		If Not Integer.TryParse(track.GetTagValue(TagCode.FileTempId), id) Then
			download = Nothing
		Else
			download = GetItem(id)
		End If

		Return download
	End Function

	Public Shared Function GetDownloadState(ByVal id As Integer) As DownloadState
		Dim item As DownloadItem = Nothing
		If items.TryGetValue(id, item) Then
			Return item.GetStatus()
		End If

		Return DownloadState.Unknown
	End Function

	''' <summary>
	''' Linear scan by source URL; the first match wins, and Unknown is returned when there is none.
	''' </summary>
	Public Shared Function GetDownloadState(ByVal url As FilePath2) As DownloadState
		For Each item As DownloadItem In items.Values
			If item._job = url Then
				Return item.GetStatus()
			End If
		Next

		Return DownloadState.Unknown
	End Function

	''' <summary>
	''' True as soon as any track's linked download reports IsActive. Tracks without a download are
	''' skipped.
	''' </summary>
	Public Shared Function ContainsActiveDownload(ByVal tracks As IList(Of MediaFile)) As Boolean
		For Each track As MediaFile In tracks
			Dim item As DownloadItem = GetDownloadForTrack(track)
			If item IsNot Nothing AndAlso item.IsActive() Then
				Return True
			End If
		Next

		Return False
	End Function

	''' <summary>
	''' True as soon as any track's linked download reports IsCompleted.
	''' </summary>
	Public Shared Function ContainsCancelledDownload(ByVal tracks As IList(Of MediaFile)) As Boolean
		For Each track As MediaFile In tracks
			Dim item As DownloadItem = GetDownloadForTrack(track)
			If item IsNot Nothing AndAlso item.IsCompleted() Then
				Return True
			End If
		Next

		Return False
	End Function

	Private Shared Function GetItem(ByVal id As Integer) As DownloadItem
		Dim item As DownloadItem = Nothing
		If Not items.TryGetValue(id, item) Then
			Return Nothing
		End If

		Return item
	End Function

#End Region ' Get

#Region "Download"
	''' <summary>
	''' Unfinished items have their queue task aborted and partial file deleted. The item is then
	''' removed, marked Deleted, persisted and announced. An unknown id does nothing.
	''' </summary>
	Public Shared Sub CancelDownload(ByVal id As Integer)
		Dim item As DownloadItem = GetItem(id)
		If item IsNot Nothing Then
			If Not item.IsCompleted() Then
				downloader.AbortTask(item.Id)
				If FileServices.FileServices.FileService.FileExists(item._retryJob) Then
					FileServices.FileServices.FileService.DeleteFile(item._retryJob, True)
				End If
			End If

			SyncLock items
				items.Remove(id)
			End SyncLock
			item.SetStatus(DownloadState.Deleted)
			Dim episode As PlaylistEntry
			' A cancelled podcast episode is put back to its not-downloaded look (no date,
			' missing) and saved, so the feed shows it as available again.
			If item._source = DownloadKind.Podcast Then
				episode = TryCast(item._track, PlaylistEntry)
				If episode IsNot Nothing Then
					episode.HasDate = False
					episode.IsMissing = True
					SubscriptionManager.ReplaceEpisodeInList(item._track.Path, episode)
					TrackLibrary.SaveMetadata(episode)
				End If
			End If

			Save()
			RaiseEvent DownloadStateChanged(item)

			' If any other item is still active and not paused, returns early and leaves
			' IsProcessing as it is. Only when none remain is the flag cleared and listeners told.
			SyncLock items
				For Each remainder As DownloadItem In items.Values
					If Not remainder._isPaused AndAlso remainder.IsActive() Then
						Return
					End If
				Next
			End SyncLock

			IsProcessing = False
			RaiseEvent ProcessingChanged()
		End If
	End Sub

	''' <summary>
	''' Deletes the partial file and requeues from byte zero, so a retry never resumes.
	''' </summary>
	Public Shared Sub RetryDownload(ByVal item As DownloadItem)
		Try
			FileServices.FileServices.FileService.DeleteFile(item._retryJob, True)
			item.SetBytesDone(0)
			item.SetStatus(DownloadState.Queued)
			downloader.EnqueueTask(New FilterHandler(AddressOf DownloadFile), item, item.Id, Nothing, Nothing, Nothing, False, Nothing, Nothing)
			If Not IsProcessing Then
				IsProcessing = True
				RaiseEvent ProcessingChanged()
			End If
		Catch ex As Threading.ThreadAbortException
		Catch ex As Exception
			ErrorLog.WriteExceptionToLog(ex)
			item.Error = ex
			item.SetStatus(DownloadState.Failed)
			RaiseEvent DownloadStateChanged(item)
		End Try
	End Sub

	''' <summary>
	''' Deduplicates by URL. An unfinished, non-failed item with the same URL is reused: its kind,
	''' final path and destination are updated and it is returned without requeueing. A completed or
	''' failed match is removed, and a fresh item is created and queued.
	''' </summary>
	Public Shared Function QueueDownload(ByVal track As MediaFile, ByVal url As FilePath2, ByVal targetPath As FilePath2, ByVal kind As DownloadKind, ByVal target As Destination, ByVal username As String, ByVal password As String) As DownloadItem
		Dim item As DownloadItem = Nothing
		SyncLock items
			For Each existing As DownloadItem In items.Values
				If existing._job = url Then
					If Not existing.IsCompleted() AndAlso existing.GetStatus() <> DownloadState.Failed Then
						item = existing
						item._source = kind
						item._fallbackJob = targetPath
						item._target = target
						Exit For
					End If

					items.Remove(existing.Id)
					Exit For
				End If
			Next
		End SyncLock

		If item Is Nothing Then
			Dim folder As FolderPath = FolderPath.Combine(AppEnvironment.DataFolder, "Downloads")
			Dim localName As String = targetPath.GetNameWithoutExtension()
			Dim localExt As String = targetPath.GetExtension()
			' Caps the temp path near the classic path limit by shortening only the base name.
			' Example: folder 200 chars, name 70, extension 4 gives 274 > 258, so the name is cut
			' to 258-200-4 = 54 chars.
			If folder.Path.Length + localName.Length + localExt.Length > 258 Then
				localName = localName.Substring(0, 258 - folder.Path.Length - localExt.Length)
			End If

			Dim tempFile As FilePath2 = TempFiles.ResolveFile(folder, localName & localExt)
			' If an old temp file of that name cannot be deleted, a tick suffix makes the new name
			' distinct instead.
			If FileServices.FileServices.FileService.FileExists(tempFile) AndAlso Not FileServices.FileServices.FileService.DeleteFile(tempFile, True) Then
				tempFile.SetFileName(tempFile.GetFileName() & "_" & Date.UtcNow.Ticks.ToString())
			End If

			' The expected size starts from the track's known file size; DownloadFile replaces it
			' once the server reports a length.
			item = New DownloadItem(Now, track, url, tempFile, targetPath, kind, target, DownloadState.Queued, username, password) With {._totalBytes = track.GetFileSizeValue()}
			track.SetTagValue(TagCode.FileTempId, item.Id.ToString())
			SyncLock items
				items.Add(item.Id, item)
			End SyncLock
			' The item is added, announced and persisted before it is enqueued, so a restart while
			' it waits in the queue still restores it.
			RaiseEvent DownloadAdded(item)
			Save()
			downloader.EnqueueTask(New FilterHandler(AddressOf DownloadFile), item, item.Id, Nothing, Nothing, Nothing, False, Nothing, Nothing)
		End If

		Return item
	End Function

	''' <summary>
	''' Queue worker for one item. Returns True unless an exception escapes the inner handling, in
	''' which case it is logged and False is returned.
	''' </summary>
	Private Shared Function DownloadFile(ByVal state As Object) As Boolean
		Try
			Dim item As DownloadItem = CType(state, DownloadItem)
			Dim url As FilePath2 = item._job
			' If the server length is known and the partial file already holds that many bytes,
			' the download is finished without another request.
			Dim length As Long = HttpRequester.GetContentLength(url, CType(2500, Duration))
			If length > 0 AndAlso item.GetBytesDone() >= length Then
				RetrieveDownload(item)
			ElseIf Not item._isPaused Then
				item.Restart()

				RaiseEvent DownloadStateChanged(item)
				If Not IsProcessing Then
					IsProcessing = True
					RaiseEvent ProcessingChanged()
				End If

				' Redirects are first followed by hand, one response at a time. If anything then
				' fails, the catch below sets followRedirects and restarts from the original URL
				' with automatic redirects.
				Dim redirected As Boolean = False
				Dim followRedirects As Boolean = False
				Dim attempt As Integer = 1
				Dim count As Integer
				Do
					Dim request As System.Net.HttpWebRequest = Nothing
					Try
						request = CType(System.Net.WebRequest.Create(New FixedUri(CStr(url))), System.Net.HttpWebRequest)
						If NetworkState.UseProxy Then
							request.Proxy = NetworkState.Proxy
						End If

						If item._address Is Nothing Then
							request.AllowAutoRedirect = followRedirects
						Else
							' Requests with credentials never auto-redirect.
							request.AllowAutoRedirect = False
							request.Credentials = New System.Net.NetworkCredential(item._address, item._name)
						End If

						' Resumes from the bytes already on disk by sending a Range header.
						If item.GetBytesDone() > 0 Then
							request.AddRange(CInt(item.GetBytesDone()))
						End If

						request.Method = "GET"
						request.Accept = "*/*"
						request.UserAgent = "MusicBee"
						request.Timeout = 60000
						Try
							Using response As System.Net.HttpWebResponse = CType(request.GetResponse(), System.Net.HttpWebResponse)
								If Not request.AllowAutoRedirect Then
									' Handles 301, 302, 303 and 307 by hand: the Location becomes
									' the next URL and the loop issues a new request.
									If response.StatusCode = System.Net.HttpStatusCode.MovedPermanently OrElse response.StatusCode = System.Net.HttpStatusCode.Found OrElse response.StatusCode = System.Net.HttpStatusCode.SeeOther OrElse response.StatusCode = System.Net.HttpStatusCode.TemporaryRedirect Then
										redirected = True
										url = New FilePath2(response.Headers("Location"))
										Continue Do
									End If
								End If

								' Anything other than 206 means the server ignored the range, so
								' the count is reset and the file is recreated rather than
								' appended to.
								If response.StatusCode <> System.Net.HttpStatusCode.PartialContent Then
									item.SetBytesDone(0)
								End If

								' With no usable Content-Length the track's stored size is kept.
								' Otherwise total = bytes already held + remaining length, for
								' example 1000 + 4000 = 5000, which is also written back to the
								' track.
								If response.ContentLength <= 0 Then
									item._totalBytes = item._track.GetFileSizeValue()
								Else
									item._totalBytes = item.GetBytesDone() + CInt(response.ContentLength)
									item._track.SetFileSizeValue(item._totalBytes)
								End If

								Dim mode As IO.FileMode
								If item.GetBytesDone() = 0 Then
									mode = IO.FileMode.Create
								Else
									mode = IO.FileMode.Append
								End If

								Using stream As IO.Stream = response.GetResponseStream()
									Using file As IO.Stream = DeviceRegistry.OpenWithMode(item._retryJob, mode, 65536)
										Dim data As Byte() = New Byte(65535) {}
										' Setting _isPaused ends the copy after the current chunk;
										' the partial file is kept and RetrieveDownload is
										' skipped.
										While Not item._isPaused
											Try
												count = stream.Read(data, 0, 65536)
												attempt = 1
											Catch
												If attempt = 3 Then
													Throw
												End If

												Threading.Thread.Sleep(5000)
												attempt += 1
												Continue Do
											End Try

											If count = 0 Then
												Exit While
											End If

											file.Write(data, 0, count)
											item.SetBytesDone(item.GetBytesDone() + count)
										End While
									End Using
								End Using
							End Using
							If Not item._isPaused Then
								RetrieveDownload(item)
							End If
						Catch ex As Threading.ThreadAbortException
							' Cancels the in-flight HTTP request when the queue thread is aborted.
							request.Abort()
						End Try

						Exit Do
					Catch ex As Threading.ThreadAbortException
						Exit Do
					Catch ex As Exception
						If redirected Then
							followRedirects = True
							redirected = False
							url = item._job
							Continue Do
						End If

						' Web errors are not written to the log, but every error is stored on the
						' item and marks it Failed.
						If Not TypeOf ex Is Net.WebException Then
							ErrorLog.LogWithTimestamp("download failed: url=" & url & ",ex=" & ex.Message)
						End If

						item.Error = ex
						item.SetStatus(DownloadState.Failed)
						' IsProcessing is cleared only if nothing else is still downloading or
						' paused.
						If Not HasPendingDownloads(True) Then
							IsProcessing = False
							RaiseEvent ProcessingChanged()
						End If

						RaiseEvent DownloadStateChanged(item)
						Exit Do
					End Try
				Loop
			End If

			Return True
		Catch ex As Exception
			ErrorLog.WriteExceptionToLog(ex)
			Return False
		End Try
	End Function

	''' <summary>
	''' Files a finished temp file according to the item's kind, then persists and signals. This
	''' runs on failure too, so Save, the IsProcessing check and DownloadStateChanged always happen.
	''' </summary>
	Private Shared Sub RetrieveDownload(ByVal item As DownloadItem)
		If Not FileServices.FileServices.FileService.FileExists(item._retryJob) Then
			item.SetStatus(DownloadState.Failed)
		Else
			' Works on a playback clone pointing at the temp file, so renames and moves act on the
			' downloaded file.
			item._output = item._track.CloneForPlayback(item._retryJob, False)
			item._output.SetTagValue(TagCode.StatusAlert, "")
			If item._output.HasTagValue(TagCode.FileDownloadUrl) Then
				item._output.Artwork.Reset()
				ScanService.RefreshTrack(item._output)
			End If

			item._output.LoadState = LoadState.Opened
			' If the final path names an existing folder, a yyyyMMdd_HHmmss stamp is added to the
			' file name so the file does not collide with it.
			If DeviceRegistry.IsDirectory(item._fallbackJob) Then
				item._fallbackJob.SetFileName(item._fallbackJob.GetNameWithoutExtension() & "_" & Now.ToString("yyyyMMdd_HHmmss", Globalization.CultureInfo.InvariantCulture) & item._fallbackJob.GetExtension())
			End If

			Select Case item._source
				Case DownloadKind.Inbox
					If Not AppState.KeepOriginalFileNames Then
						TrackLibrary.RenameTrack(item._output, item._fallbackJob, MediaKind.None)
					End If

					TrackLibrary.MoveTrack(item._output, MediaKind.Inbox, Nothing)
				Case DownloadKind.Podcast
					Dim entry As PlaylistEntry = CType(item._output, PlaylistEntry)
					' Tags are re-read from the file only when its audio format is recognised. A
					' non-empty feed title is put back afterwards so the file's own tags cannot
					' replace it.
					If TagReader.GetAudioFormat(entry) <> AudioFormat.Unknown Then
						Dim title As String = entry.GetTagValue(TagCode.Title)
						entry.FillTags(False)
						If title.Length > 0 Then
							entry.SetTagValue(TagCode.Title, title)
						End If
					End If

					' The feed is looked up using the entry's track number as its id.
					Dim feed As PodcastFeed = SubscriptionManager.FindById(entry.TrackNumber)
					If feed IsNot Nothing Then
						If Not entry.HasTagValue(TagCode.Artist) OrElse feed.OverrideArtist Then
							entry.SetTagValue(TagCode.Artist, feed.Author)
						End If

						entry.SetTagValue(TagCode.Album, feed.Title)
					End If

					entry.SetTagValue(TagCode.RememberPlaybackPosition, "0")
					If AppState.ServiceHub.LibraryService.OrganiseEpisodes() Then
						item._fallbackJob = SubscriptionManager.GetEpisodeFilePath(feed, entry)
					End If

					entry.IsPending = False
					entry.DateSource = item._fallbackJob
					entry.IsMissing = False
					' GetUniquePath runs after any episode-organising path change, so the final
					' name cannot overwrite an existing file.
					item._fallbackJob = DragDropUtil.GetUniquePath(item._fallbackJob)
					TrackLibrary.RenameTrack(item._output, item._fallbackJob, MediaKind.None)
					If TagReader.CanWriteTags(item._fallbackJob) Then
						TrackLibrary.WriteTagsNow(New TagChangeRecord(entry, Nothing))
					End If

					SubscriptionManager.ReplaceEpisodeInList(item._track.Path, entry)
					TrackLibrary.SaveMetadata(entry)
				Case DownloadKind.Library
					TrackLibrary.RenameTrack(item._output, item._fallbackJob, MediaKind.None)
					TrackLibrary.MoveTrack(item._output, MediaKind.Library, Nothing)
				Case Else
					TrackLibrary.RenameTrack(item._output, item._fallbackJob, MediaKind.None)
			End Select

			' Common tail for all kinds: pending tag edits are applied and metadata saved before
			' the item is marked Completed.
			item._output.ApplyTagChanges()
			TrackLibrary.SaveMetadata(item._output)
			item.SetStatus(DownloadState.Completed)
		End If

		Save()
		If Not HasPendingDownloads(True) Then
			IsProcessing = False
			RaiseEvent ProcessingChanged()
		End If

		RaiseEvent DownloadStateChanged(item)
	End Sub

	''' <summary>
	''' Fetches a URL in memory with a 30000 timeout. Any exception yields Nothing instead of
	''' propagating.
	''' </summary>
	Public Shared Function FetchData(ByVal url As FilePath2) As ByteBuffer
		Dim api As HttpRequester = New HttpRequester(30000)
		Try
			Return api.GetResponse(url)
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Copies only when the remote length is below expectedLength; an unknown length of -1 always
	''' qualifies. When the length is known the output is pre-sized. The copy stops at the first
	''' read of zero or less.
	''' </summary>
	Public Shared Sub CopyStreamToFile(ByVal url As FilePath2, ByVal temp As FilePath2, ByVal expectedLength As Integer)
		Using stream As RemoteFileStream = New RemoteFileStream(url)
			If stream.Length < expectedLength Then
				Using output As IO.FileStream = New IO.FileStream(CStr(temp), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536)
					If stream.Length <> -1 Then
						output.SetLength(stream.Length)
					End If

					Dim buffer As Byte() = New Byte(65535) {}
					Do
						Dim count As Integer = stream.Read(buffer, 0, 65536)
						If count <= 0 Then
							Return
						End If

						output.Write(buffer, 0, count)
					Loop
				End Using
			End If
		End Using
	End Sub

	''' <summary>
	''' Same as the plain overload, but reports progress to handler with tag as its state.
	''' </summary>
	Public Shared Function FetchData(ByVal url As FilePath2, ByVal handler As ValueChangedHandler, ByVal tag As Object) As ByteBuffer
		Dim api As HttpRequester = New HttpRequester(30000) With {._progressHandler = handler, ._progressState = tag}
		Try
			Return api.GetResponse(url)
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

#End Region ' Download

#Region "Certificate Check"
	''' <summary>
	''' Accepts a certificate only when there are no SSL policy errors at all.
	''' </summary>
	Private Shared Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
		Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
	End Function

#End Region ' Certificate Check

#Region "Uri"
	''' <summary>
	''' A Uri that, when the text contains an encoded colon (%3A, any case), swaps in a parser that
	''' serves path and query straight from the original string. If the swap fails, the default
	''' parser stays in place.
	''' </summary>
	Private NotInheritable Class FixedUri
		Inherits Uri

		Public Sub New(ByVal uriString As String)
			MyBase.New(uriString)
			If uriString.IndexOf("%3A", StringComparison.OrdinalIgnoreCase) <> -1 Then
				Try
					Dim parser As QueryPreservingUriParser = New QueryPreservingUriParser()
					parser.ApplyToUri(Me)
				Catch ex As Exception
				End Try
			End If
		End Sub

		Friend NotInheritable Class QueryPreservingUriParser
			Inherits UriParser

			''' <summary>
			''' Private framework fields looked up by name. If a name is absent, GetField returns
			''' Nothing and ApplyToUri throws, which the FixedUri constructor catches.
			''' </summary>
			Private Shared ReadOnly SyntaxField As Reflection.FieldInfo = GetType(Uri).GetField("m_Syntax", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.GetField)
			Private Shared ReadOnly SchemeField As Reflection.FieldInfo = GetType(UriParser).GetField("m_Scheme", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.GetField)
			Private Shared ReadOnly PortField As Reflection.FieldInfo = GetType(UriParser).GetField("m_Port", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.GetField)
			Private Shared ReadOnly UriPattern As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("^(?<scheme>[^:]+):(?://((?<user>[^@/]+)@)?(?<host>[^@:/?#]+)(:(?<port>\d+))?)?(?<path>([^?#]*)?)?(\?(?<query>[^#]*))?(#(?<fragment>.*))?$", Text.RegularExpressions.RegexOptions.ExplicitCapture Or Text.RegularExpressions.RegexOptions.Compiled Or Text.RegularExpressions.RegexOptions.Singleline)

			Protected Overrides Function GetComponents(ByVal target As Uri, ByVal components As UriComponents, ByVal format As UriFormat) As String
				Dim result As String
				' Only PathAndQuery is overridden, so the request line uses the raw text, for
				' example /a%3Ab?x=1. The "?" is added only when a query was matched; every other
				' component comes from the base parser.
				If components = UriComponents.PathAndQuery Then
					Dim match As Text.RegularExpressions.Match = UriPattern.Match(target.OriginalString)
					Dim path As String = match.Groups("path")?.Value
					Dim query As String = match.Groups("query")?.Value
					If Not match.Groups("query").Success Then
						result = path
					Else
						result = path & "?" & query
					End If
				Else
					result = MyBase.GetComponents(target, components, format)
				End If

				Return result
			End Function

			''' <summary>
			''' Copies the target's scheme and port into this parser, then installs it as the
			''' target's syntax, so the Uri's later component lookups go through GetComponents
			''' above.
			''' </summary>
			Public Sub ApplyToUri(ByVal target As Uri)
				SchemeField.SetValue(Me, target.Scheme)
				PortField.SetValue(Me, target.Port)
				SyntaxField.SetValue(target, Me)
			End Sub
		End Class
	End Class

#End Region ' Uri

End Class ' DownloadManager
