' Supplies the themed tool strip used across the controls, along with shared colors for themed
' buttons. The shared constructor captures system highlight colors once. InitialiseRenderer
' installs one global renderer that every strip in ManagerRenderMode draws with. Each instance
' takes its colors from the current theme when it is built. GetButtonSurface mixes theme colors
' and the captured system colors into a button surface, which GetCloseHighlightedButton hands to
' the image generator.
Imports System.ComponentModel

Namespace Controls

	Friend NotInheritable Class CustomToolStrip
		Inherits ToolStrip

#Region "Fields"

		''' <summary>
		''' Read by GetButtonSurface when the theme uses system colors.
		''' </summary>
		Public Shared ButtonCheckedHighlight As Color
		Public Shared ButtonCheckedHighlightBorder As Color
		''' <summary>
		''' Holds the table's pressed highlight, not its selected highlight.
		''' </summary>
		Public Shared ButtonSelectedHighlight As Color
		Private Shared isColorTableInitialised As Boolean = False
		Private elementState As ControlElementState = ControlElementState.Default
		Private _ShowBorders As Boolean
		Public Colors As ColorElement

#End Region

#Region "Methods"

		Shared Sub New()

			' UseSystemColors makes the table return system-derived colors rather than
			' visual-style colors.
			Dim table As ProfessionalColorTable = New ProfessionalColorTable() With {.UseSystemColors = True}

			CustomToolStrip.ButtonCheckedHighlight = table.ButtonCheckedHighlight
			CustomToolStrip.ButtonCheckedHighlightBorder = table.ButtonCheckedHighlightBorder
			CustomToolStrip.ButtonSelectedHighlight = table.ButtonPressedHighlight

		End Sub

		Public Sub New()

			MyBase.New()

			Me.ShowBorders = True
			' The theme colors are only stored here; Initialise must be called to apply them to
			' BackColor and ForeColor.
			Me.Colors = Settings.CurrentTheme.Colors.Toolbar.Body
			Me.Font = Fonts.Default
			' Makes the strip draw with ToolStripManager.Renderer, which InitialiseRenderer sets
			' just after.
			Me.RenderMode = ToolStripRenderMode.ManagerRenderMode

			InitialiseRenderer()

		End Sub

		Public Sub Initialise()

			Me.BackColor = Colors.BackColor
			Me.ForeColor = Colors.ForeColor

		End Sub

		Public Shared Sub InitialiseRenderer()

			' The flag is shared, so the global renderer is assigned once per process; later calls
			' keep whatever renderer is installed then.
			If Not CustomToolStrip.isColorTableInitialised Then

				CustomToolStrip.isColorTableInitialised = True

				ToolStripManager.Renderer = New ToolStripRenderer

			End If

		End Sub

		''' <summary>
		''' Hidden from the property grid and from designer serialization, so the font set in the
		''' constructor is not written into designer code.
		''' </summary>
		<Browsable(False)> _
		<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
		Public Overrides Property Font As Font
			Get

				Return MyBase.Font

			End Get
			Set(ByVal value As Font)

				MyBase.Font = value

			End Set
		End Property

		<DefaultValue(True)> _
		Public Property ShowBorders() As Boolean
			Get
				Return Me._ShowBorders
			End Get
			Set(ByVal value As Boolean)
				Me._ShowBorders = value
			End Set
		End Property

		Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

			MyBase.OnPaint(e)

			' With borders off, the edge pixels and two short bottom-corner segments are painted
			' over in the theme's background color.
			If Not Me.RenderMode = ToolStripRenderMode.System AndAlso Not Me.ShowBorders Then

				Colors.DrawRectangle(e.Graphics, ColorComponent.Background, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1))

				Colors.DrawLine(e.Graphics, ColorComponent.Background, 1, Me.Height - 2, 1, Me.Height - 1)
				Colors.DrawLine(e.Graphics, ColorComponent.Background, Me.Width - 2, Me.Height - 2, Me.Width - 1, Me.Height - 2)


			End If

		End Sub

		Protected Overrides Sub WndProc(ByRef m As Message)

			' The base handles the message first. A result of 2 is then changed to 1, so the click
			' that activates the window also reaches the strip's item instead of being discarded.
			MyBase.WndProc(m)

			If m.Msg = &H21 Then 'WM_MOUSEACTIVATE
				If m.Result.ToInt32() = 2 Then 'MA_ACTIVATEANDEAT

					m.Result = New IntPtr(1) 'NoActivate

				End If
			End If

		End Sub

		Public Shared Function GetButtonSurface(ByVal highlight As Boolean) As ColorElement

			Dim surface As ColorElement = Settings.CurrentTheme.Colors.Panel.BarHeader.Default

			' When highlighted, the back and border colors come either from the captured system
			' colors or from the theme's selected-button colors, depending on the theme's
			' UseSystemColors.
			If highlight Then
				If Settings.CurrentTheme.Settings.UseSystemColors Then
					surface.BackColor = CustomToolStrip.ButtonCheckedHighlight
					surface.BorderColor = CustomToolStrip.ButtonCheckedHighlightBorder
				Else
					surface.BackColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.BackColor
					surface.BorderColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.BorderColor
				End If
			End If

			' If the theme's button text color is empty, the menu text color is used for both the
			' highlighted and plain states.
			If Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonText.IsEmpty Then
				surface.ForeColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemText
			ElseIf highlight Then
				surface.ForeColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonSelected.ForeColor
			Else
				surface.ForeColor = Settings.CurrentTheme.Colors.ToolStrip.MenuItemButtonText
			End If

			Return surface

		End Function

		Public Shared Function GetCloseHighlightedButton() As Bitmap

			Return ImageGenerator.GetCloseButton(GetButtonSurface(True), True)

		End Function

#End Region

	End Class

End Namespace
