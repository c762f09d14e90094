' Lets the user choose which tag fields the tag panel shows. ShowFieldsMenu opens a field-picker
' popup, and the popup calls back AddField, RemoveField and MoveField. Each of these edits
' SettingsHub.TagPanelSettings.TagFields in place and returns the updated list as an array for the
' popup to redraw. The shared _fieldsChanged flag is reset each time the popup opens, so
' OnPickerClosed refreshes the panels only if a callback really changed the list during that
' session.
Imports MusicBee.Media

Friend NotInheritable Class DisplayFieldsMenu
    Private Shared _fieldsChanged As Boolean

    Public Shared Sub ShowFieldsMenu(control As TooltipControl)
        DisplayFieldsMenu._fieldsChanged = False
        ' An empty list is seeded with Artist, Album, Title and Rating, so the picker always opens
        ' with some fields already selected.
        If SettingsHub.TagPanelSettings.TagFields.Count = 0 Then
            SettingsHub.TagPanelSettings.TagFields.AddRange(New TagCode() {TagCode.Artist, TagCode.Album, TagCode.Title, TagCode.Rating})
        End If

        Dim tags As List(Of ColumnDefinition) = TagCache.GetTagList(TagFlags.Displayable, True)
        ' The loop runs backwards so that RemoveAt does not shift the indices still to be visited.
        For index As Integer = tags.Count - 1 To 0 Step -1
            Select Case tags(index).Code
                Case TagCode.DiscCount, TagCode.EpisodeDate, TagCode.EpisodeDescription, TagCode.TrackCount, TagCode.VideoEpisode, TagCode.Genres, TagCode.MovementCount, TagCode.ShowMovement
                    tags.RemoveAt(index)
            End Select
        Next

        ' The popup opens at the mouse's X position. Its Y is two line heights plus 8 pixels below
        ' the bottom of the control's header.
        FieldPickerPopup.Show(Program.MainWindow, New Point(Control.MousePosition.X, control.PointToScreen(New Point(0, control.GetHeaderHeight())).Y + DisplayScale.LineHeight * 2 + 8), Localiser.GetText("Main.menu.DispFields", "Set Displayed Fields"), tags, New TagCode() {TagCode.Album, TagCode.Artist, TagCode.AlbumArtist, TagCode.Comment, TagCode.Composer, TagCode.DiscNo, TagCode.Genre, TagCode.Mood, TagCode.Occasion, TagCode.Rating, TagCode.TrackNo, TagCode.Year}, SettingsHub.TagPanelSettings.TagFields.ToArray(), New TagMapper(AddressOf DisplayFieldsMenu.AddField), New ColumnDeselectHandler(AddressOf DisplayFieldsMenu.RemoveField), New TagMapper2(AddressOf DisplayFieldsMenu.MoveField), New MethodInvoker(AddressOf DisplayFieldsMenu.OnPickerClosed))
    End Sub

    Private Shared Sub OnPickerClosed()
        If DisplayFieldsMenu._fieldsChanged Then
            StatusReporter.RefreshPanels(False, False)
        End If
    End Sub

    Private Shared Function AddField(tag As TagCode, position As Integer) As TagCode()
        DisplayFieldsMenu._fieldsChanged = True
        ' A position of -1 appends the field. Any other position is 1-based, so position 1 inserts
        ' at index 0.
        If position = -1 Then
            SettingsHub.TagPanelSettings.TagFields.Add(tag)
        Else
            SettingsHub.TagPanelSettings.TagFields.Insert(position - 1, tag)
        End If

        Return SettingsHub.TagPanelSettings.TagFields.ToArray()
    End Function

    Private Shared Function RemoveField(tag As TagCode) As TagCode()
        ' The last remaining field is never removed. When a removal is refused the flag stays
        ' unchanged, so closing the popup triggers no refresh.
        If SettingsHub.TagPanelSettings.TagFields.Count > 1 Then
            DisplayFieldsMenu._fieldsChanged = True
            SettingsHub.TagPanelSettings.TagFields.Remove(tag)
        End If

        Return SettingsHub.TagPanelSettings.TagFields.ToArray()
    End Function

    Private Shared Function MoveField(tag As TagCode, position As Integer) As TagCode()
        ' A tag that is not in the list is ignored. Otherwise the tag is removed first and then
        ' inserted at position-1 in the shortened list. For example, moving A to position 3 in
        ' [A,B,C] gives [B,C] and then [B,C,A].
        Dim currentIndex As Integer = SettingsHub.TagPanelSettings.TagFields.IndexOf(tag)
        If currentIndex <> -1 Then
            DisplayFieldsMenu._fieldsChanged = True
            position -= 1
            SettingsHub.TagPanelSettings.TagFields.RemoveAt(currentIndex)
            SettingsHub.TagPanelSettings.TagFields.Insert(position, tag)
        End If

        Return SettingsHub.TagPanelSettings.TagFields.ToArray()
    End Function
End Class
