' Lets the user assign track numbers, and optionally track counts, to tracks shown in a
' reorderable, checkable grid. Each option change calls OnListItemCheckChanged, which recomputes
' columns 2 and 3 of every row from the current row order, and the up and down buttons reorder
' rows. On OK the options are saved to SettingsStore. If _updateChecker confirms, the computed
' values are written to the checked tracks and queued as tag writes.
#Region "Imports"
Imports MusicBee.Media
#End Region

Partial Friend NotInheritable Class TrackNumberDialog
    Inherits FormBase

    ''' <summary>
    ''' Started in LoadTracks over the loaded tracks; its ConfirmUpdate result decides whether OK
    ''' writes any tags.
    ''' </summary>
    Private ReadOnly _updateChecker As FileUpdateChecker

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        _startNumChecked.FocusControl()
    End Sub

    Public Sub LoadTracks(ByVal tracks As List(Of MediaFile))
        _labelTracks.Text = String.Format(Localiser.GetPluralText("aNum.msg.Atntt", "Assign track numbers to the {0}", tracks.Count, "{0}"), TextUtilities.FormatCount(CountKind.Tracks, tracks.Count))
        Dim list As List(Of LabelSet) = New List(Of LabelSet)()
        For Each t As MediaFile In tracks
            ' Column 0 is empty, column 1 shows the current disc/track and artist/title, and
            ' columns 2 and 3 wait for the computed number and count; the row tag holds the
            ' MediaFile, and the row starts checked.
            list.Add(New LabelSet(New String() {"", t.GetTagValue(TagCode.DiscAndTrackNo) & "  " & t.GetTagValue(TagCode.ArtistAndTitle), "", ""}, t, True))
        Next

        _fList.qus(list.ToArray())
        OnListItemCheckChanged()
        _updateChecker.StartCheck(tracks, _errorProvider, _btnOK, 1024)
    End Sub

    Private Sub StartNum_Enter(ByVal sender As Object, ByVal e As EventArgs)
        _startNumChecked.Checked = True
    End Sub

    Private Sub StartNum_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim value As Integer
        ' Anything that is not a positive integer, including an empty box, is replaced by "1".
        If Not Integer.TryParse(_startNum.Text, value) OrElse value <= 0 Then
            _startNum.Text = "1"
        End If

        OnListItemCheckChanged()
    End Sub

    Private Sub NewTracksChecked_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        OnListItemCheckChanged()
    End Sub

    Private Sub TrackCount_TextChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        OnListItemCheckChanged()
    End Sub

    Private Sub PickLeadingZerosChecked_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        OnListItemCheckChanged()
        _leadingZeros.EnabledFlag = _autoPickLeadingZeros.Checked
    End Sub

    Private Sub LeadingZeros_TextChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        OnListItemCheckChanged()
        SetLblLeadingZeros()
    End Sub

    Private Sub SetLblLeadingZeros()
        _lblLeadingZeros2.Text = Localiser.GetText("aNum.msg.leze", "leading zeros")
        Dim value As Integer
        ' Counts from 0 to 9 take that many zeros from the mask, so 3 gives "000" and the example
        ' "001, 002"; out-of-range or non-numeric text shows the label alone.
        If Integer.TryParse(_leadingZeros.Text, value) AndAlso value >= 0 AndAlso value <= 9 Then _lblLeadingZeros2.Text &= String.Format(Localiser.GetText("aNum.msg.ee", " eg. {0}, {1} etc."), (1).ToString("000000000".Substring(0, value)), (2).ToString("000000000".Substring(0, value)))
    End Sub

    Private Sub OnListItemCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
        OnListItemCheckChanged()
    End Sub

    Private Sub ListUp_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer = _fList.aohb
        ' There is no bounds check here; OnAvailabilityUpdate disables the up button on the first
        ' row, which keeps i - 1 from going below zero.
        Swap(i - 1, i)
        _fList.aohb = i - 1
        _fList.FocusControl()
    End Sub

    Private Sub ListDown_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer = _fList.aohb
        Swap(i + 1, i)
        _fList.aohb = i + 1
        _fList.FocusControl()
    End Sub

    ''' <summary>
    ''' Exchanges the tag, checked state and columns 0 and 1 of two rows; columns 2 and 3 stay with
    ''' their row positions.
    ''' </summary>
    Private Sub Swap(ByVal index1 As Integer, ByVal index2 As Integer)
        Dim tag As Object = _fList.qtg(index1).qyc()
        _fList.qtl(index1, _fList.qtg(index2).qyc())
        _fList.qtl(index2, tag)
        Dim checked_ As Boolean = _fList.qtg(index1).qxz()
        _fList.qtj(index1, _fList.qtg(index2).qxz())
        _fList.qtj(index2, checked_)
        For column As Integer = 0 To 1
            Dim text As String = _fList.qtg(index1).qyb(column).qxu()
            _fList.qtg(index1).qyb(column).qxv(_fList.qtg(index2).qyb(column).qxu())
            _fList.qtg(index2).qyb(column).qxv(text)
        Next
    End Sub

    Private Sub OnAvailabilityUpdate(ByVal sender As Object, ByVal e As EventArgs)
        If _fList.aohb = 0 Then
            _btnUp.Enabled = False
            ' With a single row, both buttons end up disabled.
            _btnDown.Enabled = _fList.qth() > 1
        ElseIf _fList.aohb = _fList.qth() - 1 Then
            _btnUp.Enabled = True
            _btnDown.Enabled = False
        Else
            _btnUp.Enabled = True
            _btnDown.Enabled = True
        End If
    End Sub

    Private Sub OnListItemCheckChanged()
        Dim discPrefix As String
        ' Splits rows into runs of consecutive rows with the same album (ignoring case), so an
        ' album that reappears later starts a new run. The leading list catches first rows with an
        ' empty album tag and otherwise stays empty.
        Dim slist As List(Of List(Of MediaFile)) = New List(Of List(Of MediaFile))()
        Dim cur As List(Of MediaFile) = New List(Of MediaFile)()
        slist.Add(cur)
        Dim lastAlbum As String = ""
        ' Numbering covers every row whatever its checked state; only OK filters by checked rows.
        For i As Integer = 0 To _fList.qth() - 1
            Dim item As GridControlBase.GridRow = _fList.qtg(i)
            Dim track As MediaFile = CType(item.qyc(), MediaFile)
            If Not String.Compare(track.GetTagValue(TagCode.Album), lastAlbum, StringComparison.OrdinalIgnoreCase) = 0 Then
                cur = New List(Of MediaFile)()
                slist.Add(cur)
                lastAlbum = track.GetTagValue(TagCode.Album)
            End If

            cur.Add(track)
        Next

        ' "0" formats with no padding. With padding on and a count of 2, the mask "00" turns 3
        ' into "03"; the same specifier also formats computed counts.
        Dim leadingZerosSpecifier As String = "0"
        If _autoPickLeadingZeros.Checked Then
            Dim leadingZeros As Integer
            If Integer.TryParse(_leadingZeros.Text, leadingZeros) AndAlso leadingZeros >= 0 AndAlso leadingZeros <= 9 Then leadingZerosSpecifier = "000000000".Substring(0, leadingZeros)
        End If

        _trkOfceNo.ajyy()
        Dim customTrackCount As String = Nothing
        If _trkOfceAdd.Checked AndAlso _trkOfceNo.Text.Length <> 0 Then customTrackCount = _trkOfceNo.Text
        Dim itemIndex As Integer = 0
        Dim curitemnum As Integer
        If Not Integer.TryParse(_startNum.Text, curitemnum) Then curitemnum = 1
        For Each albumTracks As List(Of MediaFile) In slist
            ' Only runs after the first row restart at 1, so the typed start number applies to the
            ' first album alone when reset is on.
            If itemIndex > 0 AndAlso _autoPickNew.Checked Then curitemnum = 1
            Dim dics As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)()
            ' Tracks per disc within this album run, used as the count when counts and reset are
            ' both on; a disc tag that does not parse counts as disc 0.
            If _trkOfceAdd.Checked AndAlso _autoPickNew.Checked Then
                For i As Integer = 0 To albumTracks.Count - 1
                    Dim disc As Integer
                    If Not Integer.TryParse(albumTracks(i).GetTagValue(TagCode.DiscNo), disc) Then disc = 0
                    Dim itemNumber As Integer
                    If Not dics.TryGetValue(disc, itemNumber) Then
                        dics.Add(disc, 1)
                    Else
                        dics(disc) = itemNumber + 1
                    End If
                Next
            End If

            Dim oDiscPrefixLast As String = ""
            For i As Integer = 0 To albumTracks.Count - 1
                discPrefix = albumTracks(i).GetTagValue(TagCode.DiscNo)
                Dim oDiscNum As Integer
                If Not Integer.TryParse(discPrefix, oDiscNum) Then oDiscNum = 0
                ' A disc change is detected on the raw tag text; it restarts numbering at 1 when
                ' reset is on, except on the run's first row.
                If Not discPrefix = oDiscPrefixLast Then
                    If _autoPickNew.Checked AndAlso i > 0 Then curitemnum = 1
                    oDiscPrefixLast = discPrefix
                End If

                ' Column 2 becomes disc-number: disc "2", number 3 and mask "00" give "2-03", and
                ' with no disc tag the result is just "03".
                If discPrefix.Length > 0 Then discPrefix &= "-"
                If Not _autoPickLeadingZeros.Checked Then
                    discPrefix &= curitemnum.ToString()
                Else
                    discPrefix &= curitemnum.ToString(leadingZerosSpecifier)
                End If

                Dim tnItem As GridControlBase.GridRow = _fList.qtg(itemIndex)
                tnItem.qyb(2).qxv(discPrefix)
                Dim countAsString As String
                ' The count column is empty when counts are off, the typed count verbatim when one
                ' is given, the per-disc tally when reset is on, and otherwise the total row count
                ' of the grid.
                If Not _trkOfceAdd.Checked Then
                    countAsString = ""
                ElseIf customTrackCount IsNot Nothing Then
                    countAsString = customTrackCount
                ElseIf _autoPickNew.Checked Then
                    Dim itemNo As Integer = dics(oDiscNum)
                    countAsString = itemNo.ToString(leadingZerosSpecifier)
                Else
                    ' This counts every row in the grid, checked or not.
                    Dim itemNo As Integer = _fList.qth()
                    countAsString = itemNo.ToString(leadingZerosSpecifier)
                End If

                tnItem = _fList.qtg(itemIndex)
                tnItem.qyb(3).qxv(countAsString)
                itemIndex += 1
                curitemnum += 1
            Next
        Next

        _fList.qvh()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Options are stored before ConfirmUpdate, so they persist even when the update is
        ' declined.
        SettingsStore.AutoNumberSettings.AutoNumberTrackCount = _trkOfceAdd.Checked
        SettingsStore.AutoNumberSettings.AutoNumberTrackNumberPadding = _autoPickLeadingZeros.Checked
        SettingsStore.AutoNumberSettings.AutoNumberResetOnDisc = _autoPickNew.Checked
        If _updateChecker.ConfirmUpdate() Then
            Dim selection As TrackSelection = New TrackSelection("Auto-Number")
            Dim tuggedFiles As List(Of TagChangeRecord) = New List(Of TagChangeRecord)()
            Dim assignedItems As List(Of MediaFile) = New List(Of MediaFile)()
            For i As Integer = 0 To _fList.qth() - 1
                Dim item As GridControlBase.GridRow = _fList.qtg(i)
                If item.qxz() Then
                    Dim track As MediaFile = CType(item.qyc(), MediaFile)
                    Dim uData As TagChangeRecord = New TagChangeRecord(track, selection)
                    Dim titem As String = item.qyb(2).qxu()
                    Dim area As Integer = titem.IndexOf("-"c)
                    ' Strips the disc prefix through the first "-", so "2-03" writes track number
                    ' "03".
                    If area <> -1 Then titem = titem.Substring(area + 1)
                    track.SetTagValue(TagCode.TrackNo, titem)
                    If SettingsStore.AutoNumberSettings.AutoNumberTrackCount Then track.SetTagValue(TagCode.TrackCount, item.qyb(3).qxu())
                    assignedItems.Add(track)
                    tuggedFiles.Add(uData)
                End If
            Next

            TrackLibrary.QueueTagWrites(tuggedFiles)
            BackgroundRunner.ajwn(String.Format(Localiser.GetText("Main.msg.0up", "{0} updated"), TextUtilities.FormatCount(CountKind.Files, assignedItems.Count)))
            Program.UpdateTracks(assignedItems, TagCode.TrackNo, False)
            DialogResult = System.Windows.Forms.DialogResult.OK
        End If

        ' The form closes either way; DialogResult is OK only when tags were written.
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub
End Class
