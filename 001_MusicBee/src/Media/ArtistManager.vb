' Gathers artist data for the player: biographies, similar-artist lists, rotating now-playing
' backdrop pictures and artist thumbnails. Each lookup checks an in-memory or on-disk cache under
' the resource cache folders first, queries WebServices only on a miss, and writes the result back
' so later calls stay local. Slow work runs on background threads: a per-request biography worker,
' a low-priority similar-artist refresher, and a backdrop loop for the current track that is
' aborted and restarted as the artists change. Shared fields are guarded by SyncLock on dedicated
' objects or on the collections themselves. Results reach callers through delegates they pass in.
Imports MusicBee.Net
Imports MusicBee.Win32
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Net

Namespace Media
''' <summary>
''' Holds only shared members and nested classes, so callers use the nested types directly and no
''' instance is ever needed.
''' </summary>
Friend Class ArtistManager

#Region "Public Static Functions"
    ''' <summary>
    ''' Called at shutdown to abort the similar-artist refresh thread, the backdrop loop (which also
    ''' unhooks its player events) and the latest biography worker. Each nested Dispose checks its
    ''' own thread first, so parts that never started are skipped.
    ''' </summary>
    Public Shared Sub Dispose()
        Recommendations.Dispose()
        Backdrops.NowPlaying.Dispose()
        Biography.NowPlaying.Dispose()
    End Sub
#End Region

#Region "Public Shared Properties"
    ''' <summary>
    ''' A location set in the tagging settings takes priority. Otherwise the default 'Artist
    ''' Pictures' folder under the library root is built on first use, kept in
    ''' artistPictureLocationValue, and reused for the rest of the process. User thumbnails live in
    ''' its 'Thumb' subfolder, and saved backdrops are matched by artist file name at its top level.
    ''' </summary>
    Public Shared ReadOnly Property PicturesLocation As FolderLocation
        Get
            If Not Settings.TaggingSettings.Artwork.ArtistPicturesLocation.IsEmpty Then
                Return Settings.TaggingSettings.Artwork.ArtistPicturesLocation
            Else
                If artistPictureLocationValue.IsEmpty Then
                    artistPictureLocationValue = FolderLocation.BuildPath(Library.RootFolderPath, "Artist Pictures")
                End If
                Return artistPictureLocationValue
            End If
        End Get
    End Property
    ''' <summary>
    ''' Stays empty until the first fallback read of PicturesLocation fills it.
    ''' </summary>
    Private Shared artistPictureLocationValue As FolderLocation
#End Region

#Region "Public Shared Methods"
    ''' <summary>
    ''' Merges the distinct Artist and tagged Album Artist values into one case-insensitive set, so
    ''' 'abc' and 'ABC' count once. Because the set's comparer ignores case, the literal 'Various
    ''' Artists' is removed in any casing.
    ''' </summary>
    Public Shared Function GetDistinctArtists() As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each artist In Library.GetDistinctValues(TagCode.Artist)
            result.Add(artist)
        Next
        For Each artist In Library.GetDistinctValues(TagCode.AlbumArtistTagged)
            result.Add(artist)
        Next
        If result.Contains("Various Artists") Then result.Remove("Various Artists")
        Return result
    End Function
#End Region

#Region "Artist Biography"
    ''' <summary>
    ''' Retrieves biography text in two ways: a synchronous path for any artist, and a NowPlaying
    ''' path that runs on a worker thread. Both share the '.bio.dat' files in ArtistDataCachePath.
    ''' </summary>
    Public Class Biography
        ''' <summary>
        ''' Looks for a cached file named after the artist, using '.bioshort.dat' for summaries and
        ''' '.bio.dat' for full text. The web service is called only when ReadAllBytes yields
        ''' Nothing. A cached file whose whole content is exactly 'Read more on Last.f' is returned
        ''' as an empty string. An empty web result is still written, so a later call finds a
        ''' zero-length file and returns '' without a web request.
        ''' </summary>
        Public Shared Function RetrieveText(ByVal artist As String, Optional ByVal summaryOnly As Boolean = False) As String
            Dim file As Url = FileLocation.BuildUrl(ResourceCacheManager.ArtistDataCachePath, FileLocation.GetLocalFilename(artist) & If(summaryOnly, ".bioshort.dat", ".bio.dat"))

            Dim bytes As Byte() = NativeIO.File.ReadAllBytes(file)
            If Not bytes Is Nothing Then
                Dim text As String = System.Text.Encoding.UTF8.GetString(bytes)
                If String.Compare(text, "Read more on Last.f", StringComparison.Ordinal) = 0 Then
                    Return ""
                Else
                    Return text
                End If
            End If

            Dim bio As ItemMetadata = WebServices.ArtistProfileQuery.GetArtistBiography(artist, If(summaryOnly, WebServices.ArtistProfileAttributes.BiographySummary, WebServices.ArtistProfileAttributes.BiographyFull))
            ' WikiText may be null; it is normalised to '' so both the caller and the cache file
            ' receive text.
            Dim result As String = If(String.IsNullOrEmpty(bio.WikiText), "", bio.WikiText)

            ' A summary request is always cached. A full request is cached only when the service
            ' returned real full text, so a full request that came back as just a summary is
            ' retried next time instead of being stored as '.bio.dat'.
            If summaryOnly OrElse Not bio.WikiTextIsSummary Then
                ' The write sits in the Finally block so that a Thread.Abort on this thread cannot
                ' stop it partway and leave a truncated cache file. The runtime defers a thread
                ' abort until the Finally block ends.
                Try
                Finally
                    Using fileStream As FileStream = NativeIO.File.OpenWriteStream(file, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None, 4096, False)
                        Using s As New StreamWriter(fileStream)
                            s.Write(result)
                        End Using
                    End Using
                End Try
            End If

            Return result
        End Function

#Region "Now Playing Biography Retriever"
        ''' <summary>
        ''' Fetches the biography of the playing artist on a background thread. Each new artist
        ''' raises latestRequestNumber and gets a fresh WebQueryContext. Workers compare their
        ''' request Id with that counter before reporting, so results for an artist that is no
        ''' longer current are dropped. Repeat calls for the same artist reuse the context and its
        ''' stored result.
        ''' </summary>
        Public Class NowPlaying
            ''' <summary>
            ''' Id of the newest request. It is raised by a new artist and by AbortRetrieval, which
            ''' keeps older workers from calling back.
            ''' </summary>
            Private Shared latestRequestNumber As Integer = 0
            ''' <summary>
            ''' Search form of the artist the active request serves. It is set to Nothing by
            ''' AbortRetrieval, so the next call always starts a new request.
            ''' </summary>
            Private Shared lastArtist As String
            ''' <summary>
            ''' Context shared with the workers. Its RetrieveLock serialises workers for the same
            ''' artist, and Completed and Results let later calls reply at once.
            ''' </summary>
            Private Shared activeRequest As WebQueryContext
            ''' <summary>
            ''' Most recently started worker; it is handed to the next new-artist worker, which
            ''' aborts it.
            ''' </summary>
            Private Shared workerThread As Thread
            ''' <summary>
            ''' Serialises the public RetrieveBiography so that request numbering and context
            ''' replacement happen as one step.
            ''' </summary>
            Private Shared ReadOnly startupLock As New Object()

            ''' <summary>
            ''' Aborts only the most recently started worker; earlier ones are aborted by their
            ''' successors.
            ''' </summary>
            Public Shared Sub Dispose()
                If Not workerThread Is Nothing AndAlso workerThread.IsAlive Then
                    workerThread.Abort()
                End If
            End Sub

            ''' <summary>
            ''' Does nothing if there is no active context. Otherwise it invalidates any pending
            ''' completion by raising the request number, aborts the last worker, and forgets the
            ''' artist and context. The next RetrieveBiography therefore starts from scratch, even
            ''' for the same artist.
            ''' </summary>
            Public Shared Sub AbortRetrieval()
                If Not activeRequest Is Nothing Then
                    latestRequestNumber += 1

                    If Not workerThread Is Nothing AndAlso workerThread.IsAlive Then
                        workerThread.Abort()
                        workerThread = Nothing
                    End If

                    lastArtist = Nothing
                    activeRequest = Nothing
                End If
            End Sub

            ''' <summary>
            ''' Returns immediately. The handler is called synchronously here when there is no
            ''' artist or when a finished request for the same artist exists; otherwise it is called
            ''' later on a worker thread. The parameter array is built before the branch so that a
            ''' repeat call on an unfinished request already carries the current context and no
            ''' thread to abort.
            ''' </summary>
            Public Shared Sub RetrieveBiography(ByVal webSearchHandler As MethodInvoker, ByVal completionHandler As ArtistBioNotificationDelegate)
                SyncLock startupLock
                    Dim file As MediaFile = Player.CurrentMedia
                    Dim threadInitParameters As Object() = {file, webSearchHandler, completionHandler, Nothing, activeRequest}
                    ' With no track or an empty Artist tag, any running request is cancelled and
                    ' the handler receives Nothing with fromWeb set to False.
                    If file Is Nothing OrElse String.IsNullOrEmpty(file(TagCode.Artist)) Then
                        AbortRetrieval()
                        completionHandler(file, Nothing, False)
                        Return
                    End If
                    ' A different search artist, compared ignoring case, starts a new request with
                    ' a new Id and context, and passes the previous worker on to be aborted.
                    ' Example: going from 'abc' to 'ABC' is no change, but going to 'xyz' raises
                    ' the counter from 4 to 5, so a worker still holding Id 4 stays silent.
                    If String.Compare(file.GetSearchArtist, lastArtist, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        latestRequestNumber += 1
                        activeRequest = New WebQueryContext()
                        activeRequest.Id = latestRequestNumber
                        activeRequest.SourceFile = file
                        lastArtist = file.GetSearchArtist
                        threadInitParameters(3) = workerThread
                        threadInitParameters(4) = activeRequest
                    ElseIf activeRequest.Completed Then
                        completionHandler(file, DirectCast(activeRequest.Results, ItemMetadata), activeRequest.ResultsFromWeb)
                        Return
                    End If
                    ' Reached for a new artist, or for the same artist while its request is still
                    ' running. In the second case the new worker blocks on RetrieveLock, finds
                    ' Completed set, and only delivers the stored result.
                    workerThread = New Thread(AddressOf RetrieveBiography)
                    workerThread.IsBackground = True
                    workerThread.Start(threadInitParameters)
                End SyncLock
            End Sub
            ''' <summary>
            ''' Worker body. It unpacks, in order, the file, the web-search callback, the completion
            ''' handler, the thread to abort and the request context. Each context is fetched at
            ''' most once, because the Completed check and the fetch both run under that context's
            ''' RetrieveLock.
            ''' </summary>
            Private Shared Sub RetrieveBiography(ByVal parameters As Object)
                Try
                    Dim threadInitParameters As Object() = DirectCast(parameters, Object())

                    Dim file As MediaFile = DirectCast(threadInitParameters(0), MediaFile)
                    Dim webSearchHandler As MethodInvoker = DirectCast(threadInitParameters(1), MethodInvoker)

                    Dim completionHandler As ArtistBioNotificationDelegate = DirectCast(threadInitParameters(2), ArtistBioNotificationDelegate)
                    Dim termThread = DirectCast(threadInitParameters(3), Thread)
                    Dim activeRequest = DirectCast(threadInitParameters(4), WebQueryContext)

                    ' The predecessor is aborted from this worker rather than from the caller. Any
                    ' wait for it, for example while it finishes a cache write in a Finally block,
                    ' therefore falls on this thread.
                    If Not termThread Is Nothing AndAlso termThread.IsAlive Then
                        termThread.Abort()
                    End If
                    SyncLock activeRequest.RetrieveLock
                        If Not activeRequest.Completed Then
                            Dim results As ItemMetadata = Nothing
                            Dim searchArtist As String = file.GetSearchArtist

                            Dim bioFileUrl As Url = FileLocation.BuildUrl(ResourceCacheManager.ArtistDataCachePath, FileLocation.GetLocalFilename(searchArtist) & ".bio.dat")
                            Dim bytes As Byte() = NativeIO.File.ReadAllBytes(bioFileUrl)

                            ' A cached '.bio.dat' is taken as full text without a web call, and
                            ' ResultsFromWeb is not set.
                            If Not bytes Is Nothing Then
                                results = New ItemMetadata()
                                results.WikiText = System.Text.Encoding.UTF8.GetString(bytes)
                            Else
                                ' ResultsFromWeb and WebSearchInProgress are set before the
                                ' callback, so the caller can show a searching state. The
                                ' webSearchHandler runs on this worker thread.
                                activeRequest.ResultsFromWeb = True
                                activeRequest.WebSearchInProgress = True
                                Try
                                    If Not webSearchHandler Is Nothing Then webSearchHandler()
                                    results = WebServices.ArtistProfileQuery.GetArtistBiography(searchArtist, WebServices.ArtistProfileAttributes.BiographyFull)
                                    ' Only full, non-empty text is cached. A summary or empty
                                    ' reply leaves no file, so the next play of this artist
                                    ' queries the web again.
                                    If Not (results.WikiTextIsSummary OrElse String.IsNullOrEmpty(results.WikiText)) Then
                                        Try
                                        Finally
                                            ' Written inside Finally for the same reason as in
                                            ' RetrieveText: an abort from a newer worker cannot
                                            ' cut the file short.
                                            Using stream As FileStream = NativeIO.File.OpenWriteStream(bioFileUrl, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None, 4096, False)
                                                Using writer As New StreamWriter(stream)
                                                    writer.Write(results.WikiText)
                                                End Using
                                            End Using
                                        End Try
                                    End If
                                Catch
                                End Try
                                ' Reached after success and after any swallowed web or file error.
                                ' On error, results may still be Nothing, which is stored and
                                ' reported like any other result.
                                activeRequest.WebSearchInProgress = False
                            End If

                            ' Results are stored before Completed is set, both under RetrieveLock,
                            ' so a worker waiting on the same context reads a finished result.
                            activeRequest.Results = results
                            activeRequest.Completed = True
                        End If
                    End SyncLock
                    ' Reports only if no newer request or abort has happened since this request
                    ' was created; otherwise the result stays unused in the context.
                    If activeRequest.Id = latestRequestNumber Then
                        Try
                            completionHandler(file, DirectCast(activeRequest.Results, ItemMetadata), activeRequest.ResultsFromWeb)
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception
                End Try
            End Sub
        End Class
#End Region
    End Class
#End Region

#Region "Artist Similarity"
    ''' <summary>
    ''' Builds similar-artist lists per seed artist, cached at three levels. The memory cache holds
    ''' arrays filtered by the current minimum weight. A binary '.similar.dat' file per seed keeps
    ''' the full weights. A once-per-process background refresh pre-fetches files for every library
    ''' artist. Two ManualResetEvents and artistFileLock keep the foreground reader and the
    ''' background writer off the same file at the same time.
    ''' </summary>
    Public Class Recommendations
        ''' <summary>
        ''' Set once the background refresh thread has started and never cleared, so the refresh
        ''' runs at most once per process.
        ''' </summary>
        Private Shared isCachedUpdateStarted As Boolean = False
        ''' <summary>
        ''' Filtered result arrays keyed by the search form of the seed artist, each ending with the
        ''' seed itself. It is also the lock for the whole foreground lookup.
        ''' </summary>
        Private Shared ReadOnly cachedSimilarArtists As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Minimum weight, as a whole-number percentage, used to filter the cached arrays; a
        ''' different value empties the cache.
        ''' </summary>
        Private Shared cachedMinWeight As Integer
        Private Shared cacheUpdateThread As Thread = Nothing

        ''' <summary>
        ''' Seed artist whose file the background thread is writing, or Nothing.
        ''' </summary>
        Private Shared artistFileWrite As String = Nothing
        Private Shared ReadOnly artistFileLock As New Object()
        ''' <summary>
        ''' Signalled when no foreground read is in progress. The foreground resets it before
        ''' reading and sets it afterwards, and the writer waits on it.
        ''' </summary>
        Private Shared ReadOnly artistFileReadWait As New ManualResetEvent(False)
        ''' <summary>
        ''' Reset while the background thread writes a file and set when it is done; a reader of the
        ''' same seed waits on it.
        ''' </summary>
        Private Shared ReadOnly artistFileWriteWait As New ManualResetEvent(False)


        Public Shared Sub Dispose()
            If Not cacheUpdateThread Is Nothing AndAlso cacheUpdateThread.IsAlive Then
                cacheUpdateThread.Abort()
            End If
        End Sub

#Region "Similar Artist List Retriever"
        ''' <summary>
        ''' The file name is the folder-name form of the artist plus '.similar.dat'. Layout: an
        ''' Int32 count, then for each entry a length-prefixed string name and an Int32 weight, as
        ''' BinaryWriter writes them.
        ''' </summary>
        Private Shared Function GetSimilarArtistCacheUrl(ByVal artistName As String) As Url
            Return FileLocation.BuildUrl(ResourceCacheManager.ArtistDataCachePath, FolderLocation.GetLocalFolderName(artistName) & ".similar.dat")
        End Function
        ''' <summary>
        ''' True if the seed is in the memory cache or has a file. The seed is used as given here,
        ''' whereas GetSimilarArtists first converts it to its search form.
        ''' </summary>
        Public Shared Function IsSimilarArtistsCached(ByVal seedArtist As String) As Boolean

            Return cachedSimilarArtists.ContainsKey(seedArtist) OrElse NativeIO.File.Exists(GetSimilarArtistCacheUrl(seedArtist))

        End Function
        ''' <summary>
        ''' Returns the artists whose weight reaches the minimum, followed by the seed itself, so a
        ''' non-empty seed always yields at least one entry. The rating is scaled by 100. For
        ''' example, 0.35 becomes 35, and with stored weights 80, 40 and 20 the result holds the
        ''' names weighted 80 and 40, then the seed. On any error the seed alone is cached and
        ''' returned.
        ''' </summary>
        Public Shared Function GetSimilarArtists(ByVal seedArtist As String, ByVal minimumArtistSimilarityRating As Double) As String()
            If String.IsNullOrEmpty(seedArtist) Then Return New String() {}

            seedArtist = StringHelper.GetSearchArtist(seedArtist)
            SyncLock cachedSimilarArtists
                ' Started from here, so the pre-fetch of all library artists begins only after the
                ' first similar-artist request.
                RefreshArtistDataCache()
                Try
                    Dim newMin As Integer = CInt(minimumArtistSimilarityRating * 100.0R)
                    Dim result As String() = Nothing
                    ' The cached arrays were filtered with the old minimum, so all of them are
                    ' discarded when it changes. The next condition then forces a fresh build for
                    ' this seed.
                    If newMin <> cachedMinWeight Then cachedSimilarArtists.Clear()
                    If newMin <> cachedMinWeight OrElse (Not cachedSimilarArtists.TryGetValue(seedArtist, result)) Then
                        cachedMinWeight = newMin

                        Dim weightedArtists As List(Of WeightedTag) = Nothing

                        Dim cacheUrl As Url = GetSimilarArtistCacheUrl(seedArtist)

                        ' If the background thread is writing this seed's file, this waits for the
                        ' write to finish. It then marks a read as in progress, so the writer
                        ' cannot start another file until the Finally below signals again. Holding
                        ' artistFileLock makes the check and the Reset one step as far as the
                        ' writer is concerned.
                        SyncLock artistFileLock
                            If String.Compare(seedArtist, artistFileWrite, StringComparison.OrdinalIgnoreCase) = 0 Then artistFileWriteWait.WaitOne()
                            artistFileReadWait.Reset()
                        End SyncLock

                        Try
                            ' When OpenReadStream yields Nothing, weightedArtists stays Nothing
                            ' and a web fetch follows. A zero-length file gives an empty list,
                            ' meaning a seed with no similar artists, with no web call. A corrupt
                            ' file raises an error that is swallowed and also leads to a fetch.
                            Using fileStream As FileStream = NativeIO.File.OpenReadStream(cacheUrl, System.IO.FileShare.Read, System.IO.FileOptions.SequentialScan, True)
                                If Not fileStream Is Nothing Then
                                    Using reader As New BinaryReader(fileStream)
                                        weightedArtists = New List(Of WeightedTag)()
                                        If fileStream.Length > 0 Then
                                            Dim n As Integer = reader.ReadInt32()
                                            For i As Integer = 1 To n
                                                Dim tag As New WeightedTag()

                                                tag.Name = reader.ReadString()
                                                tag.Weight = reader.ReadInt32()
                                                weightedArtists.Add(tag)
                                            Next
                                        End If
                                    End Using
                                End If
                            End Using
                        Catch
                            weightedArtists = Nothing
                        End Try
                        ' The fetched list is written to the cache file before filtering, so the
                        ' file keeps every weight and any later minimum can be applied to it.
                        If weightedArtists Is Nothing Then
                            weightedArtists = WebServices.MetadataQuery.GetSimilarArtists(seedArtist)
                            SaveArtistCacheFile(seedArtist, weightedArtists)
                        End If
                        ' Sorted with WeightedTagComparer and walked from the last element back to
                        ' the first, so the result lists names in the reverse of the comparer's
                        ' order, with the seed appended last.
                        weightedArtists.Sort(New WeightedTagComparer())
                        Dim results As New List(Of String)()
                        For i As Integer = (weightedArtists.Count - 1) To 0 Step -1
                            If weightedArtists(i).Weight >= newMin Then results.Add(weightedArtists(i).Name)
                        Next
                        results.Add(seedArtist)

                        result = results.ToArray()
                        cachedSimilarArtists(seedArtist) = result
                    End If
                    ' Returning here still runs the Finally that sets artistFileReadWait.
                    Return result
                Catch
                Finally
                    ' Re-signals the read event whether the read path ran, returned or failed, so
                    ' a background writer waiting on it is released.
                    artistFileReadWait.Set()
                End Try
                ' Reached only after a swallowed exception. A seed-only array is cached so the
                ' failing lookup is not repeated until the minimum changes.
                If Not cachedSimilarArtists.ContainsKey(seedArtist) Then cachedSimilarArtists.Add(seedArtist, {seedArtist})
            End SyncLock
            Return {seedArtist}
        End Function

        ''' <summary>
        ''' Starts the low-priority refresh thread on the first call only. isCachedUpdateStarted is
        ''' read and set under the cachedSimilarArtists lock that GetSimilarArtists holds.
        ''' </summary>
        Private Shared Sub RefreshArtistDataCache()
            If Not isCachedUpdateStarted Then
                isCachedUpdateStarted = True
                cacheUpdateThread = New Thread(AddressOf RefreshArtistDataCacheInternal)
                cacheUpdateThread.IsBackground = True
                cacheUpdateThread.Priority = ThreadPriority.Lowest
                cacheUpdateThread.Start()
            End If
        End Sub
        ''' <summary>
        ''' After waiting a second, refreshes the '.similar.dat' files for all library artists if
        ''' the 'CacheLastUpdated.dat' marker is missing or more than 30 whole days old. Age uses
        ''' integer division of ticks by a day, so 30.9 days counts as 30 and skips, while 31 days
        ''' refreshes. The marker is rewritten first, so a run that is aborted still postpones the
        ''' next one for 30 days.
        ''' </summary>
        Private Shared Sub RefreshArtistDataCacheInternal()
            Try
                Dim cache As Url = FileLocation.BuildUrl(ResourceCacheManager.ArtistDataCachePath, "CacheLastUpdated.dat")
                Thread.Sleep(1000)

                If Not NativeIO.File.Exists(cache) OrElse (DateTime.UtcNow.Ticks - NativeIO.File.GetLastWriteTimeUtc(cache).Ticks) \ TimeSpan.TicksPerDay > 30 Then
                    NativeIO.File.Create(cache, False)

                    Dim processedList As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                    ' Artists are reduced to their search form and deduplicated ignoring case.
                    ' Seeds already in the memory cache are skipped because a foreground call has
                    ' already loaded them.
                    For Each seedArtist As String In Library.GetDistinctValues(TagCode.Artist)
                        If seedArtist.Length > 0 Then

                            seedArtist = StringHelper.GetSearchArtist(seedArtist)
                            If processedList.Add(seedArtist) Then
                                Dim reload As Boolean
                                SyncLock cachedSimilarArtists
                                    reload = Not cachedSimilarArtists.ContainsKey(seedArtist)
                                End SyncLock
                                If reload Then
                                    cache = GetSimilarArtistCacheUrl(seedArtist)
                                    Try
                                        Try
                                            ' Waits until no foreground read is in progress, then
                                            ' records which seed it is writing and blocks readers
                                            ' of that seed until the Finally sets the write event.
                                            SyncLock artistFileLock
                                                artistFileReadWait.WaitOne()
                                                artistFileWrite = seedArtist
                                                artistFileWriteWait.Reset()
                                            End SyncLock
                                            SaveArtistCacheFile(seedArtist, WebServices.MetadataQuery.GetSimilarArtists(seedArtist))
                                        Catch ex As WebException
                                            Try
                                                If DirectCast(ex.Response, HttpWebResponse).StatusCode = HttpStatusCode.BadRequest AndAlso Not NativeIO.File.Exists(cache) Then
                                                    NativeIO.File.Create(cache, False)
                                                End If
                                            Catch
                                            End Try
                                        Catch
                                        End Try
                                    Finally
                                        ' Runs even when the fetch failed, so a reader waiting on
                                        ' this seed is released.
                                        artistFileWriteWait.Set()
                                        artistFileWrite = Nothing
                                    End Try
                                End If
                            End If
                        End If
                    Next
                End If
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' Writes the count, then the entries from last to first, so a saved list reads back in
        ''' reverse order; GetSimilarArtists sorts after reading, so the order on disk has no
        ''' effect. The write sits in a Finally block so a Thread.Abort from Dispose cannot
        ''' interrupt it partway.
        ''' </summary>
        Private Shared Sub SaveArtistCacheFile(ByVal artist As String, ByVal weightedArtists As List(Of WeightedTag))
            Dim cacheUrl As Url = GetSimilarArtistCacheUrl(artist)
            Try

            Finally
                Using fileStream As FileStream = NativeIO.File.OpenWriteStream(cacheUrl, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None, 4096, False)
                    Using writer As New BinaryWriter(fileStream)
                        writer.Write(weightedArtists.Count)
                        For i As Integer = weightedArtists.Count - 1 To 0 Step -1
                            writer.Write(weightedArtists(i).Name)
                            writer.Write(weightedArtists(i).Weight)
                        Next
                    End Using
                End Using
            End Try
        End Sub
#End Region

    End Class
#End Region

#Region "Artist Backdrops"
    ''' <summary>
    ''' Supplies backdrop pictures per artist from three sources. These are user pictures saved in
    ''' PicturesLocation, one downloaded '.dat' picture per artist in ArtistBackdropCachePath, and
    ''' URL lists from the web hosts. The URL list of the last artist looked up is kept in memory,
    ''' and URLs listed in 'Banned Pictures.dat' are filtered out. NowPlaying builds a rotating
    ''' slideshow from these sources.
    ''' </summary>
    Public Class Backdrops
        ''' <summary>
        ''' Artist whose URL list is held in cachedPictureUrls, compared ignoring case.
        ''' </summary>
        Private Shared cachedArtistName As String
        Private Shared cachedPictureUrls As New List(Of HostAndUrl)()
        ''' <summary>
        ''' Names of '.tmp' files found in the backdrop cache on first use; built once and not
        ''' refreshed.
        ''' </summary>
        Private Shared cachedPictureLookup As HashSet(Of Url) = Nothing
        ''' <summary>
        ''' Loaded from 'Banned Pictures.dat' on the first IsBanned call, then appended to by
        ''' BanPicture.
        ''' </summary>
        Private Shared bannedPictureUrls As List(Of Url)

        Private Shared ReadOnly artistPictureLock As New Object()
        Private Shared ReadOnly bannedPictureLock As New Object()

        ''' <summary>
        ''' Returns the first match in this order: the artist's primary saved picture, then the
        ''' cached '&lt;artist&gt;.dat' file, then, unless cachedPicturesOnly, the first web URL
        ''' downloaded and saved as that '.dat' file. Url.Empty means nothing was found; web errors
        ''' are swallowed.
        ''' </summary>
        Public Shared Function GetPictureUrl(ByVal artistName As String, ByVal cachedPicturesOnly As Boolean, Optional ByVal webSearchNotification As MethodInvoker = Nothing) As Url
            Dim savedBackdrops As List(Of Url) = GetSavedPictureUrls(artistName, True)
            If savedBackdrops.Count > 0 Then Return savedBackdrops(0)

            Dim cache As Url = FileLocation.BuildUrl(ResourceCacheManager.ArtistBackdropCachePath, FileLocation.GetLocalFilename(artistName) & ".dat")
            If NativeIO.File.Exists(cache) Then Return cache

            If Not cachedPicturesOnly Then
                Try
                    ' Notifies only when the URL list for this artist is not already in memory,
                    ' that is, when a web query will actually run.
                    If Not webSearchNotification Is Nothing AndAlso String.Compare(artistName, cachedArtistName, StringComparison.OrdinalIgnoreCase) <> 0 Then webSearchNotification()
                    Dim pictureList As List(Of HostAndUrl) = GetPictureHostsAndUrls(artistName)
                    If pictureList.Count > 0 Then
                        Dim buffer As BufferedData = MusicBee.Net.WebClient.GetImageData(pictureList(0).Url)
                        If buffer.HasValue Then
                            ' Saves run under artistPictureLock so that two threads never write a
                            ' picture at the same time.
                            SyncLock artistPictureLock
                                ImagingHelper.Save(buffer, cache)
                            End SyncLock
                            Return cache
                        End If
                    End If
                Catch
                End Try
            End If

            Return Url.Empty
        End Function
        ''' <summary>
        ''' Lists every web picture URL for the artist. With mapToCachedUrl, each URL is replaced by
        ''' its '.tmp' cache file when that file existed at the first such call. The cache file name
        ''' is the hex hash of the host, an underscore, then the hex hash of the whole URL, both
        ''' hashed ignoring case.
        ''' </summary>
        Public Shared Function GetPictureUrls(ByVal artistName As String, Optional ByVal mapToCachedUrl As Boolean = False) As List(Of NamedPictureUrl)
            Dim result As New List(Of NamedPictureUrl)()

            For Each pictureSource As HostAndUrl In GetPictureHostsAndUrls(artistName)
                If Not mapToCachedUrl Then
                    result.Add(New NamedPictureUrl(artistName, pictureSource.Url))
                Else
                    If cachedPictureLookup Is Nothing Then
                        cachedPictureLookup = New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)

                        For Each cachedUrl As Url In NativeIO.Directory.EnumerateUrls(ResourceCacheManager.ArtistBackdropCachePath, "*.tmp", DirectorySearchOption.TopDirectoryOnly, False)
                            cachedPictureLookup.Add(cachedUrl)
                        Next
                    End If
                    Dim cachedUrlForPictureSource As Url = FileLocation.BuildUrl(ResourceCacheManager.ArtistBackdropCachePath, Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(pictureSource.Url.Host)) & "_" & Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(CStr(pictureSource.Url))) & ".tmp")

                    If cachedPictureLookup.Contains(cachedUrlForPictureSource) Then
                        result.Add(New NamedPictureUrl(artistName, cachedUrlForPictureSource))
                    Else
                        result.Add(New NamedPictureUrl(artistName, pictureSource.Url))
                    End If
                End If
            Next
            Return result
        End Function
        ''' <summary>
        ''' Only the first artist may trigger a web download, because cachedPicturesOnly is False
        ''' only for index 0; later artists use saved or cached pictures only. For each artist with
        ''' a picture, a '.dat' cache result is added first, followed by all saved pictures,
        ''' including secondary numbered ones.
        ''' </summary>
        Public Shared Function GetLocalPictureUrls(ByVal artists As String(), ByVal webSearchNotification As MethodInvoker) As List(Of NamedPictureUrl)
            Dim result As New List(Of NamedPictureUrl)()

            Dim maxArtistIndex As Integer = artists.Length - 1
            For i As Integer = 0 To maxArtistIndex
                Dim artistName As String = artists(i)
                Dim pictureUrl As Url = GetPictureUrl(artistName, (i > 0), webSearchNotification)

                If Not pictureUrl.IsEmpty Then
                    Try
                        ' A user picture is not added here because GetSavedPictureUrls below lists
                        ' it again.
                        If pictureUrl.Location.EndsWith(".dat", StringComparison.OrdinalIgnoreCase) Then
                            result.Add(New NamedPictureUrl(artistName, pictureUrl))
                        End If
                        For Each savedPictureUrl As Url In GetSavedPictureUrls(artistName, False)
                            result.Add(New NamedPictureUrl(artistName, savedPictureUrl))
                        Next
                    Catch
                    End Try
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Queries both hosts in parallel on two low-priority threads, each filling its own list,
        ''' then joins the lists in host order. Both threads share one budget of about 21 seconds
        ''' from the start. For example, if 15 s have passed when the second thread is checked, it
        ''' gets up to 6 s more. Past 20 s, a still-running thread is aborted at once and its list
        ''' is skipped. The result is kept for this artist even when empty.
        ''' </summary>
        Private Shared Function GetPictureHostsAndUrls(ByVal artistName As String) As List(Of HostAndUrl)
            ' Repeat calls for the same artist return the same list instance, so any change a
            ' caller makes to it persists in this cache.
            If String.Compare(artistName, cachedArtistName, StringComparison.OrdinalIgnoreCase) = 0 Then Return cachedPictureUrls
            Dim pictureList As New List(Of HostAndUrl)()

            Dim workerThreads(1) As Thread
            Try
                Dim hosts() As WebHost = {WebHost.FanArt, WebHost.LastFm}
                Dim hostPictureList(1) As List(Of HostAndUrl)

                For i As Integer = 0 To 1
                    hostPictureList(i) = New List(Of HostAndUrl)()
                    workerThreads(i) = New Thread(AddressOf ExecuteLoadPictureUrls)
                    workerThreads(i).IsBackground = True
                    workerThreads(i).Priority = ThreadPriority.Lowest
                    workerThreads(i).Start(New Object() {hosts(i), artistName, hostPictureList(i)})
                Next
                Dim thisDate As DateTime = DateTime.UtcNow
                Dim startTicks As Long = thisDate.Ticks
                For i As Integer = 0 To 1
                    If workerThreads(i).IsAlive Then
                        thisDate = DateTime.UtcNow
                        Dim elapsedTime As Long = (thisDate.Ticks - startTicks) \ TimeSpan.TicksPerMillisecond
                        If elapsedTime > 20000 OrElse Not workerThreads(i).Join(21000 - CInt(elapsedTime)) Then
                            workerThreads(i).Abort()
                            Continue For
                        End If
                    End If
                    pictureList.AddRange(hostPictureList(i))
                Next
            Catch
            End Try

            cachedArtistName = artistName
            cachedPictureUrls = pictureList
            Return pictureList
        End Function
        ''' <summary>
        ''' Thread body that fetches the URLs for one host and keeps those that are not banned. It
        ''' fills the list the caller also holds, so URLs added before an error are still used.
        ''' </summary>
        Private Shared Sub ExecuteLoadPictureUrls(ByVal parameters As Object)
            Try
                Dim threadInitParameters As Object() = DirectCast(parameters, Object())

                Dim pictureHost As WebHost = DirectCast(threadInitParameters(0), WebHost)
                Dim artistName As String = DirectCast(threadInitParameters(1), String)
                Dim cachedPictures As List(Of HostAndUrl) = DirectCast(threadInitParameters(2), List(Of HostAndUrl))

                Dim urls As Url() = WebServices.ArtistProfileQuery.GetArtistPictureUrls(pictureHost, artistName)
                For Each url As Url In urls
                    If Not IsBanned(url) Then
                        cachedPictures.Add(New HostAndUrl(pictureHost, url))
                    End If
                Next
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Scans the top level of PicturesLocation for the artist's image files. With
        ''' primaryPictureOnly, the pattern '&lt;artist&gt;.*' is used and the first image found is
        ''' returned. Otherwise '&lt;artist&gt;*.*' is used, and a name that continues with a space
        ''' is kept only if no letter follows. For artist 'Abc', 'Abc 2.jpg' is a secondary picture
        ''' and is kept, while 'Abc Def.jpg' belongs to another artist and is skipped.
        ''' </summary>
        Public Shared Function GetSavedPictureUrls(ByVal artistName As String, Optional ByVal primaryPictureOnly As Boolean = False) As List(Of Url)
            Dim result As New List(Of Url)()
            Dim artistPictureIndicator As String = artistName & " "
            Dim localArtist As String = FileLocation.GetLocalFilename(artistName)

            For Each file As Url In NativeIO.Directory.EnumerateUrls(PicturesLocation, localArtist & If(primaryPictureOnly, ".*", "*.*"), DirectorySearchOption.TopDirectoryOnly, False)
                ' The extension is matched as a substring of this list, ignoring case.
                If ".jpg;.jpeg;.png;.bmp;".IndexOf(file.FilenameExtension, StringComparison.OrdinalIgnoreCase) <> -1 Then
                    If Not primaryPictureOnly Then
                        If file.Filename.StartsWith(artistPictureIndicator, StringComparison.OrdinalIgnoreCase) Then
                            Dim i As Integer = artistPictureIndicator.Length
                            Dim filenameWithoutExtension As String = file.FilenameWithoutExtension
                            Dim secondaryPicture As Boolean = True
                            While i < filenameWithoutExtension.Length
                                If Char.IsLetter(filenameWithoutExtension(i)) Then
                                    secondaryPicture = False
                                    Exit While
                                End If
                                i += 1
                            End While
                            If Not secondaryPicture Then Continue For
                        End If
                    End If
                    result.Add(file)
                    If primaryPictureOnly Then Return result
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Loads the ban list once under bannedPictureLock, reading one URL per line. A read error
        ''' leaves a partial or empty list that is not loaded again. Each lookup is a linear search
        ''' of the list.
        ''' </summary>
        Private Shared Function IsBanned(ByVal url As Url) As Boolean
            SyncLock bannedPictureLock
            If bannedPictureUrls Is Nothing Then
                bannedPictureUrls = New List(Of Url)()
                Dim file As Url = FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "Banned Pictures.dat")

                Try
                    Using fileStream As FileStream = NativeIO.File.OpenReadStream(file, System.IO.FileShare.Read, System.IO.FileOptions.SequentialScan, True)
                        If Not fileStream Is Nothing Then
                            Using reader As New StreamReader(fileStream)
                                While Not reader.EndOfStream
                                    bannedPictureUrls.Add(CType(reader.ReadLine(), Url))
                                End While
                            End Using
                        End If
                    End Using
                Catch
                End Try
            End If
            Return bannedPictureUrls.Contains(url)
            End SyncLock
        End Function

        ''' <summary>
        ''' Appends the URL to the ban file and then to the in-memory list; empty or already banned
        ''' URLs are ignored. Calling IsBanned first also ensures the list exists before the Add.
        ''' </summary>
        Public Shared Sub BanPicture(ByVal url As Url)
            If url.IsEmpty OrElse IsBanned(url) Then Return
            Using fileStream As FileStream = NativeIO.File.OpenWriteStream(FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "Banned Pictures.dat"), System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.None, 4096, False)
                Using writer As New StreamWriter(fileStream)
                    writer.WriteLine(url.ToString())
                End Using
            End Using
            SyncLock bannedPictureLock
                bannedPictureUrls.Add(url)
            End SyncLock
        End Sub

#Region "Now Playing Backdrop Cache"
        ''' <summary>
        ''' Runs a slideshow of backdrops for the playing track on one background thread,
        ''' RetrieveLoop, and broadcasts each step to subscribed streams. The first subscriber hooks
        ''' the player events, and a track with different artists aborts and restarts the loop.
        ''' lastNotification remembers the last broadcast so a late subscriber can be brought up to
        ''' date. The lastLoaded fields keep the previous key's picture lists, so returning to that
        ''' key skips the search.
        ''' </summary>
        Public Class NowPlaying
            ''' <summary>
            ''' Last state broadcast to subscribers, replayed to new streams by CreateStream.
            ''' </summary>
            Private Enum NotificationState
                NotStarted = 0
                WebSearchInProgress = 1
                CompletedNoArtwork = 2
                CompletedWithArtwork = 3
            End Enum

            ''' <summary>
            ''' Picture currently shown, as a local or cached file, or Url.Empty when none;
            ''' RepublishActivePicture reads it.
            ''' </summary>
            Public Shared ActivePictureUrl As Url
            ''' <summary>
            ''' Web address the current picture came from, or Url.Empty for local files.
            ''' </summary>
            Public Shared ActivePictureWebLink As Url
            Public Shared ActivePictureArtist As String
            ''' <summary>
            ''' Set from outside to end the current wait early; the loop clears it when it moves on.
            ''' </summary>
            Public Shared SkipPicture As Boolean = False

            ''' <summary>
            ''' Subscribers by stream id. It is also the lock for stream registration and the
            ''' current-track fields.
            ''' </summary>
            Private Shared ReadOnly subscriptionList As New Dictionary(Of Integer, StreamInformation)()
            ''' <summary>
            ''' Split artist names of the current track joined with a null character; IsSameArtist
            ''' compares against it.
            ''' </summary>
            Private Shared currentFileArtistNames As String
            Private Shared currentFileAlbum As String
            ''' <summary>
            ''' Set by RetrieveLoop. When True, IsSameArtist also requires the album to match.
            ''' </summary>
            Private Shared currentFileIsSoundTrack As Boolean
            ''' <summary>
            ''' Key whose last search produced nothing, so an immediate repeat skips the search.
            ''' </summary>
            Private Shared lastFailedArtistNames As String
            ''' <summary>
            ''' Key of the last completed run. Together with the other lastLoaded fields, it lets a
            ''' return to the same key reuse the picture lists.
            ''' </summary>
            Private Shared lastLoadedArtistNames As String
            Private Shared lastLoadedArtist As String
            Private Shared lastLoadedUrl As Url
            Private Shared lastLoadedUrls As List(Of NamedPictureUrl)
            Private Shared lastLoadedAvailableUrls As List(Of NamedPictureUrl)
            ''' <summary>
            ''' Whether the Flickr lookup was already done or ruled out for the last loaded key.
            ''' </summary>
            Private Shared lastLoadedFlickrAdded As Boolean
            Private Shared lastNotification As NotificationState
            Private Shared retrieveLoopThread As Thread

            ''' <summary>
            ''' Makes the '.tmp' cache size check run once per process, after the first picture
            ''' attempt.
            ''' </summary>
            Private Shared tempArtworkCleanupDone As Boolean = False

            ''' <summary>
            ''' Unhooks the player events and stops the loop; does nothing if no loop thread exists.
            ''' </summary>
            Public Shared Sub Dispose()
                If Not retrieveLoopThread Is Nothing Then
                    RemoveHandler Player.PlayStarted, AddressOf Player_PlayStarted
                    RemoveHandler Player.StreamMetadataChanged, AddressOf Player_PlayStarted
                    subscriptionList.Clear()
                    If retrieveLoopThread.IsAlive Then retrieveLoopThread.Abort()
                    retrieveLoopThread = Nothing
                End If
            End Sub
#Region "Stream Management"
            ''' <summary>
            ''' Registers the four callbacks and returns the stream id used by DisposeStream and
            ''' RepublishActivePicture. With no loop running, it starts one for the current track,
            ''' or for an empty MediaFile when nothing plays. Otherwise it replays the last
            ''' notification to this stream only, re-reading the active picture from disk.
            ''' </summary>
            Public Shared Function CreateStream(ByVal searchStartNotification As ArtistPictureStartSearchDelegate,
                                                ByVal webSearchNotification As MethodInvoker,
                                                ByVal noPictureHandler As MethodInvoker,
                                                ByVal pictureCompletedHandler As ArtistPictureCompletedDelegate) As Integer

                SyncLock subscriptionList
                    Dim stream As New StreamInformation(searchStartNotification, webSearchNotification, noPictureHandler, pictureCompletedHandler)
                    ' Both events go to the same handler and are hooked only by the first
                    ' subscriber, so the handler is never added twice.
                    If subscriptionList.Count = 0 Then
                        AddHandler Player.PlayStarted, AddressOf Player_PlayStarted
                        AddHandler Player.StreamMetadataChanged, AddressOf Player_PlayStarted
                    End If
                    subscriptionList(stream.StreamId) = stream
                    If retrieveLoopThread Is Nothing Then
                        Dim file As MediaFile = Player.CurrentMedia
                        If file Is Nothing Then file = New MediaFile()
                        Dim artists() As String = file.GetSplitArtistNames()
                        currentFileArtistNames = StringHelper.GetCombinedValue(artists, ControlChars.NullChar)
                        currentFileAlbum = file(TagCode.Album)
                        lastNotification = NotificationState.NotStarted
                        InvokeSearchStartNotification(True)

                        retrieveLoopThread = New Thread(AddressOf RetrieveLoop)
                        retrieveLoopThread.IsBackground = True
                        retrieveLoopThread.Start(artists)

                    Else
                        Try
                            Select Case lastNotification
                                Case NotificationState.WebSearchInProgress
                                    stream.WebSearchNotification()

                                Case NotificationState.CompletedNoArtwork
                                    stream.NoPictureHandler()

                                Case NotificationState.CompletedWithArtwork
                                    Try
                                        ' A picture that can no longer be read is reported to this
                                        ' stream as no picture.
                                        Using bitmap As SynchronisedBitmap = SynchronisedBitmap.CreateFromUrl(ActivePictureUrl)
                                            stream.PictureCompletedHandler(bitmap)
                                        End Using
                                    Catch
                                        stream.NoPictureHandler()
                                    End Try
                            End Select
                        Catch ex As Exception
                        End Try
                    End If
                    Return stream.StreamId
                End SyncLock
            End Function
            Public Shared Sub DisposeStream(ByVal streamId As Integer)
                ' Id -1 is ignored, as is any call during shutdown. Removing the last subscriber
                ' unhooks the player events and aborts the loop; a later CreateStream starts it
                ' again.
                If streamId <> -1 AndAlso MusicBeeApplication.State <> ApplicationState.Shutdown Then
                    SyncLock subscriptionList
                        subscriptionList.Remove(streamId)
                        If subscriptionList.Count = 0 Then
                            If Not retrieveLoopThread Is Nothing Then
                                RemoveHandler Player.PlayStarted, AddressOf Player_PlayStarted
                                RemoveHandler Player.StreamMetadataChanged, AddressOf Player_PlayStarted
                                If retrieveLoopThread.IsAlive Then retrieveLoopThread.Abort()
                                retrieveLoopThread = Nothing
                            End If
                        End If
                    End SyncLock
                End If
            End Sub

            ''' <summary>
            ''' The artists match when the joined split names are equal ignoring case. For a
            ''' soundtrack the album must also match, so two soundtrack albums by the same artists
            ''' still count as different.
            ''' </summary>
            Public Shared Function IsSameArtist(ByVal file As MediaFile) As Boolean
                Return String.Compare(StringHelper.GetCombinedValue(file.GetSplitArtistNames(), ControlChars.NullChar), currentFileArtistNames, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                       (Not currentFileIsSoundTrack OrElse String.Compare(file(TagCode.Album), currentFileAlbum, StringComparison.OrdinalIgnoreCase) = 0)
            End Function

            ''' <summary>
            ''' Handles both PlayStarted and StreamMetadataChanged. With the same artists, it only
            ''' sends a search-start notification with False and the slideshow carries on. Otherwise
            ''' it records the new artists, aborts the running loop and, if anyone is subscribed,
            ''' starts a new one.
            ''' </summary>
            Private Shared Sub Player_PlayStarted(ByVal file As MediaFile)
                SyncLock subscriptionList
                    If IsSameArtist(file) Then
                        InvokeSearchStartNotification(False)
                        Return
                    End If

                    Dim artists() As String = file.GetSplitArtistNames()
                    ' Cleared here and set again by the new loop once it has checked whether the
                    ' track is a soundtrack.
                    currentFileIsSoundTrack = False
                    currentFileArtistNames = StringHelper.GetCombinedValue(artists, ControlChars.NullChar)
                    currentFileAlbum = file(TagCode.Album)
                    If Not retrieveLoopThread Is Nothing AndAlso retrieveLoopThread.IsAlive Then retrieveLoopThread.Abort()
                    retrieveLoopThread = Nothing

                    If subscriptionList.Count > 0 Then
                        lastNotification = NotificationState.NotStarted
                        InvokeSearchStartNotification(True)
                        retrieveLoopThread = New Thread(AddressOf RetrieveLoop)
                        retrieveLoopThread.IsBackground = True
                        retrieveLoopThread.Start(artists)
                    End If
                End SyncLock
            End Sub
#End Region

            ''' <summary>
            ''' Runs until aborted or until no picture is left to show. It first settles an initial
            ''' picture, then extends the pool with web URLs, then rotates: it waits, picks a random
            ''' unused URL, downloads it into the backdrop cache if needed, shows it and removes it.
            ''' defaultSoundTrackPictureList is the full pool and availablePicturesUrlList is what
            ''' remains to show. When one or no URLs remain, the unused list is refilled from the
            ''' full pool.
            ''' </summary>
            Public Shared Sub RetrieveLoop(ByVal parameters As Object)

                Try
                    Dim artists As String()
                    Dim file As MediaFile

                    ' Waits until the display is ready before touching the shared picture fields.
                    MusicBeeApplication.DisplayReady.WaitOne()
                    ActivePictureUrl = Url.Empty
                    ActivePictureWebLink = Url.Empty
                    ActivePictureArtist = Nothing
                    SkipPicture = False
                    file = Player.CurrentMedia
                    artists = DirectCast(parameters, String())

                    Dim picturesArtist As String = Nothing
                    Dim picturesUrl As Url = Url.Empty
                    Dim availablePicturesUrlList As New List(Of NamedPictureUrl)()
                    Dim randomizer As New Random()
                    Dim combinedArtistName As String = Nothing
                    file.GetTagValues(TagCode.Genre)
                    Dim defaultSoundTrackPictureList As List(Of NamedPictureUrl) = Nothing
                    Dim soundTrackKey As String = Nothing
                    Dim hasLocalPicturesForSoundTrack As Boolean = False
                    Dim pictureCompleted As SynchronisedBitmap = Nothing

                    ' Soundtrack pictures are keyed by the SoundtrackPictureManager key instead of
                    ' the artists. If neither saved nor web soundtrack pictures exist, the track
                    ' is handled as an ordinary artist track.
                    Dim isSoundTrack As Boolean = SoundtrackPictureManager.IsSoundTrack(file)
                    currentFileIsSoundTrack = isSoundTrack
                    If currentFileIsSoundTrack Then
                        soundTrackKey = SoundtrackPictureManager.GetSoundTrackMovieKey(file)
                        combinedArtistName = soundTrackKey
                        ' Searched only when the key differs from the last loaded one; otherwise
                        ' the lastLoaded lists are reused below.
                        If String.Compare(combinedArtistName, lastLoadedArtistNames, StringComparison.OrdinalIgnoreCase) <> 0 Then
                            defaultSoundTrackPictureList = SoundtrackPictureManager.GetSavedPictureUrls(file)
                            hasLocalPicturesForSoundTrack = (defaultSoundTrackPictureList.Count > 0)
                            If Not hasLocalPicturesForSoundTrack Then
                                InvokeWebSearchNotification()
                                Try
                                    defaultSoundTrackPictureList = SoundtrackPictureManager.GetPictureUrls(soundTrackKey)
                                Catch
                                End Try
                            End If
                            If defaultSoundTrackPictureList Is Nothing OrElse defaultSoundTrackPictureList.Count = 0 Then
                                isSoundTrack = False
                            End If
                        End If
                    End If
' Also the jump target when every soundtrack picture fails to download; isSoundTrack is then
' False, so artist pictures are loaded instead.
LoadArtistPictures:
                    If Not isSoundTrack Then
                        combinedArtistName = currentFileArtistNames
                    End If

                    ' The same key failed last time, so the active picture is cleared and the
                    ' search goes straight to the web with an empty pool.
                    If String.Compare(combinedArtistName, lastFailedArtistNames, StringComparison.OrdinalIgnoreCase) = 0 Then
                        ActivePictureUrl = Url.Empty
                        ActivePictureWebLink = Url.Empty
                        ActivePictureArtist = Nothing
                        defaultSoundTrackPictureList = New List(Of NamedPictureUrl)()
                        pictureCompleted = Nothing
                        InvokeWebSearchNotification()

                    ElseIf String.Compare(combinedArtistName, lastLoadedArtistNames, StringComparison.OrdinalIgnoreCase) = 0 Then
                        ' Same key as the last completed run: its pools and last shown picture are
                        ' restored, and that picture is reloaded from its URL.
                        defaultSoundTrackPictureList = lastLoadedUrls
                        picturesUrl = lastLoadedUrl
                        picturesArtist = lastLoadedArtist
                        availablePicturesUrlList = lastLoadedAvailableUrls

                        ' A URL that is not a file URL came from the web, so subscribers are told
                        ' that a web search is running.
                        If Not picturesUrl.Scheme = UrlScheme.File Then InvokeWebSearchNotification()

                        pictureCompleted = Nothing
                        Try
                            If Not picturesUrl.IsEmpty Then pictureCompleted = SynchronisedBitmap.CreateFromUrl(picturesUrl)
                        Catch
                        End Try

                    Else
                        ' New key: local pictures are tried first, and the first artist may
                        ' download one primary picture. If any exist, a random one is shown at
                        ' once.
                        Player.SuspendWhileNotPlaying = False
                        ' For a soundtrack, the list built above already holds the soundtrack
                        ' pictures.
                        If Not isSoundTrack Then
                            defaultSoundTrackPictureList = GetLocalPictureUrls(artists, AddressOf InvokeWebSearchNotification)
                        End If
                        availablePicturesUrlList.AddRange(defaultSoundTrackPictureList)

                        If defaultSoundTrackPictureList.Count > 0 Then
                            Try
                                Dim pictureIndex As Integer = randomizer.Next(availablePicturesUrlList.Count)

                                picturesArtist = availablePicturesUrlList(pictureIndex).Name
                                picturesUrl = availablePicturesUrlList(pictureIndex).Url
                                availablePicturesUrlList.RemoveAt(pictureIndex)

                                pictureCompleted = SynchronisedBitmap.CreateFromUrl(picturesUrl)
                            Catch
                            End Try
                        End If
                        ' Marks the key as failed when no local picture could be shown; this is
                        ' reset further down once web URLs have been added.
                        lastFailedArtistNames = If(pictureCompleted Is Nothing, combinedArtistName, Nothing)
                    End If
                    Dim retrieveWebArtistPictures As Boolean = Settings.PanelConfiguration.NowPlayingPanel.RetrieveWebArtistPictures
                    ' Broadcasts now if a picture is ready, or reports no picture when web
                    ' pictures are turned off. Otherwise the first web picture is shown by the
                    ' loop below.
                    If pictureCompleted IsNot Nothing OrElse (Not retrieveWebArtistPictures) Then
                        If pictureCompleted Is Nothing Then
                            ActivePictureUrl = Url.Empty
                            ActivePictureWebLink = Url.Empty
                            ActivePictureArtist = Nothing
                            InvokeNoPictureNotification()
                        Else
                            ActivePictureUrl = picturesUrl
                            ActivePictureWebLink = If(picturesUrl.Scheme = UrlScheme.File, Url.Empty, picturesUrl)
                            ActivePictureArtist = picturesArtist
                            Using pictureCompleted
                                InvokePictureCompletedNotification(pictureCompleted)
                            End Using
                        End If
                    End If
                    Dim lastPictureCompletedDate As Long = DateTime.UtcNow.Ticks
                    ' When True, the loop waits before each picture. It is False only when no
                    ' picture has been shown yet, so the first web picture appears without delay.
                    Dim nextFlickrSearch As Boolean = (pictureCompleted IsNot Nothing)
                    Dim artistFlickrUrlsAdded As Boolean = False

                    ' Adds the non-banned Flickr URLs for the first artist to both pools. It runs
                    ' at most once per loop run, guarded by artistFlickrUrlsAdded.
                    Dim flickrLookupForCurrentArtist As MethodInvoker =
                        Sub()
                            Try
                                Dim flickrArtist As String = artists(0)
                                For Each flickrUrl As Url In WebServices.ArtistProfileQuery.GetArtistPictureUrls(WebHost.Flickr, flickrArtist)
                                    If Not IsBanned(flickrUrl) Then
                                        availablePicturesUrlList.Add(New NamedPictureUrl(flickrArtist, flickrUrl))
                                        defaultSoundTrackPictureList.Add(New NamedPictureUrl(flickrArtist, flickrUrl))
                                    End If
                                Next
                            Catch
                            End Try
                        End Sub
                    ' artistFlickrUrlsAdded set to True means no Flickr lookup is left to do. That
                    ' happens when web pictures are off, the lookup was already done for this key,
                    ' the track is a soundtrack, or the lookup ran below.
                    If Not retrieveWebArtistPictures Then
                        artistFlickrUrlsAdded = True
                        lastLoadedFlickrAdded = True
                    ElseIf String.Compare(combinedArtistName, lastLoadedArtistNames, StringComparison.OrdinalIgnoreCase) = 0 Then
                        artistFlickrUrlsAdded = lastLoadedFlickrAdded
                    ElseIf isSoundTrack Then
                        artistFlickrUrlsAdded = True
                        lastLoadedFlickrAdded = True
                        ' Local soundtrack pictures were found earlier without a web search, so
                        ' the web list is added now.
                        If hasLocalPicturesForSoundTrack Then
                            Try
                                Dim flickrUrlForCurrentSoundTrack As List(Of NamedPictureUrl) = SoundtrackPictureManager.GetPictureUrls(soundTrackKey)
                                defaultSoundTrackPictureList.AddRange(flickrUrlForCurrentSoundTrack)
                                availablePicturesUrlList.AddRange(flickrUrlForCurrentSoundTrack)
                            Catch
                            End Try
                        End If
                    Else
                        lastLoadedFlickrAdded = False
                        Dim availableArtistPictureList As New List(Of NamedPictureUrl)()
                        For Each artist As String In artists
                            availableArtistPictureList.AddRange(GetPictureUrls(artist, False))
                        Next
                        availablePicturesUrlList.AddRange(availableArtistPictureList)
                        defaultSoundTrackPictureList.AddRange(availableArtistPictureList)

                        ' If the hosts returned nothing, Flickr is queried right away; if Flickr
                        ' pictures are turned off, the lookup is ruled out. Otherwise it is left
                        ' for later, when the pool runs low.
                        If availablePicturesUrlList.Count = 0 OrElse (Not Settings.PanelConfiguration.NowPlayingPanel.IncludeFlickrArtistPictures) Then
                            artistFlickrUrlsAdded = True
                            lastLoadedFlickrAdded = True
                            If Settings.PanelConfiguration.NowPlayingPanel.IncludeFlickrArtistPictures Then flickrLookupForCurrentArtist()
                        End If
                    End If

                    ' Saves this run's state so a return to the same key can skip the search.
                    lastFailedArtistNames = Nothing
                    lastLoadedArtistNames = combinedArtistName
                    lastLoadedArtist = picturesArtist
                    lastLoadedUrls = defaultSoundTrackPictureList
                    lastLoadedAvailableUrls = availablePicturesUrlList
                    lastLoadedUrl = picturesUrl
                    ' Nothing at all to show: the failure is remembered and subscribers are told.
                    If defaultSoundTrackPictureList.Count = 0 Then
                        lastFailedArtistNames = combinedArtistName
                        ActivePictureUrl = Url.Empty
                        ActivePictureArtist = Nothing
                        InvokeNoPictureNotification()
                    Else
                        While availablePicturesUrlList.Count > 0
                            Try
                                If nextFlickrSearch Then
                                    ' Waits so that each picture stays about 60 s, or 35 s for a
                                    ' soundtrack, counted in 250 ms steps from the previous
                                    ' picture. Example: after 10000 ms, (60000 - 10000) \ 250 =
                                    ' 200, and the loop from 200 down to 0 sleeps 201 times, about
                                    ' 50 s. SkipPicture ends the wait early. If more than the full
                                    ' time has passed, the count is negative and there is no wait.
                                    Dim remainingTime As Integer = (If(isSoundTrack, 35000, 60000) - CInt((DateTime.UtcNow.Ticks - lastPictureCompletedDate) \ TimeSpan.TicksPerMillisecond)) \ 250
                                    Player.WaitWhileNotPlaying()
                                    For i As Integer = remainingTime To 0 Step -1
                                        Thread.Sleep(250)
                                        If SkipPicture Then
                                            SkipPicture = False
                                            Exit For
                                        End If
                                        Player.WaitWhileNotPlaying()
                                    Next
                                End If
                                Dim pictureIndex As Integer = randomizer.Next(availablePicturesUrlList.Count)
                                Dim localPicturesUrl As Url = availablePicturesUrlList(pictureIndex).Url
                                Dim localPicturesArtist As String = availablePicturesUrlList(pictureIndex).Name
                                Dim effectivePicturesUrl As Url = localPicturesUrl
                                ' Web URLs are shown from a local cache copy whose name comes from
                                ' ResourceCacheManager. A cache hit skips the download and
                                ' refreshes the file's write time, which the cleanup below treats
                                ' as recent use.
                                If Not effectivePicturesUrl.Scheme = UrlScheme.File Then
                                    Dim cachedPicturesUrl As Url = ResourceCacheManager.GetArtistBackdropCacheFilename(localPicturesUrl)
                                    If Not NativeIO.File.Exists(cachedPicturesUrl) Then
                                        Dim imageData As BufferedData = DownloadManager.DownloadData(effectivePicturesUrl)
                                        If imageData.Value IsNot Nothing Then
                                            Try
                                                ImagingHelper.Save(imageData, cachedPicturesUrl)
                                                effectivePicturesUrl = cachedPicturesUrl
                                            Catch
                                                imageData.Value = Nothing
                                            End Try
                                        End If
                                        ' The download or save failed, so the URL is dropped from
                                        ' the full pool. If the pool is now empty, a soundtrack
                                        ' falls back to artist pictures and an artist track ends
                                        ' with a no-picture notification.
                                        If imageData.Value Is Nothing Then
                                            For i As Integer = (defaultSoundTrackPictureList.Count - 1) To 0 Step -1
                                                If defaultSoundTrackPictureList(i).Url = effectivePicturesUrl Then defaultSoundTrackPictureList.RemoveAt(i)
                                            Next
                                            If defaultSoundTrackPictureList.Count = 0 Then
                                                If isSoundTrack Then
                                                    isSoundTrack = False
                                                    GoTo LoadArtistPictures
                                                End If
                                                lastFailedArtistNames = combinedArtistName
                                                ActivePictureUrl = Url.Empty
                                                ActivePictureArtist = Nothing
                                                InvokeNoPictureNotification()
                                                Return
                                            End If

                                            ' Empty means nothing is shown this round. The index
                                            ' is removed here already, and the removal step
                                            ' further down skips it for that reason.
                                            effectivePicturesUrl = Url.Empty
                                            availablePicturesUrlList.RemoveAt(pictureIndex)
                                        End If
                                    Else
                                        effectivePicturesUrl = cachedPicturesUrl
                                        NativeIO.File.SetLastWriteTimeUtc(cachedPicturesUrl, DateTime.UtcNow, False)
                                    End If
                                End If
                                If Not effectivePicturesUrl.IsEmpty Then
                                    Dim nextPicture As SynchronisedBitmap
                                    Try
                                        nextPicture = SynchronisedBitmap.CreateFromUrl(effectivePicturesUrl)
                                    Catch
                                        nextPicture = Nothing
                                    End Try
                                    ' Unreadable image: entries with the URL just tried are
                                    ' dropped from the full pool. Nothing is shown and the wait is
                                    ' not reset.
                                    If nextPicture Is Nothing Then
                                        For i As Integer = (defaultSoundTrackPictureList.Count - 1) To 0 Step -1
                                            If defaultSoundTrackPictureList(i).Url = effectivePicturesUrl Then defaultSoundTrackPictureList.RemoveAt(i)
                                        Next
                                    Else
                                        ' The shared picture fields are set before the broadcast
                                        ' so that subscribers and RepublishActivePicture see the
                                        ' new picture.
                                        Using nextPicture
                                            ActivePictureArtist = localPicturesArtist
                                            ActivePictureUrl = effectivePicturesUrl
                                            ActivePictureWebLink = If(localPicturesUrl.Scheme = UrlScheme.File, Url.Empty, localPicturesUrl)
                                            lastLoadedUrl = effectivePicturesUrl
                                            InvokePictureCompletedNotification(nextPicture)
                                        End Using
                                        nextFlickrSearch = True
                                        lastPictureCompletedDate = DateTime.UtcNow.Ticks
                                    End If
                                    ' Once per process, if the '.tmp' files in the backdrop cache
                                    ' total more than 204800000 bytes, files are deleted oldest
                                    ' modification time first until the total drops below that
                                    ' limit.
                                    If Not tempArtworkCleanupDone Then
                                        tempArtworkCleanupDone = True
                                        Try
                                            Dim tempFiles As List(Of DirectoryFileInfo) = NativeIO.Directory.GetFiles(ResourceCacheManager.ArtistBackdropCachePath, "*.tmp", DirectorySearchOption.TopDirectoryOnly, True)
                                            Dim tempFileSizes As Long = 0
                                            For Each tempFile As DirectoryFileInfo In tempFiles
                                                tempFileSizes += tempFile.Length
                                            Next
                                            If tempFileSizes > 204800000L Then
                                                tempFiles.Sort(New FileLastAccessedComparer())
                                                For i As Integer = 0 To tempFiles.Count - 1
                                                    tempFileSizes -= tempFiles(i).Length
                                                    NativeIO.File.Delete(tempFiles(i).Url, True)
                                                    If tempFileSizes < 204800000L Then Exit For
                                                Next
                                            End If
                                        Catch
                                        End Try
                                    End If
                                End If
                                ' The pool is nearly spent, so the pending Flickr URLs, if any,
                                ' replace it.
                                If availablePicturesUrlList.Count <= 1 AndAlso (Not artistFlickrUrlsAdded) Then
                                    artistFlickrUrlsAdded = True
                                    lastLoadedFlickrAdded = True
                                    availablePicturesUrlList.Clear()
                                    flickrLookupForCurrentArtist()
                                End If

                                ' While more than one URL remains, the shown URL is removed.
                                ' Otherwise the unused list restarts from the full pool, which
                                ' holds every picture that has not failed.
                                If availablePicturesUrlList.Count > 1 Then
                                    If Not effectivePicturesUrl.IsEmpty Then availablePicturesUrlList.RemoveAt(pictureIndex)
                                Else
                                    availablePicturesUrlList.Clear()
                                    availablePicturesUrlList.AddRange(defaultSoundTrackPictureList)
                                End If
                            Catch
                            End Try
                        End While
                    End If
                Catch
                End Try
            End Sub

            ''' <summary>
            ''' Copies the subscribers under the lock and calls them after the copy, so the loop is
            ''' unaffected if the dictionary changes during callbacks. Handler exceptions are
            ''' swallowed, and a Nothing delegate is skipped. Unlike the other broadcasts, this one
            ''' leaves lastNotification unchanged.
            ''' </summary>
            Private Shared Sub InvokeSearchStartNotification(ByVal searchInitiated As Boolean)
                Dim searchStartNotification As ArtistPictureStartSearchDelegate
                Dim subscriberList As New List(Of StreamInformation)()
                SyncLock subscriptionList
                    subscriberList.AddRange(subscriptionList.Values)
                End SyncLock
                For Each streamInformation As StreamInformation In subscriberList
                    searchStartNotification = streamInformation.SearchStartNotification
                    If Not searchStartNotification Is Nothing Then
                        Try
                            searchStartNotification(searchInitiated)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End Sub
            ''' <summary>
            ''' Records WebSearchInProgress for later replay, then calls every stream's web-search
            ''' callback, swallowing their exceptions.
            ''' </summary>
            Private Shared Sub InvokeWebSearchNotification()
                Dim webSearchNotification As MethodInvoker
                Dim subscriberList As New List(Of StreamInformation)()
                SyncLock subscriptionList
                    lastNotification = NotificationState.WebSearchInProgress
                    subscriberList.AddRange(subscriptionList.Values)
                End SyncLock
                For Each streamInformation As StreamInformation In subscriberList
                    webSearchNotification = streamInformation.WebSearchNotification
                    Try
                        webSearchNotification()
                    Catch ex As Exception
                    End Try
                Next
            End Sub
            ''' <summary>
            ''' Records CompletedNoArtwork for later replay, then calls every stream's no-picture
            ''' handler.
            ''' </summary>
            Private Shared Sub InvokeNoPictureNotification()
                Dim noPictureHandler As MethodInvoker
                Dim subscriberList As New List(Of StreamInformation)()
                SyncLock subscriptionList
                    lastNotification = NotificationState.CompletedNoArtwork
                    subscriberList.AddRange(subscriptionList.Values)
                End SyncLock
                For Each streamInformation As StreamInformation In subscriberList
                    noPictureHandler = streamInformation.NoPictureHandler
                    Try
                        noPictureHandler()
                    Catch ex As Exception
                    End Try
                Next
            End Sub
            ''' <summary>
            ''' Records CompletedWithArtwork, then hands the same bitmap to every stream. The caller
            ''' disposes it afterwards, so handlers must not keep it.
            ''' </summary>
            Private Shared Sub InvokePictureCompletedNotification(ByVal image As SynchronisedBitmap)
                Dim pictureCompletedHandler As ArtistPictureCompletedDelegate
                Dim subscriberList As New List(Of StreamInformation)()
                SyncLock subscriptionList
                    lastNotification = NotificationState.CompletedWithArtwork
                    subscriberList.AddRange(subscriptionList.Values)
                End SyncLock
                For Each streamInformation As StreamInformation In subscriberList
                    pictureCompletedHandler = streamInformation.PictureCompletedHandler
                    Try
                        pictureCompletedHandler(image)
                    Catch ex As Exception
                    End Try
                Next
            End Sub

            ''' <summary>
            ''' Sends the current picture, or no picture, to one stream only, reloading it from
            ''' ActivePictureUrl. An unknown id raises KeyNotFoundException from the dictionary,
            ''' which is swallowed.
            ''' </summary>
            Public Shared Sub RepublishActivePicture(ByVal streamId As Integer)
                If streamId = -1 Then Return
                Try
                    Dim streaminfo As StreamInformation
                    SyncLock subscriptionList
                        streaminfo = subscriptionList(streamId)
                    End SyncLock

                    Dim pictureUrl As Url = ActivePictureUrl

                    If pictureUrl.IsEmpty Then
                        streaminfo.NoPictureHandler()
                    Else
                        Dim pictureCompleted As SynchronisedBitmap
                        Try
                            pictureCompleted = SynchronisedBitmap.CreateFromUrl(pictureUrl)
                        Catch
                            pictureCompleted = Nothing
                        End Try
                        If pictureCompleted Is Nothing Then
                            streaminfo.NoPictureHandler()
                        Else
                            Using pictureCompleted
                                streaminfo.PictureCompletedHandler(pictureCompleted)
                            End Using
                        End If
                    End If
                Catch ex As Exception
                End Try
            End Sub

            ''' <summary>
            ''' Orders files by modification time, oldest first. The tick difference is reduced to
            ''' -1, 0 or 1, because casting a Long gap to Integer could overflow.
            ''' </summary>
            Private NotInheritable Class FileLastAccessedComparer
                Inherits Comparer(Of DirectoryFileInfo)

                Public Overrides Function Compare(ByVal file1 As DirectoryFileInfo, ByVal file2 As DirectoryFileInfo) As Integer
                    Dim result As Long = file1.DateModified.Ticks - file2.DateModified.Ticks
                    Return If(result < 0, -1, If(result > 0, 1, 0))
                End Function
            End Class

            ''' <summary>
            ''' One subscriber's callbacks plus a unique id. Ids count up from 0 and are not reused,
            ''' so -1 can stand for no stream. nextStreamId changes only inside CreateStream's lock
            ''' on subscriptionList.
            ''' </summary>
            Private Class StreamInformation
                Private Shared nextStreamId As Integer = 0

                Public ReadOnly StreamId As Integer
                Public ReadOnly SearchStartNotification As ArtistPictureStartSearchDelegate
                Public ReadOnly WebSearchNotification As MethodInvoker
                Public ReadOnly NoPictureHandler As MethodInvoker
                Public ReadOnly PictureCompletedHandler As ArtistPictureCompletedDelegate

                Public Sub New(ByVal searchStartNotification As ArtistPictureStartSearchDelegate, ByVal webSearchNotification As MethodInvoker, ByVal noPictureHandler As MethodInvoker, ByVal pictureCompletedHandler As ArtistPictureCompletedDelegate)
                    Me.StreamId = nextStreamId
                    nextStreamId += 1
                    Me.SearchStartNotification = searchStartNotification
                    Me.WebSearchNotification = webSearchNotification
                    Me.NoPictureHandler = noPictureHandler
                    Me.PictureCompletedHandler = pictureCompletedHandler
                End Sub
            End Class
        End Class
#End Region
    End Class
#End Region

#Region "Artist Thumbnails"
    ''' <summary>
    ''' Keeps PNG thumbnails per artist in ArtistThumbCachePath, made from user pictures in the
    ''' 'Thumb' subfolder of PicturesLocation or from the web. A zero-length PNG records that no
    ''' picture was found. Two lazily loaded indexes avoid repeated directory scans: the set of
    ''' cache files, and the map of user pictures by local file name.
    ''' </summary>
    Public Class ThumbCache
        ''' <summary>
        ''' Cache PNG paths known to exist, zero-length markers included. It is loaded when first
        ''' needed and is also the lock for that state.
        ''' </summary>
        Private Shared ReadOnly cachedThumbPictureUrls As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
        Private Shared thumbPictureCacheLoaded As Boolean = False

        ''' <summary>
        ''' User thumbnail files keyed by file name without extension, which matches
        ''' FileLocation.GetLocalFilename of the artist; Nothing until loaded.
        ''' </summary>
        Private Shared artistUserThumbLookup As Dictionary(Of String, DirectoryFileInfo)
        Private Shared ReadOnly artistUserThumbLock As New Object()

        ''' <summary>
        ''' URLs that SavePicture is currently writing, so a second writer of the same file gives
        ''' up. The set is also its own lock.
        ''' </summary>
        Private Shared ReadOnly fileSaveLock As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)

#Region "Public Shared Methods"
        ''' <summary>
        ''' Forces the next access to rescan the user thumbnail folder.
        ''' </summary>
        Public Shared Sub ResetUserThumbLinks()
            SyncLock artistUserThumbLock
                artistUserThumbLookup = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Deletes the whole thumbnail cache folder and then rebuilds a thumbnail from every user
        ''' picture.
        ''' </summary>
        Public Shared Sub ClearCache()
            SyncLock cachedThumbPictureUrls
                thumbPictureCacheLoaded = False
                cachedThumbPictureUrls.Clear()
                Try
                    NativeIO.Directory.Delete(ResourceCacheManager.ArtistThumbCachePath, True, False)
                Catch
                End Try
            End SyncLock
            Try
                RefreshUserPictures(True)
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' Regenerates cache thumbnails from user pictures at the configured size, except for
        ''' artists named in excludeArtistNames. Names are compared in local file name form, the
        ''' same form the lookup keys use.
        ''' </summary>
        Public Shared Sub ResetCache(ByVal excludeArtistNames As IEnumerable(Of String))
            Dim excludeList As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each artist As String In excludeArtistNames
                excludeList.Add(FileLocation.GetLocalFilename(artist))
            Next
            LoadUserPictureLinks()

            SyncLock artistUserThumbLock
                For Each artistThumbnail In artistUserThumbLookup
                    Dim artist As String = artistThumbnail.Key
                    If Not excludeList.Contains(artist) Then
                        Try
                            SavePicture(artist, ImagingHelper.GetData(artistThumbnail.Value.Url), Settings.EnvironmentConfiguration.CachedArtworkImageSize)
                        Catch
                        End Try
                    End If
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Local file names of all user pictures.
        ''' </summary>
        Public Shared Function GetUserArtistPictureFilenames() As HashSet(Of String)
            LoadUserPictureLinks()
            Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            SyncLock artistUserThumbLock
                For Each artistThumbnail In artistUserThumbLookup.Values
                    result.Add(artistThumbnail.Url.FilenameWithoutExtension)
                Next
            End SyncLock
            Return result
        End Function
        ''' <summary>
        ''' Names of cache thumbnails that hold an image; zero-length no-picture markers are left
        ''' out.
        ''' </summary>
        Public Shared Function GetCachedArtistFilenames() As HashSet(Of String)
            Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each artistThumbnail In NativeIO.Directory.EnumerateFiles(ResourceCacheManager.ArtistThumbCachePath, "*.png", DirectorySearchOption.TopDirectoryOnly, False, True)
                If artistThumbnail.Length > 0 Then
                    result.Add(artistThumbnail.Url.FilenameWithoutExtension)
                End If
            Next
            Return result
        End Function

        Public Shared Function GetUserPictureUrl(ByVal artist As String) As Url
            LoadUserPictureLinks()

            Dim userPicture As DirectoryFileInfo = Nothing
            SyncLock artistUserThumbLock
                ' Returns Url.Empty when the artist has no user picture.
                If Not artistUserThumbLookup.TryGetValue(FileLocation.GetLocalFilename(artist), userPicture) Then Return Url.Empty
                Return userPicture.Url
            End SyncLock
        End Function
        Public Shared Function IsUserPictureSaved(ByVal artist As String) As Boolean
            LoadUserPictureLinks()
            SyncLock artistUserThumbLock
                Return artistUserThumbLookup.ContainsKey(FileLocation.GetLocalFilename(artist))
            End SyncLock
        End Function

        ''' <summary>
        ''' Checks the in-memory set only, so it is also True for an artist with a zero-length
        ''' marker. An empty name returns False.
        ''' </summary>
        Public Shared Function PictureExists(ByVal artist As String) As Boolean
            If artist.Length = 0 Then Return False
            SyncLock cachedThumbPictureUrls
                LoadCachedThumbPictureUrls()
                Return cachedThumbPictureUrls.Contains(GetPictureUrl(artist))
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns Nothing when the name is empty or the file cannot be read.
        ''' </summary>
        Public Shared Function GetPicture(ByVal artist As String) As Bitmap
            Dim fileName As Url = GetPictureUrl(artist)
            Try
                If Not String.IsNullOrEmpty(artist) Then
                    Return ImagingHelper.CreateBitmapFromFile(fileName)
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' An empty or null name counts as success with image set to Nothing; errors return False.
        ''' </summary>
        Public Shared Function TryGetPicture(ByVal artist As String, ByRef image As Bitmap) As Boolean
            image = Nothing
            Dim fileName As Url = GetPictureUrl(artist)
            Try
                If Not String.IsNullOrEmpty(artist) Then
                    Return ImagingHelper.TryCreateBitmapFromFile(fileName, image)
                Else
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function
        ''' <summary>
        ''' DirectCast(Nothing, MediaFile) selects the overload that takes a MediaFile rather than
        ''' BufferedData. Any error returns Nothing.
        ''' </summary>
        Public Shared Function SavePicture(ByVal artist As String) As Bitmap
            Try
                Return ImagingHelper.GetBitmap(SavePicture(artist, DirectCast(Nothing, MediaFile)))
            Catch
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' True if this caller may write the file; False if another save of the same URL is
        ''' running.
        ''' </summary>
        Private Shared Function SetWaitFileSave(ByVal url As Url) As Boolean
            SyncLock fileSaveLock
                Return fileSaveLock.Add(url)
            End SyncLock
        End Function
        Private Shared Sub ResetWaitFileSave(ByVal url As Url)
            SyncLock fileSaveLock
                fileSaveLock.Remove(url)
            End SyncLock
        End Sub
        ''' <summary>
        ''' A user picture for the artist is resized into the cache first; otherwise the web
        ''' thumbnail lookup runs. A WebHost.LastFm picture at least 250 px wide is kept as a user
        ''' picture, while a narrower one is only cached at 126 px. A picture from any other host is
        ''' kept as a user picture. Errors return Nothing.
        ''' </summary>
        Public Shared Function SavePicture(ByVal artist As String, ByVal sourceFile As MediaFile) As BufferedData
            Try
                LoadUserPictureLinks()

                'First check user thumbs
                Dim userPicture As DirectoryFileInfo = Nothing
                Dim found As Boolean
                SyncLock artistUserThumbLock
                    found = artistUserThumbLookup.TryGetValue(FileLocation.GetLocalFilename(artist), userPicture)
                End SyncLock
                If found Then Return SavePicture(artist, ImagingHelper.GetData(userPicture.Url), Settings.EnvironmentConfiguration.CachedArtworkImageSize)

                Dim thumb As KeyValuePair(Of WebHost, BufferedData) = WebServices.ArtistProfileQuery.GetArtistThumbPicture(artist, sourceFile)
                ' An empty web result still goes to the three-argument overload, which registers
                ' the cache file for this artist.
                If thumb.Value.IsNothing Then Return SavePicture(artist, thumb.Value, 0)

                If thumb.Key = WebHost.LastFm Then
                    If ImagingHelper.GetImageSize(thumb.Value, False).Width >= 250 Then
                        Return SaveUserPicture(artist, thumb.Value)
                    Else
                        Return SavePicture(artist, thumb.Value, 126)
                    End If
                Else
                    Return SaveUserPicture(artist, thumb.Value)
                End If

            Catch ex As Exception
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Stores the image as a JPEG named after the artist in the 'Thumb' folder under
        ''' PicturesLocation. It then adds the file to the user lookup, so it takes priority in
        ''' later lookups, and builds the cache thumbnail.
        ''' </summary>
        Public Shared Function SaveUserPicture(ByVal artist As String, ByVal imageData As BufferedData) As BufferedData
            LoadUserPictureLinks()
            Dim localFilename As String = FileLocation.GetLocalFilename(artist)
            Dim fileName As Url = FileLocation.BuildUrl(PicturesLocation, "Thumb", localFilename & ".jpg")
            ImagingHelper.Save(ImagingHelper.GetImageData(imageData, ImageFormat.Jpeg, Size.Empty), fileName)
            SyncLock artistUserThumbLock
                artistUserThumbLookup(localFilename) = New DirectoryFileInfo(fileName, DateTime.UtcNow, DateTime.UtcNow, imageData.Length, FileAttributes.Normal)
            End SyncLock
            Return SavePicture(artist, imageData, Settings.EnvironmentConfiguration.CachedArtworkImageSize)
        End Function
        ''' <summary>
        ''' Registers the file in the cache set before writing, then writes it unless another thread
        ''' is already saving it, in which case Nothing is returned. Data with no value produces a
        ''' zero-length file, created only when the file is missing or not already empty, and
        ''' returns an empty BufferedData. Otherwise the image is converted to a PNG sized by
        ''' pictureSize in both dimensions.
        ''' </summary>
        Public Shared Function SavePicture(ByVal artist As String, ByVal imageData As BufferedData, ByVal pictureSize As Integer) As BufferedData
            Dim fileName As Url = GetPictureUrl(artist)
            SyncLock cachedThumbPictureUrls
                LoadCachedThumbPictureUrls()
                cachedThumbPictureUrls.Add(fileName)
            End SyncLock
            If Not SetWaitFileSave(fileName) Then Return Nothing
            Try

                If imageData.Value Is Nothing Then
                    Dim fileInfo As FileInfo = NativeIO.File.GetFileInformation(fileName)
                    If (Not fileInfo.Exists) OrElse fileInfo.Length > 0 Then StorageManager.CreateFile(fileName)
                    Return New BufferedData()
                Else
                    imageData = ImagingHelper.GetImageData(imageData, ImageFormat.Png, New Size(pictureSize, pictureSize))
                    ImagingHelper.Save(imageData, fileName)
                    Return imageData
                End If
            Finally
                ' Releases the per-file claim even when the save throws.
                ResetWaitFileSave(fileName)
            End Try
        End Function

        Public Shared Sub DeleteUserPicture(ByVal artist As String)
            ' Deletes the user thumbnail file for the artist.
            NativeIO.File.Delete(FileLocation.BuildUrl(PicturesLocation, "Thumb", FileLocation.GetLocalFilename(artist) & ".jpg"), True)
        End Sub
#End Region

#Region "Private Methods"
        ''' <summary>
        ''' Cache path of an artist's thumbnail, used both as the file name and as the key in the
        ''' cache set.
        ''' </summary>
        Public Shared Function GetPictureUrl(ByVal artistName As String) As Url
            Return FileLocation.BuildUrl(ResourceCacheManager.ArtistThumbCachePath, FileLocation.GetLocalFilename(artistName) & ".png")
        End Function
        ''' <summary>
        ''' Callers hold the cachedThumbPictureUrls lock. The flag is set before scanning, so the
        ''' scan happens only once.
        ''' </summary>
        Private Shared Sub LoadCachedThumbPictureUrls()
            If thumbPictureCacheLoaded Then Return
            thumbPictureCacheLoaded = True
            For Each artistThumbnailUrl As Url In NativeIO.Directory.EnumerateUrls(ResourceCacheManager.ArtistThumbCachePath, "*.png", DirectorySearchOption.TopDirectoryOnly, False)
                cachedThumbPictureUrls.Add(artistThumbnailUrl)
            Next
        End Sub

        ''' <summary>
        ''' Builds the user picture map on first use by scanning the 'Thumb' folder under
        ''' PicturesLocation.
        ''' </summary>
        Public Shared Sub LoadUserPictureLinks()
            SyncLock artistUserThumbLock
                If artistUserThumbLookup Is Nothing Then
                    artistUserThumbLookup = New Dictionary(Of String, DirectoryFileInfo)(StringComparer.OrdinalIgnoreCase)
                    For Each artistThumbnail As DirectoryFileInfo In NativeIO.Directory.EnumerateFiles(FolderLocation.BuildPath(PicturesLocation, "Thumb"), Nothing, DirectorySearchOption.TopDirectoryOnly, False, True)
                        artistUserThumbLookup(artistThumbnail.Url.FilenameWithoutExtension) = artistThumbnail
                    Next
                End If
            End SyncLock
        End Sub
        ''' <summary>
        ''' Rebuilds cache thumbnails from user pictures. When forced, every one is rebuilt and
        ''' False is returned. Otherwise a thumbnail is rebuilt when it is missing, zero-length, or
        ''' older than its user picture, and True is returned if any was rebuilt.
        ''' </summary>
        Public Shared Function RefreshUserPictures(ByVal forceRefresh As Boolean) As Boolean
            Dim changeFound As Boolean = False
            LoadUserPictureLinks()

            Dim cachedThumblookup As Dictionary(Of String, DirectoryFileInfo) = Nothing
            If Not forceRefresh Then
                SyncLock cachedThumbPictureUrls
                    cachedThumblookup = New Dictionary(Of String, DirectoryFileInfo)(StringComparer.OrdinalIgnoreCase)
                    ' The scan also fills the cache set if it was never loaded, which saves a
                    ' second directory read.
                    For Each artistThumbnail As DirectoryFileInfo In NativeIO.Directory.EnumerateFiles(ResourceCacheManager.ArtistThumbCachePath, "*.png", DirectorySearchOption.TopDirectoryOnly, False, True)
                        cachedThumblookup.Add(CStr(artistThumbnail.Url), artistThumbnail)
                        If Not thumbPictureCacheLoaded Then
                            cachedThumbPictureUrls.Add(artistThumbnail.Url)
                        End If
                    Next
                    thumbPictureCacheLoaded = True
                End SyncLock
            End If

            SyncLock artistUserThumbLock
                For Each artistThumbnail In artistUserThumbLookup
                    Dim artist As String = artistThumbnail.Key
                    Dim sourceFile As DirectoryFileInfo = artistThumbnail.Value
                    Try
                        If forceRefresh Then
                            SavePicture(artist, ImagingHelper.GetData(sourceFile.Url), Settings.EnvironmentConfiguration.CachedArtworkImageSize)
                        Else
                            Dim cacheFile As DirectoryFileInfo = Nothing
                            Dim fileName As Url = GetPictureUrl(artist)
                            If Not cachedThumblookup.TryGetValue(CStr(fileName), cacheFile) Then
                                changeFound = True
                                SavePicture(artist, ImagingHelper.GetData(sourceFile.Url), Settings.EnvironmentConfiguration.CachedArtworkImageSize)
                            ElseIf cacheFile.Length = 0 OrElse sourceFile.DateModified > cacheFile.DateModified Then
                                changeFound = True
                                SavePicture(artist, ImagingHelper.GetData(sourceFile.Url), Settings.EnvironmentConfiguration.CachedArtworkImageSize)
                            End If
                        End If
                    Catch
                    End Try
                Next
            End SyncLock
            Return changeFound
        End Function
#End Region

    End Class
#End Region

    ''' <summary>
    ''' Pairs a picture URL with the web host that listed it.
    ''' </summary>
    Private Structure HostAndUrl
        Public Host As WebHost
        Public Url As Url
        Public Sub New(ByVal host As WebHost, ByVal url As Url)
            Me.Host = host
            Me.Url = url
        End Sub
    End Structure
End Class
End Namespace
