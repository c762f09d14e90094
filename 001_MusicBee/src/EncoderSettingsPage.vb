' Shows, edits and saves the encoder settings for each audio format. Each format has a row of
' controls in encoderControls: the enable checkbox at index 0, the encoder path at 1 and four
' preset argument boxes at 4–7. A row longer than eight also has an option checkbox at 8 and extra
' argument boxes at 10 and 11. WMA uses four pairs of mode and quality combo boxes instead.
' ShowEncoder and ShowRateMode push a TrackInfo into the controls, and Execute reads them back
' through StoreEncoder and StorePreset into a new CodecLookup.rdl list that it passes to
' TagReader.gew.
#Region "Imports"

Imports System.ComponentModel
Imports System.Threading

#End Region

Partial Friend NotInheritable Class EncoderSettingsPage

#Region "Fields"

    ''' <summary>
    ''' When False, EncoderEnabledChanged skips the path check; ShowEncoder and
    ''' EncoderPathValidating check the path regardless.
    ''' </summary>
    Private ReadOnly validateEncoders As Boolean
    ''' <summary>
    ''' Keyed by format, and each row is indexed by position. Indexes 0, 1 and 4–7 are always read,
    ''' so every row needs them. A row longer than eight must reach index 11, because 8, 10 and 11
    ''' are then read as well.
    ''' </summary>
    Private ReadOnly encoderControls As Dictionary(Of AudioFormat, TooltipControl())
    Private ReadOnly wmaEnabledCheckBox As CheckBoxControl2
    Private ReadOnly wmaDefaultsButton As MessageButton
    Private ReadOnly wmaHeaderLabel As TextLabel
    Private ReadOnly wmaModeLabel As TextLabel
    Private ReadOnly smallSizeLabel As TextLabel
    Private ReadOnly smallSizeModeComboBox As ComboBoxControl
    Private ReadOnly smallSizeQualityComboBox As ComboBoxControl
    Private ReadOnly portableLabel As TextLabel
    Private ReadOnly portableModeComboBox As ComboBoxControl
    Private ReadOnly portableQualityComboBox As ComboBoxControl
    Private ReadOnly highQualityLabel As TextLabel
    Private ReadOnly highQualityModeComboBox As ComboBoxControl
    Private ReadOnly highQualityQualityComboBox As ComboBoxControl
    Private ReadOnly archivingLabel As TextLabel
    Private ReadOnly archivingModeComboBox As ComboBoxControl
    Private ReadOnly archivingQualityComboBox As ComboBoxControl
    ''' <summary>
    ''' Source list for the WMA quality combos. RateModeChanged filters it by rate mode, and
    ''' WmaEnabledChanged refuses to enable WMA when it is Nothing or empty.
    ''' </summary>
    Private ReadOnly wmaFormats As IList(Of AudioFormatInfo)

#End Region

    ''' <summary>
    ''' CodecLookup.rdl is replaced on every call, so earlier entries are dropped. The nine listed
    ''' formats are added in order, and the WMA entry is appended last before the list goes to
    ''' TagReader.gew.
    ''' </summary>
    Public Overrides Sub Execute()
        ' On invalid text TryParse stores 0, so both '' and 'four' save a thread count of 0.
        Integer.TryParse(threadCountTextBox.Text, AppSettings2.EncodingThreadCount)
        ' The selected index is cast straight to ThreadPriority, so the combo's item order must
        ' follow that enum's values.
        AppSettings2.EncodingPriority = CType(priorityComboBox.aoie, ThreadPriority)
        CodecLookup.rdl = New List(Of TrackInfo)()
        Dim wmaInfo As TrackInfo
        For Each format As AudioFormat In New AudioFormat() {AudioFormat.Mp3, AudioFormat.Aac, AudioFormat.Ogg, AudioFormat.Mpc, AudioFormat.Opus, AudioFormat.Flac, AudioFormat.WavPack, AudioFormat.Alac, AudioFormat.Tak}
            ' The TagReader.gfw result decides whether StoreEncoder reads the row's extra controls
            ' at 8, 10 and 11.
            StoreEncoder(format, TagReader.gfw(format))
        Next
        ' The WMA checkbox state goes into IsLossless, the same field StoreEncoder fills from each
        ' row's enable checkbox.
        wmaInfo = New TrackInfo() With {.Codec = AudioFormat.Wma, .IsLossless = wmaEnabledCheckBox.Checked}
        ' A quality combo with no selection gives Nothing, and StorePreset then leaves that preset
        ' unset.
        StorePreset(wmaInfo, EncodingPreset.SmallSize, DirectCast(smallSizeQualityComboBox.aoif, AudioFormatInfo))
        StorePreset(wmaInfo, EncodingPreset.Portable, DirectCast(portableQualityComboBox.aoif, AudioFormatInfo))
        StorePreset(wmaInfo, EncodingPreset.HighQuality, DirectCast(highQualityQualityComboBox.aoif, AudioFormatInfo))
        StorePreset(wmaInfo, EncodingPreset.Archiving, DirectCast(archivingQualityComboBox.aoif, AudioFormatInfo))
        CodecLookup.rdl.Add(wmaInfo)
        TagReader.gew(CodecLookup.rdl)
    End Sub

    ''' <summary>
    ''' Loads one format's settings into its row and sets each control's enabled state from the
    ''' enabled argument. The path is validated straight away, so the error marker matches the path
    ''' shown.
    ''' </summary>
    Private Sub ShowEncoder(ByVal info As TrackInfo, ByVal enabled As Boolean)
        Dim row As TooltipControl() = encoderControls(info.Codec)
        row(1).Text = CStr(info.agag)
        row(1).EnabledFlag = enabled
        ValidateEncoderPath(enabled, row(1))
        DirectCast(row(0), CheckBoxControl2).Checked = enabled
        row(4).Text = info.GetTagValue(EncodingPreset.SmallSize)
        row(4).EnabledFlag = enabled
        row(5).Text = info.GetTagValue(EncodingPreset.Portable)
        row(5).EnabledFlag = enabled
        row(6).Text = info.GetTagValue(EncodingPreset.HighQuality)
        row(6).EnabledFlag = enabled
        row(7).Text = info.GetTagValue(EncodingPreset.Archiving)
        row(7).EnabledFlag = enabled
        ' For rows with the extra option, boxes 10 and 11 are enabled only when the row is enabled
        ' and info.IsModified is set. For example, an enabled row with IsModified False shows both
        ' boxes disabled.
        If row.Length > 8 Then
            DirectCast(row(8), CheckBoxControl2).Checked = info.IsModified
            row(8).EnabledFlag = enabled
            enabled = enabled AndAlso info.IsModified
            row(10).Text = info.GetTagExtra(EncodingPreset.Portable)
            row(10).EnabledFlag = enabled
            row(11).Text = info.GetTagExtra(EncodingPreset.Archiving)
            row(11).EnabledFlag = enabled
        End If
    End Sub

    ''' <summary>
    ''' Refills the mode combo with Constant then Variable, so index 0 means constant and 1 means
    ''' variable; RateModeChanged uses the same mapping.
    ''' </summary>
    Private Sub ShowRateMode(ByVal modeComboBox As ComboBoxControl, ByVal qualityComboBox As ComboBoxControl, ByVal info As TrackInfo, ByVal preset As EncodingPreset)
        modeComboBox.slu(New String() {Localiser.GetText("Sys.msg.Constant", "Constant"), Localiser.GetText("Sys.msg.Variable", "Variable")})
        ' Requires FindTag to return an AudioFormatInfo for the preset. It is kept in the quality
        ' combo's Tag so that RateModeChanged can reselect it after refiltering.
        Dim formatInfo As AudioFormatInfo = DirectCast(info.FindTag(preset), AudioFormatInfo)
        qualityComboBox.Tag = formatInfo
        If formatInfo.BitrateMode = BitrateKind.Constant Then
            modeComboBox.aoie = 0
        Else
            modeComboBox.aoie = 1
        End If
    End Sub

    ''' <summary>
    ''' Builds one TrackInfo from the format's row and appends it to CodecLookup.rdl, so Execute
    ''' must create the list before the first call.
    ''' </summary>
    Private Sub StoreEncoder(ByVal format As AudioFormat, ByVal hasLossyWav As Boolean)
        Dim info As New TrackInfo() With {.Codec = format}
        Dim row As TooltipControl() = encoderControls(format)
        info.IsLossless = DirectCast(row(0), CheckBoxControl2).Checked
        info.agag = CType(row(1).Text, FilePath2)
        Dim portableExtra As String
        Dim archivingExtra As String
        ' With the extra option, only the Portable and Archiving presets are written, each with
        ' the extra arguments from boxes 10 and 11, and SmallSize and HighQuality are not set.
        ' Without it, all four presets are written with no extra arguments.
        If hasLossyWav Then
            info.IsModified = DirectCast(row(8), CheckBoxControl2).Checked
            portableExtra = row(10).Text
            archivingExtra = row(11).Text
        Else
            portableExtra = Nothing
            archivingExtra = Nothing
            info.SetTagValue(EncodingPreset.SmallSize, row(4).Text, Nothing)
            info.SetTagValue(EncodingPreset.HighQuality, row(6).Text, Nothing)
        End If
        info.SetTagValue(EncodingPreset.Portable, row(5).Text, portableExtra)
        info.SetTagValue(EncodingPreset.Archiving, row(7).Text, archivingExtra)
        CodecLookup.rdl.Add(info)
    End Sub

    ''' <summary>
    ''' Copies the five properties of the selected WMA format onto the preset; a Nothing selection
    ''' leaves the preset untouched.
    ''' </summary>
    Private Sub StorePreset(ByVal info As TrackInfo, ByVal preset As EncodingPreset, ByVal formatInfo As AudioFormatInfo)
        If formatInfo IsNot Nothing Then
            info.SetTagDetails(preset, formatInfo.rda, formatInfo.BitrateMode, formatInfo.Quality, formatInfo.SampleRate, formatInfo.ChannelMode)
        End If
    End Sub

    Private Sub EncoderEnabledChanged(ByVal sender As Object, ByVal e As EventArgs)
        SetDirty(True)
        ' The sender's Tag holds the format key that finds its row.
        Dim format As AudioFormat = CType(DirectCast(sender, TooltipControl).Tag, AudioFormat)
        Dim row As TooltipControl() = encoderControls(format)
        Dim enabled As Boolean = DirectCast(row(0), CheckBoxControl2).Checked
        row(1).EnabledFlag = enabled
        DirectCast(row(1), TextBoxControl).ajxr.EnabledFlag = enabled
        row(4).EnabledFlag = enabled
        row(5).EnabledFlag = enabled
        row(6).EnabledFlag = enabled
        row(7).EnabledFlag = enabled
        If row.Length > 8 Then
            row(8).EnabledFlag = enabled
            ' The extra argument boxes need both the row and its option checkbox on. For example,
            ' a row that is enabled but has the option unchecked keeps 10 and 11 disabled.
            Dim lossyEnabled As Boolean = enabled AndAlso DirectCast(row(8), CheckBoxControl2).Checked
            row(10).EnabledFlag = lossyEnabled
            row(11).EnabledFlag = lossyEnabled
        End If
        If validateEncoders Then
            ValidateEncoderPath(enabled, row(1))
        End If
    End Sub

    ''' <summary>
    ''' Redisplays the settings returned by TagReader.gga for this format while keeping the current
    ''' enable state. Nothing is stored until Execute runs.
    ''' </summary>
    Private Sub RestoreDefaults(ByVal sender As Object, ByVal e As EventArgs)
        SetDirty(True)
        Dim format As AudioFormat = CType(DirectCast(sender, TooltipControl).Tag, AudioFormat)
        ShowEncoder(TagReader.gga(format), DirectCast(encoderControls(format)(0), CheckBoxControl2).Checked)
    End Sub

    ''' <summary>
    ''' Handles a row's option checkbox. The helper check and the argument edits happen only when
    ''' the row itself is enabled.
    ''' </summary>
    Private Sub LossyWavCheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim checkBox As CheckBoxControl2 = DirectCast(sender, CheckBoxControl2)
        Dim format As AudioFormat = CType(checkBox.Tag, AudioFormat)
        Dim row As TooltipControl() = encoderControls(format)
        Dim enabled As Boolean = DirectCast(row(0), CheckBoxControl2).Checked
        If enabled Then
            ' If the helper executable is missing from the application folder, the checkbox is
            ' cleared again and an error is shown, so the option cannot stay on without it.
            If Not FileServices.FileServices.FileService.ypv(TempFiles.ResolveFile(CType(AppEnvironment.adil, FolderPath), "lossyWAV.exe")) Then
                checkBox.Checked = False
                MessageDialog.ShowError(String.Format("You need have lossyWAV.exe in the MusicBee application folder: '{0}'", AppEnvironment.adil))
            Else
                ' Prepends a 512 block size to the Portable (5) and Archiving (7) arguments unless
                ' a block-size switch is already there. For example, FLAC '-8' becomes '-b 512
                ' -8', while '-b 1024 -8' is left alone. Other formats are not touched.
                Select Case format
                    Case AudioFormat.Flac
                        If row(5).Text.IndexOf("-b ", StringComparison.Ordinal) = -1 Then
                            row(5).Text = "-b 512 " & row(5).Text
                        End If
                        If row(7).Text.IndexOf("-b ", StringComparison.Ordinal) = -1 Then
                            row(7).Text = "-b 512 " & row(7).Text
                        End If
                    Case AudioFormat.WavPack
                        If row(5).Text.IndexOf("--blocksize", StringComparison.Ordinal) = -1 Then
                            row(5).Text = "--blocksize=512 " & row(5).Text
                        End If
                        If row(7).Text.IndexOf("--blocksize", StringComparison.Ordinal) = -1 Then
                            row(7).Text = "--blocksize=512 " & row(7).Text
                        End If
                End Select
            End If
        End If
        ' Uses the checkbox state after any reset above, so a failed helper check leaves boxes 10
        ' and 11 disabled.
        enabled = enabled AndAlso checkBox.Checked
        row(10).EnabledFlag = enabled
        row(11).EnabledFlag = enabled
    End Sub

    ''' <summary>
    ''' Opens the external help page through Browser.pyy.
    ''' </summary>
    Private Sub LossyWavLinkClicked(ByVal sender As Object, ByVal e As EventArgs)
        Browser.pyy(CType("http://wiki.hydrogenaudio.org/index.php?title=LossyWAV", FilePath2), False)
    End Sub

    Private Sub SettingChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        SetDirty(True)
    End Sub

    ''' <summary>
    ''' Checks the path box against its row's enable state when focus leaves it. The event is never
    ''' cancelled, so focus can move on while the error marker stays.
    ''' </summary>
    Private Sub EncoderPathValidating(ByVal sender As Object, ByVal e As CancelEventArgs)
        Dim textBox As TextBoxControl = DirectCast(sender, TextBoxControl)
        Dim format As AudioFormat = CType(textBox.Tag, AudioFormat)
        Dim row As TooltipControl() = encoderControls(format)
        ValidateEncoderPath(DirectCast(row(0), CheckBoxControl2).Checked, textBox)
    End Sub

    ''' <summary>
    ''' The error is cleared when the row is disabled or TempFiles.ResolveCodec resolves the text to
    ''' a non-empty result. Otherwise the box gets the install hint. An empty string passed to
    ''' SetError removes the marker.
    ''' </summary>
    Private Sub ValidateEncoderPath(ByVal enabled As Boolean, ByVal target As TooltipControl)
        If Not enabled OrElse Not TempFiles.ResolveCodec(target.Text, True).IsEmpty() Then
            inputErrorProvider.SetError(DirectCast(target, Control), "")
            Return
        End If
        inputErrorProvider.SetError(DirectCast(target, Control), Localiser.GetText("Sys.msg.Utltep", "Encoder not installed - see 'Encoder Pack' in the MusicBee ADD-ONS page"))
    End Sub

    ''' <summary>
    ''' The dialog opens in the application's Codec folder.
    ''' </summary>
    Private Sub BrowseForEncoder(ByVal sender As Object, ByVal e As EventArgs)
        Dim format As AudioFormat = CType(DirectCast(sender, TooltipControl).Tag, AudioFormat)
        Dim row As TooltipControl() = encoderControls(format)

        Using dialog As New OpenFileDialog()
            dialog.Filter = "Programs (*.exe)|*.exe"
            dialog.DefaultExt = ".exe"
            dialog.FilterIndex = 0
            dialog.InitialDirectory = CStr(FolderPath.acpw(AppEnvironment.adil, "Codec"))
            If dialog.ShowDialog(Me.ParentForm) = DialogResult.OK Then
                Dim encoderPath As New FilePath2(dialog.FileName)
                ' A case-insensitive prefix match on the raw path. For example, with an initial
                ' directory of 'C:\App\Codec', choosing 'c:\app\codec\enc.exe' stores just
                ' 'enc.exe', while a file elsewhere keeps its full path.
                If encoderPath.GetRaw().StartsWith(dialog.InitialDirectory, StringComparison.OrdinalIgnoreCase) Then
                    encoderPath = CType(encoderPath.GetFileName(), FilePath2)
                End If
                row(1).Text = CStr(encoderPath)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Turning WMA on is refused, and the checkbox is cleared, when no WMA formats are available.
    ''' All eight combos then follow the final state.
    ''' </summary>
    Private Sub WmaEnabledChanged(ByVal sender As Object, ByVal e As EventArgs)
        SetDirty(True)
        Dim enabled As Boolean = wmaEnabledCheckBox.Checked
        If enabled Then
            If wmaFormats Is Nothing OrElse wmaFormats.Count = 0 Then
                enabled = False
                wmaEnabledCheckBox.Checked = False
            End If
        End If
        smallSizeModeComboBox.EnabledFlag = enabled
        smallSizeQualityComboBox.EnabledFlag = enabled
        portableModeComboBox.EnabledFlag = enabled
        portableQualityComboBox.EnabledFlag = enabled
        highQualityModeComboBox.EnabledFlag = enabled
        highQualityQualityComboBox.EnabledFlag = enabled
        archivingModeComboBox.EnabledFlag = enabled
        archivingQualityComboBox.EnabledFlag = enabled
    End Sub

    ''' <summary>
    ''' Finds the quality combo paired with the sender; any sender other than the first three mode
    ''' combos is treated as the archiving one.
    ''' </summary>
    Private Sub RateModeChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim qualityComboBox As ComboBoxControl
        Dim selectedFormat As AudioFormatInfo
        Dim index As Integer
        Dim candidate As AudioFormatInfo
        Dim modeComboBox As ComboBoxControl = DirectCast(sender, ComboBoxControl)
        If modeComboBox Is smallSizeModeComboBox Then
            qualityComboBox = smallSizeQualityComboBox
        ElseIf modeComboBox Is portableModeComboBox Then
            qualityComboBox = portableQualityComboBox
        ElseIf modeComboBox Is highQualityModeComboBox Then
            qualityComboBox = highQualityQualityComboBox
        Else
            qualityComboBox = archivingQualityComboBox
        End If
        ' The refill sits between slq and slr, with sls called first. Only formats whose
        ' BitrateMode matches the mode index (0 constant, 1 variable) are added back.
        qualityComboBox.slq()
        qualityComboBox.sls()
        For Each formatInfo As AudioFormatInfo In wmaFormats
            If modeComboBox.aoie = 0 Then
                If formatInfo.BitrateMode = BitrateKind.Constant Then
                    qualityComboBox.slt(formatInfo)
                End If
            ElseIf formatInfo.BitrateMode = BitrateKind.Variable Then
                qualityComboBox.slt(formatInfo)
            End If
        Next
        ' Tries to reselect the format that ShowRateMode stored in Tag, matching on all five
        ' properties. If none matches, for example after switching a constant format to variable,
        ' index 0 stays selected.
        selectedFormat = DirectCast(qualityComboBox.Tag, AudioFormatInfo)
        qualityComboBox.aoie = 0
        For index = 0 To qualityComboBox.sld() - 1
            candidate = DirectCast(qualityComboBox(index), AudioFormatInfo)
            If candidate.rda = selectedFormat.rda AndAlso candidate.BitrateMode = selectedFormat.BitrateMode AndAlso candidate.Quality = selectedFormat.Quality AndAlso candidate.SampleRate = selectedFormat.SampleRate AndAlso candidate.ChannelMode = selectedFormat.ChannelMode Then
                qualityComboBox.aoie = index
                Exit For
            End If
        Next
        qualityComboBox.slr()
    End Sub

End Class
