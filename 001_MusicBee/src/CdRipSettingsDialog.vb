' A modal form that hosts the CD rip settings panel with Save and Close buttons. The constructor
' lays out and scales the controls, then positions the form at its last saved bounds or at the
' caller's point. Every move after the handle exists stores the bounds for the next opening. Save
' stores the panel's settings and closes with OK, and the panel can open the file converters
' configuration tab.
Partial Friend NotInheritable Class CdRipSettingsDialog
	Inherits MusicBee.Controls.Form
    Public Sub New(ByVal location As Point)
		MyBase.SuspendLayout
		Me.Text = MusicBee.Localisation.GetTranslation("CD.msg.CdRiSe", "Cd Rip Settings")
		Me.mainPanel.SuspendLayout
		Me.mainPanel.Size = New Size(&H1B5, &H20D)
		Me.ripSettingsPanel.Location = New Point(9, &H10)
		Me.ripSettingsPanel.ScaleToFont
		Me.actionButton.Bounds = New Rectangle(&H111, &H1EE, &H46, &H15)
		Me.actionButton.Text = Localisation.SaveValue
		Me.closeButton.DialogResult = DialogResult.Cancel
		Me.closeButton.Bounds = New Rectangle(&H161, &H1EE, &H46, &H15)
		Me.closeButton.Text = Localisation.CloseValue
		Me.mainPanel.Controls.AddRange(New Control() { Me.actionButton, Me.closeButton, Me.ripSettingsPanel })
		Me.mainPanel.ScaleToFont
		Me.ripSettingsPanel.AlignControls
		Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)
		Me.Controls.Add(Me.mainPanel)
		Me.mainPanel.ResumeLayout
		Me.AcceptButton = Me.actionButton
		Me.CancelButton = Me.closeButton
		Me.DialogResult = DialogResult.Cancel
		Dim savedBounds As Rectangle = MusicBee.Settings.DialogStateSettings.GetValue(Of Rectangle)("RipS.Bounds")
		MusicBee.Controls.Form.SetBoundedLocation(Me, If(savedBounds.IsEmpty, location, savedBounds.Location), True)
		MyBase.ResumeLayout
		AddHandler Me.ripSettingsPanel.EncoderSettingsRequested, New EventHandler(AddressOf Me.ripSettingsPanel_EncoderSettingsRequested)
		AddHandler Me.actionButton.Click, New EventHandler(AddressOf Me.actionButton_Click)
	End Sub

	Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
		If Me.IsHandleCreated Then
			MusicBee.Settings.DialogStateSettings.SetValue(Of Rectangle)("RipS.Bounds", Me.Bounds)
		End If
	End Sub

	Private Sub ripSettingsPanel_EncoderSettingsRequested(ByVal sender As Object, ByVal e As EventArgs)
		Using dialog As SystemConfigurationDialog = New SystemConfigurationDialog(New Point(Me.Left + &H14, Me.Top + &H1E), SystemConfigurationDialog.FileConvertersTab, -1)
			dialog.ShowDialog(Me)
		End Using
	End Sub

	Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
		Me.ripSettingsPanel.Save
		Me.DialogResult = DialogResult.OK
		Me.Close
	End Sub
End Class
