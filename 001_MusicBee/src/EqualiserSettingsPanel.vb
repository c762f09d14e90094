' Builds and runs a panel that edits the equaliser and the DSP plugin chain. Fifteen vertical
' sliders plus pre-amp and balance sliders hold gains in tenths of a decibel, and a checkable list
' orders and enables plugins. LoadEqualiserSettings copies a preset into the sliders,
' SetEqualiserSettings copies the sliders back into a preset, and each change is passed to Player.
' Switching between 10 and 15 bands hides or shows the last five sliders, shifts controls and the
' parent window by five band widths, and interpolates gains between the two band sets. Several
' handlers do nothing until the constructor sets isLoadCompleted, and some are detached while
' presets load so that loading does not re-interpolate or reload a preset.
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend NotInheritable Class EqualiserSettingsPanel
    Inherits DesignerPanel


#Region "Ctor"
    ''' <summary>
    ''' parentWindow, when given, is resized and invalidated by SetBandCountLabels, which also
    ''' runs from this constructor.
    ''' </summary>
    Public Sub New(Optional ByVal parentWindow As Form = Nothing)
        ' Stored before any layout code runs, because SetBandCountLabels, called later in this
        ' constructor, resizes and repaints this window when it is not Nothing.
        Me.parentWindow = parentWindow
        Me.SuspendLayout()

#Region "Designer"

        Me.InitializeComponent()

        Me.toolTip.SetToolTip(Me.preAmp, "-99.99 dB")

        'dsp columns
        Me.dspEnabledColumn.Width = 21
        ' Equal minimum and maximum widths pin the checkbox column at 21 pixels so it cannot be
        ' resized.
        Me.dspEnabledColumn.MaximumWidth = 21
        Me.dspEnabledColumn.MinimumWidth = 21

        Me.dspNameColumn.Tag = "dspNameColumn"
        Me.dspNameColumn.Text = "name"
        Me.dspNameColumn.Width = 110

        Me.dspDescriptionColumn.Tag = "dspDescriptionColumn"
        Me.dspDescriptionColumn.Text = "description"
        Me.dspDescriptionColumn.Width = 158

        Me.dspFileColumn.Tag = "dspFileColumn"
        Me.dspFileColumn.Text = "file"
        Me.dspFileColumn.Width = 110
        ' Column 0 holds only the checkbox, which is why LoadDspPlugins gives it an empty string
        ' and SwapDspItems swaps only sub-items 1 to 3.
        Me.dspList.Columns = New ListView.ColumnHeader() {Me.dspEnabledColumn, Me.dspNameColumn, Me.dspDescriptionColumn, Me.dspFileColumn}

        'band labels and value trackbars...
        For index As Integer = 0 To 14
            ' All 15 bands are always created; 10-band mode only hides bands 10 to 14. Labels sit
            ' 31 pixels apart from x = 122, so label 2 is at x = 184.
            Dim bandLabel As New Label
            bandLabel.Location = New Point(122 + 31 * index, 204)
            bandLabel.Initialise()
            Me.bandLabel(index) = bandLabel

            Dim bandValue As New TrackBar

            ' Slider units are tenths of a decibel, so the range is -15 to +15 dB and a large
            ' change or tick step is 3 dB.
            bandValue.LargeChange = 30
            bandValue.Orientation = Orientation.Vertical
            ' At DpiScale 1 the sliders start at x = 109 + 31 * index and are 45 wide, so
            ' neighbours overlap by 14 pixels; at DpiScale 1.5 the step becomes 33 and the width
            ' 49.
            bandValue.Bounds = New Rectangle(109 + index * CInt(31 + (Display.DpiScale - 1) * 4), 60, 45 + CInt((Display.DpiScale - 1) * 8), 139)
            bandValue.Maximum = 150
            bandValue.Minimum = -150
            bandValue.TabIndex = 0
            ' Together with band_Enter, this keeps keyboard focus off the band sliders.
            bandValue.TabStop = False
            bandValue.TickFrequency = 30
            bandValue.TickStyle = TickStyle.TopLeft
            Me.toolTip.SetToolTip(bandValue, "-99.99 dB")
            ' Every band slider shares these three handlers, so each handler works on the sender
            ' rather than on a fixed band.
            AddHandler bandValue.Enter, AddressOf band_Enter
            AddHandler bandValue.MouseMove, AddressOf band_MouseMove
            AddHandler bandValue.Scroll, AddressOf band_Scroll
            Me.bandValue(index) = bandValue

        Next
        ' Reversing only around AddRange adds the sliders from band 14 down to band 0; the second
        ' reverse restores the array so bandValue(i) is band i again for the rest of the class.
        Array.Reverse(Me.bandValue)
        Me.Controls.AddRange(Me.bandValue)
        Array.Reverse(Me.bandValue)
        Me.Controls.AddRange(Me.bandLabel)

        ' Runs after the band controls are added so that they are included in the translated
        ' control set.
        Localisation.SetTranslatedValues("EQ", Me.Controls)

#End Region

#Region "Tooltips..."

        Me.ScaleToFont()

        Me.savedWidth = Me.Width
        Me.moveUpButton.Image = ImageGallery.MoveUpDownNull
        Me.moveUpButton.ToolTipText = Localisation.GetTranslation("EQ.help.Moupra", "Move up ranking")
        Me.moveDownButton.Image = ImageGallery.MoveUpDownNull
        Me.moveDownButton.ToolTipText = Localisation.GetTranslation("EQ.help.Modora", "Move down ranking")
        Me.dspPluginsHeader.Font = Fonts.Bold

        Me.saveButton.Font = Fonts.Small
        Me.resetButton.Font = Fonts.Small
        ' The plugin import button is unavailable while the application is locked.
        Me.importWinampButton.Enabled = Not Settings.EnvironmentSettings.ApplicationLocked
        Me.importWinampButton.Font = Fonts.Small
        Me.bandCount15.Left = Me.bandCount10.Right + 10

        ' A change of band count is picked up through bandCount10 alone; LoadEqualisers and
        ' equaliserName_SelectedIndexChanged detach this handler while they load presets.
        AddHandler Me.bandCount10.CheckedChanged, AddressOf Me.bandCount_CheckedChanged

        'equaliser initialisation code
        Me.dspList.AllowDrop = True
        Me.dspList.FitHeight(5)
        Me.dspList.Height += 3
        ' Places the middle marker at the horizontal centre of the balance slider.
        Me.middleLine.Location = New Point(Me.balance.Left + Me.balance.Width \ 2, Me.balance.Top + 3)
        AddHandler toolTip.Popup, AddressOf toolTip_Popup
        AddHandler equaliserActivator.CheckedChanged, AddressOf equaliserActivator_CheckedChanged
        AddHandler equaliserName.SelectedIndexChanged, AddressOf equaliserName_SelectedIndexChanged
        AddHandler saveButton.Click, AddressOf saveButton_Click
        AddHandler resetButton.Click, AddressOf resetButton_Click
        AddHandler preAmp.Enter, AddressOf band_Enter
        AddHandler preAmp.Scroll, AddressOf preAmp_Scroll
        AddHandler balance.Enter, AddressOf band_Enter
        AddHandler balance.Scroll, AddressOf balance_Scroll

        'dsp chain initialisation code
        AddHandler dspList.ItemCheckedChanged, AddressOf Me.dspList_ItemChecked
        AddHandler dspList.MouseDoubleClick, AddressOf Me.dspList_MouseDoubleClick
        AddHandler dspList.SelectedIndexChanged, AddressOf Me.dspList_SelectedIndexChanged
        AddHandler importWinampButton.Click, AddressOf importWinampButton_Click
        AddHandler moveUpButton.Paint, AddressOf moveUpButton_Paint
        AddHandler moveUpButton.Click, AddressOf moveUpButton_Click
        AddHandler moveDownButton.Paint, AddressOf moveDownButton_Paint
        AddHandler moveDownButton.Click, AddressOf moveDownButton_Click
        AddHandler dspList.DragStarting, AddressOf Me.dspList_DragStarting
        AddHandler dspList.QueryDragOver, AddressOf Me.dspList_QueryDragOver
        AddHandler dspList.DragOver, AddressOf Me.dspList_DragOver
        AddHandler dspList.DragDrop, AddressOf Me.dspList_DragDrop

        ' isLoadCompleted is still False here, so any CheckedChanged this raises returns before
        ' reaching Player.
        Me.equaliserActivator.Checked = Settings.PlayerSettings.Dsp.EqualiserEnabled
        ' Stored balance runs from -1 to 1 and the slider from -100 to 100, so 0.25 becomes 25; a
        ' stored value outside that range leaves the slider at its designer value.
        If (Settings.PlayerSettings.Dsp.StereoBalance >= -1 AndAlso Settings.PlayerSettings.Dsp.StereoBalance <= 1) Then Me.balance.Value = CInt(Settings.PlayerSettings.Dsp.StereoBalance * 100)

#End Region
        ' Order matters: LoadEqualisers sets the band-count buttons, then SetBandCountLabels(True)
        ' lays the panel out for them, and the plugin list is filled before the load flag opens
        ' the handlers.
        Me.LoadEqualisers()
        Me.SetBandCountLabels(True)
        Me.LoadDspPlugins()
        Me.ResumeLayout()
        ' From here on, the activator and DSP-check handlers, and the first block of the preset
        ' handler, act on user changes.
        Me.isLoadCompleted = True
    End Sub

    Private Sub LoadEqualisers()
        ' Detached so that setting the band-count buttons inside LoadEqualiserSettings does not
        ' re-lay out the panel or interpolate gains.
        RemoveHandler Me.bandCount10.CheckedChanged, AddressOf Me.bandCount_CheckedChanged
        Dim equaliserNames As List(Of String) = EqualiserManager.GetEqualiserNames()

        Me.equaliserName.Clear()
        ' Rows 0 and 1 are always Manual and Auto-Select; SelectedEqualiserName and
        ' LoadEqualiserSettings depend on those fixed positions.
        Me.equaliserName.AddItem(Localisation.GetTranslation("EQ.msg.Manual", "Manual"))
        Me.equaliserName.AddItem(Localisation.GetTranslation("EQ.msg.AubyGe", "Auto-Select by Genre"))
        ' The case-insensitive comparison selects Auto-Select only when it is the stored default;
        ' every other default starts at Manual until a preset name matches below.
        Me.equaliserName.SelectedIndex = If(String.Compare(Settings.PlayerSettings.Dsp.DefaultEqualiserName, "Auto-Select by Genre", StringComparison.OrdinalIgnoreCase) <> 0, 0, 1)
        For index As Integer = 0 To equaliserNames.Count - 1
            Dim equaliserName As String = equaliserNames(index)
            Me.equaliserName.AddItem(equaliserName)
            ' A preset whose name matches the stored default, in any letter case, is selected and
            ' its gains are loaded into the sliders.
            If (String.Compare(equaliserName, Settings.PlayerSettings.Dsp.DefaultEqualiserName, StringComparison.OrdinalIgnoreCase) = 0) Then
                Me.equaliserName.SelectedIndex = index
                Me.LoadEqualiserSettings(EqualiserManager.GetSettings(equaliserName))
            End If
        Next
        ' If no preset was picked, the stored Manual settings fill the sliders.
        If (Me.equaliserName.SelectedIndex = 0) Then Me.LoadEqualiserSettings(EqualiserManager.GetSettings("Manual"))
        AddHandler Me.bandCount10.CheckedChanged, AddressOf Me.bandCount_CheckedChanged
    End Sub
#End Region

#Region "Dsp Methods"

    Private Sub LoadDspPlugins()
        ' The list is rebuilt from a cloned chain, so rows carry their own Dsp copies as tags.
        Me.dspList.Clear()
        Dim chain As List(Of Dsp) = DspManager.GetClonedDspChain()
        ' An empty chain gives a zero-length array here, since the upper bound is -1.
        Dim items As ListViewItemData() = New ListViewItemData(chain.Count - 1) {}
        For index As Integer = 0 To chain.Count - 1
            Dim dsp As Dsp = chain(index)
            Dim filename As String = dsp.Url.Filename
            ' A plugin with no file name is shown as built-in, using the translated "Native"
            ' label.
            If (filename.Length = 0) Then filename = Localisation.GetTranslation("Main.msg.Native", "Native")
            ' The row's check state starts from dsp.Enabled.
            items(index) = New ListViewItemData(New String() {"", dsp.Name, dsp.Description, filename}, dsp, dsp.Enabled)
        Next
        Me.dspList.AddItems(items)
        Me.dspList.InvalidateGrid()
    End Sub
#End Region

#Region "Equaliser Methods"

    Private ReadOnly Property SelectedEqualiserName() As String
        Get
            Dim name As String
            Dim selectedIndex As Integer = Me.equaliserName.SelectedIndex
            ' No selection (-1) is treated the same as Manual.
            If (selectedIndex <= 0) Then
                Return "Manual"
            ElseIf (selectedIndex = 1) Then
                Return "Auto-Select by Genre"
            Else
                name = Me.equaliserName.Text
            End If
            Return name
        End Get
    End Property
    Private Sub LoadEqualiserSettings(ByVal settings As EqualiserSettings)

        ' Manual and Auto-Select are found by their fixed positions 0 and 1; other presets are
        ' selected by their text, but one read without a name keeps the selection.
        If (settings.Name = "Manual") Then
            If (Me.equaliserName.SelectedIndex <> 0) Then Me.equaliserName.SelectedIndex = 0
        Else
            If (settings.Name = "Auto-Select by Genre") Then
                If (Me.equaliserName.SelectedIndex <> 1) Then Me.equaliserName.SelectedIndex = 1
            Else
                If (settings.Name <> "" AndAlso settings.Name <> Me.equaliserName.Text) Then Me.equaliserName.Text = settings.Name
            End If
        End If

        ' The pre-amp is stored as an amplification factor and shown in tenths of a dB, so a level
        ' of 12.5 dB gives thumb position 125.
        Dim thumbPosition As Integer = CInt(WaveForm.AmplificationToDecibel(settings.PreAmpLevel) * 10)

        ' A value the slider cannot show, such as 16 dB (160), resets to 0 rather than being
        ' clamped.
        If (thumbPosition < -150 OrElse thumbPosition > 150) Then thumbPosition = 0
        If (thumbPosition <> Me.preAmp.Value) Then Me.preAmp.Value = thumbPosition

        ' Only as many sliders as the preset has gains are set; the remaining sliders keep their
        ' current values.
        For index As Integer = 0 To settings.GainDb.Length - 1
            Dim band As TrackBar = Me.bandValue(index)
            ' A gain of -3.4 dB becomes thumb position -34.
            thumbPosition = CInt(settings.GainDb(index) * 10)

            If (thumbPosition < -150 OrElse thumbPosition > 150) Then thumbPosition = 0
            If (thumbPosition <> band.Value) Then band.Value = thumbPosition

        Next

        ' Outside LoadEqualisers and a preset pick the bandCount10 handler is attached. If
        ' this changes bandCount10, it re-lays out the panel and re-interpolates the bands.
        Me.bandCount15.Checked = (settings.GainDb.Length = 15)
        ' The two buttons are kept opposite; any preset whose gain count is not 15 is shown as
        ' 10-band.
        Me.bandCount10.Checked = Not Me.bandCount15.Checked
    End Sub

    Private Sub SetEqualiserSettings(ByVal settings As EqualiserSettings)
        ' Thumb position 45 is 4.5 dB, which is converted back to an amplification factor.
        settings.PreAmpLevel = CType(WaveForm.DecibelToAmplication(Me.preAmp.Value / 10.0), Single)
        ' The gain array is trimmed to 10 or grown to 15 to match the band-count buttons;
        ' Array.Resize keeps existing values, and the loop then overwrites them all.
        If (Me.bandCount10.Checked) Then
            If (settings.GainDb.Length > 10) Then Array.Resize(settings.GainDb, 10)
        ElseIf (settings.GainDb.Length < 15) Then
            Array.Resize(settings.GainDb, 15)
        End If
        For index As Integer = 0 To settings.GainDb.Length - 1
            ' Each gain comes from the slider with the same index, so slider value -34 stores -3.4
            ' dB.
            settings.GainDb(index) = Me.bandValue(index).Value / 10.0F
        Next

    End Sub

    Private Sub toolTip_Popup(ByVal sender As Object, ByVal e As PopupEventArgs)

        ' Every tooltip this class sets is on a slider, which this cast relies on.
        Dim slider As TrackBar = CType(e.AssociatedControl, TrackBar)
        ' The format gives "+1.5 dB" for 15, "-2.0 dB" for -20 and "0 dB" for zero.
        Dim positionText As String = (slider.Value / 10.0).ToString("+0.0;-0.0;0") & " dB"
        If (Not positionText = Me.toolTip.GetToolTip(slider)) Then Me.toolTip.SetToolTip(slider, positionText)

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim preAmpText As String = Localisation.GetTranslation("EQ.msg.pre-amp", "pre-amp")
        ' After the 270-degree turn the text runs upward from this origin; offsetting by half its
        ' width centres it on dbZero.Top + 6, just left of the activator.
        e.Graphics.TranslateTransform(Me.equaliserActivator.Left - Display.DefaultFontHeight \ 2 + 3, Me.dbZero.Top + CInt(e.Graphics.MeasureString(preAmpText, Fonts.[Default], 0).Width * 0.5) + 6)
        e.Graphics.RotateTransform(270) 'this vertical alignment

        Using backgroundBrush As New SolidBrush(Colors.Default.ForeColor)
            e.Graphics.DrawString(preAmpText, Fonts.[Default], backgroundBrush, New Point(0, 0))
        End Using
    End Sub

    Private Sub equaliserActivator_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Setting the activator from settings in the constructor must not reach Player.
        If (Not Me.isLoadCompleted) Then Return
        ' Re-applies the stored settings of the current selection with the new on or off state.
        Player.UpdateEqualiser(EqualiserManager.GetSettings(Me.SelectedEqualiserName), Me.equaliserActivator.Checked)
        ' Moves focus back to the activator, the same control that band_Enter gives focus to.
        Me.equaliserActivator.Focus()
    End Sub
    Private Sub equaliserName_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

        If (Me.isLoadCompleted) Then
            ' Remembered so the selection can be restored after LoadEqualiserSettings has
            ' reassigned the dropdown.
            Dim selectedIndex As Integer = Me.equaliserName.SelectedIndex
            Dim selected As EqualiserSettings = EqualiserManager.GetSettings(Me.SelectedEqualiserName)
            ' The band handler is detached so the loaded gains are not interpolated; only the layout
            ' follows a change in band count.
            Dim wasTenBands As Boolean = Me.bandCount10.Checked
            RemoveHandler Me.bandCount10.CheckedChanged, AddressOf Me.bandCount_CheckedChanged
            Me.LoadEqualiserSettings(selected)
            AddHandler Me.bandCount10.CheckedChanged, AddressOf Me.bandCount_CheckedChanged
            ' SetBandCountLabels(False) shifts controls by a fixed step each call, so it runs only
            ' when the band count really changed.
            If Me.bandCount10.Checked <> wasTenBands Then Me.SetBandCountLabels(False)
            ' LoadEqualiserSettings may rewrite the dropdown from the preset's name, so the user's
            ' pick is set again before it is applied.
            Me.equaliserName.SelectedIndex = selectedIndex
            ' The preset as stored is sent to Player, not the slider values.
            Player.UpdateEqualiser(selected, Me.equaliserActivator.Checked)
        End If

        ' Runs even during construction. Auto-Select locks saving, the pre-amp and every band
        ' slider, since gains then come from each track's genre.
        Dim enabled As Boolean = (Me.equaliserName.SelectedIndex <> 1)
        Me.saveButton.Enabled = enabled
        Me.preAmp.Enabled = enabled
        For bandIndex As Integer = 0 To 14
            Me.bandValue(bandIndex).Enabled = enabled
        Next

    End Sub
    ''' <summary>
    ''' Each call with initialise False assumes the band count has just flipped, because it moves
    ''' controls by one step in the direction of the current mode.
    ''' </summary>
    Private Sub SetBandCountLabels(ByVal initialise As Boolean)
        Dim labels As String()
        ' Five band spacings: at DpiScale 1, (140 - 109) * 5 = 155 pixels.
        Dim bandStep As Integer = (Me.bandValue(1).Left - Me.bandValue(0).Left) * 5

        If (Me.bandCount10.Checked) Then 'as 15-band is default
            ' The initial layout already fits 10 bands, so only the 15-band branch moves controls
            ' on first layout.
            If Not initialise Then
                Me.resetButton.Left -= bandStep
                Me.navigatorToolBar.Left -= bandStep
                Me.seperatorLine.Width -= bandStep
                Me.importWinampButton.Left -= bandStep
                ' Each DSP column takes a third of the step; with 155 that is 51 per column, 153
                ' in all, while the list width changes by the full 155.
                Me.dspNameColumn.Width -= bandStep \ 3
                Me.dspDescriptionColumn.Width -= bandStep \ 3
                Me.dspFileColumn.Width -= bandStep \ 3
                Me.dspList.Width -= bandStep
                Me.Width -= bandStep
                ' A panel made without a parent window has no window to resize.
                If Me.parentWindow IsNot Nothing Then Me.parentWindow.Width -= bandStep
            End If
            labels = New String() {"32", "64", "125", "250", "500", "1K", "2K", "4K", "8K", "16KHz"}
        Else
            ' This branch also runs with initialise True, widening the designer layout for a
            ' 15-band preset loaded at start-up.
            Me.resetButton.Left += bandStep
            Me.navigatorToolBar.Left += bandStep
            Me.seperatorLine.Width += bandStep
            Me.importWinampButton.Left += bandStep
            Me.dspNameColumn.Width += bandStep \ 3
            Me.dspDescriptionColumn.Width += bandStep \ 3
            Me.dspFileColumn.Width += bandStep \ 3
            Me.dspList.Width += bandStep
            Me.Width += bandStep
            If Me.parentWindow IsNot Nothing Then Me.parentWindow.Width += bandStep
            labels = New String() {"32", "50", "80", "125", "200", "300", "500", "750", "1.2K", "1.9K", "3K", "4.6K", "7K", "11K", "18KHz"}
        End If

        ' Only the first 10 labels are rewritten in 10-band mode; labels 10 to 14 are hidden
        ' below, so their old text does not show.
        For labelIndex As Integer = 0 To labels.Length - 1
            Me.bandLabel(labelIndex).Text = labels(labelIndex)
        Next


        ' The last five sliders and labels are shown only in 15-band mode, and their values are
        ' kept while hidden.
        For bandIndex As Integer = 10 To 14
            Me.bandValue(bandIndex).Visible = Me.bandCount15.Checked
            Me.bandLabel(bandIndex).Visible = Me.bandCount15.Checked
            ' Shown sliders are raised so that their overlapping bounds are not covered by
            ' neighbouring controls.
            If (Me.bandCount15.Checked) Then Me.bandValue(bandIndex).BringToFront()
        Next

        ' Repaints the parent and its children after the width change.
        If Me.parentWindow IsNot Nothing Then Me.parentWindow.Invalidate(True)

    End Sub

    Private Sub bandCount_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        'assume that the sender is the Band10 radio button, the initial value is always 10 band equaliser
        Me.SetBandCountLabels(False)

        Dim selected As EqualiserSettings = EqualiserManager.GetSettings(Me.SelectedEqualiserName)
        'Set the equaliser value for each band, interpolating from current values
        Dim bandStep As Integer = Me.bandValue(1).Left - Me.bandValue(0).Left
        If Me.bandCount10.Checked Then
            'the 10 bands are being created, so interpolate from 15 band
            Dim intValues15 As Integer() = New Integer(14) {}
            ' A snapshot is needed because the loop below overwrites the same sliders it
            ' interpolates from.
            For bandIndex As Integer = 0 To 14 'store the current values
                intValues15(bandIndex) = Me.bandValue(bandIndex).Value
            Next
            ' Band 0 keeps its value; bands 10 to 14 also keep theirs but are now hidden.
            For bandIndex As Integer = 1 To 9 'start from 1 and end 9, as we are creating 10 bands from 15 bands
                ' Zero stays as the result if no 15-band frequency above this one is found.
                Me.bandValue(bandIndex).Value = 0 'set defaulf value

                Dim band10Value As Single = EqualiserManager.Bands10(bandIndex) 'get the current band visible value

                For index As Integer = bandIndex To 14
                    'we need to interpolate from current values...
                    If (EqualiserManager.Bands15(index) > band10Value) Then 'find the mid point from current values...
                        Dim diffLeft As Single = EqualiserManager.Bands15(index) - EqualiserManager.Bands15(index - 1)

                        ' Linear interpolation whose weights add to 1: a target a quarter of the
                        ' way from the lower to the upper frequency weighs them 0.75 and 0.25, so
                        ' neighbour values 40 and 80 give 50.
                        Me.bandValue(bandIndex).Value = CInt(intValues15(index - 1) * (1 - ((band10Value - EqualiserManager.Bands15(index - 1)) / diffLeft)) + intValues15(index) * (1 - ((EqualiserManager.Bands15(index) - band10Value) / diffLeft)))
                        Exit For
                    End If
                Next

            Next

        Else
            'the 15 bands are being created, so interpolate from 10 band 
            Dim intValues10 As Integer() = New Integer(9) {}
            For bandIndex As Integer = 0 To 9 'store the current values
                intValues10(bandIndex) = Me.bandValue(bandIndex).Value
            Next

            ' Bands 1 to 14 are rebuilt from the 10 saved values; band 0 keeps its value.
            For bandIndex As Integer = 1 To 14 'note start from 1
                Me.bandValue(bandIndex).Value = 0 'set defaulf value to 0

                Dim band15Value As Single = EqualiserManager.Bands15(bandIndex) 'get the visible yet new band value

                'find the min and max to the band
                For index As Integer = 1 To 9
                    ' Neighbours come from the 10-band frequencies 0 to 9; a 15-band frequency
                    ' above all of them stays at 0.
                    If (EqualiserManager.Bands10(index) > band15Value) Then 'find the mid point from current values...
                        Dim diffRight As Single = EqualiserManager.Bands10(index) - EqualiserManager.Bands10(index - 1)

                        Me.bandValue(bandIndex).Value = CInt(intValues10(index - 1) * (1 - ((band15Value - EqualiserManager.Bands10(index - 1)) / diffRight)) + intValues10(index) * (1 - ((EqualiserManager.Bands10(index) - band15Value) / diffRight)))
                        Exit For
                    End If
                Next
            Next

        End If
        ' The interpolated gains are saved into the Manual preset, Manual is selected and the
        ' result is applied.
        Me.ResetToManualEqualiser()

        Me.dspList.Invalidate(True)
    End Sub
#End Region

#Region "Event Handlers"


    Private Sub saveButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using saveFileDialog As New SaveFileDialog
            saveFileDialog.InitialDirectory = CStr(EqualiserManager.SettingsFolderPath)
            saveFileDialog.DefaultExt = "sde"
            saveFileDialog.Filter = "Equaliser Preset (*.sde)|*.sde"
            If saveFileDialog.ShowDialog(Me) <> DialogResult.OK Then Return

            ' The preset saved is the stored settings of the current selection, not values read
            ' from the sliders.
            Dim selected As EqualiserSettings = EqualiserManager.GetSettings(Me.SelectedEqualiserName)
            Dim file As New Url(saveFileDialog.FileName)
            Try
                EqualiserManager.Save(selected, file)
                ' The saved file's name becomes the default preset, so the reload below selects
                ' it.
                Settings.PlayerSettings.Dsp.DefaultEqualiserName = file.FilenameWithoutExtension
                ' Detached so that rebuilding the dropdown does not load and apply presets while
                ' it is refilled.
                RemoveHandler Me.equaliserName.SelectedIndexChanged, AddressOf Me.equaliserName_SelectedIndexChanged
                Me.LoadEqualisers()
                AddHandler Me.equaliserName.SelectedIndexChanged, AddressOf Me.equaliserName_SelectedIndexChanged
            Catch ex As UnauthorizedAccessException
                ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Utsf", "Unable to save file:") & Environment.NewLine & file & Environment.NewLine & "Try running MusicBee as an administrator")
            End Try

        End Using
    End Sub

    Private Sub resetButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Cloned so that the shared flat presets are never changed; the band count follows the
        ' current mode.
        Dim defaultSettings As EqualiserSettings = (If(Me.bandCount10.Checked, EqualiserManager.NoSettings10, EqualiserManager.NoSettings15)).Clone()
        ' Named Manual so that LoadEqualiserSettings selects row 0 and resets the sliders to flat.
        defaultSettings.Name = "Manual"
        Me.LoadEqualiserSettings(defaultSettings)
        defaultSettings = EqualiserManager.GetSettings("Manual")
        ' The flat slider values are written into the stored Manual preset, which then becomes the
        ' default and is applied.
        Me.SetEqualiserSettings(defaultSettings)
        Settings.PlayerSettings.Dsp.DefaultEqualiserName = defaultSettings.Name
        Player.UpdateEqualiser(defaultSettings, Me.equaliserActivator.Checked)
        ' Balance and its stored setting are reset only when the slider is off centre.
        If Me.balance.Value <> 0 Then
            Me.balance.Value = 0
            Settings.PlayerSettings.Dsp.StereoBalance = 0 'reset balance...
            Player.UpdateStereoBalance(0.0!)
        End If

    End Sub

    Private Sub band_Enter(ByVal sender As Object, ByVal e As EventArgs)
        ' Sliders never keep focus, so arrow keys and the wheel cannot change a band by accident.
        Me.equaliserActivator.Focus()
    End Sub

    Private Sub band_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)

        ' Holding the right button while moving sets the slider straight to the pointer position.
        If (e.Button And MouseButtons.Right) = MouseButtons.Right Then
            Dim slider As TrackBar = DirectCast(sender, TrackBar)
            Dim pointInClientCoordinates As Point = slider.PointToClient(Control.MousePosition)
            If (pointInClientCoordinates.Y >= 0 AndAlso pointInClientCoordinates.Y <= slider.Height) Then
                ' Top is +150 and bottom -150; on a 139-pixel slider, Y = 35 gives 150 -
                ' CInt(75.5) = 74, which is +7.4 dB.
                slider.Value = (150 - CInt(((pointInClientCoordinates.Y / slider.Height) * 300)))
                ' Writes into Manual and applies it without changing the dropdown selection.
                Dim settings As EqualiserSettings = EqualiserManager.GetSettings("Manual")
                Me.SetEqualiserSettings(settings)
                Player.UpdateEqualiser(settings, Me.equaliserActivator.Checked)
            End If

        End If

    End Sub

    Private Sub band_Scroll(ByVal sender As Object, ByVal e As EventArgs)

        Dim slider As TrackBar = CType(sender, TrackBar)
        ' Values within 0.1 dB of zero snap to exactly 0.
        If (slider.Value >= -1 AndAlso slider.Value <= 1) Then slider.Value = 0
        Dim positionText As String = (slider.Value / 10.0).ToString("+0.0;-0.0;0") & " dB"
        If (Not positionText = Me.toolTip.GetToolTip(slider)) Then Me.toolTip.SetToolTip(slider, positionText)
        ' Any slider move turns the equaliser into the Manual preset holding all current slider
        ' values.
        Me.ResetToManualEqualiser()

    End Sub



    Private Sub ResetToManualEqualiser()
        ' Detached so that selecting Manual does not load the stored Manual gains over the slider
        ' values just changed.
        RemoveHandler Me.equaliserName.SelectedIndexChanged, AddressOf Me.equaliserName_SelectedIndexChanged
        Me.equaliserName.SelectedIndex = 0
        AddHandler Me.equaliserName.SelectedIndexChanged, AddressOf Me.equaliserName_SelectedIndexChanged
        Dim settings As EqualiserSettings = EqualiserManager.GetSettings("Manual")
        Me.SetEqualiserSettings(settings)
        Player.UpdateEqualiser(settings, Me.equaliserActivator.Checked)
    End Sub
    Private Sub preAmp_Scroll(ByVal sender As Object, ByVal e As EventArgs)
        ' The pre-amp snaps to 0 within 0.7 dB, then shares the band tooltip and Manual update.
        If (Me.preAmp.Value >= -7 AndAlso Me.preAmp.Value <= 7) AndAlso Me.preAmp.Value <> 0 Then Me.preAmp.Value = 0
        Me.band_Scroll(sender, e)
    End Sub
    Private Sub balance_Scroll(ByVal sender As Object, ByVal e As EventArgs)
        ' Balance snaps to centre within 10 of 100; a slider value of 35 sends 0.35 to Player.
        If (Me.balance.Value >= -10 AndAlso Me.balance.Value <= 10) AndAlso Me.balance.Value <> 0 Then Me.balance.Value = 0
        Player.UpdateStereoBalance(Me.balance.Value / 100.0F)
    End Sub
#End Region

#Region "Event Handlers-DSP"


    Private Sub UpdateDspState()
        ' DspState is rebuilt in current row order, so it records both order and enabled state.
        Settings.PlayerSettings.Dsp.DspState.Clear()
        For index As Integer = 0 To Me.dspList.ItemCount - 1
            Dim item As ListView.ListViewItem = Me.dspList.Items(index)
            ' Rows without a plugin tag are skipped.
            If (item.Tag IsNot Nothing) Then
                Dim dsp As Dsp = DirectCast(item.Tag, Dsp)
                Settings.PlayerSettings.Dsp.DspState.Add(New DspState(dsp.Id, dsp.Enabled))
            End If
        Next
    End Sub

    Private Sub dspList_ItemChecked(ByVal sender As Object, ByVal e As ItemEventArgs)
        ' Rows checked while the list is first filled must not reach Player.
        If (Not Me.isLoadCompleted) Then Return
        ' The row is selected first because ConfigureDspPlugin works on the selected row.
        Me.dspList.SelectedIndex = e.ItemIndex
        Dim item As ListView.ListViewItem = Me.dspList.Items(e.ItemIndex)
        Dim dsp As Dsp = DirectCast(item.Tag, Dsp)

        If (item.Checked) Then  'add dsp to chain
            If (Not dsp.Enabled) Then
                Try
                    dsp.Enabled = True
                    Player.UpdateDsp(dsp, False)
                    ' These three categories open their settings as soon as they are turned on.
                    If (dsp.Category = DspCategory.StereoEnhancer OrElse dsp.Category = DspCategory.DownmixMono _
                        OrElse dsp.Category = DspCategory.Tempo) Then ConfigureDspPlugin()
                Catch ex As Exception
                    ' If enabling or configuring fails, the plugin is marked off again and the
                    ' error is reported.
                    dsp.Enabled = False
                    ErrorHandler.ReportError(ex, Nothing)
                End Try
            End If

        ElseIf (dsp.Enabled) Then
            dsp.Enabled = False
            Player.UpdateDsp(dsp, False)
        End If

        ' DspLastActive is rebuilt from the checked rows in display order.
        Settings.PlayerSettings.Dsp.DspLastActive.Clear()
        For index As Integer = 0 To Me.dspList.ItemCount - 1
            If (Me.dspList.ItemChecked(index)) Then Settings.PlayerSettings.Dsp.DspLastActive.Add(CType(Me.dspList.Items(index).Tag, Dsp).Id)
        Next
        Me.UpdateDspState()
        Player.OnEqualiserEnabledChanged()


    End Sub
    Private Sub dspList_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Me.ConfigureDspPlugin()
    End Sub

    Private Sub dspList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetButtonState()
    End Sub

    Private Sub dspList_DragStarting(ByVal sender As Object, ByVal e As DragStartingEventArgs)
        ' Nothing is dragged when no row is selected.
        If (Me.dspList.SelectedIndex = -1) Then Return
        ' The payload is the dragged row's index as text, which DragOver and DragDrop parse back.
        e.DragObject = New DataObject(DataFormats.Text, Me.dspList.SelectedIndex.ToString())
    End Sub

    Private Sub dspList_QueryDragOver(ByVal sender As Object, ByVal e As ListViewQueryDragOverEventArgs)
        e.Underline = True
    End Sub

    Private Sub dspList_DragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim draggedItemIndex As Integer
        ' Only drags carrying an integer as text are accepted.
        If e.Data.GetDataPresent(DataFormats.Text) AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString(), draggedItemIndex) Then
            Dim hitInfo As ListViewHitInfo = Me.dspList.GetHitInformation(e)
            ' Pointing outside the list refuses the drop.
            If hitInfo.Region = ListViewHitInfo.Regions.OutOfBounds Then
                e.Effect = DragDropEffects.None
            Else
                e.Effect = DragDropEffects.Move
                If hitInfo.Region = ListViewHitInfo.Regions.Grid Then
                    ' Pointing below the last row targets the last row.
                    If hitInfo.ItemIndex = -1 Then
                        hitInfo.ItemIndex = Me.dspList.ItemCount - 1
                    ElseIf hitInfo.SubItemMousePosition.Y < 1 + Display.DefaultFontHeight \ 2 Then
                        hitInfo.ItemIndex -= 1
                    End If
                End If
            End If
        End If
        ' Passed on to the base handling only when the drop is accepted.
        If e.Effect <> DragDropEffects.None Then MyBase.OnDragOver(e)
    End Sub

    Private Sub dspList_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim draggedItemIndex As Integer
        If e.Data.GetDataPresent(DataFormats.Text) AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString, draggedItemIndex) Then
            Dim hitInfo As ListViewHitInfo = Me.dspList.GetHitInformation(e)
            ' Below the last row means the last row; otherwise the row under the pointer, or -1
            ' when there is none.
            Dim dropItemIndex As Integer = If(hitInfo.Region = ListViewHitInfo.Regions.Grid AndAlso hitInfo.ItemIndex = -1, Me.dspList.ItemCount - 1, hitInfo.ItemIndex)

            ' The dragged row is moved by adjacent swaps towards the drop row. A drop below the
            ' last row means the last row; one outside the rows (-1) leaves the order unchanged.
            If (draggedItemIndex < dropItemIndex) Then
                ' Dragging row 1 to row 3 swaps rows 1 and 2, then 2 and 3, so row 1's content
                ' ends at row 3 and old rows 2 and 3 move up one.
                For index As Integer = draggedItemIndex To dropItemIndex - 1

                    SwapDspItems(index, index + 1)
                Next
            ElseIf dropItemIndex <> -1 Then
                For index As Integer = draggedItemIndex To dropItemIndex + 1 Step -1
                    SwapDspItems(index, index - 1)
                Next
            End If
            Dim modifiedDsp As New List(Of Dsp)
            ' Every plugin's Rank is reset to its row position, and all plugins are sent to Player
            ' in one call.
            For index As Integer = 0 To Me.dspList.ItemCount - 1
                Dim dsp As Dsp = CType(Me.dspList.Items(index).Tag, Dsp)
                dsp.Rank = index
                modifiedDsp.Add(dsp)
            Next
            Player.UpdateDsp(modifiedDsp.ToArray())
            Me.UpdateDspState()
            Me.dspList.SelectedIndex = dropItemIndex
            Me.dspList.InvalidateGrid()
        End If
        Me.dspList.Focus()
    End Sub
    ''' <summary>
    ''' Row objects stay in place; their checks, texts and tags are exchanged so the plugins change
    ''' rows.
    ''' </summary>
    Private Sub SwapDspItems(ByVal index1 As Integer, ByVal index2 As Integer)
        Dim item1 As ListView.ListViewItem = Me.dspList.Items(index1)
        Dim item2 As ListView.ListViewItem = Me.dspList.Items(index2)
        Dim checkState As Boolean = item1.Checked
        Me.dspList.ItemChecked(index1) = item2.Checked
        Me.dspList.ItemChecked(index2) = checkState
        ' Starts at 1 because column 0 holds only the checkbox.
        For subItemIndex As Integer = 1 To 3
            Dim subItemText As String = item1.SubItems(subItemIndex).Text
            item1.SubItems(subItemIndex).Text = item2.SubItems(subItemIndex).Text
            item2.SubItems(subItemIndex).Text = subItemText
        Next
        Dim dsp As Dsp = CType(item1.Tag, Dsp)
        item1.Tag = item2.Tag
        item2.Tag = dsp
    End Sub
    Private Sub moveUpButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' The highlight image is drawn while the button is selected.
        e.Graphics.DrawImage(If(Me.moveUpButton.Selected, ImageGallery.MoveUpHighlight, ImageGallery.MoveUp), New Point(4, 3))
    End Sub

    Private Sub moveUpButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = Me.dspList.SelectedIndex
        ' The first row cannot move up; -1 also fails this test.
        If (index > 0) Then
            ' The row's data is taken before it is removed, so it can be inserted one place
            ' higher.
            Dim source As ListViewItemData = Me.dspList.SelectedItem.ToItemData
            Dim dsp As Dsp = CType(source.Tag, Dsp)
            Dim dspAbove As Dsp = CType(Me.dspList.Items(index - 1).Tag, Dsp)
            ' Only the two swapped plugins change Rank, so only they are sent to Player.
            dsp.Rank -= 1
            dspAbove.Rank += 1
            Player.UpdateDsp(New Dsp() {dsp, dspAbove})
            Me.dspList.RemoveAt(index)
            Me.dspList.Insert(index - 1, source)
            Me.dspList.SelectedIndex = index - 1
            Me.dspList.EnsureVisible(index - 1)
            Me.UpdateDspState()
        End If
        Me.dspList.Focus()
    End Sub

    Private Sub moveDownButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        e.Graphics.DrawImage(If(Me.moveDownButton.Selected, ImageGallery.MoveDownHighlight, ImageGallery.MoveDown), New Point(4, 3))
    End Sub

    Private Sub moveDownButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = Me.dspList.SelectedIndex
        ' The last row cannot move down, and nothing happens without a selection.
        If (index >= 0 AndAlso index < (Me.dspList.ItemCount - 1)) Then
            Dim source As ListViewItemData = Me.dspList.SelectedItem.ToItemData
            Dim dsp As Dsp = CType(source.Tag, Dsp)
            Dim dspBelow As Dsp = CType(Me.dspList.Items(index + 1).Tag, Dsp)
            ' Ranks are changed only when both rows carry plugins, though the row itself moves in
            ' either case.
            If Not dsp Is Nothing AndAlso Not dspBelow Is Nothing Then
                dsp.Rank += 1
                dspBelow.Rank -= 1
                Player.UpdateDsp(New Dsp() {dsp, dspBelow})
            End If
            Me.dspList.RemoveAt(index)
            Me.dspList.Insert(index + 1, source)
            Me.dspList.SelectedIndex = index + 1
            Me.dspList.EnsureVisible(index + 1)
            Me.UpdateDspState()
        End If
        Me.dspList.Focus()
    End Sub

    Private Sub SetButtonState()
        ' With no selection (-1) Up is disabled while Down may stay enabled; the Down handler
        ' ignores the click.
        Me.moveUpButton.Enabled = (Me.dspList.SelectedIndex > 0)
        Me.moveDownButton.Enabled = (Me.dspList.SelectedIndex < (Me.dspList.ItemCount - 1))
    End Sub


    Private Sub importWinampButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' On success the list is rebuilt from the updated chain.
        If (Me.ImportWinampDsp(Me.parentWindow)) Then
            Me.LoadDspPlugins()
            Me.SetButtonState()
            Player.OnEqualiserEnabledChanged()
        End If
    End Sub

    Private Function ImportWinampDsp(ByVal owner As Control) As Boolean
        ' The dialog opens in the plugin folder under the 32-bit Program Files path when that
        ' folder exists, otherwise in Program Files.
        Dim winampInstallLocation As FolderLocation = FolderLocation.BuildPath(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.ProgramFilesX86), "Winamp")
        Dim pluginFile As Url
        Using fileDialog As New OpenFileDialog
            fileDialog.Title = Localisation.GetTranslation("EQ.msg.LWDP", "Locate Winamp DSP Plugin...")
            fileDialog.Filter = "Winamp DSP Plugins|dsp_*.dll"
            fileDialog.Multiselect = False
            If Win32.NativeIO.Directory.Exists(winampInstallLocation) Then
                fileDialog.InitialDirectory = CStr(FolderLocation.BuildPath(winampInstallLocation, "Plugins"))
            Else
                fileDialog.InitialDirectory = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.ProgramFiles)
            End If
            ' Only Cancel aborts; any other result goes on with the chosen file.
            If fileDialog.ShowDialog(owner) = DialogResult.Cancel Then Return False
            pluginFile = New Url(fileDialog.FileName)
        End Using

        Dim musicBeeApplicationFolder As FolderLocation
        ' Imported plugins are copied to the Plugins folder beside the program in portable mode,
        ' otherwise under the application data folder.
        If (Settings.EnvironmentSettings.PortableMode) Then
            musicBeeApplicationFolder = FolderLocation.BuildPath(Settings.EnvironmentSettings.StartupPath, "Plugins")
        Else
            musicBeeApplicationFolder = FolderLocation.BuildPath(Settings.EnvironmentSettings.ApplicationDataPath, "Plugins")
        End If

        Dim successfulImport As Boolean = False
        ' The chosen file's whole folder is scanned, and only the plugin whose path equals the
        ' chosen file is imported.
        For Each dsp As Dsp In DspManager.RetrievePlugins(New FolderLocation() {pluginFile.FolderPath})
            If (dsp.Url = pluginFile) Then
                'found our import, now let's copy to Plugins folder...
                Dim possibleCopy As Url = FileLocation.BuildUrl(musicBeeApplicationFolder, dsp.Url.Filename)

                ' A plugin already in the target folder ends the import returning False, without a
                ' message.
                If (Win32.NativeIO.File.Exists(possibleCopy)) Then Exit For  'already exists...

                Try
                    ' Copied without overwriting; only after the copy works is the plugin
                    ' registered and stored as enabled.
                    Win32.NativeIO.File.Copy(dsp.Url, possibleCopy, False, False)
                    successfulImport = True
                    DspManager.Add(dsp)
                    Settings.PlayerSettings.Dsp.DspState.Add(New DspState(dsp.Id, True))
                    Exit For
                Catch ex As Exception
                    ' Any copy or registration error is shown and the import returns False.
                    ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("EQ.msg.UtitWp", "Unable to import the Winamp plugin:{0}"), Environment.NewLine & ex.Message))
                    Exit For
                End Try
            End If
        Next
        ' Also False when the chosen file yields no plugin.
        Return successfulImport
    End Function

    Private Sub ConfigureTempoPlugin()
        ' With no tempo set, the selected row is checked before the speed prompt opens.
        If Player.Tempo = 0 Then Me.dspList.ItemChecked(Me.dspList.SelectedIndex) = True
        ' The chosen play speed from the prompt is passed to Player.ResetTempo.
        Player.ResetTempo(TrackerBarDialog.Prompt(Me.parentWindow, New Point(Me.Right - 350, Me.Top + 100), Localisation.GetTranslation("EQ.msg.TempoCtl", "Tempo Control"), Nothing, Localisation.GetTranslation("EQ.msg.playspeed", "play speed:"), -50, "-50%", 100, "100%", 50, CInt(Settings.PlayerSettings.Dsp.DefaultTempo), True))
    End Sub

    Private Sub ConfigureDspPlugin()
        ' Requires a selected row; callers select the row first or act on a double click.
        Dim selected As Dsp = CType(Me.dspList.SelectedItem.Tag, Dsp)
        ' Configuring a plugin also turns it on and checks its row.
        If (Not selected.Enabled) Then
            selected.Enabled = True
            Me.dspList.ItemChecked(Me.dspList.SelectedIndex) = True
        End If
        'maybe later make this more pluggable
        If selected.Category = DspCategory.StereoEnhancer Then
            ' Attached only while the modal prompt is open, so each slider change is applied live
            ' and no handler remains afterwards.
            AddHandler TrackerBarDialog.ValueChanged, AddressOf Me.stereoEnhancer_ValueChanged
            ' The level is shown scaled by 10, so a stored 3.5 appears as 35 and the returned
            ' value is divided back.
            Settings.PlayerSettings.Dsp.SoundEnhancerLevel = TrackerBarDialog.Prompt(Me.parentWindow, New Point(Me.Right - 350, Me.Top + 100), Localisation.GetTranslation("SE.msg.StEn", "Stereo Enhancer"), selected, Localisation.GetTranslation("SE.msg.enle", "enhancer level:"), 20, Localisation.GetTranslation("SE.msg.low", "low"), 100, Localisation.GetTranslation("SE.msg.high", "high"), 20, CInt(Settings.PlayerSettings.Dsp.SoundEnhancerLevel * 10), False) / 10.0F
            RemoveHandler TrackerBarDialog.ValueChanged, AddressOf Me.stereoEnhancer_ValueChanged
        ElseIf selected.Category = DspCategory.Tempo Then
            ConfigureTempoPlugin()
        Else
            ' Other categories are re-sent to Player, with the second flag False only for mono
            ' downmix.
            Player.UpdateDsp(selected, selected.Category <> DspCategory.DownmixMono)
        End If
    End Sub
    Private Sub stereoEnhancer_ValueChanged(ByVal state As Object, ByVal value As Integer)
        Dim dsp As Dsp = CType(state, Dsp)
        ' The dialog's state object is the plugin being configured, and its slider value 35 stores
        ' level 3.5.
        Settings.PlayerSettings.Dsp.SoundEnhancerLevel = value / 10.0F
        Player.UpdateDsp(dsp, False)
    End Sub

#End Region

#Region "Fields"


    ''' <summary>
    ''' False until the constructor ends; guards handlers against events raised while controls are
    ''' filled.
    ''' </summary>
    Private isLoadCompleted As Boolean = False
    Private savedWidth As Integer

    ''' <summary>
    ''' May be Nothing; every use in this class checks for that except the dialog owners.
    ''' </summary>
    Private ReadOnly parentWindow As Form

    'control declartions:
    Private ReadOnly toolTip As New System.Windows.Forms.ToolTip
    Private ReadOnly dspEnabledColumn As New ListView.ColumnHeader
    Private ReadOnly dspNameColumn As New ListView.ColumnHeader
    Private ReadOnly dspDescriptionColumn As New ListView.ColumnHeader
    Private ReadOnly dspFileColumn As New ListView.ColumnHeader
    ''' <summary>
    ''' Upper bound 14 gives 15 elements each, one per band, in band order.
    ''' </summary>
    Private ReadOnly bandLabel(14) As Label
    Private ReadOnly bandValue(14) As TrackBar


#End Region
End Class
