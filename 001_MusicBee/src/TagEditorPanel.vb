' Panel that frames an inner editor with previous, next, save, options-menu and close buttons.
' ShowTags stores the grid source and files and turns editing off when any file has a playback
' range or is a stream. RefreshFiles then hands the files to the editor and syncs which menu items
' are enabled. Previous and next go through MoveTrack and the grid source. Save closes child
' panels, saves and commits, while close lets ClosingRequest handlers cancel before it clears the
' editor and raises Completed.
Imports System.ComponentModel

Partial Friend NotInheritable Class TagEditorPanel
    Inherits ThemedUserControl

    ''' <summary>
    ''' Subscribers receive the changed files together with the tag code; outside code attaches
    ''' through AddTagsChangedHandler.
    ''' </summary>
    Public Delegate Sub TagsChangedHandler(sender As Object, changedFiles As IList(Of MediaFile), tagCode As Media.TagCode)
    Public Event TagsChanged As TagsChangedHandler
    Public Delegate Sub ClosingRequestHandler(sender As Object, e As CancelEventArgs)
    Public Event ClosingRequest As ClosingRequestHandler
    Public Event Completed As EventHandler
    ''' <summary>
    ''' Assigned by ShowTags. The save handler and CloseButtonClick cast it to TooltipControl to
    ''' return focus, and MoveTrack asks it to step by an offset, so it must be set before any of
    ''' those run.
    ''' </summary>
    Public GridSource As IGridSource
    ''' <summary>
    ''' Starts as Nothing but ShowTags always stores a non-null list, turning a null argument into
    ''' an empty one. RefreshFiles disables editing when the list is empty, and UndoChangesClick
    ''' reloads only its first entry.
    ''' </summary>
    Public Files As IList(Of MediaFile) = Nothing

    Private Shared ReadOnly _colors As ColorScheme
    Private Shared ReadOnly _previousImage As Bitmap
    Private Shared ReadOnly _previousHoverImage As Bitmap
    Private Shared ReadOnly _nextImage As Bitmap
    Private Shared ReadOnly _nextHoverImage As Bitmap
    Private Shared ReadOnly _saveImage As Bitmap
    Private Shared ReadOnly _saveHoverImage As Bitmap
    Private Shared ReadOnly _menuImage As Bitmap
    Private Shared ReadOnly _menuHoverImage As Bitmap
    Private Shared ReadOnly _closeImage As Bitmap
    Private Shared ReadOnly _closeHoverImage As Bitmap

    ''' <summary>
    ''' Runs once before the first panel exists, so every instance shares one colour scheme and one
    ''' set of normal and hover button bitmaps; each hover bitmap is derived from its normal one.
    ''' </summary>
    Shared Sub New()
        ' Falls back to the other scheme when xsq has no background colour, then sets border and
        ' gradient end to the background colour.
        _colors = If(BarImageRenderer.Shell.xsq.BackColor.IsEmpty, BarImageRenderer.Shell.xrd.yar.hac, BarImageRenderer.Shell.xsq)
        _colors.BorderColor = _colors.BackColor
        _colors.GradientEndColor = _colors.BackColor
        Dim accent = ColorScheme.ShiftBrightness(_colors.AccentColor, 0.03F)
        Dim toolStripColors = ThemedToolStrip.GetThemeColors(True)
        toolStripColors.AccentColor = accent

        ' Icons are tinted with the accent after its brightness is shifted by 0.03.
        _previousImage = ImageLoader.ezx(IconResources.ampn(0), accent)
        _previousHoverImage = ImageLoader.ezp(_previousImage, _colors)
        _nextImage = ImageLoader.ezx(IconResources.ampq(0), accent)
        _nextHoverImage = ImageLoader.ezp(_nextImage, _colors)

        ' A preloaded SpareBitmapTj takes the place of the save icon when present; otherwise amth
        ' is tinted with the accent like the other buttons.
        _saveImage = If(
                 IconResources.SpareBitmapTj IsNot Nothing,
                 IconResources.SpareBitmapTj,
                 ImageLoader.ezx(IconResources.amth, accent))
        _saveHoverImage = ImageLoader.ezp(_saveImage, _colors)
        _menuImage = ImageLoader.ezx(IconResources.amsp, accent)
        _menuHoverImage = ImageLoader.ezp(_menuImage, _colors)

        Dim closeColors = _colors
        closeColors.BackColor = Color.Transparent
        ' The close glyph is drawn with the scheme's background set to transparent, while its
        ' hover form is derived using _colors.
        _closeImage = ArtworkIcons.CreateButtonBitmap(closeColors, False)
        _closeHoverImage = ImageLoader.ezp(_closeImage, _colors)
    End Sub
    Public Sub New()
        ' The theme is set before BackColor is read from it, so the panel background follows the
        ' shared scheme.
        Theme.hac = _colors

        Me.BackColor = Theme.hac.BackColor
        Me.SuspendLayout()
        Me.AutoScaleMode = AutoScaleMode.None
        ' Auto-Tag Settings becomes a submenu of the four toggles. The main menu groups undo, the
        ' auto-tag and inference items, the inspector item, rename and the floating-window item
        ' between separators.
        Me._autoTagSettingsItem.DropDownItems.AddRange(New ToolStripItem() {
            Me._identifyTrackItem,
            Me._updateTagsItem,
            Me._updateArtworkItem,
            Me._updateLyricsItem
        })
        Me._contextMenu.Items.AddRange(New ToolStripItem() {
            Me._undoChangesItem,
            New ToolStripSeparator(),
            Me._autoTagNowItem,
            Me._autoTagSettingsItem,
            Me._inferTagsItem,
            New ToolStripSeparator(),
            Me._tagInspectorItem,
            New ToolStripSeparator(),
            Me._renameFileItem,
            New ToolStripSeparator(),
            Me._floatingWindowItem
        })
        Me._previousButton._themeSet.hac = _colors
        Me._previousButton.Dimensions = New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit)
        Me._previousButton.CurrentImage = _previousImage
        Me._previousButton.HasBorder = False

        Me._nextButton._themeSet.hac = _colors
        Me._nextButton.Dimensions = New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit)
        Me._nextButton.CurrentImage = _nextImage
        Me._nextButton.HasBorder = False

        Me._saveButton.KeepEnabled = False
        Me._saveButton._themeSet.hac = _colors
        Me._saveButton.Dimensions = New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit)
        Me._saveButton.CurrentImage = _saveImage
        Me._saveButton.HasBorder = False

        Me._menuButton._themeSet.hac = _colors
        Me._menuButton.Dimensions = New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit)
        Me._menuButton.CurrentImage = _menuImage
        Me._menuButton.HasBorder = False
        Me._menuButton.DisplayMode = PictureBoxSizeMode.Normal

        Me._closeButton._themeSet.hac = _colors
        Me._closeButton.Dimensions = New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit)
        Me._closeButton.CurrentImage = _closeImage
        Me._closeButton.HasBorder = False
        Me._closeButton.DisplayMode = PictureBoxSizeMode.Normal

        Me._editor.TabIndex = 0
        ' The editor's text area takes the panel background so the two blend.
        Me._editor.txt.hac.BackColor = Me.BackColor

        ' Save stays disabled until ShowTags calls EnableEditing with True for editable files.
        Me._saveButton.EnabledFlag = False

        Me.Controls.AddRange(New Control() {
            Me._previousButton,
            Me._nextButton,
            Me._saveButton,
            Me._menuButton,
            Me._closeButton
        })

        Me._lastSize = Me.Size
        Me.ApplyTheme()

        ' Adding the editor after the buttons gives it a higher index in Controls, which places it
        ' behind them in z-order.
        Me.Controls.Add(Me._editor)
        Me.ResumeLayout()

        ' Messages from the editor's saving callback (ShowError) appear beside the previous
        ' button, with the icon on its left and scaled padding. RefreshFiles clears the message
        ' whenever files are reloaded.
        Me._errorProvider.SetIconAlignment(Me._previousButton, ErrorIconAlignment.MiddleLeft)
        Me._errorProvider.SetIconPadding(Me._previousButton, DisplayScale.ScaleTable(10))

        Me._editor.AddSaving(New TagEditorPanel2.LyricsCallback(AddressOf ShowError))
        AddHandler Me._previousButton.Click, AddressOf PreviousButtonClick
        AddHandler Me._previousButton.MouseEnter, AddressOf PreviousButtonMouseEnter
        AddHandler Me._previousButton.MouseLeave, AddressOf PreviousButtonMouseLeave
        AddHandler Me._nextButton.Click, AddressOf NextButtonClick
        AddHandler Me._nextButton.MouseEnter, AddressOf NextButtonMouseEnter
        AddHandler Me._nextButton.MouseLeave, AddressOf NextButtonMouseLeave
        ' Saving stops early if a child panel refuses to close. Otherwise tags are saved, changes
        ' committed and focus returned to the grid, and the Finally restores the cursor even when
        ' a step throws.
        AddHandler Me._saveButton.Click,
            Sub()
                Me.Cursor = Cursors.WaitCursor
                Try
                    If Not Me._editor.CloseChildPanels() Then Return
                    Me._editor.SaveTags(True, False)
                    Me.ApplyChanges()
                    DirectCast(Me.GridSource, TooltipControl).FocusControl()
                Finally
                    Me.Cursor = Cursors.Default
                End Try
            End Sub
        AddHandler Me._saveButton.MouseEnter,
            Sub()
                Me._saveButton.CurrentImage = _saveHoverImage
            End Sub
        AddHandler Me._saveButton.MouseLeave,
            Sub()
                Me._saveButton.CurrentImage = _saveImage
            End Sub
        AddHandler Me._menuButton.Click, AddressOf MenuButtonClick
        AddHandler Me._menuButton.MouseEnter, AddressOf MenuButtonMouseEnter
        AddHandler Me._menuButton.MouseLeave,
            Sub()
                Me._menuButton.CurrentImage = _menuImage
            End Sub
        AddHandler Me._closeButton.Click, AddressOf CloseButtonClick
        AddHandler Me._closeButton.MouseEnter, AddressOf CloseButtonMouseEnter
        AddHandler Me._closeButton.MouseLeave,
            Sub()
                Me._closeButton.CurrentImage = _closeImage
            End Sub

    End Sub
    ''' <summary>
    ''' Field initialisers run before the constructor body, so this menu and all the item fields
    ''' below already exist when the constructor arranges them.
    ''' </summary>
    Private ReadOnly _contextMenu As New PlacedContextMenu()

    Private ReadOnly _undoChangesItem As New ScreenAwareMenuItem(
        Localiser.GetText("Tag.menu.UnCh", "Undo Changes"),
        AddressOf UndoChangesClick)
    Private ReadOnly _tagInspectorItem As New ScreenAwareMenuItem(
        Localiser.GetText("Tag.menu.TaIn", "Tag Inspector"),
        AddressOf TagInspectorClick)
    Private ReadOnly _renameFileItem As New ScreenAwareMenuItem(
        Localiser.GetText("Tag.menu.ReFi", "Rename File"),
        AddressOf RenameFileClick)
    Private ReadOnly _autoTagNowItem As New ScreenAwareMenuItem(
        Localiser.GetText("Tag.menu.AuNo", "Auto-Tag Now"),
        AddressOf AutoTagNowClick)
    Private ReadOnly _autoTagSettingsItem As New ScreenAwareMenuItem(
        Localiser.GetText("Tag.menu.AuSe", "Auto-Tag Settings"))
    ''' <summary>
    ''' Toggle items flip an AutoTagSettings flag on each click. Their check marks are refreshed
    ''' only by MenuButtonClick, just before the menu opens.
    ''' </summary>
    Private ReadOnly _identifyTrackItem As New ScreenAwareMenuItem(
        Localiser.GetText("Tag.menu.IT(aSS", "Identify Track (by analysing Sound Signature)"),
        Sub(sender As Object, e As EventArgs)
            TagSettings.AutoTagSettings.IdentifyTrack = Not TagSettings.AutoTagSettings.IdentifyTrack
        End Sub)
    Private ReadOnly _updateTagsItem As New ScreenAwareMenuItem(
        Localiser.GetText("Tag.menu.UpTa", "Update Tags"),
        Sub(sender As Object, e As EventArgs)
            TagSettings.AutoTagSettings.RetrieveTags = Not TagSettings.AutoTagSettings.RetrieveTags
        End Sub)
    Private ReadOnly _updateArtworkItem As New ScreenAwareMenuItem(
        Localiser.GetText("Tag.menu.UAfW", "Update Artwork from Web"),
        AddressOf UpdateArtworkClick)
    Private ReadOnly _updateLyricsItem As New ScreenAwareMenuItem(
        Localiser.GetText("Tag.menu.ULfW", "Update Lyrics from Web"),
        Sub(sender As Object, e As EventArgs)
            TagSettings.AutoTagSettings.zip = Not TagSettings.AutoTagSettings.zip
        End Sub)
    Private ReadOnly _inferTagsItem As New ScreenAwareMenuItem(
        Localiser.GetText("Tag.menu.ITfF", "Infer Tags from Filename"),
        AddressOf InferTagsClick)
    Private ReadOnly _floatingWindowItem As New ScreenAwareMenuItem(
        Localiser.GetText("Tag.menu.SiFW", "Show in Floating Window"),
        AddressOf ShowFloatingClick)

    ''' <summary>
    ''' These Add and Remove pairs subscribe and unsubscribe handlers on the three events for
    ''' callers.
    ''' </summary>
    Public Sub AddTagsChangedHandler(handler As TagsChangedHandler)
        AddHandler TagsChanged, handler
    End Sub
    Public Sub RemoveTagsChangedHandler(handler As TagsChangedHandler)
        RemoveHandler TagsChanged, handler
    End Sub
    Public Sub AddClosingRequestHandler(handler As ClosingRequestHandler)
        AddHandler ClosingRequest, handler
    End Sub
    Public Sub RemoveClosingRequestHandler(handler As ClosingRequestHandler)
        RemoveHandler ClosingRequest, handler
    End Sub
    Public Sub AddCompletedHandler(handler As EventHandler)
        AddHandler Completed, handler
    End Sub
    Public Sub RemoveCompletedHandler(handler As EventHandler)
        RemoveHandler Completed, handler
    End Sub
    ''' <summary>
    ''' Grows with line height: at LineHeight 13 this is 180 + 26 + 0 = 206, and at 16 it is 180 +
    ''' 32 + 30 = 242.
    ''' </summary>
    Public Shared Function GetPreferredHeight() As Integer
        Return 180 + DisplayScale.LineHeight * 2 + 10 * (DisplayScale.LineHeight - 13)
    End Function
    Public Function IsHidden() As Boolean
        Return Not Me.Visible
    End Function
    ''' <summary>
    ''' Paints only a one-pixel line across the top edge, in the shell's border colour or, when that
    ''' is empty, the background shifted 0.075 in brightness.
    ''' </summary>
    Protected Overrides Sub OnPaint(
                           e As System.Windows.Forms.PaintEventArgs)
        Using pen = New Pen(
                            If(
                            Not BarImageRenderer.Shell.xsq.BorderColor.IsEmpty,
                            BarImageRenderer.Shell.xsq.BorderColor,
                            ColorScheme.ShiftBrightness(Me.BackColor, 0.075F)))
            e.Graphics.DrawLine(pen, 0, 0, Me.Width, 0)
        End Using
    End Sub
    Public Sub ShowTags(
                   source As IGridSource,
                   mode As LookupMode,
                   fileList As IList(Of MediaFile))
        Me.Cursor = Cursors.WaitCursor

        Me.GridSource = source
        ' A null list becomes an empty one, which RefreshFiles then treats as nothing to edit: it
        ' disables editing and clears the editor.
        If fileList Is Nothing Then
            fileList = New List(Of MediaFile)
        End If
        Files = fileList

        Dim editable As Boolean = True
        ' A single file with a playback range or a stream path makes the whole selection
        ' read-only.
        For index As Integer = 0 To fileList.Count - 1
            If fileList(index).HasPlaybackRange() OrElse fileList(index).Path.fyh() = FileKind2.Stream Then
                editable = False
            End If
        Next
        Me.EnableEditing((editable AndAlso (Not AppEnvironment.adis)))
        ' Only Edit mode asks the editor to focus, both here and after the panel is shown.
        Me.RefreshFiles(mode = LookupMode.Edit)

        Me.Visible = True
        If mode = LookupMode.Edit Then Me._editor.Focus()

        Me.Cursor = Cursors.Default
    End Sub
    Private Sub RefreshFiles(
                    focusEditor As Boolean)
        ' Any message left from an earlier save is cleared before the new files load.
        Me._errorProvider.SetError(Me._previousButton, "")
        If Me.Files Is Nothing OrElse Me.Files.Count = 0 Then
            Me.EnableEditing(False)
            Me._editor.Clear()
            Return
        End If
        Me._editor.ShowFiles(Me.Files, focusEditor, False)
        Dim active = Me._editor.IsActive()
        ' The last three lines must follow UpdateMenuItems, which would otherwise turn these items
        ' back on. Album files block auto-tagging, and tags that are not editable block renaming.
        Me.UpdateMenuItems(active)
        Me._autoTagNowItem.Enabled = active AndAlso (Not Me._editor._isAlbumFile)
        Me._autoTagSettingsItem.Enabled = active AndAlso (Not Me._editor._isAlbumFile)
        Me._renameFileItem.Enabled = active AndAlso Me._editor.IsTagEditable()
    End Sub
    Private Sub UpdateMenuItems(
                    enabled As Boolean)

        Me._undoChangesItem.Enabled =
            enabled
        Me._autoTagNowItem.Enabled =
            enabled
        Me._autoTagSettingsItem.Enabled =
            enabled
        ' Inferring tags from a filename is offered only when exactly one file is loaded.
        Me._inferTagsItem.Enabled =
            enabled AndAlso Me.Files IsNot Nothing AndAlso Me.Files.Count = 1
        Me._tagInspectorItem.Enabled =
            enabled
        Me._renameFileItem.Enabled =
            enabled
    End Sub
    ''' <summary>
    ''' Keeps the editor's active state, the menu items and the save button in step from a single
    ''' flag.
    ''' </summary>
    Private Sub EnableEditing(
                    enabled As Boolean)
        Me._editor.SetActive(enabled)
        If Me._contextMenu IsNot Nothing Then
            Me.UpdateMenuItems(enabled)
        End If
        Me._saveButton.EnabledFlag =
            enabled
    End Sub
    Public Function PromptSave(
                        confirm As Boolean) As DialogResult
        Return Me._editor.ConfirmDiscardChanges(confirm, DialogResult.Yes)
    End Function
    Public Sub ApplyChanges()
        Me._editor.CommitChanges()
    End Sub
    Public Sub LoadTracks(
                   tracks As IList(Of MediaFile))
        Me._editor.RefreshIfOverlapping(tracks)
    End Sub
    Public Sub ResetEditor()
        Me._editor.RefreshLayout()
    End Sub
    ''' <summary>
    ''' Runs the same two steps as the save button, but passes True as the second SaveTags argument
    ''' and neither commits nor moves focus. It returns False when a child panel stays open.
    ''' </summary>
    Public Function TrySave() As Boolean
        If Not Me._editor.CloseChildPanels() Then Return False
        Return Me._editor.SaveTags(True, True)
    End Function
    ''' <summary>
    ''' TryActivate runs first and, if it fails, skips navigation. A zero offset also skips it. When
    ''' GridSource.__nd939f3e38f728139bb1cf556(offset) returns False, the editor refreshes
    ''' everything instead. ClickFocusedControl runs in every case.
    ''' </summary>
    Public Sub MoveTrack(
                   offset As Integer)
        If Me._editor.TryActivate() AndAlso offset <> 0 AndAlso
            (Not Me.GridSource.__nd939f3e38f728139bb1cf556(offset)) Then
            Me._editor.RefreshAll()
        End If
        Me._editor.ClickFocusedControl()
    End Sub
    Private Sub ShowError(
                    message As String)
        Me._errorProvider.SetError(Me._previousButton, message)
    End Sub
    Private Sub PreviousButtonMouseEnter(
                    sender As Object,
                    e As EventArgs)
        Me._previousButton.CurrentImage = _previousHoverImage
    End Sub

    Private Sub PreviousButtonMouseLeave(
                    sender As Object,
                    e As EventArgs)
        Me._previousButton.CurrentImage = _previousImage
    End Sub
    Private Sub NextButtonMouseEnter(
                    sender As Object,
                    e As EventArgs)
        Me._nextButton.CurrentImage = _nextHoverImage
    End Sub

    Private Sub NextButtonMouseLeave(
                    sender As Object,
                    e As EventArgs)
        Me._nextButton.CurrentImage = _nextImage
    End Sub
    ''' <summary>
    ''' Check marks are read from the settings at open time, so changes made elsewhere show
    ''' correctly.
    ''' </summary>
    Private Sub MenuButtonClick(
                    sender As Object,
                    e As EventArgs)

        Me._identifyTrackItem.Checked =
            TagSettings.AutoTagSettings.IdentifyTrack
        Me._updateTagsItem.Checked =
            TagSettings.AutoTagSettings.RetrieveTags
        Me._updateArtworkItem.Checked =
            TagSettings.AutoTagSettings.RetrieveArtwork
        Me._updateLyricsItem.Checked =
            TagSettings.AutoTagSettings.zip

        ' The offset of one base unit, the button's height, opens the menu just below the button.
        Me._contextMenu.Show(Me._menuButton, New Point(0, DisplayScale.BaseUnit))
    End Sub
    Private Sub MenuButtonMouseEnter(
                    sender As Object,
                    e As EventArgs)
        Me._menuButton.CurrentImage = _menuHoverImage
    End Sub
    Private Sub CloseButtonClick(
                    sender As Object,
                    e As EventArgs)

        ' Any ClosingRequest handler can set Cancel to keep the panel open; nothing is changed in
        ' that case.
        Dim args = New CancelEventArgs()
        RaiseEvent ClosingRequest(Me, args)
        If args.Cancel Then Return

        ' Unsaved edits are dropped rather than saved: the dirty flag is reset and background work
        ' stopped before the editor is cleared.
        Me._editor.SetDirty(False)
        Me._editor.StopBackgroundWork()
        Me._editor.Clear()
        DirectCast(Me.GridSource, TooltipControl).FocusControl()

        ' Completed is raised only after the editor is cleared and focus has gone back to the
        ' grid.
        RaiseEvent Completed(Me, EventArgs.Empty)
    End Sub
    Private Sub CloseButtonMouseEnter(
                    sender As Object,
                    e As EventArgs)
        Me._closeButton.CurrentImage = _closeHoverImage
    End Sub
    Private Sub PreviousButtonClick(
                    sender As Object,
                    e As EventArgs)
        Me.MoveTrack(-1)
    End Sub
    Private Sub NextButtonClick(
                    sender As Object,
                    e As EventArgs)
        Me.MoveTrack(1)
    End Sub
    Private Sub UndoChangesClick(
                    sender As Object,
                    e As EventArgs)
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Reloads the first file from its path as a fresh MediaFile, discarding in-memory
            ' edits. If several files were loaded, only that one remains afterwards, and Reload
            ' mode does not focus the editor.
            Me.ShowTags(Me.GridSource, LookupMode.Reload, New MediaFile() {
                New MediaFile(Me.Files(0).Path)
            })
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub
    Private Sub AutoTagNowClick(
                    sender As Object,
                    e As EventArgs)
        Me._editor.anux()
    End Sub
    Private Sub UpdateArtworkClick(
                    sender As Object,
                    e As EventArgs)
        ' Same toggle pattern as the lambda items above.
        TagSettings.AutoTagSettings.RetrieveArtwork = Not TagSettings.AutoTagSettings.RetrieveArtwork
    End Sub
    Private Sub InferTagsClick(
                    sender As Object,
                    e As EventArgs)
        Me._editor.anuy()
    End Sub
    Private Sub TagInspectorClick(
                    sender As Object,
                    e As EventArgs)
        Me._editor.RequestClose(True)
    End Sub

    Private Sub RenameFileClick(
                    sender As Object,
                    e As EventArgs)
        Me._editor.ShowContextMenu()
    End Sub
    Private Sub ShowFloatingClick(
                    sender As Object,
                    e As EventArgs)
        ' The placement is stored before EditReopen runs through the command router, so the new
        ' setting is already in place when the command executes.
        SettingsHub.MainFormSettings.TagEditorDock =
            PanelPlacement.Floating
        Program.CommandRouter.ExecuteCommand(
                   MusicBee.ApplicationCommand.EditReopen, Nothing, Nothing)
    End Sub
End Class
