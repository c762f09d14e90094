' Supplies the menu entries for saving the current now-playing list and for loading an earlier
' one. Save As passes straight to the command router. The Load submenu is rebuilt from
' NowPlayingQueue's history names each time it opens. Picking an entry calls
' NowPlayingQueue.LoadHistory with either Nothing, for the original list, or the chosen saved
' name.
Option Strict On
Option Explicit On
Option Infer Off

Friend NotInheritable Class PlaylistMenu
    Public ReadOnly Separator As ToolStripSeparator = New ToolStripSeparator
    Public ReadOnly SaveAsItem As ScreenAwareMenuItem = New ScreenAwareMenuItem(Localiser.GetText("NP.menu.SaveAs", "Save As..."), New EventHandler(AddressOf SaveAsClicked))
    Public ReadOnly LoadItem As ScreenAwareMenuItem = New ScreenAwareMenuItem(Localiser.GetText("AP.btn.14E10C50", "Load"))
    Private ReadOnly originalListItem As ScreenAwareMenuItem = New ScreenAwareMenuItem(Localiser.GetText("NP.menu.ResOrList", "Original List"), New EventHandler(AddressOf OriginalListClicked))
    Private ReadOnly listSeparator As ToolStripSeparator = New ToolStripSeparator
    Private ReadOnly noSavedListsItem As ScreenAwareMenuItem = New ScreenAwareMenuItem(Localiser.GetText("NP.menu.NoSavList", "No saved lists"))

    Public Sub New()
        ' A placeholder entry gives Load a dropdown to open; the DropDownOpening handler clears it
        ' before the menu is shown.
        LoadItem.DropDownItems.Add(New ToolStripSeparator)
        ' The submenu is rebuilt on every opening, so lists saved since the last opening appear.
        ' The fixed items are created once and added again on each rebuild.
        AddHandler LoadItem.DropDownOpening, Sub(ByVal sender As Object, ByVal e As EventArgs)
                                                 Dim names As List(Of String) = NowPlayingQueue.GetHistoryNames()
                                                 LoadItem.DropDownItems.Clear()
                                                 If names.Count = 0 Then
                                                     LoadItem.DropDownItems.Add(noSavedListsItem)
                                                     Return
                                                 End If
                                                 LoadItem.DropDownItems.AddRange(New ToolStripItem() {originalListItem, listSeparator})
                                                 For Each name As String In names
                                                     ' The saved name is stored in Tag as well as the
                                                     ' caption, and SavedListClicked reads it back from
                                                     ' Tag.
                                                     LoadItem.DropDownItems.Add(New ScreenAwareMenuItem(name, New EventHandler(AddressOf SavedListClicked), name))
                                                 Next name
                                             End Sub
    End Sub

    Private Sub SaveAsClicked(ByVal sender As Object, ByVal e As EventArgs)
        Program.CommandRouter.SaveNowPlayingList()
    End Sub

    Private Sub OriginalListClicked(ByVal sender As Object, ByVal e As EventArgs)
        ' Nothing selects the original list rather than a saved name.
        NowPlayingQueue.LoadHistory(Nothing)
    End Sub

    Private Sub SavedListClicked(ByVal sender As Object, ByVal e As EventArgs)
        NowPlayingQueue.LoadHistory(CStr(CType(sender, ScreenAwareMenuItem).Tag))
    End Sub
End Class
