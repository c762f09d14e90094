' A modal dialog for editing the custom sort names used for artists and composers, or for albums,
' shown as a two-column grid of name and "sort as" pairs. The constructor loads the current
' mapping from MediaFileComparer, optionally narrows it to the names on one reference file, sorts
' it and builds the layout around the grid. Save merges the edited rows back, hands the result to
' MediaFileComparer, clears cached comparable names and persists the mapping. The Update button,
' the Enter key (AcceptButton) and SaveAndClose all run Save and then close with OK.
Imports MusicBee.Controls
Imports MusicBee.Media

Friend NotInheritable Class NameSortMappingDialog
    Inherits Form
    Private ReadOnly field As TagCode
    ''' <summary>
    ''' Optional caller-owned dictionary; when given, it is read as the current artist mapping and
    ''' its contents are replaced on save.
    ''' </summary>
    Private ReadOnly artistSortMapping As Dictionary(Of String, String)
    ''' <summary>
    ''' Names taken from the reference file; Nothing unless a reference file was passed in artist
    ''' mode, and Save uses that to choose between merging and replacing.
    ''' </summary>
    Private ReadOnly restrictedArtists As HashSet(Of String)
    Private ReadOnly mainPanel As New Panel, nameLabel As New Label, sortLabel As New Label,
        grid As InputGrid, actionButton As New Button, closeButton As New Button

    Sub New(location As Point, field As TagCode, Optional referenceFile As MediaFile = Nothing, Optional artistSortMapping As Dictionary(Of String, String) = Nothing)
        Me.field = field
        Me.artistSortMapping = artistSortMapping

        Dim sortMapping As KeyValuePair(Of String, String)()

        ' Any field other than Album uses the artist mapping, which also holds composer entries
        ' under a "composer:" key prefix.
        If field = TagCode.Album Then
            Text = Localisation.GetTranslation("aSort.msg.AalbSort", "Album Name Sorting")
            sortMapping = MediaFileComparer.GetAlbumSortMapping
        Else
            Text = Localisation.GetTranslation("aSort.msg.AaCISort", "Artist and Composer Name Sorting")
            sortMapping = MediaFileComparer.GetArtistSortMapping(artistSortMapping)

            If referenceFile IsNot Nothing Then
                Text = String.Concat(Text, ": ", referenceFile(TagCode.Title))

                restrictedArtists = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                restrictedArtists.Add(referenceFile(TagCode.Artist))
                For Each artistName In referenceFile.GetTagValues(TagCode.MB_Artist, True)
                    restrictedArtists.Add(artistName)
                Next
                restrictedArtists.Add(referenceFile(TagCode.AlbumArtist))
                restrictedArtists.Add(referenceFile(TagCode.Composer))
                For Each artistName In referenceFile.GetTagValues(TagCode.MB_AlbumArtist, True)
                    restrictedArtists.Add(artistName)
                Next

                Dim newSortMapping As New List(Of KeyValuePair(Of String, String))
                Dim newSortMappingArtists As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each pair In sortMapping
                    ' Substring(9) drops the nine-character "composer:" prefix, so "composer:Bach"
                    ' is kept when "Bach" is one of the file's names, ignoring case.
                    If restrictedArtists.Contains(pair.Key) _
                        OrElse (pair.Key.StartsWith("composer:", StringComparison.OrdinalIgnoreCase) AndAlso restrictedArtists.Contains(pair.Key.Substring(9))) Then
                        newSortMapping.Add(pair)
                        newSortMappingArtists.Add(pair.Key)
                    End If
                Next
                ' Names from the file that have no entry yet get a row with an empty sort value;
                ' the empty names of blank tags are skipped.
                For Each artistName In restrictedArtists
                    If artistName.Length > 0 AndAlso Not newSortMappingArtists.Contains(artistName) Then
                        newSortMapping.Add(New KeyValuePair(Of String, String)(artistName, ""))
                    End If
                Next
                sortMapping = newSortMapping.ToArray
            End If
        End If

        ' Rows are ordered by name alone, case-insensitively, in the current culture.
        Array.Sort(sortMapping, New NameComparer)

        SuspendLayout()
        mainPanel.SuspendLayout()
        mainPanel.Size = New Size(574, 146)
        mainPanel.ShowBorders = True

        nameLabel.Location = New Point(14, 15)
        If field = TagCode.Artist Then
            nameLabel.Text = Localisation.GetTranslation("Tag.ctl.artist:", "artist:")
        Else
            nameLabel.Text = Localisation.GetTranslation("aTag.ctl.B4973BE1", "album:")
        End If
        sortLabel.Location = New Point(267, 15)
        sortLabel.Text = Localisation.GetTranslation("Tag.ctl.sortas", "sort as:")

        actionButton.Bounds = New Rectangle(412, 113, 70, 21)
        actionButton.Text = Localisation.GetTranslation("Main.btn.Update", "Update")
        closeButton.DialogResult = DialogResult.Cancel
        closeButton.Bounds = New Rectangle(488, 113, 70, 21)
        closeButton.Text = Localisation.CloseValue
        mainPanel.Controls.AddRange({sortLabel, nameLabel, actionButton, closeButton})
        mainPanel.ScaleToFont()
        ' SetClientSize fits the form to the panel after font scaling, and its returned point
        ' positions the panel.
        mainPanel.Location = SetClientSize(mainPanel.Size)

        ' Each grid column is as wide as the gap between the two label positions, so the second
        ' column starts under "sort as:".
        Dim gridWidth = sortLabel.Left - nameLabel.Left
        grid = New InputGrid(mainPanel, New Point(nameLabel.Left, nameLabel.Bottom + Display.DpiScaledPx(2)), 20,
                             {GetType(TextBox), GetType(TextBox)}, "::", {gridWidth, gridWidth},
                             {Library.GetDistinctValues(field), Nothing}, sortMapping)
        ' The form was sized before the grid existed, so the form, the panel and both buttons are
        ' pushed down by the grid's height.
        Dim gridHeight = grid.Bounds.Height
        Height += gridHeight
        With mainPanel
            .Height += gridHeight
            With actionButton
                .Top += gridHeight
                With closeButton
                    .Top += gridHeight
                    Controls.Add(mainPanel)

                    Invalidate()
                    mainPanel.ResumeLayout(False)
                    AcceptButton = actionButton
                    CancelButton = closeButton

                    ' Cancel is the default result, so closing the window any other way than
                    ' Update leaves the mapping untouched.
                    DialogResult = DialogResult.Cancel
                    ' A position saved from an earlier session takes priority, and the caller's
                    ' location is used only when none is stored.
                    Dim windowLocation = Settings.DialogStateSettings.GetValue(Of Point)("aSort.Location")
                    If windowLocation.IsEmpty Then
                        windowLocation = location
                    End If
                    SetBoundedLocation(Me, windowLocation, True)
                    ResumeLayout(False)
                End With
            End With
        End With

        AddHandler grid.ShowAsTextChanged, AddressOf grid_ShowAsTextChanged
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler mainPanel.Paint, AddressOf mainPanel_Paint
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        grid.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        ' Every move is stored at once, so the next dialog opens where this one was last placed.
        Settings.DialogStateSettings.SetValue("aSort.Location", Location)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        grid.Controls(0).Focus()
    End Sub

    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        ' The grid gets the first chance at dialog keys, and the form's normal handling runs only
        ' for keys the grid leaves unused.
        If grid.ProcessDialogKey(keyData) Then
            Return True
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Private Sub mainPanel_Paint(sender As Object, e As PaintEventArgs)
        ' In text-box mode the column labels are hidden, so a single "name :: sort as" header is
        ' painted where they were.
        If grid.ShowTextBox Then
            TextRendering.DrawText(e.Graphics, Localisation.GetTranslation("aSort.msg.insrolart", "name :: sort as"), Fonts.Default, nameLabel.ForeColor,
                New Rectangle(nameLabel.Location, New Size(Width, Display.DefaultFontHeight)), ContentAlignment.MiddleLeft, TextPaddingStyle.None, TextTrimStyle.Clip)
        End If
    End Sub

    Private Sub grid_ShowAsTextChanged(sender As Object, e As EventArgs)
        nameLabel.Visible = Not grid.ShowTextBox
        sortLabel.Visible = Not grid.ShowTextBox
        mainPanel.Invalidate()
    End Sub

    Public Sub SaveAndClose()
        Save()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub Save()
        ' Pulls any edits still pending in the grid controls into grid.Values before they are
        ' read.
        grid.RefreshValues(False)

        Dim newSortMapping As New List(Of KeyValuePair(Of String, String))
        ' When restricted to one file, every existing entry that does not concern that file's
        ' names is carried over, so only those names' entries get replaced. Without a reference
        ' file the grid rows alone make up the new mapping.
        If restrictedArtists IsNot Nothing Then
            Dim currentMapping As IEnumerable(Of KeyValuePair(Of String, String))
            If artistSortMapping IsNot Nothing Then
                currentMapping = artistSortMapping
            Else
                currentMapping = MediaFileComparer.GetArtistSortMapping(Nothing)
            End If
            For Each pair In currentMapping
                If Not restrictedArtists.Contains(pair.Key) _
                    AndAlso Not (pair.Key.StartsWith("composer:", StringComparison.OrdinalIgnoreCase) AndAlso restrictedArtists.Contains(pair.Key.Substring(9))) Then
                    newSortMapping.Add(pair)
                End If
            Next
        End If
        For Each pair In grid.Values
            ' A row with an empty name or an empty sort value is dropped, so clearing a sort value
            ' deletes that entry.
            If pair.Key.Length > 0 AndAlso pair.Value.Length > 0 Then
                If pair.Key.StartsWith("composer:", StringComparison.OrdinalIgnoreCase) Then
                    ' Spaces after the prefix are removed, e.g. "composer:  Bach" (i stops at 11)
                    ' becomes "composer:Bach", so the key matches the form used for lookup.
                    Dim i = 9
                    While i < pair.Key.Length AndAlso pair.Key(i) = " "c
                        i += 1
                    End While
                    If i > 9 Then
                        pair = New KeyValuePair(Of String, String)(String.Concat("composer:", pair.Key.Substring(i)), pair.Value)
                    End If
                End If
                newSortMapping.Add(pair)
            End If
        Next
        If artistSortMapping IsNot Nothing Then
            artistSortMapping.Clear()
            For Each pair In newSortMapping
                ' Assigning through the indexer means that, for a repeated key, the later pair
                ' wins.
                artistSortMapping(pair.Key) = pair.Value
            Next
        End If

        If field = TagCode.Artist Then
            MediaFileComparer.SetArtistSortMapping(newSortMapping.ToArray)
            ' Cached comparison names are reset so that later sorts use the new mapping.
            MediaFile.ResetComparableArtistNames()
        Else
            MediaFileComparer.SetAlbumSortMapping(newSortMapping.ToArray)
            MediaFile.ResetComparableAlbumNames()
        End If
        Settings.GuiSettings.Sort.SaveCustomSortMapping()
    End Sub

    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        Save()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private NotInheritable Class NameComparer
        Inherits Comparer(Of KeyValuePair(Of String, String))
        ''' <summary>
        ''' Compares keys only, so two rows with the same name but different sort values count as
        ''' equal.
        ''' </summary>
        Public Overrides Function Compare(item1 As KeyValuePair(Of String, String), item2 As KeyValuePair(Of String, String)) As Integer
            Return String.Compare(item1.Key, item2.Key, StringComparison.CurrentCultureIgnoreCase)
        End Function
    End Class
End Class
