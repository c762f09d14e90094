' Edits a radio playlist: the view used to display it, the minimum artist gap, the play order, and
' an ordered list of smart-playlist criteria, each with a track count. Load fills the controls and
' builds one row of controls per criterion. Adding, inserting, deleting and Alt+arrow reordering
' keep criteriaRows, radioPlaylist.Criteria and each row's Tag indexes in step. They also shift
' later rows and resize both this panel and parentWindow. The action button writes the edits back,
' saves, and raises PanelClosing with OK; the close button raises it with Cancel.
Imports MusicBee.Controls

Partial Friend NotInheritable Class RadioPlaylistEditorPanel
    Inherits DesignerPanel

    ''' <summary>
    ''' A structure, but its fields are control references, so a copied row taken from criteriaRows
    ''' still moves and retags the same controls.
    ''' </summary>
    Private Structure CriteriaRow
        Public CriteriaControl As TextBoxLabel
        Public CountControl As TextBox
        Public AddButton As Button
        Public DeleteButton As Button
    End Structure

    ''' <summary>
    ''' Optional in the constructor, but CompleteInitialisation, row add and delete, and the add
    ''' button all dereference it.
    ''' </summary>
    Private ReadOnly parentWindow As Form

    Private radioPlaylist As Media.RadioPlaylist
    ''' <summary>
    ''' Entry i describes radioPlaylist.Criteria(i), and i is also stored in the Tag of that row's
    ''' selector, count box and both buttons.
    ''' </summary>
    Private criteriaRows As New List(Of CriteriaRow)
    ''' <summary>
    ''' Vertical step between rows; it matches the TextBox.DefaultHeight + 1 spacing used to place
    ''' rows in AddCriteriaRow.
    ''' </summary>
    Private ReadOnly rowHeight As Integer = TextBox.DefaultHeight + 1

    Public Sub New(Optional parentWindow As Form = Nothing)
        Me.parentWindow = parentWindow
        SuspendLayout()

        InitializeComponent()

        Localisation.SetTranslatedValues("RPL", Controls)

        ScaleToFont()

        viewLabel.Text = Localisation.GetTranslation("AP.ctl.50DBE52E", "display using view:")
        ' Positions are taken after ScaleToFont so the Right values used are already scaled.
        view.Left = viewLabel.Right
        ' These five fixed entries hold indexes 0–4, which Load and actionButton_Click map to
        ' layouts by position; saved custom view names start at index 5.
        view.AddItems(
            Localisation.GetTranslation("AP.msg.Default", "Default"),
            Localisation.GetTranslation("Main.msg.Albums2", "Albums"),
            Localisation.GetTranslation("Main.menu.AlanTr", "Album and Tracks"),
            Localisation.GetTranslation("UC.msg.Artists", "Artists"),
            Localisation.GetTranslation("Main.menu.TrDe", "Track Details")
            )
        view.AddItems(Settings.LayoutConfiguration.CustomViews.GetSavedViewNames())

        minimumArtistGap.Left = minimumArtistGapLabel.Right

        playInSequence.Left = playSequenceLabel.Right + 2
        playRandomly.Left = playInSequence.Right + 3
        reorderLabel.Font = Fonts.Italic
        reorderLabel.Left = Width - reorderLabel.Width - 30
        addCriteriaButton.Font = Fonts.Small

        ResumeLayout()
        ActiveControl = minimumArtistGap

        AddHandler addCriteriaButton.Click, AddressOf addCriteriaButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
    End Sub

    ''' <summary>
    ''' Must run after the panel is on its form, since it sets that form's AcceptButton and
    ''' CancelButton.
    ''' </summary>
    Public Sub CompleteInitialisation()
        parentWindow.AcceptButton = actionButton
        parentWindow.CancelButton = closeButton
    End Sub

    Public Sub Load(playlist As Media.RadioPlaylist)
        radioPlaylist = playlist

        If playlist.View.CustomViewName IsNot Nothing Then
            ' The search starts at 5 to skip the built-in entries; the first case-insensitive name
            ' match wins.
            For i As Integer = 5 To view.ItemCount - 1
                If String.Compare(view(i).ToString(), playlist.View.CustomViewName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    view.SelectedIndex = i
                    Exit For
                End If
            Next
        End If

        ' With no custom match, a built-in entry is chosen from the layout; Artwork maps to Albums
        ' (1) when grouped by album and to Artists (3) otherwise.
        If view.SelectedIndex = -1 Then
            Select Case playlist.View.Layout
                Case ContentLayout.Artwork
                    If playlist.ArtworkGrouping = PictureFileGrouping.Album Then
                        view.SelectedIndex = 1
                    Else
                        view.SelectedIndex = 3
                    End If

                Case ContentLayout.AlbumAndTracks
                    view.SelectedIndex = 2

                Case ContentLayout.TrackDetail
                    view.SelectedIndex = 4

                Case Else
                    view.SelectedIndex = 0
            End Select
        End If
        minimumArtistGap.Text = playlist.MinimumArtistGap.ToString()
        playInSequence.Checked = Not playlist.ShuffleEntireMix
        playRandomly.Checked = playlist.ShuffleEntireMix

        ' Each row is appended at the current count, so rows follow the playlist's criteria order.
        For Each criteria As Media.SmartPlaylist In playlist.Criteria
            AddCriteriaRow(criteriaRows.Count, criteria)
        Next
    End Sub

    Private Sub addCriteriaButton_Click(sender As Object, e As EventArgs)
        Dim criteria As New Media.SmartPlaylist
        criteria.Query = New Media.Query
        ' A new criterion starts at one track and is added to the playlist only if the editor
        ' returns OK.
        criteria.Query.LimitCount = 1

        Using editor As New SmartPlaylistEditor(New Point(Left + 10, Top + 30))

            editor.Load(criteria, Localisation.GetTranslation("RPL.msg.RaPlCr", "Playlist Mixer Criteria"), Localisation.GetTranslation("Main.btn.Update", "Update"))
            If editor.ShowDialog(Me) = DialogResult.OK Then
                AddCriteriaRow(criteriaRows.Count, criteria)
                parentWindow.Invalidate(True)
                radioPlaylist.Criteria.Add(criteria)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Builds the four controls for a criterion at row index and moves existing rows from index
    ''' onward down one row. The moved rows are retagged with their new positions. Inserting at 1
    ''' into three rows retags old rows 1 and 2 as 2 and 3.
    ''' </summary>
    Private Sub AddCriteriaRow(index As Integer, criteria As Media.SmartPlaylist)

        ' The add button is moved down once per row, so it stays below the last row.
        addCriteriaButton.Top += TextBox.DefaultHeight + 1

        ' Example: index 2 puts the row at playlistLabel.Bottom + 1 + 2 × (DefaultHeight + 1).
        Dim rowTop As Integer = playlistLabel.Bottom + 1 + (index * (TextBox.DefaultHeight + 1))
        Dim criteriaControl As New TextBoxLabel
        criteriaControl.Bounds = New Rectangle(playlistLabel.Left, rowTop, trackCountLabel.Left - playlistLabel.Left - 4, TextBox.DefaultHeight)
        criteriaControl.EnableSelectorButton(AddressOf criteriaControl_Click)
        ' criteriaControl_Click reads this Tag to find which criterion to edit.
        criteriaControl.Selector.Tag = index
        criteriaControl.Text = criteria.ToString(True)
        criteriaControl.Initialise()

        Dim countControl As New TextBox
        countControl.Bounds = New Rectangle(trackCountLabel.Left, rowTop, trackCountLabel.Width - Display.GetFontScaledWidth(15) - 1, TextBox.DefaultHeight)
        countControl.EditMask = StandardEditMask.Integer
        countControl.Padding = New Padding(3, 2, 3, 2)
        ' With the integer mask, this caps a count at three digits.
        countControl.MaxLength = 3
        countControl.TabIndex = index + 1
        countControl.Tag = index
        countControl.Text = criteria.Query.LimitCount.ToString()
        countControl.Initialise()

        AddHandler countControl.KeyDown, AddressOf countControl_KeyDown

        Dim deleteButton As New Button
        deleteButton.Bounds = New Rectangle(countControl.Right + 4, countControl.Top, Display.GetFontScaledWidth(15), TextBox.DefaultHeight)
        deleteButton.Font = Fonts.Small
        deleteButton.Padding = New Padding(0)
        deleteButton.Tag = index
        deleteButton.Text = "-"
        AddHandler deleteButton.Click, AddressOf deleteButton_Click

        Dim addButton As New Button
        addButton.Bounds = New Rectangle(deleteButton.Right + 2, countControl.Top, Display.GetFontScaledWidth(15), TextBox.DefaultHeight)
        addButton.Font = Fonts.Small
        addButton.Padding = New Padding(0)
        addButton.Tag = index
        addButton.Text = "+"
        AddHandler addButton.Click, AddressOf addButton_Click

        Controls.AddRange(New Control() {criteriaControl, countControl, deleteButton, addButton})
        addButton.Initialise()
        deleteButton.Initialise()
        countControl.Focus()

        Dim row As New CriteriaRow
        row.CriteriaControl = criteriaControl
        row.CountControl = countControl
        row.AddButton = addButton
        row.DeleteButton = deleteButton

        ' Runs before the Insert, so criteriaRows(i) is still the row being pushed from position i
        ' to i + 1.
        For i As Integer = index To criteriaRows.Count - 1
            Dim movedRow As CriteriaRow = criteriaRows(i)
            movedRow.CriteriaControl.Top += rowHeight
            movedRow.CriteriaControl.Selector.Tag = i + 1
            movedRow.CountControl.Tag = i + 1
            movedRow.CountControl.Top += rowHeight
            movedRow.AddButton.Tag = i + 1
            movedRow.AddButton.Top += rowHeight
            movedRow.DeleteButton.Tag = i + 1
            movedRow.DeleteButton.Top += rowHeight
        Next
        criteriaRows.Insert(index, row)

        reorderLabel.Top += rowHeight
        ' The reorder hint only appears once there are two or more rows to swap.
        reorderLabel.Visible = criteriaRows.Count > 1
        actionButton.Top += rowHeight
        closeButton.Top += rowHeight

        Height += rowHeight
        parentWindow.Height += rowHeight
    End Sub

    ''' <summary>
    ''' The playlist's own criterion object is handed to the editor; on OK only the row text is
    ''' refreshed from it.
    ''' </summary>
    Private Sub criteriaControl_Click(sender As Object, e As EventArgs)
        Dim index As Integer = DirectCast(sender, SelectorButton).Tag
        Dim criteria As Media.SmartPlaylist = radioPlaylist.Criteria(index)
        Using editor As New SmartPlaylistEditor(New Point(Left + 10, Top + 30))

            editor.Load(criteria, Localisation.GetTranslation("RPL.msg.RaPlCr", "Playlist Mixer Criteria"), Localisation.GetTranslation("Main.btn.Update", "Update"))
            If editor.ShowDialog(Me) = DialogResult.OK Then
                criteriaRows(index).CriteriaControl.Text = criteria.ToString(True)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Alt+Up or Alt+Down swaps this criterion with its neighbour. The two rows' texts and the
    ''' playlist entries are exchanged while the controls and Tags stay in place. Example: Alt+Up at
    ''' index 2 sets adjust to −1, puts entry 1 into slot 2 and the saved entry into slot 1, then
    ''' focuses row 1.
    ''' </summary>
    Private Sub countControl_KeyDown(sender As Object, e As KeyEventArgs)
        If Not e.Alt Then Return

        Dim index As Integer = DirectCast(sender, TextBox).Tag
        Dim adjust As Integer = 0

        If e.KeyCode = Keys.Up Then
            If index >= 1 Then adjust = -1
        ElseIf e.KeyCode = Keys.Down AndAlso index < criteriaRows.Count - 1 Then
            adjust = 1
        End If

        If adjust = 0 Then Return

        ' Marking the key handled stops the text box from also acting on the arrow.
        e.Handled = True
        Dim criteria As Media.SmartPlaylist = radioPlaylist.Criteria(index)
        Dim criteriaText As String = criteriaRows(index).CriteriaControl.Text
        Dim countText As String = criteriaRows(index).CountControl.Text

        index += adjust
        radioPlaylist.Criteria(index - adjust) = radioPlaylist.Criteria(index)
        criteriaRows(index - adjust).CriteriaControl.Text = criteriaRows(index).CriteriaControl.Text
        criteriaRows(index - adjust).CountControl.Text = criteriaRows(index).CountControl.Text
        radioPlaylist.Criteria(index) = criteria
        criteriaRows(index).CriteriaControl.Text = criteriaText
        criteriaRows(index).CountControl.Text = countText
        criteriaRows(index).CountControl.Focus()
    End Sub

    Private Sub addButton_Click(sender As Object, e As EventArgs)
        ' The new criterion goes directly after the clicked row, so clicking "+" on row 0 inserts
        ' at 1.
        Dim index As Integer = DirectCast(sender, Button).Tag + 1

        Dim criteria As New Media.SmartPlaylist
        criteria.Query = New Media.Query
        criteria.Query.LimitCount = 1

        Using editor As New SmartPlaylistEditor(New Point(Left + 10, Top + 30))
            editor.Load(criteria, Localisation.GetTranslation("RPL.msg.RaPlCr", "Playlist Mixer Criteria"), Localisation.GetTranslation("Main.btn.Update", "Update"))
            If editor.ShowDialog(Me) = DialogResult.OK Then
                AddCriteriaRow(index, criteria)
                radioPlaylist.Criteria.Insert(index, criteria)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Removes the criterion and its disposed controls, then moves later rows up one step and
    ''' retags them i so Tags again match list positions.
    ''' </summary>
    Private Sub deleteButton_Click(sender As Object, e As EventArgs)
        Dim index As Integer = DirectCast(sender, Button).Tag
        radioPlaylist.Criteria.RemoveAt(index)
        Dim row As CriteriaRow = criteriaRows(index)
        Controls.Remove(row.CriteriaControl) : row.CriteriaControl.Dispose()
        Controls.Remove(row.CountControl) : row.CountControl.Dispose()
        Controls.Remove(row.DeleteButton) : row.DeleteButton.Dispose()
        Controls.Remove(row.AddButton) : row.AddButton.Dispose()
        criteriaRows.RemoveAt(index)
        For i As Integer = index To criteriaRows.Count - 1
            row = criteriaRows(i)
            row.CriteriaControl.Top -= rowHeight
            row.CriteriaControl.Selector.Tag = i
            row.CountControl.Tag = i
            row.CountControl.Top -= rowHeight
            row.AddButton.Tag = i
            row.AddButton.Top -= rowHeight
            row.DeleteButton.Tag = i
            row.DeleteButton.Top -= rowHeight
        Next
        addCriteriaButton.Top -= rowHeight
        reorderLabel.Top -= rowHeight
        reorderLabel.Visible = criteriaRows.Count > 1
        actionButton.Top -= rowHeight
        closeButton.Top -= rowHeight

        Height -= rowHeight
        parentWindow.Height -= rowHeight
        parentWindow.Invalidate(True)
    End Sub

    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        Dim viewLayout As ContentLayout
        Dim customView As String = Nothing
        ' Index 3 switches an Album grouping to AlbumArtist but keeps any other existing grouping;
        ' an index past the built-ins is looked up by name, and an unknown name falls back to
        ' ContentLayout.None.
        Select Case view.SelectedIndex
            Case 0
                viewLayout = ContentLayout.None

            Case 1
                viewLayout = ContentLayout.Artwork
                radioPlaylist.ArtworkGrouping = PictureFileGrouping.Album

            Case 2
                viewLayout = ContentLayout.AlbumAndTracks

            Case 3
                viewLayout = ContentLayout.Artwork
                If radioPlaylist.ArtworkGrouping = PictureFileGrouping.Album Then radioPlaylist.ArtworkGrouping = PictureFileGrouping.AlbumArtist

            Case 4
                viewLayout = ContentLayout.TrackDetail

            Case Else
                Dim configuration As ContentViewConfiguration = Settings.LayoutConfiguration.CustomViews.GetConfiguration(view.SelectedItem.ToString())
                If configuration Is Nothing Then
                    viewLayout = ContentLayout.None
                Else
                    viewLayout = configuration.ContentView.Layout
                    customView = configuration.ContentView.CustomViewName
                End If
        End Select
        radioPlaylist.View = New ContentView(viewLayout, customView)
        ' Integer.TryParse writes 0 on failure, and VB copies that back into the property, so
        ' non-numeric text stores 0.
        Integer.TryParse(minimumArtistGap.Text, radioPlaylist.MinimumArtistGap)
        radioPlaylist.ShuffleEntireMix = playRandomly.Checked
        For i As Integer = 0 To criteriaRows.Count - 1
            ' Counts are matched by position, relying on criteriaRows and Criteria sharing one
            ' order.
            Integer.TryParse(criteriaRows(i).CountControl.Text, radioPlaylist.Criteria(i).Query.LimitCount)
        Next
        radioPlaylist.Save()
        OnPanelClosing(DialogResult.OK)
    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        ' Cancel skips Save, though criteria added, deleted or reordered have already been applied
        ' to radioPlaylist in memory.
        OnPanelClosing(DialogResult.Cancel)
    End Sub
End Class
