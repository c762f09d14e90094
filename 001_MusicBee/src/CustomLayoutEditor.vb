' Builds settings panels that load display-layout options from Settings.PanelConfiguration into
' controls and write them back. One panel covers the playing-tracks sidebar thumbnails, with left
' and right field rows, and one covers the mini player, with four field rows plus layout switches.
' Each panel creates its per-row field, font and contrast controls in code, fills them from the
' stored configuration, and copies them back in UpdateConfiguration. PanelLayoutThumbnailPanel
' forwards its load and save calls to the nested thumbnail panel. MiniPlayerSettingsEditor hosts a
' MiniPlayerSettingsPanel as a form, re-raises its apply requests as ApplyChanges and closes with
' the result the panel chooses.
Imports MusicBee.Controls
Imports MusicBee.Media

''' <summary>
''' Outer panel whose public methods delegate to the nested thumbnail settings container and manage
''' the outer dirty flag.
''' </summary>
Friend NotInheritable Class PanelLayoutThumbnailPanel
    Public Sub New()
        InitializeComponent()
        Localisation.SetTranslatedValues("PLE", Controls)
        trackWithThumbnailHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        ScaleToFont()
    End Sub

    ''' <summary>
    ''' Loads stored values into the container; call this before saving, because saving reads each
    ''' field box's selected item, and only this load fills those boxes.
    ''' </summary>
    Public Sub InitialisePanelSettings()
        playingTracksThumbContainer.InitialiseSettings()
    End Sub

    ''' <summary>
    ''' Framework-facing save hook; it takes the same path as SavePanelSettings.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration()
        SavePanelSettings()
    End Sub

    Public Sub SavePanelSettings()
        ' Clears only the outer dirty flag; the nested container keeps its own IsDirty, which this
        ' does not reset.
        IsDirty = False
        playingTracksThumbContainer.UpdateConfiguration(False)
    End Sub

    ''' <summary>
    ''' Editor for the playing-tracks sidebar thumbnails: a size choice plus six rows of field, font
    ''' and contrast, with rows 0-2 for the left side and 3-5 for the right.
    ''' </summary>
    Private Class PlayingTracksThumbLayoutSettingsPanel
        Inherits Win32Control
        ''' <summary>
        ''' Set whenever the custom-font box changes; nothing in this class clears it.
        ''' </summary>
        Public IsDirty As Boolean = False
        'thumb layout
        Private ReadOnly thumbSize As New ComboBox
        Private ReadOnly thumbFieldsLabel As New Label
        Private ReadOnly thumbContrastLabel As New Label
        Private ReadOnly thumbCustomFont As New CheckBox
        Private ReadOnly thumbFieldsRightLabel As New Label
        ''' <summary>
        ''' Six entries, indices 0 to 5; the same index across the three arrays is one display row.
        ''' </summary>
        Private ReadOnly thumbLineFields(5) As ComboBox
        Private ReadOnly thumbLineFonts(5) As FontSelectorBox
        Private ReadOnly thumbLineContrasts(5) As ComboBox
        Public Sub New()
            SuspendLayout()
            ' Design-time size; ScaleToFont rescales it later.
            Size = New Size(328, 172)
            Name = "playingTracksContainer"

            thumbSize.Bounds = New Rectangle(0, 0, 169, 19)
            thumbSize.DropDownStyle = ComboBoxStyle.DropDownList
            thumbSize.Name = "thumbSize"
            thumbSize.TabIndex = 0

            thumbFieldsLabel.Location = New Point(0, 28)
            thumbFieldsLabel.Name = "thumbFieldsLabel"
            thumbFieldsLabel.Text = "display fields:"

            thumbCustomFont.Bounds = New Rectangle(150, 28, 80, 13)
            thumbCustomFont.Name = "thumbCustomFont"
            thumbCustomFont.TabIndex = 1
            thumbCustomFont.Text = "custom font"

            thumbContrastLabel.Location = New Point(270, 28)
            thumbContrastLabel.Name = "thumbContrastLabel"
            thumbContrastLabel.Text = "contrast:"

            thumbFieldsRightLabel.Location = New Point(0, 98)
            thumbFieldsRightLabel.Name = "thumbFieldsRightLabel"
            thumbFieldsRightLabel.Text = "right side:"

            ' Only these five fixed controls exist at this point, so the translation and
            ' per-control scaling below touch them alone; the row controls are positioned from
            ' their scaled bounds and use DpiScaledPx instead.
            Controls.AddRange({thumbFieldsRightLabel, thumbSize, thumbContrastLabel, thumbCustomFont, thumbFieldsLabel})
            TabStop = False

            Localisation.SetTranslatedValues("Sys", Controls)
            For Each c As Win32Control In Controls
                c.ScaleToFont()
            Next

            Dim labels(5) As Label
            For i = 0 To 5
                Dim thumbFieldRowLabel As New Label
                ' Rows step by one text-box height less a pixel, so their borders overlap; for
                ' example, if DefaultHeight were 20 and DpiScaledPx(4) returned 4, row 2 would sit
                ' 2*19+4 = 42 pixels below the label.
                Dim topLoc As Integer = thumbFieldsLabel.Bottom + ((i * (TextBox.DefaultHeight - 1)) + Display.DpiScaledPx(4))
                ' Rows 3 to 5 are pushed down a further font height plus 6 pixels to leave room
                ' for the right-side heading.
                If i >= 3 Then topLoc += Display.DefaultFontHeight + Display.DpiScaledPx(6)
                thumbFieldRowLabel.Location = New Point(Display.DpiScaledPx(4), topLoc)
                ' Numbering restarts for each side, so indices 0-5 show 1, 2, 3, 1, 2, 3.
                thumbFieldRowLabel.Text = CStr((i Mod 3) + 1) & ":"
                thumbFieldRowLabel.Initialise()
                labels(i) = thumbFieldRowLabel

                ' The field box spans from the fields label to just left of the custom-font
                ' column.
                Dim thumbLineField As New ComboBox With {
                    .DropDownStyle = ComboBoxStyle.DropDownList,
                    .Bounds = New Rectangle(thumbFieldsLabel.Left, thumbFieldRowLabel.Top - Display.DpiScaledPx(3), (thumbCustomFont.Left - thumbFieldsLabel.Left) - Display.DpiScaledPx(3), TextBox.DefaultHeight),
                    .TabIndex = 40 + (i * 3),
                    .MaxDropDownItems = 24
                }
                thumbLineField.Initialise()
                thumbLineFields(i) = thumbLineField

                ' Font boxes start disabled; the custom-font checkbox handler enables them.
                Dim thumbLineFont As New FontSelectorBox With {
                    .Bounds = New Rectangle(thumbCustomFont.Left, thumbLineField.Top, (thumbContrastLabel.Left - thumbCustomFont.Left) - Display.DpiScaledPx(3), TextBox.DefaultHeight),
                    .Enabled = False
                }
                thumbLineFont.Configure(Nothing, Fonts.Default, True)
                thumbLineFont.Initialise()
                thumbLineFonts(i) = thumbLineFont

                Dim thumbLineContrast As ComboBox = FieldHelper.PopulateContrastBox(New Point(thumbContrastLabel.Left, thumbLineField.Top), 41 + (i * 3), True)
                thumbLineContrast.MaxDropDownItems = 16
                thumbLineContrast.Initialise()
                thumbLineContrasts(i) = thumbLineContrast
            Next

            ' Places the right-side heading in the gap left by the extra offset before row 3.
            thumbFieldsRightLabel.Top = thumbLineFields(2).Bottom + Display.DpiScaledPx(3)

            Controls.AddRange(thumbLineContrasts)
            Controls.AddRange(thumbLineFonts)
            Controls.AddRange(thumbLineFields)
            Controls.AddRange(labels)

            ' Item order must match the index mapping in InitialiseSettings and
            ' UpdateConfiguration: 0 medium, 1 large, 2 none.
            thumbSize.AddItems(New String() {
                Localisation.GetTranslation("Main.menu.MedPics", "Medium Thumbnails"),
                Localisation.GetTranslation("Main.menu.LargPics", "Large Thumbnails"),
                Localisation.GetTranslation("Main.menu.DoNoDi", "Dont Show Thumbnails")
            })

            AddHandler thumbCustomFont.CheckedChanged, AddressOf thumbCustomFont_CheckedChanged
            ' Set after the translation pass, so this text replaces whatever that pass assigned.
            thumbCustomFont.Text = Localisation.GetTranslation("Sys.ctl.E4687E1B", "custom font:")

            ResumeLayout()
        End Sub

        Public Sub InitialiseSettings()
            'thumb layout
            Select Case Settings.PanelConfiguration.PlayingTracks.SideBar.ThumbSize
                Case PictureSize.Large
                    thumbSize.SelectedIndex = 1
                Case PictureSize.None
                    thumbSize.SelectedIndex = 2
                Case Else
                    thumbSize.SelectedIndex = 0
            End Select

            ' Index i addresses left row i and right row 3+i; only the right-side boxes get the
            ' extra FileDuration, RatingLoveBan and Rating codes.
            For i = 0 To 2
                FieldHelper.PopulateFieldBox(thumbLineFields(i), Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbFields(i), True, Nothing, Nothing)
                FieldHelper.PopulateFieldBox(thumbLineFields(3 + i), Settings.PanelConfiguration.PlayingTracks.SideBar.RightThumbFields(i), True, {TagCode.FileDuration, TagCode.RatingLoveBan, TagCode.Rating}, Nothing)
                thumbLineFonts(i).Font = Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbFonts(i)
                thumbLineFonts(3 + i).Font = Settings.PanelConfiguration.PlayingTracks.SideBar.RightThumbFonts(i)
                FieldHelper.SetContrastBox(thumbLineContrasts(i), Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbContrast(i))
                FieldHelper.SetContrastBox(thumbLineContrasts(3 + i), Settings.PanelConfiguration.PlayingTracks.SideBar.RightThumbContrast(i))
            Next

            ' Custom fonts count as on only if the first left font is stored; UpdateConfiguration
            ' writes all six fonts or none, so one slot stands for the set. Changing Checked
            ' raises CheckedChanged, which enables the font boxes or clears them.
            thumbCustomFont.Checked = Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbFonts(0) IsNot Nothing
        End Sub

        Public Overrides Sub UpdateConfiguration(Optional reset As Boolean = False)
            ' No selection (-1) falls to Else and stores Medium.
            Select Case thumbSize.SelectedIndex
                Case 1
                    Settings.PanelConfiguration.PlayingTracks.SideBar.ThumbSize = PictureSize.Large
                Case 2
                    Settings.PanelConfiguration.PlayingTracks.SideBar.ThumbSize = PictureSize.None
                Case Else
                    Settings.PanelConfiguration.PlayingTracks.SideBar.ThumbSize = PictureSize.Medium
            End Select

            For i = 0 To 2
                ' When unchecked, all six fonts are stored as Nothing; when checked, clones are
                ' stored so the settings do not share Font objects with the selector boxes.
                If Not thumbCustomFont.Checked Then
                    Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbFonts(i) = Nothing
                    Settings.PanelConfiguration.PlayingTracks.SideBar.RightThumbFonts(i) = Nothing
                Else
                    Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbFonts(i) = CType(thumbLineFonts(i).Font.Clone, Font)
                    Settings.PanelConfiguration.PlayingTracks.SideBar.RightThumbFonts(i) = CType(thumbLineFonts(3 + i).Font.Clone, Font)
                End If
                ' Each field box must hold a Field item here; the stored value is its Code.
                Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbFields(i) = CType(thumbLineFields(i).SelectedItem, Field).Code
                Settings.PanelConfiguration.PlayingTracks.SideBar.RightThumbFields(i) = CType(thumbLineFields(3 + i).SelectedItem, Field).Code
                Settings.PanelConfiguration.PlayingTracks.SideBar.LeftThumbContrast(i) = FieldHelper.GetContrastValue(thumbLineContrasts(i))
                Settings.PanelConfiguration.PlayingTracks.SideBar.RightThumbContrast(i) = FieldHelper.GetContrastValue(thumbLineContrasts(3 + i))
            Next
        End Sub

        Public Overrides Sub ScaleToFont()
            ' Rescales only this container's own bounds; the child controls were scaled in the
            ' constructor.
            Bounds = Display.GetFontScaledRectangle(Bounds)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Fills the background with the theme's input-panel colour instead of the default
            ' painting.
            e.Graphics.Clear(Settings.CurrentTheme.Colors.InputPanel.Default.BackColor)
        End Sub

        Private Sub thumbCustomFont_CheckedChanged(sender As Object, e As EventArgs)
            IsDirty = True
            ' Unchecking also discards any chosen fonts, so re-checking starts every row from no
            ' font.
            For i = 0 To 5
                thumbLineFonts(i).Enabled = thumbCustomFont.Checked
                If Not thumbCustomFont.Checked Then thumbLineFonts(i).Font = Nothing
            Next
        End Sub
    End Class
End Class

''' <summary>
''' Mini player layout settings, usable embedded with no parent or inside MiniPlayerSettingsEditor
''' with apply, OK and close buttons.
''' </summary>
Friend NotInheritable Class MiniPlayerSettingsPanel

    Public Sub New(Optional parent As MiniPlayerSettingsEditor = Nothing)
        Me.parentEditor = parent
        SuspendLayout()
        InitializeComponent()

        ' Without a parent, the designer controls move up 8 pixels.
        If parent Is Nothing Then
            For Each control As System.Windows.Forms.Control In Controls
                control.Top -= 8
            Next
        End If

        ' Scaling happens before the rows are built, so their positions come from already scaled
        ' labels.
        ScaleToFont()
        For i = 0 To 3
            Dim displayLineLabel As New Label
            ' Uses the same overlapping row step as the thumbnail rows; there are four rows,
            ' numbered 1 to 4.
            displayLineLabel.Location = New Point(modernFieldsLabel.Left, modernFieldsLabel.Bottom + ((i * (TextBox.DefaultHeight - 1)) + Display.DpiScaledPx(4)))
            displayLineLabel.Text = i + 1 & ":"
            displayLineLabels(i) = displayLineLabel

            Dim displayLineField As New ComboBox With {
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .MaxDropDownItems = 24,
                .Bounds = New Rectangle(displayLineLabel.Left + Display.DpiScaledPx(15), displayLineLabel.Top - Display.DpiScaledPx(3), (modernCustomFont.Left - modernFieldsLabel.Left) - Display.DpiScaledPx(15) - 2, TextBox.DefaultHeight),
                .TabIndex = 40 + (i * 3)
            }
            displayLineFields(i) = displayLineField

            Dim displayLineFont As New FontSelectorBox With {
                .Bounds = New Rectangle(modernCustomFont.Left, displayLineField.Top, (modernContrastLabel.Left - modernCustomFont.Left) - 3, TextBox.DefaultHeight),
                .Enabled = False
            }
            displayLineFont.Configure(Nothing, Fonts.Default, False)
            displayLineFonts(i) = displayLineFont

            Dim contrastBox As ComboBox = FieldHelper.PopulateContrastBox(New Point(modernContrastLabel.Left, displayLineField.Top), 41 + (i * 3), True)
            displayLineContrasts(i) = contrastBox
        Next

        Controls.AddRange(displayLineContrasts)
        Controls.AddRange(displayLineFonts)
        Controls.AddRange(displayLineFields)
        Controls.AddRange(displayLineLabels)

        ' Without a parent there is no editor to notify, so the buttons are disposed rather than
        ' wired.
        If parent Is Nothing Then
            applyButton.Dispose()
            actionButton.Dispose()
            closeButton.Dispose()
        Else
            BorderStyle = BorderStyle.FixedSingle
            AddHandler applyButton.Click, AddressOf applyButton_Click
            AddHandler actionButton.Click, AddressOf actionButton_Click
            AddHandler closeButton.Click, AddressOf closeButton_Click
        End If

        Localisation.SetTranslatedValues("MPL", Controls)
        modernCustomFont.Text = Localisation.GetTranslation("NPL.ctl.C36E6023", "custom font")
        ' Custom fonts read as on when the first stored font exists; UpdateConfiguration writes
        ' all four fonts or none.
        modernCustomFont.Checked = Settings.PanelConfiguration.MiniPlayer.Fonts(0) IsNot Nothing
        modernContrastLabel.Text = Localisation.GetTranslation("NPL.ctl.B3405FA7", "contrast:")

        ' Moves the checkboxes under the last generated row, 12 and then 2 scaled pixels apart.
        showTrackRating.Top = displayLineLabels(3).Bottom + Display.DpiScaledPx(12)
        showLastFmLove.Top = showTrackRating.Bottom + Display.DpiScaledPx(2)
        showTrackRating.Text = Localisation.GetTranslation("Sys.ctl.BFD2DA1B", "show track rating")
        showLastFmLove.Text = Localisation.GetTranslation("Sys.ctl.565D229", "show last.fm ""Love"" track button")

        ' Both layout options are set from the one WideLayoutFloating flag, as opposites.
        narrowLayout.Checked = Not Settings.PanelConfiguration.MiniPlayer.WideLayoutFloating
        wideLayout.Checked = Settings.PanelConfiguration.MiniPlayer.WideLayoutFloating
        modernShowSpectrum.Checked = Settings.PanelConfiguration.MiniPlayer.ShowVisualiser

        For i = 0 To 3
            FieldHelper.PopulateFieldBox(displayLineFields(i), Settings.PanelConfiguration.MiniPlayer.Fields(i), True, Nothing, Nothing)
            displayLineFonts(i).Font = Settings.PanelConfiguration.MiniPlayer.Fonts(i)
            FieldHelper.SetContrastBox(displayLineContrasts(i), Settings.PanelConfiguration.MiniPlayer.Contrast(i))
        Next

        showTrackRating.Checked = Settings.PanelConfiguration.MiniPlayer.ShowRating
        showLastFmLove.Checked = Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove

        ' When embedded, the panel ends 15 scaled pixels below the last checkbox.
        If parent Is Nothing Then
            Height = showLastFmLove.Bottom + Display.DpiScaledPx(15)
        End If

        ResumeLayout()
        ' Runs once here because the handlers below are attached after the initial Checked values
        ' are set, so those assignments do not trigger it.
        SetControlsEnabled()

        AddHandler modernCustomFont.Click, AddressOf modernCustomFont_Click
        AddHandler narrowLayout.CheckedChanged, AddressOf narrowLayout_CheckedChanged
    End Sub

    ''' <summary>
    ''' Saves every row even when the narrow layout has disabled it, so disabled values are stored
    ''' as shown.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration()
        Settings.PanelConfiguration.MiniPlayer.WideLayoutFloating = wideLayout.Checked
        Settings.PanelConfiguration.MiniPlayer.ShowVisualiser = modernShowSpectrum.Checked

        For i = 0 To 3
            Settings.PanelConfiguration.MiniPlayer.Fields(i) = CType(displayLineFields(i).SelectedItem, Field).Code
            ' Clones the selector font so the stored setting is independent of the control.
            Settings.PanelConfiguration.MiniPlayer.Fonts(i) = If(modernCustomFont.Checked, CType(displayLineFonts(i).Font.Clone, Font), Nothing)
            Settings.PanelConfiguration.MiniPlayer.Contrast(i) = FieldHelper.GetContrastValue(displayLineContrasts(i))
        Next

        Settings.PanelConfiguration.MiniPlayer.ShowRating = showTrackRating.Checked
        Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove = showLastFmLove.Checked
    End Sub

    ''' <summary>
    ''' Only narrowLayout is watched; SetControlsEnabled reads wideLayout, which the constructor
    ''' sets opposite to it.
    ''' </summary>
    Private Sub narrowLayout_CheckedChanged(sender As Object, e As EventArgs)
        SetControlsEnabled()
    End Sub

    ''' <summary>
    ''' The checkbox is enabled only in wide layout, so this runs only there; every font is cleared
    ''' on both check and uncheck.
    ''' </summary>
    Private Sub modernCustomFont_Click(sender As Object, e As EventArgs)
        Dim customFieldFonts As Boolean = modernCustomFont.Checked
        For i = 0 To 3
            displayLineFonts(i).Enabled = customFieldFonts
            displayLineFonts(i).Font = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Wide layout enables the spectrum, custom-font and row controls; the font boxes also need
    ''' custom fonts checked.
    ''' </summary>
    Private Sub SetControlsEnabled()
        Dim isWideLayout As Boolean = wideLayout.Checked

        modernShowSpectrum.Enabled = isWideLayout
        modernCustomFont.Enabled = isWideLayout
        For i = 0 To 3
            displayLineFields(i).Enabled = isWideLayout
            displayLineFonts(i).Enabled = isWideLayout AndAlso modernCustomFont.Checked
            displayLineContrasts(i).Enabled = isWideLayout
        Next
    End Sub

    ''' <summary>
    ''' Saves, then has the hosting editor raise ApplyChanges; the panel stays open.
    ''' </summary>
    Private Sub applyButton_Click(sender As Object, e As EventArgs)
        UpdateConfiguration()
        parentEditor.OnApplyChanges()
    End Sub

    ''' <summary>
    ''' Same as apply, then asks to close with OK.
    ''' </summary>
    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        UpdateConfiguration()
        parentEditor.OnApplyChanges()
        OnPanelClosing(DialogResult.OK)
    End Sub

    ''' <summary>
    ''' Closes with Cancel without saving, so edits since the last apply are not stored.
    ''' </summary>
    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        OnPanelClosing(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Nothing when embedded; the button handlers that use it are attached only when a parent is
    ''' supplied.
    ''' </summary>
    Private ReadOnly parentEditor As MiniPlayerSettingsEditor
    ''' <summary>
    ''' Four entries each, indices 0 to 3, one per display line.
    ''' </summary>
    Private displayLineLabels(3) As Label
    Private displayLineFields(3) As ComboBox
    Private displayLineFonts(3) As FontSelectorBox
    Private displayLineContrasts(3) As ComboBox

End Class

''' <summary>
''' Form that hosts the mini player settings panel and reports the panel's OK or Cancel choice as
''' its DialogResult.
''' </summary>
Friend NotInheritable Class MiniPlayerSettingsEditor
    Inherits Form

    Public Sub New()
        Text = Localisation.GetTranslation("MPL.frm.60FE290E", "Mini Player Layout Editor")
        ' Sizes the client area to the panel and places the panel at the returned location.
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Controls.Add(mainPanel)
        ' Opens 50 scaled pixels right of the mini player's left edge and 10 below its bottom,
        ' placed through SetBoundedLocation.
        SetBoundedLocation(Me, New Point(MusicBeeApplication.MiniPlayer.Left + Display.DpiScaledPx(50), MusicBeeApplication.MiniPlayer.Bottom + Display.DpiScaledPx(10)), True)
        AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
        ' Cancel is the default, so closing without a panel button reports Cancel.
        DialogResult = DialogResult.Cancel
    End Sub

    Public Event ApplyChanges As EventHandler

    ''' <summary>
    ''' Adopts the panel's result before closing, so the caller sees OK or Cancel.
    ''' </summary>
    Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
        DialogResult = result
        Close()
    End Sub

    ''' <summary>
    ''' Called by the panel after it has saved its settings.
    ''' </summary>
    Public Sub OnApplyChanges()
        RaiseEvent ApplyChanges(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Field initialisers run before the constructor body, so the panel already exists when New
    ''' adds it; passing Me gives it the buttons and the apply path.
    ''' </summary>
    Private ReadOnly mainPanel As New MiniPlayerSettingsPanel(Me)
End Class
