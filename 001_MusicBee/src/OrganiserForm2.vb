' Lets the user set folder and rename rules for a set of media files, previews each file's new
' name in a virtual grid, and then moves, copies or renames the files on a background task. Rule
' rows are edited in the form, and each edit calls SetDirty and the parameterless
' RerunOrganisation, which runs CollectPatterns and then starts a worker. The worker fills the
' parallel arrays results and actualFileIndices, marks duplicates, maps outcomes to row statuses
' and sorts both arrays together. Each rerun carries a generation number, and OnOrganisationReady
' applies only the newest one. btnOk_Click asks for confirmation, saves settings and runs
' Organise, whose per-item callbacks update the grid until OrganiseCompleted. Naming presets are
' kept in a line-based file read by ReadSortOrders and written by SaveMappingRules.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports MusicBee.Media

Friend NotInheritable Class OrganiserForm2
    Inherits ThemedUserControl

    Public SourceFolder As FilePath2
    ''' <summary>
    ''' Set True when btnOk_Click starts the run and cleared in OnOrganisationReady and
    ''' OrganiseCompleted; btnCancel_Click reads it to decide whether taskbar progress must be
    ''' reset.
    ''' </summary>
    Public IsOrganising As Boolean = False

    Private dialog As OrganiserForm
    Private filePaths As List(Of MediaFile)
    Private actionType As MenuStyle
    ''' <summary>
    ''' Both this and actionType receive the constructor's mode, and neither is reassigned in this
    ''' class. Checks are split between the two fields.
    ''' </summary>
    Private ReadOnly secondaryActionType As MenuStyle
    ''' <summary>
    ''' cboPresets_SelectedIndexChanged applies a preset only while this is True, so changing the
    ''' selection has no effect while it is False.
    ''' </summary>
    Private isPresetListReady As Boolean = False
    ''' <summary>
    ''' Incremented before every preview run. The run captures the value, and OnOrganisationReady
    ''' drops any completion whose captured value no longer matches. This keeps a slower, older
    ''' background run from re-enabling the buttons or refreshing the grid after a newer run has
    ''' started.
    ''' </summary>
    Private updateGeneration As Integer = 0

    ''' <summary>
    ''' The four grid columns, in the order set in the constructor. GetCellText switches on indices
    ''' 1 to 3 in this order, and column 0 shows only the check state that GetCellValue supplies.
    ''' </summary>
    Private ReadOnly checkColumn As New GridControlBase.ListColumn()
    Private ReadOnly origFilenameStyle As New GridControlBase.ListColumn()
    Private ReadOnly newFilenameStyle As New GridControlBase.ListColumn()
    Private ReadOnly statusStyle As New GridControlBase.ListColumn()

    Private ReadOnly filesPanel As New ScrollHost()
    ''' <summary>
    ''' Created only in Import mode and Nothing in every other mode, which is why ShiftControls
    ''' tests it before moving it.
    ''' </summary>
    Private ReadOnly itemKeepFolder As CheckBoxControl2
    ''' <summary>
    ''' Container that receives the rule rows: the control itself in Import mode, or the scrolling
    ''' filesPanel in the other modes.
    ''' </summary>
    Private ReadOnly dialogControls As Control.ControlCollection
    ''' <summary>
    ''' Full content height of the rules panel. It can be larger than the panel's visible height
    ''' once maxRulesPanelHeight is reached, and then the difference becomes the scroll range (see
    ''' ResizeRulesPanel).
    ''' </summary>
    Private filePanelH As Integer
    ''' <summary>
    ''' When True, preview runs turn Move, MoveAndRename and Rename actions into Create, ApplyWrites
    ''' is told to copy, and ApplySettings records only the last copy-to folder instead of the
    ''' library folder settings.
    ''' </summary>
    Private isCopyMode As Boolean
    Private originalSize As Drawing.Size
    Private layoutOffset As Integer
    Private ReadOnly isKeepFoldersSupported As Boolean
    Private taskIDReportProgress As Integer = 0

    ''' <summary>
    ''' One entry per file, in grid row order. This array and results are parallel and are sorted
    ''' together with Array.Sort(keys, items), so results(i) stays paired with actualFileIndices(i),
    ''' and the per-item callbacks can use one index for both.
    ''' </summary>
    Private actualFileIndices As FileEntry()
    Private results As StationDraft()
    Private filenamesAreUtf8 As Boolean
    ''' <summary>
    ''' User choice to leave files with missing tags out of the run. The chkSkipMissingTags handler
    ''' toggles it, and both the status mapping in RerunOrganisation and the filtering in Organise
    ''' read it.
    ''' </summary>
    Private filesTagMissing As Boolean
    ''' <summary>
    ''' True when target names are built under a rule folder and shown relative to it. False when
    ''' files are renamed in place, and then each category pattern's Folder is replaced with the
    ''' file's own directory during the preview.
    ''' </summary>
    Private separateFolderFilename As Boolean
    ''' <summary>
    ''' Copied from chkOverwrite in CollectPatterns. While True, the preview skips duplicate
    ''' detection for Create actions, and the value is passed to ApplyWrites.
    ''' </summary>
    Private overwriteExisting As Boolean = False
    ''' <summary>
    ''' Counted by OnItemFailed during a run. OrganiseCompleted closes the dialog with OK only when
    ''' this is still zero.
    ''' </summary>
    Private failureCount As Integer = 0
    Private hasMissingTags As Boolean = False
    ''' <summary>
    ''' Both flags are reset at the start of every preview run and set while results are examined;
    ''' btnOk_Click reads them to stop or to ask for confirmation.
    ''' </summary>
    Private hasDuplicates As Boolean = False

    ''' <summary>
    ''' Saved naming presets shown in cboPresets, in list order. ApplySettings inserts the most
    ''' recently used preset at index 0 and removes an older entry with the same folder and
    ''' description.
    ''' </summary>
    Private mappingRules As List(Of PathPattern)
    ''' <summary>
    ''' Pattern built from the first mapping row; ApplySettings uses it for the import naming
    ''' pattern and for the rules of a saved preset.
    ''' </summary>
    Private defaultSettings As PathPattern
    Private musicPattern As PathPattern
    Private audiobookPattern As PathPattern
    Private videoPattern As PathPattern
    Private podcastPattern As PathPattern
    ''' <summary>
    ''' Built from the trailing parts of the podcast template. Its Folder is replaced for each
    ''' episode whose feed has a non-empty FeedKind, so that episodes are placed under that feed
    ''' folder.
    ''' </summary>
    Private podcastFeedPattern As PathPattern
    ''' <summary>
    ''' Rule set built by CollectPatterns in Preferences mode. The preview uses it through
    ''' BuildView, and ApplySettings installs it as AppState.FolderRegistry.
    ''' </summary>
    Private ReadOnly folderRegistry As New MediaLibraryRegistry()

    ''' <summary>
    ''' One entry per mapping row on screen. The row's controls carry its index in their Tag, and
    ''' handlers use that index to find the row again.
    ''' </summary>
    Private ReadOnly groupBoxFiles As New List(Of MappingRow)()
    ''' <summary>
    ''' While True, OnResized skips ArrangeControls so that size changes made during programmatic
    ''' layout do not trigger a full rearrangement.
    ''' </summary>
    Private isLayoutChange As Boolean = False
    ''' <summary>
    ''' Set when the user toggles a file's check box and cleared at the end of each preview.
    ''' Organise reruns the preview synchronously when it is set, so that results match the current
    ''' checks.
    ''' </summary>
    Private needsRefresh As Boolean = True
    Private subsequentRunUpdateThread As Thread
    ''' <summary>
    ''' A mapping row is two text boxes tall plus 8 pixels. An exception row is one text box minus 1
    ''' pixel, which is also the wheel step of the rules panel.
    ''' </summary>
    Private ReadOnly mappingRowHeight As Integer = TextBoxControl.DefaultHeight * 2 + 8
    Private ReadOnly exceptionRowHeight As Integer = TextBoxControl.DefaultHeight - 1
    Private ReadOnly maxRulesPanelHeight As Integer
    ''' <summary>
    ''' Used in txtTemplate_Changed to hold back reruns for lists of 1024 files or more until typing
    ''' pauses.
    ''' </summary>
    Private ReadOnly refreshTimer As New System.Windows.Forms.Timer()
    ''' <summary>
    ''' Serialises preview runs, so only one thread at a time rebuilds results and changes the file
    ''' entries.
    ''' </summary>
    Private ReadOnly lockRerun As Object = New Object()
    Private ReadOnly scannedFolders As New HashSet(Of FolderPath)(PathComparer.Default)
    ''' <summary>
    ''' Caches shared across preview runs: scannedFolders records each destination folder already
    ''' listed, and existingFiles holds the files found there. Together they let duplicate checks
    ''' skip listing the same folder again.
    ''' </summary>
    Private ReadOnly existingFiles As New HashSet(Of FilePath2)(PathComparer2.Instance)

    Public Sub New(mode As MenuStyle)
        actionType = mode
        secondaryActionType = mode
        ' Import mode lets the rules panel grow without limit. Other modes cap it at 250 scaled
        ' pixels, and past that ResizeRulesPanel switches the panel to scrolling.
        maxRulesPanelHeight = If(mode = MenuStyle.Import, Integer.MaxValue, DisplayScale.ScaleValue(250))
        InitializeComponent()
        isKeepFoldersSupported = mode = MenuStyle.Import
        ' In Import mode the rows sit directly on this control and the keep-originals check box is
        ' added. Otherwise a vertically scrolling ScrollHost is added to hold the rows.
        If isKeepFoldersSupported Then
            dialogControls = Me.Controls
            itemKeepFolder = New CheckBoxControl2() With {.Text = Localiser.GetText("Org.ctl.490C7CFE", "copy files into library and keep the original files")}
            Me.Controls.Add(itemKeepFolder)
        Else
            btnAddRule.Font = Fonts.SmallFont
            filesPanel.IsLocked = False
            filesPanel.ScrollBarsMode = ScrollBars.Vertical
            filesPanel.FullWidthContent = True
            filesPanel.WheelScrollLines = exceptionRowHeight
            filesPanel.TabStop = False
            filesPanel.TabIndex = 10
            Me.Controls.Add(filesPanel)
            filesPanel.MarkSuppressed()
            dialogControls = filesPanel.Controls
        End If

        chkOverwrite._themeSet.Scheme = BarImageRenderer.SkinColors.DialogTheme.HeaderScheme
        lblDuplicates._themeSet.Scheme = BarImageRenderer.SkinColors.DialogTheme.LabelScheme
        lblInfo._themeSet.Scheme = BarImageRenderer.SkinColors.DialogTheme.LabelScheme
        cboPresets.DropDownWidth = DisplayScale.ScaleHorizontal(400)

        checkColumn.Caption = ""
        checkColumn.SetFixedWidth(CheckBoxControl2.TextInset)
        origFilenameStyle.Name = "sourceFilenameColumn"
        origFilenameStyle.Caption = "original filename"
        origFilenameStyle.Width = 171
        newFilenameStyle.Name = "destFilenameColumn"
        newFilenameStyle.Caption = "new filename"
        newFilenameStyle.Width = 263
        statusStyle.Name = "statusColumn"
        statusStyle.Caption = "status"
        statusStyle.Width = 96

        FilesGridView.Columns = New GridControlBase.ListColumn() {checkColumn, origFilenameStyle, newFilenameStyle, statusStyle}
        ' The grid holds no data of its own: it calls GetCellText for cell text, GetCellValue for
        ' the check state and SetCellValue when a check changes, each indexed by row in
        ' actualFileIndices.
        FilesGridView.SetCallbacks(New RangeLabelHandler(AddressOf GetCellText), New IndexPredicate(AddressOf GetCellValue), New IndexedBoolHandler(AddressOf SetCellValue))

        Localiser.ApplyTranslations("Org", Me.Controls)

        btnKeyMappings.Font = Fonts.SmallFont
        lblDuplicates.Font = Fonts.BoldFont
        btnYes.ApplyButtonType(ArrangeMode.Save)
        btnOk.ApplyButtonLayout(ArrangeMode.Proceed)
        btnCancel.ApplyButtonType(ArrangeMode.Cancel)

        errFolderName.SetIconAlignment(chkToFolder, ErrorIconAlignment.MiddleRight)

        cboPresets.AddSelectedIndexChangedHandler(New EventHandler(AddressOf cboPresets_SelectedIndexChanged))
        AddHandler btnEditPresets.Click, AddressOf btnEditPresets_Click
        AddHandler chkToFolder.Click, AddressOf chkToFolder_Click
        AddHandler chkRename.Click, AddressOf chkRename_Click
        ' isLayoutChange stops the resizes caused by AddMappingRow from running ArrangeControls.
        ' The panel is then scrolled to filePanelH, the bottom of its content, so the new row is
        ' visible. Finally resets the flag even if adding the row throws.
        AddHandler btnAddRule.Click, Sub(sender As Object, e As EventArgs)
                                         isLayoutChange = True
                                         Try
                                             AddMappingRow(MediaKind.None, Nothing)
                                             filesPanel.VerticalScrollPosition = filePanelH
                                         Finally
                                             isLayoutChange = False
                                         End Try
                                     End Sub
        FilesGridView.AddEditStartingHandler(New ModelChangedHandler(AddressOf FilesGridView_EditStarting))
        FilesGridView.AddEditEndedHandler(New ModelChangedHandler(AddressOf FilesGridView_EditEnded))
        FilesGridView.AddItemCheckHandler(New ItemCheckEventHandler(AddressOf FilesGridView_ItemCheck))
        FilesGridView.AddColumnsResizedHandler(New GridControlBase.ColumnsResizedHandler(AddressOf FilesGridView_ColumnsResized))
        AddHandler btnKeyMappings.Click, AddressOf btnKeyMappings_Click
        AddHandler chkOverwrite.Click, AddressOf chkOverwrite_Click
        AddHandler refreshTimer.Tick, AddressOf timer_Tick
        ' Changes filesTagMissing without a new preview run. Only Pending entries whose flags
        ' contain TagsMissing move to the TagsMissing status, and turning the option off returns
        ' every TagsMissing entry to Pending. In Organise and Podcasts modes the choice is also
        ' saved to OrganisationSettings.
        AddHandler chkSkipMissingTags.Click, Sub(sender As Object, e As EventArgs)
                                                 filesTagMissing = Not filesTagMissing
                                                 If actionType = MenuStyle.Organise OrElse actionType = MenuStyle.Podcasts Then
                                                     OrganisationSettings.SkipReorganiseMissingTags = filesTagMissing
                                                 End If
                                                 If filesTagMissing Then
                                                     For i As Integer = 0 To actualFileIndices.Length - 1
                                                         If actualFileIndices(i)._status = FileStatus.Pending AndAlso (actualFileIndices(i)._flags And Level.TagsMissing) = Level.TagsMissing Then
                                                             actualFileIndices(i)._status = FileStatus.TagsMissing
                                                         End If
                                                     Next
                                                 Else
                                                     For i As Integer = 0 To actualFileIndices.Length - 1
                                                         If actualFileIndices(i)._status = FileStatus.TagsMissing Then
                                                             actualFileIndices(i)._status = FileStatus.Pending
                                                         End If
                                                     Next
                                                 End If
                                                 ' Status is the primary sort key, so rows move after
                                                 ' a status change. Sorting keys and results together
                                                 ' keeps the two arrays paired.
                                                 Array.Sort(actualFileIndices, results, New FileEntryComparer())
                                                 FilesGridView.Refresh()
                                             End Sub
        AddHandler btnYes.Click, AddressOf btnYes_Click
        AddHandler btnOk.Click, AddressOf btnOk_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
    End Sub

    Public Overrides Sub OnDialogActivated()
        ' Enter presses btnYes in Preferences mode and btnOk in every other mode. Focus goes to
        ' the first row's folder box when at least one row exists.
        dialog.AcceptButton = If(secondaryActionType = MenuStyle.Preferences, btnYes, btnOk)
        dialog.CancelButton = btnCancel
        If groupBoxFiles.Count > 0 Then
            groupBoxFiles(0)._folderBox.FocusControl()
        End If
        ' btnOk_Click hides the dialog only when it is not modal; here the minimise option is
        ' disabled when the dialog is modal.
        If dialog.Modal Then
            chkMinimise.SetEnabled(False)
        End If
    End Sub

    Public Overrides Function HasChanges() As Boolean
        Return MyBase.HasChanges()
    End Function

    ''' <summary>
    ''' Only Preferences mode passes the dirty state to the base class. Calls in the other modes are
    ''' ignored, so editing rules there does not mark the page as changed.
    ''' </summary>
    Public Overrides Sub SetDirty(value As Boolean)
        If secondaryActionType = MenuStyle.Preferences Then
            MyBase.SetDirty(value)
        End If
    End Sub

    ''' <summary>
    ''' Disables each direct child that is a TooltipControl except the grid, OK and Cancel. Cancel
    ''' stays usable during the run, and the grid keeps showing progress.
    ''' </summary>
    Private Sub DisableControls()
        For Each control As Control In Me.Controls
            Dim themed As TooltipControl = TryCast(control, TooltipControl)
            If themed IsNot Nothing AndAlso themed IsNot FilesGridView AndAlso themed IsNot btnOk AndAlso themed IsNot btnCancel Then
                themed.EnabledFlag = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds cboPresets from mappingRules and then selects index. Each item is the preset
    ''' folder, shortened with a path ellipsis to fit the width left after the description and a 22
    ''' pixel margin, followed by the description. A preset with an empty folder shows only its
    ''' description.
    ''' </summary>
    Private Sub HandleSortOrderHistory(index As Integer)
        cboPresets.BeginUpdate()
        cboPresets.ClearItems()
        Dim name As String
        Dim preset As PathPattern
        Dim description As String
        Dim cut, descriptionWidth As Integer
        For Each preset In mappingRules
            description = preset.Describe()
            descriptionWidth = TextRenderer.MeasureText(description, cboPresets.Font, Drawing.Size.Empty).Width
            If preset.Folder.IsEmpty() Then
                name = ""
            Else
                ' TextFormatFlags.ModifyString writes the shortened text into the string it is
                ' given, so a copy is measured to leave the preset's own folder text unchanged.
                name = String.Copy(CType(preset.Folder, String))
                TextRenderer.MeasureText(name, cboPresets.Font, New Drawing.Size(cboPresets.ItemWidth - descriptionWidth - 22, 0), TextFormatFlags.ModifyString Or TextFormatFlags.PathEllipsis)
                ' After the in-place change, the shortened text ends at the first NUL character,
                ' and everything from that character on is dropped.
                cut = name.IndexOf(ChrW(0))
                If cut <> -1 Then
                    name = name.Substring(0, cut)
                End If
            End If
            cboPresets.AddItem(name & description)
        Next
        ' Always the last item. cboPresets_SelectedIndexChanged ignores the last index, so
        ' selecting this entry changes no row.
        cboPresets.AddItem(Localiser.GetText("Org.msg.<FNP", "<New File Naming Preset>"))
        cboPresets.SelectedIndex = index
        cboPresets.EndUpdate()
    End Sub

    ''' <summary>
    ''' Turns a TrackFileNamer rule into a PlaylistRef that uses its folder and marks it as loaded.
    ''' When the rule's template has no nodes, the result gets an empty template and an empty
    ''' exception list. Otherwise it takes the nodes and a new list built from the rules.
    ''' </summary>
    Private Function GetAlbumFolderConfigResults(rule As TrackFileNamer) As PlaylistRef
        Dim settings As New PlaylistRef() With {
            .Enabled = rule.IsEnabled,
            .UseFolder = True,
            .IsLoaded = True,
            .DriveRoot = rule.TagProvider,
            .CurrentPlaylist = rule.DefaultTags.Folder}
        If rule.DefaultTags.Nodes.Length = 0 Then
            settings.NameTemplate = New TagValue() {}
            settings.Exceptions = New List(Of ItemBox)()
        Else
            settings.NameTemplate = rule.DefaultTags.Nodes
            settings.Exceptions = New List(Of ItemBox)(rule.DefaultTags.Rules)
        End If
        Return settings
    End Function

    ''' <summary>
    ''' Column 1 shows the source path, relative to the matched rule folder when
    ''' separateFolderFilename is set and a pattern matched. Column 2 shows the user's custom name
    ''' before the computed name, and an empty computed name as "&lt;no change&gt;". Column 3 shows
    ''' a status message. Cases not handled fall through to an empty string.
    ''' </summary>
    Private Function GetCellText(row As Integer, column As Integer) As String
        Dim entry As FileEntry
        Select Case column
            Case 1
                entry = actualFileIndices(row)
                Return CType(If(separateFolderFilename AndAlso entry._pattern IsNot Nothing, entry._sourcePath.GetRelativeTo(entry._pattern.Folder), entry._sourcePath), String)
            Case 2
                entry = actualFileIndices(row)
                Select Case entry._status
                    Case FileStatus.Ignored
                    Case FileStatus.Pending
                        If entry._targetName IsNot Nothing Then
                            If entry._customName Is Nothing Then
                                If String.IsNullOrEmpty(entry._targetName) Then
                                    Return Localiser.GetText("Org.msg.<nch", "<no change>")
                                End If
                                Return entry._targetName
                            End If
                            Return entry._customName
                        End If
                    Case FileStatus.Duplicate, FileStatus.Failed
                        Return entry._targetName
                    Case FileStatus.TagsMissing
                        If Not String.IsNullOrEmpty(entry._targetName) Then
                            Return entry._targetName
                        End If
                End Select
            Case 3
                entry = actualFileIndices(row)
                Select Case entry._status
                    Case FileStatus.Pending
                        If entry._statusText IsNot Nothing Then
                            Return entry._statusText
                        End If
                    Case FileStatus.NotLocated
                        Return Localiser.GetText("Org.msg.nolo", "not located")
                    Case FileStatus.NotOnComputer
                        Return Localiser.GetText("Org.msg.noonco", "not on computer")
                    Case FileStatus.DeviceNotSupported
                        Return Localiser.GetText("Org.msg.denosu", "device not supported")
                    Case FileStatus.NoRule
                        Dim content As String
                        Select Case entry._fileInfo.Category
                            Case MediaKind.AudioBook
                                content = Localiser.GetText("Sys.ctl.EEB27990", "audiobooks")
                            Case MediaKind.Video
                                content = Localiser.GetText("Sys.ctl.758400CD", "video")
                            Case Else
                                content = Localiser.GetText("Org.msg.music", "music")
                        End Select
                        Dim root As String = entry._fileInfo.Path.GetDirectory().GetRoot()
                        ' The category text is converted to proper case and the last character of
                        ' the root is dropped. For a video file on a drive whose root is "E:\",
                        ' the cell reads "no Video rule for E:".
                        Return String.Format(Localiser.GetText("Org.msg.norudef0", "no {0} rule for {1}"), StrConv(content, VbStrConv.ProperCase), root.Substring(0, root.Length - 1))
                    Case FileStatus.Duplicate
                        Return Localiser.GetText("Org.msg.duplicate", "duplicate")
                    Case FileStatus.NoChange
                        Return Localiser.GetText("Org.msg.noch", "no change")
                    Case FileStatus.TagsMissing, FileStatus.Failed
                        Return entry._statusText
                End Select
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Podcast rows always show as checked. Other rows show their own check only while Pending, and
    ''' any other status shows unchecked whatever _isChecked holds.
    ''' </summary>
    Private Function GetCellValue(row As Integer) As Boolean
        If secondaryActionType = MenuStyle.Podcasts Then Return True
        Dim status As FileStatus = actualFileIndices(row)._status
        If status = FileStatus.Pending Then
            Return actualFileIndices(row)._isChecked
        Else
            Return False
        End If
    End Function

    Private Sub SetCellValue(row As Integer, value As Boolean)
        actualFileIndices(row)._isChecked = value
    End Sub

    ''' <summary>
    ''' Draws a separator 15 pixels above the OK button, from 5 to width minus 10 scaled pixels. Its
    ''' colour is an even blend of the separator border colour and the panel background.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim pen As New Pen(ColorScheme.Blend(BarImageRenderer.SkinColors.DialogTheme.SeparatorTheme.Scheme.BorderColor, BarImageRenderer.SkinColors.PanelTheme.Scheme.BackColor, 0.5))
        Try
            e.Graphics.DrawLine(pen, DisplayScale.ScaleTable(5), btnOk.TopEdge - 15, Me.Width - DisplayScale.ScaleTable(10), btnOk.TopEdge - 15)
        Finally
            pen.Dispose()
        End Try
    End Sub

    Protected Overrides Sub OnResized()
        ' Layout code sets isLayoutChange around its own size changes, so only outside resizes
        ' rearrange the controls. The control is repainted either way so the separator line
        ' follows the buttons.
        If Not isLayoutChange Then
            ArrangeControls()
        End If
        Me.Invalidate()
    End Sub

    Private Sub btnYes_Click(sender As Object, e As EventArgs)
        ' Saves the settings without adding a naming preset and closes with Yes.
        ApplySettings(False)
        RaiseDialogResult(DialogResult.Yes)
    End Sub

    ''' <summary>
    ''' Import mode only collects the patterns, saves them and closes; no files are processed.
    ''' Preferences mode first reruns the preview synchronously with the folder registry and stops
    ''' when duplicates are found. Organise and Podcasts modes go on to check for missing tags,
    ''' confirm with the user, lock the form and start Organise on a background task.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As EventArgs)
        Dim mode As MenuStyle = actionType
        If mode <> MenuStyle.Preferences Then
            If mode = MenuStyle.Import Then
                CollectPatterns()
                ApplySettings(True)
                RaiseDialogResult(DialogResult.OK)
                Return
            End If
        Else
            ' The increment makes OnOrganisationReady ignore any background preview still running.
            ' The synchronous run then leaves hasDuplicates and hasMissingTags current for the
            ' checks below.
            updateGeneration += 1
            RerunOrganisation(updateGeneration, False)
            If hasDuplicates Then Return
        End If
        ' The question depends on the skip option: skipped files are left out of the run, and the
        ' others are organised with generic values for the missing tags. The run continues only
        ' when the dialog returns Yes.
        If hasMissingTags Then
            If filesTagMissing Then
                If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Org.msg.Oomoyfhtm-", "One or more of your files has tags missing - these files have been excluded and will NOT be re-organised. Do you want to proceed?"), MessageBoxButtons.OKCancel, DialogResult.No) <> DialogResult.Yes Then
                    Return
                End If
            ElseIf MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Org.msg.Oomoyfhtm-.2", "One or more of your files has tags missing - these files will be re-organised using default generic values for the missing tags. Do you want to proceed?"), MessageBoxButtons.OKCancel, DialogResult.No) <> DialogResult.Yes Then
                Return
            End If
        End If
        Me.Cursor = Cursors.WaitCursor
        IsOrganising = True
        ApplySettings(True)
        btnOk.EnabledFlag = False
        DisableControls()
        ' The rest of the form shows a wait cursor during the run, while Cancel keeps the default
        ' cursor and gets the cancel caption.
        DirectCast(btnCancel, TooltipControl).Cursor = Cursors.Default
        btnCancel.Text = Localiser.CancelText
        ' With minimise ticked, the main form is brought to the front, and a non-modal dialog is
        ' also hidden. OrganiseCompleted makes the dialog visible again when the run ends with
        ' errors.
        If chkMinimise.Checked Then
            Program.GetActiveForm().Activate()
            If Not dialog.Modal Then
                dialog.Visible = False
                Program.GetActiveForm().Activate()
            End If
        End If
        ' Organise runs on the background task with the dialog passed to it. OrganiseCompleted
        ' receives Organise's Boolean result as its success argument.
        taskIDReportProgress = BackgroundRunner.StartTask(New FilterHandler(AddressOf Organise), Nothing, New BoolChangedHandler(AddressOf OrganiseCompleted), Nothing, Nothing, False, dialog, Nothing)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        ' During a run, taskbar progress is reset before the dialog closes, because
        ' OrganiseCompleted will not close it in this case.
        If IsOrganising Then
            TaskbarIntegration.ScheduleProgressReset(False, True)
        End If
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

    Public Overrides Function ConfirmChanges() As Boolean
        ApplySettings(False)
        Return True
    End Function

    ''' <summary>
    ''' Copies form state into persistent settings for the current mode. addToPresetsList is True
    ''' only from btnOk, so the Yes button and ConfirmChanges save settings without recording a
    ''' naming preset. SetDirty(False) at the end clears the dirty state, which affects only
    ''' Preferences mode.
    ''' </summary>
    Private Sub ApplySettings(addToPresetsList As Boolean)
        Dim folders As PlaylistRef = Nothing
        Dim pattern As PathPattern
        Select Case actionType
            Case MenuStyle.Import
                overwriteExisting = False
                ' Import settings take the first row's pattern: folder, template parts and
                ' exception rules. They also store whether original files are kept.
                AppState.ServiceHub.ImportSettings.NamingPattern.Folder = defaultSettings.Folder
                AppState.ServiceHub.ImportSettings.NamingPattern.SetParts(defaultSettings.Nodes, True)
                AppState.ServiceHub.ImportSettings.NamingPattern.Rules = defaultSettings.Rules
                AppState.ServiceHub.ImportSettings.KeepOriginals = itemKeepFolder.Checked
            Case MenuStyle.Preferences
                overwriteExisting = False
                AppState.ServiceHub.ReorganiseMissingTags = Not chkSkipMissingTags.Checked
                AppState.ServiceHub.CleanupFolders = chkCleanupFolders.Checked
                AppState.ServiceHub.MovePdfFiles = chkMovePdf.Checked
                AppState.FolderRegistry = folderRegistry
            Case Else
                OrganisationSettings.CleanupFolders = chkCleanupFolders.Checked
                OrganisationSettings.MovePdfFiles = chkMovePdf.Checked
                If actionType <> MenuStyle.Podcasts Then
                    If chkAddToLibrary.EnabledFlag Then
                        OrganisationSettings.AddManualOrganisedToLibrary = chkAddToLibrary.Checked
                    End If
                    ' Rows are visited from last to first. When several rows share a category, the
                    ' first row's values are written last and are the ones kept. After the loop,
                    ' folders refers to row 0's category settings.
                    For i As Integer = groupBoxFiles.Count - 1 To 0 Step -1
                        ' Combo index 1 means audiobooks and 2 means video; any other index,
                        ' including the podcast index 3, writes to the music settings.
                        Select Case groupBoxFiles(i)._categoryCombo.SelectedIndex
                            Case 1
                                folders = OrganisationSettings.AudiobooksFolders
                                pattern = audiobookPattern
                            Case 2
                                folders = OrganisationSettings.VideoFolders
                                pattern = videoPattern
                            Case Else
                                folders = OrganisationSettings.MusicFolders
                                pattern = musicPattern
                        End Select
                        If isCopyMode Then
                            OrganisationSettings.LastCopyToDirectory = pattern.Folder
                        Else
                            folders.UseFolder = chkToFolder.Checked
                            ' A folder equal to the library root joined with the category's
                            ' default subfolder is stored as empty. The saved setting then follows
                            ' the library root rather than a fixed path.
                            If pattern.Folder = FolderPath.Combine(AppState.LibraryRoot, folders.DefaultSubFolder) Then
                                folders.CurrentPlaylist = FolderPath.Empty
                            Else
                                folders.CurrentPlaylist = pattern.Folder
                            End If
                            folders.IsLoaded = chkRename.Checked
                        End If
                        folders.NameTemplate = pattern.Nodes
                        folders.Exceptions = New List(Of ItemBox)(pattern.Rules)
                    Next
                    ' A preset is recorded only when both moving to a folder and renaming are
                    ' ticked. It is built from row 0's resolved folder and template, with the
                    ' default pattern's rules. At most one older entry with the same folder and a
                    ' description equal without regard to case is removed first, so the preset
                    ' moves to the top instead of appearing twice.
                    If addToPresetsList AndAlso chkToFolder.Checked AndAlso chkRename.Checked Then
                        Dim preset As New PathPattern(folders.ResolvePlaylist(), folders.NameTemplate, False) With {.Rules = defaultSettings.Rules}
                        Dim description As String = DirectCast(preset, NamingTemplate).ToString()
                        For j As Integer = 0 To mappingRules.Count - 1
                            Dim existing As PathPattern = mappingRules(j)
                            If existing.Folder = preset.Folder AndAlso String.Compare(DirectCast(existing, NamingTemplate).ToString(), description, StringComparison.OrdinalIgnoreCase) = 0 Then
                                mappingRules.RemoveAt(j)
                                Exit For
                            End If
                        Next
                        mappingRules.Insert(0, preset)
                        SaveMappingRules()
                    End If
                End If
                Settings.AutoMinimiseForm = chkMinimise.Checked
        End Select
        SetDirty(False)
    End Sub

    Private Sub UpdateOkEnabled()
        ' OK is enabled when at least one of moving and renaming is ticked.
        btnOk.EnabledFlag = chkToFolder.Checked OrElse chkRename.Checked
    End Sub

    ''' <summary>
    ''' Resets every entry to its baseline before a new preview, except in Import mode. Missing
    ''' files become NotLocated, files on remote paths become NotOnComputer, and files whose
    ''' identity is unsupported become DeviceNotSupported; these three are unchecked. All other
    ''' files are checked and Pending, so earlier unchecks by the user are lost.
    ''' </summary>
    Private Sub ResetFileStatuses()
        If actionType <> MenuStyle.Import Then
            For i As Integer = 0 To actualFileIndices.Length - 1
                Dim entry As FileEntry = actualFileIndices(i)
                If entry._fileInfo.IsMissing() Then
                    entry._isChecked = False
                    entry._status = FileStatus.NotLocated
                ElseIf entry._sourcePath.GetPathKind() = FileKind2.Remote Then
                    entry._isChecked = False
                    entry._status = FileStatus.NotOnComputer
                ElseIf entry._fileInfo.GetFileIdentity().IsUnsupported Then
                    entry._isChecked = False
                    entry._status = FileStatus.DeviceNotSupported
                Else
                    entry._isChecked = True
                    entry._status = FileStatus.Pending
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Preview path for edits in every mode except Import. OK and the duplicates label stay
    ''' disabled until OnOrganisationReady runs for this generation. A running preview thread is
    ''' stopped before patterns are collected again and a new asynchronous run starts.
    ''' </summary>
    Private Sub RerunOrganisation()
        If actionType <> MenuStyle.Import Then
            btnOk.EnabledFlag = False
            lblDuplicates.SetEnabled(False)
            If subsequentRunUpdateThread IsNot Nothing AndAlso subsequentRunUpdateThread.IsAlive Then
                subsequentRunUpdateThread.Abort()
            End If
            CollectPatterns()
            updateGeneration += 1
            RerunOrganisation(updateGeneration, True)
        End If
    End Sub

    ''' <summary>
    ''' Builds the rules the preview and the run use from the rows on screen. Every branch ends by
    ''' copying chkOverwrite into overwriteExisting.
    ''' </summary>
    Private Sub CollectPatterns()
        If actionType = MenuStyle.Preferences Then
            ' BuildPattern reads separateFolderFilename, so it has to be set before any row is
            ' turned into a pattern.
            separateFolderFilename = True
            Dim musicRules As New List(Of TrackFileNamer)()
            Dim audiobookRules As New List(Of TrackFileNamer)()
            Dim videoRules As New List(Of TrackFileNamer)()
            For i As Integer = 0 To groupBoxFiles.Count - 1
                Dim row As MappingRow = groupBoxFiles(i)
                ' Rows without a source drive are skipped. A row with both a folder and a template
                ' gets a full pattern. A row with only a folder gets an empty pattern, and a row
                ' with no folder is left out.
                If row._sourceBox.Text.Length > 0 Then
                    Dim rule As New TrackFileNamer() With {.IsEnabled = row._enabledCheck.Checked, .TagProvider = New FolderPath(row._sourceBox.Text)}
                    If row._folderBox.Text.Length > 0 AndAlso row._renameBox.Text.Length > 0 Then
                        rule.DefaultTags = BuildPattern(row)
                    Else
                        If row._folderBox.Text.Length = 0 Then
                            Continue For
                        End If
                        rule.DefaultTags = New PathPattern()
                        Dim folder As New FolderPath(row._folderBox.Text)
                        ' The empty pattern takes the row's folder only when that folder equals
                        ' the first row's folder; otherwise Folder keeps the value PathPattern
                        ' starts with.
                        If folder = New FolderPath(groupBoxFiles(0)._folderBox.Text) Then
                            rule.DefaultTags.Folder = folder
                        End If
                        rule.DefaultTags.Nodes = New TagValue() {}
                        rule.DefaultTags.Rules = New ItemBox() {}
                    End If
                    Select Case row._categoryCombo.SelectedIndex
                        Case 1
                            ' The first rule for a category is kept even when disabled, and later
                            ' rules only when enabled. With two music rows, disabled then enabled,
                            ' both are kept; with enabled then disabled, only the first is kept.
                            If audiobookRules.Count = 0 OrElse rule.IsEnabled Then
                                audiobookRules.Add(rule)
                            End If
                        Case 2
                            If videoRules.Count = 0 OrElse rule.IsEnabled Then
                                videoRules.Add(rule)
                            End If
                        Case Else
                            If musicRules.Count = 0 OrElse rule.IsEnabled Then
                                musicRules.Add(rule)
                            End If
                    End Select
                End If
            Next
            ' A category with no rule from the form keeps the rules from the current AppState
            ' registry.
            If musicRules.Count = 0 Then
                folderRegistry.MusicItems = AppState.FolderRegistry.MusicItems
            Else
                folderRegistry.MusicItems = musicRules.ToArray()
            End If
            If audiobookRules.Count = 0 Then
                folderRegistry.AudioBookItems = AppState.FolderRegistry.AudioBookItems
            Else
                folderRegistry.AudioBookItems = audiobookRules.ToArray()
            End If
            If videoRules.Count = 0 Then
                folderRegistry.VideoItems = AppState.FolderRegistry.VideoItems
            Else
                folderRegistry.VideoItems = videoRules.ToArray()
            End If
        Else
            ' Import mode and ticked to-folder build names under a rule folder. Otherwise each
            ' file is renamed inside its own directory.
            separateFolderFilename = actionType = MenuStyle.Import OrElse chkToFolder.Checked
            For i As Integer = 0 To groupBoxFiles.Count - 1
                Dim row As MappingRow = groupBoxFiles(i)
                Dim pattern As PathPattern = BuildPattern(row)
                ' One pattern per category, chosen by combo index: 3 podcast, 2 video, 1
                ' audiobook, otherwise music. When several rows pick the same category, the last
                ' row's pattern is the one kept.
                Select Case row._categoryCombo.SelectedIndex
                    Case 3
                        podcastPattern = pattern
                        ' The feed pattern reuses the trailing parts of the podcast template. Its
                        ' folder is filled in per episode in RerunOrganisation.
                        podcastFeedPattern = New PathPattern(PathPattern.GetTrailingParts(pattern.Nodes), False)
                    Case 2
                        videoPattern = pattern
                    Case 1
                        audiobookPattern = pattern
                    Case Else
                        musicPattern = pattern
                End Select
                If i = 0 Then
                    defaultSettings = pattern
                End If
            Next
        End If
        overwriteExisting = chkOverwrite.Checked
    End Sub

    ''' <summary>
    ''' Parses the row's template text and builds a PathPattern from the row's folder, the rename
    ''' tick and the file name encoding flag. Only enabled exception rows whose cached template has
    ''' at least one node become exceptions. The nodes come from the PathPattern kept in the value
    ''' box Tag, and the criteria from the criteria button Tag.
    ''' </summary>
    Private Function BuildPattern(row As MappingRow) As PathPattern
        Dim nodes As TagValue() = NamingTemplate.ParseNodes(row._renameBox.Text.Trim())
        Dim pattern As New PathPattern(separateFolderFilename, CType(New FolderPath(row._folderBox.Text), String), chkRename.Checked, nodes, filenamesAreUtf8)
        Dim exceptions As New List(Of ItemBox)()
        For i As Integer = 0 To row._exceptions.Count - 1
            Dim exceptionRow As ExceptionRow = row._exceptions(i)
            If exceptionRow._enabledToggle.Checked Then
                Dim exceptionNodes As TagValue() = DirectCast(exceptionRow._valueBox.Tag, PathPattern).Nodes
                If exceptionNodes.Length > 0 Then
                    exceptions.Add(New ItemBox(DirectCast(exceptionRow._criteriaButton.Tag, PlaylistCriteria), exceptionNodes, filenamesAreUtf8))
                End If
            End If
        Next
        pattern.Rules = exceptions.ToArray()
        Return pattern
    End Function

    ''' <summary>
    ''' Computes a proposed write for every file under lockRerun in three passes: build results,
    ''' mark duplicate targets, then map each result to a row status. Both arrays are sorted at the
    ''' end. With runAsync False the work runs on the calling thread and no UI notification follows
    ''' on success, which is how btnOk_Click and Organise use it.
    ''' </summary>
    Private Sub RerunOrganisation(generation As Integer, runAsync As Boolean)
        Dim work As New ThreadStart(
            Sub()
                Try
                    SyncLock lockRerun
                        AppState.AggregateFunctions.Reset()
                        hasMissingTags = False
                        hasDuplicates = False
                        ' In VB the bound is the last index, so Length - 1 gives one slot per
                        ' file, and no files gives a bound of -1 and an empty array.
                        results = New StationDraft(actualFileIndices.Length - 1) {}
                        For i As Integer = 0 To actualFileIndices.Length - 1
                            Dim file As MediaFile = actualFileIndices(i)._fileInfo
                            ' Preferences mode resolves each file through the folder registry by
                            ' category. The other modes pick the category pattern and call
                            ' BuildWriteResult.
                            If actionType = MenuStyle.Preferences Then
                                results(i) = folderRegistry.BuildView(file, file.Category)
                            Else
                                Dim pattern As PathPattern
                                Select Case file.Category
                                    Case MediaKind.Podcast
                                        pattern = podcastPattern
                                        Dim episode As PlaylistEntry = TryCast(file, PlaylistEntry)
                                        If episode IsNot Nothing Then
                                            Dim feed As PodcastFeed = SubscriptionManager.FindById(episode.TrackNumber)
                                            ' The same podcastFeedPattern object serves every such
                                            ' episode. Its Folder is set to that episode's feed
                                            ' folder just before BuildWriteResult is called for
                                            ' the episode.
                                            If feed IsNot Nothing AndAlso Not feed.FeedKind.IsEmpty() Then
                                                podcastFeedPattern.Folder = feed.FeedKind
                                                pattern = podcastFeedPattern
                                            End If
                                        End If
                                    Case MediaKind.Video
                                        pattern = videoPattern
                                    Case MediaKind.AudioBook
                                        pattern = audiobookPattern
                                    Case Else
                                        pattern = musicPattern
                                End Select
                                ' When renaming in place, the shared category pattern's Folder is
                                ' set to this file's directory before the result is built.
                                If Not separateFolderFilename Then
                                    pattern.Folder = file.Path.GetDirectory()
                                End If
                                results(i) = TrackFileNamer.BuildWriteResult(file, MediaKind.None, pattern, True)
                            End If
                        Next

                        ' Second pass over the results. In copy mode, moves and renames become
                        ' Create. A custom name from the grid editor forces a Create to that path
                        ' and is not checked for duplicates. Other Create results are checked only
                        ' while overwriting is off.
                        Dim targets As New Dictionary(Of FilePath2, StationDraft)(results.Length)
                        For i As Integer = 0 To actualFileIndices.Length - 1
                            Dim result As StationDraft = results(i)
                            If isCopyMode Then
                                Dim action As Flag = result.Action
                                If (action = Flag.Move OrElse action = Flag.MoveAndRename) OrElse action = Flag.Rename Then
                                    result.Action = Flag.Create
                                End If
                            End If
                            If actualFileIndices(i)._customName IsNot Nothing Then
                                result.Destination = CType(actualFileIndices(i)._customName, FilePath2)
                                result.Action = Flag.Create
                            ElseIf result.Action = Flag.Create AndAlso Not overwriteExisting Then
                                Dim existing As StationDraft = Nothing
                                ' The first result aiming at a destination registers it in
                                ' targets. A later result with the same destination marks both
                                ' itself and the registered one as Duplicate. For example, two
                                ' tracks that both resolve to "Album\01 Intro.mp3" are both
                                ' marked, and Organise then skips both.
                                If Not targets.TryGetValue(result.Destination, existing) Then
                                    targets.Add(result.Destination, result)
                                    If result.Action = Flag.Create AndAlso result.Destination <> result.Url Then
                                        ' The destination folder is listed at most once per
                                        ' instance. After that, a Create whose target already
                                        ' exists on disk is marked Duplicate, unless the target
                                        ' equals the source path.
                                        Dim folder As FolderPath = result.Destination.GetDirectory()
                                        If scannedFolders.Add(folder) Then
                                            For Each existingPath As FilePath2 In FileServices.FileServices.FileSearch.EnumerateFiles(folder, Nothing, FileServices.SearchOption.TopDirectoryOnly, False)
                                                existingFiles.Add(existingPath)
                                            Next
                                        End If
                                        If existingFiles.Contains(result.Destination) Then
                                            hasDuplicates = True
                                            result.Status = result.Status Or Level.Duplicate
                                        End If
                                    End If
                                Else
                                    hasDuplicates = True
                                    result.Status = result.Status Or Level.Duplicate
                                    existing.Status = existing.Status Or Level.Duplicate
                                End If
                            End If
                        Next

                        ' Third pass: copies each result's matched pattern and status bits into
                        ' its entry. Unselected entries get action None, so they are not written,
                        ' and they keep their current status.
                        For i As Integer = 0 To actualFileIndices.Length - 1
                            Dim result As StationDraft = results(i)
                            Dim entry As FileEntry = actualFileIndices(i)
                            entry._pattern = result.Tags
                            entry._flags = result.Status
                            If Not entry.IsSelectedForRun() Then
                                result.Action = Flag.None
                            Else
                                ' Without status bits, a row is Pending when there is something to
                                ' do and NoChange when there is nothing. With bits set, the
                                ' priority is NoRule, then Unchanged, then Duplicate, then
                                ' TagsMissing, then Missing. For example, Duplicate plus
                                ' TagsMissing shows Duplicate, but hasMissingTags is still set.
                                If result.Status = Level.None Then
                                    If result.Action <> Flag.None Then
                                        entry._status = FileStatus.Pending
                                    Else
                                        entry._status = FileStatus.NoChange
                                    End If
                                    entry._statusText = Nothing
                                Else
                                    If (result.Status And Level.TagsMissing) = Level.TagsMissing Then
                                        hasMissingTags = True
                                    End If
                                    If (result.Status And Level.NoRule) = Level.NoRule Then
                                        entry._status = FileStatus.NoRule
                                    ElseIf (result.Status And Level.Unchanged) = Level.Unchanged Then
                                        entry._status = FileStatus.NoChange
                                    ElseIf (result.Status And Level.Duplicate) = Level.Duplicate Then
                                        entry._status = FileStatus.Duplicate
                                    ElseIf (result.Status And Level.TagsMissing) = Level.TagsMissing Then
                                        ' A missing-tags result shows TagsMissing only while the
                                        ' skip option is on. Otherwise its action decides between
                                        ' Pending and NoChange.
                                        If filesTagMissing Then
                                            entry._status = FileStatus.TagsMissing
                                        ElseIf result.Action <> Flag.None Then
                                            entry._status = FileStatus.Pending
                                        Else
                                            entry._status = FileStatus.NoChange
                                        End If
                                    ElseIf (entry._flags And Level.Missing) = Level.Missing Then
                                        entry._status = FileStatus.NotLocated
                                    End If
                                    entry._statusText = result.Message
                                End If
                                ' The shown target name is relative to the matched rule folder, or
                                ' to the source file's own directory when renaming in place.
                                If separateFolderFilename Then
                                    If result.Tags IsNot Nothing Then
                                        entry._targetName = CType(result.Destination.GetRelativeTo(result.Tags.Folder), String)
                                    End If
                                Else
                                    entry._targetName = CType(result.Destination.GetRelativeTo(result.Station.Path.GetDirectory()), String)
                                End If
                                If runAsync Then
                                    FilesGridView.RefreshItem(i)
                                End If
                            End If
                        Next
                        ' Sorting moves rows, which is why OnOrganisationReady refreshes the whole
                        ' list after the single-row refreshes above.
                        Array.Sort(actualFileIndices, results, New FileEntryComparer())
                        needsRefresh = False
                    End SyncLock
                    If runAsync Then
                        ' The generation goes to the UI thread with the call, so
                        ' OnOrganisationReady can tell whether this run is still the newest.
                        Program.InvokeOnUi(New IndexAction(AddressOf OnOrganisationReady), New Object() {generation})
                    End If
                Catch ex As InvalidOperationException
                Catch ex As ThreadAbortException
                Catch ex As Exception
                    ' Other errors still call OnOrganisationReady, so OK and Cancel are enabled
                    ' again before the message is shown.
                    Program.InvokeOnUi(New MethodInvoker(Sub()
                                                             OnOrganisationReady(generation)
                                                             MessageDialog.ShowError(ex.Message)
                                                         End Sub))
                End Try
            End Sub)
        If Not runAsync Then
            work.Invoke()
            Return
        End If
        ' Background thread with raised priority. The reference is kept so that a newer edit can
        ' stop this run before starting another.
        subsequentRunUpdateThread = New Thread(work) With {.IsBackground = True, .Priority = ThreadPriority.AboveNormal}
        subsequentRunUpdateThread.Start()
    End Sub

    ''' <summary>
    ''' Applies a finished preview only when its generation is the newest. The grid starts with no
    ''' items, so the count is set the first time. The duplicates label is enabled when duplicates
    ''' were found, except for podcasts.
    ''' </summary>
    Private Sub OnOrganisationReady(generation As Integer)
        Try
            If generation = updateGeneration Then
                lblDuplicates.SetEnabled(hasDuplicates AndAlso Not (secondaryActionType = MenuStyle.Podcasts))
                IsOrganising = False
                If FilesGridView.GetItemCount() = 0 Then
                    FilesGridView.SetItemCount(actualFileIndices.Length)
                End If
                FilesGridView.RefreshList()
                btnCancel.EnabledFlag = True
                btnOk.EnabledFlag = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Body of the background run. Podcast mode saves the template and either commits the
    ''' subscriptions or moves their storage to the new folder; no per-file writes happen. Other
    ''' modes skip files with skipped missing tags and duplicate files, apply the writes with
    ''' per-item callbacks, then update the library and folder records. Returns True on success and
    ''' False after any exception.
    ''' </summary>
    Private Function Organise(state As Object) As Boolean
        BackgroundRunner.SetStatus(Localiser.GetText("Org.msg.Organising", "Organising"))
        Try
            ' When the user changed file checks after the last preview, a synchronous rerun brings
            ' results in line with them before anything is written.
            If needsRefresh Then
                updateGeneration += 1
                RerunOrganisation(updateGeneration, False)
            End If
            If secondaryActionType = MenuStyle.Podcasts Then
                AppState.ServiceHub.LibraryService.SetPodcastTemplate(podcastPattern.Nodes)
                If podcastPattern.Folder = AppState.ServiceHub.LibraryService.PodcastFolder Then
                    SubscriptionManager.Commit()
                Else
                    SubscriptionManager.MoveStorage(podcastPattern.Folder)
                End If
                AppState.ServiceHub.Save()
            Else
                For i As Integer = 0 To results.Length - 1
                    Dim result As StationDraft = results(i)
                    If filesTagMissing AndAlso (result.Status And Level.TagsMissing) = Level.TagsMissing Then
                        result.Action = Flag.None
                    End If
                    If (result.Status And Level.Duplicate) = Level.Duplicate Then
                        result.Action = Flag.None
                    End If
                Next
                ' The callbacks update the grid and the progress. They are removed in Finally, so
                ' they are detached even when ApplyWrites throws.
                TrackFileNamer.AddItemStarting(New TrackFileNamer.ItemStartingHandler(AddressOf OnItemStarting))
                TrackFileNamer.AddItemFinished(New TrackFileNamer.ItemFinishedHandler(AddressOf OnItemFinished))
                TrackFileNamer.AddItemFailed(New TrackFileNamer.ItemFailedHandler(AddressOf OnItemFailed))
                failureCount = 0
                Try
                    TrackFileNamer.ApplyWrites(results, isCopyMode, overwriteExisting)
                Finally
                    TrackFileNamer.RemoveItemStarting(New TrackFileNamer.ItemStartingHandler(AddressOf OnItemStarting))
                    TrackFileNamer.RemoveItemFinished(New TrackFileNamer.ItemFinishedHandler(AddressOf OnItemFinished))
                    TrackFileNamer.RemoveItemFailed(New TrackFileNamer.ItemFailedHandler(AddressOf OnItemFailed))
                End Try
                If Not isCopyMode Then
                    ' After manual organising with the add-to-library option, each result that was
                    ' not failed, is not a PlaylistEntry, and either has no audio category or is
                    ' in the inbox is moved into the library. Videos and audiobooks are detected
                    ' first, and all other files are treated as music. Only the music tracks are
                    ' collected for replay gain analysis.
                    If actionType = MenuStyle.Organise AndAlso OrganisationSettings.AddManualOrganisedToLibrary Then
                        Dim selection As New TrackSelection()
                        Dim added As New List(Of MediaFile)()
                        Try
                            For i As Integer = 0 To results.Length - 1
                                Dim result As StationDraft = results(i)
                                If result.Action = Flag.None OrElse result.Action = Flag.Create Then
                                    If actualFileIndices(i)._status <> FileStatus.Failed AndAlso Not TypeOf result.Station Is PlaylistEntry Then
                                        If Not result.Station.HasAudioCategory() OrElse result.Station.IsInbox() Then
                                            If TagReader.IsVideo(result.Station) Then
                                                TrackLibrary.MoveTrack(selection, result.Station, MediaKind.Video, False, Nothing)
                                            ElseIf TagReader.IsAudioBook(result.Station.Path) Then
                                                TrackLibrary.MoveTrack(selection, result.Station, MediaKind.AudioBook, False, Nothing)
                                            Else
                                                added.Add(TrackLibrary.MoveTrack(selection, result.Station, MediaKind.Music, False, Nothing))
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Finally
                            ' Runs in Finally, so the renames gathered before an exception are
                            ' still reported.
                            TrackLibrary.NotifyRenamed(selection.Pairs)
                        End Try
                        If TagSettings.TagWriteSettings.SaveReplayGainTags Then
                            TagReader.GainCalculatorInstance.AnalyseTracks(added)
                        End If
                    End If
                    If actionType = MenuStyle.Preferences Then
                        TrackLibrary.FlushPendingMoves()
                    Else
                        ' Records, for each source folder, the one target folder its files went
                        ' to. If A\1.mp3 and A\2.mp3 both go to B, A maps to B; if A\3.mp3 then
                        ' goes to C, A maps to Empty. Once empty, the entry stays empty because of
                        ' the IsEmpty test.
                        Dim folderMoves As New Dictionary(Of FolderPath, FolderPath)(PathComparer.Default)
                        For i As Integer = 0 To results.Length - 1
                            If results(i).Action <> Flag.None Then
                                Dim result As StationDraft = results(i)
                                Dim sourceFolder As FolderPath = result.Url.GetDirectory()
                                Dim targetFolder As FolderPath = Nothing
                                If Not folderMoves.TryGetValue(sourceFolder, targetFolder) Then
                                    folderMoves.Add(sourceFolder, result.Destination.GetDirectory())
                                ElseIf Not targetFolder.IsEmpty() AndAlso result.Destination.GetDirectory() <> targetFolder Then
                                    folderMoves(sourceFolder) = FolderPath.Empty
                                End If
                            End If
                        Next
                        TrackLibrary.ProcessFolderRenames(folderMoves, OrganisationSettings.CleanupFolders, OrganisationSettings.MovePdfFiles)
                    End If
                End If
            End If
            Return True
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Closes the dialog with OK only when Organise succeeded and no item failed. Otherwise, if the
    ''' dialog is not being disposed, the grid scrolls to the top to show per-row results, Cancel
    ''' becomes Close, the dialog is shown again if it was hidden, and the user is told there were
    ''' errors.
    ''' </summary>
    Private Sub OrganiseCompleted(state As Object, success As Boolean)
        IsOrganising = False
        Program.SetPanelVisibility(actionType = MenuStyle.Organise AndAlso OrganisationSettings.AddManualOrganisedToLibrary)
        TaskbarIntegration.ScheduleProgressReset(success, True)
        If failureCount = 0 Then
            If success Then
                StatusReporter.ShowMessage(Localiser.GetText("Org.msg.Fireco", "File reorganisation completed"))
                RaiseDialogResult(DialogResult.OK)
                Return
            End If
        End If
        If Not dialog.Disposing Then
            FilesGridView.SetTopIndex(0)
            FilesGridView.RefreshList()
            Me.Cursor = Cursors.Default
            btnCancel.EnabledFlag = True
            btnCancel.Text = Localiser.CloseText
            dialog.HiddenWhileBusy = False
            dialog.Visible = True
            MessageDialog.ShowInformation(Localiser.GetText("Org.msg.Rcwe", "Reorganisation completed with errors"))
        End If
    End Sub

    ''' <summary>
    ''' Progress is index * 100 \ Length with integer division; item 3 of 8 gives 37. The index
    ''' refers to results and to actualFileIndices alike, because both were sorted together.
    ''' </summary>
    Private Sub OnItemStarting(index As Integer)
        actualFileIndices(index)._statusText = Localiser.GetTextWithEllipsis("Org.msg.Organising", "Organising")
        TaskbarIntegration.SetProgressValue(index * 100 \ actualFileIndices.Length)
        FilesGridView.RefreshItem(index)
        BackgroundRunner.SetStatus(String.Format(Localiser.GetText("Org.msg.Or{", "Organising '{0}'"), actualFileIndices(index)._fileInfo.GetTagValue(TagCode.ArtistAndTitle)))
    End Sub

    ''' <summary>
    ''' A Failed status counts toward failureCount and excludes the row from the add-to-library step
    ''' in Organise.
    ''' </summary>
    Private Sub OnItemFailed(index As Integer, ex As Exception)
        failureCount += 1
        actualFileIndices(index)._statusText = String.Format(Localiser.GetText("Org.msg.Er-0", "Error - {0}"), ex.Message)
        actualFileIndices(index)._status = FileStatus.Failed
        FilesGridView.RefreshItem(index)
    End Sub

    Private Sub OnItemFinished(index As Integer)
        actualFileIndices(index)._statusText = Localiser.GetText("Org.msg.Done", "Done")
        FilesGridView.RefreshItem(index)
    End Sub

    ''' <summary>
    ''' The rules panel takes the change first. Only the height it actually gained or lost moves the
    ''' controls below it and resizes the control and the dialog. When the panel is already at its
    ''' cap and scrolling, this can be zero.
    ''' </summary>
    Private Sub ShiftControls(offset As Integer)
        offset = ResizeRulesPanel(offset)
        btnAddRule.TopEdge += offset
        FilesGridView.TopEdge += offset
        chkSkipMissingTags.TopEdge += offset
        lblDuplicates.TopEdge += offset
        chkAddToLibrary.TopEdge += offset
        chkOverwrite.TopEdge += offset
        chkCleanupFolders.TopEdge += offset
        chkMovePdf.TopEdge += offset
        chkMinimise.TopEdge += offset
        btnYes.TopEdge += offset
        btnOk.TopEdge += offset
        btnCancel.TopEdge += offset
        If itemKeepFolder IsNot Nothing Then
            itemKeepFolder.TopEdge += offset
        End If
        Me.Height += offset
        dialog.Height += offset
    End Sub

    ''' <summary>
    ''' Adds delta to the content height and returns how much the visible panel height changed.
    ''' Example with a 250 pixel cap: content 200 and delta +100 gives content 300, a visible height
    ''' of 250 with a 300 scroll range, and a return of 50. When the content height is zero and
    ''' delta is negative, delta is returned unchanged and the panel is not touched.
    ''' </summary>
    Private Function ResizeRulesPanel(delta As Integer) As Integer
        Dim change As Integer
        If filePanelH = 0 AndAlso delta < 0 Then
            change = delta
        Else
            Dim previousHeight As Integer = filesPanel.Height
            filePanelH += delta
            If filePanelH <= maxRulesPanelHeight Then
                filesPanel.VerticalScrollHeight = 0
                filesPanel.Height = filePanelH
            Else
                filesPanel.Height = maxRulesPanelHeight
                filesPanel.VerticalScrollHeight = filePanelH
            End If
            change = filesPanel.Height - previousHeight
        End If
        Return change
    End Function

    ''' <summary>
    ''' Moves the dialog's minimum height by delta but keeps it at or above 417 scaled pixels.
    ''' </summary>
    Private Sub AdjustMinimumHeight(delta As Integer)
        Dim minSize As New Drawing.Size(dialog.MinimumSize.Width, dialog.MinimumSize.Height + delta)
        Dim minimum As Integer = DisplayScale.ScaleVertical(417)
        If minSize.Height < minimum Then
            minSize.Height = minimum
        End If
        dialog.MinimumSize = minSize
    End Sub

    ''' <summary>
    ''' In Organise and Podcasts modes, places the overwrite check box in the grid header just right
    ''' of the "new filename" caption, 20 pixels past the caption's measured width, and centres it
    ''' vertically in the header.
    ''' </summary>
    Private Sub PositionOverwriteCheckBox()
        If actionType = MenuStyle.Organise OrElse actionType = MenuStyle.Podcasts Then
            chkOverwrite.Position = New Point(FilesGridView.LeftEdge + FilesGridView.Columns(0).Width + FilesGridView.Columns(1).Width + TextRenderer.MeasureText(Localiser.GetText("Org.col.AB3037D4", "new filename"), Fonts.BaseFont).Width + 20, FilesGridView.TopEdge + DisplayScale.ScaleTable(1) + (GridControlBase.HeaderHeight - 1 - DisplayScale.LineHeight) \ 2)
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables every control of a mapping row, including each exception row, to match
    ''' the row's own enabled tick.
    ''' </summary>
    Private Sub UpdateRowEnabled(row As MappingRow)
        Dim enabled As Boolean = row._enabledCheck.Checked
        row._categoryCombo.EnabledFlag = enabled
        row._sourceBox.EnabledFlag = enabled
        row._folderBox.EnabledFlag = enabled
        row._renameBox.EnabledFlag = enabled
        row._addButton.EnabledFlag = enabled
        For Each exceptionRow As ExceptionRow In row._exceptions
            exceptionRow._enabledToggle.EnabledFlag = enabled
            exceptionRow._criteriaButton.EnabledFlag = enabled
            exceptionRow._criteriaButton._hostedControl.EnabledFlag = enabled
            exceptionRow._valueBox.EnabledFlag = enabled
            exceptionRow._valueBox.SideButton.EnabledFlag = enabled
        Next
    End Sub

    ''' <summary>
    ''' Adds one exception row per rule and fills it from the rule. The value box Tag gets a parsed
    ''' PathPattern, which BuildPattern later reads instead of parsing the text again. The row just
    ''' added is taken to be the last one in the list.
    ''' </summary>
    Private Sub AddExceptionRows(row As MappingRow, rules As IList(Of ItemBox))
        For Each rule As ItemBox In rules
            AddExceptionRow(row, False)
            Dim exceptionRow As ExceptionRow = row._exceptions(row._exceptions.Count - 1)
            exceptionRow._enabledToggle.Checked = True
            exceptionRow._criteriaButton.Text = rule.Source.ToString()
            exceptionRow._criteriaButton.Tag = rule.Source
            exceptionRow._valueBox.Text = NamingTemplate.BuildString(rule.Nodes, True, False, False)
            exceptionRow._valueBox.Tag = New PathPattern(rule.Nodes, filenamesAreUtf8)
        Next
    End Sub

    Private Sub chkRowEnabled_Click(sender As Object, e As EventArgs)
        ' The check box Tag holds the row index. Resetting statuses rechecks all files before the
        ' new preview.
        Dim index As Integer = CInt(DirectCast(sender, CheckBoxControl2).Tag)
        UpdateRowEnabled(groupBoxFiles(index))
        ResetFileStatuses()
        RerunOrganisation()
    End Sub

    ''' <summary>
    ''' Tidies the source text as typed: two characters such as "z:" become "Z:\", other local paths
    ''' are upper-cased, and network paths starting with "\\" are left as typed. OK stays disabled
    ''' on any failure. A change reruns the preview only when it was committed.
    ''' </summary>
    Private Sub txtDrive_Validated(sender As Object, e As TrackChangedEventArgs)
        Dim textBox As TextBoxControl = DirectCast(sender, TextBoxControl)
        Dim index As Integer = CInt(textBox.Tag)
        btnOk.EnabledFlag = True
        textBox.Text = textBox.Text.TrimEnd()
        If textBox.Text.Length = 2 Then
            textBox.Text = textBox.Text.ToUpper() & "\"
        ElseIf Not textBox.Text.StartsWith("\\", StringComparison.Ordinal) Then
            textBox.Text = textBox.Text.ToUpper()
        End If
        Dim drive As New FolderPath(textBox.Text)
        If drive.IsEmpty() Then
            btnOk.EnabledFlag = False
            Return
        End If
        If Not drive.IsReservedName() Then
            btnOk.EnabledFlag = False
            MessageDialog.ShowError(Localiser.GetText("Org.msg.Ynteadlons", "You need to enter a drive identifier (eg. Z:\) or network share path (eg. \\server\folder)"))
            Return
        End If
        ' A local path has to be a drive root: "Z:\Music" is rejected because its root "Z:\"
        ' differs from the text.
        If Not drive.Path.StartsWith("\\", StringComparison.Ordinal) AndAlso String.Compare(drive.GetRoot(), textBox.Text, StringComparison.OrdinalIgnoreCase) <> 0 Then
            btnOk.EnabledFlag = False
            MessageDialog.ShowError(Localiser.GetText("Org.msg.Tpntobrf", "The path needs to be the root folder eg. Z:\ or \\server\folder"))
            Return
        End If
        Dim category As Integer = groupBoxFiles(index)._categoryCombo.SelectedIndex
        ' No other row of the same category may have a source that is a prefix of this one, or
        ' that this one is a prefix of. For example, "\\server\share" and "\\server\share\sub"
        ' conflict.
        For i As Integer = 0 To groupBoxFiles.Count - 1
            If i <> index AndAlso groupBoxFiles(i)._categoryCombo.SelectedIndex = category Then
                If groupBoxFiles(i)._sourceBox.Text.Length > 0 AndAlso (groupBoxFiles(i)._sourceBox.Text.StartsWith(CType(drive, String), StringComparison.OrdinalIgnoreCase) OrElse drive.Path.StartsWith(groupBoxFiles(i)._sourceBox.Text, StringComparison.OrdinalIgnoreCase)) Then
                    btnOk.EnabledFlag = False
                    MessageDialog.ShowError(Localiser.GetText("Org.msg.Tpcbsaoaso", "A mapping rule is already defined for drive " & drive))
                    Return
                End If
            End If
        Next
        If e.Track = ValidationFlag.Committed Then
            SetDirty(True)
            RerunOrganisation()
        End If
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs)
        ' The browse button sits inside the text box it fills, so its parent is that text box.
        ManageMappings(DirectCast(DirectCast(sender, Control).Parent, TextBoxControl))
    End Sub

    Private Sub txtAny_Changed(sender As Object, e As TrackChangedEventArgs)
        SetDirty(True)
    End Sub

    ''' <summary>
    ''' An empty folder is rejected except in Preferences mode. A folder that does not exist only
    ''' shows an error icon beside the to-folder tick and does not block. A committed change resets
    ''' statuses and reruns the preview, and OK is enabled again at the end.
    ''' </summary>
    Private Sub txtFolder_Validated(sender As Object, e As TrackChangedEventArgs)
        Dim textBox As TextBoxControl = DirectCast(sender, TextBoxControl)
        Dim index As Integer = CInt(textBox.Tag)
        errFolderName.SetError(chkToFolder, "")
        Dim folder As New FolderPath(textBox.Text.TrimEnd())
        If folder.IsEmpty() Then
            If actionType <> MenuStyle.Preferences Then
                btnOk.EnabledFlag = False
                MessageDialog.ShowError(Localiser.GetText("Org.msg.Ynteapouf", "You need to enter a path or untick 'to folder' if you want to rename files only."))
                Return
            End If
        ElseIf Not DeviceRegistry.PathExists(folder) Then
            errFolderName.SetError(chkToFolder, String.Format(Localiser.GetText("Org.msg.Fdneantbc", "Folder '{0}' does not exist."), folder))
        End If
        If e.IsChanged(ValidationFlag.Committed) Then
            SetDirty(True)
            ResetFileStatuses()
            RerunOrganisation()
        End If
        btnOk.EnabledFlag = True
    End Sub

    Private Sub txtTemplate_Changed(sender As Object, e As TrackChangedEventArgs)
        If e.Track = ValidationFlag.Committed Then
            SetDirty(True)
            If filePaths IsNot Nothing Then
                ' Under 1024 files the preview reruns on every committed change. For larger lists
                ' the timer is restarted and any running preview is stopped, so the rerun happens
                ' only after the timer interval passes with no new change.
                If filePaths.Count < 1024 Then
                    RerunOrganisation()
                    Return
                End If
                refreshTimer.Stop()
                If subsequentRunUpdateThread IsNot Nothing AndAlso subsequentRunUpdateThread.IsAlive Then
                    subsequentRunUpdateThread.Abort()
                End If
                refreshTimer.Start()
            End If
        End If
    End Sub

    Private Sub timer_Tick(sender As Object, e As EventArgs)
        ' Stopped first, so each restart in txtTemplate_Changed leads to at most one rerun.
        refreshTimer.Stop()
        RerunOrganisation()
    End Sub

    Private Sub Rerun_Click(sender As Object, e As EventArgs)
        RerunOrganisation()
    End Sub

    Private Sub btnAddException_Click(sender As Object, e As EventArgs)
        AddExceptionRow(groupBoxFiles(CInt(DirectCast(sender, MessageButton).Tag)), True)
    End Sub

    ''' <summary>
    ''' Unticking an exception reruns the preview at once. Ticking it opens the criteria dialog,
    ''' using the {row, index} pair in the Tag, and that dialog reruns the preview on OK.
    ''' </summary>
    Private Sub chkException_Click(sender As Object, e As EventArgs)
        Dim check As CheckBoxControl2 = DirectCast(sender, CheckBoxControl2)
        If Not check.Checked Then
            SetDirty(True)
            RerunOrganisation()
            Return
        End If
        Dim data As Object() = DirectCast(check.Tag, Object())
        OpenExceptionListItemDialog(DirectCast(data(0), MappingRow), CInt(data(1)), False)
    End Sub

    Private Sub btnException_Click(sender As Object, e As EventArgs)
        Dim data As Object() = DirectCast(DirectCast(sender, HoverButton).Tag, Object())
        OpenExceptionListItemDialog(DirectCast(data(0), MappingRow), CInt(data(1)), False)
    End Sub

    ''' <summary>
    ''' Alt+Up or Alt+Down swaps the contents of this exception row with its neighbour: tick,
    ''' criteria text and Tag, template text and Tag. The controls themselves stay in place. From
    ''' index 2, Alt+Up swaps rows 1 and 2 and moves focus to row 1. At the first or last row
    ''' nothing moves, and any Alt key is still marked handled.
    ''' </summary>
    Private Sub txtException_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Alt Then
            e.Handled = True
            Dim data As Object() = DirectCast(DirectCast(sender, TextBoxControl).SideButton.Tag, Object())
            Dim row As MappingRow = DirectCast(data(0), MappingRow)
            Dim index As Integer = CInt(data(1))
            Dim rows As List(Of ExceptionRow) = row._exceptions
            Dim direction As Integer = 0
            If e.KeyCode = Keys.Up Then
                If index >= 1 Then
                    direction = -1
                End If
            ElseIf e.KeyCode = Keys.Down AndAlso index < rows.Count - 1 Then
                direction = 1
            End If
            If direction <> 0 Then
                Dim current As ExceptionRow = rows(index)
                Dim isChecked As Boolean = current._enabledToggle.Checked
                Dim criteriaText As String = current._criteriaButton.Text
                Dim criteria As PlaylistCriteria = DirectCast(current._criteriaButton.Tag, PlaylistCriteria)
                Dim valueText As String = current._valueBox.Text
                Dim template As NamingTemplate = DirectCast(current._valueBox.Tag, NamingTemplate)
                index += direction
                rows(index - direction)._enabledToggle.Checked = rows(index)._enabledToggle.Checked
                rows(index - direction)._criteriaButton.Text = rows(index)._criteriaButton.Text
                rows(index - direction)._criteriaButton.Tag = rows(index)._criteriaButton.Tag
                rows(index - direction)._valueBox.Text = rows(index)._valueBox.Text
                rows(index - direction)._valueBox.Tag = rows(index)._valueBox.Tag
                rows(index)._enabledToggle.Checked = isChecked
                rows(index)._criteriaButton.Text = criteriaText
                rows(index)._criteriaButton.Tag = criteria
                rows(index)._valueBox.Text = valueText
                rows(index)._valueBox.Tag = template
                rows(index)._valueBox.FocusControl()
                SetDirty(True)
                RerunOrganisation()
            End If
        End If
    End Sub

    Private Sub txtExceptionTemplate_Changed(sender As Object, e As TrackChangedEventArgs)
        Dim textBox As TextBoxControl = DirectCast(sender, TextBoxControl)
        ' The template is parsed on every change, so the Tag that BuildPattern reads always
        ' matches the text. The preview reruns only on a committed change.
        textBox.Tag = New PathPattern(NamingTemplate.ParseNodes(textBox.Text.Trim()), filenamesAreUtf8)
        If e.Track = ValidationFlag.Committed Then
            SetDirty(True)
            RerunOrganisation()
        End If
    End Sub

    ''' <summary>
    ''' Two checks, each of which reports the error and returns focus to the box without undoing the
    ''' text. First, the parsed pattern's root folder must exist. Second, VB's AndAlso binds tighter
    ''' than OrElse, so text that starts with a single "\" is rejected, "\\server\x" is accepted,
    ''' and text starting with ".\" or "..\" is rejected.
    ''' </summary>
    Private Sub ValidateFolderName(sender As Object, e As TrackChangedEventArgs)
        Dim textBox As TextBoxControl = DirectCast(sender, TextBoxControl)
        Dim missingFolder As FolderPath = Nothing
        If textBox.Tag IsNot Nothing AndAlso Not DirectCast(textBox.Tag, PathPattern).TryGetRootFolder(missingFolder) Then
            MessageDialog.ShowError(String.Format(Localiser.GetText("Org.msg.Fdne-pcif", "Folder '{0}' does not exist - create it first."), missingFolder))
            textBox.FocusControl()
            Return
        End If
        If textBox.Text.StartsWith("\") AndAlso Not textBox.Text.StartsWith("\\", StringComparison.Ordinal) OrElse (textBox.Text.StartsWith(".\", StringComparison.Ordinal) OrElse textBox.Text.StartsWith("..\", StringComparison.Ordinal)) Then
            MessageDialog.ShowError(Localiser.GetText("Org.msg.Rp(ans-p", "Relative paths (""\"", "".\"", ""..\"") are not supported - remove this text from the naming template."))
            textBox.FocusControl()
            textBox.SelectText(0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Opens the criteria editor on the exception's existing criteria object and reads the same
    ''' object back after OK. A new exception is labelled as step 1, and its template is then seeded
    ''' from the row's main template and selected for editing. Returns True only on OK, which also
    ''' marks the form dirty and reruns the preview.
    ''' </summary>
    Private Function OpenExceptionListItemDialog(row As MappingRow, index As Integer, isNew As Boolean) As Boolean
        Dim rows As List(Of ExceptionRow) = row._exceptions
        Dim criteria As PlaylistCriteria = DirectCast(rows(index)._criteriaButton.Tag, PlaylistCriteria)
        Dim criteriaDialog As New SearchDialog(New Point(dialog.Left + 10, dialog.Top + 30))
        Try
            If Not isNew Then
                criteriaDialog.Show2(criteria, Localiser.GetText("Org.msg.ExCr", "Exception Criteria"), Localiser.UpdateButtonText, False, Nothing)
            Else
                criteriaDialog.Show2(criteria, Localiser.GetText("Org.msg.S1EtCftE", "Step 1. Enter the Criteria for the Exception"), Localiser.GetText("Main.btn.Next", "Next"), False, Nothing)
            End If
            If criteriaDialog.ShowModal(Me) = DialogOutcome.Ok Then
                rows(index)._criteriaButton.Text = criteria.ToString()
                rows(index)._criteriaButton.Tag = criteria
                If isNew Then
                    rows(index)._valueBox.Text = row._renameBox.Text
                    rows(index)._valueBox.SelectText()
                    rows(index)._valueBox.FocusControl()
                End If
                SetDirty(True)
                RerunOrganisation()
                Return True
            End If
        Finally
            criteriaDialog.Dispose()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Starts the folder browser at the box's current folder. Cancelling leaves the text unchanged
    ''' and does not rerun the preview.
    ''' </summary>
    Private Sub ManageMappings(txtControl As TextBoxControl)
        Dim browser As New SpecialFolderBrowser()
        Try
            browser.SelectedFolder = CType(txtControl.Text, FolderPath)
            If browser.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            txtControl.Text = CType(New FolderPath(CType(browser.SelectedFolder, String)), String)
        Finally
            browser.Dispose()
        End Try
        SetDirty(True)
        RerunOrganisation()
    End Sub

    Private Sub FilesGridView_EditStarting(sender As Object, e As SelectionEventArgs)
        ' Only the new filename column (index 2) can be edited, and not in Preferences or Podcasts
        ' mode or for rows whose status is DeviceNotSupported or higher. The editor's Tag carries
        ' the row index for the validation handler, which is attached for this edit and removed in
        ' EditEnded.
        If e._targetIndex <> 2 OrElse actionType = MenuStyle.Preferences OrElse actualFileIndices(e._rowIndex)._status >= FileStatus.DeviceNotSupported OrElse secondaryActionType = MenuStyle.Podcasts Then
            e._isHandled = True
            Return
        End If
        Dim editor As TextBoxControl = DirectCast(e._sourceControl, TextBoxControl)
        editor.EditMode = TextEditMode.FileName
        editor.Tag = e._rowIndex
        AddHandler editor.Validating, AddressOf txtFilename_Validating
    End Sub

    ''' <summary>
    ''' An accepted edit becomes the row's custom name. A valid full path is kept as entered;
    ''' anything else is resolved against the row's pattern folder. The row is checked and made
    ''' Pending, and the rerun turns the custom name into a Create to that path.
    ''' </summary>
    Private Sub FilesGridView_EditEnded(sender As Object, e As SelectionEventArgs)
        If Not e._isHandled AndAlso e._isChecked Then
            Dim newPath As New FilePath2(e._secondaryText)
            If newPath.IsValidPath() Then
                actualFileIndices(e._rowIndex)._customName = CType(newPath, String)
            Else
                actualFileIndices(e._rowIndex)._customName = CType(TempFiles.ResolveFile(actualFileIndices(e._rowIndex)._pattern.Folder, CType(newPath, String)), String)
            End If
            actualFileIndices(e._rowIndex)._isChecked = True
            actualFileIndices(e._rowIndex)._status = FileStatus.Pending
            RerunOrganisation()
        End If
        RemoveHandler DirectCast(e._sourceControl, TextBoxControl).Validating, AddressOf txtFilename_Validating
    End Sub

    ''' <summary>
    ''' An empty name cancels the edit and restores the computed name under the pattern folder. A
    ''' relative name is resolved against that folder. Changing the extension cancels. A path other
    ''' than the source for which IsDirectory is True also cancels with a warning. The box then
    ''' shows the resolved full path.
    ''' </summary>
    Private Sub txtFilename_Validating(sender As Object, e As CancelEventArgs)
        Dim textBox As TextBoxControl = DirectCast(sender, TextBoxControl)
        Dim index As Integer = CInt(textBox.Tag)
        Dim newPath As New FilePath2(textBox.Text)
        If newPath.IsEmpty() Then
            e.Cancel = True
            textBox.Text = CType(TempFiles.ResolveFile(actualFileIndices(index)._pattern.Folder, actualFileIndices(index)._targetName), String)
            Return
        End If
        If Not newPath.IsValidPath() Then
            newPath = TempFiles.ResolveFile(actualFileIndices(index)._pattern.Folder, CType(newPath, String))
        End If
        If newPath.GetExtension() <> actualFileIndices(index)._sourcePath.GetExtension() Then
            e.Cancel = True
            MessageDialog.ShowError(String.Format(Localiser.GetText("Org.msg.Tfesnbcise", "The filename extension should not be changed ie. should end with '{0}'"), actualFileIndices(index)._sourcePath.GetExtension()))
        ElseIf newPath <> actualFileIndices(index)._sourcePath AndAlso DeviceRegistry.IsDirectory(newPath) Then
            e.Cancel = True
            MessageDialog.ShowError(String.Format(Localiser.GetText("Org.msg.WFae", "WARNING: File '{0}' already exists"), newPath.ToString()))
        End If
        textBox.Text = newPath.ToString()
    End Sub

    Private Sub FilesGridView_ColumnsResized(sender As Object, e As EventArgs)
        PositionOverwriteCheckBox()
    End Sub

    ''' <summary>
    ''' Podcast rows cannot be unchecked. While OK is disabled, for example during a preview or a
    ''' run, checks cannot change. Rows that are not Pending stay unchecked. Any other change is
    ''' stored and sets needsRefresh, so Organise reruns the preview before writing.
    ''' </summary>
    Private Sub FilesGridView_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If secondaryActionType = MenuStyle.Podcasts Then
            e.NewValue = CheckState.Checked
            Return
        End If
        If Not btnOk.EnabledFlag Then
            e.NewValue = e.CurrentValue
            Return
        End If
        If actualFileIndices(e.Index)._status <> FileStatus.Pending Then
            e.NewValue = CheckState.Unchecked
            Return
        End If
        needsRefresh = True
        actualFileIndices(e.Index)._isChecked = e.NewValue <> CheckState.Unchecked
    End Sub

    Private Sub btnKeyMappings_Click(sender As Object, e As EventArgs)
        Dim mappingDialog As New KeyMappingDialog(New Point(dialog.Left + 20, dialog.Top + 50))
        Try
            ' Key mappings can change the computed names, so the preview reruns when the mapping
            ' dialog ends with OK.
            If mappingDialog.ShowModal(Me) = DialogOutcome.Ok Then
                RerunOrganisation()
            End If
        Finally
            mappingDialog.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Applies the chosen preset to every mapping row: the folder, the template and a new set of
    ''' exception rows. Both ticks are set. For each row, the height of its old exception rows is
    ''' removed from the minimum height and the layout, and its label and add button are moved back
    ''' under the folder box. Layout updates are suspended during this and resumed in Finally.
    ''' </summary>
    Private Sub cboPresets_SelectedIndexChanged(sender As Object, e As EventArgs)
        If isPresetListReady AndAlso cboPresets.SelectedIndex >= 0 AndAlso cboPresets.SelectedIndex < cboPresets.GetItemCount() - 1 Then
            Dim row As MappingRow
            Dim preset As PathPattern = mappingRules(cboPresets.SelectedIndex)
            Dim shift As Integer
            Dim description As String = DirectCast(preset, NamingTemplate).ToString()
            isLayoutChange = True
            FileServices.SuspendLayoutUpdates(Me)
            Try
                chkToFolder.Checked = True
                chkRename.Checked = True
                For Each row In groupBoxFiles
                    row._folderBox.Text = CType(preset.Folder, String)
                    row._renameBox.Text = description
                    shift = row._exceptions.Count * exceptionRowHeight
                    AdjustMinimumHeight(-shift)
                    For Each exceptionRow As ExceptionRow In row._exceptions
                        exceptionRow.Dispose3()
                    Next
                    row._exceptions.Clear()
                    ShiftControls(-shift)
                    row._exceptionsLabel.Position = New Point(chkToFolder.LeftEdge, DirectCast(row._folderBox, ScrollHost).BottomEdge + 3)
                    row._addButton.Position = New Point(row._exceptionsLabel.RightEdge, DirectCast(row._folderBox, ScrollHost).BottomEdge + 2)
                    If preset.Rules.Length > 0 Then
                        AddExceptionRows(row, preset.Rules)
                        AdjustMinimumHeight(preset.Rules.Length * exceptionRowHeight)
                    End If
                Next
            Finally
                isLayoutChange = False
                FileServices.ResumeLayoutUpdates(Me)
            End Try
            UpdateOkEnabled()
            RerunOrganisation()
        End If
    End Sub

    ''' <summary>
    ''' The editor works on a copy of the list. On any outcome other than None, the copy replaces
    ''' mappingRules, is saved, and the combo is rebuilt with the earlier selection index. Setting
    ''' -1 first clears the selection before the rebuild.
    ''' </summary>
    Private Sub btnEditPresets_Click(sender As Object, e As EventArgs)
        Dim selectedIndex As Integer = cboPresets.SelectedIndex
        Dim editor As New PresetsEditor()
        Try
            Dim presets As New List(Of PathPattern)(mappingRules)
            editor.SetPresets(presets)
            If editor.ShowModal(Me) <> DialogOutcome.None Then
                mappingRules = presets
                SaveMappingRules()
                cboPresets.SelectedIndex = -1
                HandleSortOrderHistory(selectedIndex)
            End If
        Finally
            editor.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Outside Preferences mode, to-folder and rename cannot both be off: unticking to-folder while
    ''' rename is off ticks it again and changes nothing else.
    ''' </summary>
    Private Sub chkToFolder_Click(sender As Object, e As EventArgs)
        If actionType = MenuStyle.Preferences Then
            RerunOrganisation()
            Return
        End If
        If Not chkRename.Checked Then
            chkToFolder.Checked = True
            Return
        End If
        UpdateFolderBoxes()
        UpdateOkEnabled()
        RerunOrganisation()
    End Sub

    Private Sub UpdateFolderBoxes()
        For i As Integer = 0 To groupBoxFiles.Count - 1
            Dim row As MappingRow = groupBoxFiles(i)
            row._folderBox.EnabledFlag = chkToFolder.Checked AndAlso row._enabledCheck.Checked
            row._folderBox.SideButton.EnabledFlag = row._folderBox.EnabledFlag
        Next
    End Sub

    ''' <summary>
    ''' If to-folder is off, clicking rename only ticks to-folder again. Otherwise the rename boxes
    ''' follow the tick and the preview reruns.
    ''' </summary>
    Private Sub chkRename_Click(sender As Object, e As EventArgs)
        If Not chkToFolder.Checked Then
            chkToFolder.Checked = True
            Return
        End If
        For i As Integer = 0 To groupBoxFiles.Count - 1
            groupBoxFiles(i)._renameBox.EnabledFlag = chkRename.Checked
            groupBoxFiles(i)._renameBox.SideButton.EnabledFlag = chkRename.Checked
        Next
        RerunOrganisation()
        UpdateOkEnabled()
    End Sub

    Private Sub chkOverwrite_Click(sender As Object, e As EventArgs)
        RerunOrganisation()
    End Sub

    ''' <summary>
    ''' Reads presets in the format SaveMappingRules writes: a version line, a folder line, a tag
    ''' block, a rule count, then for each rule its combine mode, its conditions until a tag code of
    ''' 0, and its own tag block. A missing file yields an empty list. Any exception drops every
    ''' preset read so far and logs the error.
    ''' </summary>
    Private Function ReadSortOrders() As List(Of PathPattern)
        Dim presets As New List(Of PathPattern)()
        Dim presetsPath As FilePath2 = TempFiles.ResolveFile(AppEnvironment.SettingsFolder, "OrganisationPresets.dat")
        Try
            Using fileStream = FileServices.FileServices.FileService.OpenRead(presetsPath, FileShare.Read, FileOptions.SequentialScan, True)
                If fileStream IsNot Nothing Then
                    Using reader As New StreamReader(fileStream)
                        Do While Not reader.EndOfStream
                            Dim preset As New PathPattern() With {.ApplyPattern = False}
                            Dim version As String = reader.ReadLine()
                            preset.Folder = New FolderPath(reader.ReadLine())
                            preset.Nodes = ReadTagSelection(reader)
                            Dim count As Integer
                            ' A count that fails to parse stays 0, and an array with bound -1 is
                            ' empty.
                            Integer.TryParse(reader.ReadLine(), count)
                            Dim rules As ItemBox() = New ItemBox(count - 1) {}
                            For i As Integer = 0 To count - 1
                                Dim criteria As New PlaylistCriteria()
                                Dim combineMode As Integer
                                Integer.TryParse(reader.ReadLine(), combineMode)
                                criteria.CombineMode = CType(combineMode, QueryCombineMethod)
                                Dim conditions As New List(Of TagCondition)()
                                Do
                                    Dim tagCode As Byte
                                    ' A code of 0, or a line that does not parse, ends the
                                    ' condition list. 255 stands for tag 0, because 0 itself is
                                    ' the terminator.
                                    Byte.TryParse(reader.ReadLine(), tagCode)
                                    If tagCode = 0 Then Exit Do
                                    If tagCode = 255 Then tagCode = 0
                                    Dim comparison As Integer
                                    Integer.TryParse(reader.ReadLine(), comparison)
                                    Select Case comparison
                                        Case QueryComparisonType.IsIn, QueryComparisonType.IsNotIn
                                            ' A list-type condition under an empty version line
                                            ' stops reading and returns the presets completed so
                                            ' far.
                                            If version.Length = 0 Then
                                                Return presets
                                            End If
                                            Dim values As New List(Of String)()
                                            Do
                                                Dim value As String = reader.ReadLine()
                                                If String.IsNullOrEmpty(value) Then Exit Do
                                                values.Add(value)
                                            Loop
                                            conditions.Add(New TagCondition(CType(tagCode, TagCode), CType(comparison, QueryComparisonType), values))
                                        Case Else
                                            conditions.Add(New TagCondition(CType(tagCode, TagCode), CType(comparison, QueryComparisonType), reader.ReadLine(), reader.ReadLine()))
                                    End Select
                                Loop
                                criteria.Rules = conditions.ToArray()
                                rules(i) = New ItemBox(criteria, ReadTagSelection(reader), False)
                            Next
                            preset.Rules = rules
                            presets.Add(preset)
                        Loop
                    End Using
                End If
            End Using
        Catch ex As Exception
            presets.Clear()
            ErrorLog.WriteExceptionToLog(ex)
        End Try
        Return presets
    End Function

    ''' <summary>
    ''' Writes the presets in the format ReadSortOrders expects. FileMode.Create replaces the whole
    ''' file. Presets without template nodes are not written. The version line "2" is what
    ''' ReadSortOrders reads as version.
    ''' </summary>
    Private Sub SaveMappingRules()
        Using fileStream = FileServices.FileServices.FileService.OpenWrite(TempFiles.ResolveFile(AppEnvironment.SettingsFolder, "OrganisationPresets.dat"), FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
            Using writer As New StreamWriter(fileStream)
                For Each preset As PathPattern In mappingRules
                    If preset.Nodes.Length > 0 Then
                        writer.WriteLine("2")
                        writer.WriteLine(preset.Folder.ToString())
                        WriteTagSelection(writer, preset.Nodes)
                        writer.WriteLine(preset.Rules.Length)
                        For Each rule As ItemBox In preset.Rules
                            Dim criteria As PlaylistCriteria = rule.Source
                            writer.WriteLine(CInt(criteria.CombineMode))
                            For Each condition As TagCondition In criteria.Rules
                                ' Tag 0 is written as 255, because a 0 line ends the condition
                                ' list for the reader.
                                If condition.Tag = TagCode.None Then
                                    writer.WriteLine(255)
                                Else
                                    writer.WriteLine(CInt(condition.Tag))
                                End If
                                writer.WriteLine(CInt(condition.Comparison))
                                Select Case condition.Comparison
                                    Case QueryComparisonType.IsIn, QueryComparisonType.IsNotIn
                                        For Each value As String In condition.Values
                                            writer.WriteLine(value)
                                        Next
                                        writer.WriteLine("")
                                    Case Else
                                        writer.WriteLine(condition.Value)
                                        writer.WriteLine(condition.SecondValue)
                                End Select
                            Next
                            writer.WriteLine(0)
                            WriteTagSelection(writer, rule.Nodes)
                        Next
                    End If
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads one tag block. A code of 0 ends it, and so does a line that does not parse or the end
    ''' of the stream. 253 is a literal part with a value line and a template line. 254 skips three
    ''' lines. 255 means tag 0. Any other code is followed by one value line.
    ''' </summary>
    Private Shared Function ReadTagSelection(reader As StreamReader) As TagValue()
        Dim values As New List(Of TagValue)()
        Do
            Dim code As Byte
            Byte.TryParse(reader.ReadLine(), code)
            If code = 0 Then Exit Do
            Select Case code
                Case 253
                    Dim value As New TagValue(TagCode.None)
                    value.Value = reader.ReadLine()
                    value.Details = NamingTemplate.ParseSingle(reader.ReadLine())
                    values.Add(value)
                    Continue Do
                Case 254
                    reader.ReadLine()
                    reader.ReadLine()
                    reader.ReadLine()
                    Continue Do
            End Select
            If code = 255 Then code = 0
            values.Add(New TagValue(CType(code, TagCode), reader.ReadLine()))
        Loop
        Return values.ToArray()
    End Function

    ''' <summary>
    ''' Tag 0 parts are written as 253 when they have details and as 255 otherwise. Each part is
    ''' followed by its value line, and by its details template line when details are present.
    ''' </summary>
    Private Shared Sub WriteTagSelection(writer As StreamWriter, values As TagValue())
        For Each value As TagValue In values
            If value.Tag = TagCode.None Then
                writer.WriteLine(If(value.Details Is Nothing, 255, 253))
            Else
                writer.WriteLine(CInt(value.Tag))
            End If
            writer.WriteLine(value.Value)
            If value.Details IsNot Nothing Then
                writer.WriteLine(value.Details.ToTemplateString(False))
            End If
        Next
        ' The terminator is a line holding one NUL character. Byte.TryParse fails on it, so
        ' ReadTagSelection reads code 0 and ends the block.
        writer.WriteLine(ChrW(0))
    End Sub

    ''' <summary>
    ''' Holds the controls of one mapping row and its exception rows. Dispose2 disposes all of them,
    ''' exception rows from last to first.
    ''' </summary>
    Private NotInheritable Class MappingRow
        Public ReadOnly _enabledCheck As CheckBoxControl2 = New CheckBoxControl2()
        Public ReadOnly _categoryCombo As ComboBoxControl
        Public ReadOnly _sourceBox As TextBoxControl
        Public ReadOnly _folderBox As TextBoxControl
        Public ReadOnly _renameBox As TextBoxControl
        Public ReadOnly _exceptionsLabel As TextLabel
        Public ReadOnly _addButton As MessageButton
        Public ReadOnly _removeButton As TextLabel
        Public ReadOnly _exceptions As List(Of ExceptionRow) = New List(Of ExceptionRow)()

        Public Sub New(enabledCheck As CheckBoxControl2, categoryCombo As ComboBoxControl, sourceBox As TextBoxControl, folderBox As TextBoxControl, renameBox As TextBoxControl, exceptionsLabel As TextLabel, addButton As MessageButton, removeButton As TextLabel)
            _enabledCheck = enabledCheck
            _categoryCombo = categoryCombo
            _sourceBox = sourceBox
            _folderBox = folderBox
            _renameBox = renameBox
            _exceptionsLabel = exceptionsLabel
            _addButton = addButton
            _removeButton = removeButton
        End Sub

        Public Sub Dispose2()
            _enabledCheck.Dispose()
            _categoryCombo.Dispose()
            _sourceBox.Dispose()
            _folderBox.Dispose()
            _renameBox.Dispose()
            _exceptionsLabel.Dispose()
            _addButton.Dispose()
            _removeButton.Dispose()
            For i As Integer = _exceptions.Count - 1 To 0 Step -1
                _exceptions(i).Dispose3()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Holds the three controls of one exception line: the enable tick, the criteria button and the
    ''' template box. Their Tags carry the criteria and the parsed template.
    ''' </summary>
    Private NotInheritable Class ExceptionRow
        Public ReadOnly _enabledToggle As CheckBoxControl2
        Public ReadOnly _criteriaButton As AttachedButton
        Public ReadOnly _valueBox As TextBoxControl

        Public Sub New(enabledToggle As CheckBoxControl2, criteriaButton As AttachedButton, valueBox As TextBoxControl)
            _enabledToggle = enabledToggle
            _criteriaButton = criteriaButton
            _valueBox = valueBox
        End Sub

        Public Sub Dispose3()
            _enabledToggle.Dispose()
            _criteriaButton.Dispose()
            _valueBox.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Preview and run state of one file in the grid. _customName is set only by a grid edit, and
    ''' _flags holds the raw status bits from the last preview.
    ''' </summary>
    Private NotInheritable Class FileEntry
        Public _sourcePath As FilePath2
        Public _fileInfo As MediaFile
        Public _isChecked As Boolean
        Public _pattern As PathPattern
        Public _targetName As String
        Public _customName As String
        Public _statusText As String
        Public _flags As Level
        Public _status As FileStatus

        Public Function IsSelectedForRun() As Boolean
            ' A file is written only when it is checked and its status sorts before
            ' DeviceNotSupported.
            Return _isChecked AndAlso _status < FileStatus.DeviceNotSupported
        End Function
    End Class

    Private NotInheritable Class FileEntryComparer
        Inherits Comparer(Of FileEntry)

        ''' <summary>
        ''' Higher status values come first. Rows with equal status are ordered by natural
        ''' comparison of their source paths, so "Track 2" comes before "Track 10".
        ''' </summary>
        Public Overrides Function Compare(x As FileEntry, y As FileEntry) As Integer
            If y._status <> x._status Then
                Return CInt(y._status) - CInt(x._status)
            Else
                Return FileServices.CompareNatural(CType(x._sourcePath, String), CType(y._sourcePath, String))
            End If
        End Function
    End Class

    ''' <summary>
    ''' Lets RerunOrganisation pass its generation number to OnOrganisationReady through
    ''' Program.InvokeOnUi.
    ''' </summary>
    Private Delegate Sub IndexAction(index As Integer)
End Class
