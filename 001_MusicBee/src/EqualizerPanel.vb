''' <summary>
''' Builds one slider row per active entry and writes moved values back to the audio settings. When
''' values are passed in, each row has a check label, a track bar and min/max labels, and changes go
''' to the given DSP slot. When values is Nothing, three play speed rows (tempo, pitch, sample rate)
''' are built from AppSettings, and each row also gets a value box and a unit label. The track bar,
''' value box and check box handlers all end in ApplyValue. OnAudioSettingsChanged runs the other
''' way and refreshes the rows from the settings.
''' </summary>
Friend NotInheritable Class EqualizerPanel
    Inherits ThemedUserControl
    ''' <summary>
    ''' Set while OnAudioSettingsChanged rewrites the controls, so that ApplyValue ignores those
    ''' changes instead of writing them back to the settings.
    ''' </summary>
    Private _suppressUpdates As Boolean = False
    Private ReadOnly _checkBoxes() As CheckBoxControl2
    Private ReadOnly _trackBars() As TrackBar
    Private ReadOnly _compactLayout As Boolean
    Private ReadOnly _dspSlot As DspSlot
    Private ReadOnly _minLabels() As TextLabel
    Private ReadOnly _maxLabels() As TextLabel
    Private ReadOnly _unitLabels() As TextLabel
    ''' <summary>
    ''' _unitLabels and _valueBoxes are created only in the standalone layout and stay Nothing
    ''' otherwise, which several handlers test before using them.
    ''' </summary>
    Private ReadOnly _valueBoxes() As TextBoxControl
    Private ReadOnly _minValues() As Integer
    Private ReadOnly _maxValues() As Integer

    Sub New(ByVal active As Boolean(), ByVal labels As String(), ByVal values As Integer(), ByVal minLabels As String(), ByVal minValues As Integer(), ByVal maxLabels As String(), ByVal maxValues As Integer(), ByVal compact As Boolean, ByVal slot As DspSlot)
        Dim isStandalone As Boolean = values Is Nothing
        If isStandalone Then
            '---standalone play speed control---
            values = New Integer() {CInt(AppSettings.AudioProcessingSettings.Tempo * 100), CInt(AppSettings.AudioProcessingSettings.Pitch * 100), CInt(AppSettings.AudioProcessingSettings.Rate * 100)}
            labels = New String() {Localiser.GetText("EQ.msg.playspeed", "play speed:"), Localiser.GetText("EQ.msg.pitch", "pitch:"), Localiser.GetText("Tag.ctl.sara", "sample rate:")}
            minLabels = New String() {"-50%", "-12.0", "-50%"}
            minValues = New Integer() {-5000, -1200, -5000}
            maxLabels = New String() {"300%", "+12.0", "300%"}
            maxValues = New Integer() {30000, 1200, 30000}
        End If
        _minValues = minValues
        _maxValues = maxValues
        _compactLayout = compact
        _dspSlot = slot
        ' size is the last row index, not the row count, and every per-row array uses it as its
        ' upper bound.
        Dim size As Integer = values.Length - 1
        _checkBoxes = New CheckBoxControl2(size) {}
        _trackBars = New TrackBar(size) {}
        _minLabels = New TextLabel(size) {}
        _maxLabels = New TextLabel(size) {}
        ' Vertical step between rows: 105 normally, 77 in the compact layout. Only built rows
        ' advance the four anchor positions, so skipped rows leave no gap.
        Dim yDiff As Integer = 105
        Dim labelLoc As Point
        Dim trackBarBounds As Rectangle
        Dim valueLeftLoc, valueRightLoc As Point
        If Not isStandalone Then
            labelLoc = New Point(20, 24)
            trackBarBounds = New Rectangle(13, 56, 273, 45)
            valueLeftLoc = New Point(19, 85)
            valueRightLoc = New Point(258, 85)
        Else
            _unitLabels = New TextLabel(size) {}
            _valueBoxes = New TextBoxControl(size) {}
            If compact Then
                Theme = BarImageRenderer.SkinColors.xry.yaw
                yDiff = 77
                labelLoc = New Point(3, 11)
                trackBarBounds = New Rectangle(13, 33, 253, 45)
                valueLeftLoc = New Point(21, 58)
                valueRightLoc = New Point(238, 58)
            Else
                labelLoc = New Point(13, 24)
                trackBarBounds = New Rectangle(23, 48, 263, 45)
                valueLeftLoc = New Point(31, 78)
                valueRightLoc = New Point(258, 78)
            End If
        End If
        ' Rows with active(i) False are skipped and leave Nothing at that index in every per-row
        ' array. OnResize and OnAudioSettingsChanged check for this.
        For i As Integer = 0 To size
            If active(i) Then
                ' The check box is shown only when there are three or more rows (size > 1), and
                ' the standalone branch forces it on. Tab indexes 10 + 2i leave the odd slots for
                ' the value boxes, so focus alternates between check box and value box on each
                ' row.
                Dim rowCheckBox As CheckBoxControl2 = New CheckBoxControl2 With {
                    .Position = labelLoc,
                    ._themeSet = Theme,
                    .ShowCheckBox = size > 1,
                    .Text = labels(i),
                    .TabIndex = 10 + i * 2
                }
                _checkBoxes(i) = rowCheckBox

                Dim rowTrackBar As TrackBar = New TrackBar()
                rowTrackBar.Bounds = trackBarBounds
                rowTrackBar.TabStop = False
                rowTrackBar.Orientation = Orientation.Horizontal
                rowTrackBar.Minimum = minValues(i)
                rowTrackBar.Maximum = maxValues(i)
                ' Clamps the starting value into [min, max] because TrackBar rejects out-of-range
                ' values; for example, -6000 with a minimum of -5000 starts at -5000.
                rowTrackBar.Value = If(values(i) >= minValues(i), If(values(i) <= maxValues(i), values(i), maxValues(i)), minValues(i))
                rowTrackBar.Tag = i
                AddHandler rowTrackBar.Enter, AddressOf OnTrackBarEnter
                AddHandler rowTrackBar.Scroll, AddressOf OnTrackBarScroll
                _trackBars(i) = rowTrackBar

                Dim valueLeftLabel As TextLabel = New TextLabel With {
                    .Position = valueLeftLoc,
                    ._themeSet = Theme,
                    .Text = minLabels(i),
                    .TextAlign = ContentAlignment.MiddleCenter
                }
                _minLabels(i) = valueLeftLabel

                Dim valueRightLabel As TextLabel = New TextLabel With {
                    .Position = valueRightLoc,
                    ._themeSet = Theme,
                    .Text = maxLabels(i),
                    .TextAlign = ContentAlignment.MiddleCenter
                }
                _maxLabels(i) = valueRightLabel

                Dim difference As Integer = maxValues(i) - minValues(i)

                If isStandalone Then
                    ' Standalone track bars and value boxes start disabled. From then on their
                    ' enabled state follows the row's check box through OnRowCheckedChanged.
                    rowTrackBar.Enabled = False
                    ' Pitch shows two decimals and the other rows show the plain quotient, so
                    ' pitch 150 reads "1.50" and tempo 25 reads "0.25".
                    Dim valueBox As TextBoxControl = New TextBoxControl With {
                        .aohh = New Rectangle(rowCheckBox.LeftEdge + CInt(rowCheckBox.ItemWidth / DisplayScale.ScaleX) + 5, rowCheckBox.TopEdge - 2, If(i = 1, 40, 33), TextBoxControl.ajxq),
                        .Text = If(i = 1, (rowTrackBar.Value / 100.0F).ToString("0.00"), (rowTrackBar.Value / 100.0F).ToString),
                        .EnabledFlag = False,
                        .aokn = New Padding(DisplayScale.ScaleTable(3), 2, DisplayScale.ScaleTable(3), 2),
                        .Tag = i,
                        .TabIndex = 11 + i * 2
                    }
                    _valueBoxes(i) = valueBox
                    Dim unitLabel As TextLabel = New TextLabel With {
                        .Position = New Point(valueBox.RightEdge + DisplayScale.ScaleTable(5), rowCheckBox.TopEdge),
                        ._themeSet = Theme,
                        .Text = If(i = 1, Localiser.GetText("EQ.msg.semitones", "semitones"), "%")
                    }
                    _unitLabels(i) = unitLabel
                    valueBox.ajyk(AddressOf OnValueEdited)
                    rowCheckBox.ShowCheckBox = True
                    rowCheckBox.Tag = i
                    rowCheckBox.AddCheckedChanged(AddressOf OnRowCheckedChanged)
                    ' A row counts as on exactly when its stored value is non-zero, the same rule
                    ' OnAudioSettingsChanged uses.
                    rowCheckBox.Checked = values(i) <> 0
                    Controls.AddRange(New Control() {unitLabel, valueBox})
                End If

                ' Tick and step sizes scale with the range. Tempo's span of 35000 gives ticks
                ' every 8750, LargeChange 875 and SmallChange 437; pitch's span of 2400 gives 600,
                ' 60 and 30.
                rowTrackBar.TickFrequency = difference \ 4
                rowTrackBar.LargeChange = difference \ 40
                rowTrackBar.SmallChange = difference \ 80

                Controls.AddRange(New Control() {rowCheckBox, valueLeftLabel, valueRightLabel, rowTrackBar})
                labelLoc.Y += yDiff
                trackBarBounds.Y += yDiff
                valueLeftLoc.Y += yDiff
                valueRightLoc.Y += yDiff
            End If
        Next
        ' Hands OnAudioSettingsChanged to PlaybackService.ajgw, and Dispose passes the same
        ' handler to ajgx before the base dispose.
        PlaybackService.ajgw(AddressOf OnAudioSettingsChanged)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        PlaybackService.ajgx(AddressOf OnAudioSettingsChanged)
        MyBase.Dispose(disposing)
    End Sub

    Private Sub OnAudioSettingsChanged(ByVal sender As Object)
        ' Skips notifications whose sender is this panel, since ApplyValue reports its own changes
        ' with ajkr(Me). It also does nothing outside the standalone layout, and it reads exactly
        ' the three standalone rows.
        If Not sender Is Me AndAlso Not _valueBoxes Is Nothing Then
            _suppressUpdates = True
            Try
                Dim value As Integer
                For i As Integer = 0 To 2
                    Select Case i
                        Case 0
                            value = CInt(AppSettings.AudioProcessingSettings.Tempo * 100)
                        Case 1
                            value = CInt(AppSettings.AudioProcessingSettings.Pitch * 100)
                        Case 2
                            value = CInt(AppSettings.AudioProcessingSettings.Rate * 100)
                    End Select
                    Dim active As Boolean = value <> 0
                    If Not _checkBoxes(i) Is Nothing Then
                        _checkBoxes(i).Checked = active
                        _valueBoxes(i).EnabledFlag = active
                        ' Non-pitch rows are rounded to whole numbers here by CInt, so 12345 shows
                        ' as "123".
                        _valueBoxes(i).Text = If(i = 1, (value / 100.0F).ToString("0.00"), CInt(value / 100.0F).ToString)
                        _trackBars(i).Value = value
                        _trackBars(i).Enabled = active
                    End If
                Next
            Finally
                _suppressUpdates = False
            End Try
        End If
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        If Not _compactLayout Then Return
        ' diff is how much narrower the panel is than 280 scaled units, capped at 0 so the rows
        ' only ever shrink. At scale 1, a width of 250 gives -30, which moves the max label to 208
        ' and shortens the track bar to 233.
        Dim diff As Integer = Width - DisplayScale.ScaleHorizontal(280)
        If diff > 0 Then diff = 0
        Dim size As Integer = _trackBars.Length - 1
        For i As Integer = 0 To size
            If Not _maxLabels(i) Is Nothing Then
                _maxLabels(i).LeftEdge = DisplayScale.ScaleHorizontal(238) + diff
                _trackBars(i).Width = DisplayScale.ScaleHorizontal(263) + diff
            End If
        Next
    End Sub

    Private Sub OnRowCheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim rowCheckBox As CheckBoxControl2 = CType(sender, CheckBoxControl2)
        Dim index As Integer = DirectCast(rowCheckBox.Tag, Integer)
        Dim enabled As Boolean = rowCheckBox.Checked
        ' Unchecking resets the row to 0 and applies that value at once. Checking only re-enables
        ' the controls; the value stays 0 until the user moves the slider or types a value.
        If Not enabled Then
            _trackBars(index).Value = 0
            If Not _valueBoxes Is Nothing Then _valueBoxes(index).Text = "0"
            ApplyValue(index, 0)
        End If
        _trackBars(index).Enabled = enabled
        _valueBoxes(index).EnabledFlag = enabled
    End Sub

    Private Sub OnValueEdited(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        Dim textBox As TextBoxControl = CType(sender, TextBoxControl)
        Dim index As Integer = DirectCast(textBox.Tag, Integer)
        Dim value As Single
        ' Text that cannot be parsed is ignored, so the track bar and the settings stay unchanged.
        If Single.TryParse(textBox.Text, value) Then
            ' Typed values are in display units, scaled by 100 and clamped: "1.5" gives 150, and
            ' "400" gives 40000, which is clamped to the 30000 maximum.
            Dim v As Integer = CInt(value * 100)
            If v < _minValues(index) Then
                v = _minValues(index)
            ElseIf v > _maxValues(index) Then
                v = _maxValues(index)
            End If
            _trackBars(index).Value = v
            ApplyValue(index, v)
        End If
    End Sub

    Private Sub OnTrackBarEnter(ByVal sender As Object, ByVal e As EventArgs)
        Dim index As Integer = DirectCast(CType(sender, TrackBar).Tag, Integer)
        ' The track bars have TabStop off; if one still receives focus, focus is moved on to the
        ' row's minimum label.
        _minLabels(index).FocusControl()
    End Sub

    Private Sub OnTrackBarScroll(ByVal sender As Object, ByVal e As EventArgs)
        Dim bar As TrackBar = CType(sender, TrackBar)
        Dim index As Integer = DirectCast(bar.Tag, Integer)
        Dim v As Integer = bar.Value
        If Not _valueBoxes Is Nothing Then _valueBoxes(index).Text = If(index = 1, (v / 100.0F).ToString("0.00"), CInt(v / 100.0F).ToString)
        ApplyValue(index, v)
    End Sub

    Private Sub ApplyValue(ByVal index As Integer, ByVal v As Integer)
        If _suppressUpdates Then Return
        If Not _dspSlot Is Nothing Then
            ' With a DSP slot the row index is not used: the value is stored in aeal divided by 10
            ' and handed to ajjo for that slot.
            AppSettings.AudioProcessingSettings.aeal = v / 10.0F
            PlaybackService.ajjo(_dspSlot, False)
        Else
            Select Case index
                Case 0
                    ' Converts slider units back to settings units; for example, pitch 150 becomes
                    ' 1.5.
                    AppSettings.AudioProcessingSettings.Tempo = Fix(v / 100.0F)
                Case 1
                    AppSettings.AudioProcessingSettings.Pitch = v / 100.0F
                Case 2
                    AppSettings.AudioProcessingSettings.Rate = v / 100.0F
            End Select
            ' The play speed slot's abyh is switched on while any of tempo, pitch or rate is
            ' non-zero and off when all three are zero. Its abyc is added to or removed from aeac
            ' to match, then ajip or ajiq is called.
            Dim playSpeedSlot As DspSlot = PluginRegistry.FindPlugin(DspKind.PlaySpeed)
            Dim playSpeedChanged As Boolean = False
            If AppSettings.AudioProcessingSettings.Tempo <> 0 OrElse AppSettings.AudioProcessingSettings.Pitch <> 0 OrElse AppSettings.AudioProcessingSettings.Rate <> 0 Then
                '---ensure the play speed processor is active---
                If Not playSpeedSlot.abyh Then
                    playSpeedChanged = True
                    playSpeedSlot.abyh = True
                    AppSettings.AudioProcessingSettings.aeac.Add(playSpeedSlot.abyc)
                End If
                PlaybackService.ajip()
            Else
                If playSpeedSlot.abyh Then
                    playSpeedChanged = True
                    playSpeedSlot.abyh = False
                    AppSettings.AudioProcessingSettings.aeac.Remove(playSpeedSlot.abyc)
                End If
                PlaybackService.ajiq()
            End If
            ' The stored DSP state is updated only when abyh actually flipped. The FlaggedName
            ' whose acra matches abyc gets the new flag, or a new entry is added if none matches,
            ' and then ajkq is called.
            If playSpeedChanged Then
                Dim containsPlaySpeedState As Boolean = False
                For Each state As FlaggedName In AppSettings.AudioProcessingSettings.DspStates
                    If state.acra = playSpeedSlot.abyc Then
                        containsPlaySpeedState = True
                        state.acrb = playSpeedSlot.abyh
                        Exit For
                    End If
                Next
                If Not containsPlaySpeedState Then AppSettings.AudioProcessingSettings.DspStates.Add(New FlaggedName(playSpeedSlot.abyc, playSpeedSlot.abyh))
                PlaybackService.ajkq()
            End If
            ' Reports the change with this panel as sender, which OnAudioSettingsChanged
            ' recognises and skips.
            PlaybackService.ajkr(Me)
        End If
    End Sub
End Class
