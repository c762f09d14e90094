' Finds, caches, saves and fetches in the background the lyrics of a media file. Lookups go from
' in-memory tags to tags re-read from disk, then sidecar .lrc/.txt files beside the track, then a
' downloads folder, then a per-song binary cache, and finally a web query whose result is written
' back to that cache. Synchronised lyrics are always tried before unsynchronised ones. The nested
' NowPlaying class tracks the current song by artist and title and numbers each request, so worker
' threads for an older song skip the completion callback. Dispose should run at shutdown so the
' worker threads are aborted.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Threading
Imports System.IO

Namespace Media

    Friend Class LyricsManager

        ''' <summary>
        ''' Worker used by the outer RetrieveLyrics; each call replaces it, and the new thread
        ''' aborts the one it replaced.
        ''' </summary>
        Private Shared retrieveLyricsThread As Thread

#Region "Terminate"

        ''' <summary>
        ''' Aborts the NowPlaying worker threads first, then this class's own retrieval thread if it
        ''' is still running.
        ''' </summary>
        Public Shared Sub Dispose()
            LyricsManager.NowPlaying.Dispose()
            If retrieveLyricsThread IsNot Nothing AndAlso retrieveLyricsThread.IsAlive Then
                retrieveLyricsThread.Abort()
            End If
        End Sub

#End Region

#Region "Retrieve"

        ''' <summary>
        ''' Looks only at local sources and the disk cache, never the web, so it is quick enough for
        ''' synchronous callers such as NowPlaying.RetrieveLyrics with returnResult set. It returns
        ''' Nothing for a null file or when nothing is found.
        ''' </summary>
        Public Shared Function FindLyrics(ByVal file As MediaFile) As LyricsInformation
            If file Is Nothing Then Return Nothing
            Dim lyrics As LyricsInformation = GetLocalLyrics(file)
            If lyrics Is Nothing Then
                lyrics = GetCachedLyrics(file, False)
            End If
            Return lyrics
        End Function

        ''' <summary>
        ''' Synchronised lyrics win over plain ones in both branches, so a track with both returns
        ''' the timed version.
        ''' </summary>
        Private Shared Function GetLocalLyrics(ByVal sourceFile As MediaFile) As LyricsInformation

            Dim lyrics As LyricsInformation = Nothing
            ' On high-latency storage and for video files, only tag values already in memory are
            ' used. No file is opened and no sidecar is probed, which avoids slow reads.
            If sourceFile.Storage.IsHighLatency OrElse File.IsVideoFile(sourceFile.Url) Then
                If sourceFile(TagCode.SynchronisedLyrics).Length > 0 Then
                    lyrics = New LyricsInformation(WebHost.None, sourceFile(TagCode.SynchronisedLyrics))
                ElseIf sourceFile(TagCode.Lyrics).Length > 0 Then
                    lyrics = New LyricsInformation(WebHost.None, sourceFile(TagCode.Lyrics))
                End If
            Else
                lyrics = GetSynchronisedLyrics(sourceFile)
                If lyrics Is Nothing Then
                    lyrics = GetUnsynchronisedLyrics(sourceFile)
                End If
            End If
            Return lyrics

        End Function

        ''' <summary>
        ''' The cache entry is a binary file keyed by artist and title (see
        ''' GetTargetLyricsCacheUrl). Any exception, such as a truncated file, is swallowed and the
        ''' result is Nothing.
        ''' </summary>
        Public Shared Function GetCachedLyrics(ByVal file As MediaFile, ByVal includeMiniLyrics As Boolean) As LyricsInformation
            Try
                ' When asked, downloaded files are checked before the cache, and the .lrc name is
                ' tried before the .txt name.
                If includeMiniLyrics Then
                    Dim lyricsPath As String = GetMiniLyricsFile(file, ".lrc")
                    If String.IsNullOrEmpty(lyricsPath) Then
                        lyricsPath = GetMiniLyricsFile(file, ".txt")
                    End If
                    If Not String.IsNullOrEmpty(lyricsPath) Then
                        Return New LyricsInformation(WebHost.MiniLyrics, lyricsPath)
                    End If
                End If
                Dim targetUrl As Url = GetTargetLyricsCacheUrl(file)
                If Not targetUrl.IsEmpty Then
                    Dim data As Byte() = Win32.NativeIO.File.ReadAllBytes(targetUrl)
                    If data IsNot Nothing Then
                        Dim retrievedLyrics As New LyricsInformation
                        Using stream As New MemoryStream(data)
                            Using reader As New BinaryReader(stream, System.Text.Encoding.UTF8)
                                ' Layout must match RefreshCachedLyrics: one byte for the host,
                                ' then two length-prefixed UTF-8 strings for the source URL and
                                ' the text.
                                retrievedLyrics.Host = CType(reader.ReadByte(), WebHost)
                                retrievedLyrics.SourceUrl = New Url(reader.ReadString())
                                retrievedLyrics.Text = reader.ReadString()
                            End Using
                        End Using
                        ' An entry is kept unless its host is WebHost.LyrDb and its text holds
                        ' that warning marker. Such entries are deleted and treated as a miss.
                        If retrievedLyrics.Host <> WebHost.LyrDb OrElse retrievedLyrics.Text.IndexOf("<b>Warning</b>:", StringComparison.Ordinal) = -1 Then
                            Return retrievedLyrics
                        End If
                        MassStorage.DeleteFile(targetUrl) ' fix corrupted cache items
                    End If
                End If
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Order of sources: pending unsaved edits, then the in-memory tag, then the tag re-read
        ''' from the file, then a .txt beside the track, then the downloads folder. The first
        ''' non-empty one wins.
        ''' </summary>
        Public Shared Function GetUnsynchronisedLyrics(ByVal sourceFile As MediaFile, Optional ByVal lyricFileUrls As Url() = Nothing) As LyricsInformation
            Dim pending As MediaFile = Nothing
            ' If the file has unsaved edits, their Lyrics tag decides alone: an empty edited tag
            ' returns Nothing without checking any file on disk.
            If FileManager.TryGetPendingUnsavedFile(sourceFile.Url, pending) Then
                Return If(pending(TagCode.Lyrics).Length > 0, New LyricsInformation(WebHost.None, pending(TagCode.Lyrics)), Nothing)
            ElseIf sourceFile(TagCode.Lyrics).Length > 0 Then
                Return New LyricsInformation(WebHost.None, sourceFile(TagCode.Lyrics))
            End If
            Dim sourceStorage As Storage = sourceFile.Storage
            Dim lyrics As String
            'check files
            If sourceFile.Status = MediaFileStatus.Opened AndAlso Not File.IsVideoFile(sourceFile.Url) AndAlso sourceStorage.FileExists(sourceFile.Url) Then
                'try embedded lyric
                Try
                    ' Re-reading from disk covers a Lyrics tag that was not loaded into memory. It
                    ' only runs for an opened, non-video file that exists on its storage.
                    lyrics = File.GetFileTags(sourceFile.Url, TagCode.Lyrics)
                    If Not String.IsNullOrEmpty(lyrics) Then
                        Return New LyricsInformation(WebHost.None, lyrics)
                    End If
                Catch
                End Try
            End If
            ' Sidecar files are only looked for on mass storage. The sidecar shares the track's
            ' path and name with its extension swapped, so a.mp3 gives a.txt.
            If sourceStorage.StorageType = StorageType.MassStorage Then
                'try .txt lyrics file
                Try
                    Dim targetFileUrl As Url = sourceFile.Url
                    targetFileUrl.FilenameExtension = ".txt"
                    Dim data As Byte() = Win32.NativeIO.File.ReadAllBytes(targetFileUrl)
                    If data IsNot Nothing Then
                        Return New LyricsInformation(WebHost.Local, StringHelper.GetTextFromData(data))
                    End If
                Catch
                End Try
            End If
            'try minilyrics
            Try
                ' Last resort is the downloads folder, using the naming rules in
                ' GetMiniLyricsDownloadFileUrl.
                lyrics = GetMiniLyricsFile(sourceFile, ".txt")
                If Not String.IsNullOrEmpty(lyrics) Then
                    Return New LyricsInformation(WebHost.MiniLyrics, lyrics)
                End If
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the decoded text of a downloaded lyrics file, or Nothing. A Nothing from
        ''' ReadAllBytes is treated as not found.
        ''' </summary>
        Private Shared Function GetMiniLyricsFile(ByVal file As MediaFile, ByVal ext As String) As String
            Dim targetFileUrl As Url = GetMiniLyricsDownloadFileUrl(file, ext, False)
            If Not targetFileUrl.IsEmpty Then
                Dim data As Byte() = Win32.NativeIO.File.ReadAllBytes(targetFileUrl)
                ' The tag-based name is tried first. The plain filename in the search path is
                ' tried only when that read found nothing and a search path is set.
                If data Is Nothing AndAlso Not Settings.ServicesConfiguration.MiniLyrics.SearchPath.IsEmpty Then
                    targetFileUrl = GetMiniLyricsDownloadFileUrl(file, ext, True)
                    data = Win32.NativeIO.File.ReadAllBytes(targetFileUrl)
                End If
                If data IsNot Nothing Then
                    Return StringHelper.GetTextFromData(data)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Url.Empty when searching downloads is turned off or the file is null, and every
        ''' caller then skips the lookup.
        ''' </summary>
        Public Shared Function GetMiniLyricsDownloadFileUrl(ByVal file As MediaFile, ByVal ext As String, ByVal forceUseFilename As Boolean) As Url
            If Not Settings.ServicesConfiguration.MiniLyrics.SearchDownloaded OrElse file Is Nothing Then Return Url.Empty
            If Settings.ServicesConfiguration.MiniLyrics.SearchPath.IsEmpty Then
                ' With no search path, the download sits beside the track under the track's own
                ' name, so forceUseFilename makes no difference.
                Return FileLocation.BuildUrl(file.Url.FolderPath, file.Url.FilenameWithoutExtension & ext)
            ElseIf forceUseFilename Then
                Return FileLocation.BuildUrl(Settings.ServicesConfiguration.MiniLyrics.SearchPath, file.Url.FilenameWithoutExtension & ext)
            Else
                ' Tag-based name: DiscNo 1, TrackNo 3 and Title "Song" with ".lrc" give "1-03
                ' Song.lrc". With no disc and no numeric track but a TrackNo tag of "A2", the name
                ' is "A2 Song.lrc". The title goes through GetLocalFilename first.
                Dim prefix As String = If(file(TagCode.DiscNo).Length = 0, "", file(TagCode.DiscNo) & "-")
                If file.TrackNo > 0 Then
                    prefix &= file.TrackNo.ToString("00") & " "
                ElseIf file(TagCode.TrackNo).Length > 0 Then
                    prefix &= file(TagCode.TrackNo) & " "
                End If
                Return FileLocation.BuildUrl(Settings.ServicesConfiguration.MiniLyrics.SearchPath, prefix & FileLocation.GetLocalFilename(file(TagCode.Title)) & ext)
            End If
        End Function

        ''' <summary>
        ''' Mirrors GetUnsynchronisedLyrics but reads the SynchronisedLyrics tag, .lrc sidecars and
        ''' .lrc downloads. It uses the same order and the same rule that pending edits decide
        ''' alone.
        ''' </summary>
        Public Shared Function GetSynchronisedLyrics(ByVal sourceFile As MediaFile, Optional ByVal lyricFileUrls As Url() = Nothing) As LyricsInformation
            Dim pending As MediaFile = Nothing
            If FileManager.TryGetPendingUnsavedFile(sourceFile.Url, pending) Then
                Return If(pending(TagCode.SynchronisedLyrics).Length > 0, New LyricsInformation(WebHost.None, pending(TagCode.SynchronisedLyrics)), Nothing)
            ElseIf sourceFile(TagCode.SynchronisedLyrics).Length > 0 Then
                Return New LyricsInformation(WebHost.None, sourceFile(TagCode.SynchronisedLyrics))
            End If
            Dim sourceStorage As Storage = sourceFile.Storage
            Dim lyrics As String
            'check files
            If sourceFile.Status = MediaFileStatus.Opened AndAlso Not File.IsVideoFile(sourceFile.Url) AndAlso sourceStorage.FileExists(sourceFile.Url) Then
                'try embedded lyric
                Try
                    ' Uses the same guard as the plain-lyrics lookup: only an opened, existing,
                    ' non-video file is re-read.
                    lyrics = File.GetFileTags(sourceFile.Url, TagCode.SynchronisedLyrics)
                    If Not String.IsNullOrEmpty(lyrics) Then
                        Return New LyricsInformation(WebHost.None, lyrics)
                    End If
                Catch
                End Try
            End If
            ' For example, C:\Music\a.flac is checked for C:\Music\a.lrc.
            If sourceStorage.StorageType = StorageType.MassStorage Then
                'try .lrc lyrics file
                Try
                    Dim targetFileUrl As Url = sourceFile.Url
                    targetFileUrl.FilenameExtension = ".lrc"
                    Dim data As Byte() = Win32.NativeIO.File.ReadAllBytes(targetFileUrl)
                    If data IsNot Nothing Then
                        Return New LyricsInformation(WebHost.Local, StringHelper.GetTextFromData(data))
                    End If
                Catch
                End Try
            End If
            'try minilyrics
            Try
                ' A failure while reading from the downloads folder is swallowed, so the method
                ' just returns Nothing.
                lyrics = GetMiniLyricsFile(sourceFile, ".lrc")
                If Not String.IsNullOrEmpty(lyrics) Then
                    Return New LyricsInformation(WebHost.MiniLyrics, lyrics)
                End If
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' A sidecar can only exist on mass storage, so any other storage type answers False. An
        ''' exception while probing also gives False.
        ''' </summary>
        Public Shared Function UnsynchronisedLyricsFileExists(ByVal file As MediaFile) As Boolean
            If file.Storage.StorageType <> StorageType.MassStorage Then Return False
            Try
                Dim targetFileUrl As Url = file.Url
                targetFileUrl.FilenameExtension = ".txt"
                Return Win32.NativeIO.File.Exists(targetFileUrl)
            Catch
            End Try
            Return False
        End Function

        Public Shared Function SynchronisedLyricsFileExists(ByVal file As MediaFile) As Boolean
            If file.Storage.StorageType <> StorageType.MassStorage Then Return False
            Try
                Dim targetFileUrl As Url = file.Url
                targetFileUrl.FilenameExtension = ".lrc"
                Return Win32.NativeIO.File.Exists(targetFileUrl)
            Catch
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Sets the file's two has-lyrics flags from its tags and, only when both tags are empty,
        ''' from sidecar files sharing its base name.
        ''' </summary>
        Public Shared Sub SetHasLyrics(ByVal file As MediaFile)
            Dim unsync As Boolean = False
            Dim sync As Boolean = If(file(TagCode.SynchronisedLyrics).Length = 0, False, True)
            If file(TagCode.Lyrics).Length > 0 Then
                ' Timed text stored in the plain Lyrics tag counts as synchronised, not
                ' unsynchronised.
                If Lyrics.IsSynchronisedLyrics(file(TagCode.Lyrics)) Then
                    sync = True
                Else
                    unsync = True
                End If
            End If
            If Not unsync AndAlso Not sync Then
                Try
                    ' Lists every file named like the track with any extension, top folder only.
                    ' The extensions are compared case-insensitively, so A.LRC sets the
                    ' synchronised flag.
                    For Each fileUrl As Url In Win32.NativeIO.Directory.EnumerateUrls(file.Url.FolderPath, file.Url.FilenameWithoutExtension & ".*", Win32.DirectorySearchOption.TopDirectoryOnly, False)
                        If String.Compare(fileUrl.FilenameExtension, ".txt", StringComparison.OrdinalIgnoreCase) = 0 Then
                            unsync = True
                        ElseIf String.Compare(fileUrl.FilenameExtension, ".lrc", StringComparison.OrdinalIgnoreCase) = 0 Then
                            sync = True
                        End If
                    Next fileUrl
                Catch
                End Try
            End If
            file.SetHasLyrics(unsync, sync)
        End Sub

        ''' <summary>
        ''' Writes the lyrics to the cache entry, or clears it. Downloaded files are only ever
        ''' deleted here, never written.
        ''' </summary>
        Public Shared Sub RefreshCachedLyrics(ByVal file As MediaFile, ByVal lyrics As LyricsInformation)
            Try
                Dim targetUrl As Url = GetTargetLyricsCacheUrl(file)
                If Not targetUrl.IsEmpty Then
                    ' Null or empty text means the lyrics were removed. The cache entry and both
                    ' downloaded files (.lrc and .txt) are deleted, so a later lookup cannot bring
                    ' them back.
                    If lyrics Is Nothing OrElse String.IsNullOrEmpty(lyrics.Text) Then
                        If Win32.NativeIO.File.Exists(targetUrl) Then
                            Win32.NativeIO.File.Delete(targetUrl, True)
                        End If
                        DeleteMiniLyricsFile(file, ".lrc")
                        DeleteMiniLyricsFile(file, ".txt")
                    Else
                        ' FileMode.Create truncates any old entry. The host byte goes straight to
                        ' the stream before the two strings, giving the layout GetCachedLyrics
                        ' reads.
                        Using fs As FileStream = MassStorage.OpenFileWriteStream(targetUrl, FileMode.Create)
                            Using writer As New BinaryWriter(fs, System.Text.Encoding.UTF8)
                                fs.WriteByte(CType(lyrics.Host, Byte))
                                writer.Write(lyrics.SourceUrl.ToString())
                                writer.Write(lyrics.Text)
                            End Using
                        End Using
                    End If
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Checks the same two places GetMiniLyricsFile reads from, and deletes the first one that
        ''' exists.
        ''' </summary>
        Private Shared Sub DeleteMiniLyricsFile(ByVal file As MediaFile, ByVal ext As String)
            Dim targetFileUrl As Url = GetMiniLyricsDownloadFileUrl(file, ext, False)
            If Not targetFileUrl.IsEmpty Then
                If Win32.NativeIO.File.Exists(targetFileUrl) Then
                    StorageManager.DeleteFile(targetFileUrl, False, True)
                ElseIf Not Settings.ServicesConfiguration.MiniLyrics.SearchPath.IsEmpty Then
                    targetFileUrl = GetMiniLyricsDownloadFileUrl(file, ext, True)
                    If Win32.NativeIO.File.Exists(targetFileUrl) Then
                        StorageManager.DeleteFile(targetFileUrl, False, True)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the configured providers that come after the given one, in order. With [A, B, C]
        ''' and B the result is [C]. A provider not in the list gives an empty list.
        ''' </summary>
        Public Shared Function GetRemainingProviders(ByVal provider As WebHost) As List(Of WebHost)
            Dim results As New List(Of WebHost)
            ' WebHost.None starts adding at once, so it returns the whole list.
            Dim startAdding As Boolean = provider = WebHost.None
            For index As Integer = 0 To Settings.TaggingSettings.Lyrics.Providers.Count - 1
                If Settings.TaggingSettings.Lyrics.Providers(index) = provider Then
                    startAdding = True
                ElseIf startAdding Then
                    results.Add(Settings.TaggingSettings.Lyrics.Providers(index))
                End If
            Next index
            Return results
        End Function

        ''' <summary>
        ''' Returns Url.Empty unless both Artist and Title have values, so untitled tracks are never
        ''' cached.
        ''' </summary>
        Private Shared Function GetTargetLyricsCacheUrl(ByVal file As MediaFile) As Url
            If file Is Nothing OrElse Not file.TagHasValue(TagCode.Artist) OrElse Not file.TagHasValue(TagCode.Title) Then Return Url.Empty
            Dim hash As Integer = StringComparer.OrdinalIgnoreCase.GetHashCode(file(TagCode.Artist))
            ' The artist hash also picks one of 32 subfolders. An artist hash of -70 with title
            ' hash 12 gives "6\-70#12.dat", since Abs(-70) Mod 32 = 6. Both hashes ignore case, so
            ' case-only tag differences share an entry. Abs of Integer.MinValue would throw
            ' OverflowException, which the callers' Try blocks catch.
            Return FileLocation.BuildUrl(ResourceCacheManager.LyricsCachePath, Math.Abs(hash) Mod 32 & "\" & hash & "#" & StringComparer.OrdinalIgnoreCase.GetHashCode(file(TagCode.Title)) & ".dat")
        End Function

#End Region

#Region "Save"

        Public Shared Sub SaveSynchronisedLyricsToFolderFile(ByVal file As MediaFile, ByVal lyrics As String)
            SaveLyricsToFolderFile(file, lyrics, ".lrc")
        End Sub

        Public Shared Sub SaveUnsynchronisedLyricsToFolderFile(ByVal file As MediaFile, ByVal lyrics As String)
            SaveLyricsToFolderFile(file, lyrics, ".txt")
        End Sub

        ''' <summary>
        ''' Picks .lrc or .txt from the text itself, using the same test as SetHasLyrics.
        ''' </summary>
        Public Shared Sub SaveLyricsToFolderFile(ByVal file As MediaFile, ByVal lyricsText As String)
            If Lyrics.IsSynchronisedLyrics(lyricsText) Then
                SaveLyricsToFolderFile(file, lyricsText, ".lrc")
            Else
                SaveLyricsToFolderFile(file, lyricsText, ".txt")
            End If
        End Sub

        ''' <summary>
        ''' Works on the sidecar beside the track. Empty or null lyrics delete that sidecar instead
        ''' of writing an empty file.
        ''' </summary>
        Private Shared Sub SaveLyricsToFolderFile(ByVal file As MediaFile, ByVal lyrics As String, ByVal extension As String)
            Dim targetFileUrl As Url = file.Url
            targetFileUrl.FilenameExtension = extension
            If String.IsNullOrEmpty(lyrics) Then
                If StorageManager.FileExists(targetFileUrl) Then
                    StorageManager.DeleteFile(targetFileUrl, False, True)
                End If
            Else
                ' FileMode.Create replaces any existing sidecar. The text is written with
                ' StreamWriter's default encoding.
                Using fs As Stream = StorageManager.OpenWriteStream(targetFileUrl, FileMode.Create, 4096)
                    Using sw As New StreamWriter(fs)
                        fs.SetLength(lyrics.Length)
                        sw.Write(lyrics)
                    End Using
                End Using
            End If
        End Sub

#End Region

#Region "Now Playing"

        ''' <summary>
        ''' Every call starts a new background thread. That thread aborts the previous one before
        ''' doing any work, so earlier lookups stop. Any exception, including one from
        ''' completionHandler, is swallowed.
        ''' </summary>
        Public Shared Sub RetrieveLyrics(ByVal file As MediaFile, ByVal completionHandler As LyricsNotificationDelegate, ByVal providers As List(Of WebHost))
            Dim previousThread As Thread = retrieveLyricsThread
            retrieveLyricsThread = New Thread(
                Sub()
                    Try
                        ' The abort runs on the new thread, so the caller returns at once.
                        If previousThread IsNot Nothing AndAlso previousThread.IsAlive Then
                            previousThread.Abort()
                        End If
                        Dim queryRequest As New WebQueryContext()
                        queryRequest.SourceFile = file
                        LyricsManager.ProcessLyricsRequest(queryRequest, Nothing, providers)
                        completionHandler.Invoke(file, CType(queryRequest.Results, LyricsInformation), queryRequest.ResultsFromWeb)
                    Catch ex As Exception
                    End Try
                End Sub)
            retrieveLyricsThread.IsBackground = True
            retrieveLyricsThread.Start()
        End Sub

        ''' <summary>
        ''' Always sets Results and Completed, even after an exception, so threads waiting on the
        ''' request are not left with an unfinished state.
        ''' </summary>
        Private Shared Sub ProcessLyricsRequest(ByVal request As WebQueryContext, Optional ByVal webSearchHandler As System.Windows.Forms.MethodInvoker = Nothing, Optional ByVal hosts As List(Of WebHost) = Nothing)
            Dim lyrics As LyricsInformation = Nothing
            Try
                Dim sourceFile As MediaFile = request.SourceFile
                ' For Asx items the lyrics come from the file named in the item's Origin tag, not
                ' from the Asx entry itself.
                If File.GetCodec(sourceFile) <> FileCodec.Asx Then
                    lyrics = GetLocalLyrics(sourceFile)
                Else
                    lyrics = GetLocalLyrics(FileManager.GetFile(CType(sourceFile(TagCode.Origin), Url)))
                End If
                ' Goes online only when nothing local was found, and only if hosts were given or
                ' auto-download is on. The track also needs an Artist and Title and must not have
                ' lyrics search turned off.
                If lyrics Is Nothing AndAlso (hosts IsNot Nothing OrElse Settings.TaggingSettings.Lyrics.AutoDownload) AndAlso sourceFile.TagHasValue(TagCode.Artist) AndAlso sourceFile.TagHasValue(TagCode.Title) AndAlso Not sourceFile.IsLyricsSearchDisabled Then
                    request.ResultsFromWeb = True
                    ' Uses the cache only for the default provider list. The reference test means
                    ' an explicit provider subset always bypasses the cache and queries the web.
                    If hosts Is Nothing OrElse hosts Is Settings.TaggingSettings.Lyrics.Providers Then
                        lyrics = GetCachedLyrics(sourceFile, False)
                    End If
                    If lyrics Is Nothing Then
                        request.WebSearchInProgress = True
                        Try
                            If webSearchHandler IsNot Nothing Then
                                webSearchHandler.Invoke()
                            End If
                            ' A web hit is saved to the cache at once, so the next lookup for the
                            ' same artist and title does not go online.
                            lyrics = WebServices.LyricsQuery.GetLyrics(sourceFile, hosts)
                            If lyrics IsNot Nothing Then
                                LyricsManager.RefreshCachedLyrics(sourceFile, lyrics)
                            End If
                        Catch
                        End Try
                        request.WebSearchInProgress = False
                    End If
                End If
            Catch
            End Try
            ' HTML entity decoding is applied to every result, whether it came from tags, files,
            ' the cache or the web.
            If lyrics IsNot Nothing AndAlso Not String.IsNullOrEmpty(lyrics.Text) Then
                lyrics.Text = StringHelper.DecodeHtmlEntities(lyrics.Text)
            End If
            request.Results = lyrics
            request.Completed = True
        End Sub

#End Region

        ''' <summary>
        ''' Serves lyrics for the song now playing. At most one request is active per artist and
        ''' title. Repeated calls for the same song reuse the result or wait for it, and requests
        ''' are numbered so only the newest one triggers callbacks.
        ''' </summary>
        Public Class NowPlaying

#Region "Shared"

            ''' <summary>
            ''' lastArtist and lastTitle identify the song that activeRequest belongs to. They are
            ''' compared case-insensitively.
            ''' </summary>
            Private Shared lastArtist As String
            Private Shared lastTitle As String
            Private Shared activeRequest As WebQueryContext
            ''' <summary>
            ''' Raised for every new song and by AbortRetrieval. A worker only invokes its callback
            ''' while its request Id still equals this value.
            ''' </summary>
            Private Shared latestRequestNumber As Integer = 0
            ''' <summary>
            ''' Threads started for the current song. On a song change the list is handed to the
            ''' next worker and replaced with a new one.
            ''' </summary>
            Private Shared threadList As List(Of Thread) = New List(Of Thread)

            ''' <summary>
            ''' Serialises the start-up decision so two callers cannot both create a request for the
            ''' same song.
            ''' </summary>
            Private Shared ReadOnly startupLock As New Object

            Public Shared Sub Dispose()
                For index As Integer = threadList.Count - 1 To 0 Step -1
                    If threadList(index).IsAlive Then
                        threadList(index).Abort()
                    End If
                Next index
            End Sub

            ''' <summary>
            ''' Does nothing when no request is active. Otherwise it raises the request number so
            ''' running workers skip their callbacks, then aborts them and forgets the current song.
            ''' </summary>
            Public Shared Sub AbortRetrieval()
                If activeRequest IsNot Nothing Then
                    latestRequestNumber += 1
                    For index As Integer = threadList.Count - 1 To 0 Step -1
                        If threadList(index).IsAlive Then
                            threadList(index).Abort()
                        End If
                    Next index
                    threadList.Clear()
                    lastArtist = Nothing
                    lastTitle = Nothing
                    activeRequest = Nothing
                End If
            End Sub

#End Region

            Public Shared Sub RetrieveLyrics(ByVal webSearchHandler As System.Windows.Forms.MethodInvoker, ByVal completionHandler As LyricsNotificationDelegate, Optional ByVal provders As List(Of WebHost) = Nothing)
                RetrieveLyrics(Player.CurrentMedia, provders, webSearchHandler, completionHandler, False)
            End Sub

            Public Shared Function RetrieveLyrics(ByVal completionHandler As LyricsNotificationDelegate) As LyricsInformation
                Return RetrieveLyrics(Player.CurrentMedia, Nothing, Nothing, completionHandler, True)
            End Function

            ''' <summary>
            ''' Returns lyrics only when they are known at once: a completed request or, with
            ''' returnResult set, a local hit. Otherwise it starts a worker and returns Nothing, and
            ''' the answer arrives through completionHandler.
            ''' </summary>
            Private Shared Function RetrieveLyrics(ByVal file As MediaFile, ByVal provders As List(Of WebHost), ByVal webSearchHandler As System.Windows.Forms.MethodInvoker, ByVal completionHandler As LyricsNotificationDelegate, ByVal returnResult As Boolean) As LyricsInformation
                SyncLock startupLock
                    ' Slots: 0 file, 1 providers, 2 search callback, 3 completion callback, 4 the
                    ' previous song's threads (Nothing for the same song), 5 the request the
                    ' worker serves.
                    Dim parameters As Object() = New Object() {file, provders, webSearchHandler, completionHandler, Nothing, activeRequest}
                    If file Is Nothing Then
                        AbortRetrieval()
                        If completionHandler IsNot Nothing AndAlso Not returnResult Then completionHandler.Invoke(file, Nothing, False)
                        Return Nothing
                    ElseIf String.Compare(file.GetSearchArtist(), lastArtist, StringComparison.OrdinalIgnoreCase) <> 0 OrElse String.Compare(file(TagCode.Title), lastTitle, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        latestRequestNumber += 1
                        activeRequest = New WebQueryContext
                        activeRequest.Id = latestRequestNumber
                        activeRequest.SourceFile = file
                        lastArtist = file.GetSearchArtist()
                        lastTitle = file(TagCode.Title)
                        ' The worker gets the old song's threads to abort. New threads go into a
                        ' fresh list.
                        parameters(4) = threadList
                        parameters(5) = activeRequest
                        threadList = New List(Of Thread)
                        ' The synchronous caller first gets a quick local and cache lookup. A hit
                        ' marks the request complete with no web flag, so no worker is started.
                        If returnResult Then
                            Dim lyrics As LyricsInformation = LyricsManager.FindLyrics(file)
                            If lyrics IsNot Nothing Then
                                activeRequest.Results = lyrics
                                activeRequest.ResultsFromWeb = False
                                activeRequest.Completed = True
                                Return lyrics
                            End If
                        End If
                    ElseIf activeRequest.Completed Then
                        ' For the same song with a finished request, the stored result is returned
                        ' and the callback is only used by the asynchronous overload.
                        Dim lyrics As LyricsInformation = CType(activeRequest.Results, LyricsInformation)
                        If completionHandler IsNot Nothing AndAlso Not returnResult Then completionHandler.Invoke(file, lyrics, activeRequest.ResultsFromWeb)
                        Return lyrics
                    End If
                    ' Reached for a new song without a quick hit, or for the same song still being
                    ' worked on. In the second case the worker waits on the request's lock and
                    ' then only notifies.
                    Dim newThread As New Thread(AddressOf LyricsManager.NowPlaying.RetrieveLyrics)
                    newThread.IsBackground = True
                    threadList.Add(newThread)
                    newThread.Start(parameters)
                End SyncLock
                Return Nothing
            End Function

            ''' <summary>
            ''' Worker body. It unpacks the slots filled by the start-up method, does the lookup
            ''' once per request, and notifies only if its request is still the newest.
            ''' </summary>
            Private Shared Sub RetrieveLyrics(ByVal parameters As Object)
                Try
                    Dim originalParams As Object() = CType(parameters, Object())
                    Dim file As MediaFile = CType(originalParams(0), MediaFile)
                    Dim hosts As List(Of WebHost) = CType(originalParams(1), List(Of WebHost))
                    Dim webSearchHandler As System.Windows.Forms.MethodInvoker = CType(originalParams(2), System.Windows.Forms.MethodInvoker)
                    Dim completionHandler As LyricsNotificationDelegate = CType(originalParams(3), LyricsNotificationDelegate)
                    Dim threads As List(Of Thread) = CType(originalParams(4), List(Of Thread))
                    Dim searchRequest As WebQueryContext = CType(originalParams(5), WebQueryContext)
                    ' Aborts the previous song's threads from the last one down to index 1,
                    ' leaving the thread at index 0 running.
                    If threads IsNot Nothing Then
                        For index As Integer = threads.Count - 1 To 1 Step -1
                            If threads(index).IsAlive Then
                                threads(index).Abort()
                            End If
                        Next index
                    End If
                    Dim requestAdded As Boolean
                    ' The lock makes later workers for the same request wait for the first, which
                    ' does the lookup while the others only see Completed.
                    SyncLock searchRequest.RetrieveLock
                        requestAdded = Not searchRequest.Completed
                        If requestAdded Then LyricsManager.ProcessLyricsRequest(searchRequest, webSearchHandler, hosts)
                    End SyncLock
                    ' A request superseded by a newer song or by AbortRetrieval gets no callback.
                    ' A failure inside the callback is swallowed.
                    If searchRequest.Id = latestRequestNumber Then
                        Dim lyrics As LyricsInformation = CType(searchRequest.Results, LyricsInformation)
                        If completionHandler IsNot Nothing Then
                            Try
                                completionHandler.Invoke(file, lyrics, searchRequest.ResultsFromWeb)
                            Catch ex As Exception
                            End Try
                        End If
                        ' The display is told only by the worker that actually did the lookup, so
                        ' callers that just waited do not cause repeat notices.
                        If requestAdded AndAlso CdArtDisplay.Enabled AndAlso lyrics IsNot Nothing Then CdArtDisplay.NotifyNewLyrics(lyrics.ParsedText)
                    End If
                Catch ex As Exception
                End Try
            End Sub

        End Class

    End Class

End Namespace
