' Owns the node storage behind the tree control as a structure of arrays: each node is a slot
' index into nodeCoreData, with parallel arrays for comparable values, tags and images allocated
' only when first needed. AddNode hands out slots, reusing freed ones first, and FreeNodes returns
' them; RemoveNode and TreeNode.SetNodes call FreeNodes, and callers link slots into a parent's
' Indices themselves. Path restoration, search and positional lookups all run a TreeNodeWalker
' over visible nodes, so an ordinal index is a position in that walk and shifts whenever nodes are
' expanded, collapsed, hidden or added. The paths GetExpandedNodes produces are what
' SetExpandedNodes consumes.
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace Controls
    Partial Class Tree

        ''' <summary>
        ''' Field initializers run before Sub New; Root is a handle on slot 0 through the
        ''' one-argument constructor.
        ''' </summary>
        Public ReadOnly Root As New TreeNode(Me)
        Public ReadOnly SelectedNodes As New SelectedNodesCollection(Me)
        ''' <summary>
        ''' Slot 0 is the Root, and other nodes get slots from 1 up; AddNode grows the array in
        ''' steps of 128.
        ''' </summary>
        Private nodeCoreData(127) As NodeData
        ''' <summary>
        ''' These three stay Nothing until AddNode first sees a non-null value of their kind, and
        ''' from then on match nodeCoreData's length.
        ''' </summary>
        Private nodeComparableData As String()
        Private nodeTagData() As Object
        Private nodeImageData() As Bitmap

        ''' <summary>
        ''' Highest slot handed out so far; freed slots come back through nodeFreeList and never
        ''' lower this.
        ''' </summary>
        Private nodeNextIndex As Integer = 0
        ''' <summary>
        ''' Taken while allocating, removing and freeing slots; property reads and the walker don't
        ''' take it.
        ''' </summary>
        Private ReadOnly resourceLock As New Object
        Private ReadOnly nodeFreeList As New List(Of Integer)
        ''' <summary>
        ''' Slot ids in the order they were selected; SelectedNodeText reads the first.
        ''' </summary>
        Private ReadOnly nodeSelectedList As New List(Of Integer)

        Sub New()
            Root.Expanded = True
        End Sub

        ''' <summary>
        ''' Records one path per expanded visible node in walk order, so an expanded ancestor's path
        ''' always precedes its descendants' paths; SetExpandedNodes depends on that order. Expanded
        ''' nodes under a collapsed or hidden ancestor aren't reached and aren't recorded.
        ''' </summary>
        Public Function GetExpandedNodes() As List(Of String())
            Dim paths As New List(Of String())
            Dim walker As New TreeNodeWalker(Me)
            Do While walker.MoveNext
                Dim node = walker.Current
                If node.Expanded Then
                    ' Level + 1 entries: path(0) is the top-level ancestor and path(Level) the
                    ' node itself; a node at Level 2 gives three segments.
                    Dim path(node.Level) As String

                    Dim nodeParent = node
                    For i = node.Level To 0 Step -1
                        ' Each segment prefers the comparable value over the display text, the
                        ' same key that SetExpandedNodes and SetSelectedPathNode compare against.
                        path(i) = If(nodeParent.ComparableValue Is Nothing, nodeParent.Text, nodeParent.ComparableValue)
                        ' For the top-level node this returns Nothing, but the loop ends at that
                        ' same step.
                        nodeParent = nodeParent.Parent
                    Next

                    paths.Add(path)
                End If
            Loop
            Return paths
        End Function

        ''' <summary>
        ''' Attempts to expand as much of the tree as possible given the expansion paths provided.
        ''' </summary>
        ''' <remarks>
        ''' If the expansion path can be fully adhered to, the selected node (selectedNode) argument will be set
        ''' to the deepest node in the expanded path. If some nodes in the path cannot be found, then the deepest
        ''' node that can be expanded will be set in the selectedNode argument.
        ''' </remarks>
        Public Function SetExpandedNodes(values As List(Of String()), sorting As SortOrder, loadNodesHandler As LoadNodesHandlerDelegate, ByRef selectedNode As TreeNode) As Boolean
            ' Walks the tree once while stepping through the path list in parallel, so the stored
            ' paths and the current node order must follow the same sort order. An empty list
            ' returns False and leaves selectedNode untouched.
            If values.Count = 0 Then Return False

            ' searchingPathDepth is both the next segment of searchingPath to match and the Level
            ' the walker's current node must have.
            Dim searchingPath = values(0)
            Dim searchingPathDepth = 0
            Dim bestMatchNode As TreeNode = Nothing
            Dim expanderIndex = 0

            Dim walker As New TreeNodeWalker(Me)
            ' Moves on to the next stored path, sharing the captured walker and state with the
            ' loop below. When the new path is longer than the depth matched so far, matching
            ' continues at that depth inside the expanded node; otherwise it restarts at depth 0
            ' and the walker skips forward to the next top-level node. Example: after [A] fully
            ' matches (depth 1), the next path [A, B] keeps depth 1, and the following node, A's
            ' first child, is compared with B.
            Dim expander As MethodInvoker = Sub()
                                                expanderIndex += 1
                                                If expanderIndex < values.Count Then
                                                    searchingPath = values(expanderIndex)
                                                    If searchingPathDepth >= searchingPath.Length Then
                                                        searchingPathDepth = 0
                                                        Do
                                                            If Not walker.MoveNext Then
                                                                ' No more nodes available.
                                                                expanderIndex = values.Count
                                                                Exit Do
                                                            ElseIf walker.Current.Level = 0 Then
                                                                Exit Do
                                                            End If
                                                        Loop
                                                    End If
                                                End If
                                            End Sub

            Do While walker.MoveNext()
                Dim node = walker.Current
                ' The walker has left the level being searched, either out of the matched subtree
                ' or down into another expanded subtree, so this path is given up and the next one
                ' taken.
                If node.Level <> searchingPathDepth Then
                    expander.Invoke()
                    If expanderIndex >= values.Count Then
                        selectedNode = bestMatchNode
                        Return True
                    End If
                End If

                ' Culture-aware, case-insensitive comparison of the saved segment with the node's
                ' comparable value, or with its text when that is Nothing.
                Dim compare As Integer = String.Compare(searchingPath(searchingPathDepth), If(node.ComparableValue, node.Text), StringComparison.CurrentCultureIgnoreCase)

                If compare = 0 Then
                    bestMatchNode = node
                    ' Pending children are loaded and Expanded is set before the next MoveNext, so
                    ' the walker's next step descends into them.
                    If node.HasNodesPending Then loadNodesHandler(New TreeNodeEventArgs(node))
                    node.Expanded = True

                    searchingPathDepth += 1
                    ' More segments remain, so the next node should be this node's first child, at
                    ' the new depth.
                    If searchingPathDepth < searchingPath.Length Then
                        Continue Do
                    End If
                    expander.Invoke()
                    If expanderIndex >= values.Count Then
                        selectedNode = bestMatchNode
                        Return True
                    End If
                ElseIf sorting = SortOrder.Ascending AndAlso compare < 0 OrElse sorting = SortOrder.Descending AndAlso compare > 0 Then
                    expander.Invoke()
                    If expanderIndex >= values.Count Then
                        selectedNode = bestMatchNode
                        Return True
                    End If
                End If
            Loop
            ' The walk ended before the paths did; selectedNode is left unchanged.
            Return False
        End Function

        Public ReadOnly Property SelectedNodeText As String
            Get
                ' Empty string when nothing is selected; otherwise the display text of the first
                ' selected id, not its comparable value.
                Return If(nodeSelectedList.Count = 0, "", nodeCoreData(nodeSelectedList(0)).Text)
            End Get
        End Property

        ''' <summary>
        ''' Walks visible nodes matching path one level at a time while counting ordinals, so
        ''' ordinalIndex ends as the ordinal of the returned node. Nodes deeper than the current
        ''' match level belong to other siblings' expanded subtrees and are passed over. When the
        ''' walk ends first it returns False, with ordinalIndex equal to the number of visible
        ''' nodes.
        ''' </summary>
        Public Function SetSelectedPathNode(path() As String, sorting As SortOrder, ByRef selectedNode As TreeNode, ByRef ordinalIndex As Integer) As Boolean
            Dim walker As New TreeNodeWalker(Me)
            Dim level = 0
            ordinalIndex = 0
            Do While walker.MoveNext
                Dim node = walker.Current
                ' A shallower node means the matched ancestor's visible subtree ended without the
                ' next segment, so the node after it becomes the selection.
                If node.Level < level Then
                    ' backed up at a node between selection
                    selectedNode = node
                    Return True
                ElseIf node.Level = level Then
                    Dim compare As Integer = String.Compare(path(level), If(node.ComparableValue, node.Text), StringComparison.CurrentCultureIgnoreCase)
                    If compare = 0 Then
                        level += 1
                        If level = path.Length Then
                            selectedNode = node
                            Return True
                        End If
                    ElseIf sorting = SortOrder.Ascending AndAlso compare < 0 OrElse sorting = SortOrder.Descending AndAlso compare > 0 Then
                        ' reached a sort position higher than the selected node, use this node as selection
                        selectedNode = node
                        Return True
                    End If
                End If
                ordinalIndex += 1
            Loop
            Return False
        End Function

        ''' <summary>
        ''' Finds the first node in the tree walker that starts with the search string, and returns that node's associated level data.
        ''' </summary>
        Public Function Find(searchFor As String, restrictToRootNode As Boolean, ByRef node As TreeNode, ByRef ordinalIndex As Integer) As Boolean
            ' Searches forward from the node after the first selected node, matching the
            ' comparable value or else the text by prefix, case-insensitively. After reaching the
            ' end it makes one more pass, from the selected node's top-level ancestor or from the
            ' start.
            Dim walker As New TreeNodeWalker(Me)
            Dim index = 0

            Dim target As TreeNode
            ' Steps to the selected node while counting moves, so index becomes its ordinal + 1,
            ' which is the ordinal of the next node checked; a selection at ordinal 4 leaves index
            ' 5.
            If SelectedNodes.Count > 0 Then
                Dim id = SelectedNodes(0).Id
                Do While walker.MoveNext()
                    index += 1
                    If walker.Current.Id = id Then Exit Do
                Loop
            End If
            ' The Id is copied because walker.Current keeps changing. With no selection the walker
            ' hasn't moved, Current still has Id 0, and target is the Root's slot.
            target = New TreeNode(Me, walker.Current.Id)

            Dim retryOnRootNode = True
            Do
                Do While walker.MoveNext()
                    If (If(walker.Current.ComparableValue, walker.Current.Text)).StartsWith(searchFor, StringComparison.CurrentCultureIgnoreCase) Then
                        ordinalIndex = index
                        ' node is the walker's shared handle; the walker isn't used again after
                        ' the return, so it keeps this position.
                        node = walker.Current
                        Return True
                    End If
                    index += 1
                Loop

                If Not retryOnRootNode Then ' backup retry against root node has already been done, exit with failure
                    Exit Do
                End If
                retryOnRootNode = False

                If restrictToRootNode Then
                    ' Climbs Level steps to the selected node's top-level ancestor; at Level 2
                    ' this is Parent(-2), two climbs. The second pass resumes just after that
                    ' ancestor and runs to the end of the walk.
                    Dim backupNode = target.Parent(-target.Level)
                    If Not walker.GoTo(backupNode) Then
                        Exit Do ' exit with failure, cannot find back up node
                    End If
                    ' GoTo leaves the ancestor as Current, so the next node checked has an ordinal
                    ' one more than the ancestor's.
                    index = GetNodeOrdinalIndex(backupNode.Id) + 1
                Else
                    ' GoTo(0) only resets, so the second pass starts at ordinal 0 and can find
                    ' nodes before the selection, or the selection itself.
                    walker.GoTo(0)
                    index = 0
                End If
            Loop

            Return False
        End Function

        Public Function GetTreeWalker(Optional startingOrdinalIndex As Integer = 0) As TreeNodeWalker
            Dim treeWalker As New TreeNodeWalker(Me)
            ' Given how GoTo counts, the returned walker's next MoveNext yields the node at
            ' startingOrdinalIndex.
            treeWalker.GoTo(startingOrdinalIndex)
            Return treeWalker
        End Function

        Public Function GetNodeOrdinalIndex(nodeId As Integer) As Integer
            ' An ordinal is a position among visible nodes in walk order, counted from 0; the
            ' result is -1 for an id of -1 and for any node the walk doesn't reach.
            If nodeId <> -1 Then
                Dim walker As New TreeNodeWalker(Me)
                Dim ordinalIndex = 0
                Do While walker.MoveNext
                    If walker.Current.Id = nodeId Then Return ordinalIndex
                    ordinalIndex += 1
                Loop
            End If
            Return -1
        End Function

        Public Function GetNodeAt(ordinalIndex As Integer) As TreeNode
            If ordinalIndex < 0 Then Return Nothing

            Dim walker As New TreeNodeWalker(Me)
            ' Makes ordinalIndex + 1 moves, since the first move lands on ordinal 0.
            For i = 0 To ordinalIndex
                If Not walker.MoveNext Then Return Nothing
            Next
            Return walker.Current
        End Function

        ''' <summary>
        ''' Allocates and fills one slot but doesn't add it to the parent's Indices;
        ''' TreeNode.AddNode and TreeNode.SetNodes do that. Freed slots are reused last-freed first,
        ''' before the array is grown.
        ''' </summary>
        Private Function AddNode(parentIndex As Integer, text As String, comparableValue As String, tag As Object, image As Bitmap) As Integer
            SyncLock resourceLock
                Dim nodeIndex As Integer
                Dim freeCount = nodeFreeList.Count
                If freeCount > 0 Then
                    nodeIndex = nodeFreeList(freeCount - 1)
                    nodeFreeList.RemoveAt(freeCount - 1)
                Else
                    nodeNextIndex += 1
                    nodeIndex = nodeNextIndex

                    ' A nodeNextIndex equal to the length is one past the end, so the arrays grow
                    ' first: with 128 slots, slot 128 triggers growth to 256 before it is written.
                    ' The optional arrays grow alongside only if they exist.
                    If (nodeNextIndex = nodeCoreData.Length) Then
                        Array.Resize(nodeCoreData, nodeCoreData.Length + 128)
                        If (nodeComparableData IsNot Nothing) Then
                            Array.Resize(nodeComparableData, nodeComparableData.Length + 128)
                        End If
                        If (nodeTagData IsNot Nothing) Then
                            Array.Resize(nodeTagData, nodeTagData.Length + 128)
                        End If
                        If (nodeImageData IsNot Nothing) Then
                            Array.Resize(nodeImageData, nodeImageData.Length + 128)
                        End If
                    End If
                End If
                ' Flags aren't set here: a new slot starts at zero and a reused one was zeroed by
                ' Clear, so every added node starts visible, collapsed, unchecked and without
                ' pending children.
                nodeCoreData(nodeIndex).ParentIndex = parentIndex
                ' Top-level nodes, whose parent is slot 0, are level 0; deeper nodes take the
                ' parent's stored Level + 1.
                nodeCoreData(nodeIndex).Level = If(parentIndex = 0, 0, nodeCoreData(parentIndex).Level + 1)
                nodeCoreData(nodeIndex).Text = text

                ' The first non-null value sizes the array to the current slot count. Once an
                ' array exists, every later add writes to it, Nothing included, so a reused slot
                ' never shows a previous owner's value; tags and images follow the same rule.
                If comparableValue IsNot Nothing AndAlso nodeComparableData Is Nothing Then ReDim nodeComparableData(nodeCoreData.Length - 1)
                If nodeComparableData IsNot Nothing Then nodeComparableData(nodeIndex) = comparableValue

                If tag IsNot Nothing AndAlso nodeTagData Is Nothing Then ReDim nodeTagData(nodeCoreData.Length - 1)
                If nodeTagData IsNot Nothing Then nodeTagData(nodeIndex) = tag

                If image IsNot Nothing AndAlso nodeImageData Is Nothing Then ReDim nodeImageData(nodeCoreData.Length - 1)
                If nodeImageData IsNot Nothing Then nodeImageData(nodeIndex) = image

                Return nodeIndex
            End SyncLock
        End Function

        Public Function RemoveNode(nodeId As Integer) As Boolean
            SyncLock resourceLock
                ' The parent is read first because FreeNodes clears the node's slot, ParentIndex
                ' included. The result is False when the id isn't in its parent's list. Example:
                ' removing 8 from Indices [4, 8, 6] shifts 6 down to give [4, 6, 6], and the
                ' resize trims it to [4, 6].
                Dim parentIndex = nodeCoreData(nodeId).ParentIndex
                Dim childIndices = nodeCoreData(parentIndex).Indices
                For i = 0 To childIndices.Length - 1
                    If childIndices(i) = nodeId Then
                        FreeNodes(New Integer() {nodeId})
                        If i < childIndices.Length - 1 Then
                            Array.Copy(childIndices, i + 1, childIndices, i, childIndices.Length - 1 - i)
                        End If
                        Array.Resize(nodeCoreData(parentIndex).Indices, childIndices.Length - 1)
                        Return True
                    End If
                Next
                Return False
            End SyncLock
        End Function

        ''' <summary>
        ''' Frees the listed slots with all their descendants, children before parents, and pushes
        ''' each slot onto the free list. It doesn't touch the parent's Indices or the selected
        ''' list; callers update the Indices. Walking backwards pushes the first listed slot last,
        ''' so AddNode reuses it first.
        ''' </summary>
        Private Sub FreeNodes(nodeIndices() As Integer)
            If nodeIndices Is Nothing Then Return
            SyncLock resourceLock
                For i = nodeIndices.Length - 1 To 0 Step -1
                    Dim nodeIndex = nodeIndices(i)

                    FreeNodes(nodeCoreData(nodeIndex).Indices)
                    nodeCoreData(nodeIndex).Clear()
                    If nodeComparableData IsNot Nothing Then nodeComparableData(nodeIndex) = Nothing
                    If nodeTagData IsNot Nothing Then nodeTagData(nodeIndex) = Nothing
                    If nodeImageData IsNot Nothing Then nodeImageData(nodeIndex) = Nothing
                    nodeFreeList.Add(nodeIndex)
                Next
            End SyncLock
        End Sub


        ''' <summary>
        ''' Bit flags packed into one byte per node. Visibility is stored as Hidden so that zero
        ''' flags mean a visible node, and the Indeterminate bit is only ever set together with the
        ''' Checked bit.
        ''' </summary>
        <Flags>
        Private Enum TreeNodeFlags As Byte
            Expanded = &H1
            NodesPending = &H2
            Hidden = &H4
            [Checked] = &H10
            CheckedIndeterminate = &H20
        End Enum

        ''' <summary>
        ''' One node's record, stored by value in nodeCoreData; writes must go through the array
        ''' element, since a copy held in a local variable would not update the array.
        ''' </summary>
        Private Structure NodeData
            Dim ParentIndex As Integer
            Dim Flags As TreeNodeFlags
            Dim Level As Byte
            Dim Text As String
            ''' <summary>
            ''' Child slot ids in display order; Nothing means the children aren't loaded.
            ''' </summary>
            Dim Indices() As Integer

            ''' <summary>
            ''' Resets the freed slot, leaving ParentIndex -1, Level 255 and zero flags.
            ''' </summary>
            Sub Clear()
                ParentIndex = -1
                Flags = Nothing
                Level = 255
                Text = Nothing
                Indices = Nothing
            End Sub

            Property Expanded As Boolean
                Get
                    Return (Flags And TreeNodeFlags.Expanded) = TreeNodeFlags.Expanded
                End Get
                Set(value As Boolean)
                    If value Then Flags = Flags Or TreeNodeFlags.Expanded Else Flags = Flags And Not TreeNodeFlags.Expanded
                End Set
            End Property

            Property Visible As Boolean
                Get
                    Return Not ((Flags And TreeNodeFlags.Hidden) = TreeNodeFlags.Hidden)
                End Get
                Set(value As Boolean)
                    If value Then Flags = Flags And Not TreeNodeFlags.Hidden Else Flags = Flags Or TreeNodeFlags.Hidden
                End Set
            End Property

            Property [Checked] As Boolean
                Get
                    Return (Flags And TreeNodeFlags.Checked) = TreeNodeFlags.Checked
                End Get
                Set(value As Boolean)
                    ' Setting True adds only the Checked bit and leaves any Indeterminate bit in
                    ' place; setting False clears both.
                    If value Then Flags = Flags Or TreeNodeFlags.Checked Else Flags = Flags And Not (TreeNodeFlags.Checked Or TreeNodeFlags.CheckedIndeterminate)
                End Set
            End Property

            Property CheckState As CheckState
                Get
                    ' Indeterminate is tested first because that state also has the Checked bit
                    ' set.
                    If (Flags And TreeNodeFlags.CheckedIndeterminate) = TreeNodeFlags.CheckedIndeterminate Then Return System.Windows.Forms.CheckState.Indeterminate
                    If (Flags And TreeNodeFlags.Checked) = TreeNodeFlags.Checked Then Return System.Windows.Forms.CheckState.Checked
                    Return System.Windows.Forms.CheckState.Unchecked
                End Get
                Set(value As CheckState)
                    Select Case value
                        Case System.Windows.Forms.CheckState.Checked
                            Flags = (Flags Or TreeNodeFlags.Checked) And Not TreeNodeFlags.CheckedIndeterminate
                        Case System.Windows.Forms.CheckState.Indeterminate
                            Flags = Flags Or TreeNodeFlags.Checked Or TreeNodeFlags.CheckedIndeterminate
                        Case System.Windows.Forms.CheckState.Unchecked
                            Flags = Flags And Not (TreeNodeFlags.Checked Or TreeNodeFlags.CheckedIndeterminate)
                    End Select
                End Set
            End Property

            Property HasNodesPending As Boolean
                Get
                    Return (Flags And TreeNodeFlags.NodesPending) = TreeNodeFlags.NodesPending
                End Get
                Set(value As Boolean)
                    If value Then Flags = Flags Or TreeNodeFlags.NodesPending Else Flags = Flags And Not TreeNodeFlags.NodesPending
                End Set
            End Property
        End Structure


    End Class
End Namespace
