' Caches and serves artist data for the playing tracks: similar-artist lists, artist picture
' thumbnails, biographies and rotating backdrop pictures. Similar-artist lists and biographies
' live in per-artist files in the artist data folder and are fetched through ArtSearchService when
' the file is missing. Thumbnails are small PNG copies in the artist thumbs cache folder, made
' from source pictures in the "Thumb" subfolder of the artist pictures folder, with an in-memory
' map keyed by the TempFiles.SanitizeFileName form of the artist. ArtworkLocator gathers local
' pictures, cached backdrops and online sources, queried on parallel threads. ArtworkRotator shows
' them in turn on one background thread and reports to subscribed listeners.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Threading
Imports MusicBee.Media

''' <summary>
''' Holds only shared members and nested classes, so every cache below is process-wide and shared by
''' all callers and threads.
''' </summary>
Friend NotInheritable Class ArtistData

    ''' <summary>
    ''' The rotator goes first because its Shutdown also removes the playback event handlers and
    ''' deletes downloaded .tmp backdrops. The thumb index is only saved if UpdateIndex has created
    ''' it.
    ''' </summary>
    Public Shared Sub Shutdown()
        ArtworkLocator.ArtworkRotator.Shutdown()
        ArtistBios.BioFetcher.StopFetch()
        ArtistThumbs.ThumbIndex.Flush()
    End Sub

    ''' <summary>
    ''' Builds the set of artist and tagged album artist values of the now-playing tracks. Values
    ''' that differ only in letter case collapse into the first one seen.
    ''' </summary>
    Public Shared Function CollectArtistNames() As HashSet(Of String)
        ' The comparer given here is kept by the set, so the UnionWith and the Remove of "Various
        ' Artists" below also ignore case.
        Dim artists As New HashSet(Of String)(AppState.GetNowPlayingTags(TagCode.Artist), StringComparer.OrdinalIgnoreCase)
        artists.UnionWith(AppState.GetNowPlayingTags(TagCode.AlbumArtistTagged))
        artists.Remove("Various Artists")
        Return artists
    End Function

    ''' <summary>
    ''' Similar-artist lookups with a memory cache over per-artist .similar.dat files. A file holds
    ''' an Int32 count, then that many pairs of a length-prefixed string name and an Int32 score. A
    ''' count of -1 marks a lookup that found nothing.
    ''' </summary>
    Public NotInheritable Class SimilarArtists
        ''' <summary>
        ''' The threshold of the previous call as a whole percentage. A call with any other
        ''' percentage rebuilds the entry for its artist, so callers that alternate thresholds
        ''' reread the file each time.
        ''' </summary>
        Private Shared s_lastThreshold As Integer
        ''' <summary>
        ''' Maps the artist, after StripFeaturing, to its finished result array (filtered, ordered,
        ''' artist last). The dictionary is also the lock object for every lookup.
        ''' </summary>
        Private Shared ReadOnly s_cache As New Dictionary(Of String, String())(521, StringComparer.OrdinalIgnoreCase)

        Private Shared Function GetCacheFile(artist As String) As FilePath2
            Return TempFiles.ResolveFile(CacheFolders.GetArtistDataFolder(), TempFiles.SanitizeFileName(artist) & ".similar.dat")
        End Function

        ''' <summary>
        ''' Checks the memory cache first, then only whether the file exists, without reading it.
        ''' The name is used as given, without the StripFeaturing step that GetSimilarArtists
        ''' applies before its own lookups.
        ''' </summary>
        Public Shared Function HasSimilarData(artist As String) As Boolean
            SyncLock s_cache
                If s_cache.ContainsKey(artist) Then Return True
            End SyncLock
            Return FileServices.FileServices.FileService.Exists(GetCacheFile(artist))
        End Function

        ''' <summary>
        ''' Returns the names whose score is at least threshold × 100, in the reverse of the order
        ''' SortKeyComparer gives, with the artist itself appended last. Example: threshold 0.5
        ''' gives minScore 50; entries A=80, B=40, C=65 keep A and C, drop B, and then add the
        ''' artist.
        ''' </summary>
        Public Shared Function GetSimilarArtists(artist As String, threshold As Double) As String()
            ' Null or empty input gives an empty array. This is the only case where the artist is
            ' not part of the result.
            If String.IsNullOrEmpty(artist) Then Return New String() {}
            artist = TextUtilities.StripFeaturing(artist)
            SyncLock s_cache
                Try
                    ' Example: 0.3 becomes 30, which is compared against the stored Int32 scores.
                    Dim minScore As Integer = CInt(threshold * 100.0R)
                    Dim names As String() = Nothing
                    ' A cached array is reused only when the threshold matches the previous call.
                    ' Otherwise the new threshold is recorded first and the list is rebuilt from
                    ' the file or the network.
                    If minScore <> s_lastThreshold OrElse Not s_cache.TryGetValue(artist, names) Then
                        s_lastThreshold = minScore
                        Dim entries As List(Of StringIntPair) = Nothing
                        Dim file As FilePath2 = GetCacheFile(artist)
                        Try
                            ' A Nothing stream leaves entries Nothing, which leads to a download
                            ' below.
                            Using stream As FileStream = FileServices.FileServices.FileService.OpenReadStream(file, FileShare.Read, FileOptions.SequentialScan, True)
                                If stream IsNot Nothing Then
                                    Using reader As New BinaryReader(stream)
                                        entries = New List(Of StringIntPair)
                                        ' A count of 0 is treated as no data and downloaded again.
                                        ' The -1 written for an empty lookup runs the loop zero
                                        ' times and leaves an empty list, so it counts as cached
                                        ' and is not fetched again.
                                        Dim count As Integer = reader.ReadInt32()
                                        If count = 0 Then
                                            entries = Nothing
                                        Else
                                            For index As Integer = 1 To count
                                                Dim item As New StringIntPair
                                                item._name = reader.ReadString()
                                                item._value = reader.ReadInt32()
                                                entries.Add(item)
                                            Next
                                        End If
                                    End Using
                                End If
                            End Using
                        Catch
                            ' A truncated or unreadable file is handled like a missing one: the
                            ' list is downloaded and the file rewritten.
                            entries = Nothing
                        End Try
                        If entries Is Nothing Then
                            ' If the download or the save throws, the outer Catch takes over and
                            ' the call returns only the artist.
                            entries = ArtSearchService.MetadataLookup.GetSimilarArtists(artist)
                            SaveSimilar(artist, entries)
                        ElseIf (DateTime.UtcNow.Ticks - FileServices.FileServices.FileService.GetLastWriteTime(file).Ticks) \ 864000000000L > 90L Then
                            ' Refresh entries older than 90 days in the background
                            Task.Factory.StartNew(Sub()
                                                      ' The refresh only rewrites the file and leaves
                                                      ' s_cache alone. Its data is seen once this artist's
                                                      ' entry is rebuilt, after a threshold change or a
                                                      ' new process. Its errors are swallowed.
                                                      Try
                                                          Dim refreshed As List(Of StringIntPair) = ArtSearchService.MetadataLookup.GetSimilarArtists(artist)
                                                          SaveSimilar(artist, refreshed)
                                                      Catch
                                                      End Try
                                                  End Sub)
                        End If
                        ' Sorts in place and then walks from the end, so the output runs in the
                        ' opposite order to the comparer.
                        entries.Sort(New SortKeyComparer())
                        Dim similar As New List(Of String)
                        For index As Integer = entries.Count - 1 To 0 Step -1
                            If entries(index)._value >= minScore Then similar.Add(entries(index)._name)
                        Next
                        ' Appending the artist last means a successful call never returns an empty
                        ' array.
                        similar.Add(artist)
                        names = similar.ToArray()
                        ' Stored under the stripped name, so "X feat. Y" style inputs share an
                        ' entry with the plain artist when StripFeaturing maps them to the same
                        ' string.
                        s_cache(artist) = names
                    End If
                    Return names
                Catch
                End Try
                ' Fallback after any exception. An existing entry is kept, otherwise a one-item
                ' array is cached so later calls with the same threshold return at once instead of
                ' retrying.
                If Not s_cache.ContainsKey(artist) Then s_cache(artist) = New String() {artist}
                Return New String() {artist}
            End SyncLock
        End Function

        ''' <summary>
        ''' Overwrites the file (FileMode.Create truncates it) and writes the entries in reverse
        ''' list order. Order does not matter on reading, since the reader sorts again. An empty
        ''' list is written as count -1 so it reads back as "looked up, nothing found".
        ''' </summary>
        Private Shared Sub SaveSimilar(artist As String, entries As List(Of StringIntPair))
            Dim file As FilePath2 = GetCacheFile(artist)
            Using stream As FileStream = FileServices.FileServices.FileService.OpenStream(file, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                Using writer As New BinaryWriter(stream)
                    writer.Write(If(entries.Count = 0, -1, entries.Count))
                    For index As Integer = entries.Count - 1 To 0 Step -1
                        writer.Write(entries(index)._name)
                        writer.Write(entries(index)._value)
                    Next
                End Using
            End Using
        End Sub
    End Class

    ''' <summary>Manages the cached thumbnails of artist pictures.</summary>
    Public NotInheritable Class ArtistThumbs

        ''' <summary>
        ''' ArtistThumbs keeps two parallel views. s_thumbs maps the name without extension of each
        ''' source picture in the Thumb folder to its snapshot; it is guarded by s_thumbsSync, and
        ''' Nothing means EnsureLoaded must rescan. s_thumbFiles holds the PNG paths in the thumbs
        ''' cache folder; it is guarded by locking the set itself.
        ''' </summary>
        Private Shared s_thumbs As Dictionary(Of String, FileSnapshot)
        ''' <summary>
        ''' Set before LoadThumbFiles scans, and reset by ClearThumbs, so the disk is scanned at
        ''' most once per clear.
        ''' </summary>
        Private Shared s_thumbFilesLoaded As Boolean = False
        Private Shared ReadOnly s_thumbsSync As New Object
        Private Shared ReadOnly s_thumbFiles As New HashSet(Of FilePath2)(197, PathComparer2.Instance)
        ''' <summary>
        ''' PNG paths that some thread is writing right now. ResizeAndStore skips a file found here
        ''' instead of writing it twice at the same time.
        ''' </summary>
        Private Shared ReadOnly s_pendingFiles As New HashSet(Of FilePath2)(PathComparer2.Instance)
        ''' <summary>
        ''' Resolved once when the type is first used, so later changes to the artist pictures
        ''' folder setting are not seen by this class.
        ''' </summary>
        Private Shared ReadOnly s_thumbSourceFolder As FolderPath = FolderPath.Combine(TagSettings.ArtworkSettings.GetArtistPictures(), "Thumb")

        ''' <summary>
        ''' Only drops the map. The next EnsureLoaded rescans the source folder.
        ''' </summary>
        Public Shared Sub ResetCache()
            SyncLock s_thumbsSync
                s_thumbs = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' The set is emptied and the PNG files deleted under the same lock, so no reader sees a
        ''' set entry whose file is already gone. RefreshThumbs(True) then rebuilds a PNG from every
        ''' source picture, and errors during that rebuild are ignored.
        ''' </summary>
        Public Shared Sub ClearThumbs()
            SyncLock s_thumbFiles
                s_thumbFilesLoaded = False
                s_thumbFiles.Clear()
                FileServices.FileServices.FileSearch.DeleteFiles(CacheFolders.GetArtistThumbsFolder(), True)
            End SyncLock
            Try
                RefreshThumbs(True)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds the small PNG of every source picture whose key is not among the given artists;
        ''' listed artists are left untouched. The names are passed through SanitizeFileName so they
        ''' compare equal to the map keys.
        ''' </summary>
        Public Shared Sub RemoveStaleThumbs(artistNames As List(Of String))
            Dim targetArtists As New HashSet(Of String)(artistNames.Count, StringComparer.OrdinalIgnoreCase)
            For Each s As String In artistNames
                targetArtists.Add(TempFiles.SanitizeFileName(s))
            Next
            EnsureLoaded()
            SyncLock s_thumbsSync
                For Each k As KeyValuePair(Of String, FileSnapshot) In s_thumbs
                    Dim key As String = k.Key
                    If Not targetArtists.Contains(key) Then
                        Try
                            ResizeAndStore(key, ImageLoader.LoadImageData(k.Value.Location), AppSettings2.ArtworkSmallSize)
                        Catch
                        End Try
                    End If
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' The map keys are the same names without extension, so the result equals the set of keys,
        ''' copied into a new case-insensitive set.
        ''' </summary>
        Public Shared Function GetCachedNames() As HashSet(Of String)
            EnsureLoaded()
            Dim snapshots As Dictionary(Of String, FileSnapshot).ValueCollection = s_thumbs.Values
            Dim names As New HashSet(Of String)(snapshots.Count, StringComparer.OrdinalIgnoreCase)
            SyncLock s_thumbsSync
                For Each info As FileSnapshot In snapshots
                    names.Add(info.Location.GetNameWithoutExtension())
                Next
            End SyncLock
            Return names
        End Function

        ''' <summary>
        ''' Reads the cache folder directly instead of s_thumbFiles. Zero-length PNGs are left out,
        ''' in line with RefreshThumbs treating them as out of date.
        ''' </summary>
        Public Shared Function GetNonEmptyThumbNames() As HashSet(Of String)
            Dim result As New HashSet(Of String)(197, StringComparer.OrdinalIgnoreCase)
            For Each info As FileSnapshot In FileServices.FileServices.FileSearch.GetFileSnapshots(CacheFolders.GetArtistThumbsFolder(), "*.png", FileServices.SearchOption.TopDirectoryOnly, False)
                If info.Size > 0L Then result.Add(info.Location.GetNameWithoutExtension())
            Next
            Return result
        End Function

        ''' <summary>
        ''' Returns the source picture in the Thumb folder, not the PNG, and FilePath2.Empty for an
        ''' artist with no source picture.
        ''' </summary>
        Public Shared Function GetThumbPath(artist As String) As FilePath2
            EnsureLoaded()
            SyncLock s_thumbsSync
                Dim info As FileSnapshot = Nothing
                If Not s_thumbs.TryGetValue(TempFiles.SanitizeFileName(artist), info) Then Return FilePath2.Empty
                Return info.Location
            End SyncLock
        End Function

        ''' <summary>
        ''' True when a source picture exists for the artist. Whether a PNG exists is answered by
        ''' HasThumbFile.
        ''' </summary>
        Public Shared Function HasCachedEntry(artist As String) As Boolean
            EnsureLoaded()
            SyncLock s_thumbsSync
                Return s_thumbs.ContainsKey(TempFiles.SanitizeFileName(artist))
            End SyncLock
        End Function

        ''' <summary>
        ''' Answers from the in-memory set, not the disk. ResizeAndStore adds a path before it
        ''' writes, including calls that then delete or skip the file, so True means the path was
        ''' targeted. An empty name returns False.
        ''' </summary>
        Public Shared Function HasThumbFile(artist As String) As Boolean
            If artist.Length = 0 Then Return False
            SyncLock s_thumbFiles
                LoadThumbFiles()
                Return s_thumbFiles.Contains(GetThumbFile(artist))
            End SyncLock
        End Function

        ''' <summary>
        ''' Callers must hold the lock on s_thumbFiles. The flag is set before the scan, so each
        ''' later call returns at once until ClearThumbs resets it.
        ''' </summary>
        Private Shared Sub LoadThumbFiles()
            If s_thumbFilesLoaded Then Return
            s_thumbFilesLoaded = True
            For Each file As FilePath2 In FileServices.FileServices.FileSearch.GetFiles(CacheFolders.GetArtistThumbsFolder(), "*.png", FileServices.SearchOption.TopDirectoryOnly, False)
                s_thumbFiles.Add(file)
            Next
        End Sub

        ''' <summary>
        ''' Returns Nothing for an empty name or when loading fails.
        ''' </summary>
        Public Shared Function LoadThumbBitmap(artist As String) As Bitmap
            Dim file As FilePath2 = GetThumbFile(artist)
            Try
                If Not String.IsNullOrEmpty(artist) Then Return ImageLoader.LoadBitmap(file)
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' An empty name counts as success with bmp left Nothing. Only an exception gives False.
        ''' </summary>
        Public Shared Function TryLoadThumbBitmap(artist As String, ByRef bmp As Bitmap) As Boolean
            bmp = Nothing
            Dim file As FilePath2 = GetThumbFile(artist)
            Try
                If Not String.IsNullOrEmpty(artist) Then Return ImageLoader.TryLoadBitmap(file, bmp)
                Return True
            Catch
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Uses the local PNG when the set lists it. Otherwise it asks the online service without a
        ''' track and returns the bytes without saving them.
        ''' </summary>
        Public Shared Function GetThumbArtwork(artist As String) As ByteBuffer
            If HasThumbFile(artist) Then
                Return ImageLoader.LoadImageData(GetThumbFile(artist))
            Else
                Return ArtSearchService.ArtworkApi.GetArtistThumb(artist, Nothing).Value
            End If
        End Function

        ''' <summary>
        ''' Passes a Nothing track to the overload below and turns its bytes into a Bitmap. Any
        ''' failure gives Nothing.
        ''' </summary>
        Public Shared Function FetchThumbnail(artist As String) As Bitmap
            Try
                Return ImageLoader.ToBitmap(FetchThumbnail(artist, DirectCast(Nothing, MediaFile)))
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Order of sources: an existing source picture is shrunk into the PNG; otherwise the
        ''' online service is asked with the track; an empty answer is passed to ResizeAndStore with
        ''' size 0; a real one goes through SaveThumb. Every error gives Nothing.
        ''' </summary>
        Public Shared Function FetchThumbnail(artist As String, track As MediaFile) As ByteBuffer
            Try
                EnsureLoaded()
                Dim found As Boolean
                Dim info As FileSnapshot = Nothing
                SyncLock s_thumbsSync
                    found = s_thumbs.TryGetValue(TempFiles.SanitizeFileName(artist), info)
                End SyncLock
                ' The map is read under the lock, but loading and resizing happen after it is
                ' released, so other thumb callers are not blocked by this file I/O.
                If found Then Return ResizeAndStore(artist, ImageLoader.LoadImageData(info.Location), AppSettings2.ArtworkSmallSize)
                Dim result As KeyValuePair(Of ArtworkSourceKind, ByteBuffer) = ArtSearchService.ArtworkApi.GetArtistThumb(artist, track)
                If result.Value.IsEmpty() Then Return ResizeAndStore(artist, result.Value, 0)
                Return SaveThumb(artist, result.Value)
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' HashSet.Add returns False when the path is already present, so exactly one thread at a
        ''' time gets True for a given file.
        ''' </summary>
        Private Shared Function TryBeginWrite(file As FilePath2) As Boolean
            SyncLock s_pendingFiles
                Return s_pendingFiles.Add(file)
            End SyncLock
        End Function

        ''' <summary>
        ''' Always called from ResizeAndStore's Finally, so a failed write does not leave the path
        ''' blocked for later calls.
        ''' </summary>
        Private Shared Sub EndWrite(file As FilePath2)
            SyncLock s_pendingFiles
                s_pendingFiles.Remove(file)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Saves the full-size picture as the JPEG source (Size.Empty is passed as the size) and
        ''' records it in the map and the index. It then builds the small PNG and returns those PNG
        ''' bytes. The snapshot stores the length of the incoming buffer, not of the saved JPEG.
        ''' </summary>
        Public Shared Function SaveThumb(artist As String, artwork As ByteBuffer) As ByteBuffer
            EnsureLoaded()
            Dim key As String = TempFiles.SanitizeFileName(artist)
            Dim file As FilePath2 = TempFiles.ResolveFile(s_thumbSourceFolder, key & ".jpg")
            ImageLoader.Save(ImageLoader.Resize(artwork, ImageFormat.Jpeg, Size.Empty), file)
            SyncLock s_thumbsSync
                Dim info As New FileSnapshot(file, DateTime.UtcNow, DateTime.UtcNow, CLng(artwork.Length), FileAttributes.Normal)
                s_thumbs(key) = info
                ThumbIndex.RecordThumb(info, artwork)
            End SyncLock
            Return ResizeAndStore(artist, artwork, AppSettings2.ArtworkSmallSize)
        End Function

        ''' <summary>
        ''' maxSize bounds both width and height. The result is Nothing when another thread is
        ''' writing the same PNG or when the artwork has no data; in both cases the path has already
        ''' been added to s_thumbFiles.
        ''' </summary>
        Public Shared Function ResizeAndStore(artist As String, artwork As ByteBuffer, maxSize As Integer) As ByteBuffer
            Dim result As ByteBuffer = Nothing
            Dim file As FilePath2 = GetThumbFile(artist)
            SyncLock s_thumbFiles
                LoadThumbFiles()
                s_thumbFiles.Add(file)
            End SyncLock
            If TryBeginWrite(file) Then
                Try
                    If artwork.Data Is Nothing Then
                        Dim stamp As FileStamp = FileServices.FileServices.FileService.GetFileStamp(file)
                        ' Without artwork the PNG is removed unless it exists with zero length, so
                        ' an existing empty file survives this call.
                        If Not stamp.Exists OrElse stamp.Length > 0L Then DeviceRegistry.DeletePath(file)
                        Return Nothing
                    End If
                    ' The resized PNG bytes are saved and also returned to the caller.
                    artwork = ImageLoader.Resize(artwork, ImageFormat.Png, New Size(maxSize, maxSize))
                    ImageLoader.Save(artwork, file)
                    result = artwork
                Finally
                    EndWrite(file)
                End Try
            End If
            Return result
        End Function

        ''' <summary>
        ''' Removes the .jpg source, the map entry, the index record and the PNG. The map and index
        ''' are changed under the thumb lock, while the source file is deleted before taking it.
        ''' </summary>
        Public Shared Sub DeleteThumb(artist As String)
            EnsureLoaded()
            Dim pictureName As String = TempFiles.SanitizeFileName(artist)
            Dim file As FilePath2 = TempFiles.ResolveFile(s_thumbSourceFolder, pictureName & ".jpg")
            FileServices.FileServices.FileService.DeleteFile(file, True)
            SyncLock s_thumbsSync
                s_thumbs.Remove(pictureName)
                ThumbIndex.ForgetThumb(file)
                FileServices.FileServices.FileService.DeleteFile(GetThumbFile(artist), True)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Same SanitizeFileName rule as the map keys, so key k always maps to k.png in the thumbs
        ''' cache folder.
        ''' </summary>
        Public Shared Function GetThumbFile(artist As String) As FilePath2
            Return TempFiles.ResolveFile(CacheFolders.GetArtistThumbsFolder(), TempFiles.SanitizeFileName(artist) & ".png")
        End Function

        ''' <summary>
        ''' Scans every file in the source folder, with no pattern. Files that share a name but
        ''' differ in extension map to one key, and the one enumerated last wins.
        ''' </summary>
        Public Shared Sub EnsureLoaded()
            SyncLock s_thumbsSync
                If s_thumbs Is Nothing Then
                    s_thumbs = New Dictionary(Of String, FileSnapshot)(521, StringComparer.OrdinalIgnoreCase)
                    For Each file As FileSnapshot In FileServices.FileServices.FileSearch.GetFileSnapshots(s_thumbSourceFolder, Nothing, FileServices.SearchOption.TopDirectoryOnly, False)
                        s_thumbs(file.Location.GetNameWithoutExtension()) = file
                    Next
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' With forceUpdate, every source picture is shrunk again. Otherwise only PNGs that are
        ''' missing, empty, or older than their source are rebuilt. Example: source modified at
        ''' 10:05 and PNG at 10:00 gives a rebuild. Returns True if any rebuild was attempted, even
        ''' one that then failed.
        ''' </summary>
        Public Shared Function RefreshThumbs(forceUpdate As Boolean) As Boolean
            Dim hasNewArtistThumb As Boolean = False
            EnsureLoaded()
            Dim existingLive As Dictionary(Of String, FileSnapshot) = Nothing
            If Not forceUpdate Then
                SyncLock s_thumbFiles
                    existingLive = New Dictionary(Of String, FileSnapshot)(521, StringComparer.OrdinalIgnoreCase)
                    For Each file As FileSnapshot In FileServices.FileServices.FileSearch.GetFileSnapshots(CacheFolders.GetArtistThumbsFolder(), "*.png", FileServices.SearchOption.TopDirectoryOnly, False)
                        ' Keyed by the full path string, so the lookup below only matches when
                        ' GetThumbFile produces the same string, ignoring case, as the folder
                        ' scan.
                        existingLive.Add(CStr(file.Location), file)
                        ' Reuses this scan to fill s_thumbFiles when it is not yet loaded, which
                        ' saves a second directory listing in LoadThumbFiles.
                        If Not s_thumbFilesLoaded Then s_thumbFiles.Add(file.Location)
                    Next
                    s_thumbFilesLoaded = True
                End SyncLock
            End If
            ' s_thumbsSync is held through all rebuilds, so every other user of the thumb map
            ' waits until the whole pass ends.
            SyncLock s_thumbsSync
                For Each kvp As KeyValuePair(Of String, FileSnapshot) In s_thumbs
                    Dim source As FileSnapshot = kvp.Value
                    Try
                        If forceUpdate Then
                            hasNewArtistThumb = True
                            ResizeAndStore(kvp.Key, ImageLoader.LoadImageData(source.Location), AppSettings2.ArtworkSmallSize)
                        Else
                            Dim thumbFile As FilePath2 = GetThumbFile(kvp.Key)
                            Dim info As FileSnapshot = Nothing
                            If Not existingLive.TryGetValue(CStr(thumbFile), info) Then
                                hasNewArtistThumb = True
                                ResizeAndStore(kvp.Key, ImageLoader.LoadImageData(source.Location), AppSettings2.ArtworkSmallSize)
                            ElseIf info.Size = 0L OrElse DateTime.Compare(source.ModifiedTime, info.ModifiedTime) > 0 Then
                                hasNewArtistThumb = True
                                ResizeAndStore(kvp.Key, ImageLoader.LoadImageData(source.Location), AppSettings2.ArtworkSmallSize)
                            End If
                        End If
                    Catch
                    End Try
                Next
            End SyncLock
            Return hasNewArtistThumb
        End Function

        ''' <summary>
        ''' Persistent index, in ArtistThumbInfo.dat, of source picture paths with their image data
        ''' and timestamp. It is created only by UpdateIndex. Until then Flush, TryGetIndexRecord,
        ''' RecordThumb and ForgetThumb do nothing.
        ''' </summary>
        Public NotInheritable Class ThumbIndex
            Private Shared s_index As ArtworkCache2 = Nothing
            ''' <summary>
            ''' Resolved once when the type is first used.
            ''' </summary>
            Private Shared s_indexFile As FilePath2 = TempFiles.ResolveFile(AppEnvironment.LocalDataFolder, "ArtistThumbInfo.dat")

            Public Shared Sub Flush()
                If s_index IsNot Nothing Then s_index.Save()
            End Sub

            ''' <summary>
            ''' For each given artist that has a source picture, adds an index record when none
            ''' exists or when the file is newer than the record, then saves the index. Progress
            ''' text is shown at most every 1,500,000 ticks, that is 150 ms.
            ''' </summary>
            Public Shared Sub UpdateIndex(artists As String())
                If s_index Is Nothing Then s_index = New ArtworkCache2(s_indexFile)
                Dim file As FilePath2
                Dim index As Integer
                Dim info As FileSnapshot = Nothing
                Dim lastReport As Long = DateTime.UtcNow.Ticks
                ArtistThumbs.EnsureLoaded()
                Dim record As WindowSizeRecord = Nothing
                For index = 0 To artists.Length - 1
                    If DateTime.UtcNow.Ticks - lastReport > 1500000L Then
                        StatusReporter.ShowStatus(String.Format(Localiser.GetText("ArtA.msg.Proc0of1", "Processing {0} of {1}..."), index, artists.Length))
                        lastReport = DateTime.UtcNow.Ticks
                    End If
                    ' Reads the thumb map directly. EnsureLoaded just above has built it.
                    If ArtistThumbs.s_thumbs.TryGetValue(TempFiles.SanitizeFileName(artists(index)), info) Then
                        file = info.Location
                        If Not s_index.TryGetEntry(file, record) Then
                            Try
                                s_index.UpdateEntry(file, ImageLoader.LoadImageData(file), info.ModifiedTime)
                            Catch ex As IOException
                                ' An unreadable file is stored with no data and DateTime.MinValue,
                                ' so any real modified time is newer and the next UpdateIndex
                                ' tries that file again.
                                s_index.UpdateEntry(file, Nothing, DateTime.MinValue)
                            End Try
                        ElseIf DateTime.Compare(info.ModifiedTime, record.Timestamp) > 0 Then
                            s_index.UpdateEntry(file, ImageLoader.LoadImageData(file), info.ModifiedTime)
                        End If
                    End If
                Next
                s_index.Save()
            End Sub

            ''' <summary>
            ''' False when the index has not been created yet or when the artist has no source
            ''' picture.
            ''' </summary>
            Public Shared Function TryGetIndexRecord(artist As String, ByRef record As WindowSizeRecord) As Boolean
                Dim info As FileSnapshot = Nothing
                If s_index IsNot Nothing AndAlso ArtistThumbs.s_thumbs.TryGetValue(TempFiles.SanitizeFileName(artist), info) Then
                    Return s_index.TryGetEntry(info.Location, record)
                Else
                    Return False
                End If
            End Function

            ''' <summary>
            ''' Keeps an already loaded index in step with SaveThumb.
            ''' </summary>
            Public Shared Sub RecordThumb(info As FileSnapshot, artwork As ByteBuffer)
                If s_index IsNot Nothing Then s_index.UpdateEntry(info.Location, artwork, info.ModifiedTime)
            End Sub

            ''' <summary>
            ''' Keeps an already loaded index in step with DeleteThumb.
            ''' </summary>
            Public Shared Sub ForgetThumb(file As FilePath2)
                If s_index IsNot Nothing Then s_index.Remove(file)
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Biography text per artist, cached in .bio.dat files in the artist data folder and written
    ''' with StreamWriter, which defaults to UTF-8, so the UTF-8 decoding on reading matches.
    ''' </summary>
    Public NotInheritable Class ArtistBios

        ''' <summary>
        ''' A file is read and returned as it is. A Nothing result from ReadAllBytes leads to a
        ''' download, and whatever comes back is written, even when it is empty.
        ''' </summary>
        Public Shared Function GetBiography(artist As String) As String
            Dim fileBio As String
            Dim file As FilePath2 = TempFiles.ResolveFile(CacheFolders.GetArtistDataFolder(), TempFiles.SanitizeFileName(artist) & ".bio.dat")
            Dim data As Byte() = FileServices.FileServices.FileService.ReadAllBytes(file)
            If data IsNot Nothing Then
                fileBio = Encoding.UTF8.GetString(data) ' Return cached bio
            Else
                ' Download bio and save it to cache
                fileBio = ArtSearchService.ArtworkApi.GetArtistBio(artist)
                Using fs As FileStream = FileServices.FileServices.FileService.OpenStream(file, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                    Using sw As New StreamWriter(fs)
                        sw.Write(fileBio)
                    End Using
                End Using
            End If
            Return fileBio
        End Function

        ''' <summary>
        ''' Replaces the cached biography with the given text.
        ''' </summary>
        Public Shared Sub SaveBiography(artist As String, bio As String)
            Dim file As FilePath2 = TempFiles.ResolveFile(CacheFolders.GetArtistDataFolder(), TempFiles.SanitizeFileName(artist) & ".bio.dat")
            Using fs As FileStream = FileServices.FileServices.FileService.OpenStream(file, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                Using sw As New StreamWriter(fs)
                    sw.Write(bio)
                End Using
            End Using
        End Sub

        ''' <summary>A self-managed background fetch and cache of artist bios.</summary>
        Public NotInheritable Class BioFetcher

            ''' <summary>
            ''' BioFetcher fields: s_artist is the primary artist key of the current fetch;
            ''' s_cacheItem is that artist's SyncState, shared by every thread that fetches for it;
            ''' s_autofetchThread is the last worker started.
            ''' </summary>
            Private Shared s_artist As String
            Private Shared s_cacheItem As SyncState
            Private Shared s_autofetchThread As Thread
            ''' <summary>
            ''' Generation counter. Each new artist or cancel raises it, and a worker calls back
            ''' only if its SyncState still carries the current value.
            ''' </summary>
            Private Shared s_stopFlag As Integer = 0
            Private Shared ReadOnly s_autofetchSync As New Object

            ''' <summary>Aborts the ongoing autofetch thread.</summary>
            Public Shared Sub StopFetch()
                ' Aborts only. The cache item and artist are kept, so a later request for the same
                ' artist can still use a completed result.
                If s_autofetchThread IsNot Nothing AndAlso s_autofetchThread.IsAlive Then
                    s_autofetchThread.Abort()
                End If
            End Sub

            ''' <summary>Cancels the pending fetch and forgets the current artist, so the next request starts a new fetch.</summary>
            Public Shared Sub CancelFetch()
                ' Does nothing when no artist is being tracked. Otherwise it ends the worker and
                ' forgets the artist, so the next FetchBiography starts over.
                If s_cacheItem Is Nothing Then Return
                s_stopFlag += 1  ' Increase the counter so that the pending thread, if any, will bail without updating values
                If s_autofetchThread IsNot Nothing AndAlso s_autofetchThread.IsAlive Then
                    s_autofetchThread.Abort()
                    s_autofetchThread = Nothing
                End If
                s_artist = Nothing
                s_cacheItem = Nothing
            End Sub

            ''' <summary>
            ''' Fetches the bio of the playing track's artist on a separate thread.
            ''' When the fetch finishes, callbackReady is invoked on that thread.
            ''' </summary>
            Public Shared Sub FetchBiography(callback As MethodInvoker, callbackReady As TrackTextHandler)
                ' Runs under s_autofetchSync, so two callers cannot both see a new artist and
                ' create two cache items. threadData slots: 0 track, 1 callback, 2 callbackReady,
                ' 3 previous thread to abort, 4 cache item.
                SyncLock s_autofetchSync
                    Dim track As MediaFile = PlaybackService.GetCurrentTrack()
                    ' create an array containing threadData
                    Dim threadData As Object() = New Object() {track, callback, callbackReady, Nothing, s_cacheItem}
                    ' Without a track or artist tag, the fetch is cancelled and callbackReady runs
                    ' at once on the caller's thread with a Nothing bio.
                    If track Is Nothing OrElse Not track.HasTagValue(TagCode.Artist) Then
                        CancelFetch()
                        callbackReady.Invoke(track, Nothing)
                        Return
                    End If
                    ' Create a new cache item if there is a new artist
                    If String.Compare(track.GetPrimaryArtistKey(), s_artist, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        s_stopFlag += 1  ' Increase the counter so that the pending thread, if any, will bail without updating values
                        s_cacheItem = New SyncState() With {._retryCount = s_stopFlag, ._currentTrack = track}
                        s_artist = track.GetPrimaryArtistKey()
                        threadData(3) = s_autofetchThread
                        threadData(4) = s_cacheItem
                    ElseIf s_cacheItem._isCancelled Then
                        ' The fetch for this artist has already completed
                        callbackReady.Invoke(track, DirectCast(s_cacheItem._activeHandle, String))
                        Return
                    End If

                    ' Create a new thread with threadData as the parameter
                    s_autofetchThread = New Thread(New ParameterizedThreadStart(AddressOf FetchBiography)) With {.IsBackground = True}
                    s_autofetchThread.Start(threadData)
                End SyncLock
            End Sub

            ''' <summary>
            ''' Worker side of FetchBiography. All errors, including the abort, are swallowed.
            ''' </summary>
            Private Shared Sub FetchBiography(state As Object)
                Try
                    Dim threadData As Object() = DirectCast(state, Object())

                    ' Define the incoming parameters
                    Dim track As MediaFile = DirectCast(threadData(0), MediaFile)
                    Dim callback As MethodInvoker = DirectCast(threadData(1), MethodInvoker)
                    Dim callbackReady As TrackTextHandler = DirectCast(threadData(2), TrackTextHandler)
                    Dim autofetchThread As Thread = DirectCast(threadData(3), Thread)
                    Dim cacheItem As SyncState = DirectCast(threadData(4), SyncState)

                    ' Check if the previous thread is alive, if so, abort it
                    If autofetchThread IsNot Nothing AndAlso autofetchThread.IsAlive Then autofetchThread.Abort()
                    ' The per-item lock makes workers for the same artist run one after another;
                    ' only the first does the read or download.
                    SyncLock cacheItem._syncLock
                        If Not cacheItem._isCancelled Then
                            Dim artist As String = track.GetPrimaryArtistKey()
                            Dim file As FilePath2 = TempFiles.ResolveFile(CacheFolders.GetArtistDataFolder(), TempFiles.SanitizeFileName(artist) & ".bio.dat")
                            Dim bdata As Byte() = FileServices.FileServices.FileService.ReadAllBytes(file)
                            Dim bio As String = Nothing
                            If bdata IsNot Nothing Then
                                ' If the cache is found, use it
                                bio = Encoding.UTF8.GetString(bdata)
                            Else
                                ' Download the bio and save it to cache
                                cacheItem._isDone = True
                                cacheItem._isBusy = True
                                Try
                                    If callback IsNot Nothing Then callback()
                                    bio = ArtSearchService.ArtworkApi.GetArtistBio(artist)

                                    ' Only non-empty text is cached, so an empty or failed
                                    ' download is tried again on the next fetch for that artist.
                                    If Not String.IsNullOrEmpty(bio) Then
                                        'save bio in cache
                                        Using fs As FileStream = FileServices.FileServices.FileService.OpenStream(file, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                                            Using sw As New StreamWriter(fs)
                                                sw.Write(bio)
                                            End Using
                                        End Using
                                    End If
                                Catch
                                End Try
                                cacheItem._isBusy = False
                            End If
                            ' Stores the result, Nothing after a failed download, and marks the
                            ' item complete for later callers.
                            cacheItem._activeHandle = bio
                            cacheItem._isCancelled = True
                        End If
                    End SyncLock

                    ' Example: the item is stamped 3, the user moves to another artist and the
                    ' counter becomes 4; this worker finishes, sees 3 ≠ 4 and drops its result
                    ' without a callback.
                    If cacheItem._retryCount = s_stopFlag Then
                        Try
                            callbackReady.Invoke(track, DirectCast(cacheItem._activeHandle, String))
                        Catch
                        End Try
                    End If
                Catch
                End Try
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Pairs a picture location, a URL or a local path, with the provider kind it came from.
    ''' </summary>
    Private Structure ArtworkSource
        Public Kind As ArtworkSourceKind
        Public Path As FilePath2

        Public Sub New(sourceKind As ArtworkSourceKind, sourcePath As FilePath2)
            Kind = sourceKind
            Path = sourcePath
        End Sub
    End Structure

    ''' <summary>Looks for local and online artist pictures.</summary>
    Public NotInheritable Class ArtworkLocator
        ''' <summary>
        ''' ArtworkLocator state: s_lastArtist and s_lastSources keep the result of the last
        ''' GetArtworkSources call; s_bannedArtistPictures is loaded on first use;
        ''' s_backdropTempFiles holds the downloaded .tmp backdrops found by one scan; s_saveSync
        ''' serializes writes of .dat backdrops.
        ''' </summary>
        Private Shared s_lastArtist As String
        Private Shared s_bannedArtistPictures As HashSet(Of FilePath2)
        Private Shared s_lastSources As List(Of ArtworkSource) = New List(Of ArtworkSource)
        Private Shared s_backdropTempFiles As HashSet(Of FilePath2) = Nothing
        Private Shared ReadOnly s_saveSync As New Object

        ''' <summary>
        ''' Search order: a local picture with exactly the artist's name; then a cached .dat
        ''' backdrop; then, only when online lookup is allowed and rotation is on, the first online
        ''' source, downloaded and saved as that .dat. Returns FilePath2.Empty when nothing is found
        ''' or on any error.
        ''' </summary>
        Public Shared Function FindArtwork(artist As String, localOnly As Boolean, onLoading As MethodInvoker) As FilePath2
            Try
                Dim file As FilePath2
                Dim sources As List(Of ArtworkSource)
                Dim localFiles As List(Of FilePath2) = FindPictureFiles(artist, True)
                If localFiles.Count > 0 Then Return localFiles(0)
                file = TempFiles.ResolveFile(CacheFolders.GetArtistBackdropsFolder(), TempFiles.SanitizeFileName(artist) & ".dat")
                If FileServices.FileServices.FileService.Exists(file) Then Return file
                If Not localOnly AndAlso TagSettings.ArtworkSettings.RotateArtistPictures Then
                    ' onLoading fires only when the artist differs from the last source lookup,
                    ' because for the same artist GetArtworkSources answers from memory without
                    ' waiting.
                    If onLoading IsNot Nothing AndAlso String.Compare(artist, s_lastArtist, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        onLoading.Invoke()
                    End If
                    sources = GetArtworkSources(artist)
                    If sources.Count > 0 Then
                        Dim data As ByteBuffer = Browser.DownloadData(sources(0).Path)
                        If data.HasData() Then
                            SyncLock s_saveSync
                                ImageLoader.Save(data, file)
                            End SyncLock
                            If onLoading IsNot Nothing Then
                                ' Set only when onLoading is given, which is the rotator's path,
                                ' so the rotator can show where the saved backdrop came from.
                                ArtworkRotator.CurrentSourceFile = sources(0).Path
                            End If
                            Return file
                        End If
                    End If
                End If
            Catch
            End Try
            Return FilePath2.Empty
        End Function

        ''' <summary>
        ''' Without cached files, items point at the online locations. With them, each item is
        ''' swapped for its downloaded .tmp file when one exists, and sources whose .tmp name is
        ''' banned are skipped.
        ''' </summary>
        Public Shared Function GetArtworkItems(artist As String, useCachedFiles As Boolean) As List(Of LocatedItem)
            Dim items As New List(Of LocatedItem)
            Dim tempFile As FilePath2
            For Each source As ArtworkSource In GetArtworkSources(artist)
                If Not useCachedFiles Then
                    items.Add(New LocatedItem(source.Kind, artist, source.Path))
                Else
                    ' The .tmp files are scanned once and the set is only filled here, so files
                    ' downloaded afterwards are not in it.
                    If s_backdropTempFiles Is Nothing Then
                        s_backdropTempFiles = New HashSet(Of FilePath2)(1103, PathComparer2.Instance)
                        For Each file As FilePath2 In FileServices.FileServices.FileSearch.GetFiles(CacheFolders.GetArtistBackdropsFolder(), "*.tmp", FileServices.SearchOption.TopDirectoryOnly, False)
                            s_backdropTempFiles.Add(file)
                        Next
                    End If
                    ' The temp name is the hex hash code of the host, an underscore, then the hex
                    ' hash code of the full path, both ignoring case.
                    tempFile = TempFiles.ResolveFile(CacheFolders.GetArtistBackdropsFolder(), Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(source.Path.GetHost())) & "_" & Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(CStr(source.Path))) & ".tmp")
                    If Not IsBanned(tempFile) Then
                        items.Add(New LocatedItem(source.Kind, artist, If(s_backdropTempFiles.Contains(tempFile), tempFile, source.Path)))
                    End If
                End If
            Next
            Return items
        End Function

        ''' <summary>
        ''' Only the first artist may trigger an online download (localOnly is index &gt; 0).
        ''' Example: for {"A", "B"}, A may fetch a backdrop and B only uses local files. An artist
        ''' for whom FindArtwork finds nothing contributes no items at all.
        ''' </summary>
        Public Shared Function CollectArtworkItems(artists As String(), onLoading As MethodInvoker) As List(Of LocatedItem)
            Dim items As New List(Of LocatedItem)
            Dim artist As String
            Dim file As FilePath2
            For index As Integer = 0 To artists.Length - 1
                artist = artists(index)
                file = FindArtwork(artist, index > 0, onLoading)
                If Not file.IsEmpty() Then
                    Try
                        ' A .dat backdrop is added directly. A local picture returned by
                        ' FindArtwork is not, because it reappears in the prefix search below,
                        ' whose pattern also matches the exact name.
                        If file.GetRaw().EndsWith(".dat", StringComparison.OrdinalIgnoreCase) Then
                            items.Add(New LocatedItem(ArtworkSourceKind.Local, artist, file))
                        End If
                        For Each picture As FilePath2 In FindPictureFiles(artist, False)
                            items.Add(New LocatedItem(ArtworkSourceKind.Local, artist, picture))
                        Next
                    Catch
                    End Try
                End If
            Next
            Return items
        End Function

        ''' <summary>
        ''' Queries FanArt, Plugin and BingArtwork on three lowest-priority threads and joins them
        ''' in that order. The result is kept even when it is partial, so later calls for the same
        ''' artist return that same list object.
        ''' </summary>
        Private Shared Function GetArtworkSources(artist As String) As List(Of ArtworkSource)
            Dim index As Integer, waitIndex As Integer
            Dim threads As Thread()
            Dim sources As List(Of ArtworkSource)
            Dim results As List(Of ArtworkSource)()
            If String.Compare(artist, s_lastArtist, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return s_lastSources
            Else
                sources = New List(Of ArtworkSource)
                threads = New Thread(2) {}
                Try
                    Dim elapsed As Long
                    Dim kinds As ArtworkSourceKind() = New ArtworkSourceKind() {ArtworkSourceKind.FanArt, ArtworkSourceKind.Plugin, ArtworkSourceKind.BingArtwork}
                    results = New List(Of ArtworkSource)(2) {}
                    For index = 0 To 2
                        results(index) = New List(Of ArtworkSource)
                        threads(index) = New Thread(New ParameterizedThreadStart(AddressOf CollectSources)) With {.IsBackground = True, .Priority = ThreadPriority.Lowest}
                        threads(index).Start(New Object() {kinds(index), artist, results(index)})
                    Next
                    Dim startTicks As Long = DateTime.UtcNow.Ticks
                    For waitIndex = 0 To 2
                        If threads(waitIndex).IsAlive Then
                            ' All waits share one budget counted from startTicks. Example: when
                            ' 5,000 ms have passed, Join waits up to 16,000 ms more; beyond 20,000
                            ' ms a thread still running is aborted without waiting.
                            elapsed = (DateTime.UtcNow.Ticks - startTicks) \ 10000L
                            If elapsed > 20000L OrElse Not threads(waitIndex).Join(21000 - CInt(elapsed)) Then
                                ' An aborted provider adds nothing, because Continue For skips the
                                ' AddRange.
                                threads(waitIndex).Abort()
                                Continue For
                            End If
                        End If
                        sources.AddRange(results(waitIndex))
                        ' After Plugin, more than three sources are enough: Bing is skipped.
                        ' Example: 2 FanArt plus 2 Plugin sources make 4, so the loop stops.
                        If waitIndex = 1 AndAlso sources.Count > 3 Then Exit For
                    Next
                Catch
                End Try
                s_lastArtist = artist
                s_lastSources = sources
                Return sources
            End If
        End Function

        ''' <summary>
        ''' threadData slots: 0 provider kind, 1 artist, 2 the list this thread alone fills. Banned
        ''' pictures are left out. An error keeps whatever was added before it.
        ''' </summary>
        Private Shared Sub CollectSources(state As Object)
            Try
                Dim threadData As Object() = DirectCast(state, Object())
                Dim kind As ArtworkSourceKind = DirectCast(threadData(0), ArtworkSourceKind)
                Dim artist As String = DirectCast(threadData(1), String)
                Dim sources As List(Of ArtworkSource) = DirectCast(threadData(2), List(Of ArtworkSource))
                Dim pictures As FilePath2() = ArtSearchService.ArtworkApi.GetArtistPictures(kind, artist)
                For Each picture As FilePath2 In pictures
                    If Not IsBanned(picture) Then sources.Add(New ArtworkSource(kind, picture))
                Next
            Catch
            End Try
        End Sub

        ''' <param name="includeExtension">True to match the exact artist name with any extension and return the first picture.</param>
        ''' <returns>List of local artist pictures in the artist pictures folder, or an empty list if none exist.</returns>
        Public Shared Function FindPictureFiles(artist As String, includeExtension As Boolean) As List(Of FilePath2)
            ' With includeExtension the pattern is "Name.*" and the first image file is returned
            ' alone; otherwise it is "Name*.*" and all image files that pass the letter check are
            ' returned.
            Dim stringSearchForFilesThatStartsWith As String = TempFiles.SanitizeFileName(artist) & If(includeExtension, ".*", "*.*")
            Dim localArtistPictureFiles As New List(Of FilePath2)
            Dim artistFinal As String
            For Each localArtistPicture As FilePath2 In
                FileServices.FileServices.FileSearch.GetFiles(TagSettings.ArtworkSettings.GetArtistPictures(), stringSearchForFilesThatStartsWith, FileServices.SearchOption.TopDirectoryOnly, True)
                If Not TagReader.IsImageFile(localArtistPicture) Then Continue For
                If includeExtension Then
                    localArtistPictureFiles.Add(localArtistPicture)
                    Return localArtistPictureFiles
                End If
                'make sure the file name does not contain letters following the artist name
                Dim startIndexArtist As Integer = artist.Length
                artistFinal = localArtistPicture.GetNameWithoutExtension()
                For pictureIndex As Integer = startIndexArtist To artistFinal.Length - 1
                    If Char.IsLetter(artistFinal.Chars(pictureIndex)) Then GoTo NextFile
                Next

                localArtistPictureFiles.Add(localArtistPicture)
NextFile:
            Next
            Return localArtistPictureFiles
        End Function

        ''' <returns>True if <paramref name="file"/> is banned.</returns>
        Private Shared Function IsBanned(file As FilePath2) As Boolean
            'cache bannedlist
            If s_bannedArtistPictures Is Nothing Then
                ' Banned Pictures.dat holds one path per line. It is read once; a missing or
                ' unreadable file leaves the set empty.
                s_bannedArtistPictures = New HashSet(Of FilePath2)(PathComparer2.Instance)
                Dim bannedFileList As FilePath2 = TempFiles.ResolveFile(AppEnvironment.LocalDataFolder, "Banned Pictures.dat")
                Try
                    Using fs As FileStream = FileServices.FileServices.FileService.OpenReadStream(bannedFileList, FileShare.Read, FileOptions.SequentialScan, True)
                        If fs IsNot Nothing Then
                            Using objReader As New StreamReader(fs)
                                While Not objReader.EndOfStream
                                    s_bannedArtistPictures.Add(CType(objReader.ReadLine(), FilePath2))
                                End While
                            End Using
                        End If
                    End Using
                Catch
                End Try
            End If
            Return s_bannedArtistPictures.Contains(file)
        End Function

        ''' <summary>Bans the file and appends it to the banned list on disk.</summary>
        Public Shared Sub BanPicture(file As FilePath2)
            ' IsBanned is called first so the set is loaded before the new path is added. The file
            ' is opened in Append mode, so earlier bans are kept.
            If Not file.IsEmpty() AndAlso Not IsBanned(file) Then
                s_bannedArtistPictures.Add(file)
                Using fs As FileStream = FileServices.FileServices.FileService.OpenStream(TempFiles.ResolveFile(AppEnvironment.LocalDataFolder, "Banned Pictures.dat"), FileMode.Append, FileAccess.Write, FileShare.None, 4096, False)
                    Using sw As New StreamWriter(fs)
                        sw.WriteLine(file.ToString())
                    End Using
                End Using
            End If
        End Sub

        Partial Public NotInheritable Class ArtworkRotator
            ''' <summary>
            ''' What the rotator shows now: CurrentLabel and CurrentFile describe the picture;
            ''' CurrentSourceFile is the online origin when CurrentFile is a downloaded copy, and
            ''' Empty for local pictures.
            ''' </summary>
            Public Shared CurrentLabel As String
            Public Shared CurrentFile As FilePath2
            Public Shared CurrentSourceFile As FilePath2
            ''' <summary>
            ''' Artist names of the current track joined with NUL characters, compared ignoring case
            ''' to detect an artist change.
            ''' </summary>
            Private Shared s_artistKey As String
            Private Shared s_album As String
            Private Shared s_isSoundtrack As Boolean
            ''' <summary>
            ''' Key whose last run ended without any picture. A later run for it starts with an
            ''' empty list, without another local search.
            ''' </summary>
            Private Shared s_failedKey As String
            ''' <summary>
            ''' s_lastKey, s_lastLabel, s_lastFile, s_allItems and s_pendingItems keep the last run,
            ''' so a thread restarted for the same key resumes its list and picture.
            ''' </summary>
            Private Shared s_lastKey As String
            Private Shared s_lastLabel As String
            Private Shared s_lastFile As FilePath2
            Private Shared s_allItems As List(Of LocatedItem)
            Private Shared s_pendingItems As List(Of LocatedItem)
            Private Shared s_state As RotatorState
            Private Shared s_rotationThread As Thread
            ''' <summary>
            ''' Set from outside to cut the current display wait short. The rotation loop resets it
            ''' when it acts on it.
            ''' </summary>
            Public Shared _skipRequested As Boolean = False
            ''' <summary>
            ''' Listeners by Id. This dictionary is also the lock for the listener set, the event
            ''' hookup and thread restarts.
            ''' </summary>
            Private Shared ReadOnly s_listeners As New Dictionary(Of Integer, RotatorListener)

            ''' <summary>
            ''' Unhooks the events and aborts the thread only if one exists, then always deletes
            ''' every downloaded .tmp backdrop.
            ''' </summary>
            Public Shared Sub Shutdown()
                If s_rotationThread IsNot Nothing Then
                    PlaybackService.RemoveTrackChangedHandler(New PlaybackService.TrackChangedHandler(AddressOf OnTrackChanged))
                    PlaybackService.RemoveTrackTagsChangedHandler(New PlaybackService.TrackTagsChangedHandler(AddressOf OnTrackChanged))
                    NowPlayingQueue.RemoveQueueChangedHandler(New NowPlayingQueue.VoidHandler(AddressOf OnQueueChanged))
                    s_listeners.Clear()
                    s_rotationThread.Abort()
                    s_rotationThread = Nothing
                End If
                For Each file As FilePath2 In FileServices.FileServices.FileSearch.GetFileList(CacheFolders.GetArtistBackdropsFolder(), "*.tmp", FileServices.SearchOption.TopDirectoryOnly)
                    FileServices.FileServices.FileService.DeleteFile(file, True)
                Next
            End Sub

            ''' <summary>
            ''' The first listener hooks the track, tag and queue events. When no thread is running,
            ''' one is started for the current track. Otherwise only the new listener gets the
            ''' current state replayed. The returned Id is what Unsubscribe and InvokeListener take.
            ''' </summary>
            Public Shared Function Subscribe(onChanged As ChangedHandler, onLoading As MethodInvoker, onNoArtwork As MethodInvoker, onReady As TrackResultHandler) As Integer
                Dim listener As RotatorListener
                Dim artists As String()
                SyncLock s_listeners
                    listener = New RotatorListener(onChanged, onLoading, onNoArtwork, onReady)
                    If s_listeners.Count = 0 Then
                        PlaybackService.AddTrackChangedHandler(New PlaybackService.TrackChangedHandler(AddressOf OnTrackChanged))
                        PlaybackService.AddTrackTagsChangedHandler(New PlaybackService.TrackTagsChangedHandler(AddressOf OnTrackChanged))
                        NowPlayingQueue.AddQueueChangedHandler(New NowPlayingQueue.VoidHandler(AddressOf OnQueueChanged))
                    End If
                    s_listeners(listener.Id) = listener
                    If s_rotationThread Is Nothing Then
                        ' With no track playing, an empty MediaFile gives empty keys, and the
                        ' thread started below returns at once.
                        Dim track As MediaFile = If(PlaybackService.GetCurrentTrack(), New MediaFile())
                        artists = track.GetArtistNameList()
                        s_artistKey = TextUtilities.JoinWithChar(artists, ControlChars.NullChar)
                        s_album = track.GetTagValue(TagCode.Album)
                        s_state = RotatorState.None
                        NotifyChanged(True)
                        s_rotationThread = New Thread(New ParameterizedThreadStart(AddressOf RunRotation)) With {.IsBackground = True}
                        s_rotationThread.Start(artists)
                    Else
                        Try
                            Select Case s_state
                                Case RotatorState.Loading
                                    listener.OnLoading.Invoke()
                                Case RotatorState.NoArtwork
                                    listener.OnNoArtwork.Invoke()
                                Case RotatorState.Ready
                                    Try
                                        ' The Ready replay reopens CurrentFile. If it cannot be
                                        ' opened, the listener is told there is no artwork.
                                        Using image As FileServices.ImageCodec = FileServices.ImageCodec.FromFile(CurrentFile)
                                            listener.OnReady.Invoke(image)
                                        End Using
                                    Catch
                                        listener.OnNoArtwork.Invoke()
                                    End Try
                            End Select
                        Catch
                        End Try
                    End If
                    Return listener.Id
                End SyncLock
            End Function

            Public Shared Sub Unsubscribe(id As Integer)
                ' An Id of -1 is ignored. During shutdown nothing is done here, as Shutdown clears
                ' all listeners itself.
                If id <> -1 AndAlso Program.ShutdownState <> ConnectionState.ShuttingDown Then
                    ' Removal runs on a task, so the caller never waits for the s_listeners lock.
                    ' The last listener out removes the handlers and aborts the thread.
                    Task.Factory.StartNew(Sub()
                                              SyncLock s_listeners
                                                  s_listeners.Remove(id)
                                                  If s_listeners.Count = 0 AndAlso s_rotationThread IsNot Nothing Then
                                                      PlaybackService.RemoveTrackChangedHandler(New PlaybackService.TrackChangedHandler(AddressOf OnTrackChanged))
                                                      PlaybackService.RemoveTrackTagsChangedHandler(New PlaybackService.TrackTagsChangedHandler(AddressOf OnTrackChanged))
                                                      NowPlayingQueue.RemoveQueueChangedHandler(New NowPlayingQueue.VoidHandler(AddressOf OnQueueChanged))
                                                      Dim rotationThread As Thread = s_rotationThread
                                                      s_rotationThread = Nothing
                                                      rotationThread.Abort()
                                                  End If
                                              End SyncLock
                                          End Sub)
                End If
            End Sub

            ''' <summary>
            ''' Equal when the joined artist list matches, ignoring case, and, if the current run is
            ''' a soundtrack, the album matches too. Example: two tracks by the same artist on
            ''' different albums are the same artist unless the current run is a soundtrack.
            ''' </summary>
            Public Shared Function IsSameArtist(track As MediaFile) As Boolean
                Return String.Compare(TextUtilities.JoinWithChar(track.GetArtistNameList(), ControlChars.NullChar), s_artistKey, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                    (Not s_isSoundtrack OrElse String.Compare(track.GetTagValue(TagCode.Album), s_album, StringComparison.OrdinalIgnoreCase) = 0)
            End Function

            ''' <summary>
            ''' Treats a queue change like a change to the current track, so a different artist
            ''' restarts the rotation.
            ''' </summary>
            Private Shared Sub OnQueueChanged()
                If PlaybackService.GetCurrentTrack() IsNot Nothing Then
                    OnTrackChanged(PlaybackService.GetCurrentTrack())
                End If
            End Sub

            ''' <summary>
            ''' For the same artist, listeners only get OnChanged(False) and the running thread
            ''' continues. Otherwise the keys are replaced and the thread is aborted; it is
            ''' restarted only while listeners remain. The soundtrack flag is cleared here and set
            ''' again by RunRotation.
            ''' </summary>
            Private Shared Sub OnTrackChanged(track As MediaFile)
                SyncLock s_listeners
                    If IsSameArtist(track) Then
                        NotifyChanged(False)
                        Return
                    End If
                    Dim artists As String() = track.GetArtistNameList()
                    s_isSoundtrack = False
                    s_artistKey = TextUtilities.JoinWithChar(artists, ControlChars.NullChar)
                    s_album = track.GetTagValue(TagCode.Album)
                    If s_rotationThread IsNot Nothing AndAlso s_rotationThread.IsAlive Then
                        s_rotationThread.Abort()
                    End If
                    s_rotationThread = Nothing
                    If s_listeners.Count > 0 Then
                        s_state = RotatorState.None
                        NotifyChanged(True)
                        s_rotationThread = New Thread(New ParameterizedThreadStart(AddressOf RunRotation)) With {.IsBackground = True}
                        s_rotationThread.Start(artists)
                    End If
                End SyncLock
            End Sub

            ''' <summary>
            ''' Blocks, polling every 500 ms, until playback is playing and artist picture rotation
            ''' is enabled in settings.
            ''' </summary>
            Public Shared Sub WaitForPlaybackIdle()
                Do
                    If PlaybackService.CurrentPlayState = PlayState.Playing AndAlso Settings.ArtistPicRotationEnabled Then
                        Exit Do
                    End If
                    Thread.Sleep(500)
                Loop
            End Sub

            ''' <summary>
            ''' The rotation thread runs for one artist key. It picks a first picture from local or
            ''' mapped items, reports it, adds online sources when rotation is on, then loops: wait
            ''' the display time, pick the next item, download it if needed and report it. It ends
            ''' when no items remain or on abort; all errors are swallowed.
            ''' </summary>
            Public Shared Sub RunRotation(state As Object)
                Dim allItems As List(Of LocatedItem) = Nothing
                Dim image As FileServices.ImageCodec = Nothing
                Dim key As String = Nothing
                Dim hasMatchingFiles As Boolean = False
                Try
                    ' Waits for Program.ShutdownEvent to be signalled before any state is touched.
                    Program.ShutdownEvent.WaitOne()
                    CurrentFile = FilePath2.Empty
                    CurrentSourceFile = FilePath2.Empty
                    CurrentLabel = Nothing
                    _skipRequested = False
                    Dim pendingItems As List(Of LocatedItem)
                    Dim file As FilePath2
                    Dim candidateCount As Integer
                    Dim isSoundtrack As Boolean
                    Dim source As FilePath2, localFile As FilePath2
                    Dim track As MediaFile = PlaybackService.GetCurrentTrack()
                    If track Is Nothing Then Return
                    Dim removeIndex As Integer
                    Dim label As String, mappingKey As String
                    Dim nextImage As FileServices.ImageCodec
                    Dim tempFile As FilePath2
                    Dim showing As Boolean
                    Dim pick As Integer
                    Dim extraItems As List(Of LocatedItem)
                    Dim choice As Integer, waitStep As Integer
                    Dim artists As String() = DirectCast(state, String())
                    label = Nothing
                    file = FilePath2.Empty
                    pendingItems = New List(Of LocatedItem)
                    Dim picker As New Random()
                    track.PreloadTag(TagCode.Genre)
                    mappingKey = Nothing
                    ' Soundtrack tracks are keyed by SoundtrackMappings.GetMappingKey instead of
                    ' by artist names. s_isSoundtrack also makes IsSameArtist compare albums.
                    isSoundtrack = SoundtrackMappings.IsSoundtrack(track)
                    s_isSoundtrack = isSoundtrack
                    If s_isSoundtrack Then
                        mappingKey = SoundtrackMappings.GetMappingKey(track)
                        key = mappingKey
                        ' The mapping lookup only runs for a key different from the last run. A
                        ' repeat key resumes below.
                        If String.Compare(key, s_lastKey, StringComparison.OrdinalIgnoreCase) <> 0 Then
                            allItems = SoundtrackMappings.FindMatchingFiles(track)
                            hasMatchingFiles = allItems.Count > 0
                            ' Without matching files, GetFilesForKey is tried and the loading
                            ' state is announced first, because that lookup may take time.
                            If Not hasMatchingFiles Then
                                NotifyLoading()
                                Try
                                    allItems = SoundtrackMappings.GetFilesForKey(mappingKey)
                                Catch
                                End Try
                            End If
                            ' A soundtrack that yields no items falls back to the artist key
                            ' below, while s_isSoundtrack stays True.
                            If allItems Is Nothing OrElse allItems.Count = 0 Then
                                isSoundtrack = False
                            End If
                        End If
                    End If
                    If Not isSoundtrack Then
                        key = s_artistKey
                    End If
                    ' A key that failed before starts with no items and the loading state, so only
                    ' the online sources added below, when rotation is on, can still give it a
                    ' picture.
                    If String.Compare(key, s_failedKey, StringComparison.OrdinalIgnoreCase) = 0 Then
                        allItems = New List(Of LocatedItem)
                        image = Nothing
                        NotifyLoading()
                    ElseIf String.Compare(key, s_lastKey, StringComparison.OrdinalIgnoreCase) = 0 Then
                        allItems = s_allItems
                        file = s_lastFile
                        label = s_lastLabel
                        pendingItems = s_pendingItems
                        If file.GetPathKind() = FileKind2.Url Then
                            NotifyLoading()
                        End If
                        image = Nothing
                        Try
                            If Not file.IsEmpty() Then
                                image = FileServices.ImageCodec.FromFile(file)
                            End If
                        Catch
                        End Try
                    Else
                        ' New key: the items are collected, one is picked at random, taken off the
                        ' pending list and opened as the first picture.
                        If Not isSoundtrack Then
                            allItems = ArtworkLocator.CollectArtworkItems(artists, New MethodInvoker(AddressOf NotifyLoading))
                        End If
                        pendingItems.AddRange(allItems)
                        If allItems.Count > 0 Then
                            Try
                                pick = picker.Next(pendingItems.Count)
                                label = pendingItems(pick).Label
                                file = pendingItems(pick).Path
                                pendingItems.RemoveAt(pick)
                                image = FileServices.ImageCodec.FromFile(file)
                            Catch
                            End Try
                        End If
                        ' Marks the key as failed when the first picture could not be opened, and
                        ' clears the mark otherwise.
                        s_failedKey = If(image IsNot Nothing, Nothing, key)
                    End If
                    Dim rotate As Boolean = TagSettings.ArtworkSettings.RotateArtistPictures
                    ' Without a picture and with rotation off, listeners get NoArtwork. With
                    ' rotation on they keep the loading state while online items are added below.
                    If image IsNot Nothing OrElse Not rotate Then
                        If image Is Nothing Then
                            NotifyNoArtwork()
                        Else
                            CurrentFile = file
                            If file.GetPathKind() = FileKind2.Url Then
                                CurrentSourceFile = file
                            End If
                            CurrentLabel = label
                            Using image
                                NotifyReady(image)
                            End Using
                        End If
                    End If
                    Dim lastShown As Long = DateTime.UtcNow.Ticks
                    showing = image IsNot Nothing
                    ' Online items are added only for a new key. A resumed run keeps its saved
                    ' lists, which already contain them.
                    If rotate AndAlso String.Compare(key, s_lastKey, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        If isSoundtrack Then
                            If hasMatchingFiles Then
                                Try
                                    Dim keyItems As List(Of LocatedItem) = SoundtrackMappings.GetFilesForKey(mappingKey)
                                    allItems.AddRange(keyItems)
                                    pendingItems.AddRange(keyItems)
                                Catch
                                End Try
                            End If
                        Else
                            ' Items point at online locations (useCachedFiles is False); the loop
                            ' below downloads each one when it is chosen.
                            extraItems = New List(Of LocatedItem)
                            For Each artist As String In artists
                                extraItems.AddRange(ArtworkLocator.GetArtworkItems(artist, False))
                            Next
                            pendingItems.AddRange(extraItems)
                            allItems.AddRange(extraItems)
                        End If
                    End If
                    ' The run's state is saved. The lists are stored as objects, not copies, so
                    ' the removals and refills done in the loop below also change the saved state.
                    s_failedKey = Nothing
                    s_lastKey = key
                    s_lastLabel = label
                    s_allItems = allItems
                    s_pendingItems = pendingItems
                    s_lastFile = file
                    ' When no items remain at all, the key is marked failed and listeners are told
                    ' there is no artwork.
                    If allItems.Count = 0 Then
                        s_failedKey = key
                        CurrentFile = FilePath2.Empty
                        CurrentLabel = Nothing
                        NotifyNoArtwork()
                        Return
                    End If
                    Do While pendingItems.Count > 0
                        Try
                            If showing Then
                                ' Waits out what is left of 35 s for soundtracks or 60 s
                                ' otherwise, in 250 ms steps. Example: a picture shown 10 s ago
                                ' gives (60,000 − 10,000) \ 250 = 200, so up to 201 sleeps. An
                                ' overdue picture gives a negative count and no sleep.
                                Dim waitSteps As Integer = (If(isSoundtrack, 35000, 60000) - CInt((DateTime.UtcNow.Ticks - lastShown) \ 10000L)) \ 250
                                WaitForPlaybackIdle()
                                For waitStep = waitSteps To 0 Step -1
                                    Thread.Sleep(250)
                                    If _skipRequested Then
                                        _skipRequested = False
                                        Exit For
                                    End If
                                    WaitForPlaybackIdle()
                                Next
                            End If
                            ' Picks among the leading run of FanArt items when there is one;
                            ' otherwise among the first fifth of the list, rounded up. Example: 12
                            ' pending items with no FanArt at the front give (12 + 4) \ 5 = 3, so
                            ' one of the first three.
                            candidateCount = 0
                            Do While candidateCount < pendingItems.Count AndAlso pendingItems(candidateCount).Owner = ArtworkSourceKind.FanArt
                                candidateCount += 1
                            Loop
                            If candidateCount = 0 Then
                                candidateCount = (pendingItems.Count + 4) \ 5
                            End If
                            choice = picker.Next(candidateCount)
                            source = pendingItems(choice).Path
                            Dim choiceLabel As String = pendingItems(choice).Label
                            ' Banned sources give no picture. Local paths are used directly.
                            ' Online ones are downloaded once into their backdrop temp file, with
                            ' 10,000,000 passed as the copy limit, unless the temp file is banned.
                            If ArtworkLocator.IsBanned(source) Then
                                localFile = FilePath2.Empty
                            ElseIf source.IsRooted() Then
                                localFile = source
                            Else
                                localFile = FilePath2.Empty
                                Try
                                    tempFile = CacheFolders.GetBackdropTempFile(source)
                                    If Not ArtworkLocator.IsBanned(tempFile) Then
                                        If Not FileServices.FileServices.FileService.Exists(tempFile) Then
                                            DownloadManager.CopyStreamToFile(source, tempFile, 10000000)
                                        End If
                                        localFile = tempFile
                                    End If
                                Catch
                                End Try
                            End If
                            nextImage = Nothing
                            If Not localFile.IsEmpty() Then
                                nextImage = FileServices.ImageCodec.FromFile(localFile)
                            End If
                            ' A source that gave no picture is removed from allItems, so later
                            ' refills leave it out.
                            If nextImage Is Nothing Then
                                showing = False
                                For removeIndex = allItems.Count - 1 To 0 Step -1
                                    If allItems(removeIndex).Path = source Then
                                        allItems.RemoveAt(removeIndex)
                                    End If
                                Next
                            Else
                                Using nextImage
                                    CurrentLabel = choiceLabel
                                    CurrentFile = localFile
                                    ' An online origin is kept for the downloaded copy, and
                                    ' cleared for a local file.
                                    CurrentSourceFile = If(source.IsRooted(), FilePath2.Empty, source)
                                    s_lastFile = localFile
                                    NotifyReady(nextImage)
                                End Using
                                lastShown = DateTime.UtcNow.Ticks
                                showing = True
                            End If
                            ' The chosen item leaves the pending list. When it was the last, the
                            ' list is refilled from allItems so the cycle starts again; if
                            ' allItems is empty by then, the loop ends.
                            If pendingItems.Count > 1 Then
                                pendingItems.RemoveAt(choice)
                            Else
                                pendingItems.Clear()
                                pendingItems.AddRange(allItems)
                            End If
                        Catch
                        End Try
                    Loop
                Catch
                End Try
            End Sub

            ''' <summary>
            ''' Listeners are copied under the lock and invoked from the copy, so a handler that
            ''' changes subscriptions cannot disturb the loop. Unlike the other Notify methods this
            ''' one does not change s_state. Each listener's exception is isolated.
            ''' </summary>
            Private Shared Sub NotifyChanged(isNewTrack As Boolean)
                Dim listeners As New List(Of RotatorListener)
                SyncLock s_listeners
                    listeners.AddRange(s_listeners.Values)
                End SyncLock
                For Each listener As RotatorListener In listeners
                    If listener.OnChanged IsNot Nothing Then
                        Try
                            listener.OnChanged.Invoke(isNewTrack)
                        Catch
                        End Try
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Records Loading so that Subscribe can replay it to later listeners, then tells every
            ''' current listener.
            ''' </summary>
            Private Shared Sub NotifyLoading()
                Dim listeners As New List(Of RotatorListener)
                SyncLock s_listeners
                    s_state = RotatorState.Loading
                    listeners.AddRange(s_listeners.Values)
                End SyncLock
                For Each listener As RotatorListener In listeners
                    Try
                        If listener.OnLoading IsNot Nothing Then
                            listener.OnLoading.Invoke()
                        End If
                    Catch
                    End Try
                Next
            End Sub

            ''' <summary>
            ''' Records NoArtwork for Subscribe's replay, then tells each listener, isolating
            ''' exceptions per listener.
            ''' </summary>
            Private Shared Sub NotifyNoArtwork()
                Dim listeners As New List(Of RotatorListener)
                SyncLock s_listeners
                    s_state = RotatorState.NoArtwork
                    listeners.AddRange(s_listeners.Values)
                End SyncLock
                For Each listener As RotatorListener In listeners
                    Try
                        listener.OnNoArtwork.Invoke()
                    Catch
                    End Try
                Next
            End Sub

            ''' <summary>
            ''' Every listener gets the same image, which the caller disposes right after this
            ''' returns, so listeners must not keep it.
            ''' </summary>
            Private Shared Sub NotifyReady(image As FileServices.ImageCodec)
                Dim listeners As New List(Of RotatorListener)
                SyncLock s_listeners
                    s_state = RotatorState.Ready
                    listeners.AddRange(s_listeners.Values)
                End SyncLock
                For Each listener As RotatorListener In listeners
                    Try
                        listener.OnReady.Invoke(image)
                    Catch
                    End Try
                Next
            End Sub

            ''' <summary>
            ''' Clearing all three keys makes the next OnTrackChanged treat the track as new and
            ''' skip the saved and failed state, forcing a fresh search.
            ''' </summary>
            Public Shared Sub Reset()
                s_artistKey = Nothing
                s_lastKey = Nothing
                s_failedKey = Nothing
                Dim track As MediaFile = PlaybackService.GetCurrentTrack()
                If track IsNot Nothing Then
                    OnTrackChanged(track)
                End If
            End Sub

            ''' <summary>
            ''' Replays the current picture, or NoArtwork, to one listener. An unknown Id throws
            ''' inside the Try and is ignored.
            ''' </summary>
            Public Shared Sub InvokeListener(id As Integer)
                If id <> -1 Then
                    Try
                        Dim image As FileServices.ImageCodec
                        Dim listener As RotatorListener
                        SyncLock s_listeners
                            listener = s_listeners(id)
                        End SyncLock
                        ' Copied once so the rotation thread cannot change the path between the
                        ' empty check and the open.
                        Dim file As FilePath2 = CurrentFile
                        If file.IsEmpty() Then
                            listener.OnNoArtwork.Invoke()
                        Else
                            Try
                                image = FileServices.ImageCodec.FromFile(file)
                            Catch
                                image = Nothing
                            End Try
                            If image Is Nothing Then
                                listener.OnNoArtwork.Invoke()
                            Else
                                Using image
                                    listener.OnReady.Invoke(image)
                                End Using
                            End If
                        End If
                    Catch
                    End Try
                End If
            End Sub

            ''' <summary>
            ''' Handlers of one subscriber. Ids count up from 0 through a shared counter; Subscribe
            ''' creates listeners only under the s_listeners lock.
            ''' </summary>
            Friend NotInheritable Class RotatorListener
                Public ReadOnly Id As Integer
                Public ReadOnly OnChanged As ChangedHandler
                Public ReadOnly OnLoading As MethodInvoker
                Public ReadOnly OnNoArtwork As MethodInvoker
                Public ReadOnly OnReady As TrackResultHandler
                Private Shared s_nextId As Integer = 0

                Public Sub New(changedHandler As ChangedHandler, loadingHandler As MethodInvoker, noArtworkHandler As MethodInvoker, readyHandler As TrackResultHandler)
                    Id = s_nextId
                    s_nextId += 1
                    OnChanged = changedHandler
                    OnLoading = loadingHandler
                    OnNoArtwork = noArtworkHandler
                    OnReady = readyHandler
                End Sub
            End Class

            ''' <summary>
            ''' Orders snapshots by modified time, oldest first, and returns only -1, 0 or 1.
            ''' Example: a file modified 5 ticks after another compares as 1.
            ''' </summary>
            Friend NotInheritable Class ModifiedTimeComparer
                Inherits Comparer(Of FileSnapshot)

                Public Overrides Function Compare(x As FileSnapshot, y As FileSnapshot) As Integer
                    Dim difference As Long = x.ModifiedTime.Ticks - y.ModifiedTime.Ticks
                    If difference >= 0L Then
                        Return If(difference <> 0L, 1, 0)
                    End If
                    Return -1
                End Function
            End Class
        End Class

    End Class

End Class
