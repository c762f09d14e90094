' Builds a player bar that shows seek position, volume, rating, time labels, scrolling track text
' and a five-band level meter, and keeps them in step with playback. The constructor creates 31
' item slots whose indexes are the contract between layout, PaintItem and the mouse handlers, then
' subscribes handlers to NowPlayingQueue, PlaybackService and KeyBindings; DisposeItemImages
' removes the same 17 handlers. Queue and playback events funnel into UpdateTrackState and
' UpdateTimeLabels, which cache label text and invalidate a slot only when its text changes. The
' slider callbacks write back to PlaybackService. A System.Threading.Timer builds meter levels off
' the UI thread under _spectrumLock, and PaintItem draws the same bitmap under that lock.
Imports System.Drawing.Imaging
Imports MusicBee.Media

''' <summary>
''' Derived classes supply layout and hook points through the overridable members OnReset,
''' OnTrackInfoUpdated, UpdateSeekEnabled, UpdateToggleStates, UpdateTrackState, OnInvalidated and
''' OnDrawGrid.
''' </summary>
Friend MustInherit Class WaveformSeekBar2
    Inherits ItemBarBase

#Region "Variables"
    ''' <summary>
    ''' Set first in DisposeItemImages so that an animation tick already queued on the thread pool
    ''' returns without drawing.
    ''' </summary>
    Protected _isDisposed As Boolean = False
#End Region

#Region "Declarations"
    ''' <summary>
    ''' Captured when a seek drag starts and read when it ends, so a track that was paused before
    ''' the drag gets ajln(False) to undo the ajln(True) call made at drag start.
    ''' </summary>
    Private _stateBeforeSeek As PlayState
    Private _volumeTooltipShown As Boolean
    ''' <summary>
    ''' Text of whichever tooltip is showing, shared by the position and volume tooltips; Nothing
    ''' means none is showing, and each show call is skipped when the text is unchanged.
    ''' </summary>
    Private _tooltipText As String
    ''' <summary>
    ''' A sticky tooltip survives hovering other slots and is only removed by ClearHoverState.
    ''' </summary>
    Private _tooltipSticky As Boolean
    Protected _isLoading As Boolean
    Protected _isSuspended As Boolean
    Protected ReadOnly _toolTip As New ToolTip
    Protected ReadOnly _overlayPanel As MarqueeText
    Protected _skin As ColorSchemeSet
    Protected _overlayBounds As Rectangle

    '-- Utility Bar
    Protected _verticalOffset As Integer = 0
    Protected _horizontalOffset As Integer = 0
    Protected _textColor As Color
    Protected _customLayout As Boolean = False

    '-- Playback Progress Bar
    Protected _timeFont As Font
    Protected _ratingFont As Font
    Protected _labelFont As Font
    Protected _thumbSize As Size
    Protected _waveSize As Size
    Protected _buttonSize As Size
    Protected _totalAlignment As ContentAlignment = ContentAlignment.MiddleRight
    Protected _elapsedText As String = "0:00"
    Protected _elapsedAlignment As ContentAlignment = ContentAlignment.MiddleRight
    Protected _remainingText As String = "0:00"
    Protected _remainingAlignment As ContentAlignment = ContentAlignment.MiddleLeft
    Protected _timeText As String = "0:00:00"
    Protected _lastLoveBanState As Integer = 0
    ''' <summary>
    ''' Indexed by the love/ban state 0, 1 or 2 from UpdateTrackState; each entry is the image set
    ''' for slot 18.
    ''' </summary>
    Protected _ratingBitmaps As Bitmap()()
    Protected _ratingBitmapsAlt As Bitmap()()
    Protected ReadOnly _waveformView As New RatingControl(HostControl)
    Protected ReadOnly _positionSlider As New SliderState(HostControl)
    ''' <summary>
    ''' Serialises the seek calls that OnPositionChanged starts on thread-pool tasks, so that rapid
    ''' slider moves cannot run ajjs at the same time.
    ''' </summary>
    Protected ReadOnly _syncLock As New Object
    ''' <summary>
    ''' Holds the value returned by the last position slider Draw in PaintItem.
    ''' </summary>
    Protected _sliderValue As Single = 0
    Protected ReadOnly _volumeSlider As New SliderState(HostControl)
    Protected _detailsWindow As HoverPopup = Nothing

    Protected _artworkLocation As Point
    Protected _thumbRenderer As ColorScheme
    Protected _barRenderer As ColorScheme
    Protected _waveform As WaveformSeekBar
    Protected _spectrumBitmap As Bitmap
    ''' <summary>
    ''' Created with no due time, so it stays idle until Change is called; Change(0, 75) fires at
    ''' once and then every 75 ms.
    ''' </summary>
    Protected ReadOnly _animationTimer As New System.Threading.Timer(AddressOf OnAnimationTick)
    Protected _isAnimating As Boolean
    Private _timerBusy As Integer = 0 '-- guards re-entry of the animation timer
    ''' <summary>
    ''' Filled by ajly while paused; the meter reads only indexes 1 through 125.
    ''' </summary>
    Private ReadOnly _spectrumSamples As Single() = New Single(127) {}
    ''' <summary>
    ''' Level per band from the previous tick for the five meter columns; a new level is compared
    ''' with it to decide how fast the decay marker falls.
    ''' </summary>
    Private ReadOnly _peakLevels As Double() = New Double(4) {}
    ''' <summary>
    ''' Position of the thin decay marker per band, drawn above the bar in DrawSpectrum.
    ''' </summary>
    Private ReadOnly _decayLevels As Double() = New Double(4) {}
    Protected _brushBackground, _brushPeak, _brushMid, _brushLowIdle, _brushLowActive As SolidBrush
    Protected _baseColor, _contrastColor, _shadeStrong, _shadeMedium, _shadeLight, _shadeFaint As Color
    Protected ReadOnly _paintLock As New Object
    ''' <summary>
    ''' Guards _spectrumBitmap, its brushes and the level arrays across the timer thread, the paint
    ''' path and disposal.
    ''' </summary>
    Protected ReadOnly _spectrumLock As New Object
#End Region

#Region "Construction and Destruction"
    ''' <summary>
    ''' Builds the slot array, the marquee text and rating theme, then wires slider callbacks and
    ''' global playback events; every handler added here has a matching removal in
    ''' DisposeItemImages.
    ''' </summary>
    Public Sub New(Optional ByVal parent As Control = Nothing, Optional ByVal containerType As PanelKind = PanelKind.Control)
        MyBase.New(parent, containerType)
        ' The upper bound 30 gives 31 slots; each Index equals its array position, which PaintItem
        ' and the mouse handlers switch on.
        Items = New ItemSlot(30) {}
        For i As Integer = 0 To Items.Length - 1
            Dim slot As New ItemSlot
            slot.Index = i
            Items(i) = slot
        Next i
        Items(6).UseBitmapBackground = True

        '-- Position slider
        With _positionSlider
            .HighQuality = True
        End With

        '-- Scrolling text
        _overlayPanel = New MarqueeText(parent)
        _overlayPanel.SetHovered(SettingsHub.PlayerControlSettings.TextScroll AndAlso PlaybackService.ajie)

        '-- Rating
        With _waveformView
            .Theme.AccentColor = BarImageRenderer.SkinColors.xsu.xyy.Normal.AccentColor
            .Theme.HoverColor = BarImageRenderer.SkinColors.xsu.xyy.Pressed.AccentColor
        End With

        '-- Event handling
        _positionSlider.AddDragStarting(AddressOf OnPositionDragStarting)
        _positionSlider.AddValueChanged(AddressOf OnPositionChanged)
        ' On release, seeks to slider value times track length; for example 0.5 on a 240,000 ms
        ' track seeks to 120,000 ms. The seek runs only when a track exists and ajho is true, but
        ' ajlm and the pause restore always run.
        _positionSlider.AddDragEnded(Sub(sender, e)
                                         Dim track As MediaFile = PlaybackService.ajhh
                                         If track IsNot Nothing Then
                                             If PlaybackService.ajho Then
                                                 PlaybackService.ajjt(New PlaybackTime(CInt(_positionSlider.GetValue * track.GetDurationValue.Milliseconds)))
                                             End If
                                         End If
                                         PlaybackService.ajlm()
                                         ' Pairs with OnPositionDragStarting, which calls
                                         ' ajln(True) when the drag began from the paused state.
                                         If _stateBeforeSeek = PlayState.x3_Pause Then PlaybackService.ajln(False)
                                     End Sub)
        _volumeSlider.AddValueChanged(AddressOf OnVolumeSliderChanged)
        _waveformView.AddChangedHandler(AddressOf OnRatingChanged)
        ' Each handler checks GetEnabled itself, except the mute, volume and loading handlers,
        ' which always run.
        NowPlayingQueue.afbs(AddressOf OnNowPlayingChanged)
        NowPlayingQueue.afcc(AddressOf OnProgressChanged)
        NowPlayingQueue.afby(AddressOf OnPlayStateChanged)
        NowPlayingQueue.afbu(AddressOf OnTrackSelected)
        NowPlayingQueue.afcm(AddressOf OnTrackPlayed)
        NowPlayingQueue.AutoDj.AddAutoDjStarted(AddressOf OnAutoDjStarted)
        NowPlayingQueue.AutoDj.AddAutoDjStopped(AddressOf OnAutoDjStopped)
        NowPlayingQueue.afcu(AddressOf OnShuffleChanged)
        NowPlayingQueue.afcs(AddressOf OnRepeatChanged)
        NowPlayingQueue.afcw(AddressOf OnScrobbleChanged)
        PlaybackService.ajfq(AddressOf OnTrackLoadStarted)
        PlaybackService.ajfs(AddressOf OnTrackLoadEnded)
        PlaybackService.ajgg(AddressOf OnRefreshRequested)
        PlaybackService.ajgq(AddressOf OnMuteChanged)
        PlaybackService.ajgs(AddressOf OnVolumeChanged)
        PlaybackService.ajgu(AddressOf OnOutputChanged)
        KeyBindings.afyl(AddressOf OnLoadingChanged)
    End Sub
#End Region


#Region "Dispositions"
    ''' <summary>
    ''' Marks the bar disposed, unsubscribes the global events before anything is released so no
    ''' event reaches a freed object, then frees timer, meter resources, sliders, popups and tooltip
    ''' before the base cleanup.
    ''' </summary>
    Public Overrides Sub DisposeItemImages()
        _isDisposed = True
        '-- Event handling
        NowPlayingQueue.afbt(AddressOf OnNowPlayingChanged)
        NowPlayingQueue.afcd(AddressOf OnProgressChanged)
        NowPlayingQueue.afbz(AddressOf OnPlayStateChanged)
        NowPlayingQueue.afbv(AddressOf OnTrackSelected)
        NowPlayingQueue.afcn(AddressOf OnTrackPlayed)
        NowPlayingQueue.AutoDj.RemoveAutoDjStarted(AddressOf OnAutoDjStarted)
        NowPlayingQueue.AutoDj.RemoveAutoDjStopped(AddressOf OnAutoDjStopped)
        NowPlayingQueue.afcv(AddressOf OnShuffleChanged)
        NowPlayingQueue.afct(AddressOf OnRepeatChanged)
        NowPlayingQueue.afcx(AddressOf OnScrobbleChanged)
        PlaybackService.ajfr(AddressOf OnTrackLoadStarted)
        PlaybackService.ajft(AddressOf OnTrackLoadEnded)
        PlaybackService.ajgh(AddressOf OnRefreshRequested)
        PlaybackService.ajgr(AddressOf OnMuteChanged)
        PlaybackService.ajgt(AddressOf OnVolumeChanged)
        PlaybackService.ajgv(AddressOf OnOutputChanged)
        KeyBindings.afym(AddressOf OnLoadingChanged)
        '-- Disposal
        _animationTimer.Dispose()
        ' The bitmap and the five brushes are created together in DrawSpectrum, so they are freed
        ' together; taking the lock waits for a timer tick that is still drawing.
        SyncLock _spectrumLock
            If _spectrumBitmap IsNot Nothing Then
                _spectrumBitmap.Dispose()
                _spectrumBitmap = Nothing
                _brushPeak.Dispose()
                _brushMid.Dispose()
                _brushLowIdle.Dispose()
                _brushLowActive.Dispose()
                _brushBackground.Dispose()
            End If
        End SyncLock
        If _waveform IsNot Nothing Then
            _waveform.Release()
        End If
        _volumeSlider.Release()
        If _detailsWindow IsNot Nothing Then _detailsWindow.Dispose()
        _overlayPanel.Dispose()
        _positionSlider.Release()
        _toolTip.Dispose()
        MyBase.DisposeItemImages()
    End Sub
    Public Overridable Sub OnReset()
    End Sub
#End Region

#Region "Window"
    ''' <summary>
    ''' The rating view and both sliders keep their own owner reference, so they are rebound to the
    ''' new host together with HostControl.
    ''' </summary>
    Public Overrides Sub SetHostControl(ByVal host As Control)
        HostControl = host
        _waveformView.SetOwner(host)
        _positionSlider.SetOwner(host)
        _volumeSlider.SetOwner(host)
    End Sub
    Public Sub RefreshIfVisible() ' force re-painting
        ' ResizeBuffer needs a live window handle; before one exists the call is skipped.
        If HostControl.IsHandleCreated Then ResizeBuffer()
    End Sub
    ''' <summary>
    ''' After the base layout has recomputed slot bounds, the overlay and sliders are repositioned
    ''' to their slots (6 volume, 13 position, 19 rating), and the volume slider is resynced from
    ''' ajhz.
    ''' </summary>
    Protected Overrides Sub ResizeBuffer()
        MyBase.ResizeBuffer()
        UpdateOverlay(False)
        _volumeSlider.Bounds = Items(6).Bounds
        _volumeSlider.SetValue(PlaybackService.ajhz)
        _positionSlider.Bounds = Items(13).Bounds
        _waveformView.SetBounds(Items(19).Bounds)
    End Sub
#End Region

#Region "Layout"
    ''' <summary>
    ''' Picks the tint base from the cover image or falls back to the given color when there is no
    ''' image, ykm is set, or the color lookup throws.
    ''' </summary>
    Protected Sub ComputeBaseColor(ByVal image As FileServices.ImageCodec, ByVal fallback As Color)
        If image Is Nothing OrElse image.ykm Then
            _baseColor = fallback
        Else
            Try
                _baseColor = ArtworkService2.AlbumCoverHashStore.GetColor(ArtworkService2.GetTrackKey(PlaybackService.ajhh), image, BarAlignment.awp)
                ' Worked example: brightness 0.2 keeps 0.4; brightness 0.6 with xwf set gives 0.4
                ' × 1.3 = 0.52, plus 0.6 / 1.5 = 0.4, making 0.92, which the cap below cuts to
                ' 0.8.
                Dim amount As Double = 0.4
                Dim brightness As Single = _baseColor.GetBrightness
                If brightness > 0.25 AndAlso BarImageRenderer.DisplayConfig.xwf Then
                    amount *= 1.3 '-- if the image is too bright, noticably reduce the amount of color
                End If
                If brightness > 0.3 Then
                    amount += brightness / 1.5
                End If
                If amount > 0.8 Then amount = 0.8
                ' The computed amount is the blend amount between black and the cover color.
                _baseColor = ColorScheme.Blend(Color.Black, _baseColor, amount)
            Catch ex As Exception
                _baseColor = fallback
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Derives four opaque shades between a contrasting gray and _baseColor, so ComputeBaseColor
    ''' must run first; with contrast 0.1 the weights are 0.8, 0.6, 0.4 and 0.25.
    ''' </summary>
    Protected Sub ComputeShades(ByVal contrast As Single)
        _contrastColor = ColorScheme.GetContrastGray(_baseColor)
        _shadeStrong = ColorScheme.BlendOpaque(_contrastColor, _baseColor, 0.75 + contrast / 2)
        _shadeMedium = ColorScheme.BlendOpaque(_contrastColor, _baseColor, 0.5 + contrast)
        _shadeLight = ColorScheme.BlendOpaque(_contrastColor, _baseColor, 0.3 + contrast)
        _shadeFaint = ColorScheme.BlendOpaque(_contrastColor, _baseColor, 0.15 + contrast)
        ' Waveform colors are set only when a waveform exists and a base color was chosen;
        ' RenderAndInvalidate then redraws it with the new colors.
        If _waveform IsNot Nothing AndAlso Not _baseColor.IsEmpty Then
            _waveform.UnplayedColor = ColorScheme.Blend(_contrastColor, _baseColor, 0.45 + contrast / 2)
            _waveform.UnplayedColorOverride = ColorScheme.Blend(_contrastColor, _baseColor, 0.8 + contrast / 3)
            _waveform.PlayedColor = ColorScheme.Blend(_contrastColor, _baseColor, 0.3 + contrast / 2)
            _waveform.PlayedColorOverride = ColorScheme.Blend(_contrastColor, _baseColor, 0.2 + contrast / 2)
            _waveform.RenderAndInvalidate()
        End If
    End Sub
    ''' <summary>
    ''' Places the marquee over slot 11, shifted by _verticalOffset, and passes the width of slot
    ''' 9's texture image, or 1 when that background is not a TextureBrush.
    ''' </summary>
    Protected Sub UpdateOverlay(ByVal isVisible As Boolean)
        _overlayBounds = ToLocalRectangle(Items(11).Bounds)
        _overlayBounds.Y += _verticalOffset
        Dim textureWidth As Integer = 1
        Dim texture As TextureBrush = TryCast(Items(9).Background, TextureBrush)
        If texture IsNot Nothing Then
            textureWidth = texture.Image.Width
        End If
        _overlayPanel.ApplyLayout(BackBuffer.ymw, GetBounds, _overlayBounds, _horizontalOffset, textureWidth, isVisible)
    End Sub
    ''' <summary>
    ''' Each case draws one slot by its index; slots 8, 9, 10, 12, 14 and 18 are listed with no
    ''' action here.
    ''' </summary>
    Protected Overrides Sub PaintItem(ByVal e As PaintEventArgs, ByVal slot As ItemSlot)
        Select Case slot.Index
            Case 11 '-- Scrolling text
                If _overlayPanel._mode <> RenderMode2.vrq Then
                    _overlayPanel.Paint(e.Graphics, Nothing)
                End If
            Case 13 '-- Position Bar
                ' Draw returns a value that is cached in _sliderValue.
                _sliderValue = _positionSlider.Draw(e.Graphics, Nothing, Single.MinValue)
            Case 20 '-- Waveform
                _waveform.PaintBar(e)
            Case 6 '-- Volume bar
                _volumeSlider.Draw(e.Graphics, Nothing, Single.MinValue)
            Case 7 '-- Volume level
                _skin.Normal.DrawAlignedText(e.Graphics, PlaybackService.ajic, Fonts.SmallerFont, slot.Bounds, ContentAlignment.MiddleLeft, TextFlags.None, TextTrimming.None, 1)
            Case 19 '-- Rating
                _waveformView.swh(e.Graphics, True)
            Case 15 '-- Elapsed time
                TextRenderHelper.DrawText(e.Graphics, _elapsedText, _timeFont, _textColor, slot.Bounds, _elapsedAlignment, TextFlags.None, TextTrimming.None)
            Case 16 '-- Remaining time
                TextRenderHelper.DrawText(e.Graphics, _remainingText, _timeFont, _textColor, slot.Bounds, _remainingAlignment, TextFlags.None, TextTrimming.None)
            Case 17 '-- Time
                Dim bounds As Rectangle = slot.Bounds
                ' The same offset is applied in UpdateTimeLabels when invalidating slot 17, so
                ' paint and invalidation cover the same rectangle.
                If BarImageRenderer.ExtraSpacing = 0 Then
                    bounds.Y += _verticalOffset
                End If
                TextRenderHelper.DrawText(e.Graphics, _timeText, _timeFont, _textColor, bounds, _totalAlignment, TextFlags.SingleLine, TextTrimming.None)
            Case 21 '-- Spectrum
                SyncLock _spectrumLock
                    ' If the timer has not yet created the bitmap, it is built here from all-zero
                    ' levels so the slot still shows the empty meter grid.
                    If _spectrumBitmap Is Nothing Then DrawSpectrum(New Double(4) {}, New Double(4) {})
                    e.Graphics.DrawImage(_spectrumBitmap, Items(21).GetLocation)
                End SyncLock
            Case 12, 9, 10, 14, 18, 8
                '-- no action
        End Select
    End Sub
#End Region

#Region "Playback"
    ''' <summary>
    ''' Re-applies the state of the track from ajhh and recomputes whether the marquee scrolls.
    ''' </summary>
    Public Sub RefreshState() ' refresh track state
        UpdateTrackState(PlaybackService.ajhh)
        _overlayPanel.SetHovered(GetEnabled AndAlso SettingsHub.PlayerControlSettings.TextScroll AndAlso PlaybackService.ajie)
    End Sub
    ''' <summary>
    ''' Ignored while the bar is disabled; the window title is pushed to StatusReporter only when a
    ''' waveform exists and the dark-theme check passes.
    ''' </summary>
    Private Sub OnNowPlayingChanged()
        If GetEnabled() Then
            Dim track As MediaFile = PlaybackService.ajhh
            UpdateTrackState(track)
            If _waveform IsNot Nothing Then
                _waveform.SetTrack(track)
                If Not BarImageRenderer._forceDarkTheme OrElse BarImageRenderer.DisplayConfig.xxf Then
                    StatusReporter.ikj(NowPlayingQueue.GetWindowTitle(track))
                End If
            End If
            UpdateToggleStates()
        End If
    End Sub
    ''' <summary>
    ''' The slider is put into its animating state first, so UpdateSeekEnabled then hides the thumb
    ''' for the whole load.
    ''' </summary>
    Private Sub OnTrackLoadStarted(ByVal track As MediaFile)
        If GetEnabled() Then
            _positionSlider.SetAnimating(True)
            UpdateSeekEnabled(track)
            UpdateTrackState(track)
        End If
    End Sub
    Private Sub OnTrackLoadEnded()
        If GetEnabled() Then
            _positionSlider.SetAnimating(False)
        End If
    End Sub
    Private Sub OnTrackSelected(ByVal track As MediaFile)
        If GetEnabled() Then
            UpdateTrackState(track)
            UpdateSeekEnabled(track)
            If _waveform IsNot Nothing Then
                _waveform.SetTrack(track)
                If Not BarImageRenderer._forceDarkTheme OrElse BarImageRenderer.DisplayConfig.xxf Then
                    StatusReporter.ikj(NowPlayingQueue.GetWindowTitle(track))
                End If
            End If

            ' Clearing the previous peaks makes the next tick treat every band as rising, so decay
            ' markers restart from the new levels; the timer is restarted at once with a 75 ms
            ' period.
            If _isAnimating Then
                SyncLock _spectrumLock
                    Array.Clear(_peakLevels, 0, 5)
                End SyncLock
                _animationTimer.Change(0, 75)
            End If
        End If
    End Sub
    Private Sub OnTrackPlayed(ByVal track As MediaFile)
        If GetEnabled() Then
            UpdateTrackState(track)
        End If
    End Sub
    Private Sub OnRefreshRequested()
        If GetEnabled() Then
            UpdateTimeLabels(PlaybackService.ajhh)
        End If
    End Sub
    Private Sub OnPlayStateChanged(ByVal oldState As PlayState, ByVal newState As PlayState)
        ' Transitions into x8_Init skip the repaint block, but the marquee hover state below is
        ' updated on every state change.
        If GetEnabled() AndAlso newState <> PlayState.x8_Init Then
            UpdateSeekEnabled(PlaybackService.ajhh)
            OnInvalidated()
            If newState = PlayState.x7_Playing Then
                HostControl.Invalidate(_positionSlider.Bounds)
            End If
            ' Restarts the meter timer when buffering ends in pause, because the playing branch of
            ' the tick can leave the timer unarmed.
            If _isAnimating AndAlso oldState = PlayState.x6_Buffering AndAlso newState = PlayState.x3_Pause Then
                _animationTimer.Change(0, 75)
            End If
        End If
        ' The marquee scrolls only when the bar is enabled, text scrolling is set and ajie is
        ' true.
        _overlayPanel.SetHovered(GetEnabled AndAlso SettingsHub.PlayerControlSettings.TextScroll AndAlso PlaybackService.ajie)
    End Sub
    Private Sub OnProgressChanged(ByVal value As Boolean)
        If GetEnabled() Then
            UpdateToggleStates()
        End If
    End Sub
    Private Sub OnShuffleChanged()
        If GetEnabled() Then
            OnInvalidated()
            HostControl.Invalidate(Items(25).Bounds)
        End If
    End Sub
    Private Sub OnAutoDjStarted()
        If GetEnabled() Then
            OnInvalidated()
            HostControl.Invalidate(Items(25).Bounds)
        End If
    End Sub
    Private Sub OnAutoDjStopped(ByVal args As PlayerEventArgs)
        If GetEnabled() Then
            OnInvalidated()
            HostControl.Invalidate(Items(25).Bounds)
        End If
    End Sub
    Private Sub OnRepeatChanged()
        If GetEnabled() Then
            OnInvalidated()
            HostControl.Invalidate(Items(24).Bounds)
        End If
    End Sub
    Private Sub OnScrobbleChanged()
        If GetEnabled() Then
            OnInvalidated()
            HostControl.Invalidate(Items(23).Bounds)
        End If
    End Sub
    Protected Overridable Sub OnTrackInfoUpdated(ByVal track As MediaFile)
        _overlayPanel.SetText(NowPlayingQueue.GetWindowTitle(track))
    End Sub
    ''' <summary>
    ''' The thumb is drawn only for a non-stream track while the slider is not animating and the
    ''' state is not x7_Playing.
    ''' </summary>
    Protected Overridable Sub UpdateSeekEnabled(ByVal track As MediaFile)
        _positionSlider.DrawThumb = Not _positionSlider.GetAnimating AndAlso PlaybackService.ajde <> PlayState.x7_Playing AndAlso track IsNot Nothing AndAlso Not track.IsStream
    End Sub
    ''' <summary>
    ''' Each button is shown or hidden only when its visibility actually changes, which keeps
    ''' repaints to the slots that changed.
    ''' </summary>
    Protected Overridable Sub UpdateToggleStates()
        '-- Previous
        Dim visible As Boolean = NowPlayingQueue.HasPrevious
        If visible <> Items(1).IsVisible Then
            Items(1).SetVisible(visible)
            HostControl.Invalidate(Items(1).Bounds)
        End If
        '-- Next
        visible = NowPlayingQueue.HasNext
        If visible <> Items(3).IsVisible Then
            Items(3).SetVisible(visible)
            HostControl.Invalidate(Items(3).Bounds)
        End If
        ' Slot 4 follows ajie, but it is repainted only when it is enabled.
        If PlaybackService.ajie <> Items(4).IsVisible Then
            Items(4).SetVisible(PlaybackService.ajie)
            If Items(4).IsEnabled Then HostControl.Invalidate(Items(4).Bounds)
        End If
    End Sub
    ''' <summary>
    ''' Refreshes marquee text, rating, love/ban images and time labels; a Nothing track sets rating
    ''' -1 and love/ban 0.
    ''' </summary>
    Protected Overridable Sub UpdateTrackState(ByVal track As MediaFile)
        If Items(11).IsEnabled Then
            OnTrackInfoUpdated(track)
        End If
        '-- Rating
        Dim loveBan As Integer
        If track Is Nothing Then
            loveBan = 0
            _waveformView.SetRating(-1)
        Else
            ' The stored value is divided by 20 with floating division, so 70 gives 3.5;
            ' OnRatingChanged multiplies by 20 again.
            _waveformView.SetRating(track.aega / 20)
            Select Case track.GetTagValue(TagCode.RatingLoveBan)
                Case "L"
                    loveBan = 1
                Case "B"
                    loveBan = 2
                Case Else
                    loveBan = 0
            End Select
        End If
        ' The cached state changes even when no bitmaps are loaded, so the images are not swapped
        ' if bitmaps arrive later without a state change.
        If loveBan <> _lastLoveBanState Then
            _lastLoveBanState = loveBan
            If _ratingBitmaps IsNot Nothing Then
                Items(18).Images = _ratingBitmaps(loveBan)
                If Items(18).IsEnabled Then HostControl.Invalidate(Items(18).Bounds)
            End If
        End If

        UpdateTimeLabels(track)
    End Sub
    ''' <summary>
    ''' Sets the slider fraction and the three label texts from ajih and the track length; labels
    ''' are repainted only when their text changes under ordinal comparison.
    ''' </summary>
    Protected Sub UpdateTimeLabels(ByVal track As MediaFile)
        Dim trackLength As Duration = If(track Is Nothing, Duration.Zero, track.GetDurationValue)
        ' A missing or stream track or a non-positive length puts the slider at 0 and avoids
        ' dividing by zero; otherwise 30,000 ms into a 120,000 ms track gives 0.25.
        Dim position As PlaybackTime = PlaybackService.ajih
        '-- Time display and bar
        If track Is Nothing OrElse track.IsStream OrElse trackLength.Milliseconds <= 0 Then
            _positionSlider.SetValue(0)
        Else
            _positionSlider.SetValue(position._milliseconds / trackLength.Milliseconds)
        End If
        If Items(15).IsEnabled Then '-- elapsed time
            ' Slot 15 shows time remaining, with a leading minus, only when slot 16 is disabled
            ' and PlayerShowRemaining is set.
            Dim showRemaining As Boolean = Not Items(16).IsEnabled AndAlso Settings.PlayerShowRemaining
            If showRemaining Then
                position = CType(trackLength.Milliseconds - position._milliseconds, PlaybackTime)
            End If
            Dim text As String
            If trackLength.Milliseconds = 0 Then
                text = "0:00"
            Else
                ' Style x3 is used for lengths of at least 1,000 ms and under 86,400,000 ms (one
                ' day); shorter or longer lengths use x5.
                If trackLength.Milliseconds >= 1000 AndAlso trackLength.Milliseconds < 86400000 Then
                    text = position.FormatWithStyle(TimeFormat.x3)
                Else
                    text = position.FormatWithStyle(TimeFormat.x5)
                End If
                If showRemaining Then text = "-" + text
            End If
            If String.Compare(text, _elapsedText, StringComparison.Ordinal) <> 0 Then
                _elapsedText = text
                If HostControl IsNot Nothing Then HostControl.Invalidate(Items(15).Bounds)
            End If
        End If
        If Items(16).IsEnabled Then
            Dim text As String
            If Not Settings.PlayerShowRemaining Then '-- duration
                text = trackLength.Format(TimeFormat.x3)
            Else '-- remaining time
                ' Position is truncated to whole seconds before subtracting: 61,700 ms becomes
                ' 61,000, so a 180,000 ms track passes 119,000 to ajim.
                Dim wholeSeconds As New PlaybackTime((position._milliseconds \ 1000) * 1000)
                text = "-" + Duration.Format(PlaybackService.ajim(trackLength.Milliseconds - wholeSeconds._milliseconds), TimeFormat.x3)
            End If
            If String.Compare(text, _remainingText, StringComparison.Ordinal) <> 0 Then
                _remainingText = text
                If HostControl IsNot Nothing Then HostControl.Invalidate(Items(16).Bounds)
            End If
        End If
        ' Slot 17 shows one combined string built by FormatAgainst, using the same vertical shift
        ' as PaintItem when invalidating.
        If Items(17).IsEnabled Then '-- time
            Dim text As String = position.FormatAgainst(trackLength, Settings.PlayerShowRemaining)
            If String.Compare(text, _timeText, StringComparison.Ordinal) <> 0 Then
                _timeText = text
                If HostControl IsNot Nothing Then
                    Dim bounds As Rectangle = Items(17).Bounds
                    If BarImageRenderer.ExtraSpacing = 0 Then
                        bounds.Y += _verticalOffset
                    End If
                    HostControl.Invalidate(bounds)
                End If
            End If
        End If
    End Sub
    '-- Position slider:
    Private Sub OnPositionDragStarting(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Cancelling here stops the drag when ajie or ajhn is false; otherwise the state is saved
        ' and a paused track gets ajln(True).
        If Not PlaybackService.ajie OrElse Not PlaybackService.ajhn Then
            e.Cancel = True
        Else
            _stateBeforeSeek = PlaybackService.ajde
            If _stateBeforeSeek = PlayState.x3_Pause Then PlaybackService.ajln(True)
        End If
    End Sub
    ''' <summary>
    ''' Each value change starts a seek on a thread-pool task; the slider value is read when the
    ''' task runs, so the latest position is used, and the tooltip update is marshalled back to the
    ''' UI thread.
    ''' </summary>
    Private Sub OnPositionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim track As MediaFile = PlaybackService.ajhh
        If Not track Is Nothing AndAlso PlaybackService.ajie Then
            Dim lengthMs As Integer = track.GetDurationValue.Milliseconds
            If lengthMs >= 0 Then
                System.Threading.Tasks.Task.Factory.StartNew(Sub()
                                                                 SyncLock _syncLock
                                                                     PlaybackService.ajjs(CLng(New PlaybackTime(CInt(lengthMs * _positionSlider.GetValue))), True, False)
                                                                 End SyncLock
                                                                 Program.InvokeOnUi(AddressOf UpdatePositionTooltip)
                                                             End Sub)
            End If
        End If
    End Sub
    Private Sub UpdatePositionTooltip()
        Dim track As MediaFile = PlaybackService.ajhh
        Dim text As String = Nothing
        If Not track Is Nothing AndAlso PlaybackService.ajie Then
            Dim lengthMs As Integer = track.GetDurationValue.Milliseconds
            If lengthMs >= 0 Then
                ' The tooltip time comes from the pixel under the mouse, not the slider value: the
                ' pixel fraction times track length, with ajig used when that gives a negative
                ' time.
                Dim position As PlaybackTime = New PlaybackTime(CInt(lengthMs * _positionSlider.PixelToValue(HostControl.PointToClient(Control.MousePosition))))
                If position._milliseconds < 0 Then position = PlaybackService.ajig
                text = position.FormatAgainst(track.GetDurationValue, Settings.PlayerShowRemaining)
                Dim chapter As String = PlaybackService.ajko(position)
                If chapter IsNot Nothing Then
                    text += "  -  " + chapter
                End If
            End If
        End If
        If text <> _tooltipText Then
            _tooltipText = text
            If text Is Nothing Then
                _toolTip.Hide(HostControl)
            Else
                Dim location As Point = Control.MousePosition
                Dim form As FormBase = TryCast(HostControl, FormBase)
                If form IsNot Nothing Then location += form.amnl
                ' The tooltip goes below the slider unless it would pass the bottom of the
                ' screen's working area, in which case it is raised above the cursor.
                If location.Y + _positionSlider.Bounds.Height + DisplayScale.ScaleTable(42) > Screen.GetWorkingArea(Control.MousePosition).Bottom Then
                    location.Y -= DisplayScale.ScaleTable(30)
                Else
                    location.Y += _positionSlider.Bounds.Height + DisplayScale.ScaleTable(16)
                End If
                _tooltipSticky = False
                _toolTip.Show(text, HostControl, HostControl.PointToClient(location))
            End If
        End If
    End Sub

    '-- Rating Bar:
    Private Sub OnRatingChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The rating is multiplied back by 20; a negative rating is stored as -1. The change is
        ' then passed to Program.UpdateTracks with TagCode.Rating.
        Dim track As MediaFile = PlaybackService.ajhh
        If Not track Is Nothing Then
            TrackLibrary.SetRating(track, If(_waveformView.GetRating < 0, -1, CInt(_waveformView.GetRating * 20)))
            Program.UpdateTracks(New MediaFile() {track}, TagCode.Rating, False)
        End If
    End Sub

    Protected Overridable Sub OnInvalidated()
    End Sub

    ''' <summary>
    ''' Runs even when the bar is disabled; while muted the volume slider shows 0, otherwise it
    ''' shows the stored volume ajhz.
    ''' </summary>
    Private Sub OnMuteChanged()
        OnInvalidated()
        HostControl.Invalidate(Items(5).Bounds)
        If PlaybackService.ajhx Then
            _volumeSlider.SetValue(0)
        Else
            _volumeSlider.SetValue(PlaybackService.ajhz)
        End If
        If Items(7).IsEnabled Then HostControl.Invalidate(Items(7).Bounds)
    End Sub
    Private Sub OnVolumeChanged()
        _volumeSlider.SetValue(PlaybackService.ajhz)
        HostControl.Invalidate(Items(6).Bounds)
        If Items(7).IsEnabled Then HostControl.Invalidate(Items(7).Bounds)
    End Sub
    ''' <summary>
    ''' Dragging the volume slider writes the new level and then unmutes, so a change is heard at
    ''' once.
    ''' </summary>
    Private Sub OnVolumeSliderChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        PlaybackService.ajia(_volumeSlider.GetValue)
        '-- Unmute if in effect
        If PlaybackService.ajhx Then
            PlaybackService.ajhy(False)
        End If
    End Sub

    Protected Sub ShowVolumeTooltip(ByVal sticky As Boolean)
        ' Muted shows 0%; otherwise ajhz 0.75 gives "75%". The tooltip is placed above the thumb
        ' and shown for 2000 ms.
        Dim text As String = (If(PlaybackService.ajhx, 0, CInt(PlaybackService.ajhz * 100))).ToString & "%"
        If text <> _tooltipText Then
            _volumeTooltipShown = True
            _tooltipText = text
            _tooltipSticky = sticky
            _toolTip.Show(text, HostControl, New Point(_volumeSlider.GetThumbBounds.X, _volumeSlider.Bounds.Y - (DisplayScale.LineHeight + DisplayScale.ScaleTable(15))), 2000)
        End If
    End Sub

    Private Sub OnOutputChanged()
        If GetEnabled() Then
            OnInvalidated()
            HostControl.Invalidate(Items(22).Bounds)
        End If
    End Sub
#End Region

#Region "Spectrum"
    ''' <summary>
    ''' Runs on a thread-pool thread every 75 ms while animating, and only while the bar and slot 21
    ''' are enabled, not suspended or disposed, and ShutdownState is x2_Spectrum.
    ''' </summary>
    Private Sub OnAnimationTick(ByVal state As Object)
        Static skipFrame As Boolean
        If GetEnabled() AndAlso Items(21).IsEnabled AndAlso Not _isSuspended AndAlso Not _isDisposed AndAlso Program.ShutdownState = ConnectionState.x2_Spectrum Then
            Try
                '-- double locking: a fast re-entry check first, then the lock on the drawing
                If System.Threading.Interlocked.Increment(_timerBusy) > 1 Then Return
                Dim level As Double
                Dim band, sample As Integer
                SyncLock _spectrumLock
                    ' Samples are read with ajly only in the pause state, and cleared when ajly
                    ' returns 0 or less; in every other state the buffer is zeroed.
                    If _spectrumBitmap IsNot Nothing Then
                        '-- Sample data
                        If PlaybackService.ajde = PlayState.x3_Pause Then
                            skipFrame = False
                            If PlaybackService.ajly(_spectrumSamples) <= 0 Then
                                Array.Clear(_spectrumSamples, 0, _spectrumSamples.Length)
                            End If
                        Else
                            Array.Clear(_spectrumSamples, 0, _spectrumSamples.Length)
                            ' While playing, alternate ticks re-arm the timer as one shot after 75
                            ' ms with no period; the tick after that leaves the timer as it is, so
                            ' it stops until another Change call restarts it.
                            If PlaybackService.ajde = PlayState.x7_Playing Then
                                If skipFrame Then
                                    skipFrame = False
                                Else
                                    skipFrame = True
                                    _animationTimer.Change(75, -1)
                                End If
                            End If
                        End If

                        ' Samples 1 to 125 are grouped in runs of 25, so bands close at 25, 50,
                        ' 75, 100 and 125, which fills exactly the five band slots.
                        level = 0
                        Dim previous As Double = 0
                        band = 0
                        sample = 1
                        Do
                            ' Square root times 400 scales a sample to 0 to 99.9; a sample of 0.01
                            ' gives 0.1 × 400 = 40.
                            Dim value As Double = Math.Sqrt(_spectrumSamples(sample)) * 4 * 100
                            If value > level Then
                                level = value
                                If level > 99.9 Then level = 99.9
                            End If
                            If sample Mod 25 = 0 Then
                                ' Each band is averaged with the previous band's level to smooth
                                ' neighbouring columns; band 0 averages with 0, which halves it.
                                level = (level + previous) / 2
                                If level >= _peakLevels(band) Then
                                    _decayLevels(band) = level
                                Else
                                    ' A falling level keeps the marker higher: new level 30 after
                                    ' a peak of 60 gives 30 + 50 = 80.
                                    _decayLevels(band) = level + 5 * _peakLevels(band) / 6
                                End If
                                previous = level
                                _peakLevels(band) = level
                                band += 1
                                level = 0
                            End If
                            sample += 1
                        Loop While sample <= 125
                        ' Redraws the bitmap and paints it straight to the host, outside the
                        ' normal paint cycle.
                        DrawSpectrum(_peakLevels, _decayLevels)
                        Using g As Graphics = HostControl.CreateGraphics
                            g.DrawImage(_spectrumBitmap, Items(21).GetLocation)
                        End Using
                    End If
                End SyncLock
            Catch
            Finally
                ' Always runs, including after the early Return, so the re-entry counter returns
                ' to its prior value.
                System.Threading.Interlocked.Decrement(_timerBusy)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Redraws the meter bitmap from the current levels under the lock without putting it on
    ''' screen.
    ''' </summary>
    Protected Sub RefreshWaveformPeaks()
        SyncLock _spectrumLock
            DrawSpectrum(_peakLevels, _decayLevels)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Draws five columns of stacked bars into a cached bitmap, filling from the bottom; the bitmap
    ''' and brushes are created on first use from the skin colors.
    ''' </summary>
    Private Sub DrawSpectrum(ByVal levels As Double(), ByVal decays As Double())
        Dim slot As ItemSlot = Items(21)
        Dim barHeight As Integer = DisplayScale.ScaleTable(2)
        Dim rowPitch As Integer = barHeight + DisplayScale.ScaleTable(1)
        ' Example: a 30-pixel slot with rowPitch 3 gives 10 rows.
        Dim rows As Integer = slot.GetHeight \ rowPitch
        Dim barWidth As Integer = DisplayScale.ScaleTable(5)
        Dim columnPitch As Integer = barWidth + DisplayScale.ScaleTable(2)
        If _spectrumBitmap Is Nothing Then
            ' The width fits five columns: four pitches plus the last bar with no gap after it. A
            ' height of 0 or less becomes 1 so the bitmap can still be created.
            _spectrumBitmap = New Bitmap(4 * columnPitch + barWidth, If(slot.GetHeight <= 0, 1, slot.GetHeight), PixelFormat.Format32bppPArgb)
            _brushPeak = New SolidBrush(BarImageRenderer.SkinColors.xsu.xzj)
            _brushMid = New SolidBrush(BarImageRenderer.SkinColors.xsu.xzi)
            _brushLowIdle = New SolidBrush(BarImageRenderer.SkinColors.xsu.xzh)
            _brushLowActive = New SolidBrush(BarImageRenderer.SkinColors.xsu.xzg)
            _brushBackground = New SolidBrush(BarImageRenderer.SkinColors.xsu.xzf)
        End If
        Try
            Dim lowBrush As SolidBrush
            ' The lowest zone uses the active brush while playing or when the output API is Upnp.
            If PlaybackService.ajde = PlayState.x7_Playing OrElse AppSettings.OutputDeviceSettings.OutputApi = AudioOutputMode.Upnp Then
                lowBrush = _brushLowActive
            Else
                lowBrush = _brushLowIdle
            End If
            Const zoneCount As Integer = 3
            ' With 10 rows, topRows is 3 and midRows is 3 + 7 \ 2 + 1 = 7, so rows 0 to 2 use the
            ' peak brush, 3 to 6 the mid brush and 7 to 9 the low brush.
            Dim topRows As Integer = rows \ zoneCount
            Dim midRows As Integer = topRows + (rows - topRows) \ 2 + 1
            Dim x As Integer = 0
            OnDrawGrid()
            Using g As Graphics = Graphics.FromImage(_spectrumBitmap)
                For band As Integer = 0 To 4
                    ' Level 60 with 10 rows gives 399 \ 100 = 3 empty rows at the top; level 0
                    ' gives 999 \ 100 = 9, so the bottom row is still lit.
                    Dim emptyRows As Integer = CInt((99.9 - levels(band)) * rows) \ 100
                    ' Moves the grid down by the leftover pixels, so it sits at the bottom when
                    ' the slot height is not a multiple of rowPitch.
                    Dim top As Integer = slot.GetHeight - rows * rowPitch
                    For row As Integer = 0 To rows - 1
                        Dim fill As Brush
                        If row < emptyRows Then
                            fill = _brushBackground
                        Else
                            Select Case row
                                Case Is < topRows
                                    fill = _brushPeak
                                Case Is < midRows
                                    fill = _brushMid
                                Case Else
                                    fill = lowBrush
                            End Select
                        End If
                        g.FillRectangle(fill, x, top + row * rowPitch, barWidth, barHeight)
                    Next row
                    ' Decay 80 with 10 rows and pitch 3 gives 597 \ 100 = 5; since 5 Mod 3 is 2,
                    ' which falls in the gap under a 2-pixel bar, it moves up one pixel to 4,
                    ' inside row 1.
                    Dim decayY As Integer = CInt((99.9 - decays(band)) * rows * rowPitch) \ 100

                    If decayY Mod rowPitch >= barHeight Then decayY -= DisplayScale.ScaleTable(1)
                    If decayY < 0 Then decayY = 0
                    ' The marker is drawn only above the last row, in the color of the zone its
                    ' pixel falls in.
                    If decayY < (rows - 1) * rowPitch Then
                        Select Case decayY
                            Case Is < topRows * rowPitch
                                g.FillRectangle(_brushPeak, x, top + decayY, barWidth, 1)
                            Case Is < midRows * rowPitch
                                g.FillRectangle(_brushMid, x, top + decayY, barWidth, 1)
                            Case Else
                                g.FillRectangle(lowBrush, x, top + decayY, barWidth, 1)
                        End Select
                    End If
                    x += columnPitch
                Next band
            End Using
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Called before each meter redraw; derived classes can draw a background here.
    ''' </summary>
    Protected Overridable Sub OnDrawGrid()
    End Sub
    ''' <summary>
    ''' Stores the loading flag and refreshes the buttons.
    ''' </summary>
    Private Sub OnLoadingChanged(ByVal loading As Boolean)
        _isLoading = loading
        UpdateToggleStates()
    End Sub
#End Region

#Region "Other"
    ''' <summary>
    ''' With no button held, it updates rating hover and swaps the volume thumb image; with the left
    ''' button held, mouse moves go to both sliders.
    ''' </summary>
    Public Overrides Sub ProcessMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.ProcessMouseMove(e)
        If e.Button = MouseButtons.None Then
            '-- Rating Bar
            If _waveformView.AutoInvalidate Then _waveformView.UpdateHover(e.Location)
            '-- Volume Bar
            If _volumeSlider.OverrideImage IsNot Nothing Then
                Dim overThumb As Boolean = _volumeSlider.GetThumbBounds.Contains(e.Location)
                If overThumb <> _volumeSlider.UseOverrideImage Then
                    ' The invalidation only queues a repaint, so setting the flag right after it
                    ' still takes effect in the next paint.
                    HostControl.Invalidate(_volumeSlider.Bounds)
                    _volumeSlider.UseOverrideImage = overThumb
                End If
            End If
        ElseIf e.Button = MouseButtons.Left Then
            '-- Track Position/Volume
            _positionSlider.OnMouseMove(e)
            _volumeSlider.OnMouseMove(e)
        End If
    End Sub
    ''' <summary>
    ''' Hover dispatch by slot: position tooltip for 13, waveform tooltip for 20, volume tooltip for
    ''' 6; any other slot hides a non-sticky tooltip.
    ''' </summary>
    Protected Overrides Sub __n008ccca834a86125a7019921(ByVal args As ItemMouseArgs)
        Select Case args.Slot.Index
            Case 13 '-- Position Bar
                UpdatePositionTooltip()
            Case 20
                If _waveform IsNot Nothing Then
                    _waveform.ShowTooltip(HostControl, args.Location, SettingsHub.ContentLayoutSettings.PlayerControlDock)
                End If
            Case 6
                ' Once the volume tooltip is showing it follows the mouse anywhere in slot 6;
                ' before that, the mouse must be within the thumb bounds grown by ScaleTable(2) on
                ' each side.
                If _volumeTooltipShown OrElse Rectangle.Inflate(_volumeSlider.GetThumbBounds, DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(2)).Contains(args.Location) Then
                    ShowVolumeTooltip(False)
                End If
            Case Else
                If _tooltipText IsNot Nothing AndAlso Not _tooltipSticky Then
                    _volumeTooltipShown = False
                    _toolTip.Hide(HostControl)
                    _tooltipText = Nothing
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Clears all hover state, including sticky tooltips, and hides the waveform tooltip by passing
    ''' PanelPlacement.NotDisplayed.
    ''' </summary>
    Public Overrides Sub ClearHoverState(ByVal e As System.EventArgs)
        MyBase.ClearHoverState(e)
        '-- Rating Bar
        If _waveformView.AutoInvalidate Then _waveformView.ClearHover()
        '-- Waveform tooltip
        If _waveform IsNot Nothing Then
            _waveform.ShowTooltip(HostControl, Point.Empty, PanelPlacement.NotDisplayed)
        End If
        '-- Tooltip
        If _tooltipText IsNot Nothing Then
            _volumeTooltipShown = False
            _toolTip.Hide(HostControl)
            _tooltipText = Nothing
        End If
    End Sub
    Protected Sub SetVolume(ByVal value As Double)
        _volumeSlider.SetValue(value)
    End Sub
    ''' <summary>
    ''' Slots 24 and 25 are the ones invalidated by the repeat, shuffle and AutoDj handlers; they
    ''' are repainted on release too.
    ''' </summary>
    Protected Overrides Sub OnItemMouseUp(ByVal args As ItemMouseArgs)
        Select Case args.Slot.Index
            Case 24, 25
                HostControl.Invalidate(args.Slot.Bounds)
        End Select
    End Sub
    ''' <summary>
    ''' Both sliders are told about every release, wherever it happens, so a drag ends even when the
    ''' pointer has left the slider.
    ''' </summary>
    Public Overrides Sub HandleMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.HandleMouseUp(e)
        '-- Position Bar
        _positionSlider.OnMouseUp()
        '-- Volume Bar
        _volumeSlider.OnMouseUp()
    End Sub
    ''' <summary>
    ''' Mouse events outside GetBounds are not passed to the base handler.
    ''' </summary>
    Public Overrides Sub __ndbeedf7c18e795c37b80a12d(ByVal e As System.Windows.Forms.MouseEventArgs)
        If GetBounds().Contains(e.Location) Then
            MyBase.__ndbeedf7c18e795c37b80a12d(e)
        End If
    End Sub


    Private Sub OnDetailsValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If _detailsWindow IsNot Nothing Then
            PlaybackService.ajia(_detailsWindow.GetBoundValue)
        End If
    End Sub
    Private Sub OnDetailsClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        If _detailsWindow IsNot Nothing Then _detailsWindow.Dispose() : _detailsWindow = Nothing
        '-- Unmute sound
        If PlaybackService.ajhz > 0 AndAlso PlaybackService.ajhx Then
            PlaybackService.ajhy(False)
        End If
        HostControl.Invalidate(Items(7).Bounds)
    End Sub

#End Region
End Class
