' Keeps the podcast subscription list and its episodes in memory, loads it from and writes it to a
' line-based text store in the library folder, and runs background refreshes of the feeds. The
' shared constructor builds two pseudo-feeds and calls Load, so the first use of any member loads
' the store, fills _feeds and sets Loaded. ApplyChanges then uses the state Load leaves behind: it
' rotates the store into the backup, re-queues pending downloads and starts the refresh timer.
' Refreshes run on one background thread at a time. That thread and callers on other threads share
' _feeds, which is guarded by _lock. Listeners subscribe through the Add/Remove pairs and are told
' about saves, refresh progress and changes.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading
Imports FileServices.FileServices
Imports MusicBee.Media

''' <summary>
''' Only shared members are used; all state lives in shared fields. WriteStore expects its caller to
''' hold _lock, so reach it through Save, Commit or the other locked methods.
''' </summary>
Friend NotInheritable Class SubscriptionManager
    ''' <summary>
    ''' Multicast delegate chains behind the Add/Remove pairs below; each is replaced atomically
    ''' rather than mutated, so readers copy the field to a local before invoking it.
    ''' </summary>
    Private Shared _changedHandlers As ChangedHandler
    Private Shared _storeSavedHandlers As StoreSavedHandler
    Private Shared _progressHandlers As RefreshProgressHandler
    Private Shared _refreshFinishedHandlers As RefreshFinishedHandler
    Private Shared _refreshCompletedHandlers As RefreshCompletedHandler
    Private Shared _subscriptionRefreshedHandlers As SubscriptionRefreshedHandler
    ''' <summary>
    ''' Set to True on the refresh-all thread for the duration of the feed loop, and reset in its
    ''' Finally block even when the loop throws.
    ''' </summary>
    Public Shared IsRefreshing As Boolean = False
    ''' <summary>
    ''' Pseudo-feed with InstanceId -2 whose episodes are assembled on demand by GetEpisodes; it is
    ''' never stored in _feeds.
    ''' </summary>
    Public Shared ReadOnly AllSubscription As New PodcastFeed
    ''' <summary>
    ''' Pseudo-feed with InstanceId -1 for the recent-updates view; like AllSubscription it is
    ''' resolved by FindById and FindByUrl rather than by searching _feeds.
    ''' </summary>
    Public Shared ReadOnly RecentSubscription As New PodcastFeed
    ''' <summary>
    ''' Manual-reset event set at the end of Load, whether or not the load succeeded, so other
    ''' threads can wait until the subscription list is usable.
    ''' </summary>
    Public Shared ReadOnly Loaded As New ManualResetEvent(False)
    Private Shared _storePath As FilePath2
    ''' <summary>
    ''' Real subscriptions only, in file order. Readers and writers that hold _lock see a consistent
    ''' list; the refresh thread works on a copy.
    ''' </summary>
    Private Shared ReadOnly _feeds As New List(Of PodcastFeed)
    ''' <summary>
    ''' Set when the store file is missing and its drive is unavailable; WriteStore then never
    ''' writes, so an empty list cannot overwrite a store on a disconnected drive.
    ''' </summary>
    Private Shared _loadFailed As Boolean = False
    ''' <summary>
    ''' Episodes whose download was requested but had not finished when the store was saved, keyed
    ''' case-insensitively by source path; Load fills it and ApplyChanges queues them again.
    ''' </summary>
    Private Shared _pendingDownloads As Dictionary(Of String, PlaylistEntry)
    Private Shared _refreshThread As Thread = Nothing
    Private Shared _refreshTimer As System.Threading.Timer = Nothing
    Private Shared _backupPath As FilePath2
    ''' <summary>
    ''' True when Load read at least one feed; ApplyChanges then moves the loaded store over the
    ''' backup before anything new is written.
    ''' </summary>
    Private Shared _backupPending As Boolean = False
    Private Shared ReadOnly _lock As New Object

    Shared Sub New()
        ' The FeedUrl values "All" and "Recent" and the InstanceIds -2 and -1 are the keys
        ' FindByUrl, FindById and GetEpisodes test for, so they must stay in step with those
        ' methods.
        AllSubscription.FeedUrl = CType("All", FilePath2)
        AllSubscription.InstanceId = -2
        AllSubscription.Title = Localiser.GetText("Main.msg.AllNewSub", "Unplayed Episodes")
        AllSubscription.Description = Localiser.GetText("Main.msg.AllNewSub2", "Episodes that are downloaded but not listened to.")
        RecentSubscription.FeedUrl = CType("Recent", FilePath2)
        RecentSubscription.InstanceId = -1
        RecentSubscription.Title = Localiser.GetText("Main.msg.RecUpda", "Recent Updates")
        RecentSubscription.Description = Localiser.GetText("Main.msg.RecUpd2", "Episodes that have been recently added to a subscription.")
        ' Loading happens inside the type initializer, so the first touch of any shared member
        ' blocks until the store has been read.
        Load()
        ' Registers OnPlaybackRefresh so that episodes played long enough get marked as played.
        PlaybackService.AddRefreshHandler(New PlaybackService.RefreshCallback(AddressOf OnPlaybackRefresh))
    End Sub

    ''' <summary>
    ''' Lock-free subscribe: combine the handler into the current chain and publish it with
    ''' CompareExchange only if the field still holds the chain that was read. If another thread
    ''' changed it meanwhile, CompareExchange returns the newer chain and the loop retries against
    ''' it.
    ''' </summary>
    Public Shared Sub AddChanged(value As ChangedHandler)
        Dim expected, [set] As ChangedHandler
        [set] = _changedHandlers
        Do
            expected = [set]
            Dim value2 As ChangedHandler = DirectCast([Delegate].Combine(expected, value), ChangedHandler)
            [set] = Interlocked.CompareExchange(_changedHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    ''' <summary>
    ''' Same compare-and-swap retry as AddChanged, but removes the handler; removing one that is not
    ''' in the chain leaves the chain as it is.
    ''' </summary>
    Public Shared Sub RemoveChanged(value As ChangedHandler)
        Dim expected, [set] As ChangedHandler
        [set] = _changedHandlers
        Do
            expected = [set]
            Dim value2 As ChangedHandler = DirectCast([Delegate].Remove(expected, value), ChangedHandler)
            [set] = Interlocked.CompareExchange(_changedHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    ''' <summary>
    ''' StoreSaved listeners are invoked by OnDownloadStateChanged right after a completed episode
    ''' download has been saved to the store.
    ''' </summary>
    Public Shared Sub AddStoreSaved(value As StoreSavedHandler)
        Dim expected, [set] As StoreSavedHandler
        [set] = _storeSavedHandlers
        Do
            expected = [set]
            Dim value2 As StoreSavedHandler = DirectCast([Delegate].Combine(expected, value), StoreSavedHandler)
            [set] = Interlocked.CompareExchange(_storeSavedHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    Public Shared Sub RemoveStoreSaved(value As StoreSavedHandler)
        Dim expected, [set] As StoreSavedHandler
        [set] = _storeSavedHandlers
        Do
            expected = [set]
            Dim value2 As StoreSavedHandler = DirectCast([Delegate].Remove(expected, value), StoreSavedHandler)
            [set] = Interlocked.CompareExchange(_storeSavedHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    ''' <summary>
    ''' Progress listeners receive (index, count) for each non-archived feed the refresh-all thread
    ''' is about to process; index is the position in the snapshot, so archived feeds leave gaps.
    ''' </summary>
    Public Shared Sub AddProgress(value As RefreshProgressHandler)
        Dim expected, [set] As RefreshProgressHandler
        [set] = _progressHandlers
        Do
            expected = [set]
            Dim value2 As RefreshProgressHandler = DirectCast([Delegate].Combine(expected, value), RefreshProgressHandler)
            [set] = Interlocked.CompareExchange(_progressHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    Public Shared Sub RemoveProgress(value As RefreshProgressHandler)
        Dim expected, [set] As RefreshProgressHandler
        [set] = _progressHandlers
        Do
            expected = [set]
            Dim value2 As RefreshProgressHandler = DirectCast([Delegate].Remove(expected, value), RefreshProgressHandler)
            [set] = Interlocked.CompareExchange(_progressHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    ''' <summary>
    ''' RefreshFinished listeners are invoked from the refresh-all thread's Finally block, so they
    ''' fire after every refresh-all run that started, including failed ones.
    ''' </summary>
    Public Shared Sub AddRefreshFinished(value As RefreshFinishedHandler)
        Dim expected, [set] As RefreshFinishedHandler
        [set] = _refreshFinishedHandlers
        Do
            expected = [set]
            Dim value2 As RefreshFinishedHandler = DirectCast([Delegate].Combine(expected, value), RefreshFinishedHandler)
            [set] = Interlocked.CompareExchange(_refreshFinishedHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    Public Shared Sub RemoveRefreshFinished(value As RefreshFinishedHandler)
        Dim expected, [set] As RefreshFinishedHandler
        [set] = _refreshFinishedHandlers
        Do
            expected = [set]
            Dim value2 As RefreshFinishedHandler = DirectCast([Delegate].Remove(expected, value), RefreshFinishedHandler)
            [set] = Interlocked.CompareExchange(_refreshFinishedHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    ''' <summary>
    ''' RefreshCompleted listeners fire only when at least one feed reported a change during
    ''' refresh-all, and only after the store has been saved.
    ''' </summary>
    Public Shared Sub AddRefreshCompleted(value As RefreshCompletedHandler)
        Dim expected, [set] As RefreshCompletedHandler
        [set] = _refreshCompletedHandlers
        Do
            expected = [set]
            Dim value2 As RefreshCompletedHandler = DirectCast([Delegate].Combine(expected, value), RefreshCompletedHandler)
            [set] = Interlocked.CompareExchange(_refreshCompletedHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    Public Shared Sub RemoveRefreshCompleted(value As RefreshCompletedHandler)
        Dim expected, [set] As RefreshCompletedHandler
        [set] = _refreshCompletedHandlers
        Do
            expected = [set]
            Dim value2 As RefreshCompletedHandler = DirectCast([Delegate].Remove(expected, value), RefreshCompletedHandler)
            [set] = Interlocked.CompareExchange(_refreshCompletedHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    ''' <summary>
    ''' SubscriptionRefreshed listeners receive the single feed refreshed by RefreshOne, after its
    ''' changes are saved.
    ''' </summary>
    Public Shared Sub AddSubscriptionRefreshed(value As SubscriptionRefreshedHandler)
        Dim expected, [set] As SubscriptionRefreshedHandler
        [set] = _subscriptionRefreshedHandlers
        Do
            expected = [set]
            Dim value2 As SubscriptionRefreshedHandler = DirectCast([Delegate].Combine(expected, value), SubscriptionRefreshedHandler)
            [set] = Interlocked.CompareExchange(_subscriptionRefreshedHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    Public Shared Sub RemoveSubscriptionRefreshed(value As SubscriptionRefreshedHandler)
        Dim expected, [set] As SubscriptionRefreshedHandler
        [set] = _subscriptionRefreshedHandlers
        Do
            expected = [set]
            Dim value2 As SubscriptionRefreshedHandler = DirectCast([Delegate].Remove(expected, value), SubscriptionRefreshedHandler)
            [set] = Interlocked.CompareExchange(_subscriptionRefreshedHandlers, value2, expected)
        Loop While [set] IsNot expected
    End Sub

    ''' <summary>
    ''' Teardown order matters: stop listening for downloads and stop the timer first so no new save
    ''' or refresh starts, abort a running refresh, then save the final state. Any failure is logged
    ''' rather than thrown.
    ''' </summary>
    Public Shared Sub Shutdown()
        Try
            DownloadManager.RemoveStateChangedHandler(AddressOf OnDownloadStateChanged)
            If _refreshTimer IsNot Nothing Then
                _refreshTimer.Dispose()
                _refreshTimer = Nothing
            End If
            If _refreshThread IsNot Nothing AndAlso _refreshThread.IsAlive Then
                _refreshThread.Abort()
            End If
            Save()
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
    End Sub

    Public Shared Function HasLoadFailed() As Boolean
        Return _loadFailed
    End Function

    ''' <summary>
    ''' Rebuilds _feeds and _pendingDownloads from Subscriptions.dat under _lock. An empty store is
    ''' first replaced by the backup. A store that throws while parsing is copied aside and replaced
    ''' by the backup for a second and last attempt. Whatever the outcome, the download handler is
    ''' registered and Loaded is set.
    ''' </summary>
    Public Shared Sub Load()
        SyncLock _lock
            Try
                _storePath = TempFiles.ResolveFile(AppState.ServiceHub.LibraryService.LibraryFolder, "Subscriptions.dat")
                _pendingDownloads = New Dictionary(Of String, PlaylistEntry)(StringComparer.OrdinalIgnoreCase)
                Dim backupPath As FilePath2 = TempFiles.ResolveFile(AppState.ServiceHub.LibraryService.LibraryFolder, "Subscriptions.bak")
                Dim stamp As FileStamp = FileService.GetFileStamp(_storePath)
                Dim hasFeeds As Boolean = False
                ' No store file: this is a first run unless the drive itself is unavailable, in
                ' which case _loadFailed blocks later writes.
                If Not stamp.Exists Then
                    If Not VolumeService.IsDriveAvailable(_storePath) Then
                        _loadFailed = True
                    End If
                Else
                    ' A zero-length store is swapped for the backup when one exists. Without a
                    ' backup, Exit Try leaves the method body with an empty list and skips setting
                    ' _backupPath and _backupPending.
                    If stamp.Length = 0L Then
                        If Not FileService.FileExists(backupPath) Then
                            Exit Try
                        End If
                        FileService.ReplaceFile(backupPath, _storePath, False)
                    End If
                    Dim failedUrls As HashSet(Of FilePath2)
                    ' Feeds that failed in the last refresh are loaded hidden.
                    ' AppState.FailedFeedUrls holds their URLs separated by NUL characters; New
                    ' Char(0) {} is a one-element array holding that character.
                    If AppState.FailedFeedUrls Is Nothing Then
                        failedUrls = New HashSet(Of FilePath2)
                    Else
                        failedUrls = New HashSet(Of FilePath2)(DragDropUtil.ToPathList(AppState.FailedFeedUrls.Split(New Char(0) {})), PathComparer2.Instance)
                    End If
                    ' Two passes at most: the first reads the store, and if it throws and a backup
                    ' exists, the second reads the backup copied over it. Both collections are
                    ' cleared first so a partial first pass leaves nothing behind.
                    For attempt As Integer = 1 To 2
                        _pendingDownloads.Clear()
                        _feeds.Clear()
                        Try
                            Using stream As FileStream = FileService.OpenRead(_storePath, FileShare.Read, FileOptions.SequentialScan, False)
                                Using reader As New StreamReader(stream)
                                    ' Header line one is the refresh interval written by
                                    ' WriteStore; it is not needed here.
                                    reader.ReadLine()
                                    ' Header line two holds the save time in ticks. A zero there
                                    ' marks the file as invalid and sends it down the
                                    ' corrupted-file path.
                                    If CLng(reader.ReadLine()) = 0L Then
                                        Throw New InvalidDataException()
                                    End If
                                    ' Header line three counts three-line records to skip.
                                    ' WriteStore writes 0, so normally nothing is skipped.
                                    Dim skipCount As Integer = CInt(reader.ReadLine())
                                    For i As Integer = 1 To skipCount
                                        reader.ReadLine()
                                        reader.ReadLine()
                                        reader.ReadLine()
                                    Next
                                    ' Each feed takes 13 lines followed by 10 lines per episode,
                                    ' in the exact order WriteStore writes them. Adding or
                                    ' removing a field in one method without the other shifts
                                    ' every later line.
                                    While Not reader.EndOfStream
                                        Dim feed As New PodcastFeed With {
                                            .FeedUrl = New FilePath2(reader.ReadLine()),
                                            .Title = Uri.UnescapeDataString(reader.ReadLine()),
                                            .Description = Uri.UnescapeDataString(reader.ReadLine()),
                                            .Categories = Uri.UnescapeDataString(reader.ReadLine()),
                                            .ImageUrl = MapPath(New FilePath2(reader.ReadLine())),
                                            .FeedKind = New FolderPath(CStr(MapPath(CType(New FolderPath(reader.ReadLine()), FilePath2))))
                                        }
                                        ' The line is the escaped "website|category" followed by
                                        ' unescaped "|archived|flagged" digits. Unescaping the
                                        ' whole line and splitting on "|" yields, for example,
                                        ' "site|News|1|0" as four parts: archived True, flagged
                                        ' False. With only two parts both flags keep their
                                        ' defaults.
                                        Dim parts As String() = Uri.UnescapeDataString(reader.ReadLine()).Split(New Char() {"|"c})
                                        If parts.Length >= 2 Then
                                            feed.WebsiteUrl = CType(parts(0), FilePath2)
                                            feed.Category = parts(1)
                                            If parts.Length > 3 Then
                                                feed.IsArchived = (parts(2) = "1")
                                                feed.IsFlagged = (parts(3) = "1")
                                            End If
                                        End If
                                        feed.FetchTime = New DateTime(CLng(reader.ReadLine()))
                                        feed.IsPaused = CBool(reader.ReadLine())
                                        feed.DownloadPolicy = CType(CInt(reader.ReadLine()), DownloadPolicy)
                                        feed.KeepEpisodes = CType(CInt(reader.ReadLine()), EpisodeScope)
                                        ' Only paused feeds keep their stored archive flag,
                                        ' download policy and episode scope. Every other feed is
                                        ' reset to the library defaults on each load.
                                        If Not feed.IsPaused Then
                                            feed.IsArchived = False
                                            feed.DownloadPolicy = AppState.ServiceHub.LibraryService.DefaultDownloadPolicy
                                            feed.KeepEpisodes = AppState.ServiceHub.LibraryService.DefaultEpisodeScope
                                        End If
                                        ' The author line is "|", then Y or N for OverrideArtist,
                                        ' then the escaped author. When a lookup name is present
                                        ' it ends with "|~^", so "Ann|~^n|~^k|~^" splits into
                                        ' author "Ann", LookupName "n" and LookupKey "k", with a
                                        ' trailing empty part.
                                        Dim authorLine As String = reader.ReadLine()
                                        If authorLine.StartsWith("|") Then
                                            feed.OverrideArtist = (authorLine.Chars(1) = "Y"c)
                                            feed.Author = Uri.UnescapeDataString(authorLine.Substring(2))
                                            If feed.Author.EndsWith("|~^") Then
                                                Dim authorParts As String() = feed.Author.Split(New String() {"|~^"}, StringSplitOptions.None)
                                                feed.Author = authorParts(0)
                                                feed.LookupName = authorParts(1)
                                                feed.LookupKey = authorParts(2)
                                            End If
                                        End If
                                        feed.IsHidden = failedUrls.Contains(feed.FeedUrl)
                                        Dim episodeCount As Integer = CInt(reader.ReadLine())
                                        For j As Integer = 1 To episodeCount
                                            Dim urlLine As String = reader.ReadLine()
                                            ' TrackNumber carries the owning feed's InstanceId.
                                            ' FindById(entry.TrackNumber), MoveEpisode and the
                                            ' grouping in GetEpisodes all rely on this link.
                                            Dim entry As New PlaylistEntry With {
                                                .TrackNumber = feed.InstanceId,
                                                .FilePath = If(String.IsNullOrEmpty(urlLine), "", Uri.UnescapeDataString(urlLine)),
                                                .Path = MapPath(New FilePath2(reader.ReadLine())),
                                                .OriginalLocation = feed.FeedUrl,
                                                .RedirectLocation = New FilePath2(reader.ReadLine()),
                                                .IsLoaded = False,
                                                .IsPlayed = CBool(reader.ReadLine()),
                                                .IsCached = CBool(reader.ReadLine()),
                                                .HasDate = CBool(reader.ReadLine()),
                                                .DateSource = MapPath(New FilePath2(reader.ReadLine())),
                                                .IsDeleted = CBool(reader.ReadLine()),
                                                .PublishDate = New DateTime(CLng(reader.ReadLine()))
                                            }
                                            ' The description line is read inside the Try, so even
                                            ' when unescaping or tagging fails the line is
                                            ' consumed and the reader stays aligned with the next
                                            ' record.
                                            Try
                                                entry.SetTagValue(TagCode.EpisodeDescription, Uri.UnescapeDataString(reader.ReadLine()))
                                            Catch ex As Exception
                                            End Try
                                            ' Chooses the working path. A requested download that
                                            ' HasResolvedDate reports as still unresolved is
                                            ' pointed back at its RedirectLocation and remembered
                                            ' for re-queueing. Another requested, non-deleted
                                            ' entry uses DateSource. Entries with no request use
                                            ' RedirectLocation.
                                            If entry.HasDate Then
                                                If entry.HasResolvedDate() Then
                                                    entry.Path = entry.RedirectLocation
                                                    _pendingDownloads(CStr(entry.Path)) = entry
                                                ElseIf Not entry.IsDeleted Then
                                                    entry.Path = entry.DateSource
                                                End If
                                            Else
                                                entry.Path = entry.RedirectLocation
                                            End If
                                            ' Entries whose chosen path is empty are read but not
                                            ' added, so they disappear from the feed at the next
                                            ' save.
                                            If Not entry.Path.IsEmpty() Then
                                                If TrackLibrary.IsCachedWeb(entry.Path) Then
                                                    entry.FillTags(True)
                                                ElseIf Not feed.ImageUrl.IsEmpty() Then
                                                    entry.Artwork.AddLink(New ArtworkLink(PictureType.Other, Nothing, ArtworkSource2.Url, feed.ImageUrl))
                                                End If
                                                If feed.OverrideArtist Then
                                                    entry.SetTagValue(TagCode.Artist, feed.Author)
                                                End If
                                                entry.SetTagValue(TagCode.Origin, CStr(feed.FeedUrl))
                                                If Not entry.HasTagValue(TagCode.RememberPlaybackPosition) Then
                                                    entry.SetTagValue(TagCode.RememberPlaybackPosition, "0")
                                                End If
                                                ' Every kept entry is tagged with its feed URL, gets
                                                ' the RememberPlaybackPosition tag set to "0" when
                                                ' the tag is missing, and is registered with
                                                ' TrackLibrary before joining the feed.
                                                TrackLibrary.ReplaceStream(entry)
                                                feed.Episodes.Add(entry)
                                            End If
                                        Next
                                        _feeds.Add(feed)
                                    End While
                                End Using
                            End Using
                            hasFeeds = _feeds.Count > 0
                            Exit For
                        Catch ex As ThreadAbortException
                        Catch ex As Exception
                            ErrorLog.WriteExceptionToLog(ex)
                            ' The unreadable store is kept as Subscriptions_corrupted_<UTC
                            ' yyyyMMddHHmmss>.dat before the backup overwrites it, so the failing
                            ' data survives for inspection.
                            FileService.CopyFile(_storePath, TempFiles.ResolveFile(AppState.ServiceHub.LibraryService.LibraryFolder, "Subscriptions_corrupted_" & DateTime.UtcNow.ToString("yyyyMMddHHmmss") & ".dat"), True)
                            If Not FileService.FileExists(backupPath) Then
                                Exit For
                            End If
                            FileService.ReplaceFile(backupPath, _storePath, False)
                        End Try
                    Next
                End If
                ' Remembered for ApplyChanges. Backup rotation is armed only when feeds were
                ' actually read, so an empty or failed load never replaces a good backup.
                _backupPath = backupPath
                _backupPending = hasFeeds
            Catch ex As Exception
                ErrorLog.WriteExceptionToLog(ex)
            End Try
            DownloadManager.AddStateChangedHandler(AddressOf OnDownloadStateChanged)
            Loaded.Set()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Public entry point that takes _lock around WriteStore; the refresh thread and download
    ''' callbacks reach the store through here.
    ''' </summary>
    Public Shared Sub Save()
        SyncLock _lock
            WriteStore()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes a snapshot of _feeds in the format Load parses. FileMode.Create truncates the file
    ''' first. The body sits in a Finally block, and a thread abort raised while a Finally block
    ''' runs is deferred until the block completes, so a refresh abort cannot cut the file off
    ''' halfway.
    ''' </summary>
    Private Shared Sub WriteStore()
        If Not _loadFailed Then
            Dim feeds As PodcastFeed() = _feeds.ToArray()
            Try
            Finally
                Using stream As FileStream = DriveMediaSource.CreateWriteStream(_storePath, FileMode.Create)
                    Using writer As New StreamWriter(stream)
                        writer.WriteLine(CInt(AppState.ServiceHub.LibraryService.RefreshInterval))
                        writer.WriteLine(DateTime.UtcNow.Ticks)
                        ' A skip count of zero for the header records Load can step over.
                        writer.WriteLine(0)
                        For Each feed As PodcastFeed In feeds
                            writer.WriteLine(feed.FeedUrl.ToString())
                            writer.WriteLine(EscapeData(feed.Title))
                            writer.WriteLine(EscapeData(feed.Description))
                            writer.WriteLine(EscapeData(feed.Categories))
                            writer.WriteLine(feed.ImageUrl.ToString())
                            writer.WriteLine(feed.FeedKind.ToString())
                            ' Only the website and category are escaped. The archive and flag
                            ' digits are appended raw so Load can split them off after unescaping.
                            writer.WriteLine(EscapeData(feed.WebsiteUrl.ToString() & "|" & feed.Category) & If(Not feed.IsArchived, "|0", "|1") & If(Not feed.IsFlagged, "|0", "|1"))
                            writer.WriteLine(feed.FetchTime.Ticks)
                            writer.WriteLine(feed.IsPaused)
                            writer.WriteLine(CInt(feed.DownloadPolicy))
                            writer.WriteLine(CInt(feed.KeepEpisodes))
                            ' The "|~^" separators are inside the escaped text, and the trailing
                            ' separator is what Load checks to detect lookup fields. Without a
                            ' lookup name only the author is written.
                            writer.WriteLine("|" & If(feed.OverrideArtist, "Y", "N") & EscapeData(feed.Author & If(feed.LookupName Is Nothing, "", "|~^" & feed.LookupName & "|~^" & feed.LookupKey & "|~^")))
                            writer.WriteLine(feed.Episodes.Count)
                            For Each entry As PlaylistEntry In feed.Episodes
                                writer.WriteLine(EscapeData(entry.FilePath))
                                writer.WriteLine(entry.Path.ToString())
                                writer.WriteLine(entry.RedirectLocation.ToString())
                                writer.WriteLine(entry.IsPlayed)
                                writer.WriteLine(entry.IsCached)
                                writer.WriteLine(entry.HasDate)
                                writer.WriteLine(entry.DateSource.ToString())
                                writer.WriteLine(entry.IsDeleted)
                                writer.WriteLine(entry.PublishDate.Ticks)
                                writer.WriteLine(EscapeData(entry.GetTagValue(TagCode.EpisodeDescription)))
                            Next
                        Next
                        writer.Flush()
                        ' After flushing the writer's buffer into the stream, the stream is
                        ' flushed through a native helper so the data reaches the file before the
                        ' handles close.
                        NativeClipHelpers.FlushFileStream(stream)
                    End Using
                End Using
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Used for every path read from the store. The path comes back unchanged unless path mapping
    ''' is enabled and the resolver maps the short-path-expanded form, in which case the mapped path
    ''' is returned.
    ''' </summary>
    Private Shared Function MapPath(path As FilePath2) As FilePath2
        Dim mapped As FilePath2 = Nothing
        If Not AppState.PathMappingEnabled Then
            Return path
        ElseIf Not AppState.PathResolver.TryResolvePath(AppState.ShortPathResolver.ExpandShortPath(CStr(path)), mapped) Then
            Return path
        Else
            Return mapped
        End If
    End Function

    ''' <summary>
    ''' Post-load work. It rotates the loaded store into the backup, redirects downloaded episodes
    ''' whose files have vanished from an existing folder, re-queues pending downloads that the
    ''' DownloadManager does not know about, and starts the refresh timer.
    ''' </summary>
    Public Shared Sub ApplyChanges()
        If _backupPending Then
            FileService.MoveFile(_storePath, _backupPath, True, True)
        End If
        Dim missing As New List(Of PlaylistEntry)
        ' Caches one directory listing per folder so each folder is listed once, however many
        ' episodes live in it. A Nothing entry records a folder that does not exist.
        Dim folderFiles As New Dictionary(Of FolderPath, HashSet(Of FilePath2))(PathComparer.Default)
        Dim driveChecked As Boolean = False
        Dim driveMissing As Boolean = False
        For Each feed As PodcastFeed In _feeds
            For i As Integer = feed.Episodes.Count - 1 To 0 Step -1
                Dim entry As PlaylistEntry = feed.Episodes(i)
                If entry.IsUnresolved() Then
                    Dim folder As FolderPath = entry.Path.GetDirectory()
                    Dim files As HashSet(Of FilePath2) = Nothing
                    If Not folderFiles.TryGetValue(folder, files) Then
                        If Not FileSearch.FolderExists(folder) Then
                            ' The drive check runs once at most. If the first missing folder's
                            ' drive is unavailable, the whole scan stops, so episodes on an
                            ' unplugged drive are not treated as moved.
                            If Not driveChecked AndAlso Not VolumeService.IsDriveAvailable(CType(folder, FilePath2)) Then
                                driveMissing = True
                                Exit For
                            End If
                            files = Nothing
                            driveChecked = True
                        Else
                            files = New HashSet(Of FilePath2)(PathComparer2.Instance)
                            For Each file As FilePath2 In FileSearch.GetFiles(folder, Nothing, FileServices.SearchOption.TopDirectoryOnly, False)
                                files.Add(file)
                            Next
                        End If
                        folderFiles.Add(folder, files)
                    End If
                    ' Only episodes in an existing folder whose file is not in the listing are
                    ' redirected. Episodes in a missing folder on an available drive are left as
                    ' they are, and so are those marked NotAccessible.
                    If files IsNot Nothing AndAlso Not files.Contains(entry.Path) AndAlso entry.LoadState <> LoadState.NotAccessible Then
                        missing.Add(entry)
                    End If
                End If
            Next
            If driveMissing Then
                Exit For
            End If
        Next
        For Each entry As PlaylistEntry In missing
            entry.TryRedirect()
        Next
        If _pendingDownloads.Count > 0 Then
            For Each entry As PlaylistEntry In _pendingDownloads.Values
                ' A download state of 0 is taken as "not already known to the DownloadManager",
                ' which prevents queueing the same file twice.
                If CInt(DownloadManager.GetDownloadState(entry.Path)) = 0 Then
                    Dim feed As PodcastFeed = FindById(entry.TrackNumber)
                    Dim target As FilePath2 = GetEpisodeFilePath(feed, entry)
                    DownloadManager.QueueDownload(entry, entry.Path, target, DownloadKind.Podcast, Destination.File, feed.LookupName, feed.LookupKey)
                End If
            Next
        End If
        If AppState.ServiceHub.LibraryService.RefreshInterval <> UpdateInterval.Manually AndAlso _feeds.Count > 0 AndAlso NetworkState.IsNetworkAvailable() Then
            ' A due time of 0 starts a refresh at once. For OnStartup the period is -1, which the
            ' Timer treats as infinite, so that setting refreshes exactly once; EveryHour repeats
            ' every 3600000 ms.
            _refreshTimer = New System.Threading.Timer(New TimerCallback(AddressOf OnRefreshTimer), Nothing, 0L, GetRefreshPeriod())
        End If
    End Sub

    ''' <summary>
    ''' Maps the refresh interval to a Timer period in milliseconds: 3600000 is 60 × 60 × 1000 for
    ''' an hour, 86400000 is 24 hours and 604800000 is 7 days. Manually and OnStartup give -1,
    ''' meaning no repetition.
    ''' </summary>
    Private Shared Function GetRefreshPeriod() As Long
        Dim result As Long
        Select Case AppState.ServiceHub.LibraryService.RefreshInterval
            Case UpdateInterval.Manually, UpdateInterval.OnStartup
                result = -1L
            Case UpdateInterval.EveryHour
                result = 3600000L
            Case UpdateInterval.EveryDay
                result = 86400000L
            Case UpdateInterval.EveryWeek
                result = 604800000L
        End Select
        Return result
    End Function

    Private Shared Sub OnRefreshTimer(state As Object)
        StartRefreshAll()
    End Sub

    ''' <summary>
    ''' Refreshes every feed on a new background thread, first aborting any refresh already running.
    ''' Nothing is started when there are no feeds.
    ''' </summary>
    Public Shared Sub StartRefreshAll()
        If _refreshThread IsNot Nothing AndAlso _refreshThread.IsAlive Then
            _refreshThread.Abort()
        End If
        If _feeds.Count > 0 Then
            _refreshThread = New Thread(
                Sub()
                    Dim feed As PodcastFeed = Nothing
                    Try
                        Dim coverFolder As FolderPath = CacheFolders.GetSubscriptionsFolder()
                        Dim downloadsQueued As Boolean = False
                        Dim anyChanged As Boolean = False
                        ' The loop works on a copy of the list, so feeds added or removed
                        ' meanwhile do not disturb the iteration; removals still affect the shared
                        ' episode lists.
                        Dim feeds As New List(Of PodcastFeed)(_feeds)
                        ' Failure tracking restarts with each full refresh; feeds that fail this
                        ' time are appended below and hidden.
                        AppState.FailedFeedCount = 0
                        AppState.FailedFeedUrls = Nothing
                        IsRefreshing = True
                        For index As Integer = 0 To feeds.Count - 1
                            Try
                                feed = feeds(index)
                                If feed.IsArchived Then
                                    Continue For
                                End If
                                Dim progress As RefreshProgressHandler = _progressHandlers
                                If progress IsNot Nothing Then
                                    progress.Invoke(index, feeds.Count)
                                End If
                                feed.IsHidden = False
                                ' A cover image outside the subscriptions cache folder is copied
                                ' in, named after the sanitized title with the original extension.
                                ' The feed and each episode's embedded artwork link are repointed
                                ' at the copy. A missing source image clears ImageUrl, and copy
                                ' errors are ignored.
                                If Not feed.ImageUrl.IsEmpty() AndAlso Not coverFolder.IsUnderPathString(feed.ImageUrl) Then
                                    Dim coverPath As FilePath2 = TempFiles.ResolveFile(coverFolder, TempFiles.SanitizeFileName(feed.Title) & feed.ImageUrl.GetExtension())
                                    Try
                                        If Not FileService.FileExists(feed.ImageUrl) Then
                                            feed.ImageUrl = FilePath2.Empty
                                        Else
                                            If Not FileService.FileExists(coverPath) Then
                                                FileService.CopyFile(feed.ImageUrl, coverPath, False)
                                            End If
                                            feed.ImageUrl = coverPath
                                            For Each entry As PlaylistEntry In feed.Episodes
                                                For Each link As ArtworkLink In entry.Artwork
                                                    If link.HasEmbedding() Then
                                                        link.SetPath(coverPath)
                                                    End If
                                                Next
                                            Next
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                                feed.ResolveCoverImage()
                                If RefreshFeed(feed, downloadsQueued) <> FeedUpdateResult.None Then
                                    anyChanged = True
                                End If
                            Catch ex As Exception
                                ' A failing feed is hidden and its URL is appended with a NUL
                                ' separator. After failures for URL A and then URL B the list
                                ' reads "A", NUL, "B", the form Load splits on the next start.
                                feed.IsHidden = True
                                If AppState.FailedFeedUrls IsNot Nothing Then
                                    AppState.FailedFeedUrls &= vbNullChar
                                End If
                                AppState.FailedFeedUrls = AppState.FailedFeedUrls & feed.FeedUrl
                                AppState.FailedFeedCount += 1
                                If Not TypeOf ex Is ThreadAbortException Then
                                    ErrorLog.LogWithTimestamp("refresh subscription " & feed.Title & " failed: " & ex.Message)
                                End If
                            End Try
                        Next
                        IsRefreshing = False
                        AppState.LastRefreshTime = DateTime.UtcNow
                        ' The store is saved only when some feed reported a change. Listeners run
                        ' on this background thread.
                        If anyChanged Then
                            Save()
                            Dim completed As RefreshCompletedHandler = _refreshCompletedHandlers
                            If completed IsNot Nothing Then
                                completed.Invoke()
                            End If
                        End If
                    Catch ex As Exception
                        ErrorLog.LogWithTimestamp("refresh subscriptions failed:" & ex.Message)
                    Finally
                        IsRefreshing = False
                        Dim finished As RefreshFinishedHandler = _refreshFinishedHandlers
                        If finished IsNot Nothing Then
                            finished.Invoke()
                        End If
                    End Try
                End Sub) With {.IsBackground = True}
            _refreshThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' A Nothing argument means refresh everything. Otherwise the running refresh is aborted and
    ''' one feed is refreshed on its own background thread.
    ''' </summary>
    Public Shared Sub StartRefresh(feed As PodcastFeed)
        If feed Is Nothing Then
            StartRefreshAll()
            Return
        End If
        If _refreshThread IsNot Nothing AndAlso _refreshThread.IsAlive Then
            _refreshThread.Abort()
        End If
        _refreshThread = New Thread(New ParameterizedThreadStart(AddressOf RefreshOne)) With {.IsBackground = True}
        _refreshThread.Start(feed)
    End Sub

    ''' <summary>
    ''' Thread body for single-feed refreshes. It saves and notifies only when RefreshFeed reports a
    ''' change, and logs failures instead of rethrowing them on the thread.
    ''' </summary>
    Private Shared Sub RefreshOne(state As Object)
        Dim feed As PodcastFeed = DirectCast(state, PodcastFeed)
        Dim downloadsQueued As Boolean
        Try
            If RefreshFeed(feed, downloadsQueued) <> FeedUpdateResult.None Then
                Save()
                Dim refreshed As SubscriptionRefreshedHandler = _subscriptionRefreshedHandlers
                If refreshed IsNot Nothing Then
                    refreshed.Invoke(feed)
                End If
            End If
        Catch ex As Exception
            ErrorLog.LogWithTimestamp("refresh subscription " & feed.Title & " failed:: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the feed, queues downloads according to its download policy, saves metadata for new
    ''' episodes, trims local copies beyond the episode scope, and fills missing tags. It returns
    ''' the fetch result with DownloadsQueued and EpisodesRemoved added as flags.
    ''' </summary>
    Private Shared Function RefreshFeed(feed As PodcastFeed, ByRef downloadsQueued As Boolean) As FeedUpdateResult
        If feed.FeedUrl.IsEmpty() Then
            Return FeedUpdateResult.None
        End If
        Dim result As FeedUpdateResult = feed.RefreshFromFeed()
        Dim playedOnly As Boolean = False
        Dim keepCount As Integer
        ' keepCount is the number of local episodes to keep. AllUnplayedEpisodes uses 0 and
        ' restricts trimming to played episodes, so every played local copy is deleted. In
        ' DownloadAllNew a keepCount of 0 means no download limit.
        Select Case feed.KeepEpisodes
            Case EpisodeScope.AllEpisodes
                keepCount = Integer.MaxValue
            Case EpisodeScope.AllUnplayedEpisodes
                keepCount = 0
                playedOnly = True
            Case EpisodeScope.MostRecentEpisode
                keepCount = 1
            Case EpisodeScope.Last2Episodes
                keepCount = 2
            Case EpisodeScope.Last3Episodes
                keepCount = 3
            Case EpisodeScope.Last4Episodes
                keepCount = 4
            Case EpisodeScope.Last5Episodes
                keepCount = 5
            Case EpisodeScope.Last10Episodes
                keepCount = 10
        End Select
        Select Case feed.DownloadPolicy
            Case DownloadPolicy.DownloadMostRecent
                Dim first As PlaylistEntry = feed.GetFirstEpisode()
                If first IsNot Nothing Then
                    ' An episode that HasResolvedDate still reports as unresolved but the
                    ' DownloadManager has no record of (state 0) gets its request flag cleared, so
                    ' it is requested again below.
                    If first.HasResolvedDate() AndAlso CInt(DownloadManager.GetDownloadState(first.Path)) = 0 Then
                        first.HasDate = False
                    End If
                    If Not first.HasDate AndAlso Not first.IsDeleted Then
                        Dim target As FilePath2 = GetEpisodeFilePath(feed, first)
                        downloadsQueued = True
                        first.HasDate = True
                        first.DateSource = FilePath2.Empty
                        first.IsDeleted = False
                        DownloadManager.QueueDownload(first, first.Path, target, DownloadKind.Podcast, Destination.File, feed.LookupName, feed.LookupKey)
                        result = result Or FeedUpdateResult.DownloadsQueued
                    End If
                End If
            Case DownloadPolicy.DownloadAllNew
                Dim position As Integer = 0
                For Each entry As PlaylistEntry In feed.Episodes
                    If entry.HasResolvedDate() AndAlso CInt(DownloadManager.GetDownloadState(entry.Path)) = 0 Then
                        entry.HasDate = False
                    End If
                    If Not entry.HasDate AndAlso Not entry.IsDeleted Then
                        ' position counts every episode in list order, including those skipped.
                        ' With Last3Episodes only episodes at positions 0 to 2 can be queued.
                        If keepCount = 0 OrElse position < keepCount Then
                            Dim target As FilePath2 = GetEpisodeFilePath(feed, entry)
                            downloadsQueued = True
                            entry.HasDate = True
                            entry.DateSource = FilePath2.Empty
                            entry.IsDeleted = False
                            DownloadManager.QueueDownload(entry, entry.Path, target, DownloadKind.Podcast, Destination.File, feed.LookupName, feed.LookupKey)
                            result = result Or FeedUpdateResult.DownloadsQueued
                        End If
                    End If
                    position += 1
                Next
        End Select
        ' When new episodes arrived, the metadata is saved for each episode that has a path, is
        ' not loaded, and whose DateModified exactly equals this fetch's FetchTime.
        If (result And FeedUpdateResult.NewEpisodes) = FeedUpdateResult.NewEpisodes Then
            TrackLibrary.SetDirty(False)
            For Each entry As PlaylistEntry In feed.Episodes
                If Not entry.Path.IsEmpty() AndAlso Not entry.IsLoaded AndAlso DateTime.Compare(entry.DateModified, feed.FetchTime) = 0 Then
                    TrackLibrary.SaveMetadata(entry)
                End If
            Next
        End If
        ' Trimming. The first loop counts candidates: local, unloaded, uncached episodes, and only
        ' played ones for AllUnplayedEpisodes. The second loop walks from the end of the list and
        ' deletes until the excess is gone. With Last3Episodes and 5 candidates, the last two
        ' deletable ones go. Episodes in the play queue are skipped and do not reduce the excess.
        If feed.KeepEpisodes <> EpisodeScope.AllEpisodes Then
            Dim candidates As Integer = 0
            For Each entry As PlaylistEntry In feed.Episodes
                If Not entry.IsLoaded AndAlso entry.IsUnresolved() AndAlso Not entry.IsCached Then
                    If Not playedOnly OrElse entry.PlayCount > 0 Then
                        candidates += 1
                    End If
                End If
            Next
            Dim excess As Integer = candidates - keepCount
            If excess > 0 Then
                For i As Integer = feed.Episodes.Count - 1 To 0 Step -1
                    Dim entry As PlaylistEntry = feed.Episodes(i)
                    If Not entry.IsLoaded AndAlso entry.IsUnresolved() AndAlso Not entry.IsCached Then
                        If Not playedOnly OrElse entry.PlayCount > 0 Then
                            If Not AppState.AppHost.IsInPlayQueue(entry) Then
                                ' The local file is removed and the entry is pointed back at its
                                ' RedirectLocation with IsDeleted set, so the download loops above
                                ' will not fetch it again.
                                FileService.DeleteFile(entry.Path, True)
                                entry.Path = entry.RedirectLocation
                                entry.IsDeleted = True
                                entry.DateSource = FilePath2.Empty
                                If entry.IsInLibrary Then
                                    TrackLibrary.SaveMetadata(entry)
                                Else
                                    ' Removal from a shared episode list happens under _lock
                                    ' because lookups such as FindEpisode iterate these lists
                                    ' while holding it.
                                    SyncLock _lock
                                        feed.Episodes.RemoveAt(i)
                                    End SyncLock
                                    TrackLibrary.DisconnectTrack(CType(entry, MediaFile))
                                End If
                                result = result Or FeedUpdateResult.EpisodesRemoved
                                excess -= 1
                                If excess = 0 Then
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
        ' Episodes that are open but have no title get their tags read from the file and saved.
        For i As Integer = feed.Episodes.Count - 1 To 0 Step -1
            Dim entry As PlaylistEntry = feed.Episodes(i)
            If entry.IsUnresolved() AndAlso entry.LoadState = LoadState.Opened AndAlso Not entry.HasTagValue(TagCode.Title) Then
                entry.FillTags(False)
                TrackLibrary.SaveMetadata(entry)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Download callback. Only completed downloads whose output is an episode trigger a save, then
    ''' the StoreSaved and Changed notifications, in that order, so listeners see the saved state.
    ''' </summary>
    Private Shared Sub OnDownloadStateChanged(item As DownloadItem)
        If item.IsCompleted() AndAlso TypeOf item._output Is PlaylistEntry Then
            Save()
            Dim saved As StoreSavedHandler = _storeSavedHandlers
            If saved IsNot Nothing Then
                saved.Invoke()
            End If
            Dim changed As ChangedHandler = _changedHandlers
            If changed IsNot Nothing Then
                changed.Invoke()
            End If
        End If
    End Sub

    ''' <summary>
    ''' URI-escapes text for the store and returns "" for null or empty input. When escaping throws,
    ''' the text is cut to its first half and tried again. A 40000-character text that fails is
    ''' retried at 20000, then 10000, and so on. Once the length falls below 2 it gives up and
    ''' returns "".
    ''' </summary>
    Private Shared Function EscapeData(text As String) As String
        If Not String.IsNullOrEmpty(text) Then
            Do
                Try
                    Return Uri.EscapeDataString(text)
                Catch ex As Exception
                End Try
                text = text.Substring(0, text.Length \ 2)
            Loop While text.Length >= 2
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Adds the feed when the list does not already contain it and writes the store under _lock.
    ''' The optional refresh starts outside the lock, so the write does not wait on the network.
    ''' </summary>
    Public Shared Sub SaveSubscription(feed As PodcastFeed, refresh As Boolean)
        SyncLock _lock
            If Not _feeds.Contains(feed) Then
                _feeds.Add(feed)
            End If
            WriteStore()
        End SyncLock
        If refresh Then
            If _refreshThread IsNot Nothing AndAlso _refreshThread.IsAlive Then
                _refreshThread.Abort()
            End If
            _refreshThread = New Thread(New ParameterizedThreadStart(AddressOf RefreshOne)) With {.IsBackground = True}
            _refreshThread.Start(feed)
        End If
    End Sub

    Private Shared Sub OnPlaybackRefresh()
        Dim current As MediaFile = PlaybackService.GetPlayingFile()
        ' An episode counts as played once the player position reaches 20000 while it is the
        ' playing file and IsReadyToLoad holds.
        If PlaybackService.GetPlayerStatus().Position >= 20000 AndAlso TypeOf current Is PlaylistEntry Then
            Dim entry As PlaylistEntry = DirectCast(current, PlaylistEntry)
            If entry.IsReadyToLoad() Then
                entry.IsPlayed = True
                ' The playing object may not be the instance stored in the feed, so the stored
                ' entry is looked up by path and marked too. Changed is raised only when it is
                ' found.
                entry = FindEpisode(entry.Path)
                If entry IsNot Nothing Then
                    entry.IsPlayed = True
                    Dim changed As ChangedHandler = _changedHandlers
                    If changed IsNot Nothing Then
                        changed.Invoke()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called when episodes stored under oldFolder must move. Feeds with no folder of their own are
    ''' relocated to their computed default. Feeds whose FeedKind folder lies under oldFolder keep
    ''' their relative path but are rebased onto the current library folder.
    ''' </summary>
    Public Shared Sub RelocateFolder(oldFolder As FolderPath)
        Dim movedFiles As New List(Of FilePath2)
        SyncLock _lock
            For Each feed As PodcastFeed In _feeds
                If feed.FeedKind.IsEmpty() Then
                    RelocateEpisodes(feed, movedFiles)
                ElseIf feed.FeedKind.IsUnder(oldFolder) Then
                    Dim newFolder As FolderPath = FolderPath.Combine(AppState.ServiceHub.LibraryService.LibraryFolder, CStr(feed.FeedKind.GetRelativeTo(oldFolder)))
                    MoveEpisodesTo(feed, newFolder, movedFiles, Nothing)
                    feed.FeedKind = newFolder
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Moves the store and its backup into the given folder, switches the library folder to it,
    ''' then lets Commit relocate episodes and rewrite the store at the new path. Nothing happens
    ''' when the folder is already the library folder.
    ''' </summary>
    Public Shared Sub MoveStorage(folder As FolderPath)
        If folder <> AppState.ServiceHub.LibraryService.LibraryFolder Then
            Dim movedFiles As New List(Of FilePath2)
            If FileService.FileExists(_storePath) Then
                movedFiles.Add(_storePath)
                FileService.MoveFile(_storePath, TempFiles.ResolveFile(folder, "Subscriptions.dat"), False, False)
            End If
            Dim backupPath As FilePath2 = TempFiles.ResolveFile(AppState.ServiceHub.LibraryService.LibraryFolder, "Subscriptions.bak")
            If FileService.FileExists(backupPath) Then
                movedFiles.Add(backupPath)
                Dim newBackupPath As FilePath2 = TempFiles.ResolveFile(folder, "Subscriptions.bak")
                FileService.MoveFile(backupPath, newBackupPath, False, False)
            End If
            AppState.ServiceHub.LibraryService.SetLibraryFolder(folder)
            Commit(movedFiles)
        End If
    End Sub

    ''' <summary>
    ''' Public form of Commit with no files moved: episodes are relocated to their computed paths
    ''' and the store is rewritten.
    ''' </summary>
    Public Shared Sub Commit()
        Commit(New List(Of FilePath2))
    End Sub

    ''' <summary>
    ''' _storePath is re-resolved before writing because the library folder may have changed. After
    ''' the lock is released, each moved file's old path is dropped from the file cache and its
    ''' folder is re-indexed.
    ''' </summary>
    Private Shared Sub Commit(movedFiles As List(Of FilePath2))
        SyncLock _lock
            For Each feed As PodcastFeed In _feeds
                RelocateEpisodes(feed, movedFiles)
            Next
            _storePath = TempFiles.ResolveFile(AppState.ServiceHub.LibraryService.LibraryFolder, "Subscriptions.dat")
            WriteStore()
        End SyncLock
        Dim selection As New TrackSelection
        Dim folders As New List(Of FolderPath)
        For Each file As FilePath2 In movedFiles
            If Not folders.Contains(file.GetDirectory()) Then
                folders.Add(file.GetDirectory())
            End If
            FileService.ForgetFile(file, True)
        Next
        DeviceRegistry.IndexPaths(selection, folders, Nothing)
    End Sub

    ''' <summary>
    ''' Relocates the feed's episodes and writes the store under _lock, then deletes each path
    ''' RelocateEpisodes recorded, which are the locations the files were moved away from.
    ''' </summary>
    Public Shared Sub RemoveSubscription(feed As PodcastFeed)
        Dim movedFiles As New List(Of FilePath2)
        SyncLock _lock
            RelocateEpisodes(feed, movedFiles)
            WriteStore()
        End SyncLock
        For Each file As FilePath2 In movedFiles
            FileService.DeleteFile(file, True)
        Next
    End Sub

    ''' <summary>
    ''' Chooses the destination rule. With a naming template, the folder is left empty and
    ''' MoveEpisodesTo builds each path from the pattern; otherwise every file goes into
    ''' GetEpisodeFolder(feed) under its current name.
    ''' </summary>
    Private Shared Sub RelocateEpisodes(feed As PodcastFeed, movedFiles As List(Of FilePath2))
        Dim pattern As PathPattern
        Dim folder As FolderPath
        If AppState.ServiceHub.LibraryService.UseNamingTemplate() Then
            pattern = AppState.ServiceHub.LibraryService.GetNamingTemplate(feed)
            folder = FolderPath.Empty
        Else
            pattern = Nothing
            folder = GetEpisodeFolder(feed)
        End If
        MoveEpisodesTo(feed, folder, movedFiles, pattern)
    End Sub

    ''' <summary>
    ''' An empty folder is the signal to use the pattern, so pattern must not be Nothing when folder
    ''' is empty. A file is moved on disk only if it exists and the target is free. The library
    ''' path, entry Path and DateSource are updated whether or not a file was moved.
    ''' </summary>
    Private Shared Sub MoveEpisodesTo(feed As PodcastFeed, folder As FolderPath, movedFiles As List(Of FilePath2), pattern As PathPattern)
        For Each entry As PlaylistEntry In feed.Episodes
            If entry.IsUnresolved() Then
                Dim target As FilePath2
                If folder.IsEmpty() Then
                    target = pattern.BuildFilePath(CType(entry, MediaFile), Nothing)
                Else
                    target = TempFiles.ResolveFile(folder, entry.Path.GetFileName())
                End If
                If target <> entry.Path Then
                    If FileService.FileExists(entry.Path) AndAlso Not FileService.FileExists(target) Then
                        movedFiles.Add(entry.Path)
                        FileService.MoveFile(entry.Path, target, False, False)
                    End If
                    TrackLibrary.MoveTrackPath(entry.Path, target)
                    entry.Path = target
                    entry.DateSource = target
                End If
            End If
        Next
    End Sub

    Public Shared Function TryAddFeed(url As FilePath2) As Boolean
        Try
            Dim requester As New HttpRequester(30000)
            If url.GetRaw().StartsWith("feed://", StringComparison.Ordinal) Then
                url = CType("http://" & url.GetRaw().Substring(7), FilePath2)
            End If
            Dim feed As PodcastFeed = FindByUrl(url)
            If feed Is Nothing AndAlso PodcastFeed.TryParseFeed(requester.GetString2(url), feed) AndAlso feed.Episodes.Count > 0 Then
                feed.FeedUrl = url
                feed.IsPaused = False
                feed.DownloadPolicy = AppState.ServiceHub.LibraryService.DefaultDownloadPolicy
                feed.KeepEpisodes = AppState.ServiceHub.LibraryService.DefaultEpisodeScope
                ' The cover is fetched, converted to JPEG and stored as <sanitized title>.jpg in
                ' the subscriptions cache. If any step fails, ImageUrl is cleared instead, so a
                ' broken image does not block the subscription.
                If Not feed.ImageUrl.IsEmpty() Then
                    Try
                        Dim coverPath As FilePath2 = TempFiles.ResolveFile(CacheFolders.GetSubscriptionsFolder(), TempFiles.SanitizeFileName(feed.Title) & ".jpg")
                        ImageLoader.SaveImage(ImageLoader.ConvertImage(DownloadManager.FetchData(feed.ImageUrl), ImageFormat.Jpeg, Size.Empty), coverPath)
                        feed.ImageUrl = coverPath
                    Catch ex As Exception
                        feed.ImageUrl = FilePath2.Empty
                    End Try
                End If
                SaveSubscription(feed, True)
                Return True
            End If
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Marks the episode as requested and queues its download from RedirectLocation to the computed
    ''' episode path, then saves so the request survives a restart.
    ''' </summary>
    Public Shared Sub RequeueEpisode(feed As PodcastFeed, entry As PlaylistEntry)
        entry.HasDate = True
        entry.DateSource = FilePath2.Empty
        DownloadManager.QueueDownload(entry, entry.RedirectLocation, GetEpisodeFilePath(feed, entry), DownloadKind.Podcast, Destination.File, feed.LookupName, feed.LookupKey)
        Save()
    End Sub

    ''' <summary>
    ''' Swaps in the entry with the same InstanceId. Exit For only leaves the inner loop, so the
    ''' remaining feeds are still searched.
    ''' </summary>
    Public Shared Sub ReplaceEpisode(entry As PlaylistEntry)
        SyncLock _lock
            For Each feed As PodcastFeed In _feeds
                For i As Integer = 0 To feed.Episodes.Count - 1
                    If feed.Episodes(i).InstanceId = entry.InstanceId Then
                        feed.Episodes(i) = entry
                        Exit For
                    End If
                Next
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Detaches the feed's episodes and removes the first feed with the same URL under _lock,
    ''' writing the store only if one was removed. The local cover file is then deleted, and if
    ''' requested, the files the detach returned.
    ''' </summary>
    Public Shared Sub DeleteSubscription(feed As PodcastFeed, deleteFiles As Boolean)
        Dim imagePath As FilePath2 = feed.ImageUrl
        Dim files As List(Of MediaFile)
        SyncLock _lock
            files = SubscriptionFileHelper.DetachSubscriptions(feed.Episodes.ToArray())
            For i As Integer = 0 To _feeds.Count - 1
                If _feeds(i).FeedUrl = feed.FeedUrl Then
                    _feeds.RemoveAt(i)
                    WriteStore()
                    Exit For
                End If
            Next
        End SyncLock
        If imagePath.GetPathKind() = FileKind2.Local Then
            FileService.DeleteFile(imagePath, True)
        End If
        If deleteFiles Then
            DragDropUtil.DeleteFiles(files)
        End If
    End Sub

    ''' <summary>
    ''' Scans feeds and episodes from the end and returns at the first episode whose Path equals the
    ''' argument. Returning from inside SyncLock still releases the lock.
    ''' </summary>
    Public Shared Function ContainsEpisodeUrl(path As FilePath2) As Boolean
        SyncLock _lock
            For i As Integer = _feeds.Count - 1 To 0 Step -1
                Dim episodes As List(Of PlaylistEntry) = _feeds(i).Episodes
                For j As Integer = episodes.Count - 1 To 0 Step -1
                    If episodes(j).Path = path Then
                        Return True
                    End If
                Next
            Next
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Sums CountDownloaded over all real feeds; the pseudo-feeds are not in _feeds and are not
    ''' counted.
    ''' </summary>
    Public Shared Function GetUnreadCount() As Integer
        SyncLock _lock
            Dim count As Integer = 0
            For i As Integer = _feeds.Count - 1 To 0 Step -1
                count += _feeds(i).CountDownloaded()
            Next
            Return count
        End SyncLock
    End Function

    Public Shared Function GetEpisodeFolder(feed As PodcastFeed) As FolderPath
        Return GetEpisodeFolder(feed, AppState.ServiceHub.LibraryService.LibraryFolder, False)
    End Function

    ''' <summary>
    ''' A feed's own FeedKind folder is used as it is, or, when relocating, by its last name under
    ''' baseFolder. Otherwise episodes go in baseFolder\&lt;sanitized feed host&gt;, with "Unknown"
    ''' when the URL has no host.
    ''' </summary>
    Private Shared Function GetEpisodeFolder(feed As PodcastFeed, baseFolder As FolderPath, relocate As Boolean) As FolderPath
        If Not feed.FeedKind.IsEmpty() Then
            If Not relocate Then
                Return feed.FeedKind
            Else
                Return FolderPath.Combine(baseFolder, feed.FeedKind.GetFileName())
            End If
        Else
            Dim host As String = feed.FeedUrl.GetHost()
            Return FolderPath.Combine(baseFolder, FolderPath.SanitizeName(If(String.IsNullOrEmpty(host), "Unknown", host)))
        End If
    End Function

    Public Shared Function GetEpisodeFilePath(feed As PodcastFeed, entry As PlaylistEntry) As FilePath2
        Return GetEpisodeFilePath(feed, entry, AppState.ServiceHub.LibraryService.LibraryFolder, False)
    End Function

    ''' <summary>
    ''' Builds the local file path for an episode download. An absolute URI contributes only its
    ''' LocalPath, so the query string is dropped. An extension that is missing or not audio or
    ''' video is replaced by one from the MIME type: MP3 gives .mp3, AAC gives .m4a, and with no
    ''' extension and no match .mp3 is used.
    ''' </summary>
    Public Shared Function GetEpisodeFilePath(feed As PodcastFeed, entry As PlaylistEntry, baseFolder As FolderPath, relocate As Boolean) As FilePath2
        Dim result As FilePath2
        Dim sourcePath As FilePath2
        Dim parsedUri As Uri = Nothing
        If Not Uri.TryCreate(entry.Path.ToString(), UriKind.Absolute, parsedUri) Then
            sourcePath = entry.Path
        Else
            sourcePath = New FilePath2(parsedUri.LocalPath)
        End If
        Dim extension As String = sourcePath.GetExtension()
        Dim cut As Integer = extension.IndexOfAny(New Char() {"?"c, "#"c})
        ' A non-URI path can still carry "?" or "#" in its extension; the file name is cut just
        ' before that character, so ".mp3?x=1" becomes ".mp3".
        If cut <> -1 Then
            sourcePath.SetFileName(sourcePath.GetNameWithoutExtension() & extension.Substring(0, cut))
        End If
        ' AndAlso binds tighter than OrElse, so this reads: empty, or neither an audio nor a video
        ' extension.
        If extension.Length = 0 OrElse Not TagReader.IsAudioFile(CType(extension, FilePath2)) AndAlso Not TagReader.IsVideoFile(CType(extension, FilePath2)) Then
            Select Case TagReader.GetFormatFromMimeType(entry.GetTagValue(TagCode.FileMimeType))
                Case AudioFormat.Mp3
                    extension = ".mp3"
                Case AudioFormat.Aac
                    extension = ".m4a"
                Case Else
                    If extension.Length = 0 Then
                        extension = ".mp3"
                    End If
            End Select
        End If
        If relocate OrElse Not AppState.ServiceHub.LibraryService.UseNamingTemplate() Then
            Dim title As String = entry.GetTagValue(TagCode.Title)
            If feed Is Nothing Then
                If title.Length = 0 Then
                    result = TempFiles.ResolveFile(baseFolder, TempFiles.SanitizeFileName(Uri.UnescapeDataString(CStr(sourcePath))))
                Else
                    ' Keeps folder, title and extension within 258 characters. A 230-character
                    ' folder with ".mp3" leaves 258 - 230 - 4 = 24 characters for the title.
                    If baseFolder.Path.Length + title.Length + extension.Length > 258 Then
                        title = title.Substring(0, 258 - baseFolder.Path.Length - extension.Length)
                    End If
                    result = TempFiles.ResolveFile(baseFolder, TempFiles.SanitizeFileName(title & extension))
                End If
            Else
                Dim folder As FolderPath = GetEpisodeFolder(feed, baseFolder, relocate)
                If title.Length = 0 Then
                    result = TempFiles.ResolveFile(GetEpisodeFolder(feed, baseFolder, relocate), TempFiles.SanitizeFileName(Uri.UnescapeDataString(CStr(sourcePath))))
                Else
                    If folder.Path.Length + title.Length + extension.Length > 258 Then
                        title = title.Substring(0, 258 - folder.Path.Length - extension.Length)
                    End If
                    result = TempFiles.ResolveFile(folder, TempFiles.SanitizeFileName(title & extension))
                End If
            End If
        Else
            ' With a naming template and no relocation, the whole path comes from the feed's
            ' template, using the extension chosen above.
            result = AppState.ServiceHub.LibraryService.GetNamingTemplate(feed).BuildFilePath(CType(entry, MediaFile), extension)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the stored entry whose Path equals the argument, searching from the last feed and
    ''' last episode backward; Nothing when none matches.
    ''' </summary>
    Public Shared Function FindEpisode(path As FilePath2) As PlaylistEntry
        SyncLock _lock
            For i As Integer = _feeds.Count - 1 To 0 Step -1
                Dim episodes As List(Of PlaylistEntry) = _feeds(i).Episodes
                For j As Integer = episodes.Count - 1 To 0 Step -1
                    If episodes(j).Path = path Then
                        Return episodes(j)
                    End If
                Next
            Next
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' -2 and -1 map to the pseudo-feeds; any other id is matched against InstanceId of the real
    ''' feeds.
    ''' </summary>
    Public Shared Function FindById(id As Integer) As PodcastFeed
        SyncLock _lock
            If id = -2 Then
                Return AllSubscription
            End If
            If id = -1 Then
                Return RecentSubscription
            End If
            For i As Integer = _feeds.Count - 1 To 0 Step -1
                If _feeds(i).InstanceId = id Then
                    Return _feeds(i)
                End If
            Next
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' The raw strings "All" and "Recent" map to the pseudo-feeds; other URLs are compared with the
    ''' feed URLs. The lock is released before the final Nothing is returned.
    ''' </summary>
    Public Shared Function FindByUrl(url As FilePath2) As PodcastFeed
        SyncLock _lock
            If url.GetRaw() = "All" Then
                Return AllSubscription
            End If
            If url.GetRaw() = "Recent" Then
                Return RecentSubscription
            End If
            For i As Integer = _feeds.Count - 1 To 0 Step -1
                If _feeds(i).FeedUrl = url Then
                    Return _feeds(i)
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the feed that holds an entry with the same InstanceId, not the same object, so a
    ''' replaced copy of an episode still finds its feed.
    ''' </summary>
    Public Shared Function FindByEpisode(entry As PlaylistEntry) As PodcastFeed
        SyncLock _lock
            Dim id As Integer = entry.InstanceId
            For i As Integer = _feeds.Count - 1 To 0 Step -1
                Dim episodes As List(Of PlaylistEntry) = _feeds(i).Episodes
                For j As Integer = episodes.Count - 1 To 0 Step -1
                    If episodes(j).InstanceId = id Then
                        Return _feeds(i)
                    End If
                Next
            Next
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' The new list is created inside the lock, so callers can iterate it freely, though the feed
    ''' objects themselves are still shared.
    ''' </summary>
    Public Shared Function GetSubscriptionsSnapshot() As List(Of PodcastFeed)
        SyncLock _lock
            Return New List(Of PodcastFeed)(_feeds)
        End SyncLock
    End Function

    ''' <summary>
    ''' A Nothing category matches every feed. The filter keeps all feeds, only flagged ones, or
    ''' only those with downloaded episodes. Results are sorted by title, ignoring case.
    ''' </summary>
    Public Shared Function FilterSubscriptions(category As String, filter As EpisodeFilter) As List(Of PodcastFeed)
        SyncLock _lock
            Dim result As New List(Of PodcastFeed)
            For Each feed As PodcastFeed In _feeds
                If category Is Nothing OrElse String.Compare(feed.Category, category, StringComparison.OrdinalIgnoreCase) = 0 Then
                    If filter = EpisodeFilter.All OrElse (filter = EpisodeFilter.Flagged AndAlso feed.IsFlagged OrElse filter = EpisodeFilter.Downloaded AndAlso feed.CountDownloaded() > 0) Then
                        result.Add(feed)
                    End If
                End If
            Next
            result.Sort(New TitleComparer)
            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds an episode list for a view. -2 lists ready episodes of every feed in the category, -1
    ''' lists recent episodes grouped by day and feed, and any other id returns that feed's sorted
    ''' episodes. Header entries have an empty Path and carry the feed id in TrackNumber.
    ''' </summary>
    Public Shared Function GetEpisodes(subscriptionId As Integer, category As String, reverse As Boolean, withHeaders As Boolean) As List(Of PlaylistEntry)
        SyncLock _lock
            If subscriptionId = -2 Then
                Dim result As New List(Of PlaylistEntry)
                For Each feed As PodcastFeed In _feeds
                    If category Is Nothing OrElse String.Compare(feed.Category, category, StringComparison.OrdinalIgnoreCase) = 0 Then
                        Dim isFirst As Boolean = True
                        For Each entry As PlaylistEntry In feed.GetEpisodes(reverse)
                            If entry.IsReadyToLoad() Then
                                ' The header is added before a feed's first ready episode, so
                                ' feeds with no ready episodes get no header.
                                If isFirst Then
                                    isFirst = False
                                    If withHeaders Then
                                        Dim header As New PlaylistEntry With {.Path = FilePath2.Empty, .TrackNumber = entry.TrackNumber}
                                        header.SetTagValue(TagCode.Title, feed.Title)
                                        result.Add(header)
                                    End If
                                End If
                                result.Add(entry)
                            End If
                        Next
                    End If
                Next
                Return result
            End If
            If subscriptionId = -1 Then
                Dim latestByDay As New Dictionary(Of String, DateTime)(StringComparer.Ordinal)
                Dim recent As New List(Of PlaylistEntry)
                ' 155520000000000 ticks of 100 ns is 15552000 seconds, 180 days, so only episodes
                ' published in the last 180 days are listed.
                Dim cutoff As Long = DateTime.UtcNow.Ticks - 155520000000000L
                For Each feed As PodcastFeed In _feeds
                    If category Is Nothing OrElse String.Compare(feed.Category, category, StringComparison.OrdinalIgnoreCase) = 0 Then
                        For Each entry As PlaylistEntry In feed.Episodes
                            If entry.PublishDate.Ticks > cutoff Then
                                ' The key is publish day plus feed id, so all of one feed's
                                ' episodes from one day form a group. The group records the latest
                                ' publish time of that group.
                                Dim key As String = entry.PublishDate.Date.Ticks.ToString("0000000000000000000") & CStr(entry.TrackNumber)
                                Dim latest As DateTime
                                If Not latestByDay.TryGetValue(key, latest) Then
                                    latestByDay.Add(key, entry.PublishDate)
                                ElseIf DateTime.Compare(entry.PublishDate, latest) > 0 Then
                                    latestByDay(key) = entry.PublishDate
                                End If
                                recent.Add(entry)
                            End If
                        Next
                    End If
                Next
                Dim entries As PlaylistEntry() = recent.ToArray()
                Dim sortKeys(recent.Count - 1) As String
                For i As Integer = 0 To entries.Length - 1
                    Dim entry As PlaylistEntry = entries(i)
                    Dim key As String = entry.PublishDate.Date.Ticks.ToString("0000000000000000000") & CStr(entry.TrackNumber)
                    Dim groupDate As DateTime
                    If Not latestByDay.TryGetValue(key, groupDate) Then
                        groupDate = entry.PublishDate
                    End If
                    Dim itemDate As DateTime
                    If Not reverse Then
                        itemDate = entry.PublishDate
                    Else
                        ' Subtracting from DateTime.MaxValue reverses the order, so an ascending
                        ' string sort yields newest first.
                        itemDate = New DateTime(DateTime.MaxValue.Ticks - entry.PublishDate.Ticks)
                        groupDate = New DateTime(DateTime.MaxValue.Ticks - groupDate.Ticks)
                    End If
                    ' Ticks are zero-padded to 19 digits, the most a Long can have, so string
                    ' order equals numeric order. Episodes published at 08:00 and 18:00 on one day
                    ' by one feed share the 18:00 group time, sort next to each other, and are
                    ' then ordered by their own times.
                    sortKeys(i) = groupDate.Ticks.ToString("0000000000000000000") & CStr(entry.TrackNumber) & itemDate.Ticks.ToString("0000000000000000000")
                Next
                Array.Sort(sortKeys, entries)
                Dim grouped As New List(Of PlaylistEntry)
                Dim lastId As Integer = Integer.MinValue
                For Each entry As PlaylistEntry In entries
                    ' A header is emitted whenever the feed id changes from the previous entry, so
                    ' a feed appearing in several day groups gets a header for each run.
                    If entry.TrackNumber <> lastId Then
                        lastId = entry.TrackNumber
                        If withHeaders Then
                            Dim header As New PlaylistEntry With {.Path = FilePath2.Empty, .TrackNumber = entry.TrackNumber}
                            Dim owner As PodcastFeed = FindById(entry.TrackNumber)
                            header.SetTagValue(CType(65, TagCode), If(owner Is Nothing, Localiser.UnknownText, owner.Title))
                            grouped.Add(header)
                        End If
                    End If
                    grouped.Add(entry)
                Next
                Return grouped
            End If
            Dim selected As PodcastFeed = FindById(subscriptionId)
            If selected Is Nothing Then
                Return Nothing
            End If
            ' The feed's own episode list is sorted in place before being returned.
            selected.Episodes.Sort(New RecordComparer)
            Return selected.GetEpisodes(reverse)
        End SyncLock
    End Function

    ''' <summary>
    ''' Picks an unresolved episode from the feed with the shortest title that has one. A feed must
    ''' be strictly shorter than the current best to be considered, so with titles of length 5, 3
    ''' and 3 the first 3-length feed wins. Within a feed the last unresolved episode is returned.
    ''' </summary>
    Public Shared Function GetFirstPlayableEpisode() As PlaylistEntry
        SyncLock _lock
            Dim shortest As Integer = Integer.MaxValue
            Dim found As PlaylistEntry = Nothing
            For Each feed As PodcastFeed In _feeds
                If feed.Title.Length < shortest Then
                    For Each entry As PlaylistEntry In feed.Episodes
                        If entry.IsUnresolved() Then
                            found = entry
                            shortest = feed.Title.Length
                        End If
                    Next
                End If
            Next
            Return found
        End SyncLock
    End Function

    ''' <summary>
    ''' Merges the feed categories with NUL-separated extra names, dropping duplicates
    ''' case-insensitively, and sorts them with the application's path comparer.
    ''' </summary>
    Public Shared Function GetGroupNames(extraNames As String) As String()
        SyncLock _lock
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each feed As PodcastFeed In _feeds
                If Not String.IsNullOrEmpty(feed.Category) Then
                    names.Add(feed.Category)
                End If
            Next
            If extraNames IsNot Nothing Then
                For Each name As String In extraNames.Split(New Char(0) {}, StringSplitOptions.RemoveEmptyEntries)
                    names.Add(name)
                Next
            End If
            Dim result(names.Count - 1) As String
            names.CopyTo(result)
            Array.Sort(result, AppEnvironment.PathComparer)
            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' Moves an episode to another feed and updates its TrackNumber link. It returns False for the
    ''' same feed, an unknown target, or an entry the source feed does not hold. An entry whose
    ''' source feed is gone is simply retagged and inserted.
    ''' </summary>
    Public Shared Function MoveEpisode(entry As PlaylistEntry, targetId As Integer) As Boolean
        If entry.TrackNumber = targetId Then
            Return False
        End If
        Dim target As PodcastFeed = FindById(targetId)
        If target Is Nothing Then
            Return False
        End If
        Dim found As Boolean
        Dim source As PodcastFeed = FindById(entry.TrackNumber)
        If source Is Nothing Then
            found = True
            entry.TrackNumber = targetId
        Else
            found = False
            For i As Integer = source.Episodes.Count - 1 To 0 Step -1
                If source.Episodes(i).InstanceId = entry.InstanceId Then
                    found = True
                    source.Episodes.RemoveAt(i)
                    entry.TrackNumber = targetId
                    For j As Integer = target.Episodes.Count - 1 To 0 Step -1
                        Dim other As PlaylistEntry = target.Episodes(j)
                        ' If the target holds an episode with the same title (ignoring case) for
                        ' which IsUnresolved is false, that episode is replaced in place. The
                        ' moved entry takes its feed-side fields: FilePath, redirect, origin,
                        ' dates, and the description if it has none.
                        If Not other.IsUnresolved() AndAlso String.Compare(other.GetTagValue(TagCode.Title), entry.GetTagValue(TagCode.Title), StringComparison.OrdinalIgnoreCase) = 0 Then
                            target.Episodes.RemoveAt(j)
                            entry.FilePath = other.FilePath
                            entry.RedirectLocation = other.RedirectLocation
                            entry.SetTagValue(TagCode.Origin, other.GetTagValue(TagCode.Origin))
                            entry.PublishDate = other.PublishDate
                            entry.SetTagValue(TagCode.EpisodeDate, other.GetTagValue(TagCode.EpisodeDate))
                            If Not entry.HasTagValue(TagCode.EpisodeDescription) Then
                                entry.SetTagValue(TagCode.EpisodeDescription, other.GetTagValue(TagCode.EpisodeDescription))
                            End If
                            target.Episodes.Insert(j, entry)
                            Return True
                        End If
                    Next
                End If
            Next
        End If
        If found Then
            ' Otherwise the list is scanned from the end and the entry is inserted after the first
            ' episode found whose PublishDate is at or after its own. When there is none, it is
            ' appended.
            For k As Integer = target.Episodes.Count - 1 To 0 Step -1
                If DateTime.Compare(target.Episodes(k).PublishDate, entry.PublishDate) >= 0 Then
                    target.Episodes.Insert(k + 1, entry)
                    Return True
                End If
            Next
            target.Episodes.Add(entry)
            Return True
        Else
            Return found
        End If
    End Function

    ''' <summary>
    ''' Attaches a media file to a subscription and returns the resulting entry. An episode already
    ''' known by path is moved to an explicitly given feed, or returned unchanged when it already
    ''' belongs to a real feed. Otherwise the feed is found by subscription tag, album name, or a
    ''' matching episode title, or created.
    ''' </summary>
    Public Shared Function AddOrUpdateEpisode(file As MediaFile, feed As PodcastFeed) As PlaylistEntry
        Dim noFeedGiven As Boolean = feed Is Nothing
        ' The snapshot lets the album and title searches below run without holding _lock.
        Dim feeds As List(Of PodcastFeed) = GetSubscriptionsSnapshot()
        Dim existing As PlaylistEntry = FindEpisode(file.Path)
        If existing IsNot Nothing Then
            If Not noFeedGiven Then
                MoveEpisode(existing, feed.InstanceId)
                Return existing
            End If
            Dim owner As PodcastFeed = FindByEpisode(existing)
            If owner IsNot Nothing AndAlso Not owner.FeedUrl.IsEmpty() Then
                Return existing
            End If
        End If
        Dim title As String = file.GetTagValue(TagCode.Title)
        Dim matchIndex As Integer = -1
        Dim feedUrl As New FilePath2(file.GetTagValue(TagCode.PodcastSubscription))
        If feed Is Nothing AndAlso Not feedUrl.IsEmpty() Then
            feed = FindByUrl(feedUrl)
        End If
        If feed Is Nothing Then
            Dim album As String = file.GetTagValue(TagCode.Album)
            If album.Length > 0 Then
                For i As Integer = 0 To feeds.Count - 1
                    If String.Compare(feeds(i).Title, album, StringComparison.OrdinalIgnoreCase) = 0 Then
                        feed = feeds(i)
                        Exit For
                    End If
                Next
            End If
            If feed Is Nothing Then
                For i As Integer = 0 To feeds.Count - 1
                    For Each entry As PlaylistEntry In feeds(i).Episodes
                        If String.Compare(entry.GetTagValue(TagCode.Title), title, StringComparison.OrdinalIgnoreCase) = 0 Then
                            feed = feeds(i)
                            Exit For
                        End If
                    Next
                    If feed IsNot Nothing Then
                        Exit For
                    End If
                Next
            End If
            ' With no URL, unassigned files collect in a single feed with an empty URL, created on
            ' first use. With a URL, a new feed named after the album or the URL host is created.
            If feed Is Nothing Then
                If feedUrl.IsEmpty() Then
                    feed = FindByUrl(FilePath2.Empty)
                    If feed Is Nothing Then
                        feed = New PodcastFeed With {
                            .Title = Localiser.GetText("Main.msg.UnkSubsc", "Unknown Subscription"),
                            .Description = Localiser.GetText("Main.msg.Epnatosub", "Episodes not assigned to a subscription"),
                            .Categories = "Various"
                        }
                        SyncLock _lock
                            _feeds.Add(feed)
                        End SyncLock
                    End If
                    feed.FetchTime = DateTime.Now
                Else
                    feed = New PodcastFeed With {
                        .FeedUrl = feedUrl,
                        .Title = If(Not file.HasAlbum(), feedUrl.GetHost(), file.GetTagValue(TagCode.Album))
                    }
                    SyncLock _lock
                        _feeds.Add(feed)
                    End SyncLock
                End If
                ' New or unassigned feeds are paused, which also makes Load keep their DoNothing
                ' policy and AllEpisodes scope instead of resetting them to the library defaults.
                feed.IsPaused = True
                feed.DownloadPolicy = DownloadPolicy.DoNothing
                feed.KeepEpisodes = EpisodeScope.AllEpisodes
            ElseIf existing IsNot Nothing Then
                MoveEpisode(existing, feed.InstanceId)
                Return existing
            End If
        End If
        ' Only feeds with a URL tag the file with that URL and look for an episode with the same
        ' title. A match is replaced by the new entry, which keeps the old publish date.
        If Not feed.FeedUrl.IsEmpty() Then
            file.SetTagValue(TagCode.PodcastSubscription, CStr(feed.FeedUrl))
            For i As Integer = 0 To feed.Episodes.Count - 1
                If String.Compare(feed.Episodes(i).GetTagValue(TagCode.Title), title, StringComparison.OrdinalIgnoreCase) = 0 Then
                    matchIndex = i
                    Exit For
                End If
            Next
        End If
        Dim created As New PlaylistEntry(feed, file)
        If matchIndex = -1 Then
            feed.Episodes.Add(created)
        Else
            created.PublishDate = feed.Episodes(matchIndex).PublishDate
            feed.Episodes(matchIndex) = created
        End If
        TrackLibrary.SaveMetadata(created)
        Return created
    End Function

    ''' <summary>
    ''' Removes every entry with the file's path from every feed. Walking backward keeps RemoveAt
    ''' from skipping the element that slides into the freed slot.
    ''' </summary>
    Public Shared Sub RemoveEpisodes(file As MediaFile)
        SyncLock _lock
            For Each feed As PodcastFeed In _feeds
                For i As Integer = feed.Episodes.Count - 1 To 0 Step -1
                    If feed.Episodes(i).Path = file.Path Then
                        feed.Episodes.RemoveAt(i)
                    End If
                Next
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the first entry with the given path and carries its LibraryIndex over to the
    ''' replacement; Nothing when no entry has that path.
    ''' </summary>
    Public Shared Function ReplaceEpisodeInList(path As FilePath2, replacement As PlaylistEntry) As PlaylistEntry
        SyncLock _lock
            For Each feed As PodcastFeed In _feeds
                For i As Integer = 0 To feed.Episodes.Count - 1
                    Dim entry As PlaylistEntry = feed.Episodes(i)
                    If entry.Path = path Then
                        replacement.LibraryIndex = entry.LibraryIndex
                        feed.Episodes(i) = replacement
                        Return replacement
                    End If
                Next
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Orders feeds by title, ignoring case, for FilterSubscriptions.
    ''' </summary>
    Private NotInheritable Class TitleComparer
        Inherits Comparer(Of PodcastFeed)

        Public Overrides Function Compare(x As PodcastFeed, y As PodcastFeed) As Integer
            Return String.Compare(x.Title, y.Title, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' Signatures of the notifications raised above; the handlers are invoked on whatever thread
    ''' raises them, often the refresh thread or a download callback.
    ''' </summary>
    Public Delegate Sub RefreshCompletedHandler()
    Public Delegate Sub SubscriptionRefreshedHandler(feed As PodcastFeed)
    Public Delegate Sub ChangedHandler()
    Public Delegate Sub RefreshProgressHandler(index As Integer, count As Integer)
    Public Delegate Sub RefreshFinishedHandler()
    Public Delegate Sub StoreSavedHandler()
End Class
