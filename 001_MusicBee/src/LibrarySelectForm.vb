Partial Friend Class LibrarySelectForm

    ''' <summary>
    ''' Holds the dialog's outcome for the caller: _selected is the chosen library folder and
    ''' _isActive is cleared on the open and locate paths, while AddLibrary_Click replaces the whole
    ''' object with the one from AddLibraryDialog.
    ''' </summary>
    Public SelectedLibrary As New FilterState()
    ''' <summary>
    ''' Kept only to place AddLibraryDialog relative to the host window; the constructor also makes
    ''' the host's Enter and Escape keys press Open and Cancel.
    ''' </summary>
    Private ReadOnly hostForm As PictureChooserDialog
    Private ReadOnly colLibraryName As New GridControlBase.ListColumn()
    Private ReadOnly colLastAccessed As New GridControlBase.ListColumn()
    Private ReadOnly colPath As New GridControlBase.ListColumn()

#Region "Constructor"

    ''' <summary>
    ''' The selection handler is attached before LoadLibraries so that selecting the first row sets
    ''' the Remove and Open buttons.
    ''' </summary>
    Public Sub New(host As PictureChooserDialog)
        hostForm = host
        Me.SuspendLayout()
        InitializeComponent()
        colLibraryName.Name = "libraryNameCol"
        colLibraryName.HeaderText = "Library Name"
        colLibraryName.Width = 146
        colPath.Name = "libraryPathCol"
        colPath.HeaderText = "Path"
        colPath.Width = 290
        colLastAccessed.Name = "dateModifiedCol"
        colLastAccessed.HeaderText = "Last Accessed"
        colLastAccessed.Width = 100
        ' This order fixes the cell indexes used elsewhere: 0 is the name, 1 the path and 2 the
        ' last-accessed text, which the sort and the "not located" checks read.
        libraryList.Columns = New GridControlBase.ListColumn() {colLibraryName, colPath, colLastAccessed}
        lblTitle.Font = Fonts.BoldFont
        Localiser.ApplyTranslations("Lib", Me.Controls)
        ResizeAndTheme()
        ' Single selection lets Open, Remove and double-click act on GetSelectedRow as the one
        ' chosen library.
        libraryList.SetMultiSelect(False)
        ' Column 2 is Last Accessed, so the most recently used library is listed first.
        libraryList.SortColumns = New ColumnSort() {New ColumnSort(2, SortOrder.Descending)}
        lblInfo._themeSet.TextColor = BarImageRenderer.SkinColors.Panel.DimTextColor
        Me.ResumeLayout()
        libraryList.AddSelectionChangedHandler(New GridControlBase.DeviceListCallback(AddressOf LibraryList_SelectionChanged))
        LoadLibraries()
        chkPromptForLibrary.Checked = AppSettings2.PromptForLibrary
        AddHandler btnCancel.Click, AddressOf Cancel_Click
        libraryList.AddDoubleClickHandler(New EventHandler(Sub(s As Object, args As EventArgs) OpenSelectedLibrary()))
        AddHandler btnOpen.Click, AddressOf Open_Click
        AddHandler chkPromptForLibrary.Click, AddressOf PromptForLibrary_Click
        AddHandler btnRemove.Click, AddressOf Remove_Click
        AddHandler btnAddLibrary.Click, AddressOf AddLibrary_Click
        host.AcceptButton = btnOpen
        host.CancelButton = btnCancel
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds every row from AppState's library list and tags each row with its folder, which
    ''' OpenSelectedLibrary and Remove_Click read back. It also sets the Remove, Cancel and Open
    ''' buttons, and Remove_Click calls it again to refresh after a removal.
    ''' </summary>
    Private Sub LoadLibraries()
        libraryList.BeginUpdate()
        libraryList.ClearRows()
        Dim hasMissing As Boolean = False
        For Each library As TimestampedItem In AppState.Current.GetLibraries()
            Dim lastAccessed As String
            If Not library.HasTimestamp() Then
                ' This exact text is also compared in LibraryList_SelectionChanged; both must
                ' match.
                lastAccessed = "not located"
                hasMissing = True
            Else
                ' Located libraries show their timestamp in local time, formatted with the
                ' application's date format.
                lastAccessed = library.LastAccessed.ToLocalTime().ToString(AppEnvironment.DateTimeFormat)
            End If
            ' The name column shows the folder's own name and the path column shows its parent, so
            ' a library at a path like X\Music\Lib shows "Lib" and "X\Music".
            libraryList.AddRow(New LabelSet(New String() {library.Track.GetFileName(), library.Track.GetParent().ToString(), lastAccessed}, library.Track))
        Next
        libraryList.EndUpdate()
        If libraryList.GetRowCount() > 0 Then
            ' Selecting the first row runs the selection handler, which sets Remove and the Open
            ' button's text.
            libraryList.SelectedIndex = 0
        Else
            ' With no libraries there is nothing to open, so Open is disabled.
            btnOpen.EnabledFlag = False
        End If
        If hasMissing Then
            ' Cancel moves down to make room only when some library is missing and Remove can be
            ' used.
            btnCancel.TopEdge = btnRemove.TopEdge + MessageButton.ButtonSpacing + 2
            ' Remove is enabled only when a row is selected and its last-accessed cell holds the
            ' missing marker, the same test the selection handler uses.
            btnRemove.SetEnabled(libraryList.SelectedIndex <> -1 AndAlso libraryList.GetSelectedRow().GetCell(2).GetText() = "not located")
            Return
        End If
        ' When every library was located, Cancel returns to Remove's position and Remove stays
        ' disabled.
        btnCancel.TopEdge = btnRemove.TopEdge
        btnRemove.SetEnabled(False)
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    Private Sub LibraryList_SelectionChanged(sender As Object, e As EventArgs)
        ' With no selection, Remove is disabled and Open keeps whatever label it had.
        If libraryList.SelectedIndex = -1 Then
            btnRemove.EnabledFlag = False
            Return
        End If
        ' Remove is enabled only for libraries that were not located, and Open then becomes
        ' Locate.
        btnRemove.EnabledFlag = libraryList.GetSelectedRow().GetCell(2).GetText() = "not located"
        ' For example, selecting a row that shows "not located" enables Remove and relabels Open
        ' "Locate...", while selecting a located row restores "Select".
        btnOpen.Text = If(btnRemove.EnabledFlag, Localiser.GetText("Main.btn.Locate", "Locate..."), Localiser.GetText("Main.btn.Select", "Select"))
    End Sub

    Private Sub Open_Click(sender As Object, e As EventArgs)
        ' Remove's enabled state marks the selected library as not located.
        If Not btnRemove.EnabledFlag Then
            OpenSelectedLibrary()
            Return
        End If
        ' On the locate path the user picks an .mbl file. If they cancel, nothing changes and the
        ' dialog stays open.
        Using dialog As New OpenFileDialog()
            dialog.Title = Localiser.GetText("Lib.msg.OpMuLi", "Open Music Library")
            dialog.InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic)
            dialog.Filter = "MusicBee Library (*.mbl)|*.mbl"
            dialog.FilterIndex = 0
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Dim libraryFile As New FilePath2(dialog.FileName)
                SelectedLibrary._isActive = False
                ' The library is the folder that contains the chosen .mbl file.
                SelectedLibrary._selected = libraryFile.GetDirectory()
                ' Registers the folder with AppState before the result is raised.
                AppState.Current.AddLibrary(SelectedLibrary._selected)
                RaiseDialogResult(DialogResult.OK)
            End If
        End Using
    End Sub

    Private Sub OpenSelectedLibrary()
        ' Reads the folder tag stored by LoadLibraries. This is reached from double-click and from
        ' Open when the selected library was located.
        SelectedLibrary._selected = DirectCast(libraryList.GetSelectedRow().GetTag(), FolderPath)
        SelectedLibrary._isActive = False
        ' A library folder counts as valid only if MusicBeeLibrary.mbl exists in it.
        If Not FileServices.FileServices.FileService.FileExists(TempFiles.ResolveFile(SelectedLibrary._selected, "MusicBeeLibrary.mbl")) Then
            ' On failure SelectedLibrary has already been set, but no result is raised, so the
            ' dialog stays open.
            MessageDialog.ShowError("Library file: 'MusicBeeLibrary.mbl' is missing - this library is no longer valid. Create a new library and re-add your music tracks")
            Return
        End If
        RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub AddLibrary_Click(sender As Object, e As EventArgs)
        ' The add dialog opens 140 pixels right of and 40 pixels below the host's top-left corner.
        Using dialog As New AddLibraryDialog(New Point(hostForm.Left + 140, hostForm.Top + 40))
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                SelectedLibrary = dialog.GetLibrary()
                RaiseDialogResult(DialogResult.OK)
            End If
        End Using
    End Sub

    Private Sub Remove_Click(sender As Object, e As EventArgs)
        ' The removal goes through AppState only if the folder is also found in the KnownLibraries
        ' setting.
        Dim library As FolderPath = DirectCast(libraryList.GetSelectedRow().GetTag(), FolderPath)
        ' At most one matching entry is removed, searching from the end.
        For index As Integer = AppSettings2.KnownLibraries.Count - 1 To 0 Step -1
            If AppSettings2.KnownLibraries(index) = library Then
                AppState.Current.RemoveLibrary(library)
                Exit For
            End If
        Next
        ' Reloading refreshes the rows, the selection, Remove's state and Cancel's position.
        LoadLibraries()
    End Sub

    Private Sub PromptForLibrary_Click(sender As Object, e As EventArgs)
        ' The setting is written as soon as the box is clicked, whether or not the dialog is later
        ' confirmed.
        AppSettings2.PromptForLibrary = chkPromptForLibrary.Checked
    End Sub

End Class
