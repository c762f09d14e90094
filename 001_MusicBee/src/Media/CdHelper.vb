' Fills tag fields of CD track files, either from CD-Text read off the disc or, when there is
' none, from an online disc lookup run on a background thread. The public EnrichCdFiles reads
' CD-Text and passes it to the four-argument overload. That overload either applies the CD-Text at
' once or stores the storage, files and completion handler in shared fields for the worker. The
' worker applies the first match from the first provider that answers, and when several discs
' match it opens a selector whose choice re-tags the same files. AbortSearch clears all this
' shared state, and the overload calls it before every new run.
Namespace Media
Friend Class CdHelper

    'TASK OPERATIONS
    Private Shared cdEnricherThread As Threading.Thread = Nothing
    ''' <summary>
    ''' Created lazily through MusicBeeApplication.Invoke when more than one disc matches, reused
    ''' while open, and cleared when its form closes.
    ''' </summary>
    Private Shared artistSelector As ListSelector = Nothing
    ''' <summary>
    ''' These fields pass data to the worker. The storage is cleared once its disc IDs are read. The
    ''' files and handler stay set until the lookup ends with zero or one match or the selector
    ''' closes, so a later selection can still re-tag them.
    ''' </summary>
    Private Shared queryCdStorage As CdStorage = Nothing
    Private Shared queryFiles As MediaFile() = Nothing
    Private Shared queryCompletionHandler As MethodInvoker = Nothing
    ''' <summary>
    ''' Stops a running lookup and removes any open selector, detaching its handlers before
    ''' disposing it.
    ''' </summary>
    Public Shared Sub AbortSearch()
        If Not (cdEnricherThread Is Nothing OrElse Not cdEnricherThread.IsAlive) Then
            cdEnricherThread.Abort()
            cdEnricherThread = Nothing
        End If
        If Not artistSelector Is Nothing Then
            RemoveHandler artistSelector.ItemSelected, AddressOf artistSelector_ItemSelected
            RemoveHandler artistSelector.FormClosed, AddressOf artistSelector_FormClosed
            artistSelector.Dispose()
            artistSelector = Nothing
        End If
        queryCdStorage = Nothing
        queryFiles = Nothing
        queryCompletionHandler = Nothing
    End Sub
    ''' <summary>
    ''' Does nothing for an empty file array, so the completion handler is not called then; without
    ''' CD-Text support, Nothing is passed and the overload takes the online lookup path.
    ''' </summary>
    Public Shared Sub EnrichCdFiles(ByVal storage As CdStorage, ByVal files As MediaFile(), ByVal completionHandler As MethodInvoker)
        If files.Length > 0 Then
            Dim album As AlbumInformation
            If Not storage.IsCdTextSupported Then
                album = Nothing
            Else
                album = storage.GetCdText
            End If
            EnrichCdFiles(storage, album, files, completionHandler)
        End If
    End Sub
    Public Shared Sub EnrichCdFiles(ByVal storage As CdStorage, ByVal album As AlbumInformation, ByVal files As MediaFile(), ByVal completionHandler As MethodInvoker)
        ' Cancels any earlier lookup or selector first, so an older worker cannot overwrite the
        ' shared fields set below.
        AbortSearch()

        'if cd text exists apply and quit
        If Not album Is Nothing Then
            ' Files are matched to CD-Text tracks by the number in their name, not by array
            ' position; the loop only limits how many files are examined to the number of CD-Text
            ' tracks.
            For i As Integer = 0 To files.Length - 1
                If i >= album.Tracks.Count Then Exit For
                Dim mFile As MediaFile = files(i)
                Dim trackNumber As Integer
                ' Example: Track03.cda gives Track03, Substring(5) gives 03, which parses to 3, so
                ' CD-Text track index 2 is applied; names not starting with Track or not numeric
                ' after it are left untouched.
                If mFile.Url.Filename.StartsWith("Track", StringComparison.OrdinalIgnoreCase) _
                AndAlso Integer.TryParse(mFile.Url.FilenameWithoutExtension.Substring(5), trackNumber) _
                AndAlso trackNumber <= album.Tracks.Count Then
                    AssignCdText(mFile, album, trackNumber - 1)
                End If
            Next i

            If Not completionHandler Is Nothing Then MusicBeeApplication.Invoke(completionHandler)

            Exit Sub
        End If

        queryCdStorage = storage
        queryFiles = files
        queryCompletionHandler = completionHandler

        ' The worker reads its inputs from the shared fields assigned just above, so they must be
        ' set before Start.
        cdEnricherThread = New Threading.Thread(New Threading.ThreadStart(AddressOf EnrichCdFiles))
        ' A background thread, so an unfinished lookup does not keep the process alive at exit.
        cdEnricherThread.IsBackground = True
        cdEnricherThread.Start()
    End Sub
    ''' <summary>
    ''' Album-level composer and genre take precedence over the track's own values, and the artist
    ''' falls back to the album artist when the track has no display artist.
    ''' </summary>
    Private Shared Sub AssignCdText(ByVal file As MediaFile, ByVal album As AlbumInformation, ByVal trackIndex As Integer)
        Dim track As AlbumTrack = album.Tracks(trackIndex)
        file(TagCode.Title) = track.Title
        file(TagCode.Album) = album.Name
        file(TagCode.AlbumArtist) = album.Artist
        If String.IsNullOrEmpty(track.DisplayArtist) Then
            file(TagCode.Artist) = album.Artist
        Else
            file(TagCode.Artist) = track.DisplayArtist
        End If
        If Not String.IsNullOrEmpty(album.Composer) Then
            file(TagCode.Composer) = album.Composer
        Else
            file(TagCode.Composer) = track(TagCode.Composer)
        End If
        If Not String.IsNullOrEmpty(album.Genre) Then
            file(TagCode.Genre) = album.Genre
        Else
            file(TagCode.Genre) = track(TagCode.Genre)
        End If
        file(TagCode.Lyricist) = track(TagCode.Lyricist)
    End Sub
    ''' <summary>
    ''' Worker body: every exception is swallowed, and when no provider matches, the completion
    ''' handler is never called.
    ''' </summary>
    Private Shared Sub EnrichCdFiles()
        Try
            Dim cddbDiskId As String = queryCdStorage.GetCddbDiskId
            Dim musicBrainzDiskId As String = queryCdStorage.GetMusicBrainzDiskId
            queryCdStorage = Nothing

            Dim matches As List(Of WebServices.RequestResponse) = New List(Of WebServices.RequestResponse)()
            ' Providers are tried in the configured order and the loop stops at the first
            ' non-empty result; a provider that throws is skipped and the next one is tried.
            For Each host As WebHost In Settings.TaggingSettings.MetaData.TagProviders
                Select Case host
                    Case WebHost.MusicBrainz
                        Try
                            matches = WebServices.CdTrackDataQuery.QueryMatchingDiscs(WebHost.MusicBrainz, musicBrainzDiskId)
                            If Not matches Is Nothing AndAlso matches.Count > 0 Then
                                Exit For
                            End If
                        Catch
                        End Try
                    Case WebHost.FreeDb
                        Try
                            matches = WebServices.CdTrackDataQuery.QueryMatchingDiscs(WebHost.FreeDb, cddbDiskId)
                            If Not matches Is Nothing AndAlso matches.Count > 0 Then
                                Exit For
                            End If
                        Catch
                        End Try
                End Select
            Next host
            If matches Is Nothing OrElse matches.Count = 0 Then
                queryFiles = Nothing
                queryCompletionHandler = Nothing
                Exit Sub
            End If

            ' The first match is applied straight away, which also calls the completion handler,
            ' before the user is asked to choose among several.
            Dim album As AlbumInformation = WebServices.CdTrackDataQuery.RetrieveDiscInformation(matches(0))

            EnrichCdFiles(album)

            ' With a single match there is nothing to choose, so the shared state is released
            ' here.
            If matches.Count = 1 Then
                queryFiles = Nothing
                queryCompletionHandler = Nothing
                Exit Sub
            End If

            Dim albums As List(Of AlbumInformation) = New List(Of AlbumInformation)()
            albums.Add(album)
            ' Details for every remaining match are fetched on the worker, before anything is
            ' passed to MusicBeeApplication.Invoke.
            For i As Integer = 1 To matches.Count - 1
                albums.Add(WebServices.CdTrackDataQuery.RetrieveDiscInformation(matches(i)))
            Next i
            MusicBeeApplication.Invoke(Sub()
                                           If artistSelector Is Nothing Then
                                               ' Placed 340 pixels left of the active window's
                                               ' right edge and 130 below its top.
                                               artistSelector = New ListSelector(New Point(MusicBeeApplication.ActiveWindow.Right - 340, MusicBeeApplication.ActiveWindow.Top + 130))
                                               AddHandler artistSelector.ItemSelected, AddressOf artistSelector_ItemSelected
                                               AddHandler artistSelector.FormClosed, AddressOf artistSelector_FormClosed
                                           End If
                                           artistSelector.Load(Localisation.GetTranslation("Main.msg.AAS", "Artist & Album Selector"), Localisation.GetTranslation("Main.msg.Cootftrad", "Choose one of the following to retrieve album details:"), False, albums.ToArray, 0, False, 0)
                                           artistSelector.Show(MusicBeeApplication.ActiveWindow)
                                       End Sub)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Applies album tags to every file and titles by array position; with 12 files and 10 tracks,
    ''' files 10 and 11 get artist, album, year and genre but keep their titles. Runs for the first
    ''' match and again on each ItemSelected, calling the completion handler each time.
    ''' </summary>
    Private Shared Sub EnrichCdFiles(ByVal album As AlbumInformation)
        Try
            Dim files As MediaFile() = queryFiles
            ' queryFiles may already be Nothing after the selector closed or a new search began;
            ' the handler is still invoked then.
            If Not files Is Nothing Then
                For i As Integer = 0 To files.Length - 1
                    Dim mFile As MediaFile = files(i)
                    mFile(TagCode.Artist) = album.Artist
                    mFile(TagCode.Album) = album.Name
                    mFile(TagCode.Year) = album.Year
                    mFile(TagCode.Genre) = album.Genre
                    If i < album.Tracks.Count Then
                        mFile(TagCode.Title) = album.Tracks(i).Title
                    End If
                Next i
            End If

            If Not queryCompletionHandler Is Nothing Then MusicBeeApplication.Invoke(queryCompletionHandler)
        Catch
        End Try
    End Sub
    Private Shared Sub artistSelector_ItemSelected(ByVal sender As Object, ByVal item As Object)
        EnrichCdFiles(DirectCast(item, AlbumInformation))
    End Sub
    ''' <summary>
    ''' Releases the files and handler once the selector closes, so a selection can no longer be
    ''' applied after this.
    ''' </summary>
    Private Shared Sub artistSelector_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        RemoveHandler artistSelector.FormClosed, AddressOf artistSelector_FormClosed
        RemoveHandler artistSelector.ItemSelected, AddressOf artistSelector_ItemSelected
        queryFiles = Nothing
        queryCompletionHandler = Nothing
        artistSelector = Nothing
    End Sub

End Class
End Namespace
