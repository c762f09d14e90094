''' <summary>
''' Skins submenu (View > Skins): a borders toggle, one item per skin file of the Skins folders
''' with folders as submenus, Random, Add and Find More. Pressing Delete on a skin or folder
''' removes it from disk after confirmation. Each skin item runs ViewSkinsSelect with its file.
''' </summary>
Friend NotInheritable Class SkinsMenuItem
    Inherits Controls.CustomToolStripMenuItem

    Public Sub New(ByVal text As String)
        MyBase.New(text)
        ' Items are built once here, and SetItems builds them again after each successful delete.
        Me.SetItems()
        ' Only the top-level drop-down gets the Delete handler here; SetItems attaches it to each
        ' folder submenu.
        AddHandler Me.DropDown.KeyDown, AddressOf Me.OnClearRecentSkins
    End Sub

    Private Sub SetItems()
        Me.DropDown.SuspendLayout()
        ' Each call rebuilds the whole list from scratch, so no earlier item or handler carries
        ' over.
        Me.DropDownItems.Clear()
        Dim bordersMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.SkWiBo", "Skin Window Borders"), ApplicationCommand.ViewSkinsToggleBorder)
        ' Disabled for the Windows Theme skin or when the skin keeps the native borders.
        ' Checked means the skin draws the borders.
        bordersMenuItem.Enabled = (Settings.GuiSettings.SkinFilename <> "Windows Theme") AndAlso Not Settings.CurrentTheme.Settings.ForceUseNativeWindow
        ' Checked is the inverse of the effective native-border setting, so a check means the skin
        ' draws the borders.
        bordersMenuItem.Checked = Not Settings.GuiSettings.EffectiveUseNativeWindowBorders
        Dim skinMenuItem As Controls.CustomToolStripMenuItem
        Dim index As Integer
        Dim menuItem As ToolStripItem
        ' Fixed order: the borders toggle and a separator at indexes 0 and 1, then the items from
        ' GetToDateSkinMenuItems, then the trailing Random, Add and Find More entries.
        Me.DropDownItems.AddRange(New ToolStripItem() {bordersMenuItem, New ToolStripSeparator()})
        Me.DropDownItems.AddRange(SkinsMenuItem.GetToDateSkinMenuItems())
        ' Random uses the same ViewSkinsSelect command as the skin items, with "#Random#" passed
        ' as its argument instead of a file tag.
        Me.DropDownItems.AddRange(New ToolStripItem() {New ToolStripSeparator(), New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.RandomSkin", "Random Skin"), ApplicationCommand.ViewSkinsSelect, FileAutoSelectMode.None, "#Random#"), New ToolStripSeparator(), New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.AddSkin", "Add Skin..."), AddressOf Me.OnAddSkin), New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.FiMoSk", "Find More Skins..."), Sub(ByVal sender As Object, ByVal e As EventArgs)
                                                                                                                                                                                                                                                                                                                                                                                                                                        Net.WebClient.OpenLinkWithErrorHandling(New Url("https://addons.example/s/?type=1"))
                                                                                                                                                                                                                                                                                                                                                                                                                                    End Sub)})
        Me.DropDown.ResumeLayout()
        ' Starts at 2 to skip the borders toggle and its separator; the TypeOf test passes over
        ' separators.
        For index = 2 To Me.DropDownItems.Count - 4
            menuItem = Me.DropDownItems(index)
            If TypeOf menuItem Is Controls.CustomToolStripMenuItem Then
                skinMenuItem = DirectCast(menuItem, Controls.CustomToolStripMenuItem)
                If skinMenuItem.DropDownItems.Count = 0 Then
                    ' Checked only when the tag equals the current skin.
                    skinMenuItem.CheckState = If(CStr(skinMenuItem.Tag) <> Settings.GuiSettings.SkinFilename, CheckState.Unchecked, CheckState.Checked)
                Else
                    ' A folder submenu is checked per child, so the current skin shows inside its
                    ' folder while the folder item itself stays unchecked.
                    For Each tsmi As Controls.CustomToolStripMenuItem In skinMenuItem.DropDownItems
                        tsmi.CheckState = If(CStr(tsmi.Tag) <> Settings.GuiSettings.SkinFilename, CheckState.Unchecked, CheckState.Checked)
                    Next
                    ' Delete must also work inside a folder submenu. Each rebuild creates new
                    ' submenus, so the handler goes onto the new drop-downs.
                    AddHandler skinMenuItem.DropDown.KeyDown, AddressOf Me.OnClearRecentSkins
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles Delete in any skins drop-down and removes the highlighted skin file or skin folder
    ''' from disk. Delete is suppressed even when nothing is removed.
    ''' </summary>
    Private Sub OnClearRecentSkins(ByVal sender As Object, ByVal e As KeyEventArgs)
        If (e.KeyCode = Keys.Delete) Then
            e.SuppressKeyPress = True
            e.Handled = True
            Dim stmi As ToolStripMenuItem
            Dim skinPath As String
            ' The sender is whichever drop-down got the key: the top-level menu or a folder
            ' submenu.
            Dim tsddm As ToolStripDropDownMenu = DirectCast(sender, ToolStripDropDownMenu)
            stmi = Nothing
            Dim warning As String
            For Each item As ToolStripItem In tsddm.Items
                If item.Selected Then
                    stmi = DirectCast(item, ToolStripMenuItem)
                    Exit For
                End If
            Next
            ' If nothing inside a folder submenu is highlighted but its folder item is, the folder
            ' becomes the target. The top-level menu item itself is never a target.
            If stmi Is Nothing AndAlso tsddm.OwnerItem.Selected AndAlso tsddm.OwnerItem IsNot Me Then
                stmi = DirectCast(tsddm.OwnerItem, ToolStripMenuItem)
            End If
            ' Items without a Tag are ignored.
            If stmi IsNot Nothing AndAlso stmi.Tag IsNot Nothing Then
                skinPath = stmi.Tag.ToString()
                If Not stmi.HasDropDownItems Then
                    warning = Localisation.GetTranslation("Main.msg.DelSkin", "Delete skin '{0}' ?")
                    ' Skin tags are relative paths. Example: "Dark\Foo.xml" resolves under
                    ' StartupPath\Skins, while "\Dark\Foo.xml" drops the leading "\" and resolves
                    ' under ApplicationDataPath\Skins.
                    If Not skinPath.StartsWith("\") Then
                        skinPath = FileLocation.BuildUrl(Settings.EnvironmentSettings.StartupPath, "Skins", skinPath)
                    Else
                        skinPath = FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "Skins", skinPath.Substring(1))
                    End If
                Else
                    ' A folder item's Tag already holds the folder's full path, so it is deleted
                    ' without resolving.
                    warning = Localisation.GetTranslation("Main.msg.DelSkinFd", "Delete skin folder '{0}' and all it's contained skins ?")
                End If
                ' {0} is filled with the menu text, which shows any "&" doubled.
                warning = String.Format(warning, stmi.Text)
                If Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, warning, MessageBoxButtons.OKCancel, DialogResult.Cancel) = DialogResult.Yes Then
                    Dim deleted As Boolean
                    If Not stmi.HasDropDownItems Then
                        deleted = Win32.NativeIO.File.Delete(New Url(skinPath), True)
                    Else
                        deleted = Win32.NativeIO.Directory.Delete(New FolderLocation(skinPath), True, True)
                    End If
                    ' On failure the error is shown and the menu is left as it was.
                    If Not deleted Then
                        Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.DelFail", "Unable to delete the selected skin"))
                        Return
                    End If
                    ' Rebuilds the menu so the deleted entry disappears and the check marks are
                    ' recomputed.
                    Me.SetItems()
                    MusicBeeMain.SetStatusActivityText(Localisation.GetTranslation("Tfr.msg.Deleted", "Deleted"))
                End If
            End If
        End If
    End Sub

    Private Shared Function GetToDateSkinMenuItems() As ToolStripItem()
        Dim list As New List(Of ToolStripItem)
        ' Any exception while reading the folders is swallowed. The menu then gets whatever items
        ' were added before the failure, possibly none.
        Try
            SkinsMenuItem.AddSkinItems(Settings.EnvironmentSettings.GetCustomisationFolders("Skins"), "", list)
        Catch
        End Try
        Return list.ToArray()
    End Function

    ''' <summary>
    ''' Top-level call (empty folderPath): each subfolder of the given folders becomes a submenu,
    ''' followed by a separator, the skin files of the folders themselves and a "Windows Theme"
    ''' entry. Nested calls list only skin files.
    ''' </summary>
    Private Shared Sub AddSkinItems(ByVal folders As FolderLocation(), ByVal folderPath As String, ByVal items As List(Of ToolStripItem))
        Dim skinItems As List(Of ToolStripItem)
        Dim lastModified As DateTime
        If (folderPath.Length = 0) Then
            For Each folder As FolderLocation In folders
                For Each subFolder As FolderLocation In Win32.NativeIO.Directory.GetDirectoryNames(folder, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, True)
                    Dim newList As New List(Of ToolStripItem)
                    ' The recursive call passes "Name\" as folderPath, so it skips the subfolder
                    ' pass and the Windows Theme entry and yields only skin items whose tags are
                    ' prefixed with that folder name.
                    SkinsMenuItem.AddSkinItems(New FolderLocation() {subFolder}, subFolder.Name & "\", newList)
                    ' Subfolders with no skin files get no submenu.
                    If newList.Count > 0 Then
                        Dim folderItem As New Controls.CustomToolStripMenuItem(subFolder.Name) With {.Tag = subFolder.ToString()}
                        folderItem.DropDownItems.AddRange(newList.ToArray())
                        items.Add(folderItem)
                    End If
                Next
            Next
            items.Sort(New ToolStripItemTextComparer())
            ' Sorting happens before the separator is added, so the separator always ends the
            ' folder group, even when there are no subfolders.
            items.Add(New ToolStripSeparator())
        End If

        skinItems = New List(Of ToolStripItem)
        For Each folder As FolderLocation In folders
            ' In a non-portable install, folders under the application data path are user folders,
            ' and their tags get a leading "\".
            Dim isUserFolder As Boolean = Not Settings.EnvironmentSettings.PortableMode AndAlso Settings.EnvironmentSettings.ApplicationDataPath.IsParentOf(folder)
            Dim current As String = Nothing
            For Each fileItem As DirectoryFileInfo In Win32.NativeIO.Directory.GetFiles(folder, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, True)
                ' StartsWith matches both .xml and .xmlc files, without regard to case.
                If fileItem.Url.FilenameExtension.StartsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                    ' "&" is doubled so the menu shows it literally instead of using it as a
                    ' mnemonic.
                    Dim newSkinName As String = fileItem.Url.FilenameWithoutExtension.Replace("&", "&&")
                    If String.Compare(newSkinName, "MusicBee Default", StringComparison.Ordinal) <> 0 Then
                        ' current resets for each folder, so duplicates merge only within one
                        ' folder and only when they are listed next to each other. Example:
                        ' Foo.xml then Foo.xmlc give one "Foo" item.
                        If String.Compare(newSkinName, current, StringComparison.OrdinalIgnoreCase) <> 0 Then
                            Dim tsmi As New ToolStripCommandItem(newSkinName, ApplicationCommand.ViewSkinsSelect)
                            ' Example tag for a non-user subfolder: "Dark\" + "Foo.xml" =
                            ' "Dark\Foo.xml"; in a user folder it becomes "\Dark\Foo.xml".
                            tsmi.Tag = If(Not isUserFolder, folderPath, "\" & folderPath) & fileItem.Url.Filename
                            skinItems.Add(tsmi)
                            current = newSkinName
                            lastModified = fileItem.DateModified
                        ElseIf DateTime.Compare(fileItem.DateModified, lastModified) > 0 Then
                            skinItems(skinItems.Count - 1).Tag = If(Not isUserFolder, folderPath, "\" & folderPath) & fileItem.Url.Filename
                        End If
                    End If
                End If
            Next
        Next

        If folderPath.Length = 0 Then
            Dim tsmi As New ToolStripCommandItem("Windows Theme", ApplicationCommand.ViewSkinsSelect)
            ' The tag equals the text "Windows Theme", which is the value SetItems compares
            ' SkinFilename against.
            tsmi.Tag = tsmi.Text
            skinItems.Add(tsmi)
        End If

        ' The Windows Theme entry is sorted in with the skin files rather than placed at a fixed
        ' position.
        skinItems.Sort(New ToolStripItemTextComparer())
        items.AddRange(skinItems)
    End Sub

    Private Sub OnAddSkin(ByVal sender As Object, ByVal e As EventArgs)
        ' Lets the user pick a downloaded skin, installs it into the Skins customisation folder
        ' and switches to it at once.
        Dim ofd As New OpenFileDialog
        Try
            ofd.Title = Localisation.GetTranslation("Main.msg.AddDoSk", "Select a skin .XML, .XMLC, or .ZIP file that you have downloaded...")
            ofd.Filter = "Skins|*.xml;*.xmlc;*.zip"
            ofd.Multiselect = False
            ' The dialog starts in the Downloads folder under the user profile.
            ofd.InitialDirectory = CStr(FolderLocation.BuildPath(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.UserProfile), "Downloads"))
            If ofd.ShowDialog(Me.Owner) <> DialogResult.Cancel Then
                ' An empty Url means nothing usable was installed, so no skin is selected.
                Dim installedSkinUrl As Url = Media.FileHelper.CopyFilesToCustomisationFolder("Skins", New Url(ofd.FileName), New String() {".xml", ".xmlc"})
                If Not installedSkinUrl.IsEmpty Then
                    ' The file is copied into the application data Skins folder, which the "\" tag
                    ' names (as AddSkinItems does for non-portable installs).
                    MusicBeeApplication.Commands.Invoke(ApplicationCommand.ViewSkinsSelect, "\" & installedSkinUrl.Filename)
                End If
            End If
        Finally
            ofd.Dispose()
        End Try
    End Sub

    Private NotInheritable Class ToolStripItemTextComparer
        Inherits Comparer(Of ToolStripItem)

        Public Overrides Function Compare(ByVal x As ToolStripItem, ByVal y As ToolStripItem) As Integer
            ' Orders by displayed text with ordinal, case-insensitive comparison, so doubled "&&"
            ' in names takes part in the ordering.
            Return String.Compare(x.Text, y.Text, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Class
