' Result of hit-testing a point: which region was hit and, inside the grid, the item and sub-item
' with their indices, which stay -1 when none was hit, plus the pointer position within the
' sub-item.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Controls
  Friend Class ListViewHitInfo
    Public Enum Regions
      HeaderRow
      Grid
      OutOfBounds
    End Enum
    
    
    Public Region As Regions
    Public Item As ListView.ListViewItem
    Public ItemIndex As Integer = -1
    Public SubItem As ListView.ListViewSubItem
    Public ColumnIndex As Integer = -1
    Public SubItemMousePosition As Point
  End Class
End Namespace
