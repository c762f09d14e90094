' Serves as the drop-down for menu items' sub-menus on multi-monitor systems. When only its
' location is being set, it chooses the owner item's DropDownDirection. The sub-menu then opens to
' the left when opening right would pass the right edge of the monitor's working area. It mirrors
' the sub-menu branch of CustomContextMenuStrip.SetBoundsCore, without the system-tray case.
Namespace Controls

	Friend Class CustomToolStripDropDown
		Inherits ContextMenuStrip

#Region "Methods"

		Public Sub New()
		End Sub

		Protected Overrides Sub SetBoundsCore(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal specified As BoundsSpecified)

			If specified = BoundsSpecified.Location AndAlso Screen.AllScreens.Length > 1 Then
				If Me.OwnerItem IsNot Nothing Then

					Try

						Dim item As CustomToolStripMenuItem = DirectCast(Me.OwnerItem, CustomToolStripMenuItem)

						If item.Owner Is Nothing Then
							item.DropDownDirection = ToolStripDropDownDirection.Default
						Else

							Dim openX As Integer = item.Owner.Bounds.Right - Display.DpiScaledPx(16)
							Dim screenRight As Integer = Screen.GetWorkingArea(New Point(openX, y)).Right - 1

							' With openX 1800, width 200 and screen right 1919, 2000 > 1919, so the
							' sub-menu opens left.
							If openX + width > screenRight Then
								item.DropDownDirection = ToolStripDropDownDirection.Left
							Else
								item.DropDownDirection = ToolStripDropDownDirection.Default
							End If

						End If

					Catch
					End Try

				End If

			End If

			MyBase.SetBoundsCore(x, y, width, height, specified)

		End Sub

#End Region

	End Class

End Namespace
