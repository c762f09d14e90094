' Implements a scrollable container panel. It keeps a scroll range, position, page size and bar
' state for each orientation, indexed 0 for horizontal and 1 for vertical. It either drives the
' native window scroll bars through user32 or draws its own SkinnedScrollBar controls, which sit
' beside it as siblings in the parent. Content size arrives through AutoScrollSize, and
' GetScrollBarsState and SetClientRectangle use it to decide which bars show and how much client
' area remains; ConfigureScrollBar then pushes range, page and position to the window and to the
' skinned bar. Wheel, drag, window-message and application scroll requests go through
' SetScrollBarPosition, which applies them at once or animates them on a background task, ending
' in PerformScrollAction and OnScroll. When borders are shown with narrow scroll bars, an inner
' client Panel takes the children and most scrolling calls are forwarded to it.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports MusicBee.Controls.Api
Imports MusicBee.Settings

Namespace Controls

    ''' <summary>
    ''' The attribute skips the runtime permission check on each call to the user32 functions
    ''' declared below, which are made on every scroll and layout pass.
    ''' </summary>
    <System.Security.SuppressUnmanagedCodeSecurity()> _
    Friend Class Panel
        Inherits Win32Control

        ''' <summary>
        ''' A custom delegate, so Scroll handlers receive PanelScrollEventArgs, which carry the
        ''' scroll source (application, wheel or drag) along with the old and new values.
        ''' </summary>
        Public Delegate Sub ScrollEventHandler(sender As Object, e As PanelScrollEventArgs)

        ''' <summary>
        ''' Raised at the end of OnScroll, after the display has moved; an inner client panel's
        ''' Scroll is forwarded here through clientPanel_Scroll, so listeners on the outer panel see
        ''' inner scrolling too.
        ''' </summary>
        Public Event Scroll As ScrollEventHandler

        ''' <summary>
        ''' When True, ConfigureScrollBar creates and shows skinned bars even when the theme asks
        ''' for native scroll bars.
        ''' </summary>
        Public ScrollBarDrawOnPicture As Boolean = False
        ''' <summary>
        ''' Colour set handed to each new SkinnedScrollBar and copied to an inner client panel;
        ''' ResetScrollBarColors replaces it and recolours the bars that already exist.
        ''' </summary>
        Public ScrollBarColors As Settings.Skin.ScrollBarColorSet
        ''' <summary>
        ''' Rows moved per wheel notch in OnMouseWheel; holding Alt divides it by three, with a
        ''' floor of one row.
        ''' </summary>
        Public ScrollMouseWheelIncrement As Integer = EnvironmentSettings.MouseWheelScrollLines

        ''' <summary>
        ''' Mirrors the Win32 SCROLLINFO layout; field order and Integer sizes must match it,
        ''' because cbSize is filled from Marshal.SizeOf and the structure is passed by reference to
        ''' GetScrollInfo and SetScrollInfo.
        ''' </summary>
        Private Structure SCROLLINFO
            Dim cbSize As Integer
            Dim fMask As Integer
            Dim nMin As Integer
            Dim nMax As Integer
            Dim nPage As Integer
            Dim nPos As Integer
            Dim nTrackPos As Integer
        End Structure

        ''' <summary>
        ''' Fills only the fields named in fMask; SetScrollBarPosition and PerformScrollAction use
        ''' it to read the current and the thumb-track positions.
        ''' </summary>
        <DllImport("user32.dll")> _
        Private Shared Function GetScrollInfo(ByVal hWnd As IntPtr, ByVal orientation As Integer, ByRef info As SCROLLINFO) As Boolean

        End Function

        ''' <summary>
        ''' Sets range, page and position in one call; the returned Integer is the position the
        ''' window keeps, which ConfigureScrollBar stores back.
        ''' </summary>
        <DllImport("user32.dll")> _
        Private Shared Function SetScrollInfo(ByVal hWnd As IntPtr, ByVal orientation As Integer, ByRef info As SCROLLINFO, ByVal repaint As Boolean) As Integer

        End Function

        <DllImport("user32.dll")> _
        Private Shared Function GetScrollPos(ByVal hWnd As IntPtr, ByVal orientation As Integer) As Integer

        End Function

        ''' <summary>
        ''' Returns the previous position, which PerformScrollAction uses as the old value in the
        ''' Scroll event.
        ''' </summary>
        <DllImport("user32.dll")> _
        Private Shared Function SetScrollPos(ByVal hWnd As IntPtr, ByVal orientation As Integer, ByVal position As Integer, ByVal repaint As Boolean) As Integer

        End Function

        ''' <summary>
        ''' Bar selectors 0 and 1 match this class's horizontal and vertical indexes, so the array
        ''' index is passed straight through.
        ''' </summary>
        <DllImport("user32.dll")> _
        Private Shared Function ShowScrollBar(ByVal hWnd As IntPtr, ByVal orientation As Integer, ByVal show As Boolean) As Boolean

        End Function

        ''' <summary>
        ''' Pixel height of one vertical scroll unit. Vertical positions, ranges and page sizes are
        ''' counted in these rows, and OnScroll multiplies by it to get pixels. Page sizes are
        ''' computed with integer division by this value.
        ''' </summary>
        Protected verticalScrollItemHeight As Integer = 1
        ''' <summary>
        ''' Step for small increments: used both for SmallIncrement and SmallDecrement requests and
        ''' for presses on the skinned vertical bar's end-button areas.
        ''' </summary>
        Protected smallIncrement As Integer = 1


        ''' <summary>
        ''' Optional picture drawn behind the skinned bars; while it is set, OnScroll repaints the
        ''' client area instead of shifting pixels.
        ''' </summary>
        Protected backgroundImage As Win32.SynchronisedGdiBitmap
        ''' <summary>
        ''' True only when this panel owns backgroundImage; Dispose and SetBackgroundImage dispose
        ''' the image only in that case.
        ''' </summary>
        Protected backgroundImageDisposable As Boolean
        Protected backgroundImageSourceLocation As Point
        Protected backgroundSliderColor As Color

        ''' <summary>
        ''' Set by OnInvalidated when part of the panel awaits repaint and cleared when WM_PAINT
        ''' arrives; OnScroll then repaints rather than shifting pixels that are still stale.
        ''' </summary>
        Protected invalidatePending As Boolean = False

        ''' <summary>
        ''' Lets ConfigureLayout force bars that are hidden to be hidden in the window too, on its
        ''' first pass only; cleared at the end of every ConfigureLayout.
        ''' </summary>
        Private firstInitialisation As Boolean = True
        ''' <summary>
        ''' Set on the first WM_PAINT; until then WM_NCPAINT passes True as the last argument to
        ''' Win32.DrawBorder.
        ''' </summary>
        Private clientPaintStarted As Boolean = False

        ''' <summary>
        ''' Whether this panel may show each bar, taken from the ScrollBars property by
        ''' SetScrollBars; both are cleared on the outer panel once an inner client panel takes over
        ''' scrolling.
        ''' </summary>
        Private verticalScrollBarAllowed As Boolean
        Private horizontalScrollBarAllowed As Boolean
        ''' <summary>
        ''' Can be switched off at run time by SetHorizontalScrollBarEnabled while the bar is still
        ''' allowed; under narrow bars it also decides whether the Bounds setter makes the window
        ''' taller.
        ''' </summary>
        Protected horizontalScrollBarEnabled As Boolean


        ''' <summary>
        ''' Backing field for ScrollBarAlignment; the skinned bar also reads it to place its slider
        ''' in narrow, left-aligned mode.
        ''' </summary>
        Private scrollBarAlignmentValue As Side = Side.Right

        ''' <summary>
        ''' Like the arrays below, indexed by orientation, 0 horizontal and 1 vertical;
        ''' scrollAllowed gates every loop that touches a bar.
        ''' </summary>
        Private scrollAllowed(1) As Boolean
        ''' <summary>
        ''' Shown state of each bar as last applied by ConfigureScrollBar; only Enabled counts for
        ''' ScrollBarVisible and for wheel handling.
        ''' </summary>
        Private scrollBarState(1) As BarState
        ''' <summary>
        ''' Visible extent per bar: pixels for the horizontal bar, whole rows for the vertical bar.
        ''' </summary>
        Private scrollBarPageSize(1) As Integer
        ''' <summary>
        ''' Last position known to match the window, read back after each SetScrollInfo or
        ''' SetScrollPos call.
        ''' </summary>
        Private scrollBarPosition(1) As Integer
        ''' <summary>
        ''' Content extent minus one, used as the window bar's nMax; content of 50 rows gives 49,
        ''' and AutoScrollSize adds the one back.
        ''' </summary>
        Private scrollBarMaxValue(1) As Integer
        ''' <summary>
        ''' Only the vertical slot is ever written, by SuppressScrollBarVisibility; when True it
        ''' forces that bar hidden regardless of content.
        ''' </summary>
        Private scrollBarSuppressed(1) As Boolean

        ''' <summary>
        ''' Area left for content after borders and any shown bar are removed; SetClientRectangle
        ''' rebuilds it on every bounds or content change.
        ''' </summary>
        Private clientRect As Rectangle

        ''' <summary>
        ''' Inner panel built by SetScrollBars when borders and narrow bars are combined; while it
        ''' is set, most scroll properties and methods delegate to it.
        ''' </summary>
        Private clientPanel As Panel
        ''' <summary>
        ''' True on that inner panel, so its Initialise skips SetScrollBars and ConfigureLayout,
        ''' which the outer panel drives.
        ''' </summary>
        Private isClientPanel As Boolean = False
        ''' <summary>
        ''' Bounds the caller asked for under narrow bars; the window itself may be larger and is
        ''' clipped back to this size by a Region.
        ''' </summary>
        Private visibleControlBounds As Rectangle

        ''' <summary>
        ''' Owner-drawn bars, created lazily by ConfigureScrollBar and hosted in the parent's
        ''' control collection, not in this panel's.
        ''' </summary>
        Private skinnedScrollBars(1) As SkinnedScrollBar
        ''' <summary>
        ''' Wheel delta carried between WM_MOUSEWHEEL messages until it adds up to whole notches.
        ''' </summary>
        Private cumulativeScrollDelta As Integer = 0
        ''' <summary>
        ''' UTC ticks at the last reset of the wheel accumulation.
        ''' </summary>
        Private lastMouseScrollTicks As Long

        ''' <summary>
        ''' Skinned bars created before this panel had a parent; OnParentChanged adds them to the
        ''' new parent and empties the list.
        ''' </summary>
        Private ReadOnly pendingSkinnedScrollBars As New List(Of SkinnedScrollBar)

        ''' <summary>
        ''' True only with the parameterless constructor; OnScroll then shifts a tall band of the
        ''' window by the scroll amount instead of choosing between repaint and a client-area shift.
        ''' </summary>
        Private moveContainedControls As Boolean = False
        ''' <summary>
        ''' Thickness reserved for the vertical bar; ScrollBarAlignment switches it to the system
        ''' width for Left and to the configured width otherwise.
        ''' </summary>
        Private scrollBarVerticalWidth As Integer = GuiSettings.VerticalScrollBarWidth
        ''' <summary>
        ''' Visible bounds for which the clipping Region was last built, so ConfigureLayout rebuilds
        ''' the Region only when they change.
        ''' </summary>
        Private lastRegionBounds As Rectangle

#Region "Scroll Loop"
        ''' <summary>
        ''' True while the background animation task runs; read and written under scrollLoopLock,
        ''' except when the task clears it after an exception.
        ''' </summary>
        Protected scrollLoopAlive As Boolean = False
        ''' <summary>
        ''' Set by each new request so that a running animation abandons its step sequence and any
        ''' UI-thread step already queued skips itself.
        ''' </summary>
        Private scrollLoopReset As Boolean = False
        ''' <summary>
        ''' Position read from the window when the latest request arrived; the animation starts from
        ''' here.
        ''' </summary>
        Private scrollLoopStartPos As Integer
        ''' <summary>
        ''' Pending destination for the animation, or Integer.MinValue when nothing is pending; the
        ''' task takes the value and puts MinValue back.
        ''' </summary>
        Private scrollLoopTargetPos As Integer = Integer.MinValue
        ''' <summary>
        ''' Destination of the animation in progress; GetMouseWheelVerticalScrollPosition returns
        ''' it.
        ''' </summary>
        Private scrollMouseWheelTargetPos As Integer
        ''' <summary>
        ''' Guards all scroll loop fields shared between the UI thread and the animation task.
        ''' </summary>
        Private ReadOnly scrollLoopLock As New Object
        ''' <summary>
        ''' Used as an interruptible pause of about 16 ms between animation steps;
        ''' SetScrollBarPosition sets it to cut a wait short.
        ''' </summary>
        Private ReadOnly scrollDelay As New Threading.ManualResetEvent(True)
#End Region

        ''' <summary>
        ''' Standalone panel: it moves contained controls on scroll, takes its colours from the
        ''' input-panel theme and stays out of the tab order.
        ''' </summary>
        Public Sub New()
            SetStyle(ControlStyles.ContainerControl, True)
            SetStyle(ControlStyles.Opaque, False)

            Margin = New Padding(0)
            TabStop = False
            moveContainedControls = True

            Colors = CurrentTheme.Colors.InputPanel
            BackColor = Colors.[Default].BackColor
            ScrollBarColors = CurrentTheme.Colors.Controls.ScrollBar

            Font = Fonts.Default

        End Sub

        ''' <summary>
        ''' Used for the inner client panel and other classed panels; it leaves
        ''' moveContainedControls False, so OnScroll repaints or shifts only the client area. It
        ''' joins the tab order.
        ''' </summary>
        Public Sub New(classId As ControlClassId)
            MyBase.New(classId)

            SetStyle(ControlStyles.ContainerControl, True)
            TabStop = True
            Margin = New Padding(0)
            Colors = CurrentTheme.Colors.Panel.Body
            BackColor = Colors.[Default].BackColor
            ScrollBarColors = CurrentTheme.Colors.Panel.ScrollBar
        End Sub

        ''' <summary>
        ''' The skinned bars live in the parent's collection, so the panel disposes them itself; the
        ''' background image is disposed only when owned.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            For i As Integer = 0 To 1
                If skinnedScrollBars(i) IsNot Nothing Then skinnedScrollBars(i).Dispose()
            Next
            If backgroundImageDisposable Then backgroundImage.Dispose()
            scrollDelay.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Runs once. SetScrollBars may create the inner panel before ConfigureLayout lays it out,
        ''' and the client rectangle must be current before each allowed bar is configured knowing
        ''' whether both bars show.
        ''' </summary>
        Public Overrides Sub Initialise()
            If isInitialised Then Return
            isInitialised = True

            BackColor = Colors.[Default].BackColor
            ForeColor = Colors.[Default].ForeColor
            BorderColor = Colors.[Default].BorderColor

            If Not isClientPanel Then
                SetScrollBars()
                ConfigureLayout()
            End If

            SetClientRectangle()

            Dim bothBarsDisplayed As Boolean = scrollBarState(BarOrientation.Vertical) > BarState.Hidden AndAlso
                                          scrollBarState(BarOrientation.Horizontal) > BarState.Hidden

            For i As Integer = 0 To 1
                If scrollAllowed(i) Then ConfigureScrollBar(i, bothBarsDisplayed)

            Next

            ' Passes the children, which include the inner client panel when one exists, to the
            ' shared Win32Control.Initialise.
            Win32Control.Initialise(Me.Controls)
        End Sub

        ''' <summary>
        ''' Keeps the vertical skinned bar's margin in step with the panel's, since SetConfiguration
        ''' uses that margin to place the slider track.
        ''' </summary>
        Public Overrides Sub UpdateConfiguration(Optional reset As Boolean = False)
            MyBase.UpdateConfiguration(reset)

            UpdateColors()

            If skinnedScrollBars(BarOrientation.Vertical) IsNot Nothing Then skinnedScrollBars(BarOrientation.Vertical).Margin = Margin

        End Sub

        Public Overrides Sub UpdateColors()
            BackColor = Colors.[Default].BackColor
            ForeColor = Colors.[Default].ForeColor
            BorderColor = Colors.[Default].BorderColor
        End Sub

        ''' <summary>
        ''' With Opaque set, WinForms does not erase the background before painting, so painting
        ''' code must fill the whole area.
        ''' </summary>
        Public Sub SetOpaque()
            SetStyle(ControlStyles.Opaque, True)
        End Sub

        ''' <summary>
        ''' The scroll-bar style bits are added only for allowed bars. They are skipped when borders
        ''' and narrow bars combine, because SetScrollBars then hands the bars to an inner client
        ''' panel.
        ''' </summary>
        Protected Overrides ReadOnly Property CreateParams() As CreateParams
            Get
                Dim cp As CreateParams = MyBase.CreateParams

                If Not ShowBorders OrElse Not GuiSettings.EffectiveNarrowScrollBars Then
                    If horizontalScrollBarAllowed Then cp.Style = cp.Style Or &H100000
                    If verticalScrollBarAllowed Then cp.Style = cp.Style Or &H200000
                End If

                If ShowBorders Then cp.Style = cp.Style Or &H800000 ' WS_BORDER

                If ScrollBarAlignment = Side.Left Then cp.ExStyle = cp.ExStyle Or &H4000 ' WS_EX_LEFTSCROLLBAR

                Return cp
            End Get
        End Property

        ''' <summary>
        ''' Scales its own bounds and its children first, then initialises if that has not happened
        ''' yet, so the first layout uses the scaled size.
        ''' </summary>
        Public Overrides Sub ScaleToFont()
            Bounds = Display.GetFontScaledRectangle(Bounds)
            ScaleControlsToFont(Me.Controls)
            If Not isInitialised Then Initialise()
        End Sub


        ''' <summary>
        ''' Copies the collection to an array so the loop does not enumerate the live collection
        ''' while children are rescaled. Only Win32Control, CustomToolStrip and TrackBar children
        ''' are scaled; other controls keep their bounds.
        ''' </summary>
        Public Shared Sub ScaleControlsToFont(panelControls As Control.ControlCollection)

            Dim arr(panelControls.Count - 1) As Control
            panelControls.CopyTo(arr, 0)
            For Each ctrl As Control In arr
                Dim win32Ctrl As Win32Control = TryCast(ctrl, Win32Control)
                If win32Ctrl IsNot Nothing Then
                    win32Ctrl.ScaleToFont()
                ElseIf TypeOf ctrl Is CustomToolStrip OrElse TypeOf ctrl Is TrackBar Then
                    ctrl.Bounds = Display.GetFontScaledRectangle(ctrl.Bounds)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Read only by SetScrollBars, so a change after initialisation has no effect until
        ''' SetScrollBars runs again.
        ''' </summary>
        <DefaultValue(GetType(ScrollBars), "None")> _
        Public Property ScrollBars() As ScrollBars = System.Windows.Forms.ScrollBars.None

        ''' <summary>
        ''' When False, a vertical bar whose content fits is kept as NotEnabled instead of hidden,
        ''' and GetDisplayRectangle reserves room for it; the horizontal bar hides when its content
        ''' fits either way.
        ''' </summary>
        <DefaultValue(True)> _
        Public Property AutoHideScrollBars() As Boolean = True

        ''' <summary>
        ''' Left alignment also adds the left-scroll-bar extended style in CreateParams and places
        ''' the skinned vertical bar at the panel's left edge.
        ''' </summary>
        <DefaultValue(GetType(Side), "Right")> _
        Public Property ScrollBarAlignment() As Side
            Get
                Return scrollBarAlignmentValue
            End Get
            Set(ByVal value As Side)
                If value <> scrollBarAlignmentValue Then
                    scrollBarAlignmentValue = value
                    scrollBarVerticalWidth = If(value = Side.Left, SystemInformation.VerticalScrollBarWidth, GuiSettings.VerticalScrollBarWidth)
                End If
            End Set

        End Property

        ''' <summary>
        ''' The panel does not take ownership of the new image. The vertical bar gets the same
        ''' image, source offset and slider colour so it can draw the matching slice behind its
        ''' slider.
        ''' </summary>
        Public Overridable Sub SetBackgroundImage(image As Win32.SynchronisedGdiBitmap, sourceLocation As Point, sliderColor As Color)
            If backgroundImageDisposable Then backgroundImage.Dispose()
            backgroundImage = image
            backgroundImageSourceLocation = sourceLocation
            backgroundSliderColor = sliderColor
            backgroundImageDisposable = False

            If skinnedScrollBars(BarOrientation.Vertical) IsNot Nothing Then skinnedScrollBars(BarOrientation.Vertical).SetBackgroundImage(image, sourceLocation, sliderColor)
        End Sub


        ''' <summary>
        ''' Under narrow scroll bars the getter reports the requested visible bounds, not the real
        ''' window bounds; every size and location override below goes through this pair.
        ''' </summary>
        Public Overrides Property Bounds() As Rectangle
            Get
                Return If(GuiSettings.EffectiveNarrowScrollBars, visibleControlBounds, MyBase.Bounds)
            End Get
            Set(ByVal value As Rectangle)

                If Not GuiSettings.EffectiveNarrowScrollBars Then
                    MyBase.Bounds = value
                Else
                    visibleControlBounds = value
                    ' Without borders, the window is made wider and taller by the narrow margin
                    ' for each allowed bar, and ConfigureLayout clips the extra strip with a
                    ' Region. For example, a requested width of 300 with a margin of 10 gives a
                    ' 310-wide window showing 300.
                    If Not ShowBorders Then
                        MyBase.Bounds = New Rectangle(value.Left,
                                                      value.Top,
                                                      If(Not verticalScrollBarAllowed, value.Width, value.Width + GuiSettings.NarrowScrollBarMargin),
                                                      If(Not horizontalScrollBarEnabled, value.Height, value.Height + GuiSettings.NarrowScrollBarMargin))

                    Else
                        MyBase.Bounds = value
                        ' The inner client panel sits inside the one-pixel border on each side,
                        ' hence the 2 taken from each dimension.
                        If clientPanel IsNot Nothing Then clientPanel.Bounds = New Rectangle(0, 0, value.Width - 2, value.Height - 2)
                    End If
                End If
                ' Rebuilt after every bounds change, so ClientRectangle and the bar decisions use
                ' the new size.
                SetClientRectangle()
            End Set
        End Property

        ''' <summary>
        ''' Width, Left, Top, Height, Size and Location all build a rectangle and go through Bounds,
        ''' so the narrow-bar adjustment applies to each of them.
        ''' </summary>
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property Width() As Integer
            Get
                Return Bounds.Width
            End Get
            Set(ByVal value As Integer)
                Bounds = New Rectangle(Me.Location, New Size(value, Me.Height))
            End Set
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property Left() As Integer
            Get
                Return Bounds.Left
            End Get
            Set(ByVal value As Integer)
                Bounds = New Rectangle(New Point(value, Top), Size)
            End Set
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides ReadOnly Property Right() As Integer
            Get
                Return Bounds.Right
            End Get
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property Top() As Integer
            Get
                Return Bounds.Top
            End Get
            Set(ByVal value As Integer)
                Bounds = New Rectangle(New Point(Left, value), Size)
            End Set
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides ReadOnly Property Bottom() As Integer
            Get
                Return Bounds.Bottom
            End Get
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property Height() As Integer
            Get
                Return Bounds.Height
            End Get
            Set(ByVal value As Integer)
                Bounds = New Rectangle(Me.Location, New Size(Me.Width, value))
            End Set
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property Size() As Size
            Get
                Return Bounds.Size
            End Get
            Set(ByVal value As Size)
                Bounds = New Rectangle(Me.Location, value)
            End Set
        End Property

        ''' <summary>
        ''' Reports the requested size rather than a possibly enlarged window size.
        ''' </summary>
        Protected Overrides ReadOnly Property VisibleSize() As Size
            Get
                Return Bounds.Size
            End Get
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property Location() As Point
            Get
                Return Bounds.Location
            End Get
            Set(ByVal value As Point)
                Bounds = New Rectangle(value, Size)
            End Set
        End Property

        ''' <summary>
        ''' Returns the inner panel's area when one exists, because content is drawn there;
        ''' ClientSize below always uses this panel's own clientRect.
        ''' </summary>
        Public Overrides ReadOnly Property ClientRectangle() As Rectangle
            Get
                If clientPanel IsNot Nothing Then Return clientPanel.ClientRectangle
                Return clientRect
            End Get
        End Property

        Public Overrides ReadOnly Property ClientSize() As Size
            Get
                Return clientRect.Size
            End Get
        End Property

        ''' <summary>
        ''' Without a skinned bar, it estimates a slider rectangle from the content ratio. For
        ''' example, Height 200, AutoScrollHeight 1000 and an arrow width of 17 give a height of 200
        ''' / 1000 * 166, rounded to 33, placed at the vertical scroll position.
        ''' </summary>
        Public ReadOnly Property ScrollBarBounds() As Rectangle
            Get
                If skinnedScrollBars(BarOrientation.Vertical) Is Nothing Then
                    Return New Rectangle(0,
                                         VerticalScrollPosition,
                                         SystemInformation.VerticalScrollBarWidth,
                                         CInt(Height / AutoScrollHeight * (Height - SystemInformation.VerticalScrollBarWidth * 2)))
                Else
                    Return skinnedScrollBars(BarOrientation.Vertical).GetSliderBounds()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Under auto-hide the full width is used, so layout does not change when the bar appears;
        ''' otherwise any shown bar is excluded. Borders take one pixel per side.
        ''' </summary>
        Protected Overrides Function GetDisplayRectangle(ByVal margins As Padding) As Rectangle
            Dim rect As Rectangle = New Rectangle(margins.Left, margins.Top, If(AutoHideScrollBars, Width, clientRect.Width) - margins.Horizontal, Height - margins.Vertical)
            If ShowBorders Then
                rect.Width -= 2
                rect.Height -= 2
            End If
            Return rect
        End Function

        ''' <summary>
        ''' Takes candidate maxima so AutoScrollSize can size the client area for new content before
        ''' storing it. It returns the bar states it decided on, so callers configure the bars to
        ''' match the area.
        ''' </summary>
        Protected Overridable Function SetClientRectangle(Optional scrollBarMaxValue() As Integer = Nothing) As BarState()

            clientRect = New Rectangle(0, 0, Width, Height)
            If ShowBorders Then
                clientRect.Width -= 2
                clientRect.Height -= 2
            End If

            If scrollBarMaxValue Is Nothing Then scrollBarMaxValue = Me.scrollBarMaxValue
            Dim barStates() As BarState = GetScrollBarsState(scrollBarMaxValue)

            ' Index 1, the vertical bar, narrows the area; index 0, the horizontal bar, shortens
            ' it.
            clientRect.Size = New Size(If(barStates(1) = BarState.Hidden, clientRect.Width, clientRect.Width - scrollBarVerticalWidth), _
                                     If(barStates(0) = BarState.Hidden, clientRect.Height, clientRect.Height - GuiSettings.HorizontalScrollBarHeight))

            Return barStates
        End Function

        ''' <summary>
        ''' Goes straight to SetBoundsCore, so unlike the Height setter it skips the Bounds
        ''' override, the narrow-bar adjustment and the clientRect rebuild.
        ''' </summary>
        Public Sub SetHeight(height As Integer)
            SetBoundsCore(Left, Top, Width, height, BoundsSpecified.Height)
        End Sub

        ''' <summary>
        ''' Changes the row unit and mirrors it to the inner panel, which does the scrolling when
        ''' present; page sizes pick it up at the next ConfigureScrollBar.
        ''' </summary>
        Public Sub SetVerticalScrollIncrement(increment As Integer)
            verticalScrollItemHeight = increment
            If clientPanel IsNot Nothing Then clientPanel.verticalScrollItemHeight = increment
        End Sub

        ''' <summary>
        ''' Acts only while a slider drag is in progress on the vertical skinned bar.
        ''' </summary>
        Public Sub ResetScrollBarMousePosition(pt As Point)
            If skinnedScrollBars(BarOrientation.Vertical) IsNot Nothing Then skinnedScrollBars(BarOrientation.Vertical).ResetMousePosition(pt)
        End Sub


        ''' <summary>
        ''' The bars are siblings in the parent, so they are raised too; otherwise the panel would
        ''' cover them.
        ''' </summary>
        Public Overrides Sub BringToFront()
            MyBase.BringToFront()

            For i As Integer = 0 To 1
                If skinnedScrollBars(i) IsNot Nothing Then skinnedScrollBars(i).BringToFront()
            Next
        End Sub


        ''' <summary>
        ''' Acts only on a real change and once the handle exists; SetClientRectangle runs first, so
        ''' the bar is reconfigured against the widened or narrowed client area.
        ''' </summary>
        Public Sub SuppressScrollBarVisibility(ByVal suppress As Boolean)
            Dim current As Boolean = scrollBarSuppressed(BarOrientation.Vertical)
            scrollBarSuppressed(BarOrientation.Vertical) = suppress

            If scrollBarSuppressed(BarOrientation.Vertical) <> current AndAlso IsHandleCreated Then
                SetClientRectangle()
                ConfigureScrollBar(BarOrientation.Vertical, False)
            End If
        End Sub

        ''' <summary>
        ''' Hides only the skinned bar control and leaves scrollBarState as it was, so a later
        ''' ConfigureScrollBar that does not hide the bar will find it invisible and show it again.
        ''' </summary>
        Public Sub SetScrollbarHidden()
            If skinnedScrollBars(BarOrientation.Vertical) IsNot Nothing Then skinnedScrollBars(BarOrientation.Vertical).Visible = False
        End Sub

        Private Sub SetScrollBars()
            ' ScrollBars is None 0, Horizontal 1, Vertical 2, Both 3, so Vertical or Both allows a vertical bar.
            ' A horizontal bar is allowed only with Both. Horizontal alone gives no bars.
            verticalScrollBarAllowed = ScrollBars >= System.Windows.Forms.ScrollBars.Vertical
            scrollAllowed(BarOrientation.Vertical) = verticalScrollBarAllowed

            horizontalScrollBarAllowed = ScrollBars = System.Windows.Forms.ScrollBars.Both
            horizontalScrollBarEnabled = horizontalScrollBarAllowed
            scrollAllowed(BarOrientation.Horizontal) = horizontalScrollBarAllowed

            ' Reapplies the stored visible bounds, so the Bounds setter recomputes the window size
            ' with the new allowed flags.
            If Not visibleControlBounds.IsEmpty Then Bounds = visibleControlBounds

            ' The inner client panel is built once, and only when borders, narrow bars and a
            ' vertical bar are combined.
            If Not ShowBorders OrElse Not GuiSettings.EffectiveNarrowScrollBars OrElse Not verticalScrollBarAllowed OrElse clientPanel IsNot Nothing Then Return

            ' Layout stays suspended while every existing child moves into the inner panel.
            SuspendLayout()

            clientPanel = New Panel(ControlClassId.Control)
            clientPanel.Colors.[Default].BackColor = Colors.[Default].BackColor
            clientPanel.Colors.[Default].ForeColor = Colors.[Default].ForeColor
            clientPanel.ScrollBarColors = ScrollBarColors
            ' Sized to fit inside the one-pixel border; the Bounds setter resizes it later.
            clientPanel.Size = New Size(Width - 2, Height - 2)
            ' Marked before SetScrollBars runs on it, so its own Initialise skips the outer-only
            ' setup.
            clientPanel.isClientPanel = True
            clientPanel.AutoHideScrollBars = AutoHideScrollBars
            clientPanel.Padding = Padding
            clientPanel.verticalScrollItemHeight = verticalScrollItemHeight


            ' The outer panel gives up its bars, so bar states, scrolling and wheel handling all
            ' run in the inner panel.
            If verticalScrollBarAllowed Then
                clientPanel.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
                verticalScrollBarAllowed = False : scrollAllowed(BarOrientation.Vertical) = False
            End If

            ' When a horizontal bar is also allowed, the inner panel is switched to Both.
            If horizontalScrollBarAllowed Then
                clientPanel.ScrollBars = System.Windows.Forms.ScrollBars.Both
                horizontalScrollBarAllowed = False : scrollAllowed(BarOrientation.Horizontal) = False
            End If

            ' Copied to an array because adding a control to another collection removes it from
            ' this one, which would disturb enumeration.
            Dim controlArray(Me.Controls.Count - 1) As Control
            Me.Controls.CopyTo(controlArray, 0)

            clientPanel.Controls.AddRange(controlArray)
            Me.Controls.Add(clientPanel)

            ResumeLayout(False)
            ' Called here because the inner panel's Initialise skips SetScrollBars.
            clientPanel.SetScrollBars()

            ' Painting and scrolling on the inner panel are routed back to this panel's OnPaint
            ' and OnScroll, so subclass overrides still apply.
            AddHandler clientPanel.Paint, AddressOf clientPanel_Paint
            AddHandler clientPanel.Scroll, AddressOf clientPanel_Scroll
        End Sub

        ''' <summary>
        ''' Decides each bar from content maxima against the space inside margin, border and
        ''' padding. For example, with none of those, height 200 and rows of 20 give 10 visible
        ''' rows. A vertical maximum of 9 (10 rows) then hides the bar under auto-hide, and 10 (11
        ''' rows) enables it.
        ''' </summary>
        Private Function GetScrollBarsState(scrollBarMaxValue() As Integer) As BarState()
            Dim barStates() As BarState = {BarState.Hidden, BarState.Hidden}

            Dim rect As Rectangle = New Rectangle(0, Margin.Top, Width, Height - Margin.Vertical)
            If ShowBorders Then
                rect.Width -= 2
                rect.Height -= 2
            End If

            Dim clientPaneRectWidth As Integer = rect.Width - Padding.Horizontal
            Dim clientPaneRectHeight As Integer = rect.Height - Padding.Vertical - PanelScrollHeightAdjustment

            ' Both bars are needed when each content extent overflows the space that remains after
            ' the other bar's thickness is taken off, since each bar shrinks the other's room.
            If horizontalScrollBarEnabled AndAlso verticalScrollBarAllowed AndAlso scrollBarMaxValue(BarOrientation.Horizontal) >= clientPaneRectWidth - scrollBarVerticalWidth AndAlso scrollBarMaxValue(BarOrientation.Vertical) >= (clientPaneRectHeight - GuiSettings.HorizontalScrollBarHeight) \ verticalScrollItemHeight Then
                barStates(BarOrientation.Horizontal) = BarState.Enabled
                barStates(BarOrientation.Vertical) = BarState.Enabled
            Else
                ' Horizontal overflow is measured against the full width under auto-hide, else
                ' against the width less the vertical bar, which is then kept but NotEnabled.
                If horizontalScrollBarEnabled AndAlso scrollBarMaxValue(BarOrientation.Horizontal) >= If(AutoHideScrollBars, clientPaneRectWidth, clientPaneRectWidth - scrollBarVerticalWidth) Then
                    barStates(BarOrientation.Horizontal) = BarState.Enabled
                    If verticalScrollBarAllowed AndAlso Not AutoHideScrollBars Then barStates(BarOrientation.Vertical) = BarState.NotEnabled
                ElseIf verticalScrollBarAllowed AndAlso scrollBarMaxValue(BarOrientation.Vertical) >= clientPaneRectHeight \ verticalScrollItemHeight Then
                    barStates(BarOrientation.Vertical) = BarState.Enabled
                ElseIf verticalScrollBarAllowed AndAlso Not AutoHideScrollBars Then
                    barStates(BarOrientation.Vertical) = BarState.NotEnabled
                End If
            End If

            ' Suppression overrides any content-based decision.
            If scrollBarSuppressed(BarOrientation.Vertical) Then barStates(BarOrientation.Vertical) = BarState.Hidden
            Return barStates
        End Function

        ''' <summary>
        ''' Goes to the inner panel when one exists, since that panel owns the bars.
        ''' </summary>
        Protected Sub SetHorizontalScrollBarEnabled(enabled As Boolean)
            If clientPanel Is Nothing Then
                horizontalScrollBarEnabled = enabled
            Else
                clientPanel.horizontalScrollBarEnabled = enabled
            End If
        End Sub

        ''' <summary>
        ''' Pixels that subclasses can exclude from the scrollable height; the value reduces both
        ''' the visible-row count and the vertical page size.
        ''' </summary>
        Protected Overridable ReadOnly Property PanelScrollHeightAdjustment() As Integer
            Get
                Return 0
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property HorizontalScrollBar() As BarState
            Get
                Return scrollBarState(BarOrientation.Horizontal)
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property VerticalScrollBar() As BarState
            Get
                Return scrollBarState(BarOrientation.Vertical)
            End Get
        End Property

        ''' <summary>
        ''' Predicts bar states for a given content size without changing anything; sizes become
        ''' maxima by subtracting one, as in AutoScrollSize.
        ''' </summary>
        Public Function GetScrollBars(autoScrollSize As Size) As BarState()
            If clientPanel IsNot Nothing Then Return clientPanel.GetScrollBars(autoScrollSize)
            Return GetScrollBarsState({autoScrollSize.Width - 1, autoScrollSize.Height - 1})
        End Function

        ''' <summary>
        ''' Reconfigures only once the handle exists, because ConfigureLayout may call ShowScrollBar
        ''' on the handle.
        ''' </summary>
        Protected Overrides Sub OnLayoutSizeChanged()
            If IsHandleCreated Then ConfigureLayout()
        End Sub

        ''' <summary>
        ''' The skinned bars are separate controls in the parent, so they move with the panel: the
        ''' vertical bar beside the client area, the horizontal bar under it, each shifted one pixel
        ''' inside a border.
        ''' </summary>
        Protected Overrides Sub OnLocationChanged(e As EventArgs)
            If skinnedScrollBars(BarOrientation.Vertical) IsNot Nothing Then skinnedScrollBars(BarOrientation.Vertical).Location = New Point(Left + clientRect.Width + If(Not ShowBorders, 0, 1), Top + If(Not ShowBorders, 0, 1))
            If skinnedScrollBars(BarOrientation.Horizontal) IsNot Nothing Then skinnedScrollBars(BarOrientation.Horizontal).Location = New Point(Left + If(Not ShowBorders, 0, 1), Top + clientRect.Height + If(Not ShowBorders, 0, 1))
        End Sub

        ''' <summary>
        ''' Recomputes the client area, then reconfigures each allowed bar whose old or new state is
        ''' visible. All of this is skipped on a panel without a vertical bar, including an outer
        ''' panel that handed its bars to an inner one.
        ''' </summary>
        Protected Sub ConfigureLayout()
            Dim barStates() As BarState = SetClientRectangle()

            If verticalScrollBarAllowed Then
                Dim bothBarsDisplayed As Boolean = barStates(BarOrientation.Vertical) > 1 AndAlso _
                                                   barStates(BarOrientation.Horizontal) > 1

                For i As Integer = 0 To 1
                    If scrollAllowed(i) Then
                        If barStates(i) <> BarState.Hidden OrElse scrollBarState(i) <> BarState.Hidden Then
                            ConfigureScrollBar(i, bothBarsDisplayed)
                        ElseIf firstInitialisation Then
                            If skinnedScrollBars(i) IsNot Nothing Then skinnedScrollBars(i).Visible = False
                            ShowScrollBar(Handle, i, False)
                        End If
                    End If
                Next

                If clientPanel IsNot Nothing Then clientPanel.Bounds = clientRect
                ' Rebuilt only when the visible bounds change, after disposing the old Region; it
                ' clips the window to the requested size and cuts off the strip the Bounds setter
                ' added.
                If GuiSettings.EffectiveNarrowScrollBars AndAlso Not ShowBorders AndAlso visibleControlBounds <> lastRegionBounds Then
                    lastRegionBounds = visibleControlBounds
                    If Region IsNot Nothing Then Region.Dispose()
                    Region = New Region(New Rectangle(0, 0, visibleControlBounds.Width, visibleControlBounds.Height))
                End If

            End If

            firstInitialisation = False
        End Sub


        ''' <summary>
        ''' Each skinned bar reblends the new colours against the panel and redraws.
        ''' </summary>
        Public Sub ResetScrollBarColors(colors As Settings.Skin.ScrollBarColorSet)
            ScrollBarColors = colors
            For i As Integer = 0 To 1
                If skinnedScrollBars(i) IsNot Nothing Then skinnedScrollBars(i).ResetColors(ScrollBarColors)
            Next
        End Sub

        ''' <summary>
        ''' The bars go into the parent before the panel and are raised so they draw over the
        ''' panel's edge.
        ''' </summary>
        Public Overrides Sub AddControl(parent As Control)
            If skinnedScrollBars(BarOrientation.Horizontal) IsNot Nothing Then
                parent.Controls.Add(skinnedScrollBars(BarOrientation.Horizontal))
                skinnedScrollBars(BarOrientation.Horizontal).BringToFront()
            End If

            If skinnedScrollBars(BarOrientation.Vertical) IsNot Nothing Then
                parent.Controls.Add(skinnedScrollBars(BarOrientation.Vertical))
                skinnedScrollBars(BarOrientation.Vertical).BringToFront()
            End If
            MyBase.AddControl(parent)
        End Sub

        ''' <summary>
        ''' Takes the bars out of the parent as well, since the panel does not contain them.
        ''' </summary>
        Public Overrides Sub RemoveControlFromParent()
            If Parent Is Nothing Then Return
            If skinnedScrollBars(BarOrientation.Horizontal) IsNot Nothing Then Parent.Controls.Remove(skinnedScrollBars(BarOrientation.Horizontal))
            If skinnedScrollBars(BarOrientation.Vertical) IsNot Nothing Then Parent.Controls.Remove(skinnedScrollBars(BarOrientation.Vertical))
            MyBase.RemoveControlFromParent()
        End Sub


        ''' <summary>
        ''' A bar shows only while the panel is visible and its state is not Hidden.
        ''' </summary>
        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)

            If skinnedScrollBars(BarOrientation.Horizontal) IsNot Nothing Then skinnedScrollBars(BarOrientation.Horizontal).Visible = Visible AndAlso scrollBarState(BarOrientation.Horizontal) <> BarState.Hidden
            If skinnedScrollBars(BarOrientation.Vertical) IsNot Nothing Then skinnedScrollBars(BarOrientation.Vertical).Visible = Visible AndAlso scrollBarState(BarOrientation.Vertical) <> BarState.Hidden
        End Sub

        ''' <summary>
        ''' Invalidates the panel and any skinned bars whatever the argument.
        ''' </summary>
        Public Overloads Sub Invalidate(ByVal invalidateChildren As Boolean)
            MyBase.Invalidate()
            For i As Integer = 0 To 1
                If skinnedScrollBars(i) IsNot Nothing Then skinnedScrollBars(i).Invalidate()
            Next
        End Sub

        ''' <summary>
        ''' Forwards to the inner panel; on a panel without one it does nothing.
        ''' </summary>
        Protected Sub HidePopupScrollBar()
            If clientPanel IsNot Nothing Then clientPanel.HidePopupScrollBar()
        End Sub

        ''' <summary>
        ''' Content size in the same units as positions: pixels across, rows down. The setter sizes
        ''' the client area for the new maxima before storing them, then reconfigures each allowed
        ''' bar once the handle exists. The getter adds back the one that was subtracted.
        ''' </summary>
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property AutoScrollSize() As Size
            Get
                If clientPanel IsNot Nothing Then Return clientPanel.AutoScrollSize
                Return New Size(scrollBarMaxValue(0) + 1, scrollBarMaxValue(1) + 1)
            End Get
            Set(ByVal Value As Size)

                If clientPanel IsNot Nothing Then
                    clientPanel.AutoScrollSize = Value
                Else
                    Dim scrollBarMaxValue() As Integer = {Value.Width - 1, Value.Height - 1}
                    Dim barStates() As BarState = SetClientRectangle(scrollBarMaxValue)

                    For i As Integer = 0 To 1
                        If Not scrollAllowed(i) Then Continue For
                        Me.scrollBarMaxValue(i) = scrollBarMaxValue(i)
                        If IsHandleCreated Then ConfigureScrollBar(i, barStates(BarOrientation.Vertical) <> BarState.Hidden AndAlso barStates(BarOrientation.Horizontal) <> BarState.Hidden)
                    Next
                End If
            End Set
        End Property

        ''' <summary>
        ''' Setting it keeps the width and starts a reconfiguration only when the value actually
        ''' changes.
        ''' </summary>
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property AutoScrollHeight() As Integer
            Get
                If clientPanel IsNot Nothing Then Return clientPanel.AutoScrollHeight
                Return scrollBarMaxValue(1) + 1
            End Get
            Set(ByVal Value As Integer)
                If Value <> AutoScrollHeight Then AutoScrollSize = New Size(AutoScrollSize.Width, Value)
            End Set
        End Property


        ''' <summary>
        ''' Brings one bar in line with clientRect and scrollBarMaxValue. It works out the page,
        ''' pulls the position back if the page would run past the end, and decides whether to hide.
        ''' It then creates or places the skinned bar, pushes range, page and position to the window
        ''' and updates scrollBarState. bothBarsDisplayed extends the vertical bar over the corner.
        ''' </summary>
        Private Sub ConfigureScrollBar(orientation As Integer, bothBarsDisplayed As Boolean)

            ' Negative sizes from a tiny panel are floored at zero before margins and padding are
            ' taken off.
            Dim rect As Rectangle = clientRect
            If rect.Width < 0 Then rect.Width = 0
            If rect.Height < 0 Then rect.Height = 0
            rect.Y += Margin.Top
            rect.Height -= Padding.Vertical + PanelScrollHeightAdjustment + Margin.Vertical
            rect.Width -= Padding.Horizontal

            ' For example, a usable height of 205 with rows of 20 gives a vertical page of 10
            ' rows.
            scrollBarPageSize(orientation) = If(orientation = BarOrientation.Horizontal, rect.Width, rect.Height \ verticalScrollItemHeight)

            ' For example, maximum 99, page 30 and position 80 reach 110, past 100, so the
            ' position becomes 70; when the whole range fits the page, it becomes 0. The shift is
            ' reported as an application scroll.
            If scrollBarPosition(orientation) + scrollBarPageSize(orientation) > scrollBarMaxValue(orientation) + 1 Then
                Dim oldValue As Integer = scrollBarPosition(orientation)
                scrollBarPosition(orientation) = If(scrollBarMaxValue(orientation) < scrollBarPageSize(orientation), 0, scrollBarMaxValue(orientation) + 1 - scrollBarPageSize(orientation))
                If scrollBarPosition(orientation) <> oldValue Then OnScroll(New PanelScrollEventArgs(ScrollEventType.ThumbPosition, oldValue, scrollBarPosition(orientation), CType(orientation, ScrollOrientation), ScrollSourceType.Application))
            End If

            ' The bar is hidden when suppressed, or when its content fits and either auto-hide is
            ' on or the bar is horizontal.
            Dim customPanelHide As Boolean = scrollBarSuppressed(orientation) OrElse (AutoHideScrollBars OrElse orientation = BarOrientation.Horizontal) AndAlso scrollBarMaxValue(orientation) < scrollBarPageSize(orientation)
            Dim temporarilyRemove As Boolean = False

            Dim thumbBounds As Rectangle
            Dim showOverlapBox As Boolean
            ' Skinned bars are built only for bars that will show, and only when the theme is not
            ' native or drawing over a picture was requested.
            If Not customPanelHide AndAlso (Not CurrentTheme.Settings.UseNativeScrollBars OrElse ScrollBarDrawOnPicture) Then

                If orientation = BarOrientation.Vertical Then
                    showOverlapBox = bothBarsDisplayed
                    If ScrollBarAlignment = Side.Left Then
                        thumbBounds = New Rectangle(Left, Top, scrollBarVerticalWidth, clientRect.Height)
                    Else
                        ' On the right, the bar starts after the client width; with both bars
                        ' showing, it runs down over the corner below the client area.
                        thumbBounds = New Rectangle(Left + clientRect.Width, Top, scrollBarVerticalWidth, If(Not bothBarsDisplayed, clientRect.Height, clientRect.Height + GuiSettings.HorizontalScrollBarHeight))
                    End If
                    If ShowBorders Then thumbBounds.Offset(1, 1)
                Else
                    showOverlapBox = False
                    ' The horizontal bar spans only the client width and leaves the corner to the
                    ' vertical bar.
                    thumbBounds = New Rectangle(Left, Top + clientRect.Height, clientRect.Width, GuiSettings.HorizontalScrollBarHeight)
                    If ShowBorders Then thumbBounds.Offset(1, 1)
                End If

                If skinnedScrollBars(orientation) Is Nothing Then
                    If Not CurrentTheme.Settings.UseNativeScrollBars OrElse ScrollBarDrawOnPicture Then

                        skinnedScrollBars(orientation) = New SkinnedScrollBar(Me, orientation, Margin, ScrollBarColors)
                        skinnedScrollBars(orientation).SetConfiguration(thumbBounds, scrollBarPageSize(orientation), scrollBarMaxValue(orientation), showOverlapBox, scrollBarPosition(orientation))

                        ' Without a parent yet, the bar is queued for OnParentChanged.
                        If Parent IsNot Nothing Then
                            Parent.Controls.Add(skinnedScrollBars(orientation))
                            skinnedScrollBars(orientation).BringToFront()
                        Else
                            pendingSkinnedScrollBars.Add(skinnedScrollBars(orientation))
                        End If
                        If backgroundImage IsNot Nothing Then skinnedScrollBars(orientation).SetBackgroundImage(backgroundImage, backgroundImageSourceLocation, backgroundSliderColor)

                        AddHandler skinnedScrollBars(orientation).Scroll, AddressOf skinnedScrollbars_Scroll
                        AddHandler skinnedScrollBars(orientation).MouseWheel, AddressOf skinnedScrollbars_MouseWheel
                    End If
                Else
                    If thumbBounds <> skinnedScrollBars(orientation).Bounds Then skinnedScrollBars(orientation).Bounds = thumbBounds
                    If Not skinnedScrollBars(orientation).Visible Then
                        skinnedScrollBars(orientation).Visible = True
                        If Parent IsNot Nothing Then
                            Try
                                ' Child index 0 is the front of the z-order, so index - 1 puts the
                                ' bar just in front of this panel. When the panel is already at
                                ' index 0 the bar takes index 0, the very front (-1 would send it to
                                ' the back).
                                Parent.Controls.SetChildIndex(skinnedScrollBars(orientation), Math.Max(0, Parent.Controls.GetChildIndex(Me) - 1))
                            Catch ex As Exception
                                skinnedScrollBars(orientation).BringToFront()
                            End Try
                        End If
                    End If
                End If
            End If

            ' With a background image and skinned bars, painting is suspended while a left-aligned
            ' bar appears or disappears, or while a bar is suppressed; Finally resumes it even if
            ' a step throws.
            If backgroundImage IsNot Nothing AndAlso Not CurrentTheme.Settings.UseNativeScrollBars Then
                If (ScrollBarAlignment = Side.Left AndAlso ((customPanelHide AndAlso scrollBarState(orientation) <> BarState.Hidden) OrElse (Not customPanelHide AndAlso scrollBarState(orientation) = BarState.Hidden))) OrElse scrollBarSuppressed(orientation) Then
                    temporarilyRemove = True
                    Win32.SuspendPaint(Me)
                End If
            End If

            Try
                Dim si As New SCROLLINFO
                si.cbSize = Runtime.InteropServices.Marshal.SizeOf(si)
                si.fMask = &H7      'SIF_PAGE | SIF_RANGE | SIF_POS 
                si.nMin = 0
                si.nMax = scrollBarMaxValue(orientation)
                si.nPos = scrollBarPosition(orientation)
                si.nPage = scrollBarPageSize(orientation)

                ' For native bars whose content fits, range and page get the same large value, so
                ' the page covers the whole range.
                If CurrentTheme.Settings.UseNativeScrollBars Then
                    If si.nMax < si.nPage Then
                        si.nMax = 32000
                        si.nPage = 32000
                    End If
                End If

                ' Stores the position the window kept, which may differ from the requested one
                ' after the window's own clamping.
                scrollBarPosition(orientation) = SetScrollInfo(Handle, orientation, si, CurrentTheme.Settings.UseNativeScrollBars)

                ' When hiding: a bar that was showing is hidden and marked Hidden. One already
                ' hidden is hidden again in the window only when suppressed or when no skinned bar
                ' exists. Both branches return early, and Finally still resumes painting.
                If customPanelHide Then
                    If scrollBarState(orientation) <> BarState.Hidden Then
                        If skinnedScrollBars(orientation) IsNot Nothing Then skinnedScrollBars(orientation).Visible = False
                        ShowScrollBar(Handle, orientation, False)
                        scrollBarState(orientation) = BarState.Hidden
                        Return
                    ElseIf scrollBarSuppressed(orientation) OrElse skinnedScrollBars(orientation) Is Nothing Then
                        ShowScrollBar(Handle, orientation, False)
                        Return
                    End If
                Else
                    ' The skinned bar is refreshed with the stored position, so it matches the
                    ' window's value.
                    If Not CurrentTheme.Settings.UseNativeScrollBars Then
                        skinnedScrollBars(orientation).SetConfiguration(thumbBounds, scrollBarPageSize(orientation), scrollBarMaxValue(orientation), showOverlapBox, scrollBarPosition(orientation))
                        skinnedScrollBars(orientation).Invalidate()
                    End If

                    ' Enabled when the content overflows the page, NotEnabled when it fits but the
                    ' bar is kept.
                    Dim newState As BarState = If(scrollBarMaxValue(orientation) < scrollBarPageSize(orientation), BarState.NotEnabled, BarState.Enabled)
                    If newState <> scrollBarState(orientation) Then
                        ' BarState values of Hidden or below count as not shown, so ShowScrollBar is
                        ' called only when coming out of such a state. A change between shown
                        ' states only updates scrollBarState.
                        If scrollBarState(orientation) <= BarState.Hidden Then
                            If skinnedScrollBars(orientation) IsNot Nothing Then skinnedScrollBars(orientation).Visible = True
                            ShowScrollBar(Handle, orientation, True)
                        End If
                        scrollBarState(orientation) = newState
                    End If
                End If

            Finally
                If temporarilyRemove Then Win32.ResumePaint(Me, True)
            End Try
        End Sub

        ''' <summary>
        ''' Adds the bars queued by ConfigureScrollBar to the new parent and raises them.
        ''' </summary>
        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            For i As Integer = 0 To pendingSkinnedScrollBars.Count - 1
                Parent.Controls.Add(pendingSkinnedScrollBars(i))
                pendingSkinnedScrollBars(i).BringToFront()
            Next
            pendingSkinnedScrollBars.Clear()
        End Sub


        ''' <summary>
        ''' True only for Enabled; a NotEnabled bar is on screen but does not count.
        ''' </summary>
        Default Public ReadOnly Property ScrollBarVisible(orientation As ScrollOrientation) As Boolean
            Get
                Return scrollBarState(CInt(orientation)) = BarState.Enabled
            End Get
        End Property

        ''' <summary>
        ''' Positions are horizontal pixels and vertical rows. The setter is an application scroll,
        ''' so it is applied at once rather than animated.
        ''' </summary>
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property AutoScrollPosition() As Point
            Get
                If clientPanel IsNot Nothing Then Return clientPanel.AutoScrollPosition
                Return New Point(scrollBarPosition(BarOrientation.Horizontal), scrollBarPosition(BarOrientation.Vertical))
            End Get
            Set(ByVal Value As Point)
                SetAutoScrollPosition(Value, ScrollSourceType.Application)
            End Set
        End Property

        ''' <summary>
        ''' Before the handle exists, positions are only stored and ConfigureScrollBar later pushes
        ''' them to the window. After that, each is sent as an absolute request:
        ''' ScrollEventType.First carries the target in delta.
        ''' </summary>
        Protected Sub SetAutoScrollPosition(value As Point, source As ScrollSourceType)
            If clientPanel IsNot Nothing Then
                clientPanel.SetAutoScrollPosition(value, source)
            Else
                Dim scrollBarPosition() As Integer = {value.X, value.Y}
                For i As Integer = 0 To 1
                    If Not scrollAllowed(i) Then Continue For
                    If Not IsHandleCreated Then
                        Me.scrollBarPosition(i) = scrollBarPosition(i)
                    Else
                        SetScrollBarPosition(i, ScrollEventType.First, scrollBarPosition(i), source)
                    End If
                Next
            End If
        End Sub

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property HorizontalScrollPosition() As Integer
            Get
                If clientPanel IsNot Nothing Then Return clientPanel.HorizontalScrollPosition
                Return scrollBarPosition(BarOrientation.Horizontal)
            End Get
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property VerticalScrollPosition() As Integer
            Get
                If clientPanel IsNot Nothing Then Return clientPanel.VerticalScrollPosition
                Return scrollBarPosition(BarOrientation.Vertical)
            End Get
            Set(ByVal value As Integer)
                SetVerticalScrollPosition(value, ScrollSourceType.Application)
            End Set
        End Property

        ''' <summary>
        ''' Returns early when the value is unchanged, so no Scroll event or animation starts; the
        ''' horizontal coordinate is passed along from this panel's stored position.
        ''' </summary>
        Protected Sub SetVerticalScrollPosition(value As Integer, source As ScrollSourceType)
            If value = VerticalScrollPosition Then Return
            SetAutoScrollPosition(New Point(scrollBarPosition(BarOrientation.Horizontal), value), source)
        End Sub

        ''' <summary>
        ''' While an animation runs, it returns the destination, so a caller working out the next
        ''' wheel step builds on where the scroll is heading rather than the frame on screen.
        ''' </summary>
        Protected Function GetMouseWheelVerticalScrollPosition() As Integer
            SyncLock scrollLoopLock
                If scrollLoopAlive Then
                    Return scrollMouseWheelTargetPos
                End If
            End SyncLock

            Return VerticalScrollPosition
        End Function

        ''' <summary>
        ''' Takes focus on a press when focus is allowed, so keys then reach ProcessDialogKey and
        ''' OnKeyDown.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If AllowFocus Then Focus()
        End Sub

        ''' <summary>
        ''' Accumulates wheel delta and scrolls by whole notches of 120, the standard wheel unit;
        ''' with an inner panel, the whole event is handed to it.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If clientPanel IsNot Nothing Then
                clientPanel.OnMouseWheel(e)
                Return
            End If

            ' Acts only when a vertical bar is allowed and Enabled.
            If Not verticalScrollBarAllowed OrElse Not scrollBarState(BarOrientation.Vertical) = BarState.Enabled Then Return

            ' The carried remainder is dropped when direction reverses, or when more than 1000 ms
            ' have passed since the last reset; ticks are 100 ns, so dividing by 10000 gives
            ' milliseconds.
            If (e.Delta > 0 AndAlso cumulativeScrollDelta < 0) OrElse
            (e.Delta < 0 AndAlso cumulativeScrollDelta > 0) OrElse
                (DateTime.UtcNow.Ticks - lastMouseScrollTicks) \ 10000 > 1000 Then
                cumulativeScrollDelta = 0
                lastMouseScrollTicks = DateTime.UtcNow.Ticks
            End If

            cumulativeScrollDelta += e.Delta
            ' For example, deltas of 60 and then 60 give no step and then one step, and a single
            ' 240 gives two. The remainder keeps its sign for the next message.
            Dim iterations As Integer = cumulativeScrollDelta \ 120
            If iterations <> 0 Then
                cumulativeScrollDelta -= iterations * 120

                ' A positive delta gives a negative relative step, toward the top. With an
                ' increment of 3, each notch moves 3 rows, or 1 with Alt; with 9, it moves 9, or 3
                ' with Alt.
                SetScrollBarPosition(BarOrientation.Vertical, ScrollEventType.ThumbPosition, -(iterations * If(ModifierKeys = Keys.Alt, If(ScrollMouseWheelIncrement <= 3, 1, ScrollMouseWheelIncrement \ 3), ScrollMouseWheelIncrement)), ScrollSourceType.UserMouseWheel)
            End If
        End Sub

        ''' <summary>
        ''' The bar reports an absolute position, which is applied as a drag, so moves under the
        ''' size threshold are animated.
        ''' </summary>
        Private Sub skinnedScrollbars_Scroll(sender As Object, e As ScrollEventArgs)
            SetScrollBarPosition(e.ScrollOrientation, ScrollEventType.First, e.NewValue, ScrollSourceType.UserMouseDrag)
        End Sub

        ''' <summary>
        ''' A wheel turned over a skinned bar scrolls the panel as if the pointer were over the
        ''' panel.
        ''' </summary>
        Private Sub skinnedScrollbars_MouseWheel(sender As Object, e As MouseEventArgs)
            OnMouseWheel(e)
        End Sub

        ''' <summary>
        ''' Only invalidations that overlap the panel's own area set the pending flag.
        ''' </summary>
        Protected Overrides Sub OnInvalidated(e As InvalidateEventArgs)
            If New Rectangle(Point.Empty, Bounds.Size).IntersectsWith(e.InvalidRect) Then invalidatePending = True
            MyBase.OnInvalidated(e)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)

            Select Case m.Msg
                Case &H114      'WM_HSCROLL
                    ' The low word of wParam is the request code, cast directly to
                    ' ScrollEventType; delta is 0 because these codes carry no amount, and
                    ' ThumbTrack reads the track position itself.
                    SetScrollBarPosition(BarOrientation.Horizontal, CType(m.WParam.ToInt32 And &HFFFF, ScrollEventType), 0, ScrollSourceType.Application)
                    Return
                Case &H115      'WM_VSCROLL
                    SetScrollBarPosition(BarOrientation.Vertical, CType(m.WParam.ToInt32 And &HFFFF, ScrollEventType), 0, ScrollSourceType.Application)
                    Return

                ' Default non-client painting runs first, then the border is drawn over it.
                Case Win32.WM_NCPAINT
                    MyBase.WndProc(m)
                    If ShowBorders Then Win32.DrawBorder(m, Me, Not clientPaintStarted)
                    Return

                ' Left to default handling when no vertical bar is allowed and Enabled.
                Case Win32.WM_MOUSEWHEEL
                    If Not verticalScrollBarAllowed OrElse Not scrollBarState(BarOrientation.Vertical) = BarState.Enabled Then
                        MyBase.WndProc(m)
                        Return
                    End If

                    Dim point As Point = DataHelper.GetPointFromMessageParam(m.LParam)
                    ' The wheel delta is the signed high word of wParam's low 32 bits: shifting
                    ' left 32 and then arithmetically right 48 sign-extends it, so -120 comes out
                    ' as -120 rather than 65416.
                    OnMouseWheel(New MouseEventArgs(MouseButtons.None, 0, point.X, point.Y, CInt((m.WParam.ToInt64 << 32) >> 48)))
                    Return

                ' Marks that client painting has begun and that pending invalidation is being
                ' served, then falls through to default handling.
                Case Win32.WM_PAINT
                    clientPaintStarted = True
                    invalidatePending = False
            End Select

            MyBase.WndProc(m)
        End Sub

        ''' <summary>
        ''' The inner panel paints through this panel's OnPaint, so subclasses draw on the inner
        ''' surface.
        ''' </summary>
        Private Sub clientPanel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
            OnPaint(e)
        End Sub

        ''' <summary>
        ''' Turns a request into a clamped target, then either applies it at once or animates.
        ''' Application requests, zero moves and moves of at least Display.GetDpiScaledHeight(600)
        ''' positions are applied immediately. Smaller wheel and drag moves go to a single
        ''' background task that eases toward the latest target.
        ''' </summary>
        Private Sub SetScrollBarPosition(orientation As Integer, scrollType As ScrollEventType, delta As Integer, source As ScrollSourceType)

            ' With an inner panel, the request is forwarded there and the resulting position
            ' copied back.
            If clientPanel IsNot Nothing Then
                clientPanel.SetScrollBarPosition(orientation, scrollType, delta, source)
                scrollBarPosition(orientation) = clientPanel.scrollBarPosition(orientation)
                Return
            End If

            SyncLock scrollLoopLock
                ' Interrupts a running animation at once: queued steps skip, and the pause between
                ' steps returns early.
                scrollLoopReset = True
                scrollDelay.Set()

                Dim si As New SCROLLINFO
                si.cbSize = Runtime.InteropServices.Marshal.SizeOf(si)
                si.fMask = &H14     'SIF_TRACKPOS | SIF_POS 
                GetScrollInfo(Handle, orientation, si)

                ' The target starts from the window's current position, so relative requests build
                ' on where the scroll has actually got to.
                scrollLoopStartPos = si.nPos
                scrollLoopTargetPos = scrollLoopStartPos
                If scrollType = ScrollEventType.EndScroll Then Return
                Select Case scrollType
                    Case ScrollEventType.SmallDecrement
                        scrollLoopTargetPos -= smallIncrement
                    Case ScrollEventType.SmallIncrement
                        scrollLoopTargetPos += smallIncrement
                    Case ScrollEventType.LargeDecrement
                        scrollLoopTargetPos -= scrollBarPageSize(orientation)
                    Case ScrollEventType.LargeIncrement
                        scrollLoopTargetPos += scrollBarPageSize(orientation)
                    ' ThumbPosition is relative (delta is added), First is absolute (delta is the
                    ' target), and ThumbTrack uses the live track position read above.
                    Case ScrollEventType.ThumbPosition
                        scrollLoopTargetPos += delta
                    Case ScrollEventType.ThumbTrack
                        scrollLoopTargetPos = si.nTrackPos
                    Case ScrollEventType.First
                        scrollLoopTargetPos = delta
                    Case ScrollEventType.Last
                        scrollLoopTargetPos = scrollBarMaxValue(orientation)
                End Select
                ' Clamped to 0 through scrollBarMaxValue; the skinned bar's SetConfiguration
                ' further limits its slider to the last full page.
                If scrollLoopTargetPos < 0 Then
                    scrollLoopTargetPos = 0
                ElseIf scrollLoopTargetPos > scrollBarMaxValue(orientation) Then
                    scrollLoopTargetPos = scrollBarMaxValue(orientation)
                End If

                ' The skinned slider jumps straight to the target while the content animates
                ' toward it.
                If skinnedScrollBars(orientation) IsNot Nothing Then skinnedScrollBars(orientation).SetPosition(scrollLoopTargetPos)

                ' delta is reused as the distance to travel, which decides between animating and
                ' applying at once.
                delta = Math.Abs(scrollLoopTargetPos - scrollLoopStartPos)
                If source <> ScrollSourceType.Application AndAlso delta > 0 AndAlso delta < Display.GetDpiScaledHeight(600) Then


                    ' Only one task runs at a time; when it is already alive, it picks up the new
                    ' start and target on its next pass.
                    If Not scrollLoopAlive Then
                        scrollLoopAlive = True
                        Task.Factory.StartNew(Sub()

                                                  Dim targetPos As Integer
                                                  Try
                                                      ' Each pass takes the latest target under the lock
                                                      ' and resets the pending slot to MinValue. When
                                                      ' nothing is pending, the task marks itself finished
                                                      ' and, for wheel scrolls, calls
                                                      ' OnMouseWheelCompleted.
                                                      Do
                                                          Dim currentPos As Integer
                                                          Dim loopFinished As Boolean
                                                          SyncLock scrollLoopLock
                                                              scrollLoopReset = False
                                                              scrollDelay.Reset()
                                                              loopFinished = scrollLoopTargetPos = Integer.MinValue
                                                              If loopFinished Then scrollLoopAlive = False
                                                              If Not loopFinished Then
                                                                  currentPos = scrollLoopStartPos
                                                                  scrollMouseWheelTargetPos = scrollLoopTargetPos
                                                                  targetPos = scrollLoopTargetPos
                                                                  scrollLoopTargetPos = Integer.MinValue
                                                              End If
                                                          End SyncLock
                                                          If loopFinished Then
                                                              If source = ScrollSourceType.UserMouseWheel Then OnMouseWheelCompleted()
                                                              Return
                                                          End If
                                                          Try
                                                              ' Twelve easing steps. Iterations 12 and 11 cover
                                                              ' half the remaining distance, 10 to 7 a quarter,
                                                              ' then 1/6 down to the whole remainder at iteration
                                                              ' 1, so the last step lands exactly on the target.
                                                              ' From 0 to 100 the positions are 50, 75, 81, 85,
                                                              ' 88, 91, 92, 93, 94, 96, 98 and 100.
                                                              Dim scrollLoopIteration As Integer = 12
                                                              Do
                                                                  If scrollLoopReset Then Exit Do
                                                                  Dim interval As Integer
                                                                  Select Case scrollLoopIteration
                                                                      Case Is > 10 : interval = 2
                                                                      Case Is > 6 : interval = 4
                                                                      Case Else : interval = scrollLoopIteration
                                                                  End Select
                                                                  interval = (targetPos - currentPos) \ interval
                                                                  ' Steps that round to zero are skipped without a
                                                                  ' pause.
                                                                  If interval <> 0 Then
                                                                      currentPos += interval
                                                                      ' Each step runs on the UI thread and skips itself
                                                                      ' if a newer request has arrived meanwhile.
                                                                      MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                                                                                       If scrollLoopReset Then Return
                                                                                                                       PerformScrollAction(orientation, scrollType, currentPos, source)
                                                                                                                   End Sub))
                                                                      If scrollLoopReset Then Exit Do
                                                                      ' Pauses about 16 ms between steps, with none after
                                                                      ' the last; a set scrollDelay ends the pass early,
                                                                      ' so the next pass starts from the new request.
                                                                      If scrollLoopIteration > 1 AndAlso scrollDelay.WaitOne(16) Then Exit Do
                                                                  End If
                                                                  scrollLoopIteration -= 1
                                                              Loop While scrollLoopIteration >= 1
                                                          Catch
                                                          End Try
                                                      Loop
                                                  Catch ex As Exception
                                                      ' On an unexpected failure the task stops, clears
                                                      ' the alive flag without taking the lock and still
                                                      ' reports wheel completion.
                                                      scrollLoopAlive = False
                                                      If source = ScrollSourceType.UserMouseWheel Then OnMouseWheelCompleted()
                                                  End Try
                                              End Sub)
                    End If

                Else
                    ' Immediate path: applied synchronously with nothing left pending.
                    PerformScrollAction(orientation, scrollType, scrollLoopTargetPos, source)
                    scrollLoopTargetPos = Integer.MinValue
                    If source = ScrollSourceType.UserMouseWheel Then OnMouseWheelCompleted()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Hook for subclasses, called once a wheel scroll has been applied or its animation has
        ''' run out of targets.
        ''' </summary>
        Protected Overridable Sub OnMouseWheelCompleted()

        End Sub

        ''' <summary>
        ''' Sets the window position and reads it back, because the window may adjust it. Scroll is
        ''' raised only when the position actually changed, with the previous position as the old
        ''' value.
        ''' </summary>
        Private Sub PerformScrollAction(orientation As Integer, scrollType As ScrollEventType, targetPos As Integer, source As ScrollSourceType)
            Dim oldPos As Integer = SetScrollPos(Handle, orientation, targetPos, CurrentTheme.Settings.UseNativeScrollBars)
            Dim si As New SCROLLINFO
            si.cbSize = Runtime.InteropServices.Marshal.SizeOf(si)
            si.fMask = &H14     'SIF_TRACKPOS | SIF_POS 
            GetScrollInfo(Handle, orientation, si)

            scrollBarPosition(orientation) = si.nPos

            If scrollBarPosition(orientation) <> oldPos Then OnScroll(New PanelScrollEventArgs(scrollType, oldPos, scrollBarPosition(orientation), CType(orientation, ScrollOrientation), source))
        End Sub

        ''' <summary>
        ''' Converts the change into pixels and moves the display. For example, rows 5 to 8 with
        ''' rows of 20 give -60, shifting the content up 60 pixels.
        ''' </summary>
        Protected Overridable Sub OnScroll(e As PanelScrollEventArgs)

            Dim scrollAmount As Integer = e.OldValue - e.NewValue
            If scrollAmount <> 0 Then
                If e.ScrollOrientation = ScrollOrientation.VerticalScroll Then scrollAmount *= verticalScrollItemHeight

                ' Shifts a band reaching AutoScrollHeight above the client area and the same
                ' distance below it, by the scroll amount.
                If moveContainedControls Then
                    Win32.ScrollWindow(Handle, New Rectangle(clientRect.Left, -AutoScrollHeight, clientRect.Width, AutoScrollHeight * 2), 0, scrollAmount, &H7)
                ElseIf backgroundImage IsNot Nothing OrElse invalidatePending Then
                    MyBase.Invalidate(clientRect)
                    Update()
                Else
                    If e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then
                        ' A move of nearly a whole view leaves nothing to reuse, so the area is
                        ' repainted rather than shifted.
                        If Math.Abs(scrollAmount) >= clientRect.Width - 1 Then
                            MyBase.Invalidate(clientRect)
                            Update()
                        Else
                            Win32.ScrollWindow(Handle, clientRect, scrollAmount, 0, &H2)
                        End If
                    Else
                        If Math.Abs(scrollAmount) >= clientRect.Height - verticalScrollItemHeight Then
                            MyBase.Invalidate(clientRect)
                            Update()
                        Else
                            Win32.ScrollWindow(Handle, clientRect, 0, scrollAmount, &H2)
                        End If
                    End If
                End If
            End If

            ' Raised on every call, including when the amount is zero.
            RaiseEvent Scroll(Me, e)
        End Sub

        Private Sub clientPanel_Scroll(ByVal sender As Object, ByVal e As PanelScrollEventArgs)
            OnScroll(e)
        End Sub

        ''' <summary>
        ''' Enter, Space and the arrow keys, with any modifiers, go to OnKeyDown first; if handled
        ''' there, the key is consumed instead of moving dialog focus.
        ''' </summary>
        Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
            Select Case keyData And Not (Keys.Shift Or Keys.Control Or Keys.Alt)
                Case Keys.Enter, Keys.Space, Keys.Left, Keys.Up, Keys.Right, Keys.Down
                    Dim e As New System.Windows.Forms.KeyEventArgs(keyData)
                    OnKeyDown(e)

                    If e.Handled Then Return True
            End Select

            Return MyBase.ProcessDialogKey(keyData)
        End Function


        ''' <summary>
        ''' Owner-drawn scroll bar hosted beside its panel. SetConfiguration computes track and
        ''' slider geometry and renders the whole bar into a cached bitmap that OnPaint copies.
        ''' Mouse input is turned into Scroll events for the panel to apply.
        ''' </summary>
        Private NotInheritable Class SkinnedScrollBar
            Inherits Control

            ''' <summary>
            ''' Raised with the requested slider position; the bar does not move itself but waits
            ''' for the panel to call SetPosition.
            ''' </summary>
            Public Event Scroll As ScrollEventHandler
            ''' <summary>
            ''' Raised for a press in the top margin of a vertical bar.
            ''' </summary>
            Public Event ButtonClick As EventHandler

            Private ReadOnly parentPanel As Panel
            ''' <summary>
            ''' True while the button is held after a press on the slider's band; it selects the
            ''' default slider colours instead of the lowlight set.
            ''' </summary>
            Private active As Boolean = False
            Private orientation As Integer
            Private colors As Settings.Skin.ScrollBarColorSet
            Private transparentSliderColor As Color
            ''' <summary>
            ''' Cached rendering of the whole bar; it is only ever enlarged.
            ''' </summary>
            Private scrollBarImage As Win32.GdiBitmap
            Private backgroundImage As Win32.SynchronisedGdiBitmap
            Private backgroundImageSourceLocation As Point
            ''' <summary>
            ''' Track area between the end-button areas, in the bar's own coordinates.
            ''' </summary>
            Private scrollableBounds As Rectangle
            Private sliderBounds As Rectangle
            ''' <summary>
            ''' Kept between 0 and maximumPosition + 1 - pageSize by SetConfiguration.
            ''' </summary>
            Private sliderPosition As Integer = 0
            Private maximumPosition As Integer
            Private pageSize As Integer
            Private showOverlapBox As Boolean = False
            ''' <summary>
            ''' Set when a press lands on the slider; it lets a drag continue after the pointer
            ''' leaves the slider's band.
            ''' </summary>
            Private dragInitiated As Boolean = False
            ''' <summary>
            ''' Created on the first press; it repeats the press handling after 350 ms, then every
            ''' 50 ms.
            ''' </summary>
            Private mouseRepeatTimer As Timer
            Private mouseRepeatEnabled As Boolean = False
            Private mouseOverSlider As Boolean = False
            Private lastMouseDownSliderBarOffset As Integer ' offset of mouse click to top of slider bar

            ''' <summary>
            ''' Pointer position at the last press, or at the last move that changed the position,
            ''' in client coordinates.
            ''' </summary>
            Private lastMousePos As Point

            ''' <summary>
            ''' Length of each end-button area: the slider margin plus one when there are no arrows,
            ''' else the system vertical bar width. Shared, so it is fixed once for all bars.
            ''' </summary>
            Private Shared ReadOnly thumbSize As Integer = If(CurrentTheme.Settings.ScrollBarEffectiveNoArrows, 1 + CurrentTheme.Settings.ScrollBarSliderMargin, SystemInformation.VerticalScrollBarWidth)

            ''' <summary>
            ''' Colours are blended before any drawing; GetAlphaBlendedColors reads the panel's
            ''' colours, so parentPanel is stored first.
            ''' </summary>
            Public Sub New(parent As Panel, orientation As Integer, margin As Padding, colors As Settings.Skin.ScrollBarColorSet)

                SetStyle(ControlStyles.Selectable, False)
                SetStyle(ControlStyles.AllPaintingInWmPaint, True)
                SetStyle(ControlStyles.UserPaint, True)
                SetStyle(ControlStyles.Opaque, True)

                parentPanel = parent
                Me.colors = GetAlphaBlendedColors(colors)
                Me.Margin = margin
                Me.orientation = orientation
            End Sub

            Protected Overrides Sub Dispose(disposing As Boolean)
                If mouseRepeatTimer IsNot Nothing Then mouseRepeatTimer.Dispose()
                scrollBarImage.Dispose()
                MyBase.Dispose(disposing)
            End Sub

            ''' <summary>
            ''' The colours are reblended and the bar redrawn at its current bounds with the new
            ''' image.
            ''' </summary>
            Public Sub SetBackgroundImage(image As Win32.SynchronisedGdiBitmap, sourceLocation As Point, sliderColor As Color)
                transparentSliderColor = sliderColor
                backgroundImageSourceLocation = sourceLocation
                backgroundImage = image
                colors = GetAlphaBlendedColors(parentPanel.ScrollBarColors)
                SetConfiguration(Bounds, pageSize, maximumPosition, showOverlapBox, sliderPosition)
            End Sub


            ''' <summary>
            ''' For narrow bars, the background takes the panel's back colour, each slider gradient
            ''' collapses to its midpoint colour, and the border is mixed with that midpoint; the
            ''' lowlight set is handled only when defined. Otherwise, the background is blended
            ''' against the panel's BackColor.
            ''' </summary>
            Private Function GetAlphaBlendedColors(colors As Settings.Skin.ScrollBarColorSet) As Settings.Skin.ScrollBarColorSet

                If GuiSettings.NarrowScrollBars Then
                    colors.Background.BackColor = parentPanel.Colors.[Default].BackColor
                    colors.Background.BackColor2 = parentPanel.Colors.[Default].BackColor
                    colors.Background.BorderColor = parentPanel.Colors.[Default].BackColor

                    Dim midColor As Color = ColorElement.GetMidColor(colors.Slider.Default.BackColor, colors.Slider.Default.BackColor2, 0.5)

                    colors.Slider.Default.BackColor = midColor
                    colors.Slider.Default.BackColor2 = midColor
                    colors.Slider.Default.BorderColor = ColorElement.GetMidColor(colors.Slider.Default.BorderColor, midColor, 0.25)

                    If Not colors.Slider.Lowlight.BackColor.IsEmpty Then
                        midColor = ColorElement.GetMidColor(colors.Slider.Lowlight.BackColor, colors.Slider.Lowlight.BackColor2, 0.5)

                        colors.Slider.Lowlight.BackColor = midColor
                        colors.Slider.Lowlight.BackColor2 = midColor
                        colors.Slider.Lowlight.BorderColor = ColorElement.GetMidColor(colors.Slider.Lowlight.BorderColor, midColor, 0.25)
                    End If

                Else
                    colors.Background.SetAlphaBlendedColors(parentPanel.BackColor)
                End If

                Return colors
            End Function

            Public Sub ResetColors(colors As Settings.Skin.ScrollBarColorSet)
                Me.colors = GetAlphaBlendedColors(colors)
                SetConfiguration(Bounds, pageSize, maximumPosition, showOverlapBox, sliderPosition)
                Invalidate()
            End Sub

            ''' <summary>
            ''' Slider rectangle in the bar's own coordinates, not the panel's.
            ''' </summary>
            Public Function GetSliderBounds() As Rectangle
                Return sliderBounds
            End Function

            ''' <summary>
            ''' Copies only from the cached bitmap: an empty clip renders the whole bar, otherwise
            ''' just the clipped part at the same offset.
            ''' </summary>
            Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
                If scrollBarImage.IsNotNothing Then
                    If e.ClipRectangle.IsEmpty Then
                        scrollBarImage.Render(e.Graphics, New Rectangle(0, 0, Width, Height), New Point())
                    Else
                        scrollBarImage.Render(e.Graphics, e.ClipRectangle, e.ClipRectangle.Location)
                    End If
                End If
            End Sub

            ''' <summary>
            ''' During a drag, it moves the pointer to pt and caps the grab offset at half the
            ''' slider height.
            ''' </summary>
            Public Sub ResetMousePosition(pt As Point)
                If dragInitiated Then

                    lastMousePos = pt
                    If lastMouseDownSliderBarOffset >= sliderBounds.Height \ 2 Then lastMouseDownSliderBarOffset = sliderBounds.Height \ 2

                    Cursor.Position = PointToScreen(pt)

                End If
            End Sub

            ''' <summary>
            ''' Skips equal values; otherwise redraws the union of the old and new slider
            ''' rectangles, so the vacated area repaints too.
            ''' </summary>
            Public Sub SetPosition(value As Integer)
                If value = sliderPosition Then Return

                Dim previousBounds As Rectangle = sliderBounds
                SetConfiguration(Bounds, pageSize, maximumPosition, showOverlapBox, value)
                Invalidate(Rectangle.Union(previousBounds, sliderBounds))
            End Sub

            ''' <summary>
            ''' Stores the range, clamps the position, lays out track and slider, renders the bar
            ''' into scrollBarImage and finally applies the bounds. Called on every position,
            ''' colour, hover and press change, so the bitmap always reflects the latest state.
            ''' </summary>
            Public Sub SetConfiguration(bounds As Rectangle, pageSize As Integer, maximumPosition As Integer, showOverlapBox As Boolean, sliderPosition As Integer)
                Me.pageSize = pageSize
                Me.maximumPosition = maximumPosition
                Me.showOverlapBox = showOverlapBox
                Dim verticalScrollWidth As Integer = parentPanel.scrollBarVerticalWidth

                ' For example, maximum 199 and page 20 allow positions 0 to 180, so 190 becomes
                ' 180; a range shorter than the page forces 0.
                sliderPosition = If(maximumPosition < pageSize, 0, If(sliderPosition <= maximumPosition + 1 - pageSize, sliderPosition, maximumPosition + 1 - pageSize))
                Me.sliderPosition = sliderPosition

                If orientation = BarOrientation.Vertical Then

                    ' Track length is the bar height less the margins and both end-button areas;
                    ' with the overlap box, the corner square is taken off too.
                    Dim scrollHeight As Integer = bounds.Height - Margin.Vertical - thumbSize * 2
                    If showOverlapBox Then scrollHeight -= GuiSettings.HorizontalScrollBarHeight - 1

                    scrollHeight = If(scrollHeight < 0, 0, scrollHeight)

                    scrollableBounds = New Rectangle(0, Margin.Top + thumbSize, verticalScrollWidth, scrollHeight)

                    Dim sliderHeight As Integer
                    ' Slider length is proportional to the visible fraction: a page of 20 out of
                    ' 200 rows on a 300-pixel track gives 30 pixels. Below the scaled 20-pixel
                    ' minimum it is raised to that minimum, or to one less than the track when the
                    ' track is that short.
                    If pageSize > maximumPosition Then
                        sliderHeight = scrollHeight

                    Else
                        sliderHeight = CInt(Math.Round(pageSize / (maximumPosition + 1) * scrollHeight, MidpointRounding.AwayFromZero))

                        Dim minimumSliderHeight As Integer = Display.DpiScaledPx(20)

                        If sliderHeight < minimumSliderHeight Then
                            If scrollHeight > minimumSliderHeight Then
                                sliderHeight = minimumSliderHeight
                            Else
                                sliderHeight = scrollHeight - 1
                                If sliderHeight <= 0 Then sliderHeight = 1
                            End If
                        End If
                    End If

                    ' Slider offset is proportional to the position over the last full page:
                    ' position 90 of 180 with a 300 track and a 30 slider gives 135. It is then
                    ' kept inside the track.
                    Dim sliderTop As Integer
                    If sliderPosition = 0 OrElse maximumPosition < pageSize Then
                        sliderTop = 0
                    Else
                        sliderTop = CInt(Math.Round(sliderPosition / (maximumPosition + 1 - pageSize) * (scrollableBounds.Height - sliderHeight), MidpointRounding.AwayFromZero))
                        If sliderTop + sliderHeight > scrollHeight Then sliderTop = scrollHeight - sliderHeight

                    End If

                    ' The slider is inset by one pixel plus the theme's slider margin on each
                    ' side; a bar width of zero falls back to the system width.
                    sliderBounds = New Rectangle(1 + CurrentTheme.Settings.ScrollBarSliderMargin, _
                                                scrollableBounds.Top + sliderTop, _
                                                If(verticalScrollWidth = 0, SystemInformation.VerticalScrollBarWidth, verticalScrollWidth) - 2 - CurrentTheme.Settings.ScrollBarSliderMargin * 2, _
                                                sliderHeight)


                    ' Widened by three scaled pixels over a background image without narrow bars,
                    ' and never narrower than three.
                    If backgroundImage IsNot Nothing AndAlso Not GuiSettings.EffectiveNarrowScrollBars Then sliderBounds.Width += Display.DpiScaledPx(3)
                    If sliderBounds.Width < Display.DpiScaledPx(3) Then sliderBounds.Width = Display.DpiScaledPx(3)

                Else    ' orientation = 0


                    ' The horizontal layout mirrors the vertical one, without margins or an
                    ' overlap box.
                    Dim scrollWidth As Integer = bounds.Width - thumbSize * 2
                    scrollableBounds = New Rectangle(thumbSize, 0, scrollWidth, GuiSettings.HorizontalScrollBarHeight)

                    Dim sliderWidth As Integer
                    If pageSize > maximumPosition Then
                        sliderWidth = scrollWidth

                    Else
                        sliderWidth = CInt(Math.Round(pageSize / (maximumPosition + 1) * scrollWidth, MidpointRounding.AwayFromZero))

                        Dim minimumSliderWidth As Integer = Display.DpiScaledPx(20)

                        If sliderWidth < minimumSliderWidth Then
                            If scrollWidth > minimumSliderWidth Then
                                sliderWidth = minimumSliderWidth
                            Else
                                sliderWidth = scrollWidth - 1
                                If sliderWidth <= 0 Then sliderWidth = 1
                            End If
                        End If
                    End If

                    Dim sliderLeft As Integer
                    If sliderPosition = 0 OrElse maximumPosition < pageSize Then
                        sliderLeft = 0
                    Else
                        sliderLeft = CInt(Math.Round(sliderPosition / (maximumPosition + 1 - pageSize) * (scrollableBounds.Width - sliderWidth), MidpointRounding.AwayFromZero))
                        If sliderLeft + sliderWidth > scrollWidth Then sliderLeft = scrollWidth - sliderWidth
                    End If

                    sliderBounds = New Rectangle(scrollableBounds.Left + sliderLeft, _
                                                1 + CurrentTheme.Settings.ScrollBarSliderMargin, _
                                                sliderWidth, (If(GuiSettings.HorizontalScrollBarHeight = 0, SystemInformation.HorizontalScrollBarHeight, GuiSettings.HorizontalScrollBarHeight)) - 2 - CurrentTheme.Settings.ScrollBarSliderMargin * 2)
                End If

                ' Draws only when skinned or over a picture; the bitmap is recreated only when the
                ' bar outgrows it.
                If backgroundImage IsNot Nothing OrElse Not CurrentTheme.Settings.UseNativeScrollBars Then

                    If bounds.Width > scrollBarImage.Width OrElse bounds.Height > scrollBarImage.Height Then
                        scrollBarImage.Dispose()
                        scrollBarImage = New Win32.GdiBitmap(bounds.Size)
                    End If

                    scrollBarImage.SetImage(
                        Sub(g)
                            Try
                                If bounds.Width > 0 AndAlso bounds.Height > 0 Then
                                    ' With a background image, the slice under the bar is drawn:
                                    ' the source offset plus the bar's offset from the panel.
                                    If backgroundImage IsNot Nothing Then
                                        Dim rect As Rectangle = New Rectangle(0, 0, bounds.Width, bounds.Height)
                                        backgroundImage.Render(g, rect, New Point(backgroundImageSourceLocation.X + bounds.X - parentPanel.Bounds.X, backgroundImageSourceLocation.Y + bounds.Y - parentPanel.Bounds.Y))

                                    Else
                                        Using brush As New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, bounds.Width, bounds.Height), colors.Background.BackColor, colors.Background.BackColor2, If(orientation = BarOrientation.Vertical, Drawing2D.LinearGradientMode.Horizontal, Drawing2D.LinearGradientMode.Vertical))
                                            g.FillRectangle(brush, 0, 0, bounds.Width, bounds.Height)
                                        End Using

                                        If scrollableBounds.Height < 0 Then Return

                                        ' End buttons with arrows are drawn only when the theme
                                        ' has arrows and the content overflows.
                                        If Not CurrentTheme.Settings.ScrollBarEffectiveNoArrows AndAlso maximumPosition >= pageSize Then

                                            If orientation = BarOrientation.Vertical Then

                                                ' With the overlap box, the lower button sits above
                                                ' the corner square.
                                                Dim thumbBottom As Integer = If(Not showOverlapBox, bounds.Height, bounds.Height - GuiSettings.HorizontalScrollBarHeight)

                                                Using brush As New Drawing2D.LinearGradientBrush(New Rectangle(1, 0, bounds.Width - 2, thumbSize), colors.Thumb.BackColor, colors.Thumb.BackColor2, Drawing2D.LinearGradientMode.Horizontal)
                                                    g.FillRectangle(brush, 1, Margin.Top, bounds.Width - 2, thumbSize - 1)
                                                    g.FillRectangle(brush, 1, thumbBottom - thumbSize + 1, bounds.Width - 2, thumbSize - 1)

                                                    ' Borders and arrow triangles are drawn only when
                                                    ' the bar is wider than three pixels.
                                                    If verticalScrollWidth > 3 Then
                                                        Using pen As New Pen(colors.Thumb.BorderColor)
                                                            Using arrowBrush As New SolidBrush(colors.Thumb.ForeColor)
                                                                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                                                                g.SmoothingMode = Drawing2D.SmoothingMode.None
                                                                g.DrawRectangle(pen, 1, Margin.Top, bounds.Width - 3, thumbSize - 2)
                                                                g.DrawRectangle(pen, 1, thumbBottom - thumbSize + 1, bounds.Width - 3, thumbSize - 2)
                                                                g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                                                                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

                                                                ' Arrows are centred in their button using a 10-by-8
                                                                ' scaled box; the triangle points are scaled by
                                                                ' DpiScale.
                                                                Dim yAdj As Integer = Margin.Top + (thumbSize - Display.DpiScaledPx(8)) \ 2
                                                                Dim xAdj As Integer = 1 + (bounds.Width - Display.DpiScaledPx(10)) \ 2

                                                                g.FillPolygon(arrowBrush, {New PointF(xAdj, yAdj + 7 * Display.DpiScale), New PointF(xAdj + 4 * Display.DpiScale, yAdj), New PointF(xAdj + 5 * Display.DpiScale, yAdj), New PointF(xAdj + 9 * Display.DpiScale, yAdj + 7 * Display.DpiScale)})

                                                                yAdj = thumbBottom - thumbSize + 2 + (thumbSize - Display.DpiScaledPx(8)) \ 2

                                                                g.FillPolygon(arrowBrush, {New PointF(xAdj, yAdj), New PointF(xAdj + 4 * Display.DpiScale, yAdj + 7 * Display.DpiScale), New PointF(xAdj + 5 * Display.DpiScale, yAdj + 7 * Display.DpiScale), New PointF(xAdj + 9 * Display.DpiScale, yAdj)})

                                                            End Using
                                                        End Using
                                                    End If
                                                End Using

                                            Else
                                                Using brush As New Drawing2D.LinearGradientBrush(New Rectangle(0, 1, thumbSize, bounds.Height - 2), colors.Thumb.BackColor, colors.Thumb.BackColor2, Drawing2D.LinearGradientMode.Vertical)
                                                    g.FillRectangle(brush, 0, 1, thumbSize - 1, bounds.Height - 2)
                                                    g.FillRectangle(brush, bounds.Width - thumbSize + 1, 1, thumbSize - 1, bounds.Height - 2)

                                                    If GuiSettings.HorizontalScrollBarHeight > 3 Then

                                                        Using pen As New Pen(colors.Thumb.BorderColor)
                                                            Using arrowBrush As New SolidBrush(colors.Thumb.ForeColor)
                                                                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                                                                g.SmoothingMode = Drawing2D.SmoothingMode.None
                                                                g.DrawRectangle(pen, 0, 1, thumbSize - 2, bounds.Height - 3)
                                                                g.DrawRectangle(pen, bounds.Width - thumbSize + 1, 1, thumbSize - 2, bounds.Height - 3)
                                                                g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                                                                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

                                                                Dim yAdj As Integer = (bounds.Height - Display.DpiScaledPx(8)) \ 2
                                                                Dim xAdj As Integer = (thumbSize - Display.DpiScaledPx(8)) \ 2

                                                                g.FillPolygon(arrowBrush, {New PointF(xAdj + 7 * Display.DpiScale, yAdj), New PointF(xAdj, yAdj + 4 * Display.DpiScale), New PointF(xAdj, yAdj + 5 * Display.DpiScale), New PointF(xAdj + 7 * Display.DpiScale, yAdj + 9 * Display.DpiScale)})


                                                                xAdj = bounds.Width - thumbSize + 2 + (thumbSize - Display.DpiScaledPx(8)) \ 2

                                                                g.FillPolygon(arrowBrush, {New PointF(xAdj, yAdj), New PointF(xAdj + 7 * Display.DpiScale, yAdj + 4 * Display.DpiScale), New PointF(xAdj + 7 * Display.DpiScale, yAdj + 5 * Display.DpiScale), New PointF(xAdj, yAdj + 9 * Display.DpiScale)})

                                                            End Using
                                                        End Using
                                                    End If
                                                End Using
                                            End If
                                        End If
                                    End If

                                End If

                                ' The slider uses the default colours when pressed or hovered,
                                ' when no lowlight is defined, or when lowlight is reserved for
                                ' narrow bars and these are not narrow; otherwise it uses the
                                ' dimmer lowlight set.
                                Dim sliderColors As ColorElement = If(active OrElse Not active AndAlso mouseOverSlider OrElse colors.Slider.Lowlight.BackColor.IsEmpty OrElse Not GuiSettings.EffectiveNarrowScrollBars AndAlso CurrentTheme.Settings.ScrollBarLowlightNarrowOnly, colors.Slider.[Default], colors.Slider.Lowlight)

                                ' No slider and no corner box are drawn when the content fits.
                                If maximumPosition >= pageSize Then


                                    If showOverlapBox Then
                                        Using brush As New Drawing2D.LinearGradientBrush(New Rectangle(1, bounds.Height - GuiSettings.HorizontalScrollBarHeight + 1, verticalScrollWidth - 2, GuiSettings.HorizontalScrollBarHeight - 2), sliderColors.BackColor, sliderColors.BackColor2, Drawing2D.LinearGradientMode.ForwardDiagonal)
                                            g.FillRectangle(brush, New Rectangle(1, bounds.Height - GuiSettings.HorizontalScrollBarHeight + 1, verticalScrollWidth - 2, GuiSettings.HorizontalScrollBarHeight - 2))
                                        End Using
                                    End If

                                    g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                                    g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

                                    If orientation = BarOrientation.Vertical Then

                                        If backgroundImage Is Nothing Then
                                            Using brush As New Drawing2D.LinearGradientBrush(New Rectangle(sliderBounds.X, sliderBounds.Y, sliderBounds.Width, 1), sliderColors.BackColor, sliderColors.BackColor2, Drawing2D.LinearGradientMode.Horizontal)
                                                ' End caps of 1 or 2 pixels, depending on slider
                                                ' width, are left for the rounded ends; there are
                                                ' none without arrows.
                                                Dim endCapHeight As Integer = If(CurrentTheme.Settings.ScrollBarEffectiveNoArrows, 0, If(sliderBounds.Width < 8, 1, 2))
                                                Dim sliderRect As Rectangle = New Rectangle(sliderBounds.X, sliderBounds.Y + endCapHeight, sliderBounds.Width, sliderBounds.Height - (endCapHeight * 2))


                                                If CurrentTheme.Settings.ScrollBarEffectiveNoArrows Then
                                                    g.FillRectangle(brush, sliderRect)
                                                    If CurrentTheme.Settings.ScrollBarNoArrows AndAlso Not sliderColors.BorderColor.IsEmpty Then
                                                        Using pen As New Pen(sliderColors.BorderColor)
                                                            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                                                            g.SmoothingMode = Drawing2D.SmoothingMode.None
                                                            g.DrawRectangle(pen, sliderBounds.X, sliderBounds.Y, sliderBounds.Width - 1, sliderBounds.Height - 1)
                                                        End Using
                                                    End If

                                                Else
                                                    ' Rounded ends: circles as wide as the slider are
                                                    ' pushed 3 pixels past each end and clipped to the
                                                    ' slider, then the body is filled between the caps.
                                                    g.SetClip(sliderBounds)

                                                    g.FillEllipse(brush, New Rectangle(sliderBounds.X, sliderBounds.Y - 3, sliderBounds.Width, sliderBounds.Width))
                                                    g.FillEllipse(brush, New Rectangle(sliderBounds.X, sliderBounds.Y + 3 + sliderBounds.Height - sliderBounds.Width, sliderBounds.Width, sliderBounds.Width))
                                                    g.ResetClip()
                                                    g.FillRectangle(brush, sliderRect)
                                                End If

                                            End Using

                                        Else

                                            ' Over a background image, the slider is a solid bar
                                            ' in the translucent slider colour, narrower than
                                            ' sliderBounds, with arrows in the same colour.
                                            Dim sliderActualBounds As Rectangle = sliderBounds
                                            If Not GuiSettings.EffectiveNarrowScrollBars AndAlso CurrentTheme.Settings.ScrollBarSliderMargin < 2 Then sliderActualBounds.X += Display.DpiScaledPx(2)

                                            Using sliderBrush As New SolidBrush(transparentSliderColor)
                                                If Not CurrentTheme.Settings.ScrollBarEffectiveNoArrows Then

                                                    Dim arrowMarginX As Single = sliderActualBounds.X - 0.5F
                                                    Dim yAdj As Integer = Margin.Top + (thumbSize - Display.DpiScaledPx(8)) \ 2

                                                    g.FillPolygon(sliderBrush, {New PointF(arrowMarginX, yAdj + Display.DpiScaledPx(7)), New PointF(arrowMarginX + Display.DpiScaledPx(4), yAdj), New PointF(arrowMarginX + Display.DpiScaledPx(5), yAdj), New PointF(arrowMarginX + Display.DpiScaledPx(9), yAdj + Display.DpiScaledPx(7))})

                                                    yAdj = bounds.Height - thumbSize + 2 + (thumbSize - Display.DpiScaledPx(8)) \ 2
                                                    g.FillPolygon(sliderBrush, {New PointF(arrowMarginX, yAdj), New PointF(arrowMarginX + Display.DpiScaledPx(4), yAdj + Display.DpiScaledPx(7)), New PointF(arrowMarginX + Display.DpiScaledPx(5), yAdj + Display.DpiScaledPx(7)), New PointF(arrowMarginX + Display.DpiScaledPx(9), yAdj)})
                                                End If

                                                ' Painted width by theme: 9 scaled pixels with no
                                                ' margin. When not narrow, it is reduced by half the
                                                ' margin (rounded up, capped at 7 scaled pixels) and
                                                ' recentred. When narrow and left-aligned, it is 3
                                                ' pixels wide, shifted right by 5.
                                                If CurrentTheme.Settings.ScrollBarSliderMargin = 0 Then
                                                    sliderActualBounds.Width = Display.DpiScaledPx(9)
                                                Else
                                                    If Not GuiSettings.EffectiveNarrowScrollBars Then
                                                        Dim marginX As Integer = (CurrentTheme.Settings.ScrollBarSliderMargin + 1) \ 2
                                                        If marginX > Display.DpiScaledPx(7) Then marginX = Display.DpiScaledPx(7)
                                                        sliderActualBounds.X += marginX \ 2
                                                        sliderActualBounds.Width = Display.DpiScaledPx(9) - marginX

                                                    ElseIf GuiSettings.EffectiveNarrowScrollBars AndAlso parentPanel.scrollBarAlignmentValue = Side.Left Then
                                                        sliderActualBounds.X += Display.DpiScaledPx(5)
                                                        sliderActualBounds.Width = Display.DpiScaledPx(3)
                                                    End If
                                                End If

                                                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                                                g.SmoothingMode = Drawing2D.SmoothingMode.None
                                                g.FillRectangle(sliderBrush, sliderActualBounds.X + 1, sliderActualBounds.Y, sliderActualBounds.Width - 2, sliderActualBounds.Height)
                                            End Using
                                        End If

                                    Else
                                        ' The horizontal slider is drawn the same way, with a
                                        ' vertical gradient and caps at its left and right ends.
                                        Using brush As New Drawing2D.LinearGradientBrush(New Rectangle(sliderBounds.X, sliderBounds.Y, 1, sliderBounds.Height), sliderColors.BackColor, sliderColors.BackColor2, Drawing2D.LinearGradientMode.Vertical)
                                            Dim endCapWidth As Integer = If(CurrentTheme.Settings.ScrollBarEffectiveNoArrows, 0, If(sliderBounds.Height < 8, 1, 2))
                                            Dim sliderRect As Rectangle = New Rectangle(sliderBounds.X + endCapWidth, sliderBounds.Y, sliderBounds.Width - (endCapWidth * 2), sliderBounds.Height)

                                            If CurrentTheme.Settings.ScrollBarEffectiveNoArrows Then
                                                g.FillRectangle(brush, sliderRect)
                                                If Not sliderColors.BorderColor.IsEmpty Then
                                                    Using pen As New Pen(sliderColors.BorderColor)
                                                        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                                                        g.SmoothingMode = Drawing2D.SmoothingMode.None
                                                        g.DrawRectangle(pen, sliderBounds.X, sliderBounds.Y, sliderBounds.Width - 1, sliderBounds.Height - 1)
                                                    End Using
                                                End If

                                            Else
                                                g.SetClip(sliderBounds)

                                                g.FillEllipse(brush, New RectangleF(sliderBounds.X - 3, sliderBounds.Y, sliderBounds.Height - 0.2F, sliderBounds.Height - 0.2F))
                                                g.FillEllipse(brush, New RectangleF(sliderBounds.X + 3 + sliderBounds.Width - sliderBounds.Height, sliderBounds.Y, sliderBounds.Height - 0.2F, sliderBounds.Height - 0.2F))
                                                g.ResetClip()
                                                g.FillRectangle(brush, sliderRect)
                                            End If
                                        End Using
                                    End If
                                End If

                            Catch ex As Exception
                            End Try
                        End Sub)
                End If

                ' Bounds are applied last, and only when they differ.
                If bounds <> MyBase.Bounds Then MyBase.Bounds = bounds
            End Sub

            ''' <summary>
            ''' A press anywhere in the slider's band across the full bar width activates the slider
            ''' and redraws it if a lowlight set exists. A left press is handled at once, then
            ''' repeated by the timer until release or until the pointer reaches the slider.
            ''' </summary>
            Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
                If New Rectangle(0, sliderBounds.Top, Width, sliderBounds.Height).Contains(e.Location) Then
                    active = True
                    If Not colors.Slider.Lowlight.BackColor.IsEmpty Then
                        SetConfiguration(Bounds, pageSize, maximumPosition, showOverlapBox, sliderPosition)
                        Invalidate(sliderBounds)
                    End If
                End If

                If (MouseButtons And MouseButtons.Left) = MouseButtons.Left Then
                    If mouseRepeatTimer Is Nothing Then
                        mouseRepeatTimer = New Timer
                        mouseRepeatTimer.Interval = 350
                        AddHandler mouseRepeatTimer.Tick, AddressOf mouseRepeatTimer_Tick
                    End If
                    ExecuteMouseDown()
                    mouseRepeatEnabled = True
                    mouseRepeatTimer.Start()
                End If
            End Sub

            ''' <summary>
            ''' Runs on the press and on each timer tick, using the current pointer position. The
            ''' top margin raises ButtonClick, the end-button areas step by smallIncrement (by 1
            ''' horizontally), the track before or after the slider steps by a page, and reaching
            ''' the slider stops the repeat.
            ''' </summary>
            Private Sub ExecuteMouseDown()
                lastMousePos = PointToClient(MousePosition)
                If sliderBounds.Contains(lastMousePos) Then
                    dragInitiated = True
                    ' scrollableBounds.Top is subtracted here and again in ProcessMouseMove, so
                    ' the two cancel and the slider's top simply follows the pointer's vertical
                    ' travel.
                    lastMouseDownSliderBarOffset = lastMousePos.Y - sliderBounds.Top - scrollableBounds.Top
                End If

                If orientation = BarOrientation.Vertical Then
                    If Margin.Top > 0 AndAlso lastMousePos.Y < Margin.Top Then
                        StopMouseRepeatTimer()
                        RaiseEvent ButtonClick(Me, EventArgs.Empty)

                    ElseIf lastMousePos.Y < scrollableBounds.Top Then
                        'perform scroll if mouse pointer moved above slider bar
                        If sliderPosition <= parentPanel.smallIncrement Then
                            SetBarPosition(0)
                        Else
                            SetBarPosition(sliderPosition - parentPanel.smallIncrement)
                        End If
                    ElseIf lastMousePos.Y >= scrollableBounds.Bottom Then
                        'perform scroll if mouse pointer moved below slider bar
                        If sliderPosition + parentPanel.smallIncrement > maximumPosition - pageSize Then
                            ' Near the end, the position snaps to the last full page,
                            ' maximumPosition + 1 - pageSize.
                            SetBarPosition(maximumPosition + 1 - pageSize)
                        Else
                            SetBarPosition(sliderPosition + parentPanel.smallIncrement)
                        End If
                    ElseIf lastMousePos.Y < sliderBounds.Top Then
                        'perform scroll if mouse pointer moved above slider bar
                        If sliderPosition <= pageSize Then
                            SetBarPosition(0)
                        Else
                            SetBarPosition(sliderPosition - pageSize)
                        End If
                    ElseIf lastMousePos.Y >= sliderBounds.Bottom Then
                        'perform scroll if mouse pointer moved below slider bar
                        If sliderPosition + pageSize <= maximumPosition - pageSize Then
                            SetBarPosition(sliderPosition + pageSize)
                        Else
                            SetBarPosition(maximumPosition + 1 - pageSize)
                        End If
                    Else
                        StopMouseRepeatTimer()
                    End If

                Else    ' orientation = 0

                    If lastMousePos.X < scrollableBounds.Left Then
                        ' perform small scroll if mouse pointer moved left of the slider bar
                        If sliderPosition <= 1 Then
                            SetBarPosition(0)
                        Else
                            SetBarPosition(sliderPosition - 1)
                        End If
                    ElseIf lastMousePos.X >= scrollableBounds.Right Then
                        ' perform small scroll if mouse pointer moved right of the slider bar
                        If sliderPosition + 1 <= maximumPosition - pageSize Then
                            SetBarPosition(sliderPosition + 1)
                        Else
                            SetBarPosition(maximumPosition + 1 - pageSize)
                        End If
                    ElseIf lastMousePos.X < sliderBounds.Left Then
                        ' perform large scroll if mouse pointer moved left of the slider bar
                        If sliderPosition <= pageSize Then
                            SetBarPosition(0)
                        Else
                            SetBarPosition(sliderPosition - pageSize)
                        End If
                    ElseIf lastMousePos.X >= sliderBounds.Right Then
                        ' perform large scroll if mouse pointer moved right of the slider bar
                        If sliderPosition + pageSize <= maximumPosition - pageSize Then
                            SetBarPosition(sliderPosition + pageSize)
                        Else
                            SetBarPosition(maximumPosition + 1 - pageSize)
                        End If
                    Else
                        StopMouseRepeatTimer()
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Only raises Scroll; the slider moves when the panel calls SetPosition in response.
            ''' </summary>
            Private Sub SetBarPosition(newSliderPosition As Integer)
                If newSliderPosition <> sliderPosition Then RaiseEvent Scroll(Me, New PanelScrollEventArgs(ScrollEventType.ThumbPosition, sliderPosition, newSliderPosition, CType(orientation, ScrollOrientation), ScrollSourceType.Application))
            End Sub

            Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
                DeactivateSlider()
            End Sub

            Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
                DeactivateSlider()
            End Sub

            ''' <summary>
            ''' Ends the repeat, the drag and the pressed state; runs on release and whenever mouse
            ''' capture is lost.
            ''' </summary>
            Private Sub DeactivateSlider()
                StopMouseRepeatTimer()
                If active Then
                    active = False
                    If Not colors.Slider.Lowlight.BackColor.IsEmpty Then
                        SetConfiguration(Bounds, pageSize, maximumPosition, showOverlapBox, sliderPosition)
                        Invalidate(sliderBounds)
                    End If
                End If
                dragInitiated = False
            End Sub

            ''' <summary>
            ''' Without buttons, it tracks hover over the slider stretched across the bar's
            ''' thickness, or over the whole bar when the theme highlights on panel hover, redrawing
            ''' only if a lowlight set exists. With the left button held, it drags and repaints at
            ''' once.
            ''' </summary>
            Protected Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs)
                If e.Button = MouseButtons.None Then
                    Dim fullBounds As Rectangle = If(CurrentTheme.Settings.ScrollBarHighlightMouseOverPanel, ClientRectangle, sliderBounds)
                    If orientation = 1 Then
                        fullBounds.X = 0
                        fullBounds.Width = Bounds.Width
                    Else
                        fullBounds.Y = 0
                        fullBounds.Height = Bounds.Height
                    End If

                    Dim over As Boolean = fullBounds.Contains(e.Location)
                    If over <> mouseOverSlider Then
                        mouseOverSlider = over
                        If Not colors.Slider.Lowlight.BackColor.IsEmpty Then
                            SetConfiguration(Bounds, pageSize, maximumPosition, showOverlapBox, sliderPosition)
                            Invalidate(sliderBounds)
                        End If
                    End If
                ElseIf (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                    ProcessMouseMove()
                    Update()
                End If
            End Sub

            Protected Overrides Sub OnMouseLeave(e As EventArgs)
                If mouseOverSlider Then
                    mouseOverSlider = False
                    If Not colors.Slider.Lowlight.BackColor.IsEmpty Then
                        SetConfiguration(Bounds, pageSize, maximumPosition, showOverlapBox, sliderPosition)
                        Invalidate(sliderBounds)
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Starts a drag from the current pointer position without the press handling of
            ''' OnMouseDown.
            ''' </summary>
            Public Sub ProcessMouseDown()
                dragInitiated = True
                lastMousePos = PointToClient(MousePosition)
            End Sub

            Public Sub ProcessMouseUp()
                dragInitiated = False
            End Sub


            ''' <summary>
            ''' Converts pointer travel into a slider position, raises Scroll and returns the
            ''' slider's current location.
            ''' </summary>
            Public Function ProcessMouseMove() As Point
                Dim currentMousePos As Point = PointToClient(MousePosition)
                If orientation = 1 Then
                    ' A vertical drag needs vertical movement, a pointer on the slider's rows or a
                    ' drag already in progress, and a slider shorter than the track.
                    If currentMousePos.Y <> lastMousePos.Y AndAlso ((currentMousePos.Y >= sliderBounds.Top AndAlso currentMousePos.Y < sliderBounds.Bottom) OrElse dragInitiated) AndAlso sliderBounds.Height < scrollableBounds.Height Then

                        StopMouseRepeatTimer()
                        Dim newTop As Integer = currentMousePos.Y - lastMouseDownSliderBarOffset - scrollableBounds.Top


                        If newTop <> sliderBounds.Top AndAlso ((newTop >= scrollableBounds.Top AndAlso newTop <= scrollableBounds.Bottom - sliderBounds.Height) OrElse dragInitiated) Then

                            If newTop < scrollableBounds.Top Then
                                newTop = scrollableBounds.Top

                            ElseIf newTop > scrollableBounds.Bottom - sliderBounds.Height Then
                                newTop = scrollableBounds.Bottom - sliderBounds.Height

                            End If

                            ' Maps the slider's offset over the free track length to a position:
                            ' offset 135 with a 300 track, a 30 slider and 180 scrollable
                            ' positions gives 90.
                            Dim newSliderPosition As Integer = CInt((newTop - scrollableBounds.Top) / (scrollableBounds.Height - sliderBounds.Height) * (maximumPosition + 1 - pageSize))
                            ' lastMousePos advances only when the position changes.
                            If newSliderPosition <> sliderPosition Then lastMousePos = currentMousePos
                            SetBarPosition(newSliderPosition)
                        End If
                    End If

                ElseIf currentMousePos.X <> lastMousePos.X AndAlso ((currentMousePos.X >= sliderBounds.Left AndAlso currentMousePos.X < sliderBounds.Right) OrElse dragInitiated) Then


                    If sliderBounds.Width < scrollableBounds.Width Then

                        StopMouseRepeatTimer()
                        ' A horizontal drag is incremental: the slider moves by the pointer's
                        ' travel since lastMousePos, which advances only on a position change, so
                        ' small moves add up.
                        Dim newLeft As Integer = sliderBounds.Left + (currentMousePos.X - lastMousePos.X)
                        If newLeft <> sliderBounds.Left AndAlso ((newLeft >= scrollableBounds.Left AndAlso newLeft <= scrollableBounds.Right - sliderBounds.Width) OrElse dragInitiated) Then


                            ' Marks a drag, so later moves off the slider still count.
                            dragInitiated = True

                            If newLeft < scrollableBounds.Left Then
                                newLeft = scrollableBounds.Left

                            ElseIf newLeft > scrollableBounds.Right - sliderBounds.Width Then
                                newLeft = scrollableBounds.Right - sliderBounds.Width
                            End If

                            Dim newSliderPosition As Integer = CInt((newLeft - scrollableBounds.Left) / (scrollableBounds.Width - sliderBounds.Width) * (maximumPosition + 1 - pageSize))
                            If newSliderPosition <> sliderPosition Then lastMousePos = currentMousePos
                            SetBarPosition(newSliderPosition)


                        End If

                    End If
                End If

                Return sliderBounds.Location

            End Function

            ''' <summary>
            ''' After the first repeat at 350 ms, later repeats come every 50 ms.
            ''' </summary>
            Private Sub mouseRepeatTimer_Tick(sender As Object, e As EventArgs)
                If mouseRepeatEnabled Then
                    ExecuteMouseDown()
                    mouseRepeatTimer.Interval = 50
                End If
            End Sub

            ''' <summary>
            ''' Restores the initial 350 ms delay for the next press.
            ''' </summary>
            Private Sub StopMouseRepeatTimer()
                mouseRepeatEnabled = False
                If mouseRepeatTimer IsNot Nothing Then
                    mouseRepeatTimer.Stop()
                    mouseRepeatTimer.Interval = 350
                End If
            End Sub
        End Class

    End Class
End Namespace
