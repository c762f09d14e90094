' A dialog with one checkbox per tag. It is filled from a caller's list of tag codes and writes
' the checked tags back into that same list on OK. A toggle button ticks or unticks every enabled
' checkbox. Ticking Album also ticks the disc and track number boxes. The lyrics tag can be
' disabled by the caller.
Partial Friend NotInheritable Class TagSelectionForm
    Inherits FormBase

    ''' <summary>
    ''' The caller's own list; buttonOK_Click rewrites it in place, so the caller sees the result
    ''' through its reference.
    ''' </summary>
    Private _tags As List(Of MusicBee.Media.TagCode)

    ''' <summary>
    ''' Each code in the list ticks its box; codes that have no box are ignored. When
    ''' allowTagsFilter is False, the lyrics box is unticked and disabled even if its tag was in the
    ''' list.
    ''' </summary>
    Public Sub SetSelectedTags(ByVal tags As List(Of MusicBee.Media.TagCode), ByVal allowTagsFilter As Boolean)
        _tags = tags
        For Each item In tags
            Select Case item
                Case MusicBee.Media.TagCode.Artist : artistCheckbox.Checked = True
                Case MusicBee.Media.TagCode.Title : titleCheckbox.Checked = True
                Case MusicBee.Media.TagCode.Album : albumCheckbox.Checked = True
                Case MusicBee.Media.TagCode.Year : yearCheckbox.Checked = True
                Case MusicBee.Media.TagCode.Genre : genreCheckbox.Checked = True
                Case MusicBee.Media.TagCode.AlbumArtist : albumArtistCheckbox.Checked = True
                Case MusicBee.Media.TagCode.Publisher : publisherCheckbox.Checked = True
                Case MusicBee.Media.TagCode.Composer : composerCheckbox.Checked = True
                Case MusicBee.Media.TagCode.TrackNo : trackNoCheckbox.Checked = True
                Case MusicBee.Media.TagCode.TrackCount : trackCountCheckbox.Checked = True
                Case MusicBee.Media.TagCode.DiscNo : discNoCheckbox.Checked = True
                Case MusicBee.Media.TagCode.DiscCount : discCountCheckbox.Checked = True
                Case MusicBee.Media.TagCode.HasLyrics : hasLyricsCheckbox.Checked = True
                Case MusicBee.Media.TagCode.Artwork : artworkCheckbox.Checked = True
            End Select
        Next

        If allowTagsFilter = False Then
            hasLyricsCheckbox.Checked = False
            hasLyricsCheckbox.EnabledFlag = False
        End If

        ' There are 14 tag boxes, so a list of 14 codes is taken to mean all are selected, and the
        ' toggle button starts as "Select None".
        If tags.Count = 14 Then buttonSelect.Text = Localiser.GetText("tTagF.msg.SeNo", "Select None")
    End Sub

    Private Sub checkBoxAlbum_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        ' Album needs disc and track numbers, so ticking Album ticks both; unticking Album leaves
        ' them as they are.
        If albumCheckbox.Checked Then
            discNoCheckbox.Checked = True
            trackNoCheckbox.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' The action is chosen by comparing the button's current text with the localised "Select
    ''' None". The text then flips for the next click. Only enabled checkbox controls in panelTags
    ''' are changed, so a disabled lyrics box stays unticked.
    ''' </summary>
    Private Sub buttonSelect_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim bCheck As Boolean
        If buttonSelect.Text = Localiser.GetText("tTagF.msg.SeNo", "Select None") Then
            bCheck = False
            buttonSelect.Text = Localiser.GetText("tTagF.btn.24144E7B", "Select All")
        Else
            bCheck = True
            buttonSelect.Text = Localiser.GetText("tTagF.msg.SeNo", "Select None")
        End If
        For Each ctrl As Control In panelTags.Controls
            If TypeOf ctrl Is CheckBoxControl2 AndAlso ctrl.Enabled Then
                DirectCast(ctrl, CheckBoxControl2).Checked = bCheck
            End If
        Next
    End Sub

    Private Sub buttonOK_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        ' The list is rebuilt from the boxes in a fixed order, whatever order it came in.
        _tags.Clear()
        If artistCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.Artist)
        If titleCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.Title)
        If albumCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.Album)
        If yearCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.Year)
        If genreCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.Genre)
        If albumArtistCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.AlbumArtist)
        If publisherCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.Publisher)
        If composerCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.Composer)
        If trackNoCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.TrackNo)
        If trackCountCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.TrackCount)
        If discNoCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.DiscNo)
        If discCountCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.DiscCount)
        If hasLyricsCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.HasLyrics)
        If artworkCheckbox.Checked Then _tags.Add(MusicBee.Media.TagCode.Artwork)

        ' Only OK sets DialogResult to OK. Cancel just closes, which leaves the caller's list
        ' unchanged.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub buttonCancel_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs)
        Close()
    End Sub
End Class
