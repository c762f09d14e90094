' Hosts scrollable content in a panel and runs its two scroll bars (index 0 horizontal, 1
' vertical) from a content size set through ScrollableSize. ComputeBarStates decides which bars
' show and shrinks _contentBounds to make room for them. UpdateBar then clamps the position,
' writes range and page into the window's native scroll info, and creates, moves or hides a
' custom-drawn ScrollBarControl that sits beside the host in the parent. Wheel, keys, native
' scroll messages and bar clicks all go through ScrollTo, which applies a move at once or animates
' it on a worker task. ApplyScroll then feeds OnContentScrolled, which shifts the pixels and
' raises Scrolled.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Threading

<System.Security.SuppressUnmanagedCodeSecurity>
Friend Class ScrollHost
    Inherits TooltipControl

    ''' <summary>
    ''' Raised at the end of OnContentScrolled for every position change, including the clamp
    ''' UpdateBar applies when the page grows and scrolls the inner host forwards.
    ''' </summary>
    Public Event Scrolled As ScrollHandler

    ''' <summary>
    ''' When True, UpdateBar builds the custom ScrollBarControl even when
    ''' DisplayConfig.NativeScrollBars asks for native bars.
    ''' </summary>
    Public ForceScrollBars As Boolean = False
    Public Colors As ThemeDefinitions.ColorSet
    ''' <summary>
    ''' Lines moved per wheel notch. Slow mode uses a quarter of it, at least 1: 3 gives 1, 12 gives
    ''' 3.
    ''' </summary>
    Public WheelScrollLines As Integer = AppEnvironment.MouseWheelScrollLines
    ''' <summary>
    ''' Pixels per vertical scroll unit. Vertical page, maximum and position are all counted in
    ''' these units, and OnContentScrolled multiplies vertical distances by it. With LineScale 20
    ''' and a 200-pixel content height the page is 10 units.
    ''' </summary>
    Protected LineScale As Integer = 1
    ''' <summary>
    ''' Step used for SmallIncrement/SmallDecrement in ScrollTo and for the vertical bar's arrow
    ''' areas in ScrollBarControl.HandlePress.
    ''' </summary>
    Protected SmallChange As Integer = 1
    ''' <summary>
    ''' When CanBlit is False, forces OnContentScrolled to repaint the whole content area instead of
    ''' shifting pixels.
    ''' </summary>
    Protected RequiresFullRepaint As Boolean = False
    ''' <summary>
    ''' Set by OnInvalidated when a pending invalid region touches the control and cleared on
    ''' WM_PAINT. While True, OnContentScrolled repaints rather than shifting pixels that have not
    ''' been drawn yet.
    ''' </summary>
    Protected NeedsRepaint As Boolean = False
    ''' <summary>
    ''' True only until the first UpdateBars call finishes. During that call, bars that start hidden
    ''' are hidden explicitly, both the custom control and the native bar.
    ''' </summary>
    Private _firstUpdate As Boolean = True
    ''' <summary>
    ''' Becomes True on the first WM_PAINT. Its negation is passed to FileServices.DrawFrame when
    ''' the border is painted.
    ''' </summary>
    Private _hasPainted As Boolean = False
    ''' <summary>
    ''' Whether this host puts a native vertical or horizontal bar on its own window. CreateParams
    ''' reads these flags, and CreateInner clears them when an inner host takes the bars over.
    ''' </summary>
    Private _verticalEnabled As Boolean
    Private _horizontalEnabled As Boolean
    ''' <summary>
    ''' ComputeStates considers the horizontal bar only while this is True. CreateInner sets it from
    ''' _horizontalEnabled, and OverrideVerticalBar lets subclasses change it.
    ''' </summary>
    Protected VerticalOverride As Boolean
    Private _barAlignment As BarAlignment = BarAlignment.Right
    ''' <summary>
    ''' The six arrays below are all indexed 0 for horizontal and 1 for vertical. The same index is
    ''' cast to ScrollOrientation and passed as the native bar identifier.
    ''' </summary>
    Private ReadOnly _barEnabled(1) As Boolean
    ''' <summary>
    ''' Last state UpdateBar applied to each bar. Code elsewhere compares it with "&gt; Hidden", so
    ''' Hidden is the lowest state and both Disabled and Visible count as shown.
    ''' </summary>
    Private ReadOnly _barStates(1) As ScrollState
    ''' <summary>
    ''' Horizontal page in pixels, vertical page in LineScale units; recomputed by UpdateBar from
    ''' _contentBounds.
    ''' </summary>
    Private ReadOnly _pageSizes(1) As Integer
    Private ReadOnly _positions(1) As Integer
    ''' <summary>
    ''' Content extent minus one: ScrollableSize 500x1000 stores 499 and 999, and the getter adds
    ''' the 1 back.
    ''' </summary>
    Private ReadOnly _maximums(1) As Integer
    ''' <summary>
    ''' Per-bar force-hidden flag, set for the vertical bar by SetVerticalBarEnabled. It overrides
    ''' every state ComputeStates would pick.
    ''' </summary>
    Private ReadOnly _barSuppressed(1) As Boolean
    ''' <summary>
    ''' What remains of the control after the lock border and any shown bars are taken off.
    ''' ComputeBarStates rebuilds it, and UpdateBar, OnLocationChanged and OnContentScrolled use it
    ''' for bar placement and pixel shifting.
    ''' </summary>
    Private _contentBounds As Rectangle
    ''' <summary>
    ''' Nested host that takes over children and bars when the control is locked with the reserved
    ''' skin flag. Most public scroll members forward to it when set.
    ''' </summary>
    Private _inner As ScrollHost
    Private _isInner As Boolean = False
    Private _savedBounds As Rectangle
    ''' <summary>
    ''' Custom bar controls, created lazily by UpdateBar and added to the parent rather than to this
    ''' control.
    ''' </summary>
    Private ReadOnly _bars(1) As ScrollBarControl
    ''' <summary>
    ''' Wheel delta gathered toward a full 120-unit notch, and the UTC tick count when gathering
    ''' began; see OnMouseWheel.
    ''' </summary>
    Private _wheelDelta As Integer = 0
    Private _wheelTicks As Long
    ''' <summary>
    ''' Bars created while the host had no parent. OnParentChanged adds them once a parent exists.
    ''' </summary>
    Private ReadOnly _pendingBars As New List(Of ScrollBarControl)
    ''' <summary>
    ''' When True, OnContentScrolled always shifts existing pixels through
    ''' FileServices.ScrollContent instead of repainting.
    ''' </summary>
    Protected CanBlit As Boolean = False
    ''' <summary>
    ''' Width reserved for the vertical bar. BarAlignment switches it between the system width and
    ''' the scaled skin width.
    ''' </summary>
    Private _barWidth As Integer = Settings.SkinSettings.ScaledVerticalScrollBarWidth()
    ''' <summary>
    ''' Bounds the window region was last built from, so UpdateBars rebuilds the region only when
    ''' _savedBounds changes.
    ''' </summary>
    Private _regionBounds As Rectangle
    ''' <summary>
    ''' Animation state shared between the UI thread and the worker task in ScrollTo. Every field
    ''' from _interrupt to _animationOrientation is written under _syncRoot. _targetPosition holds
    ''' Integer.MinValue when no target is waiting.
    ''' </summary>
    Protected IsAnimating As Boolean = False
    ''' <summary>
    ''' Set by each new ScrollTo so a running animation drops its current frames and restarts from
    ''' the newest target.
    ''' </summary>
    Private _interrupt As Boolean = False
    Private _startPosition As Integer
    Private _targetPosition As Integer = Integer.MinValue
    ''' <summary>
    ''' Final target of the animation in progress. GetCurrentVerticalPosition reports it while
    ''' IsAnimating is True.
    ''' </summary>
    Private _animatedPosition As Integer
    Private _animationOrientation As Integer
    Private ReadOnly _syncRoot As New Object
    ''' <summary>
    ''' Signalled together with _interrupt so the task's 16 ms wait between frames ends at once when
    ''' a new request arrives.
    ''' </summary>
    Private ReadOnly _interruptSignal As New ManualResetEvent(True)

    ''' <summary>
    ''' Read by CreateInner with a "&gt;=" test on the WinForms ScrollBars order (None, Horizontal,
    ''' Vertical, Both). Vertical or Both enables the vertical bar, only Both enables the horizontal
    ''' one, and Horizontal alone enables neither.
    ''' </summary>
    <DefaultValue(GetType(ScrollBars), "None")>
    Public Property ScrollBarsMode As ScrollBars = ScrollBars.None

    <DefaultValue(True)>
    Public Property FullWidthContent As Boolean = True

    ''' <summary>
    ''' The bar argument of these user32 calls gets the 0/1 index used throughout, so index 0 is the
    ''' native horizontal bar and 1 the vertical.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetScrollInfo")>
    Private Shared Function GetScrollInfo(ByVal hWnd As IntPtr, ByVal bar As Integer, ByRef info As NativeScrollInfo) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetScrollInfo")>
    Private Shared Function SetScrollInfo(ByVal hWnd As IntPtr, ByVal bar As Integer, ByRef info As NativeScrollInfo, ByVal redraw As Boolean) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetScrollPos")>
    Private Shared Function GetScrollPos(ByVal hWnd As IntPtr, ByVal bar As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetScrollPos")>
    Private Shared Function SetScrollPos(ByVal hWnd As IntPtr, ByVal bar As Integer, ByVal pos As Integer, ByVal redraw As Boolean) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="ShowScrollBar")>
    Private Shared Function ShowScrollBar(ByVal hWnd As IntPtr, ByVal bar As Integer, ByVal show As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Default panel setup. CanBlit is True here, so scrolling shifts pixels. The PanelKind
    ''' constructor leaves CanBlit False and takes focus instead.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.ContainerControl, True)
        SetStyle(ControlStyles.Opaque, False)
        _innerPadding = New Padding(0)
        TabStop = False
        CanBlit = True
        _themeSet = BarImageRenderer.SkinColors.PanelPalette
        BackColor = _themeSet.Normal.BackColor
        Colors = BarImageRenderer.SkinColors.Panel.ScrollBarColors
        Font = Fonts.BaseFont
    End Sub

    ''' <summary>
    ''' Constructor used by CreateInner for the nested host. It takes the standard palette and is a
    ''' tab stop.
    ''' </summary>
    Public Sub New(ByVal kind As PanelKind)
        MyBase.New(kind)
        SetStyle(ControlStyles.ContainerControl, True)
        TabStop = True
        _innerPadding = New Padding(0)
        _themeSet = BarImageRenderer.SkinColors.Standard.Palette
        BackColor = _themeSet.Normal.BackColor
        Colors = BarImageRenderer.SkinColors.Standard.ScrollBarColors
    End Sub

    ''' <summary>
    ''' The bars live in the parent's Controls rather than this control's, so they are disposed here
    ''' explicitly.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        For i As Integer = 0 To 1
            If _bars(i) IsNot Nothing Then
                _bars(i).Dispose()
            End If
        Next
        _interruptSignal.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Runs its body once per instance. It is where bar setup first happens: the outer host builds
    ''' any inner host, lays out its bars, computes states and updates each enabled bar. An inner
    ''' host skips CreateInner here because the outer host already called it.
    ''' </summary>
    Public Overrides Sub MarkSuppressed()
        If Not _isSuppressed Then
            _isSuppressed = True
            BackColor = _themeSet.Normal.BackColor
            ForeColor = _themeSet.Normal.AccentColor
            _accentColor = _themeSet.Normal.BorderColor
            If Not _isInner Then
                CreateInner()
                UpdateBars()
            End If
            ComputeBarStates(Nothing)
            ' The vertical bar grows down into the bottom-right corner only when both bars are
            ' above Hidden.
            Dim extendVertical As Boolean = _barStates(1) > ScrollState.Hidden AndAlso _barStates(0) > ScrollState.Hidden
            For i As Integer = 0 To 1
                If _barEnabled(i) Then
                    UpdateBar(i, extendVertical)
                End If
            Next
            TooltipControl.MarkSuppressedCollection(Controls)
        End If
    End Sub

    ''' <summary>
    ''' Re-applies theme colours and keeps the vertical bar's margin equal to the inner padding
    ''' after a state change.
    ''' </summary>
    Public Overrides Sub ApplyState(Optional ByVal auto As Boolean = False)
        MyBase.ApplyState(auto)
        PrepareContent()
        If _bars(1) IsNot Nothing Then
            _bars(1).Margin = _innerPadding
        End If
    End Sub

    Public Overrides Sub PrepareContent()
        BackColor = _themeSet.Normal.BackColor
        ForeColor = _themeSet.Normal.AccentColor
        _accentColor = _themeSet.Normal.BorderColor
    End Sub

    Public Sub EnableOpaque()
        SetStyle(ControlStyles.Opaque, True)
    End Sub

    ''' <summary>
    ''' Adds the native scroll styles for the bars this host owns. When locked with the reserved
    ''' flag they are left out, because the inner host owns the bars then. Locking also adds a
    ''' one-pixel border, which is why locked sizes elsewhere lose 2 pixels and bar positions shift
    ''' by 1.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            If Not IsLocked OrElse Not Settings.SkinSettings.ReservedFlag Then
                If _horizontalEnabled Then
                    cp.Style = cp.Style Or &H100000 'WS_HSCROLL
                End If
                If _verticalEnabled Then
                    cp.Style = cp.Style Or &H200000 'WS_VSCROLL
                End If
            End If
            If IsLocked Then
                cp.Style = cp.Style Or &H800000 'WS_BORDER
            End If
            If BarAlignment = BarAlignment.Left Then
                cp.ExStyle = cp.ExStyle Or &H4000 'WS_EX_LEFTSCROLLBAR
            End If
            Return cp
        End Get
    End Property

    Public Overrides Sub RescaleLayout()
        AreaBounds = DisplayScale.ScaleBounds(AreaBounds)
        ScaleLayout()
    End Sub

    ''' <summary>
    ''' Rescales children, then runs MarkSuppressed if it has not yet run, which builds the bars at
    ''' the new scale.
    ''' </summary>
    Public Sub ScaleLayout()
        ScaleControls(Controls)
        If Not _isSuppressed Then
            MarkSuppressed()
        End If
    End Sub

    ''' <summary>
    ''' The collection is copied into an array first because RescaleLayout on a child host can move
    ''' controls between collections (CreateInner moves children into an inner host). Only
    ''' TooltipControl children rescale themselves; tool strips and track bars just have their
    ''' bounds scaled.
    ''' </summary>
    Public Shared Sub ScaleControls(ByVal collection As Control.ControlCollection)
        Dim items(collection.Count - 1) As Control
        collection.CopyTo(items, 0)
        For Each item As Control In items
            Dim host As TooltipControl = TryCast(item, TooltipControl)
            If host IsNot Nothing Then
                host.RescaleLayout()
            ElseIf TypeOf item Is ThemedToolStrip OrElse TypeOf item Is TrackBar Then
                item.Bounds = DisplayScale.ScaleBounds(item.Bounds)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The base flag is always set True; the effective value is the AND with _inheritsEnabled.
    ''' OnEnabledChanged fires only when _inheritsEnabled really changes.
    ''' </summary>
    Public Overrides Property EnabledFlag() As Boolean
        Get
            Return MyBase.EnabledFlag AndAlso _inheritsEnabled
        End Get
        Set(ByVal value As Boolean)
            If value <> _inheritsEnabled Then
                MyBase.EnabledFlag = True
                _inheritsEnabled = value
                OnEnabledChanged(EventArgs.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Switching sides also switches _barWidth: the system bar width on the left, the scaled skin
    ''' width on the right. CreateParams adds the left-bar extended style for Left.
    ''' </summary>
    <DefaultValue(GetType(BarAlignment), "Right")>
    Public Property BarAlignment() As BarAlignment
        Get
            Return _barAlignment
        End Get
        Set(ByVal value As BarAlignment)
            If value <> _barAlignment Then
                _barAlignment = value
                _barWidth = If(value = BarAlignment.Left, SystemInformation.VerticalScrollBarWidth, Settings.SkinSettings.ScaledVerticalScrollBarWidth())
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keeps the background source and state colour so UpdateBar can hand them to bars created
    ''' later, and passes them to existing bars. An empty state colour selects the translucent bar
    ''' look, so everything is invalidated.
    ''' </summary>
    Public Sub SetBarPalette(ByVal source As FileServices.Anchor, ByVal origin As Point, ByVal stateColor As Color)
        _originPoint = origin
        _origin = source
        _stateColor = stateColor
        If _bars(0) IsNot Nothing Then
            _bars(0).SetSource(source, origin, stateColor)
        End If
        If _bars(1) IsNot Nothing Then
            _bars(1).SetSource(source, origin, stateColor)
        End If
        If stateColor.IsEmpty Then
            InvalidateBars()
        End If
    End Sub

    ''' <summary>
    ''' These geometry properties all read and write AreaBounds rather than the base Bounds, so
    ''' setting one keeps the other three values of the rectangle.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property ItemWidth() As Integer
        Get
            Return AreaBounds.Width
        End Get
        Set(ByVal value As Integer)
            AreaBounds = New Rectangle(Position, New Size(value, Height))
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property LeftEdge() As Integer
        Get
            Return AreaBounds.Left
        End Get
        Set(ByVal value As Integer)
            AreaBounds = New Rectangle(New Point(value, TopEdge), Dimensions)
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides ReadOnly Property RightEdge() As Integer
        Get
            Return AreaBounds.Right
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property TopEdge() As Integer
        Get
            Return AreaBounds.Top
        End Get
        Set(ByVal value As Integer)
            AreaBounds = New Rectangle(New Point(LeftEdge, value), Dimensions)
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides ReadOnly Property BottomEdge() As Integer
        Get
            Return AreaBounds.Bottom
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property Height() As Integer
        Get
            Return AreaBounds.Height
        End Get
        Set(ByVal value As Integer)
            AreaBounds = New Rectangle(Position, New Size(ItemWidth, value))
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property Dimensions() As Size
        Get
            Return AreaBounds.Size
        End Get
        Set(ByVal value As Size)
            AreaBounds = New Rectangle(Position, value)
        End Set
    End Property

    Protected Overrides ReadOnly Property AreaSize() As Size
        Get
            Return AreaBounds.Size
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property Position() As Point
        Get
            Return AreaBounds.Location
        End Get
        Set(ByVal value As Point)
            AreaBounds = New Rectangle(value, Dimensions)
        End Set
    End Property

    ''' <summary>
    ''' With an inner host, children see the inner client area, which already excludes the border
    ''' and bars.
    ''' </summary>
    Public Overrides ReadOnly Property ClientRectangle() As Rectangle
        Get
            If _inner IsNot Nothing Then
                Return _inner.ClientRectangle
            End If
            Return _contentBounds
        End Get
    End Property

    ''' <summary>
    ''' Always this host's own content area after bars and border, even when an inner host exists.
    ''' </summary>
    Public Overrides ReadOnly Property ClientSize() As Size
        Get
            Return _contentBounds.Size
        End Get
    End Property

    ''' <summary>
    ''' Without a custom vertical bar this only estimates the thumb. It puts the top at the scroll
    ''' position and scales the height by visible height over scroll height, after taking two system
    ''' bar widths off for arrows.
    ''' </summary>
    Public Function GetVerticalThumbRect() As Rectangle
        Dim result As Rectangle
        If _bars(1) Is Nothing Then
            result = New Rectangle(0, VerticalScrollPosition, SystemInformation.VerticalScrollBarWidth, CInt(Height / VerticalScrollHeight * (Height - SystemInformation.VerticalScrollBarWidth * 2)))
        Else
            result = _bars(1).GetThumbRect()
        End If
        Return result
    End Function

    ''' <summary>
    ''' With FullWidthContent the inner area spans the whole width and ignores any vertical bar;
    ''' otherwise it stops at the content area.
    ''' </summary>
    Protected Overrides Function GetInnerBounds(ByVal inset As Padding) As Rectangle
        Dim result As New Rectangle(inset.Left, inset.Top, If(FullWidthContent, ItemWidth, _contentBounds.Width) - inset.Horizontal, Height - inset.Vertical)
        If IsLocked Then
            result.Width = result.Width - 2
            result.Height = result.Height - 2
        End If
        Return result
    End Function

    ''' <summary>
    ''' Rebuilds _contentBounds from the full size, less 2 when locked, then less the bar width for
    ''' a shown vertical bar and the bar height for a shown horizontal bar. For example, 300x200
    ''' with only a 17-pixel vertical bar gives 283x200. It does not touch _barStates; callers pass
    ''' the states to UpdateBar.
    ''' </summary>
    Protected Overridable Function ComputeBarStates(ByVal maximums As Integer()) As ScrollState()
        _contentBounds = New Rectangle(0, 0, ItemWidth, Height)
        Dim states As ScrollState()
        If IsLocked Then
            _contentBounds.Width -= 2
            _contentBounds.Height -= 2
        End If
        ' Nothing means "use the stored maximums". ScrollableSize passes the new ones so bars are
        ' sized for the incoming content before the values are stored.
        If maximums Is Nothing Then
            maximums = _maximums
        End If
        states = ComputeStates(maximums)
        _contentBounds.Size = New Size(If(states(1) = ScrollState.Hidden, _contentBounds.Width, _contentBounds.Width - _barWidth), If(states(0) = ScrollState.Hidden, _contentBounds.Height, _contentBounds.Height - Settings.SkinSettings.ScaledHorizontalScrollBarHeight()))
        Return states
    End Function

    Public Sub SetHeight(ByVal newHeight As Integer)
        SetBoundsCore(LeftEdge, TopEdge, ItemWidth, newHeight, BoundsSpecified.Height)
    End Sub

    ''' <summary>
    ''' Kept in step with the inner host, because vertical page and position there are counted in
    ''' the same units.
    ''' </summary>
    Public Sub SetLineScale(ByVal scale As Integer)
        LineScale = scale
        If _inner IsNot Nothing Then
            _inner.LineScale = scale
        End If
    End Sub

    ''' <summary>
    ''' Forwarded to the custom vertical bar, which moves the mouse cursor only while a drag is in
    ''' progress.
    ''' </summary>
    Public Sub MoveThumb(ByVal target As Point)
        If _bars(1) IsNot Nothing Then
            _bars(1).DragTo(target)
        End If
    End Sub

    ''' <summary>
    ''' The bars are siblings, so they are raised again after the host to stay on top of it.
    ''' </summary>
    Public Overrides Sub BringForward()
        MyBase.BringForward()
        For i As Integer = 0 To 1
            If _bars(i) IsNot Nothing Then
                _bars(i).BringToFront()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The parameter is the suppression flag: True hides the vertical bar whatever the content
    ''' size. The bar is recomputed only when the value changes and a window handle exists, because
    ''' UpdateBar writes native scroll info through Handle.
    ''' </summary>
    Public Sub SetVerticalBarEnabled(ByVal suppressed As Boolean)
        Dim previous As Boolean = _barSuppressed(1)
        _barSuppressed(1) = suppressed
        If _barSuppressed(1) <> previous AndAlso IsHandleCreated Then
            ComputeBarStates(Nothing)
            UpdateBar(1, False)
        End If
    End Sub

    ''' <summary>
    ''' Hides only the custom control. _barStates is unchanged, so a later UpdateBar or
    ''' OnVisibleChanged can show it again.
    ''' </summary>
    Public Sub HideBar(ByVal orientation As ScrollOrientation)
        If _bars(orientation) IsNot Nothing Then
            _bars(orientation).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Pair with ResumeBarDrawing. The vertical bar is a separate control, so its drawing is
    ''' suspended along with the host's when it is visible.
    ''' </summary>
    Public Sub SuspendBarDrawing()
        If IsHandleCreated Then
            FileServices.SuspendDrawing(Me)
            If _bars(1) IsNot Nothing AndAlso IsBarVisible(ScrollOrientation.VerticalScroll) Then
                FileServices.SuspendDrawing(_bars(1))
            End If
        End If
    End Sub

    Public Sub ResumeBarDrawing()
        If IsHandleCreated Then
            FileServices.ResumeDrawing(Me)
            If _bars(1) IsNot Nothing AndAlso IsBarVisible(ScrollOrientation.VerticalScroll) Then
                FileServices.ResumeDrawing(_bars(1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the enable flags from ScrollBarsMode. With Both, both bars are enabled and
    ''' VerticalOverride becomes True; with Vertical, only the vertical bar is enabled. When the
    ''' control is locked with the reserved skin flag and has a vertical bar, it then moves all
    ''' children and the bars into a new inner host sized 2 pixels smaller inside the border.
    ''' </summary>
    Private Sub CreateInner()
        _verticalEnabled = ScrollBarsMode >= ScrollBars.Vertical
        _barEnabled(1) = _verticalEnabled
        _horizontalEnabled = ScrollBarsMode = ScrollBars.Both
        VerticalOverride = _horizontalEnabled
        _barEnabled(0) = _horizontalEnabled
        If Not _savedBounds.IsEmpty Then
            AreaBounds = _savedBounds
        End If
        ' Runs once: after the first call _inner is set, so later calls only refresh the flags.
        If IsLocked AndAlso Settings.SkinSettings.ReservedFlag AndAlso _verticalEnabled AndAlso _inner Is Nothing Then
            SuspendLayout()
            _inner = New ScrollHost(PanelKind.Control)
            _inner._themeSet.Normal.BackColor = _themeSet.Normal.BackColor
            _inner._themeSet.Normal.AccentColor = _themeSet.Normal.AccentColor
            _inner.Colors = Colors
            _inner.Dimensions = New Size(ItemWidth - 2, Height - 2)
            _inner._isInner = True
            _inner.FullWidthContent = FullWidthContent
            _inner.Padding = Padding
            _inner.LineScale = LineScale
            ' The bars move to the inner host, so the outer host's flags are cleared. CreateParams
            ' then gives the outer window no scroll styles, and its UpdateBar loops skip both
            ' bars.
            If _verticalEnabled Then
                _inner.ScrollBarsMode = ScrollBars.Vertical
                _verticalEnabled = False
                _barEnabled(1) = False
            End If
            If _horizontalEnabled Then
                _inner.ScrollBarsMode = ScrollBars.Both
                _horizontalEnabled = False
                _barEnabled(0) = False
            End If
            ' The children are copied to an array before AddRange, because adding a control to
            ' another container removes it from this collection.
            Dim children(Controls.Count - 1) As Control
            Controls.CopyTo(children, 0)
            _inner.Controls.AddRange(children)
            Controls.Add(_inner)
            ResumeLayout(False)
            ' Must run after ScrollBarsMode is set on the inner host, since CreateInner reads it
            ' to enable the inner bars.
            _inner.CreateInner()
            ' Inner paints run this host's OnPaint, and inner scrolls run this host's
            ' OnContentScrolled, so overrides and Scrolled listeners on the outer host see them.
            AddHandler _inner.Paint, AddressOf OnInnerPaint
            AddHandler _inner.Scrolled, Sub(sender As Object, e As CellScrollEventArgs) OnContentScrolled(e)
        End If
    End Sub

    ''' <summary>
    ''' Picks bar states from maximums against the padded area, checking cases in this order. 1)
    ''' Both bars Visible when the horizontal bar is allowed and the content overflows width after
    ''' taking off the vertical bar and height after taking off the horizontal bar. 2) Horizontal
    ''' Visible on width overflow alone. 3) Vertical Visible when the line count fills the page. 4)
    ''' Vertical Disabled when the content fits and FullWidthContent is False, which keeps the bar's
    ''' space reserved. Example: area height 200, LineScale 20 gives a 10-line page. Maximum 9 (10
    ''' lines) is hidden; maximum 10 (11 lines) shows the bar.
    ''' </summary>
    Private Function ComputeStates(ByVal maximums As Integer()) As ScrollState()
        Dim states As ScrollState() = {ScrollState.Hidden, ScrollState.Hidden}
        Dim availableWidth, availableHeight As Integer
        Dim area As New Rectangle(0, _innerPadding.Top, ItemWidth, Height - _innerPadding.Vertical)
        If IsLocked Then
            area.Width = area.Width - 2
            area.Height = area.Height - 2
        End If
        availableWidth = area.Width - Padding.Horizontal
        availableHeight = area.Height - Padding.Vertical - GetExtraHeight()
        ' Example: width 300, bar 17, maximum width 299 passes 299 >= 283. Height 200, horizontal
        ' bar 17, LineScale 1, maximum height 190 passes 190 >= 183, so both bars show.
        If VerticalOverride AndAlso _verticalEnabled AndAlso maximums(0) >= availableWidth - _barWidth AndAlso maximums(1) >= (availableHeight - Settings.SkinSettings.ScaledHorizontalScrollBarHeight()) \ LineScale Then
            states(0) = ScrollState.Visible
            states(1) = ScrollState.Visible
        ElseIf VerticalOverride AndAlso maximums(0) >= If(FullWidthContent, availableWidth, availableWidth - _barWidth) Then
            states(0) = ScrollState.Visible
            If _verticalEnabled AndAlso Not FullWidthContent Then
                states(1) = ScrollState.Disabled
            End If
        ElseIf _verticalEnabled AndAlso maximums(1) >= availableHeight \ LineScale Then
            states(1) = ScrollState.Visible
        ElseIf _verticalEnabled AndAlso Not FullWidthContent Then
            states(1) = ScrollState.Disabled
        End If
        ' Suppression is applied last, so it wins over every case above.
        If _barSuppressed(1) Then
            states(1) = ScrollState.Hidden
        End If
        Return states
    End Function

    ''' <summary>
    ''' Forwards to the inner host when one exists, since that is the host whose ComputeStates runs.
    ''' </summary>
    Protected Sub OverrideVerticalBar(ByVal enabled As Boolean)
        If _inner Is Nothing Then
            VerticalOverride = enabled
        Else
            _inner.VerticalOverride = enabled
        End If
    End Sub

    ''' <summary>
    ''' Subclasses return pixels at the bottom that never scroll. They are taken from the height
    ''' used for vertical states and for the page size.
    ''' </summary>
    Protected Overridable Function GetExtraHeight() As Integer
        Return 0
    End Function

    Public Function GetHorizontalState() As ScrollState
        Return _barStates(0)
    End Function

    Public Function GetVerticalState() As ScrollState
        Return _barStates(1)
    End Function

    ''' <summary>
    ''' A what-if query: it computes states for a content size without storing anything, subtracting
    ''' 1 to turn the size into maximums as ScrollableSize does.
    ''' </summary>
    Public Function GetStatesForSize(ByVal contentSize As Size) As ScrollState()
        Dim states As ScrollState()
        If _inner IsNot Nothing Then
            states = _inner.GetStatesForSize(contentSize)
        Else
            states = ComputeStates(New Integer() {contentSize.Width - 1, contentSize.Height - 1})
        End If
        Return states
    End Function

    ''' <summary>
    ''' Bar states depend on the size, so they are recomputed once a handle exists.
    ''' </summary>
    Protected Overrides Sub OnPreferredSizeChanged()
        If IsHandleCreated Then
            UpdateBars()
        End If
    End Sub

    ''' <summary>
    ''' The bars belong to the parent, so moving the host has to move them. The vertical bar goes at
    ''' the right edge of the content area, or at the left edge for left alignment; the horizontal
    ''' bar goes below the content area. Both shift 1 pixel inside a locked border.
    ''' </summary>
    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        MyBase.OnLocationChanged(e)
        If _bars(1) IsNot Nothing Then
            _bars(1).Location = New Point(LeftEdge + If(BarAlignment = BarAlignment.Left, 0, _contentBounds.Width) + If(IsLocked, 1, 0), TopEdge + If(IsLocked, 1, 0))
        End If
        If _bars(0) IsNot Nothing Then
            _bars(0).Location = New Point(LeftEdge + If(IsLocked, 1, 0), TopEdge + _contentBounds.Height + If(IsLocked, 1, 0))
        End If
    End Sub

    ''' <summary>
    ''' Recomputes states and updates each enabled bar. Bars that stay hidden are skipped, except on
    ''' the very first call, when they are hidden explicitly. The body runs only when this host has
    ''' a vertical bar enabled, which also covers the horizontal bar because that needs Both.
    ''' </summary>
    Protected Sub UpdateBars()
        Dim states As ScrollState() = ComputeBarStates(Nothing)
        If _verticalEnabled Then
            Dim extendVertical As Boolean = states(1) > ScrollState.Hidden AndAlso states(0) > ScrollState.Hidden
            For i As Integer = 0 To 1
                If _barEnabled(i) Then
                    If states(i) <> ScrollState.Hidden OrElse _barStates(i) <> ScrollState.Hidden Then
                        UpdateBar(i, extendVertical)
                    ElseIf _firstUpdate Then
                        If _bars(i) IsNot Nothing Then
                            _bars(i).Visible = False
                        End If
                        ShowScrollBar(Handle, i, False)
                    End If
                End If
            Next
            If _inner IsNot Nothing Then
                _inner.AreaBounds = _contentBounds
            End If
            ' With the reserved flag on an unlocked host, the window region is clipped to the
            ' saved size and rebuilt only when that size changes; the old region is disposed
            ' first.
            If Settings.SkinSettings.ReservedFlag AndAlso Not IsLocked AndAlso _savedBounds <> _regionBounds Then
                _regionBounds = _savedBounds
                If Region IsNot Nothing Then
                    Region.Dispose()
                End If
                Region = New Region(New Rectangle(0, 0, _savedBounds.Width, _savedBounds.Height))
            End If
        End If
        _firstUpdate = False
    End Sub

    ''' <summary>
    ''' Each bar reworks the scheme for its own look (see PrepareColors) and re-renders.
    ''' </summary>
    Public Sub SetColorScheme(ByVal scheme As ThemeDefinitions.ColorSet)
        Colors = scheme
        For i As Integer = 0 To 1
            If _bars(i) IsNot Nothing Then
                _bars(i).ChangeColors(Colors)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The bars are added to the new parent before the host attaches, and raised so they are not
    ''' drawn under other siblings.
    ''' </summary>
    Public Overrides Sub AttachTo(ByVal target As Control)
        If _bars(0) IsNot Nothing Then
            target.Controls.Add(_bars(0))
            _bars(0).BringToFront()
        End If
        If _bars(1) IsNot Nothing Then
            target.Controls.Add(_bars(1))
            _bars(1).BringToFront()
        End If
        MyBase.AttachTo(target)
    End Sub

    ''' <summary>
    ''' Only acts when there is a parent. The bars are removed from that parent first, since the
    ''' base detach only deals with the host itself.
    ''' </summary>
    Public Overrides Sub DetachFromParent()
        If Parent IsNot Nothing Then
            If _bars(0) IsNot Nothing Then
                Parent.Controls.Remove(_bars(0))
            End If
            If _bars(1) IsNot Nothing Then
                Parent.Controls.Remove(_bars(1))
            End If
            MyBase.DetachFromParent()
        End If
    End Sub

    ''' <summary>
    ''' A bar shows only when the host is enabled and the bar's last state is not Hidden.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If _bars(0) IsNot Nothing Then
            _bars(0).Visible = GetEnabled() AndAlso _barStates(0) <> ScrollState.Hidden
        End If
        If _bars(1) IsNot Nothing Then
            _bars(1).Visible = GetEnabled() AndAlso _barStates(1) <> ScrollState.Hidden
        End If
    End Sub

    Public Sub InvalidateBars()
        Invalidate()
        For i As Integer = 0 To 1
            If _bars(i) IsNot Nothing Then
                _bars(i).Invalidate()
            End If
        Next
    End Sub

    Protected Sub ResetInner()
        If _inner IsNot Nothing Then
            _inner.ResetInner()
        End If
    End Sub

    ''' <summary>
    ''' Getter and setter work in sizes, one more than the stored maximums. The setter computes
    ''' states with the new maximums before storing them, so _contentBounds already reflects the new
    ''' bars when UpdateBar runs. Only enabled bars take the new value. Without a handle the
    ''' maximums are stored and applied at the next UpdateBars.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ScrollableSize() As Size
        Get
            Dim result As Size
            If _inner IsNot Nothing Then
                result = _inner.ScrollableSize
            Else
                result = New Size(_maximums(0) + 1, _maximums(1) + 1)
            End If
            Return result
        End Get
        Set(ByVal value As Size)
            If _inner IsNot Nothing Then
                _inner.ScrollableSize = value
                Return
            End If
            Dim maximums As Integer() = {value.Width - 1, value.Height - 1}
            Dim states As ScrollState() = ComputeBarStates(maximums)
            For i As Integer = 0 To 1
                If _barEnabled(i) Then
                    _maximums(i) = maximums(i)
                    If IsHandleCreated Then
                        UpdateBar(i, states(1) <> ScrollState.Hidden AndAlso states(0) <> ScrollState.Hidden)
                    End If
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Only the height changes; the width is passed through from the current ScrollableSize.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property VerticalScrollHeight() As Integer
        Get
            Dim result As Integer
            If _inner IsNot Nothing Then
                result = _inner.VerticalScrollHeight
            Else
                result = _maximums(1) + 1
            End If
            Return result
        End Get
        Set(ByVal value As Integer)
            If value <> VerticalScrollHeight Then
                ScrollableSize = New Size(ScrollableSize.Width, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Brings one bar in line with _contentBounds and _maximums. It recomputes the page, pulls the
    ''' position back if the page now runs past the end, writes range, page and position to the
    ''' native bar, then creates, places, shows or hides the custom control. The bar's state is
    ''' updated only when its visibility changes.
    ''' </summary>
    Private Sub UpdateBar(ByVal index As Integer, ByVal extendVertical As Boolean)
        Dim barHidden As Boolean
        Dim barBounds As Rectangle
        Dim extend As Boolean
        Dim suspended As Boolean
        Dim oldPosition As Integer
        Dim info As NativeScrollInfo
        Dim newState As ScrollState
        ' Negative sizes are floored at 0 before padding is taken off, so a collapsed control does
        ' not start from a negative area.
        Dim area As Rectangle = _contentBounds
        If area.Width < 0 Then
            area.Width = 0
        End If
        If area.Height < 0 Then
            area.Height = 0
        End If
        area.Y = area.Y + _innerPadding.Top
        area.Height = area.Height - (Padding.Vertical + GetExtraHeight() + _innerPadding.Vertical)
        area.Width = area.Width - Padding.Horizontal
        ' Example: content height 200, no padding, LineScale 20 gives a vertical page of 10. The
        ' horizontal page is the padded width in pixels.
        _pageSizes(index) = If(index = 0, area.Width, area.Height \ LineScale)
        ' The last page must end at the content end. Maximum 99, page 10 and position 95 exceed
        ' 100, so the position moves to 90, and the content is scrolled to match. When the content
        ' is smaller than the page, the position becomes 0.
        If _positions(index) + _pageSizes(index) > _maximums(index) + 1 Then
            oldPosition = _positions(index)
            _positions(index) = If(_maximums(index) < _pageSizes(index), 0, _maximums(index) + 1 - _pageSizes(index))
            If _positions(index) <> oldPosition Then
                OnContentScrolled(New CellScrollEventArgs(ScrollEventType.ThumbPosition, oldPosition, _positions(index), CType(index, ScrollOrientation), PictureSource.None))
            End If
        End If
        ' AndAlso binds tighter than OrElse: a suppressed bar is always hidden. Otherwise a bar
        ' hides when its content fits, except a vertical bar with FullWidthContent False, which
        ' stays and becomes Disabled below.
        barHidden = _barSuppressed(index) OrElse (FullWidthContent OrElse index = 0) AndAlso _maximums(index) < _pageSizes(index)
        suspended = False
        If Not barHidden Then
            If Not BarImageRenderer.DisplayConfig.NativeScrollBars OrElse ForceScrollBars Then
                If index = 1 Then
                    extend = extendVertical
                    If BarAlignment = BarAlignment.Left Then
                        barBounds = New Rectangle(LeftEdge, TopEdge, _barWidth, _contentBounds.Height)
                    Else
                        ' A right-side vertical bar extends by the horizontal bar height when both
                        ' bars show, covering the corner square. A left-side bar never extends.
                        barBounds = New Rectangle(LeftEdge + _contentBounds.Width, TopEdge, _barWidth, If(Not extendVertical, _contentBounds.Height, _contentBounds.Height + Settings.SkinSettings.ScaledHorizontalScrollBarHeight()))
                    End If
                    If IsLocked Then
                        barBounds.Offset(1, 1)
                    End If
                Else
                    extend = False
                    barBounds = New Rectangle(LeftEdge, TopEdge + _contentBounds.Height, _contentBounds.Width, Settings.SkinSettings.ScaledHorizontalScrollBarHeight())
                    If IsLocked Then
                        barBounds.Offset(1, 1)
                    End If
                End If
                ' Created on first need. If the host has no parent yet, the bar waits in
                ' _pendingBars. Its thumb drags and wheel turns come back through OnBarScroll and
                ' OnBarMouseWheel.
                If _bars(index) Is Nothing Then
                    If Not BarImageRenderer.DisplayConfig.NativeScrollBars OrElse ForceScrollBars Then
                        _bars(index) = New ScrollBarControl(Me, index, _innerPadding, Colors)
                        _bars(index).Layout(barBounds, _pageSizes(index), _maximums(index), extend, _positions(index))
                        If Parent IsNot Nothing Then
                            Parent.Controls.Add(_bars(index))
                            _bars(index).BringToFront()
                        Else
                            _pendingBars.Add(_bars(index))
                        End If
                        If _origin IsNot Nothing Then
                            _bars(index).SetSource(_origin, _originPoint, _stateColor)
                        End If
                        AddHandler _bars(index).ThumbScroll, AddressOf OnBarScroll
                        AddHandler _bars(index).MouseWheel, AddressOf OnBarMouseWheel
                    End If
                Else
                    If barBounds <> _bars(index).Bounds Then
                        _bars(index).Bounds = barBounds
                    End If
                    ' A bar made visible again is placed one slot before the host in the parent's
                    ' z-order (lower index is in front). If the index call throws, it is just
                    ' brought to the front.
                    If Not _bars(index).Visible Then
                        _bars(index).Visible = True
                        If Parent IsNot Nothing Then
                            Try
                                Parent.Controls.SetChildIndex(_bars(index), Math.Max(0, Parent.Controls.GetChildIndex(Me) - 1))
                            Catch ex As Exception
                                _bars(index).BringToFront()
                            End Try
                        End If
                    End If
                End If
            End If
        End If
        ' With a left-aligned custom bar, drawing is suspended for the visibility switch and while
        ' the bar is suppressed. The Finally block resumes it on every path, including the early
        ' Returns.
        If _origin IsNot Nothing AndAlso Not BarImageRenderer.DisplayConfig.NativeScrollBars Then
            If BarAlignment = BarAlignment.Left AndAlso (barHidden AndAlso _barStates(index) <> ScrollState.Hidden OrElse Not barHidden AndAlso _barStates(index) = ScrollState.Hidden) OrElse _barSuppressed(index) Then
                suspended = True
                FileServices.SuspendDrawing(Me)
            End If
        End If
        Try
            info = New NativeScrollInfo()
            info.Size = Marshal.SizeOf(info)
            info.Mask = 7
            info.Min = 0
            info.Max = _maximums(index)
            info.Position = _positions(index)
            info.Page = _pageSizes(index)
            ' For native bars whose content fits the page, range and page are both set to 32000,
            ' so the page covers all but one unit of the range.
            If BarImageRenderer.DisplayConfig.NativeScrollBars AndAlso info.Max < info.Page Then
                info.Max = 32000
                info.Page = 32000
            End If
            ' SetScrollInfo returns the position the window ends up with, and that value replaces
            ' the stored one.
            _positions(index) = SetScrollInfo(Handle, index, info, BarImageRenderer.DisplayConfig.NativeScrollBars)
            ' A bar shown until now is hidden and its state set to Hidden. A bar already Hidden
            ' only has its native bar hidden again, when it is suppressed or has no custom
            ' control.
            If barHidden Then
                If _barStates(index) <> ScrollState.Hidden Then
                    If _bars(index) IsNot Nothing Then
                        _bars(index).Visible = False
                    End If
                    ShowScrollBar(Handle, index, False)
                    _barStates(index) = ScrollState.Hidden
                    Return
                End If
                If _barSuppressed(index) OrElse _bars(index) Is Nothing Then
                    ShowScrollBar(Handle, index, False)
                    Return
                End If
            Else
                ' The custom bar is re-laid out and redrawn with the new page and maximum even
                ' when its state does not change.
                If Not BarImageRenderer.DisplayConfig.NativeScrollBars Then
                    _bars(index).Layout(barBounds, _pageSizes(index), _maximums(index), extend, _positions(index))
                    _bars(index).Invalidate()
                End If
                ' Reaching here with content that fits the page only happens for a kept vertical
                ' bar, which is then shown but Disabled.
                newState = If(_maximums(index) < _pageSizes(index), ScrollState.Disabled, ScrollState.Visible)
                If newState <> _barStates(index) Then
                    ' The bar is made visible only when it comes up from Hidden; moving between
                    ' Disabled and Visible changes only the stored state.
                    If _barStates(index) <= ScrollState.Hidden Then
                        If _bars(index) IsNot Nothing Then
                            _bars(index).Visible = True
                        End If
                        ShowScrollBar(Handle, index, True)
                    End If
                    _barStates(index) = newState
                End If
            End If
        Finally
            If suspended Then
                FileServices.ResumeDrawing(Me)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Bars created before the host had a parent are added to it now and raised above it.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        MyBase.OnParentChanged(e)
        For i As Integer = 0 To _pendingBars.Count - 1
            Parent.Controls.Add(_pendingBars(i))
            _pendingBars(i).BringToFront()
        Next
        _pendingBars.Clear()
    End Sub

    ''' <summary>
    ''' Disabled counts as not visible. Wheel handling, WM_MOUSEWHEEL and drawing suspension all
    ''' depend on Visible specifically.
    ''' </summary>
    Public Function IsBarVisible(ByVal orientation As ScrollOrientation) As Boolean
        Return _barStates(orientation) = ScrollState.Visible
    End Function

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    <Browsable(False)>
    Public Property ScrollPosition() As Point
        Get
            Dim result As Point
            If _inner IsNot Nothing Then
                result = _inner.ScrollPosition
            Else
                result = New Point(_positions(0), _positions(1))
            End If
            Return result
        End Get
        Set(ByVal value As Point)
            SetScrollPosition(value, PictureSource.None)
        End Set
    End Property

    ''' <summary>
    ''' Before a handle exists, the raw values are stored and UpdateBar clamps them later. With a
    ''' handle, each enabled bar goes through ScrollTo as an absolute (First) request, so the source
    ''' decides whether the move animates.
    ''' </summary>
    Protected Sub SetScrollPosition(ByVal target As Point, ByVal source As PictureSource)
        If _inner IsNot Nothing Then
            _inner.SetScrollPosition(target, source)
            Return
        End If
        Dim values As Integer() = {target.X, target.Y}
        For i As Integer = 0 To 1
            If _barEnabled(i) Then
                If Not IsHandleCreated Then
                    _positions(i) = values(i)
                Else
                    ScrollTo(i, ScrollEventType.First, values(i), source)
                End If
            End If
        Next
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property HorizontalScrollPosition() As Integer
        Get
            Dim result As Integer
            If _inner IsNot Nothing Then
                result = _inner.HorizontalScrollPosition
            Else
                result = _positions(0)
            End If
            Return result
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property VerticalScrollPosition() As Integer
        Get
            Dim result As Integer
            If _inner IsNot Nothing Then
                result = _inner.VerticalScrollPosition
            Else
                result = _positions(1)
            End If
            Return result
        End Get
        Set(ByVal value As Integer)
            SetVerticalScroll(value, PictureSource.None)
        End Set
    End Property

    ''' <summary>
    ''' The horizontal position is kept. Nothing happens when the value equals the current one.
    ''' </summary>
    Protected Sub SetVerticalScroll(ByVal value As Integer, ByVal source As PictureSource)
        If value <> VerticalScrollPosition Then
            SetScrollPosition(New Point(_positions(0), value), source)
        End If
    End Sub

    ''' <summary>
    ''' During an animation this returns the target the scroll is heading to rather than the
    ''' position shown, so relative moves build on where scrolling will end.
    ''' </summary>
    Protected Function GetCurrentVerticalPosition() As Integer
        SyncLock _syncRoot
            If IsAnimating Then
                Return _animatedPosition
            End If
        End SyncLock
        Return VerticalScrollPosition
    End Function

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If KeepEnabled Then
            FocusControl()
        End If
    End Sub

    ''' <summary>
    ''' Shift scrolls horizontally by two thirds of the delta in pixels, in the opposite direction:
    ''' a delta of 120 moves -80. Vertical deltas add up until a whole 120-unit notch is reached;
    ''' the total resets on a change of direction or after more than a second (10000 ticks per
    ''' millisecond). For example, deltas of 40 move nothing until the third one.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If _inner IsNot Nothing Then
            _inner.OnMouseWheel(e)
            Return
        End If
        If ModifierKeys = Keys.Shift Then
            If _horizontalEnabled AndAlso _barStates(0) = ScrollState.Visible Then
                ScrollTo(0, ScrollEventType.ThumbPosition, -e.Delta * 2 \ 3, PictureSource.Wheel)
            End If
        ElseIf _verticalEnabled AndAlso _barStates(1) = ScrollState.Visible Then
            If e.Delta > 0 AndAlso _wheelDelta < 0 OrElse e.Delta < 0 AndAlso _wheelDelta > 0 OrElse (DateTime.UtcNow.Ticks - _wheelTicks) \ 10000L > 1000L Then
                _wheelDelta = 0
                _wheelTicks = DateTime.UtcNow.Ticks
            End If
            _wheelDelta += e.Delta
            ' Integer division truncates toward zero, so -40 \ 120 is 0 and partial deltas in
            ' either direction wait for more. Whole notches are taken out and the remainder is
            ' kept.
            Dim notches As Integer = _wheelDelta \ 120
            If notches <> 0 Then
                _wheelDelta -= notches * 120
                Dim slow As Boolean
                ' Alt inverts the user's speed setting: a non-negative MouseSpeedAdjust normally
                ' scrolls full speed, and with Alt it scrolls slowly.
                If ModifierKeys = Keys.Alt Then
                    slow = Settings.MouseSpeedAdjust >= 0
                Else
                    slow = Settings.MouseSpeedAdjust < 0
                End If
                ' Rolling toward the user gives a negative delta, so with 3 lines per notch one
                ' notch becomes a relative move of +3 lines.
                ScrollTo(1, ScrollEventType.ThumbPosition, -(notches * If(slow, If(WheelScrollLines <= 4, 1, WheelScrollLines \ 4), WheelScrollLines)), PictureSource.Wheel)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The bar sends an absolute position. Passing ScrollBar as the source lets the move animate,
    ''' unlike native scroll messages.
    ''' </summary>
    Private Sub OnBarScroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        ScrollTo(e.ScrollOrientation, ScrollEventType.First, e.NewValue, PictureSource.ScrollBar)
    End Sub

    Private Sub OnBarMouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
        OnMouseWheel(e)
    End Sub

    ''' <summary>
    ''' Only invalid regions that overlap the control's own area mark it as needing a repaint.
    ''' </summary>
    Protected Overrides Sub OnInvalidated(ByVal e As InvalidateEventArgs)
        If New Rectangle(Point.Empty, AreaBounds.Size).IntersectsWith(e.InvalidRect) Then
            NeedsRepaint = True
        End If
        MyBase.OnInvalidated(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case 276 'WM_HSCROLL
                ' The low word of WParam is the native scroll code, cast directly to
                ' ScrollEventType. The value is 0 because these codes are resolved inside ScrollTo
                ' from the stored page, SmallChange and the native track position.
                ScrollTo(0, CType(m.WParam.ToInt32() And 65535, ScrollEventType), 0, PictureSource.None)
            Case 277 'WM_VSCROLL
                ScrollTo(1, CType(m.WParam.ToInt32() And 65535, ScrollEventType), 0, PictureSource.None)
            Case 133 'WM_NCPAINT
                MyBase.WndProc(m)
                If IsLocked Then
                    FileServices.DrawFrame(m, Me, Not _hasPainted)
                End If
            ' Wheel messages go to the default handler unless this host's vertical bar is Visible.
            ' Shifting left by 32 and then arithmetically right by 48 leaves the signed high word
            ' of the low 32 bits, which is the wheel delta.
            Case 522 'WM_MOUSEWHEEL
                If Not _verticalEnabled OrElse _barStates(1) <> ScrollState.Visible Then
                    MyBase.WndProc(m)
                    Return
                End If
                Dim pt As Point = PointToClient(DragDropHelper.PointFromLParam(m.LParam))
                OnMouseWheel(New MouseEventArgs(MouseButtons.None, 0, pt.X, pt.Y, CInt((m.WParam.ToInt64() << 32) >> 48)))
            ' Painting clears NeedsRepaint, so later scrolls can go back to shifting pixels.
            Case 15 'WM_PAINT
                _hasPainted = True
                NeedsRepaint = False
                MyBase.WndProc(m)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    Private Sub OnInnerPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
        OnPaint(e)
    End Sub

    ''' <summary>
    ''' The single entry point for all scroll requests. It works out a target from the native
    ''' position and the event type, clamps it to 0..maximum, and moves the custom thumb there at
    ''' once. The move is applied immediately for untagged sources, zero distance or large jumps;
    ''' other requests animate on a worker task. A request that arrives during an animation replaces
    ''' its target.
    ''' </summary>
    Private Sub ScrollTo(ByVal orientation As Integer, ByVal eventType As ScrollEventType, ByVal value As Integer, ByVal source As PictureSource)
        If _inner IsNot Nothing Then
            _inner.ScrollTo(orientation, eventType, value, source)
            ' Copies the inner host's position as it stands right after the forwarded call.
            _positions(orientation) = _inner._positions(orientation)
            Return
        End If
        SyncLock _syncRoot
            ' Any running animation sees the interrupt at its next check and restarts from the
            ' values set below.
            _interrupt = True
            _interruptSignal.Set()
            Dim info As New NativeScrollInfo()
            info.Size = Marshal.SizeOf(info)
            info.Mask = 20
            ' The start is read from the window's own scroll info, so during an animation it is
            ' the last frame actually applied.
            GetScrollInfo(Handle, orientation, info)
            _startPosition = info.Position
            _targetPosition = _startPosition
            _animationOrientation = orientation
            ' EndScroll moves nothing, but the interrupt above has already stopped any frames in
            ' progress.
            If eventType <> ScrollEventType.EndScroll Then
                Select Case eventType
                    Case ScrollEventType.SmallDecrement
                        _targetPosition -= SmallChange
                    Case ScrollEventType.SmallIncrement
                        _targetPosition += SmallChange
                    Case ScrollEventType.LargeDecrement
                        _targetPosition -= _pageSizes(orientation)
                    Case ScrollEventType.LargeIncrement
                        _targetPosition += _pageSizes(orientation)
                    Case ScrollEventType.ThumbPosition
                        ' ThumbPosition is treated as a relative offset here: the wheel passes
                        ' signed line counts.
                        _targetPosition += value
                    Case ScrollEventType.ThumbTrack
                        _targetPosition = info.TrackPosition
                    Case ScrollEventType.First
                        _targetPosition = value
                    Case ScrollEventType.Last
                        _targetPosition = _maximums(orientation)
                End Select
                ' Clamped to 0..maximum. The final position is whatever the window accepts, which
                ' ApplyScroll reads back.
                If _targetPosition < 0 Then
                    _targetPosition = 0
                ElseIf _targetPosition > _maximums(orientation) Then
                    _targetPosition = _maximums(orientation)
                End If
                ' The thumb jumps straight to the target while the content may still be animating
                ' toward it.
                If _bars(orientation) IsNot Nothing Then
                    _bars(orientation).SetThumbOffset(_targetPosition)
                End If
                ' Example: a keyboard step has source None and applies at once, as does a jump of
                ' at least the scaled 600 units. Three wheel notches of 3 lines give a distance of
                ' 9 lines and animate.
                Dim distance As Integer = Math.Abs(_targetPosition - _startPosition)
                If source = PictureSource.None OrElse distance <= 0 OrElse distance >= DisplayScale.ScaleValue(600) Then
                    ApplyScroll(orientation, eventType, _targetPosition, source)
                    ' Clearing the target means a running task, if any, finds nothing waiting and
                    ' ends.
                    _targetPosition = Integer.MinValue
                    If source = PictureSource.Wheel Then
                        OnScrollCompleted()
                        Return
                    End If
                ElseIf Not IsAnimating Then
                    IsAnimating = True
                    ' The animation runs on a thread-pool task. Each frame is pushed to the UI
                    ' thread with Invoke, which blocks, so a frame has been applied before the
                    ' task waits for the next one. The event type and source are captured from the
                    ' call that started the task, and later requests that join a running animation
                    ' reuse them. The orientation is taken with each target.
                    Task.Factory.StartNew(
                        Sub()
                            ' Target and orientation are copied under the lock because the shared
                            ' fields are overwritten by each new request.
                            Dim target As Integer
                            Dim animationOrientation As Integer
                            Try
                                While True
                                    Dim current As Integer
                                    Dim done As Boolean
                                    SyncLock _syncRoot
                                        _interrupt = False
                                        _interruptSignal.Reset()
                                        ' IsAnimating is cleared under the same lock that ScrollTo
                                        ' holds. A concurrent request either sees IsAnimating
                                        ' still True and has its target picked up here, or sees
                                        ' False and starts a new task.
                                        done = _targetPosition = Integer.MinValue
                                        If Not done Then
                                            current = _startPosition
                                            _animatedPosition = _targetPosition
                                            target = _targetPosition
                                            animationOrientation = _animationOrientation
                                            _targetPosition = Integer.MinValue
                                        Else
                                            IsAnimating = False
                                        End If
                                    End SyncLock
                                    If done Then
                                        If source = PictureSource.Wheel Then
                                            OnScrollCompleted()
                                        End If
                                        Return
                                    End If
                                    ' An exception thrown while stepping frames is caught here and
                                    ' the While loop goes on to check for a pending target.
                                    Try
                                        ' Twelve easing frames: halve the remaining gap for frames
                                        ' 12-11, a quarter for 10-7, then 1/frame so frame 1
                                        ' closes it exactly. From 0 to 100 the frames reach 50,
                                        ' 75, 81, 85, 88, 91, 92, 93, 94, 96, 98 and 100.
                                        For frame As Integer = 12 To 1 Step -1
                                            If _interrupt Then
                                                Continue While
                                            End If
                                            Dim divisor As Integer
                                            Select Case frame
                                                Case Is > 10
                                                    divisor = 2
                                                Case Is > 6
                                                    divisor = 4
                                                Case Else
                                                    divisor = frame
                                            End Select
                                            Dim delta As Integer = (target - current) \ divisor
                                            ' Frames with no movement neither apply nor wait, so
                                            ' short distances finish quickly.
                                            If delta <> 0 Then
                                                current += delta
                                                Invoke(New VoidHandler(
                                                    Sub()
                                                        ' Re-checked on the UI thread, because the control
                                                        ' may have been disposed or a newer request may have
                                                        ' arrived while this frame was queued.
                                                        If Not IsDisposed AndAlso Not _interrupt Then
                                                            ApplyScroll(animationOrientation, eventType, current, source)
                                                        End If
                                                    End Sub))
                                                If _interrupt Then
                                                    Continue While
                                                End If
                                                ' Waits 16 ms between frames; the signal ends the
                                                ' wait early and the loop restarts with the new
                                                ' target. No wait follows the last frame.
                                                If frame > 1 AndAlso _interruptSignal.WaitOne(16) Then
                                                    Continue While
                                                End If
                                            End If
                                        Next
                                    Catch frameError As Exception
                                    End Try
                                End While
                            Catch ex As Exception
                                ' On an unexpected error the animation flag is cleared so the next
                                ' request can start a fresh task.
                                IsAnimating = False
                                If source = PictureSource.Wheel Then
                                    OnScrollCompleted()
                                End If
                            End Try
                        End Sub)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Hook called when a wheel-driven scroll ends, whether applied at once or animated. At the end
    ''' of an animation it runs on the worker task's thread, not the UI thread.
    ''' </summary>
    Protected Overridable Sub OnScrollCompleted()
    End Sub

    ''' <summary>
    ''' SetScrollPos returns the previous position. The new one is read back from the window rather
    ''' than trusted, and only a real change is reported to OnContentScrolled.
    ''' </summary>
    Private Sub ApplyScroll(ByVal orientation As Integer, ByVal eventType As ScrollEventType, ByVal value As Integer, ByVal source As PictureSource)
        Dim oldPosition As Integer = SetScrollPos(Handle, orientation, value, BarImageRenderer.DisplayConfig.NativeScrollBars)
        Dim info As NativeScrollInfo
        info = New NativeScrollInfo()
        info.Size = Marshal.SizeOf(info)
        info.Mask = 20
        GetScrollInfo(Handle, orientation, info)
        _positions(orientation) = info.Position
        If _positions(orientation) <> oldPosition Then
            OnContentScrolled(New CellScrollEventArgs(eventType, oldPosition, _positions(orientation), CType(orientation, ScrollOrientation), source))
        End If
    End Sub

    ''' <summary>
    ''' Converts the position change into pixels and moves the content. Example: vertical 5 to 8
    ''' with LineScale 20 gives -60, so the content moves up 60 pixels. A host that can blit always
    ''' shifts pixels. Background sources and stale or forced repaints invalidate the whole area.
    ''' Otherwise pixels are shifted unless the move is nearly a full view, which is repainted
    ''' instead.
    ''' </summary>
    Protected Overridable Sub OnContentScrolled(ByVal e As CellScrollEventArgs)
        Dim distance As Integer = e.OldValue - e.NewValue
        If distance <> 0 Then
            If e.ScrollOrientation = ScrollOrientation.VerticalScroll Then
                distance *= LineScale
            End If
            If CanBlit Then
                FileServices.ScrollContent(Handle, New Rectangle(_contentBounds.Left, -VerticalScrollHeight, _contentBounds.Width, VerticalScrollHeight * 2), 0, distance, 7UI)
            ElseIf _origin IsNot Nothing OrElse NeedsRepaint OrElse RequiresFullRepaint Then
                Invalidate(_contentBounds)
                Update()
            ElseIf e.ScrollOrientation = ScrollOrientation.HorizontalScroll Then
                ' A horizontal shift of the full width less one pixel leaves nothing reusable, so
                ' the area is repainted instead.
                If Math.Abs(distance) >= _contentBounds.Width - 1 Then
                    Invalidate(_contentBounds)
                    Update()
                Else
                    FileServices.ScrollContent(Handle, _contentBounds, distance, 0, 2UI)
                End If
            ElseIf Math.Abs(distance) >= _contentBounds.Height - LineScale Then
                Invalidate(_contentBounds)
                Update()
            Else
                FileServices.ScrollContent(Handle, _contentBounds, 0, distance, 2UI)
            End If
        End If
        ' Raised for every call, even when the distance works out to zero.
        RaiseEvent Scrolled(Me, e)
    End Sub

    ''' <summary>
    ''' Return, Space and the arrow keys, with any modifiers, go to OnKeyDown before dialog
    ''' navigation, so subclasses can take them. Only a handled key stops the base processing.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        Select Case keyData And Not (Keys.Shift Or Keys.Control Or Keys.Alt)
            Case Keys.Return, Keys.Space, Keys.Left, Keys.Up, Keys.Right, Keys.Down
                Dim e As New KeyEventArgs(keyData)
                OnKeyDown(e)
                If e.Handled Then
                    Return True
                End If
        End Select
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>
    ''' Custom-drawn scroll bar kept as a sibling of its owner in the parent. Layout computes the
    ''' track and thumb and renders everything into an off-screen buffer, and OnPaint only copies
    ''' from that buffer. Mouse input turns into ThumbScroll requests, the owner's OnBarScroll
    ''' passes them to ScrollTo, and ScrollTo moves the thumb back through SetThumbOffset.
    ''' </summary>
    Private NotInheritable Class ScrollBarControl
        Inherits Control

        Public Event ThumbScroll As ScrollHandler
        ''' <summary>
        ''' Raised when the vertical bar is clicked inside its top margin, instead of scrolling.
        ''' </summary>
        Public Event ArrowClick As EventHandler

        Private ReadOnly _owner As ScrollHost
        Private _pressed As Boolean = False
        Private ReadOnly _orientation As Integer
        Private _colors As ThemeDefinitions.ColorSet
        Private _sourceColor As Color
        Private _buffer As FileServices.AlbumArtRenderer
        Private _source As FileServices.Anchor
        Private _sourceOrigin As Point
        Private _track As Rectangle
        Private _thumb As Rectangle
        ''' <summary>
        ''' Position as last laid out, clamped so the thumb never runs past the track end.
        ''' </summary>
        Private _position As Integer = 0
        Private _maximum As Integer
        Private _pageSize As Integer
        ''' <summary>
        ''' True for a vertical bar stretched over the corner square; its track is shortened to
        ''' leave that square free.
        ''' </summary>
        Private _extended As Boolean = False
        Private _dragging As Boolean = False
        ''' <summary>
        ''' First repeat after 350 ms, then every 50 ms while the button stays down; StopRepeat
        ''' restores 350.
        ''' </summary>
        Private _repeatTimer As System.Windows.Forms.Timer
        Private _repeating As Boolean = False
        Private _hovering As Boolean = False
        ''' <summary>
        ''' Distance from the press point to the thumb in track terms, so dragging keeps the grab
        ''' point under the mouse.
        ''' </summary>
        Private _dragOffset As Integer
        Private _lastMouse As Point

        ''' <summary>
        ''' Not selectable, so clicking a bar never takes focus from the content. Opaque user
        ''' painting is used because the buffer covers the whole control.
        ''' </summary>
        Public Sub New(ByVal owner As ScrollHost, ByVal orientation As Integer, ByVal barMargin As Padding, ByVal scheme As ThemeDefinitions.ColorSet)
            SetStyle(ControlStyles.Selectable, False)
            SetStyle(ControlStyles.UserPaint Or ControlStyles.Opaque Or ControlStyles.AllPaintingInWmPaint, True)
            _owner = owner
            _colors = PrepareColors(scheme)
            Margin = barMargin
            _orientation = orientation
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If _repeatTimer IsNot Nothing Then
                _repeatTimer.Dispose()
            End If
            _buffer.Release()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Re-running Layout with the current values re-renders the buffer on the new background.
        ''' </summary>
        Public Sub SetSource(ByVal source As FileServices.Anchor, ByVal origin As Point, ByVal stateColor As Color)
            _sourceOrigin = origin
            _source = source
            ApplySourceColor(stateColor)
            Layout(Bounds, _pageSize, _maximum, _extended, _position)
        End Sub

        ''' <summary>
        ''' An empty state colour gives a see-through thumb: the normal frame colours at alpha 128
        ''' and the hover colours fully opaque. A colour named "Default" keeps the current colours;
        ''' any other colour restores them from the owner's scheme.
        ''' </summary>
        Private Sub ApplySourceColor(ByVal stateColor As Color)
            If stateColor.IsEmpty Then
                _colors.FrameStyle.Normal.BorderColor = Color.FromArgb(128, BarImageRenderer.SkinColors.Standard.ScrollBarColors.FrameStyle.Normal.BorderColor)
                _colors.FrameStyle.Normal.BackColor = Color.FromArgb(128, BarImageRenderer.SkinColors.Standard.ScrollBarColors.FrameStyle.Normal.BackColor)
                _colors.FrameStyle.Normal.GradientEndColor = Color.FromArgb(128, BarImageRenderer.SkinColors.Standard.ScrollBarColors.FrameStyle.Normal.GradientEndColor)
                _colors.FrameStyle.Hover.BorderColor = Color.FromArgb(255, _colors.FrameStyle.Normal.BorderColor)
                _colors.FrameStyle.Hover.BackColor = Color.FromArgb(255, _colors.FrameStyle.Normal.BackColor)
                _colors.FrameStyle.Hover.GradientEndColor = Color.FromArgb(255, _colors.FrameStyle.Normal.GradientEndColor)
            ElseIf stateColor.Name <> "Default" Then
                _colors = PrepareColors(_owner.Colors)
            End If
            _sourceColor = stateColor
        End Sub

        ''' <summary>
        ''' Narrow bars paint the track in the owner's background colour and flatten the thumb to a
        ''' 50/50 blend of its gradient, with a border 25% toward that blend. The idle colours are
        ''' treated the same way when defined. Otherwise the edge style is blended over the owner's
        ''' background colour.
        ''' </summary>
        Private Function PrepareColors(ByVal scheme As ThemeDefinitions.ColorSet) As ThemeDefinitions.ColorSet
            If Settings.SkinSettings.NarrowScrollBar Then
                scheme.EdgeStyle.BackColor = _owner._themeSet.Normal.BackColor
                scheme.EdgeStyle.GradientEndColor = _owner._themeSet.Normal.BackColor
                scheme.EdgeStyle.BorderColor = _owner._themeSet.Normal.BackColor
                Dim blended As Color = ColorScheme.Blend(scheme.FrameStyle.Normal.BackColor, scheme.FrameStyle.Normal.GradientEndColor, 0.5)
                scheme.FrameStyle.Normal.BackColor = blended
                scheme.FrameStyle.Normal.GradientEndColor = blended
                scheme.FrameStyle.Normal.BorderColor = ColorScheme.Blend(scheme.FrameStyle.Normal.BorderColor, blended, 0.25)
                If Not scheme.FrameStyle.Idle.BackColor.IsEmpty Then
                    blended = ColorScheme.Blend(scheme.FrameStyle.Idle.BackColor, scheme.FrameStyle.Idle.GradientEndColor, 0.5)
                    scheme.FrameStyle.Idle.BackColor = blended
                    scheme.FrameStyle.Idle.GradientEndColor = blended
                    scheme.FrameStyle.Idle.BorderColor = ColorScheme.Blend(scheme.FrameStyle.Idle.BorderColor, blended, 0.25)
                End If
            Else
                scheme.EdgeStyle.BlendTranslucent(_owner.BackColor)
            End If
            Return scheme
        End Function

        ''' <summary>
        ''' The source colour is applied again after the scheme is rebuilt, so a see-through or
        ''' marker look survives a theme change.
        ''' </summary>
        Public Sub ChangeColors(ByVal scheme As ThemeDefinitions.ColorSet)
            _colors = PrepareColors(scheme)
            If _source IsNot Nothing Then
                ApplySourceColor(_sourceColor)
            End If
            Layout(Bounds, _pageSize, _maximum, _extended, _position)
            Invalidate()
        End Sub

        Public Function GetThumbRect() As Rectangle
            Return _thumb
        End Function

        ''' <summary>
        ''' An empty clip rectangle copies the whole buffer; otherwise only the clipped part is
        ''' copied, from the same spot in the buffer.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            If _buffer.HasImage() Then
                If e.ClipRectangle.IsEmpty Then
                    _buffer.DrawTo(e.Graphics, New Rectangle(0, 0, Width, Height), New Point())
                Else
                    _buffer.DrawTo(e.Graphics, e.ClipRectangle, e.ClipRectangle.Location)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only acts during a drag. It caps the grab offset at half the thumb height and moves the
        ''' real mouse cursor, so the next mouse move drags the thumb toward the target.
        ''' </summary>
        Public Sub DragTo(ByVal target As Point)
            If _dragging Then
                _lastMouse = target
                If _dragOffset >= _thumb.Height \ 2 Then
                    _dragOffset = _thumb.Height \ 2
                End If
                Cursor.Position = PointToScreen(target)
            End If
        End Sub

        ''' <summary>
        ''' Invalidates the union of the old and new thumb, so the old spot is cleared too.
        ''' </summary>
        Public Sub SetThumbOffset(ByVal position As Integer)
            If position <> _position Then
                Dim previous As Rectangle = _thumb
                Layout(Bounds, _pageSize, _maximum, _extended, position)
                Invalidate(Rectangle.Union(previous, _thumb))
            End If
        End Sub

        ''' <summary>
        ''' Stores page and maximum, clamps the position, computes track and thumb, renders the
        ''' buffer and finally applies the bounds. Vertical example: area height 300, no margin,
        ''' 17-pixel arrows give a 266 track. Page 10 and maximum 99 give round(10/100*266) = 27 for
        ''' the thumb, and position 45 gives round(45/90*239) = 120 for its offset.
        ''' </summary>
        Public Shadows Sub Layout(ByVal area As Rectangle, ByVal pageSize As Integer, ByVal maximum As Integer, ByVal hasOverlay As Boolean, ByVal position As Integer)
            _pageSize = pageSize
            _maximum = maximum
            _extended = hasOverlay
            Dim isDefaultScheme As Boolean = _sourceColor.Name = "Default"
            Dim barWidth As Integer = _owner._barWidth
            ' Example: maximum 99 and page 10 clamp any position above 90 to 90. Content smaller
            ' than the page gives 0.
            position = If(maximum < pageSize, 0, If(position <= maximum + 1 - pageSize, position, maximum + 1 - pageSize))
            _position = position
            Dim isFlat As Boolean = BarImageRenderer.DisplayConfig.FlatStyle
            ' A background source with an empty state colour always uses the flat look.
            If _source IsNot Nothing AndAlso _sourceColor.IsEmpty Then
                isFlat = True
            End If
            ' Flat bars keep only a thin arrow zone at each end; otherwise each arrow takes the
            ' system bar width.
            Dim arrowSize As Integer = If(isFlat, 1 + BarImageRenderer.DisplayConfig.ThumbInset, SystemInformation.VerticalScrollBarWidth)
            If _orientation = 1 Then
                Dim trackLength As Integer = area.Height - Margin.Vertical - arrowSize * 2
                If hasOverlay Then
                    trackLength -= Settings.SkinSettings.ScaledHorizontalScrollBarHeight() - 1
                End If
                If trackLength < 0 Then
                    trackLength = 0
                End If
                _track = New Rectangle(0, Margin.Top + arrowSize, barWidth, trackLength)
                Dim thumbLength As Integer
                ' A track too short for the scaled minimum thumb gets a thumb one pixel shorter
                ' than the track, but at least 1 pixel.
                If pageSize > maximum Then
                    thumbLength = trackLength
                Else
                    thumbLength = CInt(Math.Round(pageSize / (maximum + 1) * trackLength, MidpointRounding.AwayFromZero))
                    Dim minimumLength As Integer = DisplayScale.ScaleTable(20)
                    If thumbLength < minimumLength Then
                        If trackLength > minimumLength Then
                            thumbLength = minimumLength
                        Else
                            thumbLength = trackLength - 1
                            If thumbLength <= 0 Then
                                thumbLength = 1
                            End If
                        End If
                    End If
                End If
                Dim thumbOffset As Integer
                If position = 0 OrElse maximum < pageSize Then
                    thumbOffset = 0
                Else
                    thumbOffset = CInt(Math.Round(position / (maximum + 1 - pageSize) * (_track.Height - thumbLength), MidpointRounding.AwayFromZero))
                    ' Rounding can push the thumb one pixel past the track end, so it is pulled
                    ' back to end flush.
                    If thumbOffset + thumbLength > trackLength Then
                        thumbOffset = trackLength - thumbLength
                    End If
                End If
                _thumb = New Rectangle(1 + BarImageRenderer.DisplayConfig.ThumbInset, _track.Top + thumbOffset, If(barWidth = 0, SystemInformation.VerticalScrollBarWidth, barWidth) - 2 - BarImageRenderer.DisplayConfig.ThumbInset * 2, thumbLength)
                ' The see-through look narrows the thumb by the scaled 4 pixels, as long as at
                ' least the scaled 5 remain, and moves it four fifths of that inset sideways. A
                ' coloured source widens it by the scaled 3 instead, except with the reserved flag
                ' or the "Default" colour.
                If _source IsNot Nothing Then
                    If _sourceColor.IsEmpty Then
                        Dim inset As Integer = DisplayScale.ScaleTable(4)
                        If _thumb.Width - inset < DisplayScale.ScaleTable(5) Then
                            inset = _thumb.Width - DisplayScale.ScaleTable(5)
                        End If
                        _thumb.X += inset * 4 \ 5
                        _thumb.Width -= inset
                    ElseIf Not Settings.SkinSettings.ReservedFlag AndAlso Not isDefaultScheme Then
                        _thumb.Width += DisplayScale.ScaleTable(3)
                    End If
                End If
                If _thumb.Width < DisplayScale.ScaleTable(5) Then
                    _thumb.Width = DisplayScale.ScaleTable(5)
                End If
            Else
                Dim trackLength As Integer = area.Width - arrowSize * 2
                _track = New Rectangle(arrowSize, 0, trackLength, Settings.SkinSettings.ScaledHorizontalScrollBarHeight())
                Dim thumbLength As Integer
                If pageSize > maximum Then
                    thumbLength = trackLength
                Else
                    thumbLength = CInt(Math.Round(pageSize / (maximum + 1) * trackLength, MidpointRounding.AwayFromZero))
                    Dim minimumLength As Integer = DisplayScale.ScaleTable(20)
                    If thumbLength < minimumLength Then
                        If trackLength > minimumLength Then
                            thumbLength = minimumLength
                        Else
                            thumbLength = trackLength - 1
                            If thumbLength <= 0 Then
                                thumbLength = 1
                            End If
                        End If
                    End If
                End If
                Dim thumbOffset As Integer
                If position = 0 OrElse maximum < pageSize Then
                    thumbOffset = 0
                Else
                    thumbOffset = CInt(Math.Round(position / (maximum + 1 - pageSize) * (_track.Width - thumbLength), MidpointRounding.AwayFromZero))
                    If thumbOffset + thumbLength > trackLength Then
                        thumbOffset = trackLength - thumbLength
                    End If
                End If
                _thumb = New Rectangle(_track.Left + thumbOffset, 1 + BarImageRenderer.DisplayConfig.ThumbInset, thumbLength, If(Settings.SkinSettings.ScaledHorizontalScrollBarHeight() = 0, SystemInformation.HorizontalScrollBarHeight, Settings.SkinSettings.ScaledHorizontalScrollBarHeight()) - 2 - BarImageRenderer.DisplayConfig.ThumbInset * 2)
                If _source IsNot Nothing AndAlso _sourceColor.IsEmpty Then
                    Dim inset As Integer = DisplayScale.ScaleTable(4)
                    If _thumb.Height - inset < DisplayScale.ScaleTable(5) Then
                        inset = _thumb.Height - DisplayScale.ScaleTable(5)
                    End If
                    _thumb.Y += inset * 4 \ 5
                    _thumb.Height -= inset
                End If
            End If
            If _source IsNot Nothing OrElse Not BarImageRenderer.DisplayConfig.NativeScrollBars Then
                ' The buffer is replaced only when the area grows past it; a smaller area reuses
                ' it.
                If area.Width > _buffer.GetWidth() OrElse area.Height > _buffer.GetHeight() Then
                    _buffer.Release()
                    _buffer = New FileServices.AlbumArtRenderer(area.Size)
                End If
                If area.Width > 0 AndAlso area.Height > 0 Then
                    _buffer.Render(New FileServices.PaintCallback(
                        Sub(g As Graphics)
                            Try
                                Dim scheme As ColorScheme
                                If _source Is Nothing Then
                                    Using background As New LinearGradientBrush(New Rectangle(0, 0, area.Width, area.Height), _colors.EdgeStyle.BackColor, _colors.EdgeStyle.GradientEndColor, If(_orientation = 1, LinearGradientMode.Horizontal, LinearGradientMode.Vertical))
                                        g.FillRectangle(background, 0, 0, area.Width, area.Height)
                                    End Using
                                Else
                                    Dim backgroundArea As New Rectangle(0, 0, area.Width, area.Height)
                                    ' The source image is offset by the bar's position relative to
                                    ' the owner, so it lines up with the background drawn behind
                                    ' the owner.
                                    _source.DrawBackground(g, backgroundArea, New Point(_sourceOrigin.X + area.X - _owner.AreaBounds.X, _sourceOrigin.Y + area.Y - _owner.AreaBounds.Y))
                                End If

                                If _source Is Nothing OrElse _sourceColor.IsEmpty OrElse isDefaultScheme Then
                                    If _track.Height < 0 Then
                                        Return
                                    End If
                                    ' Arrow buttons are drawn only on non-flat bars whose content
                                    ' actually scrolls.
                                    If Not isFlat AndAlso maximum >= pageSize Then
                                        If _orientation = 1 Then
                                            Dim lowerEdge As Integer = If(Not hasOverlay, area.Height, area.Height - Settings.SkinSettings.ScaledHorizontalScrollBarHeight())
                                            Using arrowBrush As New LinearGradientBrush(New Rectangle(1, 0, area.Width - 2, arrowSize), _colors.FillStyle.BackColor, _colors.FillStyle.GradientEndColor, LinearGradientMode.Horizontal)
                                                g.FillRectangle(arrowBrush, 1, Margin.Top, area.Width - 2, arrowSize - 1)
                                                g.FillRectangle(arrowBrush, 1, lowerEdge - arrowSize + 1, area.Width - 2, arrowSize - 1)
                                                If barWidth > 3 Then
                                                    Using arrowPen As New Pen(_colors.FillStyle.BorderColor), arrowFill As New SolidBrush(_colors.FillStyle.AccentColor)
                                                        g.PixelOffsetMode = PixelOffsetMode.None
                                                        g.SmoothingMode = SmoothingMode.None
                                                        g.DrawRectangle(arrowPen, New Rectangle(1, Margin.Top, area.Width - 3, arrowSize - 2))
                                                        g.DrawRectangle(arrowPen, New Rectangle(1, lowerEdge - arrowSize + 1, area.Width - 3, arrowSize - 2))
                                                        g.SmoothingMode = SmoothingMode.HighQuality
                                                        g.PixelOffsetMode = PixelOffsetMode.HighQuality
                                                        Dim arrowTop As Integer = Margin.Top + (arrowSize - DisplayScale.ScaleTable(8)) \ 2
                                                        Dim arrowLeft As Integer = 1 + (area.Width - DisplayScale.ScaleTable(10)) \ 2
                                                        g.FillPolygon(arrowFill, New PointF() {New PointF(arrowLeft, arrowTop + 7.0F * DisplayScale.ScaleFactor), New PointF(arrowLeft + 4.0F * DisplayScale.ScaleFactor, arrowTop), New PointF(arrowLeft + 5.0F * DisplayScale.ScaleFactor, arrowTop), New PointF(arrowLeft + 9.0F * DisplayScale.ScaleFactor, arrowTop + 7.0F * DisplayScale.ScaleFactor)})
                                                        arrowTop = lowerEdge - arrowSize + 2 + (arrowSize - DisplayScale.ScaleTable(8)) \ 2
                                                        g.FillPolygon(arrowFill, New PointF() {New PointF(arrowLeft, arrowTop), New PointF(arrowLeft + 4.0F * DisplayScale.ScaleFactor, arrowTop + 7.0F * DisplayScale.ScaleFactor), New PointF(arrowLeft + 5.0F * DisplayScale.ScaleFactor, arrowTop + 7.0F * DisplayScale.ScaleFactor), New PointF(arrowLeft + 9.0F * DisplayScale.ScaleFactor, arrowTop)})
                                                    End Using
                                                End If
                                            End Using
                                        Else
                                            Using arrowBrush As New LinearGradientBrush(New Rectangle(0, 1, arrowSize, area.Height - 2), _colors.FillStyle.BackColor, _colors.FillStyle.GradientEndColor, LinearGradientMode.Vertical)
                                                g.FillRectangle(arrowBrush, 0, 1, arrowSize - 1, area.Height - 2)
                                                g.FillRectangle(arrowBrush, area.Width - arrowSize + 1, 1, arrowSize - 1, area.Height - 2)
                                                If Settings.SkinSettings.ScaledHorizontalScrollBarHeight() > 3 Then
                                                    Using arrowPen As New Pen(_colors.FillStyle.BorderColor), arrowFill As New SolidBrush(_colors.FillStyle.AccentColor)
                                                        g.PixelOffsetMode = PixelOffsetMode.None
                                                        g.SmoothingMode = SmoothingMode.None
                                                        g.DrawRectangle(arrowPen, New Rectangle(0, 1, arrowSize - 2, area.Height - 3))
                                                        g.DrawRectangle(arrowPen, New Rectangle(area.Width - arrowSize + 1, 1, arrowSize - 2, area.Height - 3))
                                                        g.SmoothingMode = SmoothingMode.HighQuality
                                                        g.PixelOffsetMode = PixelOffsetMode.HighQuality
                                                        Dim arrowTop As Integer = (area.Height - DisplayScale.ScaleTable(8)) \ 2
                                                        Dim arrowLeft As Integer = (arrowSize - DisplayScale.ScaleTable(8)) \ 2
                                                        g.FillPolygon(arrowFill, New PointF() {New PointF(arrowLeft + 7.0F * DisplayScale.ScaleFactor, arrowTop), New PointF(arrowLeft, arrowTop + 4.0F * DisplayScale.ScaleFactor), New PointF(arrowLeft, arrowTop + 5.0F * DisplayScale.ScaleFactor), New PointF(arrowLeft + 7.0F * DisplayScale.ScaleFactor, arrowTop + 9.0F * DisplayScale.ScaleFactor)})
                                                        arrowLeft = area.Width - arrowSize + 2 + (arrowSize - DisplayScale.ScaleTable(8)) \ 2
                                                        g.FillPolygon(arrowFill, New PointF() {New PointF(arrowLeft, arrowTop), New PointF(arrowLeft + 7.0F * DisplayScale.ScaleFactor, arrowTop + 4.0F * DisplayScale.ScaleFactor), New PointF(arrowLeft + 7.0F * DisplayScale.ScaleFactor, arrowTop + 5.0F * DisplayScale.ScaleFactor), New PointF(arrowLeft, arrowTop + 9.0F * DisplayScale.ScaleFactor)})
                                                    End Using
                                                End If
                                            End Using
                                        End If
                                    End If
                                End If

                                ' The see-through look has only hover and normal colours.
                                ' Otherwise Normal is used while pressed or hovered, or when no
                                ' idle colour exists (or NoIdleColor applies without the reserved
                                ' flag), and Idle is used the rest of the time.
                                If _source IsNot Nothing AndAlso _sourceColor.IsEmpty Then
                                    scheme = If(_hovering, _colors.FrameStyle.Hover, _colors.FrameStyle.Normal)
                                Else
                                    scheme = If(_pressed OrElse Not _pressed AndAlso _hovering OrElse _colors.FrameStyle.Idle.BackColor.IsEmpty OrElse Not Settings.SkinSettings.ReservedFlag AndAlso BarImageRenderer.DisplayConfig.NoIdleColor, _colors.FrameStyle.Normal, _colors.FrameStyle.Idle)
                                End If

                                ' No thumb is drawn when the content fits the page.
                                If maximum >= pageSize Then
                                    ' An extended bar without a background source fills the corner
                                    ' square with the thumb gradient.
                                    If hasOverlay AndAlso _source Is Nothing Then
                                        Using cornerBrush As New LinearGradientBrush(New Rectangle(1, area.Height - Settings.SkinSettings.ScaledHorizontalScrollBarHeight() + 1, barWidth - 2, Settings.SkinSettings.ScaledHorizontalScrollBarHeight() - 2), scheme.BackColor, scheme.GradientEndColor, LinearGradientMode.ForwardDiagonal)
                                            g.FillRectangle(cornerBrush, New Rectangle(1, area.Height - Settings.SkinSettings.ScaledHorizontalScrollBarHeight() + 1, barWidth - 2, Settings.SkinSettings.ScaledHorizontalScrollBarHeight() - 2))
                                        End Using
                                    End If
                                    g.PixelOffsetMode = PixelOffsetMode.Half
                                    g.SmoothingMode = SmoothingMode.HighQuality
                                    If _orientation = 1 Then
                                        If _source Is Nothing OrElse _sourceColor.IsEmpty OrElse isDefaultScheme Then
                                            Using thumbBrush As New LinearGradientBrush(New Rectangle(_thumb.X, _thumb.Y, _thumb.Width, 1), scheme.BackColor, scheme.GradientEndColor, LinearGradientMode.Horizontal)
                                                Dim cap As Integer = If(isFlat, 0, If(_thumb.Width < 8, 1, 2))
                                                Dim body As New Rectangle(_thumb.X, _thumb.Y + cap, _thumb.Width, _thumb.Height - cap * 2)
                                                If isFlat Then
                                                    g.FillRectangle(thumbBrush, body)
                                                    If BarImageRenderer.DisplayConfig.ThumbBorder AndAlso Not scheme.BorderColor.IsEmpty Then
                                                        Using borderPen As New Pen(scheme.BorderColor)
                                                            g.PixelOffsetMode = PixelOffsetMode.None
                                                            g.SmoothingMode = SmoothingMode.None
                                                            g.DrawRectangle(borderPen, _thumb.X, _thumb.Y, _thumb.Width - 1, _thumb.Height - 1)
                                                        End Using
                                                    End If
                                                ElseIf BarImageRenderer.DisplayConfig.SquareThumb Then
                                                    g.FillRectangle(thumbBrush, _thumb)
                                                Else
                                                    ' Rounded ends: circles 3 pixels beyond each end,
                                                    ' clipped to the thumb, with the body drawn over the
                                                    ' middle.
                                                    g.SetClip(_thumb)
                                                    g.FillEllipse(thumbBrush, New Rectangle(_thumb.X, _thumb.Y - 3, _thumb.Width, _thumb.Width))
                                                    g.FillEllipse(thumbBrush, New Rectangle(_thumb.X, _thumb.Y + 3 + _thumb.Height - _thumb.Width, _thumb.Width, _thumb.Width))
                                                    g.ResetClip()
                                                    g.FillRectangle(thumbBrush, body)
                                                End If
                                            End Using
                                        Else
                                            ' With a coloured background source the thumb becomes
                                            ' a thin strip of the state colour, plus small
                                            ' triangles at the arrow positions on non-flat bars.
                                            ' Its width depends on the thumb inset, the reserved
                                            ' flag and the alignment.
                                            Dim marker As Rectangle = _thumb
                                            If Not Settings.SkinSettings.ReservedFlag AndAlso BarImageRenderer.DisplayConfig.ThumbInset < 2 Then
                                                marker.X += DisplayScale.ScaleTable(2)
                                            End If
                                            Using markerBrush As New SolidBrush(_sourceColor)
                                                If Not isFlat Then
                                                    Dim markerLeft As Single = marker.X - 0.5F
                                                    Dim markerTop As Integer = Margin.Top + (arrowSize - DisplayScale.ScaleTable(8)) \ 2
                                                    g.FillPolygon(markerBrush, New PointF() {New PointF(markerLeft, markerTop + DisplayScale.ScaleTable(7)), New PointF(markerLeft + DisplayScale.ScaleTable(4), markerTop), New PointF(markerLeft + DisplayScale.ScaleTable(5), markerTop), New PointF(markerLeft + DisplayScale.ScaleTable(9), markerTop + DisplayScale.ScaleTable(7))})
                                                    markerTop = area.Height - arrowSize + 2 + (arrowSize - DisplayScale.ScaleTable(8)) \ 2
                                                    g.FillPolygon(markerBrush, New PointF() {New PointF(markerLeft, markerTop), New PointF(markerLeft + DisplayScale.ScaleTable(4), markerTop + DisplayScale.ScaleTable(7)), New PointF(markerLeft + DisplayScale.ScaleTable(5), markerTop + DisplayScale.ScaleTable(7)), New PointF(markerLeft + DisplayScale.ScaleTable(9), markerTop)})
                                                End If
                                                If BarImageRenderer.DisplayConfig.ThumbInset = 0 Then
                                                    marker.Width = DisplayScale.ScaleTable(9)
                                                ElseIf Not Settings.SkinSettings.ReservedFlag Then
                                                    Dim shrink As Integer = (BarImageRenderer.DisplayConfig.ThumbInset + 1) \ 2
                                                    If shrink > DisplayScale.ScaleTable(7) Then
                                                        shrink = DisplayScale.ScaleTable(7)
                                                    End If
                                                    marker.X += shrink \ 2
                                                    marker.Width = DisplayScale.ScaleTable(9) - shrink
                                                ElseIf Settings.SkinSettings.ReservedFlag AndAlso _owner._barAlignment = Global.BarAlignment.Left Then
                                                    marker.X += DisplayScale.ScaleTable(5)
                                                    marker.Width = DisplayScale.ScaleTable(3)
                                                End If
                                                g.PixelOffsetMode = PixelOffsetMode.None
                                                g.SmoothingMode = SmoothingMode.None
                                                g.FillRectangle(markerBrush, New Rectangle(marker.X + 1, marker.Y, marker.Width - 2, marker.Height))
                                            End Using
                                        End If
                                    Else
                                        Using thumbBrush As New LinearGradientBrush(New Rectangle(_thumb.X, _thumb.Y, 1, _thumb.Height), scheme.BackColor, scheme.GradientEndColor, LinearGradientMode.Vertical)
                                            Dim cap As Integer = If(isFlat, 0, If(_thumb.Height < 8, 1, 2))
                                            Dim body As New Rectangle(_thumb.X + cap, _thumb.Y, _thumb.Width - cap * 2, _thumb.Height)
                                            If isFlat Then
                                                g.FillRectangle(thumbBrush, body)
                                                If Not scheme.BorderColor.IsEmpty Then
                                                    Using borderPen As New Pen(scheme.BorderColor)
                                                        g.PixelOffsetMode = PixelOffsetMode.None
                                                        g.SmoothingMode = SmoothingMode.None
                                                        g.DrawRectangle(borderPen, _thumb.X, _thumb.Y, _thumb.Width - 1, _thumb.Height - 1)
                                                    End Using
                                                End If
                                            ElseIf BarImageRenderer.DisplayConfig.SquareThumb Then
                                                g.FillRectangle(thumbBrush, _thumb)
                                            Else
                                                g.SetClip(_thumb)
                                                g.FillEllipse(thumbBrush, New RectangleF(_thumb.X - 3, _thumb.Y, _thumb.Height - 0.2F, _thumb.Height - 0.2F))
                                                g.FillEllipse(thumbBrush, New RectangleF(_thumb.X + 3 + _thumb.Width - _thumb.Height, _thumb.Y, _thumb.Height - 0.2F, _thumb.Height - 0.2F))
                                                g.ResetClip()
                                                g.FillRectangle(thumbBrush, body)
                                            End If
                                        End Using
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End Sub))
                End If
            End If
            ' Bounds are set after rendering, so a resize never paints with a stale buffer.
            If area <> Bounds Then
                Bounds = area
            End If
        End Sub

        ''' <summary>
        ''' A press anywhere across the thumb's band counts as pressing it; the re-layout shows the
        ''' pressed colours when an idle colour exists. A left-button press acts at once and then
        ''' starts auto-repeat.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            If New Rectangle(0, _thumb.Top, Width, _thumb.Height).Contains(e.Location) Then
                _pressed = True
                If Not _colors.FrameStyle.Idle.BackColor.IsEmpty Then
                    Layout(Bounds, _pageSize, _maximum, _extended, _position)
                    Invalidate(_thumb)
                End If
            End If
            If (Control.MouseButtons And MouseButtons.Left) = MouseButtons.Left Then
                If _repeatTimer Is Nothing Then
                    _repeatTimer = New System.Windows.Forms.Timer() With {.Interval = 350}
                    AddHandler _repeatTimer.Tick, AddressOf OnRepeatTick
                End If
                HandlePress()
                _repeating = True
                _repeatTimer.Start()
            End If
        End Sub

        ''' <summary>
        ''' Picks the action from where the mouse is. On the vertical bar: the top margin raises
        ''' ArrowClick; above or below the track steps by SmallChange; above or below the thumb
        ''' steps by one page; on the thumb itself only repeat stops, leaving a drag. The horizontal
        ''' bar steps by 1 instead of SmallChange. Moves are clamped: page-down from 85 with maximum
        ''' 99 and page 10 goes to 90, not 95.
        ''' </summary>
        Private Sub HandlePress()
            _lastMouse = PointToClient(MousePosition)
            If _thumb.Contains(_lastMouse) Then
                _dragging = True
                ' Stored so that in DragThumb the new top works out to the old top plus the mouse
                ' movement.
                _dragOffset = _lastMouse.Y - _thumb.Top - _track.Top
            End If
            If _orientation = 1 Then
                If Margin.Top > 0 Then
                    If _lastMouse.Y < Margin.Top Then
                        StopRepeat()
                        RaiseEvent ArrowClick(Me, EventArgs.Empty)
                        Return
                    End If
                End If
                If _lastMouse.Y < _track.Top Then
                    If _position <= _owner.SmallChange Then
                        RequestPosition(0)
                    Else
                        RequestPosition(_position - _owner.SmallChange)
                    End If
                ElseIf _lastMouse.Y >= _track.Bottom Then
                    If _position + _owner.SmallChange > _maximum - _pageSize Then
                        RequestPosition(_maximum + 1 - _pageSize)
                    Else
                        RequestPosition(_position + _owner.SmallChange)
                    End If
                ElseIf _lastMouse.Y < _thumb.Top Then
                    If _position <= _pageSize Then
                        RequestPosition(0)
                    Else
                        RequestPosition(_position - _pageSize)
                    End If
                ElseIf _lastMouse.Y >= _thumb.Bottom Then
                    If _position + _pageSize <= _maximum - _pageSize Then
                        RequestPosition(_position + _pageSize)
                    Else
                        RequestPosition(_maximum + 1 - _pageSize)
                    End If
                Else
                    StopRepeat()
                End If
            Else
                If _lastMouse.X < _track.Left Then
                    If _position <= 1 Then
                        RequestPosition(0)
                    Else
                        RequestPosition(_position - 1)
                    End If
                ElseIf _lastMouse.X >= _track.Right Then
                    If _position + 1 <= _maximum - _pageSize Then
                        RequestPosition(_position + 1)
                    Else
                        RequestPosition(_maximum + 1 - _pageSize)
                    End If
                ElseIf _lastMouse.X < _thumb.Left Then
                    If _position <= _pageSize Then
                        RequestPosition(0)
                    Else
                        RequestPosition(_position - _pageSize)
                    End If
                ElseIf _lastMouse.X >= _thumb.Right Then
                    If _position + _pageSize <= _maximum - _pageSize Then
                        RequestPosition(_position + _pageSize)
                    Else
                        RequestPosition(_maximum + 1 - _pageSize)
                    End If
                Else
                    StopRepeat()
                End If
            End If
        End Sub

        ''' <summary>
        ''' The request is only raised, not applied: _position changes when the owner's ScrollTo
        ''' calls SetThumbOffset.
        ''' </summary>
        Private Sub RequestPosition(ByVal position As Integer)
            If position <> _position Then
                RaiseEvent ThumbScroll(Me, New CellScrollEventArgs(ScrollEventType.ThumbPosition, _position, position, CType(_orientation, ScrollOrientation), PictureSource.None))
            End If
        End Sub

        ''' <summary>
        ''' Mouse-up and loss of capture both end the press, so a lost capture cannot leave repeat
        ''' running.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            EndPress()
        End Sub

        Protected Overrides Sub OnMouseCaptureChanged(ByVal e As EventArgs)
            EndPress()
        End Sub

        Private Sub EndPress()
            StopRepeat()
            If _pressed Then
                _pressed = False
                If Not _colors.FrameStyle.Idle.BackColor.IsEmpty Then
                    Layout(Bounds, _pageSize, _maximum, _extended, _position)
                    Invalidate(_thumb)
                End If
            End If
            _dragging = False
        End Sub

        ''' <summary>
        ''' With no button down only hover is tracked, over the whole bar or over the thumb's band
        ''' across the bar. The re-layout happens only when idle or hover colours exist, because
        ''' otherwise the thumb looks the same.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            If e.Button = MouseButtons.None Then
                Dim hotArea As Rectangle
                If BarImageRenderer.DisplayConfig.HoverWholeBar Then
                    hotArea = ClientRectangle
                Else
                    hotArea = _thumb
                    If _orientation = 1 Then
                        hotArea.X = 0
                        hotArea.Width = Bounds.Width
                    Else
                        hotArea.Y = 0
                        hotArea.Height = Bounds.Height
                    End If
                End If
                Dim hovering As Boolean = hotArea.Contains(e.Location)
                If hovering <> _hovering Then
                    _hovering = hovering
                    If Not _colors.FrameStyle.Idle.BackColor.IsEmpty OrElse Not _colors.FrameStyle.Hover.BackColor.IsEmpty Then
                        Layout(Bounds, _pageSize, _maximum, _extended, _position)
                        Invalidate(_thumb)
                    End If
                End If
            ElseIf (e.Button And MouseButtons.Left) = MouseButtons.Left Then
                DragThumb()
                Update()
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            If _hovering Then
                _hovering = False
                If Not _colors.FrameStyle.Idle.BackColor.IsEmpty OrElse Not _colors.FrameStyle.Hover.BackColor.IsEmpty Then
                    Layout(Bounds, _pageSize, _maximum, _extended, _position)
                    Invalidate(_thumb)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Lets the owner start and end a drag from outside; DragTo only acts while this flag is
        ''' set.
        ''' </summary>
        Public Sub StartDrag()
            _dragging = True
            _lastMouse = PointToClient(MousePosition)
        End Sub

        Public Sub ClearDragFlag()
            _dragging = False
        End Sub

        ''' <summary>
        ''' Turns mouse movement into a thumb position. The new thumb edge is clamped to the track,
        ''' and its share of the free track is scaled to the scroll range. Example: track top 17,
        ''' height 266, thumb 27, new top 137 gives CInt(120/239*90) = 45. _lastMouse moves only
        ''' when the position changes, so tiny moves add up. The thumb's location is returned.
        ''' </summary>
        Public Function DragThumb() As Point
            Dim mouse As Point = PointToClient(MousePosition)
            If _orientation = 1 Then
                If mouse.Y <> _lastMouse.Y AndAlso (mouse.Y >= _thumb.Top AndAlso mouse.Y < _thumb.Bottom OrElse _dragging) AndAlso _thumb.Height < _track.Height Then
                    StopRepeat()
                    Dim newTop As Integer = mouse.Y - _dragOffset - _track.Top
                    ' Only during a drag may the computed top run past the track; it is clamped
                    ' before conversion.
                    If newTop <> _thumb.Top AndAlso (newTop >= _track.Top AndAlso newTop <= _track.Bottom - _thumb.Height OrElse _dragging) Then
                        If newTop < _track.Top Then
                            newTop = _track.Top
                        ElseIf newTop > _track.Bottom - _thumb.Height Then
                            newTop = _track.Bottom - _thumb.Height
                        End If
                        Dim newPosition As Integer = CInt((newTop - _track.Top) / (_track.Height - _thumb.Height) * (_maximum + 1 - _pageSize))
                        If newPosition <> _position Then
                            _lastMouse = mouse
                        End If
                        RequestPosition(newPosition)
                    End If
                End If
            ElseIf mouse.X <> _lastMouse.X Then
                If mouse.X >= _thumb.Left AndAlso mouse.X < _thumb.Right OrElse _dragging Then
                    If _thumb.Width < _track.Width Then
                        StopRepeat()
                        Dim newLeft As Integer = _thumb.Left + (mouse.X - _lastMouse.X)
                        If newLeft <> _thumb.Left Then
                            ' The horizontal bar starts a drag as soon as the thumb moves within
                            ' the track, even without a press on the thumb.
                            If newLeft >= _track.Left AndAlso newLeft <= _track.Right - _thumb.Width OrElse _dragging Then
                                _dragging = True
                                If newLeft < _track.Left Then
                                    newLeft = _track.Left
                                ElseIf newLeft > _track.Right - _thumb.Width Then
                                    newLeft = _track.Right - _thumb.Width
                                End If
                                Dim newPosition As Integer = CInt((newLeft - _track.Left) / (_track.Width - _thumb.Width) * (_maximum + 1 - _pageSize))
                                If newPosition <> _position Then
                                    _lastMouse = mouse
                                End If
                                RequestPosition(newPosition)
                            End If
                        End If
                    End If
                End If
            End If
            Return _thumb.Location
        End Function

        ''' <summary>
        ''' Each tick repeats the press action for the current mouse spot; after the first tick the
        ''' interval drops to 50 ms.
        ''' </summary>
        Private Sub OnRepeatTick(ByVal sender As Object, ByVal e As EventArgs)
            If _repeating Then
                HandlePress()
                _repeatTimer.Interval = 50
            End If
        End Sub

        Private Sub StopRepeat()
            _repeating = False
            If _repeatTimer IsNot Nothing Then
                _repeatTimer.Stop()
                _repeatTimer.Interval = 350
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Field order follows the native SCROLLINFO layout, and Size must be set to the structure size
    ''' before each call.
    ''' </summary>
    Private Structure NativeScrollInfo
        Public Size As Integer
        Public Mask As Integer
        Public Min As Integer
        Public Max As Integer
        Public Page As Integer
        Public Position As Integer
        Public TrackPosition As Integer
    End Structure

    ''' <summary>
    ''' Shared by Scrolled and ThumbScroll; both are raised with CellScrollEventArgs.
    ''' </summary>
    Public Delegate Sub ScrollHandler(ByVal sender As Object, ByVal e As CellScrollEventArgs)

End Class
