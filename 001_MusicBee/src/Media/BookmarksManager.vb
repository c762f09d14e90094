' Keeps a shared, lazily loaded array of bookmarks, each a media URL with a description and
' optional start and end times, and stores it in a binary file under the application data path.
' Every public method takes resourceLock, loads the array on first use, and rewrites the whole
' file after a change. GetFiles hands bookmarks out as media files whose FileTempId tag holds the
' array index, and RemoveBookmark and UpdateBookmark use that tag to find the entry again.
' StartBookmark appends an entry and marks it active until EndBookmark sets its end time. Removed
' entries are blanked in place so indices stay stable, and Save leaves them out of the file.
#Region "Imports"
Imports System.IO

#End Region

Namespace Media
  Class BookmarksManager
#Region "Types"
    ''' <summary>
    ''' One bookmark entry; a TimePoint of zero or less means no start or end bound.
    ''' </summary>
    Private Class BookmarkLink
      Public Sub New()
      End Sub
      Public Sub New(ByVal url As Url, ByVal description As String, ByVal startTime As TimePoint, ByVal endTime As TimePoint)
        Me.Url = url
        Me.Description = description
        Me.StartTime = startTime
        Me.EndTime = endTime
      End Sub

      Public Url As Url
      Public Description As String
      Public StartTime As TimePoint
      Public EndTime As TimePoint
    End Class
#End Region

#Region "Private Fields"
    ''' <summary>
    ''' Nothing means not yet loaded; every caller checks this inside the lock before use.
    ''' </summary>
    Private Shared bookmarks() As BookmarkLink = Nothing
    Private Shared resourceLock As Object = New Object
    ''' <summary>
    ''' Index in bookmarks of the entry StartBookmark appended, or -1 when none is in progress.
    ''' </summary>
    Private Shared activeBookmarkId As Integer = -1
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Reads the layout Save writes: Int32 version, Int32 count, then per entry a URL string, a
    ''' description string, start milliseconds and end milliseconds.
    ''' </summary>
    Private Shared Sub Initialise()
      Dim bookmarksFileLocation As Url = FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "bookmarks.dat")
      Try
        If Not Win32.NativeIO.File.Exists(bookmarksFileLocation) Then
          bookmarks = {}
          Exit Sub
        End If
        Using fs As FileStream = Win32.NativeIO.File.OpenReadStream(bookmarksFileLocation, FileShare.Read, FileOptions.SequentialScan, False)
          Using br As BinaryReader = New BinaryReader(fs)
            Dim versionNo As Integer = br.ReadInt32
            Dim count As Integer = br.ReadInt32
            ' A count of 0 gives ReDim(-1), an empty array; a count of 3 gives slots 0 to 2.
            ReDim bookmarks(count - 1)
            For i As Integer = 0 To count - 1
              Dim bookmark As New BookmarkLink
              bookmark.Url = New Url(br.ReadString)
              bookmark.Description = br.ReadString
              bookmark.StartTime = New TimePoint(br.ReadInt32)
              bookmark.EndTime = New TimePoint(br.ReadInt32)
              bookmarks(i) = bookmark
            Next
            br.Close()
          End Using
        End Using
      Catch
        ' On a failed read the slots already filled are kept and unfilled null slots dropped, so
        ' count 5 failing on the third entry leaves 2 bookmarks.
        If bookmarks Is Nothing Then bookmarks = {} Else bookmarks = Array.FindAll(bookmarks, Function(b) b IsNot Nothing)
      End Try
    End Sub

#End Region

#Region "Internal Methods"
    Public Shared Function IsBookmarkStarted() As Boolean
      SyncLock resourceLock
        Return Not activeBookmarkId = -1
      End SyncLock
    End Function
    Public Shared Function GetFiles() As List(Of MediaFile)
      SyncLock resourceLock
        If bookmarks Is Nothing Then Initialise()
        Dim outputFiles As New List(Of MediaFile)(bookmarks.Length)
        For i As Integer = 0 To bookmarks.Length - 1
          Dim bookmark As BookmarkLink = bookmarks(i)
          ' Blanked entries are skipped, but i is still used as the id so FileTempId matches the
          ' array slot.
          If bookmark.Url.IsEmpty Then Continue For
          Dim file As MediaFile = FileManager.GetFile(bookmark.Url).Clone
          file(TagCode.FileTempId) = i.ToString
          file(TagCode.Comment) = bookmark.Description
          If file.IsVirtualFile Then
            Dim trackNo As Integer
            ' Track numbers are one-based in the tag, so track "3" asks the cue sheet for index 2.
            If Integer.TryParse(file(TagCode.TrackNo), trackNo) AndAlso trackNo > 0 Then file = CueSheetManager.GetFile(file, trackNo - 1)
            file(TagCode.FileCueSheet) = ""
          End If
          file(TagCode.RememberPlaybackPosition) = ""
          ' A start of 90000 ms becomes "90000"; zero or negative becomes an empty tag, meaning
          ' play from the file's own start.
          file(TagCode.PlaybackStartTime) = If(bookmark.StartTime <= TimePoint.Zero, "", bookmark.StartTime.MilliSeconds.ToString)
          file(TagCode.PlaybackEndTime) = If(bookmark.EndTime <= TimePoint.Zero, "", bookmark.EndTime.MilliSeconds.ToString)
          outputFiles.Add(file)
        Next
        Return outputFiles
      End SyncLock
    End Function
    Public Shared Sub StartBookmark(ByVal file As MediaFile, ByVal startTime As TimePoint)
      SyncLock resourceLock
        If bookmarks Is Nothing Then Initialise()
        ' Grows the array by one: length 4 becomes 5, and the new slot 4 becomes the active
        ' bookmark.
        ReDim Preserve bookmarks(bookmarks.Length)
        activeBookmarkId = bookmarks.Length - 1
        bookmarks(activeBookmarkId) = New BookmarkLink(file.Url, "", startTime, TimePoint.Zero)
        Save()
      End SyncLock
    End Sub
    Public Shared Sub EndBookmark(ByVal endTime As TimePoint)
      SyncLock resourceLock
        If Not activeBookmarkId = -1 Then
          ' An end time of zero leaves EndTime at Zero, but the active marker is still cleared.
          If Not endTime = TimePoint.Zero Then
            bookmarks(activeBookmarkId).EndTime = endTime
            Save()
          End If
          activeBookmarkId = -1
        End If
      End SyncLock
    End Sub
    Public Shared Sub RemoveBookmark(ByVal deletedBookmarkFile As MediaFile)
      SyncLock resourceLock
        If bookmarks Is Nothing Then Initialise()
        Dim bookmarkId As Integer
        ' The id is only valid against the array GetFiles read; a tag that is not a number is
        ' ignored.
        If Integer.TryParse(deletedBookmarkFile(TagCode.FileTempId), bookmarkId) Then
          bookmarks(bookmarkId).Url = Url.Empty
          Save()
        End If
      End SyncLock
    End Sub
    Public Shared Sub UpdateBookmark(ByVal file As MediaFile)
      SyncLock resourceLock
        If bookmarks Is Nothing Then Initialise()
        Dim bookmarkId As Integer
        If Integer.TryParse(file(TagCode.FileTempId), bookmarkId) Then
          bookmarks(bookmarkId).Description = file(TagCode.Comment)
          Integer.TryParse(file.GetTagValue(TagCode.PlaybackStartTime), bookmarks(bookmarkId).StartTime)
          ' An end tag that does not parse clears the end bound to Zero.
          If Not Integer.TryParse(file.GetTagValue(TagCode.PlaybackEndTime), bookmarks(bookmarkId).EndTime) Then
            bookmarks(bookmarkId).EndTime = TimePoint.Zero
          End If
          Save()
        End If
      End SyncLock
    End Sub
    Public Shared Sub RenameUrls(ByVal fromTo As List(Of KeyValuePair(Of Url, Url)))
      SyncLock resourceLock
        If bookmarks Is Nothing Then Initialise()
        If bookmarks.Length = 0 Then Exit Sub
        Dim somethingDone As Boolean = False
        For Each kvp As KeyValuePair(Of Url, Url) In fromTo
          ' Pairs are applied in list order over all entries, so A→B followed by B→C moves A's
          ' bookmarks to C.
          For i As Integer = bookmarks.Length - 1 To 0 Step -1
            If bookmarks(i).Url = kvp.Key Then
              somethingDone = True
              bookmarks(i).Url = kvp.Value
            End If
          Next
        Next
        ' The file is only rewritten when at least one URL matched.
        If somethingDone Then Save()
      End SyncLock
    End Sub

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Called by the methods above while they hold resourceLock; blanked entries are left out, so
    ''' the next load renumbers the remaining ones from 0.
    ''' </summary>
    Private Shared Sub Save()
      Try
        Dim bookmarkList As New List(Of BookmarkLink)
        For i As Integer = 0 To bookmarks.Length - 1
          If bookmarks(i).Url.IsEmpty Then Continue For
          bookmarkList.Add(bookmarks(i))
        Next
        Dim bookmarksFileLocation As Url = FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "bookmarks.dat")
        Try
        Finally
          ' FileMode.Create replaces any existing file with the new contents.
          Using fs As FileStream = Win32.NativeIO.File.OpenWriteStream(bookmarksFileLocation, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None, 4096, False)
            Using bw As BinaryWriter = New BinaryWriter(fs)
              bw.Write(1)
              bw.Write(bookmarkList.Count)
              For Each bookmark As BookmarkLink In bookmarkList
                bw.Write(bookmark.Url.ToString)
                bw.Write(bookmark.Description)
                bw.Write(bookmark.StartTime.MilliSeconds)
                bw.Write(bookmark.EndTime.MilliSeconds)
              Next
            End Using
          End Using
        End Try
      Catch
      End Try
    End Sub
#End Region
  End Class
End Namespace
