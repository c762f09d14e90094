' Caches bitmaps as files in a folder built from AppState.hrf and the album name. Each file is
' named after a sanitized lookup key, with "Unknown" used for an empty key. The folder listing is
' read once, under _filenamesLock, into a set compared by PathComparer2. SaveImage adds each path
' it writes to that set, so GetImage finds new images without scanning the folder again. GetImage
' tries the configured extension first and then the other one of .png and .jpg.
Imports System.Drawing.Imaging
Imports System.IO

Friend NotInheritable Class ImageCache

    Private ReadOnly _directory As FolderPath
    Private ReadOnly _imageFormat As ImageFormat
    Private ReadOnly _imageFormatExtension As String
    Private _fileNames As HashSet(Of FilePath2)
    Private ReadOnly _filenamesLock As New Object

    Public Sub New(album As String, imageFormat As ImageFormat)
        _directory = FolderPath.acpw(AppState.hrf, album)
        _imageFormat = imageFormat
        ' Any format other than Png gets the ".jpg" extension, but the bytes are still encoded
        ' with _imageFormat.
        _imageFormatExtension = If(imageFormat Is ImageFormat.Png, ".png", ".jpg")
    End Sub

    ''' <summary>
    ''' Callers must hold _filenamesLock. The folder is listed only the first time, so files that
    ''' other code adds later are not seen.
    ''' </summary>
    Private Sub LoadFileNames()
        If _fileNames Is Nothing Then
            _fileNames = New HashSet(Of FilePath2)(FileServices.FileServices.FileSearch.yrh(_directory, "*.*", FileServices.SearchOption.None, False), PathComparer2.Instance)
        End If
    End Sub

    Public Function GetImage(lookup As String) As Bitmap
        ' For example, a Nothing or empty lookup with a Jpeg format resolves to "Unknown.jpg".
        Dim path As FilePath2 = TempFiles.ResolveFile(_directory, If(String.IsNullOrEmpty(lookup), "Unknown", TempFiles.SanitizeFileName(lookup)) + _imageFormatExtension)
        Dim exists As Boolean

        SyncLock _filenamesLock
            LoadFileNames()
            exists = _fileNames.Contains(path)

            If Not exists Then
                'Check if the file exists in the other format
                path.SetExtension(If(_imageFormatExtension = ".jpg", ".png", ".jpg"))
                exists = _fileNames.Contains(path)
            End If
        End SyncLock

        If Not exists Then Return Nothing

        Return ImageLoader.ezm(path)
    End Function

    Public Sub SaveImage(value As String, value2 As Bitmap)

        Dim path As FilePath2 = TempFiles.ResolveFile(_directory, If(String.IsNullOrEmpty(value), "Unknown", TempFiles.SanitizeFileName(value)) + _imageFormatExtension)

        ' FileMode.Create overwrites an existing image with the same name.
        Using fs As FileStream = FileServices.FileServices.FileService.yqk(path, FileMode.Create, FileAccess.Write, FileShare.None, 65536, False)
            value2.Save(fs, _imageFormat)
        End Using

        SyncLock _filenamesLock
            LoadFileNames()
            _fileNames.Add(path)
        End SyncLock
    End Sub

End Class
