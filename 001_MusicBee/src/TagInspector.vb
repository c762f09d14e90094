' Shows every tag field of one media file, or the merged fields of several files with one tag
' format, in an editable grid, and writes changes back as a batch. LoadFile or LoadFiles sets the
' file type and the format options, then LoadTags reads fields into rows; the format option
' handlers also reload through LoadTags. Edits, additions from the nested dialog, removals and
' moves only change rows and call SetDirty, and nothing is written until the save method builds
' one change record per file for a background batch. Each row carries a SelectionItem with header,
' tag code and value, plus hidden cells holding its read order and the value as first read, which
' the save path uses to match edits back to file tags.
Imports MusicBee.Media

Partial Friend NotInheritable Class TagInspector

#Region "Variables"
    ''' <summary>
    ''' Stays False until the first LoadTags completes, so SetDirty ignores every event raised
    ''' before then and the OK button cannot be switched on early.
    ''' </summary>
    Private isLoaded As Boolean = False
    ''' <summary>
    ''' The load methods set either singleFile or selectedFiles and clear the other; LoadTags and
    ''' the save method choose their file list by testing selectedFiles first.
    ''' </summary>
    Private singleFile As MediaFile
    Private selectedFiles As IList(Of MediaFile)
    ''' <summary>
    ''' Decides which format options, field lists and key prefixes apply; it is None when the single
    ''' file is missing or unreadable.
    ''' </summary>
    Private currentFileType As FileType
    ''' <summary>
    ''' The format passed to the reader and the writer; on ID3v2 files the option handlers can
    ''' switch it between ID3v1, ID3v2 and APEv2.
    ''' </summary>
    Private currentTagFormat As TagFormats = TagFormats.None
    Private existingTags As HashSet(Of TagEntry) ' fields that are already in the files
    ''' <summary>
    ''' Form height as laid out, taken before the constructor adds the large-scale padding.
    ''' </summary>
    Private baseHeight As Integer

    ' table columns
    Private ReadOnly checkColumn As New GridControlBase.ListColumn
    Private ReadOnly tagCodeColumn As New GridControlBase.ListColumn
    Private ReadOnly nameColumn As New GridControlBase.ListColumn
    Private ReadOnly valueColumn As New GridControlBase.ListColumn
    ''' <summary>
    ''' These two columns get zero width in the constructor; they hold the row's read order and the
    ''' value as read from the file, used for sorting and for matching edits on save.
    ''' </summary>
    Private ReadOnly indexColumn As New GridControlBase.ListColumn
    Private ReadOnly originalValueColumn As New GridControlBase.ListColumn
#End Region


#Region "Constructor"
    ''' <summary>
    ''' Builds the six grid columns, applies translations and theming, then wires the handlers; the
    ''' column order set here fixes the cell indexes used throughout: 0 check, 1 name, 2 tag code, 3
    ''' value, 4 index, 5 original value.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' setup table
        checkColumn.SetInset(CheckBoxControl2.TextInset)
        nameColumn.Id = "fieldNameCol"
        nameColumn.Text = "Name"
        nameColumn.Size = 139
        tagCodeColumn.Id = "fieldIdCol"
        tagCodeColumn.Text = "Tag Code"
        tagCodeColumn.Size = 115
        valueColumn.Id = "fieldValueCol"
        valueColumn.Text = "Value"
        valueColumn.Size = 199
        ' A MinSize of zero lets these columns stay fully collapsed while their cell text is still
        ' kept.
        indexColumn.Size = 0
        indexColumn.MinSize = 0
        originalValueColumn.Size = 0
        originalValueColumn.MinSize = 0
        tagGrid.Columns = {checkColumn, nameColumn, tagCodeColumn, valueColumn, indexColumn, originalValueColumn}

        Localiser.ApplyTranslations("tIns", Controls)

        ResizeAndTheme()

        ' Taken after ResizeAndTheme and before the large-scale padding below, so it records the
        ' unpadded height.
        baseHeight = Height
        If DisplayScale.IsLargeScale() Then
            Height += DisplayScale.ScaleTable(4)
        End If

        ' setup top section
        formatLabel.Position = New Point(tagGrid.LeftEdge, tagGrid.BottomEdge + DisplayScale.ScaleTable(4))
        formatLabel.Font = Fonts.SmallFont
        formatLabel._themeSet.TextColor = BarImageRenderer.SkinColors.Palette.DimText
        okButton.ApplyButtonType(ArrangeMode.Confirm)
        cancelButton.ApplyButtonType(ArrangeMode.Cancel)

        ' set handlers
        AddHandler primaryTagOption.Click, AddressOf PrimaryTagOption_Click
        AddHandler id3v2Option.Click, AddressOf Id3v2Option_Click
        ' Choosing APEv2 sets both the format and the file type to Ape2 before reloading, so name
        ' lookups and the add dialog then treat the rows as APE fields.
        AddHandler apeTagOption.Click,
            Sub(sender As Object, e As EventArgs)
                currentTagFormat = TagFormats.Ape2
                currentFileType = FileType.Ape2
                LoadTags(currentTagFormat)
            End Sub
        tagGrid.AddRowPaintHandler(AddressOf TagGrid_RowPaint)
        tagGrid.AddKeyDownHandler(AddressOf TagGrid_KeyDown)
        tagGrid.AddItemCheckHandler(AddressOf TagGrid_ItemCheck)
        tagGrid.AddSelectionChangedHandler(AddressOf TagGrid_SelectionChanged)
        ' Only the value column, index 3, can be edited. Rows whose value is not a string are
        ' blocked unless the value is Nothing, as on rows marked removed; those open with an empty
        ' editor instead of the removed placeholder text.
        tagGrid.AddBeginEditHandler(
            Sub(sender As Object, e As SelectionEventArgs)
                Dim row As GridControlBase.GridRow = DirectCast(e._item, GridControlBase.GridRow)
                If e._targetIndex <> 3 Then
                    e._isHandled = True
                    Return
                End If
                If Not TypeOf DirectCast(row.GetData(), SelectionItem).Tag Is String Then
                    If DirectCast(row.GetData(), SelectionItem).Tag IsNot Nothing Then
                        e._isHandled = True
                        Return
                    End If
                    e._sourceControl.Text = ""
                End If
            End Sub)
        ' Commits only when the edit was not flagged handled and _isChecked is set: the new text
        ' goes into the row's SelectionItem and cell 3, and the row is flagged modified for the
        ' save method, while cell 5 keeps the value as read for matching.
        tagGrid.AddEndEditHandler(
            Sub(sender As Object, e As SelectionEventArgs)
                If Not e._isHandled AndAlso e._isChecked Then
                    SetDirty(True)
                    Dim row As GridControlBase.GridRow = DirectCast(e._item, GridControlBase.GridRow)
                    row.SetModified(True)
                    Dim tag As SelectionItem = DirectCast(row.GetData(), SelectionItem)
                    tag.Tag = e._secondaryText
                    row.SetData(tag)
                    row.Cell(3).SetText(e._secondaryText)
                    tagGrid.AutoSizeColumn(e._columnIndex)
                End If
            End Sub)
        AddHandler addButton.Paint, AddressOf AddButton_Paint
        AddHandler addButton.Click, AddressOf AddButton_Click
        AddHandler editButton.Paint, AddressOf EditButton_Paint
        AddHandler editButton.Click, AddressOf EditButton_Click
        AddHandler removeButton.Paint, AddressOf RemoveButton_Paint
        AddHandler removeButton.Click, AddressOf RemoveButton_Click
        AddHandler moveUpButton.Paint, AddressOf MoveUpButton_Paint
        AddHandler moveUpButton.Click, AddressOf MoveUpButton_Click
        AddHandler moveDownButton.Paint, AddressOf MoveDownButton_Paint
        ' Moves the single selected row down by removing it and reinserting its labels one place
        ' lower; the last row and no selection (-1) are ignored.
        AddHandler moveDownButton.Click,
            Sub(sender As Object, e As EventArgs)
                Dim index As Integer = tagGrid.SelectedIndex
                If index >= 0 AndAlso index < (tagGrid.RowCount - 1) Then
                    SetDirty(True)
                    Dim labels As LabelSet = tagGrid.Row(index).GetLabelSet()
                    tagGrid.RemoveRow(index)
                    tagGrid.InsertRow(index + 1, labels)
                    tagGrid.SelectedIndex = (index + 1)
                    tagGrid.EnsureVisible(index + 1)
                    tagGrid.UpdateLayout()
                End If
            End Sub

        AddHandler okButton.Click, AddressOf OkButton_Click
        AddHandler cancelButton.Click, AddressOf CancelButton_Click
    End Sub
#End Region


#Region "Host"
    ''' <summary>
    ''' Hands the OK and Cancel buttons to the hosting form; the parent must be a FormBase or the
    ''' CType cast throws.
    ''' </summary>
    Public Overrides Sub __ndef1659a33fcc29f747628c3()
        Dim host As FormBase = CType(Me.Parent, FormBase)
        host.AcceptButton = okButton
        host.CancelButton = cancelButton
    End Sub
#End Region


#Region "Public Methods"
    ''' <summary>
    ''' Shows one file, with the check column collapsed. A missing file and an unreadable file both
    ''' leave the type None and disable adding; a readable file takes its type from the path, an
    ''' APEv2 tag overriding it, and the format options are set from that type before the tags load.
    ''' </summary>
    Public Sub LoadFile(ByVal file As MediaFile)
        currentTagFormat = TagFormats.None
        singleFile = file
        selectedFiles = Nothing
        checkColumn.Size = 0
        checkColumn.MinSize = 0
        checkColumn.SizeWeight = 0
        ' Painting is resumed at the end of LoadTags, on its error path as well.
        tagGrid.SuspendRowPainting()
        Select Case file Is Nothing
            Case True
                currentFileType = FileType.None
                Me.Parent.Text = Localiser.GetText("tIns.msg.TNfs", "Tags: No file selected")
                formatLabel.SetEnabled(False)
                addButton.EnabledFlag = False
            Case Else
                If Not file.IsReadable() Then
                    currentFileType = FileType.None
                    Me.Parent.Text = String.Format(Localiser.GetText("tIns.msg.T(nl", "Tags: {0} (file not located)"), file.Path.GetDisplayName())
                    formatLabel.SetEnabled(False)
                    addButton.EnabledFlag = False
                Else
                    currentFileType = TagReader.GetFileType(file.Path)
                    ' A file whose actual tag is APEv2 counts as Ape2 whatever its path says, so
                    ' labels and field lists follow the tag rather than the extension.
                    If file.ActualTagFormat = TagFormats.Ape2 Then currentFileType = FileType.Ape2
                    UpdateFormatOptions()
                    Me.Parent.Text = String.Format(Localiser.GetText("tIns.msg.Ta0", "Tags: {0}"), file.Path.GetDisplayName())
                End If
        End Select
        LoadTags(currentTagFormat)
    End Sub

    ''' <summary>
    ''' Shows several files together. It returns False after an error message as soon as a file's
    ''' type differs from the files before it; True means all share one type and the tags were
    ''' loaded. An empty list leaves the type None and loads no rows.
    ''' </summary>
    Public Function LoadFiles(ByVal files As IList(Of MediaFile)) As Boolean
        currentFileType = FileType.None
        singleFile = Nothing
        selectedFiles = files
        Me.Parent.Text = Localiser.GetText("Tag.msg.MuFi", "Multiple Files")
        ' The check column gets a scaled 20-unit width only in this mode, which is also what makes
        ' TagGrid_RowPaint draw check boxes.
        checkColumn.Size = DisplayScale.ScaleTable(20)
        checkColumn.MinSize = DisplayScale.ScaleTable(20)
        checkColumn.SizeWeight = DisplayScale.ScaleTable(20)
        tagGrid.SuspendRowPainting()
        For Each file As MediaFile In files
            Dim type As FileType = TagReader.GetFileType(file.Path)
            If file.ActualTagFormat = TagFormats.Ape2 Then type = FileType.Ape2
            ' The first file seeds currentFileType, since it starts as None, and each later file
            ' is compared with it. Example: an ID3v2 file followed by a Vorbis file stops at the
            ' second file.
            If currentFileType <> FileType.None AndAlso type <> currentFileType Then
                MessageDialog.ShowError(Localiser.GetText("tIns.msg.Tsfnhstf", "The selected files need to have the same tag format"))
                Return False
            End If
            currentFileType = type
        Next
        UpdateFormatOptions()
        LoadTags(currentTagFormat)
        Return True
    End Function

    ''' <summary>
    ''' Sets the option labels and the starting format from the file type. Only ID3v2 files get a
    ''' choice: the primary option then stands for ID3v1, ID3v2 is checked and APEv2 is enabled.
    ''' Every other type gets one checked primary option naming its format with the other two
    ''' disabled; of those, only Ape2 also sets a format, the rest leave it None.
    ''' </summary>
    Private Sub UpdateFormatOptions()
        If currentFileType = FileType.Id3V2 Then
            primaryTagOption.Text = "ID3v1"
            id3v2Option.SetEnabled(True)
            id3v2Option.IsChecked = True
            apeTagOption.SetEnabled(True)
            currentTagFormat = TagFormats.Id3V2
        Else
            currentTagFormat = TagFormats.None
            Select Case currentFileType
                Case FileType.Ape2
                    primaryTagOption.Text = "APEv2"
                    currentTagFormat = TagFormats.Ape2
                Case FileType.Id3V2
                    currentTagFormat = TagFormats.Id3V2
                    primaryTagOption.Text = "ID3v2"
                Case FileType.Mp4
                    primaryTagOption.Text = "MPEG4"
                Case FileType.Vorbis
                    primaryTagOption.Text = "Vorbis Comments"
                Case FileType.Wma
                    primaryTagOption.Text = "Windows Media"
                Case FileType.Aiff
                    primaryTagOption.Text = "Aiff"
                Case FileType.Wave
                    primaryTagOption.Text = "Wave"
            End Select
            primaryTagOption.IsChecked = True
            id3v2Option.SetEnabled(False)
            apeTagOption.SetEnabled(False)
        End If
    End Sub
#End Region


#Region "Tag Loading"
    ''' <summary>
    ''' Rebuilds the grid from the files' tags in the given format. Fields are merged across files
    ''' by upper-cased header plus value, so a field with the same value in every file shows once
    ''' and differing values get a row each: ARTIST "A" in two files is one row, "A" and "B" are
    ''' two. Rows are sorted by name, then read order, and the dirty flag is cleared.
    ''' </summary>
    Private Sub LoadTags(ByVal format As TagFormats)
        currentTagFormat = format

        Me.Cursor = Cursors.WaitCursor
        ' Adding stays on for any multi-file load but, for one file, only when it can be read; asx
        ' and aac files turn it off again below.
        addButton.EnabledFlag = (selectedFiles IsNot Nothing OrElse (singleFile IsNot Nothing AndAlso singleFile.IsReadable()))
        editButton.EnabledFlag = False
        removeButton.EnabledFlag = False

        tagGrid.ClearRows()
        tagGrid.ResetScrollPosition()
        Dim hasCueSheet As Boolean = False
        Dim rows As New List(Of LabelSet)
        Dim entries As New List(Of TagEntry)
        ' Replaced on every load, so the add dialog only offers fields of the format now shown.
        existingTags = New HashSet(Of TagEntry)

        Try
            Dim files As IList(Of MediaFile) = selectedFiles
            ' One file is wrapped in a one-item list so the same loop serves both modes.
            If files Is Nothing AndAlso singleFile IsNot Nothing Then files = New List(Of MediaFile) From {singleFile}
            If files IsNot Nothing Then
                ' The null character keeps header and value apart inside each key.
                Dim existingFields As New HashSet(Of String)(StringComparer.Ordinal)
                Dim readError As Exception = Nothing
                Dim fieldName As String = Nothing
                Dim fieldValue As String = Nothing
                Dim key As String
                Dim entry As TagEntry

                For Each file As MediaFile In files
                    ' asx and aac
                    If String.Compare(file.Path.GetExtension(), ".asx", StringComparison.OrdinalIgnoreCase) = 0 OrElse
                            String.Compare(file.Path.GetExtension(), ".aac", StringComparison.OrdinalIgnoreCase) = 0 Then
                        ' Extensions are compared ignoring case; the primary option label changes
                        ' to the not-available text, but the file's rows are still read.
                        addButton.EnabledFlag = False
                        primaryTagOption.Text = Localiser.GetText("dSum.msg.N/A", "N/A")
                    End If

                    ' cue sheet
                    If file.GetCueIndex() <> -1 AndAlso currentFileType = FileType.Id3V2 Then hasCueSheet = True

                    ' load tag fields
                    Try
                        For Each tag As SelectionItem In TagReader.ReadTags(file.Path, format)
                            If TryGetTagField(tag, fieldName, fieldValue) Then
                                ' Built from the value after TryGetTagField has decoded credits
                                ' fields, the same form the save method rebuilds when matching
                                ' file tags to edited rows.
                                key = tag.Header.ToUpper() & vbNullChar & fieldValue
                                If existingFields.Add(key) Then
                                    entry = New TagEntry(tag.Header.ToUpper(), fieldName, tag.Identifier, fieldValue)
                                    entries.Add(entry)
                                    existingTags.Add(entry)
                                End If
                            End If
                        Next
                    Catch readException As Exception
                        ' A failure on one file is stored and the loop moves on to the next; after
                        ' every file has been tried, only the last stored error is rethrown into
                        ' the outer handler.
                        readError = readException
                    End Try
                Next
                If readError IsNot Nothing Then Throw readError
            End If
        Catch ex As Exception
            ' Missing files or folders get a short message and anything else the general error
            ' display; either way painting and the cursor are restored before rethrowing, leaving
            ' isLoaded and the dirty state unchanged.
            If TypeOf ex Is IO.FileNotFoundException OrElse TypeOf ex Is IO.DirectoryNotFoundException Then
                MessageDialog.ShowError(Localiser.GetText("Main.msg.Fnfael", "File not found at expected location"))
            Else
                ErrorLog.ShowStartupError(ex, Nothing)
            End If
            tagGrid.ResumeRowPainting()
            Me.Cursor = Cursors.Default
            Throw
        End Try

        ' Enabled only when at least one file has a cue index and the type is ID3v2.
        formatLabel.SetEnabled(hasCueSheet)

        ' build rows
        For Each item As TagEntry In entries
            ' Cell 4 takes the entry's position in read order and cell 5 its value as read; the
            ' position breaks ties when sorting, and the value is what the save method matches
            ' file tags against after cell 3 is edited.
            rows.Add(New LabelSet({"", item.DisplayName, item.Key, item.Value, rows.Count.ToString, item.Value}, New SelectionItem(item.Key, item.Code, item.Value)))
        Next

        ' Example: two ARTIST rows with indexes "2" and "0" sort as "0" then "2", and an ALBUM row
        ' sorts before both.
        rows.Sort(New TagRowComparer)
        tagGrid.AddRows(rows.ToArray)
        tagGrid.ResumeRowPainting()

        cancelButton.Text = Localiser.CancelText

        Me.Cursor = Cursors.Default

        ' On the first load isLoaded is still False here, so this call does nothing; on later
        ' loads it clears the base dirty state.
        SetDirty(False)

        isLoaded = True
    End Sub

    ''' <summary>
    ''' Matches the two ID3v2 credits frame ids case-sensitively and the two TXXX credits
    ''' descriptions ignoring case.
    ''' </summary>
    Private Function IsCreditsField(ByVal header As String) As Boolean
        Return String.Compare(header, "IPLS", StringComparison.Ordinal) = 0 OrElse
                String.Compare(header, "TIPL", StringComparison.Ordinal) = 0 OrElse
                String.Compare(header, "TXXX/MUSICIANCREDITS", StringComparison.OrdinalIgnoreCase) = 0 OrElse
                String.Compare(header, "TXXX/MUSICIANCREDITSLIST", StringComparison.OrdinalIgnoreCase) = 0
    End Function

    ''' <summary>
    ''' Returns False, so LoadTags skips the tag, when there is no header or the value is not a
    ''' string. Credits values are decoded first. Replay gain, people and unknown other fields show
    ''' their header, trimmed on ID3v2; a custom definition matching the header shows its name;
    ''' every other code uses the cached tag name. The name is upper-cased before returning True.
    ''' </summary>
    Private Function TryGetTagField(ByVal tag As SelectionItem, ByRef name As String, ByRef value As String) As Boolean
        If tag.Header Is Nothing OrElse Not TypeOf tag.Tag Is String Then Return False

        value = DirectCast(tag.Tag, String)
        If tag.Identifier = TagCode.MusicianCredits OrElse IsCreditsField(tag.Header) Then
            value = TagReader.MediaCatalog.DecodeCredits(value)
        End If

        Select Case tag.Identifier
            Case TagCode.FileReplayGain, TagCode.ArtistPeople
                If currentFileType <> FileType.Id3V2 Then
                    name = tag.Header
                Else
                    ' Drops the first five characters of the header, the length of a prefix such
                    ' as "TXXX/".
                    name = tag.Header.Substring(5)
                End If
            Case TagCode.OtherTags
                Dim custom As ContactRecord = TagReader.MediaCatalog.CustomTags.FindTag(tag.Header, currentFileType)
                If custom Is Nothing Then
                    If currentFileType <> FileType.Id3V2 Then
                        name = tag.Header
                    Else
                        ' This one UFID header gets a fixed display name; other headers without
                        ' the TXXX prefix are shown whole, and TXXX ones lose the five-character
                        ' prefix.
                        If String.Compare(tag.Header, "UFID/http://musicbrainz.org", StringComparison.OrdinalIgnoreCase) = 0 Then
                            name = "MUSICBRAINZ TRACKID"
                        ElseIf Not tag.Header.StartsWith("TXXX/", StringComparison.OrdinalIgnoreCase) Then
                            name = tag.Header
                        Else
                            name = tag.Header.Substring(5)
                        End If
                    End If
                Else
                    name = custom.Name
                End If
            Case Else
                name = TagCache.GetTagName(tag.Identifier)
        End Select
        name = name.ToUpper()

        Return True
    End Function
#End Region


#Region "Changes"
    ''' <summary>
    ''' Defers entirely to the base class.
    ''' </summary>
    Public Overrides Function HasChanges() As Boolean
        Return MyBase.HasChanges()
    End Function

    ''' <summary>
    ''' Ignored until the first load has finished. A True that leaves the base reporting changes
    ''' turns the OK button on; nothing here turns it off.
    ''' </summary>
    Public Overrides Sub SetDirty(ByVal value As Boolean)
        If Not isLoaded Then Exit Sub
        MyBase.SetDirty(value)
        If Not HasChanges() Then Exit Sub
        okButton.EnabledFlag = True
    End Sub
#End Region


#Region "Save"
    ''' <summary>
    ''' Writes the grid back and returns True. Modified rows are gathered first. A single file then
    ''' receives every row in grid order, removed rows included with a Nothing value; each of
    ''' several files receives its own tags re-read, with matching edits swapped in and unmatched
    ''' edits appended. Uncovered ID3v2 frames are carried over, and all records go to one
    ''' background batch.
    ''' </summary>
    Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        Dim files As IList(Of MediaFile)
        ' The single file is wrapped in an array so one loop serves both modes.
        If selectedFiles IsNot Nothing Then files = selectedFiles Else files = New MediaFile() {singleFile}
        Dim tags As List(Of SelectionItem)
        Dim n As Integer, tag As SelectionItem
        Dim selection As New TrackSelection(Localiser.GetText("Tag.menu.TaIn", "Tag Inspector"))
        Dim changes As New List(Of TagChangeRecord)
        Dim cueReadError As Boolean = False
        Dim keys As New List(Of String)
        Dim modifiedTags As New List(Of SelectionItem)
        Dim row As GridControlBase.GridRow
        For n = 0 To tagGrid.RowCount - 1
            row = tagGrid.Row(n)
            If row.IsModified() Then
                tag = DirectCast(row.GetData(), SelectionItem)
                ' On ID3v2 credits values are encoded back into the stored form that LoadTags
                ' decoded for display.
                If currentTagFormat = TagFormats.Id3V2 AndAlso (tag.Identifier = TagCode.MusicianCredits OrElse IsCreditsField(tag.Header)) Then tag.Tag = TagReader.MediaCatalog.EncodeCredits(DirectCast(tag.Tag, String))
                modifiedTags.Add(tag)
                ' Uses cell 5, the value as first read, not the edited one, so the key equals the
                ' one built from the unchanged file tag. Example: ARTIST read as "A" and edited to
                ' "B" keys as ARTIST, null, A.
                keys.Add(tag.Header.ToUpper() & vbNullChar & row.Cell(5).GetText())
            End If
        Next
        Dim text As String
        For Each file As MediaFile In files
            If PlaybackService.IsCurrentTrack(file) Then NowPlayingQueue.SaveCurrentTrack()

            ' get existing tags
            tags = New List(Of SelectionItem)
            Dim tagCodes As New List(Of TagCode)
            ' With one file the grid is the whole tag list in its current order, so moved, added
            ' and removed rows take effect as shown.
            If selectedFiles Is Nothing Then
                For n = 0 To tagGrid.RowCount - 1
                    tag = DirectCast(tagGrid.Row(n).GetData(), SelectionItem)
                    If currentTagFormat = TagFormats.Id3V2 AndAlso (tag.Identifier = TagCode.MusicianCredits OrElse IsCreditsField(tag.Header)) Then tag.Tag = TagReader.MediaCatalog.EncodeCredits(DirectCast(tag.Tag, String))
                    tags.Add(tag)
                    tagCodes.Add(tag.Identifier)
                Next
            Else
                ' get existing tags
                Dim remainingKeys As List(Of String) = New List(Of String)(keys)
                Dim remainingTags As List(Of SelectionItem) = New List(Of SelectionItem)(modifiedTags)
                ' Tags are re-read from each file because the grid holds only merged rows, not
                ' each file's own list.
                For Each fileTag As SelectionItem In TagReader.ReadTags(file.Path, currentTagFormat)
                    text = TryCast(fileTag.Tag, String)
                    If (text IsNot Nothing AndAlso fileTag.Header IsNot Nothing) Then
                        Dim found As Boolean = False

                        ' look up tag
                        Dim key As String = fileTag.Header.ToUpper() & vbNullChar & If(fileTag.Identifier = TagCode.MusicianCredits OrElse IsCreditsField(fileTag.Header), TagReader.MediaCatalog.DecodeCredits(text), text)
                        ' Searched from the end so RemoveAt cannot shift an entry still to be
                        ' visited.
                        For n = remainingKeys.Count - 1 To 0 Step -1
                            If String.Compare(remainingKeys(n), key, StringComparison.Ordinal) = 0 Then
                                found = True
                                tags.Add(remainingTags(n)) ' edited tag
                                remainingTags.RemoveAt(n)
                                remainingKeys.RemoveAt(n)
                                Exit For
                            End If
                        Next

                        ' Tags with no matching edit are kept as read.
                        If Not found Then tags.Add(fileTag) ' unchanged tag

                        tagCodes.Add(fileTag.Identifier)
                    End If
                Next

                ' add remaining edited tags
                For Each remaining As SelectionItem In remainingTags
                    ' Edits that matched no tag in this file are appended to it.
                    tags.Add(remaining)
                    tagCodes.Add(remaining.Identifier)
                Next
            End If

            ' id3 field tags
            If currentTagFormat = TagFormats.Id3V2 Then
                ' On ID3v2 the raw frames are read from the file and any frame whose tag code is
                ' not already in the list is added, so frames the list does not carry are kept.
                ' The stream is disposed in Finally even when reading throws.
                Dim stream As IO.Stream = DeviceRegistry.OpenFile(file.Path, IO.FileOptions.None)
                Try
                    For Each frameTag As SelectionItem In TagReader.MediaCatalog.Id3Frames.ReadFrames(stream, True)
                        If Not tagCodes.Contains(frameTag.Identifier) Then
                            tags.Add(frameTag)
                        End If
                    Next
                Finally
                    If stream IsNot Nothing Then DirectCast(stream, IDisposable).Dispose()
                End Try
            End If

            ' cue sheet
            For n = 0 To tags.Count - 1
                ' Only the first cue sheet tag is checked; an empty value marks a cue error, drops
                ' that file's cached cue and later triggers a status refresh.
                If tags(n).Identifier = TagCode.FileCueSheet Then
                    If String.IsNullOrEmpty(DirectCast(tags(n).Tag, String)) Then
                        cueReadError = True
                        CueSheetCache.RemoveCachedCue(file)
                    End If
                    Exit For
                End If
            Next

            ' create file save action
            Dim record As New TagChangeRecord(file, selection) With {._hasTracker = True, ._selections = tags, ._report = currentTagFormat}
            ' One record per file, all sharing one TrackSelection, each carrying its full tag list
            ' and the current format.
            changes.Add(record)
        Next

        DragDropUtil.RunInBackground(TrackLibrary.WriteTagsBatch(changes))
        If cueReadError Then StatusReporter.RefreshStatus(Nothing)

        ' Cleared once the batch has been handed over.
        SetDirty(False)

        Return True
    End Function
#End Region


#Region "Control Buttons"
    ''' <summary>
    ''' On an ID3v2 file the primary option stands for ID3v1, so with a non-zero format and a
    ''' visible ID3v2 option this switches to ID3v1; otherwise the current format is simply
    ''' reloaded.
    ''' </summary>
    Private Sub PrimaryTagOption_Click(ByVal sender As Object, ByVal e As EventArgs)
        If currentTagFormat <> 0 AndAlso id3v2Option.Visible Then
            currentTagFormat = TagFormats.Id3v1
            currentFileType = FileType.Id3V2
        End If
        LoadTags(currentTagFormat)
    End Sub

    ''' <summary>
    ''' Format and type are both set so names, key prefixes and dialog fields follow ID3v2 rules
    ''' after the reload.
    ''' </summary>
    Private Sub Id3v2Option_Click(ByVal sender As Object, ByVal e As EventArgs)
        currentTagFormat = TagFormats.Id3V2
        currentFileType = FileType.Id3V2
        LoadTags(currentTagFormat)
    End Sub

    ''' <summary>
    ''' Check boxes are drawn only while column 0 has width, the multi-file mode. Rows whose value
    ''' is Nothing, as after removal, are dimmed by blending 40 percent toward the background unless
    ''' selected. Only cells 1 to 3 are drawn, so the hidden index and original value never show.
    ''' </summary>
    Private Sub TagGrid_RowPaint(ByVal sender As Object, ByVal e As ArtworkPaintEventArgs)
        Dim row As GridControlBase.GridRow = tagGrid.Row(e.RowIndex)
        If tagGrid.Columns(0).Size > 0 Then tagGrid.DrawCheckBox(e.Graphics, row.Cell(0).GetBounds(), e.RowIndex)

        Dim textColor As Color = e.Scheme.AccentColor
        If DirectCast(row.GetData(), SelectionItem).Tag Is Nothing AndAlso e.RowIndex <> tagGrid.SelectedIndex Then
            Dim scheme As ColorScheme = e.Scheme
            textColor = scheme.BlendWithBack(0.4)
        End If
        For n As Integer = 1 To 3
            TextRenderHelper.DrawText(e.Graphics, row.Cell(n).GetText(), Fonts.BaseFont, textColor, row.Cell(n).GetBounds(), ContentAlignment.MiddleLeft, TextFlags.NoPrefix, TextTrimming.EndEllipsis)
        Next
    End Sub

    Private Sub TagGrid_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Delete acts on the whole selection, like the remove button.
        If e.KeyCode = Keys.Delete AndAlso tagGrid.SelectedIndex <> -1 Then RemoveSelectedTags()
    End Sub

    Private Sub TagGrid_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        SetDirty(True)
    End Sub

    ''' <summary>
    ''' Editing and moving need exactly one selected row; removal accepts any non-empty selection.
    ''' </summary>
    Private Sub TagGrid_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If tagGrid.SelectedIndex = -1 Then
            editButton.EnabledFlag = False
            removeButton.EnabledFlag = False
            moveDownButton.EnabledFlag = False
            moveUpButton.EnabledFlag = False
        Else
            Dim singleSelected As Boolean = (tagGrid.SelectedIndices.Count = 1)
            editButton.EnabledFlag = singleSelected
            removeButton.EnabledFlag = True
            moveDownButton.EnabledFlag = singleSelected
            moveUpButton.EnabledFlag = singleSelected
        End If
    End Sub

    ''' <summary>
    ''' Centers the plus sign from its measured width, one pixel right of center, at a fixed 3
    ''' pixels from the top.
    ''' </summary>
    Private Sub AddButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        TextRenderer.DrawText(e.Graphics, "+", Fonts.BaseFont, New Point((addButton.ItemWidth - TextRenderer.MeasureText("+", Fonts.BaseFont).Width) \ 2 + 1, 3), addButton.GetAccentColor())
    End Sub

    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Placed 130 and 160 pixels from the parent's top-left corner; Using disposes it whatever
        ' the result.
        Using dialog As New AddTagDialog(New Point(Me.Parent.Left + 130, Me.Parent.Top + 160))
            dialog.LoadTagOptions(existingTags, currentFileType)
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                SetDirty(True)

                Dim key As String
                ' On ID3v2 an other-tags field gets a "TXXX/" prefix unless its full key is a COMM
                ' or USLT frame; any other type or category keeps the dialog's key.
                If currentFileType <> FileType.Id3V2 OrElse dialog.Category <> TagCode.OtherTags OrElse dialog.TagFullKey.StartsWith("COMM/", StringComparison.OrdinalIgnoreCase) OrElse dialog.TagFullKey.StartsWith("USLT/", StringComparison.OrdinalIgnoreCase) Then
                    key = dialog.TagKey
                Else
                    key = "TXXX/" & dialog.TagKey
                End If
                Dim row As New LabelSet(New String() {"", dialog.TagFullKey, key, dialog.TagValue, tagGrid.RowCount.ToString, dialog.TagValue}, New SelectionItem(key, dialog.Category, dialog.TagValue), True)
                Dim index As Integer = 0
                ' Scanning upward, finds the last row whose name sorts at or before the new name,
                ' ignoring case, and inserts right after it; if none does, the row goes first.
                ' Example: rows ALBUM, ARTIST, TITLE and new GENRE: TITLE sorts after it, ARTIST
                ' does not, so GENRE lands at index 2.
                For n As Integer = tagGrid.RowCount - 1 To 0 Step -1
                    If String.Compare(tagGrid.Row(n).Cell(1).GetText(), dialog.TagFullKey, StringComparison.OrdinalIgnoreCase) <= 0 Then
                        index = n + 1
                        tagGrid.InsertRow(index, row)
                        Exit For
                    End If
                Next
                If index = 0 Then tagGrid.InsertRow(0, row)
                tagGrid.SelectedIndex = index
                tagGrid.EnsureVisible(index)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws three scaled 2 by 2 squares 4 units apart at height 13, one pixel further left outside
    ''' mono mode; the brush is disposed in Finally.
    ''' </summary>
    Private Sub EditButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim brush As New SolidBrush(editButton.GetAccentColor())
        Try
            Dim x As Integer = (editButton.ItemWidth - DisplayScale.ScaleTable(8)) \ 2
            If Not BarImageRenderer.DisplayConfig.IsMono Then x -= 1
            e.Graphics.FillRectangle(brush, New Rectangle(x, DisplayScale.ScaleTable(13), DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(2)))
            e.Graphics.FillRectangle(brush, New Rectangle(x + DisplayScale.ScaleTable(4), DisplayScale.ScaleTable(13), DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(2)))
            e.Graphics.FillRectangle(brush, New Rectangle(x + DisplayScale.ScaleTable(8), DisplayScale.ScaleTable(13), DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(2)))
        Finally
            DirectCast(brush, IDisposable).Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Opens the editor on the value column; the begin-edit handler then decides whether that row
    ''' may be edited.
    ''' </summary>
    Private Sub EditButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = tagGrid.SelectedIndex
        If index <> -1 Then
            tagGrid.BeginEdit(index, 3)
        End If
    End Sub

    Private Sub RemoveButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        TextRenderer.DrawText(e.Graphics, "-", Fonts.BoldFont, New Point((removeButton.ItemWidth - TextRenderer.MeasureText("-", Fonts.BoldFont).Width) \ 2 + 1, DisplayScale.ScaleTable(3)), removeButton.GetAccentColor())
    End Sub

    Private Sub RemoveButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        RemoveSelectedTags()
    End Sub

    ''' <summary>
    ''' Marks rather than deletes: each selected row keeps its place, gets a Nothing value, is
    ''' flagged modified and shows the removed text, so a save writes the field with no value and
    ''' the row paints dimmed. With one row selected, selection moves to the next row, or stays on
    ''' the last.
    ''' </summary>
    Private Sub RemoveSelectedTags()
        Dim first As Integer
        Dim selection As GridControlBase.GridCellMap = tagGrid.SelectedIndices
        If selection.Count > 0 Then
            SetDirty(True)
            For Each index As Integer In selection
                Dim tag As SelectionItem
                Dim row As GridControlBase.GridRow = tagGrid.Row(index)
                tag = DirectCast(row.GetData(), SelectionItem)
                tag.Tag = Nothing
                row.SetModified(True)
                row.SetData(tag)
                row.Cell(3).SetText(Localiser.GetText("tIns.msg.<deleted>", "<deleted>"))
            Next
            If selection.Count = 1 Then
                first = selection.FirstIndex
                If first < tagGrid.RowCount - 1 Then first += 1
                tagGrid.SelectedIndex = first
                tagGrid.EnsureVisible(first)
            End If
            tagGrid.UpdateLayout()
        End If
    End Sub

    ''' <summary>
    ''' Picks the disabled, normal or hot bitmap and centers it on the button, one pixel further
    ''' right in mono mode.
    ''' </summary>
    Private Sub MoveUpButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim bmp As Bitmap
        If Not moveUpButton.EnabledFlag Then
            bmp = IconResources.SpareBitmapUq
        ElseIf moveUpButton.GetState() <> ButtonState.Hot Then
            bmp = IconResources.MoveUpIcon
        Else
            bmp = IconResources.MoveUpHotIcon
        End If
        e.Graphics.DrawImage(bmp, New Point(If(BarImageRenderer.DisplayConfig.IsMono, 2, 1) + (moveUpButton.ItemWidth - DisplayScale.BaseUnit) \ 2, DisplayScale.ScaleTable(3)))
    End Sub

    ''' <summary>
    ''' Moves the selected row up one place by removing and reinserting its labels; the first row
    ''' and no selection are ignored. Order matters on save, since a single file receives its rows
    ''' in grid order.
    ''' </summary>
    Private Sub MoveUpButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = tagGrid.SelectedIndex
        If index <= 0 Then Exit Sub
        SetDirty(True)
        Dim labels As LabelSet = tagGrid.Row(index).GetLabelSet()
        tagGrid.RemoveRow(index)
        tagGrid.InsertRow(index - 1, labels)
        tagGrid.SelectedIndex = (index - 1)
        tagGrid.EnsureVisible(index - 1)
        tagGrid.UpdateLayout()
    End Sub

    ''' <summary>
    ''' Same layout as the move-up icon, using the move-down bitmaps.
    ''' </summary>
    Private Sub MoveDownButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim bmp As Bitmap
        If Not moveDownButton.EnabledFlag Then
            bmp = IconResources.MoveDownDisabledIcon
        ElseIf moveDownButton.GetState() <> ButtonState.Hot Then
            bmp = IconResources.MoveDownIcon
        Else
            bmp = IconResources.MoveDownHotIcon
        End If
        e.Graphics.DrawImage(bmp, New Point(If(BarImageRenderer.DisplayConfig.IsMono, 2, 1) + (moveDownButton.ItemWidth - DisplayScale.BaseUnit) \ 2, DisplayScale.ScaleTable(3)))
    End Sub

    ''' <summary>
    ''' Saves under a wait cursor; a False result restores the cursor and keeps the panel open.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Cursor = Cursors.WaitCursor
        If Not __n65d06add8a1d88026296d23c() Then
            Me.Cursor = Cursors.Default
            Exit Sub
        End If
        RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub
#End Region


#Region "Add Tag Dialog"
    ''' <summary>
    ''' Lets the user pick or type a field name and a value; after an OK result the caller reads
    ''' TagKey, TagFullKey, Category and TagValue.
    ''' </summary>
    Private NotInheritable Class AddTagDialog
        Inherits Form

        Public TagKey As String
        Public TagFullKey As String
        Public Category As TagCode
        Public TagValue As String

        Private targetFileType As FileType
        Private hasPainted As Boolean

        Private ReadOnly fieldLabel As TextLabel
        Private ReadOnly fieldComboBox As ComboBoxControl
        Private ReadOnly valueLabel As TextLabel
        Private ReadOnly valueTextBox As TextBoxControl
        Private ReadOnly confirmButton As MessageButton
        Private ReadOnly dismissButton As MessageButton

        ''' <summary>
        ''' Fills the field list from four sources in order: fields already in the files, the
        ''' predefined fields of the type, custom tag definitions and saved custom names. Names are
        ''' deduplicated ignoring case, and the first source to supply a name wins, so an existing
        ''' field hides a predefined one of the same name. The list is then sorted by name.
        ''' </summary>
        Public Sub LoadTagOptions(ByVal fields As HashSet(Of TagEntry), ByVal format As FileType)
            targetFileType = format
            Dim fieldItems As New List(Of TagEntry)

            ' existing tags
            Dim existingFields As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each field As TagEntry In fields
                If existingFields.Add(field.DisplayName) Then
                    fieldItems.Add(field)
                End If
            Next

            ' predefined fields for type
            Dim options As List(Of SelectionItem) = Nothing
            Select Case targetFileType
                Case FileType.Id3V2
                    options = TagReader.MediaCatalog.Id3Frames.GetFieldOptions()
                Case FileType.Vorbis
                    options = TagReader.MediaCatalog.VorbisFields.GetFieldOptions()
                Case FileType.Mp4
                    options = TagReader.MediaCatalog.Mp4Atoms.GetFieldOptions()
                Case FileType.Ape2
                    options = TagReader.MediaCatalog.ApeFields.GetFieldOptions()
                Case Else
            End Select
            If options IsNot Nothing Then
                For Each item As SelectionItem In options
                    ' Cue sheet fields are listed as CUESHEET whatever their header.
                    Dim field As New TagEntry(DirectCast(item.Tag, String), If(item.Identifier = TagCode.FileCueSheet, "CUESHEET", item.Header.ToUpper()), item.Identifier, "")
                    If existingFields.Add(field.DisplayName) Then
                        fieldItems.Add(field)
                    End If
                Next
            End If

            ' custom tags
            Dim fieldKey As String
            ' Custom definitions 0 to 29 are scanned, empty slots skipped; each file type reads
            ' its key from a different property of the record, and types not listed get a Nothing
            ' key.
            For n As Integer = 0 To 29
                Dim custom As ContactRecord = TagReader.MediaCatalog.CustomTags.Definitions(n)
                If custom IsNot Nothing Then
                    fieldKey = Nothing
                    Select Case targetFileType
                        Case FileType.Id3V2
                            fieldKey = custom.Address
                        Case FileType.Vorbis
                            fieldKey = custom.PostalCode
                        Case FileType.Ape2
                            fieldKey = custom.DisplayName
                        Case FileType.Mp4
                            fieldKey = custom.Country
                        Case FileType.Wma
                            fieldKey = custom.Region
                        Case Else
                    End Select
                    If existingFields.Add(fieldKey) Then
                        fieldItems.Add(New TagEntry(custom.Name, fieldKey, TagReader.MediaCatalog.CustomTags.GetTagCode(n), ""))
                    End If
                End If
            Next

            ' other fields
            For Each text As String In TagSettings.TagWriteSettings.CustomTagNames
                ' Names stored earlier by ConfirmButton_Click are offered again as other-tag
                ' fields.
                If existingFields.Add(text) Then
                    fieldItems.Add(New TagEntry(text.ToUpper(), text.ToUpper(), TagCode.OtherTags, Nothing))
                End If
            Next

            fieldItems.Sort(New TagNameComparer)

            fieldComboBox.BeginItemUpdate()
            fieldComboBox.AddItems(fieldItems.ToArray)
            fieldComboBox.EndItemUpdate()
        End Sub

        ''' <summary>
        ''' Cue sheets get a read-only box four lines tall, other fields a single line, each with 6
        ''' pixels of padding.
        ''' </summary>
        Private Sub FieldComboBox_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim isCueSheet As Boolean = DirectCast(fieldComboBox.CurrentItem, TagEntry).Code = TagCode.FileCueSheet
            CType(valueTextBox, ScrollHost).Height = If(Not isCueSheet, DisplayScale.LineHeight, DisplayScale.LineHeight * 4) + 6
            valueTextBox.IsReadOnly = isCueSheet
        End Sub

        ''' <summary>
        ''' Trims and upper-cases the typed name; an empty name leaves the dialog open. On ID3v2,
        ''' LYRICS/ and COMMENT/ forms become USLT and COMM frames; any other name is looked up
        ''' among the listed fields to take their key and code, and names not found are stored as
        ''' custom names.
        ''' </summary>
        Private Sub ConfirmButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            TagKey = fieldComboBox.Text.Trim().ToUpper()
            If TagKey.Length > 0 Then
                TagFullKey = TagKey
                Category = TagCode.OtherTags

                ' convert ui friendly alternatives
                Dim language As String
                If targetFileType = FileType.Id3V2 Then
                    If TagKey.StartsWith("LYRICS/", StringComparison.OrdinalIgnoreCase) Then
                        Category = TagCode.Lyrics
                        ' The language is lower-cased, "eng" when empty and padded to three
                        ' characters when shorter. Example: LYRICS/DE gives "de", padded to "de  "
                        ' and cut to "de ", so the full key is "USLT/de ".
                        language = TagKey.Substring(7).ToLower()
                        If language.Length = 0 Then
                            language = "eng"
                        ElseIf language.Length < 3 Then
                            language &= "  "
                            language = language.Substring(0, 3)
                        End If
                        TagKey = "LYRICS"
                        TagFullKey = "USLT/" & language
                    ElseIf TagKey.StartsWith("COMMENT/", StringComparison.OrdinalIgnoreCase) Then
                        Category = TagCode.Comment
                        Dim description As String = TagKey.Substring(8)
                        ' Without a description the full key is plain COMM; a description keeps
                        ' the upper case of the typed name.
                        If description.Length = 0 Then
                            TagFullKey = "COMM"
                        Else
                            TagFullKey = "COMM/" & description
                        End If
                        TagKey = "COMMENT"
                    End If
                End If

                ' existing fields
                If Category = TagCode.OtherTags Then
                    Dim found As Boolean = False
                    Dim entry As TagEntry
                    For n As Integer = 0 To fieldComboBox.ItemCount() - 1
                        entry = DirectCast(fieldComboBox(n), TagEntry)
                        ' Matched by display name ignoring case; the match supplies key and code
                        ' while TagFullKey keeps the typed text.
                        If String.Compare(entry.DisplayName, TagFullKey, StringComparison.OrdinalIgnoreCase) = 0 Then
                            found = True
                            TagKey = entry.Key
                            Category = entry.Code
                            Exit For
                        End If
                    Next
                    If Not found Then TagSettings.TagWriteSettings.CustomTagNames.Add(TagKey)
                End If

                TagValue = valueTextBox.Text

                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        End Sub

        Private Sub DismissButton_Click(ByVal sender As Object, ByVal e As EventArgs)
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' hasPainted turns True once message 15 has been seen, so the frame drawing after the
            ' base handler for message 133 gets a different flag before and after that point.
            If m.Msg = 15 Then hasPainted = True

            MyBase.WndProc(m)

            If m.Msg = 133 Then FileServices.DrawNonClientFrame(m, Me, Not hasPainted)
        End Sub

    End Class
#End Region


#Region "Helper Types"
    ''' <summary>
    ''' Orders dialog fields by display name, ignoring case.
    ''' </summary>
    Private NotInheritable Class TagNameComparer
        Inherits Comparer(Of TagEntry)

        Public Overrides Function Compare(ByVal x As TagEntry, ByVal y As TagEntry) As Integer
            Return String.Compare(x.DisplayName, y.DisplayName, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' One field as read or offered: Key holds the header or stored key, DisplayName the shown name
    ''' that ToString also returns, Code the tag code and Value the text.
    ''' </summary>
    Private NotInheritable Class TagEntry
        Public Key As String
        Public DisplayName As String
        Public Code As TagCode
        Public Value As String

        Public Sub New(ByVal tag As String, ByVal fieldName As String, ByVal tagCode As TagCode, ByVal value As String)
            Key = tag
            DisplayName = fieldName
            Code = tagCode
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    ' sorting comparer
    Private NotInheritable Class TagRowComparer
        Inherits Comparer(Of LabelSet)

        ''' <summary>
        ''' Sorts grid rows by name ignoring case, then by the numeric index in cell 4 so equal
        ''' names keep their read order; that cell must hold integer text for CInt.
        ''' </summary>
        Public Overrides Function Compare(ByVal x As LabelSet, ByVal y As LabelSet) As Integer
            Dim result As Integer = String.Compare(x.Labels(1), y.Labels(1), StringComparison.OrdinalIgnoreCase)
            If result <> 0 Then Return result
            Return CInt(x.Labels(4)) - CInt(y.Labels(4))
        End Function
    End Class
#End Region

End Class
