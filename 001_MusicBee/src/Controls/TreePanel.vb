' Draws a tree of nodes row by row from a Tree model and handles selection, expand and collapse,
' checkboxes, inline label editing, type-ahead find and drag-over highlighting. Rows are located
' by walking the flattened list of visible nodes from TopIndex with a TreeNodeWalker and adding up
' GetNodeHeight, so hit testing (TryGetNodeAt), edit-box placement (GetNodeBounds) and painting
' (OnPaint) share the same row geometry. Horizontal layout is a chain (GetTreeLeft, GetNodeIndent,
' GetNodeImageLeft, GetNodeTextLeft) that reserves the expander, checkbox and icon slots in the
' same order and widths OnDrawNode paints them. After the set of visible nodes changes,
' SetScrollBarMetrics has to run so that nodeCount and the scroll height match the tree, because
' keyboard navigation, paging and drag autoscroll clamp against nodeCount. Subclasses customise
' behaviour through overridable hooks such as GetNodeHeight, OnDrawNodeBackground,
' IsNodeSelectable, CreateNewNode and the Before/After event raisers.
Imports System.ComponentModel

Namespace Controls
    Friend Class TreePanel
        Inherits Panel
        Implements ISelectablePanel

#Region "Field initialisation"
        ''' <summary>
        ''' Horizontal spacing used throughout the layout chain. Being Shared ReadOnly, it is scaled
        ''' for the display DPI once, when the type is first used, and is then common to every
        ''' instance.
        ''' </summary>
        Protected Shared ReadOnly gap3px As Integer = Display.DpiScaledPx(3)
        Protected Shared ReadOnly gap4px As Integer = Display.DpiScaledPx(4)

        ''' <summary>
        ''' Colours for the checkbox border and fill in OnDrawNode, kept apart from Colors so the
        ''' box can be themed separately from the rows.
        ''' </summary>
        Public CheckBoxColors As ColorSet

#End Region


#Region "Constructor"
        Public Sub New()
            ' Delegates to the class-id constructor with the generic control id.
            Me.New(ControlClassId.Control)
        End Sub
        Public Sub New(ByVal classId As ControlClassId)
            MyBase.New(classId)
            ' Turning off the container style and TabStop keeps the panel from acting as a focus
            ' container for child controls such as the label-edit TextBox.
            SetStyle(ControlStyles.ContainerControl, False)
            Me.TabStop = False
            Me.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
            Me.CheckBoxColors = Settings.CurrentTheme.Colors.Controls.InputControl
            Me.ScrollBarColors = Settings.CurrentTheme.Colors.Panel.ScrollBar
            Me.ScrollBars = ScrollBars.Vertical
            Me.AutoHideScrollBars = False
            ' Scroll positions are used as row ordinals elsewhere (TopIndex returns
            ' VerticalScrollPosition, and SetScrollBarMetrics sets AutoScrollHeight to the node
            ' count), so one scroll item is one default row. Field initialisers run after
            ' MyBase.New, so defaultNodeHeight is already set at this point.
            Me.verticalScrollItemHeight = Me.defaultNodeHeight
            Me.HoverTimeout = CType(500, Duration)
            ' With the double-click interval, a second click on a selected label arms this timer.
            ' The next mouse down stops it in OnMouseDown, so a double-click never opens the
            ' editor; only a slower second click reaches the Tick handler, which starts the edit.
            Me.mouseClickDelayTimer.Interval = SystemInformation.DoubleClickTime
            AddHandler Me.mouseClickDelayTimer.Tick, AddressOf mouseClickTimer_Tick
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The timer is disposed whatever the value of disposing. The expander arrays are
            ' always allocated together and with equal lengths in Initialise, so a single loop
            ' disposes both.
            mouseClickDelayTimer.Dispose()
            If Me.expandIcon IsNot Nothing Then
                For i As Integer = 0 To Me.expandIcon.Length - 1
                    Me.expandIcon(i).Dispose()
                    Me.collapseIcon(i).Dispose()
                Next
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Builds the recoloured expander bitmaps once the theme colours are known, then hides any
        ''' open edit box and recomputes the scroll metrics.
        ''' </summary>
        Public Overrides Sub Initialise()
            MyBase.Initialise()

            ' Draw expander icons
            If Not Me.FullNodeSelect Then
                Dim expanderColor As Color = Me.Colors.Default.ForeColor
                ReDim Me.expandIcon(0)
                ReDim Me.collapseIcon(0)
                Me.expandIcon(0) = ImagingHelper.RemapColors(ImageGallery.Expand, expanderColor, False)
                Me.collapseIcon(0) = ImagingHelper.RemapColors(ImageGallery.Collapse, expanderColor, False)
            Else
                ' In full-row mode, three state-coloured copies are made. DrawExpander indexes
                ' them with the selected row's state cast to an integer, so any state a selected
                ' row can take must fall in 0..2.
                ReDim Me.expandIcon(2)
                ReDim Me.collapseIcon(2)
                For i As Integer = 0 To 2
                    Dim stateColor As Color = Me.Colors(CType(i, ControlElementState)).ForeColor
                    Me.expandIcon(i) = ImagingHelper.RemapColors(ImageGallery.Expand, stateColor, False)
                    Me.collapseIcon(i) = ImagingHelper.RemapColors(ImageGallery.Collapse, stateColor, False)
                Next
            End If

            Me.RefitControls()
            Me.SetScrollBarMetrics()
        End Sub

#End Region


#Region "Properties"
        ''' <summary>
        ''' When True, the selection highlight fills the whole row in DrawHighlight, selected-row
        ''' expanders use the state-coloured bitmaps, and a text-only hit test does not stop at the
        ''' right end of the label.
        ''' </summary>
        <DefaultValue(False)> _
        Public Property FullNodeSelect As Boolean = False
        <DefaultValue(False)> _
        Public Property CheckBoxes As Boolean = False
        <DefaultValue(False)> _
        Public Property AllowEdit As Boolean = False
        <DefaultValue(True)> _
        Public Property ShowImages As Boolean = True
        ''' <summary>
        ''' When False, level-0 nodes get no expander column and level-1 nodes start at the same
        ''' indent as the roots (see GetNodeIndent). When True, every level, roots included,
        ''' reserves an expander slot.
        ''' </summary>
        <DefaultValue(False)> _
        Public Property ShowExpanderOnRootNode As Boolean = False
        ''' <summary>
        ''' Shadows the base member. One forces single selection in SetSelectedNodes. None makes
        ''' OnKeyDown hand every key straight to the base. MultiExtended is what the default
        ''' IsMultiSelectAllowed checks before modifier keys can extend the selection.
        ''' </summary>
        <DefaultValue(GetType(SelectionMode), "One")> _
        Public Shadows Property SelectionMode As SelectionMode = SelectionMode.One
        ''' <summary>
        ''' Exposes the backing model. treeData is created once and is ReadOnly, so the returned
        ''' reference is the same for the panel's whole life.
        ''' </summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property Tree As Tree
            Get
                Return Me.treeData
            End Get
        End Property
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Shadows Property ScrollBars As ScrollBars
            Get
                Return MyBase.ScrollBars
            End Get
            Set(ByVal value As ScrollBars)
                MyBase.ScrollBars = value
            End Set
        End Property
        ''' <summary>
        ''' Ordinal of the first visible row, read directly from the vertical scroll position. The
        ''' setter clamps negative values to 0 and, in variable-height mode, recomputes the
        ''' page-size adjustment before scrolling so the scroll range can hold rows taller than the
        ''' default. Any upper bound is left to the base scroll logic.
        ''' </summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property TopIndex As Integer
            Get
                Return MyBase.VerticalScrollPosition
            End Get
            Set(ByVal value As Integer)
                If value < 0 Then value = 0
                If value <> MyBase.VerticalScrollPosition Then
                    If Me.variableNodeHeight Then
                        Me.SetVariableNodeHeightAdjustment()
                    End If
                    MyBase.AutoScrollPosition = New Point(MyBase.AutoScrollPosition.X, value)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Returns the first entry of SelectedNodes, which under multi-selection is the first one
        ''' added, not necessarily the top row. The setter goes through SetSelectedNode with
        ''' notification on, so assigning it raises AfterSelect.
        ''' </summary>
        Public Property SelectedNode As Tree.TreeNode
            Get
                If Me.Tree.SelectedNodes.Count = 0 Then Return Nothing
                Return Me.Tree.SelectedNodes(0)
            End Get
            Set(ByVal value As Tree.TreeNode)
                Me.SetSelectedNode(value, True)
            End Set
        End Property
        ''' <summary>
        ''' Returns -1 when nothing is selected. Keyboard navigation starts from this value, so Down
        ''' with no selection goes to row 0 (-1 + 1). Up goes to -2, which the navigation loop
        ''' clamps back to 0.
        ''' </summary>
        Protected ReadOnly Property SelectedNodeOrdinalIndex As Integer
            Get
                If Me.Tree.SelectedNodes.Count = 0 Then Return -1
                Return Me.Tree.SelectedNodes(0).GetOrdinalIndex()
            End Get
        End Property
#End Region


#Region "Private node methods"
        ''' <summary>
        ''' Compares by Id rather than by reference, and treats a Nothing on either side as
        ''' different. In OnDragOver this means an empty "last highlighted" value always counts as a
        ''' change.
        ''' </summary>
        Protected Function IsSameNode(ByVal node1 As Tree.TreeNode, ByVal node2 As Tree.TreeNode) As Boolean
            If node1 Is Nothing OrElse node2 Is Nothing Then Return False
            Return (node1.Id = node2.Id)
        End Function
        ' Returns (-1, Nothing) if not there, else returns (ordinal index, node)
        Private Function TryGetNodeAt(ByVal pt As Point, ByRef node As Tree.TreeNode) As Integer
            Dim areaRect As Rectangle = Me.ClientRectangle
            node = Nothing
            If areaRect.Contains(pt) Then
                Dim treeWalker As Tree.TreeNodeWalker = Me.treeData.GetTreeWalker(Me.TopIndex)
                Dim yStart As Integer = 0
                Dim ordinalIndex As Integer = Me.TopIndex
                While treeWalker.MoveNext(False)
                    Dim nodeHeight As Integer = Me.GetNodeHeight(treeWalker.Current)
                    If pt.Y >= yStart AndAlso pt.Y < yStart + nodeHeight Then
                        node = treeWalker.Current 'return this node
                        Return ordinalIndex
                    End If
                    ordinalIndex += 1
                    yStart += nodeHeight
                End While
            End If
            Return -1 'not found value occurs if pt is above the topIndex, or if area has no nodes
        End Function
        ''' <summary>
        ''' Convenience form of the hit test that drops the ordinal.
        ''' </summary>
        Protected Function GetNodeAt(ByVal pt As Point) As Tree.TreeNode
            Dim node As Tree.TreeNode = Nothing
            TryGetNodeAt(pt, node)
            Return node
        End Function
        ''' <summary>
        ''' With textOnly, points left of the label start are rejected, and so are points past the
        ''' label's measured width unless FullNodeSelect is on. For a label starting at x=60 with
        ''' TextWidth 40, x=110 misses in normal mode but hits in full-row mode.
        ''' </summary>
        Public Overridable Function GetNodeAt(ByVal pt As Point, ByVal textOnly As Boolean) As Tree.TreeNode
            Dim node As Tree.TreeNode = Me.GetNodeAt(pt)
            If node IsNot Nothing AndAlso textOnly Then
                ' Check if pt within the bounds of text
                Dim leftBound As Integer = Me.GetNodeTextLeft(node)
                If pt.X < leftBound OrElse (Not Me.FullNodeSelect AndAlso pt.X > leftBound + node.TextWidth) Then
                    node = Nothing
                End If
            End If
            Return node
        End Function
        ''' <summary>
        ''' Row height is the larger of the default font height and the icon size, plus two
        ''' DPI-scaled pixels, so both an icon and a line of text fit in every row.
        ''' </summary>
        Protected Overridable Function GetDefaultNodeHeight() As Integer
            If Display.DefaultFontHeight <= Display.IconSize Then
                Return Display.IconSize + Display.DpiScaledPx(2)
            Else
                Return Display.DefaultFontHeight + Display.DpiScaledPx(2)
            End If
        End Function
        ''' <summary>
        ''' The base class uses one height for all rows. Subclasses that override this with varying
        ''' heights also set variableNodeHeight so the scroll range gets the extra page-size
        ''' adjustment.
        ''' </summary>
        Protected Overridable Function GetNodeHeight(ByVal node As Tree.TreeNode) As Integer
            Return Me.defaultNodeHeight
        End Function
        ''' <summary>
        ''' Subtracting the horizontal scroll offset shifts every column left as the view is
        ''' scrolled sideways.
        ''' </summary>
        Protected Overridable Function GetTreeLeft(ByVal node As Tree.TreeNode) As Integer
            Return gap4px - MyBase.AutoScrollPosition.X
        End Function
        ''' <summary>
        ''' Each nesting level adds one expander column (IconSize + gap3px). With IconSize 16,
        ''' gap3px 3 and ShowExpanderOnRootNode off, levels 0 and 1 both start at the tree left and
        ''' level 2 starts 19 pixels further in. With the option on, level 2 starts 38 pixels in.
        ''' </summary>
        Protected Overridable Function GetNodeIndent(ByVal node As Tree.TreeNode) As Integer
            Dim leftBound As Integer = Me.GetTreeLeft(node)
            If Me.ShowExpanderOnRootNode OrElse node.Level > 0 Then
                If Me.ShowExpanderOnRootNode Then
                    Return leftBound + (Display.IconSize + gap3px) * node.Level
                Else
                    Return leftBound + (Display.IconSize + gap3px) * (node.Level - 1)
                End If
            Else
                Return leftBound
            End If
        End Function
        ''' <summary>
        ''' Skips the expander slot and then the checkbox slot (IconSize + 1). These are the same
        ''' advances OnDrawNode makes, so the computed and painted positions agree.
        ''' </summary>
        Protected Function GetNodeImageLeft(ByVal node As Tree.TreeNode) As Integer
            Dim leftBound As Integer = Me.GetNodeIndent(node)
            If Me.ShowExpanderOnRootNode OrElse node.Level > 0 Then leftBound += Display.IconSize + gap3px
            If Me.CheckBoxes = True Then leftBound += Display.IconSize + 1
            Return leftBound
        End Function
        ''' <summary>
        ''' The icon slot is reserved only when ShowImages is on and the node actually has an icon.
        ''' OnPaint sets DrawImage from ShowImages, so the hit-tested text left matches the painted
        ''' one unless a subclass changes DrawImage or TextOffset while drawing.
        ''' </summary>
        Protected Function GetNodeTextLeft(ByVal node As Tree.TreeNode) As Integer
            Dim leftBound As Integer = Me.GetNodeImageLeft(node)
            If Me.ShowImages AndAlso node.Icon IsNot Nothing Then leftBound += Display.IconSize + gap3px
            Return leftBound
        End Function
        ''' <summary>
        ''' Finds only rows currently on screen and stops once the running top reaches the client
        ''' height. A node that is scrolled off or hidden under a collapsed parent gets
        ''' Rectangle.Empty. A found row spans the full client width at X 0.
        ''' </summary>
        Protected Function GetNodeBounds(ByVal node As Tree.TreeNode) As Rectangle
            Dim clientRect As Rectangle = Me.ClientRectangle
            Dim treeWalker As Tree.TreeNodeWalker = Me.treeData.GetTreeWalker(Me.TopIndex)
            Dim id As Integer = node.Id, nodeTop As Integer = 0
            While treeWalker.MoveNext(False) AndAlso nodeTop < clientRect.Height
                Dim nodeHeight As Integer = Me.GetNodeHeight(treeWalker.Current)
                If treeWalker.Current.Id = id Then Return New Rectangle(0, nodeTop, clientRect.Width, nodeHeight)
                nodeTop += nodeHeight
            End While
            Return Rectangle.Empty
        End Function
#End Region


#Region "Standard control overrides"
        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            ' Selected rows are painted in the Active state when focused and in Default otherwise,
            ' so a repaint is needed only when something is selected.
            If Me.treeData.SelectedNodes.Count > 0 Then MyBase.Invalidate()
        End Sub
        Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
            ' Forgetting the last clicked label means the first click after focus returns is
            ' treated as a first click and cannot arm the edit timer.
            Me.lastClickedTextNode = Nothing
            If Me.treeData.SelectedNodes.Count > 0 Then MyBase.Invalidate()
        End Sub
        ''' <summary>
        ''' buffer is the number of extra rows kept visible below the node. Integer.MinValue is a
        ''' sentinel that puts the node on the top row. With TopIndex 0, 10 rows per page, buffer 1
        ''' and index 9, the check 9 &gt;= 0 + 10 - 1 moves TopIndex to 9 - 10 + 1 + 1 = 1, so the
        ''' node sits second from the bottom. Nodes with no ordinal (-1) are ignored.
        ''' </summary>
        Public Sub EnsureVisible(ByVal node As Tree.TreeNode, Optional ByVal buffer As Integer = 0)
            Dim index As Integer = node.GetOrdinalIndex()
            If index = -1 Then Return
            If buffer = Integer.MinValue Then
                Me.TopIndex = index
                Return
            End If
            If index < Me.TopIndex Then
                Me.TopIndex = index
                Return
            End If
            If index >= Me.TopIndex + Me.NodesPerPageTruncated - buffer Then Me.TopIndex = index - Me.NodesPerPageTruncated + 1 + buffer
        End Sub
        ''' <summary>
        ''' Layout is skipped until the window handle exists. In variable-height mode,
        ''' ConfigureLayout is rerun only when the height really changed and the recomputed
        ''' page-size adjustment differs from the old one.
        ''' </summary>
        Protected Overrides Sub OnLayoutSizeChanged()
            If Me.IsHandleCreated Then
                MyBase.OnLayoutSizeChanged()
                Me.RefitControls()
                If Me.variableNodeHeight AndAlso MyBase.Height <> MyBase.lastSize.Height AndAlso Me.SetVariableNodeHeightAdjustment() Then Me.ConfigureLayout() 'start trying if view region changes
                MyBase.Invalidate()
            End If
        End Sub
        Protected Overrides Sub OnScroll(ByVal e As PanelScrollEventArgs)
            ' An open edit box would no longer line up with its row after scrolling, so the edit
            ' is ended and its text discarded.
            If Me.userInputControl IsNot Nothing AndAlso Me.userInputControl.Visible Then
                Me.EndEdit(False)
            End If
            Me.Invalidate(Me.ClientRectangle)
        End Sub

        ''' <summary>
        ''' When True, the full-row highlight is not drawn, and rows in the Highlight or LowLight
        ''' state are painted with the default colours.
        ''' </summary>
        Public HideSelector As Boolean = False
        ''' <summary>
        ''' While True, OnPaint still fills the background but draws no rows.
        ''' </summary>
        Public SuspendPaint As Boolean = False
        ''' <summary>
        ''' Turns on the page-size adjustment in SetScrollBarMetrics and
        ''' SetVariableNodeHeightAdjustment for subclasses whose GetNodeHeight varies.
        ''' </summary>
        Protected variableNodeHeight As Boolean = False
        Protected defaultNodeHeight As Integer = Me.GetDefaultNodeHeight()
        ''' <summary>
        ''' Passed as the notification flag when a right click selects a node, so False selects
        ''' silently without raising AfterSelect.
        ''' </summary>
        Protected rightClickGotoNode As Boolean = True
        ''' <summary>
        ''' The node whose label got the previous plain left click. A second such click on the same
        ''' node arms the edit timer.
        ''' </summary>
        Protected lastClickedTextNode As Tree.TreeNode = Nothing
        ''' <summary>
        ''' Created on the first BeginEdit and reused after that. Its Tag holds the node being
        ''' edited and is Nothing when no edit is in progress.
        ''' </summary>
        Protected userInputControl As TextBox = Nothing
        Private ReadOnly mouseClickDelayTimer As Timer = New Timer()

        Protected ReadOnly treeData As Tree = New Tree
        ''' <summary>
        ''' Painting, sizing and goto each use their own walker over the same tree, so a paint pass
        ''' and a metrics pass never move each other's position.
        ''' </summary>
        Private ReadOnly paintTreeWalker As Tree.TreeNodeWalker = New Tree.TreeNodeWalker(Me.treeData)
        Private ReadOnly sizingTreeWalker As Tree.TreeNodeWalker = New Tree.TreeNodeWalker(Me.treeData)
        Protected ReadOnly gotoNodeTreeWalker As Tree.TreeNodeWalker = New Tree.TreeNodeWalker(Me.treeData)
        ''' <summary>
        ''' Number of walkable (visible) nodes. Only SetScrollBarMetrics updates it; key navigation,
        ''' Home/End and drag autoscroll read it.
        ''' </summary>
        Private nodeCount As Integer = 0
        ''' <summary>
        ''' Extra scroll height in pixels, always a whole number of default rows. It is reported to
        ''' the base through PanelScrollHeightAdjustment.
        ''' </summary>
        Private nodePageSizeAdjustment As Integer = 0

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            ' Draws into a buffer with a single reused TreeNodePaintEventArgs. Because OnDrawNode
            ' overrides may change the args, every per-row field is reset on each pass. The state
            ' follows this priority: selected (Active when focused, else Default), then the last
            ' modified node (Modified), then the drag target (LowLight), then Default.
            Win32.drawingBuffer.Render(e.Graphics, Sub(g)
                                                       Try
                                                           Dim clientRect As Rectangle = Me.ClientRectangle
                                                           Dim baseControlState As ControlElementState = If(Me.Focused, ControlElementState.Active, ControlElementState.Default)
                                                           Dim clipRect As Rectangle = Rectangle.Intersect(e.ClipRectangle, Me.ClientRectangle)
                                                           Me.Colors.Default.FillRectangle(g, clipRect)

                                                           If Not Me.SuspendPaint Then
                                                               Dim nodeArgs As New TreeNodePaintEventArgs(g)
                                                               Dim nodeTopLeft As New Point(0, 0)
                                                               ' The paint walk starts at the top visible row. Rows
                                                               ' below the client area are still walked, and they
                                                               ' still move the Y position down, but the
                                                               ' intersection test stops them from being drawn.
                                                               Me.paintTreeWalker.GoTo(Me.TopIndex)
                                                               While Me.paintTreeWalker.MoveNext(False)
                                                                   Dim nodeHeight As Integer = Me.GetNodeHeight(Me.paintTreeWalker.Current)
                                                                   Dim nodeBounds As New Rectangle(nodeTopLeft, New Size(clientRect.Width, nodeHeight))
                                                                   If nodeBounds.IntersectsWith(clientRect) Then
                                                                       nodeArgs.Node = Me.paintTreeWalker.Current
                                                                       nodeArgs.Bounds = nodeBounds
                                                                       nodeArgs.FontOverride = Nothing
                                                                       If nodeArgs.Node.Selected Then
                                                                           nodeArgs.State = baseControlState
                                                                       Else
                                                                           If Me.lastModifiedNode IsNot Nothing AndAlso nodeArgs.Node.Id = Me.lastModifiedNode.Id Then
                                                                               nodeArgs.State = ControlElementState.Modified
                                                                           Else
                                                                               If Me.lastDragHighlightedNode Is Nothing OrElse nodeArgs.Node.Id <> Me.lastDragHighlightedNode.Id Then
                                                                                   nodeArgs.State = ControlElementState.Default
                                                                               Else
                                                                                   nodeArgs.State = ControlElementState.LowLight
                                                                               End If
                                                                           End If
                                                                       End If
                                                                       nodeArgs.DrawExpander = True
                                                                       nodeArgs.DrawImage = Me.ShowImages
                                                                       nodeArgs.TextOffset = New Point(0, 0)
                                                                       nodeArgs.TextOverride = Nothing
                                                                       Me.OnDrawNode(nodeArgs)
                                                                   End If
                                                                   nodeTopLeft.Y += nodeHeight
                                                               End While
                                                           End If
                                                       Catch ex As Exception

                                                       End Try
                                                   End Sub, New Rectangle(0, 0, Me.Width, Me.Height), e.ClipRectangle)

            MyBase.OnPaint(e)
        End Sub
        ''' <summary>
        ''' Paints from left to right (expander, checkbox, icon, then label) and moves
        ''' drawLocation.X by the same amounts the Get*Left chain adds, so clicks map onto what is
        ''' drawn.
        ''' </summary>
        Protected Overridable Sub OnDrawNode(ByVal e As TreeNodePaintEventArgs)
            Try
                Dim node As Tree.TreeNode = e.Node

                ' Get element state
                Dim cs As ColorElement
                ' With HideSelector on, Highlight and LowLight rows fall back to the default
                ' colours. All other states use their own colour set.
                If (Not Me.HideSelector OrElse (e.State <> ControlElementState.Highlight AndAlso e.State <> ControlElementState.LowLight)) Then
                    cs = Me.Colors(e.State)
                Else
                    cs = Me.Colors.Default
                End If

                ' Paint item selection
                Me.DrawHighlight(e)

                ' Draw background
                Me.OnDrawNodeBackground(e)

                Dim drawLocation As New Point(e.Bounds.Location.X, e.Bounds.Location.Y)
                ' Only X is replaced by the indent. Y stays at the row top, and TextOffset.Y is
                ' applied later to the text, icon and expander separately.
                drawLocation.X = Me.GetNodeIndent(node)

                ' Draw expander
                If Me.ShowExpanderOnRootNode OrElse node.Level > 0 Then
                    If node.HasChildren AndAlso e.DrawExpander Then Me.DrawExpander(e, drawLocation)
                    drawLocation.X += Display.IconSize + gap3px
                End If

                ' Draw checkbox
                If Me.CheckBoxes Then
                    ' Box size shrinks the icon size by 4 and by half of anything above 16. For
                    ' IconSize 16 that gives 12, and for IconSize 24 it gives 24 - 4 - 4 = 16.
                    Dim boxSize As Integer = Display.IconSize - 4 - (Display.IconSize - 16) \ 2
                    Dim imgLoc As Point = New Point(drawLocation.X + Display.DpiScaledPx(2), drawLocation.Y + Display.DpiScaledPx(3))
                    Me.CheckBoxColors.Default.DrawBorder(e.Graphics, New Rectangle(imgLoc.X, imgLoc.Y, boxSize, boxSize))
                    Me.CheckBoxColors.Default.FillRectangle(e.Graphics, New Rectangle(imgLoc.X + 1, imgLoc.Y + 1, boxSize - 2, boxSize - 2))
                    Select Case node.CheckState
                        Case CheckState.Checked
                            e.Graphics.DrawImage(ImageGallery.SmallCheckTick, New Point(imgLoc.X + 3, imgLoc.Y + 3))
                        Case CheckState.Indeterminate
                            e.Graphics.DrawImage(ImageGallery.CheckUnknown, New Point(imgLoc.X + 2, imgLoc.Y + 2))
                    End Select
                    drawLocation.X += Display.IconSize + 1
                End If

                ' Draw image
                If e.DrawImage AndAlso node.Icon IsNot Nothing Then
                    ' Centres the icon vertically. In a 20-pixel row with a 16-pixel icon and no
                    ' text offset, it sits 2 pixels below the row top.
                    Dim imgLoc As New Point(drawLocation.X + 1, e.Bounds.Y + (e.TextOffset.Y + e.Bounds.Height - Display.IconSize) \ 2)
                    e.Graphics.DrawImage(node.Icon, imgLoc)
                    drawLocation.X += Display.IconSize + gap3px
                End If

                ' TextOffset.X shifts only the label, after every slot before it has been placed.
                drawLocation.X += e.TextOffset.X

                ' Draw label
                Dim nodeText As String = If(e.TextOverride Is Nothing, node.Text, e.TextOverride)
                ' The label box runs from the current X to the right edge of the row, less any
                ' vertical text offset.
                Dim textBounds As Rectangle = New Rectangle(drawLocation.X, drawLocation.Y + e.TextOffset.Y, e.Bounds.Width - drawLocation.X, e.Bounds.Height - e.TextOffset.Y)
                Dim textFont As Font = If(e.FontOverride Is Nothing, Fonts.Default, e.FontOverride)
                ' Selected rows in normal mode and drag-target rows get a background only behind
                ' the label. The box is narrowed to the measured text width, so a 50-pixel label
                ' in a 200-pixel box gets a 50-pixel fill.
                If (node.Selected AndAlso Not Me.FullNodeSelect) OrElse (Not node.Selected AndAlso e.State = ControlElementState.LowLight) Then
                    Dim textWidth As Integer = TextRenderer.MeasureText(nodeText, textFont).Width
                    If textWidth < textBounds.Width Then textBounds.Width = textWidth
                    cs.FillRectangle(e.Graphics, textBounds)
                End If
                TextRendering.DrawText(e.Graphics, nodeText, textFont, cs.ForeColor, textBounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.Clip)
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Hook run after the selection highlight and before the expander, for subclasses that
        ''' paint behind row contents. The base does nothing.
        ''' </summary>
        Protected Overridable Sub OnDrawNodeBackground(ByVal e As TreeNodePaintEventArgs)
        End Sub
        Protected Sub DrawHighlight(ByVal e As TreeNodePaintEventArgs)
            ' Only full-row mode paints the row highlight here. Normal mode highlights just the
            ' label, inside OnDrawNode.
            If Not Me.FullNodeSelect OrElse Not e.Node.Selected OrElse Me.HideSelector Then Return
            Dim selectionBounds As Rectangle = e.Bounds
            selectionBounds.Y += e.TextOffset.Y
            ' Uses the default row height, not the row's own height, moved down by the text
            ' offset. Taller variable rows therefore get a highlight only one default row high.
            selectionBounds.Height = Me.defaultNodeHeight
            Dim cs As ColorElement = Me.Colors(e.State)
            cs.FillRectangle(e.Graphics, selectionBounds)
            ' The border rectangle starts at -1 and is 2 pixels wider than the row, so its left
            ' and right edges sit just outside the row. It is drawn only when the border colour
            ' differs from the fill.
            If cs.BorderColor <> cs.BackColor Then cs.DrawBorder(e.Graphics, New Rectangle(-1, selectionBounds.Y, selectionBounds.Width + 2, selectionBounds.Height))
        End Sub
        ''' <summary>
        ''' Recoloured copies built in Initialise. This class owns them and disposes them in
        ''' Dispose.
        ''' </summary>
        Private expandIcon() As Bitmap, collapseIcon() As Bitmap
        ''' <summary>
        ''' Selected rows in full-row mode use the state-coloured copies so the arrow contrasts with
        ''' the highlight. All other rows use the gallery images as they are. A collapsed arrow is
        ''' pushed 6 scaled pixels right and an expanded one 3. Icons larger than 16 pixels add half
        ''' the difference (4 for 24) and are centred on the default row height, and an expanded
        ''' arrow is raised one scaled pixel more.
        ''' </summary>
        Protected Sub DrawExpander(ByVal e As TreeNodePaintEventArgs, ByVal pt As Point)
            Dim node As Tree.TreeNode = e.Node
            Dim expanderIcon As Bitmap
            If Me.FullNodeSelect AndAlso node.Selected Then
                expanderIcon = If(node.Expanded, Me.collapseIcon(e.State), Me.expandIcon(e.State))
            Else
                expanderIcon = If(node.Expanded, ImageGallery.Collapse, ImageGallery.Expand)
            End If
            Dim imgLoc As New Point(pt.X + If(node.Expanded, Display.DpiScaledPx(3), Display.DpiScaledPx(6)) + (Display.IconSize - 16) \ 2, pt.Y + e.TextOffset.Y + Display.DpiScaledPx(2) - 2 + (Me.defaultNodeHeight - expanderIcon.Height) \ 2)
            If node.Expanded Then imgLoc.Y -= Display.DpiScaledPx(1)
            e.Graphics.DrawImage(expanderIcon, imgLoc)
        End Sub


        ''' <summary>
        ''' The row currently shown in LowLight while dragging, plus its ordinal.
        ''' itemDragScrollStartTicks uses Long.MinValue to mean autoscroll is not running.
        ''' lastDragEventTicks records when the hovered node last changed and drives
        ''' hover-to-expand.
        ''' </summary>
        Private lastDragHighlightedNode As Tree.TreeNode = Nothing, lastDragHighlightedIndex As Integer = -1, itemDragScrollStartTicks As Long = Long.MinValue, lastDragEventTicks As Long
        ''' <summary>
        ''' Painted in the Modified state only while HighlightDropNode flashes the drop target.
        ''' </summary>
        Private lastModifiedNode As Tree.TreeNode = Nothing
        ''' <summary>
        ''' selectedBeforeClick is set when a plain left mouse down lands on a node that is already
        ''' selected. selectedNodeBeforeMouseDown keeps the selection as it was before the press.
        ''' Both are there for subclasses.
        ''' </summary>
        Protected selectedBeforeClick As Boolean = False, selectedNodeBeforeMouseDown As Tree.TreeNode = Nothing

        Protected Overrides Sub OnMouseHover(ByVal e As MouseEventArgs)
            Dim node As Tree.TreeNode = Me.GetNodeAt(e.Location)
            If node Is Nothing Then Return
            ' A tooltip with the full label is shown only when the label runs past the right edge
            ' of the client area.
            If Me.GetNodeTextLeft(node) + node.TextWidth > Me.ClientRectangle.Width Then Me.ShowToolTip(node.Text)
        End Sub
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            ' Ends any edit first, discarding it, before the selection can change under the edit
            ' box.
            If Me.userInputControl IsNot Nothing AndAlso Me.userInputControl.Visible Then Me.EndEdit(False) 'to prevent panning, end label edit immediately in response to mouse click
            Me.selectedBeforeClick = False
            Me.selectedNodeBeforeMouseDown = Me.SelectedNode
            MyBase.OnMouseDown(e)
            ' Stopping the timer here is what cancels a pending label edit when a second click
            ' follows quickly.
            Me.mouseClickDelayTimer.Stop()
            Dim node As Tree.TreeNode = Nothing
            ' Clicks on the expander column fail IsNodeSelectable and do not change the selection;
            ' OnMouseClick toggles expansion for them instead.
            If Me.TryGetNodeAt(e.Location, node) <> -1 AndAlso Me.IsNodeSelectable(node, e.Location) Then
                If Not node.Selected Then
                    If e.Button <> MouseButtons.Right Then
                        ' Right clicks select too, but raise AfterSelect only when
                        ' rightClickGotoNode allows it.
                        Me.SetSelectedNodes(node, False, True)
                    Else
                        Me.SetSelectedNodes(node, False, Me.rightClickGotoNode)
                    End If
                Else
                    If e.Button = MouseButtons.Left Then
                        ' A plain left press on an already selected node keeps the selection and
                        ' calls the OnSameNodeClicked hook. With modifiers held on a focused
                        ' panel, the node goes back through SetSelectedNodes, so Alt can deselect
                        ' it and Shift can recompute the range.
                        If Control.ModifierKeys = Keys.None Then
                            Me.selectedBeforeClick = True
                            Me.OnSameNodeClicked()
                        ElseIf MyBase.Focused Then
                            Me.SetSelectedNodes(node, False, True)
                        End If
                    End If
                End If
            End If
            ' Focus is taken last, so the selection change and repaint above already use the
            ' selection as it stands before focus arrives.
            If MyBase.AllowFocus Then MyBase.Focus()
        End Sub
        ''' <summary>
        ''' Hook for a plain left press on a node that is already selected; the base does nothing.
        ''' </summary>
        Protected Overridable Sub OnSameNodeClicked()
        End Sub
        ''' <summary>
        ''' Left clicks on the expander column, or anywhere IsNodeSelectable rejects, toggle nodes
        ''' that have or can load children. A click in the checkbox band, between indent + IconSize
        ''' + gap4px and indent + 2 * IconSize (exclusive), flips Checked. Any other click raises
        ''' NodeMouseClick, and a plain click on the label of the node clicked last arms the edit
        ''' timer when AllowEdit is on.
        ''' </summary>
        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Dim node As Tree.TreeNode = Me.GetNodeAt(e.Location)
            If node IsNot Nothing Then
                ' A partly visible bottom row is scrolled fully into view before it is handled.
                Me.EnsureVisible(node, 0)
                If e.Button = MouseButtons.Left Then
                    Dim indent As Integer = Me.GetNodeIndent(node)
                    If (e.X >= indent AndAlso e.X <= indent + Display.IconSize) OrElse Not Me.IsNodeSelectable(node, e.Location) Then
                        If node.HasChildren OrElse node.HasNodesPending Then
                            Me.ToggleNodeExpanded(node)
                        End If
                    Else
                        If Me.CheckBoxes AndAlso e.X > indent + Display.IconSize + gap4px AndAlso e.X < indent + Display.IconSize + Display.IconSize Then
                            node.Checked = Not node.Checked
                            MyBase.Invalidate()
                        Else
                            Me.OnNodeMouseClick(New TreeNodeMouseEventArgs(node, e.Button, e.Location))
                            If Control.ModifierKeys = Keys.None AndAlso e.X >= Me.GetNodeTextLeft(node) Then
                                If Me.lastClickedTextNode IsNot Nothing AndAlso node.Id = Me.lastClickedTextNode.Id AndAlso Me.AllowEdit Then
                                    Me.mouseClickDelayTimer.Start()
                                End If
                                Me.lastClickedTextNode = node
                            End If
                        End If
                    End If
                ElseIf e.Button = MouseButtons.Middle Then
                    ' Middle clicks are reported only to the right of the indent and only on
                    ' selectable parts of the row; they never toggle or edit.
                    Dim indent As Integer = Me.GetNodeIndent(node)
                    If e.X >= indent AndAlso Me.IsNodeSelectable(node, e.Location) Then
                        Me.OnNodeMouseClick(New TreeNodeMouseEventArgs(node, e.Button, e.Location))
                    End If
                End If
            End If
        End Sub
        Public Event NodeMouseClick(ByVal sender As Object, ByVal e As TreeNodeMouseEventArgs)
        Protected Overridable Sub OnNodeMouseClick(ByVal e As TreeNodeMouseEventArgs)
            RaiseEvent NodeMouseClick(Me, e)
        End Sub
        ''' <summary>
        ''' Double clicks go to the OnNodeMouseDoubleClick hook only when they land on a row.
        ''' </summary>
        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            Dim node As Tree.TreeNode = Me.GetNodeAt(e.Location)
            If node IsNot Nothing Then Me.OnNodeMouseDoubleClick(New TreeNodeMouseEventArgs(node, e.Button, e.Location))
        End Sub
        Protected Overridable Sub OnNodeMouseDoubleClick(ByVal e As TreeNodeMouseEventArgs)
        End Sub

        ''' <summary>
        ''' The timer is one-shot. If focus was lost meanwhile, lastClickedTextNode is Nothing and
        ''' BeginEdit returns after OnBeforeEdit.
        ''' </summary>
        Private Sub mouseClickTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            Me.mouseClickDelayTimer.Stop()
            If Me.AllowEdit Then Me.BeginEdit(Me.lastClickedTextNode)
        End Sub

        ''' <summary>
        ''' searchFor holds only the most recent typed character, because OnKeyPress replaces it on
        ''' every press instead of appending.
        ''' </summary>
        Private lastKeyPressTime As Long, searchFor As String = ""
        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            ' Keys pass straight to the base when selection is disabled or when any modifier other
            ' than Shift alone is held.
            If Me.SelectionMode = SelectionMode.None OrElse (Control.ModifierKeys <> Keys.None AndAlso Control.ModifierKeys <> Keys.Shift) Then
                MyBase.OnKeyDown(e)
                Return
            End If
            ' Number of rows to move, negative for up. Zero means the key changes no selection.
            Dim selectionAdjustment As Integer = 0
            Select Case e.KeyCode
                Case Keys.Up
                    selectionAdjustment = -1
                Case Keys.Left
                    selectionAdjustment = 0
                    ' Left collapses an expanded node. On a node that is already collapsed it
                    ' moves up one row; it does not jump to the parent.
                    Dim node As Tree.TreeNode = Me.SelectedNode
                    If node IsNot Nothing Then
                        If Not node.Expanded Then
                            selectionAdjustment = -1
                        Else
                            Me.ToggleNodeExpanded(node)
                        End If
                    End If
                Case Keys.Down
                    selectionAdjustment = 1
                Case Keys.Right
                    selectionAdjustment = 0
                    ' Right expands the node, loading pending children through NodesLoading first,
                    ' and then moves onto the first child when children exist.
                    Dim node As Tree.TreeNode = Me.SelectedNode
                    If node IsNot Nothing Then
                        If node.NodesCount = 0 AndAlso node.HasNodesPending Then
                            Me.ToggleNodeExpanded(node)
                        ElseIf node.NodesCount > 0 AndAlso Not node.Expanded Then
                            Me.ToggleNodeExpanded(node)
                        End If
                        If node.NodesCount > 0 Then selectionAdjustment = 1
                    End If
                Case Keys.PageUp
                    selectionAdjustment = -Me.NodesPerPageTruncated
                Case Keys.PageDown
                    selectionAdjustment = Me.NodesPerPageTruncated
                Case Keys.Home
                    ' Home and End use the full node count so the clamping below lands exactly on
                    ' the first or last row.
                    selectionAdjustment = -Me.nodeCount
                Case Keys.End
                    selectionAdjustment = Me.nodeCount
                Case Keys.Delete
                    Me.OnDeleteKeyDown()
                Case Keys.Space
                    ' Space toggles the check mark only when checkboxes are shown, and the key
                    ' press is suppressed so it produces no character.
                    If Not Me.CheckBoxes Then Return
                    e.SuppressKeyPress = True
                    e.Handled = True
                    Dim node As Tree.TreeNode = Me.SelectedNode
                    If node IsNot Nothing Then
                        node.Checked = Not node.Checked
                        MyBase.Invalidate()
                    End If
                Case Else
                    Return
            End Select
            If selectionAdjustment <> 0 Then
                Dim curIndex As Integer = Me.SelectedNodeOrdinalIndex, newIndex As Integer = curIndex
                ' Steps in the chosen direction until IsNodeSelectable accepts the index. Going
                ' past either end flips the direction and clamps. With 5 nodes, current row 3 and
                ' PageDown over 10 rows, 13 clamps to 4; if row 4 is not selectable, the loop
                ' steps back to 3.
                Do
                    newIndex += selectionAdjustment
                    If newIndex < 0 Then
                        selectionAdjustment = 1 : newIndex = 0
                    ElseIf newIndex >= Me.nodeCount Then
                        selectionAdjustment = -1 : newIndex = Me.nodeCount - 1
                    End If
                Loop While Not Me.IsNodeSelectable(newIndex)
                ' The selection is reapplied even when the index is unchanged if several nodes are
                ' selected, so a plain arrow collapses a multi-selection. With Shift held,
                ' SetSelectedNodes extends the range from the anchor instead.
                If newIndex <> curIndex OrElse Me.treeData.SelectedNodes.Count > 1 Then
                    Me.SetSelectedNodes(Me.treeData.GetNodeAt(newIndex), True, True)
                End If
            End If
            e.Handled = True
            MyBase.OnKeyDown(e)
        End Sub
        Protected Overridable Sub OnDeleteKeyDown()
        End Sub
        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            ' Each printable key searches the root nodes for that single character; control
            ' characters do not search. Every key press is marked handled.
            If Not Char.IsControl(e.KeyChar) Then
                Me.searchFor = e.KeyChar
                Me.Find(Me.searchFor, True)
            End If
            e.Handled = True
            Me.lastKeyPressTime = DateTime.UtcNow.Ticks
        End Sub

        ''' <summary>
        ''' Snapshot of the top row, the expanded node paths, the given sort order and the selected
        ''' node's path, for SetState to restore later.
        ''' </summary>
        Public Function GetState(ByVal sortingOrder As SortOrder) As TreeState
            Return New TreeState With {.TopIndex = Me.TopIndex, .ExpandedNodePaths = Me.treeData.GetExpandedNodes(), .SortingOrder = sortingOrder, .SelectedNodePath = Me.GetSelectedPath()}
        End Function
        ''' <summary>
        ''' Order matters: nodes are expanded first so the saved rows exist in the ordinal list
        ''' before TopIndex is set, and selecting last may scroll again, because SetSelectedNodes
        ''' runs EnsureVisible.
        ''' </summary>
        Public Sub SetState(ByVal state As TreeState)
            Me.SetExpandedNodes(state.ExpandedNodePaths, state.SortingOrder, False)
            Me.TopIndex = state.TopIndex
            Me.SetSelectedPath(state.SelectedNodePath, state.SortingOrder)
        End Sub

        ''' <summary>
        ''' Replaces the root's children. Nothing here recomputes nodeCount or repaints; ResetTree
        ''' does both.
        ''' </summary>
        Public Sub SetNodes(ByVal nodes As IList(Of TreeNodeData))
            Me.Tree.Root.SetNodes(nodes, True)
        End Sub
        ''' <summary>
        ''' The tree expands the saved paths, loading children through OnNodesLoading where needed.
        ''' When it reports a node to select and selectNode is True, that node is selected without
        ''' raising AfterSelect. Scroll metrics are refreshed last.
        ''' </summary>
        Public Sub SetExpandedNodes(ByVal values As List(Of String()), ByVal sorting As SortOrder, ByVal selectNode As Boolean)
            Dim toSelect As Tree.TreeNode = Nothing
            If Me.treeData.SetExpandedNodes(values, sorting, AddressOf OnNodesLoading, toSelect) AndAlso selectNode Then
                Me.SetSelectedNodes(toSelect, True, False)
            End If
            Me.SetScrollBarMetrics()
        End Sub
        ''' <summary>
        ''' Builds the path from the root down to the first selected node, using ComparableValue and
        ''' falling back to Text. A node at Level 2 gives three entries: root, child, node. Returns
        ''' Nothing when nothing is selected.
        ''' </summary>
        Public Function GetSelectedPath() As String()
            If Me.treeData.SelectedNodes.Count = 0 Then Return Nothing
            Dim node As Tree.TreeNode = Me.treeData.SelectedNodes(0)
            Dim path(node.Level) As String
            For i As Integer = node.Level To 0 Step -1
                path(i) = If(node.ComparableValue Is Nothing, node.Text, node.ComparableValue)
                node = node.Parent
            Next
            Return path
        End Function
        Private Sub SetSelectedPath(ByVal path As String(), ByVal sorting As SortOrder)
            Dim pathNode As Tree.TreeNode = Nothing
            Dim lastPathIndex As Integer
            ' A missing path, or one the tree cannot resolve, clears the selection. That clear
            ' neither repaints nor raises AfterSelect.
            If path Is Nothing OrElse Not Me.treeData.SetSelectedPathNode(path, sorting, pathNode, lastPathIndex) Then
                Me.SetSelectedNodes(Nothing, True, True)
                Return
            End If
            Me.SetSelectedNodes(pathNode, True, True)
        End Sub
        ''' <summary>
        ''' The modifier keys choose how the selection changes. Single-selection mode, or a node
        ''' that IsMultiSelectAllowed rejects, behaves as if no modifier were held. Combined
        ''' modifiers such as Ctrl+Shift match no case and leave the selection unchanged. Passing
        ''' Nothing clears the selection without repainting or notifying.
        ''' </summary>
        Private Sub SetSelectedNodes(ByVal node As Tree.TreeNode, ByVal ensureVisibility As Boolean, ByVal raiseNotification As Boolean)
            If node Is Nothing Then
                Me.treeData.SelectedNodes.Clear()
                Return
            End If
            If ensureVisibility Then Me.EnsureVisible(node, 0) 'if item selected by code (e.g. item drop), then ensure receiving node is visible
            Select Case If(Me.SelectionMode = SelectionMode.One OrElse Not Me.IsMultiSelectAllowed(node), Keys.None, Control.ModifierKeys)
                Case Keys.None
                    Me.SetSelectedNode(node, raiseNotification)
                ' Ctrl only adds nodes; it never removes one already selected.
                Case Keys.Control
                    If Not Me.treeData.SelectedNodes.Contains(node) Then
                        Me.treeData.SelectedNodes.Add(node)
                        MyBase.Invalidate()
                        If raiseNotification Then Me.OnAfterSelect(New TreeNodeEventArgs(node))
                    End If
                ' Alt toggles the node in or out of the selection.
                Case Keys.Alt
                    If Not Me.treeData.SelectedNodes.Contains(node) Then
                        Me.treeData.SelectedNodes.Add(node)
                    Else
                        Me.treeData.SelectedNodes.Remove(node)
                    End If
                    MyBase.Invalidate()
                    If raiseNotification Then Me.OnAfterSelect(New TreeNodeEventArgs(node))
                ' Shift selects the inclusive range between the node and the anchor set by the
                ' last single selection. If the anchor is no longer visible, the range starts at
                ' row 0. After the swap, lowerSelectionLimit holds the larger ordinal: anchor 2
                ' and node 6 give rows 2..6. Selected nodes outside the range are dropped.
                Case Keys.Shift
                    Dim selectionChanged As Boolean = False

                    Dim lowerSelectionLimit As Integer = node.GetOrdinalIndex()
                    Dim upperSelectionLimit As Integer = Me.Tree.GetNodeOrdinalIndex(Me.anchorSelectedNodeId)
                    If upperSelectionLimit = -1 Then upperSelectionLimit = 0
                    Dim temp As Integer = lowerSelectionLimit
                    If lowerSelectionLimit < upperSelectionLimit Then
                        lowerSelectionLimit = upperSelectionLimit
                        upperSelectionLimit = temp
                    End If

                    ' Remove any selection lost
                    Dim deSelectList As New List(Of Tree.TreeNode)
                    ' Nodes to drop are collected first and removed afterwards, because removing
                    ' from SelectedNodes while enumerating it would break the enumeration.
                    For Each n As Tree.TreeNode In Me.treeData.SelectedNodes
                        Dim ordinalIndex As Integer = n.GetOrdinalIndex()
                        If ordinalIndex < upperSelectionLimit OrElse ordinalIndex > lowerSelectionLimit Then
                            selectionChanged = True
                            deSelectList.Add(n)
                        End If
                    Next
                    For Each n As Tree.TreeNode In deSelectList
                        Me.treeData.SelectedNodes.Remove(n)
                    Next

                    ' Add any newly selected
                    For ordinalIndex As Integer = upperSelectionLimit To lowerSelectionLimit
                        Dim selectNode As Tree.TreeNode = Me.treeData.GetNodeAt(ordinalIndex) 'should succeed as ordinalIndex is between 0 and .NodesCount
                        If Not Me.treeData.SelectedNodes.Contains(selectNode) Then
                            selectionChanged = True
                            Me.treeData.SelectedNodes.Add(selectNode)
                        End If
                    Next
                    If selectionChanged Then
                        MyBase.Invalidate()
                        ' AfterSelect reports the clicked node, not the whole range, and fires
                        ' only if the range actually changed.
                        If raiseNotification Then Me.OnAfterSelect(New TreeNodeEventArgs(node))
                    End If
            End Select
        End Sub
        ''' <summary>
        ''' Id of the node most recently made the sole selection. Shift ranges start from it; -1
        ''' until the first one.
        ''' </summary>
        Private anchorSelectedNodeId As Integer = -1
        Protected Sub SetSelectedNode(ByVal node As Tree.TreeNode)
            Me.SetSelectedNode(node, False)
        End Sub
        ''' <summary>
        ''' Does nothing when the node is already the only selection. Otherwise it becomes the sole
        ''' selection and the new Shift anchor. Nothing clears the selection and repaints without
        ''' notifying.
        ''' </summary>
        Public Sub SetSelectedNode(ByVal node As Tree.TreeNode, ByVal raiseNotification As Boolean)
            If node Is Nothing Then
                If Me.treeData.SelectedNodes.Count > 0 Then
                    Me.treeData.SelectedNodes.Clear()
                    MyBase.Invalidate()
                End If
            ElseIf Me.treeData.SelectedNodes.Count <> 1 OrElse Not node.Selected Then
                Me.anchorSelectedNodeId = node.Id
                Me.treeData.SelectedNodes.Clear()
                Me.treeData.SelectedNodes.Add(node)
                MyBase.Invalidate()
                If raiseNotification Then Me.OnAfterSelect(New TreeNodeEventArgs(node))
            End If
        End Sub
        ''' <summary>
        ''' Metrics are recomputed first so nodeCount matches the rebuilt tree. The selection is
        ''' then set silently and shown with one spare row below it.
        ''' </summary>
        Public Sub ResetTree(ByVal selectedNode As Tree.TreeNode)
            Me.SetScrollBarMetrics()
            Me.SetSelectedNode(selectedNode, False)
            If selectedNode IsNot Nothing Then Me.EnsureVisible(selectedNode, 1)
            MyBase.Invalidate()
        End Sub

        ''' <summary>
        ''' Delegates the search to the model. Integer.MinValue puts the found node on the top row
        ''' before it is selected with AfterSelect raised, and then the OnNodeFind hook runs.
        ''' </summary>
        Public Function Find(ByVal searchFor As String, ByVal restrictToRootNode As Boolean) As Boolean
            Dim node As Tree.TreeNode = Nothing
            Dim ordinalIndex As Integer
            If Not Me.treeData.Find(searchFor, restrictToRootNode, node, ordinalIndex) Then Return False
            Me.EnsureVisible(node, Integer.MinValue)
            Me.SetSelectedNode(node, True)
            Me.OnNodeFind()
            Return True
        End Function

        Protected Overridable Sub OnNodeFind()
        End Sub

        ''' <summary>
        ''' Subclasses can veto an edit with e.Cancel. This runs even when the node is Nothing,
        ''' before BeginEdit checks for that.
        ''' </summary>
        Protected Overridable Sub OnBeforeEdit(ByVal e As TreeNodeCancelEventArgs)
        End Sub
        Protected Overridable Sub OnAfterEdit(ByVal e As TreeNodeEditEventArgs)
        End Sub
        ''' <summary>
        ''' The TextBox and its handlers are set up only once. Rows no taller than the font height
        ''' plus three scaled pixels get compact padding. The box covers the row from the label
        ''' start to the right edge; for a node not on screen, GetNodeBounds is empty, so it lands
        ''' at the top with zero height. Tag marks the edit as in progress.
        ''' </summary>
        Public Overridable Sub BeginEdit(ByVal node As Tree.TreeNode)
            Dim e As New TreeNodeCancelEventArgs(node, TreeViewAction.Unknown)
            Me.OnBeforeEdit(e)
            If node Is Nothing OrElse e.Cancel Then Return
            If Me.userInputControl Is Nothing Then
                Me.userInputControl = New TextBox
                Me.userInputControl.BackColor = Me.Colors.Default(0.25)
                Me.userInputControl.ForeColor = Me.Colors.Default.ForeColor
                AddHandler Me.userInputControl.KeyDown, AddressOf userInputControl_KeyDown
                AddHandler Me.userInputControl.Leave, AddressOf userInputControl_Leave
            End If
            Dim editBounds As Rectangle = Me.GetNodeBounds(node)
            If editBounds.Height <= Display.DefaultFontHeight + Display.DpiScaledPx(3) Then
                userInputControl.Padding = New Padding(2, 0, 2, 1)
            Else
                userInputControl.Padding = New Padding(2, Display.DpiScaledPx(2), 2, Display.DpiScaledPx(2))
            End If
            editBounds.X = Me.GetNodeTextLeft(node)
            editBounds.Width = Me.ClientRectangle.Width - editBounds.X
            Me.userInputControl.Bounds = editBounds
            Me.userInputControl.Tag = node
            Me.userInputControl.Text = node.Text
            Me.userInputControl.Initialise()
            MyBase.Controls.Add(Me.userInputControl)
            Me.userInputControl.Visible = True
            Me.userInputControl.BringToFront()
            Me.userInputControl.Focus()
        End Sub
        ''' <summary>
        ''' Requires that an edit box exists. Tag is cleared first so that a Leave raised while the
        ''' box is removed or hidden finds no edit in progress and does not call EndEdit a second
        ''' time. OnAfterEdit always fires, with labelChanged False when the text was discarded.
        ''' </summary>
        Protected Sub EndEdit(ByVal saveData As Boolean)
            Dim node As Tree.TreeNode = CType(Me.userInputControl.Tag, Tree.TreeNode)
            Me.userInputControl.Tag = Nothing
            MyBase.Controls.Remove(Me.userInputControl)
            Me.userInputControl.Visible = False
            Dim labelChanged As Boolean = False
            If saveData Then
                labelChanged = (node.Text <> Me.userInputControl.Text)
                node.Text = Me.userInputControl.Text
            End If
            Me.OnAfterEdit(New TreeNodeEditEventArgs(node, labelChanged))
        End Sub
        ''' <summary>
        ''' Enter and Tab commit the edit; Escape and Ctrl+Z discard it. Suppressing the key press
        ''' keeps the key from also reaching the TextBox as input.
        ''' </summary>
        Private Sub userInputControl_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Enter, Keys.Tab
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Me.EndEdit(True)
                Case Keys.Escape
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Me.EndEdit(False)
                Case Keys.Z
                    If e.Control Then
                        e.Handled = True
                        e.SuppressKeyPress = True
                        Me.EndEdit(False)
                    End If
            End Select
        End Sub
        Private Sub userInputControl_Leave(ByVal sender As Object, ByVal e As EventArgs)
            ' Moving focus away commits the edit, but only while one is still in progress.
            If Not Me.userInputControl.Tag Is Nothing Then Me.EndEdit(True)
        End Sub

        ''' <summary>
        ''' Requires a selected node, which becomes the parent. The name is checked
        ''' case-insensitively only against children whose Tag is Nothing, and each clash adds a
        ''' counter before the scan restarts: with children "New" and "new (2)", the default "New"
        ''' becomes "New (3)". The node comes from CreateNewNode, then it is selected, scrolled into
        ''' view and opened for editing.
        ''' </summary>
        Public Function AddNewNode(ByVal defaultName As String) As Tree.TreeNode
            Dim newParent As Tree.TreeNode = Me.SelectedNode
            Dim newName As String = defaultName, nameExists As Boolean, namePostfix As Integer = 1
            Do
                nameExists = False
                For i As Integer = 0 To newParent.NodesCount - 1
                    Dim node As Tree.TreeNode = newParent.Nodes(i)
                    If node.Tag Is Nothing AndAlso String.Compare(node.Text, newName, StringComparison.OrdinalIgnoreCase) = 0 Then
                        nameExists = True
                        namePostfix += 1
                        newName = defaultName & " (" & namePostfix & ")"
                        Exit For
                    End If
                Next
            Loop While nameExists
            Dim newNode As Tree.TreeNode = Me.CreateNewNode(newParent, newName)
            Me.SetSelectedNode(newNode, False)
            Me.SetScrollBarMetrics()
            Me.EnsureVisible(newNode, 1)
            MyBase.Invalidate()
            Me.Focus()
            Me.BeginEdit(Me.SelectedNode)
            Return newNode
        End Function
        ''' <summary>
        ''' The base returns Nothing, so AddNewNode produces a node only in subclasses that override
        ''' this to insert one under parentNode.
        ''' </summary>
        Protected Overridable Function CreateNewNode(ByVal parentNode As Tree.TreeNode, ByVal name As String) As Tree.TreeNode
            Return Nothing
        End Function
        Public Overridable Function RemoveNode(ByVal node As Tree.TreeNode) As Tree.TreeNode
            ' The next node in the same section is taken before Remove, while the node is still
            ' linked into the tree. It is then selected silently and kept in view with one spare
            ' row.
            Dim newSelected As Tree.TreeNode = node.GetNextNodeInSameSection()
            node.Remove()
            Me.SetSelectedNode(newSelected)
            Me.SetScrollBarMetrics()
            Me.EnsureVisible(Me.SelectedNode, 1)
            MyBase.Invalidate()
            Return newSelected
        End Function

        Protected Overrides Sub OnDragStarting(ByVal e As MouseEventArgs)
            ' NodeDragStarting fires only when drops are enabled and the press was on a row.
            If Not MyBase.AllowDrop Then Return
            Dim node As Tree.TreeNode = Me.GetNodeAt(e.Location)
            If node IsNot Nothing Then RaiseEvent NodeDragStarting(Me, New TreeNodeEventArgs(node))
        End Sub
        Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
            MyBase.OnDragEnter(e)
            ' Clears any stale drag highlight from an earlier drag. The drop point arrives in
            ' screen coordinates and is converted to client ones, and node may be Nothing over
            ' empty space.
            Me.lastDragHighlightedNode = Nothing
            Dim node As Tree.TreeNode = Nothing
            Me.TryGetNodeAt(Me.PointToClient(New Point(e.X, e.Y)), node)
            Dim queryArgs As TreeViewQueryDragOverEventArgs = New TreeViewQueryDragOverEventArgs(e, node)
            Me.OnQueryDragOver(queryArgs)
            e.Effect = queryArgs.Effect
        End Sub
        Protected Overrides Sub OnQueryContinueDrag(ByVal e As QueryContinueDragEventArgs)
            MyBase.OnQueryContinueDrag(e)
            ' When the drag is dropped or cancelled, so the action is no longer Continue, the
            ' LowLight highlight is removed.
            If Me.lastDragHighlightedNode IsNot Nothing AndAlso e.Action <> DragAction.Continue Then
                Me.PaintDragHighlightedNode(Me.lastDragHighlightedNode, Me.lastDragHighlightedIndex, False)
            End If
        End Sub
        Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
            MyBase.OnDragOver(e)
            Dim clientPoint As Point = Me.PointToClient(New Point(e.X, e.Y))
            Dim node As Tree.TreeNode = Nothing
            Dim ordinalIndex As Integer = Me.TryGetNodeAt(clientPoint, node)
            Dim queryArgs As TreeViewQueryDragOverEventArgs = New TreeViewQueryDragOverEventArgs(e, node)
            Me.OnQueryDragOver(queryArgs)
            e.Effect = queryArgs.Effect
            ' A cancelled query leaves everything as it is. Hovering over empty space only clears
            ' the old highlight.
            If queryArgs.Cancel Then Return
            If node Is Nothing Then
                If Me.lastDragHighlightedNode IsNot Nothing Then
                    Me.PaintDragHighlightedNode(Me.lastDragHighlightedNode, Me.lastDragHighlightedIndex, False)
                End If
                Return
            End If
            ' The top area means the hovered row is the first visible one while there is room to
            ' scroll up. The bottom area is the last default-row height of the client area when
            ' more nodes exist than fit on one page.
            Dim draggedOverTopArea As Boolean = (ordinalIndex <= Me.TopIndex AndAlso Me.TopIndex > 0)
            Dim draggedOverBottomArea As Boolean = (clientPoint.Y >= Me.ClientRectangle.Height - Me.defaultNodeHeight AndAlso Me.nodeCount > Me.NodesPerPageTruncated)
            Dim sleepTime As Integer = 0
            If draggedOverTopArea OrElse draggedOverBottomArea Then
                Dim dragScrollCount As Integer = 0
                If Me.itemDragScrollStartTicks = Long.MinValue Then
                    sleepTime = 50
                    Me.itemDragScrollStartTicks = DateTime.UtcNow.Ticks
                    dragScrollCount = 1
                Else
                    ' Ticks divided by 10000 give milliseconds. The first event scrolls one row
                    ' and sleeps 50 ms. After that, with t ms elapsed, the sleep is 50 - t\50 and
                    ' the step is 5 - sleep\10: t=500 gives 40 ms and 1 row, and t=1000 gives 30
                    ' ms and 2 rows. Past 2250 ms it scrolls 5 rows every 5 ms. Under 50 ms the
                    ' step works out to 0 rows.
                    Dim dragOverTime As Long = (DateTime.UtcNow.Ticks - Me.itemDragScrollStartTicks) \ 10000
                    If dragOverTime > 2250 Then
                        sleepTime = 5
                        dragScrollCount = 5
                    Else
                        sleepTime = 50 - CInt(dragOverTime \ 50)
                        dragScrollCount = 5 - sleepTime \ 10
                    End If
                End If
                If draggedOverTopArea Then
                    Me.TopIndex -= dragScrollCount
                Else
                    Me.TopIndex += dragScrollCount
                End If
            Else
                Me.itemDragScrollStartTicks = Long.MinValue
            End If
            ' While autoscrolling, every event counts as a change, so the highlight is repainted
            ' and the hover-to-expand timer keeps restarting.
            Dim itemHasChanged As Boolean = (Not Me.IsSameNode(node, Me.lastDragHighlightedNode) OrElse draggedOverTopArea OrElse draggedOverBottomArea)

            If itemHasChanged Then
                Me.lastDragEventTicks = DateTime.UtcNow.Ticks
            ElseIf (DateTime.UtcNow.Ticks - Me.lastDragEventTicks) \ 10000 > 750 Then
                If Not node.Expanded Then Me.ToggleNodeExpanded(node)
                Me.lastDragEventTicks = DateTime.UtcNow.Ticks
            End If

            If Me.lastDragHighlightedNode IsNot Nothing Then
                If itemHasChanged Then Me.PaintDragHighlightedNode(Me.lastDragHighlightedNode, Me.lastDragHighlightedIndex, False)
            End If
            If node IsNot Nothing Then
                If itemHasChanged Then
                    Me.PaintDragHighlightedNode(node, ordinalIndex, True)
                    ' Update paints at once, so the new highlight shows before the thread sleep
                    ' below.
                    MyBase.Update()
                End If
            End If

            ' Sleeping on the UI thread is what sets the autoscroll speed.
            If sleepTime > 0 Then System.Threading.Thread.Sleep(sleepTime)
        End Sub
        Protected Overridable Sub OnQueryDragOver(ByVal e As TreeViewQueryDragOverEventArgs)
            ' The default refuses the drop when AllowDrop is off and otherwise offers Move.
            ' Setting Cancel makes OnDragOver skip highlighting and autoscroll.
            If Not MyBase.AllowDrop Then e.Cancel = True : Return
            e.Effect = DragDropEffects.Move
        End Sub
        Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)
            MyBase.OnDragLeave(e)
            ' Leaving the panel drops the highlight and repaints.
            If Me.lastDragHighlightedNode IsNot Nothing Then
                Me.lastDragHighlightedIndex = -1
                Me.lastDragHighlightedNode = Nothing
                MyBase.Invalidate()
            End If
        End Sub
        ''' <summary>
        ''' Used by subclasses after a drop: the target is flashed in the Modified state for 300 ms,
        ''' unless it is the selected node. Refresh paints at once, and DoEvents handles pending
        ''' messages before the state is cleared. The drag highlight is cleared in every case.
        ''' </summary>
        Protected Sub HighlightDropNode()
            If Me.lastDragHighlightedNode Is Nothing Then Return
            Dim currentSelected As Tree.TreeNode = Me.SelectedNode
            If currentSelected Is Nothing OrElse Me.lastDragHighlightedNode.Id <> currentSelected.Id Then ' if selected node is moved then highlight would have already occured
                Me.lastModifiedNode = Me.lastDragHighlightedNode : MyBase.Refresh() : System.Threading.Thread.Sleep(300) : Application.DoEvents() : Me.lastModifiedNode = Nothing
            End If
            Me.lastDragHighlightedNode = Nothing
            Me.lastDragHighlightedIndex = -1
            MyBase.Invalidate()
        End Sub
        ''' <summary>
        ''' Only records the target and invalidates; OnPaint does the drawing by giving the recorded
        ''' row the LowLight state.
        ''' </summary>
        Private Sub PaintDragHighlightedNode(ByVal node As Tree.TreeNode, ByVal index As Integer, ByVal [set] As Boolean)
            If [set] Then 'item highlighted
                Me.lastDragHighlightedNode = node
                Me.lastDragHighlightedIndex = index
            Else
                Me.lastDragHighlightedNode = Nothing
                Me.lastDragHighlightedIndex = -1
            End If
            MyBase.Invalidate()
        End Sub
        ''' <summary>
        ''' Collapsing can be vetoed in BeforeCollapse. Selected descendants, when allowed, are
        ''' deselected and the collapsed node is selected instead, so the selection does not vanish
        ''' into hidden rows. Expanding can be vetoed in BeforeExpand. Pending children are loaded
        ''' first, and the node expands only if it has children after loading.
        ''' </summary>
        Protected Sub ToggleNodeExpanded(ByVal node As Tree.TreeNode)
            Dim nodeEventArgs As New TreeNodeCancelEventArgs(node, TreeViewAction.ByMouse)
            If node.Expanded Then
                Me.OnBeforeCollapse(nodeEventArgs)
                If Not nodeEventArgs.Cancel Then
                    node.Expanded = False

                    ' Fix selected node if it has become invisible
                    Dim nodesToDeselect As New List(Of Tree.TreeNode)
                    For Each childNode As Tree.TreeNode In Me.treeData.SelectedNodes
                        If node.IsParentOfNode(childNode) AndAlso Me.IsCollapseSelectionChangeAllowed() Then
                            nodesToDeselect.Add(childNode)
                        End If
                    Next
                    If nodesToDeselect.Count > 0 Then
                        For Each n As Tree.TreeNode In nodesToDeselect
                            n.Selected = False
                        Next
                        node.Selected = True
                    End If

                    Me.SetScrollBarMetrics()
                    Me.OnAfterCollapse(nodeEventArgs)
                    MyBase.Invalidate()
                End If
            Else
                Me.OnBeforeExpand(nodeEventArgs)
                If Not nodeEventArgs.Cancel Then
                    If node.NodesCount = 0 AndAlso node.HasNodesPending Then
                        ' Populate nodes
                        Me.OnNodesLoading(New TreeNodeEventArgs(node))
                    End If
                    If node.NodesCount > 0 Then
                        node.Expanded = True
                        Me.SetScrollBarMetrics()
                        ' Assigning Checked to itself runs the Checked setter again now that the
                        ' children exist.
                        If Me.CheckBoxes AndAlso node.CheckState = CheckState.Checked Then node.Checked = node.Checked
                        Dim index As Integer = node.GetOrdinalIndex()
                        Dim perPage As Integer = Me.NodesPerPageTruncated
                        ' Scrolls so as many children as fit come into view. With 10 rows per
                        ' page, TopIndex 0, the node at 7 and 5 children, TopIndex becomes 7 + 5 -
                        ' 10 + 1 = 3. With 20 children it becomes 7 + 9 - 10 + 1 = 7, putting the
                        ' node on the top row.
                        If index + node.NodesCount >= Me.TopIndex + perPage Then
                            Me.TopIndex = index + If(node.NodesCount < perPage, node.NodesCount, perPage - 1) - perPage + 1
                        End If
                        Me.OnAfterExpand(nodeEventArgs)
                    End If
                    MyBase.Invalidate()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Subclasses return False to keep hidden descendants selected when their parent collapses.
        ''' </summary>
        Protected Overridable Function IsCollapseSelectionChangeAllowed() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Keyboard navigation filter, used by the stepping loop in OnKeyDown. The base accepts
        ''' every row.
        ''' </summary>
        Protected Overridable Function IsNodeSelectable(ByVal ordinalIndex As Integer) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' A mouse point selects only to the right of the expander column, so clicks on the arrow
        ''' toggle the node instead of selecting it.
        ''' </summary>
        Protected Overridable Function IsNodeSelectable(ByVal node As Tree.TreeNode, ByVal pt As Point) As Boolean
            Return node IsNot Nothing AndAlso pt.X > Me.GetNodeIndent(node) + Display.IconSize
        End Function
        ''' <summary>
        ''' By default any node may join a multi-selection when SelectionMode is MultiExtended;
        ''' subclasses can restrict this per node.
        ''' </summary>
        Protected Overridable Function IsMultiSelectAllowed(ByVal node As Tree.TreeNode) As Boolean
            Return Me.SelectionMode = SelectionMode.MultiExtended
        End Function

        Public Event AfterSelect(ByVal sender As Object, ByVal e As TreeNodeEventArgs)
        Public Event NodesLoading(ByVal sender As Object, ByVal e As TreeNodeEventArgs)
        Public Event BeforeExpand(ByVal sender As Object, ByVal e As TreeNodeCancelEventArgs)
        Public Event AfterExpand(ByVal sender As Object, ByVal e As TreeNodeEventArgs)
        Public Event BeforeCollapse(ByVal sender As Object, ByVal e As TreeNodeCancelEventArgs)
        Public Event AfterCollapse(ByVal sender As Object, ByVal e As TreeNodeEventArgs)
        Public Event NodeDragStarting(ByVal sender As Object, ByVal e As TreeNodeEventArgs)
        Protected Overridable Sub OnAfterSelect(ByVal e As TreeNodeEventArgs)
            RaiseEvent AfterSelect(Me, e)
        End Sub
        ''' <summary>
        ''' ToggleNodeExpanded checks NodesCount right after this returns, so handlers must add the
        ''' children synchronously.
        ''' </summary>
        Protected Overridable Sub OnNodesLoading(ByVal e As TreeNodeEventArgs)
            RaiseEvent NodesLoading(Me, e)
        End Sub
        Protected Overridable Sub OnBeforeExpand(ByVal e As TreeNodeCancelEventArgs)
            RaiseEvent BeforeExpand(Me, e)
        End Sub
        Protected Overridable Sub OnAfterExpand(ByVal e As TreeNodeEventArgs)
            RaiseEvent AfterExpand(Me, e)
        End Sub
        Protected Overridable Sub OnBeforeCollapse(ByVal e As TreeNodeCancelEventArgs)
            RaiseEvent BeforeCollapse(Me, e)
        End Sub
        Protected Overridable Sub OnAfterCollapse(ByVal e As TreeNodeEventArgs)
            RaiseEvent AfterCollapse(Me, e)
        End Sub
#End Region


#Region "ISelectablePanel Properties"
        ''' <summary>
        ''' Takes focus and, when nothing is selected, positions the goto walker with GoTo(1) and
        ''' selects its Current node without raising AfterSelect.
        ''' </summary>
        Private Sub ActivatePanel() Implements ISelectablePanel.ActivatePanel
            Me.Focus()
            If Me.SelectedNode Is Nothing AndAlso Me.gotoNodeTreeWalker.GoTo(1) Then
                Me.SetSelectedNode(Me.gotoNodeTreeWalker.Current)
            End If
        End Sub
        Private Function GetPanels() As ISelectablePanel() Implements ISelectablePanel.GetPanels
            ' The panel offers itself as its only selectable panel.
            Return New ISelectablePanel() {Me}
        End Function
        ''' <summary>
        ''' For exact multiples there is no extra row: a 40-pixel client area with 20-pixel rows
        ''' gives 39 \ 20 + 1 = 2.
        ''' </summary>
        Public ReadOnly Property NodesPerPageRoundedUp As Integer
            Get
                'this implementation outputs 3 if page is greater than 2 but less than 3 nodes high
                Return (Me.ClientRectangle.Height - 1) \ Me.defaultNodeHeight + 1
            End Get
        End Property
        ''' <summary>
        ''' Counts only rows that fit completely, using the default height even when rows vary: 50
        ''' pixels with 20-pixel rows gives 2.
        ''' </summary>
        Private ReadOnly Property NodesPerPageTruncated As Integer
            Get
                Return Me.ClientRectangle.Height \ Me.defaultNodeHeight
            End Get
        End Property
        ''' <summary>
        ''' Extra scroll height from the variable-height calculation, so the base can scroll far
        ''' enough to reach taller rows.
        ''' </summary>
        Protected Overrides ReadOnly Property PanelScrollHeightAdjustment As Integer
            Get
                Return Me.nodePageSizeAdjustment
            End Get
        End Property
#End Region


#Region "Private methods"
        Private Sub RefitControls()
            ' Resizing only hides the box. Its Tag still holds the node, so the edit itself is not
            ' ended.
            If Me.userInputControl IsNot Nothing AndAlso Me.userInputControl.Visible Then
                ' don't repainting the whole time due to label-edit control resizing may make the form flash
                Me.userInputControl.Visible = False
            End If
        End Sub
        ''' <summary>
        ''' Walks every visible node from the start to count them and sums the heights of rows from
        ''' rightIndex (the top row) onwards. In variable-height mode, the excess over default
        ''' heights is rounded up to whole default rows: 4 rows totalling 100 pixels at a 20-pixel
        ''' default give (100 - 80 - 1) \ 20 + 1 = 1 row, so 20 pixels. If setting AutoScrollHeight
        ''' moved TopIndex, the pass runs again from the new top, because the page sum depends on
        ''' it.
        ''' </summary>
        Public Sub SetScrollBarMetrics()
            Dim rightIndex As Integer = Me.TopIndex
            Dim updateMetrics As MethodInvoker = Sub()
                                                     Dim pageHeight As Integer = 0, pageCount As Integer = 0, count As Integer = 0
                                                     Me.nodeCount = 0
                                                     Me.sizingTreeWalker.GoTo(0)
                                                     While Me.sizingTreeWalker.MoveNext(False)
                                                         If count >= rightIndex Then
                                                             pageCount += 1
                                                             pageHeight += Me.GetNodeHeight(Me.sizingTreeWalker.Current)
                                                         End If
                                                         count += 1
                                                     End While
                                                     Me.nodePageSizeAdjustment = 0
                                                     If Me.variableNodeHeight Then
                                                         Me.nodePageSizeAdjustment = ((pageHeight - pageCount * Me.defaultNodeHeight - 1) \ Me.defaultNodeHeight + 1) * Me.defaultNodeHeight
                                                         If Me.nodePageSizeAdjustment < 0 Then nodePageSizeAdjustment = 0
                                                     End If
                                                     Me.nodeCount = count
                                                     Me.AutoScrollHeight = count
                                                 End Sub
            updateMetrics.Invoke()
            If Me.variableNodeHeight AndAlso Me.TopIndex <> rightIndex Then
                rightIndex = Me.TopIndex
                updateMetrics.Invoke()
            End If
        End Sub
        ''' <summary>
        ''' Sums the heights from TopIndex to the end and sets an adjustment only when they exceed
        ''' the default-height total and either fill the page or the view is already scrolled. Three
        ''' 30-pixel rows at a 20-pixel default give (90 - 60 - 1) \ 20 + 1 = 2 rows, so 40 pixels.
        ''' rightIndex holds the previous value, and the result reports whether it changed, so
        ''' callers relayout only when it did.
        ''' </summary>
        Private Function SetVariableNodeHeightAdjustment() As Boolean
            Dim rightIndex As Integer = Me.nodePageSizeAdjustment
            Me.nodePageSizeAdjustment = 0
            Me.sizingTreeWalker.GoTo(Me.TopIndex)
            Dim pageHeight As Integer = Me.ClientRectangle.Height, itemCount As Integer = 0, pageCount As Integer = 0
            While Me.sizingTreeWalker.MoveNext(False)
                pageCount += 1
                itemCount += Me.GetNodeHeight(Me.sizingTreeWalker.Current)
            End While
            If itemCount > pageCount * Me.defaultNodeHeight Then
                If itemCount >= pageHeight OrElse MyBase.VerticalScrollPosition > 0 Then
                    Me.nodePageSizeAdjustment = ((itemCount - pageCount * Me.defaultNodeHeight - 1) \ Me.defaultNodeHeight + 1) * Me.defaultNodeHeight
                End If
            End If
            Return (Me.nodePageSizeAdjustment <> rightIndex)
        End Function
#End Region

    End Class
End Namespace
