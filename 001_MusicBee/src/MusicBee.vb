' Keeps a file-backed log of track file moves and can later replay the newest batch, and fills in
' tags for freshly loaded CD tracks. MoveLog shares one lock (the _entries list) across
' AppendMove, ReadLog and FlushMoveLogAsync. Records are kept in memory in _entries while the log
' file is open for writing, or in _cache after being read back from disk. TagLookupHelper reacts
' to the CD drive's tracks-loaded event: it applies CD-Text when available, and otherwise starts a
' background lookup against online album services before pushing the tags to the UI thread.
Imports System.IO
Imports System.Threading
Imports MusicBee.Media

''' <summary>
''' Holds all log state in shared fields, so there is one move log per process; every public member
''' besides CloseLog locks on _entries before touching that state.
''' </summary>
Friend NotInheritable Class MoveLog

    ''' <summary>
    ''' Non-null only while the log is open for appending; ReadLog and FlushMoveLogAsync use it to
    ''' decide whether _entries or _cache is the current record list.
    ''' </summary>
    Private Shared _logStream As FileStream
    Private Shared _logWriter As BinaryWriter
    ''' <summary>
    ''' Records read back from disk by ReadLog, reused until AppendMove reopens the file or a
    ''' rewrite in FlushMoveLogAsync fails.
    ''' </summary>
    Private Shared _cache As List(Of FileRecord)
    Public Shared ReadOnly LogPath As FilePath2 = TempFiles.ResolveFile(AppEnvironment.DataFolder, "FileMoveLog.dat")
    Private Shared ReadOnly _entries As New List(Of FileRecord)()

    ''' <summary>
    ''' Closing the writer also closes the underlying stream, and the in-memory entries are dropped,
    ''' so a later ReadLog reads the file from disk.
    ''' </summary>
    Public Shared Sub CloseLog()
        ' Does not take the _entries lock.
        If _logWriter IsNot Nothing Then
            _logWriter.Close()
            _logWriter = Nothing
            _logStream = Nothing
            _entries.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Swallows any exception, so the caller gets no signal when a move was not logged; a record
    ''' reaches _entries only after it has been written and flushed.
    ''' </summary>
    Public Shared Sub AppendMove(selection As TrackSelection, oldPath As FilePath2, newPath As FilePath2)
        SyncLock _entries
            Try
                ' The first append after the log was closed opens it with FileMode.Create, which
                ' truncates any existing file; _cache is discarded because it no longer matches
                ' the file.
                If _logStream Is Nothing Then
                    _logStream = FileServices.FileServices.FileService.CreateFile(LogPath, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                    _logWriter = New BinaryWriter(_logStream)
                    _cache = Nothing
                End If
                Dim record As New FileRecord(selection.InstanceId, oldPath, newPath, DateTime.UtcNow)
                record.Save(_logWriter)
                ' Flushes after every record, so a crash loses at most the record being written.
                NativeClipHelpers.FlushFileStream(_logStream)
                _entries.Add(record)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns only the records of the newest batch, meaning those whose _version equals the
    ''' _version of the last record. For example, versions 3,3,4,4,4 yield the final three records.
    ''' </summary>
    Public Shared Function ReadLog() As List(Of FileRecord)
        Dim records As List(Of FileRecord)
        SyncLock _entries
            ' While the log is open, _entries mirrors everything written since the file was
            ' recreated, so the disk is not read.
            If _logStream IsNot Nothing Then
                records = _entries
            ElseIf _cache IsNot Nothing Then
                records = _cache
            Else
                records = New List(Of FileRecord)()
                ' If no log file exists, the stream is Nothing, and an empty list is cached and
                ' returned.
                Using stream As FileStream = FileServices.FileServices.FileService.OpenIfExists(LogPath, FileShare.Read, FileOptions.SequentialScan, True)
                    If stream IsNot Nothing Then
                        Dim length As Long = stream.Length
                        Using reader As New BinaryReader(stream)
                            ' Reads records back to back until the starting file length is
                            ' reached, which relies on FileRecord's reader constructor consuming
                            ' exactly what Save wrote.
                            While stream.Position < length
                                records.Add(New FileRecord(reader))
                            End While
                        End Using
                    End If
                End Using
                _cache = records
            End If
            Dim latest As New List(Of FileRecord)()
            If records.Count > 0 Then
                Dim version As Integer = records(records.Count - 1)._version
                For Each record As FileRecord In records
                    If record._version = version Then
                        latest.Add(record)
                    End If
                Next
            End If
            Return latest
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs on a worker task and holds the _entries lock for the whole run, which blocks AppendMove
    ''' and ReadLog until it finishes. ReadLog is called inside the lock, and this works because
    ''' SyncLock is re-entrant on the same thread.
    ''' </summary>
    Public Shared Sub FlushMoveLogAsync()
        Task.Factory.StartNew(Sub()
                                  SyncLock _entries
                                      Dim prefix As String = Localiser.GetText("Tfr.msg.MoFi", "Moving Files...") & "  "
                                      StatusReporter.ShowStatus(prefix)
                                      Dim moves As List(Of FileRecord) = ReadLog()
                                      If moves.Count = 0 Then
                                          StatusReporter.ShowStatus(String.Format(Localiser.GetText("Main.msg.0mo", "{0} moved"), TextUtilities.FormatCount(CountKind.Files, 0)))
                                          Return
                                      End If
                                      Dim suffix As String = "  " & Localiser.GetText("Tag.ctl.of", "of") & "  " & TextUtilities.FormatCount(CountKind.Files, moves.Count)
                                      ' Every record returned by ReadLog shares one _version, so
                                      ' the first record's value identifies the whole batch.
                                      Dim version As Integer = moves(0)._version
                                      Dim failed As New List(Of FileRecord)()
                                      Dim selection As New TrackSelection(ContextKind.Library)
                                      Dim file As MediaFile = Nothing
                                      ' Processes the batch newest first, while the progress
                                      ' counter counts up from 1 to the batch size.
                                      For i As Integer = moves.Count - 1 To 0 Step -1
                                          Dim record As FileRecord = moves(i)
                                          StatusReporter.ShowStatus(prefix & CStr(moves.Count - i) & suffix)
                                          ' Each record's _backupPath must resolve to a library
                                          ' track; otherwise the record counts as failed and
                                          ' nothing is renamed for it.
                                          If Not TrackLibrary.TryGetTrack(record._backupPath, file) Then
                                              failed.Add(record)
                                          Else
                                              Try
                                                  ' Each rename is registered on the shared selection,
                                                  ' whose Pairs are then passed to NotifyRenamed in a
                                                  ' single call after the loop.
                                                  TrackLibrary.RenameTrack(selection, file, record._filePath, MediaKind.Auto, Nothing)
                                              Catch ex As Exception
                                                  failed.Add(record)
                                              End Try
                                          End If
                                      Next
                                      Dim countText As String
                                      ' With failures, the status reads as the moved count, "of",
                                      ' and then the formatted total. For example, 10 moves with 2
                                      ' failures begin with "8 of ".
                                      If failed.Count <> 0 Then
                                          Dim movedCount As Integer = moves.Count - failed.Count
                                          countText = movedCount.ToString("#,##0") & " " & Localiser.GetText("Tag.ctl.of", "of") & " "
                                      Else
                                          countText = ""
                                      End If
                                      StatusReporter.ShowStatus(countText & String.Format(Localiser.GetText("Main.msg.0mo", "{0} moved"), TextUtilities.FormatCount(CountKind.Files, moves.Count)))
                                      TrackLibrary.NotifyRenamed(selection.Pairs)
                                      ' The writer has to be closed before the file can be
                                      ' recreated below, because it holds the file with
                                      ' FileShare.None.
                                      Dim wasOpen As Boolean = _logStream IsNot Nothing
                                      Dim records As List(Of FileRecord)
                                      If wasOpen Then
                                          records = _entries
                                          _logWriter.Close()
                                          _logStream = Nothing
                                      Else
                                          records = _cache
                                      End If
                                      ' Drops every record of the replayed batch from the live
                                      ' list, whether or not its rename succeeded, so the file is
                                      ' rewritten with the older batches only.
                                      For i As Integer = records.Count - 1 To 0 Step -1
                                          If records(i)._version = version Then
                                              records.RemoveAt(i)
                                          End If
                                      Next
                                      Try
                                          Using stream As FileStream = FileServices.FileServices.FileService.CreateFile(LogPath, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                                              Using writer As New BinaryWriter(stream)
                                                  For j As Integer = 0 To records.Count - 1
                                                      records(j).Save(writer)
                                                  Next
                                              End Using
                                          End Using
                                          If wasOpen Then
                                              ' Reopens the rewritten file and seeks to its end,
                                              ' so later AppendMove calls extend it instead of
                                              ' truncating it.
                                              _logStream = FileServices.FileServices.FileService.CreateFile(LogPath, FileMode.Open, FileAccess.Write, FileShare.None, 4096, False)
                                              _logStream.Seek(0L, SeekOrigin.End)
                                              _logWriter = New BinaryWriter(_logStream)
                                          End If
                                      Catch ex As Exception
                                          ' If the rewrite fails, all log state is discarded and
                                          ' the file is deleted, so the next ReadLog sees an empty
                                          ' log.
                                          _cache = Nothing
                                          If _logStream IsNot Nothing Then
                                              _logStream.Close()
                                              _logStream = Nothing
                                          End If
                                          FileServices.FileServices.FileService.DeleteFile(LogPath, True)
                                      End Try
                                  End SyncLock
                              End Sub)
    End Sub

End Class

''' <summary>
''' Reacts to CD tracks being loaded by tagging them from CD-Text, or by running at most one online
''' lookup thread at a time.
''' </summary>
Friend NotInheritable Class TagLookupHelper

    Private Shared _lookupThread As Thread = Nothing
    ''' <summary>
    ''' Holds the time of the last handled tracks-loaded event and is used to debounce repeated
    ''' events.
    ''' </summary>
    Private Shared _lastRun As DateTime = DateTime.MinValue

    Public Shared Sub SubscribeSelection()
        CdDrive.AddTracksLoaded(New CdDrive.TracksLoadedHandler(AddressOf OnTracksLoaded))
    End Sub

    ''' <summary>
    ''' Ignores events that arrive within 2 seconds of the last handled one (20,000,000 ticks of 100
    ''' ns each). An earlier lookup thread that is still running is aborted before new work starts.
    ''' </summary>
    Private Shared Sub OnTracksLoaded(drive As CdDrive, tracks As MediaFile())
        If DateTime.UtcNow.Ticks - _lastRun.Ticks > 20000000L Then
            _lastRun = DateTime.UtcNow
            If _lookupThread IsNot Nothing AndAlso _lookupThread.IsAlive Then
                _lookupThread.Abort()
                _lookupThread = Nothing
            End If
            Dim cdText As TrackEntry2
            ' CD-Text is read only when drive.HasPreEmphasis is true; in every other case the
            ' online lookup is used.
            If Not drive.HasPreEmphasis Then
                cdText = Nothing
            Else
                cdText = drive.ReadCdText()
            End If
            If cdText IsNot Nothing Then
                For i As Integer = 0 To tracks.Length - 1
                    If i >= cdText.Entries.Count Then
                        Exit For
                    End If
                    Dim file As MediaFile = tracks(i)
                    Dim number As Integer
                    ' Maps files by the number in their name. For example, "Track05.wav" gives
                    ' "Track05", then Substring(5) gives "05", so CD-Text entry index 4 is used.
                    ' Files without the "Track" prefix or a numeric suffix are left untagged.
                    If file.Path.GetFileName().StartsWith("Track", StringComparison.OrdinalIgnoreCase) AndAlso Integer.TryParse(file.Path.GetNameWithoutExtension().Substring(5), number) Then
                        ApplyCdText(file, cdText, number - 1)
                    End If
                Next
                ' Tag changes are pushed to the UI through InvokeOnUi, because the event may
                ' arrive on a non-UI thread.
                Program.InvokeOnUi(New MethodInvoker(Sub() Program.UpdateTracks(tracks, TagCode.None, False)))
                Return
            End If
            ' The thread is created as a background thread so it cannot keep the process alive;
            ' its state is the tracks and drive packed into an object array.
            _lookupThread = New Thread(AddressOf LookupOnline) With {.IsBackground = True}
            _lookupThread.Start(New Object() {tracks, drive})
        End If
    End Sub

    ''' <summary>
    ''' Unpacks the tracks and drive from the array built in OnTracksLoaded. The outer catch ends
    ''' the thread silently on any failure, including a cast error or a failed album fetch.
    ''' </summary>
    Private Shared Sub LookupOnline(state As Object)
        Dim album As TrackEntry2
        Dim i As Integer
        Try
            Dim results As List(Of ArtSearchService.AlbumSearchResult)
            Dim file As MediaFile
            Dim args As Object() = CType(state, Object())
            Dim tracks As MediaFile() = CType(args(0), MediaFile())
            Dim drive As CdDrive = CType(args(1), CdDrive)
            results = New List(Of ArtSearchService.AlbumSearchResult)()
            Try
                ' Queries MusicBrainz with drive.GetDiscGenre() first. Only when that yields
                ' nothing, or throws, is FreeDb queried with drive.GetDiscTitle().
                results = ArtSearchService.Lookup.FindAlbums(ArtworkSourceKind.MusicBrainz, drive.GetDiscGenre())
            Catch ex As Exception
            End Try
            If results.Count = 0 Then
                Try
                    results = ArtSearchService.Lookup.FindAlbums(ArtworkSourceKind.FreeDb, drive.GetDiscTitle())
                Catch ex As Exception
                End Try
            End If
            If results.Count > 0 Then
                ' Uses only the first search result.
                album = ArtSearchService.Lookup.GetAlbum(results(0))
                For i = 0 To tracks.Length - 1
                    file = tracks(i)
                    file.SetTagValue(TagCode.Artist, album.Artist)
                    file.SetTagValue(TagCode.Album, album.Title)
                    file.SetTagValue(TagCode.Year, album.Album)
                    file.SetTagValue(TagCode.Genre, album.Comment)
                    ' Titles are assigned by position and skipped for tracks beyond the album's
                    ' entry list, while album-level tags still go to every track.
                    If i < album.Entries.Count Then
                        file.SetTagValue(TagCode.Title, album.Entries(i).Title)
                    End If
                Next
                Program.InvokeOnUi(New MethodInvoker(Sub() Program.UpdateTracks(tracks, TagCode.None, False)))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Entry-level artist is preferred over the album artist, while album-level composer and genre
    ''' are preferred over the entry's own values.
    ''' </summary>
    Private Shared Sub ApplyCdText(file As MediaFile, album As TrackEntry2, index As Integer)
        Dim entry As TrackEntry = album.Entries(index)
        file.SetTagValue(TagCode.Title, entry.Title)
        file.SetTagValue(TagCode.Album, album.Title)
        file.SetTagValue(TagCode.AlbumArtist, album.Artist)
        If String.IsNullOrEmpty(entry.Artist) Then
            file.SetTagValue(TagCode.Artist, album.Artist)
        Else
            file.SetTagValue(TagCode.Artist, entry.Artist)
        End If
        If Not String.IsNullOrEmpty(album.Composer) Then
            file.SetTagValue(TagCode.Composer, album.Composer)
        Else
            file.SetTagValue(TagCode.Composer, entry.GetTagValue(TagCode.Composer))
        End If
        If Not String.IsNullOrEmpty(album.Comment) Then
            file.SetTagValue(TagCode.Genre, album.Comment)
        Else
            file.SetTagValue(TagCode.Genre, entry.GetTagValue(TagCode.Genre))
        End If
        file.SetTagValue(TagCode.Lyricist, entry.GetTagValue(TagCode.Lyricist))
    End Sub

End Class
