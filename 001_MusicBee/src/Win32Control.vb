' Provides a common base for owner-drawn Windows Forms controls. It picks their colours from a
' ColorSet according to an element state, which tracks whether the control is enabled and active.
' The implemented interface's members forward to overridable members, so derived classes customise
' the protected ones instead. Mouse handling replaces hover detection with a lazily created timer
' and one tooltip shared by all instances. It also raises DragStarting once the pointer moves far
' enough after a left press. Shared Initialise walks a control tree depth-first and initialises
' every Win32Control it finds.
Imports System.ComponentModel

Friend Class Win32Control
    Inherits Control
    Implements IMusicBeeControl

#Region "static"

    ''' <summary>
    ''' One tooltip is shared by every instance. Its Popup handler is attached once, in the shared
    ''' constructor, and it shrinks oversized tips by wrapping them.
    ''' </summary>
    Protected Shared ReadOnly toolTip As New ToolTip
    ''' <summary>
    ''' Fetched once for the whole process and available to derived classes for showing a
    ''' mixed-value state.
    ''' </summary>
    Protected Shared ReadOnly mixedText As String = Localisation.GetTranslation("Tag.msg.Mixed", "Mixed")

    Shared Sub New()
        AddHandler toolTip.Popup, AddressOf toolTip_Popup
    End Sub

#End Region

#Region "Ctor"

    Public Sub New()
        MyBase.New()
        ' With Opaque set, no background is erased before painting. The derived class's paint code
        ' must therefore cover the whole area, or stale pixels remain.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque, True)
    End Sub

    Public Sub New(ByVal classId As Integer)
        MyBase.New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque, True)
        ' Fixed at construction and exposed through ClassId. The parameterless constructor leaves
        ' it at zero.
        Me.classIdValue = classId
    End Sub

    Private Overloads Sub IMusicBeeControlDispose() Implements IMusicBeeControl.Dispose
        ' Control.Dispose() goes on to call the overridable Dispose(Boolean) below, so the hover
        ' timer cleanup also runs on this path.
        MyBase.Dispose()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The hover timer is created only on the first qualifying mouse move, so it can be Nothing
        ' here. Tick is unhooked before the timer is disposed.
        If Me.hoverTimer IsNot Nothing Then
            RemoveHandler Me.hoverTimer.Tick, AddressOf Me.hoverTimer_Tick
            Me.hoverTimer.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly classIdValue As Integer

    <Browsable(False)> _
    Public ReadOnly Property ClassId() As Integer Implements IMusicBeeControl.ClassId
        Get
            Return Me.classIdValue
        End Get
    End Property

#End Region

#Region "Header/Footer"

    Protected Overridable ReadOnly Property HasHeader(ByVal side As Side) As Boolean
        Get
            Return False
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property HeaderVisible() As Boolean = True Implements IMusicBeeControl.HeaderVisible

    Public ReadOnly Property HeaderHeight() As Integer
        Get
            ' A hidden header still reserves a fixed band of 10 scaled pixels. A visible one is
            ' one font line plus 11 scaled pixels.
            Return If(Me.HeaderVisible, Display.DefaultFontHeight + Display.DpiScaledPx(11), Display.DpiScaledPx(10))
        End Get
    End Property

    ' override in implementing classes
    Protected Overridable ReadOnly Property HeaderText(ByVal side As Side, _
        Optional ByVal abbreviate As Boolean = False) As String
        Get
            ' default implementation
            Return Nothing
        End Get
    End Property

    ' override in implementing classes to add menu items
    Protected Overridable Function GetMenuItems(ByVal side As Side, ByVal filter As MenuItemFilter, _
        ByVal activeControl As Boolean) As List(Of ToolStripItem)
        ' Nothing means there are no items. The interface wrapper passes it on unchanged, so
        ' callers must handle Nothing.
        Return Nothing
    End Function

    Private Function IMusicBeeControlGetMenuItems(ByVal side As Side, ByVal filter As MenuItemFilter, _
        ByVal activeControl As Boolean) As List(Of ToolStripItem) _
        Implements IMusicBeeControl.GetMenuItems

        ' Derived classes override the protected GetMenuItems rather than re-implementing the
        ' interface member.
        Return Me.GetMenuItems(side, filter, activeControl)
    End Function

    Protected Overridable ReadOnly Property SelectorMargin(ByVal side As Side) As Integer
        Get
            ' default implementation
            Return 0
        End Get
    End Property

#End Region

#Region "Default Properties"

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
        End Set
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property State() As ControlElementState
        Get
            Return Me.elementState
        End Get
        Set(ByVal value As ControlElementState)
            ' Skipping an unchanged value avoids a needless recolour and repaint.
            If value <> Me.elementState Then
                Me.elementState = value
                Me.OnElementStateChanged()
                Me.Invalidate()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Derived classes can assign this directly. Doing so bypasses the State setter, so no
    ''' OnElementStateChanged or Invalidate happens unless they call it.
    ''' </summary>
    Protected elementState As ControlElementState = ControlElementState.Default

    ' default implementation
    <DefaultValue(False)> _
    Public Property ShowBorders() As Boolean = False

    ' override in implementing classes
    Protected Overridable ReadOnly Property SizingMode() As PanelSizingMode
        Get
            ' Nothing converts to the default value of PanelSizingMode.
            Return Nothing
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows Property MinimumSize() As Size Implements IMusicBeeControl.MinimumSize
        Get
            Return MyBase.MinimumSize
        End Get
        Set(ByVal value As Size)
            MyBase.MinimumSize = value
        End Set
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property DisplaySize() As Size Implements IMusicBeeControl.DisplaySize

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Property ConfiguredSize() As Size Implements IMusicBeeControl.ConfiguredSize
        Get
            Return Me.Size
        End Get
        Set(ByVal value As Size)
            Me.Size = value
        End Set
    End Property

    <Browsable(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Overridable Shadows Property Bounds() As Rectangle Implements IMusicBeeControl.Bounds
        Get
            Return MyBase.Bounds
        End Get
        Set(ByVal value As Rectangle)
            ' The base setter is called only when the rectangle actually differs.
            If value <> MyBase.Bounds Then
                MyBase.Bounds = value
            End If
        End Set
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Shadows Property Location() As Point
        Get
            Return MyBase.Location
        End Get
        Set(ByVal value As Point)
            MyBase.Location = value
        End Set
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Shadows Property Size() As Size
        Get
            Return MyBase.Size
        End Get
        Set(ByVal value As Size)
            MyBase.Size = value
        End Set
    End Property

    ''' <summary>
    ''' OnLayout compares this against lastSize. An override can report a size other than Size, so
    ''' OnLayoutSizeChanged then tracks that size instead.
    ''' </summary>
    Protected Overridable ReadOnly Property VisibleSize() As Size
        Get
            ' default is to return Size
            Return MyBase.Size
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Shadows Property Top() As Integer
        Get
            Return MyBase.Top
        End Get
        Set(ByVal value As Integer)
            MyBase.Top = value
        End Set
    End Property

    Public ReadOnly Property MidY(ByVal height As Integer) As Integer
        Get
            ' Gives the parent-coordinate Y that vertically centres an item of the given height on
            ' this control. For example, Top 100, Height 30 and height 20 give 100 + 5 = 105.
            ' Integer division truncates, so Height 31 also gives 105.
            Return Me.Top + (Me.Height - height) \ 2
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Shadows ReadOnly Property Bottom() As Integer
        Get
            Return MyBase.Bottom
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Shadows Property Left() As Integer
        Get
            Return MyBase.Left
        End Get
        Set(ByVal value As Integer)
            MyBase.Left = value
        End Set
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Shadows ReadOnly Property Right() As Integer
        Get
            Return MyBase.Right
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Shadows Property Width() As Integer
        Get
            Return MyBase.Width
        End Get
        Set(ByVal value As Integer)
            MyBase.Width = value
        End Set
    End Property

    Public Overridable Shadows Property Height() As Integer
        Get
            Return MyBase.Height
        End Get
        Set(ByVal value As Integer)
            MyBase.Height = value
        End Set
    End Property

    <Browsable(False)> _
    Public Overridable Shadows ReadOnly Property ClientRectangle() As Rectangle
        Get
            ' Because this is Shadows, code holding a plain Control reference gets the base
            ' ClientRectangle. With borders shown, 1 pixel is inset on each side, so a 50x20
            ' control gives (1, 1, 48, 18).
            If Not Me.ShowBorders Then
                Return New Rectangle(0, 0, Me.Width, Me.Height)
            Else
                Return New Rectangle(1, 1, Me.Width - 2, Me.Height - 2)
            End If
        End Get
    End Property

    <Browsable(False)> _
    Public Overridable Shadows ReadOnly Property ClientSize() As Size
        Get
            If Not Me.ShowBorders Then
                Return New Size(Me.Width, Me.Height)
            Else
                Return New Size(Me.Width - 2, Me.Height - 2)
            End If
        End Get
    End Property

    Protected Overridable Shadows Function GetDisplayRectangle(ByVal margins As Padding) As Rectangle
        ' For example, with borders on, a 100x40 control and margins of Left 4, Right 6, Top 2,
        ' Bottom 2: (1, 1, 98, 38) becomes (5, 3, 88, 34). Nothing clamps the result, so margins
        ' wider than the client area yield negative sizes.
        Dim result As Rectangle = Me.ClientRectangle
        result.X += margins.Left
        result.Width -= margins.Horizontal
        result.Y += margins.Top
        result.Height -= margins.Vertical
        Return result
    End Function

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
        End Set
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Property MixedValues() As Boolean
        Get
            Return Me.hasMixedValues
        End Get
        Set(ByVal value As Boolean)
            Me.hasMixedValues = value
        End Set
    End Property
    ''' <summary>
    ''' ResetState clears this without going through the MixedValues setter.
    ''' </summary>
    Protected hasMixedValues As Boolean = False

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property Font() As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As System.Drawing.Font)
            MyBase.Font = value
        End Set
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property Cursor() As System.Windows.Forms.Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal value As Windows.Forms.Cursor)
            MyBase.Cursor = value
        End Set
    End Property

    <DefaultValue(True)> _
    Public Overridable Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    <DefaultValue(True)> _
    Public Overridable Property AllowFocus() As Boolean = True

    Public Overridable Shadows Sub Focus()
        MyBase.Focus()
    End Sub

#End Region

#Region "Set Properties"

    Public Overridable Overloads Sub Initialise()
        ' A derived override that skips the base call leaves isInitialised False.
        Me.isInitialised = True
    End Sub

    Protected isInitialised As Boolean = False

    ''' <summary>
    ''' Initialises only the descendants of the given control, never the control itself.
    ''' </summary>
    Public Overloads Shared Sub Initialise(ByVal control As Control)
        Initialise(control.Controls)
    End Sub

    Protected Overloads Shared Sub Initialise(ByVal controls As Control.ControlCollection)
        ' Iterating a snapshot keeps the loop stable even if Initialise adds or removes children
        ' from the live collection.
        Dim ctls As Control() = New Control(controls.Count - 1) {}
        controls.CopyTo(ctls, 0)

        For Each c As Control In ctls
            ' Post-order traversal: a control's children are initialised before the control
            ' itself.
            Initialise(c.Controls)
            Dim win32Ctl As Win32Control = TryCast(c, Win32Control)
            If win32Ctl IsNot Nothing Then
                win32Ctl.Initialise()
            End If
        Next
    End Sub

    Public Overridable Sub ScaleToFont()
        ' can be implemented by child controls
    End Sub

    Public Overridable Sub UpdateConfiguration(Optional ByVal reset As Boolean = False) Implements IMusicBeeControl.UpdateConfiguration
        ' can be implemented by child controls
    End Sub

    Public Overridable Sub UpdateColors()
        ' can be implemented by child controls
    End Sub

    Public Overridable Shadows Sub BringToFront()
        MyBase.BringToFront()
    End Sub

    Public Overridable Sub Reactivate() Implements IMusicBeeControl.Reactivate
        ' can be implemented by child controls
    End Sub

    Public Overridable Sub Deactivate() Implements IMusicBeeControl.Deactivate
        ' can be implemented by child controls
    End Sub

    Public Overridable Shadows Property Visible() As Boolean Implements IMusicBeeControl.Visible
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

    Public Overridable Sub AddControl(ByVal parent As Control)
        ' The Contains check makes repeated calls harmless.
        If Not parent.Controls.Contains(Me) Then
            parent.Controls.Add(Me)
        End If
    End Sub

    Public Overridable Sub RemoveControlFromParent()
        If Me.Parent IsNot Nothing Then
            Me.Parent.Controls.Remove(Me)
        End If
    End Sub

    Public Sub ResetState(ByVal enabled As Boolean)
        ' Setting Enabled can trigger OnEnabledChanged, which sets the state from Enabled and
        ' isActive. The line after this one then overwrites that state from the enabled parameter
        ' alone, ignoring isActive. No Invalidate is issued here.
        Me.Enabled = enabled
        Me.hasMixedValues = False
        Me.elementState = If(enabled, ControlElementState.Default, ControlElementState.Disabled)
        Me.OnElementStateChanged()
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        ' The element state is updated before the base raises EnabledChanged, so handlers already
        ' see the new colours.
        Me.SetEnabledElementState()
        MyBase.OnEnabledChanged(e)
    End Sub

    Private Sub SetEnabledElementState()
        Dim enabled As Boolean = Me.GetEnabledState()
        ' Only switches between Default and Disabled. If the control stays enabled, any other
        ' non-disabled state, such as a hover state, is left untouched. If it becomes disabled,
        ' the state is always forced to Disabled.
        If enabled <> (Me.elementState <> ControlElementState.Disabled) Then
            Me.elementState = If(enabled, ControlElementState.Default, ControlElementState.Disabled)
            Me.OnElementStateChanged()
        End If
    End Sub

    Protected Overridable Function GetEnabledState() As Boolean
        ' A control whose isActive is False is shown as disabled even while Enabled is True.
        Return Me.Enabled AndAlso Me.isActive
    End Function

    Protected Overridable Sub OnElementStateChanged()
        ' Both colours come from the ColorSet entry for the current state, so Colors must be
        ' assigned before any state change reaches this method.
        Dim element As ColorElement = Me.Colors(Me.elementState)
        Me.BackColor = element.BackColor
        Me.ForeColor = element.ForeColor
    End Sub

    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property ToolTipText() As String
        Get
            Return Me.toolTipTextValue
        End Get
        Set(ByVal value As String)
            Me.toolTipTextValue = value
            ' Hover tracking in OnMouseMove runs only when HoverTimeout is positive, so giving the
            ' control a tooltip enables a default 500 ms delay. Setting the text back to Nothing
            ' does not reset the timeout.
            If value IsNot Nothing AndAlso Me.HoverTimeout.MilliSeconds = 0 Then
                Me.HoverTimeout = 500
            End If
        End Set
    End Property
    Private toolTipTextValue As String = Nothing

    Protected Overridable Sub ShowToolTip(ByVal text As String, Optional ByVal duration As Duration = Nothing)
        Me.toolTipActive = True
        ' OnMouseMove hides the tip once the pointer strays beyond the hover rectangle around this
        ' point.
        Me.toolTipMousePos = Me.PointToClient(Control.MousePosition)
        Dim p As Point = Me.toolTipMousePos
        ' Shifts the tip below the cursor by a font-scaled amount so it does not sit under the
        ' pointer.
        p.Y += Display.GetFontScaledHeight(18)
        ' A zero duration, such as the default argument, falls back to ToolTipDuration, which
        ' starts at 5000.
        toolTip.Show(text, Me, p, If(duration.MilliSeconds = 0, Me.ToolTipDuration.MilliSeconds, duration.MilliSeconds))
    End Sub

    Private Shared Sub toolTip_Popup(ByVal sender As Object, ByVal e As PopupEventArgs)
        Dim sz As Size = e.ToolTipSize
        ' A tip wider than 600 scaled pixels, or taller than six message-box lines plus 5 pixels,
        ' is re-measured with word breaking inside that box. Long text therefore wraps instead of
        ' spreading across the screen.
        If sz.Width > Display.GetDpiScaledWidth(600) OrElse e.ToolTipSize.Height > SystemFonts.MessageBoxFont.Height * 6 + Display.DpiScaledPx(5) Then
            Using g As Graphics = e.AssociatedControl.CreateGraphics
                sz = TextRendering.MeasureText(g, toolTip.GetToolTip(e.AssociatedControl), SystemFonts.MessageBoxFont, New Size(Display.GetDpiScaledWidth(600), SystemFonts.MessageBoxFont.Height * 6), TextPaddingStyle.Standard, TextTrimStyle.WordBreak)
            End Using
            ' Adds back the same 5-pixel allowance that the height threshold includes.
            sz.Height += Display.DpiScaledPx(5)
            e.ToolTipSize = sz
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' The base runs first, so KeyDown handlers still see the Apps key. Marking it handled and
        ' suppressed then stops a KeyPress from following.
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Apps Then
            OnAppsKeyDown()
            e.SuppressKeyPress = True
            e.Handled = True
        End If
    End Sub

    ' handles the contextmenu key, by default raises a right mouse click but this can be overridden by child classes
    Protected Overridable Sub OnAppsKeyDown()
        ' default is to raise a right mouse click
        OnMouseClick(New MouseEventArgs(MouseButtons.Right, 0, Display.DpiScaledPx(5), Display.DpiScaledPx(5), 0))
    End Sub

    Protected toolTipActive As Boolean = False
    Protected toolTipMousePos As Point
    ''' <summary>
    ''' The anchor for hover detection. The hover timer measures how long the pointer stays within
    ''' the hover rectangle around this point.
    ''' </summary>
    Private lastMouseHoverPosition As New Point(Integer.MinValue, Integer.MinValue)
    Private hoverTimer As System.Windows.Forms.Timer = Nothing
    ''' <summary>
    ''' Blocks only the base calls, and so the public mouse events. Hover, tooltip and drag tracking
    ''' keep running.
    ''' </summary>
    Protected disableMouseEvents As Boolean = False
    ''' <summary>
    ''' Integer.MinValue in X marks that no left press is pending.
    ''' </summary>
    Protected lastMouseDownPos As New Point(Integer.MinValue, Integer.MinValue)

    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        If Not Me.disableMouseEvents Then MyBase.OnMouseEnter(e)
        ' Clearing any pending press stops a press made elsewhere from starting a drag here.
        Me.lastMouseDownPos = New Point(Integer.MinValue, Integer.MinValue)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' For example, if the hover size were 4x4, a press at (10,10) followed by a left-held move
        ' to (15,10) exceeds it by 5 > 4. DragStarting then receives the press point, not the
        ' current point. The sentinel is reset afterwards, so this fires at most once per press.
        If e.Button = MouseButtons.Left AndAlso Me.lastMouseDownPos.X <> Integer.MinValue Then
            If Math.Abs(e.X - Me.lastMouseDownPos.X) > SystemInformation.MouseHoverSize.Width OrElse _
                Math.Abs(e.Y - Me.lastMouseDownPos.Y) > SystemInformation.MouseHoverSize.Height Then
                OnDragStarting(New MouseEventArgs(MouseButtons.Left, e.Clicks, Me.lastMouseDownPos.X, Me.lastMouseDownPos.Y, e.Delta))
                Me.lastMouseDownPos = New Point(Integer.MinValue, Integer.MinValue)
            End If
        End If

        If Me.HoverTimeout.MilliSeconds > 0 Then
            If Me.hoverTimer Is Nothing Then
                Me.hoverTimer = New System.Windows.Forms.Timer()
                ' The interval is read only when the timer is created, so later changes to
                ' HoverTimeout do not reach an existing timer.
                Me.hoverTimer.Interval = CInt(Me.HoverTimeout)
                AddHandler Me.hoverTimer.Tick, AddressOf hoverTimer_Tick
                Me.lastMouseHoverPosition = e.Location
                Me.hoverTimer.Start()
            Else
                ' Small moves within the hover rectangle keep the current countdown. A larger move
                ' re-anchors and restarts it, so the timer measures how long the pointer stays
                ' still.
                If Math.Abs(e.X - Me.lastMouseHoverPosition.X) > SystemInformation.MouseHoverSize.Width OrElse _
                    Math.Abs(e.Y - Me.lastMouseHoverPosition.Y) > SystemInformation.MouseHoverSize.Height Then
                    Me.hoverTimer.Stop()
                    Me.lastMouseHoverPosition = e.Location
                    Me.hoverTimer.Start()
                End If
            End If
        End If
        If Me.toolTipActive Then
            If Math.Abs(e.X - Me.toolTipMousePos.X) > SystemInformation.MouseHoverSize.Width OrElse _
                Math.Abs(e.Y - Me.toolTipMousePos.Y) > SystemInformation.MouseHoverSize.Height Then
                Try
                    ' Any exception from hiding is swallowed, and the tooltip is marked inactive
                    ' regardless.
                    toolTip.Hide(Me)
                Catch ex As Exception
                End Try

                Me.toolTipActive = False
            End If
        End If

        ' The control's own tracking runs before the base raises MouseMove, so handlers see
        ' updated hover and drag state.
        If Not Me.disableMouseEvents Then MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        ' Stopping the timer prevents a hover being reported after the pointer has left.
        If Me.hoverTimer IsNot Nothing Then
            Me.hoverTimer.Stop()
        End If
        If toolTipActive Then
            Try
                toolTip.Hide(Me)
            Catch ex As Exception
            End Try

            Me.toolTipActive = False
        End If
        Me.lastMouseDownPos = New Point(Integer.MinValue, Integer.MinValue)
        If Not Me.disableMouseEvents Then MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Records the press for drag detection and cancels any pending hover. The timer restarts
        ' only after a later move beyond the hover rectangle.
        Me.lastMouseDownPos = e.Location
        If Me.hoverTimer IsNot Nothing Then
            Me.hoverTimer.Stop()
        End If
        If toolTipActive Then
            Try
                toolTip.Hide(Me)
            Catch ex As Exception
            End Try

            Me.toolTipActive = False
        End If
        If Not Me.disableMouseEvents Then MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        ' After release, a move cannot start a drag until the next press.
        Me.lastMouseDownPos = New Point(Integer.MinValue, Integer.MinValue)
        If Not Me.disableMouseEvents Then MyBase.OnMouseUp(e)
    End Sub

    Protected lastSize As Size

    Protected Overrides Sub OnLayout(ByVal e As LayoutEventArgs)
        MyBase.OnLayout(e)
        ' lastSize starts empty, so the first layout with a non-empty visible size fires the
        ' callback. lastSize is updated after the call, so an override still sees the previous
        ' size there.
        If Me.VisibleSize <> Me.lastSize Then
            Me.OnLayoutSizeChanged()
            Me.lastSize = Me.VisibleSize
        End If
    End Sub

    Protected Overridable Sub OnLayoutSizeChanged()
        ' may be overridden
    End Sub

    Private Sub hoverTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' One-shot: each tick stops the timer, and only OnMouseMove starts it again.
        Me.hoverTimer.Stop()
        Dim pc As Point = Me.PointToClient(Control.MousePosition)
        ' A hover is reported only with no button held and the pointer still near the anchor. The
        ' event carries the anchor position, not the current one.
        If Control.MouseButtons = MouseButtons.None Then
            If Math.Abs(pc.X - Me.lastMouseHoverPosition.X) <= SystemInformation.MouseHoverSize.Width AndAlso _
                Math.Abs(pc.Y - Me.lastMouseHoverPosition.Y) <= SystemInformation.MouseHoverSize.Height Then
                Me.OnMouseHover(New MouseEventArgs(Control.MouseButtons, 0, Me.lastMouseHoverPosition.X, Me.lastMouseHoverPosition.Y, 0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overloads the base OnMouseHover(EventArgs) and raises the shadowing MouseHover event.
    ''' Handlers attached through a Control reference subscribe to the base event instead.
    ''' </summary>
    Protected Overridable Overloads Sub OnMouseHover(ByVal e As MouseEventArgs)
        If Me.ToolTipText IsNot Nothing Then
            ShowToolTip(Me.ToolTipText)
        End If
        RaiseEvent MouseHover(Me, e)
    End Sub

    Protected Overridable Sub OnDragStarting(ByVal e As MouseEventArgs)
        ' Nothing is raised unless AllowDrop is True.
        If Me.AllowDrop Then
            RaiseEvent DragStarting(Me, e)
        End If
    End Sub

    Public Shadows Event MouseHover As MouseEventHandler
    Public Event DragStarting As MouseEventHandler

    Public Shared Sub SetCursor(ByVal parent As Control, ByVal cursor As Windows.Forms.Cursor)
        ' Sets the cursor on the parent and on direct Win32Control children only. Grandchildren
        ' and other control types are not changed.
        parent.Cursor = cursor
        For Each ctl As Control In parent.Controls
            Dim c As Win32Control = TryCast(ctl, Win32Control)
            If c IsNot Nothing Then
                c.Cursor = cursor
            End If
        Next
    End Sub

    Public Sub ReColorControls(ByVal value As ColorElement)
        ' These four control types keep their own colours, so neither they nor their children are
        ' recoloured.
        If TypeOf Me Is MusicBee.Controls.ComboBox OrElse TypeOf Me Is MusicBee.Controls.TextBox OrElse TypeOf Me Is MusicBee.Controls.TextBoxLabel OrElse TypeOf Me Is MusicBee.Controls.Button Then
            Return
        End If
        ' The same element is used for Default and Disabled, so enabled and disabled look alike.
        ' The current colours change only at the next OnElementStateChanged.
        Me.Colors.[Default] = value
        Me.Colors.Disabled = value
        ' The typed loop variable casts each child, so every child control must be a Win32Control.
        For Each ctl As Win32Control In Me.Controls
            ctl.ReColorControls(value)
        Next
    End Sub

#End Region

    Public BorderColor As Color

    ''' <summary>
    ''' Indexed by element state in OnElementStateChanged.
    ''' </summary>
    Public Colors As ColorSet
    ''' <summary>
    ''' Hover tracking runs only while its MilliSeconds value is positive. The ToolTipText setter
    ''' supplies 500 when it is zero.
    ''' </summary>
    Public HoverTimeout As New Duration
    Public ToolTipDuration As New Duration(5000)
    Public Category As ControlCategory = ControlCategory.None
    ''' <summary>
    ''' Being a Shadows field, this is not Control.Margin. Layout code that reads the base property
    ''' does not see it.
    ''' </summary>
    Public Shadows Margin As Padding = New Padding(0)

    ''' <summary>
    ''' Combined with Enabled in GetEnabledState to decide the Disabled state.
    ''' </summary>
    Protected isActive As Boolean = True
    Protected displayHeight As Integer

End Class
