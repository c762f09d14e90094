' Shows a biography of the artist of the playing track, or of a single selected track, in a
' scrolling panel that paints either the text or a status message. Player events and the
' track-source interface feed SetPlayingFile or SetSelectedFiles, which record the active file and
' mark the cached biography invalid. LoadArtistBiography then fetches text through the now-playing
' biography service or on a background task. LoadBiographyCompleted stores and measures that text,
' then updates the status and scroll height on the UI thread. loadStatus, artistBio and
' artistBioHeight are shared by loading, measuring and OnPaint, and SetStatus resets them
' together.
Imports System.Threading

Class ArtistBioPanel
    Inherits MusicBee.Controls.Panel
    Implements IConfigurableTrackSourcePanel

    ''' <summary>
    ''' Raised with Loading when a web search starts, and with the final status once a lookup
    ''' completes.
    ''' </summary>
    Event LoadStatusChanged(ByVal status As PanelLoadStatus)

#Region "Fields"
    ' Configuration 
    Public Settings As LyricsPanelSettings

    ' Appearance
    Public BackgroundMask As Color
    Public ShowLoadingMessage As Boolean = True

    ' Internal

    Private suppressLoad As Boolean = False
    ''' <summary>
    ''' The file whose artist the panel shows; loads read it again after their lookup, so a result
    ''' is applied only while this still refers to the same file.
    ''' </summary>
    Private activeFile As Media.MediaFile = Media.Player.CurrentMedia
    Private selectedFiles As List(Of Media.MediaFile)

    Private loadStatus As PanelLoadStatus = PanelLoadStatus.Loading
    ''' <summary>
    ''' The search artist of the last playing file taken, so later tracks by the same artist do not
    ''' trigger another load.
    ''' </summary>
    Private lastCachedArtist As String
    ''' <summary>
    ''' False means the shown biography no longer matches activeFile; ReactivatePanel reloads only
    ''' in that case, and RefitControls measures only when it is True.
    ''' </summary>
    Private cachedBioValid As Boolean
    Private cachedBio As Media.ItemMetadata = Nothing

    Private artistBio As String
    ''' <summary>
    ''' Pixel height of the measured biography text; it is used both as the scroll height and as the
    ''' height of the text rectangle in OnPaint.
    ''' </summary>
    Private artistBioHeight As Integer
    Private artistBioResizeThread As System.Threading.Thread


#End Region

#Region "Lifetime"
    Sub New()
        MyBase.New(ControlClassId.ArtistBiography)

        ' Controls
        Me.Colors = MusicBee.Settings.CurrentTheme.Colors.LyricsPanel.Body
        Me.ScrollBarColors = MusicBee.Settings.CurrentTheme.Colors.LyricsPanel.ScrollBar
        Me.AutoHideScrollBars = True
        Me.ScrollBars = ScrollBars.Vertical
        Me.ShowBorders = False
        Me.Margin = New Padding(Display.DpiScaledPx(1), 0, 0, 0)
        Me.Font = Fonts.Default
        Me.TabStop = False
        Me.smallIncrement = Display.DefaultFontHeight

        ' These handlers are on PlayManager rather than on this control, so Dispose must remove
        ' them to stop them reaching a disposed panel.
        AddHandler Media.PlayManager.Ready, AddressOf PlayManager_Ready
        AddHandler Media.PlayManager.StreamMetadataChanged, AddressOf PlayManager_PlayStarted
        AddHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_PlayStarted
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler Media.PlayManager.Ready, AddressOf PlayManager_Ready
        RemoveHandler Media.PlayManager.StreamMetadataChanged, AddressOf PlayManager_PlayStarted
        RemoveHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_PlayStarted
        Abort()
        ' Only the enlarged font is created and owned here; Fonts.Default is shared, so it is
        ' never disposed.
        If fontPlusOne IsNot Nothing Then fontPlusOne.Dispose()

        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnCreateControl()
        ' Loads nothing until the application is displayed.
        If MusicBeeApplication.State <> ApplicationState.Displayed Then Exit Sub
        SetPlayingFile(Media.Player.CurrentMedia)
    End Sub
#End Region

#Region "State"
    Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)
        ' Initialises on the first configuration call, before the base class applies it.
        If Not Me.isInitialised Then Initialise()

        MyBase.UpdateConfiguration(reset)
    End Sub

    Property SuppressLoadFile() As Boolean
        Get
            Return Me.suppressLoad
        End Get
        Set(ByVal value As Boolean)
            ' Setting the same value does nothing. Changing it to False loads at once, so loads
            ' skipped while it was suppressed are caught up.
            If value = Me.suppressLoad Then Exit Property

            Me.suppressLoad = value
            If Not suppressLoad Then LoadArtistBiography()
        End Set
    End Property

    Private fontPlusOne As Font
    Sub SetEnlargedFont(ByVal enlarge As Boolean)
        If enlarge = False Then
            Me.Font = Fonts.Default
        Else
            ' Created once and reused. It is 0.75pt larger at 100% scaling, so a 9pt default
            ' becomes 9.75pt, and 10.5pt at a DPI scale of 2.
            If fontPlusOne Is Nothing Then fontPlusOne = New Font(Fonts.Default.FontFamily, Fonts.Default.SizeInPoints + 0.75F * Display.DpiScale)
            Me.Font = fontPlusOne
        End If
    End Sub

    Private Sub Abort()
        ' Stops any text measurement still running, so only one resize thread ever writes
        ' artistBioHeight.
        If Me.artistBioResizeThread IsNot Nothing AndAlso Me.artistBioResizeThread.IsAlive Then
            Me.artistBioResizeThread.Abort()
        End If
        Me.artistBioResizeThread = Nothing
    End Sub

    Overridable Property TrackDisplaySource() As TrackDisplaySource Implements IConfigurableTrackSourcePanel.TrackDisplaySource
        Get
            ' Always reports PlayingTracks here. The setter sends any other value to
            ' SetSelectedFiles with Nothing and re-applies the current media for PlayingTracks.
            Return MusicBee.TrackDisplaySource.PlayingTracks
        End Get
        Set(value As TrackDisplaySource)
            If value <> TrackDisplaySource.PlayingTracks Then
                SetSelectedFiles(Nothing)
            Else
                SetPlayingFile(Media.Player.CurrentMedia)
            End If
        End Set
    End Property

#End Region

#Region "Methods: Media Model Links"

    Public Overloads Sub SetBackgroundImage(ByVal image As Win32.SynchronisedGdiBitmap, Optional ByVal sourceLocation As Point = Nothing)
        ' A SliderAlpha of 0 is treated as 200. The overlay colour takes that alpha with the
        ' theme's foreground colour.
        MyBase.SetBackgroundImage(image, sourceLocation, Color.FromArgb(If(Settings.SliderAlpha = 0, 200, Settings.SliderAlpha), Colors.Default.ForeColor))
    End Sub

    Private Sub PlayManager_Ready()
        ' Once the player is ready, the panel loads from the playing file or from the current
        ' selection, depending on the track source.
        If TrackDisplaySource <> TrackDisplaySource.SelectedTracks Then
            SetPlayingFile(Media.Player.CurrentMedia)
        Else
            selectedFiles = MusicBeeMain.GetFiles(FileSelectMode.SelectedFiles)
            SetSelectedFiles(selectedFiles)
        End If
    End Sub

   Private Sub PlayManager_PlayStarted(ByVal file As Media.MediaFile) ' handles StreamMetadataChanged
        ' Because SetPlayingFile compares search artists, a stream metadata change that keeps the
        ' same artist does not reload.
        SetPlayingFile(file)
    End Sub

#End Region

#Region "Methods: Sizing & Scrolling"

    Protected Overloads Overrides Sub OnLayoutSizeChanged()
        MyBase.OnLayoutSizeChanged()

        ' Before initialisation there is no configuration to measure against, so only the base
        ' layout runs.
        If Not isInitialised Then Exit Sub
        RefitControls()
    End Sub

    Private Sub RefitControls()
        If Not Me.cachedBioValid Then Exit Sub

        Abort()
        ' An empty biography is cheap to measure, so it is measured synchronously and the scroll
        ' state is reset without starting a thread.
        If String.IsNullOrEmpty(Me.artistBio) Then
            CalculateBioTextSize()
            AutoScrollHeight = 0
            VerticalScrollPosition = 0
            Exit Sub
        End If

        ' we're recalculating the height on a thread because long string measuring calls can block for 1-3s
        Me.artistBioResizeThread = New Thread(AddressOf RecalculateArtistBioSize)
        Me.artistBioResizeThread.IsBackground = True
        Me.artistBioResizeThread.Start()
    End Sub
    Private Sub RecalculateArtistBioSize()
        Try
            ' The empty Catch swallows any failure, including the one raised when Abort stops this
            ' thread partway through measuring.
            CalculateBioTextSize()

            ' Only the scroll height and repaint are marshalled back to the UI thread; the
            ' measuring itself stays on this thread.
            MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                             AutoScrollHeight = Me.artistBioHeight
                                                             Invalidate()
                                                         End Sub))
        Catch
        End Try
    End Sub
    Private Sub CalculateBioTextSize()
        ' Text width is the control width minus the scroll bar, margins and 6 scaled pixels. The
        ' system width is used for a left-aligned bar and the app setting otherwise. For example,
        ' 300 - 17 - 1 - 6 gives 276.
        Dim w As Integer = Width - If(ScrollBarAlignment = System.Windows.Forms.HorizontalAlignment.Left, System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, MusicBee.Settings.GuiSettings.VerticalScrollBarWidth) - Margin.Horizontal - Display.DpiScaledPx(6)
        Using g As Graphics = CreateGraphics()
            ' Adds 5 scaled pixels above and below the wrapped text, so a measured height of 400
            ' becomes 410 at 100% scaling.
            Me.artistBioHeight = TextRendering.MeasureText(g, artistBio, Me.Font, New Size(w, 0), TextPaddingStyle.Standard, TextTrimStyle.WordBreak).Height + Display.DpiScaledPx(5) * 2
        End Using
    End Sub

#End Region

#Region "Methods: Media Model Links"
    Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
        MyBase.OnVisibleChanged(e)
        If Me.Visible Then ReactivatePanel()
    End Sub

    Sub ReactivatePanel(Optional ByVal forceReload As Boolean = False)
        If Not Me.isInitialised Then Exit Sub
        ' Uses And rather than AndAlso, so both tests are evaluated. A hidden panel stays stale
        ' unless forceReload is set.
        If Not Me.Visible And Not forceReload Then Exit Sub

        If Not Me.cachedBioValid Then LoadArtistBiography(forceReload)
    End Sub

    Protected Sub SetPlayingFile(ByVal file As Media.MediaFile)
        Dim searchArtist As String = If(file Is Nothing, Nothing, file.GetSearchArtist())

        ' Leaves activeFile untouched when the artist is unchanged, and also for a Nothing file
        ' while lastCachedArtist is already Nothing.
        If TrackDisplaySource <> TrackDisplaySource.PlayingTracks OrElse searchArtist = Me.lastCachedArtist Then Exit Sub

        Me.activeFile = file
        Me.lastCachedArtist = searchArtist
        Me.cachedBioValid = False

        ' When the panel is hidden, only the cache is invalidated; OnVisibleChanged loads it later
        ' through ReactivatePanel.
        If Me.isInitialised AndAlso Me.Visible Then LoadArtistBiography()
    End Sub
    Private Sub IConfigurableTrackSourcePanel_SetPlayingFile(ByVal file As Media.MediaFile) Implements IConfigurableTrackSourcePanel.SetPlayingFile
        SetPlayingFile(file)
    End Sub
    Protected Sub SetSelectedFiles(ByVal selectedFiles As List(Of Media.MediaFile))
        If Me.TrackDisplaySource <> TrackDisplaySource.SelectedTracks Then Exit Sub
        ' Clearing the cached artist ensures a later switch back to playing tracks reloads even
        ' when the artist is the same.
        Me.lastCachedArtist = Nothing
        Me.cachedBioValid = False

        ' Only a selection of exactly one file is shown. An empty, multiple or Nothing selection
        ' leaves no file, which paints as "No track selected".
        Me.activeFile = If(selectedFiles Is Nothing OrElse selectedFiles.Count <> 1, Nothing, selectedFiles(0))
        Me.selectedFiles = selectedFiles
        If Me.isInitialised AndAlso Me.Visible Then LoadArtistBiography()
    End Sub

    Private Sub IConfigurableTrackSourcePanel_SetSelectedFiles(ByVal selectedFiles As List(Of Media.MediaFile)) Implements IConfigurableTrackSourcePanel.SetSelectedFiles
        SetSelectedFiles(selectedFiles)
    End Sub

#End Region

#Region "Methods: Media Model Links"

    Private Sub LoadArtistBiography(Optional ByVal forceReload As Boolean = False)
        ' forceReload also bypasses SuppressLoadFile, in addition to visibility.
        If Not forceReload AndAlso SuppressLoadFile Then Exit Sub

        ' A local copy is taken so the background lookup keeps its own file, and its identity can
        ' later be compared with the field.
        Dim activeFile As Media.MediaFile = Me.activeFile
        ' Marked valid before the lookup finishes, so ReactivatePanel does not start a second load
        ' while one is pending.
        Me.cachedBioValid = True

        If activeFile Is Nothing Then
            SetStatus(PanelLoadStatus.NoFile)
            LoadBiographyCompleted(Nothing, Nothing, False)

        ElseIf TrackDisplaySource = MusicBee.TrackDisplaySource.PlayingTracks Then
            SetStatus(PanelLoadStatus.Loading)
            ' The first callback only reports Loading when a web search begins; the second
            ' delivers the result.
            Media.ArtistManager.Biography.NowPlaying.RetrieveBiography(AddressOf LoadBiographyWebSearch, AddressOf LoadBiographyCompleted)

        ElseIf activeFile(Media.TagCode.Artist).Length = 0 Then
            ' A file with no artist tag cannot be searched. This status persists in loadStatus, so
            ' LoadBiographyCompleted keeps NotFoundCantSearch.
            SetStatus(PanelLoadStatus.NotFoundCantSearch)
            LoadBiographyCompleted(activeFile, Nothing, False)

        Else
            ' The lookup runs off the UI thread; its result is applied on the UI thread, only while
            ' its file is still the active one.
            Task.Factory.StartNew(Sub()
                                      Dim bioInfo As New Media.ItemMetadata
                                      bioInfo.WikiText = Media.ArtistManager.Biography.RetrieveText(activeFile.GetSearchArtist(), False)
                                      MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                                                       If activeFile Is Me.activeFile Then
                                                                                           ' Stops any resize measurement for the previous
                                                                                           ' biography before the new text is stored and
                                                                                           ' measured.
                                                                                           Abort()
                                                                                           LoadBiographyCompleted(activeFile, bioInfo, False)
                                                                                       End If
                                                                                   End Sub))
                                  End Sub)
        End If

        Invalidate()
    End Sub

    Private Sub LoadBiographyWebSearch()
        RaiseEvent LoadStatusChanged(PanelLoadStatus.Loading)
    End Sub

    Private Sub LoadBiographyCompleted(ByVal file As Media.MediaFile, ByVal bioInfo As Media.ItemMetadata, ByVal bioDownloadedFromWeb As Boolean)
        ' Callbacks can arrive after the panel closed, so a disposed panel ignores them.
        If IsDisposed Then Exit Sub
        Me.cachedBio = bioInfo
        Me.artistBio = If(bioInfo Is Nothing, Nothing, bioInfo.WikiText)

        ' Measures on the calling thread before switching to the UI thread, so artistBioHeight is
        ' ready when the scroll height is set.
        CalculateBioTextSize()
        Me.cachedBioValid = True

        MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                         Try
                                                             Cursor = Cursors.Default
                                                             If file Is Nothing Then
                                                                 SetStatus(PanelLoadStatus.NoFile)

                                                             ElseIf String.IsNullOrEmpty(Me.artistBio) Then
                                                                 ' An empty result counts as NotFound only when the
                                                                 ' file has an artist and the load did not already
                                                                 ' settle on NotFoundCantSearch.
                                                                 If file.TagHasValue(Media.TagCode.Artist) AndAlso loadStatus <> PanelLoadStatus.NotFoundCantSearch Then
                                                                     SetStatus(PanelLoadStatus.NotFound)
                                                                 Else
                                                                     SetStatus(PanelLoadStatus.NotFoundCantSearch)
                                                                 End If
                                                                 RaiseEvent LoadStatusChanged(Me.loadStatus)

                                                             Else
                                                                 ' Sets the status directly rather than through
                                                                 ' SetStatus, which would clear artistBio and reset
                                                                 ' the measured height.
                                                                 Me.loadStatus = PanelLoadStatus.Found
                                                                 RaiseEvent LoadStatusChanged(Me.loadStatus)
                                                                 AutoScrollHeight = Me.artistBioHeight
                                                             End If

                                                         Catch ex As Exception
                                                         End Try

                                                         Invalidate()
                                                     End Sub))
    End Sub

    Private Sub SetStatus(ByVal status As PanelLoadStatus)
        ' Resets scrolling and the cached text so that OnPaint shows only the status message, in a
        ' rectangle one default line tall.
        VerticalScrollPosition = 0
        AutoScrollHeight = 0
        cachedBio = Nothing
        artistBio = ""
        Me.artistBioHeight = Display.DefaultFontHeight
        Me.loadStatus = status
        Cursor = If(status = PanelLoadStatus.Loading, Cursors.WaitCursor, Cursors.Default)
    End Sub

#End Region

#Region "Methods: Painting"

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim paintMethod As Win32.BitmapGraphicHandler = Sub(ByVal g As Graphics)

                                                            Try
                                                                Dim foreColor As Color = Colors.Default.ForeColor
                                                                Dim backColor As Color = Colors.Default.BackColor

                                                                If Me.backgroundImage Is Nothing Then
                                                                    Colors.Default.FillRectangle(g, e.ClipRectangle)
                                                                Else
                                                                    Dim region As Rectangle = Rectangle.Intersect(ClientRectangle, e.ClipRectangle)
                                                                    ' When a left-aligned vertical scroll bar is
                                                                    ' showing, the image source is shifted by the bar's
                                                                    ' width so the image stays aligned with the text
                                                                    ' area.
                                                                    Me.backgroundImage.Render(g, region, New Point(region.X + If(ScrollBarAlignment = System.Windows.Forms.HorizontalAlignment.Left AndAlso Me(ScrollOrientation.VerticalScroll), Me.backgroundImageSourceLocation.X + System.Windows.Forms.SystemInformation.VerticalScrollBarWidth, Me.backgroundImageSourceLocation.X), region.Y + Me.backgroundImageSourceLocation.Y))

                                                                    If Not BackgroundMask.IsEmpty Then
                                                                        ' The mask is blended gamma-corrected, then the
                                                                        ' setting is restored so later drawing on the same
                                                                        ' Graphics is unaffected.
                                                                        g.CompositingQuality = Drawing2D.CompositingQuality.GammaCorrected
                                                                        Using b As New SolidBrush(Me.BackgroundMask)
                                                                            g.FillRectangle(b, region)
                                                                        End Using
                                                                        g.CompositingQuality = Drawing2D.CompositingQuality.AssumeLinear
                                                                    End If
                                                                End If

                                                                ' With status messages disabled, only the background
                                                                ' is painted until a biography is found.
                                                                If Settings.DisableStatusMessage AndAlso Me.loadStatus <> PanelLoadStatus.Found Then Exit Sub

                                                                ' The shadow is drawn only over a background image.
                                                                Dim textShadowWeight As Double = If(Me.backgroundImage Is Nothing, 0, Settings.TextShadowWeight)
                                                                Dim message As String = ""
                                                                ' The rectangle moves up by the scroll position, so
                                                                ' scrolling shifts the whole biography rather than
                                                                ' clipping it.
                                                                Dim r As New Rectangle(Margin.Left + Display.DpiScaledPx(3), Margin.Top + Display.DpiScaledPx(3) - Me.VerticalScrollPosition, ClientSize.Width - Margin.Horizontal - Display.DpiScaledPx(6), Me.artistBioHeight)
                                                                Select Case Me.loadStatus
                                                                    Case PanelLoadStatus.NoFile
                                                                        ' NoFile is silent for playing tracks and says "No
                                                                        ' track selected" otherwise.
                                                                        message = If(TrackDisplaySource = MusicBee.TrackDisplaySource.PlayingTracks, "", Localisation.GetTranslation("Main.msg.Notrse", "No track selected"))
                                                                    Case PanelLoadStatus.Loading
                                                                        If ShowLoadingMessage Then message = Localisation.GetTranslation("pDir.msg.Loading", "Loading...")
                                                                    Case PanelLoadStatus.NotFound, PanelLoadStatus.NotFoundCantSearch
                                                                        message = Localisation.GetTranslation("Main.msg.Abanaatt", "No artist biography")
                                                                    Case Else
                                                                        message = Me.artistBio
                                                                End Select


                                                                TextRendering.DrawTextWithShadow(g, message, Me.Font, r, foreColor, backColor, TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak, textShadowWeight, Settings.OverlayOpactity, 100)

                                                            Catch ex As Exception
                                                            End Try

                                                        End Sub

        ' paintMethod draws into the Graphics it receives; Render is given it together with the
        ' client and clip rectangles.
        Win32.drawingBuffer.Render(e.Graphics, paintMethod, ClientRectangle, e.ClipRectangle)
    End Sub
#End Region

#Region "Methods: Mouse Samples"

    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Scales the wheel delta by the default font height, so a 120 notch with a 15-pixel line
        ' becomes 1800 before the base handler sees it.
        MyBase.OnMouseWheel(New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta * Display.DefaultFontHeight))
    End Sub

    Protected Overrides Sub OnScroll(ByVal e As MusicBee.Controls.PanelScrollEventArgs)
        ' The text position depends on VerticalScrollPosition, so any scroll repaints the whole
        ' client area.
        Invalidate(ClientRectangle)
    End Sub


#End Region

End Class
