''' <summary>
''' A scrollable, owner-drawn tree view over a CheckTree store, with selection, keyboard navigation,
''' check boxes, in-place label editing and drag-and-drop targeting. Painting, hit testing and row
''' bounds each start a walker at TopIndex and add up GetRowHeight over the visible nodes, so all
''' three agree on where each row lies. Expand and collapse change a node's marked flag, and
''' UpdateScrollBars must then recount the visible rows into _totalRows and the scroll extent, which
''' keyboard paging and EnsureVisible depend on. Selection lives in _nodeStore.Selection, and the
''' modifier keys together with _anchorIndex decide how each click or key changes it. A one-shot
''' timer starts label editing on a slow second click, and OnDragOver scrolls at the edges and opens
''' hovered nodes.
''' </summary>
Friend Class ShareTree
    Inherits ScrollHost
    Implements IChildContainer

    ''' <summary>
    ''' Raised before a node is expanded, including expansions of on-demand nodes and nodes reached
    ''' by SearchSorted, so handlers see the node while it is still collapsed.
    ''' </summary>
    Public Event NodeChanging As NodeChangingHandler
    Public Event NodeSelected As NodeSelectedHandler
    Public Event NodeDragged As NodeDraggedHandler
    Public Event NodeMouse As NodeMouseHandler

    ''' <summary>
    ''' Colour set used for the check boxes; the constructor may swap its Normal scheme for the
    ''' skin's alternate scheme.
    ''' </summary>
    Public Theme As ColorSchemeSet
    ''' <summary>
    ''' While true, selected and inactive rows are drawn in the normal scheme and the full-row
    ''' highlight is skipped.
    ''' </summary>
    Public _printing As Boolean = False
    ''' <summary>
    ''' While true, OnPaint draws only the background and does not walk the nodes.
    ''' </summary>
    Public _paintSuspended As Boolean = False
    ''' <summary>
    ''' When true, ToggleNode raises NodeChanging for unloaded expandable nodes on a background task
    ''' rather than on the calling thread.
    ''' </summary>
    Protected _asyncLoad As Boolean = False
    ''' <summary>
    ''' Turns on the extra-height measurement in UpdateScrollBars, UpdateExtraHeight and TopIndex,
    ''' used when rows may be taller than _rowHeight.
    ''' </summary>
    Protected _autoScrollEnabled As Boolean = False
    ''' <summary>
    ''' Base row height. It sets the scroll line size, the count of whole rows per page and the
    ''' height of the full-row highlight.
    ''' </summary>
    Protected _rowHeight As Integer = ComputeRowHeight()
    ''' <summary>
    ''' Passed as the event flag when a right click selects an unselected node, so a right click can
    ''' select a node without raising NodeSelected.
    ''' </summary>
    Protected _selectOnRightClick As Boolean = True
    ''' <summary>
    ''' Node hit by the last plain left click on its text. A second click on the same node starts
    ''' the slow-click edit timer. Losing focus clears it.
    ''' </summary>
    Protected _lastClickedNode As CheckTree.NodeHandle = Nothing
    ''' <summary>
    ''' Created on first use by BeginLabelEdit. Its Tag holds the node being edited and is Nothing
    ''' when no edit is active.
    ''' </summary>
    Protected _labelEditor As TextBoxControl = Nothing
    ''' <summary>
    ''' One-shot timer for slow-click editing. Mouse down and double click both stop it, so only a
    ''' second click that is not part of a double click reaches EditTimer_Tick.
    ''' </summary>
    Private ReadOnly _editTimer As New Timer()
    Protected ReadOnly _nodeStore As New CheckTree()
    ''' <summary>
    ''' Each task gets its own walker so that seeking for paint, for measuring or for Activate does
    ''' not move the position another one relies on.
    ''' </summary>
    Private ReadOnly _paintWalker As New CheckTree.NodeWalker(_nodeStore)
    Private ReadOnly _measureWalker As New CheckTree.NodeWalker(_nodeStore)
    Protected ReadOnly _visibleCursor As New CheckTree.NodeWalker(_nodeStore)
    ''' <summary>
    ''' Number of visible rows found by the last UpdateScrollBars. Keyboard navigation uses it as
    ''' the upper bound and as the Home/End step.
    ''' </summary>
    Private _totalRows As Integer = 0
    ''' <summary>
    ''' Pixels by which the rows from TopIndex down exceed count * _rowHeight, rounded up to whole
    ''' rows. It is reported to the base class through GetExtraHeight.
    ''' </summary>
    Private _extraHeight As Integer = 0
    ''' <summary>
    ''' GetIndex value of the last node set by SetSingleSelection. Shift-selection turns it back
    ''' into a row to anchor the range.
    ''' </summary>
    Private _anchorIndex As Integer = -1
    ''' <summary>
    ''' Set when a plain left press lands on a node that is already selected, before OnLongPress
    ''' runs.
    ''' </summary>
    Protected _mouseSelectPending As Boolean = False
    ''' <summary>
    ''' Node that was selected before the current mouse press changed anything.
    ''' </summary>
    Protected _mouseDownNode As CheckTree.NodeHandle = Nothing
    ''' <summary>
    ''' Node drawn with the Highlighted track during the short flash in FinishDragOver.
    ''' </summary>
    Private _flashNode As CheckTree.NodeHandle = Nothing
    ''' <summary>
    ''' Current drop target, drawn with the Inactive track. _dropTargetRow is its row from HitTest,
    ''' or -1 when there is no target.
    ''' </summary>
    Private _dropTargetNode As CheckTree.NodeHandle = Nothing
    Private _dropTargetRow As Integer = -1
    ''' <summary>
    ''' Time at which edge auto-scroll began during a drag. Long.MinValue means auto-scroll is not
    ''' running.
    ''' </summary>
    Private _scrollStartTicks As Long = Long.MinValue
    ''' <summary>
    ''' Time at which the pointer began resting on the current drop target. After one second of rest
    ''' the target is expanded.
    ''' </summary>
    Private _hoverStartTicks As Long
    ''' <summary>
    ''' Expander icons tinted in accent colours. They hold one entry when FullRowHighlight is off
    ''' and three, indexed by track, when it is on.
    ''' </summary>
    Private _collapsedIcons As Bitmap()
    Private _expandedIcons As Bitmap()
    ''' <summary>
    ''' Holds only the latest typed character; characters are not built up into a longer search
    ''' string.
    ''' </summary>
    Private _typedText As String = ""
    ''' <summary>
    ''' Serialises the background expand and load tasks started by OnKeyDown and ToggleNode.
    ''' </summary>
    Private ReadOnly _syncRoot As Object = New Object()
    Protected _allowTypeAhead As Boolean = True
    Protected _hideRootLines As Boolean = False
    Private _fullRowHighlight As Boolean
    Private _showCheckBoxes As Boolean
    Private _editOnSlowClick As Boolean
    Private _showImages As Boolean
    Private _indentRootNodes As Boolean
    Private _selectionMode As System.Windows.Forms.SelectionMode
    ''' <summary>
    ''' Shared spacings from the display scale table: the gap added per expander or image slot, and
    ''' the left margin before every row.
    ''' </summary>
    Protected Shared ReadOnly _expandIconSpace As Integer = DisplayScale.ScaleTable(3)
    Protected Shared ReadOnly _checkBoxSpace As Integer = DisplayScale.ScaleTable(4)

    Public Sub New()
        Me.New(PanelKind.Control)
    End Sub

    ''' <summary>
    ''' Sets the layout defaults, skin colours, vertical-only scrolling, wheel step and hover delay,
    ''' and wires the slow-click timer.
    ''' </summary>
    Public Sub New(ByVal kind As PanelKind)
        MyBase.New(kind)
        FullRowHighlight = False
        ShowCheckBoxes = False
        EditOnSlowClick = False
        ShowImages = True
        IndentRootNodes = False
        SelectionMode = System.Windows.Forms.SelectionMode.One
        Me.SetStyle(ControlStyles.ContainerControl, False)
        Me.TabStop = False
        _themeSet = BarImageRenderer.SkinColors.TreePanel.ColorSet
        Theme = BarImageRenderer.SkinColors.TreePanel.ColorSet
        ' The alternate tree scheme replaces Normal only when its border colour is set.
        If Not BarImageRenderer.SkinColors.TreePanel.AlternateScheme.BorderColor.IsEmpty Then
            Theme.Normal = BarImageRenderer.SkinColors.TreePanel.AlternateScheme
        End If
        Colors = BarImageRenderer.SkinColors.ScrollBar.Colors
        Me.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        ' Each wheel notch scrolls twice the system's wheel line count.
        WheelScrollLines = AppEnvironment.WheelLines * 2
        FullWidthContent = False
        ' One scroll line equals one base row, so scroll positions count rows and TopIndex doubles
        ' as a row index.
        LineScale = _rowHeight
        _hoverDelay = CType(500, Duration)
        ' The interval is longer than the system double-click time, so a double click stops the
        ' timer before it can fire.
        _editTimer.Interval = SystemInformation.DoubleClickTime + 250
        AddHandler _editTimer.Tick, AddressOf EditTimer_Tick
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        _editTimer.Dispose()
        ' MarkSuppressed always fills both icon arrays with the same length, so one loop disposes
        ' both. The arrays stay Nothing until MarkSuppressed first runs.
        If _collapsedIcons IsNot Nothing Then
            For index As Integer = 0 To _collapsedIcons.Length - 1
                _collapsedIcons(index).Dispose()
                _expandedIcons(index).Dispose()
            Next
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Rebuilds the tinted expander icons from the current theme, hides any open label editor and
    ''' recounts rows.
    ''' </summary>
    Public Overrides Sub MarkSuppressed()
        MyBase.MarkSuppressed()
        If Not FullRowHighlight Then
            Dim accent As Color = _themeSet.Normal.AccentColor
            ' Without full-row highlight only one tint is needed, because PaintExpandIcon uses the
            ' plain icons for every row.
            _collapsedIcons = New Bitmap(0) {}
            _expandedIcons = New Bitmap(0) {}
            _collapsedIcons(0) = ImageLoader.TintImage(IconResources.CollapsedIcon, accent)
            _expandedIcons(0) = ImageLoader.TintImage(IconResources.ExpandedIcon, accent)
        Else
            ' With full-row highlight, entry i is tinted for track i, because PaintExpandIcon
            ' indexes these arrays by CInt(args.Track) on selected rows.
            _collapsedIcons = New Bitmap(2) {}
            _expandedIcons = New Bitmap(2) {}
            For index As Integer = 0 To 2
                Dim accent As Color = _themeSet(CType(index, ArtworkRenderer)).AccentColor
                _collapsedIcons(index) = ImageLoader.TintImage(IconResources.CollapsedIcon, accent)
                _expandedIcons(index) = ImageLoader.TintImage(IconResources.ExpandedIcon, accent)
            Next
        End If
        HideLabelEditor()
        UpdateScrollBars()
    End Sub

    <ComponentModel.DefaultValue(False)>
    Public Property FullRowHighlight() As Boolean
        Get
            Return _fullRowHighlight
        End Get
        Set(ByVal value As Boolean)
            _fullRowHighlight = value
        End Set
    End Property

    <ComponentModel.DefaultValue(False)>
    Public Property ShowCheckBoxes() As Boolean
        Get
            Return _showCheckBoxes
        End Get
        Set(ByVal value As Boolean)
            _showCheckBoxes = value
        End Set
    End Property

    <ComponentModel.DefaultValue(False)>
    Public Property EditOnSlowClick() As Boolean
        Get
            Return _editOnSlowClick
        End Get
        Set(ByVal value As Boolean)
            _editOnSlowClick = value
        End Set
    End Property

    <ComponentModel.DefaultValue(True)>
    Public Property ShowImages() As Boolean
        Get
            Return _showImages
        End Get
        Set(ByVal value As Boolean)
            _showImages = value
        End Set
    End Property

    <ComponentModel.DefaultValue(False)>
    Public Property IndentRootNodes() As Boolean
        Get
            Return _indentRootNodes
        End Get
        Set(ByVal value As Boolean)
            _indentRootNodes = value
        End Set
    End Property

    <ComponentModel.DefaultValue(GetType(System.Windows.Forms.SelectionMode), "One")>
    Public Property SelectionMode() As System.Windows.Forms.SelectionMode
        Get
            Return _selectionMode
        End Get
        Set(ByVal value As System.Windows.Forms.SelectionMode)
            _selectionMode = value
        End Set
    End Property

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Nodes() As CheckTree
        Get
            Return _nodeStore
        End Get
    End Property

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    <ComponentModel.Browsable(False)>
    Public Property ScrollBars() As System.Windows.Forms.ScrollBars
        Get
            Return MyBase.ScrollBarsMode
        End Get
        Set(ByVal value As System.Windows.Forms.ScrollBars)
            MyBase.ScrollBarsMode = value
        End Set
    End Property

    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property TopIndex() As Integer
        Get
            Return VerticalScrollPosition
        End Get
        Set(ByVal value As Integer)
            ' Negative values are clamped to 0. No upper clamp is applied here.
            If value < 0 Then
                value = 0
            End If
            If value <> VerticalScrollPosition Then
                ScrollPosition = New Point(ScrollPosition.X, value)
                ' Extra height is remeasured from the new top row after scrolling, and the bars
                ' refresh when it changed, so the extent matches.
                If _autoScrollEnabled AndAlso UpdateExtraHeight() Then
                    UpdateBars()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the first entry of the selection, or Nothing when the selection is empty.
    ''' </summary>
    Public Function GetSelectedNode() As CheckTree.NodeHandle
        If Nodes.Selection.GetCount() <> 0 Then
            Return Nodes.Selection.GetItem(0)
        End If
        Return Nothing
    End Function

    Public Sub SelectNode(ByVal node As CheckTree.NodeHandle)
        SetSingleSelection(node, True)
    End Sub

    ''' <summary>
    ''' Returns GetIndexInParent of the first selected node, or -1 when nothing is selected.
    ''' OnKeyDown uses this value as the starting row for navigation.
    ''' </summary>
    Protected Function GetSelectedIndex() As Integer
        If Nodes.Selection.GetCount() <> 0 Then
            Return Nodes.Selection.GetItem(0).GetIndexInParent()
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Compares nodes by GetIndex. Two Nothing handles count as different, so a missing drop target
    ''' never matches a hovered node.
    ''' </summary>
    Protected Function IsSameNode(ByVal first As CheckTree.NodeHandle, ByVal second As CheckTree.NodeHandle) As Boolean
        Dim same As Boolean
        If first Is Nothing OrElse second Is Nothing Then
            same = False
        Else
            same = first.GetIndex() = second.GetIndex()
        End If
        Return same
    End Function

    ''' <summary>
    ''' Walks the visible rows from TopIndex, adding up row heights until the row under p.Y is
    ''' found. It returns that row's absolute index and the node. For example, with TopIndex 10,
    ''' rows 20 high and p.Y 45, the third row matches and 12 is returned. Points outside the client
    ''' area, or below the last row, give -1 and Nothing. Only Y picks the row.
    ''' </summary>
    Private Function HitTest(ByVal p As Point, ByRef hitNode As CheckTree.NodeHandle) As Integer
        Dim y As Integer
        Dim walker As CheckTree.NodeWalker
        Dim index As Integer
        Dim height As Integer
        Dim bounds As Rectangle = Me.ClientRectangle()
        hitNode = Nothing
        If bounds.Contains(p) Then
            walker = _nodeStore.CreateWalkerAt(TopIndex)
            y = 0
            index = TopIndex
            While walker.MoveNext2(TreeFlags.None)
                height = GetRowHeight(walker.Current())
                If p.Y >= y AndAlso p.Y < y + height Then
                    hitNode = walker.Current()
                    Return index
                End If
                index += 1
                y += height
            End While
        End If
        Return -1
    End Function

    Protected Function GetNodeAt(ByVal p As Point) As CheckTree.NodeHandle
        Dim result As CheckTree.NodeHandle = Nothing
        HitTest(p, result)
        Return result
    End Function

    ''' <summary>
    ''' With textOnly, a hit counts only from the text start to the end of the text. With
    ''' FullRowHighlight, any point right of the text start counts.
    ''' </summary>
    Public Overridable Function GetNodeAt(ByVal p As Point, ByVal textOnly As Boolean) As CheckTree.NodeHandle
        Dim node As CheckTree.NodeHandle = GetNodeAt(p)
        If node IsNot Nothing Then
            If textOnly Then
                Dim hitOffset As Integer = GetTextStart(node)
                If p.X < hitOffset OrElse Not FullRowHighlight AndAlso p.X > hitOffset + node.GetTextWidth() Then
                    node = Nothing
                End If
            End If
        End If
        Return node
    End Function

    ''' <summary>
    ''' Takes the larger of LineHeight and BaseUnit and adds ScaleTable(2) of padding. It runs from
    ''' a field initializer, before the constructor body.
    ''' </summary>
    Protected Overridable Function ComputeRowHeight() As Integer
        Dim height As Integer
        If DisplayScale.LineHeight <= DisplayScale.BaseUnit Then
            height = DisplayScale.BaseUnit + DisplayScale.ScaleTable(2)
        Else
            height = DisplayScale.LineHeight + DisplayScale.ScaleTable(2)
        End If
        Return height
    End Function

    Protected Overridable Function GetRowHeight(ByVal node As CheckTree.NodeHandle) As Integer
        Return _rowHeight
    End Function

    ''' <summary>
    ''' Left edge of every row: the fixed _checkBoxSpace margin moved left by the horizontal scroll
    ''' offset.
    ''' </summary>
    Protected Overridable Function GetNodeIndent(ByVal node As CheckTree.NodeHandle) As Integer
        Return _checkBoxSpace - ScrollPosition.X
    End Function

    ''' <summary>
    ''' Adds one step of BaseUnit + _expandIconSpace per level. Without IndentRootNodes, root nodes
    ''' and their first-level children share the base indent. For example, with a step of 19, a
    ''' depth-2 node sits 19 pixels in without IndentRootNodes and 38 pixels in with it.
    ''' </summary>
    Protected Overridable Function GetLevelIndent(ByVal node As CheckTree.NodeHandle) As Integer
        Dim indent As Integer
        Dim baseIndent As Integer = GetNodeIndent(node)
        If IndentRootNodes OrElse node.GetDepth() > 0 Then
            If IndentRootNodes Then
                indent = baseIndent + (DisplayScale.BaseUnit + _expandIconSpace) * node.GetDepth()
            Else
                indent = baseIndent + (DisplayScale.BaseUnit + _expandIconSpace) * (node.GetDepth() - 1)
            End If
        Else
            indent = baseIndent
        End If
        Return indent
    End Function

    ''' <summary>
    ''' Adds the expander slot, which root rows lack unless IndentRootNodes is set, and the check
    ''' box slot. This must match the steps PaintItem takes, or clicks and drawing would disagree.
    ''' </summary>
    Protected Function GetContentLeft(ByVal node As CheckTree.NodeHandle) As Integer
        Dim left As Integer = GetLevelIndent(node)
        If IndentRootNodes OrElse node.GetDepth() > 0 Then
            left += DisplayScale.BaseUnit + _expandIconSpace
        End If
        If ShowCheckBoxes Then
            left += DisplayScale.BaseUnit + 1
        End If
        Return left
    End Function

    ''' <summary>
    ''' Adds the image slot only when images are shown, the node has an image and root lines are not
    ''' hidden. HitTest, OnHover and the label editor all place text here.
    ''' </summary>
    Protected Overridable Function GetTextStart(ByVal node As CheckTree.NodeHandle) As Integer
        Dim left As Integer = GetContentLeft(node)
        If ShowImages AndAlso node.GetImage() IsNot Nothing AndAlso Not _hideRootLines Then
            left += DisplayScale.BaseUnit + _expandIconSpace
        End If
        Return left
    End Function

    ''' <summary>
    ''' Searches only rows whose top lies inside the client height, so a node scrolled out of view
    ''' gives Rectangle.Empty. The bounds span the full client width.
    ''' </summary>
    Protected Function GetNodeBounds(ByVal node As CheckTree.NodeHandle) As Rectangle
        Dim y As Integer
        Dim walker As CheckTree.NodeWalker
        Dim height As Integer
        Dim id As Integer
        Dim r As Rectangle = Me.ClientRectangle()
        walker = _nodeStore.CreateWalkerAt(TopIndex)
        id = node.GetIndex()
        y = 0
        While walker.MoveNext2(TreeFlags.None) AndAlso y < r.Height
            height = GetRowHeight(walker.Current())
            If walker.Current().GetIndex() = id Then
                Return New Rectangle(0, y, r.Width, height)
            End If
            y += height
        End While
        Return Rectangle.Empty
    End Function

    ''' <summary>
    ''' Walks every visible row from the top. Each marked node at depth level or deeper is unmarked
    ''' and OnNodeCollapsed runs for it, with the selection moved to it when IsDescendantOf links it
    ''' to the current selection. The rows are recounted afterwards.
    ''' </summary>
    Public Overridable Sub ExpandToLevel(ByVal level As Integer)
        Dim nodeSelected As CheckTree.NodeHandle = GetSelectedNode()
        Dim walker As CheckTree.NodeWalker = _nodeStore.CreateWalkerAt(0)
        While walker.MoveNext2(TreeFlags.None)
            Dim node As CheckTree.NodeHandle = walker.Current()
            If node.GetDepth() >= level AndAlso node.IsMarked() Then
                If node.IsDescendantOf(nodeSelected) Then
                    SelectNode(node)
                End If
                node.SetMarked(False)
                OnNodeCollapsed(New TrackSelectionEventArgs(node))
            End If
        End While
        UpdateScrollBars()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Selected rows are drawn with the Selected or Inactive track depending on focus, so a focus
    ''' change needs a repaint only when something is selected.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        If _nodeStore.Selection.GetCount() > 0 Then
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        _lastClickedNode = Nothing
        If _nodeStore.Selection.GetCount() > 0 Then
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Treats GetIndexInParent as a row index. Integer.MinValue puts the node on the top row.
    ''' Otherwise the view scrolls as little as needed to keep margin rows below the node. For
    ''' example, with TopIndex 10, 20 visible rows, margin 1 and node 29: 29 &gt;= 29, so TopIndex
    ''' becomes 11 and one row stays below the node.
    ''' </summary>
    Public Sub EnsureVisible(ByVal node As CheckTree.NodeHandle, ByVal margin As Integer)
        Dim num As Integer = node.GetIndexInParent()
        If num <> -1 Then
            If margin = Integer.MinValue Then
                TopIndex = num
            ElseIf num < TopIndex Then
                TopIndex = num
            ElseIf num >= TopIndex + GetVisibleRowCount() - margin Then
                TopIndex = num - GetVisibleRowCount() + 1 + margin
            End If
        End If
    End Sub

    ''' <summary>
    ''' A resize moves the rows under an open editor, so the editor is hidden. When the height
    ''' changed, the extra height is remeasured and the bars refresh if it differs.
    ''' </summary>
    Protected Overrides Sub OnPreferredSizeChanged()
        If Me.IsHandleCreated Then
            MyBase.OnPreferredSizeChanged()
            HideLabelEditor()
            If _autoScrollEnabled AndAlso Me.Height <> _lastPreferredSize.Height AndAlso UpdateExtraHeight() Then
                UpdateBars()
            End If
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Any scroll cancels an open label edit without saving, because the editor would no longer sit
    ''' over its row.
    ''' </summary>
    Protected Overrides Sub OnScrolled(ByVal e As CellScrollEventArgs)
        If _labelEditor IsNot Nothing AndAlso _labelEditor.GetEnabled() Then
            EndLabelEdit(False)
        End If
        Me.Invalidate(Me.ClientRectangle())
    End Sub

    ''' <summary>
    ''' Paints through a buffer. The callback fills the background, or draws the background origin,
    ''' and then, unless painting is suspended, walks the rows from TopIndex with the store locked
    ''' and passes each row that touches the client area to PaintItem.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim callback As FileServices.PaintCallback =
            Sub(g As Graphics)
                Try
                    Dim context As PaintContext
                    Dim node As CheckTree.NodeHandle
                    Dim bounds As Rectangle = Me.ClientRectangle()
                    Dim height As Integer
                    ' Selected rows use the Selected track only while focused, and the Inactive
                    ' track otherwise.
                    Dim selectedTrack As ArtworkRenderer = If(Me.Focused, ArtworkRenderer.Selected, ArtworkRenderer.Inactive)
                    Dim clip As Rectangle = Rectangle.Intersect(e.ClipRectangle, Me.ClientRectangle())
                    If _origin Is Nothing Then
                        _themeSet.Normal.FillBackground(g, clip)
                    Else
                        _origin.DrawBackground(g, bounds, _originPoint)
                    End If
                    If Not _paintSuspended Then
                        _nodeStore.Lock()
                        Try
                            _paintWalker.SeekTo(TopIndex)
                            context = New PaintContext(g)
                            Dim location As New Point(0, 0)
                            ' The walk goes to the last visible node even past the bottom edge.
                            ' Rows below the client area fail the intersect test and are skipped.
                            While _paintWalker.MoveNext2(TreeFlags.None)
                                height = GetRowHeight(_paintWalker.Current())
                                Dim rowBounds As New Rectangle(location, New Size(bounds.Width, height))
                                If rowBounds.IntersectsWith(bounds) Then
                                    node = _paintWalker.Current()
                                    context.Theme = node
                                    context.Clip = rowBounds
                                    context.Font = Nothing
                                    ' Track priority: selected, then the drag flash node, then
                                    ' Normal for every row that is not the drop target, and
                                    ' Inactive for the drop target.
                                    If node.IsSelected() Then
                                        context.Track = selectedTrack
                                    ElseIf _flashNode IsNot Nothing AndAlso node.GetIndex() = _flashNode.GetIndex() Then
                                        context.Track = ArtworkRenderer.Highlighted
                                    ElseIf _dropTargetNode Is Nothing OrElse node.GetIndex() <> _dropTargetNode.GetIndex() Then
                                        context.Track = ArtworkRenderer.Normal
                                    Else
                                        context.Track = ArtworkRenderer.Inactive
                                    End If
                                    ' Set for every row. PaintItem reads IsSelected as permission
                                    ' to draw the expander and IsHot as permission to draw the
                                    ' image.
                                    context.IsSelected = True
                                    context.IsHot = ShowImages
                                    context.Thumbnail = node.GetImage()
                                    context.Origin = New Point(0, 0)
                                    context.Label = node.GetText()
                                    PaintItem(context)
                                End If
                                location.Y = location.Y + height
                            End While
                        Finally
                            _nodeStore.Unlock()
                        End Try
                    End If
                Catch ex As Exception
                End Try
            End Sub
        ' The buffer is as wide as ItemWidth and as tall as the control, and only the clip
        ' rectangle is copied back.
        FileServices.PaintHelper.PaintBuffered(e.Graphics, callback, New Rectangle(0, 0, Me.ItemWidth, Me.Height), e.ClipRectangle)
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' Lays out one row from left to right: level indent, expander slot, check box, image, then
    ''' text. After each part it moves nodeStartXY.X by the same amounts GetTextStart uses, so hit
    ''' tests match the drawing.
    ''' </summary>
    Protected Overridable Sub PaintItem(ByVal args As PaintContext)
        Try
            Dim node As CheckTree.NodeHandle = args.Theme
            Dim boxSize As Integer
            Dim textBounds As Rectangle
            Dim penbarStyle As ColorScheme
            ' When printing, selected and inactive rows fall back to the Normal scheme. Every
            ' other case uses the row's own track.
            If Not _printing OrElse args.Track <> ArtworkRenderer.Selected AndAlso args.Track <> ArtworkRenderer.Inactive Then
                penbarStyle = _themeSet(args.Track)
            Else
                penbarStyle = _themeSet(ArtworkRenderer.Normal)
            End If
            PaintRowBackground(args)
            OnPaintItem(args)
            Dim textFont As Font
            Dim state As CheckState
            Dim textWidth As Integer
            Dim nodeStartXY As Point = args.Clip.Location
            nodeStartXY.X = GetLevelIndent(node)
            ' The expander slot is kept even when no icon is drawn. It is dropped only when root
            ' lines are hidden and images are shown at the same time.
            If IndentRootNodes OrElse node.GetDepth() > 0 Then
                If args.IsSelected AndAlso ShowsIconFor(node) Then
                    PaintExpandIcon(args, nodeStartXY)
                    nodeStartXY.X = nodeStartXY.X + (DisplayScale.BaseUnit + _expandIconSpace)
                ElseIf Not _hideRootLines OrElse Not args.IsHot Then
                    nodeStartXY.X = nodeStartXY.X + (DisplayScale.BaseUnit + _expandIconSpace)
                End If
            End If
            Dim imageLocation As Point
            Dim nodeRect2 As Rectangle
            If ShowCheckBoxes Then
                ' The box shrinks by half of any BaseUnit beyond 16: 12 pixels at BaseUnit 16 and
                ' 16 pixels at BaseUnit 24.
                boxSize = DisplayScale.BaseUnit - 4 - (DisplayScale.BaseUnit - 16) \ 2
                Dim boxLocation As New Point(nodeStartXY.X + DisplayScale.ScaleTable(2), nodeStartXY.Y + DisplayScale.ScaleTable(3))
                Theme.Normal.DrawBorder(args.Graphics, New Rectangle(boxLocation.X, boxLocation.Y, boxSize, boxSize))
                Theme.Normal.FillBackground(args.Graphics, New Rectangle(boxLocation.X + 1, boxLocation.Y + 1, boxSize - 2, boxSize - 2))
                state = node.GetCheckState()
                ' Checked draws the tick, Indeterminate draws the unknown mark, and Unchecked
                ' leaves the box empty.
                If state <> CheckState.Checked Then
                    If state = CheckState.Indeterminate Then
                        args.Graphics.DrawImage(IconResources.CheckUnknownIcon, New Point(boxLocation.X + 2, boxLocation.Y + 2))
                    End If
                Else
                    args.Graphics.DrawImage(IconResources.CheckTickSmallIcon, New Point(boxLocation.X + 3, boxLocation.Y + 3))
                End If
                nodeStartXY.X = nodeStartXY.X + (DisplayScale.BaseUnit + 1)
            End If
            If args.IsHot AndAlso args.Thumbnail IsNot Nothing Then
                ' Centres a BaseUnit-high image in the row. Images wider than BaseUnit are moved
                ' up and left by ScaleTable(1).
                imageLocation = New Point(nodeStartXY.X + 1, args.Clip.Y + (args.Origin.Y + args.Clip.Height - DisplayScale.BaseUnit) \ 2)
                If node.GetImage().Width > DisplayScale.BaseUnit Then
                    imageLocation.X = imageLocation.X - DisplayScale.ScaleTable(1)
                    imageLocation.Y = imageLocation.Y - DisplayScale.ScaleTable(1)
                End If
                args.Graphics.DrawImage(args.Thumbnail, imageLocation)
                nodeStartXY.X = nodeStartXY.X + (DisplayScale.BaseUnit + _expandIconSpace)
            End If
            nodeStartXY.X = nodeStartXY.X + args.Origin.X
            textBounds = New Rectangle(nodeStartXY.X, nodeStartXY.Y + args.Origin.Y, args.Clip.Width - nodeStartXY.X, args.Clip.Height - args.Origin.Y)
            textFont = If(args.Font, Fonts.BaseFont)
            ' And binds tighter than OrElse here. A text-width background is filled for selected
            ' rows without full-row highlight, and for unselected rows drawn Inactive, which is
            ' the drop target.
            If node.IsSelected() AndAlso Not FullRowHighlight OrElse Not node.IsSelected() AndAlso args.Track = ArtworkRenderer.Inactive Then
                nodeRect2 = textBounds
                textWidth = TextRenderer.MeasureText(args.Label, textFont).Width
                ' The fill is clamped to the text bounds, so a long label is not filled past the
                ' right edge.
                If textWidth < nodeRect2.Width Then
                    nodeRect2.Width = textWidth
                End If
                penbarStyle.FillBackground(args.Graphics, nodeRect2)
            End If
            TextRenderHelper.DrawText(args.Graphics, args.Label, textFont, penbarStyle.AccentColor, textBounds, ContentAlignment.MiddleLeft, TextFlags.Ellipsis, args.Kind)
            OnAfterPaintItem(args, textBounds)
        Catch exception As Exception
        End Try
    End Sub

    Protected Overridable Sub OnPaintItem(ByVal args As PaintContext)

    End Sub

    Protected Overridable Function ShowsIconFor(ByVal node As CheckTree.NodeHandle) As Boolean
        Return node.HasChildrenOrExpandable()
    End Function

    ''' <summary>
    ''' Fills the whole row only for selected rows with FullRowHighlight on and not printing. Over a
    ''' background origin the fill is made translucent (alpha 160 when inactive, 225 otherwise) so
    ''' the background shows through.
    ''' </summary>
    Protected Sub PaintRowBackground(ByVal args As PaintContext)
        If FullRowHighlight AndAlso args.Theme.IsSelected() AndAlso Not _printing Then
            Dim rect As Rectangle = args.Clip
            rect.Y = rect.Y + args.Origin.Y
            rect.Height = _rowHeight
            Dim style As ColorScheme = _themeSet(args.Track)
            If _origin IsNot Nothing Then
                style.BackColor = Color.FromArgb(If(args.Track = ArtworkRenderer.Inactive, 160, 225), style.BackColor)
            End If
            style.FillBackground(args.Graphics, rect)
            If style.BorderColor <> style.BackColor Then
                ' The border rectangle starts at -1 and is 2 pixels wider than the row, so its
                ' left and right edges fall outside the control.
                style.DrawBorder(args.Graphics, New Rectangle(-1, rect.Y, rect.Width + 2, rect.Height))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the tinted icons for selected rows in full-row mode, where the row background changes,
    ''' and the plain icons otherwise. Expanded and collapsed icons get different horizontal
    ''' offsets. The icon is centred in _rowHeight, and larger base units add (BaseUnit - 16) \ 2.
    ''' </summary>
    Protected Sub PaintExpandIcon(ByVal args As PaintContext, ByVal selectedLocation As Point)
        Dim node As CheckTree.NodeHandle = args.Theme
        Dim image As Bitmap
        If FullRowHighlight AndAlso node.IsSelected() Then
            image = If(node.IsMarked(), _expandedIcons(CInt(args.Track)), _collapsedIcons(CInt(args.Track)))
        Else
            image = If(node.IsMarked(), IconResources.ExpandedIcon, IconResources.CollapsedIcon)
        End If
        Dim imageLocation As New Point(selectedLocation.X + If(node.IsMarked(), DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(6)) + (DisplayScale.BaseUnit - 16) \ 2, selectedLocation.Y + args.Origin.Y + DisplayScale.ScaleTable(2) - 2 + (_rowHeight - image.Height) \ 2)
        If node.IsMarked() Then
            imageLocation.Y = imageLocation.Y - DisplayScale.ScaleTable(1)
        End If
        args.Graphics.DrawImage(image, imageLocation)
    End Sub

    Protected Overridable Sub OnAfterPaintItem(ByVal args As PaintContext, ByVal textBounds As Rectangle)

    End Sub

    ''' <summary>
    ''' Shows the full label as a tooltip only when the text runs past the client width, which means
    ''' it is drawn cut off with an ellipsis.
    ''' </summary>
    Protected Overrides Sub OnHover(ByVal e As MouseEventArgs)
        Dim node As CheckTree.NodeHandle = GetNodeAt(e.Location)
        If node IsNot Nothing Then
            If GetTextStart(node) + node.GetTextWidth() > Me.ClientRectangle().Width Then
                ShowTooltip(node.GetText(), Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Commits any open edit and stops the slow-click timer before handling the press. Clicks on
    ''' the expander area fail IsSelectable and leave the selection alone here, because OnMouseClick
    ''' toggles those rows instead.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If _labelEditor IsNot Nothing AndAlso _labelEditor.GetEnabled() Then
            EndLabelEdit(True)
        End If
        _mouseSelectPending = False
        _mouseDownNode = GetSelectedNode()
        MyBase.OnMouseDown(e)
        _editTimer.Stop()
        Dim node As CheckTree.NodeHandle = Nothing
        If HitTest(e.Location, node) <> -1 AndAlso IsSelectable(node, e.Location) Then
            ' An unselected node is selected at once. For a right click the NodeSelected event
            ' fires only when _selectOnRightClick is set.
            If Not node.IsSelected() Then
                If e.Button <> MouseButtons.Right Then
                    ChangeSelection(node, False, True)
                Else
                    ChangeSelection(node, False, _selectOnRightClick)
                End If
            ElseIf e.Button = MouseButtons.Left Then
                ' A plain left press on a node that is already selected keeps a multi-selection
                ' intact and hands off to OnLongPress. With modifiers and focus, ChangeSelection
                ' applies the Control, Alt or Shift rule.
                If ModifierKeys = Keys.None Then
                    _mouseSelectPending = True
                    OnLongPress()
                ElseIf Me.Focused Then
                    ChangeSelection(node, False, True)
                End If
            End If
        End If
        If KeepEnabled Then
            FocusControl()
        End If
    End Sub

    Protected Overridable Sub OnLongPress()

    End Sub

    ''' <summary>
    ''' Left clicks on the expander slot, or anywhere IsSelectable rejects, toggle expandable nodes,
    ''' and Shift+click opens or closes the whole branch. Clicks on the check box slot flip the
    ''' check with cascade. Other left clicks raise NodeMouse, and a plain click on the text of the
    ''' node clicked last starts the slow-click edit timer.
    ''' </summary>
    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        Dim node As CheckTree.NodeHandle = GetNodeAt(e.Location)
        If node IsNot Nothing Then
            EnsureVisible(node, 0)
            If e.Button = MouseButtons.Left Then
                Dim num As Integer = GetLevelIndent(node)
                If e.X >= num AndAlso e.X < num + DisplayScale.BaseUnit + _checkBoxSpace OrElse Not IsSelectable(node, e.Location) Then
                    If node.HasChildrenOrExpandable() OrElse node.IsExpandable() Then
                        ToggleNode(node, (ModifierKeys And Keys.Shift) = Keys.Shift)
                        Return
                    End If
                Else
                    ' The check box zone runs from the end of the expander zone to two BaseUnits
                    ' past the level indent.
                    If ShowCheckBoxes AndAlso e.X > num + DisplayScale.BaseUnit + _checkBoxSpace AndAlso e.X < num + DisplayScale.BaseUnit + DisplayScale.BaseUnit Then
                        node.SetCheckedCascade(Not node.IsChecked())
                        Me.Invalidate()
                        Return
                    End If
                    OnNodeMouseDown(New MouseEventInfo(node, e.Button, e.Location))
                    ' Only a plain click on the text counts toward slow-click editing. Other
                    ' clicks leave _lastClickedNode unchanged.
                    If ModifierKeys = Keys.None AndAlso e.X >= GetTextStart(node) Then
                        If _lastClickedNode IsNot Nothing AndAlso node.GetIndex() = _lastClickedNode.GetIndex() AndAlso EditOnSlowClick Then
                            _editTimer.Start()
                        End If
                        _lastClickedNode = node
                        Return
                    End If
                End If
            ElseIf e.Button = MouseButtons.Middle Then
                Dim num As Integer = GetLevelIndent(node)
                If e.X >= num AndAlso IsSelectable(node, e.Location) Then
                    OnNodeMouseDown(New MouseEventInfo(node, e.Button, e.Location))
                End If
            End If
        End If
    End Sub

    Protected Overridable Sub OnNodeMouseDown(ByVal args As MouseEventInfo)
        RaiseEvent NodeMouse(Me, args)
    End Sub

    ''' <summary>
    ''' Stops the slow-click timer first, so double-clicking a node never opens the label editor.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        _editTimer.Stop()
        MyBase.OnMouseDoubleClick(e)
        Dim node As CheckTree.NodeHandle = GetNodeAt(e.Location)
        If node IsNot Nothing Then
            OnNodeDoubleClick(New MouseEventInfo(node, e.Button, e.Location))
        End If
    End Sub

    Protected Overridable Sub OnNodeDoubleClick(ByVal args As MouseEventInfo)

    End Sub

    ''' <summary>
    ''' One-shot: the timer stops itself, and EditOnSlowClick is checked again in case it changed
    ''' while the timer was running.
    ''' </summary>
    Private Sub EditTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        _editTimer.Stop()
        If EditOnSlowClick Then
            BeginLabelEdit(_lastClickedNode)
        End If
    End Sub

    ''' <summary>
    ''' Acts as a right click on the selected row: X is 0 and Y is the row's bottom pixel line, so
    ''' GetNodeAt resolves to that node.
    ''' </summary>
    Protected Overrides Sub OnContextMenuKey()
        Dim selectedNode As CheckTree.NodeHandle = GetSelectedNode()
        If selectedNode IsNot Nothing Then
            EnsureVisible(selectedNode, 0)
            OnMouseClick(New MouseEventArgs(MouseButtons.Right, 0, 0, GetNodeBounds(selectedNode).Bottom - 1, 0))
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        ' The Apps key and Shift+F10 go straight to the base handler.
        If e.KeyCode <> Keys.Apps AndAlso e.KeyData <> (Keys.Shift Or Keys.F10) Then
            ' num is the row step. Arrow, page and Home/End keys set it, and the shared loop below
            ' applies it. With Shift held, ChangeSelection extends the range from the anchor.
            If SelectionMode <> System.Windows.Forms.SelectionMode.None AndAlso (ModifierKeys = Keys.None OrElse ModifierKeys = Keys.Shift) Then
                Dim num As Integer = 0
                Dim num2 As Integer
                Select Case e.KeyCode
                    Case Keys.Up
                        num = -1
                    Case Keys.Left
                        num = 0
                        Dim selectedNode As CheckTree.NodeHandle = GetSelectedNode()
                        Dim parentNode As CheckTree.NodeHandle
                        If selectedNode IsNot Nothing Then
                            ' Left collapses an expanded node. Otherwise it moves to the parent,
                            ' unless the parent is at depth 0.
                            If Not selectedNode.IsMarked() Then
                                parentNode = selectedNode.GetParent()
                                If parentNode IsNot Nothing AndAlso parentNode.GetDepth() > 0 Then
                                    ChangeSelection(parentNode, True, True)
                                End If
                            Else
                                ToggleNode(selectedNode, False)
                            End If
                        End If
                    Case Keys.Down
                        num = 1
                    Case Keys.Right
                        num = 0
                        Dim selectedNode As CheckTree.NodeHandle = GetSelectedNode()
                        If selectedNode IsNot Nothing Then
                            ' Right expands a collapsed node that has children, or an expandable
                            ' node with none. It then steps one row down into the first child when
                            ' children are present.
                            If selectedNode.GetChildCount() = 0 AndAlso selectedNode.IsExpandable() OrElse selectedNode.GetChildCount() > 0 AndAlso Not selectedNode.IsMarked() Then
                                ToggleNode(selectedNode, False)
                            End If
                            If selectedNode.GetChildCount() > 0 Then
                                num = 1
                            End If
                        End If
                    Case Keys.PageUp
                        num = -GetVisibleRowCount()
                    Case Keys.PageDown
                        num = GetVisibleRowCount()
                    Case Keys.Home
                        ' Home and End step by the full row count, and the clamping below stops
                        ' the step at the first or last row.
                        num = -_totalRows
                    Case Keys.End
                        num = _totalRows
                    Case Keys.Delete
                        OnDeleteKey()
                    Case Else
                        If e.KeyCode <> Keys.Space OrElse Not ShowCheckBoxes Then
                            ' Other keys return before the base handler runs, unless check boxes
                            ' are shown and the key is Space, which flips the selected node's
                            ' check with cascade.
                            Return
                        End If
                        e.SuppressKeyPress = True
                        e.Handled = True
                        Dim selectedNode2 As CheckTree.NodeHandle = GetSelectedNode()
                        If selectedNode2 IsNot Nothing Then
                            selectedNode2.SetCheckedCascade(Not selectedNode2.IsChecked())
                            Me.Invalidate()
                        End If
                End Select
                If num <> 0 Then
                    Dim selectedNodeId As Integer = GetSelectedIndex()
                    num2 = selectedNodeId
                    ' Steps by num until IsSelectable accepts the row. Going past either end
                    ' clamps the position and reverses the direction. For example, from row 3 with
                    ' PageUp over 10 rows, the position clamps to 0 and then moves down until a
                    ' selectable row is found. With nothing selected the start is -1, so Down
                    ' lands on row 0.
                    Do
                        num2 += num
                        If num2 < 0 Then
                            num = 1
                            num2 = 0
                        ElseIf num2 >= _totalRows Then
                            num = -1
                            num2 = _totalRows - 1
                        End If
                    Loop While Not IsSelectable(num2)
                    ' Re-selects the same row when several rows are selected, which lets an arrow
                    ' key reduce a plain multi-selection to one row.
                    If num2 <> selectedNodeId OrElse _nodeStore.Selection.GetCount() > 1 Then
                        ChangeSelection(_nodeStore.GetNodeAt(num2), True, True)
                    End If
                End If
                e.Handled = True
            ElseIf ModifierKeys = Keys.Control Then
                Dim node As CheckTree.NodeHandle = GetSelectedNode()
                If node IsNot Nothing Then
                    Dim keyCode As Keys = e.KeyCode
                    If keyCode = Keys.Left OrElse keyCode = Keys.Right Then
                        Me.Cursor = Cursors.WaitCursor
                        ' Ctrl+Left and Ctrl+Right collapse or expand the whole branch on a
                        ' background task under _syncRoot. Scroll bars, repaint and the cursor
                        ' reset are marshalled back to the UI thread.
                        Task.Factory.StartNew(
                            Sub()
                                SyncLock _syncRoot
                                    SetExpandedRecursive(node, e.KeyCode = Keys.Right)
                                    Program.InvokeOnUi(New MethodInvoker(
                                        Sub()
                                            UpdateScrollBars()
                                            Me.Invalidate()
                                            Me.Cursor = Cursors.Default
                                        End Sub))
                                End SyncLock
                            End Sub)
                    End If
                End If
                e.Handled = True
            End If
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overridable Sub OnDeleteKey()

    End Sub

    ''' <summary>
    ''' Each printable character starts a fresh search on its own. PartialMatch is used when
    ''' type-ahead is allowed. Every key press is marked handled.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If Not Char.IsControl(e.KeyChar) Then
            _typedText = CStr(e.KeyChar)
            SelectNodeByKey(_typedText, If(_allowTypeAhead, TreeFlags.PartialMatch, TreeFlags.None))
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Packs the tree state into ListViewState fields: SortColumn holds TopIndex, Rows holds
    ''' GetAllPaths, and Headers holds the selected node's path.
    ''' </summary>
    Public Function GetViewState(ByVal order As SortOrder) As ListViewState
        Return New ListViewState() With {
            .SortColumn = TopIndex,
            .Rows = _nodeStore.GetAllPaths(),
            .SortDirection = order,
            .Headers = GetSelectedNodeValues()
        }
    End Function

    ''' <summary>
    ''' The order matters: the stored paths are applied first so their rows exist, then TopIndex is
    ''' restored, and then the selection is found by path among those rows.
    ''' </summary>
    Public Sub SetViewState(ByVal sortInfo As ListViewState)
        FindNodeByValues(sortInfo.Rows, sortInfo.SortDirection, False)
        TopIndex = sortInfo.SortColumn
        SelectByPath(sortInfo.Headers, sortInfo.SortDirection)
    End Sub

    Public Sub SetColumnHeaders(ByVal items As IList(Of TreeItem))
        Nodes.RootNode.SetChildren(items, True)
    End Sub

    ''' <summary>
    ''' SearchSorted receives RaiseNodeChanging as its node callback. Rows are recounted afterwards
    ''' whatever the result, and the found node is selected only when requested, without raising
    ''' NodeSelected.
    ''' </summary>
    Public Function FindNodeByValues(ByVal paths As List(Of String()), ByVal order As SortOrder, ByVal selectFirstNode As Boolean) As Boolean
        Dim node As CheckTree.NodeHandle = Nothing
        Dim flag As Boolean = _nodeStore.SearchSorted(paths, order, New NodeEventHandler(AddressOf RaiseNodeChanging), node)
        If flag Then
            If selectFirstNode Then
                ChangeSelection(node, True, False)
            End If
        End If
        UpdateScrollBars()
        Return flag
    End Function

    ''' <summary>
    ''' Builds the selected node's path, one entry per level, filled from the deepest level up by
    ''' following parents. Each entry is the node's key, or its text when the key is Nothing. For
    ''' example, a depth-2 node gives three entries: grandparent, parent, node.
    ''' </summary>
    Public Function GetSelectedNodeValues() As String()
        Dim strs As String()
        If _nodeStore.Selection.GetCount() = 0 Then
            strs = Nothing
        Else
            Dim item As CheckTree.NodeHandle = _nodeStore.Selection.GetItem(0)
            Dim strs1 As String() = New String(item.GetDepth()) {}
            For num As Integer = item.GetDepth() To 0 Step -1
                strs1(num) = If(item.GetKey(), item.GetText())
                item = item.GetParent()
            Next
            strs = strs1
        End If
        Return strs
    End Function

    ''' <summary>
    ''' A missing path, or one FindInsertionPoint cannot resolve, clears the selection.
    ''' </summary>
    Private Sub SelectByPath(ByVal fieldValues As String(), ByVal order As SortOrder)
        Dim node As CheckTree.NodeHandle = Nothing
        Dim num As Integer = 0
        If fieldValues Is Nothing OrElse Not _nodeStore.FindInsertionPoint(fieldValues, order, node, num) Then
            ChangeSelection(Nothing, True, True)
            Return
        End If
        ChangeSelection(node, True, True)
    End Sub

    ''' <summary>
    ''' Applies a click or key to the selection. Modifier keys count only in multi-select mode, and
    ''' any modifier combination not listed leaves the selection unchanged. Passing Nothing clears
    ''' the selection without a repaint or event.
    ''' </summary>
    Private Sub ChangeSelection(ByVal selectedNode As CheckTree.NodeHandle, ByVal bringNodeIntoView As Boolean, ByVal triggerSelectChange As Boolean)
        If selectedNode Is Nothing Then
            _nodeStore.Selection.Clear()
            Return
        End If
        If bringNodeIntoView Then
            EnsureVisible(selectedNode, 0)
        End If
        Dim startId As Integer
        Dim keys As Keys = If(SelectionMode = System.Windows.Forms.SelectionMode.One OrElse Not IsMultiSelectMode(selectedNode), Keys.None, ModifierKeys)
        Select Case keys
            Case Keys.None
                SetSingleSelection(selectedNode, triggerSelectChange)
                Return
            ' Control only adds. A node that is already selected stays selected and no event is
            ' raised.
            Case Keys.Control
                If _nodeStore.Selection.Contains(selectedNode) Then
                    Return
                End If
                _nodeStore.Selection.Add(selectedNode)
                Me.Invalidate()
                If Not triggerSelectChange Then
                    Return
                End If
                RaiseNodeSelected(New TrackSelectionEventArgs(selectedNode))
                Return
            ' Alt toggles the node in or out of the selection.
            Case Keys.Alt
                If Not _nodeStore.Selection.Contains(selectedNode) Then
                    _nodeStore.Selection.Add(selectedNode)
                Else
                    _nodeStore.Selection.Remove(selectedNode)
                End If
                Me.Invalidate()
                If Not triggerSelectChange Then
                    Return
                End If
                RaiseNodeSelected(New TrackSelectionEventArgs(selectedNode))
                Return
            ' Shift selects every row from the anchor to the node, in either order, and drops
            ' selected rows outside that range. The anchor is not moved, so later Shift-clicks
            ' pivot around the same row. For example, with the anchor on row 2 and a click on row
            ' 5, rows 2 to 5 end up selected. A repaint and event follow only if something
            ' changed.
            Case Keys.Shift
                Dim handled As Boolean = False
                Dim nodeId As Integer = selectedNode.GetIndexInParent()
                startId = Nodes.IndexOfNode(_anchorIndex)
                If startId = -1 Then
                    startId = 0
                End If
                Dim endId As Integer
                If nodeId >= startId Then
                    endId = nodeId
                Else
                    endId = startId
                    startId = nodeId
                End If
                Dim nodeToRemove As New List(Of CheckTree.NodeHandle)()
                ' Removals are collected first and applied after the loop, so the selection is not
                ' changed while it is being enumerated.
                For Each unselectNode As CheckTree.NodeHandle In _nodeStore.Selection
                    Dim studyNodeId As Integer = unselectNode.GetIndexInParent()
                    If studyNodeId < startId OrElse studyNodeId > endId Then
                        handled = True
                        nodeToRemove.Add(unselectNode)
                    End If
                Next
                For Each unselectNode As CheckTree.NodeHandle In nodeToRemove
                    _nodeStore.Selection.Remove(unselectNode)
                Next
                For keyId As Integer = startId To endId
                    Dim rangeNode As CheckTree.NodeHandle = _nodeStore.GetNodeAt(keyId)
                    If Not _nodeStore.Selection.Contains(rangeNode) Then
                        handled = True
                        _nodeStore.Selection.Add(rangeNode)
                    End If
                Next
                If handled Then
                    Me.Invalidate()
                    If triggerSelectChange Then
                        RaiseNodeSelected(New TrackSelectionEventArgs(selectedNode))
                    End If
                End If
        End Select
    End Sub

    Protected Sub SetSingleSelection(ByVal node As CheckTree.NodeHandle)
        SetSingleSelection(node, False)
    End Sub

    ''' <summary>
    ''' Clearing repaints only when something was selected and never raises an event. A node that is
    ''' already the sole selection is left as is. Any other node replaces the selection and becomes
    ''' the Shift anchor.
    ''' </summary>
    Public Sub SetSingleSelection(ByVal node As CheckTree.NodeHandle, ByVal triggerSelectChange As Boolean)
        If node Is Nothing Then
            If _nodeStore.Selection.GetCount() > 0 Then
                _nodeStore.Selection.Clear()
                Me.Invalidate()
                Return
            End If
        ElseIf _nodeStore.Selection.GetCount() <> 1 OrElse Not node.IsSelected() Then
            _anchorIndex = node.GetIndex()
            _nodeStore.Selection.Clear()
            _nodeStore.Selection.Add(node)
            Me.Invalidate()
            If triggerSelectChange Then
                RaiseNodeSelected(New TrackSelectionEventArgs(node))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rows are recounted before scrolling, so EnsureVisible works on the current row set. One row
    ''' of margin is kept below the node.
    ''' </summary>
    Public Sub SelectAndScroll(ByVal node As CheckTree.NodeHandle)
        UpdateScrollBars()
        SetSingleSelection(node, False)
        If node IsNot Nothing Then
            EnsureVisible(node, 1)
        End If
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' When FindByText finds a node, its collapsed ancestors are expanded from the nearest one
    ''' upward, stopping at the first one already expanded. Rows are then recounted, the node is
    ''' scrolled to the top and selected with an event, and OnSelectionChanged runs.
    ''' </summary>
    Public Function SelectNodeByKey(ByVal lastKeys As String, ByVal flags As TreeFlags) As Boolean
        Dim found As Boolean
        Dim node As CheckTree.NodeHandle = Nothing
        Dim i As Integer = 0
        If Not _nodeStore.FindByText(lastKeys, flags, node, i) Then
            found = False
        Else
            Dim parent As CheckTree.NodeHandle = node.GetParent()
            If parent IsNot Nothing AndAlso Not parent.IsMarked() Then
                Do
                    parent.SetMarked(True)
                    parent = parent.GetParent()
                Loop While parent IsNot Nothing AndAlso Not parent.IsMarked()
                UpdateScrollBars()
            End If
            EnsureVisible(node, Integer.MinValue)
            SetSingleSelection(node, True)
            OnSelectionChanged()
            found = True
        End If
        Return found
    End Function

    Protected Overridable Sub OnSelectionChanged()

    End Sub

    Protected Overridable Sub OnNodeEditing(ByVal args As NodeEditingArgs)

    End Sub

    Protected Overridable Sub OnNodeEdited(ByVal args As ToggleableItem)

    End Sub

    ''' <summary>
    ''' OnNodeEditing can veto the edit and runs even for Nothing. The editor is created once and
    ''' then reused, and it is placed over the row from the text start to the right edge.
    ''' </summary>
    Public Overridable Sub BeginLabelEdit(ByVal touchNode As CheckTree.NodeHandle)
        Dim editingArgs As New NodeEditingArgs(touchNode)
        OnNodeEditing(editingArgs)
        If touchNode IsNot Nothing AndAlso Not editingArgs.Cancel Then
            If _labelEditor Is Nothing Then
                _labelEditor = New TextBoxControl() With {
                    .BackColor = _themeSet.Normal.BlendWithBack(0.25),
                    .ForeColor = _themeSet.Normal.AccentColor
                }
                AddHandler _labelEditor.KeyDown, AddressOf LabelEditor_KeyDown
                ' On losing focus the edit is committed only while Tag still holds a node.
                ' EndLabelEdit clears Tag first, so focus lost during removal does not commit
                ' twice.
                _labelEditor.AddLostFocusHandler(
                    Sub(sender As Object, e As EventArgs)
                        If _labelEditor.Tag IsNot Nothing Then
                            EndLabelEdit(True)
                        End If
                    End Sub)
            End If
            Dim nodePosition As Rectangle = GetNodeBounds(touchNode)
            ' Rows close to one text line get thin padding, and taller rows get ScaleTable(2)
            ' above and below.
            If nodePosition.Height <= DisplayScale.LineHeight + DisplayScale.ScaleTable(3) Then
                _labelEditor.ContentPadding = New Padding(2, 0, 2, 1)
            Else
                _labelEditor.ContentPadding = New Padding(2, DisplayScale.ScaleTable(2), 2, DisplayScale.ScaleTable(2))
            End If
            nodePosition.X = GetTextStart(touchNode)
            nodePosition.Width = Me.ClientRectangle().Width - nodePosition.X
            _labelEditor.Bounds = nodePosition
            _labelEditor.Tag = touchNode
            _labelEditor.Text = touchNode.GetText()
            _labelEditor.MarkSuppressed()
            Me.Controls.Add(_labelEditor)
            _labelEditor.SetEnabled(True)
            _labelEditor.BringForward()
            _labelEditor.FocusControl()
        End If
    End Sub

    ''' <summary>
    ''' Needs an active editor whose Tag holds the node. The node text is written on every commit,
    ''' and OnNodeEdited reports whether it differs from before. A cancelled edit is reported as
    ''' unchanged.
    ''' </summary>
    Protected Sub EndLabelEdit(ByVal commitEdit As Boolean)
        Dim node As CheckTree.NodeHandle = DirectCast(_labelEditor.Tag, CheckTree.NodeHandle)
        _labelEditor.Tag = Nothing
        Me.Controls.Remove(_labelEditor)
        _labelEditor.SetEnabled(False)
        Dim isValueModified As Boolean = False
        If commitEdit Then
            isValueModified = node.GetText() <> _labelEditor.Text
            node.SetText(_labelEditor.Text)
        End If
        OnNodeEdited(New ToggleableItem(node, isValueModified))
    End Sub

    ''' <summary>
    ''' Tab and Enter commit. Escape and Ctrl+Z cancel. These keys are suppressed so the text box
    ''' does not act on them too.
    ''' </summary>
    Private Sub LabelEditor_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Tab, Keys.Return
                e.Handled = True
                e.SuppressKeyPress = True
                EndLabelEdit(True)
                Return
            Case Keys.Escape
                e.Handled = True
                e.SuppressKeyPress = True
                EndLabelEdit(False)
                Return
            Case Keys.Z
                If e.Control Then
                    e.Handled = True
                    e.SuppressKeyPress = True
                    EndLabelEdit(False)
                End If
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Needs a selected node, which becomes the parent. Matches against the parent's children
    ''' ignore case, and the scan restarts after each clash. For example, if "New" and "New (2)"
    ''' exist, the result is "New (3)". The node comes from CreateNode, is selected and scrolled
    ''' into view, and editing starts on it.
    ''' </summary>
    Public Function AddNodeWithUniqueName(ByVal name As String) As CheckTree.NodeHandle
        Dim i As Integer
        Dim firstSelectedNode As CheckTree.NodeHandle = GetSelectedNode()
        Dim newValue As String = name
        Dim num2 As Integer = 1
        Dim newSelectedNode As CheckTree.NodeHandle
        Dim flag2 As Boolean
        Do
            flag2 = False
            For i = 0 To firstSelectedNode.GetChildCount() - 1
                If String.Compare(firstSelectedNode.GetChild(i).GetText(), newValue, StringComparison.OrdinalIgnoreCase) = 0 Then
                    flag2 = True
                    num2 += 1
                    newValue = name & " (" & num2 & ")"
                    Exit For
                End If
            Next
        Loop While flag2
        newSelectedNode = CreateNode(firstSelectedNode, newValue)
        SetSingleSelection(newSelectedNode, False)
        UpdateScrollBars()
        EnsureVisible(newSelectedNode, 1)
        Me.Invalidate()
        FocusControl()
        BeginLabelEdit(GetSelectedNode())
        Return newSelectedNode
    End Function

    ''' <summary>
    ''' The base returns Nothing, so AddNodeWithUniqueName needs a derived class that creates the
    ''' node.
    ''' </summary>
    Protected Overridable Function CreateNode(ByVal parentSelectedNode As CheckTree.NodeHandle, ByVal newValue As String) As CheckTree.NodeHandle
        Return Nothing
    End Function

    ''' <summary>
    ''' The next node is read before removal. When there is none, the selection is cleared. No
    ''' NodeSelected event is raised.
    ''' </summary>
    Public Overridable Function RemoveNode(ByVal node As CheckTree.NodeHandle) As CheckTree.NodeHandle
        Dim newSelectedNode As CheckTree.NodeHandle = node.GetNextNode()
        node.Remove()
        SetSingleSelection(newSelectedNode)
        UpdateScrollBars()
        If GetSelectedNode() IsNot Nothing Then
            EnsureVisible(GetSelectedNode(), 1)
        End If
        Me.Invalidate()
        Return newSelectedNode
    End Function

    ''' <summary>
    ''' Raises NodeDragged for the node under the pointer, and only when drops are allowed.
    ''' </summary>
    Protected Overrides Sub OnDragRequested(ByVal e As MouseEventArgs)
        If Me.AllowDrop Then
            Dim node As CheckTree.NodeHandle = GetNodeAt(e.Location)
            If node IsNot Nothing Then
                RaiseEvent NodeDragged(Me, New TrackSelectionEventArgs(node))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts a drag with no target highlighted and takes the drop effect from OnDragQuery.
    ''' </summary>
    Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
        MyBase.OnDragEnter(e)
        _dropTargetNode = Nothing
        Dim node As CheckTree.NodeHandle = Nothing
        HitTest(Me.PointToClient(New Point(e.X, e.Y)), node)
        Dim dragOverEventArgs As New ExtendedDragEventArgs(e, node)
        OnDragQuery(dragOverEventArgs)
        e.Effect = dragOverEventArgs.Effect
    End Sub

    ''' <summary>
    ''' Clears the drop highlight once the drag is dropped or cancelled.
    ''' </summary>
    Protected Overrides Sub OnQueryContinueDrag(ByVal e As QueryContinueDragEventArgs)
        MyBase.OnQueryContinueDrag(e)
        If _dropTargetNode IsNot Nothing AndAlso e.Action <> DragAction.Continue Then
            SetDropHighlight(_dropTargetNode, _dropTargetRow, False)
        End If
    End Sub

    ''' <summary>
    ''' OnDragQuery sets the effect. If it marks the event handled, nothing else happens. Otherwise
    ''' the view auto-scrolls when the pointer is on the top row or within the bottom row height, a
    ''' collapsed target opens after one second of rest, and the drop highlight follows the pointer.
    ''' </summary>
    Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
        MyBase.OnDragOver(e)
        Dim node As CheckTree.NodeHandle = Nothing
        Dim slideDelay As Integer
        Dim slideScrollRateByNode As Integer
        Dim dragOverEventArgs As ExtendedDragEventArgs
        Dim boolScrollStartPosCondition As Boolean
        Dim hilite As Boolean
        Dim hitCoordinate As Integer
        Dim boolScrollEndPosCondition As Boolean
        Dim dateCheck As Long
        Dim clientPoint As Point = Me.PointToClient(New Point(e.X, e.Y))
        hitCoordinate = HitTest(clientPoint, node)
        dragOverEventArgs = New ExtendedDragEventArgs(e, node)
        OnDragQuery(dragOverEventArgs)
        e.Effect = dragOverEventArgs.Effect
        If Not dragOverEventArgs.Handled Then
            If node Is Nothing Then
                If _dropTargetNode IsNot Nothing Then
                    SetDropHighlight(_dropTargetNode, _dropTargetRow, False)
                    Return
                End If
            Else
                ' The top edge counts only when the view can scroll up, and the bottom edge only
                ' when there are more rows than fit.
                boolScrollStartPosCondition = hitCoordinate <= TopIndex AndAlso TopIndex > 0
                boolScrollEndPosCondition = clientPoint.Y >= Me.ClientRectangle().Height - _rowHeight AndAlso _totalRows > GetVisibleRowCount()
                slideDelay = 0
                If boolScrollStartPosCondition OrElse boolScrollEndPosCondition Then
                    ' The first edge event scrolls one row after a 50 ms delay. After that, with t
                    ' the elapsed milliseconds, the delay is 50 - t \ 50 and the step is 5 - delay
                    ' \ 10. For example, at t = 1000 the delay is 30 and the step is 2. Past 2250
                    ' ms it stays at 5 rows every 5 ms.
                    If _scrollStartTicks = Long.MinValue Then
                        slideDelay = 50
                        _scrollStartTicks = DateTime.UtcNow.Ticks
                        slideScrollRateByNode = 1
                    Else
                        dateCheck = (DateTime.UtcNow.Ticks - _scrollStartTicks) \ 10000L
                        If dateCheck > 2250L Then
                            slideDelay = 5
                            slideScrollRateByNode = 5
                        Else
                            slideDelay = 50 - CInt(dateCheck \ 50L)
                            slideScrollRateByNode = 5 - slideDelay \ 10
                        End If
                    End If
                    If boolScrollStartPosCondition Then
                        TopIndex -= slideScrollRateByNode
                    Else
                        TopIndex += slideScrollRateByNode
                    End If
                Else
                    _scrollStartTicks = Long.MinValue
                End If
                ' Hover time restarts whenever the target changes or the view scrolls, so only a
                ' pointer resting on one row opens it.
                hilite = Not IsSameNode(node, _dropTargetNode) OrElse boolScrollStartPosCondition OrElse boolScrollEndPosCondition
                If hilite Then
                    _hoverStartTicks = DateTime.UtcNow.Ticks
                Else
                    If (DateTime.UtcNow.Ticks - _hoverStartTicks) \ 10000L > 1000L Then
                        If Not node.IsMarked() Then
                            ToggleNode(node, False)
                        End If
                        _hoverStartTicks = DateTime.UtcNow.Ticks
                    End If
                End If
                If _dropTargetNode IsNot Nothing Then
                    If hilite Then
                        SetDropHighlight(_dropTargetNode, _dropTargetRow, False)
                    End If
                End If
                If node IsNot Nothing Then
                    If hilite Then
                        SetDropHighlight(node, hitCoordinate, True)
                        ' Paints at once, because the Sleep below would otherwise hold back the
                        ' repaint.
                        Me.Update()
                    End If
                End If
                If slideDelay > 0 Then
                    ' The sleep blocks the UI thread to pace repeated drag-over events.
                    Threading.Thread.Sleep(slideDelay)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The base refuses every drop when AllowDrop is off. Otherwise it offers Move.
    ''' </summary>
    Protected Overridable Sub OnDragQuery(ByVal e As ExtendedDragEventArgs)
        If Not Me.AllowDrop Then
            e.Handled = True
            Return
        End If
        e.Effect = DragDropEffects.Move
    End Sub

    Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)
        MyBase.OnDragLeave(e)
        If _dropTargetNode IsNot Nothing Then
            _dropTargetRow = -1
            _dropTargetNode = Nothing
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Called after a drop. Unless the target is the selected node, it flashes the target for 300
    ''' ms, pumping messages so the flash is seen, and then clears the target.
    ''' </summary>
    Protected Sub FinishDragOver()
        If _dropTargetNode IsNot Nothing Then
            Dim node As CheckTree.NodeHandle = GetSelectedNode()
            If node Is Nothing OrElse _dropTargetNode.GetIndex() <> node.GetIndex() Then
                _flashNode = _dropTargetNode
                Me.Refresh()
                Threading.Thread.Sleep(300)
                Application.DoEvents()
                _flashNode = Nothing
            End If
            _dropTargetNode = Nothing
            _dropTargetRow = -1
            Me.Invalidate()
        End If
    End Sub

    Private Sub SetDropHighlight(ByVal newNode As CheckTree.NodeHandle, ByVal newNodeCoordinate As Integer, ByVal highlight As Boolean)
        If highlight Then
            _dropTargetNode = newNode
            _dropTargetRow = newNodeCoordinate
        Else
            _dropTargetNode = Nothing
            _dropTargetRow = -1
        End If
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Changes only nodes whose expanded state differs from the wanted one. Expanding raises
    ''' NodeChanging before marking, as ToggleNode does for unloaded nodes. The recursion then
    ''' visits the children as they stand after that event. It runs on a background task from
    ''' OnKeyDown.
    ''' </summary>
    Private Sub SetExpandedRecursive(ByVal branch As CheckTree.NodeHandle, ByVal expand As Boolean)
        If branch.IsMarked() = Not expand Then
            Dim nodeStateChangeArgs As New TrackSelectionEventArgs(branch)
            If branch.IsMarked() Then
                branch.SetMarked(False)
                OnNodeCollapsed(nodeStateChangeArgs)
            Else
                RaiseNodeChanging(nodeStateChangeArgs)
                branch.SetMarked(True)
                OnNodeExpanded(nodeStateChangeArgs)
            End If
        End If
        For i As Integer = 0 To branch.GetChildCount() - 1
            SetExpandedRecursive(branch.GetChild(i), expand)
        Next
    End Sub

    ''' <summary>
    ''' Collapses a marked node, otherwise expands it. Expansion is immediate for nodes that have
    ''' children or are not expandable. An unloaded expandable node first gets NodeChanging, either
    ''' inline or, with _asyncLoad, on a background task that finishes the expansion on the UI
    ''' thread.
    ''' </summary>
    Protected Sub ToggleNode(ByVal selected As CheckTree.NodeHandle, ByVal expandAllSubBranchNodes As Boolean)
        Dim args As New TrackSelectionEventArgs(selected)
        Dim selectedChildren As List(Of CheckTree.NodeHandle)
        If selected.IsMarked() Then
            selected.SetMarked(False)
            ' Shift also collapses every expanded descendant, so the branch reopens one level at a
            ' time.
            If expandAllSubBranchNodes Then
                CollapseChildren(selected)
            End If
            selectedChildren = New List(Of CheckTree.NodeHandle)()
            ' Selected nodes that IsDescendantOf links to the collapsed node are deselected, and
            ' the collapsed node is selected in their place.
            For Each selectedNode As CheckTree.NodeHandle In _nodeStore.Selection
                If selected.IsDescendantOf(selectedNode) Then
                    selectedChildren.Add(selectedNode)
                End If
            Next
            If selectedChildren.Count > 0 Then
                For Each child As CheckTree.NodeHandle In selectedChildren
                    child.SetSelected(False)
                Next
                selected.SetSelected(True)
            End If
            UpdateScrollBars()
            OnNodeCollapsed(args)
            Me.Invalidate()
            Return
        End If
        ' An expandable node with no children falls through to the loading path below. ExpandNode
        ' does nothing but repaint for a node without children.
        If selected.GetChildCount() > 0 OrElse Not selected.IsExpandable() Then
            If expandAllSubBranchNodes Then
                ExpandLoadedChildren(selected)
            End If
            ExpandNode(selected, args)
            Return
        End If
        If Not _asyncLoad Then
            RaiseNodeChanging(args)
            ExpandNode(selected, args)
            Me.Cursor = Cursors.Default
            Return
        End If
        Task.Factory.StartNew(
            Sub()
                SyncLock _syncRoot
                    RaiseNodeChanging(args)
                    Program.InvokeOnUiWhenReady(
                        Sub()
                            ExpandNode(selected, args)
                            Me.Cursor = Cursors.Default
                        End Sub)
                End SyncLock
            End Sub)
    End Sub

    ''' <summary>
    ''' Recurses only into expanded children, because collapsed branches have no expanded
    ''' descendants to reset here.
    ''' </summary>
    Private Sub CollapseChildren(ByVal node As CheckTree.NodeHandle)
        For i As Integer = 0 To node.GetChildCount() - 1
            If node.GetChild(i).IsMarked() Then
                node.GetChild(i).SetMarked(False)
                CollapseChildren(node.GetChild(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Expands only children that already hold loaded children, so a Shift expansion never triggers
    ''' loading.
    ''' </summary>
    Private Sub ExpandLoadedChildren(ByVal node As CheckTree.NodeHandle)
        For i As Integer = 0 To node.GetChildCount() - 1
            If node.GetChild(i).HasLoadedChildren() Then
                node.GetChild(i).SetMarked(True)
                ExpandLoadedChildren(node.GetChild(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Marks the node, recounts rows and re-applies a checked state so the new children match it.
    ''' It then scrolls just enough to show the children. For example, with the node on row 5, 3
    ''' children, TopIndex 0 and 6 visible rows, TopIndex becomes 3 so the last child sits on the
    ''' bottom row. With as many children as visible rows or more, the node goes to the top row.
    ''' </summary>
    Protected Sub ExpandNode(ByVal node As CheckTree.NodeHandle, ByVal args As TrackSelectionEventArgs)
        If node.GetChildCount() > 0 Then
            node.SetMarked(True)
            UpdateScrollBars()
            If ShowCheckBoxes AndAlso node.GetCheckState() = CheckState.Checked Then
                node.SetCheckedCascade(node.IsChecked())
            End If
            Dim selectedNodeId As Integer = node.GetIndexInParent()
            Dim nHeight As Integer = GetVisibleRowCount()
            If selectedNodeId + node.GetChildCount() >= TopIndex + nHeight Then
                TopIndex = selectedNodeId + If(node.GetChildCount() < nHeight, node.GetChildCount(), nHeight - 1) - nHeight + 1
            End If
            OnNodeExpanded(args)
        End If
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' The OnKeyDown loop keeps stepping until this returns True, so an override must accept at
    ''' least one row.
    ''' </summary>
    Protected Overridable Function IsSelectable(ByVal index As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' A click must land right of the expander slot. When root lines are hidden and the node has no
    ''' expander, anywhere right of the level indent counts.
    ''' </summary>
    Protected Overridable Function IsSelectable(ByVal node As CheckTree.NodeHandle, ByVal location As Point) As Boolean
        If node IsNot Nothing Then
            Return location.X > GetLevelIndent(node) + If(_hideRootLines AndAlso Not node.HasChildrenOrExpandable(), 0, DisplayScale.BaseUnit)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only MultiExtended enables modifier selection. MultiSimple behaves like single selection.
    ''' </summary>
    Protected Overridable Function IsMultiSelectMode(ByVal node As CheckTree.NodeHandle) As Boolean
        Return SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
    End Function

    Protected Overridable Sub RaiseNodeSelected(ByVal e As TrackSelectionEventArgs)
        RaiseEvent NodeSelected(Me, e)
    End Sub

    Protected Overridable Sub RaiseNodeChanging(ByVal e As TrackSelectionEventArgs)
        RaiseEvent NodeChanging(Me, e)
    End Sub

    Protected Overridable Sub OnNodeExpanded(ByVal e As TrackSelectionEventArgs)

    End Sub

    Protected Overridable Sub OnNodeCollapsed(ByVal e As TrackSelectionEventArgs)

    End Sub

    ''' <summary>
    ''' Focuses the tree and, if nothing is selected, selects the node at walker position 1 without
    ''' raising an event.
    ''' </summary>
    Private Sub Activate() Implements IChildContainer.Activate
        FocusControl()
        If GetSelectedNode() Is Nothing AndAlso _visibleCursor.SeekTo(1) Then
            SetSingleSelection(_visibleCursor.Current())
        End If
    End Sub

    Private Function GetContainers() As IChildContainer() Implements IChildContainer.GetContainers
        Return New IChildContainer() {Me}
    End Function

    ''' <summary>
    ''' Counts a partly shown last row. A height of 100 with 20-pixel rows gives 5, and 101 gives 6.
    ''' </summary>
    Public Function GetPageRowCount() As Integer
        Return (Me.ClientRectangle().Height - 1) \ _rowHeight + 1
    End Function

    ''' <summary>
    ''' Counts whole rows only. A height of 101 with 20-pixel rows gives 5.
    ''' </summary>
    Private Function GetVisibleRowCount() As Integer
        Return Me.ClientRectangle().Height \ _rowHeight
    End Function

    Protected Overrides Function GetExtraHeight() As Integer
        Return _extraHeight
    End Function

    Private Sub HideLabelEditor()
        If _labelEditor IsNot Nothing AndAlso _labelEditor.GetEnabled() Then
            _labelEditor.SetEnabled(False)
        End If
    End Sub

    ''' <summary>
    ''' Counts every visible row into _totalRows and the scroll extent, and measures extra height
    ''' from the current top row. Extra height above count * _rowHeight is rounded up to whole rows:
    ''' an excess of 45 or of 60 with 20-pixel rows both give 60. Setting the extent can move
    ''' TopIndex, and in auto-scroll mode the measurement is then repeated from the new top.
    ''' </summary>
    Public Sub UpdateScrollBars()
        Me.ClientRectangle()
        Dim previousTopIndex As Integer = TopIndex
        Dim updateExtent As New MethodInvoker(
            Sub()
                Dim index As Integer = 0
                Dim totalHeight As Integer = 0
                Dim count As Integer = 0
                _totalRows = 0
                _measureWalker.SeekTo(0)
                While _measureWalker.MoveNext2(TreeFlags.None)
                    If index >= previousTopIndex Then
                        count += 1
                        totalHeight += GetRowHeight(_measureWalker.Current())
                    End If
                    index += 1
                End While
                _extraHeight = 0
                If _autoScrollEnabled AndAlso totalHeight > count * _rowHeight Then
                    _extraHeight = ((totalHeight - count * _rowHeight - 1) \ _rowHeight + 1) * _rowHeight
                    If _extraHeight < 0 Then
                        _extraHeight = 0
                    End If
                End If
                _totalRows = index
                VerticalScrollHeight = index
            End Sub)
        updateExtent.Invoke()
        If _autoScrollEnabled AndAlso TopIndex <> previousTopIndex Then
            previousTopIndex = TopIndex
            updateExtent.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Remeasures extra height from TopIndex, keeping it only when the rows fill the client area or
    ''' the view is scrolled. It returns True when the value changed, so callers refresh the bars
    ''' only then.
    ''' </summary>
    Private Function UpdateExtraHeight() As Boolean
        Dim previousHeight As Integer = _extraHeight
        _extraHeight = 0
        _measureWalker.SeekTo(TopIndex)
        Dim clientHeight As Integer = Me.ClientRectangle().Height
        Dim totalHeight As Integer = 0
        Dim count As Integer = 0
        While _measureWalker.MoveNext2(TreeFlags.None)
            count += 1
            totalHeight += GetRowHeight(_measureWalker.Current())
        End While
        If totalHeight > count * _rowHeight Then
            If totalHeight >= clientHeight OrElse VerticalScrollPosition > 0 Then
                _extraHeight = ((totalHeight - count * _rowHeight - 1) \ _rowHeight + 1) * _rowHeight
            End If
        End If
        Return Not (_extraHeight = previousHeight)
    End Function

    ''' <summary>
    ''' Handler signatures for the four public events. The drag, selection and changing events carry
    ''' the affected node in TrackSelectionEventArgs.
    ''' </summary>
    Public Delegate Sub NodeDraggedHandler(ByVal sender As Object, ByVal e As TrackSelectionEventArgs)
    Public Delegate Sub NodeSelectedHandler(ByVal sender As Object, ByVal e As TrackSelectionEventArgs)
    Public Delegate Sub NodeChangingHandler(ByVal sender As Object, ByVal e As TrackSelectionEventArgs)
    Public Delegate Sub NodeMouseHandler(ByVal sender As Object, ByVal e As MouseEventInfo)

End Class
