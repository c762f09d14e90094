''' <summary>
''' A panel without a window of its own. It owns a set of elements (VirtualPanelControl) placed
''' inside a parent control, paints them onto the parent and passes the parent's mouse events on
''' to the element under the mouse. Element bounds are in the parent's coordinates.
''' </summary>
Friend MustInherit Class VirtualPanel

    ''' <summary>
    ''' Mouse event on one element of the panel.
    ''' </summary>
    Friend Class ControlMouseEventArgs
        Inherits MouseEventArgs

        Public ReadOnly Control As VirtualPanelControl

        Public Sub New(ByVal control As VirtualPanelControl, ByVal e As MouseEventArgs)
            MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)
            Me.Control = control
        End Sub
    End Class

    Protected parent As Control
    Protected ReadOnly classId As ControlClassId
    Protected controls() As VirtualPanelControl = New VirtualPanelControl() {}
    ''' <summary>
    ''' The panel's background, in panel coordinates: every element's FillBrush painted at its
    ''' place. Rebuilt by RefitControls.
    ''' </summary>
    Protected ReadOnly background As New Win32.GdiBuffer

    Public Bounds As Rectangle
    Public Visible As Boolean = True

    Private mouseOverControl As VirtualPanelControl = Nothing
    Private mouseDownControl As VirtualPanelControl = Nothing

    Public Sub New(Optional ByVal parent As Control = Nothing,
                   Optional ByVal type As ControlClassId = ControlClassId.Control)
        Me.parent = parent
        Me.classId = type
    End Sub

    Public Overridable Sub Dispose()
        background.Dispose()
    End Sub

    Public Overridable Sub SetParent(ByVal parent As Control)
        Me.parent = parent
    End Sub

    ''' <summary>
    ''' Sets the panel's place in the parent and refits the elements.
    ''' </summary>
    Public Sub SetBounds(ByVal bounds As Rectangle)
        Me.Bounds = bounds
        RefitControls()
    End Sub

    ''' <summary>
    ''' Rebuilds the background from the elements' fill brushes and repaints the panel.
    ''' </summary>
    Protected Overridable Sub RefitControls()
        background.SetImage(Sub(g As Graphics)
                                For Each control As VirtualPanelControl In controls
                                    If control.Visible AndAlso control.FillBrush IsNot Nothing Then
                                        g.FillRectangle(control.FillBrush, GetAdjustedBounds(control.Bounds))
                                    End If
                                Next
                            End Sub, New Rectangle(0, 0, Math.Max(1, Bounds.Width), Math.Max(1, Bounds.Height)))
        If parent IsNot Nothing Then parent.Invalidate(Bounds)
    End Sub

    ''' <summary>
    ''' Turns bounds in the parent's coordinates into bounds in the panel's coordinates.
    ''' </summary>
    Protected Function GetAdjustedBounds(ByVal bounds As Rectangle) As Rectangle
        bounds.Offset(-Me.Bounds.X, -Me.Bounds.Y)
        Return bounds
    End Function

    ''' <summary>
    ''' Called by the parent's paint: the background, then each visible element's image (the
    ''' hover image while the mouse is over an enabled element, the last image when disabled),
    ''' then OnDrawControl for what the element draws itself.
    ''' </summary>
    Public Overridable Sub OnPaint(ByVal e As PaintEventArgs)
        If Not Visible OrElse Not Bounds.IntersectsWith(e.ClipRectangle) Then Exit Sub
        background.Render(e.Graphics, Bounds.Location, New Rectangle(Point.Empty, Bounds.Size))
        For Each control As VirtualPanelControl In controls
            If Not control.Visible OrElse Not control.Bounds.IntersectsWith(e.ClipRectangle) Then Continue For
            Dim images As Bitmap() = control.SourceImages
            If images IsNot Nothing AndAlso images.Length > 0 Then
                Dim index As Integer = 0
                If Not control.Enabled Then
                    index = images.Length - 1
                ElseIf control Is mouseOverControl AndAlso images.Length > 1 AndAlso Not control.Decoration Then
                    index = 1
                End If
                If images(index) IsNot Nothing Then e.Graphics.DrawImage(images(index), control.Bounds)
            End If
            OnDrawControl(e, control)
        Next
    End Sub

    Protected Overridable Sub OnDrawControl(ByVal e As PaintEventArgs, ByVal control As VirtualPanelControl)
    End Sub

    ''' <summary>
    ''' The element under the point that takes the mouse: visible and enabled.
    ''' </summary>
    Protected Function GetControlAt(ByVal location As Point) As VirtualPanelControl
        For Each control As VirtualPanelControl In controls
            If control.Visible AndAlso control.Enabled AndAlso control.Bounds.Contains(location) Then Return control
        Next
        Return Nothing
    End Function

    Public Overridable Sub OnMouseMove(ByVal e As MouseEventArgs)
        Dim control As VirtualPanelControl = If(mouseDownControl, GetControlAt(e.Location))
        If control IsNot mouseOverControl Then
            ' The hover image follows the mouse, so both elements are repainted.
            If parent IsNot Nothing Then
                If mouseOverControl IsNot Nothing Then parent.Invalidate(mouseOverControl.Bounds)
                If control IsNot Nothing Then parent.Invalidate(control.Bounds)
            End If
            mouseOverControl = control
        End If
        If control IsNot Nothing Then OnControlMouseMove(New ControlMouseEventArgs(control, e))
    End Sub

    Public Overridable Sub OnMouseDown(ByVal e As MouseEventArgs)
        mouseDownControl = GetControlAt(e.Location)
        If mouseDownControl IsNot Nothing Then OnControlMouseDown(New ControlMouseEventArgs(mouseDownControl, e))
    End Sub

    Public Overridable Sub OnMouseUp(ByVal e As MouseEventArgs)
        ' The release goes to the element that took the press, wherever the mouse is now.
        Dim control As VirtualPanelControl = mouseDownControl
        mouseDownControl = Nothing
        If control IsNot Nothing Then OnControlMouseUp(New ControlMouseEventArgs(control, e))
    End Sub

    Public Overridable Sub OnMouseLeave(ByVal e As EventArgs)
        If mouseOverControl IsNot Nothing Then
            If parent IsNot Nothing Then parent.Invalidate(mouseOverControl.Bounds)
            mouseOverControl = Nothing
        End If
    End Sub

    ''' <summary>
    ''' No element takes the wheel unless a subclass says so.
    ''' </summary>
    Public Overridable Sub OnMouseWheel(ByVal e As MouseEventArgs)
    End Sub

    Protected Overridable Sub OnControlMouseMove(ByVal e As ControlMouseEventArgs)
    End Sub

    Protected Overridable Sub OnControlMouseDown(ByVal e As ControlMouseEventArgs)
    End Sub

    Protected Overridable Sub OnControlMouseUp(ByVal e As ControlMouseEventArgs)
    End Sub

End Class

''' <summary>
''' One element of a VirtualPanel: a button, a slider, a text or a picture area.
''' </summary>
Friend Class VirtualPanelControl
    Public Id As Integer
    Public Bounds As Rectangle
    Public Visible As Boolean = True
    Public Enabled As Boolean = True
    ''' <summary>
    ''' A decoration draws its own hover state (a slider's button): the panel shows no hover
    ''' image for it.
    ''' </summary>
    Public Decoration As Boolean = False
    Public FillBrush As Brush
    ''' <summary>
    ''' Default image, then hover image; the last one is shown while disabled.
    ''' </summary>
    Public SourceImages As Bitmap()

    Public ReadOnly Property Left As Integer
        Get
            Return Bounds.Left
        End Get
    End Property

    Public ReadOnly Property Top As Integer
        Get
            Return Bounds.Top
        End Get
    End Property

    Public ReadOnly Property Width As Integer
        Get
            Return Bounds.Width
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return Bounds.Height
        End Get
    End Property

    Public ReadOnly Property Location As Point
        Get
            Return Bounds.Location
        End Get
    End Property

    Public ReadOnly Property Size As Size
        Get
            Return Bounds.Size
        End Get
    End Property
End Class
