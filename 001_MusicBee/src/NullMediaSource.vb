''' <summary>
''' SyncDevice with no storage of its own: it reports itself always ready, with zero free space, no
''' usable folders and no folder listings. Per-file work goes elsewhere: artwork from TagReader.ggl,
''' data from DownloadManager.FetchData, streams from RemoteFileStream, while DirectoryExists and
''' BeginItem share TrackLibrary.WebTrackCache. Listing methods return Nothing except ListFiles,
''' which returns an empty list, so callers must handle both.
''' </summary>
Friend NotInheritable Class NullMediaSource
    Inherits SyncDevice

    ''' <summary>
    ''' Fixed settings: _isCancelled starts True, every other flag False, _nameFilter Nothing,
    ''' _queuedWork 4096 and _pendingWork 0; no argument changes them.
    ''' </summary>
    Public Sub New()
        _connectionKind = FolderKind.sdes
        _deviceKind = DeviceKind.scjo
        _nameFilter = Nothing
        afpr = False
        afps = False
        _refreshAfterSync = False
        _isCancelled = True
        _allowDuplicates = False
        _resumePartial = False
        _showProgress = False
        _verifyCopies = False
        _preserveFolders = False
        _autoRefresh = False
        _ignoreErrors = False
        _queuedWork = 4096
        _pendingWork = 0
    End Sub

    Public Overrides Function IsDeviceReady() As Boolean
        Return True
    End Function

    Protected Overrides Function GetIcon() As Bitmap
        Return IconResources.HomeIcon
    End Function

    Public Overrides Function GetFreeSpace() As ULong
        Return 0
    End Function

    Public Overrides Function IsFolderUsable(ByVal folder As FolderPath) As Boolean
        Return False
    End Function

    Public Overrides Function GetSubFolders(ByVal folder As FolderPath) As List(Of FolderPath)
        Return Nothing
    End Function

    Public Overrides Function GetItems(ByVal folder As FolderPath, ByVal kind As MediaKind, ByVal searchOption As FileServices.SearchOption) As List(Of MediaFile)
        Return Nothing
    End Function

    Public Overrides Function GetPlaylists(ByVal folder As FolderPath) As List(Of PlaylistFile)
        Return Nothing
    End Function

    Public Overrides Function GetChildItems(ByVal path As FilePath2) As List(Of MediaFile)
        Return Nothing
    End Function

    Public Overrides Function CanRemoveFile(ByVal path As FilePath2) As Boolean
        Return True
    End Function

    Public Overrides Function __n8d7f9feb243f72d1b923dbbe(ByVal path As FilePath2) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Every stamp comes back with amfy set to True.
    ''' </summary>
    Public Overrides Function GetFileStamp(ByVal path As FilePath2) As FileStamp
        Return New FileStamp With {.amfy = True}
    End Function

    ''' <summary>
    ''' Always Date.MinValue, so any comparison treats the file as no newer than any real date.
    ''' </summary>
    Public Overrides Function GetLastModified(ByVal path As FilePath2) As DateTime
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' A new MediaFile is built on each call, so two calls for one path give separate objects.
    ''' </summary>
    Public Overrides Function GetExistingItem(ByVal path As FilePath2) As MediaFile
        Return New MediaFile(path)
    End Function

    Public Overrides Function GetArtwork(ByVal path As FilePath2) As List(Of PictureInfo)
        Return TagReader.ggl(path)
    End Function

    Public Overrides Function ListFiles(ByVal path As FilePath2) As List(Of FilePath2)
        Return New List(Of FilePath2)
    End Function

    Public Overrides Function GetFileInfo(ByVal path As FilePath2) As ByteBuffer
        Return DownloadManager.FetchData(path)
    End Function

    Public Overrides Function __n1b1cbfe0d0b49dbdcc203e36(ByVal path As FilePath2, ByVal options As IO.FileOptions) As IO.Stream
        Return New RemoteFileStream(path)
    End Function

    ''' <summary>
    ''' Answers from the same cache that BeginItem adds to; EndItem does no matching cleanup.
    ''' </summary>
    Public Overrides Function DirectoryExists(ByVal path As FilePath2) As Boolean
        Return TrackLibrary.WebTrackCache.IsCached(path)
    End Function

    Public Overrides Sub BeginItem(ByVal file As MediaFile)
        TrackLibrary.WebTrackCache.AddCached(file)
    End Sub

    Public Overrides Sub EndItem(ByVal file As MediaFile)

    End Sub

End Class
