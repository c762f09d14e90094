Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports MusicBee.Media

Partial Friend NotInheritable Class WifiSyncServer
    Inherits SyncDevice

    ''' <summary>
    ''' Set from the client's greeting in HandleSession on every session: 1 for the exact
    ''' "MusicBeeWifiSyncClient/1.0" string, 2 for any other client version. Values of 2 or more add
    ''' a skip-count field to the SyncItemsSimple options block and to each SendStats record.
    ''' </summary>
    Private ClientVersion As Integer = 1
    Private ClientSocket As TcpClient
    Private ClientNetworkStream As NetworkStream
    Private ClientBufferedStream As BufferedStream
    ''' <summary>
    ''' Scratch buffer that every Send and Receive helper shares. SendString encodes into it before
    ''' writing. ReceiveString, ReceiveUInt32, ReceiveLong and ReadFully decode from its front. A
    ''' value read from it must be consumed before the next helper call overwrites it.
    ''' </summary>
    Private ReadOnly ClientRxTxBuffer As Byte() = New Byte(65535) {}
    ''' <summary>
    ''' Paths of local playlists already written from client copies. It lives on the single server
    ''' instance, so it persists across sessions until SyncItemsSimple clears it. SendPlaylists
    ''' consults it so that an existing playlist is not updated twice. Paths are compared with
    ''' PathComparer2.
    ''' </summary>
    Private ReadOnly ClientCopiedPlaylists As HashSet(Of FilePath2) = New HashSet(Of FilePath2)(PathComparer2.Instance)

    ''' <summary>
    ''' The thread that currently owns the listener loop. RunListener exits once this field no
    ''' longer refers to itself, so clearing or replacing the field is how a running listener is
    ''' told to stop.
    ''' </summary>
    Private Shared WiFiSyncServerThread As Threading.Thread
    Private Shared WiFiSyncServerTcpListener As TcpListener
    ''' <summary>
    ''' Unix epoch in UTC. It is the base for the wire's second and millisecond timestamps in both
    ''' directions.
    ''' </summary>
    Private Shared ReadOnly ApiUnixEpoch As Date = New Date(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' Private so that the only instance is the one RunListener creates. That instance serves every
    ''' accepted connection one after another. The flags fix the device as a WiFi sync target with
    ''' relative folders and verified copies. The format list limits which audio formats sync will
    ''' send.
    ''' </summary>
    Private Sub New()
        afps = True
        _deviceKind = DeviceKind.WifiSync
        _connectionKind = FolderKind.Relative
        afpr = False
        afps = True
        _verifyCopies = True
        _preserveFolders = True
        _autoRefresh = True
        _ignoreErrors = True
        _allowDuplicates = False
        _resumePartial = False
        _refreshAfterSync = True
        _showProgress = False
        _isCancelled = False
        _supportedFormats.Add(AudioFormat.Mp3)
        _supportedFormats.Add(AudioFormat.Aac)
        _supportedFormats.Add(AudioFormat.Wma)
        _supportedFormats.Add(AudioFormat.Wave)
        _supportedFormats.Add(AudioFormat.Ogg)
        _supportedFormats.Add(AudioFormat.Flac)
    End Sub

    ''' <summary>
    ''' Restarts the listener: stops any running loop first, then starts a fresh one if WiFi
    ''' transfer is still enabled.
    ''' </summary>
    Public Shared Sub Start()
        StopListener()
        StartListener()
    End Sub

    ''' <summary>
    ''' When WiFi transfer is disabled, this tears down any running listener instead of starting
    ''' one. Otherwise it starts a background thread only when none is recorded, so repeated calls
    ''' do not start a second accept loop.
    ''' </summary>
    Public Shared Sub StartListener()

        If Not DeviceConfiguration.WifiTransferEnabled Then
            StopListener()
            Return
        End If

        If WiFiSyncServerThread Is Nothing Then
            WiFiSyncServerThread = New Threading.Thread(AddressOf RunListener) With {.IsBackground = True}
            WiFiSyncServerThread.Start()
        End If

    End Sub

    ''' <summary>
    ''' Clearing the thread field signals the loop to return at its next check. Stopping the
    ''' TcpListener unblocks a pending AcceptTcpClient, which then throws. The inner Catch in
    ''' RunListener absorbs that, and the loop reaches its ownership check and exits.
    ''' </summary>
    Public Shared Sub StopListener()

        WiFiSyncServerThread = Nothing

        If WiFiSyncServerTcpListener IsNot Nothing Then
            WiFiSyncServerTcpListener.Stop()
            WiFiSyncServerTcpListener = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Accept loop. It listens on all IPv4 interfaces on port 27304 and serves one client at a
    ''' time, on this thread, using one shared WifiSyncServer. Only exceptions raised while creating
    ''' or starting the listener reach the outer Catch and get logged. Failures inside a session are
    ''' swallowed per iteration, so the loop keeps accepting.
    ''' </summary>
    Private Shared Sub RunListener()

        Try
            Dim listener As New TcpListener(IPAddress.Any, 27304)
            WiFiSyncServerTcpListener = listener
            listener.Start()
            Dim syncServerImplementation As New WifiSyncServer()
            Do
                Try
                    ' Check to see if thread has been cancelled
                    Threading.Thread.MemoryBarrier()
                    ' Returns when StopListener has cleared the field, or when Start has installed
                    ' a newer thread. This keeps at most one of these loops running after a
                    ' restart.
                    If WiFiSyncServerThread IsNot Threading.Thread.CurrentThread Then Return
                    ' The thread idles at lowest priority while it waits for a connection, and
                    ' returns to normal priority only for an accepted session.
                    Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Lowest
                    ' The Using block closes the client on every exit path. That includes the
                    ' Continue Do branches that reject an address, so rejected clients are
                    ' disconnected immediately.
                    Using connectedClient As TcpClient = listener.AcceptTcpClient()
                        Dim remoteIPAddress As IPAddress = DirectCast(connectedClient.Client.RemoteEndPoint, IPEndPoint).Address
                        Dim addressBytes As Byte() = remoteIPAddress.GetAddressBytes()
                        Select Case addressBytes(0)
                            Case 172
                                If Not addressBytes(1) >= 16 OrElse Not addressBytes(1) <= 31 Then
                                    ErrorLog.LogWithTimestamp("WifiSync - rejected: " & remoteIPAddress.ToString())
                                    Continue Do
                                End If
                            Case 192
                                If Not addressBytes(1) = 168 Then
                                    ErrorLog.LogWithTimestamp("WifiSync - rejected: " & remoteIPAddress.ToString())
                                    Continue Do
                                End If
                            Case 10
                                ' always accept on 10.x.x.x
                            Case Else
                                ErrorLog.LogWithTimestamp("WifiSync - rejected: " & remoteIPAddress.ToString())
                                Continue Do
                        End Select
                        ' reset the priority of the thread to normal
                        Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Normal
                        ' Runs the whole request/response session inline. The next client is not
                        ' accepted until this returns.
                        syncServerImplementation.HandleSession(connectedClient)
                    End Using
                Catch
                End Try
            Loop
        Catch e As Exception
            ErrorLog.LogWithTimestamp("WifiSync: " & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Drives one connection. The server sends its banner, reads the client's banner, then reads
    ''' one command. Ping and the two to-device commands share a header: a preview byte, a profile
    ''' name, a device id byte and an optional playlist block. GetPlaylists lists local playlists.
    ''' SyncFromDevice reads a preview byte and a profile. A client banner without the expected
    ''' prefix ends the session without any reply. Later callbacks from the base sync code reach the
    ''' same client through the stream fields set here.
    ''' </summary>
    Public Sub HandleSession(syncClient As TcpClient)

        ClientSocket = syncClient
        ' Receive timeout is 150 seconds. Several device operations below restore this value after
        ' changing it.
        syncClient.ReceiveTimeout = 150000
        syncClient.ReceiveBufferSize = 65536
        syncClient.SendBufferSize = 131072
        syncClient.NoDelay = True
        Using networkStream As NetworkStream = syncClient.GetStream()
            Using bufferedStream As New BufferedStream(networkStream, 8192)
                ' Stored in fields so that the Send and Receive helpers, and the base-class
                ' override callbacks made during a sync, all write to this connection. They are
                ' valid only while these Using blocks are open.
                ClientNetworkStream = networkStream
                ClientBufferedStream = bufferedStream
                SendString("MusicBeeWifiSyncServer/1.1")
                FlushStream()
                Dim version As String = ReceiveString()
                If version.StartsWith("MusicBeeWifiSyncClient/", StringComparison.Ordinal) Then
                    If version = "MusicBeeWifiSyncClient/1.0" Then
                        ClientVersion = 1
                    Else
                        ClientVersion = 2
                    End If
                    Dim cmd As String = ReceiveString()
                    If cmd = "Ping" OrElse cmd = "SyncToDevice" OrElse cmd = "SyncDevice" Then
                        Dim previewOnly As Boolean
                        previewOnly = ReceiveInt() = 1
                        Dim profile As String = ReceiveString()
                        Dim deviceId As Integer = ReceiveInt()
                        ' A device id of 0 is replaced by 1. The echoed id acts as the positive
                        ' acknowledgement byte, and 0 is the byte sent on a failed profile match.
                        If deviceId = 0 Then
                            deviceId = 1
                        End If
                        Dim playlists As List(Of String) = Nothing
                        Dim isSmartPlaylist As Boolean = False
                        ' An empty first string means there is no playlist block and no terminator
                        ' to read. "T" introduces a smart-playlist flag, a decimal count and that
                        ' many names. Any remaining strings, or a non-"T" marker, are drained by
                        ' ReadUntilTerminator.
                        Dim s As String = ReceiveString()
                        If s.Length > 0 Then
                            If s = "T" Then
                                isSmartPlaylist = ReceiveString() = "T"
                                Dim count As Integer
                                ' If the count text does not parse, count stays 0. The result is
                                ' an empty playlist list rather than Nothing.
                                Integer.TryParse(ReceiveString(), count)
                                playlists = New List(Of String)(count)
                                While count > 0
                                    playlists.Add(ReceiveString())
                                    count -= 1
                                End While
                            End If
                            ReadUntilTerminator()
                        End If
                        If cmd = "Ping" Then
                            ' A Ping only reports whether the profile name matches a configured
                            ' device. No sync is started.
                            SendString(If(MatchSyncProfile(profile), "OK", "FAIL"))
                            FlushStream()
                        ElseIf cmd = "SyncDevice" OrElse cmd = "SyncToDevice" Then
                            If Not MatchSyncProfile(profile) Then
                                ErrorLog.LogWithTimestamp("Sync profile: " & profile & " not matched")
                                SendByte(0)
                                SendEndAndFlush()
                                Return
                            End If
                            ' The client expects one status byte followed by the end marker, then
                            ' answers "MOUNTED" (case-insensitive) once its storage is ready. Any
                            ' other answer is logged and the command ends.
                            SendByte(deviceId)
                            SendEndAndFlush()
                            Dim result As String = ReceiveString()
                            If String.Compare(result, "MOUNTED", StringComparison.OrdinalIgnoreCase) = 0 Then
                                ' SyncDevice is two-way: device-to-library updates run through
                                ' PerformSync first, then the to-device preview or sync.
                                ' SyncToDevice skips the first step.
                                If cmd = "SyncDevice" Then
                                    PerformSync(previewOnly)
                                End If
                                ShowPreview(previewOnly, playlists, isSmartPlaylist)
                            Else
                                ErrorLog.LogWithTimestamp(_targetFolder & " not mounted: " & result)
                            End If
                        End If
                    ElseIf cmd = "GetPlaylists" Then
                        ReadUntilTerminator()
                        ' Each local playlist is sent as its string form, and an empty string ends
                        ' the list. There is no flush here; the Using blocks closing the streams
                        ' end the reply.
                        For Each playlist As PlaylistFile In AppState.AppHost.hzn()
                            SendString(playlist.ToString())
                        Next
                        SendString("")
                    ElseIf cmd = "SyncFromDevice" Then
                        Dim previewFirst As Boolean = ReceiveInt() = 1
                        Dim profile As String = ReceiveString()
                        ReadUntilTerminator()
                        If Not MatchSyncProfile(profile) Then
                            ErrorLog.LogWithTimestamp("Sync profile: " & profile & " not matched")
                            SendByte(0)
                            SendEndAndFlush()
                            Return
                        End If
                        ' Unlike the to-device commands, the acknowledgement here is always byte 1
                        ' rather than the device id.
                        SendByte(1)
                        SendEndAndFlush()
                        Dim result As String = ReceiveString()
                        If String.Compare(result, "MOUNTED", StringComparison.OrdinalIgnoreCase) = 0 Then
                            PerformSync(previewFirst)
                        Else
                            ErrorLog.LogWithTimestamp(_targetFolder & " not mounted: " & result)
                        End If
                    End If
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Consumes strings until an empty one arrives. It is used to skip any trailing or unread
    ''' fields of a client block so that the next read starts on a fresh message.
    ''' </summary>
    Private Sub ReadUntilTerminator()
        Do
        Loop While ReceiveString().Length <> 0
    End Sub

    ''' <summary>
    ''' Finds the configured device whose root path equals the client's profile name, ignoring case.
    ''' The first match wins. Its id, root, target folder and options are copied onto this shared
    ''' instance. _syncOptions is cleared first so that an unmatched name leaves no options from a
    ''' previous session.
    ''' </summary>
    Private Function MatchSyncProfile(profileName As String) As Boolean
        ' must match sync profile name as sent from client
        _syncOptions = Nothing
        For Each device As SyncDevice In DeviceConfiguration.Devices
            If String.Compare(device._rootPath, profileName, StringComparison.OrdinalIgnoreCase) = 0 Then
                _deviceId = device._deviceId
                _rootPath = device._rootPath
                _rootFolder = New FolderPath(_rootPath)
                _targetFolder = device._targetFolder
                _nameFilter = _deviceId
                _syncOptions = device._syncOptions
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' With previewOnly False, it runs the real to-device sync: a full device sync when no playlist
    ''' names were sent, otherwise a playlist-only sync. Names that do not resolve to a local
    ''' playlist are silently dropped. With previewOnly True, it computes the pending transfers and
    ''' streams them to the client as rows for display.
    ''' </summary>
    Private Sub ShowPreview(previewOnly As Boolean, playlistNames As List(Of String), isSmartPlaylist As Boolean)

        Dim sizeTotal As Long, countTotal As Long
        Dim playlists As List(Of PlaylistFile) = Nothing
        Dim title As String
        If playlistNames IsNot Nothing Then
            playlists = New List(Of PlaylistFile)(playlistNames.Count)
            For Each playlistName As String In playlistNames
                Dim playlist As PlaylistFile = AppState.AppHost.hzj(playlistName)
                If playlist IsNot Nothing Then
                    playlists.Add(playlist)
                End If
            Next
        End If

        If Not previewOnly Then
            If playlistNames Is Nothing Then
                MyBase.ProcessOperation(SyncMode.ToDevice, Nothing)
                Return
            End If
            RunOperation(SyncMode.Playlists, False, playlists, If(isSmartPlaylist, TriState.True, TriState.False), Nothing)
            Return
        End If

        Try
            Dim requests As List(Of FileTagRequest)
            If playlistNames Is Nothing Then
                requests = GetPendingTransfers(SyncMode.ToDevice)
            Else
                ' When preview is True, the result object of the playlist operation is the list of
                ' pending requests. If it is not that type, TryCast yields Nothing.
                requests = TryCast(RunOperation(SyncMode.Playlists, True, playlists, If(isSmartPlaylist, TriState.True, TriState.False), Nothing), List(Of FileTagRequest))
            End If
            Dim entries As List(Of TransferEntry) = TransferEntry.BuildEntries(Me, requests, _syncOptions.abku, sizeTotal, countTotal)
            ' The preview block is a header, an end marker, the file count and the total size,
            ' then three strings per entry: an action label, a size text (empty when unavailable)
            ' and a title.
            SendString("ShowPreviewResults")
            SendEnd()
            SendLong(countTotal)
            SendLong(sizeTotal)
            Dim deleteText As String = Localiser.GetText("Main.menu.Delete", "Delete")
            For Each entry As TransferEntry In entries
                title = entry.Title
                ' Entries are classified by comparing Action with the localised "Delete" text, so
                ' the comparison depends on the same localisation that built the entries.
                If entry.Action = deleteText Then
                    SendString("Delete File")
                ElseIf Not entry.Title.EndsWith(".m3u") Then
                    SendString("Copy File")
                Else
                    SendString("Copy Playlist")
                    ' Removes the four-character ".m3u" suffix from playlist titles. For example,
                    ' "Road Trip.m3u" is shown as "Road Trip".
                    title = title.Substring(0, title.Length - 4)
                End If
                If entry.SizeText = Localiser.NotAvailableText Then
                    SendString("")
                Else
                    SendString(entry.SizeText)
                End If
                SendString(title)
            Next
        Catch ex As Exception
            ErrorLog.LogWithTimestamp("Sync Preview failed: " & ex.Message)
        Finally
            ' The empty terminator is sent even after a failure, so the client can still close its
            ' list. The string read afterwards is the client's acknowledgement; its content is
            ' ignored.
            SendString("")
            FlushStream()
        End Try
        ReceiveString()

    End Sub

    ''' <summary>
    ''' Device-to-library direction. A real run goes through the base ProcessOperation, which calls
    ''' back into SyncItemsSimple. A preview only gathers the pending transfers, and the result is
    ''' discarded here.
    ''' </summary>
    Private Sub PerformSync(previewOnly As Boolean)
        If Not previewOnly Then
            MyBase.ProcessOperation(SyncMode.FromDevice, Nothing)
            Return
        End If
        GetPendingTransfers(SyncMode.FromDevice)
    End Sub

    ''' <summary>
    ''' Base-class hook for a device-to-library pass. It reads the client's options block, then runs
    ''' playlist import, then statistics import, then the results report. Each stage runs only if
    ''' the previous one returned "OK". A preview returns Nothing; a real run returns True only when
    ''' the final status is "OK".
    ''' </summary>
    Protected Overrides Function SyncItemsSimple(previewOnly As Boolean, items As Dictionary(Of FilePath2, MediaFile), state As Object) As Object

        ' Five single-byte option fields, then the device root and, for version-2 clients only, a
        ' skip-count flag. A byte of 1 means enabled; anything else, including a -1 end-of-stream
        ' read, means disabled.
        Dim keepCopiedList As Integer = ReceiveInt()
        Dim suppressErrors As Boolean = ReceiveInt() = 1
        Dim updatePlaylistsFromMb As Boolean = ReceiveInt() = 1
        Dim updateRatings As Boolean = ReceiveInt() = 1
        Dim updatePlaycounts As Boolean = ReceiveInt() = 1

        Dim wifiSyncRoot As String = ReceiveString()
        If Not wifiSyncRoot.EndsWith("/") Then
            wifiSyncRoot += "/"
        End If
        Dim updateSkipcounts As Boolean = ClientVersion >= 2 AndAlso ReceiveInt() = 1
        ReadUntilTerminator()

        ' The copied-playlist set is kept between sessions only for real runs with keepCopiedList
        ' non-zero. A preview, or a zero flag, starts from an empty set.
        If previewOnly OrElse keepCopiedList = 0 Then
            ClientCopiedPlaylists.Clear()
        End If
        ' Builds the lookup from device-relative path to library track by cutting the target
        ' folder's length off each track's target path. For example, with a target folder
        ' "X:\Sync\" (8 characters), "X:\Sync\Artist\a.mp3" is keyed as "Artist\a.mp3", ignoring
        ' case. The map is built only when some stage needs it.
        Dim prefixLen As Integer = _targetFolder.Path.Length
        Dim deviceFileMap As New Dictionary(Of String, MediaFile)(StringComparer.OrdinalIgnoreCase)
        If updatePlaylistsFromMb OrElse updateRatings OrElse updatePlaycounts OrElse updateSkipcounts Then
            For Each pair As KeyValuePair(Of FilePath2, MediaFile) In items
                Dim mbTrack As MediaFile = pair.Value
                deviceFileMap(GetTargetPath(mbTrack).GetRaw().Substring(prefixLen)) = mbTrack
            Next
        End If

        Dim results As New List(Of SyncMessage)

        Dim status As String = "OK"

        If updatePlaylistsFromMb Then
            status = SendPlaylists(previewOnly, suppressErrors, wifiSyncRoot, deviceFileMap, results)
        End If
        If status = "OK" Then
            If updateRatings OrElse updatePlaycounts OrElse updateSkipcounts Then
                status = SendStats(previewOnly, suppressErrors, updateRatings, updatePlaycounts, updateSkipcounts, deviceFileMap, results)
            End If
            If status = "OK" Then
                results.Sort(New SyncMessageComparer())
                SendString("ShowResults")
                SendEnd()
                Send_Results(results)
                status = ReceiveString()
            End If
        End If

        If previewOnly Then
            Return Nothing
        End If
        Return status = "OK"

    End Function

    ''' <summary>
    ''' Asks the client for its playlists in the device playlist folder and receives (path, modified
    ''' seconds) pairs until an empty path, then a status. For each client playlist it matches local
    ''' playlists by display name. A new name is downloaded into a new local playlist. A name
    ''' matching one local playlist updates it only when the client copy is newer. Ambiguous names
    ''' are reported. The status string is returned, or "FAIL " plus the message for an ordinary
    ''' exception.
    ''' </summary>
    Private Function SendPlaylists(previewOnly As Boolean, suppressErrors As Boolean, wifiSyncRoot As String, deviceFileMap As Dictionary(Of String, MediaFile), results As List(Of SyncMessage)) As String
        Dim returnStatus As String
        Try
            SendString("SendPlaylists")
            SendString(GetSerialisedPattern(GetPlaylistFolder()))
            SendEndAndFlush()

            Dim clientPlaylists As New List(Of PlaylistEntry)
            While True
                Dim path As String = ReceiveString()
                If path.Length = 0 Then
                    Exit While
                End If
                clientPlaylists.Add(New PlaylistEntry(path, GetSecondsFromEpoch(ReceiveLong())))
            End While

            Dim status As String = ReceiveString()
            If status = "OK" Then

                Dim mbPlaylists As List(Of PlaylistFile) = AppState.AppHost.hzn()

                Dim playlistImported As Boolean = False

                For Each clientPlaylist As PlaylistEntry In clientPlaylists
                    Dim sourcePath As String = clientPlaylist.Path
                    ' The extension starts at the last dot and the name sits between the last
                    ' slash and that dot. For "/sdcard/Lists/Road Trip.m3u", the extension is
                    ' ".m3u", slashPos is 13, and the name is "Road Trip".
                    Dim fileExtension As String = sourcePath.Substring(sourcePath.LastIndexOf("."c))
                    Dim slashPos As Integer = sourcePath.LastIndexOf("/"c)
                    Dim fileNameWithoutExt As String = sourcePath.Substring(slashPos + 1, sourcePath.Length - fileExtension.Length - slashPos - 1)

                    Dim matchedPlaylists As New List(Of PlaylistFile)
                    For Each checkMbPlaylist As PlaylistFile In mbPlaylists
                        If String.Compare(checkMbPlaylist.GetDisplayName(), fileNameWithoutExt, StringComparison.OrdinalIgnoreCase) = 0 Then
                            matchedPlaylists.Add(checkMbPlaylist)
                        End If
                    Next

                    If matchedPlaylists.Count > 1 Then
                        If Not suppressErrors Then
                            results.Add(New SyncMessage(CType(sourcePath, FilePath2), ResultAction.UpdatePlaylist, fileNameWithoutExt, ResultType.Fail, "Multiple MusicBee playlists match """ & fileNameWithoutExt & """"))
                        End If
                    Else
                        Dim accept As ResultAction
                        Dim mbPlaylist As PlaylistFile
                        If matchedPlaylists.Count = 0 Then
                            accept = ResultAction.CopyPlaylist
                            mbPlaylist = Nothing
                        Else
                            accept = ResultAction.UpdatePlaylist
                            mbPlaylist = matchedPlaylists(0)
                            ' An existing playlist is left alone when it is remote, or when the
                            ' client's modified time is the same as or older than the local file's
                            ' time.
                            If mbPlaylist.IsRemote() OrElse Date.Compare(clientPlaylist.Modified, FileServices.FileServices.FileService.ypz(mbPlaylist.GetPath())) <= 0 Then
                                Continue For
                            End If
                        End If
                        ' New names are always imported. An existing playlist is written at most
                        ' once while its path is in ClientCopiedPlaylists, which prevents repeated
                        ' updates within and across kept sessions.
                        If accept = ResultAction.CopyPlaylist OrElse Not ClientCopiedPlaylists.Contains(mbPlaylist.GetPath()) Then
                            Try
                                Using stream As Stream = RawReceive(sourcePath)
                                    Dim playlistReader As New PlaylistFile()
                                    Dim skippedCount As Integer = 0
                                    Dim newTracks As New List(Of MediaFile)
                                    ' Only entries with an absolute device path (leading "/" after
                                    ' backslashes are normalised) can match. The device root is
                                    ' stripped; if the path does not begin with that root, only
                                    ' the leading slash is removed. The remainder is looked up
                                    ' with backslashes in deviceFileMap. Relative entries, and
                                    ' absolute ones with no match, both count as skipped.
                                    For Each matchDeviceTrack As FilePath2 In playlistReader.ReadTrackPaths(stream)
                                        matchDeviceTrack = New FilePath2(matchDeviceTrack.GetRaw().Replace("\"c, "/"c))
                                        Dim foundLocally As Boolean = matchDeviceTrack.GetRaw().StartsWith("/")
                                        If foundLocally Then
                                            Dim relativeDevicePath As String
                                            If Not matchDeviceTrack.GetRaw().StartsWith(wifiSyncRoot) Then
                                                'maybe root path changed, just try to find file from "musicxxx"
                                                relativeDevicePath = matchDeviceTrack.GetRaw().Substring(1)
                                            Else
                                                relativeDevicePath = matchDeviceTrack.GetRaw().Substring(wifiSyncRoot.Length)
                                            End If
                                            Dim mbDeviceTrack As MediaFile = Nothing
                                            If Not deviceFileMap.TryGetValue(relativeDevicePath.Replace("/"c, "\"c), mbDeviceTrack) Then
                                                foundLocally = False
                                            Else
                                                newTracks.Add(mbDeviceTrack)
                                            End If
                                        End If
                                        If Not foundLocally Then
                                            skippedCount += 1
                                        End If
                                    Next
                                    ' When any entry was unmatched and errors are not suppressed,
                                    ' only a caution is recorded and the playlist is not saved.
                                    ' With suppressErrors set, unmatched entries are simply left
                                    ' out of the saved playlist.
                                    If skippedCount > 0 AndAlso Not suppressErrors Then
                                        results.Add(New SyncMessage(CType(sourcePath, FilePath2), accept, fileNameWithoutExt, ResultType.Caution, "Copy Playlist - " & If(skippedCount = 1, "1 playlist file", CStr(skippedCount) & " playlist files") & " not matched in MusicBee"))
                                    ElseIf previewOnly Then
                                        results.Add(New SyncMessage(CType(sourcePath, FilePath2), accept, fileNameWithoutExt, ResultType.Positive, "Copy Playlist - " & TextUtilities.FormatFileSize(stream.Length)))
                                    Else
                                        If accept = ResultAction.CopyPlaylist Then
                                            playlistImported = True
                                            ' A new playlist file gets the playlist name plus the
                                            ' extension from AppState.AppHost.hye(), sanitised and
                                            ' resolved in the AppState.AppHost.hxn folder. Saved
                                            ' tracks are the matched library tracks, in playlist
                                            ' order.
                                            Dim playlistFileName As String = TempFiles.SanitizeFileName(fileNameWithoutExt & AppState.AppHost.hye())
                                            mbPlaylist = New PlaylistFile(TempFiles.ResolveFile(AppState.AppHost.hxn, playlistFileName), AppState.AppHost.hxo, CType(Nothing, List(Of MediaFile)))
                                        End If
                                        mbPlaylist.Save(newTracks)
                                        ClientCopiedPlaylists.Add(mbPlaylist.GetPath())
                                    End If
                                End Using
                            Catch ex As Exception
                                If Not suppressErrors Then
                                    results.Add(New SyncMessage(CType(sourcePath, FilePath2), accept, fileNameWithoutExt, ResultType.Fail, ex.Message))
                                End If
                            End Try
                        End If
                    End If
                Next
                If playlistImported Then
                    StatusReporter.iod()
                End If
            End If

            returnStatus = status

        Catch ex As WifiSyncAbortException
            ' Abort exceptions are rethrown so that the session is torn down. Any other failure is
            ' turned into a "FAIL" status so that the later stages are skipped.
            Throw
        Catch ex As Exception
            returnStatus = "FAIL " & ex.Message
        End Try
        Return returnStatus
    End Function

    ''' <summary>
    ''' Receives per-track statistics from the client and applies them to matched library tracks.
    ''' Play and skip counts are added, last played moves only forward, and the rating is replaced
    ''' when it differs. A preview only produces messages. A real run collects TagChangeRecords and
    ''' writes them in one batch at the end. Returns the client's status, or "FAIL " plus the
    ''' message.
    ''' </summary>
    Private Function SendStats(previewOnly As Boolean, suppressErrors As Boolean, updateRatings As Boolean, updatePlaycounts As Boolean, updateSkipcounts As Boolean, deviceFileMap As Dictionary(Of String, MediaFile), results As List(Of SyncMessage)) As String

        Dim returnStatus As String
        Dim updatedTracks As List(Of TagChangeRecord) = Nothing
        Dim tagCodes() As TagCode = Nothing
        Dim reverseSync As TrackSelection = Nothing
        Dim updateTagCodes() As TagCode = Nothing
        Dim ratingOnlyTagCodes() As TagCode = Nothing
        Try
            SendString("SendStats")
            SendEndAndFlush()

            Dim clientStats As New List(Of TrackStat)
            While True
                Dim path As String = ReceiveString()
                If path.Length = 0 Then
                    Exit While
                End If
                Dim rating As Integer = ReceiveInt()
                ' Ratings above 100 are treated as unrated (0). TrackStat then stores an unrated 0
                ' as -1, so only a positive rating can trigger an update.
                If rating > 100 Then
                    rating = 0
                End If
                ' Last-played times arrive as milliseconds since the Unix epoch, whereas file and
                ' playlist times elsewhere use seconds.
                Dim lastPlayed As Date = GetMillisecondsFromApiUnixEpoch(ReceiveLong())
                ' Counts above 32767 are discarded as 0, which keeps them within the UShort stored
                ' in TrackStat and stops them from producing any update.
                Dim playCount As Integer = ReceiveUInt32()
                If playCount > 32767 Then
                    playCount = 0
                End If
                Dim skipCount As Integer
                If ClientVersion >= 2 Then
                    skipCount = ReceiveUInt32()
                    If skipCount > 32767 Then
                        skipCount = 0
                    End If
                End If

                clientStats.Add(New TrackStat(path, CSByte(rating), lastPlayed, CUShort(playCount), CUShort(skipCount)))
            End While

            Dim status As String = ReceiveString()
            If status = "OK" Then

                If Not previewOnly Then
                    reverseSync = New TrackSelection("Reverse Sync")
                    updatedTracks = New List(Of TagChangeRecord)()
                    ' The changed-tag set tells the batch writer which fields to persist.
                    ' Version-1 clients send no skip counts, so their counts-only set leaves out
                    ' FileSkipCount.
                    If ClientVersion = 1 Then
                        tagCodes = {TagCode.FilePlayCount, TagCode.FileLastPlayed}
                    Else
                        tagCodes = {TagCode.FileSkipCount, TagCode.FilePlayCount, TagCode.FileLastPlayed}
                    End If
                    ratingOnlyTagCodes = {TagCode.Rating}
                    updateTagCodes = {TagCode.Rating, TagCode.FileSkipCount, TagCode.FilePlayCount, TagCode.FileLastPlayed}
                End If

                For Each clientStat As TrackStat In clientStats

                    Dim sourcePath As String = clientStat.Path
                    Dim deviceRelativePath As String = sourcePath.Replace("/"c, "\"c)

                    Dim prepareUpdateRating As Boolean = updateRatings AndAlso clientStat.Rating > 0
                    Dim prepareUpdatePlaycount As Boolean = updatePlaycounts AndAlso clientStat.PlayCount > 0
                    Dim prepareUpdateSkipCount As Boolean = updateSkipcounts AndAlso clientStat.SkipCount > 0

                    If prepareUpdateRating OrElse prepareUpdatePlaycount OrElse prepareUpdateSkipCount Then
                        Dim mbTrack As MediaFile = Nothing
                        ' Tries the whole relative path first, then the path with its first folder
                        ' removed. For example, "Music\Artist\a.mp3" retries as "Artist\a.mp3". A
                        ' path with no backslash gets IndexOf -1, which retries the same whole
                        ' string.
                        If Not deviceFileMap.TryGetValue(deviceRelativePath, mbTrack) AndAlso Not deviceFileMap.TryGetValue(deviceRelativePath.Substring(deviceRelativePath.IndexOf("\"c) + 1), mbTrack) Then
                            If Not suppressErrors Then
                                results.Add(New SyncMessage(CType(sourcePath, FilePath2), If(prepareUpdatePlaycount OrElse prepareUpdateSkipCount, ResultAction.UpdatePlaycount, ResultAction.UpdateRating), sourcePath, ResultType.NotFound, "File not matched in MusicBee."))
                            End If
                        Else
                            ' A rating equal to the track's current rating is not counted as a
                            ' change.
                            prepareUpdateRating = prepareUpdateRating AndAlso Not (clientStat.Rating = mbTrack.aega())
                            If prepareUpdatePlaycount OrElse prepareUpdateSkipCount OrElse prepareUpdateRating Then
                                If previewOnly Then
                                    If prepareUpdatePlaycount Then
                                        Dim diff As String = If(clientStat.PlayCount = 1, "+1 play", "+" & CStr(clientStat.PlayCount) & " plays")
                                        If Date.Compare(clientStat.LastPlayed, mbTrack.aeds) > 0 Then
                                            diff = diff & ", last played -> " & clientStat.LastPlayed.ToShortDateString()
                                        End If
                                        results.Add(New SyncMessage(CType(sourcePath, FilePath2), ResultAction.UpdatePlaycount, mbTrack.GetTagValue(TagCode.ArtistAndTitle), ResultType.Positive, "Update Playcount " & diff))
                                    End If
                                    If prepareUpdateSkipCount Then
                                        results.Add(New SyncMessage(CType(sourcePath, FilePath2), ResultAction.UpdateSkipCount, mbTrack.GetTagValue(TagCode.ArtistAndTitle), ResultType.Positive, "Update Skipcount " & If(clientStat.SkipCount = 1, "+1 skip", "+" & CStr(clientStat.SkipCount) & " skips")))
                                    End If
                                    If prepareUpdateRating Then
                                        ' The wire rating runs 0–100 and is shown on a five-point
                                        ' scale. For example, 80 / 20.0 is displayed as "4.0".
                                        results.Add(New SyncMessage(CType(sourcePath, FilePath2), ResultAction.UpdateRating, mbTrack.GetTagValue(TagCode.ArtistAndTitle), ResultType.Positive, "Update Rating -> " & (clientStat.Rating / 20.0).ToString("0.0")))
                                    End If
                                Else
                                    If prepareUpdatePlaycount Then
                                        ' Client counts are treated as increments since the last
                                        ' sync and are added to the library values rather than
                                        ' replacing them.
                                        mbTrack.aedr += clientStat.PlayCount
                                        If Date.Compare(clientStat.LastPlayed, mbTrack.aeds) > 0 Then
                                            mbTrack.aeds = clientStat.LastPlayed
                                        End If
                                    End If
                                    If prepareUpdateSkipCount Then
                                        mbTrack.SkipCount += clientStat.SkipCount
                                    End If
                                    If prepareUpdateRating Then
                                        mbTrack.aegb(clientStat.Rating)
                                    End If
                                    Dim updatedTrack As New TagChangeRecord(mbTrack, reverseSync)
                                    ' Picks the smallest matching tag set: rating only, counts
                                    ' only, or all four when both a count and the rating change.
                                    If Not prepareUpdatePlaycount AndAlso Not prepareUpdateSkipCount Then
                                        updatedTrack._changedTags = ratingOnlyTagCodes
                                    ElseIf Not prepareUpdateRating Then
                                        updatedTrack._changedTags = tagCodes
                                    Else
                                        updatedTrack._changedTags = updateTagCodes
                                    End If
                                    updatedTracks.Add(updatedTrack)
                                End If
                            End If
                        End If
                    End If
                Next

                If Not previewOnly Then
                    TrackLibrary.WriteTagsBatch(updatedTracks)
                End If
            End If

            returnStatus = status

        Catch ex As WifiSyncAbortException
            Throw
        Catch ex As Exception
            returnStatus = "FAIL " & ex.Message
        End Try
        Return returnStatus
    End Function

    ''' <summary>
    ''' Streams each message as a lowercase action label, the display name, the severity as one byte
    ''' and the message text. An empty string ends the list, followed by a flush. Only the five
    ''' action kinds listed get a label.
    ''' </summary>
    Private Sub Send_Results(results As List(Of SyncMessage))
        For Each result As SyncMessage In results
            Select Case result.Kind
                Case ResultAction.CopyPlaylist
                    SendString("copy playlist")
                Case ResultAction.UpdatePlaylist
                    SendString("update playlist")
                Case ResultAction.UpdateRating
                    SendString("update rating")
                Case ResultAction.UpdatePlaycount
                    SendString("update playcount")
                Case ResultAction.UpdateSkipCount
                    SendString("update skipcount")
            End Select
            SendString(result.Name)
            SendByte(CByte(result.Severity))
            SendString(result.Message)
        Next
        SendString("")
        FlushStream()
    End Sub

    ''' <summary>
    ''' The device is never treated as ready in the local sense, because all file access goes
    ''' through the client connection.
    ''' </summary>
    Public Overrides Function IsDeviceReady() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' After a clean sync it tells the client to exit, waits for its reply and shuts the socket
    ''' down both ways. Any error in this hand-off is ignored, because the session is ending anyway.
    ''' </summary>
    Public Overrides Sub OnSyncEnd(aborted As Boolean)
        If Not aborted Then
            Try
                SendString("Exit")
                SendEndAndFlush()
                ReceiveString()
                ClientSocket.Client.Shutdown(SocketShutdown.Both)
            Catch
            End Try
        End If
    End Sub

    Protected Overrides Function GetIcon() As Bitmap
        Return Nothing
    End Function

    Public Overrides Function GetFreeSpace() As ULong
        Return 0
    End Function

    Public Overrides Function IsFolderUsable(folder As FolderPath) As Boolean
        Return False
    End Function

    Public Overrides Function GetSubFolders(folder As FolderPath) As List(Of FolderPath)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the cached library entry for a device file, or a new one pointing at the device
    ''' path, with its modified date set to the device's time. Sync decisions then compare against
    ''' the device copy's date.
    ''' </summary>
    Private Function TrackAddedToDevice(mbTrack As MediaFile, devicePath As FilePath2, lastModified As Date) As MediaFile
        If mbTrack Is Nothing Then
            mbTrack = New MediaFile() With {.Path = devicePath}
        End If
        mbTrack.DateModified = lastModified
        Return mbTrack
    End Function

    ''' <summary>
    ''' Lists device files under a folder with "GetFiles" and a flag byte: 1 when Files or Folders
    ''' is requested, else 0. Replies are (relative path, modified seconds) pairs ending in an empty
    ''' path, followed by a status. Only paths accepted by TagReader.gfa become items. With
    ''' TrackVisited set, every returned path is recorded as visited, including ones not added. A
    ''' non-"OK" status throws an IOException naming the folder.
    ''' </summary>
    Public Overrides Function GetItems(startFolder As FolderPath, kind As MediaKind, options As FileServices.SearchOption) As List(Of MediaFile)
        Dim fileList As New List(Of MediaFile)
        ClientSocket.ReceiveTimeout = 150000
        SendString("GetFiles")
        SendString(GetSerialisedPattern(startFolder))
        SendByte(If((options And (FileServices.SearchOption.Files Or FileServices.SearchOption.Folders)) <> 0, 1, 0))
        SendEndAndFlush()
        While True
            Dim path As String = ReceiveString()
            If path.Length = 0 Then
                Exit While
            End If
            Dim mbEntry As FilePath2 = DeserialiseTrack(path)
            Dim lastModified As Long = ReceiveLong()
            If TagReader.gfa(mbEntry) Then
                Dim mbTrack As MediaFile = Nothing
                GetFolderCache().wam(mbEntry, mbTrack)
                fileList.Add(TrackAddedToDevice(mbTrack, mbEntry, GetSecondsFromEpoch(lastModified)))
            End If
            If (options And FileServices.SearchOption.TrackVisited) = FileServices.SearchOption.TrackVisited Then
                _visitedPaths.Add(mbEntry)
            End If
        End While
        If ReceiveString() <> "OK" Then
            Throw New IOException(CType(startFolder, String))
        End If
        Return fileList
    End Function

    ''' <summary>
    ''' Same exchange as GetItems with the flag byte 0. Every returned path becomes a playlist and
    ''' the modified time is read and discarded. A non-"OK" status empties the list. Other
    ''' exceptions are swallowed, so a partial list can be returned; only abort exceptions
    ''' propagate.
    ''' </summary>
    Public Overrides Function GetPlaylists(startFolder As FolderPath) As List(Of PlaylistFile)
        Dim fileList As New List(Of PlaylistFile)
        Try
            ClientSocket.ReceiveTimeout = 150000
            SendString("GetFiles")
            SendString(GetSerialisedPattern(startFolder))
            SendByte(0)
            SendEndAndFlush()
            While True
                Dim path As String = ReceiveString()
                If path.Length = 0 Then
                    Exit While
                End If
                Dim mbEntry As New PlaylistFile(DeserialiseTrack(path))
                ReceiveLong()
                fileList.Add(mbEntry)
            End While
            If ReceiveString() <> "OK" Then
                fileList.Clear()
            End If
        Catch ex As WifiSyncAbortException
            Throw
        Catch
        End Try
        Return fileList
    End Function

    Public Overrides Function GetChildItems(path As FilePath2) As List(Of MediaFile)
        Return Nothing
    End Function

    Public Overrides Function CanRemoveFile(path As FilePath2) As Boolean
        Return False
    End Function

    Public Overrides Function __n8d7f9feb243f72d1b923dbbe(path As FilePath2) As Boolean
        Return False
    End Function

    Public Overrides Function GetFileStamp(path As FilePath2) As FileStamp
        Return Nothing
    End Function

    Public Overrides Function GetLastModified(path As FilePath2) As Date
        Return Nothing
    End Function

    Public Overrides Function GetExistingItem(path As FilePath2) As MediaFile
        Return Nothing
    End Function

    Public Overrides Function GetArtwork(path As FilePath2) As List(Of PictureInfo)
        Return Nothing
    End Function

    Public Overrides Function ListFiles(path As FilePath2) As List(Of FilePath2)
        Return Nothing
    End Function

    Public Overrides Function GetFileInfo(path As FilePath2) As ByteBuffer
        Return Nothing
    End Function

    ''' <summary>
    ''' Uploads one local file to a device-relative path. It sends a header with the size, modified
    ''' time and progress percentage, waits for "OK", streams the raw file on the socket, then waits
    ''' for a second "OK". The header is flushed before Socket.SendFile writes directly to the
    ''' socket, so the header bytes reach the client ahead of the file data.
    ''' </summary>
    Private Sub SendFileWithDateWifi(sourceDeviceSideFilePath As String, fullSourceFilePath As FilePath2, Optional lastModDateTime As Date = Nothing)
        Dim fileSize As Long
        Dim modifiedTime As Date
        Dim stamp As FileStamp = FileServices.FileServices.FileService.yqb(fullSourceFilePath)
        If Not stamp.amfy Then
            Throw New FileNotFoundException(CType(fullSourceFilePath, String))
        End If
        fileSize = stamp.Length
        ' An omitted date defaults to Date.MinValue, and in that case the file's own modified time
        ' is used. SetPlaylistItems passes an explicit date to keep the playlist's original time.
        modifiedTime = If(Date.Compare(lastModDateTime, Date.MinValue) = 0, stamp.Modified, lastModDateTime)
        SendString("ReceiveFile")
        SendString(sourceDeviceSideFilePath)
        SendLong(fileSize)
        SendLong(GetEpochSeconds(modifiedTime))
        SendUInt16(CurrentlyCopyingPercentageDone())
        SendEndAndFlush()
        If ReceiveString() <> "OK" Then
            Throw New IOException()
        End If
        ' Socket.SendFile writes directly to the socket, so nothing may be sitting unflushed in
        ' the BufferedStream at this point.
        ClientSocket.Client.SendFile(CType(fullSourceFilePath, String), Nothing, Nothing, TransmitFileOptions.WriteBehind)
        ClientSocket.ReceiveTimeout = 150000
        If ReceiveString() <> "OK" Then
            Throw New IOException()
        End If
    End Sub

    ''' <summary>
    ''' Downloads a device file completely into memory and returns it rewound to position 0. The
    ''' flow is: request, one ignored reply string, an 8-byte size, the raw bytes, then a final
    ''' status. A read failure drains whatever is already available on the network, sends "FAIL" and
    ''' rethrows. A final status other than "OK" throws with the first five characters removed; for
    ''' example, "FAIL disk full" becomes "disk full".
    ''' </summary>
    Private Function RawReceive(path As String) As Stream
        SendString("SendFile")
        SendString(path)
        SendEndAndFlush()
        ReceiveString()
        Dim bytesToReceive As Long
        Dim tmpStream As MemoryStream
        Dim tmpAmount As Integer
        Dim fileSize As Long = ReceiveLong()
        Dim rxTxBuffer As Byte() = New Byte(65535) {}
        tmpStream = New MemoryStream(CInt(fileSize))
        Dim result As String
        Try
            Dim lenToRead As Integer = 65536
            bytesToReceive = fileSize
            While bytesToReceive > 0
                If bytesToReceive < 65536 Then
                    lenToRead = CInt(bytesToReceive)
                End If
                ' Reads through the buffered stream rather than the network stream, because
                ' earlier reads may already have pulled part of the file into its buffer.
                tmpAmount = ClientBufferedStream.Read(rxTxBuffer, 0, lenToRead)
                If tmpAmount <= 0 Then
                    Throw New InvalidDataException()
                End If
                bytesToReceive -= tmpAmount
                tmpStream.Write(rxTxBuffer, 0, tmpAmount)
            End While
        Catch ex As Exception
            While ClientNetworkStream.DataAvailable
                ClientNetworkStream.ReadByte()
            End While
            SendString("FAIL")
            FlushStream()
            Throw
        End Try
        result = ReceiveString()
        If result <> "OK" Then
            Throw New IOException(result.Substring(5))
        End If
        tmpStream.Position = 0
        Return tmpStream
    End Function

    ''' <summary>
    ''' Writes the given bytes (an empty file when data is Nothing) to a temporary file, uploads it
    ''' to the device path, and deletes the temporary file in the Finally block even if the upload
    ''' fails.
    ''' </summary>
    Public Overrides Sub WriteSidecarFile(selection As TrackSelection, path As FilePath2, Optional data As Byte() = Nothing)
        If selection IsNot Nothing AndAlso selection.Source = ContextKind.DeviceSync Then
            _visitedPaths.Add(path)
        End If
        If data Is Nothing Then
            data = New Byte(-1) {}
        End If
        Dim tmp As FilePath2 = Nothing
        Try
            Using hh As FileStream = TempFiles.OpenTempFile(path.GetExtension(), FileAccess.Write, tmp)
                hh.Write(data, 0, data.Length)
            End Using
            SendFileWithDateWifi(GetSerialisedTrack(path), tmp, Nothing)
        Finally
            FileServices.FileServices.FileService.yqe(tmp, True)
        End Try
    End Sub

    ''' <summary>
    ''' Uploads the track, then its artwork. A picture flagged LinkToOrganisedCopy is sent as a
    ''' cover JPEG in the track's folder. The name comes from the sync options; it falls back to
    ''' "Cover" when empty and has its extension removed when TagReader.gex accepts it. A picture
    ''' flagged FolderThumb is sent as folder.jpg. The new device entry is a playback clone
    ''' registered in the folder cache, carrying the source track's modified date.
    ''' </summary>
    Public Overrides Function CreateItem(selection As TrackSelection, mbEntry As MediaFile, devicePath As FilePath2, overwrite As Boolean, Optional pictures As List(Of PictureInfo) = Nothing) As MediaFile
        If selection IsNot Nothing AndAlso selection.Source = ContextKind.DeviceSync Then
            _visitedPaths.Add(devicePath)
        End If
        SendFileWithDateWifi(GetSerialisedTrack(devicePath), mbEntry.Path, Nothing)
        If pictures Is Nothing Then
            pictures = mbEntry.GetArtworkList()
        End If
        Dim coverName As String
        Dim i As Integer
        Dim picture As PictureInfo
        Dim coverPath As FilePath2
        Dim entryCacheDir As FolderPath = devicePath.GetDirectory()
        Dim deviceFile As MediaFile
        Dim folderThumbPath As FilePath2
        For i = 0 To pictures.Count - 1
            picture = pictures(i)
            If (picture.Descriptor.vbe And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then
                coverName = _syncOptions.ablh.sqf(mbEntry)
                If coverName.Length = 0 Then
                    coverName = "Cover"
                ElseIf TagReader.gex(CType(coverName, FilePath2)) Then
                    coverName = coverName.Substring(0, coverName.LastIndexOf("."c))
                End If
                Dim safeName As String = TempFiles.SanitizeFileName(coverName & ".jpg")
                coverPath = TempFiles.ResolveFile(entryCacheDir, safeName)
                ' The upload depends on the result of TryAddUnique. With no selection, the picture
                ' is always sent.
                If selection Is Nothing OrElse Not selection.TryAddUnique(coverPath) Then
                    SendPicture(selection, picture, coverPath)
                    picture.Descriptor.vbm(coverPath)
                End If
            End If
            If (picture.Descriptor.vbe And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
                folderThumbPath = TempFiles.ResolveFile(entryCacheDir, "folder.jpg")
                If selection Is Nothing OrElse Not selection.TryAddUnique(folderThumbPath) Then
                    SendPicture(selection, picture, folderThumbPath)
                End If
            End If
            ' Only picture indices that the track's artwork collection already holds get their
            ' descriptor written back.
            If i < mbEntry.Artwork.alxw() Then
                mbEntry.Artwork.alyc(i, picture.Descriptor)
            End If
        Next
        deviceFile = mbEntry.CloneForPlayback(devicePath, False)
        GetFolderCache().wai(deviceFile)
        Return TrackAddedToDevice(deviceFile, devicePath, mbEntry.DateModified)
    End Function

    ''' <summary>
    ''' Converts the picture to JPEG using the size setting from the sync options. It writes the
    ''' result to a temporary ".dat" file, uploads it and deletes the temporary file. When the
    ''' conversion yields no data, nothing is sent.
    ''' </summary>
    Private Sub SendPicture(selection As TrackSelection, picture As PictureInfo, devicePath As FilePath2)
        If selection IsNot Nothing AndAlso selection.Source = ContextKind.DeviceSync Then
            _visitedPaths.Add(devicePath)
        End If
        Dim thumb As ByteBuffer = ImageLoader.ezu(picture.Data, ImageFormat.Jpeg, _syncOptions.abli)
        Dim tmp As FilePath2 = Nothing
        If thumb.Data IsNot Nothing Then
            Try
                Using hh As FileStream = TempFiles.OpenTempFile(".dat", FileAccess.Write, tmp)
                    hh.Write(thumb.Data, 0, thumb.Length)
                End Using
                SendFileWithDateWifi(GetSerialisedTrack(devicePath), tmp, Nothing)
            Finally
                FileServices.FileServices.FileService.yqe(tmp, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writing is allowed only during device sync, and only when no visited path under the folder
    ''' is accepted by TagReader.gfa. Outside device sync it always returns False.
    ''' </summary>
    Public Overrides Function CanWriteTo(selection As TrackSelection, folder As FolderPath) As Boolean
        If selection IsNot Nothing AndAlso selection.Source = ContextKind.DeviceSync Then
            For Each path As FilePath2 In _visitedPaths
                If folder.IsUnderPathString(path) AndAlso TagReader.gfa(path) Then
                    Return False
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends the folders to delete as a list ending in an empty string, after the progress header.
    ''' Any reply other than "OK" throws.
    ''' </summary>
    Public Overrides Sub RemoveFolders(deviceDirs As IEnumerable(Of FolderPath))
        ClientSocket.ReceiveTimeout = 150000
        SendString("DeleteFolders")
        SendUInt16(CurrentlyCopyingPercentageDone())
        SendEnd()
        For Each deviceDir As FolderPath In deviceDirs
            SendString(GetSerialisedPattern(deviceDir))
        Next
        SendString("")
        FlushStream()
        If ReceiveString() <> "OK" Then
            Throw New IOException()
        End If
    End Sub

    ''' <summary>
    ''' Asks the client to confirm deleting this many files, with the progress percentage. A
    ''' ReceiveTimeout of 0 waits indefinitely while the user decides. The Finally block restores
    ''' the 150-second timeout on both success and failure.
    ''' </summary>
    Protected Overrides Function __nc6d53ee6fbefa2f32926511e(state As Object, paths As List(Of MediaFile)) As Boolean
        ClientSocket.ReceiveTimeout = 0
        Try
            SendString("ShowDeleteConfirmation")
            SendUInt32(paths.Count)
            SendUInt16(CurrentlyCopyingPercentageDone())
            SendEndAndFlush()
            Return ReceiveString() = "OK"
        Finally
            ClientSocket.ReceiveTimeout = 150000
        End Try
    End Function

    ''' <summary>
    ''' Deletes a single device file using the same list format as RemoveFolders, then removes the
    ''' path from the folder cache and from the visited set. Later CanWriteTo checks then no longer
    ''' count it.
    ''' </summary>
    Public Overrides Sub MarkItemRemoved(path As FilePath2, organisedCopyOnly As Boolean)
        ClientSocket.ReceiveTimeout = 150000
        SendString("DeleteFiles")
        SendUInt16(CurrentlyCopyingPercentageDone())
        SendEnd()
        SendString(GetSerialisedTrack(path))
        SendString("")
        FlushStream()
        If ReceiveString() <> "OK" Then
            Throw New IOException()
        End If
        GetFolderCache().waj(path)
        _visitedPaths.Remove(path)
    End Sub

    Public Overrides Sub MarkItemRemoved(track As MediaFile, organisedCopyOnly As Boolean)
        MarkItemRemoved(track.Path, organisedCopyOnly)
    End Sub

    ''' <summary>
    ''' The playlist file is named after the playlist plus the device playlist extension, in the
    ''' playlist format configured in the sync options.
    ''' </summary>
    Public Overrides Function CreatePlaylist(folder As FolderPath, playlistName As String) As PlaylistFile
        Return New PlaylistFile(TempFiles.ResolveFile(folder, playlistName & GetPlaylistExtension()), _syncOptions.abmg, False)
    End Function

    ''' <summary>
    ''' Renders the playlist locally as M3U (any M3U variant) or WPL, following the configured
    ''' format, and uploads it. The original modified date is read before writing and passed on, so
    ''' the device copy keeps that time. Any other format uploads nothing.
    ''' </summary>
    Public Overrides Sub SetPlaylistItems(playlist As PlaylistFile, tracks As List(Of MediaFile))
        Dim m3uTmp As FilePath2 = Nothing, wplTmp As FilePath2 = Nothing
        Dim format As PlaylistFormat
        Dim modDate As Date = FileServices.FileServices.FileService.ypz(playlist.BasePath)
        format = _syncOptions.abmg
        Select Case format
            Case PlaylistFormat.M3u, PlaylistFormat.M3u8, PlaylistFormat.M3uRelative
                Try
                    Using mbFilePointer As FileStream = TempFiles.OpenTempFile(".m3u", FileAccess.Write, m3uTmp)
                        WriteM3u(mbFilePointer, playlist.GetPath(), tracks)
                    End Using
                    SendFileWithDateWifi(GetSerialisedTrack(playlist.GetPath()), m3uTmp, modDate)
                Finally
                    FileServices.FileServices.FileService.yqe(m3uTmp, True)
                End Try
            Case PlaylistFormat.Wpl
                Try
                    Using mbFilePointer As FileStream = TempFiles.OpenTempFile(".wpl", FileAccess.Write, wplTmp)
                        Using writer As New XmlTextWriter(mbFilePointer, Encoding.UTF8)
                            playlist.WriteWpl(writer, tracks)
                            writer.Flush()
                        End Using
                    End Using
                    SendFileWithDateWifi(GetSerialisedTrack(playlist.GetPath()), wplTmp, modDate)
                Finally
                    FileServices.FileServices.FileService.yqe(wplTmp, True)
                End Try
        End Select
    End Sub

    Public Overrides Sub DeletePlaylist(playlist As PlaylistFile)
        MarkItemRemoved(playlist.GetPath(), True)
    End Sub

    Public Overrides Function __n1b1cbfe0d0b49dbdcc203e36(path As FilePath2, options As FileOptions) As Stream
        Return Nothing
    End Function

    Public Overrides Function DirectoryExists(path As FilePath2) As Boolean
        Return GetFolderCache().wal(path)
    End Function

    Public Overrides Sub BeginItem(item As MediaFile)
        GetFolderCache().wai(item)
    End Sub

    Public Overrides Sub EndItem(item As MediaFile)
        GetFolderCache().waj(item.Path)
    End Sub

#Region "DeviceProgressXxx Event Handlers"

    ''' <summary>
    ''' Status and taskbar reporting. Completion or cancellation is signalled by completed weight
    ''' exceeding total weight, or by a cancel request. It reports success only with no errors and
    ''' no cancel; a cancelled run omits the error count. Zero completed weight reports device
    ''' scanning. Otherwise it shows the current percentage.
    ''' </summary>
    Protected Overrides Sub RaiseProgress(Optional sender As Object = Nothing)
        If _completedWeight > _totalWeight OrElse _cancelRequested Then
            If _errorCount = 0 AndAlso Not _cancelRequested Then
                StatusReporter.ikk(Localiser.GetText("Tfr.msg.Sysuco", "Synchronisation successfully completed"))
                TaskbarIntegration.ScheduleProgressReset(True, False)
                Return
            End If
            StatusReporter.ikk(Localiser.GetText("Tfr.msg.Syfa", "Synchronisation failed") & If(_cancelRequested, "", " (" & TextUtilities.FormatCount(CountKind.Files, _errorCount) & ")"))
            TaskbarIntegration.ScheduleProgressReset(False, False)
            Return
        End If
        If _completedWeight = 0 Then
            StatusReporter.ikk(String.Format(Localiser.GetText("Tfr.msg.ScanDevN", "Scanning device {0}"), _rootPath))
            TaskbarIntegration.SetProgressValue(0)
            Return
        End If
        Dim progr As Integer = CurrentlyCopyingPercentageDone()
        StatusReporter.ikk(String.Format(Localiser.GetText("#Tfr.msg.SyncProgr", "Synchronising files...   {0}% complete"), progr))
        TaskbarIntegration.SetProgressValue(progr)
    End Sub

    ''' <summary>
    ''' The +1 in the divisor avoids dividing by zero when the total weight is 0. For example,
    ''' completed 50 with total 99 gives 5000 \ 100 = 50.
    ''' </summary>
    Private Function CurrentlyCopyingPercentageDone() As Short
        Return CShort(_completedWeight * 100 \ (_totalWeight + 1))
    End Function
#End Region

#Region "IPC Utility Functions"

    ''' <summary>
    ''' Paths go on the wire relative to the target folder with forward slashes. DeserialiseTrack
    ''' reverses this.
    ''' </summary>
    Private Function GetSerialisedPattern(folder As FolderPath) As String
        Return folder.GetRelativeTo(_targetFolder).ToString().Replace("\"c, "/"c)
    End Function

    Private Function GetSerialisedTrack(path As FilePath2) As String
        Return path.GetRelativeTo(_targetFolder).ToString().Replace("\"c, "/"c)
    End Function

    Private Function DeserialiseTrack(path As String) As FilePath2
        Return TempFiles.ResolveFile(_targetFolder, path.Replace("/"c, "\"c))
    End Function

    ''' <summary>
    ''' There are 10,000,000 ticks per second. For example, 1970-01-01 00:01:40 UTC gives
    ''' 1,000,000,000 ticks after the epoch, which is 100 seconds.
    ''' </summary>
    Private Function GetEpochSeconds(value As Date) As Long
        Return (value.ToUniversalTime().Ticks - ApiUnixEpoch.Ticks) \ 10000000L
    End Function

    Private Function GetMillisecondsFromApiUnixEpoch(milliSecondsFromUnixEpoch As Long) As Date
        Return ApiUnixEpoch.AddMilliseconds(milliSecondsFromUnixEpoch)
    End Function

    Private Function GetSecondsFromEpoch(secondsFromApiUnixEpoch As Long) As Date
        Return ApiUnixEpoch.AddSeconds(secondsFromApiUnixEpoch)
    End Function

#End Region

#Region "Network Stream Functions"

    ''' <summary>
    ''' Reads a string as a two-byte big-endian length followed by that many UTF-8 bytes. For
    ''' example, bytes 00 03 then "abc" yields "abc". A length of 0 is the empty string that the
    ''' protocol uses as a list terminator. Lengths of 4096 or more are rejected as invalid data.
    ''' </summary>
    Private Function ReceiveString() As String
        Dim length, lengthReceived, readLength As Integer
        Dim result As String = Nothing
        Try
            ReadFully(2)
        Catch e As Exception
            AbortWithError(e)
        End Try
        length = (CInt(ClientRxTxBuffer(0)) << 8) + ClientRxTxBuffer(1)
        If length = 0 Then
            result = ""
        ElseIf length >= 4096 Then
            AbortWithError(New InvalidDataException())
        Else
            lengthReceived = 0
            ' Loops because a single Read can return fewer bytes than asked. Each pass appends at
            ' lengthReceived and asks only for the bytes still missing.
            Do
                Try
                    readLength = ClientBufferedStream.Read(ClientRxTxBuffer, lengthReceived, length)
                Catch ex As Exception
                    AbortWithError(ex)
                End Try
                If readLength <= 0 Then
                    AbortWithError(New InvalidDataException())
                End If
                lengthReceived += readLength
                length -= readLength
            Loop While length <> 0
            result = Encoding.UTF8.GetString(ClientRxTxBuffer, 0, lengthReceived)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads a single byte as 0–255, so these "ints" are one-byte flags. At end of stream ReadByte
    ''' gives -1, which fails every "= 1" test.
    ''' </summary>
    Private Function ReceiveInt() As Integer
        Dim result As Integer
        Try
            result = ClientBufferedStream.ReadByte()
        Catch e As Exception
            AbortWithError(e)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Four bytes, big-endian: for example, 00 00 01 2C gives 300.
    ''' </summary>
    Private Function ReceiveUInt32() As Integer
        Try
            ReadFully(4)
        Catch e As Exception
            AbortWithError(e)
        End Try
        Return (CInt(ClientRxTxBuffer(0)) << 24) + (CInt(ClientRxTxBuffer(1)) << 16) + (CInt(ClientRxTxBuffer(2)) << 8) + ClientRxTxBuffer(3)
    End Function

    ''' <summary>
    ''' Eight bytes, most significant first: for example, bytes ending in 01 00 give 256.
    ''' </summary>
    Private Function ReceiveLong() As Long
        Try
            ReadFully(8)
        Catch e As Exception
            AbortWithError(e)
        End Try
        Return (CLng(ClientRxTxBuffer(0)) << 56) + (CLng(ClientRxTxBuffer(1)) << 48) + (CLng(ClientRxTxBuffer(2)) << 40) + (CLng(ClientRxTxBuffer(3)) << 32) + (CLng(ClientRxTxBuffer(4)) << 24) + (CLng(ClientRxTxBuffer(5)) << 16) +
               (CLng(ClientRxTxBuffer(6)) << 8) + CLng(ClientRxTxBuffer(7))
    End Function

    ''' <summary>
    ''' Fills the front of the shared buffer with exactly count bytes. A read of zero means the
    ''' client closed the connection, and that is raised as EndOfStreamException.
    ''' </summary>
    Private Sub ReadFully(count As Integer)
        Dim received As Integer = 0
        While received < count
            Dim n As Integer = ClientBufferedStream.Read(ClientRxTxBuffer, received, count - received)
            If n <= 0 Then
                Throw New EndOfStreamException()
            End If
            received += n
        End While
    End Sub

    Private Sub FlushStream()
        Try
            ClientBufferedStream.Flush()
        Catch e As Exception
            AbortWithError(e)
        End Try
    End Sub

    ''' <summary>
    ''' A single byte 27 ends a command block. The flush pushes the whole buffered command to the
    ''' client at once.
    ''' </summary>
    Private Sub SendEndAndFlush()
        Try
            ClientBufferedStream.WriteByte(CByte(27))
            ClientBufferedStream.Flush()
        Catch e As Exception
            AbortWithError(e)
        End Try
    End Sub

    ''' <summary>
    ''' The same end marker without flushing, for blocks that keep writing further fields after it.
    ''' </summary>
    Private Sub SendEnd()
        Try
            ClientBufferedStream.WriteByte(CByte(27))
        Catch e As Exception
            AbortWithError(e)
        End Try
    End Sub

    Private Sub SendByte(value As Integer)
        Try
            ClientBufferedStream.WriteByte(CByte(value))
        Catch e As Exception
            AbortWithError(e)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the low 16 bits high byte first, matching the two-byte length prefix format of
    ''' strings.
    ''' </summary>
    Private Sub SendUInt16(value As Integer)
        Try
            ClientBufferedStream.WriteByte(CByte((value And &HFF00) >> 8))
            ClientBufferedStream.WriteByte(CByte(value))
        Catch e As Exception
            AbortWithError(e)
        End Try
    End Sub

    Private Sub SendUInt32(value As Integer)
        Try
            ClientBufferedStream.WriteByte(CByte(value >> 24))
            ClientBufferedStream.WriteByte(CByte((value And &HFF0000) >> 16))
            ClientBufferedStream.WriteByte(CByte((value And &HFF00) >> 8))
            ClientBufferedStream.WriteByte(CByte(value))
        Catch e As Exception
            AbortWithError(e)
        End Try
    End Sub

    ''' <summary>
    ''' Each step masks one byte position and shifts it down, giving the same high-to-low order that
    ''' ReceiveLong reassembles.
    ''' </summary>
    Private Sub SendLong(value As Long)
        Try
            ClientBufferedStream.WriteByte(CByte(value >> 56))
            ClientBufferedStream.WriteByte(CByte((value And &HFF000000000000L) >> 48))
            ClientBufferedStream.WriteByte(CByte((value And &HFF0000000000L) >> 40))
            ClientBufferedStream.WriteByte(CByte((value And &HFF00000000L) >> 32))
            ClientBufferedStream.WriteByte(CByte((value And &HFF000000L) >> 24))
            ClientBufferedStream.WriteByte(CByte((value And &HFF0000L) >> 16))
            ClientBufferedStream.WriteByte(CByte((value And &HFF00L) >> 8))
            ClientBufferedStream.WriteByte(CByte(value))
        Catch e As Exception
            AbortWithError(e)
        End Try
    End Sub

    ''' <summary>
    ''' Encodes into the shared buffer, then writes a two-byte big-endian byte length and the bytes.
    ''' The length counts UTF-8 bytes, not characters; for example, "é" is sent as 00 02 followed by
    ''' two bytes.
    ''' </summary>
    Private Sub SendString(s As String)
        Dim length As Integer = Encoding.UTF8.GetBytes(s, 0, s.Length, ClientRxTxBuffer, 0)
        Try
            ClientBufferedStream.WriteByte(CByte((length And &HFF00) >> 8))
            ClientBufferedStream.WriteByte(CByte(length))
            ClientBufferedStream.Write(ClientRxTxBuffer, 0, length)
        Catch e As Exception
            AbortWithError(e)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' One line of the results report sent to the client. It is sorted by SyncMessageComparer and
    ''' serialised by Send_Results.
    ''' </summary>
    Private NotInheritable Class SyncMessage
        Public FilePath As FilePath2
        Public Name As String
        Public Kind As ResultAction
        Public Severity As ResultType
        Public Message As String

        Public Sub New(sourcePath As FilePath2, action As ResultAction, displayName As String, resultType As ResultType, text As String)
            FilePath = sourcePath
            Kind = action
            Name = displayName
            Severity = resultType
            Message = text
        End Sub
    End Class

    ''' <summary>
    ''' A playlist path on the device and its modified time, as listed by the client before any
    ''' downloads.
    ''' </summary>
    Private NotInheritable Class PlaylistEntry
        Public ReadOnly Path As String
        Public ReadOnly Modified As Date

        Public Sub New(playlistPath As String, modifiedTime As Date)
            Path = playlistPath
            Modified = modifiedTime
        End Sub
    End Class

    ''' <summary>
    ''' One client statistics record. An unrated track (rating 0) is stored as -1, so the
    ''' positive-rating test in SendStats ignores it.
    ''' </summary>
    Private NotInheritable Class TrackStat
        Public ReadOnly Path As String
        Public ReadOnly Rating As SByte
        Public ReadOnly LastPlayed As Date
        Public ReadOnly PlayCount As UShort
        Public ReadOnly SkipCount As UShort

        Public Sub New(trackPath As String, trackRating As SByte, lastPlayedTime As Date, plays As UShort, skips As UShort)
            Path = trackPath
            Dim value As Integer
            If trackRating <> 0 Then
                value = trackRating
            Else
                value = -1
            End If
            Rating = CSByte(value)
            LastPlayed = lastPlayedTime
            PlayCount = plays
            SkipCount = skips
        End Sub
    End Class

    ''' <summary>
    ''' Orders results by descending severity value, then playlist messages (kinds up to
    ''' UpdatePlaylist) before track messages, then by name ignoring case. For example, two
    ''' equal-severity rows "b" (a playlist) and "a" (a rating) sort with "b" first.
    ''' </summary>
    Private NotInheritable Class SyncMessageComparer
        Inherits Comparer(Of SyncMessage)

        Public Overrides Function Compare(x As SyncMessage, y As SyncMessage) As Integer
            Dim result As Integer
            Dim diff As Integer = CInt(y.Severity) - CInt(x.Severity)
            If diff <> 0 Then
                result = diff
            Else
                Dim xIsPlaylist As Integer = If(x.Kind <= ResultAction.UpdatePlaylist, 1, 0)
                diff = If(y.Kind <= ResultAction.UpdatePlaylist, 1, 0) - xIsPlaylist
                If diff <> 0 Then
                    result = diff
                Else
                    result = String.Compare(x.Name, y.Name, StringComparison.OrdinalIgnoreCase)
                End If
            End If
            Return result
        End Function
    End Class

End Class
