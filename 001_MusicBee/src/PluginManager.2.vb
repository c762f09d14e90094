' Manages the add-on DLLs. On a background task it loads the add-ons that the saved state marks
' enabled, discovers new mb_*.dll files in each Plugins folder, and keeps every known add-on,
' loaded or not, in allPlugins. Only running add-ons go into ActivePlugins, and that array is
' always replaced whole rather than edited in place, so a loop over it works on a fixed snapshot.
' The shared constructor routes lyrics, release and artwork lookups to the first active add-on
' that answers. Startup callbacks fill startedPlugins, which the name lookups depend on. Menu
' items registered by path are kept in one flat list and gathered into menus when they are asked
' for.
Imports System.IO
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Media.WebServices
Imports MusicBee.Settings

Friend Class PluginManager

    ''' <summary>
    ''' Starts empty, so notifications and queries do nothing until Initialise publishes the loaded
    ''' set. Enable and Unload each build a new array rather than changing this one.
    ''' </summary>
    Public Shared ActivePlugins As Plugin() = {}
    Public Shared UninstallOnRestart As New List(Of String)
    Public Shared DisablePlayNotification As Boolean = False
    Public Shared UpnpOutputPlugin As Plugin = Nothing
    Public Shared VideoPlayerPlugin As Plugin = Nothing
    Public Shared WebBrowserPlugin As Plugin = Nothing
    ''' <summary>
    ''' Keys are matched ignoring case.
    ''' </summary>
    Public Shared ReadOnly CustomFunctions As New Dictionary(Of String, PluginCustomFunctionInfo)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Set by ShowApplicationPanel and cleared by applicationPanel_ParentChanged once the shown
    ''' panel leaves the main window.
    ''' </summary>
    Public Shared MainWindowCovered As Boolean
    Public Shared PluginApplicationPanel As Control
    ''' <summary>
    ''' Initialise locks this dictionary while it publishes ActivePlugins and replays
    ''' OnDockablePanelCreated for each panel already here, so panels registered before loading
    ''' finished still get bound to their add-on.
    ''' </summary>
    Public Shared ReadOnly DockablePanels As New Dictionary(Of Integer, PluginDrawingPanel)
    Public Shared ReadOnly PluginPanels As New List(Of PluginPanelInfo)
    ''' <summary>
    ''' Its lock also guards menuItems and lastMenuItem, which have no lock of their own.
    ''' </summary>
    Public Shared ReadOnly RegisteredCommands As New List(Of KeyValuePair(Of String, EventHandler))
    ''' <summary>
    ''' Flat list of (full menu path, item) pairs in registration order. Items that
    ''' AddPluginMenuItem nests under an existing path are not stored here.
    ''' </summary>
    Private Shared ReadOnly menuItems As New List(Of KeyValuePair(Of String, ToolStripItem))
    ''' <summary>
    ''' Passes the item made by AddPluginMenuItem back to AddMenuAndCommand. It is only meaningful
    ''' inside the RegisteredCommands lock.
    ''' </summary>
    Private Shared lastMenuItem As ToolStripItem
    ''' <summary>
    ''' Every known add-on: running, disabled or failed to load. Initialise sorts it by name.
    ''' </summary>
    Private Shared allPlugins As New List(Of Plugin)
    Private Shared startedPluginsLock As New Object
    ''' <summary>
    ''' Add-ons whose startup callback has fired. It is written by plugin_StartupCompleted, read by
    ''' GetPlugin(name) and pruned by Unload, all under startedPluginsLock.
    ''' </summary>
    Private Shared startedPlugins As New List(Of Plugin)
    Public Shared Event PluginPanelStartupCompleted(ByVal pluginInfo As PluginPanelInfo)
    Public Shared Event PluginStartupCompleted(ByVal plugin As Plugin)

    ''' <summary>
    ''' Runs before any shared member is first used, so the query classes fall through to add-ons
    ''' from the start; until Initialise finishes they find an empty ActivePlugins.
    ''' </summary>
    Shared Sub New()
        LyricsQuery.GetLyricsPlugin = AddressOf GetLyricsFromPlugin
        MetadataQuery.QueryReleasesPlugin = AddressOf QueryReleasesFromPlugin
        MetadataQuery.GetReleaseInformationPlugin = AddressOf GetReleaseInformationFromPlugin
        ArtworkQuery.GetArtworkPlugin = AddressOf GetArtworkFromPlugin
    End Sub

    ''' <summary>
    ''' Returns at once. All loading happens on a Task, and any exception outside the per-folder Try
    ''' silently abandons the rest, leaving ActivePlugins as it was.
    ''' </summary>
    Public Shared Sub Initialise()
        Dim asynchronous As New Action(
            Sub()
                Try
                    Dim plugins As New List(Of Plugin)
                    ' Runs backwards because entries may be taken out with RemoveAt(i), which
                    ' would shift the entries not yet visited in a forward loop.
                    For i As Integer = EnvironmentConfiguration.PluginState.Count - 1 To 0 Step -1
                        Dim state = EnvironmentConfiguration.PluginState(i)
                        ' The mb_alt_mediakeys.dll entry is never loaded here, even when enabled;
                        ' it falls to the branches below and is kept only as listed information.
                        If state.Enabled AndAlso Not state.Url.Location.EndsWith("\mb_alt_mediakeys.dll", StringComparison.OrdinalIgnoreCase) Then
                            Dim newPlugin As New Plugin(state.Url)
                            If newPlugin.Initialised Then
                                plugins.Add(newPlugin)
                                newPlugin.Enabled = True
                                state.SettingsPanelHeight = newPlugin.SettingsPanelHeight
                                ' The callback records the add-on in startedPlugins and raises the
                                ' startup events.
                                newPlugin.Startup(AddressOf plugin_StartupCompleted)
                                allPlugins.Add(newPlugin)
                            Else
                                newPlugin.Unload()
                                ' A missing file drops the saved entry entirely. Any other load
                                ' error keeps the add-on listed but saves it as disabled, so it is
                                ' not tried again at the next start.
                                If Not TypeOf newPlugin.Error Is FileNotFoundException Then
                                    allPlugins.Add(newPlugin)
                                    state.Enabled = False
                                Else
                                    EnvironmentConfiguration.PluginState.RemoveAt(i)
                                End If
                            End If
                        ElseIf Not Win32.NativeIO.File.Exists(state.Url) Then
                            EnvironmentConfiguration.PluginState.RemoveAt(i)
                        Else
                            ' Disabled but present: listed from the saved title, description and
                            ' panel height without loading the DLL.
                            allPlugins.Add(New Plugin(state.Url, state.Title, state.Description, state.SettingsPanelHeight))
                        End If
                    Next i
                    ' Discovery pass: a DLL with no saved entry is loaded and started at once, so
                    ' new files start out enabled.
                    For Each folder In EnvironmentSettings.GetCustomisationFolders("Plugins")
                        ' An error while listing one folder skips the rest of that folder only.
                        Try
                            For Each pluginUrl In Win32.NativeIO.Directory.EnumerateUrls(folder, "mb_*.dll", Win32.DirectorySearchOption.TopDirectoryOnly, False)
                                Dim exists As Boolean = False
                                For i As Integer = EnvironmentConfiguration.PluginState.Count - 1 To 0 Step -1
                                    ' Urls are compared as strings, ignoring case, in the same way
                                    ' as in Enable and Unload.
                                    If String.Compare(CStr(EnvironmentConfiguration.PluginState(i).Url), CStr(pluginUrl), StringComparison.OrdinalIgnoreCase) = 0 Then
                                        exists = True
                                        Exit For
                                    End If
                                Next i
                                If Not exists Then
                                    Dim newPlugin As New Plugin(pluginUrl)
                                    If newPlugin.Initialised Then
                                        plugins.Add(newPlugin)
                                        newPlugin.Enabled = True
                                        newPlugin.Startup(AddressOf plugin_StartupCompleted)
                                    Else
                                        newPlugin.Unload()
                                    End If
                                    ' Added to allPlugins and to the saved state whether or not it
                                    ' loaded. The saved Enabled flag is whatever newPlugin.Enabled
                                    ' holds, which is set True only on success.
                                    allPlugins.Add(newPlugin)
                                    EnvironmentConfiguration.PluginState.Add(New PluginState(pluginUrl, newPlugin.Name, newPlugin.Description, newPlugin.Enabled, newPlugin.SettingsPanelHeight))
                                End If
                            Next pluginUrl
                        Catch ex As Exception
                        End Try
                    Next folder
                    allPlugins.Sort(New PluginComparer)
                    SyncLock DockablePanels
                        ' The only point where the startup set becomes visible to queries and
                        ' notifications.
                        ActivePlugins = plugins.ToArray()
                        For Each panel As PluginDrawingPanel In DockablePanels.Values
                            OnDockablePanelCreated(panel)
                        Next panel
                    End SyncLock
                    MiniLyricsHelperPlugin.Initialise()
                Catch ex As Exception
                    'ignore
                End Try
            End Sub)
        Task.Factory.StartNew(asynchronous)
    End Sub

    ''' <summary>
    ''' Panel lookup takes the newest PluginPanels entry for this instance. The theatre-mode add-on
    ''' without a registered panel gets a new PluginPanelInfo docked at NowPlaying.
    ''' PluginStartupCompleted is raised for every add-on after any panel event.
    ''' </summary>
    Private Shared Sub plugin_StartupCompleted(ByVal plugin As Plugin)
        SyncLock startedPluginsLock
            startedPlugins.Add(plugin)
        End SyncLock
        Dim pluginPanelInfo As PluginPanelInfo = Nothing
        SyncLock PluginPanels
            For i As Integer = PluginPanels.Count - 1 To 0 Step -1
                If PluginPanels(i).Plugin Is plugin Then
                    pluginPanelInfo = PluginPanels(i)
                    Exit For
                End If
            Next i
        End SyncLock
        If pluginPanelInfo IsNot Nothing Then
            RaiseEvent PluginPanelStartupCompleted(pluginPanelInfo)
        ElseIf plugin.Id = TheatreModePluginId Then
            RaiseEvent PluginPanelStartupCompleted(New PluginPanelInfo(Nothing, plugin, PluginPanelDock.NowPlaying))
        End If
        RaiseEvent PluginStartupCompleted(plugin)
    End Sub

    ''' <summary>
    ''' Only closes each active add-on with reason MusicBeeClosing; saved state and the lists are
    ''' left untouched.
    ''' </summary>
    Public Shared Sub [Stop]()
        For i As Integer = 0 To ActivePlugins.Length - 1
            ActivePlugins(i).Close(PluginCloseReason.MusicBeeClosing)
        Next i
    End Sub

    ''' <summary>
    ''' Returns the live list itself, so callers see later Enable changes and must not change it.
    ''' </summary>
    Public Shared Function GetPlugins() As List(Of Plugin)
        Return allPlugins
    End Function
    ''' <summary>
    ''' Draws on all known add-ons, enabled or not: those flagged IsDockablePanel or having a saved
    ''' panel height under their Id.
    ''' </summary>
    Public Shared Function GetDockablePanelPlugins() As List(Of Plugin)
        Dim plugins As New List(Of Plugin)
        For i As Integer = 0 To allPlugins.Count - 1
            If allPlugins(i).IsDockablePanel OrElse _
              EnvironmentConfiguration.PluginPanelHeight.ContainsKey(allPlugins(i).Id) Then
                plugins.Add(allPlugins(i))
            End If
        Next i
        Return plugins
    End Function
    ''' <summary>
    ''' Searches only add-ons that have finished startup. A name ending in ".dll" is turned into a
    ''' Url in each Plugins folder in turn, and the first folder with a match wins. Any other name
    ''' is compared with Name ignoring case. The newest started entry wins on duplicates.
    ''' </summary>
    Public Shared Function GetPlugin(ByVal name As String) As Plugin
        SyncLock startedPluginsLock
            If name.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then
                For Each folder As FolderLocation In EnvironmentSettings.GetCustomisationFolders("Plugins")
                    Dim folderUrl As Url = FileLocation.BuildUrl(folder, name)
                    For i As Integer = startedPlugins.Count - 1 To 0 Step -1
                        If startedPlugins(i).Url = folderUrl Then
                            Return startedPlugins(i)
                        End If
                    Next i
                Next folder
            Else
                For i As Integer = startedPlugins.Count - 1 To 0 Step -1
                    If String.Compare(startedPlugins(i).Name, name, StringComparison.OrdinalIgnoreCase) = 0 Then
                        Return startedPlugins(i)
                    End If
                Next i
            End If
        End SyncLock
        Return Nothing
    End Function
    ''' <summary>
    ''' Searches all known add-ons regardless of state, without taking a lock.
    ''' </summary>
    Public Shared Function GetPlugin(ByVal id As Integer) As Plugin
        For i As Integer = allPlugins.Count - 1 To 0 Step -1
            If allPlugins(i).Id = id Then
                Return allPlugins(i)
            End If
        Next i
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the running instance if one with this Url is already active. Otherwise it loads a
    ''' fresh one. On a load failure it shows the reason and returns Nothing; any other exception is
    ''' reported and also gives Nothing.
    ''' </summary>
    Public Shared Function Enable(ByVal pluginUrl As Url) As Plugin
        Try
            For i As Integer = 0 To ActivePlugins.Length - 1
                If ActivePlugins(i).Url = pluginUrl Then
                    Return ActivePlugins(i)
                End If
            Next i
            Dim newPlugin As New Plugin(pluginUrl)
            If newPlugin.Initialised = False Then
                Dim message As String
                ' A missing entry point and NotSupportedException get their own wording; any other
                ' error shows its own message.
                If TypeOf newPlugin.Error Is EntryPointNotFoundException Then
                    message = "Dll entry point: " + newPlugin.Error.Message + " was not found"
                ElseIf TypeOf newPlugin.Error Is NotSupportedException Then
                    message = Localisation.GetTranslation("Main.msg.YntlvoMB", "You need the latest version of MusicBee to use this plugin")
                Else
                    message = newPlugin.Error.Message
                End If
                ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Utitp", "Unable to initialise this plugin:") + Environment.NewLine + message)
                newPlugin.Unload()
                Return Nothing
            Else
                Dim exists As Boolean = False
                ' Replaces the stale allPlugins entry with the same Url, so the listed instance is
                ' the running one.
                For i As Integer = allPlugins.Count - 1 To 0 Step -1
                    If allPlugins(i).Url = pluginUrl Then
                        exists = True
                        allPlugins(i) = newPlugin
                        Exit For
                    End If
                Next i
                If Not exists Then
                    allPlugins.Add(newPlugin)
                End If
                exists = False
                ' Marks the saved entry enabled, or appends a new enabled one.
                For i As Integer = EnvironmentConfiguration.PluginState.Count - 1 To 0 Step -1
                    Dim state = EnvironmentConfiguration.PluginState(i)
                    If String.Compare(CStr(state.Url), CStr(pluginUrl), StringComparison.OrdinalIgnoreCase) = 0 Then
                        exists = True
                        state.Enabled = True
                        state.SettingsPanelHeight = newPlugin.SettingsPanelHeight
                        Exit For
                    End If
                Next i
                If Not exists Then
                    EnvironmentConfiguration.PluginState.Add(New PluginState(pluginUrl, newPlugin.Name, newPlugin.Description, True, newPlugin.SettingsPanelHeight))
                End If

                Dim newActivePlugins As Plugin() = ActivePlugins
                Array.Resize(newActivePlugins, newActivePlugins.Length + 1)
                newPlugin.Enabled = True
                newActivePlugins(newActivePlugins.Length - 1) = newPlugin
                ActivePlugins = newActivePlugins
                ' Started only after it is published and marked Enabled; settings are initialised
                ' after startup.
                newPlugin.Startup(AddressOf plugin_StartupCompleted)
                newPlugin.InitialiseSettings()
                Return newPlugin

            End If
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Close reason UserDisabled, followed by a plain unload.
    ''' </summary>
    Public Shared Sub Disable(ByVal plugin As Plugin)
        Unload(plugin, False)
    End Sub
    ''' <summary>
    ''' Close reason Uninstall, followed by Plugin.Uninstall instead of Unload.
    ''' </summary>
    Public Shared Sub Uninstall(ByVal plugin As Plugin)
        Unload(plugin, True)
    End Sub
    ''' <summary>
    ''' Order: the saved state is disabled, settings are removed, the add-on is closed with the
    ''' reason, then it is uninstalled or unloaded. It stays in allPlugins; only ActivePlugins and
    ''' the started list drop it, matched by Url.
    ''' </summary>
    Private Shared Sub Unload(ByVal plugin As Plugin, ByVal uninstalling As Boolean)
        For i As Integer = EnvironmentConfiguration.PluginState.Count - 1 To 0 Step -1
            If String.Compare(CStr(EnvironmentConfiguration.PluginState(i).Url), CStr(plugin.Url), StringComparison.OrdinalIgnoreCase) = 0 Then
                EnvironmentConfiguration.PluginState(i).Enabled = False
                Exit For
            End If
        Next i
        plugin.RemoveSettings()
        plugin.Close(If(uninstalling, PluginCloseReason.Uninstall, PluginCloseReason.UserDisabled))
        If uninstalling Then
            plugin.Uninstall()
        Else
            plugin.Unload()
        End If
        SyncLock startedPluginsLock
            ' Matching by Url instead of by reference also removes an older instance that Enable
            ' replaced.
            startedPlugins.RemoveAll(Function(p) p.Url = plugin.Url)
        End SyncLock
        Dim plugins As New List(Of Plugin)
        ' Builds a new array instead of removing in place, so concurrent readers keep a consistent
        ' old snapshot.
        For i As Integer = 0 To ActivePlugins.Length - 1
            If ActivePlugins(i).Url <> plugin.Url Then
                plugins.Add(ActivePlugins(i))
            End If
        Next i
        ActivePlugins = plugins.ToArray()
    End Sub

    ''' <summary>
    ''' Places an add-on's panel over the main window's client area less its menu bar (MusicBeeMain.CustomViewClientRectangle),
    ''' in front of the window's own panels, and keeps it as PluginApplicationPanel, its Tag naming the
    ''' add-on, until the panel leaves the window (the add-on closes it, MB_RemovePanel, or Close
    ''' with StopNoUnload).
    ''' </summary>
    Public Shared Sub ShowApplicationPanel(ByVal plugin As Plugin, ByVal panel As Control)
        Dim mainWindow As Form = MusicBeeApplication.MainWindow
        ' The previous panel is removed first. Its ParentChanged handler then clears
        ' PluginApplicationPanel and MainWindowCovered, and the lines below set them again for the
        ' new panel.
        If PluginApplicationPanel IsNot Nothing AndAlso PluginApplicationPanel IsNot panel Then mainWindow.Controls.Remove(PluginApplicationPanel)
        panel.Tag = plugin
        panel.Bounds = MusicBeeMain.CustomViewClientRectangle
        panel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PluginApplicationPanel = panel
        MainWindowCovered = True
        AddHandler panel.ParentChanged, AddressOf applicationPanel_ParentChanged
        mainWindow.Controls.Add(panel)
        panel.BringToFront()
    End Sub

    ''' <summary>
    ''' Ignores parent changes that leave the panel in the main window. Otherwise it detaches
    ''' itself, and clears the covered state only if this panel is still the current one.
    ''' </summary>
    Private Shared Sub applicationPanel_ParentChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim panel = DirectCast(sender, Control)
        If panel.Parent Is MusicBeeApplication.MainWindow Then Return
        RemoveHandler panel.ParentChanged, AddressOf applicationPanel_ParentChanged
        If PluginApplicationPanel Is panel Then
            PluginApplicationPanel = Nothing
            MainWindowCovered = False
        End If
    End Sub

    ''' <summary>
    ''' The context menu of the panels add-ons place in the main window: the items add-ons register
    ''' under "context.Panel/", gathered each time it opens.
    ''' </summary>
    Public Shared ReadOnly Property PluginContextMenu As ContextMenuStrip
        Get
            ' Created lazily on first access, so the Opening handler is attached only once.
            If pluginPanelContextMenu Is Nothing Then
                pluginPanelContextMenu = New CustomContextMenuStrip()
                AddHandler pluginPanelContextMenu.Opening, AddressOf pluginPanelContextMenu_Opening
            End If
            Return pluginPanelContextMenu
        End Get
    End Property
    Private Shared pluginPanelContextMenu As CustomContextMenuStrip

    Private Shared Sub pluginPanelContextMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        pluginPanelContextMenu.Items.Clear()
        pluginPanelContextMenu.Items.AddRange(GetContextMenuItems("Panel"))
        ' Cancelling when no add-on registered a panel item stops an empty menu from showing.
        e.Cancel = (pluginPanelContextMenu.Items.Count = 0)
    End Sub

    ''' <summary>
    ''' Duplicate command names are allowed; GetCommandHandler returns the earliest registration.
    ''' </summary>
    Public Shared Sub AddCommand(ByVal command As String, ByVal handler As EventHandler)
        SyncLock RegisteredCommands
            RegisteredCommands.Add(New KeyValuePair(Of String, EventHandler)(command, handler))
        End SyncLock
    End Sub
    ''' <summary>
    ''' An empty command registers only the menu item. The item comes back through lastMenuItem,
    ''' which is reset so it does not linger after the call.
    ''' </summary>
    Public Shared Function AddMenuAndCommand(ByVal plugin As Plugin, ByVal menuPath As String, ByVal command As String, ByVal handler As EventHandler) As ToolStripItem
        SyncLock RegisteredCommands
            If Not String.IsNullOrEmpty(command) Then
                RegisteredCommands.Add(New KeyValuePair(Of String, EventHandler)(command, handler))
            End If
            AddPluginMenuItem(plugin, menuPath, handler, command)
            Dim menuItem As ToolStripItem = lastMenuItem
            lastMenuItem = Nothing
            Return menuItem
        End SyncLock
    End Function
    ''' <summary>
    ''' Registered paths are checked newest first. An exact match reuses the existing item and
    ''' clears its children; no new item is made and the handler is not applied. Otherwise the new
    ''' item becomes a child of the newest registered path that is a plain string prefix of
    ''' menuPath. For example, "context.Panel/Tools/Run" after "context.Panel/Tools" adds "Run" to
    ''' Tools' drop-down. With no prefix it is stored as a new top-level entry. A last segment of
    ''' "-" makes a separator.
    ''' </summary>
    Private Shared Sub AddPluginMenuItem(ByVal plugin As Plugin, ByVal menuPath As String, ByVal handler As EventHandler, ByVal command As String)
        Dim nodes() = menuPath.Split("/"c)
        For i As Integer = menuItems.Count - 1 To 0 Step -1
            Dim key = menuItems(i).Key
            If String.Compare(menuPath, key, StringComparison.Ordinal) = 0 Then
                lastMenuItem = menuItems(i).Value
                If TypeOf menuItems(i).Value Is CustomToolStripMenuItem Then
                    DirectCast(menuItems(i).Value, CustomToolStripMenuItem).DropDownItems.Clear()
                End If
                Return
            ElseIf Not String.IsNullOrEmpty(menuItems(i).Key) AndAlso menuPath.StartsWith(menuItems(i).Key, StringComparison.Ordinal) Then
                Dim name As String = nodes(nodes.Length - 1)
                If name = "-" Then
                    lastMenuItem = New ToolStripSeparator()
                    DirectCast(menuItems(i).Value, CustomToolStripMenuItem).DropDownItems.Add(lastMenuItem)
                Else
                    lastMenuItem = New PluginToolStripMenuItem(menuPath, name, handler, command, plugin)
                    DirectCast(menuItems(i).Value, CustomToolStripMenuItem).DropDownItems.Add(lastMenuItem)
                End If
                Return
            End If
        Next i
        Dim text As String = nodes(nodes.Length - 1)
        If text = "-" Then
            lastMenuItem = New ToolStripSeparator()
            menuItems.Add(New KeyValuePair(Of String, ToolStripItem)(menuPath, lastMenuItem))
        Else
            lastMenuItem = New PluginToolStripMenuItem(menuPath, text, handler, command, plugin)
            menuItems.Add(New KeyValuePair(Of String, ToolStripItem)(menuPath, lastMenuItem))
        End If
    End Sub
    ''' <summary>
    ''' Prefix is "context.&lt;key&gt;/", matched ignoring case. Key "Panel" picks up
    ''' "context.Panel/Refresh" but none of the nested children, which reach the menu through their
    ''' parent's drop-down. Items come back in registration order.
    ''' </summary>
    Public Shared Function GetContextMenuItems(ByVal key As String) As ToolStripItem()
        Dim items As New List(Of ToolStripItem)
        Dim menuPath As String = "context." + key + "/"
        SyncLock RegisteredCommands
            For i As Integer = 0 To menuItems.Count - 1
                If menuItems(i).Key.StartsWith(menuPath, StringComparison.OrdinalIgnoreCase) Then
                    items.Add(menuItems(i).Value)
                End If
            Next i
        End SyncLock
        Return items.ToArray()
    End Function
    ''' <summary>
    ''' Only keys one level below key are taken, meaning no further "/" after key.
    ''' </summary>
    Public Shared Function GetMenuItems(ByVal key As String, ByVal parentItem As CustomToolStripMenuItem) As ToolStripItem()
        Dim childItems As New List(Of ToolStripItem)
        SyncLock RegisteredCommands
            For i As Integer = 0 To PluginManager.menuItems.Count - 1
                Dim kv = PluginManager.menuItems(i)
                If kv.Key.StartsWith(key, StringComparison.Ordinal) AndAlso kv.Key.IndexOf("/"c, key.Length) = -1 Then
                    ' A key continuing with "[n]" places its item at index n of parentItem's
                    ' drop-down instead of returning it. Entry "Tools/[2]" under key "Tools/" goes
                    ' to index 2 only if the drop-down already holds more than 2 items; otherwise
                    ' it is dropped.
                    If kv.Key(key.Length) <> "["c Then
                        childItems.Add(kv.Value)
                    Else
                        Dim index As Integer = key.Length + 1
                        Dim endIndex As Integer = kv.Key.IndexOf("]"c, index)
                        Dim orderIndex As Integer
                        If endIndex <> -1 AndAlso Integer.TryParse(kv.Key.Substring(index, endIndex - index), orderIndex) AndAlso orderIndex < parentItem.DropDownItems.Count Then
                            parentItem.DropDownItems.Insert(orderIndex, kv.Value)
                        End If
                    End If
                End If
            Next i
        End SyncLock
        Return childItems.ToArray()
    End Function
    ''' <summary>
    ''' Command ids are the negated case-insensitive hash of the command name. A positive hash of
    ''' 12345 gives id -12345, and a negative hash is kept as it is, so ids are never positive.
    ''' </summary>
    Public Shared Function GetCommandHandler(ByVal commandId As Integer) As EventHandler
        SyncLock RegisteredCommands
            For Each kv In RegisteredCommands
                Dim commandHash As Integer = StringComparer.OrdinalIgnoreCase.GetHashCode(kv.Key)
                If commandId = If(commandHash < 0, commandHash, -commandHash) Then
                    Return kv.Value
                End If
            Next kv
        End SyncLock
        Return Nothing
    End Function
#Region "PluginProviders"
    ''' <summary>
    ''' Hosts of every provider name from active lyrics add-ons, in ActivePlugins order, with
    ''' duplicates kept.
    ''' </summary>
    Public Shared ReadOnly Property LyricProviderHosts() As List(Of WebHost)
        Get
            Return GetProviderHosts(PluginType.LyricsRetrieval)
        End Get
    End Property
    ''' <summary>
    ''' An empty provider returns Nothing without asking any add-on. Otherwise the first enabled
    ''' lyrics add-on that returns text wins, with HTML entities decoded.
    ''' </summary>
    Private Shared Function GetLyricsFromPlugin(ByVal artistName As String, ByVal albumName As String, ByVal trackTitle As String, ByVal provider As String) As String
        If Not String.IsNullOrEmpty(provider) Then
            For i As Integer = 0 To ActivePlugins.Length - 1
                Dim activePlugin As Plugin = ActivePlugins(i)
                If activePlugin.Enabled AndAlso activePlugin.Type = PluginType.LyricsRetrieval Then
                    Dim result = activePlugin.GetLyrics(artistName, albumName, trackTitle, provider)
                    If result IsNot Nothing Then
                        Return StringHelper.DecodeHtmlEntities(result)
                    End If
                End If
            Next i
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' XML files from the startup Plugins folder and, outside portable mode, from the application
    ''' data one. The two lists are merged and sorted ignoring case, so a file present in both
    ''' appears twice.
    ''' </summary>
    Public Shared Function GetEmbededTheatreModeUrls() As List(Of Url)
        Dim addinPaths As New List(Of Url)
        addinPaths.AddRange(Win32.NativeIO.Directory.GetUrls(FolderLocation.BuildPath(EnvironmentSettings.StartupPath, "Plugins\TheaterMode.Embeded"), "*.xml", Win32.DirectorySearchOption.TopDirectoryOnly, True))
        If Not EnvironmentSettings.PortableMode Then
            addinPaths.AddRange(Win32.NativeIO.Directory.GetUrls(FolderLocation.BuildPath(EnvironmentSettings.ApplicationDataPath, "Plugins\TheaterMode.Embeded"), "*.xml", Win32.DirectorySearchOption.TopDirectoryOnly, True))
        End If
        addinPaths.Sort(UrlComparer.OrdinalIgnoreCase)
        Return addinPaths
    End Function

    Public Shared ReadOnly Property TagProviderHosts() As List(Of WebHost)
        Get
            Return GetProviderHosts(PluginType.TagRetrieval, PluginType.TagOrArtworkRetrieval)
        End Get
    End Property
    ''' <summary>
    ''' Same first-answer rule as for lyrics: an empty provider skips the search, and the first
    ''' enabled tag add-on with a non-Nothing list wins.
    ''' </summary>
    Private Shared Function QueryReleasesFromPlugin(ByVal searchArtist As String, ByVal searchAlbum As String, ByVal searchTitle As String, ByVal searchDiscNo As Integer, ByVal searchTrackCount As Integer, ByVal provider As String) As List(Of RequestResponse)
        If Not String.IsNullOrEmpty(provider) Then
            For i As Integer = 0 To ActivePlugins.Length - 1
                Dim activePlugin As Plugin = ActivePlugins(i)
                If activePlugin.Enabled Then
                    If activePlugin.Type = PluginType.TagRetrieval OrElse activePlugin.Type = PluginType.TagOrArtworkRetrieval Then
                        Dim result As List(Of RequestResponse) = activePlugin.QueryReleases(searchArtist, searchAlbum, searchTitle, searchDiscNo, searchTrackCount, provider)
                        If result IsNot Nothing Then
                            Return result
                        End If
                    End If
                End If
            Next i
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Unlike the other lookups, an empty provider is passed through to each add-on rather than
    ''' short-cut.
    ''' </summary>
    Private Shared Function GetReleaseInformationFromPlugin(ByVal id As String, ByVal provider As String) As AlbumInformation
        For i As Integer = 0 To ActivePlugins.Length - 1
            Dim activePlugin As Plugin = ActivePlugins(i)
            If activePlugin.Enabled Then
                If activePlugin.Type = PluginType.TagRetrieval OrElse activePlugin.Type = PluginType.TagOrArtworkRetrieval Then
                    Dim result As AlbumInformation = activePlugin.GetReleaseInformation(id, provider)
                    If result IsNot Nothing Then
                        Return result
                    End If
                End If
            End If
        Next i
        Return Nothing
    End Function
    Public Shared ReadOnly Property ArtworkProviderHosts() As List(Of WebHost)
        Get
            Return GetProviderHosts(PluginType.ArtworkRetrieval, PluginType.TagOrArtworkRetrieval)
        End Get
    End Property
    ''' <summary>The id of the theatre plug-in, computed from its file name as Plugin.Id is.</summary>
    Public Shared ReadOnly TheatreModePluginId As Integer = -Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode("mb_TheaterModePlugin.dll"))
    ''' <summary>
    ''' An empty Url counts as no answer, so later add-ons are still asked. Url.Empty is returned
    ''' when none answers.
    ''' </summary>
    Private Shared Function GetArtworkFromPlugin(ByVal artistName As String, ByVal albumName As String, ByVal provider As String) As Url
        If Not String.IsNullOrEmpty(provider) Then
            For i As Integer = 0 To ActivePlugins.Length - 1
                Dim activePlugin As Plugin = ActivePlugins(i)
                If activePlugin.Enabled Then
                    If activePlugin.Type = PluginType.ArtworkRetrieval OrElse activePlugin.Type = PluginType.TagOrArtworkRetrieval Then
                        Dim result As Url = activePlugin.GetArtwork(artistName, albumName, provider)
                        If Not result.IsEmpty Then
                            Return result
                        End If
                    End If
                End If
            Next i
        End If
        Return Url.Empty
    End Function
    ''' <summary>
    ''' Only the first two types are looked at. Enabled is not checked here, unlike in the query
    ''' functions.
    ''' </summary>
    Private Shared Function GetProviderHosts(ByVal ParamArray type() As PluginType) As List(Of WebHost)
        Dim hosts As New List(Of WebHost)
        For i As Integer = 0 To ActivePlugins.Length - 1
            If ActivePlugins(i).Type = type(0) OrElse (type.Length = 2 AndAlso ActivePlugins(i).Type = type(1)) Then
                For Each provider As String In ActivePlugins(i).ProviderNames
                    hosts.Add(MetadataProvider.GetHostFromName(provider))
                Next provider
            End If
        Next i
        Return hosts
    End Function
#End Region

    ''' <summary>
    ''' Binds the panel to every active add-on whose Id equals the panel's ClassId, so with
    ''' duplicates the last one ends up in panel.Plugin. Only enabled ones are told about the panel,
    ''' and this happens inside the panel's lock.
    ''' </summary>
    Public Shared Sub OnDockablePanelCreated(ByVal panel As PluginDrawingPanel)
        For i As Integer = 0 To ActivePlugins.Length - 1
            Dim activePlugin As Plugin = ActivePlugins(i)
            If activePlugin.Id = panel.ClassId Then
                SyncLock panel
                    panel.Plugin = activePlugin
                    If activePlugin.Enabled Then
                        activePlugin.OnDockablePanelCreated(panel)
                    End If
                End SyncLock
            End If
        Next i
    End Sub

    ''' <summary>
    ''' A notification with no file, delivered asynchronously.
    ''' </summary>
    Public Shared Sub Notify(ByVal type As PluginNotifyType)
        Notify(Nothing, type, True)
    End Sub
    ''' <summary>
    ''' Once the application state reaches ShuttingDown, asynchronous notifications are dropped and
    ''' only synchronous ones are still delivered. fileUrl is Nothing when no file is given.
    ''' </summary>
    Public Shared Sub Notify(ByVal file As MediaFile, ByVal type As PluginNotifyType, Optional ByVal asynchronous As Boolean = True)
        If MusicBeeApplication.State < ApplicationState.ShuttingDown OrElse Not asynchronous Then
            Dim fileUrl As String = If(file Is Nothing, Nothing, file.Url.ToString())
            For i As Integer = 0 To ActivePlugins.Length - 1
                If ActivePlugins(i).Enabled Then
                    ActivePlugins(i).Notify(type, fileUrl, asynchronous)
                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Orders add-ons by Name, ignoring case; used to sort allPlugins after loading.
    ''' </summary>
    Private NotInheritable Class PluginComparer
        Inherits Comparer(Of Plugin)

        Public Overrides Function Compare(ByVal plugin1 As Plugin, ByVal plugin2 As Plugin) As Integer
            Return String.Compare(plugin1.Name, plugin2.Name, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Class
