''' <summary>
''' Represents one node in a device or folder tree: a view key that locates a folder or category, a
''' display name and an icon kind. Most members read device settings through GetSettings. That
''' method returns an explicitly set SyncDevice, or looks one up in the registry by key name or by
''' path. GetChildren builds child nodes: categories, playlists and top-level folders for an Auto
''' device root, and sorted subfolders for any other node. GetTracks asks the device for media and
''' relays its folder and progress callbacks through PathChanged and ProgressChanged only while that
''' call runs.
''' </summary>
Friend Class MediaNode2

    ''' <summary>
    ''' Carries the playlist kind, the source path and an optional device key. Whether Key is set
    ''' decides how GetSettings finds the device.
    ''' </summary>
    Public Location As ViewKey
    Public Mode As ItemType
    ''' <summary>
    ''' Chooses the branch taken in GetIcon.
    ''' </summary>
    Protected IconKind As ItemFlags
    Protected _displayName As String
    ''' <summary>
    ''' Set only through SetSettings. While it is null, GetSettings repeats the registry lookup on
    ''' every call.
    ''' </summary>
    Private _settings As SyncDevice
    ''' <summary>
    ''' Shared by all instances, so the folder icon is loaded once and reused by every Folder node.
    ''' </summary>
    Private Shared _folderIcon As Bitmap
    ''' <summary>
    ''' Orders children by display name in the non-root branch of GetChildren.
    ''' </summary>
    Private Shared ReadOnly _comparer As NodeComparer = New NodeComparer

#Region "Friend constructors"
    ''' <summary>
    ''' Lets subclasses create a node and fill the fields themselves.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Plain folder node: ComputerFiles kind, no device key, named after the last path part.
    ''' </summary>
    Public Sub New(ByVal path As FolderPath)
        Me.Location = New ViewKey(PlaylistKind.ComputerFiles, CType(path, FilePath2))
        Me._displayName = path.GetFileName()
        Me.Mode = ItemType.List
    End Sub

    Public Sub New(ByVal key As ViewKey, ByVal displayName As String)
        Me.Location = key
        Me._displayName = displayName
        Me.Mode = ItemType.List
    End Sub

    Public Sub New(ByVal key As ViewKey, ByVal Optional displayName As String = Nothing, ByVal Optional flags As ItemFlags = ItemFlags.None, ByVal Optional nodeType As ItemType = ItemType.List)
        Me.Location = key
        Me._displayName = displayName
        Me.Mode = nodeType
        Me.IconKind = flags
    End Sub

    ''' <summary>
    ''' Device root node in Auto mode, named with the device's root path. It carries the device id
    ''' as its key only when afps is set. When afps is also set, GetChildren and GetTracks take
    ''' their device-root branches.
    ''' </summary>
    Public Sub New(ByVal device As SyncDevice)
        Me.New(New ViewKey(PlaylistKind.ComputerFiles, CType(device.GetBaseFolder(), FilePath2), If(Not device.afps, Nothing, device._deviceId)), device._rootPath, ItemFlags.None, ItemType.Auto)
    End Sub

    ''' <summary>
    ''' Raised only while GetTracks runs, relayed from the device's callbacks.
    ''' </summary>
    Public Event PathChanged As PathChangedHandler
    Public Event ProgressChanged As ProgressHandler
#End Region

#Region "Properties"

    Public Function GetPath() As FilePath2
        Return Me.Location.Source
    End Function

    Public Overridable Function GetDisplayName() As String
        Return Me._displayName
    End Function

    ''' <summary>
    ''' Only updates the node: the new source is built with FolderPath.acpw from the parent of the
    ''' current directory and the new name. Nothing is moved on disk, unlike Rename.
    ''' </summary>
    Public Overridable Sub SetDisplayName(ByVal newName As String)
        Me._displayName = newName
        Me.Location.Source = CType(FolderPath.acpw(Me.Location.Source.GetDirectory().GetParent(), newName), FilePath2)
    End Sub


    ''' <summary>
    ''' Device nodes (None) ask SyncDevice for the device icon, NetworkDrive and Downloads use fixed
    ''' resources, and Folder nodes use the shared cached icon. Downloads when amty is set, and any
    ''' other kind, fall through to the first folder icon.
    ''' </summary>
    Public Overridable Function GetIcon() As Bitmap
        Select Case Me.IconKind
            Case ItemFlags.None
                Return SyncDevice.GetIcon(Me.GetSettings()._deviceId)
            Case ItemFlags.NetworkDrive
                Return IconResources.StorageNetworkDriveIcon
            Case ItemFlags.Folder
                If (_folderIcon Is Nothing) Then
                    If (Not IconResources.amty) Then
                        ' A failure while loading the icon is swallowed so the default below is
                        ' used.
                        Try
                            _folderIcon = FileServices.yfd(CType(Me.Location.Source, FolderPath), False)
                        Catch
                        End Try
                    End If

                    ' Also covers amty being set, so _folderIcon is not left null after this
                    ' block.
                    If (_folderIcon Is Nothing) Then
                        _folderIcon = IconResources.FolderIcons(0)
                    End If
                End If

                Return _folderIcon
            Case ItemFlags.Downloads
                If (Not IconResources.amty) Then
                    Return IconResources.DownloadsFolderIcon
                End If
        End Select

        Return IconResources.FolderIcons(0)
    End Function

    ''' <summary>
    ''' An explicit setting wins. Otherwise a node without a key is matched by path and a keyed node
    ''' by name. The lookup result is not stored.
    ''' </summary>
    Public Function GetSettings() As SyncDevice
        If (Me._settings IsNot Nothing) Then
            Return Me._settings
        ElseIf Me.Location.Key Is Nothing Then
            Return DeviceRegistry.GetItemForPath(Me.Location.Source)
        Else
            Return DeviceRegistry.GetItemByName(Me.Location.Key)
        End If
    End Function

    Public Sub SetSettings(ByVal value As SyncDevice)
        Me._settings = value
    End Sub


    ''' <summary>
    ''' This and the other settings readers below use the device's fields without a null check, so
    ''' they depend on GetSettings finding a device.
    ''' </summary>
    Public Overridable Function CanEdit() As Boolean
        Return Me.GetSettings().IsDeviceReady()
    End Function

    ''' <summary>
    ''' Non-device nodes show the last path part. For a device, the Auto root at the target folder
    ''' shows the root path while syncing, or the root folder's name otherwise. Category nodes
    ''' append a fixed English word to _rootFolder.
    ''' </summary>
    Public Overridable Function GetLabel() As String
        Dim device As SyncDevice = Me.GetSettings()

        If (Not device.afps) Then
            Return New FolderPath(CStr(Me.Location.Source)).GetFileName()
        ElseIf Me.Mode = ItemType.Auto AndAlso Me.Location.Source = device._targetFolder Then
            Return If(device._isSyncing, device.GetRootPath(), device._rootFolder.GetFileName())
        ElseIf Me.Location.Kind = PlaylistKind.Music Then
            Return device._rootFolder & "Music"
        ElseIf Me.Location.Kind = PlaylistKind.Podcast Then
            Return device._rootFolder & "Podcasts"
        ElseIf Me.Location.Kind = PlaylistKind.AudioBooks Then
            Return device._rootFolder & "Audiobooks"
        ElseIf Me.Location.Kind = PlaylistKind.Video Then
            Return device._rootFolder & "Video"
        Else
            Return New FolderPath(CStr(Me.Location.Source)).GetFileName()
        End If
    End Function

    Public Overridable Function IsRemovable() As Boolean
        Return Me.GetSettings()._refreshAfterSync
    End Function

    Public Function GetParentPath() As FolderPath
        Return Me.Location.Source.GetDirectory()
    End Function

    Public Overrides Function ToString() As String
        Return Me.Location.Source.ToString()
    End Function

    ''' <summary>
    ''' The folder is moved through TrackLibrary first, so an exception from the move leaves the
    ''' name and path unchanged.
    ''' </summary>
    Public Overridable Sub Rename(ByVal newName As String)
        ' Built from the parent of GetParentPath, the same base SetDisplayName uses.
        Dim newFileName As FolderPath = FolderPath.acpw(Me.GetParentPath().GetParent(), newName)
        TrackLibrary.MoveFolder(CType(Me.Location.Source, FolderPath), newFileName)

        Me._displayName = newName
        Me.Location.Source = CType(newFileName, FilePath2)
    End Sub

    Public Overridable Sub Remove()
        DeviceRegistry.DeleteItem(CType(Me.Location.Source, FolderPath))
    End Sub

    Public Overridable Function IsAvailable() As Boolean
        Return Me.GetSettings()._verifyCopies
    End Function

    Public Function GetOptions() As FolderKind
        Return Me.GetSettings()._connectionKind
    End Function


    ''' <summary>
    ''' An Auto device root whose target differs from AppState.hsd gets category nodes, then
    ''' playlists, then top-level folders unless abll is set, kept in that order and unsorted. That
    ''' branch returns an empty list when _isFirstRun is false. Every other node lists its
    ''' subfolders sorted by display name.
    ''' </summary>
    Public Overridable Function GetChildren() As List(Of MediaNode2)
        Dim nodes As New List(Of MediaNode2)
        Dim device As SyncDevice = Me.GetSettings()
        Dim isDevice As Boolean = device.afps

        If (Me.Mode = ItemType.Auto AndAlso isDevice <> False AndAlso device._targetFolder <> AppState.hsd()) Then


            If (device._isFirstRun) Then
                ' Music is always added; the other categories depend on the device flags checked
                ' below.
                nodes.Add(New MediaNode2(New ViewKey(PlaylistKind.Music, CType(device.GetMusicFolder(), FilePath2), device._deviceId), Localiser.MusicNodeText, ItemFlags.None, ItemType.List))
                If (device._preserveFolders) Then
                    nodes.Add(New MediaNode2(New ViewKey(PlaylistKind.Podcast, CType(device.GetPodcastFolder(), FilePath2), device._deviceId), Localiser.GetText("Main.tree.Podcasts", "Podcasts"), ItemFlags.None, ItemType.List))
                End If
                If (device._autoRefresh) Then
                    nodes.Add(New MediaNode2(New ViewKey(PlaylistKind.AudioBooks, CType(device.GetAudiobookFolder(), FilePath2), device._deviceId), Localiser.agca, ItemFlags.None, ItemType.List))
                End If
                If (device._ignoreErrors) Then
                    nodes.Add(New MediaNode2(New ViewKey(PlaylistKind.Video, CType(device.GetVideoFolder(), FilePath2), device._deviceId), Localiser.GetText("Main.tree.Video", "Video"), ItemFlags.None, ItemType.List))
                End If


                ' Playlists go into the list as nodes directly, which compiles because
                ' PlaylistFile derives from MediaNode2.
                Dim syncPlaylists As List(Of PlaylistFile) = device.GetPlaylists(device.GetPlaylistFolder())


                If (syncPlaylists IsNot Nothing) Then nodes.AddRange(syncPlaylists)



                If (Not device._syncOptions.abll) Then
                    ' An empty path asks for the device's top-level folders. The folder equal to
                    ' _targetFolder is labelled Storage.
                    Dim folders As List(Of FolderPath) = device.GetSubFolders(CType(FilePath2.Empty, FolderPath))

                    If (folders IsNot Nothing) Then
                        For Each folder As FolderPath In folders
                            nodes.Add(New MediaNode2(New ViewKey(PlaylistKind.ComputerFiles, CType(folder, FilePath2), device._deviceId), If(folder = device._targetFolder, Localiser.GetText("Main.msg.Storage", "Storage"), folder.GetFileName())))
                        Next
                    End If
                End If
            End If
        Else
            ' Without a device each folder becomes a plain keyless node. Device folders keep the
            ' device id, so their GetSettings finds the same device by name.
            Dim folders As List(Of FolderPath) = device.GetSubFolders(CType(Me.Location.Source, FolderPath))


            If (folders IsNot Nothing) Then
                For Each folder As FolderPath In folders
                    If (Not isDevice) Then
                        nodes.Add(New MediaNode2(folder))
                    Else
                        nodes.Add(New MediaNode2(New ViewKey(PlaylistKind.ComputerFiles, CType(folder, FilePath2), device._deviceId), folder.GetFileName()))
                    End If
                Next
            End If

            nodes.Sort(_comparer)
        End If

        Return nodes
    End Function

    ''' <summary>
    ''' Lists the playlists in this node's folder through its device.
    ''' </summary>
    Public Function GetItems() As List(Of PlaylistFile)
        Return Me.GetSettings().GetPlaylists(CType(Me.Location.Source, FolderPath))
    End Function


    ''' <summary>
    ''' False searches only this folder; True recurses into subfolders.
    ''' </summary>
    Public Function GetTracks(ByVal includeSubFolders As Boolean) As List(Of MediaFile)
        Return Me.GetTracks(If(Not includeSubFolders, FileServices.SearchOption.None, FileServices.SearchOption.Recursive))
    End Function


    ''' <summary>
    ''' The TriState is ignored, and the search covers only this folder.
    ''' </summary>
    Public Overridable Function GetTracks(ByVal state As TriState) As List(Of MediaFile)
        Return Me.GetTracks(FileServices.SearchOption.None)
    End Function


    ''' <summary>
    ''' The folder and progress callbacks are attached for the call and detached in Finally, so the
    ''' events fire only during this scan, even if it throws. The Auto device root returns an empty
    ''' list. Playlist nodes return the device's child items. Other kinds are mapped to a media kind
    ''' before the folder is scanned.
    ''' </summary>
    Public Overridable Function GetTracks(ByVal requestedTracks As FileServices.SearchOption) As List(Of MediaFile)
        Dim device As SyncDevice = Me.GetSettings()

        device.AddFolderChanged(New SyncDevice.FolderChangedHandler(AddressOf Me.OnPathChanged))
        device.AddProgressCount(New SyncDevice.ProgressCountHandler(AddressOf Me.OnProgressChanged))

        Dim kind As MediaKind
        Dim num As Integer
        Dim templist As List(Of MediaFile)
        Try
            If (device.afps AndAlso Me.Location.Source = device._targetFolder AndAlso Me.Mode = ItemType.Auto) Then
                Return New List(Of MediaFile)
            Else
                Select Case Me.Location.Kind
                    Case PlaylistKind.Music
                        kind = MediaKind.Music
                    Case PlaylistKind.Podcast
                        kind = MediaKind.Podcast
                    Case PlaylistKind.AudioBooks
                        kind = MediaKind.AudioBook
                    Case PlaylistKind.Video
                        kind = MediaKind.Video
                    Case PlaylistKind.Playlist
                        kind = MediaKind.Playlist
                        ' Returns before the scan and the vwx filter below, so playlist items are
                        ' not filtered.
                        Return device.GetChildItems(Me.Location.Source)
                    Case Else
                        kind = MediaKind.None
                End Select

                templist = device.GetItems(CType(Me.Location.Source, FolderPath), kind, requestedTracks)

                ' Holds the lock on TrackLibrary.vwx while reading it and drops every track whose
                ' path it contains. Walking backwards keeps the remaining indices valid across
                ' RemoveAt.
                SyncLock TrackLibrary.vwx
                    For num = templist.Count - 1 To 0 Step -1
                        If (TrackLibrary.vwx.Contains(templist(num).Path)) Then
                            templist.RemoveAt(num)
                        End If
                    Next
                End SyncLock

                Return templist
            End If
        Finally
            device.RemoveProgressCount(New SyncDevice.ProgressCountHandler(AddressOf Me.OnProgressChanged))
            device.RemoveFolderChanged(New SyncDevice.FolderChangedHandler(AddressOf Me.OnPathChanged))
        End Try
    End Function
#End Region

    Private Sub OnPathChanged(ByVal path As FolderPath)
        RaiseEvent PathChanged(path)
    End Sub

    Private Sub OnProgressChanged(ByVal number As Integer, ByVal total As Integer)
        RaiseEvent ProgressChanged(number, total)
    End Sub


    Private NotInheritable Class NodeComparer
        Inherits Comparer(Of MediaNode2)

        ''' <summary>
        ''' Compares display names through FileServices.yem.
        ''' </summary>
        Public Overrides Function Compare(ByVal x As MediaNode2, ByVal y As MediaNode2) As Integer
            Return FileServices.yem(x.GetDisplayName(), y.GetDisplayName())
        End Function
    End Class

    Public Delegate Sub PathChangedHandler(ByVal path As FolderPath)
    Public Delegate Sub ProgressHandler(ByVal number As Integer, ByVal total As Integer)

End Class
