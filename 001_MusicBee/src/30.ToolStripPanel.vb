' Shows the menu items in MenuItems either as a horizontal bar (TopMenuStrip) placed inside this
' control or as a vertical popup (PlacedContextMenu), chosen by Orientation each time ApplyState
' runs. ApplyState needs MenuItems and Orientation already set: it disposes the strip for the
' other orientation, creates the needed one on first use, moves the items into it and styles them.
' The bar's colors come from the Normal scheme of _themeSet. OnResize keeps the bar sized to the
' control, ShowDropDown toggles the popup, and the shared IsMenuActive flag follows the bar's menu
' activation.
Partial Friend NotInheritable Class ToolStripHost
    Inherits TooltipControl

    ''' <summary>
    ''' Written only by TopMenuStrip's activate and deactivate overrides and shared by every host,
    ''' so the vertical popup never changes it.
    ''' </summary>
    Public Shared IsMenuActive As Boolean = False 'true if any toolstrip menus are open
    Public Orientation As System.Windows.Forms.Orientation
    ''' <summary>
    ''' Each entry is cast to ScreenAwareMenuItem in ApplyState's loops, so any other item type
    ''' throws InvalidCastException.
    ''' </summary>
    Public MenuItems() As ToolStripItem
    Private StripH As TopMenuStrip
    Private StripV As PlacedContextMenu

    Public Sub New()
        MyBase.New(1)

        MyBase.SetStyle(ControlStyles.Opaque, False)
        ' Without SupportsTransparentBackColor, assigning Color.Transparent to BackColor in
        ' ApplyState would throw.
        MyBase.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        ThemedToolStrip.InstallRenderer()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Me.StripH IsNot Nothing Then Me.StripH.Dispose()
        ' StripV is never added to Controls, so this call is the only place it gets disposed.
        If Me.StripV IsNot Nothing Then Me.StripV.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides Sub ApplyState(Optional ByVal noAnimations As Boolean = False)
        If Me.Orientation = System.Windows.Forms.Orientation.Horizontal Then
            If StripV IsNot Nothing Then
                ' The items are cleared first because disposing a ToolStrip also disposes its
                ' items, and the shared MenuItems must survive to be added to the new strip.
                StripV.Items.Clear()
                StripV.Dispose()
                StripV = Nothing
            End If
            If Me.StripH Is Nothing Then
                ' The bar is built only once and copies the host's Padding at that moment. Later
                ' calls only refresh KeepOpen and the colors.
                Me.StripH = New TopMenuStrip() With {.Dock = DockStyle.None, .LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow, .Padding = Me.Padding, .Font = Fonts.BaseFont, .RenderMode = ToolStripRenderMode.Professional, .Renderer = New ThemedToolStripRenderer}
                StripH.Items.AddRange(Me.MenuItems)
                For Each ctrl As ScreenAwareMenuItem In Me.MenuItems
                    ctrl.Font = Fonts.BaseFont
                    ctrl.Padding = New Padding(ctrl.Padding.Left, 0, ctrl.Padding.Right, 0)
                Next
                MyBase.Controls.Add(Me.StripH)
            End If
            Me.StripH.KeepOpen = False
            ' An inline menu leaves the host transparent; otherwise the host is filled with the
            ' Normal back color.
            If SettingsHub.MainFormSettings.MenuDock = LinkPlacement.Inline Then
                Me.BackColor = Color.Transparent
                If Settings.SkinSettings.BordersActive Then
                    Me.StripH.KeepOpen = True
                End If
            Else
                Me.BackColor = _themeSet.Normal.BackColor
            End If
            Me.StripH.BackColor = _themeSet.Normal.BackColor
            Me.StripH.ForeColor = _themeSet.Normal.AccentColor
        Else
            If StripH IsNot Nothing Then
                StripH.Items.Clear()
                StripH.Dispose()
                StripH = Nothing
            End If
            If Me.StripV Is Nothing Then
                Me.StripV = New PlacedContextMenu() With {.Font = Fonts.BaseFont}
                Me.StripV.Items.AddRange(Me.MenuItems)
                ' At large display scales, items get ScaleTable(1) of top and bottom padding;
                ' otherwise they get none.
                Dim bp As Integer = If(DisplayScale.IsLargeScale(), DisplayScale.ScaleTable(1), 0)
                For Each ctrl As ScreenAwareMenuItem In Me.MenuItems
                    ctrl.Font = Fonts.BaseFont
                    ctrl.Padding = New Padding(ctrl.Padding.Left, bp, ctrl.Padding.Right, bp)
                Next
            End If
        End If
    End Sub

    '-=- Other -=-

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' Only the horizontal bar is laid out here, since the vertical strip is a popup.
        If Me.Orientation = System.Windows.Forms.Orientation.Horizontal AndAlso StripH IsNot Nothing Then
            Me.StripH.Bounds = Me.__n73e2476d9280936d506dce0a()
        End If
    End Sub

    Public Function GetItemSize() As Size
        ' A width of 0 with a height of one line plus ScaleTable(5).
        Return New Size(0, DisplayScale.LineHeight + DisplayScale.ScaleTable(5))
    End Function

    ''' <summary>
    ''' for popup toolstrips
    ''' </summary>
    Public Sub ShowDropDown(ByVal sourceControl As Control, ByVal location As Point) 'shows vertical toolstrip popup
        ' StripV is set only by a vertical ApplyState. Calling this while the popup is open closes
        ' it instead of reopening it.
        If PlacedContextMenu.IsOpen Then
            StripV.Hide()
        Else
            ' 25 × 100000 ticks of 100 ns each is 0.25 seconds.
            If Date.UtcNow.Ticks > PlacedContextMenu.aenn.Ticks + 25 * 100000L Then 'if toolstrip has already been hidden by clicking sourceControl, don't re-show it
                StripV.Show(sourceControl, location)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Used as the horizontal bar. It reports activation through the shared IsMenuActive flag.
    ''' </summary>
    Public NotInheritable Class TopMenuStrip
        Inherits MenuStrip

        Public KeepOpen As Boolean

        Protected Overrides Sub OnMenuActivate(ByVal e As EventArgs)
            ToolStripHost.IsMenuActive = True
            MyBase.OnMenuActivate(e)
        End Sub

        Protected Overrides Sub OnMenuDeactivate(ByVal e As EventArgs)
            ToolStripHost.IsMenuActive = False
            MyBase.OnMenuDeactivate(e)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            MyBase.WndProc(m)
            Const WM_MOUSEACTIVATE As Integer = &H21
            If m.Msg = WM_MOUSEACTIVATE Then
                Const MA_ACTIVATEANDEAT As Integer = 2
                Const MA_ACTIVATE As Integer = 1
                ' MA_ACTIVATEANDEAT would activate the window but discard the click. Returning
                ' MA_ACTIVATE lets the first click on an inactive window reach the menu item.
                If m.Result.ToInt32 = MA_ACTIVATEANDEAT Then
                    m.Result = New IntPtr(MA_ACTIVATE)
                End If
            End If
        End Sub

    End Class

End Class

Friend NotInheritable Class TextComparer
    Inherits Comparer(Of ScreenAwareMenuItem)

    Public Overrides Function Compare(ByVal x As ScreenAwareMenuItem, ByVal y As ScreenAwareMenuItem) As Integer
        ' Orders menu items by their Text, leaving the string comparison to FileServices.yem.
        Return FileServices.yem(x.Text, y.Text)
    End Function

End Class
