' Keeps a list of bookmarked tracks, each a file path, a note and start and end positions, in two
' parallel collections. tracks holds the entries saved to bookmarks.dat, and bookmarks holds a
' MediaFile built from the entry at the same index. Every public method takes bookmarksSync, and
' all but IsEditing and EndEdit load the file on first use. Add opens an edit by remembering the
' new entry's index, and EndEdit closes it with an end time. Each change is written back at once
' through SaveImpl.
Imports System.IO
Imports MusicBee.Media

' Stores bookmarked tracks with their playback start and end positions and persists them in bookmarks.dat.
Friend NotInheritable Class BookmarkStore
    ''' <summary>
    ''' Nothing until LoadImpl runs. The shown methods never remove an entry in memory, only blank
    ''' its path, so index i here and in bookmarks keeps naming the same bookmark.
    ''' </summary>
    Private Shared tracks As BookmarkEntry() = Nothing
    Private Shared ReadOnly bookmarks As New List(Of MediaFile)
    ''' <summary>
    ''' Index of the entry created by the last Add, or -1 when no edit is open. EndEdit reads it and
    ''' resets it.
    ''' </summary>
    Private Shared indexRemembered As Integer = -1
    Private Shared ReadOnly bookmarksSync As New Object


    ''' <summary>
    ''' Reads a leading Int32 that is skipped and an Int32 count. Then, for each entry, it reads a
    ''' path string, a note string and start and end positions as Int32 milliseconds, which is the
    ''' layout SaveImpl writes. A missing file leaves an empty array, and read errors are swallowed.
    ''' </summary>
    Private Shared Sub LoadImpl()

        Dim f As FilePath2 = TempFiles.ResolveFile(AppEnvironment.adin, "bookmarks.dat")
        Try

            If Not FileServices.FileServices.FileService.ypv(f) Then
                tracks = {}
                Return
            End If

            Using fs As FileStream = FileServices.FileServices.FileService.yqj(f, FileShare.Read, FileOptions.SequentialScan, False), r As BinaryReader = New BinaryReader(fs)
                r.ReadInt32()

                Dim count As Integer = r.ReadInt32
                ReDim tracks(count - 1)

                For i As Integer = 0 To count - 1

                    Dim track As New BookmarkEntry With {.Path = New FilePath2(r.ReadString), _
                        .Note = r.ReadString, .StartPos = New PlaybackTime(r.ReadInt32), .EndPos = New PlaybackTime(r.ReadInt32)}

                    ' The MediaFile is built in the same loop step as the entry, and Nothing is
                    ' added when building fails. This keeps bookmarks and tracks aligned by index.
                    Dim file As MediaFile = Nothing
                    Try
                        file = ToDictionary(track)
                    Catch
                        ' The entry is kept so it is saved again, but it is not listed.
                    End Try
                    bookmarks.Add(file)

                    tracks(i) = track

                Next
            End Using

        Catch
            'just continue
        End Try
    End Sub

    ''' <summary>
    ''' Builds the display MediaFile from the Clone of the library track. Tag 1 gets
    ''' bookmarks.Count, which is the index the result takes, because callers add it right after. An
    ''' empty path gives Nothing.
    ''' </summary>
    Private Shared Function ToDictionary(ByVal item As BookmarkEntry) As MediaFile

        If item.Path.IsEmpty Then
            Return Nothing
        Else

            Dim ret As MediaFile = TrackLibrary.GetTrack(item.Path).Clone

            ret.SetTagValue(CType(1, TagCode), bookmarks.Count.ToString)
            ret.SetTagValue(TagCode.Comment, item.Note)

            If ret.IsCueBacked Then

                Dim i As Integer
                ' For a cue-backed file, a positive track number n selects cue track n-1, so track
                ' 3 maps to index 2. The cue sheet tag is then cleared on the result.
                If Integer.TryParse(ret.GetTagValue(TagCode.TrackNo), i) AndAlso i > 0 Then ret = CueSheetCache.GetCueTrackFile(ret, i - 1)
                ret.SetTagValue(TagCode.FileCueSheet, "")

            End If

            ret.SetTagValue(TagCode.RememberPlaybackPosition, "")
            ' A position of zero or less becomes an empty tag. Otherwise tags 70 and 71 carry the
            ' milliseconds, so a start of 30000 becomes "30000".
            ret.SetTagValue(CType(70, TagCode), If(item.StartPos <= 0, "", item.StartPos._milliseconds.ToString))
            ret.SetTagValue(CType(71, TagCode), If(item.EndPos <= 0, "", item.EndPos._milliseconds.ToString))

            Return ret

        End If

    End Function

    Public Shared Function IsEditing() As Boolean

        SyncLock bookmarksSync
            Return indexRemembered <> -1
        End SyncLock

    End Function


    ''' <summary>
    ''' Returns a new list, leaving out entries whose MediaFile is Nothing or whose path was blanked
    ''' by Remove.
    ''' </summary>
    Public Shared Function GetTracks() As List(Of MediaFile)

        SyncLock bookmarksSync
            If tracks Is Nothing Then LoadImpl()
            Dim ret As New List(Of MediaFile)(bookmarks.Count)
            For Each bookmark As MediaFile In bookmarks
                If bookmark IsNot Nothing AndAlso Not bookmark.Path.IsEmpty Then ret.Add(bookmark)
            Next
            Return ret
        End SyncLock

    End Function

    ''' <summary>
    ''' Appends an entry with an empty note and a zero end position, then saves at once. It also
    ''' opens an edit on the entry, and a later EndEdit supplies the end.
    ''' </summary>
    Public Shared Sub Add(ByVal bookmark As MediaFile, ByVal startTime As PlaybackTime)

        SyncLock bookmarksSync

            If tracks Is Nothing Then LoadImpl()

            Array.Resize(tracks, tracks.Length + 1)
            indexRemembered = tracks.Length - 1
            Dim track As New BookmarkEntry(bookmark.Path, "", startTime, PlaybackTime.Zero)
            tracks(indexRemembered) = track
            bookmarks.Add(ToDictionary(track))
            SaveImpl()

        End SyncLock

    End Sub

    ''' <summary>
    ''' Closes the edit opened by Add. A zero end time keeps the stored end and skips saving, but
    ''' the edit is closed either way. For example, Add at 30000 ms followed by EndEdit at 95000 ms
    ''' leaves start 30000 and end 95000, with tag 71 set to "95000".
    ''' </summary>
    Public Shared Sub EndEdit(ByVal endTime As PlaybackTime)

        SyncLock bookmarksSync

            If indexRemembered <> -1 Then

                If endTime <> PlaybackTime.Zero Then
                    tracks(indexRemembered).EndPos = endTime
                    bookmarks(indexRemembered).SetTagValue(CType(71, TagCode), If(endTime <= 0, "", endTime._milliseconds.ToString))
                    SaveImpl()
                End If
                indexRemembered = -1

            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Finds the entry by the index parsed from the FileTempId tag and blanks its path in both
    ''' collections instead of deleting it, so other indices stay valid. SaveImpl then leaves the
    ''' entry out of the file. A tag that isn't a number changes nothing.
    ''' </summary>
    Public Shared Sub Remove(ByVal bookmark As MediaFile)

        SyncLock bookmarksSync

            If tracks Is Nothing Then LoadImpl()

            Dim url As Integer
            If Integer.TryParse(bookmark.GetTagValue(TagCode.FileTempId), url) Then

                tracks(url).Path = FilePath2.Empty
                bookmarks(url).Path = FilePath2.Empty
                SaveImpl()

            End If

        End SyncLock

    End Sub


    Public Shared Sub Update(ByVal bookmark As MediaFile)

        SyncLock bookmarksSync

            If tracks Is Nothing Then LoadImpl()

            Dim url As Integer
            If Integer.TryParse(bookmark.GetTagValue(TagCode.FileTempId), url) Then

                ' BookmarkEntry is a class, so setting fields on this variable changes tracks(url)
                ' itself.
                Dim track As BookmarkEntry = tracks(url)
                track.Note = bookmark.GetTagValue(TagCode.Comment)
                Integer.TryParse(bookmark.GetRawTag(TagCode.PlaybackStartTime), track.StartPos)
                ' An end time that doesn't parse becomes zero, which the code below writes as an
                ' empty tag 71.
                If Not Integer.TryParse(bookmark.GetRawTag(TagCode.PlaybackEndTime), track.EndPos) Then track.EndPos = PlaybackTime.Zero
                Dim audioFile As MediaFile = bookmarks(url)
                audioFile.SetTagValue(TagCode.Comment, bookmark.GetTagValue(TagCode.Comment))
                audioFile.SetTagValue(CType(70, TagCode), If(track.StartPos <= 0, "", track.StartPos._milliseconds.ToString))
                audioFile.SetTagValue(CType(71, TagCode), If(track.EndPos <= 0, "", track.EndPos._milliseconds.ToString))
                SaveImpl()
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies each old-to-new pair to every entry, in list order, against the current paths.
    ''' Chained pairs A to B and then B to C therefore move an entry that started at A on to C. The
    ''' file is saved only if something matched.
    ''' </summary>
    Public Shared Sub RenamePaths(ByVal oldToNewPaths As List(Of KeyValuePair(Of FilePath2, FilePath2)))

        SyncLock bookmarksSync

            If tracks Is Nothing Then LoadImpl()
            If tracks.Length = 0 Then Return

            Dim changed As Boolean = False

            For Each pair As KeyValuePair(Of FilePath2, FilePath2) In oldToNewPaths

                For i As Integer = tracks.Length - 1 To 0 Step -1

                    If tracks(i).Path = pair.Key Then

                        changed = True
                        tracks(i).Path = pair.Value
                        If bookmarks(i) IsNot Nothing Then bookmarks(i).Path = pair.Value

                    End If

                Next
            Next

            If changed Then SaveImpl()

        End SyncLock
    End Sub

    ''' <summary>
    ''' Rewrites bookmarks.dat with FileMode.Create and writes only entries whose path isn't empty.
    ''' Blanked entries disappear from the file, so the next load numbers the indices without gaps.
    ''' The leading Int32 1 is the value LoadImpl skips, and write errors are swallowed.
    ''' </summary>
    Private Shared Sub SaveImpl()

        Try

            Dim modifiedBookmarks As New List(Of BookmarkEntry)

            For i As Integer = 0 To tracks.Length - 1

                If Not tracks(i).Path.IsEmpty Then modifiedBookmarks.Add(tracks(i))

            Next

            Dim xpath As FilePath2 = TempFiles.ResolveFile(AppEnvironment.adin, "bookmarks.dat")
            Using fs As FileStream = FileServices.FileServices.FileService.yqk(xpath, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False), w As BinaryWriter = New BinaryWriter(fs)
                w.Write(1)
                w.Write(modifiedBookmarks.Count)
                For i As Integer = 0 To modifiedBookmarks.Count - 1

                    Dim track As BookmarkEntry = modifiedBookmarks(i)
                    w.Write(track.Path.ToString)
                    w.Write(track.Note)
                    w.Write(track.StartPos._milliseconds)
                    w.Write(track.EndPos._milliseconds)

                Next
                fs.Flush()
            End Using

        Catch
            'just continue
        End Try

    End Sub

    ''' <summary>
    ''' One saved bookmark. The parameterless constructor serves the object initialiser in LoadImpl.
    ''' </summary>
    Private NotInheritable Class BookmarkEntry
        Public Path As FilePath2
        Public Note As String
        Public StartPos As PlaybackTime
        Public EndPos As PlaybackTime

        Public Sub New()
        End Sub

        Public Sub New(ByVal filePath As FilePath2, ByVal noteText As String, ByVal startTime As PlaybackTime, ByVal endTime As PlaybackTime)
            Path = filePath
            Note = noteText
            StartPos = startTime
            EndPos = endTime
        End Sub
    End Class

End Class
