''' <summary>
''' Pools Win32.SynchronisedGdiBitmap objects of one size across a free list and an in-use list, and
''' every list change is locked on _inUse. Acquire reuses a Ready free bitmap or creates one at the
''' current size. Release and ReleaseAll return bitmaps to the free list without disposing them.
''' SetBitmapSize disposes the whole pool, both free and in use, before it stores a different size.
''' </summary>
Friend NotInheritable Class BitmapPool
    Private _size As Size
    Private ReadOnly _inUse As New List(Of Win32.SynchronisedGdiBitmap)()
    Private ReadOnly _free As New List(Of Win32.SynchronisedGdiBitmap)()

    Public Sub DisposeAll()
        SyncLock _inUse
            Dim i, j As Integer
            For i = 0 To _free.Count - 1
                _free(i).Dispose()
            Next
            _free.Clear()
            For j = 0 To _inUse.Count - 1
                _inUse(j).Dispose()
            Next
            _inUse.Clear()
        End SyncLock
    End Sub

    Public Function GetBitmapSize() As Size
        Return _size
    End Function

    Public Sub SetBitmapSize(ByVal value As Size)
        ' An unchanged size returns early and keeps the pooled bitmaps.
        If value <> _size Then
            DisposeAll()
            _size = value
        End If
    End Sub

    Public Sub ReleaseAll()
        SyncLock _inUse
            _free.AddRange(_inUse)
            _inUse.Clear()
        End SyncLock
    End Sub

    Public Function Acquire() As Win32.SynchronisedGdiBitmap
        SyncLock _inUse
            Dim item As Win32.SynchronisedGdiBitmap
            ' Scanning from the end lets RemoveAt run without shifting unscanned items. Only items
            ' that are Ready are reused.
            For i As Integer = _free.Count - 1 To 0 Step -1
                item = _free(i)
                If item.Ready Then
                    _free.RemoveAt(i)
                    _inUse.Add(item)
                    Return item
                End If
            Next
            item = New Win32.SynchronisedGdiBitmap(_size)
            _inUse.Add(item)
            Return item
        End SyncLock
    End Function

    Public Sub Release(ByVal item As Win32.SynchronisedGdiBitmap)
        SyncLock _inUse
            _inUse.Remove(item)
            _free.Add(item)
        End SyncLock
    End Sub
End Class
