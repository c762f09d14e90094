''' <summary>
''' Sorts playlist entries by amgl ticks, largest first, and breaks ties by ordinal FilePath; e.g. x
''' at 200 ticks and y at 100 gives -1, so x comes first.
''' </summary>
Friend NotInheritable Class RecordComparer
    Inherits Comparer(Of PlaylistEntry)

    Public Sub New()
    End Sub

    Public Overrides Function Compare(x As PlaylistEntry, y As PlaylistEntry) As Integer
        If x Is y Then
            Return 0
        End If

        Dim num As Long = y.amgl.Ticks - x.amgl.Ticks

        If num < 0 Then
            Return -1
        End If

        If num > 0 Then
            Return 1
        End If

        Return String.Compare(x.FilePath, y.FilePath, StringComparison.Ordinal)
    End Function
End Class
