Imports System.IO
Imports System.Threading

Namespace Media

  ''' <summary>
  ''' Operations on sets of files that the panels and commands share: consolidating and splitting
  ''' cue sheet tracks, file paths and urls, rescans, deletes and downloads, moves of paths, drag
  ''' and drop of files, and the prompts around them.
  ''' </summary>
  Friend NotInheritable Class FileHelper

    Private Sub New()
    End Sub

#Region " Sets of files "

    ''' <summary>
    ''' The files with the tracks of one cue sheet (which share the url of their audio file)
    ''' given once, in their first order.
    ''' </summary>
    Public Shared Function GetConsolidatedFiles(ByVal files As IEnumerable(Of MediaFile)) As List(Of MediaFile)
      Dim result As New List(Of MediaFile)
      Dim seen As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
      For Each file As MediaFile In files
        If Not file.IsVirtualFile OrElse seen.Add(file.Url) Then result.Add(file)
      Next
      Return result
    End Function

    ''' <summary>
    ''' The files with each file holding a cue sheet given as its tracks, as the item list the
    ''' list views hand on for editing. A track of a sheet (it has its start time) is one already.
    ''' </summary>
    Public Shared Function GetSplitFiles(ByVal files As IEnumerable(Of MediaFile), Optional ByVal splitHandler As SplitVirtualFileDelegate = Nothing) As ItemList(Of MediaFile)
      Dim result As New ItemList(Of MediaFile)
      For Each file As MediaFile In files
        If file Is Nothing OrElse Not file.IsVirtualFile OrElse file(TagCode.PlaybackStartTime).Length > 0 Then
          result.Add(file)
          Continue For
        End If
        If splitHandler IsNot Nothing Then splitHandler(file.Url)
        Dim tracks As List(Of MediaFile) = CueSheetManager.GetSplitFiles(file)
        If tracks Is Nothing OrElse tracks.Count = 0 Then result.Add(file) Else result.AddRange(tracks)
      Next
      Return result
    End Function

    Public Shared Function IndexOfFile(ByVal files As IList(Of MediaFile), ByVal file As MediaFile) As Integer
      If file Is Nothing Then Return -1
      For i As Integer = 0 To files.Count - 1
        If files(i) Is file OrElse (files(i) IsNot Nothing AndAlso files(i).Url = file.Url AndAlso files(i).UniqueIdentifier = file.UniqueIdentifier) Then Return i
      Next
      Return -1
    End Function

    Public Shared Function Intersects(ByVal files1 As IList(Of MediaFile), ByVal files2 As IList(Of MediaFile)) As Boolean
      If files1 Is Nothing OrElse files2 Is Nothing Then Return False
      For Each file As MediaFile In files2
        If IndexOfFile(files1, file) <> -1 Then Return True
      Next
      Return False
    End Function

    ''' <summary>
    ''' One file standing for several: a tag the files share keeps its value, a tag that differs
    ''' becomes empty.
    ''' </summary>
    Public Shared Function Join(ByVal files As IList(Of MediaFile), ByVal joinTags As Boolean) As MediaFile
      If files Is Nothing OrElse files.Count = 0 Then Return Nothing
      If files.Count = 1 OrElse Not joinTags Then Return files(0)
      Dim joined As MediaFile = files(0).Clone()
      Dim differences As New HashSet(Of TagCode)
      For i As Integer = 1 To files.Count - 1
        joined.JoinTags(files(i), differences)
      Next
      Return joined
    End Function

    Public Shared Function GetUrls(ByVal files As IEnumerable(Of MediaFile)) As Url()
      Dim urls As New List(Of Url)
      If files IsNot Nothing Then
        For Each file As MediaFile In files
          urls.Add(file.Url)
        Next
      End If
      Return urls.ToArray()
    End Function

    ''' <summary>
    ''' The paths of the files (each audio file once), only those on the computer when asked.
    ''' </summary>
    Public Shared Function GetFilePaths(ByVal files As IEnumerable(Of MediaFile), ByVal localOnly As Boolean) As String()
      Dim paths As New List(Of String)
      For Each file As MediaFile In GetConsolidatedFiles(files)
        If localOnly AndAlso file.Url.Scheme = UrlScheme.Web Then Continue For
        paths.Add(file.Url.Location)
      Next
      Return paths.ToArray()
    End Function

    ''' <summary>
    ''' The file's path from the library's music folder, or the whole path outside it.
    ''' </summary>
    Public Shared Function GetRelativeFilename(ByVal file As MediaFile) As String
      Dim root As FolderLocation = Library.PrimaryRootFolder(MediaCategory.Music)
      If Not root.IsEmpty AndAlso file.Url.Location.StartsWith(root.Location, StringComparison.OrdinalIgnoreCase) Then Return file.Url.Location.Substring(root.Location.Length)
      Return file.Url.Location
    End Function

    Public Shared Function GetMissingFileCount(ByVal files As IEnumerable(Of MediaFile)) As Integer
      Dim count As Integer = 0
      For Each file As MediaFile In files
        If file.IsMissing Then count += 1
      Next
      Return count
    End Function

    ''' <summary>
    ''' The albums (by unique id) of more than one track where a track has no album gain.
    ''' </summary>
    Public Shared Function GetMultiTrackAlbumsWithNoGain(ByVal files As IEnumerable(Of MediaFile)) As HashSet(Of Long)
      Dim trackCounts As New Dictionary(Of Long, Integer)
      Dim noGain As New HashSet(Of Long)
      For Each file As MediaFile In files
        If Not file.AlbumHasValue Then Continue For
        Dim count As Integer = 0
        trackCounts.TryGetValue(file.AlbumUniqueId, count)
        trackCounts(file.AlbumUniqueId) = count + 1
        If file.GetReplayGainValues(GainType.Album).IsEmpty Then noGain.Add(file.AlbumUniqueId)
      Next
      noGain.RemoveWhere(Function(albumId) trackCounts(albumId) < 2)
      Return noGain
    End Function

#End Region

#Region " Urls and paths "

    Public Shared Function IsLocalOrCD(ByVal scheme As UrlScheme) As Boolean
      Return scheme <> UrlScheme.Web
    End Function

    Public Shared Function IsItunesStoreLink(ByVal url As Url) As Boolean
      Return url.Scheme = UrlScheme.Web AndAlso url.Location.IndexOf("itunes.apple.com", StringComparison.OrdinalIgnoreCase) <> -1
    End Function

    Private Shared Function HasExtension(ByVal urls As IEnumerable(Of Url), ByVal test As Func(Of Url, Boolean)) As Boolean
      If urls Is Nothing Then Return False
      For Each url As Url In urls
        If test(url) Then Return True
      Next
      Return False
    End Function

    Public Shared Function IsAnyPlaylists(ByVal urls As IEnumerable(Of Url)) As Boolean
      Return HasExtension(urls, Function(url) File.IsPlaylistFile(url))
    End Function

    Public Shared Function IsAnyCuesheets(ByVal urls As IEnumerable(Of Url)) As Boolean
      Return HasExtension(urls, Function(url) String.Compare(url.FilenameExtension, ".cue", StringComparison.OrdinalIgnoreCase) = 0)
    End Function

    Public Shared Function IsAnyPictureFiles(ByVal urls As IEnumerable(Of Url)) As Boolean
      Return HasExtension(urls, Function(url) Array.IndexOf(pictureExtensions, url.FilenameExtension.ToLowerInvariant()) <> -1)
    End Function

    Private Shared ReadOnly pictureExtensions As String() = {".jpg", ".jpeg", ".png", ".gif", ".bmp"}

    ''' <summary>
    ''' Whether the urls name a media file, a playlist or a folder.
    ''' </summary>
    Public Shared Function IsAnyMediaFilesReferenced(ByVal urls As IEnumerable(Of Url)) As Boolean
      Return HasExtension(urls, Function(url) File.IsSupportedMediaFile(url) OrElse File.IsPlaylistFile(url) OrElse IO.Directory.Exists(url.Location))
    End Function

    Public Shared Function GetSupportedAudioExtensions() As String()
      Dim extensions As New List(Of String)
      For Each profile As FileSupportProfile In File.Profiles
        If profile.Codec <> FileCodec.Video AndAlso Not String.IsNullOrEmpty(profile.DefaultFileExtension) Then extensions.Add(profile.DefaultFileExtension)
      Next
      Return extensions.ToArray()
    End Function

    ''' <summary>
    ''' The filter of an open file dialog for the audio files the program reads.
    ''' </summary>
    Public Shared Function GetMusicFileFilters(ByVal includeAllFiles As Boolean) As String
      Dim patterns As New List(Of String)
      For Each extension As String In GetSupportedAudioExtensions()
        patterns.Add("*" & extension)
      Next
      Dim filter As String = Localisation.GetTranslation("Main.msg.MuFi", "Music Files") & "|" & String.Join(";", patterns)
      If includeAllFiles Then filter &= "|" & Localisation.GetTranslation("Main.msg.AlFi", "All Files") & "|*.*"
      Return filter
    End Function

    ''' <summary>
    ''' The url itself when no file has it, else the url with " (2)", " (3)", ... before the
    ''' extension.
    ''' </summary>
    Public Shared Function GetUniqueUrl(ByVal url As Url) As Url
      If Not IO.File.Exists(url.Location) Then Return url
      Dim folder As String = Path.GetDirectoryName(url.Location)
      Dim name As String = Path.GetFileNameWithoutExtension(url.Location)
      Dim extension As String = Path.GetExtension(url.Location)
      Dim index As Integer = 2
      Do
        Dim candidate As New Url(Path.Combine(folder, name & " (" & index & ")" & extension))
        If Not IO.File.Exists(candidate.Location) Then Return candidate
        index += 1
      Loop
    End Function

    ''' <summary>
    ''' The url of a picture file named by the artwork naming rules, with the picture's default
    ''' extension added: a name that has its own picture extension ("Cover.jpg") keeps that one.
    ''' The tracks of one folder share the one file.
    ''' </summary>
    Public Shared Function GetPictureFilename(ByVal url As Url) As Url
      If ImagingHelper.IsPictureUrl(url.FilenameWithoutExtension) Then url.Filename = url.FilenameWithoutExtension
      Return url
    End Function

    ''' <summary>
    ''' A path under fromPath moved to the same place under toPath.
    ''' </summary>
    Public Shared Sub SetPath(ByRef url As Url, ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation)
      If url.IsEmpty OrElse fromPath.IsEmpty Then Return
      Dim fromText As String = fromPath.Location
      If url.Location.StartsWith(fromText, StringComparison.OrdinalIgnoreCase) Then url = New Url(toPath.Location & url.Location.Substring(fromText.Length))
    End Sub

    Public Shared Sub SetPath(ByRef folder As FolderLocation, ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation)
      If folder.IsEmpty OrElse fromPath.IsEmpty Then Return
      If folder.Location.StartsWith(fromPath.Location, StringComparison.OrdinalIgnoreCase) Then folder = New FolderLocation(toPath.Location & folder.Location.Substring(fromPath.Location.Length))
    End Sub

    Public Shared Sub SetPath(ByVal folders As IList(Of FolderLocation), ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation)
      If folders Is Nothing Then Return
      For i As Integer = 0 To folders.Count - 1
        Dim folder As FolderLocation = folders(i)
        SetPath(folder, fromPath, toPath)
        folders(i) = folder
      Next
    End Sub

    Public Shared Sub SetPath(ByVal urls As IList(Of Url), ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation)
      If urls Is Nothing Then Return
      For i As Integer = 0 To urls.Count - 1
        Dim url As Url = urls(i)
        SetPath(url, fromPath, toPath)
        urls(i) = url
      Next
    End Sub

    ''' <summary>
    ''' Copies files into a folder of the customisation folder that is read at start (for example a
    ''' plug-in into Plugins; a .zip is unpacked there) and returns the copied file with the first
    ''' extension asked for (in a .zip, the first "mb_" file).
    ''' </summary>
    Public Shared Function CopyFilesToCustomisationFolder(ByVal folderName As String, ByVal sourceUrl As Url, ByVal extensions As String()) As Url
      Dim targetFolder As FolderLocation = EnvironmentSettings.GetCustomisationFolders(folderName).Last()
      Win32.NativeIO.Directory.Create(targetFolder, False)
      Dim result As Url = Url.Empty
      If String.Compare(sourceUrl.FilenameExtension, ".zip", StringComparison.OrdinalIgnoreCase) = 0 Then
        Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(Win32.NativeIO.ToSystemPath(sourceUrl.Location))
          For Each entry As IO.Compression.ZipArchiveEntry In archive.Entries.Where(Function(e) e.Name.Length > 0)
            Dim target As Url = FileLocation.BuildUrl(targetFolder, entry.FullName.Replace("/"c, "\"c))
            Win32.NativeIO.Directory.Create(target.FolderPath, False)
            IO.Compression.ZipFileExtensions.ExtractToFile(entry, Win32.NativeIO.ToSystemPath(target.Location), True)
            If result.IsEmpty AndAlso entry.Name.StartsWith("mb_", StringComparison.OrdinalIgnoreCase) AndAlso Array.IndexOf(extensions, target.FilenameExtension.ToLowerInvariant()) <> -1 Then result = target
          Next
        End Using
        Return result
      End If
      Dim sourceFolder As String = Path.GetDirectoryName(sourceUrl.Location)
      Dim baseName As String = Path.GetFileNameWithoutExtension(sourceUrl.Location)
      For Each sourceFile As String In IO.Directory.GetFiles(sourceFolder, baseName & ".*")
        Dim target As Url = FileLocation.BuildUrl(targetFolder, Path.GetFileName(sourceFile))
        Win32.NativeIO.File.Copy(New Url(sourceFile), target, True, False)
        If result.IsEmpty AndAlso Array.IndexOf(extensions, Path.GetExtension(sourceFile).ToLowerInvariant()) <> -1 Then result = target
      Next
      Return result
    End Function

#End Region

#Region " Rescans, deletes and downloads "

    ''' <summary>
    ''' Reads the tags of files again in a background task: the files given, else those of the
    ''' library in the folder given, else all those of the library.
    ''' </summary>
    Public Shared Sub RescanFiles(ByVal folder As FolderLocation, ByVal files As IList(Of MediaFile), ByVal hardScan As Boolean, ByVal completionHandler As TaskCompletionHandler)
      TaskManager.CreateTaskThread(Nothing, completionHandler).Enqueue(AddressOf ExecuteRescanFiles, New Object() {folder, files, hardScan})
    End Sub

    Public Shared Sub RescanLibrary(ByVal completionHandler As TaskCompletionHandler)
      RescanFiles(FolderLocation.Empty, Nothing, True, completionHandler)
    End Sub

    Private Shared Sub ExecuteRescanFiles(ByVal parameters As Object)
      Dim taskParameters As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)
      Dim values As Object() = CType(taskParameters.Parameters, Object())
      Dim folder As FolderLocation = CType(values(0), FolderLocation)
      Dim files As IList(Of MediaFile) = CType(values(1), IList(Of MediaFile))
      Dim logItem As Integer = taskParameters.Task.LogNewTaskItem("Rescanning files")
      Try
        If files Is Nothing Then files = If(folder.IsEmpty, New List(Of MediaFile)(FileManager.GetCachedFiles()), FileManager.GetCachedFiles(folder))
        If FileManager.RescanFiles(folder, files, CBool(values(2))) Then
          Library.Stats.IsDirty = True
          FileManager.SetCacheDirty(True)
        End If
        taskParameters.Task.LogTaskStatus(logItem, TaskManager.TaskItemStatus.Completed, True)
      Catch ex As ThreadAbortException
      Catch ex As Exception
        ErrorHandler.LogError(ex)
        taskParameters.Task.LogTaskException(logItem, ex)
      End Try
    End Sub

    ''' <summary>
    ''' Deletes a file from the library, and from the computer when asked.
    ''' </summary>
    Public Shared Sub DeleteFile(ByVal file As MediaFile, ByVal fromComputer As Boolean, ByVal notifyPlugins As Boolean)
      If notifyPlugins Then PluginManager.Notify(file, PluginNotifyType.FileDeleting, False)
      If fromComputer Then
        FileManager.DeleteFile(file)
      Else
        FileManager.RemoveFromCache(file)
      End If
      If notifyPlugins Then PluginManager.Notify(file, PluginNotifyType.FileDeleted, True)
    End Sub

    ''' <summary>
    ''' Whether removing files from a list of this kind deletes them (and so is always asked
    ''' about).
    ''' </summary>
    Public Shared Function IsDeletePromptMandatory(ByVal contentType As ContentType) As Boolean
      Select Case contentType
        Case ContentType.Music, ContentType.Inbox, ContentType.Podcast, ContentType.AudioBooks, ContentType.Video, ContentType.ComputerFiles
          Return True
        Case Else
          Return False
      End Select
    End Function

    ''' <summary>
    ''' Asks whether files that were not found should be removed from the library, and removes
    ''' them when so.
    ''' </summary>
    Public Shared Function PromptRemoveDeadFiles(ByVal header As String, ByVal deadFiles As IList(Of MediaFile), ByVal message As String) As Boolean
      If deadFiles Is Nothing OrElse deadFiles.Count = 0 Then Return False
      Dim prompt As String = String.Format(Localisation.GetTranslation("Main.msg.RemDeFi", "{0} files could not be found. Remove them from the library?"), deadFiles.Count) & If(String.IsNullOrEmpty(message), "", Environment.NewLine & message)
      If Controls.ConfirmationDialog.ShowPrompt(header, MessageBoxIcon.Question, prompt, MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then Return False
      For Each file As MediaFile In deadFiles
        FileManager.RemoveFromCache(file)
      Next
      Library.Stats.IsDirty = True
      Return True
    End Function

    ''' <summary>
    ''' Asks whether files of the same name in the folder should be replaced; True to go on.
    ''' </summary>
    Public Shared Function PromptReplaceExistingFiles(ByVal files As IList(Of MediaFile), ByVal folder As FolderLocation) As Boolean
      Dim existing As Integer = 0
      For Each file As MediaFile In files
        If IO.File.Exists(Path.Combine(folder.Location, file.Url.Filename)) Then existing += 1
      Next
      If existing = 0 Then Return True
      Return Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, String.Format(Localisation.GetTranslation("Main.msg.RepExFi", "{0} files already exist in the folder. Replace them?"), existing), MessageBoxButtons.YesNo, DialogResult.No) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' Whether the file is there; when not and asked to, the user can point to where it went.
    ''' </summary>
    Public Shared Function CheckFileExistsAndLocate(ByVal file As MediaFile, ByVal locate As Boolean) As Boolean
      If file.Url.Scheme = UrlScheme.Web OrElse StorageManager.FileExists(file.Url) Then Return True
      If Not locate Then Return False
      Dim newUrl As Url = SelectMusicFile(Nothing, Localisation.GetTranslation("Main.menu.RFiInCS", "Choose the source file..."), file.Url.FolderPath)
      If newUrl.IsEmpty Then Return False
      FileManager.RemoveFromCache(file)
      file.Url = newUrl
      file.SetStatus(MediaFileStatus.Opened)
      FileManager.UpdateCache(file)
      Return True
    End Function

    Public Shared Function SelectMusicFile(ByVal owner As IWin32Window, ByVal title As String, ByVal folder As FolderLocation) As Url
      Using dialog As New OpenFileDialog With {.Title = title, .Filter = GetMusicFileFilters(True), .CheckFileExists = True}
        If Not folder.IsEmpty AndAlso IO.Directory.Exists(folder.Location) Then dialog.InitialDirectory = folder.Location
        If dialog.ShowDialog(owner) <> DialogResult.OK Then Return Url.Empty
        Return New Url(Win32.NativeIO.FromSystemPath(dialog.FileName))
      End Using
    End Function

    ''' <summary>
    ''' Lets the user pick a program; its path goes into the text box.
    ''' </summary>
    Public Shared Function LocateExeDialog(ByVal pathBox As Control) As Boolean
      Using dialog As New OpenFileDialog With {.Filter = Localisation.GetTranslation("Main.msg.Prog", "Programs") & "|*.exe;*.com;*.bat;*.sh|" & Localisation.GetTranslation("Main.msg.AlFi", "All Files") & "|*.*", .CheckFileExists = True}
        If pathBox.Text.Length > 0 AndAlso IO.File.Exists(pathBox.Text) Then dialog.InitialDirectory = Path.GetDirectoryName(pathBox.Text)
        If dialog.ShowDialog(pathBox.FindForm()) <> DialogResult.OK Then Return False
        pathBox.Text = dialog.FileName
        Return True
      End Using
    End Function

    ''' <summary>
    ''' Queues the download of a web file into the inbox, the library, the podcasts or a folder.
    ''' </summary>
    Public Shared Function DownloadFile(ByVal file As MediaFile, ByVal target As DownloadTargetContentType, ByVal folder As FolderLocation) As DownloadJob
      Dim sourceUrl As Url = If(file(TagCode.FileDownloadUrl).Length > 0, New Url(file(TagCode.FileDownloadUrl)), file.Url)
      Dim targetFolder As FolderLocation = If(target = DownloadTargetContentType.Folder, folder, Library.PrimaryRootFolder(MediaCategory.Music))
      If targetFolder.IsEmpty Then targetFolder = Library.RootFolderPath
      Dim targetUrl As Url = GetUniqueUrl(FileLocation.BuildUrl(targetFolder, FileLocation.GetLocalFilename(sourceUrl.Filename)))
      Return DownloadManager.QueueFile(file, sourceUrl, targetUrl, target, DownloadCategory.WebDownload, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Shows in the status bar how many tracks were updated.
    ''' </summary>
    Public Shared Sub ShowNumberOfTracksUpdated(ByVal count As Integer)
      MusicBeeMain.SetStatusActivityText(String.Format(Localisation.GetTranslation("Main.msg.Ntrup", "{0} tracks updated"), count.ToString("#,##0")))
    End Sub

    ''' <summary>
    ''' The program opens media files from the file manager through the desktop's own
    ''' associations; there is no registry to write here, so only the choice is kept.
    ''' </summary>
    Public Shared Sub SetFileAssociations(ByVal enableShellContextMenu As Boolean)
      Settings.EnvironmentConfiguration.EnableShellContextMenu = enableShellContextMenu
    End Sub

#End Region

#Region " Drag and drop "

    ''' <summary>
    ''' What dropping files on a list of this kind does: files dragged in from outside are copied
    ''' into the library lists and linked elsewhere; files dragged between lists move.
    ''' </summary>
    Public Shared Function GetAllowedFileOperations(ByVal contentType As ContentType, ByVal external As Boolean) As DragDropEffects
      Select Case contentType
        Case ContentType.Music, ContentType.Inbox, ContentType.AudioBooks, ContentType.Video, ContentType.Podcast
          Return If(external, DragDropEffects.Copy Or DragDropEffects.Link, DragDropEffects.Move Or DragDropEffects.Copy)
        Case ContentType.Playlist, ContentType.NowPlaying
          Return DragDropEffects.Copy Or DragDropEffects.Link Or DragDropEffects.Move
        Case ContentType.ComputerFiles
          Return DragDropEffects.Copy Or DragDropEffects.Move
        Case Else
          Return DragDropEffects.None
      End Select
    End Function

    ''' <summary>
    ''' Reads the files an object dropped from outside names (files, folders, playlists) in the
    ''' background, then hands them on.
    ''' </summary>
    Public Shared Sub ProcessFilesFromDataObject(ByVal data As IDataObject, ByVal includeSubFolders As Boolean, ByVal continuationHandler As FileContinuatonHandler)
      Dim urls As List(Of Url) = DataHelper.ParseUrlsFromDataObject(data, False)
      ThreadPool.QueueUserWorkItem(Sub()
                                     Dim files As New List(Of MediaFile)
                                     For Each url As Url In urls
                                       If IO.Directory.Exists(url.Location) Then
                                         For Each path As String In IO.Directory.GetFiles(url.Location, "*", If(includeSubFolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                                           If File.IsSupportedMediaFile(New Url(path)) Then files.Add(FileManager.GetFile(New Url(path)))
                                         Next
                                       ElseIf File.IsPlaylistFile(url) Then
                                         files.AddRange(New PlaylistInfo(url).GetFiles(SortOrder.None))
                                       ElseIf File.IsSupportedMediaFile(url) OrElse url.Scheme = UrlScheme.Web Then
                                         files.Add(FileManager.GetFile(url))
                                       End If
                                     Next
                                     files.RemoveAll(Function(file) file Is Nothing)
                                     MusicBeeApplication.Invoke(New MethodInvoker(Sub() continuationHandler(files)))
                                   End Sub)
    End Sub

    ''' <summary>
    ''' The files that can be dropped on a list (those that opened), Nothing when none.
    ''' </summary>
    Public Shared Function ProcessFilesForDragDrop(ByVal files As List(Of MediaFile)) As List(Of MediaFile)
      If files Is Nothing Then Return Nothing
      Dim result As List(Of MediaFile) = files.FindAll(Function(file) file.Status = MediaFileStatus.Opened)
      Return If(result.Count = 0, Nothing, result)
    End Function

    ''' <summary>
    ''' Adds the dropped files to the list of the location they were dropped on.
    ''' </summary>
    Public Shared Sub OnDropFiles(ByVal filePaths As String(), ByVal dropLocation As ContentLocation)
      Dim files As New List(Of MediaFile)
      For Each path As String In filePaths
        Dim file As MediaFile = FileManager.GetFile(New Url(path))
        If file IsNot Nothing Then files.Add(file)
      Next
      MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                     If dropLocation.Type = ContentType.Playlist Then
                                                       MusicBeeMain.SendFilesToPlaylist(dropLocation, files, Nothing)
                                                     Else
                                                       MusicBeeMain.SendFilesTo(dropLocation, files, False)
                                                     End If
                                                   End Sub))
    End Sub

    Private Shared dragOverEffect As DragDropEffects = DragDropEffects.None

    ''' <summary>
    ''' Keeps the effect of the drag over the lists, for the cursor GiveFeedback shows.
    ''' </summary>
    Public Shared Sub OnDragOver(ByVal data As IDataObject, ByVal point As Point, ByVal effect As DragDropEffects)
      dragOverEffect = effect
    End Sub

    Public Shared Sub GiveFeedback(ByVal source As Control, ByVal e As GiveFeedbackEventArgs)
      e.UseDefaultCursors = True
      If dragOverEffect = DragDropEffects.None Then source.Cursor = Cursors.No
    End Sub

#End Region

  End Class

End Namespace
