Imports MusicBee.Controls
Imports MusicBee.Media

''' <summary>
''' What the tag editor's windows (TagEditorWindow, TagEditorSidebar, the main window's content
''' pane) call on the panel: loading the selected files, saving the edits to the files and the
''' library, and the field bookkeeping the tab code relies on (SetField, AddFieldHandler,
''' Delegate_UpdateField).
''' </summary>
Partial Friend NotInheritable Class TagEditorPanel
    Inherits DesignerPanel

    Public Event TagChanged As EventHandler

    Private isInitialisationComplete As Boolean
    Private isArtworkLoaded As Boolean
    Private activeFieldControl As Control
    ''' <summary>The working file as it was loaded, to find the fields an edit changed.</summary>
    Private loadedFile As MediaFile

    ''' <summary>The field that last had the focus, given the focus back after a save or track switch.</summary>
    Public ReadOnly Property ActiveField As Control
        Get
            Return activeFieldControl
        End Get
    End Property

    ''' <summary>The location can be edited (renamed) only for one real file.</summary>
    Public ReadOnly Property UrlEnabled As Boolean
        Get
            Return workingFile IsNot Nothing AndAlso Not isMultiFile AndAlso Not urlField.ReadOnly
        End Get
    End Property

    ''' <summary>The caption of the floating window: the file's name, or the number of files.</summary>
    Public ReadOnly Property LoadedFileLabel As String
        Get
            If workingFile Is Nothing Then Return Localisation.GetTranslation("Tag.ctl.Edit", "Edit")
            If isMultiFile Then Return StringHelper.GetCountPrompt(ItemType.File, originalFiles.Count)
            Return originalFile.Url.Filename
        End Get
    End Property

    ''' <summary>
    ''' Sets up every tab once the panel has its place: the texts, handlers and lists of each tab,
    ''' then the layout for the window it is docked in. A second call does nothing.
    ''' </summary>
    Public Sub CompleteInitialisation()
        If isInitialisationComplete Then Return
        isInitialisationComplete = True
        Me.SuspendLayout()
        InitialiseTags1Tab()
        InitialiseSummaryTab()
        InitialiseTags2Tab()
        InitialiseSortingTab()
        InitialiseArtworkTab()
        InitialiseLyricsTab()
        InitialiseSettingsTab()
        Me.Initialise()
        Win32Control.Initialise(tags1Tab)
        SetDockLayout(dock)
        AddHandler mainTabs.SelectedIndexChanged, AddressOf mainTabs_SelectedIndexChanged
        Me.ResumeLayout()
        isEnabled = False
        ResetAllTabs()
    End Sub

    ''' <summary>
    ''' Shows the given files for editing. One file is edited directly (through a copy); several
    ''' files share one working copy, where a field whose values differ shows as mixed and only
    ''' the fields the user changes are written back to each file.
    ''' </summary>
    Public Shadows Sub Load(files As IList(Of MediaFile), active As Boolean)
        If Not isInitialisationComplete Then CompleteInitialisation()
        editId += 1
        isLoadComplete = False
        IsDirty = False
        fieldsChanged.Clear()
        differences.Clear()
        deletePictureUrls.Clear()
        artworkChanged = False
        embeddedArtworkDeleted = False
        isCueSheetChanged = False
        isArtistSplitsChanged = False
        isArtworkLoaded = False
        lyricsPanelLoaded = False
        lyricsFromFileLoaded = False
        If files Is Nothing OrElse files.Count = 0 Then
            Clear()
            Return
        End If
        originalFiles = New List(Of MediaFile)(files)
        originalFile = files(0)
        isMultiFile = files.Count > 1
        IsSingleVirtualFile = Not isMultiFile AndAlso originalFile.IsVirtualFile
        workingFile = originalFile.Clone()
        loadedFile = originalFile.Clone()
        sourceFileStorage = StorageManager.GetStorage(originalFile.Url)
        isEnabled = True
        For Each sourceFile As MediaFile In files
            If sourceFile.Url.Scheme = UrlScheme.Web AndAlso Not sourceFile.IsPlayable Then isEnabled = False
        Next
        artworkPrimaryPicture = Nothing
        artworkMixed = False
        If Not isMultiFile Then
            Dim pictures As List(Of Picture) = originalFile.GetPictures()
            If pictures IsNot Nothing AndAlso pictures.Count > 0 Then artworkPrimaryPicture = pictures(0)
        Else
            artworkMixed = True
        End If
        ResetAllTabs()
        LoadTags1Tab()
        LoadSelectedTab()
        urlField.ReadOnly = isMultiFile OrElse IsSingleVirtualFile OrElse Not sourceFileStorage.IsWriteable
        isLoadComplete = True
        If active Then Me.Focus()
    End Sub

    ''' <summary>Shows nothing: every field empty and disabled.</summary>
    Public Sub Clear()
        workingFile = Nothing
        originalFile = Nothing
        originalFiles = New List(Of MediaFile)
        isMultiFile = False
        IsSingleVirtualFile = False
        IsDirty = False
        fieldsChanged.Clear()
        isEnabled = False
        If isInitialisationComplete Then ResetAllTabs()
    End Sub

    ''' <summary>Drops the edits: the editor forgets the files without writing anything.</summary>
    Public Sub Abort()
        editId += 1
        IsDirty = False
        fieldsChanged.Clear()
        isLoadComplete = False
    End Sub

    ''' <summary>Shows the same files again as they are now in the library, dropping unsaved edits.</summary>
    Public Sub Reload()
        If originalFiles Is Nothing OrElse originalFiles.Count = 0 Then Return
        Dim files As New List(Of MediaFile)
        For Each sourceFile As MediaFile In originalFiles
            Dim cachedFile As MediaFile = Nothing
            files.Add(If(FileManager.TryGetFile(sourceFile.Url, cachedFile), cachedFile, sourceFile))
        Next
        Load(files, False)
    End Sub

    ''' <summary>The configured custom tags and lists changed: the tabs take them up and show the files again.</summary>
    Public Sub RefreshConfiguration()
        If Not isInitialisationComplete Then Return
        RefreshTags2ConfigurableItems()
        If workingFile IsNot Nothing AndAlso Not IsDirty Then Reload()
    End Sub

    ''' <summary>Marks every field as unchanged again, after its values were saved.</summary>
    Public Sub ResetModifiedStatus()
        IsDirty = False
        fieldsChanged.Clear()
        ' The errors shown are cleared at once: a control the provider is asked about gets an
        ' error icon window (under Mono a child of its container, such as the artwork panel).
        errorProvider.Clear()
        For Each tab As System.Windows.Forms.TabPage In mainTabs.TabPages
            ResetModifiedStatus(tab)
        Next
    End Sub

    Private Sub ResetModifiedStatus(container As Control)
        For Each child As Control In container.Controls
            Dim field As Win32Control = TryCast(child, Win32Control)
            If field IsNot Nothing AndAlso field.State = ControlElementState.Modified Then field.State = ControlElementState.Default
            If TypeOf child Is CheckBox AndAlso child.Tag IsNot Nothing Then DirectCast(child, CheckBox).Checked = False
            If child.HasChildren Then ResetModifiedStatus(child)
        Next
    End Sub

    ''' <summary>
    ''' Takes up the value of the field being edited (its Leave handler runs) and checks the
    ''' location. False means a value is not acceptable and nothing should be saved.
    ''' </summary>
    Public Function PrepareForSave() As Boolean
        If workingFile Is Nothing Then Return False
        Dim focused As Control = Me.ActiveControl
        If focused IsNot Nothing Then
            ' Moving the focus to the panel raises Leave and Validating on the field being edited.
            Me.mainTabs.Focus()
            If Not Me.Validate() Then Return False
        End If
        Return errorProvider.GetError(urlField).Length = 0
    End Function

    ''' <summary>
    ''' Writes the changed fields to every edited file and to the library (FileManager.SaveFiles
    ''' saves both, as one undo step). With showStatus the status bar reports the count; with
    ''' reload the editor shows the saved files again. False when nothing could be saved.
    ''' </summary>
    Public Function Save(showStatus As Boolean, reload As Boolean) As Boolean
        If workingFile Is Nothing OrElse Not isEnabled Then Return False
        If Not IsDirty Then Return True
        Try
            Dim batchId As Integer = TagUndoManager.GetNextBatchId(Localisation.GetTranslation("Tag.ctl.Edit", "Edit"))
            Dim saveFiles As New List(Of FileSaveInformation)
            Dim updatedFiles As New List(Of MediaFile)
            ' An edited cue sheet is saved with the file's tags.
            If isCueSheetChanged Then fieldsChanged.Add(TagCode.FileCueSheet)
            Dim changed As TagCode() = GetChangedFields()
            Dim pictures As List(Of Picture) = Nothing
            ' A single file keeps the pictures of its artwork tab (adding one there marks no
            ' change: artworkChanged is the several-files choice).
            If isArtworkLoaded AndAlso Not isMultiFile Then
                SynchroniseWorkingArtwork()
                pictures = New List(Of Picture)(workingPictures)
            End If
            For Each sourceFile As MediaFile In originalFiles
                Dim targetFile As MediaFile
                If Not isMultiFile Then
                    ' A new location (urlField) renames or moves the file first; the tags are then
                    ' saved to the file at its new place.
                    If workingFile.Url <> sourceFile.Url Then FileManager.MoveFile(sourceFile, workingFile.Url)
                    targetFile = workingFile.Clone()
                Else
                    targetFile = sourceFile.Clone()
                    For Each key As TagCode In changed
                        Select Case key
                            Case TagCode.FilePlayCount : targetFile.PlayCount = workingFile.PlayCount
                            Case TagCode.FileSkipCount : targetFile.SkipCount = workingFile.SkipCount
                            Case TagCode.FileDateAdded : targetFile.DateAdded = workingFile.DateAdded
                            Case Else : targetFile(key) = workingFile(key)
                        End Select
                    Next
                End If
                Dim info As New FileSaveInformation(targetFile, pictures, batchId, True)
                If Not artworkChanged AndAlso changed.Length > 0 Then info.UpdatedFields = changed
                saveFiles.Add(info)
                updatedFiles.Add(targetFile)
            Next
            FileManager.SaveFiles(saveFiles, False)
            ' The list's cached thumbnail goes with the artwork it was made from, once the save has
            ' updated the record (a view could make it anew from the record before the save).
            If pictures IsNot Nothing Then updatedFiles.ForEach(Sub(file) AlbumArtworkManager.ThumbCache.DeletePicture(file, False))
            ResetModifiedStatus()
            isCueSheetChanged = False
            artworkChanged = False
            If showStatus Then TaskManager.SetStatusMessage(StringHelper.GetCountPrompt(ItemType.File, updatedFiles.Count) & " updated")
            MusicBeeApplication.OnNotifyFilesUpdated(updatedFiles, If(changed.Length = 1, changed(0), TagCode.None), False)
            originalFiles = updatedFiles
            If reload Then
                Load(updatedFiles, False)
            Else
                originalFile = updatedFiles(0)
                loadedFile = workingFile.Clone()
            End If
            Return True
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With unsaved edits, asks whether to save them (or saves at once with forceSave). Yes: saved;
    ''' No: nothing to save or the edits are dropped; Cancel: the user wants to go on editing.
    ''' </summary>
    Public Function SaveWithPrompt(forceSave As Boolean) As DialogResult
        If workingFile Is Nothing OrElse Not IsDirty Then Return DialogResult.No
        Dim result As DialogResult = DialogResult.Yes
        If Not forceSave Then
            result = MessageBox.Show(Me, Localisation.GetTranslation("Tag.msg.Sachtofi", "Save the changes to the file?"), Application.ProductName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        End If
        Select Case result
            Case DialogResult.Yes
                If Not PrepareForSave() OrElse Not Save(True, False) Then Return DialogResult.Cancel
            Case DialogResult.No
                IsDirty = False
                fieldsChanged.Clear()
        End Select
        Return result
    End Function

    Public Sub ShowTagInspector(saveFirst As Boolean)
        If originalFiles Is Nothing OrElse originalFiles.Count = 0 Then Return
        If saveFirst AndAlso IsDirty AndAlso SaveWithPrompt(False) = DialogResult.Cancel Then Return
        MusicBeeApplication.DialogWindows.OpenTagInspector(New List(Of MediaFile)(originalFiles))
    End Sub

    Public Sub ExecuteAutoTag()
        If originalFiles Is Nothing OrElse originalFiles.Count = 0 Then Return
        If SaveWithPrompt(False) = DialogResult.Cancel Then Return
        MusicBeeApplication.DialogWindows.OpenAutoTagger(New List(Of MediaFile)(originalFiles), AutoTagMode.UpdateTags)
    End Sub

    Public Sub ExecuteInferTagsFromFilename()
        If originalFiles Is Nothing OrElse originalFiles.Count = 0 Then Return
        If SaveWithPrompt(False) = DialogResult.Cancel Then Return
        MusicBeeApplication.DialogWindows.OpenAutoTagger(New List(Of MediaFile)(originalFiles), AutoTagMode.InferTags)
    End Sub

    ''' <summary>Renames/moves the edited files by the organiser's naming rules (after saving the edits).</summary>
    Public Sub OrganiseFiles(location As Point)
        If originalFiles Is Nothing OrElse originalFiles.Count = 0 Then Return
        If SaveWithPrompt(False) = DialogResult.Cancel Then Return
        Dim organiser As New FileOrganiserDialog(location, FileOrganisationType.SingleFileInteractive)
        organiser.Load(New List(Of MediaFile)(originalFiles), False)
        organiser.Show(Me.FindForm())
    End Sub

#Region "Field bookkeeping"
    ''' <summary>
    ''' The fields edited since the load: those the field handlers recorded, and those the check
    ''' boxes and option lists wrote straight into the working file.
    ''' </summary>
    Private Function GetChangedFields() As TagCode()
        Dim changed As New HashSet(Of TagCode)(fieldsChanged)
        For Each key As TagCode In [Enum].GetValues(GetType(TagCode))
            If key = TagCode.None OrElse changed.Contains(key) Then Continue For
            Try
                If String.CompareOrdinal(workingFile(key), loadedFile(key)) <> 0 Then changed.Add(key)
            Catch ex As Exception
                ' A code that names no stored value (a computed or virtual field) is not saved.
            End Try
        Next
        Dim result(changed.Count - 1) As TagCode
        changed.CopyTo(result)
        Return result
    End Function

    Private Sub ResetAllTabs()
        ResetTags1Tab()
        ResetSummaryTab()
        ResetTags2Tab()
        ResetSortingTab()
        ResetArtworkTab()
        ResetLyricsTab()
        ResetSettingsTab()
        SetTags1TabEnabled(isEnabled)
        SetSummaryTabEnabled(isEnabled)
        SetTags2TabEnabled(isEnabled)
        SetSortingTabEnabled(isEnabled)
        SetLyricsTabEnabled(isEnabled)
        SetSettingsTabEnabled(isEnabled)
    End Sub

    Private Sub mainTabs_SelectedIndexChanged(sender As Object, e As EventArgs)
        If workingFile IsNot Nothing Then
            Dim wasLoading As Boolean = isLoadComplete
            isLoadComplete = False
            LoadSelectedTab()
            isLoadComplete = wasLoading
        Else
            ActivateSelectedTab()
        End If
    End Sub

    Private Sub ActivateSelectedTab()
        Dim tab As System.Windows.Forms.TabPage = mainTabs.SelectedTab
        If tab Is summaryTab Then
            ActivateSummaryTab()
        ElseIf tab Is tags2Tab Then
            ActivateTags2Tab()
        ElseIf tab Is sortingTab Then
            ActivateSortingTab()
        ElseIf tab Is lyricsTab Then
            ActivateLyricsTab()
        ElseIf tab Is settingsTab Then
            ActivateSettingsTab()
        End If
    End Sub

    ''' <summary>The tabs other than the first are filled only when shown.</summary>
    Private Sub LoadSelectedTab()
        ActivateSelectedTab()
        Dim tab As System.Windows.Forms.TabPage = mainTabs.SelectedTab
        If tab Is summaryTab Then
            LoadSummaryTab()
        ElseIf tab Is tags2Tab Then
            LoadTags2Tab()
        ElseIf tab Is sortingTab Then
            LoadSortingTab()
        ElseIf tab Is artworkTab Then
            If artworkPanel.Controls.Count = 0 Then LoadArtworkTab()
        ElseIf tab Is lyricsTab Then
            LoadLyricsTab()
        ElseIf tab Is settingsTab Then
            LoadSettingsTab()
        End If
    End Sub

    ''' <summary>
    ''' Shows the working file's value of key (or the given value) in the field. With several files
    ''' the field shows as mixed when the files' values differ.
    ''' </summary>
    Private Sub SetField(field As Win32Control, key As TagCode, Optional value As String = Nothing)
        If value Is Nothing Then value = workingFile(key)
        Dim mixed As Boolean = False
        If isMultiFile Then
            For Each sourceFile As MediaFile In originalFiles
                If String.CompareOrdinal(sourceFile(key), workingFile(key)) <> 0 Then
                    mixed = True
                    Exit For
                End If
            Next
        End If
        Dim textField As TextBox = TryCast(field, TextBox)
        If textField IsNot Nothing Then
            textField.SetText(If(mixed, "", value), TextChangeSource.Assignment)
        Else
            field.Text = If(mixed, "", value)
        End If
        field.MixedValues = mixed
    End Sub

    ''' <summary>
    ''' Tracks the field that has the focus on every field of the container, so ActiveField can
    ''' give it the focus back.
    ''' </summary>
    Private Sub AddFieldHandler(container As Control)
        For Each child As Control In container.Controls
            If TypeOf child Is TextBox OrElse TypeOf child Is ComboBox Then
                RemoveHandler child.Enter, AddressOf field_Enter
                AddHandler child.Enter, AddressOf field_Enter
            ElseIf child.HasChildren AndAlso Not TypeOf child Is Win32Control Then
                AddFieldHandler(child)
            End If
        Next
    End Sub

    Private Sub field_Enter(sender As Object, e As EventArgs)
        activeFieldControl = DirectCast(sender, Control)
    End Sub

    ''' <summary>
    ''' Writes an edited value to the working file, shows a value set by code (not typed) in its
    ''' field and marks the field and its label as changed. The field being typed in keeps its text.
    ''' </summary>
    Private Sub Delegate_UpdateField(label As Control, field As Win32Control, focusedControl As Control, value As String, key As TagCode)
        workingFile(key) = value
        If field Is Nothing Then Return
        If focusedControl Is Nothing OrElse (focusedControl IsNot field AndAlso Not field.Contains(focusedControl)) Then
            Dim textField As TextBox = TryCast(field, TextBox)
            If textField IsNot Nothing Then
                textField.SetText(value, TextChangeSource.Assignment)
            Else
                field.Text = value
            End If
        End If
        field.MixedValues = False
        field.State = ControlElementState.Modified
        Dim labelCheck As CheckBox = TryCast(label, CheckBox)
        If labelCheck IsNot Nothing AndAlso isMultiFile Then labelCheck.Checked = True
    End Sub

    ''' <summary>
    ''' With several files the label check boxes show, so the user can tick a field to write the
    ''' same (possibly empty) value to every file.
    ''' </summary>
    Private Sub SetMultiFileView(multiFile As Boolean)
        isMultiFile = multiFile
        For Each tab As System.Windows.Forms.TabPage In mainTabs.TabPages
            For Each child As Control In tab.Controls
                Dim labelCheck As CheckBox = TryCast(child, CheckBox)
                If labelCheck IsNot Nothing AndAlso labelCheck.Tag IsNot Nothing Then labelCheck.CheckVisible = multiFile
            Next
        Next
    End Sub

    ''' <summary>Places "track # of count" and "disc # of count" in one row ending at right.</summary>
    Private Sub SetTrackAndDiscFieldLayout(right As Integer)
        Dim gap As Integer = Display.DpiScaledPx(4)
        Dim fieldWidth As Integer = Display.GetFontScaledWidth(30)
        discCountField.Bounds = New Rectangle(right - fieldWidth, trackNoField.Top, fieldWidth, TextBox.DefaultHeight)
        discCountLabel.Location = New Point(discCountField.Left - discCountLabel.Width - gap, trackNoLabel.Top)
        discNoField.Bounds = New Rectangle(discCountLabel.Left - fieldWidth - gap, trackNoField.Top, fieldWidth, TextBox.DefaultHeight)
        discNoLabel.Location = New Point(discNoField.Left - discNoLabel.Width - gap, trackNoLabel.Top)
        trackCountLabel.Location = New Point(trackNoField.Right + gap, trackNoLabel.Top)
        trackCountField.Bounds = New Rectangle(trackCountLabel.Right + gap, trackNoField.Top, fieldWidth, TextBox.DefaultHeight)
    End Sub

    ''' <summary>Reads the pictures of the file being edited, once per load, before the artwork tab shows them.</summary>
    Private Sub WaitArtworkLoaded()
        If isArtworkLoaded Then Return
        isArtworkLoaded = True
        workingPictures.Clear()
        If Not isMultiFile AndAlso originalFile IsNot Nothing Then
            Dim pictures As List(Of Picture) = originalFile.GetPictures()
            If pictures IsNot Nothing Then workingPictures.AddRange(pictures)
        End If
    End Sub

    ''' <summary>Reads the file's own lyrics (tag or lyrics file) into the working copy.</summary>
    Private Sub LoadLyricsFromFile()
        Dim unsynchronised As LyricsInformation = LyricsManager.GetUnsynchronisedLyrics(originalFile)
        Dim synchronised As LyricsInformation = LyricsManager.GetSynchronisedLyrics(originalFile)
        workingFile(TagCode.Lyrics) = If(unsynchronised Is Nothing, "", unsynchronised.Text)
        workingFile(TagCode.SynchronisedLyrics) = If(synchronised Is Nothing, "", synchronised.Text)
        lyricsFromFileLoaded = True
    End Sub

    ''' <summary>Writes the edited cue sheet of a virtual file back to where it is kept.</summary>
    Private Sub SaveCueSheet(file As MediaFile)
        CueSheetManager.UpdateCueSheet(file)
    End Sub
#End Region
End Class
