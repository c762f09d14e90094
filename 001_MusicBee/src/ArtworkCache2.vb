' Keeps a map from artwork file paths to small per-image records and stores it in a binary file.
' Each record holds a byte checksum, the detected image format, the byte length, the size and the
' modification time. The constructor loads the file, UpdateEntry and Remove change entries under
' SaveLock and set IsDirty, and Save writes the whole map back on a background task. The first
' Save of each instance also drops entries that no longer match the artwork of any audio track in
' the library, and Sentinel makes this prune run once.
Imports System.IO

Friend NotInheritable Class ArtworkCache2

    ''' <summary>
    ''' Set by UpdateEntry, Remove and Clear; Save resets it after a successful write.
    ''' </summary>
    Public IsDirty As Boolean = False
    ''' <summary>
    ''' False until the first Save has pruned the map, which also forces that first Save to run even
    ''' when nothing changed.
    ''' </summary>
    Private Sentinel As Boolean = False
    ''' <summary>
    ''' Keys are compared by PathComparer2. A track whose artwork path comes back empty is keyed by
    ''' the track path followed by "#0#" (see Save).
    ''' </summary>
    Private ReadOnly mappings As Dictionary(Of FilePath2, WindowSizeRecord) = New Dictionary(Of FilePath2, WindowSizeRecord)(521, PathComparer2.Instance)
    Private ReadOnly StorageFile As FilePath2
    Private ReadOnly SaveLock As New Object()

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal fileName As FilePath2)

        StorageFile = fileName

        Try
            ' Reading stops at the first failure, and the empty catch keeps the records read so
            ' far, so a truncated or unreadable file yields a partial or empty cache instead of an
            ' exception.
            Using f As FileStream = FileServices.FileServices.FileService.yqj(fileName, FileShare.Read, FileOptions.SequentialScan, True)
                If f IsNot Nothing Then

                    Using bw As New BinaryReader(f)

                        ' The leading format number is read and ignored; Save writes 1 here.
                        bw.ReadInt32()
                        ' Record count, followed by that many records in the same field order that
                        ' Save writes them.
                        Dim i = bw.ReadInt32()
                        For b = 0 To i - 1

                            Dim path As New FilePath2(bw.ReadString())
                            Dim record As New WindowSizeRecord
                            record.Id = bw.ReadInt32()
                            record.Status = CType(bw.ReadByte(), ArtworkFormat)
                            record.Priority = bw.ReadInt32()
                            record.PackedSize = bw.ReadUInt32()
                            ' Stored with DateTime.ToBinary, so FromBinary restores the DateTime
                            ' kind as well as the ticks.
                            record.Timestamp = DateTime.FromBinary(bw.ReadInt64())
                            mappings(path) = record

                            ' Each record ends with an Int16 length followed by that many extra
                            ' bytes, which are skipped here; Save always writes a length of 0, so
                            ' nothing follows it.
                            Dim lenHdrSize As Short = bw.ReadInt16()
                            Do Until lenHdrSize <= 0
                                bw.ReadByte()
                                lenHdrSize -= 1S
                            Loop
                        Next

                    End Using
                End If

            End Using
        Catch ex As Exception
        End Try
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub Save()

        ' Runs when there are unsaved changes, or before the first prune even if nothing changed;
        ' later calls with IsDirty False do nothing.
        If IsDirty OrElse Not Sentinel Then
            Task.Factory.StartNew(Sub()

                                      Try
                                          ' SaveLock serialises overlapping saves against each
                                          ' other and against UpdateEntry and Remove.
                                          SyncLock SaveLock
                                          If Not Sentinel Then

                                              Dim lookup As HashSet(Of FilePath2)
                                              ' Set before the prune, so later saves skip it even
                                              ' if the prune throws.
                                              Sentinel = True
                                              TrackLibrary.ForEachTrack(Sub(tracks As ICollection(Of MediaFile))
                                                                            Dim found As New HashSet(Of FilePath2)(PathComparer2.Instance)
                                                                            Dim artworkPath As FilePath2

                                                                            For Each track In tracks
                                                                                ' Only tracks with an audio category whose alxw() is
                                                                                ' above zero contribute a key.
                                                                                If track.HasAudioCategory() AndAlso track.Artwork.alxw() > 0 Then
                                                                                    artworkPath = track.Artwork(0).GetPathFor(track)
                                                                                    ' An empty path from GetPathFor is replaced by the
                                                                                    ' track path plus "#0#", which matches the key form
                                                                                    ' used for such entries.
                                                                                    If artworkPath.IsEmpty() Then
                                                                                        found.Add(CType(track.Path & "#0#", FilePath2))
                                                                                    Else
                                                                                        found.Add(artworkPath)
                                                                                    End If
                                                                                End If
                                                                            Next

                                                                            ' The set is rebuilt in each callback, and only the
                                                                            ' last one assigned is used by the prune below.
                                                                            lookup = found
                                                                        End Sub)

                                              ' ----
                                              Dim keys As FilePath2() = New FilePath2(mappings.Count - 1) {}
                                              ' The keys are copied first because Remove changes
                                              ' the dictionary, which would break a direct
                                              ' enumeration of mappings.Keys.
                                              mappings.Keys.CopyTo(keys, 0)

                                              For Each key As String In keys

                                                  If Not lookup.Contains(CType(key, FilePath2)) Then
                                                      ' Remove takes SaveLock again, but SyncLock is
                                                      ' re-entrant on the same thread, so this does not
                                                      ' block.
                                                      Remove(CType(key, FilePath2))
                                                  End If
                                              Next
                                          End If

                                          Using f As FileStream = FileServices.FileServices.FileService.yqk(StorageFile, FileMode.Create, FileAccess.Write, FileShare.None, 65536, True)
                                              If f IsNot Nothing Then

                                                  Using bw As New BinaryWriter(f)
                                                      ' Format number, then the count, then one record per
                                                      ' entry, in the order the constructor reads them.
                                                      bw.Write(1)
                                                      bw.Write(mappings.Count)
                                                      For Each mapping In mappings
                                                          bw.Write(CType(mapping.Key, String))
                                                          bw.Write(mapping.Value.Id)
                                                          bw.Write(CByte(mapping.Value.Status))
                                                          bw.Write(mapping.Value.Priority)
                                                          bw.Write(mapping.Value.PackedSize)
                                                          bw.Write(mapping.Value.Timestamp.ToBinary())
                                                          bw.Write(CType(0, Short)) ' header length, set to 0 as we do not yet use headers
                                                      Next

                                                      ' Flush(True) pushes the data through to disk before
                                                      ' the stream is closed.
                                                      f.Flush(True)
                                                  End Using
                                              End If
                                          End Using

                                          ' Cleared only after the file is written; an exception
                                          ' skips this line, so IsDirty stays True and the next
                                          ' Save tries again.
                                          Me.IsDirty = False
                                          End SyncLock
                                      Catch ex As Exception

                                      End Try
                                  End Sub)
        End If
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Public Function TryGetEntry(ByVal path As FilePath2, ByRef value As WindowSizeRecord) As Boolean
        ' Reads without SaveLock; it returns False and leaves value at its default when the path
        ' has no entry.
        Return mappings.TryGetValue(path, value)
    End Function

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub Clear()

        ' An already empty map is left alone, so it is not marked dirty for nothing.
        If mappings.Count > 0 Then
            Me.IsDirty = True
            mappings.Clear()
        End If
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub UpdateEntry(ByVal file As FilePath2, ByVal artwork As ByteBuffer, ByVal modified As Date)

        Dim bm As WindowSizeRecord = New WindowSizeRecord
        ' Upper index of the checksum loop, so at most the first 2049 bytes are summed. For
        ' example, length 100 gives 99 and sums all 100 bytes, length 5000 gives 2048 and sums
        ' bytes 0 to 2048, and length 0 gives -1, so the loop does not run.
        Dim size As Integer = If(artwork.Length > 2048, 2048, artwork.Length - 1)
        Dim byteSize As Integer = 0

        For i = 0 To size

            byteSize += artwork.Data(i)
        Next
        ' Id holds the plain byte sum; for example, bytes 1, 2 and 3 give 6.
        bm.Id = byteSize

        ' Empty artwork gets only the Empty status and the Id; the other fields keep their
        ' defaults.
        If artwork.IsEmpty() Then
            bm.Status = ArtworkFormat.Empty

        Else
            bm.Status = ImageLoader.fac(artwork)
            bm.SetSize(ImageLoader.fad(artwork, True))
            bm.Priority = artwork.Length
            bm.Timestamp = modified

            ' When ImageLoader.fac yields Unknown, the lower-cased file extension decides the
            ' format instead; an extension not listed keeps Unknown.
            If bm.Status = ArtworkFormat.Unknown Then
                Dim ext As String = file.GetExtension().ToLower()

                Select Case ext

                    Case ".png"
                        bm.Status = ArtworkFormat.Png

                    Case ".jpg", ".jpeg", ".jpe", ".jfif", ".jif"
                        bm.Status = ArtworkFormat.Jpeg

                    Case ".bmp"
                        bm.Status = ArtworkFormat.Bmp

                    Case ".gif"
                        bm.Status = ArtworkFormat.Gif
                End Select
            End If
        End If

        ' Replaces any existing record for the same path.
        SyncLock SaveLock
            mappings(file) = bm
            Me.IsDirty = True
        End SyncLock
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub Remove(ByVal path As FilePath2)
        SyncLock SaveLock
            ' IsDirty changes only when an entry was actually removed.
            If mappings.Remove(path) Then
                Me.IsDirty = True
            End If
        End SyncLock
    End Sub

End Class
