''' <summary>
''' Runs queued work on a fixed set of background threads, with an optional per-task progress
''' record. Each enqueue appends to one shared list: with trackProgress, a TaskHeader, then the
''' TaskItem entries, then a TaskEnd; without it, only the items. Workers started by
''' BeginExecuteThreads repeatedly take the front entry under the list's lock: a header becomes the
''' current task and resets FailureCount, an item's work runs outside the lock, and an end marker
''' reports success to the header's callback on the UI thread. A worker exits when it finds the list
''' empty, and the abort methods clear entries and abort the worker threads.
''' </summary>
Friend NotInheritable Class TaskQueue
    Private Event TaskCompleted As TaskCompletedHandler
    ''' <summary>
    ''' Failures counted since the last header was dequeued: a work delegate returning False, an
    ''' abort or an exception each add one; read at the TaskEnd to decide success.
    ''' </summary>
    Public FailureCount As Integer

    Private executingTask As TaskHeader
    ''' <summary>
    ''' Id of the tracked task whose header was dequeued last; 0 means none, and workers reset it to
    ''' 0 at a TaskEnd and on exit.
    ''' </summary>
    Private executingTaskId As Integer
    Private ReadOnly trackProgress As Boolean
    Private ReadOnly threadPriority As Threading.ThreadPriority
    Private ReadOnly executingThreads As Threading.Thread()
    ''' <summary>
    ''' Holds TaskHeader, TaskItem and TaskEnd objects in run order and doubles as the lock guarding
    ''' the list and the current-task fields.
    ''' </summary>
    Private ReadOnly queue As New List(Of Object)
    ''' <summary>
    ''' Shared across instances; Interlocked.Decrement hands out -2, -3 and so on for callers
    ''' passing -1, so generated ids never equal -1 or the 0 that marks no task.
    ''' </summary>
    Private Shared QueuedTaskId As Integer = -1

    ''' <summary>
    '''   Initializes queue with the specified number of backround threads which are ready to execute tasks added to queue.
    '''   </summary><param name="threadCount">Maximum number of background threads to execute queued tasks.</param><param name="threadPriority">Priority for background threads.</param><param name="trackProgress">True to continue refering to an executing task and its window after the task is removed from queue.</param><remarks>
    ''' </remarks>
    Public Sub New(Optional ByVal threadCount As Integer = 1, Optional ByVal threadPriority As Threading.ThreadPriority = Threading.ThreadPriority.Normal, Optional ByVal trackProgress As Boolean = False)
        Me.trackProgress = trackProgress
        Me.threadPriority = threadPriority
        ' Upper bound threadCount - 1 gives threadCount slots; a count of 0 gives an empty array,
        ' so no worker would ever start.
        Me.executingThreads = New Threading.Thread(threadCount - 1) {}
        Me.executingTaskId = 0
        Me.executingTask = Nothing
    End Sub

    Public Sub AddCompletedHandler(ByVal handler As TaskCompletedHandler)
        AddHandler TaskCompleted, handler
    End Sub

    Public Sub RemoveCompletedHandler(ByVal handler As TaskCompletedHandler)
        RemoveHandler TaskCompleted, handler
    End Sub

    Public Function GetCurrentState() As Object
        Dim returnValue As Object
        SyncLock Me.queue
            ' executingTask is set only from TaskHeader entries, which are queued only when
            ' trackProgress is True, so without it this and the other current-task getters return
            ' Nothing or False.
            returnValue = If(Me.executingTask Is Nothing, Nothing, Me.executingTask.State)
        End SyncLock
        Return returnValue
    End Function

    Public Function GetCurrentForm() As Form
        Dim returnValue As Form
        SyncLock Me.queue
            returnValue = If(Me.executingTask Is Nothing, Nothing, Me.executingTask.OwnerForm)
        End SyncLock
        Return returnValue
    End Function

    Public Function GetCurrentDispatcher() As ObjectHandler
        Dim returnValue As ObjectHandler
        SyncLock Me.queue
            returnValue = If(Me.executingTask Is Nothing, Nothing, Me.executingTask.Dispatcher)
        End SyncLock
        Return returnValue
    End Function

    Public Function GetCurrentInvoker() As MethodInvoker
        Dim returnValue As MethodInvoker
        SyncLock Me.queue
            returnValue = If(Me.executingTask Is Nothing, Nothing, Me.executingTask.Invoker)
        End SyncLock
        Return returnValue
    End Function

    Public Function IsCurrentCancelable() As Boolean
        Dim returnValue As Boolean
        SyncLock Me.queue
            returnValue = Me.executingTask IsNot Nothing AndAlso Me.executingTask.Cancelable
        End SyncLock
        Return returnValue
    End Function

    Public Function IsBusy() As Boolean
        SyncLock Me.queue
            ' True while anything is queued or any worker is alive, which covers a worker still
            ' running an item it already removed from the list.
            If (Me.queue.Count > 0) Then
                Return True
            End If
            Dim i As Integer = 0
            While (i <= (Me.executingThreads.Length - 1))
                If (Me.executingThreads(i) IsNot Nothing AndAlso Me.executingThreads(i).IsAlive) Then
                    Return True
                End If
                i += 1
            End While
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Scans from the oldest entry; the first TaskItem or TaskEnd with this id decides. If none is
    ''' found, the task is busy only if it is the current one and a worker is alive.
    ''' </summary>
    Public Function IsBusy(ByVal requestedTaskId As Integer) As Boolean
        SyncLock Me.queue
            Dim i As Integer
            For i = 0 To (Me.queue.Count - 1)
                Dim queuedTask As TaskItem = TryCast(Me.queue.Item(i), TaskItem)
                If (queuedTask IsNot Nothing) Then
                    If (queuedTask.TaskId <> requestedTaskId) Then
                        Continue For
                    End If
                    Return True
                Else
                    Dim queuedEndConfirmation As TaskEnd = TryCast(Me.queue.Item(i), TaskEnd)
                    If (queuedEndConfirmation IsNot Nothing AndAlso queuedEndConfirmation.TaskId = requestedTaskId) Then
                        Return False
                    End If
                End If
            Next
            If (requestedTaskId = Me.executingTaskId) Then
                For i = 0 To Me.executingThreads.Length - 1
                    If (Me.executingThreads(i) IsNot Nothing AndAlso Me.executingThreads(i).IsAlive) Then
                        Return True
                    End If
                Next
            End If
        End SyncLock
        Return False
    End Function

    Public Function EnqueueTask(ByVal work As FilterHandler, ByVal taskData As Object, ByVal taskId As Integer, ByVal callback As BoolChangedHandler, ByVal callbackState As Object, ByVal handleAbort As MethodInvoker, ByVal cancelable As Boolean, ByVal window As Form, ByVal dispatcher As ObjectHandler) As Integer
        If (taskId = -1) Then
            ' Atomic decrement, since enqueues may arrive from several threads at once.
            taskId = Threading.Interlocked.Decrement(QueuedTaskId)
        End If
        ' Header, item and end marker go in under one lock so no worker can dequeue between them
        ' or interleave another task's entries.
        SyncLock Me.queue
            If (Me.trackProgress) Then
                Me.queue.Add(New TaskHeader(taskId, window, dispatcher, callback, callbackState, handleAbort, cancelable))
            End If
            Dim queuedTask As TaskItem = New TaskItem(taskId, work, taskData)
            Me.queue.Add(queuedTask)
            If (Me.trackProgress) Then
                Me.queue.Add(New TaskEnd(taskId))
            End If
            ' The worker is started while the lock is held; its first SyncLock waits until this
            ' enqueue finishes, so it sees the whole sequence.
            Me.BeginExecuteThreads(1)
        End SyncLock
        Return taskId
    End Function

    Public Function EnqueueTasks(ByVal work As FilterHandler, ByVal taskData As IEnumerable(Of Object), ByVal taskId As Integer, ByVal callback As BoolChangedHandler, ByVal callbackState As Object, ByVal window As Form) As Integer
        If (taskId = -1) Then
            taskId = Threading.Interlocked.Decrement(QueuedTaskId)
        End If
        Dim count As Integer
        SyncLock Me.queue
            If (Me.trackProgress) Then
                Me.queue.Add(New TaskHeader(taskId, window, Nothing, callback, callbackState, Nothing, False))
            End If
            count = 0
            ' taskData is enumerated while holding the lock, so workers cannot start on a partly
            ' added batch; e.g. 3 entries with 2 free slots start 2 workers.
            For Each archivedTaskData As Object In taskData
                count += 1
                Me.queue.Add(New TaskItem(taskId, work, archivedTaskData))
            Next
            ' Called before the TaskEnd is appended, which still works because the lock is held
            ' until after it.
            Me.BeginExecuteThreads(count)
            If (Me.trackProgress) Then
                Me.queue.Add(New TaskEnd(taskId))
            End If
        End SyncLock
        Return taskId
    End Function

    ''' <summary>
    '''   Pauses until all queued tasks complete.
    '''   </summary><remarks>
    ''' </remarks>
    Public Sub WaitForWorkers()
        ' Joins the threads found in the slots without taking the lock; a worker leaves its loop
        ' only once it finds the list empty, so each join returns after the queue has drained.
        Dim executingThread As Threading.Thread
        Dim threadIndex As Integer = 0
        Dim executingThreadsLength As Integer = Me.executingThreads.Length - 1
        While (threadIndex <= executingThreadsLength)
            executingThread = Me.executingThreads(threadIndex)
            If (executingThread IsNot Nothing AndAlso executingThread.IsAlive) Then
                executingThread.Join()
            End If
            threadIndex += 1
        End While
    End Sub


    ''' <summary>
    '''   Forces termination of background threads which are executing tasks and clears remaining tasks from the queue.
    '''   </summary><remarks>
    ''' </remarks>
    Public Sub AbortAll()
        Dim callback As BoolChangedHandler = Nothing
        Dim callbackState As Object = Nothing
        Dim executingTaskAborted As Boolean = False
        ' Clear queue and save if a task is currently executing
        SyncLock Me.queue
            ' Callback details are captured before aborting because the aborted worker keeps
            ' looping, finds the list empty and clears executingTask.
            If (Me.trackProgress AndAlso Me.executingTask IsNot Nothing) Then
                executingTaskAborted = Me.executingTask.Cancelable
                callback = Me.executingTask.Callback
                callbackState = Me.executingTask.State
            End If
            Me.queue.Clear()
        End SyncLock
        Dim i As Integer = 0
        While (i <= (Me.executingThreads.Length - 1))
            If (Me.executingThreads(i) IsNot Nothing) Then
                ' Every occupied slot is aborted; RunWorker catches the abort, resets it and goes
                ' on to its normal empty-list exit.
                Me.executingThreads(i).Abort()
            End If
            i += 1
        End While
        ' Notify that a task has been aborted if appropriate
        If (executingTaskAborted) Then
            ' The plugin notice goes out only when the interrupted task was marked cancelable; the
            ' callback, if any, still receives False on the UI thread.
            PluginManager.DispatchCommand(FileEvent.TaskAbortClicked)
        End If
        If (callback IsNot Nothing) Then
            Program.InvokeOnUi(New MethodInvoker(Sub() callback.Invoke(callbackState, False)))
        End If
    End Sub

    ''' <summary>
    '''   Forces termination of a background thread which is executing the specified task or clears all instances of a task from queue.
    '''   </summary><param name="taskId"></param><remarks>
    ''' </remarks>
    Public Sub AbortTask(ByVal taskId As Integer)
        Dim callback As BoolChangedHandler = Nothing
        Dim callbackState As Object = Nothing
        Dim taskRemoved As Boolean = False
        Dim taskAborted As Boolean = False
        ' Clear all queued tasks with the taskId and save if info if a task is currently executing
        SyncLock Me.queue
            Dim i As Integer
            ' Walks backwards so RemoveAt does not shift entries not yet visited; only TaskItem
            ' and TaskEnd entries with this id are removed.
            For i = (Me.queue.Count - 1) To 0 Step -1
                Dim queuedTask As TaskItem = TryCast(Me.queue.Item(i), TaskItem)
                If (queuedTask IsNot Nothing) Then
                    If (queuedTask.TaskId <> taskId) Then
                        Continue For
                    End If
                    taskRemoved = True
                    Me.queue.RemoveAt(i)
                Else
                    Dim queuedEndConfirmation As TaskEnd = TryCast(Me.queue.Item(i), TaskEnd)
                    If (queuedEndConfirmation IsNot Nothing AndAlso queuedEndConfirmation.TaskId = taskId) Then
                        taskRemoved = True
                        Me.queue.RemoveAt(i)
                    End If
                End If
            Next
            ' Callback details are taken only when the id is the current tracked task, so aborting
            ' a task still waiting in the list removes its entries without calling back.
            If (Me.trackProgress AndAlso Me.executingTask IsNot Nothing AndAlso Me.executingTask.TaskId = taskId) Then
                taskAborted = Me.executingTask.Cancelable
                callback = Me.executingTask.Callback
                callbackState = Me.executingTask.State
            End If
        End SyncLock
        ' Abort a task if it is currently executing.
        If (taskId = Me.executingTaskId) Then
            taskRemoved = True
            Dim i As Integer = 0
            While (i <= (Me.executingThreads.Length - 1))
                If (Me.executingThreads(i) IsNot Nothing) Then
                    Me.executingThreads(i).Abort()
                End If
                i += 1
            End While
        End If
        ' Notify that a task has been aborted if appropriate
        If (taskRemoved) Then
            If (taskAborted) Then
                PluginManager.DispatchCommand(FileEvent.TaskAbortClicked)
            End If
            If (callback IsNot Nothing) Then
                Program.InvokeOnUi(New MethodInvoker(Sub() callback.Invoke(callbackState, False)))
            End If
        End If
    End Sub

    Public Sub ShowCurrentForm()
        Dim executingTask As TaskHeader
        SyncLock Me.queue
            executingTask = Me.executingTask
        End SyncLock
        If (executingTask IsNot Nothing) Then
            ' A task without a window but with a dispatcher is shown by passing the current state
            ' to the dispatcher; otherwise its window is made visible and restored to normal size.
            If (executingTask.OwnerForm Is Nothing AndAlso executingTask.Dispatcher IsNot Nothing) Then
                executingTask.Dispatcher.Invoke(Me.GetCurrentState())
                Return
            End If
            If (executingTask.OwnerForm IsNot Nothing) Then
                executingTask.OwnerForm.Visible = True
                executingTask.OwnerForm.WindowState = FormWindowState.Normal
            End If
        End If
    End Sub

    Private Sub BeginExecuteThreads(ByVal executeThreadCount As Integer)
        Dim executeThreadIndex As Integer
        Dim thread As Threading.Thread
        executeThreadIndex = 0
        While (executeThreadIndex <= (Me.executingThreads.Length - 1))
            thread = Me.executingThreads(executeThreadIndex)
            ' Only empty or finished slots get a new thread, up to executeThreadCount; e.g. slots
            ' [alive, empty, empty] with a request for 2 start threads in slots 1 and 2, and
            ' entries beyond the free slots wait for running workers.
            If (thread Is Nothing OrElse Not thread.IsAlive) Then
                thread = New Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf Me.RunWorker)) With {
                    .IsBackground = True,
                    .Priority = Me.threadPriority
                }
                Me.executingThreads(executeThreadIndex) = thread
                ' The slot index is passed so the worker can clear its own slot when it exits.
                thread.Start(executeThreadIndex)
                executeThreadCount -= 1
                If (executeThreadCount = 0) Then
                    Return
                End If
            End If
            executeThreadIndex += 1
        End While
    End Sub

    Private Sub RunWorker(ByVal threadIndexObj As Object)
        Dim currentHeader As TaskHeader = Nothing
        Dim endSucceeded As Boolean = False
        Dim isQueueExecutionStarted As Boolean
        Dim executingQueuedTask As TaskItem
        Dim queuedEndConfirmation As TaskEnd
        Dim queuedTask As Object
        Dim activeQueueSize As Integer
        Dim threadIndex As Integer = CInt(threadIndexObj)
        executingQueuedTask = Nothing
        queuedEndConfirmation = Nothing
        isQueueExecutionStarted = False
        ' Each pass takes one entry under the lock and acts on it outside the lock. Trace with
        ' trackProgress and [Header, Item, End]: pass 1 sets the task and raises TaskCompleted(id,
        ' True), pass 2 runs the item, pass 3 sees size 1, raises TaskCompleted(id, False) and
        ' calls back, pass 4 finds the list empty and exits without a second event.
        While True
            Try
                SyncLock Me.queue
                    ' Get next task from queue and decide what to do with it
                    activeQueueSize = Me.queue.Count
                    If (Me.trackProgress) Then
                        ' With trackProgress the busy indicator follows whether entries remain,
                        ' updated on each pass.
                        StatusReporter.SetBusy(activeQueueSize > 0)
                    End If
                    If (activeQueueSize = 0) Then
                        If (isQueueExecutionStarted) Then
                            isQueueExecutionStarted = False
                            ' Without trackProgress there are no markers, so the end event comes
                            ' from here; e.g. [Item] gives TaskCompleted(0, True) and then
                            ' TaskCompleted(0, False).
                            RaiseEvent TaskCompleted(Me.executingTaskId, False)
                        End If
                        ' Cleared under the lock before the thread returns; the thread stays alive
                        ' until then, and BeginExecuteThreads would otherwise skip the slot and
                        ' start no replacement for entries added meanwhile.
                        Me.executingThreads(threadIndex) = Nothing
                        Me.executingTaskId = 0
                        Me.executingTask = Nothing
                        Exit While
                    End If
                    queuedTask = Me.queue.Item(0)
                    executingQueuedTask = TryCast(queuedTask, TaskItem)
                    If (executingQueuedTask Is Nothing) Then
                        queuedEndConfirmation = TryCast(queuedTask, TaskEnd)
                        If (queuedEndConfirmation Is Nothing) Then
                            currentHeader = CType(queuedTask, TaskHeader)
                            Me.executingTask = currentHeader
                            Me.executingTaskId = currentHeader.TaskId
                            ' Failures are counted afresh for each tracked task.
                            Me.FailureCount = 0
                        Else
                            currentHeader = Me.executingTask
                            ' Success is decided under the lock from the failures counted since
                            ' the current header.
                            endSucceeded = (Me.FailureCount = 0)
                        End If
                    End If
                    Me.queue.RemoveAt(0)
                    If (Not isQueueExecutionStarted) Then
                        isQueueExecutionStarted = True
                        ' Raised once per run of this worker, on the worker thread with the queue
                        ' lock held; when a header came first, the id is that header's task.
                        RaiseEvent TaskCompleted(Me.executingTaskId, isQueueExecutionStarted)
                    End If
                End SyncLock
                ' Execute task
                If (executingQueuedTask IsNot Nothing) Then
                    ' Work runs outside the lock; a False result counts as a failure, incremented
                    ' atomically because several workers may report at once.
                    If (Not executingQueuedTask.Work.Invoke(executingQueuedTask.State)) Then
                        Threading.Interlocked.Increment(Me.FailureCount)
                    End If
                ElseIf (queuedEndConfirmation IsNot Nothing) Then
                    ' A size of 1 means the end marker was the last entry, so the run ends here,
                    ' and resetting the flag stops the empty-list pass from raising the event
                    ' again.
                    If (activeQueueSize = 1) Then
                        If (isQueueExecutionStarted) Then
                            isQueueExecutionStarted = False
                            RaiseEvent TaskCompleted(Me.executingTaskId, isQueueExecutionStarted)
                        End If
                    End If
                    Me.executingTaskId = 0
                    ' Copied into locals declared inside the loop so the lambda captures this
                    ' pass's values rather than variables the next pass reassigns.
                    Dim endHeader As TaskHeader = currentHeader
                    Dim succeeded As Boolean = endSucceeded
                    If (endHeader IsNot Nothing AndAlso endHeader.Callback IsNot Nothing) Then
                        Try
                            ' The callback is marshalled to the UI thread; any exception from this
                            ' call is swallowed so the worker loop continues.
                            Program.InvokeOnUi(New MethodInvoker(Sub() endHeader.Callback.Invoke(endHeader.State, succeeded)))
                        Catch
                        End Try
                    End If
                End If
            Catch exception1 As Threading.ThreadAbortException
                ' ResetAbort cancels the abort, so the worker keeps looping: after AbortAll it
                ' finds the list empty and exits, and after AbortTask it carries on with the
                ' remaining entries.
                Threading.Thread.ResetAbort()
                Threading.Interlocked.Increment(Me.FailureCount)
                If (Me.trackProgress) Then
                    BackgroundRunner.SetStatus("")
                End If
            Catch exception As System.Exception
                ' Other exceptions from work are logged and counted as failures, and the worker
                ' continues with the next entry.
                ErrorLog.WriteExceptionToLog(exception)
                Threading.Interlocked.Increment(Me.FailureCount)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Marker that opens a tracked task; RunWorker makes it executingTask, and its callback later
    ''' receives State and the success flag.
    ''' </summary>
    Private NotInheritable Class TaskHeader
        Public ReadOnly TaskId As Integer
        Public ReadOnly OwnerForm As Form
        Public ReadOnly Dispatcher As ObjectHandler
        Public ReadOnly Callback As BoolChangedHandler
        Public ReadOnly State As Object
        Public ReadOnly Invoker As MethodInvoker
        Public ReadOnly Cancelable As Boolean

        Public Sub New(ByVal id As Integer, ByVal form As Form, Optional ByVal formDispatcher As ObjectHandler = Nothing, Optional ByVal completedCallback As BoolChangedHandler = Nothing, Optional ByVal callbackState As Object = Nothing, Optional ByVal abortInvoker As MethodInvoker = Nothing, Optional ByVal canCancel As Boolean = False)
            TaskId = id
            OwnerForm = form
            Dispatcher = formDispatcher
            Callback = completedCallback
            State = callbackState
            Invoker = abortInvoker
            Cancelable = canCancel
        End Sub
    End Class

    ''' <summary>
    ''' Closing marker; when it is dequeued, FailureCount decides the success value passed to the
    ''' header's callback.
    ''' </summary>
    Private NotInheritable Class TaskEnd
        Public ReadOnly TaskId As Integer

        Public Sub New(ByVal id As Integer)
            TaskId = id
        End Sub
    End Class

    ''' <summary>
    ''' One work unit; Work receives State, and a False result counts as a failure.
    ''' </summary>
    Private NotInheritable Class TaskItem
        Public ReadOnly TaskId As Integer
        Public ReadOnly Work As FilterHandler
        Public ReadOnly State As Object

        Public Sub New(ByVal id As Integer, ByVal handler As FilterHandler, ByVal data As Object)
            TaskId = id
            Work = handler
            State = data
        End Sub
    End Class

    ''' <summary>
    ''' Receives True when a worker begins taking entries and False when that run ends; the id is
    ''' the current tracked task id, or 0 when there is none.
    ''' </summary>
    Public Delegate Sub TaskCompletedHandler(ByVal executingTaskId As Integer, ByVal isQueueExecutionStarted As Boolean)
End Class
