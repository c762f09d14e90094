' Bridges the host player and one loaded plugin whose entry points are held as reflected methods,
' each invoked on _lockObject. Player notifications either go straight to the plugin through
' SendEvent or are appended by QueueEvent to _workItems under _workerLock. ProcessEventQueue then
' drains them on a background loop woken by _wakeSignal. Device and storage changes enter through
' HandleCommand, which updates DeviceRegistry and can re-open tracks held on a drive. Plugin
' requests that touch the UI wrap their arguments in small state objects run through
' Program.InvokeOnUi. RunSync drives device synchronisation, and IsManagedAssembly checks a file's
' PE header for a CLI runtime header.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Friend NotInheritable Class PluginHost2

    ''' <summary>
    ''' Returns a boxed Boolean from the sync path, or an empty List(Of FileTagRequest) when
    ''' argBlockingUI is set, which is why the return type is Object. It does nothing and returns
    ''' False unless the cache is enabled and the source is Storage.
    ''' </summary>
    Public Function RunSync(argDevice As SyncDevice, argBlockingUI As Boolean, argRemoveMissing As Boolean, argConfirmRemove As Boolean, argTwoWay As Boolean, argSyncSets As KeyValuePair(Of Integer, String())(), argOutputBuffer As TextTransform, argOutputReader As BufferReader, argCallback_ShowProgress As ListHandler, argInputBuffer As TextTransform, argInputReader As BufferReader) As Object
        Dim flags As SyncFlags
        Dim syncListMSCs As List(Of String)
        Dim rawFilenamePath As String
        If CacheEnabled AndAlso _sourceInfo = SourceInfo.Storage Then
            ' The buffers and readers are kept in fields so that other members can reach them
            ' while the sync runs.
            _inputBuffer = argInputBuffer
            _inputReader = argInputReader
            _outputBuffer = argOutputBuffer
            _outputReader = argOutputReader
            flags = SyncFlags.None
            If argRemoveMissing Then
                flags = flags Or SyncFlags.SyncRemoveMissingFiles
                ' The confirm flag is only added together with the remove flag, so asking for
                ' confirmation without removal has no effect.
                If argConfirmRemove Then
                    flags = flags Or SyncFlags.SyncConfirmRemoveFiles
                End If
            End If
            If argTwoWay Then
                flags = flags Or SyncFlags.SyncRating2Way Or SyncFlags.SyncPlayCount2Way Or SyncFlags.SyncPlaylists2Way
            End If
            Try
                Dim unknownFiles As New List(Of KeyValuePair(Of Integer, String()))
                syncListMSCs = New List(Of String)
                Dim refreshLibraryForeignMscs As New List(Of String)
                If _reflectedMethod42 IsNot Nothing Then
                    ' The three empty lists are passed in for the reflected method to fill; their
                    ' counts are read back right after the call.
                    _reflectedMethod42.Invoke(_lockObject, New Object() {flags, argSyncSets, unknownFiles, syncListMSCs, refreshLibraryForeignMscs})
                    argDevice._totalWork = unknownFiles.Count + syncListMSCs.Count + refreshLibraryForeignMscs.Count
                    ' Unknown files weigh eight times as much as the other entries. For example, 2
                    ' unknown, 5 sync-list and 1 foreign entry give _totalWork 8 and _totalWeight
                    ' 5 + 16 + 1 = 22.
                    argDevice._totalWeight = syncListMSCs.Count + unknownFiles.Count * 8 + refreshLibraryForeignMscs.Count
                    argDevice.RaiseListChanged(Nothing)
                    ' The confirmation list is only shown for a non-blocking sync where removal
                    ' and confirmation are both requested and the sync list is not empty.
                    If Not argBlockingUI AndAlso syncListMSCs.Count > 0 Then
                        If argRemoveMissing Then
                            If argConfirmRemove Then
                                Dim newFiles As New List(Of MediaFile)
                                For fileIdx As Integer = 0 To syncListMSCs.Count - 1
                                    Dim trackInfo As New MediaFile
                                    rawFilenamePath = syncListMSCs(fileIdx)
                                    ' Keeps the text after the last backslash. With no backslash,
                                    ' LastIndexOf gives -1 and the whole string is kept.
                                    rawFilenamePath = rawFilenamePath.Substring(rawFilenamePath.LastIndexOf("\"c) + 1)
                                    ' The title drops the last extension, so "a.b.mp3" becomes
                                    ' "a.b" and a name without a dot is used unchanged.
                                    trackInfo.SetTagValue(MusicBee.Media.TagCode.Title, If(rawFilenamePath.LastIndexOf("."c) < 0, rawFilenamePath, rawFilenamePath.Substring(0, rawFilenamePath.LastIndexOf("."c))))
                                    newFiles.Add(trackInfo)
                                Next
                                ' A False answer from the callback cancels the sync before the
                                ' reflected sync method runs.
                                If Not argCallback_ShowProgress.Invoke(newFiles) Then
                                    Return False
                                End If
                            End If
                        End If
                    End If
                End If
                ' blocking UI --> load syncing tracks into library
                If argBlockingUI Then
                    ' In blocking mode the sync itself is not run here; the caller receives an
                    ' empty request list instead.
                    Return New List(Of FileTagRequest)
                End If
                ' actual synchronization
                Return DirectCast(_reflectedMethod43.Invoke(_lockObject, New Object() {flags, argSyncSets}), Boolean)
            Catch ex As ThreadAbortException
                ' Lets the plugin stop its sync when the thread is aborted. The runtime re-raises
                ' ThreadAbortException at the end of this Catch, so the Return below is not
                ' reached on this path.
                _reflectedMethod44.Invoke(_lockObject, Nothing)
            End Try
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns True as soon as the stop method has been invoked, whatever the plugin does with the
    ''' request.
    ''' </summary>
    Public Function TryStop() As Boolean
        If _reflectedMethod44 Is Nothing Then
            Return False
        End If
        _reflectedMethod44.Invoke(_lockObject, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing for a disabled host or a non-Storage source. Otherwise it returns whatever
    ''' Exception the plugin reports, which may itself be Nothing.
    ''' </summary>
    Public Function GetLastError() As Exception
        If Not CacheEnabled OrElse _sourceInfo <> SourceInfo.Storage Then
            Return Nothing
        End If
        Return DirectCast(_reflectedMethod62.Invoke(_lockObject, Nothing), Exception)
    End Function

    Public Function IsUnloaded() As Boolean
        ' Reports True exactly when _lastException holds no value.
        Return _lastException Is Nothing
    End Function

    ''' <summary>
    ''' Follows the PE layout: the DWORD at 0x3C gives the header offset, the optional-header magic
    ''' sits 24 bytes after it, and the CLI runtime header directory entry follows the fixed
    ''' optional-header fields.
    ''' </summary>
    Private Function IsManagedAssembly(ByVal argPath As FilePath2) As Boolean
        Using fs As FileStream = FileServices.FileServices.FileService.OpenRead(argPath, FileShare.Read, FileOptions.None, False)
            Dim br As New BinaryReader(fs)

            Try
                fs.Position = &H3C
                Dim UlcMpegFileHeaderOffset As UInteger = br.ReadUInt32()
                ' An offset too close to the end of the file to hold the magic is rejected with an
                ' exception, which leaves the method after the Finally disposes the reader.
                If UlcMpegFileHeaderOffset >= fs.Length - 24 Then Throw New InvalidProgramException()
                fs.Position = UlcMpegFileHeaderOffset + 24L
                Dim optionalHdrSize As Integer
                ' 0x10B marks PE32 and 0x20B marks PE32+, whose fixed fields before the data
                ' directories take 96 and 112 bytes. Any other magic means the file is not treated
                ' as managed.
                Select Case br.ReadUInt16()
                    Case &H10B
                        optionalHdrSize = 96
                    Case &H20B
                        optionalHdrSize = 112
                    Case Else
                        Return False
                End Select
                ' Data directories are 8 bytes each, so +112 lands on entry 14, the CLI header. A
                ' non-zero RVA there means the image carries managed metadata.
                fs.Position = UlcMpegFileHeaderOffset + 24L + optionalHdrSize + 112L
                Return br.ReadUInt32 <> 0
            Finally
                br.Dispose()
            End Try

        End Using
    End Function

    ''' <summary>
    ''' Every exception raised while handling a change is written to the log, so the caller never
    ''' sees one.
    ''' </summary>
    Private Sub HandleCommand(ByVal argEvent As ChangeKind)
        Dim strReturn As String = Nothing
        Try
            Select Case argEvent
                Case ChangeKind.MediaInserted, ChangeKind.MediaRemoved
                    ' Both media events share one branch; the flag is True only for MediaInserted.
                    NowPlayingQueue.IsMediaPresent = (argEvent = ChangeKind.MediaInserted)

                Case ChangeKind.DeviceEnabled
                    CacheEnabled = True
                    EnableDevice()

                Case ChangeKind.DeviceDisabled
                    CacheEnabled = False
                    DisableDevice()

                Case ChangeKind.BusyEnded
                    ' On BusyEnded the busy flag takes the value of _isCompleted rather than being
                    ' cleared outright.
                    AppEnvironment.IsBusy = _isCompleted
                    StatusReporter.SetRefreshHandler(True, New EventHandler(AddressOf RefreshUi))

                Case ChangeKind.BusyStarted
                    AppEnvironment.IsBusy = True
                    StatusReporter.SetRefreshHandler(False, New EventHandler(AddressOf RefreshUi))

                Case ChangeKind.QueryRemove
                    ' The answer is left untouched when no output device is configured. A
                    ' configured name that is missing from GetDeviceNames forbids removal.
                    If AppSettings.OutputDeviceSettings.DeviceName IsNot Nothing Then
                        Dim deviceNames() As String = GetDeviceNames()
                        For i As Integer = 0 To deviceNames.Length - 1
                            ' The comparison ignores case. Return leaves the whole handler, so
                            ' RemoveAllowed = False below is only reached when no name matched.
                            If String.Compare(deviceNames(i), AppSettings.OutputDeviceSettings.DeviceName, StringComparison.OrdinalIgnoreCase) = 0 Then
                                PluginManager._activePluginWithSettings = Me
                                PlaybackService.RemoveAllowed = QueryRemoveDevice(AppSettings.OutputDeviceSettings.DeviceName)
                                Return
                            End If
                        Next i
                        PlaybackService.RemoveAllowed = False
                    End If

                Case ChangeKind.StopRequested
                    Program.InvokeOnUi(New MethodInvoker(Sub() NowPlayingQueue.StopPlayback()))

                Case Else
                    ' Device connect, disconnect and remove-request events are handled here only
                    ' for a Storage source; every event in this branch then goes on to the plugin
                    ' notification below.
                    If _sourceInfo = SourceInfo.Storage Then
                        If argEvent = ChangeKind.DeviceConnected OrElse argEvent = ChangeKind.DeviceDisconnected OrElse argEvent = ChangeKind.DeviceRemoveRequested Then
                            Dim doOpenTrack As Boolean = True
                            Dim deviceId As String
                            ' With a device identity in _resultKind the device is matched by its
                            ' id; without one, it is matched by a drive path built from _genre
                            ' plus ":\".
                            If _resultKind IsNot Nothing Then
                                ' The id is captured before a disconnect refreshes _resultKind, so
                                ' the registry lookup below uses the id that was current when the
                                ' event arrived.
                                deviceId = _resultKind.DeviceId
                                If argEvent = ChangeKind.DeviceRemoveRequested Then
                                    ExecuteCommand(MusicBee.ApplicationCommand.DeviceSafelyRemove, deviceId)
                                    Return
                                ElseIf argEvent = ChangeKind.DeviceDisconnected Then
                                    ' The plugin writes a fresh ResultKind into unmanaged memory
                                    ' sized for that structure. The data is copied into
                                    ' _resultKind and the memory is released straight away.
                                    Dim ptr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(ResultKind)))
                                    _reflectedMethod39.Invoke(_lockObject, New Object() {ptr})
                                    Marshal.PtrToStructure(Of ResultKind)(ptr, _resultKind)
                                    Marshal.FreeHGlobal(ptr)
                                End If
                                For index As Integer = 0 To DeviceRegistry.Items.Count - 1
                                    Dim item As SyncDevice = DeviceRegistry.Items(index)
                                    If item._deviceId = deviceId Then
                                        ' A device still reporting ready keeps its entry and
                                        ' suppresses re-opening tracks; a device that is not ready
                                        ' is dropped from the registry.
                                        If item.IsDeviceReady() Then
                                            doOpenTrack = False
                                        Else
                                            DeviceRegistry.RemoveItem(deviceId)
                                        End If
                                        Exit For
                                    End If
                                Next index
                            Else
                                Dim drivePrefix As String = _genre & ":\"
                                ' Walking backwards keeps the index valid after RemoveAt, although
                                ' the loop stops at the first match anyway.
                                For revIndex As Integer = DeviceRegistry.AddedItems.Count - 1 To 0 Step -1
                                    Dim windowsDrive As SyncDevice = DeviceRegistry.AddedItems(revIndex)
                                    If windowsDrive._deviceId = drivePrefix Then
                                        If windowsDrive.IsDeviceReady() Then
                                            doOpenTrack = False
                                        Else
                                            DeviceRegistry.AddedItems.RemoveAt(revIndex)
                                        End If
                                        Exit For
                                    End If
                                Next revIndex
                            End If
                            If doOpenTrack Then
                                ' Runs when no matching device was found or the matching one was
                                ' no longer ready.
                                OpenCurrentTrack()
                            End If
                        End If
                    End If
                    Select Case argEvent
                        Case ChangeKind.SyncCompleted, ChangeKind.SyncFailed
                            ' Only sync completion or failure while _isLooping passes the plugin's
                            ' last error message along; all other events send Nothing.
                            If _isLooping Then
                                Dim lastStateException As Exception = DirectCast(_reflectedMethod62.Invoke(_lockObject, Nothing), Exception)
                                strReturn = If(lastStateException Is Nothing, Nothing, lastStateException.Message)
                            End If
                        Case Else
                            strReturn = Nothing
                    End Select
                    ' Copying the delegate to a local means a concurrent change of _currentState
                    ' between the null check and the call cannot leave it null at invoke time.
                    Dim tmp As AqgStringEvent = _currentState
                    If tmp IsNot Nothing Then
                        tmp.Invoke(argEvent, strReturn)
                    End If

            End Select
        Catch exOnDeviceChange As Exception
            ErrorLog.WriteExceptionToLog(exOnDeviceChange)
        End Try
    End Sub

    ''' <summary>
    ''' Tracks whose file identity is a Device folder with an id starting with _genre are marked
    ''' Opened. A refresh is posted to the UI thread when anything changed, and every error here is
    ''' ignored.
    ''' </summary>
    Private Sub OpenCurrentTrack()
        Dim state As TrackOpenState
        Dim libraryTrack As MediaFile
        Dim driveSource As New DriveFileSource(Me)
        ' An already attached source is only added to the registry, and no tracks are re-marked.
        If driveSource._isAttached Then
            DeviceRegistry.AddItem(driveSource, True)
            Return
        End If
        DeviceRegistry.RegisterItem(driveSource)
        Try
            state = New TrackOpenState()
            state.Host = Me
            state.Changed = False
            libraryTrack = PlaybackService.GetCurrentTrack()
            If libraryTrack IsNot Nothing Then
                Dim trackIdentity As SyncDevice = libraryTrack.GetFileIdentity()
                If trackIdentity._connectionKind = FolderKind.Device AndAlso trackIdentity._deviceId.StartsWith(_genre, StringComparison.Ordinal) Then
                    state.Changed = True
                    libraryTrack.SetLoadState(LoadState.Opened)
                    Try
                        Dim deviceTrack As MediaFile = driveSource.GetExistingItem(libraryTrack.Path)
                        ' Artwork is copied from the device's copy only when it is non-empty; a
                        ' failed lookup leaves the library track as it was.
                        If deviceTrack IsNot Nothing AndAlso deviceTrack.Artwork.GetSize() > 0 Then
                            libraryTrack.Artwork = deviceTrack.Artwork
                        End If
                    Catch
                    End Try
                End If
            End If
            ' Library tracks are handed to the state object's MarkTrack; the queued tracks below
            ' are checked with the same identity test as the current track.
            TrackLibrary.ForEachTrack(New TrackCollectionHandler(AddressOf state.MarkTrack))
            For Each queuedTrack As MediaFile In NowPlayingQueue.GetQueuedTracks()
                Dim queuedIdentity As SyncDevice = queuedTrack.GetFileIdentity()
                If queuedIdentity._connectionKind = FolderKind.Device AndAlso queuedIdentity._deviceId.StartsWith(_genre, StringComparison.Ordinal) Then
                    state.Changed = True
                    queuedTrack.SetLoadState(LoadState.Opened)
                End If
            Next queuedTrack
            If state.Changed Then
                Program.InvokeOnUi(New MethodInvoker(Sub() StatusReporter.RefreshDisplay()))
            End If
        Catch exUnknown As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any failure of the plugin call is swallowed, so callers get no feedback.
    ''' </summary>
    Private Sub SetState(ByVal argTrackIndex As Integer)
        Try
            _reflectedMethod10.Invoke(_lockObject, New Object() {argTrackIndex})
        Catch unexpected As Exception
            ' silent
        End Try
    End Sub

    ''' <summary>
    ''' Sends TrackChanging at once instead of queueing it; pCurrentTrack must not be Nothing,
    ''' because its Path is read directly.
    ''' </summary>
    Private Sub SetChangingTrack(ByVal pCurrentTrack As MediaFile)
        _currentChunk = pCurrentTrack
        SendEvent(FileEvent.TrackChanging, pCurrentTrack.Path.ToString, False)
    End Sub

    Private Sub RaiseTempoChanged()
        ' The payload is three values joined by semicolons in tempo, pitch, rate order, each
        ' formatted by ToString; tempo 1.5, pitch 0 and rate 1 give "1.5;0;1".
        QueueEvent(FileEvent.TempoChanged, AppSettings.AudioProcessingSettings.Tempo.ToString + ";" + AppSettings.AudioProcessingSettings.Pitch.ToString + ";" + AppSettings.AudioProcessingSettings.Rate.ToString)
    End Sub

    ''' <summary>
    ''' Unlike SetChangingTrack, this goes through the queue and accepts Nothing, which yields a
    ''' Nothing payload; the reposition flag is not used.
    ''' </summary>
    Private Sub RaiseTrackChanging(ByVal pCurrentLibraryTrack As MediaFile, ByVal byCurrentDoReposition As Boolean)
        _currentChunk = pCurrentLibraryTrack
        QueueEvent(FileEvent.TrackChanging, If(pCurrentLibraryTrack Is Nothing, Nothing, pCurrentLibraryTrack.Path.ToString))
    End Sub

    Private Sub RaiseTrackChanged(ByVal newCurrentTrack As MediaFile)
        ' _currentChunk is updated even when the notification is suppressed below.
        _currentChunk = newCurrentTrack

        If Not PluginManager._isInitialized Then
            QueueEvent(FileEvent.TrackChanged, If(newCurrentTrack Is Nothing, Nothing, newCurrentTrack.Path.ToString))
        End If
    End Sub

    Private Sub RaisePlayStateChanged(ByVal argPlayState As PlayState, ByVal argPrevPlayState As PlayState)
        ' Play-state changes are dropped while PluginManager._isInitialized is set, and also for a
        ' Upnp source; the payload is the path of the track playing now.
        If PluginManager._isInitialized Then
            Return
        End If
        If _sourceInfo <> SourceInfo.Upnp Then
            Dim currentlyPlayingTrack As MediaFile = PlaybackService.GetCurrentTrack()
            QueueEvent(FileEvent.PlayStateChanged, If(currentlyPlayingTrack Is Nothing, Nothing, currentlyPlayingTrack.Path.ToString()))
        End If
    End Sub

    Private Sub RaiseAutoDjStarted()
        QueueEvent(FileEvent.AutoDjStarted, Nothing)
    End Sub

    ''' <summary>
    ''' The event arguments are not forwarded; the plugin only learns that Auto DJ stopped.
    ''' </summary>
    Private Sub RaiseAutoDjStopped(ByVal argEventArgs As PlayerEventArgs)
        QueueEvent(FileEvent.AutoDjStopped, Nothing)
    End Sub

    Private Sub RaiseVolumeMuteChanged()
        QueueEvent(FileEvent.VolumeMuteChanged, Nothing)
    End Sub

    Private Sub RaiseVolumeLevelChanged()
        QueueEvent(FileEvent.VolumeLevelChanged, Nothing)
    End Sub

    Private Sub RaiseNowPlayingListChanged(ByVal clearQueueAndShuffleToo As Boolean)
        ' A list change is reported as two queued events in this order, and the flag is ignored.
        QueueEvent(FileEvent.NowPlayingListChanged, Nothing)
        QueueEvent(FileEvent.PlayingTracksChanged, Nothing)
    End Sub

    Private Sub RaisePlayingTracksQueueChanged()
        QueueEvent(FileEvent.PlayingTracksQueueChanged, Nothing)
    End Sub

    ''' <summary>
    ''' The flag is ignored, so both overloads queue the same event.
    ''' </summary>
    Private Sub RaisePlayingTracksQueueChanged(ByVal clearQueueAndShuffleToo As Boolean)
        QueueEvent(FileEvent.PlayingTracksQueueChanged, Nothing)
    End Sub

    Private Sub RaiseNowPlayingListEnded(ByVal pDoRestartImmediately As Boolean)
        QueueEvent(FileEvent.NowPlayingListEnded, Nothing)
    End Sub

    Private Sub RaiseDownloadCompleted(ByVal argDownload As DownloadItem)
        ' Only downloads whose job is listed in _trackQueue are reported. That list is filled by
        ' TrySetFavourite, and removing the job first means each one is reported once.
        If argDownload.GetStatus() = MusicBee.Media.DownloadState.Completed AndAlso _trackQueue.Contains(argDownload._job) Then
            _trackQueue.Remove(argDownload._job)
            QueueEvent(FileEvent.DownloadCompleted, argDownload._job.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Pending changes are only sent once _isStarted is set.
    ''' </summary>
    Public Sub FlushPending()
        If _isStarted Then
            SendPendingChanges()
        End If
    End Sub

    ''' <summary>
    ''' Sends the range from the current queue count up to Integer.MaxValue, and skips the call when
    ''' the queue is empty.
    ''' </summary>
    Public Sub FlushPendingRange()
        Dim playingTracksCount As Integer = PlaybackService.GetQueueCount()
        If _isStarted AndAlso playingTracksCount <> 0 Then
            SendPendingRange(playingTracksCount, Integer.MaxValue)
        End If
    End Sub

    Public Sub SendEvent(ByVal argInfo As PlaybackService.TrackChangeInfo)
        If _outputSink IsNot Nothing OrElse _stateMachine IsNot Nothing Then
            ' One unmanaged copy of the structure is shared by both callbacks. It is freed in
            ' Finally, so the pointer is valid only for the duration of each callback.
            Dim forTrackChangeInfoCallback As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(Of PlaybackService.TrackChangeInfo)(argInfo))
            Try
                Marshal.StructureToPtr(Of PlaybackService.TrackChangeInfo)(argInfo, forTrackChangeInfoCallback, False)
                If _outputSink IsNot Nothing Then
                    _outputSink.Invoke(forTrackChangeInfoCallback)
                End If
                If _stateMachine IsNot Nothing Then
                    _stateMachine.Invoke(forTrackChangeInfoCallback)
                End If
            Finally
                Marshal.FreeHGlobal(forTrackChangeInfoCallback)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Selection changes go to a dedicated plugin method with file paths; artwork and lyrics
    ''' updates are queued; everything else is delivered straight away. Failures are logged by
    ''' message only.
    ''' </summary>
    Public Sub SendEvent(ByVal argPropertyChanged As FileEvent, ByVal argNew As String, ByVal forArtworkLyricsOnly As Boolean)
        Try
            If argPropertyChanged = FileEvent.SelectedFileChanged Then
                If _reflectedMethod63 IsNot Nothing Then
                    Dim selectedTracks As List(Of MediaFile) = Program.GetSelectedTracks(ContentType.Selection)
                    ' A missing selection is sent as an empty array rather than Nothing.
                    _reflectedMethod63.Invoke(_lockObject, New Object() {If(selectedTracks Is Nothing, New String() {}, DragDropUtil.GetFilePaths(selectedTracks))})
                End If
            ElseIf forArtworkLyricsOnly Then
                ' AndAlso binds tighter than OrElse, so any event is queued while _isInitialized
                ' is set, and otherwise only artwork or lyrics events while _isDisposed is set.
                If _isInitialized OrElse _isDisposed AndAlso (argPropertyChanged = FileEvent.NowPlayingArtworkReady OrElse argPropertyChanged = FileEvent.NowPlayingLyricsReady) Then
                    QueueEvent(argPropertyChanged, argNew)
                End If
            ElseIf _isLooping Then
                ' Both delivery paths take the same pair, the text first and the event second,
                ' matching ProcessEventQueue.
                _reflectedMethod03.Invoke(_lockObject, New Object() {argNew, argPropertyChanged})
            Else
                _retryPolicy.Invoke(argNew, argPropertyChanged)
            End If
        Catch ex As Exception
            ErrorLog.LogWithTimestamp(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Events are accepted only while the cache is enabled and Program.ShutdownState is below 3. A
    ''' rejected event also clears _mixer, so its pending startup callback is never run.
    ''' </summary>
    Private Sub QueueEvent(ByVal argPropertyChanged As FileEvent, ByVal argNew As String)
        If CacheEnabled AndAlso CInt(Program.ShutdownState) < 3 Then
            SyncLock _workerLock
                ' An event with numeric value 0 switches delivery on and puts PluginStartup ahead
                ' of everything already waiting.
                If argPropertyChanged = 0 Then
                    _isRunning = True
                    _workItems.Insert(0, New PanelEntry(FileEvent.PluginStartup, Nothing))
                ElseIf (argPropertyChanged = FileEvent.TagsChanging OrElse argPropertyChanged = FileEvent.TagsChanged) AndAlso TempFiles.IsTempFile(CType(argNew, FilePath2)) Then
                    Return
                Else
                    _workItems.Add(New PanelEntry(argPropertyChanged, argNew))
                End If
            End SyncLock
            ' The signal is set outside the lock, after the new item is visible to the worker.
            _wakeSignal.Set()
        Else
            _mixer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs forever on the worker thread. Each wake-up drains the list repeatedly until a snapshot
    ''' comes back empty, then waits again.
    ''' </summary>
    Private Sub ProcessEventQueue()
        Do
            Try
                _wakeSignal.WaitOne()
                Do
                    Dim pluginNotification As PanelEntry
                    Dim pluginNotificationQueueLocalRead As List(Of PanelEntry)
                    SyncLock _workerLock
                        ' Until _isRunning is set, items stay in _workItems and none are taken.
                        If Not _isRunning Then Continue Do
                        ' The list is copied and cleared under the lock so that delivery to the
                        ' plugin happens outside it and QueueEvent is not held up by slow
                        ' handlers.
                        pluginNotificationQueueLocalRead = New List(Of PanelEntry)(_workItems)
                        _workItems.Clear()
                    End SyncLock
                    If pluginNotificationQueueLocalRead.Count = 0 Then
                        Exit Do
                    End If
                    For currentNotificationIndex As Integer = 0 To pluginNotificationQueueLocalRead.Count - 1
                        pluginNotification = pluginNotificationQueueLocalRead(currentNotificationIndex)
                        Try
                            If _isLooping Then
                                _reflectedMethod03.Invoke(_lockObject, New Object() {pluginNotification.mData, pluginNotification.mStatus})
                            Else
                                _retryPolicy.Invoke(pluginNotification.mData, pluginNotification.mStatus)
                            End If
                        Catch ex As Exception
                            ErrorLog.WriteExceptionToLog(ex)
                        End Try
                        ' After an item with numeric status 0 is delivered, _mixer is invoked once
                        ' with this host and then cleared, whether or not the call failed.
                        If pluginNotification.mStatus = 0 Then
                            Try
                                _mixer.Invoke(Me)
                            Catch
                            End Try
                            _mixer = Nothing
                        End If
                    Next
                Loop
            Catch oops As Exception
                ' silent
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Stores the plugin's reported size in AppSettings2.PluginPanelHeights under _pathHash, then
    ''' repaints the control; any failure is ignored.
    ''' </summary>
    Public Sub UpdateItemColor(ByVal argControl As ThemedPanel)
        If _reflectedMethod08 IsNot Nothing Then
            Try
                Dim zoneAutoWidth As Integer = DirectCast(_reflectedMethod08.Invoke(_lockObject, New Object() {argControl}), Integer)
                SyncLock AppSettings2.PluginPanelHeights
                    Dim curWidth As Integer
                    ' TryGetValue leaves curWidth at 0 for a missing key, which is why the checks
                    ' below also test ContainsKey.
                    AppSettings2.PluginPanelHeights.TryGetValue(_pathHash, curWidth)
                    ' A reported 0 stores minus the scaled default of 200 unless a value of 0 or
                    ' below is already stored; if ScaleValue(200) returned 250, the stored value
                    ' would be -250.
                    If zoneAutoWidth = 0 Then
                        If Not AppSettings2.PluginPanelHeights.ContainsKey(_pathHash) OrElse curWidth > 0 Then
                            AppSettings2.PluginPanelHeights(_pathHash) = -DisplayScale.ScaleValue(200)
                        End If
                    Else
                        If zoneAutoWidth < 0 Then
                            ' A negative report stores a value below -32767 unless one is already
                            ' stored there; with ScaleValue(200) = 250 that is -33017.
                            If Not AppSettings2.PluginPanelHeights.ContainsKey(_pathHash) OrElse curWidth >= -32767 Then
                                AppSettings2.PluginPanelHeights(_pathHash) = -32767 - DisplayScale.ScaleValue(200)
                            End If
                        Else
                            ' A positive report is stored exactly as given.
                            AppSettings2.PluginPanelHeights(_pathHash) = zoneAutoWidth
                        End If
                    End If
                End SyncLock
                argControl.Invalidate()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the plugin lacks this entry point, so callers must handle a missing
    ''' list.
    ''' </summary>
    Public Function GetToolStripItems() As List(Of ToolStripItem)
        If _reflectedMethod09 IsNot Nothing Then
            Return DirectCast(_reflectedMethod09.Invoke(_lockObject, Nothing), List(Of ToolStripItem))
        End If
        Return Nothing
    End Function

    Public Function IsSupported() As Boolean
        If _reflectedMethod21 Is Nothing Then
            Return False
        End If
        ' The four slots receive the reflected method's ByRef results after Invoke; slot 3 holds
        ' the status, and a status of 1 means supported.
        Dim localOut(3) As Object
        _reflectedMethod21.Invoke(_lockObject, localOut)
        Return DirectCast(localOut(3), Integer) = 1
    End Function

    ''' <summary>
    ''' True means only that the command was handed to the UI thread without an exception, not that
    ''' the command succeeded.
    ''' </summary>
    Private Function ExecuteCommand(ByVal argCommand As MusicBee.ApplicationCommand) As Boolean
        Dim setSentMessageSuccessfully As Boolean
        Dim instanceMethodInvoker As New CommandInvokeState
        instanceMethodInvoker.Command = argCommand
        Try
            Program.InvokeOnUi(New MethodInvoker(AddressOf instanceMethodInvoker.Run))
            setSentMessageSuccessfully = True
        Catch exPluginInterfaceCall As Exception
            setSentMessageSuccessfully = False
        End Try
        Return setSentMessageSuccessfully
    End Function

    Private Function ExecuteCommand(ByVal argCommand As MusicBee.ApplicationCommand, ByVal argData As Object) As Boolean
        Dim retCallbackSuccess As Boolean
        Dim invokeMPMI As New CommandDataInvokeState()
        invokeMPMI.Command = argCommand
        invokeMPMI.Data = argData
        Try
            ' Blocks until Program.ShutdownEvent is signalled before the command is dispatched.
            Program.ShutdownEvent.WaitOne()
            Program.InvokeOnUi(New MethodInvoker(AddressOf invokeMPMI.Run))
            retCallbackSuccess = True
        Catch ex2 As Exception
            retCallbackSuccess = False
        End Try
        Return retCallbackSuccess
    End Function

    ''' <summary>
    ''' The pointer must come from Marshal.AllocHGlobal, since it is released with FreeHGlobal.
    ''' </summary>
    Private Sub FreeBuffer(ByVal argStr As IntPtr)
        Marshal.FreeHGlobal(argStr)
    End Sub

    Private Sub ReleaseHandle(ByVal argIntPtr As IntPtr)
    End Sub

    Private Sub LogMessage(ByVal message As String)
        ErrorLog.LogWithTimestamp(message)
    End Sub

    Private Function AllocBuffer() As IntPtr
        Dim instanceGetResultString As New BufferAllocState()
        ' Result is read straight after InvokeOnUi returns.
        Program.InvokeOnUi(New MethodInvoker(AddressOf instanceGetResultString.Run))
        Return instanceGetResultString.Result
    End Function

    ''' <summary>
    ''' Fetches the visualiser list from the UI thread on first use and caches it in _registry. It
    ''' returns False, with outputs possibly half set, if anything fails.
    ''' </summary>
    Private Function TryLoadPlaylists(ByRef argNames As String(), ByRef argSelectedName As String, ByRef argMode As VisualiserMode, ByRef argCurrentMode As VisualiserMode) As Boolean
        Try
            If _registry Is Nothing Then
                Program.InvokeOnUi(New MethodInvoker(Sub() _registry = StatusReporter.GetVisualisers()))
            End If
            argNames = New String(_registry.Count - 1) {}
            argSelectedName = Nothing
            For index As Integer = 0 To _registry.Count - 1
                argNames(index) = _registry(index).Name
                ' The selected name is the entry whose Id matches the saved id, ignoring case;
                ' with several matches the last one wins, and with none it stays Nothing.
                If String.Compare(_registry(index).Id, SettingsHub.VisualiserSettings.VisualiserId, StringComparison.OrdinalIgnoreCase) = 0 Then
                    argSelectedName = _registry(index).Name
                End If
            Next
            argMode = SettingsHub.VisualiserSettings.Mode
            argCurrentMode = StatusReporter.GetVisualiserMode()
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' _registry must already be filled by TryLoadPlaylists, because this method reads it without
    ''' loading it.
    ''' </summary>
    Private Function TrySelectDevice(ByVal argName As String, ByVal argMode As VisualiserMode) As Boolean
        Dim state As New VisualiserSelectState()
        state.Mode = argMode
        ' An empty name is accepted only when it goes with mode None.
        If String.IsNullOrEmpty(argName) Then
            If state.Mode <> VisualiserMode.None Then
                Return False
            End If
        Else
            Dim found As Boolean = False
            For index As Integer = 0 To _registry.Count - 1
                If String.Compare(_registry(index).Name, argName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    found = True
                    ' The first case-insensitive name match sets the saved visualiser id at once,
                    ' even if the mode check below then returns False.
                    SettingsHub.VisualiserSettings.VisualiserId = _registry(index).Id
                    Exit For
                End If
            Next
            If Not found Then
                Return False
            End If
        End If
        ' The change is only applied when the requested mode differs from the current one, so the
        ' same mode returns False.
        If state.Mode <> StatusReporter.GetVisualiserMode() Then
            Try
                Program.InvokeOnUi(New MethodInvoker(AddressOf state.Apply))
                Return True
            Catch ex As Exception
                ErrorLog.WriteExceptionToLog(ex)
            End Try
        End If
        Return False
    End Function

    Private Function TryGetDeviceState(ByVal argFileName As String, ByRef argItems As String(), ByRef argCurrent As String, ByRef argPosition As Integer, ByRef argStatus As Integer) As Boolean
        ' Active plugins are searched from the last to the first, so the highest index that is
        ' enabled, has the state entry point and has a matching current file name wins.
        For index As Integer = PluginManager._activePlugins.Length - 1 To 0 Step -1
            Dim host As PluginHost2 = PluginManager._activePlugins(index)
            If host.CacheEnabled AndAlso host._reflectedMethod21 IsNot Nothing AndAlso String.Compare(host._currentTrack.GetFileName(), argFileName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Dim localOut(3) As Object
                ' The four output slots map to items, current item, position and status, in that
                ' order.
                host._reflectedMethod21.Invoke(host._lockObject, localOut)
                argItems = DirectCast(localOut(0), String())
                argCurrent = DirectCast(localOut(1), String)
                argPosition = DirectCast(localOut(2), Integer)
                argStatus = DirectCast(localOut(3), Integer)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The first matching plugin, searched from the end as in TryGetDeviceState, gets the command
    ''' run on the UI thread; any failure is logged and reported as False.
    ''' </summary>
    Private Function TryRunOnDevice(ByVal argFileName As String, ByVal argCommand As String, ByVal argValue As Integer) As Boolean
        Dim runArgs As New DeviceRunArgs()
        runArgs.Command = argCommand
        runArgs.Value = argValue
        Try
            For index As Integer = PluginManager._activePlugins.Length - 1 To 0 Step -1
                Dim state As New DeviceRunState()
                state.Args = runArgs
                state.Host = PluginManager._activePlugins(index)
                If state.Host.CacheEnabled AndAlso state.Host._reflectedMethod21 IsNot Nothing AndAlso String.Compare(state.Host._currentTrack.GetFileName(), argFileName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Program.InvokeOnUi(New MethodInvoker(AddressOf state.Run))
                    Return True
                End If
            Next
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
        Return False
    End Function

    Private Function TryInvokeOnDevice(ByVal argFileName As String, ByVal argAccessKey As String) As Boolean
        ' Nothing is attempted unless the key equals the fixed literal.
        If argAccessKey = "YOUR_ACCESS_KEY" Then
            For index As Integer = PluginManager._activePlugins.Length - 1 To 0 Step -1
                Dim state As New DeviceInvokeState()
                state.Host = PluginManager._activePlugins(index)
                ' Unlike the other device lookups, this one checks only the file name, not
                ' CacheEnabled or the state entry point. A plugin whose call throws is logged and
                ' the search goes on to lower indices.
                If String.Compare(state.Host._currentTrack.GetFileName(), argFileName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Try
                        Program.InvokeOnUi(New MethodInvoker(AddressOf state.Run))
                        Return True
                    Catch ex As Exception
                        ErrorLog.WriteExceptionToLog(ex)
                    End Try
                End If
            Next
        End If
        Return False
    End Function

    Private Function GetFormattedTrackName(ByVal argTemplate As String, ByVal argPath As FilePath2) As String
        Dim formattedName As String
        Dim track As MediaFile = LoadTrack(argPath)
        ' The lock keeps setting the template and formatting together, so a concurrent call cannot
        ' format with another caller's template. The template is only replaced when it changes.
        SyncLock _clock
            If argTemplate <> _cacheKey Then
                _cacheKey = argTemplate
                _clock.SetTemplate(argTemplate)
            End If
            formattedName = _clock.Format(track)
        End SyncLock
        Return formattedName
    End Function

    Private Function TrySetFavourite(ByVal argFileName As String, ByVal argKind As Integer, ByVal argFolder As String, ByVal argCancel As Boolean) As Boolean
        Dim track As MediaFile = LoadTrack(CType(argFileName, FilePath2))
        ' Cancelling removes the path from _trackQueue and returns False when no download exists
        ' for the track.
        If argCancel Then
            _trackQueue.Remove(track.Path)
            Dim download As DownloadItem = DownloadManager.GetDownloadForTrack(track)
            If download Is Nothing Then
                Return False
            End If
            DownloadManager.CancelDownload(download.Id)
            Return True
        End If
        ' The path is recorded so that RaiseDownloadCompleted reports this download when it
        ' finishes.
        _trackQueue.Add(track.Path)
        ' Kind 0 always uses the downloads folder. Kind 1 uses the podcast folder when one exists
        ' and the downloads folder otherwise. Other kinds keep the folder passed in.
        Select Case argKind
            Case 0
                argFolder = CType(AppSettings2.NetworkSettings.ResolveDownloadsFolder(), String)
            Case 1
                If Not AppState.HasPodcastFolder Then
                    argFolder = CType(AppSettings2.NetworkSettings.ResolveDownloadsFolder(), String)
                Else
                    argFolder = CType(AppState.GetFolder(MediaKind.Podcast), String)
                End If
        End Select
        ' Success means StartDownload returned an object, not that the download has finished.
        Return DragDropUtil.StartDownload(track, CType(argKind, DownloadKind), CType(argFolder, FolderPath)) IsNot Nothing
    End Function

    Private Sub RunInBackground(ByVal argWork As ThreadStart, ByVal argOwner As Form)
        BackgroundRunner.Run(New FilterHandler(AddressOf RunThreadStart), argWork, Nothing, Nothing, Nothing, True, argOwner, Nothing)
    End Sub

    ''' <summary>
    ''' The wrapped work's errors are logged and shown to the user and make the result False. An
    ''' abort is caught without a message, and the runtime re-raises it after the Catch.
    ''' </summary>
    Private Function RunThreadStart(ByVal argState As Object) As Boolean
        Dim success As Boolean
        Dim work As ThreadStart = DirectCast(argState, ThreadStart)
        Try
            work.Invoke()
            success = True
        Catch exAbort As ThreadAbortException
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
            ShowError(String.Format(Localiser.GetText("Org.msg.Er-0", "Error - {0}"), ex.Message))
            success = False
        End Try
        Return success
    End Function

    Private Sub RunParameterizedThread(ByVal argWork As ParameterizedThreadStart, ByVal argParameter As Object, ByVal argOwner As Form)
        ' The work and its parameter travel as a two-element array, index 0 holding the delegate
        ' and index 1 the argument, and are handled like RunThreadStart.
        BackgroundRunner.Run(New FilterHandler(Function(state As Object) As Boolean
                                                   Dim success As Boolean
                                                   Dim values As Object() = DirectCast(state, Object())
                                                   Dim work As ParameterizedThreadStart = DirectCast(values(0), ParameterizedThreadStart)
                                                   Try
                                                       work.Invoke(values(1))
                                                       success = True
                                                   Catch exAbort As ThreadAbortException
                                                   Catch ex As Exception
                                                       ErrorLog.WriteExceptionToLog(ex)
                                                       ShowError(String.Format(Localiser.GetText("Org.msg.Er-0", "Error - {0}"), ex.Message))
                                                       success = False
                                                   End Try
                                                   Return success
                                               End Function), New Object() {argWork, argParameter}, Nothing, Nothing, Nothing, True, argOwner, Nothing)
    End Sub

    Private Sub ShowError(ByVal argMessage As String)
        ' A message starting with character code 0 is shown as an alert without that character, so
        ' ChrW(0) & "Disk full" becomes the alert "Disk full". Anything else, including an empty
        ' message, goes to the status bar.
        If String.IsNullOrEmpty(argMessage) OrElse AscW(argMessage(0)) <> 0 Then
            StatusReporter.ShowStatus(argMessage)
            Return
        End If
        StatusReporter.ShowAlert(argMessage.Substring(1))
    End Sub

    Private Sub FlushPendingTracks()
        Dim state As New PendingTracksState()
        state.Host = Me
        ' Copying and clearing under _syncLock hands each completed track to the UI exactly once.
        ' Tracks added after the copy wait for the next flush.
        SyncLock _syncLock
            state.Tracks = New List(Of MediaFile)(_completedChunks)
            _completedChunks.Clear()
        End SyncLock
        Program.InvokeOnUi(New MethodInvoker(AddressOf state.Run))
    End Sub

    ''' <summary>
    ''' Registers the item with PluginManager, with this host as its owner.
    ''' </summary>
    Private Function CreateToolStripItem(ByVal argText As String, ByVal argKey As String, ByVal argHandler As EventHandler) As ToolStripItem
        Return PluginManager.AddMenuItem(Me, argText, argKey, argHandler)
    End Function

End Class
