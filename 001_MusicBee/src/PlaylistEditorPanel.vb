' Edits a playlist's display options: whether it keeps its own field set, which view it opens with
' (five built-in choices followed by the saved custom views), its description, and whether a
' static copy is exported. Load fills the controls from a PlaylistInfo and keeps the host's layout
' and fields. Save writes the options back and saves the playlist. Load must run before Save,
' because Save reads the stored playlist. The save button raises PanelClosing with OK only after a
' successful Save, and the close button raises it with Cancel.
Partial Friend NotInheritable Class PlaylistEditorPanel
	Inherits MusicBee.Controls.DesignerPanel
	
       Public Sub New()
           MyBase.New()
           MyBase.SuspendLayout()
           Me.InitializeComponent()

           Localisation.SetTranslatedValues("ePlay", Me.Controls)
           MyBase.ScaleToFont()
           Me.viewLabel.Text = Localisation.GetTranslation("AP.ctl.50DBE52E", "display using view:")
           ' This right-aligns the view label 3 pixels to the left of the view list.
           Me.viewLabel.Left = Me.view.Left - Me.viewLabel.Width - 3

           Dim labelShift As Integer = (Me.descriptionLabel.Left - Me.viewLabel.Left)
           ' The description label is moved left to line up with the view label, but it keeps at
           ' least 10 pixels clear of displayedFieldsCustom. For example, with description label
           ' left 300, view label left 200 and displayedFieldsCustom right 250, the shift of 100
           ' would land at 200, which is less than 260. The shift is therefore cut to 40, so the
           ' label ends up at 260.
           If Me.descriptionLabel.Left - labelShift < (Me.displayedFieldsCustom.Right + 10) Then labelShift = (Me.descriptionLabel.Left - Me.displayedFieldsCustom.Right - 10)

           Me.descriptionLabel.Left -= labelShift
           Me.descriptionLabel.Text = Localisation.GetTranslation("RSE.ctl.9DE36B46", "description:")
           Me.description.Left -= labelShift
           ' The box moves left and grows by the same amount, so its right edge stays where it
           ' was.
           Me.description.Width += labelShift

           Me.saveStaticCopy.Text = Localisation.GetTranslation("AP.ctl.C3E49CF9", "automatically export a static copy")
           Me.actionButton.Text = Localisation.SaveValue
           Me.closeButton.Text = Localisation.CloseValue

           MyBase.ResumeLayout()

           AddHandler actionButton.Click, AddressOf Me.actionButton_Click
           AddHandler closeButton.Click, AddressOf Me.closeButton_Click
       End Sub

	Public Sub CompleteInitialisation(ByVal parent As MusicBee.Controls.Form)
		' Set on the host form so that Enter saves and Esc closes.
		parent.AcceptButton = Me.actionButton
		parent.CancelButton = Me.closeButton
	End Sub

       Private isLoadCompleted As Boolean = False 'is loading completed to the point where we can now check for unsaved changes
       Private playlist As Media.PlaylistInfo
       Private currentLayout As ContentLayout
       Private currentFields As Media.Field()
	Public Shadows Sub Load(ByVal playlist As Media.PlaylistInfo, ByVal currentLayout As ContentLayout, ByVal currentFields As Media.Field())

		Me.playlist = playlist
		Me.currentLayout = currentLayout
		Me.currentFields = currentFields

		Me.displayedFieldsDefault.Checked = Not playlist.AllowCustomFields
		Me.displayedFieldsCustom.Checked = playlist.AllowCustomFields

		' The order of these five items fixes indices 0 to 4, which Load and Save both rely on.
		Me.view.AddItems({Localisation.GetTranslation("AP.msg.Default", "Default"), Localisation.GetTranslation("Main.msg.Albums2", "Albums"), Localisation.GetTranslation("Main.menu.AlanTr", "Album and Tracks"), Localisation.GetTranslation("UC.msg.Artists", "Artists"), Localisation.GetTranslation("Main.menu.TrDe", "Track Details")})
		Me.view.AddItems(Settings.LayoutConfiguration.CustomViews.GetSavedViewNames())

		If playlist.View.CustomViewName IsNot Nothing Then
			' Custom views start at index 5. The first name that matches, ignoring case, is
			' selected.
			For i As Integer = 5 To Me.view.ItemCount - 1
				If String.Compare(Me.view(i).ToString(), playlist.View.CustomViewName, StringComparison.OrdinalIgnoreCase) = 0 Then
					Me.view.SelectedIndex = i
					Exit For
				End If
			Next
		End If

		' With no custom match, the layout maps to a built-in item. Artwork grouped by album
		' is Albums and any other grouping is Artists. These indices must match the cases in
		' Save.
		If Me.view.SelectedIndex = -1 Then
			Select Case playlist.View.Layout
				Case ContentLayout.Artwork
					If playlist.ArtworkGrouping = PictureFileGrouping.Album Then
						Me.view.SelectedIndex = 1
					Else
						Me.view.SelectedIndex = 3
					End If
				Case ContentLayout.AlbumAndTracks
					Me.view.SelectedIndex = 2
				Case ContentLayout.TrackDetail
					Me.view.SelectedIndex = 4
				' None, and any layout not listed above, maps to Default.
				Case Else
					Me.view.SelectedIndex = 0
			End Select
		End If

		Me.description.Text = playlist.Description
		Me.saveStaticCopy.Checked = playlist.SaveStaticCopy
	End Sub

	Private Function Save() As Boolean

		Me.Cursor = Cursors.WaitCursor
		Try
			' When every option is at its default, none was stored before and the format is
			' not Mbp, nothing is written, yet True is still returned.
			If Me.displayedFieldsCustom.Checked OrElse Me.view.SelectedIndex <> 0 OrElse Me.description.Text.Length > 0 OrElse Me.saveStaticCopy.Checked OrElse Me.playlist.Format = Media.PlaylistFormat.Mbp _
				OrElse Me.playlist.AllowCustomFields OrElse Not String.IsNullOrEmpty(Me.playlist.Description) OrElse Me.playlist.SaveStaticCopy OrElse Me.playlist.View.Layout <> ContentLayout.None OrElse Me.playlist.View.CustomViewName IsNot Nothing Then

				' An export happens only when the option changes from off to on, not on every
				' save.
				If Me.saveStaticCopy.Checked AndAlso Not Me.playlist.SaveStaticCopy Then Me.playlist.Export()

				Me.playlist.SaveStaticCopy = Me.saveStaticCopy.Checked
				Me.playlist.Description = Me.description.Text

				Dim customViewName As String = Nothing
				Dim layout As ContentLayout
				Select Case Me.view.SelectedIndex
					Case 0
						layout = ContentLayout.None
					Case 1
						layout = ContentLayout.Artwork
						' Choosing Albums always sets the grouping to Album.
						Me.playlist.ArtworkGrouping = PictureFileGrouping.Album
					Case 2
						layout = ContentLayout.AlbumAndTracks
					Case 3
						layout = ContentLayout.Artwork
						' Keeps any other grouping and only switches Album to AlbumArtist.
						If Me.playlist.ArtworkGrouping = PictureFileGrouping.Album Then Me.playlist.ArtworkGrouping = PictureFileGrouping.AlbumArtist
					Case 4
						layout = ContentLayout.TrackDetail
					Case Else
						' If the saved view is no longer found, the playlist falls back to the
						' default layout with no custom view name.
						Dim configuration As ContentViewConfiguration = Settings.LayoutConfiguration.CustomViews.GetConfiguration(Me.view.SelectedItem.ToString())
						If configuration Is Nothing Then
							layout = ContentLayout.None
						Else
							layout = configuration.ContentView.Layout
							customViewName = configuration.ContentView.CustomViewName
						End If
				End Select
				Me.playlist.View = New ContentView(layout, customViewName)

				' Custom fields are seeded only when none are stored yet: one group named after
				' the host's current layout, holding a copy of its fields. Existing groups are
				' left as they are, and unticking the option removes them.
				If Me.displayedFieldsCustom.Checked AndAlso Me.playlist.FieldGroups Is Nothing Then
					Me.playlist.FieldGroups = New List(Of KeyValuePair(Of String, List(Of Media.Field)))
					Me.playlist.FieldGroups.Add(New KeyValuePair(Of String, List(Of Media.Field))(Me.currentLayout.ToString(), New List(Of Media.Field)(Me.currentFields)))
				ElseIf Not Me.displayedFieldsCustom.Checked Then
					Me.playlist.FieldGroups = Nothing
				End If

				Me.playlist.Save()
			End If

			Return True

		Catch ex As Exception
			' On failure the error is reported and False keeps the panel open, because
			' actionButton_Click closes only on True.
			ErrorHandler.ReportError(ex, Nothing)
			Return False
		Finally
			' The wait cursor is reset whether the save succeeds or fails.
			Me.Cursor = Cursors.Default
		End Try

	End Function

       Private Sub actionButton_Click(sender As System.Object, e As System.EventArgs)
           If Me.Save() Then Me.OnPanelClosing(DialogResult.OK)
       End Sub

       Private Sub closeButton_Click(sender As System.Object, e As System.EventArgs)
           Me.OnPanelClosing(DialogResult.Cancel)
       End Sub

   End Class
