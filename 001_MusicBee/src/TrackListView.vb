' Shows a list of media files in one of several layouts (column list, album-and-tracks, tile
' thumbnails or album grid) and hands all row data, selection and painting to the embedded
' AlbumTrackGrid held in ColumnHost. ApplyLayout is the central step: it turns ViewState into an
' effective mode in _viewMode, builds the column set and row height for that mode, and pushes
' colours and context into ColumnHost, while SetRankColumnWidth and ComputeHeaderRowCount read the
' same _viewMode afterwards. Loading, filtering and re-sorting run on a worker thread tracked in
' _refreshThread and _previousThread, and any new load or filter first aborts the running one.
' When tags change, OnTagsChanged and CheckTagAffected decide whether the grid only needs a
' repaint or must reselect the affected files.
Imports System.ComponentModel
Imports System.Threading
Imports MusicBee.Media

Partial Friend Class TrackListView
    Inherits GridControlBase
    Implements IGridSource

    ''' <summary>
    ''' Delegate chain updated without locks by SubscribeItemActivated and UnsubscribeItemActivated.
    ''' </summary>
    Private _itemActivated As ItemActivatedHandler
    Public _displayState As TrackTextSelector = Nothing
    Public ViewState As ListLayout = Nothing
    Public _gridTheme As ColorSchemeSet
    Public _isLoading As Boolean = False
    Public _isRefreshing As Boolean = False
    Public _isDirty As Boolean = False
    ''' <summary>
    ''' -1 means no override; any other value replaces the rank passed to SetRankColumnWidth, unless
    ''' the placeholder case forces -1 first.
    ''' </summary>
    Public _rankOverride As Integer = -1
    Public _contextMenu As PlacedContextMenu = Nothing
    ''' <summary>
    ''' Worker currently loading, filtering or re-sorting; LoadTracks, StartFilter and RunWorker
    ''' replace it.
    ''' </summary>
    Private _refreshThread As Thread = Nothing
    ''' <summary>
    ''' Worker that was running when the current one started; AbortWorkerThread and RunWorker set it
    ''' so JoinWorkerThread can wait for it to finish.
    ''' </summary>
    Private _previousThread As Thread = Nothing
    Private _playlistsLoaded As Boolean = False
    ''' <summary>
    ''' OnPlaylistsLoaded refreshes the columns only while this is True and the control has a
    ''' handle; ApplyLayout resets it to False before asking for playlists.
    ''' </summary>
    Private _awaitingHandle As Boolean = False
    Protected ReadOnly PanelStyle As ViewKind
    Protected ReadOnly ColumnHost As AlbumTrackGrid
    Protected ReloadAction As RefreshAction = New RefreshAction(AddressOf StartRefreshThread)
    Protected _isReady As Boolean
    ''' <summary>
    ''' Passed as the rank value to SetRankColumnWidth by ApplyLayout, which picks the rank column
    ''' width; ResetContent sets it back to 0.
    ''' </summary>
    Protected RankInsertIndex As Integer
    ''' <summary>
    ''' FitColumns as it was at the end of the previous ApplyLayout, so the next pass can tell that
    ''' fitting has just been turned off.
    ''' </summary>
    Protected _wasCompactMode As Boolean = False
    ''' <summary>
    ''' Effective layout mode. It equals ViewState.Style, except that LargeAlbumAndTracks with a
    ''' Grid theme layout becomes GridAlbumAndTracks.
    ''' </summary>
    Private _viewMode As ThumbnailMode
    Protected _contextMenu2 As PlacedContextMenu = Nothing
    Protected _autoSizeItem As ScreenAwareMenuItem
    Protected _keepSizedItem As ScreenAwareMenuItem
    Protected _bottomPanel As ScreenAwareMenuItem
    ''' <summary>
    ''' Five rank column widths, filled by the shared constructor for numbers of two to six digits.
    ''' </summary>
    Private Shared ReadOnly _rankWidths As Integer() = New Integer(4) {}
    ''' <summary>
    ''' List-column tags that pass the filter in the shared constructor; 131 is only the initial
    ''' capacity of the set.
    ''' </summary>
    Protected Shared ReadOnly AllowedTags As New HashSet(Of TagCode)(131)

    <DefaultValue(True)>
    Public Property ShowColumnHeaders As Boolean = True

    ''' <summary>
    ''' digits gets a "9" appended before each measurement, so index 0 measures "99", index 1 "999",
    ''' and so on up to index 4, which measures "999999". Each width has a scaled margin subtracted.
    ''' </summary>
    Shared Sub New()
        Dim digits As String = "9"
        For i As Integer = 0 To 4
            digits &= "9"
            _rankWidths(i) = TextRenderHelper.MeasureText(digits, Fonts.BaseFont).Width - DisplayScale.ScaleTable(2)
        Next
        ' Keeps every list-column tag except codes whose byte value is 75 or 76, RatingAlbum, and
        ' any tag whose data type is Rating.
        For Each definition As ColumnDefinition In TagCache.GetTagList(TagFlags.ListColumn, True)
            Dim code As TagCode = definition.Code
            If (CByte(code) < 75 OrElse CByte(code) > 76) AndAlso code <> TagCode.RatingAlbum AndAlso TagCache.GetDataType(definition.Code) <> DataType.Rating Then
                AllowedTags.Add(definition.Code)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The base class creates the content control from the given type; ColumnHost is that control
    ''' cast to AlbumTrackGrid.
    ''' </summary>
    Public Sub New(kind As ViewKind, Optional style As PanelKind = PanelKind.Control)
        MyBase.New(GetType(AlbumTrackGrid), style)
        PanelStyle = kind
        ColumnHost = CType(ContentControl, AlbumTrackGrid)
        ApplyDefaultLayout()
    End Sub

    ''' <summary>
    ''' Lets a subclass supply its own grid type. Because of the CType below, that type must be an
    ''' AlbumTrackGrid or derive from it, or the constructor throws InvalidCastException.
    ''' </summary>
    Protected Sub New(kind As ViewKind, gridType As Type, style As PanelKind)
        MyBase.New(gridType, style)
        PanelStyle = kind
        ColumnHost = CType(ContentControl, AlbumTrackGrid)
        ApplyDefaultLayout()
    End Sub

    ''' <summary>
    ''' Adds the handler to ColumnsChanged without a lock: it combines the chain it read, then swaps
    ''' the result in with CompareExchange, and retries whenever another thread changed the field in
    ''' between. Combine with a Nothing chain just returns the handler.
    ''' </summary>
    Public Sub SubscribeLayoutChanged(handler As EventHandler)
        Dim current As EventHandler = ColumnsChanged
        Dim expected As EventHandler
        Do
            expected = current
            Dim combined As EventHandler = CType([Delegate].Combine(expected, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(ColumnsChanged, combined, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Lock-free removal from ColumnsChanged using the same retry loop; removing the last handler
    ''' leaves the field Nothing, and removing a handler that is absent leaves the chain unchanged.
    ''' </summary>
    Public Sub UnsubscribeLayoutChanged(handler As EventHandler)
        Dim current As EventHandler = ColumnsChanged
        Dim expected As EventHandler
        Do
            expected = current
            Dim remaining As EventHandler = CType([Delegate].Remove(expected, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(ColumnsChanged, remaining, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Same compare-and-swap add loop, applied to _itemActivated.
    ''' </summary>
    Public Sub SubscribeItemActivated(handler As ItemActivatedHandler)
        Dim current As ItemActivatedHandler = _itemActivated
        Dim expected As ItemActivatedHandler
        Do
            expected = current
            Dim combined As ItemActivatedHandler = CType([Delegate].Combine(expected, handler), ItemActivatedHandler)
            current = Interlocked.CompareExchange(Of ItemActivatedHandler)(_itemActivated, combined, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Same compare-and-swap removal loop, applied to _itemActivated.
    ''' </summary>
    Public Sub UnsubscribeItemActivated(handler As ItemActivatedHandler)
        Dim current As ItemActivatedHandler = _itemActivated
        Dim expected As ItemActivatedHandler
        Do
            expected = current
            Dim remaining As ItemActivatedHandler = CType([Delegate].Remove(expected, handler), ItemActivatedHandler)
            current = Interlocked.CompareExchange(Of ItemActivatedHandler)(_itemActivated, remaining, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Adds the handler to ColumnsSaving with the compare-and-swap loop.
    ''' </summary>
    Public Sub SubscribeColumnChanged(handler As ColumnChangedHandler)
        Dim current As ColumnChangedHandler = ColumnsSaving
        Dim expected As ColumnChangedHandler
        Do
            expected = current
            Dim combined As ColumnChangedHandler = CType([Delegate].Combine(expected, handler), ColumnChangedHandler)
            current = Interlocked.CompareExchange(Of ColumnChangedHandler)(ColumnsSaving, combined, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Removes the handler from ColumnsSaving with the compare-and-swap loop.
    ''' </summary>
    Public Sub UnsubscribeColumnChanged(handler As ColumnChangedHandler)
        Dim current As ColumnChangedHandler = ColumnsSaving
        Dim expected As ColumnChangedHandler
        Do
            expected = current
            Dim remaining As ColumnChangedHandler = CType([Delegate].Remove(expected, handler), ColumnChangedHandler)
            current = Interlocked.CompareExchange(Of ColumnChangedHandler)(ColumnsSaving, remaining, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Despite its name, this adds the handler to ItemContextRequested.
    ''' </summary>
    Public Sub SubscribeScrollChanged(handler As ActionEventHandler)
        Dim current As ActionEventHandler = ItemContextRequested
        Dim expected As ActionEventHandler
        Do
            expected = current
            Dim combined As ActionEventHandler = CType([Delegate].Combine(expected, handler), ActionEventHandler)
            current = Interlocked.CompareExchange(Of ActionEventHandler)(ItemContextRequested, combined, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Removes the handler from ItemContextRequested.
    ''' </summary>
    Public Sub UnsubscribeScrollChanged(handler As ActionEventHandler)
        Dim current As ActionEventHandler = ItemContextRequested
        Dim expected As ActionEventHandler
        Do
            expected = current
            Dim remaining As ActionEventHandler = CType([Delegate].Remove(expected, handler), ActionEventHandler)
            current = Interlocked.CompareExchange(Of ActionEventHandler)(ItemContextRequested, remaining, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Adds the handler to MenuBuilderFunc with the compare-and-swap loop.
    ''' </summary>
    Public Sub SubscribeArtworkChanged(handler As ArtworkChangedHandler)
        Dim current As ArtworkChangedHandler = MenuBuilderFunc
        Dim expected As ArtworkChangedHandler
        Do
            expected = current
            Dim combined As ArtworkChangedHandler = CType([Delegate].Combine(expected, handler), ArtworkChangedHandler)
            current = Interlocked.CompareExchange(Of ArtworkChangedHandler)(MenuBuilderFunc, combined, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Removes the handler from MenuBuilderFunc.
    ''' </summary>
    Public Sub UnsubscribeArtworkChanged(handler As ArtworkChangedHandler)
        Dim current As ArtworkChangedHandler = MenuBuilderFunc
        Dim expected As ArtworkChangedHandler
        Do
            expected = current
            Dim remaining As ArtworkChangedHandler = CType([Delegate].Remove(expected, handler), ArtworkChangedHandler)
            current = Interlocked.CompareExchange(Of ArtworkChangedHandler)(MenuBuilderFunc, remaining, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Adds the handler to MenuCreated with the compare-and-swap loop.
    ''' </summary>
    Public Sub SubscribeRatingChanged(handler As ItemActionHandler)
        Dim current As ItemActionHandler = MenuCreated
        Dim expected As ItemActionHandler
        Do
            expected = current
            Dim combined As ItemActionHandler = CType([Delegate].Combine(expected, handler), ItemActionHandler)
            current = Interlocked.CompareExchange(Of ItemActionHandler)(MenuCreated, combined, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Removes the handler from MenuCreated.
    ''' </summary>
    Public Sub UnsubscribeRatingChanged(handler As ItemActionHandler)
        Dim current As ItemActionHandler = MenuCreated
        Dim expected As ItemActionHandler
        Do
            expected = current
            Dim remaining As ItemActionHandler = CType([Delegate].Remove(expected, handler), ItemActionHandler)
            current = Interlocked.CompareExchange(Of ItemActionHandler)(MenuCreated, remaining, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Adds the handler to MenuChecked with the compare-and-swap loop.
    ''' </summary>
    Public Sub SubscribeViewModeChanged(handler As ItemHandler)
        Dim current As ItemHandler = MenuChecked
        Dim expected As ItemHandler
        Do
            expected = current
            Dim combined As ItemHandler = CType([Delegate].Combine(expected, handler), ItemHandler)
            current = Interlocked.CompareExchange(Of ItemHandler)(MenuChecked, combined, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Removes the handler from MenuChecked.
    ''' </summary>
    Public Sub UnsubscribeViewModeChanged(handler As ItemHandler)
        Dim current As ItemHandler = MenuChecked
        Dim expected As ItemHandler
        Do
            expected = current
            Dim remaining As ItemHandler = CType([Delegate].Remove(expected, handler), ItemHandler)
            current = Interlocked.CompareExchange(Of ItemHandler)(MenuChecked, remaining, expected)
        Loop While current IsNot expected
    End Sub

    ''' <summary>
    ''' Called by both constructors; the context menu created here is the one that Dispose releases.
    ''' </summary>
    Private Sub ApplyDefaultLayout()
        AutoSize = True
        HasBorder = False
        ScrollBarMode = ScrollBars.Both
        Colors = BarImageRenderer.SkinColors.ListColors
        HeaderColor = BarImageRenderer.SkinColors.PanelColors(0).Header.BackColor
        ShowGridLines = False
        SelectionMode = SelectionMode.MultiExtended
        MyBase.ContextMenuStrip = New PlacedContextMenu()
    End Sub

    ''' <summary>
    ''' Aborts any running worker before it releases the two context menus, and does so whatever the
    ''' value of disposing.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        AbortWorkerThread()
        If _contextMenu2 IsNot Nothing Then
            _contextMenu2.Dispose()
        End If
        If MyBase.ContextMenuStrip IsNot Nothing Then
            MyBase.ContextMenuStrip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides Sub ApplyLayout(Optional resetWidths As Boolean = False)
        MyBase.ApplyLayout(resetWidths)
        Dim itemHeight As Integer
        Dim newColumns As ListColumn()
        Dim artworkWidth As Integer
        Dim gridRowHeight As Integer
        Dim podcastWidth As Integer
        ' Worked out before _viewMode is updated, so it compares the previous effective mode with
        ' the new theme: it is True only when the style stays LargeAlbumAndTracks but the layout
        ' switches between the grid and the list form.
        Dim needsReload As Boolean = ViewState.Style = ThumbnailMode.LargeAlbumAndTracks AndAlso (_viewMode = ThumbnailMode.GridAlbumAndTracks AndAlso ViewState.Theme.Layout = 0 OrElse _viewMode = ThumbnailMode.LargeAlbumAndTracks AndAlso ViewState.Theme.Layout = ColumnFormatter.Grid)
        ' Forces a refit when the caller asks for one, or when auto-fit is on but the previous
        ' pass was not fitting.
        If resetWidths OrElse Settings.AutoFitColumns AndAlso Not FitColumns Then
            ColumnsFitted = False
        End If
        ' NowPlaying and Sidebar panels always fit their columns, whatever the auto-fit setting.
        FitColumns = Settings.AutoFitColumns OrElse PanelStyle = ViewKind.NowPlaying OrElse PanelStyle = ViewKind.Sidebar
        _viewMode = ViewState.Style
        If _viewMode = ThumbnailMode.LargeAlbumAndTracks AndAlso ViewState.Theme.Layout = ColumnFormatter.Grid Then
            _viewMode = ThumbnailMode.GridAlbumAndTracks
        End If
        ' Relies on _viewMode having just been set above; in grid mode it returns 0.
        FrozenColumnCount = ComputeHeaderRowCount()
        HeaderLines = 1
        Metrics.RowSpacing = 0
        If _viewMode <> 0 Then
            ViewState.PrimaryTag = TagCode.None
        End If
        IsGridMode = False
        ' Tile mode uses a single column as wide as the view minus the vertical scroll bar, with
        ' no column definitions and no sorting; the row height comes from the thumbnail fields.
        If _viewMode = ThumbnailMode.Thumbnail Then
            FrozenColumnCount = 0
            SetItemDrawMode(ItemDrawMode2.Tiles, True)
            Metrics.RowSpacing = DisplayScale.ScaleTable(1)
            FitColumns = True
            ViewState.Expanded = True
            ViewState.Columns = New ColumnDefinition() {}
            Columns = New ListColumn() {New ListColumn(TagCache.GetTagInfo(CType(0, TagCode)))}
            Columns(0).Width = AvailableWidth - Settings.SkinSettings.ScaledVerticalScrollBarWidth()
            ViewState.Items = New ColumnSort() {}
            SortColumns = New ColumnSort() {}
            RowHeight = GetThumbnailRowHeight(ViewState.ShowHeaders)
        Else
            Dim column As ColumnDefinition
            ' Grid mode also uses a single full-width column. Row height is LineHeight + 6 +
            ' ScaleTable(2), and High row padding adds another ScaleTable(2).
            If _viewMode = ThumbnailMode.GridAlbumAndTracks Then
                IsGridMode = True
                FitColumns = True
                SetItemDrawMode(ItemDrawMode2.Tiles, True)
                Columns = New ListColumn() {New ListColumn(TagCache.GetTagInfo(CType(0, TagCode)))}
                Columns(0).Width = AvailableWidth - Settings.SkinSettings.ScaledVerticalScrollBarWidth()
                SortColumns = New ColumnSort() {}
                gridRowHeight = DisplayScale.LineHeight + 6 + DisplayScale.ScaleTable(2)
                Dim gridSpacing As Priority2 = Settings.RowPadding
                If gridSpacing = Priority2.High Then
                    gridRowHeight += DisplayScale.ScaleTable(2)
                End If
                RowHeight = gridRowHeight
            Else
                SetItemDrawMode(ViewState.Sort, True)
                ' A leading Artwork column is dropped while PrimaryTag is set: the other
                ' definitions shift left one place and the array shrinks. For example, [Artwork,
                ' Title, Artist] becomes [Title, Artist].
                If ViewState.Columns(0).Code = TagCode.Artwork AndAlso ViewState.PrimaryTag <> 0 Then
                    Array.Copy(ViewState.Columns, 1, ViewState.Columns, 0, ViewState.Columns.Length - 1)
                    Array.Resize(ViewState.Columns, ViewState.Columns.Length - 1)
                End If
                ' When fitting has just been switched off and the column count is unchanged, the
                ' widths from the fitted pass are stored as minimum widths and weights, so the
                ' columns keep their visible size.
                If _wasCompactMode AndAlso Not FitColumns AndAlso ViewState.Columns.Length = Columns.Length Then
                    For i As Integer = 0 To Columns.Length - 1
                        ViewState.Columns(i).MinWidth = Columns(i).Width
                        ViewState.Columns(i).Weight = Columns(i).Width
                    Next
                End If
                ' VB array bounds are inclusive, so this holds exactly one ListColumn per
                ' definition.
                newColumns = New ListColumn(ViewState.Columns.Length - 1) {}
                For j As Integer = 0 To ViewState.Columns.Length - 1
                    column = ViewState.Columns(j)
                    newColumns(j) = New ListColumn(column)
                    Select Case column.Code
                        ' For podcast sources, the Origin column gets a fixed width: min, max and
                        ' width are all ScaleTable(19).
                        Case TagCode.Origin
                            If ViewState.SourceInfo.Kind = PlaylistKind.Podcast Then
                                Dim originColumn As ListColumn = newColumns(j)
                                originColumn.Caption = "~origin~"
                                originColumn.Width = DisplayScale.ScaleTable(19)
                                originColumn.MinWidth = DisplayScale.ScaleTable(19)
                                originColumn.MaxWidth = DisplayScale.ScaleTable(19)
                            End If
                        ' A Playlists column needs playlist data; OnPlaylistsLoaded is handed over
                        ' as the completion callback, and the returned flag is kept in
                        ' _playlistsLoaded.
                        Case TagCode.Playlists
                            _awaitingHandle = False
                            _playlistsLoaded = AppState.AppHost.EnsurePlaylistsLoaded(True, New MethodInvoker(AddressOf OnPlaylistsLoaded))
                    End Select
                Next
                ' Base row height is a text line plus ScaleTable(4) plus the view indent; Medium
                ' padding adds ScaleTable(2) and High padding adds ScaleTable(5).
                itemHeight = DisplayScale.LineHeight + DisplayScale.ScaleTable(4) + ViewState.Indent
                Select Case Settings.RowPadding
                    Case Priority2.Medium
                        itemHeight += DisplayScale.ScaleTable(2)
                    Case Priority2.High
                        itemHeight += DisplayScale.ScaleTable(5)
                End Select
                ' For podcasts, the first column after any Artwork column is pinned to BaseUnit +
                ' ScaleTable(2).
                If ViewState.SourceInfo.Kind = PlaylistKind.Podcast Then
                    podcastWidth = DisplayScale.BaseUnit + DisplayScale.ScaleTable(2)
                    Dim podcastColumn As ListColumn = newColumns(If(ViewState.Columns(0).Code = TagCode.Artwork, 1, 0))
                    podcastColumn.Width = podcastWidth
                    podcastColumn.MinWidth = podcastWidth
                    podcastColumn.MaxWidth = podcastWidth
                End If
                ' The artwork column is square to the row. Radio rows are 3 lines of (LineHeight +
                ' ScaleTable(2)) plus ScaleTable(4) when PictureSize is Medium, and 2 lines
                ' otherwise. Other sources use 3 line heights for Medium and 2 for Small, each
                ' plus ScaleTable(3) for the width. SmallAlbumAndTracks sets the artwork width to
                ' 0.
                If ViewState.Columns(0).Code = TagCode.Artwork Then
                    Dim mode As ThumbnailMode = _viewMode
                    If mode >= 0 AndAlso mode <= 1 Then
                        If _viewMode = ThumbnailMode.SmallAlbumAndTracks Then
                            artworkWidth = 0
                        ElseIf ViewState.SourceInfo.Kind = PlaylistKind.Radio Then
                            itemHeight = (DisplayScale.LineHeight + DisplayScale.ScaleTable(2)) * If(SettingsHub.NowPlayingPictureSettings.PictureSize <> ArtworkSize.Medium, 2, 3) + DisplayScale.ScaleTable(4)
                            artworkWidth = itemHeight
                        ElseIf SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Medium Then
                            itemHeight = DisplayScale.LineHeight * 3
                            artworkWidth = itemHeight + DisplayScale.ScaleTable(3)
                        ElseIf SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Small Then
                            itemHeight = DisplayScale.LineHeight * 2
                            artworkWidth = itemHeight + DisplayScale.ScaleTable(3)
                        Else
                            artworkWidth = itemHeight + DisplayScale.ScaleTable(3)
                        End If
                        newColumns(0).Caption = ""
                        newColumns(0).MinWidth = artworkWidth
                        newColumns(0).MaxWidth = artworkWidth
                        newColumns(0).Width = artworkWidth
                    End If
                    ' Runs whenever the first column is Artwork, even outside modes 0 and 1, and
                    ' expects a second column to exist.
                    ConfigureAlbumColumn(newColumns(1))
                End If
                Columns = newColumns
                ' Passes refit False because fitting happens once, further down.
                SetRankColumnWidth(RankInsertIndex, False)
                RowHeight = itemHeight
            End If
        End If
        ' Checkable views cannot be sorted, so their sort list is emptied. Otherwise sorting is
        ' turned back on only when the context still held by ColumnHost was checkable; that
        ' context is replaced only at the end of this method.
        If ViewState.Checkable Then
            AllowSort = False
            ViewState.Padding = SortMode.None
            ViewState.Items = New ColumnSort() {}
        ElseIf ViewState.Checkable <> ColumnHost.Context.Checkable Then
            AllowSort = True
        End If
        SortColumns = ViewState.Items
        ' Grid mode is never marked as fitted; other fitting layouts run FitColumnWidths only when
        ' they are not fitted yet.
        If Not FitColumns OrElse _viewMode = ThumbnailMode.GridAlbumAndTracks Then
            ColumnsFitted = False
        ElseIf FitColumns AndAlso Not ColumnsFitted Then
            FitColumnWidths()
        End If
        _wasCompactMode = FitColumns
        ColumnHost.Theme = Colors
        ColumnHost.ColorScheme = Colors
        ColumnHost.ApplyFonts(GridFonts)
        ' _gridTheme is filled once from the skin. If the skin has no hover colours, they are
        ' derived from the list colours with Shade(0.1).
        If _gridTheme.Normal.BackColor.IsEmpty Then
            _gridTheme = BarImageRenderer.SkinColors.Grid.HoverColors
            If _gridTheme.Normal.HoverColor.IsEmpty Then
                _gridTheme.Normal.HoverColor = Colors.Normal.Shade(0.1)
                _gridTheme.Selected.HoverColor = Colors.Selected.Shade(0.1)
                _gridTheme.Pressed.HoverColor = Colors.Pressed.Shade(0.1)
            End If
        End If
        ColumnHost.HoverPalette = _gridTheme
        ViewState.DropEffect = DragDropUtil.GetDropEffect(ViewState.SourceInfo.Kind, False)
        If Not FitColumns Then
            UpdateColumnLayout()
        End If
        ' Assigned only after the checkable comparison above, which needs the previous context.
        ColumnHost.Context = ViewState
        ColumnHost.IsLoading = needsReload
        ColumnHost.ApplyLayout(False)
        ' A switch between the grid and list forms restarts the worker so the rows are rebuilt for
        ' the new form.
        If needsReload Then
            RunWorker(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Base height depends on header visibility and thumbnail size. Each of the three configured
    ''' fields that is non-zero then adds star height plus ScaleTable(6) for rating tags, or the
    ''' font height (LineHeight when no font is set) for other tags, plus row padding. Example:
    ''' headers hidden, Large thumbs, two text fields without fonts, Medium padding gives
    ''' ScaleTable(25) + 2 × (LineHeight + ScaleTable(2)).
    ''' </summary>
    Public Shared Function GetThumbnailRowHeight(showHeaders As Boolean) As Integer
        Dim height As Integer
        If showHeaders Then
            height = DisplayScale.ScaleTable(6)
        Else
            Select Case SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbSize
                Case ArtworkSize.None
                    height = DisplayScale.ScaleTable(6)
                Case ArtworkSize.Large
                    height = DisplayScale.ScaleTable(25)
                Case Else
                    height = DisplayScale.ScaleTable(12)
            End Select
        End If
        For i As Integer = 0 To 2
            Dim fieldTag As TagCode = SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFields(i)
            If fieldTag <> 0 Then
                If TagCache.GetDataType(fieldTag) = DataType.Rating Then
                    height += RatingControl.StarSize.Height + DisplayScale.ScaleTable(6)
                Else
                    Dim thumbFont As Font = SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFonts(i)
                    height += If(thumbFont Is Nothing, DisplayScale.LineHeight, DisplayScale.GetFontHeight(thumbFont))
                End If
                Select Case Settings.RowPadding
                    Case Priority2.Medium
                        height += DisplayScale.ScaleTable(2)
                    Case Priority2.High
                        height += DisplayScale.ScaleTable(4)
                End Select
            End If
        Next
        Return height
    End Function

    ''' <summary>
    ''' Callback for the playlist load started in ApplyLayout. It rebuilds the columns only when a
    ''' refresh was pending and the control has a handle.
    ''' </summary>
    Private Sub OnPlaylistsLoaded()
        _playlistsLoaded = True
        If _awaitingHandle AndAlso IsHandleCreated Then
            RefreshColumns()
            _awaitingHandle = False
        End If
    End Sub

    ''' <summary>
    ''' When no worker is alive, _previousThread is cleared; otherwise the aborted thread is kept in
    ''' _previousThread so JoinWorkerThread can wait for it to finish unwinding.
    ''' </summary>
    Private Sub AbortWorkerThread()
        If _refreshThread Is Nothing OrElse Not _refreshThread.IsAlive Then
            _previousThread = Nothing
            Return
        End If
        _previousThread = _refreshThread
        _refreshThread.Abort()
    End Sub

    ''' <summary>
    ''' Blocks the caller until the previously replaced worker has ended, then drops the reference.
    ''' </summary>
    Private Sub JoinWorkerThread()
        If _previousThread IsNot Nothing AndAlso _previousThread.IsAlive Then
            _previousThread.Join()
            _previousThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Clears the sort (invalidating only if there was one), resets the rank index and empties the
    ''' grid.
    ''' </summary>
    Public Sub ResetContent()
        MyBase.OnResetRequested()
        If SortColumns.Length > 0 Then
            SortColumns = New ColumnSort() {}
            Invalidate()
        End If
        RankInsertIndex = 0
        ColumnHost.SetTracks(Nothing, False)
    End Sub

    Protected Overrides ReadOnly Property GetInnerPadding As Padding
        Get
            ' Right inset is ScaleTable(2) minus the renderer's text padding; bottom inset is
            ' ScaleTable(1).
            Return New Padding(0, 0, DisplayScale.ScaleTable(2) - TextRenderHelper.MeasureTextPadding(), DisplayScale.ScaleTable(1))
        End Get
    End Property

    ''' <summary>
    ''' Saves the current column widths as minimum widths in ViewState. It indexes ViewState.Columns
    ''' by Columns.Length, so both arrays must have the same length; an empty definition list or
    ''' grid mode skips the whole step.
    ''' </summary>
    Protected Overrides Sub ApplyRowHeights()
        If ViewState.Columns IsNot Nothing AndAlso ViewState.Columns.Length > 0 AndAlso _viewMode <> ThumbnailMode.GridAlbumAndTracks Then
            For i As Integer = 0 To Columns.Length - 1
                ViewState.Columns(i).MinWidth = Columns(i).Width
            Next
            If _viewMode = ThumbnailMode.LargeAlbumAndTracks Then
                ColumnHost.ApplyItemSize()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts the fixed leading columns: 1, plus 1 each for Artwork and the ticked flag, plus 1
    ''' more if the tag at that position is Rank. Example: Artwork present and no tick gives 2; if
    ''' TagAt(2) is Rank, the result is 3.
    ''' </summary>
    Private Function ComputeHeaderRowCount() As Integer
        Dim count As Integer
        If _viewMode = ThumbnailMode.GridAlbumAndTracks Then
            count = 0
        Else
            Dim index As Integer = 1
            If FindColumnIndex(TagCode.Artwork) <> -1 Then
                index += 1
            End If
            If FindColumnIndex(TagCode.FileTickedFlag) <> -1 Then
                index += 1
            End If
            If TagAt(index) = TagCode.Rank Then
                index += 1
            End If
            count = index
        End If
        Return count
    End Function

    ''' <summary>
    ''' In large album mode with the album column on, this column is captioned Album, resizes freely
    ''' and is reset to 135 scaled pixels whenever it is narrower than its minimum; in every other
    ''' case it becomes a captionless strip about BaseUnit wide.
    ''' </summary>
    Private Sub ConfigureAlbumColumn(column As ListColumn)
        If _viewMode = ThumbnailMode.LargeAlbumAndTracks AndAlso ViewState.Theme.ShowAlbumColumn Then
            column.Caption = TagCache.GetTagName(TagCode.Album)
            column.MinWidth = RatingControl.StarSize.Width + DisplayScale.ScaleTable(6) + DisplayScale.BaseUnit
            If column.Width < column.MinWidth Then
                column.Width = DisplayScale.ScaleValue(135)
            End If
            column.MaxWidth = Integer.MaxValue
            Return
        End If
        column.Caption = ""
        column.MinWidth = DisplayScale.BaseUnit - 1
        column.Width = DisplayScale.BaseUnit - 1
        column.MaxWidth = DisplayScale.BaseUnit
    End Sub

    Public Function IsDataReady() As Boolean
        ' Reports whether ColumnHost is sorted by rank.
        Return ColumnHost.IsSortedByRank()
    End Function

    ''' <summary>
    ''' True only for expanded views that are either not now-playing or playlist sources, or that
    ''' use the LargeAlbumAndTracks style; SetRankColumnWidth then hides the rank column.
    ''' </summary>
    Private Function ShouldShowPlaceholder() As Boolean
        Dim result As Boolean
        If Not ViewState.Expanded Then
            result = False
        Else
            result = Not ViewState.IsNowPlayingOrPlaylist() OrElse ViewState.Style = ThumbnailMode.LargeAlbumAndTracks
        End If
        Return result
    End Function

    ''' <summary>
    ''' Only the first Rank column is changed. The width is taken from the digit count of rank; for
    ''' example, 1500 uses _rankWidths(2), measured for "9999". -1 gives 0, and any other value
    ''' below 100 (negative ones included) uses the two-digit width. An inline sort indicator adds
    ''' ScaleTable(6).
    ''' </summary>
    Public Sub SetRankColumnWidth(rank As Integer, refit As Boolean)
        Dim width As Integer
        If IsLayoutReady AndAlso _viewMode <> ThumbnailMode.Thumbnail AndAlso _viewMode <> ThumbnailMode.GridAlbumAndTracks Then
            If ShouldShowPlaceholder() Then
                rank = -1
            ElseIf _rankOverride <> -1 Then
                rank = _rankOverride
            End If
            For i As Integer = 0 To ViewState.Columns.Length - 1
                If ViewState.Columns(i).Code = TagCode.Rank Then
                    Dim column As ListColumn = Columns(i)
                    Select Case rank
                        Case -1
                            width = 0
                        Case Is < 100
                            width = _rankWidths(0)
                        Case 100 To 999
                            width = _rankWidths(1)
                        Case 1000 To 9999
                            width = _rankWidths(2)
                        Case 10000 To 99999
                            width = _rankWidths(3)
                        Case Is > 99999
                            width = _rankWidths(4)
                    End Select
                    If SortIndicator = SortIndicatorStyle.Inline AndAlso rank <> -1 Then
                        width += DisplayScale.ScaleTable(6)
                    End If
                    ' The stored definition is always updated, but the live column is changed, and
                    ' refitted, only when its minimum width differs.
                    ViewState.Columns(i).MinWidth = width
                    ViewState.Columns(i).Weight = 0.0
                    ViewState.Columns(i).Position = width
                    ViewState.Columns(i).MaxWidth = width
                    If column.MinWidth <> width Then
                        column.Width = width
                        column.Weight = 0.0
                        column.MinWidth = width
                        column.MaxWidth = width
                        If FitColumns Then
                            If refit Then
                                FitColumnWidths()
                            End If
                        End If
                    End If
                    Invalidate()
                    Return
                End If
            Next
        End If
    End Sub

    Public Overrides ReadOnly Property Focused As Boolean
        Get
            Return MyBase.Focused OrElse ColumnHost.Focused
        End Get
    End Property

    Public Overrides ReadOnly Property CanSelect As Boolean
        Get
            Return MyBase.CanSelect
        End Get
    End Property

    Public Overrides WriteOnly Property IsActive As Boolean
        Set(value As Boolean)
            MyBase.IsActive = value
            If value Then
                ColumnHost.FocusGrid()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Turns the sort list into tags, skipping positions whose tag is 0. A StatusAlert sort is
    ''' reported as Album when ConfigureAlbumColumn has captioned that column Album.
    ''' </summary>
    Public Function GetDisplayedTags() As List(Of SortColumn)
        Dim displayedTag As TagCode
        Dim result As New List(Of SortColumn)()
        If SortColumns IsNot Nothing Then
            Dim sort As ColumnSort
            For i As Integer = 0 To SortColumns.Length - 1
                sort = SortColumns(i)
                displayedTag = TagAt(sort.Column)
                If displayedTag <> 0 Then
                    If displayedTag = TagCode.StatusAlert AndAlso _viewMode = ThumbnailMode.LargeAlbumAndTracks AndAlso ViewState.Theme.ShowAlbumColumn Then
                        displayedTag = TagCode.Album
                    End If
                    result.Add(New SortColumn(displayedTag, sort.Order))
                End If
            Next
        End If
        Return result
    End Function

    Public ReadOnly Property GetSourceType As ViewKey Implements IGridSource.GetSourceType
        Get
            Return ViewState.SourceInfo
        End Get
    End Property

    Public Function GetItemCount() As Integer
        Return ColumnHost.CountVisibleItems()
    End Function

    Public Function GetTrackAt(index As Integer) As MediaFile
        Return ColumnHost.GetTrackAt(index)
    End Function

    Private Function GetVisibleItems() As IndexedList(Of MediaFile) Implements IGridSource.GetVisibleItems
        Return ColumnHost.GetVisibleTracks()
    End Function

    Public Function GetSelectedItems() As IndexedList(Of MediaFile) Implements IGridSource.GetSelectedItems
        Return ColumnHost.GetSelectedTracks()
    End Function

    Private Function GetMatchingItems() As IndexedList(Of MediaFile) Implements IGridSource.GetMatchingItems
        Return ColumnHost.SelectMatchingTracks()
    End Function

    Public Function GetTracksForAction(action As QueueAction) As IndexedList(Of MediaFile) Implements IGridSource.GetTracksForAction
        Return ColumnHost.ResolveTracks(action)
    End Function

    Public Function GetSelectedIndices(mode As InsertMode) As Integer() Implements IGridSource.GetSelectedIndices
        Return ColumnHost.GetSelectedItemIndices(mode)
    End Function

    Public Function GetRowCount() As Integer Implements IGridSource.GetRowCount
        Return ColumnHost.Rows.GetCount()
    End Function

    Public Sub OnCollapsedChanged(Optional collapsed As Boolean = True) Implements IGridSource.OnCollapsedChanged
        ColumnHost.OnCollapsedChanged(collapsed)
        ' After the grid handles the change, an ActionPerformed event is raised with empty
        ' arguments.
        OnActionPerformed(New ActionEventArgs())
    End Sub

    Public Sub ResetScrollOffset()
        ColumnHost.ScrollOffset = 0
    End Sub

    Public Function SelectTrack(file As MediaFile) As Boolean
        Return ColumnHost.SelectTrackRow(file)
    End Function

    Public Function SelectRow(index As Integer) As Boolean Implements IGridSource.SelectRow
        Return ColumnHost.SelectRowByIndex(index)
    End Function

    Public Sub RefreshItemCache()
        ColumnHost.ScrollToPlayingTrack()
    End Sub

    Public Sub ScrollToFocused() Implements IGridSource.ScrollToFocused
        ' Scrolls so that the focused row is in view.
        EnsureVisible(FocusedIndex)
    End Sub

    Public Function GetSortOrder() As PlayNode
        Return ColumnHost.SaveViewState(False)
    End Function

    Public Sub AddTrack(file As MediaFile)
        ColumnHost.AddTrack(file)
    End Sub

    ''' <summary>
    ''' Aborts any running worker, then runs LoadAndSort on a new background thread so it does not
    ''' keep the process alive. The callback is stored as BeforeCallback on the action.
    ''' </summary>
    Public Sub LoadTracks(files As List(Of MediaFile), append As Boolean, enableAfter As Boolean, node As PlayNode, callback As MethodInvoker)
        Dim action As LoadTracksAction = Nothing
        action = New LoadTracksAction(action)
        action.Owner = Me
        action.Items = files
        action.Append = append
        action.EnableAfter = enableAfter
        action.Result = node
        action.BeforeCallback = callback
        AbortWorkerThread()
        _refreshThread = New Thread(AddressOf action.LoadAndSort) With {.IsBackground = True}
        _refreshThread.Start()
    End Sub

    Public Sub SetTracks(files As List(Of MediaFile))
        ColumnHost.SetTracks(files.ToArray(), False)
    End Sub

    ''' <summary>
    ''' Unlike LoadTracks and StartFilter, this does not abort the running worker; it only records
    ''' it in _previousThread before starting a new thread, which is not marked as background.
    ''' </summary>
    Public Sub RunWorker(callback As MethodInvoker)
        Dim worker As New InvokeWorker()
        worker.Owner = Me
        worker.OnDone = callback
        _previousThread = _refreshThread
        _refreshThread = New Thread(AddressOf worker.Execute)
        _refreshThread.Start()
    End Sub

    ''' <summary>
    ''' Clears explicit sorts and switches between rank order and random order. Only rank order
    ''' calls OnColumnsLaidOut; both paths then repaint and re-sort on a worker.
    ''' </summary>
    Public Sub SetShuffle(random As Boolean)
        ViewState.Items = New ColumnSort() {}
        If Not random Then
            ViewState.Padding = SortMode.Rank
            ApplyLayout(False)
            OnColumnsLaidOut()
        Else
            ViewState.Padding = SortMode.Random
            ApplyLayout(False)
        End If
        Invalidate()
        RunWorker(Nothing)
    End Sub

    Public Sub ReplaceTrack(oldFile As MediaFile, newFile As MediaFile)
        ' A Nothing replacement passes the old file as both arguments.
        ColumnHost.ReplaceTrack(oldFile, If(newFile, oldFile))
    End Sub

    ''' <summary>
    ''' Checks the changed tag and its album-level counterpart (last played, date added, rating),
    ''' then always clears the aggregate cache. Reselecting takes priority over repainting, and a
    ''' track-number change still repaints when a disc-and-track column is shown. Any exception
    ''' falls back to a plain repaint.
    ''' </summary>
    Public Overridable Sub OnTagsChanged(files As IList(Of MediaFile), changedTag As TagCode)
        Try
            Dim needsRepaint As Boolean = False
            Dim needsReselect As Boolean = False
            CheckTagAffected(changedTag, needsRepaint, needsReselect)
            Select Case changedTag
                Case TagCode.FileLastPlayed
                    CheckTagAffected(TagCode.AlbumLastPlayed, needsRepaint, needsReselect)
                Case TagCode.FileDateAdded
                    CheckTagAffected(TagCode.AlbumDateAdded, needsRepaint, needsReselect)
                Case TagCode.Rating
                    CheckTagAffected(TagCode.RatingAlbum, needsRepaint, needsReselect)
            End Select
            AppState.AggregateFunctions.ClearCache()
            If needsReselect Then
                ColumnHost.SelectTracks(files, True)
            ElseIf needsRepaint Then
                ColumnHost.Invalidate()
            ElseIf changedTag = TagCode.TrackNo AndAlso FindColumnIndex(TagCode.DiscAndTrackNo) <> -1 Then
                ColumnHost.Invalidate()
            End If
        Catch ex As Exception
            ColumnHost.Invalidate()
        End Try
    End Sub

    ''' <summary>
    ''' Tag code 0 counts as every tag, so it sets both flags. The mode-specific checks below add
    ''' further reasons. Because ElseIf order matters, the header-or-title check also runs first in
    ''' grid mode.
    ''' </summary>
    Private Sub CheckTagAffected(changedTag As TagCode, ByRef needsRepaint As Boolean, ByRef needsReselect As Boolean)
        If changedTag = 0 OrElse FindColumnIndex(changedTag) <> -1 OrElse changedTag = TagCode.ReplayGainTrack AndAlso FindColumnIndex(TagCode.ReplayGainAlbum) <> -1 Then
            needsRepaint = True
        End If
        If changedTag = 0 OrElse changedTag = TagCode.Artwork Then
            needsReselect = True
        End If
        ' In mode 0, reselecting is needed only when an Artwork column is shown.
        If _viewMode = 0 Then
            needsReselect = needsReselect AndAlso Not (FindColumnIndex(TagCode.Artwork) = -1)
        ElseIf _viewMode = ThumbnailMode.Thumbnail Then
            For i As Integer = 0 To 2
                If ViewState.ColumnTags(i) = changedTag OrElse ViewState.GroupTags(i) = changedTag Then
                    needsRepaint = True
                    Exit For
                End If
            Next
        ElseIf _viewMode <> ThumbnailMode.SmallAlbumAndTracks AndAlso (ViewState.Theme.HeaderTags(0) = changedTag OrElse ViewState.Theme.TitleTags(1) = changedTag) Then
            needsRepaint = True
        ElseIf _viewMode = ThumbnailMode.GridAlbumAndTracks Then
            Select Case changedTag
                Case TagCode.Artist, TagCode.Title, TagCode.RatingLoveBan, TagCode.Rating
                    needsRepaint = True
            End Select
            For k As Integer = 0 To 3
                If ViewState.Theme.GridTags(k) = changedTag Then
                    needsRepaint = True
                    Exit For
                End If
            Next
        Else
            ' Album header tags force a reselect. A rating change also does so for a RatingAlbum
            ' header when album ratings are calculated automatically.
            Dim albumRating As Boolean = changedTag = TagCode.Rating AndAlso TagSettings.TagWriteSettings.AutoCalcAlbumRatings
            For j As Integer = 1 To 6
                If ViewState.Theme.HeaderTags(j) = changedTag Then
                    needsReselect = True
                    Exit For
                End If
                If albumRating AndAlso ViewState.Theme.HeaderTags(j) = TagCode.RatingAlbum Then
                    needsReselect = True
                    Exit For
                End If
            Next
        End If
        ' Each virtual tag that depends on a non-standalone changed tag is checked with the same
        ' rules through recursion, so its columns and headers count as affected too.
        If changedTag <> 0 AndAlso Not TagReader.MediaCatalog.TagRegistry.IsStandalone(changedTag) Then
            For Each linkedTag As TagCode In TagReader.MediaCatalog.TagRegistry.VirtualTags
                If TagReader.MediaCatalog.TagRegistry.DependsOn(linkedTag, changedTag) Then
                    CheckTagAffected(linkedTag, needsRepaint, needsReselect)
                End If
            Next
        End If
    End Sub

    Public Sub ReloadData()
        ColumnHost.PlayDroppedTracks()
    End Sub

    Public Sub ReloadView()
        ColumnHost.InsertDroppedTracks()
    End Sub

    Public Sub RepaintRows()
        ColumnHost.ActivateSelectedCell()
    End Sub

    ''' <summary>
    ''' Aborts any running worker and applies the filter text on a new thread, which is not marked
    ''' as background.
    ''' </summary>
    Public Sub StartFilter(text As String)
        Dim action As FilterAction = Nothing
        action = New FilterAction(action)
        action.Owner = Me
        action.FilterText = text
        AbortWorkerThread()
        Dim start As New ThreadStart(AddressOf action.ApplyFilter)
        _refreshThread = New Thread(start)
        _refreshThread.Start()
    End Sub

    Public Function GetTitleText() As String
        ' Returns ColumnHost's export text, built with the flag set to True.
        Return ColumnHost.BuildExportText(True)
    End Function

    Public Overridable Function FindItem(text As String, Optional kind As ActionKind = ActionKind.Select, Optional valueType As DataType = DataType.String) As Boolean
        Return ColumnHost.FindMatchingItem(text, kind, valueType)
    End Function
End Class
