''' <summary>
''' Keeps named window layouts as files in the data folder's Saved Settings\Layouts folder, and
''' shows the playback queue in a panel that has its own track grid, find bar and context menu.
''' LayoutSettings is static. It caches the sorted list of layout names, remembers which layout is
''' active, and saves or loads the main form and panel settings under the layout flag.
''' NowPlayingPanel wraps a NowPlayingTrackList and passes its IGridSource calls straight through to
''' it. It writes column changes back to the sidebar or bottom panel settings and raises Action for
''' grid item actions. The list reloads itself from NowPlayingQueue events and shows either the
''' whole queue or only the upcoming tracks.
''' </summary>
Friend NotInheritable Class LayoutSettings
    Public Shared Function IsLayoutCacheEmpty() As Boolean
        ' True until GetLayoutNames has built the cache, and again after ClearLayoutCache.
        Return layoutList Is Nothing
    End Function

    Public Shared Sub ClearLayoutCache()
        ' The next GetLayoutNames call rescans the layouts folder.
        layoutList = Nothing
    End Sub

    Public Shared Sub ClearCurrentLayoutName()
        ' Makes the default layout the active one for the next save, load or comparison.
        layName = Nothing
    End Sub

    Public Shared Function GetLayoutNames() As String()
        ' The scan runs only while the cache is empty, so new or deleted layout files stay unseen
        ' until ClearLayoutCache is called.
        If layoutList Is Nothing Then
            Dim paths As New List(Of String)
            Try
                Dim folder As FolderPath = FolderPath.Create(AppEnvironment.DataFolder, "Saved Settings\Layouts")
                For Each layoutFile As FilePath2 In FileServices.FileServices.FileSearch.FindFiles(folder, "*.tab-layout", FileServices.SearchOption.TopLevelOnly, False)
                    ' Only the base name is kept, so "Work.tab-layout" is listed as "Work".
                    paths.Add(layoutFile.GetNameWithoutExtension())
                Next
                ' A case-insensitive ordinal sort, so "alpha" and "Beta" stay in alphabetical
                ' order whatever their case.
                paths.Sort(StringComparer.OrdinalIgnoreCase)
            Catch
            End Try
            ' This runs even when the scan failed, so an error caches whatever names were gathered
            ' before it, which may be none, and that result is returned until the cache is
            ' cleared.
            layoutList = paths.ToArray
        End If
        Return layoutList
    End Function

    Public Shared Function IsDifferentLayout(ByVal layoutPath As String) As Boolean
        ' The comparison ignores case, and two Nothing values compare equal, so the default layout
        ' is never different from itself.
        Return String.Compare(layoutPath, layName, StringComparison.OrdinalIgnoreCase) <> 0
    End Function


    ''' <summary>
    ''' If not already loaded, loads settings stored in the named layout file to the current settings
    ''' </summary>
    ''' <param name="layoutName">The name of the layout file to load. If null, load the default layout</param>
    ''' <remarks></remarks>
    Public Shared Function LoadLayout(ByVal layoutName As String, ByVal doSave As Boolean) As Boolean
        ' Same name, ignoring case, including both being Nothing for the default. Nothing is read
        ' from disk here. Only the main form's SavedLayout is refreshed: cleared for the default,
        ' or captured from the current layout for a named one.
        If String.Compare(layoutName, layName, StringComparison.OrdinalIgnoreCase) = 0 Then
            If layName Is Nothing Then
                SettingsHub.MainFormSettings.SavedLayout = Nothing
            Else
                SettingsHub.MainFormSettings.SavedLayout = StatusReporter.CaptureLayout()
            End If
            Return True
        Else
            Try
                If doSave Then
                    ' The outgoing layout is written under its old name before layName changes, so
                    ' its edits are not lost.
                    SaveCurrentLayout()
                End If
                ' A Nothing name reads Default.dat. Any other name reads name.tab-layout in the
                ' same folder.
                Dim reader As New SettingsReader(TempFiles.ResolveFile(AppEnvironment.DataFolder, "Saved Settings\Layouts", If(layoutName Is Nothing, "Default.dat", layoutName & ".tab-layout")), False, Nothing)
                ' Both settings groups read from the same reader in this order. SaveCurrentLayout
                ' writes them in the same order.
                SettingsHub.MainFormSettings.Load(reader, SaveFlags.Layout)
                SettingsHub.PanelLayoutSettings.Load(reader, SaveFlags.Layout)
                ' layName is set only after both loads succeed.
                layName = layoutName
            Catch
                ' On any failure the active layout reverts to the default and the caller gets
                ' False. Settings loaded before the failure stay applied.
                layName = Nothing
                Return False
            End Try
        End If
        Return True
    End Function

    Public Shared Sub SaveCurrentLayout()
        Try
        Finally
            ' The target file follows the same naming rule as LoadLayout: Default.dat when no
            ' layout is active, otherwise layName.tab-layout.
            Dim file As New XmlSettingsWriter(TempFiles.ResolveFile(AppEnvironment.DataFolder, "Saved Settings\Layouts", If(layName Is Nothing, "Default.dat", layName & ".tab-layout")))
            Try
                ' The XML declaration and the root element are written by hand around the two Save
                ' calls. The closing tag must come after both.
                file.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
                file.WriteLine("<ApplicationSettings xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">")
                SettingsHub.MainFormSettings.Save(file, SaveFlags.Layout)
                SettingsHub.PanelLayoutSettings.Save(file, SaveFlags.Layout)
                file.WriteLine("</ApplicationSettings>")
            Finally
                ' The writer is disposed even if a Save throws, which releases the file.
                CType(file, IDisposable).Dispose()
            End Try
        End Try
    End Sub

    Public Shared Sub SwitchLayout(ByVal layoutPath As String)
        ' The first save stores the current settings under the old name. The second, after the
        ' rename, writes the same settings to the new name, so the new layout starts as a copy of
        ' the current one.
        SaveCurrentLayout()
        layName = layoutPath
        SaveCurrentLayout()
    End Sub

    ''' <summary>
    ''' The name of the active layout, without extension. Nothing means the default layout,
    ''' Default.dat.
    ''' </summary>
    Private Shared layName As String = Nothing
    ''' <summary>
    ''' The cached sorted layout names. Nothing means they have not been scanned yet.
    ''' </summary>
    Private Shared layoutList As String()
End Class

Partial Friend Class NowPlayingPanel
    Inherits TooltipControl
    Implements IGridSource, IColorSource, IChildContainer

    ''' <summary>
    ''' Raised, with this panel as sender, whenever the inner track list reports an item action.
    ''' </summary>
    Public Event Action As NowPlayingActionHandler

    ''' <summary>
    ''' The panel's own view settings. The constructor fills them from the sidebar settings, and the
    ''' layout handlers keep Columns and Items in step with the inner list.
    ''' </summary>
    Public _viewState As ListLayout = Nothing
    Public _primaryData As ColorSchemeSet
    ''' <summary>
    ''' Colour set taken either from the skin's now-playing colours or from the base panel colours,
    ''' as the constructor decides.
    ''' </summary>
    Public _layoutInfo As ThemeDefinitions.ColorSet
    Public _secondaryData As ColorSchemeSet
    Public _tertiaryData As ColorSchemeSet
    Public _accentColor2 As Color = Color.Empty
    ''' <summary>
    ''' Right-aligned text in the header strip, built by UpdateHeaderText. OnPaint draws nothing for
    ''' it while it is Nothing.
    ''' </summary>
    Private _headerText As String
    ''' <summary>
    ''' Where the panel is hosted. It decides whether column changes are saved to the sidebar
    ''' settings or to the bottom panel settings.
    ''' </summary>
    Protected _panelMode As PanelSlot = PanelSlot.None
    Protected ReadOnly _trackList As NowPlayingTrackList
    ''' <summary>
    ''' The find bar is created on first use by ShowFindBar. After that it is only enabled or
    ''' disabled, never released.
    ''' </summary>
    Protected _overlayPanel As FindBar = Nothing

    Public Sub New(ByVal listKind As ViewKind, Optional ByVal hostKind As PanelKind = PanelKind.Control, Optional ByVal existingList As Object = Nothing)
        MyBase.New(hostKind)
        ' A list passed in by the caller is reused as is. Otherwise a new list of the requested
        ' kind is built for the same host kind.
        If existingList Is Nothing Then
            _trackList = New NowPlayingTrackList(listKind, hostKind)
        Else
            _trackList = CType(existingList, NowPlayingTrackList)
        End If
        _trackList.Border = BorderKind.None
        _trackList.ShowHeader = False
        ' An empty now-playing secondary back colour means the skin defines no now-playing
        ' colours. In that case the first panel theme and the base panel colours are used instead.
        If BarImageRenderer.SkinColors.NowPlaying.Secondary.Normal.BackColor.IsEmpty Then
            _primaryData = BarImageRenderer.SkinColors.PanelThemes(0).Theme.Primary
            _secondaryData = BarImageRenderer.SkinColors.DefaultSecondary
            _tertiaryData = BarImageRenderer.SkinColors.PanelThemes(0).Theme.Tertiary
            _layoutInfo = BarImageRenderer.SkinColors.Base.PanelColors
        Else
            _primaryData = BarImageRenderer.SkinColors.NowPlaying.Primary
            _secondaryData = BarImageRenderer.SkinColors.NowPlaying.Secondary
            _tertiaryData = BarImageRenderer.SkinColors.NowPlaying.Tertiary
            _layoutInfo = BarImageRenderer.SkinColors.NowPlaying.LayoutColors
        End If
        TabStop = False
        ' The panel always starts unsorted and shows queue order, with no sort columns.
        _viewState.Padding = SortMode.None
        _viewState.Items = New ColumnSort() {}
        _viewState.SourceInfo = New ViewKey(PlaylistKind.NowPlaying)
        _viewState.Columns = SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.SidebarFields.ToArray()
        _viewState.ColumnTags = SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFields
        _viewState.GroupTags = SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFieldsRight
        _viewState.ColumnFonts = SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFonts
        _viewState.GroupFonts = SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFontsRight
        _viewState.ColumnWidths = SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbWidths
        _viewState.GroupWidths = SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbContrastsRight
        _viewState.Expanded = True
        ' The list is added as a child control before any of its handlers are wired.
        Controls.Add(_trackList)
        _trackList.AddKeyPressHandler(New KeyPressEventHandler(
            Sub(ByVal sender As Object, ByVal e As KeyPressEventArgs)
                ' Only printable characters open the find bar. Control characters such as Enter or
                ' Backspace pass through to the list.
                If Not Char.IsControl(e.KeyChar) Then
                    e.Handled = True
                    ShowFindBar(True)
                    ' ShowFindBar clears the find text, so the typed character is replayed only
                    ' after the bar is shown. Otherwise the clear would wipe it out. SendKeys reads
                    ' + ^ % ~ ( { as keys, so those go in braces, which send the character itself;
                    ' ) and } go as typed, as Mono refuses "{)}" and "{}}".
                    SendKeys.Send(If("+^%~({".IndexOf(e.KeyChar) = -1, CStr(e.KeyChar), "{" & e.KeyChar & "}"))
                End If
            End Sub))
        _trackList.SubscribeLayoutChanged(New EventHandler(
            Sub(ByVal sender As Object, ByVal e As EventArgs)
                ' Pulls the list's current columns and sort items back into the panel view.
                _viewState.Columns = _trackList.ViewState.Columns
                _viewState.Items = _trackList.ViewState.Items
                ' Outside the main panel and floating modes the columns are the sidebar fields.
                ' Inside them, large album-and-tracks style has its own field list, separate from
                ' the other bottom panel styles.
                If _panelMode <> PanelSlot.MainPanel AndAlso _panelMode <> PanelSlot.Floating Then
                    SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.SidebarFields = New List(Of ColumnDefinition)(_viewState.Columns)
                ElseIf _viewState.Style <> ThumbnailMode.LargeAlbumAndTracks Then
                    SettingsHub.NowPlayingFormSettings.NowPlayingBottomPanelSettings.BottomPanelFields = New List(Of ColumnDefinition)(_viewState.Columns)
                Else
                    SettingsHub.NowPlayingFormSettings.NowPlayingBottomPanelSettings.BottomPanelAlbumTrackFields = New List(Of ColumnDefinition)(_viewState.Columns)
                End If
                ApplyState(False)
            End Sub))
        ' Column edits go through OnColumnsChanged, which repeats the same save steps as the
        ' layout-changed handler above.
        _trackList.AddColumnsChangedHandler(New GridControlBase.IndexRangeHandler(AddressOf OnColumnsChanged))
        _trackList.AddItemActionHandler(New GridControlBase.DeviceListCallback(AddressOf OnItemAction))
        ' Only the panel kind of list keeps the header text in step with the activated item.
        If listKind = ViewKind.NowPlayingPanel Then
            _trackList.SubscribeItemActivated(New TrackListView.ItemActivatedHandler(AddressOf UpdateHeaderText))
        End If
    End Sub

    Public Overrides ReadOnly Property Focused() As Boolean
        Get
            ' Focus lives on the inner list, not on the panel.
            Return _trackList.Focused
        End Get
    End Property

    Public Overrides Property Cursor() As Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal value As Cursor)
            MyBase.Cursor = value
            ' Setting the cursor on the panel copies it to the inner list, so it shows over the
            ' grid too.
            _trackList.Cursor = value
        End Set
    End Property

    Public Function IsOverlayVisible() As Boolean
        ' True only when the find bar exists and is enabled.
        Return _overlayPanel IsNot Nothing AndAlso _overlayPanel.IsEnabled()
    End Function

    Public Sub DrawItemAt(ByVal anchor As FileServices.Anchor, ByVal p As Point, ByVal color As Color)
        Dim panelTop As Integer = p.Y
        ' The find bar sits above the list, so an insert marker is moved down by its height while
        ' it is visible.
        If _overlayPanel IsNot Nothing AndAlso _overlayPanel.IsEnabled() Then
            panelTop += _overlayPanel.GetHeight()
        End If
        _trackList.DrawInsertMarker(anchor, New Point(p.X, panelTop), color)
    End Sub

    Public Sub DrawItem(ByVal anchor As FileServices.Anchor, ByVal p As Point)
        ' The marker is drawn straight on the list with the accent colour. Its alpha is the view's
        ' RowHeight, or 200 when RowHeight is 0.
        _trackList.DrawInsertMarker(anchor, p, Color.FromArgb(If(_viewState.RowHeight = 0, 200, _viewState.RowHeight), _themeSet.Normal.AccentColor))
    End Sub

    Private ReadOnly Property ShowsUpcoming As Boolean Implements IColorSource.ShowsUpcoming
        Get
            ' In this panel the Checkable flag means "show upcoming tracks only".
            Return _viewState.Checkable
        End Get
    End Property

    Public ReadOnly Property GetPlaylistSource As ViewKey Implements IGridSource.GetPlaylistSource
        Get
            Return _trackList.GetSourceType()
        End Get
    End Property

    Public Function GetTrackCollection() As IndexedList(Of MediaFile) Implements IGridSource.GetTrackCollection
        ' The cast calls the list's IGridSource implementation explicitly rather than a member of
        ' the list with the same name.
        Return CType(_trackList, IGridSource).GetTrackCollection()
    End Function

    Public Function GetVisibleTracks() As IndexedList(Of MediaFile) Implements IGridSource.GetVisibleTracks
        Return _trackList.GetSelectedItems()
    End Function

    Public Function GetSelectedTracks() As IndexedList(Of MediaFile) Implements IGridSource.GetSelectedTracks
        Return CType(_trackList, IGridSource).GetSelectedTracks()
    End Function

    Public Function GetTracksForAction(ByVal action As QueueAction) As IndexedList(Of MediaFile) Implements IGridSource.GetTracksForAction
        Return _trackList.GetTracksForAction(action)
    End Function

    Public Function GetInsertIndices(ByVal mode As InsertMode) As Integer() Implements IGridSource.GetInsertIndices
        Return CType(_trackList, IGridSource).GetInsertIndices(mode)
    End Function

    Public Function GetTrackCount() As Integer Implements IGridSource.GetTrackCount
        Return _trackList.GetRowCount()
    End Function

    Public Function ContainsTrack(ByVal file As MediaFile) As Boolean
        Return _trackList.ContainsFile(file)
    End Function

    Public Function IsIndexSelected(ByVal index As Integer) As Boolean Implements IGridSource.IsIndexSelected
        Return _trackList.IsIndexSelected(index)
    End Function

    Public Sub ReloadTracks()
        _trackList.RefreshItemCache()
    End Sub

    Public Function ApplyTagValue(ByVal text As String, Optional ByVal kind As ActionKind = ActionKind.Find, Optional ByVal dataKind As MusicBee.DataType = MusicBee.DataType.String) As Boolean Implements IGridSource.ApplyTagValue
        Return _trackList.ApplyTagValue(text, kind, dataKind)
    End Function

    ''' <summary>
    ''' Intentionally empty: this panel has nothing of its own to reset.
    ''' </summary>
    Private Sub ResetChildren() Implements IChildContainer.ResetChildren
    End Sub

    Private Function GetChildren() As IChildContainer() Implements IChildContainer.GetChildren
        ' Child containers are reported by the inner list.
        Return CType(_trackList, IChildContainer).GetChildren()
    End Function

    Public Sub UpdateView(Optional ByVal value As Boolean = True) Implements IGridSource.UpdateView
        _trackList.UpdateView(value)
    End Sub

    Public Sub RefreshView() Implements IGridSource.RefreshView
        _trackList.RefreshView()
    End Sub

    Public Overrides Sub FocusControl()
        CType(_trackList, GridControlBase).FocusControl()
    End Sub

    Public Sub ClearSelection()
        ' Passing Nothing clears every selected row in the list.
        _trackList.SetSelection(Nothing)
    End Sub

    Public Sub SetTagsOnTracks(ByVal files As IList(Of MediaFile), ByVal tag As MusicBee.Media.TagCode) Implements IGridSource.SetTagsOnTracks
        _trackList.SetTagsOnTracks(files, tag)
    End Sub

    Public Sub ApplySortOrder()
        ' Reorders by reloading the data. ApplyReverseOrder below reloads only the view.
        _trackList.ReloadData()
    End Sub

    Public Sub ApplyReverseOrder()
        _trackList.ReloadView()
    End Sub

    Protected Overrides Sub OnPreferredSizeChanged()
        ' A size change re-lays out the list and the find bar.
        ArrangeControls()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim scopeBounds As Rectangle
        If _overlayPanel IsNot Nothing AndAlso _overlayPanel.IsEnabled() Then
            ' The overlay is painted only when it is enabled and its bounds overlap the area being
            ' repainted.
            If _overlayPanel.GetBounds().IntersectsWith(e.ClipRectangle) Then
                Using g As New PaintEventArgs(e.Graphics, e.ClipRectangle)
                    _overlayPanel.PaintOverlay(g)
                End Using
            End If
        End If

        ' While Dragging is set, a header strip is painted at GetHeaderBounds.
        If _viewState.Dragging Then
            scopeBounds = GetHeaderBounds()
            If scopeBounds.IntersectsWith(e.ClipRectangle) Then
                Dim colorTable As ColorScheme = BarImageRenderer.SkinColors.PanelThemes(0).Theme.Tertiary.Normal
                ' When the tertiary and secondary back colours match, the header colour is blended
                ' one percent towards the back so it still differs. colorTable is a local copy, so
                ' the skin's own colour stays unchanged.
                If colorTable.BackColor = BarImageRenderer.SkinColors.PanelThemes(0).Theme.Secondary.Normal.BackColor Then
                    colorTable.BackColor = colorTable.BlendWithBack(0.01)
                End If
                Using backBrush As New SolidBrush(colorTable.BackColor)
                    e.Graphics.FillRectangle(backBrush, scopeBounds)
                End Using
                ' In upcoming mode the strip shows "Upcoming Tracks" on the left. The header text,
                ' when set, goes on the right.
                If _viewState.Checkable Then
                    colorTable.DrawAlignedText(e.Graphics, Localiser.GetText("Main.msg.UpcTracks", "Upcoming Tracks"), Fonts.BaseFont, scopeBounds, ContentAlignment.MiddleLeft, TextFlags.NoPrefix, TextTrimming.None, 0.45)
                End If
                If _headerText IsNot Nothing Then
                    colorTable.DrawAlignedText(e.Graphics, _headerText, Fonts.BaseFont, scopeBounds, ContentAlignment.MiddleRight, TextFlags.NoPrefix, TextTrimming.None, 0.45)
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        If _overlayPanel IsNot Nothing Then
            ' Clicks on the panel itself go to the find bar, which may have been hit while it is
            ' drawn over the panel.
            _overlayPanel.HandleMouseClick(e)
        End If
    End Sub

    Private Sub OnColumnsChanged(ByVal sender As Object, ByVal e As IndexRangeEventArgs)
        _viewState.Columns = _trackList.ViewState.Columns
        _viewState.Items = _trackList.ViewState.Items
        ' Same save rules as the layout-changed handler in the constructor: sidebar fields outside
        ' the main and floating modes, otherwise bottom fields chosen by style.
        If _panelMode <> PanelSlot.MainPanel AndAlso _panelMode <> PanelSlot.Floating Then
            SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.SidebarFields = New List(Of ColumnDefinition)(_viewState.Columns)
        ElseIf _viewState.Style <> ThumbnailMode.LargeAlbumAndTracks Then
            SettingsHub.NowPlayingFormSettings.NowPlayingBottomPanelSettings.BottomPanelFields = New List(Of ColumnDefinition)(_viewState.Columns)
        Else
            SettingsHub.NowPlayingFormSettings.NowPlayingBottomPanelSettings.BottomPanelAlbumTrackFields = New List(Of ColumnDefinition)(_viewState.Columns)
        End If
        ' The panel view is applied again after the save.
        ApplyState(False)
    End Sub

    Private Sub OnItemAction(ByVal sender As Object, ByVal e As ActionEventArgs)
        RaiseEvent Action(Me, e)
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' The find bar gets first chance at command keys. If it handles one, the key goes no
        ' further.
        If _overlayPanel IsNot Nothing AndAlso _overlayPanel.ProcessTabKey(keyData) Then
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function

    Public Function IsOverlayOpen() As Boolean
        Return _overlayPanel IsNot Nothing AndAlso _overlayPanel.IsEnabled()
    End Function

    Public Overridable Sub ShowFindBar(ByVal value As Boolean)
        If value Then
            ' First use: creates the bar, sends its search to OnFindText, and hides it again when
            ' the bar raises its changed event.
            If _overlayPanel Is Nothing Then
                _overlayPanel = New FindBar(Me)
                _overlayPanel.AddActionListener(New FindBar.ActionHandler(AddressOf OnFindText))
                _overlayPanel.AddChangedHandler(New EventHandler(
                    Sub(ByVal sender As Object, ByVal e As EventArgs)
                        ShowFindBar(False)
                    End Sub))
                ArrangeControls()
                OnOverlayToggled()
            ElseIf Not _overlayPanel.IsEnabled() Then
                _overlayPanel.SetEnabled(True)
                ArrangeControls()
                OnOverlayToggled()
            End If
            ' Showing always starts from an empty search, which is why the key handler replays the
            ' typed character afterwards.
            _overlayPanel.ClearText()
        Else
            If _overlayPanel IsNot Nothing AndAlso _overlayPanel.IsEnabled() Then
                _overlayPanel.SetEnabled(False)
                ArrangeControls()
                OnOverlayToggled()
                ' Focus goes back to the list when the bar is hidden, so typing keeps working in
                ' the grid.
                CType(_trackList, GridControlBase).FocusControl()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hook for subclasses, called after every change in the bar's visibility and layout.
    ''' </summary>
    Protected Overridable Sub OnOverlayToggled()
    End Sub

    Private Sub OnFindText(ByVal text As String, ByVal kind As ActionKind)
        _trackList.ApplyTagValue(text, kind, MusicBee.DataType.String)
    End Sub

    Public Sub SetShowUpcoming(ByVal value As Boolean)
        _viewState.Checkable = value
        ' Leaving upcoming mode while not shuffling clears the queue's history before the list
        ' reloads.
        If Not _viewState.Checkable AndAlso Not NowPlayingQueue.IsShuffling() Then
            NowPlayingQueue.ClearHistory()
        End If
        ApplyState(False)
        _trackList.LoadTracks()
    End Sub

    Private Sub UpdateHeaderText()
        If _viewState.Dragging Then
            ' The title text is split at the null character. Only the first two pieces are joined,
            ' so any text after a second null is dropped.
            Dim parts As String() = _trackList.GetTitleText().Split(New Char(0) {})
            _headerText = parts(0) & parts(1)
            ' Only the header strip is repainted.
            Invalidate(GetHeaderBounds())
        End If
    End Sub

    ''' <summary>
    ''' The list control behind the panel. Its rows are the queue or the upcoming tracks, and it
    ''' refreshes itself from the static NowPlayingQueue events.
    ''' </summary>
    Protected Class NowPlayingTrackList
        Inherits TrackListView

        Protected _lastSelectedIndex As Long = -1L
        Private _artworkMenu As ScreenAwareMenuItem
        Private _noArtworkItem As ScreenAwareMenuItem
        Private _tinyItem As ScreenAwareMenuItem
        Private _smallItem As ScreenAwareMenuItem
        Private _mediumItem As ScreenAwareMenuItem

        Public Sub New(ByVal kind As ViewKind, Optional ByVal hostKind As PanelKind = PanelKind.Control)
            MyBase.New(kind, GetType(NowPlayingTrackGrid), hostKind)
            ' These handlers are static subscriptions, so Dispose must remove each one or the
            ' queue keeps calling into this control.
            NowPlayingQueue.AddQueueLoadedHandler(New NowPlayingQueue.VoidHandler(AddressOf OnQueueLoaded))
            NowPlayingQueue.AddListChangedHandler(New NowPlayingQueue.ListChangedHandler(AddressOf OnListChanged))
            NowPlayingQueue.AddProgressHandler(New NowPlayingQueue.ProgressHandler(AddressOf OnQueueModified))
            NowPlayingQueue.AddQueueChangedHandler(New NowPlayingQueue.QueueChangedHandler(AddressOf OnQueueChanged))
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' A new delegate for the same method on the same instance is equal to the one that was
            ' added, so the remove finds it.
            NowPlayingQueue.RemoveQueueLoadedHandler(New NowPlayingQueue.VoidHandler(AddressOf OnQueueLoaded))
            NowPlayingQueue.RemoveListChangedHandler(New NowPlayingQueue.ListChangedHandler(AddressOf OnListChanged))
            NowPlayingQueue.RemoveProgressHandler(New NowPlayingQueue.ProgressHandler(AddressOf OnQueueModified))
            NowPlayingQueue.RemoveQueueChangedHandler(New NowPlayingQueue.QueueChangedHandler(AddressOf OnQueueChanged))
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            ' If the player is already active, the queue may have loaded before this control
            ' existed. The tracks are loaded now rather than waiting for the event.
            If NowPlayingQueue.IsPlayerActive() Then
                OnQueueLoaded()
            End If
        End Sub

        Protected Overrides Sub BuildContextMenu()
            MyBase.BuildContextMenu()
            _artworkMenu = New ScreenAwareMenuItem(Localiser.GetFieldLabel(MusicBee.Media.TagCode.Artwork, "Artwork"))
            _noArtworkItem = New ScreenAwareMenuItem(Localiser.GetText("Sys.msg.NotDisp", "Not Displayed"), New EventHandler(AddressOf OnNoArtwork))
            _tinyItem = New ScreenAwareMenuItem(Localiser.GetText("NP.menu.TinPicture", "Tiny Picture"), New EventHandler(AddressOf OnTinyArtwork))
            _smallItem = New ScreenAwareMenuItem(Localiser.GetText("NP.menu.SmaPicture", "Small Picture"), New EventHandler(AddressOf OnSmallArtwork))
            _mediumItem = New ScreenAwareMenuItem(Localiser.GetText("NP.menu.MedPicture", "Medium Picture"), New EventHandler(
                Sub(ByVal sender As Object, ByVal e As EventArgs)
                    SetArtworkPosition(ArtworkSize.Medium)
                End Sub))
            _artworkMenu.DropDownItems.AddRange(New ToolStripItem() {_noArtworkItem, _tinyItem, _smallItem, _mediumItem})
            ' The artwork submenu goes two places before the end of the base menu.
            _contextMenu2.Items.Insert(_contextMenu2.Items.Count - 2, _artworkMenu)
        End Sub

        Protected Overrides Sub UpdateMenuChecks()
            MyBase.UpdateMenuChecks()
            ' The artwork submenu is shown only in the track detail style.
            _artworkMenu.Visible = (ViewState.Style = ThumbnailMode.TrackDetail)
            Dim artworkColumn As Integer = FindColumnIndex(MusicBee.Media.TagCode.Artwork)
            ' Indeterminate is used as the mark for the current choice. "Not displayed" is marked
            ' when there is no artwork column, and a size is marked only when there is an artwork
            ' column and that size is the saved one.
            _noArtworkItem.CheckState = If(artworkColumn = -1, CheckState.Indeterminate, CheckState.Unchecked)
            _tinyItem.CheckState = If(artworkColumn <> -1 AndAlso SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Tiny, CheckState.Indeterminate, CheckState.Unchecked)
            _smallItem.CheckState = If(artworkColumn <> -1 AndAlso SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Small, CheckState.Indeterminate, CheckState.Unchecked)
            _mediumItem.CheckState = If(artworkColumn <> -1 AndAlso SettingsHub.NowPlayingPictureSettings.PictureSize = ArtworkSize.Medium, CheckState.Indeterminate, CheckState.Unchecked)
        End Sub

        Private Sub OnNoArtwork(ByVal sender As Object, ByVal e As EventArgs)
            SetArtworkPosition(ArtworkSize.None)
        End Sub

        Private Sub OnTinyArtwork(ByVal sender As Object, ByVal e As EventArgs)
            SetArtworkPosition(ArtworkSize.Tiny)
        End Sub

        Private Sub OnSmallArtwork(ByVal sender As Object, ByVal e As EventArgs)
            SetArtworkPosition(ArtworkSize.Small)
        End Sub

        Private Sub OnQueueLoaded()
            LoadTracks()
        End Sub

        Public Sub LoadTracks()
            Dim state As PlayNode = GetSortOrder()
            Dim files As List(Of MediaFile)
            ' In upcoming mode the list shows only the upcoming tracks and scrolls to the top.
            ' Otherwise it shows the whole queue, positioned on the row of the current queue
            ' entry.
            If ViewState.Checkable Then
                files = NowPlayingQueue.GetUpcomingTracks()
                state.Position = 0
            Else
                state.Position = ColumnHost.FindIndexById(NowPlayingQueue.GetCurrentIndex())
                files = NowPlayingQueue.GetQueueTrack()
            End If
            Dim onLoaded As New MethodInvoker(
                Sub()
                    ' If a track is current but its row was not found (position -1), the item
                    ' cache is rebuilt once the load completes.
                    If NowPlayingQueue.GetCurrentIndex() <> -1 AndAlso state.Position = -1 Then
                        RefreshItemCache()
                    End If
                End Sub)
            LoadItems(files, False, False, state, onLoaded)
        End Sub

        Private Sub OnQueueModified(ByVal played As Boolean)
            ' Sort columns are cleared so the rows always follow queue order after a change.
            SortColumns = New ColumnSort() {}
            ' The current view state, such as the scroll position, is saved and passed to the load
            ' so the list keeps its place. The played flag travels with it.
            Dim node As PlayNode = ColumnHost.SaveViewState(True)
            node.IsPlayed = played
            LoadItems(If(Not ViewState.Checkable, NowPlayingQueue.GetQueueTrack(), NowPlayingQueue.GetUpcomingTracks()), False, _isReady, node, Nothing)
        End Sub

        Private Sub OnQueueChanged()
            ' A queue change reloads only the upcoming view. The full-queue view is kept current
            ' by the list-changed and progress events.
            If ViewState.Checkable Then
                LoadTracks()
            End If
        End Sub

        Private Sub OnListChanged(ByVal value As Boolean)
            If Not ViewState.Checkable Then
                ' The full-queue view only needs a repaint. The upcoming view ignores this event.
                Surface.Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnActionPerformed(ByVal e As ActionEventArgs)
            MyBase.OnActionPerformed(e)
            ' The status text is refreshed after every action performed on the list.
            ColumnHost.UpdateStatusText()
        End Sub

        Friend NotInheritable Class NowPlayingTrackGrid
            Inherits TrackListView.AlbumTrackGrid

            Public Sub New(ByVal owner As NowPlayingTrackList)
                MyBase.New(owner)
                ' A skin border is used for the bottom of the grid only when the skin gives it an
                ' accent colour.
                If Not BarImageRenderer.SkinColors.NowPlaying.BorderScheme.AccentColor.IsEmpty Then
                    BottomBorder = BarImageRenderer.SkinColors.NowPlaying.BorderScheme
                End If
            End Sub

            Public Overrides Sub UpdateStatusText()
                ' Status text is written only in editable contexts. An empty track list writes an
                ' empty string.
                If Context.Editable Then
                    If Tracks Is Nothing Then
                        StatusReporter.SetStatusText("")
                        Return
                    End If
                    StatusReporter.SetStatusText(BuildExportText(False))
                End If
            End Sub

            Public Overrides Sub OnNodeDisplayed(ByVal node As PlayNode)
                MyBase.OnNodeDisplayed(node)
                ' A skipped flag is cleared the first time its node is displayed, and the owner's
                ' status is refreshed once.
                If node.IsSkipped Then
                    node.IsSkipped = False
                    StatusReporter.RefreshOwner(Owner, False)
                End If
            End Sub

            Protected Overrides Sub OnEnter(ByVal e As EventArgs)
                ' When focus arrives without a mouse button down (for example by Tab) and no row
                ' has focus, the first valid row takes focus so the arrow keys have a starting
                ' point.
                If GetFocusedIndex() = -1 AndAlso Control.MouseButtons = MouseButtons.None Then
                    For index As Integer = 0 To ItemCount - 1
                        If IsValidIndex(index) Then
                            SetFocusedIndex(index, False, False)
                            Exit For
                        End If
                    Next
                End If
                MyBase.OnEnter(e)
            End Sub

            Protected Overrides Function ProcessMouseAction(ByVal e As MouseEventArgs) As Boolean
                Dim hit As GridRowInfo = GetHitTestInfo(e.Location)
                Dim row As Integer = hit.RowIndex
                Dim queueIndex As Integer
                ' A left click on a track row's status-alert cell removes that track from the
                ' queue. This applies only in list styles, not the thumbnail or grid album styles.
                If e.Button = MouseButtons.Left AndAlso ViewMode <> ThumbnailMode.Thumbnail AndAlso ViewMode <> ThumbnailMode.GridAlbumAndTracks AndAlso row <> -1 AndAlso Items IsNot Nothing AndAlso Items(row).IsTrack() AndAlso hit.ColumnIndex = Owner.FindColumnIndex(MusicBee.Media.TagCode.StatusAlert) Then
                    ' In large album-and-tracks style with the alert icon shown, only the
                    ' rightmost 18 scaled pixels of the cell count. A click further left falls
                    ' through to the base handling.
                    If Context.Style <> ThumbnailMode.LargeAlbumAndTracks OrElse Not Context.Theme.ShowAlertIcon OrElse hit.Offset.X > hit.Column.GetBounds().Width - DisplayScale.ScaleTable(18) Then
                        queueIndex = Items(row).QueueIndex
                        ' Entries that are in the play order are removed through RemoveOrdered.
                        ' All others go through RemoveIndices.
                        If NowPlayingQueue.FindInOrder(queueIndex) = -1 Then
                            NowPlayingQueue.RemoveIndices(New Integer() {queueIndex})
                        Else
                            NowPlayingQueue.RemoveOrdered(New Integer() {queueIndex})
                        End If
                        ' Returning True stops the base class from also handling the click.
                        Return True
                    End If
                End If
                Return MyBase.ProcessMouseAction(e)
            End Function

            Protected Overrides Sub ExecuteTrackAction(ByVal files As List(Of MediaFile), ByVal action As PlaybackState2)
                ' Deleting files is handed to StatusReporter for the now-playing view. Every other
                ' action here removes the selected rows from the queue.
                If action = PlaybackState2.DeleteFiles Then
                    StatusReporter.ExecuteAction(New ViewKey(PlaylistKind.NowPlaying), files, PlaybackState2.DeleteFiles)
                    Return
                End If
                Dim selected As Integer() = Selection.GetIndices()
                Dim currentIndex, queueIndex, index, position As Integer
                Dim removedCurrent As Boolean
                Dim rowIndex As Integer
                Dim removed As New List(Of Integer)
                Dim removedSet As New HashSet(Of Integer)(selected.Length)
                currentIndex = NowPlayingQueue.GetCurrentIndex()
                removedCurrent = False
                Dim remaining As List(Of MediaFile)
                ' Walks the selection from last to first and collects each row's queue index,
                ' skipping rows that map to -1.
                For position = selected.Length - 1 To 0 Step -1
                    rowIndex = selected(position)
                    If ViewMode = ThumbnailMode.GridAlbumAndTracks Then
                        ' In grid mode the flat index is split into a cell position. For example,
                        ' with 4 columns, index 9 is row 2, column 1.
                        Dim cellRow As Integer = rowIndex \ ColumnCount
                        Dim cellColumn As Integer = rowIndex Mod ColumnCount
                        queueIndex = CellIndex(cellRow, cellColumn)
                    Else
                        queueIndex = Items(rowIndex).QueueIndex
                    End If
                    If queueIndex <> -1 Then
                        ' removedCurrent records whether the queue entry of the current track is
                        ' among those being removed.
                        If queueIndex = currentIndex Then
                            removedCurrent = True
                            currentIndex -= 1
                        ElseIf queueIndex < currentIndex Then
                            currentIndex -= 1
                        End If
                        removed.Add(queueIndex)
                        removedSet.Add(queueIndex)
                    End If
                Next
                selected = removed.ToArray()
                ' remaining keeps every track whose position in Tracks is not one of the removed
                ' queue indices.
                remaining = New List(Of MediaFile)(Tracks.Length)
                For index = 0 To Tracks.Length - 1
                    If Not removedSet.Contains(index) Then
                        remaining.Add(Tracks(index))
                    End If
                Next
                If Not Context.Checkable Then
                    ' The full-queue view replaces the queue with the remaining tracks. The
                    ' upcoming view removes the entries and reports itself whether the current one
                    ' went.
                    NowPlayingQueue.RemoveTracks(remaining, selected)
                Else
                    removedCurrent = NowPlayingQueue.RemoveUpcoming(selected)
                End If
                If removedCurrent Then
                    ' If the current track was removed while stopped, only the upcoming view moves
                    ' to the next entry. While playing, playback moves to the next track, or stops
                    ' when there is none.
                    If Not PlaybackService.IsPlaying() Then
                        If Context.Checkable Then
                            NowPlayingQueue.DequeueNext()
                            Return
                        End If
                    Else
                        If Not NowPlayingQueue.HasNext() Then
                            NowPlayingQueue.PrepareStop(False)
                            Return
                        End If
                        NowPlayingQueue.PlayNext()
                    End If
                End If
            End Sub

            Protected Overrides Sub RefreshRenderer()
                ' Each renderer refresh gets a new now-playing context menu for this grid.
                ContextMenu = New NowPlayingContextMenu(Me)
            End Sub

            Friend NotInheritable Class NowPlayingContextMenu
                Inherits TrackListView.AlbumTrackGrid.TrackContextMenuBase

                Private ReadOnly _stopSeparator As New ToolStripSeparator()
                Private ReadOnly _stopAfterItem As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.StopAftT", "Stop After Track"), New EventHandler(AddressOf OnStopAfterTrack))
                Private ReadOnly _stopTrackLabel As New ToolStripLabel()
                ''' <summary>
                ''' Plugin items fetched on each opening. OnClosing removes them again.
                ''' </summary>
                Private _pluginItems As ToolStripItem()
                Private ReadOnly _toggleUpcomingItem As New CommandMenuItem("", MusicBee.ApplicationCommand.ViewToggleShowUpcomingTracks)
                Private ReadOnly _upcomingSeparator As New ToolStripSeparator()
                Private ReadOnly _jumpToPlayingItem As New CommandMenuItem(Localiser.GetText("Main.menu.LoPlTr", "Jump to Playing Track"), MusicBee.ApplicationCommand.GeneralGotoNowPlayingTrack)

                Public Sub New(ByVal owner As NowPlayingTrackGrid)
                    MyBase.New(owner, PlaylistKind.NowPlaying)
                    _stopTrackLabel.Enabled = False
                    RemoveItem.Text = Localiser.GetText("Main.menu.Remove", "Remove")
                    NavigateMenu.DropDownItems.Insert(0, _jumpToPlayingItem)
                    NavigateMenu.DropDownItems.Insert(1, New ToolStripSeparator())
                    ' Items are added in display order: the upcoming toggle, the queue items, the
                    ' stop-after group, then the shared base items.
                    Me.Items.AddRange(New ToolStripItem() {_toggleUpcomingItem, _upcomingSeparator})
                    Me.Items.AddRange(SortMenuItem.GetQueueItems())
                    Me.Items.AddRange(New ToolStripItem() {_stopSeparator, _stopAfterItem, _stopTrackLabel, FirstSeparator, SendToMenu, New ToolStripSeparator(), LocateItem, EditPropertiesItem, TagToolsItem, ExportMenuItem, ExtraTagItem, RemoveItem, RemoveOthersItem, DeleteMenuItem, MoveUpMenuItem, MoveDownMenuItem, New ToolStripSeparator(), NavigateMenu})
                End Sub

                Protected Overrides Sub OnOpening(ByVal e As System.ComponentModel.CancelEventArgs)
                    MyBase.OnOpening(e)
                    Dim index As Integer
                    Dim showUpcoming As Boolean = OwnerGrid.Context.Checkable
                    ' The toggle's text names the view it switches to, so in upcoming mode it
                    ' offers the playing tracks.
                    _toggleUpcomingItem.Text = If(showUpcoming, Localiser.GetText("Main.msg.ShPlyTracks", "Show Playing Tracks"), Localiser.GetText("Main.msg.ShUpcTracks", "Show Upcoming Tracks"))
                    SortMenuItem.RemoveFromQueueItem.Visible = False
                    SortMenuItem.QueueNextItem.Checked = False
                    Dim queueIndex As Integer
                    ' A stop is set when either a stop-after file is stored or the service will
                    ' stop after the current track.
                    Dim stopSet As Boolean = Not PlaybackService.StopAfterFile.IsEmpty() OrElse PlaybackService.IsStopAfterCurrent()
                    ' Stop-after is offered when exactly one row is selected and either upcoming
                    ' mode is on or shuffle is off. It is always shown while a stop is already
                    ' set, so it can be cleared.
                    Dim showStop As Boolean = (OwnerGrid.Selection.GetCount() = 1 AndAlso (showUpcoming OrElse Not NowPlayingQueue.IsShuffling())) OrElse stopSet
                    _stopAfterItem.Visible = showStop
                    _stopSeparator.Visible = showStop
                    _stopTrackLabel.Visible = showStop
                    _stopTrackLabel.Text = PlaybackService.StopAfterTitle
                    _stopAfterItem.Checked = stopSet
                    Dim isFirst As Boolean
                    Dim skipCurrent As Boolean = showUpcoming AndAlso PlaybackService.GetCurrentTrack() IsNot Nothing
                    isFirst = True
                    For Each index In CType(OwnerGrid.Selection, IEnumerable(Of Integer))
                        ' In upcoming mode with a current track, the row index is moved down by
                        ' one before it is mapped to the next-queue position.
                        If skipCurrent Then
                            index -= 1
                        End If
                        If showUpcoming Then
                            queueIndex = NowPlayingQueue.GetNextIndex(index)
                        ElseIf Not OwnerGrid.Context.IsAlbumAndTracksLayout() Then
                            queueIndex = OwnerGrid.FindIndexById(index)
                        Else
                            queueIndex = OwnerGrid.GetVisibleIndex(index)
                        End If
                        ' "Remove from queue" is shown if any selected row is queued.
                        If NowPlayingQueue.FindQueued(queueIndex) <> -1 Then
                            SortMenuItem.RemoveFromQueueItem.Visible = True
                        End If
                        ' Only the first selected row decides the "queue next" check and whether
                        ' stop-after is enabled. In the full-queue view, a row before the playing
                        ' one disables stop-after unless a stop is already set.
                        If isFirst Then
                            SortMenuItem.QueueNextItem.Checked = Not (NowPlayingQueue.FindInOrder(queueIndex) = -1)
                            _stopAfterItem.Enabled = stopSet OrElse showUpcoming OrElse Not (index < OwnerGrid.GetPlayingIndex())
                            isFirst = False
                        End If
                    Next
                    SendToMenu.PlaylistItem.Visible = True
                    SendToMenu.PlaylistItem.Enabled = Not (OwnerGrid.GetFocusedIndex() = -1)
                    _pluginItems = PluginManager.GetContextMenuItems("NowPlaying")
                    ' The separator, the context items and the plugin items are appended only when
                    ' there is something to add. The separator check stops them being added twice.
                    If ContextItems.Length > 0 OrElse _pluginItems.Length > 0 Then
                        If Not Me.Items.Contains(FinalSeparator) Then
                            Me.Items.Add(FinalSeparator)
                            Me.Items.AddRange(ContextItems)
                            Me.Items.AddRange(_pluginItems)
                        End If
                    End If
                End Sub

                Protected Overrides Sub OnClosing(ByVal e As ToolStripDropDownClosingEventArgs)
                    MyBase.OnClosing(e)
                    ' Undoes the additions made on opening, so the next opening rebuilds them with
                    ' fresh plugin items. Layout is suspended while the items are removed.
                    If Me.Items.Contains(FinalSeparator) Then
                        Me.SuspendLayout()
                        For index As Integer = ContextItems.Length - 1 To 0 Step -1
                            Me.Items.Remove(ContextItems(index))
                        Next
                        For index As Integer = _pluginItems.Length - 1 To 0 Step -1
                            Me.Items.Remove(_pluginItems(index))
                        Next
                        Me.Items.Remove(FinalSeparator)
                        Me.ResumeLayout()
                    End If
                End Sub

                Private Sub OnStopAfterTrack(ByVal sender As Object, ByVal e As EventArgs)
                    ' A second click clears every stop-after setting instead of setting a new one.
                    If Not PlaybackService.StopAfterFile.IsEmpty() OrElse PlaybackService.IsStopAfterCurrent() Then
                        PlaybackService.SetStopAfterCurrent(False)
                        PlaybackService.StopAfterFile = FilePath2.Empty
                        PlaybackService.StopAfterTitle = Nothing
                        Return
                    End If
                    ' Uses the first selected track, or the current track when nothing is
                    ' selected.
                    Dim file As MediaFile = If(OwnerGrid.GetFirstTrack(), PlaybackService.GetCurrentTrack())
                    If file IsNot Nothing Then
                        Dim current As MediaFile = PlaybackService.GetCurrentTrack()
                        ' Tracks are matched by sort key. If the chosen track is the current one,
                        ' the service also stops after the current track.
                        If current IsNot Nothing AndAlso file.GetSortKey() = current.GetSortKey() Then
                            PlaybackService.SetStopAfterCurrent(True)
                        End If
                        PlaybackService.StopAfterFile = DragDropUtil.GetFilePath(file)
                        ' Ampersands are doubled so the menu label shows them as text instead of
                        ' treating them as mnemonic markers.
                        PlaybackService.StopAfterTitle = file.GetTagValue(MusicBee.Media.TagCode.DisplayTitle).Replace("&", "&&")
                        ' Titles longer than 30 characters are cut to 27 plus "...". A
                        ' 40-character title therefore becomes exactly 30 characters.
                        If PlaybackService.StopAfterTitle.Length > 30 Then
                            PlaybackService.StopAfterTitle = PlaybackService.StopAfterTitle.Substring(0, 27) & "..."
                        End If
                    End If
                End Sub
            End Class
        End Class
    End Class

    ''' <summary>
    ''' Signature of the Action event, which passes on the grid's ActionEventArgs unchanged.
    ''' </summary>
    Public Delegate Sub NowPlayingActionHandler(ByVal sender As Object, ByVal e As ActionEventArgs)
End Class
