' Defines a radio-style playlist built as a mix of several smart playlists, plus a comparer that
' orders playlists by folder and name. A radio playlist is stored as a main file holding an
' optional filter query, with one sibling file per criterion named after the main file plus "_0",
' "_1" and so on. LoadCriteria reads these files lazily the first time any view or file request
' needs them. Save rewrites all of them from memory. GetFiles draws a limited number of tracks
' from each criterion in shuffled order, keeping a minimum gap between equal artists. It avoids
' tracks already handed out, tracked in state that persists on the instance between calls.
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace Media
Friend NotInheritable Class PlaylistNameComparer
    Inherits Comparer(Of PlaylistInfo)

    ''' <summary>
    ''' Playlists directly in the root playlist folder sort after any in subfolders. Two root
    ''' playlists compare by name with Windows logical ordering, so "Mix 2" sorts before "Mix 10".
    ''' Two non-root playlists compare by Url(RootFolderPath).
    ''' </summary>
    Public Overrides Function Compare(playlist1 As PlaylistInfo, playlist2 As PlaylistInfo) As Integer
        If playlist1.Url.FolderPath = Library.Playlists.RootFolderPath Then
            If playlist2.Url.FolderPath <> Library.Playlists.RootFolderPath Then
                Return 1
            Else
                Return Win32.StrCmpLogicalW(playlist1.Name, playlist2.Name)
            End If
        ElseIf playlist2.Url.FolderPath = Library.Playlists.RootFolderPath Then
            Return -1
        Else
            Return Win32.StrCmpLogicalW(playlist1.Url(Library.Playlists.RootFolderPath), playlist2.Url(Library.Playlists.RootFolderPath))
        End If
    End Function
End Class


Friend NotInheritable Class RadioPlaylist
    Inherits PlaylistInfo

    ''' <summary>
    ''' The number of most recently picked artists that a new pick should differ from; 0 skips the
    ''' check entirely.
    ''' </summary>
    Public MinimumArtistGap As Integer
    Public ShuffleEntireMix As Boolean
    ''' <summary>
    ''' Loaded from the numbered sibling files; each criterion's Query.LimitCount sets how many
    ''' tracks it contributes per GetFiles call.
    ''' </summary>
    Public ReadOnly Criteria As New List(Of SmartPlaylist)
    ''' <summary>
    ''' Passed to every criterion's GetFiles. It is Nothing when the main file is empty, which is
    ''' also how Save stores a missing filter.
    ''' </summary>
    Public Filter As Media.Query

    Sub New()
        Format = PlaylistFormat.Radio
    End Sub

    ''' <summary>
    ''' Builds the ".xradiopf" file URL in the given folder and registers the new playlist with the
    ''' library. The url constructor below only wraps an existing file and registers nothing.
    ''' </summary>
    Sub New(folder As FolderLocation, name As String)
        ContentLocation = New ContentLocation(ContentType.Playlist, FileLocation.BuildUrl(folder, FileLocation.GetLocalFilename(name & ".xradiopf")))
        Me.nameValue = name
        Library.Playlists.Create(Me)
        Format = PlaylistFormat.Radio
        FolderType = FolderType.SubFolder
    End Sub

    Sub New(url As Url)
        ContentLocation = New ContentLocation(ContentType.Playlist, url)
        nameValue = url.FilenameWithoutExtension
        Format = PlaylistFormat.Radio
        FolderType = FolderType.SubFolder
    End Sub

    ''' <summary>
    ''' This override and most below return fixed values or ignore sets. The playlist's content is
    ''' always computed from its criteria, never edited or sorted directly.
    ''' </summary>
    Public Overrides ReadOnly Property AllowCustomFields As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property AllowCustomSorting As Boolean
        Get
            Return False
        End Get
    End Property

    Private criteriaLoaded As Boolean = False

    ''' <summary>
    ''' Runs once per instance. View, grouping, artist gap and whole-mix shuffle are not stored in
    ''' the main file; they are read back from the first criterion, where Save copies them.
    ''' </summary>
    Private Sub LoadCriteria()
        If Not criteriaLoaded Then
            If Win32.NativeIO.File.GetFileInformation(ContentLocation.Url).Length = 0 Then
                Filter = Nothing
            Else
                Filter = New SmartPlaylist(ContentLocation.Url).Query
            End If


            Dim smartPLs As New List(Of Url)(Win32.NativeIO.Directory.GetUrls(ContentLocation.Url.FolderPath, ContentLocation.Url.Filename & "_*", Win32.DirectorySearchOption.TopDirectoryOnly, True))
            ' Logical ordering keeps "_2" before "_10", so criteria load in the same index order
            ' Save wrote them.
            smartPLs.Sort(New FilenameComparer)
            For Each smartPL As Url In smartPLs
                Criteria.Add(New SmartPlaylist(smartPL))
            Next

            If Criteria.Count = 0 Then
                ' With no criteria there is nothing to read settings from, so a default large
                ' layout is used.
                viewValue = New ContentView(ContentLayout.Large)
            Else
                viewValue = Criteria(0).View
                viewGrouping = Criteria(0).ArtworkGrouping
                MinimumArtistGap = Criteria(0).MinimumArtistGap
                ShuffleEntireMix = Criteria(0).ShuffleEntireMix
            End If
            criteriaLoaded = True
        End If
    End Sub

    Public Overrides Property Description As String
        Get
            Return ""
        End Get
        Set(value As String)
            Return
        End Set
    End Property

    Public Overrides Property SaveStaticCopy As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
            Return
        End Set
    End Property

    Public Overrides Property FieldGroups As List(Of KeyValuePair(Of String, List(Of Field)))
        Get
            Return Nothing
        End Get
        Set(value As List(Of KeyValuePair(Of String, List(Of Field))))
            Return
        End Set
    End Property

    Public Overrides Property SortOverride As DefinedSortOrder
        Get
            Return DefinedSortOrder.None
        End Get
        Set(value As DefinedSortOrder)
            Return
        End Set
    End Property

    Public Overrides Property SortingFields As FieldSortOrder()
        Get
            Return Nothing
        End Get
        Set(value As FieldSortOrder())
            Return
        End Set
    End Property

    Public Overrides Property GroupingField As TagCode
        Get
            Return TagCode.None
        End Get
        Set(value As TagCode)
            Return
        End Set
    End Property

    Public Overrides Property ConsolidateAlbums As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
            Return
        End Set
    End Property

    Public Overrides Property View As ContentView
        Get
            LoadCriteria()
            Return viewValue
        End Get
        Set(value As ContentView)
            LoadCriteria()
            viewValue = value
        End Set
    End Property

    Public Overrides Property ArtworkGrouping As PictureFileGrouping
        Get
            LoadCriteria()
            Return viewGrouping
        End Get
        Set(value As PictureFileGrouping)
            LoadCriteria()
            viewGrouping = value
        End Set
    End Property

    Public Overrides ReadOnly Property IsWriteable As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub LoadHeader()
        Return
    End Sub

    Public Overrides Function GetFolders() As List(Of FolderInfo)
        Return New List(Of FolderInfo)
    End Function

    Public Overrides Function IsInList(file As MediaFile) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The requested sort order is ignored, because the mix's order comes from shuffling; the retry
    ''' counter starts at zero.
    ''' </summary>
    Public Overrides Function GetFiles(Optional sortingOrder As SortOrder = SortOrder.None) As List(Of MediaFile)
        Return GetFiles(0)
    End Function

    ''' <summary>
    ''' Persists across calls so that successive batches avoid repeating tracks. It is cleared by
    ''' GetFiles(includeSubFolders), by Save, and before each retry.
    ''' </summary>
    Private ReadOnly allRetrievedFiles As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Grows across calls, so the artist gap check also spans the end of the previous batch.
    ''' </summary>
    Private ReadOnly artistHistory As New List(Of String)

    ''' <summary>
    ''' retryCount is ByRef so the recursive retry below sees the incremented value and stops after
    ''' three attempts. Any exception is logged, and the tracks gathered so far are returned.
    ''' </summary>
    Private Overloads Function GetFiles(ByRef retryCount As Integer) As List(Of MediaFile)
        Dim files As New List(Of MediaFile)
        Try
            LoadCriteria()

            Dim retrievedFiles As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
            Dim criteriaHaveFiles As Boolean = False
            For criteriaIndex As Integer = 0 To Criteria.Count - 1
                Dim criterion As SmartPlaylist = Me.Criteria(criteriaIndex)
                Dim limitCount As Integer = criterion.Query.LimitCount
                If limitCount <= 0 Then Continue For
                ' The URL is re-pointed to match its current index before files are fetched from
                ' the criterion.
                criterion.ContentLocation.Url = ContentLocation.Url & "_" & criteriaIndex
                Dim criteriaFiles As List(Of MediaFile) = criterion.GetFiles(Filter)
                If criteriaFiles.Count = 0 Then Continue For
                criteriaHaveFiles = True
                ' retrievedFiles tracks only what this criterion has contributed.
                ' allRetrievedFiles tracks picks across all criteria and calls.
                retrievedFiles.Clear()
                ' A criterion with no shuffle mode still gets random order. Album grouping
                ' shuffles whole albums rather than single tracks.
                Dim criteriaPlayingList As New PlayingListManager(criteriaFiles, True, If(criterion.Shuffle = ShuffleMode.None, ShuffleMode.Random, criterion.Shuffle), criterion.ShuffleSameArtistBias, If(criterion.Query.GroupByAlbum, ShuffleByMode.Album, ShuffleByMode.Track), RepeatMode.None)
                Dim availableFilesIndex As Integer = 0
                Dim availableFiles As List(Of MediaFile) = criteriaPlayingList.GetAllFiles()
                Dim availableFilesShuffleCount As Integer = 0
                While limitCount > 0
                    If availableFiles.Count = 0 Then
                        criteriaFiles = criterion.GetFiles(Filter)
                        ' When this criterion has yielded at least as many tracks as it now
                        ' matches, its history resets. Every matching track not taken in the
                        ' current pass is then made eligible again by removing it from
                        ' allRetrievedFiles.
                        If criteriaFiles.Count <= retrievedFiles.Count Then retrievedFiles.Clear()
                        For Each file As MediaFile In criteriaFiles
                            Dim fileUrl As Url = FileManager.GetFileUrl(file)
                            If Not retrievedFiles.Contains(fileUrl) Then
                                allRetrievedFiles.Remove(fileUrl)
                            End If
                        Next
                        availableFilesIndex = 0
                        availableFiles = New PlayingListManager(criteriaFiles, True, If(criterion.Shuffle = ShuffleMode.None, ShuffleMode.Random, criterion.Shuffle), criterion.ShuffleSameArtistBias, If(criterion.Query.GroupByAlbum, ShuffleByMode.Album, ShuffleByMode.Track), RepeatMode.None).GetAllFiles()
                    End If
                    Dim availableFile As MediaFile = Nothing
                    ' Tries up to 32 candidates with album grouping, otherwise 16, in search of
                    ' one whose artist passes the gap check. The last candidate is accepted even
                    ' if it fails. Example: with MinimumArtistGap 2 and history ending "A, B",
                    ' artist "a" is rejected and the next index tried. Blank artists always pass.
                    For j As Integer = If(criterion.Query.GroupByAlbum, 32, 16) To 1 Step -1
                        If availableFilesIndex >= availableFiles.Count Then
                            availableFilesIndex = 0
                            ' Each wrap past the end counts as one full pass over the shuffled
                            ' list.
                            availableFilesShuffleCount += 1
                        End If
                        availableFile = availableFiles(availableFilesIndex)
                        Dim isValid As Boolean = True
                        Dim artist As String = availableFile(TagCode.Artist)
                        If artist.Length > 0 Then
                            For k As Integer = 1 To MinimumArtistGap
                                If artistHistory.Count - k < 0 Then Exit For
                                If String.Compare(artist, artistHistory(artistHistory.Count - k), StringComparison.OrdinalIgnoreCase) = 0 Then
                                    isValid = False
                                    Exit For
                                End If
                            Next
                        End If
                        If isValid OrElse j = 1 Then Exit For
                        availableFilesIndex += 1
                    Next
                    Dim availableFilesUrl As Url = FileManager.GetFileUrl(availableFile)
                    If allRetrievedFiles.Contains(availableFilesUrl) Then
                        ' After 8 consecutive wraps without finding an unused track, this
                        ' criterion stops contributing and the loop moves to the next criterion.
                        If availableFilesShuffleCount >= 8 Then
                            Exit While
                        ElseIf availableFilesIndex < availableFiles.Count Then
                            availableFiles.RemoveAt(availableFilesIndex)
                        End If
                    Else
                        ' A fresh pick resets the pass counter. Tracks with no album are handled
                        ' singly even when grouping by album.
                        availableFilesShuffleCount = 0
                        If Not criterion.Query.GroupByAlbum OrElse Not availableFile.AlbumHasValue Then
                            ' The last needed pick is left in the list, since the loop ends right
                            ' after it.
                            If limitCount > 1 AndAlso availableFilesIndex < availableFiles.Count Then availableFiles.RemoveAt(availableFilesIndex)
                            artistHistory.Add(availableFile(TagCode.Artist))
                            files.Add(availableFile)
                            retrievedFiles.Add(availableFilesUrl)
                            allRetrievedFiles.Add(availableFilesUrl)
                            limitCount -= 1
                        Else
                            Dim availableFilesAlbumId As Long = availableFile.AlbumUniqueId
                            ' The whole album is taken from criteriaFiles, so limitCount can go
                            ' below zero. Example: with 3 picks remaining and a 10-track album,
                            ' all 10 are added and limitCount ends at -7.
                            For k As Integer = 0 To criteriaFiles.Count - 1
                                If criteriaFiles(k).AlbumUniqueId = availableFilesAlbumId Then
                                    artistHistory.Add(criteriaFiles(k)(TagCode.Artist))
                                    files.Add(criteriaFiles(k))
                                    retrievedFiles.Add(FileManager.GetFileUrl(criteriaFiles(k)))
                                    allRetrievedFiles.Add(FileManager.GetFileUrl(criteriaFiles(k)))
                                    limitCount -= 1
                                End If
                            Next
                            If limitCount > 0 Then
                                Dim indicesToRemove As New List(Of Integer)
                                For k As Integer = 0 To availableFiles.Count - 1
                                    If availableFiles(k).AlbumUniqueId = availableFilesAlbumId Then indicesToRemove.Add(k)
                                Next
                                ' Indices are removed from highest to lowest so earlier indices
                                ' stay valid while the list shrinks.
                                For k As Integer = indicesToRemove.Count - 1 To 0 Step -1
                                    availableFiles.RemoveAt(indicesToRemove(k))
                                Next
                            End If
                        End If
                    End If
                    availableFilesIndex += 1
                End While
            Next
            ' A criterion had matches but nothing new could be picked, because everything was
            ' already used. Clearing the shared history and retrying lets previously played tracks
            ' be picked again.
            If files.Count = 0 AndAlso criteriaHaveFiles AndAlso retryCount < 3 Then
                allRetrievedFiles.Clear()
                retryCount += 1
                Return GetFiles(retryCount)
            End If

            If ShuffleEntireMix Then
                ' Shuffles the combined result so tracks from different criteria interleave
                ' instead of arriving grouped by criterion.
                files = New PlayingListManager(files, True, ShuffleMode.Random, 0, ShuffleByMode.Track, RepeatMode.None).GetAllFiles()
            End If
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
        Return files
    End Function

    Private Class FilenameComparer
        Implements IComparer(Of Url)

        ''' <summary>
        ''' Not used by Compare below.
        ''' </summary>
        Public Shared OrdinalIgnoreCase As New FolderLocationComparer

        Public Function Compare(url1 As Url, url2 As Url) As Integer Implements IComparer(Of Url).Compare
            ' Logical ordering compares embedded numbers by value, so "_10" sorts after "_9".
            Return Win32.StrCmpLogicalW(url1, url2)
        End Function
    End Class

    Public Overrides Function GetFiles(includeSubFolders As Boolean) As List(Of MediaFile)
        ' Clears the shared history first, so this call starts a fresh mix that may repeat tracks
        ' returned by earlier calls.
        allRetrievedFiles.Clear()
        Return GetFiles(SortOrder.None)
    End Function

    Public Overrides Sub Save()
        If Filter Is Nothing Then
            ' An empty main file stands for no filter, which LoadCriteria reads back as Filter =
            ' Nothing.
            StorageManager.CreateFile(ContentLocation.Url)
        Else
            Dim smartPL As New SmartPlaylist
            smartPL.ContentLocation = ContentLocation
            smartPL.Query = Filter
            smartPL.Save()
        End If
        ' Existing criterion files are deleted before rewriting. A removed criterion therefore
        ' leaves no stale file, and the rest are renumbered from "_0".
        For Each url As Url In Win32.NativeIO.Directory.GetUrls(ContentLocation.Url.FolderPath, ContentLocation.Url.Filename & "_*", Win32.DirectorySearchOption.TopDirectoryOnly, True)
            Win32.NativeIO.File.Delete(url, True)
        Next
        For i As Integer = 0 To Criteria.Count - 1
            Dim criterion As SmartPlaylist = Me.Criteria(i)
            criterion.ContentLocation.Url = ContentLocation.Url & "_" & i
            ' The shared settings are copied onto every criterion, because LoadCriteria reads them
            ' back from the first one.
            criterion.View = viewValue
            criterion.ArtworkGrouping = viewGrouping
            criterion.MinimumArtistGap = MinimumArtistGap
            criterion.ShuffleEntireMix = ShuffleEntireMix
            criterion.Save()
        Next
        allRetrievedFiles.Clear()
    End Sub

    Public Overrides Sub Save(files As List(Of MediaFile))
        ' The file list is ignored; only the filter and the criteria are persisted.
        Save()
    End Sub

    Public Overrides Sub Rename(newName As String)
        ' Each criterion file is renamed to newName plus its own extension before the base class
        ' renames the main file.
        For Each urlLastPart As Url In Win32.NativeIO.Directory.GetUrls(ContentLocation.Url.FolderPath, ContentLocation.Url.Filename & "_*", Win32.DirectorySearchOption.TopDirectoryOnly, True)
            Dim newUrl As Url = urlLastPart
            newUrl.Filename = newName & newUrl.FilenameExtension
            MassStorage.MoveFile(urlLastPart, newUrl)
        Next
        MyBase.Rename(newName)
    End Sub

    Public Overrides Sub RenameFolder(fromPath As FolderLocation, toPath As FolderLocation, exceptions As List(Of Url))
        Return
    End Sub

    Public Overrides Function RenameFiles(fromTo As IList(Of KeyValuePair(Of Url, Url))) As Boolean
        Return False
    End Function

    Public Overrides Sub RemoveFiles(ParamArray files As MediaFile())
        Return
    End Sub

    Public Overrides Sub RemoveAt(index As Integer)
        Return
    End Sub

    Public Overrides Sub RemoveRange(indices As List(Of Integer))
        Return
    End Sub
End Class
End Namespace
