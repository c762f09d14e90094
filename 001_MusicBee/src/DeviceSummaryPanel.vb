' Shows a summary of one connected storage device, with its icon, identity, battery, capacity and
' free space drawn directly in OnPaint, above an embedded DeviceSettingsPanel that fills the lower
' part of the control. Load must be called before the control paints: it binds the device, fills
' the settings panel and starts a background task that reads capacity and free space, then
' repaints. Free-space updates come from the device's FreeSpaceChanged event. The Preview and
' Synchronise buttons use their own captions as state, switching between their normal text and
' Cancel. TransferFileManager events and the settings panel's PreviewCompleted event keep those
' captions in step with preview and sync activity.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Win32

Friend NotInheritable Class DeviceSummaryPanel
    Inherits Win32Control
    Private ReadOnly synchroniseButton As Button = New Button
    Private ReadOnly previewButton As Button = New Button
    Private ReadOnly syncSettingsTab As DeviceSettingsPanel = New DeviceSettingsPanel
    ''' <summary>
    ''' Height of the summary area above the settings panel; OnLayoutSizeChanged places the panel
    ''' here, and OnPaint draws the dividing line one pixel above it.
    ''' </summary>
    Private ReadOnly settingsTabTop As Integer = Display.GetFontScaledHeight(180)
    ''' <summary>
    ''' Set first in Dispose so that a FreeSpaceChanged event raised during teardown no longer
    ''' updates the display.
    ''' </summary>
    Private isClosing As Boolean = False
    Private devicePicture As GdiBitmap = Nothing
    Private capacity, freeSpace As String
    ''' <summary>
    ''' Recorded by each OnPaint so SetStorageSpaceFree can repaint only the free-space value.
    ''' </summary>
    Private freeSpaceBounds As Rectangle
    ''' <summary>
    ''' Error or read-only notice; when it is not Nothing, OnPaint draws it one row below the
    ''' capacity line.
    ''' </summary>
    Private message As String
    Private device As Storage
    Private ReadOnly previewText As String = Localisation.GetTranslation("Main.btn.Preview", "Preview")

    Public Sub New()
        Me.SuspendLayout()
        Me.synchroniseButton.Size = New Size(96, 21)
        Me.previewButton.Size = New Size(96, 21)
        Me.previewButton.Text = Me.previewText
        Me.Controls.AddRange(New Windows.Forms.Control() {Me.synchroniseButton, Me.previewButton, Me.syncSettingsTab})
        Me.previewButton.ScaleToFont()
        Me.synchroniseButton.ScaleToFont()
        Me.ResumeLayout()

        AddHandler TransferFileManager.SynchronisationStarting, AddressOf Me.TransferFileManager_SynchronisationStarting
        AddHandler TransferFileManager.SynchronisationCompleted, AddressOf Me.TransferFileManager_SynchronisationCompleted
        AddHandler Me.syncSettingsTab.PreviewCompleted, AddressOf Me.syncSettingsTab_PreviewCompleted
        AddHandler Me.previewButton.Click, AddressOf Me.previewButton_Click
        AddHandler Me.synchroniseButton.Click, AddressOf Me.synchroniseButton_Click
    End Sub

    ''' <summary>
    ''' The handlers on TransferFileManager's shared events are removed here; otherwise those events
    ''' would keep calling into this panel after it is gone.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Me.isClosing = True
        RemoveHandler TransferFileManager.SynchronisationStarting, AddressOf Me.TransferFileManager_SynchronisationStarting
        RemoveHandler TransferFileManager.SynchronisationCompleted, AddressOf Me.TransferFileManager_SynchronisationCompleted
        If Me.device IsNot Nothing Then RemoveHandler Me.device.FreeSpaceChanged, AddressOf Me.storage_FreeSpaceChanged
        Me.devicePicture.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Public Sub Load(ByVal device As Storage)
        Me.Initialise()
        ' The device must be assigned before InitialiseDevicePicture runs, because that method
        ' reads the device's large icon.
        Me.device = device
        AddHandler device.FreeSpaceChanged, AddressOf Me.storage_FreeSpaceChanged

        Try
            Me.InitialiseDevicePicture(New Size(96, 96))
            Me.capacity = Localisation.NaValue
            Me.freeSpace = Localisation.NaValue
            Me.syncSettingsTab.Load(device, device.SyncSettings)
        Catch ex As Exception
            Me.message = Localisation.GetTranslation("dSum.msg.Tdina", "The device is not accessible") & " - " & ex.Message
        End Try

        Dim isSyncInProgress As Boolean = TransferFileManager.IsSyncInProgress(device)
        Me.previewButton.Enabled = Not isSyncInProgress
        Me.synchroniseButton.Text =
            If(isSyncInProgress, Localisation.CancelValue, Localisation.GetTranslation("dSum.btn.Synchronise", "Synchronise"))

        ' Capacity and free-space queries can be slow on a device, so they run off the UI thread;
        ' the fields are set there, and Invalidate then asks for a repaint.
        Task.Factory.StartNew(
            Sub()
                Try
                    If Not device.IsReady Then
                        Me.message = Localisation.GetTranslation("dSum.msg.Tdina", "The device is not accessible")
                    Else
                        Dim freeSpace As ULong = device.GetStorageFreeSpace
                        Me.capacity = StringHelper.FileSizeToString(device.GetTotalStorageCapacity)
                        If Not device.IsWriteable Then Me.message = Localisation.GetTranslation("dSum.msg.TdiracbubM", "The device is read-only and cannot be updated by MusicBee")
                        Me.SetStorageSpaceFree(freeSpace)
                    End If
                    Me.Invalidate()
                Catch
                    Me.freeSpace = Localisation.NaValue
                End Try
            End Sub
        )
    End Sub

    Private Sub InitialiseDevicePicture(ByVal size As Size)
        Me.devicePicture.Dispose()
        Me.devicePicture = New GdiBitmap(size)
        Me.devicePicture.SetImage(SynchronisedBitmap.CreateFromImage(Me.device.GetLargeDeviceIcon), size,
                            Settings.CurrentTheme.Colors.TrackInfoPanel.Body.Default.BackColor, Nothing, ContentAlignment.TopLeft)
    End Sub

    ''' <summary>
    ''' The buttons line up with the right edge of the settings panel's playlists area, with Preview
    ''' three scaled pixels below Synchronise.
    ''' </summary>
    Protected Overrides Sub OnLayoutSizeChanged()
        Me.syncSettingsTab.Bounds = New Rectangle(0, Me.settingsTabTop, Me.Width, Me.Height - Me.settingsTabTop)
        Me.synchroniseButton.Location = New Point(Me.syncSettingsTab.PlaylistsRight - Me.synchroniseButton.Width,
                                                  CInt(20 * Display.VerticalFontScale) - Display.DpiScaledPx(6))
        Me.previewButton.Location = New Point(Me.synchroniseButton.Left, Me.synchroniseButton.Bottom + Display.DpiScaledPx(3))
        If Me.device IsNot Nothing Then
            ' The icon shrinks to 64×64 when the options column is narrower than 96 scaled pixels,
            ' and grows back to 96×96 otherwise. The width checks rebuild the bitmap only when its
            ' size actually has to change, not on every resize.
            If Me.syncSettingsTab.OptionsSelectorWidth < Display.DpiScaledPx(96) Then
                If Me.devicePicture.Width > 64 Then Me.InitialiseDevicePicture(New Size(64, 64))
            ElseIf Me.devicePicture.Width < 96 Then
                Me.InitialiseDevicePicture(New Size(96, 96))
            End If
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As Windows.Forms.PaintEventArgs)
        Settings.CurrentTheme.Colors.TrackInfoPanel.Body.Default.FillRectangle(e.Graphics, e.ClipRectangle)
        ' Left edge of the text columns, set by the settings panel's options column width; the
        ' icon is centred within that width.
        Dim columnWidth As Integer = Me.syncSettingsTab.OptionsSelectorWidth + Display.GetFontScaledWidth(12) - 4

        Me.devicePicture.Render(e.Graphics, New Point((columnWidth - Me.devicePicture.Width) \ 2, Display.GetFontScaledHeight(40)))

        ' Prompts start at columnWidth, and each row steps down by the font height plus 9 pixels.
        ' The free-space prompt shares the capacity row, 170 scaled units to the right.
        Dim pt As New Point(columnWidth, Display.GetFontScaledHeight(20))
        Me.DrawPrompt(e.Graphics, Localisation.GetTranslation("dSum.msg.name:", "name:"), pt)
        pt.Y += Display.DefaultFontHeight + 9
        Me.DrawPrompt(e.Graphics, Localisation.GetTranslation("dSum.msg.senu", "serial number:"), pt)
        pt.Y += Display.DefaultFontHeight + 9
        Me.DrawPrompt(e.Graphics, Localisation.GetTranslation("dSum.msg.manufactur", "manufacturer:"), pt)
        pt.Y += Display.DefaultFontHeight + 9
        Me.DrawPrompt(e.Graphics, Localisation.GetTranslation("dSum.msg.model:", "model:"), pt)
        pt.Y += Display.DefaultFontHeight + 9
        Me.DrawPrompt(e.Graphics, Localisation.GetTranslation("dSum.msg.battery:", "battery:"), pt)
        pt.Y += Display.DefaultFontHeight + 9
        Me.DrawPrompt(e.Graphics, Localisation.GetTranslation("dSum.msg.capacity:", "capacity:"), pt)
        pt.X += Display.GetFontScaledWidth(170)
        Me.DrawPrompt(e.Graphics, Localisation.GetTranslation("dSum.msg.frsp", "free space:"), pt)

        ' Values start 110 scaled units right of the prompts. The free-space value is another 130
        ' units on, at 240 from columnWidth, so it lands to the right of its prompt.
        pt = New Point(columnWidth + Display.GetFontScaledWidth(110), Display.GetFontScaledHeight(20))
        Me.DrawValue(e.Graphics, Me.device.DeviceName, pt)
        pt.Y += Display.DefaultFontHeight + 9
        Me.DrawValue(e.Graphics, If(String.IsNullOrEmpty(Me.device.SerialNumber), Localisation.UnknownValue, Me.device.SerialNumber), pt)
        pt.Y += Display.DefaultFontHeight + 9
        Me.DrawValue(e.Graphics, If(String.IsNullOrEmpty(Me.device.Manufacturer), Localisation.UnknownValue, Me.device.Manufacturer), pt)
        pt.Y += Display.DefaultFontHeight + 9
        Me.DrawValue(e.Graphics, If(String.IsNullOrEmpty(Me.device.Model), Localisation.UnknownValue, Me.device.Model), pt)
        pt.Y += Display.DefaultFontHeight + 9
        ' A PowerLevel of -1 is shown as the N/A text instead of a percentage.
        Me.DrawValue(e.Graphics, If(Me.device.PowerLevel = -1, Localisation.NaValue, Me.device.PowerLevel.ToString() & "%"), pt)
        pt.Y += Display.DefaultFontHeight + 9
        Me.DrawValue(e.Graphics, Me.capacity, pt)
        pt.X += Display.GetFontScaledWidth(130)

        Me.freeSpaceBounds = New Rectangle(pt, New Size(Display.GetFontScaledWidth(150), Display.DefaultFontHeight))
        Me.DrawValue(e.Graphics, Me.freeSpace, pt)
        If Me.message IsNot Nothing Then
            Me.DrawPrompt(e.Graphics, Me.message, New Point(columnWidth, pt.Y + Display.DefaultFontHeight + 9))
        End If

        Using borderPen As New Pen(Settings.CurrentTheme.Colors.Controls.DevicePreferencesMenu.Default.BorderColor)
            e.Graphics.DrawLine(borderPen, 0, Me.settingsTabTop - 1, Me.Width, Me.settingsTabTop - 1)
        End Using
    End Sub

    Private Sub DrawPrompt(ByVal g As Graphics, ByVal text As String, ByVal pt As Point)
        TextRenderer.DrawText(g, text, Fonts.Default, pt, Settings.CurrentTheme.Colors.TrackInfoPanel.Body.Default.ForeColor,
                              Settings.CurrentTheme.Colors.TrackInfoPanel.Body.Default.BackColor, TextFormatFlags.NoPrefix)
    End Sub

    Private Sub DrawValue(ByVal g As Graphics, ByVal text As String, ByVal pt As Point)
        ' Values use the theme's Default(0.5) colour instead of ForeColor, so they render apart
        ' from the prompts.
        TextRenderer.DrawText(g, text, Fonts.Default, pt, Settings.CurrentTheme.Colors.TrackInfoPanel.Body.Default(0.5),
                              Settings.CurrentTheme.Colors.TrackInfoPanel.Body.Default.BackColor, TextFormatFlags.NoPrefix)
    End Sub

    Private Sub storage_FreeSpaceChanged(ByVal sender As Storage, ByVal callerParameters As Object)
        If Not Me.isClosing Then Me.SetStorageSpaceFree(Me.device.GetStorageFreeSpace(Nothing))
    End Sub

    ''' <summary>
    ''' Example: with 30 GB free of 120 GB, 30/120*100 = 25, so the text reads "30 GB   (25% of
    ''' capacity)". The percentage is added only when capacity is above zero, which avoids division
    ''' by zero, and when free space is no larger than capacity, which keeps it at 100% or less.
    ''' </summary>
    Private Sub SetStorageSpaceFree(ByVal storageSpaceFree As ULong)
        Me.freeSpace = StringHelper.FileSizeToString(storageSpaceFree)
        Dim storageCapacity As ULong = Me.device.GetTotalStorageCapacity
        If storageCapacity > 0 AndAlso storageCapacity >= storageSpaceFree Then _
            Me.freeSpace &= String.Format(Localisation.GetTranslation("dSum.msg.({ofca", "   ({0}% of capacity)"), ((storageSpaceFree / storageCapacity) * 100).ToString("0"))
        ' Repaints only the rectangle that the last OnPaint recorded for the free-space value.
        Me.Invalidate(Me.freeSpaceBounds)
    End Sub

    ''' <summary>
    ''' The button's caption holds the preview state. When it reads Cancel, a click stops the
    ''' preview; otherwise a click starts one. Synchronise is disabled while a preview runs, so the
    ''' two operations cannot overlap.
    ''' </summary>
    Private Sub previewButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.previewButton.Text = Localisation.CancelValue Then
            Me.syncSettingsTab.StopPreview()
            Me.previewButton.Text = Me.previewText
            Me.synchroniseButton.Enabled = True
        Else
            Me.previewButton.Text = Localisation.CancelValue
            Me.synchroniseButton.Enabled = False
            Me.syncSettingsTab.StartPreview()
        End If
    End Sub

    ''' <summary>
    ''' A preview that ends on its own resets both buttons in the same way that a Cancel click does.
    ''' </summary>
    Private Sub syncSettingsTab_PreviewCompleted(ByVal sender As Object, ByVal e As EventArgs)
        Me.synchroniseButton.Enabled = True
        Me.previewButton.Text = Me.previewText
    End Sub

    ''' <summary>
    ''' The Cancel caption is set by TransferFileManager_SynchronisationStarting, so a click aborts
    ''' the running sync instead of starting another.
    ''' </summary>
    Private Sub synchroniseButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.synchroniseButton.Text = Localisation.CancelValue Then
            Me.syncSettingsTab.Abort()
        Else
            MusicBeeApplication.Commands.Synchronise(Me.device, False)
        End If
    End Sub

    ''' <summary>
    ''' These handlers are attached to TransferFileManager's shared events, and their control
    ''' updates are routed through MusicBeeApplication.Invoke.
    ''' </summary>
    Private Sub TransferFileManager_SynchronisationStarting(ByVal device As Storage)
        MusicBeeApplication.Invoke(
            Sub()
                Me.previewButton.Text = Me.previewText
                Me.previewButton.Enabled = False
                Me.syncSettingsTab.ShowSyncStatus()
                Me.synchroniseButton.Text = Localisation.CancelValue
            End Sub
        )
    End Sub

    ''' <summary>
    ''' Re-enables Preview and restores the Synchronise caption, whether or not the sync finished
    ''' normally.
    ''' </summary>
    Private Sub TransferFileManager_SynchronisationCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        MusicBeeApplication.Invoke(
            Sub()
                Me.previewButton.Enabled = True
                Me.synchroniseButton.Text = Localisation.GetTranslation("dSum.btn.Synchronise", "Synchronise")
                ' A sync that did not complete (aborted, or the deletion prompt refused) clears its status, as Cancel does.
                If Not normalCompletion Then Me.syncSettingsTab.StopPreview()
            End Sub
        )
    End Sub
End Class
