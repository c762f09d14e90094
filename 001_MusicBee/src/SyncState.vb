''' <summary>
''' Holds shared per-sync fields and a lock object. _activeHandle is stored as Object but read as a
''' Win32.SynchronisedBitmap, and ReleaseHandle disposes it when it is one, then clears the field
''' either way.
''' </summary>
Friend NotInheritable Class SyncState
    Public _retryCount As Integer
    Public _currentTrack As MediaFile
    Public _isCancelled As Boolean
    Public _isBusy As Boolean
    Public _activeHandle As Object
    Public _isDone As Boolean
    Public ReadOnly _syncLock As Object = New Object()

    Public Sub ReleaseHandle()
        Dim handle As Win32.SynchronisedBitmap = TryCast(Me._activeHandle, Win32.SynchronisedBitmap)
        If handle IsNot Nothing Then
            handle.Dispose()
        End If
        Me._activeHandle = Nothing
    End Sub

    Public Function GetHandle() As Win32.SynchronisedBitmap
        Return DirectCast(Me._activeHandle, Win32.SynchronisedBitmap)
    End Function

    Public Sub SetHandle(ByVal handle As Win32.SynchronisedBitmap)
        Me._activeHandle = handle
    End Sub
End Class
