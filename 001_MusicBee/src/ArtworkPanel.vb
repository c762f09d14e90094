' Builds and paints a now-playing artwork view: a cached back buffer (album cover, colour mix or
' artist picture), a separate cover layer, track text, a level meter or seek bar, and optional
' album, lyrics and biography child panels. ApplyState reads Config.almt to pick mode and sizes,
' creates or disposes child panels and, after a mode change, clears the track caches and calls
' SetTrack. SetTrack compares artist, sort and artwork keys with cached ones and requests only
' what changed. Artwork and artist-picture callbacks redraw the buffers under _bufferLock and end
' in CompleteRender, which enables panels queued during initialisation; theatre and playlist modes
' bypass this path.
Imports System.Drawing.Drawing2D

Partial Friend Class ArtworkPanel
	Inherits TooltipControl
	Implements IGridSource, IColorSource, IChildContainer, IMessageFilter

	''' <summary>
	''' Signature of StepChanged: an edge plus the same delta that OnResizeDrag has just subtracted
	''' from Config._index.
	''' </summary>
	Public Delegate Sub StepChangedHandler(edge As BarAlignment, delta As Integer)

	''' <summary>
	''' Raised by OnScrollStep after Config._index has already been changed, so handlers read the
	''' new side-panel width in place.
	''' </summary>
	Public Event StepChanged As StepChangedHandler

	Public _isLocked As Boolean = False
	Public _palette As ColorScheme
	''' <summary>
	''' Layout settings read everywhere: Config.almt holds the mode and slot kinds, Config._index is
	''' the side-panel width used by GetSidePanelWidth, GetBufferSize and DrawPanelBackground,
	''' _isHidden feeds _isCollapsed and _isReadOnly stops OnPaint from drawing the track text.
	''' </summary>
	Public ReadOnly Config As New ItemState
	Private ReadOnly _viewKind As ViewKind
	''' <summary>
	''' True from construction or a mode change until the first render finishes; while set, new
	''' child panels are attached disabled and queued in _pendingControls, and LayoutSeekBar does
	''' not load the track. ShowNoArtwork, the three Render methods, ShowArtistPicture and
	''' OnArtistPictureCompleted clear it.
	''' </summary>
	Private _isInitialising As Boolean = True
	''' <summary>
	''' Set when SetTrack is called in theatre or playlist mode, so OnVisibleChanged replays
	''' SetTrack once the control is visible and enabled.
	''' </summary>
	Protected _pendingShow As Boolean = False
	''' <summary>
	''' Keys of the last track shown. SetTrack reloads the artist picture, text or artwork only when
	''' the matching key differs; Nothing and -1 mean nothing is cached, so after ApplyState or a
	''' null track clears them the next track reloads every part.
	''' </summary>
	Private _cachedArtistKey As String = Nothing
	Private _cachedArtworkKey As String = Nothing
	Private _cachedSortKey As Long = -1L
	Protected _currentTrack As MediaFile = PlaybackService.ajhh()
	''' <summary>
	''' Mode in effect. ApplyState copies Config.almt.aika here only when it detects a change, so
	''' the pair tells whether a full reload is due; mode 0 and modes from 4 up get special handling
	''' in layout and OnPaint.
	''' </summary>
	Protected _viewMode As ViewMode3 = ViewMode3.NotDefined
	Protected _isFullScreenMode As Boolean = False
	''' <summary>
	''' Config.almt.aikl last applied in colour-mix mode; another value there counts as a mode
	''' change in ApplyState, and outside colour mix it is reset to Control.
	''' </summary>
	Private _mixPanelKind As PanelKind = PanelKind.Control
	Private _isFullSize As Boolean
	Private _useMeterColors As Boolean
	Protected _backgroundImage As FileServices.Anchor = Nothing
	''' <summary>
	''' _bufferRect is the area covered by _backBuffer; _fillRect and _imageRect are rewritten by
	''' each render, _imageRect receiving the fitted image bounds from ImageLoader.faj in
	''' ShowArtistPicture.
	''' </summary>
	Private _bufferRect As Rectangle
	Private _fillRect As Rectangle
	Private _imageRect As Rectangle
	Private _panelBackColor As Color
	Private _panelForeColor As Color
	''' <summary>
	''' Colour taken from the album cover in artist-picture mode for the meter; while empty
	''' UpdateMeterColors falls back to mid grey (128,128,128).
	''' </summary>
	Private _artistPictureColor As Color = Color.Empty
	Private _usesArtworkColor As Boolean = False
	''' <summary>
	''' Target full-size state computed by ApplyState; _isFullSize follows it, and any difference
	''' between the two forces the child panels to reload.
	''' </summary>
	Private _requestedFullSize As Boolean
	''' <summary>
	''' _tintLevel darkens artist-picture backgrounds: 0 in every other mode, 0.3 normally, 0.54 or
	''' 0.66 when more content overlays the picture. _dimLevel is three quarters of it, recomputed
	''' by DrawPanelBackground.
	''' </summary>
	Private _tintLevel As Single
	Private _dimLevel As Single
	''' <summary>
	''' Dark base blended into the placeholder background, the no-cover tint and the placeholder
	''' meter colour.
	''' </summary>
	Private ReadOnly _baseDarkColor As Color = Color.FromArgb(40, 40, 40)
	Protected _contentRect As Rectangle
	Private _biographyTextRect As Rectangle
	Private _headerRect As Rectangle
	Protected _trackListRect As Rectangle
	Protected _sideRect As Rectangle
	''' <summary>
	''' Copy of Config._isHidden; when set the side panel is not painted and GetArtOffset returns 0.
	''' </summary>
	Protected _isCollapsed As Boolean
	Private _leftPanelKind As PanelKind = PanelKind.Control
	Private _bottomPanelKind As PanelKind = PanelKind.Control
	''' <summary>
	''' Set once an artist picture (or, in OnArtistPictureCompleted, the album artwork) has been
	''' rendered; it enables the dimming layer and direct lyric and biography reloads, and every
	''' artist change resets it.
	''' </summary>
	Private _artistPictureLoaded As Boolean = False
	''' <summary>
	''' Zero lets GetMeterHeight derive the height from the mode and layout.
	''' </summary>
	Private _meterHeightOverride As Integer = 0
	Private _showLevelMeter As Boolean
	Private _showSeekBar As Boolean
	Protected _showsTextInfo As Boolean
	''' <summary>
	''' Guards _isLoadingArtistPicture, written by the rotator callbacks and read by
	''' OnArtworkLoaded; SetTrack can run the rotator listener on a thread-pool task, so these may
	''' run off the UI thread.
	''' </summary>
	Private ReadOnly _loadLock As Object = New Object
	''' <summary>
	''' True while a new artist picture is expected; OnArtworkLoaded then leaves the art rect alone
	''' and the artist-picture callbacks do the repaint.
	''' </summary>
	Private _isLoadingArtistPicture As Boolean = False
	''' <summary>
	''' Darkened copy of the artist picture for colour-mix mode, kept between renders at the target
	''' size and drawn into the buffer at _mixImageRect. ApplyState disposes it once the mode or
	''' Config.almt.aikl no longer calls for it.
	''' </summary>
	Private _mixImage As FileServices.ImageCodec
	Private _mixImageRect As Rectangle
	''' <summary>
	''' Separate surface holding only the cover; OnPaint draws it at _artRect shifted by
	''' _coverOffset with size _coverSize.
	''' </summary>
	Private _coverLayer As FileServices.Anchor = New FileServices.Anchor()
	Private _artRect As Rectangle
	Private _coverOffset As Size
	Private _coverSize As Size
	Private _layoutOrientation As Orientation
	''' <summary>
	''' When set, RenderLargeCover also paints the cover layer into the back buffer, so the cover
	''' becomes part of the background.
	''' </summary>
	Private _drawCoverInBackground As Boolean
	Private _centerCover As Boolean = False
	''' <summary>
	''' True until artwork for the current track arrives; while set the artwork menu gets -1 instead
	''' of an index and double-click opens no viewer.
	''' </summary>
	Private _noArtwork As Boolean = True
	Private _trackInfoHeight As Integer
	Private _trackInfoRect As Rectangle
	Private _suspendResize As Boolean = False
	''' <summary>
	''' Child panels attached during initialisation and kept disabled until EnablePendingControls
	''' runs from CompleteRender.
	''' </summary>
	Private ReadOnly _pendingControls As New List(Of TooltipControl)
	''' <summary>
	''' Guards _backBuffer and everything drawn into it; OnPaint copies from the buffer under the
	''' same lock while callbacks may be redrawing it.
	''' </summary>
	Private ReadOnly _bufferLock As Object = New Object
	Private ReadOnly _trackInfo As New TrackInfoPanel(Me)
	Private ReadOnly _levelMeter As New LevelMeter(Me)
	Private _seekBar As WaveformSeekBar
	Private ReadOnly _spinner As New SpinnerAnimator(Me)
	Protected _currentPanel As NowPlayingPanel
	Protected _albumView As NowPlayingPanel
	Protected _trackPanel As NowPlayingPanel
	Protected _lyricsHost As PluginHost
	Private _theatreError As Exception
	Protected _lyricsPanel As LyricsView
	Protected _biographyPanel As BiographyPanel
	Protected _extraPanel As WaveformSeekBar2
	Private _themeColors As ColorScheme
	Private _panelColors As ColorScheme
	Private _textColors As ColorScheme
	Private _infoColors As ColorScheme
	''' <summary>
	''' Subscription id from the artist-picture rotator, -1 when not subscribed. SetTrack subscribes
	''' on demand and ApplyState unsubscribes when neither artist-picture nor
	''' colour-mix-with-artist-picture is active.
	''' </summary>
	Private _rotatorId As Integer = -1
	''' <summary>
	''' Index reported by the last artwork change, reset to 0 for each new artwork key and passed to
	''' the artwork context menu.
	''' </summary>
	Private _artworkIndex As Integer = 0
	Private _trackMenu As ArtworkContextMenu
	Private _artworkMenu As ArtworkContextMenu2
	''' <summary>
	''' Cached background; renders paint into it once and OnPaint only blits it, plus the layers
	''' drawn over it.
	''' </summary>
	Private ReadOnly _backBuffer As FileServices.Anchor = New FileServices.Anchor()
	Private ReadOnly _smallArtSize As Integer
	Private ReadOnly _largeArtSize As Integer
	''' <summary>
	''' Translucent black placed behind child panels when the background is not plain (compact
	''' player in artist-picture mode).
	''' </summary>
	Private ReadOnly _overlayColor As Color = Color.FromArgb(100, 0, 0, 0)

	''' <summary>
	''' Computed once when the class is first used; IsDarkTheme likewise captures the skin's
	''' darkness at that moment and does not follow later skin changes.
	''' </summary>
	Private Shared ReadOnly ScaledGap As Integer = DisplayScale.ScaleTable(10)
	Private Shared ReadOnly IsDarkTheme As Boolean = ColorScheme.IsDark(BarImageRenderer.SkinColors.xrl.hac.BackColor)

	''' <summary>
	''' Fixes the view kind, default skin colours and the two art sizes, then subscribes to artwork
	''' changes and three queue events; Dispose removes the same handlers. The spinner and meter
	''' start stopped until ApplyState turns the meter on.
	''' </summary>
	Public Sub New(viewType As ViewKind, Optional kind As PanelKind = PanelKind.Control)
		MyBase.New(CInt(kind))
		_viewKind = viewType
		_themeSet = BarImageRenderer.SkinColors.xrd.yaw
		AllowDrop = True
		_spinner.SetRunning(False)
		_levelMeter.SetEnabled(False)
		_trackInfo.Options.uxg = TextImageRelation.Overlay
		_trackInfo.Options.uxd = ViewMode.Default
		_trackInfo.Options.uxh = True
		_trackInfo.Options.uxm = True
		_infoColors = BarImageRenderer.SkinColors.xro
		' Other views fall back to a fixed (75,25,25) band with light text when the skin leaves
		' the info colour empty; the now-playing view derives it from the main skin colours
		' instead and uses larger art sizes.
		If viewType <> ViewKind.NowPlaying Then
			If _infoColors.BackColor.IsEmpty Then
				_infoColors.BackColor = Color.FromArgb(75, 25, 25)
				_infoColors.AccentColor = Color.FromArgb(235, 235, 235)
			End If
			_smallArtSize = DisplayScale.ScaleTable(110)
			_largeArtSize = DisplayScale.ScaleValue(150)
		Else
			If _infoColors.BackColor.IsEmpty Then
				_infoColors.BackColor = BarImageRenderer.SkinColors.xrl.hac.BlendWithBack(0.15)
				_infoColors.AccentColor = BarImageRenderer.SkinColors.xrl.hac.AccentColor
			End If
			_smallArtSize = DisplayScale.ScaleValue(130)
			_largeArtSize = DisplayScale.ScaleValue(180)
		End If
		ArtworkService2.ArtworkRetriever.AddArtworkChanged(New ArtworkService2.ArtworkRetriever.ArtworkChangedHandler(AddressOf OnArtworkChanged))
		NowPlayingQueue.afbs(New NowPlayingQueue.VoidHandler(AddressOf OnPlayingTrackChanged))
		NowPlayingQueue.afbu(New NowPlayingQueue.TrackSelectedHandler(AddressOf OnTrackSelected))
		NowPlayingQueue.afcm(New NowPlayingQueue.TrackPlayedHandler(AddressOf OnTrackSelected))
	End Sub

	''' <summary>
	''' Detaches the message filter and every event and rotator subscription first, so no callback
	''' reaches the cover layer, buffer, meter or child panels released below; each optional panel
	''' is checked because any of them can be absent in the current mode.
	''' </summary>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Application.RemoveMessageFilter(Me)
		ArtworkService2.ArtworkRetriever.RemoveArtworkChanged(New ArtworkService2.ArtworkRetriever.ArtworkChangedHandler(AddressOf OnArtworkChanged))
		NowPlayingQueue.afbt(New NowPlayingQueue.VoidHandler(AddressOf OnPlayingTrackChanged))
		NowPlayingQueue.afbv(New NowPlayingQueue.TrackSelectedHandler(AddressOf OnTrackSelected))
		NowPlayingQueue.afcn(New NowPlayingQueue.TrackPlayedHandler(AddressOf OnTrackSelected))
		ArtistData.ArtworkLocator.ArtworkRotator.Unsubscribe(_rotatorId)

		If _mixImage IsNot Nothing Then _mixImage.Dispose()
		_coverLayer.Dispose()
		_backBuffer.Dispose()
		_levelMeter.Release()

		If _seekBar IsNot Nothing Then _seekBar.Release()

		_spinner.Release()

		' The plugin host goes first so OnLyricsDisposing still sees a live host;
		' OnReleaseResources then lets subclasses clean up before the child panels are disposed.
		DisposeLyricsHost()

		OnReleaseResources()
		If _extraPanel IsNot Nothing Then _extraPanel.DisposeItemImages()

		If _albumView IsNot Nothing Then
			_albumView.Dispose()
		End If

		If _lyricsPanel IsNot Nothing Then
			_lyricsPanel.Dispose()
		End If

		If _biographyPanel IsNot Nothing Then
			_biographyPanel.Dispose()
		End If

		If _trackMenu IsNot Nothing Then
			_trackMenu.Dispose()
		End If

		If _artworkMenu IsNot Nothing Then
			_artworkMenu.Dispose()
		End If

		MyBase.Dispose(disposing)
	End Sub

	''' <summary>
	''' Detaches the theatre plugin host, calling OnLyricsDisposing first; once the field is Nothing
	''' further calls do nothing, so ApplyState can call it on every pass.
	''' </summary>
	Protected Sub DisposeLyricsHost()
		If _lyricsHost IsNot Nothing Then
			OnLyricsDisposing()
			_lyricsHost.Detach()
			_lyricsHost = Nothing
		End If
	End Sub

	Protected Overridable Sub OnReleaseResources()
	End Sub

	Protected Overridable Sub OnLyricsDisposing()
	End Sub

	''' <summary>
	''' Registers as an application message filter once the control exists; Dispose removes it.
	''' </summary>
	Protected Overrides Sub OnCreateControl()
		Application.AddMessageFilter(Me)
	End Sub

	''' <summary>
	''' Suppressing the panel reapplies the whole state without cross-fade.
	''' </summary>
	Public Overrides Sub MarkSuppressed()
		ApplyState(False)
	End Sub

	''' <summary>
	''' Rebuilds the panel from Config: drops the plugin host, picks mode and flags, recomputes
	''' colours, creates, configures or disposes the album, lyrics and biography panels, lays out,
	''' and then either reloads the whole track (first run or mode change) or only redraws the
	''' background.
	''' </summary>
	Public Overrides Sub ApplyState(Optional ByVal isCrossFade As Boolean = False)
		' Set again below only when the album view is kept, so grid-source calls see Nothing
		' otherwise.
		_currentPanel = Nothing

		DisposeLyricsHost()

		If _mixImage IsNot Nothing Then
			' The mix image is reused only while the mode stays colour mix with Config.almt.aikl
			' equal to ArtistPicture.
			If Config.almt.aika <> ViewMode3.AlbumColorMix OrElse Config.almt.aikl <> PanelKind.ArtistPicture Then
				_mixImage.Dispose()
				_mixImage = Nothing
				_mixImageRect = Rectangle.Empty
			End If
		End If

		' Playlist mode keeps the subclass resources released here in every other mode.
		If Config.almt.aika <> ViewMode3.Playlist Then
			OnReleaseResources()
		End If

		_drawCoverInBackground = False
		Dim forceLoad, plainBackground, modeChanged As Boolean
		Dim intensity As Integer
		Dim lyricsLarge, biographyLarge As Boolean

		' Theatre and playlist take the whole area: child panels are detached but kept for a later
		' return, and the method exits before any normal layout or colour work.
		Select Case Config.almt.aika
			Case ViewMode3.TheatreMode, ViewMode3.Playlist
				_isSuppressed = True
				_viewMode = Config.almt.aika
				_isFullScreenMode = True
				_showSeekBar = False
				_trackInfo.Options.uxe = Config.almt.aikj
				If _albumView IsNot Nothing Then _albumView.DetachFromParent()
				If _lyricsPanel IsNot Nothing Then DirectCast(_lyricsPanel, ScrollHost).DetachFromParent()
				If _biographyPanel IsNot Nothing Then DirectCast(_biographyPanel, ScrollHost).DetachFromParent()
				If _viewMode = ViewMode3.TheatreMode Then
					ShowTheatre()
				Else
					If _trackPanel IsNot Nothing Then _trackPanel.ApplyState(isCrossFade)
					OnTheatreLayout()
				End If
				Invalidate()
				Return
		End Select

		_isFullScreenMode = False

		' In mode 0 the compact player always draws the cover in the background with text and
		' forces Config.almt.aikm to Control; other views put the cover in the background only
		' when aikk is 0 and aikm is Control.
		If Config.almt.aika = 0 Then
			If _viewKind = ViewKind.CompactPlayer Then
				_drawCoverInBackground = True
				_showsTextInfo = True
				Config.almt.aikm = PanelKind.Control
			Else
				_drawCoverInBackground = Config.almt.aikk = 0 AndAlso Config.almt.aikm = PanelKind.Control
				_showsTextInfo = Config.almt.aiki
			End If
		Else
			_showsTextInfo = Config.almt.aiki
		End If

		' The now-playing view may go full size in any mode; other views only outside mode 0.
		_requestedFullSize = Config.almt.aiko AndAlso (Config.almt.aika <> 0 OrElse _viewKind = ViewKind.NowPlaying)
		_showLevelMeter = Config.almt.aike
		' Meter and seek bar are exclusive: with both requested only the meter shows, and the
		' unused seek bar is released.
		_showSeekBar = Config.almt.aikf AndAlso Not _showLevelMeter

		If Not _showSeekBar AndAlso _seekBar IsNot Nothing Then
			_seekBar.Release()
			_seekBar = Nothing
		End If

		' Parses as aika <> _viewMode OrElse (aika = AlbumColorMix AndAlso aikl <> _mixPanelKind);
		' for example staying in colour mix while aikl moves from Control to ArtistPicture counts
		' as a change.
		modeChanged = Config.almt.aika <> _viewMode OrElse Config.almt.aika = ViewMode3.AlbumColorMix AndAlso Not (Config.almt.aikl = _mixPanelKind)

		If Config.almt.aika <> ViewMode3.AlbumColorMix Then
			_mixPanelKind = PanelKind.Control
		Else
			_mixPanelKind = Config.almt.aikl
		End If

		' The rotator subscription survives only in artist-picture mode, or in colour mix with
		' aikc or aikl set to ArtistPicture.
		If _rotatorId <> -1 AndAlso Config.almt.aika <> ViewMode3.ArtistPicture Then
			If Config.almt.aika <> ViewMode3.AlbumColorMix OrElse Config.almt.aikc <> PanelKind.ArtistPicture AndAlso Config.almt.aikl <> PanelKind.ArtistPicture Then
				ArtistData.ArtworkLocator.ArtworkRotator.Unsubscribe(_rotatorId)
				_rotatorId = -1
			End If
		End If

		Dim handleCreated As Boolean
		Dim priority As Priority2
		Dim useMeter As Boolean

		' Example: artist picture in a read-only view gives 0.3 × 1.8 = 0.54, or 0.3 × 2.2 = 0.66
		' when BarImageRenderer.DisplayConfig.xwf is also set; with none of the listed conditions
		' the tint stays 0.3.
		If Config.almt.aika <> ViewMode3.ArtistPicture Then
			_tintLevel = 0.0F
		Else
			_tintLevel = 0.3F
			' The stronger tint applies when read-only, when aikl is biography, when a compact
			' full-size view is not hidden, when aikk or aikm is non-zero, or when a non-compact
			' view shows the meter.
			If Config._isReadOnly OrElse Config.almt.aikl = PanelKind.ArtistBiography OrElse (_requestedFullSize AndAlso _viewKind = ViewKind.CompactPlayer AndAlso Not Config._isHidden OrElse (Config.almt.aikk <> 0 OrElse Config.almt.aikm <> 0 OrElse _viewKind <> ViewKind.CompactPlayer AndAlso _showLevelMeter)) Then
				_tintLevel *= If(Not Config._isReadOnly OrElse Not BarImageRenderer.DisplayConfig.xwf, 1.8F, 2.2F)
			End If
		End If

		_isCollapsed = Config._isHidden
		_leftPanelKind = Config.almt.aikk
		_bottomPanelKind = Config.almt.aikm

		forceLoad = False

		' A mode or size change forces every child panel to draw afresh; a mode change also
		' restarts initialisation and clears the three track caches so the SetTrack call further
		' down reloads everything.
		If modeChanged OrElse _requestedFullSize <> _isFullSize Then
			forceLoad = True
			_isFullSize = _requestedFullSize
			If modeChanged Then
				_isInitialising = True
				_cachedArtistKey = Nothing
				_cachedArtworkKey = Nothing
				_cachedSortKey = -1L
				_viewMode = Config.almt.aika
			End If
		End If

		' Runs only now because _tintLevel and _isFullSize, both final above, feed the colours it
		' computes.
		UpdateThemeColors()

		_trackInfo.Options.uxe = Config.almt.aikj
		_trackInfo.Options.uxk = 0.0
		_trackInfo.Options.uxn = True
		_trackInfo.Options.uxi = True

		' Measured with no track and kept as the reserved height; SetTrack measures each real
		' track against it to adjust the text offset.
		If Not _showsTextInfo Then
			_trackInfoHeight = 0
		Else
			_trackInfoHeight = _trackInfo.MeasureHeight(LayoutPass.Initial, Nothing).Height
			If _viewKind <> ViewKind.CompactPlayer Then _trackInfoHeight += ScaledGap
		End If

		If _viewMode <> 0 Then
			_trackInfo.Theme.BackColor = _infoColors.BackColor
			_trackInfo.Theme.AccentColor = _infoColors.AccentColor
			' Full-size non-compact views force a light grey accent; OnArtworkLoaded repeats this
			' after recolouring.
			If _viewKind <> ViewKind.CompactPlayer AndAlso _isFullSize Then _trackInfo.Theme.AccentColor = Color.FromArgb(200, 200, 200)
		End If

		_trackInfo.Options.uxk = 0.0

		useMeter = _showLevelMeter AndAlso _viewMode = ViewMode3.ArtistPicture
		_useMeterColors = useMeter
		' Only the compact player in artist-picture mode has a non-plain background; there
		' full-size child panels get the overlay colour and half opacity.
		plainBackground = _viewKind <> ViewKind.CompactPlayer OrElse Not (_viewMode = ViewMode3.ArtistPicture)

		handleCreated = IsHandleCreated
		' FileServices.ygf and ygg are paired around the rebuild by the try/finally, and only when
		' a window handle exists.
		If handleCreated Then
			FileServices.ygf(Me)
		End If

		Dim previousRect As Rectangle
		Dim savedColors As ColorScheme

		Try
			' The album view exists only while Config.almt.aikn is PlayingTracks and the panel is
			' not hidden; it then becomes _currentPanel, the target of every grid-source call.
			If Config.almt.aikn <> PanelKind.PlayingTracks OrElse Config._isHidden Then
				If _albumView IsNot Nothing Then
					_albumView.Dispose()
					_albumView = Nothing
				End If
			Else
				If _albumView Is Nothing Then
					_albumView = New NowPlayingPanel(_viewKind, PanelKind.Control, Nothing)
					_albumView._viewState.fcz = If(_viewKind = ViewKind.CompactPlayer, SettingsHub.CompactPlayerSettings.ShowUpcomingTracks, SettingsHub.NowPlayingSettings.ShowUpcomingTracks)
					' Same as OnAlbumAction: forwards rdx to StatusReporter when it is set.
					_albumView.AddActionHandler(New NowPlayingPanel.NowPlayingActionHandler(Sub(sender As Object, e As ActionEventArgs)
																								If e.rdx Then
																									StatusReporter.iqr(Me, e.rdx)
																								End If
																							End Sub))
					' A freshly created view skips the forced draw further down.
					forceLoad = False
					_albumView._viewState.fcb = ItemDrawMode2.Compact
				End If

				_currentPanel = _albumView

				_albumView._viewState.fcc = Config.almt.aikg
				If Config.almu IsNot Nothing Then _albumView._viewState.fcl = Config.almu
				_albumView._viewState.fcj = SettingsHub.ContentLayoutSettings.AlbumLayoutSettings

				' Normal size uses skin palettes, preferring xrm.xxy when its back colour is set;
				' full size builds translucent greys from _textColors so the artwork shows
				' through.
				If Not _isFullSize Then
					_albumView._viewState.fda = DisplayScale.ScaleTable(3)

					If BarImageRenderer.SkinColors.xrm.xxy.hac.BackColor.IsEmpty Then
						_albumView._secondaryData = BarImageRenderer.SkinColors.xrl
						_albumView._tertiaryData = BarImageRenderer.SkinColors.xrk(0).xyd.xxz
					Else
						_albumView._secondaryData = BarImageRenderer.SkinColors.xrm.xxy
						_albumView._tertiaryData = BarImageRenderer.SkinColors.xrm.xxz
						_albumView._layoutInfo = BarImageRenderer.SkinColors.xrm.xyc
					End If

					_albumView._accentColor2 = Color.Empty
					_albumView._viewState.fch = 0.0
				Else
					' Spacing starts at 5 scaled units for SmallAlbumAndTracks and 9 otherwise,
					' then drops by 2 for Medium and 5 for High Settings.eko priority.
					_albumView._viewState.fda = DisplayScale.ScaleTable(If(Config.almt.aikg = ThumbnailMode.SmallAlbumAndTracks, 5, 9))

					priority = Settings.eko
					Select Case priority
						Case Priority2.Medium
							_albumView._viewState.fda -= DisplayScale.ScaleTable(2)
						Case Priority2.High
							_albumView._viewState.fda -= DisplayScale.ScaleTable(5)
					End Select

					_albumView._secondaryData.hac = _textColors
					_albumView._secondaryData.had = _textColors
					_albumView._secondaryData.haf = _textColors
					_albumView._secondaryData.haf.BackColor = Color.FromArgb(128, 90, 90, 90)
					_albumView._secondaryData.haf.BorderColor = Color.FromArgb(50, 90, 90, 90)

					' Keeps the brightened accent within 255: R = 200 gives 220, while any R from
					' 235 up gives 255.
					intensity = If(_textColors.AccentColor.R >= 235, 255, _textColors.AccentColor.R + 20)
					_albumView._secondaryData.hag.AccentColor = Color.FromArgb(intensity, intensity, intensity)
					_albumView._secondaryData.hag.BackColor = Color.FromArgb(110, 128, 128, 128)
					_albumView._secondaryData.hag.BorderColor = Color.FromArgb(50, 128, 128, 128)
					_albumView._accentColor2 = If(plainBackground, Color.Empty, _overlayColor)
					_albumView._viewState.fci = 200
					_albumView._viewState.fch = If(plainBackground, 0.0, 0.5)
					_albumView._tertiaryData = _albumView._secondaryData
				End If

				_albumView._themeSet = _albumView._secondaryData

				' forceLoad asks the view to draw once without a target before the buffered redraw
				' later in this method.
				If forceLoad Then
					_albumView.DrawItem(Nothing, Point.Empty)
				End If
			End If

			' Lyrics stay when aikk, aikl or aikm is Lyrics, or aikn is Lyrics while not hidden;
			' otherwise the panel is disposed.
			If Config.almt.aikk <> PanelKind.Lyrics AndAlso Config.almt.aikl <> PanelKind.Lyrics AndAlso Config.almt.aikm <> PanelKind.Lyrics AndAlso (Config.almt.aikn <> PanelKind.Lyrics OrElse Config._isHidden) Then
				If _lyricsPanel IsNot Nothing Then
					_lyricsPanel.Dispose()
					_lyricsPanel = Nothing
				End If
			Else
				If _lyricsPanel Is Nothing Then
					_lyricsPanel = New LyricsView(_viewKind)
				ElseIf _lyricsPanel.BarAlignment <> If(Config.almt.aikk = PanelKind.Lyrics, BarAlignment.Left, BarAlignment.Right) Then
					_lyricsPanel.Dispose()
					_lyricsPanel = New LyricsView(_viewKind)
					forceLoad = False
				End If

				' Large text is used outside mode 0 unless the lyrics fill the aikn slot.
				lyricsLarge = _viewMode <> 0 AndAlso Not (Config.almt.aikn = PanelKind.Lyrics)
				_lyricsPanel.SetLargeText(lyricsLarge)
				_lyricsPanel.aiew.xme = lyricsLarge OrElse _isFullSize AndAlso Not (_viewKind = ViewKind.CompactPlayer)
				_lyricsPanel.aiex = If(plainBackground OrElse Config.almt.aikn <> PanelKind.Lyrics, Color.Empty, _overlayColor)
				_lyricsPanel._innerPadding = New Padding(0)
				_lyricsPanel.ForceScrollBars = lyricsLarge OrElse _isFullSize AndAlso Config.almt.aikn = PanelKind.Lyrics

				If Config.almt.aikk = PanelKind.Lyrics Then
					_lyricsPanel.BarAlignment = BarAlignment.Left
				Else
					If Config.almt.aikm = PanelKind.Lyrics Then
						' Padding for the aikm slot: left 5, top 0 in mode 0 else 5 or 15 at full
						' size, right 5 only in mode 0, bottom 5, all scaled; an aikl lyrics slot
						' then adds 20 scaled units on the right.
						_lyricsPanel._innerPadding = New Padding(DisplayScale.ScaleTable(5), If(_viewMode = 0, 0, DisplayScale.ScaleTable(If(Not _isFullSize, 5, 15))), If(_viewMode <> 0, 0, DisplayScale.ScaleTable(5)), DisplayScale.ScaleTable(5))
					End If

					If Config.almt.aikl = PanelKind.Lyrics Then
						_lyricsPanel._innerPadding.Right += DisplayScale.ScaleTable(20)
					End If

					_lyricsPanel.BarAlignment = BarAlignment.Right
				End If

				ApplyLyricsColors()

				If forceLoad Then _lyricsPanel.PaintLyricsAt(Nothing, New Point())
			End If

			' Same keep, rebuild and padding rules as the lyrics panel, applied to the biography
			' panel.
			If Config.almt.aikk <> PanelKind.ArtistBiography AndAlso Config.almt.aikl <> PanelKind.ArtistBiography AndAlso Config.almt.aikm <> PanelKind.ArtistBiography AndAlso (Config.almt.aikn <> PanelKind.ArtistBiography OrElse Config._isHidden) Then
				If _biographyPanel IsNot Nothing Then
					_biographyPanel.Dispose()
					_biographyPanel = Nothing
				End If
			Else
				If _biographyPanel Is Nothing Then
					_biographyPanel = New BiographyPanel()
					_biographyPanel.AddStateChanged(New BiographyPanel.StateChangedHandler(AddressOf OnBiographyStateChanged))
				ElseIf _biographyPanel.BarAlignment <> If(Config.almt.aikk = PanelKind.ArtistBiography, BarAlignment.Left, BarAlignment.Right) Then
					_biographyPanel.Dispose()
					_biographyPanel = New BiographyPanel()
					_biographyPanel.AddStateChanged(New BiographyPanel.StateChangedHandler(AddressOf OnBiographyStateChanged))
					forceLoad = False
				End If

				biographyLarge = _viewMode <> 0 AndAlso Not (Config.almt.aikn = PanelKind.ArtistBiography)
				_biographyPanel.ApplyLargeFont(biographyLarge)
				' Parses as (not large AndAlso (not full size OrElse compact)) OrElse aikl is
				' biography; Track.xnr is set to its inverse.
				_biographyPanel.ShowPlaceholder = Not biographyLarge AndAlso (Not _isFullSize OrElse _viewKind = ViewKind.CompactPlayer) OrElse Config.almt.aikl = PanelKind.ArtistBiography
				_biographyPanel.Track.xno = MusicBee.Media.TagCode.Artist
				_biographyPanel.Track.xnr = Not _biographyPanel.ShowPlaceholder
				_biographyPanel.OverlayColor = If(plainBackground OrElse Config.almt.aikn <> PanelKind.ArtistBiography, Color.Empty, _overlayColor)
				_biographyPanel._innerPadding = New Padding(0)
				_biographyPanel.ForceScrollBars = biographyLarge OrElse _isFullSize AndAlso Config.almt.aikn = PanelKind.ArtistBiography

				If Config.almt.aikk = PanelKind.ArtistBiography Then
					_biographyPanel.BarAlignment = BarAlignment.Left
				Else
					_biographyPanel._innerPadding = New Padding(DisplayScale.ScaleTable(5), If(_viewMode = 0, 0, DisplayScale.ScaleTable(If(Not _isFullSize, 5, 15))), If(_viewMode <> 0, 0, DisplayScale.ScaleTable(5)), DisplayScale.ScaleTable(5))
					If Config.almt.aikl = PanelKind.ArtistBiography Then
						_biographyPanel._innerPadding.Right += DisplayScale.ScaleTable(20)
					End If
					_biographyPanel.BarAlignment = BarAlignment.Right
				End If

				ApplyBiographyColors()

				If forceLoad Then _biographyPanel.ShowAtPoint(Nothing, New Point())
			End If

			_levelMeter.SetEnabled(_showLevelMeter)
			' adsi is set only in artist-picture mode and, for the compact player, only when full
			' size is requested.
			_levelMeter.adsi = (_viewKind <> ViewKind.CompactPlayer OrElse _requestedFullSize) AndAlso _viewMode = ViewMode3.ArtistPicture

			' The base version is called directly because this class's own MarkSuppressed would
			' re-enter ApplyState.
			If Not _isSuppressed Then
				MyBase.MarkSuppressed()
			End If

			' Saving _bufferRect lets the code below tell whether the layout call resized the
			' buffer.
			previousRect = _bufferRect
			__n372b24afcc5ce8351e67e557(False)

			' Children are attached and drawn into _backBuffer under _bufferLock, so a paint or
			' artwork callback never sees a half-drawn buffer.
			SyncLock _bufferLock
				If _albumView IsNot Nothing Then
					' During initialisation the view is attached disabled and queued;
					' EnablePendingControls re-enables it after the first full render.
					If _isInitialising Then
						_albumView.SetEnabled(False)
						_pendingControls.Add(_albumView)
					End If

					' The view's ApplyState may rewrite its hac palette; the value set above is
					' put back afterwards.
					savedColors = _albumView._themeSet.hac
					_albumView.ApplyState(isCrossFade)
					_albumView._themeSet.hac = savedColors

					If Not Me.Controls.Contains(_albumView) Then
						_albumView.__n8540fe4c3a3fedfae69fcf14(Me)
					End If

					If Not _isInitialising Then
						_albumView.SetEnabled(True)
					End If
				End If

				' First run or mode change reloads the whole track with load = True; otherwise the
				' background is redrawn only when layout left the buffer unchanged, with the meter
				' paused around the redraw.
				If _isInitialising OrElse modeChanged Then
					SetTrack(PlaybackService.ajhh(), True)
				Else
					If _bufferRect = previousRect Then
						_levelMeter.Suspend()
						ReloadBackground()
						_levelMeter.Resume()
					End If

					If _showLevelMeter Then
						UpdateMeterColors()
					End If

					' Full-size children are part of the back buffer, so they are redrawn into it
					' at their own position.
					If _isFullSize AndAlso _albumView IsNot Nothing Then
						_albumView.DrawItem(_backBuffer, _albumView.Position)
					End If
				End If

				If _lyricsPanel IsNot Nothing Then
					' While initialising the panel starts active but disabled and waits in the
					' queue; afterwards it is active only in artist-picture mode.
					If _isInitialising Then
						_lyricsPanel.SetEnabled(False)
						_lyricsPanel.SetActive(True)
						_pendingControls.Add(_lyricsPanel)
					Else
						_lyricsPanel.SetActive(_viewMode = ViewMode3.ArtistPicture)
					End If

					_lyricsPanel.ApplyState(False)

					If Not Me.Controls.Contains(_lyricsPanel) Then
						DirectCast(_lyricsPanel, ScrollHost).__n8540fe4c3a3fedfae69fcf14(Me)
					End If

					If Not _isInitialising Then
						' Parses as (aikk is Lyrics AndAlso artist-picture mode) OrElse full size.
						If Config.almt.aikk = PanelKind.Lyrics AndAlso _viewMode = ViewMode3.ArtistPicture OrElse _isFullSize Then
							_lyricsPanel.PaintLyricsAt(_backBuffer, DirectCast(_lyricsPanel, ScrollHost).Position)
						End If
					End If

					' With an artist picture already on screen, lyrics are requested at once
					' instead of waiting for the rotator callbacks.
					If _viewMode = ViewMode3.ArtistPicture AndAlso _artistPictureLoaded AndAlso Not _isInitialising Then
						_lyricsPanel.RequestLyrics(True)
					End If
				End If

				' Same sequence as the lyrics panel: queued during initialisation, loads
				' suppressed in artist-picture mode, drawn into the buffer when needed.
				If _biographyPanel IsNot Nothing Then
					If _isInitialising Then
						_biographyPanel.SetEnabled(False)
						_biographyPanel.SetLoadSuppressed(True)
						_pendingControls.Add(_biographyPanel)
					Else
						_biographyPanel.SetLoadSuppressed(_viewMode = ViewMode3.ArtistPicture)
					End If

					_biographyPanel.ApplyState(False)

					If Not Me.Controls.Contains(_biographyPanel) Then
						DirectCast(_biographyPanel, ScrollHost).__n8540fe4c3a3fedfae69fcf14(Me)
					End If

					If Not _isInitialising Then
						If Config.almt.aikk = PanelKind.ArtistBiography AndAlso _viewMode = ViewMode3.ArtistPicture OrElse _isFullSize Then
							_biographyPanel.ShowAtPoint(_backBuffer, DirectCast(_biographyPanel, ScrollHost).Position)
						End If
					End If

					If _viewMode = ViewMode3.ArtistPicture AndAlso _artistPictureLoaded AndAlso Not _isInitialising Then
						_biographyPanel.LoadIfVisible(True)
					End If
				End If
			End SyncLock
		Finally
			' Balances the ygf call above even if a child panel throws.
			If handleCreated Then
				FileServices.ygg(Me)
			End If
		End Try
	End Sub

	''' <summary>
	''' Looks the action up in SettingsHub.ContentLayoutSettings.PanelLayouts(9): the first matching
	''' item decides, enabled when its IncludeHidden is False; an action not listed at all is
	''' enabled.
	''' </summary>
	Public Overridable Function IsActionEnabled(action As Integer) As Boolean

		For Each item As QueuedItemOptions In SettingsHub.ContentLayoutSettings.PanelLayouts(9)
			If item.Item = action Then Return Not item.IncludeHidden
		Next

		Return True

	End Function

	''' <summary>
	''' True only when an album view is active and its fcz flag is set.
	''' </summary>
	Private ReadOnly Property ShowsUpcoming As Boolean Implements IColorSource.__nc541b00bc61243e1c206e893
		Get
			Return _currentPanel IsNot Nothing AndAlso _currentPanel._viewState.fcz
		End Get
	End Property

	''' <summary>
	''' Grid-source members forward to _currentPanel; this one and the next three return Nothing
	''' when no album view is in use.
	''' </summary>
	Public ReadOnly Property GetCurrentSettings As ViewKey Implements IGridSource.__n7173223edfbf0d4ee1261ede
		Get
			If _currentPanel IsNot Nothing Then
				Return _currentPanel.GetPlaylistSource
			Else
				Return Nothing
			End If
		End Get
	End Property

	Public Function GetArtworkList() As IndexedList(Of MediaFile) Implements IGridSource.__na0ba34c140fe1bcddd62ce41
		If _currentPanel IsNot Nothing Then
			Return _currentPanel.GetTrackCollection()
		Else
			Return Nothing
		End If
	End Function

	Public Function GetTrackList() As IndexedList(Of MediaFile) Implements IGridSource.__naf6505df8ace47c64dc95b35
		If _currentPanel IsNot Nothing Then
			Return _currentPanel.GetVisibleTracks()
		Else
			Return Nothing
		End If
	End Function

	Public Function GetQueuedTracks() As IndexedList(Of MediaFile) Implements IGridSource.__n4cc9794cd587eedc164de91f
		If _currentPanel IsNot Nothing Then
			Return _currentPanel.__n4cc9794cd587eedc164de91f()
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' This member and the four marked below dereference _currentPanel directly, so callers need an
	''' active album view.
	''' </summary>
	Public Function GetTracksForAction(action As QueueAction) As IndexedList(Of MediaFile) Implements IGridSource.__n59bedd0ceb1874d1a2ec9a37
		Return _currentPanel.__n59bedd0ceb1874d1a2ec9a37(action)
	End Function

	Public Function GetSelectedIndices(mode As InsertMode) As Integer() Implements IGridSource.__ndde4d2edf9048d0900358b17
		Return _currentPanel.__ndde4d2edf9048d0900358b17(mode)
	End Function

	Public Function GetItemCount() As Integer Implements IGridSource.__n8f9d31b15b057708771567a2
		Return _currentPanel.GetTrackCount()
	End Function

	''' <summary>
	''' Reloads the album view's tracks, using _currentPanel only when _albumView is Nothing.
	''' </summary>
	Public Sub RefreshAlbum()
		If _albumView IsNot Nothing Then
			_albumView.ReloadTracks()
			Return
		End If

		If _currentPanel IsNot Nothing Then
			_currentPanel.ReloadTracks()
		End If
	End Sub

	''' <summary>
	''' False when no album view is active.
	''' </summary>
	Public Function HasTrack(track As MediaFile) As Boolean
		If _currentPanel Is Nothing Then
			Return False
		End If

		Return _currentPanel.ContainsTrack(track)
	End Function

	Public Function IsIndexSelected(index As Integer) As Boolean Implements IGridSource.__nd939f3e38f728139bb1cf556
		Return _currentPanel.IsIndexSelected(index)
	End Function

	''' <summary>
	''' Returns False when no panel is active, since result keeps its default.
	''' </summary>
	Public Function TrySetField(value As String, Optional kind As ActionKind = ActionKind.SetValue, Optional type As MusicBee.DataType = MusicBee.DataType.String) As Boolean Implements IGridSource.__n542ab33e16326be93f1e1dc3
		Dim result As Boolean
		If _currentPanel IsNot Nothing Then
			result = _currentPanel.ApplyTagValue(value, kind, type)
		End If
		Return result
	End Function

	''' <summary>
	''' Focus is reported from the active album view and only while that view is enabled.
	''' </summary>
	Public Overrides ReadOnly Property Focused As Boolean
		Get
			Dim panel As NowPlayingPanel = _currentPanel
			Return panel IsNot Nothing AndAlso panel.GetEnabled() AndAlso panel.Focused
		End Get
	End Property

	Private Sub CommitLayout() Implements IChildContainer.__n5cdca28e6e2067848f29c7f5
	End Sub

	''' <summary>
	''' Returns an empty array rather than Nothing when no panel is active.
	''' </summary>
	Private Function GetChildContainers() As IChildContainer() Implements IChildContainer.__n76f1e699d75a9b316529c2b7
		If _currentPanel Is Nothing Then
			Return New IChildContainer() {}
		End If

		Return DirectCast(_currentPanel, IChildContainer).__n76f1e699d75a9b316529c2b7()
	End Function

	Public Sub SetActive(Optional active As Boolean = True) Implements IGridSource.__n5942d6302a10bb3dfdcf156e
		If _currentPanel IsNot Nothing Then
			_currentPanel.UpdateView(active)
		End If
	End Sub

	Public Sub RefreshView() Implements IGridSource.__ndb4affdeb2956c8688ceb74c
		If _currentPanel IsNot Nothing Then
			_currentPanel.__ndb4affdeb2956c8688ceb74c()
		End If
	End Sub

	''' <summary>
	''' files = Nothing means any track may have changed. Unless alog returns -1 for the playing
	''' track, its text is repainted and, for field 0 or Artwork, the cover is fetched again through
	''' the same callbacks SetTrack uses; the active panel is then told of the change.
	''' </summary>
	Public Overridable Sub OnTagsChanged(files As IList(Of MediaFile), field As MusicBee.Media.TagCode) Implements IGridSource.__nd853b9dd58d571b8d20d24c8
		If files Is Nothing OrElse DragDropUtil.alog(files, PlaybackService.ajhh()) <> -1 Then
			Invalidate(_trackInfo.GetBounds())

			If field = 0 OrElse field = MusicBee.Media.TagCode.Artwork Then
				ArtworkService2.ArtworkRetriever.RequestArtwork(New MethodInvoker(AddressOf ShowNoArtwork), New TrackStateHandler(AddressOf OnArtworkLoaded))
			End If
		End If

		If _currentPanel IsNot Nothing Then
			_currentPanel.SetTagsOnTracks(files, field)
		End If
	End Sub

	Public Sub SetCompact(enable As Boolean)
		If _currentPanel IsNot Nothing Then
			_currentPanel.SetShowUpcoming(enable)
		End If
	End Sub

	''' <summary>
	''' Subclass hook; the base never claims the hit.
	''' </summary>
	Protected Overridable Function HandleHitTest(ByVal m As Message, ByVal pt As Point) As Boolean
		Return False
	End Function

	''' <summary>
	''' Ends a side-panel drag: releases the cursor clip, subtracts delta from Config._index (250
	''' with delta 30 becomes 220), raises StepChanged and relays out with True.
	''' </summary>
	Private Sub OnResizeDrag(ByVal delta As Integer, ByVal state As Object)
		Cursor.Clip = Rectangle.Empty
		Cursor = Cursors.Default

		Config._index -= delta

		OnScrollStep(BarAlignment.Right, delta)
		__n372b24afcc5ce8351e67e557(True)
	End Sub

	''' <summary>
	''' Raises StepChanged with BarAlignment.Right for whatever edge is passed in.
	''' </summary>
	Protected Overridable Sub OnScrollStep(ByVal edge As BarAlignment, ByVal delta As Integer)
		RaiseEvent StepChanged(BarAlignment.Right, delta)
	End Sub

	''' <summary>
	''' X where the art area ends: in compact mode 0 the art rect's right edge, or the full width
	''' when collapsed; otherwise the side rect's left edge, or its right edge at full size.
	''' </summary>
	Public Function GetLeftEdge() As Integer
		If _viewKind = ViewKind.CompactPlayer AndAlso _viewMode = 0 Then
			If Not _isCollapsed Then
				Return _artRect.Right
			End If

			Return ItemWidth
		End If

		Return If(Not _isFullSize, _sideRect.Left, _sideRect.Right)
	End Function

	''' <summary>
	''' Every non-compact view shows it; the compact player only with the meter on or when not
	''' collapsed.
	''' </summary>
	Private Function ShowsSidePanel() As Boolean

		Return _viewKind <> ViewKind.CompactPlayer OrElse _showLevelMeter OrElse Not _isCollapsed

	End Function

	''' <summary>
	''' Relays out on preferred-size changes only while suppressed and not while _suspendResize is
	''' set.
	''' </summary>
	Protected Overrides Sub OnPreferredSizeChanged()
		If _isSuppressed AndAlso Not _suspendResize Then
			__n372b24afcc5ce8351e67e557(False)
		End If
	End Sub

	Protected Overridable Sub OnLayoutCompleted()

	End Sub

	''' <summary>
	''' Width reserved on the right for the side panel, 0 when collapsed; GetSidePanelWidth differs
	''' only in keeping the width for a collapsed compact player.
	''' </summary>
	Public Function GetArtOffset() As Integer
		If Not _isCollapsed Then Return Config._index

		Return 0

	End Function

	Private Function GetSidePanelWidth() As Integer
		If Not _isCollapsed OrElse _viewKind = ViewKind.CompactPlayer Then
			Return Config._index
		End If

		Return 0

	End Function

	''' <summary>
	''' Places the meter at the bottom outside mode 0, GetMeterHeight tall. Its width ends 5 scaled
	''' units before the track text, or before the track list when the text has no height and aikm
	''' is set; read-only or a collapsed non-compact view gives the full width.
	''' </summary>
	Private Sub LayoutLevelMeter()
		If _viewMode <> 0 AndAlso _showLevelMeter Then
			Dim meter As LevelMeter = _levelMeter
			Dim x As Integer = 0
			Dim y As Integer = wnc() - GetMeterHeight()
			Dim width As Integer

			If Not Config._isReadOnly AndAlso (Not _isCollapsed OrElse _viewKind = ViewKind.CompactPlayer) Then
				width = If(_trackInfoRect.Height = 0 AndAlso Config.almt.aikm <> 0, _trackListRect.Left, _trackInfoRect.Left) - DisplayScale.ScaleTable(5)
			Else
				width = ItemWidth
			End If

			meter.SetBounds(New Rectangle(x, y, width, GetMeterHeight()))
		End If
	End Sub

	''' <summary>
	''' Creates the seek bar on first need and fits it between edges chosen by mode and slot layout,
	''' 15 scaled units above the bottom. At scale 1 with width 600, offset 200 and art right 150:
	''' right = 400, left = 175, width = 400 − 175 − 25 = 200, above the 120 minimum; below it agjs
	''' is emptied, hiding the bar from OnPaint and OnMouseDown.
	''' </summary>
	Private Sub LayoutSeekBar()
		Dim left As Integer

		If _showSeekBar Then
			If _seekBar Is Nothing Then
				_seekBar = New WaveformSeekBar(Me, 0, False, 1)
				' _showSeekBar implies the meter is off, so UpdateMeterColors takes its seek-bar
				' branch and colours the new bar.
				UpdateMeterColors()
			End If

			Dim right As Integer = ItemWidth - GetArtOffset()

			If _viewMode <> 0 Then
				' An artist picture in the aikc slot lets the bar start just left of 0.
				If Config.almt.aikc = PanelKind.ArtistPicture Then
					left = -DisplayScale.ScaleTable(5)
				Else
					left = _artRect.Right
				End If
			ElseIf _layoutOrientation = Orientation.Vertical Then
				If Config.almt.aikk <> 0 Then
					left = _artRect.X
				End If
				right = _artRect.Right
			ElseIf Config.almt.aikm <> 0 Then
				left = _artRect.Right
			ElseIf Config.almt.aikk <> 0 Then
				right = _artRect.Left
			End If

			left += DisplayScale.ScaleTable(25)

			Dim bounds As New Rectangle(left, wnc() - GetSeekBarHeight() - DisplayScale.ScaleTable(15), right - left - DisplayScale.ScaleTable(25), GetSeekBarHeight())

			If bounds.Width < DisplayScale.ScaleTable(120) Then
				_seekBar.agjs = Rectangle.Empty
				Return
			End If

			_seekBar.UpdateHeightSetting(GetSeekBarHeight(), False)

			' A first placement only stores the bounds; a later change also resizes the bar.
			If _seekBar.agjs.IsEmpty Then
				_seekBar.agjs = bounds
			ElseIf _seekBar.agjs <> bounds Then
				_seekBar.agjs = bounds
				_seekBar.ResizeBar(bounds.Size)
			End If

			' During initialisation the track is set later, through SetTrack.
			If Not _isInitialising Then
				_seekBar.SetTrack(PlaybackService.ajhh())
			End If
		End If
	End Sub

	''' <summary>
	''' Re-requests the background source for the mode: the rotator listener for artist pictures
	''' (also in colour mix when aikc or aikl is ArtistPicture) and the album artwork for cover and
	''' colour-mix modes. Other modes do nothing, and any exception is swallowed.
	''' </summary>
	Private Sub ReloadBackground()
		Try
			Select Case _viewMode
				Case ViewMode3.ArtistPicture
					ArtistData.ArtworkLocator.ArtworkRotator.InvokeListener(_rotatorId)

				Case ViewMode3.LargeAlbumCover, ViewMode3.AlbumColorMix
					If _viewMode = ViewMode3.AlbumColorMix Then
						If Config.almt.aikc = PanelKind.ArtistPicture OrElse Config.almt.aikl = PanelKind.ArtistPicture Then
							ArtistData.ArtworkLocator.ArtworkRotator.InvokeListener(_rotatorId)
						End If
					End If
					ArtworkService2.ArtworkRetriever.RequestArtwork(New MethodInvoker(AddressOf ShowNoArtwork), New TrackStateHandler(AddressOf OnArtworkLoaded))
			End Select
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Artwork retriever callback: keeps the index for the artwork menu and reruns OnArtworkLoaded
	''' on the playing track with the new image.
	''' </summary>
	Private Sub OnArtworkChanged(index As Integer, image As FileServices.ImageCodec)
		Try
			_artworkIndex = index
			OnArtworkLoaded(PlaybackService.ajhh(), image, False)
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Shows a tooltip only in artist-picture mode, with the mouse over the art rect and a track
	''' playing; it lists title, album artist, album and year, then the artist credit from
	''' GetArtistDisplayName(tooltip). In any other case nothing is shown.
	''' </summary>
	Public Overrides Sub ShowTooltip(tooltip As String, duration As Duration)
		If _viewMode = ViewMode3.ArtistPicture Then
			If GetArtRect().Contains(PointToClient(MousePosition)) Then
				Dim track As MediaFile = PlaybackService.ajhh()
				If track IsNot Nothing Then
					MyBase.ShowTooltip(track.GetTagValue(MusicBee.Media.TagCode.Title) & Environment.NewLine & track.GetTagValue(MusicBee.Media.TagCode.AlbumArtist) & Environment.NewLine & track.GetTagValue(MusicBee.Media.TagCode.AlbumAndYear) & Environment.NewLine & Environment.NewLine & Localiser.GetText("NP.menu.ArtistPic", "Artist Picture") & ":" & Environment.NewLine & track.GetArtistDisplayName(tooltip), duration)
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Painting goes through a callback handed to FileServices.PaintHelper.yna. During
	''' initialisation or in modes 4 and up it fills the skin background; otherwise it copies the
	''' back buffer, then layers track text, cover, biography name strip, meter, seek bar and extra
	''' panel on top in that order. Full-screen modes skip the callback and call OnPaintOverlay
	''' unless hidden.
	''' </summary>
	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

		Dim d As New FileServices.PaintCallback(Sub(g As Graphics)
													Using args As New PaintEventArgs(g, e.ClipRectangle)
														If _isInitialising OrElse _viewMode >= 4 Then
															BarImageRenderer.SkinColors.xrl.hac.FillBackground(g, Rectangle.Intersect(__n73e2476d9280936d506dce0a(), e.ClipRectangle))

															If _viewMode = ViewMode3.TheatreMode AndAlso _theatreError IsNot Nothing Then
																_themeSet.hac.DrawText(g, _theatreError.Message, Fonts.BaseFont, New Point(DisplayScale.ScaleTable(5), DisplayScale.ScaleTable(5)), TextFlags.WordBreak)
																Return
															End If
														Else
															If _bufferRect.IntersectsWith(e.ClipRectangle) Then
																' Same lock as the renderers, so a buffer being
																' rewritten is never copied.
																SyncLock _bufferLock
																	_backBuffer.ysy(g, __n73e2476d9280936d506dce0a(), Rectangle.Intersect(_bufferRect, e.ClipRectangle))
																End SyncLock
															End If

															If Not _trackInfo.GetBounds().IsEmpty AndAlso Not Config._isReadOnly Then
																Dim infoRect As Rectangle = _trackInfo.GetBounds()
																' admi is the vertical text offset chosen in
																' SetTrack.
																infoRect.Y += _trackInfo.admi
																If infoRect.IntersectsWith(e.ClipRectangle) Then
																	_trackInfo.Paint(args, 0)
																End If
															End If

															' The cover sits at _artRect shifted by
															' _coverOffset, which OnArtworkLoaded sets when
															' centring a smaller cover.
															If _artRect.IntersectsWith(e.ClipRectangle) AndAlso Config.almt.aikd <> 0 Then
																_coverLayer.ysy(g, New Rectangle(Point.Add(_artRect.Location, _coverOffset), _coverSize), e.ClipRectangle)
															End If

															' An aikl biography slot shows only the artist name
															' with a shadow here; OnBiographyStateChanged
															' repaints this strip.
															If Config.almt.aikl = PanelKind.ArtistBiography Then
																TextRenderHelper.DrawTextWithShadow(g, _biographyPanel.LookupName, Fonts.vec, _biographyTextRect, _biographyPanel._themeSet.hac.AccentColor, Color.Transparent, TextFormatFlags.NoPrefix Or TextFormatFlags.LeftAndRightPadding, _biographyPanel.Track.xnp, 100)
															End If

															If _showLevelMeter Then
																If _levelMeter.GetBounds().IntersectsWith(e.ClipRectangle) Then
																	_levelMeter.PaintBuffer(g)
																End If
															End If

															If _seekBar IsNot Nothing Then
																If e.ClipRectangle.IntersectsWith(_seekBar.agjs) Then
																	_seekBar.PaintBar(args)
																End If
															End If

															If _extraPanel IsNot Nothing AndAlso Not Config._isHidden Then
																_extraPanel.OnPaint(args)
															End If

															MyBase.OnPaint(args)
														End If
													End Using
												End Sub)

		If _isFullScreenMode Then
			If Not Config._isHidden Then
				OnPaintOverlay(e)
				Return
			End If
		Else
			FileServices.PaintHelper.yna(e.Graphics, d, __n73e2476d9280936d506dce0a(), e.ClipRectangle)
		End If

	End Sub

	Protected Overridable Sub OnPaintOverlay(ByVal e As PaintEventArgs)
	End Sub

	''' <summary>
	''' Replays a SetTrack that was deferred in theatre or playlist mode, without loading in plugin
	''' mode.
	''' </summary>
	Protected Overrides Sub OnVisibleChanged(e As EventArgs)
		MyBase.OnVisibleChanged(e)

		If GetEnabled() AndAlso _pendingShow Then
			SetTrack(PlaybackService.ajhh(), Not (_viewMode = ViewMode3.Plugin))
		End If

	End Sub

	Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
		MyBase.OnMouseDown(e)

		' Clicks inside the seek bar's bounds are forwarded; empty bounds never match.
		If _seekBar IsNot Nothing AndAlso _seekBar.agjs.Contains(e.Location) Then
			_seekBar.HandleClick(e)
		End If
	End Sub

	''' <summary>
	''' A right-click on the cover (when a cover is shown and the mode is not colour mix) opens the
	''' artwork menu; anywhere else it opens the track menu unless AppEnvironment.adis is set.
	''' </summary>
	Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
		MyBase.OnMouseClick(e)

		If e.Button = MouseButtons.Right AndAlso Not IsDisposed Then
			If _artRect.Contains(e.Location) AndAlso Config.almt.aikd <> 0 AndAlso _viewMode <> ViewMode3.AlbumColorMix Then
				If _artworkMenu Is Nothing Then
					_artworkMenu = New ArtworkContextMenu2(Me, New ArtworkProvider(Function()
																						Dim artwork As FileServices.ImageCodec = ArtworkService2.ArtworkRetriever.GetArtwork()
																						If artwork IsNot Nothing Then
																							Return artwork.yla()
																						End If
																						Return Nothing
																					End Function))
				End If
				' Passes -1 instead of the artwork index while no artwork is loaded.
				_artworkMenu.LoadTracks(_currentTrack, ViewMode.Default, If(_noArtwork, -1, _artworkIndex), False, Nothing)
				_artworkMenu.Show(Me, e.Location)
				Return
			End If

			If Not AppEnvironment.adis Then
				If _trackMenu Is Nothing Then
					_trackMenu = New ArtworkContextMenu()
				End If
				' The shared WebLinksMenu field is pointed at this panel's track before the menu
				' is shown.
				WebLinksMenu._currentTrack = _currentTrack

				' Artist entries show only with a track in artist-picture mode, or in colour mix
				' when the click falls inside the mix image.
				_trackMenu.UpdateVisibility(_currentTrack IsNot Nothing AndAlso (_viewMode = ViewMode3.ArtistPicture OrElse _viewMode = ViewMode3.AlbumColorMix AndAlso _mixImageRect.Contains(e.Location)))
				_trackMenu.Show(Me, e.Location)
			End If
		End If
	End Sub

	''' <summary>
	''' Opens the picture viewer only when a cover is shown and artwork has actually loaded.
	''' </summary>
	Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
		If _artRect.Contains(e.Location) AndAlso Config.almt.aikd <> 0 AndAlso Not _noArtwork Then
			PictureViewerHost.ShowViewer(Program.GetActiveForm(), ArtworkService2.ArtworkRetriever.GetArtwork(), _currentTrack.GetTagValue(MusicBee.Media.TagCode.Album), Nothing, False)
		End If
	End Sub

	Private Sub OnAlbumAction(sender As Object, e As ActionEventArgs)
		If e.rdx Then
			StatusReporter.iqr(Me, e.rdx)
		End If
	End Sub

	''' <summary>
	''' Opens the layout dialog for this view kind; the now-playing dialog calls OnShowContextAction
	''' each time it reports a change.
	''' </summary>
	Protected Sub OnRequestMenu(sender As Object, e As EventArgs)
		If _viewKind = ViewKind.CompactPlayer Then
			Using dlg As New CompactPlayerLayoutForm(Program.CompactPlayerForm.Location, CInt(Program.CompactPlayerForm.mrg(True)))
				dlg.ShowModal(Program.GetActiveForm())
			End Using
		Else
			Using dlg As New NowPlayingLayoutForm
				dlg.AddChanged(New EventHandler(Sub(s As Object, args As EventArgs)
													OnShowContextAction()
												End Sub))
				dlg.ShowModal(Program.GetActiveForm())
			End Using
		End If
	End Sub

	''' <summary>
	''' Base behaviour calls moo on the compact player form when one exists.
	''' </summary>
	Protected Overridable Sub OnShowContextAction()
		If Program.CompactPlayerForm IsNot Nothing Then
			Program.CompactPlayerForm.moo()
		End If
	End Sub

	''' <summary>
	''' Queue callbacks reuse SetTrack without forcing a load.
	''' </summary>
	Private Sub OnPlayingTrackChanged()
		SetTrack(PlaybackService.ajhh(), False)
	End Sub

	Private Sub OnTrackSelected(track As MediaFile)
		SetTrack(track, False)
	End Sub

	''' <summary>
	''' Shows a track incrementally: theatre and playlist modes only defer it, a null track clears
	''' all caches, and otherwise the artist picture, the text, lyrics and seek bar, and the artwork
	''' are each reloaded only when their cached key differs.
	''' </summary>
	Protected Overridable Sub SetTrack(track As MediaFile, load As Boolean)

		If _viewMode = ViewMode3.TheatreMode Then
			_pendingShow = True
			ShowTheatre()
			Return
		End If

		If _viewMode = ViewMode3.Playlist Then
			_pendingShow = True
			Return
		End If

		_pendingShow = False

		_currentTrack = track

		' With no track all keys clear, so the next non-null track reloads every part.
		If track Is Nothing Then
			_noArtwork = True
			_cachedArtistKey = Nothing
			_cachedArtworkKey = Nothing
			_cachedSortKey = -1L
			_trackInfo.SetTrack(Nothing, 0, False)
			Return
		End If

		Dim infoHeight As Integer
		' Names are joined with NUL, keeping "A","B" distinct from a single "A B", and compared
		' ignoring case, so "abc" after "ABC" reloads nothing.
		Dim artistKey As String = TextUtilities.JoinWithChar(track.GetArtistNameList(), ControlChars.NullChar)
		Dim artistChanged As Boolean = String.Compare(artistKey, _cachedArtistKey, StringComparison.OrdinalIgnoreCase) <> 0

		' A picture load is expected only in artist-picture mode or colour mix with aikl
		' ArtistPicture, and only when the artist changed.
		_isLoadingArtistPicture = If(_viewMode <> ViewMode3.ArtistPicture AndAlso (_viewMode <> ViewMode3.AlbumColorMix OrElse Config.almt.aikl <> PanelKind.ArtistPicture), False, artistChanged)

		' The text offset is 4 scaled units in mode 0; otherwise 1 without a side panel, else 2
		' (compact) or 5, plus 4 more when this track's text measures shorter than the height
		' ApplyState reserved.
		If _viewMode = 0 Then
			_trackInfo.admi = DisplayScale.ScaleTable(4)
		Else
			infoHeight = _trackInfo.MeasureHeight(LayoutPass.Update, track).Height
			If _viewKind <> ViewKind.CompactPlayer Then
				infoHeight += ScaledGap
			End If

			If Not ShowsSidePanel() Then
				_trackInfo.admi = DisplayScale.ScaleTable(1)
			Else
				_trackInfo.admi = DisplayScale.ScaleTable(If(_viewKind = ViewKind.CompactPlayer, 2, 5))
				If infoHeight < _trackInfoHeight Then
					_trackInfo.admi += DisplayScale.ScaleTable(4)
				End If
			End If
		End If

		' A new artist drops the mix image and the loaded flag and reloads the biography.
		If artistChanged Then
			_cachedArtistKey = artistKey
			_mixImageRect = Rectangle.Empty
			_artistPictureLoaded = False
			If _biographyPanel IsNot Nothing Then
				_biographyPanel.LoadIfVisible(load)
			End If
			If _viewMode = ViewMode3.ArtistPicture OrElse _viewMode = ViewMode3.AlbumColorMix AndAlso (Config.almt.aikc = PanelKind.ArtistPicture OrElse Config.almt.aikl = PanelKind.ArtistPicture) Then
				' The first need subscribes with the four rotator callbacks; later artist changes
				' only rerun the listener on a thread-pool task when load is True, so callbacks
				' may arrive off the UI thread.
				If _rotatorId = -1 Then
					_rotatorId = ArtistData.ArtworkLocator.ArtworkRotator.Subscribe(New ChangedHandler(AddressOf OnArtistPictureLoading), New MethodInvoker(AddressOf OnArtistPictureNotFound), New MethodInvoker(AddressOf OnArtistPictureCompleted), New TrackResultHandler(Sub(image As FileServices.ImageCodec)
																																																														   ' Delivered picture: medium tooltip duration, the
																																																														   ' rotator's abht text as tooltip, then the picture
																																																														   ' is rendered.
																																																														   _defaultDuration = Duration.Medium
																																																														   TooltipText = ArtistData.ArtworkLocator.ArtworkRotator.abht
																																																														   ShowArtistPicture(image)
																																																													   End Sub))
				ElseIf load Then
					Task.Factory.StartNew(New Action(Sub()
														 ArtistData.ArtworkLocator.ArtworkRotator.InvokeListener(_rotatorId)
													 End Sub))
				End If
			End If
		End If

		' A new sort key refreshes text, lyrics and the seek bar; block mode is off during
		' initialisation.
		If track.GetSortKey() <> _cachedSortKey Then
			_cachedSortKey = track.GetSortKey()
			_trackInfo.SetTrack(track, 0, False)
			If Not _trackInfo.GetBounds().IsEmpty Then Invalidate(_trackInfo.GetBounds())
			If _lyricsPanel IsNot Nothing Then _lyricsPanel.RequestLyrics(load)
			If _seekBar IsNot Nothing AndAlso Not _seekBar.agjs.IsEmpty Then
				_seekBar.SetBlockMode(Not _isInitialising)
				_seekBar.SetTrack(PlaybackService.ajhh())
			End If
		End If

		' A new artwork key resets the index and the artwork flag and requests the cover with
		' ShowNoArtwork and OnArtworkLoaded as callbacks.
		If String.Compare(ArtworkService2.GetTrackKey(track), _cachedArtworkKey, StringComparison.OrdinalIgnoreCase) <> 0 Then
			_cachedArtworkKey = ArtworkService2.GetTrackKey(track)
			_artworkIndex = 0
			_noArtwork = True
			ArtworkService2.ArtworkRetriever.RequestArtwork(New MethodInvoker(AddressOf ShowNoArtwork), New TrackStateHandler(AddressOf OnArtworkLoaded))
		End If
	End Sub

	''' <summary>
	''' Fills the back buffer when no artist picture is available: (20,20,20) for read-only views,
	''' else the dark base blended with the theme back colour, or the background image when one is
	''' set. With showOverlay an icon built from two ellipses and a rectangle is drawn in the free
	''' area.
	''' </summary>
	Private Sub RenderArtistPlaceholder(showOverlay As Boolean)
		SyncLock _bufferLock
			If Config._isReadOnly Then
				_panelBackColor = Color.FromArgb(20, 20, 20)
			Else
				_panelBackColor = ColorScheme.Blend(_baseDarkColor, _themeColors.BackColor, If(BarImageRenderer.DisplayConfig.xwf, 0.04, 0.1))
			End If
			_panelForeColor = Color.Empty
			_usesArtworkColor = False
			' Meter colours are applied before and again after drawing, the second time so a meter
			' queued into the buffer lands on the new background.
			UpdateMeterColors()
			_backBuffer.ysz(New FileServices.PaintCallback(Sub(g As Graphics)
															   Dim size As Integer
															   Dim margin As Integer
															   If _backgroundImage Is Nothing Then
																   Using brush As New SolidBrush(_panelBackColor)
																	   g.FillRectangle(brush, _bufferRect)
																   End Using
															   Else
																   _backgroundImage.ysy(g, __n73e2476d9280936d506dce0a(), Position)
															   End If
															   DrawPanelBackground(g, _viewMode)
															   If showOverlay Then
																   ' The icon is skipped for aikd 3 and above unless
																   ' the art top lies below 180 scaled units.
																   If Config.almt.aikd < 3 OrElse _artRect.Top > DisplayScale.ScaleValue(180) Then
																	   Dim area As Rectangle = _bufferRect
																	   area.Width -= GetArtOffset()
																	   ' Small art trims the area to end at the art top;
																	   ' Medium keeps 50 scaled units more.
																	   Select Case Config.almt.aikd
																		   Case ArtworkSize.Small
																			   area.Height -= _bufferRect.Height - _artRect.Top
																		   Case ArtworkSize.Medium
																			   area.Height -= _bufferRect.Height - _artRect.Top - DisplayScale.ScaleTable(50)
																	   End Select
																	   ' Icon size is area height minus 20, capped at width
																	   ' minus 20. With size 100 at scale 1, offset = 50 +
																	   ' 12 + 20 = 82, so icon.Y = area.Bottom − 92.
																	   margin = DisplayScale.ScaleTable(20)
																	   size = area.Height - margin
																	   If size > area.Width - margin Then
																		   size = area.Width - margin
																	   End If
																	   If area.Width > _artRect.Right + size Then
																		   area.Width += _artRect.Right
																	   End If
																	   Dim icon As New Rectangle(area.X + (area.Width - size) \ 2, 0, size, size)
																	   Dim offset As Integer = icon.Width \ 2 + icon.Width \ 8 + icon.Width \ 5
																	   icon.Y = area.Bottom - offset - DisplayScale.ScaleTable(10)
																	   If Config.almt.aikd = ArtworkSize.Large Then
																		   icon.Y -= DisplayScale.ScaleTable(30)
																	   End If
																	   g.SmoothingMode = SmoothingMode.AntiAlias
																	   g.PixelOffsetMode = PixelOffsetMode.Half
																	   Using brush As New SolidBrush(_themeColors.BlendWithBack(0.6))
																		   g.FillEllipse(brush, icon.X + icon.Width \ 4, icon.Y + 1, icon.Width \ 2, icon.Width \ 2)
																		   g.FillEllipse(brush, icon.X + icon.Width \ 10, icon.Y + icon.Width \ 2, icon.Width - icon.Width \ 5, icon.Width \ 4)
																		   g.SmoothingMode = SmoothingMode.None
																		   g.FillRectangle(brush, icon.X + icon.Width \ 10, icon.Y + icon.Width \ 2 + icon.Width \ 8, icon.Width - icon.Width \ 5, icon.Width \ 5)
																	   End Using
																   End If
															   End If
														   End Sub))
			UpdateMeterColors()
		End SyncLock
	End Sub

	''' <summary>
	''' Artwork retriever fallback: marks no artwork and, unless colour mix shows the artist picture
	''' in the aikc slot, puts the no-cover icon in the cover layer.
	''' </summary>
	Private Sub ShowNoArtwork()
		_noArtwork = True
		If _viewMode <> ViewMode3.AlbumColorMix OrElse Config.almt.aikc <> PanelKind.ArtistPicture Then
			_coverLayer.ysz(New FileServices.PaintCallback(Sub(g As Graphics)
															   ArtworkIcons.DrawNoCoverArt(g, New Rectangle(New Point(0, 0), _coverSize), False, 0, False)
														   End Sub))
			' During initialisation or in mode 0 it clears _isInitialising and finishes through
			' OnArtworkLoaded(Nothing) so colours and the mode's render run; otherwise only the
			' text and art areas are repainted.
			If _isInitialising OrElse _viewMode = 0 Then
				_isInitialising = False
				OnArtworkLoaded(PlaybackService.ajhh(), Nothing, False)
				Return
			End If
			Invalidate(_trackInfo.GetBounds())
			Invalidate(_artRect)
		End If
	End Sub

	''' <summary>
	''' Applies newly loaded artwork: picks panel and text colours from it, sizes and paints the
	''' cover layer, then runs the render for the mode. image = Nothing is handled as the no-artwork
	''' case.
	''' </summary>
	Private Sub OnArtworkLoaded(track As MediaFile, image As FileServices.ImageCodec, fromCache As Boolean)
		_noArtwork = image Is Nothing
		Try
			_panelForeColor = Color.Empty
			' Without artwork the compact player takes skin colours, non-artist modes reload theme
			' colours with a contrasting grey, and artist-picture mode keeps its colours.
			If _noArtwork Then
				If _viewKind = ViewKind.CompactPlayer Then
					_usesArtworkColor = False
					_panelBackColor = _themeSet.hac.BackColor
					_trackInfo.Theme = _themeSet.hac
				ElseIf _viewMode <> ViewMode3.ArtistPicture Then
					UpdateThemeColors()
					_panelBackColor = _panelColors.BackColor
					_panelForeColor = ColorScheme.GetContrastGray(_panelBackColor)
				End If
			Else
				Select Case _viewMode
					' Large cover first takes the AlbumCoverHashStore colour; the compact player
					' keeps it for the text band, AutoColour replaces it by the extracted palette,
					' and otherwise the panel colour is used.
					Case ViewMode3.LargeAlbumCover
						_usesArtworkColor = True
						_panelBackColor = ArtworkService2.AlbumCoverHashStore.GetColor(ArtworkService2.GetTrackKey(track), image, BarAlignment.Bottom)
						If _viewKind = ViewKind.CompactPlayer Then
							_trackInfo.Theme.BackColor = _panelBackColor
							_trackInfo.Theme.AccentColor = ColorScheme.GetContrastGray(_panelBackColor)
						ElseIf SettingsHub.NowPlayingSettings.AutoColour Then
							ExtractArtworkColors(image)
						Else
							_panelBackColor = _panelColors.BackColor
						End If
					Case ViewMode3.AlbumColorMix
						ExtractArtworkColors(image)
				End Select
			End If

			If _viewKind <> ViewKind.CompactPlayer AndAlso _isFullSize Then
				_trackInfo.Theme.AccentColor = Color.FromArgb(200, 200, 200)
			End If

			' Parses as (mode 0 AndAlso not compact) OrElse colour mix; these modes rebuild their
			' palettes from the new colour and push it to biography, lyrics and meter.
			If _viewMode = 0 AndAlso _viewKind <> ViewKind.CompactPlayer OrElse _viewMode = ViewMode3.AlbumColorMix Then
				_panelColors.BackColor = _panelBackColor
				_panelColors.GradientEndColor = _panelBackColor
				If SettingsHub.NowPlayingSettings.AutoColour OrElse _viewKind = ViewKind.CompactPlayer Then
					_panelColors.AccentColor = ColorScheme.GetContrastGray(_panelBackColor)
				End If
				_textColors = _panelColors
				If _viewMode = 0 AndAlso _layoutOrientation = Orientation.Vertical Then
					If _leftPanelKind <> 0 AndAlso _bottomPanelKind <> 0 Then
						_trackInfo.Theme.BackColor = _panelBackColor
					Else
						_trackInfo.Theme.BackColor = ColorScheme.ShiftBrightness(_panelBackColor, 0.05F)
					End If
					If SettingsHub.NowPlayingSettings.AutoColour OrElse _viewKind = ViewKind.CompactPlayer Then
						_trackInfo.Theme.AccentColor = ColorScheme.GetContrastGray(_trackInfo.Theme.BackColor)
					End If
				End If
				If _biographyPanel IsNot Nothing Then
					ApplyBiographyColors()
					_biographyPanel.ShowAtPoint(Nothing, New Point())
				End If
				If _lyricsPanel IsNot Nothing Then
					ApplyLyricsColors()
					_lyricsPanel.PaintLyricsAt(Nothing, New Point())
				End If
				UpdateMeterColors()
			End If
		Catch ex As Exception
		End Try

		' The cover keeps its aspect ratio inside the art rect: with ykp() 400, ykq() 300 and a
		' 150-unit square, the size is 150 by 300 × 150 \ 400 = 112.
		_coverOffset = Size.Empty
		If _viewMode <> ViewMode3.AlbumColorMix OrElse Config.almt.aikc <> PanelKind.ArtistPicture Then
			If _noArtwork Then
				_coverSize = _artRect.Size
			ElseIf image.ykp() > image.ykq() Then
				_coverSize = New Size(_artRect.Width, image.ykq() * _artRect.Width \ image.ykp())
			Else
				_coverSize = New Size(image.ykp() * _artRect.Height \ image.ykq(), _artRect.Height)
			End If
			_coverLayer.ysz(New FileServices.PaintCallback(Sub(g As Graphics)
															   Dim bounds As Rectangle
															   Dim source As Rectangle
															   Try
																   bounds = New Rectangle(New Point(0, 0), _coverSize)
																   ' No image: no-cover icon on the skin back colour,
																   ' darkened by 60% of _tintLevel, e.g. 255 × 0.3 ×
																   ' 0.6 = 45.9, alpha 46.
																   If image Is Nothing Then
																	   _themeSet.hac.FillBackground(g, bounds)
																	   ArtworkIcons.DrawNoCoverArt(g, bounds, False, -1, False)
																	   If _tintLevel > 0.0F Then
																		   Using brush As New SolidBrush(Color.FromArgb(CInt(255.0F * _tintLevel * 0.6), _baseDarkColor))
																			   g.FillRectangle(brush, bounds)
																		   End Using
																	   End If
																   ElseIf _viewMode = 0 Then
																	   g.Clear(_panelBackColor)
																	   If bounds.Size = _artRect.Size Then
																		   image.ykx(g, bounds)
																	   ElseIf _viewKind = ViewKind.CompactPlayer Then
																		   bounds.X = (_artRect.Width - bounds.Width) \ 2
																		   image.ykx(g, bounds)
																		   bounds.Size = _artRect.Size
																	   ElseIf _centerCover Then
																		   image.ykx(g, bounds)
																		   _coverOffset = New Size((_artRect.Width - bounds.Width) \ 2, (_artRect.Height - bounds.Height) \ 2)
																	   Else
																		   ImageLoader.faj(image, New Rectangle(New Point(0, 0), _artRect.Size), source, bounds)
																		   image.ykx(g, bounds, source)
																	   End If
																	   _coverSize = bounds.Size
																   Else
																	   image.ykx(g, bounds)
																	   Using pen As New Pen(Color.FromArgb(96, 128, 128, 128))
																		   g.DrawRectangle(pen, New Rectangle(0, 0, _coverSize.Width - 1, _coverSize.Height - 1))
																	   End Using
																   End If
															   Catch ex As Exception
															   End Try
														   End Sub))
		End If

		' Final step per mode; artist-picture mode only keeps the cover colour for the meter and
		' repaints the art when no artist picture is being loaded.
		_artistPictureColor = Color.Empty

		Select Case _viewMode
			Case ViewMode3.AlbumColorMix
				RenderColorMix()
				Invalidate(_artRect)
			Case ViewMode3.LargeAlbumCover
				RenderLargeCover()
				Invalidate(_artRect)
			Case ViewMode3.ArtistPicture
				If image IsNot Nothing Then
					_artistPictureColor = ArtworkService2.AlbumCoverHashStore.GetColor(ArtworkService2.GetTrackKey(track), image, BarAlignment.Right)
				End If
				UpdateMeterColors()
				SyncLock _loadLock
					If Not _isLoadingArtistPicture Then
						Invalidate(_artRect)
					End If
				End SyncLock
		End Select
	End Sub

	''' <summary>
	''' Takes two dominant colours through ImageLoader.faf: the first, blended with (40,40,40) at
	''' 0.15 on dark skins or 0.2 otherwise, becomes the panel back colour; the second becomes the
	''' fore colour, blended with white at 0.8 when its luma is under 51, a fifth of 255.
	''' </summary>
	Private Sub ExtractArtworkColors(image As FileServices.ImageCodec)
		Dim colors As Color() = ImageLoader.faf(image, New Rectangle(0, 0, image.ykp(), image.ykq()), AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right, True, Color.Empty, qr.Dominant)
		_panelBackColor = ColorScheme.Blend(colors(0), Color.FromArgb(40, 40, 40), If(IsDarkTheme, 0.15, 0.2))
		_panelForeColor = colors(1)
		If ColorScheme.GetLuma(_panelForeColor) < 51.0 Then
			_panelForeColor = ColorScheme.Blend(_panelForeColor, Color.FromArgb(255, 255, 255), 0.8)
		End If
	End Sub

	''' <summary>
	''' Rotator loading callback; the flag is written under _loadLock, and when loading ends lyrics
	''' and biography are reloaded on the UI thread.
	''' </summary>
	Private Sub OnArtistPictureLoading(isLoading As Boolean)
		SyncLock _loadLock
			_isLoadingArtistPicture = isLoading
		End SyncLock
		If Not isLoading Then
			If _lyricsPanel IsNot Nothing OrElse _biographyPanel IsNot Nothing Then
				Program.InvokeOnUiWhenReady(New MethodInvoker(Sub()
																  If _lyricsPanel IsNot Nothing Then
																	  _lyricsPanel.RequestLyrics(True)
																  End If
																  If _biographyPanel IsNot Nothing Then
																	  _biographyPanel.LoadIfVisible(True)
																  End If
															  End Sub))
			End If
		End If
	End Sub

	''' <summary>
	''' Rotator callback for a missing picture: artist-picture mode recolours the panels, draws the
	''' placeholder without icon and runs wnu on the UI thread; colour mix with aikc ArtistPicture
	''' shows the generic artist icon instead.
	''' </summary>
	Private Sub OnArtistPictureNotFound()
		SyncLock _loadLock
			_isLoadingArtistPicture = False
		End SyncLock
		If _viewMode = ViewMode3.ArtistPicture Then
			ApplyLyricsColors()
			ApplyBiographyColors()
			RenderArtistPlaceholder(False)
			Program.InvokeOnUi(New MethodInvoker(AddressOf wnu))
			Return
		End If
		If _viewMode = ViewMode3.AlbumColorMix AndAlso Config.almt.aikc = PanelKind.ArtistPicture Then
			ShowArtistPicture(Nothing)
		End If
	End Sub

	''' <summary>
	''' Rotator completion: in artist-picture mode stops the spinner and rebuilds from the album
	''' artwork; colour mix with aikc ArtistPicture shows the generic artist icon.
	''' </summary>
	Private Sub OnArtistPictureCompleted()
		SyncLock _loadLock
			_isLoadingArtistPicture = False
		End SyncLock
		If _viewMode = ViewMode3.ArtistPicture Then
			_spinner.SetRunning(False)
			Dim image As FileServices.ImageCodec = ArtworkService2.ArtworkRetriever.GetArtwork()
			' Without album artwork the placeholder is drawn with its icon, since the mode test
			' above makes the argument True.
			If image Is Nothing Then
				RenderArtistPlaceholder(_viewMode = ViewMode3.ArtistPicture)
				_isInitialising = False
				Program.InvokeOnUi(New MethodInvoker(AddressOf CompleteRender))
				Return
			End If
			' Otherwise the album cover's colours recolour panels and text, and RenderColorMix
			' rebuilds the buffer.
			_artistPictureLoaded = True
			ExtractArtworkColors(image)
			_panelColors.BackColor = _panelBackColor
			_panelColors.GradientEndColor = _panelBackColor
			_panelColors.AccentColor = ColorScheme.GetContrastGray(_panelBackColor)
			_textColors = _panelColors
			ApplyLyricsColors()
			ApplyBiographyColors()
			RenderColorMix()
			Return
		End If
		If _viewMode = ViewMode3.AlbumColorMix AndAlso Config.almt.aikc = PanelKind.ArtistPicture Then
			ShowArtistPicture(Nothing)
		End If
	End Sub

	''' <summary>
	''' Renders a delivered artist picture. Colour mix with aikc ArtistPicture puts it in the cover
	''' layer; every other case paints it into the back buffer fitted to a target rect, and
	''' completion runs through CompleteRender on the UI thread.
	''' </summary>
	Private Sub ShowArtistPicture(image As FileServices.ImageCodec)
		_artistPictureLoaded = True
		SyncLock _loadLock
			_isLoadingArtistPicture = False
		End SyncLock
		_spinner.SetRunning(False)
		' The picture is scaled by ImageLoader.fao to the art width; without one a generic artist
		' icon at most 220 scaled units square is centred instead.
		If _viewMode = ViewMode3.AlbumColorMix AndAlso Config.almt.aikc = PanelKind.ArtistPicture Then
			_coverOffset = Size.Empty
			_coverLayer.ysz(New FileServices.PaintCallback(Sub(g As Graphics)
															   If image Is Nothing Then
																   _coverSize = _artRect.Size
																   Dim size As Integer = _coverSize.Width
																   If size > DisplayScale.ScaleValue(220) Then
																	   size = DisplayScale.ScaleValue(220)
																   End If
																   _coverSize.Height = size
																   g.Clear(Color.Transparent)
																   g.InterpolationMode = InterpolationMode.HighQualityBicubic
																   g.PixelOffsetMode = PixelOffsetMode.Half
																   g.DrawImage(IconResources.ArtistIconLarge, New Rectangle((_artRect.Width - size) \ 2, 0, size, size))
																   Return
															   End If
															   _coverSize = ImageLoader.fao(image.ykz(), _artRect.Width)
															   image.ykx(g, New Rectangle(New Point(0, 0), _coverSize))
														   End Sub))
			Invalidate(_artRect)
			Return
		End If
		' Paused here and resumed by CompleteRender once the render completes.
		_levelMeter.Suspend()
		ApplyBiographyColors()
		ApplyLyricsColors()
		SyncLock _bufferLock
			_backBuffer.ysz(New FileServices.PaintCallback(Sub(g As Graphics)
															   Dim left, width As Integer
															   Dim target As Rectangle
															   Dim artWidth, available, margin As Integer
															   Dim edgeColor As Color
															   Dim fitToSide As Boolean
															   Dim startX As Integer
															   Dim fillWidth As Integer
															   Dim source As Rectangle
															   Dim dest As Rectangle
															   Try
																   ' Artist-picture mode fills the whole buffer; the
																   ' compact player's target sits beside or around the
																   ' art; other views start 175 scaled units right of
																   ' the art, stop 180 short of the far edge and lose
																   ' 230 or 310 of the height when a meter or seek bar
																   ' is present.
																   If _viewMode = ViewMode3.ArtistPicture Then
																	   _fillRect = New Rectangle(New Point(0, 0), GetBufferSize())
																	   target = _fillRect
																   ElseIf _viewKind = ViewKind.CompactPlayer Then
																	   ' artWidth is half the art width, or a third when
																	   ' aiko is set: 150 gives 75 or 50.
																	   artWidth = _artRect.Width \ If(Not Config.almt.aiko, 2, 3)
																	   If Config.almt.aikk <> 0 Then
																		   left = _artRect.Right + DisplayScale.ScaleTable(60)
																		   width = _bufferRect.Width - left - DisplayScale.ScaleTable(40)
																		   If Not _isCollapsed Then
																			   width -= Config._index
																		   End If
																	   Else
																		   left = _artRect.Right - artWidth
																		   width = _bufferRect.Width - left * 2
																		   If Not _isCollapsed Then
																			   width -= Config._index - left - artWidth \ 3 + DisplayScale.ScaleTable(75)
																			   left -= artWidth \ 3
																		   End If
																	   End If
																	   target = New Rectangle(left, DisplayScale.ScaleTable(45), width, _artRect.Bottom - artWidth - DisplayScale.ScaleTable(45))
																   Else
																	   startX = _artRect.Right + DisplayScale.ScaleValue(175)
																	   available = _bufferRect.Width - startX - DisplayScale.ScaleValue(180)
																	   If Not _isCollapsed Then
																		   available -= Config._index
																	   End If
																	   target = New Rectangle(startX, DisplayScale.ScaleTable(110), available, _bufferRect.Height - DisplayScale.ScaleValue(If(Not _showLevelMeter AndAlso Not _showSeekBar, 230, 310)))
																   End If
																   ' Only artist-picture mode at full size or collapsed
																   ' reserves the right side for the image (a fifth of
																   ' the width for the compact player, else the art
																   ' offset) and extends its edge.
																   fitToSide = _viewMode = ViewMode3.ArtistPicture AndAlso (_isFullSize OrElse _isCollapsed)
																   ImageLoader.faj(image, target, ContentAlignment.TopLeft, If(Not fitToSide, 0, If(_viewKind = ViewKind.CompactPlayer, ItemWidth \ 5, GetArtOffset())), source, dest, _imageRect)
																   If _viewMode = ViewMode3.AlbumColorMix Then
																	   ' The mix bitmap is rebuilt only when its size
																	   ' differs from the target; targets narrower than 300
																	   ' scaled units get a 1×1 bitmap.
																	   If _mixImage Is Nothing OrElse _mixImage.ykg <> target.Size Then
																		   If _mixImage IsNot Nothing Then
																			   _mixImage.Dispose()
																		   End If
																		   If target.Width < DisplayScale.ScaleValue(300) Then
																			   _mixImage = New FileServices.ImageCodec(1, 1)
																		   Else
																			   _mixImage = New FileServices.ImageCodec(target.Width, target.Height)
																		   End If
																	   End If
																	   _mixImageRect = target
																	   Using mixGraphics As Graphics = _mixImage.yku()
																		   mixGraphics.Clear(Color.Transparent)
																		   ' Drawn two pixels oversize on every side, then
																		   ' darkened by 255 × _tintLevel × 0.75 (0.3 gives
																		   ' alpha 57).
																		   image.ykx(mixGraphics, New Rectangle(-2, -2, _mixImageRect.Width + 4, _mixImageRect.Height + 4), source)
																		   mixGraphics.CompositingQuality = CompositingQuality.AssumeLinear
																		   Using brush As New SolidBrush(Color.FromArgb(CInt(255.0F * _tintLevel * 0.75), 0, 0, 0))
																			   mixGraphics.FillRectangle(brush, New Rectangle(0, 0, _mixImageRect.Width, _mixImageRect.Height))
																		   End Using
																	   End Using
																	   _mixImage.ykx(g, _mixImageRect.Location)
																   Else
																	   ' margin is the buffer width not covered by the
																	   ' fitted image; when fitted to the side it is filled
																	   ' with a colour sampled from the image's right edge,
																	   ' and a 60-unit gradient from near-transparent to
																	   ' that colour softens the seam.
																	   margin = _bufferRect.Width - _imageRect.Width
																	   fillWidth = If(Not fitToSide, 0, margin)
																	   image.ykx(g, dest, source)
																	   If fillWidth > 0 Then
																		   edgeColor = ImageLoader.fae(image, New Rectangle(New Point(0, 0), image.ykg), AnchorStyles.Right, qr.Default)
																		   Using brush As New SolidBrush(edgeColor)
																			   g.FillRectangle(brush, New Rectangle(_bufferRect.Width - margin, 0, margin, _bufferRect.Height))
																		   End Using
																		   If fillWidth > DisplayScale.ScaleTable(5) Then
																			   g.PixelOffsetMode = PixelOffsetMode.Half
																			   Dim fadeRect As New Rectangle(_imageRect.Right - DisplayScale.ScaleTable(59), _imageRect.Y, DisplayScale.ScaleTable(60), _imageRect.Height)
																			   Using gradient As New LinearGradientBrush(fadeRect, Color.FromArgb(1, edgeColor), edgeColor, LinearGradientMode.Horizontal)
																				   gradient.Blend = New Blend() With {.Positions = New Single() {0.0F, 0.2F, 0.4F, 0.55F, 0.75F, 1.0F}, .Factors = New Single() {0.0F, 0.1F, 0.3F, 0.6F, 0.9F, 1.0F}}
																				   g.FillRectangle(gradient, fadeRect)
																			   End Using
																			   g.PixelOffsetMode = PixelOffsetMode.None
																		   End If
																	   End If
																	   DrawPanelBackground(g, _viewMode)
																   End If
															   Catch ex As Exception
															   End Try
														   End Sub))
		End SyncLock
		' Clears initialisation and finishes on the UI thread when it is ready.
		_isInitialising = False
		Program.InvokeOnUiWhenReady(New MethodInvoker(AddressOf CompleteRender))
	End Sub

	''' <summary>
	''' Rebuilds the buffer for large-cover mode from the panel colour and, when
	''' _drawCoverInBackground is set, the cover layer.
	''' </summary>
	Private Sub RenderLargeCover()
		If Not _drawCoverInBackground OrElse Not _showLevelMeter Then
			UpdateMeterColors()
		End If
		_fillRect = New Rectangle(New Point(0, 0), GetBufferSize())
		_imageRect = _fillRect
		SyncLock _bufferLock
			_backBuffer.ysz(New FileServices.PaintCallback(Sub(g As Graphics)
															   Try
																   DrawPanelBackground(g, _viewMode)
																   If _drawCoverInBackground Then
																	   _coverLayer.ysy(g, New Rectangle(Point.Add(_artRect.Location, _coverOffset), _coverSize), New Point())
																   End If
															   Catch ex As Exception
															   End Try
														   End Sub))
			' When the cover is in the buffer and the meter draws into it, colours are applied
			' after the cover so the meter sits on top.
			If _drawCoverInBackground AndAlso _showLevelMeter Then
				UpdateMeterColors()
			End If
		End SyncLock
		_isInitialising = False
		Program.InvokeOnUiWhenReady(New MethodInvoker(AddressOf CompleteRender))
	End Sub

	''' <summary>
	''' Rebuilds the buffer from the panel colour plus the cached mix image when it has a rect; the
	''' meter stays paused until CompleteRender.
	''' </summary>
	Private Sub RenderColorMix()
		_fillRect = New Rectangle(New Point(0, 0), GetBufferSize())
		_imageRect = _fillRect
		_levelMeter.Suspend()
		SyncLock _bufferLock
			_backBuffer.ysz(New FileServices.PaintCallback(Sub(g As Graphics)
															   Try
																   DrawPanelBackground(g, ViewMode3.AlbumColorMix)
																   If _viewMode = ViewMode3.AlbumColorMix AndAlso Not _mixImageRect.IsEmpty Then
																	   _mixImage.ykx(g, _mixImageRect.Location)
																   End If
															   Catch ex As Exception
															   End Try
														   End Sub))
		End SyncLock
		_isInitialising = False
		Program.InvokeOnUiWhenReady(New MethodInvoker(AddressOf CompleteRender))
	End Sub

	''' <summary>
	''' Paints the shared background layers for a mode: base colour or dimming, side panel, track
	''' text band and the shades behind meter and seek bar, with different layers for compact and
	''' other views.
	''' </summary>
	Private Sub DrawPanelBackground(g As Graphics, mode As ViewMode3)
		_dimLevel = _tintLevel * 0.75F
		' Left edge of the side panel: with ItemWidth 800, Config._index 250 at scale 1 it is 800
		' − 255 = 545; collapsed gives 800.
		Dim edgeX As Integer = ItemWidth - If(_isCollapsed, 0, Config._index + DisplayScale.ScaleTable(5))
		g.PixelOffsetMode = PixelOffsetMode.None
		g.SmoothingMode = SmoothingMode.None
		' Non-artist modes clear to the panel colour; artist-picture mode, once a picture is
		' loaded, darkens what is already there by _dimLevel (0.3 tint gives alpha 57).
		If mode <> ViewMode3.ArtistPicture Then
			g.Clear(_panelBackColor)
		ElseIf _artistPictureLoaded Then
			g.CompositingQuality = CompositingQuality.AssumeLinear
			Using dimBrush As New SolidBrush(Color.FromArgb(CInt(255.0F * _dimLevel), 0, 0, 0))
				g.FillRectangle(dimBrush, _fillRect)
			End Using
		End If

		' At normal size the side panel takes the theme colour or the matching piece of the
		' background image, with the text band on top; mode 0 with aikm set and AutoColour off
		' adds a dividing line.
		If Not _isFullSize AndAlso Not _isCollapsed Then
			Using sideBrush As New SolidBrush(_themeColors.BackColor)
				Dim sideRect As New Rectangle(edgeX, 0, GetArtOffset() + DisplayScale.ScaleTable(5), wnc())
				If _backgroundImage Is Nothing Then
					g.FillRectangle(sideBrush, sideRect)
				Else
					_backgroundImage.ysy(g, sideRect, New Point(Position.X + sideRect.X, Position.Y + sideRect.Y))
				End If
				sideBrush.Color = _trackInfo.Theme.BackColor
				g.FillRectangle(sideBrush, _trackInfoRect)
			End Using
			If mode = 0 AndAlso Config.almt.aikm <> 0 AndAlso Not SettingsHub.NowPlayingSettings.AutoColour Then
				Using pen As New Pen(BarImageRenderer.SkinColors.xrd.yaw.hac.BorderColor)
					g.DrawLine(pen, edgeX, 0, edgeX, wnc())
				End Using
			End If
		End If

		' Compact layers: a 200-alpha strip left of the text with the meter on or when collapsed
		' with aiki, then 75-alpha black plus the 185-alpha info colour on the text band when the
		' side panel shows, or 150-alpha black when it does not.
		If _viewKind = ViewKind.CompactPlayer Then
			If Not Config._isReadOnly Then
				If mode <> 0 Then
					g.CompositingQuality = CompositingQuality.GammaCorrected
					Using brush As New SolidBrush(Color.FromArgb(200, 0, 0, 0))
						If _showLevelMeter OrElse _isCollapsed AndAlso Config.almt.aiki Then
							g.FillRectangle(brush, New Rectangle(0, _trackInfoRect.Top, _trackInfoRect.Left, _trackInfoRect.Height))
						End If
						If ShowsSidePanel() Then
							brush.Color = Color.FromArgb(75, 0, 0, 0)
							g.FillRectangle(brush, _trackInfoRect)
							brush.Color = Color.FromArgb(185, _infoColors.BackColor)
						Else
							brush.Color = Color.FromArgb(150, 0, 0, 0)
						End If
						g.FillRectangle(brush, _trackInfoRect)
					End Using
					g.CompositingQuality = CompositingQuality.AssumeLinear
				End If
				If _isFullSize Then
					Using pen As New Pen(Color.FromArgb(200, 35, 35, 35))
						If _showLevelMeter Then
							g.DrawLine(pen, 0, _trackInfoRect.Top, _trackInfoRect.Left, _trackInfoRect.Top)
						End If
						If _showLevelMeter OrElse Not _isCollapsed Then
							' The constructor's fallback info colour gets a fixed darker line; any
							' skin colour is used as it is.
							If _infoColors.BackColor = Color.FromArgb(75, 25, 25) Then
								pen.Color = Color.FromArgb(50, 15, 15)
							Else
								pen.Color = _infoColors.BackColor
							End If
							g.DrawLine(pen, _trackInfoRect.Left, _trackInfoRect.Top, ItemWidth, _trackInfoRect.Top)
						End If
					End Using
				End If
			End If
		Else
			' Non-compact views with a seek bar shade its strip, using a 75-unit strip above the
			' text row when that row has no height; artist pictures get alpha 128 instead of 35.
			If _showSeekBar Then
				Dim shade As New Rectangle(0, _trackInfoRect.Top, edgeX, _trackInfoRect.Height)
				If shade.Height = 0 Then
					shade.Y -= DisplayScale.ScaleTable(75)
					shade.Height = DisplayScale.ScaleTable(75)
				End If
				g.CompositingQuality = CompositingQuality.AssumeLinear
				Using brush As New SolidBrush(Color.FromArgb(If(mode <> ViewMode3.ArtistPicture, 35, 128), 0, 0, 0))
					g.FillRectangle(brush, shade)
				End Using
			End If
			' Full-size side panel: grey overlay with alpha 160 in colour mix, 190 for artist
			' pictures and 220 otherwise, then the text band tint when aiki is set.
			If _isFullSize AndAlso Not _isCollapsed Then
				Dim infoArea As New Rectangle(edgeX, 0, Config._index + DisplayScale.ScaleTable(5), wnc())
				Dim baseColor As Color = If(IsDarkTheme, Color.FromArgb(55, 55, 55), Color.FromArgb(70, 70, 70))
				Using brush As New SolidBrush(Color.FromArgb(If(mode = ViewMode3.AlbumColorMix, 160, If(mode = ViewMode3.ArtistPicture, 190, 220)), baseColor))
					g.CompositingQuality = CompositingQuality.AssumeLinear
					g.FillRectangle(brush, infoArea)
					If Config.almt.aiki Then
						If mode = 0 AndAlso _layoutOrientation = Orientation.Vertical Then
							brush.Color = _trackInfo.Theme.BackColor
						Else
							brush.Color = Color.FromArgb(30, _infoColors.BackColor)
						End If
						g.FillRectangle(brush, _trackInfoRect)
					End If
				End Using
			End If
		End If
		g.CompositingQuality = CompositingQuality.AssumeLinear
	End Sub

	''' <summary>
	''' Last step of every render: draws children into the buffer, reloads lyrics and biography when
	''' aikq() or aikr() is set, repaints, enables queued panels, starts artist-picture loads for
	''' lyrics and biography, and resumes the meter.
	''' </summary>
	Private Sub CompleteRender()
		RenderChildren()
		If Config.almt.aikq() OrElse Config.almt.aikr() Then
			FileServices.ygf(Me)
		End If
		Try
			If Config.almt.aikq() Then
				_lyricsPanel.ReloadCurrentTrack()
			End If
			If Config.almt.aikr() Then
				_biographyPanel.Reload()
			End If
			Refresh()
			EnablePendingControls()
		Finally
			If Config.almt.aikq() OrElse Config.almt.aikr() Then
				FileServices.ygg(Me)
			End If
		End Try
		If _viewMode = ViewMode3.ArtistPicture Then
			If _lyricsPanel IsNot Nothing Then
				_lyricsPanel.SetEnabled(True)
				_lyricsPanel.RequestLyrics(True)
			End If
			If _biographyPanel IsNot Nothing Then
				_biographyPanel.SetEnabled(True)
				_biographyPanel.LoadIfVisible(True)
			End If
		End If
		_levelMeter.Resume()
	End Sub

	''' <summary>
	''' With a background image, the child filling the aikn slot gets it at its own screen offset;
	''' then full-size children are redrawn into the buffer and meter colours applied last so the
	''' meter sits on top.
	''' </summary>
	Private Sub RenderChildren()
		If _backgroundImage IsNot Nothing Then
			If _albumView IsNot Nothing AndAlso Config.almt.aikn = PanelKind.PlayingTracks Then
				_albumView.DrawItemAt(_backgroundImage, New Point(Position.X + _albumView.LeftEdge, Position.Y + _albumView.TopEdge), Color.Empty)
			End If
			If _lyricsPanel IsNot Nothing AndAlso Config.almt.aikn = PanelKind.Lyrics Then
				_lyricsPanel.SetBarPalette(_backgroundImage, New Point(Position.X + DirectCast(_lyricsPanel, ScrollHost).LeftEdge, Position.Y + DirectCast(_lyricsPanel, ScrollHost).TopEdge), Color.Empty)
			End If
			If _biographyPanel IsNot Nothing AndAlso Config.almt.aikn = PanelKind.ArtistBiography Then
				_biographyPanel.SetBarPalette(_backgroundImage, New Point(Position.X + DirectCast(_biographyPanel, ScrollHost).LeftEdge, Position.Y + DirectCast(_biographyPanel, ScrollHost).TopEdge), Color.Empty)
			End If
		End If
		SyncLock _bufferLock
			If _albumView IsNot Nothing AndAlso _isFullSize Then
				_albumView.DrawItem(_backBuffer, _albumView.Position)
			End If
			If _lyricsPanel IsNot Nothing Then
				If Config.almt.aikq() OrElse Config.almt.aikn = PanelKind.Lyrics AndAlso _isFullSize Then
					_lyricsPanel.PaintLyricsAt(_backBuffer, DirectCast(_lyricsPanel, ScrollHost).Position)
				End If
			End If
			If _biographyPanel IsNot Nothing Then
				If Config.almt.aikr() OrElse Config.almt.aikn = PanelKind.ArtistBiography AndAlso _isFullSize Then
					_biographyPanel.ShowAtPoint(_backBuffer, DirectCast(_biographyPanel, ScrollHost).Position)
				End If
			End If
			UpdateMeterColors()
		End SyncLock
	End Sub

	''' <summary>
	''' Re-enables panels held back during initialisation, first restoring lyric and biography
	''' activity for the current mode, then empties the queue.
	''' </summary>
	Private Sub EnablePendingControls()
		If _pendingControls.Count > 0 Then
			For Each control As TooltipControl In _pendingControls
				If control Is _lyricsPanel Then
					_lyricsPanel.SetActive(_viewMode = ViewMode3.ArtistPicture)
				ElseIf control Is _biographyPanel Then
					_biographyPanel.SetLoadSuppressed(_viewMode = ViewMode3.ArtistPicture)
				End If
				control.SetEnabled(True)
			Next
			_pendingControls.Clear()
		End If
	End Sub

	''' <summary>
	''' Override first; outside mode 0, 26 scaled units for the compact player or 35; in mode 0, 70
	''' when a side or bottom slot is used or the text has no height, else the text height.
	''' </summary>
	Private Function GetMeterHeight() As Integer
		If _meterHeightOverride <> 0 Then
			Return _meterHeightOverride
		ElseIf _viewMode <> 0 Then
			Return DisplayScale.ScaleTable(If(_viewKind = ViewKind.CompactPlayer, 26, 35))
		ElseIf Config.almt.aikk <> 0 OrElse Config.almt.aikm <> 0 OrElse _trackInfoRect.Height = 0 Then
			Return DisplayScale.ScaleTable(70)
		End If
		Return _trackInfoRect.Height
	End Function

	''' <summary>
	''' Mode 0 with a side or bottom slot or no text uses 35; otherwise text height minus 30, at
	''' least 35: 80 gives 50, 60 gives 35.
	''' </summary>
	Private Function GetSeekBarHeight() As Integer
		If _viewMode = 0 Then
			If Config.almt.aikk <> 0 OrElse Config.almt.aikm <> 0 OrElse _trackInfoRect.Height = 0 Then
				Return DisplayScale.ScaleTable(35)
			End If
		End If
		Dim height As Integer = _trackInfoRect.Height - DisplayScale.ScaleTable(30)
		Return If(height < DisplayScale.ScaleTable(35), DisplayScale.ScaleTable(35), height)
	End Function

	Public Function GetArtRect() As Rectangle
		Return _artRect
	End Function

	Private Function GetClientSize() As Size
		Return __n46a31286bbd80e8c713bb1b4()
	End Function

	''' <summary>
	''' At normal size, not collapsed, the side panel is excluded: a width of 800 with Config._index
	''' 250 gives 545 at scale 1.
	''' </summary>
	Private Function GetBufferSize() As Size
		Dim size As Size = _bufferRect.Size
		If Not _isFullSize AndAlso Not _isCollapsed Then
			size.Width -= Config._index + DisplayScale.ScaleTable(5)
		End If
		Return size
	End Function

	''' <summary>
	''' Only aikd Small selects the small art size.
	''' </summary>
	Private Function GetArtSize() As Integer
		If Config.almt.aikd <> ArtworkSize.Small Then
			Return _largeArtSize
		End If
		Return _smallArtSize
	End Function

	''' <summary>
	''' Picks theme, panel and text palettes. Outside normal-size mode 0, grey level is 200 +
	''' CInt((0.85 − tint) × 77) capped at 255: tint 0 gives 255, tint 0.3 gives 242, and a
	''' full-size non-compact view on a dark skin lowers the text level by 60 to 182.
	''' </summary>
	Private Sub UpdateThemeColors()
		If BarImageRenderer.SkinColors.xrm.xxy.hac.BackColor.IsEmpty Then
			_themeColors = BarImageRenderer.SkinColors.xrl.hac
		Else
			_themeColors = BarImageRenderer.SkinColors.xrm.xxy.hac
		End If
		If _viewMode = 0 AndAlso Not _isFullSize Then
			_panelColors = BarImageRenderer.SkinColors.xrk(2).xyd.xxy.hac
			_panelColors.BackColor = ColorScheme.ShiftBrightness(_panelColors.BackColor, 0.01F)
			_textColors = _panelColors
		Else
			Dim level As Integer = 200 + CInt((0.85 - _tintLevel) * 77.0)
			If level > 255 Then
				level = 255
			End If
			_panelColors.AccentColor = Color.FromArgb(level, level, level)
			_panelColors.BackColor = Color.FromArgb(75, 75, 75)
			If Not _isFullSize Then
				_textColors = _themeColors
			Else
				_textColors = _panelColors
				If _viewKind <> ViewKind.CompactPlayer Then
					level -= If(Not IsDarkTheme, 40, 60)
				End If
				_textColors.AccentColor = Color.FromArgb(level, level, level)
			End If
		End If
		_panelColors.GradientEndColor = _panelColors.BackColor
		_textColors.GradientEndColor = _textColors.BackColor
	End Sub

	''' <summary>
	''' Three cases: normal mode 0 with lyrics in the aikn slot uses the theme palette only; lyrics
	''' outside that slot or at full size use the panel palette (half xmc in artist-picture mode,
	''' xmd 128); otherwise the theme palette with xmd 200, and half xmc for the compact player.
	''' </summary>
	Private Sub ApplyLyricsColors()
		If _lyricsPanel IsNot Nothing Then
			_lyricsPanel.aiew.xmc = 0.0
			If _viewMode = 0 AndAlso _viewKind <> ViewKind.CompactPlayer AndAlso Config.almt.aikn = PanelKind.Lyrics Then
				_lyricsPanel._themeSet.hac = _themeColors
				Return
			End If
			If Config.almt.aikn <> PanelKind.Lyrics OrElse _isFullSize Then
				_lyricsPanel._themeSet.hac = _panelColors
				_lyricsPanel.Colors.xvs = _panelColors
				If _viewMode = ViewMode3.ArtistPicture Then
					_lyricsPanel.aiew.xmc = 0.5
				Else
					_lyricsPanel.Colors.xvu(_panelColors.BackColor, _panelColors.BlendWithBack(0.15))
				End If
				_lyricsPanel.aiew.xmd = 128
				Return
			End If
			_lyricsPanel._themeSet.hac = _themeColors
			_lyricsPanel.Colors.xvs = _themeColors
			_lyricsPanel.aiew.xmd = 200
			If _viewKind = ViewKind.CompactPlayer Then
				_lyricsPanel.aiew.xmc = 0.5
			End If
		End If
	End Sub

	''' <summary>
	''' Same three cases as ApplyLyricsColors, applied to the biography panel.
	''' </summary>
	Private Sub ApplyBiographyColors()
		If _biographyPanel IsNot Nothing Then
			_biographyPanel.Track.xnp = 0.0
			If _viewMode = 0 AndAlso _viewKind <> ViewKind.CompactPlayer AndAlso Config.almt.aikn = PanelKind.ArtistBiography Then
				_biographyPanel._themeSet.hac = _themeColors
				Return
			End If
			If Config.almt.aikn <> PanelKind.ArtistBiography OrElse _isFullSize Then
				_biographyPanel._themeSet.hac = _panelColors
				_biographyPanel.Colors.xvs = _panelColors
				If _viewMode = ViewMode3.ArtistPicture Then
					_biographyPanel.Track.xnp = 0.5
				Else
					_biographyPanel.Colors.xvu(_panelColors.BackColor, _panelColors.BlendWithBack(0.15))
				End If
				_biographyPanel.Track.xnq = 128
				Return
			End If
			_biographyPanel._themeSet.hac = _themeColors
			_biographyPanel.Colors.xvs = _themeColors
			_biographyPanel.Track.xnq = 200
			If _viewKind = ViewKind.CompactPlayer Then
				_biographyPanel.Track.xnp = 0.5
			End If
		End If
	End Sub

	''' <summary>
	''' Derives meter or seek-bar colours from the background. Accent mode builds a bright highlight
	''' and a hue-shifted partner; otherwise three shades are offset from the base brightness. The
	''' result is rebuilt in the meter, queued into the back buffer, or applied to the seek bar.
	''' </summary>
	Private Sub UpdateMeterColors()
		_levelMeter.ForceRedraw = False
		Dim baseColor As Color
		Dim hue, saturation As Single
		Dim highlight As Color
		Dim brightness, contrast As Single
		' Accent colours apply to the artist-picture meter and to the compact player outside mode
		' 0.
		Dim useAccent As Boolean = _useMeterColors OrElse _viewKind = ViewKind.CompactPlayer AndAlso _viewMode <> 0
		Dim useShadow As Boolean = False
		' The base comes from the panel or text band in mode 0 and colour mix, the placeholder
		' colour while an artist picture is missing, else the cover colour or mid grey.
		If _viewMode = 0 OrElse _viewMode = ViewMode3.AlbumColorMix Then
			If _viewKind = ViewKind.CompactPlayer Then
				baseColor = _panelBackColor
			ElseIf _layoutOrientation = Orientation.Vertical Then
				baseColor = _trackInfo.Theme.BackColor
			Else
				baseColor = _panelColors.BackColor
			End If
		ElseIf _viewMode = ViewMode3.ArtistPicture AndAlso Not _isLoadingArtistPicture AndAlso Not _artistPictureLoaded Then
			useShadow = True
			If _viewKind = ViewKind.CompactPlayer Then
				baseColor = Color.FromArgb(20, 20, 20)
			Else
				baseColor = ColorScheme.Blend(_baseDarkColor, _themeColors.BackColor, If(BarImageRenderer.DisplayConfig.xwf, 0.04, 0.1))
			End If
		ElseIf _artistPictureColor.IsEmpty Then
			baseColor = Color.FromArgb(128, 128, 128)
		Else
			baseColor = _artistPictureColor
		End If
		If _viewKind <> ViewKind.CompactPlayer Then
			' Bright bases (luma above 60%) in non-artist accent mode switch to shadow colours.
			If useAccent AndAlso _viewMode <> ViewMode3.ArtistPicture AndAlso CSng(ColorScheme.GetLuma(baseColor) / 255.0) > 0.6 Then
				useShadow = True
			End If
		End If
		hue = baseColor.GetHue()
		saturation = baseColor.GetSaturation()
		Dim brighten As Single = 0, mid As Single = 0, dark As Single = 0, half As Single
		If useAccent Then
			If useShadow Then
				highlight = ColorScheme.GetShadowGray(baseColor)
				_levelMeter.adse = Color.FromArgb(70, highlight)
			Else
				' Example: saturation 0.5 rises to 0.8 for the highlight at lightness 0.8; hue 30
				' shifts to 335, and the partner's saturation, now 0.8, becomes 1.0.
				saturation = If(saturation >= 0.7, 1.0F, saturation + 0.3F)
				highlight = ColorScheme.FromHsl(hue, saturation, 0.8F)
				hue -= 55.0F
				If hue < 0.0F Then
					hue += 360.0F
				End If
				_levelMeter.adse = Color.FromArgb(If(_viewMode <> ViewMode3.ArtistPicture OrElse _viewKind = ViewKind.CompactPlayer AndAlso Not _requestedFullSize, 70, 230), ColorScheme.FromHsl(hue, If(saturation >= 0.8, 1.0F, saturation + 0.2F), 0.8F))
			End If
			_levelMeter.adsf = highlight
			_levelMeter.adsg = Color.FromArgb(150, ColorScheme.Blend(highlight, _levelMeter.adse, 0.5))
		Else
			_levelMeter.adsd.BackColor = baseColor
			_levelMeter.adsh = baseColor
			If _viewKind = ViewKind.CompactPlayer AndAlso _viewMode <> ViewMode3.AlbumColorMix Then
				baseColor = ColorScheme.ShiftBrightness(baseColor, 0.1F)
			Else
				baseColor = _panelForeColor
				hue = baseColor.GetHue()
				saturation = baseColor.GetSaturation()
			End If
			brightness = baseColor.GetBrightness()
			' Without a fore colour: bright bases darken; dark ones move toward the middle, so
			' brightness 0.2 gives lightness 0.6, 0.4 and 0.5.
			If _panelForeColor.IsEmpty Then
				If ColorScheme.GetLuma(baseColor) / 255.0 >= 0.5 Then
					brighten = -0.05F
					mid = -0.5F
					dark = -0.4F
				Else
					half = brightness / 2.0F
					brighten = 0.5F - half
					mid = 0.3F - half
					dark = 0.4F - half
				End If
			Else
				' A contrast ratio of 1.5 gives (2.2 − 1.5) × 0.2 = 0.14, lifting the shades by
				' 0.34, 0.24 and 0.29; ratios of 2.2 and above leave them unchanged.
				contrast = CSng((2.2 - ColorScheme.GetContrastRatioOfColors(_panelForeColor, _levelMeter.adsh)) * 0.2)
				If contrast > 0.0F Then
					brighten = 0.2F + contrast
					mid = 0.1F + contrast
					dark = 0.15F + contrast
				End If
			End If
			_levelMeter.adse = ColorScheme.FromHsl(hue, saturation, brightness + brighten)
			_levelMeter.adsf = ColorScheme.FromHsl(hue, saturation, brightness + mid)
			_levelMeter.adsg = ColorScheme.FromHsl(hue, saturation, brightness + dark)
		End If
		' A plain meter rebuilds its surface; an accent meter is queued into the back buffer under
		' the lock; without a meter the seek bar gets skin colours.
		If _showLevelMeter Then
			If Not useAccent Then
				_levelMeter.BuildSurface()
				Return
			End If
			SyncLock _bufferLock
				_levelMeter.QueueDraw(_backBuffer, _levelMeter.GetBounds().Location)
			End SyncLock
		ElseIf _seekBar IsNot Nothing Then
			' With no skin accent, the played colour is the skin back colour at half saturation
			' with brightness moved 0.4 away from its side, so 0.7 becomes 0.3.
			If BarImageRenderer.SkinColors.xte.xzk.AccentColor.IsEmpty Then
				baseColor = BarImageRenderer.SkinColors.xte.xyp.BackColor
				Dim seekBrightness As Single = baseColor.GetBrightness()
				_seekBar.PlayedColor = ColorScheme.FromHsl(baseColor.GetHue(), baseColor.GetSaturation() * 0.5F, seekBrightness + If(seekBrightness > 0.5, -0.4F, 0.4F))
				_seekBar.UnplayedColor = Color.Empty
			Else
				_seekBar.UnplayedColor = BarImageRenderer.SkinColors.xte.xzk.AccentColor
				_seekBar.UnplayedColorOverride = BarImageRenderer.SkinColors.xte.xzl.AccentColor
				_seekBar.PlayedColor = BarImageRenderer.SkinColors.xte.xzk.HoverColor
				_seekBar.PlayedColorOverride = BarImageRenderer.SkinColors.xte.xzl.HoverColor
			End If
			_seekBar.UpdateColors()
		End If
	End Sub

	''' <summary>
	''' Repaints the name strip drawn in OnPaint when the biography fills the aikl slot.
	''' </summary>
	Private Sub OnBiographyStateChanged(state As LyricsState)
		If Config.almt.aikl = PanelKind.ArtistBiography Then
			Invalidate(_biographyTextRect)
		End If
	End Sub

	''' <summary>
	''' Requires an album view to exist.
	''' </summary>
	Public Sub SetAlbumVisible(visible As Boolean)
		_albumView.__n05e62b6b2a0caef39d984893(visible)
	End Sub

	''' <summary>
	''' Creates the plugin host once per theatre session, clearing the last error, then calls
	''' OnTheatreShown on every call.
	''' </summary>
	Private Sub ShowTheatre()
		If _lyricsHost Is Nothing Then
			_theatreError = Nothing
			_lyricsHost = New PluginHost(Me, _viewKind, -224432526, Config.almt.aikb, New ErrorHandler(AddressOf OnTheatreError), Config._index)
		End If
		OnTheatreShown()
	End Sub

	''' <summary>
	''' Keeps the exception for the paint callback's theatre branch, which prints its Message.
	''' </summary>
	Private Sub OnTheatreError(ex As Exception)
		_theatreError = ex
		Invalidate()
	End Sub

	''' <summary>
	''' Subclass hooks: layout for playlist mode and display for theatre mode.
	''' </summary>
	Protected Overridable Sub OnTheatreLayout()
	End Sub

	Protected Overridable Sub OnTheatreShown()
	End Sub
End Class
