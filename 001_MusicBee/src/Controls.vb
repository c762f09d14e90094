' Defines a settings dialog, a cancellable index-change event argument, an exception for audio
' library errors, and a horizontal seek bar control with a nested painter. The dialog and the seek
' bar keep their handlers in private delegate fields, updated with lock-free compare-and-swap
' loops and raised by reading the field once into a local. The seek bar holds its position twice:
' as a fraction from 0 to 1 in _value and as a pixel offset of the thumb inside _trackBounds in
' _thumbOffset. The Value setter, mouse and wheel code keep the two in step, then call
' PositionThumb and InvalidateTrack. A drag starts in OnMouseDown, continues in OnMouseMove and
' ends in OnMouseUp, raising pressed, then changed on each effective move, then released.
#Region "Imports"
Imports System.ComponentModel
Imports System.Threading
#End Region

Friend NotInheritable Class SettingsDialog : Inherits DialogFormBase
    Private _closed As EventHandler
    ''' <summary>
    ''' Builds an ArtworkSourcesPanel from the settings and the onTop flag and hands it to the base
    ''' dialog with the location, then sets a localised title with an English fallback.
    ''' </summary>
    Public Sub New(ByVal loc As Point, ByVal settings As SettingsHub.TrackInfoPanelSettings, Optional ByVal onTop As Boolean = False)
        MyBase.New(New ArtworkSourcesPanel(settings, onTop), "TrIn.Bounds", loc, False)
        Me.Text = Localiser.GetText("Main.msg.TrIn", "Track Information")
    End Sub
    ''' <summary>
    ''' Compare-and-swap loop: CompareExchange stores the combined delegate only if the field still
    ''' holds previous. If another thread changed it in between, current returns the newer list and
    ''' the loop retries on it, so no concurrent add or remove is lost.
    ''' </summary>
    Public Sub AddClosed(ByVal handler As EventHandler)
        Dim current As EventHandler = Me._closed
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = CType([Delegate].Combine(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(Me._closed, combined, previous)
        Loop While current IsNot previous
    End Sub
    ''' <summary>
    ''' Same retry loop as AddClosed. Delegate.Remove drops the last matching entry, leaves the list
    ''' unchanged when the handler is absent, and yields Nothing when the only handler is removed.
    ''' </summary>
    Public Sub RemoveClosed(ByVal handler As EventHandler)
        Dim current As EventHandler = Me._closed
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = CType([Delegate].Remove(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(Me._closed, remaining, previous)
        Loop While current IsNot previous
    End Sub
    Public Sub OnClosed()
        ' Reading the field once means a concurrent RemoveClosed that sets it to Nothing cannot
        ' fail between the check and the call.
        Dim handler As EventHandler = Me._closed
        If handler IsNot Nothing Then
            handler.Invoke(Me, EventArgs.Empty)
        End If
    End Sub
End Class

Friend NotInheritable Class CancelIndexEventArgs : Inherits CancelEventArgs
    Public ReadOnly OldIndex As Integer
    ''' <summary>
    ''' Unlike OldIndex, NewIndex stays writable after construction.
    ''' </summary>
    Public NewIndex As Integer
    Public Sub New(ByVal previousIndex As Integer, ByVal requestedIndex As Integer)
        Me.Cancel = False
        Me.OldIndex = previousIndex
        Me.NewIndex = requestedIndex
    End Sub
End Class

Friend Class BassException : Inherits Exception
    Public ReadOnly ErrorCode As DiscApi.BASSError
    Public ReadOnly Device As MediaFile
    Private ReadOnly _message As String
    ''' <summary>
    ''' The code is read from the library when the exception is built, so it must be constructed
    ''' right after the failing call, before another library call replaces the error code.
    ''' </summary>
    Public Sub New(ByVal errorText As String)
        Me.New(errorText, CInt(DiscApi.BASS_ErrorGetCode()))
    End Sub
    Public Sub New(ByVal errorText As String, ByVal code As Integer)
        Me.ErrorCode = CType(code, DiscApi.BASSError)
        ' A busy error replaces the caller's text with a fixed message.
        If Me.ErrorCode <> DiscApi.BASSError.BASS_ERROR_BUSY Then
            Me._message = errorText
        Else
            Me._message = "The device is exclusively locked by another application"
        End If
        ' Any code other than OK is appended, e.g. a busy error gives "The device is exclusively
        ' locked by another application (error=BASS_ERROR_BUSY)".
        If Me.ErrorCode <> DiscApi.BASSError.BASS_OK Then Me._message &= " (error=" & Me.ErrorCode.ToString() & ")"
    End Sub
    ''' <summary>
    ''' Only this overload sets Device; the other two leave it Nothing.
    ''' </summary>
    Public Sub New(ByVal errorText As String, ByVal mediaFile As MediaFile)
        Me.New(errorText, CInt(DiscApi.BASS_ErrorGetCode()))
        Me.Device = mediaFile
    End Sub
    Public NotOverridable Overrides ReadOnly Property Message() As String
        Get
            Return Me._message
        End Get
    End Property
End Class

Partial Friend Class SeekBar : Inherits TooltipControl
    Private _pressed As EventHandler
    Private _changed As EventHandler
    Private _released As EventHandler
    Public Thumbs As ColorSchemeSet
    Protected _thumbState As FileServices.AlbumArtRenderer
    Protected _barStyle As BarStyleKind
    ''' <summary>
    ''' Fraction of the slide range, clamped to 0..1 by the Value setter.
    ''' </summary>
    Protected _value As Double
    ''' <summary>
    ''' Pixels from _trackBounds.X to the thumb's left edge, from 0 to GetSlideWidth.
    ''' </summary>
    Protected _thumbOffset As Integer
    ''' <summary>
    ''' Last pointer location that moved the thumb; each move applies only the distance since then.
    ''' </summary>
    Protected _dragStart As Point
    Protected _dragging As Boolean
    Protected _trackBounds As Rectangle
    Protected _thumbSize As Size
    Protected _wheelSteps As Integer
    ''' <summary>
    ''' When True, the next Value set repositions and redraws even if the pixel offset has not
    ''' changed.
    ''' </summary>
    Protected _valueDirty As Boolean
    Private _preferredThumbSize As Size

    Public Sub New()
        Me._thumbState = Nothing
        Me._barStyle = BarStyleKind.SinglePxBarWithButton
        Me._value = 0
        Me._thumbOffset = 0
        Me._dragging = False
        Me._wheelSteps = 6
        Me._valueDirty = False
        Me._themeSet = BarImageRenderer.SkinColors.DefaultColors
        ' When the skin gives no seek bar accent, both accents are blended from the normal
        ' colours, with hover and normal using different factors.
        If BarImageRenderer.SkinColors.SeekBarColors.Bar.Normal.AccentColor.IsEmpty Then
            Me._themeSet.Hovered.AccentColor = Me._themeSet.Normal.BlendWithBack(0.5)
            Me._themeSet.Normal.AccentColor = Me._themeSet.Normal.BlendWithBack(0.6)
        Else
            Me._themeSet.Normal.AccentColor = BarImageRenderer.SkinColors.SeekBarColors.Bar.Normal.AccentColor
            Me._themeSet.Hovered.AccentColor = BarImageRenderer.SkinColors.SeekBarColors.Bar.Hovered.AccentColor
        End If
        Me.Thumbs = BarImageRenderer.SkinColors.SeekBarColors.Thumb
        Me.Padding = New Padding(0)
        Me.TabIndex = 0
        Me.TabStop = False
    End Sub

    Public Sub AddPressed(ByVal handler As EventHandler)
        Dim current As EventHandler = Me._pressed
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = CType([Delegate].Combine(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(Me._pressed, combined, previous)
        Loop While current IsNot previous
    End Sub
    Public Sub RemovePressed(ByVal handler As EventHandler)
        Dim current As EventHandler = Me._pressed
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = CType([Delegate].Remove(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(Me._pressed, remaining, previous)
        Loop While current IsNot previous
    End Sub
    Public Sub AddChanged(ByVal handler As EventHandler)
        Dim current As EventHandler = Me._changed
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = CType([Delegate].Combine(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(Me._changed, combined, previous)
        Loop While current IsNot previous
    End Sub
    Public Sub RemoveChanged(ByVal handler As EventHandler)
        Dim current As EventHandler = Me._changed
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = CType([Delegate].Remove(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(Me._changed, remaining, previous)
        Loop While current IsNot previous
    End Sub
    Public Sub AddReleased(ByVal handler As EventHandler)
        Dim current As EventHandler = Me._released
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = CType([Delegate].Combine(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(Me._released, combined, previous)
        Loop While current IsNot previous
    End Sub
    Public Sub RemoveReleased(ByVal handler As EventHandler)
        Dim current As EventHandler = Me._released
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = CType([Delegate].Remove(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(Me._released, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Protected NotOverridable Overrides Sub Dispose(ByVal disposing As Boolean)
        Me._thumbState.Dispose()
        MyBase.Dispose(disposing)
    End Sub
    ''' <summary>
    ''' Switches to the normal colours, redoes the layout and re-places the thumb at its current
    ''' offset.
    ''' </summary>
    Public Overrides Sub MarkSuppressed()
        Me._isSuppressed = True
        Me.BackColor = Me._themeSet.Normal.BackColor
        Me.ForeColor = Me._themeSet.Normal.AccentColor
        Me.RecalculateLayout()
        Me.PositionThumb(Me._thumbOffset)
    End Sub
    <DefaultValue(GetType(Size), "0,0")> _
    Public Property ThumbSize() As Size
        Get
            Return Me._preferredThumbSize
        End Get
        Set(ByVal newSize As Size)
            Me._preferredThumbSize = newSize
        End Set
    End Property
    <DefaultValue(GetType(BarStyleKind), "SinglePxBarWithButton")> _
    Public Property BarStyle() As BarStyleKind
        Get
            Return Me._barStyle
        End Get
        Set(ByVal style As BarStyleKind)
            ' A style change resets the position to 0; before the handle exists only the fields
            ' are reset.
            If style <> Me._barStyle Then
                Me._barStyle = style
                Me._thumbOffset = 0
                Me._value = 0
                If Me.IsHandleCreated Then
                    Me.PositionThumb(0)
                    Me.InvalidateTrack()
                End If
            End If
        End Set
    End Property
    <DefaultValue(GetType(Padding), "0,0,0,0")> _
    <Browsable(True)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property BarPadding() As Padding
        Get
            Return Me.Padding
        End Get
        Set(ByVal newPadding As Padding)
            Me.Padding = newPadding
            If Me.IsHandleCreated Then Me.RecalculateLayout()
        End Set
    End Property
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Public Property Value() As Double
        Get
            Return Me._value
        End Get
        Set(ByVal slideValue As Double)
            ' Clamps to 0..1 before converting to pixels.
            If slideValue <= 0 Then
                slideValue = 0
            Else
                If slideValue >= 1 Then slideValue = 1
            End If
            Me._value = slideValue
            ' Example: track width 100, thumb width 10 gives slide 90; Value 0.5 gives 45, and
            ' 0.25 gives CInt(22.5) = 22 because CInt rounds halves to even.
            Dim thumbPos As Integer = CInt(Me.GetSlideWidth() * Me._value)
            ' Skips repositioning and repainting when the pixel offset is unchanged, unless
            ' _valueDirty forces it.
            If thumbPos <> Me._thumbOffset OrElse Me._valueDirty Then
                Me._valueDirty = False
                Me._thumbOffset = thumbPos
                Me.PositionThumb(Me._thumbOffset)
                Me.InvalidateTrack()
            End If
        End Set
    End Property
    Protected NotOverridable Overrides ReadOnly Property DefaultSize() As Size
        Get
            Return New Size(150, 11)
        End Get
    End Property
    ''' <summary>
    ''' Range of the thumb's left edge, so its right edge never passes the end of the track.
    ''' </summary>
    Private Function GetSlideWidth() As Integer
        Return Me._trackBounds.Width - Me._thumbSize.Width
    End Function
    Private Function GetThumbRectangle() As Rectangle
        Return New Rectangle(New Point(Me._trackBounds.X + Me._thumbOffset, Me._trackBounds.Y), Me._thumbSize)
    End Function
    Protected Overrides Sub ApplyStateColors()
        Me.PositionThumb(Me._thumbOffset)
        MyBase.ApplyStateColors()
    End Sub
    Protected Overridable Sub InvalidateTrack()
        Me.Invalidate()
    End Sub
    Protected Overrides Sub OnPreferredSizeChanged()
        Me.RecalculateLayout()
        Me.InvalidateTrack()
    End Sub
    ''' <summary>
    ''' All painting goes through the _thumbState renderer over the paint bounds.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Me._thumbState.Draw(e.Graphics, Me.GetPaintBounds(), New Point(0, 0))
    End Sub
    ''' <summary>
    ''' Only the two button styles support dragging, and only with the left button after OnMouseDown
    ''' has started a drag.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Select Case Me.BarStyle
            Case BarStyleKind.SinglePxBarWithButton, BarStyleKind.MultiplePxBarWithButton
                If e.Button = MouseButtons.Left Then
                    If Me._dragging Then
                        Me.MoveThumb(e.Location, e.X - Me._dragStart.X)
                    End If
                End If
        End Select
    End Sub
    Private Sub MoveThumb(ByVal location As Point, ByVal diff As Integer)
        ' Nothing happens for a zero delta, which an integer wheel step can also produce.
        If diff = 0 Then
            Return
        End If
        Dim newThumbPosition As Integer = Me._thumbOffset + diff
        ' Example: offset 85, slide 90, delta 10 gives 95, clamped to 90, so _value becomes 1.0.
        If newThumbPosition < 0 Then
            newThumbPosition = 0
        ElseIf newThumbPosition > Me.GetSlideWidth() Then
            newThumbPosition = Me.GetSlideWidth()
        End If
        ' _dragStart moves only when the thumb moves. Once it is pinned at an edge, the pointer
        ' must come back to where the edge was reached before the thumb follows again.
        If newThumbPosition <> Me._thumbOffset Then
            Me._dragStart = location
            Me._thumbOffset = newThumbPosition
            Me.PositionThumb(newThumbPosition)
            Me.InvalidateTrack()
            ' The fraction is rebuilt from the pixel offset, so dragged values are steps of 1
            ' divided by the slide width.
            Me._value = CDbl(newThumbPosition) / CDbl(Me.GetSlideWidth())
            Dim handler As EventHandler = Me._changed
            If handler IsNot Nothing Then
                handler.Invoke(Me, EventArgs.Empty)
            End If
        End If
    End Sub
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Select Case Me.BarStyle
            Case BarStyleKind.SinglePxBarWithButton, BarStyleKind.MultiplePxBarWithButton
                ' Reacts only to presses horizontally within the track while no drag is active.
                If e.Button = MouseButtons.Left AndAlso e.X >= Me._trackBounds.Left AndAlso e.X < Me._trackBounds.Right AndAlso Not Me._dragging AndAlso Not Me.IsDisposed Then
                    Try
                        Dim pressedHandler As EventHandler = Me._pressed
                        If pressedHandler IsNot Nothing Then
                            pressedHandler.Invoke(Me, EventArgs.Empty)
                        End If
                        ' A click on the thumb just starts a drag; a click elsewhere first centres
                        ' the thumb on the pointer.
                        If Not Me.GetThumbRectangle().Contains(e.Location) Then
                            ' Example: track X 5, thumb width 10, click at X 50 gives 50 - 5 - 5 =
                            ' 40, and with slide 90 a value of about 0.444.
                            Dim newPosition As Integer = e.X - Me._trackBounds.X - (Me._thumbSize.Width \ 2)
                            If newPosition < 0 Then
                                newPosition = 0
                            ElseIf newPosition > Me.GetSlideWidth() Then
                                newPosition = Me.GetSlideWidth()
                            End If
                            Me._value = CDbl(newPosition) / CDbl(Me.GetSlideWidth())
                            Me.PositionThumb(newPosition)
                            Me._thumbOffset = newPosition
                            Me.InvalidateTrack()
                            Dim changedHandler As EventHandler = Me._changed
                            If changedHandler IsNot Nothing Then
                                ' Here changed receives the mouse arguments, whereas MoveThumb
                                ' passes EventArgs.Empty.
                                changedHandler.Invoke(Me, e)
                            End If
                        End If
                    Finally
                        ' In Finally so the drag state and mouse capture are set even if a handler
                        ' throws; capture keeps later move and up events coming to this control
                        ' when the pointer leaves it.
                        Me._dragging = True
                        Me._dragStart = e.Location
                        Me.Capture = True
                    End Try
                End If
        End Select
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        Select Case Me.BarStyle
            Case BarStyleKind.SinglePxBarWithButton, BarStyleKind.MultiplePxBarWithButton
                ' Capture is released and released is raised only when OnMouseDown had started a
                ' drag.
                If Me._dragging Then
                    Me._dragging = False
                    Me.Capture = False
                    Dim handler As EventHandler = Me._released
                    If handler IsNot Nothing Then
                        handler.Invoke(Me, EventArgs.Empty)
                    End If
                End If
        End Select
    End Sub
    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        ' Step is the larger of the slide width and 40, divided by 40 and signed by the wheel
        ' direction: slide 90 gives 2 pixels per notch, slide 30 gives 1, and a negative delta
        ' gives -2 since integer division truncates toward zero. It raises changed but not pressed
        ' or released.
        Me.MoveThumb(Point.Empty, If(Me.GetSlideWidth() < 40, 40, Me.GetSlideWidth()) \ If(e.Delta < 0, -40, 40))
    End Sub

    ''' <summary>
    ''' Draws the owner's track and thumb from the owner's layout fields, using its own ThumbOffset
    ''' rather than the owner's.
    ''' </summary>
    Friend NotInheritable Class Painter
        Public ThumbOffset As Integer
        Public Owner As SeekBar
        Public Sub New()
        End Sub
        Friend Sub PaintTrack(ByVal g As Graphics)
            Dim style As BarStyleKind = Me.Owner.BarStyle
            Dim scheme As ColorScheme
            ' The single-pixel style fills the whole background and draws one line through the
            ' vertical middle of the track in the accent colour for the current state.
            If style = BarStyleKind.SinglePxBarWithButton Then
                Me.Owner._themeSet.Normal.FillBackground(g, Me.Owner.GetPaintBounds())
                Using linePen As New Pen(Me.Owner._themeSet(Me.Owner.State).AccentColor)
                    g.DrawLine(linePen, Me.Owner._trackBounds.X, Me.Owner._trackBounds.Y + Me.Owner._trackBounds.Height \ 2, Me.Owner._trackBounds.Right, Me.Owner._trackBounds.Y + Me.Owner._trackBounds.Height \ 2)
                End Using
            Else
                Dim barPadding As Padding = Me.Owner.BarPadding
                ' The background is filled only when vertical padding leaves space around the bar;
                ' the bar then fills the track, with the border colour used when the accent is
                ' empty.
                If barPadding.Vertical > 0 Then
                    Me.Owner._themeSet.Normal.FillBackground(g, Me.Owner.GetPaintBounds())
                End If
                Using barBrush As New SolidBrush(If(Me.Owner._themeSet.Normal.AccentColor.IsEmpty, Me.Owner._themeSet.Normal.BorderColor, Me.Owner._themeSet.Normal.AccentColor))
                    g.FillRectangle(barBrush, Me.Owner._trackBounds)
                End Using
            End If
            Dim origin As New Point(Me.Owner._trackBounds.X + Me.ThumbOffset, Me.Owner._trackBounds.Y)
            scheme = Me.Owner.Thumbs(Me.Owner.State)
            ' The fill is inset one pixel on each side horizontally, and the border is then drawn
            ' over the full thumb rectangle.
            scheme.FillBackground(g, New Rectangle(origin.X + 1, origin.Y, Me.Owner._thumbSize.Width - 2, Me.Owner._thumbSize.Height))
            scheme.DrawBorder(g, New Rectangle(origin.X, origin.Y, Me.Owner._thumbSize.Width, Me.Owner._thumbSize.Height))
            ' A locked control also gets a border round its whole paint area.
            If Me.Owner.IsLocked Then
                Me.Owner._themeSet.Normal.DrawBorder(g, Me.Owner.GetPaintBounds())
            End If
        End Sub
    End Class
End Class
