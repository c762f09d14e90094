' Runs a panel that auto-tags a list of media files in one of several modes: updating tags from
' track identification and web metadata, filling in missing artwork or lyrics, overwriting fields
' from a web tag cloud, or inferring tags from file names through a naming template. Load builds
' the controls for the chosen mode and a checklist grid whose rows match SourceFiles and
' filesChecked by index. CompleteInitialisation then wires the dialog buttons and may start work
' at once. The action button copies control values into shared settings and queues ExecuteAutoTag,
' or the infer-tags preview, on a task thread. That thread edits clones of the files, posts
' per-row status to the UI thread through Invoke, and saves changed files under one undo batch;
' UpdateField is the gate that writes a value and records it in tagsUpdated, which a background
' lyrics thread also fills under the same lock.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports MusicBee.Media
Imports MusicBee.Media.WebServices

Partial Friend NotInheritable Class TrackAutoTaggerPanel
    Inherits Controls.DesignerPanel

    ''' <summary>
    ''' The owning dialog. The panel resizes it, sets its accept and cancel buttons, and hides,
    ''' shows or sets its minimise box during and after a run.
    ''' </summary>
    Private ReadOnly autoTagger As TrackAutoTagger
    ''' <summary>
    ''' The mode is not fixed after construction: Load(file) turns InferTagsSingle into InferTags,
    ''' so every later test only has to check for InferTags.
    ''' </summary>
    Private mode As AutoTagMode
    ''' <summary>
    ''' Read only by ExecuteAutoTagCompleted: while it is True, the completion still notifies about
    ''' updated files but leaves the panel's controls, taskbar state and status text alone.
    ''' </summary>
    Private isClosing As Boolean = False
    ''' <summary>
    ''' The constructor turns all four actions on and Initialise can override them. Only the
    ''' UpdateTags path reads them, and a batch UpdateTags run replaces IdentifyTrack,
    ''' RetrieveArtwork and RetrieveLyrics from the controls in actionButton_Click, so RetrieveTags
    ''' and single-file runs keep the values set from outside.
    ''' </summary>
    Private autoTagSettings As New Actions
    ''' <summary>
    ''' Set by Load. In single-file runs, status goes to the message label instead of a grid row,
    ''' release-type limits and blank-only rules are relaxed, and the edited clone replaces the
    ''' SourceFiles entry instead of being saved here.
    ''' </summary>
    Private isSingleFileInteractive As Boolean
    ''' <summary>
    ''' One flag per SourceFiles entry, at the same index as its grid row. Load seeds it from the
    ''' exclusion rules, fileList_ItemCheck keeps it in step with the check boxes, and both task
    ''' methods skip every index whose flag is False.
    ''' </summary>
    Private filesChecked() As Boolean
    ''' <summary>
    ''' Filled by the preview on the task thread, one entry per SourceFiles index, and copied into
    ''' the status column by ExecuteInferTagsPreviewCompleted on the UI thread after the task ends.
    ''' </summary>
    Private inferTagsStatus() As String

    ''' <summary>
    ''' Tags changed on the file being processed. It is cleared at the start of each file, and a
    ''' non-zero count afterwards decides whether that file is saved and counted. The list object
    ''' also serves as the lock shared with the lyrics thread.
    ''' </summary>
    Private ReadOnly tagsUpdated As New List(Of TagCode)
    ''' <summary>
    ''' The per-file failure flags are reset before each file's web lookups and feed the status
    ''' suffix and the choice between "no match" and "no changes". isAnyErrors covers the whole run;
    ''' once set, the completion keeps the panel open instead of closing it.
    ''' </summary>
    Private websiteFailed, albumFailed, genreFailed, keywordsFailed, albumPictureFailed, lyricsFailed, isAnyErrors As Boolean
    ''' <summary>
    ''' When True, the completion never opens the lyrics web search, even if the saved option asks
    ''' for it.
    ''' </summary>
    Private disableGoogleSearch As Boolean = False
    ''' <summary>
    ''' Genre results keyed by AlbumUniqueId and kept for the life of the panel, so later tracks of
    ''' the same album reuse one lookup. Tag-cloud mode writes entries, and both that mode and
    ''' UpdateTags read them.
    ''' </summary>
    Private ReadOnly cachedGenreInfo As New Dictionary(Of Long, GenreInformation)
    ''' <summary>
    ''' Album artwork keyed by AlbumUniqueId. An entry holding no picture records a lookup that
    ''' already failed, so other tracks of that album report a failure without querying again.
    ''' </summary>
    Private ReadOnly cachedAlbumPictures As New Dictionary(Of Long, AlbumPictureInformation)
    ''' <summary>
    ''' UpdateTags controls. Like the other mode-specific fields below, each is created only by Load
    ''' in its own mode and stays Nothing in every other mode.
    ''' </summary>
    Private identifyTracks As Controls.CheckBox, updateLabel As Controls.Label, updateMissingFields As Controls.CheckBox,
     updateFields As Controls.TextBoxLabel, artworkMinSizeCheck As Controls.CheckBox, artworkMinSize As Controls.TextBox,
     googleSearch As Controls.CheckBox, inferNamingLabel As Controls.Label, inferNaming As Controls.TemplateBuilderTextBox,
     seperatorLine As Controls.Line
    ''' <summary>
    ''' The four release-type boxes are enabled only while releaseTypes is ticked (see
    ''' releaseTypes_CheckedChanged). Their states are copied to settings on Proceed and turned into
    ''' a release filter for the web query.
    ''' </summary>
    Private releaseTypes As Controls.CheckBox, releaseTypeAlbum As Controls.CheckBox, releaseTypeLive As Controls.CheckBox,
        releaseTypeRemix As Controls.CheckBox, releaseTypeCompilation As Controls.CheckBox
    Private multiGenre As Controls.CheckBox, multiGenreCountBox As Controls.TextBox, multiGenreText As Controls.Label
    Private updateKeywords As Controls.CheckBox, updateGenre As Controls.CheckBox, updateOccasion As Controls.CheckBox,
        updateMood As Controls.CheckBox, updateGrouping As Controls.CheckBox, updateCustom1 As Controls.CheckBox,
        custom1Mapping As Controls.ComboBox, custom1Label As Controls.Label, updateCustom2 As Controls.CheckBox,
        custom2Mapping As Controls.ComboBox, custom2Label As Controls.Label
    Private keywordsButton As Controls.Button, genresButton As Controls.Button, occasionsButton As Controls.Button,
        moodsButton As Controls.Button, groupingsButton As Controls.Button, custom1Button As Controls.Button, custom2Button As Controls.Button
    ''' <summary>
    ''' Buffers for joining tag-cloud values for one file. TagCloudReplacement mode creates all six,
    ''' and AutoTagUsingTagCloud resets their Length to zero for every file instead of allocating
    ''' new ones.
    ''' </summary>
    Private tagCloudKeywords As StringBuilder, tagCloudOccasions As StringBuilder, tagCloudMoods As New StringBuilder,
     tagCloudGroupings As StringBuilder, tagCloudCustom1 As StringBuilder, tagCloudCustom2 As StringBuilder
    Private toolTip As ToolTip, errorInfo As ErrorProvider
    ''' <summary>
    ''' The running task thread, or Nothing when idle. Abort and the completion set it back to
    ''' Nothing.
    ''' </summary>
    Private task As TaskManager.TaskThread = Nothing
    ''' <summary>
    ''' Clones saved during a batch run. The completion passes them to OnNotifyFilesUpdated so the
    ''' rest of the program sees the new tag values.
    ''' </summary>
    Private ReadOnly updatedFiles As New List(Of MediaFile)
    ''' <summary>
    ''' filesToTagTotal is the number of checked files. filesToTagCount advances for each file that
    ''' reaches the end of the loop body, and for artwork-bearing files skipped in MissingPictures
    ''' mode, and drives the taskbar percentage.
    ''' </summary>
    Private filesToTagTotal, filesToTagCount As Integer
    ''' <summary>
    ''' Counts checked files whose storage location no longer exists. Any non-zero value makes the
    ''' completion ask the grid panels to redraw, because those files were marked NotFound.
    ''' </summary>
    Private missingFileCount As Integer = 0
    Dim ReadOnly fileCheckColumn As New Controls.ListView.ColumnHeader
    Dim ReadOnly fileNameColumn As New Controls.ListView.ColumnHeader
    Dim ReadOnly fileStatusColumn As New Controls.ListView.ColumnHeader

    ''' <summary>
    ''' Shown as a dialog the first time identification is ticked and as the error-provider text
    ''' beside the identify check box while it stays ticked.
    ''' </summary>
    Private ReadOnly trackIdentifyWarning As String = Localisation.GetTranslation("tTag.msg.IatfidssiN",
                                                                                  "Identifying a track from its digital sound signature is NOT 100% accurate. It is " +
                                                                                  "recommended only to use this option on tracks where the artist and track title are unknown")

    ''' <summary>
    ''' Cleared when a run completes or is aborted; Abort only touches the taskbar when this is
    ''' True.
    ''' </summary>
    Public IsActive As Boolean
    ''' <summary>
    ''' Rows of the grid in order. After a single-file run, each entry that was changed holds the
    ''' edited clone in place of the original.
    ''' </summary>
    Public SourceFiles As List(Of MediaFile)
    ''' <summary>
    ''' Artwork source found for the last file processed; the close button resets it to Nothing.
    ''' </summary>
    Public SourceArtwork As ArtworkInformation
    ''' <summary>
    ''' Counts files with at least one tag change in the current run; closing through the close
    ''' button sets it to -1.
    ''' </summary>
    Public FilesUpdatedCount As Integer = 0

    ''' <summary>
    ''' Builds only the parts common to every mode: the three grid columns, translated texts, font
    ''' scaling and the default actions, all inside a suspended layout. Mode-specific controls are
    ''' added later by Load, which must run before CompleteInitialisation.
    ''' </summary>
    Public Sub New(ByVal parent As TrackAutoTagger, ByVal mode As AutoTagMode)
        Me.autoTagger = parent
        Me.mode = mode

        Me.SuspendLayout()
        InitializeComponent()

        ' initialise file list
        Me.fileCheckColumn.Text = ""
        ' Width, minimum and maximum are all 21, so the check column cannot be resized by the user
        ' or by column fitting.
        Me.fileCheckColumn.Width = 21
        Me.fileCheckColumn.MaximumWidth = 21
        Me.fileCheckColumn.MinimumWidth = 21
        Me.fileNameColumn.Tag = "fileNameColumn"
        Me.fileNameColumn.Text = "name"
        Me.fileNameColumn.Width = 335
        Me.fileStatusColumn.Tag = "fileStatusColumn"
        Me.fileStatusColumn.Text = "status"
        Me.fileStatusColumn.Width = 135
        Me.fileList.Columns = New Controls.ListView.ColumnHeader() {fileCheckColumn, fileNameColumn, fileStatusColumn}

        ' Only controls that exist at this point are translated here. The controls Load adds later
        ' take their texts from direct GetTranslation calls instead.
        Localisation.SetTranslatedValues("tTag", Me.Controls)
        Me.ScaleToFont()

        Me.ResumeLayout()

        ' apply saved settings
        Me.autoTagSettings.IdentifyTrack = True
        Me.autoTagSettings.RetrieveTags = True
        Me.autoTagSettings.RetrieveArtwork = True
        Me.autoTagSettings.RetrieveLyrics = True

        ' handlers
        AddHandler Me.fileList.ItemCheck, AddressOf Me.fileList_ItemCheck
        AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
        AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
    End Sub

    ''' <summary>
    ''' Stops a running task through AbortWithDialog and forgets it. When the panel was marked
    ''' active, it clears that flag and reports the taskbar activity as not completed. With no task
    ''' running and the panel inactive it changes nothing.
    ''' </summary>
    Private Sub Abort()
        If Me.task IsNot Nothing Then
            Me.task.AbortWithDialog()
            Me.task = Nothing
        End If
        If Me.IsActive Then
            Me.IsActive = False
            TaskBar.SetActivityCompleted(False, False)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the four defaults set by the constructor. Call it before a run starts;
    ''' ExecuteAutoTag reads these flags per file.
    ''' </summary>
    Public Overloads Sub Initialise(identifyTrack As Boolean, retrieveTags As Boolean, retrieveArtwork As Boolean, retrieveLyrics As Boolean)
        Me.autoTagSettings.IdentifyTrack = identifyTrack
        Me.autoTagSettings.RetrieveTags = retrieveTags
        Me.autoTagSettings.RetrieveArtwork = retrieveArtwork
        Me.autoTagSettings.RetrieveLyrics = retrieveLyrics
    End Sub

    ''' <summary>
    ''' Call after Load: it makes Enter press the action button and Escape the close button, then
    ''' handles two cases that need the loaded files.
    ''' </summary>
    Public Sub CompleteInitialisation()
        Me.autoTagger.CancelButton = Me.closeButton
        Me.autoTagger.AcceptButton = Me.actionButton

        ' A single-file UpdateTags panel starts working at once. No click on the action button
        ' occurs, so the settings copy in actionButton_Click is skipped and the run uses the
        ' settings as saved. Because of the wait cursor, only the close button still shows a
        ' normal cursor, and it now cancels the run.
        If Me.isSingleFileInteractive AndAlso Me.mode = AutoTagMode.UpdateTags Then
            Me.Cursor = Cursors.WaitCursor
            Me.closeButton.Cursor = Cursors.Default
            Me.closeButton.Text = Localisation.CancelValue ' allow aborting
            ' ExecuteAutoTag runs on the task thread; ExecuteAutoTagCompleted is the callback that
            ' runs when the thread ends, whether normally or after an abort.
            Me.task = TaskManager.CreateTaskThread(Me.autoTagger, AddressOf ExecuteAutoTagCompleted)
            Me.task.Enqueue(AddressOf ExecuteAutoTag, Nothing)
        ElseIf Me.mode = AutoTagMode.MissingPictures AndAlso
         (Settings.TaggingSettings.Artwork.AlbumPictureLocations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then
            ' if only one album then can save artwork to folder.jpg - verify this
            Me.Update()
            ' In MissingPictures mode with folder-thumbnail storage, one image per folder is
            ' shared by every album in that folder. So a folder that holds two different album
            ' names has to stop the run.
            Dim warning As Boolean = False
            ' Maps each folder to the first album name seen there. Folder paths compare without
            ' regard to case.
            Dim albumLocations As New Dictionary(Of FolderLocation, String)(FolderLocationComparer.OrdinalIgnoreCase)
            ' Example: two selected files in the same folder tagged "One" and "Two" set the
            ' warning. Tags "Live" and "live" do not, because album names also compare without
            ' regard to case.
            For index As Integer = Me.SourceFiles.Count - 1 To 0 Step -1
                Dim file As MediaFile = Me.SourceFiles(index)
                Dim album As String = Nothing
                If Not albumLocations.TryGetValue(file.Url.FolderPath, album) Then
                    albumLocations.Add(file.Url.FolderPath, file(TagCode.Album))
                ElseIf String.Compare(file(TagCode.Album), album, StringComparison.OrdinalIgnoreCase) <> 0 Then
                    warning = True
                    Exit For
                End If
            Next

            ' check library if not obvious from selection
            If Not warning Then
                ' The selection may hold only one album of a shared folder, so the whole library
                ' is scanned for a file in any selected folder whose album differs from the one
                ' recorded.
                For Each file As MediaFile In Library.GetFiles(False)
                    Dim album As String = Nothing
                    If albumLocations.TryGetValue(file.Url.FolderPath, album) AndAlso
                     String.Compare(file(TagCode.Album), album, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        warning = True
                        Exit For
                    End If
                Next
            End If

            If warning Then
                MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("tTag.msg.Yhmaitsf-w",
                                                                               "You have multiple albums in the same folder - when using folder.jpg for storing " +
                                                                               "artwork, each album needs to be in its own folder. Alternatively see View/ " +
                                                                               "Preferences/ Tagging to change the artwork storage method."))
                ' The warning ends the panel with Cancel before any task is queued.
                Me.OnPanelClosing(DialogResult.Cancel)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Single-file entry point. In UpdateTags mode it skips the shared Load entirely, so no message
    ''' text, grid rows or option controls are built, and the lone file is pre-checked. Other modes
    ''' go through the shared Load with the single-file flag set.
    ''' </summary>
    Public Sub Load(ByVal file As MediaFile)
        If Me.mode = AutoTagMode.UpdateTags Then
            Me.SourceFiles = New List(Of MediaFile)(New MediaFile() {file})
            Me.filesChecked = {True}
        Else
            If Me.mode = AutoTagMode.InferTagsSingle Then Me.mode = AutoTagMode.InferTags
            Me.Load(New List(Of MediaFile)(New MediaFile() {file}), True)
        End If
        Me.isSingleFileInteractive = True
        ' Hiding the auto-minimise box goes with single-file use: actionButton_Click only applies
        ' auto-minimise in batch runs.
        Me.autoMinimise.Visible = False
    End Sub

    ''' <summary>
    ''' Batch entry point. Single-file handling is off, so the grid, per-row statuses and option
    ''' controls are all used.
    ''' </summary>
    Public Sub Load(ByVal files As List(Of MediaFile))
        Me.Load(files, False)
    End Sub

    ''' <summary>
    ''' Builds the whole UI for the current mode from saved settings. Every index below, in the
    ''' grid, filesChecked and SourceFiles, refers to the consolidated list, not to the list passed
    ''' in.
    ''' </summary>
    Private Sub Load(ByVal files As List(Of MediaFile), ByVal isSingleFileInteractive As Boolean)
        files = FileHelper.GetConsolidatedFiles(files)
        Me.isSingleFileInteractive = isSingleFileInteractive

        ' initialise UI from saved settings
        Me.autoMinimise.Checked = Settings.GuiSettings.AutoMinimiseDialogWindow

        Me.SourceFiles = New List(Of MediaFile)(files)

        ' initialise UI common to all modes
        Select Case Me.mode
            Case AutoTagMode.UpdateTags
                Me.message.Text = Localisation.GetTranslation("tTag.msg.Tffwhtu", "The following files will have tags updated:")

            Case AutoTagMode.MissingPictures
                Me.message.Text = Localisation.GetTranslation("tTag.msg.Tffwhmau", "The following files will have missing artwork updated:")

            Case AutoTagMode.MissingLyrics
                ' In MissingLyrics mode any saved location other than FolderFile is rewritten to
                ' EmbedInFile in the settings. ExecuteLyricSearch handles exactly those two
                ' locations, and the save step decides from them whether tags are written.
                Dim lyricsLocation As LyricsLocations = Settings.TaggingSettings.Lyrics.SaveToLocation
                If lyricsLocation = LyricsLocations.FolderFile Then
                    Me.message.Text = Localisation.GetTranslation("tTag.msg.Tffwhmlsta",
                                                                  "The following files will have missing lyrics saved to an external file:")
                Else
                    Me.message.Text = Localisation.GetTranslation("tTag.msg.Tffwhmlu", "The following files will have missing lyrics updated:")
                    Settings.TaggingSettings.Lyrics.SaveToLocation = LyricsLocations.EmbedInFile
                End If

            Case AutoTagMode.TagCloudReplacement
                Me.message.Text = Localisation.GetTranslation("tTag.msg.TffwhtoutL",
                                                              "The following files will have tags overwritten using the Last.fm tag cloud:")

            Case AutoTagMode.InferTags
                Me.message.Text = Localisation.GetTranslation("tTag.msg.Tffwhtiftf",
                                                              "The following files will have tags inferred from the filename using the naming template below:")

        End Select

        ' grid
        Me.fileList.Height = Me.fileList.HeaderHeight + 7 * Me.fileList.ItemHeight + 2 ' for left and bottom borders
        ' The first mode control goes 6 px below the grid. Each later row is placed by moving this
        ' point down.
        Dim location As New Point(Me.fileList.Left, Me.fileList.Bottom + 6)

        ' move (two-level) footer controls to accommodate new controls - if more than one view can apply then shift down the same number of pixels
        Select Case Me.mode
            Case AutoTagMode.UpdateTags
                ' Six text rows plus a 45 px block. For example, with a font height of 13 and
                ' scaled pixels equal to their arguments, (13 + 4) * 6 + 45 = 147 px is added to
                ' the dialog, and the three footer controls move down by the same amount.
                Dim extraHeight As Integer = (Display.DefaultFontHeight + Display.DpiScaledPx(4)) * 6 + Display.DpiScaledPx(45)
                Me.autoTagger.Height += extraHeight
                Me.autoMinimise.Top += extraHeight
                Me.actionButton.Top += extraHeight
                Me.closeButton.Top += extraHeight

                ' update label
                Me.updateLabel = New Controls.Label
                Me.updateLabel.Location = location
                Me.updateLabel.Text = Localisation.GetTranslation("tTag.msg.upfi", "update fields:")

                ' update fields
                location.Y += Display.DefaultFontHeight + Display.DpiScaledPx(4)
                ' The field-list box sits one row below its label. It starts 1 px higher so its
                ' text lines up with the label, and it spans the grid's width. Its selector button
                ' opens the same field dialog as clicking the box.
                Me.updateFields = New Controls.TextBoxLabel With {.Bounds = New Rectangle(location.X, location.Y - 1, Me.fileList.Width, MusicBee.Controls.TextBox.DefaultHeight)}
                Me.updateFields.EnableSelectorButton(AddressOf Me.updateFields_Click)
                ' The tooltip and error provider exist only in this mode. errorInfo shows a
                ' non-blinking warning icon beside the identify check box.
                Me.toolTip = New ToolTip
                Me.errorInfo = New ErrorProvider With {.BlinkStyle = ErrorBlinkStyle.NeverBlink}

                ' update blank fields only
                location.Y += Display.DefaultFontHeight + Display.DpiScaledPx(12)
                Me.identifyTracks = New Controls.CheckBox With {.Location = location, .Text = Localisation.GetTranslation("tTag.msg.ittaatutds",
                                                                                                                         "identify the track artist and " +
                                                                                                                         "title using the digital sound signature (30 " +
                                                                                                                         "secs/track)")}
                Me.identifyTracks.Initialise()
                location.Y += Display.DefaultFontHeight + Display.DpiScaledPx(4)
                Me.updateMissingFields = New Controls.CheckBox With {.Location = location, .Text = Localisation.GetTranslation("tTag.msg.ubfo", "update blank fields only")}
                Me.updateMissingFields.Initialise()

                ' release types
                location.Y += Display.DefaultFontHeight + Display.DpiScaledPx(4)
                Me.releaseTypes = New Controls.CheckBox With {.Location = location, .Text = Localisation.GetTranslation("tTag.msg.rerety", "restrict release types:")}
                Me.releaseTypes.Initialise()
                ' The release-type boxes are chained left to right, each 2 px after the right edge
                ' of the one before. They start disabled, and the restrict box's handler enables
                ' them.
                Me.releaseTypeAlbum = New Controls.CheckBox With {.Location = New Point(Me.releaseTypes.Right + Display.DpiScaledPx(2), location.Y),
                    .LabelMargin = Display.DpiScaledPx(2), .Text = Localisation.GetTranslation("tTag.msg.album", "album"), .Enabled = False}
                Me.releaseTypeAlbum.Initialise()
                Me.releaseTypeLive = New Controls.CheckBox With {.Location = New Point(Me.releaseTypeAlbum.Right + Display.DpiScaledPx(2), location.Y),
                    .LabelMargin = Display.DpiScaledPx(2), .Text = Localisation.GetTranslation("tTag.msg.live", "live"), .Enabled = False}
                Me.releaseTypeLive.Initialise()
                Me.releaseTypeRemix = New Controls.CheckBox With {.Location = New Point(Me.releaseTypeLive.Right + Display.DpiScaledPx(2), location.Y),
                    .LabelMargin = Display.DpiScaledPx(2), .Text = Localisation.GetTranslation("tTag.msg.remix", "remix"), .Enabled = False}
                Me.releaseTypeRemix.Initialise()
                Me.releaseTypeCompilation = New Controls.CheckBox With {.Location = New Point(Me.releaseTypeRemix.Right + Display.DpiScaledPx(2), location.Y),
                    .LabelMargin = Display.DpiScaledPx(2), .Text = Localisation.GetTranslation("tTag.msg.compilation", "compilation"), .Enabled = False}
                Me.releaseTypeCompilation.Initialise()

                ' retrieve multiple genres
                location.Y += Display.DefaultFontHeight + Display.DpiScaledPx(4)
                Me.multiGenre = New Controls.CheckBox With {.Location = location, .TabStop = False,
                    .Text = Localisation.GetTranslation("tTag.msg.rmgfettamo", "retrieve multiple genres for each track to a maximum of: ")}
                Me.multiGenre.Initialise()
                Me.multiGenreCountBox = New Controls.TextBox
                Me.multiGenreCountBox.Bounds = New Rectangle(Me.multiGenre.Right, Me.multiGenre.Top, Display.GetFontScaledWidth(23), MusicBee.Controls.TextBox.DefaultHeight - 3)
                Me.multiGenreCountBox.EditMask = MusicBee.Controls.StandardEditMask.Integer
                Me.multiGenreCountBox.Padding = New Padding(Display.DpiScaledPx(3), 0, Display.DpiScaledPx(1), 0)
                Me.multiGenreCountBox.MaxLength = 2
                ' A saved count of 0 or 1 means single-genre mode, so the box suggests 3 instead.
                ' The box stays read-only until multiGenre is ticked, through
                ' multiGenre_CheckedChanged.
                If Settings.TaggingSettings.AutoTag.MultiGenreCount <= 1 Then
                    Me.multiGenreCountBox.Text = "3"
                Else
                    Me.multiGenreCountBox.Text = Settings.TaggingSettings.AutoTag.MultiGenreCount.ToString
                End If
                Me.multiGenreCountBox.ReadOnly = True
                Me.multiGenreCountBox.Initialise()
                Me.multiGenreText = New Controls.Label
                Me.multiGenreText.Location = New Point(Me.multiGenreCountBox.Right, Me.multiGenre.Top)
                Me.multiGenreText.Text = Localisation.GetTranslation("tTag.msg.  genres", "  genres")
                Me.multiGenreText.Initialise()

                ' seperator line (moved further down)
                Dim seperatorLine As New Controls.Line With {.Bounds = New Rectangle(10, Me.Height - Display.DefaultFontHeight - 16 - Display.DpiScaledPx(14), Me.Width - 20, 1)}
                seperatorLine.Initialise()

                Me.Controls.AddRange(New Control() {Me.identifyTracks, Me.updateLabel, Me.updateFields, Me.updateMissingFields, Me.releaseTypes, Me.releaseTypeAlbum,
                 Me.releaseTypeLive, Me.releaseTypeRemix, Me.releaseTypeCompilation, Me.multiGenre, Me.multiGenreCountBox, Me.multiGenreText, seperatorLine})

                ' The handlers are attached before the saved defaults are applied. Setting
                ' releaseTypes.Checked below then runs releaseTypes_CheckedChanged, which enables
                ' the type boxes to match. Likewise, SetUpdateFieldValues ticking multiGenre
                ' unlocks the count box.
                AddHandler Me.identifyTracks.Click, AddressOf Me.identifyTracks_Click
                AddHandler Me.updateFields.Click, AddressOf Me.updateFields_Click
                AddHandler Me.releaseTypes.CheckedChanged, AddressOf Me.releaseTypes_CheckedChanged
                AddHandler Me.multiGenre.CheckedChanged, AddressOf Me.multiGenre_CheckedChanged

                ' default values
                Me.releaseTypes.Checked = Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeRestrict
                Me.releaseTypeAlbum.Checked = Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeAlbum
                Me.releaseTypeLive.Checked = Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeLive
                Me.releaseTypeRemix.Checked = Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeRemix
                Me.releaseTypeCompilation.Checked = Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeCompilation
                Me.SetUpdateFieldValues()
                Me.updateMissingFields.Checked = Settings.DialogWindowConfiguration.AutoTag.MissingFieldsOnly
                Me.identifyTracks.Checked = Settings.TaggingSettings.AutoTag.IdentifyTrack
                ' A saved setting with identification on shows the warning icon from the start,
                ' without the one-time dialog.
                If Me.identifyTracks.Checked Then Me.errorInfo.SetError(Me.identifyTracks, Me.trackIdentifyWarning)
                Me.errorInfo.SetIconAlignment(Me.identifyTracks, ErrorIconAlignment.MiddleRight)

            Case AutoTagMode.MissingLyrics
                ' google search - remove the last file line, but only used when one file
                Me.fileList.Height -= Me.fileList.ItemHeight
                If files.Count = 1 Then
                    Me.fileList.Height -= Me.fileList.ItemHeight
                    location.Y -= Me.fileList.ItemHeight
                    Me.googleSearch = New Controls.CheckBox With {.Location = location, .TabStop = False,
                        .Text = Localisation.GetTranslation("tTag.msg.gsltcbf", "google search lyrics that cannot be found"),
                        .Checked = Settings.DialogWindowConfiguration.AutoTag.AllowManualLyricsSearch}
                    Me.googleSearch.Initialise()
                    Dim seperatorLine As New Controls.Line
                    seperatorLine.Initialise()
                    Me.Controls.AddRange(New Control() {seperatorLine, Me.googleSearch})

                    ' move (two-level) footer controls to accommodate new controls
                    Dim extraHeight As Integer = Display.DpiScaledPx(26)
                    Me.autoTagger.Height += extraHeight
                    Me.autoMinimise.Top += extraHeight
                    Me.actionButton.Top += extraHeight
                    Me.closeButton.Top += extraHeight

                    ' seperator line (moved further down)
                    seperatorLine.Bounds = New Rectangle(10, Me.Height - Display.DefaultFontHeight - 16 - Display.DpiScaledPx(14), Me.Width - 20, 1)
                End If

            Case AutoTagMode.MissingPictures
                ' artwork minimum size
                Me.fileList.Height -= Me.fileList.ItemHeight
                location.Y -= Me.fileList.ItemHeight
                Me.artworkMinSizeCheck = New Controls.CheckBox With {.Location = location, .TabStop = False,
                    .Text = Localisation.GetTranslation("tTag.msg.amisf", "apply minimum image size filter:")}
                Me.artworkMinSizeCheck.Initialise()
                Me.artworkMinSize = New Controls.TextBox With {.EditMask = MusicBee.Controls.StandardEditMask.Integer, .Enabled = False}
                Me.artworkMinSize.Bounds = New Rectangle(Me.artworkMinSizeCheck.Right + 1, Me.artworkMinSizeCheck.Top - Display.DpiScaledPx(2), Display.GetFontScaledWidth(30),
                                                         MusicBee.Controls.TextBox.DefaultHeight)
                Me.artworkMinSize.MaxLength = 4
                Me.artworkMinSize.TabStop = False
                Me.artworkMinSize.Initialise()
                Dim pxLabel As New Controls.Label
                pxLabel.Location = New Point(Me.artworkMinSize.Right, Me.artworkMinSizeCheck.Top)
                pxLabel.Text = "  " + Localisation.GetTranslation("Sys.ctl.2682CE6A", "px")
                pxLabel.Initialise()

                ' seperator line
                Dim seperatorLine As New Controls.Line
                seperatorLine.Initialise()

                Me.Controls.AddRange(New Control() {seperatorLine, pxLabel, Me.artworkMinSize, Me.artworkMinSizeCheck})

                ' move (two-level) footer controls to accommodate new controls
                Dim extraHeight As Integer = Display.DpiScaledPx(36)
                Me.autoTagger.Height += extraHeight
                Me.autoMinimise.Top += extraHeight
                Me.actionButton.Top += extraHeight
                Me.closeButton.Top += extraHeight

                ' seperator line (moved further down)
                seperatorLine.Bounds = New Rectangle(10, Me.Height - Display.DefaultFontHeight - 16 - Display.DpiScaledPx(14), Me.Width - 20, 1)

                ' handlers
                AddHandler Me.artworkMinSizeCheck.CheckedChanged, AddressOf Me.artworkMinSizeCheck_CheckedChanged

                ' initialise UI from saved settings
                Me.artworkMinSizeCheck.Checked = Settings.TaggingSettings.Artwork.MinPictureSize > 0
                If Not Me.artworkMinSizeCheck.Checked Then
                    Me.artworkMinSize.Text = ""
                Else
                    Me.artworkMinSize.Text = Settings.TaggingSettings.Artwork.MinPictureSize.ToString()
                End If

            Case AutoTagMode.TagCloudReplacement
                ' The capacities are only starting sizes; these builders grow as needed while the
                ' tag cloud is joined.
                Me.tagCloudKeywords = New StringBuilder(8192)
                Me.tagCloudOccasions = New StringBuilder(2148)
                Me.tagCloudMoods = New StringBuilder(2148)
                Me.tagCloudGroupings = New StringBuilder(2148)
                Me.tagCloudCustom1 = New StringBuilder(2148)
                Me.tagCloudCustom2 = New StringBuilder(2148)
                Me.keywordsButton = New Controls.Button
                Me.genresButton = New Controls.Button
                Me.occasionsButton = New Controls.Button
                Me.moodsButton = New Controls.Button
                Me.groupingsButton = New Controls.Button
                Me.custom1Button = New Controls.Button
                Me.custom2Button = New Controls.Button
                Me.updateKeywords = New Controls.CheckBox
                Me.updateGenre = New Controls.CheckBox
                Me.updateOccasion = New Controls.CheckBox
                Me.updateMood = New Controls.CheckBox
                Me.updateGrouping = New Controls.CheckBox
                Me.updateCustom1 = New Controls.CheckBox
                Me.updateCustom2 = New Controls.CheckBox
                Me.custom1Mapping = New Controls.ComboBox
                Me.custom2Mapping = New Controls.ComboBox
                Me.custom1Label = New Controls.Label
                Me.custom2Label = New Controls.Label

                ' Buttons start at buttonX = 0 as a placeholder. Once every check box and label
                ' has its text, all seven buttons are moved to one column to the right of the
                ' widest of them.
                Dim x As Integer = Me.autoMinimise.Left, buttonX As Integer = 0, y As Integer = Me.fileList.Bottom + Display.DpiScaledPx(10)
                Me.updateKeywords.Location = New Point(x, y)
                Me.updateKeywords.Text = Localisation.GetTranslation("tTag.msg.oKtwtetc", "overwrite Keywords tag with the entire tag cloud")
                Me.updateKeywords.Checked = Settings.DialogWindowConfiguration.AutoTag.ApplyKeywordsFilter
                Me.keywordsButton.Font = Fonts.Small
                Me.keywordsButton.Bounds = New Rectangle(buttonX, y - 1, Display.DpiScaledPx(100), MusicBee.Controls.Button.DefaultHeight - Display.DpiScaledPx(4))
                Me.keywordsButton.Text = Localisation.GetTranslation("tTag.msg.exceptions", "exceptions...")
                y += MusicBee.Controls.Button.DefaultHeight - 2
                Me.updateGenre.Location = New Point(x, y)
                Me.updateGenre.Text = Localisation.GetTranslation("tTag.msg.oGtwttccao", "overwrite Genre tag where the tag cloud contains any of")
                Me.updateGenre.Checked = Settings.DialogWindowConfiguration.AutoTag.ApplyGenreFilter
                Me.genresButton.Font = Fonts.Small
                Me.genresButton.Bounds = New Rectangle(buttonX, y - 1, Display.DpiScaledPx(100), MusicBee.Controls.Button.DefaultHeight - Display.DpiScaledPx(4))
                Me.genresButton.Text = Localisation.GetTranslation("tTag.msg.genres...", "genres...")
                y += MusicBee.Controls.Button.DefaultHeight - Display.DpiScaledPx(2)
                Me.updateOccasion.Location = New Point(x, y)
                Me.updateOccasion.Text = Localisation.GetTranslation("tTag.msg.oOtwttccao", "overwrite Occasion tag where the tag cloud contains any of")
                Me.updateOccasion.Checked = Settings.DialogWindowConfiguration.AutoTag.ApplyOccasionFilter
                Me.occasionsButton.Font = Fonts.Small
                Me.occasionsButton.Bounds = New Rectangle(buttonX, y - 1, Display.DpiScaledPx(100), MusicBee.Controls.Button.DefaultHeight - Display.DpiScaledPx(4))
                Me.occasionsButton.Text = Localisation.GetTranslation("tTag.msg.occasions...", "occasions...")
                y += MusicBee.Controls.Button.DefaultHeight - Display.DpiScaledPx(2)
                Me.updateMood.Location = New Point(x, y)
                Me.updateMood.Text = Localisation.GetTranslation("tTag.msg.oMtwttccao", "overwrite Mood tag where the tag cloud contains any of")
                Me.updateMood.Checked = Settings.DialogWindowConfiguration.AutoTag.ApplyMoodFilter
                Me.moodsButton.Font = Fonts.Small
                Me.moodsButton.Bounds = New Rectangle(buttonX, y - 1, Display.DpiScaledPx(100), MusicBee.Controls.Button.DefaultHeight - Display.DpiScaledPx(4))
                Me.moodsButton.Text = Localisation.GetTranslation("tTag.msg.moods...", "moods...")
                y += MusicBee.Controls.Button.DefaultHeight - Display.DpiScaledPx(2)
                Me.updateGrouping.Location = New Point(x, y)
                Me.updateGrouping.Text = Localisation.GetTranslation("tTag.msg.oGtwttccao.2", "overwrite Grouping tag where the tag cloud contains any of")
                Me.updateGrouping.Checked = Settings.DialogWindowConfiguration.AutoTag.ApplyGroupingFilter
                Me.groupingsButton.Font = Fonts.Small
                Me.groupingsButton.Bounds = New Rectangle(buttonX, y - 1, Display.DpiScaledPx(100), MusicBee.Controls.Button.DefaultHeight - Display.DpiScaledPx(4))
                Me.groupingsButton.Text = Localisation.GetTranslation("tTag.msg.groupings...", "groupings...")

                y += MusicBee.Controls.Button.DefaultHeight - Display.DpiScaledPx(2)
                InitialiseCustomMapping(x, y, buttonX, Me.updateCustom1, Me.custom1Mapping, Me.custom1Label, Me.custom1Button, Settings.DialogWindowConfiguration.AutoTag.Custom1FilterTagCode)
                Me.updateCustom1.Checked = Settings.DialogWindowConfiguration.AutoTag.ApplyCustom1Filter
                ' default mapping value if not previously mapped
                If Me.custom1Mapping.SelectedIndex = -1 Then Me.custom1Mapping.SelectedIndex = 0

                y += MusicBee.Controls.Button.DefaultHeight - Display.DpiScaledPx(2)
                InitialiseCustomMapping(x, y, buttonX, Me.updateCustom2, Me.custom2Mapping, Me.custom2Label, Me.custom2Button, Settings.DialogWindowConfiguration.AutoTag.Custom2FilterTagCode)
                Me.updateCustom2.Checked = Settings.DialogWindowConfiguration.AutoTag.ApplyCustom2Filter
                ' default mapping value if not previously mapped
                If Me.custom2Mapping.SelectedIndex = -1 Then Me.custom2Mapping.SelectedIndex = 1

                ' The right edge of the widest of the five fixed check boxes. The first custom
                ' row's label may reach further, and if so the button column starts after it
                ' instead.
                Dim rightPos As Integer = MusicBee.Controls.Form.GetWidth(Me.updateKeywords, Me.updateGenre, Me.updateOccasion, Me.updateMood, Me.updateGrouping)

                If (Me.custom1Label.Right > rightPos) Then
                    rightPos = Me.custom1Label.Right
                End If

                x = rightPos + Display.DpiScaledPx(10)
                Me.keywordsButton.Left = x
                Me.genresButton.Left = x
                Me.occasionsButton.Left = x
                Me.moodsButton.Left = x
                Me.groupingsButton.Left = x
                Me.custom1Button.Left = x
                Me.custom2Button.Left = x

                Me.updateKeywords.Initialise()
                Me.updateGenre.Initialise()
                Me.updateOccasion.Initialise()
                Me.updateMood.Initialise()
                Me.updateGrouping.Initialise()
                Me.updateCustom1.Initialise()
                Me.updateCustom2.Initialise()
                Me.custom1Mapping.Initialise()
                Me.custom2Mapping.Initialise()
                Me.custom1Label.Initialise()
                Me.custom2Label.Initialise()

                Me.seperatorLine = New Controls.Line
                Me.seperatorLine.Initialise()

                Me.Controls.AddRange(New Control() {Me.seperatorLine, Me.custom2Button, Me.custom2Label, Me.custom2Mapping, Me.updateCustom2, Me.custom1Button,
                 Me.custom1Label, Me.custom1Mapping, Me.updateCustom1, Me.genresButton, Me.updateGenre, Me.groupingsButton,
                 Me.updateGrouping, Me.occasionsButton, Me.updateOccasion, Me.moodsButton, Me.updateMood, Me.updateKeywords,
                 Me.keywordsButton})

                Me.keywordsButton.Initialise()
                Me.genresButton.Initialise()
                Me.occasionsButton.Initialise()
                Me.moodsButton.Initialise()
                Me.groupingsButton.Initialise()
                Me.custom1Button.Initialise()
                Me.custom2Button.Initialise()

                ' move (two-level) footer controls to accommodate new controls
                Dim extraHeight As Integer = MusicBee.Controls.Button.DefaultHeight * 7 + Display.DpiScaledPx(40)
                Me.autoTagger.Height += extraHeight
                Me.autoMinimise.Top += extraHeight
                Me.actionButton.Top += extraHeight
                Me.closeButton.Top += extraHeight

                ' seperator line (moved further down)
                Me.seperatorLine.Bounds = New Rectangle(10, Me.Height - Display.DefaultFontHeight - 16 - Display.DpiScaledPx(14), Me.Width - 20, 1)

                ' handlers
                AddHandler Me.keywordsButton.Click, AddressOf Me.keywordsButton_Click
                AddHandler Me.genresButton.Click, AddressOf Me.genresButton_Click
                AddHandler Me.occasionsButton.Click, AddressOf Me.occasionsButton_Click
                AddHandler Me.moodsButton.Click, AddressOf Me.moodsButton_Click
                AddHandler Me.groupingsButton.Click, AddressOf Me.groupingsButton_Click
                AddHandler Me.custom1Button.Click, AddressOf Me.custom1Button_Click
                AddHandler Me.custom2Button.Click, AddressOf Me.custom2Button_Click

            Case AutoTagMode.InferTags
                Me.inferNamingLabel = New Controls.Label
                Me.inferNamingLabel.Text = Localisation.GetTranslation("tTag.msg.fite", "filename template:")
                ' The template text comes from the saved settings. actionButton_Click parses
                ' whatever is in the box back into the settings before a preview or a run.
                Me.inferNaming = New Controls.TemplateBuilderTextBox With {.Text = Settings.TaggingSettings.AutoTag.TagsFromFilenameTemplate.ToString}
                Me.inferNaming.Initialise(MusicBee.Controls.NamingTemplateFlags.StandardTags)
                Me.seperatorLine = New Controls.Line()
                Me.seperatorLine.Initialise()
                Me.Controls.AddRange(New Control() {Me.seperatorLine, Me.inferNaming, Me.inferNamingLabel})
                ' A batch infer run starts in preview: the action button says Preview and the
                ' status column says Changes. A single-file panel keeps the button's existing
                ' text, so one click applies the template directly.
                If Not isSingleFileInteractive Then
                    Me.actionButton.Text = Localisation.GetTranslation("tTag.btn.Preview", "Preview")
                    Me.fileList.Columns(2).Text = Localisation.GetTranslation("tTag.msg.Changes", "Changes")
                End If

                ' Infer mode has no fixed layout. OnLayoutSizeChanged sizes the grid and places
                ' the template row and footer, and it runs again whenever the panel is resized.
                Me.OnLayoutSizeChanged()

        End Select

        Me.fileList.Visible = True

        ' populate grid and set rules
        Dim rowData(files.Count - 1) As Controls.ListViewItemData
        Me.filesChecked = New Boolean(files.Count - 1) {}
        For index As Integer = files.Count - 1 To 0 Step -1
            Dim file As MediaFile = files(index)
            Dim statusText As String = ""

            ' A row starts unchecked if its file is missing, is a web url, cannot be written,
            ' already has lyrics or has lyrics search disabled (lyrics mode), is a virtual file
            ' (except in artwork mode), or already has artwork (artwork mode). That last case has
            ' no matching branch below, so its status stays blank.
            If file.IsMissing OrElse file.Url.Scheme = UrlScheme.Web OrElse Not file.Storage.IsWriteable OrElse
             (Me.mode = AutoTagMode.MissingLyrics AndAlso (file.HasAnyLyrics OrElse file.IsLyricsSearchDisabled)) OrElse (file.IsVirtualFile AndAlso Me.mode <> AutoTagMode.MissingPictures) OrElse
             (Me.mode = AutoTagMode.MissingPictures AndAlso file.Artwork.Count > 0) Then
                If file.IsMissing Then
                    statusText = Localisation.GetTranslation("tTag.msg.nolo", "not located")
                ElseIf file.Url.Scheme = UrlScheme.Web Then
                    statusText = Localisation.GetTranslation("tTag.msg.noonco", "not on computer")
                ElseIf Not file.Storage.IsWriteable Then
                    statusText = Localisation.GetTranslation("tTag.msg.nowr", "not writeable")
                ElseIf Me.mode = AutoTagMode.MissingLyrics AndAlso (file.HasAnyLyrics OrElse file.IsLyricsSearchDisabled) Then
                    statusText = Localisation.GetTranslation("tTag.msg.alhaly", "already has lyrics")
                ElseIf file.IsVirtualFile AndAlso Me.mode <> AutoTagMode.MissingPictures Then
                    statusText = Localisation.GetTranslation("tTag.msg.fiaea", "file is an entire album")
                End If
            Else
                Me.filesChecked(index) = True
            End If
            ' The check cell has no text. The name shows a url-derived string in infer mode, since
            ' tags are about to be built from it, and the artist-and-title value otherwise. The
            ' row's check state comes from filesChecked.
            rowData(index) = New Controls.ListViewItemData(New String() {Nothing, If(Me.mode = AutoTagMode.InferTags, file.Url(-2).ToString, file(TagCode.ArtistAndTitle)), statusText}, Nothing, Me.filesChecked(index))
        Next

        ' update grid
        Me.fileList.Clear()
        Me.fileList.AddItems(rowData)
        Me.actionButton.Visible = True
    End Sub

    ''' <summary>
    ''' An empty saved field list is seeded with twelve default tags, and the seed is written into
    ''' the settings themselves. Exactly fourteen entries read as all fields. Twelve entries without
    ''' Artwork and HasLyrics read as all except those two. Any other list is shown by name.
    ''' </summary>
    Private Sub SetUpdateFieldValues()
        If Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Count = 0 Then Settings.DialogWindowConfiguration.AutoTag.UpdateFields.AddRange(New TagCode() {TagCode.Artist,
            TagCode.Title, TagCode.Album, TagCode.Year, TagCode.Genre, TagCode.AlbumArtist, TagCode.Publisher, TagCode.Composer, TagCode.TrackNo, TagCode.TrackCount, TagCode.DiscNo, TagCode.DiscCount})
        If Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Count = 14 Then
            Me.updateFields.Text = Localisation.GetTranslation("tTag.msg.Alsufi", "All supported fields")
            Me.updateFields.ToolTipText = ""
        ElseIf Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Count = 12 AndAlso Not Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Contains(TagCode.Artwork) AndAlso
         Not Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Contains(TagCode.HasLyrics) Then
            Me.updateFields.Text = Localisation.GetTranslation("tTag.msg.AsfeAaL", "All supported fields except Artwork and Lyrics")
            Me.updateFields.ToolTipText = ""
        Else
            ' Example: a list of Artist, HasLyrics and Genre builds ", <Artist title>, Lyrics,
            ' <Genre title>". Substring(2) drops the leading ", ", and the tooltip repeats the
            ' text so a long list can still be read.
            Dim fieldNames As String = ""
            For Each updateField As TagCode In Settings.DialogWindowConfiguration.AutoTag.UpdateFields
                If updateField = TagCode.HasLyrics Then
                    fieldNames += ", Lyrics"
                Else
                    fieldNames += ", " + Fields.GetDisplayTitle(updateField)
                End If
            Next
            If fieldNames.Length = 0 Then
                Me.updateFields.Text = ""
            Else
                Me.updateFields.Text = fieldNames.Substring(2)
            End If
            Me.updateFields.ToolTipText = Me.updateFields.Text
        End If

        ' multigenre
        If Not Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Contains(TagCode.Genre) Then
            Me.multiGenre.Enabled = False
            Me.multiGenre.Checked = False
        Else
            Me.multiGenre.Enabled = True
            Me.multiGenre.Checked = Settings.TaggingSettings.AutoTag.MultiGenreCount > 1
        End If
    End Sub

    ''' <summary>
    ''' Lays out one custom-field row: the check box at (x, y), a drop-down list of the sixteen
    ''' custom fields overlapping its right edge by 3 px, the trailing label, and a button at
    ''' buttonX that Load moves later. Items are added Custom1 to Custom16, and the selection is
    ''' converted here with CustomTags.GetTagIndex and on Proceed with GetTagCode, so that item
    ''' order and those conversions have to agree.
    ''' </summary>
    Private Sub InitialiseCustomMapping(ByVal x As Integer, ByVal y As Integer, ByVal buttonX As Integer, ByVal updateCustomField As Controls.CheckBox, ByVal customMapping As Controls.ComboBox,
     ByVal customLabel As Controls.Label, ByVal customButton As Controls.Button, ByVal field As TagCode)
        updateCustomField.Location = New Point(x, y)
        updateCustomField.Text = Localisation.GetTranslation("tTag.msg.overwrite", "overwrite")
        customMapping.Bounds = New Rectangle(updateCustomField.Right - 3, y - 2, Display.GetFontScaledWidth(120), MusicBee.Controls.ComboBox.DefaultHeight)
        customMapping.DropDownStyle = ComboBoxStyle.DropDownList
        customMapping.BeginUpdate()
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom1))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom2))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom3))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom4))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom5))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom6))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom7))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom8))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom9))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom10))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom11))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom12))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom13))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom14))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom15))
        customMapping.AddItem(Fields.GetDisplayTitle(TagCode.Custom16))
        ' A field of None means no saved mapping. The index then stays -1 and the caller picks a
        ' default.
        If field <> TagCode.None Then customMapping.SelectedIndex = Media.File.Tagging.CustomTags.GetTagIndex(field)
        customMapping.EndUpdate()
        customLabel.Location = New Point(customMapping.Right, y)
        customLabel.Text = Localisation.GetTranslation("tTag.msg.wttccao", " where the tag cloud contains any of")
        customButton.Font = Fonts.Small
        customButton.Bounds = New Rectangle(buttonX, y - 1, Display.GetFontScaledWidth(90), MusicBee.Controls.Button.DefaultHeight - 4)
        customButton.Text = Localisation.GetTranslation("tTag.msg.matches...", "matches...")
    End Sub

    ''' <summary>
    ''' Does something only in infer mode, and only once Load has created the template box; earlier
    ''' calls return with no change. The grid fills the width less 25 px and leaves 90 px below for
    ''' the template row and footer. The close button is right-aligned to the grid, using the action
    ''' button's width, and the action button sits 10 px to its left.
    ''' </summary>
    Protected Overrides Sub OnLayoutSizeChanged()
        If Me.mode = AutoTagMode.InferTags AndAlso Me.inferNaming IsNot Nothing Then
            Me.message.Width = Me.Width - Display.DpiScaledPx(25)
            Me.fileList.Size = New Size(Me.Width - Display.DpiScaledPx(25), Me.Height - Me.fileList.Top - Display.DpiScaledPx(90))
            Me.fileList.FitColumns()
            Dim location As New Point(Me.fileList.Left, Me.fileList.Bottom + Display.DpiScaledPx(7))
            Me.inferNamingLabel.Location = location
            Me.inferNaming.Bounds = New Rectangle(Me.inferNamingLabel.Right, location.Y - Display.DpiScaledPx(2), Me.fileList.Right - Me.inferNamingLabel.Right,
                                                  MusicBee.Controls.TextBox.DefaultHeight)
            Me.seperatorLine.Bounds = New Rectangle(Display.DpiScaledPx(9), Me.Height - Display.DefaultFontHeight - 16 - Display.DpiScaledPx(14), Me.Width - Display.DpiScaledPx(18), 1)
            Me.autoMinimise.Top = Me.seperatorLine.Bottom + Display.DpiScaledPx(15)
            Me.closeButton.Location = New Point(Me.fileList.Right - Me.actionButton.Width, Me.seperatorLine.Bottom + Display.DpiScaledPx(13))
            Me.actionButton.Location = New Point(Me.closeButton.Left - Me.actionButton.Width - Display.DpiScaledPx(10), Me.seperatorLine.Bottom + Display.DpiScaledPx(13))
        End If
    End Sub

    ''' <summary>
    ''' A Static local in an instance method is kept per panel, so the warning dialog appears once
    ''' per panel. The error icon follows the check box on every click.
    ''' </summary>
    Private Sub identifyTracks_Click(ByVal sender As Object, ByVal e As EventArgs)
        Static warningShown As Boolean
        If Me.identifyTracks.Checked AndAlso Not warningShown Then
            warningShown = True
            MusicBee.Controls.ConfirmationDialog.ShowInformation(Me.trackIdentifyWarning)
        End If
        Me.errorInfo.SetError(Me.identifyTracks, If(Not Me.identifyTracks.Checked, "", Me.trackIdentifyWarning))
    End Sub

    ''' <summary>
    ''' In lyrics mode, a row whose status gives any reason other than "already has lyrics" is
    ''' forced back to unchecked, so files that cannot be written stay excluded while files with
    ''' lyrics can be re-ticked. In every other case the new state is copied into filesChecked at
    ''' the row's index.
    ''' </summary>
    Private Sub fileList_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        Dim status As String = Me.fileList(e.Index)(2).Text
        If Me.mode = AutoTagMode.MissingLyrics AndAlso status.Length > 0 AndAlso status <> Localisation.GetTranslation("tTag.msg.alhaly", "already has lyrics") Then
            e.NewValue = CheckState.Unchecked
        Else
            Me.filesChecked(e.Index) = CBool(e.NewValue)
        End If
    End Sub

    ''' <summary>
    ''' The dialog is given the settings list itself, opened near the dialog's top-left corner. The
    ''' box text and the multi-genre state are then rebuilt from that list, whether or not anything
    ''' changed.
    ''' </summary>
    Private Sub updateFields_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using fieldDialog As New AutoTagFieldsDialog(New Point(Me.autoTagger.Left + 10, Me.autoTagger.Top + 30))
            fieldDialog.Load(Settings.DialogWindowConfiguration.AutoTag.UpdateFields, True)
            fieldDialog.ShowDialog(Me)
        End Using
        Me.SetUpdateFieldValues()
    End Sub

    ''' <summary>
    ''' The size box is editable only while the filter is ticked. Proceed also treats an unticked
    ''' filter as a minimum of 0.
    ''' </summary>
    Private Sub artworkMinSizeCheck_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.artworkMinSize.Enabled = Me.artworkMinSizeCheck.Checked
    End Sub

    Private Sub releaseTypes_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim enable As Boolean = Me.releaseTypes.Checked
        Me.releaseTypeAlbum.Enabled = enable
        Me.releaseTypeLive.Enabled = enable
        Me.releaseTypeRemix.Enabled = enable
        Me.releaseTypeCompilation.Enabled = enable
    End Sub

    ''' <summary>
    ''' The count box stays visible either way. Unticking only locks it, and Proceed then stores a
    ''' count of 1.
    ''' </summary>
    Private Sub multiGenre_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me.multiGenre.Checked Then
            Me.multiGenreCountBox.ReadOnly = False
        Else
            Me.multiGenreCountBox.ReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' Each filter button passes a settings property ByRef. Visual Basic copies the possibly
    ''' changed value back into the property when EditFilter returns.
    ''' </summary>
    Private Sub keywordsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        EditFilter(Localisation.GetTranslation("tTag.msg.KeEx", "Keyword Exceptions"), Settings.TaggingSettings.AutoTag.KeywordExceptions)
    End Sub

    Private Sub genresButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        EditFilter(Localisation.GetTranslation("tTag.msg.GeTa", "Genre Tags"), Settings.TaggingSettings.AutoTag.GenreFilter)
    End Sub

    Private Sub occasionsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        EditFilter(Localisation.GetTranslation("tTag.msg.OcTa", "Occasion Tags"), Settings.TaggingSettings.AutoTag.OccasionFilter)
    End Sub

    Private Sub moodsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        EditFilter(Localisation.GetTranslation("tTag.msg.MoTa", "Mood Tags"), Settings.TaggingSettings.AutoTag.MoodFilter)
    End Sub

    Private Sub groupingsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        EditFilter(Localisation.GetTranslation("tTag.msg.GrTa", "Grouping Tags"), Settings.TaggingSettings.AutoTag.GroupingFilter)
    End Sub

    Private Sub custom1Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        EditFilter(String.Format(Localisation.GetTranslation("tTag.msg.0Ta", "{0} Tags"), Me.custom1Mapping.Text), Settings.TaggingSettings.AutoTag.Custom1Filter)
    End Sub

    Private Sub custom2Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        EditFilter(String.Format(Localisation.GetTranslation("tTag.msg.0Ta", "{0} Tags"), Me.custom2Mapping.Text), Settings.TaggingSettings.AutoTag.Custom2Filter)
    End Sub

    ''' <summary>
    ''' Splits the stored ";"-separated filter into items, edits them in a list dialog opened at the
    ''' mouse position, and on OK writes them back. Cancelling leaves the filter as it was. Empty
    ''' entries are dropped when splitting, so leading and trailing separators do no harm.
    ''' </summary>
    Private Sub EditFilter(ByVal header As String, ByRef filter As String)
        Using filterDialog As New ListSelector(Control.MousePosition)
            Dim items() As String
            If String.IsNullOrEmpty(filter) Then
                items = New String() {}
            Else
                items = filter.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            End If

            Dim prompt As String
            ' The keyword filter lists exclusions while every other filter lists matching values,
            ' so the prompt is chosen by comparing the header with the translated keyword header.
            If header = Localisation.GetTranslation("tTag.msg.KeEx", "Keyword Exceptions") Then
                prompt = Localisation.GetTranslation("tTag.msg.ealovtaeak", "enter a list of values that are excluded as keywords from the last.fm tag cloud:")
            Else
                prompt = String.Format(Localisation.GetTranslation("tTag.msg.ealovtaca", "enter a list of values that are classified as '{0}' when matching against the tag cloud from last.fm:"), header.ToLower)
            End If

            filterDialog.Load(header, prompt, False, items, 0, True, 0)
            If filterDialog.ShowDialog(Me) = DialogResult.OK Then
                ' The result always starts with ";" and ends every item with ";". For example, the
                ' items rock and pop give ";rock;pop;", and an empty list gives ";".
                Dim sb As New StringBuilder(";", 8192)
                For Each item As String In filterDialog.Items
                    sb.Append(item)
                    sb.Append(";"c)
                Next
                filter = sb.ToString()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The button's current text decides the action, compared with translated strings. Any text the
    ''' panel sets elsewhere (Preview, Apply Changes) has to come from the same translation keys or
    ''' the click does nothing.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.closeButton.Text = Localisation.CancelValue ' allow aborting
        Me.Cursor = Cursors.WaitCursor
        Me.fileList.Cursor = Cursors.WaitCursor
        Me.closeButton.Cursor = Cursors.Default

        Select Case Me.actionButton.Text
            Case Localisation.GetTranslation("Main.btn.Proceed", "Proceed"), Localisation.GetTranslation("tTag.btn.ApCh", "Apply Changes")
                Me.autoMinimise.Enabled = False
                Me.actionButton.Enabled = False

                ' Only batch runs copy the option controls into the saved settings. Single-file
                ' runs use the settings unchanged, except that infer mode still parses the
                ' template.
                If Not isSingleFileInteractive Then
                    Select Case Me.mode
                        Case AutoTagMode.UpdateTags
                            ' Identification overwrites any tag that already has a value, so the
                            ' blank-only option is unticked before the user is asked to confirm.
                            If Me.identifyTracks.Checked AndAlso Me.updateMissingFields.Checked Then
                                Me.updateMissingFields.Checked = False
                                If MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("tTag.msg.Btiethv",
                                                                                                                      "Because track identification is ticked, any tags that have a value will be overwritten. " +
                                                                                                                      "Track identification is not 100% accurate so some files may be mistagged. Click OK to " +
                                                                                                                      "proceed."),
                                                                 MessageBoxButtons.OKCancel, DialogResult.No) <> System.Windows.Forms.DialogResult.Yes _
                                    Then Exit Sub
                            End If
                            Settings.TaggingSettings.AutoTag.IdentifyTrack = Me.identifyTracks.Checked
                            Me.autoTagSettings.IdentifyTrack = Me.identifyTracks.Checked
                            Settings.DialogWindowConfiguration.AutoTag.MissingFieldsOnly = Me.updateMissingFields.Checked
                            ' Artwork and lyrics retrieval follow whether Artwork and HasLyrics
                            ' are in the chosen field list; there are no separate check boxes for
                            ' them.
                            Me.autoTagSettings.RetrieveArtwork = Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Contains(TagCode.Artwork)
                            Me.autoTagSettings.RetrieveLyrics = Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Contains(TagCode.HasLyrics)

                            Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeRestrict = Me.releaseTypes.Checked
                            Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeAlbum = Me.releaseTypeAlbum.Checked
                            Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeLive = Me.releaseTypeLive.Checked
                            Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeRemix = Me.releaseTypeRemix.Checked
                            Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeCompilation = Me.releaseTypeCompilation.Checked

                            ' TryParse writes straight into the setting through a ByRef property
                            ' copy. A count ends up as 1 when the box is unticked, the text does
                            ' not parse, or the value is 1 or less. For example, "5" stores 5 and
                            ' "0" stores 1.
                            If Not Me.multiGenre.Checked OrElse Not Integer.TryParse(Me.multiGenreCountBox.Text, Settings.TaggingSettings.AutoTag.MultiGenreCount) OrElse
                             Settings.TaggingSettings.AutoTag.MultiGenreCount <= 1 Then Settings.TaggingSettings.AutoTag.MultiGenreCount = 1

                        Case AutoTagMode.MissingLyrics
                            If Me.googleSearch IsNot Nothing Then
                                Settings.DialogWindowConfiguration.AutoTag.AllowManualLyricsSearch = Me.googleSearch.Checked
                            End If

                        Case AutoTagMode.MissingPictures
                            ' An unticked filter, or text that does not parse such as an empty
                            ' box, stores 0, which Load later reads back as no filter.
                            If Not Me.artworkMinSizeCheck.Checked OrElse Not Integer.TryParse(Me.artworkMinSize.Text, Settings.TaggingSettings.Artwork.MinPictureSize) Then
                                Settings.TaggingSettings.Artwork.MinPictureSize = 0
                            End If

                        Case AutoTagMode.TagCloudReplacement
                            Settings.DialogWindowConfiguration.AutoTag.ApplyKeywordsFilter = Me.updateKeywords.Checked
                            Settings.DialogWindowConfiguration.AutoTag.ApplyGenreFilter = Me.updateGenre.Checked
                            Settings.DialogWindowConfiguration.AutoTag.ApplyGroupingFilter = Me.updateGrouping.Checked
                            Settings.DialogWindowConfiguration.AutoTag.ApplyMoodFilter = Me.updateMood.Checked
                            Settings.DialogWindowConfiguration.AutoTag.ApplyOccasionFilter = Me.updateOccasion.Checked
                            Settings.DialogWindowConfiguration.AutoTag.ApplyCustom1Filter = Me.updateCustom1.Checked
                            ' Drop-down positions are stored as tag codes, so AutoTagUsingTagCloud
                            ' can write the mapped custom field directly.
                            Settings.DialogWindowConfiguration.AutoTag.Custom1FilterTagCode = Media.File.Tagging.CustomTags.GetTagCode(Me.custom1Mapping.SelectedIndex)
                            Settings.DialogWindowConfiguration.AutoTag.ApplyCustom2Filter = Me.updateCustom2.Checked
                            Settings.DialogWindowConfiguration.AutoTag.Custom2FilterTagCode = Media.File.Tagging.CustomTags.GetTagCode(Me.custom2Mapping.SelectedIndex)

                        Case AutoTagMode.InferTags
                            ' After a preview the third column showed proposed changes. For the
                            ' real run it goes back to showing results.
                            Me.fileList.Columns(2).Text = Localisation.GetTranslation("tTag.msg.Status", "Status")
                            Settings.TaggingSettings.AutoTag.TagsFromFilenameTemplate.Parse(Me.inferNaming.Text, True)

                    End Select

                    ' With auto-minimise ticked the dialog is hidden and the main window
                    ' activated. The completion shows the dialog again only when the run ends with
                    ' errors or is aborted.
                    Settings.GuiSettings.AutoMinimiseDialogWindow = Me.autoMinimise.Checked
                    Me.autoTagger.MinimizeBox = True
                    If Me.autoMinimise.Checked Then
                        Me.autoTagger.Visible = False
                        MusicBeeApplication.ActiveWindow.Activate()
                    End If
                Else
                    If Me.mode = AutoTagMode.InferTags Then
                        Settings.TaggingSettings.AutoTag.TagsFromFilenameTemplate.Parse(Me.inferNaming.Text, True)
                    End If
                End If
                Me.task = TaskManager.CreateTaskThread(Me.autoTagger, AddressOf ExecuteAutoTagCompleted)
                Me.task.Enqueue(AddressOf ExecuteAutoTag, Nothing)

            ' The template is locked from the preview until Start Over, so the preview shown is
            ' exactly what Apply Changes will do.
            Case Localisation.GetTranslation("tTag.btn.Preview", "Preview")
                Settings.TaggingSettings.AutoTag.TagsFromFilenameTemplate.Parse(Me.inferNaming.Text, True)
                Me.inferNaming.Enabled = False
                Me.inferNaming.Selector.Enabled = False
                Me.task = TaskManager.CreateTaskThread(Me.autoTagger, AddressOf ExecuteInferTagsPreviewCompleted)
                Me.task.Enqueue(AddressOf ExecuteInferTagsPreview, Nothing)

        End Select
    End Sub

    ''' <summary>
    ''' Runs the template on a clone of each checked file and records, per row, only the tags whose
    ''' values would change. Nothing is saved. Unchecked rows get "-".
    ''' </summary>
    Private Sub ExecuteInferTagsPreview(ByVal parameters As Object)
        Dim parms As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)
        Dim taskItem As Integer = parms.Task.LogNewTaskItem("Executing preview")
        Try
            Me.inferTagsStatus = New String(Me.SourceFiles.Count - 1) {}
            For index As Integer = Me.SourceFiles.Count - 1 To 0 Step -1
                If Not Me.filesChecked(index) Then
                    Me.inferTagsStatus(index) = "-"
                    Continue For
                End If
                Me.tagsUpdated.Clear()

                Dim file As MediaFile = Me.SourceFiles(index).Clone
                Me.AutoTagInferTags(file)
                For tagIndex As Integer = 0 To Me.tagsUpdated.Count - 1
                    Dim tag As TagCode = Me.tagsUpdated(tagIndex)
                    Dim value As String = file(tag)
                    ' The ordinal comparison means a change in letter case alone counts as a
                    ' change. Example status: "artist=Foo; title=Bar", using lower-cased display
                    ' titles.
                    If String.Compare(Me.SourceFiles(index)(tag), value, StringComparison.Ordinal) = 0 Then Continue For
                    If Me.inferTagsStatus(index) Is Nothing Then
                        Me.inferTagsStatus(index) = Fields.GetDisplayTitle(tag).ToLower + "=" + value
                    Else
                        Me.inferTagsStatus(index) += "; " + Fields.GetDisplayTitle(tag).ToLower + "=" + value
                    End If
                Next
                If Me.inferTagsStatus(index) Is Nothing Then Me.inferTagsStatus(index) = Localisation.GetTranslation("tTag.msg.noch", "no changes")
            Next
            parms.Task.LogTaskStatus(taskItem, TaskManager.TaskItemStatus.Completed, True)
        Catch ex As ThreadAbortException
            ' ignore
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            Me.task.LogTaskException(taskItem, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after the preview task ends. It copies the stored statuses into the
    ''' grid in one update and turns the buttons into Start Over and Apply Changes.
    ''' </summary>
    Private Sub ExecuteInferTagsPreviewCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        Me.fileList.BeginUpdate()
        For index As Integer = Me.SourceFiles.Count - 1 To 0 Step -1
            Me.fileList(index)(2).Text = Me.inferTagsStatus(index)
        Next
        Me.fileList.EndUpdate()

        Me.Cursor = Cursors.Default
        Me.fileList.Cursor = Cursors.Default
        Me.closeButton.Text = Localisation.GetTranslation("tTag.btn.StOv", "Start Over")
        Me.actionButton.Text = Localisation.GetTranslation("tTag.btn.ApCh", "Apply Changes")
    End Sub

    ''' <summary>
    ''' Processes the checked files in order, on the task thread. For each file it may identify the
    ''' track, gathers data for the mode on a clone, and then saves the clone or, in single-file
    ''' runs, puts it into SourceFiles. Grid updates go through Invoke. A failure on one file is
    ''' reported on its row and the loop moves on.
    ''' </summary>
    Private Sub ExecuteAutoTag(ByVal parameters As Object)
        Dim parms As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)
        Dim taskItem As Integer = parms.Task.LogNewTaskItem("Executing Auto-Tag")

        Try
            TaskBar.SetActivityProgress(0)

            ' init
            Me.FilesUpdatedCount = 0
            Me.filesToTagTotal = 0
            Me.filesToTagCount = 0
            ' The total counts checked files only, so the progress percentage below is relative to
            ' the work selected.
            For Index As Integer = Me.filesChecked.Length - 1 To 0 Step -1
                If Me.filesChecked(Index) Then Me.filesToTagTotal += 1
            Next

            Me.isAnyErrors = False
            ' Every save in this run uses the same batch id from TagUndoManager.
            Dim batchId As Integer = TagUndoManager.GetNextBatchId(Localisation.GetTranslation("Main.menu.AubyTr", "Auto-Tag by Track"))
            For index As Integer = 0 To Me.SourceFiles.Count - 1
                Dim file As MediaFile = Me.SourceFiles(index)
                Dim singleArtwork As Picture = Nothing

                ' Skipped and failed files leave the loop through Continue For before the progress
                ' step at the end of the body, so they do not advance filesToTagCount.
                If Not Me.filesChecked(index) Then
                    Continue For

                ElseIf Me.mode = AutoTagMode.MissingPictures AndAlso file.Artwork.Count > 0 Then
                    Me.filesToTagCount += 1
                    Continue For

                ElseIf Not StorageManager.FileExists(file.Url) Then
                    Me.missingFileCount += 1
                    Me.DisplayError(index, Nothing, String.Format(Localisation.GetTranslation("Vol.msg.Fa-0", "Failed - {0}"), Localisation.GetTranslation("Org.msg.nolo", "not located")))
                    file.Status = MediaFileStatus.NotFound
                    Continue For
                End If

                Dim unidentifiedFile As Boolean = False
                Me.SourceArtwork = Nothing
                ' All changes go to a clone. The original object is untouched unless the clone is
                ' later swapped into SourceFiles or saved.
                file = file.Clone()
                Me.tagsUpdated.Clear()

                ' identify track using signature - if it fails used existing Artist and Title tags
                Dim identifyResult As WebServices.RequestResponse
                Try
                    ' Artwork lookups need an album artist plus either an album or a title. Files
                    ' lacking them are reported and skipped. Others get a dummy response, since
                    ' artwork search does not depend on identification.
                    If Me.mode = AutoTagMode.MissingPictures Then
                        If file(TagCode.AlbumArtist).Length = 0 OrElse (Not file.AlbumHasValue AndAlso Not file.TagHasValue(TagCode.Title)) Then
                            Me.isAnyErrors = True
                            MusicBeeApplication.Invoke(New DisplayMessageDelegate(AddressOf Me.DisplayMessage), index, Localisation.GetTranslation("tTag.msg.AaAoTar", "Artist and Album or Title are required"))
                            Continue For
                        Else
                            ' A dummy response has an empty status, which never matches "OK", so
                            ' the UpdateTags step later treats it as "not identified" and keeps
                            ' the existing artist and title.
                            identifyResult = New WebServices.RequestResponse With {.Status = "", .Source = file}
                        End If
                    ElseIf Me.mode = AutoTagMode.InferTags Then
                        ' tags are inferred from the filename so no identification is needed

                        ' otherwise if artist or title are blank we try to identify from the signature
                    ElseIf Not file.TagHasValue(TagCode.Artist) OrElse Not file.TagHasValue(TagCode.Title) OrElse (Me.mode = AutoTagMode.UpdateTags AndAlso Me.autoTagSettings.IdentifyTrack) Then

                        Me.task.SetStatusMessage(String.Format(Localisation.GetTranslation("tTag.msg.Adssf", "Analysing digital sound signature for '{0}'"), file.Url))
                        If Me.isSingleFileInteractive Then
                            MusicBeeApplication.Invoke(New DisplayMessageDelegate(AddressOf Me.DisplayMessage), index, Localisation.GetTranslation("tTag.msg.Pwatdsott",
                                                                                                                                                   "Please wait, " +
                                                                                                                                                   "analysing the digital signature of this track..."))
                        Else
                            MusicBeeApplication.Invoke(New DisplayMessageDelegate(AddressOf Me.DisplayMessage), index, Localisation.GetTranslation("tTag.msg.Ansi", "Analysing signature..."))
                        End If
                        ' do not give up if the signature fails but the artist and title are already tagged
                        identifyResult = TrackIdentityQuery.IdentifyTrack(file)
                        ' A failed identification only stops the file when artist or title is
                        ' still blank. Otherwise the existing tags are used for the web search.
                        If identifyResult.Status <> "OK" AndAlso (Not file.TagHasValue(TagCode.Artist) OrElse Not file.TagHasValue(TagCode.Title)) Then
                            Me.isAnyErrors = True
                            MusicBeeApplication.Invoke(New DisplayMessageDelegate(AddressOf Me.DisplayMessage), index, Localisation.GetTranslation("tTag.msg.Utittfidss",
                                                                                                                                                   "Unable to identify the track " +
                                                                                                                                                   "from it's digital sound signature"))
                            Continue For
                        End If
                    Else
                        ' no identification needed - use a dummy response
                        identifyResult = New WebServices.RequestResponse With {.Status = "", .Source = file}
                    End If
                Catch ex As ThreadAbortException
                    ' ignore
                Catch ex As Exception
                    ' Any other identification error is logged and shown on the row, or in the
                    ' message label for a single file, and the file is skipped.
                    ErrorHandler.LogError(ex)
                    Me.isAnyErrors = True

                    If Me.isSingleFileInteractive Then
                        MusicBeeApplication.Invoke(New DisplayErrorMessageDelegate(AddressOf Me.DisplayErrorMessage), index, String.Format(Localisation.GetTranslation("tTag.msg.Utidssbotf",
                                                                                                                                                           "Unable to identify " +
                                                                                                                                                           "digital sound " +
                                                                                                                                                           "signature because of " +
                                                                                                                                                           "the following error:{0}"),
                                                   Environment.NewLine + ex.Message))
                    Else
                        MusicBeeApplication.Invoke(New DisplayErrorMessageDelegate(AddressOf Me.DisplayErrorMessage), index, String.Format(Localisation.GetTranslation("tTag.msg.FUtitwe",
                                                                                                                                                                     "Failed: Unable " +
                                                                                                                                                                     "to identify " +
                                                                                                                                                                     "track with " +
                                                                                                                                                                     "error '{0}'"), ex.Message))
                    End If

                    Continue For
                End Try

                ' now search for additional tag data using the identified artist and track name (until found) - unless inferring tags from filename
                If Me.mode <> AutoTagMode.InferTags Then
                    Me.task.SetStatusMessage(String.Format(Localisation.GetTranslation("tTag.msg.Sewe{", "Searching web '{0}'"), file(TagCode.ArtistAndTitle)))
                    If Me.isSingleFileInteractive Then
                        MusicBeeApplication.Invoke(New DisplayMessageDelegate(AddressOf Me.DisplayMessage), index, Localisation.GetTranslation("tTag.msg.Pwswfttd", "Please wait, searching web for track tag data..."))
                    Else
                        MusicBeeApplication.Invoke(New DisplayMessageDelegate(AddressOf Me.DisplayMessage), index, Localisation.GetTranslation("tTag.msg.Searching...", "Searching..."))
                    End If
                End If

                ' The failure flags are reset per file. They may be set by this thread or by the
                ' lyrics thread started below.
                Dim websiteError As String = Nothing
                Me.websiteFailed = False
                Me.albumFailed = False
                Me.keywordsFailed = False
                Me.genreFailed = False
                Me.albumPictureFailed = False
                Me.lyricsFailed = False
                Dim suffix As String = ""

                Try
                    Select Case Me.mode
                        Case AutoTagMode.UpdateTags
                            Dim album As String = file(TagCode.Album)
                            ' A successful identification writes the identified artist and title
                            ' through UpdateField, so the field list and blank-only rules still
                            ' apply.
                            If String.Compare(identifyResult.Status, "OK", StringComparison.OrdinalIgnoreCase) = 0 Then

                                ' update the artist and title fields
                                If identifyResult.Tags(TagCode.Artist).Length > 0 Then
                                    Me.UpdateField(file, TagCode.Artist, identifyResult.Tags(TagCode.Artist), Me.tagsUpdated)
                                End If
                                If identifyResult.Tags(TagCode.Title).Length > 0 Then
                                    Me.UpdateField(file, TagCode.Title, identifyResult.Tags(TagCode.Title), Me.tagsUpdated)
                                End If

                                ' clear album
                                If Me.tagsUpdated.Count > 0 AndAlso
                                 Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Contains(TagCode.Album) AndAlso
                                 Not Settings.DialogWindowConfiguration.AutoTag.MissingFieldsOnly AndAlso Not Me.isSingleFileInteractive Then album = ""
                            End If

                            Dim releaseTypes() As String
                            ' Single-file runs ignore release types. In a batch, ticking restrict
                            ' with no type ticked also gives Nothing, meaning no release filter.
                            If Not Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeRestrict OrElse Me.isSingleFileInteractive Then
                                releaseTypes = Nothing
                            Else
                                Dim releaseTypeList As New List(Of String)
                                If Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeAlbum Then releaseTypeList.Add("Album")
                                If Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeLive Then releaseTypeList.Add("Live")
                                If Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeRemix Then releaseTypeList.Add("Remix")
                                If Settings.DialogWindowConfiguration.AutoTag.ReleaseTypeCompilation Then releaseTypeList.Add("Compilation")
                                If releaseTypeList.Count = 0 Then
                                    releaseTypes = Nothing
                                Else
                                    releaseTypes = releaseTypeList.ToArray
                                End If
                            End If

                            ' query the web for matching tracks and releases
                            Dim searchArtist As String = file(TagCode.Artist)
                            ' The query returns two lists: index 0 holds matches tied to a
                            ' release, index 1 holds track matches.
                            Dim queryResult() As List(Of WebServices.RequestResponse) = WebServices.MetadataQuery.QueryMatchingTracks(WebHost.MusicBrainz, searchArtist,
                                                                                                                                       file(TagCode.Title), album, releaseTypes)
                            Dim hasAlbum As List(Of WebServices.RequestResponse) = queryResult(0)
                            Dim singleResult As List(Of WebServices.RequestResponse) = queryResult(1)
                            ' With no track match, the search is repeated with the artist
                            ' GetSearchArtist derives, but only when that differs from the tagged
                            ' artist, and this retry has no release filter. If there is still
                            ' nothing, WebHost.GraceNote is queried, and its result is only used
                            ' when it is not Nothing.
                            If singleResult.Count = 0 Then
                                ' retry using the search artist derived from the file rather than the artist explicitly tagged
                                searchArtist = file.GetSearchArtist
                                If String.Compare(searchArtist, file(TagCode.Artist), StringComparison.OrdinalIgnoreCase) <> 0 Then
                                    queryResult = WebServices.MetadataQuery.QueryMatchingTracks(WebHost.MusicBrainz, searchArtist, file(TagCode.Title), album, Nothing)
                                    hasAlbum = queryResult(0)
                                    singleResult = queryResult(1)
                                End If

                                ' if none on musicbrainz check gracenote as well
                                If singleResult.Count = 0 Then
                                    queryResult = WebServices.MetadataQuery.QueryMatchingTracks(WebHost.GraceNote, searchArtist, file(TagCode.Title), album, releaseTypes)
                                    If queryResult IsNot Nothing Then hasAlbum = queryResult(0) : singleResult = queryResult(1)
                                End If

                                ' update artist if matched using filename inferred search artist
                                If singleResult.Count > 0 Then Me.UpdateField(file, TagCode.Artist, searchArtist, Me.tagsUpdated)
                            End If

                            ' remove results with reject titles
                            For resultIndex As Integer = singleResult.Count - 1 To 0 Step -1
                                If Not StringHelper.IsSimilar(singleResult(resultIndex).Tags(TagCode.Artist), searchArtist) OrElse
                                 Not StringHelper.IsSimilar(singleResult(resultIndex).Tags(TagCode.Title), file(TagCode.Title)) Then
                                    singleResult.RemoveAt(resultIndex)
                                End If
                            Next

                            ' filter artist/title to release matches
                            For albumIndex As Integer = hasAlbum.Count - 1 To 0 Step -1
                                If Not StringHelper.IsSimilar(hasAlbum(albumIndex).Tags(TagCode.Artist), searchArtist) OrElse
                                 Not StringHelper.IsSimilar(hasAlbum(albumIndex).Tags(TagCode.Title), file(TagCode.Title)) Then
                                    hasAlbum.RemoveAt(albumIndex)
                                End If
                            Next

                            If singleResult.Count = 0 Then
                                ' no tags updated if failed to match artist/title
                                If Me.isSingleFileInteractive Then Exit For
                                unidentifiedFile = True
                                Me.tagsUpdated.Clear()
                                MusicBeeApplication.Invoke(New DisplayErrorMessageDelegate(AddressOf Me.DisplayErrorMessage), index, String.Format(Localisation.GetTranslation("tTag.msg.FNmfaom",
                                                                                                                                                                         "Failed: No match for artist '{0}' on musicbrainz.org"), file(TagCode.Artist)))
                            Else
                                ' With no release match, an album can only come from a track
                                ' result. Batch blank-only runs that already have an album, and
                                ' runs without Album in the field list, fail instead of choosing
                                ' one.
                                If hasAlbum.Count = 0 Then
                                    ' no release matched so fall back to the single track results
                                    If (Settings.DialogWindowConfiguration.AutoTag.MissingFieldsOnly AndAlso file.AlbumHasValue AndAlso Not Me.isSingleFileInteractive) OrElse
                                     Not Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Contains(TagCode.Album) Then
                                        If Me.isSingleFileInteractive Then Exit For
                                        unidentifiedFile = True
                                        Me.tagsUpdated.Clear()
                                        MusicBeeApplication.Invoke(New DisplayErrorMessageDelegate(AddressOf Me.DisplayErrorMessage), index, String.Format(Localisation.GetTranslation("tTag.msg.FUtmnot",
                                                                                                                                                                                 "Failed: " +
                                                                                                                                                                                 "Unable to " +
                                                                                                                                                                                 "match name " +
                                                                                                                                                                                 "of track")))
                                        Exit Select
                                    End If

                                    ' select the earliest release of the track, preferring releases by the same artist
                                    hasAlbum = singleResult
                                    ' The comparer is built with "album artist differs from
                                    ' artist" and the file's artist. The earliest qualifying
                                    ' release sorts first, and its album name is written.
                                    hasAlbum.Sort(New ReleaseComparer(String.Compare(file(TagCode.AlbumArtist), file(TagCode.Artist), StringComparison.OrdinalIgnoreCase) <> 0, file(TagCode.Artist)))
                                    Me.UpdateField(file, TagCode.Album, hasAlbum(0).Tags(TagCode.Album), Me.tagsUpdated)
                                End If

                                ' The first release match, or the top sorted track result,
                                ' supplies the artist, album artist and title.
                                Dim request As WebServices.RequestResponse = hasAlbum(0)
                                Me.UpdateField(file, TagCode.Artist, request.Tags(TagCode.Artist), Me.tagsUpdated)

                                ' An album artist equal to the artist (ignoring case) is written
                                ' as blank.
                                If String.Compare(request.Tags(TagCode.AlbumArtist), request.Tags(TagCode.Artist), StringComparison.OrdinalIgnoreCase) = 0 Then
                                    ' blank album artist when it is the same as the artist
                                    Me.UpdateField(file, TagCode.AlbumArtist, "", Me.tagsUpdated)
                                Else
                                    Me.UpdateField(file, TagCode.AlbumArtist, request.Tags(TagCode.AlbumArtist), Me.tagsUpdated)
                                End If

                                If String.Compare(file(TagCode.AlbumArtist), file(TagCode.Artist), StringComparison.OrdinalIgnoreCase) <> 0 Then
                                    ' do nothing as this is covered by Album Artist
                                End If

                                Me.UpdateField(file, TagCode.Title, request.Tags(TagCode.Title), Me.tagsUpdated)
                                ' update artist and title so query web using these in preference to existing potentially erroneous values
                                Me.task.SetStatusMessage(String.Format(Localisation.GetTranslation("tTag.msg.Sewe{", "Searching web '{0}'"), file(TagCode.ArtistAndTitle)))

                                Dim lyricsThread As Thread = Nothing
                                Try
                                    ' search lyrics on a separate thread while the other tags are retrieved
                                    If Me.autoTagSettings.RetrieveLyrics AndAlso Not file.IsLyricsSearchDisabled Then
                                        If Me.isSingleFileInteractive OrElse Not Settings.DialogWindowConfiguration.AutoTag.MissingFieldsOnly OrElse
                                         (Settings.DialogWindowConfiguration.AutoTag.MissingFieldsOnly AndAlso
                                          LyricsManager.GetSynchronisedLyrics(file, Nothing) Is Nothing AndAlso
                                          LyricsManager.GetUnsynchronisedLyrics(file, Nothing) Is Nothing) Then

                                            ' The lyrics thread works on the same clone while this
                                            ' thread fetches tags and artwork. Both add to
                                            ' tagsUpdated under the list's lock. As a background
                                            ' thread, it does not keep the process alive.
                                            lyricsThread = New Thread(AddressOf Me.ExecuteLyricSearch)
                                            lyricsThread.IsBackground = True
                                            lyricsThread.Start(file)
                                        End If
                                    End If

                                    If Me.autoTagSettings.RetrieveTags OrElse Me.autoTagSettings.RetrieveArtwork Then
                                        Dim uniqueId As Long = file.AlbumUniqueId

                                        ' tags
                                        If Me.autoTagSettings.RetrieveTags Then
                                            ' Release details fill album, composer (only when
                                            ' non-empty), year and publisher. Genre comes from the
                                            ' album's cache entry when one exists, otherwise from
                                            ' this release.
                                            Dim releaseInformation As AlbumInformation = WebServices.MetadataQuery.GetReleaseInformation(request)
                                            Me.UpdateField(file, TagCode.Album, releaseInformation.Name, Me.tagsUpdated)
                                            If releaseInformation.Composer.Length > 0 Then
                                                Me.UpdateField(file, TagCode.Composer, releaseInformation.Composer, Me.tagsUpdated)
                                            End If

                                            Me.UpdateField(file, TagCode.Year, releaseInformation.Year, Me.tagsUpdated)
                                            Me.UpdateField(file, TagCode.Publisher, releaseInformation.Publisher, Me.tagsUpdated)

                                            Dim info As GenreInformation = Nothing
                                            If Not Me.cachedGenreInfo.TryGetValue(uniqueId, info) Then
                                                info = New GenreInformation
                                                info.Genre = releaseInformation.Genre
                                                info.GenreSplits = releaseInformation.GenreSplits
                                            End If
                                            Me.UpdateField(file, TagCode.Genre, info.Genre, Me.tagsUpdated)
                                            Me.UpdateField(file, TagCode.GenreSplits, info.GenreSplits, Me.tagsUpdated)
                                            Me.UpdateField(file, TagCode.TrackNo, request.Tags(TagCode.TrackNo), Me.tagsUpdated)
                                            ' Zero counts become empty strings. In blank-only mode
                                            ' UpdateField never writes an empty value. In
                                            ' overwrite mode an empty string can clear an existing
                                            ' value.
                                            Me.UpdateField(file, TagCode.TrackCount, If(releaseInformation.Tracks.Count = 0, "", releaseInformation.Tracks.Count.ToString), Me.tagsUpdated)
                                            Me.UpdateField(file, TagCode.DiscNo, If(releaseInformation.DiscNo = 0, "", releaseInformation.DiscNo.ToString), Me.tagsUpdated)
                                            Me.UpdateField(file, TagCode.DiscCount, If(releaseInformation.TotalDiscs = 0, "", releaseInformation.TotalDiscs.ToString), Me.tagsUpdated)
                                        End If

                                        ' artwork 
                                        If Me.autoTagSettings.RetrieveArtwork AndAlso (file(TagCode.AlbumArtist).Length > 0 AndAlso file.AlbumHasValue) Then
                                            If Me.isSingleFileInteractive OrElse file.Artwork.Count = 0 OrElse
                                             (Not Settings.DialogWindowConfiguration.AutoTag.MissingFieldsOnly AndAlso
                                              (Me.tagsUpdated.Contains(TagCode.AlbumArtist) OrElse Me.tagsUpdated.Contains(TagCode.Album))) Then

                                                Dim albumPicture As AlbumPictureInformation = Nothing
                                                ' A cached album picture is reused. A cached empty
                                                ' entry means an earlier track of this album already
                                                ' failed, so the flag is set without another
                                                ' download.
                                                If Me.cachedAlbumPictures.TryGetValue(uniqueId, albumPicture) Then
                                                    singleArtwork = albumPicture.Picture
                                                    SyncLock Me.tagsUpdated
                                                        If singleArtwork Is Nothing Then Me.albumPictureFailed = True Else Me.tagsUpdated.Add(TagCode.Artwork)
                                                    End SyncLock
                                                    Me.SourceArtwork = albumPicture.SourceArtwork
                                                Else
                                                    Dim downloadedArtwork As Picture = Nothing
                                                    Try
                                                        ' GetArtwork supplies an image source. A missing
                                                        ' source or empty image data counts as a failed
                                                        ' lookup.
                                                        Me.SourceArtwork = WebServices.ArtworkQuery.GetArtwork(file, True, Nothing, Nothing)
                                                        If Me.SourceArtwork Is Nothing OrElse Me.SourceArtwork.ImageData.IsNothing Then
                                                            downloadedArtwork = Nothing
                                                            Me.albumPictureFailed = True
                                                        Else
                                                            downloadedArtwork = New Picture(PictureCategory.CoverFront, Me.SourceArtwork.ImageData)
                                                            ArtworkHelper.SetSaveArtworkToInformation(file, downloadedArtwork)
                                                            ' Only single-file runs keep the downloaded bytes on
                                                            ' SourceArtwork; batch runs drop them once the
                                                            ' picture holds them.
                                                            If Me.SourceArtwork IsNot Nothing AndAlso Not Me.isSingleFileInteractive Then Me.SourceArtwork.ImageData = Nothing
                                                            Dim existingPicture As Picture = file.GetPrimaryPicture
                                                            ' When the download matches the existing primary
                                                            ' picture byte for byte, nothing is recorded.
                                                            ' Otherwise the existing picture's storage locations
                                                            ' and linked file are carried over, so the new image
                                                            ' is stored where the old one was.
                                                            If existingPicture Is Nothing OrElse Not Picture.Equals(existingPicture.Data, downloadedArtwork.Data) Then
                                                                If existingPicture IsNot Nothing Then
                                                                    downloadedArtwork.Properties.Locations = existingPicture.Properties.Locations
                                                                    downloadedArtwork.Properties.LinkedFileUrl = existingPicture.Properties.LinkedFileUrl
                                                                End If
                                                                singleArtwork = downloadedArtwork
                                                                SyncLock Me.tagsUpdated
                                                                    Me.tagsUpdated.Add(TagCode.Artwork)
                                                                End SyncLock
                                                            End If
                                                        End If

                                                        ' The result, including a failed one, is cached for
                                                        ' the album, but only when the file has an album
                                                        ' value. The key cannot already exist, since the
                                                        ' lookup above missed it.
                                                        If file.AlbumHasValue Then Me.cachedAlbumPictures.Add(uniqueId, New AlbumPictureInformation(downloadedArtwork, Me.SourceArtwork))
                                                    Catch
                                                        ' could possibly fail if connection closes during download
                                                        Me.albumPictureFailed = True
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    End If

                                Catch ex As ThreadAbortException
                                    ' ignore
                                Catch ex As WebException
                                    Me.websiteFailed = True
                                    websiteError = ex.Status.ToString
                                Catch ex As XmlException
                                    Me.websiteFailed = True
                                    websiteError = Nothing
                                Finally
                                    ' The lyrics thread is waited on for up to 5000 ms (5
                                    ' seconds). If it is still running after that, the lyrics
                                    ' count as failed and the thread is aborted.
                                    If lyricsThread IsNot Nothing AndAlso lyricsThread.IsAlive Then
                                        If unidentifiedFile Then
                                            ' abort lyrics thread if exiting on an error state - do not wait
                                            lyricsThread.Abort()
                                        ElseIf Not lyricsThread.Join(5000) Then
                                            ' wait for completion if still running
                                            Me.lyricsFailed = True
                                            lyricsThread.Abort()
                                        End If
                                    End If
                                End Try

                                ' compile status
                                If Not Me.isSingleFileInteractive Then
                                    If Me.websiteFailed Then
                                        If websiteError Is Nothing Then
                                            suffix = "Web-service returned invalid data. "
                                        Else
                                            suffix = "Web-service failed with error:" + websiteError + ". "
                                        End If
                                    ElseIf Me.albumFailed OrElse Me.genreFailed OrElse Me.albumPictureFailed OrElse Me.lyricsFailed Then
                                        Dim tags As String = ""
                                        If Me.genreFailed Then tags += ", Genre"
                                        If Me.lyricsFailed Then tags += ", Lyrics"
                                        If Me.albumFailed Then tags += ", Album"
                                        If Me.albumPictureFailed Then tags += ", Album Picture"
                                        suffix = tags.Substring(1) + " tags were not found. "
                                    End If

                                    ' In batch runs the row shows Updated or No changes from
                                    ' whether any tag was recorded. Single-file runs show status
                                    ' in the message label instead.
                                    If Me.tagsUpdated.Count > 0 Then
                                        MusicBeeApplication.Invoke(New DisplayMessageDelegate(AddressOf Me.DisplayMessage), index, Localisation.GetTranslation("tTag.msg.Updated", "Updated"))
                                    Else
                                        MusicBeeApplication.Invoke(New DisplayMessageDelegate(AddressOf Me.DisplayMessage), index, Localisation.GetTranslation("tTag.msg.Noch", "No changes"))
                                    End If
                                End If
                            End If

                        Case AutoTagMode.InferTags
                            Me.AutoTagInferTags(file)

                        ' The artwork, lyrics and tag-cloud modes each fill tagsUpdated for the
                        ' clone. A lookup failure with no change shows the no-match text instead
                        ' of No changes.
                        Case Else
                            Select Case Me.mode
                                Case AutoTagMode.MissingPictures
                                    singleArtwork = Me.AutoTagMissingArtwork(file)
                                Case AutoTagMode.MissingLyrics
                                    Me.AutoTagMissingLyrics(file)
                                Case AutoTagMode.TagCloudReplacement
                                    Me.AutoTagUsingTagCloud(file)
                            End Select

                            If Me.tagsUpdated.Count > 0 Then
                                MusicBeeApplication.Invoke(New DisplayMessageDelegate(AddressOf Me.DisplayMessage), index, Localisation.GetTranslation("tTag.msg.Updated", "Updated"))
                            Else
                                If Me.lyricsFailed OrElse Me.albumPictureFailed OrElse Me.genreFailed OrElse Me.keywordsFailed Then
                                    MusicBeeApplication.Invoke(New DisplayMessageDelegate(AddressOf Me.DisplayMessage), index, Localisation.NoMatch)
                                Else
                                    MusicBeeApplication.Invoke(New DisplayMessageDelegate(AddressOf Me.DisplayMessage), index, Localisation.GetTranslation("tTag.msg.Noch", "No changes"))
                                End If
                            End If
                    End Select
                Catch ex As ThreadAbortException
                    ' ignore
                Catch ex As WebException
                    Me.tagsUpdated.Clear()
                    Me.DisplayError(index, ex, String.Format(Localisation.GetTranslation("tTag.msg.Wfwe-pta", "Web-service failed with error: {0} - please try again."), ex.Status.ToString))
                Catch ex As XmlException
                    Me.tagsUpdated.Clear()
                    Me.DisplayError(index, ex, Localisation.GetTranslation("tTag.msg.Wrid-pta", "Web-service returned invalid data - please try again."))
                Catch ex As Exception
                    Me.tagsUpdated.Clear()
                    ErrorHandler.LogError(ex)
                    Me.DisplayError(index, ex, Nothing)
                End Try

                ' Only files with at least one recorded tag go on. A single-file run hands back
                ' the clone in SourceFiles instead of saving it here.
                If Me.tagsUpdated.Count > 0 Then
                    If Me.isSingleFileInteractive Then
                        Me.SourceFiles(index) = file
                    Else
                        Try
                            ' save file if any fields are now to be updated
                            Dim addUpdate As Boolean = True
                            ' Tag writing is switched off, but the save still happens, when
                            ' artwork is stored outside the file, when lyrics go to a folder file,
                            ' or in UpdateTags when the only change is such an external artwork or
                            ' lyrics item.
                            If Me.mode = AutoTagMode.MissingPictures AndAlso file.Artwork.Count > 0 Then
                                Dim singlePicture As PictureInformation = file.Artwork(0)
                                If Not singlePicture.EmbedInFile Then addUpdate = False
                            ElseIf Me.mode = AutoTagMode.MissingLyrics AndAlso Settings.TaggingSettings.Lyrics.SaveToLocation <> LyricsLocations.EmbedInFile Then
                                addUpdate = False
                            ElseIf Me.mode = AutoTagMode.UpdateTags AndAlso
                             Me.tagsUpdated.Count = 1 AndAlso
                             ((Me.tagsUpdated(0) = TagCode.Artwork AndAlso
                             Not singleArtwork Is Nothing AndAlso
                             Not singleArtwork.Properties.EmbedInFile) OrElse
                             (Me.tagsUpdated(0) = TagCode.HasLyrics AndAlso Settings.TaggingSettings.Lyrics.SaveToLocation <> LyricsLocations.EmbedInFile)) Then
                                addUpdate = False
                            End If
                            Dim saveInfo As FileSaveInformation
                            If singleArtwork Is Nothing Then
                                saveInfo = New FileSaveInformation(file, batchId, False)
                            Else
                                ' New artwork replaces the first picture in the list, or becomes
                                ' the only one. The picture list is then saved together with the
                                ' file.
                                file.Artwork.SetPrimaryPicture(singleArtwork.Properties)
                                Dim pictures As List(Of Picture) = file.GetPictures
                                If pictures.Count = 0 Then
                                    pictures.Add(singleArtwork)
                                Else
                                    pictures(0) = singleArtwork
                                End If
                                saveInfo = New FileSaveInformation(file, pictures, batchId, False)
                            End If
                            If Not addUpdate Then saveInfo.DisableFileUpdate = True
                            FileManager.SaveFile(saveInfo, False)

                            ' The status alert lists the updated tag titles after the suffix.
                            ' Example: Year and Genre give ": Year, Genre" minus its first
                            ' character, so the list keeps a leading space.
                            If Me.mode = AutoTagMode.MissingPictures Then
                                file(TagCode.StatusAlert) = Localisation.GetTranslation("tTag.msg.Taphbu", "The album picture has been updated.")
                            Else
                                Dim tags As String = ""
                                For Each updatedTag As TagCode In Me.tagsUpdated
                                    tags += ", " + Fields.GetValue(updatedTag).DisplayTitle
                                Next

                                file(TagCode.StatusAlert) = suffix + Localisation.GetTranslation("tTag.msg.Tfthbu", "The following tags have been updated: ") + tags.Substring(1)
                            End If

                            Me.updatedFiles.Add(file)
                        Catch ex As Exception
                            MusicBeeApplication.Invoke(New DisplayErrorMessageDelegate(AddressOf Me.DisplayErrorMessage), index, "Failed: " + ex.Message)
                        End Try
                    End If
                    ' Counted in both single and batch runs, whether or not the save above
                    ' succeeded.
                    Me.FilesUpdatedCount += 1
                End If
                Me.filesToTagCount += 1
                ' Integer division gives whole percentages. For example, 3 of 8 files gives 300 \
                ' 8 = 37.
                TaskBar.SetActivityProgress(Me.filesToTagCount * 100 \ Me.filesToTagTotal)
            Next
            parms.Task.LogTaskStatus(taskItem, TaskManager.TaskItemStatus.Completed, True)

        Catch ex As ThreadAbortException
            ' ignore
        Catch ex As Exception
            ErrorHandler.LogError(ex)
            Me.task.LogTaskException(taskItem, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the only match when there is one. Among several, it returns the match flagged as
    ''' suggested only if exactly one is flagged. For example, three matches with two flagged give
    ''' Nothing, and a Nothing list gives Nothing.
    ''' </summary>
    Private Shared Function GetSuggestedMatch(ByVal matches As List(Of WebServices.RequestResponse)) As WebServices.RequestResponse
        If matches Is Nothing Then Return Nothing
        If matches.Count = 1 Then Return matches(0)

        Dim result As WebServices.RequestResponse = Nothing
        Dim suggestedCount As Integer = 0
        For Each match As WebServices.RequestResponse In matches
            If match.IsSuggestedMatch Then suggestedCount += 1 : result = match
        Next
        Return If(suggestedCount <> 1, Nothing, result)
    End Function

    ''' <summary>
    ''' Returns the first response whose file kind contains "Album" (ignoring case), else the first
    ''' response, and Nothing for an empty list.
    ''' </summary>
    Private Shared Function GetFirstAlbum(ByVal matches As List(Of WebServices.RequestResponse)) As WebServices.RequestResponse
        If matches.Count = 0 Then Return Nothing
        For Each response As WebServices.RequestResponse In matches
            If response.Tags(TagCode.FileKind).IndexOf("Album", StringComparison.OrdinalIgnoreCase) <> -1 Then Return response
        Next

        ' no album so provide fallback
        Return matches(0)
    End Function


#Region "Error Handling"
    ''' <summary>
    ''' Both delegates let the task thread call the display methods on the UI thread through Invoke.
    ''' </summary>
    Private Delegate Sub DisplayErrorMessageDelegate(ByVal index As Integer, ByVal message As String)
    Private Delegate Sub DisplayMessageDelegate(ByVal index As Integer, ByVal message As String)

    ''' <summary>
    ''' Marks the run as having errors and shows the failure on the row, or on the message label for
    ''' a single file. When message is Nothing the exception's message is used, so ex must then be
    ''' non-null.
    ''' </summary>
    Private Sub DisplayError(ByVal index As Integer, ByVal ex As Exception, ByVal message As String)
        Me.isAnyErrors = True
        If message IsNot Nothing Then
            MusicBeeApplication.Invoke(New DisplayErrorMessageDelegate(AddressOf Me.DisplayErrorMessage), index, message)
        ElseIf Me.isSingleFileInteractive Then
            MusicBeeApplication.Invoke(New DisplayErrorMessageDelegate(AddressOf Me.DisplayErrorMessage), index, Localisation.GetTranslation("tTag.msg.Afwae",
                                                                                                                                             "Auto-tag failed with an " +
                                                                                                                                             "exception:") +
                                       Environment.NewLine + ex.Message)
        Else
            MusicBeeApplication.Invoke(New DisplayErrorMessageDelegate(AddressOf Me.DisplayErrorMessage), index, "Error: " + ex.Message)
        End If
    End Sub

    ''' <summary>
    ''' Runs after the task ends. It tells the rest of the program about missing and updated files,
    ''' then either closes the panel with OK or restores the panel for review when there were errors
    ''' or the run was aborted.
    ''' </summary>
    Private Sub ExecuteAutoTagCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        If Me.missingFileCount > 0 Then MusicBeeMain.OnNotifyRedrawGridPanels()

        If Me.updatedFiles.Count > 0 Then
            MusicBeeApplication.OnNotifyFilesUpdated(Me.updatedFiles, TagCode.None, False)
        End If

        If Not Me.isClosing Then
            Me.IsActive = False
            TaskBar.SetActivityCompleted(normalCompletion, True)
            Try
                If normalCompletion AndAlso Not Me.isAnyErrors Then
                    If Me.FilesUpdatedCount = 0 Then
                        ' open google search if having trouble finding lyrics and option is ticked
                        If Me.mode = AutoTagMode.MissingLyrics AndAlso Me.SourceFiles.Count = 1 AndAlso Settings.DialogWindowConfiguration.AutoTag.AllowManualLyricsSearch AndAlso Not Me.disableGoogleSearch Then
                            Net.WebClient.OpenLink(CType("http://www.google.com/search?q=%22" + Uri.EscapeDataString(Me.SourceFiles(0)(TagCode.Artist)) + "%22+%22" +
                                               Uri.EscapeDataString(Me.SourceFiles(0)(TagCode.Title)) + "%22+lyrics", Url), False)
                        End If
                        Me.task.SetStatusMessage(Localisation.GetTranslation("tTag.msg.Acwnu", "Auto-tag completed with no updates"), False)
                    Else
                        If Me.isSingleFileInteractive Then
                            Me.task.SetStatusMessage(Localisation.GetTranslation("tTag.msg.Ausuco", "Auto-tag successfully completed"), False)
                        Else
                            Me.task.SetStatusMessage(String.Format(Localisation.GetTranslation("tTag.msg.Acwu", "Auto-tag completed with {0} updated"), StringHelper.GetCountPrompt(ItemType.File, Me.FilesUpdatedCount)), False)
                        End If
                    End If
                    Me.task = Nothing
                    ' Before the panel closes with OK, FilesUpdatedCount is overwritten with the
                    ' number of tags recorded for the last file processed.
                    Me.FilesUpdatedCount = Me.tagsUpdated.Count

                    Me.OnPanelClosing(DialogResult.OK)
                Else
                    ' Abort and error both leave the panel open. They restore cursors and the
                    ' Close text, turn off the minimise box, and show the dialog again in case
                    ' auto-minimise hid it.
                    If Not normalCompletion Then
                        Me.task.SetStatusMessage(Localisation.GetTranslation("tTag.msg.Auab", "Auto-tag aborted"), False)
                    Else
                        Me.task.SetStatusMessage(Localisation.GetTranslation("tTag.msg.Acwe", "Auto-tag completed with errors"), False)
                    End If
                    Me.task = Nothing
                    Me.Cursor = Cursors.Default
                    Me.fileList.Cursor = Cursors.Default
                    Me.closeButton.Text = Localisation.CloseValue
                    Me.autoTagger.MinimizeBox = False
                    Me.autoTagger.Visible = True
                    MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("tTag.msg.Acwe", "Auto-tag completed with errors"))
                End If
            Catch ex As Exception
                ErrorHandler.ReportError(ex, Nothing)
            End Try
        End If
    End Sub
#End Region


#Region "Auto-tagging"
    ''' <summary>
    ''' Returns the picture to save for an artwork-less file, or Nothing, recording Artwork in
    ''' tagsUpdated on success. Tracks of one album share a single lookup through the cache. A
    ''' picture found locally beats a web download.
    ''' </summary>
    Private Function AutoTagMissingArtwork(ByVal file As MediaFile) As Picture
        ' The file's thumbnail cache entry is removed first, so the thumbnail does not keep
        ' showing an old image after the new artwork is saved.
        AlbumArtworkManager.ThumbCache.DeletePicture(file, False)

        Dim artwork As Picture = Nothing
        Dim uniqueId As Long = file.AlbumUniqueId
        Dim albumPicture As AlbumPictureInformation = Nothing
        If Me.cachedAlbumPictures.TryGetValue(uniqueId, albumPicture) Then
            artwork = albumPicture.Picture
            ' A cached empty entry means this album already failed, so the failure is repeated
            ' without another search.
            If artwork Is Nothing Then Me.albumPictureFailed = True Else Me.tagsUpdated.Add(TagCode.Artwork)
        Else
            ' no other file from this album has been processed yet
            Dim localArtwork As Picture = AlbumArtworkManager.FindPrimaryPicture(file, True)
            If localArtwork IsNot Nothing Then
                If file.AlbumHasValue Then Me.cachedAlbumPictures.Add(uniqueId, New AlbumPictureInformation(localArtwork, Nothing))
                artwork = localArtwork
                Me.tagsUpdated.Add(TagCode.Artwork)
                Return artwork
            End If

            ' The same requirement as ExecuteAutoTag: an album artist, plus an album or a title.
            If file(TagCode.AlbumArtist).Length = 0 OrElse (Not file.AlbumHasValue AndAlso Not file.TagHasValue(TagCode.Title)) Then
                Me.albumPictureFailed = True
            Else
                Dim singleArtwork As Picture = Nothing
                Dim sourceArtwork As ArtworkInformation = Nothing
                Try
                    sourceArtwork = WebServices.ArtworkQuery.GetArtwork(file, True, Nothing, Nothing)
                    If sourceArtwork Is Nothing OrElse sourceArtwork.ImageData.IsNothing Then
                        Me.albumPictureFailed = True
                    Else
                        singleArtwork = New Picture(PictureCategory.CoverFront, sourceArtwork.ImageData)
                        ArtworkHelper.SetSaveArtworkToInformation(file, singleArtwork)
                        artwork = singleArtwork
                        Me.tagsUpdated.Add(TagCode.Artwork)
                    End If
                Catch
                    ' could possibly fail if connection closes during download
                    Me.albumPictureFailed = True
                End Try

                ' Even a failed download is cached, as an entry without a picture, so the album's
                ' other tracks skip the web lookup.
                If file.AlbumHasValue Then Me.cachedAlbumPictures.Add(uniqueId, New AlbumPictureInformation(singleArtwork, sourceArtwork))
            End If
        End If

        Return artwork
    End Function

    ''' <summary>
    ''' Fetches up to MultiGenreCount genres for the file's artist, album and title. The first
    ''' becomes Genre. Two or more are trimmed and joined into GenreSplits, each followed by a null
    ''' character. A single genre clears GenreSplits. Any exception only sets genreFailed.
    ''' </summary>
    Private Sub ExecuteGenreSearch(ByVal parameters As Object)
        Try
            Dim file As MediaFile = CType(parameters, MediaFile)
            Dim genres() As String = WebServices.MetadataQuery.GetGenres(file(TagCode.Artist), file(TagCode.Album),
                                                                         file(TagCode.Title), Settings.TaggingSettings.AutoTag.MultiGenreCount)
            If genres IsNot Nothing AndAlso genres.Length > 0 Then
                Me.UpdateField(file, TagCode.Genre, genres(0), Me.tagsUpdated)
                If genres.Length = 1 Then
                    Me.UpdateField(file, TagCode.GenreSplits, "", Me.tagsUpdated)
                Else
                    Dim value As String = ""
                    For Index As Integer = 0 To genres.Length - 1
                        value += genres(Index).Trim() + ControlChars.NullChar
                    Next
                    Me.UpdateField(file, TagCode.GenreSplits, value, Me.tagsUpdated)
                End If
            End If
        Catch
            Me.genreFailed = True
        End Try
    End Sub

    ''' <summary>
    ''' Lyrics cannot be searched without both artist and title, so a file lacking either counts as
    ''' a lyrics failure.
    ''' </summary>
    Private Sub AutoTagMissingLyrics(ByVal file As MediaFile)
        If Not file.TagHasValue(TagCode.Artist) OrElse Not file.TagHasValue(TagCode.Title) Then
            Me.lyricsFailed = True
        Else
            Me.ExecuteLyricSearch(file)
        End If
    End Sub

    ''' <summary>
    ''' Takes cached lyrics first and queries the web only if none are cached. It runs both
    ''' directly, for lyrics mode, and as the lyrics thread during UpdateTags, where the argument is
    ''' the file clone.
    ''' </summary>
    Private Sub ExecuteLyricSearch(ByVal parameters As Object)
        Try
            Dim file As MediaFile = CType(parameters, MediaFile), info As LyricsInformation = LyricsManager.GetCachedLyrics(file, True)
            If info Is Nothing Then info = WebServices.LyricsQuery.GetLyrics(file)

            If info IsNot Nothing Then
                Dim isSynchronisedLyrics As Boolean = Lyrics.IsSynchronisedLyrics(info.Text)
                ' The other tags are written to the same file and list meanwhile, under the same lock.
                SyncLock Me.tagsUpdated
                    Select Case Settings.TaggingSettings.Lyrics.SaveToLocation
                        Case LyricsLocations.EmbedInFile
                            Me.tagsUpdated.Add(TagCode.HasLyrics)
                            ' Synchronised lyrics go to the synchronised tag only in Id3-format
                            ' files. All other cases write the plain lyrics tag.
                            If isSynchronisedLyrics AndAlso Media.File.GetTagFormatFromUrl(file.Url) = FileTagFormats.Id3 Then file(TagCode.SynchronisedLyrics) = info.Text Else file(TagCode.Lyrics) = info.Text
                        Case LyricsLocations.FolderFile
                            Me.tagsUpdated.Add(TagCode.HasLyrics)
                            LyricsManager.SaveLyricsToFolderFile(file, info.Text)
                    End Select
                    ' The has-lyrics flags are set even when the save location is neither of the
                    ' two handled here.
                    file.SetHasLyrics(Not isSynchronisedLyrics, isSynchronisedLyrics)
                End SyncLock
            End If
        Catch
            Me.lyricsFailed = True
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites the enabled fields with values from the web tag cloud for the file's artist,
    ''' title and album. Keywords are joined with ", " and the other fields with "; ". Genre can
    ''' come from the per-album cache. Any exception only sets keywordsFailed.
    ''' </summary>
    Private Sub AutoTagUsingTagCloud(ByVal file As MediaFile)
        If Not file.TagHasValue(TagCode.Artist) OrElse Not file.TagHasValue(TagCode.Title) Then
            Me.keywordsFailed = True
        Else
            Dim needsTags As Boolean = Settings.DialogWindowConfiguration.AutoTag.ApplyKeywordsFilter OrElse Settings.DialogWindowConfiguration.AutoTag.ApplyOccasionFilter OrElse
             Settings.DialogWindowConfiguration.AutoTag.ApplyMoodFilter OrElse Settings.DialogWindowConfiguration.AutoTag.ApplyGroupingFilter OrElse
             Settings.DialogWindowConfiguration.AutoTag.ApplyCustom1Filter OrElse Settings.DialogWindowConfiguration.AutoTag.ApplyCustom2Filter

            Try
                Dim uniqueId As Long = file.AlbumUniqueId
                ' a track whose artist differs from the album artist is not cached by album
                Dim isVariousArtists As Boolean = String.Compare(file(TagCode.AlbumArtist), file(TagCode.Artist), StringComparison.OrdinalIgnoreCase) <> 0
                Dim info As GenreInformation = Nothing, needsGenre As Boolean = False
                ' Genre is fetched only when its filter is on and there is no cache entry to use.
                ' Tracks whose artist differs from the album artist always fetch their own genre.
                If Not Settings.DialogWindowConfiguration.AutoTag.ApplyGenreFilter Then
                    info = Nothing
                ElseIf isVariousArtists OrElse Not Me.cachedGenreInfo.TryGetValue(uniqueId, info) Then
                    needsGenre = True
                    info = New GenreInformation
                End If

                ' Clearing by Length reuses each builder's buffer for every file.
                Me.tagCloudKeywords.Length = 0 : Me.tagCloudGroupings.Length = 0 : Me.tagCloudMoods.Length = 0 : Me.tagCloudOccasions.Length = 0
                Me.tagCloudCustom1.Length = 0 : Me.tagCloudCustom2.Length = 0

                Dim tagCloudData() As List(Of String) = Nothing
                If needsGenre OrElse needsTags Then
                    tagCloudData = WebServices.MetadataQuery.GetTrackTags(file(TagCode.Artist), file(TagCode.Title), file(TagCode.Album),
                                                                          If(Not Settings.DialogWindowConfiguration.AutoTag.ApplyGenreFilter, False, needsGenre), needsTags)

                    ' No data means nothing to write. A pending genre entry is blanked, but it is
                    ' not cached.
                    If tagCloudData Is Nothing Then
                        If needsGenre Then info.Genre = "" : info.GenreSplits = ""
                        Exit Sub
                    End If
                End If

                If Settings.DialogWindowConfiguration.AutoTag.ApplyKeywordsFilter Then
                    ' The list indexes are fixed: 0 keywords, 1 genres, 2 occasions, 3 moods, 4
                    ' groupings, 5 and 6 the two custom mappings.
                    For Each keyword As String In tagCloudData(0)
                        If Me.tagCloudKeywords.Length > 0 Then Me.tagCloudKeywords.Append(", ")
                        Me.tagCloudKeywords.Append(keyword)
                    Next
                    ' Empty joined text leaves the field as it was; the field is only overwritten
                    ' when the cloud had values.
                    If Me.tagCloudKeywords.Length > 0 Then Me.UpdateField(file, TagCode.Keywords, Me.tagCloudKeywords.ToString, Me.tagsUpdated)
                End If

                If Settings.DialogWindowConfiguration.AutoTag.ApplyGenreFilter Then
                    If Not needsGenre Then
                        Me.UpdateField(file, TagCode.Genre, info.Genre, Me.tagsUpdated)
                        Me.UpdateField(file, TagCode.GenreSplits, info.GenreSplits, Me.tagsUpdated)
                    Else
                        Dim genres As List(Of String) = tagCloudData(1)
                        If genres.Count > 0 Then
                            Me.UpdateField(file, TagCode.Genre, genres(0), Me.tagsUpdated)
                            If genres.Count = 1 Then
                                Me.UpdateField(file, TagCode.GenreSplits, "", Me.tagsUpdated)
                                info.GenreSplits = ""
                            Else
                                Dim value As String = ""
                                For Each Genre As String In genres
                                    value += Genre + ControlChars.NullChar
                                Next
                                Me.UpdateField(file, TagCode.GenreSplits, value, Me.tagsUpdated)
                            End If
                        End If
                        ' The entry is added to the cache before its values are set. Because the
                        ' cache holds the same object, it ends up with the genre values the file
                        ' now holds, so later tracks of this album copy them.
                        If Not isVariousArtists Then
                            Me.cachedGenreInfo.Add(uniqueId, info)
                            info.Genre = file(TagCode.Genre)
                            info.GenreSplits = file(TagCode.GenreSplits)
                        End If
                    End If
                End If

                If Settings.DialogWindowConfiguration.AutoTag.ApplyOccasionFilter Then
                    For Each occasion As String In tagCloudData(2)
                        If Me.tagCloudOccasions.Length > 0 Then Me.tagCloudOccasions.Append("; ")
                        Me.tagCloudOccasions.Append(occasion)
                    Next
                    If Me.tagCloudOccasions.Length > 0 Then Me.UpdateField(file, TagCode.Occasion, Me.tagCloudOccasions.ToString, Me.tagsUpdated)
                End If

                If Settings.DialogWindowConfiguration.AutoTag.ApplyMoodFilter Then
                    For Each mood As String In tagCloudData(3)
                        If Me.tagCloudMoods.Length > 0 Then Me.tagCloudMoods.Append("; ")
                        Me.tagCloudMoods.Append(mood)
                    Next
                    If Me.tagCloudMoods.Length > 0 Then Me.UpdateField(file, TagCode.Mood, Me.tagCloudMoods.ToString, Me.tagsUpdated)
                End If

                If Settings.DialogWindowConfiguration.AutoTag.ApplyGroupingFilter Then
                    For Each grouping As String In tagCloudData(4)
                        If Me.tagCloudGroupings.Length > 0 Then Me.tagCloudGroupings.Append("; ")
                        Me.tagCloudGroupings.Append(grouping)
                    Next
                    If Me.tagCloudGroupings.Length > 0 Then Me.UpdateField(file, TagCode.Grouping, Me.tagCloudGroupings.ToString, Me.tagsUpdated)
                End If

                If Settings.DialogWindowConfiguration.AutoTag.ApplyCustom1Filter Then
                    For Each custom1 As String In tagCloudData(5)
                        If Me.tagCloudCustom1.Length > 0 Then Me.tagCloudCustom1.Append("; ")
                        Me.tagCloudCustom1.Append(custom1)
                    Next
                    ' The target field is the custom tag chosen in the first mapping drop-down and
                    ' stored on Proceed.
                    If Me.tagCloudCustom1.Length > 0 Then Me.UpdateField(file, Settings.DialogWindowConfiguration.AutoTag.Custom1FilterTagCode, Me.tagCloudCustom1.ToString, Me.tagsUpdated)
                End If

                If Settings.DialogWindowConfiguration.AutoTag.ApplyCustom2Filter Then
                    For Each custom2 As String In tagCloudData(6)
                        If Me.tagCloudCustom2.Length > 0 Then Me.tagCloudCustom2.Append("; ")
                        Me.tagCloudCustom2.Append(custom2)
                    Next
                    If Me.tagCloudCustom2.Length > 0 Then Me.UpdateField(file, Settings.DialogWindowConfiguration.AutoTag.Custom2FilterTagCode, Me.tagCloudCustom2.ToString, Me.tagsUpdated)
                End If

            Catch
                Me.keywordsFailed = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The template decides which tags come from the file's url and returns them. They are added to
    ''' tagsUpdated, so the save and preview logic treat them like any other change.
    ''' </summary>
    Private Sub AutoTagInferTags(ByVal file As MediaFile)
        Me.tagsUpdated.AddRange(Settings.TaggingSettings.AutoTag.TagsFromFilenameTemplate.DeriveTagsFromUrl(file))
    End Sub
#End Region


    ''' <summary>
    ''' Writes value into tag on the file if the mode rules allow it, adding tag to the given list,
    ''' and returns True only then. A Nothing value never writes. In UpdateTags mode the field, or
    ''' the field it merges into, must be in the chosen list, and blank-only mode writes only into
    ''' empty fields.
    ''' </summary>
    Private Function UpdateField(ByVal file As MediaFile, ByVal tag As TagCode, ByVal value As String, ByRef tagsUpdated As List(Of TagCode)) As Boolean
        If value Is Nothing Then Return False

        ' GenreSplits is governed by the Genre choice and the tagged album artist by AlbumArtist
        ' when checking the field list.
        Dim mergeField As TagCode = If(tag = TagCode.GenreSplits, TagCode.Genre, tag)
        If mergeField = TagCode.AlbumArtistTagged Then mergeField = TagCode.AlbumArtist

        ' clear multi-genre values if not multi-genre and limit them to the maximum count
        If tag = TagCode.GenreSplits Then
            Dim multiGenres() As String = value.Split(ControlChars.NullChar)
            If Settings.TaggingSettings.AutoTag.MultiGenreCount <= 1 OrElse multiGenres.Length <= 1 Then
                value = ""
            ElseIf multiGenres.Length > Settings.TaggingSettings.AutoTag.MultiGenreCount Then
                Array.Resize(multiGenres, Settings.TaggingSettings.AutoTag.MultiGenreCount)
                value = StringHelper.GetCombinedValue(multiGenres, ControlChars.NullChar)
            End If
        End If

        If Me.mode = AutoTagMode.UpdateTags AndAlso Not Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Contains(mergeField) Then Return False
        ' The lyrics thread writes to the same file and list meanwhile, under the same lock.
        SyncLock tagsUpdated
            ' Compare and write happen under the list lock, so the lyrics thread cannot interleave
            ' between them. An identical value, compared by ordinal, is not recorded.
            If String.Compare(file(tag), value, StringComparison.Ordinal) = 0 Then Return False
            If Me.mode = AutoTagMode.UpdateTags AndAlso Settings.DialogWindowConfiguration.AutoTag.MissingFieldsOnly Then
                ' Blank-only mode: a value is added only to an empty field, and an empty value
                ' never clears anything.
                If file(tag).Length = 0 AndAlso value.Length > 0 Then
                    tagsUpdated.Add(tag)
                    file(tag) = value
                    Return True
                End If
                Return False
            End If
            If Me.mode = AutoTagMode.UpdateTags AndAlso Not Settings.DialogWindowConfiguration.AutoTag.UpdateFields.Contains(mergeField) Then Return False
            tagsUpdated.Add(tag)
            file(tag) = value
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs on the UI thread. Single-file panels, and index -1, use the message label. Otherwise
    ''' the row's status cell is replaced, or appended to when the text starts with "&amp;". For
    ''' example, "&amp; again" after "Updated" gives "Updated again". Display errors are swallowed.
    ''' </summary>
    Private Sub DisplayMessage(ByVal index As Integer, ByVal message As String)
        Try
            If Me.isSingleFileInteractive OrElse index = -1 Then
                Me.message.Text = message
            Else
                Me.fileList(index)(2).Text = If(message.Chars(0) <> "&"c, message, Me.fileList(index)(2).Text + message.Substring(1))
                Me.fileList.EnsureVisible(index)
                Me.fileList.InvalidateGridItem(index)
            End If
        Catch
            ' ignore
        End Try
    End Sub

    ''' <summary>
    ''' Like DisplayMessage, and also unticks the failed row. In single-file mode it resets the
    ''' close button text and cursor, since the run is over.
    ''' </summary>
    Private Sub DisplayErrorMessage(ByVal index As Integer, ByVal message As String)
        If Me.isSingleFileInteractive OrElse index = -1 Then
            Me.message.Text = message
            Me.closeButton.Text = Localisation.CloseValue
            Me.Cursor = Cursors.Default
        Else
            Me.fileList.ItemChecked(index) = False
            Me.fileList(index)(2).Text = If(message.Chars(0) <> "&"c, message, Me.fileList(index)(2).Text + message.Substring(1))
            Me.fileList.EnsureVisible(index)
            Me.fileList.InvalidateGridItem(index)
        End If
    End Sub

    ''' <summary>
    ''' After a preview, Start Over unlocks the template and returns to Preview without closing.
    ''' Otherwise the panel closes with Cancel, with FilesUpdatedCount set to -1 and SourceArtwork
    ''' cleared.
    ''' </summary>
    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.closeButton.Text = Localisation.GetTranslation("tTag.btn.StOv", "Start Over") Then
            Me.inferNaming.Enabled = True
            Me.inferNaming.Selector.Enabled = True
            Me.actionButton.Text = Localisation.GetTranslation("tTag.btn.Preview", "Preview")
            Me.closeButton.Text = Localisation.CloseValue
        Else
            Me.SourceArtwork = Nothing
            Me.FilesUpdatedCount = -1
            Me.OnPanelClosing(DialogResult.Cancel)
        End If
    End Sub

    ''' <summary>
    ''' The four steps a run may take. Only the UpdateTags path reads them.
    ''' </summary>
    Private Class Actions
        Public IdentifyTrack, RetrieveTags, RetrieveArtwork, RetrieveLyrics As Boolean
    End Class

    ''' <summary>
    ''' Genre and null-separated genre list for one album. Instances are shared between the cache
    ''' and the code that fills them.
    ''' </summary>
    Private Class GenreInformation
        Public Genre, GenreSplits As String
    End Class

    ''' <summary>
    ''' Cache entry for one album's picture. It keeps a copy of the picture without its bytes, while
    ''' the bytes live in a temp file that is read again on every access (if the file can't be
    ''' written, the copy keeps its bytes). A Nothing or empty source
    ''' is stored as no picture, which callers read as "the lookup already failed for this album".
    ''' The temp file belongs to the entry and is removed by Dispose, which the panel calls for
    ''' every cached entry when it is disposed.
    ''' </summary>
    Private Class AlbumPictureInformation
        Public SourceArtwork As ArtworkInformation
        Private tempPicture As Picture
        Private tempPictureUrl As Url = Url.Empty

        Public Sub New(ByVal sourcePicture As Picture, ByVal artworkSource As ArtworkInformation)
            Me.SourceArtwork = artworkSource
            If sourcePicture Is Nothing OrElse sourcePicture.Data.IsNothing Then
                Me.tempPicture = Nothing
            Else
                ' keep the full size image in a temp file
                Me.tempPicture = sourcePicture.Clone()
                Me.tempPictureUrl = FileLocation.GetTempUrl(".tmp")
                Try
                    ImagingHelper.Save(Me.tempPicture.Data, Me.tempPictureUrl)
                    Me.tempPicture.Data = Nothing
                Catch
                    ' ignore
                End Try
            End If
        End Sub

        Public Sub Dispose()
            If Not Me.tempPictureUrl.IsEmpty Then StorageManager.DeleteFile(Me.tempPictureUrl, True, True)
        End Sub

        Public ReadOnly Property Picture() As Picture
            Get
                If Me.tempPicture Is Nothing Then Return Nothing

                ' do not process on original picture - instead clone and load from temp
                Dim result As Picture = Me.tempPicture.Clone()
                ' If reading the temp file fails, the clone is returned without image data.
                If result.Data.IsNothing AndAlso Not Me.tempPictureUrl.IsEmpty Then
                    Try
                        result.Data = ImagingHelper.GetData(Me.tempPictureUrl)
                    Catch
                        ' ignore
                    End Try
                End If

                Return result
            End Get
        End Property
    End Class

    ''' <summary>
    ''' compares releases to return the one with the earliest year that is not Various Artists unless the album artist differs from the artist
    ''' </summary>
    Private Class ReleaseComparer
        Implements IComparer(Of WebServices.RequestResponse)
        Private albumArtist As String
        Private includeVariousArtists As Boolean

        ''' <summary>
        ''' The first argument is True when the file's album artist differs from its artist. The
        ''' name albumArtist holds the file's artist, used to prefer releases by that artist.
        ''' </summary>
        Public Sub New(ByVal includeVariousArtists As Boolean, ByVal albumArtist As String)
            Me.albumArtist = albumArtist
            Me.includeVariousArtists = includeVariousArtists
        End Sub

        ''' <summary>
        ''' Each release gets a sort key: 9999 for Various Artists, 9998 for a missing or
        ''' unparseable year, and the year plus 1000 for another artist. The first and last only
        ''' apply when Various Artists is not included. Example: "X" 2001 gives 2001, "Y" 1995 gives
        ''' 2995, so X's release sorts first.
        ''' </summary>
        Public Function Compare(ByVal item1 As WebServices.RequestResponse, ByVal item2 As WebServices.RequestResponse) As Integer Implements IComparer(Of WebServices.RequestResponse).Compare
            Dim year1, year2 As Integer
            If Not Me.includeVariousArtists AndAlso String.Compare(item1.Tags(TagCode.Artist), "Various Artists", StringComparison.OrdinalIgnoreCase) = 0 Then
                year1 = 9999
            ElseIf item1.Tags(TagCode.Year).Length = 0 OrElse Not Integer.TryParse(item1.Tags(TagCode.YearOnly), year1) Then
                ' missing year or invalid year set as 9998
                year1 = 9998
            ElseIf Not Me.includeVariousArtists AndAlso String.Compare(item1.Tags(TagCode.Artist), Me.albumArtist, StringComparison.OrdinalIgnoreCase) <> 0 Then
                year1 += 1000
            End If

            If Not Me.includeVariousArtists AndAlso String.Compare(item2.Tags(TagCode.Artist), "Various Artists", StringComparison.OrdinalIgnoreCase) = 0 Then
                year2 = 9999
            ElseIf item2.Tags(TagCode.Year).Length = 0 OrElse Not Integer.TryParse(item2.Tags(TagCode.YearOnly), year2) Then
                ' missing year or invalid year set as 9998
                year2 = 9998
            ElseIf Not Me.includeVariousArtists AndAlso String.Compare(item2.Tags(TagCode.Artist), Me.albumArtist, StringComparison.OrdinalIgnoreCase) <> 0 Then
                year2 += 1000
            End If

            ' Equal keys fall back to the album name, compared without regard to case, so ties
            ' still get a stable order.
            Return If(year1 <> year2, year1 - year2, String.Compare(item1.Tags(TagCode.Album), item2.Tags(TagCode.Album), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class
End Class
