Imports MusicBee.Media

''' <summary>
''' The members the rest of the program calls on the main window. They are shared: they act on
''' the one main window (mainWindow) and its current tab, and do nothing while no window exists.
''' </summary>
Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

#Region "Status bar"
    ''' <summary>The right-hand status text (progress of background tasks, results).</summary>
    Public Shared Property StatusActivityText As String
        Get
            Return statusActivityTextValue
        End Get
        Set(value As String)
            statusActivityTextValue = If(value, "")
            SetStatusLabelText(If(mainWindow Is Nothing, Nothing, mainWindow.statusActivityLabel), statusActivityTextValue)
        End Set
    End Property

    Public Shared Sub SetStatusActivityText(text As String)
        MusicBeeApplication.Invoke(New MethodInvoker(Sub() StatusActivityText = text))
    End Sub

    ''' <summary>The left-hand status text: the summary of the displayed files.</summary>
    Public Shared Sub SetStatusSummaryText(text As String)
        SetStatusLabelText(If(mainWindow Is Nothing, Nothing, mainWindow.statusSummaryLabel), text)
    End Sub

    ''' <summary>Background tasks report from their own threads; the label is set on the window's.</summary>
    Private Shared Sub SetStatusLabelText(label As ToolStripStatusLabel, text As String)
        If label Is Nothing Then Return
        If mainWindow.IsHandleCreated AndAlso mainWindow.InvokeRequired Then
            mainWindow.BeginInvoke(New MethodInvoker(Sub() label.Text = text))
        Else
            label.Text = text
        End If
    End Sub
#End Region

#Region "Files of the current tab"
    Public Shared Function GetFiles(mode As FileSelectMode) As ItemList(Of MediaFile)
        Dim files As ItemList(Of MediaFile) = Nothing
        Dim grid As IMediaFileGrid = Nothing
        Dim origin As ContentLocation
        If mainWindow Is Nothing OrElse Not mainWindow.TryGetFiles(mode, grid, origin, files) Then Return New ItemList(Of MediaFile)()
        Return files
    End Function

    Public Shared ReadOnly Property CurrentTabContentLocation As ContentLocation
        Get
            Return If(currentTab Is Nothing, ContentLocation.Empty, currentTab.ContentLocation)
        End Get
    End Property

    ''' <summary>
    ''' The playlist the current tab shows, as its List menu hands it to the playlist commands: a
    ''' StaticPlaylist for Now Playing, Nothing for content that is no playlist.
    ''' </summary>
    Public Shared ReadOnly Property CurrentTabPlaylist As PlaylistInfo
        Get
            If currentTab Is Nothing Then Return Nothing
            If currentTab.ContentLocation.Type = ContentType.NowPlaying Then Return New StaticPlaylist()
            Return TryCast(GetContentSourceFolder(currentTab.ContentLocation), PlaylistInfo)
        End Get
    End Property

    ''' <summary>Files for the preview of a template: the selection, or else the displayed files.</summary>
    Public Shared ReadOnly Property CurrentTabPreviewFiles As MediaFile()
        Get
            Return GetFiles(FileSelectMode.SelectedOrDisplayedFiles).ToArray()
        End Get
    End Property

    ''' <summary>The library filter the current tab applies to the music library, or Nothing.</summary>
    Public Shared Function GetActiveLibraryFilter() As SmartPlaylist
        If currentTab Is Nothing OrElse String.IsNullOrEmpty(currentTab.LibraryFilterName) Then Return Nothing
        Return LibraryFilterManager.GetFilterByName(currentTab.LibraryFilterName)
    End Function

    Public Shared Function GetActiveView() As ContentView
        Return currentTab.ContentView
    End Function

    Public Shared Sub OnSelectedFilesChanged(sender As Object)
        Dim grid = TryCast(sender, IMediaFileGrid)
        If grid Is Nothing OrElse currentTab Is Nothing OrElse sender IsNot currentTab.MainPanel Then Return
        Dim count As Integer = grid.GetSelectedFileCount()
        SetStatusSummaryText(If(count > 0, StringHelper.GetCountPrompt(ItemType.SelectedFile, count), StringHelper.GetCountPrompt(ItemType.File, currentTab.SourceFiles.Length)))
        ' The side panels set to show the selected tracks (track information, lyrics, artist
        ' biography) follow the selection.
        For Each container As Panel In panels.Where(Function(p) p IsNot Nothing)
            For Each sourcePanel As IConfigurableTrackSourcePanel In GetTrackSourcePanels(container)
                If sourcePanel.TrackDisplaySource = TrackDisplaySource.SelectedTracks Then sourcePanel.SetSelectedFiles(grid.GetSelectedFiles())
            Next
        Next
        ' An open tag editor window follows the selection (Save and Go to Next moves it).
        MusicBeeApplication.OnSelectedFilesChanged()
    End Sub

    Private Shared Iterator Function GetTrackSourcePanels(parent As Control) As IEnumerable(Of IConfigurableTrackSourcePanel)
        For Each child As Control In parent.Controls
            If TypeOf child Is IConfigurableTrackSourcePanel Then
                Yield DirectCast(child, IConfigurableTrackSourcePanel)
            Else
                For Each sourcePanel As IConfigurableTrackSourcePanel In GetTrackSourcePanels(child)
                    Yield sourcePanel
                Next
            End If
        Next
    End Function

    Public Shared Sub RefreshFiles(files As IList(Of MediaFile), updatedField As TagCode, libraryInvalidated As Boolean)
        If currentTab Is Nothing Then Return
        ' The side panels (playing tracks, track information, lyrics) and the player (its rating
        ' of the playing track) show the new tags too.
        If files IsNot Nothing AndAlso mainWindow IsNot Nothing Then
            MusicBeeApplication.Invoke(Sub()
                                           Dim currentFile As MediaFile = Player.CurrentMedia
                                           If currentFile IsNot Nothing AndAlso files.Any(Function(f) f.UniqueIdentifier = currentFile.UniqueIdentifier) Then mainWindow.playerControls.RefreshPlayerPanel()
                                           If mainWindow.playingTracksPanel IsNot Nothing Then mainWindow.playingTracksPanel.RefreshFiles(files, updatedField)
                                           For Each container As Panel In panels.Where(Function(p) p IsNot Nothing)
                                               For Each sourcePanel As IConfigurableTrackSourcePanel In GetTrackSourcePanels(container)
                                                   If TypeOf sourcePanel Is TrackInfoPanel Then DirectCast(sourcePanel, TrackInfoPanel).RefreshFiles(files, updatedField)
                                                   If TypeOf sourcePanel Is LyricsPanel Then DirectCast(sourcePanel, LyricsPanel).RefreshFiles(files, updatedField)
                                               Next
                                           Next
                                       End Sub)
        End If
        If libraryInvalidated Then
            LoadCurrentMediaPanel(LoadAction.RetrieveContent, FilterSource.None, Nothing, True)
        Else
            Dim grid = TryCast(currentTab.MainPanel, IMediaFileGrid)
            If grid IsNot Nothing Then grid.RefreshFiles(files, updatedField)
            ' The thumbnail browser lists the tab's values and pictures too.
            If thumbBrowser IsNot Nothing Then thumbBrowser.RefreshFiles(files, updatedField)
        End If
    End Sub

    Public Shared Sub ShuffleFiles(shuffle As Boolean)
        If currentTab Is Nothing Then Return
        ' A list view shuffles by its sort override, and restores its natural order by clearing it.
        If TypeOf currentTab.MainPanel Is MediaListView Then DirectCast(currentTab.MainPanel, MediaListView).ShuffleFiles(shuffle) : Return
        Dim files As New List(Of MediaFile)(currentTab.SourceFiles)
        If shuffle Then
            Dim random As New Random()
            For i As Integer = files.Count - 1 To 1 Step -1
                Dim j As Integer = random.Next(i + 1)
                Dim temp = files(i)
                files(i) = files(j)
                files(j) = temp
            Next
        End If
        currentTab.SourceFiles = files.ToArray()
        LoadMediaPanel(currentTab, LoadAction.SetView, FilterSource.None, Nothing, True, False)
    End Sub
#End Region

#Region "Notifications"
    ''' <summary>The files of a location changed: the tab showing it reads them again.</summary>
    Public Shared Sub OnNotifyContentInvalidated(location As ContentLocation)
        If currentTab Is Nothing Then Return
        If location.IsEmpty OrElse location.Type = currentTab.ContentLocation.Type Then
            LoadCurrentMediaPanel(LoadAction.RetrieveContent, FilterSource.None, Nothing, True)
        End If
    End Sub

    Public Shared Sub OnNotifyRedrawGridPanels()
        InvalidateMediaFilePanels(False)
    End Sub

    Public Shared Sub InvalidateMediaFilePanels(resetCache As Boolean)
        For Each tab As MainContentTab In tabs
            Dim panel = TryCast(tab.MainPanel, IMainMediaFilePanel)
            If panel IsNot Nothing Then panel.Invalidate(resetCache)
        Next
    End Sub

    Public Shared Sub RefreshPanels()
        InvalidateMediaFilePanels(True)
        If mainWindow IsNot Nothing Then mainWindow.Invalidate(True)
    End Sub

    ''' <summary>Pictures of the category were downloaded: the panels drop their cached artwork and redraw.</summary>
    Public Shared Sub RefreshArtwork(category As ArtworkDownloadCategory)
        If category <> ArtworkDownloadCategory.None Then RefreshPanels()
    End Sub

    Public Shared Sub OnNotifyPlaylistsAdded()
        UpdateNavigatorPlaylists()
    End Sub

    Public Shared Sub UpdateNavigatorPlaylists()
        If mainWindow Is Nothing OrElse mainWindow.navigator Is Nothing Then Return
        mainWindow.LoadNavigator()
    End Sub

    Public Shared Sub OnNotifyFilesRemoved(location As ContentLocation, files As IList(Of MediaFile), refresh As Boolean)
        If refresh Then OnNotifyContentInvalidated(location)
    End Sub

    Public Shared Sub OnNotifyFilesMoved(moveToLibrary As Boolean)
        OnNotifyContentInvalidated(If(moveToLibrary, New ContentLocation(ContentType.Music), ContentLocation.Empty))
    End Sub

    Public Shared Sub OnContentLocationMoved(fromFolder As FolderLocation, toFolder As FolderLocation)
        OnNotifyContentInvalidated(ContentLocation.Empty)
    End Sub

    Public Shared Sub OnNotifyPlayerSettingsChanged()
        If mainWindow IsNot Nothing AndAlso mainWindow.playerControls IsNot Nothing Then mainWindow.playerControls.Initialise()
    End Sub

    Public Shared Sub OnColumnAutoSizeChanged()
        InvalidateMediaFilePanels(False)
    End Sub

    ''' <summary>The panel layout changed in the preferences: the window is laid out again.</summary>
    Public Shared Sub OnPanelConfigurationChanged(resetTabs As Boolean)
        If mainWindow Is Nothing Then Return
        mainWindow.SuspendLayout()
        For i As Integer = 0 To panels.Length - 1
            If panels(i) IsNot Nothing Then
                mainWindow.Controls.Remove(panels(i))
                panels(i).Dispose()
                panels(i) = Nothing
            End If
        Next
        mainWindow.Controls.Remove(mainWindow.playerHost)
        mainWindow.playerControls.Dispose()
        mainWindow.Controls.Remove(mainWindow.statusBar)
        mainWindow.Controls.Remove(mainWindow.mainMenu)
        mainWindow.Controls.Remove(mainWindow.mainPanelHost)
        mainWindow.Controls.Remove(mainWindow.fullscreenCloseButton)
        mainWindow.CreatePanels()
        mainWindow.ResumeLayout(True)
        ' The player host keeps its size, so the new player controls take it here; the new
        ' thumbnail browser lists the current tab's values again.
        mainWindow.playerControls.SetBounds(mainWindow.playerHost.ClientRectangle)
        LoadCurrentMediaPanel(LoadAction.SetView, FilterSource.None, Nothing, True)
    End Sub

    Public Shared Sub UpdateConfiguration()
        For Each tab As MainContentTab In tabs
            Dim panel = TryCast(tab.MainPanel, Win32Control)
            If panel IsNot Nothing Then panel.UpdateConfiguration(True)
        Next
        If mainWindow IsNot Nothing Then mainWindow.statusBar.Visible = LayoutConfiguration.ShowStatusBar
    End Sub

    Public Shared Sub UpdateExpandedPanelConfiguration()
        If currentTab IsNot Nothing AndAlso TypeOf currentTab.MainPanel Is MediaArtworkPanel Then DirectCast(currentTab.MainPanel, MediaArtworkPanel).UpdateConfiguration(True)
    End Sub

    ''' <summary>Reloads the tabs that show view (or all tabs with a reset) after a layout change.</summary>
    Public Shared Sub ReloadContentTabs(view As ContentView, reset As Boolean)
        For Each tab As MainContentTab In tabs
            If reset OrElse tab.ContentView.Layout = view.Layout Then
                LoadMediaPanel(tab, LoadAction.SetView, FilterSource.None, Nothing, tab Is currentTab, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The podcast subscriptions changed: a podcasts tab reads them again and shows the most
    ''' recent episode of subscription (a new one) when given.
    ''' </summary>
    Public Shared Sub ReloadPodcastsPanel(subscription As Subscription)
        If currentTab Is Nothing OrElse currentTab.ContentLocation.Type <> ContentType.Podcast Then Return
        LoadCurrentMediaPanel(LoadAction.RetrieveContent, FilterSource.None, Nothing, True)
        If subscription IsNot Nothing AndAlso subscription.MostRecentEpisode IsNot Nothing Then
            DirectCast(currentTab.MainPanel, IMainMediaFilePanel).GotoFile(subscription.MostRecentEpisode)
        End If
    End Sub

    Public Shared Sub ReloadPlayingTracksPanel(reset As Boolean)
        If currentTab IsNot Nothing AndAlso currentTab.ContentLocation.Type = ContentType.NowPlaying Then LoadCurrentMediaPanel(LoadAction.RetrieveContent, FilterSource.None, Nothing, Not reset)
    End Sub

    ''' <summary>The library status check that runs at startup finished: the library tabs reload.</summary>
    Public Shared Sub StartupStatusCheckCompleted()
        MusicBeeApplication.Invoke(New MethodInvoker(Sub() OnNotifyContentInvalidated(New ContentLocation(ContentType.Music))))
    End Sub

    Public Shared Sub OpenLibrary(path As FolderLocation)
        Library.Close()
        Library.OpenLibrary(path)
        UpdateNavigatorPlaylists()
        OnNotifyContentInvalidated(ContentLocation.Empty)
    End Sub

    ''' <summary>The main window closes: the state of the tabs is kept for the next start.</summary>
    Public Shared Sub OnApplicationClosing()
        If currentTab IsNot Nothing Then currentTab.SaveContentState(True)
        If mainWindow IsNot Nothing AndAlso mainWindow.WindowState = FormWindowState.Normal Then PanelConfiguration.MainForm.NormalStateBounds = mainWindow.Bounds
        If mainWindow IsNot Nothing Then PanelConfiguration.MainForm.WindowState = mainWindow.WindowState
        ' Each open tab is kept as it is now (what it shows, its view, its search), hidden tabs after them.
        For Each tab As MainContentTab In tabs
            Array.Copy(tab.PanelsDisplayState, tab.Configuration.PanelsDisplayState, tab.PanelsDisplayState.Length)
            tab.Configuration.SearchTextFilterValue = If(tab Is currentTab AndAlso mainWindow IsNot Nothing, mainWindow.searchBox.Text, Nothing)
            tab.Configuration.ContentLocation = tab.ContentLocation
            tab.Configuration.View = tab.ContentView
            tab.Configuration.SearchQueryFilter = tab.CustomSearchFilter
        Next
        PanelConfiguration.MainForm.InitialTabs = tabs.Select(Function(t) t.Configuration).Concat(PanelConfiguration.MainForm.InitialTabs.Where(Function(c) c.TabHidden)).ToList()
        PanelConfiguration.MainForm.InitialTabIndex = Math.Max(0, tabs.IndexOf(currentTab))
    End Sub

    Public Shared Function SaveSettings() As Boolean
        OnApplicationClosing()
        Try
            Settings.UserConfiguration.SaveSettings()
            Return True
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            Return False
        End Try
    End Function

    Public Shared ReadOnly Property IsBackgroundTaskRunning As Boolean
        Get
            Return TaskManager.ActiveTask IsNot Nothing
        End Get
    End Property
#End Region

#Region "Navigation"
    Public Shared Sub GoBack(allowParent As Boolean)
        If currentTab Is Nothing Then Return
        If currentTab.IsDrillDownOfMainContent AndAlso allowParent Then
            ' The artwork panel's grouping from before the drill-down comes back with its location.
            currentTab.ArtworkPanelGroupBy(CInt(currentTab.ParentContentLocation.Type)) = currentTab.ArtworkPanelParentGroupBy
            LoadCurrentTab(currentTab.ParentContentLocation, False, LoadAction.RetrieveContent, Nothing, False, Nothing, Nothing, True)
        ElseIf currentTab.HistoryIndex >= 0 Then
            ' The location left from the end of the history is kept there for Go Forward.
            If currentTab.HistoryIndex = currentTab.History.Count - 1 Then currentTab.History.Add(currentTab.ContentLocation)
            Dim location As ContentLocation = currentTab.History(currentTab.HistoryIndex)
            currentTab.HistoryIndex -= 1
            LoadCurrentTab(location, False, LoadAction.RetrieveContent, Nothing, False, Nothing, Nothing, True)
        End If
    End Sub

    Public Shared Sub GoForward()
        If currentTab Is Nothing OrElse currentTab.HistoryIndex + 2 > currentTab.History.Count - 1 Then Return
        currentTab.HistoryIndex += 1
        LoadCurrentTab(currentTab.History(currentTab.HistoryIndex + 1), False, LoadAction.RetrieveContent, Nothing, False, Nothing, Nothing, True)
    End Sub

    Public Shared Sub ShowDefaultView()
        If currentTab Is Nothing Then Return
        LoadCurrentTab(currentTab.ContentLocation, False, LoadAction.RetrieveContent, currentTab.SavedState, False, currentTab.ContentView, Nothing, False)
    End Sub

    Public Shared Sub GotoPlayingTrack()
        Dim panel = TryCast(currentTab.MainPanel, IMainMediaFilePanel)
        If panel IsNot Nothing Then panel.GotoPlayingTrack()
    End Sub

    Public Shared Sub LocateFileInLibrary(file As MediaFile)
        If file Is Nothing Then Return
        If currentTab.ContentLocation.Type <> ContentType.Music OrElse currentTab.CustomSearchFilter IsNot Nothing Then
            currentTab.CustomSearchFilter = Nothing
            LoadCurrentTab(New ContentLocation(ContentType.Music), False, LoadAction.RetrieveContent, Nothing, True, Nothing, Nothing, True)
        End If
        DirectCast(currentTab.MainPanel, IMainMediaFilePanel).GotoFile(file)
    End Sub

    ''' <summary>Shows the artist's page: the music explorer for artist, in the current tab.</summary>
    Public Shared Sub OpenArtistPage(artist As String)
        If currentTab Is Nothing OrElse String.IsNullOrEmpty(artist) Then Return
        LoadCurrentTab(New ContentLocation(ContentType.MusicExplorer, New Url(artist)), False, LoadAction.RetrieveContent, Nothing, True, Nothing, Nothing, True)
    End Sub

    Public Shared Sub LocateNowPlayingInLibrary()
        LocateFileInLibrary(Player.CurrentMedia)
    End Sub

    ''' <summary>Shows the list the playing track was started from (its playlist or the now playing list).</summary>
    Public Shared Sub LocateNowPlayingAtSource()
        If Player.CurrentMedia Is Nothing Then Return
        Dim source As ContentLocation = PlayManager.PlaylistOrigin
        If source.IsEmpty Then source = New ContentLocation(ContentType.NowPlaying)
        LoadCurrentTab(source, False, LoadAction.RetrieveContent, Nothing, True, Nothing, Nothing, True)
        DirectCast(currentTab.MainPanel, IMainMediaFilePanel).GotoFile(Player.CurrentMedia)
    End Sub

    ''' <summary>Shows the folder of file in the computer node, with file selected.</summary>
    Public Shared Sub LocateInComputerNode(file As MediaFile)
        If file Is Nothing Then Return
        LoadCurrentTab(New ContentLocation(ContentType.ComputerFiles, file.Url), False, LoadAction.RetrieveContent, Nothing, True, Nothing, Nothing, True)
        DirectCast(currentTab.MainPanel, IMainMediaFilePanel).GotoFile(file)
    End Sub

    Public Shared Property ActiveTreeNode As Controls.Tree.TreeNode
        Get
            Return activeTreeNodeValue
        End Get
        Set(value As Controls.Tree.TreeNode)
            activeTreeNodeValue = value
        End Set
    End Property

    ''' <summary>
    ''' A plugin's node in the navigator, under the node named treePath (a new root node when none
    ''' has that name); its Tag holds the handlers. Selecting the node calls openHandler; removing
    ''' it calls closeHandler. It stays when the navigator is loaded again (LoadNavigator).
    ''' </summary>
    Public Shared Function AddPluginTreeNode(treePath As String, nodeName As String, icon As Bitmap, openHandler As EventHandler, closeHandler As EventHandler) As Controls.Tree.TreeNode
        If mainWindow Is Nothing OrElse mainWindow.navigator Is Nothing Then Return Nothing
        Dim nodeData As New Controls.TreeNodeData(nodeName, New EventHandler() {openHandler, closeHandler}, icon)
        Dim node As Controls.Tree.TreeNode = Nothing
        MusicBeeApplication.Invoke(Sub()
                                       node = AddNavigatorNode(mainWindow.navigator.Tree, treePath, nodeData)
                                       pluginTreeNodes(node) = Tuple.Create(treePath, nodeData)
                                       mainWindow.navigator.SetScrollBarMetrics()
                                       mainWindow.navigator.Invalidate()
                                   End Sub)
        Return node
    End Function

    Private Shared Function AddNavigatorNode(tree As Controls.Tree, treePath As String, nodeData As Controls.TreeNodeData) As Controls.Tree.TreeNode
        Dim parentNode As Controls.Tree.TreeNode = Nothing
        Dim ordinalIndex As Integer
        If String.IsNullOrEmpty(treePath) OrElse Not tree.Find(treePath, True, parentNode, ordinalIndex) Then parentNode = tree.Root
        Return parentNode.AddNode(nodeData.Text, nodeData.Tag, nodeData.Image)
    End Function

    Public Shared Sub RemovePluginTreeNode(node As Controls.Tree.TreeNode)
        If node Is Nothing OrElse Not pluginTreeNodes.Remove(node) Then Return
        Dim handlers As EventHandler() = DirectCast(node.Tag, EventHandler())
        If handlers(1) IsNot Nothing Then handlers(1).Invoke(node, EventArgs.Empty)
        If activeTreeNodeValue Is node Then activeTreeNodeValue = Nothing : ShowDefaultView()
        node.Remove()
    End Sub

    ''' <summary>The area a plugin's view for the application window covers: the window's client area less the main menu bar, but where the shown window hides the menu.</summary>
    Public Shared ReadOnly Property CustomViewClientRectangle As Rectangle
        Get
            If mainWindow Is Nothing Then Return Rectangle.Empty
            If Not mainWindow.mainMenu.Visible AndAlso mainWindow.Visible Then Return mainWindow.ClientRectangle
            Return New Rectangle(0, If(mainWindow.mainMenu.Dock = DockStyle.Top, mainWindow.mainMenu.Bottom, 0), mainWindow.ClientSize.Width, mainWindow.ClientSize.Height - mainWindow.mainMenu.Height)
        End Get
    End Property

    ''' <summary>Shows a plugin's view: the plugin opens it (its ShowView).</summary>
    Public Shared Sub ShowPluginView(pluginId As Integer, viewName As String, state As Integer)
        For Each plugin As Plugin In PluginManager.ActivePlugins
            If plugin.Id = pluginId Then plugin.ShowView(viewName, state)
        Next
    End Sub

    ''' <summary>
    ''' A plugin panel takes the whole window: the menu, the sidebars, the player and the status
    ''' bar are hidden and a close button calls closeHandler.
    ''' </summary>
    Public Shared Sub SetPanelFullscreen(fullscreen As Boolean, closeHandler As EventHandler)
        If mainWindow Is Nothing Then Return
        mainWindow.SuspendLayout()
        mainWindow.mainMenu.Visible = Not fullscreen
        mainWindow.statusBar.Visible = Not fullscreen AndAlso LayoutConfiguration.ShowStatusBar
        mainWindow.playerHost.Visible = Not fullscreen
        For Each container As Panel In panels
            If container IsNot Nothing Then container.Visible = Not fullscreen
        Next
        RemoveHandler mainWindow.fullscreenCloseButton.Click, closeHandler
        If fullscreen Then AddHandler mainWindow.fullscreenCloseButton.Click, closeHandler
        mainWindow.fullscreenCloseButton.Location = New Point(mainWindow.ClientSize.Width - mainWindow.fullscreenCloseButton.Width - Display.DpiScaledPx(4), Display.DpiScaledPx(4))
        mainWindow.fullscreenCloseButton.Visible = fullscreen
        If fullscreen Then mainWindow.fullscreenCloseButton.BringToFront()
        mainWindow.ResumeLayout(True)
    End Sub

    Public Shared Property VisualiserState As VisualiserMode
        Get
            Return visualiserStateValue
        End Get
        Set(value As VisualiserMode)
            Dim wasFullscreen As Boolean = (visualiserStateValue = VisualiserMode.Fullscreen)
            visualiserStateValue = value
            Player.CaptureFftData = (value <> VisualiserMode.Off)
            ShowVisualiser(value, wasFullscreen)
        End Set
    End Property

    Private Shared visualiserControl As VisualiserHost

    ''' <summary>
    ''' The built-in spectrum shows while the mode is Normal, docked as a separate tab over the
    ''' main panel (VisualiserPanel.NormalDock), or Fullscreen, where the window's other parts are
    ''' hidden as for a full-screen panel and its close button goes back to Normal.
    ''' </summary>
    Private Shared Sub ShowVisualiser(mode As VisualiserMode, wasFullscreen As Boolean)
        If mainWindow Is Nothing Then Return
        If visualiserControl Is Nothing Then
            visualiserControl = New VisualiserHost With {.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, .Visible = False}
            mainWindow.mainPanelHost.Controls.Add(visualiserControl)
        End If
        Dim fullscreen As Boolean = (mode = VisualiserMode.Fullscreen)
        If fullscreen <> wasFullscreen Then SetPanelFullscreen(fullscreen, AddressOf visualiserCloseButton_Click)
        ' It covers the main panel whole, whatever the panel's docked parts.
        visualiserControl.Bounds = mainWindow.mainPanelHost.ClientRectangle
        visualiserControl.Visible = fullscreen OrElse mode = VisualiserMode.Normal
        If visualiserControl.Visible Then visualiserControl.BringToFront()
    End Sub

    Private Shared Sub visualiserCloseButton_Click(sender As Object, e As EventArgs)
        VisualiserState = VisualiserMode.Normal
    End Sub

    ''' <summary>The control that shows the spectrum renderer over its whole area.</summary>
    Private NotInheritable Class VisualiserHost
        Inherits Control

        Private ReadOnly renderer As SpectrumVisualiserRenderer

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
            ' The bars take the parent's fore colour.
            ForeColor = CurrentTheme.Colors.FileListContent.Default.ForeColor
            renderer = New SpectrumVisualiserRenderer(Me) With {.SpectrumType = PanelConfiguration.SpectrumVisualiserPanel.SpectrumType, .BackgroundColors = CurrentTheme.Colors.FileListContent.Default}
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            renderer.Bounds = ClientRectangle
            renderer.SetFillBackground()
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            renderer.Visible = Visible
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            renderer.OnPaint(e.Graphics)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then renderer.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' The visualisers in the Plugins folder: Sonique (*.svp) and WinAmp (vis_*.dll) plugins. The
    ''' file name is the id that the visualiser settings keep.
    ''' </summary>
    Public Shared Function GetVisualiserPlugins() As List(Of VisualPlugin)
        Dim plugins As New List(Of VisualPlugin)
        Dim folder As String = IO.Path.Combine(EnvironmentSettings.StartupPath, "Plugins")
        If Not IO.Directory.Exists(folder) Then Return plugins
        For Each pattern As String In {"*.svp", "vis_*.dll"}
            For Each path As String In IO.Directory.GetFiles(folder, pattern)
                plugins.Add(New VisualPlugin With {.Id = IO.Path.GetFileName(path), .Name = IO.Path.GetFileNameWithoutExtension(path)})
            Next
        Next
        Return plugins
    End Function
#End Region

#Region "Panels"
    Public Shared Property CurrentPanelState(panelId As ApplicationPanelId) As PanelDisplayState
        Get
            Return currentTab.PanelsDisplayState(PanelSide(panelId))
        End Get
        Set(value As PanelDisplayState)
            currentTab.PanelsDisplayState(PanelSide(panelId)) = value
            Dim container As Panel = panels(CInt(panelId))
            If container IsNot Nothing Then container.Visible = (value = PanelDisplayState.Show)
        End Set
    End Property

    Public Shared Function IsPanelHidden(panelId As ApplicationPanelId) As Boolean
        Dim container As Panel = panels(CInt(panelId))
        Return container Is Nothing OrElse Not container.Visible
    End Function

    Public Shared Function GetHeaderBarVisible(classId As ControlClassId) As Boolean
        Return Not PanelConfiguration.MainForm.HideHeaderBar
    End Function

    Public Shared Sub SetHeaderBarVisibility(parentControl As Control, visible As Boolean)
        PanelConfiguration.MainForm.HideHeaderBar = Not visible
        Dim musicBeeControl = TryCast(parentControl, Win32Control)
        If musicBeeControl IsNot Nothing Then musicBeeControl.UpdateConfiguration()
    End Sub

    ''' <summary>True when the point (in window coordinates) is at the hidden left sidebar's edge.</summary>
    Public Shared Function IsLeftSideBarHotspot(p As Point) As Boolean
        Return IsPanelHidden(ApplicationPanelId.LeftSidebar) AndAlso panels(CInt(ApplicationPanelId.LeftSidebar)) IsNot Nothing AndAlso p.X >= 0 AndAlso p.X < Display.DpiScaledPx(8)
    End Function

    Public Shared Function IsRightSideBarHotspot(p As Point) As Boolean
        Return IsPanelHidden(ApplicationPanelId.RightSidebar) AndAlso panels(CInt(ApplicationPanelId.RightSidebar)) IsNot Nothing AndAlso mainWindow IsNot Nothing AndAlso p.X <= mainWindow.ClientSize.Width AndAlso p.X > mainWindow.ClientSize.Width - Display.DpiScaledPx(8)
    End Function

    ''' <summary>Shows a hidden sidebar over the main panel until CloseSidePanelPopup.</summary>
    Public Shared Sub ShowSidePanelPopup(autoClose As Boolean, dock As WindowDock)
        Dim panelId As ApplicationPanelId = If(dock = WindowDock.RightSidebar, ApplicationPanelId.RightSidebar, ApplicationPanelId.LeftSidebar)
        Dim container As Panel = panels(CInt(panelId))
        If container Is Nothing OrElse container.Visible Then Return
        CloseSidePanelPopup()
        container.Visible = True
        container.BringToFront()
        sidePanelPopup = container
    End Sub

    Public Shared Sub CloseSidePanelPopup()
        If sidePanelPopup Is Nothing Then Return
        sidePanelPopup.Visible = False
        sidePanelPopup = Nothing
    End Sub

    Public Shared Function IsSidePanelPopupOpen() As Boolean
        Return sidePanelPopup IsNot Nothing
    End Function

    Public Shared ReadOnly Property IsPlaylistManagerVisible As Boolean
        Get
            Return currentTab IsNot Nothing AndAlso currentTab.PlaylistManager IsNot Nothing AndAlso currentTab.PlaylistManager.Visible
        End Get
    End Property

    ''' <summary>True while the main panel is covered by another view (the embedded tag editor).</summary>
    Public Shared ReadOnly Property IsMainPanelCovered As Boolean
        Get
            Return mainWindow Is Nothing OrElse (mainWindow.tagEditorPanel IsNot Nothing AndAlso mainWindow.tagEditorPanel.Visible)
        End Get
    End Property

    Public Shared Function OpenPanelLayoutEditor(owner As Form) As DialogResult
        Using layoutEditor As New PanelLayoutEditor(MusicBeeApplication.DefaultWindowLocation, -1, currentTab.ContentView, False)
            Dim result As DialogResult = layoutEditor.ShowDialog(owner)
            If result = DialogResult.OK Then ReloadContentTabs(currentTab.ContentView, False)
            Return result
        End Using
    End Function

    Public Shared Sub SetLyricsEnlargedFont(enlarge As Boolean)
        lyricsEnlargedFont = enlarge
        For Each container As Panel In panels.Where(Function(p) p IsNot Nothing)
            For Each lyricsPanel As LyricsPanel In GetTrackSourcePanels(container).OfType(Of LyricsPanel)()
                lyricsPanel.SetEnlargedFont(enlarge)
            Next
        Next
        RefreshPanels()
    End Sub
#End Region

#Region "Tag editor in the main panel"
    Public Shared ReadOnly Property IsTagEditorVisible As Boolean
        Get
            Return mainWindow IsNot Nothing AndAlso mainWindow.tagEditorPanel IsNot Nothing AndAlso mainWindow.tagEditorPanel.Visible
        End Get
    End Property

    ''' <summary>Shows files in the tag editor docked over the main panel; Nothing closes it.</summary>
    Public Shared Sub EditFiles(files As IList(Of MediaFile))
        If mainWindow Is Nothing Then Return
        If files Is Nothing OrElse files.Count = 0 Then
            If mainWindow.tagEditorPanel IsNot Nothing Then mainWindow.tagEditorPanel.Visible = False
            Return
        End If
        If mainWindow.tagEditorPanel Is Nothing Then
            mainWindow.tagEditorPanel = New TagEditorPanel(WindowDock.ContentPane) With {.Dock = DockStyle.Fill}
            mainWindow.mainPanelHost.Controls.Add(mainWindow.tagEditorPanel)
            mainWindow.tagEditorPanel.CompleteInitialisation()
        End If
        mainWindow.tagEditorPanel.Load(files, True)
        mainWindow.tagEditorPanel.Visible = True
        mainWindow.tagEditorPanel.BringToFront()
    End Sub

    Public Shared Sub EditSave(gotoNext As Boolean)
        If Not IsTagEditorVisible Then Return
        If mainWindow.tagEditorPanel.PrepareForSave() Then mainWindow.tagEditorPanel.Save(True, True)
        If gotoNext Then
            Dim grid = TryCast(currentTab.MainPanel, IMediaFileGrid)
            If grid IsNot Nothing AndAlso grid.GotoNextFile(1) Then EditFiles(grid.GetSelectedFilesForEditing())
        End If
    End Sub

    Public Shared Function SaveTagEditorFileIfDirty(forceSave As Boolean) As DialogResult
        If mainWindow Is Nothing OrElse mainWindow.tagEditorPanel Is Nothing Then Return DialogResult.No
        Return mainWindow.tagEditorPanel.SaveWithPrompt(forceSave)
    End Function

    ''' <summary>Edit on a control that is no file list: the embedded tag editor's field, if any.</summary>
    Public Shared Sub EditClickedControl(control As Control)
        If IsTagEditorVisible AndAlso control IsNot Nothing Then control.Focus()
    End Sub
#End Region

#Region "Playlists and sending files"
    ''' <summary>
    ''' Creates a playlist of format in folder (the playlists root when Nothing) holding files,
    ''' and shows it when show is set.
    ''' </summary>
    Public Shared Function CreateNewPlaylist(format As PlaylistFormat, folder As Object, files As IList(Of MediaFile), show As Boolean) As PlaylistInfo
        Dim rootFolder As FolderLocation = If(TypeOf folder Is FolderLocation, DirectCast(folder, FolderLocation), Library.Playlists.RootFolderPath)
        Dim name As String = Localisation.GetTranslation("Main.msg.NePl", "New Playlist")
        Dim extension As String
        Select Case format
            Case PlaylistFormat.Smart : extension = ".xautopf"
            Case PlaylistFormat.Radio : extension = ".xradiopf"
            Case Else : extension = Library.Playlists.LibraryFilenameExtension
        End Select
        Dim url As Url = FileLocation.BuildUrl(rootFolder, name & extension)
        Dim n As Integer = 1
        While Library.Playlists.PlaylistExists(url)
            n += 1
            url = FileLocation.BuildUrl(rootFolder, name & " (" & n & ")" & extension)
        End While
        ' Created with its file, so the library lists it at once. An auto-playlist is created with
        ' its rules (the music library, no conditions) and opens in the rules editor.
        Dim playlist As PlaylistInfo
        If format = PlaylistFormat.Smart Then
            playlist = New SmartPlaylist(rootFolder, url.FilenameWithoutExtension)
        ElseIf format = PlaylistFormat.Radio Then
            playlist = New RadioPlaylist(rootFolder, url.FilenameWithoutExtension)
        Else
            playlist = New PlaylistInfo(url, True, format)
        End If
        If files IsNot Nothing AndAlso files.Count > 0 Then
            playlist.AddFiles(files)
            playlist.Save()
        End If
        UpdateNavigatorPlaylists()
        If show Then
            currentTab.CustomSearchFilter = Nothing
            LoadCurrentTab(playlist.ContentLocation, False, LoadAction.RetrieveContent, Nothing, True, Nothing, Nothing, True)
        End If
        If show AndAlso (format = PlaylistFormat.Smart OrElse format = PlaylistFormat.Radio) Then EditSelectedPlaylist()
        Return playlist
    End Function

    Public Shared Sub CreateNewPlaylistInTab()
        Dim playlist As PlaylistInfo = CreateNewPlaylist(Library.Playlists.Format, Nothing, Nothing, False)
        Dim tab As New MainContentTab(New InitialTabConfiguration With {.ContentLocation = playlist.ContentLocation, .View = LayoutConfiguration.DefaultView(CInt(ContentType.Playlist))})
        tabs.Add(tab)
        SelectTab(tab)
    End Sub

    Public Shared Sub CreateNewPlaylistFolder()
        Library.Playlists.CreateFolder(Library.Playlists.RootFolderPath)
        UpdateNavigatorPlaylists()
    End Sub

    Public Shared Sub CreateNewMusicFolder()
        Using dialog As New FolderBrowserDialog()
            If dialog.ShowDialog(mainWindow) <> DialogResult.OK Then Return
            Dim folders As New List(Of FolderLocation) From {New FolderLocation(dialog.SelectedPath)}
            Library.ScanNewLibraryFolders(folders, Nothing)
        End Using
    End Sub

    Public Shared Sub EditSelectedPlaylist()
        If currentTab.ContentLocation.Type <> ContentType.Playlist Then Return
        Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(currentTab.ContentLocation.Url)
        If playlist Is Nothing Then Return
        ' An auto-playlist is edited by its rules; on OK it is saved (and renamed) and shown again.
        Dim autoPlaylist As SmartPlaylist = TryCast(playlist, SmartPlaylist)
        If autoPlaylist IsNot Nothing Then
            Using editor As New SmartPlaylistEditor(MusicBeeApplication.DefaultWindowLocation)
                editor.Load(autoPlaylist)
                If editor.ShowDialog(mainWindow) = DialogResult.OK Then
                    UpdateNavigatorPlaylists()
                    LoadCurrentTab(autoPlaylist.ContentLocation, False, LoadAction.RetrieveContent, Nothing, False, Nothing, Nothing, True)
                End If
            End Using
            Return
        End If
        ' A radio playlist is edited by its mix criteria in the same way.
        Dim mixPlaylist As RadioPlaylist = TryCast(playlist, RadioPlaylist)
        If mixPlaylist IsNot Nothing Then
            Using editor As New RadioPlaylistEditor(MusicBeeApplication.DefaultWindowLocation)
                editor.Load(mixPlaylist)
                If editor.ShowDialog(mainWindow) = DialogResult.OK Then
                    UpdateNavigatorPlaylists()
                    LoadCurrentTab(mixPlaylist.ContentLocation, False, LoadAction.RetrieveContent, Nothing, False, Nothing, Nothing, True)
                End If
            End Using
            Return
        End If
        Using editor As New PlaylistEditor(MusicBeeApplication.DefaultWindowLocation)
            editor.Load(playlist, currentTab.ContentView, currentTab.ContentLocation.Type)
            If editor.ShowDialog(mainWindow) = DialogResult.OK Then
                UpdateNavigatorPlaylists()
                OnNotifyContentInvalidated(currentTab.ContentLocation)
            End If
        End Using
    End Sub

    ''' <summary>Puts the files in a new playlist named name (asked for when Nothing), or exports them.</summary>
    Public Shared Sub SendSelectedFilesToNewPlaylist(name As String, files As IList(Of MediaFile), export As Boolean)
        If files Is Nothing OrElse files.Count = 0 Then Return
        If export Then
            Using dialog As New SaveFileDialog With {.FileName = name, .Filter = "M3U|*.m3u"}
                If dialog.ShowDialog(mainWindow) <> DialogResult.OK Then Return
                Dim playlist As New PlaylistInfo(New Url(Win32.NativeIO.FromSystemPath(dialog.FileName)), PlaylistFormat.M3u, True)
                playlist.Save(New List(Of MediaFile)(files))
            End Using
        Else
            CreateNewPlaylist(Library.Playlists.Format, Nothing, files, False)
        End If
    End Sub

    Public Shared Sub SendFilesToPlaylist(location As ContentLocation, files As IList(Of MediaFile), insertBefore As Object)
        If files Is Nothing OrElse files.Count = 0 Then Return
        Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(location.Url)
        If playlist Is Nothing Then Return
        playlist.AddFiles(files)
        playlist.Save()
        StatusActivityText = StringHelper.GetFilesUpdatedCount(files.Count)
        OnNotifyContentInvalidated(location)
    End Sub

    Public Shared Sub SendSelectedFilesToActivePlaylist(files As IList(Of MediaFile))
        If currentTab.ContentLocation.Type = ContentType.Playlist Then SendFilesToPlaylist(currentTab.ContentLocation, files, Nothing)
    End Sub

    Public Shared Sub SendSelectedFilesToActiveDevice(files As IList(Of MediaFile))
        If StorageManager.ActiveDevices.Count > 0 Then SynchroniseFilesToDevice(StorageManager.ActiveDevices(0), files)
    End Sub

    Public Shared Sub SynchroniseFilesToDevice(device As Storage, files As IList(Of MediaFile))
        If device Is Nothing OrElse files Is Nothing Then Return
        TransferFileDialog.SynchroniseFiles(files, device, Nothing, Nothing)
    End Sub

    Public Shared Sub SynchroniseToDevice(device As Storage, selectedPlaylistOnly As Boolean)
        If selectedPlaylistOnly AndAlso currentTab.ContentLocation.Type = ContentType.Playlist Then
            TransferFileDialog.SynchronisePlaylist(Library.Playlists.GetPlaylist(currentTab.ContentLocation.Url), device, Nothing, Nothing)
        Else
            TransferFileDialog.Synchronise(device, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>Moves (or copies) files into the library category of location.</summary>
    Public Shared Sub SendFilesTo(location As ContentLocation, files As IList(Of MediaFile), copy As Boolean)
        If files Is Nothing Then Return
        Dim category As MediaCategory = ContentLocation.GetMediaCategory(location.Type)
        For Each file As MediaFile In files
            FileManager.MoveToLibrary(category, file, copy)
        Next
        StatusActivityText = StringHelper.GetFilesUpdatedCount(files.Count)
        OnNotifyContentInvalidated(ContentLocation.Empty)
    End Sub

    ''' <summary>Moves or copies the files to a folder the user picks.</summary>
    Public Shared Sub SendFilesToFolder(files As IList(Of MediaFile), copy As Boolean)
        Using dialog As New FolderBrowserDialog()
            If dialog.ShowDialog(mainWindow) <> DialogResult.OK Then Return
            SendFilesToFolder(New FolderLocation(dialog.SelectedPath), files, copy)
        End Using
    End Sub

    ''' <summary>Moves or copies the files to the folder of target (a folder of the computer node).</summary>
    Public Shared Sub SendFilesToFolder(target As ContentLocation, files As IList(Of MediaFile), copy As Boolean)
        SendFilesToFolder(New FolderLocation(target.Url), files, copy)
    End Sub

    Private Shared Sub SendFilesToFolder(folder As FolderLocation, files As IList(Of MediaFile), copy As Boolean)
        If files Is Nothing Then Return
        For Each file As MediaFile In files
            Dim target As Url = FileLocation.BuildUrl(folder, file.Url.Filename)
            If copy Then FileManager.CopyFile(file, target) Else FileManager.MoveFile(file, target)
        Next
        StatusActivityText = StringHelper.GetFilesUpdatedCount(files.Count)
        OnNotifyContentInvalidated(ContentLocation.Empty)
    End Sub

    ''' <summary>
    ''' Replaces one file by another: the selected file replaces a file the user picks
    ''' (selectTarget), or a picked file replaces the selected one. The replaced file's tags and
    ''' library entry go to the replacement.
    ''' </summary>
    Public Shared Sub ReplaceInFolder(files As IList(Of MediaFile), selectTarget As Boolean)
        If files Is Nothing OrElse files.Count <> 1 Then Return
        Using dialog As New OpenFileDialog()
            If dialog.ShowDialog(mainWindow) <> DialogResult.OK Then Return
            If selectTarget Then
                Dim target As MediaFile = FileManager.GetFile(New Url(Win32.NativeIO.FromSystemPath(dialog.FileName)))
                If target IsNot Nothing Then FileManager.MergeFile(target, files(0).Url)
            Else
                FileManager.MergeFile(files(0), New Url(Win32.NativeIO.FromSystemPath(dialog.FileName)))
            End If
        End Using
        OnNotifyContentInvalidated(ContentLocation.Empty)
    End Sub

    ''' <summary>
    ''' Removes files from location: from a playlist or the now playing list they are taken out
    ''' of the list, from the library they are removed (and deleted when forcePermanentDelete, after
    ''' a confirmation when the user asked for one).
    ''' </summary>
    Public Shared Sub RemoveSelectedFiles(location As ContentLocation, files As IList(Of MediaFile), forcePermanentDelete As Boolean)
        If files Is Nothing OrElse files.Count = 0 Then Return
        ' Preferences > General: "confirm permanent file deletion (using SHIFT delete)".
        If forcePermanentDelete AndAlso GuiSettings.ConfirmationOptions.PromptPermanentDelete AndAlso MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Main.msg.Pdtsf", "Permanently delete the selected files from the computer?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then Return
        Select Case location.Type
            Case ContentType.Playlist
                Dim playlist As PlaylistInfo = Library.Playlists.GetPlaylist(location.Url)
                If playlist IsNot Nothing Then
                    playlist.RemoveFiles(files.ToArray())
                    playlist.Save()
                End If
            Case ContentType.NowPlaying
                ' The files go off the now playing list; a forced permanent delete (Shift) deletes them too.
                ' When the playing track went, playback moves on as the Now Playing panel's Delete does.
                If PlayManager.RemoveFiles(files) AndAlso PlayManager.NowPlayingListCount > 0 AndAlso Player.PlayHasStarted Then
                    If PlayManager.IsAnyFollowingSongs Then PlayManager.PlayNextTrack() Else PlayManager.Stop(-1)
                End If
                If forcePermanentDelete Then
                    For Each file As MediaFile In files
                        FileManager.DeleteFile(file)
                    Next
                End If
            Case Else
                For Each file As MediaFile In files
                    If forcePermanentDelete Then FileManager.DeleteFile(file) Else FileManager.RemoveLink(file)
                Next
        End Select
        ' A permanent delete takes the files out of the library too: the view shown reloads whatever its location.
        OnNotifyFilesRemoved(If(forcePermanentDelete, ContentLocation.Empty, location), files, True)
    End Sub
#End Region

End Class
