''' <summary>
''' Edits a FontSettings object in place. LoadData keeps a reference and fills seven rows of name,
''' template, enabled check, font, size and height controls, plus sizes 7 to 9 and five custom
''' flags. The save override writes every control back into that same object, so LoadData must run
''' first. _loaded stays false during the first load so that EnabledCheckChanged does not overwrite
''' heights read from the settings.
''' </summary>
Friend NotInheritable Class SettingsRowPanel
    Inherits ThemedUserControl

    Private _settings As FontSettings
    Private _loaded As Boolean
    ''' <summary>
    ''' When False, LoadData aligns the fonts label's bottom with the name label's and lays out the
    ''' note and height labels around it.
    ''' </summary>
    Private ReadOnly _keepLayout As Boolean
    Private ReadOnly _nameLabel As TextLabel
    Private ReadOnly _templateLabel As TextLabel
    Private ReadOnly _fontsLabel As TextLabel
    Private ReadOnly _customFontsCheck As CheckBoxControl2
    Private ReadOnly _fontsNoteLabel As TextLabel
    Private ReadOnly _sizeLabel As TextLabel
    Private ReadOnly _heightLabel As TextLabel
    Private ReadOnly _nameTextBoxes As TextBoxControl()
    Private ReadOnly _templateTextBoxes As TextBoxControl()
    Private ReadOnly _enabledChecks As CheckBoxControl2()
    Private ReadOnly _fontPickers As FontPicker()
    Private ReadOnly _sizeCombos As ComboBoxControl()
    Private ReadOnly _heightTextBoxes As TextBoxControl()
    Private ReadOnly _customAlbumCheck As CheckBoxControl2
    Private ReadOnly _customTrackCheck As CheckBoxControl2
    Private ReadOnly _customHeaderCheck As CheckBoxControl2
    Private ReadOnly _customFooterCheck As CheckBoxControl2
    Private ReadOnly _customArtistCheck As CheckBoxControl2

    ''' <summary>
    ''' Moves keyboard focus to the first row's name box.
    ''' </summary>
    Public Overrides Sub __ndef1659a33fcc29f747628c3()
        _nameTextBoxes(0).FocusControl()
    End Sub

    Public Sub LoadData(settings As FontSettings)
        _settings = settings
        Dim template As NamingTemplate
        If Not _keepLayout Then
            _fontsLabel.TopEdge += (_nameLabel.BottomEdge - _fontsLabel.BottomEdge)
            _fontsLabel.LeftEdge = _sizeLabel.LeftEdge - _fontsLabel.ItemWidth
            _fontsLabel.ItemWidth = DirectCast(_templateTextBoxes(0), ScrollHost).RightEdge + DisplayScale.ScaleTable(6) - _fontsLabel.LeftEdge
            _fontsNoteLabel.Position = New Point(_customFontsCheck.LeftEdge + DisplayScale.ScaleTable(17), _fontsLabel.TopEdge)
            _heightLabel.TopEdge = _fontsLabel.TopEdge
        End If
        ' Custom fonts start off and turn on if any row with a non-empty template has a font. A
        ' font on a row whose template is empty is ignored.
        _customFontsCheck.Checked = False
        template = New NamingTemplate()
        For index As Integer = 0 To 6
            _nameTextBoxes(index).Text = settings._sectionNames(index)
            ' One NamingTemplate is reused: it is loaded from each row's nodes and turned into
            ' text.
            template.SetNodes(settings._sectionItems(index))
            _templateTextBoxes(index).Text = template.ToString()
            If _templateTextBoxes(index).Text.Length > 0 AndAlso settings._sectionFonts(index) IsNot Nothing Then
                _customFontsCheck.Checked = settings._sectionFonts(index) IsNot Nothing
            End If
            _enabledChecks(index).Checked = settings._sectionEnabled(index)
            _fontPickers(index).Font = settings._sectionFonts(index)
            GroupingTags.SetRatingFromPercent(_sizeCombos(index), settings._columnWidths(index))
            _heightTextBoxes(index).Text = settings._rowHeights(index).ToString()
        Next
        ' Rows 7 to 9 load and save only a size.
        For index As Integer = 7 To 9
            GroupingTags.SetRatingFromPercent(_sizeCombos(index), settings._columnWidths(index))
        Next
        _customAlbumCheck.Checked = settings._useCustomAlbum
        _customTrackCheck.Checked = settings._useCustomTrack
        _customTrackCheck.LeftEdge = _customAlbumCheck.RightEdge + 10
        _customFooterCheck.Checked = settings._useCustomFooter
        _customArtistCheck.Checked = settings._useCustomArtist
        _customHeaderCheck.Checked = settings._useCustomHeader
        _loaded = True
    End Sub

    Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        ' Each template text is parsed and its Nodes stored, with one NamingTemplate serving all
        ' seven rows.
        Dim template As New NamingTemplate()
        For index As Integer = 0 To 6
            _settings._sectionNames(index) = _nameTextBoxes(index).Text
            template.Parse(_templateTextBoxes(index).Text)
            _settings._sectionItems(index) = template.Nodes
            _settings._sectionEnabled(index) = _enabledChecks(index).Checked
            If Not _customFontsCheck.Checked Then
                _settings._sectionFonts(index) = Nothing
            Else
                _settings._sectionFonts(index) = _fontPickers(index).GetChangedFont()
            End If
            _settings._columnWidths(index) = GroupingTags.GetPercentFromRating(_sizeCombos(index))
            ' The height is parsed straight into the settings array, so unparsable text such as
            ' "abc" stores 0.
            Integer.TryParse(_heightTextBoxes(index).Text, _settings._rowHeights(index))
        Next
        ' Called after the seven rows are stored and before the remaining widths and flags.
        AppState.AggregateFunctions.huf()
        For index As Integer = 7 To 9
            _settings._columnWidths(index) = GroupingTags.GetPercentFromRating(_sizeCombos(index))
        Next
        _settings._useCustomAlbum = _customAlbumCheck.Checked
        _settings._useCustomTrack = _customTrackCheck.Checked
        _settings._useCustomFooter = _customFooterCheck.Checked
        _settings._useCustomArtist = _customArtistCheck.Checked
        _settings._useCustomHeader = _customHeaderCheck.Checked
        ' Marks the panel clean and always reports success.
        SetDirty(False)
        Return True
    End Function

    Private Sub MarkDirty()
        SetDirty(True)
    End Sub

    Private Sub CustomFontsChanged(sender As Object, e As EventArgs)
        Dim enabled As Boolean = _customFontsCheck.Checked
        For index As Integer = 0 To 6
            DirectCast(_fontPickers(index), AttachedButton).EnabledFlag = enabled
        Next
        ' Clearing the pickers when custom fonts go off makes the save store Nothing for every
        ' row.
        If Not _customFontsCheck.Checked Then
            For index As Integer = 0 To 6
                _fontPickers(index).Font = Nothing
            Next
        End If
    End Sub

    Private Sub ToggleCustomFonts(sender As Object, e As EventArgs)
        _customFontsCheck.Checked = Not _customFontsCheck.Checked
    End Sub

    Private Sub EnabledCheckChanged(sender As Object, e As EventArgs)
        ' Ignored during loading. Afterwards the row index comes from the check's Tag, and the
        ' row's height text becomes "99" when checked and "1" when unchecked.
        If _loaded Then
            Dim check As CheckBoxControl2 = DirectCast(sender, CheckBoxControl2)
            Dim index As Integer = CInt(check.Tag)
            _heightTextBoxes(index).Text = If(Not check.Checked, "1", "99")
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Fills the whole surface with the color from RenderHelper.gyq, and the base OnPaint is
        ' not called.
        e.Graphics.Clear(BarImageRenderer.Shell.xtk.RenderHelper.gyq)
    End Sub

End Class
