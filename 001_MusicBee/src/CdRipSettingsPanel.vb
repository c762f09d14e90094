' Drives a settings panel for CD ripping: it loads the rip settings and the per-drive options into
' its controls, keeps user edits in memory, and writes them back only when Save is called. Drive
' options are held in parallel lists, one entry per detected drive, in the same order as cdDrives
' and the driveSelector items. Each drive control's handler writes to the entry at
' driveSelector.SelectedIndex, and switching drives reloads the controls from that drive's
' entries. Choosing an output format rebuilds the encoding profile list, and the chosen profile is
' what Save stores as the target codec.
Imports System.IO
Imports System.ComponentModel
Imports MusicBee.Controls

Friend NotInheritable Class CdRipSettingsPanel
  Inherits DesignerPanel

  ''' <summary>
  ''' Raised when the encoder settings button is clicked; the converter list is rebuilt right after
  ''' the handlers return, so changes they make show up in the format list.
  ''' </summary>
  Public Event EncoderSettingsRequested As EventHandler

  ''' <summary>
  ''' Set only by convertToFormat_SelectedIndexChanged; Save reads its Codec, so a format must have
  ''' been selected before Save runs.
  ''' </summary>
  Private selectedFileProfile As Media.FileSupportProfile
  ''' <summary>
  ''' Drives found at load time; its order sets the index used by every per-drive list below and by
  ''' driveSelector.
  ''' </summary>
  Private cdDrives As List(Of Media.CdStorage)
  ''' <summary>
  ''' Per-drive rip speed limit, where 0 means "maximum" and other values are the speed factor times
  ''' 176.4 (for example, x 8 gives 1411).
  ''' </summary>
  Private ReadOnly maximumRipSpeeds As New List(Of Integer)
  ''' <summary>
  ''' Per-drive read offset, where Integer.MinValue means the offset is unknown and the offset box
  ''' is shown blank.
  ''' </summary>
  Private ReadOnly driveOffsets As New List(Of Integer)
  Private ReadOnly verifyRips As New List(Of Boolean)
  Private ReadOnly validateAgainstAccurateRips As New List(Of Boolean)
  Private ReadOnly alwaysShowAccurateRipResults As New List(Of Boolean)
  Private ReadOnly verifyC2Errors As New List(Of Boolean)

  ''' <summary>
  ''' Handlers are attached before InitialisePanelFields so that setting selected indexes there
  ''' fires them, which fills the encoding profiles and the drive controls; attaching them later
  ''' would leave those controls empty.
  ''' </summary>
  Public Sub New()
    MyBase.New
    Me.SuspendLayout()
    Me.InitializeComponent()
    Localisation.SetTranslatedValues("CD", Me.Controls)

    Me.driveSettingsHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

    Me.addToLibrary.Text = Localisation.GetTranslation("Sys.ctl.552ED68", "add to library")
    Me.addToInbox.Text = Localisation.GetTranslation("Sys.ctl.6BE16EA5", "add to inbox")

    Me.driveSettingsHeader.Font = Fonts.Bold
    Me.encoderSettingsButton.Font = Fonts.Small
    Me.findOffsetButton.Font = Fonts.Small

    AddHandler Me.encoderSettingsButton.Click, AddressOf encoderSettingsButton_Click
    Me.destination.EnableSelectorButton(AddressOf changeDestinationButton_Click)
    Me.soundUrl.EnableSelectorButton(AddressOf soundUrlSelector_Click)
    Me.fileNamingTemplate.IncludeTags = NamingTemplateFlags.FileNamingTags
    Me.albumNamingTemplate.IncludeTags = NamingTemplateFlags.FileNamingTags

    AddHandler Me.addToLibrary.CheckedChanged, AddressOf addToLibrary_CheckedChanged
    AddHandler Me.convertToFormat.SelectedIndexChanged, AddressOf convertToFormat_SelectedIndexChanged
    AddHandler Me.destination.Validating, AddressOf destination_Validating
    AddHandler Me.soundUrl.Validating, AddressOf soundUrl_Validating

    AddHandler Me.driveSelector.SelectedIndexChanged, AddressOf driveSelector_SelectedIndexChanged
    AddHandler Me.offsetCorrection.KeyPress, AddressOf offsetCorrection_KeyPress
    AddHandler Me.offsetCorrection.TextChanged, AddressOf offsetCorrection_TextChanged
    AddHandler Me.findOffsetButton.Click, AddressOf findOffsetButton_Click
    AddHandler Me.ripSpeed.SelectedIndexChanged, AddressOf ripSpeed_SelectedIndexChanged
    AddHandler Me.verifyRip.CheckedChanged, AddressOf verifyRip_CheckedChanged
    AddHandler Me.verifyRip.Click, AddressOf verifyRip_Click
    AddHandler Me.c2Supported.Click, AddressOf c2Supported_Click
    AddHandler Me.dontVerifyRip.Click, AddressOf dontVerifyRip_Click
    AddHandler Me.accurateRip.CheckedChanged, AddressOf accurateRip_CheckedChanged
    AddHandler Me.accurateRip.Click, AddressOf accurateRip_Click
    AddHandler Me.accurateRipAlwaysShow.CheckedChanged, AddressOf accurateRipAlwaysShow_CheckedChanged

    Me.InitialisePanelFields()
    Me.ResumeLayout()
  End Sub

  ''' <summary>
  ''' Copies the stored rip settings into the controls and buffers each drive's options in the
  ''' per-drive lists. A destination under the library root is shown relative to it, and Save
  ''' resolves relative text back against the same root.
  ''' </summary>
  Public Sub InitialisePanelFields()
    Me.addToLibrary.Checked = Not Settings.RipSettings.AddToInbox
    Me.addToInbox.Checked = Settings.RipSettings.AddToInbox

    Dim folder As FolderLocation = Settings.RipSettings.EffectiveTargetFolderPath
    If (folder.IsChildOf(MusicBee.Media.Library.RootFolderPath)) Then
      Me.destination.Text = folder.RelativePath(MusicBee.Media.Library.RootFolderPath).ToString
    Else
      Me.destination.Text = folder.ToString
    End If

    Me.fileNamingTemplate.Text = Settings.RipSettings.FilenameTemplate.ToString
    Me.albumNamingTemplate.Text = Settings.RipSettings.AlbumFilenameTemplate.ToString
    ' Selecting a format inside ResetConverters fires convertToFormat_SelectedIndexChanged, which
    ' sets selectedFileProfile and fills the encoding profile list.
    Me.ResetConverters()

    Me.preGapAppend.Checked = (Settings.RipSettings.TrackPreGapHandling = MusicBee.Media.PreGapHandling.Append)
    Me.preGapRemove.Checked = (Settings.RipSettings.TrackPreGapHandling = MusicBee.Media.PreGapHandling.Remove)

    Me.autoRip.Checked = Settings.RipSettings.AutoRipOnInsert
    Me.searchInternet.Checked = Settings.RipSettings.SearchInternetForArtwork
    Me.adjustVolumeCheck.Checked = Settings.RipSettings.CalcVolumeLevelingValues
    Me.soundUrl.Text = CType(Settings.RipSettings.PlaySoundUrl, String)

    Me.cdDrives = MusicBee.Media.StorageManager.GetCdDrives
    Me.driveSelector.BeginUpdate()
    Me.driveSelector.Clear()

    ' Each list gets exactly one entry per drive in cdDrives order, so a driveSelector index
    ' addresses the same drive in every list.
    For Each d As Media.CdStorage In Me.cdDrives
      Me.driveSelector.AddItem(d)
      Me.driveOffsets.Add(d.DriveReadOffset)
      Me.maximumRipSpeeds.Add(d.MaximumRipSpeed)
      Me.verifyRips.Add(d.VerifyRip)
      Me.validateAgainstAccurateRips.Add(d.ValidateAgainstAccurateRip)
      Me.alwaysShowAccurateRipResults.Add(d.AlwaysShowAccurateRipResults)
      Me.verifyC2Errors.Add(d.VerifyC2Errors)
    Next

    ' Setting the index fires driveSelector_SelectedIndexChanged, which loads the first drive's
    ' offset, speed list and check boxes.
    Me.driveSelector.SelectedIndex = 0
    Me.driveSelector.EndUpdate()
    ' With no CD drive there is no entry for the drive controls to edit, so they are disabled.
    For Each driveControl As Windows.Forms.Control In New Windows.Forms.Control() {Me.offsetCorrection, Me.findOffsetButton, Me.ripSpeed, Me.accurateRip, Me.accurateRipAlwaysShow, Me.verifySettingsPanel}
      driveControl.Enabled = (Me.cdDrives.Count > 0)
    Next
  End Sub

  ''' <summary>
  ''' Positions labels and controls relative to their neighbours' measured widths, so the layout
  ''' follows translated text lengths.
  ''' </summary>
  Public Sub AlignControls()
    Me.addToLibrary.Left = Me.saveToFolderLabel.Right + 11
    Me.addToInbox.Left = Me.addToLibrary.Right + 7

    Me.convertToFormat.Left = Me.convertToFormatLabel.Right
    Me.encodingProfileLabel.Left = Me.encodingProfile.Left - Me.encodingProfileLabel.Width

    Me.preGapPanel.Left = Me.preGapHandlingLabel.Right + 8
    Me.preGapRemove.Left = Me.preGapAppend.Right + 10

    MusicBee.Controls.Form.FitToPrompts(New Win32Control() {Me.soundUrlLabel}, New Win32Control() {Me.soundUrl})

    Me.verifyRip.Left = Me.dontVerifyRip.Right + 14
    Me.c2Supported.Left = Me.verifyRip.Right + 10

    Me.offsetLabel.Left = Me.offsetCorrection.Left - Me.offsetLabel.Width - 3
    Me.ripSpeedLabel.Left = Me.ripSpeed.Left - Me.ripSpeedLabel.Width - 3
  End Sub

  ''' <summary>
  ''' Lists every profile that can encode, plus MP3 even when MP3 encoding is not available, so the
  ''' user can pick it and be told what is missing. The stored target codec is matched only among
  ''' profiles that can encode; a Wave target selects the last item instead.
  ''' </summary>
  Public Sub ResetConverters()
    Me.convertToFormat.BeginUpdate()
    Me.convertToFormat.Clear()

    Dim listedIndex As Integer = 0
    Dim selectedIndex As Integer = 0
    For Each profile As Media.FileSupportProfile In Media.File.Profiles
      If (profile.IsEncodingSupported OrElse profile.Codec = Media.FileCodec.Mp3) Then
        Me.convertToFormat.AddItem(profile)
        ' listedIndex counts only the profiles that were added, so it is the item's position in
        ' the list, not in Media.File.Profiles.
        If (profile.IsEncodingSupported AndAlso profile.Codec = Settings.RipSettings.TargetCodec) Then selectedIndex = listedIndex
        listedIndex += 1
      End If
    Next

    If (Settings.RipSettings.TargetCodec <> Media.FileCodec.Wave) Then
      Me.convertToFormat.SelectedIndex = selectedIndex
    Else
      ' For a Wave target the last listed item is selected rather than a matched codec.
      Me.convertToFormat.SelectedIndex = Me.convertToFormat.ItemCount - 1
    End If

    Me.convertToFormat.EndUpdate()
  End Sub

  ''' <summary>
  ''' Writes every control and every buffered drive option back to Settings.RipSettings; the drive
  ''' objects themselves are updated too, not only the stored list.
  ''' </summary>
  Public Sub Save()
    Dim allOK As Boolean = True
    Settings.RipSettings.TargetCodec = Me.selectedFileProfile.Codec
    If (Me.encodingProfile.SelectedItem Is Nothing) Then
      ' With no encoding profile selected, the Archiving category is stored.
      Settings.RipSettings.TargetEncodingCategory = Media.FileEncodingCategory.Archiving
    Else
      Settings.RipSettings.TargetEncodingCategory = CType(Me.encodingProfile.SelectedItem, MusicBee.Media.EncodingProfile).Category
    End If
    Settings.RipSettings.AddToInbox = Me.addToInbox.Checked
    Dim targetRipLocation As New FolderLocation(Me.destination.Text)
    ' Relative text is resolved under the library root, matching how InitialisePanelFields shows
    ' folders under the root.
    If Not targetRipLocation.IsPathRooted Then targetRipLocation = FolderLocation.BuildPath(MusicBee.Media.Library.RootFolderPath, CType(targetRipLocation, String))
    ' The library root plus "Ripped Files" is stored as FolderLocation.Empty instead of as an
    ' explicit path.
    If (targetRipLocation <> FolderLocation.BuildPath(MusicBee.Media.Library.RootFolderPath, "Ripped Files")) Then
      Settings.RipSettings.BaseTargetFolderPath = targetRipLocation
    Else
      Settings.RipSettings.BaseTargetFolderPath = FolderLocation.Empty
    End If

    Dim namingConvention As New Media.FileNamingConvention
    ' The typed templates are parsed into FileNamingConvention objects here; the text boxes
    ' themselves are not stored.
    namingConvention.Parse(Me.fileNamingTemplate.Text, False)
    Settings.RipSettings.FilenameTemplate = namingConvention

    Dim albumNamingConvention As New Media.FileNamingConvention
    albumNamingConvention.Parse(Me.albumNamingTemplate.Text, False)
    Settings.RipSettings.AlbumFilenameTemplate = albumNamingConvention

    ' allOK is never changed from True, so Remove is chosen exactly when preGapRemove is checked,
    ' and Append otherwise.
    If (Me.preGapRemove.Checked = allOK) Then
      Settings.RipSettings.TrackPreGapHandling = MusicBee.Media.PreGapHandling.Remove
    Else
      Settings.RipSettings.TrackPreGapHandling = MusicBee.Media.PreGapHandling.Append
    End If

    Settings.RipSettings.AutoRipOnInsert = Me.autoRip.Checked
    Settings.RipSettings.SearchInternetForArtwork = Me.searchInternet.Checked
    Settings.RipSettings.CalcVolumeLevelingValues = Me.adjustVolumeCheck.Checked
    Settings.RipSettings.PlaySoundUrl = New Url(Me.soundUrl.Text)

    ' A new drive list replaces the old one; each entry records the drive's index d with its
    ' buffered options, while jitter correction is copied from the drive unchanged because this
    ' panel never edits it.
    Settings.RipSettings.Drives = New List(Of MusicBee.Media.CdStorageDriveSettings)
    For d As Integer = 0 To Me.cdDrives.Count - 1
      Dim drive As Media.CdStorage = Me.cdDrives(d)
      drive.DriveReadOffset = Me.driveOffsets(d)
      drive.MaximumRipSpeed = Me.maximumRipSpeeds(d)
      drive.VerifyRip = Me.verifyRips(d)
      drive.ValidateAgainstAccurateRip = Me.validateAgainstAccurateRips(d)
      drive.AlwaysShowAccurateRipResults = Me.alwaysShowAccurateRipResults(d)
      drive.VerifyC2Errors = Me.verifyC2Errors(d)
      Settings.RipSettings.Drives.Add(New Media.CdStorageDriveSettings(d, drive.DriveReadOffset, drive.MaximumRipSpeed, drive.ApplyJitterCorrection, drive.VerifyRip, drive.ValidateAgainstAccurateRip, drive.AlwaysShowAccurateRipResults, drive.VerifyC2Errors))
    Next
  End Sub

  ''' <summary>
  ''' Destination and naming templates are disabled only when the library is kept organised and
  ''' ripped files go to the library; otherwise they stay editable.
  ''' </summary>
  Private Sub addToLibrary_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
    Dim enableChilds As Boolean = Not Media.Library.KeepOrganised OrElse Not Me.addToLibrary.Checked
    Me.destination.Enabled = enableChilds
    Me.fileNamingTemplate.Enabled = enableChilds
    Me.albumNamingTemplate.Enabled = enableChilds
  End Sub

  Private Sub encoderSettingsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    RaiseEvent EncoderSettingsRequested(Me, e)
    Me.ResetConverters()
  End Sub

  ''' <summary>
  ''' Rebuilds the encoding profiles for the chosen format and reselects the stored category. If the
  ''' category is not offered, the last profile is chosen; for example, with three profiles and no
  ''' match, index 2 is selected.
  ''' </summary>
  Private Sub convertToFormat_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
    Me.selectedFileProfile = CType(Me.convertToFormat.SelectedItem, MusicBee.Media.FileSupportProfile)
    ' MP3 is listed even without encoding support; picking it shows the notice and jumps back to
    ' the first item, which fires this handler again for that item.
    If (Not Me.selectedFileProfile.IsEncodingSupported AndAlso Me.selectedFileProfile.Codec = Media.FileCodec.Mp3) Then
      ConfirmationDialog.ShowInformation(Localisation.GetTranslation("CD.msg.MerLwcbdwM", "MP3 encoding requires LAME.EXE which cannot be distributed with MusicBee due to license restrictions. However you can download LAME for personal use - see http://www.audio-help.example/help.html"))
      Me.convertToFormat.SelectedIndex = 0
      Exit Sub
    End If
    Dim newIndex As Integer = -1
    Me.encodingProfile.BeginUpdate()
    Me.encodingProfile.Clear()
    For x As Integer = 0 To Me.selectedFileProfile.EncodingProfiles.Count - 1
      Dim profile As MusicBee.Media.EncodingProfile = Me.selectedFileProfile.EncodingProfiles(x)
      Me.encodingProfile.AddItem(profile)
      If (profile.Category = Settings.RipSettings.TargetEncodingCategory) Then newIndex = x
    Next
    If (newIndex = -1) Then
      Me.encodingProfile.SelectedIndex = Me.selectedFileProfile.EncodingProfiles.Count - 1
    Else
      Me.encodingProfile.SelectedIndex = newIndex
    End If
    Me.encodingProfile.EndUpdate()
  End Sub

  ''' <summary>
  ''' Shows an error beside the destination but never sets e.Cancel, so focus can still leave the
  ''' box with an invalid folder.
  ''' </summary>
  Private Sub destination_Validating(ByVal sender As Object, ByVal e As CancelEventArgs)
    Dim targetRipLocation As New FolderLocation(Me.destination.Text)
    If Not targetRipLocation.IsPathRooted Then targetRipLocation = FolderLocation.BuildPath(MusicBee.Media.Library.RootFolderPath, CType(targetRipLocation, String))
    If Media.StorageManager.FolderExists(targetRipLocation) Then
      ' An existing folder is rejected only when the library is kept organised and the folder lies
      ' inside the organised music folders.
      If (Media.Library.KeepOrganised AndAlso Media.Library.IsInOrganisedFolder(targetRipLocation, Media.MediaCategory.Music)) Then
        Me.errorProvider.SetError(Me.destination, Localisation.GetTranslation("CD.msg.Tdfcbafiyl", "The destination folder cannot be a folder in your library"))
      Else
        Me.errorProvider.SetError(Me.destination, "")
      End If
    Else
      Me.errorProvider.SetError(Me.destination, String.Format(Localisation.GetTranslation("CD.msg.Fdne", "Folder '{0}' does not exist"), Me.destination.Text))
    End If
  End Sub

  Private Sub changeDestinationButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    Using fb As New FolderBrowser
      Dim targetRipLocation As New FolderLocation(Me.destination.Text)
      If Not targetRipLocation.IsPathRooted Then targetRipLocation = FolderLocation.BuildPath(MusicBee.Media.Library.RootFolderPath, CType(targetRipLocation, String))
      fb.SelectedPath = targetRipLocation
      fb.Description = Localisation.GetTranslation("CD.msg.Stdftwctrf", "Select the destination folder that will contain the ripped files:")

      ' Reopens the folder browser until the user cancels or picks a folder outside the organised
      ' library, so a rejected choice does not close the dialog.
      Do While (fb.ShowDialog(Me) <> Windows.Forms.DialogResult.Cancel)
        If Media.Library.KeepOrganised AndAlso Media.Library.IsInOrganisedFolder(fb.SelectedPath, Media.MediaCategory.Music) Then
          ConfirmationDialog.ShowError(Localisation.GetTranslation("CD.msg.Tdfcbafiyl", "The destination folder cannot be a folder in your library"))
        Else
          Me.destination.Text = fb.SelectedPath
          Exit Do
        End If
      Loop
    End Using
  End Sub

  ''' <summary>
  ''' Starts browsing in a "Media" folder beside the system folder when it exists, otherwise in the
  ''' system folder. A chosen file is accepted only when Media.Player.PlaySound returns True for it.
  ''' </summary>
  Private Sub soundUrlSelector_Click(ByVal sender As Object, ByVal e As EventArgs)
    Using dialog As New OpenFileDialog
      Dim initialDirectory As FolderLocation = New FolderLocation(Environment.SpecialFolder.System)
      Dim mediaFolder As FolderLocation = FolderLocation.BuildPath(initialDirectory.ParentPath, "Media")
      dialog.InitialDirectory = If(Media.StorageManager.FolderExists(mediaFolder), CType(mediaFolder, String), CType(initialDirectory, String))
      dialog.Filter = "Sound Files (*.wav)|*.wav"
      dialog.DefaultExt = ".wav"
      dialog.FilterIndex = 0
      If (dialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK) AndAlso Media.Player.PlaySound(dialog.FileName) Then
        Me.soundUrl.Text = dialog.FileName
        Me.errorProvider.SetError(Me.soundUrlLabel, "")
      End If
    End Using
  End Sub

  ''' <summary>
  ''' Trims the typed text and writes back the normalised Url text. An empty value clears the error,
  ''' and a non-empty value must be rooted and must exist.
  ''' </summary>
  Private Sub soundUrl_Validating(ByVal sender As Object, ByVal e As CancelEventArgs)
    Dim soundUrlVal As Url = New Url(Me.soundUrl.Text.Trim)
    If (Me.soundUrl.Text <> soundUrlVal) Then Me.soundUrl.Text = soundUrlVal
    If soundUrlVal.IsEmpty Then
      Me.errorProvider.SetError(Me.soundUrlLabel, "")
    ElseIf Not soundUrlVal.IsUrlRooted Then
      Me.errorProvider.SetError(Me.soundUrlLabel, Localisation.GetTranslation("CD.msg.TfpntbreC", "The file path needs to be rooted eg. C:\WINDOWS\Media\notify.wav"))
    ElseIf Media.StorageManager.FileExists(soundUrlVal) Then
      Me.errorProvider.SetError(Me.soundUrlLabel, "")
    Else
      Me.errorProvider.SetError(Me.soundUrlLabel, Localisation.GetTranslation("CD.msg.Fdne.2", "File does not exist."))
    End If
  End Sub

  ''' <summary>
  ''' Loads the selected drive's buffered options into the shared controls. Setting the check boxes
  ''' fires their CheckedChanged handlers, which write the same values back to this drive's entries.
  ''' </summary>
  Private Sub driveSelector_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
    Dim driveIndex As Integer = Me.driveSelector.SelectedIndex
    Dim drive As Media.CdStorage = CType(Me.driveSelector.SelectedItem, Media.CdStorage)
    If (Me.driveOffsets.Item(driveIndex) = Integer.MinValue) Then
      Me.offsetCorrection.Text = ""
    ElseIf (Me.driveOffsets.Item(driveIndex) <= 0) Then
      Me.offsetCorrection.Text = Me.driveOffsets.Item(driveIndex).ToString
    Else
      Me.offsetCorrection.Text = "+" & Me.driveOffsets.Item(driveIndex).ToString
    End If
    Dim ripSpeedIndex As Integer = 0
    Me.ripSpeed.BeginUpdate()
    Me.ripSpeed.Clear()
    Me.ripSpeed.AddItem(Localisation.GetTranslation("CD.msg.maximum", "maximum"))
    ' Only speeds below the drive's reported maximum are offered. With a MaximumDriveSpeed of
    ' 4000, rates 176, 705, 1411, 2646 and 3528 are listed, and x 24 (4234) stops the loop.
    Dim possibleRipSpeeds As Integer() = {1, 4, 8, 15, 20, 24, 32, 40, 48}
    Dim x As Integer = 0
    While (x < possibleRipSpeeds.Length)
      Dim ripSpeedFactor As Integer = possibleRipSpeeds(x)
      Dim ripRate As Integer = CInt(ripSpeedFactor * 176.4)
      If (ripRate >= (drive.MaximumDriveSpeed - 1)) Then Exit While
      ' ItemCount before AddItem is the index the new item will get. The last listed speed whose
      ' rate is within the stored limit wins; for example, a limit of 1411 selects "x 8" at index
      ' 3, and a limit of 0 matches nothing, leaving "maximum" at index 0.
      If (ripRate <= Me.maximumRipSpeeds.Item(driveIndex)) Then ripSpeedIndex = Me.ripSpeed.ItemCount
      Me.ripSpeed.AddItem("x " & ripSpeedFactor)
      x += 1
    End While
    Me.ripSpeed.SelectedIndex = ripSpeedIndex
    Me.ripSpeed.EndUpdate()

    Me.verifyRip.Checked = Me.verifyRips.Item(driveIndex)
    Me.dontVerifyRip.Checked = Not Me.verifyRips.Item(driveIndex)
    Me.accurateRip.Checked = Me.validateAgainstAccurateRips.Item(driveIndex)
    Me.accurateRipAlwaysShow.Checked = Me.alwaysShowAccurateRipResults.Item(driveIndex)
    Me.c2Supported.Checked = Me.verifyC2Errors.Item(driveIndex)
  End Sub

  ''' <summary>
  ''' Allows only digits, control keys and sign characters; other text, such as a paste, is still
  ''' handled by the parse in offsetCorrection_TextChanged.
  ''' </summary>
  Private Sub offsetCorrection_KeyPress(ByVal sender As Object, ByVal e As Windows.Forms.KeyPressEventArgs)
    If Not (Char.IsDigit(e.KeyChar) OrElse Char.IsControl(e.KeyChar) OrElse (e.KeyChar = "-"c) OrElse (e.KeyChar = "+"c)) Then e.Handled = True
  End Sub

  Private Sub offsetCorrection_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
    ' Only user edits are parsed, so text written by driveSelector_SelectedIndexChanged or the
    ' lookup does not write back to the list.
    If (e.Source = TextChangeSource.User) Then
      Dim driveIndex As Integer = Me.driveSelector.SelectedIndex
      ' VB copies the parsed value back into the list entry through the ByRef argument. "+6"
      ' parses to 6, while an empty or unparsable text stores Integer.MinValue, which shows as a
      ' blank box on reload.
      If Not Integer.TryParse(Me.offsetCorrection.Text, Me.driveOffsets.Item(driveIndex)) Then Me.driveOffsets.Item(driveIndex) = Integer.MinValue
    End If
  End Sub

  ''' <summary>
  ''' Looks up the drive's offset from its name and model; Integer.MinValue from the lookup means no
  ''' entry was found. Any exception is dropped, and the Finally block restores the cursor in every
  ''' case.
  ''' </summary>
  Private Sub findOffsetButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    Me.Cursor = Cursors.WaitCursor
    Try
      Dim drive As Media.CdStorage = CType(Me.driveSelector.SelectedItem, Media.CdStorage)
      Dim offset As Integer = Media.AccurateRipHelper.GetDriveOffset(drive.DeviceNameAndModel)
      If (offset = Integer.MinValue) Then
        ConfirmationDialog.ShowInformation(Localisation.GetTranslation("CD.msg.Utftofycd-", "Unable to find the offset for your cd drive - please enter manually."))
      Else
        Dim driveIndex As Integer = Me.driveSelector.SelectedIndex
        ' The list is updated directly because setting the text below is not a user change, so
        ' offsetCorrection_TextChanged ignores it.
        Me.driveOffsets.Item(driveIndex) = offset
        If (offset <= 0) Then
          Me.offsetCorrection.Text = offset.ToString
        Else
          Me.offsetCorrection.Text = "+" & offset.ToString
        End If
      End If
    Catch ex As Exception
    Finally
      Me.Cursor = Cursors.Default
    End Try
  End Sub

  Private Sub ripSpeed_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
    Dim driveIndex As Integer = Me.driveSelector.SelectedIndex
    ' Index 0 is "maximum" and stores 0. Other items read as "x N", so Substring(2) yields N; for
    ' example, "x 15" stores CInt(15 * 176.4) = 2646, the same rate
    ' driveSelector_SelectedIndexChanged uses to reselect it.
    If (Me.ripSpeed.SelectedIndex <= 0) Then
      Me.maximumRipSpeeds.Item(driveIndex) = 0
    Else
      Dim ripSpeedFactor As Integer
      Integer.TryParse(Me.ripSpeed.Text.Substring(2), ripSpeedFactor)
      Me.maximumRipSpeeds.Item(driveIndex) = CInt(ripSpeedFactor * 176.4)
    End If
  End Sub

  Private Sub verifyRip_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
    ' C2 error checking can only be switched on while verification is selected.
    Me.c2Supported.Enabled = Me.verifyRip.Checked
  End Sub

  ''' <summary>
  ''' Records verification for the current drive, then warns when the drive lacks accurate-stream
  ''' support; the option is kept even after the warning.
  ''' </summary>
  Private Sub verifyRip_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim driveIndex As Integer = Me.driveSelector.SelectedIndex
    Me.verifyRips.Item(driveIndex) = True
    If (Me.verifyRip.Checked AndAlso Not Me.cdDrives.Item(driveIndex).IsAccurateStream) Then
      ConfirmationDialog.ShowInformation(String.Format(Localisation.GetTranslation("CD.msg.WCddnsti", "WARNING: CD drive '{0}:' does not support the 'stream is accurate' feature, which is needed to reliably verify the rip. It is recommended not to tick this option."), Me.cdDrives.Item(driveIndex).DriveIdentifier))
    End If
  End Sub

  Private Sub c2Supported_Click(ByVal sender As Object, ByVal e As EventArgs)
    Me.verifyC2Errors.Item(Me.driveSelector.SelectedIndex) = Me.c2Supported.Checked
    If Me.c2Supported.Checked Then ConfirmationDialog.ShowInformation(Localisation.GetTranslation("CD.msg.Cewbcarut1", "C2 errors will be checked and re-read up to 16 times for 8 successive matches. However, not all drives return C2 errors, and not all C2 errors actually mean there is a problem with the rip so only use this option for ultra-secure ripping"))
  End Sub

  ''' <summary>
  ''' Together with verifyRip_Click, this keeps the drive's verify flag in step with whichever of
  ''' the two options was clicked.
  ''' </summary>
  Private Sub dontVerifyRip_Click(ByVal sender As Object, ByVal e As EventArgs)
    Me.verifyRips.Item(Me.driveSelector.SelectedIndex) = False
  End Sub

  ''' <summary>
  ''' The always-show option is usable only while AccurateRip validation is on.
  ''' </summary>
  Private Sub accurateRip_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
    Me.validateAgainstAccurateRips.Item(Me.driveSelector.SelectedIndex) = Me.accurateRip.Checked
    Me.accurateRipAlwaysShow.Enabled = Me.accurateRip.Checked
  End Sub

  ''' <summary>
  ''' AccurateRip needs a known offset, so an empty offset box undoes the tick; setting Checked to
  ''' False goes through accurateRip_CheckedChanged, which records False for the drive.
  ''' </summary>
  Private Sub accurateRip_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim driveIndex As Integer = Me.driveSelector.SelectedIndex
    If (Me.accurateRip.Checked AndAlso (Me.offsetCorrection.Text.Length = 0)) Then
      Me.accurateRip.Checked = False
      ConfirmationDialog.ShowInformation(Localisation.GetTranslation("CD.msg.AvrtrofyCd", "AccurateRip validation requires the read offset for your CD drive - click the 'Lookup' button or enter the value first."))
    End If
  End Sub

  Private Sub accurateRipAlwaysShow_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
    Me.alwaysShowAccurateRipResults.Item(Me.driveSelector.SelectedIndex) = Me.accurateRipAlwaysShow.Checked
  End Sub

End Class
