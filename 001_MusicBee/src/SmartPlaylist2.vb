' Represents a rule-based playlist whose definition lives in an XML settings file and is parsed
' lazily, the first time a loading accessor runs. QueryTracks draws candidate tracks from library
' sections, filter sources, other playlists or folders. It then removes excluded paths, applies
' the rules, adds the include exceptions and orders the result. When live updating is off, the
' first computed result is frozen as path strings in a sibling .snap binary file and reused until
' it is refreshed. Changes reach disk through WriteSettings, which also refreshes that snapshot
' and any requested export.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports MusicBee.Media

''' <summary>
''' Track-editing overrides such as RemoveTracks and ReorderTracks have no effect here; membership
''' changes go through the exception lists instead.
''' </summary>
Friend Class SmartPlaylist2
    Inherits PlaylistFile

    ''' <summary>
    ''' Bit flags of library sections to draw from; QueryTracks tests each flag with And, and a
    ''' value of zero or below switches it to the filter-based source list in SourceFilters.
    ''' WriteSettings writes nothing at all while this is zero.
    ''' </summary>
    Public SourceType As LibraryFilter = LibraryFilter.MusicLibrary
    ''' <summary>
    ''' Stable ids of filter playlists used as sources. On load a negative Source Type is stored
    ''' here first and each Filter Id follows, so on save the first entry is written back as Type
    ''' and the rest as Filter elements; Type -3 plus Filter -5 loads as [-3, -5] and saves the same
    ''' way.
    ''' </summary>
    Public ReadOnly SourceFilters As List(Of Integer) = New List(Of Integer)()
    ''' <summary>
    ''' Playlist files used as sources when the Playlist flag is set; an entry whose file name is
    ''' exactly .xautopf stands for every playlist under that entry's directory.
    ''' </summary>
    Public ReadOnly SourcePaths As List(Of FilePath2) = New List(Of FilePath2)()
    ''' <summary>
    ''' Folders scanned recursively for tracks when the Folder flag is set; entries are added
    ''' through InsertSorted.
    ''' </summary>
    Public ReadOnly SourceFolders As SortedItemList = New SortedItemList()
    Public IsDirty2 As Boolean = False
    ''' <summary>
    ''' Parsed criteria; Nothing means the settings file has not been read yet, which is the
    ''' condition EnsureLoaded tests before parsing.
    ''' </summary>
    Private m_settings As PlaylistCriteria = Nothing
    ''' <summary>
    ''' Filled from the FirstLetter attribute of the GroupBy element and exposed through GetIsLocked
    ''' and SetIsLocked.
    ''' </summary>
    Private _filterFirstLetter As Boolean
    ''' <summary>
    ''' Filled from the optional SubField attribute of the GroupBy element and exposed through the
    ''' secondary tag accessors; WriteSettings writes it only when it is not None.
    ''' </summary>
    Private _formatMethod As TagCode = TagCode.None
    ''' <summary>
    ''' Set while this playlist is reading tracks or tag usage from other playlists. A smart
    ''' playlist skips any source whose flag is set, so a loop such as A reading B while B reads A
    ''' stops at the second step.
    ''' </summary>
    Private m_initialising As Boolean = False
    Private m_liveUpdating As Boolean = True
    ''' <summary>
    ''' Paths forced into or out of the result. Lookups use Array.BinarySearch with
    ''' OrdinalIgnoreCase, so they depend on the arrays being sorted in that order. The setters and
    ''' the loader store an empty array instead of Nothing.
    ''' </summary>
    Private m_exceptionsInclude As String() = {}
    Private m_exceptionsExclude As String() = {}
    ''' <summary>
    ''' Frozen result as path strings, used only while live updating is off; Nothing means the next
    ''' query must rebuild it.
    ''' </summary>
    Private m_snapshot As String() = Nothing
    ''' <summary>
    ''' Non-Nothing only while FilterTracks runs inside QueryTracks; a nested QueryTracks call made
    ''' during filtering gets this unfiltered candidate list back instead of starting another query.
    ''' </summary>
    Private m_tracksQueryCache As List(Of MediaFile) = Nothing
    ''' <summary>
    ''' Serialises the lazy load in EnsureLoaded so that two threads cannot both parse the file.
    ''' </summary>
    Private ReadOnly LockSettings As New Object()

    ''' <summary>
    ''' Leaves every field at its default; with m_settings Nothing, the first accessor that calls
    ''' EnsureLoaded will try to read Location.Source.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates a new playlist: the name is sanitised and given the .xautopf extension inside
    ''' folder. Criteria start empty so EnsureLoaded never reads a file that has not been written
    ''' yet. Sort defaults to ascending, and the instance is registered with the host.
    ''' </summary>
    Public Sub New(ByVal folder As FolderPath, ByVal file As String)
        Location = New ViewKey(PlaylistKind.Playlist, TempFiles.ResolveFile(folder, TempFiles.SanitizeFileName(file & ".xautopf")))
        _displayName = file
        m_settings = New PlaylistCriteria()
        SortColumns = SortCriteria.GetDefaultSort(SortOrder.Ascending).ToArray()
        AppState.AppHost.RegisterPlaylist(Me, Nothing)
        Format = PlaylistFormat.SmartPlaylist
        Mode = ItemType.Playlist
    End Sub

    ''' <summary>
    ''' Wraps an existing file without reading it; m_settings stays Nothing, so parsing is deferred
    ''' until the first call that goes through EnsureLoaded.
    ''' </summary>
    Public Sub New(ByVal af As FilePath2)
        Location = New ViewKey(PlaylistKind.Playlist, af)
        _displayName = af.GetNameWithoutExtension()
        Format = PlaylistFormat.SmartPlaylist
        Mode = ItemType.Playlist
    End Sub

    ''' <summary>
    ''' An empty or missing display name falls back to the parent path, expressed relative to the
    ''' playlists folder.
    ''' </summary>
    Public NotOverridable Overrides Function GetDisplayName() As String
        Dim name As String
        If Not String.IsNullOrEmpty(_displayName) Then
            name = _displayName
        Else
            name = CStr(GetParentPath().GetRelativeTo(AppState.AppHost.PlaylistsFolder))
        End If
        Return name
    End Function

    Public NotOverridable Overrides Sub SetDisplayName(ByVal value As String)
        MyBase.SetDisplayName(value)
    End Sub

    Public Overrides Function GetTitle() As String
        EnsureLoaded()
        Return Title
    End Function

    ''' <summary>
    ''' Only updates memory. SetRefreshSetting and SetExportPath call Save, but this and most other
    ''' setters do not, so the caller decides when WriteSettings runs.
    ''' </summary>
    Public Overrides Sub SetTitle(ByVal value As String)
        Title = value
    End Sub

    Public Overrides Function IsRemote() As Boolean
        Return True
    End Function

    Public Overrides Function GetRefreshSetting() As TriState
        EnsureLoaded()
        Return RefreshSetting
    End Function

    ''' <summary>
    ''' Loads first so the comparison is made against the stored value, then persists only when the
    ''' value really changes.
    ''' </summary>
    Public Overrides Sub SetRefreshSetting(ByVal value As TriState)
        EnsureLoaded()
        If value <> RefreshSetting Then
            RefreshSetting = value
            Save()
        End If
    End Sub

    ''' <summary>
    ''' Generated means a display name that is an empty string rather than Nothing. Such playlists
    ''' are not removable, and QueryTracks makes them read from their own path as a playlist source.
    ''' </summary>
    Public Overrides Function IsGenerated() As Boolean
        Return _displayName IsNot Nothing AndAlso _displayName.Length = 0
    End Function

    Public Overrides Function GetKeepBackup() As Boolean
        EnsureLoaded()
        Return KeepBackup
    End Function

    Public Overrides Sub SetKeepBackup(ByVal value As Boolean)
        KeepBackup = value
    End Sub

    Public Overrides Function GetExportPath() As FilePath2
        EnsureLoaded()
        Return ExportPath
    End Function

    Public Overrides Sub SetExportPath(ByVal value As FilePath2)
        EnsureLoaded()
        If value <> ExportPath Then
            ExportPath = value
            Save()
        End If
    End Sub

    Public Function IsLiveUpdating() As Boolean
        Return m_liveUpdating
    End Function

    ''' <summary>
    ''' Turning live updating off freezes the current result into the .snap file. Turning it on
    ''' deletes that file and drops the in-memory snapshot, so the next query reads the sources
    ''' again. The field is set before SaveSnapshot so that QueryTracks sees live updating off and
    ''' captures the snapshot.
    ''' </summary>
    Public Sub SetLiveUpdating(ByVal value As Boolean)
        If value <> m_liveUpdating Then
            m_liveUpdating = value
            If Not m_liveUpdating Then
                SaveSnapshot()
            Else
                DeleteSnapshot()
                m_snapshot = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' For a live playlist this only recomputes the result. For a frozen one it discards the
    ''' snapshot on disk and in memory, and SaveSnapshot then captures and writes a fresh one.
    ''' </summary>
    Public Sub RefreshLiveState()
        If IsLiveUpdating() Then
            QueryTracks(TriState.UseDefault)
        Else
            DeleteSnapshot()
            m_snapshot = Nothing
            SaveSnapshot()
        End If
    End Sub

    Public Overrides Function HasGroupedTracks() As Boolean
        Return True
    End Function

    Public Overrides Function CanGroupTracks() As Boolean
        Return True
    End Function

    Public Overrides Function GetGroups() As List(Of KeyValuePair(Of String, List(Of ColumnDefinition)))
        EnsureLoaded()
        Return Groups
    End Function

    Public Overrides Sub SetGroups(ByVal value As List(Of KeyValuePair(Of String, List(Of ColumnDefinition))))
        Groups = value
    End Sub

    Public Overrides Function GetSortMode() As SortMode
        EnsureLoaded()
        Return SortMode
    End Function

    Public Overrides Sub SetSortMode(ByVal value As SortMode)
        SortMode = value
    End Sub

    Public Overrides Function GetSortColumns() As SortColumn()
        EnsureLoaded()
        Return SortColumns
    End Function

    Public Overrides Sub SetSortColumns(ByVal value As SortColumn())
        SortColumns = value
    End Sub

    Public Overrides Function GetMainTag() As TagCode
        EnsureLoaded()
        Return MainTag
    End Function

    Public Overrides Sub SetMainTag(ByVal value As TagCode)
        MainTag = value
    End Sub

    ''' <summary>
    ''' Backed by the IsDirty member, which the Compress attribute of the GroupBy element fills on
    ''' load and WriteSettings writes back.
    ''' </summary>
    Public Overrides Function GetIsPinned() As Boolean
        Return IsDirty
    End Function

    Public Overrides Sub SetIsPinned(ByVal value As Boolean)
        IsDirty = value
    End Sub

    Public Overrides Function GetIsLocked() As Boolean
        Return _filterFirstLetter
    End Function

    Public Overrides Sub SetIsLocked(ByVal value As Boolean)
        _filterFirstLetter = value
    End Sub

    Public Overrides Function GetSecondaryTag() As TagCode
        Return _formatMethod
    End Function

    Public Overrides Sub SetSecondaryTag(ByVal value As TagCode)
        _formatMethod = value
    End Sub

    Public Overrides Function GetIsHidden() As Boolean
        Return IsHidden
    End Function

    Public Overrides Sub SetIsHidden(ByVal value As Boolean)
        IsHidden = value
    End Sub

    Public Overrides Function GetHighlightColor() As Color
        EnsureLoaded()
        Return HighlightColor
    End Function

    Public Overrides Sub SetHighlightColor(ByVal value As Color)
        HighlightColor = value
    End Sub

    ''' <summary>
    ''' Returns the criteria object itself, so caller changes take effect on the next QueryTracks
    ''' and reach disk only through a later Save.
    ''' </summary>
    Public Function GetQuery() As PlaylistCriteria
        EnsureLoaded()
        Return m_settings
    End Function

    ''' <summary>
    ''' Assigning Nothing here makes the next EnsureLoaded read the settings file again, since
    ''' Nothing is its not-loaded signal.
    ''' </summary>
    Public Sub SetQuery(ByVal value As PlaylistCriteria)
        m_settings = value
    End Sub

    Public Function GetExceptions() As String()
        Return m_exceptionsExclude
    End Function

    ''' <summary>
    ''' Nothing is replaced by an empty array, so the Length checks and binary searches in
    ''' QueryTracks and MergeExceptions always have an array to work on.
    ''' </summary>
    Public Sub SetExceptions(ByVal value As String())
        m_exceptionsExclude = If(value, New String() {})
    End Sub

    Public Function GetExceptionsInclude() As String()
        Return m_exceptionsInclude
    End Function

    Public Sub SetExceptionsInclude(ByVal value As String())
        m_exceptionsInclude = If(value, New String() {})
    End Sub

    Public Overrides Function GetLayout() As ContentLayoutKey
        EnsureLoaded()
        Return Layout
    End Function

    Public Overrides Sub SetLayout(ByVal value As ContentLayoutKey)
        Layout = value
    End Sub

    Public Overrides Function GetGroupBy() As AlbumSortKey
        Return GroupBy
    End Function

    Public Overrides Sub SetGroupBy(ByVal value As AlbumSortKey)
        GroupBy = value
    End Sub

    ''' <summary>
    ''' Reads m_settings without calling EnsureLoaded, so the playlist must already be loaded;
    ''' IsShuffled loads first before calling it.
    ''' </summary>
    Public Function GetShuffleMode() As PlaybackOrder
        Return m_settings.SortOrder
    End Function

    Public Sub SetShuffleMode(ByVal value As PlaybackOrder)
        m_settings.SortOrder = value
    End Sub

    ''' <summary>
    ''' AndAlso binds tighter than OrElse: the playlist counts as shuffled when a playback order is
    ''' set, or when the Limit is enabled and LimitBy is Random.
    ''' </summary>
    Public Function IsShuffled() As Boolean
        EnsureLoaded()
        Return GetShuffleMode() <> PlaybackOrder.None OrElse GetQuery().IsRandomOrder AndAlso GetQuery().LimitBy = QueryLimitBy.Random
    End Function

    ''' <summary>
    ''' Stored in SampleRatio and saved as the ShuffleSameArtistWeight attribute.
    ''' </summary>
    Public Function GetShuffleSameArtistWeight() As Double
        Return m_settings.SampleRatio
    End Function

    Public Sub SetShuffleSameArtistWeight(ByVal value As Double)
        m_settings.SampleRatio = value
    End Sub

    ''' <summary>
    ''' Generated playlists, those with an empty display name, cannot be removed.
    ''' </summary>
    Public NotOverridable Overrides Function IsRemovable() As Boolean
        Return Not IsGenerated()
    End Function

    Public Overrides Sub Load()
        EnsureLoaded()
    End Sub

    ''' <summary>
    ''' The test runs inside the lock, so the file is parsed once, by whichever thread arrives
    ''' first. Later calls return at once because LoadFromText assigns m_settings before reading any
    ''' element.
    ''' </summary>
    Private Sub EnsureLoaded()
        SyncLock LockSettings
            If m_settings Is Nothing Then
                Using sourceStream As FileStream = FileServices.FileServices.FileService.OpenFile(Location.Source, FileShare.Read, FileOptions.SequentialScan, False)
                    LoadFromText(New MarkupTokenizer(sourceStream))
                End Using
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Parses settings supplied as text, converting it to UTF-8 bytes in a memory stream. It resets
    ''' m_settings, but it appends to SourceFilters, SourcePaths, SourceFolders and Groups rather
    ''' than clearing them, and it does not take LockSettings.
    ''' </summary>
    Public Sub LoadFromText(ByVal playlistData As String)
        Dim stream As MemoryStream = New MemoryStream(Encoding.UTF8.GetBytes(playlistData))
        Try
            LoadFromText(New MarkupTokenizer(stream))
        Finally
            stream.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Makes a single forward pass in which each start element picks a case that fills fields, so
    ''' element order matters. SourcePath depends on the type read from Source, And/Or attach to the
    ''' last rule read, and Field entries join the most recent Group. After the pass the snapshot is
    ''' read when live updating is off, and the SortBy entries become SortColumns.
    ''' </summary>
    Private Sub LoadFromText(ByVal reader As MarkupTokenizer)
        Dim usePathSubstitution As Boolean = False
        Dim sourceRule As PathResolver2 = Nothing
        Dim targetRule As PathResolver2 = New PathResolver2(CStr(GetParentPath()), Nothing)
        ' Rewrites a stored path only when the file was saved under a different library root in
        ' portable mode. The path is expanded against the old root and resolved relative to this
        ' playlist's folder. The original text is returned when no substitution applies or
        ' resolution fails.
        Dim mapPath As StringTransform = Function(path As String) As String
                                             Dim resolved As FilePath2
                                             If usePathSubstitution Then
                                                 Dim expanded As FilePath2 = CType(sourceRule.ExpandShortPath(path), FilePath2)
                                                 Dim resolvedText As String = CStr(resolved)
                                                 Dim found As Boolean = targetRule.TryResolvePath(CStr(expanded), resolvedText)
                                                 resolved = CType(resolvedText, FilePath2)
                                                 If found Then
                                                     Return CStr(resolved)
                                                 End If
                                             End If
                                             Return path
                                         End Function
        m_settings = New PlaylistCriteria()
        Dim sortEntries As List(Of SortColumn) = New List(Of SortColumn)()
        Dim fieldSet As List(Of ColumnDefinition) = Nothing
        Dim parsedEnum As [Enum] = Nothing
        Dim segment As LookupRecord
        Do While Not reader.IsEndOfStream()
            segment = reader.ReadNextNode()
            If segment.Kind = ItemKind.StartElement Then
                Dim name As String = segment.Name
                Select Case name
                    Case "SmartPlaylist"
                        ' Compared case-insensitively, so any casing of true enables the backup
                        ' copy; a missing attribute gives False.
                        KeepBackup = (String.Compare(segment.FindValue("SaveStaticCopy"), "true", StringComparison.OrdinalIgnoreCase) = 0)
                        ' ManualRefresh takes precedence and is inverted: ManualRefresh="true"
                        ' turns live updating off. It is read but never written. Otherwise
                        ' LiveUpdating means live unless it says false, so a file with neither
                        ' attribute loads as live, because comparing Nothing with "false" is
                        ' nonzero.
                        If segment.FindValue("ManualRefresh") IsNot Nothing Then
                            m_liveUpdating = (String.Compare(segment.FindValue("ManualRefresh"), "true", StringComparison.OrdinalIgnoreCase) <> 0)
                        Else
                            m_liveUpdating = (String.Compare(segment.FindValue("LiveUpdating"), "false", StringComparison.OrdinalIgnoreCase) <> 0)
                        End If
                        Dim layoutCode As Byte
                        ' A missing or unparsable Layout falls back to code 4. layoutCode is then
                        ' reused for LayoutGroupBy, where a failed parse selects Album.
                        If Not Byte.TryParse(segment.FindValue("Layout"), layoutCode) Then
                            layoutCode = 4
                        End If
                        Layout = New ContentLayoutKey(CType(layoutCode, ContentLayout), segment.FindValue("CustomSettingsName"))
                        If Not Byte.TryParse(segment.FindValue("LayoutGroupBy"), layoutCode) Then
                            GroupBy = AlbumSortKey.Album
                        Else
                            GroupBy = CType(layoutCode, AlbumSortKey)
                        End If
                        Dim showHeader As Integer
                        ' Applied only when it parses, so RefreshSetting otherwise keeps its
                        ' current value; WriteSettings omits the attribute when the setting is
                        ' UseDefault.
                        If Integer.TryParse(segment.FindValue("ShowHeader"), showHeader) Then
                            RefreshSetting = CType(showHeader, TriState)
                        End If
                        Dim headerTextColor As Integer
                        ' Stored as a signed ARGB integer, the same form ToArgb produces when
                        ' saving.
                        If Integer.TryParse(segment.FindValue("HeaderTextFg"), headerTextColor) Then
                            HighlightColor = Color.FromArgb(headerTextColor)
                        End If
                        ' WriteSettings writes LastPlayedUrl only when the export path is not
                        ' empty, so it is often absent here.
                        ExportPath = New FilePath2(segment.FindValue("LastPlayedUrl"))
                        Dim shuffleMode As String = segment.FindValue("ShuffleMode")
                        Dim shuffle As Boolean
                        ' Named orders are matched case-insensitively. A boolean Shuffle attribute
                        ' set to true maps to Random only when ShuffleMode names none of them, and
                        ' anything else means no playback order.
                        If String.Compare(shuffleMode, "HigherRating", StringComparison.OrdinalIgnoreCase) = 0 Then
                            m_settings.SortOrder = PlaybackOrder.HigherRating
                        ElseIf String.Compare(shuffleMode, "RecentAdded", StringComparison.OrdinalIgnoreCase) = 0 Then
                            m_settings.SortOrder = PlaybackOrder.RecentAdded
                        ElseIf String.Compare(shuffleMode, "SameArtist", StringComparison.OrdinalIgnoreCase) = 0 Then
                            m_settings.SortOrder = PlaybackOrder.SameArtist
                        ElseIf String.Compare(shuffleMode, "DifferentArtist", StringComparison.OrdinalIgnoreCase) = 0 Then
                            m_settings.SortOrder = PlaybackOrder.DifferentArtist
                        ElseIf String.Compare(shuffleMode, "Random", StringComparison.OrdinalIgnoreCase) = 0 Then
                            m_settings.SortOrder = PlaybackOrder.Random
                        ElseIf Boolean.TryParse(segment.FindValue("Shuffle"), shuffle) AndAlso shuffle Then
                            m_settings.SortOrder = PlaybackOrder.Random
                        Else
                            m_settings.SortOrder = PlaybackOrder.None
                        End If
                        ' Double.TryParse writes 0 into SampleRatio when the attribute is missing
                        ' or malformed, so no earlier ratio survives a reload.
                        Double.TryParse(segment.FindValue("ShuffleSameArtistWeight"), m_settings.SampleRatio)
                        ' The three names map to fixed groupings. virtualN maps to TagGroup 15 + N
                        ' - 1 for N up to 25, so virtual3 gives 17, and WriteSettings reverses it
                        ' as 17 - 15 + 1 = 3. Anything unmatched, including a missing attribute,
                        ' means grouping by track.
                        Dim groupBySegment As String = segment.FindValue("GroupBy")
                        Select Case groupBySegment
                            Case "album"
                                m_settings.MediaKind = TagGroup.Album
                            Case "work"
                                m_settings.MediaKind = TagGroup.Work
                            Case "grouping"
                                m_settings.MediaKind = TagGroup.Grouping
                            Case Else
                                Dim virtualIndex As Integer
                                If groupBySegment IsNot Nothing AndAlso groupBySegment.StartsWith("virtual") AndAlso Integer.TryParse(groupBySegment.Substring(7), virtualIndex) AndAlso virtualIndex <= 25 Then
                                    m_settings.MediaKind = CType(15 + virtualIndex - 1, TagGroup)
                                Else
                                    m_settings.MediaKind = TagGroup.Track
                                End If
                        End Select
                        ' Boolean.TryParse writes False into IsHidden when the attribute is absent
                        ' or malformed.
                        Boolean.TryParse(segment.FindValue("ConsolidateAlbums"), IsHidden)
                        ' The saved library root becomes sourceRule for mapPath. Substitution is
                        ' switched on only in portable mode and only when that root differs from
                        ' the current library folder. Because elements are read in order, this
                        ' must come before any SourcePath or exceptions for the mapping to reach
                        ' them.
                        Dim libraryRoot As FolderPath = New FolderPath(segment.FindValue("MusicLibraryPath"))
                        If Not libraryRoot.IsEmpty() Then
                            sourceRule = New PathResolver2(CStr(libraryRoot), Nothing)
                            usePathSubstitution = AppEnvironment.IsPortable AndAlso libraryRoot <> AppState.LibraryFolder
                        End If
                        ' Lets a subclass read its own attributes from the same root element
                        ' before the remaining elements are parsed; OnSettingsWrite is the
                        ' matching hook on save.
                        OnSettingsRead(segment)
                        Continue Do
                    Case "Source"
                        Dim type As Integer
                        ' A Source element without a numeric Type is skipped, which leaves the
                        ' default MusicLibrary. A negative type is stored both as the source type
                        ' and as the first filter id.
                        If Not Integer.TryParse(segment.FindValue("Type"), type) Then
                            Continue Do
                        End If
                        SourceType = CType(type, LibraryFilter)
                        If CInt(SourceType) < 0 Then
                            SourceFilters.Add(type)
                        End If
                        Continue Do
                    Case "Filter"
                        Dim filter As Integer
                        If Not Integer.TryParse(segment.FindValue("Id"), filter) Then
                            Continue Do
                        End If
                        SourceFilters.Add(filter)
                        Continue Do
                    Case "SourcePath"
                        ' Whether a SourcePath is a playlist file or a folder depends on the
                        ' SourceType already read, so Source must come first; WriteSettings writes
                        ' it in that order.
                        If SourceType = LibraryFilter.Playlist Then
                            SourcePaths.Add(New FilePath2(mapPath(segment.FindValue("Location"))))
                            Continue Do
                        End If
                        SourceFolders.InsertSorted(New FolderPath(mapPath(segment.FindValue("Location"))))
                        Continue Do
                    Case "Description"
                        ' The Description element's text becomes the playlist title.
                        SetTitle(segment.Text)
                        Continue Do
                    Case "Conditions"
                        ReadQuery(segment, m_settings)
                        Continue Do
                    Case "Condition"
                        ReadCondition(segment, m_settings)
                        Continue Do
                    ' Nested rules attach to the most recently read condition, so an And or Or
                    ' that arrives before any condition is skipped. The inner loop reads Condition
                    ' elements into subQuery until the closing And or Or tag. The closing tag's
                    ' name, still held in segment, chooses the nest type, and an empty nested
                    ' block leaves the rule unchanged.
                    Case "And", "Or"
                        If m_settings.Rules.Length <= 0 Then
                            Continue Do
                        End If
                        Dim condition As TagCondition = m_settings.Rules(m_settings.Rules.Length - 1)
                        Dim subQuery As PlaylistCriteria = New PlaylistCriteria()
                        ReadQuery(segment, subQuery)
                        Do While Not reader.IsEndOfStream()
                            segment = reader.ReadNextNode()
                            If segment.Kind = ItemKind.StartElement AndAlso segment.Name = "Condition" Then
                                ReadCondition(segment, subQuery)
                            ElseIf segment.Kind = ItemKind.EndElement AndAlso (segment.Name = "And" OrElse segment.Name = "Or") Then
                                Exit Do
                            End If
                        Loop
                        If subQuery.Rules.Length <= 0 Then
                            Continue Do
                        End If
                        condition.SetNest(If(segment.Name = "Or", QueryNestType.Or, QueryNestType.And), subQuery)
                        Continue Do
                    Case "Limit"
                        ' Each Limit attribute is applied only when present. A present but
                        ' malformed FilterDuplicates or Enabled becomes False, and a malformed
                        ' Count becomes 0, because TryParse writes its default on failure.
                        Dim parsedValue As String = segment.FindValue("FilterDuplicates")
                        If parsedValue IsNot Nothing Then
                            Boolean.TryParse(parsedValue, m_settings.FilterDuplicates)
                        End If
                        parsedValue = segment.FindValue("Enabled")
                        If parsedValue IsNot Nothing Then
                            Boolean.TryParse(parsedValue, m_settings.IsRandomOrder)
                        End If
                        parsedValue = segment.FindValue("Count")
                        If parsedValue IsNot Nothing Then
                            Integer.TryParse(parsedValue, m_settings.LimitCount)
                        End If
                        ' Type and SelectedBy are parsed by enum name, matching the ToString
                        ' output written on save; a failed parse leaves the current values in
                        ' place.
                        If EnumHelper.TryParseEnum(GetType(QueryLimitType), segment.FindValue("Type"), parsedEnum) Then
                            m_settings.LimitType = CType(CObj(parsedEnum), QueryLimitType)
                        End If
                        If EnumHelper.TryParseEnum(GetType(QueryLimitBy), segment.FindValue("SelectedBy"), parsedEnum) Then
                            m_settings.LimitBy = CType(CObj(parsedEnum), QueryLimitBy)
                        End If
                        Continue Do
                    Case "SortBy"
                        ' SortBy rows are collected in file order and assigned to SortColumns
                        ' after the pass. The stored byte is translated through GetTagCode, and
                        ' any Order other than Ascending or Descending becomes None.
                        Dim fieldCode As Byte
                        If Not Byte.TryParse(segment.FindValue("Field"), fieldCode) Then
                            Continue Do
                        End If
                        Dim orderName As String = segment.FindValue("Order")
                        Dim order As SortOrder = SortOrder.None
                        If String.Compare(orderName, "Ascending", StringComparison.OrdinalIgnoreCase) = 0 Then
                            order = SortOrder.Ascending
                        ElseIf String.Compare(orderName, "Descending", StringComparison.OrdinalIgnoreCase) = 0 Then
                            order = SortOrder.Descending
                        End If
                        sortEntries.Add(New SortColumn(TagReader.MediaCatalog.CustomTags.GetTagCode(fieldCode), order))
                        Continue Do
                    Case "DefinedSort"
                        Dim sortId As Integer
                        ' Only positive ids select a predefined sort, and SortMode is otherwise
                        ' left as it was. On save, DefinedSort replaces the SortBy rows whenever
                        ' SortMode is not None.
                        If Integer.TryParse(segment.FindValue("Id"), sortId) AndAlso sortId > 0 Then
                            SortMode = CType(sortId, SortMode)
                        End If
                        Continue Do
                    Case "GroupBy"
                        ' Field is required; without it the whole GroupBy element is skipped.
                        ' Compress and FirstLetter become False when absent. SubField is optional
                        ' and is stored as a direct TagCode cast, while Field goes through
                        ' GetTagCode.
                        Dim groupByTagCode As Byte
                        If Not Byte.TryParse(segment.FindValue("Field"), groupByTagCode) Then
                            Continue Do
                        End If
                        MainTag = TagReader.MediaCatalog.CustomTags.GetTagCode(groupByTagCode)
                        Boolean.TryParse(segment.FindValue("Compress"), IsDirty)
                        Boolean.TryParse(segment.FindValue("FirstLetter"), _filterFirstLetter)
                        If Not Byte.TryParse(segment.FindValue("SubField"), groupByTagCode) Then
                            Continue Do
                        End If
                        _formatMethod = CType(groupByTagCode, TagCode)
                        Continue Do
                    Case "Group"
                        ' Each Group opens a new column list that the following Field elements
                        ' fill. Groups is created lazily, so it stays Nothing for a file with no
                        ' groups, and WriteSettings then omits the Fields element.
                        Dim groupName As String = segment.FindValue("Id")
                        fieldSet = New List(Of ColumnDefinition)()
                        If Groups Is Nothing Then
                            Groups = New List(Of KeyValuePair(Of String, List(Of ColumnDefinition)))()
                        End If
                        Groups.Add(New KeyValuePair(Of String, List(Of ColumnDefinition))(groupName, fieldSet))
                        Continue Do
                    Case "Field"
                        Dim fieldTagCode As Byte
                        ' A Field outside any Group, or one without a numeric Code, is ignored.
                        ' Index is the position within its group, so the third Field of a group
                        ' gets index 2; a numeric Width sets MinWidth.
                        If fieldSet IsNot Nothing AndAlso Byte.TryParse(segment.FindValue("Code"), fieldTagCode) Then
                            Dim field As ColumnDefinition = TagCache.GetTagInfo(TagReader.MediaCatalog.CustomTags.GetTagCode(fieldTagCode))
                            field.Index = fieldSet.Count
                            Dim columnWidth As Integer
                            If Integer.TryParse(segment.FindValue("Width"), columnWidth) Then
                                field.MinWidth = columnWidth
                            End If
                            fieldSet.Add(field)
                        End If
                        Continue Do
                    Case "ExceptionsInclude"
                        ' The text is a |-separated list, as WriteStringArray writes it, and an
                        ' empty element gives an empty array. Entries are remapped in place only
                        ' when path substitution is active.
                        m_exceptionsInclude = If(String.IsNullOrEmpty(segment.Text), New String() {}, segment.Text.Split("|"c))
                        If Not usePathSubstitution Then
                            Continue Do
                        End If
                        For i As Integer = 0 To m_exceptionsInclude.Length - 1
                            m_exceptionsInclude(i) = mapPath(m_exceptionsInclude(i))
                        Next
                        Continue Do
                    Case "Exceptions"
                        m_exceptionsExclude = If(String.IsNullOrEmpty(segment.Text), New String() {}, segment.Text.Split("|"c))
                        If usePathSubstitution Then
                            For i As Integer = 0 To m_exceptionsExclude.Length - 1
                                m_exceptionsExclude(i) = mapPath(m_exceptionsExclude(i))
                            Next
                        End If
                End Select
            End If
        Loop
        ' A frozen playlist restores its snapshot from the .snap file beside the settings file,
        ' stored as an Int32 count followed by that many strings. When OpenFile yields no stream,
        ' SaveSnapshot builds and writes one at once. Its QueryTracks call finds m_settings
        ' already set, and SyncLock is re-entrant on the same thread, so no second parse happens.
        If Not m_liveUpdating Then
            Dim snapshotFile As FilePath2 = Location.Source
            snapshotFile.SetExtension(".snap")
            Using snapshotStream As FileStream = FileServices.FileServices.FileService.OpenFile(snapshotFile, FileShare.Read, FileOptions.SequentialScan, True)
                If snapshotStream Is Nothing Then
                    SaveSnapshot()
                Else
                    Using snapshotReader As BinaryReader = New BinaryReader(snapshotStream)
                        Dim snapshotLength As Integer = snapshotReader.ReadInt32()
                        m_snapshot = New String(snapshotLength - 1) {}
                        For i As Integer = 0 To snapshotLength - 1
                            m_snapshot(i) = CStr(New FilePath2(snapshotReader.ReadString()))
                        Next
                    End Using
                End If
            End Using
        End If
        ' Assigned after the pass, so a file without SortBy rows ends with an empty array, not the
        ' default sort the creating constructor sets.
        SortColumns = sortEntries.ToArray()
    End Sub

    ''' <summary>
    ''' Called with the root SmartPlaylist element while it is being read; the base version does
    ''' nothing.
    ''' </summary>
    Protected Overridable Sub OnSettingsRead(ByVal segment As LookupRecord)
    End Sub

    ''' <summary>
    ''' Only a case-insensitive "any" selects Any; every other value, including a missing attribute,
    ''' means all rules must match.
    ''' </summary>
    Private Sub ReadQuery(ByVal segment As LookupRecord, ByVal settings As PlaylistCriteria)
        If String.Compare(segment.FindValue("CombineMethod"), "any", StringComparison.OrdinalIgnoreCase) = 0 Then
            settings.CombineMode = QueryCombineMethod.Any
        Else
            settings.CombineMode = QueryCombineMethod.All
        End If
    End Sub

    ''' <summary>
    ''' Builds one rule from a Condition element. The comparison name decides which Value attributes
    ''' are read, and a rule that TryConfigure rejects is dropped without error.
    ''' </summary>
    Private Sub ReadCondition(ByVal segment As LookupRecord, ByVal settings As PlaylistCriteria)
        Dim condition As TagCondition = New TagCondition()
        Dim comparisonTypeString As String = segment.FindValue("Comparison")
        Select Case comparisonTypeString
            Case "InRange", "NotInRange"
                If condition.TryConfigure(segment.FindValue("Field"), comparisonTypeString, segment.FindValue("Value1"), segment.FindValue("Value2")) Then
                    settings.AddRule(condition)
                End If
            Case "IsIn", "IsNotIn"
                ' Reads Value1, Value2 and so on. A gap at index 1 or 2 is tolerated, but the
                ' first missing index from 3 onward ends the scan. For example, Value1, Value2 and
                ' Value4 yield two values, because Value3 is missing.
                Dim inValues As List(Of String) = New List(Of String)()
                Dim index As Integer = 1
                Do
                    Dim inValue As String = segment.FindValue("Value" & index)
                    If inValue IsNot Nothing Then
                        inValues.Add(inValue)
                    ElseIf index >= 3 Then
                        Exit Do
                    End If
                    index += 1
                Loop
                If condition.TryConfigure(segment.FindValue("Field"), comparisonTypeString, inValues) Then
                    settings.AddRule(condition)
                End If
            Case "IsNull", "IsNotNull"
                If condition.TryConfigure(segment.FindValue("Field"), comparisonTypeString) Then
                    settings.AddRule(condition)
                End If
            Case Else
                If condition.TryConfigure(segment.FindValue("Field"), comparisonTypeString, segment.FindValue("Value")) Then
                    settings.AddRule(condition)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' True when the rules use the tag, or when any source smart playlist other than this one uses
    ''' it, checked recursively. m_initialising on this instance makes a source that points back
    ''' here skip it, so cycles end.
    ''' </summary>
    Public Function HasTagCode(ByVal code As TagCode) As Boolean
        If GetQuery().UsesTag(code) Then
            Return True
        End If
        If (SourceType And LibraryFilter.Playlist) = LibraryFilter.Playlist Then
            For Each sourcePlaylistUrl As FilePath2 In SourcePaths
                If sourcePlaylistUrl <> Location.Source Then
                    Dim sourcePlaylist As SmartPlaylist2 = TryCast(AppState.AppHost.GetPlaylist(sourcePlaylistUrl), SmartPlaylist2)
                    If sourcePlaylist IsNot Nothing AndAlso Not sourcePlaylist.m_initialising Then
                        m_initialising = True
                        Try
                            If sourcePlaylist.HasTagCode(code) Then
                                Return True
                            End If
                        Finally
                            m_initialising = False
                        End Try
                    End If
                End If
            Next
        End If
        Return False
    End Function

    Public NotOverridable Overrides Function GetChildren() As List(Of MediaNode2)
        Return New List(Of MediaNode2)()
    End Function

    ''' <summary>
    ''' With the Limit enabled and LimitBy Random, the method returns False without querying.
    ''' Otherwise it scans the result for a matching InstanceId, using TriState.False so no sorting
    ''' or shuffling runs.
    ''' </summary>
    Public Overrides Function CanContainTrack(ByVal file As MediaFile) As Boolean
        If Not GetQuery().IsRandomOrder OrElse GetQuery().LimitBy <> QueryLimitBy.Random Then
            Dim id As Integer = file.InstanceId
            For Each track As MediaFile In QueryTracks(TriState.False)
                If track.InstanceId = id Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Converts each track of the ordered result to a path through DragDropUtil.GetFilePath,
    ''' keeping result order.
    ''' </summary>
    Public NotOverridable Overrides Function GetTrackPaths() As List(Of FilePath2)
        Dim tracks As List(Of MediaFile) = GetTracks3(TriState.UseDefault)
        Dim paths As List(Of FilePath2) = New List(Of FilePath2)(tracks.Count)
        For Each track As MediaFile In tracks
            paths.Add(DragDropUtil.GetFilePath(track))
        Next
        Return paths
    End Function

    Public NotOverridable Overrides Function GetPathArray() As FilePath2()
        Return GetTrackPaths().ToArray()
    End Function

    Public NotOverridable Overrides Function GetTracks3(Optional ByVal fillMode As TriState = TriState.UseDefault) As List(Of MediaFile)
        Return QueryTracks(fillMode)
    End Function

    ''' <summary>
    ''' With no criteria or no rules, the full result is returned. Otherwise the result is narrowed
    ''' by DragDropUtil.FilterTracks using the given criteria, and this playlist's own criteria are
    ''' left untouched.
    ''' </summary>
    Public Overloads Function GetTracks(ByVal criteria As PlaylistCriteria) As List(Of MediaFile)
        Dim tracks As List(Of MediaFile)
        If criteria Is Nothing OrElse criteria.Rules.Length = 0 Then
            tracks = QueryTracks(TriState.UseDefault)
        Else
            tracks = DragDropUtil.FilterTracks(QueryTracks(TriState.UseDefault), criteria)
        End If
        Return tracks
    End Function

    ''' <summary>
    ''' GetTracks2 and GetCachedTracks ignore their inputs and recompute through QueryTracks on
    ''' every call; no result is kept between calls except the snapshot.
    ''' </summary>
    Public NotOverridable Overrides Function GetTracks2(ByVal searchOption As FileServices.SearchOption) As List(Of MediaFile)
        Return GetTracks3(TriState.UseDefault)
    End Function

    Public NotOverridable Overrides Function GetCachedTracks() As List(Of MediaFile)
        Return GetTracks3(TriState.UseDefault)
    End Function

    ''' <summary>
    ''' Removal and reordering do nothing; tracks leave through ExcludePaths and enter through
    ''' AppendTracks, both of which edit the exception lists.
    ''' </summary>
    Public NotOverridable Overrides Sub RemoveTracks(ByVal ParamArray files As MediaFile())
    End Sub

    Public NotOverridable Overrides Sub ReorderTracks(ByVal order As IList(Of Integer))
    End Sub

    ''' <summary>
    ''' Returns False without touching any paths; snapshot files are rewritten separately by the
    ''' shared MigrateSnapshots.
    ''' </summary>
    Public NotOverridable Overrides Function RemapPaths(ByVal fileUrls As Dictionary(Of FilePath2, FilePath2)) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Adds the tracks' paths to the include exceptions and removes them from the exclude list,
    ''' then saves if any path was new.
    ''' </summary>
    Public Overrides Sub AppendTracks(ByVal files As IList(Of MediaFile))
        EnsureLoaded()
        Dim paths As List(Of FilePath2) = New List(Of FilePath2)()
        For Each file As MediaFile In files
            paths.Add(file.Path)
        Next
        MergeExceptions(m_exceptionsInclude, m_exceptionsExclude, paths)
    End Sub

    ''' <summary>
    ''' For a frozen playlist the paths are also cut from the snapshot. Later entries are shifted
    ''' left, scanning from the end, and the array is shrunk once. For example, [a, b, c] excluding
    ''' b becomes [a, c, c] after the copy and [a, c] after the resize. The paths then join the
    ''' exclude list and leave the include list.
    ''' </summary>
    Public Sub ExcludePaths(ByVal paths As IList(Of FilePath2))
        EnsureLoaded()
        If m_snapshot IsNot Nothing Then
            Dim excluded As HashSet(Of FilePath2) = New HashSet(Of FilePath2)(paths, PathComparer2.Instance)
            Dim removed As Integer = 0
            For i As Integer = m_snapshot.Length - 1 To 0 Step -1
                If excluded.Contains(CType(m_snapshot(i), FilePath2)) Then
                    removed += 1
                    Array.Copy(m_snapshot, i + 1, m_snapshot, i, m_snapshot.Length - i - 1)
                End If
            Next
            If removed > 0 Then
                Array.Resize(m_snapshot, m_snapshot.Length - removed)
            End If
        End If
        MergeExceptions(m_exceptionsExclude, m_exceptionsInclude, paths)
    End Sub

    ''' <summary>
    ''' Appends the paths missing from target and re-sorts target case-insensitively so its binary
    ''' searches stay valid. It then removes each path from other by binary search, which relies on
    ''' other being sorted the same way, and saves. Both arrays are ByRef because they are replaced,
    ''' not edited. When every path is already in target, nothing is written and other is untouched.
    ''' </summary>
    Private Sub MergeExceptions(ByRef target As String(), ByRef other As String(), ByVal paths As IList(Of FilePath2))
        Dim added As List(Of String) = New List(Of String)()
        For Each path As FilePath2 In paths
            If Array.BinarySearch(Of String)(target, CStr(path), StringComparer.OrdinalIgnoreCase) < 0 Then
                added.Add(CStr(path))
            End If
        Next
        If added.Count > 0 Then
            Array.Resize(target, target.Length + added.Count)
            For i As Integer = 0 To added.Count - 1
                target(target.Length - added.Count + i) = added(i)
            Next
            Array.Sort(Of String)(target, StringComparer.OrdinalIgnoreCase)
            Dim remaining As List(Of String) = New List(Of String)(other)
            For Each path As FilePath2 In paths
                Dim index As Integer = remaining.BinarySearch(CStr(path), StringComparer.OrdinalIgnoreCase)
                If index >= 0 Then
                    remaining.RemoveAt(index)
                End If
            Next
            other = remaining.ToArray()
            WriteSettings()
        End If
    End Sub

    ''' <summary>
    ''' A frozen playlist's .snap file is deleted before the base class removes the playlist itself.
    ''' </summary>
    Public NotOverridable Overrides Sub Remove()
        If Not IsLiveUpdating() Then
            DeleteSnapshot()
        End If
        MyBase.Remove()
    End Sub

    ''' <summary>
    ''' The snapshot path is the settings path with its extension changed to .snap; a missing file
    ''' is not an error.
    ''' </summary>
    Private Sub DeleteSnapshot()
        Dim snapshotFile As FilePath2 = Location.Source
        snapshotFile.SetExtension(".snap")
        If FileServices.FileServices.FileService.FileExists(snapshotFile) Then
            FileServices.FileServices.FileService.DeleteFile(snapshotFile, True)
        End If
    End Sub

    ''' <summary>
    ''' Rebases source playlists and folders that lie under oldRoot onto newRoot, keeping their
    ''' relative part. For example, with oldRoot C:\Old, the folder C:\Old\Rock becomes Rock under
    ''' newRoot. Settings are written only when at least one entry moved.
    ''' </summary>
    Public Overrides Sub ReplaceRoot(ByVal oldRoot As FolderPath, ByVal newRoot As FolderPath)
        EnsureLoaded()
        Dim changed As Boolean = False
        For i As Integer = 0 To SourcePaths.Count - 1
            If oldRoot.IsUnderPathString(SourcePaths(i)) Then
                changed = True
                SourcePaths(i) = TempFiles.ResolveFile(newRoot, CStr(SourcePaths(i).GetRelativeTo(oldRoot)))
            End If
        Next
        For i As Integer = 0 To SourceFolders.GetCount() - 1
            If Not SourceFolders(i).IsEmpty() Then
                If SourceFolders(i).IsUnder(oldRoot) Then
                    changed = True
                    SourceFolders(i) = FolderPath.Combine(newRoot, CStr(SourceFolders(i).GetRelativeTo(oldRoot)))
                End If
            End If
        Next
        If changed Then
            WriteSettings()
        End If
    End Sub

    ''' <summary>
    ''' Companion files are renamed before MyBase.Rename runs, while Location.Source and
    ''' GetDisplayName still give the old name. These are the exported copy in the export folder
    ''' and, for a frozen playlist, the .snap file. A companion file that does not exist is skipped.
    ''' </summary>
    Public NotOverridable Overrides Sub Rename(ByVal newName As String)
        If GetKeepBackup() Then
            Dim exportFile As FilePath2 = TempFiles.ResolveFile(AppState.AppHost.ExportSettings.Folder, GetDisplayName() & TagReader.GetFileExtension(AppState.AppHost.ExportSettings.Format))
            If FileServices.FileServices.FileService.FileExists(exportFile) Then
                Dim renamedExport As FilePath2 = exportFile
                renamedExport.SetFileName(newName & exportFile.GetExtension())
                FileServices.FileServices.FileService.MoveFile(exportFile, renamedExport, False)
            End If
        End If
        If Not IsLiveUpdating() Then
            Dim snapshotFile As FilePath2 = Location.Source
            snapshotFile.SetExtension(".snap")
            If FileServices.FileServices.FileService.FileExists(snapshotFile) Then
                Dim renamedSnapshot As FilePath2 = snapshotFile
                renamedSnapshot.SetFileName(newName & ".snap")
                FileServices.FileServices.FileService.MoveFile(snapshotFile, renamedSnapshot, False)
            End If
        End If
        MyBase.Rename(newName)
    End Sub

    ''' <summary>
    ''' Both Save overloads ignore any track list and rewrite the settings file.
    ''' </summary>
    Public NotOverridable Overrides Sub Save()
        WriteSettings()
    End Sub

    Public NotOverridable Overrides Sub Save(ByVal files As List(Of MediaFile))
        WriteSettings()
    End Sub

    ''' <summary>
    ''' Exports the current result, fetched with TriState.True so it is fully ordered, as a plain
    ''' playlist at the default save path in the configured export format. The files argument is not
    ''' used.
    ''' </summary>
    Public Overrides Sub SaveBackup(Optional ByVal files As List(Of MediaFile) = Nothing)
        Dim backup As PlaylistFile = New PlaylistFile(GetDefaultSavePath(), AppState.AppHost.ExportSettings.Format, True)
        backup.Save(GetTracks3(TriState.True))
    End Sub

    ''' <summary>
    ''' Builds the result in stages. It collects candidates from the snapshot or the sources, drops
    ''' excluded paths and "B"-valued RatingLoveBan tracks, applies the rules and adds the include
    ''' exceptions. It then drops excluded paths again for grouped modes, orders the list and
    ''' captures a snapshot if one is due. fillMode False skips ordering, UseDefault allows only
    ''' shuffling, and True also sorts when no playback order is set.
    ''' </summary>
    Private Function QueryTracks(ByVal fillMode As TriState) As List(Of MediaFile)
        ' Hands the unfiltered candidate list to a call that re-enters while FilterTracks is
        ' running.
        If m_tracksQueryCache IsNot Nothing Then
            Return m_tracksQueryCache
        End If
        EnsureLoaded()
        Dim list3 As List(Of MediaFile) = New List(Of MediaFile)()
        ' A frozen playlist with a snapshot resolves its stored paths to tracks and does not
        ' consult any source.
        If Not m_liveUpdating AndAlso m_snapshot IsNot Nothing Then
            For i As Integer = 0 To m_snapshot.Length - 1
                list3.Add(DragDropUtil.GetTrack(m_snapshot(i)))
            Next
        Else
            ' Positive types are flag combinations, so each selected library section adds its
            ' tracks; there is no deduplication between sections.
            If CInt(SourceType) > 0 Then
                If (SourceType And LibraryFilter.MusicLibrary) = LibraryFilter.MusicLibrary Then
                    list3.AddRange(AppState.GetMediaTracks(MediaKind.Music, True))
                End If
                If (SourceType And LibraryFilter.Inbox) = LibraryFilter.Inbox Then
                    list3.AddRange(AppState.GetMediaTracks(MediaKind.Inbox, True))
                End If
                If (SourceType And LibraryFilter.Podcasts) = LibraryFilter.Podcasts Then
                    list3.AddRange(AppState.GetMediaTracks(MediaKind.Podcast, False))
                End If
                If (SourceType And LibraryFilter.AudioBooks) = LibraryFilter.AudioBooks Then
                    list3.AddRange(AppState.GetMediaTracks(MediaKind.AudioBook, True))
                End If
                If (SourceType And LibraryFilter.Video) = LibraryFilter.Video Then
                    list3.AddRange(AppState.GetMediaTracks(MediaKind.Video, False))
                End If
            Else
                ' A zero or negative type means filter sources. Every filter whose stable id,
                ' derived from its display name, is in SourceFilters contributes its tracks, and a
                ' track already seen through an earlier filter is dropped by its sort key.
                Dim existingTagCodes As HashSet(Of Long) = New HashSet(Of Long)()
                For Each item As SmartPlaylist2 In AutoPlaylistStore.GetFilters()
                    Dim libId As Integer = CInt(AutoPlaylistStore.GetStableId(item.GetDisplayName()))
                    If SourceFilters.Contains(libId) Then
                        For Each trackInfo As MediaFile In AppState.GetFilterTracks(item, True)
                            If existingTagCodes.Add(trackInfo.GetSortKey()) Then
                                list3.Add(trackInfo)
                            End If
                        Next
                    End If
                Next
            End If
            ' Tested independently of the branch above, so playlist sources add to whatever the
            ' library or filter sources already produced.
            If (SourceType And LibraryFilter.Playlist) = LibraryFilter.Playlist Then
                ' A generated playlist reads from its own path as its only playlist source.
                If IsGenerated() Then
                    SourcePaths.Clear()
                    SourcePaths.Add(GetPath())
                End If
                Dim existingTrackIds As HashSet(Of Long) = New HashSet(Of Long)()
                For Each sourcePlaylistUrl As FilePath2 In SourcePaths
                    ' The wildcard form collects every playlist whose file lies under the entry's
                    ' directory, except this one. A SmartPlaylist2 that is itself mid-query is
                    ' skipped, and so is any SmartPlaylist instance. Tracks are deduplicated by
                    ' sort key across the whole directory.
                    If String.Compare(sourcePlaylistUrl.GetFileName(), ".xautopf", StringComparison.Ordinal) = 0 Then
                        For Each x As PlaylistFile In AppState.AppHost.GetPlaylists()
                            If sourcePlaylistUrl.GetDirectory().IsUnderPathString(x.Location.Source) AndAlso x.Location.Source <> Location.Source Then
                                If Not TypeOf x Is SmartPlaylist2 OrElse Not DirectCast(x, SmartPlaylist2).m_initialising Then
                                    If Not TypeOf x Is SmartPlaylist Then
                                        m_initialising = True
                                        Try
                                            For Each info As MediaFile In x.GetCachedTracks()
                                                If existingTrackIds.Add(info.GetSortKey()) Then
                                                    list3.Add(info)
                                                End If
                                            Next
                                        Finally
                                            m_initialising = False
                                        End Try
                                    End If
                                End If
                            End If
                        Next
                        Continue For
                    End If
                    ' A direct source is read unless it is this playlist or a smart playlist that
                    ' is mid-query. Its tracks are added without deduplication, and m_initialising
                    ' is cleared in Finally even if reading throws.
                    If sourcePlaylistUrl <> Location.Source Then
                        Dim sourcePlaylist As PlaylistFile = AppState.AppHost.GetPlaylist(sourcePlaylistUrl)
                        If sourcePlaylist IsNot Nothing Then
                            If Not TypeOf sourcePlaylist Is SmartPlaylist2 OrElse Not DirectCast(sourcePlaylist, SmartPlaylist2).m_initialising Then
                                m_initialising = True
                                Try
                                    list3.AddRange(sourcePlaylist.GetCachedTracks())
                                Finally
                                    m_initialising = False
                                End Try
                            End If
                        End If
                    End If
                Next
            End If
            ' Each source folder is scanned through all its subdirectories.
            If (SourceType And LibraryFilter.Folder) = LibraryFilter.Folder Then
                For Each item2 As FilePath2 In SourceFolders
                    list3.AddRange(New MediaNode2(CType(item2, FolderPath)).GetTracks(FileServices.SearchOption.AllDirectories))
                Next
            End If
        End If
        ' Excluded paths are removed before the rules run, scanning backwards so RemoveAt never
        ' shifts an item not yet visited.
        If m_exceptionsExclude.Length > 0 Then
            For index As Integer = list3.Count - 1 To 0 Step -1
                If Array.BinarySearch(Of String)(m_exceptionsExclude, CStr(list3(index).Path), StringComparer.OrdinalIgnoreCase) >= 0 Then
                    list3.RemoveAt(index)
                End If
            Next
        End If
        ' Scans the rule tags once. A Lyrics rule loads the lyrics file a single time per query,
        ' and a RatingLoveBan rule turns off the automatic removal below.
        Dim existingRatings As Boolean = False
        Dim existingLyrics As Boolean = False
        For index As Integer = 0 To GetQuery().Rules.Length - 1
            Dim ruleTag As TagCode = GetQuery().Rules(index).Tag
            If ruleTag <> TagCode.RatingLoveBan Then
                If ruleTag = TagCode.Lyrics AndAlso Not existingLyrics Then
                    existingLyrics = True
                    TrackLibrary.LoadLyricsFile()
                End If
            Else
                existingRatings = True
            End If
        Next
        ' Unless some rule tests RatingLoveBan, tracks whose RatingLoveBan value is exactly "B"
        ' are removed.
        If Not existingRatings Then
            For j As Integer = list3.Count - 1 To 0 Step -1
                If list3(j).GetTagValue(TagCode.RatingLoveBan) = "B" Then
                    list3.RemoveAt(j)
                End If
            Next
        End If
        ' Filtering runs only when there are rules, duplicate filtering or an enabled Limit.
        ' tryQuery is also checked later, where TrackQueue shuffles only a list that skipped this
        ' step.
        Dim tryQuery As Boolean = GetQuery().Rules.Length > 0 OrElse GetQuery().FilterDuplicates OrElse GetQuery().IsRandomOrder
        If tryQuery Then
            ' The cache is set for the duration of FilterTracks and cleared in Finally even if
            ' filtering throws, so every later call queries again.
            m_tracksQueryCache = list3
            Try
                GetQuery().SetEnabled(False)
                Dim settings As PlaylistCriteria = GetQuery()
                ' A frozen list is filtered with a clone whose playback order and Limit flag are
                ' cleared, so filtering neither reorders it nor re-applies the Limit; the stored
                ' criteria are not modified.
                If Not m_liveUpdating AndAlso m_snapshot IsNot Nothing Then
                    settings = GetQuery().Clone()
                    settings.SortOrder = PlaybackOrder.None
                    settings.IsRandomOrder = False
                End If
                list3 = DragDropUtil.FilterTracks(list3, settings)
            Finally
                m_tracksQueryCache = Nothing
            End Try
        End If
        ' Include exceptions are added after filtering, so no rule can drop them. The
        ' PathComparer2 set blocks both tracks already present and repeated entries, and only
        ' tracks reporting IsAccessible are added.
        If m_exceptionsInclude.Length > 0 Then
            Dim hashSet As HashSet(Of FilePath2) = New HashSet(Of FilePath2)(list3.Count, PathComparer2.Instance)
            For Each existingKey As MediaFile In list3
                hashSet.Add(existingKey.Path)
            Next
            For index As Integer = 0 To m_exceptionsInclude.Length - 1
                If Not hashSet.Contains(CType(m_exceptionsInclude(index), FilePath2)) Then
                    hashSet.Add(CType(m_exceptionsInclude(index), FilePath2))
                    Dim info As MediaFile = TrackLibrary.GetTrack(CType(m_exceptionsInclude(index), FilePath2))
                    If info.IsAccessible() Then
                        list3.Add(info)
                    End If
                End If
            Next
        End If
        ' For any grouping other than Track, excluded paths are removed once more from what the
        ' grouped filter and the include step produced.
        If GetQuery().MediaKind <> TagGroup.Track AndAlso m_exceptionsExclude.Length > 0 Then
            For i As Integer = list3.Count - 1 To 0 Step -1
                If Array.BinarySearch(Of String)(m_exceptionsExclude, CStr(list3(i).Path), StringComparer.OrdinalIgnoreCase) >= 0 Then
                    list3.RemoveAt(i)
                End If
            Next
        End If
        ' Ordering is skipped for a frozen playlist that already holds a snapshot, so its stored
        ' order stands.
        If IsLiveUpdating() OrElse m_snapshot Is Nothing Then
            If fillMode <> TriState.False Then
                If GetShuffleMode() <> PlaybackOrder.None Then
                    If Not tryQuery Then
                        ' Shuffling goes through a TrackQueue built from the playback order,
                        ' SampleRatio and grouping, and applies only when no filtering ran.
                        Dim queue As TrackQueue = New TrackQueue(list3, True, GetQuery().SortOrder, GetQuery().SampleRatio, GetQuery().MediaKind, False, RepeatMode.None, 0)
                        list3 = queue.ToTrackList()
                    End If
                ElseIf fillMode = TriState.True Then
                    ' A predefined SortMode wins over SortColumns, and a custom layout's saved
                    ' view, when it loads, overrides both. With explicit sort keys, each key's
                    ' column index maps to that column's tag, and an index past the column list
                    ' gives a None ascending placeholder. For example, keys on columns 1 and 7
                    ' with five columns give [tag of column 1, None].
                    Dim sortFields As SortColumn() = If(GetSortMode() = SortMode.None, GetSortColumns(), SortCriteria.BuildSortCriteria(GetSortMode(), True).ToArray())
                    If GetLayout().CustomSettingsName IsNot Nothing Then
                        Dim savedView As LayoutSnapshot = SettingsHub.ContentLayoutSettings.SavedViewManager.LoadView(GetLayout().CustomSettingsName)
                        If savedView IsNot Nothing Then
                            If savedView.SortState = SortMode.None Then
                                sortFields = New SortColumn(savedView.SortKeys.Length - 1) {}
                                For i As Integer = 0 To sortFields.Length - 1
                                    Dim columnIndex As Integer = savedView.SortKeys(i).ColumnIndex
                                    If columnIndex >= savedView.Columns.Length Then
                                        sortFields(i) = New SortColumn(TagCode.None, SortOrder.Ascending)
                                    Else
                                        sortFields(i) = New SortColumn(savedView.Columns(columnIndex).Code, savedView.SortKeys(i).Order)
                                    End If
                                Next
                            Else
                                sortFields = SortCriteria.BuildSortCriteria(savedView.SortState, True).ToArray()
                            End If
                        End If
                    End If
                    ' A sort on Rank alone becomes Nothing, so ItemComparer receives no sort
                    ' fields.
                    If sortFields IsNot Nothing AndAlso sortFields.Length = 1 AndAlso sortFields(0).SortField = TagCode.Rank Then
                        sortFields = Nothing
                    End If
                    ParallelSort.SortList(Of MediaFile)(list3, New ItemComparer(list3, sortFields))
                End If
            End If
        End If
        ' The first query of a frozen playlist without a snapshot stores the final ordered result
        ' as path strings, and later queries reuse them.
        If Not IsLiveUpdating() AndAlso m_snapshot Is Nothing Then
            m_snapshot = DragDropUtil.ToPathStrings(list3)
        End If
        GetQuery().ResetRules()
        Return list3
    End Function

    ''' <summary>
    ''' Rewrites the whole settings file, and writes nothing while SourceType is zero. After the
    ''' file is closed, a frozen playlist's snapshot is refreshed, the host is notified, and a
    ''' backup is exported when KeepBackup is set. ShuffleMixSettings instances skip the export, and
    ''' export errors are logged instead of raised.
    ''' </summary>
    Private Sub WriteSettings()
        If CInt(SourceType) <> 0 Then
            EnsureLoaded()
            Using stream As FileStream = DriveMediaSource.CreateWriteStream(Location.Source, FileMode.Create)
                Using writer As XmlTextWriter = New XmlTextWriter(stream, Encoding.UTF8)
                    writer.Formatting = Formatting.Indented
                    writer.Indentation = 2
                    writer.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8""")
                    writer.WriteStartElement("SmartPlaylist")
                    writer.WriteAttributeString("SaveStaticCopy", GetKeepBackup().ToString())
                    ' Only LiveUpdating is written, so a file that used ManualRefresh is stored in
                    ' this form from its next save onward.
                    writer.WriteAttributeString("LiveUpdating", IsLiveUpdating().ToString())
                    writer.WriteAttributeString("Layout", CByte(GetLayout().LayoutType).ToString())
                    If GetLayout().LayoutType <> ContentLayout.None AndAlso Not String.IsNullOrEmpty(GetLayout().CustomSettingsName) Then
                        writer.WriteAttributeString("CustomSettingsName", GetLayout().CustomSettingsName)
                    End If
                    writer.WriteAttributeString("LayoutGroupBy", CInt(GetGroupBy()).ToString())
                    If GetRefreshSetting() <> TriState.UseDefault Then
                        writer.WriteAttributeString("ShowHeader", CInt(GetRefreshSetting()).ToString())
                    End If
                    If Not GetHighlightColor().IsEmpty Then
                        writer.WriteAttributeString("HeaderTextFg", GetHighlightColor().ToArgb().ToString())
                    End If
                    If Not GetExportPath().IsEmpty() Then
                        writer.WriteAttributeString("LastPlayedUrl", GetExportPath().ToString())
                    End If
                    ' Written by enum name, such as Random, which LoadFromText matches
                    ' case-insensitively. None matches no name there and reloads as None.
                    writer.WriteAttributeString("ShuffleMode", GetShuffleMode().ToString())
                    writer.WriteAttributeString("ShuffleSameArtistWeight", GetShuffleSameArtistWeight().ToString())
                    Dim groupByText As String
                    Select Case GetQuery().MediaKind
                        Case TagGroup.Track
                            groupByText = "track"
                        Case TagGroup.Album
                            groupByText = "album"
                        Case TagGroup.Work
                            groupByText = "work"
                        Case TagGroup.Grouping
                            groupByText = "grouping"
                        Case Else
                            ' Reverses the load mapping: TagGroup 17 is written as virtual3.
                            groupByText = "virtual" & (CInt(GetQuery().MediaKind) - 15 + 1).ToString()
                    End Select
                    writer.WriteAttributeString("GroupBy", groupByText)
                    writer.WriteAttributeString("ConsolidateAlbums", IsHidden.ToString())
                    ' Records the current library folder, so a later load in portable mode can
                    ' tell whether stored paths need remapping.
                    writer.WriteAttributeString("MusicLibraryPath", AppState.LibraryFolder.ToString())
                    OnSettingsWrite(writer)
                    writer.WriteStartElement("Source")
                    ' Mirrors the loader: the first filter id becomes Type and the others become
                    ' Filter elements, so any SourceType is replaced by the filter list whenever
                    ' filters exist.
                    If SourceFilters.Count > 0 Then
                        writer.WriteAttributeString("Type", SourceFilters(0).ToString())
                        For i As Integer = 1 To SourceFilters.Count - 1
                            writer.WriteStartElement("Filter")
                            writer.WriteAttributeString("Id", SourceFilters(i).ToString())
                            writer.WriteEndElement()
                        Next
                    Else
                        writer.WriteAttributeString("Type", CInt(SourceType).ToString())
                        ' Source paths are written only when SourceType equals Folder or Playlist
                        ' exactly; a combination of flags writes the Type but no SourcePath
                        ' entries.
                        Select Case SourceType
                            Case LibraryFilter.Folder
                                For Each folder As FolderPath In SourceFolders
                                    writer.WriteStartElement("SourcePath")
                                    writer.WriteAttributeString("Location", folder.ToString())
                                    writer.WriteEndElement()
                                Next
                            Case LibraryFilter.Playlist
                                For Each sourcePath As FilePath2 In SourcePaths
                                    writer.WriteStartElement("SourcePath")
                                    writer.WriteAttributeString("Location", sourcePath.ToString())
                                    writer.WriteEndElement()
                                Next
                        End Select
                    End If
                    writer.WriteStartElement("Description")
                    writer.WriteString(GetTitle())
                    writer.WriteEndElement()
                    writer.WriteStartElement("Conditions")
                    writer.WriteAttributeString("CombineMethod", GetQuery().CombineMode.ToString())
                    WriteQueryToFile(writer, GetQuery().Rules)
                    writer.WriteEndElement()
                    writer.WriteStartElement("Limit")
                    writer.WriteAttributeString("FilterDuplicates", GetQuery().FilterDuplicates.ToString())
                    writer.WriteAttributeString("Enabled", GetQuery().IsRandomOrder.ToString())
                    writer.WriteAttributeString("Count", GetQuery().LimitCount.ToString())
                    writer.WriteAttributeString("Type", GetQuery().LimitType.ToString())
                    writer.WriteAttributeString("SelectedBy", GetQuery().LimitBy.ToString())
                    writer.WriteEndElement()
                    ' A predefined sort is stored instead of the column list, matching the
                    ' precedence QueryTracks uses.
                    If GetSortMode() <> SortMode.None Then
                        writer.WriteStartElement("DefinedSort")
                        writer.WriteAttributeString("Id", CInt(GetSortMode()).ToString())
                        writer.WriteEndElement()
                    ElseIf GetSortColumns() IsNot Nothing Then
                        For i As Integer = 0 To GetSortColumns().Length - 1
                            writer.WriteStartElement("SortBy")
                            Dim sortField As SortColumn = GetSortColumns()(i)
                            writer.WriteAttributeString("Field", CByte(sortField.SortField).ToString())
                            writer.WriteAttributeString("Order", sortField.SortDirection.ToString())
                            writer.WriteEndElement()
                        Next
                    End If
                    If MainTag <> TagCode.None Then
                        writer.WriteStartElement("GroupBy")
                        writer.WriteAttributeString("Field", CByte(MainTag).ToString())
                        writer.WriteAttributeString("Compress", IsDirty.ToString())
                        writer.WriteAttributeString("FirstLetter", _filterFirstLetter.ToString())
                        If _formatMethod <> TagCode.None Then
                            writer.WriteAttributeString("SubField", CByte(_formatMethod).ToString())
                        End If
                        writer.WriteEndElement()
                    End If
                    If Groups IsNot Nothing Then
                        writer.WriteStartElement("Fields")
                        For Each fieldGroup As KeyValuePair(Of String, List(Of ColumnDefinition)) In Groups
                            writer.WriteStartElement("Group")
                            writer.WriteAttributeString("Id", fieldGroup.Key)
                            For Each field As ColumnDefinition In fieldGroup.Value
                                writer.WriteStartElement("Field")
                                writer.WriteAttributeString("Code", CByte(field.Code).ToString())
                                writer.WriteAttributeString("Width", field.MinWidth.ToString())
                                writer.WriteEndElement()
                            Next
                            writer.WriteEndElement()
                        Next
                        writer.WriteEndElement()
                    End If
                    ' Exceptions are written as |-joined text, and an empty list produces no
                    ' element, which reloads as an empty array.
                    WriteStringArray(writer, "Exceptions", m_exceptionsExclude)
                    WriteStringArray(writer, "ExceptionsInclude", m_exceptionsInclude)
                    writer.WriteEndElement()
                End Using
            End Using
            If Not m_liveUpdating Then
                SaveSnapshot()
            End If
            AppState.AppHost.OnPlaylistSaved(Me)
            If GetKeepBackup() AndAlso Not TypeOf Me Is ShuffleMixSettings Then
                Try
                    SaveBackup(Nothing)
                Catch ex As Exception
                    ErrorLog.LogWithTimestamp("Unable to export: " & GetDisplayName() & ",ex=" & ex.Message)
                End Try
            End If
        End If
    End Sub

    Protected Overridable Sub OnSettingsWrite(ByVal writer As XmlTextWriter)
    End Sub

    ''' <summary>
    ''' Writes m_snapshot to the .snap file as an Int32 count followed by BinaryWriter's
    ''' length-prefixed strings, the format LoadFromText and MigrateSnapshots read. When no snapshot
    ''' is held, QueryTracks runs first. It fills m_snapshot only when live updating is off, so
    ''' callers set that flag before calling here.
    ''' </summary>
    Private Sub SaveSnapshot()
        If m_snapshot Is Nothing Then
            QueryTracks(TriState.UseDefault)
        End If
        Dim snapshotFile As FilePath2 = Location.Source
        snapshotFile.SetExtension(".snap")
        Using snapshot As FileStream = DriveMediaSource.CreateWriteStream(snapshotFile, FileMode.Create)
            Using writer As BinaryWriter = New BinaryWriter(snapshot)
                writer.Write(m_snapshot.Length)
                For index As Integer = 0 To m_snapshot.Length - 1
                    writer.Write(m_snapshot(index))
                Next
                NativeClipHelpers.FlushFileStream(snapshot)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Applies a path rename map to every .snap file under the playlists folder, replacing each
    ''' stored path found in the map. A file is rewritten only when at least one entry changed. If
    ''' the matching .xautopf playlist is loaded and holds a snapshot, its in-memory array is
    ''' replaced too. An exception while handling one file is caught, and the loop moves on to the
    ''' next.
    ''' </summary>
    Public Shared Sub MigrateSnapshots(ByVal fileUrls As Dictionary(Of FilePath2, FilePath2))
        Dim strArray As String() = Nothing
        For Each item As FilePath2 In FileServices.FileServices.FileSearch.FindFiles(AppState.AppHost.PlaylistsFolder, "*.snap", FileServices.SearchOption.AllDirectories, False)
            Try
                Dim changeMade As Boolean = False
                Using itemData As FileStream = FileServices.FileServices.FileService.OpenFile(item, FileShare.Read, FileOptions.SequentialScan, True)
                    If itemData IsNot Nothing Then
                        Using itemStream As BinaryReader = New BinaryReader(itemData)
                            Dim total As Integer = itemStream.ReadInt32()
                            strArray = New String(total - 1) {}
                            For index As Integer = 0 To total - 1
                                Dim fromMap As FilePath2 = New FilePath2(itemStream.ReadString())
                                Dim toMap As FilePath2
                                If fileUrls.TryGetValue(fromMap, toMap) Then
                                    strArray(index) = CStr(toMap)
                                    changeMade = True
                                Else
                                    strArray(index) = CStr(fromMap)
                                End If
                            Next
                        End Using
                    End If
                End Using
                If changeMade Then
                    Dim autoItem As FilePath2 = item
                    autoItem.SetExtension(".xautopf")
                    Dim autoPlaylist As SmartPlaylist2 = TryCast(AppState.AppHost.GetPlaylist(autoItem), SmartPlaylist2)
                    If autoPlaylist IsNot Nothing AndAlso autoPlaylist.m_snapshot IsNot Nothing Then
                        autoPlaylist.m_snapshot = strArray
                    End If
                    Using snapshot As FileStream = DriveMediaSource.CreateWriteStream(item, FileMode.Create)
                        Using writer As BinaryWriter = New BinaryWriter(snapshot)
                            writer.Write(strArray.Length)
                            For index As Integer = 0 To strArray.Length - 1
                                writer.Write(strArray(index))
                            Next
                            NativeClipHelpers.FlushFileStream(snapshot)
                        End Using
                    End Using
                End If
            Catch exception As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Writes each rule as a Condition element with the attributes ReadCondition expects. A nested
    ''' query becomes an And or Or child inside its Condition, with its own CombineMethod, written
    ''' recursively.
    ''' </summary>
    Private Sub WriteQueryToFile(ByVal writer As XmlTextWriter, ByVal conditions As TagCondition())
        For Each condition As TagCondition In conditions
            writer.WriteStartElement("Condition")
            writer.WriteAttributeString("Field", condition.Tag.ToString())
            writer.WriteAttributeString("Comparison", condition.Comparison.ToString())
            Select Case condition.Comparison
                Case QueryComparisonType.IsIn, QueryComparisonType.IsNotIn
                    ' Values are numbered from 1, matching the Value1, Value2 scan in
                    ' ReadCondition.
                    For num As Integer = 1 To condition.Values.Length
                        writer.WriteAttributeString("Value" & num, condition.Values(num - 1))
                    Next
                Case QueryComparisonType.InRange, QueryComparisonType.NotInRange
                    writer.WriteAttributeString("Value1", condition.Value.ToString())
                    writer.WriteAttributeString("Value2", condition.SecondValue.ToString())
                Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
                Case Else
                    writer.WriteAttributeString("Value", condition.Value.ToString())
            End Select
            If condition.NestedCondition IsNot Nothing AndAlso condition.NestedCondition.Rules.Length > 0 Then
                writer.WriteStartElement(If(condition.NestType = QueryNestType.Or, "Or", "And"))
                writer.WriteAttributeString("CombineMethod", condition.NestedCondition.CombineMode.ToString())
                WriteQueryToFile(writer, condition.NestedCondition.Rules)
                writer.WriteEndElement()
            End If
            writer.WriteEndElement()
        Next
    End Sub

    ''' <summary>
    ''' Joins the values with | inside one element and writes nothing for an empty array; the loader
    ''' splits on the same character.
    ''' </summary>
    Private Sub WriteStringArray(ByVal writer As XmlTextWriter, ByVal tagName As String, ByVal values As String())
        If values.Length > 0 Then
            writer.WriteStartElement(tagName)
            For index As Integer = 0 To values.Length - 1
                If index > 0 Then
                    writer.WriteString("|")
                End If
                writer.WriteString(values(index))
            Next
            writer.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' A non-empty title wins. Otherwise the text is the query description plus the source folders
    ''' or the resolvable source playlists, and playlist sources that cannot be found are left out.
    ''' </summary>
    Public Function GetDisplayText() As String
        Dim decription As String
        If Not String.IsNullOrEmpty(GetTitle()) Then
            Return GetTitle()
        End If
        Select Case SourceType
            Case LibraryFilter.Folder
                Return GetQuery().ToString() & " " & Localiser.GetText("TMP.msg.from", "from") & " " & SourceFolders.ToString()
            Case LibraryFilter.Playlist
                decription = ""
                For Each sourcePath As FilePath2 In SourcePaths
                    Dim sourcePlaylist As PlaylistFile = AppState.AppHost.GetPlaylist(sourcePath)
                    If sourcePlaylist IsNot Nothing Then
                        If decription.Length > 0 Then
                            decription = decription & "; "
                        End If
                        decription = decription & sourcePlaylist.ToString()
                    End If
                Next
                Return GetQuery().ToString() & If(decription.Length = 0, "", " " & Localiser.GetText("TMP.msg.from", "from") & " " & decription)
            Case Else
                Return GetQuery().ToString()
        End Select
    End Function

    ''' <summary>
    ''' Signature of the mapPath lambda in LoadFromText, which maps one stored path string to
    ''' another.
    ''' </summary>
    Private Delegate Function StringTransform(ByVal value As String) As String
End Class
