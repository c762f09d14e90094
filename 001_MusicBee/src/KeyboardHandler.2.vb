Partial Friend NotInheritable Class KeyboardHandler

    Private Shared Sub InvokeCommand(command As ApplicationCommand, ByRef handled As Boolean)
        ' The keys come through a message filter, outside the window procedure that hands a
        ' menu item's failure to the thread exception handler: a failure is handed on here.
        Try
            MusicBeeApplication.Commands.Invoke(command)
        Catch ex As Exception
            Application.OnThreadException(ex)
        End Try
        handled = True
    End Sub

    ''' <summary>
    ''' Shows the bound key beside each command item of the menu and its submenus. Items with a
    ''' Tag show none.
    ''' </summary>
    Public Shared Sub SetMenuKeys(items As ToolStripItemCollection)
        For Each item As ToolStripItem In items
            Dim commandItem As ToolStripCommandItem = TryCast(item, ToolStripCommandItem)
            If commandItem IsNot Nothing Then
                Dim key As Keys = If(commandItem.Tag Is Nothing, GetKey(commandItem.Command), Keys.None)
                commandItem.ShortcutKeyDisplayString = If(key = Keys.None, Nothing, KeyCommandPair.KeyLabel(key))
            End If
            Dim dropDownItem As ToolStripDropDownItem = TryCast(item, ToolStripDropDownItem)
            If dropDownItem IsNot Nothing AndAlso dropDownItem.HasDropDownItems Then SetMenuKeys(dropDownItem.DropDownItems)
        Next
    End Sub

End Class
