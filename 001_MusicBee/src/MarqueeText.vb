' Draws one line of text in an area of an owner control. When the text is too wide and the pointer
' hovers over it, the text scrolls one pixel per timer tick (every 25 ms by default). The mode
' decides where the background comes from: Background mode uses a brush, VirtualSurface reads from
' the caller's buffer, and Surface mode keeps its own backing and compose buffers and draws text
' through a TextDrawer. ApplyLayout, SetBounds, SetText, SetHovered and SetEnabled all lead to
' RebuildText. RebuildText measures the text, adds a " ::: " loop separator, prepares the buffers
' and starts or stops the timer. Paint and _timer_Tick then copy from those buffers at the current
' _position. _lock guards buffer replacement between these paths.
Imports System.Drawing.Imaging

Friend NotInheritable Class MarqueeText
    Implements IDisposable

    ''' <summary>
    ''' Chooses the Background, VirtualSurface or Surface path in ApplyLayout, Paint, RebuildText
    ''' and the tick handler.
    ''' </summary>
    Public _mode As RenderMode2
    ''' <summary>
    ''' When the text fits, centers it instead of left-aligning it.
    ''' </summary>
    Public _centerWhenFits As Boolean = False
    ''' <summary>
    ''' When set, RebuildText doesn't invalidate or update the owner. The tick handler then builds
    ''' each frame from _cachedText in _composeBuffer instead of copying from _textBuffer.
    ''' </summary>
    Public _suspended As Boolean = False

    Private ReadOnly _ctlOwner As Control
    Private _font As Font
    Private _fontHeight As Integer
    Private _foreColor As Color
    Private _enabled As Boolean = True
    Private _hovered As Boolean = False
    ''' <summary>
    ''' Scroll offset in pixels into the rendered text. It wraps to 0 on reaching _strLen.
    ''' </summary>
    Private _position As Integer
    Private _backingTexture As FileServices.AlbumArtRenderer
    Private _composeBuffer As FileServices.AlbumArtRenderer
    Private _bufferSize As Size
    Private _backgroundBrush As Brush
    Private ReadOnly _lock As New Object
    Private _paddingBuffer As FileServices.AlbumArtRenderer
    Private _textBuffer As FileServices.AlbumArtRenderer
    Private _cachedHeight As Integer = 0
    ''' <summary>
    ''' Text area in owner coordinates. ApplyLayout offsets it by the display region; SetBounds
    ''' takes it as given.
    ''' </summary>
    Private _cachedTrackDisplayRegion As Rectangle = Rectangle.Empty
    ''' <summary>
    ''' Pixels taken off the right side of the text area when working out the strip width. SetBounds
    ''' resets it to 0.
    ''' </summary>
    Private _cachedTrackOffset As Integer = 0
    ''' <summary>
    ''' Point in _backingTexture where the strip's background is read. It is (0,0) in Background
    ''' mode.
    ''' </summary>
    Private _textureOffset As Point
    ''' <summary>
    ''' Nothing until SetText is first called. Every rebuild path is skipped while it is Nothing.
    ''' </summary>
    Private _scrollingText As String = Nothing
    Private _scrollingTextContent As String
    ''' <summary>
    ''' Two copies of the content joined by two spaces. Drawn at -_position, the second copy runs on
    ''' after the first when the scroll wraps.
    ''' </summary>
    Private _cachedText As String
    ''' <summary>
    ''' Pixel width of one scroll period, meaning the content including its separator. Outside
    ''' Surface mode, when the text fits, it is the strip width instead.
    ''' </summary>
    Private _strLen As Integer
    Private _textDrawer As TextDrawer
    Private ReadOnly _timer As New Timer()

#Region "Construtors"
    Public Sub New(ctlOwner As Control)
        _ctlOwner = ctlOwner
        _timer.Interval = 25
        AddHandler _timer.Tick, AddressOf _timer_Tick
    End Sub
#End Region

#Region "Interface"

    ''' <summary>
    ''' _enabled is cleared first so that any Paint or tick that still runs draws nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _enabled = False
        If _timer IsNot Nothing Then _timer.Dispose()
        _paddingBuffer.ylq()
        _textBuffer.ylq()
        If _backgroundBrush IsNot Nothing Then _backgroundBrush.Dispose()
        ' In VirtualSurface mode _backingTexture is the caller's buffer, so only Surface mode
        ' releases it.
        If _mode = RenderMode2.Surface Then
            _backingTexture.ylq()
        End If
        _composeBuffer.ylq()
    End Sub

    ''' <summary>
    ''' Any mode other than Background drops the brush, so the RebuildText callbacks read the
    ''' background from _backingTexture instead.
    ''' </summary>
    Public Sub Configure(foreColor As Color, mode As RenderMode2, font As Font, drawer As TextDrawer)
        _foreColor = foreColor
        _mode = mode

        If (mode <> RenderMode2.Background) AndAlso (_backgroundBrush IsNot Nothing) Then
            _backgroundBrush.Dispose()
            _backgroundBrush = Nothing
        End If

        _textDrawer = drawer
        _font = font
        _fontHeight = DisplayScale.GetFontHeight(font)
    End Sub

    ''' <summary>
    ''' Records the text area and prepares the background for the current mode. Set the mode with
    ''' Configure before calling this.
    ''' </summary>
    Public Sub ApplyLayout(textureBuffer As FileServices.AlbumArtRenderer, displayRegion As Rectangle, textureRegion As Rectangle, trackOffset As Integer, trackWidth As Integer, forceRefresh As Boolean)
        Dim widthChanged As Boolean = textureRegion.Width <> _cachedTrackDisplayRegion.Width
        ' Counts changes to vertical position, heights and track offset. A width change is tracked
        ' on its own, so in Background mode a width change alone does not rebuild the texture
        ' brush.
        Dim layoutChanged As Boolean = ((displayRegion.Y + textureRegion.Y) <> _cachedTrackDisplayRegion.Y) OrElse (textureRegion.Height <> _cachedTrackDisplayRegion.Height) OrElse (displayRegion.Height <> _cachedHeight) OrElse (trackOffset <> _cachedTrackOffset)

        _cachedHeight = displayRegion.Height
        _cachedTrackDisplayRegion = New Rectangle(New Point(displayRegion.X + textureRegion.X, displayRegion.Y + textureRegion.Y), textureRegion.Size)
        _cachedTrackOffset = trackOffset

        Select Case _mode
            Case RenderMode2.Background
                If layoutChanged OrElse forceRefresh Then
                    ' Copies a trackWidth by font-height slice of the buffer at
                    ' textureRegion.Location. The brush then fills areas starting at (0,0) in the
                    ' same frame.
                    Using texture As New Bitmap(trackWidth, _fontHeight, PixelFormat.Format32bppPArgb)
                        Using gr As Graphics = Graphics.FromImage(texture)
                            textureBuffer.ymd(gr, New Rectangle(0, 0, trackWidth, _fontHeight), textureRegion.Location)
                        End Using
                        If _backgroundBrush IsNot Nothing Then _backgroundBrush.Dispose()
                        ' cache the texture image in a TextureBrush
                        _backgroundBrush = New TextureBrush(texture)
                    End Using
                End If
                _textureOffset = New Point(0, 0)
            Case RenderMode2.VirtualSurface
                _backingTexture = textureBuffer
                _textureOffset = textureRegion.Location
            Case RenderMode2.Surface
                SyncLock _lock
                    ' Surface buffers only grow. They are recreated when ylu() is true or when the
                    ' region is wider than yly() or taller than yma(). _bufferSize keeps the real
                    ' region so Paint copies only that part.
                    If _backingTexture.ylu() OrElse (textureRegion.Width > _backingTexture.yly()) OrElse (textureRegion.Height > _backingTexture.yma()) Then
                        ' need to create a larger cache for the source textureBuffer
                        _backingTexture.ylq()
                        _backingTexture = New FileServices.AlbumArtRenderer(textureRegion.Size)
                        _composeBuffer.ylq()
                        _composeBuffer = New FileServices.AlbumArtRenderer(textureRegion.Size)
                    End If
                    _bufferSize = textureRegion.Size
                End SyncLock
        End Select

        ' A forced refresh passes False as resetPosition, so a hovered text keeps scrolling from
        ' where it was.
        If layoutChanged Or widthChanged OrElse forceRefresh Then
            If _scrollingText IsNot Nothing Then
                RebuildText(Not forceRefresh)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses _lock so the callback is not replaced while Paint or a tick draws from _backingTexture.
    ''' </summary>
    Public Sub SetPaintCallback(callback As FileServices.PaintCallback)
        SyncLock _lock
            _backingTexture.yme(callback)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Switches to a solid background color. This needs no texture, and ApplyLayout won't rebuild
    ''' this brush unless the layout changes.
    ''' </summary>
    Public Sub Configure(backColor As Color, foreColor As Color, font As Font)
        If _backgroundBrush IsNot Nothing Then _backgroundBrush.Dispose()
        _backgroundBrush = New SolidBrush(backColor)
        _mode = RenderMode2.Background
        _foreColor = foreColor
        _font = font
        _fontHeight = DisplayScale.GetFontHeight(font)
    End Sub

    ''' <summary>
    ''' Clears the offset and rebuilds only when the area actually changes.
    ''' </summary>
    Public Sub SetBounds(displayRegion As Rectangle)
        _cachedTrackOffset = 0

        If displayRegion <> _cachedTrackDisplayRegion Then
            _cachedTrackDisplayRegion = displayRegion
            If _scrollingText IsNot Nothing Then
                RebuildText(True)
            End If
        End If
    End Sub

    Public Function GetScrollInterval() As Integer
        Return _timer.Interval
    End Function

    ''' <summary>
    ''' Sets the milliseconds per one-pixel scroll step.
    ''' </summary>
    Public Sub SetScrollInterval(value As Integer)
        _timer.Interval = value
    End Sub

    Public Function IsHovered() As Boolean
        Return _hovered
    End Function

    ''' <summary>
    ''' Hover is what starts scrolling, because RebuildText starts the timer only while hovered.
    ''' Leaving hover rebuilds and resets _position to 0.
    ''' </summary>
    Public Sub SetHovered(value As Boolean)
        If value <> _hovered Then
            _hovered = value
            If (_enabled) AndAlso (_scrollingText IsNot Nothing) Then RebuildText(True)
        End If
    End Sub

    Public Function IsEnabled() As Boolean
        Return _enabled
    End Function

    ''' <summary>
    ''' Disabling stops the timer and invalidates the area. Paint draws nothing while disabled, so
    ''' the text disappears.
    ''' </summary>
    Public Sub SetEnabled(value As Boolean)
        If value <> _enabled Then
            _enabled = value

            If _enabled Then
                If _scrollingText IsNot Nothing Then RebuildText(True)
            Else
                _timer.Stop()
                _ctlOwner.Invalidate(_cachedTrackDisplayRegion)
            End If
        End If
    End Sub

    ''' <summary>
    ''' text must not be Nothing. The ordinal comparison means setting the same text again does not
    ''' restart the scroll.
    ''' </summary>
    Public Sub SetText(text As String)
        text = text.Replace(vbCr, "").Replace(vbLf, "")
        If String.Compare(text, _scrollingText, StringComparison.Ordinal) <> 0 Then
            _scrollingText = text

            If IsEnabled() Then RebuildText(True)
        End If
    End Sub

    ''' <summary>
    ''' Surface mode builds the frame in _composeBuffer and copies it. Other modes draw only when
    ''' _textBuffer.ylv() is true.
    ''' </summary>
    Public Sub Paint(g As Graphics, clipRect As Rectangle)
        If IsEnabled() Then
            If _mode = RenderMode2.Surface Then
                SyncLock _lock
                    _composeBuffer.yme(New FileServices.PaintCallback(Sub(gr As Graphics)
                                                                          _backingTexture.ymd(gr, New Point(0, 0))
                                                                          ' The text is centered only if _centerWhenFits is
                                                                          ' set and _strLen fits in the area.
                                                                          _textDrawer.Invoke(gr, _scrollingTextContent, _position, If(Not _centerWhenFits OrElse _strLen > _cachedTrackDisplayRegion.Width, ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter))
                                                                      End Sub))
                    _composeBuffer.ymd(g, New Rectangle(_cachedTrackDisplayRegion.Location, _bufferSize), New Point())
                End SyncLock
            ElseIf _textBuffer.ylv() Then
                Dim clipRegion As Rectangle = _cachedTrackDisplayRegion
                clipRegion.Width = clipRegion.Width - _cachedTrackOffset

                ' When the text fits or is at position 0, one copy is enough. It is clipped to
                ' clipRect unless clipRect is empty.
                If _strLen <= clipRegion.Width OrElse _position = 0 Then
                    _textBuffer.ymd(g, If(clipRect.IsEmpty, clipRegion, Rectangle.Intersect(clipRegion, clipRect)), New Point())
                    Return
                End If

                ' Example: _strLen 300, _position 250 and a strip width of 200. The first copy
                ' takes 50 px from x=250, and the second fills the remaining 150 px from the start
                ' of the buffer, so the loop joins with no gap.
                Dim shiftTextLength As Integer = _strLen - _position
                If shiftTextLength > clipRegion.Width Then shiftTextLength = clipRegion.Width

                _textBuffer.ymd(g, New Rectangle(clipRegion.Location, New Size(shiftTextLength, _fontHeight)), New Point(_position, 0))
                If shiftTextLength < clipRegion.Width Then
                    _textBuffer.ymd(g, New Rectangle(New Point(clipRegion.X + shiftTextLength, clipRegion.Y), New Size(clipRegion.Width - shiftTextLength, _fontHeight)), New Point())
                End If
                ' Redraws the padding-width background strip over the left edge after the shifted
                ' text.
                _paddingBuffer.ymd(g, New Rectangle(clipRegion.Location, _paddingBuffer.ylw()), New Point())
            End If
        End If
    End Sub

#End Region


#Region "Private"

    ''' <summary>
    ''' resetPosition matters only in the hovered, scrolling case. When not hovered, _position
    ''' always returns to 0.
    ''' </summary>
    Private Sub RebuildText(resetPosition As Boolean)
        SyncLock _lock
            _timer.Stop()
            If Not IsHovered() Then _position = 0

            _scrollingTextContent = _scrollingText
            _strLen = TextRenderHelper.MeasureText(_scrollingText, _font).Width
            ' Surface mode always restarts at 0. _strLen is measured up to and including the
            ' separator, then a second copy of the text is appended so the drawer has text to show
            ' as one period wraps.
            If _mode = RenderMode2.Surface Then
                _position = 0
                If _strLen > _cachedTrackDisplayRegion.Width Then
                    _scrollingTextContent &= "   ::: "
                    _strLen = TextRenderHelper.MeasureText(_scrollingTextContent, _font).Width
                    _scrollingTextContent &= "  " & _scrollingText
                    If IsEnabled() AndAlso IsHovered() Then _timer.Start()
                End If
            Else
                Dim stripWidth As Integer = _cachedTrackDisplayRegion.Width - _cachedTrackOffset
                If _strLen > stripWidth Then
                    ' Text that already ends in ":::" gets only a space, so the separator is not
                    ' doubled.
                    If _scrollingTextContent.EndsWith(":::", StringComparison.Ordinal) Then
                        _scrollingTextContent &= " "
                    Else
                        _scrollingTextContent &= "   ::: "
                    End If

                    _strLen = TextRenderHelper.MeasureText(_scrollingTextContent, _font).Width
                End If
                _cachedText = _scrollingTextContent & "  " & _scrollingTextContent

                Dim needsScroll As Boolean = _strLen > stripWidth
                ' if the scrolling text will fit in the width of the track, then that becomes the entire text width
                If Not needsScroll Then _strLen = stripWidth

                ' resize the scrolling textbuffers if necessary
                If (_strLen > _textBuffer.yly()) OrElse (_textBuffer.yma() <> _fontHeight) Then
                    _paddingBuffer.ylq()
                    _paddingBuffer = New FileServices.AlbumArtRenderer(New Size(TextRenderHelper.GetPaddingOffset(_font, TextFlags.NoPrefix), _fontHeight))
                    _textBuffer.ylq()
                    _textBuffer = New FileServices.AlbumArtRenderer(New Size(_strLen, _fontHeight))
                End If

                ' Nothing is rendered while disabled or when the strip width is zero or less.
                If IsEnabled() AndAlso stripWidth > 0 Then
                    _paddingBuffer.yme(New FileServices.PaintCallback(Sub(gr As Graphics)
                                                                          Dim area As New Rectangle(New Point(0, 0), _paddingBuffer.ylw())
                                                                          If _backgroundBrush IsNot Nothing Then
                                                                              gr.FillRectangle(_backgroundBrush, area)
                                                                          Else
                                                                              _backingTexture.ymd(gr, area, _textureOffset)
                                                                          End If
                                                                      End Sub))
                    _textBuffer.yme(New FileServices.PaintCallback(Sub(gr As Graphics)
                                                                       Dim fillArea As New Rectangle(0, 0, stripWidth, _fontHeight)
                                                                       Dim textArea As Rectangle = fillArea
                                                                       Dim trimming As TextTrimming = TextTrimming.None
                                                                       Dim alignment As HorizontalAlignment = HorizontalAlignment.Left
                                                                       ' Hovered, overflowing text is rendered at full
                                                                       ' length so it can scroll. Fitting text may be
                                                                       ' centered. Otherwise the text is trimmed with an
                                                                       ' ellipsis to the strip, so overflowing text that
                                                                       ' isn't hovered shows an ellipsis.
                                                                       If IsHovered() AndAlso needsScroll Then
                                                                           fillArea.Width = _strLen + 1
                                                                           textArea.Width = _strLen
                                                                       ElseIf _centerWhenFits AndAlso Not needsScroll Then
                                                                           textArea.Width = stripWidth
                                                                           alignment = HorizontalAlignment.Center
                                                                       Else
                                                                           trimming = TextTrimming.Ellipsis
                                                                       End If
                                                                       If _backgroundBrush IsNot Nothing Then
                                                                           gr.FillRectangle(_backgroundBrush, fillArea)
                                                                       Else
                                                                           ' Limits the fill so reading at _textureOffset stays
                                                                           ' within the yly() width of _backingTexture.
                                                                           If _textureOffset.X + fillArea.Width > _backingTexture.yly() Then
                                                                               fillArea.Width = _backingTexture.yly() - _textureOffset.X
                                                                           End If
                                                                           If fillArea.Width > 0 Then
                                                                               _backingTexture.ymd(gr, fillArea, _textureOffset)
                                                                           End If
                                                                       End If
                                                                       TextRenderHelper.DrawText(gr, _scrollingTextContent, _font, _foreColor, textArea, alignment, TextFlags.NoPrefix, trimming)
                                                                   End Sub))
                    ' The timer starts only when hovered and overflowing. Otherwise an invalidate
                    ' lets Paint show the static text.
                    If IsHovered() AndAlso _strLen > stripWidth Then
                        If resetPosition Then _position = 0
                        If Not _suspended Then
                            _ctlOwner.Invalidate(_cachedTrackDisplayRegion)
                            If Not Program.NeedsInvoke() Then _ctlOwner.Update()
                        End If
                        ' Off the UI thread, the Update and the timer start are handed to a task
                        ' that runs them through Program.InvokeOnUi.
                        If Not Program.NeedsInvoke() Then
                            _timer.Start()
                        Else
                            Task.Factory.StartNew(Sub()
                                                      Program.InvokeOnUi(New MethodInvoker(Sub()
                                                                                               If Not _suspended Then _ctlOwner.Update()
                                                                                               _timer.Start()
                                                                                           End Sub))
                                                  End Sub)
                        End If
                    Else
                        _ctlOwner.Invalidate(_cachedTrackDisplayRegion)
                    End If
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each tick draws one frame, then moves _position on by one pixel and wraps it at _strLen. An
    ''' exception skips that tick's advance.
    ''' </summary>
    Private Sub _timer_Tick(sender As Object, e As EventArgs)
        If IsEnabled() Then
            Try
                ' Draws straight to the owner and always left-aligns, because only overflowing
                ' text scrolls.
                If _mode = RenderMode2.Surface Then
                    SyncLock _lock
                        _composeBuffer.yme(New FileServices.PaintCallback(Sub(gr As Graphics)
                                                                              _backingTexture.ymd(gr, New Point(0, 0))
                                                                              _textDrawer.Invoke(gr, _scrollingTextContent, _position, ContentAlignment.MiddleLeft)
                                                                          End Sub))

                        Using g As Graphics = _ctlOwner.CreateGraphics()
                            _composeBuffer.ymd(g, New Rectangle(_cachedTrackDisplayRegion.Location, _bufferSize), New Point())
                        End Using
                    End SyncLock
                ElseIf _suspended Then
                    ' Grows _composeBuffer to the strip width if needed. It layers the background,
                    ' the doubled text at -_position and the padding strip, then copies the frame
                    ' to the owner in a single draw.
                    Dim area As Rectangle = _cachedTrackDisplayRegion
                    area.Width = area.Width - _cachedTrackOffset
                    If _composeBuffer.yly() < area.Width Then
                        _composeBuffer.ylq()
                        _composeBuffer = New FileServices.AlbumArtRenderer(area.Size)
                    End If
                    _composeBuffer.yme(New FileServices.PaintCallback(Sub(gr As Graphics)
                                                                          _backingTexture.ymd(gr, New Rectangle(0, 0, area.Width, area.Height), _textureOffset)
                                                                          TextRenderer.DrawText(gr, _cachedText, _font, New Point(-_position, 0), _foreColor, TextFormatFlags.NoPrefix)
                                                                          _paddingBuffer.ymd(gr, New Point(0, 0))
                                                                      End Sub))

                    Using g As Graphics = _ctlOwner.CreateGraphics()
                        _composeBuffer.ymd(g, area, New Point())
                    End Using
                Else
                    ' Uses the same two-part wrap copy as Paint, followed by the padding strip.
                    Dim clipRegion As Rectangle = _cachedTrackDisplayRegion
                    clipRegion.Width = clipRegion.Width - _cachedTrackOffset

                    Dim shiftTextLength As Integer = _strLen - _position

                    If shiftTextLength > clipRegion.Width Then shiftTextLength = clipRegion.Width

                    Using g As Graphics = _ctlOwner.CreateGraphics()
                        _textBuffer.ymd(g, New Rectangle(clipRegion.Left, clipRegion.Top, shiftTextLength, clipRegion.Height), New Point(_position, 0))

                        If shiftTextLength < clipRegion.Width Then
                            _textBuffer.ymd(g, New Rectangle(clipRegion.Left + shiftTextLength, clipRegion.Top, clipRegion.Width - shiftTextLength, clipRegion.Height), New Point(0, 0))
                        End If
                        _paddingBuffer.ymd(g, New Rectangle(clipRegion.Location, _paddingBuffer.ylw()), New Point())
                    End Using
                End If

                ' increment the position and reset to zero if >= the dispText length
                _position += 1
                If _position >= _strLen Then _position = 0
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region

End Class
