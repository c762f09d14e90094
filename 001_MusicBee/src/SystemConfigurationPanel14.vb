' Builds the converter page of the system configuration dialog: the encoding thread count and
' priority, one generated block of controls for each external-encoder codec, and a block of WMA
' profile combo boxes. The constructor creates the codec controls in code and stores each codec's
' controls in converterSettingControls at fixed positions. It then fills them from the saved or
' default profiles. The event handlers use the codec held in each control's Tag to find that array
' again and keep enabled states and path errors in step. UpdateConfiguration reads every control
' back into new FileSupportProfile objects and hands the list to Media.File.SetOverrides.
' isLoadCompleted and the WMA Tag values make several steps depend on the order in which the
' constructor runs them.
Imports System.ComponentModel

Partial Friend NotInheritable Class SystemConfigurationPanel14
    Inherits Controls.SettingsPanel

    Public Sub New(ByVal parent As SystemConfigurationDialog)
        Me.parentDialog = parent
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Localisation.SetTranslatedValues("Sys", MyBase.Controls)
        ScaleToFont()

        ' The converter header and both warning lines use the theme's message highlight colour, so
        ' they stand out from the ordinary labels.
        convertersHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        converterWarning1.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        converterWarning2.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        converterWarningUrl.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        convertersHeader.Font = Fonts.Bold
        converterWarningUrl.Font = Fonts.Underline

        AddHandler converterWarningUrl.Click, AddressOf converterWarningUrl_Click

        ' Chains the thread controls left to right from the label: 2 px gap, count box, 18 px gap,
        ' priority label, 2 px gap, priority combo. For example, if encodingThreadsLabel.Right is
        ' 100, the count box starts at 102.
        encodeThreadCount.Left = encodingThreadsLabel.Right + 2
        encodingThreadPriorityLabel.Left = encodeThreadCount.Right + 18
        encodingThreadPriority.Left = encodingThreadPriorityLabel.Right + 2
        ' These four items occupy indexes 0 to 3, which are the numeric values of
        ' Threading.ThreadPriority Lowest, BelowNormal, Normal and AboveNormal. The setting is
        ' therefore cast straight to SelectedIndex here and back again in UpdateConfiguration.
        encodingThreadPriority.AddItems({
            Localisation.GetTranslation("Sys.msg.Lowest", "Lowest"),
            Localisation.GetTranslation("Sys.msg.BeNo", "Below Normal"),
            Localisation.GetTranslation("Sys.msg.Normal", "Normal"),
            Localisation.GetTranslation("Sys.msg.AbNo", "Above Normal")
        })
        encodeThreadCount.Text = Settings.EnvironmentConfiguration.EncodingThreadCount.ToString
        encodingThreadPriority.SelectedIndex = CInt(Settings.EnvironmentConfiguration.EncodingPriority)

        ' Layout is held until ResumeLayout at the end of the WMA setup, so adding dozens of
        ' generated controls does not relayout the panel each time.
        convertersPanel.SuspendLayout()
        ' One wheel notch scrolls two text-box heights plus 2 DPI-scaled pixels, roughly one
        ' parameter row pair.
        convertersPanel.ScrollMouseWheelIncrement = MusicBee.Controls.TextBox.DefaultHeight * 2 + Display.DpiScaledPx(2)

        ' Audio converter initialisation
        Dim y As Integer = 0
        Dim codecSettings As Media.FileSupportProfile = Nothing
        Dim baseTabIndex As Integer = 10
        For Each codec As Media.FileCodec In {
            Media.FileCodec.Mp3, Media.FileCodec.Aac, Media.FileCodec.Ogg, Media.FileCodec.Opus, Media.FileCodec.Mpc,
            Media.FileCodec.Flac, Media.FileCodec.Alac, Media.FileCodec.WavPack, Media.FileCodec.Tak}
            ' Lossless codecs get a lossyWav row and show only two parameter boxes; lossy codecs
            ' show all four parameter boxes.
            Dim losslessConverter As Boolean = Media.File.IsLosslessCodec(codec)
            ' The four parameter boxes are created before the branches because parameterControls
            ' needs them at fixed slots 4 to 7 whatever the codec kind.
            Dim smfisiParameter As New Controls.TextBox
            Dim podeParameter As New Controls.TextBox
            Dim hiquParameter As New Controls.TextBox
            Dim fiarParameter As New Controls.TextBox

            Dim enabledCheckbox As New Controls.CheckBox With {
                .Location = New Point(20, y + 1),
                .Text = String.Format(Localisation.GetTranslation("Sys.msg.0en", "{0} enabled"), codec.ToString.ToUpper),
                .Tag = codec, .TabIndex = baseTabIndex
                }
            enabledCheckbox.Initialise()

            Dim resetButton As New Controls.Button With {
                .Bounds = New Rectangle(374, y + 1, 70, 19),
                .Font = Fonts.Small, .Padding = New Padding(0),
                .Text = Localisation.GetTranslation("Sys.btn.Reset", "Reset"), .Tag = codec
                }

            Dim locationLabel As New Controls.Label With {
                .Location = New Point(39, y + 20),
                .Text = Localisation.GetTranslation("Sys.msg.enlo", "encoder location:")
                }
            locationLabel.Initialise()

            ' The 22-pixel right padding keeps the text clear of the box's right edge, where the
            ' selector button enabled further down sits.
            Dim locationTextbox As New Controls.TextBox With {
                .Bounds = New Rectangle(39, y + 36, 406, 19),
                .Padding = New Padding(2, 2, 22, 2), .TabIndex = baseTabIndex + 1, .Tag = codec
                }
            locationTextbox.Initialise()
            ' Slot layout that every handler relies on: 0 enabled checkbox, 1 location box, 2
            ' empty, 3 reset button, 4 small size, 5 standard/portable, 6 high quality, 7
            ' maximum/archiving. Lossless codecs append 8 lossyWav checkbox, 9 link label, 10
            ' portable lossyWav box and 11 archiving lossyWav box. Code tells the two kinds apart
            ' by Length > 8.
            Dim parameterControls As New List(Of Win32Control)(New Win32Control() {enabledCheckbox, locationTextbox, Nothing, resetButton, smfisiParameter, podeParameter, hiquParameter, fiarParameter})
            ' Puts the error icon to the left of the location box, in the block's left margin.
            errorProvider.SetIconAlignment(locationTextbox, ErrorIconAlignment.MiddleLeft)

            Dim parameterBoxWidth As Integer
            If losslessConverter Then
                ' Narrower boxes leave room for the lossyWav column: 140 + 205 + 5 places it at x
                ' = 350, just right of the visible parameter boxes.
                parameterBoxWidth = 205

                Dim lossyWavCheckbox As New Controls.CheckBox With {.Font = Fonts.Default,
                    .Text = Localisation.GetTranslation("Sys.msg.rfsu", "reduce file size using"),
                    .Location = New Point(39, y + 62), .Tag = codec}
                lossyWavCheckbox.Initialise()
                Dim lossyWavUrl As New Controls.Label With {.Location = New Point(lossyWavCheckbox.Right - 10, lossyWavCheckbox.Top),
                    .Cursor = Cursors.Hand, .Font = Fonts.Underline, .Text = "lossyWAV"}
                lossyWavUrl.Initialise()

                Dim lossyWAVLabel As New Controls.Label With {.Location = New Point(140 + parameterBoxWidth + 5, y + 22 + 60), .Text = "lossyWAV:"}
                lossyWAVLabel.Initialise()
                ' With y already raised by 22, these land at the block's y + 98 and y + 120, the
                ' same rows as the portable and archiving boxes after the two y -= 22 steps below.
                ' Each lossyWav box therefore sits beside the parameter it pairs with.
                Dim lossyWAVParameter As New Controls.TextBox With {.Bounds = New Rectangle(140 + parameterBoxWidth + 5, y + 22 + 76, 95, 19), .TabIndex = baseTabIndex + 4}
                lossyWAVParameter.Initialise()

                Dim lossyWAVParameterDecompress As New Controls.TextBox With {.Bounds = New Rectangle(140 + parameterBoxWidth + 5, y + 22 + 98, 95, 19), .TabIndex = baseTabIndex + 6}
                lossyWAVParameterDecompress.Initialise()

                convertersPanel.Controls.AddRange(New Win32Control() {lossyWavCheckbox, lossyWavUrl, lossyWAVParameter, lossyWAVParameterDecompress, lossyWAVLabel})

                AddHandler lossyWavCheckbox.Click, AddressOf converterLossyWav_Click
                AddHandler lossyWavUrl.Click, AddressOf converterLossyWavUrl_Click

                parameterControls.AddRange(New Win32Control() {lossyWavCheckbox, lossyWavUrl, lossyWAVParameter, lossyWAVParameterDecompress})
                ' Pushes the following rows down one row to make space for the lossyWav checkbox
                ' line; the two later y -= 22 steps take this back.
                y += 22
            Else
                parameterBoxWidth = 305
            End If

            Dim paramsLabel As New Controls.Label With {.Location = New Point(140, y + 60), .Text = Localisation.GetTranslation("Sys.msg.enpa", "encoding parameters:")}
            paramsLabel.Initialise()

            ' The small-size row is laid out for both kinds but hidden for lossless codecs, which
            ' do not use that category.
            Dim smfisiLabel As New Controls.Label With {.Location = New Point(39, y + 78), .Visible = Not losslessConverter}
            smfisiLabel.Initialise()

            smfisiParameter.Bounds = New Rectangle(140, y + 76, parameterBoxWidth, 19)
            smfisiParameter.TabIndex = baseTabIndex + 2
            smfisiParameter.Initialise()
            smfisiParameter.Visible = Not losslessConverter

            ' For lossless codecs, y -= 22 moves the portable row up into the hidden small-size
            ' row. Its label becomes "max. compression" rather than "standard quality".
            Dim pode As New Controls.Label
            If losslessConverter Then
                y -= 22
                pode.Text = Localisation.GetTranslation("Sys.msg.maxcompr", "max. compression:")
            Else
                smfisiLabel.Text = Localisation.GetTranslation("Sys.msg.smfisi", "small file size:")
                pode.Text = Localisation.GetTranslation("Sys.msg.pode", "standard quality:")
            End If
            pode.Location = New Point(39, y + 100)
            pode.Initialise()

            podeParameter.Bounds = New Rectangle(140, y + 98, parameterBoxWidth, 19)
            podeParameter.TabIndex = baseTabIndex + 3
            podeParameter.Initialise()

            Dim hiquLabel As New Controls.Label With {.Location = New Point(39, y + 122), .Visible = Not losslessConverter}
            hiquLabel.Initialise()

            ' A second y -= 22 for lossless codecs moves the archiving row up over the hidden
            ' high-quality row. Trace from block top t: the lossless visible rows are at t+98 and
            ' t+120, while the lossy rows are t+76, t+98, t+120 and t+142.
            Dim fiar As New Controls.Label
            If losslessConverter Then
                y -= 22
                fiar.Text = Localisation.GetTranslation("Sys.msg.stdcompr", "std. compression:")
            Else
                hiquLabel.Text = Localisation.GetTranslation("Sys.msg.hiqu", "high quality:")
                fiar.Text = Localisation.GetTranslation("Sys.msg.fiar", "maximum quality:")
            End If

            hiquParameter.Bounds = New Rectangle(140, y + 120, parameterBoxWidth, 19)
            hiquParameter.TabIndex = baseTabIndex + 4
            hiquParameter.Visible = Not losslessConverter
            hiquParameter.Initialise()

            fiar.Location = New Point(39, y + 144)
            fiar.Initialise()

            fiarParameter.Bounds = New Rectangle(140, y + 142, parameterBoxWidth, 19)
            fiarParameter.TabIndex = baseTabIndex + 5
            fiarParameter.Initialise()

            ' The separator closes the block at y + 176. For a lossless codec y ends at t - 22
            ' here, so the line sits at t + 154.
            Dim separatorLine As New Controls.Line With {.Bounds = New Rectangle(12, y + 176, 440, 1)}
            separatorLine.Initialise()

            convertersPanel.Controls.AddRange(New Win32Control() {
                separatorLine, fiarParameter, fiar, hiquParameter, hiquLabel, podeParameter, pode, smfisiParameter,
                smfisiLabel, locationTextbox, paramsLabel, locationLabel, resetButton, enabledCheckbox})

            ' Handlers are attached before SetConverterParameters runs, so its Checked assignment
            ' can already raise converterEnabled_CheckedChanged when the value changes.
            AddHandler enabledCheckbox.CheckedChanged, AddressOf converterEnabled_CheckedChanged
            AddHandler resetButton.Click, AddressOf converterResetButton_Click
            AddHandler locationTextbox.TextChanged, AddressOf converterLocation_TextChanged
            AddHandler locationTextbox.Validating, AddressOf converterLocation_Validating
            ' The selector button gets the codec Tag too, because converterLocationSelector_Click
            ' only receives the button as sender.
            locationTextbox.EnableSelectorButton(AddressOf converterLocationSelector_Click)
            locationTextbox.Selector.Tag = codec
            resetButton.Initialise()

            ' Must be registered before SetConverterParameters, which looks the codec up in this
            ' dictionary and would throw if the entry were missing.
            converterSettingControls.Add(codec, parameterControls.ToArray)
            ' Falls back to the default profile when no saved settings exist for the codec. If
            ' that is Nothing too, the controls stay blank.
            If Not Settings.FileConversionSettings.TryGetValue(codec, codecSettings) Then
                codecSettings = Media.File.GetProfile(codec)
            End If
            If codecSettings IsNot Nothing Then SetConverterParameters(codecSettings, codecSettings.Enabled)
            ' A lossy block advances 187 px. A lossless block's net y change is +22 - 22 - 22 +
            ' 187 = 165 px, matching its shorter height.
            y += 187
            baseTabIndex += 10
        Next

        ' The WMA controls are ReadOnly fields, so they can only be created here in the
        ' constructor; InitialiseWmaConverterControls then positions them.
        converterWmaEnabled = New Controls.CheckBox()
        converterWmaResetButton = New Controls.Button()
        converterWmaBitrateParamLabel = New Controls.Label()
        converterWmaBitrateTypeLabel = New Controls.Label()
        converterWmaSmallSizeLabel = New Controls.Label()
        converterWmaSmallSizeType = New Controls.ComboBox()
        converterWmaSmallSizeType.MouseWheelMustBeFocused = True
        converterWmaSmallSizeParam = New Controls.ComboBox()
        converterWmaSmallSizeParam.MouseWheelMustBeFocused = True
        converterWmaPortableLabel = New Controls.Label()
        converterWmaPortableType = New Controls.ComboBox()
        converterWmaPortableType.MouseWheelMustBeFocused = True
        converterWmaPortableParam = New Controls.ComboBox()
        converterWmaPortableParam.MouseWheelMustBeFocused = True
        converterWmaHighQualityLabel = New Controls.Label()
        converterWmaHighQualityType = New Controls.ComboBox()
        converterWmaHighQualityType.MouseWheelMustBeFocused = True
        converterWmaHighQualityParam = New Controls.ComboBox()
        converterWmaHighQualityParam.MouseWheelMustBeFocused = True
        converterWmaArchivingLabel = New Controls.Label()
        converterWmaArchivingType = New Controls.ComboBox()
        converterWmaArchivingType.MouseWheelMustBeFocused = True
        converterWmaArchivingParam = New Controls.ComboBox()
        converterWmaArchivingParam.MouseWheelMustBeFocused = True

        ' These handlers are wired before InitialiseWmaConverterControls and
        ' SetWmaConverterParameters, so the property changes those methods make run the handlers
        ' straight away.
        AddHandler converterWmaEnabled.CheckedChanged, AddressOf converterWmaEnabled_CheckedChanged
        AddHandler converterWmaResetButton.Click, AddressOf converterWmaResetButton_Click
        AddHandler converterWmaSmallSizeType.SelectedIndexChanged, AddressOf converterWmaType_SelectedIndexChanged
        AddHandler converterWmaPortableType.SelectedIndexChanged, AddressOf converterWmaType_SelectedIndexChanged
        AddHandler converterWmaHighQualityType.SelectedIndexChanged, AddressOf converterWmaType_SelectedIndexChanged
        AddHandler converterWmaArchivingType.SelectedIndexChanged, AddressOf converterWmaType_SelectedIndexChanged

        ' After nine codecs baseTabIndex is 100, so index 10 gives the WMA block tab stops
        ' starting at 100, after all codec blocks. y is the top for the WMA block.
        InitialiseWmaConverterControls(baseTabIndex \ 10, y)
        ' Control positions above are in unscaled pixels; the panel is scaled to the current font
        ' only after every control has been added.
        MusicBee.Controls.Panel.ScaleControlsToFont(convertersPanel.Controls)
        ' Sets the scroll range to end at the lowest WMA control, the last row of the page.
        convertersPanel.AutoScrollHeight = converterWmaArchivingParam.Bottom
        converterWarningUrl.Left = converterWarning2.Right

        convertersPanel.ResumeLayout()

        Dim wmaCodecSettings As Media.FileSupportProfile = Nothing
        ' Uses the default WMA profile both when nothing is saved and when the saved profile has
        ' no encoding profiles, since SetWmaConverterParameters needs a profile per category.
        If Not Settings.FileConversionSettings.TryGetValue(Media.FileCodec.Wma, wmaCodecSettings) OrElse wmaCodecSettings.EncodingProfiles.Count = 0 Then
            wmaCodecSettings = Media.File.GetProfile(Media.FileCodec.Wma)
        End If
        ' Profiles are loaded before the Set calls on purpose: setting each type combo's index
        ' raises converterWmaType_SelectedIndexChanged, which fills the parameter combo from
        ' wmaEncodingProfiles.
        Try
            wmaEncodingProfiles = Media.File.GetWmaEncodingProfiles
            converterWmaEnabled.Checked = wmaCodecSettings.Enabled
            SetWmaConverterParameters(converterWmaSmallSizeType, converterWmaSmallSizeParam, wmaCodecSettings, Media.FileEncodingCategory.SmallSize)
            SetWmaConverterParameters(converterWmaPortableType, converterWmaPortableParam, wmaCodecSettings, Media.FileEncodingCategory.Portable)
            SetWmaConverterParameters(converterWmaHighQualityType, converterWmaHighQualityParam, wmaCodecSettings, Media.FileEncodingCategory.HighQuality)
            SetWmaConverterParameters(converterWmaArchivingType, converterWmaArchivingParam, wmaCodecSettings, Media.FileEncodingCategory.Archiving)
        Catch ex As Exception
            ' On any failure the list becomes empty and WMA stays unchecked.
            ' converterWmaEnabled_CheckedChanged then refuses to check it while the list is empty.
            wmaEncodingProfiles = New List(Of Media.CustomEncodingProfile)
            converterWmaEnabled.Checked = False
        End Try

        ' From here on, converterEnabled_CheckedChanged also checks the encoder path; during
        ' construction SetConverterParameters handles that itself.
        isLoadCompleted = True
    End Sub

    ''' <summary>
    ''' Owning configuration dialog passed to the constructor.
    ''' </summary>
    Private ReadOnly parentDialog As SystemConfigurationDialog
    Private isLoadCompleted As Boolean
    ''' <summary>
    ''' Per codec, the control array in the slot layout built by the constructor; every handler
    ''' finds its controls here through the codec Tag.
    ''' </summary>
    Private ReadOnly converterSettingControls As New Dictionary(Of Media.FileCodec, Win32Control())

    ''' <summary>
    ''' Writes the page back to settings. The override list is rebuilt from scratch, so it holds
    ''' exactly one profile for each of the nine codecs plus WMA.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration()
        ' On unparsable text TryParse writes 0 to its out argument, and VB copies that back into
        ' the property passed ByRef.
        Integer.TryParse(encodeThreadCount.Text, Settings.EnvironmentConfiguration.EncodingThreadCount)
        Settings.EnvironmentConfiguration.EncodingPriority = CType(encodingThreadPriority.SelectedIndex, Threading.ThreadPriority)

        Settings.FileConversionSettings.ConverterOverrides = New List(Of Media.FileSupportProfile)
        ' Order here does not have to match the constructor; profiles are looked up by codec.
        For Each codec As Media.FileCodec In {
            Media.FileCodec.Mp3, Media.FileCodec.Aac, Media.FileCodec.Ogg, Media.FileCodec.Mpc, Media.FileCodec.Opus,
            Media.FileCodec.Flac, Media.FileCodec.WavPack, Media.FileCodec.Alac, Media.FileCodec.Tak}
            SaveFileConverterProfile(codec, Media.File.IsLosslessCodec(codec))
        Next
        ' For each WMA category, the selected item of the parameter combo is saved; a category
        ' whose combo has no selection is left unset.
        Dim wmaProfile As New Media.FileSupportProfile With {.Codec = Media.FileCodec.Wma, .Enabled = converterWmaEnabled.Checked}
        SaveWmaConverterParameters(wmaProfile, Media.FileEncodingCategory.SmallSize, CType(converterWmaSmallSizeParam.SelectedItem, Media.CustomEncodingProfile))
        SaveWmaConverterParameters(wmaProfile, Media.FileEncodingCategory.Portable, CType(converterWmaPortableParam.SelectedItem, Media.CustomEncodingProfile))
        SaveWmaConverterParameters(wmaProfile, Media.FileEncodingCategory.HighQuality, CType(converterWmaHighQualityParam.SelectedItem, Media.CustomEncodingProfile))
        SaveWmaConverterParameters(wmaProfile, Media.FileEncodingCategory.Archiving, CType(converterWmaArchivingParam.SelectedItem, Media.CustomEncodingProfile))
        Settings.FileConversionSettings.ConverterOverrides.Add(wmaProfile)

        ' Pushes the rebuilt overrides to Media.File.
        Media.File.SetOverrides(Settings.FileConversionSettings.ConverterOverrides)
    End Sub

#Region " File Converter settings - other codecs "
    ''' <summary>
    ''' Fills a codec's controls from a profile and sets every slot's Enabled state from the enabled
    ''' argument rather than from profile.Enabled. This lets the reset button apply factory values
    ''' while keeping the user's current on/off choice.
    ''' </summary>
    Private Sub SetConverterParameters(profile As Media.FileSupportProfile, enabled As Boolean)
        Dim codecControls() As Win32Control = converterSettingControls(profile.Codec)
        codecControls(1).Text = CStr(profile.EncoderExePath) ' location
        codecControls(1).Enabled = enabled ' location
        ' Called before the checkbox is set so the path error shows during construction, when
        ' converterEnabled_CheckedChanged skips validation.
        ValidateEncoderPath(enabled, codecControls(1))
        ' When this changes the value, converterEnabled_CheckedChanged runs and also updates the
        ' selector button, which this method does not touch.
        DirectCast(codecControls(0), Controls.CheckBox).Checked = enabled ' enabled
        codecControls(4).Text = profile.GetEncodingParameters(Media.FileEncodingCategory.SmallSize) ' smfiso
        codecControls(4).Enabled = enabled ' smfiso
        codecControls(5).Text = profile.GetEncodingParameters(Media.FileEncodingCategory.Portable) ' pode
        codecControls(5).Enabled = enabled ' pode
        codecControls(6).Text = profile.GetEncodingParameters(Media.FileEncodingCategory.HighQuality) ' hiqu
        codecControls(6).Enabled = enabled ' hiqu
        codecControls(7).Text = profile.GetEncodingParameters(Media.FileEncodingCategory.Archiving) ' fiar
        codecControls(7).Enabled = enabled ' fiar
        ' Only lossless codecs have slots 8 to 11.
        If codecControls.Length > 8 Then
            DirectCast(codecControls(8), Controls.CheckBox).Checked = profile.LossyWavEnabled
            codecControls(8).Enabled = enabled
            ' The two lossyWav boxes are editable only when the codec is enabled and lossyWav is
            ' switched on.
            enabled = enabled AndAlso profile.LossyWavEnabled
            ' Slot 10 holds the portable lossyWav parameters and slot 11 the archiving ones,
            ' matching SaveFileConverterProfile.
            codecControls(10).Text = profile.GetLossyWavParameters(Media.FileEncodingCategory.Portable)
            codecControls(10).Enabled = enabled
            codecControls(11).Text = profile.GetLossyWavParameters(Media.FileEncodingCategory.Archiving)
            codecControls(11).Enabled = enabled
        End If
    End Sub

    ''' <summary>
    ''' Builds a new profile from the codec's controls and appends it to ConverterOverrides, which
    ''' UpdateConfiguration has just reset.
    ''' </summary>
    Private Sub SaveFileConverterProfile(codec As Media.FileCodec, isLossless As Boolean)
        Dim profile As New Media.FileSupportProfile With {.Codec = codec}
        Dim codecControls() As Win32Control = converterSettingControls(codec)
        profile.Enabled = DirectCast(codecControls(0), Controls.CheckBox).Checked
        profile.EncoderExePath = CType(codecControls(1).Text, Url)
        Dim portableLossyWavParameters As String, archivingLossyWavParameters As String
        ' Lossless codecs save only the portable and archiving categories, each paired with its
        ' lossyWav parameters. Their small-size and high-quality boxes are hidden and not saved.
        If isLossless Then
            profile.LossyWavEnabled = DirectCast(codecControls(8), Controls.CheckBox).Checked
            portableLossyWavParameters = codecControls(10).Text
            archivingLossyWavParameters = codecControls(11).Text
        Else
            ' Lossy codecs pass Nothing as the lossyWav parameters for every category.
            portableLossyWavParameters = Nothing
            archivingLossyWavParameters = Nothing
            profile.SetEncodingParameters(Media.FileEncodingCategory.SmallSize, codecControls(4).Text, Nothing)
            profile.SetEncodingParameters(Media.FileEncodingCategory.HighQuality, codecControls(6).Text, Nothing)
        End If
        profile.SetEncodingParameters(Media.FileEncodingCategory.Portable, codecControls(5).Text, portableLossyWavParameters)
        profile.SetEncodingParameters(Media.FileEncodingCategory.Archiving, codecControls(7).Text, archivingLossyWavParameters)
        Settings.FileConversionSettings.ConverterOverrides.Add(profile)
    End Sub

    ''' <summary>
    ''' Opens the fixed help address linked from the converter warning text.
    ''' </summary>
    Private Sub converterWarningUrl_Click(sender As Object, e As EventArgs)
        Net.WebClient.OpenLink(CType("https://player-help.example/help.html", Url), False)
    End Sub

    ''' <summary>
    ''' Enables or disables every editable control in the codec block, including the location box's
    ''' selector button. This keeps each lossyWav box tied to both the codec and lossyWav
    ''' checkboxes.
    ''' </summary>
    Private Sub converterEnabled_CheckedChanged(sender As Object, e As EventArgs)
        IsDirty = True
        Dim codec As Media.FileCodec = CType(DirectCast(sender, Win32Control).Tag, Media.FileCodec)
        Dim codecControls() As Win32Control = converterSettingControls(codec)
        Dim enabled As Boolean = DirectCast(codecControls(0), Controls.CheckBox).Checked
        codecControls(1).Enabled = enabled
        DirectCast(codecControls(1), Controls.TextBox).Selector.Enabled = enabled
        codecControls(4).Enabled = enabled
        codecControls(5).Enabled = enabled
        codecControls(6).Enabled = enabled
        codecControls(7).Enabled = enabled
        If codecControls.Length > 8 Then
            codecControls(8).Enabled = enabled
            Dim lossyWavEnabled As Boolean = enabled AndAlso DirectCast(codecControls(8), Controls.CheckBox).Checked
            codecControls(10).Enabled = lossyWavEnabled
            codecControls(11).Enabled = lossyWavEnabled
        End If
        ' Skipped while loading so the path is not checked twice per codec during construction.
        If isLoadCompleted Then ValidateEncoderPath(enabled, codecControls(1))
    End Sub

    ''' <summary>
    ''' Restores factory parameters and path, but passes the current checkbox state so resetting
    ''' never turns a converter on or off.
    ''' </summary>
    Private Sub converterResetButton_Click(sender As Object, e As EventArgs)
        IsDirty = True
        Dim codec As Media.FileCodec = CType(DirectCast(sender, Win32Control).Tag, Media.FileCodec)
        SetConverterParameters(Media.File.GetFactoryProfile(codec), DirectCast(converterSettingControls(codec)(0), Controls.CheckBox).Checked)
    End Sub

    ''' <summary>
    ''' Runs on user clicks of the lossyWav checkbox. Turning it on requires lossyWAV.exe in the
    ''' application's startup folder; otherwise the box is cleared and an error is shown.
    ''' </summary>
    Private Sub converterLossyWav_Click(sender As Object, e As EventArgs)
        Dim lossyWavCheckBox As Controls.CheckBox = CType(sender, Controls.CheckBox)
        Dim codec As Media.FileCodec = CType(lossyWavCheckBox.Tag, Media.FileCodec)
        Dim codecControls() As Win32Control = converterSettingControls(codec)
        Dim enabled As Boolean = DirectCast(codecControls(0), Controls.CheckBox).Checked

        If enabled AndAlso lossyWavCheckBox.Checked Then
            If Not Win32.NativeIO.File.Exists(FileLocation.BuildUrl(CType(Settings.EnvironmentSettings.StartupPath, FolderLocation), "lossyWAV.exe")) Then
                lossyWavCheckBox.Checked = False
                MusicBee.Controls.ConfirmationDialog.ShowError(String.Format("You need have lossyWAV.exe in the MusicBee application folder: '{0}'", Settings.EnvironmentSettings.StartupPath))
            Else
                ' Forces a 512-sample block size when it is not already given. For example, a FLAC
                ' portable value of "-8" becomes "-b 512 -8". An existing "-b " or "--blocksize"
                ' anywhere in the text, at any value, is left alone.
                Select Case codec
                    Case Media.FileCodec.Flac
                        If codecControls(5).Text.IndexOf("-b ", StringComparison.Ordinal) = -1 Then codecControls(5).Text = "-b 512 " & codecControls(5).Text
                        If codecControls(7).Text.IndexOf("-b ", StringComparison.Ordinal) = -1 Then codecControls(7).Text = "-b 512 " & codecControls(7).Text
                    Case Media.FileCodec.WavPack
                        If codecControls(5).Text.IndexOf("--blocksize", StringComparison.Ordinal) = -1 Then codecControls(5).Text = "--blocksize=512 " & codecControls(5).Text
                        If codecControls(7).Text.IndexOf("--blocksize", StringComparison.Ordinal) = -1 Then codecControls(7).Text = "--blocksize=512 " & codecControls(7).Text
                End Select
            End If
        End If

        ' Recomputed after the checks above, so a box cleared for a missing exe disables the
        ' lossyWav parameter boxes too.
        enabled = enabled AndAlso lossyWavCheckBox.Checked
        codecControls(10).Enabled = enabled
        codecControls(11).Enabled = enabled
    End Sub

    ''' <summary>
    ''' Opens the reference page for the lossyWav option.
    ''' </summary>
    Private Sub converterLossyWavUrl_Click(sender As Object, e As EventArgs)
        Net.WebClient.OpenLink(CType("http://wiki.hydrogenaudio.org/index.php?title=LossyWAV", Url), False)
    End Sub

    ''' <summary>
    ''' Typing in a location box marks the page dirty; the path itself is checked on Validating.
    ''' </summary>
    Private Sub converterLocation_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)
        IsDirty = True
    End Sub

    ''' <summary>
    ''' Runs when focus leaves a location box and checks the path against the codec's current
    ''' enabled state.
    ''' </summary>
    Private Sub converterLocation_Validating(sender As Object, e As CancelEventArgs)
        Dim locationTextBox As Controls.TextBox = CType(sender, Controls.TextBox)
        Dim codec As Media.FileCodec = CType(locationTextBox.Tag, Media.FileCodec)
        Dim codecControls() As Win32Control = converterSettingControls(codec)
        Dim enabled As Boolean = DirectCast(codecControls(0), Controls.CheckBox).Checked
        ValidateEncoderPath(enabled, locationTextBox)
    End Sub

    ''' <summary>
    ''' Shows an error only for an enabled codec whose path FileLocation.FindFile cannot resolve. An
    ''' empty message clears the ErrorProvider icon, so disabling a codec always removes its error.
    ''' </summary>
    Private Sub ValidateEncoderPath(enabled As Boolean, locationControl As Win32Control)
        If Not enabled OrElse Not FileLocation.FindFile(locationControl.Text).IsEmpty Then
            errorProvider.SetError(locationControl, "")
        Else
            errorProvider.SetError(locationControl, Localisation.GetTranslation("Sys.msg.Utltep", "Unable to locate the encoder program"))
        End If
    End Sub

    ''' <summary>
    ''' sender is the location box's selector button, whose Tag holds the codec.
    ''' </summary>
    Private Sub converterLocationSelector_Click(sender As Object, e As EventArgs)
        Dim codec As Media.FileCodec = CType(DirectCast(sender, Win32Control).Tag, Media.FileCodec)
        Dim codecControls() As Win32Control = converterSettingControls(codec)
        Dim enabled As Boolean = DirectCast(codecControls(0), Controls.CheckBox).Checked
        Using openFileDialog As New OpenFileDialog
            With openFileDialog
                .Filter = "Programs (*.exe)|*.exe"
                .DefaultExt = ".exe"
                .FilterIndex = 0
                ' Starts browsing in the Codec folder under the startup path.
                .InitialDirectory = CStr(FolderLocation.BuildPath(Settings.EnvironmentSettings.StartupPath, "Codec"))
            End With
            If openFileDialog.ShowDialog(ParentForm) = DialogResult.OK Then
                Dim encoderUrl As New Url(openFileDialog.FileName)
                ' An encoder picked from inside that folder is stored as a bare file name, for
                ' example "enc.exe" rather than its full path; any other location is stored in
                ' full.
                If encoderUrl.Location.StartsWith(openFileDialog.InitialDirectory, StringComparison.OrdinalIgnoreCase) Then
                    encoderUrl = CType(encoderUrl.Filename, Url)
                End If
                codecControls(1).Text = encoderUrl.ToString
            End If
        End Using
    End Sub

#End Region

#Region " WMA encoding parameters "

    ''' <summary>
    ''' WMA controls are created in the constructor rather than by the designer, and are laid out by
    ''' InitialiseWmaConverterControls.
    ''' </summary>
    Private ReadOnly converterWmaEnabled As Controls.CheckBox
    Private ReadOnly converterWmaResetButton As Controls.Button
    Private ReadOnly converterWmaBitrateParamLabel As Controls.Label
    Private ReadOnly converterWmaBitrateTypeLabel As Controls.Label
    Private ReadOnly converterWmaSmallSizeLabel As Controls.Label
    Private ReadOnly converterWmaSmallSizeType As Controls.ComboBox
    Private ReadOnly converterWmaSmallSizeParam As Controls.ComboBox
    Private ReadOnly converterWmaPortableLabel As Controls.Label
    Private ReadOnly converterWmaPortableType As Controls.ComboBox
    Private ReadOnly converterWmaPortableParam As Controls.ComboBox
    Private ReadOnly converterWmaHighQualityLabel As Controls.Label
    Private ReadOnly converterWmaHighQualityType As Controls.ComboBox
    Private ReadOnly converterWmaHighQualityParam As Controls.ComboBox
    Private ReadOnly converterWmaArchivingLabel As Controls.Label
    Private ReadOnly converterWmaArchivingType As Controls.ComboBox
    Private ReadOnly converterWmaArchivingParam As Controls.ComboBox

    ''' <summary>
    ''' All WMA encoding profiles from Media.File, or an empty list if loading failed. It is the
    ''' source list for every parameter combo.
    ''' </summary>
    Private ReadOnly wmaEncodingProfiles As System.Collections.Generic.IList(Of Media.CustomEncodingProfile)

#End Region

    ''' <summary>
    ''' Lays out the WMA block below the last codec block. It uses two columns: an 84 px
    ''' bitrate-type combo at x = 140, and a 219 px parameter combo at x = 226 that ends at 445, in
    ''' line with the codec location boxes.
    ''' </summary>
    Private Sub InitialiseWmaConverterControls(index As Integer, y As Integer)
        Dim basicTabIndex As Integer = index * 10

        ' The CheckedChanged handler is already attached. Because wmaEncodingProfiles is still
        ' Nothing at this point, it turns the box straight back off; the saved value is applied
        ' after the profiles load.
        converterWmaEnabled.Checked = True
        converterWmaEnabled.Location = New Point(20, y + 1)
        converterWmaEnabled.TabIndex = basicTabIndex
        converterWmaEnabled.Text = Localisation.GetTranslation("Sys.msg.WMen", "WMA enabled")
        converterWmaEnabled.Initialise()

        converterWmaResetButton.Bounds = New Rectangle(374, y + 1, 70, 19)
        converterWmaResetButton.Font = Fonts.Small
        converterWmaResetButton.Padding = New Padding(0)
        converterWmaResetButton.Text = Localisation.GetTranslation("Sys.btn.Reset", "Reset")

        converterWmaBitrateTypeLabel.Font = Fonts.Default
        converterWmaBitrateTypeLabel.Location = New Point(140, y + 15)
        converterWmaBitrateTypeLabel.Text = Localisation.GetTranslation("Sys.msg.bity", "bitrate type:")
        converterWmaBitrateTypeLabel.Initialise()

        converterWmaBitrateParamLabel.Font = Fonts.Default
        converterWmaBitrateParamLabel.Location = New Point(226, y + 15)
        converterWmaBitrateParamLabel.Text = Localisation.GetTranslation("Sys.msg.enpa", "encoding parameters:")
        converterWmaBitrateParamLabel.Initialise()

        converterWmaSmallSizeLabel.Location = New Point(39, y + 34)
        converterWmaSmallSizeLabel.Text = Localisation.GetTranslation("Sys.msg.smfisi", "small file size:")
        converterWmaSmallSizeLabel.Initialise()

        converterWmaSmallSizeType.DropDownStyle = ComboBoxStyle.DropDownList
        converterWmaSmallSizeType.Bounds = New Rectangle(140, y + 31, 84, 19)
        converterWmaSmallSizeType.TabIndex = basicTabIndex + 1
        converterWmaSmallSizeType.Initialise()

        converterWmaSmallSizeParam.DropDownStyle = ComboBoxStyle.DropDownList
        converterWmaSmallSizeParam.Bounds = New Rectangle(226, y + 31, 219, 19)
        converterWmaSmallSizeParam.MaxDropDownItems = 16
        converterWmaSmallSizeParam.TabIndex = basicTabIndex + 2
        converterWmaSmallSizeParam.Initialise()

        converterWmaPortableLabel.Location = New Point(39, y + 56)
        converterWmaPortableLabel.Text = Localisation.GetTranslation("Sys.msg.pode", "standard quality:")
        converterWmaPortableLabel.Initialise()

        converterWmaPortableType.DropDownStyle = ComboBoxStyle.DropDownList
        converterWmaPortableType.Bounds = New Rectangle(140, y + 53, 84, 19)
        converterWmaPortableType.TabIndex = basicTabIndex + 3
        converterWmaPortableType.Initialise()

        converterWmaPortableParam.DropDownStyle = ComboBoxStyle.DropDownList
        converterWmaPortableParam.Bounds = New Rectangle(226, y + 53, 219, 19)
        converterWmaPortableParam.MaxDropDownItems = 16
        converterWmaPortableParam.TabIndex = basicTabIndex + 4
        converterWmaPortableParam.Initialise()

        converterWmaHighQualityLabel.Location = New Point(39, y + 78)
        converterWmaHighQualityLabel.Text = Localisation.GetTranslation("Sys.msg.hiqu", "high quality:")
        converterWmaHighQualityLabel.Initialise()

        converterWmaHighQualityType.DropDownStyle = ComboBoxStyle.DropDownList
        converterWmaHighQualityType.Bounds = New Rectangle(140, y + 75, 84, 19)
        converterWmaHighQualityType.TabIndex = basicTabIndex + 5
        converterWmaHighQualityType.Initialise()

        converterWmaHighQualityParam.DropDownStyle = ComboBoxStyle.DropDownList
        converterWmaHighQualityParam.Bounds = New Rectangle(226, y + 75, 219, 19)
        converterWmaHighQualityParam.MaxDropDownItems = 16
        converterWmaHighQualityParam.TabIndex = basicTabIndex + 6
        converterWmaHighQualityParam.Initialise()

        converterWmaArchivingLabel.Location = New Point(39, y + 102)
        converterWmaArchivingLabel.Text = Localisation.GetTranslation("Sys.msg.fiar", "maximum quality:")
        converterWmaArchivingLabel.Initialise()

        converterWmaArchivingType.DropDownStyle = ComboBoxStyle.DropDownList
        converterWmaArchivingType.Bounds = New Rectangle(140, y + 99, 84, 19)
        converterWmaArchivingType.TabIndex = basicTabIndex + 7
        converterWmaArchivingType.Initialise()

        converterWmaArchivingParam.DropDownStyle = ComboBoxStyle.DropDownList
        converterWmaArchivingParam.Bounds = New Rectangle(226, y + 99, 219, 19)
        converterWmaArchivingParam.MaxDropDownItems = 16
        converterWmaArchivingParam.TabIndex = basicTabIndex + 8
        converterWmaArchivingParam.Initialise()

        convertersPanel.Controls.AddRange(New Win32Control() {
            converterWmaEnabled,
            converterWmaResetButton,
            converterWmaBitrateTypeLabel,
            converterWmaBitrateParamLabel,
            converterWmaSmallSizeType,
            converterWmaSmallSizeParam,
            converterWmaSmallSizeLabel,
            converterWmaPortableType,
            converterWmaPortableParam,
            converterWmaPortableLabel,
            converterWmaHighQualityType,
            converterWmaHighQualityParam,
            converterWmaHighQualityLabel,
            converterWmaArchivingType,
            converterWmaArchivingParam,
            converterWmaArchivingLabel
        })
        converterWmaResetButton.Initialise()
    End Sub

    ''' <summary>
    ''' Fills a type combo with Constant (0) and Variable (1), then selects the index matching the
    ''' category's profile. Tag is set first because the index change runs
    ''' converterWmaType_SelectedIndexChanged, which looks up the current profile in the parameter
    ''' combo's Tag. Each combo is filled only once, in the constructor.
    ''' </summary>
    Private Sub SetWmaConverterParameters(bitrateTypeControl As Controls.ComboBox, bitrateParamControl As Controls.ComboBox, profile As Media.FileSupportProfile, encodingCategory As Media.FileEncodingCategory)
        bitrateTypeControl.AddItems({
            Localisation.GetTranslation("Sys.msg.Constant", "Constant"),
            Localisation.GetTranslation("Sys.msg.Variable", "Variable")
        })

        ' CType throws if the category has no custom profile; the constructor's Try block catches
        ' that and leaves WMA disabled.
        Dim encodingProfile As Media.CustomEncodingProfile = CType(profile.GetEncodingProfile(encodingCategory), Media.CustomEncodingProfile)
        bitrateParamControl.Tag = encodingProfile
        If encodingProfile.BitrateType = Media.BitrateType.Constant Then
            bitrateTypeControl.SelectedIndex = 0
        Else
            bitrateTypeControl.SelectedIndex = 1
        End If
    End Sub

    ''' <summary>
    ''' Applies the factory WMA profile to all four categories without changing the enabled
    ''' checkbox.
    ''' </summary>
    Private Sub converterWmaResetButton_Click(sender As Object, e As EventArgs)
        IsDirty = True
        Dim factoryProfile As Media.FileSupportProfile = Media.File.GetFactoryProfile(Media.FileCodec.Wma)
        ResetWmaConverterParameters(converterWmaSmallSizeType, converterWmaSmallSizeParam, factoryProfile, Media.FileEncodingCategory.SmallSize)
        ResetWmaConverterParameters(converterWmaPortableType, converterWmaPortableParam, factoryProfile, Media.FileEncodingCategory.Portable)
        ResetWmaConverterParameters(converterWmaHighQualityType, converterWmaHighQualityParam, factoryProfile, Media.FileEncodingCategory.HighQuality)
        ResetWmaConverterParameters(converterWmaArchivingType, converterWmaArchivingParam, factoryProfile, Media.FileEncodingCategory.Archiving)
    End Sub

    ''' <summary>
    ''' Unlike SetWmaConverterParameters, this skips a category with no custom profile instead of
    ''' throwing. It does not add items, because the type combos were filled at construction.
    ''' </summary>
    Private Sub ResetWmaConverterParameters(bitrateTypeControl As Controls.ComboBox, bitrateParamControl As Controls.ComboBox, profile As Media.FileSupportProfile, encodingCategory As Media.FileEncodingCategory)
        Dim encodingProfile As Media.CustomEncodingProfile = TryCast(profile.GetEncodingProfile(encodingCategory), Media.CustomEncodingProfile)
        If encodingProfile Is Nothing Then Return
        bitrateParamControl.Tag = encodingProfile
        If encodingProfile.BitrateType = Media.BitrateType.Constant Then
            bitrateTypeControl.SelectedIndex = 0
        Else
            bitrateTypeControl.SelectedIndex = 1
        End If
        ' Called directly because a reset that keeps the same bitrate type leaves SelectedIndex
        ' unchanged and raises no event, while the Tag has changed. When the index does change,
        ' the list is simply rebuilt twice.
        converterWmaType_SelectedIndexChanged(bitrateTypeControl, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A Nothing profile, meaning no selection in the combo, leaves that category unset on the WMA
    ''' profile.
    ''' </summary>
    Private Sub SaveWmaConverterParameters(profile As Media.FileSupportProfile, category As Media.FileEncodingCategory, customProfile As Media.CustomEncodingProfile)
        If customProfile IsNot Nothing Then
            profile.SetEncodingParameters(category, customProfile.CodecProfile, customProfile.BitrateType, customProfile.BitrateValue, customProfile.SampleRate, customProfile.ChannelMode)
        End If
    End Sub

    ''' <summary>
    ''' Prevents checking WMA when no encoding profiles are available, for example after loading
    ''' them failed.
    ''' </summary>
    Private Sub converterWmaEnabled_CheckedChanged(sender As Object, e As EventArgs)
        IsDirty = True
        If converterWmaEnabled.Checked AndAlso (wmaEncodingProfiles Is Nothing OrElse wmaEncodingProfiles.Count = 0) Then
            converterWmaEnabled.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds a parameter combo with only the profiles of the chosen bitrate type. It then
    ''' reselects the profile stored in the combo's Tag, which is the loaded or reset one rather
    ''' than the user's last pick.
    ''' </summary>
    Private Sub converterWmaType_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim sourceControl As Controls.ComboBox = CType(sender, Controls.ComboBox)
        Dim targetControl As Controls.ComboBox
        ' Any sender not matched here is treated as the archiving type combo.
        If sourceControl Is converterWmaSmallSizeType Then
            targetControl = converterWmaSmallSizeParam
        ElseIf sourceControl Is converterWmaPortableType Then
            targetControl = converterWmaPortableParam
        ElseIf sourceControl Is converterWmaHighQualityType Then
            targetControl = converterWmaHighQualityParam
        Else
            targetControl = converterWmaArchivingParam
        End If

        targetControl.BeginUpdate()
        targetControl.Clear()
        For Each encodingProfile As Media.CustomEncodingProfile In wmaEncodingProfiles
            ' Index 0 is Constant and any other index is Variable, matching the item order added
            ' in SetWmaConverterParameters.
            If sourceControl.SelectedIndex = 0 Then
                If encodingProfile.BitrateType = Media.BitrateType.Constant Then targetControl.AddItem(encodingProfile)
            Else
                If encodingProfile.BitrateType = Media.BitrateType.Variable Then targetControl.AddItem(encodingProfile)
            End If
        Next

        Dim currentProfile As Media.CustomEncodingProfile = CType(targetControl.Tag, Media.CustomEncodingProfile)
        ' The first item is the default. If the Tag profile has the other bitrate type, no item
        ' can match all five fields, so switching the type always lands on index 0.
        targetControl.SelectedIndex = 0
        For i As Integer = 0 To targetControl.ItemCount - 1
            Dim encodingProfile As Media.CustomEncodingProfile = CType(targetControl.Items(i), Media.CustomEncodingProfile)
            ' Profiles are matched field by field, not by reference, because the Tag profile comes
            ' from settings or the factory profile and not from wmaEncodingProfiles.
            If encodingProfile.CodecProfile = currentProfile.CodecProfile AndAlso
                encodingProfile.BitrateType = currentProfile.BitrateType AndAlso
                encodingProfile.BitrateValue = currentProfile.BitrateValue AndAlso
                encodingProfile.SampleRate = currentProfile.SampleRate AndAlso
                encodingProfile.ChannelMode = currentProfile.ChannelMode Then
                targetControl.SelectedIndex = i
                Exit For
            End If
        Next

        targetControl.EndUpdate()
    End Sub
End Class
