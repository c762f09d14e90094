' Single-column list view that keeps the object behind each row: the row shows the object's
' ToString, while a parallel list holds the object itself, so Items and SelectedItem return what
' was added. AddItem, AddItems, the Items setter and Clear each update both the object list and
' the base rows, so an index means the same row in both. All rows share one colour set. Disabling
' the control swaps in the disabled row colour and hides the scroll bar.
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class ListBox
        Inherits ListView


    Public Sub New()
      SetListBoxConfiguration(0, TextTrimStyle.Clip)
      hotTracking = False
      ' Row height is the default font height plus 2 pixels, scaled for the display DPI.
      ItemHeight = Display.DefaultFontHeight + Display.DpiScaledPx(2)
    End Sub


    Public Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)
      MyBase.UpdateConfiguration(reset)
      ' Rows and alternate rows both take the one Colors set, so the list is not striped.
      grid.Colors                 = Colors
      grid.ScrollBarColors = ScrollBarColors
      RowColors           = Colors
      AlternateRowColors = Colors
    End Sub


    Public Overrides Sub Clear()
      MyBase.Clear()
      ' The object list is cleared along with the rows; otherwise later indices would point at
      ' stale objects.
      Me.addedObjects.Clear()
    End Sub


    Public Sub AddItem(ByVal item As Object)
      ' The object is stored at the same index its row gets in the base list.
      Me.addedObjects.Add(item)
      MyBase.AddItem(item.ToString)
    End Sub


    Public Sub AddItems(ByVal items() As Object)
      ' The texts are gathered into one array, so the base list adds all the rows in a single
      ' call.
      Me.addedObjects.AddRange(items)

      Dim index As Integer
      Dim values(items.Length - 1) As String
      For index = 0 To values.Length - 1
        values(index) = items(index).ToString
      Next index

      MyBase.AddItems(values)
    End Sub


    Default Public Overloads Property Items(ByVal index As Integer) As Object
      Get
        Return Me.addedObjects(index)
      End Get

      Set(ByVal Value As Object)
        Me.addedObjects(index) = Value
        ' Replacing an object also rewrites the text of the row's first cell.
        MyBase.Items(index)(0).Text = Value.ToString
      End Set
    End Property


    Public ReadOnly Property SelectedItem() As Object
      Get
        If SelectedIndex = -1 Then
          Return Nothing
        End If
        Return Me.addedObjects(SelectedIndex)
      End Get
    End Property


    Private ReadOnly addedObjects As New List(Of Object)


    Protected Overrides Sub OnElementStateChanged()
      ' The row colours are captured once, on the first state change, and later serve as the
      ' source for both the enabled and disabled looks.
      If Not Me.savedColorsInitialised Then
        Me.savedPanelColors = RowColors
        Me.savedColorsInitialised = True
      End If

      If Enabled Then
        RowColors.Default = Me.savedPanelColors.Default
      Else
        RowColors.Default = Me.savedPanelColors.Disabled
      End If

      AlternateRowColors = RowColors
      ' A disabled list also has its scroll bar suppressed, and the grid is then repainted with
      ' the new colours.
      grid.SuppressScrollBarVisibility(Not Enabled)
      grid.Invalidate()
    End Sub


    Private savedPanelColors As ColorSet
    Private savedColorsInitialised As Boolean = False
  End Class
End Namespace
