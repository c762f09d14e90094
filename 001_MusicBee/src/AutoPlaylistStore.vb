''' <summary>
''' Keeps a lazily loaded, sorted cache of auto-playlist filters read from .xautopf files in a
''' Filters folder, together with the AppState.hrf file name that cache was built for. Files
''' directly in the Filters folder are unscoped; files in a subfolder carrying that file name are
''' scoped and get IsDirty2 = True. Lookups call LoadFilters when the cache is Nothing. Create and
''' delete calls set it to Nothing so the next lookup rereads the disk, while SaveFilters rewrites
''' the files and installs the caller's list as the cache.
''' </summary>
Friend NotInheritable Class AutoPlaylistStore
    Public Shared Event Changed As ChangeHandler
    ''' <summary>
    ''' Cached filter list; Nothing means the next GetFilters, FindFilterByFile or LoadFilters call
    ''' rereads the folder.
    ''' </summary>
    Private Shared _filters As List(Of SmartPlaylist2) = Nothing
    ''' <summary>
    ''' The AppState.hrf file name the cache was built for; LoadFilters compares it
    ''' case-insensitively and discards the cache when it differs, including on the first call, when
    ''' it is still Nothing.
    ''' </summary>
    Private Shared _xumePlaylistOrganisation As String = Nothing

    Public Shared Function GetFilterFolder() As FolderPath
        Return FolderPath.acpw(AppEnvironment.adin, "Filters")
    End Function

    Public Shared Function GetFilters() As List(Of SmartPlaylist2)
        If _filters Is Nothing Then
            LoadFilters()
        End If

        Return _filters
    End Function

    Public Shared Sub SetFilterScope(ByVal filter As SmartPlaylist2, ByVal value As Boolean)
        If value = filter.IsDirty2 Then Return
        Dim oldFile As FilePath2 = filter.GetPath()
        Dim newFile As FilePath2
        ' Unscoping targets Filters\<name> and scoping targets Filters\<hrf file name>\<name>;
        ' only the folder changes and the file name is kept.
        If Not value Then
            newFile = TempFiles.ResolveFile(GetFilterFolder(), oldFile.GetFileName())
        Else
            newFile = TempFiles.ResolveFile(GetFilterFolder(), AppState.hrf.GetFileName(), oldFile.GetFileName())
        End If

        FileServices.FileServices.FileService.yqh(oldFile, newFile, False)
        filter.IsDirty2 = value
        filter.Location.Source = newFile
    End Sub

    Public Shared Function GetStableId(ByVal filteredName As String) As LibraryFilter
        ' Hashing ignores case, so "Rock" and "ROCK" give the same id, and negating the absolute
        ' value keeps any returned id at zero or below.
        Return CType(-Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode(filteredName)), LibraryFilter)
    End Function

    Public Shared Function FindFilterByName(ByVal pfn As String) As SmartPlaylist2
        If Not String.IsNullOrEmpty(pfn) Then
            ' The root file is tried first, so for "Rock" Filters\Rock.xautopf is found before
            ' Filters\<hrf file name>\Rock.xautopf.
            Dim filter As SmartPlaylist2 = FindFilterByFile(TempFiles.ResolveFile(GetFilterFolder(), pfn & ".xautopf"))
            If filter IsNot Nothing Then Return filter
            Return FindFilterByFile(TempFiles.ResolveFile(GetFilterFolder(), AppState.hrf.GetFileName(), pfn & ".xautopf"))
        End If

        Return Nothing
    End Function

    Public Shared Function GetFilterTrackKeys(ByVal pfn As String) As HashSet(Of String)
        Dim autoPlaylistFilter As SmartPlaylist2 = FindFilterByName(pfn)
        ' An unknown or empty name gives an empty set with the same case-insensitive comparer, so
        ' callers can test membership without a null check.
        If autoPlaylistFilter Is Nothing Then Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim items As List(Of MediaFile) = autoPlaylistFilter.GetTracks3(TriState.UseDefault)
        Dim result As HashSet(Of String) = New HashSet(Of String)(items.Count, StringComparer.OrdinalIgnoreCase)

        For Each o As MediaFile In items
            result.Add(DirectCast(DragDropUtil.alns(o), String))
        Next

        Return result
    End Function

    Public Shared Function FindFilterByFile(ByVal file As FilePath2) As SmartPlaylist2
        If _filters Is Nothing Then
            LoadFilters()
        End If

        ' A linear scan using the FilePath2 = operator; the cache is used as is, without
        ' LoadFilters' check for a changed hrf file name.
        For i As Integer = 0 To _filters.Count - 1
            If _filters(i).GetPath() = file Then Return _filters(i)
        Next

        Return Nothing
    End Function

    Public Shared Function LoadFilters() As List(Of SmartPlaylist2)
        If Not String.Compare(AppState.hrf.GetFileName(), _xumePlaylistOrganisation, StringComparison.OrdinalIgnoreCase) = 0 Then
            _filters = Nothing
            _xumePlaylistOrganisation = AppState.hrf.GetFileName()
        End If

        If _filters Is Nothing Then
            _filters = New List(Of SmartPlaylist2)()

            ' Any exception ends the scan silently, and the filters added so far become the cache.
            Try
                Dim locationXautopf As FolderPath = GetFilterFolder()
                ' The search covers every depth, but only files directly in the Filters folder or
                ' in a folder whose own name matches the recorded name are kept.
                For Each file As FilePath2 In FileServices.FileServices.FileSearch.yrh(locationXautopf, "*.xautopf", FileServices.SearchOption.AllDirectories, False)
                    Dim fileFolder As FolderPath = file.GetDirectory()
                    If fileFolder = locationXautopf OrElse String.Compare(fileFolder.GetFileName(), _xumePlaylistOrganisation, StringComparison.OrdinalIgnoreCase) = 0 Then
                        ' IsDirty2 marks files found outside the root folder; SetFilterScope and
                        ' SaveFilters read it as the scope flag.
                        Dim filter As SmartPlaylist2 = New SmartPlaylist2(file) With {
                            .IsDirty2 = Not fileFolder = locationXautopf
                        }
                        filter.SetKeepBackup(False)
                        filter.acrx = LibraryFilter.MusicLibrary
                        Dim f As SmartPlaylist2 = filter
                        _filters.Add(f)
                    End If
                Next

            Catch
            End Try
        End If

        ' Sorting runs on every call, even when the cached list is returned unchanged.
        _filters.Sort(New ItemComparer2())
        Return _filters
    End Function

    Public Shared Sub SaveFilters(ByVal filters As List(Of SmartPlaylist2))
        Dim locationXautopf As FolderPath = GetFilterFolder()
        ' Only root files are candidates for deletion. Files in subfolders are not deleted.
        Dim filesToDelete As List(Of FilePath2) = FileServices.FileServices.FileSearch.yrf(locationXautopf, "*.xautopf", FileServices.SearchOption.TopDirectoryOnly)

        For Each filter As SmartPlaylist2 In filters
            filter.SetKeepBackup(False)
            ' Each filter is saved at its sanitised display name, in the subfolder when it is
            ' scoped, so renamed filters move. Root files that no filter claims are deleted below.
            If filter.IsDirty2 Then
                filter.Location.Source = TempFiles.ResolveFile(locationXautopf, AppState.hrf.GetFileName(), TempFiles.SanitizeFileName(filter.GetDisplayName()) & ".xautopf")
            Else
                filter.Location.Source = TempFiles.ResolveFile(locationXautopf, TempFiles.SanitizeFileName(filter.GetDisplayName()) & ".xautopf")
            End If
            ' Removing each path a filter now occupies leaves only unclaimed root files in the
            ' list; this relies on FilePath2 equality matching the search results.
            filesToDelete.Remove(filter.Location.Source)
            filter.Save()
        Next

        For Each deletePath As FilePath2 In filesToDelete
            FileServices.FileServices.FileService.yqe(deletePath, True)
        Next

        ' The caller's list becomes the cache without being sorted and without updating the
        ' recorded hrf file name.
        _filters = filters
    End Sub

    Public Shared Sub SaveFilter(ByVal filter As SmartPlaylist2)
        filter.Save()
    End Sub

    Public Shared Sub DuplicateFilter(ByVal filter As SmartPlaylist2)
        CreateFilter(filter, filter.GetDisplayName())
    End Sub

    Public Shared Function CreateFilter(ByVal oldFilter As SmartPlaylist2) As SmartPlaylist2
        Return CreateFilter(oldFilter, Nothing)
    End Function

    Private Shared Function CreateFilter(ByVal oldFilter As SmartPlaylist2, ByVal name As String) As SmartPlaylist2
        Dim filter As SmartPlaylist2
        ' copyNumber starts at 1 only when copying without a name, so there the first candidate
        ' suffix is " (2)"; a brand-new filter starts at 0 and becomes "Filter (1)".
        Dim copyNumber As Integer = If(oldFilter Is Nothing OrElse name IsNot Nothing, 0, 1)
        Dim filterName As String
        Dim newFile As FilePath2
        Dim exists As Boolean
        Do
            copyNumber += 1
            ' Examples: DuplicateFilter on "Rock" tries "Rock", then "Rock (2)";
            ' CreateFilter(Nothing) tries "Filter (1)", then "Filter (2)"; CreateFilter on "Rock"
            ' starts at "Rock (2)". Display names are compared case-insensitively.
            filterName = If(name, If(oldFilter Is Nothing, "Filter", oldFilter.GetDisplayName())) & If(name IsNot Nothing AndAlso copyNumber = 1, "", " (" & CStr(copyNumber) & ")")
            exists = False
            For Each existing As SmartPlaylist2 In LoadFilters()
                If String.Compare(existing.GetDisplayName(), filterName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    exists = True
                    Exit For
                End If
            Next
        Loop While exists

        newFile = TempFiles.ResolveFile(GetFilterFolder(), filterName & ".xautopf")
        ' New and duplicated filters are built fresh and take only layout and rules from the
        ' source. An unnamed copy instead copies the source file to newFile through yqg and loads
        ' it. Either way the file goes in the root folder.
        If oldFilter Is Nothing OrElse name IsNot Nothing Then
            Dim newFilter As SmartPlaylist2 = New SmartPlaylist2()
            newFilter.__nfea56110e4032ae24d9a3db4(filterName)
            newFilter.acrx = LibraryFilter.MusicLibrary
            newFilter.SetQuery(New PlaylistCriteria())
            filter = newFilter
            filter.Location.Source = newFile
            If oldFilter IsNot Nothing Then
                filter.SetLayout(oldFilter.GetLayout())
                filter.GetQuery().Rules = oldFilter.GetQuery().Rules
            End If

            filter.Save()
        Else
            FileServices.FileServices.FileService.yqg(oldFilter.Location.Source, newFile, True, False)
            filter = New SmartPlaylist2(newFile)
        End If

        ' Clearing the cache makes the next lookup reread the folder, so the new file is included.
        _filters = Nothing
        Return filter
    End Function

    Public Shared Sub DeleteFilter(ByVal filter As SmartPlaylist2)
        filter.Remove()
        _filters = Nothing
    End Sub

    Public Shared Function RenameFilter(ByVal filter As SmartPlaylist2, ByVal newName As String) As Boolean
        Dim newFile As FilePath2 = TempFiles.ResolveFile(filter.GetPath().GetDirectory(), newName & filter.GetPath().GetExtension())
        Dim success As Boolean = FileServices.FileServices.FileService.yqh(filter.GetPath(), newFile, True)

        ' The name and Location.Source change only when yqh reports success, so a failed rename
        ' leaves the object as it was.
        If success Then
            filter.__nfea56110e4032ae24d9a3db4(newName)
            filter.Location.Source = newFile
        End If

        Return success
    End Function

    Public Delegate Sub ChangeHandler()
End Class
