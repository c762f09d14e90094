' Holds one view's column layout as public fields: sort keys and directions, a grouping tag,
' header and cell fonts, per-column tags, fonts and widths, display flags, a filter and view
' state. Clone returns a copy whose arrays and Filter can be edited without touching the original,
' so an instance can serve as a working copy.
Imports MusicBee.Media

Friend NotInheritable Class ColumnSettings

    Public PrimarySort As AlbumSortKey
    Public SecondarySort As AlbumSortKey
    Public PrimaryTag As TagCode
    Public PrimaryAscending As Boolean
    Public SecondaryAscending As Boolean
    Public GroupTag As TagCode = TagCode.Genre
    Public GroupSort As AlbumSortKey
    Public FirstTag As TagCode
    Public SecondTag As TagCode
    Public ShowHeaders As Boolean
    Public HeaderFont As SortMode
    Public CellFont As SortMode
    ''' <summary>
    ''' Columns, Fonts and ColumnWidths each get five slots, indices 0 to 4, because the bound in
    ''' New T(4) is the last index.
    ''' </summary>
    Public Columns As TagCode() = New TagCode(4) {}
    Public Fonts As Font() = New Font(4) {}
    Public ColumnWidths As Integer() = New Integer(4) {}
    Public AllowResize As Boolean
    Public WrapText As Boolean
    Public AutoSize As Boolean
    Public ShowIcons As Boolean
    Public ShowTotals As Boolean
    Public RowHeight As Integer
    Public Sortable As Boolean
    Public TextAlignment As ContentAlignment
    Public Visible As Boolean
    Public Frozen As Boolean
    Public Dock As AlbumTracksDisplayLocation
    Public Filter As TagColumnSettings = New TagColumnSettings()
    Public ViewState As bmz = Nothing
    ''' <summary>
    ''' Eleven flags, indices 0 to 10.
    ''' </summary>
    Public OptionFlags As Boolean() = New Boolean(10) {}

    Public Function Clone() As ColumnSettings
        ' MemberwiseClone copies references, so the arrays and Filter would still be this
        ' instance's objects until replaced below. Array.Clone is shallow, so the Font objects
        ' stay shared.
        Dim copy As ColumnSettings = DirectCast(MemberwiseClone(), ColumnSettings)
        copy.Columns = DirectCast(Columns.Clone(), TagCode())
        copy.Fonts = DirectCast(Fonts.Clone(), Font())
        copy.ColumnWidths = DirectCast(ColumnWidths.Clone(), Integer())
        copy.Filter = Filter.Clone()
        copy.OptionFlags = DirectCast(OptionFlags.Clone(), Boolean())
        Return copy
    End Function

End Class
