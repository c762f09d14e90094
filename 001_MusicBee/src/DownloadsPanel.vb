''' <summary>
''' Shows a popup that lists the download manager's queued jobs. Each job gets one row with a title,
''' progress bar, status line and a cancel cross, and a footer holds a pause/resume-all button and a
''' Close button. OnCreateControl sizes the popup, loads the jobs and hooks job, manager, timer and
''' main-window events, and Dispose unhooks them. Job events only queue row indexes under a lock,
''' and a 200 ms timer repaints those rows; status and completion events also recompute the
''' pause/resume state. A job's position in downloadJobs is its row and its ClientId until the whole
''' list is reloaded when the manager starts a new file, and clicks outside the popup or Escape
''' dismiss it.
''' </summary>
Friend NotInheritable Class DownloadsPanel
    Inherits PopupContainer
    Implements IMessageFilter

    ''' <summary>
    ''' Holds the scrolling job rows; the popup itself paints only the strip above it, the footer
    ''' buttons and the outer border.
    ''' </summary>
    Private ReadOnly filesPanel As New Controls.Panel(ControlClassId.Control)
    ''' <summary>
    ''' Snapshot of the manager's queued jobs. A job's index here is its row number and equals its
    ''' ClientId, and cancelled rows are marked Deleted rather than removed, so indexes only change
    ''' on a reload.
    ''' </summary>
    Private ReadOnly downloadJobs As New List(Of Media.DownloadJob)
    Private ReadOnly closeJobBounds As New List(Of Rectangle)

    Private isInitialised As Boolean = False
    ''' <summary>
    ''' Popup position in main-window client coordinates, captured in OnCreateControl so
    ''' parent_LocationChanged can keep the popup in the same place relative to the window.
    ''' </summary>
    Private locationInParent As Point
    ''' <summary>
    ''' Row whose cancel cross is under the mouse, or -1 when none is.
    ''' </summary>
    Private lastMouseOverJobIndex As Integer = -1
    ''' <summary>
    ''' 0 while the mouse is over pause/resume, 1 over Close, -1 otherwise; OnPaint uses it for the
    ''' hover colour and OnMouseClick to pick the action.
    ''' </summary>
    Private lastMouseOverButtonIndex As Integer = -1
    ''' <summary>
    ''' True unless some job is Requesting or Sending; selects the resume caption over the pause
    ''' caption.
    ''' </summary>
    Private allPaused As Boolean = False
    Private pauseResumeButtonVisible As Boolean
    Private pauseResumeButtonBounds As Rectangle
    Private closeButtonBounds As Rectangle

    ''' <summary>
    ''' Batches repaint requests from job events into one pass per 200 ms tick.
    ''' </summary>
    Private ReadOnly invalidateTimer As New Timer
    ''' <summary>
    ''' Row indexes waiting to be repainted, filled by the job event handlers and drained by the
    ''' timer, each time under SyncLock; the same index may appear more than once.
    ''' </summary>
    Private ReadOnly invalidateRows As New List(Of Integer)

    ''' <summary>
    ''' Sum of the row's vertical pieces: 2 px top margin, the title line, 22 px for the gap, the 15
    ''' px progress bar and the gap under it, the small status line, and 9 px spacing. With font
    ''' heights 15 and 13 at 100% scaling this is 2 + 15 + 22 + 13 + 9 = 61.
    ''' </summary>
    Private ReadOnly rowHeight As Integer = Display.DpiScaledPx(2) + Display.DefaultFontHeight + Display.DpiScaledPx(22) + Display.SmallFontHeight + Display.DpiScaledPx(9)
    Private ReadOnly pauseMessage As String = Localisation.GetTranslation("Main.msg.PausAll", "Pause All Downloads")
    Private ReadOnly resumeMessage As String = Localisation.GetTranslation("Main.msg.ResuAll", "Resume All Downloads")

    Public Sub New()
        Me.filesPanel.Colors = Settings.CurrentTheme.Colors.FileListContent
        Me.filesPanel.ShowBorders = False
        Me.filesPanel.ScrollBars = ScrollBars.Vertical
        Me.filesPanel.SetVerticalScrollIncrement(Me.rowHeight)

        AddHandler Me.filesPanel.Paint, AddressOf filesPanel_Paint
        AddHandler Me.filesPanel.MouseMove, AddressOf filesPanel_MouseMove
        AddHandler Me.filesPanel.MouseLeave, AddressOf filesPanel_MouseLeave
        AddHandler Me.filesPanel.MouseClick, AddressOf filesPanel_MouseClick

        ' The box takes the wider of the two captions and is then padded, so switching between
        ' pause and resume text neither moves nor clips the button.
        Me.pauseResumeButtonBounds.Size = TextRendering.MeasureText(Me.pauseMessage, Fonts.Default)
        Dim resumeSize As Size = TextRendering.MeasureText(Me.resumeMessage, Fonts.Default)
        If resumeSize.Width > Me.pauseResumeButtonBounds.Width Then Me.pauseResumeButtonBounds.Width = resumeSize.Width
        Me.pauseResumeButtonBounds.Inflate(Display.DpiScaledPx(5), Display.DpiScaledPx(3))

        Me.closeButtonBounds.Size = TextRendering.MeasureText(Localisation.CloseValue, Fonts.Default)
        Me.closeButtonBounds.Inflate(Display.DpiScaledPx(5), Display.DpiScaledPx(3))

        ' Milliseconds, so queued rows are repainted at most five times a second.
        Me.invalidateTimer.Interval = 200
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Unhooking the filter, the main-window handler and the manager event keeps them from
        ' calling into a disposed popup; ClearDownloadJobs does the same for each job's events.
        Application.RemoveMessageFilter(Me)
        RemoveHandler MusicBeeApplication.MainWindow.LocationChanged, AddressOf Me.parent_LocationChanged
        RemoveHandler Media.DownloadManager.NewFileDownloading, AddressOf DownloadManager_NewFileDownloading

        Me.invalidateTimer.Dispose()
        Me.ClearDownloadJobs()

        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnCreateControl()
        Dim queuedJobs As List(Of Media.DownloadJob) = Media.DownloadManager.QueuedJobs
        ' Height grows with the job count and is clamped to the scaled 120..470 range. For
        ' example, with rowHeight 61 and font height 15 at 100% scaling, 3 jobs give 15 + 50 + 183
        ' = 248, while 10 jobs give 675, which clamps to 470 and leaves the list to scroll.
        Dim panelHeight As Integer = Display.DefaultFontHeight + Display.DpiScaledPx(50) + queuedJobs.Count * Me.rowHeight
        If panelHeight < Display.GetDpiScaledHeight(120) Then
            panelHeight = Display.GetDpiScaledHeight(120)
        ElseIf panelHeight > Display.GetDpiScaledHeight(470) Then
            panelHeight = Display.GetDpiScaledHeight(470)
        End If

        Me.Size = New Size(Display.GetDpiScaledWidth(420), panelHeight)

        ' filesPanel is initialised and added only on the first creation.
        If Me.isInitialised = False Then
            Me.isInitialised = True
            Me.filesPanel.Initialise()
            Me.Controls.Add(Me.filesPanel)
        End If

        ' LoadPanel also starts the repaint timer, whose Tick handler is hooked just below.
        Me.LoadPanel(queuedJobs)

        ' The filter sees messages for the whole application, which is how clicks outside the
        ' popup can dismiss it.
        Application.AddMessageFilter(Me)

        AddHandler Media.DownloadManager.NewFileDownloading, AddressOf DownloadManager_NewFileDownloading
        AddHandler Me.invalidateTimer.Tick, AddressOf invalidateTimer_Tick

        Me.locationInParent = MusicBeeApplication.MainWindow.PointToClient(Me.Location)
        AddHandler MusicBeeApplication.MainWindow.LocationChanged, AddressOf Me.parent_LocationChanged
    End Sub

    Public Overloads Sub Show()
        MyBase.Show(MusicBeeApplication.MainWindow)
    End Sub

    ''' <summary>
    ''' Removes this popup's handlers from every held job before dropping it, so a reload does not
    ''' leave stale or doubled handlers on jobs that are still queued.
    ''' </summary>
    Private Sub ClearDownloadJobs()
        For Each job As Media.DownloadJob In Me.downloadJobs
            RemoveHandler job.DownloadStatusChanged, AddressOf Me.progressBar_DownloadStatusChanged
            RemoveHandler job.DownloadProgressChanged, AddressOf Me.progressBar_DownloadProgressChanged
            RemoveHandler job.DownloadCompleted, AddressOf Me.progressBar_DownloadCompleted
        Next

        Me.downloadJobs.Clear()
    End Sub


    ' create rows
    Private Sub LoadPanel(queuedJobs As List(Of Media.DownloadJob))
        ' Appends to whatever downloadJobs already holds, so callers clear it first. Each job's
        ' ClientId is set to its index so that its events can name its row.
        Me.downloadJobs.AddRange(queuedJobs)

        For index As Integer = 0 To Me.downloadJobs.Count - 1
            Dim job As Media.DownloadJob = Me.downloadJobs(index)
            job.ClientId = index

            AddHandler job.DownloadStatusChanged, AddressOf Me.progressBar_DownloadStatusChanged
            AddHandler job.DownloadProgressChanged, AddressOf Me.progressBar_DownloadProgressChanged
            AddHandler job.DownloadCompleted, AddressOf Me.progressBar_DownloadCompleted
        Next

        ' Given in rows, because the scroll position counts rows: filesPanel_Paint starts drawing
        ' at row VerticalScrollPosition.
        Me.filesPanel.AutoScrollHeight = Me.downloadJobs.Count
        Me.filesPanel.Invalidate()

        Me.SetPauseResumeStatus()

        Me.invalidateTimer.Start()
    End Sub

    ''' <summary>
    ''' The button shows if any job is Requesting, Sending or Paused. allPaused stays True unless
    ''' some job is Requesting or Sending. For an empty list the button is hidden and allPaused is
    ''' True. Returns True when either flag changed.
    ''' </summary>
    Private Function SetPauseResumeStatus() As Boolean
        Dim oldVisibility As Boolean = Me.pauseResumeButtonVisible
        Dim oldAllPaused As Boolean = Me.allPaused
        Me.pauseResumeButtonVisible = False
        Me.allPaused = True

        For Each job As Media.DownloadJob In Me.downloadJobs
            Select Case job.DownloadStatus
                Case Media.DownloadState.Requesting, Media.DownloadState.Sending
                    Me.allPaused = False
                    Me.pauseResumeButtonVisible = True

                Case Media.DownloadState.Paused
                    Me.pauseResumeButtonVisible = True

            End Select
        Next

        ' Callers use the result to repaint the pause/resume area only when its caption or
        ' visibility actually changed.
        Return Me.pauseResumeButtonVisible <> oldVisibility OrElse Me.allPaused <> oldAllPaused
    End Function


    ''' <summary>
    ''' Returning True swallows the message, so the click or key that dismisses the popup does not
    ''' also reach the control under it.
    ''' </summary>
    Private Function IMessageFilter_PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' &H201 is WM_LBUTTONDOWN and &H102 is WM_CHAR.
        If m.Msg = &H201 Then
            ' An exception from the window check is ignored; the click then passes through without
            ' closing the popup.
            Try
                ' if the click is on a control that is not the current popup or a child of it then dismiss
                If Not Win32.IsChildWindow(Me.Handle, m.HWnd) Then
                    MyBase.Dispose()
                    IMessageFilter_PreFilterMessage = True
                    Exit Function
                End If
            Catch ex As Exception
            End Try
        ElseIf m.Msg = &H102 Then
            If m.WParam.ToInt32 = Keys.Escape Then
                ' close popups on ESC
                MyBase.Dispose()
                IMessageFilter_PreFilterMessage = True
                Exit Function
            End If
        End If

        Return False
    End Function

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        ' Fills the strip above filesPanel, then the footer below it in the lighter Default(0.075)
        ' shade.
        Settings.CurrentTheme.Colors.FileListContent.Default.FillRectangle(e.Graphics, New Rectangle(1, 1, Me.Width - 2, Me.filesPanel.Top))

        Using bgBrush As New SolidBrush(Settings.CurrentTheme.Colors.FileListContent.Default(0.075))
            e.Graphics.FillRectangle(bgBrush, New Rectangle(0, Me.filesPanel.Bottom, Me.Width, Me.Height - Me.filesPanel.Bottom))
        End Using

        If Me.pauseResumeButtonVisible Then
            ' The caption follows allPaused, and a hovered button is drawn in Default(0.75)
            ' instead of the plain fore colour.
            TextRendering.DrawText(e.Graphics, If(Me.allPaused, Me.resumeMessage, Me.pauseMessage), Fonts.Default, If(Not Me.lastMouseOverButtonIndex = 0, Settings.CurrentTheme.Colors.FileListContent.Default.ForeColor, Settings.CurrentTheme.Colors.FileListContent.Default(0.75)), Me.pauseResumeButtonBounds, ContentAlignment.MiddleCenter, TextPaddingStyle.Standard, TextTrimStyle.Clip)
        End If

        TextRendering.DrawText(e.Graphics, Localisation.CloseValue, Fonts.Default, If(Me.lastMouseOverButtonIndex <> 1, Settings.CurrentTheme.Colors.FileListContent.Default.ForeColor, Settings.CurrentTheme.Colors.FileListContent.Default(0.75)), Me.closeButtonBounds, ContentAlignment.MiddleCenter, TextPaddingStyle.Standard, TextTrimStyle.Clip)

        Using borderPen As New Pen(Settings.CurrentTheme.Colors.FileListContent.Default(0.25))
            e.Graphics.DrawRectangle(borderPen, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1))
        End Using
    End Sub

    ' bounds of the close button of a row
    Private Function GetJobCloseButtonBounds(index As Integer) As Rectangle
        ' X works out to Width minus 38 scaled px, which is 3 px right of the progress bar's right
        ' edge (Width 420 at 100% gives 382). Y is the row's top plus 2 + font height + 4, the
        ' same as the bar's top. Rows above the scroll position get a negative Y.
        Return New Rectangle(Display.DpiScaledPx(15) + Me.Width - Display.DpiScaledPx(55) + Display.DpiScaledPx(2) - Display.DpiScaledPx(3) + Display.DpiScaledPx(3), (index - Me.filesPanel.VerticalScrollPosition) * Me.rowHeight + Display.DpiScaledPx(2) + Display.DefaultFontHeight + Display.DpiScaledPx(4), Display.IconSize + Display.DpiScaledPx(3), Display.IconSize + Display.DpiScaledPx(3))
    End Function

    ' paint the download rows
    Private Sub filesPanel_Paint(sender As Object, e As PaintEventArgs)
        ' Rows outside the clip rectangle are skipped, so invalidating one row repaints only that
        ' row.
        Win32.drawingBuffer.Render(e.Graphics,
        Sub(g)
            Me.filesPanel.Colors.Default.FillRectangle(g, e.ClipRectangle)

            ' Starts one row above zero so the first row drawn, at VerticalScrollPosition, lands
            ' at y 0.
            Dim pos As Integer = -Me.rowHeight
            For i As Integer = Me.filesPanel.VerticalScrollPosition To Me.downloadJobs.Count - 1
                pos += Me.rowHeight

                ' A row starting at or below the panel bottom ends the loop. Rows wholly outside
                ' the clip are skipped but still advance pos.
                If pos >= Me.filesPanel.Height Then Exit For
                If pos >= e.ClipRectangle.Bottom Then Continue For
                If pos + Me.rowHeight <= e.ClipRectangle.Top Then Continue For

                Dim job As Media.DownloadJob = Me.downloadJobs(i)
                Dim bounds As New Rectangle(Display.DpiScaledPx(15), pos + Display.DpiScaledPx(2), Me.Width - Display.DpiScaledPx(55), Display.DefaultFontHeight)

                Select Case job.DownloadStatus
                    ' Finished rows draw only a title and a status line with no bar, so their
                    ' title is moved 8 px down.
                    Case Media.DownloadState.Completed, Media.DownloadState.Deleted, Media.DownloadState.Failed
                        bounds.Y += Display.DpiScaledPx(8)
                End Select

                ' Title falls back from the tagged artist and title to the URL's file name, then
                ' to the unknown text.
                Me.filesPanel.Colors.Default.DrawText(g, If(job.SourceFile IsNot Nothing, job.SourceFile(Media.TagCode.ArtistAndTitle), If(job.SourceUrl.IsEmpty = False, job.SourceUrl.Filename.ToString, Localisation.UnknownValue)), Fonts.Default, bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.EndEllipsis, 1.0)


                ' The bar sits 2 px right of the title, is 3 px narrower, and is 15 px tall.
                bounds.X = bounds.X + Display.DpiScaledPx(2)
                bounds.Width = bounds.Width - Display.DpiScaledPx(3)
                bounds.Height = Display.DpiScaledPx(15)

                ' Failed, Completed and Deleted rows draw a single status line and Continue For,
                ' so they get no bar, byte count or cancel cross.
                Select Case job.DownloadStatus
                    Case Media.DownloadState.Failed
                        bounds.Y = bounds.Bottom + Display.DpiScaledPx(1)
                        bounds.X = bounds.X - Display.DpiScaledPx(1)
                        bounds.Height = Display.SmallFontHeight
                        TextRendering.DrawText(g, If(job.Exception IsNot Nothing, job.Exception.Message, Localisation.GetTranslation("Main.status.Dofa", "Download failed")), Fonts.Small, Settings.CurrentTheme.Colors.FileListContent.Default(0.5), bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.EndEllipsis)
                        Continue For
                    Case Media.DownloadState.Completed
                        bounds.Y = bounds.Bottom + Display.DpiScaledPx(1)
                        bounds.X = bounds.X - Display.DpiScaledPx(1)
                        bounds.Height = Display.SmallFontHeight
                        TextRendering.DrawText(g, String.Concat(Localisation.GetTranslation("Main.status.Completed", "Completed"), "  --  ", StringHelper.FileSizeToString(job.TotalBytesToReceive)), Fonts.Small, Settings.CurrentTheme.Colors.FileListContent.Default(0.5), bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.EndEllipsis)
                        Continue For
                    Case Media.DownloadState.Deleted
                        bounds.Y = bounds.Bottom + Display.DpiScaledPx(1)
                        bounds.X = bounds.X - Display.DpiScaledPx(1)
                        bounds.Height = Display.SmallFontHeight
                        TextRendering.DrawText(g, Localisation.GetTranslation("Main.status.Aborted", "Aborted"), Fonts.Small, Settings.CurrentTheme.Colors.FileListContent.Default(0.5), bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.EndEllipsis)
                        Continue For
                End Select

                bounds.Y = bounds.Bottom + Display.DpiScaledPx(4)

                ' The four lines leave the corner pixels unpainted.
                Using progressBorderPen As New Pen(Settings.CurrentTheme.Colors.FileListContent.Default(0.3))
                    g.DrawLine(progressBorderPen, bounds.Left + 1, bounds.Top, bounds.Right - 2, bounds.Top)
                    g.DrawLine(progressBorderPen, bounds.Left, bounds.Top + 1, bounds.Left, bounds.Bottom - 2)
                    g.DrawLine(progressBorderPen, bounds.Left + 1, bounds.Bottom - 1, bounds.Right - 2, bounds.Bottom - 1)
                    g.DrawLine(progressBorderPen, bounds.Right - 1, bounds.Top + 1, bounds.Right - 1, bounds.Bottom - 2)
                End Using

                Dim progressBounds As New Rectangle(bounds.Left + 1, bounds.Top + 1, bounds.Width - 2, bounds.Height - 2)
                Using progressBarFillBrush As New SolidBrush(Settings.CurrentTheme.Colors.FileListContent.Default(0.025))
                    g.FillRectangle(progressBarFillBrush, progressBounds)
                End Using

                ' With no known size there is no fraction to fill, which also avoids dividing by
                ' zero.
                If job.TotalBytesToReceive = 0 Then
                    TextRendering.DrawText(g, "Unknown file size", Fonts.Small, Me.filesPanel.Colors.Default(0.6), bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.LeftAndRight, TextTrimStyle.Clip)
                Else
                    ' Integer division gives the filled width: a 300 px bar at 512 of 1024 bytes
                    ' fills 300 * 512 \ 1024 = 150 px.
                    progressBounds.Width = CInt(progressBounds.Width * job.BytesReceived \ job.TotalBytesToReceive)
                    If progressBounds.Width > 0 Then
                        Using progressBarFillBrush As New SolidBrush(Settings.CurrentTheme.Colors.FileListContent.Default(0.9))
                            g.FillRectangle(progressBarFillBrush, progressBounds)
                        End Using
                    End If
                End If

                ' The cross is drawn at full strength on the hovered row and faded to 0.4 on the
                ' others.
                ImageGenerator.DrawCross(g, Me.GetJobCloseButtonBounds(i).Location, Me.filesPanel.Colors.Default(If(i <> Me.lastMouseOverJobIndex, 0.4, 1.0)), True)

                bounds.X = bounds.X - Display.DpiScaledPx(1)
                bounds.Y = bounds.Bottom + Display.DpiScaledPx(2)
                bounds.Height = Display.SmallFontHeight

                Dim progressString As String
                If job.TotalBytesToReceive <= 0 Then
                    progressString = StringHelper.FileSizeToString(job.BytesReceived)
                Else
                    ' Bytes received are shown in MiB rounded to one decimal (3,670,016 bytes
                    ' shows as 3.5), followed by the formatted total and the job's percentage.
                    progressString = String.Format("{0} of {1}   ({2}%)", Math.Round(job.BytesReceived / 1048576.0, 1).ToString, StringHelper.FileSizeToString(job.TotalBytesToReceive), job.ProgressPercentage)
                End If
                ' Paused rows append the job's status description.
                If job.DownloadStatus = Media.DownloadState.Paused Then progressString = progressString & "   --   " & job.StatusDescription

                TextRendering.DrawText(g, progressString, Fonts.Small, Settings.CurrentTheme.Colors.FileListContent.Default(0.5), bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.EndEllipsis)
            Next
        End Sub, Me.filesPanel.ClientRectangle, e.ClipRectangle)
    End Sub

    ' refresh row (if row is visible)
    Private Sub InvalidateRow(index As Integer)
        ' The visible row count rounds the panel height up to whole rows, so a partly shown last
        ' row still counts: a 200 px panel with 61 px rows covers (200 + 60) \ 61 = 4 rows.
        ' Indexes outside that range are ignored.
        If index < Me.filesPanel.VerticalScrollPosition OrElse index >= Me.filesPanel.VerticalScrollPosition + (Me.filesPanel.Height + Me.rowHeight - 1) \ Me.rowHeight Then Return
        Me.filesPanel.Invalidate(New Rectangle(0, (index - Me.filesPanel.VerticalScrollPosition) * Me.rowHeight, Me.filesPanel.ClientSize.Width, Me.rowHeight))
    End Sub


    Private Sub progressBar_DownloadStatusChanged(sender As Object, job As Media.DownloadJob)
        ' The job's status, and any failure message, are copied into the source file's tags.
        If job.SourceFile IsNot Nothing Then
            If job.DownloadStatus = Media.DownloadState.Failed Then
                job.SourceFile(Media.TagCode.StatusError) = If(job.Exception IsNot Nothing, job.Exception.Message, Localisation.GetTranslation("Main.status.Dofa", "Download failed"))
            End If

            job.SourceFile(Media.TagCode.StatusDownload) = job.StatusDescription
        End If

        ' The pause/resume state is recomputed through MusicBeeApplication.Invoke, and its area is
        ' repainted only on a change; the row itself waits for the timer.
        MusicBeeApplication.Invoke(Sub() If Me.SetPauseResumeStatus() Then Me.Invalidate(Me.pauseResumeButtonBounds))
        SyncLock Me.invalidateRows
            Me.invalidateRows.Add(job.ClientId)
        End SyncLock
    End Sub


    ''' <summary>
    ''' Only queues the row, so however often progress is reported, the row is painted at most once
    ''' per tick.
    ''' </summary>
    Private Sub progressBar_DownloadProgressChanged(sender As Object, job As Media.DownloadJob)
        SyncLock Me.invalidateRows
            Me.invalidateRows.Add(job.ClientId)
        End SyncLock
    End Sub

    Private Sub progressBar_DownloadCompleted(sender As Object, job As Media.DownloadJob)
        ' Same as a status change, without the tag updates.
        MusicBeeApplication.Invoke(Sub() If Me.SetPauseResumeStatus() Then Me.Invalidate(Me.pauseResumeButtonBounds))
        SyncLock Me.invalidateRows
            Me.invalidateRows.Add(job.ClientId)
        End SyncLock
    End Sub


    Private Sub invalidateTimer_Tick(sender As Object, e As EventArgs)
        ' The list is drained inside the lock, so an index added during the pass is stored after
        ' the Clear and waits for the next tick.
        If Me.invalidateRows.Count <= 0 Then Return
        MusicBeeApplication.Invoke(
            Sub()
                SyncLock Me.invalidateRows
                    For i As Integer = 0 To Me.invalidateRows.Count - 1
                        Me.InvalidateRow(Me.invalidateRows(i))
                    Next
                    Me.invalidateRows.Clear()
                End SyncLock
            End Sub)
    End Sub


    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)

        ' The list is inset 1 px for the border, starts 14 px lower, and leaves DefaultFontHeight
        ' + 20 px below it for the buttons. A 248 px popup with font height 15 gives a list from y
        ' 15 to 212, with buttons at y 221.
        Dim panelBounds As Rectangle = Me.ClientRectangle

        panelBounds.Inflate(-1, -1)
        panelBounds.Y = panelBounds.Y + Display.DpiScaledPx(14)
        panelBounds.Height = panelBounds.Height - (Display.DefaultFontHeight + Display.DpiScaledPx(20) + Display.DpiScaledPx(14))

        Me.filesPanel.Bounds = panelBounds

        ' Close sits 16 px from the right edge; pause/resume is centred and then shifted 10 px
        ' left.
        Me.closeButtonBounds.Location = New Point(panelBounds.Width - Display.DpiScaledPx(16) - Me.closeButtonBounds.Width, panelBounds.Bottom + Display.DpiScaledPx(9))
        Me.pauseResumeButtonBounds.Location = New Point((panelBounds.Width - Me.pauseResumeButtonBounds.Width) \ 2 - Display.DpiScaledPx(10), panelBounds.Bottom + Display.DpiScaledPx(9))
    End Sub


    'show mouse over on buttons
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        Dim mouseOverIndex As Integer = -1
        ' The pause/resume box only counts while the button is shown. Any change of hover repaints
        ' the whole popup.
        If Me.pauseResumeButtonVisible AndAlso Me.pauseResumeButtonBounds.Contains(e.Location) Then
            mouseOverIndex = 0
        ElseIf Me.closeButtonBounds.Contains(e.Location) Then
            mouseOverIndex = 1
        End If

        If mouseOverIndex <> Me.lastMouseOverButtonIndex Then
            Me.lastMouseOverButtonIndex = mouseOverIndex
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        If Me.lastMouseOverButtonIndex <> -1 Then
            Me.lastMouseOverButtonIndex = -1
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        If Me.lastMouseOverButtonIndex = 0 Then
            ' Applies the opposite of allPaused to every job except Completed and Deleted ones,
            ' and jobs that end up unpaused are handed back to the manager through ResumeDownload.
            Dim newPausedStatus As Boolean = Not Me.allPaused
            For Each job As Media.DownloadJob In Me.downloadJobs
                Select Case job.DownloadStatus
                    Case Media.DownloadState.Completed, Media.DownloadState.Deleted
                    Case Else
                        job.Paused = newPausedStatus

                        If job.Paused = False Then Media.DownloadManager.ResumeDownload(job)
                End Select
            Next

            ' The state is recomputed at once instead of waiting for the jobs' status events.
            Me.SetPauseResumeStatus()
            Me.filesPanel.Invalidate()
            Me.Invalidate()
            Return
        ElseIf Me.lastMouseOverButtonIndex = 1 Then
            ' Only failed jobs are removed from the manager's queue before the popup is dismissed;
            ' the other jobs stay queued.
            For i As Integer = Me.downloadJobs.Count - 1 To 0 Step -1
                If Me.downloadJobs(i).DownloadStatus = Media.DownloadState.Failed Then Media.DownloadManager.RemoveQueuedJob(Me.downloadJobs(i).JobId)
            Next

            MyBase.Dispose()
        End If
    End Sub


    Private Sub filesPanel_MouseMove(sender As Object, e As MouseEventArgs)
        ' Takes the first row whose cross box holds the mouse, then repaints only the old and new
        ' cross boxes.
        Dim mouseOverIndex As Integer = -1

        For i As Integer = 0 To Me.downloadJobs.Count - 1
            If Not Me.GetJobCloseButtonBounds(i).Contains(e.Location) Then Continue For
            mouseOverIndex = i
            Exit For
        Next

        If mouseOverIndex = Me.lastMouseOverJobIndex Then Return

        If Me.lastMouseOverJobIndex <> -1 Then
            Me.filesPanel.Invalidate(Me.GetJobCloseButtonBounds(Me.lastMouseOverJobIndex))
        End If

        Me.lastMouseOverJobIndex = mouseOverIndex

        If Me.lastMouseOverJobIndex <> -1 Then
            Me.filesPanel.Invalidate(Me.GetJobCloseButtonBounds(Me.lastMouseOverJobIndex))
        End If
    End Sub

    Private Sub filesPanel_MouseLeave(sender As Object, e As EventArgs)
        ' Clears the hover and repaints the cross box that was lit.
        If Me.lastMouseOverJobIndex = -1 Then Return
        Me.filesPanel.Invalidate(Me.GetJobCloseButtonBounds(Me.lastMouseOverJobIndex))
        Me.lastMouseOverJobIndex = -1
    End Sub

    Private Sub filesPanel_MouseClick(sender As Object, e As MouseEventArgs)
        ' Cancels the hovered row's job: it leaves the manager's queue but stays in downloadJobs
        ' marked Deleted, so row indexes and ClientIds stay valid and the row paints as aborted.
        If Me.lastMouseOverJobIndex = -1 Then Return
        Media.DownloadManager.RemoveQueuedJob(Me.downloadJobs(Me.lastMouseOverJobIndex).JobId)
        Me.downloadJobs(Me.lastMouseOverJobIndex).DownloadStatus = Media.DownloadState.Deleted
        Me.Invalidate()
        Me.InvalidateRow(Me.lastMouseOverJobIndex)
    End Sub


    Private Sub DownloadManager_NewFileDownloading(job As Media.DownloadJob)
        ' Each new download rebuilds all rows from the manager's current queue, unhooking the old
        ' jobs first and renumbering ClientIds.
        MusicBeeApplication.Invoke(
            Sub()
                Me.ClearDownloadJobs()
                Me.LoadPanel(Media.DownloadManager.QueuedJobs)
            End Sub)
    End Sub


    ' keep the popup at its place relative to the window when the window moves
    Private Sub parent_LocationChanged(sender As Object, e As EventArgs)
        Me.Location = MusicBeeApplication.MainWindow.PointToScreen(Me.locationInParent)
    End Sub
End Class
