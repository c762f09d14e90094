''' <summary>
''' Represents a fixed, non-removable folder entry in the computer-files view, or the computer root
''' when its path is empty, in which case Mode is switched to Computer. Its children are one
''' MediaNode2 per folder in the supplied list, in list order. Tracks are gathered by asking
''' DeviceRegistry for the item owning each folder and concatenating that item's files in folder
''' order. GetTracks5 ignores its mode argument and always asks for top-directory files only. Rename
''' and Remove do nothing, while CanEdit and IsAvailable always return True.
''' </summary>
Friend NotInheritable Class MediaNode
    Inherits MediaNode2

    Private ReadOnly _icon As Bitmap
    Private ReadOnly _folders As List(Of FolderPath)

    Public Sub New(name As String, path As FilePath2, icon As Bitmap, folders As List(Of FolderPath))
        MyBase.New(New ViewKey(PlaylistKind.ComputerFiles, path), name, ItemFlags.Fixed, ItemType.Folder)
        If path.IsEmpty() Then
            Mode = ItemType.Computer
        End If
        _displayName = name
        _icon = icon
        _folders = folders
    End Sub

    Public Overrides Function ToString() As String
        Return _displayName
    End Function

    Public Overrides Function IsRemovable() As Boolean
        Return False
    End Function

    Public Overrides Function CanEdit() As Boolean
        Return True
    End Function

    Public Overrides Function GetIcon() As Bitmap
        Return _icon
    End Function

    Public Overrides Sub Rename(newName As String)
    End Sub

    Public Overrides Sub Remove()
    End Sub

    Public Overrides Function IsAvailable() As Boolean
        Return True
    End Function

    Public Overrides Function GetChildren() As List(Of MediaNode2)
        Dim children As New List(Of MediaNode2)
        For Each folder As FolderPath In _folders
            children.Add(New MediaNode2(folder))
        Next
        Return children
    End Function

    Public Overrides Function GetTracks5(Optional mode As TriState = TriState.UseDefault) As List(Of MediaFile)
        Return GetTracks4(FileServices.SearchOption.TopDirectoryOnly)
    End Function

    Public Overrides Function GetTracks4(scope As FileServices.SearchOption) As List(Of MediaFile)
        Dim tracks As New List(Of MediaFile)
        For Each folder As FolderPath In _folders
            tracks.AddRange(DeviceRegistry.GetItemForPath(folder).GetFiles(folder, MediaKind.None, scope))
        Next
        Return tracks
    End Function
End Class
