' Pools same-size bitmaps for reuse: Allocate returns a Ready free bitmap or creates one at
' PictureSize, Release and Clear return bitmaps to the free list, and changing PictureSize
' disposes the whole pool. Every list change is made under a lock on allocatedList.
Option Strict On
Option Explicit On

Class ImageList
    Dim pictureSizeValue As Size
    ReadOnly allocatedList As List(Of Win32.SynchronisedGdiBitmap)
    ReadOnly freeList As List(Of Win32.SynchronisedGdiBitmap)
    Sub New()
        allocatedList = New List(Of Win32.SynchronisedGdiBitmap)()
        freeList = New List(Of Win32.SynchronisedGdiBitmap)()
    End Sub
    Sub Dispose()
        SyncLock allocatedList
            For i As Integer = 0 To freeList.Count - 1
                freeList(i).Dispose()
            Next
            freeList.Clear()
            For i As Integer = 0 To allocatedList.Count - 1
                allocatedList(i).Dispose()
            Next
            allocatedList.Clear()
        End SyncLock
    End Sub
    Property PictureSize() As Size
        Get
            Return pictureSizeValue
        End Get
        Set
            If Value = pictureSizeValue Then Return
            ' Disposing before the size changes leaves no bitmap of the old size in either list,
            ' while setting an equal size keeps the pool.
            Dispose()
            pictureSizeValue = Value
        End Set
    End Property
    Sub Clear()
        SyncLock allocatedList
            ' Handed-out bitmaps become reusable without being disposed.
            freeList.AddRange(allocatedList)
            allocatedList.Clear()
        End SyncLock
    End Sub
    Function Allocate() As Win32.SynchronisedGdiBitmap
        Dim picture As Win32.SynchronisedGdiBitmap
        SyncLock allocatedList
            ' Scanning backward keeps RemoveAt from shifting unvisited entries, and free bitmaps
            ' that are not yet Ready are skipped and stay free.
            For i As Integer = freeList.Count - 1 To 0 Step -1
                picture = freeList(i)
                If Not picture.Ready Then Continue For
                freeList.RemoveAt(i)
                allocatedList.Add(picture)
                Return picture
            Next
            ' Reached when no free bitmap is Ready.
            picture = New Win32.SynchronisedGdiBitmap(pictureSizeValue)
            allocatedList.Add(picture)
            Return picture
        End SyncLock
    End Function
    Sub Release(ByVal picture As Win32.SynchronisedGdiBitmap)
        SyncLock allocatedList
            allocatedList.Remove(picture)
            freeList.Add(picture)
        End SyncLock
    End Sub
End Class
