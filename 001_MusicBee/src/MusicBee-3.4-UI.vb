' Custom-drawn WinForms pieces plus two small value types: a tab control that paints its own
' headers from skin colours, a themed button that acts as a dialog button, a millisecond duration
' that can be parsed and formatted, and a label/icon pair. StyledTabControl reads all its colours
' from BarImageRenderer.SkinColors in its constructor, then repaints the headers after the base
' paint in WndProc. MessageButton can forward its text, padding and default-button state to an
' optional inner Button. When there is no inner button, it tracks hover and enabled state itself.
' On click it copies its DialogResult to the owning form. Duration keeps one Integer of
' milliseconds, and every formatting path goes through the shared Format function.
Imports System.Drawing.Drawing2D

#Region "Tabs"

''' <summary>
''' Tab control whose tab headers are painted by PaintTabs after the base paint. Page colours are
''' set both on creation and whenever a page is added.
''' </summary>
Friend NotInheritable Class StyledTabControl
    Inherits TabControl
    ''' <summary>
    ''' Scheme for the page area: page background, page text colour and the border around the body.
    ''' </summary>
    Public AppColors As ColorSchemeSet
    ''' <summary>
    ''' Scheme for the tab headers; the constructor fills in each state's border colour.
    ''' </summary>
    Public TabColors As ColorSchemeSet

    ''' <summary>
    ''' Text inset inside each tab header, read by DrawTab; SetTabPadding also derives the base
    ''' Padding from it.
    ''' </summary>
    Private _tabPadding As Padding

    Public Sub New()
        ' With UserPaint and Opaque the control does not erase its own background; PaintTabs
        ' clears and draws everything itself.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.Opaque Or ControlStyles.AllPaintingInWmPaint, True)

        AppColors = BarImageRenderer.SkinColors.Main
        TabColors = BarImageRenderer.SkinColors.Controls.Tabs
        ' Unselected tabs are drawn with the Pressed border. That border is the skin's hovered tab
        ' border, or the main border when that colour is empty; Disabled and Selected reuse the
        ' Normal border.
        TabColors.Normal.BorderColor = BarImageRenderer.SkinColors.Main.Normal.BorderColor
        If BarImageRenderer.SkinColors.Controls.Tabs.Hovered.BorderColor.IsEmpty Then
            TabColors.Pressed.BorderColor = BarImageRenderer.SkinColors.Main.Normal.BorderColor
        Else
            TabColors.Pressed.BorderColor = BarImageRenderer.SkinColors.Controls.Tabs.Hovered.BorderColor
        End If
        TabColors.Disabled.BorderColor = TabColors.Normal.BorderColor
        TabColors.Selected.BorderColor = TabColors.Normal.BorderColor

        Alignment = TabAlignment.Top
        Appearance = TabAppearance.Normal
        Padding = New Point(8, 0)
        HotTrack = False
        MyBase.Font = Fonts.BaseFont
        DrawMode = TabDrawMode.Normal
        SizeMode = TabSizeMode.Normal
        ' ItemSize.Height sets the header band; PaintTabs starts the body border just below it.
        ItemSize = New Size(DisplayScale.ScaleHorizontal(70), DisplayScale.LineHeight + 5)
        ' Left inset is ScaleTable(2) at scale factors up to 1.25 and ScaleTable(10) above.
        ' SetTabPadding replaces the Padding assigned a few lines up.
        SetTabPadding(New Padding(DisplayScale.ScaleTable(If(DisplayScale.ScaleFactor <= 1.25R, 2, 10)), 5, DisplayScale.ScaleTable(2), DisplayScale.ScaleTable(2)))
    End Sub

    ''' <summary>
    ''' Raised when a click lands on a different tab. It fires before the base control changes
    ''' SelectedIndex, so handlers still see the old selection.
    ''' </summary>
    Public Event BeforeSelect As TabClickHandler

    ''' <summary>
    ''' Colours the pages that exist when the handle is created; OnControlAdded covers pages added
    ''' later.
    ''' </summary>
    Protected Overrides Sub OnCreateControl()
        ApplyPageColors()
    End Sub

    Public Function GetTabPadding() As Padding
        Return _tabPadding
    End Function

    Public Sub SetTabPadding(ByVal value As Padding)
        _tabPadding = value
        ' Header padding is ScaleTable(6) plus the left and right insets wide, and the top inset
        ' tall. If ScaleTable(n) returned n, insets (2,5,2,2) give Padding (10,5).
        Padding = New Point(DisplayScale.ScaleTable(6) + _tabPadding.Horizontal, _tabPadding.Top)
    End Sub

    ''' <summary>
    ''' Ctrl+Shift+Tab steps back and Ctrl+Tab steps forward, both wrapping around. With three tabs,
    ''' Ctrl+Tab on index 2 gives 0 and Ctrl+Shift+Tab on index 0 gives 2. Returning True stops
    ''' further key handling.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        If keyData = (Keys.Tab Or Keys.Shift Or Keys.Control) Then
            SelectedIndex = If(SelectedIndex <> 0, SelectedIndex - 1, TabCount - 1)
            Return True
        ElseIf keyData = (Keys.Tab Or Keys.Control) Then
            SelectedIndex = If(SelectedIndex < TabCount - 1, SelectedIndex + 1, 0)
            Return True
        Else
            Return MyBase.ProcessDialogKey(keyData)
        End If
    End Function

    Private Sub ApplyPageColors()
        For Each tp As TabPage In TabPages
            tp.BackColor = AppColors.Normal.BackColor
        Next
        For Each tp As TabPage In TabPages
            tp.ForeColor = AppColors.Normal.AccentColor
        Next
    End Sub

    ''' <summary>
    ''' Parent must be set. The body border is inset 3 px and starts 3 px below the header band.
    ''' </summary>
    Private Sub PaintTabs(ByVal g As Graphics)
        g.Clear(Parent.BackColor)
        AppColors.Normal.DrawBorder(g, New Rectangle(3, ItemSize.Height + 3, Width - 6, Height - ItemSize.Height - 6))
        For pi As Integer = 0 To TabPages.Count - 1
            ' Unselected tabs are drawn first so the selected tab, drawn last, overlaps its
            ' neighbours.
            If pi <> SelectedIndex Then
                DrawTab(g, pi)
            End If
        Next
        If SelectedIndex <> -1 Then
            DrawTab(g, SelectedIndex)
        End If
        ' A line in the first page's colour at y = header height + 4 covers the selected tab's
        ' bottom edge. This opens that tab into the page; the colour matches because every page
        ' gets the same BackColor when coloured here.
        If TabPages.Count > 0 Then
            Using p As Pen = New Pen(TabPages(0).BackColor)
                g.DrawLine(p, 4, ItemSize.Height + 4, Width - 5, ItemSize.Height + 4)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draws one header as a polygon with 2 px cut top corners. The first tab is moved 1 px right,
    ''' and the selected tab reaches 1 px lower (h+4 instead of h+3).
    ''' </summary>
    Private Sub DrawTab(ByVal g As Graphics, ByVal index As Integer)
        Dim currentTabPage As TabPage = TabPages(index)
        Dim tabRect As Rectangle = GetTabRect(index)
        Dim posX As Integer = tabRect.Left
        If index = 0 Then
            posX += 1
        End If

        Dim tabStyle As ColorScheme

        ' When the control is disabled, even the selected tab uses the Normal scheme.
        If index = SelectedIndex AndAlso Enabled Then
            tabStyle = TabColors.Selected
        Else
            tabStyle = TabColors.Normal
            tabStyle.BorderColor = TabColors.Pressed.BorderColor
        End If

        Using tabPen As Pen = New Pen(tabStyle.BorderColor)
            Dim h As Integer = ItemSize.Height

            Dim points() As PointF

            If index = SelectedIndex Then
                points = New PointF() {New Point(posX, h + 4), New Point(posX, 2), New Point(posX + 2, 0), New Point(tabRect.Right - 2, 0), New Point(tabRect.Right, 2), New Point(tabRect.Right, h + 4), New Point(posX, h + 4)}
            Else
                points = New PointF() {New Point(posX, h + 3), New Point(posX, 2), New Point(posX + 2, 0), New Point(tabRect.Right - 2, 0), New Point(tabRect.Right, 2), New Point(tabRect.Right, h + 3), New Point(posX, h + 3)}
            End If

            g.SmoothingMode = SmoothingMode.Default

            ' The fill is drawn without antialiasing and the outline with it. The mode is reset
            ' before drawing text.
            tabStyle.FillShape(g, ColorRole.Background, points)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.DrawPolygon(tabPen, points)
            ' Unselected tabs get a bottom line in the selected border colour at h+3, joining them
            ' to the body border.
            If tabStyle.BorderColor <> TabColors.Selected.BorderColor Then
                tabPen.Color = TabColors.Selected.BorderColor
                g.DrawLine(tabPen, posX, h + 3, tabRect.Right, h + 3)
            End If

            g.SmoothingMode = SmoothingMode.Default

            Dim textIndent As Integer = _tabPadding.Left + 6
            ' Text box example: tab at x 0, width 80, height 20, padding (2,5,2,2), index 0. Then
            ' posX is 1 and indent is 8, giving x 10, y 5, width 70, height 16. The top comes from
            ' the padding alone, not from tabRect.Top.
            tabRect = New Rectangle(posX + 1 + textIndent, _tabPadding.Top, tabRect.Width - textIndent - _tabPadding.Right, tabRect.Height + 3 - _tabPadding.Top - _tabPadding.Bottom)

            tabStyle.DrawAlignedText(g, currentTabPage.Text, currentTabPage.Font, tabRect, ContentAlignment.TopLeft, TextFlags.None, TextTrimming.None, 1.0R)
        End Using
    End Sub

    Protected Overloads Overrides Sub WndProc(ByRef msg As Message)
        Select Case msg.Msg
            ' The base handler runs first, then PaintTabs draws over its output through a new
            ' Graphics.
            Case 15
                MyBase.WndProc(msg)
                Using g As Graphics = CreateGraphics()
                    PaintTabs(g)
                End Using
            Case 513
                ' Hit-tests the point carried in LParam against each header. The event is raised
                ' before the base handler processes the message.
                Dim pt As Point = DragDropHelper.PointFromLParam(msg.LParam)
                For i As Integer = 0 To TabPages.Count - 1
                    If GetTabRect(i).Contains(pt) Then
                        If i <> SelectedIndex Then
                            RaiseEvent BeforeSelect(i)
                        End If
                        Exit For
                    End If
                Next
                MyBase.WndProc(msg)
            ' Message 512 is dropped here and never reaches the base handler.
            Case 512
            Case Else
                MyBase.WndProc(msg)
        End Select
    End Sub

    Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
        Dim tp = TryCast(e.Control, TabPage)
        If tp IsNot Nothing Then
            ' Turning off UseVisualStyleBackColor lets the assigned BackColor show. New pages also
            ' take this control's font.
            tp.UseVisualStyleBackColor = False
            tp.Font = Font
            tp.BackColor = AppColors.Normal.BackColor
            tp.ForeColor = AppColors.Normal.AccentColor
        End If
        MyBase.OnControlAdded(e)
    End Sub

    ''' <summary>
    ''' Receives the index of the clicked tab.
    ''' </summary>
    Public Delegate Sub TabClickHandler(ByVal index As Integer)
End Class

#End Region

#Region "Buttons"

Partial Friend NotInheritable Class MessageButton
    Inherits TooltipControl
    Implements IButtonControl

    ''' <summary>
    ''' When True, the mnemonic letter works without Alt held.
    ''' </summary>
    Public AcceptsPlainMnemonic As Boolean = False

    ''' <summary>
    ''' Hover/Normal state is only tracked when there is no inner button.
    ''' </summary>
    Protected CurrentState As ButtonState = ButtonState.Normal
    Private _accentColor As Color
    Private _isDefault As Boolean = False
    ''' <summary>
    ''' When set, text, padding and default notification go to this button, and hover tracking is
    ''' skipped.
    ''' </summary>
    Private _innerButton As Button = Nothing
    Private _mnemonicEnabled As Boolean
    Private _dialogResult As DialogResult
    Private _isInternal As Boolean

    ''' <summary>
    ''' Heights are the line height plus ScaleTable(8) or ScaleTable(4).
    ''' </summary>
    Public Shared ReadOnly StandardHeight As Integer = DisplayScale.LineHeight + DisplayScale.ScaleTable(8)
    Public Shared ReadOnly CompactHeight As Integer = DisplayScale.LineHeight + DisplayScale.ScaleTable(4)

    Public Sub New()
        DialogResult = DialogResult.None
        IsInternal = False
        _themeSet = BarImageRenderer.SkinColors.Controls.Buttons
        MyBase.IsLocked = True
        Padding = New Padding(0)
        TabIndex = 0
        TabStop = False
        MyBase.Font = Fonts.BaseFont
    End Sub

    Protected Overrides ReadOnly Property DefaultSize() As Size
        Get
            Return New Size(75, 21)
        End Get
    End Property

    <System.ComponentModel.DefaultValue(True)>
    Public Property UseTheme() As Boolean
        Get
            Return MyBase.IsLocked
        End Get
        Set(ByVal value As Boolean)
            MyBase.IsLocked = value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(False)>
    Public Property MnemonicEnabled() As Boolean
        Get
            Return _mnemonicEnabled
        End Get
        Set(ByVal value As Boolean)
            _mnemonicEnabled = value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(False)>
    Public Property IsTabStop() As Boolean
        Get
            Return TabStop
        End Get
        Set(ByVal value As Boolean)
            TabStop = value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(0)>
    Public Property TabOrder() As Integer
        Get
            Return TabIndex
        End Get
        Set(ByVal value As Integer)
            TabIndex = value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(Padding), "0,0,0,0")>
    Public Property ButtonPadding() As Padding
        Get
            Return Padding
        End Get
        Set(ByVal value As Padding)
            Padding = value
            If _innerButton IsNot Nothing Then
                _innerButton.Padding = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Without an inner button, the base flag is forced to True and the real state lives in
    ''' _inheritsEnabled, which the getter ANDs in. Disabling then leaves the base True and
    ''' _inheritsEnabled False, so the getter returns False. The setter raises OnEnabledChanged
    ''' itself.
    ''' </summary>
    Public Overrides Property EnabledFlag() As Boolean
        Get
            If _innerButton Is Nothing Then
                Return MyBase.EnabledFlag AndAlso _inheritsEnabled
            End If
            Return MyBase.EnabledFlag
        End Get
        Set(ByVal value As Boolean)
            ' Repeated sets with the same value do nothing, so EnabledChanged fires only on real
            ' changes.
            If value <> EnabledFlag Then
                If _innerButton IsNot Nothing Then
                    _inheritsEnabled = value
                    MyBase.EnabledFlag = value
                Else
                    MyBase.EnabledFlag = True
                    _inheritsEnabled = value
                    OnEnabledChanged(EventArgs.Empty)
                End If
            End If
        End Set
    End Property

    Public Property DialogResult() As DialogResult Implements IButtonControl.DialogResult
        Get
            Return _dialogResult
        End Get
        Set(ByVal value As DialogResult)
            _dialogResult = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DefaultValue(False)>
    Public Property IsInternal() As Boolean
        Get
            Return _isInternal
        End Get
        Set(ByVal value As Boolean)
            _isInternal = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True),
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            ' Value must not be Nothing. A doubled ampersand is collapsed, so "Save && Close" is
            ' stored as "Save & Close".
            value = value.Replace("&&", "&")
            MyBase.Text = value
            If _innerButton Is Nothing Then
                Invalidate()
            Else
                _innerButton.Text = value
            End If
        End Set
    End Property

    Public Function GetAccentColor() As Color
        Return _accentColor
    End Function

    Public Function GetState() As ButtonState
        Return CurrentState
    End Function

    Protected Overrides Sub OnPreferredSizeChanged()
        If _isSuppressed Then
            UpdateAppearance()
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Paint handler for the inner button; it runs this control's base paint.
    ''' </summary>
    Private Sub OnInnerPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal eventargs As EventArgs)
        MyBase.OnMouseEnter(eventargs)
        ' Hover is set only when enabled and not already hovering, which avoids repeated
        ' invalidation.
        If _innerButton Is Nothing AndAlso EnabledFlag AndAlso _inheritsEnabled AndAlso CurrentState <> ButtonState.Hover Then
            CurrentState = ButtonState.Hover
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal eventargs As EventArgs)
        MyBase.OnMouseLeave(eventargs)
        If _innerButton Is Nothing AndAlso CurrentState <> ButtonState.Normal Then
            CurrentState = ButtonState.Normal
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
    End Sub

    ''' <summary>
    ''' Sends inner clicks through OnClick so the DialogResult handling applies.
    ''' </summary>
    Private Sub OnInnerClick(ByVal sender As Object, ByVal e As EventArgs)
        OnClick(e)
    End Sub

    ''' <summary>
    ''' A disabled button drops the whole click, including the Click event. Otherwise a non-None
    ''' DialogResult is copied to the owning form.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        If EnabledFlag AndAlso _inheritsEnabled Then
            If _innerButton Is Nothing Then
                CurrentState = ButtonState.Normal
                FocusControl()
            End If
            If DialogResult <> DialogResult.None Then
                Dim ownerForm As Form = FindForm()
                If ownerForm IsNot Nothing Then
                    ownerForm.DialogResult = DialogResult
                End If
            End If
            MyBase.OnClick(e)
        End If
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal kpea As KeyPressEventArgs)
        ' Space clicks the button.
        If kpea.KeyChar = " "c Then
            DirectCast(Me, IButtonControl).PerformClick()
        Else
            MyBase.OnKeyPress(kpea)
        End If
    End Sub

    ''' <summary>
    ''' Matches the first character of Text, case-insensitively, not an ampersand-marked letter. Alt
    ''' must be the only modifier, or none when AcceptsPlainMnemonic is set. If any other
    ''' MessageButton under the same Parent has mnemonics on and starts with the same letter, the
    ''' key goes to the base instead. So "Save" beside "Skip" does not click on S, but a lone "Yes"
    ''' clicks on Y.
    ''' </summary>
    Protected Overrides Function ProcessMnemonic(ByVal charCode As Char) As Boolean
        If EnabledFlag AndAlso _inheritsEnabled AndAlso MnemonicEnabled Then
            If ModifierKeys = Keys.Alt OrElse (ModifierKeys = Keys.None AndAlso AcceptsPlainMnemonic) Then
                If Text.Length > 0 AndAlso Char.ToUpper(Text(0)) = Char.ToUpper(charCode) Then
                    For Each ctl As Control In Parent.Controls
                        If ctl IsNot Me Then
                            Dim other = TryCast(ctl, MessageButton)
                            If other IsNot Nothing AndAlso other.MnemonicEnabled AndAlso other.Text.Length > 0 AndAlso Char.ToUpper(other.Text(0)) = Char.ToUpper(charCode) Then
                                Return MyBase.ProcessMnemonic(charCode)
                            End If
                        End If
                    Next
                    DirectCast(Me, IButtonControl).PerformClick()
                    Return True
                End If
            End If
        End If
        Return MyBase.ProcessMnemonic(charCode)
    End Function

    ''' <summary>
    ''' Repaints itself for the default-button look, or passes the flag to the inner button.
    ''' </summary>
    Sub IButtonControl_NotifyDefault(ByVal value As Boolean) Implements IButtonControl.NotifyDefault
        _isDefault = value
        If _innerButton Is Nothing Then
            Invalidate()
        Else
            _innerButton.NotifyDefault(value)
        End If
    End Sub

    Sub IButtonControl_PerformClick() Implements IButtonControl.PerformClick
        ' Click handlers receive Nothing as their EventArgs on this path.
        OnClick(Nothing)
    End Sub

    ''' <summary>
    ''' Sets layout first, then text. Yes, No, Cancel and Close also set DialogResult, with Close
    ''' mapped to Cancel; Apply, OK, Save, Update and Proceed keep the current DialogResult.
    ''' </summary>
    Public Sub ApplyButtonType(ByVal mode As ArrangeMode)
        ApplyButtonLayout(mode)
        Select Case mode
            Case ArrangeMode.Apply
                Text = Localiser.ApplyButtonText
            Case ArrangeMode.Yes
                Text = Localiser.GetText("Main.btn.Yes", "Yes")
                DialogResult = DialogResult.Yes
            Case ArrangeMode.OK
                Text = Localiser.GetText("Main.btn.OK", "OK")
            Case ArrangeMode.Save
                Text = Localiser.SaveButtonText
            Case ArrangeMode.Update
                Text = Localiser.UpdateButtonText
            Case ArrangeMode.Proceed
                Text = Localiser.GetText("Main.btn.Proceed", "Proceed")
            Case ArrangeMode.No
                Text = Localiser.GetText("Main.btn.No", "No")
                DialogResult = DialogResult.No
            Case ArrangeMode.Cancel
                Text = Localiser.CancelButtonText
                DialogResult = DialogResult.Cancel
            Case ArrangeMode.Close
                Text = Localiser.CloseButtonText
                DialogResult = DialogResult.Cancel
        End Select
    End Sub

    ''' <summary>
    ''' Tab orders 10000 to 10003 put these buttons after lower-indexed controls, in the order
    ''' Apply, affirmative, No, Close/Cancel.
    ''' </summary>
    Public Sub ApplyButtonLayout(ByVal mode As ArrangeMode)
        ButtonPadding = New Padding(0)
        IsTabStop = True
        MnemonicEnabled = True
        Select Case mode
            Case ArrangeMode.Apply
                TabOrder = 10000
            Case ArrangeMode.Yes, ArrangeMode.OK, ArrangeMode.Save, ArrangeMode.Update, ArrangeMode.Proceed
                TabOrder = 10001
            Case ArrangeMode.No
                TabOrder = 10002
            Case ArrangeMode.Close, ArrangeMode.Cancel
                TabOrder = 10003
        End Select
    End Sub
End Class

#End Region

#Region "Exceptions"

''' <summary>
''' Exception that passes its message straight to BassException.
''' </summary>
Friend NotInheritable Class MessageException
    Inherits BassException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

#End Region

#Region "Time"

''' <summary>
''' Time span held as whole milliseconds in one Integer.
''' </summary>
Friend Structure Duration
    Public Milliseconds As Integer

    Public Sub New(ByVal milliseconds As Integer)
        Me.Milliseconds = milliseconds
    End Sub

    Public Sub New(ByVal milliseconds As Long)
        Me.Milliseconds = CInt(milliseconds)
    End Sub

    Public Shared Function Zero() As Duration
        Return New Duration(0)
    End Function

    Public Function ToSeconds() As Double
        Return Milliseconds / 1000.0R
    End Function

    Public Shared Function TryParse(ByVal s As String, ByRef time As Duration) As Boolean
        Dim k = s.IndexOf(":"c)
        ' With no colon, the text is whole seconds, so "90" gives 90000. More than 2147483 seconds
        ' fails.
        If k = -1 Then
            Dim z As Integer
            If Not Integer.TryParse(s, z) Then
                Return False
            End If
            If z > Integer.MaxValue \ 1000 OrElse z < Integer.MinValue \ 1000 Then Return False
            time.Milliseconds = z * 1000
            Return True
        End If
        ' With one colon, "0:" is added in front so "3:25" parses as 205000. If TimeSpan rejects
        ' it, as with "90:30", the parts are read as integer minutes and seconds: 90*60000 +
        ' 30*1000 = 5430000.
        If s.IndexOf(":"c, k + 1) = -1 Then
            Dim ts As TimeSpan
            If Not TimeSpan.TryParse("0:" & s, ts) Then
                Dim mins As Integer
                If Not Integer.TryParse(s.Substring(0, k), mins) Then
                    Return False
                End If
                Dim secs As Integer
                If Not Integer.TryParse(s.Substring(k + 1), secs) Then
                    Return False
                End If
                time = New Duration(mins * 60000 + secs * 1000)
                Return True
            End If
            ' CInt rounds the fractional millisecond total.
            time.Milliseconds = CInt(ts.TotalMilliseconds)
            Return True
        End If
        ' Two or more colons go to TimeSpan directly, so "1:02:03" gives 3723000.
        Dim t As TimeSpan
        If Not TimeSpan.TryParse(s, t) Then
            Return False
        End If
        time.Milliseconds = CInt(t.TotalMilliseconds)
        Return True
    End Function

    Public Overrides Function ToString() As String
        Return Format(CLng(Milliseconds), TimeFormat.Standard)
    End Function

    Public Function Format(ByVal yy As TimeFormat) As String
        Return Format(CLng(Milliseconds), yy)
    End Function

    ''' <summary>
    ''' Minutes rounds to whole minutes. Approximate gives one decimal in minutes, hours or days by
    ''' size, so 5430000 becomes "90.5 mins".
    ''' </summary>
    Public Shared Function Format(ByVal milliseconds As Long, ByVal yy As TimeFormat) As String
        If yy = TimeFormat.Minutes Then
            Return (milliseconds / 60000.0R).ToString("0") & " " & Localiser.GetText("Main.msg.mins", "mins")
        ElseIf yy = TimeFormat.Approximate Then
            If milliseconds < 3600000L Then
                Return (milliseconds / 60000.0R).ToString("0.0") & " " & Localiser.GetText("Main.msg.mins", "mins")
            ElseIf milliseconds < 86400000L Then
                Return (milliseconds / 3600000.0R).ToString("0.0") & " " & Localiser.GetText("Main.msg.hours", "hours")
            Else
                Return (milliseconds / 86400000.0R).ToString("0.0") & " " & Localiser.GetText("Main.msg.days", "days")
            End If
        ElseIf milliseconds < 3600000L AndAlso yy <> TimeFormat.Full Then
            Return (milliseconds \ 60000L Mod 60L).ToString() & ":" & (milliseconds \ 1000L Mod 60L).ToString("00")
        ElseIf milliseconds < 86400000L OrElse yy <> TimeFormat.Standard Then
            Return (milliseconds \ 3600000L).ToString("0") & ":" & (milliseconds \ 60000L Mod 60L).ToString("00") & ":" & (milliseconds \ 1000L Mod 60L).ToString("00")
        End If
        ' Standard at a day or more gives days then h:mm, so 90000000 is "1d 1:00" with the
        ' localised suffix.
        Dim v As String = (milliseconds \ 86400000L).ToString() & Localiser.GetText("Main.msg.d ", "d ")
        milliseconds = milliseconds Mod 86400000L
        Return v & (milliseconds \ 3600000L).ToString("0") & ":" & (milliseconds \ 60000L Mod 60L).ToString("00")
    End Function

    ''' <summary>
    ''' Implicit conversions both ways let Integer milliseconds and Duration be used in place of
    ''' each other.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal milliseconds As Integer) As Duration
        Return New Duration(milliseconds)
    End Operator

    Public Shared Widening Operator CType(ByVal value As Duration) As Integer
        Return value.Milliseconds
    End Operator

End Structure

#End Region

#Region "Classes"

''' <summary>
''' Read-only pairing of display text with a Glyph.
''' </summary>
Friend NotInheritable Class LabelEntry
    Public ReadOnly Label As String
    Public ReadOnly Icon As Glyph
    Public Sub New(ByVal text As String, ByVal image As Glyph)
        Me.Label = text
        Me.Icon = image
    End Sub
End Class

#End Region
