' Previews and applies moving and renaming of media files by naming templates, in several modes:
' manual or copy, single file, podcast, library auto-organise and auto-sweep rule editing. The
' constructor sets up a virtual file list whose cells are pulled by index from fileAssessments.
' Load picks the mode, builds one RuleRow of controls per rule through CreateRule, marks unusable
' files in AssessSourceFiles, then starts AssessReorganisation. That method reads the rows into
' templates on the UI thread and runs ExecuteAssessReorganisation on a background thread under
' resourceLock; a run id makes sure only the latest run's results reach the UI. actionButton_Click
' saves settings and queues ExecuteReorganisation on a task thread, whose per-file events update
' the list. Presets are kept in a line-based file written by SavePresets and read back by
' GetPresets.
Imports System.ComponentModel
Imports MusicBee.Controls
Imports MusicBee.Media

Friend NotInheritable Partial Class FileOrganiserPanel
    Inherits Controls.DesignerPanel

#Region "Declarations"

    ''' <summary>
    ''' Set only in single-file mode by actionButton_Click: it holds the first action's target URL,
    ''' or Url.Empty when the assessed action is None and the dialog closes with Cancel.
    ''' </summary>
    Public OrganisedFilename As Url
    ''' <summary>
    ''' True from the moment the action button starts a run until OnReorganisationCompleted, or
    ''' until an assessment finishes in EndAssessReorganisation; Abort and closeButton_Click use it
    ''' to decide whether the taskbar activity must be reported as ended.
    ''' </summary>
    Public IsActive As Boolean = False

#Region "Private"
    ''' <summary>
    ''' Lets ExecuteAssessReorganisation marshal EndAssessReorganisation onto the UI thread together
    ''' with the run id it was started with.
    ''' </summary>
    Private Delegate Sub EndAssessReorganisationDelegate(runId As Integer)
    ''' <summary>
    ''' The numeric order is relied on elsewhere: IsOrganisable and fileList_BeforeEdit treat values
    ''' below ForceDisable (4) as still organisable, and FileAssessmentComparer sorts by this value,
    ''' so NoChange (-1) rows end up at the bottom of the list.
    ''' </summary>
    Private Enum ExclusionReason As SByte
        NoChange = -1
        None = 0
        LongFilename = 1
        MissingTags = 2
        Duplicate = 3
        ForceDisable = 4
        ''' <summary>
        ''' DeviceDatabase has the same value as ForceDisable, so the two compare equal and both
        ''' show the "device not supported" status.
        ''' </summary>
        DeviceDatabase = 4
        WebFile = 5
        LibraryFile = 6
        NotLocated = 7
        NoTemplate = 8
        [Error] = 9
    End Enum

#Region "Variables"
    ''' <summary>
    ''' The hosting dialog; the panel resizes it, moves its accept and cancel buttons, and hides or
    ''' shows it around a run.
    ''' </summary>
    Private ReadOnly parentDialog As FileOrganiserDialog
    Private files As List(Of MediaFile)
    ''' <summary>
    ''' Starts as the caller's mode but Load can change it to Podcast or LibraryAutoOrganise; most
    ''' layout and behaviour branches read this value.
    ''' </summary>
    Private organisationType As FileOrganisationType
    ''' <summary>
    ''' The mode the caller asked for, kept so podcast-only restrictions (locked checkboxes, no
    ''' editing, hidden exceptions) apply only when the dialog was opened in podcast mode and not
    ''' when Load promoted a manual run.
    ''' </summary>
    Private ReadOnly originalOrganisationType As FileOrganisationType
    ''' <summary>
    ''' Set as the last step of Load so presets_SelectedIndexChanged ignores the SelectedIndex = 0
    ''' assignment made while the preset list is filled.
    ''' </summary>
    Private isLoadComplete As Boolean = False
    ''' <summary>
    ''' Incremented before every assessment; EndAssessReorganisation drops results whose id no
    ''' longer matches, so a superseded background run can't overwrite the UI after a newer one has
    ''' started.
    ''' </summary>
    Private currentRunId As Integer = 0
    ''' <summary>
    ''' When set, EndAssessReorganisation leaves the controls untouched.
    ''' </summary>
    Private isClosing As Boolean = False
    Private ReadOnly selectColumn As New Controls.ListView.ColumnHeader
    Private ReadOnly sourceFilenameColumn As New Controls.ListView.ColumnHeader
    Private ReadOnly destFilenameColumn As New Controls.ListView.ColumnHeader
    Private ReadOnly statusColumn As New Controls.ListView.ColumnHeader
    ''' <summary>
    ''' True for "copy to organised folder": actions are turned into folder copies, the destination
    ''' box is preset to the last copy folder and the post-move library and folder cleanup is
    ''' skipped.
    ''' </summary>
    Private copyFiles As Boolean
    ''' <summary>
    ''' Panel size and naming-template column position captured at the end of Load; RefitControls
    ''' measures horizontal growth from these baselines rather than from the previous size.
    ''' </summary>
    Private baseSize As Size
    Private baseMidWidth As Integer
    Private isResizing As Boolean = False
    ''' <summary>
    ''' Set by the first user edit; SetDirty changes the close button to Cancel only on that first
    ''' change, and OnReorganisationCompleted clears it.
    ''' </summary>
    Private isDirty As Boolean = False

    ''' <summary>
    ''' Parallel arrays: element i of fileReorganisationActions always belongs to element i of
    ''' fileAssessments, because both are rebuilt together and only ever sorted together with
    ''' Array.Sort(keys, items).
    ''' </summary>
    Private fileAssessments() As FileAssessment
    Private fileReorganisationActions() As ReorganisationAction

    Private topItemIndex As Integer = 0
    ''' <summary>
    ''' True in the library modes; it is passed into every FileNamingConvention and
    ''' FileNamingException this panel builds.
    ''' </summary>
    Private keepVirtualFilename As Boolean
    ''' <summary>
    ''' When set, files with missing tags are excluded instead of being organised with generic
    ''' values; excludeMissingTags_Click toggles it and ExecuteReorganisation applies it to the
    ''' actions.
    ''' </summary>
    Private dontReorganiseTagsMissing As Boolean
    ''' <summary>
    ''' Whether templates place files under a target folder; when false each file's own folder
    ''' becomes the template root, so the file is only renamed in place. It also decides which root
    ''' the list's filename columns are formatted against.
    ''' </summary>
    Private moveToFolder As Boolean
    ''' <summary>
    ''' Set in Load only for manual runs with files from outside the libraries; it is passed to
    ''' OnNotifyFilesMoved when the run completes.
    ''' </summary>
    Private moveToLibrary As Boolean = False
    ''' <summary>
    ''' Mirrors replaceExisting; SaveProperties forces it off in the library, auto-sweep and
    ''' single-file modes. While it is off, ExecuteAssessReorganisation checks targets for
    ''' duplicates.
    ''' </summary>
    Private allowFileReplacement As Boolean = False
    Private proceed As Boolean
    ''' <summary>
    ''' Counted by FileOrganisation_ErrorFileReorganisation; any error keeps the panel open after
    ''' the run instead of closing it with OK.
    ''' </summary>
    Private errorCount As Integer = 0
    ''' <summary>
    ''' These three flags are reset at the start of every assessment; actionButton_Click uses them
    ''' to block the run or to show one confirmation prompt, and EndAssessReorganisation shows the
    ''' duplicates label from anyDuplicates.
    ''' </summary>
    Private anyMissingTags As Boolean = False
    Private anyDuplicates As Boolean = False
    Private anyLongFilenames As Boolean = False
    ''' <summary>
    ''' Presets read from the presets file, most recent first; list index i matches item i of the
    ''' presets combo box, whose extra last item is the "new preset" entry with no history element.
    ''' </summary>
    Private history As List(Of FileNamingConvention)
    ''' <summary>
    ''' The template parsed from rule row 0; auto-sweep and single-file saves use its rules, and a
    ''' new preset copies its exceptions.
    ''' </summary>
    Private primaryNamingTemplate As FileNamingConvention
    Private musicNamingTemplate As FileNamingConvention
    Private audioBooksNamingTemplate As FileNamingConvention
    Private videoNamingTemplate As FileNamingConvention
    Private podcastsNamingTemplate As FileNamingConvention
    ''' <summary>
    ''' A clone of the podcast template whose root folder is overwritten for each episode whose
    ''' subscription has its own save folder, so podcastsNamingTemplate keeps the shared root.
    ''' </summary>
    Private podcastsCustomNamingTemplate As FileNamingConvention
    ''' <summary>
    ''' Filled by SetNamingTemplate in auto-organise mode with per-category rule arrays;
    ''' GetReorganisationAssessment uses it during assessment and SaveProperties stores it as the
    ''' library's organisation.
    ''' </summary>
    Private ReadOnly libraryTemplate As New LibraryOrganisation
    ''' <summary>
    ''' One entry per visible rule; each row's controls carry their list index in Tag, so rows are
    ''' only ever appended and never removed or reordered. Row 0 is the primary rule.
    ''' </summary>
    Private ReadOnly ruleRows As New List(Of RuleRow)
    ''' <summary>
    ''' OnPaint draws the separator above the buttons only while this is true; the auto-sweep and
    ''' single-file layouts turn it off.
    ''' </summary>
    Private separatorLineVisible As Boolean = True
    ''' <summary>
    ''' Set while code moves or adds controls, so OnLayoutSizeChanged doesn't call RefitControls on
    ''' a half-built layout.
    ''' </summary>
    Private disableResize As Boolean = False
    Private terminate As Boolean = False
    ''' <summary>
    ''' The task thread running ExecuteReorganisation; OnReorganisationCompleted clears it and Abort
    ''' cancels it.
    ''' </summary>
    Private reorganisationTask As TaskManager.TaskThread = Nothing
    ''' <summary>
    ''' Serialises ExecuteAssessReorganisation between the background assessment thread and the
    ''' direct calls made from actionButton_Click and ExecuteReorganisation, since each run replaces
    ''' fileReorganisationActions and sorts both arrays.
    ''' </summary>
    Private ReadOnly resourceLock As New Object
    ''' <summary>
    ''' Cleared when an assessment finishes and set again when the user ticks or unticks a file, so
    ''' ExecuteReorganisation re-assesses before running if the selection changed since the last
    ''' assessment.
    ''' </summary>
    Private assessmentRequired As Boolean = True
    ''' <summary>
    ''' The background thread of the latest assessment; AssessReorganisation aborts it if it is
    ''' still running before starting a new one.
    ''' </summary>
    Private assessmentThread As Threading.Thread = Nothing

    ''' <summary>
    ''' Groups the controls of one rule line. The controls also sit in the panel's Controls
    ''' collection; the row only keeps references for lookup and disposal.
    ''' </summary>
    Private Class RuleRow
        Public ReadOnly CheckedControl As New Controls.CheckBox
        Public ReadOnly MoveControl As Controls.ComboBox
        Public ReadOnly FromControl As Controls.TextBox
        Public ReadOnly ToControl As Controls.TextBox
        Public ReadOnly TemplateControl As Controls.TextBox
        Public ReadOnly ExceptWhenLabel As Controls.Label
        Public ReadOnly ExceptionButton As Controls.Button
        Public ReadOnly ExceptionInfo As Controls.Label
        Public ReadOnly Exceptions As New List(Of ExceptionRule)

        ''' <summary>
        ''' The constructor only stores the controls built by CreateRule; the checkbox passed in
        ''' replaces the one from the field initialiser.
        ''' </summary>
        Public Sub New(checkedCtl As Controls.CheckBox, moveCtl As Controls.ComboBox, fromCtl As Controls.TextBox, toCtl As Controls.TextBox, templateCtl As Controls.TextBox, exceptWhenCtl As Controls.Label, exceptionCtl As Controls.Button, exceptionInfoCtl As Controls.Label)
            Me.CheckedControl = checkedCtl
            Me.MoveControl = moveCtl
            Me.FromControl = fromCtl
            Me.ToControl = toCtl
            Me.TemplateControl = templateCtl
            Me.ExceptWhenLabel = exceptWhenCtl
            Me.ExceptionButton = exceptionCtl
            Me.ExceptionInfo = exceptionInfoCtl
        End Sub

        ''' <summary>
        ''' Disposes the row's own controls, then each exception's controls from last to first; the
        ''' Exceptions list itself is not cleared.
        ''' </summary>
        Public Sub Dispose()
            Me.CheckedControl.Dispose()
            Me.MoveControl.Dispose()
            Me.FromControl.Dispose()
            Me.ToControl.Dispose()
            Me.TemplateControl.Dispose()
            Me.ExceptWhenLabel.Dispose()
            Me.ExceptionButton.Dispose()
            Me.ExceptionInfo.Dispose()

            For index = Me.Exceptions.Count - 1 To 0 Step -1
                Me.Exceptions(index).Dispose()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The controls of one naming exception. CriteriaInfo.Tag holds the Query edited in the smart
    ''' playlist editor and NamingTemplate.Tag holds the FileNamingConvention parsed from the
    ''' template text; ParseNamingTemplate reads both tags, not the text.
    ''' </summary>
    Private Class ExceptionRule
        Public ReadOnly CriteriaCheck As Controls.CheckBox
        Public ReadOnly CriteriaInfo As Controls.TextBoxLabel
        Public ReadOnly NamingTemplate As Controls.TextBox

        Public Sub New(checkCtl As Controls.CheckBox, infoCtl As Controls.TextBoxLabel, templateCtl As Controls.TextBox)
            Me.CriteriaCheck = checkCtl
            Me.CriteriaInfo = infoCtl
            Me.NamingTemplate = templateCtl
        End Sub

        ''' <summary>
        ''' Disposes the three controls only; the caller removes the ExceptionRule from its row's
        ''' list.
        ''' </summary>
        Public Sub Dispose()
            Me.CriteriaCheck.Dispose()
            Me.CriteriaInfo.Dispose()
            Me.NamingTemplate.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Per-file state for the list: the user's selection, the last assessment's template, target
    ''' name, issues and status, and an optional filename the user typed in the list.
    ''' </summary>
    Private Class FileAssessment
        Public File As MediaFile
        Public Selected As Boolean
        Public ReadOnly Property IsOrganisable As Boolean
            Get
                ' Selected and a reason below ForceDisable: None, NoChange, LongFilename,
                ' MissingTags and Duplicate count as organisable, while device, web,
                ' library-locked, not-located, no-template and error rows don't.
                Return Selected AndAlso ExclusionReason < ExclusionReason.ForceDisable
            End Get
        End Property
        Public TemplateUsed As FileNamingConvention
        Public NewFilename As String
        ''' <summary>
        ''' Set when the user edits the new filename cell; the next assessment turns the file's
        ''' action into MoveToFolder with this exact target and skips duplicate checking for it.
        ''' </summary>
        Public FilenameOverride As String
        Public StatusMessage As String
        ''' <summary>
        ''' Copied from the action on every assessment; excludeMissingTags_Click reads it to move
        ''' rows between None and MissingTags without re-assessing.
        ''' </summary>
        Public Issues As ReorganisationIssues
        Public ExclusionReason As ExclusionReason
    End Class

    ''' <summary>
    ''' Orders the list: rows with higher exclusion reasons first, then by file URL.
    ''' </summary>
    Private NotInheritable Class FileAssessmentComparer
        Inherits Comparer(Of FileAssessment)

        Public Overrides Function Compare(assessment1 As FileAssessment, assessment2 As FileAssessment) As Integer
            If assessment2.ExclusionReason <> assessment1.ExclusionReason Then
                ' Reversed subtraction gives descending order: Duplicate (3) against None (0)
                ' returns 0 - 3 = -3, so the duplicate sorts first; Error (9) rows lead and
                ' NoChange (-1) rows come last.
                Return assessment2.ExclusionReason - assessment1.ExclusionReason
            Else
                ' StrCmpLogicalW compares runs of digits as numbers, so "Track 2" sorts before
                ' "Track 10" rather than after it.
                Return Win32.StrCmpLogicalW(CStr(assessment1.File.Url), CStr(assessment2.File.Url))
            End If
        End Function
    End Class
#End Region
#End Region
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Builds the list columns and attaches handlers; Load must follow before the panel is used,
    ''' since the rule rows and file assessments are created there.
    ''' </summary>
    Public Sub New(parent As FileOrganiserDialog, organisationType As FileOrganisationType)
        Me.parentDialog = parent
        Me.organisationType = organisationType
        Me.originalOrganisationType = organisationType

        Me.SuspendLayout()
        InitializeComponent()

        replaceExisting.Colors.Default = Settings.CurrentTheme.Colors.Controls.ListHeader
        duplicatesWarningLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        libraryWarningLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        selectColumn.Text = ""
        ' Equal width, minimum and maximum keep the checkbox column at a fixed 21 pixels.
        selectColumn.Width = 21
        selectColumn.MinimumWidth = 21
        selectColumn.MaximumWidth = 21

        sourceFilenameColumn.Tag = "sourceFilenameColumn"
        sourceFilenameColumn.Text = "original filename"
        sourceFilenameColumn.Width = 171

        destFilenameColumn.Tag = "destFilenameColumn"
        destFilenameColumn.Text = "new filename"
        destFilenameColumn.Width = 263

        statusColumn.Tag = "statusColumn"
        statusColumn.Text = "status"
        statusColumn.Width = 96

        fileList.Columns = New Controls.ListView.ColumnHeader() {selectColumn, sourceFilenameColumn, destFilenameColumn, statusColumn}
        ' The list is virtual: cell text and check state are fetched by row index from
        ' fileAssessments through these callbacks, so it must be invalidated whenever the array
        ' changes or is sorted.
        fileList.SetRetrieveHandlers(AddressOf fileList_GetSubItemText, AddressOf fileList_GetItemChecked, AddressOf fileList_SetItemChecked)

        ' Replaces the text of the child controls with translations looked up under the "Org"
        ' prefix.
        Localisation.SetTranslatedValues("Org", Me.Controls)

        charMappingButton.Font = Fonts.[Small]
        addRuleButton.Font = Fonts.[Small]
        duplicatesWarningLabel.Font = Fonts.Bold
        Me.folderErrorProvider.SetIconAlignment(toPathEnabled, ErrorIconAlignment.MiddleRight)

        Me.ResumeLayout()

        ' Handlers are attached only here, so values set by InitializeComponent and the setup
        ' above don't trigger them.
        AddHandler presets.SelectedIndexChanged, AddressOf presets_SelectedIndexChanged
        AddHandler presets.ItemDelete, AddressOf presets_ItemDelete
        AddHandler toPathEnabled.Click, AddressOf toPathEnabled_Click
        AddHandler namingTemplateEnabled.Click, AddressOf namingTemplateEnabled_Click
        AddHandler addRuleButton.Click, AddressOf addRuleButton_Click
        AddHandler fileList.BeforeEdit, AddressOf fileList_BeforeEdit
        AddHandler fileList.AfterEdit, AddressOf fileList_AfterEdit
        AddHandler fileList.ItemCheck, AddressOf fileList_ItemCheck
        AddHandler fileList.ColumnWidthChanging, AddressOf fileList_ColumnWidthChanging
        AddHandler charMappingButton.Click, AddressOf charMappingButton_Click
        AddHandler replaceExisting.Click, AddressOf replaceExisting_Click
        AddHandler excludeMissingTags.Click, AddressOf excludeMissingTags_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
    End Sub

    ''' <summary>
    ''' Cancels a queued or running organisation through the task's own dialog and, if a run was
    ''' active, reports the taskbar activity as ended without success.
    ''' </summary>
    Private Sub Abort()
        If (reorganisationTask IsNot Nothing) Then
            reorganisationTask.AbortWithDialog()
            reorganisationTask = Nothing
        End If

        If (Me.IsActive) Then
            Me.IsActive = False
            TaskBar.SetActivityCompleted(False, False)
        End If
    End Sub

    ''' <summary>
    ''' Called once the panel is hosted: Enter runs the action and Escape closes. It focuses rule
    ''' row 0, so Load must have created at least one rule. Auto-minimise is hidden for a modal
    ''' dialog.
    ''' </summary>
    Public Sub CompleteInitialisation()
        parentDialog.AcceptButton = actionButton
        parentDialog.CancelButton = closeButton

        Me.ruleRows(0).ToControl.Focus()

        If parentDialog.Modal Then Me.autoMinimise.Visible = False
    End Sub

    ''' <summary>
    ''' Only the first change relabels the close button; later calls do nothing.
    ''' </summary>
    Private Sub SetDirty()
        If Not isDirty Then
            isDirty = True
            closeButton.Text = Localisation.CancelValue
        End If
    End Sub

    ''' <summary>
    ''' Sets the mode, builds the rows and layout for that mode, then assesses the files. The order
    ''' matters: rows and templates must exist before AssessReorganisation reads them, and the
    ''' baseline sizes are taken only after every mode-specific layout change.
    ''' </summary>
    Public Sub Load(files As List(Of MediaFile), copyFiles As Boolean)
        ' Captured before the type can change below, so it is true only when the caller itself
        ' asked to organise the library, not when a manual run is promoted to auto-organise.
        Dim organiseLibrary = (Me.organisationType = FileOrganisationType.LibraryAutoOrganise)
        keepVirtualFilename = (Me.organisationType = FileOrganisationType.LibraryAutoSweep OrElse Me.organisationType = FileOrganisationType.LibraryAutoOrganise)
        moveToLibrary = False

        Dim isFromLibrary = True
        Dim isPodcast = False
        Dim canMoveToOrganisedFolder = False
        Dim canMoveToAudioBooksFolder = False
        Dim canMoveToMusicFolder = False
        Dim canMoveToVideoFolder = False

        ' Each file lands in one branch: podcasts are counted, music-library and non-library files
        ' enable the music rule, video and audiobook library files enable those rules, and any
        ' file outside the libraries clears isFromLibrary.
        If (Not files Is Nothing) Then
            Dim podcastCount As Integer = 0
            files = FileHelper.GetConsolidatedFiles(files)
            For Each mediaFile In files
                If mediaFile.IsPodcast Then
                    podcastCount += 1
                ElseIf (mediaFile.IsInMusicLibrary) Then
                    canMoveToOrganisedFolder = True
                ElseIf (mediaFile.IsInVideoLibrary) Then
                    canMoveToVideoFolder = True
                ElseIf (mediaFile.IsInAudioBookLibrary) Then
                    canMoveToAudioBooksFolder = True
                Else
                    isFromLibrary = False
                    canMoveToOrganisedFolder = True
                End If
            Next

            ' Podcast mode needs every file to be a podcast and no copy: three podcasts out of
            ' three switch the mode, while two podcasts and one song keep the caller's mode.
            isPodcast = (podcastCount > 0 AndAlso podcastCount = files.Count AndAlso Not copyFiles)
            If (isPodcast) Then
                Me.organisationType = FileOrganisationType.Podcast
            ElseIf (Me.organisationType = FileOrganisationType.Manual) Then
                ' A manual request over files that all come from the library, while the library is
                ' kept organised and nothing is copied, becomes an auto-organise run, so the
                ' library's own rules are used instead of the manual templates.
                If (isFromLibrary AndAlso Library.KeepOrganised AndAlso Not copyFiles) Then
                    keepVirtualFilename = True
                    Me.organisationType = FileOrganisationType.LibraryAutoOrganise
                End If
            End If

            'organise files
            Me.files = files
            ' Count - 1 as the upper bound gives exactly one assessment per consolidated file; an
            ' empty list gives an empty array.
            ReDim fileAssessments(files.Count - 1)

            For itemIndex = 0 To files.Count - 1
                Dim assessment As New FileAssessment
                Me.fileAssessments(itemIndex) = assessment
                assessment.File = files(itemIndex)
            Next
        End If

        Me.copyFiles = copyFiles

        Me.SuspendLayout()

        Me.ScaleToFont()

        If (organisationType = FileOrganisationType.LibraryAutoOrganise) Then

            ' Only a direct library request adds rule rows for every category shown in the
            ' navigator; a promoted manual run gets rows only for the categories its files belong
            ' to.
            If (organiseLibrary) Then
                canMoveToOrganisedFolder = True
                parentDialog.Text = Localisation.GetTranslation("Org.msg.OrgLibFi", "Organise Library Files")
                If (Settings.PanelConfiguration.Navigator.ShowVideo) Then
                    canMoveToVideoFolder = True
                End If
                If (Settings.PanelConfiguration.Navigator.ShowAudioBooks) Then
                    canMoveToAudioBooksFolder = True
                End If
            End If

            ' The checkbox shows the inverse of the library's "allow reorganise with tags missing"
            ' setting.
            dontReorganiseTagsMissing = Not Library.Settings.AllowReorganiseTagsMissing
            Me.presetHeader.Visible = False
            Me.presets.Visible = False
            Me.libraryWarningLabel.Visible = True
            Me.toPathEnabled.CheckVisible = False
            Me.toPathEnabled.Checked = True
            Me.namingTemplateEnabled.CheckVisible = False
            Me.namingTemplateEnabled.Checked = True
            Me.fileList.Top -= 10
            Me.fileList.FitHeight(8)
            Me.moveAllFiles.Top = Me.fileList.Bottom + 18
            Me.moveAllFiles.Checked = Library.Settings.MoveNonMediaFiles
            Me.addToLibrary.Visible = False
            Me.replaceExisting.Visible = False
            Me.excludeMissingTags.Top = Me.moveAllFiles.Bottom + 2
            Me.excludeMissingTags.Checked = dontReorganiseTagsMissing
            Me.duplicatesWarningLabel.Top = Me.moveAllFiles.Top
            Me.autoMinimise.Visible = False
            Me.autoMinimise.Checked = False

            ' Rule row 0 is the mandatory music rule: it is forced on and its checkbox disabled,
            ' so it can't be switched off while other rules can.
            If (canMoveToOrganisedFolder) Then
                For Each rule In Library.Organisation.MusicOrganisation
                    CreateRule(MediaCategory.Music, CreateFileNamingSettings(rule))
                Next
                Me.ruleRows(0).CheckedControl.Checked = True
                Me.ruleRows(0).CheckedControl.Enabled = False
                SetRuleActive(Me.ruleRows(0))
            End If

            If (canMoveToAudioBooksFolder) Then
                For Each rule In Library.Organisation.AudioBookOrganisation
                    CreateRule(MediaCategory.AudioBook, CreateFileNamingSettings(rule))
                Next
            End If

            If (canMoveToVideoFolder) Then
                For Each rule In Library.Organisation.VideoOrganisation
                    CreateRule(MediaCategory.Video, CreateFileNamingSettings(rule))
                Next
            End If
        ElseIf (organisationType = FileOrganisationType.LibraryAutoSweep) Then
            ' Auto-sweep only edits the folder monitor's naming: a single music rule with no file
            ' list, presets or assessment; the action button becomes "Update" and saves.
            parentDialog.Text = Localisation.GetTranslation("Org.msg.AutoSweep", "Auto-Sweep Rules")
            Me.presetHeader.Visible = False
            Me.presets.Visible = False
            Me.moveLabel.Visible = False
            Me.fromPathLabel.Visible = False
            Me.toPathEnabled.CheckVisible = False
            Me.toPathEnabled.Checked = True
            Me.namingTemplateEnabled.CheckVisible = False
            Me.namingTemplateEnabled.Checked = True
            Me.addRuleButton.Visible = False
            Me.fileList.Visible = False

            ' The exceptions list starts empty so CreateRule adds none; the stored exceptions are
            ' added further down, after the row's label has been moved, because in this mode
            ' AddException places each exception relative to ExceptWhenLabel.
            Dim namingSettings As New Settings.FileNamingSettings
            namingSettings.UseFolderNaming = True
            namingSettings.UseFileNaming = True
            namingSettings.BaseFolderPath = Library.Settings.FolderMonitor.AutoSweepFileNaming.RootFolderPath
            namingSettings.NamingRules = Library.Settings.FolderMonitor.AutoSweepFileNaming.Rules
            namingSettings.NamingExceptions = New List(Of FileNamingException)

            CreateRule(MediaCategory.Music, namingSettings)
            Dim row As RuleRow = Me.ruleRows(0)
            row.MoveControl.Visible = False

            Me.toPathEnabled.Location = New Point(Me.moveLabel.Left - 15, Me.moveLabel.Top - 5)
            Me.toPathEnabled.Text = Localisation.GetTranslation("Org.ctl.CFA024E9", "move files to folder:")
            row.ToControl.Bounds = New Rectangle(Me.toPathEnabled.Left, Me.toPathEnabled.Bottom + 1, Display.GetFontScaledWidth(550), TextBox.DefaultHeight)

            Me.namingTemplateEnabled.Location = New Point(Me.toPathEnabled.Left, row.ToControl.Bottom + 3)
            row.TemplateControl.Bounds = New Rectangle(Me.namingTemplateEnabled.Left, Me.namingTemplateEnabled.Bottom + 1, Display.GetFontScaledWidth(550), TextBox.DefaultHeight)

            row.ExceptWhenLabel.Location = New Point(Me.namingTemplateEnabled.Left, row.TemplateControl.Bottom + 6)
            row.ExceptionButton.Location = New Point(row.ExceptWhenLabel.Right, row.TemplateControl.Bottom + 5)

            namingSettings.NamingExceptions.AddRange(Library.Settings.FolderMonitor.AutoSweepFileNaming.Exceptions)
            AddExceptions(row, namingSettings.NamingExceptions)

            Me.charMappingButton.Location = New Point(row.ToControl.Right - Me.charMappingButton.Width, row.ToControl.Top - Me.charMappingButton.Height - 1)
            Me.excludeMissingTags.Visible = False
            Me.addToLibrary.Visible = False
            Me.replaceExisting.Visible = False
            Me.moveAllFiles.Visible = False
            Me.separatorLineVisible = False
            Me.autoMinimise.Visible = False
            ' Buttons and panel move up 200 pixels to reclaim the space of the hidden file list.
            Me.closeButton.Location = New Point(row.ToControl.Right - Me.closeButton.Width, Me.closeButton.Top - 200)
            Me.actionButton.Location = New Point(Me.closeButton.Left - Me.actionButton.Width - 10, Me.actionButton.Top - 200)
            Me.actionButton.Text = Localisation.GetTranslation("Main.btn.Update", "Update")
            Me.Size = New Size(row.ToControl.Right + 18, Me.Height - 200)

        Else
            Dim showPresets = (Not isPodcast)
            Me.addRuleButton.Visible = False
            ' Removes the height of the add-rule button line, which only auto-organise uses.
            Me.AdjustHeight(-(Display.DefaultFontHeight + 6))
            Dim templatePresetShift = Me.toPathEnabled.Left - Me.fromPathLabel.Left
            Me.presetHeader.Visible = showPresets
            Me.presets.Left = Me.presetHeader.Right
            Me.presets.Visible = showPresets
            Me.moveLabel.Left = Me.presetHeader.Left
            Me.fromPathLabel.Visible = False
            Me.namingTemplateEnabled.Left -= (templatePresetShift \ 2 + 20)
            Me.toPathEnabled.Left = Me.fromPathLabel.Left

            ' Single file: one rule row built without settings, so its folder and template are
            ' filled here. The hidden category combo is set to audiobooks or video when the file
            ' comes from those libraries, which selects the template used for the assessment.
            If (organisationType = FileOrganisationType.SingleFileInteractive) Then
                Me.CreateRule()
                Dim row As RuleRow = Me.ruleRows(0)
                Me.presetHeader.Visible = False
                Me.presets.Visible = False
                dontReorganiseTagsMissing = False
                Me.moveLabel.Visible = False
                row.CheckedControl.Visible = False
                If (canMoveToAudioBooksFolder) Then
                    row.MoveControl.SelectedIndex = 1
                ElseIf (canMoveToVideoFolder) Then
                    row.MoveControl.SelectedIndex = 2
                End If
                row.MoveControl.Visible = False
                Me.toPathEnabled.Location = New Point(Me.moveLabel.Left, Me.moveLabel.Top - 15)
                Me.toPathEnabled.Text = Localisation.GetTranslation("Org.ctl.CFA024E9", "move files to folder:")
                row.ToControl.Bounds = New Rectangle(Me.toPathEnabled.Left + 18, Me.toPathEnabled.Bottom + 1, Display.GetFontScaledWidth(550), TextBox.DefaultHeight)
                ' The destination starts as the file's current folder; this uses the files
                ' parameter, so a non-empty list is expected.
                row.ToControl.Text = files(0).Url.FolderPath

                Me.namingTemplateEnabled.Location = New Point(Me.moveLabel.Left, row.ToControl.Bottom + 3)
                row.TemplateControl.Bounds = New Rectangle(Me.namingTemplateEnabled.Left + 18, Me.namingTemplateEnabled.Bottom + 1, Display.GetFontScaledWidth(550), TextBox.DefaultHeight)
                Me.namingTemplateEnabled.Checked = True
                ' The template comes from the saved in-place naming rules and is shown as editable
                ' text.
                row.TemplateControl.Text = NamingConvention.ToString(Settings.OrganisationSettings.InPlaceFileNaming, True, False, False)

                row.ExceptWhenLabel.Visible = False
                row.ExceptionButton.Visible = False

                Me.fileList.Top += 10
                Me.fileList.Width = row.ToControl.Right - Me.toPathEnabled.Left
                Me.fileList.FitHeight(3)

                Me.charMappingButton.Location = New Point(row.ToControl.Right - Me.charMappingButton.Width, row.ToControl.Top - Me.charMappingButton.Height - 1)
                Me.excludeMissingTags.Visible = False
                Me.addToLibrary.Visible = False
                Me.replaceExisting.Visible = False
                Me.moveAllFiles.Visible = False
                Me.separatorLineVisible = False
                Me.autoMinimise.Visible = False
                Me.closeButton.Location = New Point(Me.fileList.Right - Me.closeButton.Width, Me.closeButton.Top - 120)
                Me.actionButton.Location = New Point(Me.closeButton.Left - Me.actionButton.Width - 10, Me.actionButton.Top - 120)
                ' The layout shrinks by 120 pixels because this mode hides all the option
                ' checkboxes.
                Me.Size = New Size(Me.fileList.Right + 14, Me.Height - 120)

            Else
                If (organisationType = FileOrganisationType.Podcast) Then
                    Dim namingSettings As New Settings.FileNamingSettings
                    namingSettings.BaseFolderPath = Library.Settings.Subscriptions.RootFolderPath
                    If (Library.Settings.Subscriptions.NamingTemplate.Length = 0) Then
                        ' With no saved podcast template a two-rule default is used: the episode
                        ' date followed by a "\" separator, then the title.
                        namingSettings.NamingRules = {New NamingRule(TagCode.EpisodeDate, "\"), New NamingRule(TagCode.Title)}
                    Else
                        namingSettings.NamingRules = NamingConvention.GetRules(Library.Settings.Subscriptions.NamingTemplate)
                    End If
                    namingSettings.UseFolderNaming = True
                    namingSettings.UseFileNaming = True
                    namingSettings.FromRootFolderPath = Library.Settings.Subscriptions.RootFolderPath.RootFolderPath
                    namingSettings.NamingExceptions = New List(Of FileNamingException)
                    CreateRule(MediaCategory.Podcast, namingSettings)
                    ' Only a dialog opened in podcast mode locks the folder and template toggles
                    ' and hides the option checkboxes; a run promoted to podcast mode keeps them.
                    If (originalOrganisationType = FileOrganisationType.Podcast) Then
                        Me.fileList.Top -= (Display.DefaultFontHeight + Display.DpiScaledPx(10))
                        Me.toPathEnabled.Enabled = False
                        Me.namingTemplateEnabled.Enabled = False
                        Me.addToLibrary.Visible = False
                        Me.replaceExisting.Visible = False
                        Me.moveAllFiles.Visible = False
                        Me.excludeMissingTags.Visible = False
                        Me.autoMinimise.Visible = False
                    End If

                Else
                    ' Manual mode: the presets combo is filled from the saved presets, each item
                    ' showing a shortened root folder followed by the preset's template text.
                    history = Me.GetPresets
                    presets.BeginUpdate()
                    For Each convention In history
                        Dim presetName = convention.ToString
                        Dim nameWidth = TextRenderer.MeasureText(presetName, presets.Font, New Size).Width
                        Dim shortenedFolder As String
                        ' The folder prefix is dropped when the template text alone nearly fills
                        ' the combo (22 pixels are kept free) or when the preset has no root
                        ' folder.
                        If (nameWidth >= presets.Width - 22 OrElse convention.RootFolderPath.IsEmpty) Then
                            shortenedFolder = ""
                        Else
                            ' MeasureText with ModifyString writes the ellipsis into the string's
                            ' own buffer, so a copy is measured to leave the preset's path
                            ' untouched; the shortened text ends at a NUL character and is cut
                            ' there.
                            shortenedFolder = String.Copy(convention.RootFolderPath)
                            TextRenderer.MeasureText(shortenedFolder, presets.Font, New Size(presets.Width - nameWidth - 22, 0), TextFormatFlags.ModifyString Or TextFormatFlags.PathEllipsis)
                            Dim nullAt = shortenedFolder.IndexOf(ChrW(0))
                            If (nullAt <> -1) Then
                                shortenedFolder = shortenedFolder.Substring(0, nullAt)
                            End If
                        End If
                        presets.AddItem(shortenedFolder & presetName)
                    Next

                    ' The extra last item has no history element; the selection and delete
                    ' handlers ignore it. Selecting item 0 here has no effect yet because
                    ' isLoadComplete is still false.
                    presets.AddItem(Localisation.GetTranslation("Org.msg.<FNP", "<New File Naming Preset>"))
                    presets.SelectedIndex = 0
                    presets.EndUpdate()

                    ' One rule per category found in the files, each prefilled from that
                    ' category's saved naming settings.
                    If (canMoveToOrganisedFolder) Then
                        CreateRule(MediaCategory.Music, Settings.OrganisationSettings.MusicFileNaming)
                    End If
                    If (canMoveToAudioBooksFolder) Then
                        CreateRule(MediaCategory.AudioBook, Settings.OrganisationSettings.AudioBookFileNaming)
                    End If
                    If (canMoveToVideoFolder) Then
                        CreateRule(MediaCategory.Video, Settings.OrganisationSettings.VideoFileNaming)
                    End If
                End If

                ' Copying points every row at the last copy folder and turns off missing-tag
                ' exclusion, since these files are copied rather than moved.
                If (copyFiles) Then
                    Me.fileList.FitHeight(9)
                    parentDialog.Text = Localisation.GetTranslation("Main.menu.CFtoOF", "Copy Files to Organised Folder")
                    Me.moveLabel.Text = Localisation.GetTranslation("Org.msg.copy", "copy:")
                    For index = 0 To Me.ruleRows.Count - 1
                        Me.ruleRows(index).ToControl.Text = Settings.OrganisationSettings.LastCopyToDirectory
                    Next
                    dontReorganiseTagsMissing = False
                    Me.excludeMissingTags.Visible = False
                    Me.addToLibrary.Visible = False
                    Me.moveAllFiles.Visible = False
                    Me.replaceExisting.Top = Me.fileList.Bottom + 12
                Else
                    ' The list gets 10 rows instead of 7 in podcast mode, where the option
                    ' checkboxes are hidden.
                    Me.fileList.FitHeight(If(originalOrganisationType <> FileOrganisationType.Podcast, 7, 10))
                    Me.excludeMissingTags.Top = Me.fileList.Bottom + 12
                    Me.addToLibrary.Top = Me.excludeMissingTags.Bottom + 2
                    Me.moveAllFiles.Top = Me.addToLibrary.Bottom + 2
                    Me.moveAllFiles.Checked = Settings.OrganisationSettings.MoveNonMusicFiles
                    dontReorganiseTagsMissing = Settings.OrganisationSettings.DontReorganiseTagsMissing
                    Me.excludeMissingTags.Checked = dontReorganiseTagsMissing
                    ' When every file already belongs to the library (or is a podcast),
                    ' add-to-library is shown ticked and locked; otherwise the user decides and
                    ' the run reports it moved files into the library.
                    If (isFromLibrary OrElse isPodcast) Then
                        Me.addToLibrary.Checked = True
                        Me.addToLibrary.Enabled = False
                    Else
                        moveToLibrary = True
                        Me.addToLibrary.Checked = Settings.OrganisationSettings.AddManualOrganisedToLibrary
                        Me.addToLibrary.Enabled = True
                    End If

                    Me.duplicatesWarningLabel.Top = Me.excludeMissingTags.Top
                End If

                Me.autoMinimise.Checked = Settings.GuiSettings.AutoMinimiseDialogWindow
            End If
        End If

        ' Baselines for RefitControls, taken after all mode-specific resizing so later growth is
        ' measured from the finished layout.
        Me.baseSize = Me.Size
        Me.baseMidWidth = Me.namingTemplateEnabled.Left
        lastSize = baseSize

        SetReplaceExistingLocation()
        RefitControls()
        Me.ResumeLayout()

        ' Source checks come first so files that can't be organised are excluded before the
        ' templates are assessed; auto-sweep has no file list and so no assessment.
        AssessSourceFiles()
        SetFolderNamingEnabled()
        If (organisationType <> FileOrganisationType.LibraryAutoSweep) Then
            AssessReorganisation()
        End If
        isLoadComplete = True
    End Sub

    ''' <summary>
    ''' Copies one library rule into editable settings, both naming parts turned on. A rule with no
    ''' naming rules also gets no exceptions; otherwise the exceptions are copied into a new list,
    ''' which is what rule row editing then fills.
    ''' </summary>
    Private Function CreateFileNamingSettings(rule As FileOrganisation) As Settings.FileNamingSettings
        Dim namingSettings As New Settings.FileNamingSettings
        namingSettings.Enabled = rule.Enabled
        namingSettings.UseFolderNaming = True
        namingSettings.UseFileNaming = True
        namingSettings.FromRootFolderPath = rule.FromRootFolderPath
        namingSettings.BaseFolderPath = rule.FileNaming.RootFolderPath
        If (rule.FileNaming.Rules.Length = 0) Then
            namingSettings.NamingRules = {}
            namingSettings.NamingExceptions = New List(Of FileNamingException)
        Else
            namingSettings.NamingRules = rule.FileNaming.Rules
            namingSettings.NamingExceptions = New List(Of FileNamingException)(rule.FileNaming.Exceptions)
        End If
        Return namingSettings
    End Function
#End Region

#Region "Layout"
    ''' <summary>
    ''' Column 1 is the source file, column 2 the target name and column 3 the status; the select
    ''' column and any other column get an empty string.
    ''' </summary>
    Private Function fileList_GetSubItemText(itemIndex As Integer, colIndex As Integer) As String
        Select Case colIndex
            Case 1
                Dim assessment = fileAssessments(itemIndex)
                ' When moving to a folder with a known template, the source is formatted against
                ' the template's root folder, the same root ExecuteAssessReorganisation uses for
                ' the new filename.
                Return CStr(If(moveToFolder AndAlso assessment.TemplateUsed IsNot Nothing, assessment.File.Url(assessment.TemplateUsed.RootFolderPath), assessment.File.Url))
            Case 2
                Dim assessment = fileAssessments(itemIndex)
                ' A None row shows the user's override if there is one, otherwise the computed
                ' name or "<no change>" when the name is empty; long, duplicate and error rows
                ' show the computed name; missing-tag rows show it only when it isn't empty; other
                ' reasons show nothing.
                Select Case assessment.ExclusionReason
                    Case ExclusionReason.None
                        ' NewFilename stays Nothing until an assessment has set it, for example
                        ' while moving to a folder with no template, so the cell is blank.
                        If (assessment.NewFilename IsNot Nothing) Then
                            If (assessment.FilenameOverride Is Nothing) Then
                                Return If(String.IsNullOrEmpty(assessment.NewFilename), Localisation.GetTranslation("Org.msg.<nch", "<no change>"), assessment.NewFilename)
                            Else
                                Return assessment.FilenameOverride
                            End If
                        End If
                    Case ExclusionReason.LongFilename, ExclusionReason.Duplicate, ExclusionReason.Error
                        Return assessment.NewFilename
                    Case ExclusionReason.MissingTags
                        If Not (String.IsNullOrEmpty(assessment.NewFilename)) Then
                            Return assessment.NewFilename
                        End If
                End Select
            Case 3
                Dim assessment = fileAssessments(itemIndex)
                Select Case assessment.ExclusionReason
                    Case ExclusionReason.None
                        ' A None row has a status message only during a run (Organising..., Done)
                        ' or after a failed one.
                        If (assessment.StatusMessage IsNot Nothing) Then
                            Return assessment.StatusMessage
                        End If
                    Case ExclusionReason.NotLocated
                        Return Localisation.GetTranslation("Org.msg.nolo", "not located")
                    Case ExclusionReason.WebFile
                        Return Localisation.GetTranslation("Org.msg.noonco", "not on computer")
                    Case ExclusionReason.LibraryFile
                        Return Localisation.GetTranslation("Org.msg.fl-pool", "filename locked - part of organised library")
                    Case ExclusionReason.ForceDisable
                        Return Localisation.GetTranslation("Org.msg.denosu", "device not supported")
                    Case ExclusionReason.NoTemplate
                        Dim category As String
                        Select Case assessment.File.Category
                            Case MediaCategory.Video
                                category = Localisation.GetTranslation("Sys.ctl.758400CD", "video")
                            Case MediaCategory.AudioBook
                                category = Localisation.GetTranslation("Sys.ctl.EEB27990", "audiobooks")
                            Case Else
                                category = Localisation.GetTranslation("Org.msg.music", "music")
                        End Select
                        ' The file's drive root without its last character: a root of "E:\"
                        ' appears as "E:", giving, say, "no Music rule for E:" after ProperCase
                        ' capitalises the category.
                        Dim device = assessment.File.Url.FolderPath.RootFolderPath
                        Return String.Format(Localisation.GetTranslation("Org.msg.norudef0", "no {0} rule for {1}"), StrConv(category, VbStrConv.ProperCase), device.Substring(0, device.Length - 1))
                    Case ExclusionReason.Duplicate
                        Return Localisation.GetTranslation("Org.msg.duplicate", "duplicate")
                    Case ExclusionReason.LongFilename
                        Return Localisation.GetTranslation("Org.msg.fishort", "long filename")
                    Case ExclusionReason.NoChange
                        Return Localisation.GetTranslation("Org.msg.noch", "no change")
                    Case ExclusionReason.MissingTags
                        Return assessment.StatusMessage
                    Case ExclusionReason.Error
                        ' Error rows show the exception message from the run followed by a note
                        ' that the file was not moved.
                        Return assessment.StatusMessage & Localisation.GetTranslation("Org.msg.Fraiol", " File remains at it's original location")
                End Select
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' In podcast mode every row shows ticked. Otherwise only None and LongFilename rows can show
    ''' ticked, according to Selected; any other reason always shows unticked.
    ''' </summary>
    Private Function fileList_GetItemChecked(itemIndex As Integer) As Boolean
        If (originalOrganisationType = FileOrganisationType.Podcast) Then Return True
        Select Case fileAssessments(itemIndex).ExclusionReason
            Case ExclusionReason.None, ExclusionReason.LongFilename
                Return fileAssessments(itemIndex).Selected
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Stores the new state directly; fileList_ItemCheck has already decided whether the change is
    ''' allowed.
    ''' </summary>
    Private Sub fileList_SetItemChecked(itemIndex As Integer, checked As Boolean)
        fileAssessments(itemIndex).Selected = checked
    End Sub
#End Region

#Region "Report"
    ''' <summary>
    ''' Draws the separator 15 pixels above the action button in a colour halfway between the input
    ''' border colour and the panel background.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        If Not (separatorLineVisible) Then Exit Sub
        Using pen As New Pen(ColorElement.GetMidColor(Settings.CurrentTheme.Colors.Controls.InputControl.Default.BorderColor, Settings.CurrentTheme.Colors.InputPanel.Default.BackColor, 0.5))
            e.Graphics.DrawLine(pen, Display.DpiScaledPx(5), Me.actionButton.Top - 15, Me.Width - Display.DpiScaledPx(10), Me.actionButton.Top - 15)
        End Using
    End Sub
#End Region

#Region "Interaction"
    Protected Overrides Sub OnLayoutSizeChanged()
        ' Adjust the sizes as per the resizing of the controls.
        If Not (disableResize) Then
            RefitControls()
        End If
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Horizontal growth is measured from the Load baseline and vertical growth from lastSize. Only
    ''' the manual, single-file and podcast layouts stretch; every mode realigns the
    ''' character-mapping button and clips the presets combo.
    ''' </summary>
    Private Sub RefitControls()
        Dim deltaX = Me.Width - baseSize.Width
        Dim deltaY = Me.Height - lastSize.Height

        Select Case organisationType
            Case FileOrganisationType.Manual, FileOrganisationType.SingleFileInteractive, FileOrganisationType.Podcast
                ' The template column takes half of the extra width: 100 pixels wider than the
                ' baseline moves it 50 pixels right, and the folder boxes widen to meet it.
                namingTemplateEnabled.Left = baseMidWidth + deltaX \ 2
                For Each row In ruleRows
                    row.ToControl.Width = namingTemplateEnabled.Left - toPathEnabled.Left - 2
                    row.TemplateControl.Left = namingTemplateEnabled.Left
                    row.TemplateControl.Width = Me.Width - namingTemplateEnabled.Left - Display.DpiScaledPx(14)
                    For Each exceptionEntry In row.Exceptions
                        exceptionEntry.CriteriaInfo.Width = row.ToControl.Width
                        exceptionEntry.NamingTemplate.Left = row.TemplateControl.Left
                        exceptionEntry.NamingTemplate.Width = row.TemplateControl.Width
                    Next
                Next
                ' The presets combo grows by two thirds of the extra width, for example 60 pixels
                ' for a panel 90 pixels wider.
                presets.Width = Me.Width - Display.GetDpiScaledWidth(352) - (deltaX \ 3)
                ' The file list takes all of the extra height; the controls below it move down by
                ' the same amount in the loop that follows.
                fileList.Size = New Size(Me.Width - Display.DpiScaledPx(24), fileList.Height + deltaY)
                ' The top of the options block is the higher of the two option checkboxes; every
                ' control at or below it moves with the bottom edge.
                Dim separatorY = excludeMissingTags.Top
                If (moveAllFiles.Top < separatorY) Then
                    separatorY = moveAllFiles.Top
                End If
                For Each ctl As Control In Me.Controls
                    If (ctl.Top >= separatorY) Then
                        ctl.Top += deltaY
                    End If
                Next
                SetReplaceExistingLocation()
                closeButton.Left = fileList.Right - closeButton.Width
                actionButton.Left = closeButton.Left - actionButton.Width - Display.DpiScaledPx(10)
        End Select

        ' The character-mapping button stays right-aligned to rule 0's template box, and the
        ' presets combo is trimmed to keep a 40 pixel gap before it.
        charMappingButton.Left = ruleRows(0).TemplateControl.Right - charMappingButton.Width
        If (presets.Right > charMappingButton.Left - Display.DpiScaledPx(40)) Then
            presets.Width = charMappingButton.Left - Display.DpiScaledPx(40) - presets.Left
        End If
    End Sub
#End Region

#Region "Ok&Cancel"
    ''' <summary>
    ''' In auto-organise mode the rule edits are saved even when closing without running, though no
    ''' preset is recorded.
    ''' </summary>
    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        If (organisationType = FileOrganisationType.LibraryAutoOrganise) Then
            SaveProperties(False)
        End If
        If (Me.IsActive) Then TaskBar.SetActivityCompleted(False, True)
        OnPanelClosing(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Auto-sweep just saves and closes. Other modes run the checks and prompts, save settings,
    ''' lock the controls and hand the work to a task thread; single-file mode returns its result
    ''' directly without running anything.
    ''' </summary>
    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        If (organisationType = FileOrganisationType.LibraryAutoSweep) Then
            SetNamingTemplate()
            SaveProperties(True)
            OnPanelClosing(DialogResult.OK)
            Exit Sub
        ElseIf (organisationType = FileOrganisationType.LibraryAutoOrganise) Then
            ' A fresh assessment runs right here on the UI thread with list updates turned off
            ' (second element False), so anyDuplicates is current; any duplicate stops the run.
            currentRunId += 1
            ExecuteAssessReorganisation(New Object() {currentRunId, False})
            If (anyDuplicates) Then Exit Sub
            ' Proceed organises the library now, before Preferences are saved: MoveToLibrary moves
            ' files only while KeepOrganised is on.
            Library.KeepOrganised = True
        End If

        ' At most one prompt is shown: long filenames take precedence over missing tags, and any
        ' answer other than Yes cancels.
        If (organisationType <> FileOrganisationType.SingleFileInteractive) Then
            If (anyLongFilenames) Then
                If (ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Org.msg.FiToLoMsg", "One or more of your files will be reorganised using a shortened filename so the length does not exceed the Windows Explorer 260 character limit. Do you want to proceed?"), MessageBoxButtons.OKCancel, DialogResult.No) <> DialogResult.Yes) Then
                    Exit Sub
                End If
            ElseIf (anyMissingTags) Then
                If (dontReorganiseTagsMissing) Then
                    If (ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Org.msg.Oomoyfhtm-", "One or more of your files has tags missing - these files have been excluded and will NOT be re-organised. Do you want to proceed?"), MessageBoxButtons.OKCancel, DialogResult.No) <> DialogResult.Yes) Then
                        Exit Sub
                    End If
                Else
                    If (ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Org.msg.Oomoyfhtm-.2", "One or more of your files has tags missing - these files will be re-organised using default generic values for the missing tags. Do you want to proceed?"), MessageBoxButtons.OKCancel, DialogResult.No) <> DialogResult.Yes) Then
                        Exit Sub
                    End If
                End If
            End If
        End If

        Me.Cursor = Cursors.WaitCursor
        Me.IsActive = True
        ' Settings are saved before the run, including the preset history.
        SaveProperties(True)

        ' Only the list, the auto-minimise box and the close button, now labelled Cancel, stay
        ' usable during the run.
        For Each ctl As Control In Me.Controls
            If (ctl IsNot fileList AndAlso ctl IsNot autoMinimise AndAlso ctl IsNot closeButton) Then
                ctl.Enabled = False
            End If
        Next

        Me.closeButton.Cursor = Cursors.Default
        Me.closeButton.Text = Localisation.CancelValue

        ' Single file: no task runs here; the assessed action for the one file is handed back
        ' through OrganisedFilename, or the dialog closes with Cancel when nothing would change.
        If (organisationType = FileOrganisationType.SingleFileInteractive) Then
            Me.IsActive = False
            If (fileReorganisationActions(0).Action = ReorganisationActions.None) Then
                OrganisedFilename = Url.Empty
                OnPanelClosing(DialogResult.Cancel)
            Else
                OrganisedFilename = fileReorganisationActions(0).TargetUrl
                OnPanelClosing(DialogResult.OK)
            End If
            Exit Sub
        End If

        ' With auto-minimise ticked the main window is brought forward, and a non-modal dialog is
        ' also hidden until the run completes.
        If (organisationType <> FileOrganisationType.SingleFileInteractive AndAlso autoMinimise.Checked) Then
            MusicBeeApplication.ActiveWindow.Activate()
        End If

        If (Not parentDialog.Modal AndAlso autoMinimise.Checked) Then
            parentDialog.Visible = False
            MusicBeeApplication.ActiveWindow.Activate()
        End If

        ' The task calls OnReorganisationCompleted when ExecuteReorganisation ends.
        reorganisationTask = TaskManager.CreateTaskThread(Me.FindForm, AddressOf OnReorganisationCompleted)
        reorganisationTask.Enqueue(AddressOf ExecuteReorganisation, Nothing)
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Writes the panel's state back to the settings store of the current mode; only manual and
    ''' copy runs with updatePreset also record the template as the newest preset.
    ''' </summary>
    Private Sub SaveProperties(updatePreset As Boolean)
        If (organisationType = FileOrganisationType.LibraryAutoSweep) Then
            allowFileReplacement = False
            ' Auto-sweep stores rule 0's root folder, rules and exceptions in the folder monitor
            ' settings.
            Library.Settings.FolderMonitor.AutoSweepFileNaming.RootFolderPath = primaryNamingTemplate.RootFolderPath
            Library.Settings.FolderMonitor.AutoSweepFileNaming.SetRules(primaryNamingTemplate.Rules, True)
            Library.Settings.FolderMonitor.AutoSweepFileNaming.Exceptions = primaryNamingTemplate.Exceptions
        ElseIf (organisationType = FileOrganisationType.LibraryAutoOrganise) Then
            allowFileReplacement = False
            Library.Settings.AllowReorganiseTagsMissing = Not excludeMissingTags.Checked
            Library.Settings.MoveNonMediaFiles = moveAllFiles.Checked
            Library.Organisation = libraryTemplate
        ElseIf (organisationType = FileOrganisationType.SingleFileInteractive) Then
            allowFileReplacement = False
            Settings.OrganisationSettings.InPlaceFileNaming = primaryNamingTemplate.Rules
        Else
            Settings.OrganisationSettings.MoveNonMusicFiles = moveAllFiles.Checked
            ' Manual and copy runs store each row into its category's naming settings; podcast
            ' runs save their template in ExecuteReorganisation instead.
            If (organisationType <> FileOrganisationType.Podcast) Then
                If (addToLibrary.Enabled) Then
                    Settings.OrganisationSettings.AddManualOrganisedToLibrary = addToLibrary.Checked
                End If

                Dim namingSettings As Settings.FileNamingSettings
                Dim ruleTemplate As FileNamingConvention
                ' Rows are walked from last to first so the loop ends on row 0: namingSettings
                ' then belongs to the primary rule, which the preset code below uses.
                For index As Integer = ruleRows.Count - 1 To 0 Step -1
                    Select Case ruleRows(index).MoveControl.SelectedIndex
                        Case 1
                            namingSettings = Settings.OrganisationSettings.AudioBookFileNaming
                            ruleTemplate = audioBooksNamingTemplate
                        Case 2
                            namingSettings = Settings.OrganisationSettings.VideoFileNaming
                            ruleTemplate = videoNamingTemplate
                        Case Else
                            namingSettings = Settings.OrganisationSettings.MusicFileNaming
                            ruleTemplate = musicNamingTemplate
                    End Select

                    If (copyFiles) Then
                        ' Copying only remembers the destination folder; after the loop it holds
                        ' row 0's folder.
                        Settings.OrganisationSettings.LastCopyToDirectory = ruleTemplate.RootFolderPath
                    Else
                        namingSettings.UseFolderNaming = toPathEnabled.Checked

                        ' A root equal to the library's default folder for the category is stored
                        ' as an empty base path rather than the literal path.
                        If (ruleTemplate.RootFolderPath = FolderLocation.BuildPath(Library.RootFolderPath, namingSettings.DefaultFolderName)) Then
                            namingSettings.BaseFolderPath = FolderLocation.Empty
                        Else
                            namingSettings.BaseFolderPath = ruleTemplate.RootFolderPath
                        End If

                        namingSettings.UseFileNaming = namingTemplateEnabled.Checked
                    End If
                    namingSettings.NamingRules = ruleTemplate.Rules
                    namingSettings.NamingExceptions = New List(Of FileNamingException)(ruleTemplate.Exceptions)
                Next

                ' A preset is recorded only when both folder and file naming are turned on.
                If (updatePreset AndAlso toPathEnabled.Checked AndAlso namingTemplateEnabled.Checked) Then
                    'add current template to preset queue
                    Dim convention As New FileNamingConvention(namingSettings.EffectiveFolderPath, namingSettings.NamingRules, False)
                    convention.Exceptions = primaryNamingTemplate.Exceptions
                    Dim conventionName = convention.ToString

                    ' An existing preset with the same root and the same template text (ignoring
                    ' case) is removed before the new one is put at the front, so a repeated
                    ' preset moves to the top instead of appearing twice.
                    For index = 0 To history.Count - 1
                        Dim existingConvention = history(index)
                        If (existingConvention.RootFolderPath = convention.RootFolderPath AndAlso String.Compare(existingConvention.ToString, conventionName, StringComparison.OrdinalIgnoreCase) = 0) Then
                            history.RemoveAt(index)
                            Exit For
                        End If
                    Next
                    history.Insert(0, convention)
                    Me.SavePresets()
                End If
            End If

            Settings.GuiSettings.AutoMinimiseDialogWindow = autoMinimise.Checked
        End If
    End Sub
#End Region

#Region "Assessment"
    ''' <summary>
    ''' The action needs at least one of folder naming or file naming turned on.
    ''' </summary>
    Private Sub EnableActionButton()
        actionButton.Enabled = toPathEnabled.Checked OrElse namingTemplateEnabled.Checked
    End Sub

    ''' <summary>
    ''' Resets every file's selection and exclusion from the file itself, which also clears user
    ''' unticks and reasons from earlier assessments. A missing file is checked first, then web
    ''' files, then files whose tags live in a device database.
    ''' </summary>
    Private Sub AssessSourceFiles()
        If (organisationType <> FileOrganisationType.LibraryAutoSweep) Then
            For index = 0 To fileAssessments.Length - 1
                Dim assessment = fileAssessments(index)
                If (assessment.File.IsMissing) Then
                    assessment.Selected = False
                    assessment.ExclusionReason = ExclusionReason.NotLocated
                ElseIf (assessment.File.Url.Scheme = UrlScheme.Web) Then
                    assessment.Selected = False
                    assessment.ExclusionReason = ExclusionReason.WebFile
                ElseIf (assessment.File.Storage.IsFileTagsAndArtworkInDatabase) Then
                    assessment.Selected = False
                    assessment.ExclusionReason = ExclusionReason.ForceDisable
                Else
                    assessment.Selected = True
                    assessment.ExclusionReason = ExclusionReason.None
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Shows the busy state, stops any running assessment, reads the current templates on the UI
    ''' thread (SetNamingTemplate reads controls) and then starts a background run with a new id;
    ''' EndAssessReorganisation re-enables the buttons.
    ''' </summary>
    Private Sub AssessReorganisation()
        If (organisationType <> FileOrganisationType.LibraryAutoSweep) Then
            Me.Cursor = Cursors.WaitCursor
            Me.closeButton.Cursor = Cursors.Default
            Me.actionButton.Enabled = False
            Me.duplicatesWarningLabel.Visible = False
            ' An aborted run catches ThreadAbortException and returns without calling back, so
            ' only the new run updates the list.
            If (assessmentThread IsNot Nothing AndAlso assessmentThread.IsAlive) Then
                assessmentThread.Abort()
            End If
            SetNamingTemplate()
            assessmentThread = New Threading.Thread(AddressOf ExecuteAssessReorganisation)
            assessmentThread.IsBackground = True
            currentRunId += 1
            assessmentThread.Start(New Object() {currentRunId, True})
        End If
    End Sub

    ''' <summary>
    ''' Turns the rule rows into the templates the assessment uses. Auto-organise builds
    ''' per-category library rule arrays; other modes keep one template per category plus the
    ''' primary template from row 0. moveToFolder is set before any row is parsed, since
    ''' ParseNamingTemplate reads it.
    ''' </summary>
    Private Sub SetNamingTemplate()
        If (organisationType = FileOrganisationType.LibraryAutoOrganise) Then
            moveToFolder = True
            Dim musicRules As New List(Of FileOrganisation), audioRules As New List(Of FileOrganisation), videoRules As New List(Of FileOrganisation)
            For Each row In ruleRows
                ' Rows with an empty from-folder are left out entirely.
                If (row.FromControl.Text.Length > 0) Then
                    Dim rule As New FileOrganisation
                    rule.Enabled = row.CheckedControl.Checked
                    rule.FromRootFolderPath = New FolderLocation(row.FromControl.Text)
                    ' With both folder and template the row is parsed normally; with no folder the
                    ' row is skipped; with a folder but no template the rule has empty rules and
                    ' keeps a root folder only when it equals row 0's folder.
                    If (row.ToControl.Text.Length > 0 AndAlso row.TemplateControl.Text.Length > 0) Then
                        rule.FileNaming = ParseNamingTemplate(row)
                    ElseIf (row.ToControl.Text.Length = 0) Then
                        Continue For
                    Else
                        rule.FileNaming = New FileNamingConvention
                        Dim targetFolder = New FolderLocation(row.ToControl.Text)
                        If (targetFolder = New FolderLocation(ruleRows(0).ToControl.Text)) Then rule.FileNaming.RootFolderPath = targetFolder
                        rule.FileNaming.Rules = {}
                        rule.FileNaming.Exceptions = {}
                    End If
                    ' Per category the first rule is always kept and later ones only when enabled:
                    ' music rows disabled, disabled, enabled give the first and third rule.
                    Select Case row.MoveControl.SelectedIndex
                        Case 1
                            If (audioRules.Count <> 0 AndAlso Not rule.Enabled) Then Continue For
                            audioRules.Add(rule)
                        Case 2
                            If (videoRules.Count <> 0 AndAlso Not rule.Enabled) Then Continue For
                            videoRules.Add(rule)
                        Case Else
                            If (musicRules.Count = 0 OrElse rule.Enabled) Then
                                musicRules.Add(rule)
                            End If
                    End Select
                End If
            Next
            ' A category with no rule rows keeps the library's existing rules, so a run limited to
            ' music doesn't wipe the video or audiobook rules.
            If (musicRules.Count = 0) Then
                libraryTemplate.MusicOrganisation = Library.Organisation.MusicOrganisation
            Else
                libraryTemplate.MusicOrganisation = musicRules.ToArray
            End If
            If (audioRules.Count = 0) Then
                libraryTemplate.AudioBookOrganisation = Library.Organisation.AudioBookOrganisation
            Else
                libraryTemplate.AudioBookOrganisation = audioRules.ToArray
            End If
            If (videoRules.Count = 0) Then
                libraryTemplate.VideoOrganisation = Library.Organisation.VideoOrganisation
            Else
                libraryTemplate.VideoOrganisation = videoRules.ToArray
            End If
        Else
            ' Auto-sweep always moves; other modes move only while "to folder" is ticked.
            moveToFolder = (organisationType = FileOrganisationType.LibraryAutoSweep OrElse toPathEnabled.Checked)
            ' Each row's template is stored by its category, so with two rows of one category the
            ' later row's template is used.
            For ruleIndex = 0 To ruleRows.Count - 1
                Dim row = ruleRows(ruleIndex)
                Dim ruleTemplate = ParseNamingTemplate(row)
                Select Case row.MoveControl.SelectedIndex
                    Case 3
                        podcastsNamingTemplate = ruleTemplate
                        ' The clone gives ExecuteAssessReorganisation a template whose root it can
                        ' change per episode.
                        podcastsCustomNamingTemplate = ruleTemplate.Clone
                    Case 2
                        videoNamingTemplate = ruleTemplate
                    Case 1
                        audioBooksNamingTemplate = ruleTemplate
                    Case Else
                        musicNamingTemplate = ruleTemplate
                End Select
                If (ruleIndex = 0) Then
                    primaryNamingTemplate = ruleTemplate
                End If
            Next
        End If

        ' Read here so every assessment uses the current state of the replace checkbox.
        allowFileReplacement = replaceExisting.Checked
    End Sub

    ''' <summary>
    ''' Builds one FileNamingConvention from a row's folder and template text and adds its
    ''' exceptions in list order. Only ticked exceptions whose parsed rules aren't empty are kept;
    ''' the rules come from NamingTemplate.Tag, which exceptionNamingField_TextChanged and
    ''' AddExceptions keep up to date.
    ''' </summary>
    Private Function ParseNamingTemplate(row As RuleRow) As FileNamingConvention
        Dim rules = NamingConvention.GetRules(row.TemplateControl.Text.Trim)
        Dim ruleTemplate As New FileNamingConvention(moveToFolder, New FolderLocation(row.ToControl.Text), namingTemplateEnabled.Checked, rules, keepVirtualFilename)

        Dim exceptions As New List(Of FileNamingException)
        For index = 0 To row.Exceptions.Count - 1
            Dim exceptionRow = row.Exceptions(index)
            If (exceptionRow.CriteriaCheck.Checked) Then
                Dim exceptionRules = DirectCast(exceptionRow.NamingTemplate.Tag, FileNamingConvention).Rules
                If (exceptionRules.Length > 0) Then
                    exceptions.Add(New FileNamingException(DirectCast(exceptionRow.CriteriaInfo.Tag, Query), exceptionRules, keepVirtualFilename))
                End If
            End If
        Next
        ruleTemplate.Exceptions = exceptions.ToArray

        Return ruleTemplate
    End Function

    ''' <summary>
    ''' Runs either on the assessment thread (second parameter True: list rows are invalidated and
    ''' EndAssessReorganisation is called back) or directly from the action path (False: no UI
    ''' calls). It rebuilds all actions, flags duplicate targets, maps issues to exclusion reasons
    ''' and sorts the results.
    ''' </summary>
    Private Sub ExecuteAssessReorganisation(parameters As Object)
        Dim parameterValues = DirectCast(parameters, Object())
        Dim runId As Integer = CInt(parameterValues(0))
        Dim synchronous As Boolean = CBool(parameterValues(1))

        Try
            ' The lock is held for the whole run, so a direct call made while a background run is
            ' busy waits for it.
            SyncLock Me.resourceLock
                Library.Stats.SynchroniseCounters()

                anyMissingTags = False
                anyDuplicates = False
                anyLongFilenames = False

                ReDim fileReorganisationActions(fileAssessments.Length - 1)
                For itemIndex = 0 To fileReorganisationActions.Length - 1
                    Dim mediaFile = fileAssessments(itemIndex).File
                    ' Auto-organise asks the library rules for each file by its category; other
                    ' modes pick the template for the file's category.
                    If (organisationType = FileOrganisationType.LibraryAutoOrganise) Then
                        fileReorganisationActions(itemIndex) = libraryTemplate.GetReorganisationAssessment(mediaFile, mediaFile.Category)
                    Else
                        Dim template As FileNamingConvention
                        Select Case mediaFile.Category
                            Case MediaCategory.Podcast
                                template = podcastsNamingTemplate
                                Dim episode = TryCast(mediaFile, PodcastEpisode)
                                If (episode IsNot Nothing) Then
                                    Dim podcastSubscription = SubscriptionManager.GetSubscription(episode.SubscriptionId)
                                    ' An episode whose subscription has its own save folder uses
                                    ' the clone with that folder as root; other episodes use the
                                    ' shared podcast template.
                                    If (podcastSubscription IsNot Nothing AndAlso Not podcastSubscription.SaveToFolder.IsEmpty) Then
                                        Me.podcastsCustomNamingTemplate.RootFolderPath = podcastSubscription.SaveToFolder
                                        template = Me.podcastsCustomNamingTemplate
                                    End If
                                End If
                            Case MediaCategory.Video
                                template = videoNamingTemplate
                            Case MediaCategory.AudioBook
                                template = audioBooksNamingTemplate
                            Case Else
                                template = musicNamingTemplate
                        End Select
                        ' Renaming in place: the chosen template's root is reset to each file's
                        ' own folder just before that file is assessed.
                        If (Not moveToFolder) Then
                            template.RootFolderPath = mediaFile.Url.FolderPath
                        End If
                        fileReorganisationActions(itemIndex) = FileOrganisation.GetReorganisationAssessment(mediaFile, MediaCategory.None, template, allowFileReplacement)
                    End If
                Next

                ' Maps each target URL to the first action that claimed it, to find two files
                ' heading for the same name.
                Dim targetUrls As New Dictionary(Of Url, ReorganisationAction)(fileReorganisationActions.Length)
                For rowIndex = 0 To fileReorganisationActions.Length - 1
                    Dim action = fileReorganisationActions(rowIndex)

                    ' A copy turns rename and organised-folder moves into folder actions.
                    If (copyFiles) Then
                        Select Case action.Action
                            Case ReorganisationActions.RenameFile, ReorganisationActions.MoveToAudiobooks, ReorganisationActions.MoveToOrganisedFolder
                                action.Action = ReorganisationActions.MoveToFolder
                        End Select
                    End If

                    ' A filename the user typed always wins and is not checked for duplicates.
                    If (fileAssessments(rowIndex).FilenameOverride IsNot Nothing) Then
                        action.TargetUrl = fileAssessments(rowIndex).FilenameOverride
                        action.Action = ReorganisationActions.MoveToFolder
                    ElseIf (action.Action = ReorganisationActions.MoveToFolder AndAlso Not allowFileReplacement) Then
                        Dim existingAction As ReorganisationAction = Nothing
                        If Not (targetUrls.TryGetValue(action.TargetUrl, existingAction)) Then
                            targetUrls.Add(action.TargetUrl, action)
                            If (action.Action = ReorganisationActions.MoveToFolder AndAlso StorageManager.FileExists(action.TargetUrl)) Then
                                anyDuplicates = True
                                action.Issues = action.Issues Or ReorganisationIssues.Duplicate
                            End If
                        Else
                            anyDuplicates = True
                            action.Issues = action.Issues Or ReorganisationIssues.Duplicate
                            existingAction.Issues = existingAction.Issues Or ReorganisationIssues.Duplicate
                        End If
                    End If
                Next

                ' Copies each action's results into its assessment and picks the exclusion reason
                ' shown in the list.
                For itemIndex = 0 To fileReorganisationActions.Length - 1
                    Dim action = fileReorganisationActions(itemIndex)
                    Dim assessment = fileAssessments(itemIndex)
                    assessment.TemplateUsed = action.TemplateUsed
                    assessment.Issues = action.Issues
                    ' Files that are unticked or excluded get a None action so they are not run,
                    ' and keep their current reason.
                    If Not (assessment.IsOrganisable) Then
                        'user has unselected the item
                        action.Action = ReorganisationActions.None
                        Continue For
                    ElseIf (action.Issues = ReorganisationIssues.None) Then
                        If (action.Action <> ReorganisationActions.None) Then
                            assessment.ExclusionReason = ExclusionReason.None
                        Else
                            ' An action with no issues but nothing to do is shown as "no change".
                            assessment.ExclusionReason = ExclusionReason.NoChange
                        End If
                        assessment.StatusMessage = Nothing
                    Else
                        ' anyMissingTags is set even when another issue decides the reason below.
                        If (action.Issues And ReorganisationIssues.MissingTag) = ReorganisationIssues.MissingTag Then
                            anyMissingTags = True
                        End If

                        ' The first matching issue wins, in this order: no template, empty
                        ' template, duplicate, missing tag, not located, long filename. A file
                        ' that is both a duplicate and missing tags is shown as a duplicate.
                        If (action.Issues And ReorganisationIssues.NoTemplate) = ReorganisationIssues.NoTemplate Then
                            assessment.ExclusionReason = ExclusionReason.NoTemplate
                        ElseIf (action.Issues And ReorganisationIssues.EmptyTemplate) = ReorganisationIssues.EmptyTemplate Then
                            assessment.ExclusionReason = ExclusionReason.NoChange
                        ElseIf (action.Issues And ReorganisationIssues.Duplicate) = ReorganisationIssues.Duplicate Then
                            assessment.ExclusionReason = ExclusionReason.Duplicate
                        ElseIf (action.Issues And ReorganisationIssues.MissingTag) = ReorganisationIssues.MissingTag Then
                            ' Missing tags exclude the file only while exclusion is turned on;
                            ' otherwise the file is handled like a clean one.
                            If (dontReorganiseTagsMissing) Then
                                assessment.ExclusionReason = ExclusionReason.MissingTags
                            ElseIf (action.Action <> ReorganisationActions.None) Then
                                assessment.ExclusionReason = ExclusionReason.None
                            Else
                                assessment.ExclusionReason = ExclusionReason.NoChange
                            End If
                        ElseIf (assessment.Issues And ReorganisationIssues.NotLocated) = ReorganisationIssues.NotLocated Then
                            assessment.ExclusionReason = ExclusionReason.NotLocated
                        ElseIf (action.Issues And ReorganisationIssues.LongFilename) = ReorganisationIssues.LongFilename Then
                            anyLongFilenames = True
                            assessment.ExclusionReason = ExclusionReason.LongFilename
                        End If

                        assessment.StatusMessage = action.IssuesMessage
                    End If
                    ' The new name is formatted against the template root when moving, otherwise
                    ' against the file's current folder.
                    If (moveToFolder) Then
                        If (action.TemplateUsed IsNot Nothing) Then
                            assessment.NewFilename = CStr(action.TargetUrl(action.TemplateUsed.RootFolderPath))
                        End If
                    Else
                        assessment.NewFilename = CStr(action.TargetUrl(action.File.Url.FolderPath))
                    End If
                    If (synchronous) Then fileList.InvalidateGridItem(itemIndex)
                Next

                ' Sorting both arrays together keeps them paired; list row i refers to the sorted
                ' element i from here on.
                Array.Sort(fileAssessments, fileReorganisationActions, New FileAssessmentComparer)
                assessmentRequired = False
            End SyncLock
            ' Only a background run reports back; the direct call from the action path expects its
            ' caller to continue on its own.
            If (synchronous) Then
                MusicBeeApplication.Invoke(New EndAssessReorganisationDelegate(AddressOf EndAssessReorganisation), runId)
            End If
        Catch ex As Threading.ThreadAbortException
            ' Aborted runs and InvalidOperationException end quietly with no UI callback.
            Return
        Catch ex As InvalidOperationException
            Return
        Catch ex As Exception
            ' Other failures still call back, so the cursor and buttons are restored, and then
            ' report the error.
            MusicBeeApplication.Invoke(New EndAssessReorganisationDelegate(AddressOf EndAssessReorganisation), runId)
            ErrorHandler.ReportError(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Ignores stale runs, identified by a run id that is no longer current. The list's rows are
    ''' added on the first completed run only, one per file, since the file count never changes;
    ''' later runs just repaint.
    ''' </summary>
    Private Sub EndAssessReorganisation(runId As Integer)
        Try
            If Not (Me.isClosing OrElse runId <> currentRunId) Then
                duplicatesWarningLabel.Visible = (anyDuplicates AndAlso originalOrganisationType <> FileOrganisationType.Podcast)
                Me.IsActive = False
                If (fileList.ItemCount = 0) Then fileList.AddItems(fileAssessments.Length)
                fileList.InvalidateGrid()
                Me.Cursor = Cursors.Default
                Me.closeButton.Enabled = True
                Me.actionButton.Enabled = True
            End If
        Catch
            'ignore failure involving disposal and thread issues
        End Try
    End Sub
#End Region

#Region "Execute"
    ''' <summary>
    ''' Runs on the task thread started by actionButton_Click and logs its progress as one task
    ''' item.
    ''' </summary>
    Private Sub ExecuteReorganisation(parameters As Object)
        Dim taskParameters As TaskManager.TaskParameters = DirectCast(parameters, TaskManager.TaskParameters)
        Dim logId As Integer = taskParameters.Task.LogNewTaskItem(Localisation.GetTranslation("Org.msg.Organising", "Organising"))
        Try
            ' Re-assesses without touching the UI when file ticks changed since the last
            ' assessment.
            If (assessmentRequired) Then
                currentRunId += 1
                ExecuteAssessReorganisation(New Object() {currentRunId, False})
            End If

            ' Podcast mode moves no files here: it stores the naming template and either
            ' re-applies it to the subscriptions or moves them to the new root folder, then saves
            ' the library settings.
            If (originalOrganisationType = FileOrganisationType.Podcast) Then
                Library.Settings.Subscriptions.NamingTemplate = NamingConvention.ToString(podcastsNamingTemplate.Rules, True)
                If (podcastsNamingTemplate.RootFolderPath = Library.Settings.Subscriptions.RootFolderPath) Then
                    SubscriptionManager.SetSubscriptionsTemplate()
                Else
                    SubscriptionManager.SetSubscriptionsRootPath(podcastsNamingTemplate.RootFolderPath)
                End If
                Library.Settings.Save()
            Else
                ' The exclude-missing-tags checkbox only changes list reasons, so the matching
                ' actions are cleared here to keep excluded files where they are.
                If (dontReorganiseTagsMissing) Then
                    For actionIndex = 0 To fileReorganisationActions.Length - 1
                        If (fileReorganisationActions(actionIndex).Issues And ReorganisationIssues.MissingTag) = ReorganisationIssues.MissingTag Then
                            fileReorganisationActions(actionIndex).Action = ReorganisationActions.None
                        End If
                    Next
                End If

                ' The shared FileOrganisation events are hooked only for this run and always
                ' unhooked in Finally, even when the run throws.
                AddHandler FileOrganisation.BeginFileReorganisation, AddressOf FileOrganisation_BeginFileReorganisation
                AddHandler FileOrganisation.EndFileReorganisation, AddressOf FileOrganisation_EndFileReorganisation
                AddHandler FileOrganisation.ErrorFileReorganisation, AddressOf FileOrganisation_ErrorFileReorganisation
                errorCount = 0
                Try
                    FileOrganisation.ExecuteReorganisation(fileReorganisationActions, copyFiles, allowFileReplacement)
                Finally
                    RemoveHandler FileOrganisation.BeginFileReorganisation, AddressOf FileOrganisation_BeginFileReorganisation
                    RemoveHandler FileOrganisation.EndFileReorganisation, AddressOf FileOrganisation_EndFileReorganisation
                    RemoveHandler FileOrganisation.ErrorFileReorganisation, AddressOf FileOrganisation_ErrorFileReorganisation
                End Try

                ' Library and folder cleanup follow only real moves; copies and single-file runs
                ' skip it.
                If Not (copyFiles OrElse organisationType = FileOrganisationType.SingleFileInteractive) Then
                    ' Manual runs with add-to-library on add each file that stayed in place or
                    ' went to a folder, didn't fail and isn't a podcast, when it is outside every
                    ' library or still in the inbox; the category decides the library, and music
                    ' files are collected for replay gain.
                    If (organisationType = FileOrganisationType.Manual AndAlso Settings.OrganisationSettings.AddManualOrganisedToLibrary) Then
                        Dim renamedFiles As New List(Of KeyValuePair(Of Url, Url))
                        Dim addToSynchLibrary As New List(Of MediaFile)
                        Try
                            For reOrganiseIndex = 0 To fileReorganisationActions.Length - 1
                                Dim fileReorganisationAction = fileReorganisationActions(reOrganiseIndex)
                                If (fileReorganisationAction.Action = ReorganisationActions.None OrElse fileReorganisationAction.Action = ReorganisationActions.MoveToFolder) Then
                                    If (fileAssessments(reOrganiseIndex).ExclusionReason <> ExclusionReason.Error AndAlso TypeOf fileReorganisationAction.File IsNot PodcastEpisode) Then
                                        If (File.IsAudioBookFile(fileReorganisationAction.File)) Then
                                            If (Not fileReorganisationAction.File.IsInAnyLibrary OrElse fileReorganisationAction.File.IsInInbox) Then
                                                FileManager.MoveToLibrary(MediaCategory.AudioBook, fileReorganisationAction.File, renamedFiles, False, Nothing)
                                            End If
                                        ElseIf (File.IsVideoFile(fileReorganisationAction.File.Url)) Then
                                            If (Not fileReorganisationAction.File.IsInAnyLibrary OrElse fileReorganisationAction.File.IsInInbox) Then
                                                FileManager.MoveToLibrary(MediaCategory.Video, fileReorganisationAction.File, renamedFiles, False, Nothing)
                                            End If
                                        Else
                                            If (Not fileReorganisationAction.File.IsInAnyLibrary OrElse fileReorganisationAction.File.IsInInbox) Then
                                                addToSynchLibrary.Add(FileManager.MoveToLibrary(MediaCategory.Music, fileReorganisationAction.File, renamedFiles, False, Nothing))
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Finally
                            ' Renames collected so far are committed even when a MoveToLibrary
                            ' call throws.
                            FileManager.CommitRenamedFiles(renamedFiles)
                        End Try
                        If (Settings.TaggingSettings.MetaData.AutoSaveReplayGainTags) Then
                            File.ReplayGain.ApplyReplayGain(addToSynchLibrary, Nothing, False)
                        End If
                    End If

                    If (organisationType = FileOrganisationType.LibraryAutoOrganise) Then
                        FileManager.CleanUpOrganisedFolders()
                    Else
                        ' Maps each source folder to the single folder its files went to; when
                        ' files from one folder went to different places it is set to empty, for
                        ' example A\1.mp3 to X and A\2.mp3 to Y leave A mapped to empty. Folder
                        ' keys compare ignoring case.
                        Dim sourceFolders As New Dictionary(Of FolderLocation, FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)
                        For index = 0 To fileReorganisationActions.Length - 1
                            If (fileReorganisationActions(index).Action <> ReorganisationActions.None) Then
                                Dim actionItem = fileReorganisationActions(index)
                                Dim sourceFolder = actionItem.SourceUrl.FolderPath
                                Dim existingTargetFolder As FolderLocation
                                If Not (sourceFolders.TryGetValue(sourceFolder, existingTargetFolder)) Then
                                    sourceFolders.Add(sourceFolder, actionItem.TargetUrl.FolderPath)
                                ElseIf Not (existingTargetFolder.IsEmpty) Then
                                    If (actionItem.TargetUrl.FolderPath <> existingTargetFolder) Then
                                        sourceFolders(sourceFolder) = FolderLocation.Empty
                                    End If
                                End If
                            End If
                        Next
                        FileManager.CleanUpFolders(sourceFolders, Settings.OrganisationSettings.MoveNonMusicFiles)
                    End If
                End If
            End If

            ' Marks the task item complete; an abort returns without logging and other failures
            ' are logged against the item.
            taskParameters.Task.LogTaskStatus(logId, TaskManager.TaskItemStatus.Completed, True)
        Catch ex As Threading.ThreadAbortException
            Return
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            taskParameters.Task.LogTaskException(logId, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the task ends. It clears the run state, tells the application which files moved,
    ''' and closes with OK after a clean run; otherwise the panel is reset, shown again if
    ''' auto-minimise had hidden it, and an error notice is displayed.
    ''' </summary>
    Private Sub OnReorganisationCompleted(sender As TaskManager.TaskThread, normalCompletion As Boolean)
        Me.IsActive = False
        reorganisationTask = Nothing
        isDirty = False

        MusicBeeApplication.OnNotifyFilesMoved(moveToLibrary)

        TaskBar.SetActivityCompleted(normalCompletion, True)
        If (errorCount = 0) Then
            If (normalCompletion) Then
                MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Org.msg.Fireco", "File reorganisation completed")
                OnPanelClosing(Windows.Forms.DialogResult.OK)
                Exit Sub
            End If
        End If

        ' The panel may already be disposed if the dialog was closed during the run, so the
        ' control updates are skipped then.
        If Not (Me.IsDisposed) Then
            Me.fileList.EnsureVisible(0)
            Me.fileList.InvalidateGrid()
            Me.Cursor = Cursors.Default
            Me.closeButton.Enabled = True
            Me.closeButton.Text = Localisation.CloseValue
            parentDialog.MinimizeBox = False
            parentDialog.Visible = True
        End If
        ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Org.msg.Rcwe", "Reorganisation completed with errors"))
    End Sub

    ''' <summary>
    ''' The index refers to the actions array, which matches fileAssessments because both were
    ''' sorted together. Progress is index * 100 divided by the count: the sixth file of 20 (index
    ''' 5) reports 25.
    ''' </summary>
    Private Sub FileOrganisation_BeginFileReorganisation(index As Integer)
        fileAssessments(index).StatusMessage = Localisation.GetTranslation("Org.msg.Organising", "Organising") & "..."
        TaskBar.SetActivityProgress(index * 100 \ fileAssessments.Length)
        Me.fileList.InvalidateGridItem(index)
        reorganisationTask.SetStatusMessage(String.Format(Localisation.GetTranslation("Org.msg.Or{", "Organising '{0}'"), fileAssessments(index).File(TagCode.ArtistAndTitle)))
    End Sub

    ''' <summary>
    ''' Marks the row as Error so the add-to-library step skips it, and counts the error so the
    ''' panel stays open afterwards.
    ''' </summary>
    Private Sub FileOrganisation_ErrorFileReorganisation(index As Integer, ex As Exception)
        errorCount += 1
        fileAssessments(index).StatusMessage = String.Format(Localisation.GetTranslation("Org.msg.Er-0", "Error - {0}"), ex.Message)
        fileAssessments(index).ExclusionReason = ExclusionReason.Error
        Me.fileList.InvalidateGridItem(index)
    End Sub

    Private Sub FileOrganisation_EndFileReorganisation(index As Integer)
        fileAssessments(index).StatusMessage = Localisation.GetTranslation("Org.msg.Done", "Done")
        Me.fileList.InvalidateGridItem(index)
    End Sub
#End Region

#Region "Dynamic layout"
    ''' <summary>
    ''' Moves every control from the add-rule button down, plus the button block, by deltaY, and
    ''' resizes the panel and the dialog by the same amount; a negative delta shrinks them.
    ''' </summary>
    Private Sub AdjustHeight(deltaY As Integer)
        addRuleButton.Top += deltaY
        fileList.Top += deltaY
        excludeMissingTags.Top += deltaY
        duplicatesWarningLabel.Top += deltaY
        addToLibrary.Top += deltaY
        replaceExisting.Top += deltaY
        moveAllFiles.Top += deltaY
        AdjustHeightFromSeparator(deltaY)
    End Sub

    ''' <summary>
    ''' The part below the separator: buttons, auto-minimise, panel and dialog height.
    ''' </summary>
    Private Sub AdjustHeightFromSeparator(deltaY As Integer)
        autoMinimise.Top += deltaY
        actionButton.Top += deltaY
        closeButton.Top += deltaY
        Me.Height += deltaY
        parentDialog.Height += deltaY
    End Sub

    ''' <summary>
    ''' Changes only the dialog's minimum height, keeping it in step with rows or exceptions that
    ''' are added or removed.
    ''' </summary>
    Private Sub SetMinimumSize(deltaY As Integer)
        parentDialog.MinimumSize = New Size(parentDialog.MinimumSize.Width, parentDialog.MinimumSize.Height + deltaY)
    End Sub

    ''' <summary>
    ''' Places the replace checkbox in the list header just after the "new filename" caption, 20
    ''' pixels past the measured text, and centres it vertically: a 24 pixel header with a 15 pixel
    ''' font puts it 1 + 4 = 5 pixels below the list top. Only manual and podcast layouts show it.
    ''' </summary>
    Private Sub SetReplaceExistingLocation()
        If (organisationType = FileOrganisationType.Manual OrElse organisationType = FileOrganisationType.Podcast) Then
            replaceExisting.Location = New Point(fileList.Left + fileList.Columns(0).Width + fileList.Columns(1).Width + TextRenderer.MeasureText(Localisation.GetTranslation("Org.col.AB3037D4", "new filename"), Fonts.Default).Width + 20, fileList.Top + Display.DpiScaledPx(1) + (ListView.ColumnsHeaderHeight - 1 - Display.DefaultFontHeight) \ 2)
        End If
    End Sub
#End Region

#Region "Rules"
    ''' <summary>
    ''' Adds one rule line below the last one: the panel grows by two text rows plus 8 pixels first,
    ''' then the controls are created and registered. Without settings the row is left blank; with
    ''' settings its category, folders, template and exceptions are filled in.
    ''' </summary>
    Private Sub CreateRule(Optional category As MediaCategory = MediaCategory.None, Optional namingSettings As Settings.FileNamingSettings = Nothing)
        Dim additionalHeight As Integer = TextBox.DefaultHeight * 2 + 8
        AdjustHeight(additionalHeight)
        Dim baseY = If(ruleRows.Count = 0, moveLabel.Bottom + 1, ruleRows(ruleRows.Count - 1).ExceptionButton.Bottom + 8)
        ' Each row gets its own block of 100 tab indices: the third row (index 2) uses 210 to 214.
        Dim tabIndexStart = 10 + ruleRows.Count * 100

        Dim checkedControl As New Controls.CheckBox
        checkedControl.LabelMargin = 0
        checkedControl.Checked = True
        checkedControl.Location = New Point(10, baseY + 2)
        checkedControl.ShowFocusCues = False
        checkedControl.TabIndex = tabIndexStart
        ' The tag holds the row's index in ruleRows, which the click and leave handlers use to
        ' find the row.
        checkedControl.Tag = ruleRows.Count
        checkedControl.Initialise()

        Dim moveControl As New Controls.ComboBox
        moveControl.Bounds = New Rectangle(moveLabel.Left, baseY, fromPathLabel.Left - moveLabel.Left - 2, TextBox.DefaultHeight)
        moveControl.DropDownStyle = ComboBoxStyle.DropDownList
        moveControl.MaxDropDownItems = 3
        moveControl.TabIndex = tabIndexStart + 1
        ' Only a podcast rule lists the fourth "podcasts" entry, so index 3 always means podcasts.
        If (category <> MediaCategory.Podcast) Then
            moveControl.AddItems(Localisation.GetTranslation("Org.msg.music", "music"), Localisation.GetTranslation("Sys.ctl.EEB27990", "audiobooks"), Localisation.GetTranslation("Sys.ctl.758400CD", "video"))
        Else
            moveControl.AddItems(Localisation.GetTranslation("Org.msg.music", "music"), Localisation.GetTranslation("Sys.ctl.EEB27990", "audiobooks"), Localisation.GetTranslation("Sys.ctl.758400CD", "video"), Localisation.GetTranslation("Sys.ctl.94C7ECB1", "podcasts"))
        End If

        moveControl.SelectedIndex = 0
        moveControl.Initialise()

        Dim fromControl As New Controls.TextBox
        fromControl.Bounds = New Rectangle(fromPathLabel.Left, baseY, toPathEnabled.Left - fromPathLabel.Left - 2, TextBox.DefaultHeight)
        fromControl.EditMask = StandardEditMask.FilePath
        fromControl.TabIndex = tabIndexStart + 2
        fromControl.Tag = ruleRows.Count
        fromControl.Initialise()

        Dim toControl As New Controls.TextBox
        toControl.Bounds = New Rectangle(toPathEnabled.Left, baseY, namingTemplateEnabled.Left - toPathEnabled.Left - 2, TextBox.DefaultHeight)
        toControl.EditMask = StandardEditMask.FilePath
        ' The right padding leaves room for the folder selector button inside the box.
        toControl.Padding = New Padding(2, 2, 22, 2)
        toControl.TabIndex = tabIndexStart + 3
        toControl.Tag = ruleRows.Count
        toControl.EnableSelectorButton(AddressOf ruleTo_Click)
        toControl.Initialise()
        AddHandler toControl.Leave, AddressOf ruleTo_Leave

        Dim templateControl As New Controls.TemplateBuilderTextBox
        templateControl.Bounds = New Rectangle(namingTemplateEnabled.Left, baseY, Me.Width - namingTemplateEnabled.Left - 14, TextBox.DefaultHeight)
        templateControl.EditMask = StandardEditMask.FileNamingTemplate
        templateControl.TabIndex = tabIndexStart + 4
        templateControl.Initialise(NamingTemplateFlags.FilenameTag Or NamingTemplateFlags.FileNamingTags)
        AddHandler templateControl.TextChanged, AddressOf ruleTemplate_TextChanged

        Dim exceptWhenLabel As New Controls.Label
        exceptWhenLabel.Text = Localisation.GetTranslation("Org.ctl.7DD64CC8", "except when:")
        ' In auto-organise layout the label moves left by its own width.
        exceptWhenLabel.Location = New Point(toPathEnabled.Left - If(organisationType <> FileOrganisationType.LibraryAutoOrganise, 0, exceptWhenLabel.Width), baseY + TextBox.DefaultHeight + 4)
        ' Podcast mode offers no exceptions.
        exceptWhenLabel.Visible = (originalOrganisationType <> FileOrganisationType.Podcast)

        Dim addExceptionButton As New Controls.Button
        addExceptionButton.Bounds = New Rectangle(exceptWhenLabel.Right, baseY + TextBox.DefaultHeight + 3, Display.GetFontScaledWidth(100), Display.DefaultFontHeight + 2)
        addExceptionButton.Font = Fonts.[Small]
        addExceptionButton.Tag = ruleRows.Count
        addExceptionButton.Text = Localisation.GetTranslation("Org.btn.973F7D05", "Add Exception")
        addExceptionButton.Visible = (originalOrganisationType <> FileOrganisationType.Podcast)
        AddHandler addExceptionButton.Click, AddressOf addExceptionButton_Click

        Dim exceptionContext As New Controls.Label
        exceptionContext.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        exceptionContext.Font = Fonts.Small
        exceptionContext.Text = Localisation.GetTranslation("Org.ctl.F1A8AF4D", "exceptions are evaluated in reverse sequence. To reorder, press Alt Up/Down in a naming template")
        exceptionContext.Visible = False
        exceptionContext.Initialise()

        Dim newRow As New RuleRow(checkedControl, moveControl, fromControl, toControl, templateControl, exceptWhenLabel, addExceptionButton, exceptionContext)
        ruleRows.Add(newRow)

        ' The controls belong to the panel; the RuleRow only keeps references for lookups and
        ' disposal.
        Controls.AddRange({moveControl, checkedControl, fromControl, toControl, templateControl, exceptWhenLabel, addExceptionButton, exceptionContext})
        addExceptionButton.Initialise()

        ' Only auto-organise lets a rule be switched off and gives it a from-folder to check.
        If (organisationType = FileOrganisationType.LibraryAutoOrganise) Then
            AddHandler checkedControl.Click, AddressOf ruleCheck_Click
            AddHandler fromControl.Leave, AddressOf ruleFrom_Leave
        End If

        If (namingSettings IsNot Nothing) Then
            ' The shared folder and template toggles take the values of whichever rule is created
            ' last.
            toPathEnabled.Checked = namingSettings.UseFolderNaming
            namingTemplateEnabled.Checked = namingSettings.UseFileNaming
            Select Case category
                Case MediaCategory.AudioBook
                    moveControl.SelectedIndex = 1
                Case MediaCategory.Video
                    moveControl.SelectedIndex = 2
                Case MediaCategory.Podcast
                    moveControl.SelectedIndex = 3
            End Select
            ' Outside auto-organise the category is fixed and the enable box and from-folder are
            ' hidden.
            If (organisationType <> FileOrganisationType.LibraryAutoOrganise) Then
                checkedControl.Visible = False
                moveControl.Enabled = False
                fromControl.Visible = False
            Else
                checkedControl.Checked = namingSettings.Enabled
                ' Category None marks a rule the user added, so only such rows get an editable
                ' category and from-folder.
                moveControl.Enabled = (category = MediaCategory.None)
                fromControl.Text = namingSettings.FromRootFolderPath
                fromControl.Enabled = (category = MediaCategory.None)
                SetRuleActive(newRow)
            End If
            ' A rule with no template shows just its base folder; in auto-sweep an empty base
            ' folder falls back to the user's Music folder.
            If (namingSettings.NamingRules.Length = 0) Then
                If (organisationType <> FileOrganisationType.LibraryAutoSweep OrElse Not namingSettings.BaseFolderPath.IsEmpty) Then
                    toControl.Text = namingSettings.BaseFolderPath
                Else
                    toControl.Text = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic)
                End If
            Else
                toControl.Text = namingSettings.EffectiveFolderPath
                templateControl.Text = NamingConvention.ToString(namingSettings.NamingRules, True, False, False)
                AddExceptions(newRow, namingSettings.NamingExceptions)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables every control of a rule, exceptions included, from its checkbox.
    ''' </summary>
    Private Sub SetRuleActive(row As FileOrganiserPanel.RuleRow)
        Dim active = row.CheckedControl.Checked
        row.MoveControl.Enabled = active
        row.FromControl.Enabled = active
        row.ToControl.Enabled = active
        row.TemplateControl.Enabled = active
        row.ExceptionButton.Enabled = active
        For Each exceptionRow In row.Exceptions
            exceptionRow.CriteriaCheck.Enabled = active
            exceptionRow.CriteriaInfo.Enabled = active
            exceptionRow.CriteriaInfo.Selector.Enabled = active
            exceptionRow.NamingTemplate.Enabled = active
            exceptionRow.NamingTemplate.Selector.Enabled = active
        Next
    End Sub

    ''' <summary>
    ''' Adds one exception line per stored exception without opening the editor, ticked, with the
    ''' query and parsed rules stored in the controls' tags for ParseNamingTemplate.
    ''' </summary>
    Private Sub AddExceptions(row As RuleRow, exceptions As IList(Of FileNamingException))
        For Each namingException In exceptions
            Me.AddException(row, False)
            Dim exceptionRow = row.Exceptions(row.Exceptions.Count - 1)
            exceptionRow.CriteriaCheck.Checked = True
            exceptionRow.CriteriaInfo.Text = namingException.Query.ToString
            exceptionRow.CriteriaInfo.Tag = namingException.Query
            exceptionRow.NamingTemplate.Text = NamingConvention.ToString(namingException.Rules, True, False, False)
            exceptionRow.NamingTemplate.Tag = New FileNamingConvention(namingException.Rules, keepVirtualFilename)
        Next
    End Sub

    ''' <summary>
    ''' Inserts an exception line under a rule by shifting everything below it down by one row. With
    ''' allowEdit (the Add Exception button) the minimum size grows first and the criteria editor
    ''' opens; cancelling it removes the line again and undoes the shift.
    ''' </summary>
    Private Sub AddException(row As FileOrganiserPanel.RuleRow, allowEdit As Boolean)
        Dim deltaY As Integer = TextBox.DefaultHeight - 1
        If (allowEdit) Then
            Me.SetMinimumSize(deltaY)
        End If

        Dim locationDelta As Point
        ' New lines go below the folder box after the existing exceptions; auto-sweep stacks them
        ' under the "except when" label instead.
        If (organisationType <> FileOrganisationType.LibraryAutoSweep) Then
            locationDelta = New Point(toPathEnabled.Left - 18, row.ToControl.Bottom + row.Exceptions.Count * deltaY)
        Else
            locationDelta = New Point(toPathEnabled.Left, row.ExceptWhenLabel.Bottom + 4 + row.Exceptions.Count * deltaY)
        End If
        Me.SuspendLayout()
        ' Stops RefitControls from running while controls are being shifted.
        disableResize = True
        Dim criteriaCheck As Controls.CheckBox
        Dim criteriaInfo As Controls.TextBoxLabel
        Dim namingTemplate As Controls.TemplateBuilderTextBox
        Try
            ' Before the panel has a handle its own height is changed; afterwards the dialog is
            ' resized instead.
            If Not (Me.IsHandleCreated) Then
                Me.Height += deltaY
            Else
                parentDialog.Height += deltaY
            End If
            ' Every control at or below the insertion point moves down, including later rules and
            ' the buttons.
            For ctlIndex = 0 To Me.Controls.Count - 1
                Dim ctl = Me.Controls(ctlIndex)
                If (ctl.Top >= locationDelta.Y) Then
                    ctl.Top += deltaY
                End If
            Next
            ' Shared by the checkbox and both selector buttons: the row and this exception's
            ' index. Reordering swaps the lines' contents rather than the controls, so the index
            ' stays valid.
            Dim exceptionParameters = New Object() {row, row.Exceptions.Count}
            criteriaCheck = New Controls.CheckBox
            criteriaCheck.Checked = True
            criteriaCheck.Location = New Point(locationDelta.X, locationDelta.Y + 3)
            criteriaCheck.ShowFocusCues = False
            criteriaCheck.TabStop = False
            criteriaCheck.Tag = exceptionParameters
            criteriaCheck.Initialise()
            AddHandler criteriaCheck.Click, AddressOf exceptionCriteriaCheck_Click

            locationDelta.X = row.ToControl.Left
            criteriaInfo = New Controls.TextBoxLabel
            criteriaInfo.Tag = New Query
            namingTemplate = New Controls.TemplateBuilderTextBox
            namingTemplate.TabIndex = row.CheckedControl.TabIndex + 10 + row.Exceptions.Count
            namingTemplate.Initialise(NamingTemplateFlags.FilenameTag Or NamingTemplateFlags.FileNamingTags)
            namingTemplate.Selector.Tag = exceptionParameters
            AddHandler namingTemplate.KeyDown, AddressOf exceptionNamingField_KeyDown
            AddHandler namingTemplate.TextChanged, AddressOf exceptionNamingField_TextChanged
            AddHandler namingTemplate.Leave, AddressOf exceptionNamingField_Leave
            If (organisationType <> FileOrganisationType.LibraryAutoSweep) Then
                criteriaInfo.Bounds = New Rectangle(locationDelta, row.ToControl.Size)
                locationDelta.X = row.TemplateControl.Left
                namingTemplate.Bounds = New Rectangle(locationDelta, row.TemplateControl.Size)
            Else
                ' Auto-sweep splits the folder box width in half between the criteria and the
                ' template.
                criteriaInfo.Bounds = New Rectangle(locationDelta.X, locationDelta.Y, row.ToControl.Width \ 2 - 1, TextBox.DefaultHeight)
                namingTemplate.Bounds = New Rectangle(criteriaInfo.Right + 2, locationDelta.Y, row.ToControl.Width - criteriaInfo.Width, TextBox.DefaultHeight)
            End If

            ' The first exception moves the Add Exception button below it and puts the label
            ' beside its checkbox.
            If (row.Exceptions.Count = 0 AndAlso organisationType <> FileOrganisationType.LibraryAutoSweep) Then
                row.ExceptionButton.Location = New Point(toPathEnabled.Left, row.ToControl.Bottom + TextBox.DefaultHeight + 2)
                row.ExceptWhenLabel.Location = New Point(criteriaCheck.Left - row.ExceptWhenLabel.Width, locationDelta.Y + 2)
            ElseIf (row.Exceptions.Count = 1) Then
                row.ExceptionInfo.Visible = True
                If (organisationType <> FileOrganisationType.LibraryAutoSweep) Then
                    row.ExceptionInfo.Location = New Point(row.ExceptionButton.Right + 18, row.ExceptionButton.Top + 3)
                Else
                    row.ExceptionInfo.Location = New Point(row.ToControl.Left, criteriaInfo.Bottom + 3)
                End If
            End If

            namingTemplate.Initialise()
            criteriaInfo.Initialise()
            criteriaInfo.EnableSelectorButton(AddressOf exceptionCriteriaSelector_Click)
            criteriaInfo.Selector.Tag = exceptionParameters
            Me.Controls.AddRange({criteriaInfo, criteriaCheck, namingTemplate})
        Finally
            Me.ResumeLayout()
            disableResize = False
        End Try

        row.Exceptions.Add(New ExceptionRule(criteriaCheck, criteriaInfo, namingTemplate))

        Dim index As Integer = row.Exceptions.Count - 1
        ' A new exception whose criteria editor is cancelled is removed and everything moved for
        ' it moves back.
        If (allowEdit AndAlso Not Me.EditCustomFilter(row, index, True)) Then
            Me.SuspendLayout()
            disableResize = True
            Try
                SetMinimumSize(-deltaY)
                row.Exceptions(index).Dispose()
                row.Exceptions.RemoveAt(index)
                For ctlIndex = 0 To Me.Controls.Count - 1
                    Dim ctl = Me.Controls(ctlIndex)
                    If (ctl.Top >= locationDelta.Y) Then
                        ctl.Top -= deltaY
                    End If
                Next
                parentDialog.Height -= deltaY
                ' Removing the only exception puts the label and button back at their original
                ' place.
                If (index = 0 AndAlso organisationType <> FileOrganisationType.LibraryAutoSweep) Then
                    row.ExceptWhenLabel.Location = New Point(toPathEnabled.Left - If(organisationType <> FileOrganisationType.LibraryAutoOrganise, 0, row.ExceptWhenLabel.Width), row.ToControl.Bottom + 3)
                    row.ExceptionButton.Location = New Point(row.ExceptWhenLabel.Right, row.ToControl.Bottom + 2)
                End If
            Finally
                Me.ResumeLayout()
                disableResize = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Switching a rule on or off resets every file and re-assesses, so files excluded under the
    ''' old rules get another chance.
    ''' </summary>
    Private Sub ruleCheck_Click(sender As Object, e As EventArgs)
        Dim rowIndex As Integer = DirectCast(sender, CheckBox).Tag
        SetRuleActive(ruleRows(rowIndex))
        AssessSourceFiles()
        AssessReorganisation()
    End Sub

    ''' <summary>
    ''' Normalises the from-folder and checks it: it must be a drive root or a network share and
    ''' must not overlap another rule of the same category. A failed check disables the action
    ''' button and leaves the text as entered.
    ''' </summary>
    Private Sub ruleFrom_Leave(sender As Object, e As TextChangedEventArgs)
        Dim inputControl = DirectCast(sender, TextBox)
        Dim rowIndex As Integer = inputControl.Tag

        Me.actionButton.Enabled = True
        inputControl.Text = inputControl.Text.TrimEnd
        ' A bare drive such as "e:" becomes "E:\"; other local paths are upper-cased, while UNC
        ' paths keep their case.
        If (inputControl.Text.Length = 2) Then
            inputControl.Text = inputControl.Text.ToUpper & "\"
        ElseIf (Not inputControl.Text.StartsWith("\\", StringComparison.Ordinal)) Then
            inputControl.Text = inputControl.Text.ToUpper
        End If

        Dim fromFolder As New FolderLocation(inputControl.Text)
        If (fromFolder.IsEmpty) Then
            'can leave it empty - excludes the rule
            Me.actionButton.Enabled = False
            Exit Sub
        ElseIf Not (Win32.NativeIO.Path.IsPathRooted(fromFolder)) Then
            Me.actionButton.Enabled = False
            ConfirmationDialog.ShowError(Localisation.GetTranslation("Org.msg.Ynteadlons", "You need to enter a drive identifier (eg. Z:\) or network share path (eg. \\server\folder)"))
            Exit Sub
        ElseIf Not (fromFolder.Location.StartsWith("\\", StringComparison.Ordinal)) AndAlso String.Compare(fromFolder.RootFolderPath, inputControl.Text, StringComparison.OrdinalIgnoreCase) <> 0 Then
            Me.actionButton.Enabled = False
            ConfirmationDialog.ShowError(Localisation.GetTranslation("Org.msg.Tpntobrf", "The path needs to be the root folder eg. Z:\ or \\server\folder"))
            Exit Sub
        Else
            ' Overlap means either path starts with the other, ignoring case, so "E:\" can't be
            ' used by two music rules.
            Dim rowMoveIndex As Integer = ruleRows(rowIndex).MoveControl.SelectedIndex
            For index = 0 To ruleRows.Count - 1
                If (index <> rowIndex AndAlso ruleRows(index).MoveControl.SelectedIndex = rowMoveIndex) Then
                    If (ruleRows(index).FromControl.Text.Length > 0 AndAlso (ruleRows(index).FromControl.Text.StartsWith(fromFolder, StringComparison.OrdinalIgnoreCase) OrElse fromFolder.Location.StartsWith(ruleRows(index).FromControl.Text, StringComparison.OrdinalIgnoreCase))) Then
                        Me.actionButton.Enabled = False
                        ConfirmationDialog.ShowError(Localisation.GetTranslation("Org.msg.Tpcbsaoaso", "The path cannot be the same as/ or a sub-folder of one of the other rules"))
                        Exit Sub
                    End If
                End If
            Next
        End If

        ' Only edits the user made mark the panel dirty and re-assess.
        If (e.Source = TextChangeSource.User) Then
            SetDirty()
            AssessReorganisation()
        End If
    End Sub

    ''' <summary>
    ''' The sender is the selector button inside the folder box, so its parent is the box to fill.
    ''' </summary>
    Private Sub ruleTo_Click(sender As Object, e As EventArgs)
        SelectLocation(DirectCast(DirectCast(sender, Control).Parent, TextBox))
    End Sub

    ''' <summary>
    ''' An empty destination is allowed only in auto-organise; a folder that doesn't exist only
    ''' shows the error icon and does not block the run. The action button ends enabled unless the
    ''' empty-folder error returned early.
    ''' </summary>
    Private Sub ruleTo_Leave(sender As Object, e As TextChangedEventArgs)
        Dim inputControl = DirectCast(sender, TextBox)
        Dim rowIndex As Integer = inputControl.Tag
        folderErrorProvider.SetError(toPathEnabled, "")
        Dim toFolder As New FolderLocation(inputControl.Text.TrimEnd)
        If (toFolder.IsEmpty) Then
            If (organisationType <> FileOrganisationType.LibraryAutoOrganise) Then
                'only if leaving blank should you be allowed to rename in the same folder
                Me.actionButton.Enabled = False
                ConfirmationDialog.ShowError(Localisation.GetTranslation("Org.msg.Ynteapouf", "You need to enter a path or untick 'to folder' if you want to rename files only."))
                Exit Sub
            End If
        ElseIf Not StorageManager.FolderExists(toFolder) Then
            folderErrorProvider.SetError(toPathEnabled, String.Format(Localisation.GetTranslation("Org.msg.Fdneantbc", "Folder '{0}' does not exist."), toFolder))
        End If
        If (e(TextChangeSource.User)) Then
            SetDirty()
            AssessSourceFiles()
            AssessReorganisation()
        End If
        Me.actionButton.Enabled = True
    End Sub

    Private Sub ruleTemplate_TextChanged(sender As Object, e As TextChangedEventArgs)
        If (e.Source = TextChangeSource.User) Then
            SetDirty()
            AssessReorganisation()
        End If
    End Sub

    Private Sub templateBuilder_ItemClick(sender As Object, e As EventArgs)
        AssessReorganisation()
    End Sub

    ''' <summary>
    ''' The button's tag holds its rule index.
    ''' </summary>
    Private Sub addExceptionButton_Click(sender As Object, e As EventArgs)
        Dim ruleIndex = CInt(DirectCast(sender, Button).Tag)
        Me.AddException(Me.ruleRows(ruleIndex), True)
    End Sub

    ''' <summary>
    ''' Unticking an exception re-assesses at once; ticking it reopens the criteria editor, and
    ''' cancelling the editor leaves it ticked with its old criteria.
    ''' </summary>
    Private Sub exceptionCriteriaCheck_Click(sender As Object, e As EventArgs)
        Dim inputControl = DirectCast(sender, Controls.CheckBox)
        If Not (inputControl.Checked) Then
            SetDirty()
            AssessReorganisation()
        Else
            Dim exceptionParameters() = DirectCast(inputControl.Tag, Object())
            EditCustomFilter(DirectCast(exceptionParameters(0), RuleRow), CInt((exceptionParameters(1))), False)
        End If
    End Sub

    Private Sub exceptionCriteriaSelector_Click(sender As Object, e As EventArgs)
        Dim exceptionParameters() = DirectCast(DirectCast(sender, Controls.SelectorButton).Tag, Object())
        EditCustomFilter(DirectCast(exceptionParameters(0), RuleRow), CInt((exceptionParameters(1))), False)
    End Sub

    ''' <summary>
    ''' Alt+Up or Alt+Down swaps this exception's tick, text and tags with its neighbour, so the
    ''' controls and the indices in their tags stay in place while the content moves; focus follows
    ''' the moved template. Every Alt key press is marked handled.
    ''' </summary>
    Private Sub exceptionNamingField_KeyDown(sender As Object, e As KeyEventArgs)
        If (e.Alt) Then
            e.Handled = True
            Dim exceptionParameters() = DirectCast(DirectCast(sender, Controls.TextBox).Selector.Tag, Object())
            Dim row As RuleRow = DirectCast((exceptionParameters(0)), RuleRow)
            Dim exceptionIndex As Integer = CInt((exceptionParameters(1)))

            Dim exceptionList = row.Exceptions
            Dim alteration As Integer = 0
            If (e.KeyCode = Keys.Up) Then
                If (exceptionIndex >= 1) Then alteration = -1
            ElseIf (e.KeyCode = Keys.Down) Then
                ' Moves stop at either end: Alt+Up on the first exception and Alt+Down on the last
                ' do nothing.
                If (exceptionIndex < exceptionList.Count - 1) Then alteration = 1
            End If

            If (alteration <> 0) Then
                Dim exceptionRow = exceptionList(exceptionIndex)
                Dim checked = exceptionRow.CriteriaCheck.Checked
                Dim criteria = exceptionRow.CriteriaInfo.Text
                Dim criteriaTag = DirectCast(exceptionRow.CriteriaInfo.Tag, Query)
                Dim naming = exceptionRow.NamingTemplate.Text
                Dim namingTag = DirectCast(exceptionRow.NamingTemplate.Tag, NamingConvention)

                exceptionIndex += alteration
                exceptionList(exceptionIndex - alteration).CriteriaCheck.Checked = exceptionList(exceptionIndex).CriteriaCheck.Checked
                exceptionList(exceptionIndex - alteration).CriteriaInfo.Text = exceptionList(exceptionIndex).CriteriaInfo.Text
                exceptionList(exceptionIndex - alteration).CriteriaInfo.Tag = exceptionList(exceptionIndex).CriteriaInfo.Tag
                exceptionList(exceptionIndex - alteration).NamingTemplate.Text = exceptionList(exceptionIndex).NamingTemplate.Text
                exceptionList(exceptionIndex - alteration).NamingTemplate.Tag = exceptionList(exceptionIndex).NamingTemplate.Tag
                exceptionList(exceptionIndex).CriteriaCheck.Checked = checked
                exceptionList(exceptionIndex).CriteriaInfo.Text = criteria
                exceptionList(exceptionIndex).CriteriaInfo.Tag = criteriaTag
                exceptionList(exceptionIndex).NamingTemplate.Text = naming
                exceptionList(exceptionIndex).NamingTemplate.Tag = namingTag

                exceptionList(exceptionIndex).NamingTemplate.Focus()

                SetDirty()
                AssessReorganisation()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The tag is re-parsed on every change, programmatic ones too, so ParseNamingTemplate and the
    ''' Leave check always see the current rules.
    ''' </summary>
    Private Sub exceptionNamingField_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim inputControl = DirectCast(sender, TextBox)
        inputControl.Tag = New FileNamingConvention(NamingConvention.GetRules(inputControl.Text.Trim), keepVirtualFilename)
        If (e.Source = TextChangeSource.User) Then
            SetDirty()
            AssessReorganisation()
        End If
    End Sub

    ''' <summary>
    ''' Rejects a template whose root folder doesn't exist, and templates starting with a relative
    ''' prefix ("\" that isn't "\\", ".\" or "..\"), by showing an error and taking the focus back.
    ''' </summary>
    Private Sub exceptionNamingField_Leave(sender As Object, e As TextChangedEventArgs)
        Dim inputControl = DirectCast(sender, TextBox)
        Dim rootFolder As FolderLocation = Nothing
        If (inputControl.Tag IsNot Nothing AndAlso Not (DirectCast(inputControl.Tag, FileNamingConvention).TryGetRootPath(rootFolder))) Then
            ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Org.msg.Fdne-pcif", "Folder '{0}' does not exist - please create it first."), rootFolder))
            inputControl.Focus()
        ElseIf ((inputControl.Text.StartsWith("\") AndAlso Not inputControl.Text.StartsWith("\\", StringComparison.Ordinal)) OrElse (inputControl.Text.StartsWith(".\", StringComparison.Ordinal) OrElse inputControl.Text.StartsWith("..\", StringComparison.Ordinal))) Then
            ConfirmationDialog.ShowError(Localisation.GetTranslation("Org.msg.Rp(ans-p", "Relative paths (""\"", "".\"", ""..\"") are not supported - please remove this text from the naming template."))
            inputControl.Focus()
            inputControl.Select(0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Opens the smart playlist editor on the exception's Query and, after OK, re-reads that same
    ''' Query for the text and tag; returns True only on OK. A new exception starts with its rule's
    ''' template as its own.
    ''' </summary>
    Private Function EditCustomFilter(row As RuleRow, index As Integer, isNew As Boolean) As Boolean
        Dim exceptionList = row.Exceptions
        Dim exceptionQuery = DirectCast(exceptionList(index).CriteriaInfo.Tag, Query)
        Using smartPlaylistDialog As New SmartPlaylistEditor(New Point(parentDialog.Left + 10, parentDialog.Top + 30))
            If Not (isNew) Then
                smartPlaylistDialog.Load(exceptionQuery, Localisation.GetTranslation("Org.msg.ExCr", "Exception Criteria"), Localisation.GetTranslation("Main.btn.Update", "Update"), False, Nothing)
            Else
                smartPlaylistDialog.Load(exceptionQuery, Localisation.GetTranslation("Org.msg.S1EtCftE", "Step 1. Enter the Criteria for the Exception"), Localisation.GetTranslation("Main.btn.Next", "Next"), False, Nothing)
            End If
            If (smartPlaylistDialog.ShowDialog(Me) = DialogResult.OK) Then
                SetDirty()
                exceptionList(index).CriteriaInfo.Text = exceptionQuery.ToString
                exceptionList(index).CriteriaInfo.Tag = exceptionQuery
                If (isNew) Then
                    exceptionList(index).NamingTemplate.Text = row.TemplateControl.Text
                    exceptionList(index).NamingTemplate.Select()
                    exceptionList(index).NamingTemplate.Focus()
                End If
                AssessReorganisation()
                Return True
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' After the folder is picked, the box gets the normalised location and the files are
    ''' re-assessed.
    ''' </summary>
    Private Sub SelectLocation(parentControl As TextBox)
        Using browser As New FolderBrowser
            browser.SelectedPath = parentControl.Text
            If (browser.ShowDialog(Me) <> DialogResult.OK) Then Exit Sub
            parentControl.Text = New FolderLocation(browser.SelectedPath)
        End Using
        SetDirty()
        AssessReorganisation()
    End Sub
#End Region

#Region "Files to be organised"
    ''' <summary>
    ''' Only the new filename column can be edited, and only outside auto-organise and podcast mode
    ''' for rows below ForceDisable; the validating handler is attached just for this edit.
    ''' </summary>
    Private Sub fileList_BeforeEdit(sender As Object, e As Controls.EditEventArgs)
        If Not (e.ColumnIndex = 2 AndAlso organisationType <> FileOrganisationType.LibraryAutoOrganise AndAlso fileAssessments(e.ItemIndex).ExclusionReason < ExclusionReason.ForceDisable AndAlso originalOrganisationType <> FileOrganisationType.Podcast) Then
            e.Cancel = True
            Exit Sub
        End If

        ' Tag the index of the editing row so the validating event handler knows which file it is
        Dim inputControl = DirectCast(e.InputControl, Controls.TextBox)
        inputControl.EditMask = StandardEditMask.FilePath
        inputControl.Tag = e.ItemIndex

        AddHandler inputControl.Validating, AddressOf inputControl_Validating
    End Sub

    ''' <summary>
    ''' A relative name is joined to the template root. The edited row becomes a selected None row
    ''' with an override, so the next assessment moves it to exactly that name. The validating
    ''' handler is detached in every case.
    ''' </summary>
    Private Sub fileList_AfterEdit(sender As Object, e As Controls.EditEventArgs)
        If Not (e.Cancel OrElse Not (e.IsChanged)) Then
            Dim newUrl As New Url(e.TextAfter)
            If (newUrl.IsUrlRooted) Then
                fileAssessments(e.ItemIndex).FilenameOverride = newUrl
            Else
                fileAssessments(e.ItemIndex).FilenameOverride = FileLocation.BuildUrl(fileAssessments(e.ItemIndex).TemplateUsed.RootFolderPath, CStr(newUrl))
            End If
            fileAssessments(e.ItemIndex).Selected = True
            fileAssessments(e.ItemIndex).ExclusionReason = ExclusionReason.None
            AssessReorganisation()
        End If

        RemoveHandler DirectCast(e.InputControl, Controls.TextBox).Validating, AddressOf inputControl_Validating
    End Sub

    ''' <summary>
    ''' An empty entry restores the assessed name and a relative one is resolved against the
    ''' template root. The extension must match the source, and another existing file is rejected;
    ''' the box ends up showing the resolved full URL.
    ''' </summary>
    Private Sub inputControl_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim inputControl = DirectCast(sender, Controls.TextBox)
        Dim itemIndex As Integer = inputControl.Tag
        Dim enteredUrl As New Url(inputControl.Text)

        If (enteredUrl.IsEmpty) Then
            'ie. set back original
            e.Cancel = True
            inputControl.Text = CStr(FileLocation.BuildUrl(Me.fileAssessments(itemIndex).TemplateUsed.RootFolderPath, Me.fileAssessments(itemIndex).NewFilename))
            Exit Sub
        End If

        If Not (enteredUrl.IsUrlRooted) Then
            enteredUrl = FileLocation.BuildUrl(fileAssessments(itemIndex).TemplateUsed.RootFolderPath, CStr(enteredUrl))
        End If

        If (enteredUrl.FilenameExtension <> fileAssessments(itemIndex).File.Url.FilenameExtension) Then
            'ie. can't change file type
            e.Cancel = True
            ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Org.msg.Tfesnbcise", "The filename extension should not be changed ie. should end with '{0}'"), Me.fileAssessments(itemIndex).File.Url.FilenameExtension))
        ElseIf (enteredUrl <> fileAssessments(itemIndex).File.Url AndAlso StorageManager.FileExists(enteredUrl)) Then
            ' file already exists
            e.Cancel = True
            ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Org.msg.WFae", "WARNING: File '{0}' already exists"), enteredUrl.ToString))
        End If
        inputControl.Text = enteredUrl.ToString
    End Sub

    Private Sub fileList_ColumnWidthChanging(sender As Object, e As EventArgs)
        SetReplaceExistingLocation()
    End Sub

    ''' <summary>
    ''' Podcast rows stay ticked; nothing changes while the action button is disabled during an
    ''' assessment or run; rows with any reason other than None can only be unticked. Accepted
    ''' changes flag a re-assessment before the run.
    ''' </summary>
    Private Sub fileList_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        'Don't allow update while organising files
        If (originalOrganisationType = FileOrganisationType.Podcast) Then
            e.NewValue = CheckState.Checked
        ElseIf Not (actionButton.Enabled) Then
            e.NewValue = e.CurrentValue
        ElseIf (fileAssessments(e.Index).ExclusionReason <> ExclusionReason.None) Then
            e.NewValue = CheckState.Unchecked
        Else
            assessmentRequired = True
            fileAssessments(e.Index).Selected = e.NewValue <> CheckState.Unchecked
        End If
    End Sub

    ''' <summary>
    ''' After the mapping is edited the names are re-assessed.
    ''' </summary>
    Private Sub charMappingButton_Click(sender As Object, e As EventArgs)
        Using mappingEditor As New CharMappingEditor(New Point(parentDialog.Left + 20, parentDialog.Top + 50))
            If (mappingEditor.ShowDialog(Me) = DialogResult.OK) Then
                AssessReorganisation()
            End If
        End Using
    End Sub
#End Region

#Region "Presets"
    ''' <summary>
    ''' Applies the chosen preset to every rule: folder, template and exceptions. The current
    ''' exceptions are removed with their height and the preset's are added. Changes while loading,
    ''' and the "new preset" item, are ignored.
    ''' </summary>
    Private Sub presets_SelectedIndexChanged(sender As Object, e As EventArgs)
        If Not isLoadComplete OrElse presets.SelectedIndex >= presets.ItemCount - 1 Then Exit Sub

        Dim preset = history(presets.SelectedIndex)
        Dim presetTemplate = preset.ToString()

        Win32.SuspendPaint(Me)
        Try
            Me.toPathEnabled.Checked = True
            Me.namingTemplateEnabled.Checked = True

            For Each row In ruleRows
                row.ToControl.Text = preset.RootFolderPath
                row.TemplateControl.Text = presetTemplate
                ' Each exception line takes one text box height minus one pixel.
                Dim exceptionsHeight = row.Exceptions.Count * (TextBox.DefaultHeight - 1)
                SetMinimumSize(-exceptionsHeight)
                For Each exceptionRow In row.Exceptions
                    exceptionRow.Dispose()
                Next
                row.Exceptions.Clear()
                AdjustHeight(-exceptionsHeight)
                row.ExceptWhenLabel.Location = New Point(toPathEnabled.Left, row.ToControl.Bottom + 3)
                row.ExceptionButton.Location = New Point(row.ExceptWhenLabel.Right, row.ToControl.Bottom + 2)

                If (preset.Exceptions.Length > 0) Then
                    SetMinimumSize(preset.Exceptions.Length * (TextBox.DefaultHeight - 1))
                    AddExceptions(row, preset.Exceptions)
                End If
            Next
        Finally
            Win32.ResumePaint(Me, True)
        End Try

        Me.EnableActionButton()
        AssessReorganisation()
    End Sub

    ''' <summary>
    ''' The "new preset" item can't be deleted; for any other item the combo may remove it, and the
    ''' history entry at the same index is dropped and the file rewritten.
    ''' </summary>
    Private Sub presets_ItemDelete(sender As Object, e As CancelEventArgs)
        Dim inputControl = DirectCast(sender, Controls.ComboBox)
        If (inputControl.SelectedIndex >= inputControl.ItemCount - 1) Then
            'not allowed to delete - hidden anyway
        Else
            e.Cancel = False
            history.RemoveAt(inputControl.SelectedIndex)
            Me.SavePresets()
        End If
    End Sub

    ''' <summary>
    ''' In auto-organise the toggle only re-assesses; elsewhere both toggles can't be off at once.
    ''' </summary>
    Private Sub toPathEnabled_Click(sender As Object, e As EventArgs)
        If (organisationType = FileOrganisationType.LibraryAutoOrganise) Then
            AssessReorganisation()
        ElseIf Not (namingTemplateEnabled.Checked) Then
            'shouldn't be allowed to turn both off
            toPathEnabled.Checked = True
        Else
            SetDirty()
            Me.SetFolderNamingEnabled()
            Me.EnableActionButton()
            AssessReorganisation()
        End If
    End Sub

    ''' <summary>
    ''' A row's folder box is usable only while folder naming is on and the rule is enabled.
    ''' </summary>
    Private Sub SetFolderNamingEnabled()
        For index = 0 To ruleRows.Count - 1
            Dim row = ruleRows(index)
            row.ToControl.Enabled = toPathEnabled.Checked AndAlso row.CheckedControl.Checked
            row.ToControl.Selector.Enabled = row.ToControl.Enabled
        Next
    End Sub

    Private Sub namingTemplateEnabled_Click(sender As Object, e As EventArgs)
        If Not (toPathEnabled.Checked) Then
            'shouldn't be allowed to turn both off
            toPathEnabled.Checked = True
        Else
            ' The template boxes follow the toggle and the names are re-assessed.
            SetDirty()
            For index = 0 To ruleRows.Count - 1
                Dim row = ruleRows(index)
                row.TemplateControl.Enabled = namingTemplateEnabled.Checked
                row.TemplateControl.Selector.Enabled = namingTemplateEnabled.Checked
            Next
            AssessReorganisation()
            EnableActionButton()
        End If
    End Sub

    ''' <summary>
    ''' The panel grows in CreateRule while resizing is suppressed, and the minimum size then grows
    ''' by the same row height.
    ''' </summary>
    Private Sub addRuleButton_Click(sender As Object, e As EventArgs)
        disableResize = True
        Try
            CreateRule()
        Finally
            disableResize = False
        End Try
        SetMinimumSize(TextBox.DefaultHeight * 2 + 8)
    End Sub

    Private Sub replaceExisting_Click(sender As Object, e As EventArgs)
        AssessReorganisation()
    End Sub

    ''' <summary>
    ''' Toggles exclusion without a new assessment: clean rows with missing tags switch to
    ''' MissingTags and back, the list is re-sorted and repainted, and ExecuteReorganisation applies
    ''' the setting to the actions. Manual and podcast runs also save the setting.
    ''' </summary>
    Private Sub excludeMissingTags_Click(sender As Object, e As EventArgs)
        dontReorganiseTagsMissing = Not dontReorganiseTagsMissing
        If (organisationType = FileOrganisationType.Manual OrElse organisationType = FileOrganisationType.Podcast) Then Settings.OrganisationSettings.DontReorganiseTagsMissing = dontReorganiseTagsMissing

        If (dontReorganiseTagsMissing) Then
            ' remove missing tags from list
            For assessmentIndex = 0 To fileAssessments.Length - 1
                If (fileAssessments(assessmentIndex).ExclusionReason = ExclusionReason.None AndAlso
                    (fileAssessments(assessmentIndex).Issues And ReorganisationIssues.MissingTag) = ReorganisationIssues.MissingTag) Then
                    fileAssessments(assessmentIndex).ExclusionReason = ExclusionReason.MissingTags
                End If
            Next
        Else
            ' reinstate missing tags back into list
            For assessmentIndex = 0 To fileAssessments.Length - 1
                If (fileAssessments(assessmentIndex).ExclusionReason = ExclusionReason.MissingTags) Then
                    fileAssessments(assessmentIndex).ExclusionReason = ExclusionReason.None
                End If
            Next
        End If

        Array.Sort(fileAssessments, fileReorganisationActions, New FileAssessmentComparer)
        fileList.Refresh()
    End Sub

    ''' <summary>
    ''' Reads the presets file; a missing file gives an empty list and any exception discards
    ''' everything read and logs it. Per preset: a version line, the root folder, the rules, an
    ''' exception count, then for each exception its combine method, conditions ended by a field of
    ''' 0 (255 stands for field 0), and its rules.
    ''' </summary>
    Private Function GetPresets() As List(Of FileNamingConvention)
        Dim output As New List(Of FileNamingConvention)
        Dim path = FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "OrganisationPresets.dat")
        Try
            Using stream = Win32.NativeIO.File.OpenReadStream(path, IO.FileShare.Read, IO.FileOptions.SequentialScan, True)
                If (stream IsNot Nothing) Then
                    Using reader As New IO.StreamReader(stream)
                        While Not (reader.EndOfStream)
                            Dim preset As New FileNamingConvention
                            preset.KeepVirtualFilename = False

                            Dim version As String = reader.ReadLine

                            preset.RootFolderPath = New FolderLocation(reader.ReadLine)
                            preset.Rules = ReadRules(reader)

                            Dim exceptionCount As Integer
                            ' An unreadable count stays 0, and the array with upper bound -1 is
                            ' empty.
                            Integer.TryParse(reader.ReadLine, exceptionCount)

                            Dim exceptions(exceptionCount - 1) As FileNamingException
                            For exceptionIndex = 0 To exceptionCount - 1
                                Dim exceptionQuery As New Query
                                Dim combineMethod As Integer
                                Integer.TryParse(reader.ReadLine, combineMethod)
                                exceptionQuery.CombineMethod = CType(combineMethod, QueryCombineMethod)
                                Dim conditions As New List(Of QueryCondition)
                                While (True)
                                    Dim [field] As Byte
                                    Byte.TryParse(reader.ReadLine, [field])
                                    If ([field] = 0) Then Exit While
                                    If ([field] = Byte.MaxValue) Then [field] = 0
                                    Dim comparisonType As Integer
                                    Integer.TryParse(reader.ReadLine, comparisonType)
                                    ' Comparison types 2 and 3 read a list of values ended by an
                                    ' empty line; all other types read two compare values.
                                    Select Case comparisonType
                                        Case 2, 3
                                            ' A list comparison in a preset with no version line
                                            ' ends reading there, returning only the presets
                                            ' completed before it.
                                            If (version.Length = 0) Then
                                                Return output
                                            Else
                                                Dim valueList As New List(Of String)
                                                While (True)
                                                    Dim value = reader.ReadLine
                                                    If (String.IsNullOrEmpty(value)) Then Exit While
                                                    valueList.Add(value)
                                                End While
                                                conditions.Add(New QueryCondition(CType([field], TagCode), CType(comparisonType, QueryComparisonType), valueList))
                                            End If
                                        Case Else
                                            ' Arguments are evaluated left to right, so the first
                                            ' line read is the first compare value and the second
                                            ' line the second.
                                            conditions.Add(New QueryCondition(CType([field], TagCode), CType(comparisonType, QueryComparisonType), reader.ReadLine, reader.ReadLine))
                                    End Select
                                End While

                                exceptionQuery.Conditions = conditions.ToArray
                                exceptions(exceptionIndex) = New FileNamingException(exceptionQuery, ReadRules(reader), False)
                            Next

                            preset.Exceptions = exceptions
                            output.Add(preset)
                        End While
                    End Using
                End If
            End Using
        Catch ex As Exception
            output.Clear()
            ErrorHandler.LogError(ex)
        End Try
        Return output
    End Function

    ''' <summary>
    ''' Rewrites the whole presets file from history in the format GetPresets reads; presets with no
    ''' rules are not written.
    ''' </summary>
    Private Sub SavePresets()
        Using stream = Win32.NativeIO.File.OpenWriteStream(FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "OrganisationPresets.dat"), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 4096, False)
            Using writer As New IO.StreamWriter(stream)
                For Each preset In history
                    If (preset.Rules.Length > 0) Then
                        writer.WriteLine("2")
                        writer.WriteLine(preset.RootFolderPath.ToString)
                        WriteRules(writer, preset.Rules)
                        writer.WriteLine(preset.Exceptions.Length)
                        For Each namingException In preset.Exceptions
                            Dim exceptionQuery = namingException.Query
                            writer.WriteLine(CInt(exceptionQuery.CombineMethod))
                            For Each condition In exceptionQuery.Conditions
                                ' A condition without a field is written as 255 because 0 ends the
                                ' condition list.
                                If (condition.Field = Nothing) Then
                                    writer.WriteLine(255)
                                Else
                                    writer.WriteLine(CInt(condition.Field))
                                End If
                                writer.WriteLine(CInt(condition.ComparisonType))
                                Select Case condition.ComparisonType
                                    Case QueryComparisonType.MultiplePlaylistsOperatingOnEqualListsOfTracks, QueryComparisonType.OnANonRepeatingBase
                                        For Each value In condition.CompareToList
                                            writer.WriteLine(value)
                                        Next
                                        writer.WriteLine("")
                                    Case Else
                                        writer.WriteLine(condition.CompareTo1)
                                        writer.WriteLine(condition.CompareTo2)
                                End Select
                            Next
                            writer.WriteLine(0)
                            WriteRules(writer, namingException.Rules)
                        Next
                    End If
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads rule lines until a field of 0. A line that isn't a number, including the end of the
    ''' stream, also parses as 0 and ends the loop. 253 is a conditional rule (text, then its
    ''' conditions), 254 skips three reserved lines, 255 is plain text, and any other value is a tag
    ''' field followed by its text.
    ''' </summary>
    Private Shared Function ReadRules(stream As IO.StreamReader) As NamingRule()
        Dim rules As New List(Of NamingRule)
        While (True)
            Dim [field] As Byte
            Byte.TryParse(stream.ReadLine, [field])
            Select Case [field]
                Case 0
                    Exit While
                Case 253
                    Dim conditionalRule As New NamingRule(TagCode.None)
                    conditionalRule.Text = stream.ReadLine
                    conditionalRule.ConditionalRules = NamingConvention.GetConditionalRules(stream.ReadLine())
                    rules.Add(conditionalRule)
                Case 254
                    'reserved
                    stream.ReadLine()
                    stream.ReadLine()
                    stream.ReadLine()
                Case 255
                    rules.Add(New NamingRule(TagCode.None, stream.ReadLine))
                Case Else
                    rules.Add(New NamingRule(CType([field], TagCode), stream.ReadLine))
            End Select
        End While
        Return rules.ToArray
    End Function

    ''' <summary>
    ''' Writes each rule as its field code (253 for conditional and 255 for plain text rules without
    ''' a field), its text and, for conditional rules, their conditions. The NUL terminator line
    ''' doesn't parse as a number, so ReadRules reads it as 0 and stops.
    ''' </summary>
    Private Shared Sub WriteRules(stream As IO.StreamWriter, rules As NamingRule())
        For Each rule In rules
            If (rule.Field = Nothing) Then
                stream.WriteLine(If(rule.ConditionalRules Is Nothing, 255, 253))
            Else
                stream.WriteLine(CInt(rule.Field))
            End If
            stream.WriteLine(rule.Text)
            If (rule.ConditionalRules IsNot Nothing) Then
                stream.WriteLine(rule.ConditionalRules.ToString(False))
            End If
        Next
        stream.WriteLine(ChrW(0))
    End Sub
#End Region
End Class
