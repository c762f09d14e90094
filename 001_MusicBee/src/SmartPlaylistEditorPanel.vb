Imports MusicBee.Controls
Imports MusicBee.Media

''' <summary>
''' The rules editor shown by SmartPlaylistEditor: the conditions of an auto-playlist, or of a
''' query given by its caller (custom search, library filters, highlighting rules, organiser
''' exceptions, playlist mixer). Each condition is one row: the field, the comparison and the
''' value(s). The query is changed in place when the action button is clicked; an auto-playlist
''' is also saved and RefreshPlaylist is raised.
''' </summary>
Friend NotInheritable Class SmartPlaylistEditorPanel
    Inherits DesignerPanel

    ''' <summary>
    ''' Raised only by Save, and only when the panel edits an auto-playlist, after its rename and
    ''' file write; a plain query edit never raises it.
    ''' </summary>
    Public Event RefreshPlaylist As EventHandler

    ''' <summary>One condition row.</summary>
    Private NotInheritable Class ConditionRow
        ''' <summary>
        ''' The items of FieldSelector run parallel to Codes, so SelectedIndex i means Codes(i). The
        ''' items of ComparisonSelector run parallel to the shared comparisonTypes array in the same
        ''' way.
        ''' </summary>
        Public ReadOnly FieldSelector As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .MaxDropDownItems = 20}
        Public ReadOnly ComparisonSelector As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .MaxDropDownItems = 20}
        ''' <summary>
        ''' Value1 is shown for every comparison but IsNull and IsNotNull; Value2 is shown only for
        ''' InRange and NotInRange (see SetValueFieldsVisible).
        ''' </summary>
        Public ReadOnly Value1 As New TextBox()
        Public ReadOnly Value2 As New TextBox()
        Public ReadOnly RemoveButton As New Button() With {.Text = "-"}
        ''' <summary>The field of each item of FieldSelector.</summary>
        Public ReadOnly Codes As New List(Of TagCode)(fieldCodes)
        ''' <summary>A nested query of the condition, kept as it was.</summary>
        Public Nest As Query
        ''' <summary>
        ''' The row offers no control for Nest and NestType: they are copied from the loaded
        ''' condition, and ApplyTo puts them back only when allowNesting is set.
        ''' </summary>
        Public NestType As QueryNestType
    End Class

    ''' <summary>
    ''' The shared constructor fills fieldCodes and fieldNames in step, so fieldNames(i) is the
    ''' title of fieldCodes(i). Each row copies fieldCodes into its own Codes list, so it can add an
    ''' unlisted field without changing the shared array.
    ''' </summary>
    Private Shared ReadOnly fieldCodes As TagCode()
    Private Shared ReadOnly fieldNames As Object()
    ''' <summary>
    ''' The order of this array fixes the index of every ComparisonSelector item: index 12 is
    ''' InRange and index 18 is Similar. A loaded comparison missing from it has IndexOf -1, which
    ''' becomes 0 (Is).
    ''' </summary>
    Private Shared ReadOnly comparisonTypes As QueryComparisonType() = {
        QueryComparisonType.Is, QueryComparisonType.IsNot, QueryComparisonType.Contains, QueryComparisonType.DoesNotContain,
        QueryComparisonType.StartsWith, QueryComparisonType.EndsWith, QueryComparisonType.IsNull, QueryComparisonType.IsNotNull,
        QueryComparisonType.GreaterThan, QueryComparisonType.GreaterThanEqual, QueryComparisonType.LessThan, QueryComparisonType.LessThanEqual,
        QueryComparisonType.InRange, QueryComparisonType.NotInRange, QueryComparisonType.InTheLast, QueryComparisonType.NotInTheLast,
        QueryComparisonType.MatchesRegEx, QueryComparisonType.MatchesRegExIgnoreCase, QueryComparisonType.Similar}

    Private ReadOnly parentDialog As SmartPlaylistEditor
    Private ReadOnly rows As New List(Of ConditionRow)
    Private ReadOnly nameLabel As New Label()
    Private ReadOnly nameField As New TextBox()
    Private ReadOnly matchLabel As New Label()
    Private ReadOnly combineSelector As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly conditionsPanel As New System.Windows.Forms.Panel() With {.AutoScroll = True}
    Private ReadOnly addButton As New Button() With {.Text = "+"}
    Private ReadOnly limitCheck As New CheckBox()
    Private ReadOnly limitCountField As New TextBox() With {.EditMask = StandardEditMask.Integer}
    Private ReadOnly limitTypeSelector As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly limitBySelector As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly resetButton As New Button() With {.Visible = False}
    Private ReadOnly viewButton As New Button() With {.Visible = False}
    Private ReadOnly actionButton As New Button()
    Private ReadOnly closeButton As New Button()

    ''' <summary>
    ''' Set only by the auto-playlist Load; Nothing makes Save skip the name check, the rename and
    ''' the file write.
    ''' </summary>
    Private playlist As SmartPlaylist
    ''' <summary>
    ''' query is the caller's object, changed in place only by ApplyTo in Save. originalQuery is a
    ''' clone taken at load time, which Reset shows again.
    ''' </summary>
    Private query As Query
    Private originalQuery As Query
    Private viewFilter As SmartPlaylist
    Private allowNesting As Boolean
    Private isModified As Boolean
    ''' <summary>
    ''' isLoading stops the change handlers from counting values set by code. isModified backs
    ''' SaveRequired and ConfirmClose.
    ''' </summary>
    Private isLoading As Boolean

    ''' <summary>
    ''' Runs once, before the first use of the class. Both arrays keep the order in which
    ''' Fields.GetValues returns the filterable fields.
    ''' </summary>
    Shared Sub New()
        Dim codes As New List(Of TagCode)
        Dim names As New List(Of Object)
        ' The fields a filter condition can test.
        For Each field As Field In Fields.GetValues(FieldOperations.FilterSearch)
            codes.Add(field.Code)
            names.Add(field.DisplayTitle)
        Next
        fieldCodes = codes.ToArray()
        fieldNames = names.ToArray()
    End Sub

    Public Sub New(parent As SmartPlaylistEditor)
        MyBase.New()
        parentDialog = parent
        Me.SuspendLayout()
        Me.Size = New Size(Display.GetFontScaledWidth(640), Display.GetFontScaledHeight(360))
        ' This must equal the row step used by PlaceRow (default text height plus 6 scaled
        ' pixels), so the conditions panel shows exactly six rows before it scrolls.
        Dim rowHeight As Integer = TextBox.DefaultHeight + Display.DpiScaledPx(6)
        Dim x As Integer = Display.DpiScaledPx(10)
        nameLabel.Text = Localisation.GetTranslation("AP.ctl.name:", "name:")
        nameLabel.Location = New Point(x, Display.DpiScaledPx(12))
        nameField.Bounds = New Rectangle(x + Display.GetFontScaledWidth(60), Display.DpiScaledPx(10), Display.GetFontScaledWidth(300), TextBox.DefaultHeight)
        matchLabel.Text = Localisation.GetTranslation("AP.ctl.match", "match")
        matchLabel.Location = New Point(x, nameField.Bottom + Display.DpiScaledPx(10))
        combineSelector.Bounds = New Rectangle(nameField.Left, nameField.Bottom + Display.DpiScaledPx(8), Display.GetFontScaledWidth(120), TextBox.DefaultHeight)
        ' Item 0 means all and item 1 means any. ShowQuery and ApplyTo convert CombineMethod by
        ' these two indices.
        combineSelector.AddItems(Localisation.GetTranslation("AP.ctl.all", "all of the following conditions"), Localisation.GetTranslation("AP.ctl.any", "any of the following conditions"))
        conditionsPanel.Bounds = New Rectangle(x, combineSelector.Bottom + Display.DpiScaledPx(8), Me.Width - 2 * x, 6 * rowHeight)
        addButton.Bounds = New Rectangle(x, conditionsPanel.Bottom + Display.DpiScaledPx(4), Display.GetFontScaledWidth(26), Button.DefaultHeight)
        limitCheck.Text = Localisation.GetTranslation("AP.ctl.limitto", "limit to")
        limitCheck.Location = New Point(x, addButton.Bottom + Display.DpiScaledPx(12))
        limitCountField.Bounds = New Rectangle(x + Display.GetFontScaledWidth(80), addButton.Bottom + Display.DpiScaledPx(10), Display.GetFontScaledWidth(50), TextBox.DefaultHeight)
        limitTypeSelector.Bounds = New Rectangle(limitCountField.Right + Display.DpiScaledPx(6), limitCountField.Top, Display.GetFontScaledWidth(90), TextBox.DefaultHeight)
        ' Items are added in enum value order, and ShowQuery and ApplyTo cast between
        ' SelectedIndex and QueryLimitType directly. This holds only while the enum values run 0,
        ' 1, 2 and so on without gaps; the same applies to QueryLimitBy below.
        For Each value As QueryLimitType In [Enum].GetValues(GetType(QueryLimitType))
            limitTypeSelector.AddItem(EnumHelper.GetDescription(value))
        Next
        limitBySelector.Bounds = New Rectangle(limitTypeSelector.Right + Display.DpiScaledPx(6), limitCountField.Top, Display.GetFontScaledWidth(160), TextBox.DefaultHeight)
        For Each value As QueryLimitBy In [Enum].GetValues(GetType(QueryLimitBy))
            limitBySelector.AddItem(EnumHelper.GetDescription(value))
        Next
        Dim buttonWidth As Integer = Display.GetFontScaledWidth(80)
        ' The buttons are placed from the panel's bottom edge: Cancel at the right with Save to
        ' its left, and Reset and View at the left, hidden until ShowResetButton or
        ' ShowViewButton.
        Dim buttonTop As Integer = Me.Height - Button.DefaultHeight - Display.DpiScaledPx(10)
        closeButton.Text = Localisation.CancelValue
        closeButton.Bounds = New Rectangle(Me.Width - x - buttonWidth, buttonTop, buttonWidth, Button.DefaultHeight)
        actionButton.Text = Localisation.SaveValue
        actionButton.Bounds = New Rectangle(closeButton.Left - buttonWidth - Display.DpiScaledPx(6), buttonTop, buttonWidth, Button.DefaultHeight)
        resetButton.Text = Localisation.GetTranslation("AP.btn.Reset", "Reset")
        resetButton.Bounds = New Rectangle(x, buttonTop, buttonWidth, Button.DefaultHeight)
        viewButton.Text = Localisation.GetTranslation("AP.btn.View", "View")
        viewButton.Bounds = New Rectangle(resetButton.Right + Display.DpiScaledPx(6), buttonTop, buttonWidth, Button.DefaultHeight)
        Me.Controls.AddRange(New Control() {nameLabel, nameField, matchLabel, combineSelector, conditionsPanel, addButton, limitCheck, limitCountField,
                                           limitTypeSelector, limitBySelector, resetButton, viewButton, actionButton, closeButton})
        Me.ResumeLayout(False)
        ' The change handlers only set isModified. The first values are set later by LoadQuery
        ' under isLoading, so loading does not count as an edit.
        AddHandler addButton.Click, AddressOf addButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
        AddHandler resetButton.Click, AddressOf resetButton_Click
        AddHandler viewButton.Click, AddressOf viewButton_Click
        AddHandler combineSelector.SelectedIndexChanged, AddressOf field_Changed
        AddHandler limitCheck.CheckedChanged, AddressOf field_Changed
        AddHandler limitTypeSelector.SelectedIndexChanged, AddressOf field_Changed
        AddHandler limitBySelector.SelectedIndexChanged, AddressOf field_Changed
        AddHandler nameField.TextChanged, AddressOf text_Changed
        AddHandler limitCountField.TextChanged, AddressOf text_Changed
    End Sub

    ''' <summary>
    ''' Focus goes to the first row only if a Load has already built the rows; before any Load, rows
    ''' is empty and nothing gets the focus.
    ''' </summary>
    Public Sub CompleteInitialisation()
        Me.Initialise()
        Win32Control.Initialise(conditionsPanel)
        If rows.Count > 0 Then rows(0).FieldSelector.Focus()
    End Sub

    ''' <summary>Edits an auto-playlist: its name and its rules; saving writes the playlist.</summary>
    Public Sub Load(playlist As SmartPlaylist, header As String, actionPrompt As String)
        Me.playlist = playlist
        ' A playlist with no query gets an empty one. LoadQuery edits it in place, and Save
        ' assigns it back.
        If playlist.Query Is Nothing Then playlist.Query = New Query()
        nameField.Text = playlist.Name
        LoadQuery(playlist.Query, actionPrompt, True)
    End Sub

    ''' <summary>Edits the given query in place (custom search, filters and other rules).</summary>
    Public Sub Load(query As Query, header As String, actionPrompt As String, allowNesting As Boolean, filter As SmartPlaylist)
        ' Without a playlist there is nothing to name or save to a file, so the name controls are
        ' hidden and only the query changes.
        Me.playlist = Nothing
        ' This sets the filter but not the View button's visibility, which only ShowViewButton
        ' changes.
        Me.viewFilter = filter
        nameLabel.Visible = False
        nameField.Visible = False
        LoadQuery(query, actionPrompt, allowNesting)
    End Sub

    Private Sub LoadQuery(query As Query, actionPrompt As String, allowNesting As Boolean)
        isLoading = True
        Me.query = query
        ' The clone is taken before any edit so Reset can show the rules as loaded. The query
        ' itself stays as loaded until a Save runs ApplyTo.
        Me.originalQuery = query.Clone()
        Me.allowNesting = allowNesting
        ' A Nothing prompt leaves the button with the standard Save text.
        actionButton.Text = If(actionPrompt, Localisation.SaveValue)
        ShowQuery(query)
        isLoading = False
        ' Cleared after ShowQuery so that filling the controls, and any flag left by an earlier
        ' load, does not count as a change.
        isModified = False
    End Sub

    ''' <summary>
    ''' Rebuilds every row from source, disposing the old row controls first. When source has no
    ''' conditions, one default row is added so there is always a row to fill.
    ''' </summary>
    Private Sub ShowQuery(source As Query)
        For Each row As ConditionRow In rows
            RemoveRowControls(row)
        Next
        rows.Clear()
        ' Any selects item 1; every other combine method selects item 0 (all).
        combineSelector.SelectedIndex = If(source.CombineMethod = QueryCombineMethod.Any, 1, 0)
        For Each condition As QueryCondition In source.Conditions
            AddRow(condition)
        Next
        If rows.Count = 0 Then AddRow(Nothing)
        limitCheck.Checked = source.LimitEnabled
        limitCountField.Text = source.LimitCount.ToString()
        limitTypeSelector.SelectedIndex = CInt(source.LimitType)
        limitBySelector.SelectedIndex = CInt(source.LimitSelectedBy)
    End Sub

    Public ReadOnly Property SaveRequired As Boolean
        Get
            Return isModified
        End Get
    End Property

    ''' <summary>Shows the Reset button, which puts back the rules as they were loaded.</summary>
    Public Sub ShowResetButton()
        resetButton.Visible = True
    End Sub

    ''' <summary>Shows the View button, which shows the files the edited rules select from the filter.</summary>
    Public Sub ShowViewButton(filter As SmartPlaylist)
        viewFilter = filter
        viewButton.Visible = filter IsNot Nothing
    End Sub

    ''' <summary>
    ''' With unsaved rules, asks whether to keep them. Yes saves them, No drops them, Cancel keeps
    ''' the dialog open. Without changes it answers OK.
    ''' </summary>
    Public Function ConfirmClose() As DialogResult
        ' Yes saves the rules; when the save fails (a blank playlist name), the answer becomes
        ' Cancel so the dialog stays open. No drops the edits simply by not saving, since rows
        ' reach the query only through ApplyTo.
        If Not isModified Then Return DialogResult.OK
        Dim result As DialogResult = MessageBox.Show(Me, Localisation.GetTranslation("AP.msg.Sach", "Save the changes?"), Application.ProductName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then
            If Not Save() Then Return DialogResult.Cancel
            parentDialog.DialogResult = DialogResult.OK
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds one row from a condition. Nothing gives a default row with Artist and the first
    ''' comparison (Is).
    ''' </summary>
    Private Sub AddRow(condition As QueryCondition)
        Dim row As New ConditionRow()
        row.FieldSelector.AddItems(fieldNames)
        For Each comparison As QueryComparisonType In comparisonTypes
            row.ComparisonSelector.AddItem(EnumHelper.GetDescription(comparison))
        Next
        If condition IsNot Nothing Then
            ' A condition on a field not offered (any text, ...) keeps its field as one more item.
            If Not row.Codes.Contains(condition.Field) Then
                row.Codes.Add(condition.Field)
                row.FieldSelector.AddItem(EnumHelper.GetDescription(condition.Field))
            End If
            row.FieldSelector.SelectedIndex = row.Codes.IndexOf(condition.Field)
            row.ComparisonSelector.SelectedIndex = Math.Max(0, Array.IndexOf(comparisonTypes, condition.ComparisonType))
            ' When CompareTo1 is Nothing, the list is joined with "; ", so {"Rock", "Pop"} shows
            ' as "Rock; Pop". ApplyTo passes that text back as a single string.
            row.Value1.Text = If(condition.CompareTo1, If(condition.CompareToList Is Nothing, "", String.Join("; ", condition.CompareToList)))
            row.Value2.Text = If(condition.CompareTo2, "")
            row.Nest = condition.Nest
            row.NestType = condition.NestType
        Else
            ' If Artist is not among the offered fields, IndexOf gives -1 and the first field is
            ' selected instead.
            row.FieldSelector.SelectedIndex = Math.Max(0, Array.IndexOf(fieldCodes, TagCode.Artist))
            row.ComparisonSelector.SelectedIndex = 0
        End If
        rows.Add(row)
        PlaceRow(row, rows.Count - 1)
        conditionsPanel.Controls.AddRange(New Control() {row.FieldSelector, row.ComparisonSelector, row.Value1, row.Value2, row.RemoveButton})
        Win32Control.Initialise(conditionsPanel)
        ' Runs after the comparison is selected so the value boxes fit it. The handlers are
        ' attached after that, so these first selections never mark the editor modified;
        ' addButton_Click sets the flag itself.
        SetValueFieldsVisible(row)
        AddHandler row.FieldSelector.SelectedIndexChanged, AddressOf field_Changed
        AddHandler row.ComparisonSelector.SelectedIndexChanged, AddressOf comparison_Changed
        AddHandler row.Value1.TextChanged, AddressOf text_Changed
        AddHandler row.Value2.TextChanged, AddressOf text_Changed
        AddHandler row.RemoveButton.Click, AddressOf removeButton_Click
    End Sub

    Private Sub PlaceRow(row As ConditionRow, index As Integer)
        ' The row index times the row step, plus AutoScrollPosition.Y, which is negative when the
        ' panel is scrolled. For example, with a 26 px step, index 3 and a 40 px scroll, the top
        ' is 78 − 40 = 38.
        Dim top As Integer = index * (TextBox.DefaultHeight + Display.DpiScaledPx(6)) + conditionsPanel.AutoScrollPosition.Y
        Dim fieldWidth As Integer = Display.GetFontScaledWidth(150)
        Dim valueWidth As Integer = Display.GetFontScaledWidth(130)
        row.FieldSelector.Bounds = New Rectangle(0, top, fieldWidth, TextBox.DefaultHeight)
        row.ComparisonSelector.Bounds = New Rectangle(row.FieldSelector.Right + Display.DpiScaledPx(4), top, Display.GetFontScaledWidth(130), TextBox.DefaultHeight)
        row.Value1.Bounds = New Rectangle(row.ComparisonSelector.Right + Display.DpiScaledPx(4), top, valueWidth, TextBox.DefaultHeight)
        ' Value2 is half as wide as Value1, since it holds only the upper end of a range.
        row.Value2.Bounds = New Rectangle(row.Value1.Right + Display.DpiScaledPx(4), top, valueWidth \ 2, TextBox.DefaultHeight)
        row.RemoveButton.Bounds = New Rectangle(row.Value2.Right + Display.DpiScaledPx(4), top, Display.GetFontScaledWidth(26), TextBox.DefaultHeight)
    End Sub

    ''' <summary>
    ''' Only removes and disposes the controls. The caller drops the entry from rows (ShowQuery
    ''' clears the list; removeButton_Click calls RemoveAt).
    ''' </summary>
    Private Sub RemoveRowControls(row As ConditionRow)
        For Each ctrl As Control In New Control() {row.FieldSelector, row.ComparisonSelector, row.Value1, row.Value2, row.RemoveButton}
            conditionsPanel.Controls.Remove(ctrl)
            ctrl.Dispose()
        Next
    End Sub

    ''' <summary>A range takes two values, an empty/not empty test none.</summary>
    Private Shared Sub SetValueFieldsVisible(row As ConditionRow)
        ' An unselected comparison (-1) is treated as the first one, Is.
        Dim comparison As QueryComparisonType = comparisonTypes(Math.Max(0, row.ComparisonSelector.SelectedIndex))
        row.Value1.Visible = comparison <> QueryComparisonType.IsNull AndAlso comparison <> QueryComparisonType.IsNotNull
        row.Value2.Visible = comparison = QueryComparisonType.InRange OrElse comparison = QueryComparisonType.NotInRange
    End Sub

    ''' <summary>Builds the query shown in the rows into target.</summary>
    Private Sub ApplyTo(target As Query)
        ' Rebuilds the target's conditions from scratch, in row order.
        target.CombineMethod = If(combineSelector.SelectedIndex = 1, QueryCombineMethod.Any, QueryCombineMethod.All)
        target.ClearConditions()
        For Each row As ConditionRow In rows
            ' A row with no field selected is left out of the query.
            If row.FieldSelector.SelectedIndex < 0 Then Continue For
            Dim field As TagCode = row.Codes(row.FieldSelector.SelectedIndex)
            Dim comparison As QueryComparisonType = comparisonTypes(Math.Max(0, row.ComparisonSelector.SelectedIndex))
            Dim condition As QueryCondition
            Select Case comparison
                Case QueryComparisonType.InRange, QueryComparisonType.NotInRange
                    condition = New QueryCondition(field, comparison, row.Value1.Text, row.Value2.Text)
                Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
                    ' An empty test keeps no value, so any text left in the hidden Value1 box is
                    ' dropped.
                    condition = New QueryCondition(field, comparison, CStr(Nothing))
                Case Else
                    ' Value2 is ignored here, even when it still holds text from an earlier range
                    ' choice.
                    condition = New QueryCondition(field, comparison, row.Value1.Text)
            End Select
            ' Without allowNesting the condition is added with no nest, which drops any nest the
            ' loaded condition had.
            If row.Nest IsNot Nothing AndAlso allowNesting Then condition.SetNestConditions(row.NestType, row.Nest)
            target.AddCondition(condition)
        Next
        target.LimitEnabled = limitCheck.Checked
        Dim count As Integer
        ' A count that is not a positive integer, such as "0" or "abc", leaves the target's
        ' LimitCount unchanged.
        If Integer.TryParse(limitCountField.Text, count) AndAlso count > 0 Then target.LimitCount = count
        If limitTypeSelector.SelectedIndex >= 0 Then target.LimitType = CType(limitTypeSelector.SelectedIndex, QueryLimitType)
        If limitBySelector.SelectedIndex >= 0 Then target.LimitSelectedBy = CType(limitBySelector.SelectedIndex, QueryLimitBy)
    End Sub

    ''' <summary>Writes the rules into the query; an auto-playlist is renamed and saved too.</summary>
    Private Function Save() As Boolean
        ' Only an auto-playlist needs a name. A blank or whitespace-only name stops the save
        ' before anything is written and puts the focus on the name field.
        If playlist IsNot Nothing AndAlso nameField.Text.Trim().Length = 0 Then
            nameField.Focus()
            Return False
        End If
        ' The query is edited in place, so a caller holding the same Query object sees the new
        ' rules at once.
        ApplyTo(query)
        If playlist IsNot Nothing Then
            ' A new name moves the playlist's file (Rename), so no copy stays under the old name. A
            ' playlist mixer's criterion has no file of its own: its mix saves it.
            Dim hasFile As Boolean = Not playlist.ContentLocation.Url.IsEmpty
            ' Names are compared after trimming. hasFile decides between Rename, which moves the
            ' playlist's file, and only setting Name.
            If playlist.Name <> nameField.Text.Trim() Then
                If hasFile Then playlist.Rename(nameField.Text.Trim()) Else playlist.Name = nameField.Text.Trim()
            End If
            playlist.Query = query
            ' The file is written only when the playlist has one; RefreshPlaylist is raised either
            ' way.
            If hasFile Then playlist.Save()
            RaiseEvent RefreshPlaylist(Me, EventArgs.Empty)
        End If
        ' Cleared after every successful save, so a later ConfirmClose answers OK without asking.
        isModified = False
        Return True
    End Function

    Private Sub field_Changed(sender As Object, e As EventArgs)
        ' Shared by all selectors and the limit check box. Changes made while isLoading is set do
        ' not count as edits.
        If Not isLoading Then isModified = True
    End Sub

    Private Sub text_Changed(sender As Object, e As TextChangedEventArgs)
        If Not isLoading Then isModified = True
    End Sub

    ''' <summary>
    ''' Finds the row whose comparison list raised the event and updates its value boxes. The
    ''' modified flag then goes through field_Changed, so it also respects isLoading.
    ''' </summary>
    Private Sub comparison_Changed(sender As Object, e As EventArgs)
        For Each row As ConditionRow In rows
            If row.ComparisonSelector Is sender Then SetValueFieldsVisible(row)
        Next
        field_Changed(sender, e)
    End Sub

    Private Sub addButton_Click(sender As Object, e As EventArgs)
        AddRow(Nothing)
        isModified = True
    End Sub

    Private Sub removeButton_Click(sender As Object, e As EventArgs)
        ' The sender identifies the row; -1 means the button belongs to no current row.
        Dim index As Integer = rows.FindIndex(Function(row) row.RemoveButton Is sender)
        If index = -1 Then Return
        RemoveRowControls(rows(index))
        rows.RemoveAt(index)
        ' Only the rows after the removed one move up a step. For example, removing row 1 of 4
        ' moves rows 2 and 3 into slots 1 and 2.
        For i As Integer = index To rows.Count - 1
            PlaceRow(rows(i), i)
        Next
        isModified = True
    End Sub

    Private Sub resetButton_Click(sender As Object, e As EventArgs)
        ' Shows the rules as loaded without touching query. It is marked modified because only
        ' Save writes the reset rules into query.
        isLoading = True
        ShowQuery(originalQuery)
        isLoading = False
        isModified = True
    End Sub

    ''' <summary>Tells how many files of the filter the rules as edited select.</summary>
    Private Sub viewButton_Click(sender As Object, e As EventArgs)
        If viewFilter Is Nothing Then Return
        ' The edited rules go into a fresh Query, so the query being edited is not changed. Here a
        ' limit count that is not a positive integer stays at the new Query's default.
        Dim edited As New Query()
        ApplyTo(edited)
        Dim files As List(Of MediaFile) = viewFilter.GetFiles(edited)
        ' The message box takes the panel's own Text as its caption.
        MessageBox.Show(Me, StringHelper.GetCountPrompt(ItemType.File, files.Count), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        ' The panel closes only when Save succeeded; a blank playlist name keeps it open.
        If Save() Then OnPanelClosing(DialogResult.OK)
    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        ' Cleared before closing so that ConfirmClose then answers OK. Nothing is written, since
        ' only Save changes query.
        isModified = False
        OnPanelClosing(DialogResult.Cancel)
    End Sub
End Class
