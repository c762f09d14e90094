' Edits one multi-value tag of a single MediaFile through an InputGrid of rows. Artist and
' composer have a display-name box plus individual people, genre has separate values, and any
' other tag has its split values. The shared constructor builds an instrument list from the
' Instruments setting plus the bracketed role suffixes of performers in the library, and artist
' role combo boxes complete from it. The instance constructor lays out the controls for the field,
' loads the current values into the grid and grows the form to fit. The Split button refills the
' grid from the display text or, for genre, from a background web lookup. SaveAndClose writes the
' grid back into the file.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Media.WebServices
Imports System.Threading

Friend NotInheritable Class TagSplitterDialog
    Inherits Form

    ''' <summary>
    ''' Runs once before the type is first used. The set ignores case, so the same instrument
    ''' spelled in different case from the setting and from library files is kept once. Only files
    ''' in the music library that have artist people contribute.
    ''' </summary>
    Shared Sub New()
        Dim instrumentList = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each instrument In Settings.EnvironmentSettings.Instruments.Split(";"c)
            instrumentList.Add(instrument)
        Next instrument

        FileManager.ProcessCachedFiles(
            Sub(files)
                For Each file As MediaFile In files
                    If file.IsInMusicLibrary AndAlso file.TagHasValue(TagCode.ArtistPeople) Then
                        Dim performers = file.GetPeople(TagCode.ArtistPeople, ArtistRole.Performer)
                        For i = 0 To performers.Count - 1
                            ' A performer stored as "Name (role)" yields the text between " (" and
                            ' the final bracket. For "Jo Smith (drums)", roleIndex is 8, so
                            ' Substring(10, 16 - 8 - 3 = 5) gives "drums". A value whose " (" sits
                            ' at index 0 is skipped.
                            If performers(i).EndsWith(")") Then
                                Dim roleIndex = performers(i).LastIndexOf(" (", StringComparison.Ordinal)
                                If roleIndex > 0 Then
                                    instrumentList.Add(performers(i).Substring(roleIndex + 2, performers(i).Length - roleIndex - 3))
                                End If
                            End If
                        Next i
                    End If
                Next file
            End Sub)

        ' Copied into an array, which is the item source for the second grid column when the field
        ' is Artist.
        instruments = New String(instrumentList.Count - 1) {}
        instrumentList.CopyTo(instruments, 0)
    End Sub


    ''' <summary>
    ''' location is used only when no position was saved. autoCompleteItems feeds the first grid
    ''' column.
    ''' </summary>
    Public Sub New(location As Point, file As MediaFile, field As TagCode, autoCompleteItems As String())

        Me.file = file
        Me.field = field

        SuspendLayout()
        Me.mainPanel.SuspendLayout()

        Me.mainPanel.ShowBorders = True

        ' All coordinates set before ScaleToFont are at design scale and get scaled together
        ' further down.
        Me.displayArtistLabel.Location = New Point(14, 8)
        Me.displayArtist.Bounds = New Rectangle(14, 26, 343, 19)

        Dim labelValues() As KeyValuePair(Of String, String)

        ' Artist and Composer get a display-name row above the grid. Every other field gets only
        ' the grid, in a panel 40 pixels shorter with its buttons moved up by the same amount.
        Select Case field
            Case TagCode.Artist, TagCode.Composer
                Me.mainPanel.Size = New Size(454, 186)
                Me.displayArtist.Text = file(field)

                Dim roles() As PersonAndRole
                If field = TagCode.Artist Then
                    Text = Localisation.GetTranslation("aSplit.msg.MuArSp", "Multiple Artist Splitter")
                    Me.field1Label.Text = Localisation.GetTranslation("Tag.ctl.artist:", "artist:")

                    roles = file.GetPeopleAndRoles(TagCode.ArtistPeople)
                Else
                    Text = Localisation.GetTranslation("aSplit.msg.MuCoSp", "Multiple Composer Splitter")
                    Me.field1Label.Text = Localisation.GetTranslation("Tag.ctl.composer:", "composer:")
                    Me.field2Label.Visible = False

                    roles = file.GetPeopleAndRoles(TagCode.ComposerPeople)
                End If

                ' Each pair holds a person's name and the label shown in the second column. For
                ' composers the label stays empty.
                labelValues = New KeyValuePair(Of String, String)(roles.Length - 1) {}
                For i = 0 To roles.Length - 1
                    Dim role = roles(i)
                    Dim displayName As String = ""

                    If field = TagCode.Artist Then
                        Select Case role.Role
                            Case ArtistRole.Guest
                                displayName = Localisation.GetTranslation("aSplit.msg.GuAr", "Guest Artist")

                            ' A performer named "Name (role)" is shown as the bare name with the
                            ' role text as its label, so "Jo Smith (drums)" becomes ("Jo Smith",
                            ' "drums"). strippedRole stays Nothing when there is no bracket
                            ' suffix, and the label then falls back to Performer. An empty name
                            ' sets it to "", which skips that fallback and leaves the label empty.
                            Case ArtistRole.Performer
                                Dim strippedRole As String = Nothing
                                If role.Name.Length = 0 Then
                                    strippedRole = ""
                                ElseIf role.Name.EndsWith(")") Then
                                    Dim roleIndex = role.Name.LastIndexOf(" (", StringComparison.Ordinal)
                                    If roleIndex > 0 Then
                                        strippedRole = role.Name.Substring(roleIndex + 2, role.Name.Length - roleIndex - 3)
                                        displayName = strippedRole
                                        role.Name = role.Name.Substring(0, roleIndex)
                                    End If
                                End If

                                If strippedRole Is Nothing Then
                                    displayName = Localisation.GetTranslation("aSplit.msg.Performer", "Performer")
                                End If

                            Case ArtistRole.Remixer
                                displayName = Localisation.GetTranslation("aSplit.msg.Remixer", "Remixer")

                            Case Else
                                displayName = Localisation.GetTranslation("aSplit.msg.Artist", "Artist")
                        End Select
                    End If

                    labelValues(i) = New KeyValuePair(Of String, String)(role.Name, displayName)
                Next i

                ' Gives "display artist:" or "display composer:" by taking the field label's text
                ' without its colon.
                Me.displayArtistLabel.Text = String.Format(Localisation.GetTranslation("aSplit.msg.diar", "display {0}:"), Me.field1Label.Text.Replace(":", ""))
                Me.field1Label.Location = New Point(14, 55)
                Me.field2Label.Location = New Point(269, 55)
                Me.field2Label.Text = Localisation.GetTranslation("aSplit.msg.role:", "role/ instrument:")
                Me.splitButton.Bounds = New Rectangle(Me.displayArtist.Right + 5, 26, 70, 20)
                Me.splitButton.Text = Localisation.GetTranslation("aSplit.btn.Split", "Split")

                Me.actionButton.Bounds = New Rectangle(279, 153, 70, 21)
                Me.closeButton.Bounds = New Rectangle(361, 153, 70, 21)

            Case Else
                If field = TagCode.Genre Then
                    Text = Localisation.GetTranslation("gSplit.msg.MuGeSp", "Multiple Genre Splitter")
                    Me.field1Label.Text = Localisation.GetTranslation("gSplit.msg.inge", "individual genres:")
                    Me.splitButton.Bounds = New Rectangle(330, 22, 100, 19)
                    Me.splitButton.Font = Fonts.Small
                    Me.splitButton.Text = Localisation.GetTranslation("gSplit.msg.SuGe", "Suggested Genres...")

                    ' Genre values are read as the file's list of values. Other fields split their
                    ' single stored string with GetSplitValues.
                    Dim genres = file.GetTagValues(TagCode.Genre)
                    labelValues = New KeyValuePair(Of String, String)(genres.Length - 1) {}

                    For j = 0 To genres.Length - 1
                        labelValues(j) = New KeyValuePair(Of String, String)(genres(j), "")
                    Next j
                Else
                    Text = Localisation.GetTranslation("tSplit.msg.MuTaSp", "Multiple Tag Splitter")
                    Me.splitButton.Visible = False
                    Me.field1Label.Text = Localisation.GetTranslation("tSplit.msg.tava", "tag values:")

                    Dim values = StringHelper.GetSplitValues(file(field))
                    labelValues = New KeyValuePair(Of String, String)(values.Length - 1) {}

                    For j = 0 To values.Length - 1
                        labelValues(j) = New KeyValuePair(Of String, String)(values(j), "")
                    Next j
                End If

                Me.mainPanel.Size = New Size(454, 146)
                Me.displayArtistLabel.Visible = False
                Me.displayArtist.Visible = False
                Me.field1Label.Location = New Point(14, 26)

                Me.field2Label.Visible = False

                Me.actionButton.Bounds = New Rectangle(279, 113, 70, 21)
                Me.closeButton.Bounds = New Rectangle(361, 113, 70, 21)
        End Select


        Me.actionButton.Text = Localisation.GetTranslation("Main.btn.Update", "Update")
        Me.closeButton.DialogResult = DialogResult.Cancel
        Me.closeButton.Text = Localisation.CloseValue

        Me.mainPanel.Controls.AddRange(
            {Me.field2Label,
             Me.field1Label,
             Me.splitButton,
             Me.displayArtist,
             Me.displayArtistLabel,
             Me.actionButton,
             Me.closeButton})

        ' Scaling runs after every design position is set. labelStart is taken afterwards, so the
        ' grid starts 2 DPI-scaled pixels below the already scaled label.
        Me.mainPanel.ScaleToFont()
        Me.mainPanel.Location = SetClientSize(Me.mainPanel.Size)

        Dim labelStart = New Point(Me.field1Label.Left, Me.field1Label.Bottom + Display.DpiScaledPx(2))

        If field = TagCode.Artist Then
            ' The Artist grid has a TextBox column as wide as the gap between the two column
            ' labels and a ComboBox column. autoCompleteItems feed the first column and the shared
            ' instruments list feeds the second.
            Me.grid = New InputGrid(Me.mainPanel, labelStart, 6,
                                    {GetType(TextBox), GetType(ComboBox)},
                                    ":",
                                    {Me.field2Label.Left - Me.field1Label.Left, Display.GetFontScaledWidth(125)},
                                    {autoCompleteItems, instruments},
                                    labelValues)

            ' This relies on the grid's controls alternating TextBox, ComboBox for each row, so
            ' the odd indices are the role boxes, and each gets the four known role names.
            For i = 1 To Me.grid.Controls.Length - 1 Step 2
                DirectCast(Me.grid.Controls(i), MusicBee.Controls.ComboBox).AddItems(Me.knownRoles)
            Next i

        Else
            ' A single TextBox column. The separator argument is "" for Composer and Nothing for
            ' the other fields.
            Me.grid = New InputGrid(Me.mainPanel, labelStart, 6,
                                    {GetType(TextBox)},
                                    If(field = TagCode.Composer, "", Nothing),
                                    {Display.GetFontScaledWidth(377)},
                                    {autoCompleteItems, Nothing},
                                    labelValues)
        End If

        ' The form, the panel and both buttons grow by the grid's height, so the buttons stay
        ' below the rows however many values were loaded.
        Dim deltaHeight = Me.grid.Bounds.Height

        Me.Height += deltaHeight
        Me.mainPanel.Height += deltaHeight
        Me.actionButton.Top += deltaHeight
        Me.closeButton.Top += deltaHeight

        Me.Controls.Add(Me.mainPanel)
        Invalidate()
        Me.mainPanel.ResumeLayout(False)

        ' Enter runs Update and Escape closes. The default result is Cancel, so any close other
        ' than SaveAndClose reports cancel.
        AcceptButton = Me.actionButton
        CancelButton = Me.closeButton
        DialogResult = DialogResult.Cancel

        ' A saved position takes precedence over the caller's location. A saved point of exactly
        ' (0,0) is treated as no saved position.
        Dim savedLocation = Settings.DialogStateSettings.GetValue(Of Point)("aSplit.Location")
        If savedLocation.IsEmpty Then savedLocation = location
        SetBoundedLocation(Me, savedLocation, True)

        ResumeLayout(False)

        AddHandler Me.splitButton.Click, AddressOf splitButton_Click
        AddHandler Me.grid.ShowAsTextChanged, AddressOf grid_ShowAsTextChanged
        AddHandler Me.actionButton.Click, AddressOf actionButton_Click
        AddHandler Me.mainPanel.Paint, AddressOf mainPanel_Paint
    End Sub

    ''' <summary>
    ''' Stops a running genre lookup before the grid it would refill is disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Abort()
        Me.grid.Dispose()

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Only a lookup thread that is still alive is aborted and cleared. A finished thread is left
    ''' referenced.
    ''' </summary>
    Private Sub Abort()
        If Me.genreRetrievalThread IsNot Nothing AndAlso Me.genreRetrievalThread.IsAlive Then
            Me.genreRetrievalThread.Abort()
            Me.genreRetrievalThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Saves the position on every move, including the placement made in the constructor.
    ''' </summary>
    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        Settings.DialogStateSettings.SetValue("aSplit.Location", Location)
    End Sub

    ''' <summary>
    ''' Focus goes to the first grid control, which is the first value's text box.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        Me.grid.Controls(0).Focus()
    End Sub

    ''' <summary>
    ''' The grid gets the first chance at dialog keys. Only keys it does not handle reach the form's
    ''' normal Enter/Escape processing.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        If Me.grid.ProcessDialogKey(keyData) Then Return True
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>
    ''' In text mode the column labels are hidden (see grid_ShowAsTextChanged), so for Artist this
    ''' hint is drawn at the first label's position in their place.
    ''' </summary>
    Private Sub mainPanel_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        If Me.grid.ShowTextBox AndAlso Me.field = TagCode.Artist Then
            TextRendering.DrawText(e.Graphics,
                                   Localisation.GetTranslation("aSplit.msg.insrolart", "instrument/role: artist"),
                                   Fonts.Default,
                                   Me.field1Label.ForeColor,
                                   New Rectangle(Me.field1Label.Location, New Size(Me.Width, Display.DefaultFontHeight)),
                                   ContentAlignment.MiddleLeft,
                                   TextPaddingStyle.None,
                                   TextTrimStyle.Clip)
        End If
    End Sub

    ''' <summary>
    ''' The second label is shown only for Artist, because the other fields' grids have a single
    ''' column.
    ''' </summary>
    Private Sub grid_ShowAsTextChanged(sender As Object, e As EventArgs)
        Me.field1Label.Visible = Not Me.grid.ShowTextBox
        Me.field2Label.Visible = Me.field = TagCode.Artist AndAlso Not Me.grid.ShowTextBox
        Me.mainPanel.Invalidate()
    End Sub

    ''' <summary>
    ''' For Artist and Composer, the grid rows are replaced with names cut from the display text.
    ''' The cut points are featuring, versus, "with" and "and" markers and the separators ; / &amp;
    ''' and comma. Matching is case-sensitive apart from the listed "Feat" forms. Example: "A feat.
    ''' B &amp; C" becomes "A", "B" and "C".
    ''' </summary>
    Private Sub splitButton_Click(sender As Object, e As EventArgs)
        Select Case Me.field
            Case TagCode.Artist, TagCode.Composer
                Me.grid.Values.Clear()

                Dim displayArtists = Me.displayArtist.Text.Split(New String() {" ft ", " ft. ", " ft.", " f. ", " f.", "(ft ", "(ft. ", "(ft.", "(f. ", "(f.", " feat ", " feat. ", " feat.", " Feat. ", " Feat.", "(feat ", "(feat. ", "(feat.", " v. ", " v.", " vs ", " vs. ", " vs.", " with ", "(with ", " and ", ";", "/", "&", ","}, StringSplitOptions.RemoveEmptyEntries)

                For i = 0 To displayArtists.Length - 1
                    Dim artist = displayArtists(i).Trim()

                    ' Removes a stray closing bracket that has no opening one. For example, "A
                    ' (feat. B)" splits into "A " and "B)", and this turns the second part into
                    ' "B".
                    If artist.IndexOf(")"c) <> -1 AndAlso artist.IndexOf("("c) = -1 Then
                        artist = artist.Replace(")", "")
                    End If

                    ' Every split artist gets the Artist role, and composers get an empty label.
                    If Me.field = TagCode.Artist Then
                        Me.grid.Values.Add(New KeyValuePair(Of String, String)(artist, Localisation.GetTranslation("aSplit.msg.Artist", "Artist")))
                    Else
                        Me.grid.Values.Add(New KeyValuePair(Of String, String)(artist, ""))
                    End If
                Next i

                Me.grid.RefreshValues(True)

            ' The button is disabled with a wait cursor until the lookup's callback restores it.
            ' The query runs on a background thread so the dialog stays responsive.
            Case TagCode.Genre
                Me.splitButton.Cursor = Cursors.WaitCursor
                Me.splitButton.Enabled = False

                Me.genreRetrievalThread = New Thread(AddressOf RetrieveGenres)
                Me.genreRetrievalThread.IsBackground = True
                Me.genreRetrievalThread.Start()
        End Select
    End Sub

    ''' <summary>
    ''' Runs on the background thread. A failed lookup is swallowed and so looks the same as finding
    ''' no genres. Everything that touches controls is marshalled through
    ''' MusicBeeApplication.Invoke. The outer Catch keeps exceptions from this method from escaping
    ''' the thread.
    ''' </summary>
    Private Sub RetrieveGenres()
        Try
            Dim genres As String() = Nothing

            Try
                ' The query uses the file's album artist and album, with an empty third argument.
                genres = MetadataQuery.GetGenres(Me.file(TagCode.AlbumArtist), Me.file(TagCode.Album), "")
            Catch
            End Try

            MusicBeeApplication.Invoke(New MethodInvoker(
                   Sub()
                       ' The button is restored before the result is checked, so it works again
                       ' whether or not genres were found.
                       Me.splitButton.Cursor = Cursors.Default
                       Me.splitButton.Enabled = True

                       If genres Is Nothing OrElse genres.Length = 0 Then
                           MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("gSplit.msg.Utlasgfta", "Unable to locate any suggested genres for this artist"))
                           Return
                       End If

                       ' The selector opens 150 pixels above the mouse pointer and is then kept
                       ' within the screen.
                       Using viewer = New ListSelector(New Point(MousePosition.X, MousePosition.Y - 150))
                           SetBoundedLocation(viewer, viewer.Location, True)
                           viewer.Load(Localisation.GetTranslation("gSplit.msg.SuGe.2", "Suggested Genres"),
                                 Localisation.GetTranslation("gSplit.msg.soomotfg", "select one or more of the following genres:"), True, genres, -1, False, 0)

                           ' Cancelling, or confirming with nothing selected, leaves the existing
                           ' rows untouched. Only a confirmed selection with items replaces them.
                           If viewer.ShowDialog(Me) <> DialogResult.OK Then Return
                           If viewer.Items.Length = 0 Then Return

                           Me.grid.Values.Clear()
                           For i = 0 To viewer.Items.Length - 1
                               Me.grid.Values.Add(New KeyValuePair(Of String, String)(viewer.Items(i).Trim(), ""))
                           Next i
                           Me.grid.RefreshValues(True)
                       End Using
                   End Sub))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Moves focus onto the action button, away from any grid editor, then calls
    ''' RefreshValues(False) before grid.Values is read. The split paths instead call
    ''' RefreshValues(True) after changing Values.
    ''' </summary>
    Public Sub SaveAndClose()
        Me.actionButton.Focus()
        Me.grid.RefreshValues(False)

        ' The display text is written for every field. For fields without a visible display box,
        ' the branches below overwrite it.
        Me.file(Me.field) = Me.displayArtist.Text.TrimEnd()

        ' An empty grid removes the people tag for Artist and Composer and keeps the display name.
        ' For any other field it clears the field.
        If Me.grid.Values.Count = 0 Then
            Select Case Me.field
                Case TagCode.Artist
                    Me.file.RemoveTag(TagCode.ArtistPeople)

                Case TagCode.Composer
                    Me.file.RemoveTag(TagCode.ComposerPeople)

                Case Else
                    Me.file(Me.field) = ""
            End Select

        Else
            ' Builds a list in which every entry ends with ChrW(0). Rows with an empty name are
            ' skipped.
            Dim value = ""

            For Each gridRow In Me.grid.Values
                If (gridRow.Key.Length > 0) Then
                    If Me.field = TagCode.Artist Then
                        Dim role As ArtistRole = ArtistRole.Performer

                        Dim foundRole = False
                        ' The role label is compared case-insensitively with knownRoles by
                        ' position: 0 is Artist, 1 Guest, 2 Performer, 3 Remixer. A label that
                        ' matches none leaves role as Performer.
                        For i = 0 To Me.knownRoles.Length - 1
                            If String.Compare(gridRow.Value, Me.knownRoles(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                                foundRole = True

                                Select Case i
                                    Case 0
                                        role = ArtistRole.Artist
                                    Case 1
                                        role = ArtistRole.Guest
                                    Case 2
                                        role = ArtistRole.Performer
                                    Case 3
                                        role = ArtistRole.Remixer
                                End Select

                                Exit For
                            End If
                        Next i

                        ' Examples: ("Bob", "Artist") is stored as "Bob" with no role character.
                        ' ("Ann", "Guest Artist") gets the Guest role character in front. ("Jo
                        ' Smith", "drums") becomes the Performer character plus "Jo Smith
                        ' (drums)", the form the constructor splits back apart. An empty label
                        ' gives a plain Performer entry.
                        If role = ArtistRole.Artist Then
                            value &= gridRow.Key & ChrW(0)
                        ElseIf Not foundRole AndAlso (gridRow.Value.Length > 0) Then
                            value &= ChrW(role) & gridRow.Key & " (" & gridRow.Value & ")" & ChrW(0)
                        Else
                            value &= ChrW(role) & gridRow.Key & ChrW(0)
                        End If

                    Else
                        value &= gridRow.Key & ChrW(0)
                    End If
                End If
            Next gridRow

            Select Case Me.field
                Case TagCode.Artist
                    ' The people tag is removed instead of stored when it is empty or only repeats
                    ' the display name as a single plain entry. For example, display "Bob" with
                    ' one row ("Bob", "Artist") gives "Bob" & ChrW(0), which equals the value
                    ' compared against it.
                    If value.Length = 0 OrElse String.Compare(value, Me.file(TagCode.Artist) & ChrW(0), StringComparison.Ordinal) = 0 Then
                        Me.file.RemoveTag(TagCode.ArtistPeople)
                    Else
                        Me.file(TagCode.ArtistPeople) = value
                    End If

                Case TagCode.Composer
                    If value.Length = 0 OrElse String.Compare(value, Me.file(TagCode.Composer) & ChrW(0), StringComparison.Ordinal) = 0 Then
                        Me.file.RemoveTag(TagCode.ComposerPeople)
                    Else
                        Me.file(TagCode.ComposerPeople) = value
                    End If

                Case Else
                    ' Drops the final terminator and turns the remaining ones into "; ", so the
                    ' rows "Rock" and "Pop" are saved as "Rock; Pop".
                    If (value.Length > 0) Then
                        value = value.Substring(0, value.Length - 1)
                    End If
                    Me.file(Me.field) = value.Replace(ChrW(0), "; ")
            End Select
        End If

        ' This is the only place the dialog reports OK.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        SaveAndClose()
    End Sub

    ''' <summary>
    ''' The most recent genre lookup thread. Abort clears it only while that thread is still alive.
    ''' </summary>
    Private genreRetrievalThread As Thread = Nothing

    Private ReadOnly file As MediaFile
    Private ReadOnly field As TagCode
    Private ReadOnly restrictedArtists As HashSet(Of String)

    ''' <summary>
    ''' Built once by the shared constructor and shared by every instance.
    ''' </summary>
    Private Shared ReadOnly instruments() As String

    Private ReadOnly mainPanel As New Panel
    Private ReadOnly displayArtistLabel As New Label
    Private ReadOnly displayArtist As New TextBox
    Private ReadOnly splitButton As New Button
    Private ReadOnly field1Label As New Label
    Private ReadOnly field2Label As New Label
    ''' <summary>
    ''' Assigned in the constructor, with two columns for Artist and one for every other field.
    ''' </summary>
    Private ReadOnly grid As InputGrid
    Private ReadOnly actionButton As New Button
    Private ReadOnly closeButton As New Button

    ''' <summary>
    ''' Order matters because SaveAndClose maps indices 0 to 3 onto Artist, Guest, Performer and
    ''' Remixer. The constructor uses the same translation keys for its labels, so roles shown in
    ''' the grid match these entries on save.
    ''' </summary>
    Private ReadOnly knownRoles() As String =
    {
        Localisation.GetTranslation("aSplit.msg.Artist", "Artist"),
        Localisation.GetTranslation("aSplit.msg.GuAr", "Guest Artist"),
        Localisation.GetTranslation("aSplit.msg.Performer", "Performer"),
        Localisation.GetTranslation("aSplit.msg.Remixer", "Remixer")
    }
End Class
