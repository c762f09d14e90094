Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

#Region "Main menu"
    ''' <summary>
    ''' These four edit-menu items are kept as fields because mainMenu_DropDownOpening reaches them
    ''' directly to enable or show them for the current tab each time any menu opens.
    ''' </summary>
    Private ReadOnly sendToMenuItem As New SendToMenuItem(FileAutoSelectMode.None, False)
    Private ReadOnly addToPlaylistMenuItem As New SendToPlaylistMenuItem(FileAutoSelectMode.None)
    Private ReadOnly ratingMenuItem As New RatingMenuItem(True)
    Private ReadOnly listMenuItem As New ListMenuItem()

    ''' <summary>
    ''' The main menu: MusicBee (file and library), Edit, View, Controls, Tools and Help. Every
    ''' entry is a command item that runs its ApplicationCommand through Commands.Invoke (the
    ''' library's backup and import and the about box, which have no command, open their dialogs);
    ''' the shortcut keys are set from the key bindings each time a menu opens.
    ''' </summary>
    Private Sub CreateMainMenu()
        ' Layout is suspended while the six menus are built and styled, and the ResumeLayout at
        ' the end lays out the bar once for all of it.
        mainMenu.SuspendLayout()
        ' NewMenu hooks each menu it builds, including the nested Library submenu, to
        ' mainMenu_DropDownOpening, so nested menus also get their keys refreshed on opening.
        Dim fileMenu As Controls.CustomToolStripMenuItem = NewMenu(Localisation.GetTranslation("Main.menu.MusicBee", "MusicBee"),
            NewItem("Main.menu.NePl", "New Playlist", ApplicationCommand.FileNewPlaylist),
            NewItem("Main.menu.NeAuPl", "New Auto-Playlist", ApplicationCommand.FileNewAutoPlaylist),
            NewItem("Main.menu.NeRaPl", "New Radio Playlist", ApplicationCommand.FileNewRadioPlaylist),
            NewItem("Main.menu.NePlFo", "New Playlist Folder", ApplicationCommand.FileNewPlaylistFolder),
            New ToolStripSeparator,
            NewItem("Main.menu.NewTab", "New Tab", ApplicationCommand.FileNewTab),
            NewItem("Main.menu.ClTab", "Close Tab", ApplicationCommand.FileCloseTab),
            New ToolStripSeparator,
            NewItem("Main.menu.OpUrl", "Open Stream URL...", ApplicationCommand.FileOpenUrl),
            NewItem("Main.menu.ScFoNeFi", "Scan Folders for New Files...", ApplicationCommand.FileScanNewMedia),
            NewItem("Main.menu.CrLi", "Create Library...", ApplicationCommand.FileCreateLibrary),
            NewMenu(Localisation.GetTranslation("Main.tree.Library", "Library"),
                New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.BaLi", "Backup Library"), Sub() MusicBeeApplication.DialogWindows.OpenLibraryBackupDialog()),
                New Controls.CustomToolStripMenuItem(String.Format(Localisation.GetTranslation("IMP.msg.Imfr0", "Import from {0}"), "iTunes"), Sub() ShowDialogWindow(New ExternalLibraryImportDialog("iTunes"))),
                New Controls.CustomToolStripMenuItem(String.Format(Localisation.GetTranslation("IMP.msg.Imfr0", "Import from {0}"), "Windows Media Player"), Sub() ShowDialogWindow(New ExternalLibraryImportDialog("Windows Media Player")))),
            New ToolStripSeparator,
            NewItem("Main.menu.Restart", "Restart", ApplicationCommand.GeneralRestart),
            NewItem("Main.menu.Exit", "Exit", ApplicationCommand.GeneralExitApplication))
        ' The rating, add-to-playlist, send-to and list items are the field instances rather than
        ' new ones, so the enabled and visible states set on opening appear here.
        Dim editMenu As Controls.CustomToolStripMenuItem = NewMenu(Localisation.GetTranslation("Main.menu.Edit", "Edit"),
            NewItem("Main.menu.Edit.2", "Edit", ApplicationCommand.EditProperties),
            NewItem("Main.menu.Undo", "Undo", ApplicationCommand.EditUndo),
            New ToolStripSeparator,
            NewItem("Main.menu.Copy", "Copy", ApplicationCommand.EditCopy),
            NewItem("Main.menu.Paste", "Paste", ApplicationCommand.EditPaste),
            NewItem("Main.menu.SeAll", "Select All", ApplicationCommand.EditSelectAll),
            New ToolStripSeparator,
            ratingMenuItem, addToPlaylistMenuItem, sendToMenuItem, listMenuItem,
            New ToolStripSeparator,
            NewItem("Main.menu.CuSe", "Custom Search...", ApplicationCommand.EditCustomSearch),
            NewItem("Main.menu.ConCusTag", "Configure Fields...", ApplicationCommand.EditConfigureCustomTags),
            NewItem("Main.menu.EdPre", "Edit Preferences", ApplicationCommand.EditPreferences))
        ' The first four entries are the layout choices; viewMenu_DropDownOpening inserts add-on
        ' layouts from index 4, so any entry added above the first separator changes where they
        ' land.
        Dim viewMenu As Controls.CustomToolStripMenuItem = NewMenu(Localisation.GetTranslation("Main.menu.View", "View"),
            NewItem("Main.menu.TrDe", "Track Details", ApplicationCommand.ViewLayoutTrackDetails),
            NewItem("Main.menu.AlAndTr", "Album and Tracks", ApplicationCommand.ViewLayoutAlbumAndTracks),
            NewItem("Main.menu.AlbArt", "Album Covers", ApplicationCommand.ViewLayoutArtwork),
            NewItem("Main.menu.Artists", "Artists", ApplicationCommand.ViewLayoutArtists),
            New ToolStripSeparator,
            NewItem("Main.menu.LePa", "Left Panel", ApplicationCommand.ViewToggleLeftPanel),
            NewItem("Main.menu.RiPa", "Right Panel", ApplicationCommand.ViewToggleRightPanel),
            NewItem("Main.menu.HeBa", "Header Bar", ApplicationCommand.ViewToggleShowHeaderBar),
            NewItem("Main.menu.StBa", "Status Bar", ApplicationCommand.ViewToggleNowPlayingBar),
            NewItem("Main.menu.Visual", "Visualiser", ApplicationCommand.ViewToggleVisualiser),
            New SkinsMenuItem(Localisation.GetTranslation("Main.menu.Skins", "Skins")),
            New ToolStripSeparator,
            NewItem("Main.menu.Equal", "Equaliser", ApplicationCommand.ViewEqualiser),
            NewItem("Main.menu.MiPl", "Mini Player", ApplicationCommand.ViewToggleMiniPlayer),
            NewItem("Main.menu.MiCoPl", "Compact Player", ApplicationCommand.ViewToggleMicroPlayer),
            NewItem("Main.menu.LockD", "Lock Down", ApplicationCommand.ViewToggleLockDown))
        ' PlayerContolsMenuItem is used as named; it heads the Controls menu above the playback
        ' commands.
        Dim controlsMenu As Controls.CustomToolStripMenuItem = NewMenu(Localisation.GetTranslation("Main.menu.Controls", "Controls"),
            New PlayerContolsMenuItem(),
            New ToolStripSeparator,
            NewItem("Main.menu.PlPa", "Play/Pause", ApplicationCommand.PlaybackPlayPause),
            NewItem("Main.menu.Stop", "Stop", ApplicationCommand.PlaybackStop),
            NewItem("Main.menu.StafCu", "Stop after Current", ApplicationCommand.PlaybackStopAfterCurrent),
            NewItem("Main.menu.PrTr", "Previous Track", ApplicationCommand.PlaybackPreviousTrack),
            NewItem("Main.menu.NeTr", "Next Track", ApplicationCommand.PlaybackNextTrack),
            NewItem("Main.menu.PlayShuf", "Play All Shuffled", ApplicationCommand.PlaybackPlayAllShuffled),
            New ToolStripSeparator,
            NewItem("Main.menu.VoUp", "Volume Up", ApplicationCommand.PlaybackVolumeUp),
            NewItem("Main.menu.VoDo", "Volume Down", ApplicationCommand.PlaybackVolumeDown),
            NewItem("Main.menu.VoMu", "Volume Mute", ApplicationCommand.PlaybackVolumeMute),
            New ToolStripSeparator,
            NewItem("Main.menu.Shuffle", "Shuffle", ApplicationCommand.GeneralToggleShuffle),
            NewItem("Main.menu.Repeat", "Repeat", ApplicationCommand.GeneralToggleRepeatMode),
            NewItem("Main.menu.AuDJ", "Auto-DJ", ApplicationCommand.PlaybackStartAutoDj),
            NewItem("Main.menu.AcAu", "Activate Auto-Shutdown", ApplicationCommand.GeneralActivateAutoShutdown))
        ' AutoTagByTrackMenuItem is its own item type among the command items.
        Dim toolsMenu As Controls.CustomToolStripMenuItem = NewMenu(Localisation.GetTranslation("Main.menu.Tools", "Tools"),
            NewItem("Main.menu.AubyAl", "Auto-Tag by Album", ApplicationCommand.ToolsAutoTagAlbum),
            New AutoTagByTrackMenuItem(),
            NewItem("Main.menu.AuNu", "Auto-Number...", ApplicationCommand.ToolsAutoNumber),
            NewItem("Main.menu.SeRe", "Search and Replace...", ApplicationCommand.ToolsTagSearchAndReplace),
            NewItem("Main.menu.Capit", "Capitalise", ApplicationCommand.ToolsTagCapitalise),
            New ToolStripSeparator,
            NewItem("Main.menu.OrgFi", "Organise Files...", ApplicationCommand.ToolsAutoOrganise),
            NewItem("Main.menu.FoCo", "Format Converter", ApplicationCommand.ToolsConvertFormat),
            NewItem("Main.menu.VoAn", "Volume Analysis", ApplicationCommand.ToolsAnalyseVolume),
            NewItem("Main.menu.SeFilResc", "File Rescan", ApplicationCommand.ToolsRescan),
            NewItem("Main.menu.LoMiFi", "Locate Missing Files", ApplicationCommand.ToolsLocateMissingFiles),
            NewItem("Main.menu.MaDu", "Manage Duplicates", ApplicationCommand.ToolsManageDuplicates),
            NewItem("Main.menu.AlArMa", "Album Artwork Manager", ApplicationCommand.ToolsAlbumArtworkManager),
            New ToolStripSeparator,
            NewItem("Main.menu.RiCd", "Rip CD", ApplicationCommand.ToolsRipCd),
            NewItem("Main.menu.BuCd", "Burn CD", ApplicationCommand.ToolsBurnCd))
        ' Only the About entry here has no command; it opens its dialog through ShowDialogWindow.
        Dim helpMenu As Controls.CustomToolStripMenuItem = NewMenu(Localisation.GetTranslation("Main.menu.Help", "Help"),
            NewItem("Main.menu.GoBack", "Go Back", ApplicationCommand.GeneralGoBack),
            NewItem("Main.menu.GoForw", "Go Forward", ApplicationCommand.GeneralGoForward),
            NewItem("Main.menu.LoPlTr", "Jump to Playing Track", ApplicationCommand.GeneralGotoNowPlayingTrack),
            NewItem("Main.menu.TrIn", "Track Information", ApplicationCommand.GeneralShowTrackInfo),
            New ToolStripSeparator,
            New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("About.msg.AbMu", "About MusicBee"), Sub() ShowDialogWindow(New HelpAboutDialog())))
        ' This handler is added after the one NewMenu attached, so on each opening the shared
        ' handler runs first, and the add-on layouts are then inserted into the refreshed list.
        AddHandler viewMenu.DropDownOpening, AddressOf viewMenu_DropDownOpening
        ' The position of each menu in this array must match menuNames below, since names are
        ' given by index.
        mainMenu.Items = New ToolStripItem() {fileMenu, editMenu, viewMenu, controlsMenu, toolsMenu, helpMenu}
        ' The names add-ons' menu paths start with: "mnuTools/Name" is an item of the Tools menu.
        Dim menuNames As String() = {"mnuFile", "mnuEdit", "mnuView", "mnuControls", "mnuTools", "mnuHelp"}
        ' Names are assigned index by index. If either array is reordered, a menu gets another's
        ' name, and add-on items are requested under the wrong prefix. For example, Tools at index
        ' 4 gets "mnuTools" and asks for items under "mnuTools/".
        For i As Integer = 0 To menuNames.Length - 1
            mainMenu.Items(i).Name = menuNames(i)
        Next
        mainMenu.Orientation = Orientation.Horizontal
        ' The bar height is 24 pixels at the base DPI, scaled to the display.
        mainMenu.Height = Display.DpiScaledPx(24)
        ' The theme sets different menu-bar colours depending on whether the bar is docked inline,
        ' and the result becomes the default colours.
        mainMenu.Colors.Default = CurrentTheme.SetMenuBarElementColors(PanelConfiguration.MainForm.EffectiveMenuBarDock = MenuDock.Inline)
        ' This is called after orientation, height and colours are set, so the bar picks them all
        ' up.
        mainMenu.UpdateConfiguration()
        mainMenu.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Looks up the translated text, with the English fallback, and wraps it with the command. It
    ''' is Shared because it needs no form state.
    ''' </summary>
    Private Shared Function NewItem(textId As String, text As String, command As ApplicationCommand) As ToolStripCommandItem
        Return New ToolStripCommandItem(Localisation.GetTranslation(textId, text), command)
    End Function

    ''' <summary>
    ''' Shows a dialog modally, owned by this form.
    ''' </summary>
    Private Sub ShowDialogWindow(dialog As Form)
        ' The Using block disposes the dialog after ShowDialog returns, and also if it throws, so
        ' each call needs a fresh dialog instance.
        Using dialog
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' ParamArray lets menus nest inline, as the Library submenu does inside the MusicBee menu.
    ''' </summary>
    Private Function NewMenu(text As String, ParamArray items As ToolStripItem()) As Controls.CustomToolStripMenuItem
        Dim menu As New Controls.CustomToolStripMenuItem(text)
        menu.DropDownItems.AddRange(items)
        ' Every menu built here shares one opening handler, which tells menus apart by the sender.
        AddHandler menu.DropDownOpening, AddressOf mainMenu_DropDownOpening
        Return menu
    End Function

    ''' <summary>
    ''' Before a menu opens its shortcut keys are refreshed, and the entries that act on the
    ''' selection are enabled only when the main panel has one.
    ''' </summary>
    Private Sub mainMenu_DropDownOpening(sender As Object, e As EventArgs)
        ' The handler is only attached through NewMenu, so the sender is always a
        ' ToolStripMenuItem.
        Dim menu = DirectCast(sender, ToolStripMenuItem)
        ' Keys are set at every opening, so changed key bindings show without rebuilding the menu.
        KeyboardHandler.SetMenuKeys(menu.DropDownItems)
        ' TryCast yields Nothing when the main panel is not a file grid; hasSelection is then
        ' False.
        Dim grid = TryCast(currentTab.MainPanel, IMediaFileGrid)
        ' AndAlso keeps GetSelectedFileCount from being called on Nothing.
        Dim hasSelection As Boolean = grid IsNot Nothing AndAlso grid.GetSelectedFileCount() > 0
        ' These states are set whichever menu opens, even though the items sit in Edit.
        ratingMenuItem.Enabled = hasSelection
        addToPlaylistMenuItem.Enabled = hasSelection
        sendToMenuItem.Enabled = hasSelection
        ' The list item is shown only when the tab holds a playlist or the now-playing list; any
        ' other content type hides it.
        listMenuItem.Visible = currentTab.ContentLocation.Type = ContentType.Playlist OrElse currentTab.ContentLocation.Type = ContentType.NowPlaying
        ' The items add-ons register under the menu's name follow its own entries, gathered afresh.
        Dim pluginItems As List(Of ToolStripItem) = Nothing
        ' The items added at the last opening are removed first; without this, each opening would
        ' append another copy. On a menu's first opening TryGetValue finds nothing and nothing is
        ' removed.
        If pluginMenuItems.TryGetValue(menu, pluginItems) Then pluginItems.ForEach(Sub(item) menu.DropDownItems.Remove(item))
        ' Items are requested under the menu's name plus "/". For the Edit menu the prefix is
        ' "mnuEdit/". The fresh list replaces the stored one for this menu.
        pluginMenuItems(menu) = New List(Of ToolStripItem)(PluginManager.GetMenuItems(menu.Name & "/", DirectCast(menu, Controls.CustomToolStripMenuItem)))
        ' Add-on items go after the menu's own entries and separators.
        menu.DropDownItems.AddRange(pluginMenuItems(menu).ToArray())
    End Sub

    ''' <summary>
    ''' This holds, per menu instance, the add-on items last added to it, so the next opening can
    ''' remove exactly those.
    ''' </summary>
    Private ReadOnly pluginMenuItems As New Dictionary(Of ToolStripMenuItem, List(Of ToolStripItem))

    ''' <summary>
    ''' This list is kept apart from pluginMenuItems because these items are inserted mid-menu
    ''' rather than appended.
    ''' </summary>
    Private ReadOnly pluginLayoutItems As New List(Of ToolStripItem)

    ''' <summary>
    ''' The layouts that add-ons register (menu path "mnuView/submnuLayout/...") follow the four
    ''' layout entries at the top of the View menu; they are gathered afresh each time it opens.
    ''' </summary>
    Private Sub viewMenu_DropDownOpening(sender As Object, e As EventArgs)
        ' This handler is attached only to viewMenu, so the cast holds.
        Dim menu = DirectCast(sender, Controls.CustomToolStripMenuItem)
        ' The previous opening's layout items are removed before the list is cleared, so none are
        ' left behind in the menu.
        For Each item As ToolStripItem In pluginLayoutItems
            menu.DropDownItems.Remove(item)
        Next
        pluginLayoutItems.Clear()
        ' Only items under the layout path are taken here; items under plain "mnuView/" are
        ' appended by mainMenu_DropDownOpening.
        pluginLayoutItems.AddRange(PluginManager.GetMenuItems("mnuView/submnuLayout/", menu))
        For i As Integer = 0 To pluginLayoutItems.Count - 1
            ' Each item goes in at 4 + i, keeping the add-on order after the four built-in
            ' layouts. With two add-on layouts they take indexes 4 and 5, and the separator moves
            ' from 4 to 6.
            menu.DropDownItems.Insert(4 + i, pluginLayoutItems(i))
        Next
    End Sub

    ''' <summary>
    ''' Shows or hides the main menu. A menu shown while hidden (from the header bar's menu
    ''' button) drops down at location. Not visible, the menu bar stays only while the
    ''' application is not locked.
    ''' </summary>
    Friend Shared Sub SetMainMenuVisibility(visible As Boolean, location As Object)
        ' Before the main window exists there is no menu to change, so the call does nothing.
        If mainWindow Is Nothing Then Return
        ' lockedDown hides the bar in every case. Otherwise, visible True shows it, and visible
        ' False still shows it unless the application is locked. For example, visible False with
        ' the application unlocked leaves the bar shown.
        mainWindow.mainMenu.Visible = (visible OrElse Not EnvironmentSettings.ApplicationLocked) AndAlso Not lockedDown
    End Sub
#End Region

End Class
