''' <summary>
''' Dialog that takes a source and a target folder, checks them, and then moves the library's track
''' paths and folder settings from one to the other. The browse buttons fill the two text boxes,
''' CheckTargetFolder validates the target and switches OK on when it passes, and OkButton_Click
''' repeats the checks before storing the pair in _folderPair. MoveLibraryFolders then runs
''' synchronously on the UI thread, moving each matching track in _files first and remapping the
''' folder-level state after, so it can only run once _folderPair is set.
''' </summary>
Friend NotInheritable Class FolderCopyDialog
    Inherits FormBase

    ''' <summary>
    ''' Tracks scanned by MoveLibraryFolders; only those whose path lies under the source folder are
    ''' moved.
    ''' </summary>
    Private ReadOnly _files As List(Of MediaFile)

    ''' <summary>
    ''' Set in OkButton_Click just before MoveLibraryFolders, which reads aitk as the source side
    ''' and aitl as the target side.
    ''' </summary>
    Private _folderPair As ItemPair

    Private ReadOnly _scrollHost As ScrollHost
    Private ReadOnly _titleLabel As TextLabel
    Private ReadOnly _sourceLabel As TextLabel
    Private ReadOnly _sourceTextBox As TextBoxControl
    Private ReadOnly _targetLabel As TextLabel
    Private ReadOnly _targetTextBox As TextBoxControl
    Private ReadOnly _okButton As MessageButton
    Private ReadOnly _cancelButton As MessageButton

    ''' <summary>
    ''' Puts the caret in the source box when the dialog first appears.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        _sourceTextBox.FocusControl()
    End Sub

    Private Sub CheckTargetFolder(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        Dim ctrl As TextBoxControl = CType(sender, TextBoxControl)
        ' An empty path is ignored silently; a path passing IsReservedName is checked with
        ' FileServices.FileSearch.yqw, where False gets the does-not-exist message and True
        ' enables OK; any other path is rejected as lacking a drive.
        Dim path As New FolderPath(ctrl.Text)
        If path.IsEmpty() Then
        ElseIf path.IsReservedName() Then
            If Not FileServices.FileServices.FileSearch.yqw(path) Then
                ' Messages appear when e is Nothing, as in the direct call from the target browse
                ' button, or when e.IsChanged() reports a change, so unchanged notifications stay
                ' silent.
                If e Is Nothing OrElse e.IsChanged() Then
                    MessageDialog.ShowError(String.Format(Localiser.GetText("LBck.msg.Fdne", "Folder '{0}' does not exist"), path))
                End If
            Else
                ' The failure branches leave OK in whatever state it already had.
                _okButton.EnabledFlag = True
            End If
        Else
            If e Is Nothing OrElse e.IsChanged() Then
                MessageDialog.ShowError(Localiser.GetText("LBck.msg.Yntsadittp", "You need to specify a drive in the target path"))
            End If
        End If
    End Sub

    Private Sub SourceBrowseButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg = New SpecialFolderBrowser
            Dim text As String = _sourceTextBox.Text
            dlg.Description = "Select the source drive and folder"
            ' An empty box starts the browser at FolderPath.acph; otherwise at the typed text
            ' converted to a FolderPath.
            If Not String.IsNullOrEmpty(text) Then
                dlg.SelectedFolder = CType(text, FolderPath)
            Else
                dlg.SelectedFolder = FolderPath.acph
            End If
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _sourceTextBox.Text = CStr(dlg.SelectedFolder)
            End If
        End Using
        ' Focus returns to the box whether or not a folder was picked.
        _sourceTextBox.FocusControl()
    End Sub

    Private Sub TargetBrowseButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg = New SpecialFolderBrowser
            Dim text As String = _targetTextBox.Text
            dlg.Description = "Select the target drive and folder"
            If Not String.IsNullOrEmpty(text) Then
                dlg.SelectedFolder = CType(text, FolderPath)
            Else
                dlg.SelectedFolder = FolderPath.acph
            End If
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _targetTextBox.Text = CStr(dlg.SelectedFolder)
            End If
        End Using
        _targetTextBox.FocusControl()
        ' Validates at once with e = Nothing, so any error is always shown.
        CheckTargetFolder(_targetTextBox, Nothing)
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Forward slashes become backslashes first, so "D:/Music" and "D:\Music" build the same
        ' FolderPath.
        Dim source As New FolderPath(_sourceTextBox.Text.Replace("/"c, "\"c))
        Dim target As New FolderPath(_targetTextBox.Text.Replace("/"c, "\"c))
        ' Either box empty: nothing happens and the dialog stays open.
        If source.IsEmpty() OrElse target.IsEmpty() Then
        ElseIf source = target Then
            MessageDialog.ShowError("The target folder cannot be the same as the source folder")
        ElseIf Not DeviceRegistry.PathExists(target) Then
            MessageDialog.ShowError(String.Format(Localiser.GetText("LBck.msg.Fdne", "Folder '{0}' does not exist"), target))
        Else
            _folderPair = New ItemPair(source, target)
            ' Controls are disabled and Update() repaints before the synchronous move, since the
            ' UI thread can't paint again until MoveLibraryFolders returns.
            Cursor = Cursors.WaitCursor
            _sourceTextBox.EnabledFlag = False
            _targetTextBox.EnabledFlag = False
            _okButton.EnabledFlag = False
            _cancelButton.EnabledFlag = False
            Update()
            MoveLibraryFolders()
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub MoveLibraryFolders()
        For Each file In _files
            ' Example: source D:\Music, target E:\Lib and file D:\Music\Pop\a.mp3 give the
            ' relative path Pop\a.mp3, passed with E:\Lib to TempFiles.ResolveFile to form the new
            ' track path.
            If _folderPair.aitk.IsUnderPathString(file.Path) Then
                TrackLibrary.MoveTrackPath(file.Path, TempFiles.ResolveFile(_folderPair.aitl, CStr(file.Path.GetRelativeTo(_folderPair.aitk))))
                ' Moved files are marked LoadState.Opened; files outside the source keep their
                ' state.
                file.LoadState = LoadState.Opened
            End If
        Next
        Dim sourceFolder = _folderPair.aitk
        Dim targetFolder = _folderPair.aitl
        DragDropUtil.alpj(AppState.ServiceHub.wh.hwg, sourceFolder, targetFolder)
        ' hxn is rebuilt from the target and its path relative to the source with FolderPath.acpw,
        ' only when it lies under the source.
        If AppState.AppHost.hxn.IsUnder(sourceFolder) Then
            AppState.AppHost.hxn = FolderPath.acpw(targetFolder, CStr(AppState.AppHost.hxn.GetRelativeTo(sourceFolder)))
        End If
        AppState.AppHost.hzc(sourceFolder, targetFolder)
        TrackLibrary.RemapOrigins(sourceFolder, targetFolder)
        ' Runs only when AppSettings2.LibraryPath differs from AppState.hrb; all three calls take
        ' hrb as the old path and LibraryPath as the new.
        If AppSettings2.LibraryPath <> AppState.hrb Then
            Dim oldLibraryPath = AppState.hrb
            Dim newLibraryPath = AppSettings2.LibraryPath
            SubscriptionManager.RelocateFolder(oldLibraryPath)
            SettingsLoader.RemapLibraryPaths(oldLibraryPath, newLibraryPath)
            Call AppState.ServiceHub.hvr(oldLibraryPath, newLibraryPath)
        End If
    End Sub
End Class
