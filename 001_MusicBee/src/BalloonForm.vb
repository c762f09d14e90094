' Draws a borderless tooltip balloon with a drop shadow and a pointer arrow into one off-screen
' bitmap, then pushes that bitmap to the window as a layered image. The constructor sizes the
' bitmap and places the window near the target rectangle. It puts the arrow on the top or bottom
' edge, draws the shadow rings and the body, and records the arrow side and the vertical body
' offset. RenderLayered later paints album art into the same bitmap at the body's inner origin and
' updates the window. GetRectPointList reads _arrowSide, so the constructor must set that field
' before it draws any path.
Imports System.Drawing.Drawing2D

Friend Class BalloonForm
    ''' <summary>
    ''' Vertical offset of the balloon body inside the bitmap: arrow size plus one when the arrow
    ''' sits on top, and 0 when it sits at the bottom.
    ''' </summary>
    Protected _pointerOffsetY As Integer
    Private ReadOnly _arrowSize As Integer = DisplayScale.ScaleTable(10)
    Protected ReadOnly _arrowSide As AnchorStyles
    Protected ReadOnly _shadowSize As Integer = DisplayScale.ScaleTable(5)
    ''' <summary>
    ''' Shared by all instances and replaced only when the size changes; each new balloon clears it
    ''' before drawing.
    ''' </summary>
    Private Shared _layerBitmap As Bitmap

    Public Sub New(ByVal Rect As Rectangle, ByVal theme As ColorScheme, Optional ByVal toolTipPosition As AnchorStyles = AnchorStyles.None)
        MyBase.New()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual

        ShowInTaskbar = False

        ' Bitmap size is the content plus shadow and border margins, plus room for the arrow. With
        ' scaled shadow 5, arrow 10 and a 200×100 content rect, width = 200+10+2 = 212 and height
        ' = 100+4+5+2−1+10 = 120.
        Dim docSize As New Size(Rect.Width + _shadowSize * 2 + 2, Rect.Height + (_shadowSize - 1) + _shadowSize + 2 - 1 + _arrowSize)
        If _layerBitmap Is Nothing OrElse docSize <> _layerBitmap.Size Then
            If _layerBitmap IsNot Nothing Then _layerBitmap.Dispose()
            _layerBitmap = New Bitmap(docSize.Width, docSize.Height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        End If

        Dim WorkingArea As Rectangle = Screen.GetWorkingArea(Rect)
        ' Centres the balloon horizontally on the target, less a small scaled inset, so the
        ' mid-edge arrow points near the target's left area.
        Rect.X = Rect.X - (_layerBitmap.Width \ 2 - DisplayScale.ScaleTable(8))
        Rect.Y = Rect.Y - DisplayScale.ScaleTable(5)
        ' Puts the arrow on top when the caller asks for it, or when placing the balloon above
        ' would bring it within 20 scaled pixels of the working area's top. The window then moves
        ' below the target by arrow and shadow size.
        If toolTipPosition = AnchorStyles.Top OrElse Rect.Y - _layerBitmap.Height < (WorkingArea.Y + DisplayScale.ScaleTable(20)) Then
            Rect.Y = Rect.Y + (_arrowSize + _shadowSize)
            _pointerOffsetY = _arrowSize + 1
            _arrowSide = AnchorStyles.Top
        Else
            Rect.Y = Rect.Y - (_layerBitmap.Height - DisplayScale.ScaleTable(7))
            _pointerOffsetY = 0
            _arrowSide = AnchorStyles.Bottom
        End If
        ' Shifts left by the overflow, e.g. Right 1930 on a screen whose working area ends at 1920
        ' moves the window 10 pixels left.
        If Rect.Right > WorkingArea.Right Then
            Rect.X = Rect.X - (Rect.Right - WorkingArea.Right)
        End If
        Location = Rect.Location

        Using gr As Graphics = Graphics.FromImage(_layerBitmap)
            ' The bitmap is shared, so leftovers from an earlier balloon of the same size are
            ' wiped first.
            gr.Clear(Color.Transparent)
            gr.PixelOffsetMode = PixelOffsetMode.None
            gr.SmoothingMode = SmoothingMode.AntiAlias
            ' Draws shadow rings from the outermost inward, each inflated by i+0.5. At scale
            ' factor 1, alpha runs from 6 at i=5 to 30 at i=1, so the shadow darkens toward the
            ' body.
            For i As Integer = _shadowSize To 1 Step -1
                Using path = GetRectPointList(RectangleF.Inflate(New RectangleF(_shadowSize + 1 + 1 + 0.25F, _pointerOffsetY + 1 + _shadowSize + 0.25F, Rect.Width - 2, Rect.Height - 3), i + 0.5F, i + 0.5F))
                    Using p = New Pen(Color.FromArgb(36 - CInt(i * 6 / DisplayScale.ScaleFactor), 0, 0, 0))
                        gr.DrawPath(p, path)
                    End Using
                End Using
            Next
            Using path1 = GetRectPointList(New RectangleF(_shadowSize + 1, _pointerOffsetY + _shadowSize - 1, Rect.Width, Rect.Height))
                Using b = New SolidBrush(theme.BackColor)
                    gr.FillPath(b, path1)
                End Using
                Using p = New Pen(ColorScheme.Blend(ColorScheme.GetContrastGray(theme.BackColor), theme.BackColor, 0.4))
                    gr.DrawPath(p, path1)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds a closed outline clockwise from the top-left corner. It inserts a triangle 2×arrow
    ''' wide and arrow tall at the midpoint of the top or bottom edge, whichever _arrowSide selects.
    ''' </summary>
    Private Function GetRectPointList(ByVal rect As RectangleF) As GraphicsPath
        Dim halfWidth As Single = rect.Width / 2
        Dim gp = New GraphicsPath()
        If _arrowSide <> AnchorStyles.Top Then
            gp.AddLine(rect.Left, rect.Top, rect.Right, rect.Top)
        Else
            gp.AddLine(rect.Left, rect.Top, rect.Left + halfWidth - _arrowSize, rect.Top)
            gp.AddLine(rect.Left + halfWidth - _arrowSize, rect.Top, rect.Left + halfWidth, rect.Top - _arrowSize)
            gp.AddLine(rect.Left + halfWidth, rect.Top - _arrowSize, rect.Left + halfWidth + _arrowSize, rect.Top)
            gp.AddLine(rect.Left + halfWidth + _arrowSize, rect.Top, rect.Right, rect.Top)
        End If
        gp.AddLine(rect.Right, rect.Top, rect.Right, rect.Bottom)
        If _arrowSide = AnchorStyles.Top Then
            gp.AddLine(rect.Right, rect.Bottom, rect.Left, rect.Bottom)
        Else
            gp.AddLine(rect.Right, rect.Bottom, rect.Left + halfWidth + _arrowSize, rect.Bottom)
            gp.AddLine(rect.Left + halfWidth + _arrowSize, rect.Bottom, rect.Left + halfWidth, rect.Bottom + _arrowSize)
            gp.AddLine(rect.Left + halfWidth, rect.Bottom + _arrowSize, rect.Left + halfWidth - _arrowSize, rect.Bottom)
            gp.AddLine(rect.Left + halfWidth - _arrowSize, rect.Bottom, rect.Left, rect.Bottom)
        End If
        gp.AddLine(rect.Left, rect.Bottom, rect.Left, rect.Top)
        Return gp
    End Function

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' ORs one extra extended-style flag into the creation parameters; it takes effect only
            ' when the window handle is created.
            cp.ExStyle = cp.ExStyle Or &H80000
            Return cp
        End Get
    End Property

    Public Sub RenderLayered(ByVal bundle As FileServices.AlbumArtRenderer)
        ' Nothing is drawn or pushed until the renderer reports it is ready.
        If Not bundle.IsReady() Then Return

        Using g As Graphics = Graphics.FromImage(_layerBitmap)
            ' Draws at the body's inner origin: x is shadow+2, and y adds the arrow height when
            ' the arrow is on top, or −1 otherwise.
            bundle.Draw(g, New Point(_shadowSize + 1 + 1, _shadowSize + If(_arrowSide <> AnchorStyles.Top, -1, _arrowSize) + 1))
        End Using

        FileServices.UpdateLayeredWindow(Handle, _layerBitmap, Location)
    End Sub
End Class
