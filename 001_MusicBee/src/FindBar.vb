''' <summary>
''' Runs a search bar inside a parent control: a text box that is created on first use, plus a
''' painted icon strip and a Find/Next label area to its right. The first SetBounds call with a
''' positive width creates the text box and wires its key and text handlers. Later calls only lay it
''' out again, and SetVisible cannot show the box before that first call. Typing switches the label
''' between the two localised strings and raises SearchTextChanged, but only with non-empty text.
''' Enter, Escape, Tab and clicks on the icon raise FocusShifted. PaintOverlay redraws the strip and
''' the label through a buffered callback that uses skin colours.
''' </summary>
Friend NotInheritable Class FindBar

    Private ReadOnly _lib As TooltipControl

    Public Delegate Sub ActionHandler(ByVal text As String, ByVal reason As ActionKind)
    Private Event SearchTextChanged As ActionHandler
    Private Event FocusShifted As EventHandler
    ''' <summary>
    ''' Set by the first accepted SetBounds call, so the text box is created and wired only once.
    ''' </summary>
    Private _haveAddededValues As Boolean
    Private Shared ReadOnly _findString As String
    Private Shared ReadOnly _nextString As String

    ''' <summary>
    ''' Width of whichever label is wider, plus padding, so the label area keeps one size when the
    ''' text switches between the two strings.
    ''' </summary>
    Private Shared ReadOnly FindStringSize As Integer
    ''' <summary>
    ''' The label currently shown; it starts as the Find text and changes to the Next text while the
    ''' box holds text.
    ''' </summary>
    Private _findString2 As String
    Private _searchBox As TextBoxControl
    Private _lastBounds As Rectangle
    Private _isEnabled As Boolean = True
    Private Shared ReadOnly MagnifyingGlass As Bitmap

    Shared Sub New()
        _findString = Localiser.GetText("Main.menu.Find", "Find")
        _nextString = Localiser.GetText("Main.menu.Next", "Next")

        FindStringSize = TextRenderer.MeasureText(_findString, Fonts.BaseFont).Width
        Dim nextStringSize As Integer = TextRenderer.MeasureText(_nextString, Fonts.BaseFont).Width
        ' Example: Find measures 30 px and Next measures 34 px, so the size becomes 34, and then
        ' 12 scaled units are added.
        If nextStringSize > FindStringSize Then FindStringSize = nextStringSize
        FindStringSize += DisplayScale.ScaleTable(12)
        MagnifyingGlass = ArtworkIcons.CreateButtonBitmap(BarImageRenderer.SkinColors.Toolbar.SearchIcon.Scheme, False)
    End Sub

    Public Sub New(ByVal parent As TooltipControl)
        _lib = parent
        _findString2 = _findString
    End Sub

    Public Sub AddActionListener(ByVal value As ActionHandler)
        AddHandler SearchTextChanged, value
    End Sub

    Public Sub RemoveActionListener(ByVal value As ActionHandler)
        RemoveHandler SearchTextChanged, value
    End Sub

    Public Sub AddChangedHandler(ByVal value As EventHandler)
        AddHandler FocusShifted, value
    End Sub

    Public Sub RemoveChangedHandler(ByVal value As EventHandler)
        RemoveHandler FocusShifted, value
    End Sub


    Public Function IsEnabled() As Boolean
        Return _isEnabled
    End Function

    Public Sub SetEnabled(ByVal value As Boolean)
        ' Acts only on a real change, so repeated calls do not add or remove the box again.
        If value = _isEnabled Then Return

        _isEnabled = value

        SetVisible(_isEnabled)
    End Sub


    Public Sub SetVisible(ByVal value As Boolean)
        If value Then
            ' Before the first SetBounds there is no box to show, so enabling early only records
            ' the flag.
            If _searchBox Is Nothing Then Return

            _lib.Controls.Add(_searchBox)
            _searchBox.SetEnabled(True)
            _searchBox.BringForward()
        Else
            _lib.Controls.Remove(_searchBox)
        End If
    End Sub


    Public Function GetBounds() As Rectangle
        Return _lastBounds
    End Function

    Public Sub SetBounds(ByVal value As Rectangle)
        ' Skips unchanged bounds and non-positive widths, so an empty layout pass never creates
        ' the box.
        If value = _lastBounds OrElse value.Width <= 0 Then Return

        _lastBounds = value

        If _haveAddededValues Then
            PerformSearchBoxLayout()
        Else
            _haveAddededValues = True

            ' Lazy creation: the box is laid out before its handlers are attached and before it is
            ' added to the parent.
            _searchBox = New TextBoxControl() With {.InnerPadding = New Padding(2, 1, 2, 1), .Corners = False}
            PerformSearchBoxLayout()
            AddHandler _searchBox.KeyDown, AddressOf OnSearchBoxKeyDown
            _searchBox.AddTextChangedHandler(New TextBoxControl.CellEditHandler(AddressOf OnSearchBoxTextChanged))
            _searchBox.MarkSuppressed()
            _lib.Controls.Add(_searchBox)
        End If
    End Sub

    Public Function GetHeight() As Integer
        Return _lastBounds.Height
    End Function


    Private Function GetMagnifyingGlassBounds() As Rectangle
        ' Label rectangle: it starts 20 scaled units past the box's right edge, which leaves room
        ' for the icon strip painted there, and it is FindStringSize wide.
        Return New Rectangle(_searchBox.RightEdge + DisplayScale.ScaleTable(20), _lastBounds.Y + DisplayScale.ScaleTable(3), FindStringSize, DisplayScale.LineHeight + DisplayScale.ScaleTable(3))
    End Function

    Private Function GetMagnifyingGlassImageBounds() As Rectangle
        ' A BaseUnit square, one unit right of the box, centred vertically. Example: box height 22
        ' and BaseUnit 16 give a top offset of (22-16)\2 = 3.
        Return New Rectangle(_searchBox.RightEdge + DisplayScale.ScaleTable(1), _searchBox.TopEdge + (_searchBox.Height - DisplayScale.BaseUnit) \ 2, DisplayScale.BaseUnit,
            DisplayScale.BaseUnit)
    End Function

    Public Sub HandleMouseClick(ByVal e As MouseEventArgs)
        If Not IsEnabled() Then Return

        ' A click on the label area searches with the current text and returns focus to the box; a
        ' click on the icon only raises FocusShifted.
        If GetMagnifyingGlassBounds().Contains(e.Location) Then
            RaiseTextChanged(ActionKind.ClickedMagnifyingGlassSearchBarReason)
            _searchBox.FocusControl()
        ElseIf GetMagnifyingGlassImageBounds().Contains(e.Location) Then
            RaiseEvent FocusShifted(Me, EventArgs.Empty)
        End If
    End Sub

    Public Function ProcessTabKey(ByVal commandId As Keys) As Boolean
        ' Returns True only when the bar is enabled and the key is Tab, telling the caller that
        ' the key was consumed.
        If Not IsEnabled() OrElse commandId <> Keys.Tab Then Return False
        RaiseEvent FocusShifted(Me, New KeyEventArgs(Keys.Tab))
        Return True
    End Function

    Public Sub PaintOverlay(ByVal e As PaintEventArgs)
        If Not IsEnabled() Then Return

        Dim internalBitmapPaint As New FileServices.PaintCallback(
            Sub(g)
                BarImageRenderer.SkinColors.Main.Background.FillBackground(g, GetBounds())
                BarImageRenderer.SkinColors.Toolbar.SearchIcon.Scheme.FillBackground(g, New Rectangle(_searchBox.RightEdge, _searchBox.TopEdge, DisplayScale.ScaleTable(20), _searchBox.Height))

                ' The icon is drawn only while the box holds text.
                If _searchBox.Text.Length > 0 Then g.DrawImage(MagnifyingGlass, GetMagnifyingGlassImageBounds().Location)

                Dim c1, c2 As Color
                ' Uses the skin's button colours when they are set; otherwise it blends the
                ' search-box scheme into the parent background.
                If Not BarImageRenderer.SkinColors.Toolbar.SearchButton.BackColor.IsEmpty Then
                    c1 = BarImageRenderer.SkinColors.Toolbar.SearchButton.BackColor
                    c2 = BarImageRenderer.SkinColors.Toolbar.SearchButton.AccentColor
                Else
                    c1 = ColorScheme.Blend(BarImageRenderer.SkinColors.Toolbar.SearchBox.Scheme.BackColor, _lib.BackColor, 0.2)
                    ' The accent is blended less toward the fill on dark backgrounds (brightness
                    ' below 0.3 gives 0.35, otherwise 0.6), which keeps the label readable.
                    c2 = ColorScheme.Blend(BarImageRenderer.SkinColors.Toolbar.SearchBox.Scheme.AccentColor, c1, If(c1.GetBrightness() < 0.3, 0.35, 0.6))
                End If

                Using sectionBorderBrush As New SolidBrush(c1)
                    g.FillRectangle(sectionBorderBrush, GetMagnifyingGlassBounds())
                End Using

                TextRenderHelper.DrawText(g, _findString2, Fonts.BaseFont, c2, GetMagnifyingGlassBounds(), ContentAlignment.MiddleCenter, TextFlags.SingleLine, TextTrimming.None)
            End Sub
        )

        FileServices.PaintHelper.PaintBuffered(e.Graphics, internalBitmapPaint, GetBounds(), e.ClipRectangle)
    End Sub

    Public Sub ClearText()
        If _searchBox Is Nothing Then Return

        ' Detaches the text handler while clearing, so emptying the box neither flips the label
        ' through the handler nor raises a search.
        _searchBox.RemoveTextChangedHandler(New TextBoxControl.CellEditHandler(AddressOf OnSearchBoxTextChanged))
        _searchBox.Text = ""
        _searchBox.AddTextChangedHandler(New TextBoxControl.CellEditHandler(AddressOf OnSearchBoxTextChanged))

        ' Resets the label to Find itself, because the detached handler did not do it, and
        ' repaints only when the label actually changed.
        If _findString2 <> _findString Then
            _findString2 = _findString
            _lib.Invalidate(GetMagnifyingGlassBounds())
            _lib.Invalidate(GetMagnifyingGlassImageBounds())
        End If

        _searchBox.FocusControl()
    End Sub

    Private Sub PerformSearchBoxLayout()
        If _searchBox Is Nothing Then Return

        Dim searchBoxBounds As New Rectangle(GetBounds().X + DisplayScale.ScaleTable(2), GetBounds().Y + DisplayScale.ScaleTable(3),
            GetBounds().Width - FindStringSize - DisplayScale.ScaleTable(20) - DisplayScale.ScaleTable(4), DisplayScale.LineHeight + DisplayScale.ScaleTable(3))

        ' On a bar shorter than a line plus 9 units, the box loses one pixel of height so it fits.
        If GetBounds().Height < DisplayScale.LineHeight + DisplayScale.ScaleTable(9) Then searchBoxBounds.Height -= 1
        ' Skips the assignment when nothing changed.
        If searchBoxBounds.Equals(_searchBox.EditAreaBounds) Then Return

        _searchBox.EditAreaBounds = searchBoxBounds
    End Sub

    Private Sub OnSearchBoxKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim args As KeyEventArgs = e
        Select Case args.KeyCode
            Case Keys.Enter, Keys.Escape
                ' Consumes Enter and Escape so the box does not act on them, then passes the key
                ' args on so listeners can tell which key ended the edit.
                e.Handled = True
                e.SuppressKeyPress = True

                RaiseEvent FocusShifted(Me, e)
        End Select
    End Sub

    Private Sub OnSearchBoxTextChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        ' An empty box shows Find and any text shows Next; the label area and the icon are
        ' repainted only when this state flips.
        Dim newState As String = If(_searchBox.Text.Length = 0, _findString, _nextString)

        If newState <> _findString2 Then
            _findString2 = newState
            _lib.Invalidate(GetMagnifyingGlassBounds())
            _lib.Invalidate(GetMagnifyingGlassImageBounds())
        End If

        RaiseTextChanged(ActionKind.EditSearchBarReason)
    End Sub

    Private Sub RaiseTextChanged(ByVal reason As ActionKind)
        ' Listeners never receive empty text, so clearing the box never triggers a search.
        If _searchBox.Text.Length > 0 Then RaiseEvent SearchTextChanged(_searchBox.Text, reason)
    End Sub

    Private Sub OnMouseDown(ByVal sender As Object, ByVal e As EventArgs)
        ' Reports a focus shift with empty args, the same as a click on the icon.
        RaiseEvent FocusShifted(Me, EventArgs.Empty)
    End Sub
End Class
