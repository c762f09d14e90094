' Edits a list of named filters, where each row pairs a title box, a button showing the filter's
' query and a remove button with a SmartPlaylist2 held in the row. Adding, editing and removing
' rows mark the presenter dirty. EditFilter opens a modal search dialog that writes the query into
' the row's playlist, and UpdateQueryText mirrors that query on the button. OkButton_Click goes
' through ApplyChanges, which saves the usable rows and carries any renames to linked playlists
' and files. Each remove button's Tag holds its row index, so RenumberRows has to run after every
' change to the list.
Imports RenriLix
Imports RenriLix.Media

Partial Friend NotInheritable Class DialogBase
    Inherits DialogFormBase

    ''' <summary>
    ''' Pixel height of one row; all vertical offsets, the scroll height and the window shrink step
    ''' in this class are multiples of it.
    ''' </summary>
    Private ReadOnly _rowHeight As Integer
    ''' <summary>
    ''' Rows in display order; a row's position in this list is the index stored in its remove
    ''' button's Tag.
    ''' </summary>
    Private ReadOnly _rows As List(Of FilterRow)

    ''' <summary>
    ''' Assumes at least one row exists, since row 0 is read without a check.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        _rows(0).TitleBox.FocusControl()
    End Sub

    ''' <summary>
    ''' Sets the button text to the query text, then appends a bracketed suffix. A non-empty view
    ''' name wins and ends the method early; otherwise only the four listed layouts add a localised
    ''' label, and any other layout leaves the bare query.
    ''' </summary>
    Private Sub UpdateQueryText(row As FilterRow)
        Dim playlist As SmartPlaylist2 = row.Filter
        row.QueryButton.Text = playlist.GetQuery().ToString()
        If Not String.IsNullOrEmpty(playlist.GetLayout().ViewName) Then
            row.QueryButton.Text &= "  [" & playlist.GetLayout().ViewName & "]"
            Return
        End If
        Select Case playlist.GetLayout().Layout
            Case ContentLayout.Artwork
                row.QueryButton.Text &= "  [" & Localiser.GetText("Main.menu.Artwork", "Artwork") & "]"
            Case ContentLayout.AlbumAndTracks
                row.QueryButton.Text &= "  [" & Localiser.AlbumAndTracksMenuText & "]"
            Case ContentLayout.Jukebox
                row.QueryButton.Text &= "  [" & Localiser.JukeboxMenuText & "]"
            Case ContentLayout.TrackDetail
                row.QueryButton.Text &= "  [" & Localiser.TrackDetailsMenuText & "]"
        End Select
    End Sub

    ''' <summary>
    ''' Must follow any insert or removal, because RemoveButton_Click turns the Tag straight back
    ''' into a list index.
    ''' </summary>
    Private Sub RenumberRows()
        For i As Integer = 0 To _rows.Count - 1
            _rows(i).RemoveButton.Tag = i
        Next
    End Sub

    ''' <summary>
    ''' With 3 rows of 24 pixels, for example, the scrollable height becomes 72.
    ''' </summary>
    Private Sub UpdateScrollHeight()
        _scrollHost.VerticalScrollHeight = _rows.Count * _rowHeight
    End Sub

    ''' <summary>
    ''' With no rows, a row is created and its editor opened. If the last row's query text is still
    ''' empty, its editor is reopened and no further row is added. Otherwise a new row is added,
    ''' scrolled into view and focused for typing a title.
    ''' </summary>
    Private Sub AddButton_Click(sender As Object, e As EventArgs)
        _presenter.SetDirty(True)
        If _rows.Count = 0 Then
            AddFilterRow()
            RenumberRows()
            UpdateScrollHeight()
            Invalidate(True)
            EditFilter(0)
            Return
        End If
        If _rows(_rows.Count - 1).QueryButton.Text.Length = 0 Then
            EditFilter(_rows.Count - 1)
            _scrollHost.VerticalScrollPosition = _rows.Count * _rowHeight
            Return
        End If
        AddFilterRow()
        RenumberRows()
        UpdateScrollHeight()
        _scrollHost.VerticalScrollPosition = _rows.Count * _rowHeight
        Invalidate(True)
        _rows(_rows.Count - 1).TitleBox.FocusControl()
    End Sub

    Private Sub EditButton_Click(sender As Object, e As EventArgs)
        EditFilter(CInt(DirectCast(sender, HoverButton).Tag))
    End Sub

    ''' <summary>
    ''' Disposes the removed row's controls and moves every later row up by one row height. The
    ''' window, Add, OK and Cancel buttons shrink or move only while few rows remain, and the scroll
    ''' position is clamped. For example, with 7 rows of 20 pixels left and position 60, 60 + 100
    ''' &gt;= 140, so the position becomes (7 - 5) * 20 = 40.
    ''' </summary>
    Private Sub RemoveButton_Click(sender As Object, e As EventArgs)
        _presenter.SetDirty(True)
        _scrollHost.SuspendLayout()
        Dim index As Integer = CInt(DirectCast(sender, MessageButton).Tag)
        Dim removed As FilterRow = _rows(index)
        _rows.RemoveAt(index)
        removed.TitleBox.Dispose()
        removed.QueryButton.Dispose()
        removed.RemoveButton.Dispose()
        While index < _rows.Count
            Dim row As FilterRow = _rows(index)
            DirectCast(row.TitleBox, ScrollHost).TopEdge -= _rowHeight
            row.QueryButton.TopEdge -= _rowHeight
            ' The query button's hosted control also carries the row index in its Tag, so it
            ' shifts down by one along with the row.
            row.QueryButton._hostedControl.Tag = index
            row.RemoveButton.TopEdge -= _rowHeight
            index += 1
        End While
        RenumberRows()
        If _rows.Count < 5 Then
            _addButton.TopEdge -= _rowHeight
            If _rows.Count < 2 Then
                Height -= _rowHeight
                _presenter.Height -= _rowHeight
                _okButton.TopEdge -= _rowHeight
                _cancelButton.TopEdge -= _rowHeight
            End If
        End If
        If _rows.Count <= 5 Then
            UpdateScrollHeight()
        End If
        If _scrollHost.VerticalScrollPosition + 5 * _rowHeight >= _rows.Count * _rowHeight Then
            _scrollHost.VerticalScrollPosition = Math.Max(0, (_rows.Count - 5) * _rowHeight)
        End If
        _scrollHost.ResumeLayout()
        Invalidate(True)
    End Sub

    ''' <summary>
    ''' The first edit of a row creates a playlist with an empty path and a placeholder query: a
    ''' single empty Composer condition combined with Any. If the dialog is cancelled, that playlist
    ''' stays on the row but the button text stays empty, so ApplyChanges skips the row.
    ''' </summary>
    Private Sub EditFilter(index As Integer)
        Dim row As FilterRow = _rows(index)
        Dim criteria As PlaylistCriteria
        If row.Filter Is Nothing Then
            row.Filter = New SmartPlaylist2(FilePath2.Empty)
            criteria = New PlaylistCriteria(New TagCondition(TagCode.Composer, "")) With {.CombineMode = QueryCombineMethod.Any}
            row.Filter.SetQuery(criteria)
        Else
            criteria = row.Filter.GetQuery()
        End If
        Using dialog As New SearchDialog(Program.DefaultLocation)
            dialog.Show2(criteria, Localiser.GetText("LFM.msg.FiEd", "Filter Editor") & If(row.TitleBox.Text.Length = 0, "", " - " & row.TitleBox.Text), Localiser.SaveButtonText, True, Nothing)
            dialog.ShowItem(row.Filter, False)
            ' Only an OK result marks the dialog dirty and refreshes the button text.
            If dialog.ShowModal(Me) = DialogOutcome.OK Then
                _presenter.SetDirty(True)
                row.TitleBox.FocusControl()
                UpdateQueryText(row)
            End If
        End Using
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs)
        If ApplyChanges() Then
            DialogResult = DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' A row is saved only when it has a filter, a title that is non-empty after trailing
    ''' whitespace is trimmed, and non-empty query text. The display name is still set on every row
    ''' that has a filter. Names are compared ignoring case, so "Rock" to "rock" is not a rename.
    ''' Always returns True.
    ''' </summary>
    Protected Overrides Function ApplyChanges() As Boolean
        Dim renamedFiles As New List(Of KeyValuePair(Of FilePath2, FilePath2))
        Dim filters As New List(Of SmartPlaylist2)
        For i As Integer = 0 To _rows.Count - 1
            Dim row As FilterRow = _rows(i)
            If row.Filter IsNot Nothing Then
                Dim oldName As String = row.Filter.GetDisplayName()
                Dim newName As String = _rows(i).TitleBox.Text.TrimEnd()
                Dim oldPath As FilePath2 = row.Filter.GetPath()
                Dim renamed As Boolean = String.Compare(newName, oldName, StringComparison.OrdinalIgnoreCase) <> 0
                row.Filter.SetDisplayName(newName)
                If newName.Length > 0 AndAlso row.QueryButton.Text.Length > 0 Then
                    filters.Add(row.Filter)
                    If renamed Then
                        ' Playlists whose SourceId matches the stable id of the old name are
                        ' re-pointed to the new name and saved one by one.
                        For Each item As Object In AppState.AppHost.GetPlaylists()
                            Dim playlist As SmartPlaylist2 = TryCast(item, SmartPlaylist2)
                            If playlist IsNot Nothing AndAlso playlist.SourceId = AutoPlaylistStore.GetStableId(oldName) Then
                                playlist.SourceId = AutoPlaylistStore.GetStableId(newName)
                                playlist.Save()
                            End If
                        Next
                        ' The new path keeps the old folder and extension and changes only the
                        ' file name to the new title.
                        Dim newPath As FilePath2 = oldPath
                        newPath.SetFileName(newName & oldPath.GetExtension())
                        renamedFiles.Add(New KeyValuePair(Of FilePath2, FilePath2)(oldPath, newPath))
                    End If
                End If
            End If
        Next
        AutoPlaylistStore.SaveFilters(filters)
        _presenter.SetDirty(False)
        StatusReporter.ApplyRenames(renamedFiles)
        Return True
    End Function

    Private Sub CancelButton_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Groups one row's three controls with its filter; Filter stays Nothing until the row is first
    ''' edited.
    ''' </summary>
    Private NotInheritable Class FilterRow
        Public ReadOnly TitleBox As TextBoxControl
        Public ReadOnly QueryButton As AttachedButton
        Public ReadOnly RemoveButton As MessageButton
        Public Filter As SmartPlaylist2

        Public Sub New(title As TextBoxControl, query As AttachedButton, remove As MessageButton)
            TitleBox = title
            QueryButton = query
            RemoveButton = remove
        End Sub
    End Class

End Class
