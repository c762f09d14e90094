''' <summary>
''' Context menu that, when only its location is being set on a system with more than one screen,
''' chooses which way its owner menu item drops down. It measures from the owning strip's right edge
''' less a scaled 16 pixels. If the menu's width would pass the right edge of that screen's working
''' area, it opens leftward; otherwise it uses the default direction. Errors, such as an owner item
''' that is not a ScreenAwareMenuItem, are ignored, and the base bounds are applied afterwards in
''' every case.
''' </summary>
Friend NotInheritable Class MultiScreenContextMenu
    Inherits ContextMenuStrip
    Protected Overrides Sub SetBoundsCore(
                          x As Integer,
                          y As Integer,
                          width As Integer,
                          height As Integer,
                          specified As BoundsSpecified)

        If specified = BoundsSpecified.Location AndAlso Screen.AllScreens.Length > 1 AndAlso Me.OwnerItem IsNot Nothing Then
            Try
                Dim item As ScreenAwareMenuItem = DirectCast(OwnerItem, ScreenAwareMenuItem)
                If item.Owner Is Nothing Then
                    item.DropDownDirection = System.Windows.Forms.ToolStripDropDownDirection.Default
                Else
                    Dim l As Integer = item.Owner.Bounds.Right - DisplayScale.ScaleTable(16)
                    Dim r As Integer = Screen.GetWorkingArea(New Point(l, y)).Right - 1
                    If l + width > r Then
                        item.DropDownDirection = System.Windows.Forms.ToolStripDropDownDirection.Left
                    Else
                        item.DropDownDirection = System.Windows.Forms.ToolStripDropDownDirection.Default
                    End If
                End If
            Catch
            End Try
        End If
        MyBase.SetBoundsCore(x, y, width, height, specified)
    End Sub
End Class
