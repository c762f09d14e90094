' Hosts a FileConverterPanel in a resizable form and closes with whatever result the panel reports
' through its PanelClosing event. Window bounds are restored from the dialog-state setting
' "Cvt.Bounds" and saved back on every move or resize. If the panel is active, closing by the user
' or the owner asks for confirmation first.
Imports MusicBee.Controls
Imports MusicBee.Media

Friend NotInheritable Class FileConverterDialog
	Inherits MusicBee.Controls.Form
	Private ReadOnly mainPanel As FileConverterPanel
	Private ReadOnly mouseHandler As MouseMessageFilter
	Private ReadOnly isInitialised As Boolean
	Public Sub New()
		MyBase.New(True)
		mainPanel = New FileConverterPanel(Me)
		mouseHandler = New MouseMessageFilter(Me)
		isInitialised = False
		DisableControlsBox()
		Text = Localisation.GetTranslation("Cvt.frm.FF7BC363", "File Converter")
		mainPanel.Location = SetClientSize(mainPanel.Size)
		Me.Controls.Add(mainPanel)
		MinimumSize = Size
		' Set only after the client and minimum sizes are fixed, so layout events raised during
		' that setup neither reset the panel nor overwrite the saved bounds.
		isInitialised = True
		Dim savedBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Cvt.Bounds")
		If Not savedBounds.IsEmpty Then
			Me.Bounds = savedBounds
		Else
			Location = MusicBeeApplication.DefaultWindowLocation
		End If
		If Size = MinimumSize Then mainPanel.Bounds = DefaultPanelBounds
		SetBoundedLocation(Me, Location, True)
		AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
	End Sub
	Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
		If mainPanel.IsActive Then
			If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing Then
				' Any answer but Yes, including the default No, cancels the close; other close
				' reasons proceed without asking.
				If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, Localisation.GetTranslation("Cvt.msg.Fasbc-dywt", "Files are still being converted - do you want to abort the conversion process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then e.Cancel = True
			End If
		End If
	End Sub
	Public Sub Load(ByVal files As List(Of MediaFile))
		mainPanel.Load(files)
	End Sub
	Protected Overrides Sub OnShown(ByVal e As EventArgs)
		' Panel setup is finished only once the form is first shown.
		mainPanel.CompleteInitialisation()
	End Sub
	Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
		DialogResult = result
		Close()
	End Sub
	Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
		' Minimised bounds are skipped so the saved normal position survives.
		If IsHandleCreated AndAlso WindowState <> FormWindowState.Minimized Then Settings.DialogStateSettings.SetValue("Cvt.Bounds", Bounds)
	End Sub
	Protected Overrides Sub OnLayoutSizeChanged(ByVal invalidatedHorizontalArea As Rectangle, ByVal invalidatedVerticalArea As Rectangle)
		If isInitialised Then
			mainPanel.Bounds = DefaultPanelBounds
			If WindowState <> FormWindowState.Minimized Then Settings.DialogStateSettings.SetValue("Cvt.Bounds", Bounds)
			Invalidate()
		End If
	End Sub
End Class
