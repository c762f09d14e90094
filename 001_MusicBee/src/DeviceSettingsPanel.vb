Imports System.Threading
Imports MusicBee.Media

''' <summary>
''' The synchronisation settings of a device: which playlists go to it and how the device is kept
''' in step. Each choice goes into the settings given to Load as it is made (the device's summary
''' gives the device's own settings, its editor a copy). It previews how many files a
''' synchronisation would copy, and shows the progress of a running one.
''' </summary>
Friend NotInheritable Class DeviceSettingsPanel
    Inherits Controls.Panel

    Public Event PreviewCompleted As EventHandler

    Private device As Storage
    Private settings As SynchronisationSettings
    Private playlists As New List(Of PlaylistInfo)
    Private previewThread As Thread
    Private ReadOnly syncAllPlaylists As New CheckBox
    Private ReadOnly playlistList As New CheckedListBox
    Private ReadOnly deleteUnmatched As New CheckBox
    Private ReadOnly syncPlayCounts As New CheckBox
    Private ReadOnly syncRatings As New CheckBox
    Private ReadOnly statusLabel As New Label

    Public Sub New()
        Me.syncAllPlaylists.Text = Localisation.GetTranslation("dSet.chk.SyncAllPlaylists", "synchronise all playlists")
        Me.deleteUnmatched.Text = Localisation.GetTranslation("dSet.chk.DeleteUnmatched", "delete files on the device that are not synchronised")
        Me.syncPlayCounts.Text = Localisation.GetTranslation("dSet.chk.SyncPlayCounts", "update the library's play counts from the device")
        Me.syncRatings.Text = Localisation.GetTranslation("dSet.chk.SyncRatings", "update the library's ratings from the device")
        Me.playlistList.CheckOnClick = True
        Me.playlistList.IntegralHeight = False
        Me.syncAllPlaylists.AutoSize = True
        For Each optionBox As CheckBox In {Me.syncAllPlaylists, Me.deleteUnmatched, Me.syncPlayCounts, Me.syncRatings}
            AddHandler optionBox.CheckedChanged, Sub() If Me.settings IsNot Nothing Then Me.Save()
        Next
        Me.statusLabel.AutoSize = False
        Me.Controls.AddRange(New Control() {Me.syncAllPlaylists, Me.playlistList, Me.deleteUnmatched, Me.syncPlayCounts, Me.syncRatings, Me.statusLabel})
        AddHandler Me.syncAllPlaylists.CheckedChanged, Sub() Me.playlistList.Enabled = Not Me.syncAllPlaylists.Checked
        AddHandler Me.playlistList.ItemCheck, AddressOf Me.playlistList_ItemCheck
    End Sub

    ''' <summary>
    ''' A playlist is chosen or left out as its tick changes (the list's ticks change after this event).
    ''' </summary>
    Private Sub playlistList_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If Me.settings Is Nothing Then Return
        Dim playlist As New FolderLocation(Me.playlists(e.Index).Url)
        If e.NewValue = CheckState.Checked Then Me.settings.SourcePlaylists.Add(playlist) Else Me.settings.SourcePlaylists.Remove(playlist)
    End Sub

    ''' <summary>
    ''' The width of the options column beside the playlist list, where the sync options stand.
    ''' </summary>
    Public ReadOnly Property OptionsSelectorWidth As Integer
        Get
            Return Me.playlistList.Left
        End Get
    End Property

    ''' <summary>
    ''' The right edge of the playlist list, which the host aligns its buttons with.
    ''' </summary>
    Public ReadOnly Property PlaylistsRight As Integer
        Get
            Return Me.playlistList.Right
        End Get
    End Property

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        Dim optionsWidth As Integer = Me.Width \ 3
        Me.syncAllPlaylists.Location = New Point(optionsWidth, 8)
        Me.playlistList.Bounds = New Rectangle(optionsWidth, 32, Math.Max(0, Me.Width - optionsWidth - 8), Math.Max(0, Me.Height - 64))
        ' The options fill the column one under another, their text wrapped to its width.
        Dim top As Integer = 32
        For Each optionBox As CheckBox In {Me.deleteUnmatched, Me.syncPlayCounts, Me.syncRatings}
            optionBox.Bounds = New Rectangle(8, top, Math.Max(0, optionsWidth - 16), TextRenderer.MeasureText(optionBox.Text, optionBox.Font, New Size(Math.Max(1, optionsWidth - 40), 0), TextFormatFlags.WordBreak).Height + 6)
            top = optionBox.Bottom + 4
        Next
        Me.statusLabel.Bounds = New Rectangle(optionsWidth, Me.playlistList.Bottom + 8, Math.Max(0, Me.Width - optionsWidth - 8), 20)
    End Sub

    ''' <summary>
    ''' Shows the settings of the device: the library's playlists, ticked where the settings
    ''' choose them.
    ''' </summary>
    Public Sub Load(device As Storage, settings As SynchronisationSettings)
        Me.device = device
        ' The settings take choices once the controls show them.
        Me.settings = Nothing
        Me.playlists = Library.Playlists.GetPlaylists()
        Me.playlistList.Items.Clear()
        For Each playlist As PlaylistInfo In Me.playlists
            Me.playlistList.Items.Add(playlist.Name, settings.SourcePlaylists.Contains(New FolderLocation(playlist.Url)))
        Next
        Me.syncAllPlaylists.Checked = settings.PlaylistsSyncAll
        Me.playlistList.Enabled = Not settings.PlaylistsSyncAll
        Me.deleteUnmatched.Checked = settings.DeleteUnmatchedTargetFiles
        Me.syncPlayCounts.Checked = settings.SyncPlayCount2Way
        Me.syncRatings.Checked = settings.SyncRating2Way
        Me.statusLabel.Text = ""
        Me.settings = settings
    End Sub

    ''' <summary>
    ''' Writes the choices into the settings passed to Load.
    ''' </summary>
    Public Sub Save()
        Me.settings.PlaylistsSyncAll = Me.syncAllPlaylists.Checked
        Me.settings.SourcePlaylists.Clear()
        For Each index As Integer In Me.playlistList.CheckedIndices
            Me.settings.SourcePlaylists.Add(New FolderLocation(Me.playlists(index).Url))
        Next
        Me.settings.DeleteUnmatchedTargetFiles = Me.deleteUnmatched.Checked
        Me.settings.SyncPlayCount2Way = Me.syncPlayCounts.Checked
        Me.settings.SyncRating2Way = Me.syncRatings.Checked
    End Sub

    ''' <summary>
    ''' Counts, in the background, the files of the chosen playlists that the device does not hold
    ''' yet, and shows the count and size; PreviewCompleted follows.
    ''' </summary>
    Public Sub StartPreview()
        Me.Save()
        Me.statusLabel.Text = Localisation.GetTranslation("dSet.msg.Previewing", "Previewing...")
        Dim chosen As New List(Of PlaylistInfo)
        For Each playlist As PlaylistInfo In Me.playlists
            If Me.settings.PlaylistsSyncAll OrElse Me.settings.SourcePlaylists.Contains(New FolderLocation(playlist.Url)) Then chosen.Add(playlist)
        Next
        Me.previewThread = New Thread(Sub() ExecutePreview(chosen)) With {.IsBackground = True}
        Me.previewThread.Start()
    End Sub

    Private Sub ExecutePreview(chosen As List(Of PlaylistInfo))
        Dim fileCount As Integer = 0
        Dim totalBytes As Long = 0
        Dim seen As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
        Try
            Dim targetFolder As FolderLocation = If(Me.device.SyncToMusicFolderPath.IsEmpty, Me.device.RootFolderPath, Me.device.SyncToMusicFolderPath)
            For Each playlist As PlaylistInfo In chosen
                For Each file As MediaFile In playlist.GetFiles(SortOrder.None)
                    If seen.Add(file.Url) AndAlso Not Me.device.FileExists(FileLocation.BuildUrl(targetFolder, file.Url.Filename)) Then
                        fileCount += 1
                        totalBytes += file.FileSizeInBytes
                    End If
                Next
            Next
        Catch ex As ThreadAbortException
            Return
        End Try
        MusicBeeApplication.Invoke(
            Sub()
                Me.statusLabel.Text = String.Format(Localisation.GetTranslation("dSet.msg.PreviewResult", "{0} to copy ({1:0.0} MB)"), StringHelper.GetCountPrompt(ItemType.File, fileCount), totalBytes / 1048576.0)
                RaiseEvent PreviewCompleted(Me, EventArgs.Empty)
            End Sub)
    End Sub

    Public Sub StopPreview()
        If Me.previewThread IsNot Nothing AndAlso Me.previewThread.IsAlive Then Me.previewThread.Abort()
        Me.previewThread = Nothing
        Me.statusLabel.Text = ""
    End Sub

    ''' <summary>
    ''' Stops the preview, and the synchronisation of the device when one is running.
    ''' </summary>
    Public Sub Abort()
        Me.StopPreview()
        If Me.device IsNot Nothing AndAlso TransferFileManager.IsSyncInProgress(Me.device) Then TaskManager.Abort()
    End Sub

    ''' <summary>
    ''' Follows the running synchronisation of the device, showing how many files are done.
    ''' </summary>
    Public Sub ShowSyncStatus()
        RemoveHandler Me.device.SynchronisationProgressChanged, AddressOf Me.device_SynchronisationProgressChanged
        AddHandler Me.device.SynchronisationProgressChanged, AddressOf Me.device_SynchronisationProgressChanged
        Me.statusLabel.Text = Localisation.GetTranslation("dSet.msg.Synchronising", "Synchronising...")
    End Sub

    Private Sub device_SynchronisationProgressChanged(sender As Storage, callerParameters As Object)
        MusicBeeApplication.Invoke(
            Sub()
                Me.statusLabel.Text = String.Format(Localisation.GetTranslation("dSet.msg.SyncProgress", "Synchronising: {0} of {1} files"), sender.SyncProgressFileCount, sender.SyncProgressFileTotal)
            End Sub)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Me.device IsNot Nothing Then RemoveHandler Me.device.SynchronisationProgressChanged, AddressOf Me.device_SynchronisationProgressChanged
        MyBase.Dispose(disposing)
    End Sub
End Class
