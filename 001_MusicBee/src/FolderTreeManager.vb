' Builds and maintains the computer folder tree in the navigator and the playlist menus. The tree
' gets its root nodes from the drives, shell libraries or a filtered folder list, and folder nodes
' are filled only when ExpandFolderNode runs. GetExpandedFolders reduces the open nodes to the
' deepest expanded folders, and PopulateComputerNodes reopens those saved folders through
' ScanFoldersForLocation. Drag-over code picks the drop effect, and the drop handler moves or
' copies a folder, or sends files to a folder, after rewriting the saved expanded paths. A shared
' lock makes whole population passes run one at a time.
Imports MusicBee.Controls
Imports MusicBee.Controls.Tree
Imports MusicBee.Media
Imports MusicBee.Settings

Class FolderTreeManager
    ''' <summary>
    ''' ExpandFolderNode compares against this folder to label children of shell-namespace nodes
    ''' that sit directly inside the user profile.
    ''' </summary>
    Private Shared userProfileFolder As FolderLocation = New FolderLocation(Environment.SpecialFolder.UserProfile)
    ''' <summary>
    ''' Serializes PopulateComputerNodes so two callers cannot interleave SetNodes and the rescans
    ''' that follow it.
    ''' </summary>
    Private Shared ReadOnly populateComputerNodesLock As New Object

#Region " Public Methods "

    ''' <summary>
    ''' Creates the folder on storage before adding the node, so a failing CreateFolder throws
    ''' before the tree changes; the parent's Tag must be a FolderInfo.
    ''' </summary>
    Public Shared Function CreateNewFolderNode(parentNode As TreeNode, name As String) As TreeNode
        Dim folderUrl As ContentLocation = DirectCast(parentNode.Tag, FolderInfo).ContentLocation
        folderUrl.Url = FolderLocation.BuildPath(folderUrl, name)
        StorageManager.CreateFolder(folderUrl.Url)
        Dim folderNode As TreeNode = parentNode.AddNode(name)
        ' The parent is expanded so the new child is visible at once.
        parentNode.Expanded = True

        folderNode.Icon = ImageGallery.Folder
        folderNode.Tag = New FolderInfo(folderUrl, Nothing, FolderIcon.Computer)
        Return folderNode
    End Function

    ''' <summary>
    ''' Sets e.Effect for a folder-tree drop target; on the early return for top-level nodes or
    ''' unsupported data, the effect is left as it was.
    ''' </summary>
    Public Shared Sub OnQueryDragOver(e As TreeViewQueryDragOverEventArgs, fromNode As TreeNode, dragFromSamePanel As Boolean)
        Dim isPlaylistUrls As Boolean = Not DataHelper.ParsePlaylistUrlFromDataObject(e.Data).IsEmpty
        If e.Node.Level <= 0 OrElse (Not isPlaylistUrls AndAlso Not e.Data.GetDataPresent(DataFormats.FileDrop)) Then Return

        Dim dragFromDeviceId As String
        Dim dragPathRoot As String

        ' A source node without a FolderInfo leaves the device id and root as Nothing, which then
        ' take part in the comparisons below.
        If Not TypeOf fromNode.Tag Is FolderInfo Then
            dragFromDeviceId = Nothing
            dragPathRoot = Nothing
        Else
            Dim fromFolderInfo As FolderInfo = DirectCast(fromNode.Tag, FolderInfo)
            dragPathRoot = fromFolderInfo.Url.RootFolderPath
            dragFromDeviceId = fromFolderInfo.Storage.PortableDeviceId
        End If

        Dim targetNodeInfo As FolderInfo = DirectCast(e.Node.Tag, FolderInfo)
        Dim targetPath As String = targetNodeInfo.Url.RootFolderPath

        Dim targetContentType As ContentType
        ' The content type decides which file operations FileHelper reports as allowed for this
        ' target.
        If TypeOf targetNodeInfo Is PlaylistInfo Then
            targetContentType = ContentType.Playlist
        Else
            targetContentType = ContentType.ComputerFiles
        End If

        ' Set before any rejection, so the active drop target is recorded even when the effect
        ' ends up None.
        Win32.CustomDragDrop.ActiveDropTarget = targetNodeInfo.ContentLocation
        Dim sameDevice As Boolean
        ' AndAlso binds tighter than OrElse, so this is: playlist URLs, or a same-panel drag with
        ' tree moves disabled, or a target with an empty URL. In each of these cases sameDevice is
        ' False, which later forces Copy.
        If isPlaylistUrls OrElse dragFromSamePanel AndAlso Not Settings.PanelConfiguration.Navigator.AllowFolderTreeMove OrElse targetNodeInfo.ContentLocation.Url.IsEmpty Then
            sameDevice = False
        Else
            sameDevice = targetNodeInfo.Storage.PortableDeviceId = dragFromDeviceId
        End If
        Dim allowedDragOperations As DragDropEffects = FileHelper.GetAllowedFileOperations(targetContentType, True)

        Dim targetStorage As Storage = targetNodeInfo.Storage
        ' Any one clause rejects the drop: no allowed operation; a same-panel drag with moves
        ' disabled onto the same root unless key-state bit 8 is set; a read-only target; storage
        ' not ready; playlist URLs onto non-removable storage; or files onto the root folder of a
        ' removable device.
        If allowedDragOperations = DragDropEffects.None OrElse
        dragFromSamePanel AndAlso Not Settings.PanelConfiguration.Navigator.AllowFolderTreeMove AndAlso targetPath = dragPathRoot AndAlso (e.KeyState And 8) <> 8 OrElse
        Not targetNodeInfo.IsWriteable OrElse
        Not targetStorage.IsReady OrElse
        isPlaylistUrls AndAlso Not targetStorage.IsRemoveableDevice OrElse
        Not isPlaylistUrls AndAlso targetNodeInfo.FolderType = FolderType.RootFolder AndAlso targetStorage.IsRemoveableDevice Then
            e.Effect = DragDropEffects.None
            Return
        End If

        ' Effect choice. Across devices it is always Copy. On one device, when both Copy and Move
        ' are allowed, the modifier bits decide first, then the roots. For example, with no bits
        ' set, a root of "C:\" dragged to a target with the root "D:\" gives Copy, while equal
        ' roots give Move.
        If Not sameDevice Then
            e.Effect = DragDropEffects.Copy
        ElseIf allowedDragOperations = (DragDropEffects.Copy Or DragDropEffects.Move) Then
            ' Bit 8 is tested before bit 4, so when both are set the result is Copy.
            If (e.KeyState And 8) = 8 Then
                e.Effect = DragDropEffects.Copy
            ElseIf (e.KeyState And 4) = 4 Then
                e.Effect = DragDropEffects.Move
            ElseIf String.Compare(dragPathRoot, targetPath, StringComparison.OrdinalIgnoreCase) <> 0 Then
                e.Effect = DragDropEffects.Copy
            Else
                e.Effect = DragDropEffects.Move
            End If
        Else
            ' When only one operation, or none, is allowed, that value is used as it is.
            e.Effect = allowedDragOperations
        End If

        ' Storage that cannot move files cancels a Move outright and does not fall back to Copy.
        If e.Effect = DragDropEffects.Move AndAlso Not targetStorage.IsFileMoveSupported Then e.Effect = DragDropEffects.None
    End Sub
    ''' <summary>
    ''' Returns the destination folder after a folder move and the source folder after a folder
    ''' copy. It returns FolderLocation.Empty for dropped files or when the folder operation fails.
    ''' </summary>
    Public Shared Function DropFilesOnFolderNode(e As DragEventArgs, targetLocation As ContentLocation) As FolderLocation
        Dim newFolder As FolderLocation = DataHelper.ParseFolderPathFromDataObject(e.Data)
        If Not newFolder.IsEmpty Then
            ' The destination is the target's folder path joined with the dragged folder's name.
            Dim targetFolder As FolderLocation = FolderLocation.BuildPath(targetLocation.Url.FolderPath, newFolder.Name)
            Dim folderList As List(Of FolderLocation) = Settings.PanelConfiguration.Navigator.InitialExpandedFolders(PanelType.FolderTree)
            ' Saved expanded folders under the dragged folder are re-pointed beneath the
            ' destination. The loop runs backwards so RemoveAt does not shift the indexes still to
            ' visit, and the entries it appends sit past k, so they are never revisited.
            For k As Integer = folderList.Count - 1 To 0 Step -1
                Dim itemLocation As FolderLocation = folderList(k)
                If newFolder.IsParentOf(itemLocation) Then
                    folderList.RemoveAt(k)
                    folderList.Add(FolderLocation.BuildPath(targetFolder, itemLocation(newFolder)))
                End If
            Next
            Try
                ' Effect is tested as a bit flag, so any value containing Move takes the move
                ' path.
                If (e.Effect And DragDropEffects.Move) = DragDropEffects.Move Then
                    FileManager.MoveFolder(newFolder, targetFolder)
                    ' After a successful move, the main form is told the old and new locations.
                    MusicBeeMain.OnContentLocationMoved(newFolder, targetFolder)
                    Return targetFolder
                Else
                    FileManager.CopyFolder(newFolder, targetFolder)
                    Return newFolder
                End If
            Catch ex As Exception
                ' The failure is logged and shown to the user, and control falls through to return
                ' Empty.
                ErrorHandler.LogError(ex)
                ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Main.msg.Utmf-peyhn", "Unable to move folder - ensure you have no files open, tracks playing, or Windows File Manager open in '{0}' or it's sub-folders."), newFolder.Name))
            End Try
        Else
            ' For file drops, the handler receives the parsed files. It asks for a copy only when
            ' e.Effect is exactly Copy, so a value such as Copy Or Move goes through as not-copy.
            ' Errors inside the handler are reported and not rethrown.
            Dim continuationHandler As FileContinuatonHandler = Sub(parsedFiles)
                                                                    Try
                                                                        MusicBeeMain.SendFilesToFolder(targetLocation, parsedFiles, (e.Effect = DragDropEffects.Copy))
                                                                    Catch ex As Exception
                                                                        ErrorHandler.ReportError(ex, Nothing)
                                                                    End Try
                                                                End Sub
            FileHelper.ProcessFilesFromDataObject(e.Data, False, continuationHandler)
        End If
        Return FolderLocation.Empty
    End Function

    ''' <summary>
    ''' Blocks on the StorageLoaded handle while holding the lock, so no population starts before
    ''' storage is loaded. Returns the node matching the earlier selection, or Nothing.
    ''' </summary>
    Public Shared Function PopulateComputerNodes(computerRootNode As TreeNode, selectedNode As TreeNode) As TreeNode
        SyncLock populateComputerNodesLock
            MusicBeeApplication.StorageLoaded.WaitOne()
            Dim selectedFolder As FolderInfo
            ' The selected folder is captured before SetNodes replaces the children, and only when
            ' the selection lies under this computer root.
            If Not computerRootNode.IsParentOfNode(selectedNode) Then
                selectedFolder = Nothing
            Else
                selectedFolder = DirectCast(selectedNode.Tag, FolderInfo)
            End If

            Dim rootNodes As TreeNodeData()
            ' With filtered folders enabled and present, those folders become the roots instead of
            ' the drives.
            If Settings.PanelConfiguration.Navigator.ShowFilteredFolders AndAlso Settings.PanelConfiguration.Navigator.FilteredFolders.Count > 0 Then
                ' Sort changes the shared settings list in place, so the sort and the enumeration
                ' both run under that list's lock.
                SyncLock Settings.PanelConfiguration.Navigator.FilteredFolders
                    Settings.PanelConfiguration.Navigator.FilteredFolders.Sort(New FolderLocationComparer)
                    Dim filteredNodes As New List(Of TreeNodeData)
                    For Each location As FolderLocation In Settings.PanelConfiguration.Navigator.FilteredFolders
                        Dim folder As New FolderInfo(New ContentLocation(ContentType.ComputerFiles, location), location.Name, FolderIcon.Folder)
                        Dim data As TreeNodeData = New TreeNodeData(folder.ToString(), folder, folder.GetIcon())
                        filteredNodes.Add(data)

                        ' Marks the node as expandable; its children are loaded later by
                        ' ExpandFolderNode.
                        data.HasNodesPending = True
                    Next
                    ' Falls back to the fixed-drive roots if no filtered nodes were built.
                    If filteredNodes.Count > 0 Then
                        rootNodes = filteredNodes.ToArray()
                    Else
                        rootNodes = GetRootFolderTreeNodes(DriveCategories.FixedDrives, False)
                    End If
                End SyncLock
            Else
                rootNodes = GetRootFolderTreeNodes(DriveCategories.FixedDrives, False)
            End If

            computerRootNode.SetNodes(rootNodes, True)
            ' Each saved expanded folder is reopened along its path before the old selection is
            ' looked up.
            For Each folder As FolderLocation In Settings.PanelConfiguration.Navigator.InitialExpandedFolders(PanelType.FolderTree)
                ScanFoldersForLocation(computerRootNode, folder)
            Next

            Dim matchedNode As TreeNode = Nothing
            If selectedFolder IsNot Nothing Then matchedNode = ScanFoldersForLocation(computerRootNode, selectedFolder.FolderPath)

            computerRootNode.Expanded = True
            Return matchedNode
        End SyncLock
    End Function

    ''' <summary>
    ''' Index 0 of GetRootFolderNodes is skipped. Each remaining folder is classed as removable or
    ''' fixed and kept only when that class was requested. Shell library entries are nested under
    ''' the node whose FolderType is ShellLibrary.
    ''' </summary>
    Public Shared Function GetRootFolderTreeNodes(driveTypes As DriveCategories, fileSystemFoldersOnly As Boolean) As TreeNodeData()
        Dim folders As List(Of FolderInfo) = FolderManager.GetRootFolderNodes()
        Dim fixedDrives As New List(Of TreeNodeData)
        Dim libraryRootDevicePath As FolderLocation = Library.RootDevicePath
        Dim shellLibraryNode As TreeNodeData = Nothing
        Dim shellLibraryChildren As New List(Of TreeNodeData)
        For k As Integer = 1 To folders.Count - 1
            Try
                Dim folder As FolderInfo = folders(k)
                Dim removeableDevice As Boolean
                If TypeOf folder Is ShellLibraryFolderInfo Then
                    removeableDevice = False
                Else
                    Dim folderStorage As Storage = folder.Storage
                    removeableDevice = folderStorage.IsRemoveableDevice
                    ' The drive holding the library root counts as fixed even when its storage is
                    ' removable.
                    If folder.FolderPath = libraryRootDevicePath Then removeableDevice = False
                    ' When only file-system folders are wanted, a removable drive is rewrapped as
                    ' a plain ComputerFiles location that carries its storage id and the Storage
                    ' icon.
                    If removeableDevice AndAlso fileSystemFoldersOnly Then folder = New FolderInfo(New ContentLocation(ContentType.ComputerFiles, folder.FolderPath, folderStorage.Id), folder.PathLabel, FolderIcon.Storage)
                    ' CD storage is classed as fixed, but only after the rewrap above has run.
                    If folderStorage.StorageType = StorageType.CdStorage Then removeableDevice = False
                End If
                ' Unless all DriveCategories.All bits are set, a folder is kept only if its class
                ' matches a requested flag. For example, PopulateComputerNodes passes FixedDrives,
                ' so a removable drive is skipped unless it holds the library root or is CD
                ' storage.
                If Not (driveTypes And DriveCategories.All) = DriveCategories.All AndAlso
                Not (Not removeableDevice AndAlso (driveTypes And DriveCategories.FixedDrives) = DriveCategories.FixedDrives _
                    OrElse removeableDevice AndAlso (driveTypes And DriveCategories.RemovableDrives) = DriveCategories.RemovableDrives) Then
                    Continue For
                End If

                Dim data As New TreeNodeData(folder.Name, folder, folder.GetIcon())
                If Not TypeOf folder Is ShellLibraryFolderInfo Then
                    data.HasNodesPending = True
                    fixedDrives.Add(data)
                Else
                    ' With ExcludeShellLibrary set, both the shell library node and its children
                    ' are left out.
                    If (driveTypes And DriveCategories.ExcludeShellLibrary) <> DriveCategories.ExcludeShellLibrary Then
                        If folder.FolderType = FolderType.ShellLibrary Then
                            shellLibraryNode = data
                            fixedDrives.Add(data)
                        Else
                            data.HasNodesPending = True
                            shellLibraryChildren.Add(data)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A failure on one folder is logged, and only that folder is skipped.
                ErrorHandler.LogError(ex)
            End Try
        Next
        ' The children are attached only if a ShellLibrary node was found; otherwise the collected
        ' children are not returned.
        If shellLibraryNode IsNot Nothing Then shellLibraryNode.Nodes = shellLibraryChildren
        Return fixedDrives.ToArray()
    End Function

    ''' <summary>
    ''' Loads the children of a pending node once, choosing each child's icon and expandability. An
    ''' empty result clears the pending flag, so the expander is not offered again.
    ''' </summary>
    Public Shared Sub ExpandFolderNode(node As TreeNode)
        If Not node.HasNodesPending Then Return
        Dim nodeInfo As FolderInfo = DirectCast(node.Tag, FolderInfo)
        Dim device As Storage = nodeInfo.Storage
        Try
            Dim nodeData As New List(Of TreeNodeData)
            Dim isUserProfileRoot As Boolean = (nodeInfo.ContentLocation.Url = StorageManager.UserFolderPath)
            For Each folder As FolderInfo In nodeInfo.GetFolders()
                Dim data As New TreeNodeData(folder.Name, folder, ImageGallery.Folder)
                ' Under a shell-namespace parent (a location starting with "::"), a child that
                ' sits directly in the user profile gets the profile folder's name appended in
                ' brackets.
                If nodeInfo.ContentLocation.Url.Location.StartsWith("::", StringComparison.Ordinal) AndAlso folder.FolderPath.IsChildOf(userProfileFolder) AndAlso
                folder.FolderPath.ParentPath = userProfileFolder Then data.Text &= " (" & folder.FolderPath.ParentPath.Name & ")"

                Try
                    If TypeOf folder Is SmartPlaylist Then
                        data.Image = ImageGallery.PlaylistSmartNode
                    ElseIf TypeOf folder Is RadioPlaylist Then
                        data.Image = ImageGallery.PlaylistMixerNode
                    ElseIf TypeOf folder Is PlaylistInfo Then
                        data.Image = ImageGallery.PlaylistNode
                    ElseIf folder.ContentLocation.Type = ContentType.Music Then
                        data.Image = ImageGallery.MusicLibraryNode
                    ElseIf folder.ContentLocation.Type = ContentType.Podcast Then
                        data.Image = ImageGallery.PodcastsNode
                    ElseIf folder.ContentLocation.Type = ContentType.AudioBooks Then
                        data.Image = ImageGallery.AudioBooksNode
                    ElseIf folder.ContentLocation.Type = ContentType.Video Then
                        data.Image = ImageGallery.VideoNode
                    Else
                        ' On mass storage, the shell folder icon is used only for children of the
                        ' user-profile root or for special folders, and never for the desktop or
                        ' drive roots. On other devices, only the device root gets the USB storage
                        ' image.
                        If TypeOf device Is MassStorage Then
                            If isUserProfileRoot OrElse Array.IndexOf(StorageManager.SpecialFolders, folder.FolderPath) <> -1 Then
                                If folder.FolderPath <> StorageManager.DesktopPath AndAlso Not folder.FolderPath.IsRootFolder() Then
                                    If ImageGallery.FolderOverriden Then
                                        data.Image = ImageGallery.Folder
                                    Else
                                        data.Image = Win32.GetFolderIcon(folder.FolderPath, False)
                                    End If
                                End If
                            End If
                        ElseIf folder.FolderPath = device.RootFolderPath Then
                            data.Image = ImageGallery.GenericUsbStorage
                        End If
                    End If
                Catch
                    ' Any failure while looking up an icon falls back to the plain folder image.
                    data.Image = ImageGallery.Folder
                End Try
                ' Only folders that support subfolders and are not music, podcast, audiobook or
                ' video locations get a lazy expander.
                If folder.IsFoldersSupported() AndAlso folder.ContentLocation.Type <> ContentType.Music AndAlso Not folder.ContentLocation.Type = ContentType.Podcast AndAlso Not folder.ContentLocation.Type = ContentType.AudioBooks AndAlso Not folder.ContentLocation.Type = ContentType.Video Then data.HasNodesPending = True
                nodeData.Add(data)
            Next
            If nodeData.Count = 0 Then
                node.Expanded = False
                node.HasNodesPending = False
            Else
                node.SetNodes(nodeData, True)
                node.Expanded = True
            End If
        Catch ex As Exception
            ' Errors are logged only when the node's storage is ready. HasNodesPending stays set,
            ' so a later expand tries again.
            If nodeInfo.IsReady Then ErrorHandler.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the parent folder of every leaf node, case-insensitively de-duplicated, then keeps
    ''' only the deepest ones. For example, parents C:\A and C:\A\B reduce to C:\A\B in either
    ''' order. C:\A is removed when C:\A\B arrives, and C:\A is skipped when it arrives second.
    ''' </summary>
    Public Shared Function GetExpandedFolders(rootNode As TreeNode) As List(Of FolderInfo)
        Dim nodeScanner As TreeNodeWalker = rootNode.GetTreeWalker()
        Dim rootFolders As New Dictionary(Of FolderLocation, FolderInfo)(FolderLocationComparer.OrdinalIgnoreCase)

        Do While nodeScanner.MoveNext(False)
            If nodeScanner.Current.NodesCount = 0 Then
                Dim parentFolder As FolderInfo = DirectCast(nodeScanner.Current.Parent.Tag, FolderInfo)
                ' Leaves whose parent has no FolderInfo tag are ignored.
                If parentFolder IsNot Nothing AndAlso Not rootFolders.ContainsKey(parentFolder.FolderPath) Then rootFolders.Add(parentFolder.FolderPath, parentFolder)
            End If
        Loop

        Dim expandedFolders As New List(Of FolderInfo)
        For Each root As FolderInfo In rootFolders.Values
            Dim skipRoot As Boolean = False
            For k As Integer = expandedFolders.Count - 1 To 0 Step -1
                Dim expandedFolder As FolderInfo = expandedFolders(k)
                If expandedFolder.FolderPath.IsParentOf(root.FolderPath) Then
                    expandedFolders.RemoveAt(k)
                ElseIf root.FolderPath.IsParentOf(expandedFolder.FolderPath) Then
                    skipRoot = True
                    Exit For
                End If
            Next
            If Not skipRoot Then expandedFolders.Add(root)
        Next
        Return expandedFolders
    End Function

    ''' <summary>
    ''' Depth-first search for the node whose URL equals url, expanding each node on the matched
    ''' path. Returns Nothing when no node matches.
    ''' </summary>
    Public Shared Function ScanFoldersForLocation(parentNode As TreeNode, url As Url) As TreeNode
        Dim rootFolder As String = url.RootFolderPath
        For k As Integer = 0 To parentNode.NodesCount - 1
            Dim folder As TreeNode = parentNode.Nodes(k)
            If folder.Tag Is Nothing Then Continue For
            Dim nodeFolderInfo As FolderInfo = DirectCast(folder.Tag, FolderInfo)
            Dim matchedNode As TreeNode
            If nodeFolderInfo.FolderType = FolderType.ShellLibrary Then
                For x As Integer = 0 To folder.NodesCount - 1
                    ' Each library child is passed as the parent, so the search runs among that
                    ' child's own nodes.
                    matchedNode = ScanFoldersForLocation(folder.Nodes(x), url)
                    If matchedNode IsNot Nothing Then
                        folder.Expanded = True
                        Return matchedNode
                    End If
                Next
            Else
                If nodeFolderInfo.ContentLocation.Url = url Then
                    ExpandFolderNode(folder)
                    matchedNode = folder
                ElseIf nodeFolderInfo.ContentLocation.Url.Location.StartsWith(rootFolder, StringComparison.OrdinalIgnoreCase) Then
                    matchedNode = ScanSubNodesForLocation(folder, url)
                Else
                    matchedNode = Nothing
                End If
                If matchedNode IsNot Nothing Then
                    folder.Expanded = True
                    Return matchedNode
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads pending children, then follows only SubFolder nodes that contain the target. On a miss
    ''' it restores the node's original Expanded state, undoing the expansion done by
    ''' ExpandFolderNode.
    ''' </summary>
    Private Shared Function ScanSubNodesForLocation(parentNode As TreeNode, locationUrl As Url) As TreeNode
        Dim initiallyExpanded As Boolean = parentNode.Expanded
        If parentNode.HasNodesPending Then ExpandFolderNode(parentNode)
        For k As Integer = 0 To parentNode.NodesCount - 1
            Dim folder As TreeNode = parentNode.Nodes(k)
            If folder.Tag Is Nothing Then Continue For
            Dim nodeFolderInfo As FolderInfo = DirectCast(folder.Tag, FolderInfo)
            If nodeFolderInfo.FolderType = FolderType.SubFolder AndAlso nodeFolderInfo.FolderPath.IsParentOf(locationUrl) Then
                If nodeFolderInfo.ContentLocation.Url = locationUrl Then
                    ExpandFolderNode(folder)
                    Return folder
                Else
                    Dim matchedNode As TreeNode = ScanSubNodesForLocation(folder, locationUrl)
                    If matchedNode IsNot Nothing Then
                        folder.Expanded = True
                        Return matchedNode
                    End If
                End If
            End If
        Next
        parentNode.Expanded = initiallyExpanded
        Return Nothing
    End Function

    Public Shared Function GetPlaylistMenuItems(clickHandler As EventHandler, Optional deviceId As String = Nothing) As List(Of CustomToolStripMenuItem)
        ' This overload always lists only writable playlists.
        Return GetPlaylistMenuItems(True, clickHandler, deviceId)
    End Function

    Public Shared Function GetPlaylistMenuItems(writeablePlaylistsOnly As Boolean, clickHandler As EventHandler, Optional deviceId As String = Nothing) As List(Of CustomToolStripMenuItem)
        Dim tempItem As New CustomToolStripMenuItem
        GetPlaylistMenuItems(Library.Playlists.GetRootFolder(deviceId), tempItem, writeablePlaylistsOnly, clickHandler)
        'moving the items from the just created root item to a new List(Of CustomToolStripMenuItem)
        Dim playlistItems As New List(Of CustomToolStripMenuItem)
        For Each menuItem As CustomToolStripMenuItem In tempItem.DropDownItems
            playlistItems.Add(menuItem)
        Next
        Return playlistItems
    End Function

    ''' <summary>
    ''' Adds folders first, then playlists, recursing into each folder. A folder item with no
    ''' entries is disposed and not added, so folders holding no eligible playlist disappear at
    ''' every level.
    ''' </summary>
    Private Shared Sub GetPlaylistMenuItems(parentFolder As PlaylistFolderInfo, parentMenuItem As CustomToolStripMenuItem, writeablePlaylistsOnly As Boolean, clickHandler As EventHandler)
        For Each folder As PlaylistFolderInfo In parentFolder.Folders
            Dim folderText As String = folder.Path.Name
            ' The ampersand is doubled so the menu shows it as text instead of treating it as a
            ' mnemonic marker.
            Dim folderItem As New CustomToolStripMenuItem(folderText.Replace("&", "&&"))
            GetPlaylistMenuItems(folder, folderItem, writeablePlaylistsOnly, clickHandler)
            If folderItem.DropDownItems.Count = 0 Then
                folderItem.Dispose()
            Else
                parentMenuItem.DropDownItems.Add(folderItem)
            End If
        Next
        For Each playlistFile As PlaylistInfo In parentFolder.Playlists
            ' Smart and radio playlists are left out when only writable playlists are wanted.
            If writeablePlaylistsOnly AndAlso (TypeOf playlistFile Is SmartPlaylist OrElse TypeOf playlistFile Is RadioPlaylist) Then Continue For

            Dim item As New CustomToolStripMenuItem(playlistFile.Name.Replace("&", "&&"), clickHandler)
            item.Tag = playlistFile
            ' Clicking an item runs clickHandler without toggling a check mark; the playlist is
            ' kept in Tag for the handler.
            item.CheckOnClick = False
            parentMenuItem.DropDownItems.Add(item)
        Next
    End Sub

#End Region
End Class
