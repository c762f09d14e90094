''' <summary>
''' Draws an audio waveform seek bar, one or two channel rows, into an offscreen bitmap and copies
''' it onto a host control, with a playhead line and a hover tooltip that shows the time under the
''' cursor. SetTrack starts a background thread that fills the per-column peak arrays through
''' PlaybackService, redraws the whole bitmap and then, on the UI thread, invalidates the host and
''' marks the peaks ready; until then PaintBar draws only a placeholder strip, and only in block
''' mode. The UpdateProgress refresh callback, registered in the constructor, redraws only the
''' columns the playhead has passed, so each tick invalidates a narrow strip. _lockObject keeps
''' bitmap drawing and copying apart across the worker, resizes and painting, and Release
''' unregisters the callback and frees the bitmap and tooltip. TrackDescriptor and ChannelState are
''' small value holders, and ChannelState collapses alternate channel modes to their base mode.
''' </summary>
Friend NotInheritable Class WaveformSeekBar
    Public DisplayRectangle As Rectangle
    Public IsDirty As Boolean = False
    ''' <summary>
    ''' Colours peak columns at or right of the playhead and the loading and no-waveform strips; the
    ''' columns left of the playhead use the derived back colour instead.
    ''' </summary>
    Public PlayedColor As Color = Color.FromArgb(150, 200, 200, 200)
    ''' <summary>
    ''' When set, replaces the outline colour that UpdateColors would otherwise derive from
    ''' PlayedColor's brightness.
    ''' </summary>
    Public PlayedColorOverride As Color = Color.Empty
    Public UnplayedColor As Color = Color.FromArgb(235, 235, 235)
    ''' <summary>
    ''' Used as the inner-line colour left of the playhead, but only when UnplayedColor is not
    ''' empty.
    ''' </summary>
    Public UnplayedColorOverride As Color = Color.Empty
    Public UseAntiAlias As Boolean = True

    Private _parent As Control
    ''' <summary>
    ''' Number of channel rows; ResetPeaks allocates two peak arrays for any value other than 1.
    ''' </summary>
    Private _totalBarCount As Integer = 1
    Private _defaultBackColor, _barColorGradStart, _barColorGradEnd, _outlineColor As Color
    Private _heightSetting As Integer
    Private _blockMode As Boolean
    ''' <summary>
    ''' Milliseconds subtracted from the playback position so the playhead trails by the output
    ''' buffer; set by SetTrack to 30 or 300.
    ''' </summary>
    Private _outputLatency As Integer
    Private _currentChannel As MediaFile
    Private _duration As Integer
    Private _peaksReady As Boolean
    Private _stopped As Boolean = False
    Private _noWaveform As Boolean = False
    Private _peaksBroken As Boolean = False
    Private _backBuffer As Bitmap = Nothing
    Private _barHeight As Integer
    Private _peaks()() As Single = Nothing
    ''' <summary>
    ''' Second per-column array filled with _peaks by LoadPeaks; DrawFullDisplay divides by it to
    ''' size each column's inner line.
    ''' </summary>
    Private _peaksBuffer()() As Single = Nothing
    ''' <summary>
    ''' Playhead column as a rounded index and as an exact offset; -1 means no position has been
    ''' drawn since StopWorker.
    ''' </summary>
    Private _currentPeakIndex As Integer = -1
    Private _currentPeakFrac As Single = -1
    Private _updateThread As Threading.Thread = Nothing
    ''' <summary>
    ''' Sort key of the last track whose peaks were requested; -1 forces the next SetTrack to
    ''' reload.
    ''' </summary>
    Private _lastUpdateCompletedForID As Long
    Private ReadOnly _lockObject As New Object
    Private _toolTip As ToolTip = Nothing

    ''' <summary>
    ''' Both the height setting and the bar height start from height; UpdateProgress is registered
    ''' here and removed again in Release.
    ''' </summary>
    Public Sub New(ByVal owner As Control, ByVal height As Integer, ByVal blockMode As Boolean, ByVal channelCount As Integer)
        _parent = owner
        _heightSetting = height
        _totalBarCount = channelCount
        _barHeight = height
        _blockMode = blockMode
        UpdateColors()
        PlaybackService.AddRefreshCallback(New PlaybackService.RefreshCallback(AddressOf UpdateProgress))
    End Sub

    Public Sub Release()
        PlaybackService.RemoveRefreshCallback(New PlaybackService.RefreshCallback(AddressOf UpdateProgress))
        ' Stops a finishing worker from posting its UI update and stops UpdateProgress from
        ' drawing.
        _stopped = True
        If _updateThread IsNot Nothing AndAlso _updateThread.IsAlive Then _updateThread.Abort()
        _updateThread = Nothing
        If _backBuffer IsNot Nothing Then
            _backBuffer.Dispose()
            _backBuffer = Nothing
        End If
        If _toolTip IsNot Nothing Then
            _toolTip.Dispose()
            _toolTip = Nothing
        End If
    End Sub

    Public Sub SetHostControl(ByVal owner As Control)
        _parent = owner
    End Sub

    ''' <summary>
    ''' Derives all drawing colours in HSL from PlayedColor and UnplayedColor, shifting lightness
    ''' away from the played colour: darker derived shades when its brightness is above 0.5, lighter
    ''' ones otherwise. With the defaults, played brightness is about 0.78, so the branch at 71
    ''' runs; unplayed brightness is about 0.92, at least 0.9, so the inner-line colour gets about
    ''' 0.90; the outline gets about 0.84.
    ''' </summary>
    Public Sub UpdateColors()
        Dim foh As Single = PlayedColor.GetHue
        Dim fos As Single = PlayedColor.GetSaturation
        Dim foB As Single = PlayedColor.GetBrightness
        Dim boh3 As Single = UnplayedColor.GetHue
        Dim bos3 As Single = UnplayedColor.GetSaturation
        Dim bob3 As Single = UnplayedColor.GetBrightness
        _defaultBackColor = UnplayedColor
        If foB > 0.5 Then
            ' With no unplayed colour, both the back colour and the inner-line colour come from
            ' the played hue, and UnplayedColorOverride is ignored.
            If UnplayedColor.IsEmpty Then
                _defaultBackColor = ColorScheme.FromHsl(foh, fos, foB - 0.27F)
                _barColorGradStart = ColorScheme.FromHsl(foh, fos, foB - 0.23F)
            ElseIf Not UnplayedColorOverride.IsEmpty Then
                _barColorGradStart = UnplayedColorOverride
            Else
                _barColorGradStart = ColorScheme.FromHsl(boh3, bos3, If(bob3 >= 0.9F, bob3 - 0.02F, bob3 + 0.02F))
            End If
        Else
            If UnplayedColor.IsEmpty Then
                _defaultBackColor = ColorScheme.FromHsl(foh, fos, foB + 0.33F)
                _barColorGradStart = ColorScheme.FromHsl(foh, fos, foB + 0.37F)
            ElseIf Not UnplayedColorOverride.IsEmpty Then
                _barColorGradStart = UnplayedColorOverride
            Else
                _barColorGradStart = ColorScheme.FromHsl(boh3, bos3, If(bob3 <= 0.1F, bob3 + 0.02F, bob3 - 0.02F))
            End If
        End If
        _barColorGradEnd = PlayedColor
        If Not PlayedColorOverride.IsEmpty Then
            _outlineColor = PlayedColorOverride
        Else
            _outlineColor = ColorScheme.FromHsl(foh, fos, If(foB >= 0.9F, foB - 0.06F, foB + 0.06F))
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until SetTrack has created the back buffer.
    ''' </summary>
    Public Sub RenderAndInvalidate()
        If _backBuffer IsNot Nothing Then
            GetRelevantPeakBufferAndRedrawControlBuffer()
            _parent.Invalidate(DisplayRectangle)
        End If
    End Sub

    Public Function GetBarHeight() As Integer
        Return _barHeight
    End Function

    Public Sub PaintBar(ByVal e As PaintEventArgs)
        ' Skips painting when the bar has no width or the dirty region misses it.
        If DisplayRectangle.Width <= 0 OrElse Not e.ClipRectangle.IntersectsWith(DisplayRectangle) Then Exit Sub

        If _peaksReady = False Then
            ' Placeholder height is the bar height minus ScaleTable(2) for bars up to
            ' ScaleTable(18) tall, otherwise a fixed ScaleTable(16).
            Dim h = If(DisplayRectangle.Height <= DisplayScale.ScaleTable(18), DisplayRectangle.Height - DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(16))

            Dim rect As Rectangle
            If _totalBarCount = 1 Then
                rect = New Rectangle(DisplayRectangle.X, DisplayRectangle.Y + (DisplayRectangle.Height - h) \ 2, DisplayRectangle.Width, h)
            Else
                ' With two rows the placeholder is centred in the top half, and each pass of the
                ' loop moves it down half the bar height.
                rect = New Rectangle(DisplayRectangle.X, DisplayRectangle.Y + (DisplayRectangle.Height \ 2 - h) \ 2, DisplayRectangle.Width, h)

            End If
            If _blockMode = True Then

                If e.ClipRectangle.IntersectsWith(rect) Then
                    Using brush As New SolidBrush(PlayedColor)
                        For c = 0 To _totalBarCount - 1
                            e.Graphics.FillRectangle(brush, Rectangle.Intersect(rect, e.ClipRectangle))
                            rect.Y += DisplayRectangle.Height \ 2
                        Next
                    End Using
                End If
            End If
        Else
            SyncLock _lockObject
                ' The clip is widened one pixel each side, limited to the bar, then shifted into
                ' bitmap coordinates so only that part of the back buffer is copied.
                Dim clipOnScreen As Rectangle = Rectangle.Intersect(DisplayRectangle, Rectangle.Inflate(e.ClipRectangle, 1, 0))
                clipOnScreen.X -= DisplayRectangle.X
                clipOnScreen.Y -= DisplayRectangle.Y
                Try
                    e.Graphics.DrawImage(_backBuffer, DisplayRectangle.X + clipOnScreen.X, DisplayRectangle.Y + clipOnScreen.Y, clipOnScreen, GraphicsUnit.Pixel)
                    If _duration > 0 Then
                        If UseAntiAlias Then
                            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                            e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                        End If
                        ' Half-transparent blend of the back and played colours, drawn at the
                        ' exact fractional playhead offset for the bar's full height.
                        Using pen = New Pen(Color.FromArgb(128, ColorScheme.Blend(_defaultBackColor, _barColorGradEnd, 0.5)), 1.5F)
                            e.Graphics.DrawLine(pen, DisplayRectangle.X + _currentPeakFrac, CSng(DisplayRectangle.Y), DisplayRectangle.X + _currentPeakFrac, CSng(DisplayRectangle.Y + _backBuffer.Height))
                        End Using
                        ' Smoothing is reset because this Graphics belongs to the host's paint and
                        ' is used for other drawing.
                        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
                        e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                    End If
                Catch
                End Try
            End SyncLock
        End If
    End Sub

    Public Sub StopWorker()
        If _updateThread IsNot Nothing AndAlso _updateThread.IsAlive Then _updateThread.Abort()
        ' Clearing readiness makes PaintBar show the placeholder and UpdateProgress go idle until
        ' a new worker completes.
        _peaksReady = False
        _currentPeakFrac = -1
        _updateThread = Nothing
    End Sub

    Public Sub SetTrack(ByVal track As MediaFile)

        IsDirty = False
        ' Keeps the rectangle at least 1x1 so the bitmap and peak arrays can be allocated.
        If DisplayRectangle.Width < 1 Then DisplayRectangle.Width = 1
        If DisplayRectangle.Height < 1 Then DisplayRectangle.Height = 1
        _outputLatency = If(AppSettings.OutputDeviceSettings.OutputApi = AudioOutputMode.Asio OrElse (AppSettings.OutputDeviceSettings.OutputApi = AudioOutputMode.WasapiExclusive AndAlso AppSettings.OutputDeviceSettings.AutoBufferSize), 30, 300)
        _currentChannel = track
        ' No track or an empty path only stops loading; the key -1 makes the next real track
        ' reload.
        If track Is Nothing OrElse track.Path.IsEmpty() Then
            StopWorker()
            _lastUpdateCompletedForID = -1
        ElseIf track.GetSortKey() <> _lastUpdateCompletedForID OrElse track.IsStream() Then
            StopWorker()
            _lastUpdateCompletedForID = track.GetSortKey()
            _peaksBroken = False
            _noWaveform = Not track.GetFileIdentity().SupportsWaveform
            _duration = track.GetDurationValue().Duration
            ' The bitmap and peak arrays are created once here; ResizeBar replaces them when the
            ' size changes.
            If _backBuffer Is Nothing Then _backBuffer = New Bitmap(DisplayRectangle.Width, DisplayRectangle.Height, Imaging.PixelFormat.Format32bppPArgb)
            If _peaks Is Nothing Then ResetPeaks()
            _stopped = False
            _updateThread = New Threading.Thread(AddressOf GetPlaybackPeakData) With {.IsBackground = True}
            _updateThread.Start()
        End If
        _parent.Invalidate(Rectangle.Inflate(DisplayRectangle, 1, 1))
    End Sub

    ''' <summary>
    ''' Discarding the peaks and the stored key makes SetTrack reallocate the arrays for the new row
    ''' count and reload.
    ''' </summary>
    Public Sub SetChannelCount(ByVal newCount As Integer)
        If newCount <> _totalBarCount Then
            _totalBarCount = newCount
            _peaks = Nothing
            _lastUpdateCompletedForID = -1
            SetTrack(_currentChannel)
        End If
    End Sub

    ''' <summary>
    ''' One peak value per pixel column for each row, in both arrays.
    ''' </summary>
    Private Sub ResetPeaks()
        If _totalBarCount = 1 Then
            _peaks = {New Single(DisplayRectangle.Width - 1) {}}
            _peaksBuffer = {New Single(DisplayRectangle.Width - 1) {}}
        Else
            _peaks = {New Single(DisplayRectangle.Width - 1) {}, New Single(DisplayRectangle.Width - 1) {}}
            _peaksBuffer = {New Single(DisplayRectangle.Width - 1) {}, New Single(DisplayRectangle.Width - 1) {}}
        End If
    End Sub

    Private Sub GetPlaybackPeakData()
        Try
            ' The worker blocks until Program.ShutdownEvent is signalled before loading anything.
            Program.ShutdownEvent.WaitOne()
            ' A track with no duration gets all-zero peaks, which draw as a thin flat line.
            If _duration <= 0 Then
                Array.Clear(_peaks(0), 0, _peaks(0).Length)
                If _totalBarCount = 2 Then Array.Clear(_peaks(1), 0, _peaks(1).Length)
            Else
                PlaybackService.LoadPeaks(_currentChannel, _peaks, _peaksBuffer)
            End If
            GetRelevantPeakBufferAndRedrawControlBuffer()
        Catch ex As Threading.ThreadAbortException
        Catch
            ' Any other failure switches DrawFullDisplay to the solid strip.
            _peaksBroken = True
        End Try
        If _stopped = False Then
            Program.InvokeOnUi(New MethodInvoker(Sub()
                                                     _parent.Invalidate()
                                                     ' Readiness is set on the UI thread together with
                                                     ' the invalidate, so the next paint sees the
                                                     ' finished bitmap.
                                                     _peaksReady = True
                                                 End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Redraws every column and sets the playhead. Example: width 401, duration 200000 ms, position
    ''' 100300 ms, latency 300 gives 100000 ms, m = 0.5, and the playhead is at column 200.
    ''' </summary>
    Private Sub GetRelevantPeakBufferAndRedrawControlBuffer()
        UpdateColors()
        SyncLock _lockObject
            Using gr As Graphics = Graphics.FromImage(_backBuffer)
                gr.Clear(Color.Transparent)
                Dim wm As Integer = PlaybackService.GetPosition()._milliseconds - _outputLatency
                ' A position before the latency or a zero duration puts the playhead at 0;
                ' overruns are capped at the last column.
                Dim m As Double = If(_duration <= 0 OrElse wm <= 0, 0.0, wm / _duration)
                If m > 1 Then m = 1
                Dim extentMinusOne As Integer = DisplayRectangle.Width - 1
                _currentPeakIndex = CInt(m * extentMinusOne)
                _currentPeakFrac = CSng(m * extentMinusOne)

                DrawFullDisplay(gr, _backBuffer.Size, _currentPeakFrac, 0, extentMinusOne)
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Draws columns minPixel to maxPixel, using x, the fractional playhead, to pick the colour for
    ''' the part before and after it.
    ''' </summary>
    Private Sub DrawFullDisplay(ByVal g As Graphics, ByVal size As Size, ByVal x As Single, ByVal minPixel As Integer, ByVal maxPixel As Integer)


        Try
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
            ' Without peaks, draws a ScaleTable(16)-high strip: PlayedColor right of x and the
            ' back colour left of it.
            If _peaksBroken OrElse _noWaveform Then


                g.SmoothingMode = Drawing2D.SmoothingMode.None
                Using br = New SolidBrush(PlayedColor)
                    g.FillRectangle(br, New RectangleF(x, CSng((size.Height - DisplayScale.ScaleTable(16)) \ 2), DisplayRectangle.Width - x, CSng(DisplayScale.ScaleTable(16))))
                End Using
                If x > 0 Then
                    Using br2 = New SolidBrush(_defaultBackColor)
                        g.FillRectangle(br2, New RectangleF(0, CSng((size.Height - DisplayScale.ScaleTable(16)) \ 2), x, CSng(DisplayScale.ScaleTable(16))))
                    End Using
                End If
            Else
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Using pen As New Pen(_defaultBackColor), pen2 As New Pen(_barColorGradStart), pen3 As New Pen(_barColorGradEnd), pen4 As New Pen(_outlineColor)
                    Dim lngt2 As Integer = size.Height
                    ' Two rows each get half the height minus ScaleTable(2), separated by twice
                    ' ScaleTable(2) through verticalOffset.
                    If _totalBarCount = 2 Then lngt2 = lngt2 \ 2 - DisplayScale.ScaleTable(2)
                    Dim verticalOffset As Integer = 0
                    For c = 0 To _totalBarCount - 1
                        Dim bpeak() As Single = _peaks(c)
                        Dim lpeak() As Single = _peaksBuffer(c)
                        Dim brushToUse As Pen
                        For a = minPixel To maxPixel
                            Dim f As Single = bpeak(a)
                            Dim y As Single = lpeak(a)
                            Dim ypos As Single = verticalOffset + lngt2 * (1 - f) / 2
                            Dim height As Single = f * lngt2
                            ' A zero peak still gets a tiny line, so silent columns show a sliver.
                            If height = 0 Then height = 0.1F
                            brushToUse = If(a < x, pen, pen3)

                            g.DrawLine(brushToUse, CSng(a), ypos, CSng(a), ypos + height)
                            If y > 0 Then
                                ' The two steps give f^4 / y^3, capped at 1. Example: f 0.4 and y
                                ' 0.8 give 0.2 then 0.05; when f equals y the result is f.
                                f *= f / y
                                f *= f / y
                                If f > 1 Then f = 1
                                ypos = verticalOffset + lngt2 * (1 - f) / 2
                                height = f * lngt2
                                brushToUse = If(a < x, pen2, pen4)
                                g.DrawLine(brushToUse, CSng(a), ypos, CSng(a), ypos + height)
                            End If
                        Next
                        verticalOffset += lngt2 + DisplayScale.ScaleTable(2) * 2
                    Next
                End Using

            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the height is unchanged, and then blockMode is ignored. Height 0 keeps
    ''' the current bar height for ResizeBar's automatic sizing and turns block mode off.
    ''' </summary>
    Public Function UpdateHeightSetting(ByVal height As Integer, ByVal blockMode As Boolean) As Boolean
        If height = _heightSetting Then Return False
        _heightSetting = height
        If height <> 0 Then _barHeight = _heightSetting
        _blockMode = blockMode AndAlso height <> 0
        Return True
    End Function

    Public Sub SetBlockMode(ByVal display As Boolean)
        _blockMode = display
    End Sub

    Public Sub ResizeBar(ByVal newSize As Size)
        If _heightSetting > 0 Then
            _barHeight = _heightSetting
        Else
            ' Automatic height is a tenth of the host height, held between ScaleTable(22) and
            ' ScaleVertical(35).
            _barHeight = newSize.Height \ 10
            If _barHeight < DisplayScale.ScaleTable(22) Then
                _barHeight = DisplayScale.ScaleTable(22)
            ElseIf _barHeight > DisplayScale.ScaleVertical(35) Then
                _barHeight = DisplayScale.ScaleVertical(35)
            End If
        End If

        DisplayRectangle.Size = New Size(If(newSize.Width <= 0, 0, newSize.Width), _barHeight)
        If _backBuffer IsNot Nothing AndAlso newSize.Width > 0 Then
            ' Only an actual size change rebuilds the bitmap, under the lock so painting never
            ' copies a disposed image.
            If DisplayRectangle.Width <> _backBuffer.Width OrElse DisplayRectangle.Height <> _backBuffer.Height Then
                If _updateThread IsNot Nothing AndAlso _updateThread.IsAlive Then _updateThread.Abort()
                SyncLock _lockObject
                    _backBuffer.Dispose()
                    _backBuffer = New Bitmap(DisplayRectangle.Width, DisplayRectangle.Height, Imaging.PixelFormat.Format32bppPArgb)
                End SyncLock
                _stopped = False
                ' With no peaks, or a width at least double the old one, the arrays are discarded
                ' and the placeholder returns; otherwise the old peaks are resampled so the
                ' waveform stays visible right away.
                If _peaks Is Nothing OrElse DisplayRectangle.Width >= _peaks(0).Length * 2 Then
                    _peaksReady = False
                    ResetPeaks()
                Else
                    For chan = 0 To _totalBarCount - 1
                        Dim old = _peaks(chan)
                        Dim oldNorm = _peaksBuffer(chan)
                        Dim newPeaks(DisplayRectangle.Width - 1) As Single
                        Dim newNorm(DisplayRectangle.Width - 1) As Single
                        ' Linear resampling. Example: 300 old columns to 200 gives n = 1.5, so new
                        ' column 1 is the average of old columns 1 and 2.
                        Dim n As Double = old.Length / newPeaks.Length
                        Try
                            For a = 0 To newPeaks.Length - 2
                                Dim x = a * n
                                Dim y = CInt(Fix(x))
                                If y = x Then
                                    newPeaks(a) = old(y)
                                    newNorm(a) = oldNorm(y)
                                Else
                                    newPeaks(a) = CSng(old(y) * (y + 1 - x) + old(y + 1) * (x - y))
                                    newNorm(a) = CSng(oldNorm(y) * (y + 1 - x) + oldNorm(y + 1) * (x - y))
                                End If
                            Next
                        Catch
                        End Try
                        ' The last column copies the old last value directly and is left out of
                        ' the interpolation loop.
                        newPeaks(newPeaks.Length - 1) = old(old.Length - 1)
                        newNorm(newNorm.Length - 1) = oldNorm(oldNorm.Length - 1)
                        _peaks(chan) = newPeaks
                        _peaksBuffer(chan) = newNorm
                    Next
                    GetRelevantPeakBufferAndRedrawControlBuffer()
                End If
                _parent.Invalidate(DisplayRectangle)
                ' Even after resampling, the peaks are reloaded at the new width after a 100 ms
                ' pause.
                _updateThread = New Threading.Thread(Sub()
                                                         Threading.Thread.Sleep(100)
                                                         GetPlaybackPeakData()
                                                     End Sub)
                _updateThread.Start()
            End If
        End If
    End Sub

    Public Sub ShowTooltip(ByVal referenceControl As Control, ByVal mousePosition As Point, ByVal placement As PanelPlacement)

        ' Hides the tooltip when there is no track, seeking is not possible, the panel has no
        ' placement or the cursor is off the bar.
        If _currentChannel Is Nothing OrElse Not PlaybackService.CanSeek() OrElse placement = PanelPlacement.None OrElse Not DisplayRectangle.Contains(mousePosition) Then
            If _toolTip IsNot Nothing AndAlso _toolTip.Tag IsNot Nothing Then
                _toolTip.Hide(referenceControl)
                _toolTip.Tag = Nothing
            End If
        Else

            ' Time under the cursor is duration times the horizontal fraction. Example: 240000 ms
            ' with the cursor 100 px into a 400 px bar gives 60000 ms.
            Dim newTag As New PlaybackTime(CInt(_currentChannel.GetDurationValue().Duration * ((mousePosition.X - DisplayRectangle.X) / DisplayRectangle.Width)))

            If _toolTip Is Nothing Then
                _toolTip = New ToolTip
            ElseIf _toolTip.Tag IsNot Nothing Then
                ' The tag holds the shown time, so the tooltip is re-shown only when that time
                ' changes.
                If newTag = CType(_toolTip.Tag, PlaybackTime) Then Exit Sub
            End If

            _toolTip.Tag = newTag
            ' Bottom placements show the tip above the cursor and all others below it.
            _toolTip.Show(newTag.FormatAgainst(_currentChannel.GetDurationValue(), Settings.PlayerShowRemaining), referenceControl, New Point(mousePosition.X, mousePosition.Y + If(placement = PanelPlacement.RightSidebarBottom OrElse placement = PanelPlacement.BottomPane, -DisplayScale.ScaleTable(36), DisplayScale.ScaleTable(26))))
        End If

    End Sub

    Public Sub HandleClick(ByVal e As MouseEventArgs)
        If _backBuffer IsNot Nothing AndAlso DisplayRectangle.Contains(e.Location) AndAlso PlaybackService.CurrentState <> PlayState.Undefined AndAlso e.Button = MouseButtons.Left Then
            ' Seeks only on a left click inside the bar after a track has set the buffer, passing
            ' the latency along; UpdateProgress then moves the playhead without waiting for the
            ' next tick.
            PlaybackService.SeekToFraction(CDbl((e.X - DisplayRectangle.X)) / DisplayRectangle.Width, _outputLatency)
            UpdateProgress()
        End If
    End Sub

    ''' <summary>
    ''' Runs on each playback refresh. Forward moves redraw only the passed columns, small
    ''' fractional moves only shift the line, and backward moves redraw everything.
    ''' </summary>
    Private Sub UpdateProgress()
        If _peaksReady AndAlso Not _stopped Then
            Dim wm As Integer = PlaybackService.GetPosition()._milliseconds - _outputLatency
            Dim m As Double = If(_duration <= 0 OrElse wm <= 0, 0.0, wm / _duration)
            If m > 1 Then m = 1
            Dim extentMinusOne As Integer = DisplayRectangle.Width - 1
            Dim peakFrac As Single = CSng(m * extentMinusOne)
            Dim peakIndex As Integer = CInt(m * extentMinusOne)
            ' A move of at least half a pixel within the same rounded column skips redrawing and
            ' only repaints around the line.
            If peakIndex > _currentPeakIndex OrElse peakFrac - _currentPeakFrac >= 0.5 Then
                If peakIndex > _currentPeakIndex Then
                    SyncLock _lockObject
                        Using gr As Graphics = Graphics.FromImage(_backBuffer)
                            DrawFullDisplay(gr, _backBuffer.Size, peakFrac, _currentPeakIndex, peakIndex)
                        End Using
                    End SyncLock
                End If
                ' Built from the old index before the fields are updated. Example: index 200 to
                ' 203 redraws columns 200 to 203 and invalidates from X+199, 5 pixels wide.
                Dim invalidRect As New Rectangle(DisplayRectangle.X + _currentPeakIndex - 1, DisplayRectangle.Y, peakIndex - _currentPeakIndex + 2, DisplayRectangle.Height)
                _currentPeakFrac = peakFrac
                _currentPeakIndex = peakIndex
                _parent.Invalidate(invalidRect)
            ElseIf peakFrac < _currentPeakFrac Then
                GetRelevantPeakBufferAndRedrawControlBuffer()
                _parent.Invalidate(DisplayRectangle)
            End If
        End If
    End Sub
End Class

''' <summary>
''' Immutable triple of a sort term, its source text and the track metadata, set once in the
''' constructor.
''' </summary>
Friend Structure TrackDescriptor
    Public ReadOnly SortTerm As String
    Public ReadOnly OriginalText As String
    Public ReadOnly Metadata As TrackMetadata

    Public Sub New(ByVal term As String, ByVal text As String, ByVal data As TrackMetadata)
        Me.SortTerm = term
        Me.OriginalText = text
        Me.Metadata = data
    End Sub
End Structure

''' <summary>
''' Revision is not set by the constructor, so it starts at 0.
''' </summary>
Friend Structure ChannelState
    Public Mode As ChannelMode2
    Public Index As Integer
    Public Id As ControlId
    Public Revision As Integer

    Public Sub New(ByVal channelMode As ChannelMode2, ByVal channelIndex As Integer, ByVal control As ControlId)
        Me.Mode = channelMode
        Me.Index = channelIndex
        Me.Id = control
    End Sub

    ''' <summary>
    ''' Maps each alternate mode to its base mode and returns any other mode unchanged.
    ''' </summary>
    Public Function NormalizedMode() As ChannelMode2
        Select Case Mode
            Case ChannelMode2.PrimaryAlternate
                Return ChannelMode2.Primary
            Case ChannelMode2.SecondaryAlternate
                Return ChannelMode2.Secondary
            Case Else
                Return Mode
        End Select
    End Function
End Structure
