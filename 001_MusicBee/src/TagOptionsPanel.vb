''' <summary>
''' Edits tag-writing preferences and applies them when Execute runs. Execute covers the ID3 format,
''' rating rules, twenty custom tags (name, order and source), artwork storage flags, the artwork
''' naming pattern and scan filter, the artist and soundtrack picture folders, and the lyrics
''' location. Some changes set refresh flags on the owning TagEditorForm instead of refreshing
''' anything directly. The event handlers mark the panel dirty, show one-off warnings, and renumber
''' the custom tag orders so they stay a gap-free sequence; handlers that test IsReady do nothing
''' until it is set. MoveFailed is written by MoveFolderContents and read by Execute straight after
''' each folder move.
''' </summary>
Friend NotInheritable Class TagOptionsPanel

    Private ReadOnly OwnerEditor As TagEditorForm
    Private ReadOnly IsReady As Boolean
    Private Id3v24WarningShown As Boolean
    Private MoveFailed As Boolean
    Private ReadOnly SaveRequired As Boolean
    Private ReadOnly NamingPattern As PathPattern
    Private ReadOnly ScrollPanel As ScrollHost
    Private ReadOnly OrderTextBoxes() As TextBoxControl
    Private ReadOnly NameTextBoxes() As TextBoxControl
    Private ReadOnly SourceComboBoxes() As ComboBoxControl
    Private ReadOnly NoneText As String

    Public Overrides Sub Execute()
        TagSettings.TagWriteSettings.Id3v1Enabled = Id3v1CheckBox.Checked
        ' Combo position 1 means ASCII only, but it still writes ID3v2.3 through Case Else, as
        ' position 0 does. Position 2 is ID3v2.4 and position 3 is APEv2.
        TagSettings.TagWriteSettings.AsciiOnly = (Id3VersionComboBox.SelectionIndex = 1)
        Dim i, j As Integer
        Dim namesChanged As Boolean
        Select Case Id3VersionComboBox.SelectionIndex
            Case 2
                TagSettings.TagWriteSettings.Id3Version = TagFormats.Id3V24
            Case 3
                TagSettings.TagWriteSettings.Id3Version = TagFormats.Ape2
            Case Else
                TagSettings.TagWriteSettings.Id3Version = TagFormats.Id3v23
        End Select
        TagSettings.TagWriteSettings.UseCodePageForWave = Not WaveUnicodeCheckBox.Checked
        TagSettings.TagWriteSettings.StoreRatings = StoreRatingsCheckBox.Checked
        ' The comparison runs before anything is assigned, so RatingsRefreshRequired is set when
        ' either checkbox differs from its saved value. Only a change to the exclude-zero option
        ' also asks the aggregate functions to recalculate album ratings.
        If AutoCalcAlbumRatingsCheckBox.Checked <> TagSettings.TagWriteSettings.AutoCalcAlbumRatings OrElse ExcludeZeroRatingsCheckBox.Checked <> TagSettings.TagWriteSettings.AutoCalcAlbumExZeroRating Then
            OwnerEditor.RatingsRefreshRequired = True
            TagSettings.TagWriteSettings.AutoCalcAlbumRatings = AutoCalcAlbumRatingsCheckBox.Checked
            If ExcludeZeroRatingsCheckBox.Checked <> TagSettings.TagWriteSettings.AutoCalcAlbumExZeroRating Then
                AppState.AggregateFunctions.RecalculateAlbumRatings = True
                TagSettings.TagWriteSettings.AutoCalcAlbumExZeroRating = ExcludeZeroRatingsCheckBox.Checked
            End If
        End If
        TagSettings.TagWriteSettings.DisableHalfRatings = DisableHalfRatingsCheckBox.Checked
        TagSettings.PreserveTimestamp = PreserveTimestampCheckBox.Checked
        namesChanged = False
        ' Every custom tag is renamed in TagCache, even when its name is unchanged. The saved
        ' order comes from the text box's Tag, the integer kept by OrderTextBoxChanged, not from
        ' its Text.
        For i = 0 To 19
            TagCache.RenameTag(i, NameTextBoxes(i).Text)
            If NameTextBoxes(i).Text <> TagSettings.TagWriteSettings.CustomNames(i) Then
                namesChanged = True
                TagSettings.TagWriteSettings.CustomNames(i) = NameTextBoxes(i).Text
            End If
            TagSettings.TagWriteSettings.CustomOrders(i) = DirectCast(OrderTextBoxes(i).Tag, Integer)
            ' Only a real change to a source assignment sets the custom tag refresh flag; see
            ' ApplySourceSelection.
            If ApplySourceSelection(SourceComboBoxes(i), i) Then
                OwnerEditor.CustomTagsRefreshRequired = True
            End If
        Next
        ' The version goes up by one however many of the twenty names changed.
        If namesChanged Then
            TagReader.MediaCatalog.CustomTagsVersion += 1
        End If
        TagReader.MediaCatalog.CustomTags.Save()
        ' The flags are cleared first and then OR-ed back, so an unchecked option is removed. With
        ' embed and folder thumb checked, the result is EmbedInFile Or FolderThumb.
        TagSettings.ArtworkSettings.PictureLocations = ArtworkSource2.None
        If EmbedArtworkCheckBox.Checked Then
            TagSettings.ArtworkSettings.PictureLocations = TagSettings.ArtworkSettings.PictureLocations Or ArtworkSource2.EmbedInFile
        End If
        If FolderThumbCheckBox.Checked Then
            TagSettings.ArtworkSettings.PictureLocations = TagSettings.ArtworkSettings.PictureLocations Or ArtworkSource2.FolderThumb
        End If
        If LinkToOrganisedCopyCheckBox.Checked Then
            TagSettings.ArtworkSettings.PictureLocations = TagSettings.ArtworkSettings.PictureLocations Or ArtworkSource2.LinkToOrganisedCopy
        End If
        ' The old prefix pattern is captured before the new naming rules replace it. Scan filter
        ' entries equal to it, ignoring case, are then rewritten to the new prefix so the filter
        ' follows the rename.
        Dim previousPattern As String = TagSettings.ArtworkSettings.NamingRules.ToPrefixPattern()
        NamingPattern.Parse(NamingRulesBox.Text)
        TagSettings.ArtworkSettings.NamingRules = New PathPattern(NamingPattern, True)
        For j = 0 To TagSettings.ArtworkSettings.GetScanFilter().Length - 1
            If String.Compare(TagSettings.ArtworkSettings.GetScanFilter()(j), previousPattern, StringComparison.OrdinalIgnoreCase) = 0 Then
                TagSettings.ArtworkSettings.GetScanFilter()(j) = TagSettings.ArtworkSettings.NamingRules.ToPrefixPattern()
            End If
        Next
        RefreshScanFilterList()
        ' The artist folder is compared ignoring case. On a mismatch the contents are moved first,
        ' and the setting changes only if the move succeeded, so a failed move keeps the old
        ' folder.
        If String.Compare(ArtistPicturesFolderTextBox.Text, CType(TagSettings.ArtworkSettings.GetArtistPictures(), String), StringComparison.OrdinalIgnoreCase) <> 0 Then
            MoveFolderContents(TagSettings.ArtworkSettings.GetArtistPictures(), CType(ArtistPicturesFolderTextBox.Text, FolderPath))
            ' The thumbnail cache is reset whether or not the move succeeded.
            ArtistData.ArtistThumbs.ResetCache()
            If Not MoveFailed Then
                TagSettings.ArtworkSettings.SetArtistPictures(New FolderPath(ArtistPicturesFolderTextBox.Text))
            End If
        End If
        If SoundtrackFolderTextBox.Text <> TagSettings.ArtworkSettings.GetSoundtrackPictures() Then
            MoveFolderContents(TagSettings.ArtworkSettings.GetSoundtrackPictures(), CType(SoundtrackFolderTextBox.Text, FolderPath))
            If Not MoveFailed Then
                TagSettings.ArtworkSettings.SetSoundtrackPictures(New FolderPath(SoundtrackFolderTextBox.Text))
            End If
        End If
        ' Select Case True takes the first case that is True, so only the folder option gives
        ' FolderFile and any other state gives EmbedInFile.
        Select Case True
            Case LyricsInFolderOption.IsSelected
                TagSettings.LyricsSettings.Location = TagStorage.FolderFile
            Case Else
                TagSettings.LyricsSettings.Location = TagStorage.EmbedInFile
        End Select
    End Sub

    ''' <summary>
    ''' Entries are numbered from 1, so the first filter shows as "1. " followed by its pattern.
    ''' </summary>
    Private Sub RefreshScanFilterList()
        ScanFilterList.BeginUpdate()
        ScanFilterList.ClearItems()
        For index As Integer = 0 To TagSettings.ArtworkSettings.GetScanFilter().Length - 1
            ScanFilterList.AddItem(CStr(index + 1) & ". " & TagSettings.ArtworkSettings.GetScanFilter()(index))
        Next
        ScanFilterList.EndUpdate()
    End Sub

    ''' <summary>
    ''' Position 0 is always the NoneText entry, which ApplySourceSelection reads as no assignment.
    ''' The real sources follow it.
    ''' </summary>
    Private Sub FillSourceCombo(combo As ComboBoxControl, index As Integer)
        combo.BeginUpdate()
        combo.ClearItems()
        combo.AddItem(NoneText)
        For Each source As ContactRecord In TagReader.MediaCatalog.CustomTags.Sources
            combo.AddItem(source)
        Next
        combo.EndUpdate()
        If TagReader.MediaCatalog.CustomTags.Assignments(index) Is Nothing Then
            combo.SelectionIndex = 0
            Return
        End If
        ' A stored assignment is selected through its text rather than by position.
        combo.Text = TagReader.MediaCatalog.CustomTags.Assignments(index)
    End Sub

    ''' <summary>
    ''' Moves top-level files and whole subfolders from source into destination, creating
    ''' destination first. If source does not exist, only the destination is created. Any exception
    ''' ends the move, is reported, and sets MoveFailed so callers keep the old folder.
    ''' </summary>
    Private Sub MoveFolderContents(source As FolderPath, destination As FolderPath)
        ' The flag is reset on every call, so Execute sees only the result of the move it just
        ' started.
        MoveFailed = False
        Try
            If Not FileServices.FileServices.FileSearch.DirectoryExists(destination) Then
                FileServices.FileServices.FileSearch.CreateDirectory(destination, False)
            End If
            If FileServices.FileServices.FileSearch.DirectoryExists(source) Then
                ' Only files directly in source are moved one by one. Each target name is built by
                ' TempFiles.ResolveFile from the destination and the file's name.
                For Each file As FilePath2 In FileServices.FileServices.FileSearch.GetFiles(source, "*.*", FileServices.SearchOption.TopDirectoryOnly)
                    FileServices.FileServices.FileService.MoveFile(file, TempFiles.ResolveFile(destination, file.GetFileName()), False)
                Next
                ' Subfolders are moved whole, together with everything beneath them.
                For Each folder As FolderPath In FileServices.FileServices.FileSearch.GetDirectories(source)
                    FileServices.FileServices.FileSearch.MoveDirectory(folder, FolderPath.Combine(destination, folder.GetFileName()), False)
                Next
            End If
        Catch ex As Exception
            MoveFailed = True
            MessageDialog.ShowError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the stored assignment actually changes. Position 0 clears an existing
    ''' assignment; any other choice replaces the assignment when its text differs.
    ''' </summary>
    Private Function ApplySourceSelection(combo As ComboBoxControl, index As Integer) As Boolean
        Dim changed As Boolean = False
        Dim current As String = TagReader.MediaCatalog.CustomTags.Assignments(index)
        If combo.SelectionIndex = 0 Then
            If current IsNot Nothing Then
                changed = True
                TagReader.MediaCatalog.CustomTags.Assignments(index) = Nothing
            End If
        ElseIf current <> combo.Text Then
            changed = True
            TagReader.MediaCatalog.CustomTags.Assignments(index) = combo.Text
        End If
        Return changed
    End Function

    Private Sub Id3VersionChanged(sender As Object, e As EventArgs)
        ' The ID3v2.4 warning appears at most once per panel instance, and only after IsReady is
        ' set.
        If IsReady AndAlso Not Id3v24WarningShown AndAlso Id3VersionComboBox.SelectionIndex = 2 Then
            Id3v24WarningShown = True
            MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.WNampsIt(W", "WARNING: Not all music players support ID3v2.4 tags (eg. Windows Media Player)"))
        End If
    End Sub

    Private Sub WaveUnicodeChanged(sender As Object, e As EventArgs)
        ' There is no once-only flag, so every toggle after IsReady shows the rescan notice again.
        If IsReady Then
            MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.Ywntra.fal", "You will need to rescan any .WAV files already loaded into the library. In the computer section of the left navigator, right click/ Rescan Files"))
        End If
    End Sub

    Private Sub PreserveTimestampChanged(sender As Object, e As EventArgs)
        ' The test is against the saved setting, so the warning appears only when turning the
        ' option on while it is saved as off.
        If Not TagSettings.PreserveTimestamp AndAlso PreserveTimestampCheckBox.Checked Then
            MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.WNriysymtw", "WARNING: Not recommended if you synchronise your music tracks with a device - preserving the file timestamp will interfere with the synchronisation process"))
        End If
    End Sub

    ''' <summary>
    ''' Moves one custom tag to a new position and shifts the tags in between, so the orders stay 1
    ''' to N with no gaps or duplicates. With orders 1 to 5, moving 2 to 4 turns 3 and 4 into 2 and
    ''' 3. Moving 4 to 2 turns 2 and 3 into 3 and 4. Tags outside the range keep their order.
    ''' </summary>
    Private Sub OrderTextBoxChanged(sender As Object, e As TrackChangedEventArgs)
        If e.IsChanged() Then
            Dim itemOrder, newOrder, oldOrder, updatedOrder, index As Integer
            Dim box As TextBoxControl = DirectCast(sender, TextBoxControl)
            oldOrder = DirectCast(box.Tag, Integer)
            ' Text that is not a number is ignored and Tag keeps the old order. A number out of
            ' range is clamped: 0 becomes 1, and 25 with twenty boxes becomes 20.
            If Integer.TryParse(box.Text, newOrder) Then
                If newOrder < 1 Then
                    newOrder = 1
                ElseIf newOrder > OrderTextBoxes.Length Then
                    newOrder = OrderTextBoxes.Length
                End If
                If oldOrder <> newOrder Then
                    ' The change is refused while a tag edit session is open or the status
                    ' reporter is busy, and the box shows its old order again.
                    If Program.WindowManager.IsEditSessionOpen() OrElse StatusReporter.IsBusy() Then
                        box.Text = oldOrder.ToString()
                        MessageDialog.ShowError("The tag editor needs to be closed before updating the custom tag order")
                        Return
                    End If
                    For index = 0 To OrderTextBoxes.Length - 1
                        itemOrder = DirectCast(OrderTextBoxes(index).Tag, Integer)
                        If oldOrder < newOrder Then
                            If itemOrder < oldOrder OrElse itemOrder > newOrder Then
                                updatedOrder = itemOrder
                            ElseIf itemOrder = oldOrder Then
                                updatedOrder = newOrder
                            Else
                                updatedOrder = itemOrder - 1
                            End If
                        ElseIf itemOrder < newOrder OrElse itemOrder > oldOrder Then
                            updatedOrder = itemOrder
                        ElseIf itemOrder = oldOrder Then
                            updatedOrder = newOrder
                        Else
                            updatedOrder = itemOrder + 1
                        End If
                        ' The edited box is rewritten too, so a clamped value replaces what was
                        ' typed. Tag holds the order that Execute saves.
                        OrderTextBoxes(index).Text = updatedOrder.ToString()
                        OrderTextBoxes(index).Tag = updatedOrder
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The text is trimmed and any earlier error is cleared before the check. A name reported as
    ''' unavailable for this box's TagCode cancels validation and puts an error on the box.
    ''' </summary>
    Private Sub NameTextBoxValidating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim box As TextBoxControl = DirectCast(sender, TextBoxControl)
        Dim code As MusicBee.Media.TagCode = DirectCast(box.Tag, MusicBee.Media.TagCode)
        box.TrimText()
        TagErrorProvider.SetError(box, "")
        If Not TagCache.IsNameAvailable(box.Text, code) Then
            e.Cancel = True
            TagErrorProvider.SetError(box, Localiser.GetText("cTag.msg.Ttniakctai", "That tag name is a known tag already implemented in MusicBee - choose another name"))
        End If
    End Sub

    ''' <summary>
    ''' After the mapping dialog is accepted, names and source combos are reloaded from the saved
    ''' settings. CustomTagsRefreshRequired is assigned rather than OR-ed, so any earlier True is
    ''' replaced by the dialog's value.
    ''' </summary>
    Private Sub EditCustomTagsClicked(sender As Object, e As EventArgs)
        Using dialog As New TagMappingDialog(New Point(OwnerEditor.Left + 50, OwnerEditor.Top + 100), Nothing)
            If dialog.ShowModal(Me) = DialogOutcome.Accepted Then
                For index As Integer = 0 To 19
                    NameTextBoxes(index).Text = TagSettings.TagWriteSettings.CustomNames(index)
                    FillSourceCombo(SourceComboBoxes(index), index)
                Next
                If dialog.IsSaving Then
                    SetDirty(True)
                End If
                OwnerEditor.CustomTagsRefreshRequired = dialog.RefreshRequired
            End If
        End Using
    End Sub

    Private Sub ArrangePicturesClicked(sender As Object, e As EventArgs)
        ' While SaveRequired is set, the priority dialog never opens.
        If SaveRequired Then
            MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.Cpsnsbfcc", "The preferences need to be saved first"))
            Return
        End If
        Using dialog As New ArtworkPriorityForm(New Point(OwnerEditor.Left + 100, OwnerEditor.Top + 50))
            If dialog.ShowModal(Me) = DialogOutcome.Accepted Then
                RefreshScanFilterList()
            End If
        End Using
    End Sub

    Private Sub FolderThumbChanged(sender As Object, e As EventArgs)
        SetDirty(True)
        ' Unchecking only marks the panel dirty. Checking shows the not-enabled notice when
        ' FolderThumb is absent from ArtworkService2.LinkTypes, and otherwise shows the Windows
        ' Media Player warning.
        If FolderThumbCheckBox.Checked Then
            If Array.IndexOf(ArtworkService2.LinkTypes, ArtworkSource2.FolderThumb) = -1 Then
                MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.Folwarn", "Folder.jpg has not been enabled in the artwork retrieval settings so will not be displayed"))
                Return
            End If
            MessageDialog.ShowInformation(Localiser.GetText("Main.msg.WMPwarn", "WARNING: When using Windows Media Player, your folder.jpg files can be overwritten with low resolution artwork without notification"))
        End If
    End Sub

    Private Sub LinkToOrganisedCopyLabelClicked(sender As Object, e As EventArgs)
        ' Clicking the label toggles the checkbox.
        LinkToOrganisedCopyCheckBox.Checked = Not LinkToOrganisedCopyCheckBox.Checked
    End Sub

    Private Sub SettingChanged(sender As Object, e As TrackChangedEventArgs)
        ' Changes made before IsReady is set do not mark the panel dirty.
        If IsReady Then
            SetDirty(True)
        End If
    End Sub

    Private Sub BrowseArtistPicturesClicked(sender As Object, e As EventArgs)
        ' A configured artist folder that no longer exists is recreated, with its Thumb subfolder,
        ' before browsing. The dialog starts from the text box rather than from the saved setting,
        ' and picking a folder only updates the text; Execute moves the contents later.
        If Not TagSettings.ArtworkSettings.GetArtistPictures().IsEmpty() AndAlso Not FileServices.FileServices.FileSearch.DirectoryExists(TagSettings.ArtworkSettings.GetArtistPictures()) Then
            FileServices.FileServices.FileSearch.CreateDirectory(FolderPath.Combine(TagSettings.ArtworkSettings.GetArtistPictures(), "Thumb"), True)
        End If
        Using dialog As New FolderBrowserDialog()
            dialog.Description = Localiser.GetText("Sys.msg.Charploc", "Change artist picture location:")
            dialog.SelectedPath = ArtistPicturesFolderTextBox.Text
            dialog.ShowNewFolderButton = True
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                SetDirty(True)
                ArtistPicturesFolderTextBox.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    Private Sub BrowseSoundtrackPicturesClicked(sender As Object, e As EventArgs)
        ' Same as the artist browse, but only the soundtrack folder is recreated, without a
        ' subfolder.
        If Not TagSettings.ArtworkSettings.GetSoundtrackPictures().IsEmpty() AndAlso Not FileServices.FileServices.FileSearch.DirectoryExists(TagSettings.ArtworkSettings.GetSoundtrackPictures()) Then
            FileServices.FileServices.FileSearch.CreateDirectory(TagSettings.ArtworkSettings.GetSoundtrackPictures(), True)
        End If
        Using dialog As New FolderBrowserDialog()
            dialog.Description = Localiser.GetText("Sys.msg.Chstploc", "Change soundtrack pictures location:")
            dialog.SelectedPath = SoundtrackFolderTextBox.Text
            dialog.ShowNewFolderButton = True
            ' Confirming the dialog marks the panel dirty even when the chosen folder is
            ' unchanged.
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                SetDirty(True)
                SoundtrackFolderTextBox.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

End Class
