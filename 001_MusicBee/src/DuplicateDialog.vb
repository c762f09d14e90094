' Shows duplicate-track groups in _duplicatesView: SetTracks passes the list through
' DragDropUtil.alnm into BuildGroups. Moving or resizing stores the bounds under "Dup.Bounds".
' Resizing also repositions the view, but only once _layoutReady is set. CloseWithResult sets
' DialogResult before Close so the caller reads it.
Partial Class DuplicateDialog

    Private ReadOnly _layoutReady As Boolean
    Private ReadOnly _focusFilter As WebBrowserFocusFilter

    Public Sub SetTracks(ByVal tracks As List(Of MediaFile))
        _duplicatesView.BuildGroups(DragDropUtil.alnm(tracks))
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        BarImageRenderer.Shell.xtk.RenderHelper.gzj(e.Graphics, amna())
    End Sub

    Private Sub CloseWithResult(ByVal result As DialogResult)
        DialogResult = result
        Close()
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        If Me.IsHandleCreated AndAlso WindowState <> FormWindowState.Minimized Then
            DialogStateStore.SetState(Of Rectangle)("Dup.Bounds", amne())
        End If
    End Sub

    Protected Overrides Sub OnResized(ByVal newBounds As Rectangle, ByVal newClientRectangle As Rectangle)
        If _layoutReady Then
            _duplicatesView.Bounds = amnc()
            DialogStateStore.SetState(Of Rectangle)("Dup.Bounds", amne())
            Me.Invalidate()
        End If
    End Sub

End Class
