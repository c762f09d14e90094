Namespace Media

  ''' <summary>
  ''' A folder shown in the folder tree: where its content is (a computer folder or a folder on a
  ''' device), its label and icon, and its sub-folders and files. Playlists derive from it.
  ''' </summary>
  Friend Class FolderInfo

    ''' <summary>
    ''' Holds the content type, url and optional device id in one place. Url, FolderPath, Storage
    ''' and everything resolved through Storage read from it, so changing its Url, as Rename does,
    ''' repoints the whole object.
    ''' </summary>
    Public ContentLocation As ContentLocation
    Public FolderType As FolderType = FolderType.SubFolder
    Public Icon As FolderIcon = FolderIcon.Folder
    Public Tag As Object
    Public Expanded As Boolean
    ''' <summary>
    ''' Backing value of Name. A constructor given Nothing fills it from the location instead.
    ''' </summary>
    Protected nameValue As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal path As FolderLocation)
      ' No device id is passed, so Storage later finds the device from the path. The label is the
      ' path's own name.
      Me.New(New ContentLocation(ContentType.ComputerFiles, CType(path, Url)), path.Name, FolderIcon.Folder, FolderType.SubFolder)
    End Sub

    Public Sub New(ByVal url As Url)
      Me.New(New FolderLocation(url))
    End Sub

    ''' <summary>
    ''' The root folder of a device.
    ''' </summary>
    Public Sub New(ByVal device As Storage)
      ' The location keeps the device's id, so Storage resolves this node by that id rather than
      ' by its path.
      Me.New(New ContentLocation(ContentType.ComputerFiles, CType(device.RootFolderPath, Url), device.Id), device.NamedDeviceLabel, FolderIcon.Storage, FolderType.RootFolder)
    End Sub

    Public Sub New(ByVal location As ContentLocation, ByVal name As String, ByVal icon As FolderIcon)
      Me.New(location, name, icon, FolderType.SubFolder)
    End Sub

    Public Sub New(ByVal location As ContentLocation, ByVal name As String, ByVal icon As FolderIcon, ByVal folderType As FolderType)
      ContentLocation = location
      ' A Nothing name falls back to the name of the location's folder. An empty string is kept as
      ' given.
      nameValue = If(name, CType(location.Url, FolderLocation).Name)
      Me.Icon = icon
      Me.FolderType = folderType
    End Sub

    Public ReadOnly Property Url As Url
      Get
        Return ContentLocation.Url
      End Get
    End Property

    Public Overridable ReadOnly Property FolderPath As FolderLocation
      Get
        ' Built anew from the current url on each read, so it follows any later change to
        ' ContentLocation.Url.
        Return New FolderLocation(ContentLocation.Url)
      End Get
    End Property

    Public ReadOnly Property Path As FolderLocation
      Get
        Return FolderPath
      End Get
    End Property

    ''' <summary>
    ''' The device the folder is on: the one named by the location's device id, else the one
    ''' holding the path.
    ''' </summary>
    Public ReadOnly Property Storage As Storage
      Get
        ' A location with a device id is resolved by that id. Otherwise the device is looked up
        ' from the path.
        If ContentLocation.DeviceId IsNot Nothing Then Return StorageManager.GetStorageByDeviceId(ContentLocation.DeviceId)
        Return StorageManager.GetStorage(FolderPath)
      End Get
    End Property

    Public Overridable Property Name As String
      Get
        Return nameValue
      End Get
      Set(value As String)
        nameValue = value
      End Set
    End Property

    Public Overridable ReadOnly Property PathLabel As String
      Get
        Return FolderPath.Location
      End Get
    End Property

    Public Overridable ReadOnly Property IsWriteable As Boolean
      Get
        Return Storage.IsWriteable
      End Get
    End Property

    Public ReadOnly Property IsReady As Boolean
      Get
        Return Storage.IsReady
      End Get
    End Property

    Public Overridable Function IsFoldersSupported() As Boolean
      Return Storage.IsFoldersSupported
    End Function

    Public Overridable Function GetIcon() As Bitmap
      Select Case Icon
        Case FolderIcon.Computer : Return ImageGallery.Computer
        ' Only the Storage icon asks the device. Every other value, including any not listed, maps
        ' to a fixed gallery image.
        Case FolderIcon.Storage : Return Storage.GetSmallIcon()
        Case FolderIcon.Music : Return ImageGallery.MusicExplorerNode
        Case FolderIcon.Downloads : Return ImageGallery.DownloadsFolder
        Case FolderIcon.NetworkDrive : Return ImageGallery.NetworkDrive
        Case Else : Return ImageGallery.Folder
      End Select
    End Function

    Public Overridable Function GetFolders() As List(Of FolderInfo)
      Dim folders As New List(Of FolderInfo)
      For Each location As FolderLocation In Storage.GetFolders(FolderPath)
        ' Each child copies this folder's content type and device id, so it resolves to the same
        ' storage and lists its own children the same way.
        folders.Add(New FolderInfo(New ContentLocation(ContentLocation.Type, CType(location, Url), ContentLocation.DeviceId), location.Name, FolderIcon.Folder, FolderType.SubFolder))
      Next
      Return folders
    End Function

    Public Overridable Function GetFiles(Optional ByVal sortingOrder As SortOrder = SortOrder.None) As List(Of MediaFile)
      ' Forwards with includeSubFolders False, so only the folder's own files are returned.
      Return GetFiles(False)
    End Function

    Public Overridable Function GetFiles(ByVal includeSubFolders As Boolean) As List(Of MediaFile)
      ' The media category comes from the content location, so the storage lists only files of
      ' that category.
      Return Storage.GetFolderFiles(ContentLocation.MediaCategory, FolderPath, includeSubFolders)
    End Function

    Public Overridable Sub Rename(ByVal newName As String)
      ' The new folder is a sibling under the same parent. The move runs before the fields change,
      ' so if MoveFolder throws, the object still names the old folder.
      Dim toPath As FolderLocation = FolderLocation.BuildPath(FolderPath.ParentPath, newName)
      Storage.MoveFolder(FolderPath, toPath)
      ContentLocation.Url = CType(toPath, Url)
      nameValue = newName
    End Sub

    Public Overridable Sub Delete()
      Storage.DeleteFolder(FolderPath)
    End Sub

    Public Overrides Function ToString() As String
      Return Name
    End Function
  End Class

End Namespace

Namespace Media

  ''' <summary>
  ''' A library of the Windows shell (Music, Videos, ...): a named set of folders shown as one
  ''' node of the folder tree.
  ''' </summary>
  Friend NotInheritable Class ShellLibraryFolderInfo
    Inherits FolderInfo

    Public ReadOnly FolderPaths As List(Of FolderLocation)
    Private ReadOnly icon As Bitmap

    Public Sub New(ByVal name As String, ByVal url As Url, ByVal icon As Bitmap, ByVal folderPaths As List(Of FolderLocation))
      ' The url only identifies the shell library. Its contents come from FolderPaths, which the
      ' overrides below use in place of Storage.
      MyBase.New(New ContentLocation(ContentType.ComputerFiles, url), name, FolderIcon.Folder, FolderType.ShellLibrary)
      Me.icon = icon
      Me.FolderPaths = folderPaths
    End Sub

    Public Overrides Function GetIcon() As Bitmap
      ' With no bitmap given, the base icon for FolderIcon.Folder is used, which is the gallery's
      ' folder image.
      Return If(icon, MyBase.GetIcon())
    End Function

    Public Overrides Function IsFoldersSupported() As Boolean
      ' True whatever the storage, since the library's sub-folders are its member folders.
      Return True
    End Function

    Public Overrides Function GetFolders() As List(Of FolderInfo)
      Dim folders As New List(Of FolderInfo)
      For Each path As FolderLocation In FolderPaths
        ' Each member folder becomes a plain computer-files FolderInfo, so it browses like any
        ' ordinary folder.
        folders.Add(New FolderInfo(path))
      Next
      Return folders
    End Function

    Public Overrides Function GetFiles(ByVal includeSubFolders As Boolean) As List(Of MediaFile)
      Dim files As New List(Of MediaFile)
      For Each path As FolderLocation In FolderPaths
        ' Files are appended in FolderPaths order, one member folder at a time, with no removal of
        ' repeats.
        files.AddRange(New FolderInfo(path).GetFiles(includeSubFolders))
      Next
      Return files
    End Function
  End Class

End Namespace
