' Implements the plugin's library, podcast and player calls. Library queries build a list of media
' files from a smart playlist definition, a "domain=" keyword or Chr(0)-separated field=value
' conditions. Lookup tables group the files in libraryFiles by key tags into libraryCount or
' libraryLookup, which are read back later by key. Podcast calls depend on the subscription query
' running first, because it creates cachedEpisodes, which later calls check and fill. Most player
' calls run their action on the UI thread through MusicBeeApplication.Invoke and return False when
' that throws.
Imports System.Text
Imports System.Runtime.InteropServices

Imports MusicBee.Media
Imports MusicBee.Settings

Partial Friend Class Plugin

	#Region "Plugin_Library"

	''' <summary>
	''' Returns the matching files, or Nothing when a condition has no "=", when a field name
	''' doesn't parse, or when anything throws. A null or empty query, "domain=Library", or a query
	''' whose only condition is groupBy leaves files unset, so the whole cache is returned.
	''' </summary>
	Private Function Library_QueryGetFiles(query As String) As List(Of MediaFile)

		Try

			Dim files As List(Of MediaFile) = Nothing
			Dim groupByAlbum As Boolean = False

			If Not String.IsNullOrEmpty(query) Then

				' A query starting with "<" is parsed as a smart playlist definition and evaluated
				' against the music library.
				If query.StartsWith("<") Then
					Dim pl As New SmartPlaylist() With {.FileSource = FileSources.MusicLibrary}
					pl.Parse(query)
					files = pl.GetFiles(SortOrder.None)

				ElseIf String.Compare(query, "domain=Music+AudioBooks+Inbox", StringComparison.OrdinalIgnoreCase) = 0 Then
					files = FileManager.GetLibraryFiles(True)
					' Each virtual file is replaced by a clone whose URL gets "#index#", with the
					' index being TrackNo - 1. For example, track 3 becomes "...#2#".
					For i As Integer = 0 To files.Count - 1
						If files(i).IsVirtualFile Then
							Dim f As MediaFile = files(i).Clone()
							f.Url &= "#" & (f.TrackNo - 1) & "#"
							files(i) = f
						End If
					Next

				ElseIf String.Compare(query, "domain=Radio", StringComparison.OrdinalIgnoreCase) = 0 Then
					files = Library.GetFiles(MediaCategory.Radio, False)

				ElseIf String.Compare(query, "domain=SelectedFiles", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(query, "domain=DisplayedFiles", StringComparison.OrdinalIgnoreCase) = 0 Then
					files = New List(Of MediaFile)
					' Runs on the UI thread. Both domains take this path: the selection is read
					' first, and the displayed files are used only when nothing is selected and no
					' mini player is open.
					MusicBeeApplication.Invoke(Sub()
						Me.GetSelectedFiles(files)
						If files.Count = 0 AndAlso MusicBeeApplication.MiniPlayer Is Nothing Then Me.GetDisplayedFiles(files)
					End Sub)

				ElseIf String.Compare(query, "domain=Library", StringComparison.OrdinalIgnoreCase) = 0 Then

				Else
					' libraryLookupIsSimilar is a shared field that the lookup table functions
					' also read. The 8 characters removed are the "similar:" prefix.
					libraryLookupIsSimilar = query.StartsWith("similar:", StringComparison.OrdinalIgnoreCase)
					If libraryLookupIsSimilar Then query = query.Substring(8)

					Dim queryconds As New List(Of QueryCondition)
					' Conditions are separated by Chr(0), each written as field=value. For
					' example, "artist=Abba" & Chr(0) & "groupBy=Album" yields one Artist
					' condition and sets groupByAlbum. The "=" test runs first, so a bare word
					' aborts the whole query.
					For Each cond As String In query.Split({Chr(0)})
						Dim equalsPos As Integer = cond.IndexOf("="c)
						If equalsPos = -1 Then
							Return Nothing
						ElseIf String.Compare(cond, "groupBy=Album", StringComparison.OrdinalIgnoreCase) = 0 Then
							groupByAlbum = True
						Else

							Dim code As TagCode
							If Not Fields.TryParse(cond.Substring(0, equalsPos), code) Then Return Nothing

							' The mapping to people fields applies only to exact queries. Similar
							' mode keeps the plain fields because it compares by substring.
							If Not libraryLookupIsSimilar Then
								' convert these fields to people fields where possible to speed up filtering
								Select Case code
									Case TagCode.Artist
										code = TagCode.ArtistPeople
									Case TagCode.Composer
										code = TagCode.ComposerPeople
									Case TagCode.Genre
										code = TagCode.GenreSplits
								End Select
							End If

							' In similar mode the value is normalised with
							' GetSimilarComparableString, so it can be matched against tags
							' normalised the same way.
							queryconds.Add(New QueryCondition(code, If(libraryLookupIsSimilar, StringHelper.GetSimilarComparableString(cond.Substring(equalsPos + 1)), cond.Substring(equalsPos + 1))))
						End If
					Next

					If queryconds.Count > 0 Then
						files = New List(Of MediaFile)
						Dim conditions As QueryCondition() = queryconds.ToArray()

						' Similar mode scans every cached file with substring matching and does no
						' media or library filter. Exact mode runs a Query over the cached files
						' and keeps only media files that are in some library.
						If libraryLookupIsSimilar Then
							FileManager.ProcessCachedFiles(Sub(cachedFiles)
								For Each f As MediaFile In cachedFiles
									Dim matched As Boolean = True
									For Each cond In conditions
										' A file is skipped as soon as any condition is not contained
										' in its tag, compared the same normalised way.
										If Not StringHelper.GetSimilarComparableString(f(cond.Field)).Contains(cond.CompareTo1) Then matched = False : Exit For
									Next
									If matched Then files.Add(f)
								Next
							End Sub)
						Else
							Dim libraryQuery As New Query(conditions)
							For Each f As MediaFile In FileManager.GetFiles(libraryQuery, FileManager.GetCachedFiles())
								If f.IsMediaFile AndAlso f.IsInAnyLibrary Then files.Add(f)
							Next
						End If
					End If

				End If
			End If

			' Fallback for every case that produced no list: a copy of all cached files.
			If files Is Nothing Then
				files = New List(Of MediaFile)
				FileManager.ProcessCachedFiles(Sub(cachedFiles) files.AddRange(cachedFiles))
			End If

			' The loop runs backwards so RemoveAt doesn't shift indexes not yet visited. Split
			' pieces are appended past the current index, so they are never revisited. Each
			' piece's location gets its zero-based position as "#j#".
			If groupByAlbum Then
				' loop explode virtual files
				For i As Integer = files.Count - 1 To 0 Step -1
					If files(i).IsVirtualFile Then

						Dim splitFiles As List(Of MediaFile) = CueSheetManager.GetSplitFiles(files(i))
						files.RemoveAt(i)

						For j As Integer = 0 To splitFiles.Count - 1
							splitFiles(j).Url.Location &= "#" & j & "#"
						Next

						files.AddRange(splitFiles)
					End If
				Next
				' ensure track sort order after split
				files.Sort(New AlbumTrackComparer(files, New TagCode() {}))
			End If

			Return files

		Catch
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' The unmanaged wrapper returns a Marshal.StringToHGlobalUni copy, which the receiver must
	''' release with Marshal.FreeHGlobal. A Nothing result becomes IntPtr.Zero.
	''' </summary>
	Private Function Library_QueryGetNextFile_Unmanaged() As IntPtr
		Return Marshal.StringToHGlobalUni(Library_QueryGetNextFile_Managed())
	End Function
	Private Function Library_QueryGetNextFile_Managed() As String
		Try
			' The index is advanced before it is read, so it must start at -1 for the first call
			' to return the first file. Past the end the list is dropped; later calls throw inside
			' the Try and return Nothing.
			libraryFileIndex += 1
			If libraryFileIndex >= libraryFiles.Count Then
				libraryFiles = Nothing
				Return Nothing
			Else
				Return libraryFiles(libraryFileIndex).Url.ToString()
			End If
		Catch
		End Try
		Return Nothing
	End Function

	Private Function Library_QueryGetAllFiles_Unmanaged() As IntPtr
		Return Marshal.StringToHGlobalUni(Library_QueryGetAllFiles_Managed())
	End Function
	''' <summary>
	''' Every URL is followed by Chr(0), so two files give "a" &amp; Chr(0) &amp; "b" &amp; Chr(0).
	''' The list is released afterwards; if it is already Nothing, the caught exception yields
	''' Nothing.
	''' </summary>
	Private Function Library_QueryGetAllFiles_Managed() As String
		Try
			Dim sb As New StringBuilder(1024 * 64)

			For i As Integer = 0 To libraryFiles.Count - 1
				sb.Append(libraryFiles(i).Url.ToString())
				sb.Append(Chr(0))
			Next

			libraryFiles = Nothing
			Return sb.ToString()
		Catch

		End Try
		Return Nothing
	End Function

	Private Function Podcasts_QuerySubscriptions_Managed(query As String, ByRef ids As String()) As Boolean

		Dim subscriptions As List(Of Subscription) = SubscriptionManager.GetSubscriptionsSorted(Nothing)
		' The array holds the subscription count plus two entries: the two fixed feeds first, then
		' the sorted subscriptions starting at index 2.
		Dim output(0 To 1 + 1 + subscriptions.Count - 1) As String
		output(0) = CStr(SubscriptionManager.AllUnlistened.Url)     ' not sticking to alphabetical sort order with this
		output(1) = CStr(SubscriptionManager.RecentEpisodes.Url)    ' constant records as first items might assist a little
		For i As Integer = 0 To subscriptions.Count - 1
			output(2 + i) = CStr(subscriptions(i).Url)
		Next

		ids = output

		' Creating a fresh case-insensitive cache here is what lets the per-subscription calls
		' below succeed; until it exists they return False.
		cachedEpisodes = New Dictionary(Of String, PodcastEpisode())(StringComparer.OrdinalIgnoreCase)
		Return True

	End Function
	''' <summary>
	''' Fills six fields in fixed order: url, name, folder grouping, genre, description and new
	''' downloaded count.
	''' </summary>
	Private Function Podcasts_GetSubscription_Managed(id As String, ByRef subscriptionData As String()) As Boolean
		Dim podcast As Subscription = SubscriptionManager.GetSubscription(id)
		If podcast Is Nothing OrElse cachedEpisodes Is Nothing Then Return False

		subscriptionData = New String(0 To 5) {
			CStr(podcast.Url),
			podcast.Name,
			podcast.FolderGrouping,
			podcast.Genre,
			podcast.Description,
			podcast.NewDownloadedCount.ToString()
		}
		Return True
	End Function
	''' <summary>
	''' Only artwork index 0 exists. The result depends on the file read returning data.
	''' </summary>
	Private Function Podcasts_GetSubscriptionArtwork_Managed(id As String, index As Integer, ByRef imageData As Byte()) As Boolean
		Dim podcast As Subscription = SubscriptionManager.GetSubscription(id)
		If podcast Is Nothing OrElse podcast.ArtworkUrl.IsEmpty OrElse index <> 0 Then Return False
		imageData = Win32.NativeIO.File.ReadAllBytes(podcast.ArtworkUrl)
		Return imageData IsNot Nothing
	End Function
	Private Function Podcasts_GetSubscriptionEpisodes_Managed(id As String, ByRef urls As String()) As Boolean
		Dim podcast As Subscription = SubscriptionManager.GetSubscription(id)
		If podcast Is Nothing OrElse cachedEpisodes Is Nothing Then Return False

		' The episode array is cached under the same id so that episode index i here matches the
		' i-th URL handed back.
		Dim episodes As List(Of PodcastEpisode) = SubscriptionManager.GetSubscriptionEpisodes(podcast.SubscriptionId, Nothing, True, False)

		Dim newUrls As String()
		ReDim newUrls(0 To episodes.Count - 1)
		For i As Integer = 0 To episodes.Count - 1
			newUrls(i) = CStr(episodes(i).Url)
		Next

		urls = newUrls
		cachedEpisodes(id) = episodes.ToArray()
		Return True
	End Function
	Private Function Podcasts_GetSubscriptionEpisode_Managed(id As String, index As Integer, ByRef episodeData As String()) As Boolean
		Dim episodes As PodcastEpisode() = Nothing
		' Reads from the array cached by the latest episodes call for this id. Returns False if
		' none is cached or if index is outside 0 to Length - 1.
		If cachedEpisodes Is Nothing OrElse Not cachedEpisodes.TryGetValue(id, episodes) OrElse index < 0 OrElse index >= episodes.Length Then Return False
		Dim episode As PodcastEpisode = episodes(index)

		' Seven fields; the date is formatted with the application's DateTimeFormat setting.
		episodeData = {
			CStr(episode.Url),
			episode(TagCode.Title),
			episode.EpisodeDate.ToString(EnvironmentSettings.DateTimeFormat),
			episode(TagCode.EpisodeDescription),
			episode.Duration.ToString(),
			episode.IsDownloaded.ToString(),
			episode.HasBeenPlayed.ToString()
		}
		Return True

	End Function

	Private Function Library_QuerySimilarArtists_Managed(artistName As String, minimumArtistSimilarityRating As Double) As String
		Dim sb As New StringBuilder(1024 * 4)

		' A minimum rating of zero or less falls back to the AutoDj similarity setting. Names are
		' joined by Chr(0) with no trailing separator.
		For Each artist As String In ArtistManager.Recommendations.GetSimilarArtists(artistName, If(minimumArtistSimilarityRating <= 0, PlayerSettings.AutoDj.MinimumSimilarityRating, minimumArtistSimilarityRating))
			If sb.Length > 0 Then sb.Append(Chr(0))
			sb.Append(artist)
		Next

		Return sb.ToString()

	End Function

	Private Function Library_QueryLookupTable(keyTags As String, valueTags As String, query As String) As Boolean

		' A Nothing keyTags clears both tables and reports success.
		If keyTags Is Nothing Then
			libraryCount = Nothing
			libraryLookup = Nothing
			Return True
		End If

		libraryLookupIsSimilar = keyTags.StartsWith("similar:", StringComparison.OrdinalIgnoreCase)
		If libraryLookupIsSimilar Then keyTags = keyTags.Substring(8)

		' separate keys/values; abort if any cannot be parsed
		Dim keyFields As New List(Of TagCode)
		For Each field As String In keyTags.Split({Chr(0)})
			Dim code As TagCode
			If Not Fields.TryParse(field, code) Then Return False
			keyFields.Add(code)
		Next

		Dim valueFields As New List(Of TagCode)
		' Parsing of value fields stops at "count", so "count" or anything after it selects count
		' mode (no value fields).
		For Each field As String In valueTags.Split({Chr(0)})
			If String.Compare(field, "count", StringComparison.OrdinalIgnoreCase) = 0 Then Exit For
			Dim code As TagCode
			If Not Fields.TryParse(field, code) Then Return False
			valueFields.Add(code)
		Next

		Dim keyTagCodes As TagCode() = keyFields.ToArray()
		Dim valueTagCodes As TagCode() = valueFields.ToArray()

		' Fast path for one Artist key in count mode with a single "artist=" condition. The count
		' comes from library statistics under the name after the 7-character prefix, without
		' scanning files.
		If keyTagCodes.Length = 1 AndAlso keyTagCodes(0) = TagCode.Artist AndAlso valueTagCodes.Length = 0 AndAlso query IsNot Nothing AndAlso query.StartsWith("artist=", StringComparison.OrdinalIgnoreCase) AndAlso query.IndexOf(ChrW(0)) = -1 Then
			libraryCount = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
			Dim artistName As String = query.Substring(7)
			libraryCount.Add(artistName, Library.Stats.ArtistTrackCount(artistName))
			libraryLookup = Nothing
			Return True
		ElseIf Not Library_QueryFiles(query) OrElse libraryFiles.Count = 0 Then
			libraryFiles = Nothing
			Return False
		Else

			' After this step exactly one of the two tables exists, which decides how the getter
			' below reads it.
			If valueTagCodes.Length = 0 Then
				libraryCount = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
				libraryLookup = Nothing
			Else
				libraryLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
				libraryCount = Nothing
			End If

			Dim sb As New StringBuilder(256)
			Dim valueBuilder As New StringBuilder(256)

			For Each file As MediaFile In libraryFiles

				sb.Length = 0
				' The key is the file's key tags joined by Chr(0), normalised in similar mode. For
				' example, Artist and Album keys give "Abba" & Chr(0) & "Arrival".
				For j As Integer = 0 To keyTagCodes.Length - 1
					If j > 0 Then sb.Append(Chr(0))
					sb.Append(file(keyTagCodes(j)))
				Next
				Dim key As String = If(libraryLookupIsSimilar, StringHelper.GetSimilarComparableString(sb.ToString()), sb.ToString())

				' Count mode adds one per file sharing a key, so three tracks of the same album
				' give 3.
				If valueTagCodes.Length = 0 Then

					Dim count As Integer
					If Not libraryCount.TryGetValue(key, count) Then
						libraryCount.Add(key, 1)
					Else
						libraryCount(key) = count + 1
					End If

				Else

					' Multiple value tags are joined by a single Chr(0). A repeated key appends
					' its new value after a double Chr(0), as in v1 & Chr(0) & Chr(0) & v2.
					valueBuilder.Length = 0
					For j As Integer = 0 To valueTagCodes.Length - 1
						If j > 0 Then valueBuilder.Append(Chr(0))
						valueBuilder.Append(file(valueTagCodes(j)))
					Next

					Dim val As String = Nothing
					If Not libraryLookup.TryGetValue(key, val) Then
						libraryLookup.Add(key, valueBuilder.ToString())
					Else
						libraryLookup(key) = val & Chr(0) & Chr(0) & valueBuilder.ToString()
					End If

				End If
			Next

			' The file list is used up by building the table.
			libraryFiles = Nothing
			Return True
		End If

	End Function

	Private Function Library_QueryGetLookupTableValue_Managed(key As String) As String

		' A Nothing key dumps the active table: entries are separated by a double Chr(0), and key
		' and value by a single one. For example, counts give "Abba" & Chr(0) & "2" & Chr(0) &
		' Chr(0) & "Queen" & Chr(0) & "5".
		If key Is Nothing Then
			If libraryCount IsNot Nothing Then
				Dim sb As New StringBuilder(1024 * 4)
				For Each kvp As KeyValuePair(Of String, Integer) In libraryCount
					If sb.Length > 0 Then
						sb.Append(Chr(0))
						sb.Append(Chr(0))
					End If
					sb.Append(kvp.Key)
					sb.Append(Chr(0))
					sb.Append(kvp.Value.ToString())
				Next
				Return sb.ToString()
			ElseIf libraryLookup Is Nothing Then
				Return Nothing
			Else
				Dim sb As New StringBuilder(1024 * 4)
				For Each kvp As KeyValuePair(Of String, String) In libraryLookup
					If sb.Length > 0 Then
						sb.Append(Chr(0))
						sb.Append(Chr(0))
					End If
					sb.Append(kvp.Key)
					sb.Append(Chr(0))
					sb.Append(kvp.Value)
				Next
				Return sb.ToString()
			End If
		Else
			' A single key is normalised the same way the table was built. The result is Nothing
			' when the key is absent or no table exists.
			If libraryLookup IsNot Nothing Then
				Dim val As String = Nothing
				If libraryLookup.TryGetValue(If(libraryLookupIsSimilar, StringHelper.GetSimilarComparableString(key), key), val) Then
					Return val
				End If
			ElseIf libraryCount IsNot Nothing Then
				Dim val As Integer
				If libraryCount.TryGetValue(If(libraryLookupIsSimilar, StringHelper.GetSimilarComparableString(key), key), val) Then
					Return val.ToString()
				End If
			End If
			Return Nothing
		End If

	End Function
	#End Region

	#Region "Plugin_Player"

	Private Function Player_GetPosition() As Integer
		Return Player.Position
	End Function
	Private Function Player_SetPosition(position As Integer) As Boolean
		Try
			MusicBeeApplication.Invoke(Sub()
				Player.SetPosition(position, False, False)
			End Sub)
			Return True
		Catch
		End Try
		Return False
	End Function

	Private Function Player_GetPlayState() As PlayState
		' StoppedTrackFollowing is reported to callers as plain Stopped.
		Return If(Player.PlayState = PlayState.StoppedTrackFollowing, PlayState.Stopped, Player.PlayState)
	End Function

	Private Function Player_GetButtonEnabled(button As Integer) As Boolean
		' Button indexes 0 to 3 map to prior songs, something to play, following songs and play
		' started. Any other index returns Nothing, which as a Boolean is False.
		Select Case button
			Case 0
				Return PlayManager.IsAnyPriorSongs
			Case 1
				Return Player.CurrentMedia IsNot Nothing OrElse PlayManager.NowPlayingListCount > 0 OrElse Player.PlayHasStarted
			Case 2
				Return PlayManager.IsAnyFollowingSongs
			Case 3
				Return Player.PlayHasStarted
		End Select
		Return Nothing
	End Function

	Private Function Player_PlayPause() As Boolean
		' Called directly rather than through Invoke, and always reports success.
		PlayManager.PlayPause(True)
		Return True
	End Function

	Private Function Player_Stop() As Boolean
		Try
			MusicBeeApplication.Invoke(Sub() PlayManager.Stop(-1))
			Return True
		Catch
		End Try
		Return False
	End Function

	Private Function Player_StopAfterCurrent() As Boolean
		' Flips the current flag on each call and always returns True.
		Player.StopAfterCurrent = Not Player.StopAfterCurrent
		Return True
	End Function

	Private Function Player_PlayPreviousTrack() As Boolean
		Try
			MusicBeeApplication.Invoke(Sub() PlayManager.PlayPreviousTrack())
			Return True
		Catch
		End Try
		Return False
	End Function

	Private Function Player_PlayNextTrack() As Boolean
		Try
			MusicBeeApplication.Invoke(Sub() PlayManager.PlayNextTrack())
			Return True
		Catch
		End Try
		Return False
	End Function

	Private Function Player_PlayPreviousAlbum() As Boolean
		Try
			MusicBeeApplication.Invoke(Sub() PlayManager.PlayPreviousAlbum())
			Return True
		Catch
		End Try
		Return False
	End Function

	Private Function Player_PlayNextAlbum() As Boolean
		Try
			MusicBeeApplication.Invoke(Sub() PlayManager.PlayNextAlbum())
			Return True
		Catch
		End Try
		Return False
	End Function

	Private Function Player_QueueRandomTracks(count As Integer) As Integer
		Try
			' Invoke returns the delegate's result as an Object, which is unboxed to the queued
			' count. An exception gives -1.
			Return DirectCast(MusicBeeApplication.Invoke(New QueueRandomTracksDelegate(Function() PlayManager.QueueRandomTracks(count)), New Object() {}), Integer)
		Catch
		End Try
		Return -1
	End Function

	Private Function Player_StartAutoDj() As Boolean
		Try
			MusicBeeApplication.Invoke(Sub() PlayManager.AutoDj.Start(Nothing, False))
			Return True
		Catch
		End Try
		Return False
	End Function

	Private Function Player_EndAutoDj() As Boolean
		Try
			MusicBeeApplication.Invoke(Sub()
					' Turning shuffle off is how AutoDj is ended. When AutoDj is neither enabled
					' nor activated nothing happens, and True is still returned.
					If PlayerSettings.AutoDj.Enabled OrElse PlayManager.AutoDj.Activated Then PlayManager.ToggleShuffle(False)
			End Sub)
			Return True
		Catch
		End Try
		Return False
	End Function

	Private Function Player_GetOutputDevices(ByRef deviceNames As String(), ByRef activeDeviceName As String) As Boolean
		Dim devices As List(Of OutputDevice) = Player.GetActiveSoundDevices()
		' Names keep the device order. activeDeviceName ends as the last active device, or Nothing
		' if none is active.
		ReDim deviceNames(0 To devices.Count - 1)
		activeDeviceName = Nothing
		For i As Integer = 0 To deviceNames.Length - 1
			Dim d As OutputDevice = devices(i)
			deviceNames(i) = d.Name
			If d.IsActive Then activeDeviceName = d.Name
		Next
		Return True
	End Function

	Private Function Player_SetOutputDevice(deviceName As String) As Boolean
		Dim devices As List(Of OutputDevice) = Player.GetActiveSoundDevices()
		Dim found As Boolean = False
		Dim d As OutputDevice = Nothing
		' Matches the first device name case-insensitively. The closure below uses d as left by
		' the loop.
		For i As Integer = 0 To devices.Count - 1
			d = devices(i)
			If String.Compare(deviceName, d.Name, StringComparison.OrdinalIgnoreCase) = 0 Then
				found = True
				Exit For
			End If
		Next
		If Not found Then Return False
		Try
			MusicBeeApplication.Invoke(Sub()
				Player.SetSoundDevice(d.OutputApi, Settings.PlayerSettings.Output.UpnpDeviceName, Settings.PlayerSettings.Output.PluginUrl, d.DeviceNumber, d.Name, MusicBeeApplication.MainWindow.Handle)
			End Sub)
			Return True
		Catch ex As Exception
			' The error is logged, and False is returned to the caller.
			ErrorHandler.LogError(ex)
		End Try
		Return False
	End Function

	Private Function Player_GetVolume() As Single
		Return Player.Volume
	End Function
	Private Function Player_SetVolume(volume As Single) As Boolean
		' The volume is widened to Double for the command argument.
		Return InvokeCommand(ApplicationCommand.PlaybackVolumeGoto, CDbl(volume))
	End Function

	Private Function Player_GetMute() As Boolean
		Return Player.VolumeMute
	End Function
	Private Function Player_SetMute(mute As Boolean) As Boolean
		' Mute is a toggle command, so it is sent only when the requested state differs.
		If mute <> Player.VolumeMute Then Return InvokeCommand(ApplicationCommand.PlaybackVolumeMute)
		Return True
	End Function

	Private Function Player_GetShuffle() As Boolean
		Return PlayManager.ShuffleEnabled
	End Function
	Private Function Player_SetShuffle(shuffle As Boolean) As Boolean
		' The toggle is also sent when AutoDj is enabled or active, even if the shuffle state
		' already matches.
		If shuffle <> PlayManager.ShuffleEnabled OrElse PlayerSettings.AutoDj.Enabled OrElse PlayManager.AutoDj.Activated Then Return InvokeCommand(ApplicationCommand.GeneralToggleShuffle, True)
		Return True
	End Function

	Private Function Player_GetRepeat() As RepeatMode
		Return PlayManager.RepeatMode
	End Function
	Private Function Player_SetRepeat(mode As RepeatMode) As Boolean
		' The toggle command only switches between None and All, so the mode is set on the UI thread.
		MusicBeeApplication.Invoke(New MethodInvoker(Sub() PlayManager.RepeatMode = mode))
		Return True
	End Function

	Private Function Player_GetEqualiserEnabled() As Boolean
		Return PlayerSettings.Dsp.EqualiserEnabled
	End Function
	Private Function Player_SetEqualiserEnabled(enable As Boolean) As Boolean
		' Toggle commands are issued only on a change, so asking for the current state does
		' nothing and returns True.
		If enable <> PlayerSettings.Dsp.EqualiserEnabled Then Return InvokeCommand(ApplicationCommand.GeneralToggleEqualiser)
		Return True
	End Function

	Private Function Player_GetDspEnabled() As Boolean
		Return PlayerSettings.Dsp.DspEnabled
	End Function
	Private Function Player_SetDspEnabled(enable As Boolean) As Boolean
		If enable <> PlayerSettings.Dsp.DspEnabled Then Return InvokeCommand(ApplicationCommand.GeneralToggleDsp)
		Return True
	End Function
	#End Region

	''' <summary>
	''' Add the files selected, or shown, in the active window (MusicBeeApplication.GetFiles).
	''' </summary>
	Private Sub GetSelectedFiles(ByVal files As List(Of MediaFile))
		Dim windowFiles As ItemList(Of MediaFile) = MusicBeeApplication.GetFiles(FileSelectMode.SelectedFiles)
		If windowFiles IsNot Nothing Then files.AddRange(windowFiles)
	End Sub

	''' <summary>
	''' Like GetSelectedFiles but for the displayed files. It appends to the given list without
	''' clearing it, and is called inside the UI-thread Invoke in the query path.
	''' </summary>
	Private Sub GetDisplayedFiles(ByVal files As List(Of MediaFile))
		Dim windowFiles As ItemList(Of MediaFile) = MusicBeeApplication.GetFiles(FileSelectMode.DisplayedFiles)
		If windowFiles IsNot Nothing Then files.AddRange(windowFiles)
	End Sub

End Class
