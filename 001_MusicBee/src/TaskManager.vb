''' <summary>
''' Tracks background jobs that all run on one shared ThreadQueue, which starts with a single
''' thread, and reports how each job ends. A caller creates a TaskThread with a completion handler
''' and an expected item count, then enqueues work. Each worker logs a new item and later its final
''' status. Once every expected item has a final status, the task leaves the shared activeTasks list
''' and its handler runs through MusicBeeApplication.Invoke. ActiveTask follows the task that most
''' recently logged its first item and is cleared when no tasks remain, while the Abort paths cancel
''' queued and running work by ClientId.
''' </summary>
Friend Class TaskManager

    Public Delegate Sub ActiveTaskChangedEventHandler(ByVal task As TaskThread)
    ''' <summary>
    ''' Raised synchronously on whichever thread assigns ActiveTask, and only when the reference
    ''' actually changes.
    ''' </summary>
    Public Shared Event ActiveTaskChanged As ActiveTaskChangedEventHandler

    ''' <summary>
    ''' Tasks that have enqueued work and have not yet been removed; every read and change happens
    ''' under SyncLock on the list itself.
    ''' </summary>
    Private Shared activeTasks As New List(Of TaskThread)

    ''' <summary>
    ''' One queue shared by every TaskThread; with capacity 1, items from all tasks run one at a
    ''' time unless Capacity is raised.
    ''' </summary>
    Private Shared threadPool As New ThreadQueue(1, Threading.ThreadPriority.Normal)
    ''' <summary>
    ''' Forwarded to the queue, which also applies a change at once to its live threads.
    ''' </summary>
    Public Shared Property Priority() As Threading.ThreadPriority
        Get
            Return threadPool.Priority
        End Get
        Set(ByVal value As Threading.ThreadPriority)
            threadPool.Priority = value
        End Set
    End Property

    ''' <summary>
    ''' A new value only matters on later Enqueue calls, where the queue decides whether to add a
    ''' slot and trims surplus dead ones.
    ''' </summary>
    Public Shared Property Capacity() As Integer
        Get
            Return threadPool.Capacity
        End Get
        Set(ByVal value As Integer)
            threadPool.Capacity = value
        End Set
    End Property

    Private Shared activeTaskProperty As TaskThread
    Public Shared Property ActiveTask() As TaskThread
        Get
            Return TaskManager.activeTaskProperty
        End Get
        Set(ByVal value As TaskThread)
            ' Assigning the same task again raises nothing, so the repeated clears made by
            ' RemoveTask and Close stay silent.
            If value IsNot TaskManager.activeTaskProperty Then
                TaskManager.activeTaskProperty = value
                RaiseEvent ActiveTaskChanged(TaskManager.activeTaskProperty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The argument every queued thread start receives, so the worker code can reach its TaskThread
    ''' to log items and statuses.
    ''' </summary>
    Public Class TaskParameters

        Public ReadOnly Task As TaskThread
        Public ReadOnly Parameters As Object
        Public Sub New(ByVal task As TaskThread, ByVal parameters As Object)
            Me.Task = task
            Me.Parameters = parameters
        End Sub
        ''' <summary>
        ''' Leaves Task as Nothing.
        ''' </summary>
        Public Sub New(ByVal parameters As Object)
            Me.Parameters = parameters
        End Sub
    End Class

    ''' <summary>
    ''' One logical job: a ClientId that marks all its items in the ThreadQueue, a log of per-item
    ''' statuses, and a completion handler that runs once totalTaskItems items have a final status.
    ''' </summary>
    Public Class TaskThread

        Public Owner As System.Windows.Forms.Form
        Public ClientId As Integer

        Public Parameters As Object

        Public OwnerCreateHandler As TaskOwnerCreateHandler
        ''' <summary>
        ''' When set, either handler replaces the queue abort in AbortWithRetry, and AbortHandler
        ''' wins if both are set.
        ''' </summary>
        Public AbortHandler As System.Windows.Forms.MethodInvoker = Nothing
        Public AbortAndCloseHandler As System.Windows.Forms.MethodInvoker = Nothing

        ''' <summary>
        ''' Overwritten with Completed or Aborted by InvokeCompletionHandler just before the handler
        ''' is called.
        ''' </summary>
        Public Status As TaskItemStatus = TaskItemStatus.Started

        Public Results As Object

        ''' <summary>
        ''' Shared counter, so the first TaskThread gets ClientId 1 and each later one the next
        ''' integer.
        ''' </summary>
        Private Shared nextClientId As Integer = 0

        Public Sub New(ByVal owner As Form, ByVal completionHandler As TaskCompletionHandler, ByVal totalTaskItems As Integer)
            Me.Owner = owner
            TaskThread.nextClientId += 1
            Me.ClientId = TaskThread.nextClientId
            Me.completionHandler = completionHandler
            Me.totalTaskItems = totalTaskItems
        End Sub

        ''' <summary>
        ''' True only until the first Enqueue call.
        ''' </summary>
        Private firstQueuedTask As Boolean = True

        ''' <summary>
        ''' The first call registers the task in activeTasks and asks the queue to start a new
        ''' group, so this task's first item waits until items from the previous group have
        ''' finished. Later items join the following group and run as soon as a slot is free.
        ''' </summary>
        Public Sub Enqueue(ByVal start As Threading.ParameterizedThreadStart, ByVal parameter As Object)

            If Me.firstQueuedTask Then
                SyncLock TaskManager.activeTasks
                    TaskManager.activeTasks.Add(Me)
                End SyncLock
            End If
            TaskManager.threadPool.Enqueue(start, New TaskParameters(Me, parameter), Me.ClientId, Me.firstQueuedTask)
            Me.firstQueuedTask = False
        End Sub

        ''' <summary>
        ''' False while any of this task's items is still queued; otherwise waits up to timeout ms
        ''' on the slot running it.
        ''' </summary>
        Public Function Join(ByVal timeout As Integer) As Boolean
            Return TaskManager.threadPool.Join(Me.ClientId, timeout)
        End Function

        Public Function IsAlive() As Boolean
            Return TaskManager.threadPool.IsAlive(Me.ClientId)
        End Function

        ''' <summary>
        ''' Removes the task, then drops the form and handler references. A second call is harmless
        ''' because RemoveTask then finds nothing and ActiveTask is already Nothing.
        ''' </summary>
        Private Sub Close()
            RemoveTask()
            OwnerCreateHandler = Nothing
            Owner = Nothing
        End Sub
        ''' <summary>
        ''' Removes at most one entry with this ClientId, searching from the end, and decides under
        ''' the lock whether the list is now empty. ActiveTask is cleared after the lock is
        ''' released, so ActiveTaskChanged handlers never run while it is held.
        ''' </summary>
        Private Sub RemoveTask()
            Dim noneLeft As Boolean
            SyncLock TaskManager.activeTasks
                For i As Integer = TaskManager.activeTasks.Count - 1 To 0 Step -1
                    If TaskManager.activeTasks(i).ClientId = ClientId Then
                        TaskManager.activeTasks.RemoveAt(i)
                        Exit For
                    End If
                Next
                noneLeft = (TaskManager.activeTasks.Count = 0)
            End SyncLock
            If noneLeft Then
                TaskManager.ActiveTask = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Aborts, possibly showing wait and error dialogs, then always closes the task.
        ''' </summary>
        Public Sub AbortWithDialog()
            Me.AbortWithRetry()
            Me.Close()
        End Sub
        ''' <summary>
        ''' A custom abort handler, if present, replaces the queue abort entirely, so no retry or
        ''' dialog happens; any exception during the retry loop is swallowed.
        ''' </summary>
        Private Sub AbortWithRetry()
            MusicBeeMain.SetStatusActivityText("")
            If AbortHandler IsNot Nothing Then
                AbortHandler()
            ElseIf AbortAndCloseHandler IsNot Nothing Then
                AbortAndCloseHandler()
            Else
                Dim waitDialog As Controls.ConfirmationDialog = Nothing
                Try
                    ' 20 attempts × 500 ms = 10,000 ms, the ten seconds the wait message states.
                    ' An early Exit Sub still runs Finally, so any dialog already shown is
                    ' disposed.
                    For i As Integer = 1 To 20
                        If TaskManager.threadPool.Abort(ClientId, 500) Then
                            Exit Sub ' Return if succeeded
                        Else

                            ' Show modeless dialog after first abort timeout
                            If waitDialog Is Nothing Then waitDialog = Controls.ConfirmationDialog.ShowNoButtonMessage(Localisation.GetTranslation("Main.msg.AbpPw(s", "Aborting background processes, Please wait (10 seconds)..."))
                        End If
                    Next
                    ' After the whole timeout period
                    waitDialog.Dispose()
                    ' Cleared so Finally doesn't dispose the dialog a second time.
                    waitDialog = Nothing
                    ' Reached only after all 20 attempts timed out; the wait dialog is disposed
                    ' first so the error is shown on its own.
                    Controls.ConfirmationDialog.ShowError(ThreadQueue.AbortFailedMessage)
                Catch
                Finally
                    If waitDialog IsNot Nothing Then waitDialog.Dispose()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Timeout -1 makes the queue wait with no limit until the running item acknowledges the
        ''' abort or its thread ends; only then is the task closed.
        ''' </summary>
        Public Sub Abort()
            MusicBeeMain.SetStatusActivityText("")
            TaskManager.threadPool.Abort(ClientId, -1)
            Me.Close()
        End Sub

        ''' <summary>
        ''' Shows message while this task's queued and running items are aborted, waiting at most
        ''' timeout ms; the task stays in activeTasks.
        ''' </summary>
        Public Sub Abort(ByVal timeout As Integer, ByVal message As String)
            MusicBeeMain.SetStatusActivityText(message)
            TaskManager.threadPool.Abort(ClientId, timeout) 'Dont close as the caller will need to reenqueue the task
        End Sub

        ''' <summary>
        ''' The completion handler runs here even with unfinished items. It reports False unless at
        ''' least totalTaskItems entries were logged and all of the first totalTaskItems are
        ''' Completed.
        ''' </summary>
        Public Sub Abort(ByVal invokeCompletionHandling As Boolean)
            Me.AbortWithRetry()
            If invokeCompletionHandling AndAlso Me.completionHandler IsNot Nothing Then MusicBeeApplication.Invoke(New MethodInvoker(AddressOf Me.InvokeCompletionHandler))
            Me.Close()
        End Sub

        Public Sub SetStatusMessage(ByVal message As String)
            ' Nothing passes through unchanged; any other text gets an ellipsis, so Scanning shows
            ' as Scanning...
            MusicBeeMain.SetStatusActivityText(If(message Is Nothing, Nothing, message + "..."))
        End Sub
        Public Sub SetStatusMessage(ByVal message As String, ByVal appendEllipsis As Boolean)
            ' The ellipsis is added only when requested and only to a non-Nothing message.
            MusicBeeMain.SetStatusActivityText(If(appendEllipsis AndAlso message IsNot Nothing, message + "...", message))
        End Sub

        ''' <summary>
        ''' Set once in the constructor; totalTaskItems is how many logged items must reach a final
        ''' status before the task counts as complete.
        ''' </summary>
        Private ReadOnly completionHandler As TaskCompletionHandler
        Private ReadOnly totalTaskItems As Integer

        ''' <summary>
        ''' One status per logged item, indexed by the value LogNewTaskItem returns; it is also the
        ''' lock for item logging.
        ''' </summary>
        Private ReadOnly log As New List(Of TaskItemStatus)
        ''' <summary>
        ''' The first logged item makes this task the ActiveTask. The return value is the new
        ''' entry's index, e.g. 0 and then 1 for two calls, which the worker later passes to
        ''' LogTaskStatus or LogTaskException.
        ''' </summary>
        Public Function LogNewTaskItem(ByVal message As String) As Integer  ' Returns index
            SyncLock Me.log
                If log.Count = 0 Then TaskManager.ActiveTask = Me
                If message IsNot Nothing Then
                    Try
                        ' Avoid exception running under LLW (repeating window loop)
                        MusicBeeMain.SetStatusActivityText(message + "...")
                    Catch
                    End Try
                End If
                log.Add(TaskItemStatus.Started)
                Return log.Count - 1
            End SyncLock
        End Function
        ''' <summary>
        ''' Records an item's final status. If that completes the task, the activity text may be
        ''' cleared, then the task is removed, its handler invoked and the task closed. The check
        ''' runs under the same lock as the write, so when the last two items finish together, only
        ''' the one written second sees the task complete.
        ''' </summary>
        Public Sub LogTaskStatus(ByVal index As Integer, ByVal status As TaskItemStatus, Optional ByVal resetStatusBar As Boolean = True)
            Dim completed As Boolean
            SyncLock Me.log
                log(index) = status
                completed = Me.IsCompleted
            End SyncLock
            If completed Then
                If resetStatusBar Then MusicBeeMain.SetStatusActivityText("")
                Me.RemoveTask()
                If Me.completionHandler IsNot Nothing Then MusicBeeApplication.Invoke(New MethodInvoker(AddressOf Me.InvokeCompletionHandler))
                Me.Close()
            End If
        End Sub
        ''' <summary>
        ''' Marks the item Failed and finishes the task exactly as LogTaskStatus does, except the
        ''' activity text is always cleared.
        ''' </summary>
        Public Sub LogTaskException(ByVal index As Integer, ByVal ex As Exception)
            Dim completed As Boolean
            SyncLock Me.log
                log(index) = TaskItemStatus.Failed
                completed = Me.IsCompleted
            End SyncLock
            If completed Then
                MusicBeeMain.SetStatusActivityText("")
                Me.RemoveTask()
                If Me.completionHandler IsNot Nothing Then MusicBeeApplication.Invoke(New MethodInvoker(AddressOf Me.InvokeCompletionHandler))
                Me.Close()
            End If
        End Sub

        ''' <summary>
        ''' Success needs at least totalTaskItems entries and each of the first totalTaskItems to be
        ''' Completed. With 3 items, [Completed, Failed, Completed] sets Aborted and passes False.
        ''' Exceptions from the handler are reported, not thrown.
        ''' </summary>
        Private Sub InvokeCompletionHandler()
            Try
                If Me.log.Count < Me.totalTaskItems Then
                    Me.Status = TaskItemStatus.Aborted
                    Me.completionHandler(Me, False)
                Else
                    For i As Integer = 0 To Me.totalTaskItems - 1
                        If Me.log(i) <> TaskItemStatus.Completed Then
                            Me.Status = TaskItemStatus.Aborted
                            Me.completionHandler(Me, False)
                            Exit Sub
                        End If
                    Next
                    Status = TaskItemStatus.Completed
                    Me.completionHandler(Me, True)
                End If
            Catch ex As Exception
                ErrorHandler.ReportError(ex, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Relies on enum order: NotStarted and Started are unfinished, while Failed, Aborted and
        ''' Completed all count as done. With totalTaskItems 2, [Completed, Started] gives False and
        ''' [Failed, Completed] gives True; entries past totalTaskItems are ignored.
        ''' </summary>
        Public Function IsCompleted() As Boolean
            If Me.log.Count < Me.totalTaskItems Then Return False
            For i As Integer = 0 To Me.totalTaskItems - 1
                If Me.log(i) <= TaskItemStatus.Started Then Return False
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Order matters, because IsCompleted treats every value after Started as a final status.
    ''' </summary>
    Friend Enum TaskItemStatus
        NotStarted
        Started
        Failed
        Aborted
        Completed
    End Enum

    ' Static Functions

    Public Shared Function CreateTaskThread(ByVal owner As Form, ByVal completionHandler As TaskCompletionHandler) As TaskThread
        ' One expected item, so the first final status logged completes the task.
        Return New TaskThread(owner, completionHandler, 1)
    End Function
    Public Shared Function CreateTaskThread(ByVal owner As Form, ByVal completionHandler As TaskCompletionHandler, ByVal totalTaskItems As Integer) As TaskThread
        Return New TaskThread(owner, completionHandler, totalTaskItems)
    End Function

    Public Shared Sub Abort()
        ' Works on a copy because each Abort closes its task and removes it from activeTasks.
        Dim tasks As TaskThread()
        SyncLock activeTasks
            tasks = activeTasks.ToArray()
        End SyncLock
        ' Newest task first; each Abort waits with no time limit for its running item.
        For i As Integer = tasks.Length - 1 To 0 Step -1
            tasks(i).Abort()
        Next

    End Sub
    Public Shared Sub SetStatusMessage(ByVal message As String)
        ' No ellipsis is added, unlike TaskThread.SetStatusMessage.
        MusicBeeMain.SetStatusActivityText(message)
    End Sub

End Class
