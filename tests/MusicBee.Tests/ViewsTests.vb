Imports System.Threading
Imports MusicBee.Media
Imports Xunit

''' <summary>
''' The track list of the main window (MediaListView).
''' </summary>
Public Class ViewsTests

    Private Shared Function NewTrack(ByVal artist As String, ByVal title As String) As MediaFile
        Dim file As New MediaFile()
        file(TagCode.Artist) = artist
        file(TagCode.Title) = title
        Return file
    End Function

    Private Shared Function DisplayedCount(ByVal list As MediaListView) As Integer
        Return DirectCast(list, IMediaFileGrid).GetDisplayedFiles().Count
    End Function

    ''' <summary>
    ''' Waits for the list's loading thread to show the count, or for the time to run out.
    ''' </summary>
    Private Shared Function WaitForCount(ByVal list As MediaListView, ByVal count As Integer) As Integer
        Dim deadline As Date = Date.UtcNow.AddSeconds(10)
        Do While DisplayedCount(list) <> count AndAlso Date.UtcNow < deadline
            Thread.Sleep(20)
        Loop
        Return DisplayedCount(list)
    End Function

    ''' <summary>
    ''' A filter typed in the search box reaches the list as ApplyTextSearchFilter: the list then
    ''' shows only the tracks whose tags hold the text, and an empty filter shows them all again.
    ''' </summary>
    <Fact>
    Public Sub SearchTextNarrowsTheTrackList()
        ' The start builds the shared fonts before any view is created.
        Fonts.Initialise()
        Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
            Dim tracks As New List(Of MediaFile) From {
                NewTrack("The Beatles", "Let It Be"),
                NewTrack("Nina Simone", "Feeling Good"),
                NewTrack("The Beatles", "Yesterday")}
            Dim loaded As New ManualResetEvent(False)
            list.LoadFiles(tracks, False, False, Nothing, Sub() loaded.Set())
            Assert.True(loaded.WaitOne(10000))
            Assert.Equal(3, DisplayedCount(list))

            list.ApplyTextSearchFilter("beatles")
            Assert.Equal(2, WaitForCount(list, 2))
            Assert.All(DirectCast(list, IMediaFileGrid).GetDisplayedFiles(), Sub(file) Assert.Equal("The Beatles", file(TagCode.Artist)))

            list.ApplyTextSearchFilter("")
            Assert.Equal(3, WaitForCount(list, 3))
        End Using
    End Sub

    ''' <summary>
    ''' The Time column shows each track's length as m:ss (a plain field, not a virtual tag).
    ''' </summary>
    <Fact>
    Public Sub TimeColumnShowsTheTrackLength()
        Fonts.Initialise()
        Using list As New MediaListView(PanelContainer.None, ControlClassId.Control)
            list.Settings = New MediaListViewSettings With {
                .ListType = MediaListType.TrackDetail,
                .Fields = {Fields.GetValue(TagCode.Title), Fields.GetValue(TagCode.FileDuration)},
                .SortColumns = New ColumnSortOrder() {}}
            list.UpdateConfiguration()
            Dim track As MediaFile = NewTrack("Nina Simone", "Feeling Good")
            track.Duration = New Duration(65000)
            Dim loaded As New ManualResetEvent(False)
            list.LoadFiles(New List(Of MediaFile) From {track}, False, False, Nothing, Sub() loaded.Set())
            Assert.True(loaded.WaitOne(10000))
            Assert.Equal("1:05", New Controls.ListView.ListViewSubItem(list, 0, 1).Text)
        End Using
    End Sub

End Class
