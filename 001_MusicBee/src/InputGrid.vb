Imports MusicBee.Controls

''' <summary>
''' A grid of input rows placed on a parent control (the name/sort-as rows of the sort mapping
''' dialog, the name/role rows of the tag splitter). Each row holds one control per column,
''' TextBox or ComboBox. Values holds the rows as key/value pairs: RefreshValues(True) shows
''' Values in the controls, RefreshValues(False) reads the controls back into Values. With a
''' separator, the rows can also be edited as plain text, one "key{separator}value" line per row.
''' </summary>
Friend NotInheritable Class InputGrid
    Implements IDisposable

    ''' <summary>
    ''' Raised after the check box has switched views, when Values has been read from the old view
    ''' and shown in the new one.
    ''' </summary>
    Public Event ShowAsTextChanged As EventHandler

    ''' <summary>
    ''' Only the first two columns reach Values: column 0 is the key and column 1 the value. Further
    ''' columns are never written or read by RefreshValues.
    ''' </summary>
    Public ReadOnly Values As New List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' Flat, row-major list of the cell controls. It only grows, through AddRows, until Dispose
    ''' clears it.
    ''' </summary>
    Private cells As New List(Of Control)
    Private ReadOnly rowPanel As New System.Windows.Forms.Panel
    Private ReadOnly textView As TextBox
    Private ReadOnly showAsTextCheck As CheckBox
    Private ReadOnly columnTypes As Type()
    Private ReadOnly columnWidths As Integer()
    Private ReadOnly autoCompleteLists As String()()
    Private ReadOnly separator As String
    Private ReadOnly rowHeight As Integer
    Private showText As Boolean

    Public Sub New(parent As Control, location As Point, rowCount As Integer, columnTypes As Type(), separator As String,
                   columnWidths As Integer(), autoCompleteLists As String()(), values As IEnumerable(Of KeyValuePair(Of String, String)))
        Me.columnTypes = columnTypes
        Me.columnWidths = columnWidths
        Me.autoCompleteLists = autoCompleteLists
        Me.separator = separator
        ' Each row's top is row * rowHeight, so rows are one text box high with a 2-pixel scaled
        ' gap between them.
        rowHeight = TextBox.DefaultHeight + Display.DpiScaledPx(2)
        If values IsNot Nothing Then Me.Values.AddRange(values)
        Dim width As Integer = 0
        For Each columnWidth As Integer In columnWidths
            width += columnWidth
        Next
        rowPanel.AutoScroll = True
        ' The scroll bar width is added so a vertical scroll bar does not cover the last column.
        ' The height shows rowCount rows, and any further rows scroll.
        rowPanel.Bounds = New Rectangle(location, New Size(width + Settings.GuiSettings.VerticalScrollBarWidth, rowCount * rowHeight))
        parent.Controls.Add(rowPanel)
        ' There is always at least one blank row after the values to type into; for example,
        ' rowCount 5 with 7 values gives 8 rows.
        AddRows(Math.Max(rowCount, Me.Values.Count + 1))
        Dim bottom As Integer = rowPanel.Bottom
        ' Without a separator, textView and showAsTextCheck stay Nothing and the check box handler
        ' is never attached, so showText stays False.
        If separator IsNot Nothing Then
            textView = New TextBox With {.MultiLine = True, .Bounds = rowPanel.Bounds, .Visible = False}
            parent.Controls.Add(textView)
            showAsTextCheck = New CheckBox() With {.Text = Localisation.GetTranslation("aSplit.ctl.edtx", "edit as text"), .AutoSize = True,
                                                   .Location = New Point(location.X, bottom + Display.DpiScaledPx(4))}
            parent.Controls.Add(showAsTextCheck)
            AddHandler showAsTextCheck.CheckedChanged, AddressOf showAsTextCheck_CheckedChanged
            bottom = showAsTextCheck.Top + TextBox.DefaultHeight
        End If
        ' The grid reaches down to the rows' bottom, or to the check box's bottom when a separator
        ' is given.
        Me.Bounds = New Rectangle(location, New Size(rowPanel.Width, bottom - location.Y))
        RefreshValues(True)
    End Sub

    ''' <summary>The area the grid takes on its parent, its "edit as text" box included.</summary>
    Public ReadOnly Property Bounds As Rectangle

    ''' <summary>The cell controls, row by row: row r, column c is at r * columns + c.</summary>
    Public ReadOnly Property Controls As Control()
        Get
            Return cells.ToArray()
        End Get
    End Property

    Public ReadOnly Property ShowTextBox As Boolean
        Get
            Return showText
        End Get
    End Property

    Private Sub AddRows(count As Integer)
        ' Counts the complete rows already present, so new rows continue the positions and the tab
        ' order.
        Dim rowIndex As Integer = cells.Count \ columnTypes.Length
        For row As Integer = rowIndex To rowIndex + count - 1
            Dim x As Integer = 0
            For column As Integer = 0 To columnTypes.Length - 1
                Dim cell As Win32Control
                If columnTypes(column) Is GetType(ComboBox) Then
                    cell = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDown}
                Else
                    Dim textCell As New TextBox()
                    If autoCompleteLists IsNot Nothing AndAlso column < autoCompleteLists.Length AndAlso autoCompleteLists(column) IsNot Nothing Then
                        textCell.AutoCompleteMode = AutoCompleteMode.Suggest
                        textCell.AutoCompleteItems = autoCompleteLists(column)
                    End If
                    cell = textCell
                End If
                ' In an AutoScroll panel, control locations are relative to the scrolled view.
                ' Subtracting the scroll offset puts a row added while scrolled at its true place.
                ' Each cell is 4 scaled pixels narrower than its column to leave a gap.
                cell.Bounds = New Rectangle(x, row * rowHeight - rowPanel.VerticalScroll.Value, columnWidths(column) - Display.DpiScaledPx(4), TextBox.DefaultHeight)
                ' Row-major tab order: Tab moves across a row, then down to the next.
                cell.TabIndex = row * columnTypes.Length + column
                x += columnWidths(column)
                rowPanel.Controls.Add(cell)
                cells.Add(cell)
            Next
        Next
        Win32Control.Initialise(rowPanel)
    End Sub

    ''' <summary>
    ''' True: shows Values in the rows (or in the text view). False: reads what is shown back into
    ''' Values, leaving out rows whose cells are all empty.
    ''' </summary>
    Public Sub RefreshValues(showValues As Boolean)
        Dim columns As Integer = columnTypes.Length
        If showValues Then
            ' Makes rows for every value plus one blank row. Rows are never removed; rows past
            ' Values are blanked below.
            If Values.Count + 1 > cells.Count \ columns Then AddRows(Values.Count + 1 - cells.Count \ columns)
            For row As Integer = 0 To cells.Count \ columns - 1
                Dim pair As KeyValuePair(Of String, String) = If(row < Values.Count, Values(row), New KeyValuePair(Of String, String)("", ""))
                cells(row * columns).Text = If(pair.Key, "")
                If columns > 1 Then cells(row * columns + 1).Text = If(pair.Value, "")
            Next
            If textView IsNot Nothing Then
                Dim lines As New List(Of String)
                For Each pair As KeyValuePair(Of String, String) In Values
                    ' A pair with an empty value is written as its key alone. With separator ":",
                    ' ("A","B") gives "A:B" and ("C","") gives "C", which reads back as ("C","").
                    lines.Add(If(columns > 1 AndAlso Not String.IsNullOrEmpty(pair.Value), pair.Key & separator & pair.Value, pair.Key))
                Next
                textView.Text = String.Join(Environment.NewLine, lines)
            End If
        Else
            Values.Clear()
            If showText Then
                ' Both CRLF and bare LF end a line, and empty lines are dropped.
                For Each line As String In textView.Text.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    ' Only the first separator splits the line: with "=", "a=b=c" gives
                    ' ("a","b=c"). With a single column or an empty separator, the whole line is
                    ' the key.
                    Dim index As Integer = If(columns > 1 AndAlso separator.Length > 0, line.IndexOf(separator, StringComparison.Ordinal), -1)
                    If index = -1 Then
                        Values.Add(New KeyValuePair(Of String, String)(line.Trim(), ""))
                    Else
                        Values.Add(New KeyValuePair(Of String, String)(line.Substring(0, index).Trim(), line.Substring(index + separator.Length).Trim()))
                    End If
                Next
            Else
                ' Rows whose cells are both empty after trimming are skipped, so Values can be
                ' shorter than the number of rows and can have gaps closed up.
                For row As Integer = 0 To cells.Count \ columns - 1
                    Dim key As String = cells(row * columns).Text.Trim()
                    Dim value As String = If(columns > 1, cells(row * columns + 1).Text.Trim(), "")
                    If key.Length > 0 OrElse value.Length > 0 Then Values.Add(New KeyValuePair(Of String, String)(key, value))
                Next
            End If
        End If
    End Sub

    ''' <summary>Up and Down move to the same column of the row above or below; the last row's Down adds a row.</summary>
    Public Function ProcessDialogKey(keyData As Keys) As Boolean
        ' In text view the arrow keys stay with the text box. A modified arrow, such as
        ' Shift+Down, is not equal to Keys.Down and also returns False.
        If showText OrElse (keyData <> Keys.Up AndAlso keyData <> Keys.Down) Then Return False
        Dim index As Integer = -1
        ' For a ComboBox, ContainsFocus also covers its edit part.
        For i As Integer = 0 To cells.Count - 1
            If cells(i).ContainsFocus Then index = i
        Next
        If index = -1 Then Return False
        ' Stepping by the column count keeps the column: with 2 columns, index 3 (row 1, column 1)
        ' moves Down to 5.
        Dim target As Integer = index + If(keyData = Keys.Up, -columnTypes.Length, columnTypes.Length)
        ' Up from the first row is left to the caller.
        If target < 0 Then Return False
        ' The target can be at most one row past the end, so adding one row always makes it exist.
        If target >= cells.Count Then AddRows(1)
        cells(target).Focus()
        rowPanel.ScrollControlIntoView(cells(target))
        Return True
    End Function

    Private Sub showAsTextCheck_CheckedChanged(sender As Object, e As EventArgs)
        ' The order matters. RefreshValues(False) reads from the view that showText names, so the
        ' old view must be read before showText changes. RefreshValues(True) then fills both the
        ' rows and the text view from Values.
        RefreshValues(False)
        showText = showAsTextCheck.Checked
        RefreshValues(True)
        rowPanel.Visible = Not showText
        textView.Visible = showText
        RaiseEvent ShowAsTextChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The text view and check box exist only when a separator was given, hence the Nothing checks.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each cell As Control In cells
            cell.Dispose()
        Next
        cells.Clear()
        rowPanel.Dispose()
        If textView IsNot Nothing Then textView.Dispose()
        If showAsTextCheck IsNot Nothing Then showAsTextCheck.Dispose()
    End Sub
End Class
