''' <summary>
''' Compares and hashes FilePath2 values by their raw strings, using ordinal, case-insensitive rules
''' for equality, hashing and ordering alike. Paths that differ only in letter case are equal, hash
''' the same and compare as 0.
''' </summary>
Friend NotInheritable Class PathComparer2
    Implements IEqualityComparer(Of FilePath2), IComparer(Of FilePath2)

    ''' <summary>
    ''' The class has no fields, so one shared instance can serve every caller.
    ''' </summary>
    Public Shared ReadOnly Instance As PathComparer2 = New PathComparer2

    'IEqualityComparer Implementation
    Private Function PathEquals(ByVal x As FilePath2, ByVal y As FilePath2) As Boolean Implements IEqualityComparer(Of FilePath2).Equals
        Return (String.Compare(x.GetRaw(), y.GetRaw(), StringComparison.OrdinalIgnoreCase) = 0)
    End Function
    Private Function PathHashCode(ByVal obj As FilePath2) As Integer Implements IEqualityComparer(Of FilePath2).GetHashCode
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(obj.GetRaw())
    End Function

    'IComparer Implementation
    Private Function PathCompare(ByVal x As FilePath2, ByVal y As FilePath2) As Integer Implements IComparer(Of FilePath2).Compare
        Return String.Compare(x.GetRaw(), y.GetRaw(), StringComparison.OrdinalIgnoreCase)
    End Function

End Class
