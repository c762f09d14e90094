' Keeps an undo history of tag edits as groups of files. Each file's pre-edit tags are serialized
' into one shared temp file, and the group stores the path and byte offset. PushUndoGroup opens a
' group and returns its index. SaveUndoRecord appends snapshots in the background into the group
' given by the record's tracker index. ConfirmUndo asks the user, then RestoreUndoGroup reads the
' snapshots back and queues tag writes. It then truncates the file and drops that group and every
' later one. The group list and temp file are accessed under a lock on _undoGroups.
Imports System.IO
Imports MusicBee.Media

Friend NotInheritable Class UndoHistory
    ''' <summary>
    ''' Created on first use and reused afterwards; every group appends to this one file.
    ''' </summary>
    Private Shared _tempFile As FilePath2
    Public Shared ReadOnly _undoGroups As New List(Of FileBatch)
    Private Shared ReadOnly _serializer As New TagSerializer

    Private Shared Function GetTempFile() As FilePath2
        If _tempFile.IsEmpty() Then
            _tempFile = TempFiles.CreateTempFile(".tmp")
        End If
        Return _tempFile
    End Function

    ''' <summary>
    ''' Returns the newest group that has entries, as index and label, skipping empty groups.
    ''' Returns (-1, Nothing) when there is none.
    ''' </summary>
    Public Shared Function GetLatestUndoGroup() As KeyValuePair(Of Integer, String)
        SyncLock _undoGroups
            For index As Integer = _undoGroups.Count - 1 To 0 Step -1
                Dim batch As FileBatch = _undoGroups(index)
                If batch.PendingFiles.Count <> 0 Then
                    Dim name As String = batch.BatchName
                    ' Label is "name - " followed by the formatted count; a null or empty name
                    ' gives just the count.
                    Return New KeyValuePair(Of Integer, String)(index, If(String.IsNullOrEmpty(name), "", name & " - ") & TextUtilities.FormatCount(CType(0, CountKind), batch.PendingFiles.Count))
                End If
            Next
        End SyncLock
        Return New KeyValuePair(Of Integer, String)(-1, Nothing)
    End Function

    Public Shared Function PushUndoGroup(name As String) As Integer
        SyncLock _undoGroups
            _undoGroups.Add(New FileBatch(name))
            Return _undoGroups.Count - 1
        End SyncLock
    End Function

    Public Shared Sub SaveUndoRecord(record As TagChangeRecord)
        ' Only playable tracks are recorded.
        If record._currentTrack.IsPlayable() Then
            Try
                Dim track As MediaFile = Nothing
                ' Prefers the snapshot taken when the record was built. Otherwise it falls back to
                ' the library copy, cloned so the background write is not affected by later edits.
                If record._savedTrack IsNot Nothing Then
                    track = record._savedTrack
                Else
                    If Not TrackLibrary.TryGetTrack(record._currentTrack.Path, track) Then
                        Return
                    End If
                    If track IsNot record._currentTrack Then
                        track = track.Clone()
                    Else
                        ' When the library holds the edited instance itself, a fresh MediaFile is
                        ' built from the path instead of cloning it.
                        track = New MediaFile(record._currentTrack.Path)
                    End If
                End If
                track.SetTagValue(CType(75, TagCode), track.aega().ToString())
                ' Serialization runs on a background task. Exceptions both here and in the task
                ' are swallowed, so a failed snapshot is simply not recorded.
                Task.Factory.StartNew(Sub()
                                          Try
                                              track.aejn()
                                              SyncLock _undoGroups
                                                  Using stream As FileStream = FileServices.FileServices.FileService.yqk(GetTempFile(), FileMode.Append, FileAccess.Write, FileShare.None, 4096, False)
                                                      Using writer As New BinaryWriter(stream)
                                                          ' Position is taken before writing. Since the stream
                                                          ' appends, it is the start offset of this snapshot.
                                                          Dim position As Long = stream.Position
                                                          _serializer.WriteTags(writer, track)
                                                          ' With no tracker the index is -1, the lookup throws
                                                          ' and the catch drops the entry.
                                                          _undoGroups(record.GetTrackerIndex()).PendingFiles.Add(New KeyValuePair(Of FilePath2, Long)(track.Path, position))
                                                      End Using
                                                  End Using
                                              End SyncLock
                                          Catch ex As Exception
                                          End Try
                                      End Sub)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Shared Sub ConfirmUndo()
        Dim latest As KeyValuePair(Of Integer, String) = GetLatestUndoGroup()
        Dim index As Integer = latest.Key
        ' No is the default button, so Yes must be chosen explicitly.
        If index <> -1 AndAlso MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation, String.Format(Localiser.GetText("Main.msg.CUndoTag", "CONFIRMATION: Undo tag changes: {0}"), latest.Value), MessageBoxButtons.YesNo, DialogResult.No) = DialogResult.Yes Then
            RestoreUndoGroup(index)
        End If
    End Sub

    Public Shared Sub RestoreUndoGroup(groupIndex As Integer)
        Dim files As List(Of KeyValuePair(Of FilePath2, Long))
        Dim restoredTracks As New List(Of MediaFile)
        ' The lock is held across reading, queuing, truncating and removal so no snapshot is
        ' appended in between.
        SyncLock _undoGroups
            files = _undoGroups(groupIndex).PendingFiles
            If files.Count > 0 Then
                Try
                    Dim records As New List(Of TagChangeRecord)
                    Using stream As FileStream = FileServices.FileServices.FileService.yqj(GetTempFile(), FileShare.Read, FileOptions.SequentialScan, False)
                        Using reader As New BinaryReader(stream)
                            For index As Integer = 0 To files.Count - 1
                                ' Library track cloned; saved tags are then applied on top of the
                                ' clone.
                                Dim track As MediaFile = TrackLibrary.GetTrack(files(index).Key).Clone()
                                restoredTracks.Add(track)
                                Dim savedTrack As New MediaFile()
                                ' Jumps to each entry's recorded offset, since entries from
                                ' different groups can interleave.
                                stream.Seek(files(index).Value, SeekOrigin.Begin)
                                _serializer.ReadTrack(reader, savedTrack)
                                savedTrack.aegb(CInt(savedTrack.GetTagValue(TagCode.Rating)))
                                ' Carries the current artwork into the snapshot before applying
                                ' it.
                                savedTrack.Artwork = track.Artwork
                                track.ApplyFrom(savedTrack)
                                records.Add(New TagChangeRecord(track, Nothing, Nothing))
                            Next
                        End Using
                    End Using
                    TrackLibrary.QueueTagWrites(records)
                    Using truncateStream As FileStream = FileServices.FileServices.FileService.yqk(GetTempFile(), FileMode.Open, FileAccess.Write, FileShare.None, 4096, False)
                        ' Cuts the file at this group's first offset, which discards its
                        ' snapshots. For example, a first offset of 1200 in a 5000-byte file
                        ' leaves 1200 bytes.
                        truncateStream.SetLength(files(0).Value)
                    End Using
                    ' Removes this group and all later ones. With five groups, restoring index 2
                    ' removes groups 2, 3 and 4.
                    _undoGroups.RemoveRange(groupIndex, _undoGroups.Count - groupIndex)
                Catch ex As Exception
                    ' On failure the list is cleared, so the update and status report cover zero
                    ' files.
                    restoredTracks.Clear()
                    ErrorLog.ShowStartupError(ex, Nothing)
                End Try
            End If
        End SyncLock
        ' Runs after releasing the lock.
        Program.UpdateTracks(restoredTracks, TagCode.None, False)
        StatusReporter.ikj(TextUtilities.FilesUpdatedMessage(restoredTracks.Count, 0))
    End Sub

    ''' <summary>
    ''' StoreBase subclass used here only to write and read tag snapshots.
    ''' </summary>
    Private NotInheritable Class TagSerializer
        Inherits TrackLibrary.StoreBase

        Public Sub New()
            MyBase.New(0)
            wau = True
        End Sub
    End Class
End Class
