' A dialog that assigns sequential track numbers, and optionally track counts, to a list of media
' files, previews the result in the list and then writes it back to the files. The constructor
' restores three saved options and wires every option control to SetNewDiscTrackNo, so the preview
' columns 2 and 3 are rebuilt whenever a setting changes. Load must run first: it fills the rows,
' with each row's Tag holding its file. actionButton_Click later reads the previewed text back out
' of those columns. The files are saved as one undo batch.
Imports MusicBee.Controls
Imports MusicBee.Settings

Partial Friend NotInheritable Class AutoNumberDialog
	Inherits Form

	Public Sub New()
		InitializeComponent()
		trackCountCheck.Checked = DialogWindowConfiguration.AutoNumber.TrackCount
		padTrackNumbersCheck.Checked = DialogWindowConfiguration.AutoNumber.TrackNumberPadding
		' The leading-zeros box is usable only while padding is on;
		' padTrackNumbersCheck_CheckedChanged keeps this in step afterwards.
		leadingZerosCount.Enabled = padTrackNumbersCheck.Checked
		resetTrackOnNewDisc.Checked = DialogWindowConfiguration.AutoNumber.ResetOnDisc
		moveUpButton.ToolTipText = Localisation.GetTranslation("aNum.msg.Rf-safftlb", "Re-order files - select a file from the list below and click up or down to move it")
		moveDownButton.ToolTipText = moveUpButton.ToolTipText
		SetLeadingZerosText()
		AddHandler trackCountCheck.CheckedChanged, AddressOf trackCountCheck_CheckedChanged
		AddHandler padTrackNumbersCheck.CheckedChanged, AddressOf padTrackNumbersCheck_CheckedChanged
		AddHandler resetTrackOnNewDisc.CheckedChanged, AddressOf resetTrackOnNewDisc_CheckedChanged
		AddHandler firstTrackNumberCheck.Click, AddressOf firstTrackNumberCheck_Click
		AddHandler firstTrackNumber.Leave, AddressOf firstTrackNumber_Leave
		AddHandler trackCount.Leave, AddressOf trackCount_Leave
		AddHandler leadingZerosCount.TextChanged, AddressOf leadingZerosCount_TextChanged
		AddHandler moveUpButton.Paint, AddressOf moveUpButton_Paint
		AddHandler moveUpButton.Click, AddressOf moveUpButton_Click
		AddHandler moveDownButton.Paint, AddressOf moveDownButton_Paint
		AddHandler moveDownButton.Click, AddressOf moveDownButton_Click
		AddHandler trackList.SelectedIndexChanged, AddressOf trackList_SelectedIndexChanged
		AddHandler actionButton.Click, AddressOf actionButton_Click
		AddHandler closeButton.Click, AddressOf closeButton_Click
	End Sub

	Public Sub Load(files As List(Of Media.MediaFile))
		Me.introLabel.Text = String.Format(Localisation.GetTranslation("aNum.msg.Atntt", "Assign track numbers to the {0}", files.Count, "{0}"), StringHelper.GetCountPrompt(ItemType.SelectedFile, files.Count))
		Dim items As New List(Of ListViewItemData)

		For Each file As Media.MediaFile In files
			' Column 1 shows the existing disc/track and artist/title for reference, columns 2 and
			' 3 start empty for the new number and count, and the Tag carries the file that
			' SetNewDiscTrackNo and the save step read back.
			items.Add(New ListViewItemData({"", file(Media.TagCode.DiscAndTrackNo) & "  " & file(Media.TagCode.ArtistAndTitle), "", ""}, file, True))
		Next

		trackList.AddItems(items.ToArray())
		' The first preview is computed here because the option handlers only fire on later
		' changes.
		SetNewDiscTrackNo()
	End Sub

#Region "event handlers"
	Private Sub firstTrackNumberCheck_Click(sender As Object, e As EventArgs)
		' Clicking always leaves the box checked, so the user cannot switch it off this way.
		firstTrackNumberCheck.Checked = True
	End Sub

	Private Sub firstTrackNumber_Leave(sender As Object, e As EventArgs)
		Dim i As Integer
		' Any text that is not a positive integer, such as "0" or "abc", is reset to "1" before
		' the preview is rebuilt.
		If Not Integer.TryParse(firstTrackNumber.Text, i) OrElse i <= 0 Then firstTrackNumber.Text = "1"
		SetNewDiscTrackNo()
	End Sub

	Private Sub trackCountCheck_CheckedChanged(sender As Object, e As EventArgs)
		SetNewDiscTrackNo()
	End Sub

	Private Sub trackCount_Leave(sender As Object, e As TextChangedEventArgs)
		SetNewDiscTrackNo()
	End Sub

	Private Sub padTrackNumbersCheck_CheckedChanged(sender As Object, e As EventArgs)
		SetNewDiscTrackNo()
		leadingZerosCount.Enabled = padTrackNumbersCheck.Checked
	End Sub

	Private Sub leadingZerosCount_TextChanged(sender As Object, e As TextChangedEventArgs)
		SetNewDiscTrackNo()
		SetLeadingZerosText()
	End Sub

	Private Sub SetLeadingZerosText()
		leadingZerosLabel.Text = Localisation.GetTranslation("aNum.msg.leze", "leading zeros")
		Dim count As Integer
		' The format is built from the first count characters of the zero string, so a count of 3
		' gives "000" and the example reads "001, 002".
		If Integer.TryParse(leadingZerosCount.Text, count) Then leadingZerosLabel.Text += String.Format(Localisation.GetTranslation("aNum.msg.ee", " eg. {0}, {1} etc."), 1.ToString("000000000".Substring(0, count)), 2.ToString("000000000".Substring(0, count)))
	End Sub

	Private Sub resetTrackOnNewDisc_CheckedChanged(sender As Object, e As EventArgs)
		SetNewDiscTrackNo()
	End Sub

	Private Sub moveUpButton_Paint(sender As Object, e As PaintEventArgs)
		e.Graphics.DrawImage(If(moveUpButton.Selected, ImageGallery.MoveUpHighlight, ImageGallery.MoveUp), New Point(4, 3))
	End Sub

	Private Sub moveUpButton_Click(sender As Object, e As EventArgs)
		Dim index As Integer = trackList.SelectedIndex
		' The button states set in trackList_SelectedIndexChanged keep index - 1 inside the list.
		SwapFiles(index - 1, index)
		trackList.SelectedIndex = index - 1
		trackList.Focus()
	End Sub

	Private Sub moveDownButton_Paint(sender As Object, e As PaintEventArgs)
		e.Graphics.DrawImage(If(moveDownButton.Selected, ImageGallery.MoveDownHighlight, ImageGallery.MoveDown), New Point(4, 3))
	End Sub

	Private Sub moveDownButton_Click(sender As Object, e As EventArgs)
		Dim index As Integer = trackList.SelectedIndex
		SwapFiles(index + 1, index)
		trackList.SelectedIndex = index + 1
		trackList.Focus()
	End Sub

	''' <summary>
	''' Only the Tag, the checked state and columns 0 and 1 move with the file. Columns 2 and 3 stay
	''' with the row because the new numbers belong to positions in the list.
	''' </summary>
	Private Sub SwapFiles(index1 As Integer, index2 As Integer)
		Dim tempTag As Object = trackList(index1).Tag, tempChecked As Boolean = trackList(index1).Checked
		trackList.ItemTag(index1) = trackList(index2).Tag
		trackList.ItemTag(index2) = tempTag
		trackList.ItemChecked(index1) = trackList(index2).Checked
		trackList.ItemChecked(index2) = tempChecked

		For subItem As Integer = 0 To 1
			Dim swappedText As String = trackList(index1)(subItem).Text
			trackList(index1)(subItem).Text = trackList(index2)(subItem).Text
			trackList(index2)(subItem).Text = swappedText
		Next
	End Sub

	Private Sub trackList_SelectedIndexChanged(sender As Object, e As EventArgs)
		' With a single item, both buttons end up disabled.
		If trackList.SelectedIndex = 0 Then
			moveUpButton.Enabled = False
			moveDownButton.Enabled = trackList.ItemCount > 1
		ElseIf trackList.SelectedIndex = trackList.ItemCount - 1 Then
			moveUpButton.Enabled = True
			moveDownButton.Enabled = False
		Else
			moveUpButton.Enabled = True
			moveDownButton.Enabled = True
		End If
	End Sub

	''' <summary>
	''' Rebuilds the new disc/track text (column 2) and the count (column 3) for every row, in list
	''' order.
	''' </summary>
	Private Sub SetNewDiscTrackNo()
		Dim fileLists As New List(Of List(Of Media.MediaFile))
		Dim currentFileList As New List(Of Media.MediaFile)
		' The list starts with an empty group, and a new group begins whenever an adjacent row's
		' album differs, ignoring case. The first file with a non-empty album therefore opens a
		' second group. An order of albums A, B, A makes three groups.
		fileLists.Add(currentFileList)
		Dim lastAlbum As String = ""

		'split the files into corresponding discs (based on album)
		For i As Integer = 0 To trackList.ItemCount - 1
			Dim file As Media.MediaFile = DirectCast(trackList(i).Tag, Media.MediaFile)
			If String.Compare(file(Media.TagCode.Album), lastAlbum, StringComparison.OrdinalIgnoreCase) <> 0 Then
				currentFileList = New List(Of Media.MediaFile)
				fileLists.Add(currentFileList)
				lastAlbum = file(Media.TagCode.Album)
			End If

			currentFileList.Add(file)
		Next

		'create the format of the track number string
		Dim numberFormat As String = "00"
		Dim padAmount As Integer
		' Without a valid number the format stays "00". Padding only affects the track number when
		' the pad box is checked, but computed counts always use this format.
		If Integer.TryParse(Me.leadingZerosCount.Text, padAmount) Then numberFormat = "000000000".Substring(0, padAmount)

		'create the track count if we need to use the same one each time
		Dim trackCountString As String
		' A non-blank fixed count overrides any computed count for every row.
		If Not trackCountCheck.Checked OrElse trackCount.Text.Trim().Length = 0 Then
			trackCountString = Nothing
		Else
			trackCountString = trackCount.Text.Trim()
		End If

		Dim trackNumber As Integer
		If Not Integer.TryParse(Me.firstTrackNumber.Text, trackNumber) Then trackNumber = 1

		' loop through the lists of files representing each disc
		Dim filesIndex As Integer = 0
		For Each files As List(Of Media.MediaFile) In fileLists
			' filesIndex counts rows already numbered rather than groups, so an empty leading
			' group does not trigger a reset.
			If filesIndex > 0 AndAlso resetTrackOnNewDisc.Checked Then
				'if we're going on to the next 'disc' (album), reset the track number to 1
				trackNumber = 1
			End If

			' populate the dictionary, which maps disc to number of files with that disc#, in cases
			' a count is required for each disc and we want the tracks#/count to reset for each disc
			Dim trackCountForDiscDictionary As New Dictionary(Of Integer, Integer)
			' The dictionary counts the files for each disc number within this album group, with
			' unparsable discs under 0. Discs 1, 1, 2 give {1: 2, 2: 1}, shown as "02", "02", "01"
			' with the default format.
			If trackCountCheck.Checked AndAlso resetTrackOnNewDisc.Checked Then
				For i As Integer = 0 To files.Count - 1
					Dim discNo As Integer
					If Not Integer.TryParse(files(i)(Media.TagCode.DiscNo), discNo) Then discNo = 0
					Dim trackCountForDisc As Integer
					If Not trackCountForDiscDictionary.TryGetValue(discNo, trackCountForDisc) Then
						trackCountForDiscDictionary.Add(discNo, 1)
					Else
						trackCountForDiscDictionary(discNo) = trackCountForDisc + 1
					End If
				Next
			End If

			' loop through the files of this particular disc, assigning numbers as we go
			Dim lastDisc As String = ""
			For i As Integer = 0 To files.Count - 1
				Dim currentFile As Media.MediaFile = files(i)

				' determine the current disc # and whether the disc has changed
				Dim currentDisc As String = currentFile(Media.TagCode.DiscNo)
				Dim discNumber As Integer
				If Not Integer.TryParse(currentDisc, discNumber) Then discNumber = 0
				If currentDisc <> lastDisc Then
					' The first file of a group is skipped here because a group change is handled
					' above. With the reset option and discs "1", "1", "2", padded output is
					' "1-01", "1-02", "2-01".
					If resetTrackOnNewDisc.Checked AndAlso i > 0 Then
						trackNumber = 1
					End If
					lastDisc = currentDisc
				End If

				' add the disc# and current track#
				If currentDisc.Length > 0 Then currentDisc &= "-"
				If Not padTrackNumbersCheck.Checked Then
					currentDisc &= trackNumber.ToString()
				Else
					currentDisc &= trackNumber.ToString(numberFormat)
				End If
				' filesIndex matches the row because the groups were built from the rows in order.
				trackList(filesIndex)(2).Text = currentDisc

				' set the track count if required
				Dim trackCountText As String
				If Not trackCountCheck.Checked Then
					trackCountText = ""
				ElseIf trackCountString IsNot Nothing Then
					trackCountText = trackCountString
				ElseIf resetTrackOnNewDisc.Checked Then
					trackCountText = trackCountForDiscDictionary(discNumber).ToString(numberFormat)
				Else
					' The count here is the total number of rows, whether checked or not, so 12
					' rows give "12" on every row.
					trackCountText = trackList.ItemCount.ToString(numberFormat)
				End If
				trackList(filesIndex)(3).Text = trackCountText

				filesIndex += 1
				' With the reset option off, numbering carries on across album and disc changes.
				trackNumber += 1
			Next
		Next
		trackList.InvalidateGrid()
	End Sub

	Private Sub actionButton_Click(sender As Object, e As EventArgs)
		' The options are stored before the save, so they persist even if saving fails.
		DialogWindowConfiguration.AutoNumber.TrackCount = trackCountCheck.Checked
		DialogWindowConfiguration.AutoNumber.TrackNumberPadding = padTrackNumbersCheck.Checked
		DialogWindowConfiguration.AutoNumber.ResetOnDisc = resetTrackOnNewDisc.Checked

		Try
			Dim batchId As Integer = Media.TagUndoManager.GetNextBatchId("Auto-Number")
			Dim saveFiles As New List(Of Media.FileSaveInformation)
			Dim updatedFiles As New List(Of Media.MediaFile)

			'loop through the items in the tracklist
			For i As Integer = 0 To trackList.ItemCount - 1
				Dim item As ListView.ListViewItem = trackList(i)

				' we only operate on checked items
				If item.Checked Then
					Dim originalFile As Media.MediaFile = DirectCast(item.Tag, Media.MediaFile)

					' clone the file, and set the new track#
					Dim file As Media.MediaFile = originalFile.Clone()
					Dim saveFileInformation As Media.FileSaveInformation = New Media.FileSaveInformation(file, batchId, True)
					Dim discTrackNo As String = item(2).Text
					Dim index As Integer = discTrackNo.IndexOf("-"c)
					' Only the part after the disc prefix becomes the track number, so "2-03" is
					' saved as "03".
					If index <> -1 Then discTrackNo = discTrackNo.Substring(index + 1)
					file(Media.TagCode.TrackNo) = discTrackNo

					'if we're adding the track count, set that on the clone too
					If trackCountCheck.Checked Then
						' The count text is written only while the track count option is on.
						file(Media.TagCode.TrackCount) = item(3).Text
					End If

					'add the tracks to the relevant lists
					updatedFiles.Add(file)
					saveFiles.Add(saveFileInformation)
				End If
			Next

			'save the files
			Media.FileManager.SaveFiles(saveFiles, True)

			' display a notification and notify other classes of the change
			TaskManager.SetStatusMessage(StringHelper.GetCountPrompt(ItemType.File, updatedFiles.Count) & " updated")
			' Other parts of the application are told that the updated files changed their track
			' number tag.
			MusicBeeApplication.OnNotifyFilesUpdated(updatedFiles, Media.TagCode.TrackNo, False)

			'catch any errors
		Catch ex As Exception
			' An error is reported, but the dialog still closes below with an OK result.
			ErrorHandler.ReportError(ex, Nothing)
		End Try

		Me.DialogResult = Windows.Forms.DialogResult.OK
		Me.Close()
	End Sub

	Private Sub closeButton_Click(sender As Object, e As EventArgs)
		' Cancelling saves neither the files nor the options.
		Me.DialogResult = Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub
#End Region
End Class
