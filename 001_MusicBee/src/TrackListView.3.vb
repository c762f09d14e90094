' Builds a track list's layout on a background thread and hands the result to the UI thread
' through a set of small worker objects. Each worker first calls JoinWorkerThread and then does
' its share of the column host's work: a resort, a filter over its tracks, or loading a new track
' set. It then calls RebuildLayout and marshals CommitLayout through Program.InvokeOnUi, so the
' layout is published only on the UI thread. The nested AlbumTrackGrid item loads shared skin
' metrics once, subscribes to playback and now-playing notifications for its lifetime, and works
' out its grid and artwork geometry from the view mode, theme and picture settings: ApplyState
' sets the mode flags and then calls ApplyItemSize, or SyncColumnCount in grid mode.
Partial Friend Class TrackListView
    Inherits GridControlBase
    Implements IGridSource

    ''' <summary>
    ''' Asks the column host for a reset with True, the same request InvokeWorker posts to the UI
    ''' before it resorts.
    ''' </summary>
    Private Sub ShowBusy()
        ColumnHost.OnResetRequested(True)
    End Sub

    ''' <summary>
    ''' Commits the host's layout with no play node, the same call the workers make on the UI thread
    ''' once they finish without a node.
    ''' </summary>
    Private Sub ClearItems()
        ColumnHost.CommitLayout(Nothing)
    End Sub

    ''' <summary>
    ''' Resorts the current tracks off the UI thread, then commits them with the play node in
    ''' Tracks. The caller must set Owner, and Tracks if needed, before calling Run.
    ''' </summary>
    Friend NotInheritable Class RefreshWorker
        Public Tracks As PlayNode
        Public Owner As TrackListView
        Public PendingInvoker As MethodInvoker

        Public Sub New()
        End Sub

        Friend Sub Run()
            Try
                ' Waits for any earlier worker thread first, so two workers never resort or
                ' rebuild the shared column host at the same time.
                Owner.JoinWorkerThread()
                Owner.ColumnHost.Resort()
                ' Rebuilds without a filter mask, passing the owner's RankInsertIndex as the count
                ' or anchor argument.
                Owner.ColumnHost.RebuildLayout(Nothing, Owner.RankInsertIndex)
                ' The delegate is created once and cached, so a RefreshWorker that runs again
                ' reuses the same invoker.
                If PendingInvoker Is Nothing Then
                    PendingInvoker = New MethodInvoker(AddressOf ApplyResult)
                End If
                ' The commit is posted to the UI thread only after the rebuild returns, so the UI
                ' never sees a layout that is only partly built.
                Program.InvokeOnUi(PendingInvoker)
            Catch ex As Exception
                ErrorLog.WriteExceptionToLog(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the UI thread through PendingInvoker.
        ''' </summary>
        Friend Sub ApplyResult()
            Owner.ColumnHost.CommitLayout(Tracks)
        End Sub
    End Class

    ''' <summary>
    ''' Loads a new item list into the column host, optionally with group separators, and then
    ''' commits it on the UI thread. The copy constructor carries over only the data fields. Owner
    ''' and the cached invokers are not copied, so Owner must be assigned before LoadAndSort.
    ''' </summary>
    Friend NotInheritable Class LoadTracksAction
        Public Result As PlayNode
        Public Items As List(Of MediaFile)
        ''' <summary>
        ''' Passed to SetTracks to add to the existing tracks instead of replacing them.
        ''' </summary>
        Public Append As Boolean
        ''' <summary>
        ''' Copied into the owner's ready flag when Finish succeeds.
        ''' </summary>
        Public EnableAfter As Boolean
        Public BeforeCallback As MethodInvoker
        Public Owner As TrackListView
        Public SortInvoker As MethodInvoker
        Public PostInvoker As MethodInvoker

        ''' <summary>
        ''' A Nothing argument gives an empty action whose Items is Nothing, and LoadAndSort would
        ''' then fail on Items and only log the error.
        ''' </summary>
        Public Sub New(ByVal other As LoadTracksAction)
            If other IsNot Nothing Then
                Result = other.Result
                Items = other.Items
                Append = other.Append
                EnableAfter = other.EnableAfter
                BeforeCallback = other.BeforeCallback
            End If
        End Sub

        Friend Sub LoadAndSort()
            Try
                ' Serialises with earlier workers first, then blocks until the program's
                ' ReadyEvent is signalled, so no load starts before startup has finished.
                Owner.JoinWorkerThread()
                Program.ReadyEvent.WaitOne()
                If SortInvoker Is Nothing Then
                    SortInvoker = New MethodInvoker(AddressOf NotifyLoaded)
                End If
                ' Tells the UI a reload is starting before any sorting begins. NotifyLoaded passes
                ' True for a load that has no Result node.
                Program.InvokeOnUi(SortInvoker)
                ' Grouping applies only in Thumbnail mode with the grid shown, a secondary tag
                ' chosen, and a first item that is not Nothing. This last check also keeps an
                ' already grouped list, which starts with Nothing, from being grouped again.
                If Owner.ActiveMode = ThumbnailMode.Thumbnail AndAlso Owner.ViewState.ShowGrid AndAlso Owner.ViewState.SecondaryTag <> 0 AndAlso Items.Count > 0 AndAlso Items(0) IsNot Nothing Then
                    ' Sorts by the secondary tag alone so that equal tag values sit in one run
                    ' before separators are inserted.
                    Items.Sort(New ItemComparer(Items, New MusicBee.Media.TagCode() {Owner.ViewState.SecondaryTag}))
                    ' The capacity leaves about 11% room for separators. For example, 90 items
                    ' give 90*10\9 = 100 slots before the list has to grow.
                    Dim grouped As New List(Of MediaFile)(Items.Count * 10 \ 9)
                    Dim file As MediaFile
                    Dim lastValue As String = Nothing
                    For index As Integer = 0 To Items.Count - 1
                        file = Items(index)
                        ' A Nothing entry is inserted before each new run of tag values. For
                        ' example, sorted values A, A, B become Nothing, A, A, Nothing, B, which
                        ' is five entries.
                        If file.GetTagValue(Owner.ViewState.SecondaryTag) <> lastValue Then
                            grouped.Add(Nothing)
                            lastValue = file.GetTagValue(Owner.ViewState.SecondaryTag)
                        End If
                        grouped.Add(file)
                    Next
                    ' From here on, Items includes the separator entries, so the count passed to
                    ' RebuildLayout counts them too.
                    Items = grouped
                End If
                Owner.ColumnHost.SetTracks(Items.ToArray(), Append)
                ' When the view allows manual reordering, the incoming order is kept as is and no
                ' resort is done.
                If Not Owner.ViewState.AllowReorder Then
                    Owner.ColumnHost.Resort()
                End If
                Owner.ColumnHost.RebuildLayout(Nothing, Items.Count)
                If PostInvoker Is Nothing Then
                    PostInvoker = New MethodInvoker(AddressOf Finish)
                End If
                ' Finish is queued on the UI thread only after the tracks are set and the layout
                ' is rebuilt.
                Program.InvokeOnUi(PostInvoker)
            Catch ex As Exception
                ErrorLog.WriteExceptionToLog(ex)
            End Try
        End Sub

        Friend Sub NotifyLoaded()
            Owner.ColumnHost.OnResetRequested(Result Is Nothing)
        End Sub

        ''' <summary>
        ''' Runs on the UI thread: it publishes the result, raises the owner's callbacks, and drops
        ''' the ready flag if any of this throws.
        ''' </summary>
        Friend Sub Finish()
            Try
                ' Set before the commit, so a failure in CommitLayout or in a callback leaves the
                ' flag False through the handler below.
                Owner._isReady = EnableAfter
                Owner.ColumnHost.CommitLayout(Result)
                If BeforeCallback IsNot Nothing Then
                    BeforeCallback.Invoke()
                End If
                ' The handler is read into a local once, so the null check and the call use the
                ' same delegate even if the field changes in between.
                Dim activated As ItemActivatedHandler = Owner._itemActivated
                If activated IsNot Nothing Then
                    activated.Invoke()
                End If
            Catch ex As Exception
                Owner._isReady = False
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Filters the column host's tracks by the text in FilterText and republishes the layout with
    ''' only the tracks that match.
    ''' </summary>
    Friend NotInheritable Class FilterAction
        Public FilterText As String
        Public Owner As TrackListView

        Public Sub New(ByVal other As FilterAction)
            If other IsNot Nothing Then
                FilterText = other.FilterText
            End If
        End Sub

        Friend Sub ApplyFilter()
            Dim index As Integer
            Dim matches As BitArray
            Dim count As Integer = 0
            Dim lastIndex As Integer
            Dim terms As String() = Nothing
            Dim flags As Integer() = Nothing
            Try
                Owner.JoinWorkerThread()
                ' Empty or Nothing text means no filter. A Nothing mask with the full track count
                ' shows every track.
                If String.IsNullOrEmpty(FilterText) Then
                    matches = Nothing
                    count = Owner.ColumnHost.Tracks.Length
                Else
                    ' One bit per track, all False at first. Only tracks that match the parsed
                    ' search terms are set to True.
                    matches = New BitArray(Owner.ColumnHost.Tracks.Length)
                    Dim query As String = FilterText
                    Dim tags As MusicBee.Media.TagCode() = Nothing
                    Dim values As String() = Nothing
                    ' Splits the query into terms and flags, and MatchesSearch then tests each
                    ' track against them.
                    TextUtilities.ParseSearchQuery(query, terms, flags, tags, values)
                    lastIndex = Owner.ColumnHost.Tracks.Length - 1
                    For index = 0 To lastIndex
                        If Owner.ColumnHost.Tracks(index).MatchesSearch(terms, flags) Then
                            count += 1
                            matches(index) = True
                        End If
                    Next
                End If
                ' The mask and the match count go in together. For example, 3 matches among 10
                ' tracks give a 10-bit mask with 3 bits set and a count of 3.
                Owner.ColumnHost.RebuildLayout(matches, count)
                ' The commit is marshalled to the UI thread with no play node, the same as
                ' ClearItems.
                Program.InvokeOnUi(New MethodInvoker(Sub() Owner.ColumnHost.CommitLayout(Nothing)))
            Catch ex As Exception
                ErrorLog.WriteExceptionToLog(ex)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Resorts and rebuilds the layout with -1 as the count argument, shows the reset state first,
    ''' and then runs the optional OnDone callback on the UI thread.
    ''' </summary>
    Friend NotInheritable Class InvokeWorker
        Public OnDone As MethodInvoker
        Public Owner As TrackListView
        Public ClearInvoker As MethodInvoker

        Public Sub New()
        End Sub

        Friend Sub Execute()
            Try
                Owner.JoinWorkerThread()
                ' The reset request is queued to the UI before the resort starts, so the UI shows
                ' the busy state while the work goes on in the background.
                Program.InvokeOnUi(New MethodInvoker(Sub() Owner.ColumnHost.OnResetRequested(True)))
                Owner.ColumnHost.Resort()
                Owner.ColumnHost.RebuildLayout(Nothing, -1)
                If ClearInvoker Is Nothing Then
                    ClearInvoker = New MethodInvoker(AddressOf Finish)
                End If
                Program.InvokeOnUi(ClearInvoker)
            Catch ex As Exception
                ErrorLog.WriteExceptionToLog(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Commits first and only then calls OnDone, so the callback sees the new layout.
        ''' </summary>
        Friend Sub Finish()
            Owner.ColumnHost.CommitLayout(Nothing)
            If OnDone IsNot Nothing Then
                OnDone.Invoke()
            End If
        End Sub
    End Class

    Partial Protected Class AlbumTrackGrid
        Inherits GridControlBase.ListItemBase

        Public Theme As ColorSchemeSet
        Public HoverPalette As ColorSchemeSet
        Public IsLoading As Boolean = False
        ''' <summary>
        ''' Starts as an empty array, not Nothing, so code that reads Tracks can loop over it before
        ''' any load.
        ''' </summary>
        Public Tracks As MediaFile() = New MediaFile(-1) {}
        Protected FollowPlayback As Boolean = False
        Protected LayoutMode As TrackTextSelector
        Protected HasGroups As Boolean = False
        Protected Items As TrackRow() = New TrackRow(-1) {}
        ''' <summary>
        ''' An empty two-dimensional array, with bounds of -1 in both dimensions, until a layout
        ''' fills it.
        ''' </summary>
        Protected CellIndex As Integer(,) = New Integer(-1, -1) {}
        Protected CellWidth As Integer
        Protected ExtraPadding As Integer
        Protected ScrollOffset As Integer
        Protected RatingColumnWidth As Integer
        Protected DetailTag As MusicBee.Media.TagCode
        Protected TitleFont As Font
        Protected TitleOffset As Integer
        Protected ShowSubtitle As Boolean
        Protected SubtitleFont As Font
        Protected SubtitleOffset As Integer
        Protected HeaderLineCount As Integer
        Protected HoverEnabled As Boolean
        Protected CanDropOnTrack As Boolean
        ''' <summary>
        ''' Kept ReadOnly, so the list object is never replaced. Code that refreshes groups must
        ''' clear it and fill it again.
        ''' </summary>
        Protected ReadOnly GroupStarts As List(Of Integer) = New List(Of Integer)
        Protected GroupOffsets As Integer()
        Protected GroupTracks As MediaFile()()
        Protected ReadOnly CollapsedGroups As List(Of Integer) = New List(Of Integer)
        Protected ReadOnly AlbumGroups As List(Of AlbumGroup) = New List(Of AlbumGroup)
        Protected ShowGroupHeaders As Boolean
        Protected IsSmartPlaylist As Boolean
        Protected ArtworkWidth As Integer
        Protected ReadOnly RatingStars As RatingControl = New RatingControl(Me)
        Protected InitialVersion As Integer = 0
        Protected HoverRow As Integer = 0
        Protected HoverBounds As Rectangle = Rectangle.Empty
        Protected HotCellIndex As Integer = -1
        Protected HotColumnIndex As Integer = -1
        Protected ActiveTag As MusicBee.Media.TagCode = MusicBee.Media.TagCode.None
        Protected PlayingIndex As Integer = -1
        Protected LastPlaybackPercent As Long = 0L
        Protected RatingWidth As Integer
        ''' <summary>
        ''' VB array bounds are upper bounds, so this holds three rectangles, and FooterBounds below
        ''' holds three as well.
        ''' </summary>
        Protected ReadOnly HeaderBounds As Rectangle() = New Rectangle(2) {}
        Protected ReadOnly FooterBounds As Rectangle() = New Rectangle(2) {}
        Protected StatusText As String
        Protected IsDragging As Boolean = False
        Protected LastKeyPressTicks As Long
        ''' <summary>
        ''' Holds five colours, and Glyphs below holds five codecs.
        ''' </summary>
        Protected ReadOnly ColorPalette As Color() = New Color(4) {}
        Protected ReadOnly Glyphs As FileServices.ImageCodec() = New FileServices.ImageCodec(4) {}
        Protected AccentColor As Color
        Protected ArtworkBounds As Rectangle = Rectangle.Empty
        Protected AnimationProgress As Double
        Protected LoveBanRect As Rectangle = Rectangle.Empty
        Protected ArtworkTop As Integer
        Protected Buffer As Bitmap = Nothing
        Protected RatingBarStyle As ColorScheme
        Protected BackBuffer As Bitmap
        Protected FrontBuffer As Bitmap
        Protected RefreshTimer As Timer = Nothing
        ''' <summary>
        ''' Taken from the first skin element's border when the instance is created.
        ''' </summary>
        Protected BottomBorder As ColorScheme = BarImageRenderer.SkinColors.Elements(0).Border
        Protected Shared IconSet As FileServices.AlbumArtRenderer
        Protected Shared NoArtworkImage As Bitmap
        Protected Shared PlaceholderImage As Bitmap
        Private Shared _nextId As Integer
        Private ReadOnly _syncLock As Object = New Object
        Private _compactMode As Boolean
        Private _insertAnchor As Integer = -1
        Private _initialized As Boolean = False
        Private _sortTags As MusicBee.Media.TagCode()
        Private _groupTag As MusicBee.Media.TagCode = MusicBee.Media.TagCode.None
        Private _columnCount As Integer = 1
        Private Shared StandardIcon As Bitmap
        Private Shared DefaultIcon As Bitmap
        Private Shared FocusedIcon As Bitmap
        Private Shared UnfocusedIcon As Bitmap
        Private Shared SelectedFocusedIcon As Bitmap
        Private Shared SelectedIcon As Bitmap
        Private Shared PlayingIcon As Bitmap
        Private Shared ShiftIcon As Bitmap
        Private Shared ReadOnly ExportHeader As String
        Private Shared ReadOnly CacheLock As Object
        Private Shared ReadOnly BorderWidth As Integer
        Private Shared ReadOnly CountWidth As Integer
        Private Shared ReadOnly ColumnGap As Integer
        Private Shared ReadOnly ColumnGap2 As Integer
        Private Shared ReadOnly SeparatorBorder As ColorScheme
        Private Shared ReadOnly HeaderColor As Color
        Private Shared ReadOnly FooterColor As Color
        Private Shared ReadOnly AccentColor2 As Color

        ''' <summary>
        ''' Runs once per type, before first use, and reads the skin colours and font metrics that
        ''' every grid instance shares.
        ''' </summary>
        Shared Sub New()
            NoArtworkImage = Nothing
            ExportHeader = Localiser.GetText("Main.msg.selected:", "selected: ")
            CacheLock = New Object
            BorderWidth = DisplayScale.ScaleTable(15)
            SeparatorBorder = BarImageRenderer.SkinColors.Elements(1).Border
            AccentColor2 = BarImageRenderer.SkinColors.Elements(1).Accent.AccentColor
            ' Wide enough for a three-digit count in the base font, plus a small scaled margin.
            CountWidth = TextRenderHelper.MeasureText("999", Fonts.BaseFont).Width + DisplayScale.ScaleTable(2)
            ' Wide enough for an hours:minutes:seconds value in the base font.
            ColumnGap2 = TextRenderHelper.MeasureText("99:99:99", Fonts.BaseFont).Width
            ' A skin that sets its own header background colour is used as is. Otherwise the
            ' normal content colour is blended 7.5% toward the background. The footer below does
            ' the same at 5%.
            If Not BarImageRenderer.SkinColors.Elements(1).HeaderBack.IsEmpty Then
                HeaderColor = BarImageRenderer.SkinColors.Elements(1).HeaderBack
            Else
                HeaderColor = BarImageRenderer.SkinColors.Elements(0).Content.Colors.Normal.BlendWithBack(0.075)
            End If
            If Not BarImageRenderer.SkinColors.Elements(1).FooterBack.IsEmpty Then
                FooterColor = BarImageRenderer.SkinColors.Elements(1).FooterBack
            Else
                FooterColor = BarImageRenderer.SkinColors.Elements(0).Content.Colors.Normal.BlendWithBack(0.05)
            End If
            ' Holds a text height measured from two fonts, not a width.
            ColumnGap = DisplayScale.MeasureTextHeight(Fonts.BoldPlus225Font, Fonts.SmallerFont, 0, TextFormatFlags.Default)
        End Sub

        Public Sub New(ByVal pl As TrackListView)
            MyBase.New(pl)
            Owner = pl
            ' The wheel scrolls twice the system line setting. ApplyItemSize resets it and may set
            ' it back to one setting in medium picture modes.
            WheelScrollLines = AppEnvironment.WheelLines * 2
            AllowDrop = True
            AllowDragSelect = True
            RatingStars.SetBounds(New Rectangle(0, 0, RatingControl.StarSize.Width, RatingControl.StarSize.Height))
            ' Five handlers are attached here, and Dispose detaches the same five, so the shared
            ' services stop calling into a disposed control.
            PlaybackService.AddPositionChangedHandler(New PlaybackService.RefreshCallback(AddressOf UpdatePlaybackPosition))
            PlaybackService.AddSelectionChangedHandler(New PlaybackService.SelectionChangedHandler(AddressOf OnSelectionChanged))
            NowPlayingQueue.AddTrackSelectedHandler(New NowPlayingQueue.TrackSelectedHandler(AddressOf HandleTrackChanged))
            NowPlayingQueue.AddPlayStateHandler(New NowPlayingQueue.PlayStateHandler(AddressOf OnFocusedItemChanged))
            NowPlayingQueue.AddTrackChangedHandler(New NowPlayingQueue.TrackChangedHandler(AddressOf HandlePlaybackStopped))
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            PlaybackService.RemovePositionChangedHandler(New PlaybackService.RefreshCallback(AddressOf UpdatePlaybackPosition))
            PlaybackService.RemoveSelectionChangedHandler(New PlaybackService.SelectionChangedHandler(AddressOf OnSelectionChanged))
            NowPlayingQueue.RemoveTrackSelectedHandler(New NowPlayingQueue.TrackSelectedHandler(AddressOf HandleTrackChanged))
            NowPlayingQueue.RemovePlayStateHandler(New NowPlayingQueue.PlayStateHandler(AddressOf OnFocusedItemChanged))
            NowPlayingQueue.RemoveTrackChangedHandler(New NowPlayingQueue.TrackChangedHandler(AddressOf HandlePlaybackStopped))
            If ContextMenu IsNot Nothing Then
                ContextMenu.Dispose()
            End If
            ' FrontBuffer is disposed under the BackBuffer check, so this code relies on both
            ' being assigned together.
            If BackBuffer IsNot Nothing Then
                BackBuffer.Dispose()
                FrontBuffer.Dispose()
            End If
            If Buffer IsNot Nothing Then
                Buffer.Dispose()
            End If
            If RefreshTimer IsNot Nothing Then
                RefreshTimer.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Copies the owner's display state into this item and reconfigures layout, fonts, icons
        ''' and repaint rules for the current view mode. It then sizes the artwork and sets
        ''' _initialized last.
        ''' </summary>
        Public Overrides Sub ApplyState(Optional ByVal resetScrollLocation As Boolean = False)
            LayoutMode = Owner._displayState
            ViewMode = Owner.ActiveMode
            ' Compact drawing applies only when the owner's alternate row colour differs from its
            ' normal background and no custom skin is active.
            _compactMode = Owner.AlternatePalette.Normal.BackColor <> Owner.Palette.Normal.BackColor AndAlso Not IsCustomSkin()
            IsLaidOut = False
            Dim iconSize As Size
            If ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
                UseGridLayout = False
                GridSpacing = 1
            Else
                UseGridLayout = True
                GridSpacing = 16
                ' The love and ban icons are shared and created only the first time grid mode is
                ' applied. Later instances reuse them, even if the palette used to recolour one of
                ' them has changed.
                If StandardIcon Is Nothing Then
                    iconSize = DisplayScale.ScaleSize(12, 12)
                    StandardIcon = ImageLoader.ResizeImage(IconResources.LastFmLoveImage, iconSize)
                    ' The focused and unfocused overlays are created only when the overlay base
                    ' image exists. Otherwise they stay Nothing.
                    If IconResources.LastFmLoveOverlayBase IsNot Nothing Then
                        FocusedIcon = ImageLoader.ResizeImage(IconResources.LastFmLoveOverlayBase, iconSize)
                        UnfocusedIcon = ImageLoader.ResizeImage(IconResources.GetLastFmLoveOverlay(), iconSize)
                    End If
                    DefaultIcon = ImageLoader.ResizeImage(IconResources.GetLastFmLoveMirrored(), iconSize)
                    SelectedFocusedIcon = ImageLoader.ResizeImage(IconResources.GetLastFmNotLoveLeft(), iconSize)
                    ImageLoader.Recolor(SelectedFocusedIcon, Owner.Palette.Selected.BlendWithBack(0.5))
                    SelectedIcon = ImageLoader.ResizeImage(IconResources.GetLastFmNotLoveRight(), iconSize)
                    PlayingIcon = ImageLoader.ResizeImage(IconResources.LastFmBanImage, iconSize)
                    ShiftIcon = ImageLoader.ResizeImage(IconResources.GetLastFmNotBanBrightMirrored(), iconSize)
                End If
            End If
            Owner.ItemSpacing = GridSpacing
            ' A padding of 2 applies only in Thumbnail mode with headers hidden. Every other case
            ' uses 0.
            ItemPadding = If(ViewMode <> ThumbnailMode.Thumbnail OrElse Context.ShowHeaders, 0, 2)
            OverrideVerticalBar(Not Owner.NativeScrollBar)
            If Context.Style <> ThumbnailMode.LargeAlbumAndTracks Then
                CompactMode = False
                ShowGroupHeaders = False
                SmallChange = 2
            Else
                If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                    ShowGroupHeaders = False
                    ' Now-playing and playlist views take their header setting from a separate
                    ' theme flag than library views.
                    ShowAlbumHeaders = If(Context.IsNowPlayingOrPlaylist(), Context.Theme.ShowHeadersNowPlaying, Context.Theme.ShowHeaders)
                    CompactMode = Context.Sortable
                    ShowRatings = Context.Theme.ShowRatings
                    DetailTag = Context.Theme.DetailTag
                    TitleFont = Context.Theme.TitleFont
                    TitleOffset = Context.Theme.TitleOffset
                    ShowSubtitle = Context.Theme.ShowSubtitle
                    SubtitleFont = Context.Theme.SubtitleFont
                    SubtitleOffset = Context.Theme.SubtitleOffset
                    ' Counts the optional lines under the title, so the value is 0, 1 or 2,
                    ' depending on whether ratings and a subtitle are shown.
                    HeaderLineCount = 0
                    If ShowRatings Then HeaderLineCount += 1
                    If ShowSubtitle Then HeaderLineCount += 1
                    HoverEnabled = Context.Theme.HoverEnabled
                    If Not HoverEnabled Then LoveBanRect = Rectangle.Empty
                    CanDropOnTrack = Context.Theme.AllowTrackDrop
                    ' Turning a theme option off also clears the hit rectangle it uses, so an old
                    ' rectangle can no longer be hit.
                    If Not CanDropOnTrack Then ArtworkBounds = Rectangle.Empty
                Else
                    ' Compact mode needs a sortable context and the theme's compact flag for its
                    ' kind of source, either library or now playing.
                    CompactMode = Context.Sortable AndAlso ((Not Context.IsNowPlayingOrPlaylist() AndAlso Context.Theme.CompactLibrary) OrElse (Context.IsNowPlayingOrPlaylist() AndAlso Context.Theme.CompactNowPlaying))
                    ShowGroupHeaders = (Not Context.IsNowPlayingOrPlaylist() AndAlso Context.Theme.GroupHeadersLibrary) OrElse (Context.IsNowPlayingOrPlaylist() AndAlso Context.Theme.GroupHeadersNowPlaying)
                End If
                SmallChange = 4
            End If
            ' Under a custom skin, both buffers are recoloured to the theme accent. This runs only
            ' when the buffers already exist.
            If IsCustomSkin() AndAlso BackBuffer IsNot Nothing Then
                ImageLoader.Recolor(BackBuffer, Theme.Normal.AccentColor)
                ImageLoader.Recolor(FrontBuffer, Theme.Normal.AccentColor)
            End If
            IsSmartPlaylist = Context.SourceInfo.Kind = PlaylistKind.Playlist AndAlso TagReader.IsSmartPlaylist(Context.SourceInfo.Location)
            If ViewMode <> ThumbnailMode.GridAlbumAndTracks Then
                If ViewMode = ThumbnailMode.Thumbnail Then
                    ForceRepaint = False
                    ' Scans all three column and group tag slots. A Highlight tag in any of them
                    ' makes rows repaint on every change.
                    For index As Integer = 0 To 2
                        If Context.ColumnTags(index) = MusicBee.Media.TagCode.Highlight OrElse Context.GroupTags(index) = MusicBee.Media.TagCode.Highlight Then
                            ForceRepaint = True
                        End If
                    Next
                Else
                    ForceRepaint = (Owner.FindColumnIndex(MusicBee.Media.TagCode.Highlight) <> -1)
                End If
                ' Non-grid modes recompute the artwork size now. Grid mode instead recalculates
                ' how many columns fit.
                ApplyItemSize()
            Else
                ForceRepaint = Context.Theme.HighlightTracks
                SyncColumnCount()
            End If
            IsLoading = False
            RatingWidth = 0
            If ViewMode = ThumbnailMode.Thumbnail Then
                ' Makes room for star ratings when any of the three group tags holds rating data.
                For index As Integer = 0 To 2
                    If TagCache.GetDataType(Context.GroupTags(index)) = MusicBee.DataType.Rating Then
                        RatingWidth = RatingControl.StarSize.Width
                    End If
                Next
            End If
            ' The hover delay of 250 is used only in the large album-and-tracks style. All other
            ' styles hover at once.
            HoverDelay = If(Context.Style <> ThumbnailMode.LargeAlbumAndTracks, 0, 250)
            Dim glyphBounds As Integer() = DisplayScale.GetGlyphBounds(Fonts.BaseFont)
            ' Centres the star icon between glyph bounds 0 and 1 and shifts it by half the row
            ' height left over. For example, with ItemHeight 21, bounds 2, 12 and 14, and a star
            ' height of 8: (21-1-14)\2 = 3 and 2+(12-2-8)\2 = 3, which gives 6.
            ArtworkTop = (ItemHeight - 1 - glyphBounds(2)) \ 2 + (glyphBounds(0) + (glyphBounds(1) - glyphBounds(0) - RatingControl.StarSize.Height) \ 2)
            _initialized = True
        End Sub

        ''' <summary>
        ''' Works out ArtworkWidth and the artwork client size for the current view mode and passes
        ''' them to SetArtworkSize. When the width changes, it asks the owner to lay out again.
        ''' </summary>
        Public Sub ApplyItemSize()
            WheelScrollLines = AppEnvironment.WheelLines * 2
            Dim sizeChanged As Boolean
            Dim artworkHeight As Integer
            ' The number of rows one album block spans, used as a multiplier for ItemHeight in the
            ' album-and-tracks modes.
            Dim rowCount As Integer = CInt(ComputeRowHeight())
            sizeChanged = False
            Dim squareSide As Integer
            Dim previousWidth As Integer = ArtworkWidth
            Select Case ViewMode
                Case ThumbnailMode.TrackDetail
                    ' Track detail shows artwork only when the first column holds the Artwork tag.
                    ' Otherwise the width is zero and artwork is turned off.
                    If Context.Columns Is Nothing OrElse Context.Columns(0).Tag <> MusicBee.Media.TagCode.Artwork Then
                        ArtworkWidth = 0
                        SetArtworkSize(False, False, New Size)
                    Else
                        If SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Medium Then
                            WheelScrollLines = AppEnvironment.WheelLines
                        End If
                        ' Tiny and small pictures fill the row less one pixel. Radio sources and
                        ' the larger sizes get scaled padding and a width 4 scaled units short of
                        ' the row height.
                        If Context.SourceInfo.Kind <> PlaylistKind.Radio AndAlso (SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Tiny OrElse SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Small) Then
                            ArtworkWidth = ItemHeight - 1
                        Else
                            ItemPadding = DisplayScale.ScaleTable(2)
                            ArtworkWidth = ItemHeight - DisplayScale.ScaleTable(4)
                        End If
                        ClientSize = New Size(ArtworkWidth, ArtworkWidth)
                        SetArtworkSize(True, sizeChanged, ClientSize)
                    End If
                Case ThumbnailMode.Thumbnail
                    ' A thumbnail size of zero turns artwork off in this mode.
                    If CInt(SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbSize) = 0 Then
                        ArtworkWidth = 0
                        SetArtworkSize(False, False, New Size)
                    Else
                        If SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbSize = ArtworkSize.Medium Then
                            WheelScrollLines = AppEnvironment.WheelLines
                        End If
                        ArtworkWidth = ItemHeight - DisplayScale.ScaleTable(If(Context.ShowHeaders, 2, 4))
                        ClientSize = New Size(ArtworkWidth, ArtworkWidth)
                        SetArtworkSize(True, sizeChanged, ClientSize)
                    End If
                Case ThumbnailMode.SmallAlbumAndTracks
                    ' The square spans the album's rows less 8 scaled units. For example, 4 rows
                    ' of height 20 give 80-8 = 72 when ScaleTable(8) returns 8.
                    squareSide = rowCount * ItemHeight - DisplayScale.ScaleTable(8)
                    ArtworkWidth = squareSide
                    ClientSize = New Size(squareSide, squareSide)
                    SetArtworkSize(True, sizeChanged, ClientSize)
                Case ThumbnailMode.LargeAlbumAndTracks
                    ' sizeChanged becomes True only here, when the first column's width no longer
                    ' matches the stored artwork width.
                    If Owner.Columns(0).ColumnWidth <> ArtworkWidth Then
                        sizeChanged = True
                        ArtworkWidth = Owner.Columns(0).ColumnWidth
                    End If
                    If Not Context.Theme.SquareArtwork Then
                        ClientSize = New Size(ArtworkWidth, rowCount * ItemHeight)
                    Else
                        artworkHeight = ArtworkWidth - DisplayScale.ScaleTable(18)
                        If Not IsCustomSkin() Then
                            ' With square artwork and no custom skin, the height is never less
                            ' than the album's total row height, and the width extends across the
                            ' second column.
                            If rowCount * ItemHeight > artworkHeight Then
                                artworkHeight = rowCount * ItemHeight
                            End If
                            ClientSize = New Size(ArtworkWidth + Owner.Columns(1).ColumnWidth - DisplayScale.ScaleTable(18), artworkHeight)
                        Else
                            ClientSize = New Size(artworkHeight, artworkHeight)
                        End If
                    End If
                    SetArtworkSize(True, sizeChanged, ClientSize)
                Case ThumbnailMode.GridAlbumAndTracks
                    ' The width tiers are scaled limits. For example, an item width of 900 at unit
                    ' scale falls in the second tier and gets 8 times ItemHeight.
                    If DirectCast(Me, ScrollHost).ItemWidth < DisplayScale.ScaleValue(750) Then
                        ArtworkWidth = ItemHeight * 7
                    ElseIf DirectCast(Me, ScrollHost).ItemWidth < DisplayScale.ScaleValue(1075) Then
                        ArtworkWidth = ItemHeight * 8
                    ElseIf DirectCast(Me, ScrollHost).ItemWidth < DisplayScale.ScaleValue(1400) Then
                        ArtworkWidth = ItemHeight * 9
                    Else
                        ArtworkWidth = ItemHeight * 10
                    End If
                    ClientSize = New Size(ArtworkWidth, ArtworkWidth)
                    ' The 9 scaled units are added after ClientSize is set, so ArtworkWidth
                    ' includes a margin that the picture itself does not.
                    ArtworkWidth += DisplayScale.ScaleTable(9)
                    SetArtworkSize(True, sizeChanged, ClientSize)
            End Select
            ' A relayout is requested only when the width actually changed, items are visible, the
            ' view is not a grid, and no load is in progress.
            If ArtworkWidth <> previousWidth AndAlso VisibleCount > 0 AndAlso ViewMode <> ThumbnailMode.GridAlbumAndTracks AndAlso Not IsLoading Then
                Owner.RefreshLayout()
            End If
        End Sub

    End Class

End Class
