' Plain public fields carrying library setup choices: where the library lives, which folders to
' scan, and scan and folder-monitoring options.
Imports MusicBee.Utility
Namespace Media

  Class LibraryConfigurationParameters
    Public CreateNew As Boolean
    Public LibraryPath As FolderLocation
    Public ScanFolderPaths As List(Of FolderLocation)
    Public IgnoreFileSize As Integer
    Public CheckFileStatus As Boolean
    Public RemoveDeadLinks As Boolean
    Public MonitorFolders As Boolean
    Public MonitorScanContinuously As Boolean
  End Class

End Namespace
