' A settings panel with three rows of tag, font and size controls. ApplySettings fills them from a
' TagViewSettings and CaptureSettings writes them back, and Execute saves to the jukebox layout
' settings. A custom-fonts checkbox enables the font pickers and marks the panel dirty.
Partial Friend NotInheritable Class FontSettingsPanel2

    Private settingsLoaded As Boolean
    Private ReadOnly tagCombos As ComboBoxControl()
    Private ReadOnly fontPickers As FontPicker()
    Private ReadOnly sizeCombos As ComboBoxControl()

    Public Sub ApplySettings(ByVal settings As TagViewSettings)
        ' The earlier flag value decides whether the checkbox handler still needs attaching. The
        ' handler is added on the first load only, so repeated loads don't stack handlers.
        Dim wasLoaded As Boolean = Me.settingsLoaded
        Me.settingsLoaded = False
        For i As Integer = 0 To 2
            GroupingTags.FillTagOptions(Me.tagCombos(i), settings.TagCodes(i), True, Nothing, Nothing, Nothing)
            Me.fontPickers(i).Font = settings.Fonts(i)
            GroupingTags.SetRatingFromPercent(Me.sizeCombos(i), settings.FontSizes(i))
        Next
        If Not wasLoaded Then
            Me.chkCustomFonts.AddCheckedChanged(New EventHandler(AddressOf Me.CustomFonts_CheckedChanged))
        End If
        ' Whether the first font is null alone sets the checkbox, and so decides whether all three
        ' fonts are used.
        Me.chkCustomFonts.Checked = (settings.Fonts(0) IsNot Nothing)
        Me.settingsLoaded = True
    End Sub

    Public Overrides Sub Execute()
        Me.CaptureSettings(SettingsHub.ContentLayoutSettings.JukeboxSettings)
    End Sub

    Public Sub CaptureSettings(ByVal settings As TagViewSettings)
        For i As Integer = 0 To 2
            settings.TagCodes(i) = DirectCast(Me.tagCombos(i).aoif, ColumnDefinition).Code
            ' When the checkbox is unchecked, all three fonts are stored as Nothing, and
            ' ApplySettings later reads that back as unchecked through Fonts(0).
            If Not Me.chkCustomFonts.Checked Then
                settings.Fonts(i) = Nothing
            Else
                ' Cloned so the stored settings don't share a Font object with the picker.
                settings.Fonts(i) = DirectCast(Me.fontPickers(i).Font.Clone(), Font)
            End If
            settings.FontSizes(i) = GroupingTags.GetPercentFromRating(Me.sizeCombos(i))
        Next
        Me.SetDirty(False)
    End Sub

    Private Sub CustomFonts_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetDirty(True)
        For i As Integer = 0 To 2
            CType(Me.fontPickers(i), AttachedButton).EnabledFlag = Me.chkCustomFonts.Checked
            If Not Me.chkCustomFonts.Checked Then
                Me.fontPickers(i).Font = Nothing
            End If
        Next
    End Sub

    Private Sub OnSettingChanged()
        Me.SetDirty(True)
    End Sub

End Class
