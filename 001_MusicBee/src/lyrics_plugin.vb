' Finds, caches and stores lyrics for a media file, and runs background fetching for the playing
' track. A lookup tries these in order: a pending entry held by TrackLibrary, the file's own tag
' values, embedded tags read from disk, a sibling .txt or .lrc file, and a file in the
' downloaded-lyrics location. LoadLyrics then falls back to a binary cache file named from hashes
' of artist and title. RetrieveLyrics joins the local lookup to an online fetch and saves online
' results through PersistLyrics. LyricsCoordinator keeps shared static state for the current
' track, starts worker threads, and uses a request counter so only the newest request reports a
' result.
Imports MusicBee.Media

''' <summary>
''' Every member is Shared, and the mutable state lives only in the nested coordinator.
''' </summary>
Friend NotInheritable Class LyricsService

    ''' <summary>
    ''' Stops the running fetch threads but leaves the coordinator's current request, path and title
    ''' in place. ResetRequest clears those as well.
    ''' </summary>
    Public Shared Sub StopWorkers()
        LyricsCoordinator.AbortWorkers()
    End Sub

    ''' <summary>
    ''' Returns plain lyrics if any source has them, otherwise synchronised lyrics, as raw text. It
    ''' returns an empty string, not Nothing, when both lookups fail. Both lookups share one folder
    ''' cache, so each directory is listed at most once.
    ''' </summary>
    Public Shared Function GetLyricsText(ByVal file As MediaFile) As String
        Dim folderCache As New Dictionary(Of FolderPath, FilePath2())(DirectCast(PathComparer.Instance, IEqualityComparer(Of FolderPath)))
        ' If returns its first operand when that is not Nothing, so the synced lookup runs only
        ' when the plain one found nothing.
        Dim lyrics As LyricsDocument = If(GetPlainLyrics(file, folderCache), GetSyncedLyrics(file, folderCache))
        If lyrics IsNot Nothing Then
            Return lyrics.GetRawText()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' This method and GetSyncedLyrics both pass False for readEmbedded. The embedded tag is then
    ''' read from disk only when the file reports HasAnyLyrics.
    ''' </summary>
    Public Shared Function GetPlainLyrics(ByVal file As MediaFile, ByVal folderCache As Dictionary(Of FolderPath, FilePath2())) As LyricsDocument
        Return LoadLyricsForTag(file, TagCode.Lyrics, False, folderCache)
    End Function

    Public Shared Function GetSyncedLyrics(ByVal file As MediaFile, ByVal folderCache As Dictionary(Of FolderPath, FilePath2())) As LyricsDocument
        Return LoadLyricsForTag(file, TagCode.SynchronisedLyrics, False, folderCache)
    End Function

    ''' <summary>
    ''' Resolves one kind of lyrics through a fixed chain and returns the first hit, or Nothing. A
    ''' pending entry for the path settles the answer: its tag value is used, or the method returns
    ''' Nothing, and no other source is tried. The extension chosen from the tag drives both the
    ''' sibling-file step and the downloaded-file step. Errors in the embedded, sibling and download
    ''' steps are swallowed, so the next step still runs.
    ''' </summary>
    Private Shared Function LoadLyricsForTag(ByVal file As MediaFile, ByVal tag As TagCode, ByVal readEmbedded As Boolean,
                                             ByVal folderCache As Dictionary(Of FolderPath, FilePath2())) As LyricsDocument
        Dim pending As MediaFile = Nothing
        If TrackLibrary.TryGetPending(file.Path, pending) Then
            If pending.HasTagValue(tag) Then
                Return New LyricsDocument(ArtworkSourceKind.None, pending.GetTagValue(tag))
            End If
            Return Nothing
        ElseIf file.HasTagValue(tag) Then
            Return New LyricsDocument(ArtworkSourceKind.None, file.GetTagValue(tag))
        End If

        ' Example: the Lyrics tag gives .txt, so for song.mp3 the sibling candidate is song.txt.
        ' Any other tag gives .lrc.
        Dim extension As String = If(tag = TagCode.Lyrics, ".txt", ".lrc")
        ' Only playable files are searched on disk. Other files go straight to the downloaded-file
        ' step.
        If file.IsPlayable() Then
            If file.IsReadable() Then
                ' LoadLyrics passes True here, which forces the tag read. The GetPlainLyrics and
                ' GetSyncedLyrics paths read it only when HasAnyLyrics is set.
                If readEmbedded OrElse file.HasAnyLyrics() Then
                    ' A failed or empty tag read is ignored, and the lookup moves on to the
                    ' sibling file.
                    Try
                        Dim embedded As String = TagReader.ReadTagValue(file.Path, tag)
                        If Not String.IsNullOrEmpty(embedded) Then
                            Return New LyricsDocument(ArtworkSourceKind.None, embedded)
                        End If
                    Catch
                    End Try
                End If
            End If
            Try
                Dim folder As FolderPath = file.Path.GetDirectory()
                ' The candidate starts as the media path with only its extension replaced, so it
                ' keeps the same folder and base name.
                Dim lyricsPath As FilePath2 = file.Path
                lyricsPath.SetExtension(extension)
                ' found starts as True, so without a cache the read is tried directly. A Nothing
                ' result and an exception both fall through to the downloaded-file step.
                Dim found As Boolean = True
                If folderCache IsNot Nothing Then
                    Dim files As FilePath2() = Nothing
                    ' The first lookup in a folder lists it once and keeps only .txt and .lrc
                    ' entries, compared ignoring case. Later lookups in that folder reuse the
                    ' array, for either extension, including the second lookup in GetLyricsText or
                    ' LoadLyrics. Folder keys are matched with PathComparer.Instance.
                    If Not folderCache.TryGetValue(folder, files) Then
                        Dim lyricsFiles As New List(Of FilePath2)
                        For Each candidate As FilePath2 In FileServices.FileServices.FileSearch.EnumerateFiles(folder, Nothing, CType(0, FileServices.SearchOption), True)
                            Dim candidateExtension As String = candidate.GetExtension()
                            If String.Compare(candidateExtension, ".txt", StringComparison.OrdinalIgnoreCase) = 0 OrElse
                               String.Compare(candidateExtension, ".lrc", StringComparison.OrdinalIgnoreCase) = 0 Then
                                lyricsFiles.Add(candidate)
                            End If
                        Next
                        files = lyricsFiles.ToArray()
                        folderCache(folder) = files
                    End If
                    ' With a cache, the file is read only if the exact sibling path appears in the
                    ' listing. A folder with no lyrics files therefore costs one listing and no
                    ' read attempts.
                    found = False
                    For index As Integer = 0 To files.Length - 1
                        If files(index) = lyricsPath Then
                            found = True
                            Exit For
                        End If
                    Next
                End If
                If found Then
                    Dim data As Byte() = FileServices.FileServices.FileService.ReadAllBytes(lyricsPath)
                    If data IsNot Nothing Then
                        ' Sibling files are tagged Local. Their raw bytes are turned into text by
                        ' TextUtilities.DecodeBytes.
                        Return New LyricsDocument(ArtworkSourceKind.Local, TextUtilities.DecodeBytes(data))
                    End If
                End If
            Catch
            End Try
        End If

        ' This last step is also reached for unplayable files and for playable files with no
        ' sibling hit. It reads the downloaded-lyrics location for the same extension.
        Try
            Dim downloaded As String = ReadMiniLyricsFile(file, extension)
            If Not String.IsNullOrEmpty(downloaded) Then
                Return New LyricsDocument(ArtworkSourceKind.MiniLyrics, downloaded)
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries the path built from tags first (useFileName False). If that read gives Nothing and a
    ''' search path is set, it tries the media file's base name inside the search folder. Returns
    ''' Nothing when downloaded-file search is off or nothing is found.
    ''' </summary>
    Private Shared Function ReadMiniLyricsFile(ByVal file As MediaFile, ByVal extension As String) As String
        Dim lyricsPath As FilePath2 = GetLyricsFilePath(file, extension, False)
        If Not lyricsPath.IsEmpty() Then
            Dim data As Byte() = FileServices.FileServices.FileService.ReadAllBytes(lyricsPath)
            If data Is Nothing AndAlso Not PluginSettings.MiniLyricsSettings.SearchPath.IsEmpty() Then
                lyricsPath = GetLyricsFilePath(file, extension, True)
                data = FileServices.FileServices.FileService.ReadAllBytes(lyricsPath)
            End If
            If data IsNot Nothing Then
                Return TextUtilities.DecodeBytes(data)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds where a downloaded lyrics file for the track would be. Returns Empty when the setting
    ''' is off or file is Nothing. With no search path, the result is the sibling file under the
    ''' media base name. With a search path and useFileName, it is the base name inside that folder.
    ''' Otherwise the name is built from disc, track and title.
    ''' </summary>
    Public Shared Function GetLyricsFilePath(ByVal file As MediaFile, ByVal extension As String, ByVal useFileName As Boolean) As FilePath2
        If Not PluginSettings.MiniLyricsSettings.SearchDownloaded OrElse file Is Nothing Then
            Return FilePath2.Empty
        ElseIf PluginSettings.MiniLyricsSettings.SearchPath.IsEmpty() Then
            Return TempFiles.ResolveFile(file.Path.GetDirectory(), file.Path.GetNameWithoutExtension() & extension)
        ElseIf useFileName Then
            Return TempFiles.ResolveFile(PluginSettings.MiniLyricsSettings.SearchPath, file.Path.GetNameWithoutExtension() & extension)
        End If

        ' Example: DiscNo "1", track number 3, title "Song" and extension .lrc give "1-03
        ' Song.lrc" in the search path. With no disc, track number 0 and a TrackNo tag "A2", the
        ' result is "A2 Song.lrc".
        Dim prefix As String
        If Not file.HasTagValue(TagCode.DiscNo) Then
            prefix = ""
        Else
            prefix = file.GetTagValue(TagCode.DiscNo) & "-"
        End If
        ' A positive track number is zero-padded to two digits. The raw TrackNo text is used only
        ' when the number is not positive.
        If file.GetTrackNumber() > 0 Then
            prefix = prefix & file.GetTrackNumber().ToString("00") & " "
        ElseIf file.HasTagValue(TagCode.TrackNo) Then
            prefix = prefix & file.GetTagValue(TagCode.TrackNo) & " "
        End If
        Return TempFiles.ResolveFile(PluginSettings.MiniLyricsSettings.SearchPath, prefix & TempFiles.SanitizeFileName(file.GetTagValue(TagCode.Title)) & extension)
    End Function

    ''' <summary>
    ''' Full local lookup used by the fetch path. Synced lyrics are tried before plain, and both
    ''' read embedded tags unconditionally. The binary cache comes last, with checkDownloaded False,
    ''' because LoadLyricsForTag has already tried the downloaded location. Returns Nothing when
    ''' file is Nothing.
    ''' </summary>
    Public Shared Function LoadLyrics(ByVal file As MediaFile) As LyricsDocument
        If file Is Nothing Then
            Return Nothing
        End If
        Dim folderCache As New Dictionary(Of FolderPath, FilePath2())(DirectCast(PathComparer.Instance, IEqualityComparer(Of FolderPath)))
        Dim lyrics As LyricsDocument = If(LoadLyricsForTag(file, TagCode.SynchronisedLyrics, True, folderCache), LoadLyricsForTag(file, TagCode.Lyrics, True, folderCache))
        If lyrics Is Nothing Then
            lyrics = LoadStoredLyrics(file, False)
        End If
        Return lyrics
    End Function

    ''' <summary>
    ''' When checkDownloaded is set, tries downloaded files first, .lrc before .txt. It then reads
    ''' the cache file written by PersistLyrics. Any exception, such as a truncated cache file,
    ''' results in Nothing.
    ''' </summary>
    Public Shared Function LoadStoredLyrics(ByVal file As MediaFile, ByVal checkDownloaded As Boolean) As LyricsDocument
        Try
            If checkDownloaded Then
                Dim downloaded As String = ReadMiniLyricsFile(file, ".lrc")
                If String.IsNullOrEmpty(downloaded) Then
                    downloaded = ReadMiniLyricsFile(file, ".txt")
                End If
                If Not String.IsNullOrEmpty(downloaded) Then
                    Return New LyricsDocument(ArtworkSourceKind.MiniLyrics, downloaded)
                End If
            End If

            Dim cachePath As FilePath2 = GetCacheFilePath(file)
            If Not cachePath.IsEmpty() Then
                Dim data As Byte() = FileServices.FileServices.FileService.ReadAllBytes(cachePath)
                If data IsNot Nothing Then
                    ' The cache layout matches PersistLyrics: one source byte, the location
                    ' string, then the lyrics text. When the byte is 34, an Int32 with the full
                    ' source value and a provider name follow. The strings are length-prefixed and
                    ' UTF-8 encoded.
                    Dim document As New LyricsDocument()
                    Using stream As New IO.MemoryStream(data)
                        Using reader As New IO.BinaryReader(stream, System.Text.Encoding.UTF8)
                            Dim sourceCode As Integer = reader.ReadByte()
                            document.Location = New FilePath2(reader.ReadString())
                            document.SetText(reader.ReadString())
                            ' PeekChar covers a file that has the 34 marker but ends after the
                            ' text. In that case the source stays 34.
                            If sourceCode = 34 AndAlso reader.PeekChar() <> -1 Then
                                sourceCode = reader.ReadInt32()
                                document.ProviderName = reader.ReadString()
                            End If
                            document.Source = CType(sourceCode, ArtworkSourceKind)
                            ' A zero source or Local read from the cache is reported as Unknown
                            ' instead.
                            If CInt(document.Source) = 0 OrElse document.Source = ArtworkSourceKind.Local Then
                                document.Source = ArtworkSourceKind.Unknown
                            End If
                        End Using
                    End Using
                    Return document
                End If
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks only the .txt file beside the media file, and returns False for unplayable files.
    ''' HasLrcLyricsFile does the same for .lrc.
    ''' </summary>
    Public Shared Function HasTextLyricsFile(ByVal file As MediaFile) As Boolean
        If file.IsPlayable() Then
            Dim lyricsPath As FilePath2 = file.Path
            lyricsPath.SetExtension(".txt")
            Return FileServices.FileServices.FileService.FileExists(lyricsPath)
        End If
        Return False
    End Function

    Public Shared Function HasLrcLyricsFile(ByVal file As MediaFile) As Boolean
        If file.IsPlayable() Then
            Dim lyricsPath As FilePath2 = file.Path
            lyricsPath.SetExtension(".lrc")
            Return FileServices.FileServices.FileService.FileExists(lyricsPath)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reloads both lyrics tags of file from sourcePath, clearing them first so old values do not
    ''' survive when the source has none. The value read with tag code 103 goes to plain lyrics. For
    ''' MP3 files it goes to synchronised lyrics instead, and code 114 is then read for plain
    ''' lyrics. The 114 read also runs when the 103 read returns Nothing.
    ''' </summary>
    Public Shared Sub ReadEmbeddedLyrics(ByVal sourcePath As FilePath2, ByVal file As MediaFile)
        file.SetTagValue(TagCode.Lyrics, "")
        file.SetTagValue(TagCode.SynchronisedLyrics, "")
        Dim embedded As String = TagReader.ReadTagValue(sourcePath, CType(103, TagCode))
        If embedded IsNot Nothing Then
            ' The format check uses file.Path, not sourcePath.
            If TagReader.GetFileFormat(file.Path) <> AudioFormat.Mp3 Then
                file.SetTagValue(TagCode.Lyrics, embedded)
            Else
                file.SetTagValue(TagCode.SynchronisedLyrics, embedded)
                embedded = Nothing
            End If
        End If
        If embedded Is Nothing Then
            embedded = TagReader.ReadTagValue(sourcePath, CType(114, TagCode))
            If embedded IsNot Nothing Then
                file.SetTagValue(TagCode.Lyrics, embedded)
            End If
        End If
        file.SetLyricsFlags()
    End Sub

    ''' <summary>
    ''' Sets the text and synced flags. Plain lyrics that parse as LRC count as synced. The folder
    ''' is scanned only when no tag lyrics exist, matching files with the same base name and any
    ''' extension. For example, song.LRC next to song.mp3 sets hasSynced.
    ''' </summary>
    Public Shared Sub UpdateLyricsFlags(ByVal file As MediaFile)
        Dim hasText As Boolean = False
        Dim hasSynced As Boolean = file.HasTagValue(TagCode.SynchronisedLyrics)
        If file.HasTagValue(TagCode.Lyrics) Then
            If LrcParser.IsLrc(file.GetTagValue(TagCode.Lyrics)) Then
                hasSynced = True
            Else
                hasText = True
            End If
        End If
        If Not hasText AndAlso Not hasSynced Then
            For Each candidate As FilePath2 In FileServices.FileServices.FileSearch.EnumerateFiles(file.Path.GetDirectory(), file.Path.GetNameWithoutExtension() & ".*", CType(0, FileServices.SearchOption), True)
                If String.Compare(candidate.GetExtension(), ".txt", StringComparison.OrdinalIgnoreCase) = 0 Then
                    hasText = True
                ElseIf String.Compare(candidate.GetExtension(), ".lrc", StringComparison.OrdinalIgnoreCase) = 0 Then
                    hasSynced = True
                End If
            Next
        End If
        file.SetLyricsFlags(hasText, hasSynced)
    End Sub

    ''' <summary>
    ''' Writes document to the hash-named cache file. For Nothing or empty text, it instead deletes
    ''' the cache file and both downloaded-file variants. Tracks without artist or title have no
    ''' cache path and are left untouched. IO errors are swallowed.
    ''' </summary>
    Public Shared Sub PersistLyrics(ByVal file As MediaFile, ByVal document As LyricsDocument)
        Try
            Dim cachePath As FilePath2 = GetCacheFilePath(file)
            If Not cachePath.IsEmpty() Then
                If document Is Nothing OrElse String.IsNullOrEmpty(document.GetRawText()) Then
                    If FileServices.FileServices.FileService.FileExists(cachePath) Then
                        FileServices.FileServices.FileService.DeleteFile(cachePath, True)
                    End If
                    DeleteMiniLyricsFile(file, ".lrc")
                    DeleteMiniLyricsFile(file, ".txt")
                Else
                    ' Only the low byte of the source fits in the header. Values of 1000 or more
                    ' are written as marker 34, followed by the full Int32 and a display name,
                    ' which LoadStoredLyrics reads back. Example: source 1005 writes byte 34, then
                    ' 1005.
                    Dim sourceCode As Byte = CByte(CInt(document.Source) And &HFF)
                    If CInt(document.Source) >= 1000 Then
                        sourceCode = 34
                    End If
                    Using stream As IO.FileStream = DriveMediaSource.CreateWriteStream(cachePath, IO.FileMode.Create)
                        Using writer As New IO.BinaryWriter(stream, System.Text.Encoding.UTF8)
                            writer.Write(sourceCode)
                            writer.Write(document.Location.ToString())
                            writer.Write(document.GetRawText())
                            If sourceCode = 34 Then
                                writer.Write(CInt(document.Source))
                                writer.Write(ProviderEntry.GetProviderDisplayName(document.Source))
                            End If
                        End Using
                    End Using
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the same candidates ReadMiniLyricsFile reads: the tag-built path, then the base-name
    ''' path when a search path is set. With no search path, the built path is the sibling file
    ''' beside the media file, so that file is the one deleted.
    ''' </summary>
    Private Shared Sub DeleteMiniLyricsFile(ByVal file As MediaFile, ByVal extension As String)
        Dim lyricsPath As FilePath2 = GetLyricsFilePath(file, extension, False)
        If Not lyricsPath.IsEmpty() Then
            FileServices.FileServices.FileService.DeleteIfExists(lyricsPath, True)
            If Not PluginSettings.MiniLyricsSettings.SearchPath.IsEmpty() Then
                lyricsPath = GetLyricsFilePath(file, extension, True)
                FileServices.FileServices.FileService.DeleteIfExists(lyricsPath, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists the configured providers after current in provider order; None means every provider.
    ''' When current is Plugin, providers with code 1000 or more are added wherever they sit.
    ''' Example: order [A, B, C] with current B gives [C]. If current is 1000 or more and nothing
    ''' follows it, the loop runs again with None and returns the full list.
    ''' </summary>
    Public Shared Function GetAvailableSources(ByVal current As ArtworkSourceKind) As List(Of ArtworkSourceKind)
        Dim sources As New List(Of ArtworkSourceKind)
        Do
            Dim afterCurrent As Boolean = (current = ArtworkSourceKind.None)
            For index As Integer = 0 To TagSettings.LyricsSettings.LyricsProviders.Count - 1
                If TagSettings.LyricsSettings.LyricsProviders(index) = current Then
                    afterCurrent = True
                ElseIf afterCurrent OrElse (current = ArtworkSourceKind.Plugin AndAlso CInt(TagSettings.LyricsSettings.LyricsProviders(index)) >= 1000) Then
                    sources.Add(TagSettings.LyricsSettings.LyricsProviders(index))
                End If
            Next
            If sources.Count <> 0 OrElse CInt(current) < 1000 Then
                Exit Do
            End If
            current = ArtworkSourceKind.None
        Loop
        Return sources
    End Function

    ''' <summary>
    ''' Spreads cache files over 32 subfolders chosen by the artist hash, named
    ''' artistHash#titleHash.dat. Both hashes ignore case, so case-only tag changes map to the same
    ''' file. Example: artist hash -70 gives folder 70 Mod 32 = 6. A hash of Integer.MinValue makes
    ''' Math.Abs throw, which the Try blocks in both callers absorb.
    ''' </summary>
    Private Shared Function GetCacheFilePath(ByVal file As MediaFile) As FilePath2
        If file Is Nothing OrElse Not file.HasTagValue(TagCode.Artist) OrElse Not file.HasTagValue(TagCode.Title) Then
            Return FilePath2.Empty
        End If
        Dim artistHash As Integer = StringComparer.OrdinalIgnoreCase.GetHashCode(file.GetTagValue(TagCode.Artist))
        Return TempFiles.ResolveFile(CacheFolders.GetLyricsFolder(), CStr(Math.Abs(artistHash) Mod 32) & "\" & CStr(artistHash) & "#" & CStr(StringComparer.OrdinalIgnoreCase.GetHashCode(file.GetTagValue(TagCode.Title))) & ".dat")
    End Function

    Public Shared Sub SaveLrcLyrics(ByVal file As MediaFile, ByVal lyrics As String)
        WriteLyricsFile(file, lyrics, ".lrc")
    End Sub

    Public Shared Sub SaveTxtLyrics(ByVal file As MediaFile, ByVal lyrics As String)
        WriteLyricsFile(file, lyrics, ".txt")
    End Sub

    ''' <summary>
    ''' Picks .lrc when the text parses as LRC, otherwise .txt. Only that one file is written; a
    ''' file with the other extension is left as it is.
    ''' </summary>
    Public Shared Sub SaveAutoLyrics(ByVal file As MediaFile, ByVal lyrics As String)
        If LrcParser.IsLrc(lyrics) Then
            WriteLyricsFile(file, lyrics, ".lrc")
            Return
        End If
        WriteLyricsFile(file, lyrics, ".txt")
    End Sub

    ''' <summary>
    ''' Writes beside the media file with the given extension. Empty or Nothing text deletes that
    ''' file instead.
    ''' </summary>
    Private Shared Sub WriteLyricsFile(ByVal file As MediaFile, ByVal lyrics As String, ByVal extension As String)
        Dim lyricsPath As FilePath2 = file.Path
        lyricsPath.SetExtension(extension)
        If String.IsNullOrEmpty(lyrics) Then
            FileServices.FileServices.FileService.DeleteIfExists(lyricsPath, True)
            Return
        End If
        Using stream As IO.Stream = DeviceRegistry.OpenWithMode(lyricsPath, IO.FileMode.Create, 4096)
            Using writer As New IO.StreamWriter(stream)
                stream.SetLength(CLng(lyrics.Length))
                writer.Write(lyrics)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes only the two sibling files; downloaded files and the cache file are left alone.
    ''' </summary>
    Public Shared Sub DeleteLyricsFiles(ByVal file As MediaFile)
        Dim lyricsPath As FilePath2 = file.Path
        lyricsPath.SetExtension(".txt")
        FileServices.FileServices.FileService.DeleteIfExists(lyricsPath, True)
        lyricsPath.SetExtension(".lrc")
        FileServices.FileServices.FileService.DeleteIfExists(lyricsPath, True)
    End Sub

    ''' <summary>
    ''' Runs on the caller's thread with a one-off SyncState and passes the result and the done flag
    ''' to handler. With non-Nothing sources, RetrieveLyrics skips the local lookup. Exceptions,
    ''' including any from handler, are swallowed.
    ''' </summary>
    Public Shared Sub FetchLyricsAsync(ByVal file As MediaFile, ByVal handler As TrackPlacementHandler, ByVal sources As List(Of ArtworkSourceKind))
        Try
            Dim request As New SyncState With {._currentTrack = file}
            RetrieveLyrics(request, sources, Nothing)
            handler.Invoke(file, DirectCast(request._activeHandle, LyricsDocument), request._isDone)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Fills request with the result: _activeHandle gets the document, and _isCancelled is set True
    ''' at the end. StartFetch and FetchWorker read that flag as finished and reuse the result. The
    ''' local lookup runs only when sources is Nothing. An online fetch needs no local result,
    ''' artist and title tags, HasLyricsN false, and either explicit sources or auto-download on.
    ''' </summary>
    Private Shared Sub RetrieveLyrics(ByVal request As SyncState, ByVal sources As List(Of ArtworkSourceKind), ByVal notify As MethodInvoker)
        Dim lyrics As LyricsDocument = Nothing
        Try
            Dim track As MediaFile = request._currentTrack
            TrackLibrary.ResolveAsxOrigin(track)
            If sources Is Nothing Then
                lyrics = LoadLyrics(track)
            End If
            If lyrics IsNot Nothing Then
                ' _isDone is True when the source is neither zero nor Local, as for cached and
                ' downloaded documents. It is False for sibling files.
                request._isDone = CInt(lyrics.Source) <> 0 AndAlso Not (lyrics.Source = ArtworkSourceKind.Local)
            ElseIf track.HasTagValue(TagCode.Artist) AndAlso track.HasTagValue(TagCode.Title) AndAlso Not track.HasLyricsN() Then
                If sources IsNot Nothing OrElse TagSettings.LyricsSettings.AutoDownload Then
                    ' _isDone is set before the fetch, so it stays True even when the fetch fails.
                    ' _isBusy covers the fetch, and notify runs before it begins.
                    request._isDone = True
                    request._isBusy = True
                    Try
                        If notify IsNot Nothing Then
                            notify.Invoke()
                        End If
                        lyrics = ArtSearchService.OnlineLyricsProvider.FetchLyrics(track, sources)
                        If lyrics IsNot Nothing Then
                            ' Online results go to the cache, so the next LoadLyrics finds them
                            ' locally.
                            PersistLyrics(track, lyrics)
                        End If
                    Catch
                    End Try
                    request._isBusy = False
                End If
            End If
        Catch
        End Try
        ' HTML entities are decoded in every returned document, local or online.
        If lyrics IsNot Nothing AndAlso Not String.IsNullOrEmpty(lyrics.GetRawText()) Then
            lyrics.SetText(TextUtilities.DecodeHtmlEntities(lyrics.GetRawText()))
        End If
        request._activeHandle = lyrics
        request._isCancelled = True
    End Sub

    ''' <summary>
    ''' The shared fields describe the single current request: its path and title, its SyncState, a
    ''' counter that grows with each new request, and its worker threads. StartFetch and
    ''' UpdateLocalLyrics change them under _lock. Workers read _requestId without the lock.
    ''' </summary>
    Public NotInheritable Class LyricsCoordinator
        Private Shared _currentTitle As String
        Private Shared _currentPath As FilePath2
        Private Shared _currentState As SyncState
        ''' <summary>
        ''' Copied into each SyncState's _retryCount. A worker reports only while the two still
        ''' match, so results for a replaced track are dropped.
        ''' </summary>
        Private Shared _requestId As Integer = 0
        Private Shared _workers As New List(Of Threading.Thread)
        Private Shared ReadOnly _lock As New [Object]

        Public Shared Sub AbortWorkers()
            For index As Integer = _workers.Count - 1 To 0 Step -1
                If _workers(index).IsAlive Then _workers(index).Abort()
            Next
        End Sub

        ''' <summary>
        ''' Does nothing when there is no current request. Otherwise it increments the id so running
        ''' workers stay silent, aborts them, and clears path and title so the next StartFetch
        ''' treats any track as new.
        ''' </summary>
        Public Shared Sub ResetRequest()
            If _currentState IsNot Nothing Then
                _requestId += 1
                For index As Integer = _workers.Count - 1 To 0 Step -1
                    If _workers(index).IsAlive Then _workers(index).Abort()
                Next
                _workers.Clear()
                _currentPath = FilePath2.Empty
                _currentTitle = ""
                _currentState = Nothing
            End If
        End Sub

        Public Shared Sub FetchAsync(ByVal notify As MethodInvoker, ByVal handler As TrackPlacementHandler,
                                     ByVal sources As List(Of ArtworkSourceKind))
            StartFetch(PlaybackService.GetPlayingTrack(), sources, notify, handler, False)
        End Sub

        ''' <summary>
        ''' Returns stored local lyrics at once when the track is new and has them. Otherwise it
        ''' returns a finished result or Nothing and leaves the work to a worker. StartFetch itself
        ''' never calls handler in this mode.
        ''' </summary>
        Public Shared Function FetchNow(ByVal handler As TrackPlacementHandler) As LyricsDocument
            Return StartFetch(PlaybackService.GetPlayingTrack(), Nothing, Nothing, handler, True)
        End Function

        ''' <summary>
        ''' Each call takes one of four cases. No track resets the request. A new track, meaning a
        ''' different path or a title that differs ignoring case, starts a new request. The same
        ''' track with a finished request returns the stored result. The same track still in
        ''' progress starts another worker on the same SyncState.
        ''' </summary>
        Private Shared Function StartFetch(ByVal track As MediaFile, ByVal sources As List(Of ArtworkSourceKind),
                                           ByVal notify As MethodInvoker,
                                           ByVal handler As TrackPlacementHandler, ByVal returnStored As Boolean) As LyricsDocument
            SyncLock _lock
                ' The worker receives one object array: track, sources, notify, handler, the
                ' previous worker list and the SyncState. The previous worker list is filled only
                ' for a new request.
                Dim args() As [Object] = New [Object]() {track, sources, notify, handler, Nothing, _currentState}

                If track Is Nothing Then
                    ResetRequest()
                    If handler IsNot Nothing AndAlso Not returnStored Then handler.Invoke(track, Nothing, False)
                    Return Nothing
                End If

                If track.Path <> _currentPath OrElse
                   String.Compare(track.GetTagValue(TagCode.Title), _currentTitle, StringComparison.OrdinalIgnoreCase) <> 0 Then
                    _requestId += 1

                    _currentState = New SyncState With {
                        ._retryCount = _requestId,
                        ._currentTrack = track
                    }

                    _currentPath = track.Path
                    _currentTitle = track.GetTagValue(TagCode.Title)

                    ' The replaced list goes to the new worker, which aborts those threads, and a
                    ' fresh list starts for this request.
                    args(4) = _workers
                    args(5) = _currentState

                    _workers = New List(Of Threading.Thread)

                    ' In FetchNow mode a local hit finishes the request right here with _isDone
                    ' False. No worker starts, and later calls for the track return this document.
                    If returnStored Then
                        Dim stored As LyricsDocument = LyricsService.LoadLyrics(track)
                        If stored IsNot Nothing Then
                            _currentState._activeHandle = stored
                            _currentState._isDone = False
                            _currentState._isCancelled = True
                            Return stored
                        End If
                    End If
                ElseIf _currentState._isCancelled Then
                    Dim previous As LyricsDocument = DirectCast(_currentState._activeHandle, LyricsDocument)
                    If handler IsNot Nothing AndAlso Not returnStored Then handler.Invoke(track, previous, _currentState._isDone)
                    Return previous
                End If

                Dim worker As New Threading.Thread(AddressOf FetchWorker) With {
                    .IsBackground = True
                }

                _workers.Add(worker)
                worker.Start(args)
            End SyncLock

            Return Nothing
        End Function

        ''' <summary>
        ''' Unpacks args, aborts threads left from the replaced request, then runs RetrieveLyrics
        ''' under the request's own lock, but only if no earlier worker finished it. A second worker
        ''' on the same request waits on that lock and then reports the stored result.
        ''' </summary>
        Private Shared Sub FetchWorker(ByVal state As [Object])
            Try
                Dim args() As [Object] = DirectCast(state, [Object]())

                Dim track As MediaFile = DirectCast(args(0), MediaFile)
                Dim sources As List(Of ArtworkSourceKind) = DirectCast(args(1), List(Of ArtworkSourceKind))
                Dim notify As MethodInvoker = DirectCast(args(2), MethodInvoker)
                Dim handler As TrackPlacementHandler = DirectCast(args(3), TrackPlacementHandler)
                Dim previousWorkers As List(Of Threading.Thread) = DirectCast(args(4), List(Of Threading.Thread))
                Dim request As SyncState = DirectCast(args(5), SyncState)

                If previousWorkers IsNot Nothing Then
                    For index As Integer = previousWorkers.Count - 1 To 1 Step -1
                        If previousWorkers(index).IsAlive Then previousWorkers(index).Abort()
                    Next
                End If

                Dim fetched As Boolean
                SyncLock request._syncLock
                    fetched = Not request._isCancelled
                    If fetched Then LyricsService.RetrieveLyrics(request, sources, notify)
                End SyncLock

                ' Results are delivered only if no newer request has started. Handler exceptions
                ' are swallowed, so the push to PluginBridge below still runs.
                If request._retryCount = _requestId Then
                    Dim lyrics As LyricsDocument = DirectCast(request._activeHandle, LyricsDocument)
                    If handler IsNot Nothing Then
                        Try
                            handler.Invoke(track, lyrics, request._isDone)
                        Catch
                        End Try
                    End If

                    ' Only the worker that actually ran the retrieval pushes display text, so
                    ' extra workers on the same request do not push it again.
                    If fetched AndAlso PluginBridge.IsActive AndAlso lyrics IsNot Nothing Then
                        PluginBridge.SetLyrics(lyrics.GetDisplayText())
                    End If
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the finished result for the current track with edited text tagged Local, so
        ''' later StartFetch calls return that text. It is ignored when the track is not current or
        ''' its request has not finished.
        ''' </summary>
        Public Shared Sub UpdateLocalLyrics(ByVal track As MediaFile, ByVal lyrics As String)
            SyncLock _lock
                If track.Path = _currentPath AndAlso _currentState._isCancelled Then
                    _currentState._activeHandle = New LyricsDocument(ArtworkSourceKind.Local, lyrics)
                End If
            End SyncLock
        End Sub
    End Class

End Class

''' <summary>
''' Cancelable event data carrying the old and new index. Cancel starts False, and handlers may set
''' it.
''' </summary>
Friend NotInheritable Class IndexChangingEventArgs
    Inherits ComponentModel.CancelEventArgs

    Public ReadOnly OldIndex As Integer
    Public ReadOnly NewIndex As Integer

    Public Sub New(ByVal oldValue As Integer, ByVal newValue As Integer)
        Cancel = False

        OldIndex = oldValue
        NewIndex = newValue
    End Sub
End Class
