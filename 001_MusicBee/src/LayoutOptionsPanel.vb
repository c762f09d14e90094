' Edits a ColumnTemplate for album layout. LoadSettings copies the template into tag combos, font
' pickers, size combos, checks and radios. SaveSettings writes the controls back into a template
' and raises HasChanges2 when tags, rows, limits, options or modes differ. Execute saves into the
' shared album layout settings held by SettingsHub. The event handlers keep dependent controls
' enabled, cleared or moved. _loaded is false during loading so the subtitle warning only follows
' user edits, and _collapsed records whether the compact layout has shifted the lower controls up.
Imports MusicBee.Media

Friend NotInheritable Class LayoutOptionsPanel

    ''' <summary>
    ''' This class only ever sets it to True, never back to False.
    ''' </summary>
    Public HasChanges2 As Boolean
    Private _loaded As Boolean
    Private ReadOnly _headerRowCaption As String
    ''' <summary>
    ''' True while the subtitle, sort and mode controls sit at the compact positions, so
    ''' LayoutRadioChanged moves them only once per change of layout.
    ''' </summary>
    Private _collapsed As Boolean
    Private ReadOnly _primarySizeCombo As ComboBoxControl
    Private ReadOnly _secondarySizeCombo As ComboBoxControl
    Private ReadOnly _subtitleSizeCombo As ComboBoxControl
    ''' <summary>
    ''' The column arrays are indexed 0 to 6 in step with the template's column arrays, and
    ''' _extraTagCombos is indexed 0 to 3.
    ''' </summary>
    Private ReadOnly _columnTagCombos As ComboBoxControl()
    Private ReadOnly _columnFontPickers As FontPicker()
    Private ReadOnly _columnSizeCombos As ComboBoxControl()
    Private ReadOnly _extraTagCombos As ComboBoxControl()
    Private ReadOnly _groupSizeCombo As ComboBoxControl
    Private ReadOnly _extraSizeCombo As ComboBoxControl

    Public Sub LoadSettings(settings As ColumnTemplate)
        ' Cleared first so handlers fired by the assignments below can tell programmatic changes
        ' from user edits. It is set again at the end.
        _loaded = False
        GroupingTags.FillTagOptions(_secondaryTagCombo, settings.HeaderTags(1), True, Nothing, Nothing, Nothing)
        _primaryFontPicker.Font = settings.HeaderFonts(0)
        GroupingTags.SetRatingFromPercent(_primarySizeCombo, settings.acoa(0))
        _secondaryFontPicker.Font = settings.HeaderFonts(1)
        GroupingTags.SetRatingFromPercent(_secondarySizeCombo, settings.acoa(1))
        GroupingTags.FillTagOptions(_subtitleTagCombo, settings.acob, True, Nothing, Nothing, Nothing)
        _subtitleFontPicker.Font = settings.acoc
        GroupingTags.SetRatingFromPercent(_subtitleSizeCombo, settings.acod)
        For index As Integer = 0 To 6
            GroupingTags.FillTagOptions(_columnTagCombos(index), settings.acoe(index), True, Nothing, Nothing, Nothing)
            If index > 0 Then
                ' Column 0's picker is skipped here. ResetFirstColumnFont below fills it from the
                ' shared album layout settings rather than from this template, whose acof(0) only
                ' decides the custom fonts check.
                _columnFontPickers(index).Font = settings.acof(index)
            End If
            GroupingTags.SetRatingFromPercent(_columnSizeCombos(index), settings.acog(index))
        Next
        _headerNoteLabel.LeftEdge = _hideFooterCheck.LeftEdge - _headerNoteLabel.ItemWidth + 24
        _customFontsCheck.Checked = settings.acof(0) IsNot Nothing
        _headerRowCheck.Checked = settings.HasHeaderRow
        ' Hide footer is the inverse of the stored footer flag and is only possible with a header
        ' row, matching footerRow in SaveSettings.
        _hideFooterCheck.Checked = settings.HasHeaderRow AndAlso Not settings.HasFooterRow
        _compactLayoutRadio.LeftEdge = _layoutLabel.RightEdge + DisplayScale.ScaleTable(6)
        _fullLayoutRadio.LeftEdge = _compactLayoutRadio.RightEdge + DisplayScale.ScaleTable(10)
        ' An acon value of 1 selects the compact radio, and any other value selects the full one.
        _fullLayoutRadio.aoju = Not (settings.acon = CType(1, ColumnFormatter))
        _compactLayoutRadio.aoju = (settings.acon = CType(1, ColumnFormatter))
        ResetFirstColumnFont()
        _firstTracksOnlyCheck.ItemWidth = _firstTracksSubCheck.LeftEdge - _firstTracksOnlyCheck.LeftEdge - 8
        _firstTracksOnlyCheck.Checked = settings.acol
        _firstTracksSubCheck.Checked = settings.acol AndAlso Not settings.acom
        _trackLimitCheck.EnabledFlag = _headerRowCheck.Checked
        ' A limit of zero or less means no limit: the check is cleared and the text box is left
        ' blank.
        _trackLimitCheck.Checked = settings.acoi > 0
        DirectCast(_trackLimitTextBox, ScrollHost).LeftEdge = _trackLimitCheck.RightEdge
        DirectCast(_trackLimitTextBox, ScrollHost).TopEdge = _trackLimitCheck.TopEdge - DisplayScale.ScaleTable(2)
        _trackLimitLabel.LeftEdge = DirectCast(_trackLimitTextBox, ScrollHost).RightEdge + DisplayScale.ScaleTable(6)
        _trackLimitTextBox.Text = If(settings.acoi <= 0, "", settings.acoi.ToString())
        _optionOffRadio.TopEdge = _columnTagCombos(6).BottomEdge + 3
        _optionOnRadio.Position = New Point(_optionOffRadio.RightEdge + 14, _optionOffRadio.TopEdge)
        _optionOnRadio.aoju = settings.acoh
        _optionOffRadio.aoju = Not settings.acoh
        _subtitleOptionCheck.Checked = settings.acoj
        _trackOptionCheck.Checked = settings.acok
        _alternateHeaderCheck.Checked = settings.acoo
        ' acop is stored inverted, so the check shows its negation, and SaveSettings writes Not
        ' Checked back.
        _alternateOptionCheck.Checked = Not settings.acop
        _groupTagCheck.Checked = settings.acoq
        GroupingTags.FillTagOptions(_groupTagCombo, settings.acor, True, Nothing, Nothing, Nothing)
        GroupingTags.SetRatingFromPercent(_groupSizeCombo, settings.acot)
        _groupFontPicker.Font = settings.acos
        _extraTagsCheck.Checked = settings.acou
        Dim definitions As ColumnDefinition()
        Dim definitionIndex As Integer
        For extraIndex As Integer = 0 To 3
            GroupingTags.FillTagOptions(_extraTagCombos(extraIndex), settings.acov(extraIndex), True, Nothing, Nothing, Nothing)
        Next
        _extraFontPicker.Font = settings.acow
        ' A stored width of 0 is shown as 40 percent.
        GroupingTags.SetRatingFromPercent(_extraSizeCombo, If(settings.acox = 0, 40, settings.acox))
        ' Integer.MaxValue turns the mode check off, and 1, 2 and 3 each pick a radio. Any other
        ' value leaves the check on with no radio selected.
        _modeCheck.Checked = Not (settings.acoy = Integer.MaxValue)
        _mode1Radio.aoju = (settings.acoy = 1)
        _mode2Radio.aoju = (settings.acoy = 2)
        _mode3Radio.aoju = (settings.acoy = 3)
        ' The sort combo starts with the entry for TagCode 65 at index 0, followed by every
        ' registry tag sorted by ItemComparer3. A matching tag is therefore selected at its sorted
        ' position plus one, and no match leaves index 0.
        _sortTagCombo.slt(TagCache.GetTagInfo(CType(65, TagCode)))
        _sortTagCombo.aoie = 0
        definitions = New ColumnDefinition(TagReader.MediaCatalog.TagRegistry.gkc.Length - 1) {}
        For tagIndex As Integer = 0 To definitions.Length - 1
            definitions(tagIndex) = TagCache.GetTagInfo(TagReader.MediaCatalog.TagRegistry.gkc(tagIndex))
        Next
        Array.Sort(Of ColumnDefinition)(definitions, New ItemComparer3(True))
        For definitionIndex = 0 To definitions.Length - 1
            _sortTagCombo.slt(definitions(definitionIndex))
            If definitions(definitionIndex).Code = settings.SortTag Then
                _sortTagCombo.aoie = definitionIndex + 1
            End If
        Next
        _loaded = True
    End Sub

    Public Overrides Sub Execute()
        SaveSettings(SettingsHub.ContentLayoutSettings.AlbumLayoutSettings)
    End Sub

    Public Sub SaveSettings(settings As ColumnTemplate)
        ' Fonts are cloned so the template does not share Font objects with the pickers, and they
        ' are stored as Nothing when custom fonts are off.
        settings.HeaderFonts(0) = CType(If(Not _customFontsCheck.Checked, Nothing, _primaryFontPicker.Font.Clone()), Font)
        settings.acoa(0) = GroupingTags.GetPercentFromRating(_primarySizeCombo)
        Dim index As Integer
        Dim tag As TagCode = DirectCast(_secondaryTagCombo.aoif, ColumnDefinition).Code
        ' Only a switch between no secondary tag (0) and some tag counts as a change: 0 to 5 sets
        ' HasChanges2, but 5 to 7 does not.
        If tag = 0 AndAlso settings.HeaderTags(1) <> 0 OrElse tag <> 0 AndAlso settings.HeaderTags(1) = 0 Then
            HasChanges2 = True
        End If
        settings.HeaderTags(1) = tag
        settings.HeaderFonts(1) = CType(If(Not _customFontsCheck.Checked OrElse settings.HeaderTags(1) = 0, Nothing, _secondaryFontPicker.Font.Clone()), Font)
        settings.acoa(1) = GroupingTags.GetPercentFromRating(_secondarySizeCombo)
        Dim mode As Integer
        Dim extraIndex As Integer
        Dim subtitleTag As TagCode = DirectCast(_subtitleTagCombo.aoif, ColumnDefinition).Code
        If subtitleTag <> settings.acob Then
            HasChanges2 = True
            settings.acob = subtitleTag
        End If
        settings.acoc = CType(If(Not _customFontsCheck.Checked OrElse settings.acob = 0, Nothing, _subtitleFontPicker.Font.Clone()), Font)
        settings.acod = GroupingTags.GetPercentFromRating(_subtitleSizeCombo)
        settings.acon = CType(If(_compactLayoutRadio.aoju, 1, 0), ColumnFormatter)
        For index = 0 To 6
            tag = DirectCast(_columnTagCombos(index).aoif, ColumnDefinition).Code
            ' An empty first column with no secondary tag falls back to AlbumArtist, so in that
            ' case column 0 is never saved as 0.
            If index = 0 AndAlso tag = 0 AndAlso settings.HeaderTags(1) = 0 Then
                tag = TagCode.AlbumArtist
            End If
            If settings.acoe(index) <> tag Then
                HasChanges2 = True
                settings.acoe(index) = tag
            End If
            ' Every column font, including index 0, comes from its picker when custom fonts are
            ' on.
            If Not _customFontsCheck.Checked Then
                settings.acof(index) = Nothing
            Else
                settings.acof(index) = CType(_columnFontPickers(index).Font.Clone(), Font)
            End If
            settings.acog(index) = GroupingTags.GetPercentFromRating(_columnSizeCombos(index))
        Next
        ' A footer row needs a header row and an unchecked hide box; e.g. header on with hide on
        ' gives no footer.
        Dim footerRow As Boolean = _headerRowCheck.Checked AndAlso Not _hideFooterCheck.Checked
        If settings.HasHeaderRow <> _headerRowCheck.Checked OrElse settings.HasFooterRow <> footerRow Then
            HasChanges2 = True
            settings.HasHeaderRow = _headerRowCheck.Checked
            settings.HasFooterRow = footerRow
        End If
        Dim firstTracksOption As Boolean = _firstTracksOnlyCheck.Checked AndAlso Not _firstTracksSubCheck.Checked
        If settings.acol <> _firstTracksOnlyCheck.Checked OrElse settings.acom <> firstTracksOption Then
            HasChanges2 = True
            settings.acol = _firstTracksOnlyCheck.Checked
            settings.acom = firstTracksOption
        End If
        Dim limit As Integer
        ' An unchecked limit, or unparsable text such as "abc", stores 0.
        If Not _trackLimitCheck.Checked OrElse Not Integer.TryParse(_trackLimitTextBox.Text, limit) Then
            limit = 0
        End If
        If limit <> settings.acoi OrElse _subtitleOptionCheck.Checked <> settings.acoj OrElse _trackOptionCheck.Checked <> settings.acok Then
            HasChanges2 = True
            settings.acoj = _subtitleOptionCheck.Checked
            settings.acoi = limit
            settings.acok = _trackOptionCheck.Checked
        End If
        If _optionOnRadio.aoju <> settings.acoh Then
            HasChanges2 = True
            ' Negating works because the radio and the stored flag were just found to differ.
            settings.acoh = Not settings.acoh
        End If
        ' acop is compared with = because it is stored inverted: when it equals the check, the
        ' saved value is stale.
        If settings.acoo <> _alternateHeaderCheck.Checked OrElse settings.acop = _alternateOptionCheck.Checked Then
            HasChanges2 = True
            settings.acoo = _alternateHeaderCheck.Checked
            settings.acop = Not _alternateOptionCheck.Checked
        End If
        If settings.acoq <> _groupTagCheck.Checked Then
            HasChanges2 = True
            settings.acoq = _groupTagCheck.Checked
        End If
        settings.acor = DirectCast(_groupTagCombo.aoif, ColumnDefinition).Code
        ' When no group tag is chosen, it falls back to Album.
        If settings.acor = 0 Then
            settings.acor = TagCode.Album
        End If
        settings.acos = CType(If(Not _customFontsCheck.Checked, Nothing, _groupFontPicker.Font.Clone()), Font)
        settings.acot = GroupingTags.GetPercentFromRating(_groupSizeCombo)
        If Not _modeCheck.Checked Then
            mode = Integer.MaxValue
        Else
            ' Select Case True takes the first checked radio, so mode 3 wins over 2, and 1 is the
            ' default when neither is checked.
            Select Case True
                Case _mode3Radio.aoju
                    mode = 3
                Case _mode2Radio.aoju
                    mode = 2
                Case Else
                    mode = 1
            End Select
        End If
        If settings.acou <> _extraTagsCheck.Checked OrElse settings.acoy <> mode Then
            HasChanges2 = True
            settings.acoy = mode
            settings.acou = _extraTagsCheck.Checked
        End If
        ' Extra tags, their font and size, and the sort tag are written without comparison and
        ' never raise HasChanges2.
        For extraIndex = 0 To 3
            settings.acov(extraIndex) = DirectCast(_extraTagCombos(extraIndex).aoif, ColumnDefinition).Code
        Next
        settings.acow = CType(If(Not _customFontsCheck.Checked, Nothing, _extraFontPicker.Font.Clone()), Font)
        settings.acox = GroupingTags.GetPercentFromRating(_extraSizeCombo)
        settings.SortTag = DirectCast(_sortTagCombo.aoif, ColumnDefinition).Code
        ' Marks the panel clean once the template has been updated.
        SetDirty(False)
    End Sub

    Private Sub MarkDirty()
        SetDirty(True)
    End Sub

    ''' <summary>
    ''' The full layout radio's state drives two groups: full-layout controls are enabled with it,
    ''' and after state is inverted the compact-only controls take the opposite. The offset is the
    ''' scaled difference between 313 and 233. It moves the subtitle, sort and mode controls down
    ''' when leaving compact and up when entering it, and _collapsed stops a repeated event from
    ''' applying it twice.
    ''' </summary>
    Private Sub LayoutRadioChanged(sender As Object, e As EventArgs)
        Dim state As Boolean = _fullLayoutRadio.aoju
        Dim offset As Integer = 0
        If state Then
            If _collapsed Then
                _collapsed = False
                offset = DisplayScale.ScaleVertical(313) - DisplayScale.ScaleVertical(233)
            End If
        ElseIf Not _collapsed Then
            _collapsed = True
            offset = DisplayScale.ScaleVertical(233) - DisplayScale.ScaleVertical(313)
        End If
        If offset <> 0 Then
            _subtitleLabel.TopEdge += offset
            _subtitleTagCombo.TopEdge += offset
            _subtitleFontPicker.TopEdge += offset
            _subtitleSizeCombo.TopEdge += offset
            _subtitleOptionCheck.TopEdge += offset
            _trackOptionCheck.TopEdge += offset
            _sortLabel.TopEdge += offset
            _sortTagCombo.TopEdge += offset
            _modeCheck.TopEdge += offset
            _mode1Radio.TopEdge += offset
            _mode2Radio.TopEdge += offset
            _mode3Radio.TopEdge += offset
        End If
        _headerPreviewButton.SetEnabled(state)
        For index As Integer = 0 To 6
            If index > 0 Then
                _columnTagCombos(index).SetEnabled(state)
            End If
            _columnFontPickers(index).SetEnabled(state)
            _columnSizeCombos(index).SetEnabled(state)
        Next
        _optionOffRadio.SetEnabled(state)
        _optionOnRadio.SetEnabled(state)
        _headerNoteLabel.SetEnabled(state)
        _optionLabel.SetEnabled(state)
        _headerRowCheck.SetEnabled(state)
        _hideFooterCheck.SetEnabled(state)
        _firstTracksOnlyCheck.SetEnabled(state)
        _firstTracksSubCheck.SetEnabled(state)
        _trackLimitCheck.SetEnabled(state)
        _trackLimitTextBox.SetEnabled(state)
        _trackLimitLabel.SetEnabled(state)
        state = Not state
        _alternateHeaderCheck.ShowCheckBox = state
        _groupTagCheck.SetEnabled(state)
        _groupTagCombo.SetEnabled(state)
        _groupFontPicker.SetEnabled(state)
        _groupSizeCombo.SetEnabled(state)
        _extraTagsCheck.SetEnabled(state)
        _extraFontPicker.SetEnabled(state)
        _extraSizeCombo.SetEnabled(state)
        For extraIndex As Integer = 0 To 3
            _extraTagCombos(extraIndex).SetEnabled(state)
        Next
        _modeCheck.SetEnabled(state)
        _mode1Radio.SetEnabled(state)
        _mode2Radio.SetEnabled(state)
        _mode3Radio.SetEnabled(state)
        _alternateOptionCheck.SetEnabled(state)
        _sortLabel.SetEnabled(state)
        _sortTagCombo.SetEnabled(state)
    End Sub

    Private Sub AlternateHeaderChanged(sender As Object, e As EventArgs)
        ' Header controls stay usable in the full layout, or in the compact one when the alternate
        ' header box is checked. Font pickers additionally need custom fonts on.
        Dim enabled As Boolean = _alternateHeaderCheck.Checked OrElse Not _collapsed
        _customFontsCheck.EnabledFlag = enabled
        _columnTagCombos(0).EnabledFlag = enabled
        DirectCast(_primaryFontPicker, AttachedButton).EnabledFlag = enabled AndAlso _customFontsCheck.Checked
        _primarySizeCombo.EnabledFlag = enabled
        _secondaryTagCombo.EnabledFlag = enabled
        DirectCast(_secondaryFontPicker, AttachedButton).EnabledFlag = enabled AndAlso _customFontsCheck.Checked
        _secondarySizeCombo.EnabledFlag = enabled
        _alternateOptionCheck.EnabledFlag = enabled
        ' When the header controls are disabled, the alternate option is forced on, which
        ' SaveSettings stores as acop False.
        If Not enabled Then
            _alternateOptionCheck.Checked = True
        End If
    End Sub

    Private Sub CustomFontsChanged(sender As Object, e As EventArgs)
        ' Runs first so column 0's picker is refreshed from the shared settings before it is
        ' enabled or cleared with the rest.
        ResetFirstColumnFont()
        Dim enabled As Boolean = _customFontsCheck.Checked
        DirectCast(_primaryFontPicker, AttachedButton).EnabledFlag = enabled
        DirectCast(_secondaryFontPicker, AttachedButton).EnabledFlag = enabled
        DirectCast(_subtitleFontPicker, AttachedButton).EnabledFlag = enabled
        For index As Integer = 0 To 6
            DirectCast(_columnFontPickers(index), AttachedButton).EnabledFlag = enabled
        Next
        DirectCast(_groupFontPicker, AttachedButton).EnabledFlag = enabled
        DirectCast(_extraFontPicker, AttachedButton).EnabledFlag = enabled
        ' Turning custom fonts off clears every picker, and a later save stores Nothing for every
        ' font either way.
        If Not enabled Then
            _primaryFontPicker.Font = Nothing
            _secondaryFontPicker.Font = Nothing
            _subtitleFontPicker.Font = Nothing
            For index As Integer = 0 To 6
                _columnFontPickers(index).Font = Nothing
            Next
            _groupFontPicker.Font = Nothing
            _extraFontPicker.Font = Nothing
        End If
    End Sub

    Private Sub ResetFirstColumnFont()
        ' The font is always taken from SettingsHub's album layout settings, not from the template
        ' passed to LoadSettings.
        _columnFontPickers(0).Font = SettingsHub.ContentLayoutSettings.AlbumLayoutSettings.acof(0)
        Dim enabled As Boolean = _customFontsCheck.Checked
        DirectCast(_columnFontPickers(0), AttachedButton).EnabledFlag = enabled
    End Sub

    Private Sub HeaderTagChanged(sender As Object, e As EventArgs)
        ' Prefers the first column's tag text and falls back to the secondary tag. For example,
        ' "Album" makes the header row check read its caption followed by " (Album)", while an
        ' empty caption leaves the plain caption.
        Dim caption As String = _columnTagCombos(0).Text
        If caption.Length = 0 Then
            caption = _secondaryTagCombo.Text
        End If
        _headerPreviewButton.Text = caption
        _headerRowCheck.Text = _headerRowCaption & If(caption.Length = 0, "", " (" & caption & ")")
    End Sub

    Private Sub SubtitleTagChanged(sender As Object, e As EventArgs)
        ' An index of 0 or less disables and unchecks the subtitle option.
        If _subtitleTagCombo.aoie <= 0 Then
            _subtitleOptionCheck.EnabledFlag = False
            _subtitleOptionCheck.Checked = False
            Return
        End If
        ' The warning appears only for user changes after loading, with first-tracks-only on and
        ' the full layout selected.
        If _loaded AndAlso _firstTracksOnlyCheck.Checked AndAlso Not _compactLayoutRadio.aoju Then
            MessageDialog.ShowInformation(Localiser.GetText("PLE.msg.WTsigwdff", "WARNING: This setting is ignored when ""display first few tracks only"" is enabled."))
        End If
        _subtitleOptionCheck.EnabledFlag = True
    End Sub

    Private Sub HeaderRowChanged(sender As Object, e As EventArgs)
        ' Unchecking the header row clears hide footer and the track limit before disabling them,
        ' so neither hidden option reaches SaveSettings.
        If Not _headerRowCheck.Checked Then
            _hideFooterCheck.Checked = False
        End If
        _hideFooterCheck.EnabledFlag = _headerRowCheck.Checked
        ResetFirstColumnFont()
        If Not _headerRowCheck.Checked Then
            _trackLimitCheck.Checked = False
        End If
        _trackLimitCheck.EnabledFlag = _headerRowCheck.Checked
    End Sub

    Private Sub FirstTracksChanged(sender As Object, e As EventArgs)
        ' The sub-option is cleared and disabled whenever first-tracks-only is off.
        If Not _firstTracksOnlyCheck.Checked Then
            _firstTracksSubCheck.Checked = False
        End If
        _firstTracksSubCheck.EnabledFlag = _firstTracksOnlyCheck.Checked
    End Sub

    Private Sub GroupTagCheckChanged(sender As Object, e As EventArgs)
        _groupTagCombo.EnabledFlag = _groupTagCheck.Checked
    End Sub

    Private Sub ExtraTagsCheckChanged(sender As Object, e As EventArgs)
        For extraIndex As Integer = 0 To 3
            _extraTagCombos(extraIndex).EnabledFlag = _extraTagsCheck.Checked
        Next
    End Sub

    Private Sub ModeCheckChanged(sender As Object, e As EventArgs)
        Dim enabled As Boolean = _modeCheck.Checked
        _mode1Radio.EnabledFlag = enabled
        _mode2Radio.EnabledFlag = enabled
        _mode3Radio.EnabledFlag = enabled
    End Sub

End Class
