' Shows the raw tag fields of one media file, or the distinct fields of several files that share a
' tag format, in an editable grid, and writes the result back. A Load overload picks the source
' tag format, InitialiseTabs sets up the format tabs and the filter, and LoadTab reads the tags
' into grid rows whose Tag is a TagValuePair. Edits, deletions, additions made through the nested
' NewTagEditPanel form, checks and moves all go through SetChanged. SaveFiles turns the grid back
' into a full tag list per file and saves all files in one batch. Whether files is Nothing decides
' between single-file and multi-file behaviour everywhere.
Imports System.IO
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend NotInheritable Class TagInspectorPanel
    Inherits Controls.DesignerPanel

    ''' <summary>
    ''' Owning dialog: its title shows the file name, its accept and cancel buttons map to this
    ''' panel's buttons, and its position places the add-tag form.
    ''' </summary>
    Private ReadOnly parentDialog As TagInspectorDialog

    ''' <summary>
    ''' Set at the end of LoadTab and never cleared, so SetChanged ignores events raised before the
    ''' first load has filled the grid.
    ''' </summary>
    Private isLoadCompleted As Boolean = False
    ''' <summary>
    ''' True once anything is edited; OnFormClosing prompts only while it is set. LoadTab, a
    ''' successful save and the close button clear it.
    ''' </summary>
    Private isChanged As Boolean = False

    ''' <summary>
    ''' Load(MediaFile) sets file and clears files, and Load(list) does the reverse, so files IsNot
    ''' Nothing is the multi-file test used by LoadTab, SaveFiles and the add button.
    ''' </summary>
    Private file As MediaFile
    Private files As IList(Of MediaFile)
    ''' <summary>
    ''' Container tag format. It drives the tab labels, the display names built in
    ''' TryGetTagNameAndValue and the mapping offered by the add-tag form. The format tabs switch it
    ''' between Id3 and Ape.
    ''' </summary>
    Private sourceTagFormat As FileTagFormats
    ''' <summary>
    ''' Format passed to GetFileTags when reading and saved as UpdatedTagsFormat. It stays None when
    ''' the file has no tag format with its own tab.
    ''' </summary>
    Private formatFilter As TagFormat = TagFormat.None
    ''' <summary>
    ''' Lookups from the most recent LoadTab, passed to NewTagEditPanel as name suggestions.
    ''' </summary>
    Private loadedTags As HashSet(Of TagLookup)

    ''' <summary>
    ''' The column order fixes the sub-item indexes used everywhere: 0 check box, 1 display name, 2
    ''' raw tag id, 3 value, 4 load order, 5 original value.
    ''' </summary>
    Private ReadOnly checkedCol As New ListView.ColumnHeader()
    Private ReadOnly fieldIdCol As New ListView.ColumnHeader()
    Private ReadOnly fieldNameCol As New ListView.ColumnHeader()
    Private ReadOnly fieldValueCol As New ListView.ColumnHeader()
    Private ReadOnly indexCol As New ListView.ColumnHeader()
    Private ReadOnly origFieldValueCol As New ListView.ColumnHeader()

    ''' <summary>
    ''' Orders rows by display name without regard to case, breaking ties by load order, so repeated
    ''' fields keep the order they were read in. For example, two ARTIST rows with indexes "3" and
    ''' "7" give 3 - 7 = -4, so row 3 comes first.
    ''' </summary>
    Private NotInheritable Class ItemSorter : Inherits Comparer(Of ListViewItemData)
        Public Overloads Overrides Function Compare(ByVal item1 As ListViewItemData, ByVal item2 As ListViewItemData) As Integer
            Dim result As Integer = String.Compare(item1.Values(1), item2.Values(1), StringComparison.OrdinalIgnoreCase)
            If result = 0 Then result = CInt(item1.Values(4)) - CInt(item2.Values(4))
            Return result
        End Function
    End Class
    ''' <summary>
    ''' Id is the tag name as stored in the file, and Name is the upper-case display name. ToString
    ''' returns Name, so combo box items show the display name.
    ''' </summary>
    Private NotInheritable Class TagLookup
        Public Id As String
        Public Name As String
        Public Code As TagCode
        Public Value As String

        Public Sub New(ByVal id As String, ByVal tagName As String, ByVal tagCode As TagCode, ByVal value As String)
            Me.Id = id
            Name = tagName
            Code = tagCode
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
    ''' <summary>
    ''' Sorts the add-tag suggestions by display name, ignoring case.
    ''' </summary>
    Private NotInheritable Class TagLookupComparer : Inherits Comparer(Of TagLookup)
        Public Overloads Overrides Function Compare(tag1 As TagLookup, tag2 As TagLookup) As Integer
            Return String.Compare(tag1.Name, tag2.Name, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

#Region "Initialisation"
    ''' <summary>
    ''' Builds the columns, applies translations and font scaling, places the rating note under the
    ''' grid, and then wires every handler. Layout is suspended while sizes change. The check column
    ''' is set to 20 px here, and each Load overload resets it.
    ''' </summary>
    Public Sub New(ByVal parent As TagInspectorDialog)
        Me.parentDialog = parent
        Me.SuspendLayout()
        InitializeComponent()

        checkedCol.Width = 20
        checkedCol.MaximumWidth = 20
        checkedCol.MinimumWidth = 20
        fieldNameCol.Tag = "fieldNameCol"
        fieldNameCol.Text = "Name"
        fieldNameCol.Width = 139
        fieldIdCol.Tag = "fieldIdCol"
        fieldIdCol.Text = "Tag Code"
        fieldIdCol.Width = 115
        fieldValueCol.Tag = "fieldValueCol"
        fieldValueCol.Text = "Value"
        fieldValueCol.Width = 199
        ' Zero maximum widths keep the load index and the original value columns hidden and stop
        ' them from being widened. They still carry data for ItemSorter and SaveFiles.
        indexCol.Width = 0
        indexCol.MaximumWidth = 0
        origFieldValueCol.Width = 0
        origFieldValueCol.MaximumWidth = 0
        tagGrid.Columns = New ListView.ColumnHeader() {checkedCol, fieldNameCol, fieldIdCol, fieldValueCol, indexCol, origFieldValueCol}

        Localisation.SetTranslatedValues("tIns", Controls)

        ScaleToFont()
        If Display.IsHighDpi Then Height += Display.DpiScaledPx(4)

        tagGrid.FitHeight(True)

        ' The rating note sits 4 scaled pixels below the grid; LoadTab shows it only when a rating
        ' is present on an ID3 file.
        ratingMessage.Location = New Point(tagGrid.Left, tagGrid.Bottom + Display.DpiScaledPx(4))
        ratingMessage.Font = Fonts.Small
        ratingMessage.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        Me.ResumeLayout()

        ' Enter triggers the save button and Escape triggers the close button.
        parent.AcceptButton = actionButton
        parent.CancelButton = closeButton

        AddHandler format1.Click, AddressOf format1_Click
        AddHandler format2.Click, AddressOf format2_Click
        AddHandler format3.Click, AddressOf format3_Click
        AddHandler tagGrid.DrawItem, AddressOf tagGrid_DrawItem
        AddHandler tagGrid.KeyDown, AddressOf tagGrid_KeyDown
        AddHandler tagGrid.ItemCheck, AddressOf tagGrid_ItemCheck
        AddHandler tagGrid.SelectedIndexChanged, AddressOf tagGrid_SelectedIndexChanged
        AddHandler tagGrid.BeforeEdit, AddressOf tagGrid_BeforeEdit
        AddHandler tagGrid.AfterEdit, AddressOf tagGrid_AfterEdit
        AddHandler addButton.Paint, AddressOf addButton_Paint
        AddHandler addButton.Click, AddressOf addButton_Click
        AddHandler editButton.Paint, AddressOf editButton_Paint
        AddHandler editButton.Click, AddressOf editButton_Click
        AddHandler deleteButton.Paint, AddressOf deleteButton_Paint
        AddHandler deleteButton.Click, AddressOf deleteButton_Click
        AddHandler moveUpButton.Paint, AddressOf moveUpButton_Paint
        AddHandler moveUpButton.Click, AddressOf moveUpButton_Click
        AddHandler moveDownButton.Paint, AddressOf moveDownButton_Paint
        AddHandler moveDownButton.Click, AddressOf moveDownButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
    End Sub

    ''' <summary>
    ''' Keeps the grid 58 scaled pixels narrower than the panel (23 + 35), for example 542 px for a
    ''' 600 px panel at 100 %. The side buttons sit in a column 8 px to the right of the grid. The
    ''' close button's right edge lines up with the grid, and the save button sits 10 px to its
    ''' left.
    ''' </summary>
    Protected Overrides Sub OnLayoutSizeChanged()
        Invalidate(tagGrid.Bounds)
        tagGrid.Width = Width - Display.DpiScaledPx(23) - Display.DpiScaledPx(35)
        tagGrid.FitColumns()
        addButton.Left = tagGrid.Right + Display.DpiScaledPx(8)
        editButton.Left = addButton.Left
        deleteButton.Left = addButton.Left
        moveDownButton.Left = addButton.Left
        moveUpButton.Left = addButton.Left
        closeButton.Left = tagGrid.Right + 1 - actionButton.Width
        actionButton.Left = closeButton.Left - actionButton.Width - Display.DpiScaledPx(10)
    End Sub

    ''' <summary>
    ''' ID3 files get three tabs: format1 labelled ID3v1, format2 checked, with the filter set to
    ''' ID3v2, and format3 shown. Every other format gets a single labelled tab. Of these, only APE
    ''' sets a filter; the rest read with TagFormat.None.
    ''' </summary>
    Private Sub InitialiseTabs()
        If sourceTagFormat = FileTagFormats.Id3 Then
            format1.Text = "ID3v1"
            format2.Visible = True
            format2.Checked = True
            format3.Visible = True
            formatFilter = TagFormat.Id3V2
        Else
            formatFilter = TagFormat.None
            Select Case sourceTagFormat
                Case FileTagFormats.Ape
                    format1.Text = "APEv2"
                    formatFilter = TagFormat.Ape2
                Case FileTagFormats.Id3
                    formatFilter = TagFormat.Id3V2
                    format1.Text = "ID3v2"
                Case FileTagFormats.Mpeg4
                    format1.Text = "MPEG4"
                Case FileTagFormats.VorbisComment
                    format1.Text = "Vorbis Comments"
                Case FileTagFormats.Wma
                    format1.Text = "Windows Media"
                Case FileTagFormats.Wave
                    format1.Text = "Wave"
            End Select
            format1.Checked = True
            format2.Visible = False
            format3.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Single-file mode: every row is saved, so the check column is hidden. With no file or a
    ''' missing file, the format and filter stay None, adding is disabled, and LoadTab still runs so
    ''' the grid is emptied.
    ''' </summary>
    Public Sub Load(ByVal file As MediaFile)
        formatFilter = TagFormat.None
        Me.file = file
        files = Nothing

        ' tagGrid_DrawItem draws check boxes only while column 0 has a width, so a zero width also
        ' removes them from painting.
        checkedCol.Width = 0
        checkedCol.MaximumWidth = 0
        checkedCol.MinimumWidth = 0
        tagGrid.FitColumns()

        If file Is Nothing Then
            sourceTagFormat = FileTagFormats.None
            parentDialog.Text = Localisation.GetTranslation("tIns.msg.TNfs", "Tags: No file selected")
            ratingMessage.Visible = False
            addButton.Enabled = False
        ElseIf Not file.Exists Then
            sourceTagFormat = FileTagFormats.None
            parentDialog.Text = String.Format(Localisation.GetTranslation("tIns.msg.T(nl", "Tags: {0} (file not located)"), file.Url.Filename)
            ratingMessage.Visible = False
            addButton.Enabled = False
        Else
            sourceTagFormat = Media.File.GetTagFormatFromUrl(file.Url)
            ' An APE tag on the file overrides the format derived from its URL, so such files open
            ' on the APEv2 tab.
            If file.TagVersion = TagFormat.Ape2 Then sourceTagFormat = FileTagFormats.Ape
            InitialiseTabs()
            parentDialog.Text = String.Format(Localisation.GetTranslation("tIns.msg.Ta0", "Tags: {0}"), file.Url.Filename)
        End If

        LoadTab(formatFilter)
    End Sub
    ''' <summary>
    ''' Multi-file mode shows the check column because only checked rows are saved. Returns False
    ''' after showing an error at the first file whose format differs. For example, an ID3 file
    ''' followed by a file with an APE tag gives Ape &lt;&gt; Id3. In that case files is already set
    ''' but the grid is left untouched. An empty list passes the check with format None and loads an
    ''' empty grid.
    ''' </summary>
    Public Function Load(ByVal files As IList(Of MediaFile)) As Boolean
        sourceTagFormat = FileTagFormats.None
        file = Nothing
        Me.files = files

        parentDialog.Text = Localisation.GetTranslation("Tag.msg.MuFi", "Multiple Files")
        checkedCol.Width = Display.DpiScaledPx(20)
        checkedCol.MaximumWidth = Display.DpiScaledPx(20)
        checkedCol.MinimumWidth = Display.DpiScaledPx(20)
        tagGrid.FitColumns()

        For Each currentFile As MediaFile In files
            Dim fileTagFormat = Media.File.GetTagFormatFromUrl(currentFile.Url)
            If currentFile.TagVersion = TagFormat.Ape2 Then fileTagFormat = FileTagFormats.Ape
            ' sourceTagFormat is None on the first pass, so the first file sets the format the
            ' others must match.
            If sourceTagFormat <> FileTagFormats.None AndAlso fileTagFormat <> sourceTagFormat Then
                ConfirmationDialog.ShowError(Localisation.GetTranslation("tIns.msg.Tsfnhstf", "The selected files need to have the same tag format"))
                Return False
            End If
            sourceTagFormat = fileTagFormat
        Next

        InitialiseTabs()
        LoadTab(formatFilter)
        Return True
    End Function
#End Region

#Region "Saving"
    ''' <summary>
    ''' Called while the host form closes. It asks only when there are unsaved changes, with Cancel
    ''' as the default. Cancel keeps the form open, Yes saves and keeps it open if the save is
    ''' declined, and No closes without saving.
    ''' </summary>
    Public Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If Not isChanged Then Exit Sub
        Dim result = ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, _
                Localisation.GetTranslation("tIns.msg.Oomvhbc-dy", "One or more values has been changed - do you want to save the changes?"), _
                MessageBoxButtons.YesNoCancel, _
                DialogResult.Cancel)
        If result = DialogResult.Cancel Then
            e.Cancel = True
        ElseIf result = DialogResult.Yes AndAlso Not SaveFiles() Then
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Returns False only when the read-only prompt is declined. This happens before any list is
    ''' built or file written. Otherwise it builds a complete replacement tag list for each file and
    ''' saves all files in one call.
    ''' </summary>
    Private Function SaveFiles() As Boolean
        Dim activeFiles As IList(Of MediaFile)
        If files IsNot Nothing Then
            activeFiles = files
        Else
            activeFiles = New MediaFile() {file}
        End If

        ' Only one prompt is shown: once accepted, later read-only files are unlocked without
        ' asking. Declining at the first one leaves every attribute unchanged.
        Dim haveAskedAboutReadOnly = False
        For Each currentFile As MediaFile In activeFiles
            If currentFile.IsFileWriteProtected Then
                If Not haveAskedAboutReadOnly Then
                    If ConfirmationDialog.ShowPrompt(Me.Text, MessageBoxIcon.Question, _
                            Localisation.GetTranslation("Tag.msg.Tfirodyws", "Read-only file detected - do you still want to save the changes and update the file"), _
                            MessageBoxButtons.YesNo, _
                            DialogResult.Yes) <> DialogResult.Yes Then Return False
                End If
                ' Clears only the ReadOnly bit and keeps the file's other attributes.
                Win32.NativeIO.File.SetAttributes(currentFile.Url, Win32.NativeIO.File.GetAttributes(currentFile.Url, False) And (Not FileAttributes.ReadOnly), False)
                haveAskedAboutReadOnly = True
            End If
        Next

        ' Every file in this save shares one batch id from TagUndoManager, labelled with the
        ' translated Tag Inspector name.
        Dim batchId = TagUndoManager.GetNextBatchId(Localisation.GetTranslation("Tag.menu.TaIn", "Tag Inspector"))
        Dim information As New List(Of FileSaveInformation)
        Dim hasDeletedCue = False

        'clone files so Media library entries dont get changed when file is playing
        For Each currentFile As MediaFile In activeFiles
            currentFile = currentFile.Clone()
            ' Playback of this file is stopped before its tags are rewritten.
            If Player.IsFilePlaying(currentFile, True) Then PlayManager.StopNow(False)
            ' tags is the full list written to the file. hiddenTags collects the codes already
            ' present, so ID3v1 values with those codes are not appended later.
            Dim tags As New List(Of TagValuePair)
            Dim hiddenTags As New List(Of TagCode)
            ' Single-file mode writes every row in grid order, including deleted rows whose value
            ' is Nothing. The move buttons therefore decide the write order.
            If files Is Nothing Then
                For i = 0 To tagGrid.ItemCount - 1
                    Dim tag = CType(tagGrid(i).Tag, TagValuePair)
                    ' Credit-list values are shown in normalised form (see TryGetTagNameAndValue);
                    ' for ID3v2 they are converted back with SetNormalisedArtistCreditList before
                    ' writing.
                    If formatFilter = TagFormat.Id3V2 Then
                        If tag.Code = TagCode.MusicianCredits OrElse IsCreditList(tag.Name) Then tag.Value = Media.File.Tagging.SetNormalisedArtistCreditList(CStr(tag.Value))
                    End If
                    tags.Add(tag)
                    hiddenTags.Add(tag.Code)
                Next
            Else
                ' Multi-file mode uses only checked rows. Each is keyed by upper-case raw name,
                ' NUL, and the row's original value. Each file tag that matches a key is replaced
                ' in place by that row; other file tags are kept, and unmatched rows are appended.
                ' Example: a row ARTIST edited from "A" to "B" against a file with ARTIST "A" and
                ' TITLE "T" gives [ARTIST "B", TITLE "T"]. A file whose ARTIST is "C" keeps "C"
                ' and also gets ARTIST "B" appended.
                Dim inspectorTagLookups As New List(Of String)
                Dim inspectorTags As New List(Of TagValuePair)
                For i = 0 To tagGrid.ItemCount - 1
                    Dim item = tagGrid(i)
                    If Not item.Checked Then Continue For
                    Dim tag = CType(item.Tag, TagValuePair)
                    If formatFilter = TagFormat.Id3V2 Then
                        If tag.Code = TagCode.MusicianCredits OrElse IsCreditList(tag.Name) Then tag.Value = Media.File.Tagging.SetNormalisedArtistCreditList(CStr(tag.Value))
                    End If
                    inspectorTags.Add(tag)
                    inspectorTagLookups.Add(tag.Name.ToUpper() & ChrW(0) & item(5).Text) '(sub-item #5 holds original field value)
                Next
                For Each tag As TagValuePair In Media.File.GetFileTags(currentFile.Url, formatFilter, False)
                    ' Only string-valued tags take part in the merge; the loop passes over the
                    ' others.
                    If Not TypeOf tag.Value Is String Then Continue For
                    Dim found = False
                    ' The key normalises credit lists the same way LoadTab did, so it equals the
                    ' original value held in sub-item 5.
                    Dim compareFieldValue = tag.Name.ToUpper() & ChrW(0) & If(tag.Code = TagCode.MusicianCredits OrElse IsCreditList(tag.Name), Media.File.Tagging.GetNormalisedArtistCreditList(CStr(tag.Value)), CStr(tag.Value))
                    ' A match is removed from both lists, so repeated fields with equal values
                    ' pair off one to one.
                    For i = inspectorTagLookups.Count - 1 To 0 Step -1
                        If String.Compare(inspectorTagLookups(i), compareFieldValue, StringComparison.Ordinal) <> 0 Then Continue For
                        found = True
                        tags.Add(inspectorTags(i))
                        inspectorTags.RemoveAt(i)
                        inspectorTagLookups.RemoveAt(i)
                        Exit For
                    Next
                    If Not found Then tags.Add(tag)
                    hiddenTags.Add(tag.Code)
                Next
                For Each tag As TagValuePair In inspectorTags
                    tags.Add(tag)
                    hiddenTags.Add(tag.Code)
                Next
            End If
            ' For ID3v2 saves, the file's ID3v1 tags are appended unless a tag with the same code
            ' is already in the list.
            If formatFilter = TagFormat.Id3V2 Then
                Using tagStream As Stream = StorageManager.OpenReadStream(currentFile.Url, FileOptions.None)
                    For Each tag As TagValuePair In Media.File.Tagging.Id3.ReadId3V1Tags(tagStream, True)
                        If hiddenTags.Contains(tag.Code) Then Continue For
                        tags.Add(tag)
                    Next
                End Using
            End If
            ' Looks only at the first cue-sheet entry. An empty or deleted value drops the file
            ' from the cue-sheet cache and raises a content-invalidated notice after saving.
            For i = 0 To tags.Count - 1
                If tags(i).Code = TagCode.FileCueSheet Then
                    If Not String.IsNullOrEmpty(CStr(tags(i).Value)) Then Exit For
                    hasDeletedCue = True
                    CueSheetManager.RemoveCueSheetFromCache(currentFile)
                    Exit For
                End If
            Next
            ' Saves the clone, with the full tag list and the format the tags were read in.
            Dim saveInfo = New FileSaveInformation(currentFile, batchId, True)
            saveInfo.ShowFilesUpdatedCount = True
            saveInfo.UpdatedTags = tags
            saveInfo.UpdatedTagsFormat = formatFilter
            information.Add(saveInfo)
        Next

        ' All files are written in this one call, after every list is ready.
        FileManager.SaveFiles(information, False)

        If hasDeletedCue Then MusicBeeMain.OnNotifyContentInvalidated(Nothing)
        Return True
    End Function

#End Region
#Region "Tabs"
    ''' <summary>
    ''' Rebuilds the grid for the given filter. One file gives one row per named string tag. Several
    ''' files give one row per distinct raw-name-and-value pair across the existing files. For
    ''' example, ALBUM values "X", "X" and "Y" give two rows. Rows are then sorted with ItemSorter
    ''' and isChanged is cleared, so switching tabs drops pending edits. On a read error the cursor
    ''' is restored and the exception is rethrown.
    ''' </summary>
    Private Sub LoadTab(ByVal formatFilter As TagFormat)
        Me.formatFilter = formatFilter
        Cursor = Cursors.WaitCursor
        tagGrid.BeginUpdate()
        tagGrid.Clear()

        Dim hasRatingField = False
        Dim items As New List(Of ListViewItemData)()
        Dim inspectorTags As New List(Of TagLookup)

        loadedTags = New HashSet(Of TagLookup)

        Try
            If files Is Nothing Then
                If file IsNot Nothing AndAlso file.Exists Then
                    ' The rating note applies only to ID3 files whose Rating is not -1.
                    hasRatingField = file.Rating <> -1 AndAlso sourceTagFormat = FileTagFormats.Id3
                    For Each tag As TagValuePair In Media.File.GetFileTags(file.Url, formatFilter, False)
                        Dim tagName As String = Nothing, value As String = Nothing
                        If Not TryGetTagNameAndValue(tag, tagName, value) Then Continue For
                        Dim lookup As New TagLookup(tag.Name, tagName, tag.Code, value)
                        inspectorTags.Add(lookup)
                        loadedTags.Add(lookup)
                    Next
                End If
            Else
                ' Ordinal key of raw name, NUL and normalised value; the NUL keeps name and value
                ' apart when they are joined.
                Dim consolidated As New HashSet(Of String)(StringComparer.Ordinal)
                For Each currentFile As MediaFile In files
                    If currentFile.Exists Then
                        If currentFile.Rating <> -1 AndAlso sourceTagFormat = FileTagFormats.Id3 Then hasRatingField = True
                        For Each tag As TagValuePair In Media.File.GetFileTags(currentFile.Url, formatFilter, False)
                            Dim tagName As String = Nothing, value As String = Nothing
                            If Not TryGetTagNameAndValue(tag, tagName, value) Then Continue For
                            Dim key As String = tag.Name & ChrW(0) & value
                            If consolidated.Contains(key) Then Continue For
                            consolidated.Add(key)
                            Dim lookup As New TagLookup(tag.Name, tagName, tag.Code, value)
                            inspectorTags.Add(lookup)
                            loadedTags.Add(lookup)
                        Next
                    End If
                Next
            End If
        Catch fne As Exception When TypeOf fne Is FileNotFoundException OrElse TypeOf fne Is DirectoryNotFoundException
            ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Fnfael", "File not found at expected location"))
            Cursor = Cursors.Default
            Throw
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
            Cursor = Cursors.Default
            Throw
        End Try
        ratingMessage.Visible = hasRatingField

        For Each lookup In inspectorTags
            ' The load index is taken from items.Count before sorting, which is what lets
            ' ItemSorter keep read order for equal names. Sub-item 5 keeps the value as read, for
            ' matching in SaveFiles. The TagValuePair in Tag is what editing changes and saving
            ' reads.
            items.Add(New ListViewItemData({"", lookup.Name, lookup.Id, lookup.Value, items.Count.ToString(), lookup.Value}, New TagValuePair(lookup.Id, lookup.Code, lookup.Value)))
        Next

        items.Sort(New ItemSorter())
        tagGrid.AddItems(items.ToArray())

        addButton.Enabled = files IsNot Nothing OrElse (file IsNot Nothing AndAlso file.Exists)
        tagGrid.EndUpdate()
        editButton.Enabled = False
        deleteButton.Enabled = False
        ' The close button reads Close until SetChanged relabels it Cancel.
        closeButton.Text = Localisation.CloseValue
        Cursor = Cursors.Default
        isChanged = False
        isLoadCompleted = True
    End Sub
    ''' <summary>
    ''' Credit-list fields: IPLS and TIPL must match exactly, and the two TXXX credit names match in
    ''' any case.
    ''' </summary>
    Private Function IsCreditList(ByVal tagName As String) As Boolean
        Return String.Compare(tagName, "IPLS", StringComparison.Ordinal) = 0 OrElse String.Compare(tagName, "TIPL", StringComparison.Ordinal) = 0 OrElse String.Compare(tagName, "TXXX/MUSICIANCREDITS", StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(tagName, "TXXX/MUSICIANCREDITSLIST", StringComparison.OrdinalIgnoreCase) = 0
    End Function

    ''' <summary>
    ''' Returns False for tags with no name or a non-string value, and such tags get no row. Custom
    ''' tags use a configured mapping id if one exists. Otherwise, on ID3, the "TXXX/" prefix is
    ''' removed, so "TXXX/MOOD" shows as "MOOD". ReplayGain and people tags on ID3 lose their first
    ''' five characters. Known fields use their field display title. Every name is upper-cased.
    ''' </summary>
    Private Function TryGetTagNameAndValue(ByVal tag As TagValuePair, ByRef tagName As String, ByRef value As String) As Boolean
        If tag.Name Is Nothing OrElse Not TypeOf tag.Value Is String Then Return False
        value = CStr(tag.Value)
        If tag.Code = TagCode.MusicianCredits OrElse IsCreditList(tag.Name) Then value = Media.File.Tagging.GetNormalisedArtistCreditList(value)
        Select Case tag.Code
            Case TagCode.OtherTags
                Dim customMapping = Media.File.Tagging.CustomTags.GetTagMapping(tag.Name, sourceTagFormat)
                If customMapping IsNot Nothing Then
                    tagName = customMapping.Id
                ElseIf sourceTagFormat = FileTagFormats.Id3 AndAlso tag.Name.StartsWith("TXXX/", StringComparison.OrdinalIgnoreCase) Then
                    tagName = tag.Name.Substring(5)
                Else
                    tagName = tag.Name
                End If
            Case TagCode.FileReplayGain, TagCode.ArtistPeople
                If sourceTagFormat <> FileTagFormats.Id3 Then
                    tagName = tag.Name
                Else
                    tagName = tag.Name.Substring(5)
                End If
            Case Else
                tagName = Fields.GetDisplayTitle(tag.Code)
        End Select

        tagName = tagName.ToUpper()
        Return True
    End Function

    ''' <summary>
    ''' Does nothing until the first load completes. After that it marks the panel changed, enables
    ''' saving and relabels the close button Cancel.
    ''' </summary>
    Private Sub SetChanged()
        If Not isLoadCompleted Then Exit Sub
        isChanged = True
        actionButton.Enabled = True
        closeButton.Text = Localisation.CancelValue
    End Sub

#End Region

#Region "Event handlers: Panel"
    ''' <summary>
    ''' With the ID3 tabs shown and a filter already set, this tab switches reading to ID3v1.
    ''' Otherwise it reloads with the current filter.
    ''' </summary>
    Private Sub format1_Click(ByVal sender As Object, ByVal e As EventArgs)
        If formatFilter <> TagFormat.None AndAlso format2.Visible Then
            formatFilter = TagFormat.Id3v1
            sourceTagFormat = FileTagFormats.Id3
        End If
        LoadTab(formatFilter)
    End Sub
    Private Sub format2_Click(ByVal sender As Object, ByVal e As EventArgs)
        formatFilter = TagFormat.Id3V2
        sourceTagFormat = FileTagFormats.Id3
        LoadTab(formatFilter)
    End Sub
    Private Sub format3_Click(ByVal sender As Object, ByVal e As EventArgs)
        formatFilter = TagFormat.Ape2
        sourceTagFormat = FileTagFormats.Ape
        LoadTab(formatFilter)
    End Sub

    ''' <summary>
    ''' Fills the background and draws the check box only when column 0 is visible. Rows whose value
    ''' is Nothing are drawn in a faded colour unless selected. Only the name, id and value columns
    ''' are drawn.
    ''' </summary>
    Private Sub tagGrid_DrawItem(ByVal sender As Object, ByVal e As ListViewDrawItemEventArgs)
        Dim renderer As ColorElement = e.Colors
        renderer.FillRectangle(e.Graphics, e.Bounds)

        Dim item = tagGrid(e.ItemIndex)
        If tagGrid.Columns(0).Width > 0 Then tagGrid.DrawCheckBox(e.Graphics, item(0).Bounds, e.ItemIndex)

        Dim foreColor = e.Colors.ForeColor
        If CType(item.Tag, TagValuePair).Value Is Nothing AndAlso e.ItemIndex <> tagGrid.SelectedIndex Then
            renderer = e.Colors
            foreColor = renderer(0.4)
        End If
        For i = 1 To 3
            TextRendering.DrawText(e.Graphics, item(i).Text, Fonts.Default, foreColor, item(i).Bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.LeftAndRight, TextTrimStyle.EndEllipsis)
        Next
    End Sub

    Private Sub tagGrid_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Delete AndAlso tagGrid.SelectedIndex <> -1 Then DeleteSelectedItem()
    End Sub
    ''' <summary>
    ''' Checking or unchecking any row counts as a change, since it decides what a multi-file save
    ''' includes.
    ''' </summary>
    Private Sub tagGrid_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        SetChanged()
    End Sub

    Private Sub tagGrid_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If tagGrid.SelectedIndex = -1 Then
            editButton.Enabled = False
            deleteButton.Enabled = False
            moveDownButton.Enabled = False
            moveUpButton.Enabled = False
        Else
            editButton.Enabled = True
            deleteButton.Enabled = True
            moveDownButton.Enabled = True
            moveUpButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Only the value column can be edited. Non-string values are locked, except Nothing (a deleted
    ''' row), which starts editing from empty text instead of the deleted label.
    ''' </summary>
    Private Sub tagGrid_BeforeEdit(ByVal sender As Object, ByVal e As EditEventArgs)
        Dim item = CType(e.Item, ListView.ListViewItem)
        If e.ColumnIndex <> 3 Then
            e.Cancel = True
            Exit Sub
        End If
        If Not TypeOf CType(item.Tag, TagValuePair).Value Is String Then
            If CType(item.Tag, TagValuePair).Value Is Nothing Then
                e.InputControl.Text = ""
            Else
                e.Cancel = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stores the new text in the row's TagValuePair and the value column. It also checks the row
    ''' so a multi-file save includes it.
    ''' </summary>
    Private Sub tagGrid_AfterEdit(ByVal sender As Object, ByVal e As EditEventArgs)
        If Not e.Cancel AndAlso e.IsChanged Then
            SetChanged()
            Dim item = CType(e.Item, ListView.ListViewItem)
            item.Checked = True
            Dim tag As TagValuePair = CType(item.Tag, TagValuePair)
            tag.Value = e.TextAfter
            item.Tag = tag
            item(3).Text = e.TextAfter
            tagGrid.InvalidateGridItem(e.ItemIndex)
        End If
    End Sub

    Private Sub addButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' The "+" is centred: x = (button width - text width) \ 2 + 1, y = 3.
        TextRenderer.DrawText(e.Graphics, "+", Fonts.Default, New Point((addButton.Width - TextRenderer.MeasureText("+", Fonts.Default).Width) \ 2 + 1, 3), addButton.PaintedForeColor)
    End Sub
    ''' <summary>
    ''' Opens the add-tag form offset (130, 160) from the dialog. On OK it builds a new row. For
    ''' ID3, Wave and Aiff custom names, TXXX/ is added to the id.
    ''' </summary>
    Private Sub addButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using newTagEditor As New NewTagEditPanel(New Point(parentDialog.Left + 130, parentDialog.Top + 160))
            newTagEditor.Load(loadedTags, sourceTagFormat)
            If newTagEditor.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            SetChanged()
            Dim id = newTagEditor.TagId
            ' ID3 custom tags (also those of the ID3 chunk of a Wave or Aiff file) are stored as
            ' TXXX frames, except names already in COMM/ or USLT/ form.
            If (sourceTagFormat = FileTagFormats.Id3 OrElse sourceTagFormat = FileTagFormats.Wave OrElse sourceTagFormat = FileTagFormats.Aiff) AndAlso newTagEditor.TagCode = TagCode.OtherTags AndAlso Not newTagEditor.TagName.StartsWith("COMM/", StringComparison.OrdinalIgnoreCase) AndAlso Not newTagEditor.TagName.StartsWith("USLT/", StringComparison.OrdinalIgnoreCase) Then id = "TXXX/" & id

            ' The load index is the current item count, and the original value equals the new
            ' value. In multi-file mode, such a row replaces a file tag only where the file
            ' already holds that name and value; in other files it is appended.
            Dim newItemData As New ListViewItemData({"", newTagEditor.TagName, id, newTagEditor.TagValue, tagGrid.ItemCount.ToString(), newTagEditor.TagValue}, New TagValuePair(id, newTagEditor.TagCode, newTagEditor.TagValue), True)

            ' Inserts after the last row whose name sorts at or before the new name. For example,
            ' with ALBUM, ARTIST and TITLE, the name COMPOSER skips TITLE, stops at ARTIST (index
            ' 1) and is inserted at 2. If every name sorts after it, the loop inserts nothing and
            ' the row goes to the top.
            Dim newPosition As Integer = 0
            For i = tagGrid.ItemCount - 1 To 0 Step -1
                If String.Compare(tagGrid(i)(1).Text, newTagEditor.TagName, StringComparison.OrdinalIgnoreCase) > 0 Then Continue For
                newPosition = i + 1
                tagGrid.Insert(newPosition, newItemData)
                Exit For
            Next
            If newPosition = 0 Then tagGrid.Insert(0, newItemData)
            tagGrid.SelectedIndex = newPosition
            tagGrid.EnsureVisible(newPosition)
            tagGrid.InvalidateGrid()
        End Using
    End Sub

    ''' <summary>
    ''' Draws three 2×2 dots 4 px apart at y 13, centred on the button, shifted 1 px left when
    ''' themed buttons are used.
    ''' </summary>
    Private Sub editButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Using brush = New SolidBrush(editButton.PaintedForeColor)
            Dim dotsLeft = (editButton.Width - Display.DpiScaledPx(8)) \ 2
            If Not Settings.CurrentTheme.Settings.UseNativeButtons Then dotsLeft -= 1
            e.Graphics.FillRectangle(brush, New Rectangle(dotsLeft, Display.DpiScaledPx(13), Display.DpiScaledPx(2), Display.DpiScaledPx(2)))
            e.Graphics.FillRectangle(brush, New Rectangle(dotsLeft + Display.DpiScaledPx(4), Display.DpiScaledPx(13), Display.DpiScaledPx(2), Display.DpiScaledPx(2)))
            e.Graphics.FillRectangle(brush, New Rectangle(dotsLeft + Display.DpiScaledPx(8), Display.DpiScaledPx(13), Display.DpiScaledPx(2), Display.DpiScaledPx(2)))
        End Using
    End Sub
    Private Sub editButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim index = tagGrid.SelectedIndex
        ' Starts editing the value column, which goes through tagGrid_BeforeEdit.
        If index <> -1 Then tagGrid.EditItem(index, 3)
    End Sub

    Private Sub deleteButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        TextRenderer.DrawText(e.Graphics, "-", Fonts.Bold, New Point((deleteButton.Width - TextRenderer.MeasureText("-", Fonts.Bold).Width) \ 2 + 1, Display.DpiScaledPx(3)), deleteButton.PaintedForeColor)
    End Sub
    Private Sub deleteButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        DeleteSelectedItem()
    End Sub
    ''' <summary>
    ''' Marks the row instead of removing it. The value becomes Nothing, the row is checked and
    ''' labelled deleted, so SaveFiles still sends it. The selection moves to the next row unless
    ''' this is the last one.
    ''' </summary>
    Private Sub DeleteSelectedItem()
        Dim index = tagGrid.SelectedIndex
        If index = -1 Then Exit Sub
        SetChanged()
        Dim item = tagGrid(index)
        Dim tagPair = CType(item.Tag, TagValuePair)
        tagPair.Value = Nothing
        item.Checked = True
        item.Tag = tagPair
        item(3).Text = Localisation.GetTranslation("tIns.msg.<deleted>", "<deleted>")
        If index < tagGrid.ItemCount - 1 Then index += 1
        tagGrid.SelectedIndex = index
        tagGrid.EnsureVisible(index)
        tagGrid.InvalidateGrid()
    End Sub

    Private Sub moveUpButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        e.Graphics.DrawImage(If(moveUpButton.CurrentButtonState <> ButtonState.MouseOver, ImageGallery.MoveUp, ImageGallery.MoveUpHighlight), Display.GetDpiScaledPoint(4, 3))
    End Sub
    ''' <summary>
    ''' Does nothing for the first row or with no selection. The row is rebuilt one place higher.
    ''' The order matters only to a single-file save, because LoadTab sorts again.
    ''' </summary>
    Private Sub moveUpButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim selectedIndex = tagGrid.SelectedIndex
        If selectedIndex <= 0 Then Exit Sub
        SetChanged()
        Dim movedItem = tagGrid(selectedIndex).ToItemData()
        tagGrid.RemoveAt(selectedIndex)
        tagGrid.Insert(selectedIndex - 1, movedItem)
        tagGrid.SelectedIndex = selectedIndex - 1
        tagGrid.EnsureVisible(selectedIndex - 1)
        tagGrid.InvalidateGrid()
    End Sub

    Private Sub moveDownButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        e.Graphics.DrawImage(If(moveDownButton.CurrentButtonState <> ButtonState.MouseOver, ImageGallery.MoveDown, ImageGallery.MoveDownHighlight), Display.GetDpiScaledPoint(4, 3))
    End Sub
    ''' <summary>
    ''' Does nothing for the last row or with no selection; otherwise it mirrors the move up.
    ''' </summary>
    Private Sub moveDownButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim selectedIndex = tagGrid.SelectedIndex
        If selectedIndex = -1 OrElse selectedIndex >= tagGrid.ItemCount - 1 Then Exit Sub
        SetChanged()
        Dim movedItem = tagGrid(selectedIndex).ToItemData()
        tagGrid.RemoveAt(selectedIndex)
        tagGrid.Insert(selectedIndex + 1, movedItem)
        tagGrid.SelectedIndex = selectedIndex + 1
        tagGrid.EnsureVisible(selectedIndex + 1)
        tagGrid.InvalidateGrid()
    End Sub

    ''' <summary>
    ''' isChanged is cleared before closing so OnFormClosing does not prompt again. If the read-only
    ''' prompt is declined, the panel stays open.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Cursor = Cursors.WaitCursor
        If SaveFiles() Then
            isChanged = False
            OnPanelClosing(DialogResult.OK)
        Else
            Cursor = Cursors.Default
        End If
    End Sub
    ''' <summary>
    ''' Clears isChanged first, so closing discards edits without a prompt.
    ''' </summary>
    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        isChanged = False
        OnPanelClosing(DialogResult.Cancel)
    End Sub

#End Region

#Region "Add Tag"
    ''' <summary>
    ''' Modal form for choosing a tag name and value. After OK, addButton_Click reads the public
    ''' TagId, TagName, TagCode and TagValue fields.
    ''' </summary>
    Private NotInheritable Class NewTagEditPanel : Inherits Form
        Public TagId As String
        Public TagName As String
        Public TagCode As TagCode
        Public TagValue As String

        Private sourceTagFormat As FileTagFormats
        ''' <summary>
        ''' Latches True on the first WM_PAINT and is never reset.
        ''' </summary>
        Private clientPaintStarted As Boolean = False

        Private ReadOnly tagNameLabel As New Controls.Label()
        Private ReadOnly nameSelector As New Controls.ComboBox()
        Private ReadOnly tagValueLabel As New Controls.Label()
        Private ReadOnly value As New Controls.TextBox()
        Private ReadOnly actionButton As New Controls.Button()
        Private ReadOnly closeButton As New Controls.Button()

        Public Sub New(ByVal location As Point)
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
            SuspendLayout()
            ' The 333×182 size is scaled to the font, and AutoScaleMode is None because each
            ' control is scaled by ScaleToFont below.
            Bounds = New Rectangle(location, Display.GetFontScaledSize(New Size(333, 182)))
            AutoScaleMode = Windows.Forms.AutoScaleMode.None
            FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            ControlBox = False
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            BackColor = Settings.CurrentTheme.Colors.InputPanel.Default.BackColor

            tagNameLabel.Location = New Point(17, 23)
            tagNameLabel.Text = Localisation.GetTranslation("tIns.msg.tana", "tag name:")

            nameSelector.Bounds = New Rectangle(16, 40, 300, 19)
            nameSelector.AutoCompleteMode = AutoCompleteMode.Append
            nameSelector.MaxDropDownItems = 8
            nameSelector.TabIndex = 1

            tagValueLabel.Location = New Point(17, 72)
            tagValueLabel.Text = Localisation.GetTranslation("tIns.msg.tava", "tag value:")

            value.Bounds = New Rectangle(16, 89, 300, 20)
            value.TabIndex = 2


            actionButton.DialogResult = DialogResult.Cancel
            actionButton.Bounds = New Rectangle(154, 146, 75, 21)
            actionButton.Text = Localisation.GetTranslation("Main.btn.Update", "Update")

            closeButton.Bounds = New Rectangle(241, 146, 75, 21)
            closeButton.DialogResult = DialogResult.Cancel
            closeButton.Text = Localisation.CancelValue

            Controls.AddRange(New Control() {tagNameLabel, nameSelector, tagValueLabel, value, actionButton, closeButton})
            ' Every added control is cast to Win32Control, so any control placed here must be one.
            For Each c As Win32Control In Controls
                c.ScaleToFont()
            Next
            CancelButton = closeButton
            ResumeLayout()
            ActiveControl = nameSelector

            AddHandler actionButton.Click, AddressOf actionButton_Click
            AddHandler closeButton.Click, AddressOf closeButton_Click
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' The border is drawn after default non-client painting and is told whether client
            ' painting has begun yet.
            If m.Msg = Win32.WM_PAINT Then clientPaintStarted = True
            MyBase.WndProc(m)
            If m.Msg = Win32.WM_NCPAINT Then Win32.DrawBorder(m, Me, Not clientPaintStarted)
        End Sub

        ''' <summary>
        ''' Collects name suggestions from configured custom names, then loaded tags, then the
        ''' format's tag mapping. Names are compared without case and the first source to add a name
        ''' wins. For example, MOOD present both as a configured name and as a loaded tag keeps the
        ''' configured entry, whose value is Nothing. The list is sorted by name.
        ''' </summary>
        Public Sub Load(ByVal loadedTags As HashSet(Of TagLookup), ByVal tagFormat As FileTagFormats)
            sourceTagFormat = tagFormat

            Dim inspectorTags As New List(Of TagLookup)
            Dim consolidated As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            'specially configured custom tags:
            For Each inspectorTagName In Settings.TaggingSettings.MetaData.CustomTagInspectorNames
                If Not consolidated.Add(inspectorTagName) Then Continue For
                ' Configured names use the upper-cased name as both id and display name, with code
                ' OtherTags.
                inspectorTags.Add(New TagLookup(inspectorTagName.ToUpper(), inspectorTagName.ToUpper(), TagCode.OtherTags, Nothing))
            Next

            'loaded tags:
            For Each lookup In loadedTags
                If Not consolidated.Add(lookup.Name) Then Continue For
                inspectorTags.Add(lookup)
            Next

            ' Only ID3, Vorbis, MPEG4 and APE have a mapping; other formats offer only configured
            ' and loaded names.
            Dim formatTags As List(Of TagValuePair) = Nothing
            Select Case sourceTagFormat
                Case FileTagFormats.Id3
                    formatTags = Media.File.Tagging.Id3.GetTagMapping()
                Case FileTagFormats.VorbisComment
                    formatTags = Media.File.Tagging.VorbisComments.GetTagMapping()
                Case FileTagFormats.Mpeg4
                    formatTags = Media.File.Tagging.Mpeg.GetTagMapping()
                Case FileTagFormats.Ape
                    formatTags = Media.File.Tagging.ApeV2.GetTagMapping()
            End Select

            If formatTags IsNot Nothing Then
                For Each formatLookup In formatTags
                    ' The mapping pair's value becomes the stored id, and its upper-cased name
                    ' becomes the display name.
                    Dim lookup As New TagLookup(CStr(formatLookup.Value), formatLookup.Name.ToUpper(), formatLookup.Code, "")
                    If Not consolidated.Add(lookup.Name) Then Continue For
                    inspectorTags.Add(lookup)
                Next
            End If

            inspectorTags.Sort(New TagLookupComparer())
            nameSelector.BeginUpdate()
            nameSelector.AddItems(inspectorTags.ToArray())
            nameSelector.EndUpdate()
        End Sub

        ''' <summary>
        ''' An empty name leaves the form open. On ID3, "LYRICS/xx" becomes USLT with a three-letter
        ''' language: "LYRICS/DE" becomes "de", then "de  ", then "de ", giving "USLT/de ".
        ''' "LYRICS/" alone becomes "eng". "COMMENT/xx" gives "COMM/xx", and "COMMENT/" alone gives
        ''' "COMM". Names without the slash fall through to the lookup below.
        ''' </summary>
        Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            TagId = nameSelector.Text.Trim().ToUpper()
            If TagId.Length = 0 Then Exit Sub
            TagName = TagId
            TagCode = TagCode.OtherTags
            If sourceTagFormat = FileTagFormats.Id3 Then
                If TagId.StartsWith("LYRICS/", StringComparison.OrdinalIgnoreCase) Then
                    TagCode = TagCode.Lyrics
                    Dim lang = TagId.Substring(7).ToLower()
                    If lang.Length = 0 Then
                        lang = "eng"
                    ElseIf lang.Length < 3 Then
                        lang &= "  "
                        lang = lang.Substring(0, 3)
                    End If
                    TagId = "LYRICS"
                    TagName = "USLT/" & lang
                ElseIf TagId.StartsWith("COMMENT/", StringComparison.OrdinalIgnoreCase) Then
                    TagCode = TagCode.Comment
                    Dim lang = TagId.Substring(8)
                    If lang.Length = 0 Then
                        TagName = "COMM"
                    Else
                        TagName = "COMM/" & lang
                    End If
                    TagId = "COMMENT"
                End If
            End If

            ' A name already in the list takes its id and code from that entry. A new name is
            ' added to the configured custom names so it is offered next time.
            If TagCode = TagCode.OtherTags Then
                Dim existingLookupFound = False
                For i = 0 To nameSelector.ItemCount - 1
                    Dim lookup = CType(nameSelector(i), TagLookup)
                    If String.Compare(lookup.Name, TagName, StringComparison.OrdinalIgnoreCase) <> 0 Then Continue For
                    existingLookupFound = True
                    TagId = lookup.Id
                    TagCode = lookup.Code
                    Exit For
                Next
                If Not existingLookupFound Then Settings.TaggingSettings.MetaData.CustomTagInspectorNames.Add(TagId)
            End If

            ' The value may be empty; the caller takes it as entered.
            TagValue = value.Text
            DialogResult = DialogResult.OK
            Close()
        End Sub
        Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            DialogResult = DialogResult.Cancel
            Close()
        End Sub
    End Class
#End Region

End Class
