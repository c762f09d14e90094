' Shows a biography for the artist or composer of the playing or selected track in a scrollable
' panel, with in-place editing, copy and paste. Queue events feed ApplyBiography and selection
' changes feed ApplySelection; both record the file in _currentBiography and clear _isLoaded.
' LoadBiography then picks a source: the fetcher, a background lookup, or an empty state. Each
' branch hands its text to ApplyResult, directly, after the lookup, or as the fetcher's callback,
' and ApplyResult stores it, runs MeasureLines and raises StateChanged on the UI thread. OnPaint
' uses the per-line offsets and heights from MeasureLines to draw only visible lines. Loading
' needs _isSuppressed set and the panel enabled, and SetLoadSuppressed can hold it back until
' cleared.
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports MusicBee.Media

#Region "BiographyPanel"
Friend Class BiographyPanel
    Inherits ScrollHost
    Implements IPanelState

    ''' <summary>
    ''' Raised with the status after a result is applied, and with Loading when the fetcher reports
    ''' it has started.
    ''' </summary>
    Public Event StateChanged As StateChangedHandler
    Public Track As bdj
    Public OverlayColor As Color
    ''' <summary>
    ''' When False, the Loading state paints an empty string instead of Localiser.LoadingText.
    ''' </summary>
    Public ShowPlaceholder As Boolean = True
    ''' <summary>
    ''' Name the biography is looked up and edited under. It is the primary artist key, or the first
    ''' part of the composer tag when Track.xno is TagCode.Composer, and empty when there is no
    ''' file.
    ''' </summary>
    Public LookupName As String = ""
    ''' <summary>
    ''' While True, LoadBiography does nothing unless it is called with forceLoad.
    ''' </summary>
    Private _loadSuppressed As Boolean = False
    ''' <summary>
    ''' The file whose biography is shown. It is Nothing when nothing is playing, or when a
    ''' selection is not exactly one file.
    ''' </summary>
    Protected _currentBiography As MediaFile = PlaybackService.ajhh()
    Private _currentStatus As LyricsState = LyricsState.Loading
    ''' <summary>
    ''' Artist key last applied in NowPlaying mode; ApplyBiography skips reloading while the key is
    ''' unchanged.
    ''' </summary>
    Private _currentArtistKey As String
    ''' <summary>
    ''' Set as soon as a load starts and cleared when the file changes, so LoadIfVisible starts one
    ''' load per file.
    ''' </summary>
    Private _isLoaded As Boolean
    Private _bioData As String
    ''' <summary>
    ''' Parsed lines, each with an Offset (its top within the content) and a Line (its height),
    ''' written by MeasureLines and read by OnPaint.
    ''' </summary>
    Private _lines As TextEntry()
    ''' <summary>
    ''' Total content height in pixels, used as the vertical scroll range.
    ''' </summary>
    Private _textHeight As Integer
    Private _scrollThread As Thread
    ''' <summary>
    ''' Name captured when editing or pasting starts, so a track change during the edit does not
    ''' redirect the save.
    ''' </summary>
    Private bioName As String
    Private _biographyFont As Font
    Private _commentForm As TextBoxControl
    Private _contextMenu As PlacedContextMenu
    Private copy As ScreenAwareMenuItem
    Private paste As ScreenAwareMenuItem
    Private edit As ScreenAwareMenuItem
    Private goToGoogleMenuItem As ScreenAwareMenuItem
    Private editContextMenu As PlacedContextMenu
    Private save As ScreenAwareMenuItem
    ''' <summary>
    ''' Three quarters of a line height; OnPaint stops drawing lines whose top falls in this band at
    ''' the bottom. For example, a LineHeight of 20 gives 15.
    ''' </summary>
    Private ReadOnly btnHeight As Integer = CInt(DisplayScale.LineHeight * 0.75)

    Public Sub New()
        MyBase.New(PanelKind.ArtistBiography)
        _themeSet = BarImageRenderer.SkinColors.xry.yaw
        Colors = BarImageRenderer.SkinColors.xry.ybe
        FullWidthContent = True
        ScrollBarsMode = ScrollBars.Vertical
        IsLocked = False
        _innerPadding = New Padding(DisplayScale.ScaleTable(1), 0, 0, 0)
        Font = Fonts.BaseFont
        TabStop = False
        SmallChange = DisplayScale.LineHeight
        ' Dispose removes these same three handlers.
        AddHandler NowPlayingQueue.NowPlayingChanged, AddressOf OnNowPlayingChanged
        AddHandler NowPlayingQueue.TrackPlayed, AddressOf OnTrackChanged
        AddHandler NowPlayingQueue.TrackSelected, AddressOf OnTrackChanged
    End Sub

    ''' <summary>
    ''' Unhooks the queue events, stops any measuring thread and disposes the enlarged font, which
    ''' only ApplyLargeFont creates.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler NowPlayingQueue.NowPlayingChanged, AddressOf OnNowPlayingChanged
        RemoveHandler NowPlayingQueue.TrackPlayed, AddressOf OnTrackChanged
        RemoveHandler NowPlayingQueue.TrackSelected, AddressOf OnTrackChanged
        KillScrollThread()
        If _biographyFont IsNot Nothing Then
            _biographyFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Loads the current track's biography only once Program.ShutdownState is Ready.
    ''' </summary>
    Protected Overrides Sub OnCreateControl()
        If Program.ShutdownState = ConnectionState.Ready Then
            ApplyBiography(PlaybackService.ajhh())
        End If
    End Sub

    ''' <summary>
    ''' Sets _isSuppressed before the base applies state; the load paths (LoadIfVisible,
    ''' ApplyBiography, ApplySelection) all require it.
    ''' </summary>
    Public Overrides Sub ApplyState(Optional ByVal force As Boolean = False)
        If Not _isSuppressed Then
            MarkSuppressed()
        End If
        MyBase.ApplyState(force)
    End Sub

    Public Function IsLoadSuppressed() As Boolean
        Return _loadSuppressed
    End Function

    ''' <summary>
    ''' Acts only on a real change. Clearing the flag starts an unforced load of the current file.
    ''' </summary>
    Public Sub SetLoadSuppressed(ByVal value As Boolean)
        If value <> _loadSuppressed Then
            _loadSuppressed = value
            If Not _loadSuppressed Then
                LoadBiography(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The large font is the base font plus 1.5 points (9pt becomes 10.5pt). It is created once and
    ''' reused on later calls.
    ''' </summary>
    Public Sub ApplyLargeFont(ByVal isLarge As Boolean)
        If Not isLarge Then
            Me.Font = Fonts.BaseFont
        Else
            If _biographyFont Is Nothing Then
                _biographyFont = New Font(Fonts.BaseFont.FontFamily, Fonts.BaseFont.SizeInPoints + 1.5F)
            End If
            Me.Font = _biographyFont
        End If
    End Sub

    ''' <summary>
    ''' Stops a measuring thread that is still running, so only one measurement at a time posts its
    ''' height to the UI.
    ''' </summary>
    Private Sub KillScrollThread()
        If _scrollThread IsNot Nothing AndAlso _scrollThread.IsAlive Then
            _scrollThread.Abort()
        End If
        _scrollThread = Nothing
    End Sub

    ''' <summary>
    ''' Always NowPlaying in this class, so the Selection branches elsewhere only take effect in a
    ''' subclass that overrides this.
    ''' </summary>
    Public Overridable Function GetState() As ViewMode Implements IPanelState.GetState
        Return ViewMode.NowPlaying
    End Function

    ''' <summary>
    ''' Any mode other than NowPlaying goes to ApplySelection(Nothing), which itself acts only when
    ''' GetState reports Selection.
    ''' </summary>
    Public Overridable Sub SetState(ByVal mode As ViewMode) Implements IPanelState.SetState
        If mode <> ViewMode.NowPlaying Then
            ApplySelection(Nothing)
            Return
        End If
        ApplyBiography(PlaybackService.ajhh())
    End Sub

    Public Sub ShowAtPoint(ByVal anchor As FileServices.Anchor, ByVal location As Point)
        ' Alpha comes from Track.xnq, with 200 used when it is zero; the colour is the theme's
        ' text colour.
        SetBarPalette(anchor, location, Color.FromArgb(If(Track.xnq = 0, 200, Track.xnq), _themeSet.hac.gyt))
    End Sub

    Private Sub OnNowPlayingChanged()
        ' Ignored in Selection mode, so queue changes do not replace the biography of a selected
        ' file.
        If GetState() <> ViewMode.Selection Then
            ApplyBiography(PlaybackService.ajhh())
        End If
    End Sub

    Private Sub OnTrackChanged(ByVal file As MediaFile)
        ' The new file is applied first; any open editor is then committed without a forced save.
        ApplyBiography(file)
        CommitEdit(False)
    End Sub

    ''' <summary>
    ''' With saveNow True, non-empty text is saved at once and the editor is left alone. With False,
    ''' the method returns with the editor still open if LookupName still equals bioName. Otherwise
    ''' it queues a Yes/No save confirmation and closes the editor. Empty text is never saved.
    ''' </summary>
    Private Sub CommitEdit(ByVal saveNow As Boolean)
        If _commentForm IsNot Nothing Then
            Dim editedText As String = _commentForm.Text
            If editedText.Length > 0 Then
                If saveNow Then
                    ArtistData.ArtistBios.SaveBiography(bioName, editedText)
                Else
                    If String.Compare(LookupName, bioName, StringComparison.OrdinalIgnoreCase) = 0 Then
                        Return
                    End If
                    ' The confirmation is posted through a task to the UI thread, so CloseEditor
                    ' below runs first. editedText was captured before CloseEditor clears the box.
                    Task.Factory.StartNew(Sub()
                                              Program.InvokeOnUi(New MethodInvoker(Sub()
                                                                                       If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, String.Format(Localiser.GetText("Main.msg.CSavabio", "CONFIRMATION: Save bio for '{0}'?"), bioName), MessageBoxButtons.YesNo, DialogResult.Yes) = DialogResult.Yes Then
                                                                                           ArtistData.ArtistBios.SaveBiography(bioName, editedText)
                                                                                       End If
                                                                                   End Sub))
                                          End Sub)
                End If
            End If
            If Not saveNow Then
                CloseEditor()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Escape closes the editor; because CloseEditor clears the text first, nothing is saved.
    ''' </summary>
    Private Sub context_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyData = Keys.Escape Then
            CloseEditor()
        End If
    End Sub

    ''' <summary>
    ''' Reached when the editor's handle is destroyed. After CloseEditor the text is already empty,
    ''' so this saves only when the handle goes away some other way.
    ''' </summary>
    Private Sub commentForm_HandleDestroyed(ByVal sender As Object, ByVal e As EventArgs)
        CommitEdit(True)
    End Sub

    ''' <summary>
    ''' Text wrapping depends on the width, so the lines are re-measured after a size change.
    ''' </summary>
    Protected Overrides Sub OnPreferredSizeChanged()
        MyBase.OnPreferredSizeChanged()
        If _isSuppressed Then
            RecomputeBioData()
        End If
    End Sub

    ''' <summary>
    ''' Runs only after a load has started. Empty text is measured inline and resets the scroll
    ''' range to zero. Otherwise measuring runs on a background thread, and the new height and
    ''' repaint are posted to the UI thread. Exceptions are swallowed, so a failed measurement keeps
    ''' the old height.
    ''' </summary>
    Private Sub RecomputeBioData()
        If _isLoaded Then
            KillScrollThread()
            If String.IsNullOrEmpty(_bioData) Then
                MeasureLines()
                VerticalScrollHeight = 0
                VerticalScrollPosition = 0
                Return
            End If
            _scrollThread = New Thread(New ThreadStart(Sub()
                                                           Try
                                                               MeasureLines()
                                                               Program.InvokeOnUi(New MethodInvoker(Sub()
                                                                                                        VerticalScrollHeight = _textHeight
                                                                                                        Invalidate()
                                                                                                    End Sub))
                                                           Catch ex As Exception
                                                           End Try
                                                       End Sub)) With {.IsBackground = True}
            _scrollThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Wrap width is ItemWidth minus the scrollbar width (the system width when BarAlignment is 0,
    ''' otherwise the skin's scaled width), the horizontal padding, and 6 scaled pixels.
    ''' </summary>
    Private Sub MeasureLines()
        Dim index As Integer, top As Integer
        Dim lines As TextEntry()
        Dim lineHeight As Integer, fontHeight As Integer
        ' Offsets run from 5 scaled pixels. Each line adds its measured wrap height + 1, or the
        ' font height when the measurement is 0. Example at scale 1 with fontHeight 16: lines
        ' measuring 18 and 0 get offsets 5 and 24, and _textHeight = 5+19+16+5 = 45.
        Dim textWidth As Integer = ItemWidth - If(CInt(BarAlignment) = 0, SystemInformation.VerticalScrollBarWidth, Settings.SkinSettings.ScaledVerticalScrollBarWidth()) - _innerPadding.Horizontal - DisplayScale.ScaleTable(6)
        fontHeight = DisplayScale.GetFontHeight(Font)
        Using g As Graphics = CreateGraphics()
            top = DisplayScale.ScaleTable(5)
            lines = TextUtilities.ParseLines(_bioData)
            ' Stored before the offsets are filled in, which works because the loop writes into
            ' the same array.
            _lines = lines
            For index = 0 To lines.Length - 1
                lines(index).Offset = top
                lineHeight = TextRenderer.MeasureText(g, lines(index).Text, Font, New Size(textWidth, 0), TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak).Height + 1
                ' A measured height of 0 leaves lineHeight at 1; these lines still take a font
                ' height, so blank lines keep their spacing.
                If lineHeight > 1 Then
                    top += lineHeight
                    ' Heights are stored as UShort, so a single line must measure under 65536
                    ' pixels.
                    lines(index).Line = CUShort(lineHeight)
                Else
                    top += fontHeight
                    lines(index).Line = CUShort(fontHeight)
                End If
            Next
            _textHeight = top + DisplayScale.ScaleTable(5)
        End Using
    End Sub

    ''' <summary>
    ''' Becoming enabled starts a pending load; otherwise any open edit is committed as on a track
    ''' change.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If GetEnabled() Then
            LoadIfVisible(False)
        Else
            CommitEdit(False)
        End If
    End Sub

    ''' <summary>
    ''' forceLoad bypasses both the enabled check and load suppression, but the panel must still
    ''' have _isSuppressed set and not be loaded yet.
    ''' </summary>
    Public Sub LoadIfVisible(ByVal forceLoad As Boolean)
        If _isSuppressed Then
            If GetEnabled() OrElse forceLoad Then
                If Not _isLoaded Then
                    LoadBiography(forceLoad)
                End If
            End If
        End If
    End Sub

    Public Sub Reload()
        If GetState() = ViewMode.NowPlaying Then
            ApplyBiography(PlaybackService.ajhh())
        End If
    End Sub

    ''' <summary>
    ''' Acts only in NowPlaying mode and only when the primary artist key changes, so tracks by the
    ''' same artist keep the loaded biography. VB string comparison treats Nothing and "" as equal,
    ''' so going from no file to an empty key does nothing. When the panel cannot load yet,
    ''' _isLoaded stays False for LoadIfVisible.
    ''' </summary>
    Protected Sub ApplyBiography(ByVal file As MediaFile)
        Dim artistKey As String = If(file Is Nothing, Nothing, file.GetPrimaryArtistKey())
        If GetState() = ViewMode.NowPlaying AndAlso artistKey <> _currentArtistKey Then
            _currentBiography = file
            _currentArtistKey = artistKey
            _isLoaded = False
            If _isSuppressed AndAlso GetEnabled() Then
                LoadBiography(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always reloads, because the artist key is reset. One selected file is shown; zero or several
    ''' files give Nothing, which displays the "No track selected" state.
    ''' </summary>
    Protected Sub ApplySelection(ByVal files As List(Of MediaFile))
        If GetState() = ViewMode.Selection Then
            _currentArtistKey = Nothing
            _isLoaded = False
            _currentBiography = If(files Is Nothing OrElse files.Count <> 1, Nothing, files(0))
            If _isSuppressed AndAlso GetEnabled() Then
                LoadBiography(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets _isLoaded before branching, so repeated LoadIfVisible calls do not start a second load
    ''' for the same file.
    ''' </summary>
    Protected Sub LoadBiography(ByVal forceLoad As Boolean)
        If forceLoad OrElse Not IsLoadSuppressed() Then
            _isLoaded = True
            Dim file As MediaFile = _currentBiography
            If file Is Nothing Then
                SetDisplayState(LyricsState.None)
                LookupName = ""
                ApplyResult(Nothing, Nothing)
            Else
                ' Track.xno decides whether the name comes from the artist key or from the first
                ' part of the composer tag.
                If Track.xno <> TagCode.Composer Then
                    LookupName = file.GetPrimaryArtistKey()
                Else
                    LookupName = TextUtilities.TakeFirstPart(file.GetTagValue(TagCode.Composer))
                End If
                ' NowPlaying without composer mode goes to the fetcher, which gets OnFetchStarted
                ' and ApplyResult as its callbacks.
                If GetState() = ViewMode.NowPlaying AndAlso Track.xno <> TagCode.Composer Then
                    SetDisplayState(LyricsState.Loading)
                    ArtistData.ArtistBios.BioFetcher.FetchBiography(New MethodInvoker(AddressOf OnFetchStarted), New TrackTextHandler(AddressOf ApplyResult))
                ElseIf Not file.HasTagValue(Track.xno) Then
                    SetDisplayState(LyricsState.NoData)
                    ApplyResult(file, Nothing)
                Else
                    ' The name is copied to a local so the UI-thread check compares it against the
                    ' LookupName in force when the lookup began.
                    Dim name As String = LookupName
                    Task.Factory.StartNew(Sub()
                                              Dim bioText As String = ArtistData.ArtistBios.GetBiography(name)
                                              Program.InvokeOnUi(New MethodInvoker(Sub()
                                                                                       ' A result is dropped if another file or name was
                                                                                       ' loaded meanwhile, so slow lookups cannot overwrite
                                                                                       ' newer ones.
                                                                                       If file Is _currentBiography AndAlso name = LookupName Then
                                                                                           KillScrollThread()
                                                                                           ApplyResult(file, bioText)
                                                                                       End If
                                                                                   End Sub))
                                          End Sub)
                End If
            End If
            ' Repaints the status set above while any lookup is still running.
            Invalidate()
        End If
    End Sub

    Private Sub OnFetchStarted()
        RaiseEvent StateChanged(LyricsState.Loading)
    End Sub

    ''' <summary>
    ''' Stores the text and measures on the calling thread; status, scroll range and the
    ''' StateChanged event happen on the UI thread. With no file the state is None and no event is
    ''' raised. Empty text gives NotFound when the file has the tag and the status was not already
    ''' NoData, and NoData otherwise.
    ''' </summary>
    Private Sub ApplyResult(ByVal file As MediaFile, ByVal bioText As String)
        If Not IsDisposed Then
            _isLoaded = True
            _bioData = bioText
            MeasureLines()
            Program.InvokeOnUi(New MethodInvoker(Sub()
                                                     Try
                                                         Cursor = Cursors.Default
                                                         If file Is Nothing Then
                                                             SetDisplayState(LyricsState.None)
                                                         ElseIf String.IsNullOrEmpty(_bioData) Then
                                                             If file.HasTagValue(Track.xno) AndAlso _currentStatus <> LyricsState.NoData Then
                                                                 SetDisplayState(LyricsState.NotFound)
                                                             Else
                                                                 SetDisplayState(LyricsState.NoData)
                                                             End If
                                                             RaiseEvent StateChanged(_currentStatus)
                                                         Else
                                                             _currentStatus = LyricsState.Found
                                                             RaiseEvent StateChanged(_currentStatus)
                                                             ' Only the Found case sets the scroll range to the
                                                             ' measured text; the other states keep the one-line
                                                             ' height from SetDisplayState.
                                                             VerticalScrollHeight = _textHeight
                                                         End If
                                                     Catch ex As Exception
                                                     End Try
                                                     Invalidate()
                                                 End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Clears the text and scroll, and sets the height to one line plus 5 scaled pixels so a status
    ''' message fits. The wait cursor shows only while Loading.
    ''' </summary>
    Private Sub SetDisplayState(ByVal state As LyricsState)
        VerticalScrollPosition = 0
        VerticalScrollHeight = 0
        _bioData = ""
        _textHeight = DisplayScale.LineHeight + DisplayScale.ScaleTable(5)
        _currentStatus = state
        If state <> LyricsState.Loading Then
            Cursor = Cursors.Default
        Else
            Cursor = Cursors.WaitCursor
        End If
    End Sub

    ''' <summary>
    ''' Paints inside the PaintHelper.yna callback. Any exception is swallowed, which leaves a
    ''' partly drawn frame rather than an error.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        FileServices.PaintHelper.yna(e.Graphics, New FileServices.PaintCallback(Sub(g As Graphics)
            Try
                Dim message As String
                Dim lines As TextEntry()
                Dim bounds As Rectangle
                Dim textColor As Color = _themeSet.hac.gyt
                Dim shadowColor As Color = _themeSet.hac.gyq
                If _origin Is Nothing Then
                    _themeSet.hac.gzj(g, e.ClipRectangle)
                Else
                    bounds = Rectangle.Intersect(ClientRectangle(), e.ClipRectangle)
                    ' The skin origin is offset by the system scrollbar width when BarAlignment is
                    ' 0 and the vertical bar is visible.
                    _origin.ysy(g, bounds, New Point(bounds.X + If(CInt(BarAlignment) <> 0 OrElse Not IsBarVisible(ScrollOrientation.VerticalScroll), _originPoint.X, _originPoint.X + SystemInformation.VerticalScrollBarWidth), bounds.Y + _originPoint.Y))
                    If Not OverlayColor.IsEmpty Then
                        ' The overlay is blended with gamma correction, then the mode is set back
                        ' to AssumeLinear for the text.
                        g.CompositingQuality = CompositingQuality.GammaCorrected
                        Using brush As New SolidBrush(OverlayColor)
                            g.FillRectangle(brush, bounds)
                        End Using
                        g.CompositingQuality = CompositingQuality.AssumeLinear
                    End If
                End If
                bounds = New Rectangle(_innerPadding.Left + DisplayScale.ScaleTable(3), _innerPadding.Top + DisplayScale.ScaleTable(3) - VerticalScrollPosition, ClientSize().Width - _innerPadding.Horizontal - DisplayScale.ScaleTable(6), _textHeight)
                Dim shadowDepth As Double
                Dim scrollTop As Integer, lineTop As Integer
                ' Nothing is drawn when Track.xnr is set, unless the status is Found.
                If Not Track.xnr OrElse _currentStatus = LyricsState.Found Then
                    shadowDepth = If(_origin Is Nothing, 0.0, Track.xnp)
                    message = Nothing
                    ' Found, and any state not listed here, leaves message Nothing and falls
                    ' through to drawing the biography lines.
                    Select Case _currentStatus
                        Case LyricsState.None
                            message = If(GetState() = ViewMode.NowPlaying, "", Localiser.GetText("Main.msg.Notrse", "No track selected"))
                        Case LyricsState.Loading
                            If Not ShowPlaceholder Then
                                message = ""
                            Else
                                message = Localiser.LoadingText
                            End If
                        Case LyricsState.NotFound, LyricsState.NoData
                            If Track.xno <> TagCode.Composer Then
                                message = Localiser.GetText("Main.msg.Abanaatt", "No artist biography")
                            Else
                                message = Localiser.GetText("Main.msg.Cbanaatt", "No composer biography")
                            End If
                    End Select
                    If message IsNot Nothing Then
                        TextRenderHelper.DrawTextWithShadow(g, message, Font, bounds, textColor, shadowColor, TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak, shadowDepth, 100)
                    Else
                        ' When BarAlignment is 0 and the vertical bar is hidden, the text is moved
                        ' right and narrowed by the skin's scrollbar width.
                        If CInt(BarAlignment) = 0 AndAlso Not IsBarVisible(ScrollOrientation.VerticalScroll) Then
                            bounds.X += Settings.SkinSettings.ScaledVerticalScrollBarWidth()
                            bounds.Width -= Settings.SkinSettings.ScaledVerticalScrollBarWidth()
                        End If
                        scrollTop = VerticalScrollPosition
                        lines = _lines
                        For index As Integer = 0 To lines.Length - 1
                            If index + 1 = lines.Length OrElse lines(index + 1).Offset > scrollTop Then
                                For lineIndex As Integer = index To lines.Length - 1
                                    lineTop = lines(lineIndex).Offset - scrollTop
                                    ' Stops once a line would start inside the bottom band of
                                    ' padding plus btnHeight.
                                    If lineTop >= Height - _innerPadding.Vertical - btnHeight Then
                                        Exit For
                                    End If
                                    bounds.Y = lineTop
                                    bounds.Height = lines(lineIndex).Line
                                    TextRenderHelper.DrawTextWithShadow(g, lines(lineIndex).Text, Font, bounds, textColor, shadowColor, TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak, shadowDepth, 100)
                                Next
                                Exit For
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub), ClientRectangle(), e.ClipRectangle)
    End Sub

    ''' <summary>
    ''' The menu is built on the first right click and reused. Paste needs a current file and text
    ''' on the clipboard; Copy needs a Found status.
    ''' </summary>
    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = MouseButtons.Right Then
            If _contextMenu Is Nothing Then
                _contextMenu = New PlacedContextMenu()
                goToGoogleMenuItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.GoSe", "Google Search"), New EventHandler(Sub(s, args)
                                                                                                                                       If _currentBiography IsNot Nothing Then
                                                                                                                                           ' The web search uses the primary artist key in
                                                                                                                                           ' quotes, URL-escaped, followed by the word
                                                                                                                                           ' biography.
                                                                                                                                           Browser.pyy(New FilePath2("http://www.google.com/search?q=%22" & Uri.EscapeDataString(_currentBiography.GetPrimaryArtistKey()) & "%22+biography"), False)
                                                                                                                                       End If
                                                                                                                                   End Sub))
                edit = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.EdDiBio", "Edit Biography"), New EventHandler(AddressOf edit_Click))
                copy = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.CoDiBio", "Copy Biography"), New EventHandler(AddressOf copy_Click))
                paste = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.PaDiBio", "Paste Biography"), New EventHandler(AddressOf paste_Click))
                _contextMenu.Items.AddRange(New ToolStripItem() {goToGoogleMenuItem, New ToolStripSeparator(), edit, New ToolStripSeparator(), copy, paste})
            End If
            paste.Enabled = _currentBiography IsNot Nothing AndAlso Clipboard.ContainsText()
            copy.Enabled = _currentStatus = LyricsState.Found
            _contextMenu.Show(Me, e.Location)
        End If
    End Sub

    ''' <summary>
    ''' A double click opens the editor whenever a file is current, whatever the load status.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        If _currentBiography IsNot Nothing Then
            ShowEditor()
        End If
    End Sub

    Private Sub edit_Click(ByVal sender As Object, ByVal e As EventArgs)
        If _currentBiography Is Nothing Then
            MessageDialog.ShowError(Localiser.GetText("Main.msg.Utebiofia", "Unable to edit biography - no file is active"))
            Return
        End If
        ShowEditor()
    End Sub

    ''' <summary>
    ''' bioName is fixed from LookupName here. CloseEditor disposes the box, so a fresh one is built
    ''' on each open; if the box is already open, only aohh is refreshed.
    ''' </summary>
    Private Sub ShowEditor()
        bioName = LookupName
        If _commentForm Is Nothing Then
            _commentForm = New TextBoxControl() With {.aohh = aohh, .aokg = False, .aokq = True, ._themeSet = _themeSet, .Colors = Colors}
            _commentForm.MarkSuppressed()
            save = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.SBiotEF", "Save Biography"), New EventHandler(Sub(s, args)
                                                                                                                          ' Saving sets Found and stores the text before
                                                                                                                          ' CloseEditor clears the box. ApplyResult then
                                                                                                                          ' re-measures and raises StateChanged.
                                                                                                                          _currentStatus = LyricsState.Found
                                                                                                                          _bioData = _commentForm.Text
                                                                                                                          ArtistData.ArtistBios.SaveBiography(bioName, _bioData)
                                                                                                                          If _commentForm IsNot Nothing AndAlso _commentForm.Parent IsNot Nothing Then
                                                                                                                              CloseEditor()
                                                                                                                          End If
                                                                                                                          ApplyResult(_currentBiography, _bioData)
                                                                                                                      End Sub))
            editContextMenu = New PlacedContextMenu()
            editContextMenu.Items.AddRange(New ToolStripItem() {New ScreenAwareMenuItem(Localiser.GetText("Main.menu.CaEd", "Cancel Edit"), New EventHandler(Sub(s, args)
                                                                                                                                                                   CloseEditor()
                                                                                                                                                               End Sub)), save})
            _commentForm.ajzl(editContextMenu)
            AddHandler _commentForm.KeyDown, AddressOf context_KeyDown
            AddHandler _commentForm.HandleDestroyed, AddressOf commentForm_HandleDestroyed
        Else
            _commentForm.aohh = aohh
        End If
        ' The editor is added to the parent's controls and brought forward, so it covers this
        ' panel.
        Parent.Controls.Add(_commentForm)
        ' CRLF is first folded to LF and then expanded to Environment.NewLine, so mixed endings do
        ' not double. For example, "a\r\nb\nc" becomes "a\nb\nc", then "a\r\nb\r\nc" on Windows.
        _commentForm.Text = If(_bioData, "").Replace(vbCrLf, vbLf).Replace(vbLf, Environment.NewLine)
        _commentForm.ajzt(0, 0)
        _commentForm.BringForward()
        _commentForm.FocusControl()
        VerticalScrollPosition = 0
    End Sub

    ''' <summary>
    ''' Clipboard failures are ignored.
    ''' </summary>
    Private Sub copy_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Clipboard.SetText(_bioData)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The text is saved under the primary artist key, not LookupName. The preview shows at most
    ''' two lines: LF is searched from index 1, and on the second LF found the text is cut there and
    ''' "..." is added. "A\nB\nC" previews as "A\nB...".
    ''' </summary>
    Private Sub paste_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim clipText As String = Clipboard.GetText()
        If Not String.IsNullOrEmpty(clipText) Then
            bioName = _currentBiography.GetPrimaryArtistKey()
            Dim fullText As String = clipText
            Dim prevPos As Integer = 0
            For item As Integer = 1 To 2
                prevPos = clipText.IndexOf(ChrW(&HA), prevPos + 1)
                If prevPos = -1 Then
                    Exit For
                End If
                If item = 2 Then
                    fullText = clipText.Substring(0, prevPos) & "..."
                End If
            Next
            If MessageBox.Show(Me, fullText, Localiser.GetText("Main.msg.SBiofC", "Save Biography from Clipboard"), MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.OK Then
                _currentStatus = LyricsState.Found
                _bioData = clipText
                ArtistData.ArtistBios.SaveBiography(bioName, _bioData)
                ApplyResult(_currentBiography, _bioData)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        ' The wheel delta is multiplied by LineHeight before the base sees it, so 120 becomes 2400
        ' with a 20-pixel line.
        MyBase.OnMouseWheel(New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta * DisplayScale.LineHeight))
    End Sub

    ''' <summary>
    ''' Every line's position shifts on a scroll, so the whole client area is repainted.
    ''' </summary>
    Protected Overrides Sub __nf5c3d047b96cefb4a17361cd(ByVal e As CellScrollEventArgs)
        Invalidate(ClientRectangle())
    End Sub

    ''' <summary>
    ''' Does the same as the Cancel Edit item built in ShowEditor.
    ''' </summary>
    Private Sub cancel_editContextMenu(ByVal sender As Object, ByVal e As EventArgs)
        CloseEditor()
    End Sub

    ''' <summary>
    ''' Does the same as the Save Biography item built in ShowEditor.
    ''' </summary>
    Private Sub save_editContextMenu(ByVal sender As Object, ByVal e As EventArgs)
        _currentStatus = LyricsState.Found
        _bioData = _commentForm.Text
        ArtistData.ArtistBios.SaveBiography(bioName, _bioData)
        If _commentForm IsNot Nothing AndAlso _commentForm.Parent IsNot Nothing Then
            CloseEditor()
        End If
        ApplyResult(_currentBiography, _bioData)
    End Sub

    ''' <summary>
    ''' Expects _commentForm to be set. Clearing the text before Dispose makes the HandleDestroyed
    ''' handler's CommitEdit(True) find nothing to save, so only explicit saves or the confirmation
    ''' write.
    ''' </summary>
    Private Sub CloseEditor()
        _commentForm.Text = ""
        _commentForm.DetachFromParent()
        _commentForm.Dispose()
        _commentForm = Nothing
        FocusControl()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Signature for StateChanged, which carries the new LyricsState.
    ''' </summary>
    Public Delegate Sub StateChangedHandler(ByVal state As LyricsState)
End Class
#End Region
