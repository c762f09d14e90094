' Links the player to an external window found by the title "CD Art Display 1.x Class", answering
' its numbered requests and pushing playback changes to it. ConnectToWindow finds, and optionally
' launches, that window and registers with it. HandleMessage then dispatches each incoming message
' on its LParam code, reads arguments from WParam and replies through Result. All state is shared:
' the window handle, per-track caches of lyrics and artwork path guarded by their locks, and flags
' recording whether the window has asked for track info or lyrics. The shared constructor
' subscribes to queue events so that track changes clear the caches and flags, and lyrics and
' artwork pushes go out only after the window has asked for them.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports MusicBee.Media

Friend NotInheritable Class PluginBridge
    ''' <summary>
    ''' Set by request code 110 and cleared by codes 129 and 131; IsConnected needs it together with
    ''' a non-zero handle.
    ''' </summary>
    Public Shared IsActive As Boolean = False
    ''' <summary>
    ''' Zero means not connected: every outgoing send is skipped while it is zero, and
    ''' ConnectToWindow only searches when it is.
    ''' </summary>
    Private Shared windowHandle As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Set when the window asks for lyrics (code 801); SetLyrics pushes changes only while it is
    ''' set, and a track change clears it.
    ''' </summary>
    Private Shared lyricsRequested As Boolean = False
    Private Shared ReadOnly lyricsLock As New Object
    ''' <summary>
    ''' Lyrics cached for the current track; Nothing means not loaded yet, so code 801 loads them
    ''' once and later requests reuse the cache.
    ''' </summary>
    Private Shared lyricsText As String = Nothing
    ''' <summary>
    ''' Set by code 110; NotifyNowPlaying pushes artwork paths only while it is set.
    ''' </summary>
    Private Shared trackInfoRequested As Boolean = False
    Private Shared ReadOnly artworkLock As New Object
    ''' <summary>
    ''' Artwork path cached for the current track under artworkLock; Empty means not looked up yet,
    ''' and whichever of SendTrackInfo, NotifyNowPlaying or SendArtworkThumbnail runs first fills
    ''' it.
    ''' </summary>
    Private Shared artworkPath As FilePath2 = FilePath2.Empty

    <DllImport("user32.dll", EntryPoint:="FindWindowEx", CharSet:=CharSet.Unicode)>
    Private Shared Function FindWindowEx(ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr, ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr
    End Function

    ''' <summary>
    ''' Runs once before the class is first used, subscribing OnPlayStateChanged and OnTrackChanged
    ''' to queue notifications; OnTrackChanged is registered through both afbu and afcm.
    ''' </summary>
    Shared Sub New()
        NowPlayingQueue.afby(AddressOf OnPlayStateChanged)
        NowPlayingQueue.afbu(AddressOf OnTrackChanged)
        NowPlayingQueue.afcm(AddressOf OnTrackChanged)
        AddHandler Application.ApplicationExit, AddressOf OnApplicationExit
    End Sub


    Public Shared Sub ConnectToWindow()
        ' Does nothing while a handle is held; codes 129 and 131 zero the handle, so a later call
        ' searches again.
        If windowHandle = IntPtr.Zero Then
            windowHandle = FindWindowEx(IntPtr.Zero, IntPtr.Zero, Nothing, "CD Art Display 1.x Class")
            ' The launch and registration steps run only while CdArtSettings.CdArtDisabled is
            ' True; otherwise a handle found by the search is kept without the 700 registration.
            If PluginSettings.CdArtSettings.CdArtDisabled Then
                If windowHandle = IntPtr.Zero AndAlso PluginSettings.CdArtSettings.CdArtLaunch Then
                    ' Any failure while reading the registry or starting the process is swallowed,
                    ' leaving the handle zero.
                    Try
                        ' The executable path comes from this key's default value; if the key is
                        ' missing nothing is started and the handle stays zero.
                        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\CD Art Display", False)
                            If key IsNot Nothing Then
                                Dim appPath As New FilePath2(CType(key.GetValue(Nothing), String))
                                Using proc As Process = New Process
                                    proc.StartInfo.WorkingDirectory = CStr(appPath.GetDirectory)
                                    proc.StartInfo.FileName = CStr(appPath)
                                    proc.StartInfo.CreateNoWindow = True
                                    proc.StartInfo.UseShellExecute = True
                                    proc.Start()
                                    ' Waits until the started process is idle for input before the
                                    ' window is searched for a second time.
                                    proc.WaitForInputIdle()
                                End Using
                                windowHandle = FindWindowEx(IntPtr.Zero, IntPtr.Zero, Nothing, "CD Art Display 1.x Class")
                            End If
                        End Using
                    Catch
                    End Try
                End If
                If windowHandle <> IntPtr.Zero Then
                    ' Registers with code 700, sending a tab-separated string whose fields include
                    ' this application's executable path.
                    FileServices.ygb(windowHandle, 700, "1" & vbTab & "MusicBee Class" & vbTab & vbTab & Application.ExecutablePath & vbTab)
                End If
            End If
        End If
    End Sub

    Public Shared Function IsConnected() As Boolean
        Return IsActive AndAlso Not windowHandle.Equals(IntPtr.Zero)
    End Function

    ''' <summary>
    ''' m is passed ByRef so that values written to m.Result reach the caller as the reply. Codes
    ''' not listed are ignored, and any exception is logged rather than thrown.
    ''' </summary>
    Public Shared Sub HandleMessage(ByRef m As Message)
        If windowHandle <> IntPtr.Zero Then
            Try
                ' The track is read once before dispatch and may be Nothing; the paths for codes
                ' 110, 113, 114, 122, 639 and 1203 check for that.
                Dim track As MediaFile = PlaybackService.ajhh
                Select Case m.LParam.ToInt32
                    Case 101
                        NowPlayingQueue.TogglePause()
                    Case 103
                        PlaybackService.ajlh()
                    Case 104
                        NowPlayingQueue.PlayNext()
                    Case 105
                        NowPlayingQueue.PlayPrevious()
                    Case 108
                        ' VB's / divides as floating point, so a WParam of 75 becomes 0.75.
                        PlaybackService.ajia(m.WParam.ToInt32 / 100)
                    Case 109
                        ' Multiplies ajhz by 100 and rounds with CInt, the reverse of code 108's
                        ' division.
                        m.Result = New IntPtr(CInt(PlaybackService.ajhz * 100))
                    Case 110
                        ' Marks the window as active and wanting track info; the reply is 1 when
                        ' info was sent and 0 when there is no track.
                        trackInfoRequested = True
                        IsActive = True
                        If track Is Nothing Then
                            m.Result = IntPtr.Zero
                        Else
                            SendTrackInfo(track)
                            m.Result = New IntPtr(1)
                        End If
                    Case 113
                        If track Is Nothing Then
                            m.Result = New IntPtr(0)
                        Else
                            ' Integer division by 1000, so a value of 215400 reports 215; code 114
                            ' multiplies by the same factor.
                            m.Result = New IntPtr(track.GetDurationValue.afxg \ 1000)
                        End If
                    Case 114
                        If track IsNot Nothing Then
                            ' A WParam of 30 becomes 30000 before ajjs is called.
                            PlaybackService.ajjs(CLng(m.WParam.ToInt32 * 1000), False, False)
                        End If
                    Case 122
                        If track Is Nothing Then
                            m.Result = New IntPtr(0)
                        Else
                            ' ajig().wqe is divided by 1000, as the duration is in code 113.
                            m.Result = New IntPtr(PlaybackService.ajig().wqe \ 1000)
                        End If
                    Case 124
                        Program.MainWindow.Activate()
                    Case 125
                        ' Playing maps to 1, Paused to 2 and any other state to 0;
                        ' OnPlayStateChanged pushes the same mapping.
                        Select Case PlaybackService.ajde
                            Case PlayState.Playing
                                m.Result = New IntPtr(1)
                            Case PlayState.Paused
                                m.Result = New IntPtr(2)
                            Case Else
                                m.Result = New IntPtr(0)
                        End Select
                    Case 128
                        ' Only 0 and 1 are acted on; any other WParam leaves the repeat mode
                        ' unchanged.
                        If m.WParam.ToInt32 = 0 Then
                            NowPlayingQueue.SetRepeatMode(RepeatMode.None)
                        ElseIf m.WParam.ToInt32 = 1 Then
                            NowPlayingQueue.SetRepeatMode(RepeatMode.All)
                        End If
                    Case 129
                        ' Zeroing the handle makes HandleMessage ignore further messages until
                        ' ConnectToWindow finds the window again.
                        windowHandle = IntPtr.Zero
                        IsActive = False
                    Case 130
                        If NowPlayingQueue.GetRepeatMode = RepeatMode.None Then
                            m.Result = New IntPtr(0)
                        Else
                            m.Result = New IntPtr(1)
                        End If
                    Case 131
                        windowHandle = IntPtr.Zero
                        IsActive = False
                        ' The handle is zeroed before the exit command, so OnApplicationExit,
                        ' which checks it, sends nothing.
                        Program.CommandRouter.ExecuteCommand(ApplicationCommand.GeneralExitApplication, Nothing, Nothing)
                    Case 140
                        If Not NowPlayingQueue.IsShuffling Then
                            m.Result = New IntPtr(0)
                        Else
                            m.Result = New IntPtr(1)
                        End If
                    Case 141
                        ' As with repeat, only 0 and 1 change shuffling.
                        If m.WParam.ToInt32 = 0 Then
                            NowPlayingQueue.SetShuffling(False)
                        ElseIf m.WParam.ToInt32 = 1 Then
                            NowPlayingQueue.SetShuffling(True)
                        End If
                    Case 639
                        ' Ratings arrive on a 0 to 10 scale and are stored times ten, so WParam 7
                        ' stores 70; anything outside 0 to 100 after scaling, or a missing track,
                        ' is ignored.
                        Dim rating As Integer = m.WParam.ToInt32 * 10
                        If rating >= 0 AndAlso rating <= 100 AndAlso track IsNot Nothing Then
                            TrackLibrary.SetRating(track, rating)
                            Program.UpdateTracks(New MediaFile() {track}, TagCode.Rating, False)
                        End If
                    Case 801
                        ' Recording the request lets SetLyrics push later changes for this track.
                        lyricsRequested = True
                        SyncLock lyricsLock
                            If lyricsText Is Nothing Then
                                Dim lyrics As LyricsDocument = LyricsService.LoadLyrics(track)
                                If lyrics IsNot Nothing Then
                                    lyricsText = lyrics.GetRawText
                                End If
                            End If
                        End SyncLock
                        ' Replies with code 702, sending an empty string when no lyrics were
                        ' found.
                        FileServices.ygb(windowHandle, 702, If(lyricsText, ""))
                    Case 1203
                        SendArtworkThumbnail(track)
                End Select
            Catch ex As Exception
                ErrorLog.WriteExceptionToLog(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds one tab-separated record with its fields in a fixed order and sends it with code 701;
    ''' each field is identified by its position, so adding or reordering fields shifts every later
    ''' one.
    ''' </summary>
    Private Shared Sub SendTrackInfo(ByVal track As MediaFile)
        Dim stringBuilder As New System.Text.StringBuilder(512)
        ' A missing title falls back to the file name without its extension.
        stringBuilder.Append(If(track.HasTagValue(TagCode.Title), track.GetTagValue(TagCode.Title), track.Path.GetNameWithoutExtension))
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.GetTagValue(TagCode.Artist))
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.GetTagValue(TagCode.Album))
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.GetTagValue(TagCode.Genre))
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.GetTagValue(TagCode.Year))
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.GetTagValue(TagCode.Comment))
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.GetTagValue(TagCode.TrackNo))
        stringBuilder.Append(vbTab)
        stringBuilder.Append((track.GetDurationValue.afxg \ 1000).ToString)
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.Path.ToString)
        stringBuilder.Append(vbTab)
        ' Rating is divided by ten to match code 639's scale, so 70 becomes 7; zero or negative is
        ' sent as 0.
        stringBuilder.Append(CStr(If(track.aega > 0, (track.aega \ 10).ToString, "0")))
        stringBuilder.Append(vbTab)
        ' The path is looked up only if it is not cached, and the cache is shared with the other
        ' artwork senders, hence the lock.
        SyncLock artworkLock
            If artworkPath.IsEmpty Then
                artworkPath = ArtworkService2.GetArtworkPath(track, 0)
            End If
            stringBuilder.Append(artworkPath.ToString)
        End SyncLock
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.GetTagValue(TagCode.Composer))
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.GetTagValue(TagCode.Lyricist))
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.GetTagValue(TagCode.Publisher))
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.GetTagValue(TagCode.Conductor))
        stringBuilder.Append(vbTab)
        ' The conductor field is followed by two empty fields, so bitrate is the eighteenth field
        ' and ends with a trailing tab.
        stringBuilder.Append(vbTab)
        stringBuilder.Append(vbTab)
        stringBuilder.Append(track.Bitrate.ToString)
        stringBuilder.Append(vbTab)
        FileServices.ygb(windowHandle, 701, stringBuilder.ToString)
    End Sub

    ''' <summary>
    ''' Unlike the request paths, this may create the artwork file through GetArtworkPathOrCreate
    ''' with the given codec; the path is pushed with code 800 only after code 110 and only if a
    ''' path was found.
    ''' </summary>
    Public Shared Sub NotifyNowPlaying(ByVal track As MediaFile, ByVal codec As FileServices.ImageCodec)
        If windowHandle <> IntPtr.Zero Then
            SyncLock artworkLock
                If artworkPath.IsEmpty Then
                    artworkPath = ArtworkService2.GetArtworkPathOrCreate(track, 0, codec)
                End If
            End SyncLock
            If trackInfoRequested AndAlso Not artworkPath.IsEmpty Then
                FileServices.ygb(windowHandle, 800, artworkPath.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replies with code 1204: either the artwork scaled to 85 by 85 (adjusted by DisplayScale) as
    ''' bytes, or an empty byte array when there is no track, no artwork or any failure.
    ''' </summary>
    Private Shared Sub SendArtworkThumbnail(ByVal track As MediaFile)
        If track IsNot Nothing Then
            SyncLock artworkLock
                Try
                    If artworkPath.IsEmpty Then
                        artworkPath = ArtworkService2.GetArtworkPath(track, 0)
                    End If
                    If Not artworkPath.IsEmpty Then
                        Using thumbnail As Bitmap = ImageLoader.ezo(ImageLoader.fab(artworkPath), DisplayScale.ScaleSize(85, 85))
                            FileServices.ygb(windowHandle, 1204, ImageLoader.fab(thumbnail).ytw)
                        End Using
                        ' Return skips the empty-array reply at the end, which every other outcome
                        ' falls through to.
                        Return
                    End If
                Catch
                End Try
            End SyncLock
        End If
        FileServices.ygb(windowHandle, 1204, New Byte() {})
    End Sub

    ''' <summary>
    ''' The cache is updated on each call, so a later code 801 returns these lyrics without loading
    ''' them. A push with code 703 happens only if the window has asked for lyrics and the text
    ''' differs from the cached value by ordinal comparison.
    ''' </summary>
    Public Shared Sub SetLyrics(ByVal lyrics As String)
        If windowHandle <> IntPtr.Zero Then
            Dim changed As Boolean
            SyncLock lyricsLock
                changed = lyricsRequested AndAlso String.Compare(lyrics, lyricsText, StringComparison.Ordinal) <> 0
                lyricsText = lyrics
            End SyncLock
            If changed Then
                FileServices.ygb(windowHandle, 703, lyrics)
            End If
        End If
    End Sub

    Public Shared Sub SetVolume(ByVal value As Integer)
        If windowHandle <> IntPtr.Zero Then
            ' Negative values become 0 and others are divided by ten, so 75 sends 7.
            FileServices.ycv(windowHandle, 1024, If(value < 0, 0, value \ 10), 639)
        End If
    End Sub

    ''' <summary>
    ''' Pushes the new state with code 126, using the same 1/2/0 mapping that answers code 125.
    ''' </summary>
    Private Shared Sub OnPlayStateChanged(ByVal oldState As PlayState, ByVal newState As PlayState)
        If windowHandle <> IntPtr.Zero Then
            Dim code As Integer
            Select Case newState
                Case PlayState.Playing
                    code = 1
                Case PlayState.Paused
                    code = 2
                Case Else
                    code = 0
            End Select
            FileServices.ycv(windowHandle, 1024, code, 126)
        End If
    End Sub

    ''' <summary>
    ''' Clears both request flags and both caches so that the new track's lyrics and artwork are
    ''' looked up again and nothing is pushed until the window asks again, then notifies the window
    ''' with code 123.
    ''' </summary>
    Private Shared Sub OnTrackChanged(ByVal track As MediaFile)
        trackInfoRequested = False
        lyricsRequested = False
        lyricsText = Nothing
        artworkPath = FilePath2.Empty
        If windowHandle <> IntPtr.Zero Then
            FileServices.ycv(windowHandle, 1024, 0, 123)
        End If
    End Sub

    Private Shared Sub OnApplicationExit(ByVal sender As Object, ByVal e As EventArgs)
        If windowHandle <> IntPtr.Zero Then
            FileServices.ycv(windowHandle, 1024, 0, 129)
        End If
    End Sub
End Class
