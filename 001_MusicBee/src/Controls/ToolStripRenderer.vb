Namespace Controls
	''' <summary>
	''' Draws tool strips, drop-down menus and menu items in the current theme's colors. Each
	''' override falls back to the base professional renderer when the theme asks for system colors,
	''' or for the case it leaves alone.
	''' </summary>
	Friend NotInheritable Class ToolStripRenderer
		Inherits ToolStripProfessionalRenderer
		''' <summary>
		''' Used as a set keyed by the bitmap object itself, and shared by every renderer instance.
		''' RemapColors changes the check bitmap in place, so this stops the same image being
		''' remapped again on later paints. Once a bitmap is in here, it is never remapped again on
		''' later calls.
		''' </summary>
		Private Shared ReadOnly recoloredImages As New Dictionary(Of Bitmap, Bitmap)()

		' ReSharper disable once RedundantBaseConstructorCall
		Public Sub New()
			' The color table reads UseSystemColors once, when it is constructed. Its color
			' properties read the theme each time they are asked for.
			MyBase.New(New ToolStripColorTable())
		End Sub

		''' <summary>
		''' Drop-down menus are cleared to the theme's menu background. Any other themed strip is
		''' cleared to its own BackColor. Menu strips of type MenuStrip.MenuStripBase always get the
		''' base painting.
		''' </summary>
		Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
			If Settings.CurrentTheme.Settings.UseSystemColors OrElse TypeOf e.ToolStrip Is MenuStrip.MenuStripBase Then
				MyBase.OnRenderToolStripBackground(e)
				Return
			End If
			If TypeOf e.ToolStrip Is ToolStripDropDownMenu Then
				e.Graphics.Clear(Settings.CurrentTheme.Colors.ToolStrip.MenuItemBackground)
				Return
			End If
			e.Graphics.Clear(e.ToolStrip.BackColor)
		End Sub

		''' <summary>
		''' Draws the check box itself unless both the check box border and the selected-button
		''' border are empty. If only the check box border is empty, fixed colors are used: a light
		''' gray fill (200,200,200) and a dark gray outline (70,70,70).
		''' </summary>
		Protected Overrides Sub OnRenderItemCheck(e As ToolStripItemImageRenderEventArgs)
			If Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.BorderColor.IsEmpty AndAlso Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.BorderColor.IsEmpty Then
				MyBase.OnRenderItemCheck(e)
				Return
			End If

			' Grows the image area by one pixel left and up, with width +2 and height +1. For
			' example, an image rectangle of (4,3,16,16) becomes (3,2,18,17). Because
			' DrawRectangle covers Width+1 by Height+1 pixels, the outline then spans x 3..21 and
			' y 2..19.
			Dim r As New Rectangle(e.ImageRectangle.X - 1, e.ImageRectangle.Y - 1, e.ImageRectangle.Width + 2, e.ImageRectangle.Height + 1)

			Dim c As Color
			If Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.BorderColor.IsEmpty Then
				c = Color.FromArgb(200, 200, 200)
			Else
				' A selected item takes the selected check box colors. Otherwise it takes the
				' plain check box colors.
				c = (If(e.Item.Selected, Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBoxSelected, Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox)).BackColor
			End If
			Using brush As New SolidBrush(c)
				e.Graphics.FillRectangle(brush, r)
			End Using

			If Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.BorderColor.IsEmpty Then
				c = Color.FromArgb(70, 70, 70)
			Else
				c = (If(e.Item.Selected, Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBoxSelected, Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox)).BorderColor
			End If
			Using bordercolor As New Pen(c)
				e.Graphics.DrawRectangle(bordercolor, r)
			End Using

			' Recoloring only happens when the theme sets a check foreground color and the image
			' is a Bitmap. The bitmap is drawn at its own size at the image location, with no
			' scaling.
			If Not Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.ForeColor.IsEmpty AndAlso TypeOf e.Image Is Bitmap Then
				Dim img As Bitmap = CType(e.Image, Bitmap)
				If Not recoloredImages.ContainsKey(img) Then
					ImagingHelper.RemapColors(img, Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.ForeColor, True)
					recoloredImages.Add(img, img)
				End If
				e.Graphics.DrawImage(img, e.ImageRectangle.Location)
			ElseIf e.Image Is Nothing Then
				' Mono hands a checked menu item no check image (its own renderer then draws the
				' glyph): the check glyph is drawn in the box.
				ControlPaint.DrawMenuGlyph(e.Graphics, e.ImageRectangle, MenuGlyph.Checkmark)
			Else
				' An image that is not a Bitmap is drawn unchanged.
				e.Graphics.DrawImage(e.Image, e.ImageRectangle.Location)
			End If
		End Sub

		''' <summary>
		''' Themed strips get a one-pixel border in MenuBorder. Menu strips and system-color mode
		''' use the base border.
		''' </summary>
		Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
			If Settings.CurrentTheme.Settings.UseSystemColors OrElse TypeOf e.ToolStrip Is MenuStrip.MenuStripBase Then
				MyBase.OnRenderToolStripBorder(e)
				Return
			End If

			' With no connected area, a full outline is drawn one pixel inside the bounds, so the
			' right and bottom edges stay visible.
			If e.ConnectedArea.IsEmpty Then
				Using pen As New Pen(Settings.CurrentTheme.Colors.ToolStrip.MenuBorder)
					e.Graphics.DrawRectangle(pen, New Rectangle(0, 0, e.AffectedBounds.Width - 1, e.AffectedBounds.Height - 1))
				End Using
			Else
				Using pen As New Pen(Settings.CurrentTheme.Colors.ToolStrip.MenuBorder)
					e.Graphics.DrawLine(pen, 0, 0, 0, e.AffectedBounds.Height - 1)
					' The top edge starts at ConnectedArea.Right, which leaves a gap where the
					' drop-down meets its owner item. For example, with a width of 100 and a
					' connected area ending at 40, the top line runs from x 40 to 99.
					e.Graphics.DrawLine(pen, e.ConnectedArea.Right, 0, e.AffectedBounds.Width - 1, 0)
					e.Graphics.DrawLine(pen, e.AffectedBounds.Width - 1, 0, e.AffectedBounds.Width - 1, e.AffectedBounds.Height - 1)
					e.Graphics.DrawLine(pen, 0, e.AffectedBounds.Height - 1, e.AffectedBounds.Width - 1, e.AffectedBounds.Height - 1)
				End Using
			End If
		End Sub

		''' <summary>
		''' Maps the professional renderer's color slots onto theme colors. Every gradient's begin,
		''' middle and end return the same color, so gradients paint as flat fills.
		''' </summary>
		Private NotInheritable Class ToolStripColorTable
			Inherits ProfessionalColorTable
			Public Sub New()
				UseSystemColors = Settings.CurrentTheme.Settings.UseSystemColors
			End Sub

			Public Overrides ReadOnly Property MenuItemBorder() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuParentHighlightBorder
				End Get
			End Property
			Public Overrides ReadOnly Property MenuItemSelectedGradientBegin() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuParentHighlightBackColor
				End Get
			End Property
			Public Overrides ReadOnly Property MenuItemSelectedGradientEnd() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuParentHighlightBackColor
				End Get
			End Property
			Public Overrides ReadOnly Property MenuItemPressedGradientBegin() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuParentPressedBackColor
				End Get
			End Property
			Public Overrides ReadOnly Property MenuItemPressedGradientMiddle() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuParentPressedBackColor
				End Get
			End Property
			Public Overrides ReadOnly Property MenuItemPressedGradientEnd() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuParentPressedBackColor
				End Get
			End Property
			Public Overrides ReadOnly Property MenuBorder() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuBorder
				End Get
			End Property
			Public Overrides ReadOnly Property MenuItemSelected() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemHighlightBg
				End Get
			End Property
			Public Overrides ReadOnly Property ImageMarginGradientBegin() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemMargin
				End Get
			End Property
			Public Overrides ReadOnly Property ImageMarginGradientMiddle() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemMargin
				End Get
			End Property
			Public Overrides ReadOnly Property ImageMarginGradientEnd() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemMargin
				End Get
			End Property
			Public Overrides ReadOnly Property CheckBackground() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBox.BackColor
				End Get
			End Property
			Public Overrides ReadOnly Property CheckSelectedBackground() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBoxSelected.BackColor
				End Get
			End Property
			''' <summary>
			''' The pressed check background reuses the selected check color, so there is no
			''' separate pressed state.
			''' </summary>
			Public Overrides ReadOnly Property CheckPressedBackground() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemCheckBoxSelected.BackColor
				End Get
			End Property
			Public Overrides ReadOnly Property SeparatorDark() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemSeparator
				End Get
			End Property
			''' <summary>
			''' Both separator slots return one color, so separators have no light/dark relief.
			''' </summary>
			Public Overrides ReadOnly Property SeparatorLight() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemSeparator
				End Get
			End Property
			Public Overrides ReadOnly Property ButtonSelectedBorder() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.BorderColor
				End Get
			End Property
			Public Overrides ReadOnly Property ButtonSelectedGradientBegin() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.BackColor
				End Get
			End Property
			Public Overrides ReadOnly Property ButtonSelectedGradientMiddle() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.BackColor
				End Get
			End Property
			Public Overrides ReadOnly Property ButtonSelectedGradientEnd() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.BackColor
				End Get
			End Property
			''' <summary>
			''' Pressed buttons reuse the selected-button colors for their border and fill.
			''' </summary>
			Public Overrides ReadOnly Property ButtonPressedBorder() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.BorderColor
				End Get
			End Property
			Public Overrides ReadOnly Property ButtonPressedGradientBegin() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.BackColor
				End Get
			End Property
			Public Overrides ReadOnly Property ButtonPressedGradientMiddle() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.BackColor
				End Get
			End Property
			Public Overrides ReadOnly Property ButtonPressedGradientEnd() As Color
				Get
					Return Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.BackColor
				End Get
			End Property
		End Class

		''' <summary>
		''' Items of type CustomRenderedToolStripMenuItem get no background from this renderer.
		''' </summary>
		Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
			If TypeOf e.Item Is CustomRenderedToolStripMenuItem Then Return
			MyBase.OnRenderMenuItemBackground(e)
		End Sub

		''' <summary>
		''' First sets e.TextColor from the theme (skipped in system-color mode), then draws the
		''' text one of several ways, then may add a highlight border.
		''' </summary>
		Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
			If Not Settings.CurrentTheme.Settings.UseSystemColors Then
				If TypeOf e.ToolStrip Is MenuStrip.MenuStripBase Then
					' On a menu strip, the pressed fore color wins over the highlight fore color.
					' If neither applies or both are empty, e.TextColor keeps the value it came in
					' with.
					If e.Item.Pressed AndAlso Not Settings.CurrentTheme.Colors.ToolStrip.MenuParentPressedForeColor.IsEmpty Then
						e.TextColor = Settings.CurrentTheme.Colors.ToolStrip.MenuParentPressedForeColor
					ElseIf e.Item.Selected AndAlso Not Settings.CurrentTheme.Colors.ToolStrip.MenuParentHighlightForeColor.IsEmpty Then
						e.TextColor = Settings.CurrentTheme.Colors.ToolStrip.MenuParentHighlightForeColor
					End If
				Else
					If TypeOf e.Item Is ToolStripButton OrElse TypeOf e.Item Is ToolStripSplitButton Then
						' A TextOverride set on a CustomToolStrip beats every other button color.
						' If MenuItemButtonText is empty, buttons use MenuItemText whatever their
						' state.
						If TypeOf e.ToolStrip Is CustomToolStrip AndAlso Not Settings.CurrentTheme.Colors.Toolbar.TextOverride.IsEmpty Then
							e.TextColor = Settings.CurrentTheme.Colors.Toolbar.TextOverride
						ElseIf Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonText.IsEmpty Then
							e.TextColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemText
						ElseIf e.Item.Selected OrElse TypeOf e.Item Is ToolStripSplitButton AndAlso CType(e.Item, ToolStripSplitButton).Pressed Then
							e.TextColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.ForeColor
						Else
							e.TextColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonText
						End If
					Else
						If TypeOf e.ToolStrip Is CustomToolStrip AndAlso Not Settings.CurrentTheme.Colors.Toolbar.TextOverride.IsEmpty Then
							e.TextColor = Settings.CurrentTheme.Colors.Toolbar.TextOverride
						ElseIf e.Item.Enabled Then
							' An enabled item uses the highlight foreground only when it is
							' selected and that color is set. Otherwise it uses the normal text
							' color.
							e.TextColor = If(e.Item.Selected AndAlso Not Settings.CurrentTheme.Colors.ToolStrip.MenuItemHighlightFg.IsEmpty, Settings.CurrentTheme.Colors.ToolStrip.MenuItemHighlightFg, Settings.CurrentTheme.Colors.ToolStrip.MenuItemText)
						Else
							e.TextColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemTextDisabled
						End If
					End If
				End If
			End If

			Dim customitem As CustomRenderedToolStripMenuItem = TryCast(e.Item, CustomRenderedToolStripMenuItem)
			If customitem IsNot Nothing Then
				' The item's own delegate draws the text using the color chosen above. Returning
				' here also skips the highlight border below.
				customitem.TextRendererOverride.Invoke(e)
				Return
			End If

			Dim menu As MenuStrip.MenuStripBase = TryCast(e.ToolStrip, MenuStrip.MenuStripBase)
			' Glass menus are drawn in black with DrawString, centered vertically, with the hotkey
			' prefix shown so the "&" letter is underlined.
			If menu IsNot Nothing AndAlso menu.IsInGlass Then
				Using format = New StringFormat
					format.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
					format.LineAlignment = StringAlignment.Center
					e.Graphics.DrawString(e.Text, e.TextFont, Brushes.Black, e.TextRectangle, format)
				End Using
			ElseIf Settings.CurrentTheme.Settings.UseSystemColors Then
				MyBase.OnRenderItemText(e)

			Else
				' In themed mode the text is drawn with TextRenderer, using the color chosen above
				' and the event's own format flags.
				TextRenderer.DrawText(e.Graphics, e.Text, e.TextFont, e.TextRectangle, e.TextColor, e.TextFormat)
			End If

			' The highlight border is drawn only when all of these hold: theme colors are in use,
			' the item is selected, MenuItemHighlightBorder is set, the strip is not a menu strip,
			' and the item is not a button or split button.
			If Not (Settings.CurrentTheme.Settings.UseSystemColors OrElse Not e.Item.Selected OrElse Settings.CurrentTheme.Colors.ToolStrip.MenuItemHighlightBorder.IsEmpty OrElse TypeOf e.ToolStrip Is MenuStrip.MenuStripBase OrElse TypeOf e.Item Is ToolStripButton OrElse TypeOf e.Item Is ToolStripSplitButton) Then
				Using pen As New Pen(Settings.CurrentTheme.Colors.ToolStrip.MenuItemHighlightBorder)
					' Inset two pixels on the left. For example, an item 120 wide gets an outline
					' from x 2 to 118, and from y 0 to Height-1.
					e.Graphics.DrawRectangle(pen, New Rectangle(2, 0, e.Item.Width - 4, e.Item.Height - 1))
				End Using
			End If
		End Sub

		Protected Overrides Sub OnRenderArrow(e As ToolStripArrowRenderEventArgs)
			' In system-color mode ArrowColor is left as passed in. In every mode the base
			' renderer draws the arrow.
			If Not Settings.CurrentTheme.Settings.UseSystemColors Then
				If e.Item.Enabled Then
					Dim btn = TryCast(e.Item, ToolStripSplitButton)
					' A pressed split button's arrow matches its selected fore color, the same
					' color its text gets.
					If btn IsNot Nothing AndAlso btn.Pressed Then
						e.ArrowColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.ForeColor
					Else
						e.ArrowColor = If(e.Item.Selected AndAlso Not Settings.CurrentTheme.Colors.ToolStrip.MenuItemHighlightFg.IsEmpty, Settings.CurrentTheme.Colors.ToolStrip.MenuItemHighlightFg, Settings.CurrentTheme.Colors.ToolStrip.MenuItemText)
					End If
				Else
					e.ArrowColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemTextDisabled
				End If
			End If
			MyBase.OnRenderArrow(e)
		End Sub
	End Class

	''' <summary>
	''' Orders menu items by their Text through the logical string comparison, which compares runs
	''' of digits by numeric value. For example, "Item 9" sorts before "Item 10".
	''' </summary>
	Friend NotInheritable Class ToolStripStringAndNumberComparer
		Inherits Comparer(Of CustomToolStripMenuItem)
		' ReSharper disable once RedundantBaseConstructorCall
		Public Sub New()
			MyBase.New()
		End Sub
		Public Overrides Function Compare(item1 As CustomToolStripMenuItem, item2 As CustomToolStripMenuItem) As Integer
			' Both items must be non-Nothing, since Text is read from each without a check.
			Return Win32.StrCmpLogicalW(item1.Text, item2.Text)
		End Function
	End Class
End Namespace
