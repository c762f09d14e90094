' Keeps a shared, lazily built, name-sorted cache of filter definitions, read from .xautopf files
' in a Filters folder under the application data path, or in its subfolder named after the current
' library. GetFilters rebuilds the cache whenever the library's root folder name changes, and
' lookups and cloning read through it. Cloning and deleting clear the cache so the next read
' rescans disk. SaveFilters writes a whole list as top-level files, deletes leftover top-level
' files and installs the list as the cache.
Imports MusicBee.Utility
Imports System.Math
Imports MusicBee.Properties
Imports System.ComponentModel
Imports MusicBee.MediaKeyHook
Imports MusicBee.Skinning
Imports System.Drawing
Namespace Media

  Friend Class LibraryFilterManager

    ''' <summary>
    ''' Orders filters by name with Windows' logical string comparison, so digit runs compare by
    ''' value and "Filter (2)" sorts before "Filter (10)".
    ''' </summary>
    Private NotInheritable Class FilterComparer
      Inherits Comparer(Of SmartPlaylist)

      Public Overrides Function Compare(ByVal filter1 As SmartPlaylist, ByVal filter2 As SmartPlaylist) As Integer
        Return Win32.StrCmpLogicalW(filter1.Name, filter2.Name)
      End Function

    End Class

#Region "Fields"

    ''' <summary>
    ''' Nothing means the cache must be built by GetFilters on the next access.
    ''' </summary>
    Shared filters As List(Of SmartPlaylist) = Nothing
    ''' <summary>
    ''' Root folder name of the library the cache was built for, compared case-insensitively to
    ''' detect a library switch.
    ''' </summary>
    Shared lastLoadedLibraryName As String = Nothing

#End Region

#Region "Properties"

    Public Shared ReadOnly Property FiltersPath() As FolderLocation
      Get
        Return FolderLocation.BuildPath(Settings.EnvironmentSettings.ApplicationDataPath, "Filters")
      End Get
    End Property

    ''' <summary>
    ''' Builds the cache only when none exists; unlike GetFilters it neither rechecks for a library
    ''' switch nor re-sorts.
    ''' </summary>
    Public Shared ReadOnly Property ActiveFilters() As List(Of SmartPlaylist)
      Get
        If filters Is Nothing Then GetFilters()
        Return filters
      End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Moves the file between the shared folder (local False) and the current library's subfolder
    ''' (local True), then updates the flag and url to match; it does nothing if the flag already
    ''' equals local.
    ''' </summary>
    Public Shared Sub SetFilterPath(ByVal filter As SmartPlaylist, ByVal local As Boolean)
      If local = filter.RestrictToCurrentLibrary Then Return

      Dim sourceUrl As Url = filter.Url
      Dim destinationUrl As Url
      If Not local Then
        destinationUrl = FileLocation.BuildUrl(FiltersPath, sourceUrl.Filename)
      Else
        destinationUrl = FileLocation.BuildUrl(FiltersPath, Library.RootFolderPath.Name, sourceUrl.Filename)
      End If
      Win32.NativeIO.File.Move(sourceUrl, destinationUrl, False)
      filter.RestrictToCurrentLibrary = local
      filter.ContentLocation.Url = destinationUrl
    End Sub

    ''' <summary>
    ''' Drops the last 8 characters, the length of ".xautopf", so "Rock.xautopf" gives "Rock"; a
    ''' string shorter than 8 characters makes Substring throw.
    ''' </summary>
    Public Shared Function GetFilterName(ByVal url As Url) As String
      Dim filename As String = url(LibraryFilterManager.FiltersPath)
      Return filename.Substring(0, filename.Length - 8)
    End Function

    Public Shared Function GetFilterSourceCode(ByVal filterName As String) As FileSources
      ' Negating the absolute value of a case-insensitive hash gives a zero or negative code, the
      ' same for names differing only in case; a hash of Integer.MinValue makes Abs throw
      ' OverflowException.
      Return CType(-Abs(StringComparer.OrdinalIgnoreCase.GetHashCode(filterName)), FileSources)
    End Function

    ''' <summary>
    ''' Tries the shared folder first, then the library subfolder; a null or empty name returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetFilterByName(ByVal name As String) As SmartPlaylist
      If Not String.IsNullOrEmpty(name) Then
        Dim filter As SmartPlaylist = GetFilter(FileLocation.BuildUrl(FiltersPath, name & ".xautopf"))
        If filter IsNot Nothing Then Return filter
        Return GetFilter(FileLocation.BuildUrl(FiltersPath, Library.RootFolderPath.Name, name & ".xautopf"))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Linear search of the cache by url equality; it builds the cache only if none exists, without
    ''' checking for a library switch.
    ''' </summary>
    Public Shared Function GetFilter(ByVal url As Url) As SmartPlaylist
      If filters Is Nothing Then GetFilters()
      For i As Integer = 0 To filters.Count - 1
        If filters(i).Url = url Then Return filters(i)
      Next
      Return Nothing
    End Function

    Public Shared Function GetFilters() As List(Of SmartPlaylist)

      ' On the first call lastLoadedLibraryName is Nothing, so any non-null root name forces a
      ' fresh load.
      If String.Compare(Library.RootFolderPath.Name, lastLoadedLibraryName, StringComparison.OrdinalIgnoreCase) <> 0 Then
        filters = Nothing
        lastLoadedLibraryName = Library.RootFolderPath.Name
      End If

      If filters Is Nothing Then
        filters = New List(Of SmartPlaylist)
        ' Enumeration errors fall to the empty Catch below, leaving an empty or partial list that
        ' is still cached.
        Try
          Dim filtersPath As FolderLocation = LibraryFilterManager.FiltersPath
          For Each url As Url In Win32.NativeIO.Directory.EnumerateUrls(filtersPath, "*.*", Win32.DirectorySearchOption.ImmediateDirectory, False)
            Dim location As FolderLocation = url.FolderPath
            If String.Compare(url.FilenameExtension, ".xautopf", StringComparison.OrdinalIgnoreCase) = 0 Then
              ' Subfolders for other libraries are skipped, so each library sees only shared
              ' filters and its own.
              If location = filtersPath OrElse String.Compare(location.Name, lastLoadedLibraryName, StringComparison.OrdinalIgnoreCase) = 0 Then
                Try
                  Dim filter As New SmartPlaylist(url)
                  ' Filters found in the library subfolder are flagged as restricted, which
                  ' SetFilterPath uses to know where the file sits.
                  filter.RestrictToCurrentLibrary = location <> filtersPath
                  filter.SaveStaticCopy = False
                  filter.FileSource = FileSources.MusicLibrary
                  filters.Add(filter)
                Catch ex As Exception
                  ' A file that fails to load is logged and skipped so the rest still load.
                  ErrorHandler.LogMessage(url & ": " & ex.Message)
                End Try
              End If
            End If
          Next
        Catch
        End Try
      End If
      ' Sorting runs on cache hits too, so a list installed unsorted by SaveFilters is put in name
      ' order on the next call.
      filters.Sort(New FilterComparer)
      Return filters
    End Function

    Public Shared Sub SaveFilters(ByVal list As List(Of SmartPlaylist))
      Dim filtersPath As FolderLocation = LibraryFilterManager.FiltersPath
      Dim oldFilters As New List(Of Url)

      ' Existing top-level files are recorded first so that any not rewritten can be deleted
      ' afterwards.
      If Not StorageManager.FolderExists(filtersPath) Then
        StorageManager.CreateFolder(filtersPath)
      Else
        For Each url As Url In Win32.NativeIO.Directory.EnumerateUrls(filtersPath, "*.xautopf", Win32.DirectorySearchOption.TopDirectoryOnly, False)
          oldFilters.Add(url)
        Next
      End If

      For Each filter As SmartPlaylist In list
        filter.SaveStaticCopy = False
        ' The url is rebuilt in the shared folder whatever RestrictToCurrentLibrary says, and
        ' removing it below keeps the file out of the deletion pass.
        filter.ContentLocation.Url = FileLocation.BuildUrl(filtersPath, FileLocation.GetLocalFilename(filter.Name) & ".xautopf")
        oldFilters.Remove(filter.ContentLocation.Url)
        filter.Save()
      Next

      ' Only top-level files were listed, so library subfolder files are never deleted here.
      For Each url As Url In oldFilters
        Win32.NativeIO.File.Delete(url, True)
      Next

      ' The passed list becomes the cache as is; lastLoadedLibraryName is not updated.
      filters = list
    End Sub

    Public Shared Sub SaveFilter(ByVal filter As SmartPlaylist)
      filter.Save()
    End Sub

    Public Shared Sub CopyPlaylist(ByVal playlist As SmartPlaylist)
      CloneFilter(playlist, playlist.Name)
    End Sub

    Public Shared Sub CloneFilter(ByVal filter As SmartPlaylist)
      CloneFilter(filter, Nothing)
    End Sub

    Private Shared Sub CloneFilter(ByVal filter As SmartPlaylist, ByVal baseName As String)
      ' With baseName given the names tried are baseName, then "baseName (2)"; with no filter
      ' "Filter (1)", "Filter (2)"; cloning a filter starts at "Name (2)". The first name no
      ' cached filter uses, ignoring case, wins.
      Dim cloneNumber As Integer = If(filter Is Nothing OrElse baseName IsNot Nothing, 0, 1)
      Dim cloneName As String
      Do
        cloneNumber += 1
        cloneName = If(baseName, (If(filter Is Nothing, "Filter", filter.Name))) & If(baseName IsNot Nothing AndAlso cloneNumber = 1, "", " (" & cloneNumber & ")")
        Dim match As Boolean = False
        For Each existingFilter As SmartPlaylist In GetFilters()
          If String.Compare(existingFilter.Name, cloneName, StringComparison.OrdinalIgnoreCase) = 0 Then
            match = True
            Exit For
          End If
        Next
        If Not match Then Exit Do
      Loop

      Dim filterUrl As Url = FileLocation.BuildUrl(LibraryFilterManager.FiltersPath, cloneName & ".xautopf")
      ' A new filter, or a copy made from a playlist, is built fresh and keeps only View and the
      ' query conditions from its source; any other filter is duplicated by copying its file.
      If filter Is Nothing OrElse baseName IsNot Nothing Then
        Dim newFilter As New SmartPlaylist
        newFilter.ContentLocation.Url = filterUrl
        newFilter.FileSource = FileSources.MusicLibrary
        newFilter.Query = New Query
        If filter IsNot Nothing Then
          newFilter.View = filter.View
          newFilter.Query.Conditions = filter.Query.Conditions
        End If
        newFilter.Save()
      Else
        Win32.NativeIO.File.Copy(filter.ContentLocation.Url, filterUrl, True, False)
      End If
      ' Clearing the cache makes the next read rescan disk and find the new file.
      filters = Nothing
    End Sub

    Public Shared Sub DeleteFilter(ByVal filter As SmartPlaylist)
      filter.Delete()
      ' Clearing the cache drops the deleted filter from later lookups.
      filters = Nothing
    End Sub

    Public Shared Sub RenameFilter(ByVal filter As SmartPlaylist, ByVal name As String)
      ' The cache is kept; its name order is restored only when GetFilters next re-sorts it.
      filter.Rename(name)
    End Sub

#End Region

  End Class

End Namespace
