' Draws an animated spinner on a parent control. Twelve frames are rendered ahead of time, and a
' 75 ms timer paints the next one straight onto the parent on each tick, about 0.9 s per full
' turn. The frames come from three source images recoloured from the foreground and rotated
' through four quarter turns over a background fill. OnPaint or Start build the frames on first
' use and create the timer once. Visible starts or stops that timer, SetColors rebuilds frames
' that exist, and Dispose releases both.
Imports System.Drawing.Drawing2D

Friend NotInheritable Class WaitIndicator

Private ReadOnly parent As Control
Private visibleValue As Boolean = True
Private colors As ColorElement
Private images() As Win32.GdiBitmap
Private timer As Timer = Nothing
Private rotationIndex As Integer = 0

Sub New(parent As Control)
    Me.parent = parent
    ' Starts as a square one icon wide at the parent's top-left corner. Frames are built at
    ' whatever size Bounds has at that time.
    Bounds = New Rectangle(0, 0, Display.IconSize, Display.IconSize)
End Sub

Sub Dispose()
    If timer IsNot Nothing Then timer.Dispose()
    DisposeImages()
End Sub

Private Sub DisposeImages()
    If images IsNot Nothing Then
        For i As Int32 = 0 To images.Length - 1
            images(i).Dispose()
        Next i
        images = Nothing
    End If
End Sub

Property Visible As Boolean
    Get
        Return visibleValue
    End Get
    Set(value As Boolean)
        ' Showing the spinner restarts it from the first frame. Before a timer exists, only the
        ' flag changes.
        If value <> visibleValue Then
            visibleValue = value
            If timer Is Nothing Then Exit Property
            If value Then
                rotationIndex = 0
                timer.Start()
            Else
                timer.Stop()
            End If
        End If
    End Set
End Property

Private Sub InitialiseImages()
    ' Widths up to 16 use the small source images. They are remapped to a colour derived from the
    ' foreground with a brightness adjustment of -0.4, against 0.2 for the large images.
    If Bounds.Width <= 16 Then
        Dim c As Color = ColorElement.GetBrightnessAdjustedColor(colors.ForeColor, -0.4F)
        ImagingHelper.RemapColors(ImageGallery.WaitIndicatorSmall0, c, True)
        ImagingHelper.RemapColors(ImageGallery.WaitIndicatorSmall30, c, True)
        ImagingHelper.RemapColors(ImageGallery.WaitIndicatorSmall60, c, True)
    Else
        Dim c As Color = ColorElement.GetBrightnessAdjustedColor(colors.ForeColor, 0.2F)
        ImagingHelper.RemapColors(ImageGallery.WaitIndicatorLarge0, c, True)
        ImagingHelper.RemapColors(ImageGallery.WaitIndicatorLarge30, c, True)
        ImagingHelper.RemapColors(ImageGallery.WaitIndicatorLarge60, c, True)
    End If

    ReDim images(11)
    Dim midPoint As Single = Bounds.Width / 2.0F

    ' Frames are stored quadrant by quadrant, so index = quadrant*3 + angle/30. Example: quadrant
    ' 2 at angle 30 lands in slot 7.
    Dim imgIndex As Integer = 0
    For quadrant As Integer = 0 To 3
        For angle As Integer = 0 To 60 Step 30
            images(imgIndex) = New Win32.GdiBitmap(Bounds.Size)
            images(imgIndex).SetImage(Sub(g As Graphics)
                                          ' Each frame is filled with the background first, so
                                          ' drawing it completely covers the previous frame.
                                          colors.FillRectangle(g, New Rectangle(New Point(0, 0), Bounds.Size))

                                          g.InterpolationMode = InterpolationMode.Bicubic
                                          g.PixelOffsetMode = PixelOffsetMode.Half
                                          g.SmoothingMode = SmoothingMode.AntiAlias
                                          g.CompositingQuality = CompositingQuality.HighQuality

                                          Select Case quadrant
                                              Case 1
                                                  ' Rotates around the centre by shifting there,
                                                  ' turning, then shifting back.
                                                  g.TranslateTransform(midPoint, midPoint)
                                                  g.RotateTransform(90)
                                                  g.TranslateTransform(-midPoint, -midPoint)
                                              Case 2
                                                  g.PixelOffsetMode = PixelOffsetMode.None
                                                  g.TranslateTransform(midPoint - 0.5F, midPoint - 0.5F)
                                                  g.RotateTransform(180)
                                                  g.TranslateTransform(0.5F - midPoint, 0.5F - midPoint)
                                              Case 3
                                                  g.TranslateTransform(midPoint, midPoint)
                                                  g.RotateTransform(270)
                                                  g.TranslateTransform(-midPoint, -midPoint)
                                          End Select

                                          Dim img As Bitmap
                                          Select Case angle
                                              Case 0 : img = If(Bounds.Width <= 16, ImageGallery.WaitIndicatorSmall0, ImageGallery.WaitIndicatorLarge0)
                                              Case 30 : img = If(Bounds.Width <= 16, ImageGallery.WaitIndicatorSmall30, ImageGallery.WaitIndicatorLarge30)
                                              Case 60 : img = If(Bounds.Width <= 16, ImageGallery.WaitIndicatorSmall60, ImageGallery.WaitIndicatorLarge60)
                                          End Select
                                          g.DrawImage(img, New Rectangle(New Point(0, 0), Bounds.Size))
                                      End Sub)
            imgIndex += 1
        Next angle
    Next quadrant
End Sub

Sub SetColors(bg As Color, fg As Color)
    ' Matching colours change nothing. Otherwise the animation restarts and any frames already
    ' built are rebuilt; frames not yet built pick up the new colours when first made.
    If bg <> colors.BackColor OrElse fg <> colors.ForeColor Then
        colors.BackColor = bg
        colors.ForeColor = fg
        rotationIndex = 0
        If images IsNot Nothing Then
            DisposeImages()
            InitialiseImages()
        End If
    End If
End Sub

Sub OnPaint(e As PaintEventArgs)
    ' Painting also calls Start, so the parent's first paint launches the animation.
    If images Is Nothing Then InitialiseImages()
    images(rotationIndex).Render(e.Graphics, Bounds.Location)
    Start()
End Sub

Sub Start()
    If images Is Nothing Then InitialiseImages()
    Visible = True

    ' Only one timer is ever created; later calls rely on Visible to restart it.
    If timer Is Nothing Then
        timer = New Timer()
        timer.Interval = 75
        AddHandler timer.Tick, AddressOf timer_Tick
        timer.Start()
    End If
End Sub

Private Sub timer_Tick(sender As Object, e As EventArgs)
    Try
        ' Draws between the parent's paints. Any error while drawing is ignored, so the index
        ' still advances.
        If Not parent.IsDisposed Then
            Using g As Graphics = parent.CreateGraphics()
                images(rotationIndex).Render(g, Bounds.Location)
            End Using
        End If
    Catch ex As Exception
    End Try

    ' Wraps from the twelfth frame, index 11, back to 0.
    If rotationIndex >= 11 Then
        rotationIndex = 0
    Else
        rotationIndex += 1
    End If
End Sub

''' <summary>
''' Location may change at any time because each render reads it. Size matters only when the frames
''' are built.
''' </summary>
Public Bounds As Rectangle

End Class
