' Shows lyrics for the now-playing or selected track in a scrollable panel, and lets the user
' fetch, edit, save, paste and mark lyrics. Track and play-state callbacks from the playback queue
' feed ChangeTrack or SetSelectedTracks. Those feed FetchLyrics, which ends in OnLyricsLoaded;
' that method turns the document into measured TextEntry rows and sets the display state. For
' synced lyrics a UI timer repeatedly runs UpdateScrolling, which finds the current line from the
' playback position and animates the scroll offset. PaintLyrics draws either a status message or
' the visible rows, with the current line highlighted. Row data is shared with a background
' measuring thread under _syncLock.
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports MusicBee.Media

Friend Class LyricsView
	Inherits ScrollHost
	Implements IPanelState

	''' <summary>
	''' Signature for listeners told about a new LyricsState; raised from OnLyricsLoaded and from
	''' the retrieval callback in FetchLyrics.
	''' </summary>
	Public Delegate Sub StateChangedHandler(ByVal state As LyricsState)

	''' <summary>
	''' Events are private, so outside code subscribes through the Add/Remove methods below.
	''' </summary>
	Private Event EditStarted As EventHandler
	Private Event EditEnded As EventHandler
	Private Event StateChanged As StateChangedHandler

	''' <summary>
	''' Supplies the shadow depth, overlay alpha and message-suppression flag read in PaintLyrics
	''' and PaintLyricsAt; used without a null check there.
	''' </summary>
	Public Style As LyricsStyle = Nothing
	''' <summary>
	''' Drawn over the background image in PaintLyrics only when _origin is set and this color is
	''' not empty.
	''' </summary>
	Public OverlayColor As Color
	''' <summary>
	''' Chosen at construction; UpdateScrolling checks it for the compact-player start-up delay.
	''' </summary>
	Private ReadOnly _viewKind As ViewKind
	''' <summary>
	''' While true, FetchLyrics ignores non-forced requests; switching back to false triggers a
	''' fetch.
	''' </summary>
	Private _active As Boolean = False
	''' <summary>
	''' The track whose lyrics are shown; Nothing when no track applies or when more than one track
	''' is selected.
	''' </summary>
	Private _currentTrack As MediaFile = PlaybackService.ajhh()
	''' <summary>
	''' The full selection; PaintLyrics and the context menu use it when several tracks are
	''' selected.
	''' </summary>
	Protected _currentTracks As List(Of MediaFile)
	Private _displayState As LyricsState = LyricsState.Retrieving
	Private _lyricsDocument As LyricsDocument = Nothing
	Private _loaded As Boolean = False
	''' <summary>
	''' Sort key of _currentTrack, or -1 for no track; ChangeTrack compares against it to skip
	''' reloading the same track.
	''' </summary>
	Private _currentTrackId As Long = -1L
	''' <summary>
	''' True when the shown lyrics came from a download rather than from tags or a local file;
	''' drives the redo-search exclusion and SelectMatchingTrack.
	''' </summary>
	Private _isDownloaded As Boolean = False
	Private _normalFont As Font
	Private _boldFont As Font
	Private _textFlags As TextFormatFlags
	''' <summary>
	''' Raw lyrics text; an empty string means nothing to show, and it is the text that WriteLyrics
	''' saves.
	''' </summary>
	Private _lyricsText As String
	''' <summary>
	''' True when the document carried timed lines (acav); enables auto-scroll, highlighting and
	''' click-to-seek.
	''' </summary>
	Private _isSynced As Boolean = False
	''' <summary>
	''' Total pixel height of all measured rows plus a bottom gap; becomes VerticalScrollHeight.
	''' </summary>
	Private _contentHeight As Integer
	''' <summary>
	''' Index into _lines of the row being sung, or -1 before the first timestamp or when stopped.
	''' </summary>
	Private _currentLine As Integer = -1
	''' <summary>
	''' Rows with text, pixel offset, height, optional narrow width (Column) and timestamp (Source);
	''' replaced under _syncLock because MeasureLines may run on a worker thread.
	''' </summary>
	Private _lines As TextEntry()
	Private ReadOnly _syncLock As New Object()
	Private _editor As TextBoxControl
	Private _isEditing As Boolean = False
	''' <summary>
	''' Undo history for the editor: each entry pairs an int restored to the editor's aokr with the
	''' text to restore; LrcParser.InsertTimestamp pushes entries.
	''' </summary>
	Private ReadOnly _undoStack As New List(Of KeyValuePair(Of Integer, String))()
	''' <summary>
	''' DateTime ticks of the last scroll-bar move; UpdateScrolling holds auto-scroll for 3000 ms
	''' after it, and a left click clears it to 0.
	''' </summary>
	Private _lastScrollTicks As Long = 0L
	''' <summary>
	''' DateTime ticks of the last wheel move; UpdateUserScrolled waits 2500 ms after it before
	''' handing control back to auto-scroll.
	''' </summary>
	Private _lastWheelTicks As Long = 0L
	''' <summary>
	''' Set while the user has scrolled the current line out of view; auto-scroll then only tracks
	''' the line without moving the view.
	''' </summary>
	Private _userScrolled As Boolean = False
	''' <summary>
	''' Pixels added to the scroll position on each timer tick; 0 means no animation is in progress.
	''' </summary>
	Private _scrollStep As Integer = 0
	''' <summary>
	''' Worker started by RecalculateLayout; any earlier one is stopped before a new one starts.
	''' </summary>
	Private _measureThread As Thread
	''' <summary>
	''' Large fonts are created on demand by SetLargeText and disposed when the lyrics font changes
	''' or the view is disposed.
	''' </summary>
	Private _largeFont As Font
	Private _largeBoldFont As Font
	''' <summary>
	''' Last lyrics font seen by ApplyState; used to detect a font change.
	''' </summary>
	Private _baseFont As Font = Fonts.BaseFont
	Private _useLargeText As Boolean = False
	Private ReadOnly _topMargin As Integer = DisplayScale.ScaleTable(3)
	Private ReadOnly _bottomMargin As Integer = CInt(DisplayScale.LineHeight * 0.75)
	''' <summary>
	''' A Windows Forms timer, so ticks arrive on the UI thread and UpdateScrolling can touch
	''' controls directly.
	''' </summary>
	Private ReadOnly _scrollTimer As New System.Windows.Forms.Timer()
	''' <summary>
	''' Context menu and its items are built on the first right click and reused; item texts and
	''' states are refreshed on each open.
	''' </summary>
	Private _contextMenu As PlacedContextMenu
	Private _sourceLabel As ToolStripLabel
	Private _researchItem As ScreenAwareMenuItem
	Private _noLyricsItem As ScreenAwareMenuItem
	Private _copyItem As ScreenAwareMenuItem
	Private _pasteItem As ScreenAwareMenuItem
	Private _editItem As ScreenAwareMenuItem
	Private _saveDisplayedItem As ScreenAwareMenuItem
	Private _webSearchItem As ScreenAwareMenuItem
	''' <summary>
	''' Editor menu and save item are rebuilt with each new editor in BeginEditing.
	''' </summary>
	Private _editMenu As PlacedContextMenu
	Private _saveItem As ScreenAwareMenuItem

	''' <summary>
	''' Sets up skin colors, fonts and scrolling, then subscribes to lyrics and playback
	''' notifications; Dispose removes the same registrations with equal delegates.
	''' </summary>
	Public Sub New(ByVal kind As ViewKind)
		MyBase.New(PanelKind.Lyrics)
		Me._viewKind = kind
		Me._themeSet = BarImageRenderer.SkinColors.xry.yaw
		Me.Colors = BarImageRenderer.SkinColors.xry.ybe
		Me.FullWidthContent = True
		Me._innerPadding = New Padding(DisplayScale.ScaleTable(1), 0, 0, 0)
		Me.Font = Fonts.BaseFont
		Me._normalFont = Fonts.BaseFont
		Me._boldFont = Fonts.BoldFont
		Me.SmallChange = DisplayScale.LineHeight
		Me.ScrollBarsMode = ScrollBars.Vertical
		Me.IsLocked = False
		Me.TabStop = False
		AddHandler Me._scrollTimer.Tick, AddressOf Me.ScrollTimer_Tick
		' Track updates from the lyrics fetcher lead to OnTrackUpdated, which refetches if the
		' update matches the shown track.
		LyricsAutoFetcher.AddTrackHandler(New LyricsAutoFetcher.TrackAction(AddressOf Me.OnTrackUpdated))
		NowPlayingQueue.afbs(New NowPlayingQueue.VoidHandler(AddressOf Me.OnNowPlayingChanged))
		NowPlayingQueue.afby(New NowPlayingQueue.PlayStateHandler(AddressOf Me.OnPlayStateChanged))
		' Both track-selected and track-played notifications go to OnTrackChanged, which calls
		' ChangeTrack.
		NowPlayingQueue.afbu(New NowPlayingQueue.TrackSelectedHandler(AddressOf Me.OnTrackChanged))
		NowPlayingQueue.afcm(New NowPlayingQueue.TrackPlayedHandler(AddressOf Me.OnTrackChanged))
	End Sub

	Public Sub AddEditStarted(ByVal handler As EventHandler)
		AddHandler EditStarted, handler
	End Sub

	Public Sub RemoveEditStarted(ByVal handler As EventHandler)
		RemoveHandler EditStarted, handler
	End Sub

	Public Sub AddEditEnded(ByVal handler As EventHandler)
		AddHandler EditEnded, handler
	End Sub

	Public Sub RemoveEditEnded(ByVal handler As EventHandler)
		RemoveHandler EditEnded, handler
	End Sub

	Public Sub AddStateChanged(ByVal handler As StateChangedHandler)
		AddHandler StateChanged, handler
	End Sub

	Public Sub RemoveStateChanged(ByVal handler As StateChangedHandler)
		RemoveHandler StateChanged, handler
	End Sub

	''' <summary>
	''' Unsubscribes everything the constructor registered, stops the measuring worker and timer,
	''' and releases the cached large fonts before base disposal.
	''' </summary>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		LyricsAutoFetcher.RemoveTrackHandler(New LyricsAutoFetcher.TrackAction(AddressOf Me.OnTrackUpdated))
		NowPlayingQueue.afbt(New NowPlayingQueue.VoidHandler(AddressOf Me.OnNowPlayingChanged))
		NowPlayingQueue.afbz(New NowPlayingQueue.PlayStateHandler(AddressOf Me.OnPlayStateChanged))
		NowPlayingQueue.afbv(New NowPlayingQueue.TrackSelectedHandler(AddressOf Me.OnTrackChanged))
		NowPlayingQueue.afcn(New NowPlayingQueue.TrackPlayedHandler(AddressOf Me.OnTrackChanged))
		Me.StopMeasureThread()
		Me._scrollTimer.Dispose()
		' Both large fonts are always created together in SetLargeText, so checking one is enough.
		If Me._largeFont IsNot Nothing Then
			Me._largeBoldFont.Dispose()
			Me._largeFont.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub

	''' <summary>
	''' Reapplies skin state; only a change of lyrics font triggers remeasuring, otherwise a repaint
	''' is enough.
	''' </summary>
	Public Overrides Sub ApplyState(Optional ByVal force As Boolean = False)
		If Not Me._isSuppressed Then
			' Marks the view as set up so later layout and fetch requests, which check
			' _isSuppressed, are acted on.
			Me.MarkSuppressed()
		End If
		MyBase.ApplyState(force)
		Me.UpdateTextFlags()
		If Fonts.AreFontsEqual(Me._baseFont, SettingsHub.LyricsPanelSettings.GetLyricsFont()) Then
			Me.Invalidate()
			Return
		End If
		Me._baseFont = SettingsHub.LyricsPanelSettings.GetLyricsFont()
		' Large fonts are built from the old font family, so they are dropped here and
		' SetLargeText rebuilds them if large text is on.
		If Me._largeFont IsNot Nothing Then
			Me._largeBoldFont.Dispose()
			Me._largeBoldFont = Nothing
			Me._largeFont.Dispose()
			Me._largeFont = Nothing
		End If
		Me.SetLargeText(Me._useLargeText)
		Me.RecalculateLayout()
	End Sub

	Public Function GetActive() As Boolean
		Return Me._active
	End Function

	''' <summary>
	''' Going inactive runs a fetch, because FetchLyrics skips non-forced requests while active.
	''' </summary>
	Public Sub SetActive(ByVal value As Boolean)
		If value <> Me._active Then
			Me._active = value
			If Not Me._active Then
				Me.FetchLyrics(False, Nothing)
			End If
		End If
	End Sub

	''' <summary>
	''' Picks normal or enlarged fonts and remeasures. Large size is the base font's point size plus
	''' 1.5, so a 9 pt base gives 10.5 pt in the lyrics font families.
	''' </summary>
	Public Sub SetLargeText(ByVal large As Boolean)
		Me._useLargeText = large
		If Not large Then
			Me.Font = SettingsHub.LyricsPanelSettings.GetLyricsFont()
			Me._normalFont = Me.Font
			Me._boldFont = SettingsHub.LyricsPanelSettings.GetBoldLyricsFont()
		Else
			If Me._largeFont Is Nothing Then
				Me._largeFont = New Font(SettingsHub.LyricsPanelSettings.GetLyricsFont().FontFamily, Fonts.BaseFont.SizeInPoints + 1.5F)
				Me._largeBoldFont = New Font(SettingsHub.LyricsPanelSettings.GetBoldLyricsFont().FontFamily, Fonts.BaseFont.SizeInPoints + 1.5F, FontStyle.Bold)
			End If
			Me.Font = Me._largeFont
			Me._normalFont = Me.Font
			Me._boldFont = Me._largeBoldFont
		End If
		Me.RecalculateLayout()
	End Sub

	''' <summary>
	''' Takes the editor text as the new lyrics, writes it to the current track and closes the
	''' editor if it is still attached.
	''' </summary>
	Public Sub SaveLyrics()
		Me._lyricsText = Me._editor.Text
		Me.WriteLyrics(Me._currentTrack)
		If Me._editor IsNot Nothing AndAlso Me._editor.Parent IsNot Nothing Then
			Me.EndEditing()
		End If
	End Sub

	Public Sub CloseEditor()
		Me.EndEditing()
	End Sub

	''' <summary>
	''' Stops a running measuring worker so only one thread fills _lines offsets at a time.
	''' </summary>
	Private Sub StopMeasureThread()
		If Me._measureThread IsNot Nothing AndAlso Me._measureThread.IsAlive Then
			Me._measureThread.Abort()
		End If
		Me._measureThread = Nothing
	End Sub

	''' <summary>
	''' Fixed to NowPlaying here; because it is Overridable, the Selection branches elsewhere run
	''' only when a derived type returns Selection.
	''' </summary>
	Public Overridable Function GetState() As ViewMode Implements IPanelState.GetState
		Return ViewMode.NowPlaying
	End Function

	''' <summary>
	''' Switching away from NowPlaying clears the selection; switching to it loads the currently
	''' playing track.
	''' </summary>
	Public Overridable Sub SetState(ByVal mode As ViewMode) Implements IPanelState.SetState
		If mode <> ViewMode.NowPlaying Then
			Me.SetSelectedTracks(Nothing)
			Return
		End If
		Me.ChangeTrack(PlaybackService.ajhh())
	End Sub

	''' <summary>
	''' Keeps the editor's aohh in step with this control when it moves.
	''' </summary>
	Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
		MyBase.OnLocationChanged(e)
		If Me._editor IsNot Nothing Then
			Me._editor.aohh = Me.aohh
		End If
	End Sub

	Protected Overrides Sub OnPreferredSizeChanged()
		MyBase.OnPreferredSizeChanged()
		If Me._isSuppressed Then
			Me.RecalculateLayout()
		End If
	End Sub

	''' <summary>
	''' Remeasures rows for the current width and font. Empty lyrics are handled at once with the
	''' scroll range cleared; otherwise measuring runs on a background thread. Nothing happens until
	''' lyrics have been loaded.
	''' </summary>
	Private Sub RecalculateLayout()
		If Me._editor IsNot Nothing Then
			Me._editor.aohh = Me.aohh
		End If
		If Me._loaded Then
			Me.StopMeasureThread()
			If String.IsNullOrEmpty(Me._lyricsText) Then
				Me.MeasureLines()
				Me.VerticalScrollHeight = 0
				Me.VerticalScrollPosition = 0
				Return
			End If
			' Background flag means the worker does not keep the process alive at exit.
			Me._measureThread = New Thread(AddressOf Me.MeasureInBackground) With {
				.IsBackground = True
			}
			Me._measureThread.Start()
		End If
	End Sub

	''' <summary>
	''' Worker body: measures under the lock, then applies the new content height and repaints on
	''' the UI thread. Exceptions, such as those from a disposed control, are ignored.
	''' </summary>
	Private Sub MeasureInBackground()
		Try
			Me.MeasureLines()
			Program.InvokeOnUi(New MethodInvoker(Sub()
													 Me.VerticalScrollHeight = Me._contentHeight
													 Me.Invalidate()
												 End Sub))
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Becoming enabled asks for lyrics if not yet loaded; becoming disabled closes an open editor.
	''' </summary>
	Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
		MyBase.OnVisibleChanged(e)
		If Me.GetEnabled() Then
			Me.RequestLyrics(False)
			Return
		End If
		If Me._isEditing Then
			Me.EndEditing()
		End If
	End Sub

	''' <summary>
	''' Fetches only once setup is done, only when enabled or forced, and only when the current
	''' track's lyrics are not loaded yet.
	''' </summary>
	Public Sub RequestLyrics(ByVal force As Boolean)
		If Me._isSuppressed Then
			If Me.GetEnabled() OrElse force Then
				If Not Me._loaded Then
					Me.FetchLyrics(force, Nothing)
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' When a tag update with TagCode.None arrives for a list holding the shown track, its lyrics
	''' are reloaded from local storage. Downloaded lyrics are left alone so they are not replaced
	''' by a local reload.
	''' </summary>
	Public Sub SelectMatchingTrack(ByVal tracks As IList(Of MediaFile), ByVal tag As TagCode)
		Dim trackKey As Long
		' Tracks are matched by sort key, not by reference, so a fresh copy of the same track
		' still matches.
		If tag = TagCode.None AndAlso tracks IsNot Nothing AndAlso Me._currentTrack IsNot Nothing AndAlso Not Me._isDownloaded Then
			trackKey = Me._currentTrack.GetSortKey()
			For Each track As MediaFile In tracks
				If track.GetSortKey() = trackKey Then
					Me.OnLyricsLoaded(track, LyricsService.LoadLyrics(track), False)
					Return
				End If
			Next
		End If
	End Sub

	Public Sub ReloadCurrentTrack()
		If Me.GetState() = ViewMode.NowPlaying Then
			Me.ChangeTrack(PlaybackService.ajhh())
		End If
	End Sub

	''' <summary>
	''' Switches the shown track in now-playing mode. Streams reload even with an unchanged key,
	''' since their content changes under one entry. An open editor prompts to save first.
	''' </summary>
	Protected Sub ChangeTrack(ByVal track As MediaFile)
		' A null track maps to -1, the same value as "no track", so clearing twice does nothing
		' the second time.
		Dim trackId As Long = If(track Is Nothing, -1L, track.GetSortKey())
		If Me.GetState() = ViewMode.NowPlaying Then
			If trackId <> Me._currentTrackId OrElse track IsNot Nothing AndAlso track.IsStream() Then
				If Me._editor IsNot Nothing AndAlso Me._editor.Parent IsNot Nothing Then
					If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Main.msg.CSavlyr", "CONFIRMATION: Save lyrics?"), MessageBoxButtons.YesNo, DialogResult.Yes) = DialogResult.Yes Then
						Me.SaveLyrics()
					Else
						Me.EndEditing()
					End If
				End If
				Me._currentTrack = track
				Me._currentTrackId = trackId
				' Clearing _loaded lets RequestLyrics fetch later if the view is hidden now.
				Me._loaded = False
				If Me._isSuppressed AndAlso Me.GetEnabled() Then
					Me.FetchLyrics(False, Nothing)
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' In selection mode, shows lyrics only when exactly one track is selected; for 0 or 2+ tracks
	''' _currentTrack becomes Nothing and the list is kept for the menu and messages.
	''' </summary>
	Protected Sub SetSelectedTracks(ByVal tracks As List(Of MediaFile))
		If Me.GetState() = ViewMode.Selection Then
			Me._currentTrackId = -1L
			Me._loaded = False
			Me._currentTrack = If(tracks Is Nothing OrElse tracks.Count <> 1, Nothing, tracks(0))
			Me._currentTracks = tracks
			If Me._isSuppressed AndAlso Me.GetEnabled() Then
				Me.FetchLyrics(False, Nothing)
			End If
		End If
	End Sub

	''' <summary>
	''' Starts loading lyrics for _currentTrack. With providers given it searches those online
	''' sources; without, it uses stored lyrics. Skipped while active unless forced.
	''' </summary>
	Private Sub FetchLyrics(ByVal force As Boolean, ByVal providers As List(Of ArtworkSourceKind))
		If force OrElse Not Me.GetActive() Then
			' Set first so RequestLyrics does not start a second fetch while this one is running.
			Me._loaded = True
			Dim track As MediaFile = Me._currentTrack
			If track Is Nothing Then
				Me.SetDisplayState(LyricsState.NoTrack)
				Me.OnLyricsLoaded(Nothing, Nothing, False)
				Me.Invalidate()
				Return
			End If
			' HasLyricsN reflects the "no lyrics" mark that NoLyricsItem_Click sets, so no lookup
			' is done.
			If track.HasLyricsN() Then
				Me.SetDisplayState(LyricsState.NoLyrics)
				Me.Invalidate()
				Return
			End If
			If Me.GetState() = ViewMode.NowPlaying Then
				' Playlist entries show the no-lyrics state instead of being searched.
				If TypeOf track Is PlaylistEntry Then
					Me.SetDisplayState(LyricsState.NoLyrics)
				Else
					Me.SetDisplayState(LyricsState.Retrieving)
					' The coordinator calls back with the result through OnLyricsLoaded; the first
					' delegate announces the Retrieving state.
					LyricsService.LyricsCoordinator.FetchAsync(New MethodInvoker(Sub()
																				   RaiseEvent StateChanged(LyricsState.Retrieving)
																			   End Sub), New TrackPlacementHandler(AddressOf Me.OnLyricsLoaded), providers)
				End If
				Me.Invalidate()
				Return
			End If
			' Selection-mode path runs off the UI thread and waits for the player to be ready
			' before touching lyrics services.
			Task.Factory.StartNew(Sub()
									  Try
										  Program.PlayerReadyEvent.WaitOne()
										  If providers IsNot Nothing Then
											  Program.InvokeOnUi(New MethodInvoker(Sub()
																					   Me.SetDisplayState(LyricsState.Retrieving)
																					   Me.Invalidate()
																				   End Sub))
											  LyricsService.FetchLyricsAsync(track, New TrackPlacementHandler(AddressOf Me.OnLyricsLoaded), providers)
										  Else
											  Dim document As LyricsDocument = LyricsService.LoadLyrics(track)
											  Program.InvokeOnUi(New MethodInvoker(Sub()
																					   ' Drops the result if the selection changed while
																					   ' loading, so an older track's lyrics never replace
																					   ' newer ones.
																					   If track IsNot Me._currentTrack Then
																						   Return
																					   End If
																					   Me.OnLyricsLoaded(track, document, False)
																					   ' Set after OnLyricsLoaded, which resets it to
																					   ' False. It becomes true only for a document with a
																					   ' nonzero source other than Local.
																					   Me._isDownloaded = document IsNot Nothing AndAlso document.acas <> 0 AndAlso Not (document.acas = ArtworkSourceKind.Local)
																				   End Sub))
										  End If
									  Catch ex As Exception
									  End Try
								  End Sub)
		End If
	End Sub

	''' <summary>
	''' Common sink for every lyrics result. Parses and measures rows on the calling thread, may
	''' auto-save downloaded text, then sets state and scrolling on the UI thread.
	''' </summary>
	Private Sub OnLyricsLoaded(ByVal track As MediaFile, ByVal document As LyricsDocument, ByVal downloaded As Boolean)
		Me._lyricsDocument = document
		Me._isDownloaded = downloaded
		Me.LoadLines()
		' Auto-save needs a download, the setting on, non-empty text and a playable track.
		If downloaded AndAlso TagSettings.LyricsSettings.AutoSaveDownloaded AndAlso Not String.IsNullOrEmpty(Me._lyricsText) AndAlso track.IsPlayable() Then
			Me.WriteLyrics(track)
		End If
		' Skipped after disposal, since measuring creates Graphics on this control.
		If Not Me.IsDisposed Then
			Me.MeasureLines()
			Me._loaded = True
			Program.InvokeOnUi(New MethodInvoker(Sub()
													 Try
														 Me.Cursor = Cursors.Default
														 Me._userScrolled = False
														 If track Is Nothing Then
															 Me.SetDisplayState(LyricsState.Empty)
														 ElseIf String.IsNullOrEmpty(Me._lyricsText) Then
															 ' Missing lyrics show "not found" only when artist
															 ' and title exist to search with; otherwise the
															 ' panel stays blank.
															 If track.HasTagValue(TagCode.Artist) AndAlso track.HasTagValue(TagCode.Title) Then
																 Me.SetDisplayState(LyricsState.NotFound)
															 Else
																 Me.SetDisplayState(LyricsState.Empty)
															 End If
															 RaiseEvent StateChanged(Me._displayState)
														 Else
															 ' Resetting to -1 makes the next UpdateScrolling
															 ' treat whatever line it finds as changed and
															 ' repaint.
															 Me._currentLine = -1
															 Me._displayState = LyricsState.Loaded
															 RaiseEvent StateChanged(Me._displayState)
															 Me.VerticalScrollHeight = Me._contentHeight
															 Me.UpdateScrolling()
														 End If
													 Catch ex As Exception
													 End Try
													 ' Vertical bar handling over a background image
													 ' (_origin) applies only to synced lyrics.
													 Me.SetVerticalBarEnabled(Me._origin IsNot Nothing AndAlso Me._isSynced)
													 Me.Invalidate()
												 End Sub))
		End If
	End Sub

	''' <summary>
	''' Clears every trace of shown lyrics and sets a message state; the wait cursor appears only
	''' while retrieving.
	''' </summary>
	Private Sub SetDisplayState(ByVal state As LyricsState)
		Me.VerticalScrollHeight = 0
		Me.VerticalScrollPosition = 0
		Me._lyricsDocument = Nothing
		Me._lyricsText = ""
		Me._contentHeight = DisplayScale.LineHeight
		Me._currentLine = -1
		Me._isSynced = False
		SyncLock Me._syncLock
			Me._lines = Nothing
		End SyncLock
		Me._displayState = state
		If state <> LyricsState.Retrieving Then
			Me.Cursor = Cursors.Default
			Return
		End If
		Me.Cursor = Cursors.WaitCursor
	End Sub

	''' <summary>
	''' Builds _lines from the document. Synced documents copy their timed entries (acav); plain
	''' text is split by TextUtilities.ParseLines. A null document clears everything.
	''' </summary>
	Private Sub LoadLines()
		SyncLock Me._syncLock
			If Me._lyricsDocument Is Nothing Then
				Me._lyricsText = ""
				Me._isSynced = False
				Me._lines = Nothing
				Return
			End If
			Me._lyricsText = Me._lyricsDocument.GetRawText()
			Me._isSynced = Me._lyricsDocument.acav IsNot Nothing
			If Not Me._isSynced Then
				Me._lines = Nothing
			ElseIf Me._lyricsDocument.acav.Length = 0 OrElse Not Me._lyricsDocument.acav(0).Text.StartsWith("[") Then
				Me._lines = New TextEntry(Me._lyricsDocument.acav.Length - 1) {}
				Array.Copy(Me._lyricsDocument.acav, Me._lines, Me._lines.Length)
			Else
				Me._lines = New TextEntry(Me._lyricsDocument.acav.Length - 2) {}
				Array.Copy(Me._lyricsDocument.acav, 1, Me._lines, 0, Me._lines.Length)
			End If
			If Not Me._isSynced Then
				Me._lines = TextUtilities.ParseLines(Me._lyricsText)
			End If
			' Alignment and right-to-left flags depend on the new document, so they are refreshed
			' here.
			Me.UpdateTextFlags()
		End SyncLock
	End Sub

	''' <summary>
	''' Builds the draw flags: word wrap, no ampersand prefixes, padding. Centers when alignment is
	''' Center, or Auto with synced lyrics, since AndAlso binds before OrElse. Adds right-to-left
	''' when the document asks.
	''' </summary>
	Protected Sub UpdateTextFlags()
		Me._textFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak Or TextFormatFlags.LeftAndRightPadding
		If Me._isSynced AndAlso SettingsHub.LyricsPanelSettings.TextAlign = SettingsHub.TextAlignment.Auto OrElse SettingsHub.LyricsPanelSettings.TextAlign = SettingsHub.TextAlignment.Center Then
			Me._textFlags = Me._textFlags Or TextFormatFlags.HorizontalCenter
		End If
		If Me._lyricsDocument IsNot Nothing AndAlso Me._lyricsDocument.IsRightToLeft() Then
			Me._textFlags = Me._textFlags Or TextFormatFlags.RightToLeft
		End If
	End Sub

	''' <summary>
	''' Lays rows out top to bottom, storing each one's offset and height and totaling
	''' _contentHeight; zero width or no rows gives height 0.
	''' </summary>
	Private Sub MeasureLines()
		SyncLock Me._syncLock
			If Me._lines Is Nothing OrElse Me._lines.Length = 0 OrElse Me.ItemWidth = 0 OrElse Me.IsDisposed Then
				Me._contentHeight = 0
				Return
			End If
			Dim offset As Integer = 0
			Using g As Graphics = Me.CreateGraphics()
				Dim minHeight As Integer = DisplayScale.GetFontHeight(Me._normalFont)
				' Usable width excludes the scroll bar, system or skinned depending on
				' BarAlignment, and the inner padding.
				Dim textWidth As Integer = Me.ItemWidth - If(Me.BarAlignment = 0, SystemInformation.VerticalScrollBarWidth, Settings.SkinSettings.ScaledVerticalScrollBarWidth()) - Me._innerPadding.Horizontal
				For i As Integer = 0 To Me._lines.Length - 1
					Me._lines(i).Offset = offset
					' Synced rows are measured in bold because the current line is drawn bold, so
					' row heights stay fixed as the highlight moves.
					Dim measured As Size = TextRenderer.MeasureText(g, Me._lines(i).Text, If(Not Me._isSynced, Me._normalFont, Me._boldFont), New Size(textWidth, 0), Me._textFlags)
					' One extra pixel per row; a row that measures 0 high gives 1 and falls to the
					' minimum-height branch.
					Dim lineHeight As Integer = measured.Height + 1
					If lineHeight > 1 Then
						' For centered synced rows that wrap in bold, check whether normal weight
						' would wrap to fewer lines.
						If Me._isSynced AndAlso SettingsHub.LyricsPanelSettings.TextAlign <> SettingsHub.TextAlignment.Left AndAlso lineHeight > minHeight + 2 Then
							If TextRenderer.MeasureText(g, Me._lines(i).Text, Me._normalFont, New Size(textWidth, 0), Me._textFlags).Height + 1 < lineHeight Then
								' If so, store the bold width in Column so PaintLyrics draws the
								' normal-weight text in a centered rect that narrow and it wraps
								' the same way. Widths are capped at 65535 to fit the UShort.
								Me._lines(i).Column = If(measured.Width > 65535, CUShort(65535), CUShort(measured.Width))
							End If
						End If
						offset += lineHeight
						Me._lines(i).Line = CUShort(lineHeight)
					Else
						offset += minHeight
						Me._lines(i).Line = CUShort(minHeight)
					End If
				Next
			End Using
			' Adds a small scaled gap below the last row.
			Me._contentHeight = offset + DisplayScale.ScaleTable(6)
		End SyncLock
	End Sub

	''' <summary>
	''' Auto-scroll runs only for synced lyrics in now-playing mode while not editing.
	''' </summary>
	Private Function IsAutoScrolling() As Boolean
		Return Me.GetState() = ViewMode.NowPlaying AndAlso Me._isSynced AndAlso Not Me._isEditing
	End Function

	''' <summary>
	''' True while an auto-scroll animation is moving the view, or while a mouse button is held over
	''' the text area left of the scroll bar.
	''' </summary>
	Public Function IsHovering() As Boolean
		If Not Me.IsAutoScrolling() OrElse Not Me._scrollTimer.Enabled OrElse Me._scrollStep <= 0 Then
			If Control.MouseButtons <> MouseButtons.None Then
				Return New Rectangle(0, 0, Me.ItemWidth - Settings.SkinSettings.ScaledVerticalScrollBarWidth(), Me.Height).Contains(Me.PointToClient(Control.MousePosition))
			End If
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Timer step for synced lyrics: finds the current line from the playback position, keeps it in
	''' view, and sets the next interval and pixel step. It always stops the timer first and
	''' restarts it at the end when needed.
	''' </summary>
	Private Sub UpdateScrolling()
		Me._scrollTimer.Stop()
		' When not auto-scrolling or ajie() is false, synced lyrics still poll every 100 ms so
		' scrolling can resume; unsynced lyrics leave the timer stopped.
		If Not Me.IsAutoScrolling() OrElse Not PlaybackService.ajie() Then
			If Me._isSynced Then
				Me._scrollTimer.Interval = 100
				Me._scrollTimer.Start()
				Return
			End If
		Else
			' Ticks are 100 ns, so dividing by 10000 gives milliseconds since start-up.
			Dim elapsed As Long = (DateTime.UtcNow.Ticks - Program.StartTicks) \ 10000L
			' The compact player waits until 900 ms after start-up when its setting is on: at
			' elapsed = 300 the next check is in 600 ms.
			If Me._viewKind = ViewKind.CompactPlayer AndAlso elapsed < 900L AndAlso SettingsHub.CompactPlayerSettings.akul.aiko Then
				Me._scrollStep = 0
				Me._scrollTimer.Interval = 900 - CInt(elapsed)
			ElseIf (Control.MouseButtons And MouseButtons.Left) = MouseButtons.Left OrElse (DateTime.UtcNow.Ticks - Me._lastScrollTicks) \ 10000L < 3000L Then
				Me._scrollStep = 0
				Me._scrollTimer.Interval = 100
			Else
				Dim position As PlaybackTime
				Dim nextTime As PlaybackTime
				Dim lineIndex As Integer
				Dim lineTop As Integer
				Dim lineBottom As Integer
				SyncLock Me._syncLock
					' Streams have no track position, so wall-clock milliseconds are compared with
					' the line timestamps.
					position = If(Not Me._currentTrack.IsStream(), PlaybackService.ajih(), New PlaybackTime(DateTime.UtcNow.Ticks \ 10000L))
					' Defaults assume the last line is current, reaching to the end of content,
					' with the track duration as the next event time.
					lineIndex = Me._lines.Length - 1
					lineTop = Me._lines(lineIndex).Offset
					lineBottom = Me._contentHeight
					nextTime = CType(Me._currentTrack.GetDurationValue().afxg, PlaybackTime)
					' The first row whose timestamp is past the position marks the next line; the
					' one before it is current. Before the first timestamp the index is -1 and the
					' span is 0..0.
					For i As Integer = 0 To Me._lines.Length - 1
						If Me._lines(i).Source > position Then
							lineIndex = i - 1
							If lineIndex < 0 Then
								lineTop = 0
								lineBottom = 0
							Else
								lineTop = Me._lines(lineIndex).Offset
								lineBottom = Me._lines(i).Offset - 1
							End If
							nextTime = Me._lines(i).Source
							Exit For
						End If
					Next
				End SyncLock
				Dim lineChanged As Boolean = Not (lineIndex = Me._currentLine)
				Me._currentLine = lineIndex
				' After a manual scroll the view is left alone; only the highlight follows,
				' checked every 500 ms, until UpdateUserScrolled clears the flag.
				If Me._userScrolled Then
					Me._scrollStep = 0
					Me._scrollTimer.Interval = 500
					If lineChanged Then
						Me.Invalidate()
					End If
					Me.UpdateUserScrolled()
				Else
					' Jumps straight to the line if it is above the view.
					If lineTop < Me.VerticalScrollPosition Then
						Me.VerticalScrollPosition = lineTop
						Me.Invalidate()
					ElseIf lineTop > Me.VerticalScrollPosition AndAlso lineBottom >= Me.VerticalScrollPosition + Me.Height Then
						If lineBottom - lineTop >= Me.Height Then
							Me.VerticalScrollPosition = lineTop
						ElseIf lineBottom - lineTop > Me.Height * 4 \ 5 Then
							Me.VerticalScrollPosition = lineBottom - Me.Height
						Else
							Me.VerticalScrollPosition = lineBottom - Me.Height * 4 \ 5
						End If
						Me.Invalidate()
					End If
					' Distance left to put the line top one fifth down from the top of the view;
					' near the end it is clamped so the view stops at the last row.
					Dim distance As Integer = lineTop - Me.Height \ 5 - Me.VerticalScrollPosition
					Dim atEnd As Boolean = False
					If Me.VerticalScrollPosition + distance + Me.Height >= Me._contentHeight Then
						atEnd = True
						distance = Me._contentHeight - Me.Height - Me.VerticalScrollPosition
					End If
					Dim remaining As Integer = nextTime._milliseconds - position._milliseconds
					' Animates if far away (over a sixth of the height), or if the next line is
					' under 500 ms away or the view is at the end and the distance passes a small
					' threshold. That threshold drops to 0 once an animation is running.
					If distance > Me.Height \ 6 OrElse (remaining < 500 OrElse atEnd) AndAlso distance > If(Me._scrollStep > 0, 0, DisplayScale.ScaleTable(8)) Then
						' Animation time is clamped to 800–1200 ms, so 2000 ms remaining animates
						' over 1200 ms.
						If remaining < 800 Then
							remaining = 800
						ElseIf remaining > 1200 Then
							remaining = 1200
						End If
						' Slow moves step 1 px per interval: distance 10 over 1000 ms gives 1 px
						' every 100 ms. Fast moves step every 50 ms: distance 240 over 800 ms
						' gives 800 \ 50 = 16 steps of 15 px.
						Dim interval As Integer = remaining \ distance
						If interval > 50 Then
							Me._scrollStep = 1
							Me._scrollTimer.Interval = interval
						ElseIf remaining <= 50 Then
							Me._scrollStep = distance
							Me._scrollTimer.Interval = remaining
						Else
							Me._scrollStep = distance \ (remaining \ 50)
							Me._scrollTimer.Interval = 50
						End If
						Me.Invalidate()
					Else
						Me._scrollTimer.Interval = 50
						Me._scrollStep = 0
						If lineChanged Then
							Me.Invalidate()
						End If
					End If
				End If
			End If
			Me._scrollTimer.Start()
		End If
	End Sub

	''' <summary>
	''' Applies one animation step, then recomputes. Exceptions are ignored so a failing tick does
	''' not escape the timer.
	''' </summary>
	Private Sub ScrollTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
		Try
			If Me._scrollStep > 0 Then
				Me.VerticalScrollPosition += Me._scrollStep
			End If
			Me.UpdateScrolling()
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Clears the manual-scroll flag when there is nothing to track, or when the current line's top
	''' is back in view and no wheel move happened in the last 2500 ms; otherwise sets it. The final
	''' AndAlso group binds before the OrElse chain.
	''' </summary>
	Private Sub UpdateUserScrolled()
		If Not Me._isSynced OrElse Me._currentLine = -1 OrElse Me._currentLine >= Me._lines.Length OrElse Me._lines(Me._currentLine).Offset >= Me.VerticalScrollPosition AndAlso Me._lines(Me._currentLine).Offset < Me.VerticalScrollPosition + Me.Height AndAlso (DateTime.UtcNow.Ticks - Me._lastWheelTicks) \ 10000L > 2500L Then
			Me._userScrolled = False
			Return
		End If
		Me._userScrolled = True
	End Sub

	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
		Me.PaintLyrics(e.Graphics, e.ClipRectangle)
	End Sub

	''' <summary>
	''' Paints through a callback that FileServices.PaintHelper runs: background (skin fill or image
	''' with optional overlay), then a status message or the visible rows. Exceptions inside are
	''' ignored.
	''' </summary>
	Private Sub PaintLyrics(ByVal g As Graphics, ByVal clipRect As Rectangle)
		Dim callback As New FileServices.PaintCallback(
			Sub(gr As Graphics)
				Try
					Dim background As Color = Me._themeSet.hac.BackColor
					Dim foreground As Color = Me._themeSet.hac.AccentColor
					If Me._origin Is Nothing Then
						Me._themeSet.hac.FillBackground(gr, clipRect)
					Else
						Dim area As Rectangle = Rectangle.Intersect(Me.ClientRectangle(), clipRect)
						' The background image is offset by the scroll-bar width when the bar is
						' on the left side and visible.
						Me._origin.ysy(gr, area, New Point(area.X + If(Me.BarAlignment <> 0 OrElse Not Me.IsBarVisible(ScrollOrientation.VerticalScroll), Me._originPoint.X, Me._originPoint.X + SystemInformation.VerticalScrollBarWidth), area.Y + Me._originPoint.Y))
						If Not Me.OverlayColor.IsEmpty Then
							gr.CompositingQuality = CompositingQuality.GammaCorrected
							Using brush As New SolidBrush(Me.OverlayColor)
								gr.FillRectangle(brush, area)
							End Using
							gr.CompositingQuality = CompositingQuality.AssumeLinear
						End If
					End If
					' Text shadows are used only over a background image.
					Dim shadowDepth As Double = If(Me._origin Is Nothing, 0.0, Me.Style.xmc)
					Dim message As String = Nothing
					' Each non-loaded state picks a localized message; a Nothing message means
					' rows are drawn instead.
					Select Case Me._displayState
						Case LyricsState.NoTrack
							message = If(Me.GetState() = ViewMode.NowPlaying, Localiser.GetText("Main.msg.Notrpl", "No track playing"), Localiser.GetText("Main.msg.Notrse", "No track selected"))
						Case LyricsState.Retrieving
							message = Localiser.GetText("Main.msg.Rely", "Retrieving lyrics...")
						Case LyricsState.NotFound
							message = If(TagSettings.LyricsSettings.AutoDownload, Localiser.GetText("Main.msg.Nolyfo", "No lyrics found"), Localiser.GetText("Main.msg.Nolyrics", "No lyrics"))
						Case LyricsState.Empty
							message = ""
						Case LyricsState.NoLyrics
							If SettingsHub.LyricsPanelSettings.NoLyricsText IsNot Nothing Then
								message = SettingsHub.LyricsPanelSettings.NoLyricsText
							Else
								message = Localiser.GetText("Main.msg.Nolyrics", "No lyrics")
								' With several tracks selected, the generic "no lyrics" text
								' becomes "multiple files selected" unless every selected track
								' carries the no-lyrics mark.
								If Me.GetState() = ViewMode.Selection AndAlso Me._currentTracks IsNot Nothing AndAlso Me._currentTracks.Count > 1 Then
									For Each track As MediaFile In Me._currentTracks
										If Not track.HasLyricsN() Then
											message = Localiser.GetText("Main.msg.MuFiSelect", "Multiple files selected")
											Exit For
										End If
									Next
								End If
							End If
						Case Else
							' Loaded state with no text or rows draws an empty message, i.e.
							' nothing.
							If String.IsNullOrEmpty(Me._lyricsText) OrElse Me._lines Is Nothing Then
								message = ""
							End If
					End Select
					' When Style.xme is set, status messages are not drawn at all.
					If Not Me.Style.xme OrElse message Is Nothing Then
						If message IsNot Nothing Then
							Dim textRect As New Rectangle(Me._innerPadding.Left + DisplayScale.ScaleTable(4), Me._innerPadding.Top + DisplayScale.ScaleTable(5), Me.ItemWidth - Me._innerPadding.Horizontal - DisplayScale.ScaleTable(7), Me.Height)
							If textRect.IntersectsWith(clipRect) Then
								TextRenderHelper.DrawTextWithShadow(gr, message, Me.Font, textRect, foreground, background, TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak, shadowDepth, 100)
							End If
						Else
							Dim nextColor As Color
							Dim nearColor As Color
							Dim farColor As Color
							Dim hiddenColor As Color
							' Over an image the grades are fixed close blends and hidden rows are
							' transparent (skipped). Otherwise each grade blends further toward
							' the background, scaled by DisplayConfig.xxr.
							If Me._origin IsNot Nothing Then
								nextColor = ColorScheme.Blend(foreground, Me._themeSet.hac.BackColor, 0.85)
								nearColor = ColorScheme.Blend(foreground, Me._themeSet.hac.BackColor, 0.825)
								farColor = ColorScheme.Blend(foreground, Me._themeSet.hac.BackColor, 0.7999999999999999)
								hiddenColor = Color.Transparent
							Else
								nextColor = ColorScheme.Blend(foreground, Me._themeSet.hac.BackColor, 0.5 + BarImageRenderer.DisplayConfig.xxr * 0.35)
								nearColor = ColorScheme.Blend(nextColor, Me._themeSet.hac.BackColor, 0.6 + BarImageRenderer.DisplayConfig.xxr * 0.3)
								farColor = ColorScheme.Blend(nearColor, Me._themeSet.hac.BackColor, 0.6 + BarImageRenderer.DisplayConfig.xxr * 0.3)
								hiddenColor = ColorScheme.Blend(farColor, Me._themeSet.hac.BackColor, 0.5 + BarImageRenderer.DisplayConfig.xxr * 0.35)
							End If
							Dim textWidth As Integer = Me.ItemWidth - Settings.SkinSettings.ScaledVerticalScrollBarWidth() - Me._innerPadding.Horizontal
							Dim scrollTop As Integer = Me.VerticalScrollPosition
							Dim position As PlaybackTime = PlaybackService.ajig()
							' Highlighting and grading apply only when ajie() is true and the
							' position has reached the first timestamp.
							Dim playing As Boolean = PlaybackService.ajie() AndAlso Me._lines.Length > 0 AndAlso position >= Me._lines(0).Source
							For i As Integer = 0 To Me._lines.Length - 1
								' Finds the first row still visible: the row before the first one
								' whose successor starts below the scroll top. The inner loop then
								' draws rows until one starts below the bottom margin.
								If i + 1 = Me._lines.Length OrElse Me._lines(i + 1).Offset > scrollTop Then
									Do
										Dim entry As TextEntry = Me._lines(i)
										Dim y As Integer = Me._innerPadding.Top + Me._topMargin + entry.Offset - scrollTop
										If y >= Me.Height - Me._innerPadding.Vertical - Me._bottomMargin Then
											Return
										End If
										Dim lineRect As New Rectangle(Me._innerPadding.Left, y, textWidth, entry.Line)
										If Me.BarAlignment = 0 AndAlso Not Me.IsBarVisible(ScrollOrientation.VerticalScroll) Then
											lineRect.X = lineRect.X + Settings.SkinSettings.ScaledVerticalScrollBarWidth()
										End If
										Dim lineColor As Color
										Dim lineFont As Font
										' Current line is bold, in the configured highlight color
										' when it is not fully transparent, otherwise the accent
										' color.
										If i = Me._currentLine AndAlso playing Then
											lineColor = If(SettingsHub.LyricsPanelSettings.akre.A > 0, SettingsHub.LyricsPanelSettings.akre, Me._themeSet.hac.AccentColor)
											lineFont = Me._boldFont
										Else
											' Unsynced lyrics, paused playback or selection mode
											' draw every row in the plain foreground color.
											If Not Me._isSynced OrElse Not playing OrElse Me.GetState() = ViewMode.Selection Then
												lineColor = foreground
											ElseIf y < Me._topMargin OrElse lineRect.Bottom - 1 > Me.Height Then
												lineColor = hiddenColor
											ElseIf i = Me._currentLine - 1 OrElse i = Me._currentLine + 2 Then
												lineColor = nearColor
											ElseIf i = Me._currentLine + 1 Then
												lineColor = nextColor
											Else
												lineColor = farColor
											End If
											lineFont = Me._normalFont
											' Uses the narrower width stored by MeasureLines,
											' centered in the text width, so normal-weight text
											' wraps like its bold measurement.
											If entry.Column > 0 Then
												lineRect.Width = entry.Column
												lineRect.X = (textWidth - lineRect.Width) \ 2
											End If
										End If
										If lineColor <> Color.Transparent AndAlso lineRect.IntersectsWith(clipRect) Then
											TextRenderHelper.DrawTextWithShadow(gr, entry.Text, lineFont, lineRect, lineColor, background, Me._textFlags, shadowDepth, 100)
										End If
										i += 1
									Loop While i <> Me._lines.Length
									Return
								End If
							Next
						End If
					End If
				Catch ex As Exception
				End Try
			End Sub)
		If g Is Nothing Then
			FileServices.PaintHelper.ymz(callback, Me.ClientRectangle())
			Return
		End If
		FileServices.PaintHelper.yna(g, callback, Me.ClientRectangle(), clipRect)
	End Sub

	''' <summary>
	''' Scroll notification: a nonzero adpg records the time so auto-scroll pauses for 3000 ms.
	''' Scrolling closes the editor without saving.
	''' </summary>
	Protected Overrides Sub __nf5c3d047b96cefb4a17361cd(ByVal e As CellScrollEventArgs)
		If e.adpg <> 0 Then
			Me._lastScrollTicks = DateTime.UtcNow.Ticks
		End If
		If Me._editor IsNot Nothing AndAlso Me._editor.Parent IsNot Nothing Then
			Me.EndEditing()
		End If
		Me.Invalidate(Me.ClientRectangle())
	End Sub

	''' <summary>
	''' Sets the bar palette with an alpha of Style.xmd, or 200 when that is 0, and enables the
	''' vertical bar only for synced lyrics.
	''' </summary>
	Public Sub PaintLyricsAt(ByVal anchor As FileServices.Anchor, ByVal location As Point)
		Me.SetBarPalette(anchor, location, Color.FromArgb(If(Me.Style.xmd = 0, 200, Me.Style.xmd), Me._themeSet.hac.AccentColor))
		Me.SetVerticalBarEnabled(anchor IsNot Nothing AndAlso Me._isSynced)
	End Sub

	''' <summary>
	''' Right click shows the lyrics menu; a left click on synced, playing now-playing lyrics seeks
	''' to the clicked line.
	''' </summary>
	Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
		MyBase.OnMouseClick(e)
		If e.Button = MouseButtons.Right Then
			If Me._contextMenu Is Nothing Then
				Me._contextMenu = New PlacedContextMenu()
				Me._sourceLabel = New ToolStripLabel() With {
					.Enabled = False
				}
				Me._researchItem = New ScreenAwareMenuItem("", New EventHandler(Sub(sender As Object, args As EventArgs)
																					 ' Redo search: "Delete Lyrics and Redo Search" first
																					 ' saves empty text to clear stored lyrics. It then
																					 ' searches every source except the one that supplied
																					 ' the current downloaded lyrics.
																					 LyricsService.LyricsCoordinator.ResetRequest()
																					 If Me._researchItem.Text = Localiser.GetText("Main.menu.DeLyRedo", "Delete Lyrics and Redo Search") Then
																						 Me._lyricsText = ""
																						 Me.WriteLyrics(Me._currentTrack)
																					 End If
																					 Dim excluded As ArtworkSourceKind
																					 ' When nothing downloaded is shown, no source is
																					 ' excluded and the persisted lyrics for the track
																					 ' are cleared before the forced search.
																					 If Not Me._isDownloaded OrElse Me._lyricsDocument Is Nothing OrElse Me._lyricsDocument.acas = ArtworkSourceKind.MiniLyrics Then
																						 excluded = ArtworkSourceKind.None
																						 LyricsService.PersistLyrics(Me._currentTrack, Nothing)
																					 Else
																						 excluded = Me._lyricsDocument.acas
																					 End If
																					 Me.FetchLyrics(True, LyricsService.GetAvailableSources(excluded))
																				 End Sub))
				Me._webSearchItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.GoSe", "Google Search"), New EventHandler(AddressOf Me.WebSearchItem_Click))
				Me._noLyricsItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.MaasNoly", "Mark as having no lyrics"), New EventHandler(AddressOf Me.NoLyricsItem_Click))
				Me._editItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.EdDiLy", "Edit Displayed Lyrics"), New EventHandler(AddressOf Me.EditItem_Click))
				Me._saveDisplayedItem = New ScreenAwareMenuItem("", New EventHandler(AddressOf Me.SaveDisplayedItem_Click))
				Me._copyItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.CoDiLy", "Copy Displayed Lyrics"), New EventHandler(AddressOf Me.CopyItem_Click))
				Me._pasteItem = New ScreenAwareMenuItem("", New EventHandler(AddressOf Me.PasteItem_Click))
				Me._contextMenu.Items.AddRange(New ToolStripItem() {Me._sourceLabel, Me._researchItem, Me._webSearchItem, Me._noLyricsItem, New ToolStripSeparator(), Me._editItem, Me._saveDisplayedItem, New ToolStripSeparator(), Me._copyItem, Me._pasteItem})
			End If
			' Without a single file, only the no-lyrics toggle is shown, checked when every
			' selected track already carries the mark; with no selection list the menu is not
			' shown.
			If Me._currentTrack Is Nothing OrElse Me._currentTrack.Path.IsEmpty() Then
				If Me._currentTracks Is Nothing Then
					Return
				End If
				For Each item As ToolStripItem In Me._contextMenu.Items
					item.Visible = False
				Next
				Me._noLyricsItem.Visible = True
				Me._noLyricsItem.Checked = True
				For Each track As MediaFile In Me._currentTracks
					If Not track.HasLyricsN() Then
						Me._noLyricsItem.Checked = False
						Exit For
					End If
				Next
			Else
				For Each item As ToolStripItem In Me._contextMenu.Items
					item.Visible = True
				Next
				' afqc from the file identity gates every item that writes to the track.
				Dim canEdit As Boolean = Me._currentTrack.GetFileIdentity().afqc
				If String.IsNullOrEmpty(Me._lyricsText) Then
					Me._sourceLabel.Text = Localiser.GetText("Main.menu.LSNLF", "Lyrics Source: No Lyrics Found")
					Me._researchItem.Text = Localiser.GetText("Main.menu.ReSe", "Redo Search")
				Else
					' The source label and redo-search wording depend on where the shown lyrics
					' came from; other sources show the document's acat name, or the provider
					' name, in upper case.
					Select Case Me._lyricsDocument.acas
						Case ArtworkSourceKind.MiniLyrics
							Me._sourceLabel.Text = Localiser.GetText("Main.menu.LySoMI", "Lyrics Source: MINILYRICS")
							Me._researchItem.Text = Localiser.GetText("Main.menu.SeNePr", "Search Next Provider")
						Case ArtworkSourceKind.Local
							Me._sourceLabel.Text = Localiser.GetText("Main.menu.LSSiLF", "Lyrics Source: Stored in Lyrics File")
							Me._researchItem.Text = Localiser.GetText("Main.menu.DeLyRedo", "Delete Lyrics and Redo Search")
						Case ArtworkSourceKind.None
							Me._sourceLabel.Text = Localiser.GetText("Main.menu.LSEiMF", "Lyrics Source: Embedded in Music File")
							Me._researchItem.Text = Localiser.GetText("Main.menu.DeLyRedo", "Delete Lyrics and Redo Search")
						Case Else
							Me._researchItem.Text = Localiser.GetText("Main.menu.SeNePr", "Search Next Provider")
							Me._sourceLabel.Text = String.Format(Localiser.GetText("Main.menu.LySo0", "Lyrics Source: {0}"), If(Me._lyricsDocument.acat, ProviderEntry.GetProviderDisplayName(Me._lyricsDocument.acas)).ToUpper())
					End Select
				End If
				Me._researchItem.Visible = True
				Me._noLyricsItem.Checked = Me._currentTrack.HasLyricsN()
				Me._noLyricsItem.Enabled = canEdit
				' Searching is disabled for tracks marked as having no lyrics.
				If Me._currentTrack.HasLyricsN() OrElse Me._currentTrack.Path.IsEmpty() Then
					Me._webSearchItem.Enabled = False
					Me._researchItem.Enabled = False
				Else
					Me._webSearchItem.Enabled = True
					Me._researchItem.Enabled = True
				End If
				' Paste and save wording follows where lyrics are stored: embedded in the file or
				' in an external file.
				If TagSettings.LyricsSettings.Location = TagStorage.EmbedInFile Then
					Me._pasteItem.Text = Localiser.GetText("Main.menu.PCLiMF", "Paste Clipboard Lyrics into Music File")
					Me._saveDisplayedItem.Text = Localiser.GetText("Main.menu.EDLiMF", "Embed Displayed Lyrics into Music File")
				Else
					Me._pasteItem.Text = Localiser.GetText("Main.menu.PCLtEF", "Paste Clipboard Lyrics to External File")
					Me._saveDisplayedItem.Text = Localiser.GetText("Main.menu.SDLtEF", "Save Displayed Lyrics to External File")
				End If
				Me._pasteItem.Enabled = canEdit AndAlso Clipboard.ContainsText()
				Me._saveDisplayedItem.Enabled = canEdit
				Me._editItem.Enabled = canEdit
			End If
			Me._contextMenu.Show(Me, e.Location)
			Return
		ElseIf Me.GetState() = ViewMode.NowPlaying AndAlso Me._isSynced AndAlso PlaybackService.ajie() Then
			' Clearing the scroll time lets auto-scroll follow the new position at once.
			Me._lastScrollTicks = 0L
			Dim clickY As Integer = Me.VerticalScrollPosition + e.Location.Y
			Dim lastIndex As Integer = Me._lines.Length - 1
			' Finds the row under the click from the second row on. Offsets 0, 40, 80 with clickY
			' 50: i = 2 is the first past 50, so row 1 is chosen. The last row is chosen when the
			' click is at or below it; with a single row nothing happens.
			For i As Integer = 1 To lastIndex
				If Me._lines(i).Offset > clickY OrElse i = Me._lines.Length - 1 Then
					Me._scrollTimer.Stop()
					If Me._lines(i).Offset <= clickY Then
						Me._currentLine = i
					Else
						Me._currentLine = i - 1
					End If
					' Seeks playback to the chosen line's timestamp; the timer then resumes after
					' 500 ms.
					PlaybackService.ajjs(CLng(Me._lines(Me._currentLine).Source), False, False)
					Me.Refresh()
					Me._scrollTimer.Interval = 500
					Me._scrollTimer.Start()
					Return
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Double-click opens the editor unless synced lyrics are playing, where a click seeks instead.
	''' </summary>
	Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
		MyBase.OnMouseDoubleClick(e)
		If Me._currentTrack IsNot Nothing Then
			If Me.GetState() = ViewMode.Selection OrElse Not Me._isSynced OrElse Not PlaybackService.ajie() Then
				Me.BeginEditing()
			End If
		End If
	End Sub

	Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
		' Wheel delta is multiplied by the line height before the base scrolls, and the wheel time
		' is recorded for UpdateUserScrolled.
		MyBase.OnMouseWheel(New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta * DisplayScale.LineHeight))
		Me._lastWheelTicks = DateTime.UtcNow.Ticks
		Me.UpdateUserScrolled()
	End Sub

	Private Sub OnNowPlayingChanged()
		If Me.GetState() = ViewMode.NowPlaying Then
			Me.ChangeTrack(PlaybackService.ajhh())
		End If
	End Sub

	Private Sub OnTrackChanged(ByVal track As MediaFile)
		Me.ChangeTrack(track)
	End Sub

	''' <summary>
	''' Leaving Playing stops the timer; Stopped also clears the highlight and scrolls to the top.
	''' Entering Playing restarts the timer only if it is not running.
	''' </summary>
	Private Sub OnPlayStateChanged(ByVal oldState As PlayState, ByVal newState As PlayState)
		If newState <> PlayState.Playing Then
			Me._scrollTimer.Stop()
			If newState = PlayState.Stopped Then
				Me._currentLine = -1
				Me.VerticalScrollPosition = 0
				Me.Invalidate()
				Return
			End If
		ElseIf Not Me._scrollTimer.Enabled Then
			Me.UpdateScrolling()
		End If
	End Sub

	''' <summary>
	''' Refetches when an update from the lyrics fetcher is for the shown track, matched by sort
	''' key.
	''' </summary>
	Private Sub OnTrackUpdated(ByVal track As MediaFile)
		If Me._isSuppressed AndAlso Me.GetEnabled() AndAlso Me._currentTrack IsNot Nothing AndAlso track.GetSortKey() = Me._currentTrack.GetSortKey() Then
			Me.FetchLyrics(False, Nothing)
		End If
	End Sub

	Private Sub WebSearchItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		' Opens a web search for the quoted primary artist and title plus the word lyrics, each
		' part URI-escaped.
		Browser.pyy(New FilePath2("http://www.google.com/search?q=%22" & Uri.EscapeDataString(Me._currentTrack.GetPrimaryArtist()) & "%22+%22" & Uri.EscapeDataString(Me._currentTrack.GetTagValue(TagCode.Title)) & "%22+lyrics"), False)
	End Sub

	Private Sub SaveDisplayedItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Me.WriteLyrics(Me._currentTrack)
	End Sub

	Private Sub CopyItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Try
			Clipboard.SetText(Me._lyricsText)
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Confirms a paste by showing at most the first ten lines, then saves the clipboard text as
	''' the track's lyrics.
	''' </summary>
	Private Sub PasteItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim clipText As String = Clipboard.GetText()
		If Not String.IsNullOrEmpty(clipText) Then
			Dim preview As String = clipText
			Dim index As Integer = 0
			Dim lineCount As Integer = 1
			Do
				' Searching starts at index + 1, so each pass finds the next line feed. When the
				' tenth is found, the preview is cut there with "..." and the loop ends.
				index = clipText.IndexOf(ControlChars.Lf, index + 1)
				If index = -1 Then
					Exit Do
				End If
				If lineCount = 10 Then
					preview = clipText.Substring(0, index) & "..."
				End If
				lineCount += 1
			Loop While lineCount <= 10
			If MessageBox.Show(Me, preview, Localiser.GetText("Main.msg.SLfC", "Save Lyrics from Clipboard"), MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.OK Then
				Me._lyricsText = clipText
				Me.WriteLyrics(Me._currentTrack)
			End If
		End If
	End Sub

	''' <summary>
	''' Toggles the no-lyrics mark on the current file or on every selected track. Marking first
	''' removes existing lyrics tags and files, with a confirmation when any exist; clearing only
	''' resets the flag.
	''' </summary>
	Private Sub NoLyricsItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim tracks As New List(Of MediaFile)()
		If Me._currentTrack IsNot Nothing AndAlso Not Me._currentTrack.Path.IsEmpty() Then
			' The library copy of the file is edited, looked up by path.
			tracks.Add(TrackLibrary.GetTrack(Me._currentTrack.Path))
		ElseIf Me._currentTracks IsNot Nothing Then
			tracks.AddRange(Me._currentTracks)
		End If
		Dim markNoLyrics As Boolean = Not Me._noLyricsItem.Checked
		Dim record As TagChangeRecord
		If markNoLyrics Then
			For Each candidate As MediaFile In tracks
				If candidate.HasAnyLyrics() Then
					If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Main.msg.CRelyamahnl", "CONFIRMATION: Remove existing lyrics and mark as having no lyrics?"), MessageBoxButtons.OKCancel, DialogResult.OK) = DialogResult.Yes Then
						Exit For
					End If
					Return
				End If
			Next
		End If
		For Each track As MediaFile In tracks
			record = New TagChangeRecord(track, DirectCast(Nothing, TrackSelection))
			If markNoLyrics Then
				If track.HasAnyLyrics() Then
					track.SetTagValue(TagCode.Lyrics, "")
					track.SetTagValue(TagCode.SynchronisedLyrics, "")
					track.aejh(False, False)
					LyricsService.DeleteLyricsFiles(track)
				End If
				track.SetLyricsN(True)
				TrackLibrary.QueueTagWrite(record)
			ElseIf track.HasLyricsN() Then
				track.SetLyricsN(False)
				' Unmarking sets _wasApplied on the change record before queuing, as the
				' folder-file path in WriteLyrics also does.
				record._wasApplied = True
				TrackLibrary.QueueTagWrite(record)
			End If
		Next
		' Tells the rest of the program the HasLyrics value changed, then redisplays, which now
		' shows the no-lyrics state when marked.
		Program.UpdateTracks(tracks, TagCode.HasLyrics, False)
		Me.FetchLyrics(False, Nothing)
	End Sub

	Private Sub EditItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		If Me._currentTrack Is Nothing Then
			MessageDialog.ShowError(Localiser.GetText("Main.msg.Utel-nfia", "Unable to edit lyrics - no file is active"))
			Return
		End If
		Me.BeginEditing()
	End Sub

	''' <summary>
	''' Opens the text editor over the view. EndEditing disposes the editor, so a new one with its
	''' menu is built on each call. Text line endings are normalized to CRLF.
	''' </summary>
	Private Sub BeginEditing()
		Me._isEditing = True
		Me._undoStack.Clear()
		Dim hotkeysLabel As ToolStripLabel
		If Me._editor Is Nothing Then
			Me._editor = New TextBoxControl() With {
				.aohh = Me.aohh,
				.aokg = False,
				.aokq = True,
				._themeSet = Me._themeSet,
				.Colors = Me.Colors
			}
			Me._editor.MarkSuppressed()
			AddHandler Me._editor.KeyDown, AddressOf Me.Editor_KeyDown
			Me._saveItem = New ScreenAwareMenuItem("", New EventHandler(AddressOf Me.SaveItem_Click)) With {
				.ShortcutKeyDisplayString = "Ctrl-S"
			}
			Me._editMenu = New PlacedContextMenu()
			hotkeysLabel = New ToolStripLabel(Localiser.GetText("Lyr.menu.hotkeys", "Ctrl-T=Insert Timestamp, Ctrl-U=Undo")) With {
				.Enabled = False
			}
			Me._editMenu.Items.AddRange(New ToolStripItem() {New ScreenAwareMenuItem(Localiser.GetText("Main.menu.CaEd", "Cancel Edit"), New EventHandler(Sub(sender As Object, args As EventArgs) Me.EndEditing())) With {
				.ShortcutKeyDisplayString = "Esc"
			}, Me._saveItem, New ToolStripSeparator(), hotkeysLabel})
			Me._editor.ajzl(Me._editMenu)
		Else
			Me._editor.aohh = Me.aohh
		End If
		' The editor is added to the parent, not to this control, and brought forward so it covers
		' the lyrics area.
		Me.Parent.Controls.Add(Me._editor)
		' Converting CRLF to LF and then LF to CRLF turns mixed endings into CRLF: "a\nb\r\nc"
		' becomes "a\r\nb\r\nc".
		Me._editor.Text = Me._lyricsText.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
		Me._editor.ajzt(0, 0)
		Me._editor.BringForward()
		Me._editor.FocusControl()
		If TagSettings.LyricsSettings.Location = TagStorage.EmbedInFile Then
			Me._saveItem.Text = Localiser.GetText("Main.menu.SLiMF", "Save Lyrics into Music File")
		Else
			Me._saveItem.Text = Localiser.GetText("Main.menu.SLtEF", "Save Lyrics to External File")
		End If
		' KeyBindings.afxq is set to False while editing; EndEditing sets it back to True.
		KeyBindings.afxq = False
		Me.Invalidate()
		RaiseEvent EditStarted(Me, EventArgs.Empty)
	End Sub

	''' <summary>
	''' Saves _lyricsText to the track in the configured storage, updates tags and caches, then
	''' redisplays it as local lyrics. Failures are logged and reported on screen or through the
	''' status reporter.
	''' </summary>
	Private Sub WriteLyrics(ByVal track As MediaFile)
		If track IsNot Nothing Then
			Try
				TrackLibrary.ResolveCueTrack(track)
				' When the track already has both synced and plain lyrics (HasSynchedLyrics and
				' HasLyricsY), the other kind is kept rather than cleared.
				Dim keepOther As Boolean = track.HasSynchedLyrics() AndAlso track.HasLyricsY()
				Dim isLrc As Boolean = False
				Dim isPlain As Boolean = False
				' Empty text sets neither flag, so both lyrics kinds are reported as absent to
				' aejh.
				If Me._lyricsText.Length > 0 Then
					If LrcParser.IsLrc(Me._lyricsText) Then
						isLrc = True
					Else
						isPlain = True
					End If
				End If
				Dim record As New TagChangeRecord(track, New TrackSelection("Save Lyrics"))
				Select Case TagSettings.LyricsSettings.Location
					Case TagStorage.EmbedInFile
						' Embedded storage: LRC text in an MP3 goes to the synchronised-lyrics
						' tag; anything else goes to the plain lyrics tag. The other tag is
						' cleared unless keepOther.
						If TagReader.ggd(track.Path) <> FileType.Mp3 OrElse Not isLrc Then
							track.SetTagValue(TagCode.Lyrics, Me._lyricsText)
							If keepOther Then
								isLrc = True
							Else
								track.SetTagValue(TagCode.SynchronisedLyrics, "")
							End If
						Else
							If keepOther Then
								isPlain = True
							Else
								track.SetTagValue(TagCode.Lyrics, "")
							End If
							track.SetTagValue(TagCode.SynchronisedLyrics, Me._lyricsText)
						End If
						' The shown document is rebuilt from the saved text, marked as embedded
						' (None) or as a local file.
						Me._lyricsDocument = New LyricsDocument(ArtworkSourceKind.None, Me._lyricsText)
					Case TagStorage.FolderFile
						record._wasApplied = True
						LyricsService.SaveAutoLyrics(track, Me._lyricsText)
						Me._lyricsDocument = New LyricsDocument(ArtworkSourceKind.Local, Me._lyricsText)
				End Select
				track.aejh(isPlain, isLrc)
				LyricsService.LyricsCoordinator.UpdateLocalLyrics(track, Me._lyricsText)
				TrackLibrary.QueueTagWrite(record)
				' Redisplays the saved text as not downloaded, so it is not auto-saved again.
				Me.OnLyricsLoaded(track, Me._lyricsDocument, False)
				Program.InvokeOnUi(New MethodInvoker(Sub()
														 Program.UpdateTracks(New MediaFile() {track}, TagCode.HasLyrics, False)
													 End Sub))
			Catch ex As Exception
				ErrorLog.WriteExceptionToLog(ex)
				Dim message As String = Localiser.GetText("Main.msg.Utstl", "Unable to save the lyrics:") & " " & ex.Message
				If Not Program.NeedsInvoke() Then
					MessageDialog.ShowError(message)
				Else
					StatusReporter.ikj(message)
				End If
			End Try
		End If
	End Sub

	''' <summary>
	''' Editor hotkeys: Esc cancels, Ctrl+S saves, Ctrl+T or the bound timestamp key inserts a
	''' timestamp, Ctrl+U undoes the last timestamp step, and the play/pause binding toggles
	''' playback.
	''' </summary>
	Private Sub Editor_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
		Dim timestampKeys As Keys = KeyBindings.afyw(MusicBee.ApplicationCommand.EditTimestamp)
		Dim playPauseKeys As Keys = KeyBindings.afyw(MusicBee.ApplicationCommand.PlaybackPlayPause)
		' A play/pause binding without modifiers is ignored here, so a plain key still types into
		' the editor.
		If (playPauseKeys And Keys.Modifiers) = Keys.None Then
			playPauseKeys = Keys.None
		End If
		Dim keyData As Keys = e.KeyData
		If keyData = Keys.Escape Then
			Me.EndEditing()
			Return
		End If
		If keyData = playPauseKeys Then
			NowPlayingQueue.TogglePause()
			Return
		End If
		If keyData = (Keys.T Or Keys.Control) OrElse keyData = timestampKeys Then
			' Suppressing the key stops a "t" reaching the text box.
			e.SuppressKeyPress = True
			e.Handled = True
			LrcParser.InsertTimestamp(Me._editor, Me._undoStack)
			Return
		End If
		If keyData = (Keys.S Or Keys.Control) Then
			Me.SaveLyrics()
			Return
		End If
		' Undo pops the newest entry, puts its text back without validation and assigns its int to
		' aokr.
		If keyData = (Keys.U Or Keys.Control) AndAlso Me._undoStack.Count > 0 Then
			Dim entry As KeyValuePair(Of Integer, String) = Me._undoStack(Me._undoStack.Count - 1)
			Me._undoStack.RemoveAt(Me._undoStack.Count - 1)
			Me._editor.ajyw(entry.Value, ValidationFlag.Skip)
			Me._editor.aokr = entry.Key
		End If
	End Sub

	Private Sub SaveItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Me.SaveLyrics()
	End Sub

	''' <summary>
	''' Closes the editor without saving: clears undo, sets KeyBindings.afxq back to True, detaches
	''' and disposes the editor, and returns focus here.
	''' </summary>
	Private Sub EndEditing()
		Me._isEditing = False
		Me._undoStack.Clear()
		KeyBindings.afxq = True
		Me._editor.Text = ""
		Me._editor.DetachFromParent()
		Me._editor.Dispose()
		Me._editor = Nothing
		Me.FocusControl()
		RaiseEvent EditEnded(Me, EventArgs.Empty)
		Me.Invalidate()
	End Sub
End Class
