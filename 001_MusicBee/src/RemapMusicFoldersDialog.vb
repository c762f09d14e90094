''' <summary>
''' Lets the user point the folders that library files are referenced from at new folders, then
''' rewrites the stored references without moving any file. The constructor gathers the source files
''' and their root folders and narrows that list when the library was opened from a path other than
''' its original one. It then builds one from/to row per folder, naming the boxes "mapFromN" and
''' "mapToN" by row index so the handlers can find them again. Leave validation and the folder
''' browser only warn. actionButton_Click collects the usable pairs, and ExecuteRemapFiles applies
''' them to cached files, artwork links, playlists, monitored folders and settings.
''' </summary>
Friend NotInheritable Class RemapMusicFoldersDialog
    Inherits Controls.Form

    ''' <summary>
    ''' Root folders shown as rows; the position in this list is the N in each row's control names
    ''' and the value of its Tag.
    ''' </summary>
    Public ReadOnly SourceFolders As List(Of FolderLocation)
    ''' <summary>
    ''' Filled by GetRootFolders during construction and walked again by ExecuteRemapFiles, so both
    ''' work on the same set of files.
    ''' </summary>
    Private sourceFiles As List(Of Media.MediaFile)
    ''' <summary>
    ''' Set by actionButton_Click just before ExecuteRemapFiles reads it; it holds only pairs whose
    ''' target exists and differs from a non-empty source.
    ''' </summary>
    Private mappedFolders As FolderMapping()

    Private ReadOnly mainPanel, mappingPanel As Controls.Panel
    Private ReadOnly infoLabel, mapFromLabel, mapToLabel As Controls.Label
    Private ReadOnly actionButton, closeButton As Controls.Button


    Public Sub New()
        MyBase.New

        Me.mainPanel = New Controls.Panel
        Me.mappingPanel = New Controls.Panel
        Me.infoLabel = New Controls.Label
        Me.mapFromLabel = New Controls.Label
        Me.mapToLabel = New Controls.Label
        Me.actionButton = New Controls.Button
        Me.closeButton = New Controls.Button
        Me.SuspendLayout()


        ' RemapMusicFoldersDialog
        '
        MyBase.Text = Localisation.GetTranslation("Main.menu.ReMFP", "Remap Music Folders")
        Me.StartPosition = FormStartPosition.CenterScreen

        ' mainPanel
        '
        Me.mainPanel.ShowBorders = True
        Me.mainPanel.Size = New Size(674, 203)

        ' infoLabel
        '
        Me.infoLabel.AutoSize = False
        Me.infoLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.infoLabel.Bounds = New Rectangle(12, 16, 646, 45)
        Me.infoLabel.TextTrimStyle = TextTrimStyle.WordBreak

        ' mapFromLabel
        '
        Me.mapFromLabel.Location = New Point(12, 76)
        Me.mapFromLabel.Text = Localisation.GetTranslation("LRes.msg.mmfpf", "map music file path from:")

        ' mapToLabel
        '
        Me.mapToLabel.Location = New Point(339, 76)
        Me.mapToLabel.Text = Localisation.GetTranslation("LRes.msg.to", "to:")

        ' actionButton
        '
        Me.actionButton.Bounds = New Rectangle(508, 169, 70, 21)
        Me.actionButton.Text = Localisation.GetTranslation("Main.btn.Update", "Update")

        ' closeButton
        '
        Me.closeButton.DialogResult = DialogResult.Cancel
        Me.closeButton.Bounds = New Rectangle(588, 169, 70, 21)


        ' Apply
        '
        Me.mainPanel.Controls.AddRange(New Control() {infoLabel, Me.mapToLabel, Me.mapFromLabel, actionButton, closeButton})
        Me.mainPanel.ScaleToFont()
        Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)


        ' Besides returning the folders, GetRootFolders fills sourceFiles.
        Me.SourceFolders = Me.GetRootFolders

        ' The library is still at the path it was saved from, so every root folder is listed and
        ' each row starts with its own path as target.
        If Settings.EnvironmentConfiguration.StartupLibraryPath = Media.Library.OriginalPath Then
            infoLabel.Text = Localisation.GetTranslation("LRes.msg.Utdtmf", "Use this dialog to remap music files to a new location. Only the referenced file path in the library will be changed, and no files will be physically moved ie. the files should already be located in the target path.")
            closeButton.Text = Localisation.CloseValue

        Else
            closeButton.Text = Localisation.GetTranslation("Main.btn.Skip", "Skip")


            ' Collapses the first root folder lying under the original library path into the
            ' library path itself, so everything inside the library folder moves as one row.
            Dim libraryFolderFound As Boolean = False

            For i = 0 To SourceFolders.Count - 1
                If SourceFolders(i).IsChildOf(Media.Library.OriginalPath) AndAlso Not libraryFolderFound Then
                    libraryFolderFound = True
                    SourceFolders(i) = Media.Library.OriginalPath
                    Exit For
                End If
            Next
            ' Without such a folder, the library path is added as an extra row and the list is
            ' re-sorted to keep rows in case-insensitive path order.
            If Not libraryFolderFound Then
                SourceFolders.Add(Media.Library.OriginalPath)
                SourceFolders.Sort(FolderLocationComparer.OrdinalIgnoreCase)
            End If

            ' remove any resolved folder locations
            For i = SourceFolders.Count - 1 To 0 Step -1
                If SourceFolders(i) <> Media.Library.OriginalPath AndAlso
                   Media.StorageManager.FolderExists(SourceFolders(i)) Then
                    SourceFolders.RemoveAt(i)
                End If
            Next
            If SourceFolders.Count = 0 Then Return
            infoLabel.Text = Localisation.GetTranslation("LRes.msg.Linlef", "Some of your library music files are no longer in their original folder location, possibly because the library has been restored or copied to a new location. Use this dialog to tell MusicBee where the music files are now located:")
        End If

        ' ignore subsonic source paths
        For i = SourceFolders.Count - 1 To 0 Step -1
            If SourceFolders(i).Location.StartsWith("subsonic:\", StringComparison.OrdinalIgnoreCase) Then
                SourceFolders.RemoveAt(i)
            End If
        Next


        ' Row pitch is a text box height plus a 3 pixel gap; the panel shows six rows before
        ' scrolling, and one wheel notch scrolls one row.
        Dim h As Integer = MusicBee.Controls.TextBox.DefaultHeight + 3
        Me.mappingPanel.Bounds = New Rectangle(0, Me.mapFromLabel.Bottom + 4, Me.mainPanel.Width - Display.DpiScaledPx(5), h * 6)
        Me.mappingPanel.ShowBorders = False
        Me.mappingPanel.ScrollBars = ScrollBars.Vertical
        Me.mappingPanel.AutoHideScrollBars = True
        Me.mappingPanel.ScrollMouseWheelIncrement = h


        Me.mainPanel.Controls.Add(Me.mappingPanel)
        Me.Controls.Add(Me.mainPanel)
        Me.mappingPanel.Initialise()
        ' The scrollable height covers every row; for instance, 10 folders at a pitch of 23 give
        ' 230 pixels.
        Me.mappingPanel.AutoScrollHeight = h * Me.SourceFolders.Count

        ' auto-build target directories


        Dim sourceRootPath As New Uri(Win32.NativeIO.ToSystemPath(Media.Library.OriginalPath))
        Dim targetRootPath As New Uri(Win32.NativeIO.ToSystemPath(Settings.EnvironmentConfiguration.StartupLibraryPath))


        Dim y As Integer = 0

        For i = 0 To Me.SourceFolders.Count - 1
            Dim sourceFolder As FolderLocation = Me.SourceFolders(i)

            Dim targetFolder As FolderLocation
            If Settings.EnvironmentConfiguration.StartupLibraryPath = Media.Library.OriginalPath Then
                targetFolder = sourceFolder
            Else
                ' The source is made relative to the original library root and resolved against
                ' the startup library path, then unescaped because relative URIs percent-encode
                ' characters such as spaces; for example, with D:\Music moved to E:\Music, source
                ' D:\Music\Rock becomes E:\Music\Rock.
                targetFolder = New FolderLocation(Win32.NativeIO.FromSystemPath(Uri.UnescapeDataString(New Uri(targetRootPath, sourceRootPath.MakeRelativeUri(New Uri(Win32.NativeIO.ToSystemPath(sourceFolder)))).LocalPath)))
            End If

            ' A suggested target is kept only if it exists; otherwise the row starts empty and is
            ' skipped on update unless the user fills it.
            If Not Media.StorageManager.FolderExists(targetFolder) Then targetFolder = FolderLocation.Empty

            Dim mapFromBox As New Controls.TextBox
            mapFromBox.Bounds = New Rectangle(Me.mapFromLabel.Left, y, Display.GetFontScaledWidth(305), MusicBee.Controls.TextBox.DefaultHeight)
            mapFromBox.Name = "mapFrom" & i
            ' Source boxes are left out of tab order, so Tab moves through the target boxes by row
            ' through TabIndex i.
            mapFromBox.TabStop = False
            mapFromBox.Tag = i
            mapFromBox.Text = sourceFolder.ToString
            mapFromBox.ToolTipText = mapFromBox.Text
            mapFromBox.Initialise()

            Dim mapToBox As New Controls.TextBox
            mapToBox.Bounds = New Rectangle(Me.mapToLabel.Left, y, Me.mainPanel.Width - Me.mapToLabel.Left - SystemInformation.VerticalScrollBarWidth - Display.DpiScaledPx(8), MusicBee.Controls.TextBox.DefaultHeight)
            mapToBox.Padding = New Padding(2, 2, 22, 2)
            mapToBox.Name = "mapTo" & i
            mapToBox.TabIndex = i
            mapToBox.Tag = i
            mapToBox.Text = targetFolder.ToString
            mapToBox.EnableSelectorButton(AddressOf Me.mapToSelector_Click)
            ' The selector carries the row index so mapToSelector_Click can find its text box and
            ' source folder.
            mapToBox.Selector.Tag = i
            mapToBox.Initialise()
            AddHandler mapToBox.Leave, AddressOf Me.mapTo_Leave

            Me.mappingPanel.Controls.AddRange(New Control() {mapToBox, mapFromBox})
            y += h
        Next

        ' resolve mapping rows too high by scaling form
        Dim dY As Integer = Me.mappingPanel.Height - h
        Me.mainPanel.Height += dY
        Me.actionButton.Top += dY
        Me.closeButton.Top += dY
        Me.Height += dY


        Me.ResumeLayout()


        ' With no rows there is nothing to update; otherwise focus starts in the first target box.
        If Me.SourceFolders.Count = 0 Then
            Me.actionButton.Enabled = False

        Else
            Me.ActiveControl = Me.mappingPanel.Controls("mapTo0")
        End If

        Me.AutoValidate = AutoValidate.EnableAllowFocusChange
        Me.CancelButton = closeButton
        ' Starts as Cancel so a close by any route other than Update reports that nothing was
        ' applied.
        Me.DialogResult = DialogResult.Cancel

        AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
        AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
    End Sub

    ''' <summary>
    ''' Warns about an unrooted or missing target folder but never blocks leaving the box; an empty
    ''' box is accepted silently and later skipped. From a real Leave it warns only if the text was
    ''' modified; mapToSelector_Click passes Nothing, which always warns.
    ''' </summary>
    Private Sub mapTo_Leave(sender As Object, e As Controls.TextChangedEventArgs)
        Dim targetBox As Controls.TextBox = CType(sender, Controls.TextBox)
        Dim folder As New FolderLocation(targetBox.Text)
        Dim index As Integer = CInt(targetBox.Tag)


        If Not folder.IsEmpty Then
            If Not folder.IsPathRooted() Then
                If e Is Nothing OrElse e.IsModified Then MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("LBck.msg.Yntsadittp", "You need to specify a drive in the target path"))

            ElseIf Not Media.StorageManager.FolderExists(folder) Then
                If e Is Nothing OrElse e.IsModified Then MusicBee.Controls.ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("LBck.msg.Fdne", "Folder '{0}' does not exist"), folder))
            End If
        End If
    End Sub

    Private Sub mapToSelector_Click(sender As Object, e As EventArgs)
        ' The row index comes from the selector's Tag, and the matching target box is found by its
        ' "mapTo" name.
        Dim index As Integer = CInt(CType(sender, Controls.SelectorButton).Tag)
        Dim targetBox As Controls.TextBox = DirectCast(Me.mappingPanel.Controls("mapTo" & index), Controls.TextBox)
        Using dialog As New Controls.FolderBrowser
            Dim targetPath As String = targetBox.Text

            dialog.Description = String.Format(Localisation.GetTranslation("LBck.msg.Sttdaffff", "Select the target drive and folder for files from {0}"), Me.SourceFolders(index))
            ' The browser opens at the current target, or at the desktop when the box is empty.
            If Not String.IsNullOrEmpty(targetPath) Then
                dialog.SelectedPath = CType(targetPath, FolderLocation)
            Else
                dialog.SelectedPath = CType(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.DesktopDirectory), FolderLocation)
            End If

            If dialog.ShowDialog(Me) = DialogResult.OK Then
                targetBox.Text = CStr(dialog.SelectedPath)
            End If
        End Using

        ' Validation runs after the browser closes, whether or not a folder was chosen, so a bad
        ' path already in the box is reported again.
        targetBox.Focus()
        Me.mapTo_Leave(targetBox, Nothing)
    End Sub

    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        Dim mappedFolders As New List(Of FolderMapping)
        For i = 0 To Me.SourceFolders.Count - 1
            ' Forward slashes are turned into backslashes before comparing, so a typed D:/Music
            ' matches D:\Music.
            Dim sourceFolder As New FolderLocation(Me.mappingPanel.Controls("mapFrom" & i).Text.Replace("/"c, "\"c))
            Dim targetFolder As New FolderLocation(Me.mappingPanel.Controls("mapTo" & i).Text.Replace("/"c, "\"c))


            ' Rows with an empty side, or with the same folder on both sides, are skipped without
            ' error.
            If Not sourceFolder.IsEmpty AndAlso sourceFolder <> targetFolder AndAlso Not targetFolder.IsEmpty Then
                If Not Media.StorageManager.FolderExists(targetFolder) Then
                    ' The first missing target stops the whole update with the dialog still open,
                    ' and no mapping is applied.
                    MusicBee.Controls.ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("LBck.msg.Fdne", "Folder '{0}' does not exist"), targetFolder))
                    Return
                End If
                mappedFolders.Add(New FolderMapping(sourceFolder, targetFolder))
            End If
        Next
        Me.mappedFolders = mappedFolders.ToArray

        ' With no usable pairs the dialog still closes with OK, but nothing is remapped.
        If Me.mappedFolders.Length > 0 Then

            ' Every row and both buttons are disabled, and Update repaints the form before the
            ' remap runs on this thread.
            Me.Cursor = Cursors.WaitCursor
            For i = 0 To Me.SourceFolders.Count - 1
                Dim fromTextBox As Controls.TextBox = DirectCast(Me.mappingPanel.Controls("mapFrom" & i), Controls.TextBox)
                Dim toTextBox As Controls.TextBox = DirectCast(Me.mappingPanel.Controls("mapTo" & i), Controls.TextBox)

                fromTextBox.Enabled = False
                toTextBox.Enabled = False
            Next
            Me.actionButton.Enabled = False
            Me.closeButton.Enabled = False

            Me.Update()
            Me.ExecuteRemapFiles()
        End If

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds sourceFiles from cached files that belong to the music, inbox, audiobook or video
    ''' libraries, then adds files of plain playlists not already seen. It returns their root
    ''' folders.
    ''' </summary>
    Private Function GetRootFolders() As List(Of FolderLocation)
        Me.sourceFiles = New List(Of Media.MediaFile)

        ' URLs are compared case-insensitively, so one file reached through both a library and a
        ' playlist is listed once.
        Dim existingFiles As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
        Media.FileManager.ProcessCachedFiles(
        Sub(files)
            For Each mf In files
                If mf.IsInMusicLibrary OrElse mf.IsInInbox OrElse mf.IsInAudioBookLibrary OrElse mf.IsInVideoLibrary Then
                    existingFiles.Add(mf.Url)
                    Me.sourceFiles.Add(mf)
                End If
            Next
        End Sub)

        For Each playlist In Media.Library.Playlists.[GetPlaylists]()

            ' Smart and radio playlists are skipped; only plain playlists add files.
            If Not TypeOf playlist Is Media.SmartPlaylist AndAlso Not TypeOf playlist Is Media.RadioPlaylist Then
                For Each mf In playlist.GetFiles(SortOrder.None)
                    ' HashSet.Add returns False for a URL already present, so only unseen files
                    ' are appended.
                    If existingFiles.Add(mf.Url) Then Me.sourceFiles.Add(mf)
                Next
            End If
        Next

        Return FileLocation.GetRootFolders(Me.sourceFiles, Media.MediaCategory.None)
    End Function

    ''' <summary>
    ''' Rewrites each affected file's cached URL and linked artwork. Then, for each mapping, it
    ''' moves the folder-based references held by monitored folders, playlists, the now-playing
    ''' list, the saved track and the file manager. It finally updates library-wide settings when
    ''' the library itself has moved.
    ''' </summary>
    Private Sub ExecuteRemapFiles()
        For Each mf In Me.sourceFiles
            ' Mappings are tried from last to first and only the first match is applied, so when
            ' two source folders both contain a file, the later row wins.
            For i = Me.mappedFolders.Length - 1 To 0 Step -1
                If Me.mappedFolders(i).FromFolderPath.IsParentOf(mf.Url) Then
                    ' The new URL is the target folder plus the file's path below the source
                    ' folder.
                    Media.FileManager.ReplaceInCache(mf.Url, FileLocation.BuildUrl(Me.mappedFolders(i).ToFolderPath, CStr(mf.Url(Me.mappedFolders(i).FromFolderPath))))

                    ' refresh artwork linked-location references
                    For Each pictureInformation In mf.Artwork
                        ' Only artwork stored as a link to a separate file has a path to move; the
                        ' link is rewritten with the same source and target as its track.
                        If pictureInformation.LinkToFile Then
                            Dim imageUrl As Url = pictureInformation.LinkedFileUrl
                            If Not imageUrl.IsEmpty Then
                                imageUrl = pictureInformation.LinkedFileUrl

                                Media.FileHelper.SetPath(imageUrl, Me.mappedFolders(i).FromFolderPath, Me.mappedFolders(i).ToFolderPath)

                                pictureInformation.LinkedFileUrl = imageUrl
                            End If
                        End If
                    Next
                    mf.Status = Media.MediaFileStatus.Opened
                    Exit For
                End If
            Next
        Next

        Dim changedPlaylistRelPathList As New List(Of Url)
        ' The saved now-playing list and its current track move along (PlayManager.Initialise
        ' brings them back only after the remap).
        Dim nowPlaying As New Media.PlaylistInfo(FileLocation.BuildUrl(Media.Library.RootFolderPath, "NowPlaying.mbp"), PlaylistFormat.Mbp)

        ' Runs in the same last-to-first order as the per-file pass.
        For i = Me.mappedFolders.Length - 1 To 0 Step -1
            Dim fromPath As FolderLocation = Me.mappedFolders(i).FromFolderPath
            Dim toPath As FolderLocation = Me.mappedFolders(i).ToFolderPath

            ' monitored folders
            Media.FileHelper.SetPath(Media.Library.Settings.FolderMonitor.MonitoredFolders, fromPath, toPath)

            ' playlists
            If Media.Library.Playlists.RootFolderPath.IsChildOf(fromPath) Then Media.Library.Playlists.RootFolderPath = FolderLocation.BuildPath(toPath, CStr(Media.Library.Playlists.RootFolderPath(fromPath)))
            Media.Library.Playlists.RenameFolder(fromPath, toPath, changedPlaylistRelPathList)
            ' Playlists whose folder references changed are collected in
            ' changedPlaylistRelPathList; the now-playing file is rewritten only if it exists on
            ' disk.
            If Win32.NativeIO.File.Exists(nowPlaying.ContentLocation.Url) Then nowPlaying.RenameFolder(fromPath, toPath, changedPlaylistRelPathList)
            Media.FileHelper.SetPath(Settings.PlayerSettings.List.SavedTrackUrl, fromPath, toPath)

            Media.FileManager.MoveFolderReferences(fromPath, toPath)
        Next

        ' These steps depend only on the library's own move from its original path to the startup
        ' path, not on the user's rows, so they run once after the per-mapping loop.
        If Settings.EnvironmentConfiguration.StartupLibraryPath <> Media.Library.OriginalPath Then
            Dim fromPath As FolderLocation = Media.Library.OriginalPath
            Dim toPath As FolderLocation = Settings.EnvironmentConfiguration.StartupLibraryPath

            ' subscriptions
            Media.SubscriptionManager.ResetSubscriptionsPath(fromPath)

            ' settings that refer to music folders
            Settings.UserConfiguration.UpdatePathDependentSettings(fromPath, toPath)
            Media.Library.Settings.UpdatePathDependentSettings(fromPath, toPath)
        End If
    End Sub
End Class
