''' <summary>
''' The play section shared by the context menus of the file panels and the player: Play,
''' Queue Next, Queue Last, Play More, Remove from Queue, Skip Track and the output device
''' choice. It is no menu itself; its owner adds GetMenuItems (or some of the items) to its own
''' menu and calls Initialise each time that menu opens.
''' </summary>
Friend NotInheritable Class PlayContextMenu
    Implements IDisposable

    Public ReadOnly PlayMenuItem As ToolStripCommandItem
    Public ReadOnly PlayNextMenuItem As ToolStripCommandItem
    Public ReadOnly PlayLastMenuItem As ToolStripCommandItem
    Public ReadOnly PlayMoreMenuItem As Controls.CustomToolStripMenuItem
    Public ReadOnly RemoveFromQueueMenuItem As Controls.CustomToolStripMenuItem
    Public ReadOnly SkipTrackMenuItem As ToolStripCommandItem
    Public ReadOnly OutputDeviceMenuItem As Controls.CustomToolStripMenuItem
    Public ReadOnly OutputDeviceSeparator As New ToolStripSeparator
    Private ReadOnly playAlbumNowMenuItem As ToolStripCommandItem
    Private ReadOnly playShuffledMenuItem As ToolStripCommandItem
    Private ReadOnly autoDjMenuItem As ToolStripCommandItem
    Private ReadOnly parent As IMediaFileGrid
    Private ReadOnly parentContentType As ContentType

    ''' <summary>
    ''' parent is the grid whose selection the items act on; Nothing for the player's menu, whose
    ''' items act on the playing track.
    ''' </summary>
    Public Sub New(ByVal parent As IMediaFileGrid, ByVal parentContentType As ContentType)
        Me.parent = parent
        Me.parentContentType = parentContentType
        PlayMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.PlNo", "Play Now"), ApplicationCommand.PlaybackPlayNow)
        PlayNextMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.QuNe", "Queue Next"), ApplicationCommand.PlaybackPlayNext)
        PlayLastMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.QuLa", "Queue Last"), ApplicationCommand.PlaybackPlayLast)
        PlayMoreMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.PlMo", "Play More"))
        playAlbumNowMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.PlAlNo", "Play Album Now"), ApplicationCommand.PlaybackPlayAlbumNow)
        playShuffledMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.PlayShuf", "Play Shuffled"), ApplicationCommand.PlaybackPlayAllInPanelShuffled)
        autoDjMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.StAuDJ", "Start Auto-DJ"), ApplicationCommand.PlaybackStartAutoDj)
        PlayMoreMenuItem.DropDownItems.AddRange(New ToolStripItem() {playAlbumNowMenuItem, playShuffledMenuItem, New ToolStripSeparator, autoDjMenuItem})
        RemoveFromQueueMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ReFrQu", "Remove from Queue"), AddressOf removeFromQueueMenuItem_Click)
        SkipTrackMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.SkTr", "Skip Track"), ApplicationCommand.PlaybackToggleSkip)
        OutputDeviceMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.OuDe", "Output Device"))
        AddHandler OutputDeviceMenuItem.DropDownOpening, AddressOf outputDeviceMenuItem_DropDownOpening
        ' A placeholder keeps the dropdown arrow until the devices are listed on opening.
        OutputDeviceMenuItem.DropDownItems.Add(New ToolStripSeparator)
    End Sub

    Public Function GetMenuItems() As ToolStripItem()
        Return New ToolStripItem() {PlayMenuItem, PlayNextMenuItem, PlayLastMenuItem, PlayMoreMenuItem, RemoveFromQueueMenuItem, SkipTrackMenuItem}
    End Function

    ''' <summary>
    ''' Sets the items for the files the owner's menu acts on. Without a grid (the player's menu)
    ''' the files are the playing track's and are passed with each command. Queue and skip items
    ''' apply to the now playing list only.
    ''' </summary>
    Public Sub Initialise(ByVal files As IList(Of MediaFile), ByVal artist As String, ByVal hitInfo As Object)
        Dim hasFiles As Boolean = files IsNot Nothing AndAlso files.Count > 0
        For Each item As ToolStripCommandItem In New ToolStripCommandItem() {PlayMenuItem, PlayNextMenuItem, PlayLastMenuItem, playAlbumNowMenuItem, autoDjMenuItem}
            item.Enabled = hasFiles
            If parent Is Nothing Then
                item.AutoSelectFiles = FileAutoSelectMode.CustomFiles
                item.Files = files
            End If
        Next
        autoDjMenuItem.Tag = If(hasFiles, files(0), Nothing)
        playShuffledMenuItem.Visible = parent IsNot Nothing
        Dim isNowPlaying As Boolean = (parentContentType = ContentType.NowPlaying)
        PlayLastMenuItem.Visible = Not isNowPlaying
        RemoveFromQueueMenuItem.Visible = isNowPlaying AndAlso hasFiles
        SkipTrackMenuItem.Visible = isNowPlaying
        SkipTrackMenuItem.Enabled = hasFiles
        Dim devices As List(Of OutputDevice) = Player.GetActiveSoundDevices()
        OutputDeviceMenuItem.Visible = devices.Count > 1
        OutputDeviceSeparator.Visible = OutputDeviceMenuItem.Visible
    End Sub

    Private Sub removeFromQueueMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        If parent Is Nothing Then Return
        PlayManager.QueueRemoveAt(parent.GetSelectedIndices(SelectedIndexType.SourceFileIndex))
    End Sub

    Private Sub outputDeviceMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
        OutputDeviceMenuItem.DropDown.SuspendLayout()
        For i As Integer = OutputDeviceMenuItem.DropDownItems.Count - 1 To 0 Step -1
            OutputDeviceMenuItem.DropDownItems(i).Dispose()
        Next
        For Each device As OutputDevice In Player.GetActiveSoundDevices()
            OutputDeviceMenuItem.DropDownItems.Add(New Controls.CustomToolStripMenuItem(device.Name.Replace("&", "&&"), AddressOf outputDeviceItem_Click, device) With {.Checked = device.IsActive})
        Next
        OutputDeviceMenuItem.DropDown.ResumeLayout()
    End Sub

    Private Sub outputDeviceItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim device As OutputDevice = DirectCast(DirectCast(sender, ToolStripItem).Tag, OutputDevice)
            Player.SetSoundDevice(device.OutputApi, Settings.PlayerSettings.Output.UpnpDeviceName, Settings.PlayerSettings.Output.PluginUrl, device.DeviceNumber, device.Name, MusicBeeApplication.MainWindow.Handle)
        Catch ex As Exception
            Controls.ConfirmationDialog.ShowError(ex.Message)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler OutputDeviceMenuItem.DropDownOpening, AddressOf outputDeviceMenuItem_DropDownOpening
        ' Items the owner never added to its menu are not disposed with it.
        For Each item As ToolStripItem In New ToolStripItem() {OutputDeviceMenuItem, OutputDeviceSeparator, PlayMoreMenuItem, RemoveFromQueueMenuItem}
            If item.Owner Is Nothing Then item.Dispose()
        Next
    End Sub

End Class
