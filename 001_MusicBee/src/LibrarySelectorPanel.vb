' Lists the known libraries and lets the user pick, locate, add or forget one. The choice is
' written into LibraryConfiguration and reported to the hosting dialog through OnPanelClosing. The
' text "not located" in the third column marks libraries that no longer exist. That text decides
' whether Remove is enabled and whether the choose button selects or locates.
Imports MusicBee.Media
Imports Win32.NativeIO

Partial Friend NotInheritable Class LibrarySelectorPanel
    Inherits Controls.DesignerPanel

    ''' <summary>
    ''' A public field that can be replaced: addLibraryButton_Click swaps in the add dialog's
    ''' configuration, so read it only after the panel closes.
    ''' </summary>
    Public LibraryConfiguration As New LibraryConfigurationParameters
    Private ReadOnly parentDialog As LibrarySelectorDialog
    Private ReadOnly libraryNameCol As New Controls.ListView.ColumnHeader
    Private ReadOnly dateModifiedCol As New Controls.ListView.ColumnHeader
    Private ReadOnly libraryPathCol As New Controls.ListView.ColumnHeader

    Public Sub New(ByVal parent As LibrarySelectorDialog)
        Me.parentDialog = parent
        SuspendLayout()
        InitializeComponent()
        libraryNameCol.Tag = "libraryNameCol"
        libraryNameCol.Text = "Library Name"
        libraryNameCol.Width = 146
        libraryPathCol.Tag = "libraryPathCol"
        libraryPathCol.Text = "Path"
        libraryPathCol.Width = 70
        dateModifiedCol.Tag = "dateModifiedCol"
        dateModifiedCol.Text = "Last Accessed"
        dateModifiedCol.Width = 105
        fileList.Columns = New Controls.ListView.ColumnHeader() {libraryNameCol, libraryPathCol, dateModifiedCol}
        header.Font = Fonts.Bold
        Localisation.SetTranslatedValues("Lib", Me.Controls)
        ScaleToFont()
        fileList.FitHeight(False)
        ' Sorted by the last-accessed column, newest first.
        fileList.SortColumns = New ColumnSortOrder() {New ColumnSortOrder(2, SortOrder.Descending)}
        message.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        ResumeLayout()
        AddHandler fileList.SelectedIndexChanged, AddressOf Me.fileList_SelectedIndexChanged
        PopulateFileList()
        Me.alwaysAsk.Checked = Settings.EnvironmentConfiguration.PromptLibrarySelection
        AddHandler closeButton.Click, AddressOf Me.closeButton_Click
        AddHandler fileList.DoubleClick, AddressOf Me.fileList_DoubleClick
        AddHandler chooseLibraryButton.Click, AddressOf Me.chooseLibraryButton_Click
        AddHandler alwaysAsk.Click, AddressOf Me.alwaysAsk_Click
        AddHandler removeButton.Click, AddressOf Me.removeButton_Click
        AddHandler addLibraryButton.Click, AddressOf Me.addLibraryButton_Click
        ' On the hosting dialog, Enter triggers choose and Escape triggers close.
        parent.AcceptButton = chooseLibraryButton
        parent.CancelButton = closeButton
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the library manager, and each item keeps its FolderLocation in its
    ''' tag. The first item is selected when any exist; otherwise choose is disabled. Remove is
    ''' shown, with Close pushed below it, only if some library is missing.
    ''' </summary>
    Private Sub PopulateFileList()
        fileList.BeginUpdate()
        fileList.Clear()
        Dim removeFilesNotLocated As Boolean = False
        For Each info As LibraryInformation In Library.Manager.GetKnownLibraries
            Dim dateModified As String
            If Not info.Exists Then
                dateModified = "not located"
                removeFilesNotLocated = True
            Else
                ' Shows the last update in local time, in the user's date-time format.
                dateModified = info.LastUpdated.ToLocalTime.ToString(Settings.EnvironmentSettings.DateTimeFormat)
            End If
            fileList.AddItem(New Controls.ListViewItemData(New String() {info.Location.Name, info.Location.ParentPath.ToString(), dateModified}, info.Location))
        Next
        fileList.EndUpdate()
        If fileList.ItemCount > 0 Then
            fileList.SelectedIndex = 0
        Else
            chooseLibraryButton.Enabled = False
        End If
        If removeFilesNotLocated Then
            closeButton.Top = removeButton.Top + MusicBee.Controls.Button.DefaultHeight + 2
            removeButton.Visible = True
        Else
            closeButton.Top = removeButton.Top
            removeButton.Visible = False
        End If
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        OnPanelClosing(DialogResult.Cancel)
    End Sub

    Private Sub fileList_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        SelectLibrary()
    End Sub

    ''' <summary>
    ''' Remove is enabled only for a missing library, and in that case the choose button reads
    ''' Locate instead of Select.
    ''' </summary>
    Private Sub fileList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If fileList.SelectedIndex = -1 Then
            removeButton.Enabled = False
        Else
            removeButton.Enabled = fileList.SelectedItem(2).Text = "not located"
            chooseLibraryButton.Text = If(removeButton.Enabled, Localisation.GetTranslation("Main.btn.Locate", "Locate..."), Localisation.GetTranslation("Main.btn.Select", "Select"))
        End If
    End Sub

    ''' <summary>
    ''' A located library is simply selected. For a missing one the user picks an .mbl file, and its
    ''' folder becomes the library path, is registered with the manager, and the panel closes with
    ''' OK.
    ''' </summary>
    Private Sub chooseLibraryButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not removeButton.Enabled Then
            SelectLibrary()
        Else
            Using dialog As New OpenFileDialog
                dialog.Title = Localisation.GetTranslation("Lib.msg.OpMuLi", "Open Music Library")
                dialog.InitialDirectory = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic)
                dialog.Filter = "MusicBee Library (*.mbl)|*.mbl"
                dialog.FilterIndex = 0
                If dialog.ShowDialog(Me) = DialogResult.OK Then
                    Dim libraryUrl As New Url(Win32.NativeIO.FromSystemPath(dialog.FileName))
                    LibraryConfiguration.CreateNew = False
                    LibraryConfiguration.LibraryPath = libraryUrl.FolderPath
                    Library.Manager.AddLibrary(LibraryConfiguration.LibraryPath)
                    OnPanelClosing(DialogResult.OK)
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Requires a selection. LibraryPath is set either way, but the panel closes with OK only when
    ''' MusicBeeLibrary.mbl exists in that folder; otherwise an error is shown and the panel stays
    ''' open.
    ''' </summary>
    Private Sub SelectLibrary()
        If fileList.SelectedIndex = -1 Then Exit Sub
        LibraryConfiguration.LibraryPath = DirectCast(fileList.SelectedItem.Tag, FolderLocation)
        LibraryConfiguration.CreateNew = False
        If Not IO.File.Exists(FileLocation.BuildUrl(LibraryConfiguration.LibraryPath, "MusicBeeLibrary.mbl")) Then
            MusicBee.Controls.ConfirmationDialog.ShowError("Library file: 'MusicBeeLibrary.mbl' is missing - this library is no longer valid. Create a new library and re-add your music tracks")
        Else
            OnPanelClosing(DialogResult.OK)
        End If
    End Sub

    Private Sub addLibraryButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The add dialog opens 140 pixels right of and 40 below the parent dialog. On OK its whole
        ' configuration replaces this panel's.
        Using dialog As New LibrarySelectorAddNewDialog(New Point(parentDialog.Left + 140, parentDialog.Top + 40))
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                LibraryConfiguration = dialog.LibraryConfiguration
                OnPanelClosing(DialogResult.OK)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Searches the known paths from the end and removes the selected library on the first match.
    ''' It then rebuilds the list, which selects the first item again.
    ''' </summary>
    Private Sub removeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim libraryPath As FolderLocation = DirectCast(fileList.SelectedItem.Tag, FolderLocation)
        For index As Integer = Settings.EnvironmentConfiguration.KnownLibraryPaths.Count - 1 To 0 Step -1
            If Settings.EnvironmentConfiguration.KnownLibraryPaths(index) = libraryPath Then
                Library.Manager.RemoveLibrary(libraryPath)
                Exit For
            End If
        Next
        PopulateFileList()
    End Sub

    Private Sub alwaysAsk_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Stored at once rather than on close, so the setting holds even if the dialog is
        ' cancelled.
        Settings.EnvironmentConfiguration.PromptLibrarySelection = Me.alwaysAsk.Checked
    End Sub
End Class
