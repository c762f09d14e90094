' Shows a scrollable popup over the main window listing downloads. Each row has a title, a
' progress bar or a final status, and a cancel or retry glyph, and the footer has cancel-all and
' Close buttons. OnCreateControl sizes the form from the download count, fills _downloads and
' hooks each item's finished, progress and stopped callbacks. Those callbacks queue the row in
' _dirtyRows under a lock, and a 200 ms timer drains the list and invalidates only visible rows.
' Each item's Retries field holds its list index so a callback can find its row, and
' Download_Added rebuilds the list to renumber them.
Imports MusicBee.Media

Friend NotInheritable Class DownloadPopup
    Inherits OverlayForm
    Implements IMessageFilter

    Private ReadOnly _downloads As New List(Of DownloadItem)
    Private _initialised As Boolean = False
    Private _offsetFromMain As Point
    Private _hotItemIndex As Integer = -1
    ''' <summary>
    ''' -1 means no footer button is hovered, 0 means cancel-all and 1 means Close.
    ''' </summary>
    Private _hotButton As Integer = -1
    Private _hasActiveDownloads As Boolean
    Private _cancelAllBounds As Rectangle
    Private _closeBounds As Rectangle
    Private ReadOnly _refreshTimer As New Timer
    Private ReadOnly _dirtyRows As New List(Of Integer)
    ''' <summary>
    ''' A row stacks a title line, the progress bar area and a small status line with padding. The
    ''' scroll host uses this as its line scale, so scroll positions count whole rows.
    ''' </summary>
    Private ReadOnly _rowHeight As Integer = DisplayScale.ScaleTable(2) + DisplayScale.LineHeight + DisplayScale.ScaleTable(22) + DisplayScale.SmallLineHeight + DisplayScale.ScaleTable(9)
    Private ReadOnly _cancelAllText As String = Localiser.GetText("Main.menu.CaDo", "Cancel Downloads")

    Private Shared ReadOnly IconSize As Integer = DisplayScale.BaseUnit + DisplayScale.ScaleTable(3)
    ''' <summary>
    ''' The retry glyph is recolored once: a dimmed blend for idle rows and the full foreground
    ''' color for the hovered row.
    ''' </summary>
    Private Shared ReadOnly _retryIcon As Bitmap = ImageLoader.Recolor(IconResources.Retry, BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.4))
    Private Shared ReadOnly _retryIconHot As Bitmap = ImageLoader.Recolor(IconResources.Retry, BarImageRenderer.SkinColors.MainTheme.Painter.ForeColor)

    Public Sub New()
        _scrollHost._themeSet = BarImageRenderer.SkinColors.MainTheme
        _scrollHost.IsLocked = False
        _scrollHost.ScrollBarsMode = ScrollBars.Vertical
        _scrollHost.SetLineScale(_rowHeight)
        AddHandler _scrollHost.Paint, AddressOf ScrollHost_Paint
        AddHandler _scrollHost.MouseMove, AddressOf ScrollHost_MouseMove
        AddHandler _scrollHost.MouseLeave, AddressOf ScrollHost_MouseLeave
        AddHandler _scrollHost.MouseClick,
            Sub(sender As Object, e As MouseEventArgs)
                ' Acts on the row set by ScrollHost_MouseMove. A failed item is retried and a
                ' completed or deleted one is ignored. Any other state is cancelled through
                ' DownloadManager and marked Deleted, so its row switches to the Aborted text.
                If _hotItemIndex <> -1 Then
                    Select Case _downloads(_hotItemIndex).GetStatus()
                        Case DownloadState.Failed
                            DownloadManager.RetryDownload(_downloads(_hotItemIndex))
                        Case DownloadState.Completed
                        Case DownloadState.Deleted
                        Case Else
                            DownloadManager.CancelDownload(_downloads(_hotItemIndex).Id)
                            _downloads(_hotItemIndex).SetStatus(DownloadState.Deleted)
                    End Select
                    ' Repaints the form as well as the clicked row, so both redraw with the new
                    ' status.
                    Invalidate()
                    InvalidateRow(_hotItemIndex)
                End If
            End Sub
        ' Each footer button takes its text size plus 5 horizontal and 3 vertical scaled units on
        ' every side; OnResize sets the positions later.
        _cancelAllBounds.Size = TextRenderHelper.MeasureText(_cancelAllText, Fonts.BaseFont)
        _cancelAllBounds.Inflate(DisplayScale.ScaleTable(5), DisplayScale.ScaleTable(3))
        _closeBounds.Size = TextRenderHelper.MeasureText(Localiser.CloseText, Fonts.BaseFont)
        _closeBounds.Inflate(DisplayScale.ScaleTable(5), DisplayScale.ScaleTable(3))
        _refreshTimer.Interval = 200
    End Sub

    Protected Overrides Sub OnCreateControl()
        Dim downloads As List(Of DownloadItem) = DownloadManager.GetActiveDownloads()
        ' Height is a header and footer allowance plus one row per download, clamped between
        ' ScaleValue(120) and ScaleValue(470). With no downloads the clamp raises it to the
        ' minimum, and past the maximum the remaining rows are reached by scrolling.
        Dim formHeight As Integer = DisplayScale.LineHeight + DisplayScale.ScaleTable(50) + downloads.Count * _rowHeight
        If formHeight < DisplayScale.ScaleValue(120) Then
            formHeight = DisplayScale.ScaleValue(120)
        ElseIf formHeight > DisplayScale.ScaleValue(470) Then
            formHeight = DisplayScale.ScaleValue(470)
        End If
        Size = New Size(DisplayScale.ScaleValue(420), formHeight)
        ' The scroll host is added only on the first call, while the handlers and the list below
        ' are attached on every call.
        If Not _initialised Then
            _initialised = True
            _scrollHost.MarkSuppressed()
            Controls.Add(_scrollHost)
        End If
        AttachDownloads(downloads)
        Application.AddMessageFilter(Me)
        DownloadManager.AddDownloadAddedHandler(AddressOf Download_Added)
        AddHandler _refreshTimer.Tick, AddressOf RefreshTimer_Tick
        ' Stores the popup position relative to the main window's client origin;
        ' MainWindow_LocationChanged reapplies it, so the popup follows the main window.
        _offsetFromMain = Program.MainWindow.PointToClient(Location)
        AddHandler Program.MainWindow.LocationChanged, AddressOf MainWindow_LocationChanged
    End Sub

    Public Sub ShowOverMain()
        MyBase.ShowOwned(Program.MainWindow)
    End Sub

    ''' <summary>
    ''' Unhooks all three callbacks before clearing, so dropped items stop queueing row indexes that
    ''' may now belong to other items.
    ''' </summary>
    Private Sub DetachDownloads()
        For index As Integer = 0 To _downloads.Count - 1
            Dim item As DownloadItem = _downloads(index)
            item.RemoveFinished(AddressOf Download_Finished)
            item.RemoveProgress(AddressOf Download_Progress)
            item.RemoveStopped(AddressOf Download_Stopped)
        Next
        _downloads.Clear()
    End Sub

    Private Sub AttachDownloads(ByVal downloads As List(Of DownloadItem))
        _downloads.AddRange(downloads)
        For index As Integer = 0 To _downloads.Count - 1
            Dim item As DownloadItem = _downloads(index)
            ' The callbacks queue this number as the dirty row, so it has to match the item's
            ' position in _downloads.
            item.Retries = index
            item.AddFinished(AddressOf Download_Finished)
            item.AddProgress(AddressOf Download_Progress)
            item.AddStopped(AddressOf Download_Stopped)
        Next
        ' Measured in rows, because the line scale is one row.
        _scrollHost.VerticalScrollHeight = _downloads.Count
        _scrollHost.Invalidate()
        UpdateActiveState()
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Rechecks whether any item is queued, downloading or paused, and returns True only when the
    ''' answer changed. For example, the last active item finishing turns the flag from True to
    ''' False and returns True, so the caller repaints the footer.
    ''' </summary>
    Private Function UpdateActiveState() As Boolean
        Dim wasActive As Boolean = _hasActiveDownloads
        _hasActiveDownloads = False
        For index As Integer = 0 To _downloads.Count - 1
            Select Case _downloads(index).GetStatus()
                Case DownloadState.Queued, DownloadState.Downloading, DownloadState.Paused
                    _hasActiveDownloads = True
            End Select
        Next
        Return Not (_hasActiveDownloads = wasActive)
    End Function

    ''' <summary>
    ''' Message 513 from a window that is neither this popup nor one of its children disposes the
    ''' popup and is filtered out. Message 258 whose WParam is 27 does the same wherever it is sent.
    ''' Exceptions here are ignored and the message passes on.
    ''' </summary>
    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        If m.Msg = 513 Then
            Try
                If Not FileServices.IsSameOrChildWindow(Handle, m.HWnd) Then
                    MyBase.Dispose()
                    Return True
                End If
            Catch
            End Try
        ElseIf m.Msg = 258 Then
            If m.WParam.ToInt32() = 27 Then
                Try
                    MyBase.Dispose()
                    Return True
                Catch
                End Try
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Paints the header above the scroll host, a tinted footer strip, the footer buttons and a
    ''' one-pixel border. The hovered button gets the 0.75 blend and the others the full foreground
    ''' color. Cancel-all appears only while a download is active.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        BarImageRenderer.SkinColors.MainTheme.Painter.PaintBackground(e.Graphics, New Rectangle(1, 1, Width - 2, _scrollHost.TopEdge))
        Using brush As New SolidBrush(BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.075))
            e.Graphics.FillRectangle(brush, New Rectangle(0, _scrollHost.BottomEdge, Width, Height - _scrollHost.BottomEdge))
        End Using
        If _hasActiveDownloads Then
            TextRenderHelper.DrawText(e.Graphics, _cancelAllText, Fonts.BaseFont, If(_hotButton <> 0, BarImageRenderer.SkinColors.MainTheme.Painter.ForeColor, BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.75)), _cancelAllBounds, ContentAlignment.MiddleCenter, TextFlags.Normal, TextTrimming.None)
        End If
        TextRenderHelper.DrawText(e.Graphics, Localiser.CloseText, Fonts.BaseFont, If(_hotButton <> 1, BarImageRenderer.SkinColors.MainTheme.Painter.ForeColor, BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.75)), _closeBounds, ContentAlignment.MiddleCenter, TextFlags.Normal, TextTrimming.None)
        Using pen As New Pen(BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.25))
            e.Graphics.DrawRectangle(pen, New Rectangle(0, 0, Width - 1, Height - 1))
        End Using
    End Sub

    Private Function GetCancelButtonBounds(ByVal index As Integer) As Rectangle
        ' The cancel glyph sits at a fixed offset from the right edge, just below the row's title
        ' line. Y is taken relative to the first visible row, so the same index moves after
        ' scrolling.
        Return New Rectangle(DisplayScale.ScaleTable(15) + Width - DisplayScale.ScaleTable(55) + DisplayScale.ScaleTable(2) - DisplayScale.ScaleTable(3) + DisplayScale.ScaleTable(3), (index - _scrollHost.VerticalScrollPosition) * _rowHeight + DisplayScale.ScaleTable(2) + DisplayScale.LineHeight + DisplayScale.ScaleTable(4), IconSize, IconSize)
    End Function

    ''' <summary>
    ''' Shares the cancel glyph's X but sits half a line higher and is BaseUnit square instead of
    ''' IconSize.
    ''' </summary>
    Private Function GetRetryButtonBounds(ByVal index As Integer) As Rectangle
        Dim bounds As Rectangle
        bounds.Location = GetCancelButtonBounds(index).Location
        bounds.Y = bounds.Y - DisplayScale.LineHeight \ 2
        bounds.Size = New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit)
        Return bounds
    End Function

    Private Sub ScrollHost_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        FileServices.PaintHelper.PaintBuffered(e.Graphics,
            Sub(g As Graphics)
                _scrollHost._themeSet.Painter.PaintBackground(g, e.ClipRectangle)
                Dim top As Integer = 0
                ' Starts at the first visible row and stops once a row's top passes the host
                ' height. Only rows overlapping the clip rectangle are drawn, but top still
                ' advances for skipped rows.
                For index As Integer = _scrollHost.VerticalScrollPosition To _downloads.Count - 1
                    If top >= _scrollHost.Height Then
                        Exit For
                    End If
                    If top < e.ClipRectangle.Bottom AndAlso top + _rowHeight > e.ClipRectangle.Top Then
                        Dim item As DownloadItem = _downloads(index)
                        Dim bounds As New Rectangle(DisplayScale.ScaleTable(15), top + DisplayScale.ScaleTable(2), Width - DisplayScale.ScaleTable(55), DisplayScale.LineHeight)
                        Select Case item.GetStatus()
                            ' Finished rows have no progress bar, so their title is moved down by
                            ' 8 scaled units.
                            Case DownloadState.Completed, DownloadState.Deleted, DownloadState.Failed
                                bounds.Y += DisplayScale.ScaleTable(8)
                        End Select
                        ' Uses the track's artist and title when a track is attached, otherwise
                        ' the job URL, or the unknown text when the job is empty.
                        _scrollHost._themeSet.Painter.DrawText(g, If(item._track Is Nothing, If(item._job.IsEmpty(), Localiser.UnknownText, item._job.GetUrl().ToString()), item._track.GetTag(TagCode.ArtistAndTitle)), Fonts.BaseFont, bounds, ContentAlignment.MiddleLeft, TextFlags.Normal, TextTrimming.EllipsisCharacter, 1.0)
                        bounds.X += DisplayScale.ScaleTable(2)
                        bounds.Width -= DisplayScale.ScaleTable(3)
                        bounds.Height = DisplayScale.ScaleTable(15)
                        Select Case item.GetStatus()
                            Case DownloadState.Failed
                                bounds.Y = bounds.Bottom + DisplayScale.ScaleTable(1)
                                bounds.X -= DisplayScale.ScaleTable(1)
                                bounds.Height = DisplayScale.SmallLineHeight
                                TextRenderHelper.DrawText(g, If(item.Error IsNot Nothing, item.Error.Message, Localiser.GetText("Main.status.Dofa", "Download failed")), Fonts.SmallFont, BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.5), bounds, ContentAlignment.MiddleLeft, TextFlags.Normal, TextTrimming.EllipsisCharacter)
                                g.DrawImage(If(index <> _hotItemIndex, _retryIcon, _retryIconHot), GetRetryButtonBounds(index).Location)
                            Case DownloadState.Completed
                                bounds.Y = bounds.Bottom + DisplayScale.ScaleTable(1)
                                bounds.X -= DisplayScale.ScaleTable(1)
                                bounds.Height = DisplayScale.SmallLineHeight
                                TextRenderHelper.DrawText(g, Localiser.GetText("Main.status.Completed", "Completed") & "  --  " & TextUtilities.FormatFileSize(item._totalBytes), Fonts.SmallFont, BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.5), bounds, ContentAlignment.MiddleLeft, TextFlags.Normal, TextTrimming.EllipsisCharacter)
                            Case DownloadState.Deleted
                                bounds.Y = bounds.Bottom + DisplayScale.ScaleTable(1)
                                bounds.X -= DisplayScale.ScaleTable(1)
                                bounds.Height = DisplayScale.SmallLineHeight
                                TextRenderHelper.DrawText(g, Localiser.GetText("Main.status.Aborted", "Aborted"), Fonts.SmallFont, BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.5), bounds, ContentAlignment.MiddleLeft, TextFlags.Normal, TextTrimming.EllipsisCharacter)
                            Case Else
                                ' The outline is four lines that stop one pixel short of each
                                ' corner, leaving the corners open, and the inside is filled
                                ' before the progress part.
                                bounds.Y = bounds.Bottom + DisplayScale.ScaleTable(4)
                                Using pen As New Pen(BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.3))
                                    g.DrawLine(pen, bounds.Left + 1, bounds.Top, bounds.Right - 2, bounds.Top)
                                    g.DrawLine(pen, bounds.Left, bounds.Top + 1, bounds.Left, bounds.Bottom - 2)
                                    g.DrawLine(pen, bounds.Left + 1, bounds.Bottom - 1, bounds.Right - 2, bounds.Bottom - 1)
                                    g.DrawLine(pen, bounds.Right - 1, bounds.Top + 1, bounds.Right - 1, bounds.Bottom - 2)
                                End Using
                                Dim bar As New Rectangle(bounds.Left + 1, bounds.Top + 1, bounds.Width - 2, bounds.Height - 2)
                                Using backBrush As New SolidBrush(BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.025))
                                    g.FillRectangle(backBrush, bar)
                                End Using
                                If item._totalBytes = 0 Then
                                    TextRenderHelper.DrawText(g, "Unknown file size", Fonts.SmallFont, _scrollHost._themeSet.Painter.Blend(0.6), bounds, ContentAlignment.MiddleLeft, TextFlags.Italic, TextTrimming.None)
                                Else
                                    ' Multiplying before the integer division keeps the fraction
                                    ' from truncating to zero; a 300-pixel bar with 150 of 600
                                    ' bytes done gives 300 * 150 \ 600 = 75 pixels.
                                    bar.Width = CInt(bar.Width * item.GetBytesDone() \ item._totalBytes)
                                    If bar.Width > 0 Then
                                        Using barBrush As New SolidBrush(BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.9))
                                            g.FillRectangle(barBrush, bar)
                                        End Using
                                    End If
                                End If
                                ArtworkIcons.DrawGrid(g, GetCancelButtonBounds(index).Location, _scrollHost._themeSet.Painter.Blend(If(index <> _hotItemIndex, 0.4, 1.0)), True)
                                bounds.X -= DisplayScale.ScaleTable(1)
                                bounds.Y = bounds.Bottom + DisplayScale.ScaleTable(2)
                                bounds.Height = DisplayScale.SmallLineHeight
                                Dim statusText As String
                                ' Without a known total, only the bytes done are shown. Otherwise
                                ' the first value is bytes done divided by 1048576 and rounded to
                                ' one place, so 5767168 bytes gives 5.5, followed by the formatted
                                ' total and the percent.
                                If item._totalBytes <= 0 Then
                                    statusText = TextUtilities.FormatFileSize(item.GetBytesDone())
                                Else
                                    statusText = String.Format(Localiser.GetText("Main.msg.{0}of{1}", "{0} of {1}   ({2}%)"), Math.Round(item.GetBytesDone() / 1048576, 1).ToString(), TextUtilities.FormatFileSize(item._totalBytes), item.GetPercent())
                                End If
                                ' Paused items append the item's own status text after a
                                ' separator.
                                If item.GetStatus() = DownloadState.Paused Then
                                    statusText = statusText & "   --   " & item.GetStatusText()
                                End If
                                TextRenderHelper.DrawText(g, statusText, Fonts.SmallFont, BarImageRenderer.SkinColors.MainTheme.Painter.Blend(0.5), bounds, ContentAlignment.MiddleLeft, TextFlags.Normal, TextTrimming.EllipsisCharacter)
                        End Select
                    End If
                    top += _rowHeight
                Next
            End Sub, _scrollHost.ClientRectangle(), e.ClipRectangle)
    End Sub

    Private Sub InvalidateRow(ByVal index As Integer)
        ' The visible row count is the host height divided by the row height, rounded up. A
        ' 250-pixel host with 60-pixel rows shows 5 rows, so at scroll position 3 only indexes 3
        ' to 7 are invalidated.
        If index >= _scrollHost.VerticalScrollPosition AndAlso index < _scrollHost.VerticalScrollPosition + (_scrollHost.Height + _rowHeight - 1) \ _rowHeight Then
            _scrollHost.Invalidate(New Rectangle(0, (index - _scrollHost.VerticalScrollPosition) * _rowHeight, _scrollHost.ClientSize.Width, _rowHeight))
        End If
    End Sub

    ''' <summary>
    ''' Writes the outcome onto the track, including the error message or a default text on failure.
    ''' It then rechecks the active state on the UI thread and queues the row for the timer.
    ''' </summary>
    Private Sub Download_Finished(ByVal item As DownloadItem)
        If item._track IsNot Nothing Then
            If item.GetStatus() = DownloadState.Failed Then
                item._track.SetTag(TagCode.DownloadError, If(item.Error IsNot Nothing, item.Error.Message, Localiser.GetText("Main.status.Dofa", "Download failed")))
            End If
            item._track.SetTag(TagCode.StatusDownload, item.GetStatusText())
        End If
        Program.InvokeOnUi(New MethodInvoker(
            Sub()
                If UpdateActiveState() Then
                    Invalidate()
                End If
            End Sub))
        ' _dirtyRows is shared with RefreshTimer_Tick, so every access holds its lock.
        SyncLock _dirtyRows
            _dirtyRows.Add(item.Retries)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only queues the row, so frequent progress reports are batched into the next 200 ms tick.
    ''' </summary>
    Private Sub Download_Progress(ByVal item As DownloadItem)
        SyncLock _dirtyRows
            _dirtyRows.Add(item.Retries)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Works like a finish but leaves the track alone: rechecks the active state on the UI thread
    ''' and queues the row.
    ''' </summary>
    Private Sub Download_Stopped(ByVal item As DownloadItem)
        Program.InvokeOnUi(New MethodInvoker(
            Sub()
                If UpdateActiveState() Then
                    Invalidate()
                End If
            End Sub))
        SyncLock _dirtyRows
            _dirtyRows.Add(item.Retries)
        End SyncLock
    End Sub

    ''' <summary>
    ''' An index queued twice just invalidates the same rectangle twice, and rows out of view are
    ''' skipped by InvalidateRow.
    ''' </summary>
    Private Sub RefreshTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        SyncLock _dirtyRows
            For index As Integer = 0 To _dirtyRows.Count - 1
                InvalidateRow(_dirtyRows(index))
            Next
            _dirtyRows.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Places the scroll host inside a one-pixel border, 14 scaled units from the top, leaving a
    ''' footer of a line plus 20 scaled units. Close is right-aligned 16 units from the edge and
    ''' cancel-all is centered then shifted 10 units left, both 9 units below the scroll area.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        Dim bounds As Rectangle = ClientRectangle
        bounds.Inflate(-1, -1)
        bounds.Y += DisplayScale.ScaleTable(14)
        bounds.Height -= (DisplayScale.LineHeight + DisplayScale.ScaleTable(20) + DisplayScale.ScaleTable(14))
        _scrollHost.ContentBounds = bounds
        _closeBounds.Location = New Point(bounds.Width - DisplayScale.ScaleTable(16) - _closeBounds.Width, bounds.Bottom + DisplayScale.ScaleTable(9))
        _cancelAllBounds.Location = New Point((bounds.Width - _cancelAllBounds.Width) \ 2 - DisplayScale.ScaleTable(10), bounds.Bottom + DisplayScale.ScaleTable(9))
    End Sub

    ''' <summary>
    ''' Cancel-all is hit-tested only while it is drawn, and the form repaints only when the hovered
    ''' button changes.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        Dim button As Integer = -1
        If _hasActiveDownloads AndAlso _cancelAllBounds.Contains(e.Location) Then
            button = 0
        ElseIf _closeBounds.Contains(e.Location) Then
            button = 1
        End If
        If button <> _hotButton Then
            _hotButton = button
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        If _hotButton <> -1 Then
            _hotButton = -1
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        If _hotButton = 0 Then
            ' Works on a copy of the list in a background task, cancelling and marking Deleted
            ' every item not already completed or deleted. It then clears the active flag and
            ' repaints the form and its children on the UI thread.
            Dim snapshot As DownloadItem() = _downloads.ToArray()
            Task.Factory.StartNew(
                Sub()
                    For index As Integer = 0 To snapshot.Length - 1
                        Dim item As DownloadItem = snapshot(index)
                        Select Case item.GetStatus()
                            Case DownloadState.Completed, DownloadState.Deleted
                            Case Else
                                DownloadManager.CancelDownload(item.Id)
                                item.SetStatus(DownloadState.Deleted)
                        End Select
                    Next
                    Program.InvokeOnUi(New MethodInvoker(
                        Sub()
                            _hasActiveDownloads = False
                            Invalidate(True)
                        End Sub))
                End Sub)
            Return
        End If
        ' Cancels failed downloads through DownloadManager before disposing; items in other states
        ' are not touched.
        If _hotButton = 1 Then
            For index As Integer = _downloads.Count - 1 To 0 Step -1
                If _downloads(index).GetStatus() = DownloadState.Failed Then
                    DownloadManager.CancelDownload(_downloads(index).Id)
                End If
            Next
            MyBase.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Finds the first row whose glyph is under the pointer: retry for failed items, cancel for any
    ''' state other than completed or deleted. Completed and deleted rows have no glyph, and the
    ''' host repaints only when the hovered row changes.
    ''' </summary>
    Private Sub ScrollHost_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim hotIndex As Integer = -1
        For index As Integer = 0 To _downloads.Count - 1
            Select Case _downloads(index).GetStatus()
                Case DownloadState.Completed
                Case DownloadState.Deleted
                Case DownloadState.Failed
                    If GetRetryButtonBounds(index).Contains(e.Location) Then
                        hotIndex = index
                        Exit For
                    End If
                Case Else
                    If GetCancelButtonBounds(index).Contains(e.Location) Then
                        hotIndex = index
                        Exit For
                    End If
            End Select
        Next
        If hotIndex <> _hotItemIndex Then
            _hotItemIndex = hotIndex
            _scrollHost.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Clears the hovered row so its glyph returns to the dimmed color.
    ''' </summary>
    Private Sub ScrollHost_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If _hotItemIndex <> -1 Then
            _scrollHost.Invalidate()
            _hotItemIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the list on the UI thread from GetActiveDownloads, which also renumbers every
    ''' item's Retries index.
    ''' </summary>
    Private Sub Download_Added(ByVal item As DownloadItem)
        Program.InvokeOnUi(New MethodInvoker(
            Sub()
                DetachDownloads()
                AttachDownloads(DownloadManager.GetActiveDownloads())
            End Sub))
    End Sub

    Private Sub MainWindow_LocationChanged(ByVal sender As Object, ByVal e As EventArgs)
        Location = Program.MainWindow.PointToScreen(_offsetFromMain)
    End Sub

End Class
