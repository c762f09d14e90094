' Holds the data for the artwork layout and for a tab's initial state and content, as public
' fields. Apart from ArtworkLayoutOptions.Clone, the file has no logic.
Namespace Settings
Friend Class ArtworkLayoutOptions
    Public PictureGroupBy As PictureFileGrouping
    Public VideoPictureGroupBy As PictureFileGrouping
    Public AlbumContentGroupBy As Media.TagCode
    Public AlbumGroupByFirstCharacter As Boolean
    Public ArtistGroupByFirstCharacter As Boolean
    Public SortOrder As Media.DefinedSortOrder
    Public VideoSortOrder As Media.DefinedSortOrder
    ''' <summary>
    ''' Visual Basic array declarations give the upper bound, so each of these three arrays has four
    ''' slots and HidePanels has eleven.
    ''' </summary>
    Public Font(3) As Drawing.Font
    Public Field(3) As Media.TagCode
    Public Contrast(3) As Integer
    Public IncludeHighlighting As Boolean
    Public MergeFields As Boolean
    Public AlwaysShowAlbums As Boolean
    Public HideAlbumCount As Boolean
    Public FitPicturesToPanel As Boolean
    Public FixedPictureGap As Integer
    Public OverlayTextOnPicture As Boolean
    Public TextTransparentBg As Boolean
    Public HidePanels(10) As Boolean
    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the clone shares the Font, Field, Contrast and
    ''' HidePanels arrays with the original. Changing an element through either object changes both,
    ''' unless the clone is given new arrays first.
    ''' </summary>
    Public Function Clone() As ArtworkLayoutOptions
        Return DirectCast(Me.MemberwiseClone, ArtworkLayoutOptions)
    End Function
End Class
Friend Class InitialTabConfiguration
    Public TabHeaderOverrideText As String
    Public TabLock As TabLockState
    Public TabPin As TabPinType
    Public TabHidden As Boolean
    Public ContentLocation As ContentLocation
    Public View As ContentView
    Public IsCustomView As Boolean
    Public LibraryFilterName As String
    ''' <summary>
    ''' This has six entries, each Nothing until a string array is assigned to it.
    ''' </summary>
    Public ColumnBrowserValues(5)() As String
    Public LibraryExplorerSelectedNodePath As String
    Public ThumbBrowserDisplayField As Media.TagCode
    Public ThumbBrowserFilterField As Media.TagCode
    Public ThumbBrowserFilterValue As String
    Public ThumbBrowserSortByCount As Boolean
    Public ThumbBrowserGroupByField As Media.TagCode
    Public ThumbBrowserGroupByFirstLetter As Boolean
    Public PlaylistManagerDefaultUrl As Url
    ''' <summary>
    ''' Both panel arrays have upper bound 11, so each holds twelve entries.
    ''' </summary>
    Public PanelsDisplayState(11) As PanelDisplayState
    Public PanelsDefaultToAutoOpen(11) As Boolean
    Public ColumnBrowserHidden As Boolean
    Public ThumbBrowserHidden As Boolean
    Public LibraryExplorerHidden As Boolean
    Public ArtworkPanelGroupBy As PictureFileGrouping
    Public TopIndex As Integer
    ''' <summary>
    ''' It starts at -1, which is no list position, while TopIndex starts at 0.
    ''' </summary>
    Public SelectedIndex As Integer = -1
    Public SearchEntireLibrary As Boolean
    Public SearchTextFilterValue As String
    Public SearchQueryFilter As Media.Query
End Class
Friend Class InitialTabContentConfiguration
    Public LibraryExplorerFilterValue As String
    Public ThumbBrowerFilterValue As String
    ''' <summary>
    ''' Unlike ColumnBrowserValues, this jagged array is not sized, so it stays Nothing until one is
    ''' assigned.
    ''' </summary>
    Public ColumnBrowserFilterValues()() As String
End Class
End Namespace
