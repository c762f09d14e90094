' Edits the rules of a smart playlist, a library filter or a standalone query, with one row of
' tag, comparison and value controls per rule inside a scrolling panel. LoadPlaylist or LoadQuery
' must run once the control has a parent, because both take that parent as the host form before
' LoadCriteria builds the rows; BeginRename and EnableAutoClose then adjust the layout. The row
' methods share the rows list, rowCount and lineCount. LayoutRows renumbers every row control's
' Tag, so click and change handlers can find their row by position. On save, the rows are read
' back into TagCondition rules on the criteria, and when a playlist is loaded its source, limit,
' shuffle and grouping controls are written to it as well.
Imports System.Text
Imports System.Text.RegularExpressions
Imports MusicBee.Media

Friend NotInheritable Class AutoPlaylistEditor

#Region "Constructor and declarations"

    ''' <summary>
    ''' Pairs the text of one comparison choice with the query comparison it stands for. Save reads
    ''' a row's comparison combo index as a position in one of the arrays below, and load selects
    ''' the position whose entry matches the stored rule, so the position of each entry is what
    ''' links the combo to the rule.
    ''' </summary>
    Private Structure ComparisonOption
        Public Name As String
        Public ComparisonType As QueryComparisonType

        Public Sub New(ByVal text As String, ByVal comparison As QueryComparisonType)
            Me.Name = text
            Me.ComparisonType = comparison
        End Sub
    End Structure

    ''' <summary>
    ''' Holds the controls and state of one condition row. LayoutRows sets each control's Tag to the
    ''' row's current position, and the handlers use that Tag to index into rows. The nest fields
    ''' stay Nothing until a nested condition is attached. SecondValueControl and RangeLabel are
    ''' Nothing when no second value is shown, and RemoveRow and the layout code check for this
    ''' before touching them.
    ''' </summary>
    Private NotInheritable Class ConditionRow
        Public ReadOnly TagCombo As ComboBoxControl
        Public SelectedTag As TagCode
        Public DataKind As DataType
        Public ReadOnly ComparisonCombo As ComboBoxControl
        Public ValueControl As TooltipControl
        Public Modified As Boolean
        Public SecondValueControl As TooltipControl
        ''' <summary>
        ''' Entries for the "is any of" and "is not any of" comparisons. The value change handlers
        ''' re-split the value text into this list, and save passes the list to the rule instead of
        ''' the text.
        ''' </summary>
        Public Values As List(Of String)
        Public RangeLabel As TextLabel
        Public NestModeCombo As ComboBoxControl
        ''' <summary>
        ''' Unlike the other row controls, whose Tag holds the row index, this link's Tag holds the
        ''' nested PlaylistCriteria for the row's rule, and its text shows that criteria as a
        ''' string.
        ''' </summary>
        Public NestLink As AttachedButton
        Public RemoveNestButton As MessageButton
        Public ReadOnly RemoveButton As MessageButton
        Public ReadOnly AddButton As MessageButton
        Public ReadOnly AddNestButton As MessageButton

        ''' <summary>
        ''' DataKind starts as None and the value controls start as Nothing. The nest controls are
        ''' not supplied here; CreateNestControls adds them later for rows that get a nested
        ''' condition.
        ''' </summary>
        Public Sub New(ByVal tagBox As ComboBoxControl, ByVal comparisonBox As ComboBoxControl, ByVal removeBtn As MessageButton, ByVal addBtn As MessageButton, ByVal addNestBtn As MessageButton)
            Me.TagCombo = tagBox
            Me.DataKind = DataType.None
            Me.ComparisonCombo = comparisonBox
            Me.ValueControl = Nothing
            Me.SecondValueControl = Nothing
            Me.RangeLabel = Nothing
            Me.RemoveButton = removeBtn
            Me.AddButton = addBtn
            Me.AddNestButton = addNestBtn
        End Sub
    End Class

    Public Delegate Sub PresetSavedHandler(ByVal criteria As PlaylistCriteria)

    ''' <summary>
    ''' Raised by the update-now button after the playlist's live state is refreshed.
    ''' </summary>
    Public Event Accepted As EventHandler
    ''' <summary>
    ''' Raised with the edited criteria when a save succeeds in auto-close mode, before the dialog
    ''' closes or stays open depending on the stored setting.
    ''' </summary>
    Public Event ResultSaved As PresetSavedHandler

    ''' <summary>
    ''' Set to True after a preset file is loaded into the rows, and set to False again after either
    ''' save button succeeds.
    ''' </summary>
    Public PresetModified As Boolean = False
    Private hostForm As FormBase
    ''' <summary>
    ''' Height of one row line: the default text box height plus one pixel. LayoutRows advances by
    ''' this amount for each row and each nest line, and AdjustHeight resizes the form by multiples
    ''' of it.
    ''' </summary>
    Private ReadOnly rowHeight As Integer = TextBoxControl.DefaultHeight + 1
    ''' <summary>
    ''' Placeholder shown in an artist "similar to" value box when the stored value is empty. Save
    ''' turns this text, or the playing-track text, back into an empty value.
    ''' </summary>
    Private ReadOnly currentArtistText As String = Localiser.GetText("AP.msg.[cpart]", "[current playing artist]")
    Private ReadOnly isAnyOfText As String = Localiser.GetText("AP.msg.isanof", "is any of")
    Private ReadOnly isNotAnyOfText As String = Localiser.GetText("AP.msg.inao", "is not any of")
    Private ReadOnly inTagHierarchyText As String = Localiser.GetText("AP.msg.intaghier", "in tag hierarchy")
    Private ReadOnly tagColumns As New List(Of ColumnDefinition)

    ''' <summary>
    ''' Comparisons for string and URL tags. For the ArtistPeople and Title tags, save treats a
    ''' combo index equal to this array's length as Similar, so for those tags the "similar to"
    ''' choice sits right after these thirteen entries.
    ''' </summary>
    Private ReadOnly stringComparisons As ComparisonOption() = _
      {New ComparisonOption(Localiser.GetText("AP.msg.is", "is"), QueryComparisonType.Is) _
      , New ComparisonOption(Localiser.GetText("AP.msg.isno", "is not"), QueryComparisonType.IsNot) _
      , New ComparisonOption(isAnyOfText, QueryComparisonType.IsIn) _
      , New ComparisonOption(isNotAnyOfText, QueryComparisonType.IsNotIn) _
      , New ComparisonOption(Localiser.GetText("AP.msg.haava", "has a value"), QueryComparisonType.IsNotNull) _
      , New ComparisonOption(Localiser.GetText("AP.msg.hanova", "has no value"), QueryComparisonType.IsNull) _
      , New ComparisonOption(Localiser.GetText("AP.msg.stwi", "starts with"), QueryComparisonType.StartsWith) _
      , New ComparisonOption(Localiser.GetText("AP.msg.enwi", "ends with"), QueryComparisonType.EndsWith) _
      , New ComparisonOption(Localiser.GetText("AP.msg.contains", "contains"), QueryComparisonType.Contains) _
      , New ComparisonOption(Localiser.GetText("AP.msg.donoco", "does not contain"), QueryComparisonType.DoesNotContain) _
      , New ComparisonOption(inTagHierarchyText, QueryComparisonType.InTagHierarchy) _
      , New ComparisonOption(Localiser.GetText("AP.msg.maRe", "match RegEx"), QueryComparisonType.MatchesRegEx) _
      , New ComparisonOption(Localiser.GetText("AP.msg.maRe.2", "match RegEx/i"), QueryComparisonType.MatchesRegExIgnoreCase)}

    ''' <summary>
    ''' The string list without "starts with" and "ends with"; used for enum tags other than
    ''' Playlists and LibraryFilterName.
    ''' </summary>
    Private ReadOnly enumComparisons As ComparisonOption() = _
      {New ComparisonOption(Localiser.GetText("AP.msg.is", "is"), QueryComparisonType.Is) _
      , New ComparisonOption(Localiser.GetText("AP.msg.isno", "is not"), QueryComparisonType.IsNot) _
      , New ComparisonOption(isAnyOfText, QueryComparisonType.IsIn) _
      , New ComparisonOption(isNotAnyOfText, QueryComparisonType.IsNotIn) _
      , New ComparisonOption(Localiser.GetText("AP.msg.haava", "has a value"), QueryComparisonType.IsNotNull) _
      , New ComparisonOption(Localiser.GetText("AP.msg.hanova", "has no value"), QueryComparisonType.IsNull) _
      , New ComparisonOption(Localiser.GetText("AP.msg.contains", "contains"), QueryComparisonType.Contains) _
      , New ComparisonOption(Localiser.GetText("AP.msg.donoco", "does not contain"), QueryComparisonType.DoesNotContain) _
      , New ComparisonOption(inTagHierarchyText, QueryComparisonType.InTagHierarchy) _
      , New ComparisonOption(Localiser.GetText("AP.msg.maRe", "match RegEx"), QueryComparisonType.MatchesRegEx) _
      , New ComparisonOption(Localiser.GetText("AP.msg.maRe.2", "match RegEx/i"), QueryComparisonType.MatchesRegExIgnoreCase)}

    ' some tags can only be queried with is/is not/is any of/is not any of
    Private ReadOnly listComparisons As ComparisonOption() = _
      {New ComparisonOption(Localiser.GetText("AP.msg.is", "is"), QueryComparisonType.Is) _
      , New ComparisonOption(Localiser.GetText("AP.msg.isno", "is not"), QueryComparisonType.IsNot) _
      , New ComparisonOption(isAnyOfText, QueryComparisonType.IsIn) _
      , New ComparisonOption(isNotAnyOfText, QueryComparisonType.IsNotIn) _
      , New ComparisonOption(Localiser.GetText("AP.msg.haava", "has a value"), QueryComparisonType.IsNotNull) _
      , New ComparisonOption(Localiser.GetText("AP.msg.hanova", "has no value"), QueryComparisonType.IsNull)}

    ' some tags can only be queried as ordinals
    Private ReadOnly numberComparisons As ComparisonOption() = _
      {New ComparisonOption(Localiser.GetText("AP.msg.is", "is"), QueryComparisonType.Is) _
      , New ComparisonOption(Localiser.GetText("AP.msg.isno", "is not"), QueryComparisonType.IsNot) _
      , New ComparisonOption(Localiser.GetText("AP.msg.isgrth", "is greater than"), QueryComparisonType.GreaterThan) _
      , New ComparisonOption(Localiser.GetText("AP.msg.isleth", "is less than"), QueryComparisonType.LessThan) _
      , New ComparisonOption(Localiser.GetText("AP.msg.inra", "in range"), QueryComparisonType.InRange) _
      , New ComparisonOption(Localiser.GetText("AP.msg.noinra", "not in range"), QueryComparisonType.NotInRange) _
      , New ComparisonOption(Localiser.GetText("AP.msg.haava", "has a value"), QueryComparisonType.IsNotNull) _
      , New ComparisonOption(Localiser.GetText("AP.msg.hanova", "has no value"), QueryComparisonType.IsNull)}

    ''' <summary>
    ''' Date comparisons reuse GreaterThan and LessThan as "after" and "before". The two "in the
    ''' last" entries combine an amount with a unit taken from the second value control.
    ''' </summary>
    Private Shared ReadOnly dateComparisons As ComparisonOption() = _
      {New ComparisonOption(Localiser.GetText("AP.msg.is", "is"), QueryComparisonType.Is) _
      , New ComparisonOption(Localiser.GetText("AP.msg.isno", "is not"), QueryComparisonType.IsNot) _
      , New ComparisonOption(Localiser.GetText("AP.msg.isaf", "is after"), QueryComparisonType.GreaterThan) _
      , New ComparisonOption(Localiser.GetText("AP.msg.isbe", "is before"), QueryComparisonType.LessThan) _
      , New ComparisonOption(Localiser.GetText("AP.msg.iitl", "is in the last"), QueryComparisonType.InTheLast) _
      , New ComparisonOption(Localiser.GetText("AP.msg.initl", "is not in the last"), QueryComparisonType.NotInTheLast) _
      , New ComparisonOption(Localiser.GetText("AP.msg.haava", "has a value"), QueryComparisonType.IsNotNull) _
      , New ComparisonOption(Localiser.GetText("AP.msg.hanova", "has no value"), QueryComparisonType.IsNull)}

    ''' <summary>
    ''' Only "is" and "is not". Save reads boolean rows through stringComparisons, which gives the
    ''' same result because that array also starts with Is and IsNot.
    ''' </summary>
    Private Shared ReadOnly booleanComparisons As ComparisonOption() = _
      {New ComparisonOption(Localiser.GetText("AP.msg.istrue", "is true"), QueryComparisonType.Is) _
      , New ComparisonOption(Localiser.GetText("AP.msg.isnotrue", "is false"), QueryComparisonType.IsNot)}

    Private ReadOnly similarComparison As New ComparisonOption(Localiser.GetText("AP.msg.similarTo", "similar to"), QueryComparisonType.Similar)

    ''' <summary>
    ''' Scrolling host for the row controls; once more than eight lines exist, AdjustHeight gives it
    ''' a scroll height instead of growing the form.
    ''' </summary>
    Private ReadOnly rulesPanel As New ScrollHost()
    ''' <summary>
    ''' Rows in display order; a row's position here is the index that LayoutRows stores in its
    ''' controls' Tag.
    ''' </summary>
    Private ReadOnly rows As New List(Of ConditionRow)
    ''' <summary>
    ''' Set at the end of LoadPlaylist and LoadQuery. Until then SetDirty, the limit handlers and
    ''' the source check handlers ignore the events caused by filling the controls.
    ''' </summary>
    Private isLoaded As Boolean = False
    ''' <summary>
    ''' Mirrors the dirty flag through SetDirty. Save reads it to switch live updating on before the
    ''' checkbox state is applied.
    ''' </summary>
    Private pendingChanges As Boolean = False
    Private isFilterMode As Boolean = False
    Private useDefaults As Boolean = True
    Private autoCloseEnabled As Boolean = False
    Private presetFolder As FolderPath = Nothing
    ''' <summary>
    ''' Set while tagColumns is built, to the one-based combo position of the column whose code was
    ''' Artist.
    ''' </summary>
    Private artistTagIndex As Integer
    ''' <summary>
    ''' Number of rows, kept equal to rows.Count by AddRow and RemoveRow; the parameterless AddRow
    ''' inserts at this index.
    ''' </summary>
    Private rowCount As Integer = 0
    ''' <summary>
    ''' Visible lines in the rules panel, counting a nest line as an extra line. It starts at one
    ''' for the row every editor has.
    ''' </summary>
    Private lineCount As Integer = 1
    ''' <summary>
    ''' Nothing in query mode. This is what save tests to decide whether sources, layout, shuffle
    ''' and grouping are written.
    ''' </summary>
    Private playlist As SmartPlaylist2 = Nothing
    Private criteria As PlaylistCriteria = Nothing
    ''' <summary>
    ''' Library filter being edited, set by BeginRename; when set, save renames it and applies the
    ''' layout to it instead of running the playlist checks.
    ''' </summary>
    Private renameTarget As SmartPlaylist2 = Nothing
    Private allowRename As Boolean = False
    Private presetName As String = ""
    Private folders As New SortedItemList()
    ''' <summary>
    ''' Number of library filter entries in cboLibraries. They sit at indexes 1 to filterCount,
    ''' after the music library at 0 and before the four fixed sources.
    ''' </summary>
    Private filterCount As Integer = 0
    Private filters As List(Of SmartPlaylist2)
    Private contextMenu As PlacedContextMenu = Nothing
    ''' <summary>
    ''' Rectangles drawn as borders by OnPaint. In query mode headerBounds is emptied so its border
    ''' is skipped.
    ''' </summary>
    Private headerBounds As Rectangle
    Private optionsBounds As Rectangle

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Localiser.ApplyTranslations("AP", Me.Controls)
        Me.ResizeAndTheme()

        ' The design-time rectangles are scaled, then the header's height is recomputed so it ends
        ' nine scaled pixels above the options box.
        Me.headerBounds = DisplayScale.ScaleBounds(New Rectangle(10, 9, 575, 102))
        Me.optionsBounds = DisplayScale.ScaleBounds(New Rectangle(10, 142, 575, 215))
        Me.headerBounds.Height = Me.optionsBounds.Top - DisplayScale.ScaleVertical(9) - Me.headerBounds.Top

        ' The rules panel starts just below the combine-method combo, runs from 19 scaled pixels
        ' to the description box's right edge, and is one row high; AdjustHeight grows it as rows
        ' are added.
        Me.rulesPanel.ContentBounds = New Rectangle(DisplayScale.ScaleHorizontal(19), Me.cboCombineMethod.BottomEdge + 9, CType(Me.txtDescription, ScrollHost).RightEdge - DisplayScale.ScaleHorizontal(19), Me.rowHeight)
        Me.rulesPanel.IsLocked = False
        Me.rulesPanel.ScrollBarsMode = ScrollBars.Vertical
        Me.rulesPanel.FullWidthContent = True
        ' One wheel notch scrolls by about one row.
        Me.rulesPanel.WheelScrollLines = TextBoxControl.DefaultHeight + 2
        Me.rulesPanel.TabStop = False
        Me.rulesPanel.TabIndex = 10
        Me.Controls.Add(Me.rulesPanel)
        Me.rulesPanel.MarkSuppressed()

        Me.lblName.Text = Localiser.GetText("ePlay.ctl.FD36AC22", "name:")
        Me.lblSelectBy.Text = Localiser.GetText("Main.menu.selby", "select by") & ":"
        If Localiser.UseLowerCase Then
            Me.lblSelectBy.Text = Me.lblSelectBy.Text.ToLower()
        End If
        Me.cboLayout.DropDownWidth = DisplayScale.ScaleHorizontal(120)
        Me.cboPlaylists.TopEdge = Me.cboLibraries.BottomEdge + DisplayScale.ScaleTable(1)
        CType(Me.txtFolders, ScrollHost).TopEdge = Me.cboPlaylists.BottomEdge + DisplayScale.ScaleTable(1)
        Me.txtFolders._themeSet.Highlighted.BorderColor = Me.txtFolders._themeSet.Normal.BorderColor
        Me.txtFolders.PrepareContent()
        ' Places the layout label three pixels left of its combo. The description label and box
        ' are then moved left by the same distance that separates the description label from the
        ' layout label, but they stop 10 pixels right of the libraries combo. For example, with
        ' the description label at 300, the layout label at 250 and the libraries combo ending at
        ' 260, the offset of 50 would leave 250 < 270, so it becomes 300 − 260 − 10 = 30 and the
        ' label lands at 270.
        Me.lblLayout.LeftEdge = Me.cboLayout.LeftEdge - Me.lblLayout.ItemWidth - 3
        Dim offset As Integer = Me.lblDescription.LeftEdge - Me.lblLayout.LeftEdge
        If Me.lblDescription.LeftEdge - offset < Me.cboLibraries.RightEdge + 10 Then
            offset = Me.lblDescription.LeftEdge - Me.cboLibraries.RightEdge - 10
        End If
        Me.lblDescription.LeftEdge -= offset
        Me.lblDescription.Text = Localiser.GetText("RSE.ctl.9DE36B46", "description:")
        CType(Me.txtDescription, ScrollHost).LeftEdge -= offset
        ' Widening the box by the same offset keeps its right edge where it was.
        CType(Me.txtDescription, ScrollHost).ItemWidth += offset

        Me.cboCombineMethod.LeftEdge = Me.lblMatch.RightEdge + 1
        If Localiser.IsLargeTranslation() Then
            Me.cboCombineMethod.ItemWidth += DisplayScale.ScaleHorizontal(10)
        End If
        Me.lblConditions.LeftEdge = Me.cboCombineMethod.RightEdge + 7

        ' If the widest source checkbox would reach past the source combos, all three combos are
        ' moved right to start where it ends, so they stay in one column.
        Dim sourceWidth As Integer = FormBase.GetMaxWidth(New TooltipControl() {Me.chkLibrary, Me.chkPlaylists, Me.chkFolders})
        If Me.cboLibraries.LeftEdge < Me.chkLibrary.LeftEdge + sourceWidth Then
            Me.cboLibraries.LeftEdge = Me.chkLibrary.LeftEdge + sourceWidth
            Me.cboPlaylists.LeftEdge = Me.cboLibraries.LeftEdge
            CType(Me.txtFolders, ScrollHost).LeftEdge = Me.cboLibraries.LeftEdge
        End If
        Me.btnIncluded.LeftEdge = Me.btnExcluded.RightEdge + 10
        FormBase.AlignColumns(New TooltipControl() {Me.chkLimit, Me.lblShuffle, Me.lblSelectBy}, New TooltipControl() {Me.txtLimitCount, Me.cboShuffle, Me.cboSelectBy})
        Me.cboLimitType.LeftEdge = Me.cboShuffle.RightEdge - Me.cboLimitType.ItemWidth
        Me.lblSelectedBy.LeftEdge = Me.cboLimitType.RightEdge + 12
        Me.cboLimitBy.LeftEdge = Me.lblSelectedBy.RightEdge + 4
        Me.lblDifferentArtist.LeftEdge = Me.cboShuffle.RightEdge + 12
        Me.trkArtistWeight.LeftEdge = Me.lblDifferentArtist.RightEdge + 2
        Me.lblSameArtist.LeftEdge = Me.trkArtistWeight.RightEdge + 12

        CType(Me.btnUpdateNow, TooltipControl).Font = Fonts.SmallFont
        Me.btnUpdateNow.LeftEdge = Me.chkLiveUpdate.RightEdge + DisplayScale.ScaleTable(15)
        CType(Me.btnExcluded, TooltipControl).Font = Fonts.SmallFont
        CType(Me.btnIncluded, TooltipControl).Font = Fonts.SmallFont

        Me.btnSavePreset.Text = Localiser.SaveButtonText & "..."
        Me.btnSave.ApplyButtonType(ArrangeMode.Accept)
        Me.btnCancel.ApplyButtonType(ArrangeMode.Cancel)

        Me.chkLibrary.AddCheckedChanged(AddressOf Me.chkLibrary_CheckedChanged)
        Me.cboLibraries.AddItemCheck(AddressOf Me.cboLibraries_ItemCheck)
        Me.chkPlaylists.AddCheckedChanged(AddressOf Me.chkPlaylists_CheckedChanged)
        Me.chkFolders.AddCheckedChanged(AddressOf Me.chkFolders_CheckedChanged)
        Me.txtFolders.AddButtonClick(AddressOf Me.txtFolders_ButtonClick)
        AddHandler Me.btnIncluded.Click, AddressOf Me.btnIncluded_Click
        AddHandler Me.btnExcluded.Click, AddressOf Me.btnExcluded_Click
        ' Typing a real change into the limit count ticks the limit checkbox, so entering a number
        ' is enough to turn the limit on.
        Me.txtLimitCount.AddTextChanged(Sub(sender As Object, e As TrackChangedEventArgs)
                                            If e.IsChanged() Then
                                                Me.chkLimit.Checked = True
                                            End If
                                        End Sub)
        Me.cboLimitType.AddSelectedIndexChanged(AddressOf Me.cboLimitType_SelectedIndexChanged)
        ' Picking a limit order ticks the limit checkbox only after loading, so setting the stored
        ' value during load does not change the stored limit flag.
        Me.cboLimitBy.AddSelectedIndexChanged(Sub(sender As Object, e As EventArgs)
                                                  If Me.isLoaded Then
                                                      Me.chkLimit.Checked = True
                                                  End If
                                              End Sub)
        Me.cboShuffle.AddSelectedIndexChanged(AddressOf Me.cboShuffle_SelectedIndexChanged)
        ' Update-now is only useful when live updating is off, so it is enabled exactly when the
        ' checkbox is cleared.
        Me.chkLiveUpdate.AddCheckedChanged(Sub(sender As Object, e As EventArgs)
                                               Me.btnUpdateNow.EnabledFlag = Not Me.chkLiveUpdate.Checked
                                           End Sub)
        ' Clears pendingChanges, refreshes the playlist's live state and raises Accepted without
        ' saving the editor's other changes.
        AddHandler Me.btnUpdateNow.Click, Sub(sender As Object, e As EventArgs)
                                              Me.pendingChanges = False
                                              Me.playlist.RefreshLiveState()
                                              RaiseEvent Accepted(Me, EventArgs.Empty)
                                          End Sub
        AddHandler Me.btnLoadPreset.Click, AddressOf Me.btnLoadPreset_Click
        AddHandler Me.btnSavePreset.Click, AddressOf Me.btnSavePreset_Click
        AddHandler Me.btnCancel.Click, AddressOf Me.btnCancel_Click
        AddHandler Me.btnSave.Click, AddressOf Me.btnSave_Click
    End Sub

#End Region

#Region "Top-level form functions"

    ''' <summary>
    ''' Puts the focus on the description when there is no criteria, else on the name box when it is
    ''' enabled, else on the first row's value when that is a text box. It then makes save and
    ''' cancel the host form's accept and cancel buttons and hooks the change handlers.
    ''' </summary>
    Public Overrides Sub __ndef1659a33fcc29f747628c3()
        If Me.criteria Is Nothing Then
            Me.txtDescription.FocusControl()
        ElseIf Me.txtName.GetEnabled() Then
            Me.txtName.FocusControl()
        ElseIf TypeOf Me.rows(0).ValueControl Is TextBoxControl Then
            DirectCast(Me.rows(0).ValueControl, TextBoxControl).FocusControl()
        End If
        Me.hostForm.AcceptButton = Me.btnSave
        Me.hostForm.CancelButton = Me.btnCancel
        Me.HookChangeHandlers()
    End Sub

    Public Overrides Function HasChanges() As Boolean
        Return MyBase.HasChanges()
    End Function

    ''' <summary>
    ''' Before loading finishes, and when the value equals the current dirty state, the call does
    ''' nothing. Otherwise the base flag and pendingChanges are both updated.
    ''' </summary>
    Public Overrides Sub SetDirty(ByVal value As Boolean)
        If Me.isLoaded AndAlso value <> MyBase.HasChanges() Then
            MyBase.SetDirty(value)
            Me.pendingChanges = value
        End If
    End Sub

    ''' <summary>
    ''' Opens in playlist mode: a Nothing title means no filter mode, and the save button uses the
    ''' standard save text.
    ''' </summary>
    Public Sub LoadPlaylist(ByVal playlist As SmartPlaylist2)
        Me.LoadPlaylist(playlist, Nothing, Localiser.SaveButtonText)
    End Sub

    ''' <summary>
    ''' Only whether title is Nothing is used here. A non-Nothing title switches to filter mode:
    ''' name and layout are disabled, the header shrinks by 26 scaled pixels, and every control
    ''' above the save button moves up by that much.
    ''' </summary>
    Public Sub LoadPlaylist(ByVal playlist As SmartPlaylist2, ByVal title As String, ByVal saveText As String)
        Me.hostForm = DirectCast(Me.Parent, FormBase)

        If title IsNot Nothing Then
            Me.isFilterMode = True
            Me.lblLayout.SetEnabled(False)
            Me.cboLayout.SetEnabled(False)
            Me.lblName.SetEnabled(False)
            Me.txtName.SetEnabled(False)
            Dim shift As Integer = DisplayScale.ScaleVertical(26)
            Me.headerBounds.Height -= shift
            Me.optionsBounds.Y -= shift
            For Each ctl As Control In Me.Controls
                If ctl.Top < Me.btnSave.TopEdge Then
                    ' TooltipControl is moved through TopEdge, other controls through Top.
                    If Not TypeOf ctl Is TooltipControl Then
                        ctl.Top -= shift
                    Else
                        DirectCast(ctl, TooltipControl).TopEdge -= shift
                    End If
                End If
            Next
        Else
            ' Only playlist mode shows a name and the layout choices.
            Me.txtName.Text = playlist.GetDisplayName()
            Me.LoadLayoutOptions(playlist)
        End If

        Me.playlist = playlist
        Me.criteria = playlist.GetQuery()

        ' sources
        Me.chkLibrary.Checked = True
        ' Items are added in the order music library, one entry per library filter, then inbox,
        ' podcasts, audio books and video. With two filters, for example, inbox is index 3 and
        ' video is index 6, which is why the fixed sources are addressed as filterCount + 1 to +
        ' 4.
        Me.cboLibraries.BeginUpdate()
        Me.cboLibraries.AddItem(Localiser.GetText("Main.tree.MuLi", "music library"))
        Dim filterSelected As Boolean = False
        Me.filterCount = 0
        Me.filters = New List(Of SmartPlaylist2)(AutoPlaylistStore.GetFilters())
        For Each filter As SmartPlaylist2 In Me.filters
            Me.filterCount += 1
            Me.cboLibraries.AddItem(Localiser.GetText("Main.tree.MuLi", "music library") & " (" & filter.GetDisplayName() & ")")
            ' A filter is matched through the stable id derived from its display name, which is
            ' the same id that save stores in FilterIds.
            If playlist.FilterIds.Contains(CInt(AutoPlaylistStore.GetStableId(filter.GetDisplayName()))) Then
                filterSelected = True
                Me.cboLibraries.SetItemChecked(Me.filterCount, True)
            End If
        Next
        Me.cboLibraries.AddItems(New String() {Localiser.GetText("Main.tree.Inbox", "inbox"), Localiser.GetText("Main.tree.Podcasts", "podcasts"), Localiser.GetText("Main.tree.AuBo", "audio books"), Localiser.GetText("Main.tree.Video", "video")})
        ' The fixed sources are restored only when no filter was selected, and each flag is tested
        ' only when Sources is positive.
        If Not filterSelected Then
            If CInt(playlist.Sources) > 0 AndAlso (playlist.Sources And LibraryFilter.MusicLibrary) = LibraryFilter.MusicLibrary Then
                Me.cboLibraries.SetItemChecked(0, True)
            End If
            If CInt(playlist.Sources) > 0 AndAlso (playlist.Sources And LibraryFilter.Inbox) = LibraryFilter.Inbox Then
                Me.cboLibraries.SetItemChecked(Me.filterCount + 1, True)
            End If
            If CInt(playlist.Sources) > 0 AndAlso (playlist.Sources And LibraryFilter.Podcasts) = LibraryFilter.Podcasts Then
                Me.cboLibraries.SetItemChecked(Me.filterCount + 2, True)
            End If
            If CInt(playlist.Sources) > 0 AndAlso (playlist.Sources And LibraryFilter.AudioBooks) = LibraryFilter.AudioBooks Then
                Me.cboLibraries.SetItemChecked(Me.filterCount + 3, True)
            End If
            If CInt(playlist.Sources) > 0 AndAlso (playlist.Sources And LibraryFilter.Video) = LibraryFilter.Video Then
                Me.cboLibraries.SetItemChecked(Me.filterCount + 4, True)
            End If
            ' If no fixed source ended up checked, the music library is checked so the playlist
            ' always has some source shown.
            If Not Me.cboLibraries.GetItemChecked(0) AndAlso Not Me.cboLibraries.GetItemChecked(Me.filterCount + 1) AndAlso Not Me.cboLibraries.GetItemChecked(Me.filterCount + 2) AndAlso Not Me.cboLibraries.GetItemChecked(Me.filterCount + 3) AndAlso Not Me.cboLibraries.GetItemChecked(Me.filterCount + 4) Then
                Me.cboLibraries.SetItemChecked(0, True)
            End If
        End If
        Me.cboLibraries.EndUpdate()

        Me.chkPlaylists.Checked = CInt(playlist.Sources) > 0 AndAlso (playlist.Sources And LibraryFilter.Playlist) = LibraryFilter.Playlist
        Me.cboPlaylists.BeginUpdate()
        For Each file As PlaylistFile In AppState.AppHost.GetPlaylists()
            ' The playlist being edited is left out of the list, so it cannot be chosen as its own
            ' source.
            If file.GetPath() <> playlist.GetPath() Then
                Me.cboPlaylists.AddItem(file)
            End If
        Next
        Me.cboPlaylists.EndUpdate()
        ' Source paths that still resolve to a playlist are checked by name. If none resolve, the
        ' library checkbox is ticked as well.
        If Me.chkPlaylists.Checked Then
            Dim selected As New List(Of String)
            Dim found As Boolean = False
            For Each sourcePath As FilePath2 In playlist.SourcePaths
                Dim file As PlaylistFile = AppState.AppHost.FindPlaylist(sourcePath)
                If file IsNot Nothing Then
                    found = True
                    selected.Add(file.ToString())
                End If
            Next
            Me.cboPlaylists.SetCheckedItems(selected)
            Me.cboPlaylists.RefreshDisplay(False)
            If Not found Then
                Me.chkLibrary.Checked = True
            End If
        End If

        Me.chkFolders.Checked = CInt(playlist.Sources) > 0 AndAlso (playlist.Sources And LibraryFilter.Folder) = LibraryFilter.Folder
        If Me.chkFolders.Checked Then
            Me.txtFolders.Text = playlist.Folders.ToString()
            Me.folders = New SortedItemList(playlist.Folders)
        End If

        Me.txtDescription.Text = playlist.GetTitle()
        Me.LoadCriteria(playlist.GetQuery())

        ' Filter mode collapses the options box. Otherwise the box is sized to end nine scaled
        ' pixels below the update-now button and the limit combos are filled. Save casts their
        ' indexes straight to QueryLimitType and QueryLimitBy, so item order must follow those
        ' enums.
        If title IsNot Nothing Then
            Me.CollapseOptions()
        Else
            Me.optionsBounds.Height = Me.btnUpdateNow.BottomEdge + DisplayScale.ScaleVertical(9) - Me.optionsBounds.Top
            Me.cboLimitType.AddItems(New String() {Localiser.GetText("AP.msg.minutes", "minutes"), Localiser.GetText("AP.msg.hours", "hours"), Localiser.GetText("AP.msg.MB", "MB"), Localiser.GetText("AP.msg.GB", "GB"), Localiser.GetText("AP.msg.items", "items"), Localiser.GetText("AP.msg.albums", "albums")})
            ' These defaults ("items" and "random") are replaced just below by the stored limit
            ' type and order.
            Me.cboLimitType.SelectedIndex = 4
            Me.cboLimitBy.AddItems(New String() {Localiser.GetText("AP.msg.random", "random"), Localiser.GetText("AP.msg.hira", "highest rating"), Localiser.GetText("AP.msg.lora", "lowest rating"), Localiser.GetText("AP.msg.morepl", "most recently played"), Localiser.GetText("AP.msg.lerepl", "least recently played"), Localiser.GetText("AP.msg.moofpl", "most often played"), Localiser.GetText("AP.msg.leofpl", "least often played"), Localiser.GetText("AP.msg.moread", "most recently added"), Localiser.GetText("AP.msg.leread", "least recently added")})
            Me.cboLimitBy.SelectedIndex = 0
            Me.chkKeepBackup.Checked = Me.playlist.GetKeepBackup()
            Me.chkOption.Checked = Me.playlist.GetQuery().OptionEnabled
            Me.chkLimit.Checked = Me.playlist.GetQuery().IsRandomOrder
            Me.txtLimitCount.Text = Me.playlist.GetQuery().LimitCount.ToString()
            Me.cboLimitType.SelectedIndex = CInt(Me.playlist.GetQuery().LimitType)
            Me.cboLimitBy.SelectedIndex = CInt(Me.playlist.GetQuery().LimitBy)
        End If

        If Me.playlist IsNot Nothing Then
            If Not Me.isFilterMode Then
                ' Filter mode has no "do not shuffle" entry, so every later entry sits one index
                ' lower: HigherRating is index 2 normally and index 1 in filter mode. Save adds
                ' the one back.
                Me.cboShuffle.AddItem(Localiser.GetText("AP.ctl.42E71136", "do not shuffle"))
            End If
            Me.cboShuffle.AddItems(New String() {Localiser.GetText("AP.ctl.A92C859", "random"), Localiser.GetText("AP.msg.ShufHRPref", "higher rated preferred"), Localiser.GetText("AP.msg.ShufRAPref", "recently added preferred"), Localiser.GetText("AP.msg.ShufSDArt", "different/same artist")})
            ' Because filter mode cannot show "do not shuffle", a None mode is changed to Random
            ' on the playlist itself.
            If Me.isFilterMode AndAlso playlist.GetShuffleMode() = PlaybackOrder.None Then
                playlist.SetShuffleMode(PlaybackOrder.Random)
            End If
            Select Case playlist.GetShuffleMode()
                Case PlaybackOrder.Random
                    Me.cboShuffle.SelectedIndex = If(Not Me.isFilterMode, 1, 0)
                Case PlaybackOrder.HigherRating
                    Me.cboShuffle.SelectedIndex = If(Me.isFilterMode, 1, 2)
                Case PlaybackOrder.RecentAdded
                    Me.cboShuffle.SelectedIndex = If(Me.isFilterMode, 2, 3)
                Case PlaybackOrder.SameArtist, PlaybackOrder.DifferentArtist
                    Me.cboShuffle.SelectedIndex = If(Me.isFilterMode, 3, 4)
                Case Else
                    Me.cboShuffle.SelectedIndex = 0
            End Select
            ' Maps a same-artist weight from −1..1 onto the slider's 1..0: weight 1 gives 0,
            ' weight 0 gives 0.5 and weight −1 gives 1. Save applies the inverse.
            Me.trkArtistWeight.Value = 0.5 - playlist.GetShuffleSameArtistWeight() * 0.5

            ' The list starts with track, album, artist, work and grouping, then adds the
            ' registry's grouping tags. Index 5 onward maps to TagGroup 15 onward, so TagGroup 17
            ' selects index 7, and save maps it back. The first entry strips a "1 " from the
            ' localised text.
            Dim groupNames As New List(Of String)(New String() {Localiser.GetText("Main.msg.Tracks1", "track").Replace("1 ", ""), Localiser.GetFieldLabel(CType(30, TagCode), "Album"), Localiser.GetFieldLabel(CType(32, TagCode), "Artist"), Localiser.GetFieldLabel(CType(168, TagCode), "Work"), Localiser.GetFieldLabel(CType(61, TagCode), "Grouping")})
            For Each groupTag As TagCode In TagReader.MediaCatalog.TagRegistry.GroupingTags
                groupNames.Add(TagCache.GetTagName(groupTag))
            Next
            If Localiser.UseLowerCase Then
                For index As Integer = 0 To groupNames.Count - 1
                    groupNames(index) = groupNames(index).ToLower()
                Next
            End If
            Me.cboSelectBy.AddItems(groupNames.ToArray())
            Dim group As TagGroup = Me.playlist.GetQuery().MediaKind
            If group = TagGroup.Album Then
                Me.cboSelectBy.SelectedIndex = 1
            ElseIf group = TagGroup.Artist Then
                Me.cboSelectBy.SelectedIndex = 2
            ElseIf group = TagGroup.Work Then
                Me.cboSelectBy.SelectedIndex = 3
            ElseIf group = TagGroup.Grouping Then
                Me.cboSelectBy.SelectedIndex = 4
            ElseIf CInt(group) >= 15 Then
                Me.cboSelectBy.SelectedIndex = 5 + CInt(Me.playlist.GetQuery().MediaKind) - 15
            Else
                Me.cboSelectBy.SelectedIndex = 0
            End If
            Me.chkLiveUpdate.Checked = Me.playlist.IsLiveUpdating()
        End If

        Me.btnSave.Text = saveText
        ' Set last, so handlers fired while filling the controls above see the editor as not yet
        ' loaded.
        Me.isLoaded = True
    End Sub

    ''' <summary>
    ''' Opens a bare query with no playlist: the name, layout, description and source controls are
    ''' disabled, the rules and options move up 95 scaled pixels, and the options collapse. The
    ''' preset buttons are enabled only when a preset folder is given.
    ''' </summary>
    Public Sub LoadQuery(ByVal query As PlaylistCriteria, ByVal saveText As String, ByVal loadDefaults As Boolean, ByVal folder As FolderPath)
        Me.hostForm = DirectCast(Me.Parent, FormBase)
        Me.playlist = Nothing
        Me.criteria = query
        Me.useDefaults = loadDefaults
        Me.presetFolder = folder

        Me.lblName.SetEnabled(False)
        Me.txtName.SetEnabled(False)
        Me.lblLayout.SetEnabled(False)
        Me.cboLayout.SetEnabled(False)
        Me.lblDescription.SetEnabled(False)
        Me.txtDescription.SetEnabled(False)
        Me.txtDescription.SetVerticalBarEnabled(True)
        Me.headerBounds = Rectangle.Empty
        Me.lblSource.SetEnabled(False)
        Me.chkLibrary.SetEnabled(False)
        Me.cboLibraries.SetEnabled(False)
        Me.chkFolders.SetEnabled(False)
        Me.txtFolders.SetEnabled(False)
        Me.chkPlaylists.SetEnabled(False)
        Me.cboPlaylists.SetEnabled(False)

        ' The rules block and options border move up into the space the header used;
        ' CollapseOptions then shrinks the form by its own amount.
        Dim shift As Integer = -DisplayScale.ScaleVertical(95)
        Me.optionsBounds.Y += shift
        Me.rulesPanel.TopEdge += shift
        Me.lblMatch.TopEdge += shift
        Me.cboCombineMethod.TopEdge += shift
        Me.lblConditions.TopEdge += shift
        Me.CollapseOptions()

        shift = -DisplayScale.ScaleVertical(15)
        Me.chkFilterScope.TopEdge += shift
        ' Preset controls move up and are enabled only when there is a folder to load from and
        ' save to.
        If Not folder.IsEmpty() Then
            Me.lblPresets.TopEdge += shift
            Me.btnLoadPreset.TopEdge += shift
            Me.btnSavePreset.TopEdge += shift
            Me.lblPresets.SetEnabled(True)
            Me.btnLoadPreset.SetEnabled(True)
            Me.btnSavePreset.SetEnabled(True)
        End If
        Me.btnSave.TopEdge += shift
        Me.btnCancel.TopEdge += shift
        Me.hostForm.Height += shift
        Me.Height += shift

        Me.btnSave.Text = saveText
        Me.LoadCriteria(query)
        ' Focus goes to the first row's value unless that row's tag is FileTickedFlag.
        If Me.rows(0).SelectedTag <> TagCode.FileTickedFlag Then
            Me.rows(0).ValueControl.Focus()
        End If
        Me.isLoaded = True
    End Sub

    ''' <summary>
    ''' Writes the editor back and reports success. Sources, layout, limits, shuffle and grouping
    ''' are written to the playlist when one is loaded. Rules are always rebuilt from the rows. It
    ''' returns False for an empty or refused rename, an invalid regular expression, a refused
    ''' playlist name or any exception, and the cursor is restored in every case.
    ''' </summary>
    Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        Me.Cursor = Cursors.WaitCursor
        Try
            If Me.playlist IsNot Nothing Then
                Me.playlist.SetKeepBackup(Me.chkKeepBackup.Checked)
                ' Paths and filter ids are cleared first, so only the entries of the source chosen
                ' below remain.
                Me.playlist.SourcePaths.Clear()
                Me.playlist.FilterIds.Clear()
                ' Select Case True takes the first checked of library, playlists and folders, so
                ' only one source kind is written. If none is checked, Sources is left as it was.
                Select Case True
                    Case Me.chkLibrary.Checked
                        Me.playlist.Sources = LibraryFilter.None
                        Dim filterSelected As Boolean = False
                        ' Filter entries start at combo index 1, so entry index maps to
                        ' filters(index − 1).
                        For index As Integer = 1 To Me.filterCount
                            If Me.cboLibraries.GetItemChecked(index) Then
                                filterSelected = True
                                Me.playlist.FilterIds.Add(CInt(AutoPlaylistStore.GetStableId(Me.filters(index - 1).GetDisplayName())))
                            End If
                        Next
                        ' When a filter is selected, Sources is set from the first filter id
                        ' instead of from the fixed flags.
                        If filterSelected Then
                            Me.playlist.Sources = CType(Me.playlist.FilterIds(0), LibraryFilter)
                        Else
                            ' Without a filter, the checked fixed sources are combined as flags,
                            ' so music library plus podcasts gives MusicLibrary Or Podcasts.
                            If Me.cboLibraries.GetItemChecked(0) Then
                                Me.playlist.Sources = Me.playlist.Sources Or LibraryFilter.MusicLibrary
                            End If
                            If Me.cboLibraries.GetItemChecked(Me.filterCount + 1) Then
                                Me.playlist.Sources = Me.playlist.Sources Or LibraryFilter.Inbox
                            End If
                            If Me.cboLibraries.GetItemChecked(Me.filterCount + 2) Then
                                Me.playlist.Sources = Me.playlist.Sources Or LibraryFilter.Podcasts
                            End If
                            If Me.cboLibraries.GetItemChecked(Me.filterCount + 3) Then
                                Me.playlist.Sources = Me.playlist.Sources Or LibraryFilter.AudioBooks
                            End If
                            If Me.cboLibraries.GetItemChecked(Me.filterCount + 4) Then
                                Me.playlist.Sources = Me.playlist.Sources Or LibraryFilter.Video
                            End If
                        End If
                    Case Me.chkPlaylists.Checked
                        For index As Integer = 0 To Me.cboPlaylists.GetItemCount() - 1
                            If Me.cboPlaylists.GetItemChecked(index) Then
                                Me.playlist.SourcePaths.Add(DirectCast(Me.cboPlaylists(index), PlaylistFile).GetPath())
                            End If
                        Next
                        Me.playlist.Sources = LibraryFilter.Playlist
                    Case Me.chkFolders.Checked
                        Me.playlist.Folders.Clear()
                        Me.playlist.Folders.AddRange(Me.folders)
                        Me.playlist.Sources = LibraryFilter.Folder
                End Select

                Me.playlist.SetTitle(Me.txtDescription.Text)
                ' Layout, option, limit and backup settings belong only to normal playlists, so
                ' filter mode skips them.
                If Not Me.isFilterMode Then
                    AppState.AppHost.FlushChanges()
                    Me.ApplyLayout(Me.playlist)
                    Me.playlist.GetQuery().OptionEnabled = Me.chkOption.Checked
                    Me.criteria.IsRandomOrder = Me.chkLimit.Checked
                    Integer.TryParse(Me.txtLimitCount.Text, Me.playlist.GetQuery().LimitCount)
                    Me.playlist.GetQuery().LimitType = CType(Me.cboLimitType.SelectedIndex, QueryLimitType)
                    Me.playlist.GetQuery().LimitBy = CType(Me.cboLimitBy.SelectedIndex, QueryLimitBy)
                    ' A limit in random order (LimitBy index 0) clears the sort columns.
                    If Me.criteria.IsRandomOrder AndAlso CInt(Me.playlist.GetQuery().LimitBy) = 0 Then
                        Me.playlist.SetSortColumns(New SortColumn() {})
                    End If
                End If

                ' Adding one in filter mode makes both modes use the normal numbering: filter
                ' index 0 ("random") becomes case 1. For the artist entry the slider picks between
                ' two orders by which side of its midpoint it sits.
                Select Case Me.cboShuffle.SelectedIndex + If(Me.isFilterMode, 1, 0)
                    Case 1
                        Me.playlist.SetShuffleMode(PlaybackOrder.Random)
                    Case 2
                        Me.playlist.SetShuffleMode(PlaybackOrder.HigherRating)
                    Case 3
                        Me.playlist.SetShuffleMode(PlaybackOrder.RecentAdded)
                    Case 4
                        Me.playlist.SetShuffleMode(CType(If(Me.trkArtistWeight.Value >= 0.5, 3, 4), PlaybackOrder))
                    Case Else
                        Me.playlist.SetShuffleMode(PlaybackOrder.None)
                End Select
                ' Inverse of the load mapping: slider 0.25 gives (0.5 − 0.25) × 2 = 0.5.
                Me.playlist.SetShuffleSameArtistWeight((0.5 - Me.trkArtistWeight.Value) * 2.0)

                ' Index 5 onward maps back to TagGroup 15 onward; index 6, for example, gives
                ' TagGroup 16.
                Select Case Me.cboSelectBy.SelectedIndex
                    Case 1
                        Me.playlist.GetQuery().MediaKind = TagGroup.Album
                    Case 2
                        Me.playlist.GetQuery().MediaKind = TagGroup.Artist
                    Case 3
                        Me.playlist.GetQuery().MediaKind = TagGroup.Work
                    Case 4
                        Me.playlist.GetQuery().MediaKind = TagGroup.Grouping
                    Case Is >= 5
                        Me.playlist.GetQuery().MediaKind = CType(15 + Me.cboSelectBy.SelectedIndex - 5, TagGroup)
                    Case Else
                        Me.playlist.GetQuery().MediaKind = TagGroup.Track
                End Select
                ' From here on, rule writes go to the playlist's own query object.
                Me.criteria = Me.playlist.GetQuery()
            End If

            ' Combo index 0 is "all" and 1 is "any", in the order LoadCriteria adds them.
            If Me.cboCombineMethod.SelectedIndex = 0 Then
                Me.criteria.CombineMode = QueryCombineMethod.All
            Else
                Me.criteria.CombineMode = QueryCombineMethod.Any
            End If

            ' Rules are cleared and rebuilt with one rule per row, in row order.
            Me.criteria.ClearRules()
            For Each row As ConditionRow In Me.rows
                Dim column As ColumnDefinition
                ' Combo item 0 is an entry for tag code 0 that is not in tagColumns, so every
                ' other item sits one place after its column.
                If row.TagCombo.SelectedIndex = 0 Then
                    column = TagCache.GetTagInfo(CType(0, TagCode))
                Else
                    column = Me.tagColumns(row.TagCombo.SelectedIndex - 1)
                End If
                Dim code As TagCode = column.Code
                ' Year is treated as a number, so it uses numberComparisons both here and in
                ' LoadCriteria.
                Dim kind As DataType = If(code = TagCode.Year, DataType.Number, column.ValueKind)
                ' The lyrics file is loaded before a lyrics rule is built.
                If code = TagCode.Lyrics Then
                    TrackLibrary.LoadLyricsFile()
                End If
                Dim comparison As QueryComparisonType
                Select Case kind
                    Case DataType.String, DataType.Enum, DataType.Url
                        If kind = DataType.Enum Then
                            ' Playlists and LibraryFilterName use the short list comparisons,
                            ' matching the list LoadCriteria picks for them.
                            If code = TagCode.Playlists OrElse code = TagCode.LibraryFilterName Then
                                comparison = Me.listComparisons(row.ComparisonCombo.SelectedIndex).ComparisonType
                            Else
                                comparison = Me.enumComparisons(row.ComparisonCombo.SelectedIndex).ComparisonType
                            End If
                        ElseIf (code = TagCode.ArtistPeople OrElse code = TagCode.Title) AndAlso row.ComparisonCombo.SelectedIndex = Me.stringComparisons.Length Then
                            comparison = QueryComparisonType.Similar
                            If row.ValueControl.Text = Me.currentArtistText OrElse row.ValueControl.Text = Localiser.PlayingTrackText Then
                                row.ValueControl.Text = ""
                            End If
                            If code = TagCode.Title Then
                                code = TagCode.ArtistAndTitle
                            End If
                        Else
                            comparison = Me.stringComparisons(row.ComparisonCombo.SelectedIndex).ComparisonType
                        End If
                        ' Any-of comparisons take the parsed Values list, the null checks take an
                        ' empty value, and every other comparison takes the value text.
                        Select Case comparison
                            Case QueryComparisonType.IsIn, QueryComparisonType.IsNotIn
                                Me.criteria.AddRule(New TagCondition(code, comparison, row.Values))
                            Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
                                Me.criteria.AddRule(New TagCondition(code, comparison, ""))
                            Case Else
                                Me.criteria.AddRule(New TagCondition(code, comparison, row.ValueControl.Text))
                        End Select
                    Case DataType.Time, DataType.Number, DataType.Rating
                        comparison = Me.numberComparisons(row.ComparisonCombo.SelectedIndex).ComparisonType
                        Dim firstValue As String = row.ValueControl.Text
                        ' Rating rows store the control's raw rating, not its text, and
                        ' LoadCriteria divides by 20 to restore it.
                        If kind = DataType.Rating Then
                            firstValue = DirectCast(row.ValueControl, RatingControl2).GetRawRating().ToString()
                        End If
                        Select Case comparison
                            Case QueryComparisonType.InRange, QueryComparisonType.NotInRange
                                Dim secondValue As String = row.SecondValueControl.Text
                                If kind = DataType.Rating Then
                                    secondValue = DirectCast(row.SecondValueControl, RatingControl2).GetRawRating().ToString()
                                End If
                                Me.criteria.AddRule(New TagCondition(code, comparison, firstValue, secondValue))
                            Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
                                Me.criteria.AddRule(New TagCondition(code, comparison, ""))
                            Case Else
                                Me.criteria.AddRule(New TagCondition(code, comparison, firstValue))
                        End Select
                    Case DataType.Date
                        comparison = dateComparisons(row.ComparisonCombo.SelectedIndex).ComparisonType
                        Select Case comparison
                            Case QueryComparisonType.InTheLast, QueryComparisonType.NotInTheLast
                                ' The amount and a one-letter unit are joined: "3" with "weeks"
                                ' gives "3w". Any unit text other than hours, weeks or months
                                ' falls back to days.
                                Dim unitText As String = row.SecondValueControl.Text
                                Dim unit As Char
                                If unitText = Localiser.GetText("AP.msg.hours", "hours") Then
                                    unit = "h"c
                                ElseIf unitText = Localiser.GetText("AP.msg.weeks", "weeks") Then
                                    unit = "w"c
                                ElseIf unitText = Localiser.GetText("AP.msg.months", "months") Then
                                    unit = "m"c
                                Else
                                    unit = "d"c
                                End If
                                Me.criteria.AddRule(New TagCondition(code, comparison, row.ValueControl.Text & unit))
                            Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
                                Me.criteria.AddRule(New TagCondition(code, comparison, ""))
                            Case Else
                                Me.criteria.AddRule(New TagCondition(code, comparison, row.ValueControl.Text))
                        End Select
                    Case DataType.Boolean
                        ' Boolean rows read stringComparisons; positions 0 and 1 are Is and IsNot
                        ' in both that array and booleanComparisons, so "is true" and "is false"
                        ' map correctly.
                        comparison = Me.stringComparisons(row.ComparisonCombo.SelectedIndex).ComparisonType
                        Me.criteria.AddRule(New TagCondition(code, comparison, ""))
                End Select
                ' Every handled data kind adds exactly one rule above, so the last rule is this
                ' row's. Nest combo index 1 is stored as nest type 1, which LoadCriteria reads
                ' back as Or.
                If row.NestLink IsNot Nothing Then
                    Me.criteria.Rules(Me.criteria.Rules.Length - 1).SetNest(CType(If(row.NestModeCombo.SelectedIndex = 1, 1, 0), QueryNestType), DirectCast(row.NestLink.Tag, PlaylistCriteria))
                End If
            Next

            If Me.renameTarget IsNot Nothing Then
                If Me.allowRename Then
                    ' The name is trimmed, and an empty name stops the save with focus on the name
                    ' box.
                    Me.txtName.Text = Me.txtName.Text.TrimEnd()
                    If Me.txtName.Text.Length = 0 Then
                        Me.txtName.FocusControl()
                        Return False
                    End If
                    ' A rename is attempted only when the name differs by ordinal comparison; if
                    ' the store refuses it, the name is selected for correction and the save
                    ' stops.
                    If String.Compare(Me.txtName.Text, Me.renameTarget.GetDisplayName(), StringComparison.Ordinal) <> 0 AndAlso Not AutoPlaylistStore.RenameFilter(Me.renameTarget, Me.txtName.Text) Then
                        Me.txtName.FocusControl()
                        Me.txtName.SelectRange(0, Me.txtName.Text.Length)
                        Return False
                    End If
                    ' The filter's scope is written only when the checkbox differs from its
                    ' current state.
                    If Me.chkFilterScope.Checked <> Me.renameTarget.IsDirty2 Then
                        AutoPlaylistStore.SetFilterScope(Me.renameTarget, Me.chkFilterScope.Checked)
                    End If
                End If
                Me.ApplyLayout(Me.renameTarget)
            ElseIf Me.playlist IsNot Nothing Then
                ' check that every regular expression can be parsed
                For index As Integer = 0 To Me.playlist.GetQuery().Rules.Length - 1
                    Select Case Me.playlist.GetQuery().Rules(index).Comparison
                        Case QueryComparisonType.MatchesRegEx, QueryComparisonType.MatchesRegExIgnoreCase
                            Try
                                Regex.Match("test", Me.playlist.GetQuery().Rules(index).Value, RegexOptions.None)
                            Catch ex As Exception
                                MessageDialog.ShowError(String.Format(Localiser.GetText("AP.msg.Navre", "Not a valid regular expression:{0}"), Environment.NewLine & ex.Message))
                                Return False
                            End Try
                    End Select
                Next
                If Not Me.isFilterMode Then
                    ' Pending changes switch live updating on first; the checkbox state is applied
                    ' right after.
                    If Me.pendingChanges Then
                        Me.playlist.SetLiveUpdating(True)
                    End If
                    Me.playlist.SetLiveUpdating(Me.chkLiveUpdate.Checked)
                    Me.playlist.Save()
                    ' The name is validated after Save has run; a refused name returns False with
                    ' focus on the name box.
                    If Not PlaylistCommands.ValidatePlaylistRename(Me.playlist, Me.txtName.Text) Then
                        Me.txtName.FocusControl()
                        Return False
                    End If
                End If
            End If

            ' In auto-close mode the keep-backup checkbox has been relabelled as the auto-close
            ' option, so its state is stored in that setting.
            If Me.autoCloseEnabled Then
                Settings.NavigatorSettings.AutoCloseCustomSearch = Me.chkKeepBackup.Checked
            End If
            Me.SetDirty(False)
            Return True
        Catch ex As Exception
            ErrorLog.ShowStartupError(ex, Nothing)
            Return False
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Function

    ''' <summary>
    ''' Maps the layout combo to a content layout. Indexes 0 to 5 are the fixed items added by
    ''' LoadLayoutOptions, and 6 onward are saved views looked up by name. Albums groups by album.
    ''' Artists sets album-artist grouping only when no grouping is set yet.
    ''' </summary>
    Private Sub ApplyLayout(ByVal target As SmartPlaylist2)
        Dim layout As ContentLayout
        Dim viewName As String = Nothing
        Select Case Me.cboLayout.SelectedIndex
            Case 0
                layout = ContentLayout.None
            Case 1
                layout = ContentLayout.Artwork
                target.SetGroupBy(AlbumSortKey.Album)
            Case 2
                layout = ContentLayout.AlbumAndTracks
            Case 3
                layout = ContentLayout.Artwork
                If CInt(target.GetGroupBy()) = 0 Then
                    target.SetGroupBy(AlbumSortKey.AlbumArtist)
                End If
            Case 4
                layout = ContentLayout.Jukebox
            Case 5
                layout = ContentLayout.TrackDetail
            Case Else
                ' A saved view that can no longer be loaded falls back to the default layout with
                ' no view name.
                Dim snapshot As LayoutSnapshot = SettingsHub.ContentLayoutSettings.SavedViewManager.LoadView(Me.cboLayout.SelectedItem.ToString())
                If snapshot Is Nothing Then
                    layout = ContentLayout.None
                Else
                    layout = snapshot.Layout.LayoutType
                    viewName = snapshot.Layout.ViewName
                End If
        End Select
        target.SetLayout(New ContentLayoutKey(layout, viewName))
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' The border colour is halfway between the input panel's border and background colours.
        ' The header border is skipped when headerBounds is empty, as it is in query mode.
        Using borderPen As New Pen(ColorScheme.Blend(BarImageRenderer.SkinColors.InputPanel.Normal.BorderColor, BarImageRenderer.SkinColors.InputPanel.Normal.BackColor, 0.5))
            If Not Me.headerBounds.IsEmpty Then
                e.Graphics.DrawRectangle(borderPen, Me.headerBounds)
            End If
            e.Graphics.DrawRectangle(borderPen, Me.optionsBounds)
        End Using
    End Sub

    ''' <summary>
    ''' The keep-backup checkbox becomes the auto-close option, loaded from the stored setting.
    ''' Reset is right-aligned at 562 scaled pixels on the combine-method line, and New is placed
    ''' six scaled pixels to its left.
    ''' </summary>
    Public Sub EnableAutoClose()
        Me.autoCloseEnabled = True
        Me.chkKeepBackup.Text = Localiser.GetText("AP.msg.autoClose", "automatically close this window")
        Me.chkKeepBackup.TopEdge = Me.btnCancel.TopEdge + DisplayScale.ScaleTable(4)
        Me.chkKeepBackup.Checked = Settings.NavigatorSettings.AutoCloseCustomSearch
        Me.chkKeepBackup.SetEnabled(True)

        Me.btnReset.Position = New Point(DisplayScale.ScaleHorizontal(562) - Me.btnReset.ItemWidth, Me.cboCombineMethod.TopEdge)
        Me.btnReset.Text = Localiser.GetText("Sys.btn.Reset", "Reset")
        Me.btnReset.Font = Fonts.SmallFont
        Me.btnReset.SetEnabled(True)
        AddHandler Me.btnReset.Click, AddressOf Me.btnReset_Click

        Me.btnNew.Position = New Point(Me.btnReset.LeftEdge - Me.btnNew.ItemWidth - DisplayScale.ScaleHorizontal(6), Me.btnReset.TopEdge)
        Me.btnNew.Text = Localiser.GetText("Main.menu.New", "New").Replace("...", "")
        Me.btnNew.Font = Fonts.SmallFont
        Me.btnNew.SetEnabled(True)
        AddHandler Me.btnNew.Click, AddressOf Me.btnNew_Click
    End Sub

    ''' <summary>
    ''' Names and scope can be edited only when renaming is allowed. The name and layout controls
    ''' move up six pixels either way, and the layout combo stretches to the options box's right
    ''' edge.
    ''' </summary>
    Public Sub BeginRename(ByVal filter As SmartPlaylist2, ByVal canRename As Boolean)
        Me.renameTarget = filter
        Me.allowRename = canRename
        If canRename Then
            Me.lblName.SetEnabled(True)
            Me.txtName.SetEnabled(True)
            Me.txtName.Text = filter.GetDisplayName()
            Me.chkFilterScope.SetEnabled(True)
            Me.chkFilterScope.Checked = Me.renameTarget.IsDirty2
        End If
        Me.lblName.TopEdge -= 6
        CType(Me.txtName, ScrollHost).TopEdge -= 6
        Me.lblLayout.TopEdge -= 6
        Me.lblLayout.SetEnabled(True)
        Me.cboLayout.TopEdge -= 6
        Me.cboLayout.SetEnabled(True)
        Me.cboLayout.ItemWidth = Me.optionsBounds.Right - Me.cboLayout.LeftEdge
        Me.LoadLayoutOptions(filter)
    End Sub

    ''' <summary>
    ''' Fills the six fixed layouts, then the saved view names. A stored view name is matched
    ''' case-insensitively from index 6. Otherwise the layout type picks a fixed item: Artwork picks
    ''' Albums when no grouping is set and Artists when it is. Any other type, or none, selects
    ''' Default.
    ''' </summary>
    Private Sub LoadLayoutOptions(ByVal target As SmartPlaylist2)
        Me.cboLayout.AddItems(New String() {Localiser.DefaultText, Localiser.GetText("Main.msg.Albums2", "Albums"), Localiser.AlbumAndTracksMenuText, Localiser.GetText("UC.msg.Artists", "Artists"), Localiser.JukeboxMenuText, Localiser.TrackDetailsMenuText})
        Me.cboLayout.AddItems(SettingsHub.ContentLayoutSettings.SavedViewManager.GetViewNames())
        If target.GetLayout().ViewName IsNot Nothing Then
            For index As Integer = 6 To Me.cboLayout.GetItemCount() - 1
                If String.Compare(Me.cboLayout(index).ToString(), target.GetLayout().ViewName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Me.cboLayout.SelectedIndex = index
                    Exit For
                End If
            Next
        End If
        If Me.cboLayout.SelectedIndex = -1 Then
            Select Case target.GetLayout().LayoutType
                Case ContentLayout.Artwork
                    If CInt(target.GetGroupBy()) = 0 Then
                        Me.cboLayout.SelectedIndex = 1
                        Return
                    End If
                    Me.cboLayout.SelectedIndex = 3
                    Return
                Case ContentLayout.AlbumAndTracks
                    Me.cboLayout.SelectedIndex = 2
                    Return
                Case ContentLayout.Jukebox
                    Me.cboLayout.SelectedIndex = 4
                    Return
                Case ContentLayout.TrackDetail
                    Me.cboLayout.SelectedIndex = 5
                    Return
            End Select
            Me.cboLayout.SelectedIndex = 0
        End If
    End Sub

    Private Sub CollapseOptions()
        ' Filter mode keeps shuffle and select-by and moves them up onto the exceptions buttons'
        ' line, then closes the border 14 pixels below select-by. Otherwise the box is 80 scaled
        ' pixels high and those controls are disabled.
        If Me.isFilterMode Then
            Me.lblShuffle.TopEdge = Me.btnExcluded.TopEdge + 2
            Me.cboShuffle.TopEdge = Me.btnExcluded.TopEdge
            Me.lblDifferentArtist.TopEdge = Me.lblShuffle.TopEdge
            Me.trkArtistWeight.TopEdge = Me.lblShuffle.TopEdge + 4
            Me.lblSameArtist.TopEdge = Me.lblShuffle.TopEdge
            Me.lblSelectBy.TopEdge = Me.lblShuffle.TopEdge + TextBoxControl.DefaultHeight + 2
            Me.cboSelectBy.TopEdge = Me.cboShuffle.TopEdge + TextBoxControl.DefaultHeight + 2
            Me.optionsBounds.Height = Me.cboSelectBy.BottomEdge + 14 - Me.optionsBounds.Top
        Else
            Me.optionsBounds.Height = DisplayScale.ScaleValue(80)
            Me.lblSelectBy.SetEnabled(False)
            Me.cboSelectBy.SetEnabled(False)
            Me.lblShuffle.SetEnabled(False)
            Me.cboShuffle.SetEnabled(False)
        End If
        Me.chkLiveUpdate.SetEnabled(False)
        Me.btnUpdateNow.SetEnabled(False)
        Me.btnExcluded.SetEnabled(False)
        Me.btnIncluded.SetEnabled(False)
        Me.chkOption.SetEnabled(False)
        Me.chkLimit.SetEnabled(False)
        Me.txtLimitCount.SetEnabled(False)
        Me.cboLimitType.SetEnabled(False)
        Me.lblSelectedBy.SetEnabled(False)
        Me.cboLimitBy.SetEnabled(False)
        Me.chkKeepBackup.SetEnabled(False)

        ' The footer controls and the form shrink by 93 scaled pixels in filter mode and by 158
        ' otherwise.
        Dim shift As Integer = DisplayScale.ScaleVertical(If(Me.isFilterMode, 93, 158))
        Me.chkFilterScope.TopEdge -= shift
        Me.lblPresets.TopEdge -= shift
        Me.btnLoadPreset.TopEdge -= shift
        Me.btnSavePreset.TopEdge -= shift
        Me.btnSave.TopEdge -= shift
        Me.btnCancel.TopEdge -= shift
        Me.Height -= shift
        Me.hostForm.Height -= shift
    End Sub

#End Region

#Region "Condition rows"

    ''' <summary>
    ''' Builds the tag column list on first use, then adds one row per rule and restores each row's
    ''' tag, comparison, values and nest from the rule; an empty query gets one blank row.
    ''' </summary>
    Private Sub LoadCriteria(ByVal query As PlaylistCriteria)
        Dim span As RelativeTime = Nothing

        ' The tag list and the combine items are built only once, so later calls from preset
        ' loading reuse them. Artist, Composer and Genre columns are given their people or split
        ' codes, and Lyricist is followed by an extra column.
        If Me.tagColumns.Count = 0 Then
            Dim tagIndex As Integer = 1
            Dim columns As List(Of ColumnDefinition) = TagCache.GetTagList(TagFlags.Searchable, True)
            columns.Add(TagCache.GetTagInfo(CType(114, TagCode)))
            TagCache.SortTagsByName(columns)
            For Each column As ColumnDefinition In columns
                Me.tagColumns.Add(column)
                Select Case column.Code
                    Case TagCode.Artist
                        column.Code = TagCode.ArtistPeople
                        Me.artistTagIndex = tagIndex
                    Case TagCode.Composer
                        column.Code = TagCode.ComposerPeople
                    Case TagCode.Genre
                        column.Code = TagCode.GenreSplits
                    Case TagCode.Lyricist
                        Me.tagColumns.Add(TagCache.GetTagInfo(CType(63, TagCode)))
                End Select
                tagIndex += 1
            Next
            Me.cboCombineMethod.AddItems(New String() {Localiser.GetText("AP.msg.all", "all"), Localiser.GetText("AP.msg.any", "any")})
        End If

        If query.CombineMode = QueryCombineMethod.Any Then
            Me.cboCombineMethod.SelectedIndex = 1
        Else
            Me.cboCombineMethod.SelectedIndex = 0
        End If

        ' A query without rules still shows one row, so the editor never has zero rows.
        If query.Rules.Length = 0 Then
            Me.AddRow(False)
        Else
            For Each rule As TagCondition In query.Rules
                Dim nested As Boolean = rule.NestedCondition IsNot Nothing
                ' The first row is already counted by lineCount's starting value, so only its nest
                ' line adds height. Each later row adds one line, or two with a nest.
                If Me.rowCount = 0 Then
                    If nested Then
                        Me.AdjustHeight(1)
                    End If
                Else
                    Me.AdjustHeight(If(Not nested, 1, 2))
                End If
                Me.AddRow(nested)
                Dim row As ConditionRow = Me.rows(Me.rowCount - 1)
                Dim kind As DataType = DataType.String
                Dim index As Integer = 0
                Dim code As TagCode = rule.Tag
                ' Code 0 selects the special first combo item.
                If CByte(code) = 0 Then
                    row.TagCombo.SelectedIndex = 0
                    kind = DataType.String
                Else
                    If code = TagCode.ArtistAndTitle AndAlso rule.Comparison = QueryComparisonType.Similar Then
                        code = TagCode.Title
                    End If
                    ' The combo index is the column position plus one. If no column matches, the
                    ' tag selection is left alone and the kind stays String.
                    For Each column As ColumnDefinition In Me.tagColumns
                        If column.Code = code Then
                            row.TagCombo.SelectedIndex = index + 1
                            kind = If(column.Code = TagCode.Year, DataType.Number, column.ValueKind)
                            Exit For
                        End If
                        index += 1
                    Next
                End If

                Dim comparisons As ComparisonOption() = Nothing
                Select Case kind
                    Case DataType.String, DataType.Url
                        comparisons = Me.stringComparisons
                    Case DataType.Enum
                        If code = TagCode.Playlists OrElse code = TagCode.LibraryFilterName Then
                            comparisons = Me.listComparisons
                        Else
                            comparisons = Me.enumComparisons
                        End If
                    Case DataType.Time, DataType.Number, DataType.Rating
                        comparisons = Me.numberComparisons
                    Case DataType.Date
                        comparisons = dateComparisons
                    Case DataType.Boolean
                        comparisons = booleanComparisons
                End Select

                ' Similar is always the last comparison item, whatever the tag's comparison list.
                If rule.Comparison = QueryComparisonType.Similar Then
                    row.ComparisonCombo.SelectedIndex = row.ComparisonCombo.GetItemCount() - 1
                Else
                    For index = 0 To comparisons.Length - 1
                        If comparisons(index).ComparisonType = rule.Comparison Then
                            row.ComparisonCombo.SelectedIndex = index
                            Exit For
                        End If
                    Next
                End If

                Select Case kind
                    Case DataType.String, DataType.Time, DataType.Enum, DataType.Number, DataType.Url
                        Select Case rule.Comparison
                            Case QueryComparisonType.IsIn, QueryComparisonType.IsNotIn
                                ' Stored list values are copied into Values and joined for
                                ' display. Enum value combos become multi-select and check the
                                ' stored items.
                                If rule.Values IsNot Nothing Then
                                    row.Values = New List(Of String)(rule.Values)
                                    row.ValueControl.Text = Me.JoinValues(rule.Values)
                                    If kind = DataType.Enum Then
                                        Dim valueCombo As ComboBoxControl = DirectCast(row.ValueControl, ComboBoxControl)
                                        valueCombo.MultiSelect = True
                                        valueCombo.SetCheckedItems(rule.Values)
                                    End If
                                End If
                            Case QueryComparisonType.InRange, QueryComparisonType.NotInRange
                                row.ValueControl.Text = rule.Value
                                row.SecondValueControl.Text = rule.SecondValue
                            Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
                            Case Else
                                ' A love/ban rule shows "Banned" for "B" and "Loved" for any other
                                ' non-empty value.
                                If code = TagCode.RatingLoveBan AndAlso Not String.IsNullOrEmpty(rule.Value) Then
                                    row.ValueControl.Text = If(rule.Value = "B", Localiser.GetText("Main.msg.Banned", "Banned"), Localiser.GetText("Main.msg.Loved", "Loved"))
                                Else
                                    row.ValueControl.Text = rule.Value
                                End If
                                ' An empty Similar value means "the playing item", so the
                                ' placeholder for Title or for artist is shown instead.
                                If rule.Comparison = QueryComparisonType.Similar AndAlso String.IsNullOrEmpty(rule.Value) Then
                                    row.ValueControl.Text = If(code = TagCode.Title, Localiser.PlayingTrackText, Me.currentArtistText)
                                End If
                        End Select
                    Case DataType.Rating
                        Select Case rule.Comparison
                            Case QueryComparisonType.InRange, QueryComparisonType.NotInRange
                                ' Stored ratings are divided by 20 for the control, so "60" shows
                                ' as 3.
                                DirectCast(row.ValueControl, RatingControl2).Rating = CDbl(rule.Value) / 20.0
                                DirectCast(row.SecondValueControl, RatingControl2).Rating = CDbl(rule.SecondValue) / 20.0
                            Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
                            Case Else
                                DirectCast(row.ValueControl, RatingControl2).Rating = CDbl(rule.Value) / 20.0
                        End Select
                    Case DataType.Date
                        Select Case rule.Comparison
                            Case QueryComparisonType.InTheLast, QueryComparisonType.NotInTheLast
                                ' An unparsable span shows 7. Otherwise the unit combo's indexes 0
                                ' to 3 are hours, days, weeks and months, and any other unit
                                ' leaves the combo as it is.
                                If Not RelativeTime.TryParse(rule.Value, span) Then
                                    row.ValueControl.Text = "7"
                                Else
                                    row.ValueControl.Text = span.Amount.ToString()
                                    Select Case span.Unit
                                        Case TimeSpan2.Hour
                                            DirectCast(row.SecondValueControl, ComboBoxControl).SelectedIndex = 0
                                        Case TimeSpan2.Day
                                            DirectCast(row.SecondValueControl, ComboBoxControl).SelectedIndex = 1
                                        Case TimeSpan2.Week
                                            DirectCast(row.SecondValueControl, ComboBoxControl).SelectedIndex = 2
                                        Case TimeSpan2.Month
                                            DirectCast(row.SecondValueControl, ComboBoxControl).SelectedIndex = 3
                                    End Select
                                End If
                            Case QueryComparisonType.IsNull, QueryComparisonType.IsNotNull
                            Case Else
                                row.ValueControl.Text = rule.Value
                        End Select
                End Select

                ' Combo index 1 means Or and 0 means the other nest type; the link keeps the
                ' nested criteria in its Tag and shows it as text.
                If nested Then
                    row.NestModeCombo.SelectedIndex = If(rule.NestType = QueryNestType.[Or], 1, 0)
                    row.NestLink.Tag = rule.NestedCondition
                    row.NestLink.Text = rule.NestedCondition.ToString()
                End If
            Next
        End If
        ' Positions, tab order and Tags are set once, after all rows exist.
        Me.LayoutRows()
    End Sub

    ''' <summary>
    ''' Joins entries with "; ", so ["Rock", "Pop"] gives "Rock; Pop"; Nothing gives an empty
    ''' string.
    ''' </summary>
    Private Function JoinValues(ByVal values As IList(Of String)) As String
        If values Is Nothing Then
            Return ""
        Else
            Dim builder As New StringBuilder(512)
            For index As Integer = 0 To values.Count - 1
                If index > 0 Then
                    builder.Append("; ")
                End If
                builder.Append(values(index))
            Next
            Return builder.ToString()
        End If
    End Function

    ''' <summary>
    ''' Appends a row after the current last one.
    ''' </summary>
    Private Sub AddRow(ByVal nested As Boolean)
        Me.AddRow(Me.rowCount, nested)
    End Sub

    ''' <summary>
    ''' Disposes every control of the row, including its second value and nest controls, then drops
    ''' it from rows.
    ''' </summary>
    Private Sub RemoveRow(ByVal index As Integer)
        Dim row As ConditionRow = Me.rows(index)
        Dim hadNest As Boolean = row.NestLink IsNot Nothing
        row.TagCombo.Dispose()
        row.ComparisonCombo.Dispose()
        If row.ValueControl IsNot Nothing Then
            row.ValueControl.Dispose()
        End If
        Me.RemoveSecondValueControls(index)
        row.RemoveButton.Dispose()
        row.AddButton.Dispose()
        row.AddNestButton.Dispose()
        If row.NestLink IsNot Nothing Then
            Me.RemoveNestControls(index)
        End If
        Me.rows.RemoveAt(index)
        Me.rowCount -= 1
        ' A row with a nest occupied two lines, so two are removed. LayoutRows runs first so the
        ' rows below are renumbered and moved up before the form shrinks.
        Dim lines As Integer = If(Not hadNest, -1, -2)
        Me.LayoutRows()
        Me.AdjustHeight(lines)
    End Sub

    Private Sub RemoveNestControls(ByVal index As Integer)
        Dim row As ConditionRow = Me.rows(index)
        row.NestModeCombo.Dispose()
        ' Fields are set to Nothing, because the rest of the class tests NestLink for Nothing to
        ' decide whether a row has a nest.
        row.NestModeCombo = Nothing
        row.NestLink.Dispose()
        row.NestLink = Nothing
        row.RemoveNestButton.Dispose()
        row.RemoveNestButton = Nothing
    End Sub

    Private Sub RemoveSecondValueControls(ByVal index As Integer)
        Dim row As ConditionRow = Me.rows(index)
        If row.SecondValueControl IsNot Nothing Then
            row.SecondValueControl.Dispose()
            row.SecondValueControl = Nothing
        End If
        If row.RangeLabel IsNot Nothing Then
            row.RangeLabel.Dispose()
            row.RangeLabel = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sends the keep-backup checkbox to the back, then moves the controls of rows lastIndex down
    ''' to 0 one step forward each, and finally the combine-method combo.
    ''' </summary>
    Private Sub BringRowsToFront(ByVal lastIndex As Integer)
        Me.chkKeepBackup.SendToBack()
        For index As Integer = lastIndex To 0 Step -1
            Dim row As ConditionRow = Me.rows(index)
            row.TagCombo.BringForward()
            row.ComparisonCombo.BringForward()
            If row.ValueControl IsNot Nothing Then
                row.ValueControl.BringForward()
            End If
            row.RemoveButton.BringForward()
            row.AddButton.BringForward()
            row.AddNestButton.BringForward()
            If row.NestLink IsNot Nothing Then
                row.NestLink.BringForward()
                row.NestModeCombo.BringForward()
                row.RemoveNestButton.BringForward()
            End If
        Next
        Me.cboCombineMethod.BringForward()
    End Sub

    Private Sub ConfigureTextAutoComplete(ByVal textBox As TextBoxControl, ByVal code As TagCode, ByVal useHierarchy As Boolean)
        ' Hierarchy comparisons suggest hierarchy paths and return before the tag-based
        ' suggestions are set.
        If useHierarchy Then
            textBox.AutoCompleteItems = TagHierarchyManager.GetHierarchyPaths().ToArray()
            Return
        End If
        Dim sourceTag As TagCode = code
        ' Some tags draw suggestions from another tag's values: Genres from Genre, ComposerPeople
        ' from Composer, and the codes in the 144 to 148 range from Artist.
        Select Case code
            Case TagCode.Genres
                sourceTag = TagCode.Genre
            Case TagCode.ComposerPeople
                sourceTag = TagCode.Composer
            Case CType(144, TagCode) To CType(148, TagCode)
                sourceTag = TagCode.Artist
        End Select
        textBox.AutoCompleteMode = AutoCompleteMode.Suggest
        textBox.AutoCompleteItems = AppState.GetDistinctValues(sourceTag)
    End Sub

    ''' <summary>
    ''' Fills a value combo. A blank item comes first and is selected, so a new row starts with no
    ''' value.
    ''' </summary>
    Private Sub LoadComboValues(ByVal combo As ComboBoxControl, ByVal code As TagCode, ByVal useHierarchy As Boolean)
        Dim values As String()
        If useHierarchy Then
            values = TagHierarchyManager.GetHierarchyPaths().ToArray()
            combo.AutoCompleteItems = values
            combo.ApplyAutoComplete()
            combo.ClearItems()
            combo.AddItem("")
            combo.AddItems(values)
            Return
        End If
        ' Only GenreSplits gets typing suggestions, from the tag vocabulary; every other combo has
        ' autocomplete turned off.
        If code <> TagCode.GenreSplits Then
            combo.AutoCompleteMode = AutoCompleteMode.None
            combo.AutoCompleteItems = Nothing
        Else
            combo.AutoCompleteMode = AutoCompleteMode.Suggest
            combo.AutoCompleteItems = TagVocabulary.GetTagValues()(CType(59, TagCode))
        End If
        combo.ApplyAutoComplete()
        combo.BeginUpdate()
        combo.ClearItems()
        combo.AddItem("")
        ' Playlist names leave out the playlist being edited, as the source list does.
        If code = TagCode.Playlists Then
            For Each playlistName As String In AppState.AppHost.GetPlaylistNames()
                If Me.playlist Is Nothing OrElse playlistName <> Me.playlist.ToString() Then
                    combo.AddItem(playlistName)
                End If
            Next
        ElseIf code = TagCode.LibraryFilterName Then
            For Each filter As SmartPlaylist2 In AutoPlaylistStore.LoadFilters()
                combo.AddItem(filter.GetDisplayName())
            Next
        Else
            ' Other tags offer the playing-track placeholder first, then vocabulary values for the
            ' tag, or the library's distinct values when the vocabulary has none.
            combo.AddItem(Localiser.PlayingTrackText)
            Dim tagValues As String()
            If Not TagVocabulary.GetTagValues().TryGetValue(code, tagValues) Then
                tagValues = AppState.GetDistinctValues(code)
            End If
            combo.AddItems(tagValues)
        End If
        combo.SelectedIndex = 0
        combo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Any text change marks the editor dirty. Only a confirmed change re-splits the text into the
    ''' row's Values, and only while the row's comparison is an any-of comparison; the row is found
    ''' through the text box's Tag.
    ''' </summary>
    Private Sub ValueText_Changed(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        Me.SetDirty(True)
        If e.Track = ValidationFlag.Changed Then
            Dim textBox As TextBoxControl = DirectCast(sender, TextBoxControl)
            Dim index As Integer = DirectCast(textBox.Tag, Integer)
            Dim comparisonText As String = Me.rows(index).ComparisonCombo.Text
            If comparisonText = Me.isAnyOfText OrElse comparisonText = Me.isNotAnyOfText Then
                Me.rows(index).Values = New List(Of String)(TextUtilities.SplitList(textBox.Text))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only multi-select combos keep a Values list; a selection change marks the editor dirty and
    ''' re-splits the combo text.
    ''' </summary>
    Private Sub ValueCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim combo As ComboBoxControl = DirectCast(sender, ComboBoxControl)
        If combo.MultiSelect Then
            Me.SetDirty(True)
            Dim index As Integer = DirectCast(combo.Tag, Integer)
            Me.rows(index).Values = New List(Of String)(TextUtilities.SplitList(combo.Text))
        End If
    End Sub

    ''' <summary>
    ''' Keeps Values in step with typed text without marking the editor dirty.
    ''' </summary>
    Private Sub ValueCombo_TextChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        Dim combo As ComboBoxControl = DirectCast(sender, ComboBoxControl)
        If combo.MultiSelect Then
            Dim index As Integer = DirectCast(combo.Tag, Integer)
            Me.rows(index).Values = New List(Of String)(TextUtilities.SplitList(combo.Text))
        End If
    End Sub

    ''' <summary>
    ''' The menu item's Tag holds the text box it fills.
    ''' </summary>
    Private Sub TagMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As ScreenAwareMenuItem = DirectCast(sender, ScreenAwareMenuItem)
        DirectCast(item.Tag, TextBoxControl).Text = item.Text
    End Sub

    ''' <summary>
    ''' Wraps the item text in angle brackets, for example "&lt;Artist&gt;".
    ''' </summary>
    Private Sub TagPlaceholderMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As ScreenAwareMenuItem = DirectCast(sender, ScreenAwareMenuItem)
        DirectCast(item.Tag, TextBoxControl).Text = "<" & item.Text & ">"
    End Sub

    ''' <summary>
    ''' Called when a 'delete row' button is clicked.
    ''' </summary>
    Private Sub RemoveButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The last row cannot be deleted; once one row remains its delete button is disabled.
        If Me.rowCount > 1 Then
            Me.SetDirty(True)
            Dim index As Integer = DirectCast(DirectCast(sender, MessageButton).Tag, Integer)
            Me.RemoveRow(index)
            If Me.rowCount = 1 Then
                Me.rows(0).RemoveButton.EnabledFlag = False
            End If
            ' set the focus to the row now at the deleted position, or to the last row
            If index < Me.rowCount Then
                Me.ActiveControl = Me.rows(index).ValueControl
            Else
                Me.ActiveControl = Me.rows(Me.rowCount - 1).ValueControl
            End If
            Me.ActiveControl.Focus()
        End If
    End Sub

    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetDirty(True)
        Dim index As Integer = DirectCast(DirectCast(sender, MessageButton).Tag, Integer)
        ' Going from one row to two enables the first row's delete button again.
        If Me.rowCount = 1 Then
            Me.rows(0).RemoveButton.EnabledFlag = True
        End If
        Me.AdjustHeight(1)
        ' The new row is inserted just below the clicked row, and LayoutRows renumbers the rows
        ' after it.
        Dim rowTop As Integer = Me.AddRow(index + 1, False)
        Me.LayoutRows()
        ' If the new row starts below the visible area, the panel scrolls so its bottom edge
        ' shows: a row top of 200, scroll 0 and panel height 184 scroll to 200 + rowHeight − 184.
        If rowTop - Me.rulesPanel.VerticalScrollPosition >= Me.rulesPanel.Height Then
            Me.rulesPanel.VerticalScrollPosition = rowTop + Me.rowHeight - Me.rulesPanel.Height
        End If
    End Sub

    Private Sub NestButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' Draws "[.]" horizontally centred, one pixel right of centre and three pixels from the
        ' top, in the menu accent colour.
        TextRenderer.DrawText(e.Graphics, "[.]", Fonts.BaseFont, New Point((DirectCast(sender, Control).Width - TextRenderer.MeasureText("[.]", Fonts.BaseFont).Width) \ 2 + 1, 3), BarImageRenderer.SkinColors.Menu.Item.Normal.AccentColor)
    End Sub

    Private Sub AddNestButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = DirectCast(DirectCast(sender, MessageButton).Tag, Integer)
        ' A row that already has a nest opens the existing nested criteria instead of adding
        ' another.
        If Me.rows(index).NestLink IsNot Nothing Then
            Me.EditNestedCriteria(index)
            Return
        End If
        Me.AdjustHeight(1)
        Dim nestTop As Integer = Me.CreateNestControls(index)
        ' A new nest starts as an "any" criteria held in the link's Tag. If its dialog is
        ' cancelled, ClearNest removes the controls and the extra line again.
        Dim nestedCriteria As PlaylistCriteria = New PlaylistCriteria With {.CombineMode = QueryCombineMethod.Any}
        Me.rows(index).NestLink.Tag = nestedCriteria
        If Me.EditNestedCriteria(index) Then
            Me.BringRowsToFront(index)
            Me.LayoutRows()
            If nestTop - Me.rulesPanel.VerticalScrollPosition >= Me.rulesPanel.Height Then
                Me.rulesPanel.VerticalScrollPosition = nestTop + Me.rowHeight - Me.rulesPanel.Height
            End If
        Else
            Me.ClearNest(index)
        End If
    End Sub

    Private Sub NestedLink_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = DirectCast(DirectCast(sender, HoverButton).Tag, Integer)
        Me.EditNestedCriteria(index)
    End Sub

    ''' <summary>
    ''' Opens the search dialog on the criteria held in the link's Tag; the link text is refreshed
    ''' only when the dialog is accepted, which is also what the return value reports.
    ''' </summary>
    Private Function EditNestedCriteria(ByVal index As Integer) As Boolean
        Dim nestedCriteria As PlaylistCriteria = DirectCast(Me.rows(index).NestLink.Tag, PlaylistCriteria)
        Using dialog As New SearchDialog(New Point(Me.Left + 30, Me.Top + 60))
            dialog.Show2(nestedCriteria, Localiser.GetText("AP.msg.AnCo", "And Conditions..."), Localiser.UpdateButtonText, False, Nothing)
            If dialog.ShowModal(Me) = DialogOutcome.Accepted Then
                Me.rows(index).NestLink.Text = nestedCriteria.ToString()
                Return True
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Removes the nest controls and one line, then gives the focus back to the row's value
    ''' control.
    ''' </summary>
    Private Sub ClearNest(ByVal index As Integer)
        Me.RemoveNestControls(index)
        Me.LayoutRows()
        Me.AdjustHeight(-1)
        Me.ActiveControl = Me.rows(index).ValueControl
    End Sub

    Private Sub RemoveNestButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.ClearNest(DirectCast(DirectCast(sender, MessageButton).Tag, Integer))
    End Sub

    ''' <summary>
    ''' Scrolls to the top, stacks rows from 0 in steps of rowHeight with an extra line under each
    ''' nested row, and sets every Tag to the row position. Tab order uses 20 to 26 plus ten per
    ''' row, so row 2's tag combo gets 40.
    ''' </summary>
    Private Sub LayoutRows()
        Dim scrollPosition As Integer = Me.rulesPanel.VerticalScrollPosition
        Me.rulesPanel.VerticalScrollPosition = 0
        Dim top As Integer = 0
        For index As Integer = 0 To Me.rows.Count - 1
            Dim tabBase As Integer = index * 10
            Dim row As ConditionRow = Me.rows(index)
            row.TagCombo.TopEdge = top
            row.TagCombo.Tag = index
            row.TagCombo.TabIndex = tabBase + 20
            row.ComparisonCombo.TopEdge = top
            row.ComparisonCombo.Tag = index
            row.ComparisonCombo.TabIndex = tabBase + 21
            If row.ValueControl IsNot Nothing Then
                row.ValueControl.TopEdge = top
                row.ValueControl.Tag = index
                row.ValueControl.TabIndex = tabBase + 22
            End If
            If row.SecondValueControl IsNot Nothing Then
                row.SecondValueControl.TopEdge = top
                row.SecondValueControl.TabIndex = tabBase + 23
                row.SecondValueControl.Tag = index
            End If
            If row.RangeLabel IsNot Nothing Then
                row.RangeLabel.TopEdge = top + DisplayScale.ScaleTable(2)
                row.RangeLabel.Tag = index
            End If
            row.RemoveButton.TopEdge = top
            row.RemoveButton.Tag = index
            row.RemoveButton.TabOrder = tabBase + 24
            row.AddButton.TopEdge = top
            row.AddButton.Tag = index
            row.AddButton.TabOrder = tabBase + 25
            row.AddNestButton.TopEdge = top
            row.AddNestButton.Tag = index
            row.AddNestButton.TabOrder = tabBase + 26
            top += Me.rowHeight
            If row.NestLink IsNot Nothing Then
                row.NestModeCombo.TopEdge = top
                row.NestLink.TopEdge = top
                row.RemoveNestButton.TopEdge = top
                row.RemoveNestButton.Tag = index
                top += Me.rowHeight
            End If
        Next
        ' The previous scroll position is kept when a full panel still fits below it; otherwise
        ' the panel scrolls to show the last panel-height of content.
        If scrollPosition + Me.rulesPanel.Height <= top Then
            Me.rulesPanel.VerticalScrollPosition = scrollPosition
        Else
            Me.rulesPanel.VerticalScrollPosition = top - Me.rulesPanel.Height
        End If
    End Sub

    ''' <summary>
    ''' Up to eight lines, the form, panel and every control below the rules grow or shrink with the
    ''' lines; beyond eight the panel keeps its height and gets a scroll height instead. Going from
    ''' 3 to 4 lines moves everything by one rowHeight, and going from 8 to 9 moves nothing but sets
    ''' the scroll height to 9 rows.
    ''' </summary>
    Private Sub AdjustHeight(ByVal lines As Integer)
        Dim shownBefore As Integer = Math.Min(Me.lineCount, 8)
        Me.lineCount += lines
        If Me.lineCount > 8 Then
            Me.rulesPanel.VerticalScrollHeight = Me.lineCount * Me.rowHeight
        Else
            Me.rulesPanel.VerticalScrollHeight = 0
        End If
        lines = Math.Min(Me.lineCount, 8) - shownBefore
        If lines <> 0 Then
            lines *= Me.rowHeight
            Me.hostForm.Height += lines
            Me.Height += lines
            Me.rulesPanel.Height += lines
            Me.btnExcluded.TopEdge += lines
            Me.btnIncluded.TopEdge += lines
            Me.chkOption.TopEdge += lines
            Me.chkLimit.TopEdge += lines
            CType(Me.txtLimitCount, ScrollHost).TopEdge += lines
            Me.cboLimitType.TopEdge += lines
            Me.lblSelectedBy.TopEdge += lines
            Me.cboLimitBy.TopEdge += lines
            Me.lblSelectBy.TopEdge += lines
            Me.cboSelectBy.TopEdge += lines
            Me.lblShuffle.TopEdge += lines
            Me.cboShuffle.TopEdge += lines
            Me.lblDifferentArtist.TopEdge += lines
            Me.trkArtistWeight.TopEdge += lines
            Me.lblSameArtist.TopEdge += lines
            Me.chkLiveUpdate.TopEdge += lines
            Me.btnUpdateNow.TopEdge += lines
            Me.chkKeepBackup.TopEdge += lines
            Me.chkFilterScope.TopEdge += lines
            Me.lblPresets.TopEdge += lines
            Me.btnLoadPreset.TopEdge += lines
            Me.btnSavePreset.TopEdge += lines
            Me.btnSave.TopEdge += lines
            Me.btnCancel.TopEdge += lines
            Me.optionsBounds.Height += lines
            Me.hostForm.Invalidate(True)
        End If
    End Sub

#End Region

#Region "Source options"

    Private Sub chkLibrary_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Turning the library source on with none of the music library, inbox or podcasts checked
        ' checks the music library.
        If Me.isLoaded AndAlso Not Me.cboLibraries.GetItemChecked(0) AndAlso Not Me.cboLibraries.GetItemChecked(Me.filterCount + 1) AndAlso Not Me.cboLibraries.GetItemChecked(Me.filterCount + 2) Then
            Me.cboLibraries.SetItemChecked(0, True)
            Me.cboLibraries.RefreshDisplay(False)
        End If
        Me.cboLibraries.EnabledFlag = Me.chkLibrary.Checked
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the check state changes, so assigning e.NewValue changes the result.
    ''' Library filters and the fixed sources exclude each other. Unchecking the last fixed source
    ''' or of the last library filter is refused, so at least one source always stays checked.
    ''' </summary>
    Private Sub cboLibraries_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        If Me.isLoaded Then
            ' A filter entry was clicked.
            If e.Index > 0 AndAlso e.Index <= Me.filterCount Then
                If e.NewValue = CheckState.Checked Then
                    ' a library filter excludes every other source
                    Me.cboLibraries.SetItemChecked(0, False)
                    For index As Integer = Me.filterCount + 1 To Me.cboLibraries.GetItemCount() - 1
                        Me.cboLibraries.SetItemChecked(index, False)
                    Next
                Else
                    Dim otherFilterChecked As Boolean = False
                    For index As Integer = 1 To Me.filterCount
                        If index <> e.Index AndAlso Me.cboLibraries.GetItemChecked(index) Then
                            otherFilterChecked = True
                        End If
                    Next
                    If Not otherFilterChecked Then
                        ' Unchecking the only checked filter is turned back into a check.
                        e.NewValue = CheckState.Checked
                    End If
                End If
            Else
                ' A fixed source was clicked, so every filter is cleared first.
                For index As Integer = 1 To Me.filterCount
                    Me.cboLibraries.SetItemChecked(index, False)
                Next
                If e.NewValue = CheckState.Unchecked Then
                    ' Each flag ignores the item being unchecked, so all five are False only when
                    ' that item was the last checked fixed source.
                    Dim libraryChecked As Boolean = e.Index <> 0 AndAlso Me.cboLibraries.GetItemChecked(0)
                    Dim inboxChecked As Boolean = e.Index <> Me.filterCount + 1 AndAlso Me.cboLibraries.GetItemChecked(Me.filterCount + 1)
                    Dim podcastsChecked As Boolean = e.Index <> Me.filterCount + 2 AndAlso Me.cboLibraries.GetItemChecked(Me.filterCount + 2)
                    Dim audioBooksChecked As Boolean = e.Index <> Me.filterCount + 3 AndAlso Me.cboLibraries.GetItemChecked(Me.filterCount + 3)
                    Dim videoChecked As Boolean = e.Index <> Me.filterCount + 4 AndAlso Me.cboLibraries.GetItemChecked(Me.filterCount + 4)
                    If Not libraryChecked AndAlso Not inboxChecked AndAlso Not podcastsChecked AndAlso Not audioBooksChecked AndAlso Not videoChecked Then
                        e.NewValue = CheckState.Checked
                    End If
                End If
            End If
            ' Redraws the combo text so it shows the new set of checked items.
            Me.cboLibraries.RefreshDisplay(True)
        End If
    End Sub

    Private Sub chkPlaylists_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.cboPlaylists.EnabledFlag = Me.chkPlaylists.Checked
        ' Turning the playlist source on selects the first playlist when nothing is selected yet.
        If Me.chkPlaylists.Checked AndAlso Me.cboPlaylists.SelectedIndex = -1 AndAlso Me.cboPlaylists.GetItemCount() > 0 Then
            Me.cboPlaylists.SelectedIndex = 0
        End If
    End Sub

    Private Sub chkFolders_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.txtFolders.EnabledFlag = Me.chkFolders.Checked
        ' Turning the folder source on with no folders defaults to the user's Music folder.
        If Me.chkFolders.Checked AndAlso Me.folders.GetCount() = 0 Then
            Me.txtFolders.Text = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic)
            Me.folders.InsertSorted(CType(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic), FolderPath))
        End If
    End Sub

    ''' <summary>
    ''' Clicking the folder button also selects the folder source. After OK the box text is
    ''' refreshed from folders; an empty list switches back to the library source and disables the
    ''' edit button.
    ''' </summary>
    Private Sub txtFolders_ButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        Me.chkFolders.Checked = True
        Using dialog As New NetworkShareForm(Me.FindForm(), New Point(Me.Left + Me.Width - 382 - 20, Me.Top + 100), Localiser.GetText("AP.msg.ChFo", "Choose Folders..."), Localiser.GetText("AP.msg.Sfcmfftp", "Select folders containing music files for the playlist"))
            dialog.LoadShares(Me.folders, DialogMode.Folders)
            If dialog.ShowDialog() = DialogResult.OK Then
                Me.SetDirty(True)
                Me.txtFolders.Text = Me.folders.ToString()
                If Me.folders.GetCount() = 0 Then
                    Me.chkLibrary.Checked = True
                    Me.txtFolders.EditButton.EnabledFlag = False
                End If
            End If
        End Using
    End Sub

#End Region

#Region "Result options"

    ''' <summary>
    ''' Edits the playlist's list of files added to its results; the list is written back only on
    ''' OK.
    ''' </summary>
    Private Sub btnIncluded_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New ListEditorDialog(Control.MousePosition)
            dialog.Setup(Me.btnIncluded.Text, Localiser.GetText("AP.msg.Tffhbaftap", "the following files have been added to the auto-playlist results:"), False, Me.playlist.GetExceptionsInclude(), 0, True, 450)
            If dialog.ShowEditor(Me, False) = DialogResult.OK Then
                Me.SetDirty(True)
                Me.playlist.SetExceptionsInclude(dialog.Lines)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Edits the list of files removed from the playlist's results; the list is written back only
    ''' on OK.
    ''' </summary>
    Private Sub btnExcluded_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New ListEditorDialog(Control.MousePosition)
            dialog.Setup(Me.btnExcluded.Text, Localiser.GetText("AP.msg.Tffhbdftap", "the following files have been deleted from the auto-playlist results:"), False, Me.playlist.GetExceptions(), 0, True, 450)
            If dialog.ShowEditor(Me, False) = DialogResult.OK Then
                Me.SetDirty(True)
                Me.playlist.SetExceptions(dialog.Lines)
            End If
        End Using
    End Sub

    Private Sub cboShuffle_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The artist-weight controls are enabled only on the different/same artist entry, index 3
        ' in filter mode and 4 otherwise.
        Dim showWeight As Boolean = Me.cboShuffle.SelectedIndex = If(Me.isFilterMode, 3, 4)
        Me.lblDifferentArtist.SetEnabled(showWeight)
        Me.trkArtistWeight.SetEnabled(showWeight)
        Me.lblSameArtist.SetEnabled(showWeight)
    End Sub

    Private Sub cboLimitType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Changing the limit unit after loading ticks the limit checkbox.
        If Me.isLoaded Then
            Me.chkLimit.Checked = True
        End If
    End Sub

#End Region

#Region "Footer methods"

    ''' <summary>
    ''' Clears every row's values. Rating rows instead get defaults: 3 for a single value, and 0.5
    ''' to 5 for a range.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetDirty(True)
        For Each row As ConditionRow In Me.rows
            If TagCache.GetDataType(row.SelectedTag) = DataType.Rating Then
                If row.SecondValueControl Is Nothing Then
                    row.ValueControl.Text = "3"
                Else
                    row.ValueControl.Text = "0.5"
                    row.SecondValueControl.Text = "5"
                End If
            Else
                row.ValueControl.Text = ""
                If row.SecondValueControl IsNot Nothing Then
                    row.SecondValueControl.Text = ""
                End If
            End If
            If row.Values IsNot Nothing Then
                row.Values.Clear()
            End If
        Next
    End Sub

    Private Sub btnNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetDirty(True)
        ' Rows are removed from the end so the indexes of rows not yet removed stay valid; the
        ' single remaining row cannot be deleted, and Reset then clears it.
        For index As Integer = Me.rows.Count - 1 To 1 Step -1
            Me.RemoveRow(index)
        Next
        Me.rows(0).RemoveButton.EnabledFlag = False
        Me.btnReset_Click(Me, e)
    End Sub

    Private Sub btnLoadPreset_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Creates the preset folder when it is missing, so the open dialog can start in it.
        If Not FileServices.FileServices.FileSearch.FolderExists(Me.presetFolder) Then
            FileServices.FileServices.FileSearch.CreateFolder(Me.presetFolder, True)
        End If

        Using dialog As New OpenFileDialog()
            dialog.Filter = "Presets|*.adjp"
            dialog.InitialDirectory = CType(Me.presetFolder, String)
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Dim file As New FilePath2(dialog.FileName)
                Me.presetName = file.GetFileName()
                Dim preset As New SmartPlaylist2(file)
                FileServices.SuspendDrawing(Me)
                Try
                    ' Every row is removed from the end, then one line is added back, because
                    ' LoadCriteria counts its first row as already present. Drawing is suspended
                    ' while the rows are rebuilt and resumed even if loading fails.
                    For index As Integer = Me.rows.Count - 1 To 0 Step -1
                        Me.RemoveRow(index)
                    Next
                    Me.AdjustHeight(1)
                    Me.LoadCriteria(preset.GetQuery())
                Finally
                    FileServices.ResumeDrawing(Me)
                End Try
                Me.SetDirty(True)
                Me.PresetModified = True
            End If
        End Using
    End Sub

    Private Sub btnSavePreset_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Runs the save routine first, so the criteria holds the rows' rules before they are
        ' written to the preset file.
        If Me.__n65d06add8a1d88026296d23c() Then
            If Not FileServices.FileServices.FileSearch.FolderExists(Me.presetFolder) Then
                FileServices.FileServices.FileSearch.CreateFolder(Me.presetFolder, True)
            End If

            Using dialog As New SaveFileDialog()
                dialog.OverwritePrompt = True
                dialog.Title = Localiser.GetText("Main.msg.SaPreTo", "Save Preset To...")
                dialog.InitialDirectory = CType(Me.presetFolder, String)
                dialog.FileName = Me.presetName
                dialog.DefaultExt = ".adjp"
                dialog.Filter = "Presets|*.adjp"
                dialog.FilterIndex = 0

                ' The save routine cleared the dirty flag, so cancelling the file dialog sets it
                ' again.
                If dialog.ShowDialog(Me) <> DialogResult.OK Then
                    Me.SetDirty(True)
                    Return
                End If
                ' The preset file gets the edited criteria with backups off, and the dialog closes
                ' with OK after it is written.
                Dim preset As New SmartPlaylist2(CType(dialog.FileName, FilePath2))
                preset.SetQuery(Me.criteria)
                preset.SetKeepBackup(False)
                preset.Save()
                Me.PresetModified = False
                Me.RaiseDialogResult(DialogResult.OK)
            End Using
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.__n65d06add8a1d88026296d23c() Then
            Me.PresetModified = False
            ' Outside auto-close mode a successful save closes the dialog. In auto-close mode
            ' ResultSaved is raised, and the dialog closes only when the auto-close setting is on.
            If Not Me.autoCloseEnabled Then
                Me.RaiseDialogResult(DialogResult.OK)
                Return
            End If
            RaiseEvent ResultSaved(Me.criteria)
            If Settings.NavigatorSettings.AutoCloseCustomSearch Then
                Me.RaiseDialogResult(DialogResult.OK)
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.RaiseDialogResult(DialogResult.Cancel)
    End Sub

#End Region

End Class
