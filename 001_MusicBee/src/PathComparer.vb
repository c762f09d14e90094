' Compares FolderPath values by their Path. Equality and hashing ignore case ordinally, so
' "C:\Music" and "c:\music" match. Ordering is delegated to Win32.StrCmpLogicalW.
#Region "Path Comparer"
Friend NotInheritable Class PathComparer
    Implements IEqualityComparer(Of FolderPath), IComparer(Of FolderPath)

    ''' <summary>
    ''' A shared instance, so callers need not allocate a comparer.
    ''' </summary>
    Public Shared ReadOnly Instance As New PathComparer

    Public Sub New()
    End Sub

    Private Overloads Function Equals(ByVal x As FolderPath, ByVal y As FolderPath) As Boolean Implements IEqualityComparer(Of FolderPath).Equals
        Return String.Compare(x.Path, y.Path, StringComparison.OrdinalIgnoreCase) = 0
    End Function

    Private Overloads Function GetHashCode(ByVal obj As FolderPath) As Integer Implements IEqualityComparer(Of FolderPath).GetHashCode
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(obj.Path)
    End Function

    Private Function Compare(ByVal x As FolderPath, ByVal y As FolderPath) As Integer Implements IComparer(Of FolderPath).Compare
        Return Win32.StrCmpLogicalW(x.Path, y.Path)
    End Function
End Class
#End Region
