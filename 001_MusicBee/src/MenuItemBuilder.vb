''' <summary>
''' Builds a two-item menu, made of a header toggle and a separator, that is created on the first
''' call and reused afterwards. The toggle's hidden state is refreshed on each call from the
''' ArtworkPanel, the compact player form or StatusReporter, keyed by the tooltip's category.
''' Because the item is built only once, its constructor binding comes from the first owner seen.
''' </summary>
Friend NotInheritable Class MenuItemBuilder
    Private _headerItem As HeaderToggleMenuItem
    Private _separator As ToolStripSeparator

    Public Function BuildMenuItems(owner As Control, tip As TooltipControl) As ToolStripItem()
        Dim kind As ControlClassId = CType(tip.GetCategory(), ControlClassId)
        If _headerItem Is Nothing Then
            If TypeOf owner Is ArtworkPanel Then
                _headerItem = New HeaderToggleMenuItem(owner, tip)
            ElseIf owner IsNot Program.CompactPlayerForm Then
                _headerItem = New HeaderToggleMenuItem(tip)
            Else
                _headerItem = New HeaderToggleMenuItem(owner, tip)
            End If
            _separator = New ToolStripSeparator()
        End If
        If TypeOf owner Is ArtworkPanel Then
            _headerItem.SetHeaderHidden(DirectCast(owner, ArtworkPanel).IsHeaderHidden(CInt(kind)))
        ElseIf owner IsNot Program.CompactPlayerForm Then
            _headerItem.SetHeaderHidden(StatusReporter.IsHeaderHidden(kind))
        Else
            _headerItem.SetHeaderHidden(Program.CompactPlayerForm.IsHeaderHidden(CInt(kind)))
        End If
        Return New ToolStripItem() {_headerItem, _separator}
    End Function
End Class
