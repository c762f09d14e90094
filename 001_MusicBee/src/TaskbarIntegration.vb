' Drives the player's Windows taskbar presence: the thumbnail toolbar buttons, the custom
' thumbnail and live-preview bitmaps, the taskbar progress indicator and the jump list tasks. The
' shared constructor creates the COM taskbar and destination-list objects and subscribes to queue
' and playback events. Those handlers mostly call DwmInvalidateIconicBitmaps, which makes DWM send
' a thumbnail request; ProcessMessage answers it by repainting through RefreshTaskbarBitmap and
' DrawProgress. ProcessMessage must first see the taskbar-button-created message, which stores the
' window handle, enables iconic bitmaps and adds the buttons. Until then the message cases and
' progress methods are skipped, and button clicks come back as WM_COMMAND routed by slot index to
' ThumbButton handlers.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text

<SuppressUnmanagedCodeSecurity>
Partial Friend NotInheritable Class TaskbarIntegration

#Region "Interop"
    ''' <summary>
    ''' Sets a DWM window attribute; attrValue points to an unmanaged buffer of attrSize bytes,
    ''' built by SetIconicRepresentation.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute", PreserveSig:=True)>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attr As UInteger, attrValue As IntPtr, attrSize As UInteger) As Integer
    End Function

    ''' <summary>
    ''' Hands DWM the bitmap shown as the taskbar thumbnail; the HRESULT is returned and
    ''' ProcessMessage treats nonzero as failure.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="DwmSetIconicThumbnail", PreserveSig:=True)>
    Private Shared Function DwmSetIconicThumbnail(hwndTaskbar As IntPtr, hbmp As IntPtr, flags As UInteger) As Integer
    End Function

    ''' <summary>
    ''' Hands DWM the bitmap shown as the live preview when the thumbnail is hovered; ptClient is
    ''' always passed as zero here.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="DwmSetIconicLivePreviewBitmap", PreserveSig:=True)>
    Private Shared Function DwmSetIconicLivePreviewBitmap(hwndTaskbar As IntPtr, hbmp As IntPtr, ptClient As IntPtr, flags As Integer) As Integer
    End Function

    ''' <summary>
    ''' Marks the stored bitmaps as stale so DWM asks the window again with the thumbnail or
    ''' live-preview message.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="DwmInvalidateIconicBitmaps", PreserveSig:=True)>
    Private Shared Function DwmInvalidateIconicBitmaps(hwndTaskbar As IntPtr) As Integer
    End Function
#End Region

    ''' <summary>
    ''' Window message numbers dispatched in ProcessMessage.
    ''' </summary>
    Private Const WMCommand As Integer = &H111
    Private Const WMDwmSendIconicThumbnail As Integer = &H323
    Private Const WMDwmSendIconicLivePreviewBitmap As Integer = &H326
    Private Const WMMouseWheel As Integer = &H20A
    ''' <summary>
    ''' Notification code found in the high word of WM_COMMAND's wParam when a thumbnail button is
    ''' pressed.
    ''' </summary>
    Private Const ThbnClicked As UInteger = &H1800UI
    ''' <summary>
    ''' Attribute ids written by SetIconicRepresentation, both set to the same value.
    ''' </summary>
    Private Const dwmwaForceIconicRepresentation As UInt32 = 7
    Private Const dwmwaHasIconicBitmap As UInt32 = 10

    ''' <summary>
    ''' Becomes True once the first taskbar-button-created message has initialized the taskbar; the
    ''' message cases and progress methods run only while it is True.
    ''' </summary>
    Private Shared _disabled As Boolean = False
    ''' <summary>
    ''' Window whose taskbar button is driven; zero until ProcessMessage stores it, and
    ''' UpdateButtons does nothing while it is zero.
    ''' </summary>
    Private Shared _mainWindowRef As IntPtr
    ''' <summary>
    ''' Seven slots (upper bound 6) sent to the taskbar on every update; unused slots are sent
    ''' hidden so the count stays fixed at seven.
    ''' </summary>
    Private Shared ReadOnly _buttons() As ThumbButtonData = New ThumbButtonData(6) {}
    ''' <summary>
    ''' Buttons in slot order; a button's index here is both the id given to the taskbar and the id
    ''' decoded from WM_COMMAND.
    ''' </summary>
    Private Shared ReadOnly _addedTaskbarButtonList As New List(Of ThumbButton)
    ''' <summary>
    ''' Whether AddThumbButtons has run for the current taskbar button; the taskbar accepts one add
    ''' per window, so later changes go through UpdateThumbButtons.
    ''' </summary>
    Private Shared _taskbarButtonsAdded As Boolean = False
    ''' <summary>
    ''' Sort key of the track last fully painted into the thumbnail; -1 forces the next paint to
    ''' redraw everything.
    ''' </summary>
    Private Shared _modifiedNowPlayingTs As Long = -1
    ''' <summary>
    ''' Rating drawn in the last full paint, compared to detect a rating change.
    ''' </summary>
    Private Shared _modifiedTrackInfoState As Integer = 0
    ''' <summary>
    ''' ShowArtworkOnly value at the last check, compared in OnMiniModeChanged.
    ''' </summary>
    Private Shared _lastShowArtworkOnly As Boolean
    ''' <summary>
    ''' Thumbnail size DWM last requested, unpacked from the message's LParam.
    ''' </summary>
    Private Shared _trackInfoImageSize As Size = Size.Empty
    ''' <summary>
    ''' Bitmap painted for the thumbnail; replaced whenever the requested size changes.
    ''' </summary>
    Private Shared _trackInfoImage As FileServices.AlbumArtRenderer
    ''' <summary>
    ''' Playback position at the last paint; comparisons use whole seconds only.
    ''' </summary>
    Private Shared _lastTrackInfoTime As PlaybackTime
    ''' <summary>
    ''' Progress bar area computed during a full paint and reused by DrawProgress on partial
    ''' repaints.
    ''' </summary>
    Private Shared _progressBarRect As Rectangle
    ''' <summary>
    ''' Last value sent to the taskbar progress indicator: -1 for none, otherwise 0 to 100.
    ''' </summary>
    Private Shared _prog As Integer = 0
    ''' <summary>
    ''' Cached state so SetProgressState can skip COM calls that would change nothing.
    ''' </summary>
    Private Shared _progressState As TaskbarProgressState = TaskbarProgressState.NoProgress
    ''' <summary>
    ''' Created on the first thumbnail paint; _progressTextFont being Nothing marks that setup as
    ''' not yet done.
    ''' </summary>
    Private Shared _progressTextFont As Font
    Private Shared _titleFont As Font
    ''' <summary>
    ''' One-shot timer that clears the progress indicator after ScheduleProgressReset; created once
    ''' and re-armed with Change.
    ''' </summary>
    Private Shared _progFlashTimer As System.Threading.Timer
    ''' <summary>
    ''' Synchronization context captured when the timer is armed, so the reset can be posted back to
    ''' that thread.
    ''' </summary>
    Private Shared _progFlashContext As System.Threading.SynchronizationContext
    ''' <summary>
    ''' Stays Nothing if COM creation fails in the shared constructor, and ProcessMessage then skips
    ''' all taskbar setup.
    ''' </summary>
    Private Shared ReadOnly _taskbarList3 As ITaskbarThumbnailHost
    Private Shared ReadOnly _destinationList As ICustomDestinationList
    ''' <summary>
    ''' Button definitions shared across rebuilds: RebuildButtons picks which occupy slots and
    ''' UpdateButtons refreshes their icons, tooltips and enabled state.
    ''' </summary>
    Private Shared ReadOnly _cmdPrevious As New ThumbButton(IconResources.PlayPrevTrackIcon, Localiser.GetText("Main.help.Previous", "Previous"), AddressOf PreviousTrack)
    ''' <summary>
    ''' Play/pause starts with an empty tooltip and shuffle with no icon; UpdateButtons fills both
    ''' in before any slot data is sent.
    ''' </summary>
    Private Shared ReadOnly _cmdPlayPause As New ThumbButton(IconResources.PlayIcon, "", AddressOf PlayPause)
    Private Shared ReadOnly _cmdStop As New ThumbButton(IconResources.PlayStopIcon, Localiser.GetText("Main.help.Stop", "Stop"), AddressOf [Stop])
    Private Shared ReadOnly _cmdNext As New ThumbButton(IconResources.PlayNextTrackIcon, Localiser.GetText("Main.help.Next", "Next"), AddressOf NextTrack)
    Private Shared ReadOnly _cmdMinusRating As New ThumbButton(IconResources.RatingMinusIcon, Localiser.GetText("Main.help.RaMi", "Rating Minus"), AddressOf SettingsChangeRatingMinus)
    Private Shared ReadOnly _cmdPlusRating As New ThumbButton(IconResources.RatingPlusIcon, Localiser.GetText("Main.help.RaPl", "Rating Plus"), AddressOf SettingsChangeRatingPlus)
    Private Shared ReadOnly _cmdLoveLastFM As New ThumbButton(IconResources.LastFmNotLoveThemedIcon, Localiser.GetText("Main.help.LoonLa", "Love on Last.fm"), AddressOf ToggleLoveOnLastFM)
    Private Shared ReadOnly _cmdMinusVol As New ThumbButton(IconResources.PlayVolumeMinusIcon, Localiser.GetText("Main.help.VoMi", "Volume Minus"), AddressOf VolumeMinus)
    Private Shared ReadOnly _cmdPlusVol As New ThumbButton(IconResources.PlayVolumePlusIcon, Localiser.GetText("Main.help.VoPl", "Volume Plus"), AddressOf VolumePlus)
    Private Shared ReadOnly _cmdMuteVol As New ThumbButton(IconResources.PlayVolumeMuteOnIcon, Localiser.GetText("Main.help.MuteVol", "Mute Volume"), AddressOf VolumeMute)
    Private Shared ReadOnly _cmdShuffle As New ThumbButton(Nothing, "", AddressOf ToggleShuffle)
    ''' <summary>
    ''' Jump list tasks for switching player views; icon index -1 makes JumpListItem set no icon.
    ''' </summary>
    Private Shared ReadOnly _centerItemPlayerSwitches As New JumpListItem(Localiser.GetText("Main.menu.StMP.2", "Switch to Main Player"), CType(Application.ExecutablePath, FilePath2), "/OpenMainPlayer", -1)
    Private Shared ReadOnly _centerItemPlayerSwitchMini As New JumpListItem(Localiser.GetText("Main.menu.StMP", "Switch to Mini Player"), CType(Application.ExecutablePath, FilePath2), "/OpenMiniPlayer", -1)
    Private Shared ReadOnly _centerItemPlayerSwitchCompact As New JumpListItem(Localiser.GetText("Main.menu.StCP", "Switch to Compact Player"), CType(Application.ExecutablePath, FilePath2), "/OpenCompactPlayer", -1)
    ''' <summary>
    ''' Assigned in the shared constructor because their icon index depends on theme and display
    ''' scale.
    ''' </summary>
    Private Shared ReadOnly _centerItemPlay As JumpListItem
    Private Shared ReadOnly _centerItemAutoDj As JumpListItem
    Private Shared ReadOnly _centerItemPlayLibraryShuffled As JumpListItem
    ''' <summary>
    ''' Passed to BeginList as the interface id for the removed-items result.
    ''' </summary>
    Private Shared ReadOnly MUSICBEE_JUMP_CENTER_GUID As New Guid("92CA9DCD-5622-4BBA-A805-5E9F541BD8C9")

    Shared Sub New()
        ' Icon index into the resource library: +1 for light icons, +2 for large scale. Light
        ' icons at large scale give 3; dark icons at normal scale give 0.
        Dim optionCommandIndex As Integer = If(AppEnvironment.UseLightIcons, 1, 0)
        If DisplayScale.IsLargeScale() Then optionCommandIndex += 2
        _centerItemPlay = New JumpListItem(Localiser.GetText("Main.menu.RePl", "Resume Playback"), CType(Application.ExecutablePath, FilePath2), "/PlayResume", optionCommandIndex)
        _centerItemAutoDj = New JumpListItem(Localiser.GetText("Main.menu.StAu.2", "Start Auto-DJ"), CType(Application.ExecutablePath, FilePath2), "/StartAutoDj", optionCommandIndex)
        _centerItemPlayLibraryShuffled = New JumpListItem(Localiser.GetText("Main.menu.PlLiSh", "Play Library Shuffled"), CType(Application.ExecutablePath, FilePath2), "/PlayLibraryShuffled", optionCommandIndex)

        _lastShowArtworkOnly = SettingsHub.ThumbPlayerSettings.ShowArtworkOnly
        ' Creation failures are swallowed, leaving both fields Nothing.
        Try
            _taskbarList3 = CType(New TaskbarListClass(), ITaskbarThumbnailHost)
            _destinationList = CType(New DestinationListClass(), ICustomDestinationList)
        Catch
        End Try
        ' Track, tag and play-state changes update buttons and invalidate the thumbnail; position
        ' refreshes invalidate only when the whole second changes.
        NowPlayingQueue.AddQueueChangedHandler(New NowPlayingQueue.VoidHandler(AddressOf OnQueueChanged))
        NowPlayingQueue.AddPlayStateChangedHandler(New NowPlayingQueue.PlayStateHandler(AddressOf OnPlayStateChanged))
        PlaybackService.AddTrackChangedHandler(New PlaybackService.TrackChangedHandler(AddressOf OnTrackChanged))
        PlaybackService.AddTrackTagsChangedHandler(New PlaybackService.TrackTagsChangedHandler(AddressOf OnTrackChanged))
        PlaybackService.AddRefreshHandler(New PlaybackService.RefreshCallback(AddressOf OnPlayPositionRefresh))
        PlaybackService.AddDisplayChangedHandler(New PlaybackService.DisplayChangedHandler(AddressOf OnDisplayInvalidated))
    End Sub

    ''' <summary>
    ''' Must receive the window's messages. The first branch handles the registered
    ''' taskbar-button-created message, which arrives each time the taskbar button is created.
    ''' </summary>
    Public Shared Sub ProcessMessage(ByRef msg As Message)
        If msg.Msg = FileServices.TaskbarButtonCreatedMessage Then
            If _taskbarList3 IsNot Nothing Then
                ' One-time setup: InitializeTaskbar and the jump list run only for the first such
                ' message.
                If Not _disabled Then
                    _disabled = True
                    Try
                        _taskbarList3.InitializeTaskbar()
                        RebuildJumpList()
                    Catch
                    End Try
                End If
                If _mainWindowRef <> IntPtr.Zero Then ' need to repeat this since it gets lost when explorer.exe restarts
                    ' Clearing these makes UpdateButtons call AddThumbButtons again and makes the
                    ' next thumbnail paint a full redraw.
                    _taskbarButtonsAdded = False
                    _modifiedNowPlayingTs = -1
                End If
                ' The handle is read from the active form at this moment, and every later DWM and
                ' button call uses it.
                _mainWindowRef = Program.GetActiveForm().Handle
                SetIconicRepresentation(SettingsHub.ThumbPlayerSettings.TaskbarPreview)
                RebuildButtons()
                Return
            End If
        ElseIf _disabled Then
            ' These cases run only after initialization; each is wrapped so an exception never
            ' leaves ProcessMessage.
            Select Case msg.Msg
                Case WMCommand
                    Try
                        Dim wparam = msg.WParam
                        ' Low 32 bits of wParam: the high word is the notification code and the
                        ' low word the button id. For example, &H18000002 gives code &H1800 and id
                        ' 2, which clicks the third button in the list.
                        Dim id = CUInt(wparam.ToInt64() And &HFFFFFFFFL)
                        Dim notificationCode = id >> 16
                        If notificationCode = ThbnClicked Then
                            ' this is a button click
                            _addedTaskbarButtonList(CInt(id) And 65535).RaiseClick()
                        End If
                    Catch
                    End Try

                Case WMDwmSendIconicThumbnail
                    Try
                        ' Set the size (packed into LParam)
                        Dim lparam = msg.LParam.ToInt32()
                        ' Width is in the high word and height in the low word, so an LParam of
                        ' &H00C80078 gives 200 by 120. RefreshTaskbarBitmap then repaints at that
                        ' size.
                        _trackInfoImageSize = New Size(lparam >> 16, msg.LParam.ToInt32() And &HFFFF)
                        ' Alter the bitmap
                        RefreshTaskbarBitmap()
                        ' If DWM rejects the bitmap with a nonzero HRESULT, iconic representation
                        ' is switched off for the window.
                        If _trackInfoImage.IsValid() AndAlso DwmSetIconicThumbnail(_mainWindowRef, _trackInfoImage.Handle, 0UI) <> 0 Then
                            SetIconicRepresentation(False)
                        End If
                    Catch
                    End Try

                Case WMDwmSendIconicLivePreviewBitmap
                    Try
                        ' Capture is skipped while minimized, so PaintHelper draws whatever it
                        ' holds from an earlier capture.
                        If Program.GetActiveForm().WindowState <> FormWindowState.Minimized Then
                            FileServices.PaintHelper.CaptureWindow(_mainWindowRef)
                        End If
                        Dim hbitmap As FileServices.AlbumArtRenderer
                        ' Copies the captured image into a premultiplied 32-bit ARGB bitmap,
                        ' converts it to a native bitmap, and releases that bitmap right after DWM
                        ' has been given it.
                        Using preview As New Bitmap(FileServices.PaintHelper.GetSize().Width, FileServices.PaintHelper.GetSize().Height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                            Using g = Graphics.FromImage(preview)
                                FileServices.PaintHelper.Draw(g, New Point(0, 0), New Rectangle())
                            End Using
                            hbitmap = New FileServices.AlbumArtRenderer(preview)
                        End Using
                        DwmSetIconicLivePreviewBitmap(_mainWindowRef, hbitmap.Handle, IntPtr.Zero, 0)
                        hbitmap.Release()
                    Catch
                    End Try

                Case WMMouseWheel
                    Try
                        Dim pos = Control.MousePosition
                        Dim workingArea = Screen.GetWorkingArea(pos)

                        ' Wheel messages change volume only when the cursor is outside the working
                        ' area of its screen, such as over the taskbar.
                        If Not workingArea.Contains(pos) Then
                            Dim wparam = msg.WParam
                            ' Arithmetic shifts take the signed high word of the low 32 bits,
                            ' which is the wheel delta. wParam &HFF880000 gives -120, so volume
                            ' goes down; positive deltas raise it.
                            If CInt((wparam.ToInt64() << 32) >> 48) < 0 Then
                                Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.PlaybackVolumeDown, Nothing, Nothing)
                            Else
                                Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.PlaybackVolumeUp, Nothing, Nothing)
                            End If
                        End If
                    Catch
                    End Try
            End Select
        End If
    End Sub

    ''' <summary>
    ''' True while the last applied progress value is 100, as during the flash armed by
    ''' ScheduleProgressReset.
    ''' </summary>
    Public Shared Function IsProgressComplete() As Boolean
        Return _prog = 100
    End Function

    ''' <summary>
    ''' Writes a 4-byte BOOL into unmanaged memory and applies it to both iconic attributes before
    ''' freeing it. Enabling makes DWM request thumbnail and preview bitmaps from this code.
    ''' </summary>
    Public Shared Sub SetIconicRepresentation(enabled As Boolean)
        Dim value As IntPtr = Marshal.AllocHGlobal(4)
        Marshal.WriteInt32(value, If(enabled, 1, 0))
        DwmSetWindowAttribute(_mainWindowRef, dwmwaHasIconicBitmap, value, 4UI)
        DwmSetWindowAttribute(_mainWindowRef, dwmwaForceIconicRepresentation, value, 4UI)
        Marshal.FreeHGlobal(value)
    End Sub

    Public Shared Sub SetProgressValue(progress As Integer)
        ' Ignored before initialization or when unchanged. The indicator is shown only when
        ' ThemeMode is Always, or WhenIdle while the player is inactive.
        If _disabled AndAlso progress <> _prog Then
            If AppEnvironment.ThemeMode = ProgressDisplayMode.Always OrElse (AppEnvironment.ThemeMode = ProgressDisplayMode.WhenIdle AndAlso Not PlaybackService.IsPlayerActive()) Then
                Try
                    ' Stored before the COM calls, so a failed call is not retried for the same
                    ' value. -1 clears the indicator; other values are shown out of 100.
                    _prog = progress
                    If progress = -1 Then
                        SetProgressState(TaskbarProgressState.NoProgress)
                    Else
                        SetProgressState(TaskbarProgressState.Normal)
                        _taskbarList3.SetProgressValue(Program.GetActiveForm().Handle, CUInt(progress), 100UL)
                    End If
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows a full bar, in the error state unless force is set, then arms the timer that clears
    ''' it. The delay is 500 ms normally, or 3000 ms when the window is also flashed.
    ''' </summary>
    Public Shared Sub ScheduleProgressReset(force As Boolean, useFlashWindowEx As Boolean)
        If _disabled Then
            If AppEnvironment.ThemeMode = ProgressDisplayMode.Always OrElse (AppEnvironment.ThemeMode = ProgressDisplayMode.WhenIdle AndAlso Not PlaybackService.IsPlayerActive()) Then
                Try
                    SetProgressValue(100)
                    If Not force Then
                        SetProgressState(TaskbarProgressState.Error)
                    End If
                    Dim stopFlashMs As Integer
                    If Not useFlashWindowEx Then
                        stopFlashMs = 500
                    Else
                        stopFlashMs = 3000
                        FileServices.FlashWindow(Program.GetActiveForm().Handle)
                    End If
                    ' The threading timer calls back on a pool thread, so the current context is
                    ' kept for StopTaskbarProgressFlash to post the reset to.
                    _progFlashContext = System.Threading.SynchronizationContext.Current
                    ' A single timer is reused; re-arming a pending one moves its due time out.
                    If _progFlashTimer Is Nothing Then
                        _progFlashTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf StopTaskbarProgressFlash), Nothing, stopFlashMs, System.Threading.Timeout.Infinite)
                    Else
                        _progFlashTimer.Change(stopFlashMs, System.Threading.Timeout.Infinite)
                    End If
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on a timer thread; with no captured context, SetProgressValue(-1) runs on that thread
    ''' directly.
    ''' </summary>
    Private Shared Sub StopTaskbarProgressFlash(state As Object)
        Dim context As System.Threading.SynchronizationContext = _progFlashContext
        If context IsNot Nothing Then
            context.Post(Sub(s As Object) SetProgressValue(-1), Nothing)
        Else
            SetProgressValue(-1)
        End If
    End Sub

    Private Shared Sub SetProgressState(state As TaskbarProgressState)
        ' The cache is updated before the COM call, so a failed call is not repeated for the same
        ' state.
        If _disabled AndAlso state <> _progressState Then
            _progressState = state
            Try
                _taskbarList3.SetProgressState(Program.GetActiveForm().Handle, state)
            Catch
            End Try
        End If
    End Sub

    Public Shared Sub OnMiniModeChanged()
        ' Only a change of ShowArtworkOnly needs action: the stored sort key is reset so the next
        ' thumbnail request redraws fully in the new layout.
        If SettingsHub.ThumbPlayerSettings.ShowArtworkOnly <> _lastShowArtworkOnly Then
            _modifiedNowPlayingTs = -1
            _lastShowArtworkOnly = SettingsHub.ThumbPlayerSettings.ShowArtworkOnly
            RefreshIconicBitmaps()
        End If
    End Sub

    ''' <summary>
    ''' DWM then sends the thumbnail message again, which ProcessMessage answers through
    ''' RefreshTaskbarBitmap.
    ''' </summary>
    Public Shared Sub RefreshIconicBitmaps()
        DwmInvalidateIconicBitmaps(_mainWindowRef)
    End Sub

    ''' <summary>
    ''' A full redraw happens when the track is a stream or its sort key or rating differs from the
    ''' last paint. Otherwise, in the detailed layout, only the time and bar are redrawn when the
    ''' whole second changed, and the rest of the bitmap is left as it was.
    ''' </summary>
    Private Shared Sub RefreshTaskbarBitmap()
        ' First-call setup: both fonts, plus one TintImage call on the star image.
        If _progressTextFont Is Nothing Then
            Dim family As FontFamily = SystemFonts.MessageBoxFont.FontFamily
            _titleFont = New Font(family, 8.25F, FontStyle.Bold, GraphicsUnit.Point)
            _progressTextFont = New Font(family, 6.5F, FontStyle.Regular, GraphicsUnit.Point)
            ImageLoader.TintImage(IconResources.RatingStarImage, BarImageRenderer.SkinColors.Skin.Panel.Colors.BlendForeColor(0.7))
        End If
        ' Buttons are refreshed on every thumbnail request; the event handlers skip UpdateButtons
        ' while TaskbarPreview is on and rely on this path instead.
        UpdateButtons()
        ' The requested size is used as-is unless ShowArtworkOnly is on and OsFamily is below 4;
        ' then the bitmap is square from the height, so 200 by 120 becomes 120 by 120.
        Dim previewSize As Size = If(Not SettingsHub.ThumbPlayerSettings.ShowArtworkOnly OrElse CInt(AppEnvironment.OsFamily) >= 4, _trackInfoImageSize, New Size(_trackInfoImageSize.Height, _trackInfoImageSize.Height))
        ' A new size replaces the bitmap and forces a full redraw, since the new bitmap starts
        ' blank.
        If _trackInfoImage.GetSize() <> previewSize Then
            _trackInfoImage.Release()
            _modifiedNowPlayingTs = -1
            _trackInfoImage = New FileServices.AlbumArtRenderer(New Bitmap(previewSize.Width, previewSize.Height))
        End If
        _trackInfoImage.Paint(
            Sub(g As Graphics)
                Dim track As MediaFile
                Using brush As New SolidBrush(BarImageRenderer.SkinColors.Skin.Panel.Colors.ForeColor)
                    track = PlaybackService.GetCurrentTrack()
                    ' With no track, the lambda draws centred localized text on the panel
                    ' background and records 0 as the sort key.
                    If track Is Nothing Then
                        _modifiedNowPlayingTs = 0
                        g.Clear(BarImageRenderer.SkinColors.Skin.Panel.Colors.BackColor)
                        Using centerFormat As New StringFormat()
                            centerFormat.LineAlignment = StringAlignment.Center
                            centerFormat.Alignment = StringAlignment.Center
                            g.DrawString(Localiser.GetText("Main.msg.M-MMaP", "MusicBee - Music Manager and Player"), Fonts.BaseFont, brush, New Rectangle(DisplayScale.ScaleTable(20), DisplayScale.ScaleTable(30), previewSize.Width - DisplayScale.ScaleTable(40), DisplayScale.LineHeight * 3), centerFormat)
                            ' Leaves the paint lambda early, so the position and rating are not
                            ' recorded.
                            Return
                        End Using
                    End If
                    Dim position As PlaybackTime = PlaybackService.GetPlaybackTime()
                    If track.IsStream() OrElse track.GetSortKey() <> _modifiedNowPlayingTs OrElse track.GetRating() <> _modifiedTrackInfoState Then
                        Dim artSize As Integer
                        Dim lines As String()
                        Dim textLeft, textTop, textWidth As Integer
                        Dim artwork As FileServices.ImageCodec = ArtworkService2.ArtworkRetriever.GetArtwork()
                        ' Artwork-only layout: black background with artwork sized to the height,
                        ' 2 pixels less when OsFamily is 4 or more.
                        If SettingsHub.ThumbPlayerSettings.ShowArtworkOnly Then
                            g.Clear(Color.Black)
                            ArtworkIcons.DrawSquareArtwork(g, artwork, If(CInt(AppEnvironment.OsFamily) < 4, previewSize.Height, previewSize.Height - 2), New Point(0, 0), previewSize)
                        Else
                            g.Clear(BarImageRenderer.SkinColors.Skin.Panel.Colors.BackColor)
                            ' The artwork side is the requested height minus ScaleTable(25),
                            ' capped at ScaleTable(70). With those giving 25 and 70, a 120-pixel
                            ' height gives 95, which is capped to 70.
                            artSize = _trackInfoImageSize.Height - DisplayScale.ScaleTable(25)
                            If artSize > DisplayScale.ScaleTable(70) Then
                                artSize = DisplayScale.ScaleTable(70)
                            End If
                            Dim starPos As Point
                            Dim fullStars As Integer
                            Dim artworkSize As Size = ArtworkIcons.DrawSquareArtwork(g, artwork, artSize, New Point(DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(3)), New Size()).Size
                            ' The bar is inset ScaleTable(4) on both sides, sits ScaleTable(6)
                            ' above the bottom edge, and is ScaleTable(3) high.
                            _progressBarRect = New Rectangle(DisplayScale.ScaleTable(4), _trackInfoImage.GetHeight() - DisplayScale.ScaleTable(6), _trackInfoImage.GetWidth() - DisplayScale.ScaleTable(8), DisplayScale.ScaleTable(3))
                            DrawProgress(g, brush, position)
                            If SettingsHub.ThumbPlayerSettings.ShowRatingButtons Then
                                ' One star per 20 rating points: 70 gives 3 full stars plus a
                                ' fourth clipped to half width, and -1 gives none because integer
                                ' division truncates toward zero.
                                fullStars = track.GetRating() \ 20
                                Dim starCount As Integer = (track.GetRating() + 19) \ 20
                                ' Stars sit just above the progress bar.
                                starPos = New Point(DisplayScale.ScaleTable(4), _progressBarRect.Top - DisplayScale.ScaleTable(2) - IconResources.RatingStarImage.Height)
                                For star As Integer = 1 To starCount
                                    If star <= fullStars Then
                                        g.DrawImage(IconResources.RatingStarImage, starPos)
                                    Else
                                        g.DrawImageUnscaledAndClipped(IconResources.RatingStarImage, New Rectangle(starPos, New Size(IconResources.RatingStarImage.Width \ 2, IconResources.RatingStarImage.Width)))
                                    End If
                                    starPos.X = starPos.X + IconResources.RatingStarImage.Width
                                Next
                            End If
                            ' Indexes 0 to 2 are read, so GetDisplayLines must return at least
                            ' three entries. The first line uses the bold title font; the next two
                            ' are dimmed and use the small font.
                            lines = track.GetDisplayLines()
                            Using lineFormat As New StringFormat()
                                lineFormat.LineAlignment = StringAlignment.Center
                                lineFormat.Alignment = StringAlignment.Near
                                textLeft = artworkSize.Width + DisplayScale.ScaleTable(6)
                                textTop = DisplayScale.ScaleTable(4)
                                textWidth = _trackInfoImage.GetWidth() - artworkSize.Width - DisplayScale.ScaleTable(7)
                                g.DrawString(lines(0), _titleFont, brush, New Rectangle(textLeft - 1, textTop, textWidth + 1, _titleFont.Height))
                                textTop += _titleFont.Height + 1
                                brush.Color = BarImageRenderer.SkinColors.Skin.Panel.Colors.BlendForeColor(0.65)
                                g.DrawString(lines(1), _progressTextFont, brush, New Rectangle(textLeft, textTop, textWidth, _progressTextFont.Height), lineFormat)
                                textTop += _progressTextFont.Height + 2
                                g.DrawString(lines(2), _progressTextFont, brush, New Rectangle(textLeft, textTop, textWidth, _progressTextFont.Height), lineFormat)
                            End Using
                        End If
                    ElseIf Not SettingsHub.ThumbPlayerSettings.ShowArtworkOnly AndAlso position.WholeSeconds() <> _lastTrackInfoTime.WholeSeconds() Then
                        ' Partial repaint over the existing bitmap: only the time text and bar
                        ' change.
                        DrawProgress(g, brush, position)
                    End If
                    ' Recorded for the comparisons in this method and in OnPlayPositionRefresh.
                    _lastTrackInfoTime = position
                    _modifiedTrackInfoState = track.GetRating()
                    _modifiedNowPlayingTs = track.GetSortKey()
                End Using
            End Sub)
    End Sub

    ''' <summary>
    ''' Reads the current track's duration, so it runs only after RefreshTaskbarBitmap has checked
    ''' that a track exists.
    ''' </summary>
    Private Shared Sub DrawProgress(g As Graphics, textBrush As SolidBrush, position As PlaybackTime)
        Dim trackLength As Duration
        Dim fraction As Double
        Dim text As String
        ' The right-aligned text box sits in the bottom-right corner just above the bar. It is
        ' filled with the background first, so a partial repaint erases the previous time.
        Dim textRect As New Rectangle(_trackInfoImage.GetWidth() - DisplayScale.ScaleTable(82), _trackInfoImage.GetHeight() - DisplayScale.ScaleTable(8) - _progressTextFont.Height, DisplayScale.ScaleTable(78), _progressTextFont.Height)
        trackLength = PlaybackService.GetCurrentTrack().GetDurationValue()
        ' If playback runs past the stated duration, the length is raised to the position so the
        ' remaining time bottoms out at zero.
        If position._milliseconds > trackLength.Milliseconds Then
            trackLength.Milliseconds = position._milliseconds
        End If
        ' At 1:30 of a 3:00 track, remaining mode shows the position, " / -" and 1:30; otherwise
        ' it shows the position, " / " and the total.
        If Settings.PlayerShowRemaining Then
            text = position.ToString() & " / -" & Duration.Format(CLng(trackLength.Milliseconds - position._milliseconds), TimeFormat.Normal)
        Else
            text = position.ToString() & " / " & trackLength.ToString()
        End If
        Using barBrush As New SolidBrush(BarImageRenderer.SkinColors.Skin.Panel.Colors.BackColor)
            g.FillRectangle(barBrush, textRect)
            Using textFormat As New StringFormat()
                textFormat.LineAlignment = StringAlignment.Center
                textFormat.Alignment = StringAlignment.Far
                g.DrawString(text, _progressTextFont, textBrush, textRect, textFormat)
            End Using
            barBrush.Color = BarImageRenderer.SkinColors.Skin.Panel.Colors.BlendForeColor(0.1)
            g.FillRectangle(barBrush, _progressBarRect)
            ' A zero length shows a full bar; otherwise the fraction is clamped to 1. At 90,000 of
            ' 180,000 ms, the fill covers half the bar's width.
            fraction = If(trackLength.Milliseconds = 0, 1.0, position._milliseconds / trackLength.Milliseconds)
            If fraction > 1.0 Then
                fraction = 1.0
            End If
            barBrush.Color = BarImageRenderer.SkinColors.Skin.Panel.Colors.BlendForeColor(0.6)
            g.FillRectangle(barBrush, New Rectangle(_progressBarRect.Left, _progressBarRect.Top, CInt(_progressBarRect.Width * fraction), _progressBarRect.Height))
        End Using
    End Sub

    ''' <summary>
    ''' Slot order: previous, play/pause, next, then stop, the two rating buttons, love, mute, the
    ''' two volume buttons and shuffle, each as enabled. Only the first seven reach the taskbar.
    ''' </summary>
    Public Shared Sub RebuildButtons()
        ' Cleared first so list indexes match the slot ids UpdateButtons assigns.
        _addedTaskbarButtonList.Clear()
        _addedTaskbarButtonList.AddRange(New ThumbButton() {_cmdPrevious, _cmdPlayPause, _cmdNext})
        If SettingsHub.ThumbPlayerSettings.ShowStopButton Then
            _addedTaskbarButtonList.Add(_cmdStop)
        End If
        If SettingsHub.ThumbPlayerSettings.ShowRatingButtons Then
            _addedTaskbarButtonList.AddRange(New ThumbButton() {_cmdMinusRating, _cmdPlusRating})
        End If
        If SettingsHub.ThumbPlayerSettings.ShowLastFmLoveButton Then
            _addedTaskbarButtonList.Add(_cmdLoveLastFM)
        End If
        If SettingsHub.ThumbPlayerSettings.ShowMuteButton Then
            _addedTaskbarButtonList.Add(_cmdMuteVol)
        End If
        If SettingsHub.ThumbPlayerSettings.ShowVolumeButtons Then
            _addedTaskbarButtonList.AddRange(New ThumbButton() {_cmdMinusVol, _cmdPlusVol})
        End If
        If SettingsHub.ThumbPlayerSettings.ShowShuffleButton Then
            _addedTaskbarButtonList.Add(_cmdShuffle)
        End If
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Refreshes each button's state and pushes all seven slots; does nothing until a window handle
    ''' is stored.
    ''' </summary>
    Private Shared Sub UpdateButtons()
        If _mainWindowRef <> IntPtr.Zero Then
            Dim track As MediaFile = PlaybackService.GetCurrentTrack()
            ' Without a track, play/pause shows Play and is disabled.
            If track Is Nothing Then
                _cmdPlayPause.Icon = IconResources.PlayIcon
                _cmdPlayPause.SetEnabled(False)
                _cmdPlayPause.Tooltip = Localiser.GetText("Main.help.Play", "Play")
            Else
                If PlaybackService.CurrentPlayState <> PlayState.Playing Then
                    _cmdPlayPause.Icon = IconResources.PlayIcon
                    _cmdPlayPause.Tooltip = Localiser.GetText("Main.help.Play", "Play")
                Else
                    _cmdPlayPause.Icon = IconResources.PlayPauseIcon
                    _cmdPlayPause.Tooltip = Localiser.GetText("Main.help.Pause", "Pause")
                End If
                _cmdPlayPause.SetEnabled(True)
            End If
            ' Previous, stop and next are enabled from queue and player state, with or without a
            ' track.
            _cmdPrevious.SetEnabled(NowPlayingQueue.HasPrevious())
            _cmdStop.SetEnabled(PlaybackService.IsPlayerActive())
            _cmdNext.SetEnabled(NowPlayingQueue.HasNext())
            If track Is Nothing Then
                _cmdLoveLastFM.Icon = IconResources.LastFmNotLoveThemedIcon
                _cmdLoveLastFM.SetEnabled(False)
                _cmdLoveLastFM.Tooltip = Localiser.GetText("Main.help.Loonla", "Love on last.fm")
            Else
                ' The love button shows the loved icon only when the love/ban tag holds "L".
                If track.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan) = "L" Then
                    _cmdLoveLastFM.Icon = IconResources.LastFmLoveThemedIcon
                    _cmdLoveLastFM.Tooltip = Localiser.GetText("Main.help.Tilol", "Track is loved on last.fm")
                Else
                    _cmdLoveLastFM.Icon = IconResources.LastFmNotLoveThemedIcon
                    _cmdLoveLastFM.Tooltip = Localiser.GetText("Main.help.Loonla", "Love on last.fm")
                End If
                _cmdLoveLastFM.SetEnabled(True)
            End If
            If PlaybackService.IsMuted() Then
                _cmdMuteVol.Icon = IconResources.PlayVolumeMuteOffIcon
                _cmdMuteVol.Tooltip = Localiser.GetText("Main.help.EnaVol", "Enable Volume")
            Else
                _cmdMuteVol.Icon = IconResources.PlayVolumeMuteOnIcon
                _cmdMuteVol.Tooltip = Localiser.GetText("Main.help.MuteVol", "Mute Volume")
            End If
            _cmdMinusVol.Tooltip = String.Format(Localiser.GetText("Main.help.Svdf", "Set volume down from {0}%"), CInt(PlaybackService.GetVolume() * 100.0).ToString())
            _cmdPlusVol.Tooltip = String.Format(Localiser.GetText("Main.help.Svuf", "Set volume up from {0}%"), CInt(PlaybackService.GetVolume() * 100.0).ToString())
            If AppSettings.NowPlayingSettings.ShuffleEnabled Then
                _cmdShuffle.Icon = IconResources.PlayShuffleOnIcon
                _cmdShuffle.Tooltip = Localiser.GetText("Main.help.Sh(o", "Shuffle (on)")
            Else
                _cmdShuffle.Icon = IconResources.PlayShuffleOffIcon
                _cmdShuffle.Tooltip = Localiser.GetText("Main.help.Sh(o.2", "Shuffle (off)")
            End If
            Dim button As ThumbButton
            ' Each slot's id is its index, matching the lookup in ProcessMessage; slots past the
            ' list's end set only the Hidden flag.
            For index As Integer = 0 To 6
                Dim data As New ThumbButtonData()
                data.Id = CUInt(index)
                data.Mask = ThumbButtonMask.Flags
                data.Flags = ThumbButtonFlags.Hidden
                If index < _addedTaskbarButtonList.Count Then
                    button = _addedTaskbarButtonList(index)
                    ' Filled slots send the icon, the tooltip and the button's own enabled and
                    ' hidden flags.
                    data.Mask = ThumbButtonMask.Icon Or ThumbButtonMask.Tooltip Or ThumbButtonMask.Flags
                    data.IconHandle = button.Icon.Handle
                    data.Tip = button.Tooltip
                    data.Flags = button.GetFlags()
                End If
                _buttons(index) = data
            Next
            Try
                ' Add once, then update. If the add throws, the flag stays False and the next call
                ' tries adding again.
                If Not _taskbarButtonsAdded Then
                    _taskbarList3.AddThumbButtons(_mainWindowRef, 7UI, _buttons)
                    _taskbarButtonsAdded = True
                Else
                    _taskbarList3.UpdateThumbButtons(_mainWindowRef, 7UI, _buttons)
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Any COM failure abandons the rebuild without a message.
    ''' </summary>
    Public Shared Sub RebuildJumpList()
        Dim items As List(Of JumpListItem)
        Dim collection As IObjectArray
        Try
            items = New List(Of JumpListItem)
            ' Compact open offers main and mini; mini open offers main and compact; otherwise mini
            ' and compact. The three playback tasks follow in every case.
            If Program.CompactPlayerForm IsNot Nothing Then
                items.Add(_centerItemPlayerSwitches)
                items.Add(_centerItemPlayerSwitchMini)
            ElseIf Program.MiniPlayerForm IsNot Nothing Then
                items.Add(_centerItemPlayerSwitches)
                items.Add(_centerItemPlayerSwitchCompact)
            Else
                items.Add(_centerItemPlayerSwitchMini)
                items.Add(_centerItemPlayerSwitchCompact)
            End If
            items.Add(_centerItemPlay)
            items.Add(_centerItemAutoDj)
            items.Add(_centerItemPlayLibraryShuffled)
            ' BeginList has to precede the task additions and CommitList has to follow them; 5 is
            ' passed as the minimum slot value.
            _destinationList.BeginList(5UI, MUSICBEE_JUMP_CENTER_GUID, Nothing)
            ' Each item's shell link goes into a new collection, which is handed over as the user
            ' tasks.
            collection = CType(New ObjectCollectionClass(), IObjectArray)
            For Each item As JumpListItem In items
                collection.AddObject(item.ShellLink)
            Next
            _destinationList.AddUserTasks(CType(collection, IObjectCollection))
            _destinationList.CommitList()
        Catch
        End Try
    End Sub

    Private Shared Sub OnQueueChanged()
        ' Skipped while TaskbarPreview is on; the buttons are then refreshed on the next thumbnail
        ' request through RefreshTaskbarBitmap.
        If Not SettingsHub.ThumbPlayerSettings.TaskbarPreview Then
            UpdateButtons()
        End If
    End Sub

    Private Shared Sub OnPlayStateChanged(oldState As PlayState, newState As PlayState)
        If Not SettingsHub.ThumbPlayerSettings.TaskbarPreview Then
            UpdateButtons()
        End If
        ' Invalidation happens either way, so the thumbnail repaints for the new state.
        DwmInvalidateIconicBitmaps(_mainWindowRef)
    End Sub

    ''' <summary>
    ''' Registered for both track changes and tag changes.
    ''' </summary>
    Private Shared Sub OnTrackChanged(track As MediaFile)
        If Not SettingsHub.ThumbPlayerSettings.TaskbarPreview Then
            UpdateButtons()
        End If
        DwmInvalidateIconicBitmaps(_mainWindowRef)
    End Sub

    Private Shared Sub OnPlayPositionRefresh()
        ' Invalidates only when the whole second differs from the last painted position, so the
        ' thumbnail repaints about once per second of playback.
        If PlaybackService.GetPlayPosition().WholeSeconds() <> _lastTrackInfoTime.WholeSeconds() Then
            DwmInvalidateIconicBitmaps(_mainWindowRef)
        End If
    End Sub

    Private Shared Sub OnDisplayInvalidated()
        DwmInvalidateIconicBitmaps(_mainWindowRef)
    End Sub

    Private Shared Sub PreviousTrack(sender As Object, e As EventArgs)
        ' Each transport handler sets PlaybackIntended before acting on the queue.
        NowPlayingQueue.PlaybackIntended = True
        NowPlayingQueue.PlayPrevious()
    End Sub

    Private Shared Sub PlayPause(sender As Object, e As EventArgs)
        ' Playback is intended when it was not playing, because the toggle will then resume it.
        NowPlayingQueue.PlaybackIntended = Not (PlaybackService.CurrentPlayState = PlayState.Playing)
        NowPlayingQueue.TogglePause()
    End Sub

    Private Shared Sub [Stop](sender As Object, e As EventArgs)
        NowPlayingQueue.PlaybackIntended = False
        NowPlayingQueue.PrepareStop(False)
    End Sub

    Private Shared Sub NextTrack(sender As Object, e As EventArgs)
        NowPlayingQueue.PlaybackIntended = True
        NowPlayingQueue.PlayNext()
    End Sub

    Private Shared Sub SettingsChangeRatingMinus(sender As Object, e As EventArgs)
        ChangeRating(-1)
    End Sub

    Private Shared Sub SettingsChangeRatingPlus(sender As Object, e As EventArgs)
        ChangeRating(1)
    End Sub

    ''' <summary>
    ''' Steps the 0-100 rating by 20, or by 10 when half ratings are allowed. Results at or below 0
    ''' become -1, and results above 100 become 100. So 10 minus 10 gives 0, stored as -1, and -1
    ''' plus 10 gives 10.
    ''' </summary>
    Private Shared Sub ChangeRating(direction As Integer)
        Dim track As MediaFile = PlaybackService.GetCurrentTrack()
        If track IsNot Nothing Then
            Dim rating As Integer = track.GetRating()
            ' Negative ratings count as 0 before stepping.
            If rating < 0 Then
                rating = 0
            End If
            If TagSettings.TagWriteSettings.DisableHalfRatings Then
                rating += 20 * direction
            Else
                rating += 10 * direction
            End If
            If rating <= 0 Then
                rating = -1
            ElseIf rating > 100 Then
                rating = 100
            End If
            ' Saves the rating and invalidates the thumbnail so the stars repaint. It then reports
            ' the rating tag change for this one track.
            TrackLibrary.SetRating(track, rating)
            RefreshIconicBitmaps()
            Program.UpdateTracks(New MediaFile() {track}, MusicBee.Media.TagCode.Rating, False)
        End If
    End Sub

    Private Shared Sub ToggleLoveOnLastFM(sender As Object, e As EventArgs)
        Dim track As MediaFile = PlaybackService.GetCurrentTrack()
        If track IsNot Nothing Then
            ' A banned track ("B") toggles the ban; with no love/ban value, holding Shift bans;
            ' every other case toggles love.
            If track.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan) = "B" OrElse (Not track.HasTagValue(MusicBee.Media.TagCode.RatingLoveBan) AndAlso Control.ModifierKeys = Keys.Shift) Then
                Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.RatingNowPlayingToggleBan, Nothing, Nothing)
            Else
                Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.RatingNowPlayingToggleLove, Nothing, Nothing)
            End If
            RefreshIconicBitmaps()
        End If
    End Sub

    Private Shared Sub VolumeMinus(sender As Object, e As EventArgs)
        ' Invalidation makes the next thumbnail request rebuild the volume tooltips from the new
        ' level.
        Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.PlaybackVolumeDown, Nothing, Nothing)
        RefreshIconicBitmaps()
    End Sub

    Private Shared Sub VolumePlus(sender As Object, e As EventArgs)
        Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.PlaybackVolumeUp, Nothing, Nothing)
        RefreshIconicBitmaps()
    End Sub

    Private Shared Sub VolumeMute(sender As Object, e As EventArgs)
        Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.PlaybackVolumeMute, Nothing, Nothing)
    End Sub

    Private Shared Sub ToggleShuffle(sender As Object, e As EventArgs)
        ' The icon and tooltip change at once; invalidation then makes the next thumbnail request
        ' push them to the taskbar.
        Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.GeneralToggleShuffle, Nothing, Nothing)
        If AppSettings.NowPlayingSettings.ShuffleEnabled Then
            _cmdShuffle.Icon = IconResources.PlayShuffleOnIcon
            _cmdShuffle.Tooltip = Localiser.GetText("Main.help.Sh(o", "Shuffle (on)")
        Else
            _cmdShuffle.Icon = IconResources.PlayShuffleOffIcon
            _cmdShuffle.Tooltip = Localiser.GetText("Main.help.Sh(o.2", "Shuffle (off)")
        End If
        RefreshIconicBitmaps()
    End Sub

    ''' <summary>
    ''' Flags start at zero, so a new button is enabled and visible; the click handler is bound in
    ''' the constructor.
    ''' </summary>
    Private NotInheritable Class ThumbButton
        Public Event Click As EventHandler
        Public Icon As System.Drawing.Icon
        Public Tooltip As String
        Private _flags As ThumbButtonFlags

        Public Sub New(image As System.Drawing.Icon, text As String, handler As EventHandler)
            Icon = image
            Tooltip = text
            AddHandler Click, handler
        End Sub

        Public Function GetFlags() As ThumbButtonFlags
            Return _flags
        End Function

        Public Function IsEnabled() As Boolean
            Return (_flags And ThumbButtonFlags.Disabled) = 0
        End Function

        ''' <summary>
        ''' Sets or clears only the Disabled bit, leaving Hidden untouched.
        ''' </summary>
        Public Sub SetEnabled(enabled As Boolean)
            If Not enabled Then
                _flags = _flags Or ThumbButtonFlags.Disabled
            Else
                _flags = _flags And Not ThumbButtonFlags.Disabled
            End If
        End Sub

        Public Function IsVisible() As Boolean
            Return (_flags And ThumbButtonFlags.Hidden) = 0
        End Function

        Public Sub SetVisible(visible As Boolean)
            If Not visible Then
                _flags = _flags Or ThumbButtonFlags.Hidden
            Else
                _flags = _flags And Not ThumbButtonFlags.Hidden
            End If
        End Sub

        ''' <summary>
        ''' Called from ProcessMessage when WM_COMMAND reports a click on this button's slot.
        ''' </summary>
        Public Sub RaiseClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' A jump list task: a shell link to the given path and arguments, with its title in the link's
    ''' property store and an optional icon from the resource library.
    ''' </summary>
    Private NotInheritable Class JumpListItem
        Public ReadOnly ShellLink As IShellLinkNative

        Public Sub New(title As String, path As FilePath2, arguments As String, iconIndex As Integer)
            ShellLink = CType(New ShellLinkClass(), IShellLinkNative)
            If arguments IsNot Nothing Then
                ShellLink.SetArguments(arguments)
            End If
            ' The title goes through the property store under the key built below. Commit stores
            ' it, and Clear releases the string held in the PropVariant.
            Dim store As FileServices.IPropertyStore = CType(ShellLink, FileServices.IPropertyStore)
            Dim value As New FileServices.PropVariant()
            value.SetString(title)
            Dim key As New FileServices.PropertyKey(New Guid("F29F85E0-4FF9-1068-AB91-08002B27B3D9"), 2UI)
            store.SetValue(key, value)
            value.Clear()
            store.Commit()
            ShellLink.SetPath(CStr(path))
            ' -1 leaves the link without an icon; other indexes point into the resource library
            ' resolved from the application folder.
            If iconIndex <> -1 Then
                ShellLink.SetIconLocation(CStr(TempFiles.ResolveFile(CType(AppEnvironment.ApplicationFolder, FolderPath), "MusicBeeIconResources.dll")), iconIndex)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' ComImport interfaces bind methods to vtable slots by declaration order, so members must keep
    ''' their order and stay declared even when not called.
    ''' </summary>
    <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("6332DEBF-87B5-4670-90C0-5E57B408A49E")>
    Private Interface ICustomDestinationList
        Sub SetAppId(<MarshalAs(UnmanagedType.LPWStr)> appId As String)
        Sub BeginList(ByRef minSlots As UInteger, ByRef riid As Guid, <Out, MarshalAs(UnmanagedType.Interface)> ByRef removedItems As Object)
        Sub AppendCategory(<MarshalAs(UnmanagedType.LPWStr)> category As String, <MarshalAs(UnmanagedType.Interface)> items As IObjectCollection)
        Sub SetMinSlots(<MarshalAs(UnmanagedType.I4)> slots As Integer)
        Sub AddUserTasks(<MarshalAs(UnmanagedType.Interface)> tasks As IObjectCollection)
        Sub CommitList()
        Sub GetRemovedDestinations(ByRef riid As Guid, <Out, MarshalAs(UnmanagedType.Interface)> ByRef removedItems As Object)
        Sub DeleteList(<MarshalAs(UnmanagedType.LPWStr)> appId As String)
        Sub AbortList()
    End Interface

    ''' <summary>
    ''' PreserveSig methods discard failure HRESULTs; the others throw COMException, which every
    ''' caller here catches.
    ''' </summary>
    <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("ea1afb91-9e28-4b86-90e9-9e9f8a5eefaf")>
    Private Interface ITaskbarThumbnailHost
        <MethodImpl(MethodImplOptions.PreserveSig)>
        Sub InitializeTaskbar()
        <MethodImpl(MethodImplOptions.PreserveSig)>
        Sub RegisterTab(hwnd As IntPtr)
        <MethodImpl(MethodImplOptions.PreserveSig)>
        Sub UnregisterTab(hwnd As IntPtr)
        <MethodImpl(MethodImplOptions.PreserveSig)>
        Sub ActivateTab(hwnd As IntPtr)
        <MethodImpl(MethodImplOptions.PreserveSig)>
        Sub SetTabActive(hwnd As IntPtr)
        <MethodImpl(MethodImplOptions.PreserveSig)>
        Sub SetThumbnailVisibility(hwnd As IntPtr, <MarshalAs(UnmanagedType.Bool)> visible As Boolean)
        Sub SetProgressValue(hwnd As IntPtr, completed As ULong, total As ULong)
        Sub SetProgressState(hwnd As IntPtr, state As TaskbarProgressState)
        Sub AttachTab(hwndTab As IntPtr, hwndMdi As IntPtr)
        Sub DetachTab(hwndTab As IntPtr)
        Sub SetThumbnailTooltip(hwndTab As IntPtr, hwndMdi As IntPtr)
        Sub SetThumbnailFlags(hwndTab As IntPtr, hwndInsertBefore As IntPtr, properties As TabProperties)
        Sub AddThumbButtons(hwnd As IntPtr, count As UInteger, <MarshalAs(UnmanagedType.LPArray)> buttons As ThumbButtonData())
        Sub UpdateThumbButtons(hwnd As IntPtr, count As UInteger, <MarshalAs(UnmanagedType.LPArray)> buttons As ThumbButtonData())
        Sub SetTabImage(hwnd As IntPtr, imageList As IntPtr)
        Sub SetTabTitle(hwnd As IntPtr, icon As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> description As String)
        Sub SetWindowTitle(hwnd As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> title As String)
        Sub SetThumbnailRect(hwnd As IntPtr, ByRef clip As FileServices.NativeRect)
    End Interface

    ''' <summary>
    ''' Marshalled in declaration order as the native button structure. Tip is a fixed 260-character
    ''' inline buffer, so longer tooltips are cut.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure ThumbButtonData
        <MarshalAs(UnmanagedType.U4)>
        Public Mask As ThumbButtonMask
        Public Id As UInteger
        Public BitmapIndex As UInteger
        Public IconHandle As IntPtr
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public Tip As String
        <MarshalAs(UnmanagedType.U4)>
        Public Flags As ThumbButtonFlags
    End Structure

    ''' <summary>
    ''' Declaration order fixes the vtable slots, as for the other ComImport interfaces here.
    ''' </summary>
    <ComImport, Guid("92CA9DCD-5622-4BBA-A805-5E9F541BD8C9"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IObjectCollection
        Sub GetCount(ByRef count As UInteger)
        Sub GetAt(index As UInteger, ByRef riid As Guid, <Out, MarshalAs(UnmanagedType.Interface)> ByRef item As Object)
    End Interface

    ''' <summary>
    ''' Only SetArguments, SetPath and SetIconLocation are called, but every declaration stays to
    ''' keep the slot layout.
    ''' </summary>
    <ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("000214F9-0000-0000-C000-000000000046")>
    Private Interface IShellLinkNative
        Sub GetPath(<Out, MarshalAs(UnmanagedType.LPWStr)> file As StringBuilder, maxPath As Integer, findData As IntPtr, flags As UInteger)
        Sub GetItemIdList(ByRef idList As IntPtr)
        Sub SetItemIdList(idList As IntPtr)
        Sub GetDescription(<Out, MarshalAs(UnmanagedType.LPWStr)> description As StringBuilder, maxLength As Integer)
        Sub SetDescription(<MarshalAs(UnmanagedType.LPWStr)> description As String)
        Sub GetWorkingDirectory(<Out, MarshalAs(UnmanagedType.LPWStr)> directory As StringBuilder, maxPath As Integer)
        Sub SetWorkingDirectory(<MarshalAs(UnmanagedType.LPWStr)> directory As String)
        Sub GetArguments(<Out, MarshalAs(UnmanagedType.LPWStr)> arguments As StringBuilder, maxLength As Integer)
        Sub SetArguments(<MarshalAs(UnmanagedType.LPWStr)> arguments As String)
        Sub GetHotkey(ByRef hotkey As Short)
        Sub SetHotkey(hotkey As Short)
        Sub GetShowCommand(ByRef showCommand As UInteger)
        Sub SetShowCommand(showCommand As UInteger)
        Sub GetIconLocation(<Out, MarshalAs(UnmanagedType.LPWStr)> ByRef iconPath As StringBuilder, maxPath As Integer, ByRef iconIndex As Integer)
        Sub SetIconLocation(<MarshalAs(UnmanagedType.LPWStr)> iconPath As String, iconIndex As Integer)
        Sub SetRelativePath(<MarshalAs(UnmanagedType.LPWStr)> relativePath As String, reserved As UInteger)
        Sub Resolve(hwnd As IntPtr, flags As UInteger)
        Sub SetPath(<MarshalAs(UnmanagedType.LPWStr)> file As String)
    End Interface

    ''' <summary>
    ''' Used on the new object collection to append shell links in RebuildJumpList; GetCount and
    ''' GetAt are PreserveSig.
    ''' </summary>
    <ComImport, Guid("5632B1A4-E38A-400A-928A-D4CD63230295"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IObjectArray
        <MethodImpl(MethodImplOptions.PreserveSig)>
        Sub GetCount(ByRef count As UInteger)
        <MethodImpl(MethodImplOptions.PreserveSig)>
        Sub GetAt(index As UInteger, ByRef riid As Guid, <Out, MarshalAs(UnmanagedType.Interface)> ByRef item As Object)
        Sub AddObject(<MarshalAs(UnmanagedType.Interface)> item As Object)
        Sub AddFromCollection(<MarshalAs(UnmanagedType.Interface)> source As IObjectCollection)
        Sub RemoveAt(index As UInteger)
        Sub Clear()
    End Interface
End Class
