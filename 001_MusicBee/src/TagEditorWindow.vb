' Hosts a floating tag editor window that wraps a TagEditorPanel with a toolbar (undo, tag
' inspector, rename, an auto-tag split button and show-in-main-panel), previous/next navigation
' buttons, and save and close buttons. Show receives the files and the grid they came from, works
' out which tools are enabled, and loads the files into the panel. Previous/next navigation saves
' pending edits and then asks the parent grid to move to another file. When the user closes the
' window it is hidden and reset rather than disposed, so the same instance can be shown again. Its
' screen position is stored under "Tag.Location" on every move and read back on construction.
Imports System.ComponentModel

Friend Class TagEditorWindow
    Inherits Controls.Form

    ''' <summary>
    ''' Raised from OnFormClosing only when the user closes the window; a handler can set Cancel to
    ''' keep the window open with its edits intact.
    ''' </summary>
    Public Event Closing(sender As Object, e As CancelEventArgs)
    ''' <summary>
    ''' Raised after the panel has been cleared; the form itself stays alive for reuse.
    ''' </summary>
    Public Event Closed(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Set by Show; GotoNextTrack casts it to Win32Control and asks it to move to another file.
    ''' </summary>
    Private parentControl As IMediaFileGrid
    Private ReadOnly editToolBar As New Controls.CustomToolStrip
    ''' <summary>
    ''' Undo reloads the first file from the file manager, which discards unsaved panel changes.
    ''' </summary>
    Private ReadOnly resetToolButton As New ToolStripButton(Localisation.GetTranslation("Tag.menu.Undo", "Undo"), Nothing, AddressOf resetToolButton_Click)
    Private ReadOnly tagInspectorButton As New ToolStripButton(Localisation.GetTranslation("Tag.menu.TaIn", "Tag Inspector"), Nothing, AddressOf tagInspectorButton_Click)
    Private ReadOnly renameButton As New ToolStripButton(Localisation.GetTranslation("Tag.menu.Rename", "Rename"), Nothing, AddressOf renameButton_Click)
    ''' <summary>
    ''' Clicking the button part runs auto-tag; the drop-down items are created on the first
    ''' opening.
    ''' </summary>
    Private ReadOnly autoTagToolButton As New ToolStripSplitButton(Localisation.GetTranslation("Tag.menu.Auto-Tag", "Auto-Tag"))
    Private ReadOnly showInPanelToolButton As New ToolStripButton(Localisation.GetTranslation("Tag.menu.SiMP", "Show in Main Panel"), Nothing, AddressOf showInPanelToolButton_Click)
    Private ReadOnly borderLine As New Controls.Line
    ''' <summary>
    ''' Created here, but only added to the form's controls in OnShown.
    ''' </summary>
    Private ReadOnly tagEditPanel As New TagEditorPanel(WindowDock.Floating)
    Private ReadOnly controlsPanel As New Control
    Private ReadOnly nextButton As New Controls.Button
    Private ReadOnly prevButton As New Controls.Button
    Private ReadOnly closeButton As New Controls.Button
    Private ReadOnly saveButton As New Controls.Button
    ''' <summary>
    ''' Replaced by Show and by the undo button; LoadFiles passes it to the panel.
    ''' </summary>
    Private files As IList(Of Media.MediaFile) = Nothing
    ''' <summary>
    ''' The four arrow icons are built once, in the shared constructor, from the theme colours
    ''' current at that time.
    ''' </summary>
    Private Shared ReadOnly prevTrackDefaultIcon As Bitmap
    Private Shared ReadOnly prevTrackHighlightIcon As Bitmap
    Private Shared ReadOnly nextTrackDefaultIcon As Bitmap
    Private Shared ReadOnly nextTrackHighlightIcon As Bitmap
    ''' <summary>
    ''' These menu items stay Nothing until InitialiseAutoTagToolMenu runs on the first drop-down
    ''' opening.
    ''' </summary>
    Private identifyTrackToolMenuItem As Controls.CustomToolStripMenuItem
    Private retrieveTagsToolMenuItem As Controls.CustomToolStripMenuItem
    Private retrieveArtworkToolMenuItem As Controls.CustomToolStripMenuItem
    Private retrieveLyricsToolMenuItem As Controls.CustomToolStripMenuItem
    Private inferTagsToolMenuItem As Controls.CustomToolStripMenuItem

    Shared Sub New()

        'Build the coloured arrow icons
        Dim iconColor As Color = Settings.CurrentTheme.Colors.Controls.Button.Default(0.9)
        prevTrackDefaultIcon = ImagingHelper.RemapColors(ImageGallery.BrowseBackOn(0), iconColor, False)
        nextTrackDefaultIcon = ImagingHelper.RemapColors(ImageGallery.BrowseForwardOn(0), iconColor, False)
        iconColor = Settings.CurrentTheme.Colors.Controls.Button.Highlight(0.9)
        prevTrackHighlightIcon = ImagingHelper.RemapColors(ImageGallery.BrowseBackOn(0), iconColor, False)
        nextTrackHighlightIcon = ImagingHelper.RemapColors(ImageGallery.BrowseForwardOn(0), iconColor, False)

    End Sub

    Public Sub New()

        MyBase.New()
        Me.SuspendLayout()
        Me.controlsPanel.SuspendLayout()
        Me.editToolBar.SuspendLayout()
        Me.BackColor = If(Not Settings.CurrentTheme.Colors.TagEditorWindowBg.IsEmpty, Settings.CurrentTheme.Colors.TagEditorWindowBg, Me.tagEditPanel.Colors.Default.BackColor)
        Me.controlsPanel.BackColor = Me.tagEditPanel.Colors.Default.BackColor

        'Calculate font scaling adjustments
        Dim widthDelta As Integer = Display.GetDpiScaledWidth(576) + Display.GetFontScaledWidth(150) - 711
        ' Fonts larger than 9pt widen the window further; for example, 11pt gives defaultFontWidth
        ' = 130 + 2 * 50 = 230, and the delta grows by the scaled 230 minus 230.
        If Fonts.Default.SizeInPoints > 9.0F Then
            Dim defaultFontWidth As Integer = 130 + CInt((Fonts.Default.SizeInPoints - 9) * 50)
            widthDelta += Display.GetFontScaledWidth(defaultFontWidth) - defaultFontWidth
        End If
        ' Adds 18 px per pixel of font height above 13, inflated by a quarter of the extra DPI
        ' scale; font height 15 at DpiScale 1.5 gives 18 * 2 * 1.125 = 40.5, which CInt rounds to
        ' 40. Font heights below 13 make the delta negative.
        Dim heightDelta As Integer = CInt(18 * (Display.DefaultFontHeight - 13) * (1 + (Display.DpiScale - 1) * 0.25))

        'Set the dialog size
        Dim windowClientSize As New Size(564 + widthDelta, Display.DefaultFontHeight + 10 + 388 + heightDelta + MusicBee.Controls.Button.DefaultHeight + Display.DpiScaledPx(15))
        Me.SetClientSize(windowClientSize)
        Dim clientRect As Rectangle = MyBase.ClientRectangle

        'Tag editor panel
        Me.tagEditPanel.Bounds = New Rectangle(clientRect.X, clientRect.Y + Display.DefaultFontHeight + 17, clientRect.Width, 388 + heightDelta)
        Me.tagEditPanel.Colors.Default.BackColor = Me.BackColor
        Me.tagEditPanel.TabIndex = 1

        'Controls panel
        Me.controlsPanel.Bounds = New Rectangle(Me.tagEditPanel.Left + 3, Me.tagEditPanel.Bottom - 6, clientRect.Width - 6, MusicBee.Controls.Button.DefaultHeight + Display.DpiScaledPx(15))
        Me.controlsPanel.Controls.AddRange(New Control() {Me.nextButton, Me.prevButton, Me.closeButton, Me.saveButton})
        Me.controlsPanel.TabStop = False

        'Previous button
        Me.prevButton.Bounds = New Rectangle(Display.DpiScaledPx(10), (Me.controlsPanel.Height - MusicBee.Controls.Button.DefaultHeight) \ 2 + 2, Display.DpiScaledPx(30), MusicBee.Controls.Button.DefaultHeight)
        Me.prevButton.Padding = New Padding(0)

        'Next button
        Me.nextButton.Bounds = New Rectangle(Me.prevButton.Right + Display.DpiScaledPx(6), Me.prevButton.Top, Display.DpiScaledPx(30), MusicBee.Controls.Button.DefaultHeight)
        Me.nextButton.Padding = New Padding(0)

        'Cancel/close button
        Me.closeButton.Bounds = New Rectangle(550 + widthDelta - Display.GetFontScaledWidth(70), Me.prevButton.Top, Display.GetFontScaledWidth(70), MusicBee.Controls.Button.DefaultHeight)
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Text = Localisation.CloseValue

        'Save button
        Me.saveButton.Bounds = New Rectangle(Me.closeButton.Left - Display.GetFontScaledWidth(70) - Display.DpiScaledPx(10), Me.prevButton.Top, Display.GetFontScaledWidth(70), MusicBee.Controls.Button.DefaultHeight)
        Me.saveButton.Padding = New Padding(0)
        Me.saveButton.Text = Localisation.SaveValue

        Win32Control.Initialise(Me.controlsPanel)

        'Edit toolbar
        Me.editToolBar.AutoSize = False
        Me.editToolBar.Bounds = New Rectangle(clientRect.X, clientRect.Y, clientRect.Width, Display.DefaultFontHeight + 9)
        Me.editToolBar.CanOverflow = False
        Me.editToolBar.Dock = DockStyle.None
        Me.editToolBar.Font = Fonts.Default
        Me.editToolBar.GripStyle = ToolStripGripStyle.Hidden
        Me.editToolBar.Items.AddRange(New ToolStripItem() {Me.resetToolButton, Me.tagInspectorButton, Me.renameButton, Me.autoTagToolButton, Me.showInPanelToolButton})
        Me.editToolBar.Padding = New Padding(0, 1, 0, 0)
        Me.editToolBar.ShowBorders = False
        Me.editToolBar.TabIndex = 0
        Me.editToolBar.Initialise()

        'Undo button
        Me.resetToolButton.Margin = New Padding(3, 1, 6, 1)
        Me.resetToolButton.Overflow = ToolStripItemOverflow.Never
        Me.resetToolButton.Padding = New Padding(0, 0, 2, 0)
        Me.resetToolButton.ToolTipText = Localisation.GetTranslation("Tag.help.Uaucm", "Undo all unsaved changes made")

        'Inspect button
        Me.tagInspectorButton.Margin = New Padding(3, 1, 6, 1)
        Me.tagInspectorButton.Padding = New Padding(0, 0, 2, 0)
        Me.tagInspectorButton.ToolTipText = Localisation.GetTranslation("Tag.help.Vaeatrtsia", "View and edit all the raw tags stored in a music file")

        'Rename button
        Me.renameButton.Margin = New Padding(3, 1, 6, 1)
        Me.renameButton.Padding = New Padding(0, 0, 2, 0)
        Me.renameButton.ToolTipText = Localisation.GetTranslation("Tag.help.Rtmfoutv", "Rename this music file, organised using tag values")

        'Auto tag button
        Me.autoTagToolButton.Margin = New Padding(5, 1, 5, 1)
        Me.autoTagToolButton.Overflow = ToolStripItemOverflow.Never
        Me.autoTagToolButton.Padding = New Padding(0, 0, 2, 0)
        Me.autoTagToolButton.ToolTipText = Localisation.GetTranslation("Tag.help.Aratlaaaft", "Automatically retrieve artist, track, lyrics, album and artwork for this track")

        'Show in panel button
        Me.showInPanelToolButton.DisplayStyle = ToolStripItemDisplayStyle.Text
        Me.showInPanelToolButton.Margin = New Padding(0, 1, 0, 1)
        Me.showInPanelToolButton.Overflow = ToolStripItemOverflow.Never
        Me.showInPanelToolButton.Padding = New Padding(0, 0, 2, 0)

        'Border line
        Me.borderLine.Colors.Default = Settings.CurrentTheme.Colors.MenuBarSeparator
        Me.borderLine.Bounds = New Rectangle(clientRect.X, clientRect.Y + Display.DefaultFontHeight + 9, clientRect.Width, 1)
        If Not Settings.CurrentTheme.Colors.TagEditorMenuLine.IsEmpty Then
            Me.borderLine.Colors.Default.BackColor = Settings.CurrentTheme.Colors.TagEditorMenuLine
        End If

        'Add child controls
        MyBase.Controls.AddRange(New Control() {Me.borderLine, Me.editToolBar, Me.controlsPanel})

        'Final layout
        Me.editToolBar.ResumeLayout(False)
        Me.editToolBar.PerformLayout()
        ' The measurement uses the laid-out toolbar. If the show-in-panel button overruns the
        ' strip, undo is hidden to make room. Otherwise the spare width becomes its left margin,
        ' which right-aligns it 2 px from the edge; for example, a width of 600 with the button's
        ' right edge at 450 gives a margin of 148.
        If editToolBar.Width - showInPanelToolButton.Bounds.Right - 2 < 0 Then
            Me.resetToolButton.Visible = False
            Me.showInPanelToolButton.Margin = New Padding(5, 1, 5, 1)
        Else
            Me.showInPanelToolButton.Margin = New Padding(editToolBar.Width - showInPanelToolButton.Bounds.Right - 2, 1, 5, 1)
        End If
        Me.controlsPanel.ResumeLayout(False)
        ' An empty Point means no stored location, and the window then defaults to the main
        ' window's bottom-right corner, inset 5 px. A stored location of (0,0) is also empty, so
        ' it gets the same default.
        Dim windowLocation As Point = Settings.DialogStateSettings.GetValue(Of Point)("Tag.Location")
        If windowLocation.IsEmpty Then windowLocation = New Point(MusicBeeApplication.MainWindow.Right - Me.Width - 5, MusicBeeApplication.MainWindow.Bottom - Me.Height - 5)
        MusicBee.Controls.Form.SetBoundedLocation(Me, windowLocation, True)
        ' Enter triggers save, and Escape triggers the close button, whose DialogResult is Cancel.
        Me.AcceptButton = Me.saveButton
        Me.CancelButton = Me.closeButton
        Me.ResumeLayout()

        'Attach events
        Me.tagEditPanel.Enabled = False
        AddHandler Me.tagEditPanel.TagChanged, AddressOf tagEditPanel_TagChanged
        AddHandler Me.controlsPanel.Paint, AddressOf controlsPanel_Paint
        AddHandler Me.nextButton.Paint, AddressOf nextButton_Paint
        AddHandler Me.nextButton.Click, AddressOf nextButton_Click
        AddHandler prevButton.Paint, AddressOf prevButton_Paint
        AddHandler prevButton.Click, AddressOf prevButton_Click
        AddHandler Me.saveButton.Click, AddressOf saveButton_Click
        AddHandler Me.closeButton.Click, AddressOf closeButton_Click
        AddHandler autoTagToolButton.DropDownOpening, AddressOf autoTagToolButton_DropDownOpening
        AddHandler autoTagToolButton.ButtonClick, AddressOf autoTagToolButton_ButtonClick

    End Sub

    ''' <summary>
    ''' Only user-initiated closes are intercepted; any other close reason falls through and closes
    ''' the form normally.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)

        If e.CloseReason = CloseReason.UserClosing Then
            Dim args As New CancelEventArgs
            RaiseEvent Closing(Me, args)
            ' A handler cancelled the close, so focus returns to the editor and the edits are
            ' kept.
            If args.Cancel Then
                Me.Focus()
                e.Cancel = True
            Else
                ' The close is cancelled in this branch too, so the window survives for reuse.
                ' Dirty is cleared before Abort and Clear so that the reset does not see pending
                ' changes.
                Me.Owner.Activate()
                e.Cancel = True
                Me.tagEditPanel.IsDirty = False
                Me.tagEditPanel.Abort()
                Me.tagEditPanel.Clear()
                RaiseEvent Closed(Me, EventArgs.Empty)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Update paints the window first, and only then is the panel added and its initialisation
    ''' completed, which defers the panel's setup until after the first paint.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)

        Me.Update()
        Me.Controls.Add(Me.tagEditPanel)
        Me.tagEditPanel.CompleteInitialisation()

    End Sub

    Public ReadOnly Property IsDirty As Boolean
        Get
            Return Me.tagEditPanel.IsDirty
        End Get
    End Property

    ''' <summary>
    ''' Covers the panel and the toolbar editing tools only; callers set the save, previous/next and
    ''' show-in-panel buttons separately.
    ''' </summary>
    Private Sub SetEnabled(enabled As Boolean)

        Me.tagEditPanel.Enabled = enabled
        Me.resetToolButton.Enabled = enabled
        Me.tagInspectorButton.Enabled = enabled
        Me.renameButton.Enabled = enabled
        Me.autoTagToolButton.Enabled = enabled

    End Sub

    ''' <summary>
    ''' State Activate gives the panel focus and loads it as active, and Modal hides the navigation
    ''' buttons. The owner decides whether show-in-panel is offered and whether the window is
    ''' top-most.
    ''' </summary>
    Public Shadows Sub Show(owner As Form, parentControl As IMediaFileGrid, state As ShowState, files As IList(Of Media.MediaFile))

        Me.files = files
        Me.parentControl = parentControl

        'Only allow showing in the main panel if owned by the main window
        Me.showInPanelToolButton.Visible = owner Is MusicBeeApplication.MainWindow

        'Initialise top most
        If owner.TopMost <> Me.TopMost Then Me.TopMost = owner.TopMost
        ' With no files, everything is disabled and the panel is cleared rather than loaded.
        If files Is Nothing OrElse files.Count = 0 Then
            SetEnabled(False)
            Me.tagEditPanel.Clear()
            Me.saveButton.Enabled = False
        Else

            'Initialise enabled state
            Dim editEnabled As Boolean = True
            For i As Integer = 0 To files.Count - 1
                ' A single bookmarked file or web URL in the selection makes the whole selection
                ' read-only.
                If files(i).IsBookmarkedFile OrElse files(i).Url.Scheme = UrlScheme.Web Then
                    editEnabled = False
                End If
            Next i
            ' Editing is also disabled while the application is locked.
            SetEnabled(editEnabled AndAlso Not Settings.EnvironmentSettings.ApplicationLocked)
            Me.LoadFiles(state = ShowState.Activate)
            ' Rename also requires the panel to report UrlEnabled after loading.
            Me.renameButton.Enabled = Me.renameButton.Enabled AndAlso tagEditPanel.UrlEnabled
        End If

        'Hide tag nav buttons if this dialog is modal
        If state = ShowState.Modal Then
            Me.prevButton.Visible = False
            Me.nextButton.Visible = False
        ElseIf Not Me.prevButton.Visible Then
            Me.prevButton.Visible = True
            Me.nextButton.Visible = True
        End If
        Me.Text = Me.tagEditPanel.LoadedFileLabel
        ' A window that already has an owner is being reused, so it is only shown if hidden;
        ' otherwise it is shown for the first time with the given owner.
        If Not Me.Owner Is Nothing Then
            If Not Me.Visible Then MyBase.Show()
        Else
            MyBase.Show(owner)
        End If
        If state = ShowState.Activate Then Me.tagEditPanel.Focus()

        'Initialise TaIn enabled state
        Dim tagToolsEnabled As Boolean = Me.tagEditPanel.Enabled
        If Not files Is Nothing Then
            For Each file As Media.MediaFile In files
                If Media.File.IsVideoFile(file) AndAlso Not Media.File.IsMp4AudioFile(file.Url) Then
                    tagToolsEnabled = False
                    Exit For
                End If
            Next
        End If
        Me.tagInspectorButton.Enabled = tagToolsEnabled

        'Initialise Auto-Tag enabled state
        tagToolsEnabled = tagToolsEnabled AndAlso (files.Count = 1 OrElse Me.tagEditPanel.IsSingleVirtualFile)
        Me.autoTagToolButton.Enabled = tagToolsEnabled
        ' Restores the close label, which TagChanged switches to Cancel.
        Me.closeButton.Text = Localisation.CloseValue
        Me.saveButton.Enabled = Me.tagEditPanel.Enabled

    End Sub

    ''' <summary>
    ''' Navigation and undo only work on a single file, so a multi-file load disables the
    ''' previous/next and undo buttons.
    ''' </summary>
    Private Sub LoadFiles(active As Boolean)

        Me.tagEditPanel.Load(files, active)
        If files.Count = 1 Then
            Me.prevButton.Enabled = True
            Me.nextButton.Enabled = True
            Me.resetToolButton.Enabled = Me.tagEditPanel.Enabled
        Else
            Me.prevButton.Enabled = False
            Me.nextButton.Enabled = False
            Me.resetToolButton.Enabled = False
        End If
        Me.saveButton.Enabled = Me.tagEditPanel.Enabled

    End Sub

    ''' <summary>
    ''' Returns False without saving when PrepareForSave fails; otherwise returns the panel's save
    ''' result.
    ''' </summary>
    Public Function [Save]() As Boolean

        If Not Me.tagEditPanel.PrepareForSave Then Return False
        Return Me.tagEditPanel.Save(True, True)

    End Function

    Public Function SaveWithPrompt(forceSave As Boolean) As DialogResult
        Return Me.tagEditPanel.SaveWithPrompt(forceSave)
    End Function

    ''' <summary>
    ''' Reloads the panel and resets the close label, since any unsaved edits are gone.
    ''' </summary>
    Public Sub Reload()

        Me.tagEditPanel.Reload()
        Me.closeButton.Text = Localisation.CloseValue

    End Sub

    Public Sub RefreshConfiguration()
        Me.tagEditPanel.RefreshConfiguration()
    End Sub

    Private Sub OpenTagInspector()
        Me.tagEditPanel.ShowTagInspector(True)
    End Sub

    ''' <summary>
    ''' The rectangle is one pixel smaller than the panel so the right and bottom border lines fall
    ''' inside the client area.
    ''' </summary>
    Private Sub controlsPanel_Paint(sender As Object, e As PaintEventArgs)

        'Draw a border around the panel
        Settings.CurrentTheme.Colors.InputPanel.Default.DrawRectangle(e.Graphics, ColorComponent.Border, New Rectangle(0, 0, Me.controlsPanel.Width - 1, Me.controlsPanel.Height - 1))

    End Sub

    ''' <summary>
    ''' Every move is persisted, and the constructor reads it back to place new windows.
    ''' </summary>
    Protected Overrides Sub OnLocationChanged(e As System.EventArgs)
        Settings.DialogStateSettings.SetValue(Of Point)("Tag.Location", Me.Location)
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)

        'Focus the dialog
        Me.Focus()
        MyBase.OnClick(e)

    End Sub

    ''' <summary>
    ''' Alt+Up and Alt+Down navigate between tracks; returning True consumes the key so the focused
    ''' field does not also handle it.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean

        'Goto previous track if [ALT] + [Up] is detected
        If keyData = (Keys.Alt Or Keys.Up) Then
            Me.GotoNextTrack(-1)
            Return True

            'Goto next track if [ALT] + [Down] is detected
        ElseIf keyData = (Keys.Alt Or Keys.Down) Then
            Me.GotoNextTrack(1)
            Return True

        Else
            Return MyBase.ProcessDialogKey(keyData)
        End If

    End Function

    ''' <summary>
    ''' The icon is highlighted while the mouse is over the button, found by mapping the cursor into
    ''' controlsPanel coordinates (the space of the button's Bounds). It is drawn 7 scaled pixels
    ''' from the left and centred vertically, plus 1 px.
    ''' </summary>
    Private Sub prevButton_Paint(sender As Object, e As PaintEventArgs)

        e.Graphics.DrawImage(If(Not Me.prevButton.Bounds.Contains(Me.controlsPanel.PointToClient(MousePosition)), prevTrackDefaultIcon, prevTrackHighlightIcon), New Point(Display.DpiScaledPx(7), 1 + (Me.prevButton.Height - prevTrackDefaultIcon.Height) \ 2))

    End Sub

    Private Sub prevButton_Click(sender As Object, e As EventArgs)

        GotoNextTrack(-1)

    End Sub

    Private Sub nextButton_Paint(sender As Object, e As PaintEventArgs)

        e.Graphics.DrawImage(If(Not Me.nextButton.Bounds.Contains(Me.controlsPanel.PointToClient(MousePosition)), nextTrackDefaultIcon, nextTrackHighlightIcon), New Point(Display.DpiScaledPx(7), 1 + (Me.nextButton.Height - nextTrackDefaultIcon.Height) \ 2))

    End Sub

    Private Sub nextButton_Click(sender As Object, e As EventArgs)

        Me.GotoNextTrack(1)

    End Sub

    ''' <summary>
    ''' Moves only if pending edits are ready and either nothing is dirty or the save succeeds. A
    ''' failed PrepareForSave or save leaves the current file loaded.
    ''' </summary>
    Public Sub GotoNextTrack(direction As Int32)

        Dim continueSwitch As Boolean

        If Not Me.tagEditPanel.PrepareForSave Then
            continueSwitch = False
        ElseIf Not Me.IsDirty Then
            continueSwitch = True
        Else
            continueSwitch = Me.tagEditPanel.Save(False, False)
        End If

        If continueSwitch Then
            ' The parent grid is treated as the focused control while it moves, and the Finally
            ' clears the override even if GotoNextFile throws.
            MusicBeeApplication.FocusedControlOverride = CType(Me.parentControl, Win32Control)
            Try
                Me.parentControl.GotoNextFile(direction)
            Finally
                MusicBeeApplication.FocusedControlOverride = Nothing
            End Try
        End If

        ' Whether or not the move happened, focus goes back to the panel's active field when it is
        ' a Win32Control.
        If TypeOf Me.tagEditPanel.ActiveField Is Win32Control Then CType(Me.tagEditPanel.ActiveField, Win32Control).Focus()

    End Sub

    ''' <summary>
    ''' A successful save closes the window, which goes through OnFormClosing; a failed save reloads
    ''' the panel and drops the edits. The early Return still runs the Finally. IsDisposed is
    ''' checked because Close may dispose the form when the close is not intercepted.
    ''' </summary>
    Private Sub saveButton_Click(sender As Object, e As EventArgs)

        Me.Cursor = Cursors.WaitCursor
        Try
            If Not Me.tagEditPanel.PrepareForSave() Then Return
            If Me.tagEditPanel.Save(True, False) Then
                Me.Close()
            Else
                Me.Reload()
            End If
        Finally
            If Not Me.IsDisposed Then Me.Cursor = Cursors.Default
        End Try

    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs)

        'not saving dialog is closing
        Me.tagEditPanel.IsDirty = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' Undo is only enabled for a single file (see LoadFiles). It fetches a fresh MediaFile by the
    ''' same URL from the file manager and reloads it inactive, which throws away the panel's edits.
    ''' </summary>
    Private Sub resetToolButton_Click(sender As Object, e As EventArgs)

        Me.Cursor = Cursors.WaitCursor
        Try
            Me.files = New Media.MediaFile() {Media.FileManager.GetFile(files(0).Url)}
            Me.LoadFiles(False)
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' The menu is built once; the check marks take the settings at that moment, and each item's
    ''' click handler keeps its mark in step afterwards.
    ''' </summary>
    Private Sub autoTagToolButton_DropDownOpening(sender As Object, e As EventArgs)

        If Me.autoTagToolButton.DropDownItems.Count = 0 Then
            Me.InitialiseAutoTagToolMenu()
            Me.identifyTrackToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.IdentifyTrack
            Me.retrieveTagsToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.RetrieveTags
            Me.retrieveArtworkToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.RetrieveArtwork
            Me.retrieveLyricsToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.RetrieveLyrics
        End If

    End Sub

    Private Sub autoTagToolButton_ButtonClick(sender As Object, e As EventArgs)

        Me.tagEditPanel.ExecuteAutoTag()

    End Sub

    Private Sub identifyTrackToolMenuItem_Click(sender As Object, e As EventArgs)

        ' Toggles the stored setting and mirrors the new value on the menu item; the other three
        ' toggles work the same way.
        Settings.TaggingSettings.AutoTag.IdentifyTrack = Not Settings.TaggingSettings.AutoTag.IdentifyTrack
        Me.identifyTrackToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.IdentifyTrack

    End Sub

    Private Sub retrieveTagsToolMenuItem_Click(sender As Object, e As EventArgs)

        Settings.TaggingSettings.AutoTag.RetrieveTags = Not Settings.TaggingSettings.AutoTag.RetrieveTags
        Me.retrieveTagsToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.RetrieveTags

    End Sub

    Private Sub retrieveArtworkToolMenuItem_Click(sender As Object, e As EventArgs)

        Settings.TaggingSettings.AutoTag.RetrieveArtwork = Not Settings.TaggingSettings.AutoTag.RetrieveArtwork
        Me.retrieveArtworkToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.RetrieveArtwork

    End Sub

    Private Sub retrieveLyricsToolMenuItem_Click(sender As Object, e As EventArgs)

        Settings.TaggingSettings.AutoTag.RetrieveLyrics = Not Settings.TaggingSettings.AutoTag.RetrieveLyrics
        Me.retrieveLyricsToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.RetrieveLyrics

    End Sub

    ''' <summary>
    ''' Unlike the other items, this one runs an action immediately and keeps no check state.
    ''' </summary>
    Private Sub inferTagsToolMenuItem_Click(sender As Object, e As EventArgs)

        Me.tagEditPanel.ExecuteInferTagsFromFilename()

    End Sub

    Private Sub tagInspectorButton_Click(sender As Object, e As EventArgs)

        Me.tagEditPanel.ShowTagInspector(True)

    End Sub

    Private Sub renameButton_Click(sender As Object, e As EventArgs)

        Me.tagEditPanel.OrganiseFiles(New Point(Me.Left + 20, Me.Top + 30))

    End Sub

    ''' <summary>
    ''' Any edit in the panel relabels close as Cancel; Show and Reload set it back to Close.
    ''' </summary>
    Private Sub tagEditPanel_TagChanged(sender As Object, e As EventArgs)

        Me.closeButton.Text = Localisation.CancelValue

    End Sub

    ''' <summary>
    ''' A separator divides the four toggle items from the one-off infer-tags action.
    ''' </summary>
    Private Sub InitialiseAutoTagToolMenu()

        Me.identifyTrackToolMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.IT(aSS", "Identify Track (by analysing Sound Signature)"), AddressOf identifyTrackToolMenuItem_Click)
        Me.identifyTrackToolMenuItem.ToolTipText = Localisation.GetTranslation("Tag.help.Iatbaidss", "Identifies a track by analysing its' digital sound signature")
        Me.retrieveTagsToolMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.UpTa", "Update Tags"), AddressOf retrieveTagsToolMenuItem_Click)
        Me.retrieveArtworkToolMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.UAfW", "Update Artwork from Web"), AddressOf retrieveArtworkToolMenuItem_Click)
        Me.retrieveLyricsToolMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.ULfW", "Update Lyrics from Web"), AddressOf retrieveLyricsToolMenuItem_Click)
        Me.inferTagsToolMenuItem = New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.ITfF", "Infer Tags from Filename"), AddressOf inferTagsToolMenuItem_Click)
        Me.autoTagToolButton.DropDownItems.AddRange(New ToolStripItem() {Me.identifyTrackToolMenuItem, Me.retrieveTagsToolMenuItem, Me.retrieveArtworkToolMenuItem, Me.retrieveLyricsToolMenuItem, New ToolStripSeparator, Me.inferTagsToolMenuItem})

    End Sub

    ''' <summary>
    ''' Switches the tag editor's dock setting to the content pane, then invokes the EditProperties
    ''' command, which runs with that setting already changed.
    ''' </summary>
    Private Sub showInPanelToolButton_Click(sender As Object, e As EventArgs)

        Settings.PanelConfiguration.MainForm.TagEditorDock = WindowDock.ContentPane
        MusicBeeApplication.Commands.Invoke(ApplicationCommand.EditProperties, Nothing, Nothing)

    End Sub

End Class
