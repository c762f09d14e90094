''' <summary>
''' Links the player to an external display program through Windows messages, and watches for lyrics
''' that a helper plugin saves. CdArtDisplay finds the program's window, and can first start the
''' program from the path stored in the registry. It then sends a connection request and answers the
''' numbered commands that arrive through ProcessMessage. It pushes track, artwork, lyric, rating
''' and play-state changes back with copy-data or WM_USER messages. Shared fields cache the lyrics
''' and artwork link for the current track. The track-changed handler clears them, and the
''' "received" flags hold pushes back until the peer has asked. MiniLyricsHelperPlugin starts a
''' low-priority thread when a qualifying track starts; the thread polls for downloaded or embedded
''' lyrics and raises LyricsDownloaded through MusicBeeApplication.Invoke.
''' </summary>
Friend Class CdArtDisplay
    ' The class name goes as a plain wide string: Mono can't pass Nothing as the by-reference
    ' string that a Declare makes of it.
    Private Declare Unicode Function FindWindowEx Lib "user32.dll" (
     ByVal parentHandle As IntPtr,
     ByVal childAfter As IntPtr,
     <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal lclassName As String,
     ByVal windowTitle As String) As IntPtr

#Region "Delegates"
    ''' <summary>
    ''' Signature of RatingChanged: the file and the rating on the 0–100 scale that ProcessMessage
    ''' saves.
    ''' </summary>
    Delegate Sub RatingChangedEventHandler(ByVal file As Media.MediaFile, ByVal rating As Integer)
#End Region

#Region "Constants"
    ''' <summary>
    ''' Command codes that the peer sends in the LParam of its messages, read by ProcessMessage; the
    ''' same codes go out as the last SendMessage argument for play-state, track and disconnect
    ''' notices.
    ''' </summary>
    Private Const MB_PLAYPAUSE As Integer = 101
    Private Const MB_STOP As Integer = 103
    Private Const MB_NEXTTRACK As Integer = 104
    Private Const MB_PREVIOUSTRACK As Integer = 105
    Private Const MB_SETVOLUME As Integer = 108
    Private Const MB_GETVOLUME As Integer = 109
    Private Const MB_GETCURRENTTRACK As Integer = 110
    Private Const MB_GETTRACKLENGTH As Integer = 113
    Private Const MB_SEEKTO As Integer = 114
    Private Const MB_GETTRACKCURRENT As Integer = 122
    Private Const MB_TRACKCHANGED As Integer = 123
    Private Const MB_BRINGTOFRONT As Integer = 124
    Private Const MB_GETPLAYSTATUS As Integer = 125
    Private Const MB_PLAYSTATECHANGED As Integer = 126
    Private Const MB_SETREPEAT As Integer = 128
    Private Const MB_DISCONNECT As Integer = 129
    Private Const MB_GETREPEAT As Integer = 130
    Private Const MB_EXITCMD As Integer = 131
    Private Const MB_GETSHUFFLE As Integer = 140
    Private Const MB_SETSHUFFLE As Integer = 141
    Private Const MB_SETRATING As Integer = 639

    ''' <summary>
    ''' These codes serve as copy-data identifiers for outgoing text, except MB_REQUESTLYRICS, which
    ''' arrives through ProcessMessage like the commands above.
    ''' </summary>
    Private Const MB_REQUESTCONNECTION As Integer = 700
    Private Const MB_REQUESTCURRENTTRACK As Integer = 701
    Private Const MB_SENDLYRICS As Integer = 702
    Private Const MB_LYRICSCHANGED As Integer = 703
    Private Const MB_REQUESTCURRENTARTWORK As Integer = 800
    Private Const MB_REQUESTLYRICS As Integer = 801
#End Region

#Region "Fields"
    ''' <summary>
    ''' Set to True when the peer first asks for the current track, and set to False on disconnect
    ''' or exit; IsActive needs both this flag and a window handle.
    ''' </summary>
    Public Shared Enabled As Boolean = False
    ''' <summary>
    ''' Zero means not connected. The public entry points check it first; the event handlers are
    ''' subscribed only after a handle has been found.
    ''' </summary>
    Private Shared cdArtDisplayHandle As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Set to True once the peer sends MB_REQUESTLYRICS for the current track; until then
    ''' NotifyNewLyrics only caches the text and sends nothing.
    ''' </summary>
    Private Shared lyricsMessageReceived As Boolean = False
    Private Shared ReadOnly lyricsLock As New Object
    ''' <summary>
    ''' Lyrics cached for the current track; Nothing means they have not been looked up yet.
    ''' </summary>
    Private Shared currentLyrics As String = Nothing

    ''' <summary>
    ''' Set to True once the peer has asked for the current track; NotifyNewArtwork pushes artwork
    ''' only after that.
    ''' </summary>
    Private Shared currentTrackMessageReceived As Boolean = False
    Private Shared ReadOnly artworkLock As New Object
    ''' <summary>
    ''' Artwork link cached for the current track; NotifyFileInformation or NotifyNewArtwork fill it
    ''' when first needed, and a track change clears it to Url.Empty.
    ''' </summary>
    Private Shared currentArtworkUrl As Url = Url.Empty
#End Region

#Region "Properties"
    Public Shared ReadOnly Property IsActive() As Boolean
        Get
            Return Enabled AndAlso (cdArtDisplayHandle <> IntPtr.Zero)
        End Get
    End Property

    Public Shared Event RatingChanged As RatingChangedEventHandler
#End Region

#Region "Initialisation/Disposal"
    ''' <summary>
    ''' Returns True when there is nothing to do (the feature is off, or the call is not a register
    ''' call and a handle already exists) or when a connection request was sent. Returns False when
    ''' no window is found, even after the optional launch.
    ''' </summary>
    Public Shared Function Initialise(ByVal register As Boolean) As Boolean
        If Not(Settings.ServicesConfiguration.CdArtDisplay.Enabled) OrElse (Not(register) AndAlso (cdArtDisplayHandle <> IntPtr.Zero)) Then Return True

        ' The window is looked up by its title alone; the class-name argument is Nothing.
        cdArtDisplayHandle = FindWindowEx(IntPtr.Zero, IntPtr.Zero, Nothing, "CD Art Display 1.x Class")

        If cdArtDisplayHandle = IntPtr.Zero AndAlso Settings.ServicesConfiguration.CdArtDisplay.LaunchOnStartup Then
            Try
                ' The key's default value holds the program path. A missing key skips the launch,
                ' and any failure while reading or starting is swallowed, so the method returns
                ' False below.
                Using cdArtDisplayRegistry As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CD Art Display", False)
                If cdArtDisplayRegistry IsNot Nothing Then
                    Dim cdArtDisplayPath As New Url(DirectCast(cdArtDisplayRegistry.GetValue(Nothing), String))

                    Using cdArtProcess As New Process
                        cdArtProcess.StartInfo.WorkingDirectory = cdArtDisplayPath.FolderPath
                        cdArtProcess.StartInfo.FileName = cdArtDisplayPath
                        cdArtProcess.StartInfo.CreateNoWindow = True
                        cdArtProcess.StartInfo.UseShellExecute = True
                        cdArtProcess.Start()
                        ' Waits until the started program accepts input, so the second window
                        ' lookup has a chance to find its window.
                        cdArtProcess.WaitForInputIdle()
                    End Using

                    cdArtDisplayHandle = FindWindowEx(IntPtr.Zero, IntPtr.Zero, Nothing, "CD Art Display 1.x Class")
                End If
                End Using
            Catch
            End Try
        End If

        If cdArtDisplayHandle = IntPtr.Zero Then Return False

        Dim mbMessage As String = "MusicBee Class"
        ' The connection request is a tab-separated record: a leading "1", the window title that
        ' replies should go to, an empty field, and this executable's path, ending with a tab.
        Dim connectionDetails As String = "1" & ChrW(&H9) & mbMessage &
         ChrW(&H9) & ChrW(&H9) & Application.ExecutablePath & ChrW(&H9)

        Win32.SendCopyDataMessage(cdArtDisplayHandle, MB_REQUESTCONNECTION, connectionDetails)

        ' Track starts and stream metadata changes share one handler, so both reset the per-track
        ' caches and notify the peer.
        AddHandler Media.PlayManager.PlayStateChanged, AddressOf MediaPlayManager_PlayStateChanged
        AddHandler Media.PlayManager.PlayStarted, AddressOf MediaPlayManager_TrackChanged
        AddHandler Media.PlayManager.StreamMetadataChanged, AddressOf MediaPlayManager_TrackChanged
        AddHandler Application.ApplicationExit, AddressOf Application_ApplicationExit

        Return True
    End Function

    ''' <summary>
    ''' Unsubscribes only while a handle is still set, so the disconnect case in ProcessMessage
    ''' calls this before it clears the handle.
    ''' </summary>
    Private Shared Sub Dispose()
        If cdArtDisplayHandle <> IntPtr.Zero Then
            RemoveHandler Media.PlayManager.PlayStateChanged, AddressOf MediaPlayManager_PlayStateChanged
            RemoveHandler Media.PlayManager.PlayStarted, AddressOf MediaPlayManager_TrackChanged
            RemoveHandler Media.PlayManager.StreamMetadataChanged, AddressOf MediaPlayManager_TrackChanged
            RemoveHandler Application.ApplicationExit, AddressOf Application_ApplicationExit
        End If
    End Sub
#End Region

#Region "Methods: public"
    ''' <summary>
    ''' Handles one command from the peer: the code is in LParam, any argument is in WParam, and
    ''' replies go into m.Result, which is why m is passed ByRef. Exceptions from any command are
    ''' logged and not passed back to the window procedure.
    ''' </summary>
    Public Shared Sub ProcessMessage(ByRef m As Message)
        If cdArtDisplayHandle = IntPtr.Zero Then Exit Sub

        Try
            Dim selectedTrack As Media.MediaFile = Media.Player.CurrentMedia
            Select Case m.LParam.ToInt32
                Case MB_PLAYPAUSE
                    Media.PlayManager.PlayPause(False)
                Case MB_STOP
                    Media.Player.Stop()
                Case MB_NEXTTRACK
                    Media.PlayManager.PlayNextTrack()
                Case MB_PREVIOUSTRACK
                    Media.PlayManager.PlayPreviousTrack()
                Case MB_SETVOLUME
                    ' The peer uses a 0–100 integer and Player.Volume a fraction, so WParam 75
                    ' sets 0.75; MB_GETVOLUME converts back by multiplying by 100 and applying
                    ' CInt.
                    Media.Player.Volume = m.WParam.ToInt32 / 100
                Case MB_GETVOLUME
                    m.Result = New IntPtr(CInt(Media.Player.Volume * 100))
                Case MB_GETCURRENTTRACK
                    ' A request for the current track marks the peer as ready: it sets Enabled and
                    ' allows later artwork pushes. The reply is 1, with the details sent
                    ' separately by copy-data, or 0 when no track is loaded.
                    currentTrackMessageReceived = True
                    Enabled = True
                    If selectedTrack Is Nothing Then
                        m.Result = IntPtr.Zero
                    Else
                        NotifyFileInformation(selectedTrack)
                        m.Result = New IntPtr(1)
                    End If
                Case MB_GETTRACKLENGTH
                    If selectedTrack Is Nothing Then
                        m.Result = New IntPtr(0)
                    Else
                        ' Times are exchanged in whole seconds and integer division drops the
                        ' rest, so 215999 ms is reported as 215.
                        m.Result = New IntPtr(selectedTrack.DurationAdjusted.MilliSeconds \ 1000)
                    End If
                Case MB_SEEKTO
                    If selectedTrack IsNot Nothing Then
                        ' Turns the requested second back into milliseconds for SetPosition.
                        Media.Player.SetPosition(m.WParam.ToInt32 * 1000, False, False)
                    End If
                Case MB_GETTRACKCURRENT
                    If selectedTrack Is Nothing Then
                        m.Result = New IntPtr(0)
                    Else
                        m.Result = New IntPtr(Media.Player.Position.MilliSeconds \ 1000)
                    End If
                Case MB_BRINGTOFRONT
                    MusicBeeApplication.MainWindow.Activate()
                Case MB_GETPLAYSTATUS
                    Select Case Media.Player.PlayState
                        ' Play status codes: 1 for playing, 2 for paused and 0 for every other
                        ' state; MediaPlayManager_PlayStateChanged uses the same mapping.
                        Case Media.PlayState.Playing : m.Result = New IntPtr(1)
                        Case Media.PlayState.Paused : m.Result = New IntPtr(2)
                        Case Else : m.Result = New IntPtr(0)
                    End Select

                Case MB_SETREPEAT
                    ' Only 0 and 1 are acted on; other values leave the repeat mode unchanged.
                    ' MB_GETREPEAT reports any mode other than None as 1.
                    If m.WParam.ToInt32 = 0 Then
                        Media.PlayManager.RepeatMode = RepeatMode.None
                    ElseIf m.WParam.ToInt32 = 1 Then
                        Media.PlayManager.RepeatMode = RepeatMode.All
                    End If
                Case MB_DISCONNECT
                    Dispose()
                    cdArtDisplayHandle = IntPtr.Zero
                    Enabled = False
                Case MB_GETREPEAT
                    If Media.PlayManager.RepeatMode = RepeatMode.None Then
                        m.Result = New IntPtr(0)
                    Else
                        m.Result = New IntPtr(1)
                    End If
                Case MB_EXITCMD
                    ' The handle is cleared before the exit command runs, so the zero-handle
                    ' checks in the notify methods and in ProcessMessage treat the link as closed
                    ' during shutdown.
                    cdArtDisplayHandle = IntPtr.Zero
                    Enabled = False
                    MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralExitApplication, Nothing, Nothing)

                Case MB_GETSHUFFLE
                    If Not(Media.PlayManager.ShuffleEnabled) Then
                        m.Result = New IntPtr(0)
                    Else
                        m.Result = New IntPtr(1)
                    End If
                Case MB_SETSHUFFLE
                    If m.WParam.ToInt32 = 0 Then
                        Media.PlayManager.ShuffleEnabled = False
                    ElseIf m.WParam.ToInt32 = 1 Then
                        Media.PlayManager.ShuffleEnabled = True
                    End If

                Case MB_SETRATING
                    ' The peer rates from 0 to 10 and ratings are stored times ten, so 7 becomes
                    ' 70. Values outside 0–10 are ignored, and nothing happens without a current
                    ' track.
                    Dim rating As Integer = m.WParam.ToInt32 * 10
                    If rating >= 0 AndAlso rating <= 100 Then
                        If selectedTrack IsNot Nothing Then
                            Media.FileManager.SaveRating(selectedTrack, rating)
                            RaiseEvent RatingChanged(selectedTrack, rating)
                        End If
                    End If

                Case MB_REQUESTLYRICS                                                           '801
                    lyricsMessageReceived = True
                    SyncLock lyricsLock
                        ' Lyrics are looked up only if none are cached for this track yet, whether
                        ' from an earlier request or from NotifyNewLyrics. An empty string is sent
                        ' when none are found.
                        If currentLyrics Is Nothing Then
                            Dim lyricsInfo As Media.LyricsInformation = Media.LyricsManager.FindLyrics(selectedTrack)
                            If lyricsInfo IsNot Nothing Then currentLyrics = lyricsInfo.Text
                        End If
                    End SyncLock
                    Win32.SendCopyDataMessage(cdArtDisplayHandle, MB_SENDLYRICS, If(currentLyrics Is Nothing, "", currentLyrics))
            End Select
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the track as one tab-separated record whose fields the peer reads by position. The
    ''' order is: title (or the file name when untitled), artist, album, genre, year, comment, track
    ''' number, length in seconds, location, rating 0–10, artwork link, composer, lyricist,
    ''' publisher, conductor, two empty fields, then bitrate. Each field ends with a tab.
    ''' </summary>
    Private Shared Sub NotifyFileInformation(ByVal file As Media.MediaFile)
        Dim fileInfo As New Text.StringBuilder(512)

        fileInfo.Append(If(file.TagHasValue(Media.TagCode.Title), file(Media.TagCode.Title), file.Url.FilenameWithoutExtension))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file(Media.TagCode.Artist))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file(Media.TagCode.Album))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file(Media.TagCode.Genre))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file(Media.TagCode.Year))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file(Media.TagCode.Comment))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file(Media.TagCode.TrackNo))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append((file.DurationAdjusted.MilliSeconds \ 1000).ToString)
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file.Url.ToString)
        fileInfo.Append(ChrW(&H9))
        ' Stored ratings run from 0 to 100 and are sent as 0–10, so 85 becomes 8; zero or negative
        ' values send 0.
        fileInfo.Append(If(file.Rating > 0, (file.Rating \ 10).ToString, "0"))
        fileInfo.Append(ChrW(&H9))
        SyncLock artworkLock
            ' Resolves the artwork link once per track and reuses it; the lock matches the one in
            ' NotifyNewArtwork, which may fill the same cache.
            If currentArtworkUrl.IsEmpty Then currentArtworkUrl = Media.AlbumArtworkManager.GetPictureFileLink(file, 0)
            fileInfo.Append(currentArtworkUrl.ToString)
        End SyncLock
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file(Media.TagCode.Composer))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file(Media.TagCode.Lyricist))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file(Media.TagCode.Publisher))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file(Media.TagCode.Conductor))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(ChrW(&H9))
        fileInfo.Append(file.Bitrate.ToString)
        fileInfo.Append(ChrW(&H9))

        Win32.SendCopyDataMessage(cdArtDisplayHandle, MB_REQUESTCURRENTTRACK, fileInfo.ToString)  '701
    End Sub

    ''' <summary>
    ''' Fills the artwork cache from the supplied picture if nothing is cached yet. It pushes the
    ''' link only if the peer has already asked for the current track; otherwise the link reaches
    ''' the peer later inside NotifyFileInformation's record.
    ''' </summary>
    Public Shared Sub NotifyNewArtwork(ByVal file As Media.MediaFile, ByVal picture As Win32.SynchronisedBitmap)
        If cdArtDisplayHandle = IntPtr.Zero Then Exit Sub

        SyncLock artworkLock
            If currentArtworkUrl.IsEmpty Then currentArtworkUrl = Media.AlbumArtworkManager.GetPictureFileLink(file, 0, picture)
        End SyncLock
        If currentTrackMessageReceived AndAlso Not(currentArtworkUrl.IsEmpty) Then
            Win32.SendCopyDataMessage(cdArtDisplayHandle, MB_REQUESTCURRENTARTWORK, currentArtworkUrl.ToString)  '800
        End If
    End Sub

    Public Shared Sub NotifyNewLyrics(ByVal lyrics As String)
        If cdArtDisplayHandle = IntPtr.Zero Then Exit Sub

        Dim newLyrics As Boolean
        SyncLock lyricsLock
            ' Sends only when the peer has requested lyrics for this track and the text differs
            ' under an ordinal comparison. The cache is updated either way, so a later
            ' MB_REQUESTLYRICS returns the new text.
            newLyrics = (lyricsMessageReceived AndAlso (String.Compare(lyrics, currentLyrics, StringComparison.Ordinal) <> 0))
            currentLyrics = lyrics
        End SyncLock
        If newLyrics Then Win32.SendCopyDataMessage(cdArtDisplayHandle, MB_LYRICSCHANGED, lyrics)
    End Sub

    Public Shared Sub NotifyRating(ByVal rating As Integer)
        If cdArtDisplayHandle <> IntPtr.Zero Then
            ' Rating pushes use WM_USER with the 0–10 value in WParam, so 60 becomes 6; negative
            ' ratings send 0.
            Win32.SendMessage(cdArtDisplayHandle, Win32.WM_USER, If(rating < 0, 0, rating \ 10), 639)
        End If
    End Sub
#End Region

#Region "Methods: private"
    ''' <summary>
    ''' Uses the same codes as MB_GETPLAYSTATUS (1 playing, 2 paused, 0 otherwise) and sends them
    ''' with MB_PLAYSTATECHANGED.
    ''' </summary>
    Private Shared Sub MediaPlayManager_PlayStateChanged(ByVal oldState As Media.PlayState, ByVal newState As Media.PlayState)
        Dim currentState As Integer
        Select Case newState
            Case Media.PlayState.Playing
                currentState = 1
            Case Media.PlayState.Paused
                currentState = 2
            Case Else
                currentState = 0
        End Select
        Win32.SendMessage(cdArtDisplayHandle, Win32.WM_USER, currentState, MB_PLAYSTATECHANGED)
    End Sub

    Private Shared Sub MediaPlayManager_TrackChanged(ByVal file As Media.MediaFile)
        ' Clears every per-track cache and flag before notifying the peer, so its follow-up
        ' requests for track, lyrics and artwork are answered for the new file.
        currentTrackMessageReceived = False
        lyricsMessageReceived = False
        currentLyrics = Nothing
        currentArtworkUrl = Url.Empty
        Win32.SendMessage(cdArtDisplayHandle, Win32.WM_USER, 0, MB_TRACKCHANGED)
    End Sub

    Private Shared Sub Application_ApplicationExit(ByVal sender As Object, ByVal e As EventArgs)
        ' Tells the peer this side is leaving, then removes the event subscriptions.
        Win32.SendMessage(cdArtDisplayHandle, Win32.WM_USER, 0, MB_DISCONNECT)
        Dispose()
    End Sub
#End Region
End Class

Friend Class MiniLyricsHelperPlugin
    ''' <summary>
    ''' Each poll attempt i sleeps TIMER_INTERVAL minus 50·i ms: 950, 900 … 500. Ten attempts wait
    ''' 7250 ms in total, after the initial 500 ms.
    ''' </summary>
    Private Const TIMER_INTERVAL As Integer = 1000
    Private Const METHOD_MAXRETRIES As Integer = 10

    ''' <summary>
    ''' True only when both the helper plugin and the lyrics plugin are among the active plugins; it
    ''' also gates raising LyricsDownloaded.
    ''' </summary>
    Public Shared Enabled As Boolean = False
    Private Shared isMiniLyricsStarted As Boolean = False
    Private Shared isAvailableSet As Boolean = False
    Private Shared isAvailable As Boolean = False
    Private Shared lyricsPollThread As Threading.Thread = Nothing

    Delegate Sub LyricsDownloadedEventHandler(ByVal file As Media.MediaFile)
    Public Shared Event LyricsDownloaded As LyricsDownloadedEventHandler

    ''' <summary>
    ''' Resets both flags and scans the active plugins by file name, ignoring case. The PlayStarted
    ''' handler is added only when both files are found, and an error keeps whatever flags were set
    ''' up to that point.
    ''' </summary>
    Public Shared Sub Initialise()
        isMiniLyricsStarted = False
        Enabled = False
        Try
            For Each activePlugin As Plugin In PluginManager.ActivePlugins
                If String.Compare(activePlugin.Url.Filename, "mb_MiniLyricsHelper.dll", StringComparison.OrdinalIgnoreCase) = 0 Then
                    Enabled = True
                ElseIf String.Compare(activePlugin.Url.Filename, "MB_MiniLyrics.dll", StringComparison.OrdinalIgnoreCase) = 0 Then
                    isMiniLyricsStarted = True
                End If
            Next

            If Not(isMiniLyricsStarted) Then
                Enabled = False
            Else
                If Enabled Then AddHandler Media.Player.PlayStarted, AddressOf Player_PlayStarted
            End If
        Catch
        End Try
    End Sub

    Public Shared Sub Dispose()
        If Enabled Then
            RemoveHandler Media.Player.PlayStarted, AddressOf Player_PlayStarted
            Enabled = False
        End If

        ' Also stops a poll that is still running, whether or not the feature was enabled.
        If (lyricsPollThread IsNot Nothing) AndAlso lyricsPollThread.IsAlive Then lyricsPollThread.Abort()
    End Sub

    Public Shared ReadOnly Property Available() As Boolean
        Get
            ' The plugin folders are searched only once, and the result is kept for the life of
            ' the process.
            If Not(isAvailableSet) Then
                Dim customisationFolders() As FolderLocation = Settings.EnvironmentSettings.GetCustomisationFolders("Plugins")
                For Each customisationFolder As FolderLocation In customisationFolders
                    If Win32.NativeIO.File.Exists(FileLocation.BuildUrl(customisationFolder, "mb_MiniLyricsHelper.dll")) Then
                        isAvailable = True
                        Exit For
                    End If
                Next
                isAvailableSet = True
            End If
            Return isAvailable
        End Get
    End Property

    Private Shared Sub Player_PlayStarted(ByVal file As Media.MediaFile)
        ' Only files on mass storage are polled.
        If file.Storage.StorageType <> StorageType.MassStorage Then Exit Sub

        ' Skips polling unless downloaded-file search is on, or embedded search is on and the file
        ' is an .mp3.
        If Not(Settings.ServicesConfiguration.MiniLyrics.SearchDownloaded) AndAlso
           Not(Settings.ServicesConfiguration.MiniLyrics.SearchEmbedded AndAlso (String.Compare(file.Url.FilenameExtension, ".mp3", StringComparison.OrdinalIgnoreCase) = 0)) Then
            Exit Sub
        End If

        ' Only one poll runs at a time: the poll for the previous track is aborted before the new
        ' one starts.
        If (lyricsPollThread IsNot Nothing) AndAlso lyricsPollThread.IsAlive Then lyricsPollThread.Abort()
        lyricsPollThread = New Threading.Thread(AddressOf ExecutePollLyrics)
        lyricsPollThread.IsBackground = True
        lyricsPollThread.Priority = Threading.ThreadPriority.Lowest
        lyricsPollThread.Start(file)
    End Sub

    Private Shared Sub ExecutePollLyrics(ByVal parameters As Object)
        Try
            Dim file As Media.MediaFile = CType(parameters, Media.MediaFile)

            ' Waits 500 ms before the first check.
            Threading.Thread.Sleep(500)

            For i As Integer = 1 To METHOD_MAXRETRIES
                Try
                    If Settings.ServicesConfiguration.MiniLyrics.SearchDownloaded Then
                        ' Checks for .lrc or .txt names in the default download location first;
                        ' the lookup with True runs only when a search path is set.
                        Dim lyricsFile As Url = Media.LyricsManager.GetMiniLyricsDownloadFileUrl(file, ".lrc", False)
                        Dim lyricsOldFile As Url = Media.LyricsManager.GetMiniLyricsDownloadFileUrl(file, ".txt", False)

                        If Win32.NativeIO.File.Exists(lyricsFile) OrElse Win32.NativeIO.File.Exists(lyricsOldFile) Then
                            MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                                             If Enabled Then
                                                                                 RaiseEvent LyricsDownloaded(file)
                                                                             End If
                                                                         End Sub))
                            Exit Sub
                        End If

                        If Not(Settings.ServicesConfiguration.MiniLyrics.SearchPath.IsEmpty) Then
                            lyricsFile = Media.LyricsManager.GetMiniLyricsDownloadFileUrl(file, ".lrc", True)
                            lyricsOldFile = Media.LyricsManager.GetMiniLyricsDownloadFileUrl(file, ".txt", True)

                            If Win32.NativeIO.File.Exists(lyricsFile) OrElse Win32.NativeIO.File.Exists(lyricsOldFile) Then
                                MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                                                 If Enabled Then
                                                                                     RaiseEvent LyricsDownloaded(file)
                                                                                 End If
                                                                             End Sub))
                                Exit Sub
                            End If
                        End If
                    End If

                    ' When downloaded-file search is also on, embedded tags are read only on even
                    ' attempts (2, 4 … 10); with it off, every attempt checks them.
                    If i Mod 2 = 0 OrElse Not(Settings.ServicesConfiguration.MiniLyrics.SearchDownloaded) Then
                        If Settings.ServicesConfiguration.MiniLyrics.SearchEmbedded AndAlso (String.Compare(file.Url.FilenameExtension, ".mp3", StringComparison.OrdinalIgnoreCase) = 0) Then
                            ' Reads the tags from disk again into a separate MediaFile instead of
                            ' using the values held by the passed instance.
                            Dim ID3File As New Media.MediaFile(file.Url)
                            If (ID3File(Media.TagCode.Lyrics).Length > 0) OrElse (ID3File(Media.TagCode.SynchronisedLyrics).Length > 0) Then
                                file.DateModified = ID3File.DateModified
                                Dim hasLyrics As Boolean = False
                                Dim hasSyncLyrics As Boolean = (ID3File(Media.TagCode.SynchronisedLyrics).Length > 0)
                                ' Lyrics text that parses as synchronised sets the synced flag;
                                ' otherwise any non-empty text counts as plain lyrics. A separate
                                ' synchronised-lyrics tag also sets the synced flag.
                                If Media.Lyrics.IsSynchronisedLyrics(ID3File(Media.TagCode.Lyrics)) Then
                                    hasSyncLyrics = True
                                ElseIf ID3File(Media.TagCode.Lyrics).Length > 0 Then
                                    hasLyrics = True
                                End If
                                file.SetHasLyrics(hasLyrics, hasSyncLyrics)
                                ' The modified date and the cache update bring the library record
                                ' in line with the file on disk before listeners are told.
                                Media.FileManager.UpdateCache(file)
                                MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                                                 If Enabled Then
                                                                                     RaiseEvent LyricsDownloaded(file)
                                                                                 End If
                                                                             End Sub))
                                Exit Sub
                            End If
                        End If
                    End If
                Catch
                End Try

                ' Every failed attempt, including one that threw, waits 50 ms less than the one
                ' before.
                Threading.Thread.Sleep(TIMER_INTERVAL - (i * 50))
            Next
        Catch
        End Try
    End Sub
End Class
