''' <summary>
''' Holds one content layout's view settings: columns, sort state and keys, grouping tag, filter,
''' column source, tag view and column view state. CloneSettings gives an independent copy, so the
''' copy can be changed without changing the snapshot it came from.
''' </summary>
Friend NotInheritable Class LayoutSnapshot
    Public Layout As ContentLayoutKey
    Public UseDefaults As Boolean
    Public Columns As ColumnDefinition()
    Public SortState As SortMode
    Public SortKeys As ColumnSort()
    Public GroupTag As MusicBee.Media.TagCode
    Public ShowHidden As Boolean
    Public Filter As RowStyle
    Public Source As ColumnTemplate
    Public TagSettings As TagViewSettings
    Public ViewState As ColumnSettings

    Public Sub New(ByVal contentLayout As MusicBee.ContentLayout)
        Layout = New ContentLayoutKey(contentLayout)
    End Sub

    ''' <summary>
    ''' Only Layout is set here; every other field keeps its default until the caller fills it in.
    ''' </summary>
    Public Sub New(ByVal layoutKey As ContentLayoutKey)
        Layout = layoutKey
    End Sub

    ''' <summary>
    ''' MemberwiseClone copies every field first, then the reference fields are replaced with
    ''' copies. Each column is cloned one by one, and SortKeys gets a new array holding the same
    ''' elements. Columns and SortKeys must not be Nothing, because they are used without a check.
    ''' The other four reference fields are copied only when they are set, so a Nothing stays
    ''' Nothing in the copy.
    ''' </summary>
    Public Function CloneSettings() As LayoutSnapshot
        Dim copy As LayoutSnapshot = DirectCast(MemberwiseClone(), LayoutSnapshot)
        copy.Columns = New ColumnDefinition(Columns.Length - 1) {}
        For index As Integer = 0 To Columns.Length - 1
            copy.Columns(index) = Columns(index).Clone()
        Next
        copy.SortKeys = DirectCast(SortKeys.Clone(), ColumnSort())
        If Filter IsNot Nothing Then
            copy.Filter = Filter.Clone()
        End If
        If Source IsNot Nothing Then
            copy.Source = Source.Clone()
        End If
        If TagSettings IsNot Nothing Then
            copy.TagSettings = TagSettings.Duplicate()
        End If
        If ViewState IsNot Nothing Then
            copy.ViewState = ViewState.Clone()
        End If
        Return copy
    End Function
End Class
