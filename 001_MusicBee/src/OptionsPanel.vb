''' <summary>
''' Loads the current application settings into the panel's controls (language, application icon,
''' startup and tray behaviour, mouse speed, file associations and confirmation prompts), and
''' Execute writes the controls back into Settings and AppSettings2. The constructor's
''' value-to-index mappings and Execute's index-to-value mappings must stay mirror images, or a
''' setting changes on each save. The click handlers only mark the panel dirty and set the
''' iconChanged and fileAssociationsChanged flags; Execute reads those flags so it applies the new
''' icon and the OS file associations only when they were touched. Every control that edits file
''' associations asks CanChangeFileAssociations first and reverts or ignores the change when it
''' returns False.
''' </summary>
Friend NotInheritable Class OptionsPanel

    Private ReadOnly ownerForm As TagEditorForm
    Private fileAssociationsChanged As Boolean = False
    Private ReadOnly initialLanguageIndex As Integer
    Private iconChanged As Boolean = False
    Private newIconPath As FilePath2 = FilePath2.Empty

    Public Sub New(ByVal owner As TagEditorForm)

        ownerForm = owner
        Me.InitializeComponent()

        Localiser.ApplyTranslations("Sys", Me.Controls)

        Me.ResizeAndTheme()

        headingLabel1._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        headingLabel2._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        headingLabel3._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        languageRestartLabel._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue

        headingLabel1.Font = Fonts.BoldFont
        headingLabel2.Font = Fonts.BoldFont
        headingLabel3.Font = Fonts.BoldFont
        languageRestartLabel.Font = Fonts.BoldFont

        languageComboBox.skk(AddressOf LanguageComboBox_Changed)
        AddHandler changeIconButton.Click, AddressOf ChangeIconButton_Click
        AddHandler selectAllButton.Click, AddressOf SelectAllButton_Click
        AddHandler clearAllButton.Click, AddressOf ClearAllButton_Click
        fileTypeList.qpx(AddressOf FileTypeList_ItemCheck)
        AddHandler associateFileTypesCheckBox.Click, AddressOf AssociateFileTypesCheckBox_Click
        AddHandler otherConfirmationCheckBox.Click, AddressOf Option_Click
        AddHandler promptForPictureSaveCheckBox.Click, AddressOf Option_Click
        promptDeleteFromPlaylistCheckBox.AddCheckedChanged(AddressOf PromptDeleteFromPlaylistCheckBox_CheckedChanged)
        AddHandler allowPermDeleteFromPlaylistCheckBox.Click, AddressOf Option_Click
        AddHandler promptRemoveDeadLinksCheckBox.Click, AddressOf Option_Click
        AddHandler promptMoveFilesCheckBox.Click, AddressOf Option_Click
        AddHandler promptShutdownCheckBox.Click, AddressOf Option_Click

        languageComboBox.slu(Localiser.GetAvailableLanguages())
        ' An empty Language or "0" skips the search, leaving no entry picked; the entries are then
        ' matched case-insensitively by their ToString text.
        If Not String.IsNullOrEmpty(Settings.Language) AndAlso Settings.Language <> "0" Then
            For index As Integer = 0 To languageComboBox.sld() - 1
                If String.Compare(languageComboBox(index).ToString(), Settings.Language, StringComparison.OrdinalIgnoreCase) = 0 Then
                    languageComboBox.aoie = index
                    Exit For
                End If
            Next
        End If
        ' If aoie is still -1 after the search, the combo shows "English", the same value Execute
        ' turns back into an empty Language.
        If languageComboBox.aoie = -1 Then
            languageComboBox.Text = "English"
        End If
        ' Kept so LanguageComboBox_Changed can tell whether the user has moved away from the
        ' language the panel opened with.
        initialLanguageIndex = languageComboBox.aoie

        Dim iconSize As Integer = DisplayScale.ScaleTable(32)
        ' The icon preview's right edge lines up with the change-icon button's right edge, and its
        ' bottom sits 6 pixels above the button's top.
        appIconPictureBox.Bounds = New Rectangle(changeIconButton.RightEdge - iconSize, changeIconButton.TopEdge - iconSize - 6, iconSize, iconSize)
        Try
            appIconPictureBox.Image = ImageLoader.ezo(IconResources.AppIcon, New Size(iconSize, iconSize))
        Catch
            ' A failure loading the current icon is shown beside the preview instead of stopping
            ' the panel from being built.
            iconErrorProvider.SetIconAlignment(appIconPictureBox, ErrorIconAlignment.MiddleLeft)
            iconErrorProvider.SetError(appIconPictureBox, "The selected icon file is corrupt")
        End Try

        changeIconButton.Font = Fonts.SmallFont

        checkForUpdatesCheckBox.Checked = AppSettings2.CheckForUpdates

        showSplashScreenCheckBox.Checked = Settings.ShowSplashScreen
        startMinimisedCheckBox.Checked = Settings.StartMinimised

        minimiseToComboBox.slu(New String() {
                 Localiser.GetText("Sys.ctl.FE76FD65", "Taskbar"),
                 Localiser.GetText("Sys.ctl.5D418347", "Notification Tray"),
                 Localiser.GetText("Sys.ctl.6EBE6649", "Mini Player"),
                 Localiser.GetText("Main.menu.CoPl", "Compact Player")})
        ' Indexes follow the order of the four strings just added; an unrecognised MinimiseTo
        ' value falls back to index 0 (Taskbar). Execute maps the indexes back the same way.
        Select Case Settings.MinimiseTo
            Case TrayMinimiseTarget.NotificationTray
                minimiseToComboBox.aoie = 1
            Case TrayMinimiseTarget.MiniPlayer
                minimiseToComboBox.aoie = 2
            Case TrayMinimiseTarget.CompactPlayer
                minimiseToComboBox.aoie = 3
            Case Else
                minimiseToComboBox.aoie = 0
        End Select
        alwaysShowTrayIconCheckBox.Checked = Settings.AlwaysShowTrayIcon

        traySingleClickComboBox.slu(New String() {
                 Localiser.GetText("Sys.msg.ShMaWi", "Show Main Window"),
                 Localiser.GetText("Sys.msg.ShMiPl", "Show Mini Player"),
                 Localiser.GetText("Sys.msg.ShTrIn", "Show Track Information"),
                 Localiser.GetText("Sys.msg.Play/Pause", "Play/Pause"),
                 Localiser.GetText("Sys.msg.SeVo", "Set Volume")})
        ' Same five-entry order as the strings above; any other command, including
        ' GeneralShowMainPanel, shows as index 0, which Execute saves as GeneralShowMainPanel.
        Select Case Settings.TraySingleClickAction
            Case ApplicationCommand.GeneralShowMiniPlayer
                traySingleClickComboBox.aoie = 1
            Case ApplicationCommand.GeneralShowTrackInfo
                traySingleClickComboBox.aoie = 2
            Case ApplicationCommand.PlaybackPlayPause
                traySingleClickComboBox.aoie = 3
            Case ApplicationCommand.GeneralSelectVolume
                traySingleClickComboBox.aoie = 4
            Case Else
                traySingleClickComboBox.aoie = 0
        End Select

        trayDoubleClickComboBox.slu(New String() {
                 Localiser.GetText("Sys.msg.ShMaWi", "Show Main Window"),
                 Localiser.GetText("Sys.msg.ShMiPl", "Show Mini Player"),
                 Localiser.GetText("Sys.msg.ShTrIn", "Show Track Information"),
                 Localiser.GetText("Sys.msg.Play/Pause", "Play/Pause"),
                 Localiser.GetText("Sys.msg.SeVo", "Set Volume")})
        Select Case Settings.TrayDoubleClickAction
            Case ApplicationCommand.GeneralShowMiniPlayer
                trayDoubleClickComboBox.aoie = 1
            Case ApplicationCommand.GeneralShowTrackInfo
                trayDoubleClickComboBox.aoie = 2
            Case ApplicationCommand.PlaybackPlayPause
                trayDoubleClickComboBox.aoie = 3
            Case ApplicationCommand.GeneralSelectVolume
                trayDoubleClickComboBox.aoie = 4
            Case Else
                trayDoubleClickComboBox.aoie = 0
        End Select

        captionLabel1._themeSet = BarImageRenderer.SkinColors.xtk

        ' At high DPI the start-minimised checkbox is lifted slightly: a scale factor of 1.6 moves
        ' it up by ScaleTable(1), and 1.75 or more moves it up by ScaleTable(2).
        If DisplayScale.ScaleFactor >= 1.5 Then
            startMinimisedCheckBox.TopEdge -= DisplayScale.ScaleTable(If(DisplayScale.ScaleFactor < 1.75, 1, 2))
        End If

        captionLabel2._themeSet = BarImageRenderer.SkinColors.xtk

        mouseSpeedComboBox.slu(New String() {
                 Localiser.GetText("Sys.msg.slower", "Slower"),
                 Localiser.GetText("Sys.msg.normal", "Normal")})

        FormBase.amof(New TooltipControl() {captionLabel1, captionLabel2}, New TooltipControl() {minimiseToComboBox, startMinimisedCheckBox, mouseSpeedComboBox})

        ' MouseSpeedAdjust is offset by one to become an index: -1 shows as 0 ("Slower") and 0
        ' shows as 1 ("Normal"); Execute subtracts the one again.
        mouseSpeedComboBox.aoie = Settings.MouseSpeedAdjust + 1

        Dim fileTypes As New List(Of String)(DragDropUtil.alpm())
        ' Ordinal sort gives the list a fixed order that does not depend on culture.
        fileTypes.Sort(StringComparer.Ordinal)

        associateFileTypesCheckBox.Checked = AppSettings2.ReAssociateFileTypesOnStartup
        ' The type list is usable only while re-association is switched on;
        ' AssociateFileTypesCheckBox_Click keeps the two in step.
        fileTypeList.EnabledFlag = AppSettings2.ReAssociateFileTypesOnStartup

        fileTypeList.qvd(4)

        For Each fileType As String In fileTypes
            ' The first character is dropped and the rest upper-cased, so an entry such as ".mp3"
            ' becomes "MP3", the form compared with AssociatedFileTypes here and stored in it by
            ' Execute.
            fileType = fileType.Substring(1).ToUpper()
            fileTypeList.AddItem(fileType)
            If AppSettings2.AssociatedFileTypes.Contains(fileType) Then
                ' qth() - 1 addresses the entry just appended, so it starts checked when that type
                ' is already associated.
                fileTypeList.qtj(fileTypeList.qth() - 1, True)
            End If
        Next

        selectAllButton.Font = Fonts.SmallFont
        clearAllButton.Font = Fonts.SmallFont

        otherConfirmationCheckBox.Checked = Settings.Confirmations.[end]
        checkDuplicatesCheckBox.Checked = Settings.Confirmations.CheckDuplicatesInPlayingTracks
        promptWarnMissingTagsCheckBox.Checked = Settings.Confirmations.PromptWarnMissingTags
        promptMoveFilesCheckBox.Checked = Settings.Confirmations.PromptMoveFiles
        promptForPasteTagsCheckBox.Checked = Settings.Confirmations.PromptForPasteTags
        permanentDeleteCheckBox.Checked = Settings.Confirmations.PermanentDelete
        promptDeleteFromPlaylistCheckBox.Checked = Settings.Confirmations.PromptDeleteFromPlaylist
        ' The checkbox shows the inverse of the stored flag: a checked box means
        ' DisablePermDeleteFromPlaylist is False.
        allowPermDeleteFromPlaylistCheckBox.Checked = Not Settings.Confirmations.DisablePermDeleteFromPlaylist
        promptForPictureSaveCheckBox.Checked = Settings.Confirmations.PromptForPictureSaveOptions
        promptRemoveDeadLinksCheckBox.Checked = Settings.Confirmations.PromptRemoveDeadLinks
        promptShutdownCheckBox.Checked = Settings.Confirmations.PromptShutdown

        ' Runs only after every control holds its stored value.
        Me.HookChangeHandlers()

        Me.ActiveControl = languageComboBox

    End Sub

    ''' <summary>
    ''' Writes every control back to the settings. The language is saved as an empty string when the
    ''' combo reads "English", and otherwise as the aoif value's text.
    ''' </summary>
    Public Overrides Sub Execute()

        '-------------
        ' Behaviour
        '-------------
        Settings.Language = If(languageComboBox.Text = "English", "", languageComboBox.aoif.ToString())
        AppSettings2.CheckForUpdates = checkForUpdatesCheckBox.Checked

        ' The flag is cleared before SetIcon so a later Execute with no new pick does not apply
        ' the icon again.
        If iconChanged Then
            iconChanged = False
            Program.SetIcon(newIconPath, True)
        End If

        Settings.ShowSplashScreen = showSplashScreenCheckBox.Checked
        Settings.StartMinimised = startMinimisedCheckBox.Checked
        ' Reverses the constructor's mapping; anything outside 1 to 3 is saved as Taskbar.
        Select Case minimiseToComboBox.aoie
            Case 1
                Settings.MinimiseTo = TrayMinimiseTarget.NotificationTray
            Case 2
                Settings.MinimiseTo = TrayMinimiseTarget.MiniPlayer
            Case 3
                Settings.MinimiseTo = TrayMinimiseTarget.CompactPlayer
            Case Else
                Settings.MinimiseTo = TrayMinimiseTarget.Taskbar
        End Select
        Settings.AlwaysShowTrayIcon = alwaysShowTrayIconCheckBox.Checked
        Select Case traySingleClickComboBox.aoie
            Case 1
                Settings.TraySingleClickAction = ApplicationCommand.GeneralShowMiniPlayer
            Case 2
                Settings.TraySingleClickAction = ApplicationCommand.GeneralShowTrackInfo
            Case 3
                Settings.TraySingleClickAction = ApplicationCommand.PlaybackPlayPause
            Case 4
                Settings.TraySingleClickAction = ApplicationCommand.GeneralSelectVolume
            Case Else
                Settings.TraySingleClickAction = ApplicationCommand.GeneralShowMainPanel
        End Select
        Select Case trayDoubleClickComboBox.aoie
            Case 1
                Settings.TrayDoubleClickAction = ApplicationCommand.GeneralShowMiniPlayer
            Case 2
                Settings.TrayDoubleClickAction = ApplicationCommand.GeneralShowTrackInfo
            Case 3
                Settings.TrayDoubleClickAction = ApplicationCommand.PlaybackPlayPause
            Case 4
                Settings.TrayDoubleClickAction = ApplicationCommand.GeneralSelectVolume
            Case Else
                Settings.TrayDoubleClickAction = ApplicationCommand.GeneralShowMainPanel
        End Select
        ' Index 0 saves -1 and index 1 saves 0.
        Settings.MouseSpeedAdjust = mouseSpeedComboBox.aoie - 1

        ' The list is rebuilt from scratch on every Execute, so unchecked types drop out; the
        ' stored names are the upper-cased forms shown in the list.
        AppSettings2.AssociatedFileTypes.Clear()
        For index As Integer = 0 To fileTypeList.qth() - 1
            If fileTypeList.qti(index) Then
                AppSettings2.AssociatedFileTypes.Add(fileTypeList.GetItem(index).ToString())
            End If
        Next

        AppSettings2.ReAssociateFileTypesOnStartup = associateFileTypesCheckBox.Checked
        ' The OS associations are rewritten only after a handler has set fileAssociationsChanged;
        ' any exception here is reported as missing permissions.
        If fileAssociationsChanged Then
            Try
                DragDropUtil.alpl(AppSettings2.ReAssociateFileTypesOnStartup)
            Catch
                MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.Ydnhtpntcf", "You do not have the permissions necessary to change file associations - you need to start MusicBee using Run As Administrator"))
            End Try
        End If

        '-------------
        ' Notifications
        '-------------
        Settings.Confirmations.[end] = otherConfirmationCheckBox.Checked
        ' The confirmation flags mirror the constructor one-for-one, with the
        ' permanent-delete-from-playlist box saved inverted again.
        Settings.Confirmations.CheckDuplicatesInPlayingTracks = checkDuplicatesCheckBox.Checked
        Settings.Confirmations.PromptWarnMissingTags = promptWarnMissingTagsCheckBox.Checked
        Settings.Confirmations.PromptForPasteTags = promptForPasteTagsCheckBox.Checked
        Settings.Confirmations.PromptMoveFiles = promptMoveFilesCheckBox.Checked
        Settings.Confirmations.PermanentDelete = permanentDeleteCheckBox.Checked
        Settings.Confirmations.PromptDeleteFromPlaylist = promptDeleteFromPlaylistCheckBox.Checked
        Settings.Confirmations.DisablePermDeleteFromPlaylist = Not allowPermDeleteFromPlaylistCheckBox.Checked
        Settings.Confirmations.PromptForPictureSaveOptions = promptForPictureSaveCheckBox.Checked
        Settings.Confirmations.PromptRemoveDeadLinks = promptRemoveDeadLinksCheckBox.Checked
        Settings.Confirmations.PromptShutdown = promptShutdownCheckBox.Checked

    End Sub

    ''' <summary>
    ''' The IsHandleCreated check keeps changes made while the panel is still being built, before it
    ''' has a window handle, from marking it dirty.
    ''' </summary>
    Private Sub LanguageComboBox_Changed(ByVal sender As Object, ByVal e As EventArgs)

        If Me.IsHandleCreated Then

            Me.SetDirty(True)

            ' The restart notice is enabled only while the chosen language differs from the one
            ' the panel opened with; going back to it disables the notice again.
            languageRestartLabel.SetEnabled(languageComboBox.aoie <> initialLanguageIndex)

            InvokeDelegate.Invoke()

        End If

    End Sub

    ''' <summary>
    ''' Lets the user pick an .ico file and previews it at 32×32. If the file cannot be loaded as an
    ''' icon the exception leaves this method, and the preview, newIconPath and iconChanged all stay
    ''' as they were.
    ''' </summary>
    Private Sub ChangeIconButton_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim dialog As New OpenFileDialog

        Try

            If AppSettings2.IconPath.IsEmpty() Then
                Dim defaultIconName As String = BarImageRenderer.DisplayConfig.xwv
            Else
                AppSettings2.IconPath.GetNameWithoutExtension()
            End If

            dialog.Title = Localiser.GetText("Sys.msg.MuApIc", "MusicBee Application Icon")
            dialog.Filter = "Icons (*.icon)|*.ico"
            dialog.DefaultExt = ".ico"
            dialog.FilterIndex = 0
            dialog.Multiselect = False
            dialog.InitialDirectory = CStr(AppEnvironment.SkinsFolder)

            If dialog.ShowDialog(ownerForm) = DialogResult.OK Then
                Dim pickedPath As FilePath2 = CType(dialog.FileName, FilePath2)
                Dim pickedImage As Image
                Using icon As New Icon(CStr(pickedPath), New Size(32, 32))
                    pickedImage = icon.ToBitmap()
                End Using
                ' The old preview bitmap is disposed before it is replaced so its GDI resources
                ' are not held until collection.
                If appIconPictureBox.Image IsNot Nothing Then
                    appIconPictureBox.Image.Dispose()
                End If
                appIconPictureBox.Image = pickedImage
                ' Only the path is recorded here; Program.SetIcon is called later, by Execute.
                newIconPath = pickedPath
                iconChanged = True
                ownerForm.alym = True
            End If

        Finally
            dialog.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Shared permission gate for every control that edits file associations: when
    ''' FileServices.yeq() returns False it shows the Run As Administrator message and returns
    ''' False.
    ''' </summary>
    Private Function CanChangeFileAssociations() As Boolean

        If Not FileServices.yeq() Then
            MessageDialog.ShowInformation(Localiser.GetText("Sys.msg.Ydnhtpntcf", "You do not have the permissions necessary to change file associations - you need to start MusicBee using Run As Administrator"))
            Return False
        Else
            Return True
        End If

    End Function

    Private Sub AssociateFileTypesCheckBox_Click(ByVal sender As Object, ByVal e As EventArgs)

        If Not Me.CanChangeFileAssociations() Then
            ' Without permission the box is forced back to unchecked, and the line below then
            ' disables the type list to match.
            associateFileTypesCheckBox.Checked = False
        Else
            Me.SetDirty(True)
            fileAssociationsChanged = True
        End If

        fileTypeList.EnabledFlag = associateFileTypesCheckBox.Checked

    End Sub

    Private Sub SelectAllButton_Click(ByVal sender As Object, ByVal e As EventArgs)

        If Me.CanChangeFileAssociations() Then
            fileAssociationsChanged = True
            Me.SetDirty(True)
            For index As Integer = 0 To fileTypeList.qth() - 1
                fileTypeList.qtj(index, True)
            Next
            ' Repaints the list so the check marks set in code show at once.
            fileTypeList.Invalidate(True)
        End If

    End Sub

    Private Sub ClearAllButton_Click(ByVal sender As Object, ByVal e As EventArgs)

        If Me.CanChangeFileAssociations() Then
            fileAssociationsChanged = True
            Me.SetDirty(True)
            For index As Integer = 0 To fileTypeList.qth() - 1
                fileTypeList.qtj(index, False)
            Next
            fileTypeList.Invalidate(True)
        End If

    End Sub

    ''' <summary>
    ''' Checks set while the constructor fills the list arrive before the handle exists and skip the
    ''' permission test and dirty flag.
    ''' </summary>
    Private Sub FileTypeList_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)

        If Me.IsHandleCreated Then
            If Not Me.CanChangeFileAssociations() Then
                ' Setting NewValue back to CurrentValue cancels the check change the user just
                ' made.
                e.NewValue = e.CurrentValue
                Return
            End If
            Me.SetDirty(True)
            fileAssociationsChanged = True
        End If

    End Sub

    ''' <summary>
    ''' Shared by several checkboxes whose only effect before Execute is to mark the panel as
    ''' changed.
    ''' </summary>
    Private Sub Option_Click(ByVal sender As Object, ByVal e As EventArgs)

        Me.SetDirty(True)

    End Sub

    Private Sub PromptDeleteFromPlaylistCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)

        Me.SetDirty(True)

        ' Permanent delete from a playlist is offered only while the delete prompt is on; turning
        ' the prompt off also clears it, so Execute then saves DisablePermDeleteFromPlaylist as
        ' True.
        allowPermDeleteFromPlaylistCheckBox.EnabledFlag = promptDeleteFromPlaylistCheckBox.Checked

        If Not promptDeleteFromPlaylistCheckBox.Checked Then
            allowPermDeleteFromPlaylistCheckBox.Checked = False
        End If

    End Sub

End Class
