' Keeps context menus and their sub-menus on the visible monitor when more than one monitor is
' attached. It also records, in shared state, whether any such menu is open and when one last
' closed. The position fix runs in SetBoundsCore before the base applies the bounds. A top-level
' menu has its x pulled left, while a sub-menu sets its owner item's drop direction instead.
' OnOpened and OnClosed maintain the shared IsVisible and LastClosed, which MenuStrip.Show reads
' to toggle a menu.
Imports System.ComponentModel

Namespace Controls

	Friend Class CustomContextMenuStrip
		Inherits ContextMenuStrip

		''' <summary>
		''' Shared by every instance, so it reports whether any menu of this type is open, not only
		''' this one.
		''' </summary>
		Public Shared IsVisible As Boolean = False
		''' <summary>
		''' UTC time of the most recent close of any instance; MenuStrip.Show compares it with the
		''' current time.
		''' </summary>
		Public Shared LastClosed As DateTime
		''' <summary>
		''' When set, positions are checked against the whole primary screen rather than the working
		''' area of the owner's monitor.
		''' </summary>
		Public IsSystemTray As Boolean = False

		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(ByVal container As IContainer)
			MyBase.New(container)
		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)

			' Cleared here as well when this menu is still open, because a menu disposed while open raises no Closed event.
			If Me.Visible Then
				IsVisible = False
			End If
			MyBase.Dispose(disposing)

		End Sub


		Protected Overrides Sub SetBoundsCore(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal specified As BoundsSpecified)

			' Only plain moves on multi-monitor setups are adjusted; any exception inside leaves x
			' as it was passed in.
			If specified = BoundsSpecified.Location AndAlso Screen.AllScreens.Length > 1 Then

				Try

					If Me.OwnerItem Is Nothing Then

						Dim screenRight As Integer
						Dim area As Rectangle

						If Me.IsSystemTray Then
							area = Screen.PrimaryScreen.Bounds
							screenRight = area.Right - 1
						Else
							' When the active window owns other forms, the foreground window is
							' preferred, so a menu opened from an owned dialog measures that
							' dialog's monitor.
							Dim owner As Form = If(MusicBeeApplication.ActiveWindow.OwnedForms.Length = 0, Nothing, TryCast(Control.FromHandle(Win32.GetForegroundWindow()), Form))

							If owner Is Nothing Then
								owner = MusicBeeApplication.ActiveWindow
							End If

							area = owner.Bounds

							' Probes a point just inside the owner's top-right corner, so the
							' working area used is that of the monitor holding that corner.
							Dim probePoint As Point = New Point(area.Right - Display.DpiScaledPx(16), area.Top + Display.DpiScaledPx(8))

							area = Screen.GetWorkingArea(probePoint)
							screenRight = area.Right - 1
						End If

						' Shifts the menu left so its right edge stays on screen. With screenRight 1919,
						' x 1800 and width 200, x becomes 1719.
						If x + width > screenRight Then
							x = screenRight - width
						End If
					Else

						' A sub-menu's x is left alone; its owner item's DropDownDirection decides
						' which side it opens on. The cast throws for any other item type, and
						' that exception is swallowed.
						Dim item As CustomToolStripMenuItem = DirectCast(Me.OwnerItem, CustomToolStripMenuItem)

						If item.Owner Is Nothing Then
							item.DropDownDirection = ToolStripDropDownDirection.Default
						Else

							Dim area As Rectangle = item.Owner.Bounds
							Dim openX As Integer = area.Right - Display.DpiScaledPx(16)
							Dim screenRight As Integer

							If Me.IsSystemTray Then
								area = Screen.PrimaryScreen.Bounds
								screenRight = area.Right - 1
							Else
								area = Screen.GetWorkingArea(New Point(openX, y))
								screenRight = area.Right - 1
							End If

							If openX + width > screenRight Then
								item.DropDownDirection = ToolStripDropDownDirection.Left
							Else
								item.DropDownDirection = ToolStripDropDownDirection.Default
							End If

						End If

					End If

				Catch
				End Try

			End If

			MyBase.SetBoundsCore(x, y, width, height, specified)

		End Sub

		Protected Overrides Sub OnOpened(ByVal e As EventArgs)

			IsVisible = True

			MyBase.OnOpened(e)

		End Sub

		Protected Overrides Sub OnClosed(ByVal e As ToolStripDropDownClosedEventArgs)

			IsVisible = False
			LastClosed = DateTime.UtcNow

			MyBase.OnClosed(e)

		End Sub

	End Class

End Namespace
