''' <summary>
''' Hosts an ArtworkDownloaderPanel in a form and passes data and results between the caller and the
''' panel. The constructor sizes the client area to the panel, adds the panel and positions the
''' window. Load hands the files and default category to the panel. After the dialog closes,
''' DownloadCategory and TotalImagesSaved read the panel's results. The panel's PanelClosing event
''' sets DialogResult and closes the form, and layout size changes reset the panel to
''' DefaultPanelBounds once the handle exists.
''' </summary>
Friend NotInheritable Class ArtworkDownloaderDialog
	Inherits Controls.Form
	
	Private ReadOnly mainPanel As New ArtworkDownloaderPanel(Me)
	Private ReadOnly mouseHandler As New MouseMessageFilter(Me)
	
	Public Sub New()
		
		Me.Text = Localisation.GetTranslation("ArtA.frm.F050E7F7", "Artwork Downloader")
		
		mainPanel.Location = SetClientSize(mainPanel.Size)
		Controls.Add(mainPanel)
		
		SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)
		
		AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
	End Sub
	
	
	
	Public ReadOnly Property DownloadCategory() As ArtworkDownloadCategory
		Get
			Return Me.mainPanel.DownloadCategory
		End Get
	End Property
	
	Public ReadOnly Property TotalImagesSaved() As Integer
		Get
			Return Me.mainPanel.TotalImagesSaved
		End Get
	End Property
	
	Public Sub Load(ByVal files As IList(Of Media.MediaFile), ByVal defaultCategory As ArtworkDownloadCategory)
		Me.mainPanel.Load(files, defaultCategory)
	End Sub
	
	Private Sub mainPanel_PanelClosing(ByVal result As DialogResult, ByVal state As Object)
		Me.DialogResult = result
		Me.Close()
	End Sub
	
	
	Protected Overrides Sub OnLayoutSizeChanged(ByVal invalidatedHorizontalArea As Rectangle, ByVal invalidatedVerticalArea As Rectangle)
		If IsHandleCreated Then
			Me.mainPanel.Bounds = DefaultPanelBounds
		End If
	End Sub
	
	
End Class
