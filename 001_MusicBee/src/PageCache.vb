''' <summary>
''' Device summary page that paints a header with the device icon, labelled device details, capacity
''' and free space, and hosts sync and preview buttons above a DeviceSyncPanel. LoadDevice must run
''' before the control paints, because OnPaint and UpdateFreeSpace read _device and _artwork. Slow
''' device queries run on a background task that fills the text fields and repaints, and device size
''' changes refresh the free-space text. TransferPanel job events swap the button captions, and
''' those captions double as state: a caption equal to Localiser.agbs sends the click handlers down
''' their other branch.
''' </summary>
Friend NotInheritable Class PageCache
    Inherits TooltipControl

    Private ReadOnly _syncButton As New MessageButton
    Private ReadOnly _previewButton As New MessageButton
    Private ReadOnly _syncPanel As New DeviceSyncPanel
    Private ReadOnly _headerHeight As Integer = DisplayScale.ScaleVertical(180)
    Private _artwork As FileServices.AlbumArtRenderer = Nothing
    Private _capacityText As String
    Private _freeSpaceText As String
    Private _freeSpaceBounds As Rectangle
    Private _errorText As String
    Private _device As SyncDevice
    Private ReadOnly _previewText As String = Localiser.GetText("Main.btn.Preview", "Preview")


    Sub New()
        Me._syncButton.Dimensions = New Size(96, 21)
        Me._previewButton.Dimensions = New Size(96, 21)
        Me._previewButton.Text = Me._previewText
        Me.Controls.AddRange(New Control() {Me._syncButton, Me._previewButton, Me._syncPanel})
        Me._previewButton.__nafe1e894fe15aa287f9b8986()
        Me._syncButton.__nafe1e894fe15aa287f9b8986()
        ' These static TransferPanel events hold a reference to this control, so Dispose removes
        ' the same handlers; otherwise a disposed control would still receive job events.
        TransferPanel.AddJobStarted(AddressOf Me.JobStarted)
        TransferPanel.AddJobEnded(AddressOf Me.JobEnded)

        Me._syncPanel.AddChanged(AddressOf Me.PanelChanged)
        AddHandler Me._previewButton.Click, AddressOf Me.PreviewClicked
        AddHandler Me._syncButton.Click, AddressOf Me.SyncClicked
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        TransferPanel.RemoveJobStarted(AddressOf Me.JobStarted)
        TransferPanel.RemoveJobEnded(AddressOf Me.JobEnded)

        If Me._device IsNot Nothing Then Me._device.RemoveSizeChanged(AddressOf Me.OnDeviceSizeChanged)
        If Me._artwork IsNot Nothing Then Me._artwork.ylq()
        MyBase.Dispose(disposing)
    End Sub

    Public Sub LoadDevice(ByVal device As SyncDevice)
        MyBase.MarkSuppressed()
        ' _device is assigned before CreateArtwork runs, because CreateArtwork reads the device's
        ' default icon.
        Me._device = device
        device.AddSizeChanged(AddressOf Me.OnDeviceSizeChanged)

        Dim flag As Boolean
        ' Any failure while building the artwork or loading the sync panel becomes the error line
        ' instead of propagating.
        Try
            Me.CreateArtwork(New Size(96, 96))

            Me._capacityText = Localiser.NotAvailableText
            Me._freeSpaceText = Localiser.NotAvailableText
            Me._syncPanel.zdt(device, device._syncOptions)
        Catch ex As Exception
            Me._errorText = Localiser.GetText("dSum.msg.Tdina", "The device is not accessible") & " - " & ex.Message
        End Try

        ' When the panel already shows a status view, preview is switched off and the sync button
        ' takes the Localiser.agbs caption, so a click goes to the panel's zds rather than
        ' starting a new sync.
        flag = Me._syncPanel.HasStatusView()
        Me._previewButton.EnabledFlag = Not flag
        Me._previewButton.SetEnabled(Not (device._connectionKind = FolderKind.Portable))
        Me._syncButton.Text = If(flag, Localiser.agbs, Localiser.GetText("dSum.btn.Synchronise", "Synchronise"))
        ' Readiness, free space and folder size are queried off the UI thread, and the fields are
        ' filled in before the control repaints. A failure leaves free space as not available.
        Task.Factory.StartNew(Sub()
                                  Try
                                      If Not device.IsDeviceReady() Then
                                          Me._errorText = Localiser.GetText("dSum.msg.Tdina", "The device is not accessible")
                                      Else
                                          Dim freeSpace As ULong = device.GetFreeSpace()
                                          Me._capacityText = TextUtilities.FormatFileSize(device.GetFolderSize(Nothing))
                                          ' When _refreshAfterSync is false the read-only message
                                          ' is set, although the capacity and free space are still
                                          ' filled in.
                                          If Not device._refreshAfterSync Then Me._errorText = Localiser.GetText("dSum.msg.TdiracbubM", "The device is read-only and cannot be updated by MusicBee")

                                          Me.UpdateFreeSpace(freeSpace)
                                      End If
                                      Me.Invalidate()
                                  Catch ex As Exception
                                      Me._freeSpaceText = Localiser.NotAvailableText
                                  End Try
                              End Sub)
    End Sub

    Private Sub CreateArtwork(size As Size)
        If Me._artwork IsNot Nothing Then Me._artwork.ylq()
        Me._artwork = New FileServices.AlbumArtRenderer(size)
        Me._artwork.yme(FileServices.ImageCodec.yko(Me._device.GetDefaultIcon()), size, BarImageRenderer.SkinColors.xrd.yaz.hac.gyq, Color.Empty, ContentAlignment.TopLeft)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        BarImageRenderer.SkinColors.xrd.yaz.hac.gzj(e.Graphics, e.ClipRectangle)
        ' Gives the x of the text columns, and the artwork is centred in the strip to its left:
        ' for example, left 140 with an artwork width of 96 gives x = 22.
        Dim left As Integer = _syncPanel.GetAnchorTop() + DisplayScale.ScaleHorizontal(12) - 4
        _artwork.ymd(e.Graphics, New Point((left - _artwork.yly()) \ 2, DisplayScale.ScaleVertical(40)))

        Dim p As New Point(left, DisplayScale.ScaleVertical(20))
        Me.DrawLabel(e.Graphics, Localiser.GetText("dSum.msg.name:", "name:"), p)
        ' Each row steps down by one line height plus 9 pixels, and the value column below uses
        ' the same step so every value lines up with its label.
        p.Y += DisplayScale.LineHeight + 9
        Me.DrawLabel(e.Graphics, Localiser.GetText("dSum.msg.senu", "serial number:"), p)
        p.Y += DisplayScale.LineHeight + 9
        Me.DrawLabel(e.Graphics, Localiser.GetText("dSum.msg.manufactur", "manufacturer:"), p)
        p.Y += DisplayScale.LineHeight + 9
        Me.DrawLabel(e.Graphics, Localiser.GetText("dSum.msg.model:", "model:"), p)
        p.Y += DisplayScale.LineHeight + 9
        Me.DrawLabel(e.Graphics, Localiser.GetText("dSum.msg.battery:", "battery:"), p)
        p.Y += DisplayScale.LineHeight + 9
        Me.DrawLabel(e.Graphics, Localiser.GetText("dSum.msg.capacity:", "capacity:"), p)
        ' The free-space label shares the capacity row, 170 scaled pixels to the right.
        p.X += DisplayScale.ScaleHorizontal(170)
        Me.DrawLabel(e.Graphics, Localiser.GetText("dSum.msg.frsp", "free space:"), p)

        p = New Point(left + DisplayScale.ScaleHorizontal(110), DisplayScale.ScaleVertical(20))
        Me.DrawValue(e.Graphics, _device._rootPath, p)
        p.Y += DisplayScale.LineHeight + 9
        Me.DrawValue(e.Graphics, If(String.IsNullOrEmpty(_device._volumeLabel), Localiser.UnknownText, _device._volumeLabel), p)
        p.Y += DisplayScale.LineHeight + 9
        Me.DrawValue(e.Graphics, If(String.IsNullOrEmpty(Me._device._friendlyName), Localiser.UnknownText, Me._device._friendlyName), p)
        p.Y += DisplayScale.LineHeight + 9
        Me.DrawValue(e.Graphics, If(String.IsNullOrEmpty(Me._device._manufacturer), Localiser.UnknownText, Me._device._manufacturer), p)
        p.Y += DisplayScale.LineHeight + 9
        Me.DrawValue(e.Graphics, If(Me._device._selectedIndex = -1, Localiser.NotAvailableText, Me._device._selectedIndex.ToString() & "%"), p)
        p.Y += DisplayScale.LineHeight + 9
        Me.DrawValue(e.Graphics, Me._capacityText, p)

        p.X += DisplayScale.ScaleHorizontal(130)
        ' Stored so that UpdateFreeSpace can repaint only this area; before the first paint it is
        ' an empty rectangle.
        Me._freeSpaceBounds = New Rectangle(p, New Size(DisplayScale.ScaleHorizontal(150), DisplayScale.LineHeight))
        Me.DrawValue(e.Graphics, Me._freeSpaceText, p)

        If Me._errorText IsNot Nothing Then
            Me.DrawLabel(e.Graphics, Me._errorText, New Point(left, p.Y + DisplayScale.LineHeight + 9))
        End If

        Using pen As New Pen(BarImageRenderer.SkinColors.xtr.xuz.hac.gyp)
            e.Graphics.DrawLine(pen, 0, Me._headerHeight - 1, Me.ItemWidth, Me._headerHeight - 1)
        End Using
    End Sub

    Private Sub DrawLabel(g As Graphics, text As String, location As Point)
        TextRenderer.DrawText(g, text, Fonts.BaseFont, location, BarImageRenderer.SkinColors.xrd.yaz.hac.gyt, BarImageRenderer.SkinColors.xrd.yaz.hac.gyq, TextFormatFlags.NoPrefix)
    End Sub

    Private Sub DrawValue(g As Graphics, text As String, location As Point)
        TextRenderer.DrawText(g, text, Fonts.BaseFont, location, BarImageRenderer.SkinColors.xrd.yaz.hac.gza(0.5), BarImageRenderer.SkinColors.xrd.yaz.hac.gyq, TextFormatFlags.NoPrefix)
    End Sub

    Private Sub OnDeviceSizeChanged(sender As SyncDevice, freeSpace As ULong)
        Try
            ' Errors from a size notification are swallowed, so they never escape into the code
            ' that raised the device event.
            UpdateFreeSpace(freeSpace)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UpdateFreeSpace(freeSpace As ULong)
        Me._freeSpaceText = TextUtilities.FormatFileSize(freeSpace)
        Dim devicesize As ULong = _device.GetFolderSize(Nothing)
        ' The percentage is added only when the size is positive and not below free space, which
        ' rules out division by zero and values over 100. For example, 25 GB free of 100 GB
        ' appends 25%.
        If devicesize > 0 AndAlso devicesize >= freeSpace Then
            Me._freeSpaceText &= String.Format(Localiser.GetText("dSum.msg.({ofca", "   ({0}% of capacity)"), (CDbl(freeSpace) / CDbl(devicesize) * 100.0).ToString("0"))
        End If
        Me.Invalidate(Me._freeSpaceBounds)
    End Sub

    Private Sub PreviewClicked(sender As Object, e As EventArgs)
        ' Toggles preview. While preview runs, the caption is Localiser.agbs and sync is disabled,
        ' and a second click stops preview and restores both.
        If Me._previewButton.Text = Localiser.agbs Then
            Me._syncPanel.StopPreview()
            Me._previewButton.Text = Me._previewText
            Me._syncButton.EnabledFlag = True
        Else
            Me._previewButton.Text = Localiser.agbs
            Me._syncButton.EnabledFlag = False
            Me._syncPanel.StartPreview()
        End If
    End Sub

    Private Sub PanelChanged(sender As Object, e As EventArgs)
        ' A panel change sets the preview caption back to its normal text and re-enables sync
        ' without calling StopPreview.
        Me._syncButton.EnabledFlag = True
        Me._previewButton.Text = Me._previewText
    End Sub

    Private Sub SyncClicked(sender As Object, e As EventArgs)
        If Me._syncButton.Text = Localiser.agbs Then
            ' While the caption is Localiser.agbs the click is passed to the panel's zds;
            ' otherwise a sync of this device is requested.
            Me._syncPanel.zds()
        Else
            Program.CommandRouter.SynchroniseDevice(_device, False)
        End If
    End Sub

    Private Sub JobStarted(sender As SyncDevice, request As TrackEditRequest)
        ' Job events are marshalled to the UI thread before any control is touched. Starting a job
        ' disables preview and shows the request's status in the panel.
        Program.InvokeOnUi(New MethodInvoker(Sub()
                                                 Me._previewButton.Text = Me._previewText
                                                 Me._previewButton.EnabledFlag = False
                                                 Me._syncPanel.ShowSyncStatus(request)
                                                 Me._syncButton.Text = Localiser.agbs
                                             End Sub))
    End Sub

    Private Sub JobEnded(request As TrackEditRequest, success As Boolean)
        Program.InvokeOnUi(New MethodInvoker(Sub()
                                                 ' Only the sync caption and preview enablement are
                                                 ' restored here, and the panel is left as it is.
                                                 Me._syncButton.Text = Localiser.GetText("dSum.btn.Synchronise", "Synchronise")
                                                 Me._previewButton.EnabledFlag = True
                                             End Sub))
    End Sub
End Class
