' List view that stores no rows itself: its grid asks caller-supplied delegates for each cell's
' text and for reading or writing a row's checked state. The base constructor is given the nested
' grid type to create, which is why Me.grid can be cast to that type when handlers are attached.
' Header, input, scroll-bar and row colours come from the current theme at construction, and rows
' and alternate rows share one colour set.
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class VirtualListView
        Inherits ListView

    Public Sub New()
      MyBase.New(GetType(OwnerVirtualListViewGrid), ControlClassId.Control)

      ShowBorders = True
      Header.Colors.Default = Settings.CurrentTheme.Colors.Controls.ListHeader
      Colors        = Settings.CurrentTheme.Colors.Controls.InputControl
      ScrollBarColors      = Settings.CurrentTheme.Colors.Controls.ScrollBar
      grid.ScrollBarColors = Settings.CurrentTheme.Colors.Controls.ScrollBar
      RowColors            = Colors
      AlternateRowColors = Colors
    End Sub


    ''' <summary>
    ''' Must run before the grid needs any cell text, since SubItemText calls its handler without a
    ''' check. The checked handlers are optional and default to Nothing, so ItemChecked can be used
    ''' only after the matching handler has been supplied.
    ''' </summary>
    Public Sub SetRetrieveHandlers(ByVal getSubItemTextHandler As VirtualListViewGetSubItemTextDelegate, Optional ByVal getItemCheckedHandler As VirtualListViewGetItemCheckedDelegate = Nothing, Optional ByVal setItemCheckedHandler As VirtualListViewSetItemCheckedDelegate = Nothing)
      Dim grid As OwnerVirtualListViewGrid = DirectCast(Me.grid, OwnerVirtualListViewGrid)

      grid.GetSubItemTextHandler = getSubItemTextHandler
      grid.GetItemCheckedHandler = getItemCheckedHandler
      grid.SetItemCheckedHandler = setItemCheckedHandler
    End Sub


    ''' <summary>
    ''' Grid that answers every text and checked-state request by calling the delegate currently
    ''' stored in its matching public field.
    ''' </summary>
    Private NotInheritable Class OwnerVirtualListViewGrid
          Inherits VirtualListViewGrid

      Public Sub New(ByVal parent As VirtualListView)
        MyBase.New(parent)
      End Sub


      Public Overrides ReadOnly Property SubItemText(ByVal itemIndex As Integer, ByVal colIndex As Integer) As String
        Get
          Return GetSubItemTextHandler(itemIndex, colIndex)
        End Get
      End Property


      Public Overrides Property ItemChecked(ByVal index As Integer) As Boolean
        Get
          Return GetItemCheckedHandler(index)
        End Get
        Set(ByVal value As Boolean)
          SetItemCheckedHandler(index, value)
        End Set
      End Property


      Public GetSubItemTextHandler As VirtualListViewGetSubItemTextDelegate
          Public GetItemCheckedHandler As VirtualListViewGetItemCheckedDelegate
          Public SetItemCheckedHandler As VirtualListViewSetItemCheckedDelegate
    End Class
  End Class
End Namespace
