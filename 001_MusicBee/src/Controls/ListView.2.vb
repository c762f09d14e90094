' Hosts a ListViewGrid child inside an outer Win32Control that keeps the header, column and sort
' arrays, theme colours and configuration flags, and hands selection, items, focus, cursor and
' drop handling to the grid. Construction builds the grid, applies theme colours and adds it as a
' child control. Initialise must then run once to fit the children, copy scroll-bar, trim, colour
' and tab settings into the grid and wire the mouse-move timer. UpdateConfiguration and
' ScaleToFont run that initialisation lazily, and size changes refit the children only after it
' has run.
Imports System.ComponentModel

Namespace Controls
Partial Friend Class ListView
    Inherits Win32Control
    Implements ISelectablePanel

    Public Event KeyPress As KeyPressEventHandler
    Public Event KeyUp As KeyEventHandler
    Public Event MouseEnter As EventHandler
    ''' <summary>
    ''' Shadows is needed because the base control already declares MouseMove and DragDrop with the
    ''' same names.
    ''' </summary>
    Public Shadows Event MouseMove As MouseEventHandler
    Public Event MouseLeave As EventHandler
    Public Event MouseDown As MouseEventHandler
    Public Event MouseUp As MouseEventHandler
    Public Event MouseClick As MouseEventHandler
    Public Event MouseDoubleClick As MouseEventHandler
    Public Event DragStarting As DragStartingEventHandler
    Public Event DragEnter As DragEventHandler
    Public Event DragOver As DragEventHandler
    Public Event QueryDragOver As QueryDragOverEventHandler
    Public Event DragLeave As EventHandler
    Public Shadows Event DragDrop As DragEventHandler

    ''' <summary>
    ''' CompleteNewInitialisation replaces this instance, so header settings made before that call
    ''' would be lost.
    ''' </summary>
    Public Header As ListViewHeader = New ListViewHeader()

    Public Sub New()
        grid = New ListViewGrid(Me)
        ' The assignments below run after CompleteNewInitialisation, so this constructor's header,
        ' body and row colours replace the file-list colours it set.
        CompleteNewInitialisation()
        
        ShowBorders = true
        Header.Colors.Default = Settings.CurrentTheme.Colors.Controls.ListHeader
        Colors = Settings.CurrentTheme.Colors.Controls.InputControl
        Me.RowColors = Colors
        Me.AlternateRowColors = Colors

        ScrollBarColors = Settings.CurrentTheme.Colors.Controls.ScrollBar
        grid.ScrollBarColors = Settings.CurrentTheme.Colors.Controls.ScrollBar
    End Sub

    Protected Sub New(gridType As Type, Optional classId As ControlClassId = ControlClassId.Control)
        MyBase.New(classId)
        ' gridType needs a public constructor that takes this ListView; Activator throws if none
        ' matches, and DirectCast throws if the created object is not a ListViewGrid.
        grid = DirectCast(Activator.CreateInstance(gridType, Me), ListViewGrid)
        CompleteNewInitialisation()
    End Sub

    Private Sub CompleteNewInitialisation()
        ' The outer control is made non-selectable so that keyboard focus lands on the grid, which
        ' Focus targets directly.
        SetStyle(ControlStyles.Selectable, False)

        Font = Fonts.Default

      ' Header style
        Header = new ListViewHeader()
        Header.ShowBorders = true
        Header.Colors = Settings.CurrentTheme.Colors.Content(0).Body.Header

      ' Grid style
        Me.Colors = Settings.CurrentTheme.Colors.FileListContent
        Me.RowColors = Settings.CurrentTheme.Colors.FileListContent
        Me.AlternateRowColors = Settings.CurrentTheme.Colors.Content(0).Body.AlternateRow
        Me.CheckBoxColors = Settings.CurrentTheme.Colors.Controls.InputControl

        disableMouseEvents = true
        ' The grid is added last, after every colour and style assignment above.
        Controls.Add(grid)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The timer is created with the field and never added to a container, so it is released
        ' here before the base disposal.
        If mouseMoveTimer IsNot Nothing Then
            mouseMoveTimer.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides Sub Initialise()
        ' Setting the flag first makes UpdateConfiguration and ScaleToFont skip re-initialising,
        ' and lets OnLayoutSizeChanged refit from now on.
        isInitialised = True
        ' Layout is suspended while the grid receives its settings and is resumed without forcing
        ' an immediate layout pass.
        SuspendLayout()
        RefitControls()

        grid.Colors = Colors
        grid.ScrollBars = ScrollBars
        grid.AutoHideScrollBars = AutoHideScrollBars
        grid.TextTrimStyle = textTrimStyle
        grid.TabStop = TabStop
        grid.Initialise()

        ResumeLayout(false)

        ' The tick handler runs every 40 ms once the timer is enabled.
        mouseMoveTimer.Interval = 40
        AddHandler mouseMoveTimer.Tick, AddressOf mouseMoveTimer_Tick
    End Sub

    Public Overloads Sub Initialise(configureAsListBox As Boolean, Optional defaultItemHeight As Integer = 0)
        If configureAsListBox Then
            ' This must precede Initialise, because Initialise copies textTrimStyle and the other
            ' settings into the grid.
            SetListBoxConfiguration(defaultItemHeight, TextTrimStyle.Clip)
        End If
        Initialise()
    End Sub

    Protected Sub SetListBoxConfiguration(Optional defaultItemHeight As Integer = 0, Optional textTrim As TextTrimStyle = TextTrimStyle.Clip)
        hotTracking = true
        ' Giving alternate rows the same colours as normal rows removes the striping.
        AlternateRowColors = RowColors
        SelectionMode = SelectionMode.One
        AutoFit = True
        Size = New Size(150, 150)
        ShowHeader = False
        ' A zero height means use the default: the font height plus 3 pixels scaled for DPI, so a
        ' font height of 16 with a scaled value of 3 gives 19.
        ItemHeight = If(defaultItemHeight <> 0, defaultItemHeight, Display.DefaultFontHeight + Display.DpiScaledPx(3))
        textTrimStyle = textTrim
        ' A list box needs at least one column to draw into, so one is added only when none is
        ' defined.
        If (Columns.Length = 0) Then
            Columns = {new ColumnHeader()}
        End If
        grid.AllowFocus = False
    End Sub

    Public Shadows Sub BringToFront()
        MyBase.BringToFront()
        ' The grid is a child control, so it is brought forward as well to stay above any siblings
        ' inside this control.
        grid.BringToFront()
    End Sub

    Public Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)
        If _
            Not _
            isInitialised Then
            Initialise()
        End If
    End Sub

    Public Overrides Sub ScaleToFont()
        ' Bounds are rescaled on every call, but initialisation runs only the first time.
        Bounds = Display.GetFontScaledRectangle(Bounds)
        If _
            Not _
            isInitialised Then
            Initialise()
        End If
    End Sub

    Public Overrides Sub UpdateColors()
        MyBase.UpdateColors()
        ' The grid keeps its own scroll-bar colours, so the outer colours are copied to it before
        ' it repaints.
        grid.ScrollBarColors = ScrollBarColors
        grid.UpdateColors()
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged()
        If _
            isInitialised Then
            RefitControls()
        End If
        ' Child controls are invalidated too unless AutoFit is set.
        Invalidate(Not AutoFit)
    End Sub

   ' Fields
    Public Columns() As ColumnHeader = new ColumnHeader(-1) {}
    Public SortColumns() As ColumnSortOrder = new ColumnSortOrder(-1) {}
    Public CustomSortHandler As Boolean = False

   ' ColorSets
    Public ScrollBarColors As Settings.Skin.ScrollBarColorSet = Settings.CurrentTheme.Colors.Panel.ScrollBar
    Public GridMargin As Padding = New Padding(0)
    Public AlwaysInactive As Boolean = False
    Public BackgroundMask As Color = Color.Empty

   ' Protected fields
    Protected showAscendingSortIcon As Boolean = True
    Protected dragColumnStartIndex as integer = 0
    Protected autoFitDone as boolean = false
    Protected textTrimStyle as TextTrimStyle = TextTrimStyle.EndEllipsis
    Protected hotTracking as boolean = false
    ''' <summary>
    ''' Both column drag indices start at -1; dragColumnStartIndex starts at 0.
    ''' </summary>
    Dim dragColumnIndex as integer = -1
    Dim dropBeforeColumnIndex as integer = -1
    Dim mouseMoveTimer as new Timer()

    <DefaultValue(True)>
    Public Property ShowHeader() As Boolean = True

    <DefaultValue(True)>
    Public Property AllowColumnReorder() As Boolean = True

    <DefaultValue(True)>
    Public Property AllowColumnResize() As Boolean = True

    <DefaultValue(True)>
    Public Property AllowColumnSorting() As Boolean = True

    <DefaultValue(GetType(ColumnPadding), "LeftAndRight")>
    Public Property ColumnPadding() As ColumnPadding = ColumnPadding.LeftAndRight

    <DefaultValue(True)>
    Public AutoHideScrollBars As Boolean = True

    <DefaultValue(ScrollBars.Vertical)>
    Public ScrollBars As ScrollBars = ScrollBars.Vertical

    <DefaultValue(True)>
    Public Property AutoFit() As Boolean = True

    <DefaultValue(False)>
    Public Property CheckBoxes() As Boolean = False

    <DefaultValue(True)>
    Public Property [ReadOnly]() As Boolean = True

    <DefaultValue(False)>
    Public Property OwnerDraw() As Boolean = False

   ' Interface with ListViewGrid

    Public ReadOnly Property HorizontalScrollPosition() As Integer
        Get
            return grid.HorizontalScrollPosition
        End Get
    End Property

    Public Overrides Property Cursor As Cursor
        Set(value As Cursor)
            MyBase.Cursor = value
            grid.Cursor = value
        End Set
        Get
            Return MyBase.Cursor
        End Get
    End Property

    <DefaultValue(GetType(SelectionMode), "One")>
    Public Property SelectionMode As SelectionMode
        Set(value As SelectionMode)
            grid.SelectionMode = value
        End Set
        Get
            return grid.SelectionMode
        End Get
    End Property

    Protected Overridable ReadOnly Property EffectiveHeaderHeight() As Integer
        Get
            ' With the header hidden, only Header.BottomPadding is reserved above the grid.
            return If(ShowHeader, ColumnsHeaderHeight, Header.BottomPadding)
        End Get
    End Property

    Protected Overridable ReadOnly Property HeaderColumnPadding() As Padding
        Get
            ' Adds one DPI-scaled pixel above header column content, with no padding on the other
            ' sides.
            return New Padding(0, Display.DpiScaledPx(1), 0, 0)
        End Get
    End Property

    Public Overrides ReadOnly Property Focused() As Boolean
        Get
            ' The grid takes focus in place of this control, so either one being focused counts.
            return MyBase.Focused OrElse grid.Focused
        End Get
    End Property

    Public Overrides Sub Focus()
        grid.Focus()
    End Sub

    Protected Overridable ReadOnly Property SortIconAlignment() As HorizontalAlignment
        Get
            return HorizontalAlignment.Left
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property ItemCount() As Integer
        Get
            Return grid.ItemCount
        End Get
    End Property

    Default Public ReadOnly Property Items(index As Integer) As ListViewItem
        Get
            Return grid(index)
        End Get
    End Property

    Public Property ItemChecked(index As Integer) As Boolean
        Get
            Return grid.ItemChecked(index)
        End Get
        Set(value As Boolean)
            grid.ItemChecked(index) = value
        End Set
    End Property

    Public Property ItemTag(index As Integer) As Object
        Get
            Return grid.Tag(index)
        End Get
        Set(value As Object)
            grid.Tag(index) = value
        End Set
    End Property

    <DefaultValue(False)>
    Public NotOverridable Overrides Property AllowDrop() As Boolean
        Get
            return grid.AllowDrop
        End Get
        Set(value As Boolean)
            ' Drop support lives on the grid, and NotOverridable keeps derived classes from
            ' splitting the setting between the two controls.
            grid.AllowDrop = value
        End Set
    End Property

   ' Redefined properties from grid
    <Browsable(False)>
    Public ReadOnly Property IsFocused() As Boolean
        Get
            Return grid.Focused
        End Get
    End Property

    Protected ReadOnly Property IsTransparentBackground() As Boolean
        Get
            Return grid.IsTransparentBackground
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property TopIndex() As Integer
        Get
            Return grid.TopIndex
        End Get
        Set(value As Integer)
            grid.TopIndex = value
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property AllSelected() As Boolean
        Get
            Return grid.AllItemsSelected
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedIndex() As Integer
        Get
            Return grid.SelectedIndex
        End Get
        Set(value As Integer)
            grid.SelectedIndex = value
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property SelectedIndices() As SelectedIndexCollection
        Get
            Return grid.SelectedIndices
        End Get
    End Property

    Public ReadOnly Property SelectedItem() As ListViewItem
        Get
            ' -1 means no selection, so Nothing is returned instead of indexing the grid.
            If _
                SelectedIndex = -1 Then
                Return Nothing
            End If
            Return Items(grid.SelectedIndex)
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ItemHeight() As Integer
        Get
            Return grid.ItemHeight
        End Get
        Set(value As Integer)
            grid.ItemHeight = value
        End Set
    End Property

    Public ReadOnly Property ItemsPerPage() As Integer
        Get
            ' Integer ceiling division counts a partly visible last row: a height of 100 with
            ' items of 19 gives (100 + 18) \ 19 = 6. An ItemHeight of zero would throw a
            ' DivideByZeroException.
            Return (ClientSize.Height + ItemHeight - 1) \ ItemHeight
        End Get
    End Property
End Class
End Namespace
