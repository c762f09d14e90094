' Lightweight handle types over the Tree's slot arrays. A TreeNode holds only the owning Tree and
' a slot index, and its properties read or write that slot in the Tree's parallel arrays, so many
' handles can point at one node, and a handle goes stale once its slot is freed and reused. Slot 0
' belongs to the Root, and a ParentIndex of 0 marks a top-level node. TreeNodeWalker enumerates
' visible nodes depth-first, entering only expanded children, and that walk order defines the
' ordinal indices used across the Tree. SelectedNodesCollection exposes the Tree's list of
' selected slot ids as TreeNode handles.
Imports System.Windows.Forms

Namespace Controls
    Partial Class Tree

        ''' <summary>
        ''' Navigation calls such as Parent, Nodes and the walker create handles freshly each time,
        ''' so compare nodes by Id rather than by reference.
        ''' </summary>
        Public Class TreeNode
            Dim root As Tree
            ''' <summary>
            ''' Slot in the Tree's arrays; 0, the default left by the one-argument constructor, is
            ''' the Root's slot.
            ''' </summary>
            Dim nodeDataIndex As Integer

            Sub New(root As Tree)
                Me.root = root
            End Sub

            Sub New(root As Tree, nodeDataIndex As Integer)
                Me.root = root
                Me.nodeDataIndex = nodeDataIndex
            End Sub

            ''' <summary>
            ''' Setting Id retargets this handle to another slot without touching any node data;
            ''' TreeNodeWalker relies on this to reuse one handle as it moves.
            ''' </summary>
            Public Property Id As Integer
                Get
                    Return nodeDataIndex
                End Get
                Set(value As Integer)
                    nodeDataIndex = value
                End Set
            End Property

            Public ReadOnly Property Parent As TreeNode
                Get
                    Dim parentIndex = root.nodeCoreData(nodeDataIndex).ParentIndex
                    ' ParentIndex 0 means the parent is the Root, which is reported as Nothing
                    ' rather than as a handle on slot 0; the Root itself also yields Nothing.
                    Return If(parentIndex = 0, Nothing, New TreeNode(root, parentIndex))
                End Get
            End Property

            ''' <summary>
            ''' Climbs -offset parents, because the loop runs from offset up to -1: offset -2 climbs
            ''' twice, and 0 or any positive offset returns a new handle on this same node. It
            ''' returns Nothing as soon as a climb reaches the Root's slot, so asking for more steps
            ''' than the node's Level gives Nothing; Find passes -Level to reach the top-level
            ''' ancestor.
            ''' </summary>
            Public ReadOnly Property Parent(offset As Integer) As TreeNode
                Get
                    Dim index = nodeDataIndex
                    For i = offset To -1
                        index = root.nodeCoreData(index).ParentIndex
                        If index = 0 Then Return Nothing
                    Next
                    Return New TreeNode(root, index)
                End Get
            End Property

            Public ReadOnly Property Level As Integer
                Get
                    ' Stored at creation as the parent's Level + 1, with top-level nodes at 0, and
                    ' never recomputed here.
                    Return root.nodeCoreData(nodeDataIndex).Level
                End Get
            End Property

            Public ReadOnly Property Index As Integer
                Get
                    ' Position among the parent's children, found by a linear scan. Top-level
                    ' nodes return -1 because the Root's child list is never searched, and so does
                    ' a node missing from its parent's list.
                    Dim parentIndex = root.nodeCoreData(nodeDataIndex).ParentIndex
                    If parentIndex <> 0 Then
                        Dim siblingIndices = root.nodeCoreData(parentIndex).Indices
                        For i = 0 To siblingIndices.Length - 1
                            If siblingIndices(i) = nodeDataIndex Then
                                Return i
                            End If
                        Next
                    End If
                    Return -1
                End Get
            End Property

            Public ReadOnly Property IsRootNode As Boolean
                Get
                    ' True for the Root and also for every top-level node, since both hold
                    ' ParentIndex 0.
                    Return root.nodeCoreData(nodeDataIndex).ParentIndex = 0
                End Get
            End Property

            Public ReadOnly Property NodesCount As Integer
                Get
                    ' Indices of Nothing means children were never loaded or were cleared; both
                    ' count as zero.
                    If root.nodeCoreData(nodeDataIndex).Indices IsNot Nothing Then
                        Return root.nodeCoreData(nodeDataIndex).Indices.Length
                    End If
                    Return 0
                End Get
            End Property

            Public ReadOnly Property Nodes(index As Integer) As TreeNode
                Get
                    ' There is no range check: index must lie within 0 to NodesCount - 1, and a
                    ' node without loaded children has no array to index at all.
                    Return New TreeNode(root, root.nodeCoreData(nodeDataIndex).Indices(index))
                End Get
            End Property

            ''' <summary>
            ''' Replaces all children with a freshly built subtree. Existing children and all their
            ''' descendants are freed first, so handles to them go stale, and their slots may be
            ''' reused by the nodes created below.
            ''' </summary>
            Public Sub SetNodes(nodes As IList(Of TreeNodeData), Optional visible As Boolean = True)
                root.FreeNodes(root.nodeCoreData(nodeDataIndex).Indices)
                ' Nothing or an empty list leaves the node with no loaded children and collapsed.
                If nodes Is Nothing OrElse nodes.Count = 0 Then
                    root.nodeCoreData(nodeDataIndex).Indices = Nothing
                    root.nodeCoreData(nodeDataIndex).Expanded = False
                Else
                    Dim indicesArray(nodes.Count - 1) As Integer
                    For i = 0 To indicesArray.Length - 1
                        Dim nodeData = nodes(i)
                        ' root.AddNode only allocates and fills the slot; linking into this node's
                        ' Indices happens once, after the loop, through indicesArray.
                        indicesArray(i) = root.AddNode(nodeDataIndex, nodeData.Text, nodeData.ComparableValue, nodeData.Tag, nodeData.Image)
                        Dim createdIndex = indicesArray(i)
                        ' The visible flag is passed down the recursion, so it applies to every
                        ' node in the built subtree.
                        root.nodeCoreData(createdIndex).Visible = visible
                        ' This only ever sets the flag; fresh slots start with no flags, so a
                        ' False in the input needs no action.
                        If nodeData.HasNodesPending Then root.nodeCoreData(createdIndex).HasNodesPending = True
                        If nodeData.Nodes IsNot Nothing AndAlso nodeData.Nodes.Count > 0 Then
                            Dim createdNode = New TreeNode(root, createdIndex)
                            ' Grandchildren are built before this node's own Indices is assigned;
                            ' root.AddNode reads only the parent's Level, so their levels still
                            ' come out right.
                            createdNode.SetNodes(nodeData.Nodes, visible)
                        End If
                    Next
                    root.nodeCoreData(nodeDataIndex).Indices = indicesArray
                End If
                ' This runs on both branches: after SetNodes the children count as loaded, even
                ' when there are none.
                root.nodeCoreData(nodeDataIndex).HasNodesPending = False
            End Sub

            Public Property Text As String
                Get
                    Return root.nodeCoreData(nodeDataIndex).Text
                End Get
                Set(value As String)
                    root.nodeCoreData(nodeDataIndex).Text = value
                End Set
            End Property

            Public Property ComparableValue As String
                Get
                    ' The comparable array exists only once some node was added with a non-null
                    ' comparable value; until then every node reads Nothing. The setter has no
                    ' such check and needs the array to exist already. Tag and Icon storage is
                    ' allocated the same lazy way.
                    Return If(root.nodeComparableData IsNot Nothing, root.nodeComparableData(nodeDataIndex), Nothing)
                End Get
                Set(value As String)
                    root.nodeComparableData(nodeDataIndex) = value
                End Set
            End Property

            Public Property Tag As Object
                Get
                    Return root.nodeTagData(nodeDataIndex)
                End Get
                Set(value As Object)
                    root.nodeTagData(nodeDataIndex) = value
                End Set
            End Property

            Public Property Icon As Bitmap
                Get
                    Return If(root.nodeImageData IsNot Nothing, root.nodeImageData(nodeDataIndex), Nothing)
                End Get
                Set(value As Bitmap)
                    root.nodeImageData(nodeDataIndex) = value
                End Set
            End Property

            Public Property Expanded As Boolean
                Get
                    Return root.nodeCoreData(nodeDataIndex).Expanded
                End Get
                Set(value As Boolean)
                    root.nodeCoreData(nodeDataIndex).Expanded = value
                End Set
            End Property

            Public Property Visible As Boolean
                Get
                    Return root.nodeCoreData(nodeDataIndex).Visible
                End Get
                Set(value As Boolean)
                    root.nodeCoreData(nodeDataIndex).Visible = value
                End Set
            End Property

            Public Property Selected As Boolean
                Get
                    ' Selection lives in the Tree's list of slot ids, not in the node's flags.
                    Return root.nodeSelectedList.Contains(nodeDataIndex)
                End Get
                Set(value As Boolean)
                    ' The id is added only when absent and removed only when present, so this
                    ' setter never puts the same id in the list twice.
                    Dim index = root.nodeSelectedList.IndexOf(nodeDataIndex)
                    If index <> -1 Then
                        If Not value Then root.nodeSelectedList.RemoveAt(index)
                    Else
                        If value Then root.nodeSelectedList.Add(nodeDataIndex)
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Setting propagates in both directions: down to every descendant through SetChecked,
            ''' then up the ancestor chain, recomputing each ancestor's tri-state.
            ''' </summary>
            Public Property [Checked] As System.Boolean
                Get
                    Return root.nodeCoreData(nodeDataIndex).Checked
                End Get
                Set(value As System.Boolean)
                    SetChecked(nodeDataIndex, value)
                    If value Then
                        ' Once a level is found not to be all-checked, the flag stays False and
                        ' the sibling scan is skipped for the higher levels, so every ancestor
                        ' above becomes Indeterminate.
                        Dim allChildrenChecked = True
                        Dim parentIndex = root.nodeCoreData(nodeDataIndex).ParentIndex
                        While parentIndex <> 0
                            ' An ancestor becomes Checked while all of its children are checked;
                            ' otherwise it and every one above it become Indeterminate.
                            If allChildrenChecked Then
                                For Each sib In root.nodeCoreData(parentIndex).Indices
                                    ' Compares the full CheckState, so an Indeterminate sibling
                                    ' counts as not checked and makes the parent Indeterminate.
                                    ' Example: checking the last unchecked child of a parent whose
                                    ' other children are all Checked makes the parent Checked, and
                                    ' the grandparent too if all of its children are now Checked.
                                    If root.nodeCoreData(sib).CheckState <> System.Windows.Forms.CheckState.Checked Then
                                        allChildrenChecked = False
                                        Exit For
                                    End If
                                Next
                            End If
                            If allChildrenChecked Then
                                root.nodeCoreData(parentIndex).CheckState = System.Windows.Forms.CheckState.Checked
                            Else
                                root.nodeCoreData(parentIndex).CheckState = System.Windows.Forms.CheckState.Indeterminate
                            End If
                            ' The climb stops after the top-level ancestor, whose ParentIndex of 0
                            ' points at the Root; the Root's own state is never updated.
                            parentIndex = root.nodeCoreData(parentIndex).ParentIndex
                        End While
                    Else
                        ' Mirror case for unchecking: ancestors become Unchecked while none of
                        ' their children is checked.
                        Dim allChildrenUnchecked = True
                        Dim parentIndex = root.nodeCoreData(nodeDataIndex).ParentIndex
                        While parentIndex <> 0
                            If allChildrenUnchecked Then
                                Dim siblingIndices = root.nodeCoreData(parentIndex).Indices
                                For Each sib In siblingIndices
                                    ' Reads the Checked bit, which NodeData also keeps set for
                                    ' Indeterminate, so a partly checked sibling keeps the parent
                                    ' Indeterminate rather than Unchecked.
                                    If root.nodeCoreData(sib).Checked Then
                                        allChildrenUnchecked = False
                                        Exit For
                                    End If
                                Next
                            End If
                            If allChildrenUnchecked Then
                                root.nodeCoreData(parentIndex).CheckState = System.Windows.Forms.CheckState.Unchecked
                            Else
                                root.nodeCoreData(parentIndex).CheckState = System.Windows.Forms.CheckState.Indeterminate
                            End If
                            parentIndex = root.nodeCoreData(parentIndex).ParentIndex
                        End While
                    End If
                End Set
            End Property

            ''' <summary>
            ''' The parameter shadows the field so the recursion can address each descendant slot
            ''' directly without creating handles. Unchecking clears both check bits; checking sets
            ''' only the Checked bit.
            ''' </summary>
            Private Sub SetChecked(nodeDataIndex As Integer, value As Boolean)
                root.nodeCoreData(nodeDataIndex).Checked = value
                If root.nodeCoreData(nodeDataIndex).Indices IsNot Nothing Then
                    For Each childIndex As Integer In root.nodeCoreData(nodeDataIndex).Indices
                        SetChecked(childIndex, value)
                    Next
                End If
            End Sub

            Public ReadOnly Property CheckState As System.Windows.Forms.CheckState
                Get
                    Return root.nodeCoreData(nodeDataIndex).CheckState
                End Get
            End Property

            Public ReadOnly Property HasChildren As Boolean
                Get
                    ' Also True while children are still pending, so a lazily loaded node reports
                    ' children before any exist.
                    Return (root.nodeCoreData(nodeDataIndex).Indices IsNot Nothing AndAlso root.nodeCoreData(nodeDataIndex).Indices.Length > 0) OrElse HasNodesPending
                End Get
            End Property

            Public ReadOnly Property HasLoadedChildren As Boolean
                Get
                    ' An empty array still counts as loaded; only Nothing means not loaded.
                    Return (root.nodeCoreData(nodeDataIndex).Indices IsNot Nothing)
                End Get
            End Property

            Public Property HasNodesPending As Boolean
                Get
                    Return root.nodeCoreData(nodeDataIndex).HasNodesPending
                End Get
                Set(value As Boolean)
                    root.nodeCoreData(nodeDataIndex).HasNodesPending = value
                End Set
            End Property

            Public ReadOnly Property TextWidth As Integer
                Get
                    ' Measured afresh with TextRenderer on every call; nothing is cached.
                    Return TextRenderer.MeasureText(Me.Text, Fonts.Default).Width
                End Get
            End Property

            Public Function AddNode(text As String) As TreeNode
                Return AddNode(text, Nothing, Nothing)
            End Function

            ''' <summary>
            ''' Appends one child at the end of this node's list, without sorting it into place, and
            ''' passes no comparable value. It holds resourceLock, which Tree.AddNode takes again on
            ''' the same thread; .NET monitors are re-entrant, so the nested lock doesn't block.
            ''' </summary>
            Public Function AddNode(text As String, tag As Object, image As Bitmap) As TreeNode
                SyncLock root.resourceLock
                    Dim nodeCount = NodesCount
                    ' Array.Resize creates a one-element array when Indices is Nothing, so the
                    ' first child needs no special case. The element is reached through
                    ' root.nodeCoreData again afterwards because Tree.AddNode may replace that
                    ' array when it grows.
                    Array.Resize(root.nodeCoreData(nodeDataIndex).Indices, nodeCount + 1)
                    Dim createdIndex = root.AddNode(nodeDataIndex, text, Nothing, tag, image)
                    root.nodeCoreData(nodeDataIndex).Indices(nodeCount) = createdIndex
                    Return New TreeNode(root, createdIndex)
                End SyncLock
            End Function

            Public Sub Remove()
                ' Deselects first so the selected list doesn't keep an id for a slot that is about
                ' to be freed and may be reused.
                Selected = False
                root.RemoveNode(nodeDataIndex)
            End Sub

            ''' <summary>
            ''' Tests ancestry at any depth: True when this node is an ancestor of node. It climbs
            ''' from node up to the level just below this one, then compares that ancestor's parent
            ''' with this Id. Example: with this at Level 1 and node at Level 4, the loop runs for
            ''' levels 4 and 3 and climbs to the Level 2 ancestor, whose parent is then compared. A
            ''' node not deeper than this one gets zero climbs, and only its direct parent is
            ''' compared.
            ''' </summary>
            Public Function IsParentOfNode(node As TreeNode) As Boolean
                If node Is Nothing Then Return False
                Try
                    Dim compareLevel = Level + 2
                    Dim compareIndex = node.Id
                    For nodeLevel = node.Level To compareLevel Step -1
                        compareIndex = root.nodeCoreData(compareIndex).ParentIndex
                        If compareIndex = 0 Then Return False
                    Next
                    Return root.nodeCoreData(compareIndex).ParentIndex = Id
                Catch ex As Exception
                End Try
                Return False
            End Function

            Public Function GetNextNodeInSameSection() As TreeNode
                Dim walker = GetTreeWalker()
                ' Takes one visible step past this node. If the walk ends or the next node is
                ' top-level, GoTo replays from the start with this node's ordinal, which makes
                ' that many moves and leaves Current on the visible node one before this one.
                If Not walker.MoveNext OrElse walker.Current.Level = 0 Then walker.GoTo(GetOrdinalIndex())
                Return walker.Current
            End Function

            ''' <summary>
            ''' Linear scan from the first visible node. If this node isn't reached (hidden, under a
            ''' collapsed ancestor or below 16 levels), the walk ends with the walker reset, and its
            ''' next MoveNext starts again at the first node.
            ''' </summary>
            Public Function GetTreeWalker() As TreeNodeWalker
                Dim walker As New TreeNodeWalker(root)
                Do While walker.MoveNext
                    If walker.Current.Id = Id Then Exit Do
                Loop
                Return walker
            End Function

            Public Function GetOrdinalIndex() As Integer
                Return root.GetNodeOrdinalIndex(Id)
            End Function
        End Class

        ''' <summary>
        ''' Pre-order walker over visible nodes that enters a node's children only while the node is
        ''' Expanded and its children are loaded. dataIndex(d) is the parent slot at depth d and
        ''' childOffset(d) the position within that parent's Indices, so after each successful move
        ''' Current is the child of dataIndex(depth) at childOffset(depth).
        ''' </summary>
        Public Class TreeNodeWalker
            Private ReadOnly root As Tree
            ''' <summary>
            ''' Sixteen entries cap the walk at 16 levels; an attempt to enter a 17th ends the walk.
            ''' </summary>
            Private ReadOnly dataIndex(15) As Integer
            Private ReadOnly childOffset(15) As Integer
            ''' <summary>
            ''' -1 means not started or finished; MoveNext then restarts from the first top-level
            ''' node.
            ''' </summary>
            Private depth As Integer = -1
            ''' <summary>
            ''' A single handle reused for every position, with its Id rewritten on each move, so a
            ''' caller that keeps a node beyond the next move must copy the Id into a new TreeNode.
            ''' </summary>
            Private ReadOnly currentNode As TreeNode

            Public Sub New(root As Tree)
                Me.root = root
                currentNode = New TreeNode(root)
            End Sub

            Public ReadOnly Property Current As TreeNode
                Get
                    Return currentNode
                End Get
            End Property

            ''' <summary>
            ''' Resets and makes ordinalIndex moves, so Current ends on the node at ordinal
            ''' ordinalIndex - 1 and the next MoveNext yields ordinal ordinalIndex. Example: GoTo(3)
            ''' moves three times and Current is ordinal 2; GoTo(0) only resets. Returns False if
            ''' the walk ends first.
            ''' </summary>
            Public Function [GoTo](ordinalIndex As Integer) As Boolean
                depth = -1
                For i = 0 To ordinalIndex - 1
                    If Not MoveNext() Then Return False
                Next
                Return True
            End Function

            ''' <summary>
            ''' Resets, then scans forward comparing Ids; a False result leaves the walker finished.
            ''' </summary>
            Public Function [GoTo](node As TreeNode) As Boolean
                Dim id = node.Id
                [GoTo](0)
                Do
                    If currentNode.Id = id Then Return True
                Loop While MoveNext()
                Return False
            End Function

            Public Function MoveNext(Optional includeHiddenNodes As Boolean = False) As Boolean
                If depth = -1 Then
                    ' No top-level nodes means nothing to walk; the Root's own Expanded flag isn't
                    ' consulted.
                    If root.nodeCoreData(0).Indices Is Nothing OrElse root.nodeCoreData(0).Indices.Length = 0 Then Return False
                    dataIndex(0) = 0
                    childOffset(0) = 0
                    depth = 0
                    currentNode.Id = root.nodeCoreData(0).Indices(0)
                    ' A hidden first node is skipped by continuing with an ordinary step from
                    ' depth 0.
                    If Not includeHiddenNodes AndAlso Not Current.Visible Then Return MoveNext()
                Else
                    Dim nodeDataIndex = dataIndex(depth)
                    Dim childNodeDataIndex = root.nodeCoreData(nodeDataIndex).Indices(childOffset(depth))
                    ' Descends when the current node is expanded and has a loaded child array.
                    ' childOffset starts at -1 so the increment below lands on the first child,
                    ' and an expanded node with an empty array is entered and left again at once.
                    If root.nodeCoreData(childNodeDataIndex).Expanded AndAlso root.nodeCoreData(childNodeDataIndex).Indices IsNot Nothing Then
                        nodeDataIndex = childNodeDataIndex
                        depth += 1
                        ' Past 16 levels the walk ends and resets instead of writing beyond the
                        ' two arrays.
                        If depth >= dataIndex.Length Then
                            depth = -1
                            Return False
                        End If
                        dataIndex(depth) = childNodeDataIndex
                        childOffset(depth) = -1
                    End If

                    Dim siblingOffset As Integer
                    ' Advances to the next sibling; past the end it pops to the parent level and
                    ' continues with the parent's next sibling. Hidden siblings are skipped
                    ' together with their whole subtrees, since descent happens only from the
                    ' current node. Example: with top-level [5, 9] and 5 expanded with child 7,
                    ' moves give 5, then 7; 7 has no next sibling, so depth drops to 0 and 9
                    ' follows; the next call pops past the end and returns False.
                    Do
                        childOffset(depth) += 1
                        siblingOffset = childOffset(depth)
                        If siblingOffset >= root.nodeCoreData(nodeDataIndex).Indices.Length Then
                            depth -= 1
                            If depth = -1 Then
                                Return False
                            Else
                                nodeDataIndex = dataIndex(depth)
                            End If
                        Else
                            If includeHiddenNodes OrElse root.nodeCoreData(root.nodeCoreData(nodeDataIndex).Indices(siblingOffset)).Visible Then
                                Exit Do
                            End If
                        End If
                    Loop
                    currentNode.Id = root.nodeCoreData(nodeDataIndex).Indices(childOffset(depth))
                End If
                Return True
            End Function
        End Class

        ''' <summary>
        ''' Live view over the Tree's list of selected ids: nothing is copied, and each access
        ''' builds a new TreeNode.
        ''' </summary>
        Public Class SelectedNodesCollection
            Implements IEnumerable(Of TreeNode)

            Private root As Tree

            Sub New(root As Tree)
                Me.root = root
            End Sub

            Public ReadOnly Property Count As Integer
                Get
                    Return root.nodeSelectedList.Count
                End Get
            End Property

            Default Public ReadOnly Property Item(index As Integer) As TreeNode
                Get
                    Return New TreeNode(root, root.nodeSelectedList(index))
                End Get
            End Property

            Public Sub Clear()
                root.nodeSelectedList.Clear()
            End Sub

            Public Function Contains(node As TreeNode) As Boolean
                Return root.nodeSelectedList.Contains(node.Id)
            End Function

            Public Sub Add(node As TreeNode)
                ' Appends without the duplicate check that TreeNode.Selected applies.
                root.nodeSelectedList.Add(node.Id)
            End Sub

            Public Sub Remove(node As TreeNode)
                ' List.Remove drops only the first occurrence of the id.
                root.nodeSelectedList.Remove(node.Id)
            End Sub

            ''' <summary>
            ''' Indexes the live list with no change detection, so edits to the selection during
            ''' enumeration are seen immediately and raise no exception.
            ''' </summary>
            Private Class NodeEnumerator
                Implements IEnumerator(Of TreeNode)

                Private root As Tree
                Private index As Integer = -1

                Sub New(root As Tree)
                    Me.root = root
                End Sub

                Public ReadOnly Property Current As TreeNode Implements IEnumerator(Of TreeNode).Current
                    Get
                        Return New TreeNode(root, root.nodeSelectedList(index))
                    End Get
                End Property

                Private Sub Dispose() Implements IDisposable.Dispose
                End Sub

                Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
                    Get
                        Return New TreeNode(root, root.nodeSelectedList(index))
                    End Get
                End Property

                Private Sub Reset() Implements IEnumerator.Reset
                    index = -1
                End Sub

                Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                    index += 1
                    Return index < root.nodeSelectedList.Count
                End Function
            End Class

            Public Function GetEnumerator() As IEnumerator(Of TreeNode) Implements IEnumerable(Of TreeNode).GetEnumerator
                Return New NodeEnumerator(root)
            End Function

            Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
                Return New NodeEnumerator(root)
            End Function
        End Class

    End Class
End Namespace
