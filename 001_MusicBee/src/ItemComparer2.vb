''' <summary>
''' Orders SmartPlaylist2 items by display name, compared with Win32.StrCmpLogicalW.
''' </summary>
Friend NotInheritable Class ItemComparer2
    Inherits Comparer(Of SmartPlaylist2)

    Public Overrides Function Compare(ByVal x As SmartPlaylist2, ByVal y As SmartPlaylist2) As Integer
        Return Win32.StrCmpLogicalW(x.GetDisplayName(), y.GetDisplayName())
    End Function
End Class
