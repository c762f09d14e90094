' Lets the user edit "sort as" mappings, pairs of a tag value and the text it should sort by, for
' one tag at a time. Changing the tag selector runs aSort_OnLanguageChange, which first moves any
' pending grid edits into customizedSorts through LoadTransactionalTempList and then loads the new
' tag's pairs from that cache or from TrackComparer. The edits stay in customizedSorts until
' TransactionalSave writes every cached tag back to TrackComparer and resets the matching pools
' and the sort cache. The modified field records that some earlier tag was edited, and
' OnFormClosing passes it to the presenter.
Imports MusicBee.Media

Partial Friend NotInheritable Class SortAsForm
    Inherits DialogFormBase
    Private modified As Boolean
    Private currTag As TagCode
    ''' <summary>
    ''' Unsaved pairs for each tag the user has left. Once a tag has an entry, it is loaded instead
    ''' of the stored sorts when that tag is selected again.
    ''' </summary>
    Private ReadOnly customizedSorts As Dictionary(Of TagCode, KeyValuePair(Of String, String)())
    Private ReadOnly selectedArtists As List(Of MediaFile)
    Private ReadOnly customArtistSorts As Dictionary(Of String, String)
    ''' <summary>
    ''' Set only when selectedArtists is not Nothing. LoadTransactionalTempList uses it to keep the
    ''' overrides that the grid did not show.
    ''' </summary>
    Private artistsInvolved As HashSet(Of String)
    Private Shared lastTagCode As TagCode = TagCode.Artist
#Region "form"
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        _presenter.SetModified(modified)
        MyBase.OnFormClosing(e)
    End Sub
    Protected Overrides Sub OnShown(e As System.EventArgs)
        mainControl.Cells(0).FocusControl()
    End Sub
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        If mainControl.HandleKey(keyData) Then
            Return True
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function
    ''' <summary>
    ''' Pending edits are captured before currTag is reassigned, so they are stored under the tag
    ''' being left.
    ''' </summary>
    Private Sub aSort_OnLanguageChange(sender As Object, e As EventArgs)
        If _presenter.IsModified() Then
            modified = True
            LoadTransactionalTempList()
        End If
        currTag = DirectCast(tagSelector.SelectedItem, TagCodeDisplay).Tag
        lastTagCode = currTag
        Dim sorts As KeyValuePair(Of String, String)()
        Dim names As String() = Nothing
        If Me.customizedSorts.ContainsKey(currTag) Then
            sorts = Me.customizedSorts(currTag)
        ElseIf currTag = TagCode.Album Then
            sorts = TrackComparer.GetAlbumSorts()
            names = AppState.GetTagValues(currTag)
        ElseIf currTag = TagCode.Artist Then
            sorts = TrackComparer.GetArtistSorts(Me.customArtistSorts)
            If selectedArtists IsNot Nothing Then
                'artists of the selected files
                Me.artistsInvolved = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each artist In selectedArtists
                    Me.artistsInvolved.Add(artist.GetTagValue(TagCode.Artist))
                    For Each item In artist.GetMultiValues(TagCode.MultiArtist, True)
                        Me.artistsInvolved.Add(item)
                    Next
                    Me.artistsInvolved.Add(artist.GetTagValue(TagCode.AlbumArtist))
                    Me.artistsInvolved.Add(artist.GetTagValue(TagCode.Composer))
                    For Each item In artist.GetMultiValues(TagCode.MultiComposer, True)
                        Me.artistsInvolved.Add(item)
                    Next
                Next
                'keep only custom artist sorts of the selected artists
                Dim finalAllArtistsAlphaSortsSet As New List(Of KeyValuePair(Of String, String))
                Dim sortsAddedSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each item In sorts
                    ' AndAlso binds tighter than OrElse, so a "composer:X" key matches when X is
                    ' involved. Substring(9) skips the 9-character "composer:" prefix.
                    If Me.artistsInvolved.Contains(item.Key) OrElse item.Key.StartsWith("composer:", StringComparison.OrdinalIgnoreCase) AndAlso Me.artistsInvolved.Contains(item.Key.Substring(9)) Then
                        'matched custom sort
                        finalAllArtistsAlphaSortsSet.Add(item)
                        sortsAddedSet.Add(item.Key)
                    End If
                Next

                'add remaining names from artistnames set
                For Each artist In Me.artistsInvolved
                    ' Empty tag values are skipped. Involved artists with no custom sort get an
                    ' empty sort value, which leaves a row the user can fill in.
                    If artist.Length > 0 AndAlso Not sortsAddedSet.Contains(artist) Then
                        finalAllArtistsAlphaSortsSet.Add(New KeyValuePair(Of String, String)(artist, ""))
                    End If
                Next
                sorts = finalAllArtistsAlphaSortsSet.ToArray
            End If
            names = AppState.GetTagValues(currTag)
        Else
            ' A Nothing result falls back to an empty array, so Array.Sort and LoadTags always
            ' receive an array.
            sorts = If(TrackComparer.GetSortRecords(currTag), New KeyValuePair(Of String, String)() {})
            If TagReader.MediaCatalog.TagRegistry.IsNumericField(currTag) Then
                ' Numeric fields get an empty name list instead of their tag values.
                names = New String() {}
            Else
                names = AppState.GetTagValues(currTag)
            End If
        End If

        Array.Sort(sorts, New KeyComparer)
        mainControl.LoadTags(currTag, New String()() {names, Nothing}, sorts)
        ' The presenter flag is cleared because the earlier edits are now held in customizedSorts
        ' and the modified field.
        _presenter.SetModified(False)
        If modified Then
            addVariables.Text = Localiser.CancelText
        End If
    End Sub
    Private Sub aSort_OnGlobalPaint(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        If mainControl.IsGridMode Then
            TextRenderHelper.DrawText(e.Graphics, Localiser.GetText("aSort.msg.insrolart", "name :: sort as"), Fonts.BaseFont, sortLabel.ForeColor, New Rectangle(tagSelector.Position, New Size(Me.Width, DisplayScale.LineHeight)), ContentAlignment.MiddleLeft, TextFlags.None, TextTrimming.None)
        End If
    End Sub
    Private Sub OnUiLocked(sender As Object, e As EventArgs)
        _presenter.SetModified(True)
    End Sub
    Private Sub OnLockUi(sender As Object, e As EventArgs)
        tagSelector.SetEnabled(Not mainControl.IsGridMode)
        sortLabel.SetEnabled(Not mainControl.IsGridMode)
        _presenter.Invalidate()
    End Sub
    Private Sub LoadTransactionalTempList()
        mainControl.ApplyMode(False)
        Dim tempList As New List(Of KeyValuePair(Of String, String))
        ' Artist overrides that were filtered out of the grid would be lost when customArtistSorts
        ' is cleared below, so they are carried over here first.
        If currTag = TagCode.Artist AndAlso Me.artistsInvolved IsNot Nothing Then
            'merge not used overrides
            For Each pair In Me.customArtistSorts
                If Not Me.artistsInvolved.Contains(pair.Key) AndAlso Not (pair.Key.StartsWith("composer:", StringComparison.OrdinalIgnoreCase) AndAlso Me.artistsInvolved.Contains(pair.Key.Substring(9))) Then
                    tempList.Add(pair)
                End If
            Next
        End If
        Dim value As String
        Dim i As Integer
        For Each pair In mainControl.Pairs
            ' Rows with an empty name or an empty sort value are dropped, so clearing a sort value
            ' removes that mapping.
            If pair.Key.Length > 0 AndAlso pair.Value.Length > 0 Then
                'strip whitespaces from custom composer sorts entered by the user
                If pair.Key.StartsWith("composer:", StringComparison.OrdinalIgnoreCase) Then
                    value = pair.Key
                    i = 9
                    ' For example, "composer:  X" stops at i = 11 and becomes "composer:X". When
                    ' no spaces follow the prefix, i stays at 9 and the pair is kept as entered.
                    While i < value.Length AndAlso value.Chars(i) = " "c
                        i += 1
                    End While
                    If i > 9 Then
                        pair = New KeyValuePair(Of String, String)("composer:" & value.Substring(i), pair.Value)
                    End If
                End If
                tempList.Add(pair)
            End If
        Next
        If currTag = TagCode.Artist AndAlso Me.customArtistSorts IsNot Nothing Then
            Me.customArtistSorts.Clear()
            For Each pair In tempList
                ' Assigning through Item lets a later pair with the same key overwrite an earlier
                ' one instead of throwing.
                Me.customArtistSorts.Item(pair.Key) = pair.Value
            Next
        End If
        'save
        Me.customizedSorts(currTag) = tempList.ToArray
    End Sub
    Protected Overrides Function TransactionalSave() As Boolean
        ' The current tag's grid is captured first, so its edits are saved along with those of the
        ' tags visited earlier.
        LoadTransactionalTempList()
        For Each pair In Me.customizedSorts
            Select Case pair.Key
                Case TagCode.Album
                    ' Album, artist and genre sorts also reset their MediaFile pools after being
                    ' written. Other tags only have their sort records set.
                    TrackComparer.SetAlbumSorts(pair.Value)
                    MediaFile.ResetAlbumPool()
                Case TagCode.Artist
                    TrackComparer.SetArtistSorts(pair.Value)
                    MediaFile.ResetArtistPool()
                Case Else
                    TrackComparer.SetSortRecords(pair.Key, pair.Value)
                    If pair.Key = TagCode.Genre Then
                        MediaFile.ResetGenrePool()
                    End If
            End Select
        Next
        ' The shared sort cache is reset once, after all tags have been written.
        Settings.SortMappingSettings.ResetSortCache()
        Me.modified = False
        _presenter.SetModified(False)
        Return True
    End Function
    Private Sub OnClose(sender As Object, e As EventArgs)
        ' The dialog closes with OK only when the save returns True.
        If Me.TransactionalSave() Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End If
    End Sub
#End Region
#Region "sort struct"
    Private NotInheritable Class KeyComparer
        Inherits Comparer(Of KeyValuePair(Of String, String))
        ''' <summary>
        ''' Orders pairs by name using the current culture and ignoring case. It is used to sort
        ''' rows before they are shown.
        ''' </summary>
        Public Overrides Function [Compare](x As KeyValuePair(Of String, String), y As KeyValuePair(Of String, String)) As Integer
            Return String.Compare(x.Key, y.Key, StringComparison.CurrentCultureIgnoreCase)
        End Function
    End Class
#End Region
End Class
