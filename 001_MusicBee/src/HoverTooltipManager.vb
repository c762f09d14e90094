''' <summary>
''' Draws a marker icon on a canvas and shows a shared tooltip with the marker's text when the
''' pointer is over it. AddTip places the marker and DrawMarkers paints it during a paint event. The
''' click or hover handler records where the tooltip opened. A later move beyond the system hover
''' area, or leaving the control, hides it again.
''' </summary>
Friend NotInheritable Class HoverTooltipManager

    Private ReadOnly _canvas As TooltipControl
    Private ReadOnly _thumbs As New List(Of TooltipRegion)
    Private _previewShown As Boolean

    Sub New(canvas As TooltipControl)
        _canvas = canvas
        AddHandler canvas.MouseMove, AddressOf OnMouseMove
        canvas.AddClickHandler(AddressOf OnMouseHover)
        AddHandler canvas.MouseLeave, AddressOf OnMouseLeave
        canvas._hoverDelay = CType(500, Duration)
    End Sub

    ''' <summary>
    ''' Shared, so every manager instance shows and hides the same tooltip object.
    ''' </summary>
    Private Shared ReadOnly _tt As New ToolTip
    Private _ptMouseHoverPreview As Point


    Public Sub Clear()
        _thumbs.Clear()
    End Sub

    Public Sub AddTip(caption As String, pos As Point)
        Dim thumb As TooltipRegion
        ' At most one marker is kept. An existing first region is moved rather than a new one
        ' added, and its old bounds are invalidated so the previous icon is erased.
        If _thumbs.Count > 0 Then
            thumb = _thumbs(0)
            _canvas.Invalidate(thumb.Bounds)
        Else
            thumb = New TooltipRegion
        End If

        thumb.Text = caption
        thumb.Bounds = New Rectangle(pos, New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit))

        ' Stops the reused region from being added a second time.
        If Not _thumbs.Contains(thumb) Then
            _thumbs.Add(thumb)
        End If
        _canvas.Invalidate(thumb.Bounds)
    End Sub

    Public Sub DrawMarkers(e As PaintEventArgs)
        For Each thumb As TooltipRegion In _thumbs
            ' Regions outside the repaint area are skipped.
            If e.ClipRectangle.IntersectsWith(thumb.Bounds) Then
                e.Graphics.DrawImage(IconResources.amrd, thumb.Bounds.Location)
            End If
        Next
    End Sub

    Private Sub OnMouseHover(sender As Object, e As MouseEventArgs)
        For Each thumb As TooltipRegion In _thumbs
            If thumb.Bounds.Contains(e.Location) Then
                _ptMouseHoverPreview = e.Location
                _previewShown = True
                ' The tooltip appears below the pointer at a scaled offset and stays up for at
                ' most 5000 ms.
                _tt.Show(thumb.Text, _canvas, New Point(e.Location.X, e.Location.Y + DisplayScale.ScaleTable(18)), 5000)
            End If
        Next
    End Sub

    Private Sub OnMouseMove(sender As Object, e As MouseEventArgs)
        If _previewShown Then
            ' Hides once the pointer moves past the system hover size on either axis. For example,
            ' with a hover width of 4, a 5-pixel move in X hides the tooltip.
            If (Math.Abs(e.X - _ptMouseHoverPreview.X) > SystemInformation.MouseHoverSize.Width) OrElse (Math.Abs(e.Y - _ptMouseHoverPreview.Y) > SystemInformation.MouseHoverSize.Height) Then
                _tt.Hide(_canvas)
                _previewShown = False
            End If
        End If
    End Sub

    Private Sub OnMouseLeave(sender As Object, e As EventArgs)
        If _previewShown Then
            _tt.Hide(_canvas)
            _previewShown = False
        End If
    End Sub

    Private NotInheritable Class TooltipRegion
        Public Bounds As Rectangle
        Public Text As String
    End Class

End Class
