''' <summary>
''' Builds and maintains the navigator's folder tree, whose CheckTree nodes carry MediaNode2 tags,
''' handles drags and drops onto it, and turns playlist folders into menus. RefreshTree replaces the
''' root's children with either the filtered folders or BuildEntries. It then replays each stored
''' expanded folder and the old selection through FindNode, which walks down by path prefix and
''' fills nodes on demand with LoadChildren. StartDrop moves folders on a pool task and rewrites the
''' stored expanded-folder list under _treeLock. RefreshTree holds the same lock, so a refresh never
''' reads that list mid-edit.
''' </summary>
Friend NotInheritable Class LibraryOps
    ''' <summary>
    ''' LoadChildren uses this to label shell-namespace children that sit directly inside the user
    ''' profile.
    ''' </summary>
    Private Shared ReadOnly _userProfileFolder As FolderPath = New FolderPath(System.Environment.SpecialFolder.UserProfile)
    Private Shared ReadOnly _treeLock As New Object
    ''' <summary>
    ''' The directory is created before any node changes, so a failure there throws while the tree
    ''' is still untouched.
    ''' </summary>
    Public Shared Function AddNamedNode(ByVal parentNode As CheckTree.NodeHandle, ByVal name As String) As CheckTree.NodeHandle
        Dim key As ViewKey = CType(parentNode.GetTag, MediaNode2).Location
        key.Source = CType(FolderPath.acpw(key, name), FilePath2)
        DeviceRegistry.CreateDirectory(key.Source)
        Dim newNode As CheckTree.NodeHandle = parentNode.AddChild(name)
        parentNode.SetMarked(True)
        newNode.SetImage(IconResources.FolderIcons(0))
        newNode.SetTag(New MediaNode2(key, Nothing, ItemFlags.None, ItemType.Folder))
        Return newNode
    End Function
    Public Shared Sub OnDragEnter(ByVal e As ExtendedDragEventArgs, ByVal requireModifier As Boolean)
        ' The effect starts at None and is raised only when every test below passes, so any
        ' rejected case refuses the drop.
        e.Effect = DragDropEffects.None
        Dim hasFiles As Boolean = e.Data.GetDataPresent(DataFormats.FileDrop)
        Dim target As MediaNode2 = TryCast(e.Context.GetTag(), MediaNode2)
        If hasFiles AndAlso target IsNot Nothing AndAlso Not target.GetPath.IsEmpty Then
            Dim files As List(Of FilePath2) = DragDropHelper.ReadDroppedPaths(e.Data)
            Dim targetPath As String = target.GetPath.GetNormalized
            Dim kind As PlaylistKind
            If TypeOf target Is PlaylistFile Then kind = PlaylistKind.Playlist Else kind = PlaylistKind.ComputerFiles
            FileServices.DragDropHelper.yhy = target.Location
            Dim singleFile As Boolean = files.Count = 1 AndAlso TagReader.gfk(files(0))
            Dim allowed As DragDropEffects = DragDropUtil.aloa(kind, True)
            Dim device As SyncDevice = target.GetSettings

            ' The drop is allowed only when all of these hold: some effect is permitted; the
            ' modifier rule is met (no modifier required, a single file accepted by gfk, the
            ' AllowFolderTreeMove setting, or KeyState bit 8, the Ctrl key); the target is
            ' removable; a single file targets a device with afps set; and several files reach a
            ' Device-mode target only when afps is off.
            If allowed <> DragDropEffects.None AndAlso (requireModifier = False OrElse singleFile OrElse SettingsHub.NavigatorSettings.AllowFolderTreeMove OrElse (e.KeyState And 8) = 8) AndAlso target.IsRemovable _
               AndAlso (singleFile = False OrElse device.afps) AndAlso (singleFile OrElse target.Mode <> ItemType.Device OrElse Not device.afps) Then
                ' When both Copy and Move are permitted, alpb chooses one from the files, the
                ' target path and the key state. Otherwise the single permitted effect is used.
                If allowed = (DragDropEffects.Copy Or DragDropEffects.Move) Then
                    e.Effect = DragDropUtil.alpb(files, targetPath, e.KeyState)
                Else
                    e.Effect = allowed
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' A dropped folder, passed directly or read from the data object, is moved or renamed on a
    ''' pool task, and the callback then runs on the UI thread. Any other drop hands its files to
    ''' imi.
    ''' </summary>
    Public Shared Sub StartDrop(ByVal effect As DragDropEffects, ByVal data As Object, ByVal target As ViewKey, ByVal callback As DropCallback)
        Dim folder As FolderPath
        If TypeOf data Is FolderPath Then
            folder = CType(data, FolderPath)
        Else
            folder = DragDropHelper.ReadSingleDroppedFile(CType(data, IDataObject))
        End If
        If folder.IsEmpty = False Then
            Task.Factory.StartNew(Sub()
                                      Try
                                          Dim newFolder As FolderPath = FolderPath.acpw(target.Source.GetDirectory, folder.GetFileName)
                                          If (effect And DragDropEffects.Move) = DragDropEffects.Move Then
                                              ' Before the move, each stored expanded folder
                                              ' inside the moved one is re-pointed under the new
                                              ' location so the tree can re-expand it. For
                                              ' example, with folder C:\M\Rock and newFolder
                                              ' D:\Rock, C:\M\Rock\Live becomes D:\Rock\Live. The
                                              ' loop runs backwards so RemoveAt never shifts an
                                              ' unvisited index, and re-added entries land past
                                              ' the loop's range.
                                              Dim expanded As List(Of FolderPath) = SettingsHub.NavigatorSettings.ExpandedFolders(4)
                                              SyncLock _treeLock
                                              For index As Integer = expanded.Count - 1 To 0 Step -1
                                                  Dim expandedFolder As FolderPath = expanded(index)
                                                  If folder.IsUnderPathString(expandedFolder) Then
                                                      expanded.RemoveAt(index)
                                                      expanded.Add(FolderPath.acpw(newFolder, CStr(expandedFolder.GetRelativeTo(folder))))
                                                  End If
                                              Next
                                              End SyncLock
                                              ' The move itself runs outside the lock, which is
                                              ' held only for the list edit.
                                              TrackLibrary.MoveFolder(folder, newFolder)
                                              ' This code runs on a pool task, so the status
                                              ' update and the callback are sent to the UI thread.
                                              ' A move reports newFolder; other effects report the
                                              ' original folder.
                                              Program.InvokeOnUi(Sub()
                                                                     StatusReporter.iqq(folder, newFolder)
                                                                     callback.Invoke(newFolder)
                                                                 End Sub)
                                          Else
                                              DeviceRegistry.RenameItem(folder, newFolder)
                                              Program.InvokeOnUi(Sub() callback.Invoke(folder))
                                          End If
                                      Catch ex As Exception
                                          ErrorLog.WriteExceptionToLog(ex)
                                          Program.InvokeOnUi(Sub() MessageDialog.ShowError(String.Format(Localiser.GetText("Main.msg.Utmf-peyhn", "Unable to move folder - ensure you have no files open, tracks playing, or Windows File Manager open in '{0}' or it's sub-folders."), folder.GetFileName)))
                                      End Try
                                  End Sub)
        Else
            ' The copy flag is True only when the effect is exactly Copy.
            DragDropUtil.aloj(CType(data, IDataObject), Sub(droppedFiles As List(Of MediaFile)) StatusReporter.imi(target, droppedFiles, effect = DragDropEffects.Copy))
        End If
    End Sub

    ''' <summary>
    ''' Returns the node to select after rebuilding. The result is Nothing when neither the old
    ''' selection's folder nor the following node's folder can be found.
    ''' </summary>
    Public Shared Function RefreshTree(ByVal root As CheckTree.NodeHandle, ByVal selectedNode As CheckTree.NodeHandle) As CheckTree.NodeHandle
        Dim result As CheckTree.NodeHandle
        SyncLock _treeLock
            ' Waiting here while holding _treeLock means a StartDrop list edit also waits until
            ' the player is ready.
            Program.PlayerReadyEvent.WaitOne()
            Dim selected As MediaNode2 = If(selectedNode Is Nothing, Nothing, TryCast(selectedNode.GetTag, MediaNode2))
            Dim nextItem As MediaNode2 = Nothing
            If selectedNode IsNot Nothing Then
                Dim following As CheckTree.NodeHandle = selectedNode.GetNextNode
                If following IsNot Nothing Then nextItem = TryCast(following.GetTag, MediaNode2)
            End If
            Dim entries As TreeItem()
            ' Filtered mode lists only the configured filtered folders, flat and sorted by
            ' PathComparer. The list stays locked while it is sorted and read.
            If SettingsHub.NavigatorSettings.ShowFilteredFolders AndAlso SettingsHub.NavigatorSettings.FilteredFolders.Count > 0 Then
                SyncLock SettingsHub.NavigatorSettings.FilteredFolders
                    SettingsHub.NavigatorSettings.FilteredFolders.Sort(New PathComparer)
                    Dim filteredItems As New List(Of TreeItem)
                    For Each filteredFolder As FolderPath In SettingsHub.NavigatorSettings.FilteredFolders
                        Dim folderNode As New MediaNode2(New ViewKey(PlaylistKind.ComputerFiles, filteredFolder), filteredFolder.GetFileName, ItemFlags.Filtered, ItemType.Folder)
                        Dim item As New TreeItem(folderNode.ToString, folderNode, folderNode.GetIcon)
                        filteredItems.Add(item)
                        item.IsVisible = True
                    Next
                    If filteredItems.Count > 0 Then entries = filteredItems.ToArray Else entries = BuildEntries(DialogMode.FilesOnly, False)
                End SyncLock
            Else
                entries = BuildEntries(DialogMode.FilesOnly, False)
            End If
            root.SetChildren(entries, True)

            ' FindNode loads and marks every node along each stored path, which restores the
            ' earlier expansion; its return value is not needed here.
            For Each expandedFolder As FolderPath In SettingsHub.NavigatorSettings.ExpandedFolders(4)
                FindNode(root, expandedFolder)
            Next
            result = Nothing
            If selected IsNot Nothing Then
                result = FindNode(root, selected.GetParentPath)
                If result Is Nothing AndAlso nextItem IsNot Nothing Then result = FindNode(root, nextItem.GetParentPath)
            End If
            root.SetMarked(True)
        End SyncLock
        Return result
    End Function
    ''' <summary>
    ''' A MediaNode2 counts as a device when its settings set afps, unless its parent path is the
    ''' application folder or its connection is Network. Both mode admits everything, FilesOnly
    ''' admits non-devices and FoldersOnly admits devices. For example, a network folder in
    ''' FilesOnly mode ends with isDevice False and is listed.
    ''' </summary>
    Public Shared Function BuildEntries(ByVal mode As DialogMode, ByVal includeDeviceIds As Boolean) As TreeItem()
        Dim node As MediaNode2
        Dim computerItems As List(Of MediaNode2) = ShellFolders.GetComputerItems
        Dim entries As New List(Of TreeItem)
        Dim appFolder As FolderPath = AppState.hsd
        Dim groupItem As TreeItem = Nothing
        Dim groupChildren As New List(Of TreeItem)
        ' Starting at 1 leaves the first computer item out.
        For index As Integer = 1 To computerItems.Count - 1
            node = computerItems.Item(index)
            Try
                Dim isDevice As Boolean
                If TypeOf node Is MediaNode Then
                    isDevice = False
                Else
                    Dim device As SyncDevice = node.GetSettings
                    isDevice = device.afps
                    If node.GetParentPath = appFolder Then isDevice = False
                    If isDevice Then
                        If includeDeviceIds Then
                            ' With includeDeviceIds set, a device node is replaced by a Folder
                            ' node whose key carries the device id.
                            node = New MediaNode2(New ViewKey(PlaylistKind.ComputerFiles, node.GetParentPath, device._deviceId), node.GetLabel, ItemFlags.None, ItemType.Folder)
                        End If
                    End If
                    If device._connectionKind = FolderKind.Network Then isDevice = False
                End If
                If (mode And DialogMode.Both) = DialogMode.Both OrElse (isDevice = False AndAlso (mode And DialogMode.FilesOnly) = DialogMode.FilesOnly) OrElse (isDevice AndAlso (mode And DialogMode.FoldersOnly) = DialogMode.FoldersOnly) Then
                    Dim item As New TreeItem(node.GetDisplayName, node, node.GetIcon)
                    ' Non-MediaNode entries go straight to the top level. MediaNode entries are
                    ' dropped in Menu mode. Otherwise the Group entry is listed and the rest
                    ' become its children, so without a Group they never appear, and with several
                    ' Groups only the last one gets them.
                    If TypeOf node Is MediaNode = False Then
                        item.IsVisible = True
                        entries.Add(item)
                    ElseIf (mode And DialogMode.Menu) <> DialogMode.Menu Then
                        If node.Mode = ItemType.Group Then
                            groupItem = item : entries.Add(item)
                        Else
                            item.IsVisible = True
                            groupChildren.Add(item)
                        End If
                    End If
                End If
            Catch ex As Exception
                ErrorLog.LogWithTimestamp(node.GetPath.ToString & " - " & ex.Message)
            End Try
        Next
        If groupItem IsNot Nothing Then groupItem.Children = groupChildren
        Return entries.ToArray
    End Function
    ''' <summary>
    ''' Fills an expandable node from its tag's GetChildren. A node that yields no children is
    ''' unmarked and made non-expandable, so it is not loaded again.
    ''' </summary>
    Public Shared Sub LoadChildren(ByVal treeNode As CheckTree.NodeHandle)
        If treeNode.IsExpandable Then
            Dim parentItem As MediaNode2 = CType(treeNode.GetTag, MediaNode2)
            parentItem.GetSettings()
            Try
                Dim items As New List(Of TreeItem)
                For Each child As MediaNode2 In parentItem.GetChildren()
                    Dim item As New TreeItem(child.GetDisplayName, child, IconResources.FolderIcons(0))
                    ' Under a shell-namespace parent (a source starting with "::"), a child whose
                    ' folder sits directly in the user profile gets the profile folder's name
                    ' appended. For example, C:\Users\Name\Music shows as "Music (Name)".
                    If parentItem.Location.Source.GetRaw.StartsWith("::", StringComparison.Ordinal) Then
                        Dim childFolder As FolderPath = child.GetParentPath
                        If childFolder.IsUnder(_userProfileFolder) Then
                            childFolder = child.GetParentPath
                            If childFolder.GetParent = _userProfileFolder Then item.Text &= " (" & childFolder.GetParent.GetFileName & ")"
                        End If
                    End If
                    ' The type tests run in order and the first match wins. Any failure while
                    ' picking an icon is ignored, which leaves the default folder icon in place.
                    Try
                        If TypeOf child Is SmartPlaylist2 Then
                            item.Image = IconResources.PlaylistSmartIcons(0)
                        ElseIf TypeOf child Is SmartPlaylist Then
                            item.Image = IconResources.PlaylistMixerIcons(0)
                        ElseIf TypeOf child Is PlaylistFile Then
                            item.Image = IconResources.amqu(0)
                        ElseIf child.Location.Kind = PlaylistKind.Music Then
                            item.Image = IconResources.MusicLibraryIcons(0)
                        ElseIf child.Location.Kind = PlaylistKind.Podcast Then
                            item.Image = IconResources.PodcastsIcons(0)
                        ElseIf child.Location.Kind = PlaylistKind.AudioBooks Then
                            item.Image = IconResources.AudioBooksIcons(0)
                        ElseIf child.Location.Kind = PlaylistKind.Video Then
                            item.Image = IconResources.VideoIcons(0)
                        End If
                    Catch
                    End Try
                    ' Only available children outside the Music, Podcast, AudioBooks and Video
                    ' kinds are made visible.
                    If child.IsAvailable AndAlso child.Location.Kind <> PlaylistKind.Music AndAlso child.Location.Kind <> PlaylistKind.Podcast AndAlso child.Location.Kind <> PlaylistKind.AudioBooks AndAlso child.Location.Kind <> PlaylistKind.Video Then item.IsVisible = True
                    items.Add(item)
                Next
                If items.Count = 0 Then
                    treeNode.SetMarked(False)
                    treeNode.SetExpandable(False)
                Else
                    treeNode.SetChildren(items, True)
                    treeNode.SetMarked(True)
                End If
            Catch ex As Exception
                ' Errors are logged only for an editable parent; otherwise they are dropped
                ' silently.
                If parentItem.CanEdit Then ErrorLog.WriteExceptionToLog(ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Collects the folder of each leaf's parent node, keeping the first seen per path under
    ''' PathComparer.sql. It then keeps one path from every nested pair. An existing entry is
    ''' removed when existing.IsUnderPathString(candidate) holds, and the candidate is skipped when
    ''' the reverse holds.
    ''' </summary>
    Public Shared Function UniqueFolders(ByVal root As CheckTree.NodeHandle) As List(Of MediaNode2)
        Dim node As MediaNode2
        Dim walker As CheckTree.NodeWalker = root.CreateWalker
        Dim folders As New Dictionary(Of FolderPath, MediaNode2)(PathComparer.sql)
        Do Until walker.MoveNext2(TreeFlags.None) = False
            If walker.Current.GetChildCount = 0 Then
                node = CType(walker.Current.GetParent.GetTag, MediaNode2)
                If node IsNot Nothing AndAlso folders.ContainsKey(node.GetParentPath) = False Then folders.Add(node.GetParentPath, node)
            End If
        Loop
        Dim result As New List(Of MediaNode2)
        For Each candidate As MediaNode2 In folders.Values
            Dim covered As Boolean = False
            For index As Integer = result.Count - 1 To 0 Step -1
                Dim existing As MediaNode2 = result.Item(index)
                If existing.GetParentPath.IsUnderPathString(candidate.GetParentPath) Then result.RemoveAt(index) : Continue For
                If candidate.GetParentPath.IsUnderPathString(existing.GetParentPath) Then covered = True : Exit For
            Next
            If covered = False Then result.Add(candidate)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Searches the children of parentNode for the node whose source equals path, marking each
    ''' ancestor on the way and loading the found node's children. A child whose source is not a
    ''' case-insensitive prefix of the normalized path is skipped, so for D:\Music\Rock only the D:\
    ''' branch is searched. A Group node is searched by calling FindNode on each member, which looks
    ''' among that member's children.
    ''' </summary>
    Public Shared Function FindNode(ByVal parentNode As CheckTree.NodeHandle, ByVal path As FilePath2) As CheckTree.NodeHandle
        Dim normalized As String = path.GetNormalized
        For index As Integer = 0 To parentNode.GetChildCount - 1
            Dim child As CheckTree.NodeHandle = parentNode.GetChild(index)
            If child.GetTag IsNot Nothing Then
                Dim item As MediaNode2 = CType(child.GetTag, MediaNode2)
                If item.Mode = ItemType.Group Then
                    Dim found As CheckTree.NodeHandle
                    For subIndex As Integer = 0 To child.GetChildCount - 1
                        found = FindNode(child.GetChild(subIndex), path)
                        If found IsNot Nothing Then child.SetMarked(True) : Return found
                    Next
                ElseIf item.Location.Source = path Then
                    LoadChildren(child)
                    child.SetMarked(True)
                    Return child
                ElseIf normalized.StartsWith(item.Location.Source.GetRaw, StringComparison.OrdinalIgnoreCase) = False Then
                    Continue For
                Else
                    Dim match As CheckTree.NodeHandle = FindInSubtree(child, path)
                    If match IsNot Nothing Then child.SetMarked(True) : Return match
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Loads the node's children and descends only into Folder children that contain path. On a
    ''' miss, the node's original marked state is put back, undoing any change LoadChildren made.
    ''' </summary>
    Private Shared Function FindInSubtree(ByVal parentNode As CheckTree.NodeHandle, ByVal path As FilePath2) As CheckTree.NodeHandle
        Dim wasMarked As Boolean = parentNode.IsMarked
        If parentNode.IsExpandable Then LoadChildren(parentNode)
        For index As Integer = 0 To parentNode.GetChildCount - 1
            Dim child As CheckTree.NodeHandle = parentNode.GetChild(index)
            If child.GetTag IsNot Nothing Then
                Dim item As MediaNode2 = CType(child.GetTag, MediaNode2)
                If item.Mode = ItemType.Folder AndAlso item.GetParentPath.IsUnderPathString(path) Then
                    ' An exact match only gets its children loaded here; the callers on the way up
                    ' mark its ancestors.
                    If item.Location.Source = path Then LoadChildren(child) : Return child
                    Dim found As CheckTree.NodeHandle = FindInSubtree(child, path)
                    If found IsNot Nothing Then child.SetMarked(True) : Return found
                End If
            End If
        Next
        parentNode.SetMarked(wasMarked)
        Return Nothing
    End Function
    ''' <summary>
    ''' A throwaway root item collects the top level so that its entries can be returned as a plain
    ''' list.
    ''' </summary>
    Public Shared Function BuildMenuItems(ByVal handler As EventHandler, ByVal key As String) As List(Of ScreenAwareMenuItem)
        Dim rootItem As New ScreenAwareMenuItem
        AddMenuItems(AppState.AppHost.hzf(key), rootItem, handler)
        Dim items As New List(Of ScreenAwareMenuItem)
        For Each item As ScreenAwareMenuItem In rootItem.DropDownItems
            items.Add(item)
        Next
        Return items
    End Function
    Private Shared Sub AddMenuItems(ByVal folder As DirectoryNode, ByVal parentItem As ScreenAwareMenuItem, ByVal handler As EventHandler)
        Dim folderItem As ScreenAwareMenuItem
        For Each subFolder As DirectoryNode In folder.SubFolders
            Dim folderName As String = subFolder.Target.GetFileName
            ' Doubling each ampersand makes the menu show a literal & rather than a mnemonic
            ' underline.
            folderItem = New ScreenAwareMenuItem(folderName.Replace("&", "&&"))
            AddMenuItems(subFolder, folderItem, handler)
            ' A folder with no playlists anywhere below it is disposed, so empty branches never
            ' appear.
            If folderItem.DropDownItems.Count = 0 Then
                folderItem.Dispose()
            Else
                parentItem.DropDownItems.Add(folderItem)
            End If
        Next
        For Each playlist As PlaylistFile In folder.Items
            ' Remote playlists are left out. Each item keeps its PlaylistFile in Tag so the
            ' handler can find it.
            If playlist.IsRemote = False Then
                Dim playlistItem As New ScreenAwareMenuItem(playlist.GetDisplayName.Replace("&", "&&"), handler) With {.Tag = playlist, .CheckOnClick = False}
                parentItem.DropDownItems.Add(playlistItem)
            End If
        Next
    End Sub
End Class
