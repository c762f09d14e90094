' Hosts the Preferences dialog: a list of 16 tab names on the left, and one settings panel per tab
' that is created lazily on first selection and then only hidden and shown. Apply, Save, closing
' and the library panel's closing request all go through SaveSettings, which validates and commits
' every created panel in index order and then raises ApplyChanges. The public Is... flags and
' MoveLibraryTo are fields for the caller to read after the dialog returns. A non-default
' gotoTabIndex puts the dialog in fixed mode: the list shows one entry, and that tab index
' replaces the list position when choosing the panel.
#Region "SystemConfigurationDialog"
Friend NotInheritable Class SystemConfigurationDialog
    Inherits Controls.Form

#Region "Events"
    Public Event ApplyChanges As EventHandler

#End Region

#Region "Fields (Public)"
    ''' <summary>
    ''' These values are positions in both the options array and the panels array, so they must stay
    ''' in step with both.
    ''' </summary>
    Public Const Layout1Tab As Integer = 1
    Public Const SortGroupingTab As Integer = 9
    Public Const InternetTab As Integer = 10
    Public Const FileConvertersTab As Integer = 13

    ''' <summary>
    ''' Set by the Apply button once a panel has switched it into Restart mode.
    ''' </summary>
    Public IsRestartNeeded As Boolean
    Public IsIconChanged As Boolean = False
    Public MoveLibraryTo As FolderLocation = FolderLocation.Empty
    Public IsPanelLayoutChanged As Boolean = False
    Public IsFilesReloadNeeded As Boolean = False
    Public IsFilesMoved As Boolean = False
    Public IsPlaylistsReloadNeeded As Boolean = False
    Public IsCustomFieldsChanged As Boolean = False
    Public IsVirtualFieldsChanged As Boolean = False
#End Region

#Region "Fields (Private)"
    Private colors As ColorElement

    Private rememberPosition As Boolean
    Private fixedTabIndex As Integer
    ''' <summary>
    ''' -1 until the first panel is shown; after that it indexes the visible panel, which is hidden
    ''' on the next switch.
    ''' </summary>
    Private lastTabIndex As Integer = -1

    ''' <summary>
    ''' Passed only to the Layout (1) panel when it is created.
    ''' </summary>
    Private gotoItemIndex As Integer

    Private librarySettingsPanel As SystemConfigurationPanel7

    Private ripSettingsPanel As SystemConfigurationPanel12

    Private ReadOnly messageFilter As New MouseMessageFilter(Me)

    Private ReadOnly optionsSelector As New Controls.ListBox
    Private ReadOnly applyButton As New Controls.Button
    Private ReadOnly actionButton As New Controls.Button
    Private ReadOnly closeButton As New Controls.Button

    Private ReadOnly options() As String = {
        Localisation.GetTranslation("Sys.tab.E6571567", "General"), ' do not change LocIDs
        Localisation.GetTranslation("Sys.tab.344CEE48", "Layout (1)"),
        Localisation.GetTranslation("Sys.tab.BDFB62DA", "Layout (2)"),
        Localisation.GetTranslation("Sys.tab.B78A12E5", "Hotkeys"),
        Localisation.GetTranslation("Sys.tab.F3383E21", "Player"),
        Localisation.GetTranslation("Sys.tab.F0558E40", "Now Playing"),
        Localisation.GetTranslation("Sys.tab.A0B3BB6D", "Library"),
        Localisation.GetTranslation("Sys.tab.CE2A10C7", "Tags (1)"),
        Localisation.GetTranslation("Sys.tab.63C7B46F", "Tags (2)"),
        Localisation.GetTranslation("Main.menu.Sorting", "Sorting/Grouping"),
        Localisation.GetTranslation("Sys.tab.C0396A02", "Internet"),
        Localisation.GetTranslation("Sys.tab.34F5409E", "CD Ripping"),
        Localisation.GetTranslation("Sys.tab.39A0A939", "Tools"),
        Localisation.GetTranslation("Sys.tab.14899AE7", "File Converters"),
        Localisation.GetTranslation("Sys.tab.5ECDF7F9", "Devices"),
        Localisation.GetTranslation("Sys.tab.9DE59E88", "Plugins")}

    ''' <summary>
    ''' Sixteen slots, one per entry in options. A slot stays Nothing until its tab is first
    ''' selected.
    ''' </summary>
    Private ReadOnly panels(15) As Controls.SettingsPanel
    Private ReadOnly restartText As String = Localisation.GetTranslation("Sys.btn.Restart", "Restart")

    ''' <summary>
    ''' Y of the separator line. It also sets the bottom edge of the option list and of each panel.
    ''' </summary>
    Private ReadOnly separatorLineY As Integer = Display.GetFontScaledHeight(576)
#End Region

#Region "Construction and Destruction"
    Public Sub New(ByVal location As Point,
                   Optional gotoTabIndex As Integer = -1,
                   Optional gotoItemIndex As Integer = -1)

        ' Save constructor arguments.
        Me.fixedTabIndex = gotoTabIndex
        ' The window position is restored and saved only when the dialog opens without a fixed
        ' tab.
        Me.rememberPosition = (gotoTabIndex = -1)
        Me.gotoItemIndex = gotoItemIndex

        ' An empty PreferencesPanel back color means the theme sets none, so the window and panel
        ' colours are used instead.
        If Not Settings.CurrentTheme.Colors.PreferencesPanel.BackColor.IsEmpty Then
            Me.colors = Settings.CurrentTheme.Colors.PreferencesPanel
        Else
            Me.colors.BackColor = Settings.CurrentTheme.Colors.WindowBackColor
            Me.colors.BorderColor = Settings.CurrentTheme.Colors.Panel.Body.Default.BorderColor
        End If

        Me.BackColor = Me.colors.BackColor

        Me.SuspendLayout()

        'me
        Me.Text = Localisation.GetTranslation("Sys.frm.164AB831", "Preferences")

        'optionsSelector
        Me.optionsSelector.Bounds = New Rectangle(4, 4, 121, 568)
        Me.optionsSelector.RowColors = Settings.CurrentTheme.Colors.Controls.SystemPreferencesMenu
        Me.optionsSelector.AlternateRowColors = Me.optionsSelector.RowColors
        Me.optionsSelector.OwnerDraw = True
        Me.optionsSelector.ShowBorders = False

        Me.optionsSelector.ItemHeight = Display.DefaultFontHeight + Display.DpiScaledPx(9)

        'applyButton
        Me.applyButton.Bounds = New Rectangle(364, 589, 75, 21)
        Me.applyButton.Text = Localisation.ApplyValue

        'actionButton
        Me.actionButton.Bounds = New Rectangle(447, 589, 75, 21)
        Me.actionButton.Text = Localisation.SaveValue

        'closeButton
        Me.closeButton.DialogResult = DialogResult.Cancel
        Me.closeButton.Bounds = New Rectangle(530, 589, 75, 21)
        Me.closeButton.Text = Localisation.CloseValue

        'add controls
        Dim childControls() As Win32Control =
            {Me.optionsSelector,
            Me.applyButton,
            Me.actionButton,
            Me.closeButton}

        ' Add controls that are children of this container.
        Me.Controls.AddRange(childControls)

        ' Set correct location and size.
        Dim clientRect As Rectangle = Me.ClientRectangle
        For Each control As Win32Control In childControls
            control.ScaleToFont()

            control.Location = New Point(clientRect.X + control.Left,
                                         clientRect.Y + control.Top)
        Next control

        Me.SetClientSize(Display.GetFontScaledSize(New Size(616, 612)))

        Dim workingRect As Rectangle = Screen.GetWorkingArea(location)
        ' Allows 6 scaled pixels of overshoot. If the scaled 616x612 client does not fit the
        ' screen's working area, the form is shrunk to fit and the buttons are moved up.
        Dim isScreenAvailable As Boolean = Me.Height <= workingRect.Height + Display.DpiScaledPx(6)

        If Not isScreenAvailable Then
            Me.Height = workingRect.Height + Display.DpiScaledPx(6)

            'adjust buttons to new height
            Me.actionButton.Top = Me.DefaultPanelBounds.Top + Me.ClientSize.Height - MusicBee.Controls.Button.DefaultHeight
            Me.closeButton.Top = Me.actionButton.Top
            Me.applyButton.Top = Me.actionButton.Top
        End If

        Me.optionsSelector.Height = Me.separatorLineY - Display.DpiScaledPx(4)

        Me.CancelButton = Me.closeButton
        Me.AcceptButton = Me.actionButton

        If Me.rememberPosition Then
            ' A stored rectangle from an earlier session replaces the requested location. An empty
            ' one keeps the requested location.
            clientRect = Settings.DialogStateSettings.GetValue(Of Rectangle)("Sys.Bounds")

            If Not clientRect.IsEmpty Then
                location = clientRect.Location
            End If
        End If

        MusicBee.Controls.Form.SetBoundedLocation(Me, location, isScreenAvailable)

        Me.ResumeLayout()

        'event handlers
        AddHandler Me.optionsSelector.DrawItem, AddressOf optionsSelector_DrawItem
        AddHandler Me.optionsSelector.KeyDown, AddressOf optionsSelector_KeyDown
        AddHandler Me.optionsSelector.SelectedIndexChanged, AddressOf optionsSelector_SelectedIndexChanged
        AddHandler Me.closeButton.Click, AddressOf closeButton_Click
        AddHandler Me.applyButton.Click, AddressOf applyButton_Click
        AddHandler Me.actionButton.Click, AddressOf actionButton_Click

        ' Load appropriate options on the left side.
        If Me.fixedTabIndex <> -1 Then
            ' Fixed mode lists one item at list position 0. The selection handler maps it back to
            ' fixedTabIndex.
            Me.optionsSelector.AddItem(Me.options(Me.fixedTabIndex))
        Else
            For i As Integer = 0 To Me.options.Length - 1
                Me.optionsSelector.AddItem(Me.options(i))
            Next i
        End If

        ' Runs only after the handlers are attached, so the change event builds and shows the
        ' first panel.
        Me.optionsSelector.SelectedIndex = 0 'cause selectedindexchanged event => other parts of ui initiate

    End Sub

    ''' <summary>
    ''' Only a user close prompts about unsaved changes; any other close reason returns at once.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If e.CloseReason <> CloseReason.UserClosing Then Return

        ' Re-enables the global keyboard handler before anything else, so it happens even when the
        ' close is later cancelled.
        KeyboardHandler.Enabled = True

        Dim dirty As Boolean = False

        For i As Integer = 0 To Me.panels.Length - 1
            ' Only created panels can be dirty. The loop stops at the first dirty one.
            If Me.panels(i) Is Nothing OrElse Not Me.panels(i).IsDirty Then Continue For

            dirty = True

            Exit For
        Next i

        If dirty Then
            Select Case _
                MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question,
                                                       Localisation.GetTranslation("Sys.msg.Oomvhba-dy", "One or more values have been amended - do you want to save the changes?"),
                                                       MessageBoxButtons.YesNoCancel, DialogResult.Yes)

                ' If saving fails, for example because a panel fails validation, the close is
                ' cancelled and the dialog stays on the failing tab. Answering No falls through
                ' and closes without saving.
                Case DialogResult.Yes
                    If Me.SaveSettings() Then
                        Me.DialogResult = DialogResult.OK
                        Me.closeButton.DialogResult = DialogResult.OK
                    Else
                        e.Cancel = True
                        Me.closeButton.DialogResult = DialogResult.None
                    End If

                Case DialogResult.Cancel
                    e.Cancel = True
                    ' Cleared together with cancelling the close, so the close button does not
                    ' carry a Cancel result into the form that stays open.
                    Me.closeButton.DialogResult = DialogResult.None

            End Select
        End If

        If Not e.Cancel Then
            Me.Owner.Activate()
        End If
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        If Me.rememberPosition AndAlso
           Me.WindowState <> FormWindowState.Minimized Then

            ' Saves the whole bounds on every move while not minimised. The constructor reads back
            ' only its location.
            Settings.DialogStateSettings.SetValue(Of Rectangle)("Sys.Bounds", Me.Bounds)
        End If
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)

        Me.optionsSelector.Focus()

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The border is inset 3 scaled pixels on each side. The extra -1 keeps the right and
        ' bottom edges inside the client area.
        Dim px = Display.DpiScaledPx(3)
        Dim c = Me.ClientRectangle

        Using pen As New Pen(Me.colors.BorderColor)
            'border
            e.Graphics.DrawRectangle(pen, New Rectangle(c.X + px,
                                                        c.Y + px, c.Width - (px * 2) - 1,
                                                        c.Height - (px * 2) - 1))

            'separator line
            e.Graphics.DrawLine(pen, c.Left + px, c.Top + Me.separatorLineY, c.Right - px - 1, c.Top + Me.separatorLineY)

        End Using
    End Sub

#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Each row is owner-drawn: background and centred, ellipsis-trimmed text in the row's state
    ''' colours, then a border-colour line on the row's last pixel row.
    ''' </summary>
    Private Sub optionsSelector_DrawItem(sender As Object, e As Controls.ListViewDrawItemEventArgs)
        With e.Colors
            .FillRectangle(e.Graphics, e.Bounds)

            .DrawText(e.Graphics, CStr(Me.optionsSelector(e.ItemIndex)), Fonts.Default, e.Bounds, ContentAlignment.MiddleCenter, TextPaddingStyle.LeftAndRight, TextTrimStyle.EndEllipsis, 1.0)

        End With
        'draw line below
        Settings.CurrentTheme.Colors.Controls.SystemPreferencesMenu.Default.DrawLine(e.Graphics, ColorComponent.Border, 0, e.Bounds.Bottom - 1, e.Bounds.Width, e.Bounds.Bottom - 1)
    End Sub

    ''' <summary>
    ''' Only Ctrl+Tab and Ctrl+Shift+Tab are handled, and both wrap around. With 16 items, Ctrl+Tab
    ''' on index 15 goes to 0, and Ctrl+Shift+Tab on index 0 goes to 15. The key is suppressed so
    ''' the list does not also act on it.
    ''' </summary>
    Private Sub optionsSelector_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If Not e.Control Then Return

        If e.Shift AndAlso e.KeyCode = Keys.Tab Then
            e.Handled = True
            e.SuppressKeyPress = True
            If Me.optionsSelector.SelectedIndex = 0 Then
                Me.optionsSelector.SelectedIndex = Me.optionsSelector.ItemCount - 1
            Else
                Me.optionsSelector.SelectedIndex -= 1
            End If
        ElseIf e.KeyCode = Keys.Tab Then
            e.Handled = True
            e.SuppressKeyPress = True
            If Me.optionsSelector.SelectedIndex = Me.optionsSelector.ItemCount - 1 Then
                Me.optionsSelector.SelectedIndex = 0
            Else
                Me.optionsSelector.SelectedIndex += 1
            End If
        End If
    End Sub

    Private Sub optionsSelector_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' In fixed mode the tab index is always fixedTabIndex, whatever the list position.
        ' Otherwise the list position is the tab index, and -1 means nothing is selected.
        Dim index As Integer = If(Me.fixedTabIndex = -1, Me.optionsSelector.SelectedIndex, Me.fixedTabIndex)

        If index <> -1 Then
            If Me.panels(index) Is Nothing Then
                Select Case index
                    Case 0 : Me.panels(0) = New SystemConfigurationPanel1(Me)
                    Case 1 : Me.panels(1) = New SystemConfigurationPanel2(Me, Me.gotoItemIndex)
                    Case 2 : Me.panels(2) = New SystemConfigurationPanel3(Me)
                    Case 3 : Me.panels(3) = New SystemConfigurationPanel4(Me)
                    Case 4 : Me.panels(4) = New SystemConfigurationPanel5(Me)
                    Case 5 : Me.panels(5) = New SystemConfigurationPanel6(Me)
                    Case 6
                        ' The library and ripping panels are also kept in typed fields, because
                        ' the dialog listens to events that only those classes raise.
                        Me.librarySettingsPanel = New SystemConfigurationPanel7(Me)
                        Me.panels(6) = Me.librarySettingsPanel
                        AddHandler Me.librarySettingsPanel.PanelClosing, AddressOf onLibraryPanelClosing
                    Case 7 : Me.panels(7) = New SystemConfigurationPanel8(Me)
                    Case 8 : Me.panels(8) = New SystemConfigurationPanel9(Me)
                    Case 9 : Me.panels(9) = New SystemConfigurationPanel10(Me)
                    Case 10 : Me.panels(InternetTab) = New SystemConfigurationPanel11(Me)
                    Case 11
                        Me.ripSettingsPanel = New SystemConfigurationPanel12(Me)
                        Me.panels(11) = Me.ripSettingsPanel
                        AddHandler Me.ripSettingsPanel.EncoderSettingsRequested, AddressOf cdRipSettings_EncoderSettingsRequested
                    Case 12 : Me.panels(12) = New SystemConfigurationPanel13(Me)
                    Case 13 : Me.panels(FileConvertersTab) = New SystemConfigurationPanel14(Me)
                    Case 14 : Me.panels(14) = New SystemConfigurationPanel15(Me)
                    Case 15 : Me.panels(15) = New SystemConfigurationPanel16(Me)
                End Select

                ' Placed to the right of the list, from the list's top down to the separator line.
                ' The width leaves a scaled margin for the painted border.
                Me.panels(index).Bounds = New Rectangle(Me.optionsSelector.Right,
                                                        Me.optionsSelector.Top,
                                                        Me.ClientSize.Width - Me.optionsSelector.Width - Display.GetFontScaledWidth(4) - Display.DpiScaledPx(3) - 1,
                                                        Me.ClientRectangle.Top + Me.separatorLineY - Me.optionsSelector.Top)
                Me.Controls.Add(Me.panels(index))

                ' Any panel can switch the Apply button into Restart mode through this callback.
                Me.panels(index).RestartHandler = AddressOf Me.SetRestartButton
            End If

            If Me.lastTabIndex <> -1 Then
                Me.panels(Me.lastTabIndex).Visible = False
            End If
            Me.lastTabIndex = index

            Me.panels(index).TabStop = True
            Me.panels(index).Visible = True
            Me.panels(index).BringToFront()

            ' Kept above the new panel so a tall panel cannot cover the buttons.
            Me.closeButton.BringToFront()
            Me.actionButton.BringToFront()

            If index = 7 Then
                ' Bit 1 of MusicianCreditsWarning records that the notice was shown. Because it is
                ' set before the message appears, the notice is shown only once on the Tags (1)
                ' tab.
                If (Settings.EnvironmentConfiguration.MusicianCreditsWarning And 1) = 0 Then
                    Settings.EnvironmentConfiguration.MusicianCreditsWarning = Settings.EnvironmentConfiguration.MusicianCreditsWarning Or 1
                    MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Tag.msg.MuscCred2", "The Musician Credits custom field is edited in the Tag Editor using the Artist Splitter dialog (click ... on the artist field) and displayed using the ""Artists: Performers"" tag"))
                End If
            End If
        End If

        Me.optionsSelector.Focus()

    End Sub

    Private Function SaveSettings() As Boolean
        ' Repaints the form before the panels start saving.
        Me.Update()

        Try

            For i As Integer = 0 To Me.panels.Length - 1
                If Me.panels(i) Is Nothing Then Continue For

                ' Panels are checked in index order. The first invalid one is selected and saving
                ' stops, but the panels before it have already been written to configuration and
                ' marked clean.
                If Not Me.panels(i).ValidateConfiguration() Then
                    Me.optionsSelector.SelectedIndex = i

                    Return False
                End If

                Me.panels(i).UpdateConfiguration()
                Me.panels(i).IsDirty = False
            Next

            ' Raised only after every created panel is validated and updated. Any exception from
            ' the panels or from listeners is reported and turns into a failed save.
            RaiseEvent ApplyChanges(Me, EventArgs.Empty)

        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)

            Return False
        End Try

        Return True
    End Function

    Private Sub onLibraryPanelClosing(result As DialogResult, state As Object)
        ' A request from the library panel to close saves everything first. If the save fails, the
        ' dialog stays open.
        If Not Me.SaveSettings() Then Return

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cdRipSettings_EncoderSettingsRequested(ByVal sender As Object, ByVal e As EventArgs)
        ' Switches to the File Converters tab so the user can set up encoders for ripping.
        Me.optionsSelector.SelectedIndex = FileConvertersTab
    End Sub

    Private Sub applyButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.SaveSettings() Then Return
        ' Once SetRestartButton has run, Apply saves, flags a restart and closes with OK.
        If Me.applyButton.Text = Me.restartText Then
            Me.IsRestartNeeded = True
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Else
            ' After a plain Apply the change flags are cleared, so they describe only changes made
            ' after this point.
            Me.IsPanelLayoutChanged = False
            Me.IsFilesMoved = False
            Me.IsPlaylistsReloadNeeded = False
            Me.IsFilesReloadNeeded = False
            Me.IsIconChanged = False
            Me.IsCustomFieldsChanged = False
            Me.IsVirtualFieldsChanged = False
            Return
        End If
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.SaveSettings() Then Return

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Closing this way still runs OnFormClosing, which may prompt to save dirty panels and may
        ' cancel the close.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Given to every panel as its RestartHandler. The bold text marks Apply as the Restart action
    ''' that applyButton_Click checks for.
    ''' </summary>
    Private Sub SetRestartButton()
        Me.applyButton.Text = Me.restartText
        Me.applyButton.Font = Fonts.Bold
    End Sub

#End Region

End Class
#End Region
