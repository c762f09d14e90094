' Draws four clickable toggle icons for the equaliser, scrobbling, repeat and shuffle inside one
' menu item whose text is only spaces, and turns presses on them into player commands.
' RenderMenuItem replaces the text drawing. On its first call it builds themed bitmaps shared by
' every instance and lays out this instance's icon rectangles. The mouse handlers do nothing until
' those rectangles exist. They track the pointer in lastMousePos for hover images, act on the icon
' under it, and toggle the owning strip's AutoClose, so the owner must be a
' CustomContextMenuStrip.
Imports Controls = MusicBee.Controls

Friend NotInheritable Class PlayerContolsMenuItem : Inherits Controls.CustomRenderedToolStripMenuItem
	''' <summary>
	''' Nothing until the first render; indices 0 to 3 are the equaliser, scrobbling, repeat and
	''' shuffle icons.
	''' </summary>
	Private controlBounds() As Rectangle
	''' <summary>
	''' Integer.MinValue in both coordinates marks the pointer as outside every icon.
	''' </summary>
	Private lastMousePos As New Point(Integer.MinValue, Integer.MinValue)
	Public Sub New()
		' Forty-five spaces reserve width for the icon row, since the override draws icons instead
		' of the text.
		MyBase.New(Space(45))
		TextRendererOverride = AddressOf RenderMenuItem
	End Sub
	Private Sub RenderMenuItem(ByVal e As ToolStripItemTextRenderEventArgs)
		' Only equaliserOnImage is tested because all thirteen shared bitmaps are set together, so
		' they keep the theme colours of the first render.
		If equaliserOnImage Is Nothing Then
			' Blends of the text colour with the menu background at 0.25, 0.9 and 0.4 give the
			' off, on and hover tones.
			Dim toggleActive As Color = ColorElement.GetMidColor(e.TextColor, Settings.CurrentTheme.Colors.ToolStrip.MenuItemBackground, 0.25)
			Dim toggleOn As Color = ColorElement.GetMidColor(e.TextColor, Settings.CurrentTheme.Colors.ToolStrip.MenuItemBackground, 0.9)
			Dim toggleHighlight As Color = ColorElement.GetMidColor(e.TextColor, Settings.CurrentTheme.Colors.ToolStrip.MenuItemBackground, 0.4)
			equaliserOnImage = ImageGenerator.GetEqualiserButton(toggleOn)
			equaliserOffImage = ImageGenerator.GetEqualiserButton(toggleActive)
			equaliserHighlightImage = ImageGenerator.GetEqualiserButton(toggleHighlight)
			lastFmOnImage = ImageGallery.LastFmOn
			lastFmOffImage = ImagingHelper.RemapColors(ImageGallery.LastFmOff, toggleActive, False)
			lastFmHighlightImage = ImagingHelper.RemapColors(lastFmOffImage, toggleHighlight, False)

			repeatOffImage = ImageGenerator.GetRepeatButton(toggleActive, RepeatMode.None)
			repeatOnImage = ImageGenerator.GetRepeatButton(toggleOn, RepeatMode.All)
			repeatOneImage = ImageGenerator.GetRepeatButton(toggleOn, RepeatMode.One)
			repeatHighlightImage = ImageGenerator.GetRepeatButton(toggleHighlight, RepeatMode.None)

			shuffleDjImage = ImageGenerator.GetAutoDjButton(toggleOn)
			shuffleOnImage = ImageGenerator.GetShuffleButton(toggleOn, True)
			shuffleOffImage = ImageGenerator.GetShuffleButton(toggleActive, False)
		End If
		If controlBounds Is Nothing Then
			Dim areaRect As Rectangle = e.TextRectangle
			Dim controlSize As Size = Display.GetFontScaledSize(New Size(18, 16))
			' Centres a 16-pixel icon, then lifts it by (DpiScale - 1) * 2; for a text height of
			' 22 at DpiScale 1.5, (22 - 16) \ 2 = 3 and CInt(0.5 * 2) = 1, so the top is Y + 2.
			Dim controlTop As Integer = e.TextRectangle.Y + (e.TextRectangle.Height - 16) \ 2 - CInt((Display.DpiScale - 1) * 2)
			' After the first icon, each sits 28 scaled pixels further right, and the scrobbling
			' icon sits 2 pixels lower than the rest.
			controlBounds = New Rectangle() {
				New Rectangle(areaRect.X + 3, controlTop, controlSize.Width, controlSize.Height),
				New Rectangle(areaRect.X + Display.DpiScaledPx(31), controlTop + 2, controlSize.Width, controlSize.Height),
				New Rectangle(areaRect.X + Display.DpiScaledPx(59), controlTop, controlSize.Width, controlSize.Height),
				New Rectangle(areaRect.X + Display.DpiScaledPx(87), controlTop, controlSize.Width, controlSize.Height)}
		End If
		Dim img As Bitmap
		' The hover image is used only while the equaliser or DSP is off.
		img = If(Settings.PlayerSettings.Dsp.EqualiserOrDspEnabled, equaliserOnImage, (If(controlBounds(0).Contains(lastMousePos), equaliserHighlightImage, equaliserOffImage)))
		e.Graphics.DrawImage(img, controlBounds(0).Location)
		If Not Settings.PlayerSettings.Scrobbling.ScrobbleEnabled Then
			img = (If(controlBounds(1).Contains(lastMousePos), lastFmHighlightImage, lastFmOffImage))
		Else
			' With scrobbling on, a pending login shows the off image, and any status other than
			' Pending or Success shows the failure image.
			Select Case Media.PlayManager.Scrobbling.LoginStatus
				Case Media.WebServiceLoginStatus.Pending
					img = lastFmOffImage
				Case Media.WebServiceLoginStatus.Success
					img = lastFmOnImage
				Case Else
					img = ImageGallery.LastFmLoginFailed
			End Select
		End If
		e.Graphics.DrawImage(img, controlBounds(1).Location)
		Select Case Media.PlayManager.RepeatMode
			Case RepeatMode.All
				img = repeatOnImage
			Case RepeatMode.One
				img = repeatOneImage
			Case Else
				' Hover applies only when repeat is off; All and One always show their own images.
				img = (If(controlBounds(2).Contains(lastMousePos), repeatHighlightImage, repeatOffImage))
		End Select
		e.Graphics.DrawImage(img, controlBounds(2).Location)
		' Auto DJ, active in either the settings or the play manager, overrides the shuffle on/off
		' images.
		img = (If(Settings.PlayerSettings.AutoDj.Enabled OrElse Media.PlayManager.AutoDj.Activated, shuffleDjImage, (If(Media.PlayManager.ShuffleEnabled, shuffleOnImage, shuffleOffImage))))
		e.Graphics.DrawImage(img, controlBounds(3).Location)
	End Sub
	Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
		If controlBounds Is Nothing Then Exit Sub
		' Invalidates only icons the pointer entered or left, so moving within one icon causes no
		' repaint.
		For i As Integer = 0 To 3
			If controlBounds(i).Contains(e.Location) Then
				If Not controlBounds(i).Contains(lastMousePos) Then Invalidate(controlBounds(i))
			ElseIf controlBounds(i).Contains(lastMousePos) Then
				Invalidate(controlBounds(i))
			End If
		Next
		lastMousePos = e.Location
	End Sub
	Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
		If controlBounds Is Nothing Then Exit Sub
		For i As Integer = 0 To 3
			If controlBounds(i).Contains(lastMousePos) Then Invalidate(controlBounds(i))
		Next
		lastMousePos = New Point(Integer.MinValue, Integer.MinValue)
	End Sub
	Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
		If controlBounds Is Nothing Then Exit Sub
		For i As Integer = 0 To 3
			' Hit-testing uses the position from the last mouse move, not e.Location.
			If controlBounds(i).Contains(lastMousePos) Then
				Select Case i
					Case 0
						MusicBeeApplication.Commands.Invoke(ApplicationCommand.ViewEqualiser, Nothing, Nothing)
					Case 1
						Media.PlayManager.Scrobbling.ToggleScrobbleStatus(False)
					Case 2
						' Each press cycles repeat None → All → One → None.
						Select Case Media.PlayManager.RepeatMode
							Case RepeatMode.None
								Media.PlayManager.RepeatMode = RepeatMode.All
							Case RepeatMode.All
								Media.PlayManager.RepeatMode = RepeatMode.One
							Case RepeatMode.One
								Media.PlayManager.RepeatMode = RepeatMode.None
						End Select
						' DirectCast throws if the item is hosted anywhere other than a
						' CustomContextMenuStrip.
						DirectCast(Owner, Controls.CustomContextMenuStrip).AutoClose = False
					Case 3
						Media.PlayManager.ToggleShuffle(False)
						DirectCast(Owner, Controls.CustomContextMenuStrip).AutoClose = False
				End Select
				Invalidate(controlBounds(i))
				Exit Sub
			End If
		Next
		' A press in the icon row that misses every icon, but lies within 12 unscaled pixels of
		' either end, also clears AutoClose; the equaliser and scrobbling icons leave it
		' unchanged.
		If e.X > controlBounds(0).X - 12 AndAlso e.X < controlBounds(3).Right + 12 Then
			'handle click within menu area
			DirectCast(Owner, Controls.CustomContextMenuStrip).AutoClose = False
		End If
	End Sub
	Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
		' Every release sets AutoClose back to True, whatever the press did.
		DirectCast(Owner, Controls.CustomContextMenuStrip).AutoClose = True
	End Sub

	''' <summary>
	''' Shared by all instances and created lazily on the first render.
	''' </summary>
	Private Shared equaliserOnImage As Bitmap = Nothing
	Private Shared equaliserOffImage As Bitmap = Nothing
	Private Shared equaliserHighlightImage As Bitmap = Nothing
	Private Shared lastFmOnImage As Bitmap = Nothing
	Private Shared lastFmOffImage As Bitmap = Nothing
	Private Shared lastFmHighlightImage As Bitmap = Nothing
	Private Shared repeatOnImage As Bitmap = Nothing
	Private Shared repeatOneImage As Bitmap = Nothing
	Private Shared repeatOffImage As Bitmap = Nothing
	Private Shared repeatHighlightImage As Bitmap = Nothing
	Private Shared shuffleOnImage As Bitmap = Nothing
	Private Shared shuffleOffImage As Bitmap = Nothing
	Private Shared shuffleDjImage As Bitmap = Nothing

End Class
