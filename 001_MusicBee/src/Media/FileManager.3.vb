' Keeps the in-memory media library cache and writes it to disk, and answers lookups and filtered
' queries against it. Every read or change of the Cache dictionary happens while holding
' cacheLock. A timer tick starts a background flush that calls SaveMetaData. Between full saves,
' SaveFileSnapshot appends small play-statistics records to a pending file. LoadUnsavedCache
' replays those records after a restart, and OnCacheSaved deletes the file once a full save has
' succeeded.
Imports System.IO
Imports Win32

Namespace Media
 Partial Friend Class FileManager

#Region "Database"

  Partial Private NotInheritable Class LibraryCacheManager
   Inherits FileCacheManager

   ''' <summary>
   ''' Ticks are 100 ns units, so the two limits are 60 seconds since flushDatabaseStartTicks and
   ''' 600 seconds since the last completed flush; either one starts a background save.
   ''' </summary>
   Private Sub flushDatabaseTimer_Tick(sender As Object, e As EventArgs)
    If DateTime.UtcNow.Ticks - flushDatabaseStartTicks >= 600000000L OrElse DateTime.UtcNow.Ticks - cacheLastFlushedTicks >= 6000000000L Then
     Task.Factory.StartNew(
      Sub()
       Try
        ' flushDatabaseLock serialises the check-and-reset, and a positive cacheFlushLockCount
        ' holds the flush off until a later tick.
        SyncLock flushDatabaseLock
         If cacheFlushLockCount > 0 Then Exit Sub
         ' Setting both stamps to Int64.MaxValue makes both differences negative, so later ticks
         ' start nothing while this save runs. If the cache turns out to be clean, they stay that
         ' way until other code writes them again.
         cacheLastFlushedTicks = Int64.MaxValue
         flushDatabaseStartTicks = Int64.MaxValue
         SyncLock flushLock
          If Not IsDirty Then Exit Sub
          SaveMetaData()
          ' After a save, the playlist export and the lyrics store are marked dirty so they are
          ' written out too.
          exportPlaylistsIsDirty = True
          Lyrics.IsDirty = True
          cacheLastFlushedTicks = DateTime.UtcNow.Ticks
         End SyncLock
        End SyncLock
       Catch ex As Exception
        ' A failed save marks the cache dirty again, so the next eligible tick retries it.
        cacheIsDirty = True
       End Try
      End Sub)
    End If
   End Sub


   ''' <summary>
   ''' Compared with the pending snapshot file's last-write time in ticks; an older snapshot is
   ''' treated as stale.
   ''' </summary>
   Public CacheLastUpdatedTime As Long

   Private Shared cacheFileUrl As Url

   Private Shared backupFileUrl As Url
   ''' <summary>
   ''' Append-only file of per-file play statistics, written by SaveFileSnapshot and read by
   ''' LoadUnsavedCache.
   ''' </summary>
   Private Shared pendingCacheUrl As Url

   Private Sub SaveMetaData()

    Try
    Finally
     ' On the first commit, any existing library file is moved to the .bak location before a new
     ' file is created. previousCommit is set before writing, so a failing write does not repeat
     ' the backup on the next save.
     If Not previousCommit Then
      Dim cacheFileInfo = NativeIO.File.GetFileInformation(cacheFileUrl)
      Dim size As Long
      If Not cacheFileInfo.Exists Then
       ' With no previous file, the new file is preallocated to this fixed length; otherwise it
       ' gets the old file's length.
       size = 8192000L
      Else
       size = cacheFileInfo.Length
       MassStorage.ReplaceFile(cacheFileUrl, backupFileUrl, False)
      End If
      previousCommit = True
      Using stream As FileStream = MassStorage.OpenFileWriteStream(cacheFileUrl, FileMode.Create)
       stream.SetLength(size)
       RewriteCache(stream)
      End Using
     Else
      ' Later commits use OpenOrCreate, which opens the existing file without truncating it, and
      ' rewrite it in place.
      Using stream As FileStream = MassStorage.OpenFileWriteStream(cacheFileUrl, FileMode.OpenOrCreate)
       RewriteCache(stream)
      End Using
     End If

    End Try
   End Sub

   ''' <summary>
   ''' Once a full save succeeds, its statistics already include any snapshot records, so the
   ''' pending file is no longer needed.
   ''' </summary>
   Protected Overrides Sub OnCacheSaved()
    If NativeIO.File.Exists(pendingCacheUrl) Then MassStorage.DeleteFile(pendingCacheUrl)
   End Sub

   Private Sub LoadUnsavedCache()

    Try
     If NativeIO.File.Exists(pendingCacheUrl) Then
      ' A snapshot written before the cache was last updated holds nothing newer, so it is deleted
      ' instead of replayed.
      If NativeIO.File.GetLastWriteTimeUtc(pendingCacheUrl).Ticks < CacheLastUpdatedTime Then
       MassStorage.DeleteFile(pendingCacheUrl)
       Exit Sub
      End If
      Using file As FileStream = NativeIO.File.OpenReadStream(pendingCacheUrl, FileShare.Read, FileOptions.SequentialScan, False)
       Using reader As New BinaryReader(file)
        ' Each record is laid out as written by SaveFileSnapshot: the URL string, a rating byte
        ' where 255 means -1, a UInt16 play count, the last-played time as Int64, a UInt16 skip
        ' count, and an Int32 count of bytes to skip. Reading stops at end of stream.
        While reader.PeekChar() <> -1
         Dim url = New Url(reader.ReadString())
         Dim rating As Integer = reader.ReadByte()
         If rating = 255 Then rating = -1
         Dim playCount As UInt16 = reader.ReadUInt16()
         Dim lastPlayed = DateTime.FromBinary(reader.ReadInt64())
         Dim skipCount As UInt16 = reader.ReadUInt16()
         Dim pictureCount As Int32 = reader.ReadInt32()
         For i As Integer = 1 To pictureCount
          reader.ReadByte()
         Next i

         Dim cachedFile = GetFile(url)
         ' Records for URLs no longer in the cache are skipped. SetDirty(False) is passed because
         ' the values being restored came from disk.
         If cachedFile IsNot Nothing Then
          SetDirty(False)
          cachedFile.Rating = rating
          cachedFile.DateLastPlayed = lastPlayed
          cachedFile.PlayCount = playCount
          cachedFile.SkipCount = skipCount
         End If
        End While
       End Using
      End Using
     End If

    Catch ex As Exception

    End Try
   End Sub

   Public Sub SaveTo(path As FolderLocation)
    ' Marking the cache dirty first makes FlushAndExport write to the new location even when
    ' nothing has changed.
    cacheIsDirty = True
    cacheFileUrl = FileLocation.BuildUrl(path, "MusicBeeLibrary.mbl")
    ' The backup and lyrics paths take the library file's name and swap in their own extensions.
    backupFileUrl = cacheFileUrl
    backupFileUrl.FilenameExtension = ".bak"
    Lyrics.CacheUrl = cacheFileUrl
    Lyrics.CacheUrl.FilenameExtension = ".lyrics"
    FlushAndExport()
   End Sub

   Public Sub SaveFileSnapshot(file As MediaFile)

    Try
    Finally
     Try
      ' Each call appends one record and takes exclusive access to the file while it writes.
      Using stream = NativeIO.File.OpenWriteStream(pendingCacheUrl, FileMode.Append, FileAccess.Write, FileShare.None, 4096, False)
       Using writer = New BinaryWriter(stream)
        writer.Write(file.Url.ToString())
        writer.Write(CByte(If(file.Rating < 0, 255, file.Rating)))
        writer.Write(file.PlayCount)
        writer.Write(file.DateLastPlayed.ToBinary())
        writer.Write(file.SkipCount)
        ' Writes an Int32 zero as the picture count, so LoadUnsavedCache skips no picture bytes
        ' for this record.
        writer.Write(0)
        ' Forces the record to disk, so it survives a crash before the next full save.
        stream.FlushToDisc()
       End Using
      End Using
     Catch ex As Exception

     End Try

    End Try
   End Sub

   Public Sub SaveLibraryBackup()
    Dim backupUrl As Url = backupFileUrl
    backupUrl.FilenameExtension = ".preupgrade"
    ' The copy is made only once, so a later call never overwrites an existing pre-upgrade copy.
    If Not NativeIO.File.Exists(backupUrl) Then
     NativeIO.File.Copy(cacheFileUrl, backupUrl, False, True)
    End If
   End Sub

#Region "Cache Queries"
   Public Function GetCachedFiles() As MediaFile()

    SyncLock cacheLock
     ' Copies the values into an array under the lock, so callers can iterate without holding
     ' cacheLock. An empty cache gives a zero-length array.
     Dim list As MediaFile() = New MediaFile(Cache.Count - 1) {}
     Cache.Values.CopyTo(list, 0)
     Return list
    End SyncLock
   End Function

   Public Function GetCachedFiles(path As FolderLocation) As List(Of MediaFile)
    SyncLock cacheLock
     If path.IsEmpty Then Return New List(Of MediaFile)(Cache.Values)
     Dim list As New List(Of MediaFile)
     For Each file As MediaFile In Cache.Values
      ' A plain, case-insensitive string prefix test on the location text; an empty path returns
      ' every cached file.
      If file.Url.Location.StartsWith(path.Location, StringComparison.OrdinalIgnoreCase) Then list.Add(file)
     Next file
     Return list
    End SyncLock
   End Function

   Public Sub ProcessCachedFiles(handler As ProcessCachedFileHandler)
    SyncLock cacheLock
     ' The handler gets the live values collection while the lock is held. It must finish with it
     ' before returning and must not change Cache during enumeration.
     handler(Cache.Values)
    End SyncLock
   End Sub

   Public Function GetLibraryFileCount() As Integer
    Dim count As Integer = 0
    SyncLock cacheLock
     For Each file As MediaFile In Cache.Values
      If Not file.IsLibraryMusicFile Then
       Continue For
      End If
      ' A duplicate is counted only when it sits in the Inbox; this is the same rule
      ' GetLibraryFiles uses.
      If Not file.IsDuplicate OrElse file.Category = MediaCategory.Inbox Then
       count += 1
      End If
     Next file
    End SyncLock
    Return count
   End Function

   Public Function GetLibraryFiles(splitVirtualFiles As Boolean) As List(Of MediaFile)
    SyncLock cacheLock
     Dim list As New List(Of MediaFile)()
     For Each file As MediaFile In Cache.Values
      If Not file.IsLibraryMusicFile Then
       Continue For
      End If
      If Not file.IsDuplicate OrElse file.Category = MediaCategory.Inbox Then
       If Not splitVirtualFiles OrElse Not file.IsVirtualFile Then
        list.Add(file)
       Else
        ' A virtual (cue-sheet) file is replaced by its split tracks when splitVirtualFiles is
        ' set.
        list.AddRange(CueSheetManager.GetSplitFiles(file))
       End If
      End If
     Next file
     Return list
    End SyncLock
   End Function

   Public Function GetLibraryFiles(query As Query, splitVirtualFiles As Boolean) As List(Of MediaFile)
    SyncLock cacheLock
     Dim list As New List(Of MediaFile)()
     ' Without a query, duplicates are not filtered out here, unlike the overload without a query.
     If query Is Nothing Then
      For Each file As MediaFile In Cache.Values
       If Not file.IsLibraryMusicFile Then
        Continue For
       End If
       If Not splitVirtualFiles OrElse Not file.IsVirtualFile Then
        list.Add(file)
       Else
        list.AddRange(CueSheetManager.GetSplitFiles(file))
       End If
      Next file
     Else
      For Each file As MediaFile In Cache.Values
       If Not file.IsLibraryMusicFile Then
        Continue For
       End If
       If Not splitVirtualFiles OrElse Not file.IsVirtualFile Then
        If query.Compare(file) Then list.Add(file)
       Else
        ' The query is tested against each split track, so a query can select some tracks of a
        ' virtual file and not others.
        For Each splitFile As MediaFile In CueSheetManager.GetSplitFiles(file)
         If query.Compare(splitFile) Then list.Add(splitFile)
        Next splitFile
       End If
      Next file
     End If
     Return list
    End SyncLock
   End Function

   Public Function GetLibraryFiles(category As MediaCategory, splitVirtualFiles As Boolean) As List(Of MediaFile)
    SyncLock cacheLock
     Dim list As New List(Of MediaFile)()
     For Each file As MediaFile In Cache.Values
      If file.Category <> category Then
       Continue For
      End If
      If file.IsDuplicate AndAlso category <> MediaCategory.Inbox Then
       Continue For
      End If
      If Not splitVirtualFiles OrElse Not file.IsVirtualFile Then
       list.Add(file)
      Else
       list.AddRange(CueSheetManager.GetSplitFiles(file))
      End If
     Next file
     Return list
    End SyncLock
   End Function

   Public Function GetLibraryFiles(category As MediaCategory, query As Query, splitVirtualFiles As Boolean) As List(Of MediaFile)
    ' Without a query, this defers to the category overload, which keeps Inbox duplicates. With a
    ' query, every duplicate is dropped and MediaCategory.None matches any category.
    If query Is Nothing Then Return GetLibraryFiles(category, splitVirtualFiles)
    SyncLock cacheLock
     Dim list As New List(Of MediaFile)()
     For Each file As MediaFile In Cache.Values
      If file.Category <> category AndAlso category <> MediaCategory.None Then
       Continue For
      End If
      If file.IsDuplicate Then
       Continue For
      End If
      If Not splitVirtualFiles OrElse Not file.IsVirtualFile Then
       If query.Compare(file) Then list.Add(file)
      Else
       For Each splitFile As MediaFile In CueSheetManager.GetSplitFiles(file)
        If query.Compare(splitFile) Then list.Add(splitFile)
       Next splitFile
      End If
     Next file
     Return list
    End SyncLock
   End Function

   Public Function GetAlbumFiles(seedFile As MediaFile, anyCategory As Boolean) As List(Of MediaFile)
    Dim files As New List(Of MediaFile)()
    ' A file with no album value is returned alone.
    If Not seedFile.AlbumHasValue Then
     files.Add(seedFile)
     Return files
    End If
    Dim seedId = seedFile.AlbumUniqueId
    Dim category = seedFile.Category
    SyncLock cacheLock
     For Each file As MediaFile In Cache.Values
      If file.AlbumUniqueId <> seedId Then Continue For
      If anyCategory OrElse file.Category = category Then
       If Not file.IsVirtualFile Then
        files.Add(file)
       Else
        ' The first matching virtual file ends the search. Its split tracks are returned alone and
        ' unsorted, and any files collected before it are discarded.
        Return CueSheetManager.GetSplitFiles(file)
       End If
      End If
     Next file
    End SyncLock
    files.Sort(New AlbumTrackComparer(files, CType(Nothing, IList(Of FieldSortOrder))))
    Return files
   End Function

   Private Shared ReadOnly randomArtistPicker As New Random()

   Public Function GetRandomArtistFiles(firstFileOnly As Boolean) As List(Of MediaFile)
    Dim files As New List(Of MediaFile)()
    Dim artist As String = Nothing
    Dim album As String = Nothing
    SyncLock cacheLock
     Dim candidates As New List(Of MediaFile)()
     For Each file As MediaFile In Cache.Values
      ' Qualifying files are Music, have an album, are not virtual, and have a non-empty album
      ' artist; the second loop applies the same test.
      If file.Category = MediaCategory.Music AndAlso file.AlbumHasValue AndAlso Not file.IsVirtualFile AndAlso file(TagCode.AlbumArtist).Length > 0 Then candidates.Add(file)
     Next file
     If candidates.Count > 0 Then
      Dim picked = candidates(randomArtistPicker.Next(candidates.Count))
      artist = picked(TagCode.AlbumArtist)
      album = picked(TagCode.Album)
     End If
     ' If no file qualifies, the loop adds nothing and an empty list is returned.
     For Each file As MediaFile In Cache.Values
      If file.Category <> MediaCategory.Music OrElse Not file.AlbumHasValue OrElse file.IsVirtualFile OrElse file(TagCode.AlbumArtist).Length <= 0 Then
       Continue For
      End If
      ' A randomly chosen qualifying file fixes the artist and album. All
      ' matches are compared ignoring case.
      If artist Is Nothing Then
       artist = file(TagCode.AlbumArtist)
       album = file(TagCode.Album)
      End If
      If String.Compare(file(TagCode.AlbumArtist), artist, StringComparison.OrdinalIgnoreCase) = 0 AndAlso String.Compare(file(TagCode.Album), album, StringComparison.OrdinalIgnoreCase) = 0 Then
       files.Add(file)
       If firstFileOnly Then Return files
      End If
     Next file
    End SyncLock
    Return files
   End Function

   Public Function GetLibraryOrganisableFiles() As List(Of MediaFile)
    Dim files As New List(Of MediaFile)()
    ' Filters a snapshot array, so cacheLock is not held during the loop.
    For Each file As MediaFile In cacheManager.GetCachedFiles()
     If file.IsInMusicLibrary OrElse file.IsInAudioBookLibrary OrElse file.IsInVideoLibrary Then
      files.Add(file)
     End If
    Next file
    Return files
   End Function

   Public Function TryGetFile(url As Url, ByRef file As MediaFile) As Boolean
    SyncLock cacheLock
     Return Cache.TryGetValue(url, file)
    End SyncLock
   End Function

   Public Function IsCached(url As Url) As Boolean
    SyncLock cacheLock
     Return Cache.ContainsKey(url)
    End SyncLock
   End Function

   Public Function GetFile(url As Url) As MediaFile
    SyncLock cacheLock
     Dim file As MediaFile = Nothing
     If Cache.TryGetValue(url, file) Then Return file
     Return Nothing
    End SyncLock
   End Function

   Public Function GetFile(fileId As Integer) As MediaFile
    SyncLock cacheLock
     For Each file As MediaFile In Cache.Values
      ' A linear scan over the cache; the first match wins.
      If file.FileId = fileId Then Return file
     Next file
     Return Nothing
    End SyncLock
   End Function

   Public Function GetInboxFileCount() As Integer
    SyncLock cacheLock
     Dim count As Integer = 0
     For Each file As MediaFile In Cache.Values
      If Not file.IsInInbox Then
       Continue For
      End If
      If Not file.IsVirtualFile Then
       count += 1
       Continue For
      End If
      ' An Inbox virtual file counts as its cue sheet's audio track count, or as 1 when no sheet
      ' is found.
      Dim sheet = CueSheetManager.GetCueSheet(file)
      If sheet Is Nothing Then
       count += 1
      Else
       count += sheet.AudioTrackCount
      End If
     Next file
     Return count
    End SyncLock
   End Function

   Public Function GetDistinctValues(key As TagCode, category As MediaCategory) As String()
    ' Genres is queried as Genre.
    If key = TagCode.Genres Then key = TagCode.Genre
    ' The set is ordinal, so values differing only in case are both kept. Sorting afterwards
    ' ignores case.
    Dim distinctValues As New HashSet(Of String)(StringComparer.Ordinal)
    SyncLock cacheLock
     For Each file As MediaFile In Cache.Values
      ' Category None selects library music files; any other category must match exactly.
      If (category = MediaCategory.None AndAlso file.IsLibraryMusicFile) OrElse (category <> MediaCategory.None AndAlso file.Category = category) Then
       Select Case key
        Case TagCode.Artist, TagCode.Composer, TagCode.Genre, TagCode.GenreCategory, TagCode.Grouping
         ' Multi-value tags are split into separate values; the second argument is true only for
         ' Artist.
         For Each value As String In file.GetTagValues(key, key = TagCode.Artist)
          distinctValues.Add(value)
         Next value
        Case Else
         Dim value As String = file(key)
         If value.Length > 0 Then distinctValues.Add(value)
       End Select
      End If
     Next file
    End SyncLock
    Dim values As String() = New String(distinctValues.Count - 1) {}
    distinctValues.CopyTo(values, 0)
    Array.Sort(values, MusicBee.Settings.EnvironmentSettings.StringComparerCaseInsensitive)
    Return values
   End Function

   Public Function IsArtworkReferenced(pictureUrl As Url, excludeUrls As Url()) As Boolean
    SyncLock cacheLock
     ' For folder.jpg, each file's artwork is scanned from the end. The first entry flagged
     ' FolderThumb decides for that file: it counts only when the file is in the same folder and
     ' not excluded.
     If String.Compare(pictureUrl.Filename, "folder.jpg", StringComparison.OrdinalIgnoreCase) = 0 Then
      Dim folder As New FolderLocation(pictureUrl.FolderPath)
      For Each file As MediaFile In Cache.Values
       For i As Integer = file.Artwork.Count - 1 To 0 Step -1
        If (file.Artwork(i).Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then
         If file.Url.FolderPath <> folder OrElse Array.IndexOf(excludeUrls, file.Url) <> -1 Then
          Exit For
         End If
         Return True
        End If
       Next i
      Next file
      Return False
     End If
     Dim id = PictureInformation.GetLinkedFileUrlId(pictureUrl)
     ' An id of 0 means the picture is not a linked file, and the method falls through to False.
     If id <> 0 Then
      For Each file As MediaFile In Cache.Values
       For i As Integer = file.Artwork.Count - 1 To 0 Step -1
        If file.Artwork(i).LinkedFileUrlId = id Then
         If file.Artwork(i).LinkToFile Then
          If Array.IndexOf(excludeUrls, file.Url) <> -1 Then
           Exit For
          End If
          Return True
         End If
        End If
       Next i
      Next file
      Return False
     End If
    End SyncLock
    Return False
   End Function

#End Region

#Region "Cache Updates"
   Public Sub Update(file As MediaFile)
    SyncLock cacheLock
     Dim url = file.Url
     Dim cachedFile As MediaFile = Nothing
     If Cache.TryGetValue(url, cachedFile) Then
      ' The incoming values are copied into the existing cached instance, so code holding that
      ' instance sees the update. The per-object lock guards the copy.
      If file IsNot cachedFile Then
       SyncLock cachedFile
        file.CopyTo(cachedFile)
       End SyncLock
      End If
      ' Folder-based album grouping makes album statistics depend on file paths, so they are
      ' marked stale.
      If Not TypeOf file Is PodcastEpisode AndAlso MusicBee.Settings.AlbumGroupingOptions.GroupByFolder Then
       Library.Stats.IsDirty = True
      End If
     Else
      Cache.Add(url, file)
      If file.IsInMusicLibrary Then
       Library.Stats.IsDirty = True
      End If
     End If
     ' Marks the cache for the next timed flush.
     SetDirty(True)
    End SyncLock
   End Sub

   Public Sub UpdateMovedFile(file As MediaFile, fromUrl As Url)
    SyncLock cacheLock
     Dim cachedFile As MediaFile = Nothing
     If Cache.TryGetValue(fromUrl, cachedFile) Then
      If file IsNot cachedFile Then
       SyncLock cachedFile
        file.CopyTo(cachedFile)
       End SyncLock
      End If
      ' The entry is re-keyed under the new URL and keeps the same cached instance.
      Cache.Remove(fromUrl)
      Cache(file.Url) = cachedFile
      If Not TypeOf file Is PodcastEpisode AndAlso MusicBee.Settings.AlbumGroupingOptions.GroupByFolder Then
       Library.Stats.IsDirty = True
      End If
     Else
      Cache(file.Url) = file
      If file.IsInMusicLibrary Then
       Library.Stats.IsDirty = True
      End If
     End If
     SetDirty(True)
    End SyncLock
   End Sub

   Public Sub ReplaceEpisode(episode As PodcastEpisode)
    SyncLock cacheLock
     Dim cachedFile As MediaFile = Nothing
     If Cache.TryGetValue(episode.Url, cachedFile) Then
      If episode IsNot cachedFile Then
       ' Swaps in the new episode object without copying values and without marking the cache
       ' dirty.
       Cache(episode.Url) = episode
      End If
     Else
      Cache.Add(episode.Url, episode)
     End If
    End SyncLock
   End Sub

   Public Function ReplaceUrl(fromUrl As Url, toUrl As Url) As MediaFile
    SyncLock cacheLock
     Dim file As MediaFile = Nothing
     If Cache.TryGetValue(fromUrl, file) Then
      Cache.Remove(fromUrl)
      ' The same object is kept and only its Url changes; the method returns Nothing when fromUrl
      ' is not cached.
      file.Url = toUrl
      Cache(toUrl) = file
      SetDirty(True)
      If Not TypeOf file Is PodcastEpisode AndAlso MusicBee.Settings.AlbumGroupingOptions.GroupByFolder Then Library.Stats.IsDirty = True
      Return file
     End If
    End SyncLock
    Return Nothing
   End Function

#End Region

  End Class

#End Region

 End Class
End Namespace
