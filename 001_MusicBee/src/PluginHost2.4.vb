' The class answers requests from plugins: it reads field values, lyrics and artwork for library
' tracks, and it edits artwork and tags through a per-path edit cache guarded by _syncLock. It
' also moves tracks between media kinds, compares a device's file list with the library, and runs
' library queries whose results are handed back one path at a time or joined with NUL separators.
' TryLoadResults fills _pendingChunks and resets _pendingCount; GetNextResult and JoinResults then
' read it and clear it. TryGetEpisodeFields must run first, because it creates _cachedBuffers,
' which TryLoadEpisodes fills and TryGetEpisodeDetails reads. The pointer-returning wrappers use
' Marshal.StringToHGlobalUni, so the receiver owns the unmanaged memory and must free it with
' Marshal.FreeHGlobal.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class PluginHost2

    ''' <summary>
    ''' Shared temp file for the kind 1 placeholder logo; GetPlaceholderCover creates it on first
    ''' request and then reuses it across every instance.
    ''' </summary>
    Private Shared _fallbackCoverPath As FilePath2

    ''' <summary>
    ''' Returns False without touching values when fieldIndex is outside 0..16. Otherwise one pass
    ''' over every library track lets state.CollectValues record a value for each requested path.
    ''' The results are mapped back by position, so values(i) belongs to paths(i) and stays Nothing
    ''' when the path was not found. An empty paths array yields an empty values array and True.
    ''' </summary>
    Private Function FetchFieldValues(ByVal fieldIndex As Integer, ByVal paths() As String, ByRef values() As String) As Boolean
        Dim options As New FieldOptions(Nothing)
        options.FieldIndex = fieldIndex
        If options.FieldIndex >= 0 AndAlso options.FieldIndex <= 16 Then
            Dim state As New FilterState2(Nothing)
            state.Options = options
            ' Field index 0 is remapped to 255 before the scan, so CollectValues never sees 0.
            If state.Options.FieldIndex = 0 Then state.Options.FieldIndex = 255
            ' Matching is ordinal and case-sensitive, so "a.mp3" and "A.mp3" count as different
            ' paths here.
            state.Paths = New HashSet(Of String)(StringComparer.Ordinal)
            For i = 0 To paths.Length - 1
                state.Paths.Add(paths(i))
            Next
            state.Values = New Dictionary(Of String, String)(StringComparer.Ordinal)
            TrackLibrary.ForEachTrack(New TrackCollectionHandler(AddressOf state.CollectValues))
            values = New String(paths.Length - 1) {}
            For Each kvp In state.Values
                ' Array.IndexOf finds only the first occurrence, so if a path is requested twice
                ' only its first slot is filled.
                Dim index = Array.IndexOf(paths, kvp.Key)
                If index <> -1 Then values(index) = kvp.Value
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Commits a track held in the edit cache and moves it to _completedChunks. A cached edit gets
    ''' its metadata saved and a tag change queued; a pending track only gets a change flagged
    ''' _wasApplied. Returns False when caching is off, the path is empty, or the commit throws; in
    ''' those cases the entry stays in its map.
    ''' </summary>
    Private Function TryRemoveItem(ByVal path As String) As Boolean
        path = NormalizePath(path)
        If CacheEnabled AndAlso Not String.IsNullOrEmpty(path) Then
            SyncLock _syncLock
                Dim track As MediaFile
                If _cachedItems.TryGetValue(path, track) Then
                    Try
                        ' Library metadata is saved before QueueChange, so the stored record is
                        ' updated even when the file write is deferred.
                        TrackLibrary.SaveMetadata(track)
                        QueueChange(New TagChangeRecord(track, Nothing))
                        _completedChunks.Add(track)
                        _cachedItems.Remove(path)
                        Return True
                    Catch ex As Exception
                        ErrorLog.WriteExceptionToLog(ex)
                    End Try
                ElseIf _pendingByTrack.TryGetValue(path, track) Then
                    Try
                        ' Unlike the cached branch, metadata is not saved again here; the record
                        ' goes out already flagged as applied.
                        Dim change As New TagChangeRecord(track, Nothing) With {._wasApplied = True}
                        QueueChange(change)
                        _completedChunks.Add(track)
                        _pendingByTrack.Remove(path)
                        Return True
                    Catch
                    End Try
                Else
                    ' A path in neither map has nothing to commit, and that counts as success.
                    Return True
                End If
            End SyncLock
        End If
        Return False
    End Function

    ''' <summary>
    ''' A file held open by playback cannot be rewritten now, so its tag write is queued; any other
    ''' file is written immediately.
    ''' </summary>
    Private Sub QueueChange(ByVal change As TagChangeRecord)
        If PlaybackService.IsFileInUse(change._currentTrack.Path) Then
            TrackLibrary.QueueTagWrite(change)
        Else
            TrackLibrary.WriteTagsNow(change)
        End If
    End Sub

    ''' <summary>
    ''' Kind codes 0, 1 and 4 map to Music, AudioBook and Inbox. Codes 2 and 3 pass the range check
    ''' but match no case, so the track stays where it is and its current path is returned. Nothing
    ''' is returned for codes outside 0..4 or for an unreadable track.
    ''' </summary>
    Private Function SetMediaKind(ByVal path As String, ByVal kind As Integer) As String
        Dim track = LoadTrack(NormalizePath(path))
        If kind >= 0 AndAlso kind <= 4 AndAlso track.IsReadable() Then
            Select Case kind
                Case 0
                    If track.Category <> MediaKind.Music Then
                        _hasChanges = True
                        ' MoveTrack returns the relocated track; reassigning it makes the returned
                        ' path the new location.
                        track = TrackLibrary.MoveTrack(track, MediaKind.Music, Nothing)
                    End If
                Case 1
                    If track.Category <> MediaKind.AudioBook Then
                        _hasChanges = True
                        track = TrackLibrary.MoveTrack(track, MediaKind.AudioBook, Nothing)
                    End If
                Case 4
                    If track.Category <> MediaKind.Inbox Then
                        _hasChanges = True
                        track = TrackLibrary.MoveTrack(track, MediaKind.Inbox, Nothing)
                    End If
            End Select
            Return track.Path.ToString()
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' mediaType 0, 1 and 4 select one media kind, 5 selects all tracks, and any other value
    ''' returns False with the outputs unset. missing holds library tracks absent from the device.
    ''' changed holds tracks on both sides whose DateModified is at or after since. extra holds
    ''' device paths unknown to the library. Example: library {A,B}, device {B,C}, B modified after
    ''' since gives missing A, changed B, extra C.
    ''' </summary>
    Private Function DiffLibraryItems(ByVal devicePaths() As String, ByVal since As Date, ByVal mediaType As Integer, ByRef missingPaths() As String, ByRef changedPaths() As String, ByRef extraPaths() As String) As Boolean
        Dim tracks As List(Of MediaFile)
        Select Case mediaType
            Case 0 : tracks = AppState.GetTracks(MediaKind.Music, False)
            Case 1 : tracks = AppState.GetTracks(MediaKind.AudioBook, False)
            Case 4 : tracks = AppState.GetTracks(MediaKind.Inbox, False)
            Case 5 : tracks = AppState.GetTracks(False)
            Case Else : Return False
        End Select
        Dim missing As New List(Of String)
        Dim changed As New List(Of String)
        Dim extra As New List(Of String)
        ' Device paths are matched with PathComparer2, while the reverse check at 129 uses a
        ' case-insensitive ordinal string set.
        Dim deviceSet As New HashSet(Of FilePath2)(PathComparer2.Instance)
        ' With no device list every library track lands in missing and extra stays empty.
        If devicePaths IsNot Nothing Then
            For i = 0 To devicePaths.Length - 1
                deviceSet.Add(devicePaths(i))
            Next
        End If
        Dim libraryPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To tracks.Count - 1
            Dim track = tracks(i)
            If Not deviceSet.Contains(track.Path) Then
                missing.Add(track.Path)
            ElseIf track.DateModified >= since Then
                changed.Add(track.Path)
            End If
            libraryPaths.Add(track.Path.ToString())
        Next i
        If devicePaths IsNot Nothing Then
            For i = 0 To devicePaths.Length - 1
                If Not libraryPaths.Contains(devicePaths(i)) Then extra.Add(devicePaths(i))
            Next i
        End If
        missingPaths = missing.ToArray()
        changedPaths = changed.ToArray()
        extraPaths = extra.ToArray()
        Return True
    End Function

    ''' <summary>
    ''' Finds artwork for source, passing True to FindArtwork only when size is -1. A size of 0 or
    ''' less returns the artwork file itself. Otherwise the image is padded to size on mid-grey and
    ''' saved as JPEG to one temp file kept in _nextTrack. Every call overwrites that file, so
    ''' callers must use it before the next call. Nothing is returned when no artwork is found.
    ''' </summary>
    Private Function ResizeCoverToTemp(ByVal source As String, ByVal size As Integer, ByVal options As Integer) As String
        Dim artworkPath = ArtistData.ArtworkLocator.FindArtwork(source, (size = -1), Nothing)
        If Not artworkPath.IsEmpty() Then
            If size <= 0 Then Return artworkPath.ToString()
            If _nextTrack.IsEmpty() Then _nextTrack = TempFiles.CreateTempFile(".tmp")
            Dim bm As Bitmap = ImageLoader.LoadBitmap(artworkPath)
            Try
                ' An 8bpp indexed bitmap is replaced by a converted copy before padding, so
                ' PadToSize works on a non-indexed image.
                If bm.PixelFormat = Imaging.PixelFormat.Format8bppIndexed Then bm = ImageLoader.CopyBitmap(bm, bm.Size, True)
                ImageLoader.PadToSize(bm, size, Color.FromArgb(128, 128, 128))
                Using fs = FileServices.FileServices.FileService.OpenStream(_nextTrack, FileMode.Create, FileAccess.Write, FileShare.None, 65536, False)
                    bm.Save(fs, Imaging.ImageFormat.Jpeg)
                End Using
            Finally
                bm.Dispose()
            End Try
            Return _nextTrack.ToString()
        Else
            Return Nothing
        End If
    End Function

#Region "Metadata operations"
    Private Function TryGetPaths(ByVal source As String, ByVal skipExtra As Boolean, ByRef paths() As String) As Boolean
        Return ResolveFilePaths({source}, skipExtra, paths)
    End Function

    ''' <summary>
    ''' Always gathers the artwork items collected for all sources; unless skipExtra, it also
    ''' appends each source's GetArtworkItems results. Returns False when no item was found, and
    ''' paths is then an empty array.
    ''' </summary>
    Private Function ResolveFilePaths(ByVal sources() As String, ByVal skipExtra As Boolean, ByRef paths() As String) As Boolean
        Dim items = ArtistData.ArtworkLocator.CollectArtworkItems(sources, Nothing)
        If Not skipExtra Then
            For Each source In sources
                items.AddRange(ArtistData.ArtworkLocator.GetArtworkItems(source, True))
            Next
        End If
        paths = New String(items.Count - 1) {}
        For i = 0 To items.Count - 1
            paths(i) = items(i).Path
        Next
        Return items.Count > 0
    End Function

    ''' <summary>
    ''' Downloads the artist thumbnail only when no thumb file exists yet, then returns the thumb
    ''' file path; a null or empty artist gives Nothing.
    ''' </summary>
    Private Function GetCachedValue(ByVal artist As String) As String
        If String.IsNullOrEmpty(artist) Then Return Nothing

        If Not ArtistData.ArtistThumbs.HasThumbFile(artist) Then ArtistData.ArtistThumbs.FetchThumbnail(artist)
        Return CStr(ArtistData.ArtistThumbs.GetThumbFile(artist))
    End Function

    Private Function GetNativeValue(ByVal path As String, ByVal mode As Integer) As IntPtr
        Return Marshal.StringToHGlobalUni(GetFileValue(path, mode))
    End Function

    ''' <summary>
    ''' Only paths that are in the library are read; other paths and empty paths give Nothing.
    ''' </summary>
    Private Function GetFileValue(ByVal path As String, ByVal mode As Integer) As String
        path = NormalizePath(path)
        If String.IsNullOrEmpty(path) OrElse Not AppState.IsInLibrary(path) Then Return Nothing
        Return ReadTagValue(LoadTrack(path), mode)
    End Function

    ''' <summary>
    ''' Mode 0 tries synced lyrics and then plain lyrics, mode 1 synced only, mode 2 plain only;
    ''' other modes and any exception give Nothing. One folderCache is shared by both lookups within
    ''' a call.
    ''' </summary>
    Private Function ReadTagValue(ByVal track As MediaFile, ByVal mode As Integer) As String
        Try
            Dim folderCache As New Dictionary(Of FolderPath, FilePath2())(PathComparer.Default)
            If mode = 0 OrElse mode = 1 Then
                Dim lyrics = LyricsService.GetSyncedLyrics(track, folderCache)
                If lyrics IsNot Nothing Then Return lyrics.GetRawText()
            End If
            If mode = 0 OrElse mode = 2 Then
                Dim lyrics = LyricsService.GetPlainLyrics(track, folderCache)
                If lyrics IsNot Nothing Then Return lyrics.GetRawText()
            End If
        Catch
        End Try
        Return Nothing
    End Function

    Private Function GetNativeField(ByVal path As String, ByVal field As Integer) As IntPtr
        Return Marshal.StringToHGlobalUni(GetFieldText(path, field))
    End Function

    ''' <summary>
    ''' Integer.MinValue is a sentinel: path is then treated as an artist name and its existing
    ''' thumb file is returned without a download. Any other field reads artwork as Base64 data
    ''' through ReadField.
    ''' </summary>
    Private Function GetFieldText(ByVal path As String, ByVal field As Integer) As String
        If field = Integer.MinValue Then
            Return CStr(ArtistData.ArtistThumbs.GetThumbFile(path))
        Else
            path = NormalizePath(path)
            If String.IsNullOrEmpty(path) OrElse Not TrackLibrary.IsAvailable(path) Then Return Nothing
            Return ReadField(LoadTrack(path), field, True)
        End If
    End Function

    ''' <summary>
    ''' For an index within the track's artwork links, returns the embed mode and link path, plus
    ''' the image bytes when includeData is set. On any failure it returns False and leaves the
    ''' ByRef outputs as they were.
    ''' </summary>
    Private Function TryGetArtwork(ByVal path As String, ByVal index As Integer, ByVal includeData As Boolean, ByRef source As ArtworkSource2, ByRef artworkPath As String, ByRef data() As Byte) As Boolean
        path = NormalizePath(path)
        If Not String.IsNullOrEmpty(path) AndAlso TrackLibrary.IsAvailable(path) AndAlso index >= 0 Then
            Dim track = LoadTrack(path)
            If track IsNot Nothing Then
                If index < track.Artwork.GetCount() Then
                    Try
                        Dim link = track.Artwork(index)
                        source = link.EmbedMode
                        artworkPath = link.GetPath()
                        If Not includeData Then
                            data = Nothing
                        Else
                            data = track.GetArtworkInfo(index).ToArray()
                        End If
                        Return True
                    Catch
                    End Try
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Edits a clone kept in _cachedItems under _syncLock, promoting a pending track into
    ''' _cachedItems first, then queues the change and moves the track to _completedChunks. If an
    ''' exception occurs, the clone stays in _cachedItems and the method returns False.
    ''' </summary>
    Private Function TrySetArtwork(ByVal path As String, ByVal index As Integer, ByVal data() As Byte) As Boolean
        path = NormalizePath(path)
        If Not String.IsNullOrEmpty(path) AndAlso TrackLibrary.IsAvailable(path) AndAlso index >= 0 Then
            SyncLock _syncLock
                Dim track As MediaFile

                If _pendingByTrack.TryGetValue(path, track) Then
                    _pendingByTrack.Remove(path)
                    _cachedItems.Add(path, track)
                ElseIf Not _cachedItems.TryGetValue(path, track) Then
                    ' The library instance is cloned so it stays unchanged until the queued change
                    ' is applied.
                    track = LoadTrack(path).Clone()
                    _cachedItems.Add(path, track)
                End If

                ' Index 0 is always accepted; any other index must be an existing picture.
                ' Example: with two pictures, index 1 replaces the second and index 2 is rejected;
                ' with none, index 0 adds a front cover.
                If index = 0 OrElse index < track.Artwork.GetCount() Then
                    Try
                        If track.Artwork.GetCount() > 0 Then ArtworkService2.ResetTrackArtwork(track)
                        Dim pictures As List(Of PictureInfo)
                        ' With one picture or none the list starts empty, so replacing index 0 of
                        ' a single-picture track goes through the Add branch at 271.
                        If track.Artwork.GetCount() <= 1 Then pictures = New List(Of PictureInfo) Else pictures = track.GetArtworkList()

                        If index < track.Artwork.GetCount() Then
                            Dim picture = New PictureInfo() With {.Descriptor = track.Artwork(index), .Data = New ByteBuffer(data)}
                            If pictures.Count = 0 Then pictures.Add(picture) Else pictures(index) = picture
                        Else
                            ' Appending is reached only for a track without artwork, and the new
                            ' picture is typed as a front cover.
                            Dim picture As New PictureInfo(PictureType.FrontCover, New ByteBuffer(data))
                            ArtworkService.TryAddArtworkQuietly(track, picture)
                            pictures.Add(picture)
                            track.Artwork.AddLink(picture.Descriptor)
                        End If

                        ' Thumbnails are refreshed from the edited clone before the change is
                        ' queued.
                        ArtworkService2.ArtworkFileCache.RefreshThumbnails(track, False)
                        QueueChange(New TagChangeRecord(track, pictures, Nothing))
                        _completedChunks.Add(track)
                        _cachedItems.Remove(path)
                        Return True
                    Catch ex As Exception
                        ErrorLog.WriteExceptionToLog(ex)
                    End Try
                End If
            End SyncLock
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same checks as GetFieldText, but artwork comes back as a file path instead of Base64 data.
    ''' </summary>
    Private Function GetFileField(ByVal path As String, ByVal field As Integer) As String
        path = NormalizePath(path)
        If String.IsNullOrEmpty(path) OrElse Not TrackLibrary.IsAvailable(path) Then Return Nothing
        Return ReadField(LoadTrack(path), field, False)
    End Function

    ''' <summary>
    ''' Index -2 returns the picture count and -1 the path of the first artwork, or Nothing if there
    ''' is none. An index from 0 to count-1 on a non-stream file returns Base64 data when asData is
    ''' set, otherwise a path. Every other case and any exception give Nothing.
    ''' </summary>
    Private Function ReadField(ByVal track As MediaFile, ByVal index As Integer, ByVal asData As Boolean) As String
        Try
            If index = -2 Then
                Return track.Artwork.GetCount().ToString()
            ElseIf index = -1 Then
                Dim artworkPath As FilePath2 = ArtworkService2.GetArtworkPath(track, 0)
                Return If(artworkPath.IsEmpty(), Nothing, artworkPath.ToString())
            ElseIf index >= 0 AndAlso index < track.Artwork.GetCount() AndAlso Not track.GetFileIdentity().IsStream Then
                If asData Then
                    Dim buffer = track.GetArtworkInfo(index)
                    If buffer.HasData() Then Return Convert.ToBase64String(buffer.ToArray())
                Else
                    Return CStr(ArtworkService2.GetArtworkPath(track, index))
                End If
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Kind 0 renders the default cover and kind 1 the logo in the current skin colour, each at
    ''' 250x250 adjusted by DisplayScale. Each image is saved as JPEG to a temp file once, and later
    ''' calls return that file. Any other kind returns FilePath2.Empty.
    ''' </summary>
    Private Function GetPlaceholderCover(ByVal kind As Integer) As String
        If kind = 0 Then
            If _defaultCoverPath.IsEmpty() Then
                _defaultCoverPath = TempFiles.CreateTempFile(".tmp")
                Using bm As Bitmap = ArtworkIcons.CreateCoverBitmap(DisplayScale.ScaleSize(250, 250), False, False)
                    bm.Save(CStr(_defaultCoverPath), Imaging.ImageFormat.Jpeg)
                End Using
            End If
            Return _defaultCoverPath
        ElseIf kind = 1 Then
            If _fallbackCoverPath.IsEmpty() Then
                _fallbackCoverPath = TempFiles.CreateTempFile(".tmp")
                Using bm As Bitmap = ArtworkIcons.CreateLogoBitmap(DisplayScale.ScaleSize(250, 250), BarImageRenderer.SkinColors.Elements(2).Normal.Background.Palette.Primary)
                    bm.Save(CStr(_fallbackCoverPath), Imaging.ImageFormat.Jpeg)
                End Using
            End If
            Return _fallbackCoverPath
        Else
            Return FilePath2.Empty
        End If
    End Function
#End Region

#Region "Files Information"
    ''' <summary>
    ''' The cursor is reset to -1 so the first GetNextResult call advances it to 0.
    ''' </summary>
    Private Function TryLoadResults(ByVal query As String) As Boolean
        _pendingChunks = Nothing : _pendingCount = -1
        _pendingChunks = QueryDomain(query)
        Return _pendingChunks IsNot Nothing
    End Function

    ''' <summary>
    ''' Runs the query without touching the shared result cursor, so an active TryLoadResults
    ''' enumeration is unaffected.
    ''' </summary>
    Private Function TryGetResultPaths(ByVal query As String, ByRef paths() As String) As Boolean
        Dim results = QueryDomain(query)
        If results Is Nothing Then Return False
        paths = New String(results.Count - 1) {}

        For i = 0 To paths.Length - 1
            paths(i) = results(i).Path
        Next

        Return True
    End Function

    ''' <summary>
    ''' A query starting with "&lt;" is loaded as smart playlist text, and named domain= values pick
    ''' fixed sets. An empty query or domain=Library returns the whole library. Anything else is
    ''' NUL-separated tag=value terms, with an optional "similar:" prefix and a "groupBy=Album"
    ''' term. A malformed term or any exception returns Nothing.
    ''' </summary>
    Private Function QueryDomain(ByVal query As String) As List(Of MediaFile)
        Dim tagCode As RenriLix.Media.TagCode
        Dim request As New DomainRequest(Nothing)
        request.Query = query
        Try
            Dim context As New QueryContext(Nothing)
            context.Request = request
            Dim groupByAlbum As Boolean = False
            If Not String.IsNullOrEmpty(context.Request.Query) Then
                If context.Request.Query.StartsWith("<") Then
                    Dim playlist = New SmartPlaylist2 With {.Filter = LibraryFilter.MusicLibrary}
                    playlist.LoadFromText(context.Request.Query)
                    context.Files = playlist.GetTracks3(TriState.UseDefault)
                ElseIf String.Compare(context.Request.Query, "domain=Music+AudioBooks+Inbox", StringComparison.OrdinalIgnoreCase) = 0 Then
                    context.Files = TrackLibrary.GetTracks(True)
                    For i = 0 To context.Files.Count - 1
                        If context.Files(i).IsCueBacked() Then
                            Dim file = context.Files(i).Clone() ' as we are modifying the file, we must clone
                            ' A cue-backed track gets "#n#" added, where n is its track number
                            ' minus one, so track 3 ends with "#2#".
                            file.Path &= "#" & file.GetTrackNumber() - 1 & "#"
                            context.Files(i) = file
                        End If
                    Next
                ElseIf String.Compare(context.Request.Query, "domain=Radio", StringComparison.OrdinalIgnoreCase) = 0 Then
                    context.Files = AppState.GetTracks(MediaKind.Radio, False)
                ElseIf String.Compare(context.Request.Query, "domain=Podcast", StringComparison.OrdinalIgnoreCase) = 0 Then
                    context.Files = AppState.GetTracks(MediaKind.Podcast, False)
                ElseIf String.Compare(context.Request.Query, "domain=SelectedFiles", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(context.Request.Query, "domain=DisplayedFiles", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(context.Request.Query, "domain=SourceFiles", StringComparison.OrdinalIgnoreCase) = 0 Then
                    context.Files = New List(Of MediaFile)
                    ' All three domain names use the same handler, which fills the list on the UI
                    ' thread.
                    Program.InvokeOnUi(New MethodInvoker(AddressOf context.AddDisplayedFiles))
                ElseIf String.Compare(context.Request.Query, "domain=Library", StringComparison.OrdinalIgnoreCase) <> 0 Then
                    ' _hasPendingWork is the shared "similar" flag that TryParseGroupQuery also
                    ' sets; 8 is the length of "similar:".
                    _hasPendingWork = context.Request.Query.StartsWith("similar:", StringComparison.OrdinalIgnoreCase)
                    If _hasPendingWork Then context.Request.Query = context.Request.Query.Substring(8)

                    Dim conditions As New List(Of TagCondition)
                    Dim terms As String() = context.Request.Query.Split(ChrW(0))

                    For Each term In terms
                        Dim separatorIndex As Integer = term.IndexOf("="c)
                        ' Every term, groupBy included, needs an '='; one term without it rejects
                        ' the whole query.
                        If separatorIndex = -1 Then Return Nothing
                        If String.Compare(term, "groupBy=Album", StringComparison.OrdinalIgnoreCase) = 0 Then
                            groupByAlbum = True
                        Else
                            If Not TagCache.TryParseTag(term.Substring(0, separatorIndex), tagCode) Then
                                Return Nothing
                            Else
                                ' In normal mode Artist, Composer and Genre are remapped to their
                                ' People or Splits codes. In similar mode the codes stay as parsed
                                ' and the values are normalised with NormalizeForSort.
                                If Not _hasPendingWork Then
                                    Select Case tagCode
                                        Case RenriLix.Media.TagCode.Artist
                                            tagCode = RenriLix.Media.TagCode.ArtistPeople
                                        Case RenriLix.Media.TagCode.Composer
                                            tagCode = RenriLix.Media.TagCode.ComposerPeople
                                        Case RenriLix.Media.TagCode.Genre
                                            tagCode = RenriLix.Media.TagCode.GenreSplits
                                    End Select
                                End If
                                conditions.Add(New TagCondition(tagCode, If(_hasPendingWork, TextUtilities.NormalizeForSort(term.Substring(separatorIndex + 1)), term.Substring(separatorIndex + 1))))
                            End If
                        End If
                    Next
                    ' If only groupBy terms were given there are no conditions, Files stays
                    ' Nothing and the whole library is used at 435.
                    If conditions.Count > 0 Then
                        Dim grouping As New GroupingSpec(Nothing)
                        grouping.Context = context
                        grouping.Context.Files = New List(Of MediaFile)
                        grouping.Conditions = conditions.ToArray()
                        If _hasPendingWork Then
                            TrackLibrary.ForEachTrack(New TrackCollectionHandler(AddressOf grouping.AddSimilarFiles))
                        Else
                            ' Podcast and radio tracks, and tracks outside audio categories, are
                            ' dropped from the filtered set.
                            For Each file As MediaFile In DragDropUtil.FilterTracks(TrackLibrary.GetAllTracks(), New PlaylistCriteria(grouping.Conditions))
                                If file.IsNotPodcastOrRadio() AndAlso file.HasAudioCategory() Then grouping.Context.Files.Add(file)
                            Next
                        End If
                    End If
                End If
            End If
            ' Reached for an empty query, domain=Library, or a term list with no conditions.
            If context.Files Is Nothing Then
                context.Files = New List(Of MediaFile)
                TrackLibrary.ForEachTrack(New TrackCollectionHandler(AddressOf context.AddLibraryFiles))
            End If
            If groupByAlbum Then
                ' The loop runs backwards, so RemoveAt and the appended cue tracks never shift an
                ' index still to be visited. Each cue-backed file is replaced by its cue tracks,
                ' suffixed with their 0-based position, e.g. "#0#", "#1#".
                For i As Integer = context.Files.Count - 1 To 0 Step -1
                    If context.Files(i).IsCueBacked() Then
                        Dim cueTracks = CueSheetCache.GetCueTrackList(context.Files(i))
                        context.Files.RemoveAt(i)

                        For i1 As Integer = 0 To cueTracks.Count - 1
                            cueTracks(i1).Path = New FilePath2(cueTracks(i1).Path & "#" & i1 & "#")
                        Next

                        context.Files.AddRange(cueTracks)
                    End If
                Next
                ' The sort runs with an empty tag list, so ItemComparer receives no tags to order
                ' by.
                context.Files.Sort(New ItemComparer(context.Files, New RenriLix.Media.TagCode() {}))
            End If
            Return context.Files
        Catch
        End Try
        Return Nothing
    End Function

    Private Function GetNextResultPtr() As IntPtr
        Return Marshal.StringToHGlobalUni(GetNextResult())
    End Function

    ''' <summary>
    ''' Each call advances the cursor before reading. Example: with two results, calls return path
    ''' 0, then path 1, then Nothing while clearing the list. With no loaded results the exception
    ''' is caught and Nothing is returned.
    ''' </summary>
    Private Function GetNextResult() As String
        Try
            _pendingCount += 1
            If _pendingCount >= _pendingChunks.Count Then _pendingChunks = Nothing : Return Nothing
            Return _pendingChunks(_pendingCount).Path.ToString()
        Catch
        End Try
        Return Nothing
    End Function

    Private Function GetAllResultsPtr() As IntPtr
        Return Marshal.StringToHGlobalUni(JoinResults())
    End Function

    ''' <summary>
    ''' Every path is followed by a NUL, the last one included, e.g. "a" and "b" give "a\0b\0". The
    ''' results are consumed, so a later GetNextResult returns Nothing.
    ''' </summary>
    Private Function JoinResults() As String
        Try
            Dim builder As New Text.StringBuilder(65536)
            For i As Integer = 0 To _pendingChunks.Count - 1
                builder.Append(_pendingChunks(i).Path.ToString())
                builder.Append(ChrW(0))
            Next
            _pendingChunks = Nothing
            Return builder.ToString()
        Catch
        End Try
        Return Nothing
    End Function
#End Region

#Region "Podcast operations"
    ''' <summary>
    ''' feedUrl is not used. Slot 0 holds the all-subscriptions feed, slot 1 the recent feed, and
    ''' slot 2 onward each subscribed feed, so the array has count+2 entries. A fresh _cachedBuffers
    ''' is created here, which drops any episodes loaded earlier.
    ''' </summary>
    Private Function TryGetEpisodeFields(ByVal feedUrl As String, ByRef urls() As String) As Boolean
        Dim feeds As List(Of PodcastFeed) = SubscriptionManager.FilterSubscriptions(Nothing, EpisodeFilter.None)
        Dim feedUrls(feeds.Count + 1) As String
        feedUrls(0) = SubscriptionManager.AllSubscription.FeedUrl
        feedUrls(1) = SubscriptionManager.RecentSubscription.FeedUrl
        For i = 0 To feeds.Count - 1
            feedUrls(i + 2) = feeds(i).FeedUrl
        Next
        urls = feedUrls
        _cachedBuffers = New Dictionary(Of String, PlaylistEntry())(StringComparer.OrdinalIgnoreCase)
        Return True
    End Function

    Private Function TryGetEpisodeInfo(ByVal feedUrl As String, ByRef info() As String) As Boolean
        Dim feed = SubscriptionManager.FindByUrl(CType(feedUrl, FilePath2))
        ' Returns False until TryGetEpisodeFields has created the episode cache.
        If feed Is Nothing OrElse _cachedBuffers Is Nothing Then Return False

        ' Six entries: URL, title, category, categories, description and downloaded count.
        info = New String(5) {}
        info(0) = feed.FeedUrl
        info(1) = feed.Title
        info(2) = feed.Category
        info(3) = feed.Categories
        info(4) = feed.Description
        info(5) = feed.CountDownloaded().ToString()
        Return True
    End Function

    Private Function TryGetEpisodeArt(ByVal feedUrl As String, ByVal index As Integer, ByRef data() As Byte) As Boolean
        Dim feed = SubscriptionManager.FindByUrl(CType(feedUrl, FilePath2))
        ' Only image index 0 exists for a feed; any other index returns False.
        If feed Is Nothing OrElse feed.ImageUrl.IsEmpty() OrElse index <> 0 Then Return False
        data = FileServices.FileServices.FileService.ReadAllBytes(feed.ImageUrl)
        Return data IsNot Nothing
    End Function

    Private Function TryLoadEpisodes(ByVal feedUrl As String, ByRef paths() As String) As Boolean
        Dim feed = SubscriptionManager.FindByUrl(CType(feedUrl, FilePath2))
        If feed Is Nothing OrElse _cachedBuffers Is Nothing Then Return False

        Dim episodes = SubscriptionManager.GetEpisodes(feed.InstanceId, Nothing, True, False)
        paths = New String(episodes.Count - 1) {}
        For i1 = 0 To episodes.Count - 1
            paths(i1) = episodes(i1).Path
        Next
        ' Episodes are cached under the URL string as passed, case-insensitively, so
        ' TryGetEpisodeDetails must use the same URL.
        _cachedBuffers(feedUrl) = episodes.ToArray()
        Return True
    End Function

    ''' <summary>
    ''' Reads from the episodes cached by TryLoadEpisodes and returns seven fields. It returns False
    ''' when nothing is cached for the feed or the index is out of range.
    ''' </summary>
    Private Function TryGetEpisodeDetails(ByVal feedUrl As String, ByVal index As Integer, ByRef details() As String) As Boolean
        Dim episodes() As PlaylistEntry = Nothing
        If _cachedBuffers Is Nothing OrElse Not _cachedBuffers.TryGetValue(feedUrl, episodes) OrElse index < 0 OrElse index >= episodes.Length Then Return False

        Dim episode = episodes(index)
        ReDim details(6)
        details(0) = episode.Path
        details(1) = episode.GetTagValue(RenriLix.Media.TagCode.Title)
        details(2) = episode.PublishedDate.ToString(AppEnvironment.DateFormat)
        details(3) = episode.GetTagValue(RenriLix.Media.TagCode.EpisodeDescription)
        details(4) = episode.Duration.ToString()
        details(5) = episode.IsUnresolved().ToString()
        details(6) = episode.DownloadStatus.ToString()
        Return True
    End Function
#End Region

    ''' <summary>
    ''' A minimumRating of 0 or less falls back to the AutoDj similarity setting. Names are
    ''' separated by NUL with no trailing separator, unlike JoinResults; no matches give an empty
    ''' string.
    ''' </summary>
    Private Function GetDelimitedValues(ByVal artist As String, ByVal minimumRating As Double) As String
        Dim result As New System.Text.StringBuilder(4096)
        Dim artists() As String = ArtistData.SimilarArtists.GetSimilarArtists(artist, If(minimumRating <= 0, AppSettings.AutoDjSettings.MinimumArtistSimilarityRating, minimumRating))
        For i1 = 0 To artists.Length - 1
            Dim name As String = artists(i1)
            If result.Length > 0 Then result.Append(ChrW(0))
            result.Append(name)
        Next
        Return result.ToString()
    End Function

    ''' <summary>
    ''' A Nothing keyTags ends a grouping session by clearing both maps. Otherwise tracks matching
    ''' filter are grouped by the NUL-joined key tag values. With no value tags, _indexMap gets a
    ''' count per key; otherwise _groupedValues gets the joined value tags per key.
    ''' </summary>
    Private Function TryParseGroupQuery(ByVal keyTags As String, ByVal valueTags As String, ByVal filter As String) As Boolean
        Dim fileInfoTagCode As RenriLix.Media.TagCode, avgTagCode As RenriLix.Media.TagCode
        If keyTags Is Nothing Then
            ' finish
            _indexMap = Nothing
            _groupedValues = Nothing
            Return True
        Else
            _hasPendingWork = keyTags.StartsWith("similar:", StringComparison.OrdinalIgnoreCase)
            If _hasPendingWork Then keyTags = keyTags.Substring(8)
            Dim filterTagList As New List(Of RenriLix.Media.TagCode)

            For Each defValue In keyTags.Split(ChrW(0))
                If Not TagCache.TryParseTag(defValue, fileInfoTagCode) Then Return False
                filterTagList.Add(fileInfoTagCode)
            Next

            Dim avgTagList As New List(Of RenriLix.Media.TagCode)
            For Each defValue In valueTags.Split(ChrW(0))
                ' Parsing of value tags stops at "count", so a leading "count" selects count mode.
                If String.Compare(defValue, "count", StringComparison.OrdinalIgnoreCase) = 0 Then Exit For
                If Not TagCache.TryParseTag(defValue, avgTagCode) Then
                    Return False
                Else
                    avgTagList.Add(avgTagCode)
                End If
            Next

            Dim filterTagCodes = filterTagList.ToArray()
            Dim avgTagCodes = avgTagList.ToArray()

            If filterTagCodes.Length = 1 AndAlso filterTagCodes(0) = RenriLix.Media.TagCode.Artist AndAlso avgTagCodes.Length = 0 AndAlso filter IsNot Nothing AndAlso filter.StartsWith("artist=", StringComparison.OrdinalIgnoreCase) AndAlso filter.IndexOf(ChrW(0)) = -1 Then
                ' common case: filter on artist and no secondary filters; do the filtering ourselves since much faster
                _indexMap = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                ' 7 is the length of "artist=", so the rest of the filter is the artist name.
                Dim value = filter.Substring(7)
                _indexMap.Add(value, AppState.AggregateFunctions.CountArtistTracks(value))
                Return True
            Else
                ' all other cases use standard method
                ' NOTE: TryLoadResults properly assigns _pendingChunks and _pendingCount
                If Not TryLoadResults(filter) OrElse _pendingChunks.Count = 0 Then _pendingChunks = Nothing : Return False

                ' Only one of the two maps is rebuilt for this query, depending on whether value
                ' tags were given.
                If avgTagCodes.Length = 0 Then
                    _indexMap = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                Else
                    _groupedValues = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                End If

                Dim key As New Text.StringBuilder(256), value1 As New Text.StringBuilder(256)

                For Each fileInfo In _pendingChunks
                    ' construct key
                    key.Length = 0
                    For i = 0 To filterTagCodes.Length - 1
                        If i > 0 Then key.Append(ChrW(0))
                        key.Append(fileInfo.GetTagValue(filterTagCodes(i)))
                    Next
                    ' In similar mode keys are normalised, so keys that differ only in the ways
                    ' NormalizeForSort removes are merged.
                    Dim aKey = If(_hasPendingWork, TextUtilities.NormalizeForSort(key.ToString()), key.ToString())

                    ' add to _indexMap
                    If avgTagCodes.Length = 0 Then
                        Dim count As Integer
                        ' Example: three tracks keyed by album "X" give _indexMap("X") = 3.
                        If Not _indexMap.TryGetValue(aKey, count) Then _indexMap.Add(aKey, 1) Else _indexMap(aKey) = count + 1
                        Continue For
                    End If

                    ' construct values, add to _groupedValues
                    value1.Length = 0
                    For i = 0 To avgTagCodes.Length - 1
                        If i > 0 Then value1.Append(ChrW(0))
                        value1.Append(fileInfo.GetTagValue(avgTagCodes(i)))
                    Next

                    Dim oldValue As String
                    ' Tracks sharing a key are separated by a double NUL; album "X" with ratings 3
                    ' and 5 stores "3\0\05".
                    If Not _groupedValues.TryGetValue(aKey, oldValue) Then _groupedValues.Add(aKey, value1.ToString()) Else _groupedValues(aKey) = oldValue & ChrW(0) & ChrW(0) & value1.ToString()
                Next
                ' The shared results are consumed here, so the cursor methods see no results
                ' afterwards.
                _pendingChunks = Nothing
                Return True
            End If
        End If
    End Function
End Class
