' Draws one line of text inside a rectangle of a parent control and, when the text is wider than
' the space and Active is set, scrolls it leftward on a timer, wrapping around behind a ":::"
' separator. Callers pick the font, colours and background with SetConfiguration, place the text
' area with RefitControls, and supply text with SetText; the parent's paint code then calls
' DrawText. SetTextImage renders the text once into an off-screen bitmap, or in Custom mode only
' prepares the string, and starts the timer when scrolling is needed. Each tick either scrolls the
' parent's pixels one column and paints the newly exposed column, or repaints the whole custom
' buffer. tickCount, textWidth and displayBounds are shared by all of these steps.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Namespace Controls
    Friend Class Marquee
        Implements IDisposable


        ''' <summary>
        ''' The 25 ms timer is created here, but only SetTextImage starts it, and only when the text
        ''' overflows while the marquee is visible and active.
        ''' </summary>
        Public Sub New(ByVal parent As Control)
            Me.parent = parent
            timer.Interval = 25
            AddHandler timer.Tick, AddressOf timer_Tick
        End Sub


        ' Sets the control's basic configuration.
        Public Sub SetConfiguration(ByVal foreColor As Color, ByVal backgroundType As MarqueeBackgroundType, ByVal font As Font, Optional ByVal textPaintHandler As DrawTextHandler = Nothing)
            ' This only stores settings and measures the font height, which sizes every buffer and
            ' brush; nothing is redrawn until RefitControls or SetText runs. Custom mode draws
            ' text only through textPaintHandler.
            Me.foreColor = foreColor
            Me.BackgroundType = backgroundType
            Me.textPaintHandler = textPaintHandler
            Me.font = font
            fontHeight = Display.GetFontHeight(font)
        End Sub


        Public Sub RefitControls(ByVal background As Win32.GdiBitmap, ByVal parentBounds As Rectangle, ByVal bounds As Rectangle, ByVal rightMargin As Integer, Optional ByVal brushWidth As Integer = 1, Optional ByVal forceRefresh As Boolean = False)
            ' newHeight covers every change to the vertical strip the brush was sampled from: the
            ' absolute top, the height, the parent's height or the right margin. Only these
            ' changes, or forceRefresh, rebuild the brush.
            Dim newHeight As Boolean = parentBounds.Y + bounds.Y <> displayBounds.Y OrElse bounds.Height <> displayBounds.Height OrElse parentBounds.Height <> parentHeight OrElse rightMargin <> Me.rightMargin
            Dim newWidth As Boolean = bounds.Width <> displayBounds.Width
            parentHeight = parentBounds.Height
            ' displayBounds is in the parent's coordinates; for example, parentBounds at (10,40)
            ' and bounds at (5,3) give a top-left corner of (15,43).
            displayBounds = New Rectangle(New Point(parentBounds.X + bounds.X, parentBounds.Y + bounds.Y), bounds.Size)

            Me.rightMargin = rightMargin

            Select Case BackgroundType
                Case MarqueeBackgroundType.Brush
                    If newHeight OrElse forceRefresh Then
                        ' The brush is a slice of the background, brushWidth by fontHeight, taken
                        ' at bounds.Location; a TextureBrush tiles by default, so it covers text
                        ' of any width.
                        Using brushBuffer As New Bitmap(brushWidth, fontHeight, Imaging.PixelFormat.Format32bppPArgb)
                            Using g As Graphics = Graphics.FromImage(brushBuffer)
                                background.Render(g, New Rectangle(0, 0, brushWidth, fontHeight), bounds.Location)
                            End Using
                            If backgroundBrush IsNot Nothing Then backgroundBrush.Dispose()
                            backgroundBrush = New TextureBrush(brushBuffer)
                        End Using
                    End If
                    backgroundOffset = New Point(0, 0)

                Case MarqueeBackgroundType.Parent
                    ' Parent mode keeps the caller's bitmap and the offset into it; the text
                    ' buffer is later filled by copying from that offset.
                    Me.background = background
                    backgroundOffset = bounds.Location

                Case MarqueeBackgroundType.Custom
                    SyncLock backgroundLock
                        ' Custom bitmaps only grow: they are replaced when missing or too small,
                        ' and backgroundSize records the size actually in use, so a smaller area
                        ' reuses the larger bitmaps.
                        If Me.background.IsNothing OrElse bounds.Width > Me.background.Width OrElse bounds.Height > Me.background.Height Then
                            Me.background.Dispose()
                            Me.background = New Win32.GdiBitmap(bounds.Size)
                            backgroundBuffer.Dispose()
                            backgroundBuffer = New Win32.GdiBitmap(bounds.Size)
                        End If
                        backgroundSize = bounds.Size
                    End SyncLock
            End Select

            ' The text image depends on position and size, so it is rebuilt after any of these
            ' changes, but only once text has been set.
            If newHeight Or newWidth OrElse forceRefresh Then
                If sourceText IsNot Nothing Then SetTextImage()
            End If
        End Sub


        ' Sets the function that will render the content for the custom background bitmap.
        Public Sub SetCustomBackground(ByVal paintHandler As Win32.BitmapGraphicHandler)
            ' Custom mode only: background must already have been allocated by RefitControls, and
            ' the lock keeps this from overlapping a buffered draw or tick.
            SyncLock backgroundLock
                Me.background.SetImage(paintHandler)
            End SyncLock
        End Sub


        ''' <summary>
        ''' Simpler setup with a solid back colour: it forces Brush mode, so the text buffer is
        ''' filled with that colour before the text is drawn.
        ''' </summary>
        Public Sub SetConfiguration(ByVal backColor As Color, ByVal foreColor As Color, ByVal font As Font)
            ' Any earlier brush is disposed first.
            If backgroundBrush IsNot Nothing Then backgroundBrush.Dispose()
            backgroundBrush = New SolidBrush(backColor)
            BackgroundType = MarqueeBackgroundType.Brush
            Me.foreColor = foreColor
            Me.font = font
            fontHeight = Display.GetFontHeight(font)
        End Sub


        ''' <summary>
        ''' Repositioning without a background bitmap: clears the right margin and redraws only when
        ''' the rectangle itself changed.
        ''' </summary>
        Public Sub RefitControls(ByVal bounds As Rectangle)
            rightMargin = 0
            If bounds <> displayBounds Then
                displayBounds = bounds
                If sourceText IsNot Nothing Then SetTextImage()
            End If
        End Sub


        ''' <summary>
        ''' Clearing isVisible makes DrawText and the tick do nothing. background and
        ''' backgroundBuffer are disposed only in Custom mode, where RefitControls created them; in
        ''' Parent mode, background is the bitmap the caller handed in.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            isVisible = False

            If timer IsNot Nothing Then timer.Dispose()
            drawingBuffer.Dispose()
            If backgroundBrush IsNot Nothing Then backgroundBrush.Dispose()

            If BackgroundType = MarqueeBackgroundType.Custom Then
                background.Dispose()
                backgroundBuffer.Dispose()
            End If
        End Sub


        ' Gets or sets the timer interval in milliseconds.
        Public Property TimerInterval() As Integer
            Get
                Return timer.Interval
            End Get
            Set(ByVal value As Integer)
                timer.Interval = value
            End Set
        End Property


        ' Gets or sets whether the display should be scrolling the text or only draw the visible portion of it
        Public Property Active() As Boolean
            Get
                Return isActive
            End Get
            Set(ByVal value As Boolean)
                ' Toggling re-renders, so the text switches between a scrolling image and a
                ' static, ellipsis-trimmed one; turning it off also resets tickCount to 0 in
                ' SetTextImage.
                If value <> isActive Then
                    isActive = value
                    If isVisible AndAlso sourceText IsNot Nothing Then SetTextImage()
                End If
            End Set
        End Property


        ' Gets or sets whether the display text is visible.
        Public Property Visible() As Boolean
            Get
                Return isVisible
            End Get
            Set(ByVal value As Boolean)
                If value <> isVisible Then
                    isVisible = value
                    ' Showing renders the current text afresh; hiding stops the timer and
                    ' invalidates the area so the parent repaints it without the text.
                    If isVisible Then
                        If sourceText IsNot Nothing Then SetTextImage()
                    Else
                        timer.Stop()
                        parent.Invalidate(displayBounds)
                    End If
                End If
            End Set
        End Property


        ' Gets the currently displayed text.
        Public ReadOnly Property Text() As String
            Get
                Return sourceText
            End Get
        End Property


        ' Sets the content for the marquee text. 
        Public Sub SetText(ByVal value As String)
            ' The ordinal comparison makes a repeated call with the same text a no-op that keeps
            ' the scroll position. Text set while hidden is stored and rendered when Visible
            ' becomes True.
            If String.Compare(value, sourceText, System.StringComparison.Ordinal) = 0 Then Exit Sub
            sourceText = value
            If Visible Then SetTextImage()
        End Sub


        ' Draws the text onto the specified Graphics context.
        Public Sub DrawText(ByVal g As Graphics, Optional ByVal clipRect As Rectangle = Nothing)
            If Not Visible Then Exit Sub

            Select Case BackgroundType
                Case MarqueeBackgroundType.Custom
                    ' This is slow, a custom background requires a double-buffer...
                    SyncLock backgroundLock
                        backgroundBuffer.SetImage(New Win32.BitmapGraphicHandler(Sub(g2 As Graphics)
                                                                                     background.Render(g2, New Point(0, 0))
                                                                                     ' Custom mode centres the text only when Centered is
                                                                                     ' set and the text fits; otherwise the handler gets
                                                                                     ' left alignment and tickCount as its scroll offset.
                                                                                     textPaintHandler(g2, formatedText, tickCount, If(Centered AndAlso textWidth <= displayBounds.Width, ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft))
                                                                                 End Sub))
                        ' backgroundSize, not the possibly larger bitmap size, limits how much of
                        ' the buffer is copied.
                        backgroundBuffer.Render(g, New Rectangle(displayBounds.Location, backgroundSize), New Point(0, 0))
                    End SyncLock
                                      
                Case Else               
                    If drawingBuffer.IsNotNothing Then
                        Dim bounds = displayBounds

                        ' The right margin is excluded, so the text never paints over it.
                        bounds.Width -= rightMargin

                        ' Text that fits, or a scroll sitting at offset 0, is copied in one piece,
                        ' clipped to clipRect when one is given.
                        If textWidth <= bounds.Width OrElse tickCount = 0 Then
                            drawingBuffer.Render(g, If(clipRect.IsEmpty, bounds, Rectangle.Intersect(bounds, clipRect)), New Point(0, 0))
                        Else
                            ' ticking left pointing to the right, draw the right part to the left of the available display
                            Dim xOffset = (textWidth - tickCount)

                            ' The two copies wrap the scroll. For example, textWidth 300, width
                            ' 180 and tickCount 200 give xOffset 100, so buffer columns 200 to 299
                            ' fill the left 100 px and columns 0 to 79 fill the remaining 80. At
                            ' tickCount 50, xOffset is capped at 180 and one copy is enough.
                            If xOffset > bounds.Width Then xOffset = bounds.Width
                            drawingBuffer.Render(g, New Rectangle(bounds.Location, New Size(xOffset, fontHeight)), New Point(tickCount, 0))
                            If xOffset < bounds.Width Then drawingBuffer.Render(g, New Rectangle(New Point(bounds.X + xOffset, bounds.Y), New Size(bounds.Width - xOffset, fontHeight)), New Point(0, 0))
                        End If
                    End If
            End Select
        End Sub


        ' Creates a new display text image.
        Private Sub SetTextImage()
            ' The timer is stopped first and restarted only if the new text still needs to scroll;
            ' an inactive marquee also returns to offset 0.
            timer.Stop()
            If Not Active Then tickCount = 0
            formatedText = sourceText

            textWidth = TextRendering.MeasureText(sourceText, font).Width

            ' Custom mode prepares no bitmap here, only the string and its width for
            ' textPaintHandler. Overflowing text becomes the text, the separator, two spaces and
            ' the text again, while textWidth measures only the first copy plus the separator,
            ' which is the distance after which tickCount wraps.
            If BackgroundType = MarqueeBackgroundType.Custom Then
                tickCount = 0
                If textWidth > displayBounds.Width Then
                    formatedText &= "   ::: "
                    textWidth = TextRendering.MeasureText(formatedText, font).Width
                    formatedText &= "  " & sourceText

                    If Visible AndAlso Active Then
                        timer.Start()
                    End If
                End If
            Else
                ' Overflow is judged against the full width and scrolling against the width left
                ' after the margin; for example, with width 200, margin 20 and text 190 px wide,
                ' no separator is added, but the text still scrolls because 190 > 180.
                Dim displayWidth = displayBounds.Width - rightMargin
                Dim overFlow = textWidth > displayBounds.Width

                If overFlow Then
                    ' Text already ending in ":::" gets only a space, so the separator is not
                    ' doubled.
                    If formatedText.EndsWith(":::", System.StringComparison.Ordinal) Then
                        formatedText &= " "
                    Else
                        formatedText &= "   ::: "
                    End If
                    textWidth = TextRendering.MeasureText(formatedText, font).Width
                End If

                Dim scroll = textWidth > displayWidth
                Dim preCenter = False

                ' Fitting text makes the buffer exactly displayWidth wide. preCenter catches
                ' centred text that would reach into the margin: with width 200, margin 20 and
                ' text 170, (31 \ 2) + 170 = 185 ≥ 180, so the text is right-aligned within 180. A
                ' 150 px text gives 175 and stays centred over the full 200.
                If Not scroll Then
                    If Centered AndAlso rightMargin > 0 AndAlso ((displayBounds.Width - textWidth + 1) \ 2 + textWidth) >= displayWidth Then
                        preCenter = True
                    End If
                    textWidth = displayWidth
                End If

                ' The buffer grows when wider text needs it or the font height changed; otherwise
                ' it is reused and may be wider than textWidth.
                If textWidth > drawingBuffer.Width OrElse drawingBuffer.Height <> fontHeight Then
                    drawingBuffer.Dispose()
                    drawingBuffer = New Win32.GdiBitmap(New Size(textWidth, fontHeight))
                End If

                ' Nothing is drawn while hidden or when the margin leaves no width; a later change
                ' of visibility or fit calls this again.
                If Visible AndAlso displayWidth > 0 Then
                    drawingBuffer.SetImage(New Win32.BitmapGraphicHandler(
                        Sub(g As Graphics)
                            ' textClipSize is the area filled with background, and displayClip is
                            ' the box the text is laid out in; both start at the usable width.
                            Dim textClipSize = New Rectangle(0, 0, displayWidth, fontHeight)
                            Dim displayClip = textClipSize
                            Dim trimming = TextTrimStyle.Clip
                            Dim alignment = HorizontalAlignment.Left

                            If Active AndAlso scroll Then
                                ' fill a background rect that's 1 pixel wider to overwrite the remaining text pixel after it scrolls
                                textClipSize.Width = textWidth + 1
                                displayClip.Width = textWidth
                            ElseIf Centered AndAlso Not scroll Then
                                ' Centred text normally centres over the whole width, margin
                                ' included; preCenter instead right-aligns it within the usable
                                ' width.
                                If preCenter Then
                                    displayClip.Width = displayWidth
                                    alignment = HorizontalAlignment.Right
                                Else
                                    displayClip.Width = displayBounds.Width
                                    alignment = HorizontalAlignment.Center
                                End If
                            Else
                                ' Every other case, whether overflowing text while inactive or
                                ' uncentred text that fits, is drawn with an end ellipsis.
                                trimming = TextTrimStyle.EndEllipsis
                            End If

                            If backgroundBrush IsNot Nothing Then
                                g.FillRectangle(backgroundBrush, textClipSize)
                            Else
                                ' Without a brush, the Parent background is copied from
                                ' backgroundOffset, clipped at the bitmap's right edge, and the
                                ' same strip is repeated side by side until the full width is
                                ' covered; for example, a 500 px bitmap, offset 400 and width 301
                                ' give pieces of 100, 100, 100 and 1 px.
                                Dim totalWidth = textClipSize.Width
                                If backgroundOffset.X + textClipSize.Width > background.Width Then textClipSize.Width = background.Width - backgroundOffset.X
                                If textClipSize.Width > 0 Then
                                    Do
                                        background.Render(g, textClipSize, backgroundOffset)
                                        textClipSize.X = textClipSize.Right
                                        totalWidth -= textClipSize.Width
                                        If totalWidth <= 0 Then Exit Do
                                        If totalWidth < textClipSize.Width Then textClipSize.Width = totalWidth
                                    Loop
                                End If
                            End If
                            TextRendering.DrawText(g, formatedText, font, foreColor, displayClip, alignment, TextPaddingStyle.Standard, trimming)
                        End Sub))
                    ' Invalidate makes the parent repaint through DrawText, and Update forces that
                    ' paint now, so the full image is on screen before the first tick starts
                    ' scrolling it.
                    parent.Invalidate(displayBounds)
                    If Active AndAlso textWidth > displayWidth Then
                        tickCount = 0
                        parent.Update()
                        timer.Start()
                    End If
                End If
            End If
        End Sub


        ' Performs the marquee action.
        Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            ' The Windows Forms timer runs this on the UI thread every TimerInterval ms, 25 by
            ' default, so the non-custom path moves the text 40 px per second.
            If Not Visible Then Exit Sub
            Try
                If BackgroundType = MarqueeBackgroundType.Custom Then
                    SyncLock backgroundLock
                        ' Custom mode repaints the whole buffer on every tick, background first
                        ' and then the text at the current offset, and copies it straight to the
                        ' parent's surface.
                        backgroundBuffer.SetImage(New Win32.BitmapGraphicHandler(Sub(g As Graphics)
                                                                                     background.Render(g, New Point(0, 0))
                                                                                     textPaintHandler(g, formatedText, tickCount, ContentAlignment.MiddleLeft)
                                                                                 End Sub))
                        Using g As Graphics = parent.CreateGraphics
                            backgroundBuffer.Render(g, New Rectangle(displayBounds.Location, backgroundSize), New Point(0, 0))
                        End Using
                    End SyncLock
                    ' Render final text segment onto back buffer and copy that onto the screen
                Else
                    Dim bounds = displayBounds

                    bounds.Width -= rightMargin

                    ' ScrollWindow shifts the on-screen pixels one column left, so only the
                    ' rightmost column is new. That column comes from buffer column tickCount plus
                    ' the width, wrapped by textWidth; for example, textWidth 300, width 180 and
                    ' tickCount 130 give 310, which wraps to 10.
                    Dim x = tickCount + bounds.Width
                    If x >= textWidth Then x -= textWidth

                    Win32.ScrollWindow(parent.Handle, bounds, -1, 0, 0)

                    Using g As Graphics = parent.CreateGraphics
                        drawingBuffer.Render(g, New Rectangle(bounds.Right - 1, bounds.Top, 1, bounds.Height), New Point(x, 0))
                    End Using
                End If

                ' tickCount stays within 0 to textWidth-1; reaching textWidth means one full cycle
                ' through the text and separator.
                tickCount += 1
                If tickCount >= textWidth Then tickCount = 0
            Catch
            End Try
        End Sub


        ''' <summary>
        ''' Chooses how the area behind the text is produced: a brush, a region of a parent bitmap,
        ''' or a handler-painted Custom bitmap; SetTextImage, DrawText and the tick all branch on
        ''' it.
        ''' </summary>
        Public BackgroundType As MarqueeBackgroundType
        Public Centered As Boolean = False
        Private ReadOnly parent As Control
        Private font As Font
        Private fontHeight As Integer
        Private foreColor As Color
        Private isVisible As Boolean = True
        Private isActive As Boolean = False
        ''' <summary>
        ''' Current scroll offset in pixels into the text image; 0 when the text is not scrolling.
        ''' </summary>
        Private tickCount As Integer
        Private background As Win32.GdiBitmap
        Private backgroundBuffer As Win32.GdiBitmap
        ''' <summary>
        ''' Size of the Custom area actually in use, which can be smaller than the bitmaps.
        ''' </summary>
        Private backgroundSize As Size
        Private backgroundBrush As Brush
        ''' <summary>
        ''' Serializes SetCustomBackground, Custom-mode RefitControls, DrawText and the tick over
        ''' background and backgroundBuffer.
        ''' </summary>
        Private ReadOnly backgroundLock As New Object
        Private drawingBuffer As Win32.GdiBitmap
        ''' <summary>
        ''' Parent height from the last fit, compared on the next fit to decide whether the brush
        ''' must be resampled.
        ''' </summary>
        Private parentHeight As Integer = 0
        ''' <summary>
        ''' Text area in the parent's coordinates, right margin included.
        ''' </summary>
        Private displayBounds As Rectangle = Rectangle.Empty
        Private rightMargin As Integer = 0
        ''' <summary>
        ''' Where the text area starts within the Parent-mode background bitmap; (0,0) in Brush
        ''' mode.
        ''' </summary>
        Private backgroundOffset As Point
        Private sourceText As String = Nothing
        ''' <summary>
        ''' sourceText as actually drawn, with the separator and, in Custom mode, a second copy.
        ''' </summary>
        Private formatedText As String
        ''' <summary>
        ''' Pixel width of one scroll cycle, or the usable width when the text fits.
        ''' </summary>
        Private textWidth As Integer
        Private textPaintHandler As DrawTextHandler
        Private ReadOnly timer As New Timer
    End Class
End Namespace
