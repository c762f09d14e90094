' Shows a compact player window that takes the main window's place on screen, either floating or
' reserved as a top or bottom screen app bar, and one nested panel paints all of its controls. The
' form owns placement: it saves floating bounds to dialog state, snaps docked positions back into
' place, and opens the Now Playing list either inside itself (growing up or down) or in a popup.
' The panel works out its layout from settings and font sizes in RefitControls, paints everything
' itself, and follows player events that it subscribes to in its constructor and removes in
' Dispose. Dock and narrow/wide layout changes are not applied in place: the setting is saved and
' Restart is raised. A message filter restarts a 750 ms timer on mouse activity, and the timer's
' tick hides the controls once the cursor has left and playback has started.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' Implements MusicBeeParentWindow so that file selection and commands aimed at this window go to
''' the Now Playing list while it is open, and IMessageFilter so that it sees mouse messages before
''' any control handles them.
''' </summary>
Friend NotInheritable Class MiniPlayer
	Inherits Form
	Implements MusicBeeParentWindow
	Implements IMessageFilter

	''' <summary>
	''' Raised by SetDock and by the panel's menu handlers through OnRestart whenever a dock or
	''' narrow/wide layout setting has changed; this form does not rebuild itself for those
	''' settings.
	''' </summary>
	Public Event Restart As RestartEventHandler

	''' <summary>
	''' Created by a field initializer, so the panel exists before the constructor body asks it for
	''' GetConfiguredHeight and FixedHeight.
	''' </summary>
	Private ReadOnly mainPanel As New MiniPlayerPanel(Me)
	''' <summary>
	''' Stays False until the end of New, so the location changes caused by setting Bounds during
	''' construction skip OnLocationChanged, which needs screenWorkingArea to be set.
	''' </summary>
	Private isInitialised As Boolean = False
	''' <summary>
	''' Read once at construction; a switch between narrow and wide is applied only through Restart,
	''' never by changing this field.
	''' </summary>
	Private narrowLayout As Boolean
	''' <summary>
	''' OnLayout compares the current size with this value and skips its work when the size has not
	''' changed.
	''' </summary>
	Private lastSize As Size
	''' <summary>
	''' The floating window's bounds, kept while docked so that undocking can restore them; when the
	''' list is open above the player, Y is shifted so this holds the player's own position, not the
	''' list's.
	''' </summary>
	Private lastUndockedBounds As Rectangle
	''' <summary>
	''' The dock value seen by the previous UpdateConfiguration; the floating bounds are restored
	''' only when this shows the window was docked before.
	''' </summary>
	Private lastDock As DockStyle = Settings.PanelConfiguration.MiniPlayer.Dock
	''' <summary>
	''' Working area of the screen holding the window; docked positions, the list's fit below the
	''' window and the list's height cap are all measured against it.
	''' </summary>
	Private screenWorkingArea As Rectangle
	''' <summary>
	''' Nonzero only while the window is registered as an app bar; DisposeWindowsAppBar and SetDock
	''' set it back to 0.
	''' </summary>
	Private appBarMessageId As Integer = 0

	''' <summary>
	''' Popup holding the list when it does not fit inside the window; Nothing while the list is
	''' embedded or closed.
	''' </summary>
	Private playingTracksContainer As PopupContainer
	''' <summary>
	''' Non-Nothing whenever the list is open, whether embedded or in the popup; TryGetFiles, the
	''' menu and painting all test this field to know whether the list is showing.
	''' </summary>
	Private tracksPanel As PlayingTracksPanel
	''' <summary>
	''' Set by ShowPlayingTracks and used again by OnLocationChanged to turn the window's top back
	''' into the player's top.
	''' </summary>
	Private playingTracksPanelHeight As Integer
	''' <summary>
	''' Bottom puts the list below the player; Top puts it above, which moves the window up by the
	''' list height plus one pixel.
	''' </summary>
	Private playlistAnchor As AnchorStyles = AnchorStyles.Bottom

	''' <summary>
	''' Restarted on every mouse message the filter sees, so it ticks only after 750 ms with no
	''' mouse activity.
	''' </summary>
	Private ReadOnly mouseLeaveTimer As New Timer

	Public Sub New()
		' With Opaque and AllPaintingInWmPaint the background is never erased, so OnPaint must
		' fill the whole clip itself.
		SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque Or ControlStyles.UserPaint, True)
		' Must match the panel's own reading of the same setting, because both the default width
		' and the minimum size depend on it.
		narrowLayout = Settings.PanelConfiguration.MiniPlayer.EffectiveNarrowLayout

		StartPosition = FormStartPosition.Manual
		' Set as UpdateConfiguration sets it on load: a change while the window is shown rebuilds its
		' handle, and under Mono the first window then stays on screen, passing its mouse to this one.
		ShowInTaskbar = Settings.PanelConfiguration.MiniPlayer.Dock <> DockStyle.Top AndAlso Settings.PanelConfiguration.MiniPlayer.Dock <> DockStyle.Bottom AndAlso Not Settings.PanelConfiguration.MiniPlayer.HideInTaskbar
		' Text is copied from the main window so the taskbar entry reads the same as the main
		' window's.
		Icon = ImageGallery.ApplicationIconLarge
		Text = MusicBeeApplication.MainWindow.Text
		ControlBox = False
		FormBorderStyle = FormBorderStyle.None
		TopMost = Settings.PanelConfiguration.MiniPlayer.TopMost

		' An empty rectangle means no bounds have been saved yet.
		Dim savedBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Mini.Bounds")
		If savedBounds.IsEmpty Then
			' Default size when nothing is saved: 544 or 375 DPI-scaled pixels wide for narrow or
			' wide layout, and the panel's configured height; the system then chooses the
			' position.
			savedBounds.Size = New Size(If(narrowLayout, Display.GetDpiScaledWidth(544), Display.GetDpiScaledWidth(375)), mainPanel.GetConfiguredHeight())
			StartPosition = FormStartPosition.WindowsDefaultLocation
		End If
		' Seeded before any docking so that a first undock returns to the saved or default bounds.
		lastUndockedBounds = savedBounds
		' The panel is sized before it is added, so its first layout already uses the window's
		' size.
		mainPanel.Size = savedBounds.Size
		Controls.Add(mainPanel)
		Me.Bounds = savedBounds
		' The saved location is applied again through the shared form helper after Bounds is set,
		' with the same saved point.
		MusicBee.Controls.Form.SetBoundedLocation(Me, savedBounds.Location, True)

		' Captured only after the final location is known, because docked positions and the list's
		' fit are measured against this screen.
		screenWorkingArea = Screen.GetWorkingArea(Me.Bounds.Location)
		' From here on, moves are handled by OnLocationChanged.
		isInitialised = True
		mouseLeaveTimer.Interval = 750
		AddHandler mouseLeaveTimer.Tick, AddressOf mouseLeaveTimer_Tick
	End Sub

	Protected Overrides Sub Dispose(disposing As Boolean)
		' The app bar is released first, while the window handle still exists, and the message
		' filter is removed so the application stops sending messages to a disposed form.
		DisposeWindowsAppBar()
		Application.RemoveMessageFilter(Me)
		mouseLeaveTimer.Dispose()
		MyBase.Dispose(disposing)
	End Sub

	Private Sub DisposeWindowsAppBar()
		' Zeroing the id before the call makes a second call a no-op; both Dispose and the panel's
		' Close button call this.
		If appBarMessageId <> 0 Then
			appBarMessageId = 0
			Win32.ShowWindowsAppBar(Me, DockStyle.None, 0)
		End If
	End Sub

	Protected Overrides ReadOnly Property CreateParams As CreateParams
		Get
			Dim result As CreateParams = MyBase.CreateParams
			' A window style bit is added in every case and a class style bit only when floating.
			' CreateParams is read when the handle is created, so a dock change reaches these bits
			' only through a new window, which is what Restart provides.
			result.Style = result.Style Or &H20000
			If Settings.PanelConfiguration.MiniPlayer.Dock = DockStyle.None Then
				result.ClassStyle = result.ClassStyle Or &H20000
			End If
			Return result
		End Get
	End Property

	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)
		' UpdateConfiguration runs first so that the panel's FixedHeight is current before it is
		' used as the height of the app bar.
		UpdateConfiguration()
		Dim currentDock As DockStyle = Settings.PanelConfiguration.MiniPlayer.Dock
		If currentDock = DockStyle.Top OrElse currentDock = DockStyle.Bottom Then
			' The id is kept so that DisposeWindowsAppBar knows whether there is an app bar to
			' release.
			appBarMessageId = Win32.RegisterWindowsAppBar(Me)
			Win32.ShowWindowsAppBar(Me, Settings.PanelConfiguration.MiniPlayer.Dock, mainPanel.FixedHeight)
		End If
	End Sub

	''' <summary>
	''' Applies the current settings to the window. It is called on load and by the panel's menu
	''' handlers whenever a setting changes that does not need a restart.
	''' </summary>
	Public Sub UpdateConfiguration()
		' Runs first because it recomputes FixedHeight, which GetBounds and GetMinimumSize below
		' both read.
		mainPanel.UpdateConfiguration()
		Dim currentDock As DockStyle = Settings.PanelConfiguration.MiniPlayer.Dock
		If currentDock = DockStyle.Top OrElse currentDock = DockStyle.Bottom Then
			' Docked: the window covers the full working-area width at FixedHeight. With a working
			' area of (0, 0, 1920, 1040) and FixedHeight 50, docking to the bottom gives (0, 990,
			' 1920, 50).
			Me.Bounds = GetBounds(Settings.PanelConfiguration.MiniPlayer.Dock)
			ShowInTaskbar = False
		Else
			' Floating bounds are restored only when coming from a docked state; a floating window
			' that stays floating keeps its current bounds.
			If lastDock <> DockStyle.None Then Me.Bounds = lastUndockedBounds
			ShowInTaskbar = Not Settings.PanelConfiguration.MiniPlayer.HideInTaskbar
		End If
		lastDock = Settings.PanelConfiguration.MiniPlayer.Dock
		' Runs last because it forces the height to the new minimum, so after this call the window
		' height equals FixedHeight.
		SetMinimumSize(GetMinimumSize())
	End Sub

	''' <summary>
	''' Returns False and leaves the ByRef arguments untouched when the list is closed. When the
	''' list is open, parentControl and origin are set even if the selection turns out empty, and
	''' the result is True only for a non-empty selection.
	''' </summary>
	Public Function TryGetFiles(mode As FileSelectMode, ByRef parentControl As IMediaFileGrid, ByRef origin As ContentLocation, ByRef selectedFiles As ItemList(Of Media.MediaFile)) As Boolean Implements MusicBeeParentWindow.TryGetFiles
		If tracksPanel Is Nothing Then Return False
		parentControl = tracksPanel
		origin = New ContentLocation(ContentType.NowPlaying)
		' Each mode asks the list for a different set of files; any mode not named here gets the
		' plain selection.
		Select Case mode
			Case FileSelectMode.SelectedFilesEditing
				selectedFiles = tracksPanel.GetSelectedFilesForEditing()
			Case FileSelectMode.SelectedFilesPlayNow
				selectedFiles = tracksPanel.GetSelectedFilesForPlayback(Media.PlayAction.PlayNow)
			Case FileSelectMode.DisplayedFiles
				selectedFiles = tracksPanel.GetDisplayedFiles()
			Case Else
				selectedFiles = tracksPanel.GetSelectedFiles()
		End Select
		Return (selectedFiles IsNot Nothing AndAlso selectedFiles.Count > 0)
	End Function

	Public Function GetSelectedIndices(indexType As SelectedIndexType) As Integer() Implements MusicBeeParentWindow.GetSelectedIndices
		' With the list closed this returns a new empty array, never Nothing.
		If tracksPanel Is Nothing Then Return New Integer() {}
		Return tracksPanel.GetSelectedIndices(indexType)
	End Function

	Public Sub InvokeCommand(commandId As ApplicationCommand, parameters As Object, Optional selectedFiles As ItemList(Of Media.MediaFile) = Nothing) Implements MusicBeeParentWindow.InvokeCommand
		' Only two commands are handled here; any other command id is ignored.
		Select Case commandId
			Case ApplicationCommand.ViewNowPlayingTrackFinder
				' The track finder lives in the list, so the list is opened first; with nothing in Now
				' Playing no list opens and there is no finder.
				If tracksPanel Is Nothing Then ShowPlayingTracks(True)
				If tracksPanel IsNot Nothing Then tracksPanel.ShowTrackFinder(Not tracksPanel.TrackFinderVisible)
			Case ApplicationCommand.ViewToggleShowUpcomingTracks
				' The toggle is saved and applied only while the list is open; with the list
				' closed the setting is left unchanged.
				If tracksPanel IsNot Nothing Then
					Settings.PanelConfiguration.MiniPlayer.ShowUpcomingTracks = Not Settings.PanelConfiguration.MiniPlayer.ShowUpcomingTracks
					tracksPanel.ShowUpcomingTracks(Settings.PanelConfiguration.MiniPlayer.ShowUpcomingTracks)
				End If
		End Select
	End Sub

	Public Sub RefreshFiles(files As IList(Of Media.MediaFile), updatedField As Media.TagCode)
		' The form holds no track state of its own, so tag updates go straight to the panel.
		mainPanel.RefreshFiles(files, updatedField)
	End Sub

	Private Sub SetDock(newDock As DockStyle)
		' Docking is refused while the window is hidden from the taskbar, matching the panel's
		' refusal to change taskbar visibility while docked.
		If newDock <> DockStyle.None AndAlso Settings.PanelConfiguration.MiniPlayer.HideInTaskbar Then
			MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.NswITine", "Not supported when 'Show In Taskbar' is not enabled"))
			Return
		End If
		' The app bar is released only when the window is currently docked; the id is cleared
		' either way.
		If Settings.PanelConfiguration.MiniPlayer.Dock <> DockStyle.None Then Win32.ShowWindowsAppBar(Me, DockStyle.None, mainPanel.FixedHeight)
		appBarMessageId = 0
		' The new dock is only saved here. This instance neither moves nor re-registers; it raises
		' Restart instead.
		Settings.PanelConfiguration.MiniPlayer.Dock = newDock
		RaiseEvent Restart()
	End Sub

	''' <summary>
	''' Keeps docked windows fixed in place and records floating positions.
	''' </summary>
	Protected Overrides Sub OnLocationChanged(e As EventArgs)
		If Not isInitialised Then Return
		Select Case Settings.PanelConfiguration.MiniPlayer.Dock
			Case DockStyle.Top
				' Any move of a top-docked window is undone. Setting Location re-enters this
				' method, but the second pass finds the location equal and stops.
				Dim dockedLocation As New Point(screenWorkingArea.Left, screenWorkingArea.Top)
				If (Me.Location <> dockedLocation) Then
					Me.Location = dockedLocation
				End If
			Case DockStyle.Bottom
				' The bottom dock point is the working area's bottom minus FixedHeight, the same
				' point GetBounds uses.
				Dim dockedLocation As New Point(screenWorkingArea.Left, screenWorkingArea.Bottom - mainPanel.FixedHeight)
				If (Me.Location <> dockedLocation) Then
					Me.Location = dockedLocation
				End If
			Case Else
				' Minimized windows report a location away from the screen, so those moves are not
				' saved.
				If WindowState <> FormWindowState.Minimized Then
					' The popup list is placed relative to the window, so it is closed when the
					' window moves; an embedded list moves with the window and stays open.
					If playingTracksContainer IsNot Nothing Then ShowPlayingTracks(False)
					' Updated on every floating move, so a window dragged to another monitor
					' measures against that monitor from then on.
					screenWorkingArea = Screen.GetWorkingArea(Bounds)
					lastUndockedBounds.Location = Location
					' With the list embedded above, the window's top is the list's top. Adding the
					' list height plus one gives the player's top: a window at Y 400 with a
					' 299-pixel list is saved at Y 700.
					If tracksPanel IsNot Nothing AndAlso playlistAnchor = AnchorStyles.Top Then
						lastUndockedBounds.Y += playingTracksPanelHeight + 1
					End If
					Settings.DialogStateSettings.SetValue("Mini.Bounds", lastUndockedBounds)
				End If
		End Select
	End Sub

	''' <summary>
	''' Resizes the panel to the window and saves floating bounds after a user resize.
	''' </summary>
	Protected Overrides Sub OnLayout(e As LayoutEventArgs)
		MyBase.OnLayout(e)
		' Returns while the list is open (the window height then includes the list), before the
		' handle exists, when the size is unchanged, or while minimized.
		If tracksPanel IsNot Nothing OrElse Not IsHandleCreated OrElse Size = lastSize OrElse WindowState = FormWindowState.Minimized Then Return
		lastSize = Size
		' The panel fills the whole window, so its OnLayoutSizeChanged refits the controls to the
		' new width.
		mainPanel.Size = Size
		' Docked sizes come from GetBounds and are not saved as the floating bounds.
		If Settings.PanelConfiguration.MiniPlayer.Dock <> DockStyle.Top AndAlso Settings.PanelConfiguration.MiniPlayer.Dock <> DockStyle.Bottom Then
			lastUndockedBounds = Bounds
			If tracksPanel IsNot Nothing AndAlso playlistAnchor = AnchorStyles.Top Then
				lastUndockedBounds.Y += tracksPanel.Height + 1
			End If
			Settings.DialogStateSettings.SetValue("Mini.Bounds", lastUndockedBounds)
		End If
	End Sub

	''' <summary>
	''' The height is set to exactly the minimum height, so the user can change only the width.
	''' </summary>
	Private Sub SetMinimumSize(newMinimumSize As Size)
		MinimumSize = newMinimumSize
		If Height <> MinimumSize.Height Then Height = MinimumSize.Height
	End Sub

	''' <summary>
	''' Returns an empty rectangle for any dock side other than Top or Bottom.
	''' </summary>
	Private Function GetBounds(dockSide As DockStyle) As Rectangle
		Dim result As New Rectangle
		Select Case dockSide
			Case DockStyle.Top
				result = New Rectangle(screenWorkingArea.Left, screenWorkingArea.Top, screenWorkingArea.Width, mainPanel.FixedHeight)
			Case DockStyle.Bottom
				result = New Rectangle(screenWorkingArea.Left, screenWorkingArea.Bottom - mainPanel.FixedHeight, screenWorkingArea.Width, mainPanel.FixedHeight)
		End Select
		Return result
	End Function

	''' <summary>
	''' Minimum width comes from the layout and from which extras are shown; the height is always
	''' FixedHeight.
	''' </summary>
	Private Function GetMinimumSize() As Size
		If narrowLayout Then
			' Narrow layout: font-scaled 180 plus DPI-scaled 200, plus 22 for the love button and
			' the star width plus 6 for the rating.
			Dim minWidth As Integer = Display.GetFontScaledWidth(180) + Display.GetDpiScaledWidth(200)
			If Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove Then minWidth += Display.DpiScaledPx(22)
			If Settings.PanelConfiguration.MiniPlayer.ShowRating Then minWidth += StarRating.FixedSize.Width + Display.DpiScaledPx(6)
			Return New Size(minWidth, mainPanel.FixedHeight)
		Else
			' Wide layout: the album picture, font-scaled 180, 160 when rating or love is shown
			' (60 otherwise) and 26. With a 48-pixel picture and every scaled value equal to its
			' argument, showing the rating gives 48 + 180 + 160 + 26 = 414.
			Return New Size(mainPanel.AlbumPictureMaxSize + Display.GetFontScaledWidth(180) + Display.GetDpiScaledWidth(If(Not Settings.PanelConfiguration.MiniPlayer.ShowRating AndAlso Not Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove, 60, 160)) + Display.DpiScaledPx(26), mainPanel.FixedHeight)
		End If
	End Function

	Protected Overrides Sub OnShown(e As EventArgs)
		' The filter is installed only once the window is shown, and the main window is hidden at
		' this point.
		Application.AddMessageFilter(Me)
		Win32.drawingBuffer.Locked = False
		MusicBeeApplication.MainWindow.Visible = False
	End Sub

	''' <summary>
	''' Paints only what the panel and list leave uncovered: the list background colour and a
	''' one-pixel border around the window.
	''' </summary>
	Protected Overrides Sub OnPaint(e As PaintEventArgs)
		' Nothing is drawn for an empty clip.
		If e.ClipRectangle.Height <= 0 Then Return
		Settings.CurrentTheme.Colors.FileListContent.Default.FillRectangle(e.Graphics, e.ClipRectangle)
		Dim borderColor As Color
		If Not narrowLayout Then
			borderColor = Settings.CurrentTheme.Colors.ModernMiniPlayer.Background(0.1)
		Else
			' Narrow layout uses the same border colour as the list popup and the panel's own
			' border.
			borderColor = ColorElement.GetMidColor(Settings.CurrentTheme.Colors.Player.Background.BackColor, Settings.CurrentTheme.Colors.Player.Control.Default.ForeColor, 0.75)
		End If
		Using p As New Pen(borderColor)
			e.Graphics.DrawRectangle(p, 0, 0, Width - 1, Height - 1)
		End Using
	End Sub

	Protected Overrides Sub WndProc(ByRef m As Message)
		' Taskbar messages are passed to the taskbar helper before this window's own handling; the
		' button-created message initialises it first.
		If TaskBar.Enabled Then
			If m.Msg = Win32.WM_TASKBARBUTTONCREATED Then TaskBar.Initialise()
			TaskBar.DispatchMessage(m)
		End If
		Select Case m.Msg
			Case &H112 'WM_SYSCOMMAND
				' The mask 65520 clears the low four bits of wParam before the command is
				' compared. One command exits the whole application; this window is closed by then,
				' so the default handling never sees it. Another is swallowed only while docked. A
				' third is always swallowed. Setting Result to 1 and returning skips the default
				' handling.
				If (m.WParam.ToInt32() And 65520) = 61536 Then
					MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralExitApplication, Nothing, Nothing)
					Return
				ElseIf ((m.WParam.ToInt32() And 65520) = 61472 AndAlso Settings.PanelConfiguration.MiniPlayer.Dock <> DockStyle.None) OrElse (m.WParam.ToInt32() And 65520) = 61488 Then
					m.Result = New IntPtr(1)
					Return
				End If
			Case &H319 'WM_APPCOMMAND
				' App command keys that the keyboard handler takes are marked as handled and do
				' not reach the default processing.
				If KeyboardHandler.ProcessAppCommandKey(m.LParam) Then
					m.Result = New IntPtr(1)
					Return
				End If
		End Select
		MyBase.WndProc(m)
	End Sub

	''' <summary>
	''' Sees messages for every window of this thread before they are dispatched, and returns False
	''' on every path, so messages are only observed, never consumed.
	''' </summary>
	Private Function IMessageFilter_PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
		If m.Msg = Win32.WM_MOUSEMOVE Then
			' The controls appear only when the mouse moves over the panel itself; movement
			' anywhere else in the application only restarts the timer.
			If Not mainPanel.ShowControls AndAlso m.HWnd = mainPanel.Handle Then mainPanel.SetControlsVisibility(True)
			mouseLeaveTimer.Stop()
			mouseLeaveTimer.Start()
		ElseIf m.Msg = &H2A3 Then
			mouseLeaveTimer.Stop()
			mouseLeaveTimer.Start()
		End If
		Return False
	End Function

	''' <summary>
	''' One-shot: the timer stops itself and is started again only by the message filter.
	''' </summary>
	Private Sub mouseLeaveTimer_Tick(sender As Object, e As EventArgs)
		mouseLeaveTimer.Stop()
		' Leaves the controls as they are while the Now Playing assistant is open or the cursor is
		' still inside the window.
		If MusicBeeApplication.DialogWindows.IsNowPlayingAssistantOpen Then Return
		If Bounds.Contains(MousePosition) Then Return
		' Hides the controls once playback has started; before playback they stay visible, because
		' there is no track text to show instead.
		mainPanel.SetControlsVisibility(Not Media.Player.PlayHasStarted)
	End Sub

	''' <summary>
	''' Opens (show True) or closes (show False) the Now Playing list. The height is computed on
	''' both paths, but it is used only when opening.
	''' </summary>
	Private Sub ShowPlayingTracks(show As Boolean)
		Dim count As Integer = Media.PlayManager.NowPlayingListCount
		If Settings.PanelConfiguration.MiniPlayer.PlaylistLayout = MediaListType.Thumbnail Then
			' Thumbnail layout shows up to 8 rows and the other layouts up to 20 rows of font
			' height plus 4. With 30 tracks, font height 15 and scaled values equal to their
			' arguments: 20 × 19 + 1 = 381.
			playingTracksPanelHeight = ((If(count >= 8, 8, count)) * MediaListView.GetCalculatedThumbItemHeight(False)) + 1
		Else
			playingTracksPanelHeight = ((If(count >= 20, 20, count)) * (Display.DefaultFontHeight + Display.DpiScaledPx(4))) + 1
		End If
		' Adds a row for the summary bar that the list settings below turn on; the example becomes
		' 381 + 15 + 8 = 404.
		playingTracksPanelHeight += Display.DefaultFontHeight + Display.DpiScaledPx(8)
		' Opening with an empty Now Playing list creates nothing; the invalidate at the end still
		' runs.
		If show AndAlso count > 0 Then
			tracksPanel = New PlayingTracksPanel(PanelContainer.NowPlayingPopup, ControlClassId.Control)
			tracksPanel.Settings.ListType = Settings.PanelConfiguration.MiniPlayer.PlaylistLayout
			tracksPanel.Settings.AlbumAndTracksLayout = Settings.LayoutConfiguration.AlbumAndTracksLayout
			tracksPanel.Settings.HideHeader = True
			tracksPanel.Settings.ShowSummaryBar = True
			' The displayed fields come from the playing-tracks settings that the Set Displayed
			' Fields menu edits.
			tracksPanel.Settings.Fields = Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.ToArray()
			tracksPanel.Settings.NowPlayingShowUpcoming = Settings.PanelConfiguration.MiniPlayer.ShowUpcomingTracks
			playlistAnchor = AnchorStyles.Bottom
			' If the list does not fit below the window, a window whose top lies in the lower
			' third of the working area opens the list above itself; otherwise the list is cut to
			' the space left below. With a working area from 0 to 1040, the threshold is 693.
			If Bottom + playingTracksPanelHeight > screenWorkingArea.Bottom Then
				If Top > screenWorkingArea.Top + ((screenWorkingArea.Height * 2) \ 3) Then
					playlistAnchor = AnchorStyles.Top
				Else
					' Example: a window bottom at 650 in that working area leaves 1040 - 650 - 1 =
					' 389 pixels of list.
					playingTracksPanelHeight = (screenWorkingArea.Bottom - Bottom) - 1
				End If
			End If
			' Embedded only when floating and narrower than DPI-scaled 700; docked or wide windows
			' use a popup of fixed DPI-scaled width 500.
			If Settings.PanelConfiguration.MiniPlayer.Dock = DockStyle.None AndAlso Width < Display.GetDpiScaledWidth(700) Then
				If playlistAnchor = AnchorStyles.Bottom Then
					' Placed at the old window height, which is where the window grows to.
					tracksPanel.Bounds = New Rectangle(1, Height, Width - 2, playingTracksPanelHeight)
				Else
					' Anchored above: the panel moves down and the window moves up by the same
					' amount, so the player stays where it was on screen. Update paints that step
					' before the list is added.
					mainPanel.Top = playingTracksPanelHeight + 1
					Top -= playingTracksPanelHeight + 1
					Update()
					tracksPanel.Bounds = New Rectangle(1, 1, Width - 2, playingTracksPanelHeight)
				End If
				' The extra pixel leaves room for the separator line that the panel draws along
				' its bottom edge when the list is below.
				Height += playingTracksPanelHeight + 1
				tracksPanel.UpdateConfiguration(False)
				Controls.Add(tracksPanel)
			Else
				' The popup opens below the window unless the window is docked to the bottom or
				' anchored for a list above; Y 0 or 1 matches the popup's border.
				Dim leftAlign As Boolean = (Settings.PanelConfiguration.MiniPlayer.Dock <> DockStyle.Bottom AndAlso playlistAnchor <> AnchorStyles.Top)
				tracksPanel.Bounds = New Rectangle(1, If(leftAlign, 0, 1), Display.GetDpiScaledWidth(500), playingTracksPanelHeight)
				tracksPanel.UpdateConfiguration(False)
				If playingTracksContainer Is Nothing Then
					playingTracksContainer = New PopupContainer
					AddHandler playingTracksContainer.Paint, AddressOf playingTracksContainer_Paint
				End If
				playingTracksContainer.Size = New Size(Display.GetDpiScaledWidth(500) + 2, tracksPanel.Height + 1)
				' The popup's left edge is DPI-scaled 540 left of the window's right edge; since
				' the popup is 502 wide, its right edge sits 38 pixels inside the window's right
				' edge at unit scale.
				Dim x As Integer = Right - 2 - Display.GetDpiScaledWidth(540)
				If leftAlign Then
					playingTracksContainer.Location = New Point(x, Bottom + Display.DpiScaledPx(2))
				Else
					playingTracksContainer.Location = New Point(x, Top - playingTracksContainer.Height - Display.DpiScaledPx(2))
				End If
				playingTracksContainer.Controls.Add(tracksPanel)
				playingTracksContainer.Show(Me)
			End If
			' Selection changes in the list are forwarded so the application's selection-dependent
			' state follows the mini player's list.
			AddHandler tracksPanel.SelectedIndexChanged, AddressOf playingTracksPanel_SelectedIndexChanged
		ElseIf tracksPanel IsNot Nothing Then
			' Closing an embedded list undoes the opening: the window shrinks by the list height
			' plus one, and when the list was above, the window top moves down by that amount so
			' the player stays in place.
			If playingTracksContainer Is Nothing Then
				Dim panelHeight As Integer = tracksPanel.Height
				tracksPanel.Dispose()
				tracksPanel = Nothing
				If playlistAnchor = AnchorStyles.Top Then
					mainPanel.Top = 0
					Bounds = New Rectangle(Left, Top + panelHeight + 1, Width, Height - (panelHeight + 1))
				Else
					Height -= panelHeight + 1
				End If
			Else
				' Disposing the popup also disposes the list it contains as a child control.
				playingTracksContainer.Dispose()
				playingTracksContainer = Nothing
			End If
			tracksPanel = Nothing
		End If
		' The repaint updates the PlayingTracks button, which stays highlighted while tracksPanel
		' is set.
		mainPanel.Invalidate()
		Update()
	End Sub

	''' <summary>
	''' Tells the application that the selected files changed, so anything tied to the selection is
	''' refreshed.
	''' </summary>
	Private Sub playingTracksPanel_SelectedIndexChanged(sender As Object, e As EventArgs)
		MusicBeeApplication.OnSelectedFilesChanged()
	End Sub

	''' <summary>
	''' Draws a one-pixel border in the same blended colour as the narrow panel's border.
	''' </summary>
	Private Sub playingTracksContainer_Paint(sender As Object, e As PaintEventArgs)
		Using borderPen As New Pen(ColorElement.GetMidColor(Settings.CurrentTheme.Colors.Player.Background.BackColor, Settings.CurrentTheme.Colors.Player.Control.Default.ForeColor, 0.75))
			e.Graphics.DrawRectangle(borderPen, New Rectangle(0, 0, playingTracksContainer.Width - 1, playingTracksContainer.Height - 1))
		End Using
	End Sub

	''' <summary>
	''' The nested panel calls this because RaiseEvent works only inside the class that declares the
	''' event.
	''' </summary>
	Private Sub OnRestart()
		RaiseEvent Restart()
	End Sub

	Public Delegate Sub RestartEventHandler()

	''' <summary>
	''' A single control that paints every part of the player itself. The buttons are VirtualControl
	''' entries indexed by ButtonType: they are laid out in RefitControls, hit-tested in OnMouseMove
	''' and acted on in OnMouseDown.
	''' </summary>
	Private NotInheritable Class MiniPlayerPanel
		Inherits Win32Control

		''' <summary>
		''' Built once in the shared constructor from the theme active at first use, so their
		''' colours do not follow later theme changes.
		''' </summary>
		Private Shared ReadOnly playIcon As Bitmap
		Private Shared ReadOnly playIconBright As Bitmap
		Private Shared ReadOnly pauseIcon As Bitmap
		Private Shared ReadOnly pauseIconBright As Bitmap
		Private Shared ReadOnly closeIcon As Bitmap
		Private Shared ReadOnly closeIconBright As Bitmap
		Private Shared ReadOnly restoreIcon As Bitmap
		Private Shared ReadOnly restoreIconBright As Bitmap
		Private Shared ReadOnly volumeOnIcon As Bitmap
		Private Shared ReadOnly volumeOffIcon As Bitmap
		Private Shared ReadOnly volumePopupIcon As Bitmap
		Private Shared ReadOnly volumePopupIconBright As Bitmap
		Private Shared ReadOnly nowPlayingIcon As Bitmap
		Private Shared ReadOnly nowPlayingIconBright As Bitmap
		Private Shared ReadOnly searchIcon As Bitmap
		Private Shared ReadOnly searchIconBright As Bitmap
		Private Shared ReadOnly lastFmLoveIcon As Bitmap
		Private Shared ReadOnly lastFmBanIcon As Bitmap
		Private Shared ReadOnly lastFmBanIconBright As Bitmap
		Private Shared ReadOnly lastFmNotBanIcon As Bitmap
		Private Shared ReadOnly lastFmLoveIconBright As Bitmap
		Private Shared ReadOnly lastFmNotLoveIcon As Bitmap

		''' <summary>
		''' All menu items are created on the first right-click in ShowMainMenu and reused
		''' afterwards.
		''' </summary>
		Private mainContextMenu As MusicBee.Controls.CustomContextMenuStrip
		Private panelLayoutMenuItem As MusicBee.Controls.CustomToolStripMenuItem
		Private narrowLayoutMenuItem, showLastFmLoveMenuItem, showRatingsMenuItem, wideLayoutMenuItem As MusicBee.Controls.CustomToolStripMenuItem
		Private playlistLayoutMenuItem, playlistTrackDetailsMenuItem, playlistAlbumAndTracksMenuItem, playlistTrackWithThumbMenuItem As MusicBee.Controls.CustomToolStripMenuItem
		Private playlistSetFieldsMenuItem, playlistCustomiseMenuItem As MusicBee.Controls.CustomToolStripMenuItem
		Private playlistSearchSeparator As ToolStripSeparator
		Private playlistSearchMenuItem, windowSetingsMenuItem, showLyricsFloatingMenuItem As MusicBee.Controls.CustomToolStripMenuItem
		Private dockNoneMenuItem, dockTaskbarMenuItem, dockTopMenuItem, dockBottomMenuItem, topMostMenuItem As MusicBee.Controls.CustomToolStripMenuItem

		''' <summary>
		''' FixedHeight is set by every RefitControls from GetConfiguredHeight and is read by the
		''' form for its minimum height, docked height and app bar. AlbumPictureMaxSize is
		''' FixedHeight - 2 in wide layout and is not set in narrow layout.
		''' </summary>
		Public FixedHeight, AlbumPictureMaxSize As Integer
		''' <summary>
		''' True shows the buttons and volume slider; False shows the track position text and, in
		''' wide layout, the visualiser.
		''' </summary>
		Public ShowControls As Boolean = False
		Private ReadOnly playerForm As MiniPlayer
		Private ReadOnly progressBar As New MusicBee.Controls.TrackerSurface(Me)
		Private ReadOnly progressBarToolTip As New ToolTip
		Private ReadOnly volumeSlider As New MusicBee.Controls.TrackerSurface(Me)
		Private ReadOnly visualiser As New SpectrumVisualiserRenderer(Me)
		Private ReadOnly resetTimer As New Timer
		Private ReadOnly trackTextPanel As New MusicBee.Controls.Marquee(Me)
		Private ReadOnly starRatingPanel As New StarRating(Me)
		Private trackInfoText As String
		Private narrowLayout As Boolean
		Private volumeSliderSize As Size
		''' <summary>
		''' Nothing while the volume popup is closed; the VolumePopup button uses this to toggle it.
		''' </summary>
		Private volumePopup As MusicBee.Controls.PopupTracker = Nothing
		''' <summary>
		''' Chosen by SetVolumeLevelType from the available width: an inline slider, or a popup
		''' reached through the VolumePopup button.
		''' </summary>
		Private volumeMode As MusicBee.Controls.TrackerMode = MusicBee.Controls.TrackerMode.NoSlide
		''' <summary>
		''' Reallocated in UpdateConfiguration only when AlbumPictureMaxSize grows beyond its width;
		''' a smaller picture reuses the larger bitmap.
		''' </summary>
		Private albumPicture As Win32.GdiBitmap
		''' <summary>
		''' The play state captured when a seek drag starts, so that playback resumes after the drag
		''' only if it was playing.
		''' </summary>
		Private savedPlayState As Media.PlayState = Media.PlayState.Undefined
		Private lastProgressBarToolTipText As String = Nothing
		Private albumPictureSize As Size
		''' <summary>
		''' The two dominant artwork colours, reset to Empty for each new picture;
		''' ResetSpectrumColors falls back to the base colour for an empty entry.
		''' </summary>
		Private albumColors() As Color = {Color.Empty, Color.Empty}
		''' <summary>
		''' Size of "X" in each of the four configured field fonts, measured in UpdateConfiguration;
		''' a field without its own font uses defaultFontSize.
		''' </summary>
		Private fontSize(3) As Size
		Private narrowFont As Font
		Private narrowFontHeight As Integer
		Private defaultFontSize As Size
		Private bottomPadding As Integer
		Private trackPositionTextMaxWidth As Integer
		''' <summary>
		''' Compared with each newly formatted position so that its area is repainted only when the
		''' text changes.
		''' </summary>
		Private trackPositionText As String = ""
		Private trackPositionFg As Color
		Private trackPositionBounds As Rectangle
		Private currentFile As Media.MediaFile
		''' <summary>
		''' The love/ban icon currently drawn; GetLoveRatingImage chooses it again on hover and
		''' whenever the track changes.
		''' </summary>
		Private currentLoveFmIcon As Bitmap
		''' <summary>
		''' While Shift is held, the play button stops playback instead of pausing, and the love
		''' button bans instead of loving.
		''' </summary>
		Private shiftKeyDown As Boolean
		Private volumePopupPanelColors, volumePopupButtonColors As ColorElement
		''' <summary>
		''' Eleven entries, one for each ButtonType value; PaintBuffered and OnMouseMove walk the
		''' array by index.
		''' </summary>
		Private buttons(10) As VirtualControl
		''' <summary>
		''' Set when a press starts on the volume slider, the progress bar or the list button, so
		''' that following mouse moves do not drag the window; mouse up and capture loss clear it.
		''' </summary>
		Private disableDrag As Boolean = False
		''' <summary>
		''' Index of the hovered button, or -1 when none is hovered.
		''' </summary>
		Private lastMouseOverButtonIndex As Integer = -1
		Private isBackgroundDark As Boolean
		''' <summary>
		''' Screen mouse position and window bounds at the press; drag and resize offsets in
		''' OnMouseMove are measured from them.
		''' </summary>
		Private dragStartMousePos As Point
		Private dragStartParentBounds As Rectangle
		Private resizeAnchor As AnchorStyles

		''' <summary>
		''' Builds the shared icons in a plain and a highlight colour; the highlight versions are
		''' recoloured copies, not separately drawn icons.
		''' </summary>
		Shared Sub New()
			ImageGallery.LoadMiniPlayerImages()
			Dim fg As Color = Settings.CurrentTheme.Colors.ModernMiniPlayer.Control.Default.ForeColor
			Dim fgBright As Color = Settings.CurrentTheme.Colors.ModernMiniPlayer.Control.Highlight.ForeColor
			playIcon = ImageGenerator.GetPlayButton(Display.GetDpiScaledSize(20, 20), fg, Nothing)
			playIconBright = ImageGenerator.GetPlayButton(Display.GetDpiScaledSize(20, 20), fgBright, Nothing)
			pauseIcon = ImageGenerator.GetPauseButton(Display.GetDpiScaledSize(20, 20), fg, Nothing)
			pauseIconBright = ImageGenerator.GetPauseButton(Display.GetDpiScaledSize(20, 20), fgBright, Nothing)
			closeIcon = ImagingHelper.RemapColors(ImageGallery.MiniPlayerClose, fg, False)
			closeIconBright = ImagingHelper.RemapColors(ImageGallery.MiniPlayerClose, fgBright, False)
			restoreIcon = ImagingHelper.RemapColors(ImageGallery.MiniPlayerMaximise, fg, False)
			restoreIconBright = ImagingHelper.RemapColors(ImageGallery.MiniPlayerMaximise, fgBright, False)

			volumeOnIcon = New Bitmap(Display.IconSize, Display.IconSize, Imaging.PixelFormat.Format32bppPArgb)
			Using g As Graphics = Graphics.FromImage(volumeOnIcon)
				ImageGenerator.DrawSpeakerIcon(g, New Point(0, 0), fg, True, 1.33F)
			End Using
			volumeOffIcon = New Bitmap(Display.IconSize, Display.IconSize, Imaging.PixelFormat.Format32bppPArgb)
			Using g As Graphics = Graphics.FromImage(volumeOffIcon)
				g.DrawImage(volumeOffIcon, New Point(0, 0))
				ImageGenerator.DrawSpeakerIcon(g, New Point(0, 0), fg, False, 1.33F)
			End Using
			volumePopupIcon = New Bitmap(Display.DpiScaledPx(10), Display.IconSize, Imaging.PixelFormat.Format32bppPArgb)
			Using g As Graphics = Graphics.FromImage(volumePopupIcon)
				' The volume popup arrow is a triangle 8 scaled pixels wide and 4 tall, hanging
				' down from the icon's vertical middle.
				Dim mid As Integer = Display.IconSize \ 2
				Using b As New SolidBrush(fg)
					g.FillPolygon(b, New PointF() {New PointF(1.0F * Display.DpiScale, mid), New PointF(9.0F * Display.DpiScale, mid), New PointF(5.0F * Display.DpiScale, mid + 4.0F * Display.DpiScale)})
				End Using
			End Using
			volumePopupIconBright = ImagingHelper.RemapColors(volumePopupIcon, fgBright, False)
			' Drawn at 16 by 16 as three horizontal lines, then scaled up when the display scale
			' is above 1.
			nowPlayingIcon = New Bitmap(16, 16, Imaging.PixelFormat.Format32bppPArgb)
			Using g As Graphics = Graphics.FromImage(nowPlayingIcon)
				Using p As New Pen(fg, 2)
					g.DrawLine(p, 1, 4, 15, 4)
					g.DrawLine(p, 1, 8, 15, 8)
					g.DrawLine(p, 1, 12, 15, 12)
				End Using
			End Using
			If Display.DpiScale > 1 Then nowPlayingIcon = ImagingHelper.GetScaledDisposableImage(nowPlayingIcon)
			nowPlayingIconBright = ImagingHelper.RemapColors(nowPlayingIcon, fgBright, False)
			searchIcon = ImagingHelper.RemapColors(ImageGallery.MiniPlayerSearch, fg, False)
			searchIconBright = ImagingHelper.RemapColors(ImageGallery.MiniPlayerSearch, fgBright, False)

			Dim lfmFg As Color = Settings.CurrentTheme.Colors.ModernMiniPlayer.Background(0.25)
			Dim lfmFgBright As Color = Settings.CurrentTheme.Colors.ModernMiniPlayer.Background(0.6)
			' A highlight love icon supplied by the gallery is used as it is; without one, the
			' plain icon is recoloured.
			lastFmLoveIcon = ImageGallery.MiniPlayerLastFmLove
			If ImageGallery.MiniPlayerLastFmLoveBright IsNot Nothing Then
				lastFmLoveIconBright = ImageGallery.MiniPlayerLastFmLoveBright
			Else
				lastFmLoveIconBright = ImagingHelper.RemapColors(ImageGallery.MiniPlayerLastFmLove, lfmFgBright, False)
			End If
			' The not-loved icon is recoloured only when the gallery's icon is not customised.
			If ImageGallery.MiniPlayerLastFmNotLoveCustomised Then
				lastFmNotLoveIcon = ImageGallery.MiniPlayerLastFmNotLove
			Else
				lastFmNotLoveIcon = ImagingHelper.RemapColors(ImageGallery.MiniPlayerLastFmNotLove, lfmFg, False)
			End If
			lastFmBanIcon = ImageGallery.MiniPlayerLastFmBan
			lastFmBanIconBright = ImagingHelper.RemapColors(ImageGallery.MiniPlayerLastFmBan, lfmFgBright, False)
			lastFmNotBanIcon = ImagingHelper.RemapColors(ImageGallery.MiniPlayerLastFmNotBan, lfmFg, False)
		End Sub

		''' <summary>
		''' Builds the controls and icons that depend on the layout chosen at construction, then
		''' subscribes to player events.
		''' </summary>
		Sub New(playerForm As MiniPlayer)
			Me.playerForm = playerForm
			SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque Or ControlStyles.UserPaint, True)
			narrowLayout = Settings.PanelConfiguration.MiniPlayer.EffectiveNarrowLayout

			If Not narrowLayout Then narrowFont = Fonts.Small Else narrowFont = If(Settings.PanelConfiguration.MiniPlayer.NarrowLayoutFont, Fonts.Small2)
			' The sample string sets the width reserved for the position text and the narrow text
			' height; a position drawn wider than the sample is clipped when painted.
			Dim sizeTest As Size = TextRendering.MeasureText("99:99/ -99:99", narrowFont)
			narrowFontHeight = sizeTest.Height
			trackPositionTextMaxWidth = sizeTest.Width
			trackTextPanel.Visible = narrowLayout
			' The marquee scrolls only when scrolling is enabled and playback has started;
			' PlayManager_PlayStateChanged keeps this in step.
			trackTextPanel.Active = Settings.PanelConfiguration.MiniPlayer.TextScroll AndAlso Media.Player.PlayHasStarted

			visualiser.ShowBarWhenStopped = False
			visualiser.Visible = False

			' Every button starts enabled; SetPlayButtonsState below then sets the previous and
			' next buttons from the play queue.
			For i As Integer = 0 To buttons.Length - 1
				buttons(i).Enabled = True
			Next
			' Previous and Next get plain, disabled and highlight icons; the other buttons pass
			' Nothing for disabled because they are never disabled.
			With buttons(ButtonType.PlayPrev)
				.SetIcons(ImageGenerator.GetPlayPreviousButton(Display.GetDpiScaledSize(16, 16), Settings.CurrentTheme.Colors.ModernMiniPlayer.Control.Default.ForeColor, Nothing), ImageGenerator.GetPlayPreviousButton(Display.GetDpiScaledSize(16, 16), Settings.CurrentTheme.Colors.ModernMiniPlayer.Control.Disabled.ForeColor, Nothing), ImageGenerator.GetPlayPreviousButton(Display.GetDpiScaledSize(16, 16), Settings.CurrentTheme.Colors.ModernMiniPlayer.Control.Highlight.ForeColor, Nothing))
			End With
			buttons(ButtonType.PlayPause).SetIcons(playIcon, Nothing, playIconBright)
			With buttons(ButtonType.PlayNext)
				.SetIcons(ImageGenerator.GetPlayNextButton(Display.GetDpiScaledSize(16, 16), Settings.CurrentTheme.Colors.ModernMiniPlayer.Control.Default.ForeColor, Nothing), ImageGenerator.GetPlayNextButton(Display.GetDpiScaledSize(16, 16), Settings.CurrentTheme.Colors.ModernMiniPlayer.Control.Disabled.ForeColor, Nothing), ImageGenerator.GetPlayNextButton(Display.GetDpiScaledSize(16, 16), Settings.CurrentTheme.Colors.ModernMiniPlayer.Control.Highlight.ForeColor, Nothing))
			End With
			' Volume uses the same icon for plain and highlight, so hovering does not change its
			' look.
			buttons(ButtonType.Volume).SetIcons(volumeOnIcon, Nothing, volumeOnIcon)
			buttons(ButtonType.VolumePopup).SetIcons(volumePopupIcon, Nothing, volumePopupIconBright)
			buttons(ButtonType.Search).SetIcons(searchIcon, Nothing, searchIconBright)
			buttons(ButtonType.PlayingTracks).SetIcons(nowPlayingIcon, Nothing, nowPlayingIconBright)
			buttons(ButtonType.Close).SetIcons(closeIcon, Nothing, closeIconBright)
			buttons(ButtonType.Restore).SetIcons(restoreIcon, Nothing, restoreIconBright)

			isBackgroundDark = ColorElement.IsColorDark(Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.BackColor)
			' The slider colour blends the control foreground with the background, taken from the
			' player background in narrow layout and the mini player background in wide layout.
			Dim sliderColor As Color = ColorElement.GetMidColor(Settings.CurrentTheme.Colors.ModernMiniPlayer.Control.Default.ForeColor, If(narrowLayout, Settings.CurrentTheme.Colors.Player.Background.BackColor, Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.BackColor), 0.25)
			volumeSlider.FillColor = sliderColor
			volumeSlider.Button = New Bitmap(Display.DpiScaledPx(8), Display.DpiScaledPx(4), Imaging.PixelFormat.Format32bppPArgb)
			Using g As Graphics = Graphics.FromImage(volumeSlider.Button)
				g.Clear(Settings.CurrentTheme.Colors.ModernMiniPlayer.Control.Default.ForeColor)
			End Using
			volumeSlider.LeftFillBrush = New SolidBrush(sliderColor)
			volumePopupPanelColors = Settings.CurrentTheme.Colors.ModernMiniPlayer.Background
			volumePopupPanelColors.ForeColor = sliderColor
			volumePopupButtonColors = Settings.CurrentTheme.Colors.ModernMiniPlayer.Control.Default
			' A theme without a button back colour falls back to the foreground, so the popup
			' thumb stays visible.
			If volumePopupButtonColors.BackColor.IsEmpty Then volumePopupButtonColors.BackColor = volumePopupButtonColors.ForeColor

			progressBar.Button = New Bitmap(Display.DpiScaledPx(8), Display.DpiScaledPx(6), Imaging.PixelFormat.Format32bppPArgb)
			' Narrow layout takes its progress bar and rating colours from the player and narrow
			' display colours; wide layout takes them from the mini player theme.
			If narrowLayout Then
				trackPositionFg = Settings.CurrentTheme.Colors.NarrowMiniPlayerDisplay.ForeColor
				progressBar.LeftFillBrush = New SolidBrush(Settings.CurrentTheme.Colors.Player.ProgressBar.BorderColor)
				progressBar.BufferingColors.BackColor = Settings.CurrentTheme.Colors.Player.ProgressBar.BackColor
				progressBar.BufferingColors.ForeColor = Settings.CurrentTheme.Colors.Player.ProgressBar.BorderColor
				progressBar.FillColor = ColorElement.GetBrightnessAdjustedColor(Settings.CurrentTheme.Colors.Player.Background.BackColor, 0.08F)
				Using g As Graphics = Graphics.FromImage(progressBar.Button)
					g.Clear(progressBar.FillColor)
				End Using
				trackTextPanel.SetConfiguration(Settings.CurrentTheme.Colors.NarrowMiniPlayerDisplay.BackColor, Settings.CurrentTheme.Colors.NarrowMiniPlayerDisplay.ForeColor, narrowFont)
				starRatingPanel.Colors.ForeColor = Settings.CurrentTheme.Colors.NarrowMiniPlayerDisplay(0.55)
				starRatingPanel.Colors.ForeColor2 = Settings.CurrentTheme.Colors.NarrowMiniPlayerDisplay(0.12)
			Else
				trackPositionFg = Settings.CurrentTheme.Colors.ModernMiniPlayer.Background(If(Not isBackgroundDark, 0.55, 0.75))
				progressBar.LeftFillBrush = New SolidBrush(If(Settings.CurrentTheme.Colors.ModernMiniPlayer.ProgressBar.ForeColor.IsEmpty, Settings.CurrentTheme.Colors.ModernMiniPlayer.ProgressBar.BorderColor, Settings.CurrentTheme.Colors.ModernMiniPlayer.ProgressBar.ForeColor))
				progressBar.BufferingColors.BackColor = Settings.CurrentTheme.Colors.ModernMiniPlayer.ProgressBar.BackColor
				progressBar.BufferingColors.ForeColor = Settings.CurrentTheme.Colors.ModernMiniPlayer.ProgressBar.BorderColor
				progressBar.FillColor = Settings.CurrentTheme.Colors.ModernMiniPlayer.ProgressBar.BackColor
				Using g As Graphics = Graphics.FromImage(progressBar.Button)
					g.Clear(Settings.CurrentTheme.Colors.ModernMiniPlayer.ProgressButton.ForeColor)
				End Using
				starRatingPanel.Colors.ForeColor = Settings.CurrentTheme.Colors.ModernMiniPlayer.Background(0.55)
				starRatingPanel.Colors.ForeColor2 = Settings.CurrentTheme.Colors.ModernMiniPlayer.Background(0.12)
			End If
			AddHandler starRatingPanel.ValueChanged, AddressOf starRatingPanel_ValueChanged

			SetPlayButtonsState()
			resetTimer.Interval = 2000
			AddHandler resetTimer.Tick, AddressOf resetTimer_Tick
			AddHandler progressBar.BeforeButtonJump, AddressOf progressBar_BeforeButtonJump
			AddHandler progressBar.ValueChanged, AddressOf progressBar_ValueChanged
			AddHandler progressBar.AfterButtonJump, AddressOf progressBar_AfterButtonJump
			AddHandler volumeSlider.ValueChanged, AddressOf volumeSlider_ValueChanged
			' Each subscription here has a matching RemoveHandler in Dispose, and the two lists
			' must be kept in step.
			AddHandler Media.PlayManager.Ready, AddressOf PlayManager_Ready
			AddHandler Media.PlayManager.PlaylistChanged, AddressOf PlayManager_PlaylistChanged
			AddHandler Media.PlayManager.PlayStateChanged, AddressOf PlayManager_PlayStateChanged
			AddHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_PlayStarted
			' Stream metadata changes go to the same handler as a new track, so a stream's
			' changing title is shown like a track change.
			AddHandler Media.PlayManager.StreamMetadataChanged, AddressOf PlayManager_PlayStarted
			AddHandler Media.Player.BufferingStart, AddressOf Player_BufferingStart
			AddHandler Media.Player.BufferingEnd, AddressOf Player_BufferingEnd
			AddHandler Media.Player.PositionChanged, AddressOf Player_PositionChanged
			AddHandler Media.PlayManager.ShuffleEnabledChanged, AddressOf PlayManager_ShuffleEnabledChanged
			AddHandler Media.Player.VolumeMuteChanged, AddressOf Player_VolumeMuteChanged
			AddHandler Media.Player.VolumeLevelChanged, AddressOf Player_VolumeLevelChanged
			AddHandler Media.AlbumArtworkManager.NowPlaying.PictureRotated, AddressOf AlbumArtworkManager_PictureRotated
			AddHandler KeyboardHandler.ShiftKeyChanged, AddressOf KeyboardHandler_ShiftKeyChanged
		End Sub

		''' <summary>
		''' Unsubscribes first, so the shared player objects stop calling into this panel once it is
		''' disposed.
		''' </summary>
		Protected Overrides Sub Dispose(disposing As Boolean)
			RemoveHandler Media.PlayManager.PlaylistChanged, AddressOf PlayManager_PlaylistChanged
			RemoveHandler Media.PlayManager.PlayStateChanged, AddressOf PlayManager_PlayStateChanged
			RemoveHandler Media.PlayManager.Ready, AddressOf PlayManager_Ready
			RemoveHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_PlayStarted
			RemoveHandler Media.PlayManager.StreamMetadataChanged, AddressOf PlayManager_PlayStarted
			RemoveHandler Media.Player.BufferingStart, AddressOf Player_BufferingStart
			RemoveHandler Media.Player.BufferingEnd, AddressOf Player_BufferingEnd
			RemoveHandler Media.Player.PositionChanged, AddressOf Player_PositionChanged
			RemoveHandler Media.PlayManager.ShuffleEnabledChanged, AddressOf PlayManager_ShuffleEnabledChanged
			RemoveHandler Media.Player.VolumeMuteChanged, AddressOf Player_VolumeMuteChanged
			RemoveHandler Media.Player.VolumeLevelChanged, AddressOf Player_VolumeLevelChanged
			RemoveHandler Media.AlbumArtworkManager.NowPlaying.PictureRotated, AddressOf AlbumArtworkManager_PictureRotated
			RemoveHandler KeyboardHandler.ShiftKeyChanged, AddressOf KeyboardHandler_ShiftKeyChanged

			resetTimer.Dispose()
			progressBar.Dispose()
			progressBarToolTip.Dispose()
			trackTextPanel.Dispose()
			visualiser.Dispose()
			volumeSlider.Dispose()
			' The popup and the context menu may never have been created, so both are checked
			' before disposing.
			If volumePopup IsNot Nothing Then volumePopup.Dispose()
			If mainContextMenu IsNot Nothing Then mainContextMenu.Dispose()
			MyBase.Dispose(disposing)
		End Sub

		''' <summary>
		''' Re-applies theme colours, font measurements, control visibility and layout, then reloads
		''' the current track if the player is ready.
		''' </summary>
		Public Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)
			isInitialised = True
			If Not narrowLayout Then
				BackColor = Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.BackColor
				ForeColor = Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.ForeColor
				Using g As Graphics = CreateGraphics()
					' Measures "X" without padding in the default font and in each field font;
					' PaintBuffered and RefitControls compare these widths to line up fields and
					' size the visualiser.
					defaultFontSize = TextRenderer.MeasureText(g, "X", Fonts.Default, Size.Empty, TextFormatFlags.NoPadding)
					For i As Integer = 0 To 3
						fontSize(i) = If(Settings.PanelConfiguration.MiniPlayer.Fonts(i) Is Nothing, defaultFontSize, TextRenderer.MeasureText(g, "X", Settings.PanelConfiguration.MiniPlayer.Fonts(i), Size.Empty, TextFormatFlags.NoPadding))
					Next
				End Using
				If Settings.PanelConfiguration.MiniPlayer.Fonts(0) Is Nothing Then
					bottomPadding = 0
				Else
					' Half of the excess height of the first field's font over the default font: a
					' 21-pixel font against a 15-pixel default adds 3.
					bottomPadding = If(Settings.PanelConfiguration.MiniPlayer.Fonts(0).Height <= Display.DefaultFontHeight, 0, (Settings.PanelConfiguration.MiniPlayer.Fonts(0).Height - Display.DefaultFontHeight) \ 2)
				End If
			End If
			' Controls are shown while docked or before playback starts; otherwise the track
			' information is shown.
			ShowControls = Settings.PanelConfiguration.MiniPlayer.Dock <> DockStyle.None OrElse Not Media.Player.PlayHasStarted
			buttons(ButtonType.Rating).Visible = Settings.PanelConfiguration.MiniPlayer.ShowRating
			buttons(ButtonType.Love).Visible = Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove
			RefitControls()
			volumeSlider.Value = Media.Player.Volume
			If Not narrowLayout Then
				' The album bitmap is replaced only when it has become too small.
				If AlbumPictureMaxSize > albumPicture.Width Then
					albumPicture.Dispose()
					albumPicture = New Win32.GdiBitmap(New Size(AlbumPictureMaxSize, AlbumPictureMaxSize))
				End If
				visualiser.Visible = Settings.PanelConfiguration.MiniPlayer.ShowVisualiser AndAlso Not ShowControls
				If Settings.PanelConfiguration.MiniPlayer.ShowVisualiser Then
					visualiser.BackgroundColors = Settings.CurrentTheme.Colors.ModernMiniPlayer.Background
					' For a vertical background gradient, the visualiser's background is sampled
					' at the fractions of the panel height where its top and bottom lie, so it
					' blends into the panel. A top at 20 in a 60-pixel panel gives (20 - 0.5) / 60
					' ≈ 0.325.
					If visualiser.BackgroundColors.BackColorBlendStyle <> LinearGradientMode.Horizontal Then
						visualiser.BackgroundColors.BackColor = ColorElement.GetMidColor(Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.BackColor2, Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.BackColor, (CDbl(visualiser.Bounds.Top) - 0.5) / ClientRectangle.Height)
						visualiser.BackgroundColors.BackColor2 = ColorElement.GetMidColor(Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.BackColor2, Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.BackColor, CDbl(visualiser.Bounds.Bottom) / CDbl(ClientRectangle.Height))
					End If
					visualiser.BackgroundColors.BorderColor = Color.Empty
					ResetSpectrumColors()
					visualiser.SetFillBackground()
				End If
			End If
			If Media.PlayManager.IsReady Then SetCurrentTrackInformation(Media.Player.CurrentMedia)
		End Sub

		Public Sub RefreshFiles(files As IList(Of Media.MediaFile), updatedField As Media.TagCode)
			' Passing Nothing refreshes unconditionally; otherwise only a list that contains the
			' playing file causes a refresh.
			Dim currentFile As Media.MediaFile = Media.Player.CurrentMedia
			If files Is Nothing OrElse Media.FileHelper.IndexOfFile(files, currentFile) <> -1 Then
				SetCurrentTrackInformation(currentFile)
				Invalidate()
			End If
		End Sub

		Protected Overrides Sub OnLayoutSizeChanged()
			' Resizes before UpdateConfiguration has run are ignored.
			If isInitialised Then RefitControls()
		End Sub

		''' <summary>
		''' Places every button, slider and text area for the current width, layout and visibility
		''' settings, and recomputes FixedHeight.
		''' </summary>
		Private Sub RefitControls()
			FixedHeight = GetConfiguredHeight()
			Dim x As Integer
			Dim y As Integer
			If narrowLayout Then
				' Narrow layout runs left to right from x = 10: previous, play/pause one pixel
				' higher and larger, next, then the volume block.
				x = Display.DpiScaledPx(10)
				y = (FixedHeight - Display.IconSize) \ 2
				buttons(ButtonType.PlayPrev).Bounds = New Rectangle(x, y, Display.DpiScaledPx(18), Display.IconSize)
				x += Display.DpiScaledPx(24)
				buttons(ButtonType.PlayPause).Bounds = New Rectangle(x, y - Display.DpiScaledPx(1), Display.DpiScaledPx(18), Display.DpiScaledPx(18))
				x += Display.DpiScaledPx(28)
				buttons(ButtonType.PlayNext).Bounds = New Rectangle(x, y, Display.DpiScaledPx(18), Display.IconSize)

				' Called before the volume placement below so that slider visibility and
				' volumeMode are current.
				SetVolumeLevelType()
				volumeSliderSize = New Size(Display.DpiScaledPx(52), Display.DpiScaledPx(4))
				x += Display.DpiScaledPx(34)
				buttons(ButtonType.Volume).Bounds = New Rectangle(x, y, Display.IconSize, Display.IconSize)
				buttons(ButtonType.VolumePopup).Bounds = New Rectangle(buttons(ButtonType.Volume).Right + Display.DpiScaledPx(1), y, Display.DpiScaledPx(10), Display.IconSize)
				volumeSlider.Bounds = New Rectangle(New Point(buttons(ButtonType.Volume).Right + Display.DpiScaledPx(3), y + ((Display.IconSize - Display.DpiScaledPx(4)) \ 2)), volumeSliderSize)

				' Restore and Close sit in the top-right corner; Search and PlayingTracks are
				' placed to their left, further down.
				buttons(ButtonType.Restore).Bounds = New Rectangle(Width - Display.DpiScaledPx(30), Display.DpiScaledPx(3), Display.DpiScaledPx(10), Display.DpiScaledPx(10))
				buttons(ButtonType.Close).Bounds = New Rectangle(Width - Display.DpiScaledPx(16), Display.DpiScaledPx(3), Display.DpiScaledPx(10), Display.DpiScaledPx(10))
				buttons(ButtonType.Search).Bounds = New Rectangle(Width - Display.DpiScaledPx(57), (FixedHeight - Display.DpiScaledPx(4) - Display.IconSize) \ 2, Display.IconSize, Display.IconSize)
				x = buttons(ButtonType.Search).Bounds.Left
				x -= Display.DpiScaledPx(10) + Display.IconSize
				y = buttons(ButtonType.Search).Top
				buttons(ButtonType.PlayingTracks).Bounds = New Rectangle(x, y + 1, Display.IconSize, Display.IconSize)

				' The progress bar and text start at DPI-scaled 140, moved 47 further right when
				' the inline slider is visible, and run to the right edge.
				x = Display.GetDpiScaledWidth(140)
				If volumeMode <> MusicBee.Controls.TrackerMode.Popup Then x += Display.DpiScaledPx(47)
				progressBar.Bounds = New Rectangle(x, FixedHeight - 1 - Display.DpiScaledPx(4), Width - x - 1, Display.DpiScaledPx(4))

				' With controls shown, the text stops 101 pixels before the right edge, clear of
				' the button area that PaintBuffered fills 100 pixels wide; the position text's
				' width and a small gap are also reserved.
				Dim textRect As New Rectangle(x + Display.DpiScaledPx(2), Display.DpiScaledPx(4), (If(ShowControls, (Width - 1 - Display.DpiScaledPx(101)) - x, progressBar.Bounds.Width - Display.DpiScaledPx(5))) - trackPositionTextMaxWidth - Display.DpiScaledPx(4), narrowFontHeight)
				x = 0
				' Space for love and rating is reserved in front of the marquee: IconSize, 2
				' between them, the star width, then 2 + 5 after.
				If Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove Then
					x += Display.IconSize
					If Settings.PanelConfiguration.MiniPlayer.ShowRating Then x += Display.DpiScaledPx(2)
				End If
				If Settings.PanelConfiguration.MiniPlayer.ShowRating Then x += StarRating.FixedSize.Width
				If Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove OrElse Settings.PanelConfiguration.MiniPlayer.ShowRating Then x += Display.DpiScaledPx(2) + Display.DpiScaledPx(5)
				trackTextPanel.RefitControls(New Rectangle(textRect.X + x, textRect.Y, textRect.Width - x, textRect.Height))

				x = textRect.X + Display.DpiScaledPx(2)
				' Love and rating are centred on the narrow text line; the love icon is raised by
				' 2.
				y = Display.DpiScaledPx(5) + (narrowFontHeight - StarRating.FixedSize.Height) \ 2
				If Not Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove Then
					buttons(ButtonType.Love).Bounds = Rectangle.Empty
				Else
					buttons(ButtonType.Love).Bounds = New Rectangle(x, y - Display.DpiScaledPx(2), Display.IconSize, Display.IconSize)
					x += Display.IconSize
					If Settings.PanelConfiguration.MiniPlayer.ShowRating Then x += Display.DpiScaledPx(2)
				End If
				If Not Settings.PanelConfiguration.MiniPlayer.ShowRating Then
					buttons(ButtonType.Rating).Bounds = Rectangle.Empty
				Else
					buttons(ButtonType.Rating).Bounds = New Rectangle(New Point(x, y), StarRating.FixedSize)
				End If

				trackPositionBounds = New Rectangle(textRect.Right + Display.DpiScaledPx(3), textRect.Y, trackPositionTextMaxWidth, textRect.Height)
			Else
				' Wide layout: a square album picture fills the left edge, one pixel inset, and
				' the progress bar runs along the bottom from its right edge.
				AlbumPictureMaxSize = FixedHeight - 2
				progressBar.Bounds = New Rectangle(1 + AlbumPictureMaxSize,
				  FixedHeight - 1 - Display.DpiScaledPx(6), Width - 2 - AlbumPictureMaxSize, Display.DpiScaledPx(6))

				If Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove OrElse Settings.PanelConfiguration.MiniPlayer.ShowRating Then
					x = AlbumPictureMaxSize + Display.DpiScaledPx(5)
					' Love and rating go below the text fields, at the combined field height that
					' GetConfiguredHeight returns for text fields only.
					y = GetConfiguredHeight(True)
					If Not Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove Then
						buttons(ButtonType.Love).Bounds = Rectangle.Empty
					Else
						buttons(ButtonType.Love).Bounds = New Rectangle(x, y, Display.IconSize, Display.IconSize)
						x += Display.DpiScaledPx(18)
					End If
					If Not Settings.PanelConfiguration.MiniPlayer.ShowRating Then
						buttons(ButtonType.Rating).Bounds = Rectangle.Empty
					Else
						buttons(ButtonType.Rating).Bounds = New Rectangle(New Point(x + Display.DpiScaledPx(2), y + Display.DpiScaledPx(2)), StarRating.FixedSize)
					End If
				End If

				buttons(ButtonType.Restore).Bounds = New Rectangle(Width - Display.DpiScaledPx(32), Display.DpiScaledPx(5), Display.DpiScaledPx(10), Display.DpiScaledPx(10))
				buttons(ButtonType.Close).Bounds = New Rectangle(Width - Display.DpiScaledPx(17), Display.DpiScaledPx(5), Display.DpiScaledPx(10), Display.DpiScaledPx(10))
				' Search is centred between the top 10 pixels and the progress bar; the other
				' buttons are then placed leftwards from it.
				buttons(ButtonType.Search).Bounds = New Rectangle(Width - Display.DpiScaledPx(60), Display.DpiScaledPx(10) + ((FixedHeight - Display.DpiScaledPx(10) - Display.DpiScaledPx(6) - Display.IconSize) \ 2), Display.IconSize, Display.IconSize)
				x = buttons(ButtonType.Search).Bounds.Left
				x -= Display.DpiScaledPx(10) + Display.IconSize
				y = buttons(ButtonType.Search).Top
				buttons(ButtonType.PlayingTracks).Bounds = New Rectangle(x, y, Display.IconSize, Display.IconSize)

				' Called after PlayingTracks is placed, because GetAvailableTextDisplayWidth,
				' which SetVolumeLevelType uses, measures from that button's left edge.
				SetVolumeLevelType()
				volumeSliderSize = New Size(Display.DpiScaledPx(52), Display.DpiScaledPx(4))
				x -= Display.DpiScaledPx(21) + Display.IconSize
				If volumeMode <> MusicBee.Controls.TrackerMode.Popup Then x -= Display.DpiScaledPx(49)
				buttons(ButtonType.Volume).Bounds = New Rectangle(x, y, Display.IconSize, Display.IconSize)
				buttons(ButtonType.VolumePopup).Bounds = New Rectangle(buttons(ButtonType.Volume).Right + Display.DpiScaledPx(1), y, Display.DpiScaledPx(10), Display.IconSize)
				volumeSlider.Bounds = New Rectangle(New Point(buttons(ButtonType.Volume).Right + Display.DpiScaledPx(3), y + ((Display.IconSize - Display.DpiScaledPx(4)) \ 2)), volumeSliderSize)

				' When the text has room or love/rating is shown, the transport buttons sit just
				' left of the volume block; otherwise they are shifted left by half of avail + 36
				' to share the remaining space.
				Dim avail As Integer = GetAvailableTextDisplayWidth(volumeMode)
				If avail >= Display.DpiScaledPx(100) OrElse Settings.PanelConfiguration.MiniPlayer.ShowRating OrElse Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove Then
					x -= Display.DpiScaledPx(30) + Display.DpiScaledPx(26)
				Else
					x -= ((avail + Display.DpiScaledPx(36)) \ 2) + (Display.DpiScaledPx(6) + Display.DpiScaledPx(26))
				End If

				buttons(ButtonType.PlayNext).Bounds = New Rectangle(x, y, Display.DpiScaledPx(18), Display.IconSize)
				x -= Display.DpiScaledPx(36)
				buttons(ButtonType.PlayPause).Bounds = New Rectangle(x, y - Display.DpiScaledPx(1), Display.DpiScaledPx(18), Display.DpiScaledPx(18))
				x -= Display.DpiScaledPx(32)
				buttons(ButtonType.PlayPrev).Bounds = New Rectangle(x, y, Display.DpiScaledPx(18), Display.IconSize)

				' The position text goes top-right when the visualiser occupies the lower right,
				' otherwise at the bottom right just above the progress bar.
				trackPositionBounds = New Rectangle(Width - trackPositionTextMaxWidth - Display.DpiScaledPx(3), If(Settings.PanelConfiguration.MiniPlayer.ShowVisualiser, Display.DpiScaledPx(4), FixedHeight - Display.DpiScaledPx(7) - Display.SmallFontHeight - Display.DpiScaledPx(2)), trackPositionTextMaxWidth, Display.SmallFontHeight)
				If Settings.PanelConfiguration.MiniPlayer.ShowVisualiser Then
					avail = Width - AlbumPictureMaxSize - Display.DpiScaledPx(10)
					Dim visualiserWidth As Integer
					' Under DPI-scaled 300 of free width the visualiser gets 40% of it. Otherwise
					' it gets 95% of the width left after 180 pixels of text, and fonts wider than
					' the default take more of that space.
					If avail < Display.GetDpiScaledWidth(300) Then
						visualiserWidth = (avail * 40) \ 100
					Else
						avail -= Display.GetDpiScaledWidth(180)
						Dim max As Integer = defaultFontSize.Width
						For i As Integer = 0 To 3
							If fontSize(i).Width > max Then max = fontSize(i).Width
						Next
						If max > defaultFontSize.Width Then
							' Example: a default "X" width of 8 and a widest field width of 12
							' give 120 × 8 / 12 = 80, so 40 is taken off.
							avail += (CInt(120.0 * (CDbl(defaultFontSize.Width) / CDbl(max))) - 120)
						End If
						visualiserWidth = (avail * 95) \ 100
						avail = Width - AlbumPictureMaxSize - Display.DpiScaledPx(10) - visualiserWidth
						' If the visualiser would be wider than what remains for text, it gives
						' back half the difference. With 600 free: 420 × 95% = 399, 201 left, 399
						' - 99 = 300. Its width never drops below 50.
						If visualiserWidth > avail Then visualiserWidth -= (visualiserWidth - avail) \ 2
						If visualiserWidth < Display.DpiScaledPx(50) Then visualiserWidth = Display.DpiScaledPx(50)
					End If
					visualiser.Bounds = New Rectangle(Width - visualiserWidth - Display.DpiScaledPx(6), trackPositionBounds.Bottom, visualiserWidth, FixedHeight - Display.DpiScaledPx(10) - trackPositionBounds.Bottom)
				End If

			End If
			' The star control follows the rating button's bounds, which are empty when the rating
			' is hidden.
			starRatingPanel.Bounds = buttons(ButtonType.Rating).Bounds
		End Sub

		''' <summary>
		''' Returns the panel height for the current layout and fonts; with textFieldsOnly it
		''' returns only the padding plus the text field heights.
		''' </summary>
		Public Function GetConfiguredHeight(Optional ByVal textFieldsOnly As Boolean = False) As Integer
			If narrowLayout Then
				Dim configuredHeight As Integer = Display.DpiScaledPx(26)
				' Narrow: 26 or DPI-scaled 26, whichever is larger, grown by how much the narrow
				' font exceeds 15 pixels; a 19-pixel font gives 30.
				Dim fontHeight As Integer = narrowFontHeight - 15
				If (26 + fontHeight) > configuredHeight Then configuredHeight = 26 + fontHeight
				Return configuredHeight
			End If
			Dim displayHeight As Integer = Display.DpiScaledPx(4)
			For i As Integer = 0 To 3
				' Wide: each field in use adds the height of its font. Three 15-pixel fields give
				' 4 + 45 = 49, which is the textFieldsOnly result.
				If Settings.PanelConfiguration.MiniPlayer.Fields(i) <> 0 Then displayHeight += fontSize(i).Height
			Next
			If textFieldsOnly Then
				Return displayHeight
			End If
			If Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove OrElse Settings.PanelConfiguration.MiniPlayer.ShowRating Then
				displayHeight += Display.IconSize
			End If
			' Continuing the example: with a 16-pixel love/rating row, 49 + 16 + 4 + 0 + 6 = 75;
			' the result is never below DPI-scaled 50.
			displayHeight += Display.DpiScaledPx(4) + bottomPadding + Display.DpiScaledPx(6)
			Return If(displayHeight < Display.DpiScaledPx(50), Display.DpiScaledPx(50), displayHeight)
		End Function

		Private Sub SetVolumeLevelType()
			If narrowLayout Then
				' Narrow layout uses the popup below DPI-scaled 600 of width left after love and
				' rating; the slider and the popup button are never both visible.
				Dim avail As Integer = Width
				If Settings.PanelConfiguration.MiniPlayer.ShowRating Then avail -= StarRating.FixedSize.Width - Display.DpiScaledPx(6)
				If Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove Then avail -= Display.DpiScaledPx(22)
				volumeMode = If(avail < Display.GetDpiScaledWidth(600), MusicBee.Controls.TrackerMode.Popup, MusicBee.Controls.TrackerMode.BarSlideFatNoFill)
				volumeSlider.Visible = (volumeMode <> MusicBee.Controls.TrackerMode.Popup)
				buttons(ButtonType.VolumePopup).Visible = (volumeMode = MusicBee.Controls.TrackerMode.Popup)
			Else
				Dim avail As Integer = GetAvailableTextDisplayWidth(MusicBee.Controls.TrackerMode.BarSlideFatNoFill)
				' Wide layout uses the popup when the text would have negative width with an
				' inline slider, or less than 100 while love or rating is shown.
				volumeMode = If(avail < 0 OrElse (avail < Display.DpiScaledPx(100) AndAlso (Settings.PanelConfiguration.MiniPlayer.ShowRating OrElse Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove)), MusicBee.Controls.TrackerMode.Popup, MusicBee.Controls.TrackerMode.BarSlideFatNoFill)
				volumeSlider.Visible = (volumeMode <> MusicBee.Controls.TrackerMode.Popup)
				buttons(ButtonType.VolumePopup).Visible = (volumeMode = MusicBee.Controls.TrackerMode.Popup)

			End If
		End Sub

		Protected Overrides Sub OnPaint(e As PaintEventArgs)
			' Paints through the shared drawing buffer and copies the result to the screen in one
			' step.
			Win32.drawingBuffer.Render(e.Graphics, Sub(g As Graphics) PaintBuffered(g, e), ClientRectangle, e.ClipRectangle)
		End Sub

		Private Sub PaintBuffered(g As Graphics, e As PaintEventArgs)
			If narrowLayout Then
				' The narrow display colour covers the clip; the player background then covers the
				' left control block up to the progress bar, and the right button area when
				' controls are shown.
				Settings.CurrentTheme.Colors.NarrowMiniPlayerDisplay.FillRectangle(g, e.ClipRectangle)

				Dim area As New Rectangle(0, 0, progressBar.Bounds.Left, Me.Height)
				If area.IntersectsWith(e.ClipRectangle) Then Settings.CurrentTheme.Colors.Player.Background.FillRectangle(g, area)

				If ShowControls Then
					area = New Rectangle(Me.Width - 1 - Display.DpiScaledPx(100), 0, Display.DpiScaledPx(100), Me.Height)
					If area.IntersectsWith(e.ClipRectangle) Then Settings.CurrentTheme.Colors.Player.Background.FillRectangle(g, area)
				End If

				If currentFile IsNot Nothing Then
					' Indices 2 to 6 (previous through volume popup) are drawn on every paint; 7
					' to 10 (list, search, restore, close) only with controls shown. Love and
					' rating are drawn separately.
					For i As Integer = 2 To If(ShowControls, 10, 6)
						If buttons(i).Visible AndAlso buttons(i).Bounds.IntersectsWith(e.ClipRectangle) Then
							Dim highlight As Boolean = (lastMouseOverButtonIndex = i)
							g.DrawImage(DirectCast(buttons(i)(highlight), Bitmap), buttons(i).Location)
						End If
					Next
					If Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove AndAlso buttons(ButtonType.Love).Bounds.IntersectsWith(e.ClipRectangle) Then g.DrawImage(currentLoveFmIcon, buttons(ButtonType.Love).Location)
					' Ratings are stored from 0 to 100 and drawn as stars after dividing by 20: a
					' stored 60 shows 3 stars.
					If Settings.PanelConfiguration.MiniPlayer.ShowRating AndAlso buttons(ButtonType.Rating).Bounds.IntersectsWith(e.ClipRectangle) Then starRatingPanel.DrawStars(g, currentFile.Rating / 20, -1, True)
					trackTextPanel.DrawText(g, e.ClipRectangle)
					If trackPositionBounds.IntersectsWith(e.ClipRectangle) Then TextRendering.DrawText(g, trackPositionText, narrowFont, trackPositionFg, trackPositionBounds, ContentAlignment.MiddleRight, TextPaddingStyle.Standard, TextTrimStyle.Clip)
				End If
				If volumeMode <> MusicBee.Controls.TrackerMode.Popup AndAlso volumeSlider.Bounds.IntersectsWith(e.ClipRectangle) Then volumeSlider.DrawBar(g, Rectangle.Empty, Single.MinValue)
				Using p As New Pen(ColorElement.GetMidColor(Settings.CurrentTheme.Colors.Player.Background.BackColor, Settings.CurrentTheme.Colors.Player.Control.Default.ForeColor, 0.75))
					g.DrawRectangle(p, 0, 0, Me.Width - 1, Me.Height - 1)
				End Using
			Else
				Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.FillRectangle(g, ClientRectangle)

				Dim displayPanelArea As Rectangle = GetDisplayPanelArea()

				' With no current media, a title message is drawn over the text area stretched
				' across the album space.
				If Media.Player.CurrentMedia Is Nothing Then
					displayPanelArea.X -= (AlbumPictureMaxSize - Display.DpiScaledPx(10))
					displayPanelArea.Width += (AlbumPictureMaxSize - Display.DpiScaledPx(20))
					displayPanelArea.Y += Display.DpiScaledPx(3)
					Colors.Default.DrawText(g, Localisation.GetTranslation("Main.msg.M-MMaP", "MusicBee - Music Manager and Player"), Fonts.Big3Bold, displayPanelArea, ContentAlignment.MiddleLeft, TextPaddingStyle.LeftAndRight, TextTrimStyle.EndEllipsis, 1.0)
				Else
					If currentFile IsNot Nothing Then
						Dim albumPictureBounds As New Rectangle(1, 1, AlbumPictureMaxSize, AlbumPictureMaxSize)
						' The album bitmap is drawn only after the player is ready, at the
						' aspect-fitted size SetAlbumPicture stored.
						If albumPictureBounds.IntersectsWith(e.ClipRectangle) AndAlso Media.PlayManager.IsReady Then albumPicture.Render(g, New Rectangle(New Point(1, 1), albumPictureSize), New Point(0, 0))
						Dim textLeft As Integer = displayPanelArea.Left
						Dim w As Integer = displayPanelArea.Width
						' Track fields are skipped only when controls are shown, the text area is
						' under 100 wide, and neither love nor rating is shown.
						If w >= Display.DpiScaledPx(100) OrElse Not ShowControls OrElse Settings.PanelConfiguration.MiniPlayer.ShowRating OrElse Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove Then
							For i As Integer = 0 To Settings.PanelConfiguration.MiniPlayer.Fields.Length - 1
								If Settings.PanelConfiguration.MiniPlayer.Fields(i) <> 0 Then
									' A field whose font is wider than the default starts left of
									' the others by half the difference: "X" widths of 12 against
									' 8 move it 2 pixels left.
									displayPanelArea.X = If(fontSize(i).Width <= defaultFontSize.Width, textLeft, ((textLeft - ((fontSize(i).Width - defaultFontSize.Width) \ 2))))
									displayPanelArea.Height = fontSize(i).Height
									' Without the visualiser, a field line that reaches down to
									' the position text is shortened so it does not overlap it.
									If Not Settings.PanelConfiguration.MiniPlayer.ShowVisualiser AndAlso displayPanelArea.Bottom > trackPositionBounds.Top Then displayPanelArea.Width = w - trackPositionTextMaxWidth
									If displayPanelArea.IntersectsWith(e.ClipRectangle) Then
										Dim fieldText As String = currentFile(Settings.PanelConfiguration.MiniPlayer.Fields(i))
										Dim fieldFont As Font = Settings.PanelConfiguration.MiniPlayer.Fonts(i)
										' The configured contrast for each field is a percentage
										' passed to DrawText as a fraction.
										Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.DrawText(g, fieldText, If(fieldFont Is Nothing, Fonts.Default, fieldFont), displayPanelArea, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.EndEllipsis, Settings.PanelConfiguration.MiniPlayer.Contrast(i) / 100)
									End If
									displayPanelArea.Y += displayPanelArea.Height
								End If
							Next
							If Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove OrElse Settings.PanelConfiguration.MiniPlayer.ShowRating Then
								If Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove AndAlso buttons(ButtonType.Love).Bounds.IntersectsWith(e.ClipRectangle) Then g.DrawImage(currentLoveFmIcon, buttons(ButtonType.Love).Location)
								If Settings.PanelConfiguration.MiniPlayer.ShowRating AndAlso buttons(ButtonType.Rating).Bounds.IntersectsWith(e.ClipRectangle) Then starRatingPanel.DrawStars(g, currentFile.Rating / 20, -1, True)
							End If
						End If
						If Not ShowControls AndAlso trackPositionBounds.IntersectsWith(e.ClipRectangle) Then TextRendering.DrawText(g, trackPositionText, Fonts.Small, trackPositionFg, trackPositionBounds, ContentAlignment.MiddleRight, TextPaddingStyle.Standard, TextTrimStyle.Clip)
					End If
				End If

				If ShowControls Then
					For i As Integer = 2 To 10
						If buttons(i).Visible AndAlso buttons(i).Bounds.IntersectsWith(e.ClipRectangle) Then
							Dim highlight As Boolean = (lastMouseOverButtonIndex = i)
							' The PlayingTracks button stays highlighted while the list is open.
							If i = ButtonType.PlayingTracks AndAlso playerForm.tracksPanel IsNot Nothing Then highlight = True
							g.DrawImage(DirectCast(buttons(i)(highlight), Bitmap), buttons(i).Location)
						End If
					Next
					If volumeMode <> MusicBee.Controls.TrackerMode.Popup AndAlso volumeSlider.Bounds.IntersectsWith(e.ClipRectangle) Then volumeSlider.DrawBar(g, Rectangle.Empty, Single.MinValue)
				ElseIf visualiser.Visible Then
					Dim rect As Rectangle = visualiser.Bounds
					If rect.IntersectsWith(e.ClipRectangle) Then visualiser.OnPaint(g)
				End If

				Using p As New Pen(Settings.CurrentTheme.Colors.ModernMiniPlayer.Background(0.1))
					g.DrawRectangle(p, 0, 0, Me.Width - 1, Me.Height - 1)
				End Using
			End If
			' When the list is embedded below, a line in the list's background colour separates
			' the player from it.
			If playerForm.tracksPanel IsNot Nothing AndAlso playerForm.playingTracksContainer Is Nothing AndAlso playerForm.playlistAnchor = AnchorStyles.Bottom Then
				Settings.CurrentTheme.Colors.FileListContent.Default.DrawLine(g, ColorComponent.Background, 1, Me.Height - 1, Me.Width - 2, Me.Height - 1)
			End If
			' Painted last in both layouts, so the progress bar lies above anything drawn before
			' it.
			If progressBar.Bounds.IntersectsWith(e.ClipRectangle) Then
				progressBar.DrawBar(g, Rectangle.Empty, Single.MinValue)
			End If
		End Sub

		''' <summary>
		''' The text block's height is the sum of the field fonts, the love/rating row and the
		''' bottom padding, centred above the 6-pixel progress bar. FixedHeight 75 with a 65-pixel
		''' block gives a top of (75 - 65 - 6) / 2 = 2.
		''' </summary>
		Private Function GetDisplayPanelArea() As Rectangle
			Dim panelHeight As Integer = 0
			For i As Integer = 0 To 3
				If Settings.PanelConfiguration.MiniPlayer.Fields(i) <> 0 Then panelHeight += fontSize(i).Height
			Next
			If Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove OrElse Settings.PanelConfiguration.MiniPlayer.ShowRating Then panelHeight += Display.IconSize
			panelHeight += bottomPadding
			Return New Rectangle(AlbumPictureMaxSize + Display.DpiScaledPx(5), (FixedHeight - panelHeight - Display.DpiScaledPx(6)) \ 2, GetAvailableTextDisplayWidth(volumeMode), panelHeight)
		End Function

		Private Function GetAvailableTextDisplayWidth(volumeMode As MusicBee.Controls.TrackerMode) As Integer
			' With controls hidden, the text can reach the visualiser or the right edge. With
			' controls shown, it is the PlayingTracks button's left edge minus the volume block
			' (16 or 59 plus 21), the list button gap, and the three transport slots, less the
			' album picture and 10.
			Return If(Not ShowControls, If(Not visualiser.Visible, Width, visualiser.Bounds.Left), buttons(ButtonType.PlayingTracks).Left - (Display.DpiScaledPx(21) + Display.DpiScaledPx(If(volumeMode = MusicBee.Controls.TrackerMode.Popup, 16, 59))) - (Display.DpiScaledPx(12) + Display.IconSize) - (Display.DpiScaledPx(30) + Display.DpiScaledPx(26)) - ((Display.DpiScaledPx(6) + Display.DpiScaledPx(26)) * 2)) - AlbumPictureMaxSize - Display.DpiScaledPx(10)
		End Function

		Private Sub PlayManager_Ready()
			' The player becoming ready refreshes the buttons and the track information.
			SetPlayButtonsState()
			SetCurrentTrackInformation(Media.Player.CurrentMedia)
			Invalidate()
		End Sub

		Private Sub PlayManager_PlayStateChanged(oldState As Media.PlayState, newState As Media.PlayState)
			' StoppedTrackFollowing does not change the play button.
			If newState <> Media.PlayState.StoppedTrackFollowing Then
				SetPlayButtonsState()
				Invalidate(buttons(ButtonType.PlayPause).Bounds)
			End If
			trackTextPanel.Active = Settings.PanelConfiguration.MiniPlayer.TextScroll AndAlso Media.Player.PlayHasStarted
		End Sub

		Private Sub PlayManager_PlaylistChanged(disableGotoPlayingTrack As Boolean)
			SetPlayButtonsState()
		End Sub

		Private Sub PlayManager_PlayStarted([file] As Media.MediaFile)
			SetCurrentTrackInformation([file])
			Invalidate()
		End Sub

		Private Sub PlayManager_ShuffleEnabledChanged()
			SetPlayButtonsState()
		End Sub

		Private Sub Player_BufferingStart([file] As Media.MediaFile)
			' The buffered file is shown as soon as buffering starts, before it begins to play.
			progressBar.Buffering = True
			SetCurrentTrackInformation([file])
		End Sub

		Private Sub Player_BufferingEnd([file] As Media.MediaFile)
			progressBar.Buffering = False
		End Sub

		Private Sub Player_PositionChanged()
			SetPlayPositionAndDuration(Media.Player.CurrentMedia)
		End Sub

		Private Sub Player_VolumeMuteChanged()
			' The mute icon uses the same image for plain and highlight.
			If Not Media.Player.VolumeMute Then
				buttons(ButtonType.Volume).SetIcons(volumeOnIcon, Nothing, volumeOnIcon)
			Else
				buttons(ButtonType.Volume).SetIcons(volumeOffIcon, Nothing, volumeOffIcon)
			End If
			Invalidate(buttons(ButtonType.Volume).Bounds)
			' While muted, the slider shows 0 without changing the player's stored volume, which
			' comes back on unmute.
			If Media.Player.VolumeMute Then
				volumeSlider.Value = 0
			Else
				volumeSlider.Value = Media.Player.Volume
			End If
		End Sub

		Private Sub Player_VolumeLevelChanged()
			volumeSlider.Value = Media.Player.Volume
			Invalidate(volumeSlider.Bounds)
		End Sub

		Private Sub KeyboardHandler_ShiftKeyChanged(keyDown As Boolean)
			shiftKeyDown = keyDown
		End Sub

		''' <summary>
		''' Enables Previous and Next from the play queue and picks the play or pause icon; each
		''' button is repainted only when its enabled state changes.
		''' </summary>
		Private Sub SetPlayButtonsState()
			Dim buttonEnabled As Boolean = Media.PlayManager.IsAnyPriorSongs
			If buttonEnabled <> buttons(ButtonType.PlayPrev).Enabled Then
				buttons(ButtonType.PlayPrev).Enabled = buttonEnabled
				Invalidate(buttons(ButtonType.PlayPrev).Bounds)
			End If
			' Every state other than Playing, including paused and stopped, shows the play icon.
			If Media.Player.PlayState <> Media.PlayState.Playing Then
				buttons(ButtonType.PlayPause).SetIcons(playIcon, Nothing, playIconBright)
			Else
				buttons(ButtonType.PlayPause).SetIcons(pauseIcon, Nothing, pauseIconBright)
			End If
			buttonEnabled = Media.PlayManager.IsAnyFollowingSongs
			If buttonEnabled <> buttons(ButtonType.PlayNext).Enabled Then
				buttons(ButtonType.PlayNext).Enabled = buttonEnabled
				Invalidate(buttons(ButtonType.PlayNext).Bounds)
			End If
		End Sub

		Private Sub SetCurrentTrackInformation(file As Media.MediaFile)
			' With nothing playing, a blank file holding only a title stands in, so painting and
			' the rating code below never get Nothing.
			If file Is Nothing Then
				file = New Media.MediaFile()
				file(Media.TagCode.Title) = Localisation.GetTranslation("Main.msg.M-MMaP", "MusicBee - Music Manager and Player")
			End If
			currentFile = file
			currentLoveFmIcon = GetLoveRatingImage(file)
			Text = Media.PlayManager.GetTrackDisplayTitle(file)
			If narrowLayout Then
				trackTextPanel.SetText(Media.PlayManager.GetTrackDisplayTitle(file))
			Else
				Dim allowUnknownAlbumThumb As Boolean
				' The artwork call may return an image at once and also report through the two
				' callbacks later; allowUnknownAlbumThumb comes back through the ByRef argument
				' and is passed on negated.
				Dim image As Win32.SynchronisedBitmap = Media.AlbumArtworkManager.NowPlaying.GetArtworkAsync(New MethodInvoker(AddressOf AlbumArtworkManager_WebSearchStarted), AddressOf AlbumArtworkManager_SearchCompleted, allowUnknownAlbumThumb)
				SetAlbumPicture(image, Not allowUnknownAlbumThumb)
			End If
			SetPlayPositionAndDuration(file)
			' A negative rating means unrated and maps to -1; otherwise 0 to 100 becomes 0 to 5
			' stars.
			starRatingPanel.Value = If(file.Rating < 0, -1.0, file.Rating / 20)
		End Sub

		Private Sub SetAlbumPicture(image As Win32.SynchronisedBitmap, allowUnknownAlbumThumb As Boolean)
			' The dominant colours are cleared for every new picture, including in narrow layout,
			' where nothing else is done.
			albumColors = New Color() {Color.Empty, Color.Empty}
			If narrowLayout Then Exit Sub

			If image Is Nothing Then
				albumPictureSize = New Size(AlbumPictureMaxSize, AlbumPictureMaxSize)
			ElseIf image.Width > image.Height Then
				' The image is fitted inside the square with its aspect ratio kept: a 600 by 400
				' image with a 48-pixel maximum becomes 48 by 32.
				albumPictureSize = New Size(AlbumPictureMaxSize, (image.Height * AlbumPictureMaxSize) \ image.Width)
			Else
				albumPictureSize = New Size((image.Width * AlbumPictureMaxSize) \ image.Height, AlbumPictureMaxSize)
			End If
			' Runs while albumColors is still empty, so the visualiser takes the base colour here;
			' colours found in this image are used only by a later ResetSpectrumColors call.
			ResetSpectrumColors()
			albumPicture.SetImage(New Win32.BitmapGraphicHandler(Sub(g2 As Graphics)
																	 Dim albumPictureBounds As New Rectangle(New Point(0, 0), albumPictureSize)
																	 Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.FillRectangle(g2, albumPictureBounds)
																	 If image IsNot Nothing Then
																		 image.Render(g2, albumPictureBounds)
																		 ' Dominant colours are taken from the drawn picture
																		 ' against the mini player background.
																		 albumColors = ImagingHelper.GetDominantColors(image, albumPictureBounds, AnchorStyles.Right, True, Settings.CurrentTheme.Colors.ModernMiniPlayer.Background.BackColor)
																	 ElseIf allowUnknownAlbumThumb Then
																		 ImageGenerator.DrawUnknownAlbumThumbIcon(g2, albumPictureBounds, Settings.CurrentTheme.Colors.ModernMiniPlayer.Background)
																	 End If
																 End Sub))
			Invalidate(New Rectangle(New Point(1, 1), albumPictureSize))
		End Sub

		Private Sub AlbumArtworkManager_WebSearchStarted()
			' A web search blanks the picture to the unknown-album icon until SearchCompleted
			' delivers a result.
			SetAlbumPicture(Nothing, True)
		End Sub

		Private Sub AlbumArtworkManager_SearchCompleted([file] As Media.MediaFile, image As Win32.SynchronisedBitmap, downloadedFromWeb As Boolean)
			SetAlbumPicture(image, True)
		End Sub

		Private Sub AlbumArtworkManager_PictureRotated(pictureIndex As Integer, image As Win32.SynchronisedBitmap)
			' A rotation that delivers no image keeps the current picture.
			If image Is Nothing Then Exit Sub
			SetAlbumPicture(image, True)
		End Sub

		''' <summary>
		''' Chooses the visualiser's bar and peak colours from the theme's spectrum base colour,
		''' blended with the album colours when there are any.
		''' </summary>
		Private Sub ResetSpectrumColors()
			Dim baseColor As Color = If(Settings.CurrentTheme.Colors.ModernMiniPlayer.SpectrumBase.IsEmpty, ForeColor, Settings.CurrentTheme.Colors.ModernMiniPlayer.SpectrumBase)
			Dim barColor1 As Color = If(albumColors(0).IsEmpty, baseColor, ColorElement.GetMidColor(albumColors(0), baseColor, 0.5))
			' When the bar colour's contrast with the background is under 5, it is blended toward
			' the foreground. A contrast of 3 gives a weight of 1 - (5 - 3) / 5 = 0.6.
			If ColorElement.GetContrastRatio(barColor1, BackColor) < 5 Then
				barColor1 = ColorElement.GetMidColor(barColor1, ForeColor, 1 - ((5 - ColorElement.GetContrastRatio(barColor1, BackColor)) / 5))
			End If
			Dim barColor2 As Color = If(albumColors(1).IsEmpty, baseColor, ColorElement.GetMidColor(albumColors(1), baseColor, 0.8))
			' The second album colour becomes a faint bar colour with alpha 40; the peak uses the
			' main bar colour with alpha 200.
			visualiser.BarColor1 = Color.FromArgb(40, barColor2)
			visualiser.BarColor2 = barColor1
			visualiser.PeakColor = Color.FromArgb(200, barColor1)
			If visualiser.Visible Then Invalidate(visualiser.Bounds)
		End Sub

		''' <summary>
		''' Chooses the love/ban icon for a file; highlight selects the hover version.
		''' </summary>
		Private Function GetLoveRatingImage([file] As Media.MediaFile, Optional ByVal highlight As Boolean = False) As Bitmap
			If file Is Nothing Then Return lastFmNotLoveIcon
			Dim fileStarPosition As String = file(Media.TagCode.RatingLoveBan)
			' "L" marks a loved track and "B" a banned one; narrow layout uses the gallery's own
			' icons for those two states.
			Select Case fileStarPosition
				Case "L"
					Return If(Not narrowLayout, lastFmLoveIcon, ImageGallery.MiniPlayerLastFmLove)
				Case "B"
					Return If(Not narrowLayout, lastFmBanIcon, ImageGallery.MiniPlayerLastFmBan)
				Case Else
					' For a track neither loved nor banned, Shift shows the ban icons instead of
					' the love icons.
					If shiftKeyDown Then
						Return If(highlight, lastFmBanIconBright, lastFmNotBanIcon)
					Else
						Return If(highlight, lastFmLoveIconBright, lastFmNotLoveIcon)
					End If
			End Select
		End Function

		Private Sub starRatingPanel_ValueChanged(sender As Object, e As EventArgs)
			Dim file As Media.MediaFile = Media.Player.CurrentMedia
			If file Is Nothing Then Return
			' A cleared rating is saved as -1; otherwise stars × 20, so 3.5 stars is saved as 70,
			' and the rest of the application is told.
			Media.FileManager.SaveRating(file, If(starRatingPanel.Value < 0, -1, CInt(starRatingPanel.Value * 20)))
			MusicBeeApplication.OnNotifyFilesUpdated(New Media.MediaFile() {file}, Media.TagCode.Rating, False)
		End Sub

		Private Sub progressBar_BeforeButtonJump(sender As Object, e As CancelEventArgs)
			' A seek drag is cancelled before playback starts or when the current media cannot
			' seek.
			If Not Media.Player.PlayHasStarted OrElse Not Media.Player.CurrentMediaIsSeekSupported Then
				e.Cancel = True
				Return
			End If
			savedPlayState = Media.Player.PlayState
			' Playback is suspended during the drag and resumed in AfterButtonJump.
			If savedPlayState = Media.PlayState.Playing Then Media.Player.SetSuspended(True)
		End Sub

		Private Sub progressBar_ValueChanged(sender As Object, e As EventArgs)
			Dim file As Media.MediaFile = Media.Player.CurrentMedia
			If file Is Nothing OrElse Not Media.Player.PlayHasStarted Then Return
			Dim previewDuration As Duration = file.DurationAdjusted
			' A negative duration means unknown length, and no seek is made.
			If previewDuration.MilliSeconds < 0 Then Return
			' The bar's fraction times the duration gives the position: 0.25 of 240,000 ms is
			' 60,000 ms.
			Media.Player.SetPosition(CLng(New TimePoint(CInt(previewDuration.MilliSeconds * progressBar.Value))), True, False)
			ShowProgressToolTip()
		End Sub

		Private Sub ShowProgressToolTip()
			Dim tooltipText As String = Nothing
			Dim file As Media.MediaFile = Media.Player.CurrentMedia
			If file IsNot Nothing AndAlso Media.Player.PlayHasStarted Then
				Dim previewDuration As Duration = file.DurationAdjusted
				If previewDuration.MilliSeconds >= 0 Then
					' Shows the time under the mouse; a negative result falls back to the current
					' play position.
					Dim previewTime As TimePoint = New TimePoint(CInt(previewDuration.MilliSeconds * progressBar.GetValueAt(Me.PointToClient(MousePosition))))
					If previewTime.MilliSeconds < 0 Then previewTime = Media.Player.Position
					tooltipText = previewTime.ToString
				End If
			End If
			' The tooltip is shown or hidden only when its text changes, which avoids repeated
			' Show calls on every mouse move.
			If tooltipText <> lastProgressBarToolTipText Then
				lastProgressBarToolTipText = tooltipText
				If tooltipText Is Nothing Then
					progressBarToolTip.Hide(Me)
				Else
					Dim y As Integer = progressBar.Bounds.Top
					' The tooltip goes 26 pixels below the bar unless that would come within 48
					' pixels of the working area's bottom, in which case it goes 26 above.
					If (Me.PointToScreen(New Point(0, y)).Y + Display.DpiScaledPx(48)) > Screen.GetWorkingArea(MousePosition).Bottom Then
						y -= Display.DpiScaledPx(26)
					Else
						y += Display.DpiScaledPx(26)
					End If
					progressBarToolTip.Show(tooltipText, Me, Me.PointToClient(MousePosition).X, y)
				End If
			End If
		End Sub

		''' <summary>
		''' Updates the position text and the progress bar from the audible position.
		''' </summary>
		Private Sub SetPlayPositionAndDuration(file As Media.MediaFile)
			Dim pos As TimePoint = Media.Player.AudiblePosition
			Dim positionText As String
			Dim trackDuration As Duration
			If file Is Nothing Then
				positionText = ""
				trackDuration = Duration.Zero
			Else
				' The format follows the remaining-time setting that clicking the position text
				' toggles.
				positionText = pos.ToString(file.DurationAdjusted, Settings.GuiSettings.ShowRemainingPlayTime)
				trackDuration = file.DurationAdjusted
			End If
			If positionText <> trackPositionText Then
				trackPositionText = positionText
				Invalidate(trackPositionBounds)
			End If
			' Streams and tracks of unknown or zero length show an empty bar instead of dividing
			' by zero.
			If file Is Nothing OrElse file.IsContinuousStream OrElse trackDuration.MilliSeconds <= 0 Then
				progressBar.Value = 0.0
				Exit Sub
			End If
			' The bar shows the played fraction: 90,000 ms of a 240,000 ms track gives 0.375.
			progressBar.Value = CDbl(pos.MilliSeconds) / CDbl(trackDuration.MilliSeconds)
		End Sub

		Private Sub progressBar_AfterButtonJump(sender As Object, e As EventArgs)
			Dim file As Media.MediaFile = Media.Player.CurrentMedia
			' Media flagged as high latency gets one seek to the final position when the drag
			' ends.
			If file IsNot Nothing AndAlso Media.Player.CurrentMediaIsHighLatency Then Media.Player.SetPosition(New TimePoint(CInt(progressBar.Value * file.DurationAdjusted.MilliSeconds)))
			Media.Player.JumpCompleted()
			If savedPlayState = Media.PlayState.Playing Then Media.Player.SetSuspended(False)
		End Sub

		Private Sub volumeSlider_ValueChanged(sender As Object, e As EventArgs)
			Media.Player.Volume = volumeSlider.Value
			' Moving the slider also unmutes the player.
			If Media.Player.VolumeMute Then Media.Player.VolumeMute = False
		End Sub

		Public Sub SetControlsVisibility(show As Boolean)
			ShowControls = show
			' Painting is suspended during relayout, and Finally makes sure it resumes even if the
			' layout throws.
			Win32.SuspendPaint(Me)
			Try
				RefitControls()
				If Not narrowLayout Then
					visualiser.Visible = Settings.PanelConfiguration.MiniPlayer.ShowVisualiser AndAlso Not ShowControls
				End If
				' Hiding the controls also closes the volume popup.
				If Not show Then ShowVolumePopup(False)
			Finally
				Win32.ResumePaint(Me, True)
			End Try
		End Sub

		Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
			' A left-button drag with capture either moves the window or resizes its right edge,
			' depending on where the press happened.
			If e.Button = Windows.Forms.MouseButtons.Left AndAlso Capture AndAlso Not disableDrag Then
				If resizeAnchor = AnchorStyles.None Then
					' The window moves by the mouse's offset from the press point: a press at X
					' 100 with the window at 500, then a move to 130, puts the window at 530.
					Dim pt As New Point((MousePosition.X - dragStartMousePos.X) + dragStartParentBounds.X - playerForm.Left, (MousePosition.Y - dragStartMousePos.Y) + dragStartParentBounds.Y - playerForm.Top)
					playerForm.Location = New Point(playerForm.Left + pt.X, playerForm.Top + pt.Y)
				ElseIf resizeAnchor = AnchorStyles.Right Then
					' The width follows the mouse from the width at the press; the window's
					' minimum size stops it from shrinking further.
					playerForm.Width += (MousePosition.X - dragStartMousePos.X) + dragStartParentBounds.Width - playerForm.Width
					Invalidate()
				End If
			Else
				' The resize cursor shows within 4 pixels of the right edge below the Close
				' button, or on the last column, and only while the list is closed.
				If (e.Location.X >= (Width - Display.DpiScaledPx(4)) AndAlso e.Location.Y > buttons(ButtonType.Close).Bottom) OrElse e.Location.X >= Width - 1 Then
					If playerForm.tracksPanel Is Nothing Then
						Cursor = Cursors.SizeWE
						Return
					End If
				End If
				If Cursor Is Cursors.SizeWE Then
					Cursor = Cursors.Default
				End If
				Dim mouseOverIndex As Integer = -1
				If ShowControls Then
					For i As Integer = 0 To buttons.Length - 1
						' Hovering counts within 3 pixels around a button, and only while controls
						' are shown.
						If buttons(i).Visible AndAlso Rectangle.Inflate(buttons(i).Bounds, Display.DpiScaledPx(3), Display.DpiScaledPx(3)).Contains(e.Location) Then
							mouseOverIndex = i
							Exit For
						End If
					Next
				End If
				If mouseOverIndex <> lastMouseOverButtonIndex Then
					If lastMouseOverButtonIndex <> -1 Then
						' Index 0 is the Love button, whose image changes with hover.
						If lastMouseOverButtonIndex = 0 Then currentLoveFmIcon = GetLoveRatingImage(Media.Player.CurrentMedia, False)
						Invalidate(buttons(lastMouseOverButtonIndex).Bounds)
					End If
					lastMouseOverButtonIndex = mouseOverIndex
					If lastMouseOverButtonIndex <> -1 Then
						If lastMouseOverButtonIndex = 0 Then currentLoveFmIcon = GetLoveRatingImage(Media.Player.CurrentMedia, True)
						Invalidate(buttons(lastMouseOverButtonIndex).Bounds)
					End If
				End If
				If progressBar.Bounds.Contains(e.Location) Then
					ShowProgressToolTip()
				ElseIf lastProgressBarToolTipText IsNot Nothing Then
					progressBarToolTip.Hide(Me)
					lastProgressBarToolTipText = Nothing
				End If
				' With the left button held but no window drag, moves go to the progress bar and
				' slider so a drag that started on them continues.
				If e.Button = Windows.Forms.MouseButtons.Left Then
					progressBar.OnMouseMove(e)
					volumeSlider.OnMouseMove(e)
				End If
			End If
		End Sub

		''' <summary>
		''' Clears the hover highlight and the progress tooltip when the mouse leaves the panel.
		''' </summary>
		Protected Overrides Sub OnMouseLeave(e As EventArgs)
			If lastMouseOverButtonIndex <> -1 Then
				If lastMouseOverButtonIndex = 0 Then currentLoveFmIcon = GetLoveRatingImage(Media.Player.CurrentMedia, False)
				Invalidate(buttons(lastMouseOverButtonIndex).Bounds)
				lastMouseOverButtonIndex = -1
			End If
			If lastProgressBarToolTipText IsNot Nothing Then
				progressBarToolTip.Hide(Me)
				lastProgressBarToolTipText = Nothing
			End If
		End Sub

		''' <summary>
		''' Press handling follows a fixed order: right-click menu, right-edge resize, volume
		''' slider, top-edge play toggle when docked to the top, buttons, position text, then
		''' progress bar.
		''' </summary>
		Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
			' The drag state is recorded on every press, so a later move can drag the window from
			' this point.
			resizeAnchor = AnchorStyles.None
			dragStartMousePos = MousePosition
			dragStartParentBounds = playerForm.Bounds
			If e.Button = Windows.Forms.MouseButtons.Right Then
				ShowMainMenu(e.Location)
			ElseIf (e.Location.X >= (Width - Display.DpiScaledPx(4)) AndAlso e.Location.Y > buttons(ButtonType.Close).Bottom) OrElse e.Location.X >= Width - 1 Then
				resizeAnchor = AnchorStyles.Right
				Capture = True
			ElseIf Rectangle.Inflate(volumeSlider.Bounds, 0, Display.DpiScaledPx(3)).Contains(e.Location) AndAlso volumeSlider.Visible Then
				disableDrag = True
				volumeSlider.OnMouseDown(e)
			ElseIf Settings.PanelConfiguration.MiniPlayer.Dock = DockStyle.Top AndAlso (e.Location.Y < Display.DpiScaledPx(2)) Then
				Media.PlayManager.PlayPause(False)
			ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
				If lastMouseOverButtonIndex <> -1 Then
					Select Case lastMouseOverButtonIndex
						Case ButtonType.Close
							' The app bar is released before the main window closes.
							playerForm.DisposeWindowsAppBar()
							MusicBeeApplication.MainWindow.Close()
						Case ButtonType.Restore
							MusicBeeApplication.RestoreMainWindow()
						Case ButtonType.PlayPrev
							Media.PlayManager.PlayPreviousTrack()
						Case ButtonType.PlayPause
							' Shift turns play/pause into stop.
							If Not shiftKeyDown Then
								Media.PlayManager.PlayPause(False)
							Else
								Media.PlayManager.StopNow(False)
							End If
						Case ButtonType.PlayNext
							Media.PlayManager.PlayNextTrack()
						Case ButtonType.Volume
							Media.Player.VolumeMute = Not Media.Player.VolumeMute
						Case ButtonType.VolumePopup
							ShowVolumePopup(volumePopup Is Nothing)
						Case ButtonType.Love
							Dim file As Media.MediaFile = Media.Player.CurrentMedia
							MusicBeeApplication.Commands.ToggleLoveBan(New Media.MediaFile() {file}, Not shiftKeyDown)
						Case ButtonType.Rating
							starRatingPanel.OnMouseClick(e.Location)
						Case ButtonType.PlayingTracks
							disableDrag = True
							' disableDrag stops this press from also dragging the window while the
							' list opens or closes.
							playerForm.ShowPlayingTracks(playerForm.tracksPanel Is Nothing)
						Case ButtonType.Search
							' When the assistant closes, resetTimer decides again whether controls
							' should be shown.
							MusicBeeApplication.DialogWindows.OpenNowPlayingAssistant(ContentType.None, New MethodInvoker(AddressOf nowPlayingAssistant_Closed))
					End Select
				ElseIf trackPositionBounds.Contains(e.Location) Then
					Settings.GuiSettings.ShowRemainingPlayTime = Not Settings.GuiSettings.ShowRemainingPlayTime
					SetPlayPositionAndDuration(Media.Player.CurrentMedia)
				ElseIf Rectangle.Inflate(progressBar.Bounds, 0, Display.DpiScaledPx(4)).Contains(e.Location) Then
					disableDrag = True
					progressBar.OnMouseDown(e)
				End If
			End If
		End Sub

		''' <summary>
		''' Both trackers receive every mouse up whichever one was pressed; capture and the drag
		''' block are released.
		''' </summary>
		Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
			progressBar.OnMouseUp(e)
			volumeSlider.OnMouseUp(e)
			Capture = False
			disableDrag = False
		End Sub

		Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
			disableDrag = False
		End Sub

		Private Sub nowPlayingAssistant_Closed()
			resetTimer.Start()
		End Sub

		Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
			' A double-click outside any button restores the main window.
			If lastMouseOverButtonIndex = -1 Then MusicBeeApplication.RestoreMainWindow()
		End Sub

		Private Sub ShowVolumePopup(show As Boolean)
			If show Then
				If volumePopup Is Nothing Then
					' The popup opens at the popup button's position converted to screen
					' coordinates, 5 pixels wider than the inline slider.
					Dim popupLocation As New Point(buttons(ButtonType.VolumePopup).Left, buttons(ButtonType.VolumePopup).Top + (Display.IconSize \ 2) - 2 - Display.GetFontScaledHeight(7))
					Dim popupBounds As New Rectangle(PointToScreen(popupLocation), Me.volumeSliderSize)
					popupBounds.Width += Display.DpiScaledPx(5)
					volumePopup = New MusicBee.Controls.PopupTracker(popupBounds, volumePopupPanelColors, volumePopupButtonColors, Media.Player.Volume)
					' The popup follows the window's TopMost so it is not hidden behind it.
					volumePopup.TopMost = playerForm.TopMost
					' However the popup closes, it is disposed and the field cleared, so the next
					' click opens a new one.
					AddHandler volumePopup.FormClosed, AddressOf volumePopup_FormClosed
					AddHandler volumePopup.ValueChanged, AddressOf volumePopup_ValueChanged
					volumePopup.Show(playerForm)
				End If
			ElseIf volumePopup IsNot Nothing Then
				volumePopup.Dispose()
				volumePopup = Nothing
			End If
		End Sub

		Private Sub volumePopup_ValueChanged(sender As Object, e As EventArgs)
			Media.Player.Volume = volumePopup.Value
		End Sub

		Private Sub volumePopup_FormClosed(sender As Object, e As FormClosedEventArgs)
			ShowVolumePopup(False)
		End Sub

		Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
			' The wheel changes volume only while over the slider, in steps given by the 40 passed
			' here.
			If Rectangle.Inflate(volumeSlider.Bounds, 0, Display.DpiScaledPx(3)).Contains(e.Location) Then volumeSlider.OnMouseWheel(e, 40)
		End Sub

		''' <summary>
		''' One-shot, started when the Now Playing assistant closes; it shows the controls if the
		''' cursor is inside the panel or nothing has played yet.
		''' </summary>
		Private Sub resetTimer_Tick(sender As Object, e As EventArgs)
			resetTimer.Stop()
			' A tick can arrive after the panel has been disposed, and such a tick does nothing.
			If IsDisposed Then Return
			ShowControls = ClientRectangle.Contains(PointToClient(MousePosition)) OrElse Not Media.Player.PlayHasStarted
			Invalidate()
		End Sub

		''' <summary>
		''' Builds the menu on first use; the check states are refreshed on every show from the
		''' current settings.
		''' </summary>
		Private Sub ShowMainMenu(pt As Point)
			If mainContextMenu Is Nothing Then
				mainContextMenu = New PlayerContextMenuStrip(Nothing, False, False, False, True)
				panelLayoutMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.PanelLay", "Panel Layout"))
				narrowLayoutMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Mini.msg,Narrow", "Narrow Layout"), AddressOf narrowLayoutMenuItem_Click)
				wideLayoutMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Mini.msg,WideWAr", "Wide Layout (with Album Art)"), AddressOf wideLayoutMenuItem_Click)
				showRatingsMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ShRa", "Show Rating"), AddressOf showRatingsMenuItem_Click)
				showLastFmLoveMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SlB", "Show last.fm ""Love"" Button"), AddressOf showLastFmLoveMenuItem_Click)
				Dim configureLayoutMenuItem As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.CuPaSe", "Customise Panel") & "...", AddressOf configureLayoutMenuItem_Click)
				panelLayoutMenuItem.DropDownItems.AddRange(New ToolStripItem() {narrowLayoutMenuItem, wideLayoutMenuItem, New ToolStripSeparator(), showRatingsMenuItem, showLastFmLoveMenuItem, New ToolStripSeparator(), configureLayoutMenuItem})
				playlistLayoutMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("NP.menu.PlaTracLay", "Playing Tracks Layout:").Replace(":"c, " "c))
				playlistTrackDetailsMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.TrDe", "Track Details"), AddressOf playlistTrackDetailsMenuItem_Click)
				playlistAlbumAndTracksMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.AlanTr", "Album and Tracks"), AddressOf playlistAlbumAndTracksMenuItem_Click)
				playlistTrackWithThumbMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.TrWithThu", "Track with Thumbnail"), AddressOf playlistTrackWithThumbMenuItem_Click)
				playlistSetFieldsMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.DispFields", "Set Displayed Fields") & "...", AddressOf playlistSetFieldsMenuItem_Click)
				playlistCustomiseMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.CuPaSe", "Customise Panel") & "...", AddressOf playlistCustomiseMenuItem_Click)
				playlistLayoutMenuItem.DropDownItems.AddRange(New ToolStripItem() {playlistTrackDetailsMenuItem, playlistAlbumAndTracksMenuItem, playlistTrackWithThumbMenuItem, New ToolStripSeparator(), playlistSetFieldsMenuItem, New ToolStripSeparator(), playlistCustomiseMenuItem})
				playlistSearchSeparator = New ToolStripSeparator()
				playlistSearchMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.ShowSear", "Search..."), ApplicationCommand.ViewNowPlayingTrackFinder)
				windowSetingsMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.WiSe", "Window Settings"))
				dockNoneMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.NoDo", "Not Docked"), AddressOf dockNoneMenuItem_Click)
				dockTopMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Top", "Top"), AddressOf dockTopMenuItem_Click)
				dockBottomMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.Bottom", "Bottom"), AddressOf dockBottomMenuItem_Click)
				topMostMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.AlonTo", "Always on Top"), AddressOf topMostMenuItem_Click)
				dockTaskbarMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.ShInTa", "Show In Taskbar"), AddressOf dockTaskbarMenuItem_Click)
				showLyricsFloatingMenuItem = New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SLiFW", "Show Lyrics in Floating Window"), AddressOf showLyricsFloatingMenuItem_Click)
				windowSetingsMenuItem.DropDownItems.AddRange(New ToolStripItem() {dockNoneMenuItem, dockTopMenuItem, dockBottomMenuItem, New ToolStripSeparator(), dockTaskbarMenuItem, topMostMenuItem})
				mainContextMenu.SuspendLayout()
				mainContextMenu.Items.AddRange(New ToolStripItem() {New ToolStripSeparator(), showLyricsFloatingMenuItem, windowSetingsMenuItem, panelLayoutMenuItem, playlistLayoutMenuItem, Me.playlistSearchSeparator, playlistSearchMenuItem})
				mainContextMenu.ResumeLayout()
			End If
			' Indeterminate marks the current choice in the groups of mutually exclusive options.
			narrowLayoutMenuItem.CheckState = If(Settings.PanelConfiguration.MiniPlayer.EffectiveNarrowLayout, CheckState.Indeterminate, CheckState.Unchecked)
			wideLayoutMenuItem.CheckState = If(Settings.PanelConfiguration.MiniPlayer.EffectiveNarrowLayout, CheckState.Unchecked, CheckState.Indeterminate)
			showRatingsMenuItem.Checked = Settings.PanelConfiguration.MiniPlayer.ShowRating
			showLastFmLoveMenuItem.Checked = Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove
			showLyricsFloatingMenuItem.Checked = Settings.GuiSettings.ShowFloatingLyricsWindow

			topMostMenuItem.Checked = Settings.PanelConfiguration.MiniPlayer.TopMost
			dockTaskbarMenuItem.Checked = Not Settings.PanelConfiguration.MiniPlayer.HideInTaskbar
			dockNoneMenuItem.CheckState = If(Settings.PanelConfiguration.MiniPlayer.Dock = DockStyle.None, CheckState.Indeterminate, CheckState.Unchecked)
			dockTopMenuItem.CheckState = If(Settings.PanelConfiguration.MiniPlayer.Dock = DockStyle.Top, CheckState.Indeterminate, CheckState.Unchecked)
			dockBottomMenuItem.CheckState = If(Settings.PanelConfiguration.MiniPlayer.Dock = DockStyle.Bottom, CheckState.Indeterminate, CheckState.Unchecked)

			playlistTrackDetailsMenuItem.CheckState = If(Settings.PanelConfiguration.MiniPlayer.PlaylistLayout = MediaListType.TrackDetail, CheckState.Indeterminate, CheckState.Unchecked)
			playlistAlbumAndTracksMenuItem.CheckState = If(Settings.PanelConfiguration.MiniPlayer.PlaylistLayout = MediaListType.SmallAlbumAndTracks, CheckState.Indeterminate, CheckState.Unchecked)
			playlistTrackWithThumbMenuItem.CheckState = If(Settings.PanelConfiguration.MiniPlayer.PlaylistLayout = MediaListType.Thumbnail, CheckState.Indeterminate, CheckState.Unchecked)
			playlistSetFieldsMenuItem.Enabled = Not (Settings.PanelConfiguration.MiniPlayer.PlaylistLayout = MediaListType.Thumbnail)
			' Search items appear only while the list is open, because the finder lives in the
			' list.
			playlistSearchSeparator.Visible = playerForm.tracksPanel IsNot Nothing
			playlistSearchMenuItem.Visible = playerForm.tracksPanel IsNot Nothing
			playlistSearchMenuItem.Checked = (playerForm.tracksPanel IsNot Nothing AndAlso playerForm.tracksPanel.TrackFinderVisible)

			mainContextMenu.Show(Me, pt)
		End Sub

		Private Sub narrowLayoutMenuItem_Click(sender As Object, e As EventArgs)
			' Floating and docked windows each keep their own narrow/wide choice; the one for the
			' current dock state is changed, then Restart is raised.
			If Settings.PanelConfiguration.MiniPlayer.Dock = DockStyle.None Then
				Settings.PanelConfiguration.MiniPlayer.WideLayoutFloating = False
			Else
				Settings.PanelConfiguration.MiniPlayer.WideLayoutWhenDocked = False
			End If
			playerForm.OnRestart()
		End Sub

		Private Sub wideLayoutMenuItem_Click(sender As Object, e As EventArgs)
			If Settings.PanelConfiguration.MiniPlayer.Dock = DockStyle.None Then
				Settings.PanelConfiguration.MiniPlayer.WideLayoutFloating = True
			Else
				Settings.PanelConfiguration.MiniPlayer.WideLayoutWhenDocked = True
			End If
			playerForm.OnRestart()
		End Sub

		Private Sub showRatingsMenuItem_Click(sender As Object, e As EventArgs)
			' The rating and love toggles change heights and widths, so the form reapplies its
			' layout and minimum size in place.
			Settings.PanelConfiguration.MiniPlayer.ShowRating = Not Settings.PanelConfiguration.MiniPlayer.ShowRating
			playerForm.UpdateConfiguration()
			Invalidate()
		End Sub

		Private Sub showLastFmLoveMenuItem_Click(sender As Object, e As EventArgs)
			Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove = Not Settings.PanelConfiguration.MiniPlayer.ShowLastFmLove
			playerForm.UpdateConfiguration()
			Invalidate()
		End Sub

		Private Sub showLyricsFloatingMenuItem_Click(sender As Object, e As EventArgs)
			MusicBeeApplication.DialogWindows.ToggleOpenFloatingLyrics()
		End Sub

		Private Sub topMostMenuItem_Click(sender As Object, e As EventArgs)
			Settings.PanelConfiguration.MiniPlayer.TopMost = Not Settings.PanelConfiguration.MiniPlayer.TopMost
			playerForm.TopMost = Settings.PanelConfiguration.MiniPlayer.TopMost
		End Sub

		Private Sub dockTaskbarMenuItem_Click(sender As Object, e As EventArgs)
			' Hiding from the taskbar is refused while docked, mirroring SetDock's refusal.
			If Settings.PanelConfiguration.MiniPlayer.Dock <> DockStyle.None Then
				MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.Nswdtttobo", "Not supported when docked to the top or bottom of the screen"))
				Return
			End If
			Settings.PanelConfiguration.MiniPlayer.HideInTaskbar = Not Settings.PanelConfiguration.MiniPlayer.HideInTaskbar
			playerForm.ShowInTaskbar = Not Settings.PanelConfiguration.MiniPlayer.HideInTaskbar
		End Sub

		Private Sub dockNoneMenuItem_Click(sender As Object, e As EventArgs)
			' Floating starts with controls hidden and docked with controls shown, matching
			' UpdateConfiguration's rule.
			SetControlsVisibility(False)
			playerForm.SetDock(DockStyle.None)
		End Sub

		Private Sub dockTopMenuItem_Click(sender As Object, e As EventArgs)
			SetControlsVisibility(True)
			playerForm.SetDock(DockStyle.Top)
		End Sub

		Private Sub dockBottomMenuItem_Click(sender As Object, e As EventArgs)
			SetControlsVisibility(True)
			playerForm.SetDock(DockStyle.Bottom)
		End Sub

		Private Sub configureLayoutMenuItem_Click(sender As Object, e As EventArgs)
			Using editor As New MiniPlayerSettingsEditor()
				editor.TopMost = playerForm.TopMost
				AddHandler editor.ApplyChanges, AddressOf editor_ApplyChanges
				editor.ShowDialog(Me)
			End Using
			' A change between narrow and wide needs a Restart, made once the editor has closed
			' (the window does not close while its dialog is open).
			If Settings.PanelConfiguration.MiniPlayer.EffectiveNarrowLayout <> narrowLayout Then playerForm.OnRestart()
		End Sub

		''' <summary>
		''' Choosing the layout already in use does nothing; otherwise it is saved and the list is
		''' rebuilt.
		''' </summary>
		Private Sub ResetPlaylistLayout(layout As MediaListType)
			If layout = Settings.PanelConfiguration.MiniPlayer.PlaylistLayout Then Return
			Settings.PanelConfiguration.MiniPlayer.PlaylistLayout = layout
			ResetPlaylistLayout()
		End Sub

		''' <summary>
		''' Rebuilds the list by closing and reopening it, so the list's new settings are read; a
		''' closed list is left closed.
		''' </summary>
		Private Sub ResetPlaylistLayout()
			If playerForm.tracksPanel IsNot Nothing Then
				playerForm.ShowPlayingTracks(False)
				playerForm.ShowPlayingTracks(True)
			End If
		End Sub

		Private Sub playlistTrackDetailsMenuItem_Click(sender As Object, e As EventArgs)
			ResetPlaylistLayout(MediaListType.TrackDetail)
		End Sub

		Private Sub playlistAlbumAndTracksMenuItem_Click(sender As Object, e As EventArgs)
			ResetPlaylistLayout(MediaListType.SmallAlbumAndTracks)
		End Sub

		Private Sub playlistTrackWithThumbMenuItem_Click(sender As Object, e As EventArgs)
			ResetPlaylistLayout(MediaListType.Thumbnail)
		End Sub

		Private Sub playlistCustomiseMenuItem_Click(sender As Object, e As EventArgs)
			Using editor As New PanelLayoutEditor(MusicBeeApplication.DefaultWindowLocation, -1, ContentView.FromListType(Settings.PanelConfiguration.MiniPlayer.PlaylistLayout), False)
				' Every apply in the editor rebuilds the open list.
				AddHandler editor.ApplyChanges, New EventHandler(AddressOf ResetPlaylistLayout)
				editor.ShowDialog(Me)
			End Using
		End Sub

		Private Sub editor_ApplyChanges(sender As Object, e As EventArgs)
			' A change between narrow and wide waits for the editor's close; other changes are
			' applied in place.
			If Settings.PanelConfiguration.MiniPlayer.EffectiveNarrowLayout = narrowLayout Then
				playerForm.UpdateConfiguration()
				Invalidate()
			End If
		End Sub

		Private Sub playlistSetFieldsMenuItem_Click(sender As Object, e As EventArgs)
			' The field choices are file URL, date added, and every field that can be displayed;
			' the fixed code array is passed to the selector as well.
			Dim allowed As New List(Of Media.Field)
			allowed.Add(Media.Fields.GetValue(Media.TagCode.FileUrl))
			allowed.Add(Media.Fields.GetValue(Media.TagCode.FileDateAdded))
			allowed.AddRange(Media.Fields.GetValues(Media.FieldOperations.Display, True))
			Dim pt As Point = MousePosition
			MusicBee.Controls.FieldSelector.SelectFields(MusicBeeApplication.ActiveWindow, pt, Localisation.GetTranslation("Main.menu.DispFields", "Set Displayed Fields"), allowed, New Media.TagCode() {Media.TagCode.Album, Media.TagCode.AlbumArtist, Media.TagCode.Artist, Media.TagCode.DiscAndTrackNo, Media.TagCode.FileBitrate, Media.TagCode.FileDuration, Media.TagCode.FilePlayCount, Media.TagCode.Genre, Media.TagCode.Rating, Media.TagCode.Title, Media.TagCode.Year}, GetTickedFields(), AddressOf SelectFieldsAdd, AddressOf SelectFieldsRemove, AddressOf SelectFieldsMove, Nothing)
		End Sub

		''' <summary>
		''' Adds a field to the list's displayed fields; toIndex -1 appends it.
		''' </summary>
		Private Function SelectFieldsAdd(addedField As Media.TagCode, toIndex As Integer) As Media.TagCode()
			If toIndex = -1 Then
				Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.Add(Media.Fields.GetValue(addedField))
			Else
				Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.Insert(toIndex, Media.Fields.GetValue(addedField))
			End If
			ResetPlaylistLayout()
			Return GetTickedFields()
		End Function

		Private Function SelectFieldsRemove(removedField As Media.TagCode) As Media.TagCode()
			' Walks backwards so RemoveAt does not skip entries; every entry with the removed code
			' is deleted.
			For i As Integer = Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.Count - 1 To 0 Step -1
				If Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields(i).Code = removedField Then
					Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.RemoveAt(i)
				End If
			Next
			ResetPlaylistLayout()
			Return GetTickedFields()
		End Function

		Private Function SelectFieldsMove(movedField As Media.TagCode, toIndex As Integer) As Media.TagCode()
			' toIndex -1 means the last position; curIndex ends at the last entry with the moved
			' code.
			If toIndex = -1 Then toIndex = Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.Count - 1
			Dim curIndex As Integer = -1
			For i As Integer = 0 To Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.Count - 1
				If Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields(i).Code = movedField Then curIndex = i
			Next
			If curIndex > 0 AndAlso toIndex > 0 Then
				Dim movedTagColumn As Media.Field = Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields(curIndex)
				' Moves by shifting the later entries left, then shifting right down to toIndex.
				' [A,B,C,D] moving D to 1 gives [A,B,B,C], then [A,D,B,C].
				For i As Integer = curIndex To Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.Count - 2
					Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields(i) = Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields(i + 1)
				Next
				For i As Integer = Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.Count - 1 To toIndex + 1 Step -1
					Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields(i) = Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields(i - 1)
				Next
				Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields(toIndex) = movedTagColumn
				ResetPlaylistLayout()
			End If
			Return GetTickedFields()
		End Function

		''' <summary>
		''' Returns the codes to tick in the selector, leaving out None and StatusAlert entries.
		''' </summary>
		Private Function GetTickedFields() As Media.TagCode()
			Dim tags As New List(Of Media.TagCode)
			For i As Integer = 0 To Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.Count - 1
				Select Case Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields(i).Code
					Case Media.TagCode.None, Media.TagCode.StatusAlert
					Case Else
						tags.Add(Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields(i).Code)
				End Select
			Next
			Return tags.ToArray()
		End Function

		''' <summary>
		''' The values are indices into buttons, and their order matters: painting walks indices 2
		''' to 6 and 2 to 10, and Love is tested as index 0.
		''' </summary>
		Private Enum ButtonType
			Love
			Rating
			PlayPrev
			PlayPause
			PlayNext
			Volume
			VolumePopup
			PlayingTracks
			Search
			Restore
			Close
		End Enum
	End Class
End Class
