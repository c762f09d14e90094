''' <summary>
''' Runs queued thread starts on a bounded set of reusable background threads, each held in a
''' ThreadSlot whose list index the thread keeps for life. Enqueue either starts the work on a free
''' or new slot or queues it. A thread that finishes an item takes the next one itself under the
''' queuedItems lock, and leaves its loop once nothing is runnable. Items flagged to wait may not
''' run while earlier members of their group still execute, and are parked in lastInGroupItems until
''' that group drains. Every item carries a ClientId, which Abort, Join and IsAlive use to find its
''' queued entries and running slot.
''' </summary>
Friend Class ThreadQueue

    ''' <summary>
    ''' Upper bound on slots, checked only when Enqueue decides whether to add one; surplus dead
    ''' slots are trimmed there.
    ''' </summary>
    Public Capacity As Integer = 2

    Private priorityProperty As Threading.ThreadPriority = Threading.ThreadPriority.Normal
    Public Property Priority() As Threading.ThreadPriority
        Get
            Return Me.priorityProperty
        End Get
        Set(ByVal value As Threading.ThreadPriority)
            ' Live threads are changed at once; threads created later read the stored value.
            If value <> Me.priorityProperty Then
                For i As Integer = 0 To Me.threadSlots.Count - 1
                    Dim slot As ThreadSlot = Me.threadSlots(i)
                    If slot IsNot Nothing AndAlso slot.Thread IsNot Nothing AndAlso slot.Thread.IsAlive Then slot.Thread.Priority = value
                Next
                Me.priorityProperty = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Group given to each new item; Enqueue advances it after every item that must wait for its
    ''' group.
    ''' </summary>
    Private nextGroupId As Integer = 0

    Public Event ExecutionStarted(ByVal clientIdentifier As Object)
    Public Event ExecutionEnded(ByVal clientIdentifier As Object)

    Public Shared ReadOnly AbortFailedMessage As String = Localisation.GetTranslation("Main.msg.UtaabpRait", "Unable to abort a background process. Recommended action is to restart MusicBee")

    ''' <summary>
    ''' One queued unit of work. Equality is by ClientId alone, so QueueList.Remove drops every item
    ''' of the same client, not just one.
    ''' </summary>
    Private Class StartInfo
        Implements IEquatable(Of StartInfo)

        Public GroupId As Integer

        Public Start As Threading.ParameterizedThreadStart
        Public Parameter As Object

        Public ClientId As Integer

        ''' <summary>
        ''' Set for items enqueued with waitForQueueToEmpty; such an item may not start while any
        ''' live slot still runs its group.
        ''' </summary>
        Public MustBeLastInGroup As Boolean

        ''' <summary>
        ''' Index in threadSlots of the slot whose thread receives this item; that thread keeps
        ''' using the index for every later item.
        ''' </summary>
        Public AssignedSlotIndex As Integer

        Public Sub New(ByVal groupId As Integer, ByVal start As Threading.ParameterizedThreadStart, ByVal parameter As Object, ByVal clientId As Integer, ByVal mustBeLastInGroup As Boolean)
            Me.GroupId = groupId
            Me.Start = start
            Me.Parameter = parameter
            Me.ClientId = clientId
            Me.MustBeLastInGroup = mustBeLastInGroup
        End Sub

        Public Overloads Function Equals(ByVal other As StartInfo) As Boolean Implements IEquatable(Of StartInfo).Equals
            Return Me.ClientId = other.ClientId
        End Function
    End Class

    ''' <summary>
    ''' GroupId and ClientId describe the running item and are -1 between items.
    ''' </summary>
    Private Class ThreadSlot
        Public GroupId As Integer
        Public Thread As Threading.Thread
        Public ClientId As Integer
        ' Set under the queue lock once the thread has left its loop and takes no more work.
        Public Exited As Boolean
        ' This event is only used when aborting a thread.
        Public AbortComplete As New Threading.ManualResetEvent(True)
    End Class

    ''' <summary>
    ''' Also the lock object that guards both queues and every change or reuse of threadSlots.
    ''' </summary>
    Private queuedItems As New QueueList(Of StartInfo) ' StartInfo Queue

    ''' <summary>
    ''' A Queue that can also drop items by equality.
    ''' </summary>
    Private Class QueueList(Of T As IEquatable(Of T))

        Inherits Queue(Of T)

        ' Constructors

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub

        Public Sub New(ByVal collection() As T)
            MyBase.New(collection)
        End Sub

        ' Methods

        Public Overloads Sub Remove(ByVal value As T)
            ' Rebuilds the queue without any element equal to value, keeping the rest in order.
            ' For example, items of clients 4, 7, 4, 9 with a client-4 value leave 7, 9; nothing
            ' changes when no element matches.
            If MyBase.Contains(value) Then
                Dim holdingCopy(0 To Me.Count - 1) As T
                MyBase.CopyTo(holdingCopy, 0)
                Me.Clear()
                For i As Integer = 0 To holdingCopy.Length - 1 ' Rebuild queue from Holding Array
                    If Not holdingCopy(i).Equals(value) Then MyBase.Enqueue(holdingCopy(i))
                Next
            End If
        End Sub
    End Class

    ' Groups are used to synchronise the executing of queued StartInfos
    Private lastInGroupItems As New QueueList(Of StartInfo) ' queued StartInfos that are to be the last in their group to be executed ie. group members must not be executing concurrently with this stat

    Private threadSlots As New List(Of ThreadSlot)

    Public Sub New()

    End Sub

    Public Sub New(ByVal capacity As Integer, ByVal priority As Threading.ThreadPriority)
        Me.Capacity = capacity
        Me.priorityProperty = priority
    End Sub

    Public Sub Enqueue(ByVal start As Threading.ParameterizedThreadStart, ByVal parameter As Object, ByVal clientId As Integer)
        Me.Enqueue(start, parameter, clientId, False)
    End Sub

    Public Sub Enqueue(ByVal start As Threading.ParameterizedThreadStart, ByVal parameter As Object, ByVal clientId As Integer, ByVal waitForQueueToEmpty As Boolean)
        SyncLock Me.queuedItems

            ' Runs only when there are more slots than Capacity, e.g. after Capacity was lowered.
            ' Dead slots go from the end, stopping at the first live one, so no running thread's
            ' stored index moves; with Capacity 1 and slots [live, dead, dead], both dead slots
            ' are removed.
            If Me.threadSlots.Count > Me.Capacity Then
                For i As Integer = Me.threadSlots.Count - 1 To 1 Step -1 ' index 0 will always be the thread's thread slot
                    Dim endedSlot As ThreadSlot = Me.threadSlots(i)
                    If endedSlot.Thread Is Nothing OrElse Not endedSlot.Thread.IsAlive Then
                        ' Clean up empty thread slots above the queue capacity
                        Me.threadSlots.RemoveAt(i)
                        If Me.threadSlots.Count <= Me.Capacity Then Exit For
                    Else
                        Exit For
                    End If
                Next
            End If

            ' Every item gets the current group, and a waiting item then advances it. Example: a1
            ' waits (group 0), a2 and a3 don't (group 1), then b1 waits in group 1 and cannot
            ' start until a2 and a3 are done.
            Dim startInfo As New StartInfo(Me.nextGroupId, start, parameter, clientId, waitForQueueToEmpty)

            Dim immediate As Boolean = True
            If waitForQueueToEmpty Then
                ' A waiting item starts at once only if nothing is queued and no slot runs its
                ' group. Otherwise it joins the ordinary queue, and ExecuteThread parks it again
                ' if the group is still busy when it is dequeued.
                If Me.queuedItems.Count > 0 OrElse Me.NumberOfActiveSlots(Me.nextGroupId) > 0 Then
                    immediate = False
                    Me.queuedItems.Enqueue(startInfo)
                End If
                Me.nextGroupId += 1
            End If

            If immediate Then
                ' A dead slot, or one whose thread has left its loop, is reused before the list
                ' grows, so indices of live slots never shift.
                For i As Integer = 0 To Me.threadSlots.Count - 1
                    Dim slot As ThreadSlot = Me.threadSlots(i)
                    If slot.Thread Is Nothing OrElse Not slot.Thread.IsAlive OrElse slot.Exited Then
                        slot.Exited = False
                        slot.ClientId = clientId
                        slot.Thread = New Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf Me.ExecuteThread))
                        slot.Thread.IsBackground = True
                        slot.Thread.Priority = Me.priorityProperty
                        Me.threadSlots(i) = slot
                        startInfo.AssignedSlotIndex = i
                        slot.Thread.Start(startInfo)
                        Return
                    End If
                Next

                ' Every slot is busy and the limit is reached, so a slot thread picks this item up
                ' after finishing its current one.
                If Me.threadSlots.Count >= Me.Capacity Then
                    Me.queuedItems.Enqueue(startInfo)

                Else
                    Dim slot As ThreadSlot = New ThreadSlot
                    slot.ClientId = clientId
                    slot.Thread = New Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf Me.ExecuteThread))
                    slot.Thread.IsBackground = True
                    slot.Thread.Priority = Me.priorityProperty
                    ' The new slot's index equals the list count before Add.
                    startInfo.AssignedSlotIndex = Me.threadSlots.Count
                    Me.threadSlots.Add(slot)
                    slot.Thread.Start(startInfo)
                End If
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Body of every slot thread: it runs the item it was started with, then keeps taking work
    ''' under the lock. A parked last-in-group item whose group has no live slot comes first, then
    ''' the ordinary queue. When neither yields work, it flags its slot Exited so Enqueue can reuse
    ''' it, and returns.
    ''' </summary>
    Private Sub ExecuteThread(ByVal parameter As Object)
        Dim startInfo As StartInfo = DirectCast(parameter, StartInfo)
        Dim myIndex As Integer = startInfo.AssignedSlotIndex

        Do

            If startInfo Is Nothing Then ' Only execute code if starting new item - not when first thread started. First Thead is existing one from Thread Slot with queued init param
                SyncLock Me.queuedItems

                    ' This slot's GroupId is -1 here, so it never counts towards the group it has
                    ' just left.
                    If Me.lastInGroupItems.Count > 0 AndAlso Me.NumberOfActiveSlots(Me.lastInGroupItems.Peek.GroupId) = 0 Then
                        ' Dequeue next groupLast item 
                        startInfo = Me.lastInGroupItems.Dequeue
                    ElseIf Me.queuedItems.Count > 0 Then
                        ' Dequeue next StartInfo 
                        startInfo = Me.queuedItems.Dequeue
                        ' Parked, not run, while earlier members of its group still execute.
                        ' startInfo is cleared, so the loop goes straight to taking more work.
                        If startInfo.MustBeLastInGroup AndAlso Me.NumberOfActiveSlots(startInfo.GroupId) > 0 Then
                            ' Group members are still executing - so wait until last thread from group finishes
                            Me.lastInGroupItems.Enqueue(startInfo)
                            startInfo = Nothing
                            Continue Do
                        End If
                    Else
                        Me.threadSlots(myIndex).Exited = True
                        Exit Do
                    End If
                End SyncLock
            End If

            ' Mark threadslot as started 
            With Me.threadSlots(myIndex)
                ' Recorded so NumberOfActiveSlots, Abort and Join can find the running item by
                ' group and by client.
                .GroupId = startInfo.GroupId
                .ClientId = startInfo.ClientId
            End With

            ' Run thread start
            Try
                startInfo.Start(startInfo.Parameter)
            Catch ex As Threading.ThreadAbortException
                ' Abort(clientId, timeout) sets GroupId to -1 before aborting, so a per-client
                ' abort is cancelled here and the thread moves on to its next item. Abort(timeout)
                ' leaves GroupId set, so the exception is raised again when the Catch ends and the
                ' thread stops.
                If Me.threadSlots(myIndex).GroupId = -1 Then
                    System.Threading.Thread.ResetAbort() ' if Abort invoke before thread slot has been claimed, the exception is thrown when the claim is reset and ExecuteThread reinvoked on re-purposed thread. Suppress error and wait for new start param
                End If
                Me.threadSlots(myIndex).AbortComplete.Set() ' to release abort process
            Catch ex As Exception
                ' Any other exception is logged and the thread carries on to the next item.
                ErrorHandler.LogError(ex)
            End Try

            startInfo = Nothing

            ' Mark threadslot as unstarted
            With Me.threadSlots(myIndex)
                .GroupId = -1
                .ClientId = -1
            End With

        Loop
    End Sub

    ''' <summary>
    ''' Counts live-threaded slots tagged with groupId; a slot between items holds -1 and never
    ''' counts for a real group. Both shown callers hold the queuedItems lock.
    ''' </summary>
    Private Function NumberOfActiveSlots(ByVal groupId As Integer) As Integer
        Dim count As Integer = 0
        For Each slot As ThreadSlot In Me.threadSlots
            If slot.GroupId = groupId AndAlso slot.Thread.IsAlive Then
                count += 1
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' An abort that reaches the thread after its job has returned (or a thread that has just
    ''' ended) never signals AbortComplete: the thread's end completes the abort too.
    ''' </summary>
    Private Function WaitForAbort(ByVal slot As ThreadSlot, ByVal timeout As Integer) As Boolean
        Dim thread As Threading.Thread = slot.Thread
        ' Polls every 20 ms. A timeout of -1 waits with no limit, while e.g. 500 returns False
        ' once half a second has passed.
        Dim deadline As Date = Date.UtcNow.AddMilliseconds(timeout)
        Do Until slot.AbortComplete.WaitOne(20) OrElse Not thread.IsAlive
            If timeout <> -1 AndAlso Date.UtcNow > deadline Then Return False
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Clears both queues, then aborts every live slot thread, last slot first, waiting up to
    ''' timeout ms on each. Returns False if any wait ran out. These threads are not kept alive
    ''' afterwards, since GroupId is left as it was.
    ''' </summary>
    Public Function Abort(ByVal timeout As Integer) As Boolean
        Dim allInitialisedSlotsAborted As Boolean = True
        SyncLock Me.queuedItems
            Me.queuedItems.Clear()
            Me.lastInGroupItems.Clear()
        End SyncLock
        For i As Integer = Me.threadSlots.Count - 1 To 0 Step -1
            Dim slot As ThreadSlot = Me.threadSlots(i)
            If slot.Thread IsNot Nothing AndAlso slot.Thread.IsAlive Then
                slot.AbortComplete.Reset()
                slot.Thread.Abort()
                If Not Me.WaitForAbort(slot, timeout) Then
                    allInitialisedSlotsAborted = False
                End If
            End If
        Next
        Return allInitialisedSlotsAborted
    End Function

    ''' <summary>
    ''' Removes this client's queued items, then aborts only the slots whose running item belongs to
    ''' it; returns False if any wait timed out.
    ''' </summary>
    Public Function Abort(ByVal clientId As Integer, ByVal timeout As Integer) As Boolean
        SyncLock Me.queuedItems
            For Each item As StartInfo In Me.queuedItems
                If item.ClientId = clientId Then
                    ' Remove drops every queued item with this ClientId at once. Exit For is
                    ' required because Remove rebuilds the queue that the loop is enumerating.
                    Me.queuedItems.Remove(item)
                    Exit For
                End If
            Next
            For Each item As StartInfo In Me.lastInGroupItems
                If item.ClientId = clientId Then
                    Me.lastInGroupItems.Remove(item)
                    Exit For
                End If
            Next
        End SyncLock
        Dim allInitialisedSlotsAborted As Boolean = True
        For i As Integer = Me.threadSlots.Count - 1 To 0 Step -1
            Dim slot As ThreadSlot = Me.threadSlots(i)
            If slot.ClientId = clientId AndAlso slot.Thread IsNot Nothing AndAlso slot.Thread.IsAlive Then
                ' Set before the abort so ExecuteThread cancels it and the thread survives to
                ' serve the next item; the slot also stops counting towards its group meanwhile.
                slot.GroupId = -1
                slot.AbortComplete.Reset()
                slot.Thread.Abort()
                If Not Me.WaitForAbort(slot, timeout) Then
                    allInitialisedSlotsAborted = False
                End If
            End If
        Next
        Return allInitialisedSlotsAborted
    End Function

    Public Sub Join()
        ' The lock waits for any Enqueue or dequeue in progress to finish, then copies the slots.
        Dim slots() As ThreadSlot
        SyncLock Me.queuedItems
            slots = Me.threadSlots.ToArray()
        End SyncLock
        For Each slot As ThreadSlot In slots
            If slot.Thread IsNot Nothing AndAlso slot.Thread.IsAlive Then slot.Thread.Join()
        Next
        SyncLock Me.queuedItems
            ' The list is cleared only if no thread is alive, e.g. it is kept when Enqueue started
            ' a new thread during the joins.
            If Not Me.threadSlots.Exists(Function(s) s.Thread IsNot Nothing AndAlso s.Thread.IsAlive) Then Me.threadSlots.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' False while the client still has queued items. Otherwise joins the last slot tagged with the
    ''' client, and returns True at once when there is none, since a finished item resets its slot's
    ''' ClientId to -1.
    ''' </summary>
    Public Function Join(ByVal clientId As Integer, ByVal timeout As Integer) As Boolean
        SyncLock Me.queuedItems
            For Each item As StartInfo In Me.queuedItems
                If item.ClientId = clientId Then Return False
            Next
            For Each item As StartInfo In Me.lastInGroupItems
                If item.ClientId = clientId Then Return False
            Next
        End SyncLock
        For i As Integer = Me.threadSlots.Count - 1 To 0 Step -1
            Dim slot As ThreadSlot = Me.threadSlots(i)
            If slot.ClientId = clientId Then
                If slot.Thread Is Nothing OrElse Not slot.Thread.IsAlive Then Return True
                Return slot.Thread.Join(timeout)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' True while anything is queued or any slot thread is alive, including one that has just
    ''' flagged Exited and is returning.
    ''' </summary>
    Public Function IsAlive() As Boolean
        SyncLock Me.queuedItems
            If Me.queuedItems.Count > 0 Then Return True
            If Me.lastInGroupItems.Count > 0 Then Return True
        End SyncLock
        For Each slot In Me.threadSlots
            If slot.Thread IsNot Nothing AndAlso slot.Thread.IsAlive Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The same test limited to one client's queued items and slots.
    ''' </summary>
    Public Function IsAlive(ByVal clientId As Integer) As Boolean
        SyncLock Me.queuedItems
            For Each item As StartInfo In Me.queuedItems
                If item.ClientId = clientId Then Return True
            Next
            For Each item As StartInfo In Me.lastInGroupItems
                If item.ClientId = clientId Then Return True
            Next
        End SyncLock
        For Each slot In Me.threadSlots
            If slot.ClientId = clientId AndAlso slot.Thread IsNot Nothing AndAlso slot.Thread.IsAlive Then Return True
        Next
        Return False
    End Function

End Class
