' Keeps a persistent log of played tracks. RecordTrack queues entries in memory, Save and its
' variants merge that queue into a binary data file, and LoadTracks turns the merged entries back
' into MediaFile objects. Each entry is identified by a key: the track path, with a NUL and the
' track number appended for cue-sheet tracks, or with '#'-joined title and artist appended for
' streams. SaveTracks must rebuild keys in these same formats for removals to match. The pending
' list and the data file are shared state guarded by SyncRoot, and ReadEntries is the single point
' where file entries are overridden by pending ones with the same key.
Friend NotInheritable Partial Class ActivityLog

    Private Shared DataFile As FilePath2 = TempFiles.ResolveFile(AppEnvironment.DataFolder, "ActivityLog.dat")

    Private Shared ReadOnly SyncRoot As New Object
    ''' <summary>
    ''' Holds entries recorded since the last save; ReadEntries overlays them on the file contents
    ''' and Save clears them once written.
    ''' </summary>
    Private Shared ReadOnly PendingEntries As New List(Of LogEntry)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Chooses the entry kind and key. Local non-cue files use the path, and cue tracks append
    ''' Chr(0) and the track number. Streams append "#title#artist" and carry the Album tag as
    ''' origin, and other URLs keep the path with the Origin tag.
    ''' </summary>
    Public Shared Sub RecordTrack(file As MediaFile)
        If file.Path.GetPathKind() <> FileKind2.Url Then
            If Not file.IsCueBacked() Then
                AddEntry(EntryKind.File, file, FilePath2.Empty, file.Path)
            Else
                AddEntry(EntryKind.CueTrack, file, FilePath2.Empty, New FilePath2(file.Path.GetRaw() & Chr(0) & file.GetTagValue(MusicBee.Media.TagCode.TrackNo)))
            End If
        ElseIf file.IsStream() Then
            AddEntry(EntryKind.Stream, file, CType(file.GetTagValue(MusicBee.Media.TagCode.Album), FilePath2), New FilePath2(file.Path.GetRaw() & "#" & file.GetTagValue(MusicBee.Media.TagCode.Title) & "#" & file.GetTagValue(MusicBee.Media.TagCode.Artist)))
        Else
            AddEntry(EntryKind.Remote, file, CType(file.GetTagValue(MusicBee.Media.TagCode.Origin), FilePath2), file.Path)
        End If
    End Sub


    Private Shared Sub AddEntry(kind As EntryKind, file As MediaFile, origin As FilePath2, key As FilePath2)
        SyncLock SyncRoot
            ' The timestamp is UTC, and only Artist and Title are copied from the file into the
            ' entry.
            PendingEntries.Add(New LogEntry(DateTime.UtcNow, kind, file.GetTagValue(MusicBee.Media.TagCode.Artist), file.GetTagValue(MusicBee.Media.TagCode.Title), origin, key))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rebuilds playable items from every merged entry. File and Remote entries whose key is in the
    ''' library return the library track as is. Other entries are reconstructed from the stored
    ''' tags, with Added set and AddedTime taken from the log timestamp.
    ''' </summary>
    Public Shared Function LoadTracks() As List(Of MediaFile)

        ' Taken once, so every File or CueTrack entry is checked against the same readiness
        ' snapshot.
        Dim readiness As Dictionary(Of String, Boolean) = DeviceRegistry.GetDriveReadiness()

        Dim r As New List(Of MediaFile)

        For Each entry As LogEntry In ReadEntries()
            ' A failure on one entry is swallowed so the remaining entries still load.
            Try

                Dim key As FilePath2 = entry.Key

                Dim file As MediaFile = Nothing

                If entry.IsFileEntry() AndAlso TrackLibrary.IsAvailable(key) Then

                    file = TrackLibrary.GetTrack(key)

                Else

                    ' Entries not served from the library are skipped when they have neither title
                    ' nor artist.
                    If String.IsNullOrEmpty(entry.Title) AndAlso String.IsNullOrEmpty(entry.Artist) Then Continue For

                    Select Case entry.Kind
                        Case EntryKind.Remote
                            file = New MediaFile With {.Path = key}

                            file.SetTagValue(MusicBee.Media.TagCode.Title, entry.Title)
                            file.SetTagValue(MusicBee.Media.TagCode.Artist, entry.Artist)
                            file.SetTagValue(MusicBee.Media.TagCode.Origin, CStr(entry.Origin))

                        Case EntryKind.Stream
                            ' parts(0) is the stream URL; any further parts are the title and
                            ' artist appended when the entry was recorded.
                            Dim parts As String() = key.GetRaw().Split("#"c)

                            file = New MediaFile With {.Path = New FilePath2(parts(0)), .LoadState = LoadState.Pending, .Duration = CType(-1, Duration)}

                            ' A key without '#' has only one part and gets no FileKind tag.
                            If parts.Length > 1 Then file.SetTagValue(MusicBee.Media.TagCode.FileKind, "Radio Stream")

                            file.SetTagValue(MusicBee.Media.TagCode.Title, entry.Title)
                            file.SetTagValue(MusicBee.Media.TagCode.Artist, entry.Artist)
                            file.SetTagValue(MusicBee.Media.TagCode.Origin, CStr(entry.Origin))

                        Case EntryKind.File, EntryKind.CueTrack
                            ' Entries whose path is not reachable under the readiness snapshot are
                            ' left out.
                            If Not DeviceRegistry.IsPathReachable(key, readiness) Then Continue For

                            If entry.Kind <> EntryKind.CueTrack Then
                                file = New MediaFile()
                            Else
                                ' Splits the base path from the track number. For example,
                                ' "D:\x.cue" & NUL & "4" gives base D:\x.cue and track 4, loaded
                                ' as zero-based index 3; a missing, unparsable or non-positive
                                ' number skips the entry.
                                Dim cueParts As String() = key.GetRaw().Split(Chr(0))
                                key = New FilePath2(cueParts(0))
                                Dim trackNo As Integer
                                If cueParts.Length = 1 OrElse Not Integer.TryParse(cueParts(1), trackNo) OrElse trackNo <= 0 Then Continue For
                                file = CueSheetCache.GetCueTrackFile(TrackLibrary.GetTrack(key), trackNo - 1).Clone()
                                ' The clone has its FileCueSheet tag cleared, and its Path is then
                                ' set to the base path below.
                                file.SetTagValue(MusicBee.Media.TagCode.FileCueSheet, "")
                            End If

                            file.Path = key
                            file.SetTagValue(MusicBee.Media.TagCode.Artist, entry.Artist)
                            file.SetTagValue(MusicBee.Media.TagCode.Title, entry.Title)

                    End Select

                    If file IsNot Nothing Then
                        file.Added = 1
                        file.AddedTime = entry.Timestamp
                    End If
                End If

                If file IsNot Nothing Then r.Add(file)

            Catch
            End Try
        Next


        Return r
    End Function


    ''' <summary>
    ''' Merges the data file with pending entries into one entry per key under PathComparer2, with
    ''' later entries replacing earlier ones. The layout is an Int32 header, then records made of a
    ''' kind byte, an Int64 binary timestamp and strings, ending with a 0 kind byte.
    ''' </summary>
    Private Shared Function ReadEntries() As LogEntry()
        Dim map As Dictionary(Of FilePath2, LogEntry) = New Dictionary(Of FilePath2, LogEntry)(PathComparer2.Instance)
        SyncLock SyncRoot
            Try
                ' A Nothing stream is treated as an empty log.
                Using fs As IO.FileStream = FileServices.FileServices.FileService.OpenReadStream(DataFile, IO.FileShare.Read, IO.FileOptions.SequentialScan, True)
                    If Not fs Is Nothing Then

                        Using r As New IO.BinaryReader(fs)
                            ' The header value is not checked; Save writes 1.
                            r.ReadInt32()

                            Dim kind As EntryKind

                            ' A file lacking the 0 terminator ends in an EndOfStreamException,
                            ' which is logged while the entries read before it are kept.
                            While True
                                kind = CType(r.ReadByte(), EntryKind)
                                If CByte(kind) = 0 Then Exit While

                                Dim entry As New LogEntry() With {.Kind = kind, .Timestamp = DateTime.FromBinary(r.ReadInt64())}

                                Select Case CByte(kind)
                                    Case CByte(EntryKind.Remote), CByte(EntryKind.Stream)
                                        entry.Artist = r.ReadString()
                                        entry.Title = r.ReadString()
                                        entry.Origin = New FilePath2(r.ReadString())
                                        entry.Key = New FilePath2(r.ReadString())
                                        If kind = EntryKind.Stream Then
                                            Dim s() As String = entry.Key.GetRaw().Split("#"c)
                                            ' Stream keys are cut to their first three '#'
                                            ' segments, so "url#t#a#x" becomes "url#t#a" and maps
                                            ' to the same entry.
                                            If s.Length > 2 Then
                                                entry.Key = New FilePath2(s(0) & "#" & s(1) & "#" & s(2))
                                            End If
                                        End If

                                    Case CByte(EntryKind.File), CByte(EntryKind.CueTrack)
                                        entry.Artist = r.ReadString()
                                        entry.Title = r.ReadString()
                                        entry.Key = New FilePath2(r.ReadString())

                                    ' Legacy and Obsolete records are read past to keep the reader
                                    ' aligned but never reach the map, so the next Save drops
                                    ' them.
                                    Case CByte(EntryKind.Legacy)
                                        r.ReadString()
                                        r.ReadString()
                                        r.ReadString()
                                        r.ReadString()
                                        r.ReadString()
                                        Continue While

                                    Case CByte(EntryKind.Obsolete)
                                        r.ReadString()
                                        Continue While
                                End Select

                                map(entry.Key) = entry
                            End While
                        End Using
                    End If
                End Using
            Catch ex As Exception
                ErrorLog.WriteExceptionToLog(ex)
            End Try


            ' Pending entries are applied last, so a newer play of the same key overrides the
            ' stored one.
            For Each i As LogEntry In PendingEntries
                map(i.Key) = i
            Next
        End SyncLock


        Dim a(map.Count - 1) As LogEntry : map.Values.CopyTo(a, 0)

        Return a
    End Function

    ''' <summary>
    ''' Writes only when something has been recorded since the last save.
    ''' </summary>
    Public Shared Sub Save()
        If PendingEntries.Count > 0 Then Save(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Rewrites the whole log, removing entries whose key or cue base path is in ss and replacing
    ''' keys found in renames. SyncRoot is held from read to write, so AddEntry cannot add an entry
    ''' that the Clear below would discard. The lock is reentrant, so ReadEntries can take it again.
    ''' </summary>
    Private Shared Sub Save(ss() As FilePath2, renames As Dictionary(Of FilePath2, FilePath2))
        Try
            ' BinarySearch below needs ss sorted with the same comparer.
            If ss IsNot Nothing Then Array.Sort(Of FilePath2)(ss, PathComparer2.Instance)
            Dim i% = 0
            Dim source As FilePath2
            Dim result As LogEntry() = Nothing
            Dim exclude As Boolean
            Dim idx%
            SyncLock ActivityLog.SyncRoot
                result = ActivityLog.ReadEntries()
                ' FileMode.Create truncates the file, so every entry to keep must already be in
                ' result. Any failure is logged by the outer Catch.
                Using fs As IO.FileStream = FileServices.FileServices.FileService.OpenWriteStream(ActivityLog.DataFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536, False)
                    Using r As New IO.BinaryWriter(fs)
                        r.Write(1)
                        For i = 0 To result.Length - 1
                            exclude = False
                            If ss IsNot Nothing Then
                                source = result(i).Key
                                If Array.BinarySearch(Of FilePath2)(ss, source, PathComparer2.Instance) >= 0 Then
                                    exclude = True
                                ElseIf source.GetRaw().Length > 3 Then
                                    idx = source.GetRaw().IndexOf(Chr(0), source.GetRaw().Length - 3)
                                    If idx <> -1 Then
                                        source = CType(source.GetRaw().Substring(0, idx), FilePath2)
                                        If Array.BinarySearch(Of FilePath2)(ss, source, PathComparer2.Instance) >= 0 Then exclude = True
                                    End If
                                End If
                            End If
                            If Not exclude Then
                                Dim to1 As FilePath2
                                ' Renames are looked up by the entry's full key, suffix included.
                                If Not renames Is Nothing AndAlso renames.TryGetValue(result(i).Key, to1) Then result(i).Key = to1
                                ActivityLog.WriteEntry(r, result(i))
                            End If
                        Next
                        ' Writes the terminator that ReadEntries stops on.
                        r.Write(CByte(0))
                        ' Pending entries are now in the file, so they are cleared while still
                        ' under the lock.
                        ActivityLog.PendingEntries.Clear()
                        NativeClipHelpers.FlushFileStream(fs)
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Field order must match ReadEntries, and Origin is written only for Remote and Stream.
    ''' Entries of any other kind write nothing.
    ''' </summary>
    Private Shared Sub WriteEntry(w As IO.BinaryWriter, item As LogEntry)
        Select Case item.Kind
            Case EntryKind.Remote, EntryKind.Stream
                w.Write(CByte(item.Kind))
                w.Write(item.Timestamp.ToBinary())
                w.Write(item.Artist)
                w.Write(item.Title)
                w.Write(item.Origin.ToString)
                w.Write(item.Key.ToString)
            Case EntryKind.File, EntryKind.CueTrack
                w.Write(CByte(item.Kind))
                w.Write(item.Timestamp.ToBinary())
                w.Write(item.Artist)
                w.Write(item.Title)
                w.Write(item.Key.ToString)
        End Select
    End Sub

    ''' <summary>
    ''' Builds a rename map, where a later pair for the same source wins, and rewrites the log. An
    ''' empty list leaves the file untouched.
    ''' </summary>
    Public Shared Sub SaveRemapped(items As List(Of KeyValuePair(Of FilePath2, FilePath2)))
        If items.Count > 0 Then
            Dim map As Dictionary(Of FilePath2, FilePath2) = New Dictionary(Of FilePath2, FilePath2)(PathComparer2.Instance)
            For Each i As KeyValuePair(Of FilePath2, FilePath2) In items
                map(i.Key) = i.Value
            Next
            ActivityLog.Save(Nothing, map)
        End If
    End Sub

    ''' <summary>
    ''' Removes the log entries for the given files, building each key in the cue, stream or
    ''' plain-path format used when recording. An empty list still rewrites the file with nothing
    ''' removed.
    ''' </summary>
    Public Shared Sub SaveTracks(files As List(Of MediaFile))

        Dim keys() As FilePath2 = New FilePath2(files.Count - 1) {}

        For i As Integer = 0 To files.Count - 1
            Dim item As MediaFile = files(i)

            If item.IsCueBacked() Then
                keys(i) = New FilePath2(item.Path.GetRaw() & Chr(0) & item.GetTagValue(MusicBee.Media.TagCode.TrackNo))

            ElseIf item.IsStream() Then
                keys(i) = New FilePath2(item.Path.GetRaw() & "#" & item.GetTagValue(MusicBee.Media.TagCode.Title) & "#" & item.GetTagValue(MusicBee.Media.TagCode.Artist))

            Else
                keys(i) = item.Path
            End If
        Next
        ActivityLog.Save(keys, Nothing)
    End Sub

    Private NotInheritable Class LogEntry
        Public Timestamp As Date
        Public Kind As EntryKind
        Public Key As FilePath2
        Public Artist As String
        Public Title As String
        Public Origin As FilePath2

        Public Sub New()
        End Sub

        Public Sub New(time As DateTime, entryKind As EntryKind, artistName As String, titleName As String, originPath As FilePath2, keyPath As FilePath2)
            Me.Timestamp = time
            Me.Kind = entryKind
            Me.Artist = artistName
            Me.Title = titleName
            Me.Origin = originPath
            Me.Key = keyPath
        End Sub
        ''' <summary>
        ''' True for kinds whose key is a plain path, which LoadTracks looks up in the library;
        ''' CueTrack and Stream keys carry suffixes.
        ''' </summary>
        Public Function IsFileEntry() As Boolean
            Return Me.Kind = EntryKind.File OrElse Me.Kind = EntryKind.Remote
        End Function
    End Class
End Class
