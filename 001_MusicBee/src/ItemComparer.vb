''' <summary>
''' Orders media files by a list of sort columns, then by disc and track number, then by title. One
''' constructor takes plain tag codes, all ascending. Another rewrites the requested columns to
''' follow the album grouping settings and appends album and album artist keys when they are
''' missing. BuildComparisons pairs each column with a comparison delegate and precomputes formatted
''' sort values for tags that gkl accepts. Compare then walks those delegates in order and reverses
''' the result for descending columns.
''' </summary>
Friend NotInheritable Class ItemComparer
    Inherits Comparer(Of MediaFile)

    ''' <summary>
    ''' 256 slots indexed by tag code value; each filled slot maps a track's InstanceId to its
    ''' sort-formatted text.
    ''' </summary>
    Private ReadOnly _valueCache() As Dictionary(Of Integer, String)  '---holds formatted values by tag---
    Private ReadOnly _sortColumns() As SortColumn
    Private ReadOnly _labelTag As String
    Private _comparisons() As ColumnComparison

    Public Sub New(ByVal tracks As IList(Of MediaFile), ByVal ParamArray codes As MusicBee.Media.TagCode())
        _valueCache = New Dictionary(Of Integer, String)(255) {}
        _sortColumns = New SortColumn(codes.Length - 1) {}
        For i As Integer = 0 To codes.Length - 1
            _sortColumns(i) = New SortColumn(codes(i), System.Windows.Forms.SortOrder.Ascending)
        Next
        BuildComparisons(tracks)
    End Sub

    Public Sub New(ByVal tracks As IList(Of MediaFile), ByVal fields As IList(Of SortColumn))
        _valueCache = New Dictionary(Of Integer, String)(255) {}
        Dim actualFields As New List(Of SortColumn)
        Dim containsFilePath As Boolean = False
        Dim containsAlbumArtist As Boolean = False
        If Not fields Is Nothing Then
            For Each field As SortColumn In fields
                ' Album and AlbumAndYear are replaced by grouping columns. With aima set this is
                ' FilePath ascending; otherwise it is Album plus Year, or Album plus aimb and aimc
                ' when they are non-zero, all in the requested direction. Rank columns are
                ' dropped.
                Select Case field.SortField
                    Case MusicBee.Media.TagCode.Album, MusicBee.Media.TagCode.AlbumAndYear
                        containsFilePath = True
                        If AlbumGroupingSettings.aima Then
                            actualFields.Add(New SortColumn(MusicBee.Media.TagCode.FilePath, System.Windows.Forms.SortOrder.Ascending))
                        Else
                            actualFields.Add(New SortColumn(MusicBee.Media.TagCode.Album, field.SortDirection))
                            If field.SortField = MusicBee.Media.TagCode.AlbumAndYear Then
                                actualFields.Add(New SortColumn(MusicBee.Media.TagCode.Year, field.SortDirection))
                            Else
                                If AlbumGroupingSettings.aimb <> 0 Then actualFields.Add(New SortColumn(AlbumGroupingSettings.aimb, field.SortDirection))
                                If AlbumGroupingSettings.aimc <> 0 Then actualFields.Add(New SortColumn(AlbumGroupingSettings.aimc, field.SortDirection))
                            End If
                        End If
                    Case MusicBee.Media.TagCode.AlbumArtist
                        containsAlbumArtist = True
                        actualFields.Add(New SortColumn(MusicBee.Media.TagCode.AlbumArtist, field.SortDirection))
                    Case MusicBee.Media.TagCode.Rank
                        '---no action---
                    Case Else
                        ' A FilePath column under aima already provides the grouping, so no
                        ' grouping columns are appended afterwards.
                        If field.SortField = MusicBee.Media.TagCode.FilePath AndAlso AlbumGroupingSettings.aima Then containsFilePath = True
                        actualFields.Add(field)
                End Select
            Next
        End If
        ' Example: with aima off, aimb and aimc zero and ExcludeArtistFromAlbumGrouping off, the
        ' fields [Artist descending] become [Artist descending, Album ascending, AlbumArtist
        ' ascending].
        If Not containsFilePath Then
            If AlbumGroupingSettings.aima Then
                actualFields.Add(New SortColumn(MusicBee.Media.TagCode.FilePath, System.Windows.Forms.SortOrder.Ascending))
            Else
                actualFields.Add(New SortColumn(MusicBee.Media.TagCode.Album, System.Windows.Forms.SortOrder.Ascending))
                If AlbumGroupingSettings.aimb <> 0 Then actualFields.Add(New SortColumn(AlbumGroupingSettings.aimb, System.Windows.Forms.SortOrder.Ascending))
                If AlbumGroupingSettings.aimc <> 0 Then actualFields.Add(New SortColumn(AlbumGroupingSettings.aimc, System.Windows.Forms.SortOrder.Ascending))
            End If
        End If
        If Not containsAlbumArtist AndAlso Not AlbumGroupingSettings.aima AndAlso Not AlbumGroupingSettings.ExcludeArtistFromAlbumGrouping Then actualFields.Add(New SortColumn(MusicBee.Media.TagCode.AlbumArtist, System.Windows.Forms.SortOrder.Ascending))
        _sortColumns = actualFields.ToArray
        BuildComparisons(tracks)
    End Sub

    Public Sub New(ByVal tracks As IList(Of MediaFile), ByVal fields As IList(Of SortColumn), ByVal labelTag As String)
        Me.New(tracks, fields)
        ' _labelTag is set after the delegated constructor has run BuildComparisons; only Compare
        ' reads it.
        _labelTag = labelTag
    End Sub

    Private Sub BuildComparisons(ByVal tracks As IList(Of MediaFile))
        ' Has one slot more than there are columns; the last slot holds the disc/track comparison
        ' that Compare always runs after the columns.
        _comparisons = New ColumnComparison(_sortColumns.Length) {}
        For i As Integer = 0 To _sortColumns.Length - 1
            Dim tc As MusicBee.Media.TagCode = _sortColumns(i).SortField
            ' Caching needs the track list. The cache is keyed by InstanceId, so Compare must only
            ' receive tracks from that list, or the dictionary lookup throws KeyNotFoundException.
            If Not tracks Is Nothing AndAlso TagReader.MediaCatalog.TagRegistry.gkl(tc) Then
                '---cache formatted values---
                Dim temp As New Dictionary(Of Integer, String)(tracks.Count)
                _valueCache(tc) = temp
                Dim index As Integer = TagReader.MediaCatalog.TagRegistry.gkm(tc)
                For Each track As MediaFile In tracks
                    temp(track.InstanceId) = track.GetFormattedValue(index, FormatMode.Sort)
                Next
                Select Case TagCache.GetDataType(tc)
                    Case MusicBee.DataType.Number
                        _comparisons(i) = AddressOf CompareNumbers
                    Case MusicBee.DataType.Date
                        _comparisons(i) = AddressOf CompareDates
                    Case Else
                        _comparisons(i) = AddressOf CompareText
                End Select
            Else
                ' Tags that are not cached, or have no track list, compare through the delegate
                ' that TrackComparer.albn returns for the tag.
                _comparisons(i) = TrackComparer.albn(tc)
            End If
        Next
        '---disc/track no---
        _comparisons(_sortColumns.Length) = TrackComparer.albn(MusicBee.Media.TagCode.DiscAndTrackNo)
    End Sub

    Public Overrides Function Compare(ByVal x As MediaFile, ByVal y As MediaFile) As Integer

        Dim val As Integer
        '---check label grouping, if specified---
        If Not _labelTag Is Nothing Then
            ' Tracks containing _labelTag sort first: x with it and y without gives 0 - 1 = -1.
            val = If(x.ContainsWord(_labelTag), 0, 1) - If(y.ContainsWord(_labelTag), 0, 1)
            If val <> 0 Then
                Return val
            End If
        End If

        '---compare the fields---
        For i As Integer = 0 To _comparisons.Length - 2
            val = _comparisons(i).Invoke(x, y, _sortColumns(i).SortField)
            If val <> 0 Then
                ' Direction applies to the columns only; the disc/track and title tie-breaks below
                ' always run ascending.
                Return If(_sortColumns(i).SortDirection <> System.Windows.Forms.SortOrder.Ascending, -val, val)
            End If
        Next

        '---compare disc/track no---
        val = _comparisons(_comparisons.Length - 1).Invoke(x, y, MusicBee.Media.TagCode.DiscAndTrackNo)
        Return If(val <> 0, val, FileServices.yem(x.GetTagValue(MusicBee.Media.TagCode.Title), y.GetTagValue(MusicBee.Media.TagCode.Title)))
    End Function

    '---compare string values---
    Private Function CompareText(ByVal x As MediaFile, ByVal y As MediaFile, ByVal tc As MusicBee.Media.TagCode) As Integer
        Return TrackComparer.albr(_valueCache(tc)(x.InstanceId), _valueCache(tc)(y.InstanceId), tc)
    End Function

    '---compare date values---
    Private Function CompareDates(ByVal x As MediaFile, ByVal y As MediaFile, ByVal tc As MusicBee.Media.TagCode) As Integer
        Return TrackComparer.alca(_valueCache(tc)(x.InstanceId), _valueCache(tc)(y.InstanceId))
    End Function

    '---compare numeric values---
    Private Function CompareNumbers(ByVal x As MediaFile, ByVal y As MediaFile, ByVal tc As MusicBee.Media.TagCode) As Integer
        Return TrackComparer.alck(_valueCache(tc)(x.InstanceId), _valueCache(tc)(y.InstanceId))
    End Function
End Class
