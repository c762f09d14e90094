' Records each played track in memory and persists the history to a binary activity log in the
' application data folder, from which a deduplicated recent-play list is rebuilt. LogFilePlayed
' classifies a play and appends it to the shared cache. GetHistory merges the log file with that
' cache, keyed by URL, and GetFiles turns the merged entries into MediaFile objects. Save,
' RenameUrls and Remove rewrite the whole log newest first, capped at MaximumItems, and then empty
' the cache. Reads and rewrites of the cache and the log file are done under resourceLock.
Imports System.IO

Namespace Media
Class PlayHistoryManager
    ''' <summary>
    ''' Caps the number of records each save writes, keeping the newest. With 6000 merged entries,
    ''' only the 5000 most recent are written. Entries dropped by Remove still count toward the cap.
    ''' </summary>
    Private Const MaximumItems As Integer = 5000
    Private Shared activityLogUrl As Url = FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "ActivityLog.dat")
    ''' <summary>
    ''' Guards the cache and the log file. Save calls GetHistory while holding it, which works
    ''' because SyncLock is reentrant on the same thread.
    ''' </summary>
    Private Shared ReadOnly resourceLock As New Object

    ''' <summary>
    ''' Holds plays logged since the last successful save, in call order. GetHistory merges them
    ''' into the history, and Save clears them after writing the file.
    ''' </summary>
    Private Shared ReadOnly cache As New List(Of PlayHistoryItem)

    ''' <summary>
    ''' Written as the first byte of each record. None (0) also marks the end of the log, so no real
    ''' record can use it.
    ''' </summary>
    Private Enum PlayHistoryAction As Byte
        None = 0
        PlayFromComputer = &H2
        PlayVirtualFileFromComputer = &H20
        PlayFromWeb = &H4
        PlayFromRadioStream = &H8
    End Enum

    Private Class PlayHistoryItem
        Public LogDate As Date
        Public Action As PlayHistoryAction
        Public Artist As String
        Public Title As String
        Public Origin As Url
        Public FileUrl As Url

        Public Sub New()
        End Sub

        Public Sub New(activityDate As Date, category As PlayHistoryAction, artist As String, title As String, origin As Url, fileUrl As Url)
            LogDate = activityDate
            Action = category
            Me.Artist = artist
            Me.Title = title
            Me.Origin = origin
            Me.FileUrl = fileUrl
        End Sub

        ''' <summary>
        ''' Only plain local and web plays can be looked up in FileManager by their stored URL.
        ''' Virtual-file and radio entries store composite keys instead.
        ''' </summary>
        Public ReadOnly Property IsCacheable As Boolean
            Get
                Return Action = PlayHistoryAction.PlayFromComputer OrElse Action = PlayHistoryAction.PlayFromWeb
            End Get
        End Property
    End Class

    Private Class PlayHistoryItemComparer
        Implements IComparer(Of PlayHistoryItem)
        Public Shared ReverseOrder As New PlayHistoryItemComparer

        ''' <summary>
        ''' Sorts newest first: when item1 is earlier it returns 1, so item1 goes after later items.
        ''' Save relies on this order for the cap and so that GetHistory's first-seen-wins rule
        ''' keeps the newest record per key.
        ''' </summary>
        Public Function Compare(item1 As PlayHistoryItem, item2 As PlayHistoryItem) As Integer Implements IComparer(Of PlayHistoryItem).Compare
            If item1.LogDate < item2.LogDate Then
                Return 1
            ElseIf item1.LogDate = item2.LogDate Then
                Return 0
            End If
            Return -1
        End Function
    End Class

    ''' <summary>
    ''' Builds the key each play is stored and deduplicated under. Local and web files use their
    ''' plain URL. Virtual files use location + NUL + track number. Continuous web streams use
    ''' location#title#artist, so each song heard on a station is its own entry. Remove must rebuild
    ''' the same keys.
    ''' </summary>
    Public Shared Sub LogFilePlayed(file As MediaFile)
        If Not file.Url.Scheme = UrlScheme.Web Then
            If Not file.IsVirtualFile Then
                LogActivity(PlayHistoryAction.PlayFromComputer, file(TagCode.Artist), file(TagCode.Title), Url.Empty, file.Url)
            Else
                LogActivity(PlayHistoryAction.PlayVirtualFileFromComputer, file(TagCode.Artist), file(TagCode.Title), Url.Empty, New Url(file.Url.Location & Chr(0) & file(TagCode.TrackNo)))
            End If
        Else
            If file.IsContinuousStream Then
                ' For continuous streams, the origin is taken from the Album tag.
                LogActivity(PlayHistoryAction.PlayFromRadioStream, file(TagCode.Artist), file(TagCode.Title), CType(file(TagCode.Album), Url), New Url(file.Url.Location & "#" & file(TagCode.Title) & "#" & file(TagCode.Artist)))
            Else
                LogActivity(PlayHistoryAction.PlayFromWeb, file(TagCode.Artist), file(TagCode.Title), CType(file(TagCode.Origin), Url), file.Url)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the time as UTC; nothing reaches disk until Save runs.
    ''' </summary>
    Private Shared Sub LogActivity(category As PlayHistoryAction, artist As String, title As String, originWebsite As Url, fileUrl As Url)
        SyncLock resourceLock
            cache.Add(New PlayHistoryItem(Date.UtcNow, category, artist, title, originWebsite, fileUrl))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Turns each history entry into a MediaFile. Entries still known to FileManager are returned
    ''' as they are. Others get a placeholder built from the stored tags, with PlayCount 1 and
    ''' DateLastPlayed set to the logged date. An exception while rebuilding one entry skips only
    ''' that entry.
    ''' </summary>
    Public Shared Function GetFiles() As List(Of MediaFile)
        ' Fetched once and reused for every entry through IsDriveReady.
        Dim driveStates As Dictionary(Of String, Boolean) = StorageManager.GetDrivesWithState(False)
        Dim returnFiles As New List(Of MediaFile)

        For Each item As PlayHistoryItem In GetHistory()
            Try
                Dim mediaFile As MediaFile = Nothing
                If item.IsCacheable AndAlso FileManager.IsCached(item.FileUrl) Then
                    mediaFile = FileManager.GetFile(item.FileUrl)
                    If mediaFile.IsVirtualFile Then
                        Continue For
                    End If
                Else
                    ' Entries with neither a title nor an artist are dropped, even if their URL
                    ' would resolve.
                    If String.IsNullOrEmpty(item.Title) AndAlso String.IsNullOrEmpty(item.Artist) Then
                        Continue For
                    End If
                    Select Case item.Action
                        Case PlayHistoryAction.PlayFromWeb
                            mediaFile = New MediaFile
                            mediaFile.Url = item.FileUrl
                            mediaFile.Duration = -1
                            mediaFile(TagCode.Title) = item.Title
                            mediaFile(TagCode.Artist) = item.Artist
                            mediaFile(TagCode.Origin) = CStr(item.Origin)
                        Case PlayHistoryAction.PlayFromRadioStream
                            mediaFile = New MediaFile
                            ' The stored key is location#title#artist, and only the part before
                            ' the first # is the playable address. "loc#Song#Band" gives the Url
                            ' "loc" and three parts, so FileKind becomes "Radio Stream", which
                            ' Remove checks in order to rebuild the key.
                            Dim urlParts As String() = item.FileUrl.Location.Split("#"c)
                            mediaFile.Url = New Url(urlParts(0))
                            mediaFile.Status = MediaFileStatus.Pending
                            mediaFile.Duration = -1
                            If urlParts.Length > 1 Then
                                mediaFile(TagCode.FileKind) = "Radio Stream"
                            End If
                            mediaFile(TagCode.Title) = item.Title
                            mediaFile(TagCode.Artist) = item.Artist
                            mediaFile(TagCode.Origin) = CStr(item.Origin)
                        Case PlayHistoryAction.PlayFromComputer, PlayHistoryAction.PlayVirtualFileFromComputer
                            ' An unreachable drive yields a NotAccessible placeholder instead of
                            ' probing the file.
                            If Not StorageManager.IsDriveReady(item.FileUrl, driveStates) AndAlso item.FileUrl.Scheme <> UrlScheme.Web Then
                                mediaFile = New MediaFile
                                mediaFile.Url = item.FileUrl
                                mediaFile.Status = MediaFileStatus.NotAccessible
                            Else
                                If item.Action = PlayHistoryAction.PlayVirtualFileFromComputer Then
                                    ' Part 1 is the track number written by LogFilePlayed, and id
                                    ' - 1 is passed on, so track "3" asks CueSheetManager for
                                    ' index 2. A missing, non-numeric, zero or negative number
                                    ' gives a NotFound placeholder.
                                    Dim urlParts As String() = item.FileUrl.Location.Split(Chr(0))
                                    Dim virtualFileUrl As New Url(urlParts(0))
                                    Dim id As Integer
                                    If urlParts.Length = 1 OrElse Not Integer.TryParse(urlParts(1), id) OrElse id <= 0 Then
                                        mediaFile = New MediaFile
                                        mediaFile.Status = MediaFileStatus.NotFound
                                    Else
                                        mediaFile = CueSheetManager.GetFile(FileManager.GetFile(virtualFileUrl), id - 1)
                                        mediaFile(TagCode.FileCueSheet) = ""
                                    End If
                                    mediaFile.Url = virtualFileUrl
                                Else
                                    mediaFile = New MediaFile(item.FileUrl)
                                    If mediaFile.IsVirtualFile Then
                                        Continue For
                                    End If
                                End If
                            End If

                            ' Missing files take the stored artist and title so the entry still
                            ' shows something readable.
                            If mediaFile.IsMissing Then
                                mediaFile(TagCode.Title) = item.Title
                                mediaFile(TagCode.Artist) = item.Artist
                            End If
                    End Select

                    If mediaFile IsNot Nothing Then
                        mediaFile.PlayCount = 1
                        mediaFile.DateLastPlayed = item.LogDate
                    End If
                End If

                If mediaFile IsNot Nothing Then
                    returnFiles.Add(mediaFile)
                End If
            Catch
            End Try
        Next

        Return returnFiles
    End Function

    ''' <summary>
    ''' Yields at most one entry per key, with keys compared case-insensitively. File records are
    ''' newest first, so the first one seen per key is kept. Cache entries, appended in play order,
    ''' then overwrite, so the latest cached play wins. The array follows dictionary order, not
    ''' date, so callers needing date order must sort it.
    ''' </summary>
    Private Shared Function GetHistory() As PlayHistoryItem()
        Dim latestItems As New Dictionary(Of Url, PlayHistoryItem)(UrlComparer.OrdinalIgnoreCase)
        Dim urlKey As Url
        SyncLock resourceLock
            If Win32.NativeIO.File.Exists(activityLogUrl) Then
                Try
                    Using fileStream As FileStream = Win32.NativeIO.File.OpenReadStream(activityLogUrl, FileShare.Read, FileOptions.SequentialScan, False)
                        Using reader As New BinaryReader(fileStream)
                            ' Skips the header integer, which Save writes as 1.
                            reader.ReadInt32()

                            Do
                                ' Reading stops at the None byte. A truncated file throws, the
                                ' error is logged below, and the records read so far are kept.
                                Dim action As PlayHistoryAction = CType(reader.ReadByte(), PlayHistoryAction)
                                If action = PlayHistoryAction.None Then
                                    Exit Do
                                End If
                                Dim item As New PlayHistoryItem
                                item.Action = action
                                item.LogDate = Date.FromBinary(reader.ReadInt64())

                                Select Case action
                                    Case PlayHistoryAction.PlayFromWeb, PlayHistoryAction.PlayFromRadioStream
                                        item.Artist = reader.ReadString
                                        item.Title = reader.ReadString
                                        item.Origin = New Url(reader.ReadString)
                                        item.FileUrl = New Url(reader.ReadString)
                                        If action = PlayHistoryAction.PlayFromRadioStream Then
                                            ' Keys with more than three #-separated parts are cut
                                            ' to the first three, so "loc#Song#Band#x" becomes
                                            ' "loc#Song#Band", matching the format LogFilePlayed
                                            ' builds.
                                            Dim urlParts As String() = item.FileUrl.Location.Split("#"c)
                                            If urlParts.Length > 2 Then
                                                item.FileUrl = New Url(urlParts(0) & "#" & urlParts(1) & "#" & urlParts(2))
                                            End If
                                        End If
                                        urlKey = item.FileUrl
                                    Case PlayHistoryAction.PlayFromComputer, PlayHistoryAction.PlayVirtualFileFromComputer
                                        item.Artist = reader.ReadString
                                        item.Title = reader.ReadString
                                        item.FileUrl = New Url(reader.ReadString)
                                        urlKey = item.FileUrl
                                    ' Action values 1 and 16 are not in the enum. Their five
                                    ' strings or one string are read only to advance the stream,
                                    ' and the record is discarded.
                                    Case CType(1, PlayHistoryAction)
                                        reader.ReadString()
                                        reader.ReadString()
                                        reader.ReadString()
                                        reader.ReadString()
                                        reader.ReadString()
                                        Continue Do
                                    Case CType(16, PlayHistoryAction)
                                        reader.ReadString()
                                        Continue Do
                                End Select

                                ' Because Save writes records newest first, the first record kept
                                ' for a key is its newest.
                                If Not latestItems.ContainsKey(urlKey) Then latestItems.Add(urlKey, item)
                            Loop

                            reader.Close()
                        End Using
                    End Using
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                End Try
            End If

            For Each item As PlayHistoryItem In cache
                latestItems(item.FileUrl) = item
            Next
        End SyncLock

        ' A count of 0 declares bounds of -1, which gives an empty array.
        Dim returnArray(latestItems.Count - 1) As PlayHistoryItem
        latestItems.Values.CopyTo(returnArray, 0)
        Return returnArray
    End Function

    ''' <summary>
    ''' Skips the rewrite when nothing has been logged since the last save.
    ''' </summary>
    Public Shared Sub Save()
        If cache.Count > 0 Then
            Save(Nothing, Nothing)
        End If
    End Sub

    Private Shared Sub Save(removeUrls As Url(), renameFromTo As Dictionary(Of Url, Url))
        Try
            ' The BinarySearch calls below require removeUrls to be sorted with the same comparer.
            If removeUrls IsNot Nothing Then Array.Sort(removeUrls, UrlComparer.OrdinalIgnoreCase)

            SyncLock resourceLock
                ' The history is read and the file rewritten inside one lock, so a play logged in
                ' between cannot be lost by cache.Clear.
                Dim items As PlayHistoryItem() = GetHistory()
                Array.Sort(items, PlayHistoryItemComparer.ReverseOrder)
                Try
                Finally
                    ' FileMode.Create truncates the existing log, so every save rewrites the whole
                    ' history.
                    Using fileStream As FileStream = Win32.NativeIO.File.OpenWriteStream(activityLogUrl, FileMode.Create, FileAccess.Write, FileShare.None, 65536, False)
                        Using writer As New BinaryWriter(fileStream)
                            writer.Write(1)
                            Dim max As Integer = items.Length
                            If max > MaximumItems Then
                                max = MaximumItems
                            End If

                            For i As Integer = 0 To max - 1
                                Dim remove As Boolean = False
                                If removeUrls IsNot Nothing Then
                                    Dim itemUrl As Url = items(i).FileUrl
                                    ' A virtual-file key also matches when the part before its NUL
                                    ' is listed, so removing a container removes its tracks. The
                                    ' NUL is only searched for in the last three characters:
                                    ' "a.cue" + NUL + "12" matches, but a three-digit track number
                                    ' would not.
                                    If Array.BinarySearch(removeUrls, itemUrl, UrlComparer.OrdinalIgnoreCase) >= 0 Then
                                        remove = True
                                    Else
                                        If itemUrl.Location.Length > 3 Then
                                            Dim separatorIndex As Integer = itemUrl.Location.IndexOf(Chr(0), itemUrl.Location.Length - 3)
                                            If separatorIndex <> -1 Then
                                                itemUrl = CType(itemUrl.Location.Substring(0, separatorIndex), Url)
                                                If Array.BinarySearch(removeUrls, itemUrl, UrlComparer.OrdinalIgnoreCase) >= 0 Then
                                                    remove = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                If Not remove Then
                                    Dim newUrl As Url
                                    ' The rename is looked up by the stored key,
                                    ' case-insensitively. Virtual-file and radio keys match only
                                    ' if the map holds the full composite key.
                                    If renameFromTo IsNot Nothing AndAlso renameFromTo.TryGetValue(items(i).FileUrl, newUrl) Then
                                        items(i).FileUrl = newUrl
                                    End If
                                    WriteItem(writer, items(i))
                                End If
                            Next

                            ' Writes the end marker that stops GetHistory's read loop.
                            writer.Write(CByte(PlayHistoryAction.None))

                            ' Cleared only after all records and the end marker are written. If
                            ' writing throws, the cache is kept for the next save.
                            cache.Clear()
                        End Using
                    End Using
                End Try
            End SyncLock
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The layout must mirror GetHistory: action byte, date from ToBinary, then length-prefixed
    ''' strings, with web and radio records adding the origin before the URL. Records with any other
    ''' action are not written.
    ''' </summary>
    Private Shared Sub WriteItem(writer As BinaryWriter, item As PlayHistoryItem)
        Select Case item.Action
            Case PlayHistoryAction.PlayFromWeb, PlayHistoryAction.PlayFromRadioStream
                writer.Write(CByte(item.Action))
                writer.Write(item.LogDate.ToBinary)
                writer.Write(item.Artist)
                writer.Write(item.Title)
                writer.Write(item.Origin.ToString)
                writer.Write(item.FileUrl.ToString)
            Case PlayHistoryAction.PlayFromComputer, PlayHistoryAction.PlayVirtualFileFromComputer
                writer.Write(CByte(item.Action))
                writer.Write(item.LogDate.ToBinary)
                writer.Write(item.Artist)
                writer.Write(item.Title)
                writer.Write(item.FileUrl.ToString)
        End Select
    End Sub

    ''' <summary>
    ''' Later pairs with the same source URL, compared case-insensitively, override earlier ones.
    ''' The file is rewritten even when the cache is empty.
    ''' </summary>
    Public Shared Sub RenameUrls(fromTo As List(Of KeyValuePair(Of Url, Url)))
        If fromTo.Count > 0 Then
            Dim renameMap As New Dictionary(Of Url, Url)(UrlComparer.OrdinalIgnoreCase)
            For Each item As KeyValuePair(Of Url, Url) In fromTo
                renameMap(item.Key) = item.Value
            Next
            Save(Nothing, renameMap)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the composite keys LogFilePlayed stored. The radio key is used only when FileKind
    ''' is "Radio Stream", which GetFiles sets on rebuilt stream entries. An empty list gives an
    ''' empty array, and Save still rewrites the file.
    ''' </summary>
    Public Shared Sub Remove(files As List(Of MediaFile))
        Dim urls(files.Count - 1) As Url
        For i As Integer = 0 To files.Count - 1
            Dim file As MediaFile = files(i)
            If file.IsContinuousStream AndAlso file(TagCode.FileKind) = "Radio Stream" Then
                urls(i) = New Url(file.Url.Location & "#" & file(TagCode.Title) & "#" & file(TagCode.Artist))
            ElseIf file.IsVirtualFile Then
                urls(i) = New Url(file.Url.Location & Chr(0) & file(TagCode.TrackNo))
            Else
                urls(i) = file.Url
            End If
        Next
        Save(urls, Nothing)
    End Sub
End Class
End Namespace
