' Builds a tree of playlist folders for navigation, either from a device in DeviceRegistry or by
' scanning a disk folder. A disk scan recurses into every subfolder and sorts each file into one
' of three kinds of playlist by its extension. Image files become either folder images or artwork
' attached to a playlist of the same name. Items are then ordered, either by kind and name or by
' the saved manual order. ObjectTextComparer and the two nested comparers all defer to
' FileServices.CompareNames for the final text comparison.
Imports System.IO

''' <summary>
''' Orders TagCodeDisplay values by their ToString text.
''' </summary>
Friend NotInheritable Class ObjectTextComparer
    Inherits Comparer(Of TagCodeDisplay)

    Public Overrides Function Compare(x As TagCodeDisplay, y As TagCodeDisplay) As Integer
        Return FileServices.CompareNames(x.ToString, y.ToString)
    End Function
End Class

Friend NotInheritable Class DirectoryNode
    Public ReadOnly Path As String
    Public Target As FolderPath
    ''' <summary>
    ''' Set during a disk scan to an image file whose name without extension is empty.
    ''' </summary>
    Public BaseFile As FilePath2
    ''' <summary>
    ''' Set during a disk scan to an image file named ".Header" plus an image extension.
    ''' </summary>
    Public HeaderFile As FilePath2
    Public ReadOnly SubFolders As List(Of DirectoryNode) = New List(Of DirectoryNode)()
    Public ReadOnly Items As List(Of PlaylistFile) = New List(Of PlaylistFile)()

    ''' <summary>
    ''' Device constructor. If the device has no playlist folder, Target falls back to its target
    ''' folder and Items stays empty; otherwise the device's playlists in that folder are loaded.
    ''' </summary>
    Public Sub New(name As String)
        With DeviceRegistry.GetItemByName(name)
            Me.Path = name
            If .GetPlaylistFolder().IsEmpty() Then
                Me.Target = ._targetFolder
            Else
                Me.Target = .GetPlaylistFolder()
                Me.Items.AddRange(.GetPlaylists(Me.Target))
            End If
        End With
    End Sub

    Public Sub New(name As String, folder As FolderPath)
        Me.Path = name
        Me.Target = folder
        ' A Nothing name means a disk scan; any other name is looked up as a device in the Else
        ' branch.
        If name Is Nothing Then
            Try
                Dim playlistExtension As String = AppState.AppHost.GetPlaylistExtension()
                Dim imageFiles As New List(Of FilePath2)()
                ' Each directory entry builds a child node with name still Nothing, so the whole
                ' subtree below folder is scanned eagerly.
                For Each entry As FileSnapshot In FileServices.FileServices.FileSearch.EnumerateEntries(folder)
                    If (entry.Attributes And FileAttributes.Directory) = FileAttributes.Directory Then
                        Me.SubFolders.Add(New DirectoryNode(name, New FolderPath(entry.Location.ToString())))
                    Else
                        Dim filePath As FilePath2 = entry.Location
                        ' A file named exactly ".xautopf" has no base name and is skipped.
                        If String.Compare(filePath.GetFileName(), ".xautopf", StringComparison.OrdinalIgnoreCase) <> 0 Then
                            Dim newItem As PlaylistFile
                            ' Extensions are tested in order: .xautopf, then .xradiopf, then the
                            ' host's playlist extension. Any other file is kept only if TagReader
                            ' accepts it as an image.
                            If String.Compare(filePath.GetExtension(), ".xautopf", StringComparison.OrdinalIgnoreCase) = 0 Then
                                newItem = New SmartPlaylist2(filePath)
                            ElseIf String.Compare(filePath.GetExtension(), ".xradiopf", StringComparison.OrdinalIgnoreCase) = 0 Then
                                newItem = New SmartPlaylist(filePath)
                            ElseIf String.Compare(filePath.GetExtension(), playlistExtension, StringComparison.OrdinalIgnoreCase) = 0 Then
                                newItem = New PlaylistFile(New ViewKey(PlaylistKind.Playlist, filePath))
                            Else
                                If Not TagReader.IsImageFile(filePath) Then
                                    Continue For
                                End If
                                ' Named images are held until the loop ends, because their
                                ' playlist may be enumerated after them.
                                Dim baseName As String = filePath.GetNameWithoutExtension()
                                If baseName.Length = 0 Then
                                    Me.BaseFile = filePath
                                    Continue For
                                End If
                                If String.Compare(baseName, ".Header", StringComparison.OrdinalIgnoreCase) = 0 Then
                                    Me.HeaderFile = filePath
                                    Continue For
                                End If
                                imageFiles.Add(filePath)
                                Continue For
                            End If
                            newItem.SetReadOnlyFlag((entry.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly)
                            Me.Items.Add(newItem)
                        End If
                    End If
                Next
                ' Images are matched to playlists by display name, case-insensitively. For
                ' example, "Rock.jpg" sets LoadedPath on "Rock". "Rock.Header.png" drops 7
                ' characters to reach "Rock" and sets SavedPath. "Rock.Icon.png" drops 5
                ' characters and sets the artwork path. When display names repeat, the later
                ' playlist wins the dictionary slot.
                If imageFiles.Count > 0 AndAlso Me.Items.Count > 0 Then
                    Dim byName As New Dictionary(Of String, PlaylistFile)(Me.Items.Count, StringComparer.OrdinalIgnoreCase)
                    Dim playlist As PlaylistFile = Nothing
                    For Each playlist In Me.Items
                        byName(playlist.GetDisplayName()) = playlist
                    Next
                    For Each imageFile As FilePath2 In imageFiles
                        Dim imageName As String = imageFile.GetNameWithoutExtension()
                        If byName.TryGetValue(imageName, playlist) Then
                            playlist.LoadedPath = imageFile
                        ElseIf imageName.EndsWith(".Header", StringComparison.OrdinalIgnoreCase) Then
                            If byName.TryGetValue(imageName.Substring(0, imageName.Length - 7), playlist) Then
                                playlist.SavedPath = imageFile
                            End If
                        ElseIf imageName.EndsWith(".Icon", StringComparison.OrdinalIgnoreCase) AndAlso byName.TryGetValue(imageName.Substring(0, imageName.Length - 5), playlist) Then
                            playlist.SetArtworkPath(imageFile)
                        End If
                    Next
                End If
                ' Subfolders are sorted by their own folder name, not by the full path.
                Me.SubFolders.Sort(New DirectoryNode.NodeNameComparer())
                ' In manual order, playlists listed in ManualPlaylists come first, in that list's
                ' order. The others are sorted with ItemOrderComparer and placed after them. Their
                ' paths are also appended to ManualPlaylists, so the next scan keeps them where
                ' they are.
                If Not SettingsHub.NavigatorSettings.ManualPlaylistOrder Then
                    Me.Items.Sort(New DirectoryNode.ItemOrderComparer())
                Else
                    Dim byPath As New Dictionary(Of FilePath2, PlaylistFile)(Me.Items.Count, PathComparer2.Instance)
                    Dim playlistItem As PlaylistFile = Nothing
                    For Each playlistItem In Me.Items
                        byPath(playlistItem.GetPath()) = playlistItem
                    Next
                    Dim added As New HashSet(Of FilePath2)(SettingsHub.NavigatorSettings.ManualPlaylists.Count, PathComparer2.Instance)
                    Dim ordered As New List(Of PlaylistFile)(Me.Items.Count)
                    For Each itemPath As FilePath2 In SettingsHub.NavigatorSettings.ManualPlaylists
                        If byPath.TryGetValue(itemPath, playlistItem) Then
                            ordered.Add(playlistItem)
                            added.Add(itemPath)
                        End If
                    Next
                    Dim remaining As List(Of PlaylistFile) = New List(Of PlaylistFile)()
                    For Each playlistItem In Me.Items
                        If Not added.Contains(playlistItem.GetPath()) Then
                            remaining.Add(playlistItem)
                            ' This writes into the shared navigator settings as a side effect of
                            ' building the node.
                            SettingsHub.NavigatorSettings.ManualPlaylists.Add(playlistItem.GetPath())
                        End If
                    Next
                    remaining.Sort(New DirectoryNode.ItemOrderComparer())
                    Me.Items.Clear()
                    Me.Items.AddRange(ordered)
                    Me.Items.AddRange(remaining)
                End If
            Catch
            End Try
        Else
            Me.Items.AddRange(DeviceRegistry.GetItemByName(name).GetPlaylists(folder))
        End If
    End Sub

    ''' <summary>
    ''' Shows Target as a path relative to the host's playlists folder.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return CStr(Me.Target.GetRelativeTo(AppState.AppHost.PlaylistsFolder))
    End Function

    ''' <summary>
    ''' When neither grouping by name nor manual order is on, playlists are ranked by kind before
    ''' name: SmartPlaylist2 as "1", SmartPlaylist as "2", and all others as "3". SmartPlaylist2 is
    ''' tested first, so it takes rank 1 even if it also passes the SmartPlaylist test.
    ''' </summary>
    Private NotInheritable Class ItemOrderComparer
        Inherits Comparer(Of PlaylistFile)

        Public Overrides Function Compare(x As PlaylistFile, y As PlaylistFile) As Integer
            If Not SettingsHub.NavigatorSettings.GroupPlaylistsByName AndAlso Not SettingsHub.NavigatorSettings.ManualPlaylistOrder Then
                Dim rankX As String
                If TypeOf x Is SmartPlaylist2 Then
                    rankX = "1"
                ElseIf TypeOf x Is SmartPlaylist Then
                    rankX = "2"
                Else
                    rankX = "3"
                End If
                Dim rankY As String
                If TypeOf y Is SmartPlaylist2 Then
                    rankY = "1"
                ElseIf TypeOf y Is SmartPlaylist Then
                    rankY = "2"
                Else
                    rankY = "3"
                End If
                ' Each rank is a single digit, so comparing the strings gives the same order as
                ' comparing numbers.
                If rankX < rankY Then
                    Return -1
                End If
                If rankX > rankY Then
                    Return 1
                End If
            End If
            ' Equal ranks, and every case in the other modes, fall through to comparing file names
            ' without their extensions.
            Return FileServices.CompareNames(x.GetPath().GetNameWithoutExtension(), y.GetPath().GetNameWithoutExtension())
        End Function
    End Class

    Private NotInheritable Class NodeNameComparer
        Inherits Comparer(Of DirectoryNode)

        Public Overrides Function Compare(x As DirectoryNode, y As DirectoryNode) As Integer
            Return FileServices.CompareNames(x.Target.GetFileName(), y.Target.GetFileName())
        End Function
    End Class
End Class
