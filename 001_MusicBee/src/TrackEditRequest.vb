''' <summary>
''' Describes a transfer or sync job over either a list of tracks or a folder, together with its
''' action, navigation handler and caller state. The track-list constructors copy the list and take
''' either a job handle with a chosen mode or a device with a fixed mode. The folder constructor
''' stores only the folder. _changes, _changedIds, _isDirty and _index start empty, False or zero.
''' </summary>
Friend Class TrackEditRequest
    Public _source As FolderPath
    Public ReadOnly _tracks As MediaFile()
    Public ReadOnly _changes As New List(Of ConvertJob)
    Public ReadOnly _changedIds As New HashSet(Of Integer)
    Public ReadOnly _fileSource As SyncDevice
    Public ReadOnly _jobHandle As MediaNode2
    Public ReadOnly _context As SyncAction
    Public _isDirty As Boolean
    ''' <summary>
    ''' Only the folder constructor keeps this default; the other two overwrite it.
    ''' </summary>
    Public ReadOnly _mode As TransferMode = CType(0, TransferMode)
    Public _index As Integer
    Public ReadOnly _provider As NavigationHandler
    Public _state As Object

    Public Sub New(tracks As IList(Of MediaFile), jobHandle As MediaNode2, context As SyncAction, mode As TransferMode, provider As NavigationHandler, state As Object)
        ' Copies into a new array so later changes to the caller's list do not reach this request.
        ' A null list leaves _tracks Nothing, and an empty list gives a zero-length array.
        If tracks IsNot Nothing Then
            _tracks = New MediaFile(tracks.Count - 1) {}
            For index As Integer = 0 To tracks.Count - 1
                _tracks(index) = tracks(index)
            Next
        End If
        _fileSource = Nothing
        _jobHandle = jobHandle
        _context = context
        _mode = mode
        _provider = provider
        _state = state
    End Sub

    Public Sub New(tracks As IList(Of MediaFile), fileSource As SyncDevice, context As SyncAction, provider As NavigationHandler, state As Object)
        If tracks IsNot Nothing Then
            _tracks = New MediaFile(tracks.Count - 1) {}
            For index As Integer = 0 To tracks.Count - 1
                _tracks(index) = tracks(index)
            Next
        End If
        _fileSource = fileSource
        _context = context
        ' The device-based request always uses this fixed mode.
        _mode = CType(2, TransferMode)
        _provider = provider
        _state = state
    End Sub

    ''' <summary>
    ''' Leaves _tracks Nothing and _mode at its default.
    ''' </summary>
    Public Sub New(source As FolderPath, jobHandle As MediaNode2, context As SyncAction, provider As NavigationHandler, state As Object)
        _source = source
        _jobHandle = jobHandle
        _context = context
        _provider = provider
        _state = state
    End Sub
End Class
