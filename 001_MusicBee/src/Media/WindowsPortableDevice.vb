' Holds the state for one Windows Portable Device store: its API interfaces, property key sets,
' capability flags and lookup caches between folder locations and device object ids. The
' constructor marks the store as this device type and as supporting native playlists.
Namespace Media
Partial Class WindowsPortableDevice
  Inherits Storage


  Private Const deviceBusyErrorCode As Integer = &H800700AA
  Private Const invalidObjectReference As Integer = &H80042009

  Private deviceInterface As PortableDeviceApiLib.IPortableDevice = Nothing
  Private deviceContent As PortableDeviceApiLib.IPortableDeviceContent
  Private deviceContentProperties As PortableDeviceApiLib.IPortableDeviceProperties
  Private eventsCookie As String = Nothing
  Private iconUrl As Url
  Private largeIcon As Bitmap = Nothing

  ''' <summary>
  ''' Being ReadOnly, these key sets can be assigned only here or in a constructor, and the shown
  ''' constructor leaves them Nothing.
  ''' </summary>
  Private ReadOnly contentStoragePropertyKeys As PortableDeviceApiLib.IPortableDeviceKeyCollection = Nothing
  Private ReadOnly contentFolderPropertyKeys As PortableDeviceApiLib.IPortableDeviceKeyCollection = Nothing
  Private ReadOnly contentFilePropertyKeys As PortableDeviceApiLib.IPortableDeviceKeyCollection = Nothing
  Private ReadOnly contentFilenamePropertyKeys As PortableDeviceApiLib.IPortableDeviceKeyCollection = Nothing
  Private ReadOnly contentPlaylistPropertyKeys As PortableDeviceApiLib.IPortableDeviceKeyCollection = Nothing
  Private ReadOnly contentAlbumPropertyKeys As PortableDeviceApiLib.IPortableDeviceKeyCollection = Nothing


  Private ReadOnly eventsCallback As WindowsPortableDevice.DeviceEventCallback = Nothing

  '[PlaylistsSupport]
  Private ReadOnly isPlaylistsSupported As Boolean = False
  ''' <summary>
  ''' Not ReadOnly, so it can be replaced after construction; it starts as FolderLocation.Empty.
  ''' </summary>
  Private playlistFolderOverride As FolderLocation = FolderLocation.Empty

  Private ReadOnly isAlbumsSupported As Boolean = False
  Private ReadOnly isPictureReferencesSupported As Boolean = False
  Private ReadOnly isExifImageSupported As Boolean = False
  Private ReadOnly supportedFileProperties As New List(Of TagCode)

  ''' <summary>
  ''' Object ids are matched exactly, but locations ignore case, so two locations differing only in
  ''' case share one id.
  ''' </summary>
  Private ReadOnly folderObjectIdCache As New Dictionary(Of String, FolderLocation)(System.StringComparer.Ordinal)
  Private ReadOnly folderLocationCache As New Dictionary(Of FolderLocation, String)(FolderLocationComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' Playlist urls are also matched ignoring case.
  ''' </summary>
  Private ReadOnly playlistLocationCache As New Dictionary(Of Url, String)(UrlComparer.OrdinalIgnoreCase)

  Private ReadOnly storageObjectIds As New List(Of String)
  ''' <summary>
  ''' Shared, so every instance uses one manager.
  ''' </summary>
  Private Shared deviceManager As PortableDeviceApiLib.IPortableDeviceManager


  Public Sub New()
    MyBase.New()
    Me.PortableDeviceType = MusicBee.Media.PortableDeviceType.WindowsPortableDevice
    Me.IsNativePlaylistSupported = True
  End Sub


End Class
End Namespace
