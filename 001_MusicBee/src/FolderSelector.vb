' Shows a checkbox tree of drives and folders so the user can pick library folders. Load must be
' called before the dialog is shown. It fills the tree with root nodes for the given drive
' categories, ticks the node for each location in the caller's collection and selects the last
' match. Child nodes load lazily through NodesLoading. OK clears that same collection and refills
' it from the ticked nodes, so the caller reads the result from the collection it passed in. The
' network share button records a new mapping in the settings and reloads the tree, keeping the
' current ticks.
Imports MusicBee.Controls
Imports Win32.NativeIO
Imports MusicBee.Controls.Tree

Friend NotInheritable Class FolderSelector
    Inherits Controls.Form

#Region "Fields"
    Private ReadOnly mainPanel As New Panel
    Private ReadOnly actionButton As New Button
    Private ReadOnly closeButton As New Button
    Private ReadOnly networkDriveButton As New Button
    Private ReadOnly foldersTree As New TreePanel
    Private ReadOnly headerLabel As New Label

    ''' <summary>
    ''' False until Load succeeds. NodesLoading checks it to decide whether to show its own wait
    ''' cursor.
    ''' </summary>
    Private isLoadCompleted As Boolean = False
    ''' <summary>
    ''' Set by Load. actionButton_Click and networkDriveButton_Click both clear and refill it.
    ''' </summary>
    Private selectedFolders As FolderLocationCollection
    Private rootFolderNodes As TreeNodeData()
    ''' <summary>
    ''' The last node ticked by Load; it is selected and scrolled into view.
    ''' </summary>
    Private lastSelectedNode As TreeNode = Nothing
    Private driveTypes As Media.DriveCategories
    Private mouseHandler As New MouseMessageFilter(Me)
#End Region

#Region "Initialisation"
    Public Sub New(ByVal owner As System.Windows.Forms.Form, ByVal location As Point, ByVal title As String, ByVal prompt As String)
        MyBase.New()

        Me.SuspendLayout()
        mainPanel.SuspendLayout()

        Me.Owner = owner
        Me.ClientSize = New System.Drawing.Size(498, 569)
        Me.Text = title

        mainPanel.Size = New Size(486, 532)
        mainPanel.ShowBorders = True

        headerLabel.AutoSize = False
        ' The header is one font line tall plus scaled padding.
        headerLabel.Height = Display.DefaultFontHeight + Display.DpiScaledPx(9)
        headerLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        headerLabel.Text = "  " & prompt

        networkDriveButton.Bounds = New Rectangle(375, 2, 102, 18)
        networkDriveButton.Padding = New Padding(2, 1, 2, 2)
        networkDriveButton.Text = Localisation.GetTranslation("Main.menu.AdNeSh", "Add Network Share")

        foldersTree.CheckBoxes = True
        foldersTree.ShowExpanderOnRootNode = True
        foldersTree.ShowBorders = False
        foldersTree.ScrollBars = ScrollBars.Vertical
        foldersTree.AutoHideScrollBars = False

        actionButton.Bounds = New Rectangle(325, 500, 70, 21)
        actionButton.Padding = New Padding(0)
        actionButton.Text = Localisation.GetTranslation("Main.btn.OK", "OK")

        closeButton.DialogResult = DialogResult.Cancel
        closeButton.Bounds = New Rectangle(405, 500, 70, 21)
        closeButton.Text = Localisation.CancelValue

        mainPanel.Controls.AddRange(New Control() {actionButton, closeButton, networkDriveButton, foldersTree, headerLabel})
        Me.Controls.Add(mainPanel)
        ' Scaling runs after the fixed bounds are set. The positions below are derived from the
        ' scaled sizes and are not scaled again.
        mainPanel.ScaleToFont()

        mainPanel.Location = SetClientSize(mainPanel.Size)
        SetBoundedLocation(Me, location, True)

        ' The network button is right-aligned with a 5 px scaled margin. The tree fills the space
        ' from 2 px below the header down to 18 px above the buttons.
        networkDriveButton.Left = mainPanel.Width - networkDriveButton.Width - Display.DpiScaledPx(5)
        headerLabel.Width = mainPanel.Width
        foldersTree.Bounds = New Rectangle(0, headerLabel.Bottom + Display.DpiScaledPx(2), mainPanel.Width, actionButton.Top - headerLabel.Bottom - Display.DpiScaledPx(18))
        networkDriveButton.Font = Fonts.Small

        mainPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

        Me.ActiveControl = foldersTree
        Me.AcceptButton = actionButton
        Me.CancelButton = closeButton
        Me.DialogResult = DialogResult.Cancel

        AddHandler mainPanel.Paint, AddressOf mainPanel_Paint
        AddHandler foldersTree.NodesLoading, AddressOf foldersTree_NodesLoading
        AddHandler foldersTree.KeyPress, AddressOf foldersTree_KeyPress
        AddHandler networkDriveButton.Click, AddressOf networkDriveButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
    End Sub
#End Region

#Region "Methods"
    Public Sub Load(ByVal selectedFolders As FolderLocationCollection, ByVal driveTypes As Media.DriveCategories)
        ' The wait cursor is set on the owner, which the constructor assigned. Finally restores it
        ' even if building the tree throws.
        Me.Owner.Cursor = Cursors.WaitCursor

        Try
            rootFolderNodes = FolderTreeManager.GetRootFolderTreeNodes(driveTypes, True)
            Me.selectedFolders = selectedFolders
            Me.driveTypes = driveTypes

            'Add existing directory entries
            foldersTree.SetNodes(rootFolderNodes)

            For Each folder As FolderLocation In selectedFolders
                ' No node is found for a location outside the listed drives, or one that no longer
                ' resolves. Such locations stay unticked, so pressing OK drops them from the
                ' collection.
                Dim node As TreeNode = FolderTreeManager.ScanFoldersForLocation(foldersTree.Tree.Root, folder)
                If node IsNot Nothing Then
                    node.Checked = True
                    lastSelectedNode = node
                End If
            Next

            ' Scroll metrics are updated after the nodes change so that EnsureVisible can scroll
            ' correctly.
            foldersTree.SetScrollBarMetrics()
            If lastSelectedNode IsNot Nothing Then
                foldersTree.SelectedNode = lastSelectedNode
                foldersTree.EnsureVisible(lastSelectedNode, 0)
            End If

            ' This is reached only if nothing above threw.
            isLoadCompleted = True
        Finally
            Me.Owner.Cursor = Cursors.Default
        End Try
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        foldersTree.Focus()
    End Sub

    Public Shared Function AddNetworkShare(ByVal owner As IWin32Window) As FolderLocation
        Using browser As New FolderBrowser
            browser.Description = Localisation.GetTranslation("Main.msg.Sans", "Select a network share:")
            browser.RootFolder = CType(18, System.Environment.SpecialFolder)
            If browser.ShowDialog(owner) = DialogResult.OK Then
                ' Pending messages are processed so the owner repaints after the browser closes,
                ' before the path is checked.
                System.Windows.Forms.Application.DoEvents()
                If String.IsNullOrEmpty(browser.SelectedPath) Then
                    Return FolderLocation.Empty
                ElseIf Not NativeIO.Directory.Exists(browser.SelectedPath) Then
                    ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Main.msg.inarns", "'{0}' is not a recognised network share."), browser.SelectedPath))
                Else
                    Dim found As Boolean = False
                    ' Only the first mapping that contains, or lies inside, the chosen path is
                    ' handled, because every branch leaves the loop. For example, with
                    ' \\server\music mapped, picking \\server\music\rock offers a replacement.
                    ' Picking \\server\music itself is an error. Declining adds nothing, while
                    ' accepting removes the old mapping and adds the new one.
                    For c As Integer = 0 To Settings.StorageSettings.NetworkDriveMappings.Count - 1
                        Dim networkPath As FolderLocation = Settings.StorageSettings.NetworkDriveMappings(c)
                        If networkPath.IsParentOf(browser.SelectedPath) OrElse networkPath.IsChildOf(browser.SelectedPath) Then
                            found = True
                            If networkPath = browser.SelectedPath Then
                                ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Main.msg.Piaamnds", "Path '{0}' is already a mapped network drive share."), browser.SelectedPath))
                                Exit For
                            ElseIf ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, String.Format(Localisation.GetTranslation("Main.msg.NsiamDywt", "Network share '{0}' is already mapped. Do you want to replace it with '{1}'?"), networkPath, browser.SelectedPath), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                                Exit For
                            Else
                                found = False
                                Settings.StorageSettings.NetworkDriveMappings.RemoveAt(c)
                            End If
                            Exit For
                        End If
                    Next

                    If Not found Then
                        Settings.StorageSettings.NetworkDriveMappings.Add(browser.SelectedPath)
                        Return browser.SelectedPath
                    End If
                End If
            End If
        End Using
        ' Returned when the browser is cancelled, the path does not exist, the path is already
        ' mapped or the replacement is declined.
        Return FolderLocation.Empty
    End Function

    ''' <summary>
    ''' A fully ticked folder node is added as one location, and its children are not visited. A
    ''' node that is partly ticked (Checked, but not in the Checked state) passes the visit on to
    ''' its loaded children only. Nodes with no FolderInfo tag, or with an empty Url, add nothing.
    ''' </summary>
    Private Sub BuildSelectedFolders(ByVal node As TreeNode)
        If node.Checked Then
            If node.CheckState = Windows.Forms.CheckState.Checked AndAlso node.Tag IsNot Nothing Then
                If TypeOf node.Tag Is Media.FolderInfo Then
                    Dim folderPath As Url = CType(node.Tag, Media.FolderInfo).Url
                    If Not folderPath.IsEmpty Then
                        selectedFolders.Add(CType(folderPath, FolderLocation))
                    End If
                End If
            ElseIf node.HasLoadedChildren Then
                For c As Integer = 0 To node.NodesCount - 1
                    BuildSelectedFolders(node.Nodes(c))
                Next
            End If
        End If
    End Sub
#End Region

#Region "Event Handlers"
    Private Sub mainPanel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' Two 2 px bands are painted, one under the header and one under the tree, with a border
        ' line just below the lower band.
        Settings.CurrentTheme.Colors.Panel.Body.Default.FillRectangle(e.Graphics, New Rectangle(0, headerLabel.Bottom, Me.Width, Display.DpiScaledPx(2)))
        Settings.CurrentTheme.Colors.Panel.Body.Default.FillRectangle(e.Graphics, New Rectangle(0, foldersTree.Bottom, Me.Width, Display.DpiScaledPx(2)))
        Settings.CurrentTheme.Colors.InputPanel.Default.DrawLine(e.Graphics, ColorComponent.Border, 0, foldersTree.Bottom + Display.DpiScaledPx(2), Me.Width, foldersTree.Bottom + Display.DpiScaledPx(2))
    End Sub

    Private Sub foldersTree_NodesLoading(ByVal sender As Object, ByVal e As TreeNodeEventArgs)
        ' During Load the owner already shows a wait cursor, so this form's cursor is changed only
        ' for expansions the user makes afterwards.
        If isLoadCompleted Then
            Cursor = Cursors.WaitCursor
            Try
                FolderTreeManager.ExpandFolderNode(e.Node)
            Finally
                Cursor = Cursors.Default
            End Try
        Else
            FolderTreeManager.ExpandFolderNode(e.Node)
        End If
    End Sub

    Private Sub foldersTree_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        ' Each typed character starts a search of the tree for that character.
        foldersTree.Find(CStr(e.KeyChar), False)
    End Sub

    Private Sub networkDriveButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim networkDrive As FolderLocation = AddNetworkShare(Me)
        If Not networkDrive.IsEmpty Then
            ' The current ticks are carried into the selection so the rebuilt tree keeps them.
            selectedFolders.Clear()
            ' Rebuilding from the tree's ticks before adding the share lets the reload tick both
            ' the existing folders and the new share.
            Dim root As TreeNode = foldersTree.Tree.Root
            For c As Integer = 0 To root.NodesCount - 1
                BuildSelectedFolders(root.Nodes(c))
            Next
            selectedFolders.Add(networkDrive)
            Load(selectedFolders, driveTypes)
        End If
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The collection is rebuilt from scratch, so unticked folders are removed from the
        ' caller's selection.
        selectedFolders.Clear()

        Dim folder As TreeNode = foldersTree.Tree.Root
        For c As Integer = 0 To folder.NodesCount - 1
            BuildSelectedFolders(folder.Nodes(c))
        Next

        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Set explicitly, although the constructor already defaults it to Cancel.
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
#End Region
End Class
