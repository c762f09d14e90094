' Provides menu items that use the default font. When more than one monitor is attached, they
' replace their drop-down with a CustomToolStripDropDown, so sub-menus open toward the side with
' room. The swap happens in the constructors, so the monitor count is read when each item is
' built.
Namespace Controls

	Friend Class CustomToolStripMenuItem
		Inherits ToolStripMenuItem

#Region "Methods"

		Public Sub New()

			Me.Font = Fonts.Default

			If Screen.AllScreens.Length > 1 Then
				' The drop-down the base created is disposed before it is replaced.
				Me.DropDown.Dispose()
				Me.DropDown = New CustomToolStripDropDown()
			End If

		End Sub

		Public Sub New(ByVal text As String)

			MyBase.New(text)

			Me.Font = Fonts.Default

			If Screen.AllScreens.Length > 1 Then
				Me.DropDown.Dispose()
				Me.DropDown = New CustomToolStripDropDown()
			End If

		End Sub

		''' <summary>
		''' Keeps the drop-down the base class creates, without the multi-monitor swap.
		''' </summary>
		Public Sub New(ByVal text As String, ByVal defaultDropdown As Boolean)

			MyBase.New(text)

			Me.Font = Fonts.Default

		End Sub

		Public Sub New(ByVal text As String, ByVal onclick As EventHandler)

			MyBase.New(text, Nothing, onclick)

			Me.Font = Fonts.Default

			If Screen.AllScreens.Length > 1 Then
				Me.DropDown.Dispose()
				Me.DropDown = New CustomToolStripDropDown()
			End If

		End Sub

		Public Sub New(ByVal text As String, ByVal onclick As EventHandler, ByVal tag As Object)

			MyBase.New(text, Nothing, onclick)

			Me.Tag = tag
			Me.Font = Fonts.Default

			If Screen.AllScreens.Length > 1 Then
				Me.DropDown.Dispose()
				Me.DropDown = New CustomToolStripDropDown()
			End If

		End Sub

		''' <summary>
		''' Vertical padding is 0 at normal DPI and one DPI-scaled pixel on high-DPI displays;
		''' horizontal padding keeps the base values.
		''' </summary>
		Protected NotOverridable Overrides ReadOnly Property DefaultPadding() As Padding
			Get
				If Not Display.IsHighDpi Then
					Return New Padding(MyBase.DefaultPadding.Left, 0, MyBase.DefaultPadding.Right, 0)
				Else
					Return New Padding(MyBase.DefaultPadding.Left, Display.DpiScaledPx(1), MyBase.DefaultPadding.Right, Display.DpiScaledPx(1))
				End If
			End Get
		End Property

#End Region

	End Class

	''' <summary>
	''' Abstract item carrying an optional text-render delegate; it is built through the text
	''' constructor, so it gets the same drop-down swap.
	''' </summary>
	Friend MustInherit Class CustomRenderedToolStripMenuItem
		Inherits CustomToolStripMenuItem

#Region "Fields"

		Public TextRendererOverride As CustomToolStripMenuItemRenderDelegate = Nothing

#End Region

#Region "Constructors"

		Public Sub New(ByVal text As String)

			MyBase.New(text)

		End Sub

#End Region

	End Class

End Namespace
