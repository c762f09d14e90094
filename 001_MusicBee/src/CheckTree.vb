''' <summary>
''' Holds a lazily loaded, checkable tree in flat arrays indexed by node id, where id 0 is a hidden
''' root whose children are the top-level rows. Small handle, walker and selection classes all read
''' the same arrays. NodeHandle wraps an id and reads or edits one node, and NodeWalker visits nodes
''' depth first in display order, descending only into marked nodes unless flags say otherwise. Row
''' positions used by the search and lookup methods are counts of walker steps, and each comparison
''' uses a node's key, or its text when it has no key. Structural changes take the shared lock, and
''' freed ids go to a reuse list and are dropped from the selection.
''' </summary>
Friend NotInheritable Class CheckTree

    'methods in this class are not thread-safe by themselves

    'properties

    Public ReadOnly RootNode As New NodeHandle(Me)
    ''' <summary>
    ''' Keeps ids, not handles, in insertion order; entry 0 is the node GetFirstSelectedText and
    ''' FindByText start from.
    ''' </summary>
    Public ReadOnly Selection As New SelectedNodes(Me)

    ''' <summary>
    ''' Node storage indexed by id. Slot 0 is the hidden root, ids handed out by AddNode start at 1,
    ''' and the array grows by 128 slots when the counter reaches its length.
    ''' </summary>
    Private _Nodes(127) As NodeData
    ''' <summary>
    ''' Parallel per-id arrays for keys, tags and images. Each stays Nothing until AddNode first
    ''' receives a non-null value for it, and from then on it is kept the same length as _Nodes.
    ''' </summary>
    Private _SubItemDStrings() As String = Nothing
    Private _Tags() As Object = Nothing
    Private _Images() As Bitmap = Nothing
    ''' <summary>
    ''' Highest id ever issued. It only grows, because freed ids are reused from _EmptyNodeIndex
    ''' instead.
    ''' </summary>
    Private _NodeIdCount As Int32 = 0
    ''' <summary>
    ''' Same object is used by the internal SyncLock blocks and by Lock/Unlock. Monitor is
    ''' reentrant, so a caller holding Lock can still call methods that lock again.
    ''' </summary>
    Private ReadOnly _Lock As New Object
    ''' <summary>
    ''' Freed ids. AddNode takes from the end, so the most recently freed id is reused first.
    ''' </summary>
    Private ReadOnly _EmptyNodeIndex As New List(Of Int32)
    Private ReadOnly _SelectedNodeIndexes As New List(Of Int32)

    'methods

    Public Sub New()
        ' Slot 0 starts with the Marked flag, the flag the walker and GetAllPaths treat as
        ' expanded.
        RootNode.SetMarked(True)
    End Sub

    ''' <summary>
    ''' Lets a caller hold the tree's lock across several calls. Every Lock must be matched by
    ''' Unlock on the same thread, because Monitor.Exit throws when called from a thread that does
    ''' not own the lock.
    ''' </summary>
    Public Sub Lock()
        Threading.Monitor.Enter(_Lock)
    End Sub

    Public Sub Unlock()
        Threading.Monitor.Exit(_Lock)
    End Sub

    ''' <summary>
    ''' Returns one path per marked (expanded) node reached by a walk without flags, so only nodes
    ''' under expanded, enabled ancestors are seen. Each path runs from the top-level ancestor down
    ''' to the node, using the key where one is set and the text otherwise.
    ''' </summary>
    Public Function GetAllPaths() As List(Of String())
        Dim node As NodeHandle, ancestor As NodeHandle
        Dim i As Int32
        Dim res As New List(Of String())
        Dim en As New NodeWalker(Me)
        While en.MoveNext2(TreeFlags.None)
            node = en.Current
            If node.IsMarked Then
                ' Top-level nodes have depth 0, so a node at depth d gets an array of d + 1 names,
                ' filled from the node upward.
                Dim nodeKey(node.GetDepth) As String
                ancestor = node
                For i = node.GetDepth To 0 Step -1
                    nodeKey(i) = If(ancestor.GetKey, ancestor.GetText)
                    ' GetParent returns Nothing above depth 0, but the loop ends at i = 0 before
                    ' that handle would be used.
                    ancestor = ancestor.GetParent
                Next i
                res.Add(nodeKey)
            End If
        End While
        Return res
    End Function

    ''' <summary>
    ''' Walks the tree, expanding the path named by keys, and relies on siblings being in the given
    ''' sort order to stop early. Each matched node is passed to the callback before it is marked,
    ''' so anything the callback adds under it is visited by the walker's next step. The depth index
    ''' i is not reset between keys: once keys(0) is used up, keys(1) continues matching from depth
    ''' i. Returns True with resNode set to the last node matched, and False if keys is empty, a
    ''' name is missing or the walk ends.
    ''' </summary>
    Public Function SearchSorted(ByVal keys As List(Of String()), ByVal sort As SortOrder, ByVal itemCheckedCallback As NodeEventHandler, ByRef resNode As NodeHandle) As Boolean
        Dim node As NodeHandle
        If keys.Count = 0 Then Return False
        Dim key() As String = keys(0)
        Dim i As Int32 = 0, r As Int32 = 0
        Dim en As New NodeWalker(Me)
        While en.MoveNext2(TreeFlags.None)
            node = en.Current
            ' A node shallower than i means the walk has left the subtree of the last matched node
            ' without finding key(i) among its children.
            If node.GetDepth < i Then Return False
            If node.GetDepth = i Then
                Dim c As Int32 = String.Compare(key(i), If(node.GetKey, node.GetText), StringComparison.CurrentCultureIgnoreCase)
                If c = 0 Then
                    Dim resNode2 As NodeHandle = node ' save the node before moving to the first child
                    If node.IsExpandable Then itemCheckedCallback.Invoke(New TrackSelectionEventArgs(node))
                    ' Marking must happen before the next MoveNext2, because without flags the
                    ' walker only descends into marked nodes.
                    node.SetMarked(True)
                    i += 1
                    ' Example: keys = {{"A","B"}}. Matching "A" makes i = 1, and matching "B"
                    ' makes i = 2 = key.Length, so r becomes 1, equal to keys.Count, and the B
                    ' node is returned.
                    If i >= key.Length Then
                        r += 1
                        If r < keys.Count Then key = keys(r)
                    End If
                    If r >= keys.Count OrElse i >= key.Length Then
                        resNode = resNode2
                        Return True
                    End If
                ElseIf (sort = Windows.Forms.SortOrder.Ascending AndAlso c < 0) OrElse (sort = Windows.Forms.SortOrder.Descending AndAlso c > 0) Then
                    ' Sorted siblings let the search stop at the first sibling past the wanted
                    ' name. For example, ascending with key "b" and node "c" gives c < 0, so "b"
                    ' cannot appear later.
                    Return False
                End If
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' Returns the text of the first-added selected node, or an empty string when nothing is
    ''' selected. The key is not consulted.
    ''' </summary>
    Public Function GetFirstSelectedText() As String
        If _SelectedNodeIndexes.Count = 0 Then Return ""
        Return _Nodes(_SelectedNodeIndexes(0))._text
    End Function

    ''' <summary>
    ''' Finds where the path dstring would go among visible nodes, matching one level per depth like
    ''' SearchSorted but without expanding anything. startNode is the matched node once the whole
    ''' path matches, or the first sibling that sorts after the wanted name, or the first node
    ''' outside the matched parent's subtree. startNodePosition is that node's row, counting from 0.
    ''' Returns False when the walk ends first; startNode is then unchanged and startNodePosition
    ''' equals the number of rows visited.
    ''' </summary>
    Public Function FindInsertionPoint(ByVal dstring() As String, ByVal sort As SortOrder, ByRef startNode As NodeHandle, ByRef startNodePosition As Int32) As Boolean
        Dim i As Int32 = 0
        startNodePosition = 0
        Dim en As New NodeWalker(Me)
        While en.MoveNext2(TreeFlags.None)
            Dim node As NodeHandle = en.Current
            ' Example: with path {"A","Z"} and all of A's visible children sorting before Z, the
            ' next node after them has depth 0 < i = 1, so it is returned as the point just after
            ' A's subtree.
            If node.GetDepth < i Then
                startNode = node : Return True
            End If
            If node.GetDepth = i Then
                Dim c As Int32 = String.Compare(dstring(i), If(node.GetKey, node.GetText), StringComparison.CurrentCultureIgnoreCase)
                If c = 0 Then
                    i += 1
                    If i = dstring.Length Then
                        startNode = node : Return True
                    End If
                ElseIf (sort = Windows.Forms.SortOrder.Ascending AndAlso c < 0) OrElse (sort = Windows.Forms.SortOrder.Descending AndAlso c > 0) Then
                    startNode = node : Return True
                End If
            End If
            ' Counts every node passed, at any depth, so the position matches the row IndexOfNode
            ' would give for startNode.
            startNodePosition += 1
        End While
        Return False
    End Function

    ''' <summary>
    ''' Searches node keys, or texts when no key is set, ignoring case. The search starts just after
    ''' the first selected node, or from the top when nothing is selected or that node is not
    ''' reached. matchFlags is passed to the walker, so IncludeCollapsed and IncludeDisabled also
    ''' widen which nodes are tested. If the first pass finds nothing, a second pass starts from the
    ''' top, or with WrapInGroup just after the start node's top-level ancestor; after that pass the
    ''' search gives up.
    ''' </summary>
    Public Function FindByText(ByVal matchString As String, ByVal matchFlags As TreeFlags, ByRef foundNode As NodeHandle, ByRef foundNodePosition As Int32) As Boolean
        Dim searchEnumerator As New NodeWalker(Me)
        Dim position As Int32 = 0
        If Selection.Count > 0 Then
            ' Only entry 0 of the selection is used as the starting point.
            Dim lastSelectedNodeId As Int32 = Selection.GetAt(0).GetIndex
            ' move to the selected node
            While searchEnumerator.MoveNext2(TreeFlags.None)
                ' Leaving the loop here keeps the walker's stacks on the selected node, so the
                ' first search step moves past it.
                If searchEnumerator.Current.GetIndex = lastSelectedNodeId Then Exit While
            End While
        End If
        ' A copy is needed because Current is a single handle that the walker keeps overwriting.
        Dim startNode As New NodeHandle(Me, searchEnumerator.Current.GetIndex)
        Dim wrapInGroup As Boolean = (matchFlags And TreeFlags.WrapInGroup) = TreeFlags.WrapInGroup
        ' Without MatchAnywhere the value must start with matchString; with it, matchString may
        ' occur anywhere in the value.
        Dim matchBegin As Boolean = (matchFlags And TreeFlags.MatchAnywhere) = 0
        Dim firstPass As Boolean = True
        Do
            While searchEnumerator.MoveNext2(matchFlags)
                Dim value As String = If(searchEnumerator.Current.GetKey, searchEnumerator.Current.GetText)
                If (matchBegin AndAlso value.StartsWith(matchString, StringComparison.OrdinalIgnoreCase)) OrElse (Not matchBegin AndAlso value.IndexOf(matchString, StringComparison.OrdinalIgnoreCase) >= 0) Then
                    foundNodePosition = position
                    foundNode = searchEnumerator.Current
                    Return True
                End If
                ' position counts tested nodes from the start point and keeps counting through the
                ' second pass, so it is relative to the search start rather than a row index.
                position += 1
            End While
            ' Limits the search to two passes.
            If Not firstPass Then Return False
            firstPass = False
            If Not wrapInGroup Then
                ' SeekTo(0) resets the walker to before the first row.
                searchEnumerator.SeekTo(0)
            ElseIf Not searchEnumerator.SeekTo(startNode.GetRelative(-startNode.GetDepth)) Then
                ' With WrapInGroup, GetRelative(-depth) climbs depth levels to the top-level
                ' ancestor, and the second pass resumes just after it. The search ends if a walk
                ' without flags does not reach that ancestor.
                Return False
            End If
        Loop
    End Function

    ''' <summary>
    ''' SeekTo(position) takes position steps, so the returned walker's Current is row position - 1
    ''' and its next MoveNext2 yields row position.
    ''' </summary>
    Public Function CreateWalkerAt(ByVal position As Int32) As NodeWalker
        Dim en As New NodeWalker(Me)
        en.SeekTo(position)
        Return en
    End Function

    ''' <summary>
    ''' Returns the zero-based row of id in a walk without flags. Returns -1 for id -1, or when the
    ''' node is not reached, for example under a collapsed or disabled ancestor.
    ''' </summary>
    Public Function IndexOfNode(ByVal id As Int32) As Int32
        If id <> -1 Then
            Dim en As New NodeWalker(Me)
            Dim position As Int32 = 0
            While en.MoveNext2(TreeFlags.None)
                If en.Current.GetIndex = id Then Return position
                position += 1
            End While
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Takes position + 1 steps, so position 0 is the first row. Returns Nothing for negative
    ''' positions or rows past the end.
    ''' </summary>
    Public Function GetNodeAt(ByVal position As Int32) As NodeHandle
        If position < 0 Then Return Nothing
        Dim en As New NodeWalker(Me)
        For i As Int32 = 0 To position
            If Not en.MoveNext2(TreeFlags.None) Then Return Nothing
        Next
        Return en.Current
    End Function

    ''' <summary>
    ''' Claims a slot for a new node and fills in its parent, depth, text and optional key, tag and
    ''' image. The caller must add the returned id to the parent's child list. Reused slots were
    ''' cleared by RemoveNodes, so their flags start as None.
    ''' </summary>
    Private Function AddNode(ByVal parentId As Int32, ByVal displayValue As String, ByVal subItemValue As String, ByVal tag As Object, ByVal image As Bitmap) As Int32
        ' array indexes must not be touched externally. They must only be altered from within this class
        SyncLock _Lock
            ' Freed ids are taken from the end of the list. For example, after freeing 7 and then
            ' 9, the next node gets 9.
            Dim index As Int32 = _EmptyNodeIndex.Count ' reuse an index if possible
            Dim newId As Int32
            If index > 0 Then
                newId = _EmptyNodeIndex(index - 1)
                _EmptyNodeIndex.RemoveAt(index - 1)
            Else
                _NodeIdCount += 1
                newId = _NodeIdCount
                ' Example: with 128 slots, id 128 would be out of range, so the arrays grow to 256
                ' before it is used. The optional arrays grow only if they already exist.
                If _NodeIdCount = _Nodes.Length Then
                    ReDim Preserve _Nodes(_Nodes.Length + 127)
                    If _SubItemDStrings IsNot Nothing Then ReDim Preserve _SubItemDStrings(_SubItemDStrings.Length + 127)
                    If _Tags IsNot Nothing Then ReDim Preserve _Tags(_Tags.Length + 127)
                    If _Images IsNot Nothing Then ReDim Preserve _Images(_Images.Length + 127)
                End If
            End If
            _Nodes(newId)._parent = parentId
            ' Depth is stored as a Byte. Children of the hidden root get 0 and each level adds 1,
            ' so CByte throws an OverflowException past 255. Reset uses 255 as the freed-slot
            ' marker.
            _Nodes(newId)._depth = If(parentId = 0, CByte(0), CByte(_Nodes(parentId)._depth + 1))
            _Nodes(newId)._text = displayValue
            ' A lazily created array is sized to the current _Nodes length, so any existing id can
            ' index it.
            If subItemValue IsNot Nothing AndAlso _SubItemDStrings Is Nothing Then ReDim _SubItemDStrings(_Nodes.Length - 1)
            If _SubItemDStrings IsNot Nothing Then _SubItemDStrings(newId) = subItemValue
            If tag IsNot Nothing AndAlso _Tags Is Nothing Then ReDim _Tags(_Nodes.Length - 1)
            If _Tags IsNot Nothing Then _Tags(newId) = tag
            If image IsNot Nothing AndAlso _Images Is Nothing Then ReDim _Images(_Nodes.Length - 1)
            If _Images IsNot Nothing Then _Images(newId) = image
            Return newId
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes a node and all of its descendants from its parent's child list. Returns False,
    ''' changing nothing, when the id is not in that list. The local array is shifted in place and
    ''' then replaced by a resized copy, so the parent's list ends one shorter: possibly empty, but
    ''' not Nothing.
    ''' </summary>
    Public Function RemoveNode(ByVal id As Int32) As Boolean
        Dim index As Int32, childNodeIndexes() As Int32
        SyncLock _Lock
            Dim parentId As Int32 = _Nodes(id)._parent
            childNodeIndexes = _Nodes(parentId)._childIndices
            For index = 0 To childNodeIndexes.Length - 1
                If childNodeIndexes(index) = id Then
                    ' Frees the subtree before the list is edited. Its ids become reusable and
                    ' leave the selection.
                    RemoveNodes(New Int32() {id})

                    ' Example: children {4,7,9} and id 7 give index 1, so 9 is copied into slot 1
                    ' and the resize leaves {4,9}.
                    If index < childNodeIndexes.Length - 1 Then
                        Array.Copy(childNodeIndexes, index + 1, childNodeIndexes, index, childNodeIndexes.Length - 1 - index)
                    End If
                    Array.Resize(_Nodes(parentId)._childIndices, childNodeIndexes.Length - 1)
                    Return True
                End If
            Next
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Frees each listed node after first freeing its own children. Each slot and its optional
    ''' values are cleared, its id is queued for reuse, and every occurrence of it is removed from
    ''' the selection. The parent's child list is not touched; callers replace or shrink that
    ''' themselves. Nothing means no children and does nothing.
    ''' </summary>
    Private Sub RemoveNodes(ByVal childNodeIndexes() As Int32)
        If childNodeIndexes IsNot Nothing Then
            SyncLock _Lock
                ' Going backwards puts the first child's id on the free list last, so AddNode
                ' reuses it first.
                For i As Int32 = childNodeIndexes.Length - 1 To 0 Step -1
                    Dim childNodeIndex As Int32 = childNodeIndexes(i)
                    RemoveNodes(_Nodes(childNodeIndex)._childIndices)
                    ' Reset sets parent to -1 and depth to 255, which IsDescendantOf uses to
                    ' reject freed ids.
                    _Nodes(childNodeIndex).Reset()
                    If _SubItemDStrings IsNot Nothing Then _SubItemDStrings(childNodeIndex) = Nothing
                    If _Tags IsNot Nothing Then _Tags(childNodeIndex) = Nothing
                    If _Images IsNot Nothing Then _Images(childNodeIndex) = Nothing
                    _EmptyNodeIndex.Add(childNodeIndex)
                    _SelectedNodeIndexes.RemoveAll(Function(x) x = childNodeIndex)
                Next
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' A lightweight reference to a node id in one tree. Every accessor reads the tree's arrays
    ''' directly, so a handle reflects later changes, and after removal it refers to whatever node
    ''' reuses its id.
    ''' </summary>
    Public NotInheritable Class NodeHandle

        Private ReadOnly Parent As CheckTree
        ''' <summary>
        ''' Defaults to 0, the hidden root, when built with the one-argument constructor.
        ''' </summary>
        Private _Id As Int32

        Public Sub New(ByVal p As CheckTree)
            Parent = p
        End Sub

        Public Sub New(ByVal p As CheckTree, ByVal value As Int32)
            Parent = p
            _Id = value
        End Sub

        Public Function GetIndex() As Int32
            Return _Id
        End Function

        ''' <summary>
        ''' The walker moves its Current handle by changing this id, so a handle taken from a walker
        ''' changes as the walker advances.
        ''' </summary>
        Public Sub SetIndex(ByVal value As Int32)
            _Id = value
        End Sub

        ''' <summary>
        ''' Returns Nothing for top-level nodes, whose parent is the hidden root.
        ''' </summary>
        Public Function GetParent() As NodeHandle
            Dim parentId As Int32 = Parent._Nodes(_Id)._parent
            If parentId = 0 Then Return Nothing
            Return New NodeHandle(Parent, parentId)
        End Function

        ''' <summary>
        ''' levelsUp is zero or negative: -n climbs n parents, and any value from 0 up returns a new
        ''' handle on this node. Example: GetRelative(-2) on a depth-3 node returns its depth-1
        ''' ancestor. Returns Nothing if the climb reaches the hidden root.
        ''' </summary>
        Public Function GetRelative(ByVal levelsUp As Int32) As NodeHandle
            Dim id As Int32 = _Id
            For i As Int32 = levelsUp To -1
                id = Parent._Nodes(id)._parent
                If id = 0 Then Return Nothing
            Next
            Return New NodeHandle(Parent, id)
        End Function

        Public Function GetDepth() As Int32
            Return Parent._Nodes(_Id)._depth
        End Function

        ''' <summary>
        ''' Position within the parent's child list. Returns -1 for top-level nodes, whose parent is
        ''' the hidden root, or if the id is missing from the list.
        ''' </summary>
        Public Function GetChildIndex() As Int32
            Dim parentId As Int32 = Parent._Nodes(_Id)._parent
            If parentId <> 0 Then
                Dim childNodeIndexes() As Int32 = Parent._Nodes(parentId)._childIndices
                For i As Int32 = 0 To childNodeIndexes.Length - 1
                    If childNodeIndexes(i) = _Id Then Return i
                Next
            End If
            Return -1
        End Function

        ''' <summary>
        ''' True for top-level nodes and also for the hidden root itself, whose parent field is also
        ''' 0.
        ''' </summary>
        Public Function IsRoot() As Boolean
            Return Parent._Nodes(_Id)._parent = 0
        End Function

        Public Function GetChildCount() As Int32
            If Parent._Nodes(_Id)._childIndices IsNot Nothing Then Return Parent._Nodes(_Id)._childIndices.Length
            Return 0
        End Function

        ''' <summary>
        ''' Throws if index is out of range or the node has no child list.
        ''' </summary>
        Public Function GetChild(ByVal index As Int32) As NodeHandle
            Return New NodeHandle(Parent, Parent._Nodes(_Id)._childIndices(index))
        End Function

        ''' <summary>
        ''' Replaces all children with new nodes built recursively from nodes, after freeing the old
        ''' descendants. An empty or missing list leaves no child list and clears Marked, collapsing
        ''' the node. Each new node is enabled only when copyChildrenOfChild is True, and it is
        ''' expandable when its item is visible.
        ''' </summary>
        Public Sub SetChildren(ByVal nodes As IList(Of TreeItem), ByVal copyChildrenOfChild As Boolean)
            Parent.RemoveNodes(Parent._Nodes(_Id)._childIndices)
            If nodes Is Nothing OrElse nodes.Count = 0 Then
                Parent._Nodes(_Id)._childIndices = Nothing
                Parent._Nodes(_Id).SetMarked(False)
            Else
                Dim node As TreeItem, i As Int32, id As Int32
                Dim childrenIndexes(nodes.Count - 1) As Int32
                For i = 0 To childrenIndexes.Length - 1
                    node = nodes(i)
                    childrenIndexes(i) = Parent.AddNode(_Id, node.Text, node.Description, node.Value, node.Image)
                    id = childrenIndexes(i)
                    ' The same flag reaches every level through the recursion, so a new subtree is
                    ' either all enabled or all disabled.
                    Parent._Nodes(id).SetEnabled(copyChildrenOfChild)
                    If node.IsVisible Then Parent._Nodes(id).SetExpandable(True)
                    If node.Children IsNot Nothing AndAlso node.Children.Count > 0 Then
                        Dim child As New NodeHandle(Parent, id)
                        child.SetChildren(node.Children, copyChildrenOfChild)
                    End If
                Next
                ' The new child list is stored only after the loop; until then the parent still
                ' holds the freed ids.
                Parent._Nodes(_Id)._childIndices = childrenIndexes
            End If
            ' Children are now loaded, or known to be none, so the node no longer counts as
            ' expandable.
            Parent._Nodes(_Id).SetExpandable(False)
        End Sub

        Public Function GetText() As String
            Return Parent._Nodes(_Id)._text
        End Function

        Public Sub SetText(ByVal value As String)
            Parent._Nodes(_Id)._text = value
        End Sub

        ''' <summary>
        ''' Returns Nothing when no node has ever been given a key, which makes callers fall back to
        ''' the text.
        ''' </summary>
        Public Function GetKey() As String
            If Parent._SubItemDStrings IsNot Nothing Then Return Parent._SubItemDStrings(_Id)
            Return Nothing
        End Function

        ''' <summary>
        ''' Needs the key array to exist, which only happens once AddNode has received a key;
        ''' otherwise this throws.
        ''' </summary>
        Public Sub SetKey(ByVal value As String)
            Parent._SubItemDStrings(_Id) = value
        End Sub

        ''' <summary>
        ''' Unlike GetKey and GetImage, there is no Nothing check here, so an earlier AddNode with a
        ''' tag must have created the array. SetTag and SetImage have the same requirement for their
        ''' arrays.
        ''' </summary>
        Public Function GetTag() As Object
            Return Parent._Tags(_Id)
        End Function

        Public Sub SetTag(ByVal value As Object)
            Parent._Tags(_Id) = value
        End Sub

        Public Function GetImage() As Bitmap
            If Parent._Images IsNot Nothing Then Return Parent._Images(_Id)
            Return Nothing
        End Function

        Public Sub SetImage(ByVal value As Bitmap)
            Parent._Images(_Id) = value
        End Sub

        Public Function IsMarked() As Boolean
            Return Parent._Nodes(_Id).IsMarked
        End Function

        ''' <summary>
        ''' Marked is the expanded state: unless IncludeCollapsed is given, the walker descends into
        ''' a node with children only when it is marked.
        ''' </summary>
        Public Sub SetMarked(ByVal value As Boolean)
            Parent._Nodes(_Id).SetMarked(value)
        End Sub

        Public Function IsEnabled() As Boolean
            Return Parent._Nodes(_Id).IsEnabled
        End Function

        Public Sub SetEnabled(ByVal value As Boolean)
            Parent._Nodes(_Id).SetEnabled(value)
        End Sub

        Public Function IsSelected() As Boolean
            Return Parent._SelectedNodeIndexes.Contains(_Id)
        End Function

        ''' <summary>
        ''' Adds the id only if absent and removes it only if present, so through this method the
        ''' selection holds it at most once, unlike Selection.Add.
        ''' </summary>
        Public Sub SetSelected(ByVal value As Boolean)
            Dim index As Int32 = Parent._SelectedNodeIndexes.IndexOf(_Id)
            If index <> -1 Then
                If Not value Then Parent._SelectedNodeIndexes.RemoveAt(index)
            ElseIf value Then
                Parent._SelectedNodeIndexes.Add(_Id)
            End If
        End Sub

        Public Function IsChecked() As Boolean
            Return Parent._Nodes(_Id).IsChecked
        End Function

        ''' <summary>
        ''' Checks or unchecks this node and its whole subtree, then updates ancestors up to the top
        ''' level. Checking makes every ancestor Indeterminate; this method never sets an ancestor
        ''' to Checked, even when all its children are checked. Unchecking climbs the ancestors and
        ''' unchecks each one while none of its children is checked. From the first ancestor that
        ''' still has a checked child, it and every higher ancestor become Indeterminate.
        ''' </summary>
        Public Sub SetCheckedCascade(ByVal value As Boolean)
            SetAllChildrenChecked(_Id, value)
            Dim ancestortId As Int32
            If value Then
                ' set all ancestors to Indeterminate
                ancestortId = Parent._Nodes(_Id)._parent
                While ancestortId <> 0 'while the parent id is not root
                    Parent._Nodes(ancestortId).SetCheckState(CheckState.Indeterminate)
                    ancestortId = Parent._Nodes(ancestortId)._parent
                End While
            Else
                ' check if ancestors are still indeterminate with 1 or more checked children
                Dim found As Boolean = True ' assuming that the current parent has no checked children
                ancestortId = Parent._Nodes(_Id)._parent
                While ancestortId <> 0 'while the parent id is not root
                    If found Then
                        Dim children() As Int32 = Parent._Nodes(ancestortId)._childIndices
                        For Each childId As Int32 In children
                            ' IsChecked also counts Indeterminate children, because
                            ' SetCheckState(Indeterminate) sets the Checked bit as well.
                            If Parent._Nodes(childId).IsChecked Then
                                found = False ' we found a child which is checked
                                Exit For
                            End If
                        Next
                    End If
                    ' Example: A holds B and D, and B holds only C. Unchecking C leaves B with no
                    ' checked child, so B becomes Unchecked. A then becomes Indeterminate if D is
                    ' checked, and Unchecked otherwise.
                    If found Then
                        Parent._Nodes(ancestortId).SetCheckState(CheckState.Unchecked)  ' ...so the parent should be unchecked
                    Else
                        Parent._Nodes(ancestortId).SetCheckState(CheckState.Indeterminate)  ' ...otherwise leave it as indeterminate
                    End If
                    ancestortId = Parent._Nodes(ancestortId)._parent
                End While
            End If
        End Sub

        ''' <summary>
        ''' Recursive. SetChecked(False) also clears Indeterminate on every node it reaches.
        ''' </summary>
        Private Sub SetAllChildrenChecked(ByVal id As Int32, ByVal value As Boolean)
            Parent._Nodes(id).SetChecked(value)
            If Parent._Nodes(id)._childIndices IsNot Nothing Then
                Dim children() As Int32 = Parent._Nodes(id)._childIndices
                For Each childId As Int32 In children
                    SetAllChildrenChecked(childId, value)
                Next
            End If
        End Sub

        Public Function GetCheckState() As CheckState
            Return Parent._Nodes(_Id).GetCheckState
        End Function

        ''' <summary>
        ''' True when there is at least one loaded child, or the node is flagged as having children
        ''' not yet loaded. An empty child list counts as none.
        ''' </summary>
        Public Function HasChildrenOrExpandable() As Boolean
            Return (Parent._Nodes(_Id)._childIndices IsNot Nothing AndAlso Parent._Nodes(_Id)._childIndices.Length > 0) OrElse IsExpandable()
        End Function

        ''' <summary>
        ''' An empty list, such as the one left by removing the last child, still counts as loaded.
        ''' </summary>
        Public Function HasLoadedChildren() As Boolean
            Return Parent._Nodes(_Id)._childIndices IsNot Nothing
        End Function

        Public Function IsExpandable() As Boolean
            Return Parent._Nodes(_Id).IsExpandable
        End Function

        Public Sub SetExpandable(ByVal value As Boolean)
            Parent._Nodes(_Id).SetExpandable(value)
        End Sub

        ''' <summary>
        ''' Measures the display text in pixels with TextRenderer in the base font; the key is
        ''' ignored.
        ''' </summary>
        Public Function GetTextWidth() As Int32
            Return TextRenderer.MeasureText(GetText, Fonts.BaseFont).Width
        End Function

        Public Function AddChild(ByVal displayValue As String) As NodeHandle
            Return AddChild(displayValue, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Appends a child at the end of the list, regardless of sort order, and gives it no key.
        ''' The lock covers both growing the child array and allocating the slot. Array.Resize on
        ''' Nothing creates a one-element array.
        ''' </summary>
        Public Function AddChild(ByVal displayValue As String, ByVal tag As Object, ByVal image As Bitmap) As NodeHandle
            SyncLock Parent._Lock
                Dim index As Int32 = GetChildCount()
                Array.Resize(Parent._Nodes(_Id)._childIndices, index + 1)
                Dim newId As Int32 = Parent.AddNode(_Id, displayValue, Nothing, tag, image)
                Parent._Nodes(_Id)._childIndices(index) = newId
                Return New NodeHandle(Parent, newId)
            End SyncLock
        End Function

        ''' <summary>
        ''' Deselects the node first. RemoveNode also drops the id from the selection, and returns
        ''' False without removing anything if the node is not in its parent's list.
        ''' </summary>
        Public Sub Remove()
            SetSelected(False)
            Parent.RemoveNode(_Id)
        End Sub

        ''' <summary>
        ''' Returns True when the argument lies below this node at any depth, checked by climbing
        ''' from the argument. Example: with this node at depth 1 and an argument at depth 3,
        ''' stopDepth is 3, so one step reaches the argument's depth-2 ancestor, whose parent must
        ''' be this node. A direct child takes no steps. Nothing, freed nodes (depth 255) and any
        ''' exception give False.
        ''' </summary>
        Public Function IsDescendantOf(ByVal node As NodeHandle) As Boolean
            Dim id As Int32
            If node IsNot Nothing AndAlso node.GetDepth < 255 Then
                Try
                    Dim stopDepth As Int32 = GetDepth() + 2
                    id = node.GetIndex
                    Dim depth As Int32 = node.GetDepth
                    For i As Int32 = depth To stopDepth Step -1
                        id = Parent._Nodes(id)._parent
                        ' An id of 0 is the hidden root and -1 is a freed slot, so the chain
                        ' cannot reach this node.
                        If id <= 0 Then Return False
                    Next
                    Return Parent._Nodes(id)._parent = GetIndex()
                Catch ex As Exception
                End Try
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns the row after this node. When there is none, or it is top-level, the walker
        ''' seeks to this node's row instead, which leaves Current on the row just above, since
        ''' SeekTo(n) stops on row n - 1. For row 0 no step is taken, and Current stays as it was.
        ''' </summary>
        Public Function GetNextNode() As NodeHandle
            Dim en As NodeWalker = CreateWalker()
            If Not en.MoveNext2(TreeFlags.None) OrElse en.Current.GetDepth = 0 Then
                en.SeekTo(GetIndexInParent)
            End If
            Return en.Current
        End Function

        ''' <summary>
        ''' Returns a walker whose Current is this node and whose next step continues after it. If a
        ''' walk without flags does not reach the node, the walk has run to the end.
        ''' </summary>
        Public Function CreateWalker() As NodeWalker
            Dim en As New NodeWalker(Parent)
            While en.MoveNext2(TreeFlags.None)
                If en.Current.GetIndex = GetIndex() Then Exit While
            End While
            Return en
        End Function

        ''' <summary>
        ''' The node's zero-based row in the whole tree, from IndexOfNode, not its place among
        ''' siblings. Returns -1 when the node is not reached.
        ''' </summary>
        Public Function GetIndexInParent() As Int32
            Return Parent.IndexOfNode(GetIndex)
        End Function

    End Class

    ''' <summary>
    ''' A depth-first, pre-order cursor over the tree in display order. It keeps one parent id and
    ''' one child position per level instead of recursing.
    ''' </summary>
    Public NotInheritable Class NodeWalker

        Private ReadOnly Tree As CheckTree
        ''' <summary>
        ''' Sixteen levels, so MoveNext2 returns False when it would descend below depth 15.
        ''' </summary>
        Private ReadOnly _ParentStack(15) As Int32
        Private ReadOnly _PositionStack(15) As Int32
        ''' <summary>
        ''' -1 means before the first row; SeekTo and the end of a walk both return the walker to
        ''' it.
        ''' </summary>
        Private _Level As Int32 = -1
        ''' <summary>
        ''' One handle is reused for every step, so callers must copy its id to keep a node.
        ''' </summary>
        Private ReadOnly _Current As NodeHandle

        Public Sub New(ByVal p As CheckTree)
            Tree = p
            _Current = New NodeHandle(p)
        End Sub

        Public Function Current() As NodeHandle
            Return _Current
        End Function

        ''' <summary>
        ''' Restarts and takes position steps. Returns False if the tree has fewer rows.
        ''' </summary>
        Public Function SeekTo(ByVal position As Int32) As Boolean
            _Level = -1
            For i As Int32 = 0 To position - 1
                If Not MoveNext2(TreeFlags.None) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Restarts and steps until Current is the node, returning False if the walk ends first. No
        ''' flags are used, so disabled nodes and nodes under collapsed or disabled ancestors are
        ''' never found.
        ''' </summary>
        Public Function SeekTo(ByVal node As NodeHandle) As Boolean
            Dim id As Int32 = node.GetIndex
            SeekTo(0)
            Do
                If _Current.GetIndex = id Then Return True
            Loop While MoveNext2(TreeFlags.None)
            Return False
        End Function

        ''' <summary>
        ''' Moves to the next row. If the current node is marked (or IncludeCollapsed is given) and
        ''' has a child list, the walk goes to its first child. Otherwise it goes to the next
        ''' sibling, climbing levels when a list runs out. Disabled nodes, and therefore their
        ''' subtrees, are skipped unless IncludeDisabled is given. Example: top-level A (marked,
        ''' child C) and B are visited as A, C, B; with A unmarked, as A, B.
        ''' </summary>
        Public Function MoveNext2(ByVal flags As TreeFlags) As Boolean
            Dim parentId As Int32
            If _Level = -1 Then ' if we are at the top, go to the first child
                If Tree._Nodes(0)._childIndices Is Nothing Then Return False
                _ParentStack(0) = 0
                _PositionStack(0) = 0
                _Level = 0
                ' The first step takes the root's first child from its child list. Disabled nodes
                ' are passed over unless IncludeDisabled is set.
                Dim rootChildren() As Int32 = Tree._Nodes(0)._childIndices
                Dim includeFirstDisabled As Boolean = (flags And TreeFlags.IncludeDisabled) = TreeFlags.IncludeDisabled
                While _PositionStack(0) < rootChildren.Length AndAlso Not (includeFirstDisabled OrElse Tree._Nodes(rootChildren(_PositionStack(0))).IsEnabled)
                    _PositionStack(0) += 1
                End While
                ' When all top-level nodes are disabled or the root list is empty, the walker
                ' stays before the first row.
                If _PositionStack(0) >= rootChildren.Length Then
                    _Level = -1
                    Return False
                End If
                _Current.SetIndex(rootChildren(_PositionStack(0)))
            Else
                Dim currentId As Int32, position As Int32
                Dim includeDisabled As Boolean = (flags And TreeFlags.IncludeDisabled) = TreeFlags.IncludeDisabled
                Dim includeCollapsed As Boolean = (flags And TreeFlags.IncludeCollapsed) = TreeFlags.IncludeCollapsed
                parentId = _ParentStack(_Level)
                ' The current id is re-read from the stacks rather than from _Current, so changing
                ' _Current from outside does not affect where the walk continues.
                currentId = Tree._Nodes(parentId)._childIndices(_PositionStack(_Level))
                If includeCollapsed OrElse Tree._Nodes(currentId).IsMarked Then
                    If Tree._Nodes(currentId)._childIndices IsNot Nothing Then ' is there a child node?
                        parentId = currentId
                        _Level += 1
                        If _Level >= _ParentStack.Length Then Return False
                        _ParentStack(_Level) = currentId
                        ' Set to -1 so the increment in the loop below lands on the first child.
                        _PositionStack(_Level) = -1
                    End If
                End If
                Do
                    _PositionStack(_Level) += 1
                    position = _PositionStack(_Level)
                    ' Past the end of this level's list: climb one level and keep incrementing
                    ' there, which moves to the parent's next sibling.
                    If position >= Tree._Nodes(parentId)._childIndices.Length Then
                        _Level -= 1
                        ' Running out at the top level ends the walk and leaves the walker reset
                        ' to before the first row.
                        If _Level = -1 Then Return False
                        parentId = _ParentStack(_Level)
                    ElseIf includeDisabled OrElse Tree._Nodes(Tree._Nodes(parentId)._childIndices(position)).IsEnabled Then
                        Exit Do
                    End If
                Loop
                _Current.SetIndex(Tree._Nodes(parentId)._childIndices(_PositionStack(_Level)))
            End If
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Per-node record held in _Nodes. Because it is a Structure, these methods change the array
    ''' element only when called directly on _Nodes(i); calling them on a local copy changes only
    ''' the copy.
    ''' </summary>
    Private Structure NodeData

        Public _parent As Int32
        Public _flags As NodeFlags
        ''' <summary>
        ''' 0 for top-level nodes; 255 marks a freed slot.
        ''' </summary>
        Public _depth As Byte
        Public _text As String
        ''' <summary>
        ''' Child ids in display order. Nothing means the children are not loaded; an empty array
        ''' means they are loaded and there are none.
        ''' </summary>
        Public _childIndices() As Int32

        Public Sub Reset()
            _parent = -1 : _flags = NodeFlags.None : _depth = 255 : _text = Nothing : _childIndices = Nothing
        End Sub

        Public Function IsMarked() As Boolean
            Return (_flags And NodeFlags.Marked) = NodeFlags.Marked
        End Function

        Public Sub SetMarked(ByVal value As Boolean)
            If value Then
                _flags = _flags Or NodeFlags.Marked
            Else
                _flags = _flags And Not NodeFlags.Marked
            End If
        End Sub

        Public Function IsEnabled() As Boolean
            Return Not ((_flags And NodeFlags.Disabled) = NodeFlags.Disabled)
        End Function

        Public Sub SetEnabled(ByVal value As Boolean)
            If value Then
                _flags = _flags And Not NodeFlags.Disabled
            Else
                _flags = _flags Or NodeFlags.Disabled
            End If
        End Sub

        Public Function IsChecked() As Boolean
            Return (_flags And NodeFlags.Checked) = NodeFlags.Checked
        End Function

        ''' <summary>
        ''' Setting only adds Checked and leaves any existing Indeterminate bit in place; clearing
        ''' removes both bits.
        ''' </summary>
        Public Sub SetChecked(ByVal value As Boolean)
            If value Then
                _flags = _flags Or NodeFlags.Checked
            Else
                _flags = _flags And Not (NodeFlags.Checked Or NodeFlags.Indeterminate)
            End If
        End Sub

        ''' <summary>
        ''' Indeterminate takes priority over Checked, because both bits are set together on a
        ''' partly checked node.
        ''' </summary>
        Public Function GetCheckState() As CheckState
            If (_flags And NodeFlags.Indeterminate) = NodeFlags.Indeterminate Then
                Return CheckState.Indeterminate
            ElseIf (_flags And NodeFlags.Checked) = NodeFlags.Checked Then
                Return CheckState.Checked
            End If
            Return CheckState.Unchecked
        End Function

        Public Sub SetCheckState(ByVal value As CheckState)
            Select Case value
                Case CheckState.Checked
                    _flags = (_flags Or NodeFlags.Checked) And Not NodeFlags.Indeterminate
                Case CheckState.Indeterminate
                    ' Indeterminate sets Checked as well, so IsChecked is True for partly checked
                    ' nodes.
                    _flags = _flags Or NodeFlags.Checked Or NodeFlags.Indeterminate
                Case CheckState.Unchecked
                    _flags = _flags And Not (NodeFlags.Checked Or NodeFlags.Indeterminate)
            End Select
        End Sub

        Public Function IsExpandable() As Boolean
            Return (_flags And NodeFlags.Expandable) = NodeFlags.Expandable
        End Function

        Public Sub SetExpandable(ByVal value As Boolean)
            If value Then
                _flags = _flags Or NodeFlags.Expandable
            Else
                _flags = _flags And Not NodeFlags.Expandable
            End If
        End Sub

    End Structure

    ''' <summary>
    ''' Stored as bits in one Byte per node. Checked and Indeterminate together encode the three
    ''' CheckState values.
    ''' </summary>
    Friend Enum NodeFlags As Byte
        None = 0
        Marked = 1
        Expandable = 2
        Disabled = 4
        Checked = 16
        Indeterminate = 32
    End Enum

    ''' <summary>
    ''' A selection view over the tree's id list. It holds no state of its own, so changes made
    ''' through NodeHandle.SetSelected show here at once.
    ''' </summary>
    Public NotInheritable Class SelectedNodes
        Implements IEnumerable(Of NodeHandle)

        Private ReadOnly Parent As CheckTree

        Public Sub New(ByVal p As CheckTree)
            Parent = p
        End Sub

        Public Function Count() As Int32
            Return Parent._SelectedNodeIndexes.Count
        End Function

        Public Function GetAt(ByVal index As Int32) As NodeHandle
            Return New NodeHandle(Parent, Parent._SelectedNodeIndexes(index))
        End Function

        Public Sub Clear()
            Parent._SelectedNodeIndexes.Clear()
        End Sub

        Public Function Contains(ByVal node As NodeHandle) As Boolean
            Return Parent._SelectedNodeIndexes.Contains(node.GetIndex)
        End Function

        ''' <summary>
        ''' Appends without checking for duplicates, unlike NodeHandle.SetSelected.
        ''' </summary>
        Public Sub Add(ByVal item As NodeHandle)
            Parent._SelectedNodeIndexes.Add(item.GetIndex)
        End Sub

        ''' <summary>
        ''' Removes only the first occurrence of the id.
        ''' </summary>
        Public Sub Remove(ByVal item As NodeHandle)
            Parent._SelectedNodeIndexes.Remove(item.GetIndex)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of NodeHandle) Implements IEnumerable(Of NodeHandle).GetEnumerator
            Return New SelectedNodeEnumerator(Parent)
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New SelectedNodeEnumerator(Parent)
        End Function

        ''' <summary>
        ''' Reads the live id list by index, so adding or removing selected nodes during a loop
        ''' shifts what it returns. Each Current call builds a new handle.
        ''' </summary>
        Friend NotInheritable Class SelectedNodeEnumerator
            Implements IEnumerator(Of NodeHandle)

            Private ReadOnly Parent As CheckTree
            ''' <summary>
            ''' Starts at -1, so the first MoveNext moves to entry 0.
            ''' </summary>
            Private Index As Int32 = -1

            Public Sub New(ByVal p As CheckTree)
                Parent = p
            End Sub

            Private Sub Dispose() Implements IDisposable.Dispose
            End Sub

            Public ReadOnly Property Current() As NodeHandle Implements IEnumerator(Of NodeHandle).Current
                Get
                    Return New NodeHandle(Parent, Parent._SelectedNodeIndexes(Index))
                End Get
            End Property

            Private ReadOnly Property Current1() As Object Implements IEnumerator.Current
                Get
                    Return New NodeHandle(Parent, Parent._SelectedNodeIndexes(Index))
                End Get
            End Property

            Private Sub Reset() Implements IEnumerator.Reset
                Index = -1
            End Sub

            ''' <summary>
            ''' Returns False once Index reaches the list's count.
            ''' </summary>
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                Index += 1
                Return Index < Parent._SelectedNodeIndexes.Count
            End Function

        End Class

    End Class

End Class
