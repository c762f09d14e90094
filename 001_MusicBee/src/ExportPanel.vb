' Edits the stored settings of a playlist file: its name, description, display view, details
' export and automatic static copy. LoadSettings copies the file's values into the controls and
' keeps the file, layout kind and column set for later. __n65d06add8a1d88026296d23c writes the
' controls back to the file and then validates the rename, returning False to keep the panel open.
' The OK button goes through that function and raises DialogResult.OK only when it succeeds, while
' Cancel raises DialogResult.Cancel directly. LoadSettings must run before saving, because the
' save path reads the stored playlist.
Partial Friend NotInheritable Class ExportPanel

	Private playlist As PlaylistFile

	''' <summary>
	''' layoutKind and columnSet are read only on save, to build the single group entry when details
	''' export is first switched on.
	''' </summary>
	Private layoutKind As MusicBee.ContentLayout

	Private columnSet() As ColumnDefinition

	Public Sub New()
		' Suspended until ResumeLayout below, so the repositioning that follows does not trigger a
		' layout pass for each change.
		Me.SuspendLayout()
		Me.InitializeComponent()

		'Localise.
		Localiser.ApplyTranslations("ePlay", Me.Controls)

		'txtName and labName
		Me.ResizeAndTheme()
		Me.txtName.LeftEdge = Me.labName.RightEdge + 3

		'cboDisplayView and labDisplayView
		labDisplayView.Text = Localiser.GetText("AP.ctl.50DBE52E", "display using view:")
		' The label is right-aligned 3 units left of the combo box, so longer localised text grows
		' it leftwards towards txtName.
		labDisplayView.LeftEdge = Me.cboDisplayView.LeftEdge - Me.labDisplayView.ItemWidth - 3
		' A negative overlap means the label starts left of txtName's right edge. txtName is
		' narrowed by that amount, capped at ScaleTable(50). For example, an overlap of -20
		' narrows it by 20.
		Dim overlap As Integer = Me.labDisplayView.LeftEdge - Me.txtName.RightEdge
		If overlap < 0 Then
			If overlap < -DisplayScale.ScaleTable(50) Then
				overlap = -DisplayScale.ScaleTable(50)
			End If
			Me.txtName.ItemWidth += overlap
		End If

		'labDescription and txtDescription
		Dim shift As Integer = Me.labDescription.LeftEdge - Me.labDisplayView.LeftEdge
		If Me.labDescription.LeftEdge - shift < Me.chkDetailsExport.RightEdge + 10 Then
			shift = Me.labDescription.LeftEdge - Me.chkDetailsExport.RightEdge - 10
		End If
		Me.labDescription.LeftEdge -= shift
		Me.labDescription.Text = Localiser.GetText("RSE.ctl.9DE36B46", "description:")
		' Moving the box left and widening it by the same shift keeps its right edge in place.
		Me.txtDescription.LeftEdge -= shift
		Me.txtDescription.ItemWidth += shift

		'chkAutoExport
		Me.chkAutoExport.Text = Localiser.GetText("AP.ctl.C3E49CF9", "automatically export a static copy")

		'Set OK/Cancel button types.
		Me.butOK.ApplyButtonType(ArrangeMode.Ok)
		Me.butCancel.ApplyButtonType(ArrangeMode.Cancel)

		Me.ResumeLayout()

		Me.HookChangeHandlers()
		AddHandler Me.butOK.Click, AddressOf Me.butOK_Click
		AddHandler Me.butCancel.Click, AddressOf Me.butCancel_Click
	End Sub

	Public Sub LoadSettings(ByVal file As PlaylistFile, ByVal layout As MusicBee.ContentLayout, ByVal columnDefs() As ColumnDefinition)
		playlist = file
		layoutKind = layout
		columnSet = columnDefs
		Me.txtName.Text = file.GetDisplayName()
		' The shuffle and details checkboxes always start opposite to each other, both taken from
		' HasGroupedTracks.
		Me.chkShuffleActive.aoju = Not file.HasGroupedTracks()
		Me.chkDetailsExport.aoju = file.HasGroupedTracks()
		' The first five entries are fixed views at positions 0 to 4, and saved view names follow
		' from position 5. Both the search below and the save path's Select Case depend on these
		' positions.
		Me.cboDisplayView.slu(New String() {Localiser.DefaultText, Localiser.GetText("Main.msg.Albums2", "Albums"), Localiser.AlbumAndTracksMenuText, Localiser.GetText("UC.msg.Artists", "Artists"), Localiser.TrackDetailsMenuText})
		Me.cboDisplayView.slu(SettingsHub.ContentLayoutSettings.SavedViewManager.GetViewNames())
		' A stored view name is matched case-insensitively, and only against the saved views. The
		' first match wins.
		If file.GetLayout().adib IsNot Nothing Then
			For index As Integer = 5 To Me.cboDisplayView.sld() - 1
				If String.Compare(Me.cboDisplayView(index).ToString(), file.GetLayout().adib, StringComparison.OrdinalIgnoreCase) = 0 Then
					Me.cboDisplayView.aoie = index
					Exit For
				End If
			Next
		End If
		' Still -1 means no saved view matched, so the position comes from the layout enum
		' instead. Artwork gives 1 when grouped by Album and 3 otherwise.
		If Me.cboDisplayView.aoie = -1 Then
			Select Case file.GetLayout().adia
				Case MusicBee.ContentLayout.Artwork
					If file.GetGroupBy() = AlbumSortKey.Album Then
						Me.cboDisplayView.aoie = 1
					Else
						Me.cboDisplayView.aoie = 3
					End If
				Case MusicBee.ContentLayout.AlbumAndTracks
					Me.cboDisplayView.aoie = 2
				Case MusicBee.ContentLayout.TrackDetail
					Me.cboDisplayView.aoie = 4
				Case Else
					Me.cboDisplayView.aoie = 0
			End Select
		End If
		Me.txtDescription.Text = file.GetTitle()
		Me.chkAutoExport.Checked = file.GetKeepBackup()
	End Sub

	Public Overrides Sub __ndef1659a33fcc29f747628c3()
		Dim host = DirectCast(Me.Parent, FormBase)
		' With these set, Enter and Escape on the host form click OK and Cancel.
		host.AcceptButton = Me.butOK
		host.CancelButton = Me.butCancel
		Me.txtName.FocusControl()
	End Sub

	Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
		Me.Cursor = Cursors.WaitCursor
		Try
			' When every field is at its default, the file is not native and it holds no stored
			' settings, nothing is written.
			If Me.chkDetailsExport.aoju OrElse (Me.cboDisplayView.aoie <> 0) OrElse (Me.txtDescription.Text.Length > 0) OrElse Me.chkAutoExport.Checked OrElse (Me.playlist.Format = PlaylistFormat.Native) OrElse Me.playlist.GetKeepBackup() OrElse (Not String.IsNullOrEmpty(Me.playlist.GetTitle())) OrElse Me.playlist.HasGroupedTracks() OrElse (Me.playlist.GetLayout().adia <> MusicBee.ContentLayout.None) OrElse (Me.playlist.GetLayout().adib IsNot Nothing) Then
				' A backup is written only when the option goes from off to on, not on every save
				' while it stays checked.
				If Me.chkAutoExport.Checked AndAlso (Not Me.playlist.GetKeepBackup()) Then
					Me.playlist.SaveBackup(Nothing)
				End If
				Me.playlist.SetKeepBackup(Me.chkAutoExport.Checked)
				Me.playlist.SetTitle(Me.txtDescription.Text)
				Dim savedView As LayoutSnapshot
				Dim layout As MusicBee.ContentLayout
				Dim viewName As String = Nothing
				' Reverses the mapping in LoadSettings. Position 1 forces Album grouping. Position
				' 3 changes the grouping only when it is Album, so any other grouping is kept.
				Select Case Me.cboDisplayView.aoie
					Case 0
						layout = MusicBee.ContentLayout.None
					Case 1
						layout = MusicBee.ContentLayout.Artwork
						Me.playlist.SetGroupBy(AlbumSortKey.Album)
					Case 2
						layout = MusicBee.ContentLayout.AlbumAndTracks
					Case 3
						layout = MusicBee.ContentLayout.Artwork
						If Me.playlist.GetGroupBy() = AlbumSortKey.Album Then
							Me.playlist.SetGroupBy(AlbumSortKey.AlbumArtist)
						End If
					Case 4
						layout = MusicBee.ContentLayout.TrackDetail
					Case Else
						' A saved view that no longer loads falls back to no layout and no view
						' name.
						savedView = SettingsHub.ContentLayoutSettings.SavedViewManager.LoadView(Me.cboDisplayView.aoif.ToString())
						If savedView Is Nothing Then
							layout = MusicBee.ContentLayout.None
						Else
							layout = savedView.Layout.adia
							viewName = savedView.Layout.adib
						End If
				End Select
				Me.playlist.SetLayout(New ContentLayoutKey(layout, viewName))
				' Groups are created only when details export is on and none exist yet. The single
				' entry is keyed by the layout kind's name and holds a copy of columnSet. Existing
				' groups are kept, and unchecking the box clears them.
				If Me.chkDetailsExport.aoju AndAlso (Me.playlist.__n2f96619170ab5981d2efac72() Is Nothing) Then
					Me.playlist.SetGroups(New List(Of KeyValuePair(Of String, List(Of ColumnDefinition))) From {New KeyValuePair(Of String, List(Of ColumnDefinition))(Me.layoutKind.ToString(), New List(Of ColumnDefinition)(Me.columnSet))})
				ElseIf Not Me.chkDetailsExport.aoju Then
					Me.playlist.SetGroups(Nothing)
				End If
				Me.playlist.Save()
			End If
			' The rename check runs after Save, so on failure the settings are already written
			' even though False is returned.
			If Not PlaylistCommands.ValidatePlaylistRename(Me.playlist, Me.txtName.Text) Then
				Me.txtName.FocusControl()
				Return False
			End If
			Me.SetDirty(False)
			Return True
		Catch ex As Exception
			ErrorLog.ShowStartupError(ex, Nothing)
		Finally
			Me.Cursor = Cursors.Default
		End Try
		Return False
	End Function

	Private Sub butOK_Click(ByVal sender As Object, ByVal e As EventArgs)
		If Me.__n65d06add8a1d88026296d23c() Then
			Me.RaiseDialogResult(DialogResult.OK)
		End If
	End Sub

	Private Sub butCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
		Me.RaiseDialogResult(DialogResult.Cancel)
	End Sub
End Class
