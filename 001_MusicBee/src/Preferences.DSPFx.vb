''' <summary>
''' Drives an equaliser and DSP-effect panel: preset selection, a preamp slider and 10 or 15 band
''' knobs are kept in step with EqualizerPreset objects, and a checkable, reorderable grid mirrors
''' the registered DspSlot plugins. Control values are integers in tenths of a decibel within
''' -150..150, and ApplyDspFxSettingsToControls and UpdateDspFxSettingsFromControls convert them to
''' and from presets. A hand edit makes the stored Manual preset current and pushes it to
''' PlaybackService.SetEqualiser, while grid changes rewrite AppSettings.AudioProcessingSettings and
''' the DSP order. Handlers are detached around programmatic updates so that one change does not
''' cascade into band interpolation or a preset reload.
''' </summary>
Friend NotInheritable Class EqualiserForm

#Region " Dsp Variables "
    ''' <summary>
    ''' Shared across instances, so at most one effect settings dialog is open at a time;
    ''' ShowPluginForm closes the previous one and the FormClosed handler clears this field.
    ''' </summary>
    Private Shared dspSettingsForm As EffectDialog
    Private ReadOnly DspFxArea As FormBase
    Private ReadOnly _tooltip As ToolTip
    Private ReadOnly colDspCheck As GridControlBase.ListColumn, colDspName As GridControlBase.ListColumn, colDspCategory As GridControlBase.ListColumn, colDspFile As GridControlBase.ListColumn
    ''' <summary>
    ''' Frequency captions under the knobs, indexed like dspDragKnobs; SetDspFxFormItems positions
    ''' them and disables the last five in 10-band mode.
    ''' </summary>
    Private ReadOnly dspDragItems As TextLabel()
    ''' <summary>
    ''' Band knobs in tenths of a decibel; the code indexes 0 to 14, so it holds at least 15, and in
    ''' 10-band mode knobs 10 to 14 are hidden but keep their values.
    ''' </summary>
    Private ReadOnly dspDragKnobs As TrackBar()
    ''' <summary>
    ''' Gates the preset, equaliser and DSP checkbox handlers; when False they leave the engine and
    ''' settings untouched.
    ''' </summary>
    Private ReadOnly eventsEnabled As Boolean
#End Region

    ''' <summary>
    ''' Rebuilds the preset list as Manual at index 0, Auto-Select by Genre at index 1, then saved
    ''' presets from index 2, and selects the entry matching the stored equaliser name
    ''' case-insensitively. The band-count handler is detached because applying a preset can flip
    ''' chk10Bands, which would otherwise trigger layout work and interpolation.
    ''' </summary>
    Private Sub RepopulateDspPresetCombo()
        RemoveHandler chk10Bands.CheckedChanged, AddressOf chk10Bands_CheckedChanged
        Dim presetNames As List(Of String) = EqualiserPresets.ListPresetNames()
        DspPreset.ClearItems()
        DspPreset.AddItem(Localiser.GetText("EQ.msg.Manual", "Manual"))
        DspPreset.AddItem(Localiser.GetText("EQ.msg.AubyGe", "Auto-Select by Genre"))
        DspPreset.SelectedIndex = If(String.Compare(AppSettings.AudioProcessingSettings.EqualiserName, "Auto-Select by Genre", StringComparison.OrdinalIgnoreCase) = 0, 1, 0)
        For i As Integer = 0 To presetNames.Count - 1
            Dim presetName As String = presetNames(i)
            DspPreset.AddItem(presetName)
            If String.Compare(presetName, AppSettings.AudioProcessingSettings.EqualiserName, StringComparison.OrdinalIgnoreCase) = 0 Then
                ' Offset by the two fixed entries: the preset at i = 2 lands at combo index 4.
                DspPreset.SelectedIndex = i + 2
                ApplyDspFxSettingsToControls(EqualiserPresets.Get(presetName))
            End If
        Next
        ' Either the stored name is Manual or no saved preset matched and it was not Auto-Select
        ' by Genre, so the controls show the Manual preset.
        If DspPreset.SelectedIndex = 0 Then
            ApplyDspFxSettingsToControls(EqualiserPresets.Get("Manual"))
        End If
        AddHandler chk10Bands.CheckedChanged, AddressOf chk10Bands_CheckedChanged
    End Sub

    ''' <summary>
    ''' Refills the grid from PluginRegistry, one row per DspSlot in registry order: an empty text
    ''' for the checkbox column, then name, category and file name, with the slot as row value and
    ''' its Enabled flag as checked state.
    ''' </summary>
    Private Sub CreateDspFxList()
        gbDspFxList.ClearItems()
        Dim i As Integer
        Dim fx As DspSlot
        Dim plugins As List(Of DspSlot) = PluginRegistry.GetPlugins()
        Dim fxName As String
        Dim items(plugins.Count - 1) As LabelSet
        For i = 0 To plugins.Count - 1
            fx = plugins(i)
            fxName = fx.File.GetFileName()
            ' Slots without a file name are shown as built-in.
            If fxName.Length = 0 Then fxName = Localiser.GetText("Main.msg.Native", "Native")
            items(i) = New LabelSet(New String() {"", fx.Name, fx.Category, fxName}, fx, fx.Enabled)
        Next
        gbDspFxList.SetItems(items)
        gbDspFxList.RefreshItems()
    End Sub

    ''' <summary>
    ''' Maps the combo selection to the name used with EqualiserPresets.Get; -1 (nothing selected)
    ''' is treated like Manual, and saved presets use the displayed text.
    ''' </summary>
    Private Function GetDspPresetTypeName() As String
        Select Case DspPreset.SelectedIndex
            Case Is <= 0 : Return "Manual"
            Case 1 : Return "Auto-Select by Genre"
            Case Else : Return DspPreset.Text
        End Select
    End Function

    ''' <summary>
    ''' Loads a preset into the controls: selects its combo entry, then writes the preamp and each
    ''' gain as tenths of a decibel. A gain of 3.5 dB becomes knob value 35; anything outside
    ''' -150..150 is reset to 0 instead of being clipped, so 20 dB shows as 0. Values already equal
    ''' are not written again.
    ''' </summary>
    Private Sub ApplyDspFxSettingsToControls(ByVal settings As EqualizerPreset)
        If settings.Name = "Manual" Then
            If DspPreset.SelectedIndex <> 0 Then DspPreset.SelectedIndex = 0
        ElseIf settings.Name = "Auto-Select by Genre" Then
            If DspPreset.SelectedIndex <> 1 Then DspPreset.SelectedIndex = 1
        ElseIf settings.Name <> DspPreset.Text Then
            DspPreset.Text = settings.Name
        End If

        Dim value As Integer = CInt(WavHeader.ToDecibels(settings.Preamp) * 10)
        If value < -150 OrElse value > 150 Then
            value = 0
        End If
        If value <> txtPreamp.Value Then txtPreamp.Value = value
        Dim knob As TrackBar
        ' Only as many knobs as the preset has gains are touched; a 10-gain preset leaves knobs 10
        ' to 14 as they were.
        For i As Integer = 0 To settings.Gains.Length - 1
            knob = dspDragKnobs(i)
            value = CInt(settings.Gains(i) * 10)
            If value < -150 OrElse value > 150 Then
                value = 0
            End If
            If value <> knob.Value Then knob.Value = value
        Next

        ' Band count follows the preset length: exactly 15 gains means 15-band mode, any other
        ' length means 10-band mode.
        chk15Bands.Checked = settings.Gains.Length = 15
        chk10Bands.Checked = Not chk15Bands.Checked
    End Sub

    ''' <summary>
    ''' Copies the controls back into a preset object: the preamp goes through
    ''' WavHeader.FromDecibels, and the gain array is resized to the current band count before each
    ''' knob value is divided by 10, so knob 35 becomes 3.5 dB.
    ''' </summary>
    Private Sub UpdateDspFxSettingsFromControls(ByVal settings As EqualizerPreset)
        settings.Preamp = CSng(WavHeader.FromDecibels(txtPreamp.Value / 10))
        If chk10Bands.Checked Then
            ' Array.Resize keeps the leading elements, so switching to 10 bands drops gains 10 to
            ' 14, and switching to 15 adds slots that the loop below fills from the knobs.
            If settings.Gains.Length > 10 Then Array.Resize(settings.Gains, 10)
        Else
            If settings.Gains.Length < 15 Then Array.Resize(settings.Gains, 15)
        End If
        For i As Integer = 0 To settings.Gains.Length - 1
            settings.Gains(i) = dspDragKnobs(i).Value / 10.0F
        Next
    End Sub

    ''' <summary>
    ''' Refreshes a knob's tooltip just before it shows; the format gives a sign and one decimal, so
    ''' 35 reads +3.5 dB, -12 reads -1.2 dB and 0 reads 0 dB.
    ''' </summary>
    Private Sub txt_Popup(sender As Object, e As PopupEventArgs)
        Dim knob As TrackBar = DirectCast(e.AssociatedControl, TrackBar)
        Dim tipText As String = (knob.Value / 10).ToString("+0.0;-0.0;0") & " dB"
        If _tooltip.GetToolTip(knob) <> tipText Then _tooltip.SetToolTip(knob, tipText)
    End Sub

    ''' <summary>
    ''' Paints the pre-amp caption rotated 270 degrees so it reads upward beside the preamp slider.
    ''' The y offset adds half the measured caption width, so the upward-running text is centred on
    ''' a point 6 pixels below the label's top edge.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim caption As String = Localiser.GetText("EQ.msg.pre-amp", "pre-amp")
        e.Graphics.TranslateTransform(chkEqualiser.LeftEdge - DisplayScale.LineHeight \ 2 + 3, CSng(lblDspPreAmp.TopEdge + CInt(e.Graphics.MeasureString(caption, Fonts.BaseFont, 0).Width * 0.5) + 6))
        e.Graphics.RotateTransform(270)
        Using textBrush As New SolidBrush(Theme.Current.TextColor)
            e.Graphics.DrawString(caption, Fonts.BaseFont, textBrush, New Point(0, 0))
        End Using
    End Sub

    ''' <summary>
    ''' Turns the equaliser on or off in the engine, sending the settings of the currently selected
    ''' preset together with the new checked state.
    ''' </summary>
    Private Sub chkEqualiser_CheckedChanged(sender As Object, e As EventArgs)
        If eventsEnabled Then
            PlaybackService.SetEqualiser(EqualiserPresets.Get(GetDspPresetTypeName()), chkEqualiser.Checked)
            chkEqualiser.FocusControl()
        End If
    End Sub

    ''' <summary>
    ''' Loads the newly chosen preset into the controls and engine, then locks the preamp, knobs and
    ''' save button while Auto-Select by Genre (index 1) is selected.
    ''' </summary>
    Private Sub DspPreset_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim editable As Boolean
        Dim selectedIndex As Integer, settings As EqualizerPreset
        If eventsEnabled Then
            selectedIndex = DspPreset.SelectedIndex
            settings = EqualiserPresets.Get(GetDspPresetTypeName())
            ' The band handler is detached so the loaded gains are not interpolated; only the
            ' layout follows a change in band count.
            Dim wasTenBands As Boolean = chk10Bands.Checked
            RemoveHandler chk10Bands.CheckedChanged, AddressOf chk10Bands_CheckedChanged
            ApplyDspFxSettingsToControls(settings)
            AddHandler chk10Bands.CheckedChanged, AddressOf chk10Bands_CheckedChanged
            ' Layout is redone only when the preset changed the band count, because the detached
            ' handler did not do it.
            If chk10Bands.Checked <> wasTenBands Then SetDspFxFormItems(False)
            ' ApplyDspFxSettingsToControls may have rewritten the combo text or index, so the
            ' chosen selection is restored before the preset is sent to the engine.
            DspPreset.SelectedIndex = selectedIndex
            PlaybackService.SetEqualiser(settings, chkEqualiser.Checked)
        End If

        ' Runs even when events are disabled, so the enabled state of the editors always follows
        ' the selection.
        editable = Not (DspPreset.SelectedIndex = 1)
        btnDspPresetSave.EnabledFlag = editable
        txtPreamp.Enabled = editable
        For i As Integer = 0 To 14
            dspDragKnobs(i).Enabled = editable
        Next
    End Sub

    ''' <summary>
    ''' Resizes the page for the band count and relabels the knobs. bandShift is five knob spacings,
    ''' the width of the extra bands: with knobs 20 pixels apart the page, toolstrip, grid and
    ''' buttons move by 100 and each of the three text columns by 33. In 10-band mode the shrink is
    ''' skipped when twelve is True, leaving only the labels; in 15-band mode the widening always
    ''' happens, so shrinking and widening calls must alternate with the mode to keep the layout
    ''' stable.
    ''' </summary>
    Private Sub SetDspFxFormItems(twelve As Boolean)
        Dim bandShift As Integer = (dspDragKnobs(1).Left - dspDragKnobs(0).Left) * 5
        Dim i As Integer
        Dim labels() As String
        If chk10Bands.Checked Then
            If Not twelve Then
                btnDspPresetReset.LeftEdge -= bandShift
                DspFxToolStrip.Left -= bandShift
                EqualiserArea.ItemWidth -= bandShift
                btnDspFxAdd.LeftEdge -= bandShift
                colDspName.Width -= bandShift \ 3
                colDspCategory.Width -= bandShift \ 3
                colDspFile.Width -= bandShift \ 3
                gbDspFxList.ItemWidth -= bandShift
                Me.Width -= bandShift
                DspFxArea.Width -= bandShift
            End If
            labels = New String() {"32", "64", "125", "250", "500", "1K", "2K", "4K", "8K", "16KHz"}
        Else
            btnDspPresetReset.LeftEdge += bandShift
            DspFxToolStrip.Left += bandShift
            EqualiserArea.ItemWidth += bandShift
            btnDspFxAdd.LeftEdge += bandShift
            colDspName.Width += bandShift \ 3
            colDspCategory.Width += bandShift \ 3
            colDspFile.Width += bandShift \ 3
            gbDspFxList.ItemWidth += bandShift
            Me.Width += bandShift
            DspFxArea.Width += bandShift
            labels = New String() {"32", "50", "80", "125", "200", "300", "500", "750", "1.2K", "1.9K", "3K", "4.6K", "7K", "11K", "18KHz"}
        End If
        For i = 0 To labels.Length - 1
            dspDragItems(i).Text = labels(i)
            ' Each caption is centred under its knob from its cached text width; captions past
            ' index 12 are also moved left by a third of the scaled index.
            dspDragItems(i).LeftEdge = dspDragKnobs(i).Left + (dspDragKnobs(i).Width - TextRenderHelper.MeasureWidthCached(labels(i), Fonts.BaseFont)) \ 2 - If(i <= 12, 0, DisplayScale.ScaleHorizontal(i) \ 3)
        Next
        ' Knobs 10 to 14 exist in both modes; they are only hidden and their captions disabled in
        ' 10-band mode.
        For i = 10 To 14
            dspDragKnobs(i).Visible = chk15Bands.Checked
            dspDragItems(i).SetEnabled(chk15Bands.Checked)
            If chk15Bands.Checked Then dspDragKnobs(i).BringToFront()
        Next
        DspFxArea.Invalidate(True)
    End Sub

    ''' <summary>
    ''' Switching band count first resizes the layout, then resamples the gains onto the new
    ''' frequencies by linear interpolation between the two nearest source bands, and finally stores
    ''' the result as the Manual preset. Knob 0 is left as it is in both directions.
    ''' </summary>
    Private Sub chk10Bands_CheckedChanged(sender As Object, e As EventArgs)
        Dim settings As EqualizerPreset, typeName As String
        SetDspFxFormItems(False)

        typeName = GetDspPresetTypeName()
        settings = EqualiserPresets.Get(typeName)

        Dim firstBand As Integer = dspDragKnobs(1).Left, zeroBand As Integer = dspDragKnobs(0).Left

        Dim bandFreq As Single, nBandFreq As Single
        If chk10Bands.Checked Then
            ' 15 to 10: all 15 knob values are read before any is overwritten, since target and
            ' source share knobs 1 to 9.
            Dim yBandValues(14) As Integer
            For i As Integer = 0 To 14
                yBandValues(i) = dspDragKnobs(i).Value
            Next
            For i As Integer = 1 To 9
                ' Reset first so a target with no higher source band ends at 0.
                dspDragKnobs(i).Value = 0
                bandFreq = EqualiserPresets._bands10Hz(i)
                ' The search starts at i and takes the first 15-band frequency above the target;
                ' the two weights sum to 1. For a target of 64 between source bands at 50 and 80
                ' the weights are 1 - 14/30 and 1 - 16/30, about 0.53 and 0.47, so source values
                ' 30 and 60 give 44.
                For j As Integer = i To 14
                    If EqualiserPresets._bands15Hz(j) > bandFreq Then
                        nBandFreq = EqualiserPresets._bands15Hz(j) - EqualiserPresets._bands15Hz(j - 1)
                        dspDragKnobs(i).Value = CInt(yBandValues(j - 1) * (1.0! - ((bandFreq - EqualiserPresets._bands15Hz(j - 1)) / nBandFreq)) + yBandValues(j) * (1.0! - ((EqualiserPresets._bands15Hz(j) - bandFreq) / nBandFreq)))
                        Exit For
                    End If
                Next
            Next
        Else
            ' 10 to 15: only the first ten knobs hold source values; knobs 1 to 14 are recomputed
            ' from them.
            Dim yBandValues(9) As Integer
            For i As Integer = 0 To 9
                yBandValues(i) = dspDragKnobs(i).Value
            Next
            For i As Integer = 1 To 14
                dspDragKnobs(i).Value = 0
                bandFreq = EqualiserPresets._bands15Hz(i)
                ' A 15-band frequency at or above the last 10-band frequency finds no pair and
                ' keeps the 0 set above.
                For j As Integer = 1 To 9
                    If EqualiserPresets._bands10Hz(j) > bandFreq Then
                        nBandFreq = EqualiserPresets._bands10Hz(j) - EqualiserPresets._bands10Hz(j - 1)
                        dspDragKnobs(i).Value = CInt(yBandValues(j - 1) * (1.0! - ((bandFreq - EqualiserPresets._bands10Hz(j - 1)) / nBandFreq)) + yBandValues(j) * (1.0! - ((EqualiserPresets._bands10Hz(j) - bandFreq) / nBandFreq)))
                        Exit For
                    End If
                Next
            Next
        End If
        ' The resampled knobs become the Manual preset and are pushed to the engine.
        ManualDspFxSelected()
        gbDspFxList.Invalidate(True)
    End Sub

    ''' <summary>
    ''' Saves the current preset's settings to a chosen .sde file, makes its base name the stored
    ''' equaliser name and rebuilds the combo so the new entry is selected. The selection handler is
    ''' detached during the rebuild so the preset is not reloaded and resent. Only an access-denied
    ''' error is caught and reported.
    ''' </summary>
    Private Sub SaveDspPreset(sender As Object, e As EventArgs)
        Using f As New SaveFileDialog
            f.InitialDirectory = CStr(EqualiserPresets._presetFolder)
            f.DefaultExt = "sde"
            f.Filter = "Equaliser Preset (*.sde)|*.sde"
            If f.ShowDialog(Me) = DialogResult.OK Then
                Dim settings As EqualizerPreset = EqualiserPresets.Get(GetDspPresetTypeName())
                Dim file As New FilePath2(f.FileName)
                Try
                    EqualiserPresets.SavePreset(settings, file)
                    AppSettings.AudioProcessingSettings.EqualiserName = file.GetNameWithoutExtension()
                    RemoveHandler DspPreset.SelectedIndexChanged, AddressOf DspPreset_SelectedIndexChanged
                    RepopulateDspPresetCombo()
                    AddHandler DspPreset.SelectedIndexChanged, AddressOf DspPreset_SelectedIndexChanged
                Catch e1 As UnauthorizedAccessException
                    MessageDialog.ShowError(Localiser.GetText("Main.msg.Utsf", "Unable to save file:") & Environment.NewLine & file & Environment.NewLine & "Try running MusicBee as an administrator")
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Resets to a flat curve with the current band count: the flat preset is shown in the
    ''' controls, then read back into the stored Manual preset, which becomes the selected name and
    ''' is sent to the engine. A non-zero balance is also centred.
    ''' </summary>
    Private Sub btnDspPresetReset_Click(sender As Object, e As EventArgs)
        Dim settings As EqualizerPreset = If(chk10Bands.Checked, EqualiserPresets._flatPreset, EqualiserPresets._flatPreset15).Clone()
        settings.Name = "Manual"
        ApplyDspFxSettingsToControls(settings)
        settings = EqualiserPresets.Get("Manual")
        UpdateDspFxSettingsFromControls(settings)
        AppSettings.AudioProcessingSettings.EqualiserName = settings.Name
        PlaybackService.SetEqualiser(settings, chkEqualiser.Checked)
        If txtBalance.Value <> 0 Then
            txtBalance.Value = 0
            PlaybackService.SetBalance(0)
        End If
    End Sub

    ''' <summary>
    ''' Right-click on a knob jumps it to the clicked height: the top edge gives 150, the middle 0
    ''' and the bottom -150, that is +15, 0 and -15 dB; a point a quarter of the way down gives 150
    ''' - 75 = 75. The new curve is stored as Manual and pushed directly.
    ''' </summary>
    Private Sub hsliderPreAmp_TrackBar_MouseClick(sender As Object, e As MouseEventArgs)
        If (e.Button And MouseButtons.Right) = MouseButtons.Right Then
            Dim knob As TrackBar = DirectCast(sender, TrackBar)
            Dim clickPoint As Point = knob.PointToClient(MousePosition)
            If clickPoint.Y >= 0 AndAlso clickPoint.Y <= knob.Height Then
                knob.Value = 150 - CInt(clickPoint.Y / knob.Height * 300)
                Dim settings As EqualizerPreset = EqualiserPresets.Get("Manual")
                UpdateDspFxSettingsFromControls(settings)
                PlaybackService.SetEqualiser(settings, chkEqualiser.Checked)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared value-change path for knobs and the preamp: values within ±0.1 dB snap to 0, the
    ''' tooltip is refreshed, and the curve becomes Manual.
    ''' </summary>
    Private Sub hsliderPreAmp_ValueChanged(sender As Object, e As EventArgs)
        Dim knob As TrackBar = DirectCast(sender, TrackBar)
        If knob.Value >= -1 AndAlso knob.Value <= 1 Then knob.Value = 0

        Dim tipText As String = (knob.Value / 10).ToString("+0.0;-0.0;0") & " dB"
        If _tooltip.GetToolTip(knob) <> tipText Then _tooltip.SetToolTip(knob, tipText)

        ManualDspFxSelected()
    End Sub

    ''' <summary>
    ''' Marks the controls as a hand-made curve: index 0 is selected without running the preset
    ''' loader, then the stored Manual preset is overwritten from the controls and sent to the
    ''' engine.
    ''' </summary>
    Private Sub ManualDspFxSelected()
        RemoveHandler DspPreset.SelectedIndexChanged, AddressOf DspPreset_SelectedIndexChanged
        DspPreset.SelectedIndex = 0
        AddHandler DspPreset.SelectedIndexChanged, AddressOf DspPreset_SelectedIndexChanged
        Dim settings As EqualizerPreset = EqualiserPresets.Get("Manual")
        UpdateDspFxSettingsFromControls(settings)
        PlaybackService.SetEqualiser(settings, chkEqualiser.Checked)
    End Sub

    ''' <summary>
    ''' On release the preamp snaps to 0 when within ±0.7 dB (values -7 to 7) before taking the
    ''' common value-change path.
    ''' </summary>
    Private Sub txtPreamp_MouseUp(sender As Object, e As EventArgs)
        If txtPreamp.Value >= -7 AndAlso txtPreamp.Value <= 7 AndAlso txtPreamp.Value <> 0 Then
            txtPreamp.Value = 0
        End If
        hsliderPreAmp_ValueChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Balance snaps to centre within ±10 and is sent as a fraction of 100, so -50 becomes -0.5.
    ''' </summary>
    Private Sub hsliderBalance_MouseUp(sender As Object, e As EventArgs)
        If txtBalance.Value >= -10 AndAlso txtBalance.Value <= 10 AndAlso txtBalance.Value <> 0 Then
            txtBalance.Value = 0
        End If

        Dim balancePosition As Single = txtBalance.Value / 100.0F
        PlaybackService.SetBalance(balancePosition)
    End Sub

    ''' <summary>
    ''' Rebuilds the enabled-DSP id list from the checked rows in display order, stores every row's
    ''' state, and then has the engine apply the chain.
    ''' </summary>
    Private Sub SaveDspFxList()
        AppSettings.AudioProcessingSettings.EnabledDsps.Clear()
        For i As Integer = 0 To gbDspFxList.ItemCount - 1
            If gbDspFxList.IsItemChecked(i) Then AppSettings.AudioProcessingSettings.EnabledDsps.Add(DirectCast(gbDspFxList.GetItem(i).GetValue(), DspSlot).Id)
        Next
        SaveDspFxSettings()
        PlaybackService.ApplyDspChain()
    End Sub

    ''' <summary>
    ''' Rewrites the stored DSP states as id and Enabled pairs in current grid order; rows without a
    ''' value are skipped.
    ''' </summary>
    Private Sub SaveDspFxSettings()
        AppSettings.AudioProcessingSettings.DspStates.Clear()
        Dim row As GridControlBase.GridRow, dspFx As DspSlot
        For i As Integer = 0 To gbDspFxList.ItemCount - 1
            row = gbDspFxList.GetItem(i)
            If row.GetValue() IsNot Nothing Then
                dspFx = DirectCast(row.GetValue(), DspSlot)
                AppSettings.AudioProcessingSettings.DspStates.Add(New FlaggedName(dspFx.Id, dspFx.Enabled))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles a checkbox toggle: the row is selected, the slot's Enabled flag changes only if it
    ''' differs from the check state, and the engine is updated. Settings are saved after every
    ''' toggle, even when nothing changed.
    ''' </summary>
    Private Sub lstDspFxList_ItemChecked(sender As Object, e As IndexEventArgs)
        If eventsEnabled Then
            gbDspFxList.SelectedIndex = e.Index
            Dim row As GridControlBase.GridRow = gbDspFxList.GetItem(e.Index)
            Dim dspFx As DspSlot = DirectCast(row.GetValue(), DspSlot)
            If row.IsChecked() Then
                If Not dspFx.Enabled Then
                    dspFx.Enabled = True
                    PlaybackService.UpdateDsp(dspFx, False)
                    Select Case dspFx.Kind
                        ' These kinds are opened as soon as they are enabled; CreateDspFx finds
                        ' them already enabled and goes straight to its per-kind handling.
                        Case DspKind.StereoEnhancer, DspKind.MonoStereo, DspKind.TempoControl
                            CreateDspFx()
                    End Select
                End If
            ElseIf dspFx.Enabled Then
                dspFx.Enabled = False
                ' Disabling tempo control clears the status text and resets the tempo before the
                ' engine drops the effect.
                If dspFx.Kind = DspKind.TempoControl Then
                    StatusReporter.SetStatus("")
                    PlaybackService.ResetTempo(Me)
                End If
                PlaybackService.UpdateDsp(dspFx, False)
            End If
            SaveDspFxList()
        End If
    End Sub

    ''' <summary>
    ''' Releasing the mouse on the grid opens the selected effect, enabling it first if needed.
    ''' </summary>
    Private Sub dspFxList_MouseUp(sender As Object, e As MouseEventArgs)
        CreateDspFx()
    End Sub

    Private Sub dspFxList_SelectedIndexChanged(sender As Object, e As EventArgs)
        TweakDspFxSelectionButtonsState()
    End Sub

    ''' <summary>
    ''' The drag payload is just the source row index as text; DragOver and DragDrop parse it back.
    ''' </summary>
    Private Sub dspFxlist_itemDrag(sender As Object, e As DragOperationArgs)
        If gbDspFxList.SelectedIndex <> -1 Then
            e.Data = New DataObject(DataFormats.Text, gbDspFxList.SelectedIndex.ToString())
        End If
    End Sub

    Private Sub dspFxlist_QueryContinueDrag(sender As Object, e As ExtendedDragEventArgs2)
        e.DropItem = DropResult.Drop
    End Sub

    ''' <summary>
    ''' Accepts the drag as a move only when the payload parses as a row index and the grid reports
    ''' a valid drop position; the base handler runs only for accepted drags.
    ''' </summary>
    Private Sub dspFxList_DragOver(sender As Object, e As DragEventArgs)
        Dim dragItem As Integer
        If e.Data.GetDataPresent(DataFormats.Text) AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString(), dragItem) Then
            Dim dropInfo As GridRowInfo = gbDspFxList.GetDropInfo(e)
            If dropInfo.Location = GridRowInfo.DropPosition.Invalid Then
                e.Effect = DragDropEffects.None
            Else
                e.Effect = DragDropEffects.Move
                If dropInfo.Location = GridRowInfo.DropPosition.OnItem Then
                    If dropInfo.Index = -1 Then
                        dropInfo.Index = gbDspFxList.ItemCount - 1
                    ElseIf dropInfo.Offset.Y < 1 + DisplayScale.LineHeight \ 2 Then
                        dropInfo.Index -= 1
                    End If
                End If
            End If
        End If

        If e.Effect <> DragDropEffects.None Then
            MyBase.OnDragOver(e)
        End If
    End Sub

    ''' <summary>
    ''' Moves the dragged row to the drop index by swapping neighbours one step at a time: from row
    ''' 1 to row 3 swaps (1,2) then (2,3), and from row 4 to row 1 swaps (4,3), (3,2), (2,1). Every
    ''' slot's Order is then renumbered from 0 to match the grid, and all slots go to the engine
    ''' together before the states are saved.
    ''' </summary>
    Private Sub lstDspFxList_DragDrop(sender As Object, e As DragEventArgs)
        Dim insertionIndex As Integer, i As Integer, dragItem As Integer
        If e.Data.GetDataPresent(DataFormats.Text) AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString(), dragItem) Then
            Dim dropInfo As GridRowInfo = gbDspFxList.GetDropInfo(e)
            insertionIndex = dropInfo.Index
            ' An item drop with index -1 means the last row.
            If dropInfo.Location = GridRowInfo.DropPosition.OnItem AndAlso insertionIndex = -1 Then
                insertionIndex = gbDspFxList.ItemCount - 1
            End If
            Dim list As List(Of DspSlot)
            Dim dspFx As DspSlot
            If dragItem < insertionIndex Then
                For i = dragItem To insertionIndex - 1
                    SwapDspFxListViewItems(i, i + 1)
                Next
            ElseIf insertionIndex <> -1 Then
                For i = dragItem To insertionIndex + 1 Step -1
                    SwapDspFxListViewItems(i, i - 1)
                Next
            End If
            list = New List(Of DspSlot)
            For i = 0 To gbDspFxList.ItemCount - 1
                dspFx = DirectCast(gbDspFxList.GetItem(i).GetValue(), DspSlot)
                dspFx.Order = i
                list.Add(dspFx)
            Next
            PlaybackService.UpdateDsp(list.ToArray())
            SaveDspFxSettings()
            gbDspFxList.SelectedIndex = insertionIndex
            gbDspFxList.RefreshItems()
        End If
        gbDspFxList.FocusControl()
    End Sub

    ''' <summary>
    ''' Swaps two rows' contents in place: check state, the text of columns 1 to 3 and the DspSlot
    ''' value. Column 0 holds only the checkbox and has no text.
    ''' </summary>
    Private Sub SwapDspFxListViewItems(index1 As Integer, index2 As Integer)
        Dim column As Integer
        Dim isChecked As Boolean
        Dim storedValue As DspSlot
        Dim tempText As String
        Dim item1 As GridControlBase.GridRow = gbDspFxList.GetItem(index1)
        Dim item2 As GridControlBase.GridRow = gbDspFxList.GetItem(index2)
        isChecked = item1.IsChecked()
        gbDspFxList.SetItemChecked(index1, item2.IsChecked())
        gbDspFxList.SetItemChecked(index2, isChecked)
        For column = 1 To 3
            tempText = item1.GetCell(column).GetText()
            item1.GetCell(column).SetText(item2.GetCell(column).GetText())
            item2.GetCell(column).SetText(tempText)
        Next
        storedValue = DirectCast(item1.GetValue(), DspSlot)
        item1.SetValue(item2.GetValue())
        item2.SetValue(storedValue)
    End Sub

    ''' <summary>
    ''' Moves the selected row up one: only the two affected slots get their Order adjusted and sent
    ''' to the engine, then the row's LabelSet is reinserted one place higher and settings are
    ''' saved.
    ''' </summary>
    Private Sub btnDspFxUp_Click(sender As Object, e As EventArgs)
        Dim listIndex As Integer = gbDspFxList.SelectedIndex
        If listIndex > 0 Then
            Dim item As LabelSet = gbDspFxList.GetSelectedRow().GetLabelSet()
            Dim dspFxTag1 As DspSlot = DirectCast(item.Tag, DspSlot), dspFxTag2 As DspSlot = DirectCast(gbDspFxList.GetItem(listIndex - 1).GetValue(), DspSlot)
            dspFxTag1.Order -= 1
            dspFxTag2.Order += 1
            PlaybackService.UpdateDsp(New DspSlot() {dspFxTag1, dspFxTag2})
            gbDspFxList.RemoveItemAt(listIndex)
            gbDspFxList.InsertItem(listIndex - 1, item)
            gbDspFxList.SelectedIndex = listIndex - 1
            gbDspFxList.EnsureVisible(listIndex - 1)
            SaveDspFxSettings()
        End If
        gbDspFxList.FocusControl()
    End Sub

    ''' <summary>
    ''' Mirror of the up button; the engine update is skipped if either slot is missing, but the row
    ''' still moves.
    ''' </summary>
    Private Sub btnDspFxDown_Click(sender As Object, e As EventArgs)
        Dim listIndex As Integer = gbDspFxList.SelectedIndex
        If listIndex <> -1 AndAlso listIndex < gbDspFxList.ItemCount - 1 Then
            Dim dspFxTag1 As DspSlot, dspFxTag2 As DspSlot
            Dim item As LabelSet = gbDspFxList.GetSelectedRow().GetLabelSet()
            dspFxTag1 = DirectCast(item.Tag, DspSlot)
            dspFxTag2 = DirectCast(gbDspFxList.GetItem(listIndex + 1).GetValue(), DspSlot)
            If dspFxTag1 IsNot Nothing AndAlso dspFxTag2 IsNot Nothing Then
                dspFxTag1.Order += 1
                dspFxTag2.Order -= 1
                PlaybackService.UpdateDsp(New DspSlot() {dspFxTag1, dspFxTag2})
            End If
            gbDspFxList.RemoveItemAt(listIndex)
            gbDspFxList.InsertItem(listIndex + 1, item)
            gbDspFxList.SelectedIndex = listIndex + 1
            gbDspFxList.EnsureVisible(listIndex + 1)
            SaveDspFxSettings()
        End If
        gbDspFxList.FocusControl()
    End Sub

    ''' <summary>
    ''' Up needs a row above the selection, Down a row below it.
    ''' </summary>
    Private Sub TweakDspFxSelectionButtonsState()
        btnDspFxUp.Enabled = gbDspFxList.SelectedIndex > 0
        btnDspFxDown.Enabled = gbDspFxList.SelectedIndex < gbDspFxList.ItemCount - 1
    End Sub

    ''' <summary>
    ''' Only a successful import rebuilds the grid and reapplies the chain.
    ''' </summary>
    Private Sub btnDspFxAdd_Click(sender As Object, e As EventArgs)
        If AddDspFx(DspFxArea) Then
            CreateDspFxList()
            TweakDspFxSelectionButtonsState()
            PlaybackService.ApplyDspChain()
        End If
    End Sub

    ''' <summary>
    ''' Imports one Winamp DSP DLL: the user picks a dsp_*.dll, the registry scans that DLL's
    ''' folder, and the entry for the chosen file is copied into the Plugins folder under the
    ''' application folder (portable) or user data folder, registered and stored as enabled. Returns
    ''' True only when a copy succeeded.
    ''' </summary>
    Private Function AddDspFx(ByVal contextControl As Control) As Boolean
        Dim ofd As OpenFileDialog
        Dim pl As DspSlot
        Dim winampDir As FolderPath = FolderPath.Combine(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Winamp")
        ofd = New OpenFileDialog
        Dim winampPluginsDir As FolderPath
        Dim somePluginImported As Boolean
        Dim targetPath As FilePath2, winampPluginDll As FilePath2
        Try
            ofd.Title = Localiser.GetText("EQ.msg.LWDP", "Locate Winamp DSP Plugin...")
            ofd.Filter = "Winamp DSP Plugins|dsp_*.dll"
            ofd.Multiselect = False
            ' The dialog opens in Winamp's Plugins folder under Program Files (x86) when a Winamp
            ' folder exists there, otherwise in Program Files.
            If FileServices.FileServices.FileSearch.FolderExists(winampDir) Then
                ofd.InitialDirectory = CStr(FolderPath.Combine(winampDir, "Plugins"))
            Else
                ofd.InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.ProgramFiles)
            End If
            ' Cancel returns before anything is scanned; the dialog is disposed in either case.
            If ofd.ShowDialog(contextControl) = DialogResult.Cancel Then Return False
            winampPluginDll = New FilePath2(ofd.FileName)
        Finally
            ofd.Dispose()
        End Try
        If AppEnvironment.IsPortable Then
            winampPluginsDir = FolderPath.Combine(AppEnvironment.ApplicationFolder, "Plugins")
        Else
            winampPluginsDir = FolderPath.Combine(AppEnvironment.UserDataFolder, "Plugins")
        End If
        somePluginImported = False
        For Each pl In PluginRegistry.BuildPlugins(New FolderPath() {winampPluginDll.GetDirectory()})
            If pl.File = winampPluginDll Then
                targetPath = TempFiles.ResolveFile(winampPluginsDir, pl.File.GetFileName())
                ' A file already at the target path stops the import: nothing is copied and False
                ' is returned.
                If FileServices.FileServices.FileService.Exists(targetPath) Then Exit For
                Try
                    FileServices.FileServices.FileService.Copy(pl.File, targetPath, False, False)
                    somePluginImported = True
                    PluginRegistry.AddPlugin(pl)
                    AppSettings.AudioProcessingSettings.DspStates.Add(New FlaggedName(pl.Id, True))
                Catch ex As Exception
                    MessageDialog.ShowError(String.Format(Localiser.GetText("EQ.msg.UtitWp", "Unable to import the Winamp plugin:{0}"), Environment.NewLine & ex.Message))
                End Try
                ' Only the first scanned entry matching the chosen file is handled.
                Exit For
            End If
        Next
        Return somePluginImported
    End Function

    ''' <summary>
    ''' Opens the selected effect: a disabled slot is enabled, checked and saved first, then stereo
    ''' enhancer and tempo control get a settings dialog 30 and 100 pixels inside the DSP area, and
    ''' every other kind goes back to PlaybackService.UpdateDsp with True.
    ''' </summary>
    Private Sub CreateDspFx()
        Dim dspFx As DspSlot
        Dim listIndex As Integer = gbDspFxList.SelectedIndex
        If listIndex <> -1 Then
            dspFx = DirectCast(gbDspFxList.GetSelectedRow().GetValue(), DspSlot)
            If Not dspFx.Enabled Then
                dspFx.Enabled = True
                PlaybackService.UpdateDsp(dspFx, False)
                gbDspFxList.SetItemChecked(listIndex, True)
                SaveDspFxList()
            End If
            Dim locationPoint As New Point(DspFxArea.Left + 30, DspFxArea.Top + 100)
            Select Case dspFx.Kind
                Case DspKind.StereoEnhancer
                    ' One slider ranged 20 to 100, starting at the stored level times 10, so a
                    ' level of 5 starts at 50.
                    ShowPluginForm(locationPoint, Localiser.GetText("SE.msg.StEn", "Stereo Enhancer"), New Boolean() {True}, New String() {Localiser.GetText("SE.msg.enle", "enhancer level:")}, New Integer() {CInt(AppSettings.AudioProcessingSettings.StereoEnhancerLevel * 10)}, New String() {Localiser.GetText("SE.msg.low", "low")}, New Integer() {20}, New String() {Localiser.GetText("SE.msg.high", "high")}, New Integer() {100}, dspFx)
                Case DspKind.TempoControl
                    ' Tempo control gets three checkboxes, no slider arrays and no slot.
                    ShowPluginForm(locationPoint, Localiser.GetText("EQ.msg.TempoCtl", "Tempo Control"), New Boolean() {True, True, True}, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Case Else
                    PlaybackService.UpdateDsp(dspFx, True)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Closes any open effect dialog before creating the new one, so the shared field holds at most
    ''' one; the dialog is shown owned by the active form.
    ''' </summary>
    Private Sub ShowPluginForm(locationPoint As Point, title As String, useCheckbox() As Boolean, firstLabel() As String, firstValue() As Integer, secondLabel() As String, secondValue() As Integer, thirdLabel() As String, thirdValue() As Integer, dspFx As DspSlot)
        If dspSettingsForm IsNot Nothing Then dspSettingsForm.Close()
        dspSettingsForm = New EffectDialog(locationPoint, useCheckbox, firstLabel, firstValue, secondLabel, secondValue, thirdLabel, thirdValue, dspFx) With {.Text = title}
        AddHandler dspSettingsForm.FormClosed, AddressOf OnDspFormSettingsClosed
        dspSettingsForm.Show(Program.GetActiveForm())
    End Sub

    Private Sub OnDspFormSettingsClosed(sender As Object, e As FormClosedEventArgs)
        dspSettingsForm = Nothing
    End Sub

    ''' <summary>
    ''' Re-syncs the tempo control row's checkbox with its slot's Enabled flag, stopping at the
    ''' first such row.
    ''' </summary>
    Private Sub ReleaseDspResources(sender As Object)
        For i As Integer = 0 To gbDspFxList.ItemCount - 1
            Dim fx As DspSlot = DirectCast(gbDspFxList.GetItem(i).GetValue(), DspSlot)
            If fx.Kind = DspKind.TempoControl Then
                gbDspFxList.SetItemChecked(i, fx.Enabled)
                gbDspFxList.RefreshItems()
                Exit For
            End If
        Next
    End Sub

#Region " Effect Dialog "
    Partial Private NotInheritable Class EffectDialog
        Inherits FormBase

        Private ReadOnly effectPanel As EqualizerPanel
        Private ReadOnly btnClose As MessageButton

        ''' <summary>
        ''' Stores the dialog's window bounds under DSP.Bounds on every move.
        ''' </summary>
        Protected Overrides Sub OnLocationChanged(e As EventArgs)
            DialogStateStore.SetState(Of Rectangle)("DSP.Bounds", GetWindowBounds())
        End Sub

        Private Sub btnClose_Click(sender As Object, e As EventArgs)
            Close()
        End Sub

    End Class
#End Region

End Class
