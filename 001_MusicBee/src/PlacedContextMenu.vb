''' <summary>
''' Keeps context menus on a fitting screen when several monitors exist, and tracks in shared fields
''' whether a menu is open and when one last closed. OnOpened and OnClosed set the shared IsOpen
''' flag and the UTC RecentlyClosed time; the per-instance openedHere flag lets Dispose clear IsOpen
''' only when this menu was the one opened. SetBoundsCore acts only when exactly the location is
''' being set and more than one screen exists. A top-level menu has x pulled left so its right edge
''' stays inside the primary screen or the owner form's working area, so xmax 1919 with width 300
''' turns x 1700 into 1619. A submenu instead flips its owning item's drop-down direction to Left
''' when it would pass the edge. Errors during placement are ignored, and the base call always runs.
''' </summary>
Friend Class PlacedContextMenu
    Inherits ContextMenuStrip

    Public PlaceOnPrimaryScreen As Boolean = False
    Public Shared IsOpen As Boolean = False
    Public Shared RecentlyClosed As Date
    Private openedHere As Boolean = False

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(container As System.ComponentModel.IContainer)
        MyBase.New(container)
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        If openedHere Then
            openedHere = False
            IsOpen = False
        End If
        MyBase.Dispose(disposing)
    End Sub
    Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, boundsWidth As Integer, boundsHeight As Integer, specified As BoundsSpecified)
        If specified = BoundsSpecified.Location AndAlso Screen.AllScreens.Length > 1 Then
            Try
                Dim xmax As Integer
                If Me.OwnerItem Is Nothing Then
                    If PlaceOnPrimaryScreen Then
                        xmax = Screen.PrimaryScreen.Bounds.Right - 1
                    Else
                        Dim ownerForm As Form = If(Program.GetActiveForm().OwnedForms.Length = 0, Nothing, TryCast(Control.FromHandle(FileServices.GetForegroundWindow()), Form))
                        If ownerForm Is Nothing Then ownerForm = Program.GetActiveForm()
                        xmax = Screen.GetWorkingArea(New Point(ownerForm.Bounds.Right - DisplayScale.ScaleTable(16), ownerForm.Bounds.Top + DisplayScale.ScaleTable(8))).Right - 1
                    End If
                    If x + boundsWidth > xmax Then x = xmax - boundsWidth
                Else
                    Dim item = DirectCast(Me.OwnerItem, ScreenAwareMenuItem)
                    If item.Owner Is Nothing Then
                        item.DropDownDirection = ToolStripDropDownDirection.Default
                    Else
                        Dim xmin = item.Owner.Bounds.Right - DisplayScale.ScaleTable(16)
                        Dim screenRight = If(PlaceOnPrimaryScreen, Screen.PrimaryScreen.Bounds, Screen.GetWorkingArea(New Point(xmin, y))).Right - 1
                        If xmin + boundsWidth > screenRight Then
                            item.DropDownDirection = ToolStripDropDownDirection.Left
                        Else
                            item.DropDownDirection = ToolStripDropDownDirection.Default
                        End If
                    End If
                End If
            Catch
            End Try
        End If
        MyBase.SetBoundsCore(x, y, boundsWidth, boundsHeight, specified)
    End Sub
    Protected Overrides Sub OnOpened(e As System.EventArgs)
        IsOpen = True
        openedHere = True
        MyBase.OnOpened(e)
    End Sub
    Protected Overrides Sub OnClosed(e As System.Windows.Forms.ToolStripDropDownClosedEventArgs)
        IsOpen = False
        openedHere = False
        RecentlyClosed = System.DateTime.UtcNow
        MyBase.OnClosed(e)
    End Sub
End Class
