' A form that hosts a SmartPlaylistEditorPanel, which does the actual editing. The form sizes
' itself to the panel and passes the panel's RefreshPlaylist event on as its own. It turns the
' panel's PanelClosing result into its own DialogResult. It saves its position under one of two
' settings keys, depending on whether a query or a playlist was loaded.
Imports MusicBee.Media
Imports MusicBee.Settings

Friend NotInheritable Class SmartPlaylistEditor
	Inherits Controls.Form

	Public Sub New(ByVal location As Point)

		AutoValidate = AutoValidate.EnableAllowFocusChange

		mainPanel.Location = SetClientSize(mainPanel.Size)
		Controls.Add(mainPanel)

		SetBoundedLocation(Me, location, True)

		AddHandler mainPanel.RefreshPlaylist, AddressOf mainPanel_RefreshPlaylist
		AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing

	End Sub

	Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)

		' Only user-initiated closes ask the panel. Cancel keeps the form open, No closes it with
		' a Cancel result, and any other answer leaves DialogResult as it is.
		If e.CloseReason = CloseReason.UserClosing Then

			Select Case mainPanel.ConfirmClose()
				Case DialogResult.Cancel : e.Cancel = True : Return
				Case DialogResult.No
				Case Else : Return
			End Select

			DialogResult = DialogResult.Cancel

		End If

	End Sub

	Public ReadOnly Property SaveRequired As Boolean
		Get
			Return mainPanel.SaveRequired
		End Get
	End Property

	Public Sub Load(ByVal playlist As SmartPlaylist)

		Load(playlist, Nothing, Localisation.SaveValue)

	End Sub
	Public Sub Load(ByVal playlist As SmartPlaylist, ByVal header As String, ByVal actionPrompt As String)

		If header Is Nothing Then
			Text = String.Format(Localisation.GetTranslation("AP.msg.Au-0", "Auto-Playlist - {0}"), playlist.Name)
		Else
			Text = header
		End If

		Dim savedBounds As Rectangle = DialogStateSettings.GetValue(Of Rectangle)("AP.Bounds")
		' An empty rectangle means no position was saved, so the location given to the constructor
		' stands.
		If Not savedBounds.IsEmpty Then
			SetBoundedLocation(Me, savedBounds.Location, True)
		End If

		mainPanel.Load(playlist, header, actionPrompt)

	End Sub
	Public Sub Load(ByVal query As Query, ByVal header As String, ByVal actionPrompt As String, ByVal allowNesting As Boolean, Optional ByVal filter As SmartPlaylist = Nothing)

		' This flag makes OnLocationChanged save under "CustSearch.Bounds" instead of "AP.Bounds".
		customSearch = True
		Text = header

		mainPanel.Load(query, header, actionPrompt, allowNesting, filter)

		Dim savedBounds As Rectangle = DialogStateSettings.GetValue(Of Rectangle)("CustSearch.Bounds")
		If Not savedBounds.IsEmpty Then
			SetBoundedLocation(Me, savedBounds.Location, True)
		End If

	End Sub

	Public Sub ShowResetButton()
		mainPanel.ShowResetButton()
	End Sub
	Public Sub ShowViewButton(ByVal filter As SmartPlaylist)
		mainPanel.ShowViewButton(filter)
	End Sub

	Protected Overrides Sub OnShown(ByVal e As EventArgs)
		mainPanel.CompleteInitialisation()
	End Sub

	Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)

		' Moves made before the window handle exists are not saved.
		If IsHandleCreated Then
			DialogStateSettings.SetValue(If(customSearch, "CustSearch.Bounds", "AP.Bounds"), Bounds)
		End If

	End Sub

	''' <summary>
	''' Occurs when the playlist is modified
	''' </summary>
	Public Event RefreshPlaylist As EventHandler

	Private Sub mainPanel_RefreshPlaylist(ByVal sender As Object, ByVal e As EventArgs)
		RaiseEvent RefreshPlaylist(Me, e)
	End Sub

	Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
		' Setting DialogResult closes a modally shown form.
		DialogResult = result
	End Sub

	''' <summary>
	''' Field initialisers run before the constructor body, so the panel already exists when New
	''' uses it.
	''' </summary>
	Private ReadOnly mainPanel As New SmartPlaylistEditorPanel(Me)

	Private customSearch As Boolean = False

End Class
