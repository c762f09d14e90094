' Runs the panel of a file conversion dialog: the user ticks tracks, picks an output format,
' encoding profile, destination and options, and the ticked tracks are encoded on background task
' threads. Load fills the controls from the saved conversion settings and decides which rows can
' be converted. CompleteInitialisation then selects the remembered format; when that changes the
' selection, the format handler rebuilds the encoding profile list and rechecks the rows. The
' action button saves the settings, builds one TrackEncodeInformation per ticked row and queues
' ExecuteEncodeAndGain for each with folder monitoring suspended. OnFileConversionCompleted
' deletes replaced originals, restores monitoring and either closes the panel or returns it to an
' idle state.
Imports System.Threading
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings

Partial Friend Class FileConverterPanel
    Inherits MusicBee.Controls.DesignerPanel

    ''' <summary>
    ''' What a worker does when the target file already exists: rewrite only the tags of the
    ''' existing target, leave it alone, or encode over it.
    ''' </summary>
    Private Enum FileExistsAction
        SynchroniseTags
        Skip
        Overwrite
    End Enum

    ''' <summary>
    ''' Why a row cannot be converted. Rows holding one of these in disabledIndices always read as
    ''' unchecked, and the status column shows the matching message.
    ''' </summary>
    Private Enum Status As Byte
        None
        NotSupported
        NotLocated
        NotOnComputer
        Device
    End Enum

#Region "Variables"
    ''' <summary>
    ''' True from the moment a conversion is queued until it finishes or is aborted.
    ''' closeButton_Click and Abort use it to report the taskbar activity as ended.
    ''' </summary>
    Public IsActive As Boolean
    Private ReadOnly parentDialog As FileConverterDialog
    Private selectedFileProfile As FileSupportProfile
    ''' <summary>
    ''' The rows of the list are the items of this list, by index. filesChecked and fileMessage are
    ''' parallel arrays sized to it in Load.
    ''' </summary>
    Private files As IList(Of MediaFile)
    ''' <summary>
    ''' The user's tick state per row. Rows listed in disabledIndices are shown unchecked whatever
    ''' this holds.
    ''' </summary>
    Private filesChecked As Boolean()
    ''' <summary>
    ''' Per-row progress or error text written by workers through ShowMessage. SetFileCheckedStatus
    ''' resets every entry to Nothing.
    ''' </summary>
    Private fileMessage As String()
    ''' <summary>
    ''' Row index mapped to the reason the row is disabled. It is rebuilt from scratch on every call
    ''' to SetFileCheckedStatus.
    ''' </summary>
    Private disabledIndices As New Dictionary(Of Integer, Status)
    ''' <summary>
    ''' The running task thread, or Nothing when idle.
    ''' </summary>
    Private task As TaskManager.TaskThread = Nothing
    ''' <summary>
    ''' Captured when the panel is built so ResumeFolderMonitoring can put the monitor target back
    ''' after a run has set it to None.
    ''' </summary>
    Private newFileTarget As FileMonitorTarget = Library.Settings.FolderMonitor.NewFileTarget
    Private tracksToConvertTotal As Integer
    ''' <summary>
    ''' Incremented with Interlocked from the worker threads. It drives the taskbar percentage
    ''' against tracksToConvertTotal.
    ''' </summary>
    Private tracksToConvertCount As Integer
    ''' <summary>
    ''' An index into the items of convertToFormat, not into File.Profiles, because only some
    ''' profiles are added to the combo.
    ''' </summary>
    Private selectedProfileIndex As Integer
    ''' <summary>
    ''' Counts sources found missing during a run; it is reset each time the action button starts
    ''' one.
    ''' </summary>
    Private missingFileCount As Integer = 0

    Private ReadOnly selectColumn As New MusicBee.Controls.ListView.ColumnHeader
    Private ReadOnly nameColumn As New MusicBee.Controls.ListView.ColumnHeader
    Private ReadOnly messageColumn As New MusicBee.Controls.ListView.ColumnHeader

    ''' <summary>
    ''' Sources to delete once the run ends, keyed by URL without regard to case. Several virtual
    ''' tracks that share one source file collapse to one entry. Access is guarded by SyncLock
    ''' deleteFiles.
    ''' </summary>
    Private ReadOnly deleteFiles As New Dictionary(Of Url, MediaFile)(UrlComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Sources for which any task failed. Example: tracks 1 and 3 of one cue source succeed and
    ''' track 2 fails. Track 1 adds the URL to deleteFiles, track 2 removes it and records it here,
    ''' and track 3 is then blocked from re-adding it, so the source survives.
    ''' </summary>
    Private ReadOnly failedFiles As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Serialises the library update part of ExecuteEncodeAndGain across worker threads, while the
    ''' encoding itself runs in parallel.
    ''' </summary>
    Private ReadOnly resourceLock As New Object
#End Region

    ''' <summary>
    ''' Builds the three columns and lays out the option panels. It then wires the handlers; the
    ''' retrieve handlers make fileList a virtual list that pulls text and tick state from the
    ''' arrays above.
    ''' </summary>
    Public Sub New(parent As FileConverterDialog)
        Me.parentDialog = parent

        Me.SuspendLayout()
        InitializeComponent()

        ' The checkbox column is pinned at 21 px by equal width, minimum and maximum.
        selectColumn.Text = ""
        selectColumn.Width = 21
        selectColumn.MaximumWidth = 21
        selectColumn.MinimumWidth = 21

        nameColumn.Tag = "nameColumn"
        nameColumn.Text = "name"
        nameColumn.Width = 327

        messageColumn.Tag = "messageColumn"
        messageColumn.Text = "status"
        messageColumn.Width = 130

        ' The column order fixes the colIndex values used by fileList_GetSubItemText: 0 is the
        ' checkbox, 1 the name, 2 the status.
        fileList.Columns = {selectColumn, nameColumn, messageColumn}
        fileList.SetRetrieveHandlers(AddressOf fileList_GetSubItemText, AddressOf fileList_GetItemChecked, AddressOf fileList_SetItemChecked)
        fileNamingTemplate.IncludeTags = NamingTemplateFlags.FileNamingTags

        Localisation.SetTranslatedValues("Cvt", Me.Controls)
        ScaleToFont()

        'Screen flickers if done via the designer
        Dim panelWidth As Integer = permanentAdjustVolumeCheck.Width + Display.DpiScaledPx(20)
        If permanentAdjustIndividual.Width + Display.DpiScaledPx(20) > panelWidth Then panelWidth = permanentAdjustIndividual.Width + Display.DpiScaledPx(20)
        If permanentAdjustAlbum.Width + Display.DpiScaledPx(20) > panelWidth Then panelWidth = permanentAdjustAlbum.Width + Display.DpiScaledPx(20)
        permanentAdjustPanel.Left = fileList.Right - panelWidth
        ' The ratings panel fits its label and both radio buttons with 10 scaled px spare, and the
        ' artwork panel sits 40 scaled px to its right.
        ratingsPanel.Width = MusicBee.Controls.Form.GetWidth(ratingsLabel, ratingsReset, ratingsCopy) + Display.DpiScaledPx(10)
        artworkSettingsPanel.Left = ratingsPanel.Right + Display.DpiScaledPx(40)
        deletedWarning.Left = deleteOriginalCheck.Right - 2

        Me.ResumeLayout()

        'Register events
        parent.CancelButton = closeButton
        ' Makes the dialog's cancel and default buttons this panel's close and action buttons.
        parent.AcceptButton = actionButton

        AddHandler fileList.ItemCheck, AddressOf fileList_ItemCheck
        AddHandler convertToFormat.SelectedIndexChanged, AddressOf convertToFormat_SelectedIndexChanged
        AddHandler permanentAdjustVolumeCheck.CheckedChanged, AddressOf permanentAdjustVolumeCheck_CheckedChanged
        AddHandler destination.Validating, AddressOf destination_Validating
        ' The destination box's selector button opens the folder browser in
        ' changeDestinationButton_Click.
        destination.EnableSelectorButton(AddressOf changeDestinationButton_Click)
        AddHandler useFileNaming.CheckedChanged, AddressOf useFileNaming_CheckedChanged
        AddHandler outputToNewFolder.CheckedChanged, AddressOf outputToNewFolder_CheckedChanged
        AddHandler deleteOriginalCheck.CheckedChanged, AddressOf deleteOriginalCheck_CheckedChanged
        AddHandler closeButton.Click, AddressOf closeButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
    End Sub

    ''' <summary>
    ''' Aborts a running task through its dialog and drops the reference. If a run was active, it
    ''' clears IsActive and reports the taskbar activity as ended without success.
    ''' </summary>
    Private Sub Abort()
        If task IsNot Nothing Then
            task.AbortWithDialog()
            task = Nothing
        End If

        If IsActive Then
            IsActive = False
            TaskBar.SetActivityCompleted(False, False)
        End If
    End Sub

    ''' <summary>
    ''' The saved target is put back only while the target is still None, so a target set elsewhere
    ''' during the run is kept. It then resumes the monitor suspended in actionButton_Click.
    ''' </summary>
    Private Sub ResumeFolderMonitoring()
        If Library.Settings.FolderMonitor.NewFileTarget = FileMonitorTarget.None Then Library.Settings.FolderMonitor.NewFileTarget = newFileTarget
        FolderManager.Monitoring.ResumeMonitor()
    End Sub

    ''' <summary>
    ''' Called after Load; selectedProfileIndex is only meaningful once Load has filled the format
    ''' combo.
    ''' </summary>
    Public Sub CompleteInitialisation()
        convertToFormat.SelectedIndex = selectedProfileIndex
    End Sub

    ''' <summary>
    ''' Takes the files to convert and sizes the parallel arrays to match. It loads every option
    ''' from FileConversionSettings and ends by computing which rows can be converted.
    ''' </summary>
    Public Sub Load(files As List(Of MediaFile))
        Me.files = files
        ReDim filesChecked(files.Count - 1)
        ReDim fileMessage(files.Count - 1)

        'Add items
        fileList.AddItems(files.Count)
        errorProvider.SetIconAlignment(destination, ErrorIconAlignment.MiddleLeft)

        'Output To
        If Not FileConversionSettings.OutputToFolder.IsEmpty Then
            destination.Text = FileConversionSettings.OutputToFolder
        Else
            destination.Text = FolderLocation.BuildPath(Library.RootFolderPath, "Converted Files")
        End If

        deleteOriginalCheck.Checked = FileConversionSettings.ReplaceOriginal
        ' ReplaceOriginal overrides both output choices. Example: with ReplaceOriginal and
        ' OutputToOrigFolder both saved as True, neither output radio button is checked.
        outputToOrigFolder.Checked = FileConversionSettings.OutputToOrigFolder AndAlso Not FileConversionSettings.ReplaceOriginal
        outputToNewFolder.Checked = Not FileConversionSettings.OutputToOrigFolder AndAlso Not FileConversionSettings.ReplaceOriginal
        autoMinimise.Checked = GuiSettings.AutoMinimiseDialogWindow
        ' The caret is put at the end so the tail of a long path stays visible.
        destination.SelectionStart = destination.Text.Length

        'File Namming
        useFileNaming.Checked = FileConversionSettings.OrganisedFilename AndAlso Not FileConversionSettings.ReplaceOriginal
        fileNamingTemplate.Text = FileConversionSettings.OrganisedFileNaming.ToString
        inboxCheck.Checked = FileConversionSettings.AddToInbox AndAlso Not FileConversionSettings.ReplaceOriginal

        'Ratings
        If FileConversionSettings.PreservePlayCounters Then
            ratingsCopy.Checked = True
        Else
            ratingsReset.Checked = True
        End If

        'Artwork
        If Not FileConversionSettings.AlwaysEmbedArtwork Then
            artworkPreserve.Checked = True
        Else
            artworkAlwaysEmbded.Checked = True
        End If

        'File Codec
        convertToFormat.BeginUpdate()
        ' Only profiles with encoding enabled are listed, plus MP3 always, so that choosing MP3
        ' can explain its missing encoder. Example: profiles [A enabled, B disabled, C enabled and
        ' saved as the target] give the combo [A, C] and selectedProfileIndex 1.
        selectedFileProfile = File.Profiles(0)
        selectedProfileIndex = 0
        For i As Integer = 0 To File.Profiles.Count - 1
            Dim profile As FileSupportProfile = File.Profiles(i)
            If profile.IsEncodingEnabled OrElse profile.Codec = FileCodec.Mp3 Then
                convertToFormat.AddItem(profile)
                If profile.Codec = FileConversionSettings.TargetCodec Then
                    selectedFileProfile = profile
                    selectedProfileIndex = convertToFormat.ItemCount - 1
                End If
            End If
        Next
        convertToFormat.EndUpdate()

        'Sample Rate
        resample44K.Checked = FileConversionSettings.TargetSampleRate <> 0
        For Each mf As MediaFile In files
            If mf.SampleRate > 44100 Then
                resample44K.Visible = True
                Exit For
            End If
        Next

        'Permenant Volume Adjust
        permanentAdjustVolumeCheck.Checked = FileConversionSettings.LevelVolume
        If FileConversionSettings.LevelVolumeType = GainType.Track Then
            permanentAdjustIndividual.Checked = True
        Else
            permanentAdjustAlbum.Checked = True
        End If

        'Do not overwrite
        dontOverwriteCheck.Checked = FileConversionSettings.AllowTagOnlySynch

        'Set the selected status
        SetFileCheckedStatus()
        parentDialog.ActiveControl = convertToFormat
    End Sub

    ''' <summary>
    ''' Recomputes every row: it clears messages and ticks each convertible row again, so earlier
    ''' manual unticking is lost. Tests run in order and the first match wins: missing file, web
    ''' URL, storage that is not a mass storage device, then a selected profile that cannot encode.
    ''' </summary>
    Private Sub SetFileCheckedStatus()
        disabledIndices.Clear()

        For i As Integer = 0 To files.Count - 1
            Dim mfile As MediaFile = files(i)
            fileMessage(i) = Nothing

            If mfile.IsMissing Then
                filesChecked(i) = False
                disabledIndices.Add(i, Status.NotLocated)
            ElseIf mfile.Url.Scheme = UrlScheme.Web Then
                filesChecked(i) = False
                disabledIndices.Add(i, Status.NotOnComputer)
            ElseIf Not mfile.Storage.IsMassStorageDevice Then
                filesChecked(i) = False
                disabledIndices.Add(i, Status.Device)
            ElseIf Not selectedFileProfile.IsEncodingSupported Then
                filesChecked(i) = False
                disabledIndices.Add(i, Status.NotSupported)
            Else
                filesChecked(i) = True
            End If
        Next
    End Sub

#Region "Layout"
    ''' <summary>
    ''' Grows or shrinks the list by the change in panel height and shifts every control at or below
    ''' the format label by the same amount. Example: the panel grows by 40 px, so the list gets 40
    ''' px taller and those controls move 40 px down. Nothing moves while lastSize has no height.
    ''' </summary>
    Protected Overrides Sub OnLayoutSizeChanged()
        'Autosize Layout
        If lastSize.Height > 0 Then
            'Move all control below the fileList
            Dim heightDiff As Integer = Me.Height - lastSize.Height
            fileList.Size = New Size(Me.Width - 22, fileList.Height + heightDiff)

            Dim thresholdTop As Integer = convertToFormatLabel.Top
            For Each childControl As System.Windows.Forms.Control In Me.Controls
                If childControl.Top >= thresholdTop Then childControl.Top += heightDiff
            Next

            seperatorLine.Width = Me.Width - 14
            ' The close button is right-aligned to the list, and the action button sits 10 px to
            ' its left.
            closeButton.Left = fileList.Right - actionButton.Width
            actionButton.Left = closeButton.Left - actionButton.Width - 10
        End If
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' Column 1 shows the disc and track tag followed by ". " and the artist and title, with the
    ''' prefix dropped when the tag is empty. Column 2 shows the disabled reason first, else any
    ''' worker message. Other columns are blank.
    ''' </summary>
    Private Function fileList_GetSubItemText(ByVal itemIndex As Integer, ByVal colIndex As Integer) As String
        Dim mfile As MediaFile = files(itemIndex)
        Select Case colIndex
            Case 1
                Return String.Concat(If(mfile(TagCode.DiscAndTrackNo).Length = 0, "", String.Concat(mfile(TagCode.DiscAndTrackNo), ". ")), mfile(TagCode.ArtistAndTitle))
            Case 2
                Dim disabledStatus As Status
                If disabledIndices.TryGetValue(itemIndex, disabledStatus) Then
                    Select Case disabledStatus
                        Case Status.NotSupported
                            ' The extension is shown without its leading dot and in upper case, so
                            ' ".flac" becomes "n/a for FLAC".
                            Return String.Concat("n/a for ", selectedFileProfile.DefaultFileExtension.Substring(1).ToUpper)
                        Case Status.NotLocated
                            Return Localisation.GetTranslation("Vol.msg.nolo", "not located")
                        Case Status.NotOnComputer
                            Return Localisation.GetTranslation("Vol.msg.noonco", "not on computer")
                        Case Status.Device
                            Return Localisation.GetTranslation("Vol.msg.denosu", "device not supported")
                    End Select
                ElseIf fileMessage(itemIndex) IsNot Nothing Then
                    Return fileMessage(itemIndex)
                End If
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Disabled rows always report unchecked, so they are never drawn as ticked and cannot hold a
    ''' stale tick on screen.
    ''' </summary>
    Private Function fileList_GetItemChecked(ByVal itemIndex As Integer) As Boolean
        Dim disabledStatus As Status
        If disabledIndices.TryGetValue(itemIndex, disabledStatus) Then
            Return False
        Else
            Return filesChecked(itemIndex)
        End If
    End Function

    Private Sub fileList_SetItemChecked(ByVal itemIndex As Integer, ByVal checked As Boolean)
        filesChecked(itemIndex) = checked
    End Sub

    ''' <summary>
    ''' A disabled row is forced back to unchecked. For other rows CBool maps Unchecked to False and
    ''' both Checked and Indeterminate to True.
    ''' </summary>
    Private Sub fileList_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If disabledIndices.ContainsKey(e.Index) Then
            e.NewValue = CheckState.Unchecked
        Else
            filesChecked(e.Index) = CBool(e.NewValue)
        End If
    End Sub

    ''' <summary>
    ''' Replacing originals puts the new file beside the source under the source's base name, so
    ''' inbox import and template naming are switched off and locked. Unticking re-enables them but
    ''' does not restore their previous ticks.
    ''' </summary>
    Private Sub deleteOriginalCheck_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If deleteOriginalCheck.Checked Then
            deletedWarning.ForeColor = Settings.CurrentTheme.Colors.InputPanel.Modified.ForeColor
            deletedWarning.Font = Fonts.Bold
            inboxCheck.Checked = False
            inboxCheck.Enabled = False
            useFileNaming.Checked = False
            useFileNaming.Enabled = False
        Else
            deletedWarning.ForeColor = Settings.CurrentTheme.Colors.InputPanel.Default.ForeColor
            deletedWarning.Font = Fonts.Default
            inboxCheck.Enabled = True
            useFileNaming.Enabled = True
        End If
        deletedWarning.Invalidate()
    End Sub

    ''' <summary>
    ''' The destination is only used for the new-folder option. Leaving that option clears any
    ''' folder error and re-enables the action button; choosing it validates the path again.
    ''' </summary>
    Private Sub outputToNewFolder_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not outputToNewFolder.Checked Then
            errorProvider.SetError(destination, "")
            actionButton.Enabled = True
        Else
            ValidateDestinationPath()
        End If

        destination.Enabled = outputToNewFolder.Checked
        destination.Selector.Enabled = outputToNewFolder.Checked
    End Sub

    ''' <summary>
    ''' Rebuilds everything that depends on the chosen format. For MP3 without an enabled encoder it
    ''' only informs the user and disables the action button. That early exit leaves the encoding
    ''' list and row statuses from the previous format in place.
    ''' </summary>
    Private Sub convertToFormat_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        selectedFileProfile = CType(convertToFormat.SelectedItem, FileSupportProfile)

        If Not selectedFileProfile.IsEncodingEnabled AndAlso selectedFileProfile.Codec = FileCodec.Mp3 Then
            ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Cvt.msg.MerLwcbdwM", "MP3 encoding requires LAME.EXE which cannot be distributed with MusicBee due to license restrictions. However you can download LAME for personal use - see http://www.player-help.example/help.html"))
            actionButton.Enabled = False
            Exit Sub
        Else
            actionButton.Enabled = True
        End If

        'Update encoding categories
        Dim defaultSelectedItemIndex As Integer = 0
        encodingProfileList.BeginUpdate()
        encodingProfileList.Clear()
        For Each aProfile As EncodingProfile In selectedFileProfile.EncodingProfiles
            encodingProfileList.AddItem(aProfile)
            If aProfile.Category = FileConversionSettings.EncodingCategory Then
                defaultSelectedItemIndex = encodingProfileList.ItemCount - 1
            End If
        Next
        encodingProfileList.SelectedIndex = defaultSelectedItemIndex
        encodingProfileList.EndUpdate()

        ' NotSupported depends on the profile, so the row statuses are recomputed and the grid is
        ' redrawn.
        SetFileCheckedStatus()
        fileList.InvalidateGrid()
    End Sub

    Private Sub permanentAdjustVolumeCheck_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        permanentAdjustAlbum.Enabled = permanentAdjustVolumeCheck.Checked
        permanentAdjustIndividual.Enabled = permanentAdjustVolumeCheck.Checked
    End Sub

    Private Sub destination_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ValidateDestinationPath()
    End Sub

    ''' <summary>
    ''' The action button is enabled only while the typed folder exists, and a missing folder shows
    ''' an error icon beside the box.
    ''' </summary>
    Private Sub ValidateDestinationPath()
        Dim valid As Boolean
        If StorageManager.FolderExists(New FolderLocation(destination.Text)) Then
            valid = True
            errorProvider.SetError(destination, "")
        Else
            valid = False
            errorProvider.SetError(destination, String.Format(Localisation.GetTranslation("Cvt.msg.Fdne", "Folder '{0}' does not exist"), destination.Text))
        End If
        actionButton.Enabled = valid
    End Sub

    ''' <summary>
    ''' Cancelling the browser changes nothing. Accepting writes the path, re-ticks every
    ''' convertible row, clears row messages and refreshes the list.
    ''' </summary>
    Private Sub changeDestinationButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using browser As New FolderBrowser
            browser.SelectedPath = destination.Text
            browser.Description = Localisation.GetTranslation("Cvt.msg.Stdftwctcf", "Select the destination folder that will contain the converted files:")
            If browser.ShowDialog(Me) = DialogResult.Cancel Then Exit Sub
            destination.Text = browser.SelectedPath
            SetFileCheckedStatus()
            fileList.Refresh()
        End Using
    End Sub

    Private Sub useFileNaming_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        fileNamingTemplate.Enabled = useFileNaming.Checked
        fileNamingTemplate.Selector.Enabled = useFileNaming.Checked
    End Sub

    ''' <summary>
    ''' While a run is active, the taskbar activity is reported as not completed normally before the
    ''' panel closes with Cancel.
    ''' </summary>
    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If IsActive Then TaskBar.SetActivityCompleted(False, True)
        Me.OnPanelClosing(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Saves every option back to the settings, then builds the task list. Any of the checks below
    ''' can stop it before the controls are locked and work is queued.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Save the dialog settings
        FileConversionSettings.ReplaceOriginal = deleteOriginalCheck.Checked
        FileConversionSettings.AddToInbox = inboxCheck.Checked
        FileConversionSettings.OutputToOrigFolder = outputToOrigFolder.Checked
        FileConversionSettings.OutputToFolder = CType(destination.Text, FolderLocation)
        FileConversionSettings.TargetCodec = CType(convertToFormat.SelectedItem, FileSupportProfile).Codec
        FileConversionSettings.EncodingCategory = CType(encodingProfileList.SelectedItem, EncodingProfile).Category
        FileConversionSettings.LevelVolume = permanentAdjustVolumeCheck.Checked
        If permanentAdjustIndividual.Checked Then
            FileConversionSettings.LevelVolumeType = GainType.Track
        Else
            FileConversionSettings.LevelVolumeType = GainType.Album
        End If
        ' The rate is saved only while the box is shown, so a run with no file above 44.1 kHz
        ' keeps the stored preference.
        If resample44K.Visible Then FileConversionSettings.TargetSampleRate = If(Not resample44K.Checked, 0, 44100)
        FileConversionSettings.PreservePlayCounters = ratingsCopy.Checked
        FileConversionSettings.AlwaysEmbedArtwork = artworkAlwaysEmbded.Checked
        FileConversionSettings.AllowTagOnlySynch = dontOverwriteCheck.Checked
        Dim folder As New FolderLocation(destination.Text)

        'Create target folder if it does not exist
        If outputToNewFolder.Checked AndAlso Not StorageManager.FolderExists(folder) Then StorageManager.CreateFolder(folder)

        'File Converter naming
        Dim fileNaming As New FileNamingConvention
        fileNaming.KeepVirtualFilename = False
        fileNaming.Parse(fileNamingTemplate.Text, False)
        'Save the file naming settings
        FileConversionSettings.OrganisedFilename = useFileNaming.Checked
        FileConversionSettings.OrganisedFileNaming = fileNaming
        GuiSettings.AutoMinimiseDialogWindow = autoMinimise.Checked

        'Reset MissingFileCount
        missingFileCount = 0

        'Create the task list
        Dim taskList As New List(Of TrackEncodeInformation)
        ' One item is built per ticked row. A disabled row cannot be ticked here because
        ' SetFileCheckedStatus cleared its tick.
        For i As Integer = 0 To files.Count - 1
            If filesChecked(i) Then
                Dim mfile As MediaFile = files(i)
                Dim item As New TrackEncodeInformation

                ' Replacing an original writes into the source's folder with the new extension. A
                ' virtual track gets "_Track" and a two-digit track number; a track tag "7" gives
                ' "Album_Track07", and an unparsable tag gives "_Track00".
                If deleteOriginalCheck.Checked Then
                    Dim baseName As String = mfile.Url.FilenameWithoutExtension
                    If mfile.IsVirtualFile Then
                        Dim trackNo As Integer
                        Integer.TryParse(mfile(TagCode.TrackNo), trackNo)
                        baseName = String.Concat(baseName, "_Track", trackNo.ToString("00"))
                    End If

                    item.TargetUrl = FileLocation.GetNtfsCompliantUrl(mfile.Url.FolderPath, String.Concat(baseName, selectedFileProfile.DefaultFileExtension))
                Else
                    Dim filename As String
                    If useFileNaming.Checked Then
                        ' The template's own extension is cut at the last dot so the profile's
                        ' extension can be appended.
                        filename = fileNaming.GetFormatedUrl(mfile, Nothing)
                        filename = filename.Substring(0, filename.LastIndexOf("."c))
                    ElseIf Not mfile.IsVirtualFile Then
                        filename = mfile.Url.FilenameWithoutExtension
                    Else
                        Dim trackNo As Integer
                        Integer.TryParse(mfile(TagCode.TrackNo), trackNo)
                        filename = String.Concat(mfile.Url.FilenameWithoutExtension, "_Track", trackNo.ToString("00"))
                    End If

                    ' The folder comes from OutputToOrigFolder, which was just saved from the
                    ' radio button.
                    item.TargetUrl = FileLocation.GetNtfsCompliantUrl(If(FileConversionSettings.OutputToOrigFolder, mfile.Url.FolderPath, folder), String.Concat(filename, selectedFileProfile.DefaultFileExtension))
                    ' LossyWAV output gets ".lossy" inserted between the name and the extension,
                    ' so "Song" with ".flac" becomes "Song.lossy.flac".
                    If selectedFileProfile.LossyWavEnabled Then item.TargetUrl = FileLocation.GetNtfsCompliantUrl(item.TargetUrl.FolderPath, String.Concat(item.TargetUrl.FilenameWithoutExtension, ".lossy", item.TargetUrl.FilenameExtension))
                    ' The first target equal to its source stops the whole run with an error
                    ' before anything is queued. Example: MP3 to MP3 into the original folder
                    ' without template naming. The replace branch skips this check.
                    If item.TargetUrl = mfile.Url Then
                        ConfirmationDialog.ShowError(Localisation.GetTranslation("Cvt.msg.Omcfhsfas", "One or more converted files will have the same filename as the source file. You need to change your output filename settings."))
                        Exit Sub
                    End If
                End If

                item.AdjustVolume = permanentAdjustVolumeCheck.Checked
                ' The gain type is only stored when volume levelling is on; otherwise the item's
                ' default is left.
                If item.AdjustVolume Then item.LevelVolumeType = If(permanentAdjustIndividual.Checked, GainType.Track, GainType.Album)

                item.EncodingProfile = CType(encodingProfileList.SelectedItem, EncodingProfile)
                If resample44K.Visible AndAlso resample44K.Checked Then item.TargetSampleRate = 44100
                ' With "don't overwrite" ticked, an existing target gets its tags synchronised
                ' instead of being encoded again.
                item.FileExistsAction = If(dontOverwriteCheck.Checked, FileExistsAction.SynchroniseTags, FileExistsAction.Overwrite)
                item.AlwaysEmbedArtwork = artworkAlwaysEmbded.Checked
                ' Index ties the item back to its row so ShowMessage can update that row.
                item.Index = i
                item.File = mfile
                taskList.Add(item)
            End If
        Next

        ' The checks run in this order: nothing ticked only sets the status text; a profile that
        ' cannot encode shows how to enable one; a missing encoder executable is an error. WMA and
        ' WAVE need no external encoder file.
        If taskList.Count = 0 Then
            MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Cvt.msg.Nofico", "No files converted")
            Exit Sub
        ElseIf Not selectedFileProfile.IsEncodingSupported Then
            ConfirmationDialog.ShowInformation(String.Format(Localisation.GetTranslation("Cvt.msg.NehbeitTO", "No {0} encoder has been enabled in the Tools/ Options/ File Converters menu.{1}Due to licensing restrictions, no AAC encoder can be bundled with MusicBee. However you can download one for personal use - see www.player-help.example/help.html"), selectedFileProfile.Codec.ToString.ToUpper, String.Concat(Environment.NewLine, Environment.NewLine)))
            Exit Sub
        ElseIf selectedFileProfile.Codec <> FileCodec.Wma AndAlso selectedFileProfile.Codec <> FileCodec.Wave AndAlso FileLocation.FindFile(selectedFileProfile.EncoderExePath) = Url.Empty Then
            ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Cvt.msg.Ecnbl", "Encoder '{0}' could not be located"), selectedFileProfile.EncoderExePath))
            Exit Sub
        End If

        'Start conversion process
        Me.Cursor = Cursors.WaitCursor
        IsActive = True

        inboxCheck.Enabled = False
        destination.Enabled = False
        CType(destination.Selector, MusicBee.Controls.Button).Enabled = False
        useFileNaming.Enabled = False
        fileNamingTemplate.Enabled = False
        fileNamingTemplate.Selector.Enabled = False
        convertToFormat.Enabled = False
        encodingProfileList.Enabled = False
        artworkSettingsPanel.Enabled = False
        permanentAdjustVolumeCheck.Enabled = False
        permanentAdjustPanel.Enabled = False
        dontOverwriteCheck.Enabled = False
        autoMinimise.Enabled = False

        actionButton.Visible = False
        actionButton.Enabled = False
        parentDialog.MinimizeBox = True
        closeButton.Cursor = Cursors.Default
        closeButton.Text = Localisation.CancelValue

        ' Auto-minimise hides the dialog and brings the main window forward. The completion
        ' handler shows the dialog again only after a cancelled run.
        If autoMinimise.Checked Then
            parentDialog.Visible = False
            MusicBeeApplication.ActiveWindow.Activate()
        End If

        ' The task pool size and thread priority come from configuration for the run.
        ' OnFileConversionCompleted sets them back to 1 and Normal.
        TaskManager.Capacity = EnvironmentConfiguration.EncodingThreadCount
        TaskManager.Priority = EnvironmentConfiguration.EncodingPriority

        ' Folder monitoring stops importing files into the inbox during the run, so new files are
        ' not picked up by the monitor as well as by the worker. ResumeFolderMonitoring restores
        ' the target.
        If newFileTarget = FileMonitorTarget.Inbox OrElse FileConversionSettings.AddToInbox Then Library.Settings.FolderMonitor.NewFileTarget = FileMonitorTarget.None
        tracksToConvertTotal = taskList.Count
        tracksToConvertCount = 0

        FolderManager.Monitoring.SuspendMonitor()
        TaskBar.SetActivityProgress(0)
        ' The task thread reports to OnFileConversionCompleted and is told the item count. Each
        ' item runs ExecuteEncodeAndGain, possibly on several threads at once.
        task = TaskManager.CreateTaskThread(parentDialog, AddressOf OnFileConversionCompleted, taskList.Count)
        For Each item As TrackEncodeInformation In taskList
            task.Enqueue(AddressOf ExecuteEncodeAndGain, item)
        Next
    End Sub

    ''' <summary>
    ''' Returns the panel to an idle look after a run that did not complete normally, so Close
    ''' closes again.
    ''' </summary>
    Private Sub ShowProcessingComplete()
        IsActive = False
        Me.Cursor = Cursors.Default
        closeButton.Text = Localisation.CloseValue
    End Sub
#End Region

#Region "Execute"
    ''' <summary>
    ''' A per-file snapshot of the chosen options built on the UI thread. Workers read it instead of
    ''' the form's controls.
    ''' </summary>
    Private Class TrackEncodeInformation
        Public File As MediaFile
        Public Index As Integer
        Public TargetUrl As Url
        Public EncodingProfile As EncodingProfile
        Public TargetSampleRate As Integer
        Public TransferPlayCount As Boolean
        Public FileExistsAction As FileExistsAction
        Public AdjustVolume As Boolean
        Public LevelVolumeType As GainType
        Public AlwaysEmbedArtwork As Boolean
    End Class

    ''' <summary>
    ''' Marshals the row update onto the UI thread through Invoke. fileMessage is therefore written
    ''' on the same thread that reads it while painting the list.
    ''' </summary>
    Private Sub ShowMessage(index As Integer, message As String, ensureVisible As Boolean)
        MusicBeeApplication.Invoke(New MethodInvoker(
            Sub()
                If ensureVisible Then fileList.EnsureVisible(index)
                fileMessage(index) = message
                fileList.InvalidateGridItem(index)
            End Sub
            ))
    End Sub

    ''' <summary>
    ''' Runs on a task thread for one queued item. It either synchronises tags onto an existing
    ''' target or encodes to a temporary file and moves the result into place. Every failure is
    ''' caught and shown in the item's row.
    ''' </summary>
    Private Sub ExecuteEncodeAndGain(parameters As Object)
        Dim taskItemId As Integer
        Dim item As TrackEncodeInformation = CType(CType(parameters, TaskManager.TaskParameters).Parameters, TrackEncodeInformation)
        Dim mfile As MediaFile = item.File
        Try
            'File exists check
            If Win32.NativeIO.File.Exists(item.TargetUrl) AndAlso item.FileExistsAction <> FileExistsAction.Overwrite Then
                Select Case item.FileExistsAction
                    Case FileExistsAction.SynchroniseTags
                        taskItemId = task.LogNewTaskItem(String.Format("Updating '{0}'", mfile(TagCode.ArtistAndTitle)))

                        ShowMessage(item.Index, "Updating...", True)
                        Dim mfileTarget As MediaFile = FileManager.GetFile(item.TargetUrl)
                        ' The save information wraps the existing target file, whose tags are
                        ' overwritten in place below.
                        Dim fileSaveInfo As New FileSaveInformation(mfileTarget, -1, False)

                        'Update from file
                        Dim sourceDuration As Duration = mfile.DurationAdjusted
                        Dim encoder As String = mfileTarget(TagCode.Encoder)
                        mfile.CopyTo(mfileTarget, True)
                        mfileTarget(TagCode.Encoder) = encoder
                        If mfileTarget.IsVirtualFile Then
                            mfileTarget(TagCode.FileCueSheet) = ""
                            mfileTarget.Duration = sourceDuration
                            mfileTarget(TagCode.PlaybackStartTime) = ""
                            mfileTarget(TagCode.PlaybackEndTime) = ""
                        End If

                        'Save new version
                        FileManager.SaveFile(fileSaveInfo, False)
                        ShowMessage(item.Index, "Tags Updated", False)

                        task.LogTaskStatus(taskItemId, TaskManager.TaskItemStatus.Completed, True)
                    Case FileExistsAction.Skip
                        taskItemId = task.LogNewTaskItem(String.Format("Skipping '{0}'", mfile(TagCode.ArtistAndTitle)))

                        ShowMessage(item.Index, "Skipped", True)
                        task.LogTaskStatus(taskItemId, TaskManager.TaskItemStatus.Completed, True)
                End Select
                Exit Sub
            End If

            'Process File
            taskItemId = task.LogNewTaskItem(String.Format(Localisation.GetTranslation("Cvt.msg.Co{", "Converting '{0}'"), mfile(TagCode.ArtistAndTitle)))

            ' A missing source is counted, marked NotFound, and thrown as FileNotFoundException so
            ' the catch block shows "not located".
            If Not StorageManager.FileExists(mfile.Url) Then
                missingFileCount += 1
                mfile.Status = MediaFileStatus.NotFound
                Throw New System.IO.FileNotFoundException
            End If

            ShowMessage(item.Index, Localisation.GetTranslation("Cvt.msg.Reading...", "Reading..."), True)
            ' Pictures are read from the source before encoding; they are written into the target
            ' later.
            Dim targetPictures As List(Of Picture) = mfile.GetPictures
            ' Encoding goes to a temporary file with the target's extension. Finally removes that
            ' path whether or not any later step succeeds.
            Dim tempTargetFile As Url = FileLocation.GetTempUrl(item.TargetUrl.FilenameExtension)
            Try
                'Get level volume value if applicable
                Dim amplificationLevel As Double = 1
                If item.AdjustVolume Then
                    Dim gains As GainCollection = mfile.GetReplayGainValues(True)
                    If gains.Count = 0 Then
                        amplificationLevel = 1
                    ElseIf item.LevelVolumeType = GainType.Album AndAlso gains.ContainsKey(GainType.Album) Then
                        amplificationLevel = gains(GainType.Album).AdjustmentAmplification
                    ElseIf gains.ContainsKey(GainType.Track) Then
                        amplificationLevel = gains(GainType.Track).AdjustmentAmplification
                    End If
                End If

                'Encode
                ShowMessage(item.Index, Localisation.GetTranslation("Cvt.msg.Encoding...", "Encoding..."), True)
                File.Encode(mfile, item.EncodingProfile, item.TargetSampleRate, amplificationLevel, tempTargetFile)

                'Update library
                SyncLock resourceLock
                    ' The clone carries the source's tags, with play counters decided by the saved
                    ' setting. When not replacing, its DateAdded is cleared; when replacing, the
                    ' original's is kept.
                    Dim targetFile As MediaFile = mfile.CloneAs(tempTargetFile, FileConversionSettings.PreservePlayCounters)
                    If Not FileConversionSettings.ReplaceOriginal Then targetFile.DateAdded = Nothing
                    ' Encoder, cue sheet and playback range are cleared so the new file takes none
                    ' of them from a source that may be one track within a larger file.
                    targetFile(TagCode.Encoder) = ""
                    targetFile.RemoveTag(TagCode.FileCueSheet)
                    targetFile(TagCode.PlaybackStartTime) = ""
                    targetFile(TagCode.PlaybackEndTime) = ""
                    targetFile.RefreshFileProperties(True, False)

                    ' With no pictures in the source, the primary picture found for it is added
                    ' both to the list to write and to the target's artwork.
                    If targetPictures.Count = 0 Then
                        Dim primaryPicture As Picture = AlbumArtworkManager.FindPrimaryPicture(mfile, False)
                        If primaryPicture IsNot Nothing Then
                            targetPictures.Add(primaryPicture)
                            targetFile.Artwork.Add(primaryPicture.Properties)
                        End If
                    End If
                    ' Every picture is switched to embedded with its link cleared. Index j updates
                    ' the matching artwork entry, so the two lists must stay in the same order.
                    If item.AlwaysEmbedArtwork Then
                        For j As Integer = 0 To targetPictures.Count - 1
                            targetPictures(j).Properties.Locations = PictureLocations.EmbedInFile
                            targetPictures(j).Properties.LinkedFileUrl = Url.Empty
                            targetFile.Artwork.Update(j, targetPictures(j).Properties)
                        Next
                    End If

                    'Refetch the lyrics
                    Dim lyrics As LyricsInformation = LyricsManager.GetUnsynchronisedLyrics(mfile, Nothing)
                    If lyrics Is Nothing Then lyrics = LyricsManager.GetSynchronisedLyrics(mfile, Nothing)
                    targetFile(TagCode.Lyrics) = If(lyrics Is Nothing, "", lyrics.Text)

                    'Set the replay gain
                    If item.AdjustVolume Then
                        targetFile(TagCode.FileReplayGain) = ""
                    ElseIf targetFile(TagCode.FileReplayGain).Length = 0 Then
                        targetFile(TagCode.FileReplayGain) = File.ReplayGain.GetReplayGainValues(mfile.Url).ToString
                    End If

                    'Delete file if it already exists and move to correct location
                    If StorageManager.FileExists(item.TargetUrl) Then StorageManager.DeleteFile(item.TargetUrl, False)
                    targetFile = FileManager.MoveFile(targetFile, item.TargetUrl)
                    FileManager.SaveFile(New FileSaveInformation(targetFile, targetPictures, -1, False), False)
                    targetFile.RemoveLyrics()

                    ' A replaced library file goes into the source's category. Otherwise, if
                    ' chosen, the new file goes to the inbox.
                    If FileConversionSettings.ReplaceOriginal AndAlso mfile.IsLibraryMusicFile Then
                        FileManager.MoveToLibrary(mfile.Category, targetFile, False, Nothing)
                    ElseIf FileConversionSettings.AddToInbox Then
                        FileManager.MoveToLibrary(MediaCategory.Inbox, targetFile, False, Nothing)
                    End If

                    'Add to files to be deleted after proccessing
                    If FileConversionSettings.ReplaceOriginal AndAlso mfile.Url <> targetFile.Url Then
                        Library.Playlists.RenameFiles({New KeyValuePair(Of Url, Url)(mfile.Url, targetFile.Url)})
                        SyncLock deleteFiles
                            If Not failedFiles.Contains(mfile.Url) Then deleteFiles(mfile.Url) = mfile
                        End SyncLock
                    End If
                End SyncLock

                ' Interlocked keeps the count exact across workers. Integer division gives the
                ' percent, so 3 of 8 done shows 37.
                Dim convertedCount As Integer = Interlocked.Increment(tracksToConvertCount)
                TaskBar.SetActivityProgress(convertedCount * 100 \ tracksToConvertTotal)
                ShowMessage(item.Index, Localisation.GetTranslation("Cvt.msg.Done", "Done"), False)
                task.LogTaskStatus(taskItemId, TaskManager.TaskItemStatus.Completed, True)
            Finally
                StorageManager.DeleteFile(tempTargetFile, True, True)
            End Try
        Catch ex As Threading.ThreadAbortException
            ShowMessage(item.Index, Localisation.GetTranslation("Main.status.Aborted", "Aborted"), False)
        Catch ex As Exception
            SyncLock deleteFiles
                failedFiles.Add(mfile.Url)
                deleteFiles.Remove(mfile.Url)
            End SyncLock

            Dim message As String = ex.Message
            If TypeOf ex Is System.IO.FileNotFoundException Then
                message = Localisation.GetTranslation("Org.msg.nolo", "not located")
            ElseIf Not TypeOf ex Is EncoderParametersException Then
                ErrorHandler.LogError(ex)
            End If
            ShowMessage(item.Index, String.Format(Localisation.GetTranslation("Cvt.msg.Fa-0", "Failed - {0}"), message), False)
            task.LogTaskException(taskItemId, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the task thread ends; normalCompletion is false after a cancel. It restores the
    ''' pool, deletes collected sources and resumes monitoring, then refreshes views: everything
    ''' when replacing, only the inbox when adding to it.
    ''' </summary>
    Private Sub OnFileConversionCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        TaskManager.Capacity = 1
        TaskManager.Priority = ThreadPriority.Normal
        IsActive = False
        task = Nothing

        'Delete source files
        For Each mfile As MediaFile In deleteFiles.Values
            ' After a cancel, a cue source may still have tracks that were never converted, so it is kept.
            If Not normalCompletion AndAlso mfile.IsVirtualFile Then Continue For
            Try
                ' A source that cannot be deleted is skipped so the other deletions and the
                ' clean-up below still run.
                FileManager.DeleteFile(mfile)
            Catch
                'Ignore
            End Try
        Next

        ResumeFolderMonitoring()

        ' Grids are redrawn when some sources were found missing, since those files were marked
        ' NotFound.
        If missingFileCount > 0 Then MusicBeeMain.OnNotifyRedrawGridPanels()
        If Settings.FileConversionSettings.ReplaceOriginal Then
            MusicBeeMain.OnNotifyContentInvalidated(Nothing)
        ElseIf Settings.FileConversionSettings.AddToInbox Then
            MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation(ContentType.Inbox))
        End If

        TaskBar.SetActivityCompleted(normalCompletion, True)
        ' A normal finish sets the status text and closes the panel with OK. Otherwise the panel
        ' stays open in the idle state and the dialog is shown again, with minimising disabled.
        If normalCompletion Then
            MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Cvt.msg.Ficoco", "File conversion completed")
            Me.OnPanelClosing(DialogResult.OK)
        Else
            ShowProcessingComplete()
            parentDialog.Visible = True
            parentDialog.MinimizeBox = False
        End If
    End Sub
#End Region
End Class
