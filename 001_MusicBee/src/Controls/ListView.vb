' Declares the events, colour sets and state of a list control derived from Win32Control that also
' serves as a selectable panel. Shared fields, such as the tick image and the column image buffer,
' are common to every instance, while the grid, cached rows and mouse positions belong to each
' control.
Imports System.Collections.Generic
Imports System.Threading
Imports System.Drawing.Imaging

Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles
Imports System.Windows.Forms.VisualStyles.VisualStyleElement


Namespace Controls
Partial Friend Class ListView
	Inherits Win32Control
	Implements ISelectablePanel

	' Static ---------------------------------------------------------------------------------------------------------

	Public Shared ReadOnly ColumnsHeaderHeight As Integer = Display.DefaultFontHeight + Display.DpiScaledPx(7) + 1
	''' <summary>
	''' Starts as Nothing and is shared by all instances, so setting it from one list sets it for
	''' every list.
	''' </summary>
	Private Shared tickImage As Bitmap = Nothing
	
	Private Shared columnImageBuffer As New Win32.GdiBuffer


	' Public ---------------------------------------------------------------------------------------------------------

	Public Event ColumnsReordering As ColumnsReorderingEventHandler
	Public Event ColumnsReordered As ColumnsReorderedEventHandler
	Public Event ColumnWidthChanging As ColumnWidthChangingEventHandler
	Public Event ColumnWidthChanged As ColumnWidthChangedEventHandler
	Public Event ColumnSortOrderChanging As ColumnSortOrderChangingEventHandler
	Public Event ColumnSortOrderChanged As EventHandler
	Public Event SelectedIndexChanged As SelectedIndexChangedEventHandler
	Public Event QueryEditAllowed As QueryEditAllowedEventHandler
	Public Event BeforeEdit As EditEventHandler
	Public Event AfterEdit As EditEventHandler
	Public Event ItemCheck As ItemCheckEventHandler
	Public Event ItemCheckedChanged As ItemCheckedChangedEventHandler
	Public Event DrawItem As DrawItemEventHandler
	Public Event Scroll As ScrollEventHandler
	Public Event BeforeRowSelect As BeforeRowSelectEventHandler
	''' <summary>
	''' Shadows hides the inherited Control events of the same names. Handlers attached through a
	''' ListView reference bind to these declarations, while code holding a base Control reference
	''' still sees the originals.
	''' </summary>
	Public Shadows Event Enter As EventHandler
	Public Shadows Event Leave As EventHandler
	Public Shadows Event Click As EventHandler
	Public Shadows Event DoubleClick As EventHandler
	Public Shadows Event KeyDown As KeyEventHandler

	Public RowColors As ColorSet
	Public AlternateRowColors As ColorSet
	Public CheckBoxColors As ColorSet

	Public CustomHoverTextHandler As CustomHoverTextDelegate

	''' <summary>
	''' Being ReadOnly, the grid can only be assigned during construction and cannot be replaced
	''' afterwards.
	''' </summary>
	Protected ReadOnly grid As ListViewGrid
	Private calculatedColumnsWidth As Integer
	Private cachedAddItems As List(Of String())
	Private newMousePos As Point
	Private lastMousePos As Point


End Class
End Namespace
