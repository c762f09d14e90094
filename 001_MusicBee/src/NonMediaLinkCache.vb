''' <summary>
''' Keeps a per-folder record of the PDF files found beside playable media files, and keeps each
''' track's has-PDF flag in step with it. The record is held in a shared dictionary guarded by a
''' lock and is read lazily, once, from a binary data file. UpdateAll and UpdateTrack rescan folders
''' synchronously and return whether any track flag changed. GetLinkedFiles answers at once from the
''' cached entry and rescans in the background, raising the changed handler when the result matters.
''' Any change to the set of files marks the cache dirty, and SaveCache or SaveIfDirty writes it
''' back.
''' </summary>
Friend NotInheritable Class NonMediaLinkCache

    ''' <summary>
    ''' Subscribers are notified with the changed track path after a background scan.
    ''' </summary>
    Private Shared ChangedHandler As FilesChangedHandler
    Public Shared ReadOnly Dat As FilePath2 = TempFiles.ResolveFile(AppEnvironment.DataFolder, "NonMediaLinks.dat")
    Private Shared CacheLoaded As Boolean = False
    ''' <summary>
    ''' Dirty flag: set when a scan or rename alters stored entries and cleared only after a
    ''' complete write.
    ''' </summary>
    Private Shared CacheWriterScheduled As Boolean = False

    ''' <summary>
    ''' Shared zero-length result used when a folder has no PDFs or its search failed.
    ''' </summary>
    Private Shared ReadOnly Empty(-1) As FilePath2
    Private Shared ReadOnly Sync As New Object

    ''' <summary>
    ''' A value whose Files is Nothing means the folder was searched and holds no PDFs.
    ''' </summary>
    Private Shared ReadOnly Cache As New Dictionary(Of FolderPath, CacheEntry)(1597, PathComparer.Instance)

    ''' <summary>
    ''' Lock-free subscribe. It retries the combine until no other thread has swapped the delegate
    ''' between the read and the CompareExchange.
    ''' </summary>
    Public Shared Sub AddChangedHandler(ByVal value As FilesChangedHandler)
        Dim orig As FilesChangedHandler = ChangedHandler
        Dim comparand As FilesChangedHandler
        Do
            comparand = orig
            Dim result = CType([Delegate].Combine(comparand, value), FilesChangedHandler)
            orig = Threading.Interlocked.CompareExchange(ChangedHandler, result, comparand)
        Loop While orig IsNot comparand
    End Sub

    Public Shared Sub RemoveChangedHandler(ByVal value As FilesChangedHandler)
        Dim orig As FilesChangedHandler = ChangedHandler
        Dim comparand As FilesChangedHandler
        Do
            comparand = orig
            Dim result = CType([Delegate].Remove(comparand, value), FilesChangedHandler)
            orig = Threading.Interlocked.CompareExchange(ChangedHandler, result, comparand)
        Loop While orig IsNot comparand
    End Sub

    ''' <summary>
    ''' Skips the disk write when nothing changed since the last save.
    ''' </summary>
    Public Shared Sub SaveIfDirty()
        If Not CacheWriterScheduled Then Return
        SaveCache()
    End Sub

    Private Shared Sub LoadCache()
        SyncLock Sync
            ' CacheLoaded is set before reading, so a missing or corrupt file is never retried in
            ' this session.
            If CacheLoaded Then Return
            CacheLoaded = True
            Try
                Using stream = FileServices.FileServices.FileService.OpenRead(Dat, IO.FileShare.Read, IO.FileOptions.SequentialScan, True)
                    If stream Is Nothing Then Return
                    Using sr As New IO.BinaryReader(stream)
                        ' Skips the leading format number that SaveCache writes as 1.
                        sr.ReadInt32()
                        Dim files As FilePath2()
                        For index As Integer = 0 To sr.ReadInt32 - 1
                            Dim count = sr.ReadInt32
                            Dim key As FolderPath
                            ' A count of 0 means an empty folder, so its path is stored directly
                            ' because no file path is available to derive the key from.
                            If count = 0 Then
                                key = New FolderPath(sr.ReadString)
                                files = Nothing
                            Else
                                ReDim files(count - 1)
                                For i As Integer = 0 To count - 1
                                    files(i) = New FilePath2(sr.ReadString)
                                Next
                                key = files(0).GetDirectory()
                            End If
                            SyncLock Cache
                                ' Loaded entries leave _hasScanned False, so the first lookup of
                                ' each folder in a session still triggers a fresh scan.
                                Cache(key) = New CacheEntry With {.Files = files}
                            End SyncLock
                        Next
                    End Using
                End Using
            Catch
            End Try
        End SyncLock
    End Sub
    Private Shared Sub SaveCache()
        Try
            SyncLock Sync
                SyncLock Cache
                    Try
                    Finally
                        ' The file layout is format number, entry count, then for each entry
                        ' either 0 and the folder path, or the file count and each file path.
                        Using stream = FileServices.FileServices.FileService.OpenStream(Dat, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536, False)
                            Using sw As New IO.BinaryWriter(stream)
                                sw.Write(1)
                                sw.Write(Cache.Count)
                                For Each kvp In Cache
                                    Dim files = kvp.Value.Files
                                    If files Is Nothing Then
                                        sw.Write(0)
                                        sw.Write(CStr(kvp.Key))
                                    Else
                                        sw.Write(files.Length)
                                        For index As Integer = 0 To files.Length - 1
                                            sw.Write(files(index).ToString)
                                        Next
                                    End If
                                Next
                                NativeClipHelpers.FlushFileStream(stream)
                            End Using
                        End Using
                        ' Cleared only once the write has finished, so a failed save leaves the
                        ' cache marked dirty.
                        CacheWriterScheduled = False
                    End Try
                End SyncLock
            End SyncLock
        Catch
            ' Any failure removes the data file, so LoadCache never reads a half-written one.
            FileServices.FileServices.FileService.DeleteFile(Dat, True)
        End Try
    End Sub

    Public Shared Sub RefreshTracks(ByVal files() As MediaFile)
        If UpdateAll(files) Then TrackLibrary.FlushLibrary()
    End Sub
    Public Shared Function UpdateAll(ByVal files As IList(Of MediaFile)) As Boolean
        LoadCache()
        ' Each folder is searched only once, however many of the given tracks share it.
        Dim bagged As New Dictionary(Of FolderPath, FilePath2())(521, PathComparer.Instance)
        For Each file In files
            If Not file.IsPlayable() Then Continue For
            Dim folder = file.Path.GetDirectory()
            If bagged.ContainsKey(folder) Then Continue For
            Try
                Dim pdfFiles = FileServices.FileServices.FileSearch.FindFiles(folder, "*.pdf",
                    If(TagSettings.ArtworkSettings.ScanFolders AndAlso Not folder.IsRootLike(), FileServices.SearchOption.AllDirectories, FileServices.SearchOption.TopDirectoryOnly))
                bagged(folder) = If(pdfFiles.Count = 0, Empty, pdfFiles.ToArray)
            Catch
                bagged(folder) = Empty
            End Try
        Next
        ' Blocks until the player signals it is ready, before any track metadata is changed.
        Program.PlayerReadyEvent.WaitOne()
        Dim result As Boolean
        For Each file In files
            If Not file.IsPlayable() Then Continue For
            If UpdateTrack(file, bagged) Then result = True
        Next
        ' Saves only when at least one track's has-PDF flag actually changed.
        If result Then SaveCache()
        Return result
    End Function
    Public Shared Function UpdateTrack(ByVal file As MediaFile, ByVal bagged As Dictionary(Of FolderPath, FilePath2())) As Boolean
        If Not file.IsPlayable() Then Return False
        Dim pdfFiles As FilePath2()
        ' A folder missing from the pre-scanned set counts as having no PDFs, rather than
        ' triggering a new search.
        If bagged.TryGetValue(file.Path.GetDirectory(), pdfFiles) = False Then pdfFiles = Empty
        Return DirectCast(Caching(file, False, pdfFiles), Boolean)
    End Function
    Public Shared Function HasLinkedFiles(ByVal file As MediaFile) As Boolean
        Return Not GetLinkedFiles(file) Is Nothing
    End Function
    Public Shared Function GetLinkedFiles(ByVal file As MediaFile) As FilePath2()
        If Not file.IsPlayable() Then Return Nothing
        Return DirectCast(Caching(file, True, Nothing), FilePath2())
    End Function
    ''' <summary>
    ''' Returns a Boolean (whether the flag changed) when isAsync is False, and the cached file
    ''' array when isAsync is True.
    ''' </summary>
    Private Shared Function Caching(ByVal file As MediaFile, ByVal isAsync As Boolean, ByVal pdfFiles As FilePath2()) As Object
        Dim applied As Boolean = False
        Dim cacheKey As FolderPath = file.Path.GetDirectory()
        Dim entry As CacheEntry
        Dim found As Boolean
        SyncLock Cache
            found = Cache.TryGetValue(cacheKey, entry)
        End SyncLock
        ' The cached entry is trusted only after a scan in this session and when the caller gave
        ' no file list.
        If found AndAlso entry._hasScanned AndAlso pdfFiles Is Nothing Then
            Dim hasSet = entry.Files IsNot Nothing
            If hasSet <> file.HasPdf() Then
                file.SetHasPdf(hasSet)
                applied = True
                TrackLibrary.SaveMetadata(file)
            End If
        Else
            ' Remembers the old file count, so the scan can tell whether the stored entry changed.
            Dim expectedCount As Integer = If(Not found OrElse entry.Files Is Nothing, 0, entry.Files.Length)
            Dim fetch As New Action(
                Sub()
                    LoadCache()
                    Try
                        If pdfFiles Is Nothing Then
                            pdfFiles = FileServices.FileServices.FileSearch.FindFiles(cacheKey, "*.pdf",
                                If(TagSettings.ArtworkSettings.ScanFolders AndAlso Not cacheKey.IsRootLike(), FileServices.SearchOption.AllDirectories, FileServices.SearchOption.TopDirectoryOnly)).ToArray
                        End If
                        Dim hasValue = pdfFiles.Length > 0
                        If hasValue <> file.HasPdf() Then
                            file.SetHasPdf(hasValue)
                            applied = True
                            TrackLibrary.SaveMetadata(file)
                        End If
                        SyncLock Cache
                            Cache(cacheKey) = New CacheEntry With {._hasScanned = True, .Files = If(pdfFiles.Length = 0, Nothing, pdfFiles)}
                        End SyncLock
                        ' For example, an old entry of two PDFs replaced by two different PDFs
                        ' keeps the same count, but a missing old file is not found by IndexOf and
                        ' still marks the cache dirty.
                        If pdfFiles.Length <> expectedCount Then
                            CacheWriterScheduled = True
                        ElseIf pdfFiles.Length > 0 Then
                            For Each oldFile In entry.Files
                                If Array.IndexOf(pdfFiles, oldFile) = -1 Then
                                    CacheWriterScheduled = True
                                End If
                            Next
                        End If
                    Catch
                    End Try
                    If isAsync Then
                        ' Listeners hear about the track when its flag changed, or when this was
                        ' the folder's first scan and the track has PDFs.
                        If applied OrElse Not entry._hasScanned AndAlso file.HasPdf() Then
                            Dim tmp As FilesChangedHandler = ChangedHandler
                            If tmp IsNot Nothing Then tmp(New FilePath2() {file.Path})
                        End If
                    End If
                End Sub)
            ' The synchronous path runs the scan on the caller's thread, so applied is final
            ' before it is returned.
            If Not isAsync Then fetch() Else Task.Factory.StartNew(fetch)
        End If
        If isAsync Then
            ' Returns what was cached before the background scan, or Nothing for an unknown
            ' folder, because a default CacheEntry has no Files.
            Return entry.Files
        Else
            Return applied
        End If
    End Function

    Public Shared Sub RenameEntries(ByVal pairs As List(Of KeyValuePair(Of FilePath2, FilePath2)))
        ' Maps each old folder to its new folder. For example, renaming a\x.mp3 to b\x.mp3 adds
        ' a→b, while a rename within one folder adds nothing.
        Dim Changes As New Dictionary(Of FolderPath, FolderPath)(pairs.Count, PathComparer.Instance)
        For Each a In pairs
            Dim obj As FilePath2
            Dim key, value As FolderPath
            obj = a.Key
            key = obj.GetDirectory()
            obj = a.Value
            value = obj.GetDirectory()
            If key <> value Then Changes(key) = value
        Next
        If Changes.Count > 0 Then
            Dim ViewTracks = TrackLibrary.GetAllTracks()
            SyncLock Cache
                For Each item In Changes
                    Dim key = item.Key, value = item.Value, v As CacheEntry
                    If Cache.TryGetValue(key, v) = False Then Continue For
                    CacheWriterScheduled = True
                    Dim HasMatch As Boolean = False
                    For index As Integer = 0 To ViewTracks.Length - 1
                        Dim ViewTrack = ViewTracks(index)
                        ' The old folder's entry is kept if any readable library track still lives
                        ' there.
                        If ViewTrack.Path.GetDirectory() = key AndAlso ViewTrack.IsReadable() Then
                            HasMatch = True
                            Exit For
                        End If
                    Next
                    If HasMatch = False Then Cache.Remove(key)
                    ' The new folder receives a copy of the old entry, with its file paths
                    ' unchanged.
                    Cache(value) = v
                Next
            End SyncLock
        End If
    End Sub

    Public Delegate Sub FilesChangedHandler(ByVal files As IList(Of FilePath2))

    Private Structure CacheEntry
        Public _hasScanned As Boolean
        Public Files As FilePath2()
    End Structure

End Class
