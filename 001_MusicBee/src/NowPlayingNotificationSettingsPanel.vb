' Edits the popup notification settings: opacity, fixed size, the four field lines, rating, love
' and file-properties toggles, and optional per-line fonts. The constructor copies each stored
' value into its control, then wires the buttons and sets isLoadCompleted last. The action button
' runs SaveSettings, which writes every control back into
' Settings.PanelConfiguration.PopupNotification and calls ResetConfiguration. Both buttons then
' report a DialogResult through OnPanelClosing; the hosting form's PanelClosing handler closes the
' window with that result. Cancel writes nothing.
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend NotInheritable Class NowPlayingNotificationSettingsPanel
    Inherits DesignerPanel

    Private isLoadCompleted As Boolean = False

    ''' <summary>
    ''' Editor default fonts; smallFont and mediumFont are built first, and largeFont is built later
    ''' with a fallback.
    ''' </summary>
    Private ReadOnly smallFont, mediumFont, largeFont As Font

    Private ReadOnly parentForm As NowPlayingNotificationSettings

    ''' <summary>
    ''' Layout is suspended while controls are filled and positioned, and resumed before the button
    ''' handlers are attached.
    ''' </summary>
    Public Sub New(ByVal parent As NowPlayingNotificationSettings)
        Me.smallFont = New Font(Fonts.Default.FontFamily, 7.5F, FontStyle.Regular, GraphicsUnit.Point)
        Me.mediumFont = New Font(Fonts.Default.FontFamily, 8.25F, FontStyle.Regular, GraphicsUnit.Point)
        Me.parentForm = parent
        SuspendLayout()
        InitializeComponent()
        Localisation.SetTranslatedValues("NPP", Controls)

        ScaleToFont()

        header.Text = Fields.GetDisplayTitle(TagCode.FileDuration)
        showTrackPosition.Left = header.Left
        showTrackPosition.Checked = Settings.PanelConfiguration.PopupNotification.ShowTrackPosition

        popupTransparentLabel.Text = Localisation.GetTranslation("NPL.ctl.844FEA6F", "transparent")
        popupOpaqueLabel.Text = Localisation.GetTranslation("NPL.ctl.7C4BB616", "opaque")
        popupOpaqueLabel.Font = Fonts.Small
        popupOpaqueLabel.Left = popupOpacity.Right - popupOpaqueLabel.Width
        popupTransparentLabel.Font = Fonts.Small
        popupOpacity.Value = Settings.PanelConfiguration.PopupNotification.Opacity

        ' The handler is attached before Checked is set, so a change from the designer state also
        ' updates the width and height boxes.
        AddHandler popupSizeCheck.CheckedChanged, AddressOf popupSizeCheck_CheckedChanged
        popupSizeCheck.Checked = Not Settings.PanelConfiguration.PopupNotification.Bounds.Size.IsEmpty
        ' A width of zero or less is shown as the DPI-scaled default of 300, while a missing
        ' height is shown as an empty box.
        popupWidth.Text = If(Settings.PanelConfiguration.PopupNotification.Bounds.Width <= 0, Display.GetDpiScaledWidth(300).ToString(), Settings.PanelConfiguration.PopupNotification.Bounds.Width.ToString())
        popupHeight.Text = If(Settings.PanelConfiguration.PopupNotification.Bounds.Height <= 0, "", Settings.PanelConfiguration.PopupNotification.Bounds.Height.ToString())

        ' Lines(1) to Lines(4) feed the four field boxes; Lines(5) is reused for the
        ' file-properties toggle below.
        PopulateFieldBox(displayLine1, Settings.PanelConfiguration.PopupNotification.Lines(1))
        PopulateFieldBox(displayLine2, Settings.PanelConfiguration.PopupNotification.Lines(2))
        PopulateFieldBox(displayLine3, Settings.PanelConfiguration.PopupNotification.Lines(3))
        PopulateFieldBox(displayLine4, Settings.PanelConfiguration.PopupNotification.Lines(4))

        showTrackRating.Checked = Settings.PanelConfiguration.PopupNotification.ShowTrackRating
        showLastFmLove.Checked = Settings.PanelConfiguration.PopupNotification.ShowLastFmLove
        showLastFmLove.Left = showTrackRating.Right + 10
        ' The file-properties option is stored as a line code: FileFormat when on, None when off.
        showFileProperties.Checked = (Settings.PanelConfiguration.PopupNotification.Lines(5) = TagCode.FileFormat)

        ' Building a bold font can throw for a family without a bold style, so this falls back to
        ' the regular style at the same size.
        Try : Me.largeFont = New Font(Fonts.Default.FontFamily, 9.75F, FontStyle.Bold, GraphicsUnit.Point)
        Catch : Me.largeFont = New Font(Fonts.Default.FontFamily, 9.75F, FontStyle.Regular, GraphicsUnit.Point) : End Try

        ' The default fonts are configured before the stored fonts are assigned; a stored font may
        ' be Nothing when no override was saved.
        Me.headerFont.Configure(Nothing, Me.mediumFont, False)
        Me.font1.Configure(Nothing, Me.largeFont, False)
        Me.font2.Configure(Nothing, Me.smallFont, False)
        Me.font3.Configure(Nothing, Me.smallFont, False)
        Me.font4.Configure(Nothing, Me.smallFont, False)
        Me.propertiesFont.Configure(Nothing, Me.smallFont, False)

        headerFont.Font = Settings.PanelConfiguration.PopupNotification.Fonts(0)
        font1.Font = Settings.PanelConfiguration.PopupNotification.Fonts(1)
        font2.Font = Settings.PanelConfiguration.PopupNotification.Fonts(2)
        font3.Font = Settings.PanelConfiguration.PopupNotification.Fonts(3)
        font4.Font = Settings.PanelConfiguration.PopupNotification.Fonts(4)
        propertiesFont.Font = Settings.PanelConfiguration.PopupNotification.Fonts(5)

        AddHandler fontOverride.CheckedChanged, AddressOf fontOverride_CheckedChanged
        ' Fonts(0) alone decides whether overrides are on, because SaveSettings writes all six
        ' fonts or clears all six together.
        fontOverride.Checked = (Settings.PanelConfiguration.PopupNotification.Fonts(0) IsNot Nothing)

        ResumeLayout()

        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click

        Me.isLoadCompleted = True
    End Sub

    Private Sub popupSizeCheck_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        popupWidth.Enabled = popupSizeCheck.Checked
        popupHeight.Enabled = popupSizeCheck.Checked
    End Sub

    ''' <summary>
    ''' Item 0 is always the None entry. defaultIndex is read from ItemCount before the matching
    ''' field is added, so it lands on that field's position; with no match, None stays selected.
    ''' </summary>
    Private Sub PopulateFieldBox(ByVal fieldBox As ComboBox, ByVal defaultField As TagCode)
        fieldBox.BeginUpdate()
        fieldBox.AddItem(Fields.GetValue(TagCode.None))

        Dim defaultIndex As Integer = 0
        For Each fld As MusicBee.Media.Field In Fields.GetValues(Media.FieldOperations.Display, True)
            If fld.Code = defaultField Then
                defaultIndex = fieldBox.ItemCount
            End If
            Select Case fld.Code
                Case TagCode.Artwork
                    Continue For
            End Select

            fieldBox.AddItem(fld)
        Next

        fieldBox.SelectedIndex = defaultIndex
        fieldBox.EndUpdate()
    End Sub

    ''' <summary>
    ''' An index past the end of fieldSet selects None instead of throwing. For example, a two-item
    ''' list with index 3 yields TagCode.None.
    ''' </summary>
    Private Sub PopulateFieldBox(ByVal fieldBox As ComboBox, ByVal fieldSet As List(Of TagCode), ByVal index As Integer)
        PopulateFieldBox(fieldBox, If(index >= fieldSet.Count, TagCode.None, fieldSet(index)))
    End Sub

    Private Sub SaveSettings()
        Settings.PanelConfiguration.PopupNotification.Opacity = popupOpacity.Value

        ' An unchecked size box stores Size.Empty, which the constructor reads back as unchecked.
        If Not popupSizeCheck.Checked Then
            Settings.PanelConfiguration.PopupNotification.Bounds.Size = Size.Empty
        Else
            Dim newWidth, newHeight As Integer
            ' An unparsable height becomes 0.
            If Not Integer.TryParse(popupHeight.Text, newHeight) Then
                newHeight = 0
            End If
            ' The width falls back to the DPI-scaled 300 when it will not parse or is not greater
            ' than the height. For example, width 200 with height 250 stores the scaled 300 and
            ' keeps 250; width "abc" with an empty height stores the scaled 300 and 0.
            If Not Integer.TryParse(popupWidth.Text, newWidth) OrElse newWidth <= newHeight Then
                newWidth = Display.GetDpiScaledWidth(300)
            End If
            Settings.PanelConfiguration.PopupNotification.Bounds.Size = New Size(newWidth, newHeight)
        End If
        Settings.PanelConfiguration.PopupNotification.ShowTrackPosition = showTrackPosition.Checked

        If Not fontOverride.Checked Then
            For i As Integer = 0 To 5
                Settings.PanelConfiguration.PopupNotification.Fonts(i) = Nothing
            Next
        Else
            ' The fonts are cloned, so the settings keep their own Font objects apart from the
            ' ones held by the editor controls.
            Settings.PanelConfiguration.PopupNotification.Fonts(0) = DirectCast(headerFont.Font.Clone(), Font)
            Settings.PanelConfiguration.PopupNotification.Fonts(1) = DirectCast(font1.Font.Clone(), Font)
            Settings.PanelConfiguration.PopupNotification.Fonts(2) = DirectCast(font2.Font.Clone(), Font)
            Settings.PanelConfiguration.PopupNotification.Fonts(3) = DirectCast(font3.Font.Clone(), Font)
            Settings.PanelConfiguration.PopupNotification.Fonts(4) = DirectCast(font4.Font.Clone(), Font)
            Settings.PanelConfiguration.PopupNotification.Fonts(5) = DirectCast(propertiesFont.Font.Clone(), Font)
        End If

        ' These casts assume each box holds a selected Field, which PopulateFieldBox ensures by
        ' always setting SelectedIndex.
        Settings.PanelConfiguration.PopupNotification.Lines(1) = DirectCast(displayLine1.SelectedItem, Media.Field).Code
        Settings.PanelConfiguration.PopupNotification.Lines(2) = DirectCast(displayLine2.SelectedItem, Media.Field).Code
        Settings.PanelConfiguration.PopupNotification.Lines(3) = DirectCast(displayLine3.SelectedItem, Media.Field).Code
        Settings.PanelConfiguration.PopupNotification.Lines(4) = DirectCast(displayLine4.SelectedItem, Media.Field).Code

        Settings.PanelConfiguration.PopupNotification.ShowTrackRating = showTrackRating.Checked
        Settings.PanelConfiguration.PopupNotification.ShowLastFmLove = showLastFmLove.Checked
        Settings.PanelConfiguration.PopupNotification.Lines(5) = If(showFileProperties.Checked, TagCode.FileFormat, TagCode.None)
        ' This runs last, after every popup setting has been written.
        PlayManager.Notification.ResetConfiguration()
    End Sub

    Private Sub fontOverride_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        headerFont.Enabled = fontOverride.Checked
        font1.Enabled = fontOverride.Checked
        font2.Enabled = fontOverride.Checked
        font3.Enabled = fontOverride.Checked
        font4.Enabled = fontOverride.Checked
        propertiesFont.Enabled = fontOverride.Checked

        ' Turning overrides off clears every font picker, which matches the all-Nothing state that
        ' SaveSettings stores.
        If Not fontOverride.Checked Then
            headerFont.Font = Nothing
            font1.Font = Nothing
            font2.Font = Nothing
            font3.Font = Nothing
            font4.Font = Nothing
            propertiesFont.Font = Nothing
        End If
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Settings are saved before the panel reports OK, so the form closes only after the new
        ' values are in place.
        Me.SaveSettings()
        Me.OnPanelClosing(DialogResult.OK)
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.OnPanelClosing(DialogResult.Cancel)
    End Sub

End Class
