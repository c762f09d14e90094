''' <summary>
''' Animates a busy indicator on a parent control from twelve pre-rendered frames. Each frame is one
''' of three base images, rotated by 0, 90, 180 or 270 degrees. The frames are built on the first
''' Draw or StartAnimation and rebuilt when SetColors changes either colour. A 75 ms timer then
''' paints the current frame straight onto the parent and moves to the next, wrapping after the
''' twelfth. SetRunning pauses and resumes the timer, and Release disposes the timer and the frames;
''' a later Draw or StartAnimation recreates both.
''' </summary>
Friend NotInheritable Class SpinnerAnimator
    ''' <summary>
    ''' BuildFrames uses Width to choose the small images (16 or less) or the large ones, and frames
    ''' are drawn at Location.
    ''' </summary>
    Public Bounds As Rectangle
    Private ReadOnly _parent As Control
    ''' <summary>
    ''' Starts as True, so the SetRunning(True) call in the first StartAnimation returns early and
    ''' StartAnimation starts the new timer itself.
    ''' </summary>
    Private _running As Boolean = True
    Private _colors As ColorScheme
    Private _frames As FileServices.AlbumArtRenderer()
    Private _timer As Timer = Nothing
    ''' <summary>
    ''' Index into _frames, from 0 to 11.
    ''' </summary>
    Private _frame As Integer = 0


    Public Sub New(ByVal parent As Control)
        Me._parent = parent
        Me.Bounds = New Rectangle(0, 0, DisplayScale.BaseUnit, DisplayScale.BaseUnit)
    End Sub

    Public Sub Release()
        If (Me._timer IsNot Nothing) Then
            Me._timer.Dispose()
            Me._timer = Nothing
        End If

        Me.DisposeFrames()
    End Sub

    ''' <summary>
    ''' Calls ylq on each frame and drops the array so the next Draw or StartAnimation rebuilds it.
    ''' </summary>
    Private Sub DisposeFrames()
        If (Me._frames IsNot Nothing) Then
            For z = 0 To Me._frames.Length - 1
                Me._frames(z).ylq()
            Next

            Me._frames = Nothing
        End If
    End Sub

    Public Function IsRunning() As Boolean
        Return Me._running
    End Function

    ''' <summary>
    ''' Acts only on a change, and resuming restarts from frame 0. Before the first StartAnimation
    ''' there is no timer, so only the flag changes.
    ''' </summary>
    Public Sub SetRunning(ByVal value As Boolean)
        If (value = Me._running) Then Return

        Me._running = value

        If (Me._timer IsNot Nothing) Then
            If (value) Then
                Me._frame = 0
                Me._timer.Start()
            Else
                Me._timer.Stop()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tints the three base images with the accent colour, shifted by -0.4 for sizes up to 16
    ''' pixels and by 0.2 above that, then records one drawing per frame.
    ''' </summary>
    Private Sub BuildFrames()
        Dim quadrant As Integer
        Dim stepAngle As Integer
        Dim center As Single
        Dim colour As Color

        If (Me.Bounds.Width <= 16) Then
            colour = ColorScheme.ShiftBrightness(Me._colors.AccentColor, -0.4F)
            ImageLoader.ezz(IconResources.WaitIndicatorSmallFrame0, colour)
            ImageLoader.ezz(IconResources.amri, colour)
            ImageLoader.ezz(IconResources.WaitIndicatorSmallFrame60, colour)
        Else
            colour = ColorScheme.ShiftBrightness(Me._colors.AccentColor, 0.2F)
            ImageLoader.ezz(IconResources.amrk, colour)
            ImageLoader.ezz(IconResources.WaitIndicatorLargeFrame30, colour)
            ImageLoader.ezz(IconResources.WaitIndicatorLargeFrame60, colour)
        End If

        ' Twelve slots: four quadrants times the three step angles 0, 30 and 60.
        Me._frames = New FileServices.AlbumArtRenderer(11) {}
        center = Me.Bounds.Width / 2.0F

        Dim index As Integer = 0

        ' Index is quadrant × 3 + stepAngle / 30. For example, frame 4 is quadrant 1 with the
        ' 30-degree image.
        For quadrant = 0 To 3
            For stepAngle = 0 To 60 Step 30
                Me._frames(index) = New FileServices.AlbumArtRenderer(Me.Bounds.Size)

                Me._frames(index).yme(Sub(g As Graphics)
                                          Me._colors.FillBackground(g, New Rectangle(New Point(0, 0), Me.Bounds.Size))

                                          g.InterpolationMode = Drawing2D.InterpolationMode.Bicubic
                                          g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                                          g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                                          g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

                                          ' Quadrant 0 draws unrotated. Quadrants 1 to 3 rotate by
                                          ' 90, 180 and 270 degrees about the centre: translate
                                          ' there, rotate, translate back.
                                          Select Case quadrant
                                              Case 1
                                                  g.TranslateTransform(center, center)
                                                  g.RotateTransform(90)
                                                  g.TranslateTransform(-center, -center)
                                              Case 2
                                                  ' This case turns off the half-pixel offset and
                                                  ' pivots at center - 0.5, which is 7.5 for a
                                                  ' 16-pixel box.
                                                  g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None

                                                  g.TranslateTransform(center - 0.5F, center - 0.5F)
                                                  g.RotateTransform(180)
                                                  g.TranslateTransform(0.5F - center, 0.5F - center)
                                              Case 3
                                                  g.TranslateTransform(center, center)
                                                  g.RotateTransform(270)
                                                  g.TranslateTransform(-center, -center)
                                          End Select

                                          Dim img As Bitmap = Nothing

                                          Select Case stepAngle
                                              Case 0
                                                  img = If(Me.Bounds.Width <= 16, IconResources.WaitIndicatorSmallFrame0, IconResources.amrk)
                                              Case 30
                                                  img = If(Me.Bounds.Width <= 16, IconResources.amri, IconResources.WaitIndicatorLargeFrame30)
                                              Case 60
                                                  img = If(Me.Bounds.Width <= 16, IconResources.WaitIndicatorSmallFrame60, IconResources.WaitIndicatorLargeFrame60)
                                          End Select

                                          g.DrawImage(img, New Rectangle(New Point(0, 0), Me.Bounds.Size))
                                      End Sub)

                index += 1
            Next
        Next
    End Sub

    Public Sub SetColors(ByVal backColour As Color, ByVal accentColour As Color)
        ' Nothing happens when both colours already match, so the existing frames are kept. Frames
        ' not built yet are left for Draw to build with the new colours.
        If (backColour <> Me._colors.BackColor) OrElse (accentColour <> Me._colors.AccentColor) Then
            Me._colors.BackColor = backColour
            Me._colors.AccentColor = accentColour

            Me._frame = 0

            If (Me._frames IsNot Nothing) Then
                Me.DisposeFrames()
                Me.BuildFrames()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints the current frame and starts the animation, so the first paint also starts the timer.
    ''' </summary>
    Public Sub Draw(ByVal e As PaintEventArgs)
        If (Me._frames Is Nothing) Then Me.BuildFrames()

        Me._frames(Me._frame).ymd(e.Graphics, Me.Bounds.Location)

        Me.StartAnimation()
    End Sub

    Public Sub StartAnimation()
        If (Me._frames Is Nothing) Then Me.BuildFrames()

        Me.SetRunning(True)

        If (Me._timer Is Nothing) Then
            ' 75 ms per frame is about 13 frames a second, so one cycle of twelve frames takes 900
            ' ms.
            Me._timer = New Timer With {.Interval = 75}


            AddHandler Me._timer.Tick, Sub(ByVal sender As Object, ByVal e As EventArgs)
                                           ' Each tick draws straight onto the parent through
                                           ' CreateGraphics rather than invalidating it. Drawing
                                           ' errors are swallowed, so the frame still advances.
                                           Try
                                               If (Not Me._parent.IsDisposed) Then
                                                   Using g As Graphics = Me._parent.CreateGraphics()
                                                       Me._frames(Me._frame).ymd(g, Me.Bounds.Location)
                                                   End Using
                                               End If
                                           Catch
                                           End Try


                                           ' Wraps after index 11, the last of the twelve frames.
                                           If (Me._frame >= 11) Then
                                               Me._frame = 0
                                           Else
                                               Me._frame += 1
                                           End If
                                       End Sub

            Me._timer.Start()
        End If
    End Sub

End Class
