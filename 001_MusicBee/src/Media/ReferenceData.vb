Namespace Media

    ''' <summary>
    ''' The lists of values offered for a tag field in drop-downs and auto-complete: a list set by
    ''' the program (moods and occasions from the settings file, the video kinds), merged with
    ''' the values the library's files hold for the field.
    ''' </summary>
    Friend NotInheritable Class ReferenceData

        Private Shared ReadOnly lists As New Dictionary(Of TagCode, String())
        Private Shared ReadOnly listsLock As New Object

        Shared Sub New()
            ' The order follows the VideoKind numbers, which the tag editor uses as the index.
            lists(TagCode.VideoKind) = New String() {
                Localisation.GetTranslation("Main.menu.Video", "Video"),
                Localisation.GetTranslation("Tag.msg.MVideo", "Music Video"),
                Localisation.GetTranslation("Tag.msg.Film", "Film"),
                Localisation.GetTranslation("Tag.msg.Show", "TV Show")}
        End Sub

        Public Shared Sub SetList(ByVal field As TagCode, ByVal values As String())
            SyncLock listsLock
                lists(field) = values
            End SyncLock
        End Sub

        ''' <summary>
        ''' The set values first kept in their order when the field has a fixed list (VideoKind);
        ''' otherwise the set values and the library's values together, without repeats (case
        ''' ignored), sorted.
        ''' </summary>
        Public Shared Function List(ByVal field As TagCode) As String()
            Dim values As String() = Nothing
            SyncLock listsLock
                lists.TryGetValue(field, values)
            End SyncLock
            If field = TagCode.VideoKind Then Return values

            Dim merged As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If values IsNot Nothing Then merged.UnionWith(values)
            Dim libraryValues As String() = Library.GetDistinctValues(field)
            If libraryValues IsNot Nothing Then
                For Each value As String In libraryValues
                    If Not String.IsNullOrEmpty(value) Then merged.Add(value)
                Next
            End If
            Dim result(merged.Count - 1) As String
            merged.CopyTo(result)
            Array.Sort(result, StringComparer.CurrentCultureIgnoreCase)
            Return result
        End Function

    End Class

End Namespace
