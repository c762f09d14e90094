' Hosts a sidebar tag editor. A header strip holds save, menu and close buttons, and below it sits
' a TagEditorPanel that does the actual editing. A grid calls Show with its selected files. Show
' decides whether editing is allowed, then LoadFiles fills the panel and decides which menu
' commands apply. Saving, undo, moving to the next track and closing all work through the panel.
' The grid passed to Show is kept so that focus can return to it and GotoNextTrack can ask it to
' move. Theme colours and menu images are prepared once in the shared constructor and used by
' every instance.
Imports System.ComponentModel
Imports MusicBee.Media

Friend NotInheritable Class TagEditorSidebar
    Inherits MusicBee.Controls.DesignerPanel

    ''' <summary>
    ''' Header colours shared by all instances, chosen and flattened once in the shared constructor.
    ''' The instance constructor assigns this same object to the panel's default colours and to the
    ''' toolbar.
    ''' </summary>
    Private Shared ReadOnly effectiveColors As ColorElement
    Private Shared ReadOnly closeWindowImage As Bitmap

    Private ReadOnly editToolBar As New MusicBee.Controls.CustomToolStrip()
    ''' <summary>
    ''' The button starts disabled, as set in New, and is enabled only by SetEnabled when Show finds
    ''' the selection editable and the application unlocked.
    ''' </summary>
    Private ReadOnly saveToolButton As New ToolStripButton(Localisation.GetTranslation("Tag.menu.SaCh", "Save Changes"), Nothing, New EventHandler(AddressOf saveButton_Click))
    Private ReadOnly menuButton As New MusicBee.Controls.PictureBox
    Private ReadOnly closeButton As New MusicBee.Controls.PictureBox()
    Private ReadOnly tagEditPanel As New TagEditorPanel(WindowDock.ContentPane)

    ''' <summary>
    ''' Grid given to the most recent Show. Focus return and GotoNextTrack both use it, so Show must
    ''' have run before either of them.
    ''' </summary>
    Private parentControl As IMediaFileGrid
    ''' <summary>
    ''' Files from the most recent Show, replaced by an empty list rather than Nothing. The undo
    ''' command reads its first element.
    ''' </summary>
    Private files As IList(Of MediaFile) = Nothing

    Private ReadOnly editMenu As New MusicBee.Controls.CustomContextMenuStrip()
    Private ReadOnly editUndoMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.UnCh", "Undo Changes"), New EventHandler(AddressOf editUndoMenuItem_Click))
    Private ReadOnly editTagInspectorMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.TaIn", "Tag Inspector"), New EventHandler(AddressOf tagInspectorMenuItem_Click))
    Private ReadOnly renameMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.ReFi", "Rename File"), New EventHandler(AddressOf renameMenuItem_Click))
    Private ReadOnly editAutoTagMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.AuNo", "Auto-Tag Now"), New EventHandler(AddressOf editAutoTagMenuItem_Click))
    Private ReadOnly editAutoTagSettingsMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.AuSe", "Auto-Tag Settings"))
    Private ReadOnly identifyTrackToolMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.IT(aSS", "Identify Track (by analysing Sound Signature)"), New EventHandler(AddressOf identifyTrackToolMenuItem_Click))
    Private ReadOnly retrieveTagsToolMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.UpTa", "Update Tags"), New EventHandler(AddressOf retrieveTagsToolMenuItem_Click))
    Private ReadOnly retrieveArtworkToolMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.UAfW", "Update Artwork from Web"), New EventHandler(AddressOf retrieveArtworkToolMenuItem_Click))
    Private ReadOnly retrieveLyricsToolMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.ULfW", "Update Lyrics from Web"), New EventHandler(AddressOf retrieveLyricsToolMenuItem_Click))
    Private ReadOnly inferTagsToolMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.ITfF", "Infer Tags from Filename"), New EventHandler(AddressOf inferTagsToolMenuItem_Click))
    Private ReadOnly showFloatingMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Tag.menu.SiFW", "Show in Floating Window"), New EventHandler(AddressOf showFloatingMenuItem_Click))

    Public Event AfterFilesUpdated(sender As Object, files As IList(Of MediaFile), updatedField As TagCode)

    Public Event Closing(sender As Object, e As CancelEventArgs)
    Public Event Closed As EventHandler

    Shared Sub New()
        ' If the theme leaves the sidebar header background empty, the tab selector's default
        ' colours are used instead.
        effectiveColors = If(Settings.CurrentTheme.Colors.SidebarTagEditorHeader.BackColor.IsEmpty, Settings.CurrentTheme.Colors.Panel.TabSelector.Default, Settings.CurrentTheme.Colors.SidebarTagEditorHeader)
        ' Setting the border and second background colour equal to the main background makes every
        ' surface drawn with these colours a single flat colour.
        effectiveColors.BorderColor = effectiveColors.BackColor
        effectiveColors.BackColor2 = effectiveColors.BackColor
        closeWindowImage = ImageGenerator.GetCloseButton(effectiveColors, False)

        ' Overwrites the shared small menu icon with a scaled copy in which the listed source
        ' colours are replaced by the header background and text colours, given in matching order.
        ' Because the ImageGallery entry itself is replaced, this runs once per type load, and any
        ' other user of the image sees the recoloured version.
        ImageGallery.OpenMenuSmall = ImagingHelper.GetScaledDisposableImage(ImagingHelper.RemapColors(ImageGallery.OpenMenuSmall, New Color() {Color.FromArgb(193, 210, 238), Color.FromArgb(0, 0, 0)}, New Color() {effectiveColors.BackColor, effectiveColors.ForeColor}))
        Dim buttonSurface As ColorElement = MusicBee.Controls.CustomToolStrip.GetButtonSurface(True)
        ' The highlighted icon is recoloured the same way, using the toolbar button surface's
        ' border, background and text colours in that order.
        ImageGallery.OpenMenuHighlighted = ImagingHelper.GetScaledDisposableImage(ImagingHelper.RemapColors(ImageGallery.OpenMenuHighlighted, New Color() {Color.FromArgb(50, 107, 197), Color.FromArgb(193, 210, 238), Color.FromArgb(0, 0, 0)}, New Color() {buttonSurface.BorderColor, buttonSurface.BackColor, buttonSurface.ForeColor}))
    End Sub

    Public Sub New()
        Colors.Default = effectiveColors
        Me.BackColor = Colors.Default.BackColor

        ' Layout is suspended on the panel and the toolbar until every child is configured and
        ' added, then both are resumed together near the end of the constructor.
        Me.SuspendLayout()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        editToolBar.SuspendLayout()
        editToolBar.Colors = effectiveColors
        editToolBar.AutoSize = False
        editToolBar.CanOverflow = False
        editToolBar.Dock = DockStyle.None
        editToolBar.GripStyle = ToolStripGripStyle.Hidden
        editToolBar.Items.Add(saveToolButton)
        editToolBar.Padding = New Padding(0)
        editToolBar.ShowBorders = False

        editAutoTagSettingsMenuItem.DropDownItems.AddRange(New ToolStripItem() {identifyTrackToolMenuItem, retrieveTagsToolMenuItem, retrieveArtworkToolMenuItem, retrieveLyricsToolMenuItem})
        editMenu.Items.AddRange(New ToolStripItem() {editUndoMenuItem, New ToolStripSeparator(), editAutoTagMenuItem, editAutoTagSettingsMenuItem, inferTagsToolMenuItem, New ToolStripSeparator(), editTagInspectorMenuItem, New ToolStripSeparator(), renameMenuItem, New ToolStripSeparator(), showFloatingMenuItem})

        saveToolButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        saveToolButton.Image = ImageGallery.EditSave
        saveToolButton.ImageScaling = ToolStripItemImageScaling.None
        saveToolButton.Margin = New Padding(1, 1, 0, 1)
        saveToolButton.Overflow = ToolStripItemOverflow.Never

        menuButton.Size = New Size(Display.IconSize, Display.IconSize)
        menuButton.Image = ImageGallery.OpenMenuSmall
        menuButton.ShowBorders = False
        menuButton.SizeMode = PictureBoxSizeMode.Normal
        menuButton.TabStop = False

        closeButton.Size = New Size(Display.IconSize, Display.IconSize)
        closeButton.Image = closeWindowImage
        closeButton.ShowBorders = False
        closeButton.SizeMode = PictureBoxSizeMode.Normal
        closeButton.TabStop = False

        tagEditPanel.TabIndex = 0
        tagEditPanel.Colors.Default.BackColor = Me.BackColor

        saveToolButton.Enabled = False

        ' The header controls go into the collection before tagEditPanel, so they sit in front of
        ' it in z-order. This matters because the panel's bounds start only 8 scaled pixels down
        ' and overlap the header buttons.
        Me.Controls.AddRange(New Control() {menuButton, closeButton, editToolBar})
        lastSize = Me.Size
        Initialise()

        Me.Controls.Add(tagEditPanel)

        editToolBar.ResumeLayout()
        Me.ResumeLayout()

        AddHandler menuButton.Click, New EventHandler(AddressOf menuButton_Click)
        AddHandler menuButton.MouseEnter, New EventHandler(AddressOf menuButton_MouseEnter)
        AddHandler menuButton.MouseLeave, New EventHandler(AddressOf menuButton_MouseLeave)

        AddHandler closeButton.Click, New EventHandler(AddressOf closeButton_Click)
        AddHandler closeButton.MouseEnter, New EventHandler(AddressOf closeButton_MouseEnter)
        AddHandler closeButton.MouseLeave, New EventHandler(AddressOf closeButton_MouseLeave)
    End Sub

    Public Shared ReadOnly Property FixedHeight As Integer
        Get
            ' Grows with the font height. At height 13 the result is 180 + 26 + 0 = 206. At height
            ' 15 it is 180 + 30 + 20 = 230. Below 13 the last term turns negative.
            Return 180 + Display.DefaultFontHeight * 2 + 10 * (Display.DefaultFontHeight - 13)
        End Get
    End Property

    Public ReadOnly Property IsDirty As Boolean
        Get
            Return tagEditPanel.IsDirty
        End Get
    End Property

    Public ReadOnly Property IsClosed As Boolean
        Get
            ' Visibility is the only closed flag here. Show sets Visible to True, and the close
            ' handler only raises events.
            Return Not Me.Visible
        End Get
    End Property

    ''' <summary>
    ''' Keeps the panel, the edit menu and the save button enabled or disabled together.
    ''' </summary>
    Private Sub SetEnabled(enabled As Boolean)
        tagEditPanel.Enabled = enabled
        If editMenu IsNot Nothing Then
            EnableEditMenu(enabled)
        End If
        saveToolButton.Enabled = enabled
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The top edge line uses the theme's header border colour when one is set. Otherwise it
        ' uses the background with its brightness adjusted by 0.075.
        Using borderPen As New Pen(If(Not Settings.CurrentTheme.Colors.SidebarTagEditorHeader.BorderColor.IsEmpty, Settings.CurrentTheme.Colors.SidebarTagEditorHeader.BorderColor, ColorElement.GetBrightnessAdjustedColor(Me.BackColor, 0.075F)))
            e.Graphics.DrawLine(borderPen, 0, 0, Me.Width, 0)
        End Using
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged()
        ' Integer division by 2 turns the extra font height into a vertical offset. A font height
        ' of 17 gives (17 - 13) \ 2 = 2, so the header controls move down 2 pixels.
        Dim displayAdjust As Integer = (Display.DefaultFontHeight - 13) \ 2
        ' The header controls are anchored to the right edge: the save toolbar starts 62 scaled
        ' pixels in, the menu button 35 and the close button 18. This gives save, menu, close from
        ' left to right.
        editToolBar.Bounds = New Rectangle(Me.Width - Display.DpiScaledPx(62), 3 + displayAdjust, Display.DpiScaledPx(25), Display.DpiScaledPx(22))
        closeButton.Bounds = New Rectangle(Me.Width - Display.DpiScaledPx(18), 6 + displayAdjust, Display.IconSize, Display.IconSize)
        menuButton.Bounds = New Rectangle(Me.Width - Display.DpiScaledPx(35), 6 + displayAdjust, Display.IconSize, Display.IconSize)
        ' The panel fills the full width and everything below the first 8 scaled pixels, so it
        ' reaches up behind the header buttons.
        tagEditPanel.Bounds = New Rectangle(0, Display.DpiScaledPx(8), Me.Width, Me.Height - Display.DpiScaledPx(8))
    End Sub

    Public Sub Show(parentControl As IMediaFileGrid, state As ShowState, files As IList(Of MediaFile))
        Me.Cursor = Cursors.WaitCursor
        Me.parentControl = parentControl
        ' A Nothing selection becomes an empty list, which LoadFiles then treats as nothing to
        ' edit.
        If files Is Nothing Then
            files = New List(Of MediaFile)()
        End If
        Me.files = files
        Dim enabled As Boolean = True
        ' The loop checks every file. A single bookmarked file or web URL disables editing for the
        ' whole selection, and a locked application disables it as well.
        For i As Integer = 0 To files.Count - 1
            If files(i).IsBookmarkedFile OrElse files(i).Url.Scheme = UrlScheme.Web Then
                enabled = False
            End If
        Next
        SetEnabled(enabled AndAlso Not Settings.EnvironmentSettings.ApplicationLocked)
        LoadFiles(state = ShowState.Activate)

        Me.Visible = True
        ' Focus moves into the panel only for an activating show. A NotActive show, such as the
        ' one undo uses, leaves focus where it was.
        If state = ShowState.Activate Then
            tagEditPanel.Focus()
        End If

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub LoadFiles(active As Boolean)
        Dim urlsEditable As Boolean
        ' With no files, everything is disabled and the panel is emptied rather than loaded.
        If files Is Nothing OrElse files.Count = 0 Then
            SetEnabled(False)
            urlsEditable = False
            tagEditPanel.Clear()
        Else
            tagEditPanel.Load(files, active)
            ' The panel's Enabled state after loading decides the menu. Show may already have set
            ' it to False through SetEnabled.
            urlsEditable = tagEditPanel.Enabled
            EnableEditMenu(urlsEditable)
            ' These lines narrow what EnableEditMenu just set and must come after it, or
            ' EnableEditMenu would re-enable them. Auto-tag is refused for a single virtual file,
            ' and rename also needs the panel's URL to be editable.
            editAutoTagMenuItem.Enabled = urlsEditable AndAlso Not tagEditPanel.IsSingleVirtualFile
            editAutoTagSettingsMenuItem.Enabled = urlsEditable AndAlso Not tagEditPanel.IsSingleVirtualFile
            renameMenuItem.Enabled = urlsEditable AndAlso tagEditPanel.UrlEnabled
        End If
    End Sub

    Private Sub EnableEditMenu(enabled As Boolean)
        editUndoMenuItem.Enabled = enabled
        editAutoTagMenuItem.Enabled = enabled
        editAutoTagSettingsMenuItem.Enabled = enabled
        ' Inferring tags from a filename is offered only when exactly one file is loaded.
        inferTagsToolMenuItem.Enabled = enabled AndAlso files IsNot Nothing AndAlso files.Count = 1
        editTagInspectorMenuItem.Enabled = enabled
        renameMenuItem.Enabled = enabled
    End Sub

    Public Function SaveWithPrompt(forceSave As Boolean) As DialogResult
        Return tagEditPanel.SaveWithPrompt(forceSave)
    End Function

    Public Sub Reload()
        tagEditPanel.Reload()
    End Sub

    Public Sub RefreshConfiguration()
        tagEditPanel.RefreshConfiguration()
    End Sub

    Private Sub OpenTagInspector()
        tagEditPanel.ShowTagInspector(True)
    End Sub

    Public Function Save() As Boolean
        ' A failed preparation stops the save and returns False without calling Save.
        If Not tagEditPanel.PrepareForSave() Then
            Return False
        End If
        Return tagEditPanel.Save(True, True)
    End Function

    ''' <summary>
    ''' Saves the current edits before asking the grid to move by direction. A direction of 0 only
    ''' saves, and focus always goes back to the active field afterwards.
    ''' </summary>
    Public Sub GotoNextTrack(direction As Integer)
        Dim saved As Boolean
        ' There are three outcomes. Preparation failure counts as not saved. A clean panel counts
        ' as saved without writing. Otherwise the result of Save decides.
        If Not tagEditPanel.PrepareForSave() Then
            saved = False
        ElseIf Not Me.IsDirty Then
            saved = True
        Else
            saved = tagEditPanel.Save(False, False)
        End If
        ' When the grid reports that it could not move, the panel stays on the same file and its
        ' modified status is reset after the save.
        If saved AndAlso direction <> 0 AndAlso Not parentControl.GotoNextFile(direction) Then
            tagEditPanel.ResetModifiedStatus()
        End If
        If tagEditPanel.ActiveField IsNot Nothing Then
            tagEditPanel.ActiveField.Focus()
        End If
    End Sub


    Private Sub menuButton_Click(sender As Object, e As EventArgs)
        ' The check marks are refreshed from settings each time the menu opens, because the toggle
        ' handlers only change settings.
        identifyTrackToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.IdentifyTrack
        retrieveTagsToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.RetrieveTags
        retrieveArtworkToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.RetrieveArtwork
        retrieveLyricsToolMenuItem.Checked = Settings.TaggingSettings.AutoTag.RetrieveLyrics
        ' The menu opens directly below the button, one icon height down from its top-left corner.
        editMenu.Show(menuButton, New Point(0, Display.IconSize))
    End Sub

    Private Sub menuButton_MouseEnter(sender As Object, e As EventArgs)
        menuButton.Image = ImageGallery.OpenMenuHighlighted
    End Sub

    Private Sub menuButton_MouseLeave(sender As Object, e As EventArgs)
        menuButton.Image = ImageGallery.OpenMenuSmall
    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        ' Any Closing handler can cancel, and in that case nothing is cleared or raised.
        Dim closingArgs As New CancelEventArgs()
        RaiseEvent Closing(Me, closingArgs)
        If closingArgs.Cancel Then
            Return
        End If
        ' Pending edits are discarded: the dirty flag is cleared, then the panel is aborted and
        ' emptied before Closed is raised.
        tagEditPanel.IsDirty = False
        tagEditPanel.Abort()
        tagEditPanel.Clear()
        ' Requires that Show has already stored a grid and that the grid is a Win32Control,
        ' because the cast is direct.
        DirectCast(parentControl, Win32Control).Focus()
        RaiseEvent Closed(Me, EventArgs.Empty)
    End Sub

    Private Sub closeButton_MouseEnter(sender As Object, e As EventArgs)
        closeButton.Image = ImageGallery.CloseWindowHighlighted
    End Sub

    Private Sub closeButton_MouseLeave(sender As Object, e As EventArgs)
        closeButton.Image = closeWindowImage
    End Sub

    Private Sub saveButton_Click(sender As Object, e As EventArgs)
        Me.Cursor = Cursors.WaitCursor

        Try
            ' The Return inside Try still runs the Finally block, so the wait cursor is restored
            ' on every path.
            If Not tagEditPanel.PrepareForSave() OrElse Not tagEditPanel.Save(True, False) Then
                Return
            End If
            ' Reloads only after a successful save, so the panel shows what is now
            ' stored.
            Reload()
            DirectCast(parentControl, Win32Control).Focus()

        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub editUndoMenuItem_Click(sender As Object, e As EventArgs)
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Undo reloads a fresh MediaFile built from the first file's URL and shows it without
            ' activating. With several files selected, only the first one is shown afterwards. The
            ' menu is disabled when no files are loaded, so files(0) exists whenever this handler
            ' can run.
            Show(parentControl, ShowState.NotActive, New MediaFile() {New MediaFile(files(0).Url)})
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub editAutoTagMenuItem_Click(sender As Object, e As EventArgs)
        tagEditPanel.ExecuteAutoTag()
    End Sub

    Private Sub identifyTrackToolMenuItem_Click(sender As Object, e As EventArgs)
        ' Each toggle flips only the stored setting. The check mark follows the next time the menu
        ' opens.
        Settings.TaggingSettings.AutoTag.IdentifyTrack = Not Settings.TaggingSettings.AutoTag.IdentifyTrack
    End Sub

    Private Sub retrieveTagsToolMenuItem_Click(sender As Object, e As EventArgs)
        Settings.TaggingSettings.AutoTag.RetrieveTags = Not Settings.TaggingSettings.AutoTag.RetrieveTags
    End Sub

    Private Sub retrieveArtworkToolMenuItem_Click(sender As Object, e As EventArgs)
        Settings.TaggingSettings.AutoTag.RetrieveArtwork = Not Settings.TaggingSettings.AutoTag.RetrieveArtwork
    End Sub

    Private Sub retrieveLyricsToolMenuItem_Click(sender As Object, e As EventArgs)
        Settings.TaggingSettings.AutoTag.RetrieveLyrics = Not Settings.TaggingSettings.AutoTag.RetrieveLyrics
    End Sub

    Private Sub inferTagsToolMenuItem_Click(sender As Object, e As EventArgs)
        tagEditPanel.ExecuteInferTagsFromFilename()
    End Sub

    Private Sub tagInspectorMenuItem_Click(sender As Object, e As EventArgs)
        tagEditPanel.ShowTagInspector(True)
    End Sub

    Private Sub renameMenuItem_Click(sender As Object, e As EventArgs)
        ' Rename passes MusicBeeApplication.DefaultWindowLocation to the panel's OrganiseFiles.
        tagEditPanel.OrganiseFiles(MusicBeeApplication.DefaultWindowLocation)
    End Sub

    Private Sub showFloatingMenuItem_Click(sender As Object, e As EventArgs)
        ' The dock setting is changed before the command is invoked, so the EditProperties command
        ' runs with the tag editor dock already set to Floating.
        Settings.PanelConfiguration.MainForm.TagEditorDock = WindowDock.Floating
        MusicBeeApplication.Commands.Invoke(ApplicationCommand.EditProperties, Nothing, Nothing)
    End Sub


End Class
