' Hosts the main menu either as a horizontal menu bar or as a vertical pop-up menu, chosen by
' Orientation when UpdateConfiguration runs. The caller sets Items, Orientation and IsInGlass
' first. UpdateConfiguration then disposes the strip of the other orientation and builds the
' needed one around the same items. The horizontal bar is a child control that OnResize sizes to
' the client area. The vertical menu is shown by Show, which uses CustomContextMenuStrip's shared
' state to toggle it, and the nested MenuStripBase maintains the shared IsVisible flag.
Namespace Controls

	Friend NotInheritable Class MenuStrip
		Inherits Win32Control

#Region "Fields"

		''' <summary>
		''' Set by MenuStripBase while the horizontal menu is active, and shared by all instances.
		''' </summary>
		Public Shared IsVisible As Boolean = False
		Public Orientation As Orientation
		Private horizontalMenu As MenuStripBase
		Public IsInGlass As Boolean
		''' <summary>
		''' Used by both strips. Every item must be a CustomToolStripMenuItem, because the loops
		''' below cast each item to that type.
		''' </summary>
		Public Items As ToolStripItem()
		Private verticalMenu As CustomContextMenuStrip

#End Region

#Region "Methods"

		Public Sub New()

			MyBase.New(1)

			Me.SetStyle(ControlStyles.Opaque, False)
			Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

			' Makes sure the global tool strip renderer is installed before any strip is built.
			CustomToolStrip.InitialiseRenderer()

		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)

			If Not Me.horizontalMenu Is Nothing Then
				Me.horizontalMenu.Dispose()
			End If

			If Not Me.verticalMenu Is Nothing Then
				Me.verticalMenu.Dispose()
			End If

			MyBase.Dispose(disposing)

		End Sub

		Public Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)

			If Me.Orientation = Orientation.Horizontal Then

				If Not Me.verticalMenu Is Nothing Then
					' Clearing first removes the shared items, so they are not disposed along with
					' the old strip.
					Me.verticalMenu.Items.Clear()
					Me.verticalMenu.Dispose()
					Me.verticalMenu = Nothing
				End If

				If Me.horizontalMenu Is Nothing Then

					Me.horizontalMenu = New MenuStripBase

					Me.horizontalMenu.SuspendLayout()
					Me.horizontalMenu.Dock = DockStyle.None
					Me.horizontalMenu.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow
					Me.horizontalMenu.Padding = Me.Padding
					Me.horizontalMenu.Font = Fonts.Default
					Me.horizontalMenu.RenderMode = ToolStripRenderMode.Professional
					Me.horizontalMenu.Renderer = New ToolStripRenderer

					' Adding the items moves them into this strip.
					Me.horizontalMenu.Items.AddRange(Me.Items)

					' Horizontal items get zero vertical padding at any DPI, unlike their
					' DefaultPadding on high DPI.
					For Each item As CustomToolStripMenuItem In Me.Items
						item.Font = Fonts.Default
						item.Padding = New Padding(item.Padding.Left, 0, item.Padding.Right, 0)
					Next

					Me.horizontalMenu.ResumeLayout()

					Me.Controls.Add(Me.horizontalMenu)

				End If

				Me.horizontalMenu.IsInGlass = Me.IsInGlass

				' In glass, the menu gets fixed white and black colors and the host goes
				' transparent.
				If Me.horizontalMenu.IsInGlass Then

					Me.horizontalMenu.BackColor = Color.White
					Me.horizontalMenu.ForeColor = Color.Black
					Me.BackColor = Color.Transparent

				Else

					' An inline menu bar lets whatever is behind the host show through.
					If Settings.PanelConfiguration.MainForm.EffectiveMenuBarDock = MenuDock.Inline Then
						Me.BackColor = Color.Transparent
					Else
						Me.BackColor = Colors.Default.BackColor
					End If

					Me.horizontalMenu.BackColor = Colors.Default.BackColor
					Me.horizontalMenu.ForeColor = Colors.Default.ForeColor

				End If

			Else

				If Not Me.horizontalMenu Is Nothing Then
					Me.horizontalMenu.Items.Clear()
					Me.horizontalMenu.Dispose()
					Me.horizontalMenu = Nothing
				End If

				If Me.verticalMenu Is Nothing Then

					Me.verticalMenu = New CustomContextMenuStrip

					Me.verticalMenu.SuspendLayout()
					Me.verticalMenu.Font = Fonts.Default

					Me.verticalMenu.Items.AddRange(Me.Items)

					' One DPI-scaled pixel of vertical padding on high DPI, matching
					' CustomToolStripMenuItem.DefaultPadding.
					Dim paddingHeight As Int32 = If(Display.IsHighDpi, Display.DpiScaledPx(1), 0)

					For Each item As CustomToolStripMenuItem In Me.Items
						item.Font = Fonts.Default
						item.Padding = New Padding(item.Padding.Left, paddingHeight, item.Padding.Right, paddingHeight)
					Next

					Me.verticalMenu.ResumeLayout()

				End If

			End If

		End Sub

		Protected Overrides Sub OnResize(ByVal e As EventArgs)

			MyBase.OnResize(e)

			If Me.Orientation = Orientation.Horizontal Then

				If Not Me.horizontalMenu Is Nothing Then
					Me.horizontalMenu.Bounds = Me.ClientRectangle
				End If

			End If

		End Sub

		Public ReadOnly Property FixedSize() As Size
			Get

				' A width of 0 leaves the width to the layout; the height is the default font
				' height plus five scaled pixels.
				Return New Size(0, Display.DefaultFontHeight + Display.DpiScaledPx(5))

			End Get
		End Property

		Public Sub Show(ByVal parent As Control, ByVal pt As Point)

			' A click while any such menu is open closes the menu instead of opening it again.
			If CustomContextMenuStrip.IsVisible Then
				Me.verticalMenu.Hide()
				Return
			End If

			' 2,500,000 ticks is 0.25 s, so a menu closed less than a quarter second ago is not
			' reopened; the click that closed it cannot bring it straight back.
			If DateTime.UtcNow.Ticks > CustomContextMenuStrip.LastClosed.Ticks + 2500000 Then
				Me.verticalMenu.Show(parent, pt)
			End If

		End Sub

#End Region

		Public Class MenuStripBase
			Inherits System.Windows.Forms.MenuStrip

#Region "Fields"

			Public IsInGlass As Boolean

#End Region

#Region "Methods"

			Public Sub New()
			End Sub

			Protected Overrides Sub OnMenuActivate(ByVal e As EventArgs)

				' Lets other code tell when the horizontal bar is in menu mode.
				MenuStrip.IsVisible = True
				MyBase.OnMenuActivate(e)

			End Sub

			Protected Overrides Sub OnMenuDeactivate(ByVal e As EventArgs)

				MenuStrip.IsVisible = False
				MyBase.OnMenuDeactivate(e)

			End Sub

			Protected Overrides Sub WndProc(ByRef m As Message)

				' Same result change as CustomToolStrip.WndProc: the activating click is passed on
				' to the menu item.
				MyBase.WndProc(m)

				If m.Msg = &H21 Then 'WM_MOUSEACTIVATE
					If m.Result.ToInt32() = 2 Then 'MA_ACTIVATEANDEAT

						m.Result = New IntPtr(1) 'NoActivate

					End If
				End If

			End Sub

#End Region

		End Class

	End Class

End Namespace
