Imports MusicBee.Media

''' <summary>
''' The main window. There is one at a time: the constructor registers it as mainWindow (and as
''' MusicBeeApplication.MainWindow), and the shared members act on it and on the current tab. The
''' window is laid out from Settings.LayoutConfiguration (which element goes in which panel) and
''' Settings.PanelConfiguration (sizes, dock of the menu, window bounds): the main menu, the player
''' controls, the left and right sidebars with the navigator, the main panel with the current
''' tab's view, and the status bar.
''' </summary>
Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

#Region "Types"
    ''' <summary>
    ''' A main panel view (the track list or the artwork panel) that the window loads files into.
    ''' </summary>
    Friend Interface IMainMediaFilePanel
        Sub Invalidate(Optional resetCache As Boolean = False)
        Sub Clear(Optional resetSourceFiles As Boolean = False)
        Sub Reset(Optional resetTopIndex As Boolean = True, Optional resetCache As Boolean = True)
        Sub SetSourceFiles(sourceFiles As MediaFile())
        Sub BuildPanel(included As BitArray, includedCount As Integer)
        Sub ShowPanel(state As PanelState, Optional asyncArtworkRetrieval As Boolean = True)
        Function GetState(Optional fixTopIndex As Boolean = False) As PanelState
        Function GotoFile(file As MediaFile) As Boolean
        Sub OnFilterClicked()
        ReadOnly Property YearSortField As TagCode
        Sub ApplySorting()
        Sub ApplyFilter()
        Sub GotoTop()
        Sub GotoPlayingTrack()
        ReadOnly Property PicturesPanelFocused As Boolean
        ReadOnly Property SelectedFiles As ItemList(Of MediaFile)
        ReadOnly Property SelectedArtist As String
    End Interface

    ''' <summary>
    ''' A window or panel whose header bar hosts selector menus (layouts, views); passed to the
    ''' selector click handlers so they know where the click came from.
    ''' </summary>
    Friend Interface IHeaderPanel
    End Interface

    Friend Delegate Sub HeaderSelectorClickHandler(id As Integer, parameters As Object, parent As IHeaderPanel, activeControl As IMusicBeeControl, overlayControls As List(Of IMusicBeeControl))

    ''' <summary>What LoadMediaPanel does with the files of a tab.</summary>
    Friend Enum LoadAction
        ''' <summary>Reads the files from their source again.</summary>
        RetrieveContent
        ''' <summary>Keeps the files and applies the filter again.</summary>
        ApplyFilter
        ''' <summary>Keeps the files and sorts them again.</summary>
        ApplySort
        ''' <summary>Shows the files in a new view.</summary>
        SetView
    End Enum

    ''' <summary>Which filter caused a reload of the main panel.</summary>
    Friend Enum FilterSource
        None
        SearchText
        LibraryFilter
        Navigator
    End Enum

    ''' <summary>
    ''' The selector items of a main panel's header: the views (Tracks, Album and Tracks, Albums,
    ''' Artists, Videos, custom views) and the view settings (fields, picture size, sort by, group
    ''' by). The view items call selectorClickHandler with their id; the owner adds the group-by
    ''' and picture-size entries.
    ''' </summary>
    Friend NotInheritable Class MainPanelHeaderMenu
        Public ReadOnly TracksMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly AlbumAndTracksMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly AlbumsMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly ArtistsMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly VideosMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly CustomViewsMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly Separator As New ToolStripSeparator
        Public ReadOnly CustomiseMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly FieldsMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly PictureSizeMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly PictureSizeNoneMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly PictureSizeSmallMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly PictureSizeMediumMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly SortByMenuItem As Controls.CustomToolStripMenuItem
        Public ReadOnly GroupByMenuItem As Controls.CustomToolStripMenuItem
        Private ReadOnly selectorClickHandler As HeaderSelectorClickHandler

        ''' <summary>
        ''' Ids passed to selectorClickHandler: 0 Tracks, 1 Album and Tracks, 2 Albums, 3 Artists,
        ''' 4 Videos, 10 Fields, 11 to 13 picture size none, small, medium, 20 Customise.
        ''' </summary>
        Public Sub New(selectorClickHandler As HeaderSelectorClickHandler, sortByOpeningHandler As EventHandler, sortByClickHandler As EventHandler)
            Me.selectorClickHandler = selectorClickHandler
            TracksMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Tracks", "Tracks"), AddressOf selectorItem_Click, 0)
            AlbumAndTracksMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.AlAndTr", "Album and Tracks"), AddressOf selectorItem_Click, 1)
            AlbumsMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Albums", "Albums"), AddressOf selectorItem_Click, 2)
            ArtistsMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Artists", "Artists"), AddressOf selectorItem_Click, 3)
            VideosMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Video", "Video"), AddressOf selectorItem_Click, 4)
            CustomViewsMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.CusVie", "Custom Views"))
            AddHandler CustomViewsMenuItem.DropDownOpening, AddressOf customViewsMenuItem_DropDownOpening
            CustomViewsMenuItem.DropDownItems.Add(New ToolStripSeparator)
            CustomiseMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Custom", "Customise..."), AddressOf selectorItem_Click, 20)
            FieldsMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SetDisFi", "Set Displayed Fields..."), AddressOf selectorItem_Click, 10)
            PictureSizeMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.PicSiz", "Artwork"))
            PictureSizeNoneMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.NoDisp", "Not Displayed"), AddressOf selectorItem_Click, 11)
            PictureSizeSmallMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Small", "Small"), AddressOf selectorItem_Click, 12)
            PictureSizeMediumMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Medium", "Medium"), AddressOf selectorItem_Click, 13)
            PictureSizeMenuItem.DropDownItems.AddRange(New ToolStripItem() {PictureSizeNoneMenuItem, PictureSizeSmallMenuItem, PictureSizeMediumMenuItem})
            SortByMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SortBy", "Sort By"))
            AddHandler SortByMenuItem.DropDownOpening, sortByOpeningHandler
            ' The sort fields are listed on opening; the click handler reads the item's Tag.
            SortByMenuItem.DropDownItems.Add(New Controls.CustomToolStripMenuItem("", sortByClickHandler))
            GroupByMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.GroBy", "Group By"))
        End Sub

        Private Sub selectorItem_Click(sender As Object, e As EventArgs)
            selectorClickHandler.Invoke(CInt(DirectCast(sender, ToolStripItem).Tag), Nothing, mainWindow, Nothing, Nothing)
        End Sub

        Private Sub customViewsMenuItem_DropDownOpening(sender As Object, e As EventArgs)
            CustomViewsMenuItem.DropDown.SuspendLayout()
            For i As Integer = CustomViewsMenuItem.DropDownItems.Count - 1 To 0 Step -1
                CustomViewsMenuItem.DropDownItems(i).Dispose()
            Next
            For Each name As String In LayoutConfiguration.CustomViews.GetSavedViewNames()
                CustomViewsMenuItem.DropDownItems.Add(New Controls.CustomToolStripMenuItem(name, AddressOf customViewItem_Click, name) With {.Checked = String.Equals(currentTab.ContentView.CustomViewName, name, StringComparison.OrdinalIgnoreCase)})
            Next
            CustomViewsMenuItem.DropDown.ResumeLayout()
        End Sub

        Private Sub customViewItem_Click(sender As Object, e As EventArgs)
            Dim name As String = CStr(DirectCast(sender, ToolStripItem).Tag)
            SetViewLayout(New ContentView(LayoutConfiguration.CustomViews.GetConfiguration(name).ContentView.Layout, name), currentTab.ArtworkPanelGroupBy(CInt(currentTab.ContentLocation.Type)))
        End Sub
    End Class

    ''' <summary>
    ''' A tab of the main window: what it shows (ContentLocation), how (ContentView, per content
    ''' type artwork grouping), its search filter, the panels it hides, and the main panel view
    ''' that shows it. A drill-down (an artist's albums opened from the artwork panel) keeps the
    ''' location it came from in ParentContentLocation.
    ''' </summary>
    Private NotInheritable Class MainContentTab
        Public ContentLocation As ContentLocation
        Public ParentContentLocation As ContentLocation
        Public ContentView As ContentView
        Private layoutPredefined As Boolean
        Public IsDrillDownOfMainContent As Boolean
        Public LibraryFilterName As String
        Public CustomSearchFilter As Query
        Public ReadOnly ArtworkPanelGroupBy(26) As PictureFileGrouping
        Public ArtworkPanelParentGroupBy As PictureFileGrouping
        Public ReadOnly PanelsDisplayState(11) As PanelDisplayState
        Public MainPanel As Control
        Public PlaylistManager As Control
        Public SourceFiles As MediaFile() = {}
        Public SavedState As ContentState
        Public ReadOnly History As New List(Of ContentLocation)
        Public HistoryIndex As Integer = -1
        Public ThumbBrowserDisplayField As TagCode
        Public ReadOnly Configuration As InitialTabConfiguration

        Public Sub New(config As InitialTabConfiguration)
            Configuration = config
            ContentLocation = config.ContentLocation
            ContentView = config.View
            layoutPredefined = Not config.IsCustomView
            LibraryFilterName = config.LibraryFilterName
            CustomSearchFilter = config.SearchQueryFilter
            Array.Copy(LayoutConfiguration.ArtworkPictureGrouping, ArtworkPanelGroupBy, ArtworkPanelGroupBy.Length)
            If config.ArtworkPanelGroupBy <> Nothing Then ArtworkPanelGroupBy(CInt(ContentLocation.Type)) = config.ArtworkPanelGroupBy
            Array.Copy(config.PanelsDisplayState, PanelsDisplayState, PanelsDisplayState.Length)
            ' A tab without a field of its own lists artists, as the settings read an unset older value.
            ThumbBrowserDisplayField = If(config.ThumbBrowserDisplayField = TagCode.None, TagCode.Artist, config.ThumbBrowserDisplayField)
        End Sub

        Public Function IsPanelHidden(panelId As ApplicationPanelId) As Boolean
            Dim state As PanelDisplayState = PanelsDisplayState(PanelSide(panelId))
            Return state = PanelDisplayState.Hide OrElse state = PanelDisplayState.HideAutoOpen
        End Function

        ''' <summary>True while the tab shows a view of the content's own (not a custom view).</summary>
        Public Function IsLayoutPredefined() As Boolean
            Return layoutPredefined AndAlso ContentView.CustomViewName Is Nothing
        End Function

        ''' <summary>
        ''' The playlist that keeps the view of a playlist tab (its fields, sort and grouping), or
        ''' Nothing for other content. forSaving asks only for a predefined layout's container.
        ''' </summary>
        Public Function PredefinedViewContainer(forSaving As Boolean) As PlaylistInfo
            If ContentLocation.Type <> ContentType.Playlist Then Return Nothing
            If forSaving AndAlso Not IsLayoutPredefined() Then Return Nothing
            Return Library.Playlists.GetPlaylist(ContentLocation.Url)
        End Function

        ''' <summary>
        ''' Keeps what the tab shows, its search and the main panel's scroll (and selection when
        ''' saveSelection) for when the tab is shown again; returns that state.
        ''' </summary>
        Public Function SaveContentState(saveSelection As Boolean) As ContentState
            Dim panel = TryCast(MainPanel, IMainMediaFilePanel)
            Dim panelState As PanelState = If(panel Is Nothing, Nothing, panel.GetState(Not saveSelection))
            SavedState = New ContentState(ContentLocation, ContentView, Nothing, -1, TagCode.None, Nothing, Nothing, CustomSearchFilter, panelState, False)
            Return SavedState
        End Function
    End Class

    ''' <summary>
    ''' The main player controls (buttons, progress bar, volume, track text) docked in the window
    ''' as LayoutConfiguration.MainPlayerDock says.
    ''' </summary>
    Partial Private NotInheritable Class MainPlayerControlsPanel
        Inherits PlayerControlsPanelBase

        Public Sub New(parent As Control)
            MyBase.New(parent, ControlClassId.PlayerMain)
            ' The playing track's text is drawn in the player's colour over a slice of its background.
            trackTextPanel.SetConfiguration(CurrentTheme.Colors.Player.Control.Default.ForeColor, MusicBee.Controls.MarqueeBackgroundType.Brush, Fonts.Default)
        End Sub
    End Class

    ''' <summary>
    ''' The compact player: a small window with the player controls only, shown instead of the
    ''' main window. Its bounds, opacity and always-on-top come from
    ''' PanelConfiguration.CompactPlayer, and its bounds are kept there when it closes.
    ''' </summary>
    Friend NotInheritable Class CompactPlayer
        Inherits MusicBee.Controls.Form
        Implements MusicBeeParentWindow

        Private ReadOnly playerHost As New PlayerControlsHost
        Private ReadOnly playerControls As MainPlayerControlsPanel
        Private ReadOnly theatreHost As New Win32Control With {.Dock = DockStyle.Fill, .Visible = False}
        Private theatre As NowPlayingPluginRenderer

        Public Sub New()
            MyBase.New(True)
            SuspendLayout()
            Text = MusicBeeApplication.MainWindow.Text
            Icon = MusicBeeApplication.MainWindow.Icon
            BackColor = CurrentTheme.Colors.CompactPlayer.Background.BackColor
            StartPosition = FormStartPosition.Manual
            Dim bounds As Rectangle = PanelConfiguration.CompactPlayer.Bounds
            If bounds.Width > 0 AndAlso bounds.Height > 0 Then
                Me.Bounds = bounds
            Else
                Location = MusicBeeApplication.DefaultWindowLocation
                ClientSize = New Size(CInt(800 * Display.DpiScale), If(PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.TheatreMode, Display.GetDpiScaledHeight(320), Display.DpiScaledPx(80)))
            End If
            playerHost.Dock = DockStyle.Fill
            playerControls = New MainPlayerControlsPanel(playerHost)
            playerHost.Panel = playerControls
            Me.Controls.Add(playerHost)
            Me.Controls.Add(theatreHost)
            theatreHost.BringToFront()
            AddHandler theatreHost.SizeChanged, Sub() If theatre IsNot Nothing Then theatre.RefitControls()
            ' The player's menu, with the compact player's layout editor at its end.
            playerControls.contextMenu = New PlayerContextMenuStrip(Nothing, True, True, True, False)
            playerControls.contextMenu.Items.AddRange({New ToolStripSeparator, New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.CuPaSe", "Customise Panel") & "...", AddressOf customisePanelMenuItem_Click)})
            ' The host is laid out to the window's size before the controls take its height.
            ResumeLayout()
            UpdateConfiguration()
        End Sub

        Public Sub SetTaskBarText(text As String)
            Me.Text = text
        End Sub

        ''' <summary>Minimised, the compact player goes to the notification tray when its settings say so.</summary>
        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            If WindowState = FormWindowState.Minimized AndAlso PanelConfiguration.CompactPlayer.ApplicationMinimiseTo = ApplicationWindowType.NotificationTray Then
                Visible = False
                MusicBeeApplication.NotificationTray.ShowNotifyIcon(True)
            End If
        End Sub

        ''' <summary>The compact player settings changed: they are applied to the window again.</summary>
        Public Sub UpdateConfiguration()
            TopMost = PanelConfiguration.CompactPlayer.AlwaysOnTop
            Opacity = 1 - PanelConfiguration.CompactPlayer.ApplicationOpacity
            FormBorderStyle = If(PanelConfiguration.CompactPlayer.HideCaptionBar, FormBorderStyle.None, FormBorderStyle.Sizable)
            ' With the theatre background, the theatre plug-in's panel for the chosen skin fills the
            ' window above the player controls; switched on or off in the open player, the window
            ' takes the height it starts with.
            Dim showTheatre As Boolean = PanelConfiguration.CompactPlayer.Layout.Feature = NowPlayingFeatureType.TheatreMode
            If Created AndAlso showTheatre <> (theatre IsNot Nothing) Then ClientSize = New Size(ClientSize.Width, If(showTheatre, Display.GetDpiScaledHeight(320), Display.DpiScaledPx(80)))
            If theatre IsNot Nothing Then theatre.Dispose() : theatre = Nothing
            theatreHost.Visible = showTheatre
            playerHost.Dock = If(showTheatre, DockStyle.Bottom, DockStyle.Fill)
            playerHost.Height = Display.DpiScaledPx(80)
            If showTheatre Then theatre = New NowPlayingPluginRenderer(theatreHost, PanelContainer.CompactPlayer, PluginManager.TheatreModePluginId, PanelConfiguration.CompactPlayer.Layout.TheatreMode)
            playerControls.Initialise()
            playerControls.RefreshPlayerPanel()
            playerHost.Invalidate()
        End Sub

        ''' <summary>
        ''' Customise Panel (the compact player's menu): its layout editor opens near the player, and
        ''' what it saves is applied here (CompactPlayerSettingsPanel.Save calls UpdateConfiguration).
        ''' This player has no sidebar: the fields' header takes a sidebar's default width.
        ''' </summary>
        Private Sub customisePanelMenuItem_Click(sender As Object, e As EventArgs)
            Using editor As New CompactPlayerSettingsEditor(Location, Display.GetDpiScaledWidth(200))
                editor.TopMost = TopMost
                editor.ShowDialog(Me)
            End Using
        End Sub

        ''' <summary>Shows or hides the compact player's caption bar.</summary>
        Public Sub SetHeaderBarVisibility(parentControl As Control, visible As Boolean)
            PanelConfiguration.CompactPlayer.HideCaptionBar = Not visible
            UpdateConfiguration()
        End Sub

        ''' <summary>The tags of files changed: the player shows the playing track's again.</summary>
        Public Sub RefreshFiles(files As IList(Of MediaFile), updatedField As TagCode)
            Dim currentFile As MediaFile = Player.CurrentMedia
            If currentFile Is Nothing OrElse files Is Nothing Then Return
            If files.Any(Function(f) f.UniqueIdentifier = currentFile.UniqueIdentifier) Then playerControls.RefreshPlayerPanel()
        End Sub

        ''' <summary>
        ''' The commands run while the compact player is the active window: it shows no file list,
        ''' so they find no selection in it, and it has no view of its own for the window commands.
        ''' </summary>
        Public Function TryGetFiles(mode As FileSelectMode, ByRef parentControl As IMediaFileGrid, ByRef origin As ContentLocation, ByRef files As ItemList(Of MediaFile)) As Boolean Implements MusicBeeParentWindow.TryGetFiles
            Return False
        End Function

        Public Function GetSelectedIndices(indexType As SelectedIndexType) As Integer() Implements MusicBeeParentWindow.GetSelectedIndices
            Return New Integer() {}
        End Function

        Public Sub InvokeCommand(commandId As ApplicationCommand, parameters As Object, Optional files As ItemList(Of MediaFile) = Nothing) Implements MusicBeeParentWindow.InvokeCommand
        End Sub

        ''' <summary>The window's own close (its caption's close button) exits the application, as the mini player's does.</summary>
        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = &H112 AndAlso (m.WParam.ToInt32() And 65520) = 61536 Then 'WM_SYSCOMMAND, SC_CLOSE
                MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralExitApplication, Nothing, Nothing)
                Return
            End If
            MyBase.WndProc(m)
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            If WindowState = FormWindowState.Normal Then PanelConfiguration.CompactPlayer.Bounds = Bounds
            If theatre IsNot Nothing Then theatre.Dispose()
            playerControls.Dispose()
            MyBase.OnFormClosed(e)
        End Sub
    End Class

    ''' <summary>
    ''' The control that hosts the player controls: it paints them and passes the mouse on, and
    ''' gives them its size.
    ''' </summary>
    Private NotInheritable Class PlayerControlsHost
        Inherits Control

        Public Panel As PlayerControlsPanelBase

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If Panel IsNot Nothing AndAlso Panel.Visible Then Panel.OnPaint(e)
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            If Panel Is Nothing Then Return
            Panel.SetBounds(ClientRectangle)
            Panel.OnLayoutSizeChanged()
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If Panel IsNot Nothing Then Panel.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If Panel IsNot Nothing Then Panel.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If Panel IsNot Nothing Then Panel.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            If Panel IsNot Nothing Then Panel.OnMouseLeave(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If Panel IsNot Nothing Then Panel.OnMouseWheel(e)
        End Sub
    End Class
#End Region

#Region "Shared state"
    Private Shared mainWindow As MusicBeeMain
    Private Shared currentTab As MainContentTab
    Private Shared ReadOnly tabs As New List(Of MainContentTab)
    Private Shared sidePanelPopup As Control
    Private Shared statusActivityTextValue As String = ""
    Private Shared visualiserStateValue As VisualiserMode = VisualiserMode.Off
    Private Shared activeTreeNodeValue As Controls.Tree.TreeNode
    ''' <summary>The plugins' navigator nodes (the handles the plugins hold), with their tree path and data.</summary>
    Private Shared ReadOnly pluginTreeNodes As New Dictionary(Of Controls.Tree.TreeNode, Tuple(Of String, Controls.TreeNodeData))
    Private Shared lyricsEnlargedFont As Boolean
    Private Shared lockedDown As Boolean
#End Region

#Region "Window"
    Private components As ComponentModel.IContainer
    Private ReadOnly mainMenu As New Controls.MenuStrip
    Private ReadOnly statusBar As New StatusStrip
    Private ReadOnly statusSummaryLabel As New ToolStripStatusLabel
    Private ReadOnly statusActivityLabel As New ToolStripStatusLabel
    Private Shared ReadOnly panels(11) As Panel
    Private ReadOnly mainPanelHost As New Panel
    Private ReadOnly headerBar As New ToolStrip
    Private ReadOnly searchBox As New ToolStripTextBox
    Private playerControls As MainPlayerControlsPanel
    Private ReadOnly playerHost As New PlayerControlsHost
    Private navigator As Controls.TreePanel
    Private playingTracksPanel As PlayingTracksPanel
    Private tagEditorPanel As TagEditorPanel
    Private ReadOnly fullscreenCloseButton As New Button
    Private ReadOnly navigatorNodes As New Dictionary(Of Integer, ContentLocation)
    Private Shared ReadOnly computerFolder As New FolderInfo(New ContentLocation(ContentType.ComputerFiles, New Url("::Computer")), "Computer", FolderIcon.Computer, FolderType.RootFolder)

    Public Sub New()
        MyBase.New(True)
        mainWindow = Me
        MusicBeeApplication.MainWindow = Me
        InitializeComponent()
        CreateInitialTabs()
        CreatePanels()
        CreateMainMenu()
        Application.AddMessageFilter(Me)
    End Sub

    Private Sub InitializeComponent()
        components = New ComponentModel.Container
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        ShowInTaskbar = True
        Text = "MusicBee"
        KeyPreview = True
        Font = Fonts.Default
        BackColor = CurrentTheme.Colors.Panel.Body.Default.BackColor
        ForeColor = CurrentTheme.Colors.Panel.Body.Default.ForeColor
        MinimumSize = New Size(CInt(400 * Display.DpiScale), CInt(300 * Display.DpiScale))
        StartPosition = FormStartPosition.Manual
        ' The saved bounds are used while they are on a screen; otherwise the default location.
        Dim bounds As Rectangle = PanelConfiguration.MainForm.NormalStateBounds
        If bounds.Width > 0 AndAlso bounds.Height > 0 AndAlso Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(bounds)) Then
            Me.Bounds = bounds
        Else
            Location = MusicBeeApplication.DefaultWindowLocation
            Size = New Size(CInt(1100 * Display.DpiScale), CInt(700 * Display.DpiScale))
        End If
        If PanelConfiguration.MainForm.WindowState <> FormWindowState.Minimized Then WindowState = PanelConfiguration.MainForm.WindowState
        statusBar.SizingGrip = False
        statusSummaryLabel.Spring = True
        statusSummaryLabel.TextAlign = ContentAlignment.MiddleLeft
        statusActivityLabel.TextAlign = ContentAlignment.MiddleRight
        statusBar.Items.AddRange(New ToolStripItem() {statusSummaryLabel, statusActivityLabel})
        statusBar.Visible = LayoutConfiguration.ShowStatusBar
        mainPanelHost.Dock = DockStyle.Fill
        ' The header bar over the main panel: the tabs, and the search box on the right.
        headerBar.GripStyle = ToolStripGripStyle.Hidden
        ' Tabs that do not fit go on a further row (Mono's tool strip shows no overflow button).
        headerBar.LayoutStyle = ToolStripLayoutStyle.Flow
        headerBar.Dock = DockStyle.Top
        headerBar.Font = Fonts.Default
        headerBar.Visible = Not PanelConfiguration.MainForm.HideHeaderBar
        searchBox.Alignment = ToolStripItemAlignment.Right
        Dim searchWidth As Integer = If(PanelConfiguration.MainForm.HeaderBarSearchTextWidth > 0, PanelConfiguration.MainForm.HeaderBarSearchTextWidth, CInt(180 * Display.DpiScale))
        searchBox.Width = searchWidth
        ' Mono sizes a tool strip text box to its text box's preferred width, which is 0 there.
        searchBox.TextBox.MinimumSize = New Size(searchWidth, 0)
        AddHandler searchBox.KeyDown, AddressOf searchBox_KeyDown
        AddHandler searchBox.TextChanged, AddressOf searchBox_TextChanged
        headerBar.Items.Add(searchBox)
        fullscreenCloseButton.Text = Localisation.CloseValue
        fullscreenCloseButton.Visible = False
        fullscreenCloseButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Creates a docked container for each panel of the layout that holds elements, and the
    ''' element controls in it. Fill goes first so the docked edges are laid out around it.
    ''' </summary>
    Private Sub CreatePanels()
        SuspendLayout()
        Me.Controls.Add(mainPanelHost)
        mainPanelHost.Controls.Add(headerBar)
        AzJumpBar.Dock = DockStyle.Left
        AzJumpBar.Visible = PanelConfiguration.MainForm.ShowAzBar
        mainPanelHost.Controls.Add(AzJumpBar)
        For Each panelId In {ApplicationPanelId.LeftMainPanel, ApplicationPanelId.RightMainPanel, ApplicationPanelId.LeftSidebar, ApplicationPanelId.RightSidebar, ApplicationPanelId.TopPanel, ApplicationPanelId.BottomPanel}
            Dim elements As LayoutElement() = LayoutConfiguration.Elements(CInt(panelId))
            If elements Is Nothing OrElse elements.Length = 0 Then Continue For
            Dim container As New Panel With {.Tag = panelId}
            Select Case panelId
                Case ApplicationPanelId.LeftSidebar, ApplicationPanelId.LeftMainPanel : container.Dock = DockStyle.Left
                Case ApplicationPanelId.RightSidebar, ApplicationPanelId.RightMainPanel : container.Dock = DockStyle.Right
                Case ApplicationPanelId.TopPanel : container.Dock = DockStyle.Top
                Case Else : container.Dock = DockStyle.Bottom
            End Select
            Dim savedSize As Integer = PanelConfiguration.MainForm.PanelWidth(Math.Min(CInt(panelId), PanelConfiguration.MainForm.PanelWidth.Length - 1))
            If savedSize <= 0 Then savedSize = Display.GetDpiScaledWidth(If(container.Dock = DockStyle.Left OrElse container.Dock = DockStyle.Right, 220, 160))
            If container.Dock = DockStyle.Left OrElse container.Dock = DockStyle.Right Then container.Width = savedSize Else container.Height = savedSize
            ' The elements stack from the top in their order, with a splitter below each, and the
            ' last fills the rest. Overlay elements share the space of the element before them,
            ' as tabs beside it.
            Dim slots As New List(Of Control)
            Dim slotClassIds As New List(Of ControlClassId)
            Dim elementControls As New List(Of Control)
            For Each element As LayoutElement In elements
                Dim elementControl As Control = CreateElementControl(element.ClassId, container)
                If elementControl Is Nothing Then Continue For
                elementControls.Add(elementControl)
                If element.Overlay AndAlso slots.Count > 0 Then
                    Dim tabs As TabControl = TryCast(slots(slots.Count - 1), TabControl)
                    If tabs Is Nothing Then
                        tabs = New TabControl
                        AddElementTab(tabs, slots(slots.Count - 1), slotClassIds(slots.Count - 1))
                        slots(slots.Count - 1) = tabs
                    End If
                    AddElementTab(tabs, elementControl, element.ClassId)
                Else
                    slots.Add(elementControl)
                    slotClassIds.Add(element.ClassId)
                End If
            Next
            ' Docking lays out from the back of the z-order, so the last element goes in first and
            ' the first last. Each is added behind the ones before rather than brought to the front
            ' afterwards, which would put it in front of the skinned scroll bars it adds beside
            ' itself when it gets its parent.
            For i As Integer = slots.Count - 1 To 0 Step -1
                slots(i).Dock = If(i = slots.Count - 1, DockStyle.Fill, DockStyle.Top)
                If i < slots.Count - 1 Then
                    slots(i).Height = (ClientSize.Height - Display.DpiScaledPx(120)) \ slots.Count
                    container.Controls.Add(New Splitter With {.Dock = DockStyle.Top})
                End If
                container.Controls.Add(slots(i))
            Next
            If container.Controls.Count = 0 Then container.Dispose() : Continue For
            ' A sidebar or main side panel made again stays as the tab shows it (View > Left/Right
            ' Panel, the main panel toggles, the tab's overrides in the Now Playing layout editor).
            If currentTab IsNot Nothing AndAlso PanelSide(panelId) <> Side.Centre Then container.Visible = Not currentTab.IsPanelHidden(panelId)
            panels(CInt(panelId)) = container
            Me.Controls.Add(container)
            ' The panels set themselves up (colours, fonts, what they show) once they have a size.
            For Each elementControl As Win32Control In elementControls.OfType(Of Win32Control)()
                elementControl.UpdateConfiguration()
            Next
        Next
        ' The player docks as configured, at the bottom by default; the status bar and the menu
        ' are added last so they take the outer edges.
        playerControls = New MainPlayerControlsPanel(playerHost)
        playerHost.Panel = playerControls
        playerHost.Height = Display.DpiScaledPx(64)
        playerHost.Dock = If(LayoutConfiguration.MainPlayerDock = WindowDock.TopPane, DockStyle.Top, DockStyle.Bottom)
        Me.Controls.Add(playerHost)
        playerControls.Initialise()
        Me.Controls.Add(statusBar)
        If LayoutConfiguration.MainPlayerAboveStatusBar Then statusBar.SendToBack()
        mainMenu.Dock = If(PanelConfiguration.MainForm.MenuBarDock = MenuDock.Below, DockStyle.Bottom, DockStyle.Top)
        Me.Controls.Add(mainMenu)
        Me.Controls.Add(fullscreenCloseButton)
        mainPanelHost.BringToFront()
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' The control for an element of the layout, or Nothing for an element this window does not
    ''' host in a sidebar (the main content is shown in the main panel).
    ''' </summary>
    Private Function CreateElementControl(classId As ControlClassId, container As Control) As Control
        Select Case classId
            Case ControlClassId.Navigator
                navigator = New Controls.TreePanel(ControlClassId.Navigator) With {.ShowExpanderOnRootNode = True}
                AddHandler navigator.AfterSelect, AddressOf navigator_AfterSelect
                AddHandler navigator.NodesLoading, AddressOf navigator_NodesLoading
                ' A device that comes or goes is added to or taken from the Devices node.
                AddHandler StorageManager.DeviceStatusChange, Sub(added, removed) MusicBeeApplication.Invoke(New MethodInvoker(AddressOf LoadNavigator))
                navigator.Initialise()
                LoadNavigator()
                Return navigator
            Case ControlClassId.PlayingTracks
                playingTracksPanel = New PlayingTracksPanel(PanelContainer.MainApplication, ControlClassId.PlayingTracks)
                playingTracksPanel.Settings.ListType = PanelConfiguration.PlayingTracks.ListType
                playingTracksPanel.Settings.AlbumAndTracksLayout = LayoutConfiguration.AlbumAndTracksLayout
                playingTracksPanel.Settings.NowPlayingShowUpcoming = PanelConfiguration.PlayingTracks.ShowUpcomingTracks
                Return playingTracksPanel
            Case ControlClassId.Lyrics
                Return New LyricsPanel(PanelContainer.MainApplication)
            Case ControlClassId.ArtistBiography
                Return New ArtistBioPanel()
            Case ControlClassId.TrackInformation
                Return New TrackInfoPanel(PanelContainer.MainApplication)
            Case ControlClassId.ThumbnailBrowser
                thumbBrowser = New ThumbBrowserPanel(PanelContainer.MainApplication)
                thumbBrowser.Initialise()
                ' Picking a value narrows the main panel to the files that have it.
                AddHandler thumbBrowser.SelectedIndexChanged, Sub() LoadCurrentMediaPanel(LoadAction.ApplyFilter, FilterSource.Navigator, Nothing, False)
                Return thumbBrowser
            Case ControlClassId.AzJumpBar
                Return AzJumpBar
            Case ControlClassId.CommandButtons
                Return CreateCommandButtons()
            Case Else
                Return Nothing
        End Select
    End Function

    Private Shared Sub AddElementTab(tabs As TabControl, elementControl As Control, classId As ControlClassId)
        Dim page As New TabPage(GetElementTitle(classId))
        elementControl.Dock = DockStyle.Fill
        page.Controls.Add(elementControl)
        tabs.TabPages.Add(page)
    End Sub

    ''' <summary>The name on the tab of a panel element that shares its space with others.</summary>
    Private Shared Function GetElementTitle(classId As ControlClassId) As String
        Select Case classId
            Case ControlClassId.PlayingTracks : Return Localisation.GetTranslation("Main.tree.NowPlay", "Now Playing")
            Case ControlClassId.TrackInformation : Return Localisation.GetTranslation("Main.msg.TrIn", "Track Information")
            Case ControlClassId.Lyrics : Return Localisation.GetTranslation("Lyr.msg.Lyrics", "Lyrics")
            Case ControlClassId.ArtistBiography : Return Localisation.GetTranslation("MBL.msg.artistbio", "artist biography")
            Case Else : Return classId.ToString()
        End Select
    End Function

    ''' <summary>
    ''' The command buttons the user set up (GuiSettings.Hotkeys.Buttons): one button per
    ''' command, labelled as set, running the command.
    ''' </summary>
    Private Function CreateCommandButtons() As Control
        Dim strip As New ToolStrip With {.GripStyle = ToolStripGripStyle.Hidden, .Font = Fonts.Default}
        For Each pair As CommandLabelPair In GuiSettings.Hotkeys.Buttons
            Dim command As ApplicationCommand = pair.Command
            strip.Items.Add(New ToolStripButton(pair.Text, Nothing, Sub() MusicBeeApplication.Commands.Invoke(command)))
        Next
        Return strip
    End Function

    ''' <summary>
    ''' The navigator lists the content locations the settings enable: the music library, its
    ''' filters, the inbox, audiobooks, video, podcasts, radio, now playing, history, bookmarks, the
    ''' playlists, the devices and the computer. Each node's Tag is its ContentLocation, or for the
    ''' devices and the computer the FolderInfo of its folder.
    ''' </summary>
    Private Sub LoadNavigator()
        ' The nodes are made anew (collapsed): the ones the user had open are opened again.
        Dim expandedPaths As List(Of String()) = navigator.Tree.GetExpandedNodes()
        Dim nodes As New List(Of Controls.TreeNodeData)
        Dim addNode = Sub(type As ContentType, text As String, show As Boolean)
                          If show Then nodes.Add(New Controls.TreeNodeData(text, New ContentLocation(type), Nothing))
                      End Sub
        addNode(ContentType.Music, Localisation.GetTranslation("Main.tree.Music", "Music"), True)
        addNode(ContentType.Inbox, Localisation.GetTranslation("Main.tree.Inbox", "Inbox"), PanelConfiguration.Navigator.ShowInbox)
        addNode(ContentType.AudioBooks, Localisation.GetTranslation("Main.tree.AudioB", "Audiobooks"), PanelConfiguration.Navigator.ShowAudioBooks)
        addNode(ContentType.Video, Localisation.GetTranslation("Main.tree.Video", "Video"), PanelConfiguration.Navigator.ShowVideo)
        addNode(ContentType.Podcast, Localisation.GetTranslation("Main.tree.Podcasts", "Podcasts"), PanelConfiguration.Navigator.ShowPodcasts)
        addNode(ContentType.Radio, Localisation.GetTranslation("Main.tree.Radio", "Radio"), PanelConfiguration.Navigator.ShowRadio)
        addNode(ContentType.NowPlaying, Localisation.GetTranslation("Main.tree.NowPlay", "Now Playing"), PanelConfiguration.Navigator.ShowNowPlaying)
        addNode(ContentType.History, Localisation.GetTranslation("Main.tree.History", "History"), PanelConfiguration.Navigator.ShowHistory)
        addNode(ContentType.Bookmarks, Localisation.GetTranslation("Main.tree.Bookmarks", "Bookmarks"), PanelConfiguration.Navigator.ShowBookmarks)
        Dim playlistsNode As New Controls.TreeNodeData(Localisation.GetTranslation("Main.tree.Playlists", "Playlists")) With {.Nodes = New List(Of Controls.TreeNodeData)}
        ' Each playlist folder is a node that holds its own folders and playlists, as on disc.
        Dim addFolder As Action(Of PlaylistFolderInfo, Controls.TreeNodeData) = Nothing
        addFolder = Sub(folder, parentNode)
                        For Each subfolder As PlaylistFolderInfo In folder.Folders
                            Dim folderNode As New Controls.TreeNodeData(subfolder.Path.Name) With {.Nodes = New List(Of Controls.TreeNodeData)}
                            addFolder(subfolder, folderNode)
                            parentNode.Nodes.Add(folderNode)
                        Next
                        For Each playlist As PlaylistInfo In folder.Playlists
                            parentNode.Nodes.Add(New Controls.TreeNodeData(playlist.Name, playlist.ContentLocation, Nothing))
                        Next
                    End Sub
        addFolder(Library.Playlists.GetRootFolder(), playlistsNode)
        nodes.Add(playlistsNode)
        Dim devicesNode As New Controls.TreeNodeData(Localisation.GetTranslation("Main.tree.Devices", "Devices")) With {.Nodes = New List(Of Controls.TreeNodeData)}
        For Each device As Storage In StorageManager.ActiveDevices.ToArray()
            devicesNode.Nodes.Add(New Controls.TreeNodeData(device.NamedDeviceLabel, New FolderInfo(device), device.GetSmallIcon()) With {.HasNodesPending = True})
        Next
        If devicesNode.Nodes.Count > 0 Then nodes.Add(devicesNode)
        If PanelConfiguration.Navigator.ShowComputerTab Then nodes.Add(New Controls.TreeNodeData(Localisation.GetTranslation("Main.tree.Computer", "Computer"), computerFolder, ImageGallery.Computer) With {.HasNodesPending = True})
        navigator.SetNodes(nodes)
        ' The plugins' nodes are added again, and the handle each plugin holds points at its node.
        For Each pluginNode In pluginTreeNodes
            pluginNode.Key.Id = AddNavigatorNode(navigator.Tree, pluginNode.Value.Item1, pluginNode.Value.Item2).Id
        Next
        navigator.SetExpandedNodes(expandedPaths, SortOrder.None, False)
        navigator.Invalidate()
    End Sub

    ''' <summary>The computer's drives and folders, and a folder's sub-folders, are read when their node is first opened.</summary>
    Private Sub navigator_NodesLoading(sender As Object, e As Controls.TreeNodeEventArgs)
        If e.Node.Tag Is computerFolder Then
            FolderTreeManager.PopulateComputerNodes(e.Node, navigator.SelectedNode)
        ElseIf TypeOf e.Node.Tag Is FolderInfo Then
            FolderTreeManager.ExpandFolderNode(e.Node)
        End If
    End Sub

    Private Sub navigator_AfterSelect(sender As Object, e As Controls.TreeNodeEventArgs)
        If e.Node Is Nothing Then Return
        Dim pluginNode As Controls.Tree.TreeNode = pluginTreeNodes.Keys.FirstOrDefault(Function(node) node.Id = e.Node.Id)
        If pluginNode IsNot Nothing Then
            activeTreeNodeValue = pluginNode
            DirectCast(pluginNode.Tag, EventHandler())(0).Invoke(pluginNode, EventArgs.Empty)
            Return
        End If
        Dim folder = TryCast(e.Node.Tag, FolderInfo)
        If TypeOf e.Node.Tag Is ContentLocation OrElse folder IsNot Nothing Then
            activeTreeNodeValue = Nothing
            ' A custom search belongs to what it was made on, not to the source picked now.
            currentTab.CustomSearchFilter = Nothing
            Dim location As ContentLocation = If(folder Is Nothing, DirectCast(e.Node.Tag, ContentLocation), folder.ContentLocation)
            ' A device's own node shows its summary (as a device tab is read back); its folders show their files.
            If folder IsNot Nothing AndAlso folder.FolderType = FolderType.RootFolder AndAlso location.DeviceId IsNot Nothing Then location.Type = ContentType.DeviceSummary
            LoadCurrentTab(location, False, LoadAction.RetrieveContent, Nothing, True, Nothing, Nothing, False)
        End If
    End Sub

    Private Sub CreateInitialTabs()
        For Each config As InitialTabConfiguration In PanelConfiguration.MainForm.InitialTabs
            If Not config.TabHidden Then tabs.Add(New MainContentTab(config))
        Next
        If tabs.Count = 0 Then
            tabs.Add(New MainContentTab(New InitialTabConfiguration With {.ContentLocation = New ContentLocation(ContentType.Music), .View = LayoutConfiguration.DefaultView(CInt(ContentType.Music))}))
        End If
        currentTab = tabs(Math.Max(0, Math.Min(PanelConfiguration.MainForm.InitialTabIndex, tabs.Count - 1)))
        ' The box shows the tab's search text again (set only when there is one: an empty box drops a custom search).
        If Not String.IsNullOrEmpty(currentTab.Configuration.SearchTextFilterValue) Then searchBox.Text = currentTab.Configuration.SearchTextFilterValue
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        RefreshIconAndText()
        ' The drives and devices are read, and their changes listened for, once the window exists.
        Media.StorageManager.StartListening()
        ' The devices present now, folder devices included, are read once: only a change is announced later.
        ' They are read before the first tab shows, since a device tab shows that device's summary.
        Media.StorageManager.Refresh(True)
        LoadCurrentTab(currentTab.ContentLocation, False, LoadAction.RetrieveContent, Nothing, False, currentTab.ContentView, Nothing, False)
        ' The now-playing list, brought back below or changed later, shows in a Now Playing tab.
        AddHandler Media.PlayManager.PlaylistChanged, Sub(disableGotoPlayingTrack) MusicBeeApplication.Invoke(New MethodInvoker(Sub() ReloadPlayingTracksPanel(False)))
        ' Playback starting while this window shows opens the player that Preferences > Now Playing names.
        AddHandler Media.PlayManager.PlayStateChanged, AddressOf PlayManager_PlayStateChanged
        ' Podcast feeds read again (at start, by the timer, Check for Updates) show their new episodes. The
        ' subscriptions load here (SubscriptionManager's first use), before the now-playing list comes
        ' back, so its episodes are the subscriptions' own (with the subscription's picture).
        AddHandler SubscriptionManager.EpisodesUpdated, Sub(subscription) MusicBeeApplication.Invoke(New MethodInvoker(Sub() ReloadPodcastsPanel(subscription)))
        AddHandler SubscriptionManager.SubscriptionsUpdated, Sub() MusicBeeApplication.Invoke(New MethodInvoker(Sub() ReloadPodcastsPanel(Nothing)))
        ' The player plays on this window and brings back the now-playing list.
        Media.PlayManager.Initialise(Handle)
        ' The saved download queue goes on before an add-on can queue more.
        Media.DownloadManager.Initialise()
        ' The add-ons load once the window exists, since they add their menu entries and panels to it.
        PluginManager.Initialise()
        ' CD Art Display is linked (and launched, if so set) once the window is up.
        CdArtDisplay.Initialise(True)
        ' The touring artists' pages that the last check kept are read back before it runs again.
        Media.ConcertsHelper.Initialise()
        ' The library's status check runs once: its folders, the Last.fm sync, the touring
        ' artists, then the podcast updates.
        Library.InitiateStatusCheck(New MethodInvoker(AddressOf StartupStatusCheckCompleted))
        ' Start-up is complete: those a later copy forwarded meanwhile are acted on now, the
        ' command line's files and commands once the window is shown.
        MusicBeeApplication.StartupInitialised = True
        MusicBeeApplication.StartupReady.Set()
        ' The tray icon shows from the start when the settings keep it always shown.
        MusicBeeApplication.NotificationTray.ShowNotifyIcon(GuiSettings.AlwaysShowTrayIcon)
    End Sub

    ' The state a track change (StoppedTrackFollowing) came from: a track that follows a playing one
    ' is no start of playback.
    Private playStateBeforeTrackChange As PlayState

    ''' <summary>
    ''' Playback starting (from stopped or paused; not a pause, a stop or the next track) switches to
    ''' the compact or mini player when the Now Playing preferences say so and this window shows. An
    ''' automatic switch is not kept as the start-up window.
    ''' </summary>
    Private Sub PlayManager_PlayStateChanged(oldState As PlayState, newState As PlayState)
        If oldState = PlayState.StoppedTrackFollowing Then oldState = playStateBeforeTrackChange
        playStateBeforeTrackChange = oldState
        If newState = PlayState.Playing AndAlso oldState <> PlayState.Playing Then MusicBeeApplication.Invoke(New MethodInvoker(AddressOf SwitchPlayerOnPlay))
    End Sub

    Private Sub SwitchPlayerOnPlay()
        If Not Visible OrElse WindowState = FormWindowState.Minimized Then Return
        Select Case MusicBee.Settings.PlayerSettings.AutoSwitchPlayerTo
            Case ApplicationWindowType.CompactPlayer : EnvironmentSettings.PlayerAutoSwitched = True : MusicBeeApplication.ShowCompactPlayer(True)
            Case ApplicationWindowType.MiniPlayer : EnvironmentSettings.PlayerAutoSwitched = True : MusicBeeApplication.ShowMiniPlayer(True)
        End Select
    End Sub

    Friend lastWindowState As FormWindowState

    ''' <summary>
    ''' Minimised, the window goes to the notification tray, the mini player or the compact player
    ''' when the settings say so. Only the change counts: a window shown again is still minimised
    ''' for a moment.
    ''' </summary>
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        If WindowState = FormWindowState.Minimized AndAlso lastWindowState <> FormWindowState.Minimized Then
            Select Case GuiSettings.MinimiseTo
                Case ApplicationWindowType.NotificationTray
                    Visible = False
                    MusicBeeApplication.NotificationTray.ShowNotifyIcon(True)
                Case ApplicationWindowType.MiniPlayer : MusicBeeApplication.ShowMiniPlayer(True)
                Case ApplicationWindowType.CompactPlayer : MusicBeeApplication.ShowCompactPlayer(True)
            End Select
        End If
        lastWindowState = WindowState
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The window is on screen: what waits for the display (plug-ins' tree nodes and
        ' parameterised commands, artist pictures) goes on.
        MusicBeeApplication.State = ApplicationState.Displayed
        MusicBeeApplication.DisplayReady.Set()
        ' A first start goes on from the language dialog to the welcome dialog, which fills the
        ' new library from the folders and the libraries of other players that it is given; the
        ' window then shows what it added.
        If UserConfiguration.IsFirstInitialisation Then
            ShowDialogWindow(New WelcomeDialog())
            OnNotifyContentInvalidated(New ContentLocation())
            OnNotifyPlaylistsAdded()
        End If
        ' The player opens in the window it was left in, or minimised when the settings say so (once
        ' shown: Mono drops a minimise asked for before the window manager has the window).
        Select Case EnvironmentConfiguration.StartupWindow
            Case ApplicationWindowType.CompactPlayer : MusicBeeApplication.ShowCompactPlayer(True)
            Case ApplicationWindowType.MiniPlayer : MusicBeeApplication.ShowMiniPlayer(True)
            Case Else : If GuiSettings.StartMinimised Then BeginInvoke(New MethodInvoker(Sub() WindowState = FormWindowState.Minimized))
        End Select
        ' A command that opens another window in its place (/OpenCompactPlayer) finds this one shown.
        ' It runs once this returns: Mono raises Shown again, nested, when the window is hidden and
        ' shown again (/OpenMainPlayer) before then, and this would run the command line again.
        BeginInvoke(New MethodInvoker(Sub() MusicBeeApplication.Startup.ProcessStartupParameters()))
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        If e.Cancel Then Return
        If WindowState = FormWindowState.Normal Then PanelConfiguration.MainForm.NormalStateBounds = Bounds
        PanelConfiguration.MainForm.WindowState = WindowState
        ' The program shuts down with its window: the library, the settings and the play list are
        ' saved. A close the user takes back keeps the window open.
        If Not MusicBeeApplication.Shutdown.StartShutdown(e.CloseReason) Then e.Cancel = True
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Application.RemoveMessageFilter(Me)
            If components IsNot Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' The mouse's back and forward buttons (WM_XBUTTONUP) over this window run the commands set
    ''' for them in the hotkey settings. Keys reach the commands through KeyboardHandler.
    ''' </summary>
    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Const WM_XBUTTONUP As Integer = &H20C
        If m.Msg <> WM_XBUTTONUP OrElse Form.ActiveForm IsNot Me Then Return False
        Dim command As ApplicationCommand = If(((m.WParam.ToInt64() >> 16) And &HFFFF) = 1, GuiSettings.Hotkeys.MouseX1Button, GuiSettings.Hotkeys.MouseX2Button)
        If command = ApplicationCommand.None Then Return False
        MusicBeeApplication.Commands.Invoke(command)
        Return True
    End Function

    ''' <summary>
    ''' Media keys arrive as WM_APPCOMMAND; a bound one runs its command. The taskbar's messages (its
    ''' button made, a thumbnail button clicked) go to TaskBar first.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_APPCOMMAND As Integer = &H319
        If TaskBar.Enabled Then
            If m.Msg = Win32.WM_TASKBARBUTTONCREATED Then TaskBar.Initialise()
            TaskBar.DispatchMessage(m)
        End If
        If m.Msg = WM_APPCOMMAND AndAlso KeyboardHandler.ProcessAppCommandKey(m.LParam) Then
            m.Result = New IntPtr(1)
            Return
        End If
        MyBase.WndProc(m)
    End Sub

    Public Sub SetTaskBarText(text As String)
        Me.Text = text
    End Sub

    Public Sub RefreshIconAndText()
        ShowIcon = Icon IsNot Nothing
        MusicBeeApplication.SetTaskbarTitle(Player.CurrentMedia)
    End Sub

    ''' <summary>
    ''' Locked down: the menu and the sidebars are hidden and only the main panel and the player
    ''' stay usable.
    ''' </summary>
    Public Sub SetLockDown(locked As Boolean)
        lockedDown = locked
        mainMenu.Visible = Not locked
        For Each container As Panel In panels
            If container IsNot Nothing Then container.Visible = Not locked
        Next
    End Sub
#End Region

#Region "MusicBeeParentWindow"
    Public Function TryGetFiles(mode As FileSelectMode, ByRef parentControl As IMediaFileGrid, ByRef origin As ContentLocation, ByRef files As ItemList(Of MediaFile)) As Boolean Implements MusicBeeParentWindow.TryGetFiles
        parentControl = GetFocusedGrid()
        origin = currentTab.ContentLocation
        If parentControl Is Nothing Then Return False
        If parentControl IsNot currentTab.MainPanel Then origin = parentControl.ContentOrigin
        Select Case mode
            Case FileSelectMode.DisplayedFiles
                files = parentControl.GetDisplayedFiles()
            Case FileSelectMode.SelectedFilesEditing
                files = parentControl.GetSelectedFilesForEditing()
            Case FileSelectMode.SelectedFilesPlayNow
                files = parentControl.GetSelectedFilesForPlayback(PlayAction.PlayNow)
            Case FileSelectMode.SelectedOrDisplayedFiles
                files = parentControl.GetSelectedFiles()
                If files.Count = 0 Then files = parentControl.GetDisplayedFiles()
            Case Else
                files = parentControl.GetSelectedFiles()
        End Select
        Return files IsNot Nothing AndAlso files.Count > 0
    End Function

    Public Function GetSelectedIndices(indexType As SelectedIndexType) As Integer() Implements MusicBeeParentWindow.GetSelectedIndices
        Dim grid = GetFocusedGrid()
        If grid Is Nothing Then Return New Integer() {}
        Return grid.GetSelectedIndices(indexType)
    End Function

    ''' <summary>
    ''' The file list the commands act on: the one that holds the focus (such as the playing tracks
    ''' panel in a sidebar), else the current tab's main panel.
    ''' </summary>
    Private Function GetFocusedGrid() As IMediaFileGrid
        Dim grid As IMediaFileGrid = Nothing
        Dim control As Control = If(MusicBeeApplication.FocusedControlOverride, ActiveControl)
        Do While control IsNot Nothing AndAlso control IsNot Me
            If TypeOf control Is IMediaFileGrid Then grid = DirectCast(control, IMediaFileGrid)
            control = control.Parent
        Loop
        Return If(grid, TryCast(currentTab.MainPanel, IMediaFileGrid))
    End Function

    ''' <summary>
    ''' The commands that Commands.Invoke passes on to the window: views and layouts, panel
    ''' toggles, tabs, filters, selection.
    ''' </summary>
    Public Sub InvokeCommand(commandId As ApplicationCommand, parameters As Object, Optional files As ItemList(Of MediaFile) = Nothing) Implements MusicBeeParentWindow.InvokeCommand
        Dim grid = TryCast(currentTab.MainPanel, IMediaFileGrid)
        Select Case commandId
            Case ApplicationCommand.ViewLayoutArtwork : SetViewLayout(New ContentView(ContentLayout.Artwork), PictureFileGrouping.Album)
            Case ApplicationCommand.ViewLayoutArtists : SetViewLayout(New ContentView(ContentLayout.VariableHeightArtwork), PanelConfiguration.ArtworkPanel.DefaultArtistGrouping)
            Case ApplicationCommand.ViewLayoutAlbumAndTracks : SetViewLayout(New ContentView(ContentLayout.AlbumAndTracks), PictureFileGrouping.Album)
            Case ApplicationCommand.ViewLayoutTrackDetails : SetViewLayout(New ContentView(ContentLayout.TrackDetail), PictureFileGrouping.Album)
            Case ApplicationCommand.SetMainPanelLayout : SetViewLayout(DirectCast(parameters, ContentView), currentTab.ArtworkPanelGroupBy(CInt(currentTab.ContentLocation.Type)))
            Case ApplicationCommand.ViewToggleLeftPanel : TogglePanel(ApplicationPanelId.LeftSidebar)
            Case ApplicationCommand.ViewToggleRightPanel : TogglePanel(ApplicationPanelId.RightSidebar)
            Case ApplicationCommand.ViewToggleShowHeaderBar
                PanelConfiguration.MainForm.HideHeaderBar = Not PanelConfiguration.MainForm.HideHeaderBar
                headerBar.Visible = Not PanelConfiguration.MainForm.HideHeaderBar
            Case ApplicationCommand.ViewToggleLeftMainPanel : TogglePanel(ApplicationPanelId.LeftMainPanel)
            Case ApplicationCommand.ViewToggleRightMainPanel : TogglePanel(ApplicationPanelId.RightMainPanel)
            Case ApplicationCommand.ViewToggleAzBar
                PanelConfiguration.MainForm.ShowAzBar = Not PanelConfiguration.MainForm.ShowAzBar
                AzJumpBar.Visible = PanelConfiguration.MainForm.ShowAzBar
            Case ApplicationCommand.ViewLayoutJukebox : SetViewLayout(New ContentView(ContentLayout.Jukebox), PictureFileGrouping.Album)
            Case ApplicationCommand.ViewToggleNowPlayingBar
                LayoutConfiguration.ShowStatusBar = Not LayoutConfiguration.ShowStatusBar
                statusBar.Visible = LayoutConfiguration.ShowStatusBar
            Case ApplicationCommand.ViewToggleVisualiser
                VisualiserState = If(VisualiserState = VisualiserMode.Off, VisualiserMode.Normal, VisualiserMode.Off)
            Case ApplicationCommand.ViewVisualiserToggleFullScreen
                VisualiserState = If(VisualiserState = VisualiserMode.Fullscreen, VisualiserMode.Normal, VisualiserMode.Fullscreen)
            Case ApplicationCommand.ViewToggleShowUpcomingTracks
                PanelConfiguration.PlayingTracks.ShowUpcomingTracks = Not PanelConfiguration.PlayingTracks.ShowUpcomingTracks
                If playingTracksPanel IsNot Nothing Then playingTracksPanel.ShowUpcomingTracks(PanelConfiguration.PlayingTracks.ShowUpcomingTracks)
            Case ApplicationCommand.ViewResetTrackBrowser, ApplicationCommand.ViewResetThumbBrowser, ApplicationCommand.GeneralReload
                ' On the podcasts, Check for Updates reads the feed of the selected episode (every
                ' feed with none selected) again; the list reloads when its episodes change.
                If commandId = ApplicationCommand.GeneralReload AndAlso currentTab.ContentLocation.Type = ContentType.Podcast AndAlso grid IsNot Nothing Then
                    Dim episode As PodcastEpisode = TryCast(grid.GetSelectedFiles().FirstOrDefault(), PodcastEpisode)
                    SubscriptionManager.RefreshSubscription(If(episode Is Nothing, Nothing, SubscriptionManager.GetSubscription(episode.SubscriptionId)))
                End If
                LoadCurrentMediaPanel(LoadAction.RetrieveContent, FilterSource.None, Nothing, True)
            Case ApplicationCommand.FileNewTab
                Dim tab As New MainContentTab(New InitialTabConfiguration With {.ContentLocation = currentTab.ContentLocation, .View = currentTab.ContentView})
                tabs.Add(tab)
                SelectTab(tab)
            Case ApplicationCommand.FileCloseTab
                If tabs.Count > 1 Then
                    Dim index As Integer = tabs.IndexOf(currentTab)
                    tabs.RemoveAt(index)
                    SelectTab(tabs(Math.Min(index, tabs.Count - 1)))
                End If
            Case ApplicationCommand.GeneralSetFilter
                ' The filter comes as a query (alone in an array from a plug-in's filter in tab), or
                ' as a field and the value it must have (an artist link, "search for this album"),
                ' which shows the library filtered by it.
                Dim fieldAndValue = TryCast(parameters, Object())
                If fieldAndValue IsNot Nothing AndAlso fieldAndValue.Length >= 2 Then
                    currentTab.CustomSearchFilter = New Query(New QueryCondition(CType(fieldAndValue(0), TagCode), CStr(fieldAndValue(1)))) With {.SearchEntireLibrary = True}
                ElseIf fieldAndValue IsNot Nothing Then
                    currentTab.CustomSearchFilter = TryCast(fieldAndValue(0), Query)
                Else
                    currentTab.CustomSearchFilter = TryCast(parameters, Query)
                End If
                ' A filter over the whole library (Find Artist, Find Similar) shows the music library.
                If currentTab.CustomSearchFilter IsNot Nothing AndAlso currentTab.CustomSearchFilter.SearchEntireLibrary AndAlso currentTab.ContentLocation.Type <> ContentType.Music Then
                    LoadCurrentTab(New ContentLocation(ContentType.Music), False, LoadAction.RetrieveContent, Nothing, True, Nothing, Nothing, True)
                    Return
                End If
                LoadCurrentMediaPanel(LoadAction.ApplyFilter, FilterSource.SearchText, Nothing, True)
            Case ApplicationCommand.GeneralResetFilters
                currentTab.CustomSearchFilter = Nothing
                currentTab.LibraryFilterName = Nothing
                searchBox.Text = ""
                LoadCurrentMediaPanel(LoadAction.ApplyFilter, FilterSource.None, Nothing, True)
            Case ApplicationCommand.EditSelectAll
                grid = GetFocusedGrid()
                If grid IsNot Nothing Then grid.SelectAll()
            Case ApplicationCommand.PlaybackPlayAllInPanelShuffled
                If grid IsNot Nothing Then PlayManager.PlayFilesShuffled(grid.GetDisplayedFiles(), Nothing, Nothing, False)
            Case ApplicationCommand.ViewFilesToEdit
                If files IsNot Nothing Then EditFiles(files)
            Case ApplicationCommand.FileCreateLibrary
                Using librarySelector As New LibrarySelectorDialog()
                    If librarySelector.ShowDialog(Me) <> DialogResult.Cancel Then
                        EnvironmentConfiguration.StartupLibraryPath = librarySelector.LibraryConfiguration.LibraryPath
                        OpenLibrary(EnvironmentConfiguration.StartupLibraryPath)
                        ' A new library takes in the folders chosen for it, as at the start.
                        If librarySelector.LibraryConfiguration.CreateNew AndAlso librarySelector.LibraryConfiguration.ScanFolderPaths IsNot Nothing Then Library.ScanNewLibraryFolders(librarySelector.LibraryConfiguration.ScanFolderPaths, Sub(task, normalCompletion) OnNotifyContentInvalidated(New ContentLocation(ContentType.Library)))
                    End If
                End Using
            Case ApplicationCommand.DeviceSafelyRemove
                ' The device named (by a storage plug-in's eject), else the one the tab shows.
                Dim deviceId As String = If(TryCast(parameters, String), currentTab.ContentLocation.DeviceId)
                If deviceId IsNot Nothing Then StorageManager.GetStorageByDeviceId(deviceId).Eject()
            Case ApplicationCommand.EditCustomSearch
                ' The rules editor in its custom-search form edits the tab's search conditions;
                ' on OK they filter the list (Reset puts back the conditions it opened with).
                Dim searchQuery As Query = If(currentTab.CustomSearchFilter Is Nothing, New Query(), currentTab.CustomSearchFilter.Clone())
                Using editor As New SmartPlaylistEditor(MusicBeeApplication.DefaultWindowLocation)
                    editor.Load(searchQuery, Localisation.GetTranslation("Main.menu.CuSe", "Custom Search").TrimEnd("."c), Localisation.GetTranslation("Main.menu.Search", "Search"), True)
                    editor.ShowResetButton()
                    If editor.ShowDialog(Me) = DialogResult.OK Then InvokeCommand(ApplicationCommand.GeneralSetFilter, If(searchQuery.Conditions.Length = 0, Nothing, searchQuery))
                End Using
            Case ApplicationCommand.GeneralGotoSearch
                headerBar.Visible = True
                searchBox.Focus()
                searchBox.SelectAll()
            Case ApplicationCommand.GeneralToggleSearchScope
                ' The search runs on the tab's content or on the whole music library.
                searchWholeLibrary = Not searchWholeLibrary
                If searchBox.TextLength > 0 Then ApplySearch()
            Case ApplicationCommand.ViewNowPlayingTrackFinder
                ' The playing tracks list shows or hides its finder, as in the mini player; without
                ' the list, typing in the main panel finds the displayed files.
                If playingTracksPanel IsNot Nothing Then
                    playingTracksPanel.ShowTrackFinder(Not playingTracksPanel.TrackFinderVisible)
                ElseIf currentTab.MainPanel IsNot Nothing Then
                    DirectCast(currentTab.MainPanel, Win32Control).Focus()
                End If
            Case ApplicationCommand.EditCopy, ApplicationCommand.EditCopyAll
                ' The selected files are kept (MusicBeeApplication.Commands keeps them for the
                ' paste commands only); Copy All also passes on play counters and rating.
                If files IsNot Nothing AndAlso ClipboardManager.IsCopyValid(currentTab.ContentLocation.Type) Then
                    copyCountersAndRating = (commandId = ApplicationCommand.EditCopyAll)
                    ClipboardManager.Copy(ClipboardAction.Copy, currentTab.ContentLocation.Type, files)
                End If
            Case ApplicationCommand.EditPaste, ApplicationCommand.EditPasteTags, ApplicationCommand.EditPasteSpecial
                If files IsNot Nothing AndAlso ClipboardManager.IsPasteValid(currentTab.ContentLocation.Type) Then PasteTags(files)
            Case ApplicationCommand.EditPasteAlbumPicture
                If files IsNot Nothing Then PasteAlbumPicture(files, ClipboardManager.GetImageData())
            Case ApplicationCommand.EditPasteArtistPicture
                ' The artist of the clicked picture, else of the first file (as the album view's
                ' menu takes it).
                Dim panel = TryCast(currentTab.MainPanel, IMainMediaFilePanel)
                If files IsNot Nothing Then PasteArtistPicture(If(panel?.SelectedArtist, files(0)(TagCode.Artist)), files, ClipboardManager.GetImageData())
            Case ApplicationCommand.EditToggleMarkNoLyrics
                If files IsNot Nothing Then ToggleMarkNoLyrics(files)
            Case Else
                If files IsNot Nothing AndAlso grid IsNot Nothing Then grid.RefreshFiles(files, TagCode.None)
        End Select
    End Sub

    Private Shared copyCountersAndRating As Boolean

    ''' <summary>
    ''' Pastes the tags and artwork of the copied files into files, one copied file into every
    ''' file or each copied file into the file in its place, as one undo step.
    ''' </summary>
    Private Shared Sub PasteTags(files As IList(Of MediaFile))
        Dim sources As List(Of MediaFile) = ClipboardManager.SourceFiles
        If sources.Count <> 1 AndAlso sources.Count <> files.Count Then Return
        If GuiSettings.ConfirmationOptions.PromptPasteTags AndAlso MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, String.Format(Localisation.GetTranslation("Main.msg.PaCoTa", "Paste the copied tags into the {0}?"), StringHelper.GetCountPrompt(ItemType.SelectedFile, files.Count)), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then Return
        Dim batchId As Integer = TagUndoManager.GetNextBatchId(Localisation.GetTranslation("Main.menu.Paste", "Paste"))
        Dim saves As New List(Of FileSaveInformation)
        For i As Integer = 0 To files.Count - 1
            Dim source As MediaFile = sources(If(sources.Count = 1, 0, i))
            Dim file As MediaFile = files(i).Clone()
            source.CopyTagsTo(file)
            If copyCountersAndRating Then
                file.Rating = source.Rating
                file.PlayCount = source.PlayCount
                file.SkipCount = source.SkipCount
            End If
            saves.Add(New FileSaveInformation(file, source.GetPictures(), batchId, True))
        Next
        FileManager.SaveFiles(saves, True)
        MusicBeeApplication.OnNotifyFilesUpdated(files, TagCode.None, False)
    End Sub

    ''' <summary>
    ''' The picture becomes the album artwork of files, stored where the artwork settings say (the
    ''' save options are asked for when they say so or the album has artwork), as the artwork
    ''' menu's Paste does.
    ''' </summary>
    Private Shared Sub PasteAlbumPicture(files As List(Of MediaFile), imageData As BufferedData)
        If Not imageData.HasValue Then Return
        Dim picture As Picture = ArtworkHelper.GetPrimaryPictureSaveToInformation(MusicBeeApplication.ActiveWindow, files(0), New ArtworkInformation(imageData), Url.Empty)
        If picture Is Nothing Then Return
        ArtworkHelper.SaveArtwork(files, picture)
        MusicBeeApplication.OnNotifyFilesUpdated(files, TagCode.Artwork, False)
    End Sub

    ''' <summary>The picture becomes the artist's own picture, the one artist thumbnails show.</summary>
    Private Shared Sub PasteArtistPicture(artist As String, files As List(Of MediaFile), imageData As BufferedData)
        If Not imageData.HasValue Then Return
        ArtistManager.ThumbCache.SaveUserPicture(artist, imageData)
        MusicBeeApplication.OnNotifyFilesUpdated(files, TagCode.Artwork, False)
    End Sub

    ''' <summary>
    ''' Marks files as having no lyrics (the flag the lyrics search reads), or unmarks them when
    ''' the first one is marked; only the library's copy changes.
    ''' </summary>
    Private Shared Sub ToggleMarkNoLyrics(files As IList(Of MediaFile))
        Dim mark As Boolean = Not files(0).IsLyricsSearchDisabled
        For Each file As MediaFile In files
            Dim saveInfo As New FileSaveInformation(file.Clone()) With {.DisableFileUpdate = True}
            saveInfo.File.IsLyricsSearchDisabled = mark
            FileManager.SaveFile(saveInfo, True)
        Next
        MusicBeeApplication.OnNotifyFilesUpdated(files, TagCode.HasLyrics, False)
    End Sub
#End Region

#Region "Tabs and the main panel"
    Private searchWholeLibrary As Boolean
    Private Shared thumbBrowser As ThumbBrowserPanel

    ''' <summary>Enter filters the tab by the search text (Escape clears it).</summary>
    Private Sub searchBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then searchBox.Text = ""
        If e.KeyCode = Keys.Return OrElse e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            ApplySearch()
        End If
    End Sub

    ''' <summary>
    ''' Typing narrows the shown track list through its own text filter (the artwork panel is
    ''' loaded again); emptying the box also drops a search applied with Enter.
    ''' </summary>
    Private Sub searchBox_TextChanged(sender As Object, e As EventArgs)
        Dim list As MediaListView = TryCast(currentTab.MainPanel, MediaListView)
        If list IsNot Nothing Then list.ApplyTextSearchFilter(searchBox.Text.Trim()) Else If TypeOf currentTab.MainPanel Is MediaArtworkPanel Then LoadCurrentMediaPanel(LoadAction.ApplyFilter, FilterSource.SearchText, Nothing, True)
        If searchBox.TextLength = 0 AndAlso currentTab.CustomSearchFilter IsNot Nothing Then ApplySearch()
    End Sub

    ''' <summary>
    ''' The search text filters the files whose title, artist, album artist or album contains it;
    ''' with the whole library in scope it shows the music library filtered.
    ''' </summary>
    Private Sub ApplySearch()
        Dim text As String = searchBox.Text.Trim()
        If text.Length = 0 Then
            currentTab.CustomSearchFilter = Nothing
        Else
            Dim conditions As New List(Of QueryCondition)
            For Each field As TagCode In {TagCode.Title, TagCode.Artist, TagCode.AlbumArtist, TagCode.Album}
                conditions.Add(New QueryCondition(field, QueryComparisonType.Contains, text))
            Next
            currentTab.CustomSearchFilter = New Query(conditions) With {.CombineMethod = QueryCombineMethod.Any, .SearchEntireLibrary = searchWholeLibrary}
            If searchWholeLibrary AndAlso currentTab.ContentLocation.Type <> ContentType.Music Then
                LoadCurrentTab(New ContentLocation(ContentType.Music), False, LoadAction.RetrieveContent, Nothing, True, Nothing, Nothing, False)
                Return
            End If
        End If
        LoadCurrentMediaPanel(LoadAction.ApplyFilter, FilterSource.SearchText, Nothing, True)
    End Sub

    ''' <summary>The tabs in the header bar: one button per tab, the current one checked.</summary>
    Private Shared Sub RefreshTabButtons()
        If mainWindow Is Nothing Then Return
        Dim bar As ToolStrip = mainWindow.headerBar
        bar.SuspendLayout()
        For i As Integer = bar.Items.Count - 1 To 0 Step -1
            If bar.Items(i) IsNot mainWindow.searchBox Then bar.Items(i).Dispose()
        Next
        For Each tab As MainContentTab In tabs
            Dim tabToSelect As MainContentTab = tab
            Dim button As New ToolStripButton(GetLocationTitle(tab.ContentLocation), Nothing, Sub() SelectTab(tabToSelect)) With {.Checked = tab Is currentTab}
            bar.Items.Insert(bar.Items.Count - 1, button)
        Next
        bar.ResumeLayout()
    End Sub

    ''' <summary>The name a location is shown under in the tabs.</summary>
    Private Shared Function GetLocationTitle(location As ContentLocation) As String
        Select Case location.Type
            Case ContentType.Playlist : Return PlaylistInfo.GetPlaylistTitle(location.Url)
            Case ContentType.Music : Return Localisation.GetTranslation("Main.tree.Music", "Music")
            Case ContentType.Inbox : Return Localisation.GetTranslation("Main.tree.Inbox", "Inbox")
            Case ContentType.AudioBooks : Return Localisation.GetTranslation("Main.tree.AudioB", "Audiobooks")
            Case ContentType.Video : Return Localisation.GetTranslation("Main.tree.Video", "Video")
            Case ContentType.Podcast : Return Localisation.GetTranslation("Main.tree.Podcasts", "Podcasts")
            Case ContentType.Radio : Return Localisation.GetTranslation("Main.tree.Radio", "Radio")
            Case ContentType.NowPlaying : Return Localisation.GetTranslation("Main.tree.NowPlay", "Now Playing")
            Case ContentType.History : Return Localisation.GetTranslation("Main.tree.History", "History")
            Case ContentType.PlaylistDirectory : Return Localisation.Playlists
            Case ContentType.MusicExplorer : Return If(location.Url.IsEmpty, "Music Explorer", location.Url.Location)
            Case ContentType.ComputerFiles : Return location.Url.FolderPath.Name
            Case ContentType.DeviceSummary : Return StorageManager.GetStorageByDeviceId(location.DeviceId).NamedDeviceLabel
            Case Else : Return location.Type.ToString()
        End Select
    End Function
    Private Shared Sub SelectTab(tab As MainContentTab)
        If currentTab IsNot Nothing Then currentTab.SaveContentState(True)
        currentTab = tab
        LoadCurrentTab(tab.ContentLocation, False, LoadAction.RetrieveContent, tab.SavedState, False, tab.ContentView, Nothing, False)
    End Sub

    ''' <summary>
    ''' Shows contentLocation in the current tab. A drill-down keeps the location it came from;
    ''' view (when given) replaces the tab's view; files (when given) are shown instead of the
    ''' location's own files.
    ''' </summary>
    Private Shared Sub LoadCurrentTab(contentLocation As ContentLocation, isDrillDown As Boolean, action As LoadAction, state As ContentState, saveHistory As Boolean, view As ContentView, files As MediaFile(), focusPanel As Boolean)
        If saveHistory AndAlso Not currentTab.ContentLocation.IsEmpty Then
            currentTab.SaveContentState(True)
            If currentTab.HistoryIndex < currentTab.History.Count - 1 Then currentTab.History.RemoveRange(currentTab.HistoryIndex + 1, currentTab.History.Count - currentTab.HistoryIndex - 1)
            currentTab.History.Add(currentTab.ContentLocation)
            currentTab.HistoryIndex = currentTab.History.Count - 1
        End If
        If isDrillDown Then
            If Not currentTab.IsDrillDownOfMainContent Then currentTab.ParentContentLocation = currentTab.ContentLocation
            currentTab.IsDrillDownOfMainContent = True
        Else
            currentTab.IsDrillDownOfMainContent = False
            currentTab.ParentContentLocation = contentLocation
        End If
        currentTab.ContentLocation = contentLocation
        ' A drill-down always brings its view (Layout 0 is the track details layout).
        If isDrillDown OrElse view.Layout <> Nothing OrElse view.CustomViewName IsNot Nothing Then
            currentTab.ContentView = view
        ElseIf Not isDrillDown Then
            currentTab.ContentView = LayoutConfiguration.DefaultView(CInt(contentLocation.Type))
        End If
        If files IsNot Nothing Then currentTab.SourceFiles = files Else If action = LoadAction.RetrieveContent Then currentTab.SourceFiles = GetContentFiles(contentLocation)
        LoadMediaPanel(currentTab, LoadAction.SetView, FilterSource.None, state, True, focusPanel)
        RefreshTabButtons()
    End Sub

    Private Shared Sub LoadCurrentMediaPanel(action As LoadAction, source As FilterSource, state As ContentState, keepState As Boolean)
        If action = LoadAction.RetrieveContent Then currentTab.SourceFiles = GetContentFiles(currentTab.ContentLocation)
        If keepState AndAlso state Is Nothing Then state = currentTab.SaveContentState(True)
        LoadMediaPanel(currentTab, action, source, state, True, False)
    End Sub

    ''' <summary>
    ''' Puts the tab's files into its main panel view, creating the view when the layout needs a
    ''' different one (the artwork layouts use the artwork panel, the others the track list; a
    ''' device's summary is its DeviceSummaryPanel).
    ''' </summary>
    Private Shared Sub LoadMediaPanel(tab As MainContentTab, action As LoadAction, source As FilterSource, state As ContentState, showPanel As Boolean, focusPanel As Boolean)
        If mainWindow Is Nothing Then Return
        Dim useArtworkPanel As Boolean = tab.ContentView.IsStandardArtworkLayout
        Dim panel = TryCast(tab.MainPanel, IMainMediaFilePanel)
        ' A device's summary, which shows no files, is made again only for another device.
        Dim isDeviceSummary As Boolean = tab.ContentLocation.Type = ContentType.DeviceSummary
        If If(isDeviceSummary, tab.MainPanel Is Nothing OrElse Not Equals(tab.MainPanel.Tag, tab.ContentLocation.DeviceId), panel Is Nothing OrElse (TypeOf panel Is MediaArtworkPanel) <> useArtworkPanel OrElse (TypeOf panel Is RadioPanel) <> (Not useArtworkPanel AndAlso tab.ContentLocation.Type = ContentType.Radio)) Then
            If tab.MainPanel IsNot Nothing Then
                mainWindow.mainPanelHost.Controls.Remove(tab.MainPanel)
                tab.MainPanel.Dispose()
            End If
            Dim view As Win32Control
            If isDeviceSummary Then
                view = New DeviceSummaryPanel With {.Tag = tab.ContentLocation.DeviceId}
                DirectCast(view, DeviceSummaryPanel).Load(StorageManager.GetStorageByDeviceId(tab.ContentLocation.DeviceId))
            ElseIf useArtworkPanel Then
                view = New MediaArtworkPanel()
            ElseIf tab.ContentLocation.Type = ContentType.Radio Then
                view = New RadioPanel()
            Else
                view = New MainMediaListView()
            End If
            view.Dock = DockStyle.Fill
            tab.MainPanel = view
            panel = TryCast(view, IMainMediaFilePanel)
        End If
        If tab Is currentTab AndAlso Not mainWindow.mainPanelHost.Controls.Contains(tab.MainPanel) Then
            ' The header bar, the A to Z bar and the tag editor stay; the view of another tab goes.
            For Each shownView As Control In mainWindow.mainPanelHost.Controls.Cast(Of Control)().ToList()
                If shownView IsNot mainWindow.headerBar AndAlso shownView IsNot mainWindow.tagEditorPanel AndAlso shownView IsNot AzJumpBar Then mainWindow.mainPanelHost.Controls.Remove(shownView)
            Next
            ' The header bar goes behind the view so it is docked first; bringing the view to the
            ' front instead would put it in front of its own skinned scroll bars.
            mainWindow.mainPanelHost.Controls.Add(tab.MainPanel)
            AzJumpBar.SendToBack()
            mainWindow.headerBar.SendToBack()
        End If
        If isDeviceSummary Then Return
        If TypeOf tab.MainPanel Is MediaArtworkPanel Then
            DirectCast(tab.MainPanel, MediaArtworkPanel).LoadSettings(CreateArtworkPanelSettings(tab))
        Else
            DirectCast(tab.MainPanel, MainMediaListView).Settings = CreateListSettings(tab)
            DirectCast(tab.MainPanel, Win32Control).UpdateConfiguration()
        End If
        Select Case action
            Case LoadAction.ApplySort
                panel.ApplySorting()
            Case LoadAction.ApplyFilter
                panel.SetSourceFiles(FilterFiles(tab, tab.SourceFiles))
            Case Else
                ' The thumbnail browser lists the values of the tab's files, none selected.
                If tab Is currentTab AndAlso thumbBrowser IsNot Nothing Then
                    thumbBrowser.Settings.DisplayField = tab.ThumbBrowserDisplayField
                    thumbBrowser.SetSelectedValue(Nothing, False)
                    thumbBrowser.UpdateConfiguration()
                    thumbBrowser.LoadFiles(tab.SourceFiles.ToList())
                End If
                panel.Clear()
                panel.SetSourceFiles(FilterFiles(tab, tab.SourceFiles))
                panel.ApplySorting()
        End Select
        ' Every file of the sorted source becomes a row; ShowPanel then shows the rows built.
        panel.BuildPanel(Nothing, -1)
        If showPanel Then panel.ShowPanel(If(state Is Nothing OrElse state.PanelState Is Nothing, New PanelState(0, 0, False, New Integer() {}, New MediaFile() {}), state.PanelState))
        ' The text in the search box keeps narrowing the shown track list when it is loaded again.
        If showPanel AndAlso tab Is currentTab AndAlso mainWindow.searchBox.TextLength > 0 AndAlso TypeOf tab.MainPanel Is MediaListView Then DirectCast(tab.MainPanel, MediaListView).ApplyTextSearchFilter(mainWindow.searchBox.Text.Trim())
        If focusPanel Then DirectCast(tab.MainPanel, Win32Control).Focus()
        SetStatusSummaryText(StringHelper.GetCountPrompt(ItemType.File, tab.SourceFiles.Length))
        If tab Is currentTab Then ShowNowPlayingTheatre(tab)
    End Sub

    Private Shared nowPlayingTheatre As NowPlayingPluginRenderer
    Private Shared nowPlayingTheatreHost As Control

    ''' <summary>
    ''' The Now Playing view with the theatre background (NowPlayingFeatureType.TheatreMode): the
    ''' theatre plug-in's panel for the chosen skin covers the view, as long as it is shown.
    ''' </summary>
    Private Shared Sub ShowNowPlayingTheatre(tab As MainContentTab)
        Dim show As Boolean = tab.ContentLocation.Type = ContentType.NowPlaying AndAlso PanelConfiguration.NowPlayingPanel.Layout.Feature = NowPlayingFeatureType.TheatreMode
        If nowPlayingTheatre IsNot Nothing AndAlso (Not show OrElse nowPlayingTheatreHost IsNot tab.MainPanel) Then nowPlayingTheatre.Dispose() : nowPlayingTheatre = Nothing
        If Not show OrElse nowPlayingTheatre IsNot Nothing Then Return
        nowPlayingTheatreHost = tab.MainPanel
        nowPlayingTheatre = New NowPlayingPluginRenderer(DirectCast(tab.MainPanel, Win32Control), PanelContainer.NowPlayingPanel, PluginManager.TheatreModePluginId, PanelConfiguration.NowPlayingPanel.Layout.TheatreMode)
        AddHandler tab.MainPanel.SizeChanged, Sub() If nowPlayingTheatre IsNot Nothing Then nowPlayingTheatre.RefitControls()
    End Sub

    ''' <summary>The artwork panel's settings for a tab: its location and view, and the artwork layout.</summary>
    Private Shared Function CreateArtworkPanelSettings(tab As MainContentTab) As ArtworkPanelSettings
        Return New ArtworkPanelSettings With {
            .ContentLocation = tab.ContentLocation,
            .ContentSourceFolder = GetContentSourceFolder(tab.ContentLocation),
            .ContentView = tab.ContentView,
            .Layout = LayoutConfiguration.ArtworkLayout,
            .PictureGroupBy = tab.ArtworkPanelGroupBy(CInt(tab.ContentLocation.Type))}
    End Function

    ''' <summary>
    ''' The track list's settings for a tab: the fields, sort and grouping of its custom view, or
    ''' of the content type's default view (slot 0 for the Tracks layout, 1 for the others).
    ''' </summary>
    Private Shared Function CreateListSettings(tab As MainContentTab) As MediaListViewSettings
        Dim config As ContentViewConfiguration = Nothing
        If tab.ContentView.CustomViewName IsNot Nothing Then config = LayoutConfiguration.CustomViews.GetConfiguration(tab.ContentView.CustomViewName)
        Dim slot As Integer = If(tab.ContentView.Layout = ContentLayout.Tracks, 0, 1)
        If config Is Nothing Then config = If(LayoutConfiguration.ContentView(CInt(tab.ContentLocation.Type), slot), LayoutConfiguration.ContentView(CInt(tab.ContentLocation.Type), 0))
        ' Now Playing and the other lists that keep no view of their own show as a playlist does.
        If config Is Nothing Then config = LayoutConfiguration.ContentView(CInt(ContentType.Playlist), slot)
        Dim listType As MediaListType
        Select Case tab.ContentView.Layout
            Case ContentLayout.AlbumAndTracks : listType = MediaListType.SmallAlbumAndTracks
            Case ContentLayout.NowPlaying : listType = MediaListType.Thumbnail
            Case Else : listType = MediaListType.TrackDetail
        End Select
        Return New MediaListViewSettings With {
            .ParentPanelId = ApplicationPanelId.MainPanel,
            .ContentLocation = tab.ContentLocation,
            .ContentSourceFolder = GetContentSourceFolder(tab.ContentLocation),
            .ContentView = tab.ContentView,
            .ListType = listType,
            .Fields = config.Fields,
            .SortOverride = config.SortOverride,
            .SortColumns = config.SortColumns,
            .RankUsingPosition = tab.ContentLocation.Type = ContentType.Playlist OrElse tab.ContentLocation.Type = ContentType.NowPlaying,
            .GroupingField = config.GroupingField,
            .ConsolidateAlbums = config.ConsolidateAlbums,
            .TrackDetailLayout = If(config.CustomTrackDetailLayout, LayoutConfiguration.TrackDetailLayout),
            .AlbumAndTracksLayout = If(config.CustomAlbumAndTracksLayout, LayoutConfiguration.AlbumAndTracksLayout),
            .AllowSortOverride = True,
            .AllowArtworkHeader = True}
    End Function

    ''' <summary>The playlist a playlist location shows; Nothing for other content.</summary>
    Private Shared Function GetContentSourceFolder(location As ContentLocation) As FolderInfo
        If location.Type <> ContentType.Playlist Then Return Nothing
        Return Library.Playlists.GetPlaylist(location.Url)
    End Function

    Private Shared Function FilterFiles(tab As MainContentTab, files As MediaFile()) As MediaFile()
        If tab Is currentTab AndAlso thumbBrowser IsNot Nothing AndAlso thumbBrowser.SelectedValue IsNot Nothing Then files = FileManager.GetFiles(New Query(New QueryCondition(thumbBrowser.SelectedFilterField, thumbBrowser.SelectedValue)), files).ToArray()
        ' The text in the search box narrows the artwork panel as the track list narrows its rows.
        Dim words() As String = Nothing, orIndices() As Integer = Nothing
        If tab Is currentTab AndAlso TypeOf tab.MainPanel Is MediaArtworkPanel AndAlso mainWindow.searchBox.TextLength > 0 Then StringHelper.ParseSearchText(mainWindow.searchBox.Text.Trim(), words, orIndices)
        If words IsNot Nothing AndAlso words.Length > 0 Then files = files.Where(Function(file) file.TagsContain(words, orIndices)).ToArray()
        If tab.CustomSearchFilter Is Nothing Then Return files
        Return FileManager.GetFiles(tab.CustomSearchFilter, files).ToArray()
    End Function

    ''' <summary>The files a content location holds.</summary>
    Private Shared Function GetContentFiles(location As ContentLocation) As MediaFile()
        Select Case location.Type
            Case ContentType.Music, ContentType.MusicExplorer
                Return Library.GetMusicFiles(GetActiveLibraryFilter(), True).ToArray()
            Case ContentType.Inbox, ContentType.AudioBooks, ContentType.Video, ContentType.Podcast, ContentType.Radio
                Return Library.GetFiles(ContentLocation.GetMediaCategory(location.Type), True).ToArray()
            Case ContentType.NowPlaying
                Return PlayManager.NowPlayingList.ToArray()
            Case ContentType.Bookmarks
                Return BookmarksManager.GetFiles().ToArray()
            Case ContentType.History
                Return PlayHistoryManager.GetFiles().ToArray()
            Case ContentType.ComputerFiles
                ' A computer or device folder shows its files; a located file shows the files of its folder.
                If Not location.Url.FolderPath.IsEmpty Then Return New FolderInfo(New ContentLocation(location.Type, location.Url.FolderPath, location.DeviceId), Nothing, FolderIcon.Folder).GetFiles(PanelConfiguration.Navigator.ShowSubFolderFiles).ToArray()
            Case ContentType.Playlist
                Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(location.Url)
                If playlist IsNot Nothing Then Return playlist.GetFiles().ToArray()
        End Select
        Return New MediaFile() {}
    End Function

    Private Shared Sub SetViewLayout(view As ContentView, groupBy As PictureFileGrouping)
        currentTab.ContentView = view
        currentTab.ArtworkPanelGroupBy(CInt(currentTab.ContentLocation.Type)) = groupBy
        LayoutConfiguration.DefaultView(CInt(currentTab.ContentLocation.Type)) = view
        LoadCurrentMediaPanel(LoadAction.SetView, FilterSource.None, Nothing, False)
    End Sub

    ''' <summary>The index into a tab's PanelsDisplayState (a Side, as the settings store it) for a panel of the window.</summary>
    Private Shared Function PanelSide(panelId As ApplicationPanelId) As Integer
        Select Case panelId
            Case ApplicationPanelId.LeftSidebar : Return Side.Left
            Case ApplicationPanelId.RightSidebar : Return Side.Right
            Case ApplicationPanelId.LeftMainPanel : Return Side.LeftMain
            Case ApplicationPanelId.RightMainPanel : Return Side.RightMain
            Case Else : Return Side.Centre
        End Select
    End Function

    Private Sub TogglePanel(panelId As ApplicationPanelId)
        Dim container As Panel = panels(CInt(panelId))
        If container Is Nothing Then Return
        container.Visible = Not container.Visible
        currentTab.PanelsDisplayState(PanelSide(panelId)) = If(container.Visible, PanelDisplayState.Show, PanelDisplayState.Hide)
    End Sub
#End Region

End Class
