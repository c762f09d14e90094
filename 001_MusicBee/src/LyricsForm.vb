' Runs the lyrics window around _lyricsView and saves its bounds under "Lyr.Bounds" whenever it
' moves or resizes. It paints the strip below the view and an optional edit notice, and sends the
' save, undo and text-size buttons to the view. The view's Changed event enables Save and Undo and
' shows the notice, and Saved disables both and hides it. Invalidate makes OnPaint redraw the
' notice state.
Imports MusicBee.Media

Partial Class LyricsForm

    Private ReadOnly _focusFilter As WebBrowserFocusFilter
    Private ReadOnly _editNoticeText As String
    Private _showEditNotice As Boolean

    ''' <summary>
    ''' Passes the flag straight to SetLargeText, the same call the text-size buttons make.
    ''' </summary>
    Public Sub SetAutoHide(ByVal value As Boolean)
        _lyricsView.SetLargeText(value)
    End Sub

    Protected Overloads Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' Bounds are not stored while minimized.
        If Me.WindowState <> FormWindowState.Minimized Then
            DialogStateStore.SetState(Of Rectangle)("Lyr.Bounds", amne())
        End If
    End Sub

    Protected Overrides Sub OnResized(ByVal newBounds As Rectangle, ByVal newClientRectangle As Rectangle)
        ' Layout and saving wait until the window handle exists.
        If Me.IsHandleCreated Then
            LayoutControls()

            DialogStateStore.SetState(Of Rectangle)("Lyr.Bounds", amne())
        End If
    End Sub

    Protected Overloads Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim contentRect As Rectangle = amna()
        ' Fills from the view's bottom edge to the bottom of the content area. With Top 0, Height
        ' 400 and BottomEdge 300, the strip starts at 300 and is 100 high.
        BarImageRenderer.Shell.xtk.RenderHelper.gzj(e.Graphics, New Rectangle(contentRect.X, _lyricsView.BottomEdge, contentRect.Width, contentRect.Height - (_lyricsView.BottomEdge - contentRect.Top)))

        If _showEditNotice Then
            ' The notice sits 8 scaled pixels right of Undo and 3 below the view, on a single
            ' line.
            BarImageRenderer.Shell.xtr.xue.gzo(e.Graphics, _editNoticeText, Fonts.SmallFont, New Point(_btnUndo.RightEdge + DisplayScale.ScaleTable(8), _lyricsView.BottomEdge + DisplayScale.ScaleTable(3)), TextFlags.SingleLine)
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        _lyricsView.SaveLyrics()
    End Sub

    Private Sub btnUndo_Click(ByVal sender As Object, ByVal e As EventArgs)
        _lyricsView.CloseEditor()
    End Sub

    ''' <summary>
    ''' Draws a minus sign: a horizontal line from x 5 to 12 at y 10, in scaled units.
    ''' </summary>
    Private Sub textSmaller_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Using pen = New Pen(BarImageRenderer.Shell.xtr.xut.hac.gyt)
            e.Graphics.DrawLine(pen, DisplayScale.ScaleTable(5), DisplayScale.ScaleTable(10), DisplayScale.ScaleTable(12), DisplayScale.ScaleTable(10))
        End Using
    End Sub

    Private Sub textSmaller_Click(ByVal sender As Object, ByVal e As EventArgs)
        _lyricsView.SetLargeText(False)
    End Sub

    ''' <summary>
    ''' Draws a plus sign: the horizontal line from 5 to 13 at y 10, crossed by a vertical line at x
    ''' 9 from 7 to 13.
    ''' </summary>
    Private Sub textLarger_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Using pen = New Pen(BarImageRenderer.Shell.xtr.xut.hac.gyt)
            e.Graphics.DrawLine(pen, DisplayScale.ScaleTable(5), DisplayScale.ScaleTable(10), DisplayScale.ScaleTable(13), DisplayScale.ScaleTable(10))
            e.Graphics.DrawLine(pen, DisplayScale.ScaleTable(9), DisplayScale.ScaleTable(7), DisplayScale.ScaleTable(9), DisplayScale.ScaleTable(13))
        End Using
    End Sub

    Private Sub textLarger_Click(ByVal sender As Object, ByVal e As EventArgs)
        _lyricsView.SetLargeText(True)
    End Sub

    Private Sub lyricsView_Changed(ByVal sender As Object, ByVal e As EventArgs)
        _btnSave.SetEnabled(True)
        _btnUndo.SetEnabled(True)

        _showEditNotice = True
        Invalidate()
    End Sub

    Private Sub lyricsView_Saved(ByVal sender As Object, ByVal e As EventArgs)
        _btnSave.SetEnabled(False)
        _btnUndo.SetEnabled(False)

        _showEditNotice = False
        Invalidate()
    End Sub

    Private Sub ShowTrackInfo(ByVal track As MediaFile)
        ' The title is the localised format with the track's ArtistAndTitle tag in place of {0}.
        Text = String.Format(Localiser.GetText("Lyr.msg.Lyfo0", "Lyrics for {0}"), track.GetTagValue(TagCode.ArtistAndTitle))
    End Sub

End Class
