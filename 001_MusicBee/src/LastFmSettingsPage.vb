''' <summary>
''' Collects the mini player layout options from the page's controls and writes them into
''' SettingsHub.MiniPlayerSettings. The override __ndef1659a33fcc29f747628c3 takes the host form
''' from Parent and gives it the OK and Cancel buttons as its accept and cancel buttons. The Apply
''' and OK buttons both go through __n65d06add8a1d88026296d23c, which calls Execute, and Execute
''' then asks the host form to redo its layout. The change handlers enable or disable the dependent
''' controls from the modern layout and custom fonts check boxes.
''' </summary>
Friend NotInheritable Class LastFmSettingsPage

    Private layoutForm As MiniPlayerLayoutForm
    Private ReadOnly fieldLabels As TextLabel()
    Private ReadOnly fieldComboBoxes As ComboBoxControl()
    Private ReadOnly fontPickers As FontPicker()
    Private ReadOnly contrastComboBoxes As ComboBoxControl()

    Public Overrides Sub __ndef1659a33fcc29f747628c3()
        layoutForm = CType(CObj(Parent), MiniPlayerLayoutForm)
        layoutForm.AcceptButton = CType(okButton, IButtonControl)
        layoutForm.CancelButton = CType(cancelButton, IButtonControl)
    End Sub

    Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        Execute()
        Return True
    End Function

    Public Overrides Sub Execute()
        SetDirty(False)
        ' The slider value is inverted and halved, so a value of 0.2 stores 0.4 and a value of 0
        ' stores 0.5.
        SettingsHub.MiniPlayerSettings.Opacity = (1.0 - opacitySlider.Value) / 2.0
        SettingsHub.MiniPlayerSettings.ModernLayout = modernLayoutCheckBox.aoju
        SettingsHub.MiniPlayerSettings.LargeArtwork = largeArtworkCheckBox.aoju
        SettingsHub.MiniPlayerSettings.ShowSpectrum = showSpectrumCheckBox.Checked
        ' Each of the four field slots has a combo box, a font picker and a contrast box at the
        ' same index, so all three arrays need at least four entries.
        For index As Integer = 0 To 3
            SettingsHub.MiniPlayerSettings.Fields(index) = CType(fieldComboBoxes(index).aoif, ColumnDefinition).Code
            ' The font is cloned so the stored setting does not share the picker's Font object.
            ' When custom fonts are off, the stored value is Nothing.
            SettingsHub.MiniPlayerSettings.Fonts(index) = If(Not customFontsCheckBox.Checked, Nothing, CType(fontPickers(index).Font.Clone(), Font))
            SettingsHub.MiniPlayerSettings.Contrasts(index) = GroupingTags.GetPercentFromRating(contrastComboBoxes(index))
        Next
        SettingsHub.MiniPlayerSettings.ShowRatings = showRatingsCheckBox.Checked
        SettingsHub.MiniPlayerSettings.ShowLastFmLove = showLoveCheckBox.Checked
        ' layoutForm is only set by __ndef1659a33fcc29f747628c3, so if Execute runs before that
        ' call, nothing is notified.
        If layoutForm IsNot Nothing Then
            layoutForm.OnLayoutChanged()
        End If
    End Sub

    Private Sub LayoutOption_Changed(sender As Object, e As EventArgs)
        UpdateControlStates()
    End Sub

    Private Sub CustomFonts_Changed(sender As Object, e As EventArgs)
        Dim enabled As Boolean = customFontsCheckBox.Checked
        For index As Integer = 0 To 3
            CType(fontPickers(index), AttachedButton).EnabledFlag = enabled
            ' The font is cleared whichever way the box is toggled, so turning custom fonts off
            ' and on again resets every picker.
            fontPickers(index).Font = Nothing
        Next
    End Sub

    Private Sub UpdateControlStates()
        Dim enabled As Boolean = modernLayoutCheckBox.aoju
        layoutDetailCheckBox.EnabledFlag = enabled
        largeArtworkCheckBox.EnabledFlag = enabled
        showSpectrumCheckBox.EnabledFlag = enabled
        customFontsCheckBox.EnabledFlag = enabled
        For index As Integer = 0 To 3
            fieldComboBoxes(index).EnabledFlag = enabled
            ' A font picker is enabled only when both modern layout and custom fonts are checked.
            CType(fontPickers(index), AttachedButton).EnabledFlag = enabled AndAlso customFontsCheckBox.Checked
            contrastComboBoxes(index).EnabledFlag = enabled
        Next
    End Sub

    Private Sub ApplyButton_Click(sender As Object, e As EventArgs)
        __n65d06add8a1d88026296d23c()
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs)
        __n65d06add8a1d88026296d23c()
        ' OK applies the settings before closing. Cancel closes without applying anything.
        RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

End Class
