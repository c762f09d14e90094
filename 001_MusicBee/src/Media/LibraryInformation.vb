' Pairs a library folder with its last update time; a default (Nothing) date means the library
' does not exist, and ToString shows the folder name, then its parent path.
Imports MusicBee.Utility
Namespace Media

  Class LibraryInformation
    Public Location As FolderLocation
    Public LastUpdated As Date
    Public ReadOnly Property Exists() As Boolean
      Get
        Return LastUpdated <> Nothing
      End Get
    End Property
    Public Sub New(ByVal location As FolderLocation, ByVal lastUpdated As Date)
      Me.Location = location
      Me.LastUpdated = lastUpdated
    End Sub
    Public Overrides Function ToString() As String
      Return Location.Name & " - " & Location.ParentPath
    End Function
  End Class

End Namespace
