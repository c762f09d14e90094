Imports MusicBee.Settings

Namespace Media

    Partial Friend Class Library

        ''' <summary>
        ''' The libraries the user has opened or created (EnvironmentConfiguration.KnownLibraryPaths,
        ''' saved with the user's configuration), as the library selector lists them.
        ''' </summary>
        Friend NotInheritable Class Manager

            Private Const LibraryFileName As String = "MusicBeeLibrary.mbl"

            ''' <summary>
            ''' Every known library with the time its library file was last written; a library
            ''' whose file is gone has no date (LibraryInformation.Exists is False).
            ''' </summary>
            Public Shared Function GetKnownLibraries() As List(Of LibraryInformation)
                Dim libraries As New List(Of LibraryInformation)
                For Each path As String In EnvironmentConfiguration.KnownLibraryPaths
                    Dim location As New FolderLocation(path)
                    Dim libraryFile As String = IO.Path.Combine(CStr(location), LibraryFileName)
                    Dim lastUpdated As Date = If(IO.File.Exists(libraryFile), IO.File.GetLastWriteTimeUtc(libraryFile), Nothing)
                    libraries.Add(New LibraryInformation(location, lastUpdated))
                Next
                Return libraries
            End Function

            ''' <summary>Adds the library folder to the known ones; False when it is known already.</summary>
            Public Shared Function AddLibrary(path As FolderLocation) As Boolean
                For Each knownPath As String In EnvironmentConfiguration.KnownLibraryPaths
                    If CType(knownPath, FolderLocation) = path Then Return False
                Next
                EnvironmentConfiguration.KnownLibraryPaths.Add(CStr(path))
                Return True
            End Function

            ''' <summary>Forgets the library folder; its files stay where they are.</summary>
            Public Shared Sub RemoveLibrary(path As FolderLocation)
                For index As Integer = EnvironmentConfiguration.KnownLibraryPaths.Count - 1 To 0 Step -1
                    If CType(EnvironmentConfiguration.KnownLibraryPaths(index), FolderLocation) = path Then
                        EnvironmentConfiguration.KnownLibraryPaths.RemoveAt(index)
                    End If
                Next
            End Sub

        End Class

    End Class

End Namespace
