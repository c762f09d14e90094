''' <summary>
''' Lets the user pick and order the filename filters used to find album artwork, saves them to the
''' tagging settings, and can rescan every cached file using the new order. The constructor builds
''' the list from the saved ScanFilter plus unchecked candidates. OnCheckChanged guards unchecking,
''' and OnValidate enforces the ordering rules, writes the settings and unlinks folder-thumb
''' pictures when Folder.jpg is dropped. The Rescan button validates first, then hides the list and
''' runs FindAndLinkArtwork on a background thread. That thread reports progress through
''' ArtworkScanCallback and closes the form on the UI thread when it finishes.
''' </summary>
Friend NotInheritable Class ArtworkPriorityDialog
	Inherits ListSortDialog
	
	''' <summary>
	''' Set inside the Folder.jpg removal handler in OnValidate whenever a file's cache entry was
	''' updated; it decides whether the thumb cache is cleared and files are notified.
	''' </summary>
	Private resetCache As Boolean
	''' <summary>
	''' Both flags are recomputed on each OnValidate: folderJpgRemoved when a saved Folder.jpg
	''' filter is now unchecked, and filtersAdded when a checked filter is not in the saved
	''' ScanFilter.
	''' </summary>
	Private folderJpgRemoved As Boolean
	Private filtersAdded As Boolean
	''' <summary>
	''' The scan thread writes this formatted total before FindAndLinkArtwork starts, so every
	''' progress callback can show it as the denominator.
	''' </summary>
	Private fileCount As String
	Private artworkScanner As Threading.Thread
	Private ReadOnly scanningMessage As New Controls.Label
	Private ReadOnly scanDirectories As New Controls.CheckBox
	Private ReadOnly executeButton As New Controls.Button
	Private ReadOnly scanCountMessage As String = Localisation.GetTranslation("Art.msg.scanning", "Scanning files...   {0} of {1}")
	
	
	Public Sub New(ByVal location As Point)
		MyBase.New(location)
		
		' The extra height holds the sub-folders checkbox row and the Rescan button: two font
		' heights plus 10 pixels, added to both the panel and the form.
		Dim heightAdjustment As Integer = Display.DefaultFontHeight * 2 + 10
		
		Me.actionButton.Left += 30
		Me.actionButton.Top += 25
		Me.closeButton.Left += 25
		Me.closeButton.Top += 25
		Me.mainPanel.Height += heightAdjustment
		Me.Height += heightAdjustment
		Me.actionButton.Text = Localisation.SaveValue
		
		Me.scanningMessage.AutoSize = False
		Me.scanningMessage.Bounds = New Rectangle(Me.selectionList.Left, Me.selectionList.Top + 40, Me.selectionList.Width, Display.DefaultFontHeight)
		Me.scanningMessage.TextAlign = ContentAlignment.MiddleCenter
		Me.scanningMessage.Visible = False
		Me.scanningMessage.Initialise()
		
		Me.scanDirectories.Text = Localisation.GetTranslation("Art.msg.scansf", "include sub-folders")
		Me.scanDirectories.Location = New Point(Me.selectionList.Left + 3, Me.selectionList.Bottom + 5)
		Me.scanDirectories.Checked = Settings.TaggingSettings.Artwork.ScanFolders
		Me.scanDirectories.Initialise()
		
		Me.executeButton.Text = Localisation.GetTranslation("Art.msg.Rescan", "Rescan Artwork")
		Me.executeButton.Font = Fonts.Default
		Me.executeButton.Bounds = New Rectangle(Me.selectionList.Left, Me.actionButton.Top + 1, TextRenderer.MeasureText(Me.executeButton.Text, Fonts.Default).Width + 20, Me.actionButton.Height - 2)
		Me.mainPanel.Controls.AddRange(New Control() {Me.scanDirectories, Me.scanningMessage, Me.executeButton})
		Me.executeButton.Initialise()
		
		Dim items As List(Of CheckedItem) = New List(Of CheckedItem)()
		Dim filterName As String = Localisation.GetTranslation("Art.msg.embinfile", "Embedded")
		Dim i As Integer
		' Saved filters come in checked and in stored order. Entry 0 is always kept, but Embedded
		' at any later position is skipped here and re-added at the end, so it can only appear
		' first or last. E.g. {Folder.jpg, Embedded, Cover.*} gives Folder.jpg, Cover.*, the
		' unchecked candidates, then Embedded.
		For i = 0 To Settings.TaggingSettings.Artwork.ScanFilter.Length - 1
			If i = 0 OrElse String.Compare(Settings.TaggingSettings.Artwork.ScanFilter(i), filterName, StringComparison.OrdinalIgnoreCase) <> 0 Then
				items.Add(New CheckedItem(True, Settings.TaggingSettings.Artwork.ScanFilter(i)))
			End If
		Next
		
		' Candidates missing from ScanFilter are offered unchecked in a fixed order, with the *.*
		' wildcard placed after the named patterns.
		filterName = Settings.TaggingSettings.Artwork.NamingRules.ToString(True)
		If Not StringHelper.IsInList(Settings.TaggingSettings.Artwork.ScanFilter, filterName, Integer.MaxValue) Then
			items.Add(New CheckedItem(False, filterName))
		End If
		If Not StringHelper.IsInList(Settings.TaggingSettings.Artwork.ScanFilter, "Cover.*", Integer.MaxValue) Then
			items.Add(New CheckedItem(False, "Cover.*"))
		End If
		If Not StringHelper.IsInList(Settings.TaggingSettings.Artwork.ScanFilter, "Artwork.*", Integer.MaxValue) Then
			items.Add(New CheckedItem(False, "Artwork.*"))
		End If
		If Not StringHelper.IsInList(Settings.TaggingSettings.Artwork.ScanFilter, "Front.*", Integer.MaxValue) Then
			items.Add(New CheckedItem(False, "Front.*"))
		End If
		filterName = String.Concat("<", Media.Fields.GetDisplayTitle(Media.TagCode.FileName), ">.*")
		If Not StringHelper.IsInList(Settings.TaggingSettings.Artwork.ScanFilter, filterName, Integer.MaxValue) Then
			items.Add(New CheckedItem(False, filterName))
		End If
		' Folder.jpg is offered based on the ScanFolderJpg flag, not on a lookup in ScanFilter.
		If Not Media.AlbumArtworkManager.ScanFolderJpg Then
			items.Add(New CheckedItem(False, "Folder.jpg"))
		End If
		
		If Not StringHelper.IsInList(Settings.TaggingSettings.Artwork.ScanFilter, "*.*", Integer.MaxValue) Then
			items.Add(New CheckedItem(False, "*.*"))
		End If
		
		filterName = Localisation.GetTranslation("Art.msg.embinfile", "Embedded")
		If String.Compare(Settings.TaggingSettings.Artwork.ScanFilter(0), filterName, StringComparison.OrdinalIgnoreCase) <> 0 Then
			items.Add(New CheckedItem(True, filterName))
		End If
		
		Me.Load(Localisation.GetTranslation("Art.msg.ARF", "Album Artwork Retrieval Filter"), Localisation.GetTranslation("Art.msg.srfaop", "set retrieval filters and order the priority for the primary displayed album cover"), items.ToArray())
		
		AddHandler Me.executeButton.Click, AddressOf executeButton_Click
	End Sub
	
	
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If Me.artworkScanner IsNot Nothing AndAlso Me.artworkScanner.IsAlive Then
			Me.artworkScanner.Abort()
		End If
		
		MyBase.Dispose(disposing)
	End Sub
	
	
	Private Sub executeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
		' OnValidate saves the filters first. Passing True makes it skip its own cache clear and
		' notification after a Folder.jpg removal, because the scan below does both when it ends.
		If Me.OnValidate(True) Then
			' Everything except the progress label is hidden, and Update repaints before the
			' thread starts.
			Me.prompt.Visible = False
			Me.selectionList.Visible = False
			Me.navigatorToolBar.Visible = False
			Me.scanDirectories.Visible = False
			Me.actionButton.Visible = False
			Me.scanningMessage.Visible = True
			Me.scanningMessage.BringToFront()
			Me.executeButton.Visible = False
			Me.Cursor = Cursors.WaitCursor
			Me.Update()
			
			' This runs off the UI thread, so the closing steps that touch the form are marshalled
			' back through MusicBeeApplication.Invoke.
			Dim starter As Threading.ThreadStart = Sub()
				Dim files() As Media.MediaFile = Media.FileManager.GetCachedFiles()
				
				Me.fileCount = files.Length.ToString("#,##0")
				Media.AlbumArtworkManager.FindAndLinkArtwork(files, True, AddressOf ArtworkScanCallback)
				Media.AlbumArtworkManager.ThumbCache.ClearCache(False, False)
				MusicBeeApplication.Invoke(New MethodInvoker(Sub()
						MusicBeeApplication.OnNotifyFilesUpdated(Nothing, Media.TagCode.Artwork, False)
						Me.DialogResult = DialogResult.OK
						Me.Close()
					End Sub))
			End Sub
			Me.artworkScanner = New Threading.Thread(starter)
			' As a background thread it does not keep the process alive if the application exits
			' mid-scan.
			Me.artworkScanner.IsBackground = True
			Me.artworkScanner.Start()
		End If
	End Sub
	
	Private Sub ArtworkScanCallback(ByVal index As Integer)
		' Only every 20th file updates the label, which limits cross-thread calls. The index is
		' zero-based, so index 0 shows "1 of N" and index 20 shows "21 of N".
		If index Mod 20 = 0 Then
			MusicBeeApplication.Invoke(New MethodInvoker(Sub() Me.scanningMessage.Text = String.Format(Me.scanCountMessage, (index + 1).ToString("#,##0"), Me.fileCount)))
		End If
	End Sub
	
	
	Protected Overrides Sub OnCheckChanged(ByVal e As ItemCheckEventArgs)
		' Only unchecking is checked; checking any filter passes through untouched.
		If e.CurrentValue = CheckState.Checked AndAlso e.NewValue = CheckState.Unchecked Then
			If String.Compare(Me.selectionList(e.Index).ToString(), "Folder.jpg", StringComparison.OrdinalIgnoreCase) = 0 Then
				' Shows the warning once if any cached file has a picture linked from a folder
				' thumb, and Return leaves the handler at that first match.
				Dim handler As Media.ProcessCachedFileHandler = Sub(files)
					For Each file As Media.MediaFile In files
						For i As Integer = file.Artwork.Count - 1 To 0 Step -1
							If (file.Artwork(i).Locations And Media.PictureLocations.FolderThumb) = Media.PictureLocations.FolderThumb Then
								MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Sys.msg.foljpgwarn", "WARNING: Existing folder.jpg pictures will be disassociated from your music files"))
								Return
							End If
						Next
					Next
				End Sub
				Media.FileManager.ProcessCachedFiles(handler)
			ElseIf String.Compare(Me.selectionList(e.Index).ToString(), Localisation.GetTranslation("Art.msg.embinfile", "Embedded"), StringComparison.OrdinalIgnoreCase) = 0 Then
				' Setting NewValue back to CurrentValue keeps Embedded checked.
				e.NewValue = e.CurrentValue
				MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Art.msg.Eacobs", "Embedded artwork cannot be disabled"))
			End If
		End If
	End Sub
	
	
	Protected Overrides Function OnValidate(ByVal custom As Boolean) As Boolean
		' ScanFolders is saved before the ordering checks, so it persists even when validation
		' fails below.
		MyBase.OnValidate(custom)
		Settings.TaggingSettings.Artwork.ScanFolders = Me.scanDirectories.Checked
		Me.filtersAdded = False
		Me.folderJpgRemoved = False
		
		Dim items As List(Of String) = New List(Of String)()
		Dim i As Integer
		' Only checked items enter the new filter list, and they keep their on-screen order as the
		' priority.
		For i = 0 To Me.items.Length - 1
			Dim value As String = Me.items(i).Value.ToString()
			If Me.items(i).Checked Then
				items.Add(value)
				If Not StringHelper.IsInList(Settings.TaggingSettings.Artwork.ScanFilter, value, Integer.MaxValue) Then
					Me.filtersAdded = True
				End If
			ElseIf StringHelper.IsInList(Settings.TaggingSettings.Artwork.ScanFilter, value, Integer.MaxValue) AndAlso String.Compare(value, "Folder.jpg", StringComparison.OrdinalIgnoreCase) = 0 Then
				Me.folderJpgRemoved = True
			End If
		Next
		
		Dim embeddedInFile As String = Localisation.GetTranslation("Art.msg.embinfile", "Embedded")
		Dim embeddedInFileIndex As Integer = items.IndexOf(embeddedInFile)
		' Embedded must be checked and must sit first or last among the checked filters. An index
		' of -1 means it was unchecked.
		If embeddedInFileIndex = (-1) OrElse (embeddedInFileIndex > 0 AndAlso embeddedInFileIndex < items.Count - 1) Then
			MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Art.msg.Eacobsaf", "Embedded artwork can only be set as the highest or lowest priority"))
			Return False
		Else
			Dim index As Integer = items.IndexOf("*.*")
			' The wildcard must be last, or second to last when Embedded is last. E.g. [Cover.*,
			' *.*, Embedded]: Embedded is at 2, *.* is at 1, and the limit is 3 - 2 = 1, so 1 < 1
			' is false and the order is accepted.
			If index >= 0 AndAlso index < items.Count - (If(embeddedInFileIndex = 0, 1, 2)) Then
				MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Art.msg.Eacobswc", "A wildcard (*.*) filter needs to be set to the lowest priority"))
				Return False
			End If
			
			Settings.TaggingSettings.Artwork.ScanFilter = items.ToArray()
			Me.resetCache = False
			If Me.folderJpgRemoved Then
				Dim handler As Media.ProcessCachedFileHandler = Sub(files)
					For Each file As Media.MediaFile In files
						Dim requiresCacheUpdate As Boolean = False
						
						' Iterating backwards means RemoveAt never shifts pictures not yet
						' visited. A picture found only as a folder thumb is removed, while one
						' also found elsewhere keeps its entry with just the FolderThumb flag
						' cleared.
						For a As Integer = file.Artwork.Count - 1 To 0 Step -1
							Dim picture As Media.PictureInformation = file.Artwork(a)
							If (picture.Locations And Media.PictureLocations.FolderThumb) = Media.PictureLocations.FolderThumb Then
								requiresCacheUpdate = True
								If picture.Locations = Media.PictureLocations.FolderThumb Then
									file.Artwork.RemoveAt(a)
								Else
									picture.Locations = (picture.Locations And Not Media.PictureLocations.FolderThumb)
								End If
							End If
						Next
						
						If requiresCacheUpdate Then
							Media.FileManager.UpdateCache(file)
							Me.resetCache = True
						End If
					Next
				End Sub
				Media.FileManager.ProcessCachedFiles(handler)
				' When custom is set by Rescan, this clear and notify are left to the scan thread.
				If Me.resetCache AndAlso Not custom Then
					Media.AlbumArtworkManager.ThumbCache.ClearCache(False, False)
					MusicBeeApplication.OnNotifyFilesUpdated(Nothing, Media.TagCode.Artwork, False)
				End If
			ElseIf Me.filtersAdded Then
				' Added filters clear the thumb cache with a first argument of True, unlike the
				' other clears, and notify files whether or not custom is set.
				Media.AlbumArtworkManager.ThumbCache.ClearCache(True, False)
				MusicBeeApplication.OnNotifyFilesUpdated(Nothing, Media.TagCode.Artwork, False)
			End If
			Return True
		End If
	End Function
	
End Class
