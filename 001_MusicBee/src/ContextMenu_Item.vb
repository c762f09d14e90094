''' <summary>
''' Builds the "Send To" submenu for selected files, plus two sibling menus: one adds files to
''' playlists, the other opens web pages about a file. SendToMenuItem creates all of its command
''' items once in the constructor. Each time its dropdown opens, it matches them to the current
''' external tools, audio editor and connected devices. SetSendToItems then enables or hides items
''' from the selected files and from the source device given to SetPortableDeviceId.
''' SendToPlaylistMenuItem keeps two fixed items and lets a playlist helper fill the rest when the
''' menu opens; one click handler resolves the files from the auto-select mode. OpenWebLinkMenuItems
''' works through shared state: File must hold the target file before a click, and the opening
''' handler finds the ten custom link items by their position at the end of the menu.
''' </summary>
Friend NotInheritable Class SendToMenuItem
    Inherits Controls.CustomToolStripMenuItem

#Region "Constructor"

    ''' <summary>
    ''' autoSelectFiles is pushed into every command item reachable at construction time, and
    ''' disableReorgItems hides the items that would move a file between categories or folders.
    ''' </summary>
    Public Sub New(Optional ByVal autoSelectFiles As FileAutoSelectMode = FileAutoSelectMode.None, Optional ByVal disableReorgItems As Boolean = False)
        MyBase.New(Localisation.GetTranslation("Main.menu.SeTo", "Send To"))

        Me.sendToAutoDjMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.Auto-DJ", "Auto-DJ"), ApplicationCommand.SendToAutoDj)
        Me.sendToLibraryMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.MuLi", "Music Library"), ApplicationCommand.SendToLibrary)
        Me.sendToAudioBooksMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.AudioB", "Audiobooks"), ApplicationCommand.SendToAudioBooks)
        Me.sendToVideoMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.Video", "Video"), ApplicationCommand.SendToVideo)
        Me.sendToInboxMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.Inbox", "Inbox"), ApplicationCommand.SendToInbox)

        ' Kept in a local rather than a field so the disableReorgItems branch can hide it together
        ' with the items it separates.
        Dim itemSeparator0 = New ToolStripSeparator

        Me.sendToFolderMoveMenu = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Fo(M", "Folder (Move)"))
        Me.sendToFolderMoveMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.MFtoF", "Move Files to Folder"), ApplicationCommand.SendToFolderMove)
        Me.sendToFolderMoveOrgMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.MFtoOF", "Move Files to Organised Folder"), ApplicationCommand.SendToOrganisedFolder)
        Me.sendToFolderMoveMenu.DropDownItems.AddRange(New ToolStripItem() {Me.sendToFolderMoveMenuItem, Me.sendToFolderMoveOrgMenuItem})

        Dim itemSeparator1 = New ToolStripSeparator

        Me.sendToFolderCopyMenu = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Fo(C", "Folder (Copy)"))
        Me.sendToFolderCopyMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.CFtoF", "Copy Files to Folder"), ApplicationCommand.SendToFolderCopy)
        Me.sendToFolderCopyOrgMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.CFtoOF", "Copy Files to Organised Folder"), ApplicationCommand.SendToOrganisedFolderCopy)
        Me.sendToFolderCopyMenu.DropDownItems.AddRange(New ToolStripItem() {Me.sendToFolderCopyMenuItem, Me.sendToFolderCopyOrgMenuItem})

        Me.sendToFolderReplaceMenu = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.FoRepl", "Folder (Replace)"))
        Me.sendToReplaceSelectSourceMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.RFiInFoSS", "Replace the Selected File..."), ApplicationCommand.SendToReplaceFileSelectSource)
        Me.sendToReplaceSelectTargetMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.RFiInFoST", "Use the Selected File to Replace another File..."), ApplicationCommand.SendToReplaceFileSelectTarget)
        Me.sendToFolderReplaceMenu.DropDownItems.AddRange(New ToolStripItem() {Me.sendToReplaceSelectSourceMenuItem, Me.sendToReplaceSelectTargetMenuItem})

        Me.sendToDeviceMenu = New SendToDeviceMenuItem
        Me.sendToDeviceSeparator = New ToolStripSeparator
        Me.sendToClipboardMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.Clipboard", "Clipboard"), ApplicationCommand.SendToClipboard)

        Me.sendToExternalToolsMenu = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ExTo", "External Tool"))
        For i = 0 To 7
            ' The command for slot i is SendToExternalTool1 + i, so the eight tool commands
            ' must be consecutive in ApplicationCommand. Text stays empty until the dropdown
            ' opens.
            Me.sendToExternalToolsMenuItem(i) = New ToolStripCommandItem("", ApplicationCommand.SendToExternalTool1 + i)
        Next
        ' Text stays empty here too; the opening handler sets it from the configured editor's file
        ' name each time.
        Me.sendToAudioEditorToolMenuItem = New ToolStripCommandItem("", ApplicationCommand.SendToExternalAudioEditor)

        Me.sendToFileScannerMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.SeFilResc", "File Rescan"), ApplicationCommand.ToolsRescan)
        Me.sendToFileConvertMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.FoCo", "Format Converter"), ApplicationCommand.ToolsConvertFormat)
        Me.sendToVolumeAnalysisMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.VoAn", "Volume Analysis"), ApplicationCommand.ToolsAnalyseVolume)

        ' Only visibility is changed, so SetSendToItems can still set Enabled on these hidden
        ' items without showing them again.
        If disableReorgItems Then
            Me.sendToLibraryMenuItem.Visible = False
            Me.sendToAudioBooksMenuItem.Visible = False
            Me.sendToVideoMenuItem.Visible = False
            Me.sendToInboxMenuItem.Visible = False
            itemSeparator0.Visible = False
            itemSeparator1.Visible = False
            Me.sendToFolderMoveMenu.Visible = False
            Me.sendToFolderCopyMenu.Visible = False
            Me.sendToFolderReplaceMenu.Visible = False
        End If

        ' The order of this array is the on-screen order of the submenu. The unnamed separator
        ' after the Inbox item has no field, so nothing outside this call can reach it.
        Me.DropDownItems.AddRange({Me.sendToAutoDjMenuItem, itemSeparator0,
                                  Me.sendToLibraryMenuItem, Me.sendToAudioBooksMenuItem, Me.sendToVideoMenuItem, Me.sendToInboxMenuItem, New ToolStripSeparator(),
                                  Me.sendToFolderMoveMenu, Me.sendToFolderCopyMenu, sendToFolderReplaceMenu, itemSeparator1, Me.sendToDeviceMenu, sendToDeviceSeparator,
                      Me.sendToClipboardMenuItem,
                      Me.sendToAudioEditorToolMenuItem, Me.sendToFileConvertMenuItem, Me.sendToFileScannerMenuItem, Me.sendToVolumeAnalysisMenuItem,
                      Me.sendToExternalToolsMenu
                     })
        ' The eight tool items start as direct children, after the External Tool submenu, so the
        ' auto-select loop below reaches them. The opening handler later moves them between this
        ' collection and the submenu.
        Me.DropDownItems.AddRange(Me.sendToExternalToolsMenuItem)

        ' Only direct children and one level of submenu children are visited. Items that
        ' SendToDeviceMenuItem.Reset creates later never get this mode. Command items are tested
        ' first, so the device menu, which is itself a command item, gets the mode as a leaf.
        If autoSelectFiles <> FileAutoSelectMode.None Then
            For Each menuItem As ToolStripItem In Me.DropDownItems
                If TypeOf menuItem Is ToolStripCommandItem Then
                    CType(menuItem, ToolStripCommandItem).AutoSelectFiles = autoSelectFiles
                ElseIf TypeOf menuItem Is Controls.CustomToolStripMenuItem Then
                    For Each subMenuItem As ToolStripItem In CType(menuItem, Controls.CustomToolStripMenuItem).DropDownItems
                        If TypeOf subMenuItem Is ToolStripCommandItem Then CType(subMenuItem, ToolStripCommandItem).AutoSelectFiles = autoSelectFiles
                    Next
                End If
            Next
        End If

        ' The settings-dependent text and visibility are applied only when the dropdown opens, so
        ' changes to tools or devices show up at the next opening without rebuilding the menu.
        AddHandler Me.DropDownOpening, AddressOf Me.sendToMenu_DropDownOpening
    End Sub

#End Region

#Region "Instance Declarations"

    ''' <summary>
    ''' Read only when the dropdown opens, where it is copied into the rescan item's Tag. A value
    ''' set after the menu is open takes effect at the next opening.
    ''' </summary>
    Public SourceFolder As FolderLocation = FolderLocation.Empty
    Private ReadOnly sendToAutoDjMenuItem As ToolStripCommandItem
    Private ReadOnly sendToLibraryMenuItem, sendToAudioBooksMenuItem, sendToVideoMenuItem, sendToInboxMenuItem As ToolStripCommandItem
    Private ReadOnly sendToFolderMoveMenu As Controls.CustomToolStripMenuItem, sendToFolderMoveMenuItem, sendToFolderMoveOrgMenuItem As ToolStripCommandItem
    Private ReadOnly sendToFolderCopyMenu As Controls.CustomToolStripMenuItem, sendToFolderCopyMenuItem, sendToFolderCopyOrgMenuItem As ToolStripCommandItem
    Private ReadOnly sendToFolderReplaceMenu As Controls.CustomToolStripMenuItem, sendToReplaceSelectSourceMenuItem, sendToReplaceSelectTargetMenuItem As ToolStripCommandItem
    Private ReadOnly sendToDeviceMenu As SendToDeviceMenuItem
    Private ReadOnly sendToDeviceSeparator As ToolStripSeparator
    Private ReadOnly sendToClipboardMenuItem As ToolStripCommandItem
    Private ReadOnly sendToExternalToolsMenu As Controls.CustomToolStripMenuItem
    ''' <summary>
    ''' Eight slots, indexed 0 to 7, matching the settings slots read in the opening handler.
    ''' </summary>
    Private ReadOnly sendToExternalToolsMenuItem(7) As ToolStripCommandItem
    Private ReadOnly sendToAudioEditorToolMenuItem As ToolStripCommandItem
    Private ReadOnly sendToFileScannerMenuItem As ToolStripCommandItem, sendToFileConvertMenuItem As ToolStripCommandItem, sendToVolumeAnalysisMenuItem As ToolStripCommandItem

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Runs on every opening. It reapplies the menu keys, snapshots SourceFolder, places the
    ''' external tools, labels the audio editor and rebuilds the device item, so nothing here relies
    ''' on the state left by the last opening.
    ''' </summary>
    Private Sub sendToMenu_DropDownOpening(sender As Object, e As EventArgs)
        KeyboardHandler.SetMenuKeys(Me.DropDownItems)

        Me.sendToFileScannerMenuItem.Tag = Me.SourceFolder

        Dim externalToolCount As Integer = 0
        For i = 0 To 7
            ' A slot counts as configured only when it has both a name and a location; hidden
            ' slots keep their last text, which is harmless while they are invisible.
            If String.IsNullOrEmpty(Settings.EnvironmentConfiguration.ExternalTools.ToolName(i)) OrElse Settings.EnvironmentConfiguration.ExternalTools.ToolLocation(i).IsEmpty Then
                Me.sendToExternalToolsMenuItem(i).Visible = False
            Else
                externalToolCount += 1
                Me.sendToExternalToolsMenuItem(i).Visible = True
                Me.sendToExternalToolsMenuItem(i).Text = Settings.EnvironmentConfiguration.ExternalTools.ToolName(i)
            End If
        Next
        ' Three or fewer configured tools are shown inline at the end of the dropdown; more go
        ' into the External Tool submenu. For example, tools in slots 0, 2 and 5 give a count of 3
        ' and stay inline, while a fourth one moves all eight items into the submenu. Adding a
        ' ToolStripItem to another collection removes it from its previous owner, so each call
        ' moves the items rather than copying them.
        If externalToolCount <= 3 Then
            Me.sendToExternalToolsMenu.Visible = False
            Me.DropDownItems.AddRange(Me.sendToExternalToolsMenuItem)
        Else
            Me.sendToExternalToolsMenu.Visible = True
            Me.sendToExternalToolsMenu.DropDownItems.AddRange(Me.sendToExternalToolsMenuItem)
        End If

        ' The text is set even when no editor is configured; visibility then depends only on
        ' whether the location is empty.
        Me.sendToAudioEditorToolMenuItem.Text = Settings.EnvironmentConfiguration.ExternalTools.EditorLocation.FilenameWithoutExtension
        Me.sendToAudioEditorToolMenuItem.Visible = Not Settings.EnvironmentConfiguration.ExternalTools.EditorLocation.IsEmpty

        ' Reset disposes and rebuilds the device entries from the current device list, so a device
        ' that connects or disconnects shows up correctly at the next opening.
        If Media.StorageManager.ActiveDevices.Count > 0 Then
            Me.sendToDeviceMenu.Reset()
            Me.sendToDeviceSeparator.Visible = True
            Me.sendToDeviceMenu.Visible = True
        Else
            Me.sendToDeviceSeparator.Visible = False
            Me.sendToDeviceMenu.Visible = False
        End If
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Nothing means the selection comes from the library. Any other value is compared with the
    ''' library root path in SetSendToItems to decide whether the files come from a device.
    ''' </summary>
    Private sourcePortableDeviceId As String = Nothing
    Public Sub SetPortableDeviceId(ByVal sourcePortableDeviceId As String)
        Me.sourcePortableDeviceId = sourcePortableDeviceId
    End Sub

    ''' <summary>
    ''' Starts from a fixed baseline: the category items are disabled, the tool items are enabled
    ''' and the replace menu is shown only for exactly one file. Each file can then only enable a
    ''' category item it does not already belong to, while podcast, subscription, missing or web
    ''' files turn items off. Call it before the menu opens, once per selection.
    ''' </summary>
    Public Sub SetSendToItems(ByVal files As IList(Of Media.MediaFile))
        Me.sendToLibraryMenuItem.Enabled = False
        Me.sendToAudioBooksMenuItem.Enabled = False
        Me.sendToVideoMenuItem.Enabled = False
        Me.sendToInboxMenuItem.Enabled = False
        Me.sendToFolderReplaceMenu.Visible = files.Count = 1
        Me.sendToFileScannerMenuItem.Enabled = True
        Me.sendToFileConvertMenuItem.Enabled = True
        Me.sendToVolumeAnalysisMenuItem.Enabled = True
        Me.sendToDeviceMenu.Enabled = True

        ' A source id that differs from the library root path (ignoring case) means the files come
        ' from a device, so library-only actions are switched off.
        If Me.sourcePortableDeviceId IsNot Nothing AndAlso String.Compare(Me.sourcePortableDeviceId, Media.Library.RootFolderPath.RootFolderPath, StringComparison.OrdinalIgnoreCase) <> 0 Then
            ' device selected - do not enable any menu items
            Me.sendToVideoMenuItem.Visible = False
            Me.sendToFolderMoveMenu.Enabled = False
            Me.sendToFolderCopyMenu.Enabled = False
            Me.sendToFolderReplaceMenu.Enabled = False
            ' USB drives keep the scan, convert and analysis tools; other portable device types
            ' lose them as well.
            If Media.StorageManager.GetStorageByDeviceId(Me.sourcePortableDeviceId).PortableDeviceType <> Media.PortableDeviceType.UsbDrive Then
                Me.sendToFileScannerMenuItem.Enabled = False
                Me.sendToFileConvertMenuItem.Enabled = False
                Me.sendToVolumeAnalysisMenuItem.Enabled = False
            End If
            ' With a device source, the device item is enabled only when it is a single command,
            ' which means one device is connected; a menu listing several devices is disabled.
            Me.sendToDeviceMenu.Enabled = Not Me.sendToDeviceMenu.HasDropDownItems
        Else
            Me.sendToVideoMenuItem.Visible = True
            Me.sendToFolderMoveMenu.Enabled = True
            Me.sendToFolderCopyMenu.Enabled = True
            Me.sendToFolderReplaceMenu.Enabled = True

            Dim categoryLocked As Boolean = False
            For Each mediaFile As Media.MediaFile In files
                ' One-line If with Else If: a file outside Music enables Send to Library, while a
                ' Music file disables Folder (Move) when the library keeps files organised. For
                ' example, one Music file plus one AudioBook file still enables the library item
                ' because of the second file.
                If mediaFile.Category <> Media.MediaCategory.Music Then Me.sendToLibraryMenuItem.Enabled = True Else If Media.Library.KeepOrganised Then Me.sendToFolderMoveMenu.Enabled = False
                If mediaFile.Category <> Media.MediaCategory.AudioBook Then Me.sendToAudioBooksMenuItem.Enabled = True

                ' One non-video file hides the Video item for the whole selection, and later files
                ' never show it again because this branch sets only Visible. A video file outside
                ' the Video category enables the item.
                If Not Media.File.IsVideoFile(mediaFile.Url) Then
                    Me.sendToVideoMenuItem.Visible = False
                ElseIf mediaFile.Category <> Media.MediaCategory.Video Then
                    Me.sendToVideoMenuItem.Enabled = True
                End If

                If mediaFile.Category <> Media.MediaCategory.Inbox Then Me.sendToInboxMenuItem.Enabled = True
                ' Podcast files turn off every category and folder action and hide Video,
                ' whichever other files are selected.
                If mediaFile.Category = Media.MediaCategory.Podcast Then
                    categoryLocked = True
                    Me.sendToLibraryMenuItem.Enabled = False
                    Me.sendToInboxMenuItem.Enabled = False
                    Me.sendToAudioBooksMenuItem.Enabled = False
                    Me.sendToVideoMenuItem.Visible = False
                    Me.sendToFolderMoveMenu.Enabled = False
                    Me.sendToFolderCopyMenu.Enabled = False
                    Me.sendToFolderReplaceMenu.Enabled = False
                Else
                    ' Non-podcast files that came from a subscription download job also lock the
                    ' categories and block moving, but copying and replacing stay available.
                    Dim Job As Media.DownloadJob = Media.DownloadManager.GetJobFromFile(mediaFile)
                    If Job IsNot Nothing AndAlso Job.Category = Media.DownloadCategory.Subscription Then
                        categoryLocked = True
                        Me.sendToFolderMoveMenu.Enabled = False
                        Me.sendToLibraryMenuItem.Enabled = False
                        Me.sendToInboxMenuItem.Enabled = False
                        Me.sendToAudioBooksMenuItem.Enabled = False
                    End If
                End If
                ' Files that are missing or addressed by a web URL have no local file to move or
                ' copy.
                If mediaFile.IsMissing OrElse mediaFile.Url.Scheme = UrlScheme.Web Then
                    Me.sendToFolderMoveMenu.Enabled = False
                    Me.sendToFolderCopyMenu.Enabled = False
                End If
            Next
            ' A later file must not enable again what a podcast or subscription file disabled.
            If categoryLocked Then
                Me.sendToLibraryMenuItem.Enabled = False
                Me.sendToInboxMenuItem.Enabled = False
                Me.sendToAudioBooksMenuItem.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches every device target between a plain copy and a playlist copy. It does nothing while
    ''' the device item is disabled, for example for a device source with several devices connected.
    ''' </summary>
    Public Sub SetSendToDevicePlaylist(ByVal enabled As Boolean)
        If Me.sendToDeviceMenu.Enabled Then
            Dim command As ApplicationCommand = If(enabled, ApplicationCommand.DevicePlaylistCopySelectedFiles, ApplicationCommand.DeviceCopySelectedFiles)
            ' With several devices the command lives on each child item, whose Tag holds its
            ' device id; with one device it lives on the item itself, tagged in Reset.
            If Me.sendToDeviceMenu.HasDropDownItems Then
                ' Every child here is a ToolStripCommandItem created by Reset, so the typed loop
                ' variable holds.
                For Each item As ToolStripCommandItem In Me.sendToDeviceMenu.DropDownItems
                    item.SetCommand(command)
                Next
            Else
                Me.sendToDeviceMenu.SetCommand(command)
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The device entry under Send To. It shows one command for a single connected device, or a
    ''' submenu of devices when there are several, and is rebuilt by Reset at each opening.
    ''' </summary>
    Private NotInheritable Class SendToDeviceMenuItem
        Inherits ToolStripCommandItem

        Public Sub New()
            MyBase.New(Localisation.GetTranslation("Main.menu.CotoDe", "Copy to Device"), ApplicationCommand.None)
        End Sub

        Public Sub Reset()
            ' Layout is suspended so the dispose and re-add of many items does not relayout the
            ' dropdown after each change.
            Me.DropDown.SuspendLayout()
            ' Disposing a ToolStripItem removes it from its owner's collection, so the loop walks
            ' backwards to keep the remaining indices valid.
            For i As Integer = Me.DropDownItems.Count - 1 To 0 Step -1
                Me.DropDownItems(i).Dispose()
            Next
            Me.ToolTipText = Localisation.GetTranslation("Main.help.Ctsftadatt", "Copy the selected files to a device according to the device settings, converting on-the-fly as needed.")
            ' With no devices, the item becomes a plain "Device" entry with no command. The
            ' opening handler hides it in that case anyway.
            If Media.StorageManager.ActiveDevices.Count = 0 Then
                Me.Text = Localisation.GetTranslation("Main.menu.Device", "Device")
                Me.SetCommand(ApplicationCommand.None)
            ElseIf Media.StorageManager.ActiveDevices.Count = 1 Then
                ' One device: the item itself carries the copy command and the device id in Tag,
                ' and has no dropdown.
                Me.Text = String.Format(Localisation.GetTranslation("Main.menu.De0", "Device {0}"), Media.StorageManager.ActiveDevices(0).NamedDeviceLabel(True))
                Me.SetCommand(ApplicationCommand.DeviceCopySelectedFiles)
                Me.Tag = Media.StorageManager.ActiveDevices(0).PortableDeviceId
            ElseIf Media.StorageManager.ActiveDevices.Count > 1 Then
                ' Several devices: the parent has no command, and each child carries the copy
                ' command with its own device id, so a click targets that device.
                Me.Text = Localisation.GetTranslation("Main.menu.Device", "Device")
                Me.SetCommand(ApplicationCommand.None)
                For Each storage As Media.Storage In Media.StorageManager.ActiveDevices
                    Me.DropDownItems.Add(New ToolStripCommandItem(storage.NamedDeviceLabel(True), ApplicationCommand.DeviceCopySelectedFiles, False, storage.PortableDeviceId))
                Next
            End If
            Me.DropDown.ResumeLayout()
        End Sub

    End Class

End Class

''' <summary>
''' Menu that adds files to a playlist. Its dropdown is filled when it opens, and holding Ctrl keeps
''' it open so several playlists can be picked in one visit.
''' </summary>
Friend NotInheritable Class SendToPlaylistMenuItem
    Inherits Controls.CustomToolStripMenuItem

    Public Sub New(Optional ByVal autoSelectFiles As FileAutoSelectMode = FileAutoSelectMode.None)
        MyBase.New()

        ' The translated text has its ellipsis removed because this item opens a submenu, not a
        ' dialog.
        Me.Text = Localisation.GetTranslation("XBOX.menu.AddToPlay", "Add to Playlist...").Replace("...", "")
        Me.autoSelectFilesValue = autoSelectFiles

        Me.sendToNewPlaylistMenuSeparator = New ToolStripSeparator
        ' The two fixed items get the auto-select mode and file list here and through the
        ' properties below; items added by the playlist helper are handled by the shared click
        ' handler instead.
        Me.sendToNewPlaylistMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.<NPl", "<New Playlist>"), ApplicationCommand.SendToNewPlaylist, autoSelectFiles, Nothing)

        Me.sendToExternalPlaylistMenuSeparator = New ToolStripSeparator
        ' The Tag holds the translated name of the playlists tag field and is set once at
        ' construction.
        Me.sendToExternalPlaylistMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.ExtPlay", "External Playlist..."), ApplicationCommand.PlaylistExport, autoSelectFiles, Nothing) With {.Tag = Localisation.GetTranslation(Media.TagCode.Playlists, "Playlist")}

        ' Only the first separator is added now; the playlist helper lays out the rest of the
        ' dropdown on opening.
        Me.DropDownItems.Add(Me.sendToNewPlaylistMenuSeparator)

        AddHandler Me.DropDownOpening, AddressOf Me.sendToMenu_DropDownOpening
        ' KeyboardHandler is shared, so this subscription outlives the menu unless Dispose removes
        ' it.
        AddHandler KeyboardHandler.CtrlKeyChanged, AddressOf Me.KeyboardHandler_CtrlKeyChanged
    End Sub

    ''' <summary>
    ''' Both handlers are removed before the base dispose so the shared Ctrl-key event no longer
    ''' calls into a disposed item.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler Me.DropDownOpening, AddressOf Me.sendToMenu_DropDownOpening
        RemoveHandler KeyboardHandler.CtrlKeyChanged, AddressOf Me.KeyboardHandler_CtrlKeyChanged
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' The setter forwards the mode to the two fixed items. The click handler for other playlist
    ''' items reads autoSelectFilesValue, so all of them follow the same mode.
    ''' </summary>
    Public Property AutoSelectFiles As FileAutoSelectMode
        Get
            Return autoSelectFilesValue
        End Get
        Set(ByVal value As FileAutoSelectMode)
            sendToNewPlaylistMenuItem.AutoSelectFiles = value
            sendToExternalPlaylistMenuItem.AutoSelectFiles = value
            autoSelectFilesValue = value
        End Set
    End Property
    ''' <summary>
    ''' Used only when the mode is CustomFiles; it is forwarded to the fixed items and read by the
    ''' click handler for the rest.
    ''' </summary>
    Public Property Files As IList(Of Media.MediaFile)
        Get
            Return filesValue
        End Get
        Set(ByVal value As IList(Of Media.MediaFile))
            sendToNewPlaylistMenuItem.Files = value
            sendToExternalPlaylistMenuItem.Files = value
            filesValue = value
        End Set
    End Property
    Private autoSelectFilesValue As FileAutoSelectMode
    Private filesValue As IList(Of Media.MediaFile)

    Private Sub sendToMenu_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
        ' All dropdown layout is delegated to the playlist helper. It receives the fixed items,
        ' the source device id and the click handler to attach to the playlist entries it creates.
        Media.PlaylistHelper.SetSendToPlaylistMenu(Me, Me.sendToNewPlaylistMenuSeparator, Me.sendToNewPlaylistMenuItem, Me.sendToExternalPlaylistMenuSeparator, Me.sendToExternalPlaylistMenuItem, Me.sourcePortableDeviceId, AddressOf sendToPlaylistMenuItem_Click)
    End Sub
    Private sourcePortableDeviceId As String = Nothing
    Public Sub SetPortableDeviceId(ByVal sourcePortableDeviceId As String)
        Me.sourcePortableDeviceId = sourcePortableDeviceId
    End Sub

    ''' <summary>
    ''' Works out the files from the mode at click time and sends the add command with the clicked
    ''' item's Tag. Nothing passed as files is left for the command to handle.
    ''' </summary>
    Private Sub sendToPlaylistMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As Controls.CustomToolStripMenuItem = sender
        Dim files As IList(Of Media.MediaFile)
        Select Case autoSelectFilesValue
            Case Is = FileAutoSelectMode.PlayingFile
                ' With nothing playing, PlayingFile yields Nothing instead of an empty list.
                files = If(Media.Player.CurrentMedia Is Nothing, Nothing, {Media.Player.CurrentMedia})
            Case Is = FileAutoSelectMode.CustomFiles
                files = filesValue
            Case Is = FileAutoSelectMode.DisplayedFiles
                files = MusicBeeMain.GetFiles(FileSelectMode.DisplayedFiles)
            Case Else
                files = Nothing
        End Select
        MusicBeeApplication.Commands.Invoke(ApplicationCommand.SendToPlaylistAdd, item.Tag, files)
        ' While Ctrl is held the item is ticked, which shows the user which playlists already
        ' received the files during this multi-select visit.
        If Control.ModifierKeys = Keys.Control Then item.Checked = True
    End Sub

    ''' <summary>
    ''' Holding Ctrl turns off auto-close so clicks do not dismiss the dropdown. Releasing it turns
    ''' auto-close back on and closes the whole owning context menu if it is visible, otherwise just
    ''' this dropdown.
    ''' </summary>
    Private Sub KeyboardHandler_CtrlKeyChanged(ByVal keyDown As Boolean)
        If keyDown Then
            Me.DropDown.AutoClose = False
        Else
            Me.DropDown.AutoClose = True
            If Me.Owner IsNot Nothing AndAlso Me.Owner.Visible Then
                ' The cast assumes the owner is a CustomContextMenuStrip whenever it is non-null
                ' and visible.
                CType(Me.Owner, Controls.CustomContextMenuStrip).Close()
            ElseIf Me.DropDown.Visible Then
                Me.DropDown.Close()
            End If
        End If
    End Sub

    Private ReadOnly sendToNewPlaylistMenuSeparator As ToolStripSeparator
    Private ReadOnly sendToNewPlaylistMenuItem As ToolStripCommandItem
    Private ReadOnly sendToExternalPlaylistMenuSeparator As ToolStripSeparator
    Private ReadOnly sendToExternalPlaylistMenuItem As ToolStripCommandItem
End Class

Friend Class OpenWebLinkMenuItems

    ''' <summary>
    ''' Shared by every menu built by this class; it must be set to the target file before a click,
    ''' because the click handler passes it on unchanged.
    ''' </summary>
    Public Shared File As Media.MediaFile
    ''' <summary>
    ''' Applies only to configured custom links and is read at menu opening; built-in site items are
    ''' not affected.
    ''' </summary>
    Public Shared Visible As Boolean = True

    ''' <summary>
    ''' Adds the site items either into a "Website" submenu or directly into the menu after a
    ''' disabled header, with entries indented by a "-   " prefix. The ten custom link items must be
    ''' the last items added, because menu_Opening finds them by counting back from the end.
    ''' </summary>
    Public Shared Sub AddItemsToContextMenu(ByVal menu As Controls.CustomContextMenuStrip, ByVal subMenu As Boolean)
        menu.SuspendLayout()
        Dim prefix As String
        Dim collection As ToolStripItemCollection
        If subMenu Then
            Dim subMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("NBP.msg.Website", "Website"))
            menu.Items.Add(subMenuItem)
            collection = subMenuItem.DropDownItems
            prefix = ""
        Else
            collection = menu.Items
            prefix = "-   "
            Dim header As ToolStripLabel = New ToolStripLabel(Localisation.GetTranslation("Main.menu.OpInWebBr", "Open in Web Browser:"))
            header.Enabled = False
            collection.Add(header)
        End If
        Dim defaultWikipediaMenuItem As New Controls.CustomToolStripMenuItem(prefix & "Wikipedia", AddressOf openWebLinkMenuItem_Click, Media.WebHost.Wikipedia)
        Dim englishWikipediaMenuItem As New Controls.CustomToolStripMenuItem(prefix & "Wikipedia (EN)", AddressOf openWebLinkMenuItem_Click, Media.WebHost.WikipediaEnglish)
        ' The English Wikipedia entry is hidden when the locale is already English, since the
        ' default entry would open the same site.
        englishWikipediaMenuItem.Visible = String.Compare(Settings.EnvironmentSettings.Locale, "en", StringComparison.OrdinalIgnoreCase) <> 0
        Dim lastFmMenuItem As New Controls.CustomToolStripMenuItem(prefix & "Last.fm", AddressOf openWebLinkMenuItem_Click, Media.WebHost.LastFm)
        Dim youtubeMenuItem As New Controls.CustomToolStripMenuItem(prefix & "YouTube", AddressOf openWebLinkMenuItem_Click, Media.WebHost.YouTube)
        Dim songFactsMenuItem As New Controls.CustomToolStripMenuItem(prefix & "Song Facts", AddressOf openWebLinkMenuItem_Click, Media.WebHost.Songfacts)
        collection.AddRange({defaultWikipediaMenuItem, englishWikipediaMenuItem, lastFmMenuItem, youtubeMenuItem, songFactsMenuItem})
        ' There are ten custom link slots, tagged Custom1 to Custom10 (45 to 54) as WebHost
        ' values. The click handler matches "Case Custom1 To Custom10" and reads slot
        ' host - Custom1, so all three must stay in step. Slot 3 gets tag 48 and reads
        ' CustomWebLink(3).
        For i As Integer = 0 To 9
            collection.Add(New Controls.CustomToolStripMenuItem("", AddressOf openWebLinkMenuItem_Click, CType(Media.WebHost.Custom1 + i, Media.WebHost)))
        Next
        menu.ResumeLayout()
        ' The opening handler relies on this method having run last on the menu, so no other items
        ' may be appended after it.
        AddHandler menu.Opening, AddressOf menu_Opening
    End Sub

    ''' <summary>
    ''' Works out the layout from the menu itself: if the last item's text is the translated
    ''' "Website", the custom links are in that submenu; otherwise they are the last ten menu items.
    ''' For example, a flat menu has a header, five sites and ten custom items, so a count of 16 and
    ''' slot i at index 6 + i.
    ''' </summary>
    Private Shared Sub menu_Opening(ByVal sender As Object, ByVal e As EventArgs)
        Dim menuItems As ToolStripItemCollection = CType(sender, Controls.CustomContextMenuStrip).Items
        Dim inSubMenu As Boolean = menuItems(menuItems.Count - 1).Text = Localisation.GetTranslation("NBP.msg.Website", "Website")
        If inSubMenu Then menuItems = CType(menuItems(menuItems.Count - 1), Controls.CustomToolStripMenuItem).DropDownItems
        For i As Integer = 0 To 9
            Dim menuItem As ToolStripItem = menuItems(menuItems.Count - 10 + i)
            ' A slot needs both a name and a link to be shown; its text gets the same prefix the
            ' built-in entries got, so the flat list lines up.
            If String.IsNullOrEmpty(Settings.EnvironmentConfiguration.Internet.CustomWebLinkName(i)) OrElse String.IsNullOrEmpty(Settings.EnvironmentConfiguration.Internet.CustomWebLink(i)) Then
                menuItem.Visible = False
            Else
                menuItem.Visible = Visible
                menuItem.Text = If(inSubMenu, "", "-   ") & Settings.EnvironmentConfiguration.Internet.CustomWebLinkName(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The Tag set at construction is the WebHost value that picks the site or custom slot.
    ''' </summary>
    Private Shared Sub openWebLinkMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        OpenWebLink(File, CType(DirectCast(sender, Controls.CustomToolStripMenuItem).Tag, Media.WebHost))
    End Sub

    ''' <summary>
    ''' Opens the file's page on the site in the browser: a built-in site, or a custom link (45 to 54).
    ''' </summary>
    Public Shared Sub OpenWebLink(ByVal file As Media.MediaFile, ByVal host As Media.WebHost)
        Dim webLink As Url

        ' VB names are case-insensitive, so File here is the file parameter, which shadows the
        ' shared field; passing Nothing opens nothing.
        If File IsNot Nothing Then
            Dim searchArtist As String = File.GetSearchArtist()
            Select Case host
                Case Media.WebHost.Wikipedia
                    ' The locale setting is used as the Wikipedia language subdomain; the artist
                    ' is URL-escaped so spaces and symbols survive the query string.
                    webLink = "http://" & Settings.EnvironmentSettings.Locale & ".wikipedia.org/wiki/Special:Search?search=" & System.Uri.EscapeDataString(searchArtist)
                Case Media.WebHost.WikipediaEnglish
                    webLink = "http://en.wikipedia.org/wiki/Special:Search?search=" & System.Uri.EscapeDataString(searchArtist)
                Case Media.WebHost.YouTube
                    webLink = "http://www.youtube.com/results?search_query=" & System.Uri.EscapeDataString(searchArtist)
                Case Media.WebHost.LastFm
                    webLink = "http://www.last.fm/music/" & System.Uri.EscapeDataString(searchArtist)
                Case Media.WebHost.Songfacts
                    ' Songfacts builds its own link from artist and title instead of a fixed query
                    ' string.
                    webLink = Media.WebServices.SongFacts.GetWebLink(searchArtist, File(Media.TagCode.Title))
                Case Media.WebHost.Custom1 To Media.WebHost.Custom10
                    ' The custom template is formatted against a copy of the file's tags in which
                    ' Artist holds the search artist, so the real file is not changed and
                    ' templates using the artist field get the same value as the built-in sites.
                    Dim customWebLink = New Media.MediaFile
                    File.CopyTagsTo(customWebLink)
                    customWebLink(Media.TagCode.Artist) = searchArtist
                    webLink = Media.NamingConvention.GetFormatedValue(Settings.EnvironmentConfiguration.Internet.CustomWebLink(CInt(host) - Media.WebHost.Custom1), customWebLink, Media.NamingFieldFormat.FormatEscapeData)
            End Select

            Net.WebClient.OpenLink(webLink, True)
        End If
    End Sub

End Class
