''' <summary>
'''     Provides the user interface to set the now-playing notification options.
''' </summary>
Partial Friend NotInheritable Class NowPlayingSettingsPage

    ''' <summary>
    ''' Default font for pickers 3 to 6, created in the constructor before InitializeComponent at
    ''' 7.5 points in the base font's family.
    ''' </summary>
    Private ReadOnly elementFontSmall As System.Drawing.Font

    ''' <summary>
    ''' Default font for picker 1, 8.25 points regular in the same family.
    ''' </summary>
    Private ReadOnly elementFont As System.Drawing.Font

    ''' <summary>
    ''' Default font for picker 2. It is assigned later in the constructor, bold if possible and
    ''' otherwise regular.
    ''' </summary>
    Private ReadOnly elementFontBig As System.Drawing.Font

    ''' <summary>
    ''' Loads the popup and notification settings into the controls and lays out the labels relative
    ''' to each other. For chkFixedSize and chkCustomFonts, the handler is attached before Checked
    ''' is assigned, so assigning the loaded value can run it and enable or disable the dependent
    ''' boxes and pickers to match.
    ''' </summary>
    Public Sub New()
        elementFontSmall = New Font(Fonts.BaseFont.FontFamily, 7.5F, FontStyle.Regular, GraphicsUnit.Point)
        elementFont = New Font(Fonts.BaseFont.FontFamily, 8.25F, FontStyle.Regular, GraphicsUnit.Point)
        InitializeComponent()
        ' The two translation tables are applied after InitializeComponent, because they act on
        ' the Controls it creates.
        Localiser.ApplyTranslations("Sys", Controls)
        Localiser.ApplyTranslations("NPP", Controls)
        ResizeAndTheme()
        lblHeading._themeSet.hac.gyt = BarImageRenderer.Shell.xtk.RenderHelper.gyt
        lblDurationCaption._themeSet.hac.gyt = BarImageRenderer.Shell.xtk.RenderHelper.gyt
        lblSeconds1._themeSet.hac.gyt = BarImageRenderer.Shell.xtk.RenderHelper.gyt
        lblAtEndCaption._themeSet.hac.gyt = BarImageRenderer.Shell.xtk.RenderHelper.gyt
        lblSeconds2._themeSet.hac.gyt = BarImageRenderer.Shell.xtk.RenderHelper.gyt
        ' The second seconds label copies the first one's already translated text, so both units
        ' read the same in every language.
        lblSeconds2.Text = lblSeconds1.Text
        DirectCast(DurationTag, TextLabel).Text = TagCache.GetTagName(MusicBee.Media.TagCode.FileDuration)
        ' The controls are chained left to right. The duration box starts at its caption's right
        ' edge, and the seconds label sits 4 scaled units after the box; the at-end row below
        ' repeats the same pattern.
        DirectCast(txtDuration, ScrollHost).LeftEdge = lblDurationCaption.RightEdge
        lblSeconds1.LeftEdge = DirectCast(txtDuration, ScrollHost).RightEdge + DisplayScale.ScaleTable(4)
        ' The at-end caption keeps its designer position unless that would put it within 5 scaled
        ' units of the first seconds label. In that case it is pushed right to exactly that gap.
        If lblAtEndCaption.LeftEdge < lblSeconds1.RightEdge + DisplayScale.ScaleTable(5) Then lblAtEndCaption.LeftEdge = lblSeconds1.RightEdge + DisplayScale.ScaleTable(5)
        DirectCast(txtAtEndDuration, ScrollHost).LeftEdge = lblAtEndCaption.RightEdge
        lblSeconds2.LeftEdge = DirectCast(txtAtEndDuration, ScrollHost).RightEdge + DisplayScale.ScaleTable(4)
        ' Durations are shown in seconds with one decimal, so a 4 second duration reads "4.0".
        ' Save parses this text back and multiplies it by 1000.
        txtDuration.Text = AppSettings.PlayerPopupSettings.PopupDuration.ToSeconds().ToString("0.0")
        chkInactiveOnly.Checked = AppSettings.PlayerPopupSettings.PopupWhenInactiveOnly
        txtAtEndDuration.Text = AppSettings.PlayerPopupSettings.PopupAtEndDuration.ToSeconds().ToString("0.0")
        chkMediaKey.Checked = AppSettings.PlayerPopupSettings.PopupOnMediaKey
        chkShowPosition.LeftEdge = DurationTag.LeftEdge
        chkShowPosition.Checked = SettingsHub.NotificationSettings.ShowPosition
        lblTransparent.Text = Localiser.GetText("NPL.ctl.844FEA6F", "transparent")
        lblOpaque.Text = Localiser.GetText("NPL.ctl.7C4BB616", "opaque")
        lblOpaque.Font = Fonts.SmallFont
        ' Right-aligns the opaque label with the slider's right end by subtracting the label's
        ' width.
        lblOpaque.LeftEdge = sldOpacity.RightEdge - lblOpaque.ItemWidth
        lblTransparent.Font = Fonts.SmallFont
        sldOpacity.Value = SettingsHub.NotificationSettings.Opacity
        chkFixedSize.AddCheckedChanged(AddressOf FixedSize_CheckedChanged)
        ' Fixed size counts as on when the stored size is non-empty. Size.IsEmpty is true only
        ' when both width and height are 0.
        chkFixedSize.Checked = Not SettingsHub.NotificationSettings.Bounds.Size.IsEmpty
        ' A stored width of 0 or less shows a scaled 300. A missing height shows blank, which save
        ' parses as 0.
        txtWidth.Text = If(SettingsHub.NotificationSettings.Bounds.Width <= 0, DisplayScale.ScaleValue(300).ToString(), SettingsHub.NotificationSettings.Bounds.Width.ToString())
        txtHeight.Text = If(SettingsHub.NotificationSettings.Bounds.Height <= 0, "", SettingsHub.NotificationSettings.Bounds.Height.ToString())
        FillTagList(cboLine1, SettingsHub.NotificationSettings.Lines(1))
        FillTagList(cboLine2, SettingsHub.NotificationSettings.Lines(2))
        FillTagList(cboLine3, SettingsHub.NotificationSettings.Lines(3))
        FillTagList(cboLine4, SettingsHub.NotificationSettings.Lines(4))
        chkShowRating.Checked = SettingsHub.NotificationSettings.ShowTrackRating
        chkShowLove.Checked = SettingsHub.NotificationSettings.ShowLastFmLove
        chkShowLove.LeftEdge = chkShowRating.RightEdge + 10
        chkShowFormat.Checked = SettingsHub.NotificationSettings.Lines(5) = MusicBee.Media.TagCode.FileFormat
        ' Creating a bold font throws for families that have no bold style, so the regular style
        ' is the fallback.
        Try
            elementFontBig = New Font(Fonts.BaseFont.FontFamily, 9.75F, FontStyle.Bold, GraphicsUnit.Point)
        Catch
            elementFontBig = New Font(Fonts.BaseFont.FontFamily, 9.75F, FontStyle.Regular, GraphicsUnit.Point)
        End Try
        ' Configure gives each picker its default font. The stored fonts assigned next are Nothing
        ' when custom fonts are off.
        fontPicker1.Configure(Nothing, elementFont, False)
        fontPicker2.Configure(Nothing, elementFontBig, False)
        fontPicker3.Configure(Nothing, elementFontSmall, False)
        fontPicker4.Configure(Nothing, elementFontSmall, False)
        fontPicker5.Configure(Nothing, elementFontSmall, False)
        fontPicker6.Configure(Nothing, elementFontSmall, False)
        fontPicker1.Font = SettingsHub.NotificationSettings.Fonts(0)
        fontPicker2.Font = SettingsHub.NotificationSettings.Fonts(1)
        fontPicker3.Font = SettingsHub.NotificationSettings.Fonts(2)
        fontPicker4.Font = SettingsHub.NotificationSettings.Fonts(3)
        fontPicker5.Font = SettingsHub.NotificationSettings.Fonts(4)
        fontPicker6.Font = SettingsHub.NotificationSettings.Fonts(5)
        chkCustomFonts.AddCheckedChanged(AddressOf CustomFonts_CheckedChanged)
        ' Custom fonts count as on when the first stored font is set. Save keeps that consistent
        ' by writing all six fonts or clearing all six.
        chkCustomFonts.Checked = SettingsHub.NotificationSettings.Fonts(0) IsNot Nothing
        btnOK.ApplyButtonType(CType(2, ArrangeMode))
        btnCancel.ApplyButtonType(CType(8, ArrangeMode))
        HookChangeHandlers()
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
    End Sub


    ''' <summary>
    ''' Focuses the first checkbox and makes OK and Cancel the parent's accept and cancel buttons.
    ''' The parent must be a NowPlayingNotificationDialog, or the DirectCast throws.
    ''' </summary>
    Public Overrides Sub __ndef1659a33fcc29f747628c3()
        chkInactiveOnly.FocusControl()

        Dim parentForm = DirectCast(Parent, NowPlayingNotificationDialog)
        parentForm.AcceptButton = btnOK
        parentForm.CancelButton = btnCancel
    End Sub


    ''' <summary>
    ''' The width and height boxes are editable only while a fixed size is chosen.
    ''' </summary>
    Private Sub FixedSize_CheckedChanged(sender As Object, e As EventArgs)
        txtWidth.EnabledFlag = chkFixedSize.Checked
        txtHeight.EnabledFlag = chkFixedSize.Checked
    End Sub

    ''' <summary>
    ''' Rebuilds the combo with a leading entry for tag code 0, followed by every listed tag except
    ''' Artwork. The selected index is read from the combo just before the matching tag is added. If
    ''' no listed tag matches tc, the index stays 0, which is the leading entry.
    ''' </summary>
    Private Sub FillTagList(combo As ComboBoxControl, tc As MusicBee.Media.TagCode)
        combo.slq()
        combo.slt(TagCache.GetTagInfo(CType(0, MusicBee.Media.TagCode)))
        Dim selectedItemIndex = 0
        For Each o In TagCache.GetTagList(CType(8, TagFlags), True)
            If o.Code = tc Then selectedItemIndex = combo.sld()
            Select Case o.Code
                Case MusicBee.Media.TagCode.Artwork

                Case Else
                    combo.slt(o)
            End Select
        Next
        combo.aoie = selectedItemIndex
        combo.slr()
    End Sub

    ''' <summary>
    ''' Clears the dirty flag, writes each control back to the two settings objects, then shows the
    ''' notification popup. It always returns True.
    ''' </summary>
    Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        SetDirty(False)

        AppSettings.PlayerPopupSettings.PopupWhenInactiveOnly = chkInactiveOnly.Checked

        Dim seconds As Double
        ' Unreadable text falls back to 4 seconds for the duration and 0 for the at-end duration.
        ' CInt rounds to whole milliseconds, so "2.5" becomes 2500.
        If Not Double.TryParse(txtDuration.Text, seconds) Then seconds = 4.0
        AppSettings.PlayerPopupSettings.PopupDuration = New Duration(CInt(seconds * 1000.0))
        If Not Double.TryParse(txtAtEndDuration.Text, seconds) Then seconds = 0.0
        AppSettings.PlayerPopupSettings.PopupAtEndDuration = New Duration(CInt(seconds * 1000.0))
        AppSettings.PlayerPopupSettings.PopupOnMediaKey = chkMediaKey.Checked

        SettingsHub.NotificationSettings.Opacity = sldOpacity.Value
        If Not chkFixedSize.Checked Then
            SettingsHub.NotificationSettings.Bounds.Size = Size.Empty
        Else
            Dim i As Integer, j As Integer
            If Not Integer.TryParse(txtHeight.Text, j) Then j = 0
            ' The width must parse and exceed the height, otherwise it becomes a scaled 300. For
            ' example, width 200 with height 250 saves as the scaled 300 by 250, and a blank
            ' height saves as 0.
            If Not Integer.TryParse(txtWidth.Text, i) OrElse i <= j Then i = DisplayScale.ScaleValue(300)
            SettingsHub.NotificationSettings.Bounds.Size = New Size(i, j)
        End If

        SettingsHub.NotificationSettings.ShowPosition = chkShowPosition.Checked

        If Not chkCustomFonts.Checked Then
            For b = 0 To 5
                SettingsHub.NotificationSettings.Fonts(b) = Nothing
            Next
        Else
            ' Clones are stored, so the settings hold their own Font objects rather than the
            ' pickers' instances.
            SettingsHub.NotificationSettings.Fonts(0) = DirectCast(fontPicker1.Font.Clone(), Font)
            SettingsHub.NotificationSettings.Fonts(1) = DirectCast(fontPicker2.Font.Clone(), Font)
            SettingsHub.NotificationSettings.Fonts(2) = DirectCast(fontPicker3.Font.Clone(), Font)
            SettingsHub.NotificationSettings.Fonts(3) = DirectCast(fontPicker4.Font.Clone(), Font)
            SettingsHub.NotificationSettings.Fonts(4) = DirectCast(fontPicker5.Font.Clone(), Font)
            SettingsHub.NotificationSettings.Fonts(5) = DirectCast(fontPicker6.Font.Clone(), Font)
        End If
        ' Each combo's selected item is a ColumnDefinition, and only its tag code is stored.
        SettingsHub.NotificationSettings.Lines(1) = DirectCast(cboLine1.aoif, ColumnDefinition).Code
        SettingsHub.NotificationSettings.Lines(2) = DirectCast(cboLine2.aoif, ColumnDefinition).Code
        SettingsHub.NotificationSettings.Lines(3) = DirectCast(cboLine3.aoif, ColumnDefinition).Code
        SettingsHub.NotificationSettings.Lines(4) = DirectCast(cboLine4.aoif, ColumnDefinition).Code
        SettingsHub.NotificationSettings.ShowTrackRating = chkShowRating.Checked
        SettingsHub.NotificationSettings.ShowLastFmLove = chkShowLove.Checked
        SettingsHub.NotificationSettings.Lines(5) = If(chkShowFormat.Checked, MusicBee.Media.TagCode.FileFormat, MusicBee.Media.TagCode.None)

        NowPlayingQueue.NotificationPopup.Show()
        Return True
    End Function


    ''' <summary>
    ''' Enables the six pickers only while custom fonts are on. Turning custom fonts off also clears
    ''' the picker fonts, matching save, which then stores Nothing for all six.
    ''' </summary>
    Private Sub CustomFonts_CheckedChanged(sender As Object, e As EventArgs)
        DirectCast(fontPicker1, AttachedButton).EnabledFlag = chkCustomFonts.Checked
        DirectCast(fontPicker2, AttachedButton).EnabledFlag = chkCustomFonts.Checked
        DirectCast(fontPicker3, AttachedButton).EnabledFlag = chkCustomFonts.Checked
        DirectCast(fontPicker4, AttachedButton).EnabledFlag = chkCustomFonts.Checked
        DirectCast(fontPicker5, AttachedButton).EnabledFlag = chkCustomFonts.Checked
        DirectCast(fontPicker6, AttachedButton).EnabledFlag = chkCustomFonts.Checked

        If Not chkCustomFonts.Checked Then
            fontPicker1.Font = Nothing
            fontPicker2.Font = Nothing
            fontPicker3.Font = Nothing
            fontPicker4.Font = Nothing
            fontPicker5.Font = Nothing
            fontPicker6.Font = Nothing
        End If
    End Sub

    ''' <summary>
    ''' OK saves first and then reports the OK result. Cancel writes nothing.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        __n65d06add8a1d88026296d23c()
        RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

End Class
