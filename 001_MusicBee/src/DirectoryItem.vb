''' <summary>
''' Treats a folder path as a drive-style media source with no DriveInfo. The root path drops the
''' last character of path, so "D:\Music\" gives "D:\Music". Readiness is the result of
''' FileServices.FileServices.bgp.ypr on the folder.
''' </summary>
Friend NotInheritable Class DirectoryItem
    Inherits DriveMediaSource

    Public Sub New(ByVal path As String)
        MyBase.New(DirectCast(Nothing, System.IO.DriveInfo))
        _deviceId = path
        _rootPath = path.Substring(0, path.Length - 1)
        _targetFolder = New FolderPath(path)
        afps = False
    End Sub

    Public Overrides Function IsDeviceReady() As Boolean
        Return FileServices.FileServices.bgp.ypr(CType(_targetFolder, FilePath2))
    End Function

End Class
