Imports MusicBee.Media

Friend NotInheritable Class TagLayoutPanel

    ''' <summary>
    ''' Nothing until LoadSettings runs; SaveSettings writes into this same instance.
    ''' </summary>
    Public Config As ColumnSettings

    Private ReadOnly backgroundColor As Color

    ''' <summary>
    ''' Items are added to groupByCombo in this list's order, so a combo index maps straight back to
    ''' a tag code.
    ''' </summary>
    Private ReadOnly groupByTags As List(Of TagCode)

    Public Sub LoadSettings(ByVal columnSettings As ColumnSettings)
        Me.Config = columnSettings
        Me.showPanelCheckBox.Checked = columnSettings.Filter.ShowTagPanel
        ' Custom fonts count as on when the first line font is set.
        Me.customFontsCheckBox.Checked = columnSettings.Filter.LineFonts(0) IsNot Nothing
        ' Runs before the pickers get their fonts, so the clearing it does when unchecked cannot
        ' wipe the values assigned below.
        Me.UpdateFontPickers()
        Dim tc As TagCode
        Dim selectedIndex As Integer
        For num As Integer = 0 To 4
            tc = columnSettings.Filter.LineTags(num)
            Dim caption As String = Nothing
            If tc = TagCode.None Then
                Select Case num
                    Case 0
                        tc = TagCode.Album
                    Case 1
                        caption = Localiser.GetFieldLabel(TagCode.AlbumArtist, "Album Artist") & " (" & Localiser.GetFieldLabel(TagCode.Year, "Year") & ")"
                End Select
            End If
            GroupingTags.FillTagOptions(Me.lineTagCombos(num), tc, True, Nothing, Nothing, caption)
            If num < 3 Then
                Me.lineFontPickers(num).Font = columnSettings.Filter.LineFonts(num)
            End If
        Next
        Me.panelFontPicker.Font = columnSettings.Filter.PanelFont
        Me.artistFontPicker.Font = columnSettings.Filter.ArtistFont
        Me.albumFontPicker.Font = columnSettings.Filter.AlbumFont
        GroupingTags.FillTagOptions(Me.titleTagCombo, columnSettings.Filter.TitleTag, True, Nothing, Nothing, Nothing)
        For num1 As Integer = 0 To 3
            ' FooterTags can be shorter than four; missing slots show None. Example: two stored
            ' tags leave combos 2 and 3 at None.
            GroupingTags.FillTagOptions(Me.footerTagCombos(num1), If(num1 >= columnSettings.Filter.FooterTags.Length, TagCode.None, columnSettings.Filter.FooterTags(num1)), True, Nothing, Nothing, Nothing)
        Next
        selectedIndex = 0
        For index As Integer = 0 To Me.groupByTags.Count - 1
            Dim groupTag As TagCode = Me.groupByTags(index)
            ' If GroupByTag is not in the list, the selection stays 0; on duplicates, the last
            ' match wins.
            If groupTag = columnSettings.Filter.GroupByTag Then
                selectedIndex = index
            End If
            Me.groupByCombo.AddItem(TagCache.GetTagInfo(groupTag))
        Next
        Me.groupByCombo.SelectedIndex = selectedIndex
        Me.groupHeadersCheckBox.Checked = columnSettings.Filter.ShowGroupHeaders
        ' A value above the option count means no limit (SaveSettings stores Integer.MaxValue).
        ' Otherwise option index MaxLines-1 is checked, e.g. 3 lines checks option 2.
        If columnSettings.Filter.MaxLines > Me.lineCountOptions.Length Then
            Me.limitLinesCheckBox.Checked = False
        Else
            Me.limitLinesCheckBox.Checked = True
            Me.lineCountOptions(columnSettings.Filter.MaxLines - 1).IsChecked = True
        End If
        Me.plainArtistCheckBox.Checked = columnSettings.Filter.PlainTextArtist
        Me.plainAlbumCheckBox.Checked = columnSettings.Filter.PlainTextAlbum
        ' Both options are set explicitly so exactly one matches the stored flag.
        Me.sortByArtistOption.IsChecked = Not columnSettings.Filter.SortByAlbumArtist
        Me.sortByAlbumArtistOption.IsChecked = columnSettings.Filter.SortByAlbumArtist
        Me.allowExpansionCheckBox.Checked = Not columnSettings.Filter.DisableExpansion
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Fills the background only; child controls paint themselves.
        e.Graphics.Clear(Me.backgroundColor)
    End Sub

    Private Sub OnExpandsToggled(ByVal sender As Object, ByVal e As EventArgs)
        ' The sort choice is enabled only while expansion is allowed.
        Me.sortByArtistOption.EnabledFlag = Me.allowExpansionCheckBox.Checked
        Me.sortByAlbumArtistOption.EnabledFlag = Me.allowExpansionCheckBox.Checked
    End Sub

    Private Sub OnLimitLinesToggled(ByVal sender As Object, ByVal e As EventArgs)
        Dim status As Boolean = Me.limitLinesCheckBox.Checked
        For index As Integer = 0 To Me.lineCountOptions.Length - 1
            Me.lineCountOptions(index).EnabledFlag = status
        Next
    End Sub

    Private Sub enableFonts(ByVal sender As Object, ByVal e As EventArgs)
        Me.UpdateFontPickers()
    End Sub

    ''' <summary>
    ''' Turning custom fonts off also clears every picker, so turning them back on does not bring
    ''' the earlier fonts back.
    ''' </summary>
    Private Sub UpdateFontPickers()
        Dim status As Boolean = Me.customFontsCheckBox.Checked
        For index As Integer = 0 To 2
            DirectCast(Me.lineFontPickers(index), AttachedButton).EnabledFlag = status
        Next
        DirectCast(Me.panelFontPicker, AttachedButton).EnabledFlag = status
        DirectCast(Me.artistFontPicker, AttachedButton).EnabledFlag = status
        DirectCast(Me.albumFontPicker, AttachedButton).EnabledFlag = status
        If Not status Then
            For font As Integer = 0 To 2
                Me.lineFontPickers(font).Font = Nothing
            Next
            Me.panelFontPicker.Font = Nothing
            Me.artistFontPicker.Font = Nothing
            Me.albumFontPicker.Font = Nothing
        End If
    End Sub

    Public Sub SaveSettings()
        Me.Config.Filter.ShowTagPanel = Me.showPanelCheckBox.Checked
        Dim tc As TagCode
        For num As Integer = 0 To 4
            tc = DirectCast(Me.lineTagCombos(num).SelectedItem, ColumnDefinition).Code
            If num = 0 AndAlso tc = TagCode.Album Then
                tc = TagCode.None
            End If
            Me.Config.Filter.LineTags(num) = tc
        Next
        Me.Config.Filter.TitleTag = DirectCast(Me.titleTagCombo.SelectedItem, ColumnDefinition).Code
        ' Relies on groupByTags and the combo items being index-aligned.
        Me.Config.Filter.GroupByTag = Me.groupByTags(Me.groupByCombo.SelectedIndex)
        ' None footers are dropped and the rest closed up, e.g. Artist, None, Year, None saves
        ' {Artist, Year}, which loads back into slots 0 and 1.
        Dim footerTags As New List(Of TagCode)
        For num1 As Integer = 0 To 3
            Dim footerTag As TagCode = DirectCast(Me.footerTagCombos(num1).SelectedItem, ColumnDefinition).Code
            If footerTag <> TagCode.None Then
                footerTags.Add(footerTag)
            End If
        Next
        Me.Config.Filter.FooterTags = footerTags.ToArray()
        Me.Config.Filter.PlainTextArtist = Me.plainArtistCheckBox.Checked
        Me.Config.Filter.PlainTextAlbum = Me.plainAlbumCheckBox.Checked
        If Not Me.limitLinesCheckBox.Checked Then
            Me.Config.Filter.MaxLines = Integer.MaxValue
        Else
            For index As Integer = 0 To Me.lineCountOptions.Length - 1
                If Me.lineCountOptions(index).IsChecked Then
                    ' The option's text is parsed as the line count. If no option is checked,
                    ' MaxLines keeps its previous value.
                    Me.Config.Filter.MaxLines = CInt(Me.lineCountOptions(index).Text)
                    Exit For
                End If
            Next
        End If
        Me.Config.Filter.DisableExpansion = Not Me.allowExpansionCheckBox.Checked
        Me.Config.Filter.SortByAlbumArtist = Me.sortByAlbumArtistOption.IsChecked
        Me.Config.Filter.ShowGroupHeaders = Me.groupHeadersCheckBox.Checked
        If Not Me.customFontsCheckBox.Checked Then
            For font As Integer = 0 To 2
                Me.Config.Filter.LineFonts(font) = Nothing
            Next
            Me.Config.Filter.PanelFont = Nothing
            Me.Config.Filter.ArtistFont = Nothing
            Me.Config.Filter.AlbumFont = Nothing
        Else
            For font As Integer = 0 To 2
                Me.Config.Filter.LineFonts(font) = Me.lineFontPickers(font).Font
            Next
            Me.Config.Filter.PanelFont = Me.panelFontPicker.Font
            Me.Config.Filter.ArtistFont = Me.artistFontPicker.Font
            Me.Config.Filter.AlbumFont = Me.albumFontPicker.Font
        End If
        ' Called after everything is written, so the page reports no pending changes.
        Me.SetDirty(False)
    End Sub

End Class
