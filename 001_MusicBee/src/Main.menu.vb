''' <summary>
''' The List menu. The constructor creates localised items, most of them CommandMenuItem entries
''' bound to an ApplicationCommand, and adds them in one AddRange call whose order is the menu
''' order. The items kept as read-only fields can be reached through the menu object. Clear List
''' Before Selected, Refresh Now and the separator before Refresh Now start hidden.
''' </summary>
Friend NotInheritable Class ListMenu
    Inherits ScreenAwareMenuItem
    Public ReadOnly UndoChangesItem As ScreenAwareMenuItem
    Public ReadOnly SeparatorAfterUndo As ToolStripSeparator
    Public ReadOnly ClearListItem As ScreenAwareMenuItem
    Public ReadOnly ClearBeforeSelectedItem As ScreenAwareMenuItem
    Public ReadOnly CropToSelectedItem As ScreenAwareMenuItem
    Public ReadOnly RemoveDuplicatesItem As CommandMenuItem
    Public ReadOnly RemoveDeadLinksItem As CommandMenuItem
    Public ReadOnly ShuffleListItem As ScreenAwareMenuItem
    Public ReadOnly RestoreOrderItem As ScreenAwareMenuItem
    Public ReadOnly UpdatePlayOrderItem As ScreenAwareMenuItem
    ''' <summary>
    ''' Created by the field initializer before the constructor body runs, so the body can hide it
    ''' and place it in the list.
    ''' </summary>
    Public ReadOnly HiddenSeparator As New ToolStripSeparator()
    Public ReadOnly RefreshNowItem As ToolStripMenuItem
    Public Sub New()
        MyBase.New(Localiser.GetText("Main.menu.List", "List"))

        Me.UndoChangesItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.UnCh", "Undo Changes"))
        ' Undo Changes is not bound to a command; its submenu is filled by
        ' PlaylistCommands.PopulateFolderMenu each time it opens.
        AddHandler Me.UndoChangesItem.DropDownOpening, AddressOf PlaylistCommands.PopulateFolderMenu
        Me.SeparatorAfterUndo = New ToolStripSeparator()

        Me.ClearListItem = New CommandMenuItem(Localiser.GetText("Main.menu.ClLi", "Clear List"), ApplicationCommand.PlaylistClear)

        Dim newClearListBeforeSelected As New CommandMenuItem(Localiser.GetText("Main.menu.CLBS", "Clear List Before Selected"), ApplicationCommand.NowPlayingListClearBefore)
        ' Starts hidden; it stays in the item list and shows only if Visible is later set.
        newClearListBeforeSelected.Visible = False
        Me.ClearBeforeSelectedItem = newClearListBeforeSelected
        Me.CropToSelectedItem = New CommandMenuItem(Localiser.GetText("Main.menu.CropSel", "Crop to Selected Files"), ApplicationCommand.EditCropSelectedFiles)
        Me.RemoveDuplicatesItem = New CommandMenuItem(Localiser.GetText("Main.menu.ToRemDup", "Remove Duplicates"), ApplicationCommand.ToolsRemoveDuplicates)
        Me.RemoveDeadLinksItem = New CommandMenuItem(Localiser.GetText("Main.menu.RemDeaLin", "Remove Dead Links"), ApplicationCommand.ToolsRemoveDeadLinks)

        Me.HiddenSeparator.Visible = False
        Dim newRefreshNow As New CommandMenuItem(Localiser.GetText("AP.btn.BDBD1E0E", "Refresh Now"), ApplicationCommand.GeneralRefreshSmartPlaylist)
        ' Hidden along with HiddenSeparator, so the last group of the menu is not visible at
        ' first.
        newRefreshNow.Visible = False
        Me.RefreshNowItem = newRefreshNow
        Me.ShuffleListItem = New CommandMenuItem(Localiser.GetText("Main.menu.ShLi", "Shuffle List"), ApplicationCommand.PlaylistShuffle)
        Me.RestoreOrderItem = New CommandMenuItem(Localiser.GetText("Main.menu.ReNaOr", "Restore Manual Order"), ApplicationCommand.PlaylistRestoreOrder)
        Me.UpdatePlayOrderItem = New CommandMenuItem(Localiser.GetText("Main.menu.UpPlOr", "Update Play Order"), ApplicationCommand.PlaylistUpdateOrder)

        ' Named and unnamed separators split the menu into groups: undo, duplicate and dead-link
        ' removal, clearing and cropping, ordering, and then the hidden Refresh Now. Two of the
        ' separators are unnamed.
        Me.DropDownItems.AddRange(New ToolStripItem() {Me.UndoChangesItem, Me.SeparatorAfterUndo, Me.RemoveDuplicatesItem, Me.RemoveDeadLinksItem, New ToolStripSeparator(), Me.ClearListItem, Me.ClearBeforeSelectedItem,
                                                       Me.CropToSelectedItem, New ToolStripSeparator(), Me.ShuffleListItem, Me.RestoreOrderItem, Me.UpdatePlayOrderItem, Me.HiddenSeparator, Me.RefreshNowItem})

    End Sub
End Class
