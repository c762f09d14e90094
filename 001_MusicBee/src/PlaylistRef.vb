''' <summary>
''' Holds a playlist's flags, tags, items and file name. ResolvePlaylist returns CurrentPlaylist
''' when it is set and has a reserved name; otherwise it builds a path from AppState.hrf and
''' FileName.
''' </summary>
Friend NotInheritable Class PlaylistRef
    Public IsActive As Boolean = True
    Public IsModified As Boolean
    Public IsLoaded As Boolean
    Public SourceFolder As FolderPath
    Public CurrentPlaylist As FolderPath
    Public Tags As TagValue()
    Public Items As List(Of ItemBox)
    Public FileName As String
    Public Sub New()
    End Sub
    Public Sub New(s As String)
        FileName = s
    End Sub
    Public Function ResolvePlaylist() As FolderPath
        If Not CurrentPlaylist.IsEmpty() AndAlso CurrentPlaylist.IsReservedName() Then Return CurrentPlaylist
        Return FolderPath.acpw(AppState.hrf, FileName)
    End Function
End Class
