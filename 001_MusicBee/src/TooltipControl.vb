' Provides a base control that shows a single shared tooltip after the pointer rests on it, turns
' a press-and-move into a drag request, and colours itself from a theme set keyed by its current
' state. Mouse moves drive everything: a lazily created timer restarts whenever the pointer leaves
' a small hover rectangle, and when it fires the control shows its tooltip text and calls its
' registered click handlers. The enabled state is resolved by walking up the parent chain, and the
' IPanelHost members map size, bounds and visibility onto the ordinary control properties. A
' settings dialog in the same file keeps three parallel slots of skin, start time and background
' image, links their enabled states to a light/dark checkbox, and writes them into the skin
' settings on OK.
Imports System.ComponentModel

Partial Friend Class TooltipControl
    Inherits Control
    Implements IPanelHost

#Region "Private Fields"
    ''' <summary>
    ''' Multicast delegate built by AddClickHandler and RemoveClickHandler; in this class it is
    ''' invoked only from OnHover, once the hover timer fires.
    ''' </summary>
    Private _clickHandlers As MouseEventHandler
    ''' <summary>
    ''' Multicast delegate invoked by OnDragRequested, and only while AllowDrop is True.
    ''' </summary>
    Private _dragHandlers As MouseEventHandler
    Private ReadOnly _category As Integer
    'colour data
    Public _accentColor As Color
    ''' <summary>
    ''' Indexed by the current ArtworkRenderer state in ApplyStateColors; ApplyTheme overwrites only
    ''' its Normal and Hovered entries.
    ''' </summary>
    Public _themeSet As ColorSchemeSet
    ''' <summary>
    ''' A zero value means OnMouseMove never creates a hover timer; setting TooltipText installs a
    ''' default when this is still zero.
    ''' </summary>
    Public _hoverDelay As Duration
    ''' <summary>
    ''' Used by ShowTooltip whenever the duration passed in has zero milliseconds.
    ''' </summary>
    Public _defaultDuration As Duration
    Public _layoutAnchor As LayoutAnchor
    Public _innerPadding As Padding
    Protected _origin As FileServices.Anchor
    Protected _originPoint As Point
    Protected _stateColor As Color
    Protected _stateIndex As Integer
    ''' <summary>
    ''' Both SetBounds and OnLayout read and update this field.
    ''' </summary>
    Private _lastLocation As Point 'remember the last location of the control, to avoid raising layout events if it hasn't changed
    ''' <summary>
    ''' Last size returned by GetLayoutSize that OnLayout saw, so OnPreferredSizeChanged runs only
    ''' when that size actually differs.
    ''' </summary>
    Protected _lastPreferredSize As Size
    Protected _currentState As ArtworkRenderer
    ''' <summary>
    ''' When False, ResolveEnabled returns False without looking at the parent, so the control
    ''' resolves as disabled.
    ''' </summary>
    Protected _inheritsEnabled As Boolean = True
    'hover related
    Private _hoverPoint As Point
    ''' <summary>
    ''' Created on the first qualifying mouse move, reused after that, and unhooked and disposed in
    ''' Dispose.
    ''' </summary>
    Private _hoverTimer As Timer
    Protected _suppressBaseEvents As Boolean 'allow implementing class to suppress mouse events
    ''' <summary>
    ''' Int32.MinValue in X marks "no press pending"; it is set on mouse down and cleared on enter,
    ''' leave, up and after a drag request.
    ''' </summary>
    Protected _pressPoint As Point
    ''' <summary>
    ''' Set by MarkSuppressed, directly or through MarkSuppressedTree.
    ''' </summary>
    Protected _isSuppressed As Boolean
    ''' <summary>
    ''' True only while this instance has shown the shared tooltip, so HideTooltip does not hide a
    ''' tooltip that another control showed.
    ''' </summary>
    Protected _tooltipVisible As Boolean
    ''' <summary>
    ''' Client-coordinate pointer position at the moment the tooltip was shown; moving beyond the
    ''' system hover size from here hides it.
    ''' </summary>
    Protected _tooltipAnchor As Point
    Protected _hotFlag As Boolean
    Private _tooltipText As String
    Protected Shared ReadOnly SharedToolTip As ToolTip = New ToolTip() ' A shared tooltip control used for all these controls
    'other
    Protected Shared ReadOnly MixedLabel As String = Localiser.GetText("Tag.msg.Mixed", "Mixed") 'shows when multiple tracks selected and values differ
    Private _isInitialized As Boolean
    Private _isLocked As Boolean
    Private _baseSize As Size
    Private _keepEnabled As Boolean = True

#End Region

    ''' <summary>
    ''' A shared constructor runs once for the type, so the popup handler is attached once and every
    ''' control's tooltip goes through OnTooltipPopup.
    ''' </summary>
    Shared Sub New()
        AddHandler SharedToolTip.Popup, AddressOf OnTooltipPopup
    End Sub

#Region "Handlers"
    ''' <summary>
    ''' Combine with a Nothing list returns the handler itself; adding the same handler twice makes
    ''' it run twice.
    ''' </summary>
    Public Sub AddClickHandler(handler As MouseEventHandler)
        _clickHandlers = CType([Delegate].Combine(_clickHandlers, handler), MouseEventHandler)
    End Sub

    ''' <summary>
    ''' Delegate.Remove drops the last matching entry, leaves the list unchanged when there is none,
    ''' and gives Nothing once the last handler is removed, which OnHover checks for.
    ''' </summary>
    Public Sub RemoveClickHandler(handler As MouseEventHandler)
        _clickHandlers = CType([Delegate].Remove(_clickHandlers, handler), MouseEventHandler)
    End Sub

    Public Sub AddDragHandler(handler As MouseEventHandler)
        _dragHandlers = CType([Delegate].Combine(_dragHandlers, handler), MouseEventHandler)
    End Sub

    Public Sub RemoveDragHandler(handler As MouseEventHandler)
        _dragHandlers = CType([Delegate].Remove(_dragHandlers, handler), MouseEventHandler)
    End Sub

#End Region

#Region "Dispose"
    ''' <summary>
    ''' MyBase.Dispose() disposes the whole control, which goes through the Dispose(Boolean)
    ''' override below.
    ''' </summary>
    Private Sub IPanelHost_DisposeItemImages() Implements IPanelHost.DisposeItemImages
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' The timer is unhooked before it is disposed so a pending tick cannot reach OnHoverTimerTick,
    ''' and the tooltip is hidden because the shared ToolTip outlives this control.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If _hoverTimer IsNot Nothing Then
            RemoveHandler _hoverTimer.Tick, AddressOf OnHoverTimerTick
            _hoverTimer.Dispose()
            _hoverTimer = Nothing
        End If
        HideTooltip()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Any exception from Hide is swallowed so disposal and mouse handling continue, and the flag
    ''' is cleared whether Hide succeeded or not.
    ''' </summary>
    Private Sub HideTooltip()
        If _tooltipVisible Then
            Try
                SharedToolTip.Hide(Me)
            Catch ex As Exception
            End Try
            _tooltipVisible = False
        End If
    End Sub

#End Region

#Region "Item Information"
    Public Function GetCategory() As Integer Implements IPanelHost.GetCategory
        Return _category
    End Function

    ''' <summary>
    ''' Neutral base answers: no item accepted, no label, no menu items (Nothing rather than an
    ''' empty list) and rank 0.
    ''' </summary>
    Protected Overridable Function AcceptsItem(alignment As BarAlignment) As Boolean
        Return False
    End Function

    Public Function GetIsInitialized() As Boolean Implements IPanelHost.GetIsInitialized
        Return _isInitialized
    End Function

    Public Sub SetIsInitialized(value As Boolean) Implements IPanelHost.SetIsInitialized
        _isInitialized = value
    End Sub

    Protected Overridable Function GetItemLabel(alignment As BarAlignment, Optional shortForm As Boolean = False) As String
        Return Nothing
    End Function

    Protected Overridable Function BuildMenuItems(alignment As BarAlignment, context As MenuContext, includeAll As Boolean) As List(Of ToolStripItem)
        Return Nothing
    End Function

    Protected Overridable Function GetItemRank(alignment As BarAlignment) As Integer
        Return 0
    End Function

#End Region

#Region "Appearance"
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property BackColor As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property ForeColor As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(value As Color)
            MyBase.ForeColor = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property State As ArtworkRenderer
        Get
            Return _currentState
        End Get
        Set(value As ArtworkRenderer)
            ' Assigning the current value does nothing; a real change recolours through
            ' ApplyStateColors before invalidating, so the repaint uses the new colours.
            If value <> _currentState Then
                _currentState = value
                ApplyStateColors()
                Invalidate()
            End If
        End Set
    End Property

    <DefaultValue(False)>
    Public Property IsLocked As Boolean
        Get
            Return _isLocked
        End Get
        Set(value As Boolean)
            _isLocked = value
        End Set
    End Property

    ''' <summary>
    ''' The base returns the default value of ItemDrawMode.
    ''' </summary>
    Protected Overridable Function CreateLayoutInfo() As ItemDrawMode
        Dim info As ItemDrawMode = Nothing
        Return info
    End Function

#End Region

#Region "Placement and Sizes"
    Public Function GetMaximumSize() As Size Implements IPanelHost.GetMaximumSize
        Return MyBase.MaximumSize
    End Function

    Public Sub SetMaximumSize(value As Size) Implements IPanelHost.SetMaximumSize
        MyBase.MaximumSize = value
    End Sub

    Public Function GetBaseSize() As Size Implements IPanelHost.GetBaseSize
        Return _baseSize
    End Function

    Public Sub SetBaseSize(value As Size) Implements IPanelHost.SetBaseSize
        _baseSize = value
    End Sub

    ''' <summary>
    ''' Overloads keeps Control.GetPreferredSize(Size) available; this parameterless form returns
    ''' Dimensions, which is the current Size unless overridden.
    ''' </summary>
    Public Overridable Overloads Function GetPreferredSize() As Size Implements IPanelHost.GetPreferredSize
        Return Dimensions
    End Function

    Public Overridable Sub SetPreferredSize(value As Size) Implements IPanelHost.SetPreferredSize
        Dimensions = value
    End Sub

    Public Overridable Function GetBounds() As Rectangle Implements IPanelHost.GetBounds
        Return Bounds
    End Function

    ''' <summary>
    ''' Equal bounds are ignored. Example: going from (0,0,50,20) to (0,0,60,20) only resizes and
    ''' raises no OnPositionChanged; going on to (10,0,60,20) calls OnPositionChanged and then
    ''' records (10,0) in _lastLocation.
    ''' </summary>
    Public Overridable Overloads Sub SetBounds(newBounds As Rectangle) Implements IPanelHost.SetBounds
        If newBounds <> Me.Bounds Then
            Me.Bounds = newBounds
            If newBounds.Location <> _lastLocation Then
                OnPositionChanged()
                _lastLocation = newBounds.Location
            End If
        End If
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overridable Property Position As Point
        Get
            Return Location
        End Get
        Set(value As Point)
            Location = value
        End Set
    End Property

    ''' <summary>
    ''' Position and Dimensions are overridable wrappers over Location and Size; GetPreferredSize,
    ''' SetPreferredSize, OnLayout and GetOffsetFrom go through them, so overriding these changes
    ''' those results.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overridable Property Dimensions As Size
        Get
            Return Size
        End Get
        Set(value As Size)
            Size = value
        End Set
    End Property

    ''' <summary>
    ''' OnLayout compares this against _lastPreferredSize to decide whether to raise
    ''' OnPreferredSizeChanged.
    ''' </summary>
    Protected Overridable Function GetLayoutSize() As Size
        Return Size
    End Function

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overridable Property TopEdge As Integer
        Get
            Return Top
        End Get
        Set(value As Integer)
            Top = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overridable ReadOnly Property BottomEdge As Integer
        Get
            Return Bottom
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overridable Property LeftEdge As Integer
        Get
            Return Left
        End Get
        Set(value As Integer)
            Left = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overridable ReadOnly Property RightEdge As Integer
        Get
            Return Right
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overridable Property ItemWidth As Integer
        Get
            Return Width
        End Get
        Set(value As Integer)
            Width = value
        End Set
    End Property

    Public Overridable Function GetHeightValue() As Integer
        Return Height
    End Function

    Public Overridable Sub SetHeightValue(value As Integer)
        Height = value
    End Sub

    ''' <summary>
    ''' Shrinks the client bounds by the padding on each side. Example: client (0,0,100,40) with
    ''' padding left 4, right 6, top 2, bottom 3 gives (4,2,90,35); padding larger than the client
    ''' area yields a negative width or height.
    ''' </summary>
    Protected Overridable Function GetInnerBounds(pad As Padding) As Rectangle
        Dim inner As Rectangle = GetClientBounds()
        inner.X += pad.Left
        inner.Width -= pad.Horizontal
        inner.Y += pad.Top
        inner.Height -= pad.Vertical
        Return inner
    End Function

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the flag and does not recolour; SetEnabledState clears it.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overridable Property IsHot As Boolean
        Get
            Return _hotFlag
        End Get
        Set(value As Boolean)
            _hotFlag = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property Font As Font
        Get
            Return MyBase.Font
        End Get
        Set(value As Font)
            MyBase.Font = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property Cursor As Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(value As Cursor)
            MyBase.Cursor = value
        End Set
    End Property

    ''' <summary>
    ''' ResolveEnabled and SetEnabledState read and write Enabled through this property, so an
    ''' override changes how the enabled state is resolved.
    ''' </summary>
    <DefaultValue(True)>
    Public Overridable Property EnabledFlag As Boolean
        Get
            Return Enabled
        End Get
        Set(value As Boolean)
            Enabled = value
        End Set
    End Property

    <DefaultValue(True)>
    Public Overridable Property KeepEnabled As Boolean
        Get
            Return _keepEnabled
        End Get
        Set(value As Boolean)
            _keepEnabled = value
        End Set
    End Property

#End Region

#Region "Showing"
    Public Overridable Sub FocusControl()
        Focus()
    End Sub

    Public Overridable Sub MarkSuppressed()
        _isSuppressed = True
    End Sub

    ''' <summary>
    ''' Marks every TooltipControl below the target, but not the target itself.
    ''' </summary>
    Public Shared Sub MarkSuppressedTree(target As Control)
        MarkSuppressedCollection(target.Controls)
    End Sub

    ''' <summary>
    ''' The children are copied into an array before the loop; for each child its descendants are
    ''' marked before the child itself. An empty collection gives a zero-length array, and the loop
    ''' does nothing.
    ''' </summary>
    Protected Shared Sub MarkSuppressedCollection(collection As ControlCollection)
        Dim items(collection.Count - 1) As Control
        collection.CopyTo(items, 0)
        For i As Integer = 0 To items.Length - 1
            Dim item As Control = items(i)
            MarkSuppressedCollection(item.Controls)
            Dim tooltipItem = TryCast(item, TooltipControl)
            If tooltipItem IsNot Nothing Then
                tooltipItem.MarkSuppressed()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Empty hooks in the base class; calling them on a plain instance has no effect.
    ''' </summary>
    Public Overridable Sub RefreshDisplay()
    End Sub

    Public Overridable Sub ApplyState(Optional force As Boolean = False) Implements IPanelHost.ApplyState
    End Sub

    Public Overridable Sub PrepareContent()
    End Sub

    Public Overridable Sub BringForward()
        BringToFront()
    End Sub

    Public Overridable Sub RefreshContent() Implements IPanelHost.RefreshContent
    End Sub

    Public Overridable Sub Reset() Implements IPanelHost.Reset
    End Sub

    ''' <summary>
    ''' The IPanelHost "enabled" pair maps to Visible, not to Enabled.
    ''' </summary>
    Public Overridable Function GetEnabled() As Boolean Implements IPanelHost.GetEnabled
        Return Visible
    End Function

    Public Overridable Sub SetEnabled(value As Boolean) Implements IPanelHost.SetEnabled
        Visible = value
    End Sub

#End Region

#Region "Collection"

    ''' <summary>
    ''' Returns a snapshot; controls added or removed later are not reflected in the array.
    ''' </summary>
    Public Function GetChildControls() As Control()
        Dim res(Me.Controls.Count - 1) As Control
        Me.Controls.CopyTo(res, 0)
        Return res
    End Function

    ''' <summary>
    ''' Implementing class may add children
    ''' </summary>
    Public Overridable Sub AttachTo(control As Control)
        ' The Contains check stops the control being added twice to the same parent.
        If (Not control.Controls.Contains(Me)) Then control.Controls.Add(Me)
    End Sub

    ''' <summary>
    ''' Implementing class may remove this control
    ''' </summary>
    Public Overridable Sub DetachFromParent()
        If Me.Parent IsNot Nothing Then Me.Parent.Controls.Remove(Me)
    End Sub

#End Region

#Region "State"
#Region "State Definitions + Defaults + Helpers"

    ''' <summary>
    ''' Force a state change even if nothing else has changed - should probably be run after an Add before Show
    ''' </summary>
    Public Sub RaiseEnabledChanged()
        ' Calls OnEnabledChanged directly without changing Enabled, so the state and colours are
        ' recomputed from ResolveEnabled.
        Me.OnEnabledChanged(EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Implementing class can call this in other contexts
    ''' </summary>
    Public Sub SetEnabledState(enabled As Boolean)
        ' Assigning EnabledFlag may itself raise EnabledChanged; the state is then forced from the
        ' argument rather than from ResolveEnabled, and colours are reapplied even if Enabled did
        ' not change, so a disabled parent does not make this control Disabled here.
        Me.EnabledFlag = enabled
        Me._hotFlag = False
        Me._currentState = If(enabled, ArtworkRenderer.Normal, ArtworkRenderer.Disabled)
        Me.ApplyStateColors()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        Dim ui_enabled = Me.ResolveEnabled()
        ' The state changes only when the resolved value disagrees with "state is not Disabled".
        ' Example: Hovered while resolved enabled stays Hovered; Disabled while resolved enabled
        ' becomes Normal; Hovered while resolved disabled becomes Disabled.
        If ui_enabled <> (Me._currentState <> ArtworkRenderer.Disabled) Then
            If ui_enabled Then Me._currentState = ArtworkRenderer.Normal Else Me._currentState = ArtworkRenderer.Disabled
            Me.ApplyStateColors()
        End If
        MyBase.OnEnabledChanged(e)
    End Sub

    ''' <summary>
    ''' Implementing class MAY define this
    ''' </summary>
    Protected Overridable Function ResolveEnabled() As Boolean
        ' If the own flag and _inheritsEnabled are both set, the result comes from a
        ' TooltipControl parent recursively, from a FocusTabPage parent's Enabled, from any other
        ' parent's Enabled, or is True with no parent. Example: an enabled control inside a
        ' TooltipControl whose EnabledFlag is False resolves to False.
        Dim result As Boolean
        If Me.EnabledFlag AndAlso _inheritsEnabled Then
            Dim parentControl = TryCast(Me.Parent, TooltipControl)
            If parentControl IsNot Nothing Then
                result = parentControl.ResolveEnabled()
            Else
                Dim parentPage = TryCast(Me.Parent, FocusTabPage)
                If parentPage IsNot Nothing Then
                    result = parentPage.Enabled
                Else
                    result = Me.Parent Is Nothing OrElse Me.Parent.Enabled
                End If
            End If
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Implementing class SHOULD define this to respond to extended states
    ''' </summary>
    Protected Overridable Sub ApplyStateColors()
        ' The foreground is taken from the scheme's AccentColor, not from a separate fore colour.
        Dim scheme As ColorScheme = Me._themeSet(Me._currentState)
        Me.BackColor = scheme.BackColor
        Me.ForeColor = scheme.AccentColor
    End Sub

#End Region

#Region "State Setters"

    ''' <summary>
    ''' Only stores the anchor and the point; nothing is recalculated here.
    ''' </summary>
    Public Sub SetOrigin(anchor As FileServices.Anchor, relative_coordinates As Point)
        Me._origin = anchor
        Me._originPoint = relative_coordinates
    End Sub

#End Region

#End Region

#Region "ToolTip"

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property TooltipText As String
        Get
            Return _tooltipText
        End Get
        Set(value As String)
            _tooltipText = value
            ' Non-Nothing text with a zero delay installs a default hover delay so OnMouseMove
            ' will start the timer; an existing timer keeps the interval it was created with.
            If (value IsNot Nothing AndAlso Me._hoverDelay.Milliseconds = 0) Then Me._hoverDelay = CType(500, Duration)
        End Set
    End Property

    ''' <summary>
    ''' Explicit method to show a tooltip
    ''' </summary>
    ''' <param name="duration">If duration.Milliseconds is zero, the default tooltip display duration is used</param>
    Public Overridable Sub ShowTooltip(text As String, duration As Duration)
        Try
            ' The anchor is the pointer's client position, the tooltip is placed a scaled 18
            ' pixels below it, and a zero-millisecond duration falls back to _defaultDuration.
            _tooltipVisible = True
            _tooltipAnchor = PointToClient(Control.MousePosition)
            Dim loc As Point = _tooltipAnchor
            loc.Y += DisplayScale.ScaleVertical(18)
            SharedToolTip.Show(text, Me, loc, If(duration.Milliseconds = 0, Me._defaultDuration.Milliseconds, duration.Milliseconds))
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub OnTooltipPopup(sender As Object, e As PopupEventArgs)
        Dim tipSize As Size = e.ToolTipSize
        ' Only an oversized tooltip is remeasured: one wider than a scaled 600 or taller than six
        ' message-box-font lines plus a scaled 5. The text is then word-wrapped with an ellipsis
        ' inside 600 by six lines, and the scaled 5 is added back to the height.
        If (tipSize.Width > DisplayScale.ScaleValue(600) OrElse e.ToolTipSize.Height > SystemFonts.MessageBoxFont.Height * 6 + DisplayScale.ScaleTable(5)) Then
            Using g = e.AssociatedControl.CreateGraphics()
                tipSize = TextRenderHelper.MeasureText(g, SharedToolTip.GetToolTip(e.AssociatedControl), SystemFonts.MessageBoxFont,
                   New Size(DisplayScale.ScaleValue(600), SystemFonts.MessageBoxFont.Height * 6), TextFlags.WordBreak, TextTrimming.EllipsisCharacter)
            End Using
            tipSize.Height += DisplayScale.ScaleTable(5)
            e.ToolTipSize = tipSize
        End If
    End Sub

#End Region

#Region "Keyboard Event Processing"
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' The base handler runs first. AndAlso binds tighter than OrElse, so the Apps key always
        ' opens the menu, while Shift+F10 opens it only when KeyBindings has no command for it.
        MyBase.OnKeyDown(e)
        If (e.KeyCode = Keys.Apps OrElse (e.KeyData = (Keys.F10 Or Keys.Shift)) AndAlso KeyBindings.GetCommand(e.KeyData) = 0) Then
            ShowContextMenu()
            e.SuppressKeyPress = True
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Called on PopupMenu invocation
    ''' </summary>
    Protected Overridable Sub ShowContextMenu()
        ' Sends a synthesized right-button click at a scaled (5,5) client point, so a
        ' keyboard-opened menu goes through the same OnMouseClick path as a real right click.
        OnMouseClick(New MouseEventArgs(MouseButtons.Right, 0, DisplayScale.ScaleTable(5), DisplayScale.ScaleTable(5), 0))
    End Sub

#End Region

#Region "Mouse Event Processing"

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        If Not _suppressBaseEvents Then MyBase.OnMouseEnter(e) ' Raises the MouseEnter event
        ' Clears any press so that a drag cannot start from a button pressed outside the control.
        _pressPoint = New Point(Int32.MinValue, Int32.MinValue)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        ' With the left button held and a press recorded, moving beyond
        ' SystemInformation.MouseHoverSize requests a drag at the press point, then clears it so a
        ' press raises one request. Example: with a hover size of 4 by 4, a press at (10,10) and a
        ' move to (15,10) exceed 4 in X and raise a drag at (10,10).
        If e.Button = MouseButtons.Left AndAlso _pressPoint.X <> Int32.MinValue Then
            If Math.Abs(e.X - _pressPoint.X) > SystemInformation.MouseHoverSize.Width OrElse Math.Abs(e.Y - _pressPoint.Y) > SystemInformation.MouseHoverSize.Height Then
                OnDragRequested(New MouseEventArgs(MouseButtons.Left, e.Clicks, _pressPoint.X, _pressPoint.Y, e.Delta))
                _pressPoint = New Point(Int32.MinValue, Int32.MinValue)
            End If
        End If

        ' The timer is restarted only when the pointer leaves the hover rectangle around the
        ' stored point, so small jitter does not delay it and the tick arrives only after the
        ' pointer rests for the delay.
        If _hoverDelay.Milliseconds > 0 Then
            If _hoverTimer Is Nothing Then
                'See if we need to start tooltip timer that initiates popup after the hover delay
                _hoverTimer = New Timer() With {.Interval = CInt(_hoverDelay)}
                AddHandler _hoverTimer.Tick, AddressOf OnHoverTimerTick
                _hoverPoint = e.Location ' Store the position of the mouse
                _hoverTimer.Start()
            Else
                If Math.Abs(e.X - _hoverPoint.X) > SystemInformation.MouseHoverSize.Width OrElse Math.Abs(e.Y - _hoverPoint.Y) > SystemInformation.MouseHoverSize.Height Then
                    _hoverTimer.Stop()
                    _hoverPoint = e.Location ' Store the position of the mouse
                    _hoverTimer.Start() ' Restart the timer
                End If
            End If
        End If

        If _tooltipVisible Then
            If Math.Abs(e.X - _tooltipAnchor.X) > SystemInformation.MouseHoverSize.Width OrElse Math.Abs(e.Y - _tooltipAnchor.Y) > SystemInformation.MouseHoverSize.Height Then
                HideTooltip()
            End If
        End If

        ' The base MouseMove event is raised last, after drag, hover and tooltip handling, and
        ' only when base events are not suppressed.
        If Not _suppressBaseEvents Then MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        ' Leaving stops a pending hover, hides the tooltip and forgets any press.
        If _hoverTimer IsNot Nothing Then _hoverTimer.Stop()
        HideTooltip()
        _pressPoint = New Point(Int32.MinValue, Int32.MinValue)
        If Not _suppressBaseEvents Then MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' Stopping the timer and hiding the tooltip keeps a press from being followed by a hover
        ' popup.
        _pressPoint = e.Location
        If _hoverTimer IsNot Nothing Then _hoverTimer.Stop()
        HideTooltip()
        If Not _suppressBaseEvents Then MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        _pressPoint = New Point(Int32.MinValue, Int32.MinValue)
        If Not _suppressBaseEvents Then MyBase.OnMouseUp(e)
    End Sub

#End Region

#Region "Layout"

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        ' Placement is recomputed when the control gains a parent; removal from a parent does not
        ' notify.
        If Parent IsNot Nothing Then
            OnPositionChanged()
        End If
        MyBase.OnParentChanged(e)
    End Sub

    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        ' The base layout runs first. Here _lastLocation is updated before OnPositionChanged,
        ' whereas SetBounds updates it afterwards.
        MyBase.OnLayout(e)
        If Position <> _lastLocation Then
            _lastLocation = Position
            OnPositionChanged()
        End If
        If GetLayoutSize() <> _lastPreferredSize Then
            OnPreferredSizeChanged()
            _lastPreferredSize = GetLayoutSize()
        End If
    End Sub

    Public Sub RefreshBounds()
        ' Forces OnPositionChanged without touching _lastLocation.
        OnPositionChanged()
    End Sub

    Protected Overridable Sub OnPositionChanged()
    End Sub

    Protected Overridable Sub OnPreferredSizeChanged()
    End Sub

    ''' <summary>
    ''' Example: under a parent at (20,30), Position (5,6) gives (25,36); under an OverlayForm at
    ''' (120,80) with hostForm at (100,50) it gives (20,36), because Position.X is not added in that
    ''' case. Only one parent level is added.
    ''' </summary>
    Protected Function GetOffsetFrom(hostForm As FormBase) As Point
        Dim offset As Point
        If TypeOf Parent Is OverlayForm Then
            offset = New Point(Parent.Left - hostForm.Left, Parent.Top - hostForm.Top + Position.Y)
        ElseIf Parent Is Nothing OrElse Parent Is hostForm Then
            offset = Position
        Else
            offset = New Point(Parent.Left + Position.X, Parent.Top + Position.Y)
        End If
        Return offset
    End Function

#End Region

#Region "Hover and Drag"

    Private Sub OnHoverTimerTick(sender As Object, e As EventArgs)
        ' The timer is stopped first, so each start gives one tick. OnHover runs only if the
        ' control is not disposed, no mouse button is down and the pointer is still within the
        ' hover size of the stored point.
        _hoverTimer.Stop()
        If Not IsDisposed Then
            Dim mousePoint As Point = PointToClient(Control.MousePosition)
            If Control.MouseButtons = MouseButtons.None Then
                If Math.Abs(mousePoint.X - _hoverPoint.X) <= SystemInformation.MouseHoverSize.Width Then
                    If Math.Abs(mousePoint.Y - _hoverPoint.Y) <= SystemInformation.MouseHoverSize.Height Then
                        OnHover(New MouseEventArgs(Control.MouseButtons, 0, _hoverPoint.X, _hoverPoint.Y, 0))
                    End If
                End If
            End If
        End If
    End Sub

    Protected Overridable Sub OnHover(e As MouseEventArgs)
        ' Passes Nothing as the duration, then calls the click handlers with the stored hover
        ' point rather than the current pointer position.
        If TooltipText IsNot Nothing Then
            ShowTooltip(TooltipText, Nothing)
        End If
        If _clickHandlers IsNot Nothing Then _clickHandlers.Invoke(Me, e)
    End Sub

    Protected Overridable Sub OnDragRequested(e As MouseEventArgs)
        ' Drag requests are dropped unless AllowDrop is set.
        If Me.AllowDrop Then
            If _dragHandlers IsNot Nothing Then _dragHandlers.Invoke(Me, e)
        End If
    End Sub

#End Region

#Region "Cursor and Theme"

    ''' <summary>
    ''' Sets the cursor on the target and on its direct TooltipControl children only; deeper
    ''' descendants are not visited.
    ''' </summary>
    Public Shared Sub SetCursorRecursive(target As Control, newCursor As Cursor)
        target.Cursor = newCursor
        For Each childctl As Control In target.Controls
            Dim tooltipChild = TryCast(childctl, TooltipControl)
            If tooltipChild IsNot Nothing Then tooltipChild.Cursor = newCursor
        Next
    End Sub

    Public Sub ApplyTheme(scheme As ColorScheme)
        ' The listed control types keep their own schemes. Other controls replace only Normal and
        ' Hovered, apply the scheme to their children, and do not call ApplyStateColors, so the
        ' colours show after the next state change.
        If Not TypeOf Me Is ComboBoxControl AndAlso Not TypeOf Me Is TextBoxControl AndAlso Not TypeOf Me Is AttachedButton AndAlso Not TypeOf Me Is MessageButton Then
            _themeSet.Normal = scheme
            _themeSet.Hovered = scheme
            For Each child As TooltipControl In Controls
                child.ApplyTheme(scheme)
            Next
        End If
    End Sub

#End Region

End Class

Friend NotInheritable Class BackgroundSettingsForm
    Inherits DialogFormBase

    ''' <summary>
    ''' Decides whether OK closes the dialog or restarts the application.
    ''' </summary>
    Private ReadOnly _restartOnSave As Boolean
    ''' <summary>
    ''' The three arrays below are parallel and indexed 0 to 2, one entry per skin slot.
    ''' </summary>
    Private ReadOnly _lightDarkCheckBox As CheckBoxControl2
    Private ReadOnly _timeLabels As TextLabel()
    Private ReadOnly _skinCombos As ComboBoxControl()
    Private ReadOnly _timeCombos As ComboBoxControl()
    Private ReadOnly _backgroundCheckBoxes As CheckBoxControl2()
    Private ReadOnly _backgroundFileBoxes As AttachedButton()

#Region "Initialisation"

#Region "Init Background"

    Private Sub OnBackgroundCheckChanged(sender As Object, e As EventArgs)
        ' The checkbox Tag holds its slot index.
        Dim toggle = CType(sender, CheckBoxControl2)
        Dim Index = CInt(toggle.Tag)
        _backgroundFileBoxes(Index).EnabledFlag = toggle.Checked
        ' Checking a slot whose file box is empty first tries a background matching the selected
        ' skin's folder; with no skin selected or no match, it opens the browse dialog.
        If toggle.Checked AndAlso CType(_backgroundFileBoxes(Index), TextLabel).Text.Length = 0 Then
            Dim filename = If(_skinCombos(Index).SelectedIndex = -1, FilePath2.Empty, Settings.SkinSettings.FindMatchingSkin(Settings.SkinSettings.ResolveSkinFolder(CType(_skinCombos(Index).SelectedItem, ChoiceItem).skinName)))
            If (Not filename.IsEmpty()) Then
                CType(_backgroundFileBoxes(Index), TextLabel).Text = filename.ToString()
            Else
                OnBrowseBackground(_backgroundFileBoxes(Index), e)
            End If
        End If
    End Sub

    Private Sub OnBrowseBackground(sender As Object, e As EventArgs)
        ' The sender is either a HoverButton inside the AttachedButton, in which case its parent
        ' is used, or the AttachedButton itself when called from OnBackgroundCheckChanged.
        Dim button = TryCast(sender, HoverButton)
        Dim textbox = CType(If(button Is Nothing, sender, button.Parent), AttachedButton)
        Dim dialog = New OpenFileDialog()
        Try
            dialog.Title = Localiser.GetText("Sys.msg.SelBackIm", "Select a background image")
            dialog.Filter = "All image files|*.bmp;*.gif;*.jpg;*.jpeg;*.jpe;*.jfif;*.jif;*.png"
            ' An empty box starts in the Pictures folder; otherwise the dialog opens in the
            ' current file's directory with that file preselected.
            If CType(textbox, TextLabel).Text.Length = 0 Then
                dialog.InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyPictures)
            Else
                Dim filepath = New FilePath2(CType(textbox, TextLabel).Text)
                dialog.InitialDirectory = CStr(filepath.GetDirectory())
                dialog.FileName = filepath.GetFileName()
            End If

            If dialog.ShowDialog(Me) <> DialogResult.Cancel Then
                CType(textbox, TextLabel).Text = dialog.FileName
            End If
        Finally
            ' Finally disposes the dialog even if ShowDialog throws.
            dialog.Dispose()
        End Try
    End Sub

    Private Sub OnLightDarkChanged(sender As Object, e As EventArgs)
        UpdateEnabledStates()
    End Sub

    Private Sub UpdateEnabledStates()
        ' Slot 0 is usable while light/dark is unchecked, and slots 1 and 2 while it is checked,
        ' since b flips only at i = 1. Slot 0's time combo is never enabled. Example: checked
        ' gives b = False for slot 0, then True for slots 1 and 2.
        Dim b As Boolean = Not _lightDarkCheckBox.Checked
        For i As Integer = 0 To 2
            If i = 1 Then b = Not b
            _skinCombos(i).EnabledFlag = b
            _timeCombos(i).EnabledFlag = b AndAlso i <> 0
            _backgroundCheckBoxes(i).EnabledFlag = b
            _backgroundFileBoxes(i).EnabledFlag = b AndAlso _backgroundCheckBoxes(i).Checked
        Next
    End Sub

#End Region

#End Region

    Private Sub OnOkClicked(sender As Object, e As EventArgs)
        ' ApplyChanges as written always returns True, so OK either closes with OK or restarts the
        ' application without setting DialogResult.
        If Me.ApplyChanges() Then
            If (Not _restartOnSave) Then
                Me.DialogResult = DialogResult.OK
            Else
                Program.ApplicationLifecycle.RestartApplication(False)
            End If
        End If
    End Sub

    Protected Overrides Function ApplyChanges() As Boolean
        PersistenceHelper.SaveSettings(False)

        For i = 0 To 2
            Dim selectedSkin = CType(_skinCombos(i).SelectedItem, ChoiceItem)
            Settings.SkinSettings.SkinByTime(i) = If(selectedSkin Is Nothing, Nothing, selectedSkin.skinName)
            ' Start times are in half-hour steps: index 3 gives 90 minutes.
            Settings.SkinSettings.StartTimes(i) = TimeSpan.FromMinutes(_timeCombos(i).SelectedIndex * 30)
            ' Custom backgrounds are enabled only with the box checked and a non-empty path, but
            ' the path is stored either way.
            Settings.SkinSettings.CustomBackgroundEnabled(i) = _backgroundCheckBoxes(i).Checked AndAlso _backgroundFileBoxes(i).Text.Length > 0
            Settings.SkinSettings.CustomBackgrounds(i) = New FilePath2(_backgroundFileBoxes(i).Text)
        Next

        ' Override a few settings if required
        If _skinCombos(1).SelectedIndex = -1 OrElse _skinCombos(2).SelectedIndex = -1 Then
            ' Light/dark survives only when both slot 1 and slot 2 have a skin selected; otherwise
            ' both of those skins are cleared as well.
            Settings.SkinSettings.UseLightDark = False
            Settings.SkinSettings.SkinByTime(2) = Nothing
            Settings.SkinSettings.SkinByTime(1) = Nothing
        Else
            Settings.SkinSettings.UseLightDark = _lightDarkCheckBox.Checked
        End If
        Return True
    End Function

    Private Sub OnCancelClicked(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' The combo boxes show displayName through ToString, and skinName is the value written to the
    ''' settings.
    ''' </summary>
    Private NotInheritable Class ChoiceItem
        Public displayName, skinName As String

        Public Sub New()
        End Sub

        Public Overrides Function ToString() As String
            Return displayName
        End Function
    End Class
End Class
