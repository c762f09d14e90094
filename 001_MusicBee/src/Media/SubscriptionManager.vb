' Keeps all podcast subscriptions and their episodes in one shared list, which the shared
' constructor loads from a line-based text file in the subscriptions root folder and which is
' written back after changes. Activate runs next: it backs up a file that loaded cleanly, drops
' downloaded episodes whose files are gone, requeues interrupted downloads and starts the refresh
' timer. Refreshes run on a single background worker thread, which queues downloads by each
' subscription's policy and prunes old downloads. The list and each file write are guarded by
' resourceLock, and path changes copy files first and delete originals only after saving.
Imports System.IO
Imports System.Threading

Namespace Media
	''' <summary>
	''' Every member is Shared, so there is exactly one subscription store per process, and touching
	''' any member first runs the shared constructor, which loads the file.
	''' </summary>
	Friend Class SubscriptionManager
		''' <summary>
		''' These shared events are raised from worker threads, the download manager callback or the
		''' player callback, so handlers run on whichever thread raised them and must marshal to the
		''' UI themselves.
		''' </summary>
		Public Shared Event EpisodesUnplayedCountChanged()
		Public Shared Event EpisodeDownloaded()
		''' <summary>
		''' Raised once per subscription during a refresh-all, with the zero-based position and the
		''' total, so a listener can show progress such as 3 of 12.
		''' </summary>
		Public Shared Event SubscriptionsUpdateStarting(ByVal index As Integer, ByVal count As Integer)
		Public Shared Event SubscriptionsUpdateCompleted()
		Public Shared Event SubscriptionsUpdated()
		Public Shared Event EpisodesUpdated(ByVal subscription As Subscription)
		''' <summary>
		''' True only while ExecuteRefreshAllSubscriptions is iterating; single-subscription
		''' refreshes leave it untouched.
		''' </summary>
		Public Shared UpdateInProgress As Boolean = False
		''' <summary>
		''' Virtual subscription that is never stored in the subscriptions list; it is found through
		''' UnplayedSubscriptionsId or the location "All", and its episodes are collected on demand
		''' by GetSubscriptionEpisodes.
		''' </summary>
		Public Shared ReadOnly AllUnlistened As New Subscription()
		''' <summary>
		''' Virtual subscription for recently dated episodes, found through RecentSubscriptionsId or
		''' the location "Recent", and not saved to the file.
		''' </summary>
		Public Shared ReadOnly RecentEpisodes As New Subscription()
		''' <summary>
		''' Signalled at the end of LoadSubscriptions whether or not loading succeeded, so threads
		''' waiting on it are never left blocked by a failed load.
		''' </summary>
		Public Shared ReadOnly Loaded As New ManualResetEvent(False)
		''' <summary>
		''' Negative ids are reserved for the two virtual subscriptions; GetSubscription(Integer)
		''' checks them before searching real subscriptions.
		''' </summary>
		Public Const UnplayedSubscriptionsId As Integer = -2
		Public Const RecentSubscriptionsId As Integer = -1
#Region "Data Members"

		''' <summary>
		''' Absolute path of the data file; recomputed from the root folder by LoadSubscriptions and
		''' SetSubscriptionsTemplate.
		''' </summary>
		Private Shared subscriptionsFileUrl As Url
		Private Shared subscriptions As List(Of Subscription)
		''' <summary>
		''' Set only when the data file is missing and its drive cannot be reached at load time;
		''' while set, SaveSubscriptionsFile writes nothing, so an empty list is never written over
		''' a file on a drive that is merely offline.
		''' </summary>
		Private Shared disableSubscriptionFileUpdates As Boolean = False
		''' <summary>
		''' Episodes that were still downloading when the file was last saved, keyed
		''' case-insensitively by their origin Url; filled by LoadSubscriptions and requeued by
		''' Activate.
		''' </summary>
		Private Shared queuedForDownload As Dictionary(Of String, PodcastEpisode)
		''' <summary>
		''' The one refresh thread; every refresh entry point aborts a live one before starting a
		''' new one, so at most one refresh runs at a time.
		''' </summary>
		Private Shared workerThread As Thread = Nothing
		Private Shared timer As System.Threading.Timer = Nothing
		''' <summary>
		''' LoadSubscriptions records these and Activate consumes them, so the backup is written
		''' only after startup has gone beyond loading.
		''' </summary>
		Private Shared startupBackupUrl As Url
		Private Shared startupCreateBackup As Boolean = False
		Private Shared ReadOnly resourceLock As New Object()

#End Region

#Region "Initialise"

		''' <summary>
		''' Sets up the two virtual subscriptions before loading, so GetSubscription can return them
		''' as soon as the list exists, then hooks playback progress to mark episodes as played.
		''' </summary>
		Shared Sub New()
			AllUnlistened.Url = CType("All", Url)
			AllUnlistened.SubscriptionId = UnplayedSubscriptionsId
			AllUnlistened.Name = Localisation.GetTranslation("Main.msg.AllNewSub", "Unplayed Episodes")
			AllUnlistened.Description = Localisation.GetTranslation("Main.msg.AllNewSub2", "Episodes that are downloaded but not listened to.")
			RecentEpisodes.Url = CType("Recent", Url)
			RecentEpisodes.SubscriptionId = RecentSubscriptionsId
			RecentEpisodes.Name = Localisation.GetTranslation("Main.msg.RecUpda", "Recent Updates")
			RecentEpisodes.Description = Localisation.GetTranslation("Main.msg.RecUpd2", "Episodes that have been recently added to a subscription.")
			LoadSubscriptions()
			AddHandler Player.PositionChanged, AddressOf Player_PositionChanged
		End Sub

		Public Shared ReadOnly Property SubscriptionsFileLocked() As Boolean
			Get
				Return disableSubscriptionFileUpdates
			End Get
		End Property


		''' <summary>
		''' Rebuilds the list from the data file in the subscriptions root folder and replaces the
		''' previous list and download queue entirely. A missing file leaves an empty list; an
		''' unreadable one is renamed and the backup is tried once more.
		''' </summary>
		Public Shared Sub LoadSubscriptions()
			SyncLock resourceLock
				Try
					' note: subscriptionsFileUrl must remain as A-bsolute path because it often gets written when the library is not setup
					subscriptionsFileUrl = FileLocation.BuildUrl(Library.Settings.Subscriptions.RootFolderPath, "Subscriptions.dat")
					subscriptions = New List(Of Subscription)()
					queuedForDownload = New Dictionary(Of String, PodcastEpisode)(StringComparer.OrdinalIgnoreCase)
					Dim bakUrl As Url = FileLocation.BuildUrl(Library.Settings.Subscriptions.RootFolderPath, "Subscriptions.bak")
					Dim subscriptionsAmount As Integer = 0

					Dim subscriptionsFile As FileInfo = Win32.NativeIO.File.GetFileInformation(subscriptionsFileUrl)
					Dim createBackup As Boolean = False
					' No file and an unreachable drive means the folder is probably offline, so
					' saving is switched off instead of writing an empty file there.
					If Not subscriptionsFile.Exists Then
						If Win32.NativeIO.Drive.IsAccessible(subscriptionsFileUrl) = False Then
							disableSubscriptionFileUpdates = True
						End If
					Else
						' An empty data file while the backup still has content means data may be
						' lost; the backup is copied to a dated snapshot first, at most once per
						' day because the name carries the day, so the next Activate cannot
						' overwrite the only good copy.
						If subscriptionsFile.Length = 0 Then
							Dim fileBackup As FileInfo = Win32.NativeIO.File.GetFileInformation(bakUrl)
							If fileBackup.Exists AndAlso fileBackup.Length > 0 Then
								Dim snapshotSubscription As New Url(subscriptionsFileUrl & ".snapshot." & DateTime.Now.ToString("yyyyMMMdd") & ".dat")
								If Not Win32.NativeIO.File.Exists(snapshotSubscription) Then
									Try
										Win32.NativeIO.File.Copy(bakUrl, snapshotSubscription, False, False)
									Catch
									End Try
								End If
							End If
						End If

						' At most two attempts: the first reads the data file; if it throws, the
						' file is set aside and the backup copied over it for the second attempt.
						' Both lists are cleared first so a failed attempt leaves no partial
						' entries behind for the retry.
						For tryCounter As Integer = 1 To 2
							queuedForDownload.Clear()
							subscriptions.Clear()
							Try
								Using stream As FileStream = Win32.NativeIO.File.OpenReadStream(subscriptionsFileUrl, FileShare.Read, FileOptions.SequentialScan, False)
									Using reader As StreamReader = New StreamReader(stream)
										' The header holds three lines: refresh interval, save
										' time in ticks and a count of legacy three-line blocks.
										' The save path always writes 0 for that count, so nothing
										' is skipped for files it produced; an empty file leaves
										' the count at 0.
										If Not reader.EndOfStream Then
											reader.ReadLine()
											reader.ReadLine()
											subscriptionsAmount = CInt(reader.ReadLine())
										End If

										For i As Integer = 1 To subscriptionsAmount
											reader.ReadLine()
											reader.ReadLine()
											reader.ReadLine()
										Next i
										' Each subscription is a fixed block of 13 lines followed
										' by its episode count and 10 lines per episode, in
										' exactly the order SaveSubscriptionsFile writes them;
										' adding a field means changing both methods together.
										While Not reader.EndOfStream
											Dim subscription As New Subscription()
											subscription.Url = New Url(reader.ReadLine())
											subscription.IsActive = True
											subscription.Name = Uri.UnescapeDataString(reader.ReadLine())
											subscription.Description = Uri.UnescapeDataString(reader.ReadLine())
											subscription.Genre = Uri.UnescapeDataString(reader.ReadLine())
											' Stored file paths pass through GetFileUrl so they
											' follow the library if it has been moved since the
											' file was written.
											subscription.ArtworkUrl = GetFileUrl(New Url(reader.ReadLine()))
											subscription.SaveToFolder = GetFileUrl(New FolderLocation(reader.ReadLine()))
											Try
												' HomePage and FolderGrouping share one escaped line
												' joined by a pipe; only a split into exactly two
												' parts is accepted, otherwise both keep their
												' defaults.
												Dim folderProperties As String() = Uri.UnescapeDataString(reader.ReadLine()).Split("|"c)
												If folderProperties.Length = 2 Then
													subscription.HomePage = folderProperties(0)
													subscription.FolderGrouping = folderProperties(1)
												End If
											Catch
											End Try
											Dim ticks As Long
											' An unparsable value gives DateTime.MinValue, so the
											' subscription looks as if it was never checked.
											If Not Long.TryParse(reader.ReadLine(), ticks) Then
												subscription.LastChecked = DateTime.MinValue
											Else
												subscription.LastChecked = New DateTime(ticks)
											End If
											' Booleans are stored with their ToString text, so
											' comparing against Boolean.TrueString ignoring case
											' reads back what WriteLine wrote.
											subscription.IsCustomisedPolicy = String.Compare(reader.ReadLine(), Boolean.TrueString, StringComparison.OrdinalIgnoreCase) = 0
											subscription.NewDownloadPolicy = CInt(reader.ReadLine())
											Dim keepPolicy As Integer
											If Not Integer.TryParse(reader.ReadLine(), keepPolicy) Then
												subscription.Keep = SubscriptionKeepOption.AllEpisodes
											Else
												subscription.Keep = CType(keepPolicy, SubscriptionKeepOption)
											End If
											' Subscriptions without their own policy always take
											' the current global download and keep policies,
											' whatever was stored in the file.
											If Not subscription.IsCustomisedPolicy Then
												subscription.NewDownloadPolicy = Library.Settings.Subscriptions.DownloadPolicy
												subscription.Keep = Library.Settings.Subscriptions.KeepPolicy
											End If
											' The author line starts with a pipe and a Y or N
											' override flag, then the escaped author. Credentials
											' are appended as author, user name and password each
											' ending in the separator, e.g. "A|~^u|~^p|~^" splits
											' into "A", "u", "p" and a trailing empty part.
											Dim line As String = reader.ReadLine()
											If line.StartsWith("|") Then
												Try
													subscription.OverrideEpisodeAuthor = line(1) = "Y"c
													subscription.Author = Uri.UnescapeDataString(line.Substring(2))

													If subscription.Author.EndsWith("|~^") Then
														Dim properties() As String = subscription.Author.Split(New String() {"|~^"}, StringSplitOptions.None)

														subscription.Author = properties(0)
														subscription.Username = properties(1)
														subscription.Password = properties(2)
													End If
												Catch
												End Try
											End If
											Dim episodeAmount As Integer
											' A missing or unparsable count gives 0, so the
											' subscription loads with no episodes rather than
											' failing.
											Integer.TryParse(reader.ReadLine(), episodeAmount)

											For episodeIndex As Integer = 1 To episodeAmount
												Dim episode As New PodcastEpisode()
												episode.SubscriptionId = subscription.SubscriptionId
												Dim guid As String = reader.ReadLine()
												episode.Guid = If(String.IsNullOrEmpty(guid), "", Uri.UnescapeDataString(guid))
												episode.Url = GetFileUrl(New Url(reader.ReadLine()))
												episode.OriginPage = subscription.Url
												episode.OriginUrl = New Url(reader.ReadLine())
												episode.BrandNewEpisode = False
												episode.HasBeenPlayed = String.Compare(reader.ReadLine(), Boolean.TrueString, StringComparison.OrdinalIgnoreCase) = 0
												episode.DoNotDelete = String.Compare(reader.ReadLine(), Boolean.TrueString, StringComparison.OrdinalIgnoreCase) = 0
												episode.DownloadInitiated = String.Compare(reader.ReadLine(), Boolean.TrueString, StringComparison.OrdinalIgnoreCase) = 0
												episode.DownloadUrl = GetFileUrl(New Url(reader.ReadLine()))
												episode.DownloadDeleted = String.Compare(reader.ReadLine(), Boolean.TrueString, StringComparison.OrdinalIgnoreCase) = 0
												episode.EpisodeDate = New DateTime(CLng(reader.ReadLine()))
												Try
													episode(TagCode.EpisodeDescription) = Uri.UnescapeDataString(reader.ReadLine())
												Catch
												End Try
												' The stored Url is replaced by the right source: a
												' download still in progress goes back to its origin
												' and is queued for Activate; a finished download
												' that was not deleted uses its download Url; an
												' episode never downloaded uses its origin. A
												' deleted download keeps the stored Url.
												If episode.DownloadInitiated Then
													If episode.IsDownloadInProgress Then
														episode.Url = episode.OriginUrl

														queuedForDownload(episode.Url) = episode
													ElseIf episode.DownloadDeleted = False Then
														episode.Url = episode.DownloadUrl
													End If
												Else
													episode.Url = episode.OriginUrl
												End If

												' Episodes left with an empty Url are not added, so
												' the next save drops them from the file.
												If Not episode.Url.IsEmpty Then
													' Episodes already known to the library cache take
													' their tags from there; others only get the
													' subscription artwork as a linked picture.
													If FileManager.IsCachedLocally(episode.Url) Then
														episode.Load(True)
													ElseIf Not subscription.ArtworkUrl.IsEmpty Then ' add artwork url, in case the new PodcastEpisode(subscription, mediaFile) bug has been fixed.
														episode.Artwork.Add(New PictureInformation(PictureCategory.AlbumCover, Nothing, PictureLocations.LinkToSource, subscription.ArtworkUrl, Nothing))
													End If

													If subscription.OverrideEpisodeAuthor Then
														episode(TagCode.Artist) = subscription.Author
													End If

													episode(TagCode.Origin) = CStr(subscription.Url)

													' remember playback position value fix for the old podcast versions.
													If episode(TagCode.RememberPlaybackPosition).Length = 0 Then
														episode(TagCode.RememberPlaybackPosition) = "0"
													End If

													' The loaded episode object takes the place of any
													' cached entry, so the library and the subscription
													' share one instance.
													FileManager.ReplaceCachedEpisode(episode)

													subscription.Episodes.Add(episode)
												End If
											Next
											subscriptions.Add(subscription)
										End While
									End Using
								End Using
								' A backup is scheduled only when the first attempt succeeded with
								' at least one subscription, so neither an empty file nor a copy
								' just restored from the backup is copied over the backup.
								If tryCounter = 1 AndAlso subscriptions.Count > 0 Then
									createBackup = True
								End If

								Exit For
							Catch abortException As ThreadAbortException
							Catch ex As Exception
								ErrorHandler.LogError(ex)
								Try
									' The unreadable file is kept under a timestamped name instead
									' of being overwritten; a failure to rename is ignored because
									' the copy below overwrites it anyway.
									Win32.NativeIO.File.Move(subscriptionsFileUrl, FileLocation.BuildUrl(Library.Settings.Subscriptions.RootFolderPath, "Subscriptions_corrupted_" & DateTime.UtcNow.ToString("yyyyMMddHHmmss") & ".dat"), False)
								Catch
								End Try
								If Not Win32.NativeIO.File.Exists(bakUrl) Then
									Exit For
								End If
								' Overwrites the data file with the backup and falls through to
								' the second attempt.
								Win32.NativeIO.File.Copy(bakUrl, subscriptionsFileUrl, True, False)
							End Try
						Next tryCounter
					End If
					' Downloads finishing from now on update the cache and the file through
					' DownloadManager_DownloadStatusChanged.
					AddHandler DownloadManager.DownloadStatusChanged, AddressOf DownloadManager_DownloadStatusChanged
					startupBackupUrl = bakUrl
					startupCreateBackup = createBackup
				Catch ex As Exception
					ErrorHandler.LogError(ex)
				End Try
				Loaded.Set()
			End SyncLock
		End Sub

		''' <summary>
		''' When the library has moved, maps an old absolute path to its relative form with the old
		''' resolver and back to absolute with the new one; a path the resolvers cannot map is
		''' returned unchanged.
		''' </summary>
		Private Shared Function GetFileUrl(ByVal url As Url) As Url
			If Not Library.IsLocationChanged Then
				Return url
			Else
				Dim absoluteUrl As Url
				If Library.UrlToResolver.TryGetAbsolutePath(Library.UrlFromResolver.GetRelativePath(CStr(url)), absoluteUrl) Then
					Return absoluteUrl
				Else
					Return url
				End If
			End If
		End Function

		''' <summary>
		''' Order matters: the timer is stopped and the worker aborted before the final save, so no
		''' refresh can change the list while it is written.
		''' </summary>
		Public Shared Sub Close()
			Try
				RemoveHandler DownloadManager.DownloadStatusChanged, AddressOf DownloadManager_DownloadStatusChanged
				If timer IsNot Nothing Then
					timer.Dispose()
					timer = Nothing
				End If
				If workerThread IsNot Nothing AndAlso workerThread.IsAlive Then
					workerThread.Abort()
				End If
				Save()
			Catch ex As Exception
				ErrorHandler.LogError(ex)
			End Try
		End Sub

		''' <summary>
		''' Must run after LoadSubscriptions; it copies the cleanly loaded data file over the
		''' backup, then checks downloaded files, requeues interrupted downloads and starts periodic
		''' refreshing.
		''' </summary>
		Public Shared Sub Activate()
			If startupCreateBackup Then
				Try
				Finally
					Win32.NativeIO.File.Copy(subscriptionsFileUrl, startupBackupUrl, True, True)
				End Try
			End If
			Dim obsoleteMediaFiles As New List(Of PodcastEpisode)()
			Dim cacheFolderFiles As New Dictionary(Of FolderLocation, HashSet(Of Url))(FolderLocationComparer.OrdinalIgnoreCase)
			Dim warnedNotAccessable As Boolean = False
			Dim folderNotAccessible As Boolean = False
			' Each episode folder is listed at most once and the listing reused; a folder that
			' does not exist is recorded as Nothing so its episodes are never treated as missing.
			For Each subscription As Subscription In subscriptions
				For i As Integer = subscription.Episodes.Count - 1 To 0 Step -1
					Dim episode As PodcastEpisode = subscription.Episodes(i)
					If episode.IsDownloaded Then
						Dim folder As FolderLocation = episode.Url.FolderPath
						Dim existingCacheFiles As HashSet(Of Url) = Nothing
						If Not cacheFolderFiles.TryGetValue(folder, existingCacheFiles) Then
							If Not Win32.NativeIO.Directory.Exists(folder) Then
								' Only the first missing folder triggers the drive check; if its
								' drive is unreachable the whole scan stops, because every file on
								' that drive would otherwise look deleted.
								If Not warnedNotAccessable AndAlso Win32.NativeIO.Drive.IsAccessible(folder) = False Then
									folderNotAccessible = True
									Exit For
								End If
								existingCacheFiles = Nothing
								warnedNotAccessable = True
							Else
								existingCacheFiles = New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
								For Each fileUrl As Url In Win32.NativeIO.Directory.EnumerateUrls(folder, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, False)
									existingCacheFiles.Add(fileUrl)
								Next fileUrl
							End If
							cacheFolderFiles.Add(folder, existingCacheFiles)
						End If
						' A downloaded episode whose file is absent from an existing folder
						' listing, and not already marked not accessible, is collected and deleted
						' after the scan so the episode lists are not changed while being
						' iterated.
						If existingCacheFiles IsNot Nothing AndAlso Not existingCacheFiles.Contains(episode.Url) AndAlso episode.Status <> MediaFileStatus.NotAccessible Then
							obsoleteMediaFiles.Add(episode)
						End If
					End If
				Next i
				If folderNotAccessible Then
					Exit For
				End If
			Next subscription
			For Each playbackMedia As PodcastEpisode In obsoleteMediaFiles
				playbackMedia.Delete()
			Next playbackMedia
			' Only entries the download manager no longer knows (state Unknown) are queued again,
			' so jobs that survived the restart are not duplicated.
			If queuedForDownload.Count > 0 Then
				For Each missingFile As PodcastEpisode In queuedForDownload.Values
					If DownloadManager.GetJobStatus(missingFile.Url) = DownloadState.Unknown Then
						Dim subscription As Subscription = GetSubscription(missingFile.SubscriptionId)
						Dim targetUrl As Url = GetEpisodeTargetUrl(subscription, missingFile)
						DownloadManager.QueueFile(missingFile, missingFile.Url, targetUrl, DownloadTargetContentType.Podcasts, DownloadCategory.Subscription, subscription.Username, subscription.Password)
					End If
				Next missingFile
			End If
			' The due time of 0 triggers a refresh at once. The period comes from
			' GetIntervalMilliSeconds; for OnStartup it is -1, the infinite period, so that
			' setting refreshes only once at startup. No timer is made while offline or with no
			' subscriptions.
			If Library.Settings.Subscriptions.RefreshInterval <> SubscriptionRefreshPeriod.Manually AndAlso subscriptions.Count > 0 Then
				If Net.ConnectionManager.IsInternetConnected() Then
					timer = New System.Threading.Timer(AddressOf timer_Tick, Nothing, 0L, GetIntervalMilliSeconds())
				End If
			End If
		End Sub

		''' <summary>
		''' Returns the timer period in milliseconds, e.g. EveryDay gives 24 x 60 x 60 x 1000 =
		''' 86,400,000; Manually and OnStartup give -1 so the timer fires no more than once, and an
		''' unlisted value gives 0, which also disables repeats.
		''' </summary>
		Private Shared Function GetIntervalMilliSeconds() As Long
			Select Case Library.Settings.Subscriptions.RefreshInterval
				Case SubscriptionRefreshPeriod.Manually, SubscriptionRefreshPeriod.OnStartup
					Return -1
				Case SubscriptionRefreshPeriod.EveryHour
					Return 60 * 60 * 1000
				Case SubscriptionRefreshPeriod.EveryDay
					Return 24 * 60 * 60 * 1000
				Case SubscriptionRefreshPeriod.EveryWeek
					Return 7L * 24L * 60L * 60L * 1000L
			End Select
			Return 0
		End Function

#End Region

#Region "Update Subscriptions"

		''' <summary>
		''' Runs on a thread-pool thread and only hands off to a dedicated worker thread.
		''' </summary>
		Private Shared Sub timer_Tick(ByVal stateInfo As Object)
			RefreshAllSubscriptions()
		End Sub

		''' <summary>
		''' Any refresh already running is aborted, not waited for, and a new full refresh starts on
		''' a background thread so it never keeps the process alive at exit.
		''' </summary>
		Public Shared Sub RefreshAllSubscriptions()
			If workerThread IsNot Nothing AndAlso workerThread.IsAlive Then
				workerThread.Abort()
			End If
			If subscriptions.Count > 0 Then
				workerThread = New Thread(AddressOf ExecuteRefreshAllSubscriptions)
				workerThread.IsBackground = True
				workerThread.Start()
			End If
		End Sub

		''' <summary>
		''' Works on a copy of the list so subscriptions added or removed during the refresh do not
		''' disturb the loop; a failure in one subscription is counted and logged and the loop moves
		''' on. The file is saved only when some subscription reported a change.
		''' </summary>
		Private Shared Sub ExecuteRefreshAllSubscriptions()
			Try
				Dim imagesPath As FolderLocation = ResourceCacheManager.SubscriptionImagesCachePath
				If Not StorageManager.FolderExists(imagesPath) Then
					StorageManager.CreateFolder(imagesPath)
				End If
				Dim anyNewEpisodesForDownload As Boolean = False
				Dim anySubscriptionsUpated As Boolean = False

				Dim synchroniseList As New List(Of Subscription)(subscriptions)
				Library.SubscriptionsFailedUpdate = 0
				UpdateInProgress = True
				For i As Integer = 0 To synchroniseList.Count - 1
					Dim subscription As Subscription
					Try
						RaiseEvent SubscriptionsUpdateStarting(i, synchroniseList.Count)
						subscription = synchroniseList(i)

						' Artwork stored outside the image cache folder is moved into it under a
						' file name made from the subscription name plus the old extension. If the
						' cache already holds that name the file is not moved but the Url is still
						' pointed there; missing artwork is cleared.
						If Not subscription.ArtworkUrl.IsEmpty AndAlso Not imagesPath.IsParentOf(subscription.ArtworkUrl) Then
							Dim newArtworkUrl As Url = FileLocation.BuildUrl(imagesPath, FileLocation.GetLocalFilename(subscription.Name) & subscription.ArtworkUrl.FilenameExtension)

							Try
								If Not Win32.NativeIO.File.Exists(subscription.ArtworkUrl) Then
									subscription.ArtworkUrl = Url.Empty
								Else
									If Not Win32.NativeIO.File.Exists(newArtworkUrl) Then
										MassStorage.MoveFile(subscription.ArtworkUrl, newArtworkUrl)
									End If
									subscription.ArtworkUrl = newArtworkUrl

									' Episode pictures that link to the artwork file are repointed
									' so they do not refer to the old location.
									For Each episode As PodcastEpisode In subscription.Episodes
										For Each artwork As PictureInformation In episode.Artwork
											If artwork.LinkToFile Then
												artwork.LinkedFileUrl = newArtworkUrl
											End If
										Next
									Next
								End If
							Catch
							End Try
						End If

						subscription.SynchroniseArtwork()
						Dim episodesChanged As SubscriptionEpisodeChanges = RefreshSubscriptionEpisodes(subscription, anyNewEpisodesForDownload)
						If episodesChanged <> SubscriptionEpisodeChanges.NoChange Then
							anySubscriptionsUpated = True
						End If
					Catch ex As Exception
						Library.SubscriptionsFailedUpdate += 1
						ErrorHandler.LogMessage("refresh subscription " & subscription.Name & " failed: " & ex.Message)
					End Try
				Next i
				UpdateInProgress = False
				Library.SubscriptionsLastUpdated = DateTime.UtcNow
				If anySubscriptionsUpated Then
					Save()
					RaiseEvent SubscriptionsUpdated()
				End If
			Catch ex As Exception
				ErrorHandler.LogMessage("refresh subscriptions failed:" & ex.Message)
			Finally
				UpdateInProgress = False
				RaiseEvent SubscriptionsUpdateCompleted()
			End Try
		End Sub

		''' <summary>
		''' Nothing means refresh all; otherwise the single subscription is refreshed on the shared
		''' worker thread, aborting any refresh in progress.
		''' </summary>
		Public Shared Sub RefreshSubscription(ByVal subscription As Subscription)
			If subscription Is Nothing Then
				RefreshAllSubscriptions()
			Else
				If workerThread IsNot Nothing AndAlso workerThread.IsAlive Then
					workerThread.Abort()
				End If
				workerThread = New Thread(AddressOf ExecuteRefreshSubscriptionEpisodes)
				workerThread.IsBackground = True
				workerThread.Start(subscription)
			End If
		End Sub

		''' <summary>
		''' Saves and raises EpisodesUpdated only when the refresh reported a change; errors are
		''' logged with the subscription name.
		''' </summary>
		Private Shared Sub ExecuteRefreshSubscriptionEpisodes(ByVal parameters As Object)
			Dim subscription As Subscription = CType(parameters, Subscription)
			Try
				Dim anyNewEpisodesForDownload As Boolean = False
				Dim episodesChanged As SubscriptionEpisodeChanges = RefreshSubscriptionEpisodes(subscription, anyNewEpisodesForDownload)
				If episodesChanged <> SubscriptionEpisodeChanges.NoChange Then
					Save()
					RaiseEvent EpisodesUpdated(subscription)
				End If
			Catch ex As Exception
				ErrorHandler.LogMessage("refresh subscription " & subscription.Name & " failed:: " & ex.Message)
			End Try
		End Sub

		''' <summary>
		''' Refreshes one feed, queues downloads per the download policy, refreshes cached tags,
		''' then deletes downloads beyond the keep policy. Subscriptions with an empty Url, such as
		''' the one LinkFile makes for unassigned files, are skipped. Returns the combined change
		''' flags.
		''' </summary>
		Private Shared Function RefreshSubscriptionEpisodes(ByVal subscription As Subscription, ByRef anyNewEpisodesForDownload As Boolean) As SubscriptionEpisodeChanges
			If subscription.Url.IsEmpty Then
				Return SubscriptionEpisodeChanges.NoChange
			Else
				Dim anyEpisodesChanged As SubscriptionEpisodeChanges = subscription.Refresh()

				Dim playedEpisodesDeprecated As Boolean = False
				' Maps the keep option to how many downloaded episodes may stay;
				' AllUnplayedEpisodes sets 0 and restricts counting to played episodes, so every
				' played download becomes deletable. An unlisted option leaves keepCount at 0.
				Dim keepCount As Integer
				Select Case subscription.Keep
					Case SubscriptionKeepOption.AllEpisodes
						keepCount = Integer.MaxValue

					Case SubscriptionKeepOption.AllUnplayedEpisodes
						keepCount = 0
						playedEpisodesDeprecated = True

					Case SubscriptionKeepOption.MostRecentEpisode
						keepCount = 1

					Case SubscriptionKeepOption.Last2Episodes
						keepCount = 2

					Case SubscriptionKeepOption.Last3Episodes
						keepCount = 3

					Case SubscriptionKeepOption.Last4Episodes
						keepCount = 4

					Case SubscriptionKeepOption.Last5Episodes
						keepCount = 5

					Case SubscriptionKeepOption.Last10Episodes
						keepCount = 10
				End Select
				Select Case subscription.NewDownloadPolicy
					Case SubscriptionDownloadPolicy.DownloadMostRecent
						Dim episode As PodcastEpisode = subscription.MostRecentEpisode
						If episode IsNot Nothing Then
							' An episode marked as downloading that the download manager does not
							' know (state Unknown) is reset so it is queued again below.
							If episode.IsDownloadInProgress AndAlso DownloadManager.GetJobStatus(episode.Url) = DownloadState.Unknown Then
								episode.DownloadInitiated = False
							End If
							' Episodes whose download was deleted are never queued again, so
							' pruned episodes do not come back.
							If episode.DownloadInitiated = False AndAlso episode.DownloadDeleted = False Then
								Dim targetUrl As Url = GetEpisodeTargetUrl(subscription, episode)
								anyNewEpisodesForDownload = True
								episode.DownloadInitiated = True
								episode.DownloadUrl = Url.Empty
								episode.DownloadDeleted = False
								DownloadManager.QueueFile(episode, episode.Url, targetUrl, DownloadTargetContentType.Podcasts, DownloadCategory.Subscription, subscription.Username, subscription.Password)
								anyEpisodesChanged = anyEpisodesChanged Or SubscriptionEpisodeChanges.NewEpisodes
							End If
						End If

					Case SubscriptionDownloadPolicy.DownloadAllNew
						Dim counter As Integer = 0
						' counter counts every episode, downloaded or not, so only the first
						' keepCount list positions can be queued. With Last3Episodes and five
						' fresh episodes, positions 0, 1 and 2 are queued and 3 and 4 are not;
						' keepCount 0 means no limit.
						For Each episode As PodcastEpisode In subscription.Episodes
							If episode.IsDownloadInProgress AndAlso DownloadManager.GetJobStatus(episode.Url) = DownloadState.Unknown Then
								episode.DownloadInitiated = False
							End If

							If episode.DownloadInitiated = False AndAlso episode.DownloadDeleted = False Then
								If keepCount = 0 OrElse counter < keepCount Then
									Dim targetUrl As Url = GetEpisodeTargetUrl(subscription, episode)
									anyNewEpisodesForDownload = True
									episode.DownloadInitiated = True
									episode.DownloadUrl = Url.Empty
									episode.DownloadDeleted = False
									DownloadManager.QueueFile(episode, episode.Url, targetUrl, DownloadTargetContentType.Podcasts, DownloadCategory.Subscription, subscription.Username, subscription.Password)
									anyEpisodesChanged = anyEpisodesChanged Or SubscriptionEpisodeChanges.NewEpisodes
								End If
							End If
							counter += 1
						Next episode
				End Select

				' When the feed updated existing episodes, those not new and whose modification
				' time equals the subscription's LastChecked are written back to the library
				' cache.
				If (anyEpisodesChanged And SubscriptionEpisodeChanges.UpdatedEpisodes) = SubscriptionEpisodeChanges.UpdatedEpisodes Then
					FileManager.SetCacheDirty(False)
					For Each episode As PodcastEpisode In subscription.Episodes
						If episode.Url.IsEmpty = False AndAlso episode.BrandNewEpisode = False AndAlso episode.DateModified = subscription.LastChecked Then
							FileManager.UpdateCache(episode)
						End If
					Next episode
				End If

				' Counts downloaded, not new, not protected episodes (only played ones under
				' AllUnplayedEpisodes) and deletes the excess from the end of the list. With
				' Last2Episodes and five such episodes, deleteAmount is 3; episodes in any
				' playlist are skipped, so fewer may be deleted.
				If subscription.Keep <> SubscriptionKeepOption.AllEpisodes Then
					Dim itemCount As Integer = 0
					For Each episode As PodcastEpisode In subscription.Episodes
						If episode.BrandNewEpisode = False AndAlso episode.IsDownloaded AndAlso episode.DoNotDelete = False Then
							If playedEpisodesDeprecated = False OrElse episode.PlayCount > 0 Then
								itemCount += 1
							End If
						End If
					Next episode
					Dim deleteAmount As Integer = itemCount - keepCount
					If deleteAmount > 0 Then
						' Iterating backwards keeps the remaining indexes valid when RemoveAt
						' removes an entry.
						For i As Integer = subscription.Episodes.Count - 1 To 0 Step -1
							Dim episode As PodcastEpisode = subscription.Episodes(i)
							If episode.BrandNewEpisode = False AndAlso episode.IsDownloaded AndAlso episode.DoNotDelete = False _
								AndAlso (playedEpisodesDeprecated = False OrElse episode.PlayCount > 0) AndAlso Library.Playlists.IsInAnyPlaylist(episode) = False Then
								StorageManager.DeleteFile(episode.Url, True, True)
								' The episode reverts to its web source and is marked
								' DownloadDeleted so download policies skip it; if the feed no
								' longer lists it, the entry itself is removed from the
								' subscription and the cache.
								episode.Url = episode.OriginUrl
								episode.DownloadDeleted = True
								episode.DownloadUrl = Url.Empty
								If episode.ExistsOnWebsite Then
									FileManager.UpdateCache(episode)
								Else
									SyncLock resourceLock
										subscription.Episodes.RemoveAt(i)
									End SyncLock
									FileManager.RemoveFromCache(episode)
								End If
								anyEpisodesChanged = anyEpisodesChanged Or SubscriptionEpisodeChanges.DeletedEpisodes
								deleteAmount -= 1
								If deleteAmount = 0 Then
									Exit For
								End If
							End If
						Next i
					End If
				End If
				' Downloaded files that are open but still have no title get their tags read from
				' the file and the cache updated.
				For i As Integer = subscription.Episodes.Count - 1 To 0 Step -1
					Dim episode As PodcastEpisode = subscription.Episodes(i)
					If episode.IsDownloaded AndAlso episode.Status = MediaFileStatus.Opened AndAlso episode(TagCode.Title).Length = 0 Then
						episode.Load(False)
						FileManager.UpdateCache(episode)
					End If
				Next i
				Return anyEpisodesChanged
			End If
		End Function

		''' <summary>
		''' Only completed podcast jobs matter; the file is saved so the finished download state
		''' survives a restart.
		''' </summary>
		Private Shared Sub DownloadManager_DownloadStatusChanged(ByVal job As DownloadJob)
			If job.Completed AndAlso TypeOf job.TargetFile Is PodcastEpisode Then
				' The downloaded episode takes the place of the web one in the library's files too.
				FileManager.RemoveFromCache(job.SourceUrl)
				Save()
				RaiseEvent EpisodeDownloaded()
				RaiseEvent EpisodesUnplayedCountChanged()
			End If
		End Sub

#End Region

#Region "Save Subscriptions"

		''' <summary>
		''' Public entry point for saving; takes resourceLock because SaveSubscriptionsFile expects
		''' its caller to hold it.
		''' </summary>
		Public Shared Sub Save()
			SyncLock resourceLock
				SaveSubscriptionsFile()
			End SyncLock
		End Sub

		''' <summary>
		''' Writes the whole file in the layout LoadSubscriptions reads. Does nothing while file
		''' updates are disabled after an unreachable drive at load. Callers must hold resourceLock.
		''' </summary>
		Private Shared Sub SaveSubscriptionsFile()
			If disableSubscriptionFileUpdates Then
				Return
			End If
			Dim subscriptionsList As New List(Of Subscription)(subscriptions)
			' The content is built in memory first, so an error while reading the lists leaves
			' the file as it was.
			Dim content As String
			Using writer As StringWriter = New StringWriter()
				' Header: refresh interval, save time in UTC ticks and 0 legacy blocks, so the
				' loader skips nothing after reading it.
				writer.WriteLine(CInt(Library.Settings.Subscriptions.RefreshInterval))
				writer.WriteLine(DateTime.UtcNow.Ticks)
				writer.WriteLine(0)

				For Each subscription As Subscription In subscriptionsList
					writer.WriteLine(subscription.Url.ToString())
					writer.WriteLine(GetEscapedString(subscription.Name))
					writer.WriteLine(GetEscapedString(subscription.Description))
					writer.WriteLine(GetEscapedString(subscription.Genre))
					writer.WriteLine(subscription.ArtworkUrl.ToString())
					' Free-text fields are percent-escaped so embedded line breaks cannot split a
					' record over several lines; paths are written as they are.
					writer.WriteLine(subscription.SaveToFolder.ToString()) ' do not escape not local urls
					writer.WriteLine(GetEscapedString(subscription.HomePage.ToString() & "|" & subscription.FolderGrouping))
					writer.WriteLine(subscription.LastChecked.Ticks)
					writer.WriteLine(CStr(subscription.IsCustomisedPolicy))
					writer.WriteLine(subscription.NewDownloadPolicy)
					writer.WriteLine(CInt(subscription.Keep))
					' Credentials are appended only when a user name is set, each value followed
					' by the separator, matching the split in LoadSubscriptions.
					writer.WriteLine("|" & If(subscription.OverrideEpisodeAuthor, "Y", "N") & GetEscapedString(subscription.Author & If(subscription.Username Is Nothing, "", "|~^" & subscription.Username & "|~^" & subscription.Password & "|~^")))
					writer.WriteLine(subscription.Episodes.Count)

					For Each episode As PodcastEpisode In subscription.Episodes
						writer.WriteLine(GetEscapedString(episode.Guid))
						writer.WriteLine(episode.Url.ToString())
						writer.WriteLine(episode.OriginUrl.ToString())
						writer.WriteLine(episode.HasBeenPlayed)
						writer.WriteLine(episode.DoNotDelete)
						writer.WriteLine(episode.DownloadInitiated)
						writer.WriteLine(episode.DownloadUrl.ToString())
						writer.WriteLine(episode.DownloadDeleted)
						writer.WriteLine(episode.EpisodeDate.Ticks)
						writer.WriteLine(GetEscapedString(episode(TagCode.EpisodeDescription)))
					Next
				Next subscription
				content = writer.ToString()
			End Using
			Try
			Finally
				' FileMode.Create truncates any existing file, and the data is flushed to the
				' physical disc before the stream closes.
				Using stream As FileStream = MassStorage.OpenFileWriteStream(subscriptionsFileUrl, FileMode.Create)
					Using writer As StreamWriter = New StreamWriter(stream)
						writer.Write(content)
						writer.Flush()
						stream.FlushToDisc()
					End Using
				End Using
			End Try
		End Sub

		''' <summary>
		''' Escapes a value for a single-line field; null or empty gives an empty string. When
		''' escaping throws, the value is halved and retried, e.g. 100,000 characters, then 50,000,
		''' then 25,000, until it succeeds; once fewer than two characters remain, an empty string
		''' is returned.
		''' </summary>
		Private Shared Function GetEscapedString(ByVal value As String) As String
			If Not String.IsNullOrEmpty(value) Then
				While True
					Try
						Return Uri.EscapeDataString(value)
					Catch
					End Try
					' A single character can in theory be +- larger than 32766 good enought in practise
					value = value.Substring(0, value.Length \ 2)
					If value.Length < 2 Then
						Exit While
					End If
				End While
			End If
			Return ""
		End Function

		''' <summary>
		''' Adds the subscription if it is not already in the list, saves, and when refresh is True
		''' refreshes it on the worker thread, aborting any refresh already running.
		''' </summary>
		Public Shared Sub Save(ByVal subscription As Subscription, ByVal refresh As Boolean)
			SyncLock resourceLock
				If subscriptions.Contains(subscription) = False Then
					subscriptions.Add(subscription)
				End If
				SaveSubscriptionsFile()
			End SyncLock

			' the credentials or url may have changed since the last update
			If refresh Then
				If workerThread IsNot Nothing AndAlso workerThread.IsAlive Then
					workerThread.Abort()
				End If
				workerThread = New Thread(AddressOf ExecuteRefreshSubscriptionEpisodes)
				workerThread.IsBackground = True
				workerThread.Start(subscription)
			End If
		End Sub

#End Region

#Region "Listen to Podcast"

		''' <summary>
		''' Once playback passes 20,000 ms (20 seconds) of a newly downloaded episode, it counts as
		''' played.
		''' </summary>
		Private Shared Sub Player_PositionChanged()
			Dim playbackMedia As MediaFile = Player.CurrentMedia
			If Player.Position.MilliSeconds >= 20000 AndAlso TypeOf playbackMedia Is PodcastEpisode Then
				Dim episode As PodcastEpisode = CType(playbackMedia, PodcastEpisode)

				If episode.NewDownloaded Then
					episode.HasBeenPlayed = True

					' The player may hold a different object from the one in the subscription
					' list, so the stored episode is looked up by Url and marked too.
					episode = GetEpisode(episode.Url)
					If episode IsNot Nothing Then
						episode.HasBeenPlayed = True
						RaiseEvent EpisodesUnplayedCountChanged()
					End If
				End If
			End If
		End Sub

#End Region

#Region "Change Settings"

		''' <summary>
		''' Moves downloads after the root folder changed from oldPath: subscriptions without their
		''' own folder follow the naming template or their host folder under the new root, and
		''' custom folders inside oldPath are rebuilt under the new root. Originals are deleted only
		''' after the file has been saved.
		''' </summary>
		Public Shared Sub ResetSubscriptionsPath(ByVal oldPath As FolderLocation)
			Dim deleteUrls As New List(Of Url)()
			SyncLock resourceLock
				For Each subscription As Subscription In subscriptions
					If subscription.SaveToFolder.IsEmpty Then
						Dim rootPath As FolderLocation = If(Library.Settings.Subscriptions.NamingTemplate.Length > 0, FolderLocation.Empty, GetSubscriptionNonTemplatedFolder(subscription, Library.Settings.Subscriptions.RootFolderPath, False))
						SetSubscriptionsPath(subscription, rootPath, deleteUrls)
					ElseIf subscription.SaveToFolder.IsChildOf(oldPath) Then
						subscription.SaveToFolder = FolderLocation.BuildPath(Library.Settings.Subscriptions.RootFolderPath, CStr(subscription.SaveToFolder(oldPath)))
						SetSubscriptionsPath(subscription, subscription.SaveToFolder, deleteUrls)
					End If
				Next subscription
				SaveSubscriptionsFile()
			End SyncLock
			For Each deleteUrl As Url In deleteUrls
				StorageManager.DeleteFile(deleteUrl, True, True)
			Next deleteUrl
		End Sub

		''' <summary>
		''' Copies the data and backup files to the new root without overwriting, then moves episode
		''' files and switches the root. The old backup path is built before
		''' SetSubscriptionsTemplate changes the root setting; all old files are deleted only after
		''' the new data file is written.
		''' </summary>
		Public Shared Sub SetSubscriptionsRootPath(ByVal path As FolderLocation)
			' subscriptionsFileUrl is A-bsolute path because it often gets written when the library is not setup
			If path = Library.Settings.Subscriptions.RootFolderPath Then
				Return
			End If
			If Not Win32.NativeIO.Directory.Exists(path) Then
				Win32.NativeIO.Directory.Create(path, False)
			End If
			Dim deleteUrls As New List(Of Url)()
			If Win32.NativeIO.File.Exists(subscriptionsFileUrl) Then
				deleteUrls.Add(subscriptionsFileUrl)
				Win32.NativeIO.File.Copy(subscriptionsFileUrl, FileLocation.BuildUrl(path, "Subscriptions.dat"), False, False)
			End If
			Dim backUrl As Url = FileLocation.BuildUrl(Library.Settings.Subscriptions.RootFolderPath, "Subscriptions.bak")
			If Win32.NativeIO.File.Exists(backUrl) Then
				deleteUrls.Add(backUrl)
				Dim newBackUrl As Url = FileLocation.BuildUrl(path, "Subscriptions.bak")
				Win32.NativeIO.File.Copy(backUrl, newBackUrl, False, False)
			End If
			SetSubscriptionsTemplate(path, deleteUrls)
		End Sub

		Public Shared Sub SetSubscriptionsTemplate()
			SetSubscriptionsTemplate(Library.Settings.Subscriptions.RootFolderPath, New List(Of Url)())
		End Sub

		''' <summary>
		''' Relocates every downloaded episode under path, by template or host folder, then makes
		''' path the root and writes the data file there. Only after saving are the old files
		''' deleted and their folders cleaned up, each folder once.
		''' </summary>
		Private Shared Sub SetSubscriptionsTemplate(ByVal path As FolderLocation, ByVal deleteUrls As List(Of Url))
			SyncLock resourceLock
				For Each subscription As Subscription In subscriptions
					Dim destinationPath As FolderLocation
					Dim template As FileNamingConvention
					If Library.Settings.Subscriptions.NamingTemplate.Length > 0 Then
						destinationPath = FolderLocation.Empty
						Dim rootLocation As FolderLocation = If(subscription.SaveToFolder.IsEmpty, path, subscription.SaveToFolder)
						template = New FileNamingConvention(rootLocation, NamingConvention.GetRules(Library.Settings.Subscriptions.NamingTemplate), True)
					Else
						template = Nothing
						destinationPath = GetSubscriptionNonTemplatedFolder(subscription, path, False)
					End If
					SetSubscriptionsPath(subscription, destinationPath, deleteUrls, template)
				Next subscription
				Library.Settings.Subscriptions.RootFolderPath = path
				subscriptionsFileUrl = FileLocation.BuildUrl(path, "Subscriptions.dat")
				SaveSubscriptionsFile()
			End SyncLock
			Dim deleteFolders As New List(Of FolderLocation)()
			For Each deleteUrl As Url In deleteUrls
				If deleteFolders.Contains(deleteUrl.FolderPath) = False Then
					deleteFolders.Add(deleteUrl.FolderPath)
				End If

				StorageManager.DeleteFile(deleteUrl, False, True)
			Next deleteUrl
			For Each folder As FolderLocation In deleteFolders
				StorageManager.CleanUpFolders(folder)
			Next folder
		End Sub

		''' <summary>
		''' Relocates one subscription's downloads after its folder setting changed; without a
		''' custom folder and with a naming template the template decides, otherwise the folder from
		''' GetSubscriptionNonTemplatedFolder.
		''' </summary>
		Public Shared Sub SetSubscriptionsCustomPath(ByVal subscription As Subscription)
			Dim deleteUrls As New List(Of Url)()
			SyncLock resourceLock
				SetSubscriptionsPath(subscription, If(subscription.SaveToFolder.IsEmpty AndAlso Library.Settings.Subscriptions.NamingTemplate.Length > 0, FolderLocation.Empty, GetSubscriptionNonTemplatedFolder(subscription)), deleteUrls)
				SaveSubscriptionsFile()
			End SyncLock
			For Each deleteUrl As Url In deleteUrls
				StorageManager.DeleteFile(deleteUrl, True, True)
			Next deleteUrl
		End Sub

		''' <summary>
		''' An empty path selects template naming, built from the root setting when none is passed.
		''' Files are copied rather than moved, and only copied sources go into deleteUrls, so the
		''' caller can delete them after saving.
		''' </summary>
		Private Shared Sub SetSubscriptionsPath(ByVal subscription As Subscription, ByVal path As FolderLocation, _
												ByVal deleteUrls As List(Of Url), Optional ByVal template As FileNamingConvention = Nothing)
			If path.IsEmpty AndAlso template Is Nothing Then
				template = New FileNamingConvention(Library.Settings.Subscriptions.RootFolderPath, NamingConvention.GetRules(Library.Settings.Subscriptions.NamingTemplate), True)
			End If
			For Each episode As PodcastEpisode In subscription.Episodes
				If episode.IsDownloaded Then
					Dim target As Url
					If path.IsEmpty Then
						target = template.GetFormatedUrl(episode, Nothing)
					Else
						target = FileLocation.BuildUrl(path, episode.Url.Filename)
					End If
					If Not Win32.NativeIO.Directory.Exists(target.FolderPath) Then
						Win32.NativeIO.Directory.Create(target.FolderPath, False)
					End If
					' When the target already exists, or the source is missing, nothing is copied,
					' but the episode and cache are still pointed at the target.
					If Win32.NativeIO.File.Exists(episode.Url) AndAlso Not Win32.NativeIO.File.Exists(target) Then
						Win32.NativeIO.File.Copy(episode.Url, target, False, False)
						deleteUrls.Add(episode.Url)
					End If
					FileManager.ReplaceInCache(episode.Url, target)
					episode.Url = target
					episode.DownloadUrl = target
				End If
			Next episode
		End Sub

#End Region

#Region "Subscribe to Podcast Feed"

		''' <summary>
		''' Subscribes to a feed unless it is already subscribed; returns True only when the feed
		''' parsed with at least one episode. The subscription takes the global policies and is
		''' saved and refreshed at once. Any error is logged and gives False.
		''' </summary>
		Public Shared Function Subscribe(ByVal feedUrl As Url) As Boolean
			Try
				Dim session As Net.HttpSession = New Net.HttpSession(30000)
				If feedUrl.Location.StartsWith("feed://", StringComparison.Ordinal) Then
					feedUrl = CType("http://" & feedUrl.Location.Substring(7), Url)
				End If

				Dim subscription As Subscription = GetSubscription(feedUrl)
				If subscription Is Nothing AndAlso Subscription.TryParse(session.RequestXml(feedUrl), subscription) AndAlso subscription.Episodes.Count > 0 Then
					subscription.Url = feedUrl
					subscription.IsCustomisedPolicy = False
					subscription.NewDownloadPolicy = Library.Settings.Subscriptions.DownloadPolicy
					subscription.Keep = Library.Settings.Subscriptions.KeepPolicy

					' Feed artwork is downloaded and stored as a JPEG in the image cache named
					' after the subscription; on any failure the subscription keeps no artwork.
					If subscription.ArtworkUrl.IsEmpty = False Then
						Try
							Dim imagePath As Url = FileLocation.BuildUrl(ResourceCacheManager.SubscriptionImagesCachePath, FileLocation.GetLocalFilename(subscription.Name) & ".jpg")
							ImagingHelper.Save(ImagingHelper.GetImageData(DownloadManager.DownloadData(subscription.ArtworkUrl), Imaging.ImageFormat.Jpeg, Size.Empty), imagePath)
							subscription.ArtworkUrl = imagePath
						Catch
							subscription.ArtworkUrl = Url.Empty
						End Try
					End If

					Save(subscription, True)
					Return True
				End If
			Catch ex As Exception
				ErrorHandler.LogError(ex)
			End Try
			Return False
		End Function

#End Region

#Region "Update Podcast"

		''' <summary>
		''' Queues the download from the episode's origin Url and saves at once so the initiated
		''' state is persisted.
		''' </summary>
		Public Shared Sub DownloadEpisode(ByVal subscription As Subscription, ByVal episode As PodcastEpisode)
			episode.DownloadInitiated = True
			episode.DownloadUrl = Url.Empty
			DownloadManager.QueueFile(episode, episode.OriginUrl, GetEpisodeTargetUrl(subscription, episode), DownloadTargetContentType.Podcasts, DownloadCategory.Subscription, subscription.Username, subscription.Password)
			Save()
		End Sub

		''' <summary>
		''' Replaces the entry with the same FileId; the inner Exit For stops only the current
		''' subscription, so every subscription is searched.
		''' </summary>
		Public Shared Sub UpdateEpisode(ByVal episode As PodcastEpisode)
			SyncLock resourceLock
				For Each subscription As Subscription In subscriptions
					For i As Integer = 0 To subscription.Episodes.Count - 1
						If subscription.Episodes(i).FileId = episode.FileId Then
							subscription.Episodes(i) = episode
							Exit For
						End If
					Next i
				Next subscription
			End SyncLock
		End Sub

#End Region

		''' <summary>
		''' Cancels queued downloads, then either deletes downloaded files or only removes episodes
		''' from the cache, deletes local artwork and cleans up emptied folders. The first
		''' subscription with the same Url is removed and the file saved; with no match nothing is
		''' saved.
		''' </summary>
		Public Shared Sub DeleteSubscription(ByVal subscription As Subscription, ByVal deleteDownloadedEpisodes As Boolean)
			Dim deleteFolder As New HashSet(Of FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)
			For i As Integer = subscription.Episodes.Count - 1 To 0 Step -1
				Dim episode As PodcastEpisode = subscription.Episodes(i)
				Dim jobId As Integer

				' The download job id is read from the FileTempId tag; only a numeric value
				' cancels a job.
				If episode.IsDownloadInProgress AndAlso Integer.TryParse(episode(TagCode.FileTempId), jobId) Then
					DownloadManager.RemoveQueuedJob(jobId)
				End If
				If deleteDownloadedEpisodes Then
					If episode.Url.Scheme = UrlScheme.File Then
						deleteFolder.Add(episode.Url.FolderPath)
					End If
					FileHelper.DeleteFile(episode, True, True)
				Else
					FileManager.RemoveFromCache(episode)
				End If
				episode.Reset()
			Next i

			If subscription.ArtworkUrl.IsEmpty = False AndAlso subscription.ArtworkUrl.Scheme = UrlScheme.File Then
				StorageManager.DeleteFile(subscription.ArtworkUrl, True, True)
			End If

			For Each deleteFolderItem As FolderLocation In deleteFolder
				StorageManager.CleanUpFolders(deleteFolderItem)
			Next deleteFolderItem

			SyncLock resourceLock
				For i As Integer = 0 To subscriptions.Count - 1
					If subscriptions(i).Url = subscription.Url Then
						subscriptions.RemoveAt(i)

						SaveSubscriptionsFile()
						Return
					End If
				Next i
			End SyncLock
		End Sub

#Region "Subscriptions Collection"

		''' <summary>
		''' Searches from the end of both lists and returns on the first episode whose Url matches.
		''' </summary>
		Public Shared Function IsEpisode(ByVal url As Url) As Boolean
			SyncLock resourceLock
				For i As Integer = subscriptions.Count - 1 To 0 Step -1
					Dim episodes As List(Of PodcastEpisode) = subscriptions(i).Episodes
					For j As Integer = episodes.Count - 1 To 0 Step -1
						If episodes(j).Url = url Then
							Return True
						End If
					Next j
				Next i
				Return False
			End SyncLock
		End Function

		Public Shared Function GetNewEpisodesCount() As Integer
			SyncLock resourceLock
				Dim count As Integer = 0
				For i As Integer = subscriptions.Count - 1 To 0 Step -1
					count += subscriptions(i).NewDownloadedCount
				Next i
				Return count
			End SyncLock
		End Function

		''' <summary>
		''' Uses the root folder setting with device sync off.
		''' </summary>
		Public Shared Function GetSubscriptionNonTemplatedFolder(ByVal subscription As Subscription) As FolderLocation
			Return GetSubscriptionNonTemplatedFolder(subscription, Library.Settings.Subscriptions.RootFolderPath, False)
		End Function

		''' <summary>
		''' A custom folder is used as it is, or for device sync only its name under rootFolderPath.
		''' Otherwise the folder is named after the feed host under rootFolderPath, or "Unknown"
		''' when the Url has no host.
		''' </summary>
		Private Shared Function GetSubscriptionNonTemplatedFolder(ByVal subscription As Subscription, ByVal rootFolderPath As FolderLocation, ByVal syncToDevice As Boolean) As FolderLocation
			If subscription.SaveToFolder.IsEmpty = False Then
				Return If(syncToDevice = False, subscription.SaveToFolder, FolderLocation.BuildPath(rootFolderPath, subscription.SaveToFolder.Name))
			End If

			Dim hostTitle As String = subscription.Url.Host
			Return FolderLocation.BuildPath(rootFolderPath, FolderLocation.GetLocalFolderName(If(String.IsNullOrEmpty(hostTitle), "Unknown", hostTitle)))
		End Function

		Public Shared Function GetEpisodeTargetUrl(ByVal subscription As Subscription, ByVal episode As PodcastEpisode) As Url
			Return GetEpisodeTargetUrl(subscription, episode, Library.Settings.Subscriptions.RootFolderPath, False)
		End Function

		''' <summary>
		''' Builds the local file path for an episode. The extension comes from the Url path with
		''' any query or fragment removed; if it is missing or not audio or video, the MIME type
		''' chooses .mp3 or .m4a, and an empty one defaults to .mp3. Naming uses the title and
		''' folder, or the naming template.
		''' </summary>
		Public Shared Function GetEpisodeTargetUrl(ByVal subscription As Subscription, ByVal episode As PodcastEpisode, ByVal rootFolderPath As FolderLocation, ByVal syncToDevice As Boolean) As Url
			Dim episodeUri As Uri
			Dim originalFileUrl As Url
			' Parsing as an absolute Uri and taking LocalPath drops the query, e.g.
			' ".../show.mp3?id=5" gives show.mp3; for unparsable Urls the query is cut from the
			' extension below.
			If Not Uri.TryCreate(episode.Url.ToString(), UriKind.Absolute, episodeUri) Then
				originalFileUrl = episode.Url
			Else
				originalFileUrl = New Url(episodeUri.LocalPath)
			End If
			Dim originalExtension As String = originalFileUrl.FilenameExtension
			Dim queryStartIndex As Integer = originalExtension.IndexOfAny(New Char() {"?"c, "#"c})
			If queryStartIndex <> (-1) Then
				originalExtension = originalExtension.Substring(0, queryStartIndex)
				originalFileUrl.Filename = originalFileUrl.FilenameWithoutExtension & originalExtension
			End If
			If originalExtension.Length = 0 OrElse (File.IsAudioFile(originalExtension) = False AndAlso File.IsVideoFile(originalExtension) = False) Then
				Select Case File.GetCodecFromMimeType(episode(TagCode.FileMimeType))
					Case FileCodec.Mp3
						originalExtension = ".mp3"
					Case FileCodec.Aac
						originalExtension = ".m4a"
					Case Else
						If originalExtension.Length = 0 Then
							originalExtension = ".mp3"
						End If
				End Select
			End If
			If Library.Settings.Subscriptions.NamingTemplate.Length = 0 OrElse syncToDevice Then
				Dim fileTitle As String = episode(TagCode.Title)
				If subscription Is Nothing Then
					If fileTitle.Length = 0 Then
						Return FileLocation.BuildUrl(rootFolderPath, FileLocation.GetLocalFilename(Uri.UnescapeDataString(originalFileUrl)))
					Else
						' The title is cut so root, title and extension stay within 258
						' characters, e.g. a 200-character folder, 80-character title and
						' 4-character extension add to 284, so the title is cut to 54.
						If rootFolderPath.Location.Length + fileTitle.Length + originalExtension.Length > 258 Then
							fileTitle = fileTitle.Substring(0, 258 - rootFolderPath.Location.Length - originalExtension.Length)
						End If
						Return FileLocation.BuildUrl(rootFolderPath, FileLocation.GetLocalFilename(fileTitle & originalExtension))
					End If
				Else
					Dim folder As FolderLocation = GetSubscriptionNonTemplatedFolder(subscription, rootFolderPath, syncToDevice)
					' Without a title the unescaped original file name is used.
					If fileTitle.Length = 0 Then
						Return FileLocation.BuildUrl(GetSubscriptionNonTemplatedFolder(subscription, rootFolderPath, syncToDevice), FileLocation.GetLocalFilename(Uri.UnescapeDataString(originalFileUrl)))
					Else
						If folder.Location.Length + fileTitle.Length + originalExtension.Length > 258 Then
							fileTitle = fileTitle.Substring(0, 258 - folder.Location.Length - originalExtension.Length)
						End If
						Return FileLocation.BuildUrl(folder, FileLocation.GetLocalFilename(fileTitle & originalExtension))
					End If
				End If
			Else
				Dim path As FolderLocation
				If subscription IsNot Nothing AndAlso subscription.SaveToFolder.IsEmpty = False Then
					path = subscription.SaveToFolder
				Else
					path = Library.Settings.Subscriptions.RootFolderPath
				End If
				Return New FileNamingConvention(path, NamingConvention.GetRules(Library.Settings.Subscriptions.NamingTemplate), True).GetFormatedUrl(episode, originalExtension)
			End If
		End Function

		''' <summary>
		''' Returns the first episode whose Url matches, searching from the end of both lists;
		''' Nothing when none does.
		''' </summary>
		Public Shared Function GetEpisode(ByVal url As Url) As PodcastEpisode
			SyncLock resourceLock
				For i As Integer = subscriptions.Count - 1 To 0 Step -1
					Dim episodes As List(Of PodcastEpisode) = subscriptions(i).Episodes
					For j As Integer = episodes.Count - 1 To 0 Step -1
						If episodes(j).Url = url Then
							Return episodes(j)
						End If
					Next j
				Next i
				Return Nothing
			End SyncLock
		End Function

		''' <summary>
		''' The negative ids return the virtual subscriptions; other ids search the real list from
		''' the end.
		''' </summary>
		Public Shared Function GetSubscription(ByVal subscriptionId As Integer) As Subscription
			SyncLock resourceLock
				If subscriptionId = UnplayedSubscriptionsId Then
					Return AllUnlistened
				ElseIf subscriptionId = RecentSubscriptionsId Then
					Return RecentEpisodes
				Else
					For i As Integer = subscriptions.Count - 1 To 0 Step -1
						If subscriptions(i).SubscriptionId = subscriptionId Then
							Return subscriptions(i)
						End If
					Next i
					Return Nothing
				End If
			End SyncLock
		End Function

		''' <summary>
		''' The locations "All" and "Recent" return the virtual subscriptions, matching the Urls set
		''' in the shared constructor.
		''' </summary>
		Public Shared Function GetSubscription(ByVal url As Url) As Subscription
			SyncLock resourceLock
				If url.Location = "All" Then
					Return AllUnlistened
				ElseIf url.Location = "Recent" Then
					Return RecentEpisodes
				Else
					For i As Integer = subscriptions.Count - 1 To 0 Step -1
						If subscriptions(i).Url = url Then
							Return subscriptions(i)
						End If
					Next i
				End If
			End SyncLock
			Return Nothing
		End Function

		''' <summary>
		''' Finds the owning subscription by FileId, not by Url.
		''' </summary>
		Public Shared Function GetSubscription(ByVal episode As PodcastEpisode) As Subscription
			SyncLock resourceLock
				Dim id As Integer = episode.FileId
				For i As Integer = subscriptions.Count - 1 To 0 Step -1
					Dim episodes As List(Of PodcastEpisode) = subscriptions(i).Episodes
					For j As Integer = episodes.Count - 1 To 0 Step -1
						If episodes(j).FileId = id Then
							Return subscriptions(i)
						End If
					Next j
				Next i
				Return Nothing
			End SyncLock
		End Function

		''' <summary>
		''' Returns a copy, so callers can iterate while the worker changes the list.
		''' </summary>
		Public Shared Function GetSubscriptions() As List(Of Subscription)
			SyncLock resourceLock
				Return New List(Of Subscription)(subscriptions)
			End SyncLock
		End Function

		''' <summary>
		''' Filters by grouping ignoring case, or takes all when the filter is Nothing, and sorts
		''' with SubscriptionComparer.
		''' </summary>
		Public Shared Function GetSubscriptionsSorted(Optional ByVal groupingFilter As String = Nothing) As List(Of Subscription)
			SyncLock resourceLock
				Dim filteredSubscriptions As New List(Of Subscription)()
				If groupingFilter Is Nothing Then
					filteredSubscriptions.AddRange(subscriptions)
				Else
					For Each subscription As Subscription In subscriptions
						If String.Compare(subscription.FolderGrouping, groupingFilter, StringComparison.OrdinalIgnoreCase) = 0 Then
							filteredSubscriptions.Add(subscription)
						End If
					Next subscription
				End If
				filteredSubscriptions.Sort(New SubscriptionComparer())
				Return filteredSubscriptions
			End SyncLock
		End Function

		''' <summary>
		''' Builds episode lists for display. Header entries are PodcastEpisode objects with an
		''' empty Url that carry the subscription name and id, and are added only when createHeader
		''' is True. An unknown id returns Nothing.
		''' </summary>
		Public Shared Function GetSubscriptionEpisodes(ByVal subscriptionId As Integer, _
													   Optional ByVal groupingFilter As String = Nothing, Optional ByVal mostRecentFirst As Boolean = True, Optional ByVal createHeader As Boolean = True) As List(Of PodcastEpisode)
			SyncLock resourceLock
				If subscriptionId = UnplayedSubscriptionsId Then
					' all new episodes subscription
					Dim mediaList As New List(Of PodcastEpisode)()
					For Each subscription As Subscription In subscriptions
						If groupingFilter Is Nothing OrElse String.Compare(subscription.FolderGrouping, groupingFilter, StringComparison.OrdinalIgnoreCase) = 0 Then
							' A subscription gets a header only once its first newly downloaded
							' episode is found, so subscriptions with none are left out.
							Dim addHeader As Boolean = True
							For Each episode As PodcastEpisode In subscription.EpisodesSorted(mostRecentFirst)
								If episode.NewDownloaded Then
									If addHeader Then
										addHeader = False
										If createHeader Then
											Dim header As New PodcastEpisode()
											header.Url = Url.Empty
											header.SubscriptionId = episode.SubscriptionId
											header(TagCode.Title) = subscription.Name
											mediaList.Add(header)
										End If
									End If
									mediaList.Add(episode)
								End If
							Next episode
						End If
					Next subscription
					Return mediaList
				ElseIf subscriptionId = RecentSubscriptionsId Then
					' recently updated episodes
					Dim allEpisodes As New List(Of PodcastEpisode)()
					' Only episodes dated within 6 x 30 = 180 days of now are shown.
					Dim minUtcTicks As Long = DateTime.UtcNow.Ticks - 6 * 30 * TimeSpan.TicksPerDay
					For Each subscription As Subscription In subscriptions
						If groupingFilter Is Nothing OrElse String.Compare(subscription.FolderGrouping, groupingFilter, StringComparison.OrdinalIgnoreCase) = 0 Then
							For Each episode As PodcastEpisode In subscription.Episodes
								If episode.EpisodeDate.Ticks > minUtcTicks Then
									allEpisodes.Add(episode)
								End If
							Next episode
						End If
					Next subscription
					allEpisodes.Sort(New EpisodeComparer(True))
					If Not mostRecentFirst Then
						allEpisodes.Reverse()
					End If
					Dim mediaList As New List(Of PodcastEpisode)()
					Dim previousSubscriptionId As Integer = Integer.MinValue
					For Each episode As PodcastEpisode In allEpisodes
						' A header is added each time the subscription id changes in the sorted
						' order, so one subscription can get several headers when its episodes are
						' interleaved with others.
						If episode.SubscriptionId <> previousSubscriptionId Then
							previousSubscriptionId = episode.SubscriptionId
							If createHeader Then
								Dim header As New PodcastEpisode()
								header.Url = Url.Empty
								header.SubscriptionId = episode.SubscriptionId
								Dim subscription As Subscription = GetSubscription(episode.SubscriptionId)
								header(TagCode.Album) = If(subscription Is Nothing, Localisation.UnknownValue, subscription.Name)
								mediaList.Add(header)
							End If
						End If
						mediaList.Add(episode)
					Next episode
					Return mediaList
				Else
					Dim subscription As Subscription = GetSubscription(subscriptionId)
					If subscription Is Nothing Then
						Return Nothing
					Else
						' Sorts the stored list in place before taking its sorted view.
						subscription.Episodes.Sort(New EpisodeComparer(False))
						Return subscription.EpisodesSorted(mostRecentFirst)
					End If
				End If
			End SyncLock
		End Function

		''' <summary>
		''' Picks the subscription with the shortest name among those having a downloaded episode,
		''' ties going to the earlier one, and returns the last downloaded episode in its list;
		''' Nothing when nothing is downloaded.
		''' </summary>
		Public Shared Function GetFirstDownloadedEpisode() As PodcastEpisode
			SyncLock resourceLock
				Dim minNameLength As Integer = Integer.MaxValue
				Dim firstEpisode As PodcastEpisode = Nothing
				For Each subscription As Subscription In subscriptions
					If subscription.Name.Length < minNameLength Then
						For Each episode As PodcastEpisode In subscription.Episodes
							If episode.IsDownloaded Then
								firstEpisode = episode
								minNameLength = subscription.Name.Length
							End If
						Next episode
					End If
				Next subscription
				Return firstEpisode
			End SyncLock
		End Function

		''' <summary>
		''' Distinct, sorted non-empty groupings; with none, an empty array is returned.
		''' </summary>
		Public Shared Function GetGroupings() As String()
			SyncLock resourceLock
				Dim groupings As New SortedSet(Of String)()
				For Each subscription As Subscription In subscriptions
					If Not String.IsNullOrEmpty(subscription.FolderGrouping) Then
						groupings.Add(subscription.FolderGrouping)
					End If
				Next subscription
				Dim groupingArray As String() = New String(groupings.Count - 1) {}
				groupings.CopyTo(groupingArray)
				Return groupingArray
			End SyncLock
		End Function

		''' <summary>
		''' Moves an episode into another subscription. If the target has a not-downloaded episode
		''' with the same title (ignoring case), the moved one replaces it in place and takes its
		''' guid, origin, date and, when empty, description. Returns False for the same or an
		''' unknown target, or when the current subscription does not list the episode.
		''' </summary>
		Public Shared Function MoveEpisode(ByVal episode As PodcastEpisode, ByVal targetSubscriptionId As Integer) As Boolean
			If episode.SubscriptionId = targetSubscriptionId Then
				Return False
			End If
			Dim targetSubscription As Subscription = GetSubscription(targetSubscriptionId)
			If targetSubscription Is Nothing Then
				Return False
			End If
			Dim needsInsertion As Boolean
			Dim currentSubscription As Subscription = GetSubscription(episode.SubscriptionId)
			If currentSubscription Is Nothing Then
				needsInsertion = True
				episode.SubscriptionId = targetSubscriptionId
			Else
				needsInsertion = False
				For i As Integer = currentSubscription.Episodes.Count - 1 To 0 Step -1
					If currentSubscription.Episodes(i).FileId = episode.FileId Then
						needsInsertion = True
						currentSubscription.Episodes.RemoveAt(i)
						episode.SubscriptionId = targetSubscriptionId
						For j As Integer = targetSubscription.Episodes.Count - 1 To 0 Step -1
							Dim targetEpisode As PodcastEpisode = targetSubscription.Episodes(j)
							If targetEpisode.IsDownloaded = False AndAlso String.Compare(targetEpisode(TagCode.Title), episode(TagCode.Title), StringComparison.OrdinalIgnoreCase) = 0 Then
								targetSubscription.Episodes.RemoveAt(j)
								episode.Guid = targetEpisode.Guid
								episode.OriginUrl = targetEpisode.OriginUrl
								episode(TagCode.Origin) = targetEpisode(TagCode.Origin)
								episode.EpisodeDate = targetEpisode.EpisodeDate
								episode(TagCode.EpisodeDate) = targetEpisode(TagCode.EpisodeDate)
								If episode(TagCode.EpisodeDescription).Length = 0 Then
									episode(TagCode.EpisodeDescription) = targetEpisode(TagCode.EpisodeDescription)
								End If
								targetSubscription.Episodes.Insert(j, episode)
								Return True
							End If
						Next j
						Exit For
					End If
				Next i
			End If
			If needsInsertion Then
				' Inserts after the last episode dated on or after the moved one, e.g. dates May,
				' Mar, Jan with a Feb episode give May, Mar, Feb, Jan; when none qualifies it is
				' appended at the end.
				For i As Integer = targetSubscription.Episodes.Count - 1 To 0 Step -1
					If targetSubscription.Episodes(i).EpisodeDate >= episode.EpisodeDate Then
						targetSubscription.Episodes.Insert(i + 1, episode)
						Return True
					End If
				Next i
				targetSubscription.Episodes.Add(episode)
				Return True
			End If
			Return needsInsertion
		End Function

		''' <summary>
		''' Moves a downloaded file to its target path unless a file is already there, updating the
		''' guid, Urls and cache; errors are ignored and leave the episode unchanged.
		''' </summary>
		Private Shared Sub OrganiseEpisode(ByVal subscription As Subscription, ByVal episode As PodcastEpisode)
			Dim targetUrl As Url = GetEpisodeTargetUrl(subscription, episode)
			Try
				If Not Win32.NativeIO.File.Exists(targetUrl) Then
					MassStorage.MoveFile(episode.Url, targetUrl)
					FileManager.RemoveFromCache(episode)
					episode.Guid = targetUrl
					episode.Url = targetUrl
					episode.DownloadUrl = targetUrl
					FileManager.UpdateCache(episode)
				End If
			Catch
			End Try
		End Sub

		''' <summary>
		''' Attaches a library file to a subscription. It tries the file's subscription tag, then an
		''' album matching a subscription name, then a matching episode title, and otherwise creates
		''' a subscription. It replaces a same-titled episode or appends, saves and refreshes.
		''' </summary>
		Public Shared Function LinkFile(ByVal file As MediaFile, Optional ByVal subscription As Subscription = Nothing, Optional ByVal disableAutoOrganise As Boolean = False) As PodcastEpisode
			Dim subscriptionsList As List(Of Subscription) = GetSubscriptions()
			Dim existingEpisode As PodcastEpisode = GetEpisode(file.Url)
			' A file already listed is moved when a subscription is given, or returned as is when
			' it belongs to a subscription with a feed Url.
			If existingEpisode IsNot Nothing Then
				If subscription IsNot Nothing Then
					MoveEpisode(existingEpisode, subscription.SubscriptionId)
					Return existingEpisode
				End If
				Dim existingSubscription As Subscription = GetSubscription(existingEpisode)
				If existingSubscription IsNot Nothing AndAlso existingSubscription.Url.IsEmpty = False Then
					Return existingEpisode
				End If
			End If
			Dim title As String = file(TagCode.Title)
			Dim index As Integer = -1
			Dim subscriptionUrl As New Url(file(TagCode.PodcastSubscription))
			If subscription Is Nothing AndAlso subscriptionUrl.IsEmpty = False Then
				subscription = GetSubscription(subscriptionUrl)
			End If
			If subscription Is Nothing Then
				Dim album As String = file(TagCode.Album)
				If album.Length > 0 Then
					For i As Integer = 0 To subscriptionsList.Count - 1
						If String.Compare(subscriptionsList(i).Name, album, StringComparison.OrdinalIgnoreCase) = 0 Then
							subscription = subscriptionsList(i)
							Exit For
						End If
					Next i
				End If
				If subscription Is Nothing Then
					For i As Integer = 0 To subscriptionsList.Count - 1
						For Each subscriptionEpisode As PodcastEpisode In subscriptionsList(i).Episodes
							If String.Compare(subscriptionEpisode(TagCode.Title), title, StringComparison.OrdinalIgnoreCase) = 0 Then
								subscription = subscriptionsList(i)
								Exit For
							End If
						Next subscriptionEpisode
						If subscription IsNot Nothing Then
							Exit For
						End If
					Next i
				End If
				If subscription Is Nothing Then
					If subscriptionUrl.IsEmpty Then
						' Files without a subscription Url share one subscription with an empty
						' Url, created on first need; its empty Url means refreshes skip it.
						subscription = GetSubscription(Url.Empty)
						If subscription Is Nothing Then
							subscription = New Subscription()
							subscription.Name = Localisation.GetTranslation("Main.msg.UnkSubsc", "Unknown Subscription")
							subscription.Description = Localisation.GetTranslation("Main.msg.Epnatosub", "Episodes not assigned to a subscription")
							subscription.Genre = "Various"
						End If
						subscription.LastChecked = DateTime.Now
					Else
						subscription = New Subscription()
						subscription.Url = subscriptionUrl
						subscription.Name = If(Not file.AlbumHasValue, subscriptionUrl.Host, file(TagCode.Album))
					End If
					' Created subscriptions never download or prune automatically.
					subscription.IsCustomisedPolicy = True
					subscription.NewDownloadPolicy = SubscriptionDownloadPolicy.DoNothing
					subscription.Keep = SubscriptionKeepOption.AllEpisodes
				Else
					subscriptionUrl = subscription.Url
					If existingEpisode IsNot Nothing Then
						MoveEpisode(existingEpisode, subscription.SubscriptionId)
						Return existingEpisode
					End If
				End If
			End If
			If subscription.Url.IsEmpty = False Then
				file(TagCode.PodcastSubscription) = CStr(subscription.Url)
				For i As Integer = 0 To subscription.Episodes.Count - 1
					If String.Compare(subscription.Episodes(i)(TagCode.Title), title, StringComparison.OrdinalIgnoreCase) = 0 Then
						index = i
						Exit For
					End If
				Next i
			End If
			Dim episode As New PodcastEpisode(subscription, file)
			If index = (-1) Then
				subscription.Episodes.Add(episode)
			Else
				' Replacing a same-titled episode keeps its date, so its position in date order is
				' kept.
				episode.EpisodeDate = subscription.Episodes(index).EpisodeDate
				subscription.Episodes(index) = episode
			End If
			FileManager.UpdateCache(episode)
			Save(subscription, True)
			Return episode
		End Function

		''' <summary>
		''' Removes every episode with the file's Url from all subscriptions and saves only if
		''' something was removed.
		''' </summary>
		Public Shared Sub UnlinkFile(ByVal file As MediaFile)
			SyncLock resourceLock
				Dim hasRelinquishEpisodes As Boolean = False
				For Each subscription As Subscription In subscriptions
					For i As Integer = subscription.Episodes.Count - 1 To 0 Step -1
						If subscription.Episodes(i).Url = file.Url Then
							hasRelinquishEpisodes = True
							subscription.Episodes.RemoveAt(i)
						End If
					Next
				Next
				If hasRelinquishEpisodes Then
					SaveSubscriptionsFile()
				End If
			End SyncLock
		End Sub

		''' <summary>
		''' Swaps in value for the first episode with sourceUrl, carrying over its DateAdded;
		''' returns Nothing when none matches.
		''' </summary>
		Public Shared Function ReplaceEpisode(ByVal sourceUrl As Url, ByVal value As PodcastEpisode) As PodcastEpisode
			SyncLock resourceLock
				For Each subscription As Subscription In subscriptions
					For i As Integer = 0 To subscription.Episodes.Count - 1
						Dim currentEpisode As PodcastEpisode = subscription.Episodes(i)
						If currentEpisode.Url = sourceUrl Then
							value.DateAdded = currentEpisode.DateAdded
							subscription.Episodes(i) = value
							Return value
						End If
					Next
				Next
				Return Nothing
			End SyncLock
		End Function

#End Region

		Private NotInheritable Class SubscriptionComparer
			Inherits Comparer(Of Subscription)
			''' <summary>
			''' When the podcasts panel setting to sort listened last is on, subscriptions with
			''' newly downloaded episodes come first; otherwise, or as a tie-break, names are
			''' compared ignoring case.
			''' </summary>
			Public Overrides Function Compare(ByVal subscription1 As Subscription, ByVal subscription2 As Subscription) As Integer
				If MusicBee.Settings.PanelConfiguration.PodcastsPanel.SortListenedLast Then
					Dim hasNewEpisodes1 As Boolean = subscription1.NewDownloadedCount > 0
					Dim hasNewEpisodes2 As Boolean = subscription2.NewDownloadedCount > 0
					If hasNewEpisodes1 AndAlso hasNewEpisodes2 = False Then
						Return -1
					End If
					If hasNewEpisodes1 = False AndAlso hasNewEpisodes2 Then
						Return 1
					End If
				End If
				Return String.Compare(subscription1.Name, subscription2.Name, StringComparison.OrdinalIgnoreCase)
			End Function
		End Class

	End Class
End Namespace
