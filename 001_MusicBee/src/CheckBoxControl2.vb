' A custom-drawn check box that keeps Checked and CheckState in step, and each change raises its
' own handler list. Clicks or the space key flip the state through ToggleBox. When AutoSizeContent
' is on, the size comes from the measured text plus the box width and spacing, recomputed when
' Text or ShowCheckBox changes or when MarkSuppressed runs. Handler lists are updated with a
' compare-and-swap loop rather than a lock, and painting hands DefineColors to
' FileServices.PaintHelper.yna.
Imports System.ComponentModel

Partial Friend NotInheritable Class CheckBoxControl2
    Inherits TooltipControl

    ''' <summary>
    ''' Both handler lists start as Nothing; they are raised with ?.Invoke, so firing with no
    ''' subscribers does nothing.
    ''' </summary>
    Private _checkedChanged As EventHandler
    Private _checkStateChanged As EventHandler
    Public CheckSpacing As Integer
    Public Style As ColorSchemeSet
    Public RequireBoxClick As Boolean
    Private _showCheckBox As Boolean
    Private _checked As Boolean
    Private _checkState As CheckState
    Private _textSize As Size
    Private _textTrimming As TextTrimming
    Private _showFocusCue As Boolean

    ''' <summary>
    ''' Width reserved for the box; if ScaleTable(7) were 7 and ScaleTable(2) were 2, it would be 7
    ''' + 2 * 2 + 2 = 13. OnClick also uses it as the hit zone when RequireBoxClick is set.
    ''' </summary>
    Public Shared ReadOnly BoxWidth As Integer = DisplayScale.ScaleTable(7) + DisplayScale.ScaleTable(2) * 2 + 2
    Public Shared ReadOnly TextInset As Integer = DisplayScale.ScaleTable(14) + 7

    Public Sub New()
        MyBase.New()
        Me.CheckSpacing = DisplayScale.ScaleTable(5)
        Me.RequireBoxClick = False
        Me._showCheckBox = True
        Me._checked = False
        Me._checkState = CheckState.Unchecked
        Me.TextTrimming = TextTrimming.Clip
        Me.ShowFocusCue = True
        ' Starts from the xtk theme set and takes its Hovered entry from xtr.xuk, the same set
        ' that Style receives below.
        Me._themeSet = BarImageRenderer.SkinColors.xtk
        Me._themeSet.Hovered = BarImageRenderer.SkinColors.xtr.xuk.Hovered
        Me.Style = BarImageRenderer.SkinColors.xtr.xuk

        ' AutoSizeContent reads this base flag, so it starts True, matching its DefaultValue.
        MyBase.AutoSize = True
        MyBase.Font = Fonts.BaseFont
    End Sub
    Public Sub New(showBox As Boolean)
        Me.New()
        ' The box-hiding variant uses tighter spacing and stays out of the tab order; ShowCheckBox
        ' goes through its setter so style, colors and size are reapplied.
        Me.CheckSpacing = DisplayScale.ScaleTable(3)
        Me.TabStop = False
        Me.ShowCheckBox = showBox
    End Sub

    Public Sub AddCheckedChanged(handler As EventHandler)
        ' Lock-free add: read the list, combine, and swap it in only if the field still holds what
        ' was read; if another thread changed it in between, CompareExchange returns the newer
        ' list and the loop retries on that.
        Dim current As EventHandler = Me._checkedChanged
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = CType([Delegate].Combine(previous, handler), EventHandler)
            current = Threading.Interlocked.CompareExchange(Me._checkedChanged, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub RemoveCheckedChanged(handler As EventHandler)
        ' Same retry loop using Delegate.Remove; removing a handler that is not in the list leaves
        ' the list as it was.
        Dim current As EventHandler = Me._checkedChanged
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = CType([Delegate].Remove(previous, handler), EventHandler)
            current = Threading.Interlocked.CompareExchange(Me._checkedChanged, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub AddCheckStateChanged(handler As EventHandler)
        ' Same compare-and-swap pattern, applied to the CheckStateChanged list.
        Dim current As EventHandler = Me._checkStateChanged
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = CType([Delegate].Combine(previous, handler), EventHandler)
            current = Threading.Interlocked.CompareExchange(Me._checkStateChanged, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub RemoveCheckStateChanged(handler As EventHandler)
        Dim current As EventHandler = Me._checkStateChanged
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = CType([Delegate].Remove(previous, handler), EventHandler)
            current = Threading.Interlocked.CompareExchange(Me._checkStateChanged, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Public Overrides Sub MarkSuppressed()
        ' Runs only once per control: the flag set here turns later calls into no-ops.
        If Not Me._isSuppressed Then
            Me._isSuppressed = True

            Me.BackColor = Me._themeSet.Normal.gyq
            Me.ForeColor = Me._themeSet.Normal.gyt

            ' Text is measured only if there is no earlier measurement; a null or empty Text is
            ' measured as a single space.
            If Me._textSize.IsEmpty Then
                Me._textSize = TextRenderHelper.MeasureText(If(String.IsNullOrEmpty(Me.Text), " ", Me.Text), Me.Font)
            End If
            ' Layout is suspended around the Dimensions change and resumed once it is set.
            SuspendLayout()
            If Me.AutoSizeContent Then
                Me.Dimensions = GetContentSize()
            End If
            ResumeLayout()
        End If
    End Sub

    Public Overrides Property EnabledFlag As Boolean
        Get
            ' Reports enabled only when both the base flag and _inheritsEnabled are True.
            Return MyBase.EnabledFlag AndAlso Me._inheritsEnabled
        End Get
        Set(value As Boolean)
            ' The requested state is stored only in _inheritsEnabled while the base flag is forced
            ' to True, so OnKeyDown and OnClick test EnabledFlag themselves. Setting the current
            ' value again raises nothing.
            If value <> Me._inheritsEnabled Then
                MyBase.EnabledFlag = True
                Me._inheritsEnabled = value
                OnEnabledChanged(EventArgs.Empty)
            End If
        End Set
    End Property

    <DefaultValue(GetType(TextTrimming), "Clip")>
    Public Property TextTrimming As TextTrimming
        Get
            Return Me._textTrimming
        End Get
        Set(value As TextTrimming)
            Me._textTrimming = value
        End Set
    End Property

    <Browsable(True)>
    <DefaultValue(True)>
    Public Property ShowFocusCue As Boolean
        Get
            Return Me._showFocusCue
        End Get
        Set(value As Boolean)
            Me._showFocusCue = value
        End Set
    End Property

    <DefaultValue(True)>
    Public Property ShowCheckBox As Boolean
        Get
            Return Me._showCheckBox
        End Get
        Set(value As Boolean)
            Me._showCheckBox = value
            ' Every assignment resets Style. Hiding the box also recolors the normal text with xtl
            ' when that is non-empty and removes the control from the tab order; showing the box
            ' again does not set TabStop back.
            Me.Style = BarImageRenderer.SkinColors.xtr.xuk
            If Not Me._showCheckBox Then
                If Not BarImageRenderer.SkinColors.xtl.IsEmpty Then
                    Me._themeSet.Normal.gyt = BarImageRenderer.SkinColors.xtl
                End If

                TabStop = False
            End If
            ' Resizing waits until the handle exists or MarkSuppressed has run, and happens only
            ' with AutoSizeContent on.
            If Me._isSuppressed OrElse IsHandleCreated Then
                If Me.AutoSizeContent Then
                    Me.Dimensions = GetContentSize()
                    Invalidate()
                End If
            End If
        End Set
    End Property

    <DefaultValue(False)>
    Public Property Checked As Boolean
        Get
            Return Me._checked
        End Get
        Set(value As Boolean)
            ' Assigning the current value does nothing. CheckedChanged fires before CheckState is
            ' brought in line: True maps to Checked and False to Unchecked, and CheckStateChanged
            ' fires only if the state actually changes. For example, going from Indeterminate to
            ' False fires both events.
            If value <> Me._checked Then
                Me._checked = value
                Me._checkedChanged?.Invoke(Me, EventArgs.Empty)

                If Me._checked Then
                    If Me._checkState <> CheckState.Checked Then
                        Me._checkState = CheckState.Checked
                        Me._checkStateChanged?.Invoke(Me, EventArgs.Empty)
                    End If
                ElseIf Me._checkState <> CheckState.Unchecked Then
                    Me._checkState = CheckState.Unchecked
                    Me._checkStateChanged?.Invoke(Me, EventArgs.Empty)
                End If
                Invalidate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(CheckState), "Unchecked")>
    Public Property CheckState As CheckState
        Get
            Return Me._checkState
        End Get
        Set(value As CheckState)
            ' Indeterminate counts as checked. Going from Unchecked to Indeterminate sets Checked
            ' True and fires CheckedChanged and then CheckStateChanged; going from Checked to
            ' Indeterminate fires only CheckStateChanged.
            If value <> Me._checkState Then
                Dim isChecked As Boolean = value <> CheckState.Unchecked
                If isChecked <> Me._checked Then
                    Me._checked = isChecked
                    Me._checkedChanged?.Invoke(Me, EventArgs.Empty)
                End If
                Me._checkState = value
                Me._checkStateChanged?.Invoke(Me, EventArgs.Empty)
                Invalidate()
            End If
        End Set
    End Property

    <Browsable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value

            ' Text is remeasured only with AutoSizeContent on; with it off, the size stays fixed
            ' and the control is only repainted.
            If Me.AutoSizeContent Then
                Me._textSize = TextRenderHelper.MeasureText(If(String.IsNullOrEmpty(Me.Text), " ", Me.Text), Me.Font)
                Me.Dimensions = GetContentSize()
            End If
            Invalidate()
        End Set
    End Property

    <DefaultValue(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <Browsable(True)>
    Public Property AutoSizeContent As Boolean
        Get
            Return MyBase.AutoSize
        End Get
        Set(value As Boolean)
            MyBase.AutoSize = value
        End Set
    End Property

    Protected Overrides ReadOnly Property DefaultSize As Size
        Get
            ' Size used at creation; with AutoSizeContent on, the default, GetContentSize replaces
            ' it once it runs.
            Return New Size(100, 13)
        End Get
    End Property

    Protected Overrides Sub OnPreferredSizeChanged()
        ' Does not call the base. With a fixed size it only repaints; with auto-size it does
        ' nothing, because the size comes from GetContentSize.
        If Me.IsHandleCreated AndAlso Not Me.AutoSizeContent Then
            Me.Invalidate()
        End If
    End Sub

    Private Function GetContentSize() As Size
        ' Width is the box plus spacing when the box is shown, plus the measured text width, and
        ' height is the font height. With BoxWidth 13, CheckSpacing 5 and text 60 wide, that gives
        ' 78; with the box hidden, 60.
        Return New Size(If(Me.ShowCheckBox, BoxWidth + Me.CheckSpacing, 0) + Me._textSize.Width,
                         DisplayScale.GetFontHeight(Me.Font))
    End Function

    Protected Overrides Sub ApplyStateColors()
        ' Repaints after the base has applied the state colors.
        MyBase.ApplyStateColors()
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnEnter(e As EventArgs)
        MyBase.OnEnter(e)

        ' Entering and leaving force a repaint only when ShowFocusCue is on.
        If Me.ShowFocusCue Then
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnLeave(e As EventArgs)
        MyBase.OnLeave(e)

        If Me.ShowFocusCue Then
            Me.Invalidate()
        End If

    End Sub
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)

        'If the key pressed was space and there is a checkbox...
        If e.KeyCode = Keys.Space Then
            'and if the control is enabled
            If Me.EnabledFlag AndAlso Me.ShowCheckBox Then
                'change the checkbox value.
                ToggleBox()
            End If
            ' Space is consumed even when the control is disabled or the box is hidden, so it
            ' never reaches the base handler or produces a key press.
            e.Handled = True
            e.SuppressKeyPress = True
        Else
            'otherwise, let the base class do its thing
            If Me.EnabledFlag Then
                ' Other keys reach the base handler only while enabled.
                MyBase.OnKeyDown(e)
            End If
        End If

    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)

        'if the control is enabled
        If Me.EnabledFlag Then
            If Me.ShowCheckBox Then
                ' Without RequireBoxClick, a click anywhere takes focus and toggles. With it, only
                ' a click whose X lies within BoxWidth of the left edge toggles, and focus is not
                ' taken.
                If Not Me.RequireBoxClick Then
                    Me.FocusControl()
                    ToggleBox()
                Else
                    If Me.PointToClient(Control.MousePosition).X <= BoxWidth Then
                        ToggleBox()
                    End If
                End If
            End If
            ' The base click handling runs for every click on an enabled control, whether or not
            ' it toggled; a disabled control skips it.
            MyBase.OnClick(e)
        End If
    End Sub

    Private Sub ToggleBox()
        ' The Checked setter already sets CheckState to match, so the assignments below find the
        ' same value and change nothing. From Indeterminate, a toggle gives Checked False and
        ' Unchecked.
        Checked = Not Checked
        If Checked Then
            CheckState = CheckState.Checked
        Else
            CheckState = CheckState.Unchecked
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The callback passes DefineColors to the painter together with the client area and the
        ' clip rectangle of this paint event.
        Dim initCallback As FileServices.PaintCallback = New FileServices.PaintCallback(AddressOf DefineColors)
        FileServices.PaintHelper.yna(e.Graphics, initCallback, ClientRectangle(), e.ClipRectangle)
    End Sub
End Class
