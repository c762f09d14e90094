' Lets the user find text in one chosen field, or in every string and enum field, across a set of
' media files, preview each proposed change in a checked list, then write the checked changes
' back. actionButton_Click works in two modes picked by the button caption: Preview fills fileList
' and the index-aligned replaceWithList, and Apply Changes walks the checked rows, writes each
' value to its file and to the virtual files sharing its Url, then saves them all with one batch
' id. GetReplaceWith computes each new value by regex or by a literal loop, and returns Nothing
' when the text would not change. The search and replace histories live in parallel lists and are
' persisted as ChrW(1)-separated strings. The window is either collapsed (fixed height) or
' expanded to show results, and ResetWindow collapses it again.
Imports System.Text.RegularExpressions
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings

Friend NotInheritable Class TagSearchAndReplaceDialog
    Inherits Form

    ''' <summary>
    ''' Shared, so it is read from the saved settings once per process. TagCode.None selects the
    ''' every-field search. The preview loop reassigns it to each tag it tries, and
    ''' SaveSearchHistory sets it from fieldSelector again before each preview or apply.
    ''' </summary>
    Private Shared searchField As TagCode = DialogWindowConfiguration.SearchAndReplaceSettings.SearchField
    Private isInitialised As Boolean = False

    Private files As List(Of MediaFile)
    ''' <summary>
    ''' Every virtual file passed to Load, grouped by Url ignoring case. Applying a change to one
    ''' virtual file copies it to all files in its group.
    ''' </summary>
    Private virtualFiles As New Dictionary(Of Url, List(Of MediaFile))(UrlComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Parallel to the rows of fileList: entry i holds the tag and new value for row i. Apply
    ''' Changes looks it up by item.Index, so rows and entries must be added in the same order.
    ''' </summary>
    Private replaceWithList As New List(Of KeyValuePair(Of TagCode, String))
    ''' <summary>
    ''' minCollapsedSize is the scaled form size before the saved width is applied. collapsedSize is
    ''' the size after it, and ResetWindow returns the form to that size.
    ''' </summary>
    Private minCollapsedSize, collapsedSize As Size
    ''' <summary>
    ''' Height of fileList after FitHeight(5). It is added to the minimum form height while results
    ''' are shown.
    ''' </summary>
    Private minFilelistHeight As Integer
    ''' <summary>
    ''' Last expanded bounds, loaded from "sRpl.Bounds". An empty size means no expanded size was
    ''' saved, so the preview grows the panel by a default amount instead.
    ''' </summary>
    Private expandedBounds As Rectangle
    ''' <summary>
    ''' True from a preview that found matches until ResetWindow. While it is true, moves and
    ''' resizes persist the whole current bounds.
    ''' </summary>
    Private showResults As Boolean = False
    ''' <summary>
    ''' The five history lists are index-aligned. Entry i of historyReplaceWith and of the three
    ''' flag lists describe one saved entry, and the replaceWith combo holds the same entries in the
    ''' same order.
    ''' </summary>
    Private ReadOnly historySearchFor As New List(Of String)
    Private ReadOnly historyReplaceWith As New List(Of String)
    Private ReadOnly historyUseRegx As New List(Of Boolean)
    Private ReadOnly historyWholeWord As New List(Of Boolean)
    Private ReadOnly historyCaseCheck As New List(Of Boolean)

    Public Sub New()
        MyBase.New(True)

        mainPanel = New Panel
        searchForLabel = New Label
        searchFor = New ComboBox
        inFieldLabel = New Label
        fieldSelector = New ComboBox
        replaceWithLabel = New Label
        replaceWith = New ComboBox
        fileCountLabel = New Label
        changesWarning = New Label
        fileList = New ListView
        checkboxCol = New ListView.ColumnHeader
        filenameCol = New ListView.ColumnHeader
        fieldCol = New ListView.ColumnHeader
        beforeCol = New ListView.ColumnHeader
        afterCol = New ListView.ColumnHeader
        matchCaseCheck = New CheckBox
        matchWholeWordCheck = New CheckBox
        useRegEx = New CheckBox
        actionButton = New Button
        closeButton = New Button

        DisableControlsBox()
        SuspendLayout()
        Text = Localisation.GetTranslation("sRpl.frm.1C73F55E", "Search and Replace")

        mainPanel.SuspendLayout()
        mainPanel.ShowBorders = True
        mainPanel.Size = New Size(603, 183)
        mainPanel.TabIndex = 0

        fileCountLabel.AutoSize = False
        fileCountLabel.Bounds = New Rectangle(284, 141, 304, 15)
        fileCountLabel.TextAlign = ContentAlignment.MiddleRight
        changesWarning.Location = New Point(9, 180)
        changesWarning.Name = "changesWarning"
        changesWarning.Text = "The following changes will be made - Click the 'Apply Changes' button to commit the changes"
        ' Equal minimum and maximum widths keep the checkbox column at 21 pixels.
        checkboxCol.Text = ""
        checkboxCol.Width = 21
        checkboxCol.MaximumWidth = 21
        checkboxCol.MinimumWidth = 21
        filenameCol.Tag = "filenameCol"
        filenameCol.Text = "filename"
        filenameCol.Width = 161
        filenameCol.MaximumWidth = Display.GetFontScaledWidth(200)
        fieldCol.Text = ""
        fieldCol.Width = 80
        fieldCol.MaximumWidth = Display.GetFontScaledWidth(100)
        beforeCol.Text = ""
        beforeCol.Width = 150
        afterCol.Text = ""
        afterCol.Width = 151
        fileList.Columns = New ListView.ColumnHeader() {checkboxCol, filenameCol, fieldCol, beforeCol, afterCol}
        fileList.AllowColumnReorder = False
        fileList.AutoFit = False
        fileList.CheckBoxes = True
        fileList.Bounds = New Rectangle(9, 200, 582, 120)
        fileList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        fileList.SelectionMode = System.Windows.Forms.SelectionMode.None
        fileList.TabIndex = 0
        fileList.TabStop = False

        searchForLabel.Location = New Point(16, 19)
        searchForLabel.Name = "searchForLabel"
        searchForLabel.Text = "search for:"
        searchFor.Bounds = New Rectangle(87, 17, 255, 19)
        searchFor.TabIndex = 1

        inFieldLabel.Location = New Point(16, 43)
        inFieldLabel.Name = "inFieldLabel"
        inFieldLabel.Text = "in field:"
        fieldSelector.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        fieldSelector.Bounds = New Rectangle(87, 41, 148, 19)
        fieldSelector.MaxDropDownItems = 24
        fieldSelector.TabIndex = 2

        replaceWithLabel.Location = New Point(16, 67)
        replaceWithLabel.Name = "replaceWithLabel"
        replaceWithLabel.Text = "replace with:"
        replaceWith.Bounds = New Rectangle(87, 65, 255, 19)
        replaceWith.TabIndex = 3

        useRegEx.Location = New Point(16, 105)
        useRegEx.Name = "useRegEx"
        useRegEx.TabIndex = 4
        useRegEx.Text = "search criteria is a regular expression"

        matchCaseCheck.Location = New Point(16, 123)
        matchCaseCheck.Name = "matchCaseCheck"
        matchCaseCheck.TabIndex = 5
        matchCaseCheck.Text = "match case"
        matchWholeWordCheck.Location = New Point(16, 141)
        matchWholeWordCheck.Name = "matchWholeWordCheck"
        matchWholeWordCheck.TabIndex = 6
        matchWholeWordCheck.Text = "match whole word"

        ' Fills both combos from the saved history. searchFor.Text stays empty, so actionButton
        ' stays disabled until the user types.
        LoadSearchHistory()

        actionButton.Enabled = False
        actionButton.Bounds = New Rectangle(498, 36, 90, 21)
        actionButton.Name = "actionButton"
        actionButton.Padding = New Padding(0)
        actionButton.Text = "Preview"

        closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        closeButton.Bounds = New Rectangle(498, 10, 90, 21)
        closeButton.Text = Localisation.CloseValue

        mainPanel.Controls.AddRange(New System.Windows.Forms.Control() {useRegEx, fileCountLabel, changesWarning, fileList, matchWholeWordCheck, matchCaseCheck, replaceWith, fieldSelector, searchFor, replaceWithLabel, inFieldLabel, searchForLabel, actionButton, closeButton})
        ' Scaling runs before the client size is set, so every size captured below is in scaled
        ' units.
        mainPanel.ScaleToFont()
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Localisation.SetTranslatedValues("sRpl", mainPanel.Controls)

        ' While collapsed, the height is locked to its current value and only the width can
        ' change.
        MinimumSize = Size
        MaximumSize = New Size(Integer.MaxValue, Height)

        ' Captured before the saved width is applied, so it stays the smallest collapsed size.
        minCollapsedSize = Size
        expandedBounds = DialogStateSettings.GetValue(Of Rectangle)("sRpl.Bounds")
        ' Only the width is restored here. The saved height is used when results are shown.
        If Not expandedBounds.Size.IsEmpty Then Width = expandedBounds.Width

        collapsedSize = Size

        ' The five-row height is measured once here and then reused as the list's minimum height.
        fileList.FitHeight(5)
        minFilelistHeight = fileList.Height

        Me.Controls.Add(mainPanel)

        mainPanel.ResumeLayout(False)

        isInitialised = True
        If Not expandedBounds.IsEmpty Then
            Location = expandedBounds.Location
        Else
            Location = MusicBeeApplication.DefaultWindowLocation
        End If

        ' When the size still equals the minimum, the controls are refitted directly rather than
        ' through a size change.
        If Me.Size = MinimumSize Then RefitControls()
        SetBoundedLocation(Me, Me.Location, True)

        ResumeLayout()

        Me.AcceptButton = actionButton
        Me.CancelButton = closeButton
        ' Closing the form by any route other than an apply reports Cancel.
        DialogResult = DialogResult.Cancel

        ' Index 0 is the every-field entry, created with no Code set. searchFieldIndex stays 0
        ' when the saved field matches no entry added below.
        Dim anyField As New Field With {.DisplayTitle = Localisation.GetTranslation("AP.msg.AnFi", "Any Field")}
        Dim searchFieldIndex As Integer = 0
        fieldSelector.AddItem(anyField)

        ' Only string and enum fields are offered. HasLyrics and Genres are left out, and the
        ' AlbumArtist entry is retargeted so that choosing it searches and writes
        ' AlbumArtistTagged.
        For Each fieldItem In Fields.GetValues(FieldOperations.Update, True)
            If fieldItem.Type = DataType.String OrElse fieldItem.Type = DataType.Enum Then
                Select Case fieldItem.Code
                    Case TagCode.HasLyrics, TagCode.Genres
                        Continue For
                    Case TagCode.AlbumArtist
                        fieldItem.Code = TagCode.AlbumArtistTagged
                End Select

                ' ItemCount read before AddItem is the index this item is about to get. For
                ' example, with Any Field and two fields already added it is 3.
                If fieldItem.Code = searchField Then searchFieldIndex = fieldSelector.ItemCount
                fieldSelector.AddItem(fieldItem)
            End If
        Next
        fieldSelector.SelectedIndex = searchFieldIndex

        AddHandler searchFor.TextChanged, AddressOf searchFor_TextChanged
        AddHandler replaceWith.SelectedIndexChanged, AddressOf replaceWith_SelectedIndexChanged
        AddHandler useRegEx.CheckedChanged, AddressOf useRegEx_CheckedChanged
        AddHandler closeButton.Click, AddressOf closeButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
    End Sub

    ''' <summary>
    ''' Virtual files are grouped by Url before consolidation, so Apply Changes can still reach
    ''' every member of a group. The count shown is of the list passed in, not of the consolidated
    ''' list.
    ''' </summary>
    Public Sub Load(files As List(Of MediaFile))
        For Each file In files
            If file.IsVirtualFile Then
                Dim virtualFileList As List(Of MediaFile) = Nothing
                If Not virtualFiles.TryGetValue(file.Url, virtualFileList) Then
                    virtualFileList = New List(Of MediaFile)
                    virtualFiles.Add(file.Url, virtualFileList)
                End If
                virtualFileList.Add(file)
            End If
        Next

        Me.files = FileHelper.GetConsolidatedFiles(files)
        fileCountLabel.Text = StringHelper.GetCountPrompt(ItemType.File, files.Count) & Localisation.GetTranslation("sRpl.msg.sefose", " selected for search")
    End Sub

    Protected Overrides Sub OnLocationChanged(e As System.EventArgs)
        ' Skipped before the handle exists and while minimized, so positions set during
        ' construction and the minimized location are never saved.
        If Me.IsHandleCreated AndAlso WindowState <> FormWindowState.Minimized Then
            ' While collapsed, only the location is taken from the window; the size stays the
            ' expanded size.
            If showResults Then
                DialogStateSettings.SetValue("sRpl.Bounds", Bounds)
            Else
                DialogStateSettings.SetValue("sRpl.Bounds", New Rectangle(Location, expandedBounds.Size))
            End If
        End If
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged(invalidatedHorizontalArea As Rectangle, invalidatedVerticalArea As Rectangle)
        RefitControls()
    End Sub

    ''' <summary>
    ''' Stretches fileList to the panel, leaving a 23-pixel margin in width and 8 pixels below, and
    ''' right-aligns both buttons and the count label with the list. In results mode, the new width
    ''' becomes the collapsed width used by Start Over, and the bounds are saved as the expanded
    ''' bounds.
    ''' </summary>
    Private Sub RefitControls()
        mainPanel.Bounds = DefaultPanelBounds
        fileList.Size = New Size(mainPanel.Width - 23, mainPanel.Height - fileList.Top - 8)
        fileList.FitColumns()
        fileList.FitHeight(False)
        actionButton.Left = fileList.Right - actionButton.Width
        closeButton.Left = actionButton.Left
        fileCountLabel.Left = (fileList.Right - fileCountLabel.Width)
        If showResults Then
            collapsedSize.Width = Me.Width

            expandedBounds = Bounds
            DialogStateSettings.SetValue("sRpl.Bounds", expandedBounds)
        End If
        Invalidate()
    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        Cursor = Cursors.Default

        ' The caption reads "Start Over" only after a preview found matches. In every other state
        ' this button closes the dialog with Cancel.
        If closeButton.Text = Localisation.GetTranslation("sRpl.btn.StOv", "Start Over") Then
            ResetWindow()
        Else
            DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        ' Used only by the literal search. The regex path takes its case option from
        ' matchCaseCheck directly.
        Dim comparison As StringComparison = If(matchCaseCheck.Checked, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)

        ' Apply mode: the caption is set to "Apply Changes" only once a preview has rows to show.
        If actionButton.Text = Localisation.GetTranslation("sRpl.btn.ApCh", "Apply Changes") Then
            Cursor = Cursors.WaitCursor
            SaveSearchHistory()
            ' In every-field mode one file can have several rows, one per changed tag. The set
            ' makes sure each file joins the save lists once, while every checked row still writes
            ' its own change.
            Dim savedFiles As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
            Dim batchId As Integer = TagUndoManager.GetNextBatchId(Localisation.GetTranslation("Main.menu.SeanRe", "Search and Replace"))

            Dim savedFileInfo As New List(Of FileSaveInformation)
            Dim savedMediaFiles As New List(Of MediaFile)

            For i As Integer = 0 To fileList.ItemCount - 1
                Dim item As ListView.ListViewItem = fileList(i)
                If item.Checked Then
                    Dim file As MediaFile = DirectCast(item.Tag, MediaFile)

                    If savedFiles.Add(file.Url) Then
                        If Library.KeepOrganised Then AlbumArtworkManager.ThumbCache.DeletePicture(file, False)
                        savedMediaFiles.Add(file)
                        savedFileInfo.Add(New FileSaveInformation(file, batchId, True))
                    End If

                    ' The Genre and Composer values were computed from GenreSplits and
                    ' ComposerPeople when those hold data. So the multi-value tag gets the new
                    ' value, and the single tag is then set to the first value that GetTagValues
                    ' returns.
                    Dim change As KeyValuePair(Of TagCode, String) = replaceWithList(item.Index)
                    If change.Key = TagCode.Genre AndAlso file.TagHasValue(TagCode.GenreSplits) Then
                        file(TagCode.GenreSplits) = change.Value
                        file(TagCode.Genre) = file.GetTagValues(TagCode.Genre)(0)
                    ElseIf change.Key = TagCode.Composer AndAlso file.TagHasValue(TagCode.ComposerPeople) Then
                        file(TagCode.ComposerPeople) = change.Value
                        file(TagCode.Composer) = file.GetTagValues(TagCode.Composer)(0)
                    Else
                        file(change.Key) = change.Value
                    End If

                    Dim vFiles As List(Of MediaFile) = Nothing
                    ' Only a virtual file spreads its change. Each file in its Url group gets the
                    ' same multi-value handling as the file itself.
                    If file.IsVirtualFile AndAlso virtualFiles.TryGetValue(file.Url, vFiles) Then
                        For Each vFile In vFiles
                            If change.Key = TagCode.Genre AndAlso vFile.TagHasValue(TagCode.GenreSplits) Then
                                vFile(TagCode.GenreSplits) = change.Value
                                vFile(TagCode.Genre) = vFile.GetTagValues(TagCode.Genre)(0)
                            ElseIf change.Key = TagCode.Composer AndAlso vFile.TagHasValue(TagCode.ComposerPeople) Then
                                vFile(TagCode.ComposerPeople) = change.Value
                                vFile(TagCode.Composer) = vFile.GetTagValues(TagCode.Composer)(0)
                            Else
                                vFile(change.Key) = change.Value
                            End If
                        Next
                    End If
                End If
            Next

            ' All files are saved in one call after every row is written, each carrying the same
            ' batch id.
            FileManager.SaveFiles(savedFileInfo, True)

            MusicBeeApplication.OnNotifyFilesUpdated(savedMediaFiles, TagCode.None, False)
            ' Counts distinct files, not rows.
            fileCountLabel.Text = StringHelper.GetFilesUpdatedCount(savedMediaFiles.Count)
            ResetWindow()

            ' The search text is selected so the next search can be typed straight over it.
            searchFor.Focus()
            searchFor.Select(0, searchFor.Text.Length)
        Else
            ' The regex is tried once on a sample string so that a bad pattern or replacement
            ' shows its message and stops before any control is disabled or history is shown as
            ' changed.
            If useRegEx.Checked Then
                Try
                    Regex.Replace("test", searchFor.Text, replaceWith.Text, RegexOptions.None)
                Catch ex As Exception
                    ConfirmationDialog.ShowError(Localisation.GetTranslation("sRpl.msg.Navre", "No a valid regular expression:") & Environment.NewLine & ex.Message)
                    Return
                End Try
            End If

            ' Besides storing history, this sets searchField from fieldSelector, and the column
            ' layout and tag list below read it.
            SaveSearchHistory()
            searchFor.Enabled = False
            fieldSelector.Enabled = False
            replaceWith.Enabled = False
            useRegEx.Enabled = False
            matchCaseCheck.Enabled = False
            matchWholeWordCheck.Enabled = False
            actionButton.Enabled = False
            ' During the search the caption is Cancel, and clicking the button closes the dialog.
            closeButton.Text = Localisation.CancelValue

            Cursor = Cursors.WaitCursor

            fileList.BeginUpdate()

            ' Every-field mode shows the field column. A single field hides that column (width 0)
            ' and names the field in the before and after headers instead.
            If searchField = TagCode.None Then
                fieldCol.Width = Display.GetFontScaledWidth(100)
                beforeCol.Width = Display.GetFontScaledWidth(110)
                beforeCol.Text = ""
                afterCol.Text = ""
            Else
                fieldCol.Width = 0
                beforeCol.Width = Display.GetFontScaledWidth(160)
                beforeCol.Text = fieldSelector.Text
                afterCol.Text = fieldSelector.Text
            End If

            beforeCol.Text &= Localisation.GetTranslation("sRpl.msg. before", " before")
            afterCol.Text &= Localisation.GetTranslation("sRpl.msg. after", " after")
            ' The after column takes whatever client width the other four leave.
            afterCol.Width = fileList.ClientSize.Width - checkboxCol.Width - filenameCol.Width - fieldCol.Width - beforeCol.Width

            fileList.Clear()
            ' Repaints the emptied list before the file loop runs.
            Update()

            replaceWithList.Clear()

            Dim searchTags As TagCode()
            ' Every-field mode searches all updatable string and enum fields, including HasLyrics,
            ' Genres and AlbumArtist, which the selector leaves out or retargets. Artist also
            ' searches ArtistPeople.
            If searchField = TagCode.None Then
                Dim tags As New List(Of TagCode)

                For Each fieldItem In Fields.GetValues(FieldOperations.Update, True)
                    If fieldItem.Type = DataType.String OrElse fieldItem.Type = DataType.Enum Then tags.Add(fieldItem.Code)
                Next

                searchTags = tags.ToArray()

            ElseIf searchField = TagCode.Artist Then
                searchTags = {TagCode.Artist, TagCode.ArtistPeople}
            Else
                searchTags = {searchField}
            End If

            For i As Integer = 0 To files.Count - 1
                Dim file As MediaFile = files(i)

                ' Each tag whose value changes adds its own row, so one file can appear on several
                ' rows.
                For Each searchTag In searchTags
                    searchField = searchTag

                    ' A field with nothing stored reads as empty, not as the value computed in its
                    ' place (a sort title from the title), so only the fields holding the text change.
                    Dim value As String = If(file.TagHasValue(searchField), file(searchField), "")
                    ' shownReplacement holds a multi-value replacement in its "; " display form.
                    Dim replaceValue, shownReplacement As String
                    ' ArtistPeople stores several names separated by vbNullChar. The replacement
                    ' is computed on that raw form, and "; " is used only for display, so "A" &
                    ' vbNullChar & "B" is shown as "A; B".
                    If searchField = TagCode.ArtistPeople Then
                        value = file(TagCode.ArtistPeople).Replace(vbNullChar, "; ")
                        replaceValue = GetReplaceWith(file(TagCode.ArtistPeople), comparison)
                        ' Continue For skips the tag as soon as no change results.
                        If replaceValue Is Nothing Then Continue For
                        shownReplacement = replaceValue.Replace(vbNullChar, "; ")

                    ElseIf searchField = TagCode.Genre AndAlso file.TagHasValue(TagCode.GenreSplits) Then
                        value = file(TagCode.GenreSplits).Replace(vbNullChar, "; ")
                        replaceValue = GetReplaceWith(file(TagCode.GenreSplits), comparison)
                        If replaceValue Is Nothing Then Continue For
                        shownReplacement = replaceValue.Replace(vbNullChar, "; ")

                    ElseIf searchField = TagCode.Composer AndAlso file.TagHasValue(TagCode.ComposerPeople) Then
                        value = file(TagCode.ComposerPeople).Replace(vbNullChar, "; ")
                        replaceValue = GetReplaceWith(file(TagCode.ComposerPeople), comparison)
                        If replaceValue Is Nothing Then Continue For
                        shownReplacement = replaceValue.Replace(vbNullChar, "; ")

                    Else
                        ' A single-value field has no separate display form, so the row shows
                        ' replaceValue itself.
                        shownReplacement = Nothing
                        replaceValue = GetReplaceWith(value, comparison)
                    End If

                    If replaceValue IsNot Nothing Then
                        ' Row columns are: blank checkbox, relative filename, field title
                        ' (ArtistPeople is shown under Artists), old value and new value. The
                        ' MediaFile goes into the row's Tag for Apply Changes.
                        fileList.AddItem(New ListViewItemData({Nothing, FileHelper.GetRelativeFilename(file), Fields.GetDisplayTitle(If(searchField = TagCode.ArtistPeople, TagCode.Artists, searchField)), value, If(shownReplacement Is Nothing, replaceValue, shownReplacement)}, file, True))
                        ' Added right after its row, which keeps replaceWithList(item.Index)
                        ' aligned with the rows.
                        replaceWithList.Add(New KeyValuePair(Of TagCode, String)(searchField, replaceValue))
                    End If
                Next
            Next

            fileList.EndUpdate()
            Cursor = Cursors.Default

            ' With no matches the window stays collapsed and the controls are re-enabled for
            ' another try.
            If fileList.ItemCount = 0 Then
                ConfirmationDialog.ShowInformation(Localisation.GetTranslation("sRpl.msg.Nomafo", "No matches found."))
                ResetControls()
            Else
                ' Removing CancelButton and the button's DialogResult stops Escape and the close
                ' button from closing the form. closeButton_Click then performs Start Over,
                ' because the caption changes next.
                CancelButton = Nothing
                closeButton.DialogResult = System.Windows.Forms.DialogResult.None
                closeButton.Text = Localisation.GetTranslation("sRpl.btn.StOv", "Start Over")
                actionButton.Enabled = True
                actionButton.Text = Localisation.GetTranslation("sRpl.btn.ApCh", "Apply Changes")

                ' Lifts the collapsed height lock so the form can grow to show the list.
                Me.MaximumSize = Size.Empty

                ' Default growth is the five-row list height plus 25 scaled pixels. With saved
                ' bounds, the form instead takes the saved height, and extraHeight becomes the
                ' difference from the current height.
                Dim extraHeight As Integer = minFilelistHeight + Display.GetFontScaledHeight(25)
                Dim extraWidth As Integer = 0
                If Not expandedBounds.Size.IsEmpty Then
                    extraWidth = expandedBounds.Width - Me.Width
                    extraHeight = expandedBounds.Height - Me.Height
                    Me.Height = expandedBounds.Height
                Else
                    mainPanel.Size = New Size(mainPanel.Width + extraWidth, mainPanel.Height + extraHeight)
                End If
                showResults = True

                ' The expanded minimum keeps room for the five-row list below the collapsed
                ' controls.
                MinimumSize = New Size(minCollapsedSize.Width, minCollapsedSize.Height + minFilelistHeight + Display.GetFontScaledHeight(25))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the changed text, or Nothing when the text would stay the same. The regex path
    ''' replaces every match at once and compares ordinally to detect a change. The literal path
    ''' splices each match, then resumes searching right after the inserted text, so the replacement
    ''' is never searched again.
    ''' </summary>
    Private Function GetReplaceWith(value As String, comparison As StringComparison) As String
        If useRegEx.Checked Then
            Dim replaceValue As String = Regex.Replace(value, searchFor.Text, replaceWith.Text, If(matchCaseCheck.Checked, RegexOptions.None, RegexOptions.IgnoreCase))
            If String.CompareOrdinal(replaceValue, value) = 0 Then Return Nothing

            Return replaceValue
        End If

        ' Example: value "aXa", search "a", replace "bb", case-sensitive. The match at 0 gives
        ' "bbXa" and index 2. The match at 3 gives "bbXbb" and index 5, which reaches the length
        ' 5, so the loop returns "bbXbb".
        Dim occurances As Integer = 0
        Dim index As Integer = 0

        Do
            If matchWholeWordCheck.Checked Then
                index = StringHelper.IndexOfWord(value, searchFor.Text, index, comparison)
            Else
                index = value.IndexOf(searchFor.Text, index, comparison)
            End If

            If index = -1 Then
                ' A value with no match at all returns Nothing, so the caller adds no row for it.
                If occurances = 0 Then Return Nothing
                Return value
            End If

            value = value.Substring(0, index) & replaceWith.Text & value.Substring(index + searchFor.Text.Length)
            index += replaceWith.Text.Length
            ' Stops once the resume point reaches the end of the text, which also covers a
            ' replacement that ends the string.
            If index >= value.Length Then Return value

            occurances += 1
        Loop
    End Function

    ''' <summary>
    ''' Returns to collapsed mode. The height difference is taken before Size is restored, so the
    ''' panel shrinks by exactly the growth added for the results.
    ''' </summary>
    Private Sub ResetWindow()
        showResults = False
        actionButton.Text = Localisation.GetTranslation("sRpl.btn.Preview", "Preview")
        ResetControls()

        Dim extraHeight As Integer = Me.Height - collapsedSize.Height

        Me.Size = collapsedSize

        mainPanel.Height -= extraHeight
        MinimumSize = minCollapsedSize
        ' Setting MaximumSize to collapsedSize locks the height again.
        MaximumSize = collapsedSize
        Me.CancelButton = closeButton
        closeButton.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Undoes the disabling done at the start of a preview. It leaves the button captions and the
    ''' window size unchanged.
    ''' </summary>
    Private Sub ResetControls()
        searchFor.Enabled = True
        fieldSelector.Enabled = True
        replaceWith.Enabled = True
        useRegEx.Enabled = True
        matchCaseCheck.Enabled = True
        matchWholeWordCheck.Enabled = True
        actionButton.Enabled = True
        closeButton.Text = Localisation.CloseValue
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Regex and whole-word matching exclude each other: turning regex on clears and disables whole
    ''' word.
    ''' </summary>
    Private Sub useRegEx_CheckedChanged(sender As Object, e As EventArgs)
        matchWholeWordCheck.Enabled = Not useRegEx.Checked
        If useRegEx.Checked Then matchWholeWordCheck.Checked = False
    End Sub

    ''' <summary>
    ''' An empty search text keeps Preview disabled.
    ''' </summary>
    Private Sub searchFor_TextChanged(sender As Object, e As EventArgs)
        If searchFor.Text.Length = 0 Then
            actionButton.Enabled = False
        Else
            If Not actionButton.Enabled Then actionButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Choosing a replace history entry restores the three flags saved with it. This relies on the
    ''' combo items being in the same order as the history lists. useRegEx is set first because its
    ''' handler can clear whole word, which is then set from history.
    ''' </summary>
    Private Sub replaceWith_SelectedIndexChanged(sender As Object, e As EventArgs)
        useRegEx.Checked = historyUseRegx(replaceWith.SelectedIndex)
        matchWholeWordCheck.Checked = historyWholeWord(replaceWith.SelectedIndex)
        matchCaseCheck.Checked = historyCaseCheck(replaceWith.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Each replace entry is its text followed by three T/F characters: regex, whole word, match
    ''' case. For example, "fooTFT" gives "foo" with regex on, whole word off and case matching on.
    ''' </summary>
    Private Sub LoadSearchHistory()
        historySearchFor.Clear()
        historyReplaceWith.Clear()
        historyUseRegx.Clear()
        historyWholeWord.Clear()
        historyCaseCheck.Clear()

        If DialogWindowConfiguration.SearchAndReplaceSettings.SearchForHistory IsNot Nothing Then
            For Each value In DialogWindowConfiguration.SearchAndReplaceSettings.SearchForHistory.Split(ChrW(1))
                historySearchFor.Add(value)
                searchFor.AddItem(value)
            Next
        End If

        If DialogWindowConfiguration.SearchAndReplaceSettings.ReplaceWithHistory IsNot Nothing Then
            For Each value In DialogWindowConfiguration.SearchAndReplaceSettings.ReplaceWithHistory.Split(ChrW(1))
                Dim replaceText As String = value.Substring(0, value.Length - 3)
                historyReplaceWith.Add(replaceText)
                replaceWith.AddItem(replaceText)
                historyUseRegx.Add(value(value.Length - 3) = "T"c)
                historyWholeWord.Add(value(value.Length - 2) = "T"c)
                historyCaseCheck.Add(value(value.Length - 1) = "T"c)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Moves the current text to the front of its history, removing any earlier copy, and persists
    ''' at most the first 10 entries. For example, [a, b, c] with search b becomes [b, a, c]. The
    ''' in-memory lists are not trimmed, and each combo is rebuilt from the full list.
    ''' </summary>
    Private Sub SaveSearchHistory()
        Dim buffer As New System.Text.StringBuilder(4096)
        If searchFor.Text.Length > 0 Then
            Dim existingIndex As Integer = historySearchFor.IndexOf(searchFor.Text)
            If existingIndex <> -1 Then historySearchFor.RemoveAt(existingIndex)
            historySearchFor.Insert(0, searchFor.Text)
            Dim lastHistoryIndex As Integer = historySearchFor.Count - 1
            If lastHistoryIndex >= 10 Then lastHistoryIndex = 9

            For i As Integer = 0 To lastHistoryIndex
                buffer.Append(historySearchFor(i))
                If i < lastHistoryIndex Then buffer.Append(ChrW(1))
            Next

            DialogWindowConfiguration.SearchAndReplaceSettings.SearchForHistory = buffer.ToString()

            searchFor.Clear()
            searchFor.AddItems(historySearchFor.ToArray())

            searchFor.Text = historySearchFor(0)
        End If

        ' Updated even when the search text is empty, so searchField always follows the selector
        ' at preview or apply time.
        searchField = DirectCast(fieldSelector.SelectedItem, Field).Code
        DialogWindowConfiguration.SearchAndReplaceSettings.SearchField = searchField

        ' An existing entry is moved to the front together with its flags, so the four lists stay
        ' index-aligned.
        If replaceWith.Text.Length > 0 Then
            Dim existingIndex As Integer = historyReplaceWith.IndexOf(replaceWith.Text)
            If existingIndex <> -1 Then
                historyReplaceWith.RemoveAt(existingIndex)
                historyUseRegx.RemoveAt(existingIndex)
                historyWholeWord.RemoveAt(existingIndex)
                historyCaseCheck.RemoveAt(existingIndex)
            End If
            historyReplaceWith.Insert(0, replaceWith.Text)
            historyUseRegx.Insert(0, useRegEx.Checked)
            historyWholeWord.Insert(0, matchWholeWordCheck.Checked)
            historyCaseCheck.Insert(0, matchCaseCheck.Checked)

            Dim lastHistoryIndex As Integer = historyReplaceWith.Count - 1
            If lastHistoryIndex >= 10 Then lastHistoryIndex = 9

            ' The same builder is emptied and reused for the replace history string.
            buffer.Length = 0

            ' Each replace entry is written as its text followed by three T/F flag characters,
            ' which is the layout LoadSearchHistory reads back.
            For i As Integer = 0 To lastHistoryIndex
                buffer.Append(historyReplaceWith(i))
                buffer.Append(If(historyUseRegx(i), "T", "F"))
                buffer.Append(If(historyWholeWord(i), "T", "F"))
                buffer.Append(If(historyCaseCheck(i), "T", "F"))
                If i < lastHistoryIndex Then buffer.Append(ChrW(1))
            Next

            DialogWindowConfiguration.SearchAndReplaceSettings.ReplaceWithHistory = buffer.ToString()

            replaceWith.Clear()
            replaceWith.AddItems(historyReplaceWith.ToArray())

            replaceWith.Text = historyReplaceWith(0)
        End If
    End Sub
End Class
