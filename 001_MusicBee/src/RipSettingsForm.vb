' Edits CD ripping settings: the target encoder and preset, the destination folder and filename
' templates, pre-gap handling, options after ripping, and per-drive read settings. The constructor
' loads global values from RipSettings and builds six lists, parallel to the drives list and the
' drive combo, holding each drive's offset, read limit and flags. The drive-control handlers read
' and write only the entry at the selected drive's index, so one drive's edits persist while
' another drive is shown. The save function copies every control and list entry back to
' RipSettings and onto each CdDrive, and rebuilds RipSettings.DriveOptions from them.
Partial Friend NotInheritable Class RipSettingsForm
    Public Event RefreshRequested As EventHandler
    Private selectedCodec As TrackInfo
    Private ReadOnly drives As System.Collections.Generic.List(Of CdDrive)
    Private ReadOnly readLimits As System.Collections.Generic.List(Of Integer) = New System.Collections.Generic.List(Of Integer)
    Private ReadOnly readOffsets As System.Collections.Generic.List(Of Integer) = New System.Collections.Generic.List(Of Integer)
    Private ReadOnly secureReadFlags As System.Collections.Generic.List(Of Boolean) = New System.Collections.Generic.List(Of Boolean)
    Private ReadOnly searchingFlags As System.Collections.Generic.List(Of Boolean) = New System.Collections.Generic.List(Of Boolean)
    Private ReadOnly loadedFlags As System.Collections.Generic.List(Of Boolean) = New System.Collections.Generic.List(Of Boolean)
    Private ReadOnly readCacheFlags As System.Collections.Generic.List(Of Boolean) = New System.Collections.Generic.List(Of Boolean)

    Public Sub New()
        InitializeComponent()
        Localiser.ApplyTranslations("CD", Controls)
        titleLabel._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        addToLibraryOption.Text = Localiser.GetText("Sys.ctl.552ED68", "add to library")
        addToInboxOption.Text = Localiser.GetText("Sys.ctl.6BE16EA5", "add to inbox")
        titleLabel.Font = Fonts.BoldFont : refreshButton.Font = Fonts.SmallFont : lookupOffsetButton.Font = Fonts.SmallFont
        ' Refreshing raises RefreshRequested first, so listeners can act before the encoder list
        ' is rebuilt from TagReader.gdv.
        AddHandler refreshButton.Click, Sub(sender As Object, e As EventArgs)
                                            RaiseEvent RefreshRequested(Me, e)
                                            RefreshTracks()
                                        End Sub
        destinationFolderTextBox.akaf(AddressOf BrowseDestinationFolder) : soundFileTextBox.akaf(AddressOf BrowseSoundFile)
        trackTemplateBox.anhy = CommandKind.Txt8 : albumTemplateBox.anhy = CommandKind.Txt8
        addToLibraryOption.agsh(AddressOf OnAddModeChanged) : encoderComboBox.skk(AddressOf OnEncoderChanged) : AddHandler destinationFolderTextBox.Validating, AddressOf ValidateDestinationFolder : AddHandler soundFileTextBox.Validating, AddressOf ValidateSoundFile : driveComboBox.skk(AddressOf OnDriveChanged)
        AddHandler readOffsetTextBox.KeyPress, Sub(sender As Object, e As System.Windows.Forms.KeyPressEventArgs)
                                                   ' Accepts only digits, control keys such as
                                                   ' backspace, and the two sign characters. Text like
                                                   ' "+-3" can still be typed; it fails to parse and is
                                                   ' stored as Integer.MinValue.
                                                   If Not Char.IsDigit(e.KeyChar) AndAlso Not Char.IsControl(e.KeyChar) AndAlso e.KeyChar <> "-"c AndAlso e.KeyChar <> "+"c Then e.Handled = True
                                               End Sub
        readOffsetTextBox.ajyk(Sub(sender As Object, e As TrackChangedEventArgs)
                                   If e.Track = ValidationFlag.Valid Then
                                       Dim DriveIndex = driveComboBox.aoie
                                       ' Integer.MinValue marks a drive with no usable offset,
                                       ' such as an empty box. A leading sign parses, so "+6"
                                       ' stores 6 and "-6" stores -6.
                                       If Not Integer.TryParse(readOffsetTextBox.Text, readOffsets(DriveIndex)) Then readOffsets(DriveIndex) = Integer.MinValue
                                   End If
                               End Sub)
        AddHandler lookupOffsetButton.Click, AddressOf LookupOffset : readLimitComboBox.skk(AddressOf OnReadLimitChanged)
        secureReadOption.agsh(Sub(sender As Object, e As EventArgs)
                                  ' C2 error checking is only offered while secure reading is
                                  ' selected.
                                  c2ErrorsCheckBox.EnabledFlag = secureReadOption.aoju
                              End Sub)
        AddHandler secureReadOption.Click, AddressOf OnSecureReadClick : AddHandler c2ErrorsCheckBox.Click, AddressOf OnC2ErrorsClick : AddHandler burstReadOption.Click, AddressOf OnBurstReadClick
        accurateRipCheckBox.AddCheckedChanged(Sub(sender As Object, e As EventArgs)
                                                  ' This also runs when OnDriveChanged loads a drive's
                                                  ' value into the box, which writes the same value
                                                  ' back to that drive's entry.
                                                  searchingFlags(driveComboBox.aoie) = accurateRipCheckBox.Checked
                                                  accurateRipSubOptionCheckBox.EnabledFlag = accurateRipCheckBox.Checked
                                              End Sub)
        AddHandler accurateRipCheckBox.Click, AddressOf OnAccurateRipClick
        accurateRipSubOptionCheckBox.AddCheckedChanged(Sub(sender As Object, e As EventArgs)
                                                           loadedFlags(driveComboBox.aoie) = accurateRipSubOptionCheckBox.Checked
                                                       End Sub)
        ' The two add modes are exclusive, so exactly one option reflects RipSettings.AddToInbox.
        addToLibraryOption.aoju = Not RipSettings.AddToInbox : addToInboxOption.aoju = RipSettings.AddToInbox
        Dim PendingAlbumDestFolder = RipSettings.GetFolderPathOrDefault()
        ' A folder under AppState.hrf is shown relative to it; the save function resolves the text
        ' against AppState.hrf again.
        If PendingAlbumDestFolder.IsUnder(AppState.hrf) Then destinationFolderTextBox.Text = PendingAlbumDestFolder.GetRelativeTo(AppState.hrf).ToString() Else destinationFolderTextBox.Text = PendingAlbumDestFolder.ToString()
        trackTemplateBox.Text = RipSettings.FilenameTemplate.ToString() : albumTemplateBox.Text = RipSettings.AlbumFilenameTemplate.ToString() : RefreshTracks() : appendPreGapOption.aoju = RipSettings.TrackPreGapHandling = AddMode.Append : removePreGapOption.aoju = RipSettings.TrackPreGapHandling = AddMode.Remove
        autoRipCheckBox.Checked = RipSettings.AutoRipOnInsert : searchArtworkCheckBox.Checked = RipSettings.SearchInternetForArtwork
        ' The drive list is fetched after the encoder list is filled. Every per-drive list below
        ' is indexed in the same order as this list.
        volumeLevelingCheckBox.Checked = RipSettings.CalcVolumeLeveling : soundFileTextBox.Text = CStr(RipSettings.PlaySoundUrl) : drives = DeviceRegistry.GetDriveSlots()
        If drives.Count = 0 Then
            ' With no drives every drive control is disabled and the per-drive lists stay empty,
            ' so saving writes no drive options.
            driveComboBox.EnabledFlag = False : readOffsetTextBox.EnabledFlag = False : lookupOffsetButton.EnabledFlag = False : accurateRipCheckBox.EnabledFlag = False : accurateRipSubOptionCheckBox.EnabledFlag = False : readLimitComboBox.EnabledFlag = False : burstReadOption.EnabledFlag = False : secureReadOption.EnabledFlag = False : c2ErrorsCheckBox.EnabledFlag = False
        Else
            driveComboBox.slq()
            For Each drive In drives
                driveComboBox.slt(drive)
                ' Each drive adds one entry to every list, in the same order as the combo items,
                ' keeping the combo index valid for all six lists.
                readOffsets.Add(drive.ReadOffset) : readLimits.Add(drive.ReadLimit) : secureReadFlags.Add(drive.SecureRead) : searchingFlags.Add(drive.IsSearching) : loadedFlags.Add(drive.IsLoaded) : readCacheFlags.Add(drive.UseReadCache)
            Next
            ' Selecting the first drive lets its stored values fill the per-drive controls.
            driveComboBox.aoie = 0 : driveComboBox.slr()
        End If
        ' Runs only after every control holds its loaded value.
        HookChangeHandlers()
    End Sub

    Public Sub PositionControls()
        ' Places each control just right of its label or its neighbour, and right-aligns labels
        ' against their input controls.
        addToLibraryOption.LeftEdge = addToLabel.RightEdge + 11 : addToInboxOption.LeftEdge = addToLibraryOption.RightEdge + 7 : encoderComboBox.LeftEdge = encoderLabel.RightEdge : encodingPresetLabel.LeftEdge = encodingPresetComboBox.LeftEdge - encodingPresetLabel.ItemWidth : preGapHost.LeftEdge = preGapLabel.RightEdge + 8 : removePreGapOption.LeftEdge = appendPreGapOption.RightEdge + 10 : FormBase.amof(New TooltipControl() {soundFileLabel}, New TooltipControl() {soundFileTextBox}) : secureReadOption.LeftEdge = burstReadOption.RightEdge + 14 : c2ErrorsCheckBox.LeftEdge = secureReadOption.RightEdge + 10
        readOffsetLabel.LeftEdge = readOffsetTextBox.LeftEdge - readOffsetLabel.ItemWidth - 3 : readLimitLabel.LeftEdge = readLimitComboBox.LeftEdge - readLimitLabel.ItemWidth - 3
    End Sub

    Public Sub RefreshTracks()
        Dim HomePageIndex = 0
        encoderComboBox.slq() : encoderComboBox.sls()
        ' Only lossless encoders appear, plus the one matching RipSettings.Codec even if it is
        ' lossy. If none matches, the first entry is selected.
        For Each Page In TagReader.gdv
            If Page.IsLossless OrElse Page.Codec = RipSettings.Codec Then
                encoderComboBox.slt(Page)
                ' Taken after the add, so one less than the count is the index of the entry just
                ' added.
                If Page.Codec = RipSettings.Codec Then HomePageIndex = encoderComboBox.sld() - 1
            End If
        Next
        encoderComboBox.aoie = HomePageIndex : encoderComboBox.slr()
    End Sub

    Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        Dim Success = True
        ' selectedCodec is set by OnEncoderChanged, so an encoder must have been selected before
        ' saving.
        RipSettings.Codec = selectedCodec.Codec
        ' If no preset is selected, the Archiving category is stored.
        If encodingPresetComboBox.aoif Is Nothing Then RipSettings.EncodingCategory = EncodingPreset.Archiving Else RipSettings.EncodingCategory = DirectCast(encodingPresetComboBox.aoif, AlbumTrack).rdb
        RipSettings.AddToInbox = addToInboxOption.aoju
        ' Text that is not a reserved name is combined with AppState.hrf. A relative entry like
        ' "CDs" becomes AppState.hrf\CDs.
        Dim PendingAlbumDestFolder = New FolderPath(destinationFolderTextBox.Text) : If Not PendingAlbumDestFolder.IsReservedName() Then PendingAlbumDestFolder = FolderPath.acpw(AppState.hrf, CStr(PendingAlbumDestFolder))
        ' The "Ripped Files" folder under AppState.hrf is stored as FolderPath.Empty rather than
        ' as an explicit path.
        If PendingAlbumDestFolder <> FolderPath.acpw(AppState.hrf, "Ripped Files") Then RipSettings.FolderPath = PendingAlbumDestFolder Else RipSettings.FolderPath = FolderPath.Empty
        Dim PendingTrackLayout As New PathPattern : PendingTrackLayout.SetPath(trackTemplateBox.Text, False) : RipSettings.FilenameTemplate = PendingTrackLayout
        Dim PendingDiscLayout As New PathPattern : PendingDiscLayout.SetPath(albumTemplateBox.Text, False) : RipSettings.AlbumFilenameTemplate = PendingDiscLayout
        ' Success is still True here, so Remove is stored exactly when the remove option is
        ' selected; otherwise Append.
        RipSettings.TrackPreGapHandling = If(Success = removePreGapOption.aoju, AddMode.Remove, AddMode.Append)
        RipSettings.AutoRipOnInsert = autoRipCheckBox.Checked : RipSettings.SearchInternetForArtwork = searchArtworkCheckBox.Checked : RipSettings.CalcVolumeLeveling = volumeLevelingCheckBox.Checked : RipSettings.PlaySoundUrl = New FilePath2(soundFileTextBox.Text)
        RipSettings.DriveOptions = New System.Collections.Generic.List(Of LayoutOptions)
        For n = 0 To drives.Count - 1
            ' Each drive at index n gets entry n of every list. IsRecovering is not edited on this
            ' form and passes through unchanged.
            Dim Drive = drives(n) : Drive.ReadOffset = readOffsets(n) : Drive.ReadLimit = readLimits(n) : Drive.SecureRead = secureReadFlags(n) : Drive.IsSearching = searchingFlags(n) : Drive.IsLoaded = loadedFlags(n) : Drive.UseReadCache = readCacheFlags(n)
            RipSettings.DriveOptions.Add(New LayoutOptions(n, Drive.ReadOffset, Drive.ReadLimit, Drive.IsRecovering, Drive.SecureRead, Drive.IsSearching, Drive.IsLoaded, Drive.UseReadCache))
        Next
        ' This is the only return, so the function returns True whenever it completes.
        SetDirty(False) : Return True
    End Function

    Private Sub OnAddModeChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The folder and template boxes are disabled only when AppState.hrd is set and add to
        ' library is selected.
        Dim kl = Not AppState.hrd OrElse Not addToLibraryOption.aoju
        destinationFolderTextBox.EnabledFlag = kl : trackTemplateBox.EnabledFlag = kl : albumTemplateBox.EnabledFlag = kl
    End Sub

    Private Sub OnRefreshClick(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent RefreshRequested(Me, e) : RefreshTracks()
    End Sub

    Private Sub OnEncoderChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The preset defaults to the codec's last tag. The loop moves it to the tag whose category
        ' matches RipSettings.EncodingCategory.
        selectedCodec = DirectCast(encoderComboBox.aoif, TrackInfo) : Dim HomePageIndex = selectedCodec.Tags.Count - 1
        encodingPresetComboBox.slq() : encodingPresetComboBox.sls()
        For n = 0 To selectedCodec.Tags.Count - 1
            Dim Skin = selectedCodec.Tags(n) : encodingPresetComboBox.slt(Skin)
            If Skin.rdb = RipSettings.EncodingCategory Then HomePageIndex = n
        Next
        encodingPresetComboBox.aoie = HomePageIndex : encodingPresetComboBox.slr()
    End Sub

    Private Sub ValidateDestinationFolder(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim MediaRootFolder = New FolderPath(destinationFolderTextBox.Text)
        If DeviceRegistry.PathExists(MediaRootFolder) Then
            ' An existing folder is still rejected if AppState.hsf reports it as a music library
            ' folder while AppState.hrd is set. An empty message clears the error.
            If AppState.hrd AndAlso AppState.hsf(MediaRootFolder, MediaKind.Music) Then errorProvider.SetError(destinationFolderTextBox, Localiser.GetText("CD.msg.Tdfcbafiyl", "The destination folder cannot be a folder in your library")) Else errorProvider.SetError(destinationFolderTextBox, "")
        Else
            errorProvider.SetError(destinationFolderTextBox, String.Format(Localiser.GetText("CD.msg.Fdne", "Folder '{0}' does not exist"), destinationFolderTextBox.Text))
        End If
    End Sub

    Private Sub BrowseDestinationFolder(ByVal sender As Object, ByVal e As EventArgs)
        Using fbd As New SpecialFolderBrowser
            ' The same resolution as in saving, so a relative entry opens the browser at its full
            ' path under AppState.hrf.
            Dim PendingAlbumDestFolder = New FolderPath(destinationFolderTextBox.Text) : If Not PendingAlbumDestFolder.IsReservedName() Then PendingAlbumDestFolder = FolderPath.acpw(AppState.hrf, CStr(PendingAlbumDestFolder))
            fbd.SelectedFolder = PendingAlbumDestFolder : fbd.Description = Localiser.GetText("CD.msg.Stdftwctrf", "Select the destination folder that will contain the ripped files:")
            ' The dialog is shown again after each rejected library folder. The loop ends on
            ' cancel, or once an acceptable folder is written to the box.
            While fbd.ShowDialog(Me) <> DialogResult.Cancel
                If AppState.hrd AndAlso AppState.hsf(fbd.SelectedFolder, MediaKind.Music) Then MessageDialog.ShowError(Localiser.GetText("CD.msg.Tdfcbafiyl", "The destination folder cannot be a folder in your library")) Else destinationFolderTextBox.Text = CStr(fbd.SelectedFolder) : Exit While
            End While
        End Using
    End Sub

    Private Sub BrowseSoundFile(ByVal sender As Object, ByVal e As EventArgs)
        Using ofd As New OpenFileDialog
            ' The browser starts in the Media folder beside the system folder, or in the system
            ' folder itself when Media does not exist.
            Dim SystemDir = New FolderPath(Environment.SpecialFolder.System) : Dim MediaDir = FolderPath.acpw(SystemDir.GetParent(), "Media")
            If Not DeviceRegistry.PathExists(MediaDir) Then MediaDir = SystemDir
            ofd.InitialDirectory = CStr(MediaDir)
            ofd.Filter = "Sound Files (*.wav)|*.wav"
            ofd.DefaultExt = ".wav"
            ofd.FilterIndex = 0
            ' The choice is kept only if PlaybackService.ajka accepts the file; accepting it also
            ' clears any earlier error.
            If ofd.ShowDialog(Me) = DialogResult.OK AndAlso PlaybackService.ajka(ofd.FileName) Then soundFileTextBox.Text = ofd.FileName : errorProvider.SetError(soundFileLabel, "")
        End Using
    End Sub

    Private Sub ValidateSoundFile(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Rewrites the box with the trimmed, normalised path when it differs from the typed text.
        Dim SoundPath = New FilePath2(soundFileTextBox.Text.Trim()) : If soundFileTextBox.Text <> SoundPath Then soundFileTextBox.Text = CStr(SoundPath)
        ' An empty path means no sound and is accepted.
        If SoundPath.IsEmpty() Then
            errorProvider.SetError(soundFileLabel, "")
        Else
            If Not SoundPath.IsValidPath() Then
                errorProvider.SetError(soundFileLabel, Localiser.GetText("CD.msg.TfpntbreC", "The file path needs to be rooted eg. C:\WINDOWS\Media\notify.wav"))
            Else
                If DeviceRegistry.IsDirectory(SoundPath) Then errorProvider.SetError(soundFileLabel, "") Else errorProvider.SetError(soundFileLabel, Localiser.GetText("CD.msg.Fdne.2", "File does not exist."))
            End If
        End If
    End Sub

    Private Sub OnDriveChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim DriveIndex = driveComboBox.aoie
        Dim Drive = DirectCast(driveComboBox.aoif, CdDrive)
        ' Integer.MinValue shows as an empty box. Zero and negatives show plainly, like "0" or
        ' "-6", and positives get a sign, like "+6", matching what the key filter allows.
        If readOffsets(DriveIndex) = Integer.MinValue Then
            readOffsetTextBox.Text = ""
        ElseIf readOffsets(DriveIndex) <= 0 Then
            readOffsetTextBox.Text = readOffsets(DriveIndex).ToString()
        Else
            readOffsetTextBox.Text = "+" & readOffsets(DriveIndex).ToString()
        End If
        ' Entry 0 is "maximum", which matches a stored limit of 0. MaxBufferSize stays 0 unless a
        ' multiplier entry fits the stored limit.
        Dim MaxBufferSize = 0 : readLimitComboBox.slq() : readLimitComboBox.sls() : readLimitComboBox.slt(Localiser.GetText("CD.msg.maximum", "maximum"))
        Dim MBValues = New Integer() {1, 4, 8, 15, 20, 24, 32, 40, 48}
        Dim n = 0
        While n < MBValues.Length
            Dim MB = MBValues(n)
            ' Converts a multiplier to the stored unit: 4 gives 705.6, rounded to 706, and 15
            ' gives 2646.
            Dim KB = CInt(MB * 176.4)
            ' Entries stop once the value reaches Drive.LastTrackNumber - 1. Otherwise the count
            ' before the add is the index this entry will get, so the last entry not above the
            ' stored limit ends up selected.
            If KB >= Drive.LastTrackNumber - 1 Then Exit While Else If KB <= readLimits(DriveIndex) Then MaxBufferSize = readLimitComboBox.sld()
            readLimitComboBox.slt("x " & MB) : n += 1
        End While
        readLimitComboBox.aoie = MaxBufferSize : readLimitComboBox.slr()
        ' Secure and burst reading are exclusive, so exactly one option is set from the drive's
        ' flag.
        secureReadOption.aoju = secureReadFlags(DriveIndex) : burstReadOption.aoju = Not secureReadFlags(DriveIndex) : accurateRipCheckBox.Checked = searchingFlags(DriveIndex) : accurateRipSubOptionCheckBox.Checked = loadedFlags(DriveIndex) : c2ErrorsCheckBox.Checked = readCacheFlags(DriveIndex)
    End Sub

    Private Sub OnReadOffsetKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Not Char.IsDigit(e.KeyChar) AndAlso Not Char.IsControl(e.KeyChar) AndAlso e.KeyChar <> "-"c AndAlso e.KeyChar <> "+"c Then e.Handled = True
    End Sub

    Private Sub OnReadOffsetChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If e.Track = ValidationFlag.Valid Then
            Dim DriveIndex = driveComboBox.aoie
            If Not Integer.TryParse(readOffsetTextBox.Text, readOffsets(DriveIndex)) Then readOffsets(DriveIndex) = Integer.MinValue
        End If
    End Sub

    Private Sub LookupOffset(ByVal sender As Object, ByVal e As EventArgs)
        Cursor = Cursors.WaitCursor
        Try
            ' Looks the offset up by the drive's display name; Integer.MinValue means no offset
            ' was found.
            Dim MagicOffset = AccurateRipClient.GetDriveOffset(DirectCast(driveComboBox.aoif, CdDrive).GetDisplayName())
            If MagicOffset = Integer.MinValue Then
                MessageDialog.ShowInformation(Localiser.GetText("CD.msg.Utftofycd-", "Unable to find the offset for your cd drive - enter manually."))
            Else
                Dim DriveIndex = driveComboBox.aoie : readOffsets(DriveIndex) = MagicOffset
                ' Uses the same sign formatting as OnDriveChanged.
                If MagicOffset <= 0 Then readOffsetTextBox.Text = MagicOffset.ToString() Else readOffsetTextBox.Text = "+" & MagicOffset.ToString()
            End If
        Catch ex As Exception
        Finally
            ' The wait cursor is reset on every path, including exceptions.
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub OnReadLimitChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim DriveIndex = driveComboBox.aoie
        ' Index 0 ("maximum") is stored as 0.
        If readLimitComboBox.aoie <= 0 Then
            readLimits(DriveIndex) = 0
        Else
            ' Strips the "x " prefix and converts the number as when the list was built. "x 8"
            ' gives 8 * 176.4 = 1411.2, stored as 1411.
            Dim MB As Integer : Integer.TryParse(readLimitComboBox.Text.Substring(2), MB) : readLimits(DriveIndex) = CInt(MB * 176.4)
        End If
    End Sub

    Private Sub OnSecureReadChanged(ByVal sender As Object, ByVal e As EventArgs)
        c2ErrorsCheckBox.EnabledFlag = secureReadOption.aoju
    End Sub

    Private Sub OnSecureReadClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim DriveIndex = driveComboBox.aoie
        ' Guards against the index -1 that a combo with no selection gives.
        If DriveIndex <> -1 Then
            secureReadFlags(DriveIndex) = True
            ' The warning appears when the drive reports IsDataTrack as False. The option stays
            ' selected.
            If secureReadOption.aoju AndAlso Not drives(DriveIndex).IsDataTrack Then MessageDialog.ShowInformation(String.Format(Localiser.GetText("CD.msg.WCddnsti", "WARNING: CD drive '{0}:' does not support the 'stream is accurate' feature, which is needed to reliably verify the rip. It is recommended not to tick this option."), drives(DriveIndex).DriveLetter))
        End If
    End Sub

    Private Sub OnC2ErrorsClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Stored per drive before the notice, so the choice holds however the message is
        ' dismissed.
        readCacheFlags(driveComboBox.aoie) = c2ErrorsCheckBox.Checked
        If c2ErrorsCheckBox.Checked Then MessageDialog.ShowInformation(Localiser.GetText("CD.msg.Cewbcarut1", "C2 errors will be checked and re-read up to 16 times for 8 successive matches. However, not all drives return C2 errors, and not all C2 errors actually mean there is a problem with the rip so only use this option for ultra-secure ripping"))
    End Sub

    Private Sub OnBurstReadClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Burst reading is the opposite of secure reading, so clearing the flag records it.
        secureReadFlags(driveComboBox.aoie) = False
    End Sub

    Private Sub OnAccurateRipChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim DriveIndex = driveComboBox.aoie : searchingFlags(DriveIndex) = accurateRipCheckBox.Checked : accurateRipSubOptionCheckBox.EnabledFlag = accurateRipCheckBox.Checked
    End Sub

    Private Sub OnAccurateRipClick(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty offset box means the drive has no offset, so the box is unchecked again. That
        ' change also clears the drive's entry in searchingFlags through the checked-changed
        ' handler.
        If accurateRipCheckBox.Checked AndAlso readOffsetTextBox.Text.Length = 0 Then accurateRipCheckBox.Checked = False : MessageDialog.ShowInformation(Localiser.GetText("CD.msg.AvrtrofyCd", "AccurateRip validation requires the read offset for your CD drive - click the 'Lookup' button or enter the value first."))
    End Sub

    Private Sub OnAccurateRipOptionChanged(ByVal sender As Object, ByVal e As EventArgs)
        loadedFlags(driveComboBox.aoie) = accurateRipSubOptionCheckBox.Checked
    End Sub
End Class
