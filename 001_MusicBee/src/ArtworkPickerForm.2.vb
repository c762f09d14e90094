' Fetches up to fifteen candidate pictures for an artist and album on a background thread and lays
' their thumbnails out in a grid of five columns and three rows inside a modal dialog. The loader
' thread fills the parallel _thumbnails and _entries arrays slot by slot and passes each new
' thumbnail to the UI thread to be drawn at once. The Paint handler redraws every filled slot from
' the same arrays. The mouse handlers map a point to a slot with the same grid arithmetic, either
' to draw a hover frame or, on a click, to download that slot's full picture into ChosenImage and
' close with OK. Dispose raises _closing first so the loader returns at its next check, then stops
' the thread and frees the thumbnails.
Imports System.Threading

Partial Class ArtworkPickerForm

    Partial Private NotInheritable Class PictureSearchDialog
        Inherits FormBase

        ''' <summary>
        ''' Set only after a successful download in the click handler; the caller reads it after an
        ''' OK result.
        ''' </summary>
        Public ChosenImage As Bitmap
        ''' <summary>
        ''' Polled by the loader thread after each stored thumbnail, so once Dispose has begun no
        ''' further drawing is queued to the UI thread.
        ''' </summary>
        Private _closing As Boolean
        Private ReadOnly _thumbnailPanel As ScrollHost
        Private ReadOnly _statusLabel As TextLabel
        Private ReadOnly _cancelButton As MessageButton
        Private ReadOnly _artist As String
        Private ReadOnly _album As String
        Private _loaderThread As Thread
        ''' <summary>
        ''' _thumbnails and _entries are parallel arrays used as slots 0 to 14, indexed row * 5 +
        ''' column. A Nothing thumbnail marks an empty slot, and the paint, hover and click paths
        ''' all skip it.
        ''' </summary>
        Private ReadOnly _thumbnails As Bitmap()
        Private ReadOnly _entries As PanelLayout()
        ''' <summary>
        ''' -1 when no frame is drawn; otherwise the slot whose hover frame is currently on screen,
        ''' so the next move or leave can overdraw it.
        ''' </summary>
        Private _hoverIndex As Integer
        ''' <summary>
        ''' Each cell's thumbnail area is a _thumbnailSize square. Cells repeat every _columnWidth
        ''' horizontally and every _rowHeight vertically, starting at the DisplayScale.ScaleTable(6)
        ''' margin.
        ''' </summary>
        Private ReadOnly _thumbnailSize As Integer
        Private ReadOnly _columnWidth As Integer
        Private ReadOnly _rowHeight As Integer

        ''' <summary>
        ''' Order matters here. _closing is set before the thread is stopped, and the thread is
        ''' stopped before the bitmaps it writes are disposed. Finally makes the base dispose run
        ''' even if freeing the thumbnails throws.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            _closing = True
            Try
                If _loaderThread IsNot Nothing AndAlso _loaderThread.IsAlive Then
                    _loaderThread.Abort()
                    _loaderThread = Nothing
                End If
                ' Slots that stayed Nothing, because there were fewer usable results than fifteen,
                ' are skipped.
                For index As Integer = 0 To 14
                    If _thumbnails(index) IsNot Nothing Then
                        _thumbnails(index).Dispose()
                    End If
                Next
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        Protected Overrides Sub OnCreateControl()
            ' The search and every thumbnail download run off the UI thread. IsBackground keeps
            ' the thread from holding the process open.
            _loaderThread = New Thread(Sub()
                                           Try
                                               Dim x As Integer
                                               Dim y As Integer
                                               Dim count, index As Integer
                                               Dim results As List(Of PanelLayout) = ArtSearchService.AlbumArtworkApi.fdm(_artist, _album)
                                               x = DisplayScale.ScaleTable(6)
                                               y = DisplayScale.ScaleTable(6)
                                               count = 0
                                               For index = 0 To results.Count - 1
                                                   ' count is the next free slot, not the result index,
                                                   ' so a result that fails does not use up a slot. If
                                                   ' result 2 fails, result 3 lands in slot 2. Once
                                                   ' slot 14 is filled, count is 15 and the loop exits.
                                                   If count > 14 Then
                                                       Exit For
                                                   End If
                                                   Try
                                                       Dim thumbnail As Bitmap
                                                       Dim entry As PanelLayout
                                                       entry = results(index)
                                                       ' The entry is stored before its thumbnail is known
                                                       ' to load. If the load fails, the next result
                                                       ' overwrites this same slot.
                                                       _entries(count) = entry
                                                       ' The thumbnail is fetched from the entry's
                                                       ' _rightPanel, while the click handler fetches the
                                                       ' full picture from _leftPanel. A Nothing result or
                                                       ' an exception leaves count unchanged.
                                                       thumbnail = ImageLoader.ezo(DownloadManager.FetchData(_entries(count)._rightPanel), New Size(_thumbnailSize, _thumbnailSize))
                                                       If thumbnail Is Nothing Then
                                                           ' Continue For also skips the x and y update below,
                                                           ' which is correct because the free slot has not
                                                           ' moved.
                                                           Continue For
                                                       End If
                                                       _thumbnails(count) = thumbnail
                                                       count += 1
                                                       If _closing Then
                                                           Return
                                                       End If
                                                       ' Drawing is posted to the UI thread. The IsDisposed
                                                       ' check covers a panel that was disposed between the
                                                       ' post and its run.
                                                       Program.InvokeOnUi(New MethodInvoker(Sub()
                                                                                                If Not _thumbnailPanel.IsDisposed Then
                                                                                                    Using g As Graphics = _thumbnailPanel.CreateGraphics()
                                                                                                        DrawThumbnail(g, x, y, thumbnail, entry)
                                                                                                    End Using
                                                                                                End If
                                                                                            End Sub))
                                                   Catch loadEx As Exception
                                                   End Try
                                                   ' The grid wraps after five columns: x and y follow
                                                   ' the next free slot, so a full row sends x back to
                                                   ' the left margin and y down one row.
                                                   x = DisplayScale.ScaleTable(6) + (count Mod 5) * _columnWidth
                                                   ' Example: after the seventh thumbnail, count is 7.
                                                   ' So x is the margin plus 2 * _columnWidth and y is
                                                   ' the margin plus 1 * _rowHeight, which is the third
                                                   ' cell of the second row.
                                                   y = DisplayScale.ScaleTable(6) + (count \ 5) * _rowHeight
                                               Next
                                           Catch ex As Exception
                                           End Try
                                       End Sub) With {.IsBackground = True}
            _loaderThread.Start()
        End Sub

        ''' <summary>
        ''' Walks the slots in the loader's fill order. x advances one column per slot and resets
        ''' after slots 4, 9 and 14, when y drops a row. This repaints thumbnails that the loader
        ''' drew through CreateGraphics, since that drawing does not survive invalidation.
        ''' </summary>
        Private Sub ThumbnailPanel_Paint(sender As Object, e As PaintEventArgs)
            Dim x As Integer = DisplayScale.ScaleTable(6)
            Dim y As Integer = DisplayScale.ScaleTable(6)
            For index As Integer = 0 To 14
                If _thumbnails(index) IsNot Nothing Then
                    DrawThumbnail(e.Graphics, x, y, _thumbnails(index), _entries(index))
                End If
                x += _columnWidth
                If index Mod 5 = 4 Then
                    x = DisplayScale.ScaleTable(6)
                    y += _rowHeight
                End If
            Next
        End Sub

        ''' <summary>
        ''' Centres the image in its square. In a 100-pixel square, an 80x60 image is offset by 10
        ''' and 20. When the entry's _splitSize is not empty, its "width x height" text is centred
        ''' in a strip two pixels below the image, with gyq as the text background.
        ''' </summary>
        Private Sub DrawThumbnail(g As Graphics, x As Integer, y As Integer, image As Bitmap, entry As PanelLayout)
            g.DrawImage(image, New Point(x + (_thumbnailSize - image.Width) \ 2, y + (_thumbnailSize - image.Height) \ 2))
            If entry._splitSize <> Size.Empty Then
                TextRenderer.DrawText(g, CStr(entry._splitSize.Width) & "x" & CStr(entry._splitSize.Height), Fonts.SmallBoldFont, New Rectangle(x, y + (_thumbnailSize - image.Height) \ 2 + image.Height + 2, _thumbnailSize, DisplayScale.SmallLineHeight), BarImageRenderer.Shell.xtk.RenderHelper.gyt, BarImageRenderer.Shell.xtk.RenderHelper.gyq, TextFormatFlags.HorizontalCenter)
            End If
        End Sub

        ''' <summary>
        ''' Returns -1 when the point lies in the margin band at the start of a column or row pitch,
        ''' when its offset within the row exceeds _columnWidth, or when the slot is past 14.
        ''' Example with margin 8, column width 110 and row height 130: the point (230, 150) has
        ''' offsets 10 and 20, so the slot is (142 \ 130) * 5 + 222 \ 110 = 5 + 2 = 7.
        ''' </summary>
        Private Function GetIndexAt(location As Point) As Integer
            If location.X Mod _columnWidth >= DisplayScale.ScaleTable(6) AndAlso location.Y Mod _rowHeight >= DisplayScale.ScaleTable(6) AndAlso location.Y Mod _rowHeight <= _columnWidth Then
                Dim index As Integer = ((location.Y - DisplayScale.ScaleTable(6)) \ _rowHeight) * 5 + (location.X - DisplayScale.ScaleTable(6)) \ _columnWidth
                If index < 15 Then
                    Return index
                End If
            End If
            Return -1
        End Function

        ''' <summary>
        ''' Acts only when the slot under the mouse changes. The old frame is overdrawn in gyq, the
        ''' same colour used behind the size text, and the new frame is drawn in xvb. Both frames
        ''' sit one pixel outside the centred image. An empty slot is stored as -1, so no frame is
        ''' tracked for it.
        ''' </summary>
        Private Sub ThumbnailPanel_MouseMove(sender As Object, e As MouseEventArgs)
            Dim index As Integer = GetIndexAt(e.Location)
            If index <> _hoverIndex Then
                Dim image As Bitmap
                Using g As Graphics = _thumbnailPanel.CreateGraphics()
                    If _hoverIndex <> -1 Then
                        image = _thumbnails(_hoverIndex)
                        If image IsNot Nothing Then
                            Using pen As New Pen(BarImageRenderer.Shell.xtk.RenderHelper.gyq)
                                g.DrawRectangle(pen, New Rectangle(DisplayScale.ScaleTable(6) + ((_hoverIndex Mod 5) * _columnWidth + (_thumbnailSize - image.Width) \ 2) - 1, DisplayScale.ScaleTable(6) + ((_hoverIndex \ 5) * _rowHeight + (_thumbnailSize - image.Height) \ 2) - 1, image.Width + 1, image.Height + 1))
                            End Using
                        End If
                    End If
                    If index <> -1 Then
                        image = _thumbnails(index)
                        If image Is Nothing Then
                            index = -1
                        Else
                            Using pen As New Pen(BarImageRenderer.Shell.xtr.xvb)
                                g.DrawRectangle(pen, New Rectangle(DisplayScale.ScaleTable(6) + ((index Mod 5) * _columnWidth + (_thumbnailSize - image.Width) \ 2) - 1, DisplayScale.ScaleTable(6) + ((index \ 5) * _rowHeight + (_thumbnailSize - image.Height) \ 2) - 1, image.Width + 1, image.Height + 1))
                            End Using
                        End If
                    End If
                End Using
                _hoverIndex = index
            End If
        End Sub

        ''' <summary>
        ''' Clearing _hoverIndex makes a later move back into the same slot draw its frame again.
        ''' </summary>
        Private Sub ThumbnailPanel_MouseLeave(sender As Object, e As EventArgs)
            If _hoverIndex <> -1 Then
                Using g As Graphics = _thumbnailPanel.CreateGraphics()
                    Dim image As Bitmap = _thumbnails(_hoverIndex)
                    If image IsNot Nothing Then
                        Using pen As New Pen(BarImageRenderer.Shell.xtk.RenderHelper.gyq)
                            g.DrawRectangle(pen, New Rectangle(DisplayScale.ScaleTable(6) + ((_hoverIndex Mod 5) * _columnWidth + (_thumbnailSize - image.Width) \ 2) - 1, DisplayScale.ScaleTable(6) + ((_hoverIndex \ 5) * _rowHeight + (_thumbnailSize - image.Height) \ 2) - 1, image.Width + 1, image.Height + 1))
                        End Using
                    End If
                End Using
                _hoverIndex = -1
            End If
        End Sub

        ''' <summary>
        ''' Repeats GetIndexAt's hit test inline. The full-size download blocks the UI thread, so
        ''' the cursor, status text and disabled cancel button are set first. A failure restores all
        ''' three and keeps the dialog open for another choice.
        ''' </summary>
        Private Sub ThumbnailPanel_MouseClick(sender As Object, e As MouseEventArgs)
            Dim index As Integer
            If e.Location.X Mod _columnWidth < DisplayScale.ScaleTable(6) OrElse (e.Location.Y Mod _rowHeight < DisplayScale.ScaleTable(6) OrElse e.Location.Y Mod _rowHeight > _columnWidth) Then
                index = -1
            Else
                index = ((e.Location.Y - DisplayScale.ScaleTable(6)) \ _rowHeight) * 5 + (e.Location.X - DisplayScale.ScaleTable(6)) \ _columnWidth
                If index > 14 Then
                    index = -1
                End If
            End If
            If index <> -1 AndAlso _thumbnails(index) IsNot Nothing Then
                Me.Cursor = Cursors.WaitCursor
                _statusLabel.Text = Localiser.GetText("Art.msg.Downpic", "Downloading picture...")
                _cancelButton.EnabledFlag = False
                ' Forces the new status text to paint now, because the blocking download below
                ' stops message processing until it returns.
                Me.Update()
                Try
                    ChosenImage = ImageLoader.ezo(DownloadManager.FetchData(_entries(index)._leftPanel))
                    Me.DialogResult = DialogResult.OK
                    Close()
                Catch ex As Exception
                    _statusLabel.Text = Localiser.GetText("Art.msg.Selpic", "Select a picture by clicking on it")
                    _cancelButton.EnabledFlag = True
                    Me.Cursor = Cursors.Default
                    MessageDialog.ShowError(Localiser.GetText("Art.msg.UndoImage", "Unable to download the original image"))
                End Try
            End If
        End Sub

        ''' <summary>
        ''' ChosenImage is left as it is, so the caller sees Cancel and does not read it.
        ''' </summary>
        Private Sub CancelButton_Click(sender As Object, e As EventArgs)
            Me.DialogResult = DialogResult.Cancel
            Close()
        End Sub
    End Class
End Class
