' A translucent dotted guide line shown while a splitter is dragged; one shared instance at a
' time. ShowCursor picks the orientation from the longer side of the bounds, centres the guide on
' the cursor and shows it over the parent form. The constructor grabs capture and installs the
' guide as an application message filter. The filter moves the guide on mouse moves and reports
' the drag distance on button release, or zero on Escape, to the completion handler with the
' caller's context. It then disposes the guide, which clears Active and removes the filter.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Controls

  Friend NotInheritable Class Splitter
    Inherits PopupContainer
    Implements IMessageFilter

    Private Shared guideLine As Splitter
    Public Shared Active As Boolean = False

    Private splitOrientation As Orientation
    Private offset, minIncrement As Int32
    Private completionHandler As SplitterCompletionHandler
    Private context As Object

    Public Shared ReadOnly CursorMargin As Int32 = Display.DpiScaledPx(6) \ 2
    Public Shared ReadOnly CursorWidth As Int32 = Display.DpiScaledPx(2) + 1

    Public Shared Sub ShowCursor(ByVal parent As Form, ByVal bounds As Rectangle, ByVal offset As Int32, ByVal minIncrement As Int32, ByVal bg As Color, ByVal completionHandler As SplitterCompletionHandler, ByVal context As Object)
      splitterDragStartPos = Control.MousePosition
      Dim newOrientation As Orientation
      ' Wider than tall means a horizontal bar that moves vertically. Offset grows by half the
      ' thickness so the guide's centre sits under the cursor; e.g. height 6 and offset 0 give
      ' offset 3, and the guide starts 3 px higher.
      If bounds.Width > bounds.Height Then
        offset += bounds.Height \ 2
        bounds.Y -= offset
        newOrientation = Orientation.Horizontal
      Else
        offset += bounds.Width \ 2
        bounds.X -= offset
        newOrientation = Orientation.Vertical
      End If
      guideLine = New Splitter(bounds, bg)
      guideLine.splitOrientation = newOrientation
      guideLine.offset = offset
      guideLine.minIncrement = minIncrement
      guideLine.completionHandler = completionHandler
      guideLine.context = context
      guideLine.Show(parent)
      Active = True
    End Sub

    Private Sub New(ByVal bounds As Rectangle, ByVal bg As Color)
      MyBase.New(False)

      Me.SetStyle(ControlStyles.Opaque, False)
      Me.SuspendLayout()
      Me.Bounds = bounds
      Me.BackColor = bg
      Me.Opacity = 0.6
      Me.Region = New Region(New Rectangle(0, 0, bounds.Width, bounds.Height))
      Me.ResumeLayout()

      ' Capture and the message filter stay in place until the guide is disposed after release or
      ' Escape.
      Me.Capture = True
      System.Windows.Forms.Application.AddMessageFilter(Me)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Active = False
      System.Windows.Forms.Application.RemoveMessageFilter(Me)
      Me.Region.Dispose()
      MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
      ' Black background, then each row or column is dotted in BackColor with the dash offset
      ' alternating between 1 and 0, so neighbouring lines' dots are staggered.
      e.Graphics.Clear(Color.Black)
      Using dotPen As Pen = New Pen(Me.BackColor)
        dotPen.DashStyle = DashStyle.Dot
        If Me.splitOrientation = Orientation.Horizontal Then
          For i As Int32 = 0 To Me.Height - 1
            dotPen.DashOffset = (i + 1) Mod 2
            e.Graphics.DrawLine(dotPen, 0, i, Me.Width, i)
          Next
        Else
          For i As Int32 = 0 To Me.Width - 1
            dotPen.DashOffset = (i + 1) Mod 2
            e.Graphics.DrawLine(dotPen, i, 0, i, Me.Height)
          Next
        End If
      End Using
    End Sub

    Private Shared splitterDragStartPos As Point

    Private Function IMessageFilter_PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage

      If m.Msg = Win32.WM_MOUSEMOVE Then
        If Me.splitOrientation = Orientation.Horizontal Then
          ' Horizontal guides move only in whole multiples of minIncrement, which must not be
          ' zero; e.g. step 4 and delta 10 move 8, delta 3 does not move. Vertical guides follow
          ' the cursor exactly.
          Dim delta As Int32 = (Control.MousePosition.Y - Me.offset) - Me.Top
          If Math.Abs(delta) >= minIncrement Then
            delta = (delta \ minIncrement) * minIncrement
            Me.Top += delta
          End If
        Else
          Me.Left = Control.MousePosition.X - Me.offset
        End If
        ' Returning True swallows the message, so other controls see no mouse moves during the
        ' drag.
        Return True
      ElseIf m.Msg = Win32.WM_LBUTTONUP Then
        Me.Capture = False
        Try
          If Me.splitOrientation = Orientation.Horizontal Then
            ' Distance is measured from the cursor at ShowCursor, not from the guide, and
            ' truncated toward zero to a multiple of minIncrement; e.g. -9 with step 4 gives -8.
            Dim delta As Int32 = ((Control.MousePosition.Y - splitterDragStartPos.Y) \ minIncrement) * minIncrement
            completionHandler.Invoke(delta, context)
          Else
            completionHandler.Invoke(Control.MousePosition.X - splitterDragStartPos.X, context)
          End If
        Catch ex As Exception
        End Try
        MyBase.Dispose()
        Splitter.guideLine = Nothing
        Return True
      ElseIf m.Msg = Win32.WM_KEYDOWN AndAlso ((Control.ModifierKeys Or (m.WParam.ToInt32() And 65535)) = Keys.Escape) Then
        Me.Capture = False
        Try
          completionHandler.Invoke(0, context)
        Catch ex As Exception
        End Try
        MyBase.Dispose()
        Splitter.guideLine = Nothing
        Return True
      End If

      Return False
    End Function

  End Class

End Namespace
