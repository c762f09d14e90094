' Edits one tag of a media file as a list of name/value pairs held by a pair grid editor, with the
' raw text kept in a text box. Each text change re-splits the text into names, and the suggestion
' button runs a background lookup whose picks replace the pairs on the UI thread. SaveTags then
' writes the text back, plus either a null-separated people list for artist or composer or a ";
' "-joined value for other tags. A shared constructor builds the role suggestion list once from
' localised defaults, a semicolon list and roles found on library tracks.
Imports MusicBee.Media

Partial Friend NotInheritable Class ArtistEditorDialog

#Region "Fields"
    Private ReadOnly _mediaFile As MediaFile
    ''' <summary>
    ''' Decides both how typed text is split into pairs and which tag SaveTags writes the list to.
    ''' </summary>
    Private ReadOnly _tag As TagCode
    Private ReadOnly _pairEditor As PairGridEditor
    Private _suggestThread As Threading.Thread
    ''' <summary>
    ''' Order matters: SaveTags maps index 0 to Artist, 1 to Guest, 2 to Performer and 3 to Remixer.
    ''' </summary>
    Private ReadOnly _roleNames As String()
    ''' <summary>
    ''' Filled once by the shared constructor, in the set's enumeration order.
    ''' </summary>
    Private Shared ReadOnly _suggestions As String()
#End Region

#Region "Methods"

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' Stored on every move, so the saved location is the last one the form had.
        DialogStateStore.SetState(Of Point)("aSplit.Location", Location)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        _pairEditor.Cells(0).FocusControl()
    End Sub

    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        ' The pair editor gets first refusal; returning True stops the default dialog key
        ' handling.
        If _pairEditor.HandleKey(keyData) Then
            Return True
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Private Sub OnControlPanelPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' The hint is painted only while the editor is in grid mode and the tag is Artist.
        If _pairEditor.IsGridMode AndAlso (_tag = TagCode.Artist) Then
            TextRenderHelper.DrawText(e.Graphics, Localiser.GetText("aSplit.msg.insrolart", "artist: instrument/role"), Fonts.BaseFont, _instrumentRolesWarning.ForeColor, New Rectangle(_instrumentRolesWarning.Position, New Size(Width, DisplayScale.LineHeight)), ContentAlignment.MiddleLeft, TextFlags.None, TextTrimming.None)
        End If
    End Sub

    Private Sub OnControlOtherCheckboxChanged(ByVal sender As Object, ByVal e As EventArgs)
        _instrumentRolesWarning.SetEnabled(Not _pairEditor.IsGridMode)
        ' The role separator label can be enabled only for the Artist tag, and both labels go dark
        ' in grid mode.
        _roleSeparatorLabel.SetEnabled(_tag = TagCode.Artist AndAlso Not _pairEditor.IsGridMode)
        _scrollHost.Invalidate()
    End Sub

    Private Sub StartFetchingSuggestedGenres(ByVal sender As Object, ByVal e As EventArgs)
        ComboBoxControl.smb()
        ' Disabling the button stops a second lookup from starting; the UI callback turns it back
        ' on.
        _suggestGenresButton.EnabledFlag = False
        _okButton.FocusControl()
        ' The lookup runs off the UI thread, and IsBackground keeps the thread from holding the
        ' process open.
        _suggestThread = New Threading.Thread(
            Sub()
                Try
                    Dim artist As String = _mediaFile.GetTagValue(TagCode.AlbumArtist)
                    ' Falls back to the plain Artist tag when the album artist equals aime,
                    ' ignoring case.
                    If String.Compare(artist, AlbumGroupingSettings.aime, StringComparison.OrdinalIgnoreCase) = 0 Then artist = _mediaFile.GetTagValue(TagCode.Artist)
                    Dim genres As String() = ArtSearchService.MetadataLookup.fdy(artist)

                    ' Every control touched from here on is reached through InvokeOnUi rather than
                    ' from the worker thread.
                    Program.InvokeOnUi(
                        Sub()
                            _suggestGenresButton.EnabledFlag = True
                            If genres Is Nothing OrElse genres.Length = 0 Then
                                MessageDialog.ShowInformation(Localiser.GetText("gSplit.msg.Utlasgfta", "Unable to locate any suggested genres for this artist"))
                                Return
                            End If
                            ' The picker opens 150 pixels above the mouse position.
                            Using gc As New ListEditorDialog(New Point(Control.MousePosition.X, Control.MousePosition.Y - 150))
                                FormBase.amod(gc, gc.Location)
                                gc.srd(Localiser.GetText("gSplit.msg.SuGe.2", "Suggested Genres"), Localiser.GetText("gSplit.msg.soomotfg", "select one or more of the following genres:"), True, genres, -1, False, 0)
                                ' Only an OK with at least one selected line replaces the pairs;
                                ' each line is trimmed and gets an empty value.
                                If gc.srf(Me, False) = DialogResult.OK AndAlso gc.Lines.Length > 0 Then
                                    _pairEditor.Pairs.Clear()
                                    For i = 0 To gc.Lines.Length - 1
                                        _pairEditor.Pairs.Add(New KeyValuePair(Of String, String)(gc.Lines(i).Trim(), ""))
                                    Next
                                    _pairEditor.ApplyMode(True)
                                End If
                            End Using
                        End Sub)
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        _suggestThread.Start()
    End Sub

    Private Sub OnControlTextChanged(ByVal sender As Object, ByVal ea As EventArgs)
        Select Case _tag
            Case TagCode.Artist, TagCode.Composer
                _pairEditor.Pairs.Clear()
                ' The separators are case sensitive and empty pieces are dropped; for example, "A
                ' feat. B & C" splits on " feat. " and "&" into "A", " B " and " C", which are
                ' trimmed below to A, B and C.
                Dim artists = _textBox.Text.Split(New String() {" ft ", " ft. ", " f. ", "(ft ", "(ft. ", "(f. ", " f/", " feat ", " feat. ", " Feat ", " Feat. ", "(feat ", "(feat. ", " featuring ", " Featuring ", " v. ", " vs ", " vs. ", " x ", " with ", "(with ", ";", ", ", "/", "\", "&", " and ", " And "}, StringSplitOptions.RemoveEmptyEntries)
                For i = 0 To artists.Length - 1
                    Dim artist = artists(i).Trim()
                    If artist.Length <= 0 Then Continue For
                    ' Artist pairs get the localised "Artist" role as their value, while composer
                    ' pairs get an empty one.
                    If _tag <> TagCode.Artist Then
                        _pairEditor.Pairs.Add(New KeyValuePair(Of String, String)(artist, ""))
                    Else
                        _pairEditor.Pairs.Add(New KeyValuePair(Of String, String)(artist, Localiser.GetText("aSplit.msg.Artist", "Artist")))
                    End If
                Next i
                _pairEditor.ApplyMode(True)
        End Select
    End Sub

    Public Sub SaveTags()
        _okButton.FocusControl()
        _pairEditor.ApplyMode(False)
        ' The text is stored with trailing whitespace removed, whatever happens to the pair list.
        _mediaFile.SetTagValue(_tag, _textBox.Text.TrimEnd())
        Dim genres As List(Of KeyValuePair(Of String, String)) = _pairEditor.Pairs
        ' With no pairs, Artist and Composer drop their people tag, while any other tag is
        ' emptied, overwriting the text just set.
        If genres.Count = 0 Then
            Select Case _tag
                Case TagCode.Artist : _mediaFile.ClearTag(TagCode.ArtistPeople)
                Case TagCode.Composer : _mediaFile.ClearTag(TagCode.ComposerPeople)
                Case Else : _mediaFile.SetTagValue(_tag, "")
            End Select
        Else
            Dim v = ""
            For Each c As KeyValuePair(Of String, String) In genres
                If c.Key.Length <= 0 Then Continue For
                If _tag <> TagCode.Artist Then
                    ' Every entry, whatever its tag, ends in a null character, which later steps
                    ' rely on.
                    v += c.Key & ControlChars.NullChar
                Else
                    Dim role As ArtistRole = ArtistRole.Performer
                    Dim other = False
                    For ri = 0 To _roleNames.Length - 1
                        ' Roles match case-insensitively; a value matching no name leaves the role
                        ' at Performer with other False.
                        If String.Compare(c.Value, _roleNames(ri), StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
                        other = True
                        Select Case ri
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
                    Next ri
                    ' For example, ("B", the Guest name) becomes ChrW(Guest) & "B" & null, and
                    ' ("C", "Violin") becomes ChrW(Performer) & "C (Violin)" & null. A pair in the
                    ' Artist role keeps only its bare name.
                    If role = ArtistRole.Artist Then
                        v += c.Key & ControlChars.NullChar
                    ElseIf Not other AndAlso c.Value.Length > 0 Then
                        v += ChrW(CInt(role)) & c.Key & " (" & c.Value & ")" & ControlChars.NullChar
                    Else
                        v += ChrW(CInt(role)) & c.Key & ControlChars.NullChar
                    End If
                End If
            Next c
            Select Case _tag
                Case TagCode.Artist
                    ' A list holding just the main Artist text, e.g. "A" & null for text "A", adds
                    ' nothing, so the people tag is cleared.
                    If v.Length = 0 OrElse String.Compare(v, _mediaFile.GetTagValue(TagCode.Artist) & ControlChars.NullChar, StringComparison.Ordinal) = 0 Then
                        _mediaFile.ClearTag(TagCode.ArtistPeople)
                    Else
                        _mediaFile.SetTagValue(TagCode.ArtistPeople, v)
                    End If
                Case TagCode.Composer
                    If v.Length = 0 OrElse String.Compare(v, _mediaFile.GetTagValue(TagCode.Composer) & ControlChars.NullChar, StringComparison.Ordinal) = 0 Then
                        _mediaFile.ClearTag(TagCode.ComposerPeople)
                    Else
                        _mediaFile.SetTagValue(TagCode.ComposerPeople, v)
                    End If
                Case Else
                    ' The trailing null is cut before joining, so "Rock" & null & "Pop" & null
                    ' becomes "Rock; Pop".
                    If v.Length > 0 Then v = v.Substring(0, v.Length - 1)
                    _mediaFile.SetTagValue(_tag, v.Replace(ControlChars.NullChar, "; "))
            End Select
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub OnOkClick(ByVal sender As Object, ByVal e As EventArgs)
        SaveTags()
    End Sub

#End Region

#Region "Constructor"
    Shared Sub New()
        ' The set ignores case, so a role repeated in another case is kept only once.
        Dim personsRoles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            Localiser.GetText("aSplit.msg.Artist", "Artist"),
            Localiser.GetText("aSplit.msg.GuAr", "Guest Artist"),
            Localiser.GetText("aSplit.msg.Performer", "Performer"),
            Localiser.GetText("aSplit.msg.Remixer", "Remixer")
        }
        ' Extra role names come from a semicolon-separated list, and each piece is added as it
        ' stands.
        For Each role As String In AppEnvironment.adje.Split(";"c)
            personsRoles.Add(role)
        Next

        TrackLibrary.ForEachTrack(
            Sub(tracks As ICollection(Of MediaFile))
                For Each track As MediaFile In tracks
                    ' Only music tracks that have a people tag are scanned for roles.
                    If track.IsMusic() AndAlso track.HasTagValue(TagCode.ArtistPeople) Then
                        Dim artists As List(Of String) = track.GetArtistNamesByRole(ArtistRole.Performer)
                        For i = 0 To artists.Count - 1
                            Dim roleStartIdx As Integer = TextUtilities.FindTrailingParenthesis(artists(i))
                            If roleStartIdx <= 0 Then Continue For
                            ' An index at the space before "(" yields the text between the
                            ' parentheses; for example, "C (Violin)" with index 1 gives
                            ' Substring(3, 6), which is "Violin". Results of 0 or less are
                            ' skipped.
                            personsRoles.Add(artists(i).Substring(roleStartIdx + 2, artists(i).Length - roleStartIdx - 3))
                        Next i
                    End If
                Next track
            End Sub)
        _suggestions = New String(personsRoles.Count - 1) {}
        personsRoles.CopyTo(_suggestions, 0)
    End Sub
#End Region
End Class
