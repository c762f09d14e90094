' Runs a settings dialog with a page list on the left. Each page is built the first time it is
' selected and kept in the pages array, so its edits survive switching pages. Every save route
' (Save, Apply, confirming on close, or the library page's result) goes through ApplyChanges.
' ApplyChanges validates and executes the built pages in index order, then raises the saved
' handlers. Those handlers sit in a delegate field updated with lock-free compare-exchange loops.
' Public flags report to the caller what changed, and a shared field keeps the last list selection
' beyond this instance.
Imports System.Threading

Friend NotInheritable Class TagEditorForm
    Inherits FormBase

    ''' <summary>
    ''' Invocation list built by AddSaved and RemoveSaved; ApplyChanges invokes it after every built
    ''' page has executed.
    ''' </summary>
    Private savedHandlers As EventHandler
    ''' <summary>
    ''' Set only when Apply is clicked while it shows the save-and-close text.
    ''' </summary>
    Public RestartRequested As Boolean
    ''' <summary>
    ''' This and the other change flags below are reset together after a successful plain Apply.
    ''' </summary>
    Public LibraryChanged As Boolean
    Public LibraryFolder As FolderPath
    Public LayoutChanged As Boolean
    Public PlayerChanged As Boolean
    Public TagsChanged As Boolean
    Public DevicesChanged As Boolean
    Public PluginsChanged As Boolean
    Private scheme As ColorScheme
    ''' <summary>
    ''' When True, each move stores the window bounds under "Sys.Bounds".
    ''' </summary>
    Private ReadOnly saveBounds As Boolean
    ''' <summary>
    ''' -1 lets the page list drive selection; any other value pins the dialog to that page whatever
    ''' is selected.
    ''' </summary>
    Private ReadOnly fixedPageIndex As Integer
    Private ReadOnly previewOption As Integer
    ''' <summary>
    ''' Index of the page now shown; -1 means none yet, so there is nothing to hide.
    ''' </summary>
    Private currentPageIndex As Integer
    Private librarySettings As LibrarySettingsPanel
    Private setupPage As SetupForm
    Private ReadOnly browserFocusFilter As WebBrowserFocusFilter
    Private ReadOnly pageList As ObjectListControl
    Private ReadOnly applyButton As MessageButton
    Private ReadOnly dismissButton As MessageButton
    Private ReadOnly saveButton As MessageButton
    Private ReadOnly pageNames() As String
    ''' <summary>
    ''' Slots stay Nothing until first selection; positions match the Select Case in
    ''' PageList_SelectedIndexChanged.
    ''' </summary>
    Private ReadOnly pages() As ActionHost
    Private ReadOnly pageHeight As Integer
    ''' <summary>
    ''' ApplyButton_Click compares the button text with this to tell save-and-close mode from plain
    ''' Apply.
    ''' </summary>
    Private ReadOnly saveAndCloseText As String
    ''' <summary>
    ''' Vertical offset of the separator line drawn under the header in OnPaint.
    ''' </summary>
    Private ReadOnly headerHeight As Integer
    ''' <summary>
    ''' Shared across dialog instances, written on close only when no page is pinned.
    ''' </summary>
    Private Shared lastPageIndex As Integer = 0

    Public Sub AddSaved(ByVal handler As EventHandler)
        Dim current As EventHandler = savedHandlers
        Dim previous As EventHandler
        ' Compare-exchange stores the combined list only if the field still holds what was read;
        ' if another thread changed it first, the loop retries with the newer value so neither
        ' update is lost.
        Do
            previous = current
            Dim combined As EventHandler = CType([Delegate].Combine(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(savedHandlers, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub RemoveSaved(ByVal handler As EventHandler)
        Dim current As EventHandler = savedHandlers
        Dim previous As EventHandler
        Do
            previous = current
            ' Delegate.Remove drops the last occurrence of handler; if it is absent the list is
            ' unchanged and the exchange still succeeds.
            Dim remaining As EventHandler = CType([Delegate].Remove(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(savedHandlers, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Only user-initiated closes check for unsaved page changes.
        If e.CloseReason = CloseReason.UserClosing Then
            KeyBindings.RefreshPending = True
            Dim changed As Boolean = False
            For i As Integer = 0 To pages.Length - 1
                If pages(i) IsNot Nothing AndAlso pages(i).HasChanges() Then
                    changed = True
                    Exit For
                End If
            Next i
            If changed Then
                Dim result As DialogResult = MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Sys.msg.Oomvhba-dy", "One or more values have been amended - do you want to save the changes?"), MessageBoxButtons.YesNoCancel, DialogResult.Yes)
                ' Yes saves and closes only if ApplyChanges succeeds, No closes without saving,
                ' and Cancel keeps the dialog open.
                If result <> DialogResult.Cancel Then
                    If result = DialogResult.Yes Then
                        If ApplyChanges() Then
                            Me.DialogResult = DialogResult.OK
                            saveButton.DialogResult = DialogResult.OK
                        Else
                            e.Cancel = True
                            ' Clearing the Save button's DialogResult stops it from closing the
                            ' modal form on its own after a failed or cancelled save.
                            saveButton.DialogResult = DialogResult.None
                        End If
                    End If
                Else
                    e.Cancel = True
                    saveButton.DialogResult = DialogResult.None
                End If
            End If
            If Not e.Cancel AndAlso Owner IsNot Nothing Then
                Owner.Activate()
            End If
        End If
        ' Records the list selection in the shared field only when no page was pinned.
        If fixedPageIndex = -1 Then
            lastPageIndex = pageList.SelectedIndex
        End If
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' Minimized positions are skipped so they never overwrite the saved normal bounds.
        If saveBounds AndAlso WindowState <> FormWindowState.Minimized Then
            DialogStateStore.SetState(Of Rectangle)("Sys.Bounds", GetWindowBounds())
        End If
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        ' Focus starts on the page list so Ctrl+Tab paging works at once.
        DirectCast(pageList, GridControlBase).FocusControl()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The frame is inset by border on every side; the extra -1 on width and height is needed
        ' because DrawRectangle's outline spans width + 1 pixels.
        Dim border As Integer = DisplayScale.ScaleTable(3)
        Dim area As Rectangle = GetClientBounds()
        Using pen As New Pen(scheme.BorderColor)
            e.Graphics.DrawRectangle(pen, New Rectangle(area.X + border, area.Y + border, area.Width - border * 2 - 1, area.Height - border * 2 - 1))
            e.Graphics.DrawLine(pen, area.Left + border, area.Top + headerHeight, area.Right - border - 1, area.Top + headerHeight)
        End Using
    End Sub

    Private Sub PageList_DrawItem(ByVal sender As Object, ByVal e As ArtworkPaintEventArgs)
        ' Item text is centered and bold with ellipsis trimming, and a border line under each row
        ' separates entries.
        e.Scheme.DrawAlignedText(e.Graphics, DirectCast(pageList.GetItem(e.ItemIndex), String), Fonts.BaseFont, e.Bounds, ContentAlignment.MiddleCenter, TextFlags.Bold, TextTrimming.Ellipsis, 1.0)
        BarImageRenderer.SkinColors.Window.TabStrip.Scheme.DrawLine(e.Graphics, ColorRole.Border, 0, e.Bounds.Bottom - 1, e.Bounds.Width, e.Bounds.Bottom - 1)
    End Sub

    Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Control Then
            ' Shift is tested first because the plain Ctrl+Tab test below would also match
            ' Ctrl+Shift+Tab.
            If e.Shift AndAlso e.KeyCode = Keys.Tab Then
                e.Handled = True
                e.SuppressKeyPress = True
                ' Paging wraps: with N items, going back from 0 gives N - 1, and going forward
                ' from N - 1 gives 0.
                If pageList.SelectedIndex = 0 Then
                    pageList.SelectedIndex = pageList.ItemCount() - 1
                    Return
                End If
                pageList.SelectedIndex -= 1
                Return
            End If
            If e.KeyCode = Keys.Tab Then
                e.Handled = True
                e.SuppressKeyPress = True
                If pageList.SelectedIndex = pageList.ItemCount() - 1 Then
                    pageList.SelectedIndex = 0
                    Return
                End If
                pageList.SelectedIndex += 1
            End If
        End If
    End Sub

    Private Sub PageList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim page As ActionHost
        ' A pinned page overrides the list selection.
        Dim pageIndex As Integer = If(fixedPageIndex <> -1, fixedPageIndex, pageList.SelectedIndex)
        If pageIndex <> -1 Then
            page = pages(pageIndex)
            If page Is Nothing Then
                Select Case pageIndex
                    Case 0
                        page = New OptionsPanel(Me)
                    Case 1
                        page = New PreviewScrollHost(Me, previewOption)
                    Case 2
                        page = New OptionsPage()
                    Case 3
                        page = New HotkeySettingsPanel()
                    Case 4
                        page = New OutputSettingsPanel()
                    Case 5
                        page = New PlaybackOptionsPanel()
                    Case 6
                        ' The library and setup pages are kept in fields so their result and
                        ' content-changed events can be wired.
                        librarySettings = New LibrarySettingsPanel(Me)
                        page = librarySettings
                        librarySettings.AddResultHandler(New ThemedUserControl.DialogResultHandler(AddressOf LibrarySettings_Result))
                    Case 7
                        page = New TagOptionsPanel(Me)
                    Case 8
                        page = New OptionsPage2(Me)
                    Case 9
                        page = New GroupingOptionsPanel(Me)
                    Case 10
                        page = New DownloadSettingsPage()
                    Case 11
                        setupPage = New SetupForm()
                        page = setupPage
                        setupPage.AddContentChanged(New EventHandler(AddressOf SetupPage_ContentChanged))
                    Case 12
                        page = New LayoutOptionsPanel()
                    Case 13
                        page = New EncoderSettingsPage()
                    Case 14
                        page = New DevicePanel()
                    Case 15
                        page = New PluginSettingsPanel()
                End Select
                pages(pageIndex) = page
                ' Example: with a scale of 1 and a list right edge of 150, the page starts at 150
                ' and is 616 - 150 + 3 - 1 = 468 wide, filling the frame to its right inset.
                page.Bounds = New Rectangle(pageList.RightEdge, pageList.TopEdge, DisplayScale.ScaleHorizontal(616) - pageList.RightEdge + DisplayScale.ScaleTable(3) - 1, pageHeight)
                Me.Controls.Add(DirectCast(page, Control))
                ' Pages call this delegate to switch the Apply button into save-and-close mode.
                page.InvokeDelegate = New MethodInvoker(AddressOf ShowSaveAndClose)
            End If
            If currentPageIndex <> -1 Then
                pages(currentPageIndex).Visible = False
            End If
            currentPageIndex = pageIndex
            page.TabStop = True
            page.TabIndex = 1
            page.Visible = True
            page.BringToFront()
            ' Brought forward after the page so the Save and dismiss buttons stay above it.
            saveButton.BringForward()
            dismissButton.BringForward()
            ' Bit 1 of MusicianCreditsWarning marks the notice on page 7 as shown, so it appears
            ' once; Or keeps the other bits.
            If pageIndex = 7 AndAlso (AppSettings2.MusicianCreditsWarning And 1) = 0 Then
                AppSettings2.MusicianCreditsWarning = AppSettings2.MusicianCreditsWarning Or 1
                MessageDialog.ShowInformation(Localiser.GetText("Tag.msg.MuscCred2", "The Musician Credits custom field is edited in the Tag Editor using the Artist Splitter dialog (click ... on the artist field) and displayed using the ""Artists: Performers"" tag"))
            End If
        End If
        DirectCast(pageList, GridControlBase).FocusControl()
    End Sub

    Private Function ApplyChanges() As Boolean
        ' Repaints pending invalid areas before the pages run their possibly slow Execute.
        Me.Update()
        Try
            For i As Integer = 0 To pages.Length - 1
                If pages(i) IsNot Nothing Then
                    ' The first page that refuses is selected and the loop stops. Earlier pages
                    ' have already executed, and later ones have not.
                    If Not pages(i).CanExecute() Then
                        pageList.SelectedIndex = i
                        Return False
                    End If
                    pages(i).Execute()
                    pages(i).SetDirty(False)
                End If
            Next i
            ' A local copy is taken so a concurrent RemoveSaved cannot empty the field between the
            ' null check and the call.
            Dim handler As EventHandler = savedHandlers
            If handler IsNot Nothing Then
                handler.Invoke(Me, EventArgs.Empty)
            End If
        Catch ex As Exception
            ' Any exception is reported and counts as a failed save, keeping the dialog open.
            ErrorLog.ShowStartupError(ex, Nothing)
            Return False
        End Try
        Return True
    End Function

    Private Sub LibrarySettings_Result(ByVal result As DialogResult)
        ' The library page's result saves everything and closes the dialog with OK when saving
        ' succeeds.
        If ApplyChanges() Then
            Me.DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    Private Sub SetupPage_ContentChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Jumps to index 13, the EncoderSettingsPage slot in the creation switch.
        pageList.SelectedIndex = 13
    End Sub

    Private Sub ApplyButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If ApplyChanges() Then
            ' In save-and-close mode a successful apply also requests a restart and closes;
            ' otherwise the dialog stays open with all pages marked clean and the change flags
            ' reset.
            If applyButton.Text = saveAndCloseText Then
                RestartRequested = True
                Me.DialogResult = DialogResult.OK
                Close()
                Return
            End If
            For Each page As ActionHost In pages
                If page IsNot Nothing Then
                    page.SetDirty(False)
                End If
            Next
            LayoutChanged = False
            TagsChanged = False
            DevicesChanged = False
            PlayerChanged = False
            LibraryChanged = False
            PluginsChanged = False
        End If
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If ApplyChanges() Then
            Me.DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    Private Sub DismissButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Close still runs OnFormClosing, where unsaved page changes can be confirmed.
        Me.DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub ShowSaveAndClose()
        ' The bold font marks the mode visually; the text itself is the state ApplyButton_Click
        ' checks.
        applyButton.Text = saveAndCloseText
        applyButton.Font = Fonts.BoldFont
    End Sub
End Class
