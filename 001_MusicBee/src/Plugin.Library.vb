' Implements the plugin API's media-library calls: staging and committing tag edits, device
' persistent ids, artwork, lyrics, artist pictures, library queries and sync deltas. Tag and
' artwork edits are made on cloned MediaFile objects under fileUpdateLock. These clones are kept
' in two dictionaries keyed by the parsed URL: pendingFileUpdates, which commit through a cache
' update and a full SaveFile, and pendingCacheUpdates, which save with DisableFileUpdate set.
' Library_SetFileTag stages an edit and Library_CommitTagsToFile later saves the staged copy, adds
' it to changedFiles and unstages it. A staged cache-only copy is promoted to pendingFileUpdates
' when an edit that needs a file update arrives. Library-local persistent ids come from a shared
' counter that is seeded on first use by scanning every cached file.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports MusicBee.Media

Partial Friend Class Plugin

#Region "Media Library"
    ''' <summary>
    ''' Stages one tag change on a cloned MediaFile and returns True once it is staged; nothing is
    ''' saved until Library_CommitTagsToFile runs for the same URL. Returns False for an empty URL,
    ''' a field code outside 0 to 181, a disabled plugin, or a value rejected by the love/ban,
    ''' rating or date cases below.
    ''' </summary>
    Private Function Library_SetFileTag(url As String, field As Integer, value As String) As Boolean
        If String.IsNullOrEmpty(url) OrElse field < 0 OrElse field > 181 OrElse Not Enabled Then Return False
        url = GetParsedUrlString(url)

        SyncLock fileUpdateLock
            ' Picks the staging dictionary. Remote http or https URLs always go to
            ' pendingCacheUpdates. Play count, skip count, last played, love/ban and persistent id
            ' go there too, unless the URL already waits in pendingFileUpdates, in which case they
            ' join that copy so one save carries every edit.
            Dim tagAvailable = True
            If url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse url.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                tagAvailable = False
            ElseIf field = TagCode.FilePlayCount OrElse field = TagCode.FileSkipCount OrElse field = TagCode.FileLastPlayed OrElse field = TagCode.RatingLoveBan OrElse field = TagCode.FilePersistentId Then
                tagAvailable = pendingFileUpdates.ContainsKey(url)
            Else
                ' A custom tag in one of the first 16 slots with no assigned tag id follows the
                ' same rule as the play statistics; every other field forces a file-level update.
                Dim customTagIndex = File.Tagging.CustomTags.GetTagIndex(CType(field, TagCode))
                If customTagIndex <> -1 AndAlso customTagIndex < 16 AndAlso String.IsNullOrEmpty(File.Tagging.CustomTags.AssignedTagId(customTagIndex)) Then tagAvailable = pendingFileUpdates.ContainsKey(url)
            End If

            Dim mediaFile As MediaFile
            If tagAvailable Then
                If pendingCacheUpdates.TryGetValue(url, mediaFile) Then
                    'file was requested/updated after last cache update. We do not want to overwrite it again so move it to the updates collection.
                    pendingCacheUpdates.Remove(url)
                    pendingFileUpdates.Add(url, mediaFile)
                ElseIf Not pendingFileUpdates.TryGetValue(url, mediaFile) Then
                    'check first before calling GetFile to avoid creating a new file object
                    mediaFile = GetFile(url).Clone()
                    pendingFileUpdates.Add(url, mediaFile)
                End If
            ElseIf Not pendingCacheUpdates.TryGetValue(url, mediaFile) Then
                'check first before calling GetFile to avoid creating a new file object
                mediaFile = GetFile(url).Clone()
                pendingCacheUpdates.Add(url, mediaFile)
            End If

            Select Case field
                Case TagCode.Artist
                    ' Setting the artist or composer always clears its people tag, so an old
                    ' multi-person value cannot outlive a new main value.
                    mediaFile.RemoveTag(TagCode.ArtistPeople)
                    mediaFile(TagCode.Artist) = value
                Case TagCode.ArtistPeople
                    ' A value equal to the artist plus a trailing null char holds only the artist,
                    ' so the separate people tag is dropped. Setting the artist always drops it.
                    If String.IsNullOrEmpty(value) OrElse String.Compare(value, mediaFile(TagCode.Artist) & vbNullChar, StringComparison.Ordinal) = 0 Then
                        mediaFile.RemoveTag(TagCode.ArtistPeople)
                    Else
                        mediaFile(TagCode.ArtistPeople) = value
                    End If
                Case TagCode.Composer
                    mediaFile.RemoveTag(TagCode.ComposerPeople)
                    mediaFile(TagCode.Composer) = value
                Case TagCode.ComposerPeople
                    ' Same rule as for ArtistPeople, checked against the composer.
                    If String.IsNullOrEmpty(value) OrElse String.Compare(value, mediaFile(TagCode.Composer) & vbNullChar, StringComparison.Ordinal) = 0 Then
                        mediaFile.RemoveTag(TagCode.ComposerPeople)
                    Else
                        mediaFile(TagCode.ComposerPeople) = value
                    End If
                Case TagCode.Genre
                    'set primary genre
                    Dim genres As String() = StringHelper.GetSplitValues(value)
                    If genres.Length <= 1 Then
                        'no value separators. 
                        mediaFile(TagCode.Genre) = value    'do not trim leading/trailing whitespace
                        mediaFile(TagCode.GenreSplits) = ""    'reset
                    Else
                        mediaFile(TagCode.Genre) = genres(0)
                        mediaFile(TagCode.GenreSplits) = StringHelper.GetCombinedValue(genres, ChrW(0))
                    End If
                Case TagCode.RatingLoveBan
                    ' "l"/"L" and "b"/"B" are stored upper-case and an empty or Nothing value
                    ' clears the state.
                    Select Case value
                        Case "l", "L"
                            mediaFile(TagCode.RatingLoveBan) = "L"
                        Case "b", "B"
                            mediaFile(TagCode.RatingLoveBan) = "B"
                        Case "", Nothing
                            mediaFile(TagCode.RatingLoveBan) = ""
                        ' "Llfm", "Blfm" and "lfm" store nothing themselves. If the current state
                        ' already matches (L, B or empty respectively), the call returns True at
                        ' once. Otherwise the matching now-playing toggle command is invoked and
                        ' any staged cache copy under the file's Url is dropped.
                        Case "Llfm"
                            If mediaFile(TagCode.RatingLoveBan) = "L" Then Return True
                            InvokeCommand(ApplicationCommand.RatingNowPlayingToggleLove)
                            pendingCacheUpdates.Remove(mediaFile.Url)
                        Case "Blfm"
                            If mediaFile(TagCode.RatingLoveBan) = "B" Then Return True
                            InvokeCommand(ApplicationCommand.RatingNowPlayingToggleBan)
                            pendingCacheUpdates.Remove(mediaFile.Url)
                        Case "lfm"
                            If mediaFile(TagCode.RatingLoveBan).Length <= 0 Then Return True
                            InvokeCommand(ApplicationCommand.RatingNowPlayingToggleLove)
                            pendingCacheUpdates.Remove(mediaFile.Url)
                        Case Else
                            ' Any other text returns False, although the clone has already been
                            ' staged above.
                            Return False
                    End Select
                Case TagCode.Rating, TagCode.RatingAlbum
                    'convert from 1-5 scale to 0-100 scale
                    Dim ratingValue As Double
                    ' Worked values: "3.5" becomes 70, and with DisableHalfRatings
                    ' Truncate((70+10)/20)*20 gives 80. "50" lies above 5 so it is kept as 50,
                    ' which becomes 60 with half ratings disabled. An empty value gives -1, which
                    ' skips rounding and is stored as is. Negative text, unparsable text and
                    ' values over 100 return False.
                    If String.IsNullOrEmpty(value) Then
                        ratingValue = -1
                    ElseIf Not Double.TryParse(value, ratingValue) OrElse ratingValue < 0 Then
                        Return False
                    ElseIf ratingValue <= 5 Then
                        ratingValue *= 20
                    ElseIf ratingValue > 100 Then
                        Return False
                    End If

                    If ratingValue <> -1 AndAlso Settings.TaggingSettings.MetaData.DisableHalfRatings Then ratingValue = Math.Truncate((ratingValue + 10) / 20) * 20

                    If field = TagCode.Rating Then
                        mediaFile.Rating = CInt(ratingValue)
                        ' A track rating change flags album ratings for recalculation when
                        ' AutoCalcAlbumRatings is on; an album rating set directly does not raise
                        ' the flag.
                        If Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings Then ratingInvalidated = True
                    Else
                        mediaFile(TagCode.RatingAlbum) = CInt(ratingValue).ToString()
                    End If
                Case TagCode.HasLyrics
                    ' Only the exact text "MarkNoLyrics", in any case, disables lyrics search; any
                    ' other value, empty included, turns it back on.
                    mediaFile.IsLyricsSearchDisabled = String.Compare(value, "MarkNoLyrics", StringComparison.OrdinalIgnoreCase) = 0
                Case TagCode.Lyrics
                    ' Existing lyric flags are kept and only the flag for the new kind is raised,
                    ' so writing unsynced lyrics leaves a synced flag set. MP3 files keep synced
                    ' text in the SynchronisedLyrics tag, while other codecs hold both kinds in
                    ' the Lyrics tag.
                    Dim hasUnsyncLyrics = mediaFile.HasUnsynchedLyrics
                    Dim hasSyncLyrics = mediaFile.HasSynchedLyrics

                    Dim valueContainsSyncedLyrics = Lyrics.IsSynchronisedLyrics(value)
                    'update lyrics tag
                    If valueContainsSyncedLyrics Then
                        hasSyncLyrics = True
                    Else
                        hasUnsyncLyrics = True
                    End If

                    If File.GetCodecFromUrl(mediaFile.Url) <> FileCodec.Mp3 Then
                        mediaFile(TagCode.Lyrics) = value
                    Else
                        mediaFile(If(valueContainsSyncedLyrics, TagCode.SynchronisedLyrics, TagCode.Lyrics)) = value
                    End If
                    mediaFile.SetHasLyrics(hasUnsyncLyrics, hasSyncLyrics)
                Case TagCode.FilePlayCount
                    ' The counts are UShort, so text that does not parse or exceeds 65535 leaves
                    ' 0, because TryParse writes zero on failure, and the call still returns True.
                    UShort.TryParse(value, mediaFile.PlayCount)
                Case TagCode.FileSkipCount
                    UShort.TryParse(value, mediaFile.SkipCount)
                Case TagCode.FileLastPlayed
                    ' Dates return the parse result, so unparsable text gives False after TryParse
                    ' has written DateTime.MinValue into the field.
                    Return Date.TryParse(value, mediaFile.DateLastPlayed)
                Case TagCode.FileDateAdded
                    Return Date.TryParse(value, mediaFile.DateAdded)
                Case TagCode.EpisodeDate
                    ' The raw text is stored for every file; podcast episodes also receive the
                    ' parsed date, and a failed parse there does not change the result.
                    mediaFile(TagCode.EpisodeDate) = value
                    Dim episode = TryCast(mediaFile, PodcastEpisode)
                    If episode IsNot Nothing Then Date.TryParse(value, episode.EpisodeDate)
                Case Else
                    mediaFile(CType(field, TagCode)) = value
            End Select
        End SyncLock

        ' Assigning to the function name sets the return value for every path that did not return
        ' earlier.
        Library_SetFileTag = True
    End Function

    ''' <summary>
    ''' idType 0 asks for the library-local id (entry prefix ChrW(255)) and allocates one when it is
    ''' absent. Types 1 to 16 only read the entry with that prefix character. Other types, or a URL
    ''' that FileManager does not hold, give Nothing.
    ''' </summary>
    Private Function Library_GetDevicePersistentId_Managed(url As String, idType As Integer) As String
        If idType = 0 Then
            SyncLock nextPersistentIdLock
                ' -1 marks the counter as unseeded; the first call scans all cached files. The
                ' lock keeps two callers from seeding at the same time or receiving the same
                ' number.
                If nextPersistantId = -1 Then FileManager.ProcessCachedFiles(AddressOf Library_GetDevicePersistentId_Processor)

                Dim file As MediaFile = Nothing
                If FileManager.TryGetFile(GetParsedUrlString(url), file) Then
                    Dim persistentId = file(TagCode.FilePersistentId)
                    If persistentId.Length > 0 Then
                        For Each id As String In persistentId.Split(ChrW(0))
                            If id.StartsWith(ChrW(255)) Then Return id.Substring(1)
                        Next
                    End If
                    Dim uid = nextPersistantId.ToString()
                    nextPersistantId += 1
                    ' The new id is written straight onto the file object from
                    ' FileManager.TryGetFile, not through the staging dictionaries, and the cache
                    ' is marked dirty so the id persists without a commit. Example: counter 13 and
                    ' tag ChrW(2)&"abc" return "13" and leave ChrW(2)&"abc" NUL ChrW(255)&"13".
                    file(TagCode.FilePersistentId) = GetPersistentIdTagValue(persistentId, 255, uid)
                    FileManager.SetCacheDirty(True)
                    Return uid
                End If
            End SyncLock
        ElseIf 0 < idType AndAlso idType <= 16 Then
            Dim persistentId = Library_GetFileTag_Managed(url, TagCode.FilePersistentId)
            If Not String.IsNullOrEmpty(persistentId) Then
                For Each id As String In persistentId.Split(ChrW(0))
                    If id.StartsWith(ChrW(idType)) Then Return id.Substring(1)
                Next
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Only device types 1 to 16 can be set; the library-local type is assigned solely by
    ''' Library_GetDevicePersistentId_Managed. The rebuilt tag goes through Library_SetFileTag,
    ''' which stages FilePersistentId in pendingCacheUpdates unless the file already waits in
    ''' pendingFileUpdates.
    ''' </summary>
    Private Function Library_SetDevicePersistentId_Managed(url As String, idType As Integer, idValue As String) As Boolean
        If idType >= 1 AndAlso idType <= 16 Then
            Return Library_SetFileTag(url, TagCode.FilePersistentId, GetPersistentIdTagValue(Library_GetFileTag_Managed(url, TagCode.FilePersistentId), idType, idValue))
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Replaces or adds the entry for one type in a NUL-separated list whose entries begin with
    ''' their type character. Example: ChrW(1)&amp;"abc" NUL ChrW(2)&amp;"def" with type 1 and "xyz"
    ''' drops the old type-1 entry and returns ChrW(2)&amp;"def" NUL ChrW(1)&amp;"xyz". An empty tag
    ''' gives just ChrW(1)&amp;"xyz".
    ''' </summary>
    Private Function GetPersistentIdTagValue(tagIdValue As String, idType As Integer, idValue As String) As String
        idValue = ChrW(idType) & idValue
        If Not String.IsNullOrEmpty(tagIdValue) Then
            Dim idsString = ""
            For Each id As String In tagIdValue.Split(ChrW(0))
                If Not id.StartsWith(ChrW(idType)) Then
                    If idsString.Length = 0 Then
                        idsString = id
                    Else
                        idsString = idsString & vbNullChar & id
                    End If
                End If
            Next
            If idsString.Length > 0 Then idValue = idsString & vbNullChar & idValue
        End If
        Return idValue
    End Function

    ''' <summary>
    ''' Maps each requested id to the URL of the cached file that carries it, with type 0 searched
    ''' under prefix 255. values gets one slot per ids entry and stays Nothing where no file
    ''' matched. If two files hold the same id, the one scanned last wins. Returns False only for a
    ''' type outside 0 to 16.
    ''' </summary>
    Private Function Library_FindDevicePersistentId_Managed(idType As Integer, ids As String(), ByRef values As String()) As Boolean
        If idType >= 0 AndAlso idType <= 16 Then
            If idType = 0 Then idType = 255
            Dim idLookup As New HashSet(Of String)(StringComparer.Ordinal)
            For i = 0 To ids.Length - 1
                idLookup.Add(ids(i))
            Next
            Dim results As New Dictionary(Of String, String)(StringComparer.Ordinal)

            FileManager.ProcessCachedFiles(Sub(cachedFiles)
                                               For Each file As MediaFile In cachedFiles
                                               For Each id As String In file(TagCode.FilePersistentId).Split(ChrW(0))
                                                   Dim idString As String = ChrW(idType)
                                                   If id.StartsWith(idString) Then
                                                       Dim curId = id.Substring(idString.Length)
                                                       If idLookup.Contains(curId) Then
                                                           results(curId) = file.Url
                                                           ' Exit For leaves only the inner loop, so each file
                                                           ' contributes at most its first matching entry and
                                                           ' the scan moves on to the next file.
                                                           Exit For
                                                       End If
                                                   End If
                                               Next
                                               Next
                                           End Sub)

            ReDim values(ids.Length - 1)
            For Each pair In results
                ' Array.IndexOf returns the first position, so an id listed twice in ids fills
                ' only its first slot.
                Dim index = Array.IndexOf(ids, pair.Key)
                If index <> -1 Then values(index) = pair.Value
            Next
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Saves whatever Library_SetFileTag or artwork calls staged for the URL, file-level copies
    ''' first. Returns False when the plugin is disabled, the URL is empty or the save throws.
    ''' </summary>
    Private Function Library_CommitTagsToFile(url As String) As Boolean
        url = GetParsedUrlString(url)

        If Not (Enabled AndAlso Not String.IsNullOrEmpty(url)) Then Return False
        SyncLock fileUpdateLock
            Dim file As MediaFile
            If pendingFileUpdates.TryGetValue(url, file) Then
                Try
                    ' The cache is updated before the file is written, and the file's playing
                    ' state is passed so the save can account for a track in use.
                    FileManager.UpdateCache(file)
                    FileManager.SaveFile(New FileSaveInformation(file, -1, False), Player.IsFilePlaying(file, True))
                    changedFiles.Add(file)
                    pendingFileUpdates.Remove(url)
                    Return True
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                    Return False
                End Try
            End If

            If pendingCacheUpdates.TryGetValue(url, file) Then
                Try
                    ' Cache-only copies are saved with DisableFileUpdate set and without the
                    ' playing check; their failures return False without logging and the copy
                    ' stays staged.
                    FileManager.SaveFile(New FileSaveInformation(file, -1, False) With {.DisableFileUpdate = True}, False)
                    changedFiles.Add(file)
                    pendingCacheUpdates.Remove(url)
                    Return True
                Catch
                    Return False
                End Try
            End If
        End SyncLock
        ' A URL with nothing staged counts as success.
        Return True
    End Function

    ''' <summary>
    ''' Category codes: 0 Music, 1 AudioBook, 4 Inbox. The file must exist, and the returned URL is
    ''' the one after any move, since MoveToLibrary hands back the moved file.
    ''' </summary>
    Private Function Library_AddFileToLibrary(url As String, category As Integer) As String
        Dim file = GetFile(GetParsedUrlString(url))
        ' Codes 2 and 3 pass this range check but match no case, so the file stays where it is and
        ' its current URL is returned.
        If 0 <= category AndAlso category <= 4 AndAlso file.Exists Then
            Select Case category
                Case 0
                    If file.Category <> MediaCategory.Music Then
                        ' forceReload is raised only when a file actually changes category.
                        forceReload = True
                        file = FileManager.MoveToLibrary(MediaCategory.Music, file, False, Nothing)
                    End If
                Case 1
                    If file.Category <> MediaCategory.AudioBook Then
                        forceReload = True
                        file = FileManager.MoveToLibrary(MediaCategory.AudioBook, file, False, Nothing)
                    End If
                Case 4
                    If file.Category <> MediaCategory.Inbox Then
                        forceReload = True
                        file = FileManager.MoveToLibrary(MediaCategory.Inbox, file, False, Nothing)
                    End If
            End Select

            Return file.Url.ToString()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares the caller's list of URLs with a library category (0 Music, 1 AudioBook, 4 Inbox, 5
    ''' all) and returns False for any other code. Example: caller {a, b}, library {b, c}, b
    ''' modified on or after updatedSince gives added {c}, updated {b} and deleted {a}. A Nothing
    ''' list makes every library file added and nothing deleted.
    ''' </summary>
    Private Function Library_GetSyncDelta(cachedFiles As String(), updatedSince As Date, categories As Integer, ByRef addedFiles As String(), ByRef updatedFiles As String(), ByRef deletedFiles As String()) As Boolean
        Dim files As List(Of MediaFile) = Nothing
        Select Case categories
            Case 0
                files = Library.GetFiles(MediaCategory.Music, False)
            Case 1
                files = Library.GetFiles(MediaCategory.AudioBook, False)
            Case 4
                files = Library.GetFiles(MediaCategory.Inbox, False)
            Case 5
                files = Library.GetFiles(False)
            Case Else
                Return False
        End Select

        Dim added = New List(Of String)()
        Dim updated = New List(Of String)()
        Dim deleted = New List(Of String)()

        ' The caller's strings are converted to Url as they are added; both lookup sets ignore
        ' case, so URLs differing only in case count as the same file.
        Dim cache = New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
        If cachedFiles IsNot Nothing Then
            For i = 0 To cachedFiles.Length - 1
                cache.Add(cachedFiles(i))
            Next
        End If

        Dim filesIndex = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each mf In files
            If Not cache.Contains(mf.Url) Then
                added.Add(mf.Url)
            ElseIf mf.DateModified >= updatedSince Then
                updated.Add(mf.Url)
            End If
            filesIndex.Add(mf.Url.ToString())
        Next

        If cachedFiles IsNot Nothing Then
            For i = 0 To cachedFiles.Length - 1
                If Not filesIndex.Contains(cachedFiles(i)) Then deleted.Add(cachedFiles(i))
            Next
        End If

        addedFiles = added.ToArray()
        updatedFiles = updated.ToArray()
        deletedFiles = deleted.ToArray()
        Return True
    End Function

    Private Function Library_GetArtistPicture_Managed(artistName As String, fadingPercent As Integer, fadingColor As Integer) As String
        ' The second argument is True only when fadingPercent is -1.
        Dim url As Url = ArtistManager.Backdrops.GetPictureUrl(artistName, fadingPercent = -1, Nothing)
        If Not url.IsEmpty Then
            ' Both 0 and -1 return the source picture URL unchanged; only a positive percentage
            ' produces a faded copy.
            If fadingPercent <= 0 Then Return url.ToString()

            ' One temp file is allocated on first use and reused afterwards, so each faded call
            ' overwrites it (FileMode.Create truncates) and the returned URL shows only the latest
            ' result.
            If cachedArtistPictureUrl.IsEmpty Then cachedArtistPictureUrl = FileLocation.GetTempUrl(".tmp")
            Dim image = ImagingHelper.CreateBitmapFromFile(url)
            Try
                ' 8bpp indexed bitmaps are redrawn through GetBitmap before fading, replacing the
                ' reference that is later disposed.
                If image.PixelFormat = PixelFormat.Format8bppIndexed Then image = ImagingHelper.GetBitmap(image, image.Size, True)
                ' Fading uses the fixed colour 128,128,128.
                ImagingHelper.SetFadedImage(image, fadingPercent, Color.FromArgb(128, 128, 128))
                Using stream As System.IO.FileStream = Win32.NativeIO.File.OpenWriteStream(cachedArtistPictureUrl, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None, 65536, False)
                    image.Save(stream, ImageFormat.Jpeg)
                End Using
            Finally
                image.Dispose()
            End Try
            Return cachedArtistPictureUrl.ToString()
        End If

        Return Nothing
    End Function

    Private Function Library_GetArtistPictureUrls_Managed(artistName As String, localOnly As Boolean, ByRef pictureUrls As String()) As Boolean
        Return GetArtistPictureUrls(New String() {artistName}, localOnly, pictureUrls)
    End Function

    ''' <summary>
    ''' Local pictures for all artists come first, followed by online ones per artist unless
    ''' localOnly is set. pictureUrls is always resized to the list, zero-length when nothing is
    ''' found, and the result tells whether any URL was returned.
    ''' </summary>
    Private Function GetArtistPictureUrls(artists As String(), localOnly As Boolean, ByRef pictureUrls As String()) As Boolean
        Dim urls As List(Of NamedPictureUrl) = ArtistManager.Backdrops.GetLocalPictureUrls(artists, Nothing)

        If Not localOnly Then
            For Each artistName In artists
                urls.AddRange(ArtistManager.Backdrops.GetPictureUrls(artistName, True))
            Next
        End If

        ReDim pictureUrls(urls.Count - 1)

        For i = 0 To urls.Count - 1
            pictureUrls(i) = urls(i).Url
        Next

        Return urls.Count > 0
    End Function

    Private Function Library_GetArtistPictureThumb_Managed(artistName As String) As String
        If String.IsNullOrEmpty(artistName) Then Return Nothing
        ' The thumbnail is created on demand, so the first call for an artist may do the work of
        ' saving it.
        If Not ArtistManager.ThumbCache.PictureExists(artistName) Then ArtistManager.ThumbCache.SavePicture(artistName)

        Return ArtistManager.ThumbCache.GetPictureUrl(artistName)
    End Function

    ''' <summary>
    ''' The buffer comes from Marshal.StringToHGlobalUni and must be released with
    ''' Marshal.FreeHGlobal; a Nothing result becomes IntPtr.Zero.
    ''' </summary>
    Private Function Library_GetLyrics_Unmanaged(url As String, type As Integer) As IntPtr
        Return Marshal.StringToHGlobalUni(Library_GetLyrics_Managed(url, type))
    End Function

    ''' <summary>
    ''' Only files in the library are read; other URLs give Nothing.
    ''' </summary>
    Private Function Library_GetLyrics_Managed(url As String, type As Integer) As String
        url = GetParsedUrlString(url)
        If String.IsNullOrEmpty(url) OrElse Not Library.IsInLibrary(url) Then Return Nothing
        Return Library_GetLyrics(GetFile(url), type)
    End Function

    ''' <summary>
    ''' Type 0 prefers synced lyrics and falls back to unsynced ones, 1 reads synced only and 2
    ''' reads unsynced only. Any exception, and any file on high-latency storage, give Nothing.
    ''' </summary>
    Private Function Library_GetLyrics(file As MediaFile, type As Integer) As String
        Try
            'if file is on a high-latency (offline) drive, abort
            If file.Storage.IsHighLatency Then Return Nothing

            If type = 0 OrElse type = 1 Then
                Dim lyrics = LyricsManager.GetSynchronisedLyrics(file, Nothing)
                If lyrics IsNot Nothing Then Return lyrics.Text
            End If
            If type = 0 OrElse type = 2 Then
                Dim lyrics = LyricsManager.GetUnsynchronisedLyrics(file, Nothing)
                If lyrics IsNot Nothing Then Return lyrics.Text
            End If
        Catch
            Return Nothing
        End Try

        Return Nothing
    End Function

    Private Function Library_GetArtwork_Unmanaged(url As String, index As Integer) As IntPtr
        Return Marshal.StringToHGlobalUni(Library_GetArtwork_Managed(url, index))
    End Function

    Private Function Library_GetArtwork_Managed(url As String, index As Integer) As String
        ' &H80000000 is Integer.MinValue in VB. With that index the url argument is used directly
        ' as the thumb cache key, the same way Library_GetArtistPictureThumb_Managed uses an
        ' artist name.
        If index = &H80000000 Then Return ArtistManager.ThumbCache.GetPictureUrl(url)
        url = GetParsedUrlString(url)
        If String.IsNullOrEmpty(url) OrElse Not Library.IsInLibrary(url) Then Return Nothing
        ' Returns the picture as base64 text, or the count or cached link for the negative indexes
        ' handled in Library_GetArtwork.
        Return Library_GetArtwork(GetFile(url), index, True)
    End Function

    ''' <summary>
    ''' Fills the artwork's locations, linked URL and, when requested, its bytes. Index 0 uses the
    ''' primary picture data and other indexes load the whole picture list. Any exception returns
    ''' False, possibly after pictureLocations and pictureUrl were already set.
    ''' </summary>
    Private Function Library_GetArtworkEx_Managed(url As String, index As Integer, retrievePictureData As Boolean, ByRef pictureLocations As PictureLocations, ByRef pictureUrl As String, ByRef imageData As Byte()) As Boolean
        url = GetParsedUrlString(url)
        If Not String.IsNullOrEmpty(url) AndAlso FileManager.IsCached(url) AndAlso index >= 0 Then
            Dim file = GetFile(url)
            If file IsNot Nothing AndAlso index < file.Artwork.Count Then
                Try
                    Dim artwork = file.Artwork(index)
                    pictureLocations = artwork.Locations
                    pictureUrl = artwork.LinkedFileUrl
                    If Not retrievePictureData Then
                        imageData = Nothing
                    ElseIf index = 0 Then
                        imageData = file.GetPrimaryPictureData().ToArray()
                    Else
                        imageData = file.GetPictures()(index).Data.ToArray()
                    End If
                    Return True
                Catch
                    Return False
                End Try
            End If
        End If
        Return False
    End Function

    Private Function Library_SetArtworkEx_Managed(url As String, index As Integer, imageData As Byte()) As Boolean
        url = GetParsedUrlString(url)
        If Not String.IsNullOrEmpty(url) AndAlso FileManager.IsCached(url) AndAlso index >= 0 Then
            Dim file As MediaFile
            ' The file is staged in pendingFileUpdates before the index is checked, so it stays
            ' staged even when the index is rejected and the call returns False.
            SyncLock fileUpdateLock
                If pendingCacheUpdates.TryGetValue(url, file) Then
                    'file was requested/updated after last cache update. We do not want to overwrite it again so move it to the updates collection.
                    pendingCacheUpdates.Remove(url)
                    pendingFileUpdates.Add(url, file)
                ElseIf Not pendingFileUpdates.TryGetValue(url, file) Then
                    'check first before calling GetFile to avoid creating a new file object
                    file = GetFile(url).Clone()
                    pendingFileUpdates.Add(url, file)
                End If
                ' Index 0 is accepted even when the file has no artwork, in which case a new album
                ' cover is added; any other index must name existing artwork, which is replaced.
                If index = 0 OrElse index < file.Artwork.Count Then
                    Try
                        If file.Artwork.Count > 0 Then
                            AlbumArtworkManager.ThumbCache.DeletePicture(file, False)
                        End If

                        ' With one or no artwork the list starts empty, so a replacement at index
                        ' 0 is appended instead of assigned by index.
                        Dim pictures As List(Of Picture) = If(file.Artwork.Count <= 1, New List(Of Picture)(), file.GetPictures())
                        Dim picture As Picture
                        If index < file.Artwork.Count Then
                            picture = New Picture With {
                                .Properties = file.Artwork(index),
                                .Data = New BufferedData(imageData)
                            }
                            If pictures.Count = 0 Then
                                pictures.Add(picture)
                            Else
                                pictures(index) = picture
                            End If
                        Else
                            picture = New Picture(PictureCategory.AlbumCover, New BufferedData(imageData))
                            ArtworkHelper.SetSaveArtworkToInformation(file, picture)
                            pictures.Add(picture)
                            ' The new picture's properties are appended to Artwork so the artwork
                            ' list matches the picture list being saved.
                            file.Artwork.Add(picture.Properties)
                        End If

                        AlbumArtworkManager.ThumbCache.DeletePicture(file, False)
                        ' The staged clone is saved, so tag edits staged earlier for this URL are
                        ' written along with the picture; it is then unstaged like in
                        ' Library_CommitTagsToFile.
                        FileManager.SaveFile(New FileSaveInformation(file, pictures, -1, False), Player.IsFilePlaying(file, True))
                        changedFiles.Add(file)
                        pendingFileUpdates.Remove(url)
                        Return True
                    Catch x As Exception
                        ErrorHandler.LogError(x)
                        Return False
                    End Try
                End If
            End SyncLock
        End If

        Return False
    End Function

    Private Function Library_GetArtworkUrl_Managed(url As String, index As Integer) As String
        url = GetParsedUrlString(url)
        If String.IsNullOrEmpty(url) OrElse Not FileManager.IsCached(url) Then Return Nothing
        Return Library_GetArtwork(GetFile(url), index, False)
    End Function

    ''' <summary>
    ''' Index -2 returns the artwork count as text and -1 returns the cached link of the first
    ''' picture, or Nothing. Otherwise a valid index on fast storage returns base64 data or the
    ''' picture's file link. Any exception gives Nothing.
    ''' </summary>
    Private Function Library_GetArtwork(file As MediaFile, index As Integer, returnAsBase64 As Boolean) As String
        Try
            If index = -2 Then Return file.Artwork.Count.ToString()
            If index = -1 Then
                'return local artwork pathname in cache if it exists
                Dim url = AlbumArtworkManager.GetPictureFileLink(file, 0)
                Return If(url.IsEmpty, Nothing, url.ToString())
            End If

            If 0 <= index AndAlso index < file.Artwork.Count AndAlso Not file.Storage.IsHighLatency Then
                If returnAsBase64 Then
                    Dim data As BufferedData
                    If index = 0 Then
                        data = file.GetPrimaryPictureData()
                    Else
                        data = file.GetPictures()(index).Data
                    End If
                    ' Artwork that lists an entry but yields no data returns Nothing rather than
                    ' an empty string.
                    If Not data.HasValue Then Return Nothing
                    Return Convert.ToBase64String(data.ToArray())
                Else
                    Return AlbumArtworkManager.GetPictureFileLink(file, index)
                End If
            End If
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Stores the results for later step-by-step reading and resets libraryFileIndex to -1 before
    ''' each query. A failed query leaves libraryFiles as Nothing and returns False.
    ''' </summary>
    Private Function Library_QueryFiles(query As String) As Boolean
        libraryFiles = Nothing
        libraryFileIndex = -1
        libraryFiles = Library_QueryGetFiles(query)
        Return (libraryFiles IsNot Nothing)
    End Function

    ''' <summary>
    ''' Unlike Library_QueryFiles it keeps no state and copies every result URL into the array at
    ''' once.
    ''' </summary>
    Private Function Library_QueryFilesEx_Managed(query As String, ByRef files As String()) As Boolean
        Dim results = Library_QueryGetFiles(query)
        If results Is Nothing Then Return False

        ReDim files(results.Count - 1)
        For i = 0 To files.Length - 1
            files(i) = results(i).Url
        Next

        Return True
    End Function

#End Region
    ''' <summary>
    ''' Seeds the shared persistent id counter one past the highest library-local id (prefix
    ''' ChrW(255)) that any cached file holds, or at 1 when there is none.
    ''' </summary>
    Private Shared Sub Library_GetDevicePersistentId_Processor(ByVal files As IEnumerable(Of MediaFile))
        Dim highest As Integer = 0
        For Each file As MediaFile In files
            For Each id As String In file(TagCode.FilePersistentId).Split(ChrW(0))
                Dim value As Integer
                ' Entries whose text after the prefix is not an integer are skipped. Example:
                ' entries ChrW(255)&"7" and ChrW(255)&"12" give highest 12 and a next id of 13.
                If id.StartsWith(ChrW(255)) AndAlso Integer.TryParse(id.Substring(1), value) AndAlso value > highest Then highest = value
            Next
        Next
        nextPersistantId = highest + 1
    End Sub

End Class
