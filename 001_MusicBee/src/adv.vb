' Edits the content-panel layout settings through four layout tabs (indices 0–3) and a fifth tab
' entry (index 4) that switches to editing a saved view named in viewsCombo. Each tab is an
' ActionHost page, and OverridesPanel shows six override flags from the active layout's Boolean
' array. Switching tabs or views first stores the current state: SaveEditedView writes back the
' saved view, while CaptureTabOverrides records the flags into tabPageContentChanged. SetUi then
' shows the new page and loads its flags. WriteChanged is reached from Apply, OK and a Yes answer
' on close; it executes the pages, clears their dirty state, calls NotifyLayoutChanged per layout
' and raises AcceptChanges. The file also holds a folder-path list that keeps its order and merges
' nested paths, a tab page that takes focus on click, and a tool strip button that draws an icon
' for its state.
Partial Friend NotInheritable Class LayoutEditorForm
    Inherits FormBase

    ''' <summary>
    ''' Raised at the end of every WriteChanged call. Outside code subscribes through
    ''' AddChangedHandler and unsubscribes through RemoveChangedHandler.
    ''' </summary>
    Private Event AcceptChanges As EventHandler
    ''' <summary>
    ''' Index of the page SetUi last showed, so that SetUi can hide it again. A value of -1 means no
    ''' page has been shown yet.
    ''' </summary>
    Dim selectedTabIndex As Integer
    ''' <summary>
    ''' Non-null while a saved view is being edited. While it is set, SetUi, SaveEditedView and
    ''' WriteChanged work on the view's own settings objects instead of the global SettingsHub ones.
    ''' </summary>
    Dim nowEditingLayout As LayoutSnapshot
    ''' <summary>
    ''' When True, WriteChanged and CaptureTabOverrides work only on the tab that matches
    ''' configuredLayout, whatever tab is selected.
    ''' </summary>
    ReadOnly nowPlayingOverride As Boolean
    ''' <summary>
    ''' When True, the override flags are neither shown nor captured.
    ''' </summary>
    ReadOnly isConverted As Boolean
    ReadOnly handlerArtwork As ExpandableSettingsPanel
    ReadOnly handlerLibrary As LayoutOptionsPanel
    ReadOnly handlerPlaying As FontSettingsPanel2
    ReadOnly handlerMetaData As FontSettingsPanel
    ReadOnly Tabs As ObjectListControl
    ReadOnly viewsCombo As ComboBoxControl
    ReadOnly ButtonFields As MessageButton
    ReadOnly ButtonApply As MessageButton
    ReadOnly ButtonOK As MessageButton
    ReadOnly ButtonCancel As MessageButton
    ReadOnly tabPageTitles() As String
    ReadOnly tabPages() As ActionHost
    ''' <summary>
    ''' One flag per tab index 0–3, recording whether the last capture altered that tab's override
    ''' array. WriteChanged reads these flags to build its four notifications, even for tabs the
    ''' user has already left.
    ''' </summary>
    ReadOnly tabPageContentChanged() As Boolean
    ReadOnly configuredLayout As ContentLayoutKey
    ReadOnly overridePanel As OverridesPanel
    ''' <summary>
    ''' Vertical offset of the divider line that OnPaint draws below the tab strip.
    ''' </summary>
    ReadOnly TabPageUnderOff As Integer

    Public Sub AddChangedHandler(ByVal handler As EventHandler)
        AddHandler AcceptChanges, handler
    End Sub

    Public Sub RemoveChangedHandler(ByVal handler As EventHandler)
        RemoveHandler AcceptChanges, handler
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Only closes with CloseReason.UserClosing get the unsaved-changes prompt; any other
        ' reason closes without asking.
        If e.CloseReason = CloseReason.UserClosing Then
            Dim contentChanged As Boolean = False
            ' Stops at the first page that reports changes. Null entries are skipped because a
            ' layout's page can be absent, which LoadEditedView also allows for.
            For i As Integer = 0 To Me.tabPages.Length - 1
                If Me.tabPages(i) IsNot Nothing AndAlso Me.tabPages(i).HasChanges() Then
                    contentChanged = True
                    Exit For
                End If
            Next
            If contentChanged Then
                ' Yes is the default button. Yes saves, No closes and discards the edits, and
                ' Cancel keeps the form open.
                Select Case MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Sys.msg.Oomvhba-dy", "One or more values have been amended - do you want to save the changes?"), MessageBoxButtons.YesNoCancel, DialogResult.Yes)
                    Case DialogResult.Cancel
                        e.Cancel = True
                    Case DialogResult.Yes
                        ' A False result from WriteChanged keeps the form open.
                        If Not Me.WriteChanged() Then
                            e.Cancel = True
                        End If
                End Select
            End If
            ' The owner is reactivated only when the close actually goes ahead.
            If Not e.Cancel AndAlso Me.Owner IsNot Nothing Then Me.Owner.Activate()
        End If
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        MyBase.OnLocationChanged(e)
        ' The value from amne() is stored under "PLE.Bounds" on every move, except before the
        ' handle exists or while the form is minimized, so a minimized position is never saved.
        If Me.IsHandleCreated AndAlso Me.WindowState <> FormWindowState.Minimized Then
            DialogStateStore.SetState("PLE.Bounds", Me.amne())
        End If
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        DirectCast(Me.Tabs, GridControlBase).FocusControl()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim t As Rectangle = Me.amna()
        ' Draws a one-pixel line across the amna() rectangle at TabPageUnderOff below its top, in
        ' the colour that gza(0.2) returns.
        Using pen As New Pen(BarImageRenderer.Shell.xtk.RenderHelper.gza(0.2))
            e.Graphics.DrawLine(pen, t.Left, t.Top + Me.TabPageUnderOff, t.Right - 1, t.Top + Me.TabPageUnderOff)
        End Using
    End Sub

    ''' <summary>
    ''' Maps a layout to its tab index: Artwork is 0, AlbumAndTracks 1, Jukebox 2, TrackDetail 3 and
    ''' NowPlaying 4. Any other value, such as None, matches no case and returns the default 0.
    ''' </summary>
    Private Function GetTabPageIndex(ByVal type As MusicBee.ContentLayout) As Integer
        Dim result As Integer
        Select Case type
            Case MusicBee.ContentLayout.Artwork
                result = 0
            Case MusicBee.ContentLayout.AlbumAndTracks
                result = 1
            Case MusicBee.ContentLayout.Jukebox
                result = 2
            Case MusicBee.ContentLayout.TrackDetail
                result = 3
            Case MusicBee.ContentLayout.NowPlaying
                result = 4
        End Select
        Return result
    End Function

    Private Sub TabsDrawItem(ByVal sender As Object, ByVal e As ArtworkPaintEventArgs)
        ' Draws each tab caption bold and centred, trimmed with an ellipsis, and then a divider
        ' along the item's bottom edge.
        e.amfa.gzo(e.amev, CStr(Me.Tabs.GetItem(e.amew)), Fonts.BaseFont, e.amey, ContentAlignment.MiddleCenter, TextFlags.Bold, TextTrimming.Ellipsis, 1.0)
        BarImageRenderer.Shell.xtr.xuy.hac.gzm(e.amev, ColorRole.Divider, 0, e.amey.Bottom - 1, e.amey.Width, e.amey.Bottom - 1)
    End Sub

    Private Sub TabsKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Ctrl+Tab moves forward and Ctrl+Shift+Tab moves back, both wrapping around. Example:
        ' with qth() = 5, Ctrl+Tab moves aohb from 4 to 0, and Ctrl+Shift+Tab moves it from 0 to
        ' 4. The Shift test must come first because Ctrl+Shift+Tab also has KeyCode Tab.
        If e.Control Then
            If e.Shift AndAlso e.KeyCode = Keys.Tab Then
                e.Handled = True
                e.SuppressKeyPress = True
                If Me.Tabs.aohb = 0 Then
                    Me.Tabs.aohb = Me.Tabs.qth() - 1
                Else
                    Me.Tabs.aohb -= 1
                End If
            ElseIf e.KeyCode = Keys.Tab Then
                e.Handled = True
                e.SuppressKeyPress = True
                If Me.Tabs.aohb = Me.Tabs.qth() - 1 Then
                    Me.Tabs.aohb = 0
                Else
                    Me.Tabs.aohb += 1
                End If
            End If
        End If
    End Sub

    Private Sub SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Leaving a saved view writes it back, then reloads the four handlers from the global
        ' settings so that the normal tabs show the global values again. Leaving a normal tab only
        ' records its override flags.
        If Me.nowEditingLayout IsNot Nothing Then
            Me.SaveEditedView()
            Me.nowEditingLayout = Nothing
            Me.handlerArtwork.ApplySettings(SettingsHub.ContentLayoutSettings.ArtworkSettings)
            Me.handlerLibrary.LoadSettings(SettingsHub.ContentLayoutSettings.AlbumLayoutSettings)
            Me.handlerPlaying.ApplySettings(SettingsHub.ContentLayoutSettings.JukeboxSettings)
            Me.handlerMetaData.ApplySettings(SettingsHub.ContentLayoutSettings.TrackDetailSettings)
        Else
            Me.CaptureTabOverrides()
        End If
        Dim index As Integer = Me.Tabs.aohb
        ' Index 4 is the saved-views entry. All pending changes are written before the view named
        ' in viewsCombo is loaded, and a False result from WriteChanged stops the switch. Index
        ' -1, meaning no selection, only refocuses the list.
        If index = 4 Then
            If Not Me.WriteChanged() Then
                Return
            End If
            Me.LoadEditedView(Me.viewsCombo.aoif.ToString())
            Me.adxe(True)
        ElseIf index <> -1 Then
            Me.adxe(False)
            Me.SetUi(index)
        End If
        DirectCast(Me.Tabs, GridControlBase).FocusControl()
    End Sub

    Private Sub SetUi(ByVal index As Integer)
        ' Left unassigned, so it stays Nothing when no case matches, for example for a NowPlaying
        ' layout. The override panel is then disabled.
        Dim content As Boolean()
        ' Hides the page that was shown before. At start the index is -1, so there is nothing to
        ' hide.
        If Me.selectedTabIndex <> -1 Then Me.tabPages(Me.selectedTabIndex).Visible = False

        Me.selectedTabIndex = index

        Dim page As ActionHost = Me.tabPages(index)
        page.TabStop = True
        page.TabIndex = 1
        page.Visible = True
        page.BringToFront()

        ' Chooses the source of the override array. A saved view being edited takes priority, then
        ' configuredLayout in override mode, and otherwise the array for the tab index.
        If Me.nowEditingLayout IsNot Nothing Then
            Select Case Me.nowEditingLayout.Layout.adia
                Case MusicBee.ContentLayout.TrackDetail
                    content = Me.nowEditingLayout.Filter.pzr
                Case MusicBee.ContentLayout.AlbumAndTracks
                    content = Me.nowEditingLayout.Source.acpd
                Case MusicBee.ContentLayout.Jukebox
                    content = Me.nowEditingLayout.TagSettings.tke
                Case MusicBee.ContentLayout.Artwork
                    content = Me.nowEditingLayout.ViewState.amib
            End Select
        ElseIf Me.nowPlayingOverride Then
            Select Case Me.configuredLayout.adia
                Case MusicBee.ContentLayout.TrackDetail
                    content = SettingsHub.ContentLayoutSettings.TrackDetailSettings.pzr
                Case MusicBee.ContentLayout.AlbumAndTracks
                    content = SettingsHub.ContentLayoutSettings.AlbumLayoutSettings.acpd
                Case MusicBee.ContentLayout.Jukebox
                    content = SettingsHub.ContentLayoutSettings.JukeboxSettings.tke
                Case MusicBee.ContentLayout.Artwork
                    content = SettingsHub.ContentLayoutSettings.ArtworkSettings.amib
            End Select
        Else
            Select Case index
                Case 0
                    content = SettingsHub.ContentLayoutSettings.ArtworkSettings.amib
                Case 1
                    content = SettingsHub.ContentLayoutSettings.AlbumLayoutSettings.acpd
                Case 2
                    content = SettingsHub.ContentLayoutSettings.JukeboxSettings.tke
                Case 3
                    content = SettingsHub.ContentLayoutSettings.TrackDetailSettings.pzr
            End Select
        End If

        If content Is Nothing OrElse Me.isConverted Then
            Me.overridePanel.SetEnabled(False)
        Else
            Me.overridePanel.BringForward()
            Me.overridePanel.ApplyOverrides(content)
        End If

        ' The buttons are brought forward after BringToFront has raised the page, so the page does
        ' not cover them.
        Me.ButtonFields.BringForward()
        Me.ButtonApply.BringForward()
        Me.ButtonOK.BringForward()
        Me.ButtonCancel.BringForward()
    End Sub

    Private Sub HandleViewSelected(ByVal sender As Object, ByVal e As EventArgs)
        ' The current view is saved before another one replaces it, so its edits are not lost.
        If Me.nowEditingLayout IsNot Nothing Then
            Me.SaveEditedView()
        End If
        Me.LoadEditedView(Me.viewsCombo.aoif.ToString())
        Me.adxe(True)
    End Sub

    Private Sub LoadEditedView(ByVal viewName As String)
        ' LoadView may return Nothing, and then no tab or handler is touched. NowPlaying and None
        ' views are kept in nowEditingLayout but show no page.
        Me.nowEditingLayout = SettingsHub.ContentLayoutSettings.SavedViewManager.LoadView(viewName)
        If Me.nowEditingLayout IsNot Nothing Then
            Select Case Me.nowEditingLayout.Layout.adia
                Case MusicBee.ContentLayout.NowPlaying, MusicBee.ContentLayout.None
                Case MusicBee.ContentLayout.Artwork
                    ' SetUi runs before the handler is loaded so that the override panel already
                    ' reads from nowEditingLayout.
                    Me.SetUi(0)
                    Me.handlerArtwork.ApplySettings(Me.nowEditingLayout.ViewState)
                Case MusicBee.ContentLayout.AlbumAndTracks
                    ' Falls back to tab 0 when the page for this layout is absent.
                    Me.SetUi(If(Me.tabPages(1) IsNot Nothing, 1, 0))
                    Me.handlerLibrary.LoadSettings(Me.nowEditingLayout.Source)
                Case MusicBee.ContentLayout.Jukebox
                    Me.SetUi(If(Me.tabPages(2) Is Nothing, 0, 2))
                    Me.handlerPlaying.ApplySettings(Me.nowEditingLayout.TagSettings)
                Case MusicBee.ContentLayout.TrackDetail
                    Me.SetUi(If(Me.tabPages(3) Is Nothing, 0, 3))
                    Me.handlerMetaData.ApplySettings(Me.nowEditingLayout.Filter)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Requires nowEditingLayout to be set, because it is dereferenced without a check. The
    ''' override flags are captured into the view's arrays before the handler writes its settings.
    ''' The view is then saved under adib and reported; for NowPlaying or None the view is saved
    ''' with overridesChanged False. The result is always True.
    ''' </summary>
    Private Function SaveEditedView() As Boolean
        Dim overridesChanged As Boolean = False
        Select Case Me.nowEditingLayout.Layout.adia
            Case MusicBee.ContentLayout.Artwork
                overridesChanged = Me.overridePanel.CaptureOverrides(Me.nowEditingLayout.ViewState.amib)
                Me.handlerArtwork.SaveSettings(Me.nowEditingLayout.ViewState)
            Case MusicBee.ContentLayout.AlbumAndTracks
                overridesChanged = Me.overridePanel.CaptureOverrides(Me.nowEditingLayout.Source.acpd)
                Me.handlerLibrary.SaveSettings(Me.nowEditingLayout.Source)
            Case MusicBee.ContentLayout.Jukebox
                overridesChanged = Me.overridePanel.CaptureOverrides(Me.nowEditingLayout.TagSettings.tke)
                Me.handlerPlaying.CaptureSettings(Me.nowEditingLayout.TagSettings)
            Case MusicBee.ContentLayout.TrackDetail
                overridesChanged = Me.overridePanel.CaptureOverrides(Me.nowEditingLayout.Filter.pzr)
                Me.handlerMetaData.SaveSettings(Me.nowEditingLayout.Filter)
        End Select
        SettingsHub.ContentLayoutSettings.SavedViewManager.SaveView(Me.nowEditingLayout.Layout.adib, Me.nowEditingLayout, True)
        Me.NotifyLayoutChanged(Me.nowEditingLayout.Layout, overridesChanged)
        Return True
    End Function

    Private Sub CaptureTabOverrides()
        Dim content As Boolean() = Nothing
        ' Does nothing while a saved view is being edited or when isConverted is set.
        If Me.nowEditingLayout Is Nothing AndAlso Not Me.isConverted Then
            Dim index As Integer
            If Not Me.nowPlayingOverride Then
                index = Me.selectedTabIndex
            Else
                index = -1
                ' In override mode the tab comes from configuredLayout. NowPlaying and None leave
                ' the index at -1, and then nothing is captured.
                Select Case Me.configuredLayout.adia
                    Case MusicBee.ContentLayout.Artwork
                        index = 0
                    Case MusicBee.ContentLayout.AlbumAndTracks
                        index = 1
                    Case MusicBee.ContentLayout.Jukebox
                        index = 2
                    Case MusicBee.ContentLayout.TrackDetail
                        index = 3
                End Select
            End If
            If index <> -1 Then
                Select Case index
                    Case 0
                        content = SettingsHub.ContentLayoutSettings.ArtworkSettings.amib
                    Case 1
                        content = SettingsHub.ContentLayoutSettings.AlbumLayoutSettings.acpd
                    Case 2
                        content = SettingsHub.ContentLayoutSettings.JukeboxSettings.tke
                    Case 3
                        content = SettingsHub.ContentLayoutSettings.TrackDetailSettings.pzr
                End Select
                ' The result is kept per tab so that WriteChanged can still report the change
                ' after the user has moved to another tab.
                Me.tabPageContentChanged(index) = Me.overridePanel.CaptureOverrides(content)
            End If
        End If
    End Sub

    Private Sub NotifyLayoutChanged(ByVal layout As ContentLayoutKey, ByVal overridesChanged As Boolean)
        ' The flag passed to irx is True only when the overrides did not change and, for
        ' AlbumAndTracks only, handlerLibrary.HasChanges2 is also False. Example: Jukebox with
        ' overridesChanged False gives True, and AlbumAndTracks with HasChanges2 True gives False.
        StatusReporter.irx(layout, Not overridesChanged AndAlso (layout.adia <> MusicBee.ContentLayout.AlbumAndTracks OrElse Not Me.handlerLibrary.HasChanges2))
    End Sub

    Private Function WriteChanged() As Boolean
        ' Processes pending paints before the work starts.
        Me.Update()
        Dim content As Boolean()
        Dim i As Integer
        Dim pageContent As Boolean() = Nothing
        Dim index As Integer
        Dim overridesChanged As Boolean
        ' In override mode only the configured layout's page is executed and cleared. With a saved
        ' view open, the view is saved and no page is executed.
        If Me.nowPlayingOverride Then
            index = Me.GetTabPageIndex(Me.configuredLayout.adia)
            If Me.nowEditingLayout IsNot Nothing Then
                Me.SaveEditedView()
            Else
                overridesChanged = False
                If Not Me.isConverted Then
                    content = Nothing
                    Select Case Me.configuredLayout.adia
                        Case MusicBee.ContentLayout.Artwork
                            content = SettingsHub.ContentLayoutSettings.ArtworkSettings.amib
                        Case MusicBee.ContentLayout.AlbumAndTracks
                            content = SettingsHub.ContentLayoutSettings.AlbumLayoutSettings.acpd
                        Case MusicBee.ContentLayout.Jukebox
                            content = SettingsHub.ContentLayoutSettings.JukeboxSettings.tke
                        Case MusicBee.ContentLayout.TrackDetail
                            content = SettingsHub.ContentLayoutSettings.TrackDetailSettings.pzr
                    End Select
                    If content IsNot Nothing Then
                        overridesChanged = Me.overridePanel.CaptureOverrides(content)
                    End If
                End If
                Me.tabPages(index).Execute()
                ' No notification is sent when the configured layout is NowPlaying.
                If Me.configuredLayout.adia <> MusicBee.ContentLayout.NowPlaying Then
                    Me.NotifyLayoutChanged(Me.configuredLayout, overridesChanged)
                End If
            End If
            Me.tabPages(index).SetDirty(False)
        Else
            ' In normal mode the current tab's flags are captured first. Every existing page is
            ' then executed and marked clean, and all four layouts are reported using their stored
            ' tabPageContentChanged flags.
            If Me.nowEditingLayout IsNot Nothing Then
                Me.SaveEditedView()
            ElseIf Not Me.isConverted Then
                Select Case Me.selectedTabIndex
                    Case 0
                        pageContent = SettingsHub.ContentLayoutSettings.ArtworkSettings.amib
                    Case 1
                        pageContent = SettingsHub.ContentLayoutSettings.AlbumLayoutSettings.acpd
                    Case 2
                        pageContent = SettingsHub.ContentLayoutSettings.JukeboxSettings.tke
                    Case 3
                        pageContent = SettingsHub.ContentLayoutSettings.TrackDetailSettings.pzr
                End Select
                Me.tabPageContentChanged(Me.selectedTabIndex) = Me.overridePanel.CaptureOverrides(pageContent)
            End If
            For i = 0 To Me.tabPages.Length - 1
                If Me.tabPages(i) IsNot Nothing Then
                    Me.tabPages(i).Execute()
                    Me.tabPages(i).SetDirty(False)
                End If
            Next
            Me.NotifyLayoutChanged(New ContentLayoutKey(MusicBee.ContentLayout.Artwork), Me.tabPageContentChanged(0))
            Me.NotifyLayoutChanged(New ContentLayoutKey(MusicBee.ContentLayout.AlbumAndTracks), Me.tabPageContentChanged(1))
            Me.NotifyLayoutChanged(New ContentLayoutKey(MusicBee.ContentLayout.Jukebox), Me.tabPageContentChanged(2))
            Me.NotifyLayoutChanged(New ContentLayoutKey(MusicBee.ContentLayout.TrackDetail), Me.tabPageContentChanged(3))
        End If
        ' Subscribers are notified after every write, whichever branch ran, and the function
        ' always returns True.
        RaiseEvent AcceptChanges(Me, EventArgs.Empty)
        Return True
    End Function

    Private Sub HandleClickFields(ByVal sender As Object, ByVal e As EventArgs)
        ' Opens the field dialog offset 20 by 30 scaled units from the form's top-left corner.
        ' When the dialog is accepted, all four layouts are reported with overridesChanged False.
        Using dialog As New TagFieldsDialog(New Point(Me.Left + DisplayScale.ScaleTable(20), Me.Top + DisplayScale.ScaleTable(30)))
            If dialog.ShowModal(Me) = DialogOutcome.Accepted Then
                Me.NotifyLayoutChanged(New ContentLayoutKey(MusicBee.ContentLayout.Artwork), False)
                Me.NotifyLayoutChanged(New ContentLayoutKey(MusicBee.ContentLayout.AlbumAndTracks), False)
                Me.NotifyLayoutChanged(New ContentLayoutKey(MusicBee.ContentLayout.Jukebox), False)
                Me.NotifyLayoutChanged(New ContentLayoutKey(MusicBee.ContentLayout.TrackDetail), False)
            End If
        End Using
    End Sub

#Region "Footer"
    Private Sub HandleClickApply(ByVal sender As Object, ByVal e As EventArgs)
        Me.WriteChanged()
    End Sub

    Private Sub HandleClickOk(ByVal sender As Object, ByVal e As EventArgs)
        ' Close raises FormClosing, so OnFormClosing still runs after the write.
        Me.WriteChanged()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub HandleClickCancel(ByVal sender As Object, ByVal e As EventArgs)
        ' Closing goes through OnFormClosing, which asks about unsaved edits if any page reports
        ' changes.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
#End Region

    ''' <summary>
    ''' Collapsible block of six check boxes, mapped to override-array indices 0, 1, 2, 4, 5 and 6.
    ''' Index 3 is never read or written here. Clicking the header row expands or collapses the
    ''' block, but only while no flag is set.
    ''' </summary>
    Private NotInheritable Class OverridesPanel
        Inherits TooltipControl

        ''' <summary>
        ''' True while any of the six boxes is checked. OnMouseDown reads it to block collapsing.
        ''' </summary>
        Private hasOverrides As Boolean
        ''' <summary>
        ''' Controls the caption text and whether the title and check boxes are enabled.
        ''' </summary>
        Private expanded As Boolean
        Private caption As String
        ReadOnly titleLabel As TextLabel
        ReadOnly check0 As CheckBoxControl2
        ReadOnly check6 As CheckBoxControl2
        ReadOnly check2 As CheckBoxControl2
        ReadOnly check1 As CheckBoxControl2
        ReadOnly check4 As CheckBoxControl2
        ReadOnly check5 As CheckBoxControl2
        Private Shared ReadOnly expandImage As Bitmap
        Private Shared ReadOnly expandedImage As Bitmap

        ''' <summary>
        ''' Builds the collapsed and expanded header icons once for all instances, using
        ''' RenderHelper.gyt through ImageLoader.
        ''' </summary>
        Shared Sub New()
            expandImage = IconResources.ExpandSolidIcon
            ImageLoader.ezz(expandImage, BarImageRenderer.Shell.xtk.RenderHelper.gyt)
            expandedImage = ImageLoader.ezx(IconResources.amuk, BarImageRenderer.Shell.xtk.RenderHelper.gyt)
        End Sub

        Public Overrides Sub __nafe1e894fe15aa287f9b8986()
            ' Passes the same call on to each child control.
            For Each control As TooltipControl In Me.Controls
                control.__nafe1e894fe15aa287f9b8986()
            Next
        End Sub

        Private Sub CheckChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.UpdateHasOverrides()
        End Sub

        ''' <summary>
        ''' The array must have at least 7 entries. The expanded state is reset first and
        ''' UpdateHasOverrides then reopens it if any flag is set. After that the caption and
        ''' enabled states are updated, and only the header row is repainted.
        ''' </summary>
        Public Sub ApplyOverrides(ByVal [overrides]() As Boolean)
            Me.check0.Checked = [overrides](0)
            Me.check6.Checked = [overrides](6)
            Me.check1.Checked = [overrides](1)
            Me.check2.Checked = [overrides](2)
            Me.check4.Checked = [overrides](4)
            Me.check5.Checked = [overrides](5)

            Me.expanded = False

            Me.UpdateHasOverrides()

            Me.UpdateCaption()

            Me.Invalidate(New Rectangle(0, 0, Me.ItemWidth, DisplayScale.LineHeight))
        End Sub

        ''' <summary>
        ''' Writes the six check states back into the caller's array only when at least one differs,
        ''' and returns whether it did. The array is changed in place. Example: overrides(4) is
        ''' False and check4 is checked, so all six values are copied and the result is True.
        ''' </summary>
        Public Function CaptureOverrides(ByVal [overrides]() As Boolean) As Boolean
            Dim changed As Boolean
            If [overrides](0) <> Me.check0.Checked OrElse [overrides](6) <> Me.check6.Checked OrElse [overrides](1) <> Me.check1.Checked OrElse [overrides](2) <> Me.check2.Checked OrElse [overrides](4) <> Me.check4.Checked OrElse [overrides](5) <> Me.check5.Checked Then
                [overrides](0) = Me.check0.Checked
                [overrides](6) = Me.check6.Checked
                [overrides](1) = Me.check1.Checked
                [overrides](2) = Me.check2.Checked
                [overrides](4) = Me.check4.Checked
                [overrides](5) = Me.check5.Checked
                changed = True
            Else
                changed = False
            End If
            Return changed
        End Function

        Private Sub UpdateHasOverrides()
            ' Any checked box forces the block open. This method never collapses it; collapsing
            ' happens only in OnMouseDown.
            Me.hasOverrides = Me.check1.Checked OrElse Me.check2.Checked OrElse Me.check4.Checked OrElse Me.check5.Checked OrElse Me.check0.Checked OrElse Me.check6.Checked
            If Me.hasOverrides Then
                Me.expanded = True
            End If
        End Sub

        Private Sub UpdateCaption()
            ' The title and all six boxes are enabled exactly when the block is expanded.
            If Me.expanded Then
                Me.caption = Localiser.GetText("PLE.msg.panlayove", "panel layout overrides")
            Else
                Me.caption = Localiser.GetText("PLE.msg.cltsoftcp", "click to set overrides for the configured MusicBee layout")
            End If
            Me.titleLabel.SetEnabled(Me.expanded)
            Me.check1.SetEnabled(Me.expanded)
            Me.check2.SetEnabled(Me.expanded)
            Me.check4.SetEnabled(Me.expanded)
            Me.check5.SetEnabled(Me.expanded)
            Me.check0.SetEnabled(Me.expanded)
            Me.check6.SetEnabled(Me.expanded)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Dim t As New Rectangle(0, 0, Me.ItemWidth, DisplayScale.LineHeight)
            ' A click on the header row is ignored while any flag is set, so set overrides cannot
            ' be hidden.
            If t.Contains(e.Location) AndAlso Not Me.hasOverrides Then
                Me.expanded = Not Me.expanded
                Me.UpdateCaption()
                Me.Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            BarImageRenderer.Shell.xtk.RenderHelper.gzj(e.Graphics, e.ClipRectangle)
            ' The header text starts at x, 23 scaled horizontal units from the left. The expanded
            ' icon sits 12 units left of x and 2 units down, the collapsed icon 9 left and 1 down.
            ' Both are centred vertically using the collapsed icon's height.
            Dim x As Integer = DisplayScale.ScaleHorizontal(23)
            If Me.expanded Then
                e.Graphics.DrawImage(expandedImage, New Point(x - DisplayScale.ScaleTable(12), DisplayScale.ScaleTable(2) + (DisplayScale.LineHeight - expandImage.Height) \ 2))
            Else
                e.Graphics.DrawImage(expandImage, New Point(x - DisplayScale.ScaleTable(9), DisplayScale.ScaleTable(1) + (DisplayScale.LineHeight - expandImage.Height) \ 2))
            End If
            BarImageRenderer.Shell.xtk.RenderHelper.gzo(e.Graphics, Me.caption, Fonts.BaseFont, New Rectangle(x, 0, Me.ItemWidth - x, DisplayScale.LineHeight), ContentAlignment.MiddleLeft, TextFlags.Normal, TextTrimming.None, 1.0)
        End Sub
    End Class

End Class

''' <summary>
''' List of FolderPath values kept in descending CompareTo order. A new path is dropped when
''' existing.IsUnderPathString(path) holds for an entry, and it replaces the entry when
''' path.IsUnderPathString(existing) holds.
''' </summary>
Friend NotInheritable Class SortedItemList
    Implements IEnumerable(Of FolderPath)

    Private ReadOnly items As New List(Of FolderPath)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A null list leaves the list empty. Otherwise the entries are copied, not re-sorted, so the
    ''' caller's list is not shared.
    ''' </summary>
    Public Sub New(ByVal list As List(Of FolderPath))
        If list IsNot Nothing Then
            items = New List(Of FolderPath)(list)
        End If
    End Sub

    ''' <summary>
    ''' Copies the other list's entries in their current order.
    ''' </summary>
    Public Sub New(ByVal other As SortedItemList)
        For Each entry As FolderPath In other.items
            items.Add(entry)
        Next
    End Sub

    Default Public Property Item(ByVal index As Integer) As FolderPath
        Get
            Return items(index)
        End Get
        Set(ByVal value As FolderPath)
            items(index) = value
        End Set
    End Property

    Public Function GetCount() As Integer
        Return items.Count
    End Function

    Public Sub Clear()
        items.Clear()
    End Sub

    ''' <summary>
    ''' Walks the entries in order and acts on the first one that matches. Example, with no nesting:
    ''' for [C, A], inserting B is not greater than C but is greater than A, so the result is [C, B,
    ''' A]. Nesting is only checked against entries that come before the insertion point, and only
    ''' the first nested entry is replaced.
    ''' </summary>
    Public Sub InsertSorted(ByVal path As FolderPath)
        Dim handled As Boolean = False
        For i As Integer = 0 To items.Count - 1
            Dim existing As FolderPath = items(i)
            If existing.IsUnderPathString(path) Then
                handled = True
                Exit For
            End If
            If path.IsUnderPathString(existing) Then
                handled = True
                items(i) = path
                Exit For
            End If
            If path.CompareTo(existing) > 0 Then
                handled = True
                items.Insert(i, path)
                Exit For
            End If
        Next
        ' No entry matched, so the path is smaller than all of them or the list is empty, and it
        ' goes at the end.
        If Not handled Then
            items.Add(path)
        End If
    End Sub

    ''' <summary>
    ''' Each path goes through InsertSorted, so the order and nesting rules still apply.
    ''' </summary>
    Public Sub AddRange(ByVal paths As IEnumerable(Of FolderPath))
        For Each path As FolderPath In paths
            InsertSorted(path)
        Next
    End Sub

    Public Sub Remove(ByVal path As FolderPath)
        ' Removes only the first entry equal to path.
        items.Remove(path)
    End Sub

    Public Function AsList() As List(Of FolderPath)
        ' Returns the internal list itself. Changes made through it reach this object but skip the
        ' ordering rules.
        Return items
    End Function

    Private Function GetEnumerator() As IEnumerator(Of FolderPath) Implements IEnumerable(Of FolderPath).GetEnumerator
        Return items.GetEnumerator()
    End Function

    Private Function GetNonGenericEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return items.GetEnumerator()
    End Function

    Public Overrides Function ToString() As String
        Dim result As String
        If items.Count = 0 Then
            result = ""
        ElseIf items.Count = 1 Then
            Dim first As FolderPath = items(0)
            result = first.ToString()
        Else
            ' Joins the entries with "; ". Example: [a, b] first builds "; a; b", and Substring(2)
            ' then gives "a; b".
            Dim text As String = ""
            For Each entry As FolderPath In items
                text = text & "; " & entry.ToString()
            Next
            result = text.Substring(2)
        End If
        Return result
    End Function
End Class

Friend NotInheritable Class FocusTabPage
    Inherits TabPage

    ''' <summary>
    ''' Returns a snapshot array, so later changes to Controls do not affect it.
    ''' </summary>
    Public Function GetControlArray() As Control()
        Dim result(Me.Controls.Count - 1) As Control
        Me.Controls.CopyTo(result, 0)
        Return result
    End Function

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        ' Takes focus before the base class raises Click.
        Me.Focus()
        MyBase.OnClick(e)
    End Sub
End Class

Friend NotInheritable Class ImageToolStripButton
    Inherits ToolStripButton

    ''' <summary>
    ''' Sets the initial Image; OnPaint ignores this property and draws its own state icon.
    ''' </summary>
    Public Sub New()
        Me.Image = IconResources.amun
    End Sub

    ''' <summary>
    ''' The base paint is not called, so only the state icon is drawn, at (4, 3). One bitmap is used
    ''' when disabled, another when enabled and not Selected, and a third when Selected.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim icon As Bitmap
        If Not Me.Enabled Then
            icon = IconResources.amut
        ElseIf Not Me.Selected Then
            icon = IconResources.amur
        Else
            icon = IconResources.amus
        End If
        e.Graphics.DrawImage(icon, New Point(4, 3))
    End Sub
End Class
