''' <summary>
''' Each instance takes a distinct, increasing InstanceId from a shared counter raised through
''' Interlocked, so ids stay distinct across threads. The undo-group constructor keeps the index
''' returned by UndoHistory.PushUndoGroup, and the other constructors keep -1. TryAddUnique returns
''' False for temp files. Otherwise it records the path in a set compared by PathComparer2 and
''' returns True only if that path was already there.
''' </summary>
Friend NotInheritable Class TrackSelection
	Public ReadOnly InstanceId As Integer

	Public ReadOnly Source As ContextKind

	Public ReadOnly RootIndex As Integer

	Public Pairs As List(Of KeyValuePair(Of FilePath2, FilePath2)) = New List(Of KeyValuePair(Of FilePath2, FilePath2))()

	Public Selected As Dictionary(Of FilePath2, Boolean)

	Public Categories As HashSet(Of FolderPath)

	Private Shared _instanceCount As Integer

	Private ReadOnly _seenFiles As HashSet(Of FilePath2) = New HashSet(Of FilePath2)(17, PathComparer2.Instance)

	Public Sub New()
		InstanceId = Threading.Interlocked.Increment(_instanceCount)
		RootIndex = -1
	End Sub

	Public Sub New(ByVal undoGroupName As String)
		InstanceId = Threading.Interlocked.Increment(_instanceCount)
		RootIndex = UndoHistory.PushUndoGroup(undoGroupName)
	End Sub

	Public Sub New(ByVal kind As ContextKind)
		InstanceId = Threading.Interlocked.Increment(_instanceCount)
		RootIndex = -1
		Source = kind
	End Sub

	Public Function TryAddUnique(ByVal file As FilePath2) As Boolean
		Return If(TempFiles.IsTempFile(file), False, Not _seenFiles.Add(file))
	End Function
End Class
