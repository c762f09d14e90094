''' <summary>
''' Hosts a PlaylistEditorPanel in a window sized to the panel, places the window at its stored
''' "ePlay.Bounds" location or else at the given point, and stores its bounds whenever it moves.
''' Load works out which display fields to give the panel from the caller's current view. The
''' panel's closing result becomes the form's DialogResult.
''' </summary>
Friend NotInheritable Class PlaylistEditor
	Inherits MusicBee.Controls.Form

       Private ReadOnly mainPanel As PlaylistEditorPanel = New PlaylistEditorPanel()

	Public Sub New(ByVal location As Drawing.Point)
		MyBase.New()

           ' The client area takes the panel's own size, and the returned point places the panel.
           Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)
           Me.Controls.Add(Me.mainPanel)

		Dim savedBounds As Drawing.Rectangle = Settings.DialogStateSettings.GetValue(Of Drawing.Rectangle)("ePlay.Bounds")
		If Not savedBounds.IsEmpty Then
			MusicBee.Controls.Form.SetBoundedLocation(Me, savedBounds.Location, True)
		Else
			MusicBee.Controls.Form.SetBoundedLocation(Me, location, True)
		End If

		AddHandler Me.mainPanel.PanelClosing, AddressOf Me.mainPanel_PanelClosing

	End Sub

	Public Shadows Sub Load(ByVal playlist As Media.PlaylistInfo, ByVal currentView As ContentView, ByVal currentContentType As ContentType)
		MyBase.Text = String.Format(Localisation.GetTranslation("ePlay.msg.Play-0", "Playlist - {0}"), playlist.Name)

		' AlbumAndTracks uses its own field set and every other layout uses the track detail
		' layout's fields (slot 0). A custom view's fields replace these only for those two layouts.
		Dim currentFields As Media.Field() = Settings.LayoutConfiguration.ContentView(currentContentType, If(currentView.Layout = ContentLayout.AlbumAndTracks, ContentLayout.AlbumAndTracks, ContentLayout.TrackDetail)).Fields
		If currentView.CustomViewName IsNot Nothing Then
			Dim configuration As ContentViewConfiguration = Settings.LayoutConfiguration.CustomViews.GetConfiguration(currentView.CustomViewName)
			' A custom view whose layout is Artwork or TrackDetail keeps the fields chosen above,
			' even when its configuration exists.
			If configuration IsNot Nothing AndAlso (currentView.Layout = ContentLayout.None OrElse currentView.Layout = ContentLayout.AlbumAndTracks) Then currentFields = configuration.Fields
		End If

		Me.mainPanel.Load(playlist, currentView.Layout, currentFields)
	End Sub

	Protected Overrides Sub OnLocationChanged(e As EventArgs)
		Settings.DialogStateSettings.SetValue("ePlay.Bounds", MyBase.Bounds)
	End Sub

	Protected Overrides Sub OnShown(e As EventArgs)
           Me.mainPanel.CompleteInitialisation(Me)
	End Sub

	Private Sub mainPanel_PanelClosing(ByVal result As System.Windows.Forms.DialogResult, state As Object)
		' Assigning a DialogResult closes the form when it was shown modally.
		MyBase.DialogResult = result
	End Sub

   End Class
