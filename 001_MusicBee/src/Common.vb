' Playlist commands for the navigator: importing playlist files in the background, renaming,
' naming and de-duplicating tracks dropped onto playlists, deleting playlists and folders,
' reordering tracks, and moving or copying playlists between folders. The navigator tree is
' rebuilt by recursing over the playlist folder hierarchy. It then re-marks the folders recorded
' in the shared expanded-folder list, and drops entries that no longer resolve. During a drag,
' UpdateDragEffect resets the shared DragDropHelper.DropTarget and sets it together with the
' effect; MovePlaylistItem moves or copies a playlist and returns the path it ends up at.
' SidebarItem holds one sidebar entry's settings and caches its picture until ReleaseImage
' disposes it.
Option Strict On
Option Explicit On

Imports MusicBee.Media

Friend NotInheritable Class PlaylistCommands

    ''' <summary>
    ''' Runs the dialog on the UI thread and does the import on a background task. A file that fails
    ''' to import is logged and its name collected, and the remaining files are still imported.
    ''' </summary>
    Public Shared Sub ImportPlaylists()
        Using ofd As OpenFileDialog = New OpenFileDialog
            With ofd
                .Title = Localiser.GetText("Main.menu.ImpPla", "Import Playlist")
                .Filter = "Playlist files (*.asx,*.m3u,*.m3u8,*.pls,*.wpl,*.xspf)|*.asx;*.m3u;*.m3u8;*.pls;*.wpl;*.xspf"
                .InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic)
                .Multiselect = True
                If .ShowDialog(Program.GetActiveForm()) = DialogResult.OK Then
                    ' The task reads only this captured array, never the dialog, which is disposed
                    ' when the Using block ends while the task may still be running.
                    Dim fileNames As String() = .FileNames
                    Task.Factory.StartNew(Sub()
                                              Dim failed As String = ""
                                              Dim count As Integer = 0
                                              For Each fileName As String In fileNames
                                                  Dim path As FilePath2 = CType(fileName, FilePath2)
                                                  Try
                                                      AppHost.AddPlaylist(New PlaylistFile(path), Nothing)
                                                      count += 1
                                                  Catch ex As Exception
                                                      ErrorLog.WriteExceptionToLog(ex)
                                                      ' A separator goes before every name except the
                                                      ' first, so failures a.m3u and b.pls give "a.m3u;
                                                      ' b.pls".
                                                      If failed.Length > 0 Then failed &= "; "
                                                      failed &= path.GetFileName()
                                                  End Try
                                              Next
                                              ' Only successful adds are counted: importing three
                                              ' files where one throws reports 2.
                                              StatusReporter.SetStatus(TextUtilities.FormatCount(CountKind.Playlist, count))
                                              StatusReporter.RefreshPlaylists()
                                              If failed.Length > 0 Then
                                                  ' The task runs off the UI thread, so the error
                                                  ' dialog is marshalled back through InvokeOnUi.
                                                  Program.InvokeOnUi(New MethodInvoker(Sub() MessageDialog.ShowError("The following playlists failed to import:" & Environment.NewLine & failed)))
                                              End If
                                          End Sub)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns False only when the renamed path comes back empty, which is reported as a name clash
    ''' or invalid characters. An unchanged name returns True at once, and a changed path is
    ''' announced so that views showing the old path can follow it.
    ''' </summary>
    Public Shared Function ValidatePlaylistRename(ByVal pl As PlaylistFile, ByVal newName As String) As Boolean

        ' The comparison is ordinal, so a case-only change such as "Rock" to "rock" is not treated
        ' as unchanged and goes on to GetRenamedPath.
        If String.Compare(newName, pl.GetDisplayName(), StringComparison.Ordinal) = 0 Then Return True

        Dim oldPath As FilePath2 = pl.GetPath()
        Dim newPath As FilePath2 = AppHost.GetRenamedPath(pl, newName)
        If newPath.IsEmpty() Then
            MessageDialog.ShowError("Playlist name is already used or has invalid characters")
            Return False
        End If
        ' If the new name resolves to the same path, nobody is notified.
        If newPath <> oldPath Then
            StatusReporter.ReportPathChanged(oldPath, newPath)
            If SettingsHub.NavigatorSettings.ShowPlaylistsTab Then StatusReporter.RefreshPlaylists()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Name priority: the name of a single dropped item, then the album artist shared by every
    ''' selected track, with " - " and the album appended if the album is shared too, else Nothing.
    ''' Tracks all by "A" on albums "X" and "Y" give "A"; a shared album with differing album
    ''' artists gives Nothing.
    ''' </summary>
    Public Shared Function GetDropPlaylistName(ByVal ido As IDataObject, ByVal selectedTracks As List(Of MediaFile)) As String
        Dim itemfolder As FolderPath = DragDropHelper.ReadSingleDroppedFile(ido)
        If Not itemfolder.IsEmpty() Then Return itemfolder.GetFileName()
        If selectedTracks.Count > 0 Then
            Dim s1 As String = selectedTracks(0).GetTagValue(TagCode.AlbumArtist)
            Dim s2 As String = selectedTracks(0).GetTagValue(TagCode.Album)
            ' Track 0 is compared with itself first; tag comparisons ignore case, and any mismatch
            ' clears that candidate for good.
            For Each tr As MediaFile In selectedTracks
                If String.Compare(tr.GetTagValue(TagCode.Album), s2, StringComparison.OrdinalIgnoreCase) <> 0 Then s2 = Nothing
                If String.Compare(tr.GetTagValue(TagCode.AlbumArtist), s1, StringComparison.OrdinalIgnoreCase) <> 0 Then s1 = Nothing
            Next
            If s1 IsNot Nothing Then
                If s2 Is Nothing Then Return TempFiles.SanitizeFileName(s1)
                Return TempFiles.SanitizeFileName(s1 & " - " & s2)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when there is nothing to drop or the prompt is cancelled. Otherwise it
    ''' returns either every non-null incoming track (f2) or only those whose ArtistAndTitle value
    ''' is not already in the selection (f1). The Yes or No answer is written back to
    ''' allowDuplicates.
    ''' </summary>
    Public Shared Function FilterDuplicateTracks(ByVal form As Form, ByVal selectedTracks As IList(Of MediaFile), ByVal filesToDropOverride As List(Of MediaFile), ByRef doNotAskAgain As Boolean, ByRef allowDuplicates As Boolean) As List(Of MediaFile)
        If filesToDropOverride Is Nothing Then Return Nothing
        ' Keys are matched ignoring case, so values differing only in case count as the same
        ' track.
        Dim hsSelection As New HashSet(Of String)(selectedTracks.Count, StringComparer.OrdinalIgnoreCase)
        For Each td As MediaFile In selectedTracks
            If td Is Nothing Then Continue For
            hsSelection.Add(td.GetTagValue(TagCode.ArtistAndTitle))
        Next
        Dim sDuplicates As New List(Of String)
        Dim f1 As New List(Of MediaFile)(filesToDropOverride.Count)
        Dim f2 As New List(Of MediaFile)(filesToDropOverride.Count)
        For Each td As MediaFile In filesToDropOverride
            If td Is Nothing Then Continue For
            Dim s1 As String = td.GetTagValue(TagCode.ArtistAndTitle)
            ' Only clashes with the existing selection count. Selection {A} with incoming {A, B}
            ' gives duplicates {A}, f1 {B} and f2 {A, B}; two incoming copies of B are both kept.
            If hsSelection.Contains(s1) Then
                sDuplicates.Add(s1)
            Else
                f1.Add(td)
            End If
            f2.Add(td)
        Next
        If sDuplicates.Count = 0 Then Return f2
        ' While doNotAskAgain is False, the stored allowDuplicates decides without a prompt; the
        ' prompt below is reached only when doNotAskAgain is True.
        If Not doNotAskAgain Then
            If allowDuplicates Then Return f2 Else Return f1
        End If

        Dim msg As String
        ' A large translation gets one fixed localised sentence; otherwise the English text is
        ' built with a unit word chosen from the duplicate count.
        If Localiser.IsLargeTranslation() Then
            msg = Localiser.GetText("Main.msg.Dtd-dywtat", "Duplicate tracks detected - do you want to add the tracks to this playlist?")
        Else
            msg = String.Format("Duplicate {0} detected - do you want to add the {0} to this playlist?", TextUtilities.UnitWithoutCount(CountKind.Track, sDuplicates.Count))
        End If
        Dim dr As DialogResult = PromptDialog.ShowYesNoPrompt(form, msg, sDuplicates.ToArray(), Localiser.GetText("Main.msg.dnaa", "do not ask again"), doNotAskAgain, 100)
        Select Case dr
            Case DialogResult.Yes
                allowDuplicates = True
                Return f2
            Case DialogResult.No
                allowDuplicates = False
                Return f1
            ' Any other result leaves allowDuplicates unchanged and returns Nothing.
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Smart playlists, and regular ones when the confirmation setting is on and Shift is not held,
    ''' get a yes/no prompt mapped to 0 or -1. Otherwise a two-way choice lets the user delete just
    ''' the playlist (0) or the playlist and its files (1). A result of -1 is treated as
    ''' cancellation.
    ''' </summary>
    Public Shared Function ConfirmDeletePlaylist(ByVal pl As PlaylistFile) As Boolean
        Dim response As Integer
        ' Holding Shift bypasses the setting and brings back the choice that can also delete
        ' files.
        If TypeOf pl Is SmartPlaylist OrElse (Settings.Confirmations.DisablePermDeleteFromPlaylist AndAlso (Control.ModifierKeys And Keys.Shift) <> Keys.Shift) Then
            If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, String.Format(Localiser.GetText("Main.msg.Depl{", "Delete playlist '{0}'?"), pl.GetDisplayName()), MessageBoxButtons.YesNo, DialogResult.Yes) = DialogResult.Yes Then response = 0 Else response = -1
        Else
            response = MessageDialog.ShowChoice(String.Format(Localiser.GetText("Main.msg.Depl{", "Delete playlist '{0}'?"), pl.GetDisplayName()), New String() {Localiser.GetText("Main.msg.Deplon", "Delete playlist only"), Localiser.GetText("Main.msg.Dpafitp", "Delete playlist and files in the playlist")}, 0)
        End If
        If response = -1 Then Return False
        ' The track list is read and its files deleted while the playlist still exists, before
        ' pl.Remove takes it away.
        If response = 1 Then DragDropUtil.DeleteFiles(DragDropUtil.CreateOperation(ViewKey.Empty, pl.GetTracks3(TriState.UseDefault), ExportResult.Computer))
        pl.Remove()
        Return True
    End Function

    ''' <summary>
    ''' Refuses deletion, with a message, if the folder holds any playlist file or any supported
    ''' media file other than one named exactly ".xautopf", the per-folder playlist file that
    ''' BuildPlaylistTree looks up. The folder is deleted only when the scan finds nothing of that
    ''' kind.
    ''' </summary>
    Public Shared Function CanDeleteFolder(ByVal plf As FolderPath) As Boolean
        For Each f1 As FilePath2 In FileServices.FileServices.FileSearch.GetFiles(plf, Nothing, FileServices.SearchOption.Default, False)
            If (TagReader.IsSupportedFile(f1) AndAlso String.Compare(f1.GetFileName(), ".xautopf", StringComparison.OrdinalIgnoreCase) <> 0) OrElse TagReader.IsPlaylistFile(f1) Then
                MessageDialog.ShowError(Localiser.GetText("Main.msg.Tsfineacbd", "The selected folder is not empty and cannot be deleted"))
                Return False
            End If
        Next
        AppHost.DeletePlaylistFolder(plf)
        Return True
    End Function

    ''' <summary>
    ''' Copies the playlist file to newfile, then notifies listeners that the playlist set has
    ''' changed.
    ''' </summary>
    Public Shared Sub CopyPlaylistContents(ByVal pl As PlaylistFile, ByVal newfile As FilePath2)
        FileServices.FileServices.FileService.TransferFile(pl.GetPath(), newfile, True, False)
        AppHost.OnPlaylistsChanged()
        If TypeOf pl Is SmartPlaylist Then
            ' Smart playlists also carry companion files named after the playlist file plus "_".
            ' Each copy takes the new base name and keeps its own extension: with "Mix.xautopf",
            ' companion "Mix.xautopf_a.dat" and newfile "Copy.xautopf", the copy is "Copy.dat".
            For Each csi1 As FilePath2 In FileServices.FileServices.FileSearch.GetFiles(pl.GetPath().GetDirectory(), pl.GetPath().GetFileName() & "_*", FileServices.SearchOption.Default, False)
                FileServices.FileServices.FileService.TransferFile(csi1, TempFiles.ResolveFile(newfile.GetDirectory(), newfile.GetNameWithoutExtension() & csi1.GetExtension()), True, False)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the submenu on each call; it holds a single entry that loads the queue snapshot, or
    ''' stays empty when there is no snapshot title.
    ''' </summary>
    Public Shared Sub PopulateFolderMenu(ByVal sender As Object, ByVal e As EventArgs)
        With DirectCast(sender, ScreenAwareMenuItem)
            .DropDownItems.Clear()
            If NowPlayingQueue.SnapshotTitle IsNot Nothing Then .DropDownItems.Add(New ScreenAwareMenuItem(NowPlayingQueue.SnapshotTitle, New EventHandler(AddressOf OnLoadQueueSnapshot)))
            .DropDown.ResumeLayout()
        End With
    End Sub

    Private Shared Sub OnLoadQueueSnapshot(ByVal sender As Object, ByVal e As EventArgs)
        NowPlayingQueue.LoadQueueSnapshot()
    End Sub

    ''' <summary>
    ''' The item is enabled only while a snapshot exists. The separator added to an empty list gives
    ''' the item a drop-down to open, and PopulateFolderMenu clears it and puts the real entry in
    ''' its place.
    ''' </summary>
    Public Shared Sub UpdateFolderMenu(ByVal item As ScreenAwareMenuItem)
        item.Enabled = NowPlayingQueue.SnapshotTitle IsNot Nothing
        If NowPlayingQueue.SnapshotTitle Is Nothing Then
            item.DropDownItems.Clear()
        ElseIf item.DropDownItems.Count = 0 Then
            item.DropDownItems.Add(New ToolStripSeparator())
        End If
    End Sub

    ''' <summary>
    ''' Builds a new list: unselected tracks up to and including nIndex, then the selected tracks in
    ''' sel order, then the remaining unselected tracks. nSelectedIndex is updated to the focused
    ''' track's new position. Example: [A,B,C,D,E] with sel {1} and nIndex 3 gives [A,C,D,B,E]; a
    ''' focus of 1 becomes 3, 4 stays 4 and 2 becomes 1.
    ''' </summary>
    Public Shared Function MoveTracksToIndex(ByVal tracks As IList(Of MediaFile), ByVal sel As Integer(), ByVal nIndex As Integer, ByRef nSelectedIndex As Integer) As List(Of MediaFile)
        Dim nTracks As New List(Of MediaFile)(tracks.Count)
        ' With nIndex -1 this loop adds nothing, so the selected tracks go to the front; nIndex
        ' must be below tracks.Count.
        For i As Integer = 0 To nIndex
            If Array.IndexOf(Of Integer)(sel, i) = -1 Then nTracks.Add(tracks(i))
        Next
        Dim plSel As New List(Of Integer)(sel)
        ' desti tracks where the next selected track lands in the new list, starting just after
        ' nIndex.
        Dim desti As Integer = nIndex + 1
        For i As Integer = 0 To plSel.Count - 1
            ' Taking a track out from before the destination pulls the destination back by one.
            If plSel(i) < desti Then desti -= 1
            If plSel(i) = nSelectedIndex Then
                nSelectedIndex = desti
            ElseIf plSel(i) < nSelectedIndex Then
                nSelectedIndex -= 1 ' we removed one above
                If nSelectedIndex >= desti Then nSelectedIndex += 1
            Else
                If nSelectedIndex >= desti Then nSelectedIndex += 1
            End If
            ' Later selected indices that lie before the current destination shift down by one,
            ' because the track just placed no longer occupies an earlier slot.
            For ii As Integer = i + 1 To plSel.Count - 1
                If plSel(ii) < desti Then
                    plSel(ii) -= 1
                End If
            Next
            desti += 1
            nTracks.Add(tracks(sel(i)))
        Next
        ' Unselected tracks after nIndex keep their relative order behind the moved block.
        For i As Integer = nIndex + 1 To tracks.Count - 1
            If Array.IndexOf(Of Integer)(sel, i) = -1 Then nTracks.Add(tracks(i))
        Next
        Return nTracks
    End Function

    ''' <summary>
    ''' Rebuilds the playlist nodes under the node and then restores folder marks. Each remembered
    ''' folder is found by walking down from the node through children whose folder contains it. A
    ''' remembered folder that cannot be reached is removed from the list. The whole sync holds the
    ''' expanded-folders object as its lock.
    ''' </summary>
    Public Shared Sub SyncPlaylistTree(ByVal node As CheckTree.NodeHandle, ByVal items As List(Of TreeItem), ByVal preserveState As Boolean)
        SyncLock SettingsHub.NavigatorSettings.ExpandedFolders
            Dim root As New TreeItem()
            BuildPlaylistTree(AppHost.GetPlaylistRoot(), root)
            items.AddRange(root.Children)
            node.SetChildren(items, preserveState)

            ' Iterates backwards so that removing a stale folder does not shift entries still to
            ' be visited.
            For lvc As Integer = SettingsHub.NavigatorSettings.ExpandedFolders(2).Count - 1 To 0 Step -1
                Dim folder As FolderPath = SettingsHub.NavigatorSettings.ExpandedFolders(2)(lvc)
                Dim ptn As CheckTree.NodeHandle = node
                Do
                    Dim tnCollect As CheckTree.NodeHandle = Nothing
                    For i As Integer = 0 To ptn.GetChildCount() - 1
                        Dim tn As CheckTree.NodeHandle = ptn.GetChild(i)
                        If tn.HasChildrenOrExpandable() Then
                            ' A folder node's tag is the playlist at "<folder>\.xautopf" (see
                            ' BuildPlaylistTree), so its parent path is the folder itself.
                            Dim tnFolder As FolderPath = DirectCast(tn.GetTag(), PlaylistFile).GetParentPath()
                            If tnFolder = folder Then
                                ' Exact match: the node is marked only if its children are already
                                ' loaded, and the walk for this folder stops.
                                tn.SetMarked(tn.HasLoadedChildren())
                                Exit Do
                            End If
                            ' The remembered folder lies deeper inside this node's folder, so the
                            ' node is marked and the walk goes on into it.
                            If tnFolder.IsUnderPathString(CType(folder, FilePath2)) Then
                                tn.SetMarked(True)
                                tnCollect = tn
                                Exit For
                            End If
                        End If
                    Next
                    ' No child leads toward the folder at this level, so the entry is stale and is
                    ' dropped.
                    If tnCollect Is Nothing Then SettingsHub.NavigatorSettings.ExpandedFolders(2).Remove(folder)
                    ptn = tnCollect
                Loop While ptn IsNot Nothing
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Recurses depth-first, putting subfolders before playlists at each level, and replaces
    ''' parent.Children wholesale. Each subfolder node is tagged with the playlist found at the
    ''' folder's ".xautopf" file, and that playlist's LoadedPath and SavedPath are set from the
    ''' folder node.
    ''' </summary>
    Private Shared Sub BuildPlaylistTree(ByVal dir As DirectoryNode, ByVal parent As TreeItem)
        Dim sublevel As New List(Of TreeItem)
        For Each subFolder As DirectoryNode In dir.SubFolders
            Dim folderPlaylist As PlaylistFile = AppHost.FindPlaylist(TempFiles.ResolveFile(subFolder.Target, ".xautopf"))
            folderPlaylist.LoadedPath = subFolder.BaseFile
            folderPlaylist.SavedPath = subFolder.HeaderFile
            Dim pn As New TreeItem(subFolder.Target.GetFileName(), folderPlaylist, Nothing)
            sublevel.Add(pn)
            BuildPlaylistTree(subFolder, pn)
        Next
        If dir.Items.Count > 0 Then
            For Each pl As PlaylistFile In dir.Items
                ' Generated playlists are left out of the item list; the folder entries above come
                ' from the subfolder loop instead.
                If Not pl.IsGenerated() Then
                    Dim image As Bitmap
                    If pl.GetArtwork() IsNot Nothing Then
                        image = pl.GetArtwork()
                    ElseIf TypeOf pl Is SmartPlaylist2 Then
                        image = IconResources.PlaylistSmartIcons(0)
                    ElseIf TypeOf pl Is SmartPlaylist Then
                        image = IconResources.PlaylistMixerIcons(0)
                    Else
                        image = IconResources.PlaylistIcons(0)
                    End If
                    sublevel.Add(New TreeItem(pl.GetDisplayName(), pl, image))
                End If
            Next
        End If
        parent.Children = sublevel
    End Sub

    ''' <summary>
    ''' DropTarget is cleared first, so any path that sets no effect also leaves no target. Effect
    ''' None is kept in read-only mode and in every case not matched below.
    ''' </summary>
    Public Shared Sub UpdateDragEffect(ByVal e As ExtendedDragEventArgs)
        FileServices.DragDropHelper.DropTarget = ViewKey.Empty
        Dim effect As DragDropEffects
        Dim targetPlaylist As PlaylistFile
        Dim draggedPlaylist As PlaylistFile
        Dim targetNode As CheckTree.NodeHandle = e.Context
        Dim files As FilePath2() = DragDropHelper.ReadDroppedFolders(e.Data)
        Dim targetFolder As FolderPath
        ' Only the first dropped entry is considered; a drag with no dropped folders counts as an
        ' empty file.
        Dim draggedFile As FilePath2 = If(files Is Nothing, FilePath2.Empty, files(0))
        draggedPlaylist = AppHost.FindPlaylist(draggedFile)
        effect = DragDropEffects.None
        If Not AppEnvironment.IsReadOnlyMode Then
            ' Dropping on empty space either creates a new playlist from dragged tracks (Copy) or,
            ' with manual ordering, moves a known playlist into the playlists root.
            If targetNode Is Nothing Then
                If draggedFile.IsEmpty() Then
                    effect = DragDropEffects.Copy
                    FileServices.DragDropHelper.DropTarget = New ViewKey(PlaylistKind.Playlist)
                ElseIf SettingsHub.NavigatorSettings.ManualPlaylistOrder AndAlso draggedPlaylist IsNot Nothing Then
                    effect = DragDropEffects.Move
                    FileServices.DragDropHelper.DropTarget = New ViewKey(PlaylistKind.ComputerFiles, CType(AppHost.PlaylistsFolder, FilePath2))
                End If
            ElseIf Not draggedFile.IsEmpty() Then
                targetFolder = DirectCast(targetNode.GetTag(), PlaylistFile).GetParentPath()
                ' Files from the auto-playlist filter folder are always copied in as new
                ' playlists, whatever the target.
                If draggedFile.GetDirectory() = AutoPlaylistStore.GetFilterFolder() Then
                    effect = DragDropEffects.Copy
                    FileServices.DragDropHelper.DropTarget = New ViewKey(PlaylistKind.Playlist)
                ElseIf draggedFile.GetDirectory() <> targetFolder OrElse (SettingsHub.NavigatorSettings.ManualPlaylistOrder AndAlso draggedPlaylist IsNot Nothing) Then
                    If draggedPlaylist Is Nothing Then
                        effect = DragDropEffects.Copy
                        FileServices.DragDropHelper.DropTarget = New ViewKey(PlaylistKind.Playlist)
                    Else
                        effect = DragDropEffects.Move
                        FileServices.DragDropHelper.DropTarget = New ViewKey(PlaylistKind.ComputerFiles, CType(targetFolder, FilePath2))
                    End If
                End If
            ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
                targetPlaylist = DirectCast(targetNode.GetTag(), PlaylistFile)
                ' Dropping tracks onto a read-only playlist, or onto the playlist currently shown,
                ' gives no effect.
                If Not targetPlaylist.IsMarkedReadOnly() AndAlso Not (targetPlaylist.Location = Program.ViewSource) Then
                    If targetPlaylist.IsRemovable() Then
                        draggedPlaylist = If(Program.ViewSource.Kind <> PlaylistKind.Playlist, Nothing, AppHost.FindPlaylist(Program.ViewSource.Source))
                        ' KeyState bit 4 is Shift. With Shift held, a local target and a local
                        ' playlist as the current view, the tracks are moved; otherwise they are
                        ' linked.
                        effect = If((e.KeyState And 4) = 4 AndAlso Not targetPlaylist.IsRemote() AndAlso draggedPlaylist IsNot Nothing AndAlso Not draggedPlaylist.IsRemote(), DragDropEffects.Move, DragDropEffects.Link)
                        FileServices.DragDropHelper.DropTarget = targetPlaylist.Location
                    ElseIf targetPlaylist.IsGenerated() Then
                        effect = DragDropEffects.Copy
                        FileServices.DragDropHelper.DropTarget = targetPlaylist.Location
                    End If
                End If
            End If
        End If
        e.Effect = effect
    End Sub

    ''' <summary>
    ''' Returns the playlist's new path when it is moved directly, and the original path in every
    ''' other case, including folder moves and copies. The target folder is the playlists root when
    ''' there is no node or the tag is not a playlist; otherwise it is the parent path of the target
    ''' node's playlist.
    ''' </summary>
    Public Shared Function MovePlaylistItem(ByVal path As FilePath2, ByVal targetNode As CheckTree.NodeHandle, ByVal withCopy As Boolean) As FilePath2
        ' A path that is not a known playlist gets a fresh PlaylistFile.
        Dim pl As PlaylistFile = If(AppHost.FindPlaylist(path), PlaylistFile.Create(path))
        Dim targetFolder As FolderPath
        If targetNode Is Nothing OrElse Not TypeOf targetNode.GetTag() Is PlaylistFile Then
            targetFolder = AppHost.PlaylistsFolder
        Else
            targetFolder = DirectCast(targetNode.GetTag(), PlaylistFile).GetParentPath()
        End If
        If pl.IsGenerated() Then
            Dim sourceFolder As FolderPath = pl.GetParentPath()
            Dim sourceParent As FolderPath = sourceFolder.GetParent()
            Dim allPlaylists As List(Of PlaylistFile) = AppHost.GetAllPlaylists()
            If withCopy Then
                ' Every playlist inside the source folder is recreated at the same path relative
                ' to the folder's parent. With source P\Rock and target T, P\Rock\Best.m3u becomes
                ' T\Rock\Best.m3u.
                For Each other As PlaylistFile In allPlaylists
                    If sourceFolder.IsUnderPathString(other.GetPath()) Then
                        Dim newPath As FilePath2 = TempFiles.ResolveFile(targetFolder, CStr(other.GetPath().GetRelativeTo(sourceParent)))
                        Dim created As New PlaylistFile(newPath, TagReader.GetPlaylistFormat(other.GetPath()), other.GetTracks3(TriState.UseDefault))
                        AppHost.OnPlaylistsChanged()
                    End If
                Next
            Else
                Dim movedCount As Integer = 0
                For Each other As PlaylistFile In allPlaylists
                    ' Only non-generated playlists are moved one by one, using the same
                    ' relative-path mapping as the copy branch.
                    If sourceFolder.IsUnderPathString(other.GetPath()) AndAlso Not other.IsGenerated() Then
                        movedCount += 1
                        AppHost.MovePlaylist(other, TempFiles.ResolveFile(targetFolder, CStr(other.GetPath().GetRelativeTo(sourceParent))))
                    End If
                Next
                Dim newFolder As FolderPath = FolderPath.Combine(targetFolder, sourceFolder.GetFileName())
                ' Once anything has been moved, or the destination folder already exists, the
                ' leftover source folder is deleted; otherwise the whole folder is moved in one
                ' step.
                If movedCount > 0 OrElse FileServices.FileServices.FileSearch.FolderExists(newFolder) Then
                    DeviceRegistry.DeleteItem(sourceFolder)
                Else
                    FileServices.FileServices.FileSearch.MoveFolder(sourceFolder, newFolder, False)
                End If
                StatusReporter.ReportPathChanged(CType(sourceFolder, FilePath2), CType(newFolder, FilePath2))
            End If
        ElseIf withCopy Then
            ' A filter-folder playlist file is copied as it is, and never over an existing file of
            ' the same name.
            If AutoPlaylistStore.GetFilterFolder().IsUnderPathString(path) Then
                Dim newPath As FilePath2 = TempFiles.ResolveFile(targetFolder, path.GetFileName())
                If Not FileServices.FileServices.FileService.FileExists(newPath) Then
                    FileServices.FileServices.FileService.TransferFile(path, newPath, False, False)
                    AppHost.OnPlaylistsChanged()
                End If
            Else
                ' Other copies become new playlists in the default format, keeping the base name
                ' with the default extension.
                Dim newPath As FilePath2 = TempFiles.ResolveFile(targetFolder, path.GetNameWithoutExtension() & AppHost.GetDefaultPlaylistExtension())
                Dim created As New PlaylistFile(newPath, AppHost.DefaultPlaylistFormat, pl.GetTracks3(TriState.UseDefault))
                AppHost.OnPlaylistsChanged()
            End If
        ElseIf pl.GetParentPath() <> targetFolder Then
            Dim newPath As FilePath2 = TempFiles.ResolveFile(targetFolder, pl.GetPath().GetFileName())
            ' Playlists inside the playlists folder are moved; outside ones are added to the
            ' target folder instead.
            If AppHost.PlaylistsFolder.IsUnderPathString(CType(pl.GetParentPath(), FilePath2)) Then
                AppHost.MovePlaylist(pl, newPath)
            Else
                AppHost.AddPlaylist(pl, targetFolder)
            End If
            StatusReporter.ReportPathChanged(path, newPath)
            Return newPath
        End If
        Return path
    End Function
End Class

''' <summary>
''' One sidebar entry: playlist address, criteria, picture file, background colour and the random
''' and recent flags. Its picture is loaded on demand and cached.
''' </summary>
Friend NotInheritable Class SidebarItem
    Public playlistUrl As String
    ''' <summary>
    ''' Set only by a constructor; the default constructor supplies empty criteria.
    ''' </summary>
    Public ReadOnly criteria As PlaylistCriteria
    Public pictureFile As String
    Public bkCol As Color
    Public isRandom As Boolean
    Public isRecent As Boolean
    ''' <summary>
    ''' Cached picture owned by this item; GetImage creates it and ReleaseImage disposes it.
    ''' </summary>
    Private thumbProvider As FileServices.ImageCodec

    ''' <summary>
    ''' Leaves the address and picture unset, and starts with a gray background.
    ''' </summary>
    Public Sub New()
        criteria = New PlaylistCriteria()
        bkCol = Color.Gray
    End Sub

    Public Sub New(ByVal url As String, ByVal crit As PlaylistCriteria, ByVal pic As String, ByVal col As Color, ByVal rand As Boolean, ByVal rec As Boolean)
        playlistUrl = url
        criteria = crit
        pictureFile = pic
        bkCol = col
        isRandom = rand
        isRecent = rec
    End Sub

    ''' <summary>
    ''' Safe to call repeatedly; after it runs, the next GetImage loads the picture again.
    ''' </summary>
    Public Sub ReleaseImage()
        If thumbProvider IsNot Nothing Then
            thumbProvider.Dispose()
            thumbProvider = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Loads pictureFile relative to the cached resource root on first use and returns the cached
    ''' codec after that. Returns Nothing when no picture is set or loading yields no bitmap, and a
    ''' later call then tries again. Callers share the cached instance, which ReleaseImage disposes.
    ''' </summary>
    Public Function GetImage() As FileServices.ImageCodec
        If thumbProvider Is Nothing AndAlso Not String.IsNullOrEmpty(pictureFile) Then
            Dim bmp As Bitmap = ImageLoader.LoadBitmap(New FilePath2(CStr(TempFiles.ResolveFile(ResourceHub.GetCachedRoot(), pictureFile))))
            If bmp IsNot Nothing Then
                ' The bitmap's resolution is set to the display DPI before the bitmap is wrapped
                ' and cached.
                bmp.SetResolution(DisplayScale.Dpi, DisplayScale.Dpi)
                thumbProvider = FileServices.ImageCodec.FromBitmap(bmp)
            End If
        End If
        Return thumbProvider
    End Function
End Class
