' SEND TO MENU ----------------------
Friend NotInheritable Class SendToMenuItem
    Inherits ScreenAwareMenuItem

#Region "Fields"

    ''' <summary>
    ''' Copied into fileRescanItem.Tag each time the drop-down opens, so a new value takes effect
    ''' only from the next opening.
    ''' </summary>
    Public SelectedSource As FolderPath = FolderPath.Empty
    Private ReadOnly libraryItem As CommandMenuItem
    Private ReadOnly audiobooksItem As CommandMenuItem
    Private ReadOnly podcastsItem As CommandMenuItem
    Private ReadOnly videoItem As CommandMenuItem
    Private ReadOnly inboxItem As CommandMenuItem
    Private ReadOnly folderMoveItem As ScreenAwareMenuItem
    Private ReadOnly folderCopyItem As ScreenAwareMenuItem
    Private ReadOnly folderReplaceItem As ScreenAwareMenuItem
    Private ReadOnly copyToDeviceItem As CopyToDeviceMenuItem
    Private ReadOnly deviceSeparator As ToolStripSeparator
    Private ReadOnly asxFileItem As CommandMenuItem
    Private ReadOnly autoDjItem As CommandMenuItem
    Private ReadOnly clipboardItem As CommandMenuItem
    Private ReadOnly externalToolItem As ScreenAwareMenuItem

    ''' <summary>
    ''' Eight slots, indices 0 to 7, one per external tool setting; the same index selects the
    ''' tool's name and location in AppSettings2.ExternalToolSettings.
    ''' </summary>
    Private ReadOnly externalToolItems(7) As CommandMenuItem
    Private ReadOnly externalEditorItem As CommandMenuItem
    Private ReadOnly fileRescanItem As CommandMenuItem
    Private ReadOnly formatConverterItem As CommandMenuItem
    Private ReadOnly volumeAnalysisItem As CommandMenuItem

    ''' <summary>
    ''' Nothing, or the canonical library path, makes UpdateForItems use the library rules; any
    ''' other value is treated as a device name.
    ''' </summary>
    Private activeSource As String = Nothing

#End Region

    ''' <summary>
    ''' Builds every item once; only text, visibility and device entries change later, in the
    ''' DropDownOpening handler. A non-default source is stamped onto the command items as their
    ''' SelectionSource.
    ''' </summary>
    Public Sub New(Optional ByVal source As MenuCommandFlags = Nothing, Optional ByVal hideLibraryItems As Boolean = False)
        MyBase.New(Localiser.GetText("Main.menu.SeTo", "Send To"))

        libraryItem = New CommandMenuItem(Localiser.GetText("Main.menu.MuLi", "Music Library"), ApplicationCommand.SendToLibrary)
        podcastsItem = New CommandMenuItem(Localiser.GetText("Main.tree.Podcasts", "Podcasts"), ApplicationCommand.SendToPodcasts)
        audiobooksItem = New CommandMenuItem(Localiser.GetText("Main.menu.AudioB", "Audiobooks"), ApplicationCommand.SendToAudioBooks)
        videoItem = New CommandMenuItem(Localiser.GetText("Main.menu.Video", "Video"), ApplicationCommand.SendToVideo)
        inboxItem = New CommandMenuItem(Localiser.GetText("Main.menu.Inbox", "Inbox"), ApplicationCommand.SendToInbox)
        folderMoveItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Fo(M", "Folder (Move)"))
        folderCopyItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Fo(C", "Folder (Copy)"))
        folderReplaceItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.FoRepl", "Folder (Replace)"))
        copyToDeviceItem = New CopyToDeviceMenuItem()
        deviceSeparator = New ToolStripSeparator()
        asxFileItem = New CommandMenuItem(Localiser.GetText("Main.menu.AsxFile", "Create ASX File"), ApplicationCommand.SendToAsxFile)
        autoDjItem = New CommandMenuItem(Localiser.GetText("Main.menu.Auto-DJ", "Auto-DJ"), ApplicationCommand.SendToAutoDj)
        clipboardItem = New CommandMenuItem(Localiser.GetText("Main.menu.Clipboard", "Clipboard"), ApplicationCommand.SendToClipboard)
        externalToolItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.ExTo", "External Tool"))

        ' Tool items start with empty text; names are filled in when the menu opens.
        For pid As Integer = 0 To 7
            ' Relies on the eight external-tool commands having consecutive values, so pid 2 maps
            ' to SendToExternalTool1 + 2.
            externalToolItems(pid) = New CommandMenuItem("", ApplicationCommand.SendToExternalTool1 + (pid))
        Next

        externalEditorItem = New CommandMenuItem("", ApplicationCommand.SendToExternalAudioEditor)
        fileRescanItem = New CommandMenuItem(Localiser.GetText("Main.menu.SeFilResc", "File Rescan"), ApplicationCommand.ToolsRescan)
        formatConverterItem = New CommandMenuItem(Localiser.GetText("Main.menu.FoCo", "Format Converter"), ApplicationCommand.ToolsConvertFormat)
        volumeAnalysisItem = New CommandMenuItem(Localiser.GetText("Main.menu.VoAn", "Volume Analysis"), ApplicationCommand.ToolsAnalyseVolume)

        Dim sendToFolderMoveFilesMenu As New CommandMenuItem(Localiser.GetText("Main.menu.MFtoF", "Move Files to Folder"), ApplicationCommand.SendToFolderMove)
        Dim sendToOrganisedFolderMoveFilesMenu As New CommandMenuItem(Localiser.GetText("Main.menu.MFtoOF", "Move Files to Organised Folder"), ApplicationCommand.SendToOrganisedFolder)
        folderMoveItem.DropDownItems.AddRange(New ToolStripItem() {sendToFolderMoveFilesMenu, sendToOrganisedFolderMoveFilesMenu})

        Dim folderSeparator As New ToolStripSeparator

        Dim sendToFolderCopyFilesMenu As New CommandMenuItem(Localiser.GetText("Main.menu.CFtoF", "Copy Files to Folder"), ApplicationCommand.SendToFolderCopy)
        Dim sendToOrganisedFolderCopyFilesMenu As New CommandMenuItem(Localiser.GetText("Main.menu.CFtoOF", "Copy Files to Organised Folder"), ApplicationCommand.SendToOrganisedFolderCopy)
        folderCopyItem.DropDownItems.AddRange(New ToolStripItem() {sendToFolderCopyFilesMenu, sendToOrganisedFolderCopyFilesMenu})

        Dim sendToFolderReplaceFilesMenu As New CommandMenuItem(Localiser.GetText("Main.menu.RFiInFoSS", "Replace the Selected Files..."), ApplicationCommand.SendToReplaceFileSelectSource)
        Dim sendToFolderReplaceFilesSelectTargetMenu As New CommandMenuItem(Localiser.GetText("Main.menu.RFiInFoST", "Use the Selected Files to Replace other Files..."), ApplicationCommand.SendToReplaceFileSelectTarget)
        folderReplaceItem.DropDownItems.AddRange(New ToolStripItem() {sendToFolderReplaceFilesMenu, sendToFolderReplaceFilesSelectTargetMenu})

        ' Hides the category entries, the three folder submenus and the separator after them. The
        ' separator that follows Inbox is unnamed and stays visible.
        If hideLibraryItems Then
            libraryItem.Visible = False
            audiobooksItem.Visible = False
            podcastsItem.Visible = False
            videoItem.Visible = False
            inboxItem.Visible = False
            folderSeparator.Visible = False
            folderMoveItem.Visible = False
            folderCopyItem.Visible = False
            folderReplaceItem.Visible = False
        End If

        ' The order here is the on-screen order. externalToolItem comes last, so the tool items
        ' added next appear directly after it.
        MyBase.DropDownItems.AddRange(New ToolStripItem() { _
            libraryItem, podcastsItem, audiobooksItem, videoItem, inboxItem, New ToolStripSeparator(), _
            folderMoveItem, folderCopyItem, folderReplaceItem, folderSeparator, _
            copyToDeviceItem, deviceSeparator, _
            autoDjItem, asxFileItem, clipboardItem, externalEditorItem, formatConverterItem, fileRescanItem, volumeAnalysisItem, _
            externalToolItem _
        })

        MyBase.DropDownItems.AddRange(externalToolItems)

        ' Only top-level command items and the direct children of ScreenAwareMenuItem submenus get
        ' the source. Device entries created later by RebuildDeviceItems are not covered.
        If source <> Nothing Then
            For Each toolstripitem1 As ToolStripItem In MyBase.DropDownItems
                If TypeOf toolstripitem1 Is CommandMenuItem Then
                    DirectCast(toolstripitem1, CommandMenuItem).SelectionSource = source
                ElseIf TypeOf toolstripitem1 Is ScreenAwareMenuItem Then
                    For Each toolstripitem2 As ToolStripItem In CType(toolstripitem1, ScreenAwareMenuItem).DropDownItems
                        If TypeOf toolstripitem2 Is CommandMenuItem Then
                            DirectCast(toolstripitem2, CommandMenuItem).SelectionSource = source
                        End If
                    Next
                End If
            Next
        End If

        ' Runs on every opening, so tool names, the editor entry and the device list reflect
        ' settings changed since the last time the menu was shown.
        AddHandler DropDownOpening, Sub(sender As Object, e As EventArgs)
                                        KeyBindings.ApplyShortcutKeys(Me.DropDownItems)

                                        Me.fileRescanItem.Tag = Me.SelectedSource
                                        Dim index As Integer = 0

                                        ' A tool is shown only when it has a name and its location
                                        ' is not a missing file. index counts the tools shown.
                                        For pid As Integer = 0 To 7
                                            If String.IsNullOrEmpty(AppSettings2.ExternalToolSettings.ToolNames(pid)) OrElse AppSettings2.ExternalToolSettings.ToolLocations(pid).IsMissingFile() Then
                                                externalToolItems(pid).Visible = False
                                            Else
                                                index += 1
                                                externalToolItems(pid).Visible = True
                                                externalToolItems(pid).Text = AppSettings2.ExternalToolSettings.ToolNames(pid)
                                            End If
                                        Next

                                        ' With three or fewer usable tools they sit inline in this
                                        ' menu. With more, they go under the External Tool
                                        ' submenu. For example, tools configured at slots 0, 2 and
                                        ' 5 give index 3, so they stay inline.
                                        If index <= 3 Then
                                            externalToolItem.Visible = False
                                            Me.DropDownItems.AddRange(Me.externalToolItems)
                                        Else
                                            externalToolItem.Visible = True
                                            externalToolItem.DropDownItems.AddRange(Me.externalToolItems)
                                        End If

                                        ' The editor entry is labelled with the editor file's
                                        ' title and hidden when that file is missing.
                                        externalEditorItem.Text = AppSettings2.ExternalToolSettings.ExternalEditorLocation.GetFileTitle()
                                        externalEditorItem.Visible = Not AppSettings2.ExternalToolSettings.ExternalEditorLocation.IsMissingFile()

                                        ' Device entries are rebuilt only when at least one device
                                        ' is registered. Otherwise the item and its separator are
                                        ' hidden.
                                        If DeviceRegistry.Items.Count > 0 Then
                                            Me.copyToDeviceItem.RebuildDeviceItems()
                                            deviceSeparator.Visible = True
                                            copyToDeviceItem.Visible = True
                                        Else
                                            deviceSeparator.Visible = False
                                            copyToDeviceItem.Visible = False
                                        End If
                                    End Sub
    End Sub

    ''' <summary>
    ''' Stored for UpdateForItems, which reads it to choose between library rules and device rules,
    ''' so call this first.
    ''' </summary>
    Public Sub SetActiveSource(ByVal source As String)
        activeSource = source
    End Sub

    ''' <summary>
    ''' Category items start disabled and are enabled only when some file is not already in that
    ''' category. With an empty list they stay disabled, and if every file is Music, Music Library
    ''' stays off. Tool items start enabled.
    ''' </summary>
    Public Sub UpdateForItems(ByVal files As IList(Of MediaFile))
        libraryItem.Enabled = False
        audiobooksItem.Enabled = False
        podcastsItem.Enabled = False
        videoItem.Enabled = False
        inboxItem.Enabled = False
        fileRescanItem.Enabled = True
        formatConverterItem.Enabled = True
        volumeAnalysisItem.Enabled = True
        copyToDeviceItem.Enabled = True

        ' The comparison is ordinal and case-insensitive against the canonical library path. A
        ' different source hides Video and disables all three folder submenus.
        If activeSource IsNot Nothing AndAlso String.Compare(activeSource, AppState.LibraryPath.GetCanonicalPath(), StringComparison.OrdinalIgnoreCase) <> 0 Then
            videoItem.Visible = False
            folderMoveItem.Enabled = False
            folderCopyItem.Enabled = False
            folderReplaceItem.Enabled = False

            ' Rescan, format conversion and volume analysis stay enabled for a non-library source
            ' only when the named device is of the iTunes kind.
            If Not DeviceRegistry.GetItemByName(activeSource)._deviceKind = DeviceKind.iTunes Then
                fileRescanItem.Enabled = False
                formatConverterItem.Enabled = False
                volumeAnalysisItem.Enabled = False
            End If

            ' The item has drop-down entries only after a rebuild with more than one device. It is
            ' therefore enabled here only when it works as a single direct command.
            copyToDeviceItem.Enabled = Not copyToDeviceItem.HasDropDownItems
        Else
            videoItem.Visible = True
            folderMoveItem.Enabled = True
            folderCopyItem.Enabled = True
            folderReplaceItem.Enabled = True

            ' Inside this loop, Enabled only moves to True for category items and only to False
            ' for folder items; category items blocked by a library-bound download are disabled
            ' again after the loop. The final state therefore does not depend on file order.
            Dim libraryBoundDownload As Boolean = False
            For Each f2 As MediaFile In files
                ' Music files enable Music Library for no one. When auto-organise is on, they also
                ' disable the plain folder move.
                If Not f2.Category = MediaKind.Music Then
                    libraryItem.Enabled = True
                Else
                    If AppState.AutoOrganiseEnabled = True Then
                        folderMoveItem.Enabled = False
                    End If
                End If

                If Not f2.Category = MediaKind.AudioBook Then
                    audiobooksItem.Enabled = True
                End If

                If Not f2.Category = MediaKind.Podcast Then
                    podcastsItem.Enabled = True
                End If

                If Not TagReader.IsVideoFile(f2.Path) Then
                    videoItem.Visible = False
                Else
                    If Not f2.Category = MediaKind.Video Then
                        videoItem.Enabled = True
                    End If
                End If

                If Not f2.Category = MediaKind.Inbox Then
                    inboxItem.Enabled = True
                End If

                ' Podcast files block all folder operations. For any other file, its download
                ' entry is checked instead.
                If f2.Category = MediaKind.Podcast Then
                    folderMoveItem.Enabled = False
                    folderCopyItem.Enabled = False
                    folderReplaceItem.Enabled = False
                Else
                    Dim download As DownloadItem = DownloadManager.GetDownloadForTrack(f2)
                    ' A download headed for the library blocks folder copy and the Library, Inbox
                    ' and Audiobooks entries.
                    If download IsNot Nothing AndAlso download._target = Destination.Library Then
                        libraryBoundDownload = True
                        folderCopyItem.Enabled = False
                        libraryItem.Enabled = False
                        inboxItem.Enabled = False
                        audiobooksItem.Enabled = False
                    End If
                End If

                ' Missing files and paths of the Protocol kind cannot be moved or copied to a
                ' folder, though folder replace is left as set.
                If f2.IsMissing() OrElse f2.Path.GetFileKind() = FileKind2.Protocol Then
                    folderMoveItem.Enabled = False
                    folderCopyItem.Enabled = False
                End If
            Next

            If libraryBoundDownload Then
                libraryItem.Enabled = False
                inboxItem.Enabled = False
                audiobooksItem.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing while the device item is disabled. The chosen command is overwritten with
    ''' DeviceCopySelectedFiles by the next rebuild on opening.
    ''' </summary>
    Public Sub ApplyDeviceCopyCommand(ByVal connected As Boolean)
        If Me.copyToDeviceItem.Enabled Then
            Dim connectedMenuText As ApplicationCommand = If(connected, ApplicationCommand.DeviceCopyAllFilesConnected, ApplicationCommand.DeviceCopyAllFilesNotConnected)

            ' With several devices the command goes to each device entry; with one device it goes
            ' to the item itself.
            If Me.copyToDeviceItem.HasDropDownItems Then
                ' The cast holds because RebuildDeviceItems adds only CommandMenuItem entries.
                For Each deviceItem As CommandMenuItem In Me.copyToDeviceItem.DropDownItems
                    Dim menuItem As CommandMenuItem = deviceItem
                    menuItem.SetCommand(connectedMenuText)
                Next deviceItem
            Else
                Me.copyToDeviceItem.SetCommand(connectedMenuText)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts with no command; RebuildDeviceItems turns it into a direct command for one device or
    ''' a submenu for several.
    ''' </summary>
    Private NotInheritable Class CopyToDeviceMenuItem
        Inherits CommandMenuItem

        Public Sub New()
            MyBase.New(Localiser.GetText("Main.menu.CotoDe", "Copy to Device"), ApplicationCommand.None)
        End Sub

        Public Sub RebuildDeviceItems()
            ' Layout is suspended so removing and adding entries causes a single relayout at
            ' ResumeLayout.
            Me.DropDown.SuspendLayout()
            ' Disposing a ToolStripItem removes it from its owner's collection. Walking backwards
            ' keeps the remaining indices valid as the list shrinks.
            For i As Integer = Me.DropDownItems.Count - 1 To 0 Step -1
                Me.DropDownItems(i).Dispose()
            Next
            Me.ToolTipText = Localiser.GetText("Main.help.Ctsftadatt", "Copy the selected files to a device according to the device settings, converting on-the-fly as needed.")

            ' No devices gives a plain Device label with no command.
            If DeviceRegistry.Items.Count = 0 Then
                Me.Text = Localiser.GetText("Main.menu.Device", "Device")
                Me.SetCommand(ApplicationCommand.None)
            ElseIf DeviceRegistry.Items.Count = 1 Then
                ' One device folds into this item. The label names it and the item runs the copy
                ' itself.
                Me.Text = String.Format(Localiser.GetText("Main.menu.De0", "Device {0}"), DeviceRegistry.Items(0).GetDisplayName(True))
                Me.SetCommand(ApplicationCommand.DeviceCopySelectedFiles)
                ' The device's name filter travels in Tag, the same value each entry gets in the
                ' several-device case.
                Me.Tag = DeviceRegistry.Items(0)._nameFilter
            ElseIf DeviceRegistry.Items.Count > 1 Then
                Me.Text = Localiser.GetText("Main.menu.Device", "Device")
                Me.SetCommand(ApplicationCommand.None)

                ' Each device gets its own entry with the same copy command, told apart by its
                ' name filter.
                For Each device As SyncDevice In DeviceRegistry.Items
                    Me.DropDownItems.Add(New CommandMenuItem(device.GetDisplayName(True), ApplicationCommand.DeviceCopySelectedFiles, False, device._nameFilter))
                Next
            End If
            Me.DropDown.ResumeLayout()
        End Sub
    End Class
End Class
