' Exposes a network share as fixed mass storage whose readiness depends on whether its root path
' can be reached.
Namespace Media
Friend NotInheritable Class UncStorage
   Inherits MusicBee.Media.MassStorage

   Public Sub New(ByVal storageId As String)
      MyBase.New(Nothing)
      MyBase.Id = storageId
      ' Drops the final character of the id; an empty id makes Substring throw.
      MyBase.DeviceName = storageId.Substring(0, storageId.Length - 1)
      MyBase.RootFolderPath = New FolderLocation(storageId)
      MyBase.IsRemoveableMedia = False
      MyBase.IsRemoveableDevice = False
   End Sub

#Region "Properties"

   Public Overrides ReadOnly Property IsReady() As Boolean
      Get
         Return MusicBee.Win32.NativeIO.Drive.IsAccessible(MyBase.RootFolderPath)
      End Get
   End Property

#End Region

 End Class
End Namespace
