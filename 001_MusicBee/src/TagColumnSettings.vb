' Holds the settings for a tag column as public fields. Clone makes a shallow copy, then gives the
' copy its own _sortTags, _fonts and _backupTags arrays. Slot edits on either side then stay
' separate, but the Font objects themselves are shared.
Imports MusicBee.Media

Friend NotInheritable Class TagColumnSettings
    Public _showHeader As Boolean
    Public _sortTags As TagCode()
    Public _primaryTag As TagCode
    Public _secondaryTag As TagCode
    Public _backupTags As TagCode()
    Public _showIcons As Boolean
    Public _showCounts As Boolean
    Public _wrapText As Boolean
    Public _autoSize As Boolean
    Public _isLocked As Boolean
    Public _fonts As Font()
    Public _headerFont As Font
    Public _bodyFont As Font
    Public _footerFont As Font
    Public _columnCount As Integer
    Public _layout As SortOrder2

    Public Sub New()
        ' Provides five sort tag slots and three font slots. _backupTags is not created here and
        ' stays Nothing.
        Me._sortTags = New TagCode(4) {}
        Me._fonts = New Font(2) {}
    End Sub

    Public Function Clone() As TagColumnSettings
        Dim copy As TagColumnSettings = CType(MyBase.MemberwiseClone(), TagColumnSettings)
        copy._sortTags = CType(Me._sortTags.Clone(), TagCode())
        copy._fonts = CType(Me._fonts.Clone(), Font())
        ' _backupTags must be assigned before Clone is called, because the constructor leaves it
        ' Nothing.
        copy._backupTags = CType(Me._backupTags.Clone(), TagCode())
        Return copy
    End Function
End Class
