' A panel whose header row folds the panel down to a single font-height strip, moving the sibling
' controls below it by the hidden height. It can also show or hide nested child controls marked as
' advanced. The header draws an expand or collapse image, bold title text and a rule line. The
' shared constructor computes the vertical positions of the image and line once for the default
' font. Clicks inside the header strip toggle the Collapsed property, which does the resizing and
' moving.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.ComponentModel

Namespace Controls
  Friend Class CollapsableDesignerPanel
    Inherits DesignerPanel

    Public HeaderText As String = "hello there"

    Shared Sub New()
      Dim midAndBase() As Int32 = Display.GetFontMidAndBase(Fonts.Default)
      Dim topAndBase() As Int32 = Display.GetFontTopAndBase(Fonts.Default)
      ' Midpoint of the two values returned for the default font, with the +1 rounding up before
      ' integer division; e.g. 5 and 10 give 5 + 6 \ 2 = 8.
      lineY = midAndBase(0) + (midAndBase(1) - midAndBase(0) + 1) \ 2
      ' Centres the image in the font's top-to-base span. The expand image's height is used for
      ' both images.
      imageY = topAndBase(0) + (topAndBase(1) - topAndBase(0) - ImageGallery.NavigatorFolderExpand.Height) \ 2
    End Sub

    Public Overrides Sub Initialise()
      MyBase.Initialise()
      ' Runs after base initialisation, so the 0.3 variant is derived from the theme colours
      ' already applied; Foreground2 is used for the header rule line.
      Me.Colors.Default.ForeColor2 = Me.Colors.Default(0.3)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
      ' The rule line runs from 20 scaled pixels in to 10 scaled pixels short of the right edge;
      ' the image and title are drawn after it.
      Me.Colors.Default.DrawLine(e.Graphics, ColorComponent.Foreground2, Display.DpiScaledPx(20), lineY, Me.Width - Display.DpiScaledPx(10), lineY)
      e.Graphics.DrawImage(If(Me.isCollapsed, ImageGallery.NavigatorFolderExpand, ImageGallery.NavigatorFolderCollapse), New Point(Display.DpiScaledPx(2), imageY))
      ' The title starts after a 2 px margin, the image width and a 5 px gap.
      Dim textX As Int32 = Display.DpiScaledPx(2) + ImageGallery.NavigatorFolderExpand.Width + Display.DpiScaledPx(5)
      ' The text box is one default font height tall, the same as the collapsed height, so the
      ' title stays visible when collapsed; long titles end in an ellipsis.
      TextRendering.DrawText(e.Graphics, Me.HeaderText & "  ", Fonts.Bold, Me.Colors.Default.ForeColor, Me.Colors.Default.BackColor, New Rectangle(textX, 0, Me.Width - textX, Display.DefaultFontHeight), ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.EndEllipsis)
    End Sub

    Private Shared ReadOnly lineY, imageY As Int32

    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Always)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Collapsed() As Boolean
      Get
        Return Me.isCollapsed
      End Get
      Set(ByVal value As Boolean)
        ' Acting only on a real change keeps a repeated True from saving the collapsed height as
        ' originalHeight.
        If value <> Me.isCollapsed Then
          Me.isCollapsed = value
          If Me.isCollapsed Then
            ' The expanded height is saved here and restored on expand, so expanding assumes an
            ' earlier collapse stored it.
            originalHeight = Me.Height
            Me.Height = Display.DefaultFontHeight
          Else
            Me.Height = originalHeight
          End If

          ' Both branches compute the same shift because originalHeight holds the expanded height;
          ' e.g. 120 expanded and 16 font height move siblings by 104.
          Dim delta As Int32 = originalHeight - Display.DefaultFontHeight
          ' Needs Parent to be set. Only siblings whose Top is strictly below this panel's Top
          ' move, so the panel itself stays put.
          For Each ctrl As Control In Me.Parent.Controls
            If TypeOf ctrl Is Win32Control Then
              ' Win32Control siblings are cast so their own Top member is used for the move.
              Dim childControl As Win32Control = DirectCast(ctrl, Win32Control)
              If childControl.Top > Me.Top Then
                If Me.isCollapsed Then childControl.Top -= delta Else childControl.Top += delta
              End If
            ElseIf ctrl.Top > Me.Top Then
              If Me.isCollapsed Then ctrl.Top -= delta Else ctrl.Top += delta
            End If
          Next
          Me.Invalidate()
        End If
      End Set
    End Property
    Private isCollapsed As Boolean
    Private originalHeight As System.Int32

    Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs)
      ' Only clicks within the header strip toggle; all clicks still reach the base handler.
      If e.Y < Display.DefaultFontHeight Then
        Me.Collapsed = Not Me.Collapsed
      End If
      MyBase.OnMouseClick(e)
    End Sub

    Public Sub ShowAdvanced(ByVal show As Boolean)
      ShowAdvanced(show, Me)
    End Sub

    Private Shared Sub ShowAdvanced(ByVal show As Boolean, ByVal parent As Control)
      ' Children are copied and sorted by descending Top, so the lowest controls are processed
      ' first.
      Dim childControls(parent.Controls.Count - 1) As Control
      parent.Controls.CopyTo(childControls, 0)
      Array.Sort(childControls, New ControlLocationSorter)
      For Each ctrl As Control In childControls
        Dim winControl As Win32Control = TryCast(ctrl, Win32Control)
        ' Visibility is set only when it differs. Advanced controls are not searched further,
        ' while other controls with children are searched recursively.
        If Not winControl Is Nothing AndAlso winControl.Category = ControlCategory.Advanced Then
          If show Then
            If Not winControl.Visible Then winControl.Visible = True
          ElseIf winControl.Visible Then
            winControl.Visible = False
          End If
        ElseIf ctrl.Controls.Count > 0 Then
          ShowAdvanced(show, ctrl)
        End If
      Next
    End Sub

    Private Class ControlLocationSorter
      Inherits Comparer(Of Control)

      Public Overrides Function Compare(ByVal control1 As System.Windows.Forms.Control, ByVal control2 As System.Windows.Forms.Control) As Int32
        ' Subtracting control1 from control2 puts larger Top values first.
        Return control2.Top - control1.Top
      End Function

    End Class

  End Class
End Namespace
