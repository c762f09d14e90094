' Shows the lyrics of the playing track, or of a single selected track, in an owner-drawn
' scrolling panel, and lets the user edit, paste, save, delete or re-search them. Play manager and
' plug-in events reach SetPlayingFile or SetSelectedFiles, which set activeFile and call
' LoadLyrics. Results arrive in LoadLyricsCompleted, where ParseLyrics splits the text into
' lyricSegments and CalculateLyricsSize lays them out before UI updates are marshalled to the UI
' thread through Invoke. For synchronised lyrics, scrollTimer keeps calling
' SetSynchronisedLyricsScrollTimer, which picks the segment for the playback position, has
' DrawLyricsPanel highlight it, and scrolls toward it a few pixels per tick unless user scrolling
' has suspended it. ParseLyrics, CalculateLyricsSize, SetStatus and the segment search share
' lyricSegments with worker threads and take lyricSegmentsLock; editing overlays a text box, and
' saving writes to tags or a folder file according to the tagging settings.
Imports MusicBee.Api
''' <summary>
''' VerticalScrollPosition, AutoScrollHeight, the background image and the scrollbar settings used
''' throughout come from the inherited Panel; the interface lets the host push playing or selected
''' files into the panel.
''' </summary>
Friend Class LyricsPanel
    Inherits Controls.Panel
    Implements IConfigurableTrackSourcePanel

#Region "Member Variables"

    ''' <summary>
    ''' Raised by EditLyrics once the edit box is shown and focused; AfterEdit is raised by
    ''' CloseLyricsEditBox, on both the cancel and the save paths.
    ''' </summary>
    Public Event BeforeEdit As EventHandler
    Public Event AfterEdit As EventHandler
    ''' <summary>
    ''' Raised with Loading when a web search begins and with the final status from
    ''' LoadLyricsCompleted; SetStatus changes loadStatus without raising it.
    ''' </summary>
    Public Event LoadStatusChanged(status As PanelLoadStatus)

    ''' <summary>
    ''' Both DrawLyricsPanel and SetBackgroundImage read members of this object, so it has to be
    ''' assigned before the panel paints or receives a background image.
    ''' </summary>
    Public Settings As LyricsPanelSettings = Nothing ' public to allow plug-ins to add / change display

    ''' <summary>
    ''' Filled over the background image with gamma-corrected compositing whenever it is not
    ''' Color.Empty; it has no effect while no background image is set.
    ''' </summary>
    Public BackgroundMask As Color ' masks the image to allow better contrast

    ''' <summary>
    ''' Only compared against CompactPlayer, to hold auto-scroll still while that container's
    ''' picture fades.
    ''' </summary>
    Private ReadOnly containerId As PanelContainer

    ''' <summary>
    ''' Backing field of SuppressLoadFile; while True, LoadLyrics does nothing unless called with
    ''' forceReload.
    ''' </summary>
    Private suppressLoad As Boolean = False
    ''' <summary>
    ''' The file whose lyrics are displayed and edited; Nothing when no track is playing or when the
    ''' selection is not exactly one file.
    ''' </summary>
    Private activeFile As Media.MediaFile = Media.Player.CurrentMedia
    Private selectedFiles As List(Of Media.MediaFile)
    ''' <summary>
    ''' Drives the status message in DrawLyricsPanel and the enabled state of the save and edit menu
    ''' items.
    ''' </summary>
    Private loadStatus As PanelLoadStatus = PanelLoadStatus.Loading
    Private cachedLyrics As Media.LyricsInformation = Nothing
    ''' <summary>
    ''' Set True as soon as a load starts, not when it finishes, so ReactivatePanel does not start a
    ''' second load; set False whenever the active file changes so the next activation reloads.
    ''' </summary>
    Private cachedLyricsValid As Boolean = False

    ''' <summary>
    ''' -1 means nothing cached; SetPlayingFile also maps a Nothing file to -1, so repeated Nothing
    ''' calls do not reload.
    ''' </summary>
    Private lastCachedFileUniqueId As Long = -1
    ''' <summary>
    ''' Decides whether downloaded lyrics are auto-saved, whether RefreshFiles reloads, whether the
    ''' correct-on-website item is enabled and which providers the next search uses.
    ''' </summary>
    Private lyricsDownloadedFromWeb As Boolean = False
    Private defaultFont As Font
    Private boldFont As Font
    ''' <summary>
    ''' Built by ParseLyrics and used both for measuring and for drawing, so segment heights match
    ''' what is painted.
    ''' </summary>
    Private displayFlags As TextFormatFlags

    Private lyrics As String
    Private lyricsSynchronised As Boolean = False
    ''' <summary>
    ''' Full pixel height of the laid-out text including bottom padding; copied into
    ''' AutoScrollHeight and used to clamp the auto-scroll.
    ''' </summary>
    Private lyricsTextHeight As Integer ' scrollbar size for the lyrics

    ''' <summary>
    ''' Index of the segment matched to the playback position; -1 means none, so no segment is drawn
    ''' bold.
    ''' </summary>
    Private currentLyricSegment As Integer = -1
    ''' <summary>
    ''' Text and StartTime come from ParseLyrics; Y, Height and MaximumWidth are filled in by
    ''' CalculateLyricsSize.
    ''' </summary>
    Private lyricSegments() As Media.LyricsSegment
    Private ReadOnly lyricSegmentsLock As New Object

    Private lyricsEditBox As Controls.TextBox
    Private isEditMode As Boolean = False

    ''' <summary>
    ''' UtcNow ticks of the last scroll or click; auto-scroll stays paused for 3000 ms after it.
    ''' </summary>
    Private lastMouseActionTime As Long = 0
    Private lastMouseWheelTime As Long = 0
    ''' <summary>
    ''' For continuous streams the position is taken as milliseconds elapsed since this tick count
    ''' instead of the player position.
    ''' </summary>
    Private streamStartTime As Long = 0 ' to simulate position
    ''' <summary>
    ''' While True, SetSynchronisedLyricsScrollTimer only moves the highlight and leaves the scroll
    ''' position alone.
    ''' </summary>
    Private suspendScroll As Boolean = False
    ''' <summary>
    ''' Pixels added to VerticalScrollPosition on each timer tick; 0 means highlight only, with no
    ''' movement.
    ''' </summary>
    Private scrollDelta As Integer = 0 ' different from 1 if more than one pixel scroll

    ''' <summary>
    ''' Background thread started by RefitControls to re-measure the text after a resize; Abort
    ''' stops it before a new one starts.
    ''' </summary>
    Private lyricsResizeThread As Threading.Thread

#End Region

#Region "Constructor and Setup"

    ''' <summary>
    ''' Starts with the default fonts; UpdateConfiguration later swaps in the configured ones. The
    ''' static event subscriptions made here must be matched in Dispose.
    ''' </summary>
    Public Sub New(ByVal containerId As PanelContainer)
        MyBase.New(ControlClassId.Lyrics)
        Me.containerId = containerId

        Colors = MusicBee.Settings.CurrentTheme.Colors.LyricsPanel.Body

        ScrollBarColors = MusicBee.Settings.CurrentTheme.Colors.LyricsPanel.ScrollBar
        AutoHideScrollBars = True
        ' One scaled pixel of left margin, which is subtracted from the text width in
        ' CalculateLyricsSize and DrawLyricsPanel.
        Margin = New Padding(Display.DpiScaledPx(1), 0, 0, 0)


        Font = Fonts.Default
        defaultFont = Fonts.Default
        boldFont = Fonts.Bold

        ' One wheel or arrow step scrolls by one line of the default font.
        smallIncrement = Display.DefaultFontHeight ' same as font height
        ScrollBars = ScrollBars.Vertical
        ShowBorders = False
        TabStop = False

        AddHandler scrollTimer.Tick, AddressOf scrollTimer_Tick
        AddHandler MiniLyricsHelperPlugin.LyricsDownloaded, AddressOf MiniLyricsHelperPlugin_LyricsDownloaded

        AddHandler Media.PlayManager.Ready, AddressOf PlayManager_Ready
        AddHandler Media.PlayManager.PlayStateChanged, AddressOf PlayManager_PlayStateChanged
        AddHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_PlayStarted
        ' A stream's metadata change goes to the same handler as a play start, so SetPlayingFile
        ' reloads lyrics when the title of a continuous stream changes.
        AddHandler Media.PlayManager.StreamMetadataChanged, AddressOf PlayManager_PlayStarted
    End Sub

    ''' <summary>
    ''' The play manager and plug-in events are static, so without the RemoveHandler calls they
    ''' would keep calling into this disposed panel.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        RemoveHandler MiniLyricsHelperPlugin.LyricsDownloaded, AddressOf MiniLyricsHelperPlugin_LyricsDownloaded

        RemoveHandler Media.PlayManager.Ready, AddressOf PlayManager_Ready
        RemoveHandler Media.PlayManager.PlayStateChanged, AddressOf PlayManager_PlayStateChanged
        RemoveHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_PlayStarted
        RemoveHandler Media.PlayManager.StreamMetadataChanged, AddressOf PlayManager_PlayStarted

        ' kill any existing processing thread
        Abort()
        scrollTimer.Dispose()

        ' SetEnlargedFont always creates both enlarged fonts together, so testing one is enough to
        ' know both exist.
        If defaultFontPlusOne IsNot Nothing Then
            boldFontPlusOne.Dispose()
            defaultFontPlusOne.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' The first call runs Initialise. Later calls only repaint when the configured font is
    ''' unchanged; otherwise they rebuild the fonts and re-measure the text.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration(Optional reset As Boolean = False)
        If Not isInitialised Then
            Me.Initialise()
        End If
        MyBase.UpdateConfiguration(reset)
        If Fonts.IsSameFont(lastCachedFont, MusicBee.Settings.PanelConfiguration.LyricsPanel.EffectiveDefaultFont) Then
            Invalidate()
        Else

            lastCachedFont = MusicBee.Settings.PanelConfiguration.LyricsPanel.EffectiveDefaultFont
            ' The enlarged fonts were built from the old font family, so they are dropped here and
            ' SetEnlargedFont recreates them from the new one.
            If defaultFontPlusOne IsNot Nothing Then
                boldFontPlusOne.Dispose()
                boldFontPlusOne = Nothing
                defaultFontPlusOne.Dispose()
                defaultFontPlusOne = Nothing
            End If

            SetEnlargedFont(fontEnlarged)

            ' Font metrics changed, so segment heights must be measured again.
            RefitControls()
        End If
    End Sub

    Public Property SuppressLoadFile As Boolean
        Get
            Return suppressLoad
        End Get
        Set(value As Boolean)
            If value <> suppressLoad Then
                suppressLoad = value
                ' Turning suppression off loads the lyrics straight away, because loads requested
                ' while it was on were skipped.
                If Not suppressLoad Then LoadLyrics()
            End If
        End Set
    End Property

    Private defaultFontPlusOne, boldFontPlusOne As Font
    Private lastCachedFont As Font = Fonts.Default
    Private fontEnlarged As Boolean = False
    ''' <summary>
    ''' Vertical offset of the first line below the top margin; DrawLyricsPanel also uses it as the
    ''' upper limit before a line counts as out of range.
    ''' </summary>
    Private ReadOnly gap3Px As Integer = Display.DpiScaledPx(3)
    ''' <summary>
    ''' A segment whose top is within this distance of the bottom edge is not drawn, which avoids a
    ''' clipped sliver of text.
    ''' </summary>
    Private ReadOnly minGapToShowText As Integer = CInt(Display.DefaultFontHeight * 0.75)
    ''' <summary>
    ''' A Windows Forms timer, so its Tick, and with it every scroll step, runs on the UI thread.
    ''' </summary>
    Private ReadOnly scrollTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Chooses between the configured fonts and the enlarged ones, assigning Font, defaultFont and
    ''' boldFont together; the enlarged fonts are cached until UpdateConfiguration drops them.
    ''' </summary>
    Public Sub SetEnlargedFont(enlarge As Boolean)
        fontEnlarged = enlarge
        If Not enlarge Then
            Font = MusicBee.Settings.PanelConfiguration.LyricsPanel.EffectiveDefaultFont
            defaultFont = Me.Font
            boldFont = MusicBee.Settings.PanelConfiguration.LyricsPanel.EffectiveBoldFont
        Else
            If defaultFontPlusOne Is Nothing Then
                ' The enlarged size is the default font size plus 0.75 pt times the DPI scale, so
                ' at a DpiScale of 1.5 the text grows by 1.125 pt.
                defaultFontPlusOne = New Font(MusicBee.Settings.PanelConfiguration.LyricsPanel.EffectiveDefaultFont.FontFamily, Fonts.Default.SizeInPoints + 0.75F * Display.DpiScale)
                boldFontPlusOne = New Font(MusicBee.Settings.PanelConfiguration.LyricsPanel.EffectiveBoldFont.FontFamily, Fonts.Default.SizeInPoints + 0.75F * Display.DpiScale, FontStyle.Bold)
            End If
            Font = defaultFontPlusOne
            defaultFont = Me.Font
            boldFont = boldFontPlusOne
        End If
    End Sub

    Public Sub Save()
        ' The edited text replaces lyrics before saving, so SaveLyrics writes what the user typed.
        lyrics = lyricsEditBox.Text
        SaveLyrics(activeFile)
        If lyricsEditBox IsNot Nothing AndAlso lyricsEditBox.Visible Then CloseLyricsEditBox()
    End Sub

    Public Sub CancelEdit()
        CloseLyricsEditBox()
    End Sub

    ''' <summary>
    ''' Stops a measurement still running for an earlier size; RecalculateLyricsSize swallows the
    ''' resulting exception.
    ''' </summary>
    Private Sub Abort()
        If lyricsResizeThread IsNot Nothing AndAlso lyricsResizeThread.IsAlive Then lyricsResizeThread.Abort()
        lyricsResizeThread = Nothing
    End Sub

    ''' <summary>
    ''' In this class the getter returns PlayingTracks unless a subclass overrides it; the setter
    ''' stores nothing and only pushes either no selection or the current media through the matching
    ''' setter.
    ''' </summary>
    Public Overridable Property TrackDisplaySource As TrackDisplaySource Implements IConfigurableTrackSourcePanel.TrackDisplaySource
        Get
            Return MusicBee.TrackDisplaySource.PlayingTracks
        End Get
        Set(value As TrackDisplaySource)
            If value <> MusicBee.TrackDisplaySource.PlayingTracks Then
                SetSelectedFiles(Nothing)
            Else
                SetPlayingFile(Media.Player.CurrentMedia)
            End If
        End Set
    End Property
#End Region

#Region "Layout"
    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        MyBase.OnLocationChanged(e)
        ' The edit box sits in the parent's Controls, so it is given this panel's parent-relative
        ' Bounds to cover it exactly.
        If lyricsEditBox IsNot Nothing Then lyricsEditBox.Bounds = Me.Bounds
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged()
        MyBase.OnLayoutSizeChanged()
        If isInitialised Then RefitControls()
    End Sub

    ''' <summary>
    ''' Resizes the edit box and re-measures the text, but only once a load has begun; before that
    ''' there is nothing to measure.
    ''' </summary>
    Private Sub RefitControls()

        If lyricsEditBox IsNot Nothing Then lyricsEditBox.Bounds = Me.Bounds

        If cachedLyricsValid Then

            ' kill any existing processing thread
            Abort()

            ' With no text, measuring is cheap and done inline, and the scroll range is reset to
            ' zero.
            If String.IsNullOrEmpty(lyrics) Then
                CalculateLyricsSize()
                AutoScrollHeight = 0
                VerticalScrollPosition = 0
            Else
                ' Non-empty text is measured on a background thread so long lyrics do not block
                ' the UI during a resize.
                lyricsResizeThread = New Threading.Thread(AddressOf RecalculateLyricsSize)
                lyricsResizeThread.IsBackground = True
                lyricsResizeThread.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on lyricsResizeThread. The result is applied through Invoke because AutoScrollHeight
    ''' and Invalidate belong to the UI thread; any failure, including Abort, is swallowed.
    ''' </summary>
    Private Sub RecalculateLyricsSize()
        Try
            CalculateLyricsSize()
            MusicBeeApplication.Invoke(Sub()
                                           AutoScrollHeight = lyricsTextHeight
                                           Invalidate()
                                       End Sub)
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Visible Then ReactivatePanel()
    End Sub

    ''' <summary>
    ''' Loads only when nothing has been loaded for the current file; forceReload also loads while
    ''' hidden and overrides SuppressLoadFile.
    ''' </summary>
    Public Sub ReactivatePanel(Optional forceReload As Boolean = False)
        If Not isInitialised Then Exit Sub
        If Visible OrElse forceReload Then
            If Not cachedLyricsValid Then LoadLyrics(forceReload)
        End If
    End Sub

#End Region

#Region "Load Track Data"
    ' called by main form when file data has been updated
    Public Sub RefreshFiles(files As IList(Of Media.MediaFile), updatedField As Media.TagCode)
        ' a source file was updated, which caused a task relating to the active file to complete
        If updatedField = Media.TagCode.None AndAlso activeFile IsNot Nothing AndAlso Not lyricsDownloadedFromWeb Then
            ' A TagCode of None signals a completed task on the files, so stored lyrics for the
            ' active file are looked up locally, without a web search; lyrics that came from the
            ' web are left on screen.
            Dim retrievalKey As Long = activeFile.UniqueIdentifier
            For Each file In files
                If file.UniqueIdentifier = retrievalKey Then
                    ' retrieve existing stored lyrics - no web search
                    Dim retrievedLyrics = Media.LyricsManager.FindLyrics(file)
                    ' When no stored lyrics are found, the current display is kept instead of
                    ' being cleared.
                    If retrievedLyrics Is Nothing Then Exit For ' stop searching this thread
                    LoadLyricsCompleted(file, retrievedLyrics, False)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ignored unless the panel follows the playing track. Switches to the given file and reloads,
    ''' prompting to save any edit in progress first.
    ''' </summary>
    Protected Sub SetPlayingFile([file] As Media.MediaFile) Implements IConfigurableTrackSourcePanel.SetPlayingFile
        Dim fileId As Long = If([file] Is Nothing, -1, [file].UniqueIdentifier)
        If Me.TrackDisplaySource <> MusicBee.TrackDisplaySource.PlayingTracks Then Return
        ' A continuous stream keeps the same identifier across titles, so it reloads on every
        ' call.
        If fileId <> lastCachedFileUniqueId OrElse ([file] IsNot Nothing AndAlso [file].IsContinuousStream) Then
            If lyricsEditBox IsNot Nothing AndAlso lyricsEditBox.Visible Then
                ' Answering Yes saves the edited text to the old activeFile before it is replaced
                ' a few lines below.
                If MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Main.msg.CSavlyr", "CONFIRMATION: Save lyrics?"), MessageBoxButtons.YesNo, DialogResult.Yes) = DialogResult.Yes Then
                    Save()
                Else
                    CloseLyricsEditBox()
                End If
            End If
            activeFile = [file]
            lastCachedFileUniqueId = fileId
            ' Marks the cache stale so that a hidden panel loads when it becomes visible through
            ' ReactivatePanel.
            cachedLyricsValid = False

            ' load new lyrics
            If isInitialised AndAlso Visible Then LoadLyrics()
        End If
    End Sub

    ''' <summary>
    ''' Ignored unless the panel follows the selection. Lyrics are shown only when exactly one file
    ''' is selected; the list is kept for the context menu and the multiple-selection message.
    ''' </summary>
    Protected Sub SetSelectedFiles(selectedFiles As List(Of Media.MediaFile)) Implements IConfigurableTrackSourcePanel.SetSelectedFiles
        If Me.TrackDisplaySource <> MusicBee.TrackDisplaySource.SelectedTracks Then Return
        lastCachedFileUniqueId = -1
        cachedLyricsValid = False
        activeFile = If(selectedFiles Is Nothing OrElse selectedFiles.Count <> 1, Nothing, selectedFiles(0))
        Me.selectedFiles = selectedFiles

        ' load new lyrics
        If isInitialised AndAlso Visible Then LoadLyrics()
    End Sub

    ''' <summary>
    ''' Chooses how to load lyrics for activeFile. Playing tracks go through the now-playing
    ''' retrieval with a web-search callback; a selected file is searched on a background task,
    ''' using the web only when providers are given.
    ''' </summary>
    Private Sub LoadLyrics(Optional forceReload As Boolean = False, Optional providers As List(Of Media.WebHost) = Nothing)
        If forceReload OrElse Not SuppressLoadFile Then
            ' Set before loading starts so that reactivation while a load is in progress does not
            ' start another one.
            cachedLyricsValid = True

            ' The file is captured in a local so the background task keeps working on it even if
            ' activeFile changes meanwhile.
            Dim fileToLoad = activeFile

            ' blank display if no load required
            If fileToLoad Is Nothing Then
                ' SetStatus clears the text, and LoadLyricsCompleted with a Nothing file then
                ' settles the status to NotFoundCantSearch on the UI thread.
                SetStatus(PanelLoadStatus.NoFile)
                LoadLyricsCompleted(Nothing, Nothing, False)
                Invalidate()
                Return
            ElseIf (fileToLoad.IsLyricsSearchDisabled) Then
                ' Files marked as having no lyrics are never searched; the Disabled status shows a
                ' fixed message.
                SetStatus(PanelLoadStatus.Disabled)
                Invalidate()
                Return
            ElseIf Me.TrackDisplaySource = MusicBee.TrackDisplaySource.PlayingTracks Then
                ' Podcast episodes are not searched while playing.
                If TypeOf fileToLoad Is Media.PodcastEpisode Then
                    SetStatus(PanelLoadStatus.Disabled)
                Else
                    SetStatus(PanelLoadStatus.Loading)
                    ' LoadLyricsWebSearch reports a Loading status if a web search begins;
                    ' LoadLyricsCompleted receives the result. Passing providers restricts which
                    ' hosts are tried.
                    Media.LyricsManager.NowPlaying.RetrieveLyrics(AddressOf LoadLyricsWebSearch, AddressOf LoadLyricsCompleted, providers)
                End If
                Invalidate()
            Else
                ' On a background task, so SetStatus and Invalidate are marshalled to the UI
                ' thread before the web retrieval starts.
                Task.Factory.StartNew(Sub()
                                          Try
                                              If providers IsNot Nothing Then
                                                  MusicBeeApplication.Invoke(Sub()
                                                                                 Me.SetStatus(PanelLoadStatus.Loading)
                                                                                 Me.Invalidate()
                                                                             End Sub)
                                                  Media.LyricsManager.RetrieveLyrics(fileToLoad, AddressOf LoadLyricsCompleted, providers)
                                              Else
                                                  Dim retrievedLyrics As Media.LyricsInformation = Media.LyricsManager.FindLyrics(fileToLoad)
                                                  LoadLyricsCompleted(fileToLoad, retrievedLyrics, False)
                                                  ' Set after LoadLyricsCompleted has stored False, so
                                                  ' a found result from any host other than Local
                                                  ' counts as web lyrics for later actions.
                                                  lyricsDownloadedFromWeb = retrievedLyrics IsNot Nothing AndAlso Not (retrievedLyrics.Host = Media.WebHost.Local)
                                              End If
                                          Catch ex As Exception

                                          End Try
                                      End Sub)
            End If
        End If
    End Sub

    Private Sub LoadLyricsWebSearch()
        RaiseEvent LoadStatusChanged(PanelLoadStatus.Loading)
    End Sub

    ''' <summary>
    ''' Can run on a worker thread: parsing, auto-saving and measuring happen on the calling thread,
    ''' and only the status, cursor and scroll updates are marshalled to the UI thread. Returns
    ''' early once the panel is disposed.
    ''' </summary>
    Private Sub LoadLyricsCompleted(file As Media.MediaFile, lyricsInfo As Media.LyricsInformation, lyricsDownloadedFromWeb As Boolean)
        If IsDisposed Then Exit Sub

        cachedLyrics = lyricsInfo
        Me.lyricsDownloadedFromWeb = lyricsDownloadedFromWeb

        ' Fills lyrics and lyricSegments from cachedLyrics; the auto-save check below relies on
        ' lyrics being set by this.
        ParseLyrics()

        ' auto save downloaded lyrics
        If lyricsDownloadedFromWeb AndAlso MusicBee.Settings.TaggingSettings.Lyrics.AutoSaveDownloaded AndAlso Not String.IsNullOrEmpty(lyrics) _
        AndAlso file.Storage.IsMassStorageDevice Then SaveLyrics(file)

        ' Measured before the UI update so that AutoScrollHeight below receives the new height.
        CalculateLyricsSize()

        cachedLyricsValid = True
        MusicBeeApplication.Invoke(Sub()
                                       Try
                                           Cursor = Cursors.Default

                                           ' A new track starts with auto-scroll unsuspended.
                                           suspendScroll = False
                                           If file Is Nothing Then
                                               SetStatus(PanelLoadStatus.NotFoundCantSearch)
                                           ElseIf String.IsNullOrEmpty(lyrics) Then
                                               ' Without both artist and title no search was
                                               ' possible, so NotFoundCantSearch is used, which
                                               ' DrawLyricsPanel shows as an empty message.
                                               If file.TagHasValue(Media.TagCode.Artist) AndAlso file.TagHasValue(Media.TagCode.Title) Then
                                                   SetStatus(PanelLoadStatus.NotFound)
                                               Else
                                                   SetStatus(PanelLoadStatus.NotFoundCantSearch)
                                               End If
                                               RaiseEvent LoadStatusChanged(loadStatus)
                                           Else
                                               ' Reset so the first timer pass treats whichever
                                               ' segment matches the position as a change and
                                               ' repaints.
                                               currentLyricSegment = -1

                                               loadStatus = PanelLoadStatus.Found
                                               RaiseEvent LoadStatusChanged(loadStatus)
                                               AutoScrollHeight = lyricsTextHeight
                                               ' Starts the highlight and scroll cycle for
                                               ' synchronised lyrics; for plain lyrics it leaves
                                               ' the timer stopped.
                                               SetSynchronisedLyricsScrollTimer()
                                           End If
                                       Catch
                                       End Try

                                       ' With synchronised lyrics over a background image the
                                       ' scrollbar is hidden, because scrolling is driven by
                                       ' playback.
                                       SuppressScrollBarVisibility(backgroundImage IsNot Nothing AndAlso lyricsSynchronised)
                                       Invalidate()
                                   End Sub)
    End Sub

    ''' <summary>
    ''' Clears every piece of display state and sets the new status; the wait cursor is shown only
    ''' while loading.
    ''' </summary>
    Private Sub SetStatus(status As PanelLoadStatus)
        AutoScrollHeight = 0
        VerticalScrollPosition = 0
        cachedLyrics = Nothing
        lyrics = ""
        ' One line of height is kept so the message area still has a scroll extent.
        lyricsTextHeight = Display.DefaultFontHeight
        currentLyricSegment = -1
        lyricsSynchronised = False
        SyncLock lyricSegmentsLock
            lyricSegments = Nothing
        End SyncLock
        loadStatus = status
        Cursor = If(status = PanelLoadStatus.Loading, Cursors.WaitCursor, Cursors.Default)
    End Sub

    ''' <summary>
    ''' Builds displayFlags and lyricSegments from cachedLyrics. Synchronised lyrics copy their
    ''' segments and are centred; plain text becomes one segment per line.
    ''' </summary>
    Private Sub ParseLyrics()
        displayFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak Or TextFormatFlags.LeftAndRightPadding
        SyncLock lyricSegmentsLock
            If cachedLyrics Is Nothing Then
                lyrics = ""
                lyricsSynchronised = False
                lyricSegments = Nothing
                Return
            End If
            lyrics = cachedLyrics.Text
            ' Lyrics count as synchronised exactly when the source supplies segments.
            lyricsSynchronised = cachedLyrics.Segments IsNot Nothing

            If Not lyricsSynchronised Then
                lyricSegments = Nothing
            Else
                ' The segments are copied into a new array, so the header cleanup below edits only
                ' the panel's copy.
                ReDim lyricSegments(cachedLyrics.Segments.Length - 1)
                Array.Copy(cachedLyrics.Segments, lyricSegments, lyricSegments.Length)

                ' remove tags at the top if they exist, which will be the case if the lyrics were extracted from an mp3.
                ' the tags should all be at the start, however this handles a general case
                If lyricSegments.Length > 0 AndAlso lyricSegments(0).Text.StartsWith("[") Then
                    ' Strips the artist, album and title header prefixes from the first segment
                    ' with their closing brackets, keeping the values: "[ar:Artist] [ti:Song]"
                    ' becomes "Artist Song". The prefix and the space after it are removed, then
                    ' the next ] from that index.
                    Dim tagLocation As String = lyricSegments(0).Text
                    Dim removeTag = Sub(ByVal tag As String)
                                        Dim ix As Integer = tagLocation.IndexOf(tag, StringComparison.OrdinalIgnoreCase)
                                        If ix <> -1 Then
                                            tagLocation = tagLocation.Remove(ix, tag.Length)
                                            If ix < tagLocation.Length AndAlso tagLocation.Chars(ix) = " "c Then
                                                tagLocation = tagLocation.Remove(ix, 1)
                                            End If

                                            ' remove the "]" 
                                            ix = tagLocation.IndexOf("]"c, ix)
                                            If ix <> -1 Then tagLocation = tagLocation.Remove(ix, 1)
                                        End If
                                    End Sub
                    removeTag("[ar:")
                    removeTag("[al:")
                    removeTag("[ti:")
                    lyricSegments(0).Text = tagLocation
                End If
            End If

            ' For synchronised lyrics the segments above are used as they are; plain text is split
            ' at line feeds instead.
            If Not lyricsSynchronised Then
                ' display unsynchronised lyrics as segments
                Dim newLines = lyrics.Split(ControlChars.Lf)
                ReDim lyricSegments(newLines.Length - 1)

                ' Trailing carriage returns are trimmed from each line, two at most:
                ' "a\r\nb\r\r\nc" gives the segments "a", "b" and "c". A line that was blank stays
                ' as an empty segment.
                For i As Integer = 0 To newLines.Length - 1
                    Dim line = newLines(i)
                    If Not line.EndsWith(vbCr) Then
                        lyricSegments(i).Text = newLines(i)
                    ElseIf line.EndsWith(vbCr & vbCr) Then
                        lyricSegments(i).Text = newLines(i).Substring(0, line.Length - 2)
                    Else
                        lyricSegments(i).Text = newLines(i).Substring(0, line.Length - 1)
                    End If
                Next
            Else
                ' Synchronised lines are centred, and that affects both measuring and drawing.
                displayFlags = displayFlags Or TextFormatFlags.HorizontalCenter
            End If

            ' Right-to-left text is flagged so TextRenderer wraps and aligns it in the right
            ' direction.
            If cachedLyrics.IsRightToLeft Then displayFlags = displayFlags Or TextFormatFlags.RightToLeft
        End SyncLock

    End Sub

    ''' <summary>
    ''' Assigns each segment its Y offset and Height by measuring its wrapped text at the usable
    ''' width, then sets lyricsTextHeight. Runs on the calling thread, including lyricsResizeThread,
    ''' under lyricSegmentsLock.
    ''' </summary>
    Private Sub CalculateLyricsSize()
        SyncLock lyricSegmentsLock
            ' With no segments, no width or a disposed control the height is 0; CreateGraphics
            ' below needs a live control.
            If lyricSegments Is Nothing OrElse lyricSegments.Length = 0 OrElse Me.Width = 0 OrElse IsDisposed Then
                lyricsTextHeight = 0
                Exit Sub
            End If

            Dim scrollPos As Integer = 0
            Using dc As Graphics = Me.CreateGraphics
                Dim minLineHeight As Integer = Display.GetFontHeight(defaultFont)
                ' Usable width is the panel width minus a scrollbar width, the system value when
                ' the bar is on the left and the configured one otherwise, minus the horizontal
                ' margin.
                Dim maxWidth As Integer = Me.Width - (If(Me.ScrollBarAlignment = HorizontalAlignment.Left, SystemInformation.VerticalScrollBarWidth, MusicBee.Settings.GuiSettings.VerticalScrollBarWidth)) - Me.Margin.Horizontal

                ' calculate the Y coordinate and height of every segment
                For i As Integer = 0 To lyricSegments.Length - 1
                    lyricSegments(i).Y = scrollPos
                    ' Synchronised segments are measured in bold, because any of them can become
                    ' the bold current line, so the reserved height fits either font.
                    Dim stringSize = TextRenderer.MeasureText(dc, lyricSegments(i).Text, If(lyricsSynchronised, boldFont, defaultFont), New Size(maxWidth, 0), displayFlags)
                    ' One pixel is added as spacing; a segment that measures as zero height ends
                    ' up at exactly 1.
                    Dim heightInLines As Integer = stringSize.Height + 1
                    If heightInLines > 1 Then
                        ' record the bold width if the bold text wraps onto more lines than the regular text
                        If lyricsSynchronised AndAlso heightInLines > minLineHeight + 2 AndAlso TextRenderer.MeasureText(dc, lyricSegments(i).Text, defaultFont, New Size(maxWidth, 0), displayFlags).Height + 1 < heightInLines Then
                            ' When the bold text wraps onto more lines than the regular text, the
                            ' bold wrap width is kept so DrawLyricsPanel can draw the regular text
                            ' at that width and keep the line breaks steady when the highlight
                            ' moves.
                            lyricSegments(i).MaximumWidth = If(stringSize.Width > UShort.MaxValue, UShort.MaxValue, CUShort(stringSize.Width))
                        End If

                        scrollPos += heightInLines
                        lyricSegments(i).Height = CUShort(heightInLines)
                    Else
                        ' A zero-height segment, such as a blank line, gets a third of a line:
                        ' with a 15 px line height that is 5 px.
                        scrollPos += minLineHeight \ 3
                        lyricSegments(i).Height = CUShort(minLineHeight \ 3)
                    End If
                Next
            End Using
            ' Six scaled pixels of padding below the last segment.
            lyricsTextHeight = scrollPos + Display.DpiScaledPx(6)
        End SyncLock
    End Sub
#End Region

#Region "Lyrics Display and Scrolling"

    ''' <summary>
    ''' Highlighting and auto-scroll apply only to synchronised lyrics of the playing track, and not
    ''' while editing.
    ''' </summary>
    Private ReadOnly Property IsSynchronisedLyricsActive As Boolean
        Get
            Return Me.TrackDisplaySource = MusicBee.TrackDisplaySource.PlayingTracks AndAlso lyricsSynchronised AndAlso Not isEditMode
        End Get
    End Property

    ''' <summary>
    ''' True while synchronised auto-scroll is moving the text. Otherwise it reports True only while
    ''' a mouse button is held with the pointer over the text area, which excludes the scrollbar
    ''' width.
    ''' </summary>
    Public ReadOnly Property IsLyricsScrolling As Boolean
        Get
            If Not IsSynchronisedLyricsActive OrElse Not scrollTimer.Enabled OrElse scrollDelta <= 0 Then
                If MouseButtons <> Windows.Forms.MouseButtons.None Then Return New Rectangle(0, 0, Me.Width - MusicBee.Settings.GuiSettings.VerticalScrollBarWidth, Me.Height).Contains(PointToClient(MousePosition))
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Runs on every tick and restarts the timer with the interval for the next one. It finds the
    ''' segment at the playback position, moves the scroll position when the segment is off-screen,
    ''' and sets scrollDelta and the interval so the text glides toward it.
    ''' </summary>
    Private Sub SetSynchronisedLyricsScrollTimer()
        scrollTimer.Stop()
        ' When highlighting is inactive or playback has not started, synchronised lyrics are
        ' polled every 100 ms so scrolling resumes when it becomes possible.
        If Not IsSynchronisedLyricsActive OrElse Not Media.Player.PlayHasStarted Then
            If lyricsSynchronised Then
                scrollTimer.Interval = 100
                scrollTimer.Start()
            End If
        Else
            Dim timeSinceFade As Long = (DateTime.UtcNow.Ticks - MusicBeeApplication.LastPictureFadeStartTime) \ TimeSpan.TicksPerMillisecond
            ' In the compact player with controls over the picture, scrolling waits out the rest
            ' of a 900 ms fade: 300 ms after a fade starts, the next tick comes 600 ms later.
            If containerId = PanelContainer.CompactPlayer AndAlso timeSinceFade < 900 AndAlso MusicBee.Settings.PanelConfiguration.CompactPlayer.Layout.OverlayControlsOnPicture Then
                scrollDelta = 0
                scrollTimer.Interval = 900 - CInt(timeSinceFade) ' suspend scroll for transition period if compact player
            ElseIf (MouseButtons And System.Windows.Forms.MouseButtons.Left) = System.Windows.Forms.MouseButtons.Left OrElse ((DateTime.UtcNow.Ticks - lastMouseActionTime) \ TimeSpan.TicksPerMillisecond < 3000) Then
                scrollDelta = 0
                scrollTimer.Interval = 100
            Else
                Dim position As TimePoint
                Dim targetSegment As Integer
                Dim scrollTarget As Integer
                Dim targetHeight As Integer
                Dim segmentDuration As TimePoint

                SyncLock lyricSegmentsLock

                    ' required for calculation when in web stream
                    position = If(Not activeFile.IsContinuousStream, Media.Player.Position, New TimePoint((DateTime.UtcNow.Ticks - streamStartTime) \ TimeSpan.TicksPerMillisecond))

                    targetSegment = lyricSegments.Length - 1
                    scrollTarget = lyricSegments(targetSegment).Y
                    targetHeight = lyricsTextHeight
                    segmentDuration = CType(activeFile.DurationAdjusted.MilliSeconds, TimePoint)

                    For i As Integer = 1 To lyricSegments.Length - 1
                        ' The current segment is the one before the first segment that starts more
                        ' than 100 ms ahead, so a line becomes current up to 100 ms before its
                        ' start time. segmentDuration becomes the next segment's start time.
                        If lyricSegments(i).StartTime > position AndAlso lyricSegments(i).StartTime.MilliSeconds - position.MilliSeconds >= 100 Then
                            targetSegment = i - 1
                            scrollTarget = lyricSegments(targetSegment).Y
                            targetHeight = lyricSegments(i).Y - 1
                            segmentDuration = lyricSegments(i).StartTime
                            Exit For
                        End If
                    Next
                End SyncLock

                ' The display is repainted only when the highlighted segment changes or the scroll
                ' moves.
                Dim refreshImage As Boolean = targetSegment <> currentLyricSegment
                currentLyricSegment = targetSegment

                ' While suspended, only the highlight is updated every 500 ms, and
                ' SetSuspendScroll decides whether to lift the suspension.
                If suspendScroll Then
                    scrollDelta = 0
                    scrollTimer.Interval = 500
                    If refreshImage Then Invalidate()
                    SetSuspendScroll()
                Else

                    ' set VerticalScrollPosition, so that scroll result when changing images display matches current scroll position
                    If scrollTarget < VerticalScrollPosition Then
                        ' A target above the view is jumped to at once instead of being scrolled
                        ' back to.
                        VerticalScrollPosition = scrollTarget
                        Invalidate()
                    ElseIf scrollTarget > VerticalScrollPosition AndAlso targetHeight >= VerticalScrollPosition + Me.Height Then
                        If targetHeight - scrollTarget >= Me.Height Then
                            VerticalScrollPosition = scrollTarget
                        ElseIf targetHeight - scrollTarget > Me.Height * 4 \ 5 Then
                            VerticalScrollPosition = targetHeight - Me.Height
                        Else
                            VerticalScrollPosition = targetHeight - (Me.Height * 4 \ 5)
                        End If
                        Invalidate()
                    End If

                    ' The target line is aimed at one fifth of the way down the panel: with Height
                    ' 300, target 800 and position 500, the distance is 800 - 60 - 500 = 240 px.
                    Dim scrollHeight As Integer = (scrollTarget - Me.Height \ 5) - VerticalScrollPosition

                    Dim maxScroll As Boolean = False
                    ' The distance is clamped so the text never scrolls past its end: with total
                    ' height 1000, Height 300 and position 650, a 200 px distance is cut to 1000 -
                    ' 300 - 650 = 50.
                    If ((VerticalScrollPosition + scrollHeight) + Me.Height >= lyricsTextHeight) Then
                        maxScroll = True
                        scrollHeight = lyricsTextHeight - Me.Height - VerticalScrollPosition
                    End If

                    ' Milliseconds until the next segment starts, measured from the current
                    ' position.
                    Dim segmentTimeAvailable As Integer = segmentDuration.MilliSeconds - position.MilliSeconds

                    ' A glide starts when the distance is over a sixth of the panel, or when time
                    ' is short or the end is reached and the distance exceeds a threshold. The
                    ' threshold is 8 scaled pixels from rest but zero once moving, so a started
                    ' glide finishes.
                    If scrollHeight > Me.Height \ 6 OrElse (segmentTimeAvailable < 500 OrElse maxScroll) AndAlso scrollHeight > If(scrollDelta > 0, 0, Display.DpiScaledPx(8)) Then
                        If segmentTimeAvailable < 800 Then
                            segmentTimeAvailable = 800
                        ElseIf segmentTimeAvailable > 1200 Then
                            segmentTimeAvailable = 1200
                        End If
                        ' The time budget is first clamped to 800 to 1200 ms. A positive distance
                        ' is guaranteed here, so the division is defined.
                        Dim timeInterval As Integer = segmentTimeAvailable \ scrollHeight

                        ' Slow glides move 1 px per tick: 1200 ms over 10 px gives a tick every
                        ' 120 ms.
                        If timeInterval > 50 Then
                            scrollDelta = 1
                            scrollTimer.Interval = timeInterval
                        ElseIf segmentTimeAvailable <= 50 Then ' jump to target - not intended to occur, but handles lyric file corruption
                            scrollDelta = scrollHeight
                            scrollTimer.Interval = segmentTimeAvailable
                        Else
                            ' Fast glides tick every 50 ms with larger steps: 1200 ms over 240 px
                            ' gives 24 ticks of 10 px.
                            scrollDelta = scrollHeight \ (segmentTimeAvailable \ 50)
                            scrollTimer.Interval = 50
                        End If
                        Invalidate()
                    Else
                        scrollTimer.Interval = 100
                        scrollDelta = 0
                        If refreshImage Then Invalidate()
                    End If
                End If
            End If
            ' Reached on every path through the Else branch above, so the cycle continues until
            ' playback stops or lyrics change.
            scrollTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Applies the step planned on the previous pass, then plans the next one from the new
    ''' position.
    ''' </summary>
    Private Sub scrollTimer_Tick(sender As Object, e As EventArgs)
        ' called with scrollDelta is always updated so a change in the vscrollposition will scroll.
        ' if scroll isn't being called, either scrollDelta is 0 (for a suspended scroll), or the stream isn't playing
        If scrollDelta > 0 Then
            VerticalScrollPosition = VerticalScrollPosition + scrollDelta
        End If
        SetSynchronisedLyricsScrollTimer()
    End Sub

    ''' <summary>
    ''' Suspends auto-scroll unless the current segment's top is inside the view and the wheel has
    ''' been idle for more than 2500 ms. With no synchronised lyrics or no valid current segment, it
    ''' never suspends.
    ''' </summary>
    Private Sub SetSuspendScroll()
        If Not lyricsSynchronised OrElse currentLyricSegment = -1 OrElse currentLyricSegment >= lyricSegments.Length OrElse _
           (lyricSegments(currentLyricSegment).Y >= VerticalScrollPosition AndAlso lyricSegments(currentLyricSegment).Y < VerticalScrollPosition + Me.Height AndAlso (DateTime.UtcNow.Ticks - lastMouseWheelTime) \ TimeSpan.TicksPerMillisecond > 2500) Then
            suspendScroll = False
        Else
            suspendScroll = True
        End If
    End Sub

    ''' <summary>
    ''' The base paint is not called; DrawLyricsPanel paints the whole surface through the drawing
    ''' buffer.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        DrawLyricsPanel(e.Graphics, e.ClipRectangle)
    End Sub

    ''' <summary>
    ''' Paints into an offscreen bitmap through the handler: background, then either a status
    ''' message or the visible segments. Any exception inside the drawing is swallowed so painting
    ''' cannot throw.
    ''' </summary>
    Private Sub DrawLyricsPanel(dc As Graphics, clipRect As Rectangle)

        Dim bitmapHandler As New Win32.BitmapGraphicHandler(
        Sub(g)
            Try
                Dim backColor = Colors.Default.BackColor
                Dim foreColor = Colors.Default.ForeColor

                If backgroundImage Is Nothing Then

                    Colors.Default.FillRectangle(g, clipRect)

                Else
                    Dim intersection As Rectangle = Rectangle.Intersect(ClientRectangle, clipRect)
                    ' The image is drawn from the configured source location, shifted by the
                    ' system scrollbar width when a visible scrollbar sits on the left.
                    backgroundImage.Render(g, intersection, New Point(intersection.X + If(Me.ScrollBarAlignment = HorizontalAlignment.Left AndAlso Me(ScrollOrientation.VerticalScroll), SystemInformation.VerticalScrollBarWidth, 0) + backgroundImageSourceLocation.X, _
        intersection.Y + backgroundImageSourceLocation.Y))
                    If Not BackgroundMask.IsEmpty Then
                        g.CompositingQuality = Drawing2D.CompositingQuality.GammaCorrected
                        Using b As New SolidBrush(BackgroundMask)
                            g.FillRectangle(b, intersection)
                        End Using
                        g.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
                    End If
                End If


                ' Text gets a shadow only over a background image, with the weight taken from
                ' Settings.
                Dim shadowWeight As Double = If(backgroundImage Is Nothing, 0.0, Settings.TextShadowWeight)

                ' Nothing means that lyrics are drawn; any string, even an empty one, means that a
                ' message is drawn instead.
                Dim noLyricsMessage As String = vbNullString
                Select Case loadStatus
                    Case PanelLoadStatus.NoFile
                        noLyricsMessage = If(TrackDisplaySource = MusicBee.TrackDisplaySource.PlayingTracks, Localisation.GetTranslation("Main.msg.Notrpl", "No track playing"), Localisation.GetTranslation("Main.msg.Notrse", "No track selected"))
                    Case PanelLoadStatus.Loading
                        noLyricsMessage = Localisation.GetTranslation("Main.msg.Rely", "Retrieving lyrics...")
                    Case PanelLoadStatus.NotFound
                        noLyricsMessage = If(MusicBee.Settings.TaggingSettings.Lyrics.AutoDownload, Localisation.GetTranslation("Main.msg.Nolyfo", "No lyrics found"), Localisation.GetTranslation("Main.msg.Nolyrics", "No lyrics"))
                    Case PanelLoadStatus.NotFoundCantSearch
                        noLyricsMessage = ""
                    Case PanelLoadStatus.Disabled
                        noLyricsMessage = Localisation.GetTranslation("Main.msg.Nolyrics", "No lyrics")

                        ' cater for case where multiple files are selected
                        If Me.TrackDisplaySource = MusicBee.TrackDisplaySource.SelectedTracks AndAlso selectedFiles IsNot Nothing AndAlso selectedFiles.Count > 1 Then
                            For Each file In selectedFiles
                                If Not file.IsLyricsSearchDisabled Then
                                    noLyricsMessage = Localisation.GetTranslation("Main.msg.MuFiSelect", "Multiple files selected")
                                    Exit For
                                End If
                            Next
                        End If

                    Case Else ' must be found
                        ' A Found status with no text or no segments draws an empty message
                        ' instead of attempting to draw segments.
                        If String.IsNullOrEmpty(lyrics) OrElse lyricSegments Is Nothing Then noLyricsMessage = ""
                End Select

                ' With DisableStatusMessage set, messages are not drawn at all, but lyrics still
                ' are.
                If Not Settings.DisableStatusMessage OrElse noLyricsMessage Is Nothing Then
                    If noLyricsMessage IsNot Nothing Then
                        ' draw a message at the top of the box

                        Dim noLyricsMessageRectangle = New Rectangle(Me.Margin.Left + Display.DpiScaledPx(4), Me.Margin.Top + Display.DpiScaledPx(5), Width - Margin.Horizontal - Display.DpiScaledPx(7), Height)
                        If noLyricsMessageRectangle.IntersectsWith(clipRect) Then
                            TextRendering.DrawTextWithShadow(g,
                                noLyricsMessage,
                                Me.Font, noLyricsMessageRectangle,
                                foreColor, backColor, TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak, shadowWeight, Settings.OverlayOpactity, 100)
                        End If


                    Else ' display found lyrics

                        Dim outOfrangeColor As Color

                        ' draw the lyrics using the text format determined above

                        Dim lineColor1 As Color, lineColor2 As Color, lineColor3 As Color
                        ' Over an image, neighbouring lines use one set of GetMidColor blends and
                        ' out-of-range lines are transparent, so they are skipped; without an
                        ' image, each colour is blended from the previous one toward the
                        ' background.
                        If backgroundImage IsNot Nothing Then
                            lineColor1 = ColorElement.GetMidColor(foreColor, backColor, 0.85)
                            lineColor2 = ColorElement.GetMidColor(foreColor, backColor, 0.825)
                            lineColor3 = ColorElement.GetMidColor(foreColor, backColor, 0.7999999999999999)
                            outOfrangeColor = Color.Transparent
                        Else
                            ' different colours used for text without an image
                            lineColor1 = ColorElement.GetMidColor(foreColor, backColor, 0.5)
                            lineColor2 = ColorElement.GetMidColor(lineColor1, backColor, 0.6)
                            lineColor3 = ColorElement.GetMidColor(lineColor2, backColor, 0.6)
                            outOfrangeColor = ColorElement.GetMidColor(lineColor3, backColor, 0.5)
                        End If

                        Dim lyricMaxWidth As Integer
                        lyricMaxWidth = Me.Width - MusicBee.Settings.GuiSettings.VerticalScrollBarWidth - Me.Margin.Horizontal

                        Dim effectivePanelVerticalScroll As Integer = Me.VerticalScrollPosition
                        ' Finds the first segment that reaches the top of the view, then the inner
                        ' loop draws consecutive segments until one would start too close to the
                        ' bottom, and exits the whole drawing routine.
                        For i As Integer = 0 To lyricSegments.Length - 1
                            If i + 1 = lyricSegments.Length OrElse lyricSegments(i + 1).Y > effectivePanelVerticalScroll Then
                                Do
                                    ' Window coordinate of the segment: its layout Y shifted by
                                    ' the margin and gap, minus the scroll position.
                                    Dim segmentTopInWindow As Integer = Me.Margin.Top + gap3Px + lyricSegments(i).Y - effectivePanelVerticalScroll
                                    If segmentTopInWindow >= Me.Height - Me.Margin.Vertical - minGapToShowText Then Exit Do
                                    ' get the base Y coordinate
                                    Dim lineRect As New Rectangle(Me.Margin.Left, _
                                                                  segmentTopInWindow, _
                                                                  lyricMaxWidth, lyricSegments(i).Height)

                                    ' When the scrollbar is on the left but hidden, the text still
                                    ' moves right by the configured scrollbar width.
                                    If Me.ScrollBarAlignment = HorizontalAlignment.Left AndAlso Not Me(ScrollOrientation.VerticalScroll) Then lineRect.X = lineRect.X + MusicBee.Settings.GuiSettings.VerticalScrollBarWidth

                                    Dim lyricColor As Color
                                    Dim lyricFont As Font
                                    ' Non-current segments use the regular font. During
                                    ' synchronised playback they are shaded by distance from the
                                    ' current line: the next line uses lineColor1, the previous
                                    ' line and the one two ahead use lineColor2, and all others
                                    ' use lineColor3.
                                    If i <> currentLyricSegment OrElse Not Media.Player.PlayHasStarted Then
                                        If Me.TrackDisplaySource = MusicBee.TrackDisplaySource.SelectedTracks OrElse Not Media.Player.PlayHasStarted OrElse Not lyricsSynchronised Then
                                            lyricColor = foreColor
                                        Else
                                            ' if outside margins, use the out of range colour
                                            If segmentTopInWindow < gap3Px OrElse lineRect.Bottom - 1 > Me.Height Then
                                                lyricColor = outOfrangeColor

                                                ' else some form of shading
                                            ElseIf i = currentLyricSegment - 1 OrElse i = currentLyricSegment + 2 Then
                                                lyricColor = lineColor2
                                            ElseIf i = currentLyricSegment + 1 Then
                                                lyricColor = lineColor1
                                            Else
                                                lyricColor = lineColor3
                                            End If
                                        End If

                                        lyricFont = defaultFont

                                        ' adjust left and width if max width is in use for centre alignment
                                        If lyricSegments(i).MaximumWidth > 0 Then
                                            ' Segments that wrap differently in bold are drawn at
                                            ' the bold wrap width and centred, so they keep the
                                            ' same line breaks as the bold version.
                                            lineRect.Width = lyricSegments(i).MaximumWidth
                                            lineRect.X = (lyricMaxWidth - lineRect.Width) \ 2
                                        End If
                                    Else
                                        ' The current line is bold and uses the configured custom
                                        ' colour whenever that colour has a non-zero alpha.
                                        lyricColor = _
                                        If(MusicBee.Settings.PanelConfiguration.LyricsPanel.CustomColor.A > 0, MusicBee.Settings.PanelConfiguration.LyricsPanel.CustomColor, foreColor)
                                        lyricFont = boldFont
                                    End If

                                    ' Transparent segments and segments outside the clip rectangle
                                    ' are skipped, but they still advance the loop.
                                    If lyricColor <> Color.Transparent AndAlso lineRect.IntersectsWith(clipRect) Then
                                        ' draw the displayed segment within the panel rect of this panel
                                        TextRendering.DrawTextWithShadow(g, _
                                            lyricSegments(i).Text, _
                                            lyricFont, _
                                            lineRect, lyricColor, backColor, _
                                            displayFlags, shadowWeight, Settings.OverlayOpactity, 100)

                                    End If

                                    ' Advances the outer loop variable itself, so the inner loop
                                    ' walks the rest of the segments from the first visible one.
                                    i += 1

                                Loop While i <> lyricSegments.Length
                                Exit Sub
                            End If
                        Next


                    End If
                End If
            Catch

            End Try
        End Sub)

        ' Without a Graphics, the result is stored in the drawing buffer; otherwise it is rendered
        ' to the given Graphics within the clip.
        If dc Is Nothing Then
            Win32.drawingBuffer.SetImage(bitmapHandler, Me.ClientRectangle)
        Else
            Win32.drawingBuffer.Render(dc, bitmapHandler, Me.ClientRectangle, clipRect)
        End If

    End Sub

    ''' <summary>
    ''' Any scroll except SmallDecrement resets the 3000 ms pause of auto-scroll. Scrolling closes
    ''' an open editor, discarding its text.
    ''' </summary>
    Protected Overrides Sub OnScroll(e As Controls.PanelScrollEventArgs)

        ' record last time the scrollbar was moved, via mouse actions or otherwise
        If e.Source <> System.Windows.Forms.ScrollEventType.SmallDecrement Then lastMouseActionTime = DateTime.UtcNow.Ticks

        If lyricsEditBox IsNot Nothing AndAlso lyricsEditBox.Visible Then
            CloseLyricsEditBox()
        End If

        Me.Invalidate(Me.ClientRectangle)
    End Sub

    ''' <summary>
    ''' A SliderAlpha of 0 falls back to 200 for the slider colour. The scrollbar is hidden for
    ''' synchronised lyrics over an image.
    ''' </summary>
    Public Overloads Sub SetBackgroundImage(image As Win32.SynchronisedGdiBitmap, Optional sourceLocation As Point = Nothing)
        MyBase.SetBackgroundImage(image, sourceLocation, Color.FromArgb(If(Settings.SliderAlpha = 0, 200, Settings.SliderAlpha), Me.Colors.Default.ForeColor))
        SuppressScrollBarVisibility(image IsNot Nothing AndAlso lyricsSynchronised)
    End Sub

    ''' <summary>
    ''' Right-click builds the context menu once and configures it for the current state; a
    ''' left-click on synchronised lyrics during playback seeks to the clicked line.
    ''' </summary>
    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If lyricsContextMenu Is Nothing Then
                lyricsContextMenu = New Controls.CustomContextMenuStrip
                lyricsFromMenuLabel = New ToolStripLabel()
                lyricsFromMenuLabel.Enabled = False
                nextLyricsMenuItem = New Controls.CustomToolStripMenuItem("", AddressOf nextLyricsMenuItem_Click)

                googleLyricsMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.GoSe", "Google Search"), AddressOf googleLyricsMenuItem_Click)
                disableLyrics = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.MaasNoly", "Mark as having no lyrics"), AddressOf disableLyrics_Click)
                editLyricsMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.EdDiLy", "Edit Displayed Lyrics"), AddressOf editLyricsMenuItem_Click)
                correctLyricsMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.CLoW", "Correct Lyrics on Website"), AddressOf correctLyricsMenuItem_Click)
                saveLyricsMenuItem = New Controls.CustomToolStripMenuItem("", AddressOf saveLyricsMenuItem_Click)

                copyLyricsMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.CoDiLy", "Copy Displayed Lyrics"), AddressOf copyLyricsMenuItem_Click)
                pasteLyricsMenuItem = New Controls.CustomToolStripMenuItem("", AddressOf pasteLyricsMenuItem_Click)

                lyricsContextMenu.Items.AddRange(New ToolStripItem() {lyricsFromMenuLabel, nextLyricsMenuItem, googleLyricsMenuItem, disableLyrics, _
                         New ToolStripSeparator(), editLyricsMenuItem, saveLyricsMenuItem, correctLyricsMenuItem, _
                         New ToolStripSeparator(), copyLyricsMenuItem, pasteLyricsMenuItem})
            End If

            ' With no usable active file, only the mark-as-no-lyrics item is shown for the
            ' selection, checked only when every selected file already has lyric search disabled.
            If activeFile Is Nothing OrElse activeFile.Url.IsEmpty Then
                If selectedFiles Is Nothing Then Exit Sub
                For Each item In lyricsContextMenu.Items
                    DirectCast(item, ToolStripItem).Visible = False
                Next
                disableLyrics.Visible = True
                disableLyrics.Checked = True
                For Each file In selectedFiles
                    If Not file.IsLyricsSearchDisabled Then
                        disableLyrics.Checked = False
                        Exit For
                    End If
                Next
            Else
                For Each item In lyricsContextMenu.Items
                    DirectCast(item, ToolStripItem).Visible = True
                Next

                Dim isWriteable As Boolean = activeFile.Storage.IsWriteable

                If String.IsNullOrEmpty(lyrics) Then
                    lyricsFromMenuLabel.Text = Localisation.GetTranslation("Main.menu.LSNLF", "Lyrics Source: No Lyrics Found")
                    nextLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.ReSe", "Redo Search")
                Else
                    ' The item text chosen here is also what nextLyricsMenuItem_Click compares
                    ' against to decide whether to delete the stored lyrics first, so the two must
                    ' use the same translation.
                    Select Case cachedLyrics.Host
                        Case Media.WebHost.MiniLyrics
                            lyricsFromMenuLabel.Text = Localisation.GetTranslation("Main.menu.LySoMI", "Lyrics Source: MINILYRICS")
                            nextLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.SeNePr", "Search Next Provider")
                        Case Media.WebHost.Local
                            lyricsFromMenuLabel.Text = Localisation.GetTranslation("Main.menu.LSSiLF", "Lyrics Source: Stored in Lyrics File")
                            nextLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.DeLyRedo", "Delete Lyrics and Redo Search")
                        Case Media.WebHost.None
                            lyricsFromMenuLabel.Text = Localisation.GetTranslation("Main.menu.LSEiMF", "Lyrics Source: Embedded in Music File")
                            nextLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.DeLyRedo", "Delete Lyrics and Redo Search")
                        Case Else
                            nextLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.SeNePr", "Search Next Provider")
                            lyricsFromMenuLabel.Text = String.Format(Localisation.GetTranslation("Main.menu.LySo0", "Lyrics Source: {0}"), Media.MetadataProvider.ToString(cachedLyrics.Host).ToUpper())
                    End Select

                End If
                nextLyricsMenuItem.Visible = True

                disableLyrics.Checked = activeFile.IsLyricsSearchDisabled
                disableLyrics.Enabled = isWriteable
                ' Web search and the next-provider search are disabled for files marked as having
                ' no lyrics or without a URL.
                If activeFile.IsLyricsSearchDisabled OrElse activeFile.Url.IsEmpty Then
                    googleLyricsMenuItem.Enabled = False
                    nextLyricsMenuItem.Enabled = False ' actually implied as well, as disable lyrics is checked
                Else
                    googleLyricsMenuItem.Enabled = True
                    nextLyricsMenuItem.Enabled = True
                End If

                If MusicBee.Settings.TaggingSettings.Lyrics.SaveToLocation = LyricsLocations.EmbedInFile Then
                    pasteLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.PCLiMF", "Paste Clipboard Lyrics into Music File")
                    saveLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.EDLiMF", "Embed Displayed Lyrics into Music File")
                Else
                    pasteLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.PCLtEF", "Paste Clipboard Lyrics to External File")
                    saveLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.SDLtEF", "Save Displayed Lyrics to External File")
                End If
                pasteLyricsMenuItem.Enabled = isWriteable AndAlso Clipboard.ContainsText()


                ' Saving and editing need a writeable file and found lyrics; correction also needs
                ' web lyrics with a source URL.
                saveLyricsMenuItem.Enabled = isWriteable AndAlso loadStatus = PanelLoadStatus.Found
                editLyricsMenuItem.Enabled = saveLyricsMenuItem.Enabled
                correctLyricsMenuItem.Enabled = editLyricsMenuItem.Enabled AndAlso lyricsDownloadedFromWeb AndAlso Not cachedLyrics.SourceUrl.IsEmpty
            End If
            lyricsContextMenu.Show(Me, e.Location)
        ElseIf Me.TrackDisplaySource = MusicBee.TrackDisplaySource.PlayingTracks AndAlso lyricsSynchronised AndAlso Media.Player.PlayHasStarted Then
            ' Clearing the time ends the 3000 ms pause, so auto-scroll follows the seek at once.
            lastMouseActionTime = 0 ' abort time suppression of scroll

            ' find the segment requiring to be played
            Dim targetY As Integer = VerticalScrollPosition + e.Location.Y
            ' Picks the segment that contains the clicked Y: with tops at 0, 20 and 40, Y 25 gives
            ' segment 1 and Y 45 gives segment 2. With a single segment the loop never runs and
            ' nothing happens.
            For i As Integer = 1 To lyricSegments.Length - 1
                If lyricSegments(i).Y > targetY OrElse i = lyricSegments.Length - 1 Then
                    scrollTimer.Stop()
                    If lyricSegments(i).Y <= targetY Then
                        currentLyricSegment = i
                    Else
                        currentLyricSegment = i - 1
                    End If

                    ' Seeks playback to the clicked segment's start time; the timer resumes after
                    ' 500 ms.
                    Media.Player.SetPosition(CLng(lyricSegments(currentLyricSegment).StartTime), False, False)

                    Refresh()
                    scrollTimer.Interval = 500
                    scrollTimer.Start()
                    Exit Sub
                End If
            Next
        End If
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        ' Double-click edits only when a single click would not seek, meaning selected-track mode,
        ' plain lyrics or no playback.
        If activeFile IsNot Nothing AndAlso (TrackDisplaySource = MusicBee.TrackDisplaySource.SelectedTracks OrElse Not lyricsSynchronised OrElse Not MusicBee.Media.Player.PlayHasStarted) Then EditLyrics()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        ' The wheel delta is multiplied by the font height so each notch scrolls by lines instead
        ' of pixels.
        MyBase.OnMouseWheel(New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta * Display.DefaultFontHeight))
        lastMouseWheelTime = DateTime.UtcNow.Ticks
        ' Recording the wheel time lets SetSuspendScroll suspend auto-scroll while the user
        ' browses.
        SetSuspendScroll()
    End Sub

#End Region


#Region "Play Manager"

    ''' <summary>
    ''' Once the play manager is ready, the panel is loaded from the current media or from the
    ''' current selection, depending on its mode.
    ''' </summary>
    Private Sub PlayManager_Ready()
        If Me.TrackDisplaySource <> MusicBee.TrackDisplaySource.SelectedTracks Then
            SetPlayingFile(Media.Player.CurrentMedia)
        Else
            selectedFiles = MusicBeeMain.GetFiles(FileSelectMode.SelectedFiles)
            SetSelectedFiles(selectedFiles)
        End If
    End Sub
    Private Sub PlayManager_PlayStarted([file] As Media.MediaFile)
        SetPlayingFile([file])
    End Sub

    ''' <summary>
    ''' Pausing or stopping halts the timer; stopping also clears the highlight and scrolls back to
    ''' the top. Resuming restarts the scroll cycle only if the timer is not already running.
    ''' </summary>
    Private Sub PlayManager_PlayStateChanged(oldState As Media.PlayState, newState As Media.PlayState)

        If newState <> Media.PlayState.Playing Then
            ' stop timer if playback is paused or stopped
            scrollTimer.Stop()
            If newState = Media.PlayState.Stopped Then
                currentLyricSegment = -1
                VerticalScrollPosition = 0
                Invalidate()
            End If
        ElseIf Not scrollTimer.Enabled Then
            SetSynchronisedLyricsScrollTimer()
        End If
    End Sub

#End Region

#Region "Plugin Interaction"

    Private Sub MiniLyricsHelperPlugin_LyricsDownloaded([file] As Media.MediaFile)
        ' only reload if the panel is active and the file matches
        If Not isInitialised OrElse Not Visible OrElse activeFile Is Nothing OrElse [file].UniqueIdentifier <> activeFile.UniqueIdentifier Then Exit Sub

        ' refresh and load the new lyrics from plugins
        LoadLyrics()
    End Sub

#End Region

#Region "Context Menus"

    Private lyricsContextMenu As Controls.CustomContextMenuStrip
    Private lyricsFromMenuLabel As ToolStripLabel
    Private nextLyricsMenuItem As Controls.CustomToolStripMenuItem, disableLyrics As Controls.CustomToolStripMenuItem, copyLyricsMenuItem As Controls.CustomToolStripMenuItem, pasteLyricsMenuItem As Controls.CustomToolStripMenuItem
    Private editLyricsMenuItem As Controls.CustomToolStripMenuItem, correctLyricsMenuItem As Controls.CustomToolStripMenuItem, saveLyricsMenuItem As Controls.CustomToolStripMenuItem, googleLyricsMenuItem As Controls.CustomToolStripMenuItem


    Private Sub googleLyricsMenuItem_Click(sender As Object, e As EventArgs)

        ' Builds a web search for the quoted artist and title followed by "lyrics", escaping each
        ' tag value.
        Net.WebClient.OpenLink(New Url("http://www.google.com/search?q=%22" & System.Uri.EscapeDataString(activeFile(Media.TagCode.Artist)) & "%22+%22" & System.Uri.EscapeDataString(activeFile(Media.TagCode.Title)) & "%22+lyrics"), False)
    End Sub

    Private Sub saveLyricsMenuItem_Click(sender As Object, e As EventArgs)
        SaveLyrics(activeFile)
    End Sub

    Private Sub correctLyricsMenuItem_Click(sender As Object, e As EventArgs)
        ' Opens the page the lyrics were downloaded from, so the user can correct them there.
        If lyricsDownloadedFromWeb AndAlso Not cachedLyrics.SourceUrl.IsEmpty Then Net.WebClient.OpenLink(cachedLyrics.SourceUrl, False)
    End Sub

    Private Sub copyLyricsMenuItem_Click(sender As Object, e As EventArgs)
        Try
            ' Clipboard errors are ignored.
            Clipboard.SetText(lyrics)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation with a preview of the clipboard text before saving it as the lyrics of
    ''' the active file.
    ''' </summary>
    Private Sub pasteLyricsMenuItem_Click(sender As Object, e As EventArgs)
        Dim newLyrics As String = Clipboard.GetText()
        If Not String.IsNullOrEmpty(newLyrics) Then
            ' if lyrics are very long, truncate when displaying for pasting
            Dim displayLyrics = newLyrics
            ' The preview is cut at the tenth line feed found after index 0 and followed by "...",
            ' so at most about ten lines are shown.
            Dim lineEnd As Integer = 0
            For i As Integer = 1 To 10
                lineEnd = newLyrics.IndexOf(ControlChars.Lf, lineEnd + 1)
                If lineEnd = -1 Then Exit For
                If i = 10 Then displayLyrics = newLyrics.Substring(0, lineEnd) & "..."
            Next
            If MessageBox.Show(Me, displayLyrics, Localisation.GetTranslation("Main.msg.SLfC", "Save Lyrics from Clipboard"), MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.OK Then
                lyrics = newLyrics
                SaveLyrics(activeFile)
            End If
        End If
    End Sub

    Private Sub nextLyricsMenuItem_Click(sender As Object, e As EventArgs)
        ' Any retrieval in progress is cancelled before a new one starts.
        Media.LyricsManager.NowPlaying.AbortRetrieval()
        If nextLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.DeLyRedo", "Delete Lyrics and Redo Search") Then
            ' Stored lyrics are cleared in the folder file and, through SaveLyrics, at the
            ' configured location before searching again.
            lyrics = ""
            MusicBee.Media.LyricsManager.SaveLyricsToFolderFile(activeFile, lyrics)
            SaveLyrics(activeFile)
        End If

        ' Local lyrics, no result or a result from that one host restart the search after a cache
        ' refresh, beginning after WebHost.None; otherwise the search continues with the providers
        ' after the current host.
        If Not lyricsDownloadedFromWeb OrElse cachedLyrics Is Nothing OrElse cachedLyrics.Host = Media.WebHost.MiniLyrics Then
            MusicBee.Media.LyricsManager.RefreshCachedLyrics(activeFile, Nothing)
            LoadLyrics(False, MusicBee.Media.LyricsManager.GetRemainingProviders(Media.WebHost.None))
        Else
            LoadLyrics(False, MusicBee.Media.LyricsManager.GetRemainingProviders(cachedLyrics.Host))
        End If
    End Sub


    ''' <summary>
    ''' Toggles "no lyrics" for the selected files or for the active file. Marking removes lyrics
    ''' and sets the flag; unmarking clears the flag without rewriting the file.
    ''' </summary>
    Private Sub disableLyrics_Click(sender As Object, e As EventArgs)
        If activeFile Is Nothing OrElse activeFile.url.IsEmpty Then
            If selectedFiles Is Nothing Then Exit Sub
            ' Unchecked means the files are being marked, so a confirmation is asked for once if
            ' any selected file still has lyrics.
            If Not disableLyrics.Checked Then
                For Each file In selectedFiles
                    If file.HasAnyLyrics Then
                        If MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Main.msg.CRelyamahnl", "CONFIRMATION: Remove existing lyrics and mark as having no lyrics?"), MessageBoxButtons.OKCancel, DialogResult.OK) <> DialogResult.Yes Then
                            Exit Sub
                        Else
                            Exit For
                        End If
                    End If
                Next
            End If

            For Each file In selectedFiles
                ' Each file is cloned and edited as a copy before it is passed to SaveFile.
                file = file.Clone
                Dim fileSave As New Media.FileSaveInformation(file, -1, False)
                If Not disableLyrics.Checked Then
                    If file.HasAnyLyrics Then
                        file(Media.TagCode.Lyrics) = ""
                        file(Media.TagCode.SynchronisedLyrics) = ""
                        file.SetHasLyrics(False, False)
                    End If
                    file.IsLyricsSearchDisabled = True
                    Media.FileManager.SaveFile(fileSave, True)
                ElseIf file.IsLyricsSearchDisabled Then

                    ' only update if lyrics disabled flag is set. if lyrics are present, this will force a folder rescan
                    file.IsLyricsSearchDisabled = False
                    ' Only the flag changes, so the audio file itself is not rewritten.
                    fileSave.DisableFileUpdate = True
                    Media.FileManager.SaveFile(fileSave, True)
                End If
            Next
            MusicBeeApplication.OnNotifyFilesUpdated(selectedFiles, Media.TagCode.HasLyrics, False)
        Else

            ' The library copy of the file is fetched by URL and toggled; the new flag is then
            ' copied onto activeFile so the panel reflects it.
            Dim file = Media.FileManager.GetFile(activeFile.Url)
            If Not disableLyrics.Checked AndAlso file.HasAnyLyrics AndAlso MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Main.msg.CRelyamahnl", "CONFIRMATION: Remove existing lyrics and mark as having no lyrics?"), MessageBoxButtons.OKCancel, DialogResult.OK) <> DialogResult.Yes Then
                Exit Sub
            End If

            file = file.Clone
            Dim fileSave As New Media.FileSaveInformation(file, -1, False)
            ' Lyrics are removed only when turning the flag on for a file that has them; otherwise
            ' only the flag is saved.
            If file.HasAnyLyrics AndAlso Not file.IsLyricsSearchDisabled Then
                file(Media.TagCode.Lyrics) = ""
                file(Media.TagCode.SynchronisedLyrics) = ""
                file.SetHasLyrics(False, False)
            Else
                fileSave.DisableFileUpdate = True
            End If
            file.IsLyricsSearchDisabled = Not file.IsLyricsSearchDisabled
            Media.FileManager.SaveFile(fileSave, True)
            activeFile.IsLyricsSearchDisabled = file.IsLyricsSearchDisabled

            MusicBeeApplication.OnNotifyFilesUpdated(New Media.MediaFile() {file}, Media.TagCode.HasLyrics, False)

        End If
        ' Reloading shows the Disabled status or starts a search, depending on the new flag.
        LoadLyrics()

    End Sub

    Private Sub refreshLyricsMenuItem_Click(sender As Object, e As EventArgs)
        MusicBee.Media.LyricsManager.RefreshCachedLyrics(activeFile, Nothing)
        LoadLyrics()
    End Sub

    Private Sub editLyricsMenuItem_Click(sender As Object, e As EventArgs)
        If activeFile Is Nothing Then
            MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Utel-nfia", "Unable to edit lyrics - no file is active"))
        Else
            EditLyrics()
        End If
    End Sub

#End Region

#Region "Edit Lyrics"

    ''' <summary>
    ''' Overlays a multi-line text box on the panel, creating it and its context menu on first use,
    ''' and fills it with the current lyrics. Global shortcuts are switched off so typing does not
    ''' trigger them; CloseLyricsEditBox switches them back on.
    ''' </summary>
    Private Sub EditLyrics()
        isEditMode = True

        ' create edit box
        If lyricsEditBox Is Nothing Then
            lyricsEditBox = New Controls.TextBox
            lyricsEditBox.Bounds = Me.Bounds
            lyricsEditBox.ShowBorders = False
            lyricsEditBox.MultiLine = True

            lyricsEditBox.Colors = Me.Colors
            lyricsEditBox.ScrollBarColors = Me.ScrollBarColors

            lyricsEditBox.Initialise()

            ' The box is added to the parent, not to this panel, so it can cover the panel and has
            ' to follow its bounds.
            Me.Parent.Controls.Add(lyricsEditBox)

            AddHandler lyricsEditBox.KeyDown, AddressOf lyricsEditBox_KeyDown

            saveEditLyricsMenuItem = New Controls.CustomToolStripMenuItem("", AddressOf lyricsEditBoxContextMenu_SaveLyrics)

            lyricsEditBoxContextMenu = New Controls.CustomContextMenuStrip
            lyricsEditBoxContextMenu.Items.AddRange(New ToolStripItem() {New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.CaEd", "Cancel Edit"), AddressOf lyricsEditBoxContextMenu_CancelLyrics), saveEditLyricsMenuItem})
            lyricsEditBox.ContextMenuStrip = lyricsEditBoxContextMenu
        Else
            lyricsEditBox.Bounds = Me.Bounds
            lyricsEditBox.Visible = True
        End If

        ' normalise line breaks to the OS-dependent line break
        lyricsEditBox.Text = lyrics.Replace(vbCrLf, vbLf).Replace(vbLf, Environment.NewLine)
        ' The caret starts at the top with nothing selected.
        lyricsEditBox.Select(0, 0)

        lyricsEditBox.BringToFront()

        lyricsEditBox.Focus()

        If MusicBee.Settings.TaggingSettings.Lyrics.SaveToLocation = LyricsLocations.EmbedInFile Then
            saveEditLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.SLiMF", "Save Lyrics into Music File")
        Else
            saveEditLyricsMenuItem.Text = Localisation.GetTranslation("Main.menu.SLtEF", "Save Lyrics to External File")
        End If

        KeyboardHandler.Enabled = False
        RaiseEvent BeforeEdit(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Writes lyrics to the configured location, updates the file's has-lyrics flags, saves it,
    ''' redisplays and notifies listeners. Errors are logged and shown in a dialog on the UI thread,
    ''' or in the status bar otherwise.
    ''' </summary>
    Private Sub SaveLyrics([file] As Media.MediaFile)

        If file Is Nothing Then
            MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Utsl-nfip", "Unable to save lyrics - no file is playing"))
            Return
        End If

        ' Files on storage that is not writeable are skipped silently.
        If Not file.Storage.IsWriteable Then Exit Sub
        Try
            Media.FileManager.RefreshFile([file])
            ' True only when the file already holds both kinds of lyrics; in that case the kind
            ' not being written is kept.
            Dim hasSynchedLyrics As Boolean = [file].HasSynchedLyrics AndAlso [file].HasUnsynchedLyrics
            Dim newHasSynchedLyrics As Boolean = False
            Dim newHasUnsynchedLyrics As Boolean = False
            ' Empty text leaves both new flags False, which clears the file's lyrics state.
            If lyrics.Length > 0 Then
                If Media.Lyrics.IsSynchronisedLyrics(lyrics) Then
                    newHasSynchedLyrics = True
                Else
                    newHasUnsynchedLyrics = True
                End If
            End If

            [file] = [file].Clone
            Dim fileSave As New Media.FileSaveInformation([file], -1, False)
            Select Case MusicBee.Settings.TaggingSettings.Lyrics.SaveToLocation
                Case LyricsLocations.EmbedInFile
                    ' Unless the tag format is ID3 and the text is synchronised, the text goes to
                    ' the Lyrics tag and the synchronised tag is cleared, or kept when the file
                    ' had both. ID3 with synchronised text is written to the synchronised tag
                    ' instead.
                    If Media.File.GetTagFormatFromUrl([file].Url) <> Media.FileTagFormats.Id3 OrElse Not newHasSynchedLyrics Then
                        [file](Media.TagCode.Lyrics) = lyrics
                        If hasSynchedLyrics Then
                            newHasSynchedLyrics = True
                        Else
                            [file](Media.TagCode.SynchronisedLyrics) = ""
                        End If
                    Else
                        If hasSynchedLyrics Then
                            newHasUnsynchedLyrics = True
                        Else
                            [file](Media.TagCode.Lyrics) = ""
                        End If
                        [file](Media.TagCode.SynchronisedLyrics) = lyrics
                    End If
                    cachedLyrics = New Media.LyricsInformation(Media.WebHost.None, lyrics)
                Case LyricsLocations.FolderFile
                    ' Lyrics saved to a folder file are removed from the tags; only the library
                    ' record is updated, not the audio file.
                    fileSave.DisableFileUpdate = True
                    Media.LyricsManager.SaveLyricsToFolderFile([file], lyrics)
                    [file].RemoveLyrics()
                    cachedLyrics = New Media.LyricsInformation(Media.WebHost.Local, lyrics)
            End Select
            [file].SetHasLyrics(newHasUnsynchedLyrics, newHasSynchedLyrics)

            Media.FileManager.SaveFile(fileSave, True)
            ' Redisplays the saved text straight away and marks it as not from the web, so it is
            ' not auto-saved again.
            LoadLyricsCompleted([file], cachedLyrics, False)
            MusicBeeApplication.Invoke(Sub() MusicBeeApplication.OnNotifyFilesUpdated(New Media.MediaFile() {[file]}, Media.TagCode.HasLyrics, False))
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            Dim msg = Localisation.GetTranslation("Main.msg.Utstl", "Unable to save the lyrics:") & " " & ex.Message
            If Not MusicBeeApplication.InvokeRequired Then
                MusicBee.Controls.ConfirmationDialog.ShowError(msg)
            Else
                MusicBeeMain.StatusActivityText = msg
            End If
        End Try
    End Sub

    Private Sub lyricsEditBox_KeyDown(sender As Object, e As KeyEventArgs)

        ' get the key combination for the command to edit the lyrics
        Dim editLyricsKey As Keys = KeyboardHandler.GetKey(ApplicationCommand.EditTimestamp)
        Dim playPauseKey As Keys = KeyboardHandler.GetKey(ApplicationCommand.PlaybackPlayPause)
        ' A play/pause key without modifiers is ignored here so that key still types text into the
        ' box.
        If (playPauseKey And Keys.Modifiers) = 0 Then playPauseKey = Keys.None

        Select Case e.KeyData
            Case Keys.Escape
                ' cancel edit
                CloseLyricsEditBox()

            Case playPauseKey
                ' play/pause
                Media.PlayManager.PlayPause(False)

            ' Ctrl+T, or the configured timestamp key, stamps the current line with the playing
            ' position and moves to the next non-empty line, which lets the user tap through a
            ' song line by line.
            Case Keys.Control Or Keys.T, editLyricsKey
                ' insert the current playing position as a timestamp
                Dim currentIndex As Integer = lyricsEditBox.SelectionStart
                Dim newLyrics As String = lyricsEditBox.Text

                ' Works only while the active file is playing and the caret is before the end of
                ' the text.
                If (e.Control OrElse e.KeyCode = editLyricsKey) AndAlso activeFile IsNot Nothing AndAlso Media.Player.IsFilePlaying(activeFile, False) AndAlso currentIndex < newLyrics.Length Then
                    e.SuppressKeyPress = True
                    e.Handled = True

                    ' find the beginning of the current line
                    Dim beginningOfLine As Integer = If(newLyrics.Chars(currentIndex) = ControlChars.Cr, If(currentIndex = 0, 0, newLyrics.LastIndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, currentIndex - 1) + 1), newLyrics.LastIndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, currentIndex) + 1)

                    ' The line start is found by searching back from the caret, or from the
                    ' character before it when the caret sits on a carriage return: in "ab\r\ncd"
                    ' a caret at 4 gives 4 and a caret at 2 gives 0.
                    If beginningOfLine < newLyrics.Length Then

                        ' if there is a timestamp in this line, identify the end of it
                        Dim endOfTimestamp As Integer
                        ' An existing leading "[...]" on the same line is treated as a timestamp
                        ' and replaced; an unclosed bracket leaves the line as it is.
                        If newLyrics.Chars(beginningOfLine) <> "["c Then
                            endOfTimestamp = beginningOfLine
                        Else
                            endOfTimestamp = newLyrics.IndexOfAny(New Char() {"]"c, ControlChars.Cr, ControlChars.Lf}, beginningOfLine)
                            If endOfTimestamp = -1 OrElse newLyrics.Chars(endOfTimestamp) <> "]"c Then
                                endOfTimestamp = beginningOfLine
                            End If
                        End If

                        ' remove the existing timestamp, if any
                        If endOfTimestamp > beginningOfLine Then
                            newLyrics = newLyrics.Remove(beginningOfLine, endOfTimestamp - beginningOfLine + 1)
                        End If

                        ' insert the new timestamp into the text
                        newLyrics = newLyrics.Insert(beginningOfLine, "[" & Media.Player.Position.ToString(TimeFormatFlags.PadTo2Digits) & "]")

                        ' record the current first visible line
                        Dim firstVisibleLine As Integer = lyricsEditBox.FirstLineNumber

                        ' Replacing the text resets the view, so the first visible line recorded
                        ' above is restored afterwards.
                        lyricsEditBox.Text = newLyrics

                        ' find the beginning of the next line
                        Do
                            ' Steps past the line break, counting a carriage return as a
                            ' two-character break, and repeats while the next character is another
                            ' break, so blank lines are skipped; the end of the text stops it.
                            beginningOfLine = newLyrics.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, beginningOfLine)
                            If beginningOfLine = -1 Then
                                beginningOfLine = newLyrics.Length
                                Exit Do
                            ElseIf newLyrics.Chars(beginningOfLine) = ControlChars.Lf Then
                                beginningOfLine += 1
                            Else
                                beginningOfLine += 2
                            End If
                            If beginningOfLine >= newLyrics.Length Then
                                beginningOfLine = newLyrics.Length
                                Exit Do
                            End If
                        Loop While newLyrics.Chars(beginningOfLine) = ControlChars.Cr OrElse newLyrics.Chars(beginningOfLine) = ControlChars.Lf

                        ' move the cursor to the beginning of the next line
                        lyricsEditBox.SelectionStart = beginningOfLine

                        lyricsEditBox.ScrollToLine(firstVisibleLine)
                    End If

                End If

        End Select

    End Sub

    Private lyricsEditBoxContextMenu As Controls.CustomContextMenuStrip
    Private saveEditLyricsMenuItem As Controls.CustomToolStripMenuItem

    Private Sub lyricsEditBoxContextMenu_CancelLyrics(sender As Object, e As EventArgs)
        CloseLyricsEditBox()
    End Sub

    Private Sub lyricsEditBoxContextMenu_SaveLyrics(sender As Object, e As EventArgs)
        Save()
    End Sub

    ''' <summary>
    ''' Leaves edit mode without saving: shortcuts come back on, the text is cleared, the box is
    ''' hidden, focus returns to the panel and AfterEdit is raised.
    ''' </summary>
    Private Sub CloseLyricsEditBox()
        isEditMode = False
        KeyboardHandler.Enabled = True
        lyricsEditBox.Text = ""
        lyricsEditBox.Visible = False

        Me.Focus()
        RaiseEvent AfterEdit(Me, EventArgs.Empty)
        Me.Invalidate()
    End Sub

#End Region

End Class
