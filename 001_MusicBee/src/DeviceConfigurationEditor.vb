' Shows a dialog that edits a storage device's synchronisation settings on a cloned copy. Load
' must be called before the dialog is shown: it keeps the device, clones its settings and passes
' both to the settings panel. Save writes the panel's values into the clone, assigns the clone to
' the device and to any active device with the same Id, then closes with OK. Close and Cancel
' close with Cancel and never assign the clone.
Imports MusicBee.Media

Friend NotInheritable Class DeviceConfigurationEditor
    Inherits Controls.Form

    Private device As Storage
    ''' <summary>
    ''' Copy that the panel edits; it is assigned back to the device only when Save is clicked.
    ''' </summary>
    Private workingSettings As SynchronisationSettings

    Private ReadOnly mainPanel As New Controls.Panel, syncSettingsPanel As New DeviceSettingsPanel, actionButton As New Controls.Button, closeButton As New Controls.Button

    Public Sub New(ByVal location As Point)
        MyBase.SuspendLayout()
        Me.mainPanel.SuspendLayout()

        Me.actionButton.Text = Localisation.SaveValue
        Me.closeButton.DialogResult = DialogResult.Cancel
        Me.actionButton.Bounds = New Rectangle(486, 526, 70, 21)
        Me.closeButton.Bounds = New Rectangle(566, 526, 70, 21)
        Me.closeButton.Text = Localisation.CloseValue

        Me.mainPanel.ShowBorders = True
        Me.mainPanel.Size = New Size(658, 568)
        Me.mainPanel.Controls.AddRange(New Control() {Me.actionButton, Me.closeButton, Me.syncSettingsPanel})
        Me.mainPanel.ScaleToFont()
        Me.mainPanel.Location = MyBase.SetClientSize(Me.mainPanel.Size)
        MyBase.Controls.Add(Me.mainPanel)

        ' Fills the main panel's width less 2 and its height less one button height and 35,
        ' leaving the bottom strip for the two buttons.
        Me.syncSettingsPanel.Bounds = New Rectangle(0, 0, Me.mainPanel.Width - 2, Me.mainPanel.Height - MusicBee.Controls.Button.DefaultHeight - 35)

        Me.mainPanel.ResumeLayout()
        MusicBee.Controls.Form.SetBoundedLocation(Me, location, True)
        MyBase.ResumeLayout()

        MyBase.AcceptButton = Me.actionButton : MyBase.CancelButton = Me.closeButton
        ' Defaults to Cancel, so closing the window any other way reports that nothing was saved.
        Me.DialogResult = DialogResult.Cancel

        AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
        AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
    End Sub

    Public Sub Load(ByVal device As Storage)
        Me.Text = device.DeviceName : Me.device = device : Me.workingSettings = device.SyncSettings.Clone
        Me.syncSettingsPanel.Load(device, Me.workingSettings)
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel : Me.Close()
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        syncSettingsPanel.Save()
        Me.device.SyncSettings = Me.workingSettings
        ' StorageManager may hold an active device under the same Id; if it is found, it gets the
        ' new settings as well.
        Dim activeDevice As Storage = StorageManager.GetActiveDevice(Me.device.Id)
        If activeDevice IsNot Nothing Then
            activeDevice.SyncSettings = Me.workingSettings
        End If
        Me.DialogResult = DialogResult.OK : Me.Close()
    End Sub
End Class
