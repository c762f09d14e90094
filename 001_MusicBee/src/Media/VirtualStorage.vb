' Presents a local folder as a removable USB-style device with podcast support and its own sync
' settings, labelled by drive letter or folder name. Free space and readiness are always taken
' from the root folder, and ejecting removes the folder from the settings.
Imports MusicBee.Win32
Namespace Media
Friend NotInheritable Class VirtualStorage
   Inherits MusicBee.Media.MassStorage

   Public Sub New(ByVal virtualDriveRootPath As FolderLocation)
      Initialise()
      MyBase.IsVirtualDrive = True
      ' A three-character location such as "E:\" gives "Virtual Device (E:)"; any other length
      ' uses the folder's Name.
      MyBase.DeviceName = Localisation.GetTranslation("Main.msg.ViDi", "Virtual Device") & " (" & If(virtualDriveRootPath.Location.Length = 3, virtualDriveRootPath.Location.Substring(0, 2), virtualDriveRootPath.Name) & ")"
      MyBase.Id = MyBase.DeviceName
      MyBase.RootFolderPath = virtualDriveRootPath
      MyBase.NamedDevicePath = New FolderLocation(MyBase.DeviceName)
      MyBase.IsRemoveableDevice = True
      MyBase.PortableDeviceType = PortableDeviceType.UsbDrive
      MyBase.PortableDeviceId = MyBase.Id
      MyBase.IsPodcastsSupported = True
      MyBase.SyncSettings = New SynchronisationSettings(Me)
      MyBase.totalStorage = NativeIO.Drive.GetStorageTotalSpace(MyBase.RootFolderPath)
   End Sub

#Region "Methods"

   Public Overrides ReadOnly Property IsReady() As Boolean
      Get
         Return NativeIO.Drive.IsAccessible(MyBase.RootFolderPath)
      End Get
   End Property

   ''' <summary>
   ''' storageFolder is ignored; the answer is always for the root folder.
   ''' </summary>
   Public Overrides Function GetStorageFreeSpace(Optional ByVal storageFolder As FolderLocation = Nothing) As UInt64
      Return NativeIO.Drive.GetStorageFreeSpace(MyBase.RootFolderPath)
   End Function


   Public Overrides Function Eject() As Boolean
      Me.Close()
      Settings.StorageSettings.VirtualDeviceFolders.Remove(MyBase.RootFolderPath)
      StorageManager.Refresh(True)
      Return True
   End Function

#End Region

End Class
End Namespace
