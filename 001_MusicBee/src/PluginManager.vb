' Keeps the registry of plugin hosts: a background scan builds the list of every known plugin and
' the array of active ones from stored settings and the Plugins folders, and later calls load,
' disable or remove single plugins while keeping those settings in step. Active plugins back the
' lyrics, album, track and artwork callbacks wired into ArtSearchService by the shared
' constructor, and receive broadcasts such as closing, playback and file events. Plugins add menu
' items by slash-separated paths, nested under earlier registered prefixes and later attached to
' host menus, while click handlers are found by a negated case-insensitive hash. When a plugin
' reports it has loaded, a pending panel binding and the subscribed handlers are invoked.
' GetFilesFromPlugins waits up to five seconds for the scan to finish.
Imports System.IO
Imports System.Threading

Friend NotInheritable Class PluginManager
    ''' <summary>
    ''' Multicast delegate invoked with a ControlBinding when a plugin reports it has loaded and has
    ''' a pending or default binding; changed only through the lock-free AddMessageHandler and
    ''' RemoveMessageHandler.
    ''' </summary>
    Private Shared _messageHandlers As PluginMessageHandler
    ''' <summary>
    ''' Multicast delegate invoked with every plugin that reports it has loaded; changed only
    ''' through AddPluginHandler and RemovePluginHandler.
    ''' </summary>
    Private Shared _pluginHandlers As PluginEventHandler
    ''' <summary>
    ''' Set once in the shared constructor to a command id that is zero or negative, derived from
    ''' the localized caption.
    ''' </summary>
    Public Shared ReadOnly ViewTheaterModeCommand As MusicBee.ApplicationCommand
    ''' <summary>
    ''' Active plugins. The scan replaces the whole array, LoadPlugin grows it by one and
    ''' UnloadPlugin rebuilds it; none of them changes an element of an array that is already
    ''' published.
    ''' </summary>
    Public Shared _activePlugins As PluginHost2() = New PluginHost2(-1) {}
    Public Shared _isInitialized As Boolean = False
    ''' <summary>
    ''' Plugin whose theater mode SelectSettingsPlugin last activated; cleared when that method is
    ''' called with Nothing.
    ''' </summary>
    Public Shared _activePluginWithSettings As PluginHost2 = Nothing
    ''' <summary>
    ''' Plugins that GetPluginNames and SelectSettingsPlugin ask for theater mode names.
    ''' </summary>
    Public Shared ReadOnly _settingsPlugins As New List(Of PluginHost2)
    Public Shared _startupPlugin As PluginHost2 = Nothing
    Public Shared _fallbackPlugin As PluginHost2 = Nothing
    Public Shared ReadOnly _pluginsByName As New Dictionary(Of String, ReflectedCall)(StringComparer.OrdinalIgnoreCase)
    Public Shared _isReady As Boolean
    Public Shared _hostControl As Control
    ''' <summary>
    ''' Panels keyed by id. The scan locks this dictionary while it publishes _activePlugins and
    ''' attaches each panel.
    ''' </summary>
    Public Shared ReadOnly _panelsById As New Dictionary(Of Integer, ThemedPanel)
    ''' <summary>
    ''' Bindings waiting for their plugin (the Context) to report loaded. The list also serves as
    ''' its own lock.
    ''' </summary>
    Public Shared ReadOnly _pendingMessages As New List(Of ControlBinding)
    ''' <summary>
    ''' Command key and handler pairs. This list is also the lock for all menu state, including
    ''' _menuItems and _lastMenuItem.
    ''' </summary>
    Public Shared ReadOnly _menuClickHandlers As New List(Of KeyValuePair(Of String, EventHandler))
    ''' <summary>
    ''' Menu path and item pairs in creation order. Only items with no registered parent are stored
    ''' here, and these are the only possible parents for later paths.
    ''' </summary>
    Private Shared ReadOnly _menuItems As New List(Of KeyValuePair(Of String, ToolStripItem))
    ''' <summary>
    ''' Result slot that CreateMenuItem writes and AddMenuItem reads and clears, both under the
    ''' _menuClickHandlers lock.
    ''' </summary>
    Private Shared _lastMenuItem As ToolStripItem
    ''' <summary>
    ''' Signalled once when the background scan ends, whether it succeeded or threw.
    ''' </summary>
    Private Shared ReadOnly _loadCompleted As New ManualResetEvent(False)
    ''' <summary>
    ''' Every known plugin, whether loaded, failed or disabled; sorted by _filePath once the scan
    ''' ends.
    ''' </summary>
    Private Shared ReadOnly _allPlugins As New List(Of PluginHost2)
    ''' <summary>
    ''' Guards _loadedPlugins, which the loaded callback fills and the lookups search, possibly from
    ''' different threads.
    ''' </summary>
    Private Shared ReadOnly _loadedLock As New Object
    Private Shared ReadOnly _loadedPlugins As New List(Of PluginHost2)

    ''' <summary>
    ''' Routes the search service callbacks to the plugin-backed methods below. The command id is
    ''' the hash of the localized caption, negated if positive, so a hash of 1234 gives -1234 and
    ''' -55 stays -55; FindMenuClickHandler maps command keys the same way.
    ''' </summary>
    Shared Sub New()
        ArtSearchService.OnlineLyricsProvider.RetrieveLyricsHandler = New ArtSearchService.LyricsCallback(AddressOf RetrieveLyrics)
        ArtSearchService.MetadataLookup.AlbumSearchHandler = New ArtSearchService.AlbumSearchCallback(AddressOf SearchAlbums)
        ArtSearchService.MetadataLookup.TrackLookupHandler = New ArtSearchService.TrackLookupCallback(AddressOf LookupTrack)
        ArtSearchService.ArtworkSearchApi.ArtworkHandler = New ArtSearchService.ArtworkCallback(AddressOf RetrieveArtwork)
        Dim hash As Integer = StringComparer.OrdinalIgnoreCase.GetHashCode(Localiser.GetText("TMP.msg.VThMode", "View: Theater Mode"))
        ViewTheaterModeCommand = CType(If(hash < 0, hash, -hash), MusicBee.ApplicationCommand)
    End Sub

    ''' <summary>
    ''' Compare-and-swap loop: combine the snapshot with the new handler and publish only if the
    ''' field still holds that snapshot, otherwise retry with the value another thread stored. No
    ''' subscription is lost and no lock is needed.
    ''' </summary>
    Public Shared Sub AddMessageHandler(ByVal value As PluginMessageHandler)
        Dim current As PluginMessageHandler = _messageHandlers
        Dim previous As PluginMessageHandler
        Do
            previous = current
            Dim combined As PluginMessageHandler = CType([Delegate].Combine(previous, value), PluginMessageHandler)
            current = Interlocked.CompareExchange(Of PluginMessageHandler)(_messageHandlers, combined, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Same retry loop as AddMessageHandler. Delegate.Remove drops the last occurrence of value,
    ''' leaves the list unchanged if value is absent, and yields Nothing once the last handler is
    ''' gone.
    ''' </summary>
    Public Shared Sub RemoveMessageHandler(ByVal value As PluginMessageHandler)
        Dim current As PluginMessageHandler = _messageHandlers
        Dim previous As PluginMessageHandler
        Do
            previous = current
            Dim remaining As PluginMessageHandler = CType([Delegate].Remove(previous, value), PluginMessageHandler)
            current = Interlocked.CompareExchange(Of PluginMessageHandler)(_messageHandlers, remaining, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Same lock-free pattern as AddMessageHandler, for loaded-plugin handlers.
    ''' </summary>
    Public Shared Sub AddPluginHandler(ByVal value As PluginEventHandler)
        Dim current As PluginEventHandler = _pluginHandlers
        Dim previous As PluginEventHandler
        Do
            previous = current
            Dim combined As PluginEventHandler = CType([Delegate].Combine(previous, value), PluginEventHandler)
            current = Interlocked.CompareExchange(Of PluginEventHandler)(_pluginHandlers, combined, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Same lock-free pattern as RemoveMessageHandler, for loaded-plugin handlers.
    ''' </summary>
    Public Shared Sub RemovePluginHandler(ByVal value As PluginEventHandler)
        Dim current As PluginEventHandler = _pluginHandlers
        Dim previous As PluginEventHandler
        Do
            previous = current
            Dim remaining As PluginEventHandler = CType([Delegate].Remove(previous, value), PluginEventHandler)
            current = Interlocked.CompareExchange(Of PluginEventHandler)(_pluginHandlers, remaining, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Runs on a pool thread in two passes: stored settings first, then the mb_*.dll files in every
    ''' Plugins folder that no setting names yet. loadedNames is keyed by file name only, so a dll
    ''' name is taken once, on its first appearance. Any exception ends the scan without a message,
    ''' but waiters are still released.
    ''' </summary>
    Public Shared Sub StartPluginScan()
        Task.Factory.StartNew(Sub()
                                  Try
                                      Dim loadedNames As New HashSet(Of String)(11, StringComparer.OrdinalIgnoreCase)
                                      Dim loaded As New List(Of PluginHost2)
                                      Dim file As FilePath2
                                      ' Walking backwards lets RemoveAt drop the current entry
                                      ' without shifting any entry still to be visited.
                                      For index As Integer = AppSettings2.Plugins.Count - 1 To 0 Step -1
                                          Dim setting As PluginSetting = AppSettings2.Plugins(index)
                                          file = setting.File
                                          ' Enabled entries are constructed and loaded. The
                                          ' excluded dll name falls through to the branches that
                                          ' handle disabled entries.
                                          If setting.Enabled AndAlso Not file.GetRaw().EndsWith("\mb_alt_mediakeys.dll", StringComparison.OrdinalIgnoreCase) Then
                                              If loadedNames.Add(file.GetFileName()) Then
                                                  Dim plugin As New PluginHost2(file)
                                                  ' The True branch is the one this code treats as a
                                                  ' successful load, the same test LoadPlugin uses
                                                  ' before showing its error dialog.
                                                  If plugin.IsUnloaded() Then
                                                      loaded.Add(plugin)
                                                      ' The stored Data is what a disabled entry passes
                                                      ' back when it is rebuilt without loading, further
                                                      ' down.
                                                      setting.Data = plugin._trackIndex
                                                      plugin.SetLoadedHandler(New ShowHandler(AddressOf OnPluginLoaded))
                                                      _allPlugins.Add(plugin)
                                                  Else
                                                      plugin.Unload()
                                                      ' A plugin that failed for any reason other than a
                                                      ' missing file stays listed but is switched off. A
                                                      ' missing file drops its setting altogether.
                                                      If TypeOf plugin._lastException IsNot FileNotFoundException Then
                                                          _allPlugins.Add(plugin)
                                                          setting.Enabled = False
                                                      Else
                                                          AppSettings2.Plugins.RemoveAt(index)
                                                      End If
                                                  End If
                                              End If
                                          ElseIf Not FileServices.FileServices.FileService.Exists(file) Then
                                              AppSettings2.Plugins.RemoveAt(index)
                                          ElseIf loadedNames.Add(file.GetFileName()) Then
                                              _allPlugins.Add(New PluginHost2(file, setting.Name, setting.Description, setting.Data))
                                          End If
                                      Next
                                      Dim folders As FolderPath() = AppEnvironment.GetFolders("Plugins")
                                      For Each folder As FolderPath In folders
                                          Try
                                              ' A folder that fails to enumerate is skipped by the
                                              ' empty Catch, so the other folders are still
                                              ' scanned.
                                              For Each found As FilePath2 In FileServices.FileServices.FileSearch.EnumerateFiles(folder, "mb_*.dll", FileServices.SearchOption.TopDirectoryOnly, False)
                                                  Dim known As Boolean = False
                                                  For index As Integer = AppSettings2.Plugins.Count - 1 To 0 Step -1
                                                      ' Full-path comparison, ignoring case, against every
                                                      ' setting, including ones this loop has just added.
                                                      If String.Compare(CStr(AppSettings2.Plugins(index).File), CStr(found), StringComparison.OrdinalIgnoreCase) = 0 Then
                                                          known = True
                                                          Exit For
                                                      End If
                                                  Next
                                                  ' A newly found dll is loaded and appended to
                                                  ' settings, with its enabled flag taken from the
                                                  ' plugin's CacheEnabled.
                                                  If Not known AndAlso loadedNames.Add(found.GetFileName()) Then
                                                      Dim plugin As New PluginHost2(found)
                                                      If plugin.IsUnloaded() Then
                                                          loaded.Add(plugin)
                                                          plugin.SetLoadedHandler(New ShowHandler(AddressOf OnPluginLoaded))
                                                      Else
                                                          plugin.Unload()
                                                      End If
                                                      _allPlugins.Add(plugin)
                                                      AppSettings2.Plugins.Add(New PluginSetting(found, plugin._filePath, plugin._displayName, plugin.CacheEnabled, plugin._trackIndex))
                                                  End If
                                              Next
                                          Catch scanError As Exception
                                          End Try
                                      Next
                                      ' PluginNameComparer sorts by _filePath, ignoring case.
                                      _allPlugins.Sort(New PluginNameComparer())
                                      ' The array is published, and every panel already in
                                      ' _panelsById is attached to its matching plugin, while the
                                      ' lock on that dictionary is held.
                                      SyncLock _panelsById
                                          _activePlugins = loaded.ToArray()
                                          For Each panel As ThemedPanel In _panelsById.Values
                                              AttachPanel(panel)
                                          Next
                                      End SyncLock
                                      LyricsAutoFetcher.CheckPluginsAndSubscribe()
                                  Catch ex As Exception
                                  End Try
                                  ' Outside the Try, so GetFilesFromPlugins callers are released
                                  ' even when the scan threw.
                                  _loadCompleted.Set()
                              End Sub)
    End Sub

    ''' <summary>
    ''' Records the plugin as loaded, then looks for the newest pending binding whose Context is
    ''' this plugin; the backward search finds the last one added. The binding is not removed from
    ''' the list. Both delegate fields are copied to locals first, so a concurrent removal that sets
    ''' them to Nothing cannot happen between the check and the call.
    ''' </summary>
    Private Shared Sub OnPluginLoaded(ByVal plugin As PluginHost2)
        SyncLock _loadedLock
            _loadedPlugins.Add(plugin)
        End SyncLock
        Dim binding As ControlBinding = Nothing
        SyncLock _pendingMessages
            For index As Integer = _pendingMessages.Count - 1 To 0 Step -1
                If _pendingMessages(index).Context Is plugin Then
                    binding = _pendingMessages(index)
                    Exit For
                End If
            Next
        End SyncLock
        If binding IsNot Nothing Then
            Dim handlers As PluginMessageHandler = _messageHandlers
            If handlers IsNot Nothing Then
                handlers.Invoke(binding)
            End If
        ElseIf plugin._pathHash = -224432526 Then
            Dim handlers As PluginMessageHandler = _messageHandlers
            If handlers IsNot Nothing Then
                handlers.Invoke(New ControlBinding(Nothing, plugin, DisplayArea.MainPanel))
            End If
        End If
        Dim loadedHandlers As PluginEventHandler = _pluginHandlers
        If loadedHandlers IsNot Nothing Then
            loadedHandlers.Invoke(plugin)
        End If
    End Sub

    ''' <summary>
    ''' Each active plugin gets the closing notification, in array order.
    ''' </summary>
    Public Shared Sub NotifyClosing()
        For index As Integer = 0 To _activePlugins.Length - 1
            _activePlugins(index).RaiseNotification(EventName.MusicBeeClosing)
        Next
    End Sub

    ''' <summary>
    ''' Returns the live list, not a copy, so callers see the scan and later load or remove calls
    ''' change it.
    ''' </summary>
    Public Shared Function GetPluginList() As List(Of PluginHost2)
        Return _allPlugins
    End Function

    ''' <summary>
    ''' Keeps plugins that are streamed or whose _pathHash has a stored panel height, in _allPlugins
    ''' order.
    ''' </summary>
    Public Shared Function GetVisiblePlugins() As List(Of PluginHost2)
        Dim list As New List(Of PluginHost2)
        For index As Integer = 0 To _allPlugins.Count - 1
            If _allPlugins(index)._isStreamed OrElse AppSettings2.PluginPanelHeights.ContainsKey(_allPlugins(index)._pathHash) Then
                list.Add(_allPlugins(index))
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' Matches on file name only, which sends the lookup through FindPluginByPath's .dll branch.
    ''' </summary>
    Public Shared Function IsPluginLoaded(ByVal file As FilePath2) As Boolean
        Return FindPluginByPath(file.GetFileName()) IsNot Nothing
    End Function

    ''' <summary>
    ''' Searches only plugins that have reported loaded. An id ending in .dll is resolved in each
    ''' Plugins folder and compared with _currentTrack, and the first folder that matches wins; any
    ''' other id is compared with _filePath, ignoring case. Returning inside SyncLock still releases
    ''' the lock.
    ''' </summary>
    Public Shared Function FindPluginByPath(ByVal pluginId As String) As PluginHost2
        SyncLock _loadedLock
            If pluginId.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then
                Dim folders As FolderPath() = AppEnvironment.GetFolders("Plugins")
                For Each folder As FolderPath In folders
                    Dim file As FilePath2 = TempFiles.ResolveFile(folder, pluginId)
                    For index As Integer = _loadedPlugins.Count - 1 To 0 Step -1
                        If _loadedPlugins(index)._currentTrack = file Then
                            Return _loadedPlugins(index)
                        End If
                    Next
                Next
            Else
                For index As Integer = _loadedPlugins.Count - 1 To 0 Step -1
                    If String.Compare(_loadedPlugins(index)._filePath, pluginId, StringComparison.OrdinalIgnoreCase) = 0 Then
                        Return _loadedPlugins(index)
                    End If
                Next
            End If
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches all known plugins, newest entry first, without taking a lock; Nothing when no
    ''' _pathHash matches.
    ''' </summary>
    Public Shared Function FindPluginByHash(ByVal pluginHandle As Integer) As PluginHost2
        For index As Integer = _allPlugins.Count - 1 To 0 Step -1
            If _allPlugins(index)._pathHash = pluginHandle Then
                Return _allPlugins(index)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' An already active host for the same file is returned as is. On failure an error dialog names
    ''' the file, the message depends on the exception type, and Nothing is returned. On success the
    ''' host replaces the _allPlugins entry for that file (for example a disabled placeholder) or is
    ''' appended, its setting is enabled or created, it is appended to the active array and then
    ''' initialised. Any exception is logged and gives Nothing.
    ''' </summary>
    Public Shared Function LoadPlugin(ByVal file As FilePath2) As PluginHost2
        Try
            For index As Integer = 0 To _activePlugins.Length - 1
                If _activePlugins(index)._currentTrack = file Then
                    Return _activePlugins(index)
                End If
            Next
            Dim plugin As New PluginHost2(file)
            If Not plugin.IsUnloaded() Then
                Dim message As String
                If TypeOf plugin._lastException Is EntryPointNotFoundException Then
                    message = "Dll entry point: " & plugin._lastException.Message & " was not found"
                ElseIf TypeOf plugin._lastException Is NotSupportedException Then
                    message = Localiser.GetText("Main.msg.YntlvoMB", "You need the latest version of MusicBee to use this plugin")
                Else
                    message = plugin._lastException.Message
                End If
                MessageDialog.ShowError(Localiser.GetText("Main.msg.Utitp", "Unable to initialise plugin:") & " " & file.GetFileName() & Environment.NewLine & message)
            Else
                Dim found As Boolean = False
                For index As Integer = _allPlugins.Count - 1 To 0 Step -1
                    If _allPlugins(index)._currentTrack = file Then
                        found = True
                        _allPlugins(index) = plugin
                        Exit For
                    End If
                Next
                If Not found Then
                    _allPlugins.Add(plugin)
                End If
                found = False
                For index As Integer = AppSettings2.Plugins.Count - 1 To 0 Step -1
                    Dim setting As PluginSetting = AppSettings2.Plugins(index)
                    If String.Compare(CStr(setting.File), CStr(file), StringComparison.OrdinalIgnoreCase) = 0 Then
                        found = True
                        setting.Enabled = True
                        setting.Data = plugin._trackIndex
                        Exit For
                    End If
                Next
                If Not found Then
                    AppSettings2.Plugins.Add(New PluginSetting(file, plugin._filePath, plugin._displayName, True, plugin._trackIndex))
                End If
                ' Array.Resize allocates a new array one longer, copies the old one and reassigns
                ' the field.
                Array.Resize(Of PluginHost2)(_activePlugins, _activePlugins.Length + 1)
                _activePlugins(_activePlugins.Length - 1) = plugin
                ' The loaded handler is attached before Initialise is called.
                plugin.SetLoadedHandler(New ShowHandler(AddressOf OnPluginLoaded))
                plugin.Initialise()
                Return plugin
            End If
        Catch ex As Exception
            ErrorLog.ShowStartupError(ex, Nothing)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The plugin stays in _allPlugins and its setting is kept but disabled.
    ''' </summary>
    Public Shared Sub DisablePlugin(ByVal plugin As PluginHost2)
        UnloadPlugin(plugin, False)
    End Sub

    ''' <summary>
    ''' The setting is marked Deleted, the plugin is uninstalled and dropped from _allPlugins.
    ''' </summary>
    Public Shared Sub RemovePlugin(ByVal plugin As PluginHost2)
        UnloadPlugin(plugin, True)
    End Sub

    ''' <summary>
    ''' Order: update the setting, remove any layout panel, terminate, notify, then unload or
    ''' uninstall, and finally drop the plugin from the active array.
    ''' </summary>
    Private Shared Sub UnloadPlugin(ByVal plugin As PluginHost2, ByVal permanently As Boolean)
        For index As Integer = AppSettings2.Plugins.Count - 1 To 0 Step -1
            Dim setting As PluginSetting = AppSettings2.Plugins(index)
            If String.Compare(CStr(setting.File), CStr(plugin._currentTrack), StringComparison.OrdinalIgnoreCase) = 0 Then
                setting.Enabled = False
                setting.Deleted = permanently
                Exit For
            End If
        Next
        ' A streamed plugin's _pathHash is used as its PanelKind. Slots are searched from TopPanel
        ' up to 11 for a layout containing it, and only the first hit is removed before Exit Do
        ' ends the search.
        If plugin._isStreamed Then
            Dim kind As PanelKind = CType(plugin._pathHash, PanelKind)
            Dim slot As PanelSlot = PanelSlot.TopPanel
            Do
                Dim panels As QueuedItemOptions() = SettingsHub.ContentLayoutSettings.PanelLayouts(CInt(slot))
                If panels IsNot Nothing Then
                    For position As Integer = 0 To panels.Length - 1
                        If panels(position).Item = kind Then
                            If position < panels.Length - 1 Then
                                ' Shifts the tail left over the removed entry: [A,K,B] with K at
                                ' position 1 becomes [A,B,B], and the resize below trims it to
                                ' [A,B]. Removing the last entry needs no shift.
                                Array.Copy(panels, position + 1, panels, position, panels.Length - position - 1)
                            End If
                            Array.Resize(Of QueuedItemOptions)(panels, panels.Length - 1)
                            SettingsHub.ContentLayoutSettings.PanelLayouts(CInt(slot)) = panels
                            ' Flags are reapplied, the display refreshed and settings saved only
                            ' when a panel was actually removed.
                            SettingsHub.ContentLayoutSettings.ApplyPanelFlags(slot)
                            StatusReporter.Refresh(False, True)
                            SettingsLoader.SaveSettings(Nothing)
                            Exit Do
                        End If
                    Next
                End If
                slot = CType(CInt(slot) + 1, PanelSlot)
            Loop While CInt(slot) <= 11
        End If
        plugin.Terminate()
        plugin.RaiseNotification(If(permanently, EventName.PluginDeleted, EventName.PluginDisabled))
        If permanently Then
            plugin.Uninstall()
            For index As Integer = _allPlugins.Count - 1 To 0 Step -1
                If _allPlugins(index)._currentTrack = plugin._currentTrack Then
                    _allPlugins.RemoveAt(index)
                    Exit For
                End If
            Next
        Else
            plugin.Unload()
        End If
        ' Keeps every entry whose _currentTrack differs and assigns the new array in one step.
        Dim remaining As New List(Of PluginHost2)
        For index As Integer = 0 To _activePlugins.Length - 1
            If _activePlugins(index)._currentTrack <> plugin._currentTrack Then
                remaining.Add(_activePlugins(index))
            End If
        Next
        _activePlugins = remaining.ToArray()
    End Sub

    ''' <summary>
    ''' Registers a handler under a command key with no menu item. Duplicate keys are allowed, and
    ''' FindMenuClickHandler returns the first one registered.
    ''' </summary>
    Public Shared Sub AddMenuClickHandler(ByVal command As String, ByVal handler As EventHandler)
        SyncLock _menuClickHandlers
            _menuClickHandlers.Add(New KeyValuePair(Of String, EventHandler)(command, handler))
        End SyncLock
    End Sub

    ''' <summary>
    ''' The whole sequence runs under one lock because CreateMenuItem hands its item back through
    ''' the shared _lastMenuItem field. A handler is registered only when commandId is not null or
    ''' empty.
    ''' </summary>
    Public Shared Function AddMenuItem(ByVal plugin As PluginHost2, ByVal menuPath As String, ByVal commandId As String, ByVal handler As EventHandler) As ToolStripItem
        Dim result As ToolStripItem
        SyncLock _menuClickHandlers
            If Not String.IsNullOrEmpty(commandId) Then
                _menuClickHandlers.Add(New KeyValuePair(Of String, EventHandler)(commandId, handler))
            End If
            CreateMenuItem(plugin, menuPath, handler, commandId)
            Dim item As ToolStripItem = _lastMenuItem
            _lastMenuItem = Nothing
            result = item
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Scans newest first. If the exact path is already registered, that item is reused and its
    ''' submenu cleared; the handler is not rebound. Otherwise the first registered key that
    ''' prefixes the path becomes the parent, and the new item, captioned with the last segment,
    ''' goes into its drop-down: "mainmenu/Tools/My" under "mainmenu/Tools" gives "My". The prefix
    ''' test compares characters, not whole segments. A caption of "-" gives a separator.
    ''' </summary>
    Private Shared Sub CreateMenuItem(ByVal plugin As PluginHost2, ByVal menuPath As String, ByVal handler As EventHandler, ByVal commandId As String)
        Dim segments As String() = menuPath.Split(New Char() {"/"c})
        Dim caption As String
        For index As Integer = _menuItems.Count - 1 To 0 Step -1
            Dim entry As KeyValuePair(Of String, ToolStripItem) = _menuItems(index)
            If String.Compare(menuPath, entry.Key, StringComparison.Ordinal) = 0 Then
                _lastMenuItem = entry.Value
                If TypeOf entry.Value Is ScreenAwareMenuItem Then
                    DirectCast(entry.Value, ScreenAwareMenuItem).DropDownItems.Clear()
                End If
                Return
            End If
            If Not String.IsNullOrEmpty(entry.Key) AndAlso menuPath.StartsWith(entry.Key, StringComparison.Ordinal) Then
                caption = segments(segments.Length - 1)
                If caption = "-" Then
                    _lastMenuItem = New ToolStripSeparator()
                    ' The parent must be a ScreenAwareMenuItem; with any other item type the
                    ' DirectCast throws.
                    DirectCast(entry.Value, ScreenAwareMenuItem).DropDownItems.Add(_lastMenuItem)
                    Return
                End If
                _lastMenuItem = New MenuEntry(menuPath, caption, handler, commandId, plugin)
                DirectCast(entry.Value, ScreenAwareMenuItem).DropDownItems.Add(_lastMenuItem)
                Return
            End If
        Next
        ' With no registered parent the item is top-level and is recorded in _menuItems, so later
        ' paths can nest under it.
        caption = segments(segments.Length - 1)
        If caption = "-" Then
            _lastMenuItem = New ToolStripSeparator()
            _menuItems.Add(New KeyValuePair(Of String, ToolStripItem)(menuPath, _lastMenuItem))
            Return
        End If
        _lastMenuItem = New MenuEntry(menuPath, caption, handler, commandId, plugin)
        _menuItems.Add(New KeyValuePair(Of String, ToolStripItem)(menuPath, _lastMenuItem))
    End Sub

    ''' <summary>
    ''' Returns recorded items whose key starts with "context.&lt;name&gt;/", ignoring case, in
    ''' registration order; for "Library" the prefix is "context.Library/".
    ''' </summary>
    Public Shared Function GetContextMenuItems(ByVal menuName As String) As ToolStripItem()
        Dim items As New List(Of ToolStripItem)
        Dim prefix As String = "context." & menuName & "/"
        SyncLock _menuClickHandlers
            For index As Integer = 0 To _menuItems.Count - 1
                If _menuItems(index).Key.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                    items.Add(_menuItems(index).Value)
                End If
            Next
        End SyncLock
        Return items.ToArray()
    End Function

    ''' <summary>
    ''' Takes recorded items directly under menuPath, with no further "/" after it. A key whose next
    ''' character is "[" carries a position, and the item is inserted straight into parent there if
    ''' the number is below the current item count: with menuPath "mainmenu/Tools/",
    ''' "mainmenu/Tools/[2]Foo" goes in at index 2. Other matches are returned for the caller to
    ''' add.
    ''' </summary>
    Public Shared Function AttachMenuItems(ByVal menuPath As String, ByVal parent As ScreenAwareMenuItem) As ToolStripItem()
        Dim start As Integer
        Dim items As New List(Of ToolStripItem)
        SyncLock _menuClickHandlers
            For index As Integer = 0 To _menuItems.Count - 1
                Dim closing As Integer
                Dim position As Integer
                Dim entry As KeyValuePair(Of String, ToolStripItem) = _menuItems(index)
                If entry.Key.StartsWith(menuPath, StringComparison.Ordinal) AndAlso entry.Key.IndexOf("/"c, menuPath.Length) = -1 Then
                    If entry.Key.Chars(menuPath.Length) <> "["c Then
                        items.Add(entry.Value)
                    Else
                        start = menuPath.Length + 1
                        closing = entry.Key.IndexOf("]"c, start)
                        ' A missing "]", a non-numeric position or one at or past the end of the
                        ' drop-down leaves the item out of both parent and result.
                        If closing <> -1 AndAlso Integer.TryParse(entry.Key.Substring(start, closing - start), position) AndAlso position < parent.DropDownItems.Count Then
                            parent.DropDownItems.Insert(position, entry.Value)
                        End If
                    End If
                End If
            Next
        End SyncLock
        Return items.ToArray()
    End Function

    ''' <summary>
    ''' Applies the same negated ignore-case hash as the shared constructor to each key. Two keys
    ''' with equal hashes resolve to whichever was registered first.
    ''' </summary>
    Public Shared Function FindMenuClickHandler(ByVal hash As Integer) As EventHandler
        SyncLock _menuClickHandlers
            For Each entry As KeyValuePair(Of String, EventHandler) In _menuClickHandlers
                Dim code As Integer = StringComparer.OrdinalIgnoreCase.GetHashCode(entry.Key)
                If hash = If(code < 0, code, -code) Then
                    Return entry.Value
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Provider entries of active lyrics plugins, parsed from their _warnings names.
    ''' </summary>
    Public Shared Function GetPanelPlugins() As List(Of ArtworkSourceKind)
        Return GetProviders(New SourceInfo() {SourceInfo.LyricsRetrieval})
    End Function

    ''' <summary>
    ''' An empty or null provider returns Nothing without asking any plugin. Otherwise each enabled
    ''' lyrics plugin is tried in array order, and the first non-Nothing result is returned with
    ''' HTML entities decoded; an empty string also counts as a result.
    ''' </summary>
    Private Shared Function RetrieveLyrics(ByVal track As FilePath2, ByVal artist As String, ByVal title As String, ByVal album As String, ByVal provider As String) As String
        If Not String.IsNullOrEmpty(provider) Then
            For index As Integer = 0 To _activePlugins.Length - 1
                Dim plugin As PluginHost2 = _activePlugins(index)
                If plugin.CacheEnabled AndAlso plugin._sourceInfo = SourceInfo.LyricsRetrieval Then
                    Dim lyrics As String = plugin.GetLyrics(track, artist, title, album, provider)
                    If lyrics IsNot Nothing Then
                        Return TextUtilities.DecodeHtmlEntities(lyrics)
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' XML layouts from the embedded folder under the program folder, plus the same folder under
    ''' app data unless the install is portable, sorted together with PathComparer2.
    ''' </summary>
    Public Shared Function GetTheaterModeLayouts() As List(Of FilePath2)
        Dim files As New List(Of FilePath2)
        files.AddRange(FileServices.FileServices.FileSearch.FindFiles(FolderPath.Combine(AppEnvironment.ProgramFolder, "Plugins\TheaterMode.Embeded"), "*.xml", FileServices.SearchOption.TopDirectoryOnly))
        If Not AppEnvironment.IsPortable Then
            files.AddRange(FileServices.FileServices.FileSearch.FindFiles(FolderPath.Combine(AppEnvironment.AppDataFolder, "Plugins\TheaterMode.Embeded"), "*.xml", FileServices.SearchOption.TopDirectoryOnly))
        End If
        files.Sort(PathComparer2.Instance)
        Return files
    End Function

    ''' <summary>
    ''' Concatenates the values of each enabled plugin in array order; plugins returning Nothing add
    ''' nothing.
    ''' </summary>
    Public Shared Function CollectPluginValues(ByVal isExtensionDataFile As Boolean) As List(Of String)
        Dim values As New List(Of String)
        For index As Integer = 0 To _activePlugins.Length - 1
            Dim plugin As PluginHost2 = _activePlugins(index)
            If plugin.CacheEnabled Then
                Dim collected As String() = plugin.CollectValues(isExtensionDataFile)
                If collected IsNot Nothing Then
                    values.AddRange(collected)
                End If
            End If
        Next
        Return values
    End Function

    ''' <summary>
    ''' Nothing when no settings plugin exists, otherwise all their theater mode names in one array.
    ''' Duplicates are kept, and Sort uses the default comparer for strings.
    ''' </summary>
    Public Shared Function GetPluginNames() As String()
        Dim result As String()
        If _settingsPlugins.Count = 0 Then
            result = Nothing
        Else
            Dim names As New List(Of String)
            For Each plugin As PluginHost2 In _settingsPlugins
                names.AddRange(plugin.GetTheaterModeNames())
            Next
            names.Sort()
            result = names.ToArray()
        End If
        Return result
    End Function

    ''' <summary>
    ''' A name of Nothing deactivates the current plugin and returns False. Otherwise the first
    ''' plugin offering a name equal to it, ignoring case, becomes current and its activation result
    ''' is returned; with refresh set, only the plugins visited up to that match are refreshed. No
    ''' match returns False.
    ''' </summary>
    Public Shared Function SelectSettingsPlugin(ByVal name As String, ByVal refresh As Boolean) As Boolean
        If name Is Nothing Then
            If _activePluginWithSettings IsNot Nothing Then
                _activePluginWithSettings.ActivateTheaterMode(Nothing)
                _activePluginWithSettings = Nothing
            End If
        Else
            For Each plugin As PluginHost2 In _settingsPlugins
                If refresh Then
                    plugin.RefreshTheaterModes()
                End If
                Dim names As String() = plugin.GetTheaterModeNames()
                For Each candidate As String In names
                    If String.Compare(candidate, name, StringComparison.OrdinalIgnoreCase) = 0 Then
                        _activePluginWithSettings = plugin
                        Return plugin.ActivateTheaterMode(name)
                    End If
                Next
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Provider entries of active plugins that retrieve tags, alone or together with artwork.
    ''' </summary>
    Public Shared Function GetLibraryPlugins() As List(Of ArtworkSourceKind)
        Return GetProviders(New SourceInfo() {SourceInfo.TagRetrieval, SourceInfo.TagOrArtworkRetrieval})
    End Function

    ''' <summary>
    ''' Same first-result rule as RetrieveLyrics, limited to enabled tag plugins; an empty list
    ''' still counts as a result.
    ''' </summary>
    Private Shared Function SearchAlbums(ByVal artist As String, ByVal album As String, ByVal searchText As String, ByVal maxResults As Integer, ByVal startIndex As Integer, ByVal provider As String) As List(Of ArtSearchService.AlbumSearchResult)
        If Not String.IsNullOrEmpty(provider) Then
            For index As Integer = 0 To _activePlugins.Length - 1
                Dim plugin As PluginHost2 = _activePlugins(index)
                If plugin.CacheEnabled Then
                    If plugin._sourceInfo = SourceInfo.TagRetrieval OrElse plugin._sourceInfo = SourceInfo.TagOrArtworkRetrieval Then
                        Dim results As List(Of ArtSearchService.AlbumSearchResult) = plugin.SearchAlbums(artist, album, searchText, maxResults, startIndex, provider)
                        If results IsNot Nothing Then
                            Return results
                        End If
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the other lookups, an empty provider is still passed on to each enabled tag plugin.
    ''' The first non-Nothing entry wins.
    ''' </summary>
    Private Shared Function LookupTrack(ByVal id As String, ByVal provider As String) As TrackEntry2
        For index As Integer = 0 To _activePlugins.Length - 1
            Dim plugin As PluginHost2 = _activePlugins(index)
            If plugin.CacheEnabled Then
                If plugin._sourceInfo = SourceInfo.TagRetrieval OrElse plugin._sourceInfo = SourceInfo.TagOrArtworkRetrieval Then
                    Dim entry As TrackEntry2 = plugin.LookupTrack(id, provider)
                    If entry IsNot Nothing Then
                        Return entry
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Provider entries of active plugins that retrieve artwork, alone or together with tags.
    ''' </summary>
    Public Shared Function GetSourcePlugins() As List(Of ArtworkSourceKind)
        Return GetProviders(New SourceInfo() {SourceInfo.ArtworkRetrieval, SourceInfo.TagOrArtworkRetrieval})
    End Function

    ''' <summary>
    ''' The first non-empty path from an enabled artwork plugin wins; FilePath2.Empty when the
    ''' provider is empty or no plugin answers.
    ''' </summary>
    Private Shared Function RetrieveArtwork(ByVal artist As String, ByVal album As String, ByVal provider As String) As FilePath2
        If Not String.IsNullOrEmpty(provider) Then
            For index As Integer = 0 To _activePlugins.Length - 1
                Dim plugin As PluginHost2 = _activePlugins(index)
                If plugin.CacheEnabled Then
                    If plugin._sourceInfo = SourceInfo.ArtworkRetrieval OrElse plugin._sourceInfo = SourceInfo.TagOrArtworkRetrieval Then
                        Dim artwork As FilePath2 = plugin.GetArtwork(artist, album, provider)
                        If Not artwork.IsEmpty() Then
                            Return artwork
                        End If
                    End If
                End If
            Next
        End If
        Return FilePath2.Empty
    End Function

    ''' <summary>
    ''' Waits at most 5000 ms for the scan, then goes on with whatever active array exists. The
    ''' first plugin returning a list wins; otherwise an empty array, never Nothing.
    ''' </summary>
    Public Shared Function GetFilesFromPlugins(ByVal query As String, ByVal includeAll As Boolean) As FilePath2()
        _loadCompleted.WaitOne(5000)
        For index As Integer = 0 To _activePlugins.Length - 1
            Dim files As List(Of FilePath2) = _activePlugins(index).GetFiles(query, includeAll)
            If files IsNot Nothing Then
                Return files.ToArray()
            End If
        Next
        Return New FilePath2(-1) {}
    End Function

    ''' <summary>
    ''' types holds one or two kinds, and the second is checked only when the length is 2. Each name
    ''' in a matching plugin's _warnings becomes one parsed provider entry.
    ''' </summary>
    Private Shared Function GetProviders(ByVal types As SourceInfo()) As List(Of ArtworkSourceKind)
        Dim providers As New List(Of ArtworkSourceKind)
        For index As Integer = 0 To _activePlugins.Length - 1
            If _activePlugins(index)._sourceInfo = types(0) OrElse (types.Length = 2 AndAlso _activePlugins(index)._sourceInfo = types(1)) Then
                For Each name As String In _activePlugins(index)._warnings
                    providers.Add(ProviderEntry.ParseProvider(name))
                Next
            End If
        Next
        Return providers
    End Function

    ''' <summary>
    ''' Binds the panel to each active plugin whose _pathHash equals the panel category. If several
    ''' match, the last one becomes HostPlugin, and colours are updated only for enabled plugins.
    ''' </summary>
    Public Shared Sub AttachPanel(ByVal panel As ThemedPanel)
        For index As Integer = 0 To _activePlugins.Length - 1
            Dim plugin As PluginHost2 = _activePlugins(index)
            If plugin._pathHash = panel.GetCategory() Then
                panel.HostPlugin = plugin
                If plugin.CacheEnabled Then
                    plugin.UpdateItemColor(panel)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Forwards to FlushPending on each active plugin, in array order.
    ''' </summary>
    Public Shared Sub NotifyPluginsStart()
        For index As Integer = 0 To _activePlugins.Length - 1
            _activePlugins(index).FlushPending()
        Next
    End Sub

    ''' <summary>
    ''' Forwards to FlushPendingRange on each active plugin, in array order.
    ''' </summary>
    Public Shared Sub NotifyPluginsStop()
        For index As Integer = 0 To _activePlugins.Length - 1
            _activePlugins(index).FlushPendingRange()
        Next
    End Sub

    ''' <summary>
    ''' Every active plugin gets the track change, whether or not it is enabled.
    ''' </summary>
    Public Shared Sub DispatchNotification(ByVal track As PlaybackService.TrackChangedInfo)
        For index As Integer = 0 To _activePlugins.Length - 1
            _activePlugins(index).SendEvent(track)
        Next
    End Sub

    Public Shared Sub DispatchCommand(ByVal changedFiles As FileEvent)
        DispatchCommand(changedFiles, Nothing, True)
    End Sub

    ''' <summary>
    ''' Foreground events are always delivered. Background ones are delivered only while
    ''' ShutdownState is below 3. In both cases only enabled plugins receive them.
    ''' </summary>
    Public Shared Sub DispatchCommand(ByVal changedFiles As FileEvent, ByVal source As String, ByVal isBackground As Boolean)
        If CInt(Program.ShutdownState) < 3 OrElse Not isBackground Then
            For index As Integer = 0 To _activePlugins.Length - 1
                If _activePlugins(index).CacheEnabled Then
                    _activePlugins(index).SendEvent(changedFiles, source, isBackground)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Orders _allPlugins by _filePath, ignoring case.
    ''' </summary>
    Private NotInheritable Class PluginNameComparer
        Inherits Comparer(Of PluginHost2)

        Public Overrides Function Compare(ByVal x As PluginHost2, ByVal y As PluginHost2) As Integer
            Return String.Compare(x._filePath, y._filePath, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' Delegate types held in the lock-free handler fields above.
    ''' </summary>
    Public Delegate Sub PluginEventHandler(ByVal plugin As PluginHost2)
    Public Delegate Sub PluginMessageHandler(ByVal binding As ControlBinding)
End Class
