' Treats web addresses as a read-only, high-latency storage without folders or free space, in
' which every URL is assumed to exist. Reads open a connection stream, pictures come from the
' download manager, and caching is handed to the file manager's web history.
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports MusicBee.Net
Imports MusicBee.UI.ImageGallery

Namespace Media
Friend NotInheritable Class WebStorage
   Inherits Media.Storage

#Region "Constructor"

   Public Sub New()
      MyBase.StorageType = StorageType.WebStorage
      MyBase.PortableDeviceType = PortableDeviceType.None
      MyBase.PortableDeviceId = Nothing
      MyBase.IsMassStorageDevice = False
      MyBase.IsRemoveableDevice = False
      MyBase.IsRemoveableMedia = False
      MyBase.IsWriteable = False
      MyBase.IsHighLatency = True
      MyBase.IsFileMoveSupported = False
      MyBase.IsFileSeekSupported = False
      MyBase.IsFileTagsAndArtworkInDatabase = False
      MyBase.IsFoldersSupported = False
      MyBase.IsPodcastsSupported = False
      MyBase.IsAudioBooksSupported = False
      MyBase.IsVideoSupported = False
      ' Reads are requested in 4096-byte blocks; a write size of zero fits a storage marked not
      ' writeable.
      MyBase.RecommendedReadBufferSize = 4096
      MyBase.RecommendedWriteBufferSize = 0
      ' Only these four format names are listed as supported images.
      MyBase.SupportedImageFormats.AddRange({"JPEG", "PNG", "GIF", "BMP"})
      ' The root location is only the scheme prefix, since folders are not supported and there is
      ' no folder tree to root.
      MyBase.RootFolderPath.Location = "http://"
   End Sub

#End Region

#Region "Methods"

   ''' <summary>
   ''' Close does nothing here, so disposing only stops finalization.
   ''' </summary>
   Public Overrides Sub Dispose()
      Me.Close()
      GC.SuppressFinalize(Me)
   End Sub

   Public Overrides Sub Close()
   End Sub

   ''' <summary>
   ''' A web source can never be ejected, so this always reports failure.
   ''' </summary>
   Public Overrides Function Eject() As Boolean
      Return False
   End Function

#End Region

#Region "Properties"

   ''' <summary>
   ''' No connectivity check is made; the storage always counts as ready.
   ''' </summary>
   Public Overrides ReadOnly Property IsReady() As Boolean
      Get
         Return True
      End Get
   End Property

#End Region

#Region "Device"

   Protected Overrides Function GetSmallDeviceIcon() As Bitmap
      Return ImageGallery.Home
   End Function

   ''' <summary>
   ''' Zero free space matches the storage being non-writeable.
   ''' </summary>
   Public Overrides Function GetStorageFreeSpace(Optional ByVal storageFolder As FolderLocation = Nothing) As UInt64
      Return 0
   End Function

#End Region

#Region "Folders"

   Public Overrides Function FolderExists(path As FolderLocation) As Boolean
      Return False
   End Function

   Public Overrides Function GetFolders(ByVal path As FolderLocation) As List(Of FolderLocation)
   End Function


   Public Overrides Function GetFolderFiles(ByVal category As MediaCategory, ByVal path As FolderLocation, ByVal includeSubFolders As Boolean) As List(Of MediaFile)
   End Function

#End Region

#Region "Playlists"

   Public Overrides Function GetPlaylists(ByVal path As FolderLocation) As List(Of PlaylistInfo)
   End Function


   Public Overrides Function GetPlaylistFiles(ByVal url As Url) As List(Of MediaFile)
   End Function

#End Region

#Region "Files"

   ''' <summary>
   ''' Both overloads report existence without any network request, so a dead link is not detected
   ''' here.
   ''' </summary>
   Public Overrides Function FileExists(path As FolderLocation, ByVal file As MediaFile) As Boolean
      Return True
   End Function

   Public Overrides Function FileExists(url As Url) As Boolean
      Return True
   End Function

   Public Overrides Function IsFileWriteProtected(url As Url) As Boolean
      Return True
   End Function

   Public Overrides Function GetFileInfo(url As Url) As FileInfo
      Return New FileInfo() With {.Exists = True}
   End Function

   ''' <summary>
   ''' Nothing gives the default Date value, Date.MinValue, since no date is read from the server.
   ''' </summary>
   Public Overrides Function GetFileModificationDate(url As Url) As Date
      Return Nothing
   End Function

   ''' <summary>
   ''' The MediaFile is built from the URL alone, with no read of the remote data here.
   ''' </summary>
   Public Overrides Function GetFile(ByVal url As Url) As MediaFile
      Return New MediaFile(url)
   End Function

   Protected Overrides Function GetMatchingFile(ByVal file As MediaFile) As MediaFile
   End Function

   Public Overrides Function GetFileArtwork(ByVal url As Url) As List(Of Picture)
      Return Media.File.GetFileArtwork(url)
   End Function

   Public Overrides Function GetFileArtworkReferences(ByVal pictureUrl As Url) As List(Of Url)
      Return New List(Of Url)
   End Function

   Public Overrides Function GetPicture(ByVal url As Url) As BufferedData
      Return DownloadManager.DownloadData(url)
   End Function


   ''' <summary>
   ''' options are ignored; each call opens a fresh ConnectStream on the URL, which the caller must
   ''' close.
   ''' </summary>
   Public Overrides Function OpenReadStream(url As Url, options As FileOptions) As Stream
      Return New ConnectStream(url)
   End Function

   Public Overrides Function IsCached(ByVal url As Url) As Boolean
      Return FileManager.WebHistory.IsCached(url)
   End Function

   Public Overrides Sub UpdateCache(ByVal file As MediaFile)
      FileManager.WebHistory.UpdateCache(file)
   End Sub

   Public Overrides Sub RemoveFromCache(ByVal file As MediaFile)
   End Sub

#End Region

End Class
End Namespace
