' A dialog that lets the user rename and realign each displayable field, change the type of custom
' and virtual tags, and edit the disc and track number format. The constructor lays out the fixed
' header and formatting controls. It then builds one row per entry in fields and appends that
' row's four controls to controlList in a fixed order: original label, override text box,
' alignment combo, and type label or combo. newText_Leave checks each edited title when focus
' leaves the box. actionButton_Click reads controlList back four entries at a time in that order,
' rejects duplicate labels, writes overrides and formats into the tagging settings, applies them
' and closes with OK.
Partial Friend NotInheritable Class FieldsLayoutEditor
    Inherits MusicBee.Controls.Form

    Public Sub New(ByVal location As Point)
        MyBase.Text = Localisation.GetTranslation("tField.frm.2B4F84F", "Fields Layout Editor")
            
        Me.typeLabel.Location = New Point(420, 23)
        Me.typeLabel.Name = "typeLabel"
        Me.typeLabel.Text = String.Concat("Type")

        Me.fieldsPanel.Bounds = New Rectangle(20, 41, 522, 210)
        Me.fieldsPanel.Name = "fieldsPanel"
        Me.fieldsPanel.ScrollBars = ScrollBars.Vertical
        Me.fieldsPanel.ShowBorders = False
        Me.fieldsPanel.TabIndex = 1
        ' One mouse-wheel notch scrolls exactly one row, because each row built below is
        ' DefaultHeight tall plus a 1 pixel gap.
        Me.fieldsPanel.ScrollMouseWheelIncrement = MusicBee.Controls.TextBox.DefaultHeight + 1

        Me.alignmentLabel.Location = New Point(340, 23)
        Me.alignmentLabel.Name = "alignmentLabel"
        Me.alignmentLabel.Text = String.Concat("Alignment")

        Me.newTextLabel.Location = New Point(180, 23)
        Me.newTextLabel.Name = "newTextLabel"
        Me.newTextLabel.Text = String.Concat("Override Label")
        
        Me.origTextLabel.Location = New Point(20, 23)
        Me.origTextLabel.Name = "origTextLabel"
        Me.origTextLabel.Text = String.Concat("Original Label")

        Me.formatingHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.formatingHeader.Location = New Point(23, 260)
        Me.formatingHeader.Name = "formatingHeader"
        Me.formatingHeader.Text = "  formatting  "

        Me.separatorLine.Bounds = New Rectangle(13, 269, 536, 1)

        Me.mergeEncodingQuality.Location = New Point(20, 306)
        Me.mergeEncodingQuality.Name = "mergeEncodingQuality"
        Me.mergeEncodingQuality.TabIndex = 1003
        Me.mergeEncodingQuality.Text = "show Encoding Quality (when available) in place of Bitrate"

        Me.tagsDiscAndTrackNoFormatLabel.Location = New Point(20, 283)
        Me.tagsDiscAndTrackNoFormatLabel.Name = "tagsDiscAndTrackNoFormatLabel"
        Me.tagsDiscAndTrackNoFormatLabel.Text = "disc-track# format:"

        Me.tagsTrackNoFormat.Bounds = New Rectangle(169, 281, 25, 19)
        Me.tagsTrackNoFormat.MaxLength = 4
        Me.tagsTrackNoFormat.TabIndex = 1002

        Me.tagsDiscAndTrackNoSeparator.Bounds = New Rectangle(150, 281, 20, 19)
        Me.tagsDiscAndTrackNoSeparator.TabIndex = 1001
        Me.tagsDiscAndTrackNoSeparator.TextAlign = HorizontalAlignment.Center

        Me.tagsDiscNoFormat.Bounds = New Rectangle(126, 281, 25, 19)
        Me.tagsDiscNoFormat.MaxLength = 4
        Me.tagsDiscNoFormat.TabIndex = 1000

        Me.actionButton.Location = New Point(392, 334)
        Me.actionButton.Padding = New Padding(0)
        Me.actionButton.Size = New Size(70, 21)
        Me.actionButton.Text = Localisation.SaveValue

        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Bounds = New Rectangle(472, 334, 70, 21)
        Me.closeButton.Text = Localisation.CloseValue
        
        Me.mainPanel.Size = New Size(564, 366)
        Me.mainPanel.ShowBorders = True
        ' fieldsPanel is left out of this list, so ScaleToFont below does not touch it. Its bounds
        ' are scaled on their own on the next line, and it joins mainPanel only after its rows are
        ' built.
        Me.mainPanel.Controls.AddRange(New System.Windows.Forms.Control() {Me.mergeEncodingQuality, _
            Me.typeLabel, Me.tagsTrackNoFormat, Me.tagsDiscAndTrackNoSeparator, Me.tagsDiscNoFormat, Me.tagsDiscAndTrackNoFormatLabel, _
            Me.formatingHeader, Me.separatorLine, Me.alignmentLabel, Me.newTextLabel, Me.origTextLabel, Me.actionButton, Me.closeButton})

        Me.mainPanel.ScaleToFont()
        Me.fieldsPanel.Bounds = Display.GetFontScaledRectangle(Me.fieldsPanel.Bounds)
        Me.mainPanel.Location = SetClientSize(Me.mainPanel.Size)
        Me.Controls.Add(Me.mainPanel)
        ' Only the controls already in mainPanel are translated here. The field rows, added later,
        ' get their texts from direct GetTranslation calls.
        Localisation.SetTranslatedValues("tField", Me.mainPanel.Controls)

        MusicBee.Controls.Form.SetBoundedLocation(Me, location, True)

        Me.AcceptButton = Me.actionButton
        Me.CancelButton = Me.closeButton
        ' The result defaults to Cancel, so closing the form any way other than a successful save
        ' reports Cancel.
        Me.DialogResult = DialogResult.Cancel

        Me.origTextLabel.Font = Fonts.Underline
        Me.newTextLabel.Font = Fonts.Underline
        Me.alignmentLabel.Font = Fonts.Underline
        Me.typeLabel.Font = Fonts.Underline

        Me.fieldsPanel.SuspendLayout()
        ' The visible area is ten rows tall. AutoScrollHeight, set after the loop, lets the panel
        ' scroll through any further rows.
        Me.fieldsPanel.Height = (MusicBee.Controls.TextBox.DefaultHeight + 1) * 10

        Dim y As Integer = 0
        ' Artist artwork is put ahead of the fields returned for display, so it always gets the
        ' first row.
        Me.fields.Add(MusicBee.Media.Fields.GetValue(MusicBee.Media.TagCode.ArtistArtwork))
        Me.fields.AddRange(MusicBee.Media.Fields.GetValues(Media.FieldOperations.Display, False))

        Dim index As Integer = 0

        ' Each field gets one row at height y. Column x positions are the header labels' offsets
        ' from origTextLabel, and each column ends 5 pixels before the next header. With the
        ' unscaled headers at 20, 180, 340 and 420, the original label spans 0 to 155, the
        ' override box 160 to 315 and the alignment combo 320 to 395, and the type control starts
        ' at 400.
        For Each field As MusicBee.Media.Field In Me.fields

            ' A read-only column showing the field's original title. Its Tag holds the field code,
            ' which actionButton_Click reads back as the row's key.
            Dim originalTextLabel As New MusicBee.Controls.TextBoxLabel()
            originalTextLabel.Text = Media.Fields.GetOriginalTitle(field.Code)
            originalTextLabel.Enabled = False
            originalTextLabel.Tag = field.Code
            originalTextLabel.Bounds = New Rectangle(0, y, Me.newTextLabel.Left - Me.origTextLabel.Left - 5, MusicBee.Controls.TextBox.DefaultHeight)
            originalTextLabel.Initialise()

            Me.controlList.Add(originalTextLabel)

            Dim newTextBox As New MusicBee.Controls.TextBox()
            newTextBox.Bounds = New Rectangle(Me.newTextLabel.Left - Me.origTextLabel.Left, y, Me.alignmentLabel.Left - Me.newTextLabel.Left - 5, MusicBee.Controls.TextBox.DefaultHeight)
            ' Prefilled with the current display title. TabIndex counts up across each row and
            ' then down, so Tab moves left to right and then to the next row.
            newTextBox.Text = Media.Fields.GetDisplayTitle(field.Code)
            newTextBox.Tag = field.Code
            newTextBox.TabIndex = index
            newTextBox.Initialise()
            index += 1

            Me.controlList.Add(newTextBox)

            ' Titles are checked against other fields' code names when focus leaves the box, not
            ' on each keystroke.
            AddHandler newTextBox.Leave, AddressOf Me.newText_Leave

            Dim alignmentCombo As New MusicBee.Controls.ComboBox()
            alignmentCombo.DropDownStyle = ComboBoxStyle.DropDownList
            alignmentCombo.AddItems(Localisation.GetTranslation("tField.msg.Left", "Left"), Localisation.GetTranslation("tField.msg.Middle", "Middle"), Localisation.GetTranslation("tField.msg.Right", "Right"))
            ' Combo items Left, Middle and Right map to indexes 0, 1 and 2, and any alignment
            ' other than Right or Center shows as Left. actionButton_Click decodes the index with
            ' the same mapping.
            Select Case field.Alignment
                Case HorizontalAlignment.Right
                    alignmentCombo.SelectedIndex = 2
                Case HorizontalAlignment.Center
                    alignmentCombo.SelectedIndex = 1
                Case Else
                    alignmentCombo.SelectedIndex = 0
            End Select
            alignmentCombo.Bounds = New Rectangle(Me.alignmentLabel.Left - Me.origTextLabel.Left, y, Me.typeLabel.Left - Me.alignmentLabel.Left - 5, MusicBee.Controls.TextBox.DefaultHeight)
            alignmentCombo.TabIndex = index
            alignmentCombo.Initialise()
            index += 1

            Me.controlList.Add(alignmentCombo)

            ' Built-in fields get a disabled type label, and only custom and virtual tags get an
            ' editable type combo. Each branch adds exactly one control to controlList, which
            ' keeps four entries per row.
            If Not MusicBee.Media.File.Tagging.CustomTags.IsCustomTag(field.Code) AndAlso Not MusicBee.Media.File.Tagging.VirtualTags.IsVirtualTag(field.Code) Then
                Dim typeLabel As New MusicBee.Controls.TextBoxLabel()
                ' Fills the remaining panel width, leaving 10 pixels plus room for the vertical
                ' scroll bar.
                typeLabel.Bounds = New Rectangle(Me.typeLabel.Left - Me.origTextLabel.Left, y, Me.fieldsPanel.Width - (Me.typeLabel.Left - Me.origTextLabel.Left) - 10 - SystemInformation.VerticalScrollBarWidth, MusicBee.Controls.TextBox.DefaultHeight)

                Select Case field.Type
                    Case DataType.Date
                        typeLabel.Text = Localisation.GetTranslation("tField.msg.Date", "Date")
                    Case DataType.Number
                        typeLabel.Text = Localisation.GetTranslation("tField.msg.Number", "Number")
                    Case DataType.Rating
                        typeLabel.Text = Localisation.GetTranslation("tField.msg.Rating", "Rating")
                    Case Else
                        typeLabel.Text = Localisation.GetTranslation("tField.msg.String", "String")
                End Select

                typeLabel.Enabled = False
                typeLabel.Initialise()

                Me.controlList.Add(typeLabel)
                Me.fieldsPanel.Controls.Add(typeLabel)
            Else
                Dim typeCombo As New MusicBee.Controls.ComboBox()
                typeCombo.DropDownStyle = ComboBoxStyle.DropDownList
                ' Items String, Date, Number and Rating give indexes 0 to 3, and any other type
                ' shows as String. actionButton_Click maps the index back the same way.
                typeCombo.AddItems(Localisation.GetTranslation("tField.msg.String", "String"), Localisation.GetTranslation("tField.msg.Date", "Date"), Localisation.GetTranslation("tField.msg.Number", "Number"), Localisation.GetTranslation("tField.msg.Rating", "Rating"))

                Select Case field.Type
                    Case DataType.Date
                        typeCombo.SelectedIndex = 1
                    Case DataType.Number
                        typeCombo.SelectedIndex = 2
                    Case DataType.Rating
                        typeCombo.SelectedIndex = 3
                    Case Else
                        typeCombo.SelectedIndex = 0
                End Select

                typeCombo.Bounds = New Rectangle(Me.typeLabel.Left - Me.origTextLabel.Left, y, Me.fieldsPanel.Width - (Me.typeLabel.Left - Me.origTextLabel.Left) - 10 - SystemInformation.VerticalScrollBarWidth, MusicBee.Controls.TextBox.DefaultHeight)
                typeCombo.TabIndex = index
                index += 1

                Me.controlList.Add(typeCombo)

                typeCombo.Initialise()
                Me.fieldsPanel.Controls.Add(typeCombo)
            End If

            ' fieldsPanel.Controls receives the same four controls per row as controlList, but in
            ' a different order. actionButton_Click uses its count only to bound its loops and
            ' reads every value from controlList.
            Me.fieldsPanel.Controls.AddRange(New Control() {alignmentCombo, newTextBox, originalTextLabel})

            ' The next row starts one pixel below this one. After the loop, y is the total content
            ' height; for example, 30 fields with a DefaultHeight of 20 give 630.
            y += MusicBee.Controls.TextBox.DefaultHeight + 1
        Next

        Me.fieldsPanel.ResumeLayout()
        Me.fieldsPanel.Initialise()
        Me.mainPanel.Controls.Add(Me.fieldsPanel)
        ' This content height lets the panel scroll beyond the ten visible rows.
        Me.fieldsPanel.AutoScrollHeight = y

        ' The label text is set before the boxes are moved, so they can be placed against the
        ' label's final width.
        Me.tagsDiscAndTrackNoFormatLabel.Text = Localisation.GetTranslation("Sys.ctl.4EB80419", "disc-track# format:")
        ' The boxes are chained from the label's right edge: the disc box sits 10 pixels after it,
        ' the separator overlaps the disc box by 2 pixels, and the track box overlaps the
        ' separator by 1 pixel, so their borders merge.
        Me.tagsDiscNoFormat.Left = Me.tagsDiscAndTrackNoFormatLabel.Right + 10
        Me.tagsDiscAndTrackNoSeparator.Left = Me.tagsDiscNoFormat.Right - 2
        Me.tagsTrackNoFormat.Left = Me.tagsDiscAndTrackNoSeparator.Right - 1

        ' Prefilled from the current tagging settings, which actionButton_Click writes back on
        ' save.
        Me.tagsDiscNoFormat.Text = Settings.TaggingSettings.MetaData.FormatDiscNo
        Me.tagsDiscAndTrackNoSeparator.Text = Settings.TaggingSettings.MetaData.FormatDiscAndTrackNoSeparator
        Me.tagsTrackNoFormat.Text = Settings.TaggingSettings.MetaData.FormatTrackNo

        Me.mergeEncodingQuality.Checked = Settings.TaggingSettings.MetaData.ReplaceBitRateWithEncodingQuality

        Me.ResumeLayout()

        Me.DialogResult = DialogResult.Cancel

        AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
        AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
    End Sub

    ''' <summary>
    ''' Trims the title, then rejects it if it matches, ignoring case, the enum name of any other
    ''' field's code. On a match it shows an error and returns focus to the box, leaving the trimmed
    ''' text in place. Matching the name of its own field is allowed.
    ''' </summary>
    Private Sub newText_Leave(ByVal sender As Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        Dim textBox As MusicBee.Controls.TextBox = CType(sender, MusicBee.Controls.TextBox)

        Dim tagCode As MusicBee.Media.TagCode = CType(textBox.Tag, MusicBee.Media.TagCode)

        textBox.Text = textBox.Text.Trim()

        For Each field As Media.Field In Me.fields
            If Not field.Code = tagCode AndAlso String.Compare(textBox.Text, field.Code.ToString(), StringComparison.OrdinalIgnoreCase) = 0 Then
                MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("tField.msg.Tdtirfaf", "The display title is reserved for another field."))
                textBox.Focus()
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Validates all rows first, then saves. Nothing is written to settings unless every effective
    ''' label is unique.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim titles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' Each row takes four controlList entries: i is the original label, i+1 the override box,
        ' i+2 the alignment combo and i+3 the type control. A blank override counts as the
        ' original title, and the set ignores case, so "Genre" and "genre" on two rows are
        ' rejected as duplicates.
        For i As Integer = 0 To Me.fieldsPanel.Controls.Count - 1 Step 4
            Dim title As String = Me.controlList(i + 1).Text
            If title.Length = 0 Then
                title = Me.controlList(i).Text
            End If

            If titles.Contains(title) Then
                MusicBee.Controls.ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("tField.msg.Labmuunu", "'{0}' is assigned to multiple fields - each field must have a unique label"), title))
                Return
            End If
            titles.Add(title)
        Next

        Dim [overrides] As New List(Of Media.Field)()

        ' The second pass builds the override list and, for custom and virtual tags, also stores
        ' their names.
        For i As Integer = 0 To Me.fieldsPanel.Controls.Count - 1 Step 4
            Dim tagCode As Media.TagCode = CType(Me.controlList(i).Tag, Media.TagCode)
            Dim displayTitle As String = Me.controlList(i + 1).Text
            Dim alignment As HorizontalAlignment

            Select Case CType(Me.controlList(i + 2), MusicBee.Controls.ComboBox).SelectedIndex
                Case 1
                    alignment = HorizontalAlignment.Center
                Case 2
                    alignment = HorizontalAlignment.Right
                Case Else
                    alignment = HorizontalAlignment.Left
            End Select

            ' Custom and virtual tags produce an override only when they differ from the Left and
            ' String default. Their title is stored separately under the tag's index either way.
            Select Case tagCode
                Case MusicBee.Media.TagCode.Custom1 To MusicBee.Media.TagCode.Custom5, _
                     MusicBee.Media.TagCode.Custom6 To MusicBee.Media.TagCode.Custom9, _
                     MusicBee.Media.TagCode.Custom10 To MusicBee.Media.TagCode.Custom16, _
                     MusicBee.Media.TagCode.Virtual1 To MusicBee.Media.TagCode.Virtual5, _
                     MusicBee.Media.TagCode.Virtual6 To MusicBee.Media.TagCode.Virtual9, _
                     MusicBee.Media.TagCode.Virtual10 To MusicBee.Media.TagCode.Virtual16, _
                     MusicBee.Media.TagCode.Virtual17 To MusicBee.Media.TagCode.Virtual25

                    Dim type As DataType
                    Select Case CType(Me.controlList(i + 3), MusicBee.Controls.ComboBox).SelectedIndex
                        Case 1
                            type = DataType.Date
                        Case 2
                            type = DataType.Number
                        Case 3
                            type = DataType.Rating
                        Case Else
                            type = DataType.String
                    End Select

                    ' For example, a virtual tag left at Left and String adds no override.
                    ' Switching it to Number or to Right adds one carrying the code, alignment,
                    ' title and type.
                    If Not alignment = HorizontalAlignment.Left OrElse Not type = DataType.String Then
                        Dim field As New Media.Field()
                        field.Code = tagCode
                        field.Alignment = alignment
                        field.DisplayTitle = displayTitle
                        field.Type = type
                        [overrides].Add(field)
                    End If

                    Select Case tagCode
                        Case MusicBee.Media.TagCode.Virtual1 To MusicBee.Media.TagCode.Virtual5, _
                             MusicBee.Media.TagCode.Virtual6 To MusicBee.Media.TagCode.Virtual9, _
                             MusicBee.Media.TagCode.Virtual10 To MusicBee.Media.TagCode.Virtual16, _
                             MusicBee.Media.TagCode.Virtual17 To MusicBee.Media.TagCode.Virtual25

                            Dim tagIndex As Integer = MusicBee.Media.File.Tagging.VirtualTags.GetTagIndex(tagCode)
                            ' Stores the box text as entered, blank included, and updates the
                            ' display title kept under the same index.
                            Settings.TaggingSettings.MetaData.VirtualTagId(tagIndex) = displayTitle
                            Media.Fields.SetVirtualFieldDisplayTitle(tagIndex, displayTitle)

                        Case MusicBee.Media.TagCode.Custom1 To MusicBee.Media.TagCode.Custom5, _
                             MusicBee.Media.TagCode.Custom6 To MusicBee.Media.TagCode.Custom9, _
                             MusicBee.Media.TagCode.Custom10 To MusicBee.Media.TagCode.Custom16

                            Dim tagIndex As Integer = MusicBee.Media.File.Tagging.CustomTags.GetTagIndex(tagCode)
                            Settings.TaggingSettings.MetaData.CustomTagName(tagIndex) = displayTitle
                            Media.Fields.SetCustomFieldDisplayTitle(tagIndex, displayTitle)
                    End Select
                Case Else
                    ' Built-in fields are overridden only when the title differs ordinally from
                    ' the original, so a case-only change counts, or when the alignment differs
                    ' from the field's original alignment. Type is never part of their override.
                    If Not String.Compare(displayTitle, Me.controlList(i).Text, StringComparison.Ordinal) = 0 _
                    OrElse Not alignment = Media.Fields.GetOriginalAlignment(tagCode) Then
                        Dim field As New Media.Field()
                        field.Code = tagCode
                        field.Alignment = alignment
                        field.DisplayTitle = displayTitle
                        [overrides].Add(field)
                    End If
            End Select
        Next

        ' Replaces the whole stored override list with this pass's entries, before
        ' SetFieldOverrides applies them.
        Settings.TaggingSettings.MetaData.FieldOverrides = [overrides].ToArray()
        
        Settings.TaggingSettings.MetaData.ReplaceBitRateWithEncodingQuality = mergeEncodingQuality.Checked

        Media.Fields.SetFieldOverrides()


        ' Empty disc and track formats default to "0" and "00". The separator may stay empty.
        If Me.tagsDiscNoFormat.Text.Length = 0 Then
            Me.tagsDiscNoFormat.Text = "0"
        End If

        If Me.tagsTrackNoFormat.Text.Length = 0 Then
            Me.tagsTrackNoFormat.Text = "00"
        End If

        Settings.TaggingSettings.MetaData.FormatDiscNo = Me.tagsDiscNoFormat.Text
        Settings.TaggingSettings.MetaData.FormatDiscAndTrackNoSeparator = Me.tagsDiscAndTrackNoSeparator.Text
        Settings.TaggingSettings.MetaData.FormatTrackNo = Me.tagsTrackNoFormat.Text

        ' OK is set only on this path, after every setting has been written.
        MyBase.DialogResult = DialogResult.OK
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' Closing here leaves DialogResult at the Cancel set in the constructor, and nothing is saved.
    ''' </summary>
    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

#Region "Private"
    ''' <summary>
    ''' Holds four controls per field in row order, and actionButton_Click indexes it in steps of
    ''' four. Position in this list is the only link between a row's controls.
    ''' </summary>
    Private controlList As New List(Of Control)()

    ''' <summary>
    ''' Holds the fields in row order and is filled once in the constructor. newText_Leave scans it
    ''' for titles that clash with other fields' code names.
    ''' </summary>
    Private ReadOnly fields As New List(Of Media.Field)()
#End Region
End Class
