' Shows the known sync devices and lets the user add, edit, remove and activate or deactivate
' virtual device folders. QuickRefresh rebuilds deviceList from a sorted copy of
' DeviceConfiguration.Devices and sets the edit and remove buttons. The add and activate handlers
' first change DeviceConfiguration.VirtualDeviceFolders. They then run DeviceRegistry.RefreshItems
' on a background task and marshal QuickRefresh back through Program.InvokeOnUi, so the list is
' rebuilt only after the registry refresh returns. Execute writes the Wi-Fi checkbox into the
' configuration.
Partial Friend NotInheritable Class DevicePanel

    Public Overrides Sub Execute()
        ' Only a changed value is written and followed by WifiSyncServer.Start, so applying the
        ' panel again with the same value starts nothing.
        If wifiTransferCheckBox.Checked <> DeviceConfiguration.WifiTransferEnabled Then
            DeviceConfiguration.WifiTransferEnabled = wifiTransferCheckBox.Checked
            WifiSyncServer.Start()
        End If
    End Sub

    Private Sub QuickRefresh()
        ' The sort works on a copy, leaving the order of DeviceConfiguration.Devices unchanged.
        Dim devices As List(Of SyncDevice) = New List(Of SyncDevice)(DeviceConfiguration.Devices)
        devices.Sort(New DeviceComparer())

        deviceList.quo()
        deviceList.__nfaa4735e26e9f2f6504cc52d()
        For Each device As SyncDevice In devices
            ' Devices whose _rootPath is Nothing are sorted with the rest but never added to the
            ' list.
            If device._rootPath IsNot Nothing Then
                deviceList.AddItem(device)
            End If
        Next

        deviceList.qup()
        ' When qth returns 0, edit and remove are disabled and aohb is left alone; otherwise aohb
        ' is set to 0 and both buttons are enabled.
        If deviceList.qth() = 0 Then
            deviceList.__nfaa4735e26e9f2f6504cc52d()
            removeButton.EnabledFlag = False
            editButton.EnabledFlag = False
            Return
        End If
        deviceList.aohb = 0
        editButton.EnabledFlag = True
        removeButton.EnabledFlag = True
    End Sub

#Region "Add Device"
    Private Sub addButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim deviceFolder As FolderPath

        Using folderBrowserDialog As New FolderBrowserDialog()
            folderBrowserDialog.Description = Localiser.GetText("Sys.msg.StrfftvdYc", "Select a root folder for the virtual device. The folder will show as a device that you can configure and synchronise media files.")
            folderBrowserDialog.ShowNewFolderButton = True
            folderBrowserDialog.SelectedPath = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.Personal)
            ' Any result other than OK returns before the folder list is touched.
            If folderBrowserDialog.ShowDialog(DirectCast(Me, IWin32Window)) <> DialogResult.OK Then
                Return
            End If

            deviceFolder = New FolderPath(folderBrowserDialog.SelectedPath)
        End Using

        DeviceConfiguration.VirtualDeviceFolders.Add(deviceFolder)
        ' RefreshItems runs off the UI thread, and all deviceList work is marshalled back through
        ' InvokeOnUi because it touches controls.
        Task.Factory.StartNew(Sub()
                                  DeviceRegistry.RefreshItems(True)
                                  Program.InvokeOnUi(Sub()
                                                         QuickRefresh()
                                                         For index As Integer = 0 To deviceList.qth() - 1
                                                             Dim device As SyncDevice = DirectCast(deviceList.GetItem(index), SyncDevice)
                                                             ' Is compares references, so only a device holding
                                                             ' this same FolderPath instance matches; that device
                                                             ' is selected and opened for editing, and if none
                                                             ' matches no dialog opens.
                                                             If device._targetFolder Is deviceFolder Then
                                                                 deviceList.aohb = index
                                                                 Dim baseLocation As Point = ParentForm.Location
                                                                 ' The dialog sits 20 pixels right of and 30 pixels
                                                                 ' below the parent form, the same offset
                                                                 ' editButton_Click uses.
                                                                 Dim dialog As EditDialog = New EditDialog(New Point(baseLocation.X + 20, baseLocation.Y + 30))

                                                                 Try
                                                                     dialog.ShowItem(device)
                                                                     dialog.ShowModal(Me)
                                                                 Finally
                                                                     DirectCast(dialog, IDisposable).Dispose()
                                                                 End Try

                                                                 Exit For
                                                             End If
                                                         Next
                                                     End Sub)
                              End Sub)
    End Sub

#End Region

    Private Sub editButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim device As SyncDevice = DirectCast(deviceList.GetSelectedItem(), SyncDevice)
        ' With no selected row the click does nothing.
        If device IsNot Nothing Then
            Dim dialog As EditDialog = New EditDialog(New Point(Me.ParentForm.Left + 20, Me.ParentForm.Top + 30))
            Try
                dialog.ShowItem(device)
                dialog.ShowModal(Me)
            Finally
                dialog.Dispose()
            End Try
        End If
    End Sub

    Private Sub removeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim device As SyncDevice = DirectCast(deviceList.GetSelectedItem(), SyncDevice)
        ' The error is shown when IsRegistered is true and _isSyncing is false; every other case
        ' goes on to the confirmation.
        If device.IsRegistered() AndAlso Not device._isSyncing Then
            MessageDialog.ShowError(Localiser.GetText("Sys.msg.Tdicaacd", "The device is currently active and cannot be removed from the known devices list"))
        ElseIf MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("Sys.msg.CRtdftad", "CONFIRMATION: Remove this device from the known devices list?"), MessageBoxButtons.YesNo, DialogResult.Yes) = DialogResult.Yes Then
            ' Walking backwards keeps RemoveAt from shifting entries not yet visited, and every
            ' entry with the same _deviceId is removed, duplicates included.
            Dim index As Integer = DeviceConfiguration.Devices.Count - 1
            While index >= 0
                If DeviceConfiguration.Devices.Item(index)._deviceId = device._deviceId Then
                    DeviceConfiguration.Devices.RemoveAt(index)
                End If
                index -= 1
            End While

            ' ShouldSkipSync is called after the entry has been removed, and only when _isSyncing
            ' is set.
            If device._isSyncing Then
                device.ShouldSkipSync()
            End If
            Me.QuickRefresh()

        End If
    End Sub

    Private NotInheritable Class DeviceComparer
        Inherits Comparer(Of SyncDevice)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Orders by _rootPath ignoring case and breaks ties by _deviceId; for example "D:\Music"
        ''' and "d:\music" compare equal, so their ids decide, and a Nothing path sorts before any
        ''' text.
        ''' </summary>
        Public Overrides Function Compare(ByVal devA As SyncDevice, ByVal devB As SyncDevice) As Integer
            Dim nameCompare As Integer = String.Compare(devA._rootPath, devB._rootPath, StringComparison.OrdinalIgnoreCase)
            Return If(nameCompare <> 0, nameCompare, String.Compare(devA._deviceId, devB._deviceId, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Private Sub activateButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The index is captured before the background refresh and restored only if it is still
        ' below qth, since the rebuilt list may be shorter.
        Dim savedIndex As Integer = deviceList.aohb

        Dim device As SyncDevice = DirectCast(deviceList.GetSelectedItem(), SyncDevice)
        ' Toggles membership: an absent folder is added and a present one is removed.
        If Not DeviceConfiguration.VirtualDeviceFolders.Contains(device._targetFolder) Then
            DeviceConfiguration.VirtualDeviceFolders.Add(device._targetFolder)
        Else
            DeviceConfiguration.VirtualDeviceFolders.Remove(device._targetFolder)
        End If

        Task.Factory.StartNew(Sub()
                                  DeviceRegistry.RefreshItems(True)
                                  Program.InvokeOnUi(Sub()
                                                         QuickRefresh()
                                                         If savedIndex < deviceList.qth() Then
                                                             deviceList.aohb = savedIndex
                                                         End If
                                                     End Sub)
                              End Sub)
    End Sub

    Private Sub deviceList_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If deviceList.GetSelectedItem() IsNot Nothing Then
            Dim device As SyncDevice = DirectCast(deviceList.GetSelectedItem(), SyncDevice)
            ' Activate is enabled only when _isSyncing is true; its text then shows Deactivate if
            ' the folder is already in VirtualDeviceFolders, otherwise Activate.
            If Not device._isSyncing Then
                activateButton.SetEnabled(False)
                Return
            End If
            activateButton.SetEnabled(True)
            activateButton.Text = If(DeviceConfiguration.VirtualDeviceFolders.Contains(device._targetFolder), Localiser.GetText("Sys.btn.Deactiv", "Deactivate"), Localiser.GetText("AutoSD.btn.32CDB12D", "Activate"))
        End If
    End Sub

    Private Sub deviceList_RowDoubleClicked(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' A double-click follows the same path as the Edit button.
        editButton_Click(Me, e)
    End Sub

End Class
