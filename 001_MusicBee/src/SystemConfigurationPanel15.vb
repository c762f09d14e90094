' Shows the storage devices kept in Settings.StorageSettings.DeviceConfiguration as a sorted list
' and lets the user add a virtual device folder, open a device's configuration editor, remove a
' device, toggle whether a virtual folder is active, and switch MTP detection. Each action changes
' the storage settings first and then rebuilds the list through LoadAvailableDevices, so the list
' always reflects settings rather than the other way round. RefreshDevices asks StorageManager to
' rescan and hands the reload back to the UI thread through MusicBeeApplication.Invoke. It runs on
' a background thread when MTP detection is switched on, and directly after creating or toggling a
' virtual folder. UpdateConfiguration copies the MTP checkbox back into settings.
Imports MusicBee.Media
Imports System.Threading

Partial Friend NotInheritable Class SystemConfigurationPanel15
Inherits Controls.SettingsPanel
  Private ReadOnly parent As SystemConfigurationDialog
  ''' <summary>
  ''' Set once when MTP detection first starts a rescan; nothing in this class sets it back to
  ''' Nothing, so later checks in this panel start no new thread.
  ''' </summary>
  Private deviceRefreshThread As Thread

  Public Sub New(parent As SystemConfigurationDialog)
    Me.parent = parent
    InitializeComponent()
    Localisation.SetTranslatedValues("Sys", Controls)
    ScaleToFont()

    '=== devices
    Me.devicesHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
    Me.devicesHeader.Font = Fonts.Bold
    Me.devicesMtpDetect.Checked = Settings.StorageSettings.EnableMtpDevice
    Me.devicesAvailable.ItemHeight = Display.DefaultFontHeight + 4
    ' Sizes the list to a whole number of rows, one row less than would fit below its top, e.g.
    ' Height 400, Top 50, ItemHeight 20 gives (348 \ 20 - 1) * 20 = 320.
    Me.devicesAvailable.Height = ((Me.Height - Me.devicesAvailable.Top - 2) \ Me.devicesAvailable.ItemHeight - 1) * Me.devicesAvailable.ItemHeight
    LoadAvailableDevices()
    Me.devicesConfigureButton.Text = Localisation.GetTranslation("Sys.btn.376F95FE", "Configure")
    Me.devicesDeleteButton.Text = Localisation.GetTranslation("Main.menu.Delete", "Delete")

    Me.devicesCreateButton.Font = Fonts.Small
    Me.devicesConfigureButton.Font = Fonts.Small
    Me.devicesDeleteButton.Font = Fonts.Small
    Me.devicesActivateButton.Font = Fonts.Small

    AddHandler Me.devicesCreateButton.Click, AddressOf devicesCreateButton_Click
    AddHandler Me.devicesConfigureButton.Click, AddressOf devicesConfigureButton_Click
    AddHandler Me.devicesDeleteButton.Click, AddressOf devicesDeleteButton_Click
    AddHandler Me.devicesActivateButton.Click, AddressOf devicesActivateButton_Click
    AddHandler Me.devicesMtpDetect.Click, AddressOf devicesMtpDetect_Click
    AddHandler Me.devicesAvailable.SelectedIndexChanged, AddressOf devicesAvailable_SelectedIndexChanged
    AddHandler Me.devicesAvailable.MouseDoubleClick, AddressOf devicesAvailable_MouseDoubleClick
  End Sub
  Public Overrides Sub UpdateConfiguration()

    Settings.StorageSettings.EnableMtpDevice = Me.devicesMtpDetect.Checked
  End Sub
#Region "devices"
  Private Sub LoadAvailableDevices()
    ' Sorts a new list built from the configuration, so the order kept in settings is left as it
    ' is.
    Dim devices = New List(Of Storage)(Settings.StorageSettings.DeviceConfiguration)
    devices.Sort(New DeviceComparer())
    Me.devicesAvailable.BeginUpdate()
    Me.devicesAvailable.Clear()
    For Each device As Storage In devices
      ' Devices without a name are kept in settings but never shown.
      If device.DeviceName IsNot Nothing Then Me.devicesAvailable.AddItem(device)
    Next
    Me.devicesAvailable.EndUpdate()
    ' With no items there is nothing for Configure or Delete to act on, so both are disabled;
    ' otherwise the first device is selected so they have a target.
    If Me.devicesAvailable.ItemCount = 0 Then
      Me.devicesAvailable.Clear()
      Me.devicesConfigureButton.Enabled = False
      Me.devicesDeleteButton.Enabled = False
    Else
      Me.devicesAvailable.SelectedIndex = 0
      Me.devicesDeleteButton.Enabled = True
      Me.devicesConfigureButton.Enabled = True
    End If
  End Sub
  Private Sub devicesMtpDetect_Click(sender As Object, e As EventArgs)

    Me.IsDirty = True
    ' Only switching detection on triggers a rescan; switching it off just marks the panel dirty
    ' and is stored by UpdateConfiguration.
    If Me.devicesMtpDetect.Checked Then
      Settings.StorageSettings.EnableMtpDevice = True
      If Me.deviceRefreshThread Is Nothing Then
        Me.Cursor = Cursors.WaitCursor
        Me.deviceRefreshThread = New Thread(AddressOf RefreshDevices) With {.IsBackground = True} : Me.deviceRefreshThread.Start()
      End If
    End If
  End Sub
  ''' <summary>
  ''' Called on the background thread and also directly from button handlers, so the list reload
  ''' always goes through Invoke; the IsDisposed check skips the UI work if the panel closed while
  ''' the scan ran.
  ''' </summary>
  Private Sub RefreshDevices()
    Try
      StorageManager.Refresh(True)
      MusicBeeApplication.Invoke(New MethodInvoker(
        Sub()
          If Not Me.IsDisposed Then
            LoadAvailableDevices()
            Me.Cursor = Cursors.Default
          End If
        End Sub))
    Catch ex As Exception
      ErrorHandler.LogError(ex)
      MusicBeeApplication.Invoke(New MethodInvoker(
        Sub()
          If Not Me.IsDisposed Then
            Me.Cursor = Cursors.Default
          End If
        End Sub))
    End Try
  End Sub
  Private Sub devicesCreateButton_Click(sender As Object, e As EventArgs)

    Dim newFolder As FolderLocation
    Using browser = New FolderBrowserDialog()
      browser.Description = Localisation.GetTranslation(
                          "Sys.msg.StrfftvdYc",
                          "Select a root folder for the virtual device. The folder will show as a device that you can configure and synchronise media files.")
      browser.ShowNewFolderButton = True
      browser.SelectedPath = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.Personal)
      If browser.ShowDialog(Me) <> DialogResult.OK Then
        Exit Sub
      End If
      newFolder = New FolderLocation(Win32.NativeIO.FromSystemPath(browser.SelectedPath))
    End Using
    ' The folder is stored before the rescan so StorageManager can report it as a device.
    Settings.StorageSettings.VirtualDeviceFolders.Add(newFolder)

    RefreshDevices()
    LoadAvailableDevices()
    ' Finds the new device by its root path and opens its editor straight away; if the rescan did
    ' not produce it, no editor is shown.
    For d As Integer = 0 To Me.devicesAvailable.ItemCount - 1
      Dim device = DirectCast(Me.devicesAvailable(d), Storage)
      If device.RootFolderPath = newFolder Then
        Me.devicesAvailable.SelectedIndex = d
        ' The editor opens 20 pixels right of and 30 pixels below the top-left corner of the
        ' dialog that hosts this panel.
        Using deviceConfigurationEditor = New DeviceConfigurationEditor(New Point(Me.ParentForm.Left + 20, Me.ParentForm.Top + 30))
          deviceConfigurationEditor.Load(device)
          deviceConfigurationEditor.ShowDialog(Me)
        End Using
        Exit For
      End If
    Next
  End Sub
  Private Sub devicesConfigureButton_Click(sender As Object, e As EventArgs)

    Dim device = DirectCast(Me.devicesAvailable.SelectedItem, Storage)
    If device IsNot Nothing Then
      Using deviceConfigurationEditor = New DeviceConfigurationEditor(New Point(Me.ParentForm.Left + 20, Me.ParentForm.Top + 30))
        deviceConfigurationEditor.Load(device)
        deviceConfigurationEditor.ShowDialog(Me)
      End Using
    End If
  End Sub
  Private Sub devicesDeleteButton_Click(sender As Object, e As EventArgs)

    Dim device = DirectCast(Me.devicesAvailable.SelectedItem, Storage)
    ' An active physical device cannot be removed, but a virtual one can, and it is ejected after
    ' removal.
    If device.IsActive AndAlso Not device.IsVirtualDrive Then
      MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Sys.msg.Tdicaacd",
                                                                      "The device is currently active and cannot be removed from the known devices list"))
    Else
      If MusicBee.Controls.ConfirmationDialog.ShowPrompt(
                                       MessageBoxIcon.Question,
                                       Localisation.GetTranslation("Sys.msg.CRtdftad",
                                                                   "CONFIRMATION: Remove this device from the known devices list?"),
                                       MessageBoxButtons.YesNo,
                                       DialogResult.Yes) = DialogResult.Yes Then
        ' Walks backwards so RemoveAt does not shift entries still to be checked; every entry with
        ' the same Id is removed, not only the first.
        For i As Integer = Settings.StorageSettings.DeviceConfiguration.Count - 1 To 0 Step -1
          If Settings.StorageSettings.DeviceConfiguration.Item(i).Id = device.Id Then
            Settings.StorageSettings.DeviceConfiguration.RemoveAt(i)
          End If
        Next
        If device.IsVirtualDrive Then device.Eject()
        LoadAvailableDevices()
      End If
    End If
  End Sub
  Private Sub devicesActivateButton_Click(sender As Object, e As EventArgs)

    Dim i As Integer = Me.devicesAvailable.SelectedIndex
    Dim device = DirectCast(Me.devicesAvailable.SelectedItem, Storage)
    ' Toggles the folder's membership in VirtualDeviceFolders, which is also what decides the
    ' Activate or Deactivate caption when the item is selected.
    If Not Settings.StorageSettings.VirtualDeviceFolders.Contains(device.RootFolderPath) Then
      Settings.StorageSettings.VirtualDeviceFolders.Add(device.RootFolderPath)
    Else
      Settings.StorageSettings.VirtualDeviceFolders.Remove(device.RootFolderPath)
    End If
    RefreshDevices()
    ' The rebuilt list may be shorter, e.g. three items and i = 3, so the earlier index is
    ' restored only while it is still in range.
    If i < Me.devicesAvailable.ItemCount Then Me.devicesAvailable.SelectedIndex = i
  End Sub
  Private Sub devicesAvailable_SelectedIndexChanged(sender As Object, e As EventArgs)

    If Me.devicesAvailable.SelectedItem IsNot Nothing Then
      Dim device = DirectCast(Me.devicesAvailable.SelectedItem, Storage)
      ' Only virtual devices can be activated or deactivated, so the button is hidden for any
      ' other device.
      If Not device.IsVirtualDrive Then
        Me.devicesActivateButton.Visible = False
      Else
        Me.devicesActivateButton.Visible = True
        Me.devicesActivateButton.Text = If(Settings.StorageSettings.VirtualDeviceFolders.Contains(device.RootFolderPath),
                                           Localisation.GetTranslation("Sys.btn.Deactiv", "Deactivate"),
                                           Localisation.GetTranslation("AutoSD.btn.32CDB12D", "Activate"))
      End If
    End If
  End Sub
  Private Sub devicesAvailable_MouseDoubleClick(sender As Object, e As MouseEventArgs)

    ' Double-clicking reuses the Configure handler, which does nothing when no item is selected.
    devicesConfigureButton_Click(Me, e)
  End Sub
  Private NotInheritable Class DeviceComparer
  Inherits Comparer(Of Storage)
    ''' <summary>
    ''' Orders by name ignoring case and falls back to Id on a tie, e.g. "usb" and "USB" are ordered
    ''' by their Ids, so equal names still sort the same way each time.
    ''' </summary>
    Public Overloads Overrides Function Compare(device1 As Storage, device2 As Storage) As Integer
      Dim result As Integer
      Dim nameResult = String.Compare(device1.DeviceName, device2.DeviceName, StringComparison.OrdinalIgnoreCase)
      If nameResult <> 0 Then
        result = nameResult
      Else
        result = String.Compare(device1.Id, device2.Id, StringComparison.OrdinalIgnoreCase)
      End If
      Return result
    End Function
  End Class
#End Region
End Class
