' Builds a LibraryConfigurationParameters either for opening an existing library file or for
' creating a new named library in a chosen folder with a set of scan folders. Editing a field
' ticks the matching mode check and re-evaluates the action button. Validating handlers trim the
' input and use the error provider to flag duplicate libraries or missing folders. The action
' button, or picking a file in the open dialog, fills LibraryConfiguration and calls SaveAndClose,
' which registers and saves the library and raises PanelClosing with OK. The close button raises
' it with Cancel.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Media.Library

Partial Class LibrarySelectorAddNewPanel

    #Region "Member Fields"

    ''' <summary>
    ''' Filled in by actionButton_Click or fileSelectorButton_Click just before SaveAndClose; the
    ''' host dialog reads it back after the panel closes.
    ''' </summary>
    Public ReadOnly LibraryConfiguration As New LibraryConfigurationParameters
    ''' <summary>
    ''' Host form, used to set the cancel button and initial focus and to position the folder
    ''' selector.
    ''' </summary>
    Private ReadOnly parentWindow As MusicBee.Controls.Form
    Private checkColumn As New MusicBee.Controls.ListView.ColumnHeader
    Private folderColumn As New MusicBee.Controls.ListView.ColumnHeader

    #End Region

    #Region "Initialisation"

    Public Sub New(ByVal parentWindow As MusicBee.Controls.Form)
        Me.parentWindow = parentWindow

        ' Layout stays suspended through designer setup, column sizing and font scaling, so
        ' positions are computed once at ResumeLayout.
        Me.SuspendLayout()

        InitializeComponent()

        ' The first column is fixed at 21 pixels to hold only the check box, and the second column
        ' shows the folder path.
        checkColumn.Text = ""
        checkColumn.Width = 21
        checkColumn.MaximumWidth = 21
        checkColumn.MinimumWidth = 21
        folderColumn.Text = ""
        folderColumn.Width = 391
        monitoredFolderList.Columns = {checkColumn, folderColumn}

        Localisation.SetTranslatedValues("Lib", Controls)
        ScaleToFont()

        ' Runs after ScaleToFont so the chained positions use scaled widths: the size box follows
        ' the ignore check, and the label sits 6 pixels past the box.
        monitoredFoldersIgnoreKb.Left = monitoredFoldersIgnoreCheck.Right
        monitoredFoldersIgnoreLabel.Left = monitoredFoldersIgnoreKb.Right + 6
        monitoredFoldersSelector.Font = Fonts.Small
        errorProvider.SetIconAlignment(existingLibraryUrl, ErrorIconAlignment.MiddleLeft)
        errorProvider.SetIconAlignment(newLibraryFolder, ErrorIconAlignment.MiddleLeft)
        errorProvider.SetIconAlignment(newLibraryName, ErrorIconAlignment.MiddleLeft)

        ' Sets the default parent folder for a new library to the user's music folder.
        newLibraryFolder.Text = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic)
        newLibraryFolder.EnableSelectorButton(AddressOf changeFolderButton_Click)
        existingLibraryUrl.EnableSelectorButton(AddressOf fileSelectorButton_Click)

        Me.ResumeLayout()

        ' Handlers are attached only after the defaults are set, so assigning
        ' newLibraryFolder.Text above neither ticks newLibraryCheck nor changes the action button.
        AddHandler existingLibraryUrl.TextChanged, AddressOf existingLibraryUrl_TextChanged
        AddHandler existingLibraryUrl.Validating, AddressOf existingLibraryUrl_Validating
        AddHandler newLibraryFolder.TextChanged, AddressOf newLibraryFolder_TextChanged
        AddHandler newLibraryFolder.Validating, AddressOf newLibraryFolder_Validating
        AddHandler newLibraryName.TextChanged, AddressOf newLibraryName_TextChanged
        AddHandler newLibraryName.Validating, AddressOf newLibraryName_Validating
        AddHandler monitoredFoldersSelector.Click, AddressOf monitoredFoldersSelector_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
    End Sub

    '''<summary>Completes initialisation by setting options that need to be set after initialisation</summary>
    Public Sub CompleteInitialisation()
        ' Called from the host form's OnShown. Escape then triggers closeButton, and focus starts
        ' in the name box.
        parentWindow.CancelButton = closeButton
        parentWindow.ActiveControl = newLibraryName
    End Sub

    #End Region

    #Region "Event Handlers"

    Private Sub existingLibraryUrl_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' Any edit to the path selects existing-library mode, so SetActionButtonEnabled judges
        ' this field.
        existingLibraryCheck.Checked = True
        SetActionButtonEnabled()
    End Sub

    Private Sub existingLibraryUrl_Validating(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs)
        ' Trimming before the length test makes whitespace-only input count as empty and skip the
        ' check. The earlier error is cleared first, so a stale message disappears once the input
        ' is corrected.
        existingLibraryUrl.Text = existingLibraryUrl.Text.Trim

        errorProvider.SetError(existingLibraryUrl, "")

        If existingLibraryUrl.Text.Length > 0 Then
            Dim libraryUrl As New Url(existingLibraryUrl.Text)
            ' Compares the folder of the entered library file with each known library path. The
            ' first match cancels validation, shows that library's name and disables the action
            ' button. The dialog's AutoValidate setting still lets focus move away.
            For Each knownLibraryPath As FolderLocation In MusicBee.Settings.EnvironmentConfiguration.KnownLibraryPaths
                If knownLibraryPath = libraryUrl.FolderPath Then
                    e.Cancel = True
                    errorProvider.SetError(existingLibraryUrl, String.Format(Localisation.GetTranslation("Lib.msg.Liaitlsl", "Library '{0}' is already in the library selection list"), knownLibraryPath.Name))
                    actionButton.Enabled = False
                    Return
                End If
            Next
        End If
    End Sub

    Private Sub fileSelectorButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using openDialog As New OpenFileDialog
            openDialog.Title = Localisation.GetTranslation("Lib.msg.OpMuLi", "Open Music Library")
            ' Browsing starts in the folder of the current entry, or in the music folder when the
            ' field is empty.
            Dim existingUrl As New Url(existingLibraryUrl.Text)
            If Not existingUrl.IsEmpty Then
                openDialog.InitialDirectory = CStr(existingUrl.FolderPath)
            Else
                openDialog.InitialDirectory = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic)
            End If
            openDialog.Filter = "MusicBee Library (*.mbl)|*.mbl"
            openDialog.FilterIndex = 0
            If openDialog.ShowDialog(Me) = DialogResult.OK Then
                ' Choosing a file skips the action button: existing mode is forced, and
                ' SaveAndClose runs at once with that file's folder.
                Dim libraryUrl As New Url(Win32.NativeIO.FromSystemPath(openDialog.FileName))
                LibraryConfiguration.CreateNew = False
                LibraryConfiguration.LibraryPath = libraryUrl.FolderPath
                SaveAndClose()
            End If
        End Using
    End Sub

    Private Sub newLibraryFolder_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        newLibraryCheck.Checked = True
        SetActionButtonEnabled()
    End Sub

    Private Sub newLibraryFolder_Validating(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs)
        errorProvider.SetError(newLibraryFolder, "")

        newLibraryFolder.Text = newLibraryFolder.Text.Trim
        ' An empty folder passes here, because SetActionButtonEnabled covers that case; only a
        ' non-empty path to a missing directory is rejected.
        If newLibraryFolder.Text.Length > 0 AndAlso Not Win32.NativeIO.Directory.Exists(newLibraryFolder.Text) Then
            e.Cancel = True
            errorProvider.SetError(newLibraryFolder, String.Format(Localisation.GetTranslation("Lib.msg.Fdne-pcae", "Folder '{0}' does not exist - please choose an existing folder"), newLibraryFolder.Text))
            actionButton.Enabled = False
        End If
    End Sub

    Private Sub changeFolderButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using selector As New MusicBee.Controls.FolderBrowser()
            selector.Description = Localisation.GetTranslation("Lib.msg.Stfywtlci", "Select the folder you want the library created in:")
            ' Assigning Text raises newLibraryFolder_TextChanged, which selects new-library mode.
            selector.SelectedPath = newLibraryFolder.Text
            If selector.ShowDialog(Me) = DialogResult.OK Then newLibraryFolder.Text = selector.SelectedPath
        End Using
    End Sub

    Private Sub newLibraryName_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        newLibraryCheck.Checked = True
        SetActionButtonEnabled()
    End Sub

    Private Sub newLibraryName_Validating(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs)
        newLibraryName.Text = newLibraryName.Text.Trim

        errorProvider.SetError(newLibraryName, "")

        If newLibraryName.Text.Length > 0 Then
            For Each existingLibraryInfo As LibraryInformation In Library.Manager.GetKnownLibraries()
                ' Only libraries whose location still exists are compared, by folder name ignoring
                ' case. For example, the name "Jazz" clashes with an existing library in a folder
                ' named "jazz".
                If existingLibraryInfo.Exists AndAlso String.Compare(existingLibraryInfo.Location.Name, newLibraryName.Text, StringComparison.OrdinalIgnoreCase) = 0 Then
                    e.Cancel = True
                    errorProvider.SetError(newLibraryName, String.Format(Localisation.GetTranslation("Lib.msg.Tiaaln-pe", "There is already a library named '{0}' - please enter another name"), newLibraryName.Text))
                    actionButton.Enabled = False
                    Return
                End If
            Next
        End If
    End Sub

    Private Sub monitoredFoldersSelector_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using folderSelector As New FolderSelector(parentWindow, New Point(parentWindow.Left + 10, parentWindow.Top + 20), Localisation.GetTranslation("Lib.msg.ChFo", "Choose Folders..."), Localisation.GetTranslation("Lib.msg.Sftbs", "Select folders to be scanned"))
            ' Seeds the selector with the folders currently ticked in the list. After OK, the list
            ' is rebuilt from this same collection's values.
            Dim currentCheckedFolders As New FolderLocationCollection
            For i As Integer = 0 To monitoredFolderList.ItemCount - 1
                With monitoredFolderList(i)
                    If .Checked Then currentCheckedFolders.Add(DirectCast(.Tag, FolderLocation))
                End With
            Next
            folderSelector.Load(currentCheckedFolders, DriveCategories.All)
            If folderSelector.ShowDialog = DialogResult.OK Then PopulateFolderList(GetCheckedFolders(currentCheckedFolders.GetValues))
        End Using
    End Sub

    Private Function GetCheckedFolders(ByVal tickedFolders As List(Of FolderLocation)) As List(Of CheckedFolder)
        ' The case-insensitive ordinal comparer sorts the folders for display. SortedList.Add
        ' throws if two ticked folders compare equal under it.
        Dim allFolders As New SortedList(Of FolderLocation, CheckedFolder)(FolderLocationComparer.OrdinalIgnoreCase)

        For Each tickedFolder As FolderLocation In tickedFolders
            allFolders.Add(tickedFolder, New CheckedFolder(tickedFolder, True))
        Next

        Return New List(Of CheckedFolder)(allFolders.Values)
    End Function

    Private Sub PopulateFolderList(ByVal folders As List(Of CheckedFolder))
        Dim checkedFolders As New List(Of FolderLocation)
        ' BeginUpdate and EndUpdate wrap the clear and re-add so the list redraws once. Each
        ' item's Tag holds the FolderLocation that the click handlers later read back.
        monitoredFolderList.BeginUpdate()
        monitoredFolderList.Clear()
        For Each monitoredFolder As CheckedFolder In folders
            If monitoredFolder.Checked Then checkedFolders.Add(monitoredFolder.Path)
            monitoredFolderList.AddItem(New ListViewItemData(New String() {"", monitoredFolder.Path.ToString}, monitoredFolder.Path, monitoredFolder.Checked))
        Next
        monitoredFolderList.EndUpdate()
    End Sub

    Private Sub SetActionButtonEnabled()
        ' The mode follows existingLibraryCheck: existing mode needs a path, while new mode needs
        ' both a folder and a name.
        If existingLibraryCheck.Checked Then
            actionButton.Enabled = (existingLibraryUrl.Text.Length > 0)
        Else
            actionButton.Enabled = (newLibraryFolder.Text.Length > 0 AndAlso newLibraryName.Text.Length > 0)
        End If
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Guards a click while the selected mode's required text is empty: focus moves to the
        ' missing field and an error is shown instead of saving.
        If (newLibraryCheck.Checked AndAlso newLibraryName.Text.Length = 0) OrElse (existingLibraryCheck.Checked AndAlso existingLibraryUrl.Text.Length = 0) Then
            If newLibraryCheck.Checked Then
                newLibraryName.Focus()
            Else
                existingLibraryUrl.Focus()
            End If
            ConfirmationDialog.ShowError(Localisation.GetTranslation("Lib.msg.Ynteanftl", "You need to enter a name for the library"))
        Else
            LibraryConfiguration.CreateNew = newLibraryCheck.Checked
            If Not LibraryConfiguration.CreateNew Then
                Dim libraryUrl As New Url(existingLibraryUrl.Text)
                LibraryConfiguration.LibraryPath = libraryUrl.FolderPath
            Else
                ' The library path is built from the parent folder and the name. The scan list
                ' then collects the FolderLocation tags of the ticked rows only.
                LibraryConfiguration.LibraryPath = FolderLocation.BuildPath(newLibraryFolder.Text, newLibraryName.Text)
                LibraryConfiguration.ScanFolderPaths = New List(Of FolderLocation)
                For i As Integer = 0 To monitoredFolderList.ItemCount - 1
                    With monitoredFolderList(i)
                        If .Checked Then LibraryConfiguration.ScanFolderPaths.Add(DirectCast(.Tag, FolderLocation))
                    End With
                Next
                If monitoredFoldersIgnoreCheck.Checked Then
                    ' TryParse leaves IgnoreFileSize at 0 when the text is not a whole number; if
                    ' the box is unticked, the existing value is kept.
                    Integer.TryParse(monitoredFoldersIgnoreKb.Text, LibraryConfiguration.IgnoreFileSize)
                End If
                ' A new library starts with folder monitoring, continuous scanning, file status
                ' checks and dead-link removal all turned off.
                LibraryConfiguration.MonitorFolders = False
                LibraryConfiguration.MonitorScanContinuously = False
                LibraryConfiguration.CheckFileStatus = False
                LibraryConfiguration.RemoveDeadLinks = False
            End If
            SaveAndClose()
        End If
    End Sub

    Private Sub SaveAndClose()
        ' When AddLibrary returns False, CreateNew is cleared and nothing is saved. The panel
        ' closes with OK in both cases, so the host sees OK even when the library was not added.
        If Not Library.Manager.AddLibrary(LibraryConfiguration.LibraryPath) Then
            LibraryConfiguration.CreateNew = False
        Else
            Library.Settings.Save(LibraryConfiguration)
        End If
        OnPanelClosing(DialogResult.OK)
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Closes without touching LibraryConfiguration; the host dialog turns this result into its
        ' own DialogResult.
        OnPanelClosing(DialogResult.Cancel)
    End Sub

    #End Region

End Class
