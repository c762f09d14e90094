' One shared borderless popup that shows a drag image and follows the mouse along one axis.
' StartDrag creates the instance on first use and reuses it. Start stores the handlers, places the
' window over the given parent point and captures the mouse. Each mouse move asks the move handler
' whether the shift is allowed and moves the window only when it agrees. Mouse up or deactivation
' of the owner form ends the drag and calls the ended handler.
Imports System
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing

Namespace Controls

  Friend NotInheritable Class DragCursor
    Inherits PopupContainer

    Private parentControl As Control
    Private moveHandler As DragMoveHandler
    Private endedHandler As DragEndedHandler
    Private dragOrientation As Orientation
    Private lastMousePos As Point
    Private visibleBounds As Rectangle
    Private cursorImage As Win32.GdiBitmap

    Private Sub New()
      MyBase.New(False)
    End Sub

    Public Shared Sub StartDrag(ByVal parent As Control, ByVal pt As Point, ByVal opacity As Double, ByVal dragOrientation As Orientation, ByVal dragImage As Win32.GdiBitmap, ByVal dragMoveHandler As DragMoveHandler, ByVal dragEndedHandler As DragEndedHandler)
      If dragPanel Is Nothing Then dragPanel = New DragCursor
      dragPanel.Start(parent, pt, opacity, dragOrientation, dragImage, dragMoveHandler, dragEndedHandler)
    End Sub

    Private Sub Start(ByVal parent As Control, ByVal pt As Point, ByVal opacity As Double, ByVal dragOrientation As Orientation, ByVal dragImage As Win32.GdiBitmap, ByVal dragMoveHandler As DragMoveHandler, ByVal dragEndedHandler As DragEndedHandler)
      Dim ownerForm As System.Windows.Forms.Form = parent.FindForm
      ' Any drag still running ends first as not completed, so its ended handler runs before new
      ' handlers replace it.
      Me.Hide(False)

      ' Without an owner form in the foreground no drag starts, and neither handler is called.
      If ownerForm IsNot Nothing AndAlso Win32.IsForegroundWindow(ownerForm) Then
        AddHandler ownerForm.Deactivate, AddressOf owner_Deactivate
        Me.parentControl = parent
        Me.cursorImage = dragImage
        Me.moveHandler = dragMoveHandler
        Me.endedHandler = dragEndedHandler
        Me.dragOrientation = dragOrientation
        ' Screen position; move deltas are measured from it.
        Me.lastMousePos = Control.MousePosition

        Dim newBounds As New Rectangle(parent.PointToScreen(pt), dragImage.Size)

        ' Region and bounds are rebuilt only when they change. Hide resets visibleBounds to Empty,
        ' so the next drag always rebuilds them.
        If newBounds <> Me.visibleBounds Then
          Me.visibleBounds = newBounds
          If Me.Region IsNot Nothing Then Me.Region.Dispose()
          Me.Region = New Region(New Rectangle(0, 0, Me.visibleBounds.Width, Me.visibleBounds.Height))
          Me.Bounds = Me.visibleBounds
        End If

        Me.Opacity = opacity
        MyBase.Show(ownerForm)
        Me.Capture = True
      End If

    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
      Dim mousePos As Point = Control.MousePosition
      If Me.Capture Then
        ' The handler gets the image rectangle in parent client coordinates and the signed delta
        ' on the drag axis; e.g. horizontal, last X 100, now 108, delta 8. If it returns False,
        ' lastMousePos stays, so the next delta counts from the last accepted position.
        If moveHandler.Invoke(New Rectangle(parentControl.PointToClient(Me.Location), Me.visibleBounds.Size), If(dragOrientation = Windows.Forms.Orientation.Horizontal, mousePos.X - lastMousePos.X, mousePos.Y - lastMousePos.Y)) Then
          If Me.dragOrientation = Windows.Forms.Orientation.Horizontal Then
            If mousePos.X <> lastMousePos.X Then Me.Left += (mousePos.X - lastMousePos.X)
          ElseIf mousePos.Y <> lastMousePos.Y Then
            Me.Top += (mousePos.Y - lastMousePos.Y)
          End If
          lastMousePos = mousePos
        End If
      End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
      ' The drag counts as completed only if capture was still held at release.
      Hide(Me.Capture)
    End Sub

    Private Sub owner_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs)
      Hide(False)
    End Sub

    Private Sub Hide(ByVal normalCompletion As Boolean)
      Me.Capture = False

      ' Owner is set by Show and cleared here, so a second Hide does nothing and the ended handler
      ' runs once per drag.
      If Me.Owner IsNot Nothing Then
        RemoveHandler Owner.Deactivate, AddressOf owner_Deactivate
        Me.Owner = Nothing
        Me.Visible = False
        Me.visibleBounds = Rectangle.Empty
        Me.moveHandler = Nothing
        Me.endedHandler.Invoke(normalCompletion)
        Me.endedHandler = Nothing
      End If

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
      cursorImage.Render(e.Graphics, New Point(0, 0))
    End Sub

    Private Shared dragPanel As DragCursor

  End Class

End Namespace
