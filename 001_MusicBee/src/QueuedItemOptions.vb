''' <summary>
''' Says which control class an item goes to and how it is queued. Item is fixed by the constructor,
''' and any flag a constructor does not take stays False.
''' </summary>
Friend Structure QueuedItemOptions
    Public ReadOnly Item As ControlClassId
    Public IncludeHidden As Boolean
    Public Enqueue As Boolean
    Public PlayNext As Boolean

    Public Sub New(ByVal kind As ControlClassId)
        Item = kind
    End Sub

    Public Sub New(ByVal kind As ControlClassId, ByVal enqueueItem As Boolean)
        Item = kind
        Enqueue = enqueueItem
    End Sub

    Public Sub New(ByVal kind As ControlClassId, ByVal includeHiddenItems As Boolean, ByVal enqueueItem As Boolean, ByVal playItemNext As Boolean)
        Item = kind
        IncludeHidden = includeHiddenItems
        Enqueue = enqueueItem
        PlayNext = playItemNext
    End Sub
End Structure
