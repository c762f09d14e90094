''' <summary>
''' Pairs a content layout with an optional custom view name, and bundles that view with the fields,
''' sort, grouping and per-layout options of a view configuration. An empty custom name is stored as
''' Nothing, so IsStandardArtworkLayout needs only a Nothing check. FromListType maps older list
''' kinds onto layouts.
''' </summary>
Friend Structure ContentView
    Public ReadOnly Layout As ContentLayout
    Public ReadOnly CustomViewName As String

    Public Sub New(ByVal layout As ContentLayout)
        Me.Layout = layout
    End Sub

    Public Sub New(ByVal layout As ContentLayout, ByVal customViewName As String)
        Me.Layout = layout
        ' Storing "" as Nothing gives one form for "no custom view"; the one-argument constructor
        ' leaves the field at its default Nothing as well.
        Me.CustomViewName = If(String.IsNullOrEmpty(customViewName), Nothing, customViewName)
    End Sub

    Public ReadOnly Property IsStandardArtworkLayout() As Boolean
        Get
            Return (Me.Layout = ContentLayout.Artwork) AndAlso (Me.CustomViewName Is Nothing)
        End Get
    End Property

    Public Shared Function FromListType(ByVal value As MediaListType) As ContentView
        Dim result As ContentLayout
        Select Case value
            Case MediaListType.SmallAlbumAndTracks : result = ContentLayout.AlbumAndTracks
            Case MediaListType.Thumbnail : result = ContentLayout.NowPlaying
            ' Every list type other than the two named above falls back to the track-detail
            ' layout.
            Case Else : result = ContentLayout.TrackDetail
        End Select
        Return New ContentView(result)
    End Function
End Structure

Friend Class ContentViewConfiguration
    Public ContentView As ContentView
    Public Fields As Media.Field()
    Public SortOverride As Media.DefinedSortOrder
    Public SortColumns As ColumnSortOrder()
    Public GroupingField As Media.TagCode
    Public ConsolidateAlbums As Boolean
    Public CustomTrackDetailLayout As Settings.TrackDetailLayoutOptions
    Public CustomAlbumAndTracksLayout As Settings.AlbumAndTracksLayoutOptions
    Public CustomArtworkLayout As Settings.ArtworkLayoutOptions

    Public Sub New(ByVal layout As ContentLayout)
        ContentView = New ContentView(layout)
    End Sub

    Public Sub New(ByVal view As ContentView)
        ContentView = view
    End Sub
End Class
