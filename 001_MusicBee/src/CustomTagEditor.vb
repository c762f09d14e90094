' Provides a dialog for editing two sets of tag definitions: custom tags, each with an identifier
' and a tag code for the ID3, Vorbis, APEv2, MPEG and WMA formats, and 25 virtual tags, each with
' a label and a formula. The constructor builds a fixed layout, adds one row of text boxes per
' non-standard mapping plus a trailing blank row, then fills the virtual slots. The "+" and "-"
' buttons insert or remove rows, shift the rows below them and resize the form through
' AdjustHeight. Each row's Tag values must always equal its position in customTagRows.
' SaveSettings rebuilds the non-standard mappings from the rows, reconciles the 16 assigned custom
' fields and writes back the virtual labels and cleaned formulas, leaving its outcome in the
' public flags.
Imports MusicBee.Controls

Friend NotInheritable Class CustomTagEditor
    Inherits Controls.Form

    ''' <summary>
    ''' Set by SaveSettings on every run, so a caller can tell that a save was attempted.
    ''' </summary>
    Public IsDirty As Boolean = False
    ''' <summary>
    ''' Set when a saved change removes or re-codes a mapping that one of the 16 assigned custom
    ''' field slots refers to.
    ''' </summary>
    Public IsCustomFieldsChanged As Boolean = False
    ''' <summary>
    ''' Set only when a virtual tag formula changes; a label-only change does not set it.
    ''' </summary>
    Public IsVirtualFieldsChanged As Boolean = False

    ''' <summary>
    ''' Vertical pitch of custom tag rows: a text box plus a 3 px gap. Virtual rows use a 2 px gap
    ''' instead (heightIncrement).
    ''' </summary>
    Private ReadOnly rowHeight As Integer = TextBox.DefaultHeight + 3
    ''' <summary>
    ''' Stays False while the constructor fills the rows, so SetChanged ignores any call made before
    ''' loading finishes.
    ''' </summary>
    Private isLoadCompleted As Boolean = False
    Private isChanged As Boolean = False
    ''' <summary>
    ''' Always equals customTagRows.Count once a row operation completes. CreateNewCustomTagRow
    ''' reads it before incrementing it to decide between appending and inserting.
    ''' </summary>
    Private numCustomTags As Integer = 0
    Private customTagRows As New List(Of CustomTagRow)
    Private configFileUrl As Url
    ''' <summary>
    ''' VB array bounds are inclusive, so each of these arrays holds 25 boxes, indexed 0 to 24 like
    ''' the virtual tag slots.
    ''' </summary>
    Private virtualId(24) As TextBox
    Private virtualValue(24) As TextBox

    Public Sub New(ByVal formLocation As Point)
        Me.SuspendLayout()

        Me.Text = Localisation.GetTranslation("cTag.frm.3526AE5", "New Custom Tag Definition")
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None

        '
        'headerLabel
        '
        headerLabel.AutoSize = False
        headerLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        headerLabel.Bounds = New Rectangle(18, 15, 646, 29)
        headerLabel.Name = "headerLabel"
        headerLabel.Text = "Custom tags are saved and retrieved from your music files like standard tags such as artist. You can assign each identifier to one of the 16 Custom Tag fields in the Preferences screen"
        headerLabel.TextAlign = ContentAlignment.TopLeft
        headerLabel.TextTrimStyle = TextTrimStyle.WordBreak
        '
        'idLabel
        '
        idLabel.Location = New Point(18, 53)
        idLabel.Name = "idLabel"
        idLabel.Text = "identifier:"
        '
        'wmaLabel
        '
        wmaLabel.Location = New Point(528, 53)
        wmaLabel.Text = "wma (.wma):"
        '
        'mpegLabel
        '
        mpegLabel.Location = New Point(426, 53)
        mpegLabel.Text = "mpeg (.aac;.m4a):"
        '
        'apeV2Label
        '
        apeV2Label.Location = New Point(324, 53)
        apeV2Label.Text = "apeV2 (.wv;.mpc):"
        '
        'vorbisCommentsLabel
        '
        vorbisCommentsLabel.Location = New Point(222, 53)
        vorbisCommentsLabel.Text = "vorbis (.flac;.ogg):"
        '
        'id3Label
        '
        id3Label.Location = New Point(120, 53)
        id3Label.Text = "id3 (.mp3):"
        '
        'virtualTagsLabel
        '
        virtualTagsLabel.AutoSize = False
        virtualTagsLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        virtualTagsLabel.Bounds = New Rectangle(18, 101, 629, 29)
        virtualTagsLabel.Name = "virtualTagsLabel"
        virtualTagsLabel.Text = "Virtual tags are derived from standard or custom tags and can be used for display or filtering but are not stored in your music files"
        virtualTagsLabel.TextAlign = ContentAlignment.BottomLeft
        virtualTagsLabel.TextTrimStyle = TextTrimStyle.WordBreak
        '
        'id2Label
        '
        id2Label.Name = "id2Label"
        id2Label.Text = "label:"
        '
        'formulaLabel
        '
        formulaLabel.Name = "formulaLabel"
        formulaLabel.Text = "formula:"

        ' Row pitch for the virtual tag panel. The panel shows 8 rows of this height and scrolls
        ' through all 25.
        Dim heightIncrement As Integer = TextBox.DefaultHeight + 2

        ' Placeholder bounds only: the width is 0 until the real bounds are set after ScaleToFont,
        ' once formulaLabel's scaled position is known.
        virtualTagsPanel.Bounds = New Rectangle(0, 0, 0, 8 * heightIncrement)
        virtualTagsPanel.ShowBorders = False
        virtualTagsPanel.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        virtualTagsPanel.AutoHideScrollBars = False
        virtualTagsPanel.TabStop = False
        virtualTagsPanel.ScrollMouseWheelIncrement = heightIncrement

        ' Builds 25 label/formula pairs. Each label gets tab index 1000 + 2 × index and its
        ' formula gets the next number, e.g. slot 3 gives 1006 and 1007, which keeps them after
        ' the custom rows.
        For index As Integer = 0 To 24
            Dim virtualIdBox As New Controls.TextBox

            virtualIdBox.Bounds = New Rectangle(Display.GetFontScaledWidth(18), index * heightIncrement, Display.GetFontScaledWidth(99), TextBox.DefaultHeight)
            virtualIdBox.TabIndex = 1000 + (index * 2)
            virtualIdBox.Initialise()
            errorProvider.SetIconAlignment(virtualIdBox, ErrorIconAlignment.MiddleLeft)
            AddHandler virtualIdBox.Validating, AddressOf virtualId_Validating
            Me.virtualId(index) = virtualIdBox

            Dim virtualValueBox As New Controls.TemplateBuilderTextBox

            virtualValueBox.Bounds = New Rectangle(Display.GetFontScaledWidth(120), index * heightIncrement, Display.GetFontScaledWidth(520), TextBox.DefaultHeight)
            virtualValueBox.Padding = New Padding(2, 2, 22, 2)
            virtualValueBox.TabIndex = 1001 + (index * 2)
            ' The slot number stored in Tag is how virtualValue_TextChanged finds the matching
            ' label box and the virtual tag code.
            virtualValueBox.Tag = index
            virtualValueBox.Initialise()
            AddHandler virtualValueBox.TextChanged, AddressOf virtualValue_TextChanged
            Me.virtualValue(index) = virtualValueBox
        Next

        virtualTagsPanel.Controls.AddRange(Me.virtualValue)
        virtualTagsPanel.Controls.AddRange(Me.virtualId)
        '
        'tagsFieldsButton
        '
        tagsFieldsButton.Bounds = New Rectangle(18, 361, 115, 21)
        tagsFieldsButton.Text = Localisation.GetTranslation("Sys.btn.71F78508", "Configure Fields") + "..."
        '
        'actionButton
        '
        actionButton.Bounds = New Rectangle(511, 361, 70, 21)
        actionButton.Text = Localisation.SaveValue
        '
        'closeButton
        '
        closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        closeButton.Bounds = New Rectangle(591, 361, 70, 21)
        closeButton.Text = Localisation.CloseValue
        '
        'errorProvider
        '
        errorProvider.BlinkStyle = ErrorBlinkStyle.NeverBlink

        'layout controls
        mainPanel.ShowBorders = True
        mainPanel.Size = New Size(678, 394)
        mainPanel.Controls.AddRange(New System.Windows.Forms.Control() {virtualTagsLabel, formulaLabel, id2Label, _
                wmaLabel, mpegLabel, apeV2Label, vorbisCommentsLabel, id3Label, idLabel, headerLabel, _
                tagsFieldsButton, actionButton, closeButton})
        mainPanel.ScaleToFont()
        ' Sized after ScaleToFont to two font lines, so the word-wrapped text fits at any font
        ' size.
        headerLabel.Height = Display.DefaultFontHeight * 2
        virtualTagsLabel.Height = Display.DefaultFontHeight * 2

        ' Aligns the two column captions with the x positions used for the label and formula boxes
        ' (18 and 120, font-scaled).
        id2Label.Location = New Point(Display.GetFontScaledWidth(18), virtualTagsLabel.Bottom + Display.DpiScaledPx(4))
        formulaLabel.Location = New Point(Display.GetFontScaledWidth(120), virtualTagsLabel.Bottom + Display.DpiScaledPx(4))
        mainPanel.Controls.Add(virtualTagsPanel)

        virtualTagsPanel.Initialise()
        ' The scrollable height covers all 25 rows while the visible height covers 8, so the panel
        ' scrolls vertically.
        virtualTagsPanel.AutoScrollHeight = 25 * heightIncrement
        virtualTagsPanel.Bounds = New Rectangle(0, id2Label.Bottom + Display.DpiScaledPx(3), formulaLabel.Left + Display.GetFontScaledWidth(541), 8 * heightIncrement)

        mainPanel.Location = SetClientSize(mainPanel.Size)
        Me.Controls.Add(mainPanel)
        Localisation.SetTranslatedValues("cTag", mainPanel.Controls)

        SetBoundedLocation(Me, formLocation, True)
        Me.AcceptButton = actionButton
        Me.CancelButton = closeButton
        ' Cancel is the default result; only actionButton_Click switches it to OK. Any other way
        ' of closing reports Cancel.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

        Me.ResumeLayout()

        AddHandler tagsFieldsButton.Click, AddressOf tagsFieldsButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click

        ' Only non-standard mappings become editable rows; standard tags are never shown or edited
        ' here.
        For Each fieldMapping In Media.File.Tagging.CustomTags.TagMappingLookup.Values
            If Not fieldMapping.IsStandardTag Then
                CreateNewCustomTagRow()

                ' CreateNewCustomTagRow has just incremented numCustomTags, so numCustomTags - 1
                ' is the row it appended.
                With customTagRows(numCustomTags - 1)
                    .Id.Text = fieldMapping.Id

                    ' ID3 codes stored with a "TXXX/" prefix are shown without it, e.g.
                    ' "TXXX/MOOD" displays as "MOOD". SaveSettings adds the prefix back, and other
                    ' codes such as "COMM/..." are shown unchanged.
                    If Not fieldMapping.Id3v23Code.StartsWith("TXXX/", StringComparison.OrdinalIgnoreCase) Then
                        .Id3Code.Text = fieldMapping.Id3v23Code

                    Else
                        .Id3Code.Text = fieldMapping.Id3v23Code.Substring(5)
                    End If

                    .WmaCode.Text = fieldMapping.WmaCode
                    .MpegCode.Text = fieldMapping.MpegCode
                    .VorbisCommentsCode.Text = fieldMapping.VorbisCommentsCode
                    .ApeV2Code.Text = fieldMapping.Ape2Code
                End With
            End If
        Next

        ' A blank row always follows the loaded ones, so there is somewhere to type a new
        ' identifier even when none exist.
        CreateNewCustomTagRow()
        ' The form grows by one row height for each row beyond the first. For example, 3 loaded
        ' mappings plus the blank row give 4 rows and a growth of 3 × rowHeight.
        AdjustHeight(rowHeight * numCustomTags - rowHeight)

        For index As Integer = 0 To 24
            Me.virtualId(index).Text = Settings.TaggingSettings.MetaData.VirtualTagId(index)
            Me.virtualValue(index).Text = Media.File.Tagging.VirtualTags.TagMappingTemplate(index).ToString()
        Next

        isLoadCompleted = True
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Form.Close called from code also reports UserClosing, so the Close button goes through
        ' this prompt. The Save button clears isChanged before closing, which skips it.
        If e.CloseReason = CloseReason.UserClosing AndAlso
            isChanged Then

            ' Cancel keeps the form open. Yes saves and still cancels the close if SaveSettings
            ' returns False. No closes without saving.
            Dim answer As DialogResult = ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("cTag.msg.Oomvhbc-dy", "One or more values has been changed - do you want to save the changes?"), MessageBoxButtons.YesNoCancel, DialogResult.Cancel)
            If answer = DialogResult.Cancel Then
                e.Cancel = True
                Return
            ElseIf answer = DialogResult.Yes AndAlso Not SaveSettings() Then
                e.Cancel = True
                Return
            End If
        End If
    End Sub

#Region "Subroutines"
    Private Sub SetChanged()
        ' Only the add and delete button handlers call this; text edits in the boxes do not mark
        ' the form as changed.
        If isLoadCompleted Then isChanged = True
    End Sub

    Private Sub CreateNewCustomTagRow()
        CreateNewCustomTagRow(numCustomTags)
    End Sub

    ''' <summary>
    ''' Creates the eight controls of one row at the given position. An index equal to numCustomTags
    ''' appends; a smaller one inserts and pushes the later rows down first.
    ''' </summary>
    Private Sub CreateNewCustomTagRow(ByVal index As Integer)
        mainPanel.SuspendLayout()

        ' Row y positions start just under the caption row, e.g. index 2 sits 2 × rowHeight below
        ' index 0.
        Dim rowLocation As New Point(idLabel.Left, idLabel.Bottom + Display.DpiScaledPx(3) + (rowHeight * index))

        Dim idControl As New Controls.TextBox
        idControl.Bounds = New Rectangle(rowLocation.X, rowLocation.Y, Display.GetFontScaledWidth(99), TextBox.DefaultHeight)
        ' Tag holds the row's list position. tagId_Validating uses it to find the row, and
        ' AdjustCustomTagRow rewrites it whenever rows shift.
        idControl.Tag = index
        ' Each row takes a block of ten tab indexes, e.g. row 2 uses 30 for the identifier up to
        ' 35 for WMA. AdjustCustomTagRow moves the whole block by ±10.
        idControl.TabIndex = 10 + (index * 10)
        idControl.Initialise()
        errorProvider.SetIconAlignment(idControl, ErrorIconAlignment.MiddleLeft)
        AddHandler idControl.Validating, AddressOf tagId_Validating

        Dim id3CodeControl As New Controls.TextBox
        id3CodeControl.Bounds = New Rectangle(id3Label.Left, rowLocation.Y, Display.GetFontScaledWidth(99), TextBox.DefaultHeight)
        id3CodeControl.TabIndex = 11 + (index * 10)
        id3CodeControl.Initialise()

        Dim vorbisCommentsCodeControl As New Controls.TextBox
        vorbisCommentsCodeControl.Bounds = New Rectangle(vorbisCommentsLabel.Left, rowLocation.Y, Display.GetFontScaledWidth(99), TextBox.DefaultHeight)
        vorbisCommentsCodeControl.TabIndex = 12 + (index * 10)
        vorbisCommentsCodeControl.Initialise()

        Dim apeV2CodeControl As New Controls.TextBox
        apeV2CodeControl.Bounds = New Rectangle(apeV2Label.Left, rowLocation.Y, Display.GetFontScaledWidth(99), TextBox.DefaultHeight)
        apeV2CodeControl.TabIndex = 13 + (index * 10)
        apeV2CodeControl.Initialise()

        Dim mpegCodeControl As New Controls.TextBox
        mpegCodeControl.Bounds = New Rectangle(mpegLabel.Left, rowLocation.Y, Display.GetFontScaledWidth(99), TextBox.DefaultHeight)
        mpegCodeControl.TabIndex = 14 + (index * 10)
        mpegCodeControl.Initialise()

        Dim wmaCodeControl As New Controls.TextBox
        wmaCodeControl.Bounds = New Rectangle(wmaLabel.Left, rowLocation.Y, Display.GetFontScaledWidth(99), TextBox.DefaultHeight)
        wmaCodeControl.TabIndex = 15 + (index * 10)
        wmaCodeControl.Initialise()

        Dim delete As New Controls.Button
        ' The "-" and "+" buttons sit right after the WMA box and carry the same row index in Tag
        ' for their click handlers.
        delete.Bounds = New Rectangle(wmaCodeControl.Right + 2, rowLocation.Y, Display.DpiScaledPx(15), TextBox.DefaultHeight)
        delete.Font = Fonts.Small
        delete.Padding = New Padding(0)
        delete.Tag = index
        delete.Text = "-"
        AddHandler delete.Click, AddressOf deleteButton_Click

        Dim add As New Controls.Button
        add.Bounds = New Rectangle(delete.Right + 2, rowLocation.Y, Display.DpiScaledPx(15), TextBox.DefaultHeight)
        add.Font = Fonts.Small
        add.Padding = New Padding(0)
        add.Tag = index
        add.Text = "+"
        AddHandler add.Click, AddressOf addButton_Click

        mainPanel.Controls.AddRange(New System.Windows.Forms.Control() {idControl, id3CodeControl, vorbisCommentsCodeControl, apeV2CodeControl, mpegCodeControl, wmaCodeControl, delete, add})
        add.Initialise()
        delete.Initialise()

        Dim newCustomTagRow As New CustomTagRow(index, idControl, id3CodeControl, vorbisCommentsCodeControl, apeV2CodeControl, mpegCodeControl, wmaCodeControl, delete, add)
        If index = numCustomTags Then
            customTagRows.Add(newCustomTagRow)

        Else
            ' Runs before the insert and before numCustomTags is incremented, so it covers exactly
            ' the existing rows from the insertion point to the end, moving each down one row.
            For rowIndex As Integer = index To numCustomTags - 1
                AdjustCustomTagRow(customTagRows(rowIndex), 1)
            Next

            customTagRows.Insert(index, newCustomTagRow)
        End If

        mainPanel.ResumeLayout()
        numCustomTags += 1

        ' A single row cannot be deleted. When a second row appears, the first row's "-" is
        ' re-enabled, because it may have been disabled while it was alone.
        If numCustomTags = 1 Then
            delete.Enabled = False

        ElseIf numCustomTags > 1 Then
            customTagRows(0).DeleteButton.Enabled = True
        End If
    End Sub

    Private Sub tagId_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim tagIdControl As TextBox = CType(sender, TextBox)

        ' Clears the previous error first, so a corrected identifier stops showing the icon.
        errorProvider.SetError(tagIdControl, "")

        Dim tagId As String = tagIdControl.Text.Trim()
        If tagId.Length > 0 Then
            Dim fieldMapping As Media.CustomTagMapping
            ' An identifier that names a standard tag is rejected and focus stays in the box. An
            ' empty identifier passes, and SaveSettings ignores that row.
            If Media.File.Tagging.CustomTags.TagMappingLookup.TryGetValue(tagId, fieldMapping) AndAlso fieldMapping.IsStandardTag Then
                e.Cancel = True
                errorProvider.SetError(tagIdControl, Localisation.GetTranslation("cTag.msg.Ttniakctai", "That tag name is a known tag already implemented in MusicBee - please choose another name"))
                Return
            End If

            Dim rowIndex As Integer = CInt(tagIdControl.Tag)
            With customTagRows(rowIndex)
                ' Codes are filled in only when all five are empty, so existing codes are never
                ' overwritten. For example, "mood" becomes ID3 "MOOD" and "mood" for the other
                ' four formats.
                If .Id3Code.Text.Length = 0 AndAlso
                    .MpegCode.Text.Length = 0 AndAlso
                    .WmaCode.Text.Length = 0 AndAlso
                    .ApeV2Code.Text.Length = 0 AndAlso
                    .VorbisCommentsCode.Text.Length = 0 Then

                    .Id3Code.Text = tagId.ToUpper()
                    .MpegCode.Text = tagId
                    .WmaCode.Text = tagId
                    .ApeV2Code.Text = tagId
                    .VorbisCommentsCode.Text = tagId
                End If
            End With
        End If
    End Sub

    Private Sub virtualId_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim tagIdControl As TextBox = CType(sender, TextBox)
        errorProvider.SetError(tagIdControl, "")

        ' An empty label is allowed, and so is a name that does not parse as a field.
        If tagIdControl.Text.Length = 0 Then Return

        Dim parsedTagCode As Media.TagCode = Nothing
        If Not Media.Fields.TryParse(tagIdControl.Text, parsedTagCode) Then Return
        ' A name that parses to a field which is not a virtual tag is rejected, so a label cannot
        ' reuse an existing field's name.
        If Media.File.Tagging.VirtualTags.GetTagIndex(parsedTagCode) = -1 Then
            e.Cancel = True
            errorProvider.SetError(tagIdControl, Localisation.GetTranslation("cTag.msg.Ttniakctai", "That tag name is a known tag already implemented in MusicBee - please choose another name"))
        End If
    End Sub

    ''' <summary>
    ''' Validates the formula on every edit and shows the result on the paired label box, located
    ''' through the slot number in Tag.
    ''' </summary>
    Private Sub virtualValue_TextChanged(ByVal sender As Object, ByVal e As Controls.TextChangedEventArgs)
        Dim valueBox As TextBox = CType(sender, TextBox)
        Dim index As Integer = CInt(valueBox.Tag)
        Dim id As System.Windows.Forms.Control = virtualId(index)
        errorProvider.SetError(id, "")

        If valueBox.Text.Length = 0 Then Return

        ' Validate returns -1 for a valid formula, Integer.MaxValue for a self-reference, or
        ' otherwise the position where parsing failed. Passing this slot's tag code lets it detect
        ' a formula that refers to its own tag.
        Dim i As Integer = Media.NamingConvention.Validate(valueBox.Text, Media.File.Tagging.VirtualTags.GetTagCode(index))
        If i <> -1 Then
            If i = Integer.MaxValue Then
                errorProvider.SetError(id, String.Format(Localisation.GetTranslation("cTag.msg.Tvtecbp", "The virtual tag expression cannot be parsed @ ""{0}"""), "One or more fields is self-referring"))
            Else
                ' Shows the formula from the failure point onward. For example, with text "abc"
                ' and i = 3 the tail is empty, because Substring(3) would be past the last
                ' character.
                errorProvider.SetError(id, String.Format(Localisation.GetTranslation("cTag.msg.Tvtecbp", "The virtual tag expression cannot be parsed @ ""{0}"""), If(i >= valueBox.Text.Length, "", valueBox.Text.Substring(i))))
            End If
        End If
    End Sub

    Private Sub deleteButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The last remaining row cannot be deleted; its button is disabled as well.
        If numCustomTags > 1 Then
            SetChanged()

            Dim rowIndex As Integer = CInt(CType(sender, Button).Tag)
            With customTagRows(rowIndex)
                ' Disposing each control also removes it from mainPanel, so the row disappears
                ' from the form.
                .Id.Dispose()
                .Id3Code.Dispose()
                .VorbisCommentsCode.Dispose()
                .ApeV2Code.Dispose()
                .MpegCode.Dispose()
                .WmaCode.Dispose()
                .DeleteButton.Dispose()
                .AddButton.Dispose()
            End With
            customTagRows.RemoveAt(rowIndex)
            numCustomTags -= 1

            ' After RemoveAt, the rows that followed the deleted one now start at rowIndex. Each
            ' moves up one row and gets its Tag decreased. For example, deleting row 1 of 4
            ' renumbers old rows 2 and 3 to 1 and 2.
            For nextCustomTagRow As Integer = rowIndex To numCustomTags - 1
                AdjustCustomTagRow(customTagRows(nextCustomTagRow), -1)
            Next

            AdjustHeight(-rowHeight)

            If numCustomTags = 1 Then
                customTagRows(0).DeleteButton.Enabled = False
            End If

            Me.Invalidate()
        End If
    End Sub

    Private Sub addButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        SetChanged()

        ' The new row goes directly below the row whose "+" was clicked.
        Dim rowIndex As Integer = CInt(CType(sender, Button).Tag)

        If numCustomTags = 1 Then
            customTagRows(0).DeleteButton.Enabled = True
        End If

        ' The form is enlarged before the row is created, so the controls below the rows move down
        ' first.
        AdjustHeight(rowHeight)
        CreateNewCustomTagRow(rowIndex + 1)
        Me.Invalidate()
        ' rowIndex + 1 is valid here because CreateNewCustomTagRow has just inserted at that position.
        customTagRows(rowIndex + 1).Id.Focus()
    End Sub

    ''' <summary>
    ''' Moves every control of a row by one row height and its tab block by 10. It also rewrites the
    ''' Tag values the handlers use to locate the row. Any adjustment other than -1 is treated as
    ''' +1.
    ''' </summary>
    Private Sub AdjustCustomTagRow(ByVal customRow As CustomTagRow, ByVal adjustment As Integer)
        Dim topAdjustment As Integer
        Dim adjustTabIndex As Integer
        Dim index As Integer
        If adjustment = -1 Then
            topAdjustment = -rowHeight
            adjustTabIndex = -10
            index = customRow.RowNumber - 1

        Else
            topAdjustment = rowHeight
            adjustTabIndex = 10
            index = customRow.RowNumber + 1
        End If

        ' Only the identifier and the two buttons store the index; the code boxes are looked up
        ' through the row object.
        customRow.RowNumber = index

        customRow.Id.Top += topAdjustment
        customRow.Id.TabIndex += adjustTabIndex
        customRow.Id.Tag = index

        customRow.Id3Code.Top += topAdjustment
        customRow.Id3Code.TabIndex += adjustTabIndex

        customRow.VorbisCommentsCode.Top += topAdjustment
        customRow.VorbisCommentsCode.TabIndex += adjustTabIndex

        customRow.ApeV2Code.Top += topAdjustment
        customRow.ApeV2Code.TabIndex += adjustTabIndex

        customRow.MpegCode.Top += topAdjustment
        customRow.MpegCode.TabIndex += adjustTabIndex

        customRow.WmaCode.Top += topAdjustment
        customRow.WmaCode.TabIndex += adjustTabIndex

        customRow.DeleteButton.Top += topAdjustment
        customRow.DeleteButton.Tag = index

        customRow.AddButton.Top += topAdjustment
        customRow.AddButton.Tag = index
    End Sub

    ''' <summary>
    ''' Resizes the form and moves every control that sits below the custom rows. A control added
    ''' below the rows must also be moved here or it will be overlapped.
    ''' </summary>
    Private Sub AdjustHeight(ByVal adjustment As Integer)
        Me.Height += adjustment

        mainPanel.Height += adjustment
        virtualTagsLabel.Top += adjustment
        id2Label.Top += adjustment
        formulaLabel.Top += adjustment
        virtualTagsPanel.Top += adjustment
        tagsFieldsButton.Top += adjustment
        actionButton.Top += adjustment
        closeButton.Top += adjustment
    End Sub
#End Region

#Region "Actions"
    ''' <summary>
    ''' Groups the eight controls of one editor row. RowNumber changes as rows shift, while the
    ''' control references stay fixed for the row's lifetime.
    ''' </summary>
    Private Class CustomTagRow
        Public Sub New(ByVal initialRowNumber As Integer,
                       ByVal idControl As TextBox,
                       ByVal id3CodeControl As TextBox,
                       ByVal vorbisCommentsCodeControl As TextBox,
                       ByVal apeV2CodeControl As TextBox,
                       ByVal mpegCodeControl As TextBox,
                       ByVal wmaCodeControl As TextBox,
                       ByVal deleteButtonControl As Button,
                       ByVal addButtonControl As Button)

            Me.RowNumber = initialRowNumber
            Me.Id = idControl
            Me.Id3Code = id3CodeControl
            Me.VorbisCommentsCode = vorbisCommentsCodeControl
            Me.ApeV2Code = apeV2CodeControl
            Me.MpegCode = mpegCodeControl
            Me.WmaCode = wmaCodeControl
            Me.DeleteButton = deleteButtonControl
            Me.AddButton = addButtonControl
        End Sub

        Public RowNumber As Integer
        Public ReadOnly Id As TextBox
        Public ReadOnly Id3Code As TextBox
        Public ReadOnly VorbisCommentsCode As TextBox
        Public ReadOnly ApeV2Code As TextBox
        Public ReadOnly MpegCode As TextBox
        Public ReadOnly WmaCode As TextBox
        Public ReadOnly DeleteButton As Button
        Public ReadOnly AddButton As Button
    End Class

    ''' <summary>
    ''' Rebuilds the non-standard mappings from the rows and persists them, then updates the
    ''' affected assigned fields and the virtual tags. Returns True on every path shown.
    ''' </summary>
    Private Function SaveSettings() As Boolean
        IsDirty = True

        'get the existing list of custom tags
        Dim existingTags As New Dictionary(Of String, Media.CustomTagMapping)
        For Each fieldMapping As Media.CustomTagMapping In Media.File.Tagging.CustomTags.TagMappingLookup.Values
            If Not fieldMapping.IsStandardTag Then existingTags.Add(fieldMapping.Id, fieldMapping)
        Next
        For Each key As String In existingTags.Keys
            Media.File.Tagging.CustomTags.TagMappingLookup.Remove(key)
        Next

        For Each tagRow As CustomTagRow In customTagRows
            Dim newId As String = tagRow.Id.Text.Trim()
            ' Rows with a blank identifier are skipped. Rows whose five codes are all empty are
            ' skipped as well, which drops that definition.
            If newId.Length = 0 Then Continue For

            Dim newId3Code As String = tagRow.Id3Code.Text.Trim()
            ' Reverses the prefix stripping in the constructor: "MOOD" becomes "TXXX/MOOD", while
            ' "COMM/..." and values already prefixed stay as typed.
            If Not newId3Code.StartsWith("COMM/", StringComparison.OrdinalIgnoreCase) AndAlso newId3Code.Length > 0 AndAlso Not newId3Code.StartsWith("TXXX/", StringComparison.OrdinalIgnoreCase) Then
                newId3Code = "TXXX/" + newId3Code
            End If

            ' The same ID3 code is used for both the v2.3 and v2.4 slots.
            Dim newId3v24Code As String = newId3Code

            Dim newWmaCode As String = tagRow.WmaCode.Text.Trim()
            Dim newVorbisCommentsCode As String = tagRow.VorbisCommentsCode.Text.Trim()
            Dim newMpegCode As String = tagRow.MpegCode.Text.Trim()
            Dim newApeV2Code As String = tagRow.ApeV2Code.Text.Trim()

            If newId3Code.Length > 0 OrElse newWmaCode.Length > 0 OrElse newVorbisCommentsCode.Length > 0 OrElse newMpegCode.Length > 0 OrElse newApeV2Code.Length > 0 Then
                Dim newCustomTagMapping As New Media.CustomTagMapping(newId, newId3Code, newId3v24Code, newWmaCode, newVorbisCommentsCode, newMpegCode, newApeV2Code)
                newCustomTagMapping.IsStandardTag = False
                ' The indexer overwrites, so when two rows share an identifier the later row's
                ' codes are kept.
                Media.File.Tagging.CustomTags.TagMappingLookup(newId) = newCustomTagMapping
            End If
        Next

        Media.File.Tagging.CustomTags.SaveTags()

        ' Checks each of the 16 assigned custom field slots against the mappings just saved.
        For index As Integer = 0 To 15
            If Media.File.Tagging.CustomTags.AssignedTagId(index) Is Nothing Then Continue For

            Dim assignedCustomTagMapping As Media.CustomTagMapping
            ' The slot's mapping no longer exists (deleted or renamed), so the slot is cleared.
            If Not Media.File.Tagging.CustomTags.TagMappingLookup.TryGetValue(Media.File.Tagging.CustomTags.AssignedTagId(index), assignedCustomTagMapping) Then
                IsCustomFieldsChanged = True
                Media.File.Tagging.CustomTags.AssignedTagId(index) = Nothing
                Continue For
            End If

            Dim existingCustomTagMapping As Media.CustomTagMapping
            ' Identifiers that did not exist before this save have no old codes to compare and are
            ' skipped.
            If Not existingTags.TryGetValue(assignedCustomTagMapping.Id, existingCustomTagMapping) Then Continue For

            ' Codes are compared case-insensitively, so changing only the letter case does not
            ' mark the assigned fields as changed.
            If String.Compare(assignedCustomTagMapping.Id3v23Code, existingCustomTagMapping.Id3v23Code, StringComparison.OrdinalIgnoreCase) <> 0 OrElse
                    String.Compare(assignedCustomTagMapping.MpegCode, existingCustomTagMapping.MpegCode, StringComparison.OrdinalIgnoreCase) <> 0 OrElse
                    String.Compare(assignedCustomTagMapping.Ape2Code, existingCustomTagMapping.Ape2Code, StringComparison.OrdinalIgnoreCase) <> 0 OrElse
                    String.Compare(assignedCustomTagMapping.WmaCode, existingCustomTagMapping.WmaCode, StringComparison.OrdinalIgnoreCase) <> 0 OrElse
                    String.Compare(assignedCustomTagMapping.VorbisCommentsCode, existingCustomTagMapping.VorbisCommentsCode, StringComparison.OrdinalIgnoreCase) <> 0 Then

                IsCustomFieldsChanged = True
            End If
        Next

        If IsCustomFieldsChanged Then
            Media.File.Tagging.CustomTags.ConfigureAssignedTags()
        End If

        'save virtual fields
        Dim virtualTagsChanged As Boolean = False
        Dim unvalidatedNamingConvention As New Media.NamingConvention
        For index As Integer = 0 To 24
            ' Labels are compared case-sensitively, so a case-only change counts as a change.
            If Settings.TaggingSettings.MetaData.VirtualTagId(index) <> virtualId(index).Text Then
                virtualTagsChanged = True
                Settings.TaggingSettings.MetaData.VirtualTagId(index) = virtualId(index).Text
            End If

            ' The formula is parsed, cleaned against this slot's tag code and rebuilt. It is then
            ' compared by its text form with the current template.
            unvalidatedNamingConvention.Parse(virtualValue(index).Text)
            Media.NamingConvention.ValidateAndClean(unvalidatedNamingConvention.Rules, Media.File.Tagging.VirtualTags.GetTagCode(index))
            Dim newNamingConvention As New Media.NamingConvention(unvalidatedNamingConvention.Rules)

            If newNamingConvention.ToString() <> Media.File.Tagging.VirtualTags.TagMappingTemplate(index).ToString() Then
                IsVirtualFieldsChanged = True
                virtualTagsChanged = True
                Media.File.Tagging.VirtualTags.TagMappingTemplate(index) = newNamingConvention
            End If

            ' Applied to all 25 slots, whether or not anything changed.
            Media.Fields.SetVirtualFieldDisplayTitle(index, Settings.TaggingSettings.MetaData.VirtualTagId(index))
        Next

        ' Incremented when any label or formula changed.
        If virtualTagsChanged Then
            Media.File.Tagging.CustomTagsVerison += 1
        End If

        Return True
    End Function

    Private Sub tagsFieldsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The fields editor opens offset from this form by 20 and 30 scaled pixels. Accepting it
        ' reloads the three content views.
        Using layoutEditor As New FieldsLayoutEditor(New Point(Me.Left + Display.DpiScaledPx(20), Me.Top + Display.DpiScaledPx(30)))
            If layoutEditor.ShowDialog(Me) = DialogResult.OK Then
                MusicBeeMain.ReloadContentTabs(New ContentView(ContentLayout.FourColumns), True)
                MusicBeeMain.ReloadContentTabs(New ContentView(ContentLayout.FileTags), True)
                MusicBeeMain.ReloadContentTabs(New ContentView(ContentLayout.TwoColumns), True)
            End If
        End Using
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If SaveSettings() Then
            ' isChanged is cleared before Close, so OnFormClosing does not ask again after a
            ' successful save.
            isChanged = False
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Goes through OnFormClosing, which prompts when rows were added or deleted and leaves
        ' DialogResult as Cancel.
        Me.Close()
    End Sub
#End Region
End Class
