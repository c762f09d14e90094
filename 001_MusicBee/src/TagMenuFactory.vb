' Builds the tag-choice menus and keeps their check marks in step with a current sort tag.
' BuildTagMenuItems returns the sorted album tags, an optional Other Tags submenu, then Custom
' Tags and Virtual Tags submenus, each leaf carrying its TagCode and the shared click handler.
' UpdateCheckStates relies on that layout by treating the last three entries as possible submenus
' and marking a parent Indeterminate when one of its children matches. CreateSortItem labels a
' single tag with its sort direction.
Imports MusicBee.Media

Friend NotInheritable Class TagMenuFactory
#Region "Tag Menu"
    Public Shared Function BuildTagMenuItems(ByVal includeAlbumTags As TagCode(), ByVal includeOtherTags As TagCode(), ByVal handler As EventHandler) As ScreenAwareMenuItem()
        ' includeAlbumTags must not be Nothing, since the List constructor throws on a null
        ' collection.
        Dim includeAlbum As New List(Of TagCode)(includeAlbumTags)
        Dim includeOther As New List(Of TagCode)
        If includeOtherTags IsNot Nothing Then
            includeOther.AddRange(includeOtherTags)
            ' The four sort-name tags join the other-tags list only when that list is supplied.
            includeOther.AddRange(New TagCode() {TagCode.SortArtist, TagCode.SortAlbumArtist, TagCode.SortAlbum, TagCode.SortComposer})
        End If
        includeAlbum.Sort(New TagCodeComparer)
        Dim includeAlbumCount As Integer = includeAlbum.Count
        ' Two extra entries with other tags, one without, for the submenus after the album tags.
        Dim localCount As Integer = includeAlbumCount + If(includeOtherTags Is Nothing, 1, 2)
        ' VB takes localCount as the upper bound, giving localCount + 1 slots; 5 album tags plus
        ' other tags gives items(7), eight entries, with indices 5, 6 and 7 for Other, Custom and
        ' Virtual, so no slot is left empty.
        Dim items(localCount) As ScreenAwareMenuItem
        For i As Integer = 0 To includeAlbumCount - 1
            Dim tc As TagCode = includeAlbum(i)
            items(i) = New ScreenAwareMenuItem(TagCache.GetTagName(tc), handler, tc)
        Next
        If includeOtherTags IsNot Nothing Then
            Dim menuOther As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.OtFi", "Other Tags"), Nothing, TagCode.None)
            includeOther.Sort(New TagCodeComparer)
            For i As Integer = 0 To includeOther.Count - 1
                Dim tc As TagCode = includeOther(i)
                menuOther.DropDownItems.Add(New ScreenAwareMenuItem(TagCache.GetTagName(tc), handler, tc))
            Next
            ' Other takes the first slot after the album tags; the counter is then bumped so
            ' Custom and Virtual shift one place along.
            items(includeAlbumCount) = menuOther
            includeAlbumCount += 1
        End If
        Dim menuCustTags As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.CustTags", "Custom Tags"))
        Dim listCustomTags As New List(Of ScreenAwareMenuItem)
        ' Twenty fixed slot indices are read, each passed to glz to get its TagCode.
        For i As Integer = 0 To 19
            Dim tc As TagCode = TagReader.MediaCatalog.CustomTags.glz(i)
            listCustomTags.Add(New ScreenAwareMenuItem(TagCache.GetTagName(tc), handler, tc))
        Next
        ' Sorting by TextComparer after creation orders the submenu by that comparer rather than
        ' by slot index.
        listCustomTags.Sort(New TextComparer)
        menuCustTags.DropDownItems.AddRange(listCustomTags.ToArray)
        items(includeAlbumCount) = menuCustTags
        Dim subMenuVirtTags As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.VirtTags", "Virtual Tags"))
        Dim listVirtTags As New List(Of ScreenAwareMenuItem)
        ' Fifty fixed slot indices are read through gkk, then sorted the same way.
        For i As Integer = 0 To 49
            Dim tc As TagCode = TagReader.MediaCatalog.TagRegistry.gkk(i)
            listVirtTags.Add(New ScreenAwareMenuItem(TagCache.GetTagName(tc), handler, tc))
        Next
        listVirtTags.Sort(New TextComparer)
        subMenuVirtTags.DropDownItems.AddRange(listVirtTags.ToArray)
        items(includeAlbumCount + 1) = subMenuVirtTags
        Return items
    End Function
#End Region

#Region "Sort Menu"
    Public Shared Function CreateSortItem(ByVal tag As TagCode, ByVal order As SortOrder, ByVal handler As EventHandler) _
        As ScreenAwareMenuItem
        ' Any order other than Descending gets the ascending text; with default texts, Artist
        ' descending reads "Artist (Desc)". The TagCode is stored so UpdateCheckStates can compare
        ' it.
        Return New ScreenAwareMenuItem(TagCache.GetTagName(tag) & " (" &
                                    If(order = SortOrder.Descending, Localiser.GetText("Sort.msg.Desc1", "Desc"),
                                       Localiser.GetText("Sort.msg.Asc1", "Asc")) & ")", handler, tag)
    End Function

    Public Shared Sub UpdateCheckStates(ByVal menuItems As IList(Of ScreenAwareMenuItem), ByVal curSortTag As TagCode)
        ' The range includes index Count - 3, so a plain item there, the last album tag when no
        ' Other menu was built, still gets its check state.
        For i As Integer = 0 To menuItems.Count - 3
            menuItems(i).CheckState = If(DirectCast(menuItems(i).Tag, TagCode) = curSortTag, CheckState.Checked, CheckState.Unchecked)
        Next
        ' That entry is treated as a submenu only if it has children; its own check from the loop
        ' is then replaced by the submenu state. menuItems needs at least three entries.
        Dim parent As ScreenAwareMenuItem = menuItems(menuItems.Count - 3)
        If parent.HasDropDownItems Then
            parent.CheckState = CheckState.Unchecked
            For i As Integer = 0 To parent.DropDownItems.Count - 1
                Dim isChecked As Boolean = DirectCast(parent.DropDownItems(i).Tag, TagCode) = curSortTag
                ' The parent is reset first, so a stale Indeterminate mark clears when none of its
                ' children match.
                If isChecked Then parent.CheckState = CheckState.Indeterminate
                DirectCast(parent.DropDownItems(i), ScreenAwareMenuItem).Checked = isChecked
            Next
        End If

        ' The second-last entry is always treated as a submenu; with no children it just ends up
        ' unchecked.
        Dim parentOther As ScreenAwareMenuItem = menuItems(menuItems.Count - 2)
        parentOther.CheckState = CheckState.Unchecked
        For i As Integer = 0 To parentOther.DropDownItems.Count - 1
            Dim isChecked As Boolean = DirectCast(parentOther.DropDownItems(i).Tag, TagCode) = curSortTag
            If isChecked Then parentOther.CheckState = CheckState.Indeterminate
            DirectCast(parentOther.DropDownItems(i), ScreenAwareMenuItem).Checked = isChecked
        Next

        ' The last entry gets the same treatment, leaving each submenu Indeterminate only when it
        ' holds the current sort tag.
        Dim parentVirt As ScreenAwareMenuItem = menuItems(menuItems.Count - 1)
        parentVirt.CheckState = CheckState.Unchecked
        For i As Integer = 0 To parentVirt.DropDownItems.Count - 1
            Dim isChecked As Boolean = DirectCast(parentVirt.DropDownItems(i).Tag, TagCode) = curSortTag
            If isChecked Then parentVirt.CheckState = CheckState.Indeterminate
            DirectCast(parentVirt.DropDownItems(i), ScreenAwareMenuItem).Checked = isChecked
        Next
    End Sub
#End Region
End Class
