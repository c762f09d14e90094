' Themed tab strip that replaces the native header drawing with its own. After the base control
' handles each paint message, DrawTabHeaders repaints the whole header strip, drawing every
' unselected tab first and the selected one last so it sits on top. Colours come from the current
' theme at construction and are pushed to pages when the control is created and whenever a page is
' added, while the BackColor and ForeColor setters discard assignments. Base layout properties are
' exposed read-only, with the constructor and HeaderTextMargin/HeaderTabSize writing the base
' values. A companion page class hides its colour, cursor and font from the designer and takes
' focus when clicked.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.ComponentModel.Design

Namespace Controls

    NotInheritable Class TabControl
        Inherits System.Windows.Forms.TabControl

        ''' <summary>
        ''' Raised from WndProc with the index of a clicked tab other than the current one, before
        ''' the base control handles the click, so SelectedIndex still holds the old value in
        ''' handlers.
        ''' </summary>
        Public Event BeforeSelectedIndexChanged(ByVal newIndex As Integer)
        ''' <summary>
        ''' Theme input-panel colours; the Default element supplies page back and fore colours and
        ''' the page border.
        ''' </summary>
        Public Colors As ColorSet
        ''' <summary>
        ''' Theme tab-header colours with border colours realigned by the constructor; Highlight
        ''' styles the selected tab of an enabled control, and Default with Lowlight's border colour
        ''' styles every other tab.
        ''' </summary>
        Public HeaderColors As ColorSet
        ''' <summary>
        ''' Text insets read by DrawTabHeader; only the HeaderTextMargin setter also feeds them into
        ''' the base Padding.
        ''' </summary>
        Private textMargins As New Padding(2)

        Sub New()
            ' With Opaque set no background is erased, so DrawTabHeaders clears and repaints the
            ' header strip itself.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque Or ControlStyles.UserPaint, True)
            Colors = Settings.CurrentTheme.Colors.InputPanel
            HeaderColors = Settings.CurrentTheme.Colors.Controls.TabHeader
            ' Every header state takes the input panel's border colour except Lowlight, which uses
            ' the theme's disabled tab-header border when that one is set.
            HeaderColors.[Default].BorderColor = Settings.CurrentTheme.Colors.InputPanel.[Default].BorderColor
            If Settings.CurrentTheme.Colors.Controls.TabHeader.Disabled.BorderColor.IsEmpty Then
                HeaderColors.Lowlight.BorderColor = Settings.CurrentTheme.Colors.InputPanel.[Default].BorderColor
            Else
                HeaderColors.Lowlight.BorderColor = Settings.CurrentTheme.Colors.Controls.TabHeader.Disabled.BorderColor
            End If
            HeaderColors.Modified.BorderColor = HeaderColors.[Default].BorderColor
            HeaderColors.Highlight.BorderColor = HeaderColors.[Default].BorderColor
            MyBase.Alignment = Windows.Forms.TabAlignment.Top
            MyBase.Appearance = Windows.Forms.TabAppearance.Normal
            ' Fixed starting padding; the default textMargins reach the base Padding only once
            ' HeaderTextMargin is assigned.
            MyBase.Padding = New Point(8, 0)
            MyBase.HotTrack = False
            MyBase.Font = Fonts.[Default]
            MyBase.DrawMode = Windows.Forms.TabDrawMode.Normal
            [SizeMode] = Windows.Forms.TabSizeMode.Normal
        End Sub

        ''' <summary>
        ''' Pages present when the control is created get theme colours here; pages added later get
        ''' them in OnControlAdded.
        ''' </summary>
        Protected Overrides Sub OnCreateControl()
            SetControlColors()
        End Sub

        <DefaultValue(True)> _
        Public Property ShowBorders() As Boolean = True

        <DefaultValue(False)> _
        Public Property OwnerDraw() As Boolean = False

        <DefaultValue(GetType(TabStyle), "Boxed")> _
        Public Property Style() As TabStyle = TabStyle.Boxed

        ''' <summary>
        ''' The setter discards the value so the theme colours stay in force, and the property is
        ''' hidden from the designer so nothing is serialized.
        ''' </summary>
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property BackColor() As Color
            Get
                Return MyBase.BackColor
            End Get
            Set(value As Color)
                ' no effect
            End Set
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property ForeColor() As Color
            Get
                Return MyBase.ForeColor
            End Get
            Set(value As Color)
                ' no effect
            End Set
        End Property

        ''' <summary>
        ''' Read-only here; the base value is written by the constructor and the HeaderTextMargin
        ''' setter.
        ''' </summary>
        <Browsable(False)> _
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Shadows ReadOnly Property [Padding] As Point
            Get
                Return MyBase.Padding
            End Get
        End Property

        <DefaultValue(GetType(Padding), "2,2,2,2")> _
        Public Overloads Property HeaderTextMargin As Padding
            Get
                Return textMargins
            End Get
            Set(value As Padding)
                textMargins = value
                ' Horizontal padding is a DPI-scaled 6 plus both side margins: with margins
                ' 2,2,2,2 and DpiScaledPx(6) returning 6, the base Padding becomes (10, 2).
                MyBase.Padding = New Point(Display.DpiScaledPx(6) + textMargins.Horizontal, textMargins.Top)
            End Set
        End Property

        ''' <summary>
        ''' Its Height also places the page border, the seam line and the bottom edge of every tab
        ''' outline in the drawing code.
        ''' </summary>
        Public Overloads Property HeaderTabSize As Size
            Get
                Return MyBase.ItemSize
            End Get
            Set(value As Size)
                MyBase.ItemSize = value
            End Set
        End Property

        <Browsable(False)> _
        <EditorBrowsable(EditorBrowsableState.Never)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Shadows ReadOnly Property ItemSize As Size
            Get
                Return MyBase.ItemSize
            End Get
        End Property

        <Browsable(False)> _
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Shadows ReadOnly Property [DrawMode] As TabDrawMode
            Get
                Return MyBase.DrawMode
            End Get
        End Property

        <Browsable(False)> _
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Shadows ReadOnly Property Appearance As TabAppearance
            Get
                Return MyBase.Appearance
            End Get
        End Property

        <Browsable(False)> _
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Shadows ReadOnly Property [Alignment] As TabAlignment
            Get
                Return MyBase.Alignment
            End Get
        End Property

        <Browsable(False)> _
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public Shadows ReadOnly Property [HotTrack] As Boolean
            Get
                ' Always False, matching the constructor, since header colours are picked only by
                ' selection and Enabled.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Every page must be a Controls.TabPage and every control on it must convert to
        ''' Win32Control, because both loop variables are typed.
        ''' </summary>
        Public Sub ScaleToFont()
            Me.Bounds = Display.GetFontScaledRectangle(Me.Bounds)
            For Each page As TabPage In Me.TabPages
                For Each childControl As Win32Control In page.Controls
                    childControl.ScaleToFont()
                Next
            Next
        End Sub

        ''' <summary>
        ''' Both shortcuts wrap: with 3 tabs, Ctrl+Shift+Tab on index 0 selects 2, and Ctrl+Tab on
        ''' index 2 selects 0.
        ''' </summary>
        Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
            If keyData = (Keys.Control Or Keys.Shift Or Keys.Tab) Then
                If Me.SelectedIndex = 0 Then
                    Me.SelectedIndex = Me.TabCount - 1
                Else
                    Me.SelectedIndex -= 1
                End If
                Return True
            ElseIf keyData = (Keys.Control Or Keys.Tab) Then
                If Me.SelectedIndex = Me.TabCount - 1 Then
                    Me.SelectedIndex = 0
                Else
                    Me.SelectedIndex += 1
                End If
                Return True
            Else
                Return MyBase.ProcessDialogKey(keyData)
            End If
        End Function

        Private Sub SetControlColors()
            For Each page As Windows.Forms.TabPage In Me.TabPages
                page.BackColor = Colors.[Default].BackColor
            Next
            For Each page As Windows.Forms.TabPage In Me.TabPages
                page.ForeColor = Colors.[Default].ForeColor
            Next
        End Sub

        Public Sub DrawTabHeaders(g As Graphics)
            ' Needs a non-null Parent; the strip is cleared to the parent's colour so the gaps
            ' between tabs blend in.
            g.Clear(Me.Parent.BackColor)
            If ShowBorders Then
                ' Page border starts 3 px below the header height and is inset 3 px on every side.
                Colors.[Default].DrawBorder(g, New Rectangle(3, HeaderTabSize.Height + 3, Me.Width - 6, Me.Height - HeaderTabSize.Height - 6))
            End If
            ' Unselected tabs are drawn first so the selected tab, drawn last, overlaps its
            ' neighbours.
            For tabIndex As Integer = 0 To Me.TabPages.Count - 1
                If Not tabIndex = Me.SelectedIndex Then
                    DrawTabHeader(g, tabIndex)
                End If
            Next
            If Me.SelectedIndex <> -1 Then
                DrawTabHeader(g, Me.SelectedIndex)
            End If
            If TabPages.Count > 0 Then
                ' Paints row h+4 in the first page's colour across the border's interior, covering
                ' the bottom edge of the selected tab's outline so it opens into the page.
                Using p As New Pen(TabPages(0).BackColor)
                    g.DrawLine(p, 4, HeaderTabSize.Height + 4, Me.Width - 5, HeaderTabSize.Height + 4)
                End Using
            End If
        End Sub

        Private Sub DrawTabHeader(ByVal g As Graphics, ByVal tabIndex As Integer)
            Dim page As System.Windows.Forms.TabPage = Me.TabPages(tabIndex)
            Dim tabRect As Rectangle = Me.GetTabRect(tabIndex)
            Dim x As Integer = tabRect.Left
            ' The first tab is nudged 1 px right so its left edge does not sit on the control's
            ' edge.
            If tabIndex = 0 Then x += 1

            Dim elementColor As ColorElement
            ' A disabled control draws its selected tab in Default colours, yet the taller
            ' selected outline below is still used.
            If tabIndex = Me.SelectedIndex AndAlso Me.Enabled Then
                elementColor = HeaderColors.Highlight
            Else
                elementColor = HeaderColors.[Default]
                elementColor.BorderColor = HeaderColors.Lowlight.BorderColor
            End If
            Using p As Pen = New Pen(elementColor.BorderColor)
                Dim h As Integer = HeaderTabSize.Height
                Dim points() As PointF
                ' The selected outline reaches row h+4, one row lower than the others, so the seam
                ' line can cover its bottom edge.
                If tabIndex = Me.SelectedIndex Then
                    ' Corners are cut by 2 px diagonals, giving a bevelled top; the last point
                    ' closes back on the first.
                    points = New PointF() {New Point(x, h + 4), New Point(x, 2), New Point(x + 2, 0), New Point(tabRect.Right - 2, 0), New Point(tabRect.Right, 2), New Point(tabRect.Right, h + 4), New Point(x, h + 4)}
                Else
                    points = New PointF() {New Point(x, h + 3), New Point(x, 2), New Point(x + 2, 0), New Point(tabRect.Right - 2, 0), New Point(tabRect.Right, 2), New Point(tabRect.Right, h + 3), New Point(x, h + 3)}
                End If
                ' Fill is drawn without anti-aliasing and the outline with it, so the edge is
                ' smoothed over a crisp fill.
                g.SmoothingMode = SmoothingMode.Default
                elementColor.FillPolygon(g, ColorComponent.Background, points)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.DrawPolygon(p, points)
                ' Tabs whose border is not the highlight colour get a highlight-coloured line
                ' along row h+3, joining the page border.
                If Not elementColor.BorderColor = HeaderColors.Highlight.BorderColor Then
                    p.Color = HeaderColors.Highlight.BorderColor
                    g.DrawLine(p, x, h + 3, tabRect.Right, h + 3)
                End If

                g.SmoothingMode = SmoothingMode.Default
                Dim leftMargin As Integer = textMargins.Left + 6
                ' With margins 2,2,2,2 leftMargin is 8, so text starts at x+9, top 2, width
                ' tabRect.Width-10 and height tabRect.Height-1, clipped rather than ellipsized.
                tabRect = New Rectangle(x + 1 + leftMargin, textMargins.Top, tabRect.Width - leftMargin - textMargins.Right, tabRect.Height + 3 - textMargins.Top - textMargins.Bottom)
                elementColor.DrawText(g, page.Text, page.Font, tabRect, ContentAlignment.TopLeft, TextPaddingStyle.None, TextTrimStyle.Clip, 1.0F)
            End Using
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Windows.Forms.Message)
            Select Case m.Msg
                Case Win32.WM_PAINT
                    MyBase.WndProc(m)
                    ' The base paints first, then headers are drawn over its output through a
                    ' separate Graphics unless OwnerDraw leaves that to someone else.
                    If Not OwnerDraw Then
                        Using g As Graphics = Me.CreateGraphics()
                            DrawTabHeaders(g)
                        End Using
                    End If
                ' Mouse-move messages stop here and never reach the base WndProc.
                Case Win32.WM_MOUSEMOVE
                Case &H201
                    ' The client point from LParam is hit-tested against each tab rectangle; the
                    ' first match ends the search, and the message is passed to the base
                    ' afterwards whatever the result.
                    Dim mp As Point = DataHelper.GetPointFromMessageParam(m.LParam)
                    For tabIndex As Integer = 0 To Me.TabPages.Count - 1
                        Dim tabRect As Rectangle = Me.GetTabRect(tabIndex)
                        If tabRect.Contains(mp) Then
                            If Not tabIndex = Me.SelectedIndex Then
                                RaiseEvent BeforeSelectedIndexChanged(tabIndex)
                            End If
                            Exit For
                        End If
                    Next
                    MyBase.WndProc(m)
                Case Else
                    MyBase.WndProc(m)
            End Select
        End Sub

        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            If TypeOf e.Control Is System.Windows.Forms.TabPage Then
                Dim tp As System.Windows.Forms.TabPage = CType(e.Control, System.Windows.Forms.TabPage)
                ' Turning off the visual-style background lets the themed BackColor take effect.
                tp.UseVisualStyleBackColor = False
                tp.Font = Me.Font
                tp.BackColor = Colors.[Default].BackColor
                tp.ForeColor = Colors.[Default].ForeColor
            End If
            MyBase.OnControlAdded(e)
        End Sub

    End Class

    ''' <summary>
    ''' Page type whose colour, cursor and font are hidden from the designer and not serialized,
    ''' leaving them to the owning tab control.
    ''' </summary>
    NotInheritable Class TabPage
        Inherits System.Windows.Forms.TabPage

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property BackColor() As Color
            Get
                Return MyBase.BackColor
            End Get
            Set(value As Color)
                MyBase.BackColor = value
            End Set
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property ForeColor() As Color
            Get
                Return MyBase.ForeColor
            End Get
            Set(value As Color)
                MyBase.ForeColor = value
            End Set
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property Cursor() As Cursor
            Get
                Return MyBase.Cursor
            End Get
            Set(value As Cursor)
                MyBase.Cursor = value
            End Set
        End Property

        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Overrides Property [Font] As Font
            Get
                Return MyBase.Font
            End Get
            Set(value As Font)
                MyBase.Font = value
            End Set
        End Property

        Protected Overrides Sub OnClick(e As EventArgs)
            ' Focus is taken before the base click handling, so Click handlers run with the page
            ' focused.
            Me.Focus()
            MyBase.OnClick(e)
        End Sub
    End Class

End Namespace
