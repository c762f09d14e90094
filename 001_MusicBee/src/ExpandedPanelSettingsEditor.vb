' Builds a settings dialog for the expanded artwork panel, laid out by hand in scaled pixels, with
' its controls loaded from PanelConfiguration.ArtworkPanel.ExpandedPanel in the constructor.
' Nothing is written back until ApplySettings runs from the Apply or Save button. ApplySettings
' copies every control into that configuration and then raises ApplyChanges so listeners can
' refresh. Save also closes the form, while Close discards pending edits. The "use custom font"
' box switches the five font selectors on and off through SetFontsEnabled, and the window position
' is remembered under "Exp.Bounds" between openings.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings

''' <summary>
''' DialogResult starts as Cancel and no button here sets another result, so callers learn of saved
''' edits through ApplyChanges rather than the dialog result.
''' </summary>
Friend NotInheritable Class ExpandedPanelSettingsEditor
    Inherits Form

#Region "Private Fields"
    ' Main Panel
    Private ReadOnly mainPanel As Panel

    ' Substitute Field
    Private ReadOnly autoPickColors As CheckBox

    ' Header
    Private ReadOnly headerLabel As Label

    ''' <summary>
    ''' Master switch for the five font selectors: when unchecked they are disabled and emptied, and
    ''' saving clears the stored fonts.
    ''' </summary>
    Private ReadOnly overrideFonts As CheckBox

    Private ReadOnly albumField As TextBoxLabel
    Private ReadOnly albumFont As FontSelectorBox

    Private ReadOnly albumArtistField As TextBoxLabel
    Private ReadOnly albumArtistFont As FontSelectorBox

    ' Grouping
    Private ReadOnly subHeaderLabel As Label
    Private ReadOnly subHeader As ComboBox
    Private ReadOnly subHeaderFont As FontSelectorBox

    ' Fields
    Private ReadOnly fieldsLabel As Label
    Private ReadOnly titleField As ComboBox
    ''' <summary>
    ''' Four extra-field pickers shown under the title picker; slots left at TagCode.None are
    ''' dropped on save.
    ''' </summary>
    Private ReadOnly extraFields As ComboBox()
    Private ReadOnly line1Font As FontSelectorBox
    Private ReadOnly line2Font As FontSelectorBox

    ' Options
    Private ReadOnly showRating As CheckBox
    Private ReadOnly showLastFmLove As CheckBox
    Private ReadOnly showArtwork As CheckBox
    Private ReadOnly showAllArtwork As CheckBox

    ' Actions
    Private ReadOnly applyButton As Button
    Private ReadOnly actionButton As Button
    Private ReadOnly closeButton As Button

    ''' <summary>
    ''' Holds the tag codes in the same order as titleField's items, so a selected index maps
    ''' straight back to its code.
    ''' </summary>
    Private ReadOnly titleFields As List(Of TagCode)
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised after each Apply or Save, once the configuration already holds the new values.
    ''' </summary>
    Public Event ApplyChanges As EventHandler
#End Region

#Region "Construction/Destruction"
    Public Sub New()
        Me.mainPanel = New Panel
        Me.autoPickColors = New CheckBox
        Me.headerLabel = New Label
        Me.overrideFonts = New CheckBox
        Me.albumField = New TextBoxLabel
        Me.albumFont = New FontSelectorBox
        Me.albumArtistField = New TextBoxLabel
        Me.albumArtistFont = New FontSelectorBox
        Me.subHeaderLabel = New Label
        Me.subHeader = New ComboBox
        Me.subHeaderFont = New FontSelectorBox
        Me.fieldsLabel = New Label
        Me.titleField = New ComboBox
        ' An upper bound of 3 gives four slots, matching the 0 To 3 loops in the constructor and
        ' in ApplySettings.
        Me.extraFields = New ComboBox(3) {}
        Me.line1Font = New FontSelectorBox
        Me.line2Font = New FontSelectorBox
        Me.showRating = New CheckBox
        Me.showLastFmLove = New CheckBox
        Me.showArtwork = New CheckBox
        Me.showAllArtwork = New CheckBox
        Me.applyButton = New Button
        Me.actionButton = New Button
        Me.closeButton = New Button
        Me.titleFields = New List(Of TagCode)()
        SuspendLayout()

        Text = Localisation.GetTranslation("EPS.msg.ExpPanSet", "Expanded Panel Settings")

        mainPanel.SuspendLayout()
        mainPanel.ShowBorders = True
        mainPanel.Size = Display.GetFontScaledSize(New Size(462, 446))

        Dim ctrlWidth As Integer = Display.GetFontScaledWidth(200)

        Dim leftColumn As Integer = Display.GetFontScaledWidth(15)
        Dim leftCtrlCol As Integer = leftColumn + Display.DpiScaledPx(20)
        ' Labels sit at leftColumn, controls are indented 20 px past them, and font selectors
        ' start 5 px after a control's width. If the scaling calls returned their inputs
        ' unchanged, these would be 15, 35 and 240.
        Dim rightCtrlCol As Integer = leftCtrlCol + ctrlWidth + Display.DpiScaledPx(5)

        '--------------------------
        ' Substitute Fields
        '--------------------------

        autoPickColors.Location = New Point(leftColumn, Display.GetFontScaledHeight(20))
        autoPickColors.TabIndex = 1
        autoPickColors.Text = Localisation.GetTranslation("EPS.msg.autopcol", "auto-pick panel colours")
        autoPickColors.Checked = PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor
        autoPickColors.Initialise()

        '--------------------------
        ' Header
        '--------------------------

        Dim nextLocation As Integer = Display.GetFontScaledHeight(55)
        ' Rows step one pixel less than a text box's height, so stacked boxes overlap by one
        ' pixel.
        Dim rowSpacing As Integer = TextBox.DefaultHeight - 1

        headerLabel.Location = New Point(leftColumn, nextLocation)
        headerLabel.Text = Localisation.GetTranslation("NPP.ctl.C035755C", "header:")
        headerLabel.Initialise()

        overrideFonts.Location = New Point(rightCtrlCol, nextLocation)
        overrideFonts.Text = Localisation.GetTranslation("NPL.ctl.E325DF3C", "use custom font")
        ' Custom fonts count as on when any of the five fonts is set.
        overrideFonts.Checked = (PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumTextFont IsNot Nothing) OrElse
            (PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumArtistTextFont IsNot Nothing) OrElse
            (PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeaderTextFont IsNot Nothing) OrElse
            (PanelConfiguration.ArtworkPanel.ExpandedPanel.Line1TextFont IsNot Nothing) OrElse
            (PanelConfiguration.ArtworkPanel.ExpandedPanel.Line2TextFont IsNot Nothing)

        ' A heading advances the layout by the font height plus 3 px before the controls it
        ' introduces.
        nextLocation += Display.DefaultFontHeight + Display.DpiScaledPx(3)

        albumField.Bounds = New Rectangle(leftCtrlCol, nextLocation, ctrlWidth, TextBox.DefaultHeight)
        albumField.Text = Localisation.GetTranslation(TagCode.Album, "Album")
        albumField.Initialise()

        albumFont.Bounds = New Rectangle(rightCtrlCol, nextLocation, ctrlWidth, TextBox.DefaultHeight)
        albumFont.Configure(Nothing, Fonts.Big5Bold, False)
        albumFont.Initialise()
        albumFont.Font = PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumTextFont

        nextLocation += rowSpacing

        albumArtistField.Bounds = New Rectangle(leftCtrlCol, nextLocation, ctrlWidth, TextBox.DefaultHeight)
        ' The album artist row is labelled with both album artist and year in one string.
        albumArtistField.Text = Localisation.GetTranslation(TagCode.AlbumArtist, "Album Artist") & " (" & Localisation.GetTranslation(TagCode.Year, "Year") & ")"
        albumArtistField.Initialise()

        albumArtistFont.Bounds = New Rectangle(rightCtrlCol, nextLocation, ctrlWidth, TextBox.DefaultHeight)
        albumArtistFont.Configure(Nothing, Fonts.Big3, False)
        albumArtistFont.Initialise()
        albumArtistFont.Font = PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumArtistTextFont

        ' Each group ends with an extra 8 px gap before the next heading.
        nextLocation += rowSpacing + Display.DpiScaledPx(8)

        '--------------------------
        ' Grouping
        '--------------------------

        subHeaderLabel.Location = New Point(leftColumn, nextLocation)
        subHeaderLabel.Text = Localisation.GetTranslation("PLE.ctl.2C8CF2E0", "sub-grouping header:")
        subHeaderLabel.Initialise()

        nextLocation += Display.DefaultFontHeight + Display.DpiScaledPx(3)

        subHeader.DropDownStyle = ComboBoxStyle.DropDownList
        subHeader.MaxDropDownItems = 24
        subHeader.Bounds = New Rectangle(leftCtrlCol, nextLocation, ctrlWidth, TextBox.DefaultHeight)
        subHeader.Initialise()
        FieldHelper.PopulateFieldBox(subHeader, PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeader, True, Nothing, Nothing)

        subHeaderFont.Bounds = New Rectangle(rightCtrlCol, nextLocation, ctrlWidth, TextBox.DefaultHeight)
        subHeaderFont.Configure(Nothing, Fonts.BigItalicBold, False)
        subHeaderFont.Initialise()
        subHeaderFont.Font = PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeaderTextFont

        nextLocation += rowSpacing + Display.DpiScaledPx(8)

        '--------------------------
        ' Fields
        '--------------------------

        fieldsLabel.Location = New Point(leftColumn, nextLocation)
        fieldsLabel.Text = Localisation.GetTranslation("EPS.msg.fielddisp", "fields displayed:")
        fieldsLabel.Initialise()

        nextLocation += Display.DefaultFontHeight + Display.DpiScaledPx(3)

        Dim ctrlLoc As New Point(leftCtrlCol, nextLocation)

        titleField.Bounds = New Rectangle(ctrlLoc, New Size(ctrlWidth, TextBox.DefaultHeight))
        titleField.DropDownStyle = ComboBoxStyle.DropDownList

        ' Stays 0, which selects Title, when the stored title field is not in the list.
        Dim index As Integer = 0

        titleFields.Add(TagCode.Title)
        titleFields.Add(TagCode.Artist)
        ' The order here fixes the item order: Title, Artist, then each virtual tag code.
        titleFields.AddRange(File.Tagging.VirtualTags.AllTagCodes)

        For Each titleCode As TagCode In titleFields
            If titleCode = PanelConfiguration.ArtworkPanel.ExpandedPanel.TitleField Then
                ' ItemCount is read before AddItem, so it equals the position this code is about
                ' to take; a stored Artist gives 1.
                index = Me.titleField.ItemCount
            End If
            Me.titleField.AddItem(Fields.GetValue(titleCode))
        Next titleCode

        Me.titleField.SelectedIndex = index
        Me.titleField.Initialise()

        line1Font.Bounds = New Rectangle(rightCtrlCol, ctrlLoc.Y, ctrlWidth, TextBox.DefaultHeight)
        line1Font.Configure(Nothing, Fonts.Big, False)
        line1Font.Initialise()
        line1Font.Font = PanelConfiguration.ArtworkPanel.ExpandedPanel.Line1TextFont
        ctrlLoc.Y += rowSpacing

        line2Font.Bounds = New Rectangle(rightCtrlCol, ctrlLoc.Y, ctrlWidth, TextBox.DefaultHeight)
        line2Font.Configure(Nothing, Fonts.Small2, False)
        line2Font.Initialise()
        line2Font.Font = PanelConfiguration.ArtworkPanel.ExpandedPanel.Line2TextFont

        ' The extra-field pickers start on the same row as line2Font and take TabIndex 10 to 13.
        For column As Integer = 0 To 3
            Dim extraField As New ComboBox
            extraField.Bounds = New Rectangle(ctrlLoc, New Size(ctrlWidth, TextBox.DefaultHeight))
            extraField.DropDownStyle = ComboBoxStyle.DropDownList
            extraField.MaxDropDownItems = 24
            extraField.TabIndex = 10 + column
            ' The stored array can be shorter than four because empty slots are dropped on save,
            ' so missing columns show None. For example, a stored one-element array fills column 0
            ' and leaves columns 1 to 3 at None.
            FieldHelper.PopulateFieldBox(extraField, If(column < PanelConfiguration.ArtworkPanel.ExpandedPanel.ExtraFields.Length, PanelConfiguration.ArtworkPanel.ExpandedPanel.ExtraFields(column), TagCode.None), True, Nothing, Nothing)
            extraField.Initialise()
            ctrlLoc.Y += rowSpacing

            Me.extraFields(column) = extraField
        Next column

        ' Leaves a 6 px gap between the last field picker and the option checkboxes.
        ctrlLoc.Y += Display.DpiScaledPx(6)

        showRating.Location = ctrlLoc
        showRating.Text = Localisation.GetTranslation("Sys.ctl.BFD2DA1B", "show track rating")
        showRating.TabIndex = 20
        showRating.Checked = PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackRating
        showRating.Initialise()
        ctrlLoc.Y += Display.DefaultFontHeight + Display.DpiScaledPx(4)

        showLastFmLove.Location = ctrlLoc
        showLastFmLove.TabIndex = 21
        showLastFmLove.Text = Localisation.GetTranslation("Sys.ctl.565D229", "show last.fm ""Love"" track button")
        showLastFmLove.Checked = PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackLove
        showLastFmLove.Initialise()
        ' A wider 12 px gap separates the artwork options from the track options above them.
        ctrlLoc.Y += Display.DefaultFontHeight + Display.DpiScaledPx(12)

        showArtwork.Location = ctrlLoc
        showArtwork.TabIndex = 21
        showArtwork.Text = Localisation.GetTranslation("EPS.ctl.A3A2EAA0", "show album artwork")
        ' The configuration stores the negative setting, so the box shows its inverse.
        showArtwork.Checked = Not PanelConfiguration.ArtworkPanel.ExpandedPanel.DisableArtwork
        showArtwork.Initialise()

        ctrlLoc.Y += Display.DefaultFontHeight + Display.DpiScaledPx(4)

        showAllArtwork.Location = ctrlLoc
        showAllArtwork.TabIndex = 22
        showAllArtwork.Text = Localisation.GetTranslation("EPS.msg.ShowAllAr", "enable all artwork to be selected and displayed")
        showAllArtwork.Checked = PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowAllArtwork
        showAllArtwork.Initialise()

        Dim actionCtrlWidth As Integer = Display.GetFontScaledWidth(70)
        ' All three buttons share one bottom row, placed 10 px above the panel's bottom edge.
        Dim actionCtrlY As Integer = mainPanel.Height - Button.DefaultHeight - Display.DpiScaledPx(10)

        closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        ' The buttons are chained leftward from the right edge: Close is 20 px in, and each
        ' earlier button sits 6 px left of the next. With an unscaled panel width of 462 and a
        ' button width of 70, Close, Save and Apply start at 372, 296 and 220.
        closeButton.Bounds = New Rectangle(mainPanel.Width - Display.GetFontScaledWidth(20) - actionCtrlWidth, actionCtrlY, actionCtrlWidth, Button.DefaultHeight)
        closeButton.Text = Localisation.CloseValue

        actionButton.Bounds = New Rectangle(closeButton.Left - Display.DpiScaledPx(6) - actionCtrlWidth, actionCtrlY, actionCtrlWidth, Button.DefaultHeight)
        actionButton.Text = Localisation.SaveValue

        applyButton.Bounds = New Rectangle(actionButton.Left - Display.DpiScaledPx(6) - actionCtrlWidth, actionCtrlY, actionCtrlWidth, Button.DefaultHeight)
        applyButton.Text = Localisation.ApplyValue

        ' The extra-field pickers are already an array of their own, so they are added in a second
        ' call.
        mainPanel.Controls.AddRange(New Control() {autoPickColors, headerLabel, overrideFonts, albumField, albumFont, albumArtistField, albumArtistFont, subHeaderLabel, subHeader, subHeaderFont, fieldsLabel, titleField, line1Font, line2Font, showRating, showLastFmLove, showArtwork, showAllArtwork, applyButton, actionButton, closeButton})
        mainPanel.Controls.AddRange(extraFields)

        applyButton.Initialise()
        actionButton.Initialise()
        closeButton.Initialise()
        mainPanel.Initialise()
        Controls.Add(mainPanel)
        mainPanel.ResumeLayout()

        ' Enter triggers Save and Escape triggers Close.
        AcceptButton = actionButton
        CancelButton = closeButton
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        ResumeLayout()

        ' Sizes the client area to the panel and places the panel at the point SetClientSize
        ' returns.
        mainPanel.Location = SetClientSize(mainPanel.Size)

        Dim lastLocation As Rectangle = DialogStateSettings.GetValue(Of Rectangle)("Exp.Bounds")

        ' An empty stored rectangle means no position has been saved yet, so the application's
        ' default location is used.
        SetBoundedLocation(Me, If(lastLocation.IsEmpty, MusicBeeApplication.DefaultWindowLocation, lastLocation.Location), True)

        ' Applies the initial checkbox state. When it is checked the loaded fonts are kept; when
        ' it is unchecked every stored font was already Nothing, so clearing them changes nothing.
        SetFontsEnabled()

        ' Handlers are attached only after every control holds its loaded value.
        AddHandler overrideFonts.Click, AddressOf overrideFonts_Click
        AddHandler applyButton.Click, AddressOf applyButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
    End Sub
#End Region

#Region "Event Handlers"
    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        ' Only moves of a window whose handle exists are stored, so the saved rectangle always
        ' comes from a live window.
        If IsHandleCreated Then DialogStateSettings.SetValue(Of Rectangle)("Exp.Bounds", Bounds)
    End Sub

    Private Sub overrideFonts_Click(sender As Object, e As EventArgs)
        SetFontsEnabled()
    End Sub

    ''' <summary>
    ''' Matches the selectors' Enabled state to the checkbox. Unchecking also empties the selectors,
    ''' so checking the box again starts from blank selectors rather than the earlier choices.
    ''' </summary>
    Private Sub SetFontsEnabled()
        Dim overrideFontsChecked As Boolean = overrideFonts.Checked
        albumFont.Enabled = overrideFontsChecked
        albumArtistFont.Enabled = overrideFontsChecked
        subHeaderFont.Enabled = overrideFontsChecked
        line1Font.Enabled = overrideFontsChecked
        line2Font.Enabled = overrideFontsChecked

        If overrideFontsChecked Then
            Return
        End If

        albumFont.Font = Nothing
        albumArtistFont.Font = Nothing
        subHeaderFont.Font = Nothing
        line1Font.Font = Nothing
        line2Font.Font = Nothing
    End Sub

    Private Sub applyButton_Click(sender As Object, e As EventArgs)
        ApplySettings()
    End Sub

    ''' <summary>
    ''' Save applies the changes and then closes; Close on its own applies nothing.
    ''' </summary>
    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        ApplySettings()
        Close()
    End Sub

    ''' <summary>
    ''' Copies every control into the shared configuration in one pass and then notifies listeners;
    ''' both Apply and Save route through here.
    ''' </summary>
    Private Sub ApplySettings()
        PanelConfiguration.ArtworkPanel.ExpandedPanel.AutoColor = autoPickColors.Checked
        PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeader = DirectCast(subHeader.SelectedItem, Field).Code

        ' Because titleFields parallels titleField's items, the selected index looks up the code
        ' directly.
        PanelConfiguration.ArtworkPanel.ExpandedPanel.TitleField = titleFields(titleField.SelectedIndex)

        Dim selectedFields As New List(Of TagCode)()

        ' None slots are skipped, so gaps close up. Pickers set to A, None, B, None save as {A,
        ' B}, and the dialog then reopens with B in column 1.
        For column As Integer = 0 To 3
            Dim code As TagCode = DirectCast(extraFields(column).SelectedItem, Field).Code
            If code <> TagCode.None Then
                selectedFields.Add(code)
            End If
        Next column

        PanelConfiguration.ArtworkPanel.ExpandedPanel.ExtraFields = selectedFields.ToArray()
        PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackRating = showRating.Checked
        PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowTrackLove = showLastFmLove.Checked
        ' Inverted back to match the negative setting the configuration stores.
        PanelConfiguration.ArtworkPanel.ExpandedPanel.DisableArtwork = Not showArtwork.Checked
        PanelConfiguration.ArtworkPanel.ExpandedPanel.ShowAllArtwork = showAllArtwork.Checked

        ' Clearing all five fonts is what leaves "use custom font" unchecked the next time the
        ' dialog opens.
        If Not overrideFonts.Checked Then
            PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumTextFont = Nothing
            PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumArtistTextFont = Nothing
            PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeaderTextFont = Nothing
            PanelConfiguration.ArtworkPanel.ExpandedPanel.Line1TextFont = Nothing
            PanelConfiguration.ArtworkPanel.ExpandedPanel.Line2TextFont = Nothing
        Else
            PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumTextFont = albumFont.Font
            PanelConfiguration.ArtworkPanel.ExpandedPanel.AlbumArtistTextFont = albumArtistFont.Font
            PanelConfiguration.ArtworkPanel.ExpandedPanel.SubHeaderTextFont = subHeaderFont.Font
            PanelConfiguration.ArtworkPanel.ExpandedPanel.Line1TextFont = line1Font.Font
            PanelConfiguration.ArtworkPanel.ExpandedPanel.Line2TextFont = line2Font.Font
        End If

        ' Raised last so handlers read the finished configuration.
        RaiseEvent ApplyChanges(Me, EventArgs.Empty)
    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        Close()
    End Sub
#End Region
End Class
