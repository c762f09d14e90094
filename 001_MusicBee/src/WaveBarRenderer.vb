''' <summary>
''' The wave bar of a player panel: the playing track's sound graph (Media.Player.GetSoundGraph)
''' drawn as one bar per pixel column inside Bounds, the played part in the theme's wave bar
''' colour and the rest in its second colour. A click seeks to the place clicked, and hovering
''' shows the time under the mouse.
''' </summary>
Friend NotInheritable Class WaveBarRenderer
    Implements IDisposable

    ''' <summary>
    ''' Where the bar is drawn, in the parent's coordinates.
    ''' </summary>
    Public Bounds As Rectangle

    Private ReadOnly parent As Control
    Private ReadOnly positionToolTip As New ToolTip
    Private lastToolTipText As String = Nothing
    Private file As Media.MediaFile = Nothing
    ''' <summary>
    ''' One loudness value (0 to 1) per pixel column; Nothing until the graph of file is read.
    ''' </summary>
    Private graph As Single() = Nothing
    Private graphThread As Threading.Thread = Nothing

    Public Sub New(ByVal parent As Control)
        Me.parent = parent
    End Sub

    ''' <summary>
    ''' Reads the sound graph of the file in the background and repaints the bar when it is
    ''' there. Until then, and for files without a graph (streams, devices), a flat line shows.
    ''' </summary>
    Public Sub Load(ByVal file As Media.MediaFile)
        StopGraphThread()
        Me.file = file
        graph = Nothing
        If file IsNot Nothing AndAlso Not file.IsContinuousStream AndAlso Bounds.Width > 0 Then
            Dim points(Bounds.Width - 1) As Single
            graphThread = New Threading.Thread(Sub()
                                                   Try
                                                       If Media.Player.GetSoundGraph(file, points) AndAlso file Is Me.file Then
                                                           graph = points
                                                           InvalidateParent()
                                                       End If
                                                   Catch ex As Threading.ThreadAbortException
                                                   Catch ex As Exception
                                                       ' A file that can't be read keeps the flat line.
                                                   End Try
                                               End Sub) With {.IsBackground = True}
            graphThread.Start()
        End If
        InvalidateParent()
    End Sub

    Private Sub InvalidateParent()
        If parent Is Nothing OrElse Not parent.IsHandleCreated Then Exit Sub
        If parent.InvokeRequired Then
            parent.BeginInvoke(New MethodInvoker(Sub() parent.Invalidate(Bounds)))
        Else
            parent.Invalidate(Bounds)
        End If
    End Sub

    Private Sub StopGraphThread()
        If graphThread IsNot Nothing AndAlso graphThread.IsAlive Then graphThread.Abort()
        graphThread = Nothing
    End Sub

    ''' <summary>
    ''' The part of the track played, 0 to 1.
    ''' </summary>
    Private Function GetPlayedFraction() As Double
        If file Is Nothing OrElse Not Media.Player.PlayHasStarted Then Return 0
        Dim duration As Integer = file.DurationAdjusted.MilliSeconds
        If duration <= 0 Then Return 0
        Return Math.Min(1.0, Math.Max(0.0, Media.Player.Position.MilliSeconds / duration))
    End Function

    Public Sub OnPaint(ByVal e As PaintEventArgs)
        If Bounds.Width <= 0 OrElse Bounds.Height <= 0 Then Exit Sub
        Dim colors As ColorElement = Settings.CurrentTheme.Colors.Player.Wavebar
        Dim playedWidth As Integer = CInt(GetPlayedFraction() * Bounds.Width)
        Using playedBrush As New SolidBrush(colors.ForeColor), unplayedBrush As New SolidBrush(colors.ForeColor2)
            Dim points As Single() = graph
            If points Is Nothing Then
                ' A line of 2 pixels through the middle.
                Dim lineTop As Integer = Bounds.Top + Bounds.Height \ 2 - 1
                e.Graphics.FillRectangle(playedBrush, Bounds.Left, lineTop, playedWidth, 2)
                e.Graphics.FillRectangle(unplayedBrush, Bounds.Left + playedWidth, lineTop, Bounds.Width - playedWidth, 2)
            Else
                For x As Integer = 0 To Math.Min(points.Length, Bounds.Width) - 1
                    ' Bars are centred vertically and at least 1 pixel high.
                    Dim height As Integer = Math.Max(1, CInt(points(x) * Bounds.Height))
                    e.Graphics.FillRectangle(If(x < playedWidth, playedBrush, unplayedBrush), Bounds.Left + x, Bounds.Top + (Bounds.Height - height) \ 2, 1, height)
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Seeks the playing track to the time under the click.
    ''' </summary>
    Public Sub OnMouseDown(ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse file Is Nothing OrElse Not Media.Player.PlayHasStarted OrElse Not Media.Player.CurrentMediaIsSeekSupported Then Exit Sub
        Dim position As TimePoint = GetPositionAt(e.Location)
        If position.MilliSeconds >= 0 Then
            Media.Player.SetPosition(position)
            InvalidateParent()
        End If
    End Sub

    Private Function GetPositionAt(ByVal location As Point) As TimePoint
        Dim duration As Integer = If(file Is Nothing, 0, file.DurationAdjusted.MilliSeconds)
        If duration <= 0 OrElse Bounds.Width <= 0 Then Return New TimePoint(-1)
        Dim fraction As Double = Math.Min(1.0, Math.Max(0.0, (location.X - Bounds.Left) / CDbl(Bounds.Width)))
        Return New TimePoint(CInt(duration * fraction))
    End Function

    ''' <summary>
    ''' Shows the time under the mouse next to it: above the bar when the player is docked at
    ''' the bottom, below otherwise. NotDisplayed, or a point off the bar, hides it.
    ''' </summary>
    Public Sub SetPositionToolTip(ByVal owner As Control, ByVal location As Point, ByVal dock As WindowDock)
        Dim text As String = Nothing
        If dock <> WindowDock.NotDisplayed AndAlso Bounds.Contains(location) Then
            Dim position As TimePoint = GetPositionAt(location)
            If position.MilliSeconds >= 0 Then text = position.ToString()
        End If
        If String.Equals(text, lastToolTipText) Then Exit Sub
        lastToolTipText = text
        If text Is Nothing Then
            positionToolTip.Hide(owner)
        Else
            Dim y As Integer = If(dock = WindowDock.BottomPane, Bounds.Top - Display.DpiScaledPx(24), Bounds.Bottom + Display.DpiScaledPx(4))
            positionToolTip.Show(text, owner, New Point(location.X, y))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopGraphThread()
        positionToolTip.Dispose()
    End Sub

End Class
