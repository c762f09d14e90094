' Keeps at most one picture viewer window in a shared field. ShowViewer turns a PictureInfo into a
' SynchronisedBitmap and passes it to another ShowViewer overload, with True as the last argument.
' OnViewerClosed disposes that bitmap when _ownsImage is set and clears the field. It then forces
' a collection that also compacts the large object heap. The nested form paints the bitmap, can be
' dragged with the left button, closes on Escape or double-click, and saves its bounds whenever it
' moves.
Imports System.Runtime

Partial Friend NotInheritable Class PictureViewerHost
    Private Shared _ownsImage As Boolean

    Private Shared _viewer As PictureViewerHost.PictureViewerForm = Nothing

    Public Shared Sub CloseViewer()
        ' Exceptions from Close are swallowed.
        If PictureViewerHost._viewer IsNot Nothing Then
            Try
                PictureViewerHost._viewer.Close()
            Catch
            End Try
        End If
    End Sub

    Public Shared Sub ShowViewer(ByVal control As System.Windows.Forms.Control, ByVal picture As PictureInfo, ByVal file As String)
        Try
            ' Any failure while loading or showing the picture is swallowed, so no viewer appears
            ' and the caller is not told.
            PictureViewerHost.ShowViewer(control, Win32.SynchronisedBitmap.CreateFromImage(ImageLoader.ezo(picture)), file, picture.Descriptor.vbl(), True)
        Catch
        End Try
    End Sub

    Private Shared Sub OnViewerClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        If PictureViewerHost._ownsImage Then
            Try
                ' Disposal errors are ignored so that the field is still cleared and the
                ' collection still runs.
                PictureViewerHost._viewer._imageSource.Dispose()
            Catch
            End Try
        End If
        ' Clearing the field makes CloseViewer a no-op until another viewer is stored.
        PictureViewerHost._viewer = Nothing
        ' CompactOnce makes the next full blocking collection also compact the large object heap,
        ' where big bitmap buffers are allocated. GC.Collect runs that collection at once.
        GCSettings.LargeObjectHeapCompactionMode = GCLargeObjectHeapCompactionMode.CompactOnce
        GC.Collect()
    End Sub

    Private NotInheritable Class PictureViewerForm
        Inherits FormBase

        Public ReadOnly _imageSource As Win32.SynchronisedBitmap

        Private _dragStart As System.Drawing.Point

        Public Sub New(ByVal image As Win32.SynchronisedBitmap, ByVal size As System.Drawing.Size)
            MyBase.New()
            Me.ammi(size)
            Me._imageSource = image
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
            ' Only a close started by the user hands activation back to the owner window.
            If MyBase.Owner IsNot Nothing AndAlso e.CloseReason = System.Windows.Forms.CloseReason.UserClosing Then
                MyBase.Owner.Activate()
            End If
        End Sub

        Protected Overrides Sub OnLocationChanged(ByVal e As System.EventArgs)
            If Me.IsHandleCreated Then
                ' Bounds are saved only once the window handle exists, so placement before the
                ' handle is created is not stored.
                DialogStateStore.SetState(Of System.Drawing.Rectangle)("Pic.Bounds", Me.amne())
            End If
        End Sub

        Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
            ' Handling Escape here closes the viewer whichever child control has focus.
            If keyData = System.Windows.Forms.Keys.Escape Then
                Me.Close()
                Return True
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)
            ' Painting is skipped whenever ykm() returns True.
            If Not Me._imageSource.ykm() Then
                Me._imageSource.ykx(e.Graphics, Me.amna())
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                ' The anchor is in screen coordinates, so moving the window does not shift the
                ' reference point.
                Me._dragStart = System.Windows.Forms.Control.MousePosition
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseMove(e)
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                ' Shifts the window by the mouse movement since the last event, then moves the
                ' anchor. For example, a move from (500,300) to (510,295) shifts the window by
                ' +10, -5.
                MyBase.Location = New System.Drawing.Point(MyBase.Location.X - (Me._dragStart.X - System.Windows.Forms.Control.MousePosition.X), MyBase.Location.Y - (Me._dragStart.Y - System.Windows.Forms.Control.MousePosition.Y))
                Me._dragStart = System.Windows.Forms.Control.MousePosition
            End If
        End Sub

        Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
            Me.Close()
        End Sub
    End Class
End Class
