' Draws a segmented spectrum-style level meter into an off-screen bitmap and copies that bitmap
' onto a host control. A System.Threading.Timer fires every 75 ms while active. Each tick runs
' UpdateBuffer, which reads analyzer values through UpdateValues and reduces them to per-bar
' levels and peaks. It then paints the background and the bars into the bitmap and paints the
' bitmap onto the host. SetBounds must run before any drawing because it sizes the bitmap and the
' bar arrays. One lock object guards the bitmap, background, brushes and geometry, which the timer
' thread and the caller's thread share, and Release disposes them.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Threading

Friend NotInheritable Class LevelMeter
    Friend Mode As SpectrumMode = SpectrumMode.Centered
    Friend ContentPadding As Padding = New Padding(0)
    Friend TopInset As Integer = 0
    Friend Scheme As ColorScheme
    Friend FirstColor As Color
    Friend SecondColor As Color
    Friend MainColor As Color
    Friend FillColor As Color
    Friend SolidBars As Boolean = False
    ''' <summary>
    ''' When True, bars are laid out even while PlaybackService.ajie() is false, and every cell is
    ''' then filled with the flat fill color.
    ''' </summary>
    Friend ForceRedraw As Boolean = True
    Private ReadOnly _hostControl As Control ' The control this meter is drawn on.
    Private _released As Boolean = False
    Private _suspended As Boolean = False
    Private _enabled As Boolean = True
    Private _bounds As Rectangle
    Private _innerRect As Rectangle
    ''' <summary>
    ''' Inner area trimmed to whole cells: its width is a multiple of _barTotalWidth and its height
    ''' a multiple of _barTotalHeight plus one scaled pixel, aligned to the bottom of _innerRect.
    ''' </summary>
    Private _barsRect As Rectangle
    ''' <summary>
    ''' Geometry the current gradient brush was built for; the brush is rebuilt only when this
    ''' changes.
    ''' </summary>
    Private _brushRect As Rectangle
    Private _background As FileServices.ImageCodec
    ''' <summary>
    ''' True when _background was last painted from Scheme by BuildSurface, False when it came from
    ''' an anchor through QueueDraw; SetBounds uses this to decide whether it can repaint a resized
    ''' background itself.
    ''' </summary>
    Private _schemeBackground As Boolean
    Private ReadOnly _syncLock As New Object
    ''' <summary>
    ''' Reentrancy counter for UpdateBuffer; a call that raises it above one returns without
    ''' drawing.
    ''' </summary>
    Private _drawCounter As Integer = 0
    ''' <summary>
    ''' Raw analyzer values, 4096 entries, reduced to one 0 to 99.99 value per bar in UpdateValues.
    ''' </summary>
    Private ReadOnly _values(4095) As Single
    ''' <summary>
    ''' Per-bar peak marker and current level, both on a 0 to 100 scale, sized by SetBounds to one
    ''' entry per bar column.
    ''' </summary>
    Private _peaks As Double()
    Private _levels As Double()
    Private ReadOnly _analyzerTimer As New System.Threading.Timer(AddressOf AnalyzerTick)
    ''' <summary>
    ''' Set whenever the timer is started and cleared when it is stopped, so PaintBuffer starts the
    ''' timer once rather than on every paint.
    ''' </summary>
    Private _analyzerTickInProgress As Boolean
    Private _spectrumAnalyzerBarBmp As Bitmap
    Private ReadOnly _barSize As Size = DisplayScale.ScaleSize(New Size(5, 1))
    ''' <summary>
    ''' Cell pitch is one cell plus one scaled pixel of gap; every bar height and column position
    ''' below is snapped to these pitches.
    ''' </summary>
    Private ReadOnly _barTotalHeight As Integer = _barSize.Height + DisplayScale.ScaleTable(1)
    Private ReadOnly _barTotalWidth As Integer = _barSize.Width + DisplayScale.ScaleTable(1)
    ''' <summary>
    ''' Three-point blend for the vertical gradient; its middle position moves per bar so the
    ''' gradient starts where the lit part starts.
    ''' </summary>
    Private ReadOnly _blend As New Blend(3)
    Private ReadOnly _brushColors(1) As Color
    Private _brush As LinearGradientBrush
    Private _fill As SolidBrush
    Private ReadOnly _glow As New SolidBrush(Color.Transparent)
    Private ReadOnly _peak As New SolidBrush(Color.Transparent)

    ''' <summary>
    ''' Default colors are the host's foreground color at alpha 5, 170 and 118. Blend positions and
    ''' factors of {0,0,1} keep the gradient at its start color up to the middle point and then ramp
    ''' it to the end color. OnPlayStateChanged is passed to NowPlayingQueue.afby.
    ''' </summary>
    Friend Sub New(ByVal hostControl As Control)
        _hostControl = hostControl
        FirstColor = Color.FromArgb(5, hostControl.ForeColor)
        SecondColor = Color.FromArgb(170, hostControl.ForeColor)
        MainColor = Color.FromArgb(118, hostControl.ForeColor)
        FillColor = Color.Empty
        _blend.Positions = New Single() {0.0F, 0.0F, 1.0F}
        _blend.Factors = New Single() {0.0F, 0.0F, 1.0F}

        NowPlayingQueue.afby(AddressOf OnPlayStateChanged)
    End Sub

    ''' <summary>
    ''' _released is set first so the timer callback, OnPlayStateChanged and PaintBuffer stop
    ''' acting. Resources are disposed inside the lock, so a frame already being drawn finishes
    ''' before they go.
    ''' </summary>
    Friend Sub Release()
        _released = True
        _analyzerTimer.Dispose()
        NowPlayingQueue.afbz(AddressOf OnPlayStateChanged)
        SyncLock _syncLock
            If _background IsNot Nothing _
                Then _background.Dispose()
            If _spectrumAnalyzerBarBmp IsNot Nothing _
                Then _spectrumAnalyzerBarBmp.Dispose()
            If _fill IsNot Nothing _
                Then _fill.Dispose()
            If _brush IsNot Nothing _
                Then _brush.Dispose()
            _glow.Dispose()
            _peak.Dispose()
        End SyncLock
    End Sub

    Friend Function GetEnabled() As Boolean
        Return _enabled
    End Function

    ''' <summary>
    ''' Disabling stops the timer and clears the start flag so a later PaintBuffer can restart it;
    ''' enabling redraws once, if a background exists, and invalidates the meter area.
    ''' </summary>
    Friend Sub SetEnabled(enabled As Boolean)
        If enabled <> _enabled Then
            _enabled = enabled
            If Not enabled Then
                _analyzerTimer.Change(-1, -1)
                _analyzerTickInProgress = False
            ElseIf _background IsNot Nothing Then
                UpdateBuffer(False)
                _hostControl.Invalidate(GetBounds())
            End If
        End If
    End Sub

    Friend Function GetBounds() As Rectangle
        Return _bounds
    End Function

    ''' <summary>
    ''' Empty sizes become 1x1 because a Bitmap cannot have a zero dimension. Example with a pitch
    ''' of 2 by 6 and one scaled pixel of 1: an inner area of 100x41 gives tempInt = (40\2)*2+1 = 41
    ''' and a bars width of 16*6 = 96, so _peaks gets (96+1)\6 = 16 entries.
    ''' </summary>
    Friend Sub SetBounds(rect As Rectangle)
        If rect <> _bounds Then
            If rect.Width <= 0 OrElse rect.Height <= 0 Then rect.Size = New Size(1, 1)
            SyncLock _syncLock
                _bounds = rect
                _innerRect = New Rectangle(_bounds.X + ContentPadding.Left, _bounds.Y + ContentPadding.Top, _bounds.Width - ContentPadding.Horizontal, _bounds.Height - ContentPadding.Vertical)
                Dim tempInt As Integer = ((_innerRect.Height - DisplayScale.ScaleTable(1)) \ _barTotalHeight) * _barTotalHeight + DisplayScale.ScaleTable(1)
                _barsRect = New Rectangle(_innerRect.Left, _innerRect.Bottom - tempInt, (_innerRect.Width \ _barTotalWidth) * _barTotalWidth, tempInt)
                ' The bar bitmap only grows. A smaller meter reuses the larger bitmap, and
                ' PaintBuffer copies only its top-left _bounds area.
                If _spectrumAnalyzerBarBmp Is Nothing OrElse _bounds.Width > _spectrumAnalyzerBarBmp.Width OrElse _bounds.Height > _spectrumAnalyzerBarBmp.Height Then
                    If _spectrumAnalyzerBarBmp IsNot Nothing Then _spectrumAnalyzerBarBmp.Dispose()
                    _spectrumAnalyzerBarBmp = New Bitmap(_bounds.Width, _bounds.Height, PixelFormat.Format32bppPArgb)
                End If
                ' A resized background is recreated only if one exists. A scheme background is
                ' repainted here, but an anchor background stays blank until QueueDraw runs again.
                If _background IsNot Nothing Then
                    _background.Dispose()
                    _background = New FileServices.ImageCodec(_bounds.Width, _bounds.Height)
                    If _schemeBackground Then BuildSurface()
                End If
                ' Bar arrays are reallocated, and so zeroed, on every size change under the lock,
                ' keeping their lengths consistent for UpdateValues.
                _peaks = New Double((_barsRect.Width + 1) \ _barTotalWidth - 1) {}
                _levels = New Double(_peaks.Length - 1) {}
            End SyncLock
            ' The redraw runs outside the lock because UpdateBuffer takes the lock itself.
            If GetEnabled() AndAlso _background IsNot Nothing _
                Then UpdateBuffer(False)
        End If
    End Sub

    ''' <summary>
    ''' Change(-1, -1) stops further callbacks; AnalyzerTick and PaintBuffer then do nothing until
    ''' Resume.
    ''' </summary>
    Friend Sub Suspend()
        _suspended = True
        _analyzerTimer.Change(-1, -1)
        _analyzerTickInProgress = False
    End Sub

    ''' <summary>
    ''' Restarts the timer immediately with a 75 ms period only when enabled, PlaybackService.ajie()
    ''' is true and Release has not run; _suspended is cleared in every case.
    ''' </summary>
    Friend Sub [Resume]()
        If GetEnabled() AndAlso PlaybackService.ajie() AndAlso Not _released Then
            _analyzerTickInProgress = True
            _analyzerTimer.Change(0, 75)
        End If

        _suspended = False
    End Sub

    ''' <summary>
    ''' Paints the scheme background at the meter size, records that source for SetBounds, then
    ''' redraws the bar bitmap.
    ''' </summary>
    Friend Sub BuildSurface()
        SyncLock _syncLock
            If _background Is Nothing _
                Then _background = New FileServices.ImageCodec(_bounds.Width, _bounds.Height)
            _background.ykr(Sub(g As Graphics) Scheme.FillBackground(g, New Rectangle(0, 0, _bounds.Width, _bounds.Height)))
            _schemeBackground = True
        End SyncLock
        If GetEnabled() Then UpdateBuffer(False)
    End Sub

    ''' <summary>
    ''' Works like BuildSurface, except the background comes from anchor.ysy at the given offset.
    ''' </summary>
    Friend Sub QueueDraw(anchor As FileServices.Anchor, offset As Point)
        SyncLock _syncLock
            If _background Is Nothing _
                Then _background = New FileServices.ImageCodec(_bounds.Width, _bounds.Height)
            _background.ykr(Sub(g As Graphics) anchor.ysy(g, New Rectangle(0, 0, _bounds.Width, _bounds.Height), offset))
            _schemeBackground = False
        End SyncLock
        If GetEnabled() AndAlso anchor IsNot Nothing _
            Then UpdateBuffer(False)
    End Sub

    ''' <summary>
    ''' Only a change to PlayState.Playing starts ticks. Other states leave the timer running, and
    ''' UpdateValues then decays or clears the values.
    ''' </summary>
    Private Sub OnPlayStateChanged(previous As PlayState, current As PlayState)
        If GetEnabled() AndAlso Not _released AndAlso current = PlayState.Playing Then
            _analyzerTickInProgress = True
            _analyzerTimer.Change(0, 75)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. UpdateBuffer(True) both redraws the bitmap and paints it onto
    ''' the host.
    ''' </summary>
    Private Sub AnalyzerTick(timerObj As Object)
        If Not _released AndAlso GetEnabled() AndAlso Not _suspended AndAlso _background IsNot Nothing Then
            UpdateBuffer(True)
        End If
    End Sub

    ''' <summary>
    ''' Copies the top-left _bounds area of the bitmap to the meter position, and restarts the timer
    ''' after Suspend or SetEnabled stopped it.
    ''' </summary>
    Friend Sub PaintBuffer(g As Graphics)
        If GetEnabled() AndAlso Not _suspended AndAlso Not _released Then
            SyncLock _syncLock
                g.DrawImage(_spectrumAnalyzerBarBmp, _bounds.X, _bounds.Y, New Rectangle(0, 0, _bounds.Width, _bounds.Height), GraphicsUnit.Pixel)
            End SyncLock
            If PlaybackService.ajie() AndAlso Not _analyzerTickInProgress Then
                _analyzerTickInProgress = True
                _analyzerTimer.Change(0, 75)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one frame. The Finally decrement also runs on the early return, which keeps
    ''' _drawCounter balanced, and exceptions are caught without any further action.
    ''' </summary>
    Private Sub UpdateBuffer(onTimerTick As Boolean)
        Try
            If Interlocked.Increment(_drawCounter) > 1 Then Return
            Dim level As Integer, barsHeight As Integer, g As Graphics, barsTop As Integer, rect As Rectangle, x As Integer, playing As Boolean, bar As Integer, i As Integer, levelHeight As Integer, quiet As Boolean, peakHeight As Integer, lastLevel As Integer
            SyncLock _syncLock
                playing = PlaybackService.ajie()
                UpdateValues()
                quiet = False
                ' While paused, the meter counts as quiet once no bar is above 3.5; quiet hides
                ' the peak markers.
                If PlaybackService.ajde = PlayState.Paused Then
                    quiet = True
                    For i = 0 To _levels.Length - 1
                        If _levels(i) > 3.5 Then
                            quiet = False
                            Exit For
                        End If
                    Next
                End If
                g = Graphics.FromImage(_spectrumAnalyzerBarBmp)
                Try
                    g.PixelOffsetMode = PixelOffsetMode.None
                    g.SmoothingMode = SmoothingMode.None
                    _background.ykx(g, New Point(0, 0))
                    If playing OrElse ForceRedraw Then
                        lastLevel = Integer.MinValue
                        ' Coordinates are relative to _bounds. x starts at the inner left plus
                        ' half the leftover width, which centers the columns, plus one pixel.
                        x = _innerRect.X - _bounds.X + (_innerRect.Width - _barsRect.Width) \ 2 + 1
                        barsTop = _barsRect.Top - _bounds.Top + TopInset
                        barsHeight = _barsRect.Height - TopInset
                        rect = New Rectangle(x, barsTop, 1, barsHeight)
                        If rect <> _brushRect Then
                            _brushRect = rect
                            If _brush IsNot Nothing _
                                Then _brush.Dispose()
                            _brush = New LinearGradientBrush(New Rectangle(x, barsTop, 1, barsHeight), Color.Transparent, Color.Transparent, LinearGradientMode.Vertical)
                        End If
                        ' With no FillColor set, the fill is FirstColor blended toward SecondColor
                        ' by 0.92 on a dark scheme background or 0.96 otherwise.
                        If Not playing Then
                            If _fill Is Nothing _
                                Then _fill = New SolidBrush(Color.Transparent)
                            _fill.Color = If(FillColor.IsEmpty, ColorScheme.Blend(FirstColor, SecondColor, If(ColorScheme.IsDark(Scheme.BackColor), 0.92, 0.96)), FillColor)
                        End If
                        _glow.Color = Color.FromArgb(170, SecondColor)
                        _peak.Color = MainColor
                        _brushColors(0) = FirstColor
                        _brushColors(1) = SecondColor
                        _brush.LinearColors = _brushColors
                        For bar = 0 To _levels.Length - 1
                            ' Heights snap down to whole cells. Example with barsHeight 41 and
                            ' pitch 2: a peak of 60 gives CInt(24.6) = 25, then (25\2)*2 = 24
                            ' pixels.
                            peakHeight = (CInt(_peaks(bar) / 100.0 * barsHeight) \ _barTotalHeight) * _barTotalHeight
                            If Not playing Then
                                level = barsHeight
                            Else
                                levelHeight = (CInt(_levels(bar) / 100.0 * barsHeight) \ _barTotalHeight) * _barTotalHeight
                                ' In segmented mode a level that reaches the peak cell drops one
                                ' cell, so the peak marker stays visible above the bar.
                                If levelHeight = peakHeight AndAlso Not SolidBars Then levelHeight -= _barTotalHeight
                                level = barsHeight - levelHeight

                                If level < 0 Then
                                    level = 0
                                ElseIf level > barsHeight Then
                                    level = barsHeight
                                End If
                            End If

                            If level <> lastLevel Then
                                lastLevel = level
                                ' Setting the middle point to level/barsHeight keeps the gradient
                                ' at FirstColor above the lit part and ramps it to SecondColor at
                                ' the bottom. The brush is only updated when the level differs
                                ' from the previous column.
                                _blend.Positions(1) = CSng(level / barsHeight)
                                _brush.Blend = _blend
                            End If
                            rect = New Rectangle(x, barsTop, _barSize.Width, _barSize.Height)
                            level += barsTop
                            If Not playing Then
                                ' When not playing, level equals barsHeight, so every cell down to
                                ' the bottom gets the fill.
                                Do While rect.Y < level
                                    g.FillRectangle(_fill, rect)
                                    rect.Y += _barTotalHeight
                                Loop
                            End If
                            level += DisplayScale.ScaleTable(1)
                            rect.Y = level
                            If SolidBars Then
                                rect.Height = barsTop + barsHeight - level - _barSize.Height
                                g.FillRectangle(_brush, rect)
                            Else
                                ' Stops one pitch above the bottom, which leaves the last row for
                                ' the glow cell.
                                Do While rect.Y < barsTop + barsHeight - _barTotalHeight
                                    g.FillRectangle(_brush, rect)
                                    rect.Y += _barTotalHeight
                                Loop
                            End If
                            If playing Then
                                rect.Y = barsTop + barsHeight - _barSize.Height
                                rect.Height = _barSize.Height
                                g.FillRectangle(_glow, rect)
                                ' The peak marker is skipped while quiet, or when the peak is one
                                ' cell or less.
                                If Not quiet AndAlso peakHeight > _barTotalHeight Then
                                    level = barsHeight - peakHeight + DisplayScale.ScaleTable(1)
                                    If level < 0 Then
                                        level = 0
                                    ElseIf level > barsHeight Then
                                        level = barsHeight
                                    End If
                                    level += barsTop
                                    g.FillRectangle(_peak, New Rectangle(x, level, _barSize.Width, _barSize.Height))
                                End If
                            End If
                            x += _barTotalWidth
                        Next
                    End If
                Finally
                    If g IsNot Nothing _
                        Then g.Dispose()
                End Try
            End SyncLock

            ' On ticks the frame is painted directly through CreateGraphics, and only while the
            ' handle exists and Program.ShutdownState is ConnectionState.Running.
            If onTimerTick AndAlso Not _released AndAlso Not _suspended AndAlso _hostControl.IsHandleCreated AndAlso Program.ShutdownState = ConnectionState.Running Then
                Using hostGraphics As Graphics = _hostControl.CreateGraphics()
                    PaintBuffer(hostGraphics)
                End Using
            End If
        Catch
        Finally
            Interlocked.Decrement(_drawCounter)
        End Try
    End Sub

    ''' <summary>
    ''' Centered mode uses the middle of the buffer: offset 4096\7 = 585 and count 2926, so 16 bars
    ''' start at 182.875 values each. Other modes use the first 2730 values with steps divided by
    ''' 3.5 (48.75 for 16 bars) up to index 1820. After each bar the step is recomputed from the
    ''' values left.
    ''' </summary>
    Private Sub UpdateValues()
        Dim linearSplit As Integer
        Try
            Dim barIndex As Integer, peak As Double, remaining As Integer, count As Integer, i As Integer, stepSize As Double, k As Integer, counter As Integer, offset As Integer, previous As Double, value As Double
            Select Case PlaybackService.ajde
                Case PlayState.Playing
                    If Mode = 0 Then
                        'Log2
                        PlaybackService.ajly(_values)
                    Else
                        'Linear
                        PlaybackService.ajlz(_values)
                    End If
                ' While paused, values decay to 60% per tick, so the bars fall away.
                Case PlayState.Paused
                    For k = 0 To _values.Length - 1
                        _values(k) *= 0.6F
                    Next
                Case Else
                    Array.Clear(_values, 0, _values.Length)
            End Select

            remaining = _levels.Length
            barIndex = 0
            counter = 0
            previous = 0.0
            peak = 0.0
            Select Case Mode
                Case SpectrumMode.Centered ' Log
                    offset = _values.Length \ 7
                    count = _values.Length - offset * 2
                    stepSize = count / remaining
                Case Else ' Linear
                    offset = 0
                    count = _values.Length * 2 \ 3
                    linearSplit = count * 2 \ 3
                    stepSize = count / remaining / 3.5
            End Select
            For i = 0 To count - 1
                ' The value is sqrt(v)*450, and the running maximum over one bar's values is
                ' capped at 99.99.
                value = Math.Sqrt(_values(offset + i)) * 4.5 * 100.0
                If value > peak Then
                    peak = value
                    If peak > 99.99 Then peak = 99.99
                End If
                counter += 1
                If counter < stepSize Then Continue For

                ' Averaging with the previous bar's result smooths the spectrum across neighbours.
                peak = (peak + previous) / 2.0

                If _peaks IsNot Nothing Then
                    ' _levels still holds last frame's level here. A rising bar sets its peak to
                    ' the new value; a falling bar sets it to 1.2 times last frame's level.
                    If peak >= _levels(barIndex) _
                        Then _peaks(barIndex) = peak _
                        Else _peaks(barIndex) = _levels(barIndex) * 1.2
                End If
                previous = peak
                _levels(barIndex) = peak
                remaining -= 1
                If remaining = 0 Then
                    stepSize = 1.0
                ElseIf Mode = SpectrumMode.Centered Then
                    stepSize = (count - i) / remaining
                ElseIf i > linearSplit Then
                    stepSize = (count - i) / remaining
                Else
                    stepSize = (count - i) / 3.5 / remaining
                End If
                barIndex += 1
                If barIndex >= _levels.Length Then Exit For
                counter = 0
                peak = 0.0
            Next
            ' If the values run out before every bar is filled, the next bar gets two-thirds of
            ' its left neighbour.
            If barIndex < _levels.Length Then
                _levels(barIndex) = _levels(barIndex - 1) * 0.66
                If _peaks IsNot Nothing _
                    Then _peaks(barIndex) = _peaks(barIndex - 1) * 0.66
            End If
        Catch
        End Try
    End Sub
End Class
